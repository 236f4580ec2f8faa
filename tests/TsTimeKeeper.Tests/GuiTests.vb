Imports System.Reflection
Imports System.Text.RegularExpressions

' Form1 and its dialogs in-process, under the display that the test command provides.
Public Class GuiTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own shown Form1, and
    ''' Dispose cleans up after it.
    ''' </summary>
    Private ReadOnly form As Form1
    ''' <summary>
    ''' The same path SaveSettings writes. Deleting it before and after each test keeps saved
    ''' folders and the PAT flag from leaking between tests.
    ''' </summary>
    Private ReadOnly settingsFile As String = Path.Combine(Application.StartupPath, "settings.config")

    Public Sub New()
        ' Removed before Form1 is built, so the form cannot load values an earlier test saved.
        File.Delete(settingsFile)
        form = New Form1()
        form.Show()
        ' Lets the load and show messages run before any control is inspected.
        Application.DoEvents()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
        File.Delete(settingsFile)
    End Sub

    Private Shared Function ModuleField(ByVal name As String) As FieldInfo
        ' Looks up the module's public shared fields by full type name, so tests can set or read
        ' srcPath, dstPath and PATChek directly.
        Return GetType(Form1).Assembly.GetType("TsTimeKeeper.Module1").GetField(name)
    End Function

    Private Sub CallForm(ByVal name As String, ParamArray args As Object())
        ' Invokes a private Form1 handler by name. args must match its parameters, such as sender
        ' and event arguments.
        GetType(Form1).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, args)
    End Sub

    Private Function Grid(ByVal n As Integer) As DataGridView
        ' Finds the grids by their designer names among the form's direct controls only.
        Return CType(form.Controls("DataGridView" & n), DataGridView)
    End Function

    Private Sub Click(ByVal button As String)
        CType(form.Controls(button), Button).PerformClick()
    End Sub

    ' The non-empty cells of a column.
    Private Function Column(ByVal n As Integer, ByVal col As Integer) As String()
        ' Blank cells are dropped, so an empty row does not count as an entry.
        Return Grid(n).Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells(col).Value)).Where(Function(v) Not String.IsNullOrEmpty(v)).ToArray()
    End Function

    ''' <summary>
    ''' Returns the first direct child of type T whose Text matches exactly, or Nothing. Nested
    ''' controls are not searched.
    ''' </summary>
    Private Shared Function Find(Of T As Control)(ByVal parent As Control, ByVal text As String) As T
        For Each c As Control In parent.Controls
            If TypeOf c Is T AndAlso c.Text = text Then Return CType(c, T)
        Next
        Return Nothing
    End Function

    ' Runs action; once another form is open, hands it to onDialog.
    Private Sub WithDialog(ByVal onDialog As Action(Of Form), ByVal action As Action)
        ' A Forms timer ticks on the UI thread, so it still fires while a modal dialog opened by
        ' action runs its message loop. The dialog is found and handled from inside that loop.
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               ' Any visible open form other than the main one counts as the
                               ' dialog.
                               Dim dialog As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f IsNot form AndAlso f.Visible)
                               If dialog Is Nothing Then Exit Sub
                               ' Stopped before onDialog runs, so a later tick cannot handle the
                               ' same dialog again while it closes.
                               t.Stop()
                               onDialog(dialog)
                           End Sub
        t.Start()
        action()
        ' If action opened no dialog, the timer just ends here and onDialog never runs.
        t.Dispose()
    End Sub

    ' 編集 → 入出力フォルダ設定, OK with the two folders.
    Private Sub SetFolders(ByVal input As String, ByVal output As String)
        ' The first menu's first item opens the folder dialog. Its Button3 copies both boxes to
        ' the module and saves.
        WithDialog(Sub(d)
                       d.Controls("TextBox1").Text = input
                       d.Controls("TextBox2").Text = output
                       CType(d.Controls("Button3"), Button).PerformClick()
                   End Sub, Sub() CType(form.MainMenuStrip.Items(0), ToolStripMenuItem).DropDownItems(0).PerformClick())
    End Sub

    ' 編集 → PATテーブルチェック, OK with the box set so.
    Private Sub SetPatCheck(ByVal value As Boolean)
        ' The first menu's second item opens the PAT dialog, whose Button1 stores the box and
        ' saves.
        WithDialog(Sub(d)
                       CType(d.Controls("CheckBox1"), CheckBox).Checked = value
                       CType(d.Controls("Button1"), Button).PerformClick()
                   End Sub, Sub() CType(form.MainMenuStrip.Items(0), ToolStripMenuItem).DropDownItems(1).PerformClick())
    End Sub

    Private Sub Drop(ByVal onList As Boolean, ParamArray files As String())
        ' Wraps the paths as FileDrop data with Copy both allowed and chosen, as a real drag would
        ' deliver them.
        Dim e As New DragEventArgs(New DataObject(DataFormats.FileDrop, files), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy)
        ' onList chooses the grid's drop handler or the form's. The first grid is passed as sender
        ' either way.
        CallForm(If(onList, "DataGridView1_DragDrop", "Form1_DragDrop"), Grid(1), e)
    End Sub

    Private Shared Function NewFile(ByVal dir As String, ByVal name As String, Optional ByVal data As Byte() = Nothing) As String
        ' Without data the file gets GoodFile's bytes. The full path is returned for the grid
        ' checks.
        File.WriteAllBytes(Path.Combine(dir, name), If(data, GoodFile()))
        Return Path.Combine(dir, name)
    End Function

    <Fact>
    Public Sub ListedFileShowsItsDateAndItsOutputName()
        ' Form1_Load has gone through the test host's arguments, none of them a .ts file.
        Assert.Empty(Column(1, 0))
        Dim dir As String = NewFolder()
        Dim file As String = NewFile(dir, "rec.ts")
        ' Called with 0 and one path. The row shows the path and its last write time, and the
        ' second grid shows the output name.
        CallForm("setFilesToDataGridView", 0, file)
        Assert.Equal({file}, Column(1, 0))
        Assert.Equal(IO.File.GetLastWriteTime(file), Grid(1)(1, 0).Value)
        ' With no output folder set, the output name is the input folder, a backslash and
        ' stem.000.ts, even where the platform separator differs.
        Assert.Equal({dir & "\rec.000.ts"}, Column(2, 0))
    End Sub

    <Fact>
    Public Sub FolderFilesAndDropsFillTheLists()
        Dim dir As String = NewFolder()
        Dim a As String = NewFile(dir, "a.ts")
        Dim b As String = NewFile(dir, "b.ts")
        Dim c As String = NewFile(dir, "c.txt")

        ' srcPath becomes the browser's starting folder, so pressing OK at once picks dir. The
        ' .txt file is left out of the list.
        ModuleField("srcPath").SetValue(Nothing, dir)
        WithDialog(Sub(d) Find(Of Button)(d, "OK").PerformClick(), Sub() Click("Button1"))
        Assert.Equal({a, b}, Column(1, 0).OrderBy(Function(f) f))

        WithDialog(Sub(d)
                       ' Sets the file dialog's unnamed combo box to both quoted names. After
                       ' Open, the list still holds just the same two paths.
                       Find(Of ComboBox)(d, "").Text = """b.ts"" ""a.ts"""
                       Find(Of Button)(d, "Open").PerformClick()
                   End Sub, Sub() Click("Button2"))
        Assert.Equal({a, b}, Column(1, 0).OrderBy(Function(f) f))

        ' A drop replaces the list rather than adding to it, and the .txt path is skipped.
        Drop(True, b, c)
        Assert.Equal({b}, Column(1, 0))
        Drop(False, c, a)
        Assert.Equal({a}, Column(1, 0))
        Assert.Equal({dir & "\a.000.ts"}, Column(2, 0))
    End Sub

    <Fact>
    Public Sub ClearButtonsEmptyBothListsOrTheSelectedRows()
        Dim dir As String = NewFolder()
        Drop(False, NewFile(dir, "a.ts"), NewFile(dir, "b.ts"), NewFile(dir, "c.ts"))
        ' Button4 removes only the selected middle row from both grids. Button3 then empties both.
        Grid(1).Rows(1).Selected = True
        Click("Button4")
        ' Dropped paths keep the separator Path.Combine gave them, while output names are joined
        ' with a backslash.
        Assert.Equal({dir & "/a.ts", dir & "/c.ts"}, Column(1, 0))
        Assert.Equal({dir & "\a.000.ts", dir & "\c.000.ts"}, Column(2, 0))
        Click("Button3")
        Assert.Empty(Column(1, 0))
        Assert.Empty(Column(2, 0))
    End Sub

    <Fact>
    Public Sub HeaderClickSortsByNameAscendingThenDescending()
        Dim dir As String = NewFolder()
        Drop(False, NewFile(dir, "b.ts"), NewFile(dir, "a.ts"), NewFile(dir, "c.ts"))
        ' Column 0 and row -1 make this a click on the first column's header.
        Dim e As New DataGridViewCellMouseEventArgs(0, -1, 0, 0, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))

        ' The first click sorts ascending and the second descending. The output grid follows the
        ' same order.
        CallForm("DataGridView1_ColumnHeaderMouseClick", Grid(1), e)
        Assert.Equal({"a", "b", "c"}, Column(1, 0).Select(Function(f) Path.GetFileNameWithoutExtension(f)))
        ' Backslashes become slashes, so GetFileNameWithoutExtension finds the name on this
        ' platform.
        Assert.Equal({"a.000", "b.000", "c.000"}, Column(2, 0).Select(Function(f) Path.GetFileNameWithoutExtension(f.Replace("\", "/"))))

        CallForm("DataGridView1_ColumnHeaderMouseClick", Grid(1), e)
        Assert.Equal({"c", "b", "a"}, Column(1, 0).Select(Function(f) Path.GetFileNameWithoutExtension(f)))
        Assert.Equal({"c.000", "b.000", "a.000"}, Column(2, 0).Select(Function(f) Path.GetFileNameWithoutExtension(f.Replace("\", "/"))))
    End Sub

    <Fact>
    Public Sub StartRewritesEachFileAsTheConsoleDoesAndShowsFailuresInRed()
        Dim dir As String = NewFolder()
        ' Six rows: a good file, one deleted before the run, two programs, a twin video PID, a PCR
        ' on the video PID, and one whose output name is taken.
        Drop(False, NewFile(dir, "good.ts"), NewFile(dir, "gone.ts"), NewFile(dir, "two.ts", Ts(Pat(programs:=2), Pmt(), Video(1000000000, 999990990), Audio(999995000))),
             NewFile(dir, "twin.ts", TwinVideoFile()), NewFile(dir, "vpcr.ts", VideoPcrFile()), NewFile(dir, "blocked.ts"))
        File.Delete(Path.Combine(dir, "gone.ts"))
        ' A folder holding the output name makes writing that file fail.
        Directory.CreateDirectory(Path.Combine(dir, "blocked.000.ts"))
        ' Button5 starts the run. Row i of the second grid reports input row i, with its message
        ' in column 1 and hh:mm:ss times in columns 2 and 3.
        Click("Button5")

        Assert.Equal("処理完了", Grid(2)(1, 0).Value)
        Assert.Matches("^\d\d:\d\d:\d\d$", CStr(Grid(2)(2, 0).Value))
        Assert.Matches("^\d\d:\d\d:\d\d$", CStr(Grid(2)(3, 0).Value))
        Dim console As String = NewFolder()
        NewFile(console, "good.ts")
        ' The same input run through the console must give identical bytes.
        RunConsole(console, "good.ts")
        Assert.Equal(File.ReadAllBytes(Path.Combine(console, "good.000.ts")), File.ReadAllBytes(Path.Combine(dir, "good.000.ts")))

        Assert.Equal("複数の映像が含まれています...処理できません", Grid(2)(1, 2).Value)
        ' Failure messages are shown in red.
        Assert.Equal(Color.Red, Grid(2)(1, 2).Style.ForeColor)
        Assert.False(File.Exists(Path.Combine(dir, "two.000.ts")))

        ' A file that can't be read, one with two video PIDs and an output that can't be written.
        Assert.Contains("gone.ts", CStr(Grid(2)(1, 1).Value))
        ' A file that cannot be read still gets its column 3 time.
        Assert.Matches("^\d\d:\d\d:\d\d$", CStr(Grid(2)(3, 1).Value))
        Assert.False(File.Exists(Path.Combine(dir, "gone.000.ts")))
        Assert.Equal("複数の映像が含まれています...処理できません", Grid(2)(1, 3).Value)
        Assert.False(File.Exists(Path.Combine(dir, "twin.000.ts")))
        Assert.Equal(VideoPcrFileOut(), File.ReadAllBytes(Path.Combine(dir, "vpcr.000.ts")))
        ' The write failure's message names the blocked output path.
        Assert.Contains("blocked.000.ts", CStr(Grid(2)(1, 5).Value))
    End Sub

    <Fact>
    Public Sub ForcedEndStopsALongFileAndShowsHowFarItGot()
        Dim dir As String = NewFolder()
        ' 50,000 extra frames, each PTS 3,003 ticks after the one before, keep the run going long
        ' enough to be stopped.
        Drop(False, NewFile(dir, "long.ts", Ts(GoodFile(), Ts(Enumerable.Range(1, 50000).Select(Function(i) Video(1000003003 + i * 3003L)).ToArray()))))
        ' Fires once, half a second in, and presses Button6 to force an end.
        Dim t As New Timer With {.Interval = 500}
        AddHandler t.Tick, Sub()
                               t.Stop()
                               Click("Button6")
                           End Sub
        t.Start()
        Click("Button5")
        ' The message gives the percentage reached, followed by the forced-end text.
        Assert.Matches("^\d+%\.\.\.強制終了$", CStr(Grid(2)(1, 0).Value))
    End Sub

    <Fact>
    Public Sub VersionMenuShowsTheVersionBox()
        Dim shown As String = Nothing
        WithDialog(Sub(d)
                       ' Joins every private string field of the version box into one text and
                       ' closes the box.
                       shown = String.Join(" ", d.GetType().GetFields(BindingFlags.NonPublic Or BindingFlags.Instance).Where(Function(f) f.FieldType Is GetType(String)).Select(Function(f) CStr(f.GetValue(d))))
                       d.Close()
                   End Sub, Sub() CType(form.MainMenuStrip.Items(1), ToolStripMenuItem).DropDownItems(0).PerformClick())
        Assert.Contains("Ver2.0.10.3", shown)
    End Sub

    <Fact>
    Public Sub LargerWindowWidensTheListsAndMovesTheButtons()
        Dim width As Integer = Grid(1).Width
        Dim height As Integer = Grid(1).Height
        Dim left As Integer = form.Controls("Button1").Left
        Dim top As Integer = form.Controls("Button5").Top
        ' Grows the window by 100 by 60 pixels.
        form.Size = New Size(form.Width + 100, form.Height + 60)
        Dim grown As Integer = Grid(1).Width - width
        Dim taller As Integer = Grid(1).Height - height
        ' Each grid widens by 80 to 100 pixels and deepens by 20 to 30.
        Assert.InRange(grown, 80, 100)
        Assert.InRange(taller, 20, 30)
        ' The lower grid matches the upper one's width, and Button1 shifts right by the same
        ' amount.
        Assert.Equal(width + grown, Grid(2).Width)
        Assert.Equal(left + grown, form.Controls("Button1").Left)
        ' Button5 drops by twice one grid's height gain.
        Assert.Equal(top + taller * 2, form.Controls("Button5").Top)
    End Sub

    <Fact>
    Public Sub FolderDialogSetsWhereOutputsGoAndANewInputFolderEmptiesTheLists()
        Dim dir As String = NewFolder()
        Dim out As String = NewFolder()
        Drop(False, NewFile(dir, "rec.ts"))

        ' An output folder redirects the listed output names there, and the run writes to it.
        SetFolders("", out)
        Assert.Equal({out & "\rec.000.ts"}, Column(2, 0))
        Click("Button5")
        Assert.Equal(GoodFileOut(), File.ReadAllBytes(Path.Combine(out, "rec.000.ts")))

        ' Clearing the output folder puts output names back beside the inputs.
        SetFolders("", "")
        Assert.Equal({dir & "\rec.000.ts"}, Column(2, 0))

        ' Setting an input folder empties both lists.
        SetFolders(dir, "")
        Assert.Empty(Column(1, 0))
        Assert.Empty(Column(2, 0))
    End Sub

    <Fact>
    Public Sub FoldersAndPatCheckAreKeptForTheNextStart()
        Dim dir As String = NewFolder()
        ' Both dialogs save on OK, so the file holds dir, no output folder, and false.
        SetFolders(dir, "")
        SetPatCheck(False)
        form.Close()

        ' The module values are overwritten, so the checks below pass only if the new form reads
        ' them back from the file.
        ModuleField("srcPath").SetValue(Nothing, "x")
        ModuleField("dstPath").SetValue(Nothing, "y")
        ModuleField("PATChek").SetValue(Nothing, True)
        Using second As New Form1()
            second.Show()
            Assert.Equal(dir, ModuleField("srcPath").GetValue(Nothing))
            ' The empty output folder was saved as Nothing but reads back as an empty string.
            Assert.Equal("", ModuleField("dstPath").GetValue(Nothing))
            Assert.Equal(False, ModuleField("PATChek").GetValue(Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub PatEntryWithoutReservedBitsIsProcessedOnlyWithTheCheckOff()
        Dim dir As String = NewFolder()
        Dim data As Byte() = GoodFile()
        Pat(reserved:=False).CopyTo(data, 0)
        Drop(False, NewFile(dir, "rec.ts", data))

        ' No settings file exists, so the check starts on and rejects the file.
        Click("Button5")
        Assert.Equal("ファイルが破損している可能性があります...終了します", Grid(2)(1, 0).Value)
        Assert.Equal(Color.Red, Grid(2)(1, 0).Style.ForeColor)
        Assert.False(File.Exists(Path.Combine(dir, "rec.000.ts")))

        ' With the check turned off and saved, the same row now succeeds.
        SetPatCheck(False)
        Click("Button5")
        Assert.Equal("処理完了", Grid(2)(1, 0).Value)
        Assert.True(File.Exists(Path.Combine(dir, "rec.000.ts")))
    End Sub

End Class
