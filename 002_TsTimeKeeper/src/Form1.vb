Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Threading

''' <summary>
''' Form1 keeps two grids whose rows are paired only by index. DataGridView1 lists the source .ts
''' files with their last-write times. DataGridView2 holds each file's output path, a status text
''' and start/end times. Button5 runs two background passes per file. GetInfoFromFileThread finds
''' the PAT, PMT, PIDs and first GOP. TimeKeepThread then rewrites PCR, PTS and DTS into the output
''' copy. Both passes share the buffer, the file streams and the PID fields below, so the rewrite
''' must follow the scan for the same file.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' Started with BeginInvoke from Button5_Click so the scan runs off the UI thread; c is the
    ''' DataGridView2 row whose status cell receives its messages.
    ''' </summary>
    Delegate Sub GetInfoFromFileThreadDelegate(ByVal c As Integer)
    Private GetInfoFromFileThreadInstance As GetInfoFromFileThreadDelegate = AddressOf GetInfoFromFileThread

    ''' <summary>
    ''' Same pattern for the rewrite pass, which relies on the PID and stream-number fields the scan
    ''' pass just filled in.
    ''' </summary>
    Delegate Sub TimeKeepThreadDelegate(ByVal c As Integer)
    Private TimeKeepThreadInstance As TimeKeepThreadDelegate = AddressOf TimeKeepThread

    ''' <summary>
    ''' The three UI-writer delegates are handed to Me.Invoke by the worker passes, so Button5 and
    ''' DataGridView2 are only changed on the UI thread.
    ''' </summary>
    Delegate Sub WriteButton5TextDelegate(ByVal Value As String)
    Private WriteButton5TextInstance As WriteButton5TextDelegate = AddressOf WriteButton5Text

    Delegate Sub WriteDataGridView2Delegate(ByVal i As Integer, ByVal Value As String)
    Private WriteDataGridView2Instance As WriteDataGridView2Delegate = AddressOf WriteDataGridView2

    Delegate Sub ForeColorDataGridView2Delegate(ByVal c As Integer, ByVal Value As Color)
    Private ForeColorDataGridView2Instance As ForeColorDataGridView2Delegate = AddressOf ForeColorDataGridView2

    ''' <summary>
    ''' Target PTS for the first DTS-flagged video frame of each output file; every later timestamp
    ''' is shifted by the same bias. At the 90 kHz clock of MPEG-2 TS timestamps this is 3600
    ''' seconds.
    ''' </summary>
    Private Const startVideoPTS As Long = 324000000

    '***** Data Grid View 2 readonly column width  *****
    Private Const DataGriedViewColum0Width = 362 ' FileName
    Private Const DataGriedViewColum1Width = 112 ' FileCondition
    Private Const DataGriedViewColum2Width = 76 ' StartTime
    Private Const DataGriedViewColum3Width = 76 ' EndTime
    Private Const DataGriedViewScrollBWidth = 20 ' Scroll Bar
    Private Const DataGriedViewRowCount = 20 ' Rows at least, filled up with blank ones

    ''' <summary>
    ''' Set by Button5_Click for the current row before each worker starts; both workers open these
    ''' paths.
    ''' </summary>
    Private srcFileName As String
    Private dstFileName As String

    ''' <summary>
    ''' Sort direction, cast to SortOrder on each header click: 0 before the first click, then
    ''' alternating 1 (Ascending) and 2 (Descending).
    ''' </summary>
    Private _sorder As Integer = 0

    ''' <summary>
    ''' Raised by Button6 on the UI thread; the worker outer loops and the row loop of Button5_Click
    ''' poll it, so a stop takes effect when the current inner packet search returns.
    ''' </summary>
    Private bForcedEnding As Boolean
    ''' <summary>
    ''' True for the whole of a Button5 run; the menu, drag-drop and header-click handlers return at
    ''' once while it is set, so the grids are not rebuilt mid-run.
    ''' </summary>
    Private bIsExecute As Boolean

    ' 動画データ格納変数
    Private nVideo(1540095) As Byte ' 188 * 8192 bytes
    ''' <summary>
    ''' Byte offsets of the current 188-byte packet in nVideo and in the file. The workers start
    ''' both at -188 so the first +188 step lands on 0; the get/set helper functions address packets
    ''' through nBuffPoint.
    ''' </summary>
    Private nBuffPoint, nFilePoint As Long
    ''' <summary>
    ''' Count of valid bytes from the last Read into nVideo; a packet start beyond readSize - 1
    ''' triggers the next read, and a read of 0 means end of file.
    ''' </summary>
    Private readSize As Integer

    ''' <summary>
    ''' rfs is reopened by each pass on srcFileName, ofs only by TimeKeepThread on dstFileName; each
    ''' pass closes what it opened in its Finally block.
    ''' </summary>
    Private rfs As FileStream
    Private ofs As FileStream

    ' PID
    Private bPAT, bPMT, bPCRPID, bVideoPID, bAudioPID, bGOP As Boolean
    ''' <summary>
    ''' Filled by GetInfoFromFileThread: PMT_PID from the single PAT program, PCR_PID from the PMT,
    ''' and Video_PID/Audio_PID once exactly one candidate of each remains. TimeKeepThread matches
    ''' packets against these.
    ''' </summary>
    Private PMT_PID, PCR_PID, Video_PID, Audio_PID As Integer
    ''' <summary>
    ''' -1 means no matching PES seen yet. The first one found fixes the stream number: the low four
    ''' bits of a 0xE_ video stream_id, or the low five bits of a 0xC0–0xDF audio one. After that
    ''' only PES with that number are used.
    ''' </summary>
    Private VideoStreamID As Integer = -1
    Private AudioStreamID As Integer = -1


    ''' <summary>
    ''' Restores srcPath, dstPath and PATChek from a BinaryFormatter settings.config next to the
    ''' executable, clearing any path whose folder no longer exists. Without that file both paths
    ''' are empty and the PAT check is on. It then loads any .ts files given on the command line and
    ''' pads both grids to the minimum row count.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim fps As String = Application.StartupPath + "\settings.config"

        If System.IO.File.Exists(fps) = True Then
            Dim mySettings As New Settings
            Dim bf As New BinaryFormatter
            Dim fs As New FileStream(fps, FileMode.Open)

            mySettings = CType(bf.Deserialize(fs), Settings)

            fs.Close()

            With mySettings
                srcPath = .srcPath
                dstPath = .dstPath
                PATChek = .PATChek
            End With

            mySettings = Nothing

            ' GetDirectoryName tests the folder that contains the stored path, so the path is
            ' cleared when that parent folder is gone.
            If System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(srcPath)) = False Then srcPath = ""
            If System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(dstPath)) = False Then dstPath = ""
        Else
            srcPath = ""
            dstPath = ""
            PATChek = True
        End If

        '***** Set selection color to InactiveCaption *****
        DataGridView1.DefaultCellStyle.SelectionBackColor = SystemColors.InactiveCaption
        DataGridView2.DefaultCellStyle.SelectionBackColor = SystemColors.InactiveCaption

        '***** Set selection color to black *****
        DataGridView1.DefaultCellStyle.SelectionForeColor = Color.Black
        DataGridView2.DefaultCellStyle.SelectionForeColor = Color.Black

        '***** Data Grid View clear message *****
        DataGridView1.Rows.Clear()
        DataGridView2.Rows.Clear()

        Dim args() As String = System.Environment.GetCommandLineArgs
        Dim i, c As Integer

        i = 0
        c = 0
        ' args(0) is the executable itself, which the i > 0 test skips; c counts only accepted .ts
        ' files, so the rows are filled without gaps.
        If 1 < args.Length Then
            For Each file As String In args
                If 0 < i Then
                    If Path.GetExtension(file).ToLower() = ".ts" Then
                        setFilesToDataGridView(c, file)
                        c += 1
                    End If
                End If
                i += 1
            Next
        End If

        ' Both grids are padded together so every DataGridView1 row index has a partner row in
        ' DataGridView2.
        If DataGridView1.RowCount < DataGriedViewRowCount Then
            DataGridView1.RowCount = DataGriedViewRowCount
            DataGridView2.RowCount = DataGriedViewRowCount
        End If

        '***** Clear selection in dataGridView1, dataGridView2 *****
        DataGridView1.ClearSelection()
        DataGridView2.ClearSelection()

    End Sub

    ''' <summary>
    ''' Grows the controls with the form: the grid widths follow the form width less a 103-pixel
    ''' margin, and extra height is split equally between the two grids. Example: a 600-pixel-high
    ''' form with two 200-pixel grids gives diff_h = (600 - 400 - 146) \ 2 = 27. Each grid then
    ''' gains 27, DataGridView2 and its buttons move down 27, and Button5/Button6 move down 54.
    ''' Nothing changes at or below 597 wide or 496 high.
    ''' </summary>
    Private Sub Form1_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Me.ResizeRedraw = False

        Dim diff_w, diff_h As Integer
        If 597 < Me.Width Then
            diff_w = Me.Width - DataGridView1.Width - 103
            DataGridView1.Width = DataGridView1.Width + diff_w
            DataGridView2.Width = DataGridView2.Width + diff_w
            ' The first column takes the leftover width only when that exceeds its 362-pixel
            ' constant, so resizing never sets it below that.
            If DataGriedViewColum0Width < (DataGridView1.Width - DataGriedViewColum1Width - DataGriedViewScrollBWidth) Then
                DataGridView1.Columns(0).Width = DataGridView1.Width - DataGriedViewColum1Width - DataGriedViewScrollBWidth
            End If
            If DataGriedViewColum0Width < (DataGridView2.Width - (DataGridView2.Columns(1).Width + DataGriedViewColum2Width + DataGriedViewColum3Width + DataGriedViewScrollBWidth)) Then
                DataGridView2.Columns(0).Width = DataGridView2.Width - (DataGridView2.Columns(1).Width + DataGridView2.Columns(2).Width + DataGridView2.Columns(3).Width + DataGriedViewScrollBWidth)
            End If
            Button1.Left = Button1.Left + diff_w
            Button2.Left = Button2.Left + diff_w
            Button3.Left = Button3.Left + diff_w
            Button4.Left = Button4.Left + diff_w
            Button5.Left = Button5.Left + diff_w
        End If

        If 496 < Me.Height Then
            diff_h = (Me.Height - DataGridView1.Height - DataGridView2.Height - 146) \ 2
            DataGridView1.Height = DataGridView1.Height + diff_h
            DataGridView2.Top = DataGridView2.Top + diff_h
            DataGridView2.Height = DataGridView2.Height + diff_h
            Label2.Top = Label2.Top + diff_h
            Button3.Top = Button3.Top + diff_h
            Button4.Top = Button4.Top + diff_h
            Button5.Top = Button5.Top + diff_h * 2
            Button6.Top = Button6.Top + diff_h * 2
        End If

        Me.ResizeRedraw = True
    End Sub

    ''' <summary>
    ''' Opens Form2 modally. Afterward a changed source path clears the lists through Button3_Click,
    ''' and a changed output path recomputes every output name, compared against the values copied
    ''' before the dialog opened.
    ''' </summary>
    Private Sub 入出力設定ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 入出力設定ToolStripMenuItem.Click
        If bIsExecute = True Then Exit Sub

        Dim form As New Form2
        Dim currentSrcPath As String = srcPath
        Dim currentDstPath As String = dstPath

        form.ShowDialog(Me)
        form.Dispose()

        If currentSrcPath <> srcPath Then Call Button3_Click(sender, e)
        If currentDstPath <> dstPath Then
            Call setFilesFromDataGriedVew1()
            DataGridView1.ClearSelection()
            DataGridView2.ClearSelection()
        End If

    End Sub

    Private Sub バージョン情報ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles バージョン情報ToolStripMenuItem.Click
        MsgBox("    TsTimeKeeper" & ControlChars.NewLine & "       Ver2.0.10.3")
    End Sub

    ''' <summary>
    ''' Opens Form3 modally; like the other settings, it is refused while a run is in progress.
    ''' </summary>
    Private Sub PATテーブルチェックToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PATテーブルチェックToolStripMenuItem.Click
        If bIsExecute = True Then Exit Sub

        Dim form As New Form3

        form.ShowDialog(Me)
        form.Dispose()
    End Sub

    ''' <summary>
    ''' Accepts only file-drop data and shows it as a copy; DataGridView1 has an identical handler.
    ''' </summary>
    Private Sub Form1_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles MyBase.DragEnter
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    ''' <summary>
    ''' Replaces both lists with the dropped files, keeping only .ts names; i counts only accepted
    ''' files, so the rows are filled without gaps.
    ''' </summary>
    Private Sub Form1_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles MyBase.DragDrop
        If bIsExecute = True Then Exit Sub
        Dim files As String() = CType(e.Data.GetData(DataFormats.FileDrop, False), String())
        Dim i As Integer

        '***** Data Grid View clear message *****
        DataGridView1.Rows.Clear()
        DataGridView2.Rows.Clear()

        i = 0
        If 0 < files.Length Then
            For Each file As String In files
                If Path.GetExtension(file).ToLower() = ".ts" Then
                    setFilesToDataGridView(i, file)
                    i += 1
                End If
            Next
        End If

        If DataGridView1.RowCount < DataGriedViewRowCount Then
            DataGridView1.RowCount = DataGriedViewRowCount
            DataGridView2.RowCount = DataGriedViewRowCount
        End If

        '***** Clear selection in dataGridView1, dataGridView2 *****
        DataGridView1.ClearSelection()
        DataGridView2.ClearSelection()

    End Sub

    Private Sub DataGridView1_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles DataGridView1.DragEnter
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    ''' <summary>
    ''' Behaves like a drop on the form: existing rows are discarded before the dropped .ts files
    ''' are added.
    ''' </summary>
    Private Sub DataGridView1_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles DataGridView1.DragDrop
        If bIsExecute = True Then Exit Sub
        Dim files As String() = CType(e.Data.GetData(DataFormats.FileDrop, False), String())
        Dim i As Integer

        '***** Data Grid View clear message *****
        DataGridView1.Rows.Clear()
        DataGridView2.Rows.Clear()

        i = 0
        For Each file As String In files
            If Path.GetExtension(file).ToLower() = ".ts" Then
                setFilesToDataGridView(i, file)
                i += 1
            End If
        Next

        If DataGridView1.RowCount < DataGriedViewRowCount Then
            DataGridView1.RowCount = DataGriedViewRowCount
            DataGridView2.RowCount = DataGriedViewRowCount
        End If

        '***** Clear selection in dataGridView1, dataGridView2 *****
        DataGridView1.ClearSelection()
        DataGridView2.ClearSelection()

    End Sub

    ''' <summary>
    ''' Sorts DataGridView1 with CustomComparer, then rebuilds DataGridView2 in the new order,
    ''' because the two grids are linked only by row index.
    ''' </summary>
    Private Sub DataGridView1_ColumnHeaderMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles DataGridView1.ColumnHeaderMouseClick
        Dim bCondition As Boolean
        If bIsExecute = True Then Exit Sub

        '***** Currnt Grid Count *****
        Dim i As Integer
        ' Finds the first row with an empty name and sets RowCount to i + 1, dropping the padding
        ' rows before the sort and leaving one blank row. If no row is empty, i ends at RowCount
        ' and one row is added.
        For i = 0 To DataGridView1.RowCount - 1
            bCondition = String.IsNullOrEmpty(DataGridView1(0, i).Value)
            If bCondition = True Then Exit For
        Next
        DataGridView1.RowCount = i + 1

        '***** Sort *****
        If _sorder = 1 Then
            _sorder = 2
        Else
            _sorder = 1
        End If
        DataGridView1.Sort(New CustomComparer(CType(_sorder, SortOrder)))

        '***** Set Grid Count *****
        If DataGridView1.RowCount < DataGriedViewRowCount Then DataGridView1.RowCount = DataGriedViewRowCount

        ' Output rows are regenerated from the sorted names rather than moved, so the status and
        ' time cells of DataGridView2 start empty again.
        DataGridView2.Rows.Clear()
        DataGridView2.RowCount = DataGridView1.RowCount
        setFilesFromDataGriedVew1()

        '***** Clear selection in dataGridView1, dataGridView2 *****
        DataGridView1.ClearSelection()
        DataGridView2.ClearSelection()
    End Sub

    ''' <summary>
    ''' Loads every .ts file in the top level of the chosen folder, replacing the current lists; an
    ''' empty folder name from SelectFolder leaves the lists untouched.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim folderName As String = SelectFolder(Me, srcPath)
        Dim fileArray() As String
        Dim fileName As String
        Dim i As Integer

        If String.IsNullOrEmpty(folderName) = True Then Exit Sub

        fileArray = Directory.GetFiles(folderName, "*.ts", SearchOption.TopDirectoryOnly)

        '***** Data Grid View clear message *****
        DataGridView1.Rows.Clear()
        DataGridView2.Rows.Clear()

        i = 0
        For Each fileName In fileArray
            If Path.GetExtension(fileName).ToLower() = ".ts" Then
                setFilesToDataGridView(i, fileName)
                i += 1
            End If
        Next

        If DataGridView1.RowCount < DataGriedViewRowCount Then
            DataGridView1.RowCount = DataGriedViewRowCount
            DataGridView2.RowCount = DataGriedViewRowCount
        End If

        '***** Clear selection in dataGridView1, dataGridView2 *****
        DataGridView1.ClearSelection()
        DataGridView2.ClearSelection()
    End Sub

    ''' <summary>
    ''' Same as Button1_Click, but for an explicit file selection; Nothing from SelectFiles leaves
    ''' the lists untouched.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Dim fileArray() As String
        Dim fileName As String
        Dim i As Integer

        fileArray = SelectFiles(srcPath)
        If fileArray Is Nothing Then Exit Sub

        '***** Data Grid View clear message *****
        DataGridView1.Rows.Clear()
        DataGridView2.Rows.Clear()

        i = 0
        For Each fileName In fileArray
            If Path.GetExtension(fileName).ToLower() = ".ts" Then
                setFilesToDataGridView(i, fileName)
                i += 1
            End If
        Next

        If DataGridView1.RowCount < DataGriedViewRowCount Then
            DataGridView1.RowCount = DataGriedViewRowCount
            DataGridView2.RowCount = DataGriedViewRowCount
        End If

        '***** Clear selection in dataGridView1, dataGridView2 *****
        DataGridView1.ClearSelection()
        DataGridView2.ClearSelection()
    End Sub

    ''' <summary>
    ''' Removing row 0 RowCount - 1 times leaves a single row in each grid. The column widths then
    ''' go back to their constants, with DataGridView2's name column taking any leftover width, and
    ''' both grids are padded to 20 rows.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        Dim i As Integer
        Dim w As Integer

        For i = 0 To (DataGridView1.RowCount - 2)
            DataGridView1.Rows.RemoveAt(0)
            DataGridView2.Rows.RemoveAt(0)
        Next

        DataGridView1.Columns(0).Width = DataGridView1.Width - DataGridView1.Columns(1).Width - DataGriedViewScrollBWidth

        DataGridView2.Columns(1).Width = DataGriedViewColum1Width
        w = DataGridView2.Width - DataGriedViewColum1Width - DataGriedViewColum2Width - DataGriedViewColum3Width - DataGriedViewScrollBWidth
        If w < DataGriedViewColum0Width Then
            DataGridView2.Columns(0).Width = DataGriedViewColum0Width
        Else
            DataGridView2.Columns(0).Width = w
        End If

        '***** Set Grid Count *****
        DataGridView1.RowCount = DataGriedViewRowCount
        DataGridView2.RowCount = DataGriedViewRowCount

        '***** Clear selection in dataGridView1, dataGridView2 *****
        DataGridView1.ClearSelection()
        DataGridView2.ClearSelection()

    End Sub

    ''' <summary>
    ''' Deletes the selected rows from both grids, refits the column widths to the remaining text
    ''' and pads the grids back to the minimum row count.
    ''' </summary>
    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        Dim dgv1 As DataGridView = DataGridView1
        Dim dgv2 As DataGridView = DataGridView2
        Dim row As DataGridViewRow
        Dim g As Graphics
        Dim sf As StringFormat
        Dim ColW1, ColW2, ColW3, nColWidth, i As Integer

        If dgv1.SelectedRows.Count < 1 Then Exit Sub

        ' Each DataGridView2 row is removed at the index of its DataGridView1 partner before that
        ' partner goes, keeping the pairs aligned; the uncommitted new row is skipped.
        For Each row In dgv1.SelectedRows
            If row.IsNewRow = False Then
                dgv2.Rows.RemoveAt(row.Index)
                dgv1.Rows.Remove(row)
            End If
        Next

        g = Graphics.FromHwnd(DataGridView1.Handle)
        sf = New StringFormat
        ' ColW1, ColW2 and ColW3 start at the constants and grow to the widest measured text of,
        ' respectively, DataGridView1's names, DataGridView2's output names and DataGridView2's
        ' status column.
        ColW1 = DataGriedViewColum0Width
        ColW2 = DataGriedViewColum0Width
        ColW3 = DataGriedViewColum1Width

        For i = 0 To (DataGridView1.Rows.Count - 1)
            nColWidth = g.MeasureString(CStr(dgv1(0, i).Value), dgv1.Font, Integer.MaxValue, sf).Width
            If ColW1 < nColWidth Then ColW1 = nColWidth
            nColWidth = g.MeasureString(CStr(dgv2(0, i).Value), dgv2.Font, Integer.MaxValue, sf).Width
            If ColW2 < nColWidth Then ColW2 = nColWidth
            nColWidth = g.MeasureString(CStr(dgv2(1, i).Value), dgv2.Font, Integer.MaxValue, sf).Width
            If ColW3 < nColWidth Then ColW3 = nColWidth
        Next

        ' Widths change only when the current columns overflow their grid. DataGridView2 sizes its
        ' status column first, then gives the output-name column whatever remains, each at least
        ' as wide as its widest text.
        If dgv1.Width < (dgv1.Columns(0).Width + dgv1.Columns(1).Width + DataGriedViewScrollBWidth) Then
            nColWidth = dgv1.Width - dgv1.Columns(1).Width - DataGriedViewScrollBWidth
            If ColW1 < nColWidth Then dgv1.Columns(0).Width = nColWidth
        End If

        If dgv2.Width < (dgv2.Columns(0).Width + dgv2.Columns(1).Width + dgv2.Columns(2).Width + dgv2.Columns(3).Width + DataGriedViewScrollBWidth) Then
            nColWidth = dgv2.Width - dgv2.Columns(0).Width - dgv2.Columns(2).Width - dgv2.Columns(3).Width - DataGriedViewScrollBWidth
            If ColW3 < nColWidth Then
                dgv2.Columns(1).Width = nColWidth
            Else
                dgv2.Columns(1).Width = ColW3
            End If

            nColWidth = dgv2.Width - dgv2.Columns(1).Width - dgv2.Columns(2).Width - dgv2.Columns(3).Width - DataGriedViewScrollBWidth
            If ColW2 < nColWidth Then
                dgv2.Columns(0).Width = nColWidth
            Else
                dgv2.Columns(0).Width = ColW2
            End If
        End If

        '***** Set Grid Count *****
        If dgv1.RowCount < DataGriedViewRowCount Then
            dgv1.RowCount = DataGriedViewRowCount
            dgv2.RowCount = DataGriedViewRowCount
        End If

        '***** Clear selection in dataGridView1, dataGridView2 *****
        dgv1.ClearSelection()
        dgv2.ClearSelection()
        g.Dispose()

    End Sub

    ''' <summary>
    ''' Handles, one at a time, every row that has a source name and an output path with a folder
    ''' part. For each, it marks the row and runs the scan pass. Only if the scan found the PMT or
    ''' PCR PID, video, audio and a GOP does it run the rewrite pass; otherwise the scan's status
    ''' text stays. Buttons 1–4 are disabled and bIsExecute is set for the whole run.
    ''' </summary>
    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        Dim i, w As Integer
        Dim msg2 As String
        Dim g As Graphics
        Dim sf As StringFormat
        Dim result As IAsyncResult

        If bIsExecute = True Then Exit Sub


        bIsExecute = True
        Button1.Enabled = False
        Button2.Enabled = False
        Button4.Enabled = False
        Button3.Enabled = False
        bForcedEnding = False

        g = Graphics.FromHwnd(DataGridView1.Handle)
        sf = New StringFormat

        For i = 0 To (DataGridView1.RowCount - 1)
            ' Rows with an empty name (the padding rows) or an output path without a folder part
            ' are skipped; And evaluates both sides, so GetDirectoryName also runs for blank rows.
            If (String.IsNullOrEmpty(DataGridView1(0, i).Value) = False) And (String.IsNullOrEmpty(System.IO.Path.GetDirectoryName(DataGridView2(0, i).Value)) = False) Then

                srcFileName = DataGridView1(0, i).Value
                dstFileName = DataGridView2(0, i).Value

                If 0 < i Then
                    DataGridView1.Rows(i - 1).Selected = False
                    DataGridView2.Rows(i - 1).Selected = False
                End If
                DataGridView1.Rows(i).Selected = True
                DataGridView2.Rows(i).Selected = True

                Button5.ForeColor = Color.DarkRed
                Button5.Image = My.Resources.ajax_loader_2

                DataGridView2(2, i).Value = TimeString ' Format -> HH:MM:SS

                msg2 = "PAT,PMT,GOP 検索中"
                DataGridView2(1, i).Value = msg2
                w = g.MeasureString(msg2, DataGridView1.Font, Integer.MaxValue, sf).Width
                If DataGridView2.Columns(1).Width < w Then DataGridView2.Columns(1).Width = w

                ' The worker runs through the delegate's BeginInvoke while this loop keeps pumping
                ' messages with DoEvents. The workers' Me.Invoke calls need the UI thread to
                ' process messages, and the same pump lets a Button6 click set bForcedEnding.
                ' Blocking here in EndInvoke would leave those Me.Invoke calls waiting.
                result = GetInfoFromFileThreadInstance.BeginInvoke(i, Nothing, Nothing)
                While (result.IsCompleted = False)
                    Thread.Sleep(1)
                    Application.DoEvents()
                End While
                Try
                    ' EndInvoke re-raises any exception the worker rethrew after writing its
                    ' message into row i.
                    GetInfoFromFileThreadInstance.EndInvoke(result)
                Catch ex As Exception
                    bGOP = False ' the search failed: its message is in the list
                End Try

                If bForcedEnding = True Then Exit For

                ' 次の処理に進んだ場合の処理
                If (bPMT And bGOP And bVideoPID And bAudioPID) Or (bPCRPID And bVideoPID And bAudioPID And bGOP) Then
                    msg2 = "PCR,PTS,DTS 変更中"

                    DataGridView2(1, i).Style.ForeColor = Color.Black
                    DataGridView2(1, i).Value = msg2

                    w = g.MeasureString(msg2, DataGridView1.Font, Integer.MaxValue, sf).Width
                    If DataGridView2.Columns(1).Width < w Then DataGridView2.Columns(1).Width = w

                    Button5.Image = My.Resources.ajax_loader_2

                    result = TimeKeepThreadInstance.BeginInvoke(i, Nothing, Nothing)

                    While (result.IsCompleted = False)
                        Thread.Sleep(1)
                        Application.DoEvents()
                    End While

                    ' The rewrite pass may have replaced the status text with an exception or
                    ' forced-end message, so the column is widened to fit whatever text is there
                    ' now.
                    msg2 = DataGridView2(1, i).Value
                    w = g.MeasureString(msg2, DataGridView1.Font, Integer.MaxValue, sf).Width

                    If DataGridView2.Columns(1).Width < w Then DataGridView2.Columns(1).Width = w
                    Try
                        TimeKeepThreadInstance.EndInvoke(result)
                    Catch ex As Exception
                        Continue For ' the rewrite failed: its message stays in the list
                    End Try

                    If bForcedEnding = True Then Exit For

                    DataGridView2(1, i).Style.ForeColor = Color.Black
                    DataGridView2(1, i).Value = "処理完了"

                    Button5.Image = Nothing
                    Button5.ForeColor = Color.Black
                    Button5.Text = "開始"

                    DataGridView2(3, i).Value = TimeString ' Format -> HH:MM:SS Reset EndTime
                Else
                    ' Scan failed: the column is only widened to fit the message the scan left.
                    msg2 = DataGridView2(1, i).Value
                    w = g.MeasureString(msg2, DataGridView1.Font, Integer.MaxValue, sf).Width
                    If DataGridView2.Columns(1).Width < w Then DataGridView2.Columns(1).Width = w
                End If
                Button5.Image = Nothing
                Button5.ForeColor = Color.Black
                Button5.Text = "開始"
                DataGridView2(3, i).Value = TimeString ' Format -> HH:MM:SS Reset EndTime

            End If
        Next

        ' Restores the start button and re-enables the list buttons after the last row or a forced
        ' stop.
        Button5.Image = Nothing
        Button5.ForeColor = Color.Black
        Button5.Text = "開始"

        Button1.Enabled = True
        Button2.Enabled = True
        Button4.Enabled = True
        Button3.Enabled = True

        bIsExecute = False
        g.Dispose()

        '***** Clear selection in dataGridView1, dataGridView2 *****
        DataGridView1.ClearSelection()
        DataGridView2.ClearSelection()

    End Sub

    ''' <summary>
    ''' Only raises the flag; the running worker and the row loop in Button5_Click act on it at
    ''' their next check.
    ''' </summary>
    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click
        bForcedEnding = True
    End Sub

    ''' <summary>
    ''' Walks the start of srcFileName packet by packet to find three things: the PAT, the PMT of
    ''' its single program (PCR PID and stream PIDs by stream_type), and the first video and audio
    ''' PES headers of one stream each. Results go into the shared PID, stream-number and flag
    ''' fields. A failed check leaves a red message in status row c, and progress goes to Button5
    ''' through Me.Invoke.
    ''' </summary>
    Private Sub GetInfoFromFileThread(ByVal c As Integer)
        Dim adpBytes As Integer
        Dim bTopGOP As Boolean
        Dim i, nExitStatus, streamID, transport_packet_ck As Integer
        Dim PMT_PIDs, Video_PIDs, Audio_PIDs As List(Of Integer)
        Dim nBuffPoint As Long ' shadows the field, which the get/set helpers read

        Try
            rfs = New FileStream(srcFileName, FileMode.Open, FileAccess.Read)

            nBuffPoint = 0
            PMT_PIDs = New List(Of Integer)
            Video_PIDs = New List(Of Integer)
            Audio_PIDs = New List(Of Integer)

            bTopGOP = True
            nExitStatus = 0

            ' Every flag and stream number is reset per file, because these fields keep their
            ' values from the previous row.
            bPAT = False
            bPMT = False
            bPCRPID = False
            bVideoPID = False
            bAudioPID = False
            bGOP = False

            VideoStreamID = -1
            AudioStreamID = -1

            PMT_PIDs.Clear()
            Video_PIDs.Clear()
            Audio_PIDs.Clear()

            ' Starting at -188 makes the first step of the inner loop land on offset 0.
            nBuffPoint = -188
            nFilePoint = -188

            readSize = rfs.Read(nVideo, 0, nVideo.Length)
            ' Each outer pass resumes the packet walk until the inner loop stops on one event: a
            ' bad PAT program count, the PMT, a matching PES start or end of file. It then updates
            ' the progress text and checks whether everything is known. Progress example:
            ' 94,000,000 bytes into a 188,000,000-byte file shows 50%.
            While bForcedEnding = False
                '***** Write Button5 *****
                Me.Invoke(WriteButton5TextInstance, New Object() {(((nFilePoint * 100) \ (rfs.Length)).ToString & "%")})
                '***** Draw DataGridView *****
                Application.DoEvents()
                While True
                    nBuffPoint = nBuffPoint + 188
                    nFilePoint = nFilePoint + 188
                    ' A refill always loads nVideo from offset 0; the buffer is a whole number of
                    ' 188-byte packets, so packet starts stay aligned with the file as long as the
                    ' file begins on a packet.
                    If (readSize - 1) < nBuffPoint Then
                        readSize = rfs.Read(nVideo, 0, nVideo.Length)
                        If readSize = 0 Then Exit While
                        nBuffPoint = 0
                    End If

                    ' Get PMT PIDs from PAT
                    If bPAT = False AndAlso _
                        (nVideo(nBuffPoint + 1) And 31) * 256 + nVideo(nBuffPoint + 2) = &H0 AndAlso _
                        nVideo(nBuffPoint + 5) * 16 + (nVideo(nBuffPoint + 6) And 240) \ 16 = 11 Then
                        ' The test above matches PID 0 and table_id 0x00 followed by the 0xB flag
                        ' nibble (11), taking table_id at offset 5, that is, with a zero
                        ' pointer_field. Each 4-byte program entry starts at offset 13:
                        ' program_number, then a 13-bit PID. Example: section_length 17 gives i =
                        ' 0 and 4, two entries, leaving out the header and CRC.
                        For i = 0 To (nVideo(nBuffPoint + 6) And 15) * 256 + nVideo(nBuffPoint + 7) - 10 Step 4
                            ' With PATChek on, an entry counts only if its three reserved bits are
                            ' all set (And 224 = 224). In both modes program_number 0 is skipped
                            ' and a duplicate PID is added only once.
                            If PATChek = True Then
                                ' PATチェック ON
                                If nVideo(nBuffPoint + i + 13) * 256 + nVideo(nBuffPoint + i + 14) <> 0 AndAlso _
                                    (nVideo(nBuffPoint + i + 15) And 224) = 224 Then
                                    If PMT_PIDs.IndexOf((nVideo(nBuffPoint + i + 15) * 256 + nVideo(nBuffPoint + i + 16)) And &H1FFF) = -1 Then
                                        PMT_PIDs.Add((nVideo(nBuffPoint + i + 15) * 256 + nVideo(nBuffPoint + i + 16)) And &H1FFF)
                                    End If
                                End If
                            Else
                                ' PATチェック OFF
                                If nVideo(nBuffPoint + i + 13) * 256 + nVideo(nBuffPoint + i + 14) <> 0 AndAlso _
                                    PMT_PIDs.IndexOf((nVideo(nBuffPoint + i + 15) * 256 + nVideo(nBuffPoint + i + 16)) And &H1FFF) = -1 Then
                                    PMT_PIDs.Add((nVideo(nBuffPoint + i + 15) * 256 + nVideo(nBuffPoint + i + 16)) And &H1FFF)
                                End If
                            End If
                        Next
                        bPAT = True
                    End If

                    ' Once the PAT is read, every later packet re-checks the count: no program
                    ' gives status 1, more than one gives status 3, and exactly one sets PMT_PID.
                    If bPAT = True Then
                        Select Case PMT_PIDs.Count
                            Case 0
                                nExitStatus = 1                       ' send error msg e.g. Some files may be corrupted
                                bPMT = False
                                Exit While
                            Case 1
                                PMT_PID = PMT_PIDs(0)
                            Case Else
                                nExitStatus = 3 ' Un Process
                                bPMT = False
                                Exit While
                        End Select
                    End If

                    ' Get PCR & Video & Audio PID
                    If bPMT = False AndAlso PMT_PID = (nVideo(nBuffPoint + 1) And 31) * 256 + nVideo(nBuffPoint + 2) AndAlso _
                        nVideo(nBuffPoint + 5) * 16 + (nVideo(nBuffPoint + 6) And &HF0) \ 16 = 43 Then
                        ' The PMT is matched on PMT_PID with table_id 0x02 and the 0xB nibble
                        ' (43). PCR_PID comes from bytes 13–14, and the elementary-stream loop
                        ' starts at the 12-bit program_info_length plus 0x11.
                        PCR_PID = (nVideo(nBuffPoint + 13) And 31) * 256 + nVideo(nBuffPoint + 14)
                        bPCRPID = True
                        Dim sectionLength, esPoint As Integer

                        sectionLength = (nVideo(nBuffPoint + 6) And &HF) * 256 + nVideo(nBuffPoint + 7)
                        esPoint = (nVideo(nBuffPoint + 15) And &HF) * 256 + nVideo(nBuffPoint + 16) + &H11
                        ' Each entry is stream_type, a 13-bit PID and a 12-bit ES_info_length.
                        ' PIDs of type 0x02 (MPEG-2 video) go to Video_PIDs and type 0x0F (AAC
                        ' audio) to Audio_PIDs, and esPoint steps over the 5 header bytes plus the
                        ' descriptors.
                        While esPoint < sectionLength
                            Select Case nVideo(nBuffPoint + esPoint)
                                Case &H2
                                    If Video_PIDs.IndexOf((nVideo(nBuffPoint + 1 + esPoint) And &H1F) * 256 + nVideo(nBuffPoint + 2 + esPoint)) = -1 Then
                                        Video_PIDs.Add((nVideo(nBuffPoint + 1 + esPoint) And &H1F) * 256 + nVideo(nBuffPoint + 2 + esPoint))
                                    End If
                                Case &HF
                                    If Audio_PIDs.IndexOf((nVideo(nBuffPoint + 1 + esPoint) And &H1F) * 256 + nVideo(nBuffPoint + 2 + esPoint)) = -1 Then
                                        Audio_PIDs.Add((nVideo(nBuffPoint + 1 + esPoint) And &H1F) * 256 + nVideo(nBuffPoint + 2 + esPoint))
                                    End If
                            End Select
                            esPoint = esPoint + (nVideo(nBuffPoint + 3 + esPoint) And &HF) * 256 + nVideo(nBuffPoint + 4 + esPoint) + 5
                        End While
                        ' bPMT keeps this branch from running again if the PMT repeats later in
                        ' the file.
                        bPMT = True
                        Exit While
                    End If

                    ' Get Beginning Video PES
                    If nVideo(nBuffPoint) = &H47 AndAlso _
                        0 < (nVideo(nBuffPoint + 3) And &H10) Then

                        ' An adaptation_field_control bit of 0x20 means an adaptation field sits
                        ' before the payload, with its length byte at offset 4, so adpBytes =
                        ' length + 1 shifts every payload offset.
                        adpBytes = 0
                        If nVideo(nBuffPoint + 3) And &H20 Then
                            adpBytes = nVideo(nBuffPoint + 4) + 1
                        End If

                        ' Requires the PES start code 00 00 01, the '10' marker of the optional
                        ' PES header and a PTS flag. A high nibble of 0x2 or 0x3 in byte 13 is the
                        ' PTS prefix of a PTS-only or a PTS+DTS header.
                        If nVideo(nBuffPoint + adpBytes + 4) = 0 AndAlso _
                            nVideo(nBuffPoint + adpBytes + 5) = 0 AndAlso _
                            nVideo(nBuffPoint + adpBytes + 6) = 1 AndAlso _
                            (nVideo(nBuffPoint + adpBytes + 10) And &HC0) = &H80 AndAlso _
                            0 < (nVideo(nBuffPoint + adpBytes + 11) And &HC0) Then
                            ' PTS_DTS_flags & video_stream_number

                            transport_packet_ck = nVideo(nBuffPoint + adpBytes + 13) And &HF0
                            If transport_packet_ck = &H20 Or transport_packet_ck = &H30 Then
                                transport_packet_ck = nVideo(nBuffPoint + adpBytes + 7)
                                streamID = transport_packet_ck And &HF
                                ' A 0xE_ stream_id is video. The first one seen fixes
                                ' VideoStreamID, and its PID joins Video_PIDs whatever the PMT
                                ' listed. A DTS flag (0x40) sets bGOP, and a matching video PES
                                ' found while bGOP is still False clears bTopGOP.
                                If (transport_packet_ck And &HF0) = &HE0 Then
                                    If VideoStreamID = -1 Then VideoStreamID = streamID
                                    If VideoStreamID = streamID Then
                                        If Video_PIDs.IndexOf((nVideo(nBuffPoint + 1) And 31) * 256 + nVideo(nBuffPoint + 2)) = -1 Then
                                            Video_PIDs.Add((nVideo(nBuffPoint + 1) And 31) * 256 + nVideo(nBuffPoint + 2))
                                        End If
                                        bVideoPID = True
                                        If 0 < (nVideo(nBuffPoint + adpBytes + 11) And &H40) Then bGOP = True
                                        If bGOP = True Then Exit While
                                        bTopGOP = False
                                        Exit While
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' Get Beginning Audio PES
                    If nVideo(nBuffPoint) = &H47 AndAlso _
                        0 < (nVideo(nBuffPoint + 3) And &H10) Then

                        ' Audio headers are accepted without a PTS-flag test. A stream_id in
                        ' 0xC0–0xDF is audio, its low five bits are the stream number, and an
                        ' audio PES found before the first DTS-flagged video PES also clears
                        ' bTopGOP.
                        adpBytes = 0
                        If nVideo(nBuffPoint + 3) And &H20 Then
                            adpBytes = nVideo(nBuffPoint + 4) + 1
                        End If

                        If nVideo(nBuffPoint + adpBytes + 4) = 0 AndAlso _
                            nVideo(nBuffPoint + adpBytes + 5) = 0 AndAlso _
                            nVideo(nBuffPoint + adpBytes + 6) = 1 AndAlso _
                            (nVideo(nBuffPoint + adpBytes + 10) And &HC0) = &H80 Then
                            ' PTS_DTS_flags & audio_steam_number

                            transport_packet_ck = nVideo(nBuffPoint + adpBytes + 7)
                            streamID = transport_packet_ck And &H1F
                            If (transport_packet_ck And &HE0) = &HC0 Then
                                If AudioStreamID = -1 Then AudioStreamID = streamID
                                If AudioStreamID = streamID Then
                                    If Audio_PIDs.IndexOf((nVideo(nBuffPoint + 1) And 31) * 256 + nVideo(nBuffPoint + 2)) = -1 Then
                                        Audio_PIDs.Add((nVideo(nBuffPoint + 1) And 31) * 256 + nVideo(nBuffPoint + 2))
                                    End If
                                    bAudioPID = True
                                    If bGOP = True Then Exit While
                                    bTopGOP = False
                                    Exit While
                                End If
                            End If
                        End If
                    End If
                End While

                ' A status set inside the inner loop (the PAT program count) ends the scan at
                ' once.
                If (0 < nExitStatus) Then Exit While

                ' Everything is known once the PAT, the PMT, a DTS-flagged video PES and both
                ' stream numbers are in; the ordering check and then the PID counts decide the
                ' status. Exactly one video PID together with exactly one audio PID ends the scan
                ' with status 0.
                If bPAT = True AndAlso _
                    bPMT = True AndAlso _
                    bGOP = True AndAlso _
                    VideoStreamID <> -1 AndAlso _
                    AudioStreamID <> -1 Then
                    ' bTopGOP is still True only if no video or audio PES start of the chosen
                    ' streams came before the first DTS-flagged one; otherwise status 2.
                    If bGOP And Not bTopGOP Then
                        nExitStatus = 2 ' Not starting at GOP
                        bGOP = False
                        Exit While
                    End If
                    ' Video_PIDs merges PMT entries of type 0x02 with PIDs seen carrying the
                    ' chosen video stream. One PID found both ways counts once, but two different
                    ' PIDs give status 3.
                    Select Case Video_PIDs.Count
                        Case 0
                            nExitStatus = 1                       ' send error msg e.g. Some files may be corrupted
                            bVideoPID = False
                            Exit While
                        Case 1
                            Video_PID = Video_PIDs(0)
                        Case Else
                            nExitStatus = 3                       ' lIst Up To Many Pid having Video
                            bVideoPID = False
                            Exit While
                    End Select
                    Select Case Audio_PIDs.Count
                        Case 0
                            nExitStatus = 1                       ' send error msg e.g. Some files may be corrupted
                            bAudioPID = False
                            Exit While
                        Case 1
                            Audio_PID = Audio_PIDs(0)
                            Exit While
                        Case Else
                            nExitStatus = 3                       ' lIst Up To Many Pid having Audio
                            bAudioPID = False
                            Exit While
                    End Select
                End If

                If readSize = 0 Then Exit While

                ' Passing 6160384 bytes (32768 packets) without completing gives status 3, which
                ' is reported with the same message as several streams.
                If 6160384 < nFilePoint Then
                    nExitStatus = 3
                    Exit While
                End If

            End While

            ' A forced end marks row c red with the percentage reached and skips the status
            ' handling below.
            If bForcedEnding = True Then
                Me.Invoke(ForeColorDataGridView2Instance, New Object() {c, Color.Red})
                Me.Invoke(WriteDataGridView2Instance, New Object() {c, ((nFilePoint * 100) \ (rfs.Length)).ToString & "%...強制終了"})
                Me.Invoke(WriteButton5TextInstance, New Object() {"終了"})
                Exit Sub
            End If

            ' Status 0 leaves the row's status text as it is, so Button5_Click can go on; statuses
            ' 1, 2 and 3 colour it red with their own message.
            Select Case nExitStatus
                Case 0 ' OK
                    Me.Invoke(WriteButton5TextInstance, New Object() {"100%"})
                Case 1 ' Can't Find Require Info
                    Me.Invoke(ForeColorDataGridView2Instance, New Object() {c, Color.Red})
                    Me.Invoke(WriteDataGridView2Instance, New Object() {c, "ファイルが破損している可能性があります...終了します"})
                    Me.Invoke(WriteButton5TextInstance, New Object() {"終了"})
                Case 2 ' Not starting at GOP
                    Me.Invoke(ForeColorDataGridView2Instance, New Object() {c, Color.Red})
                    Me.Invoke(WriteDataGridView2Instance, New Object() {c, "ファイルの先頭がGOPで区切られていません...終了します"})
                    Me.Invoke(WriteButton5TextInstance, New Object() {"終了"})
                Case 3
                    Me.Invoke(ForeColorDataGridView2Instance, New Object() {c, Color.Red})
                    Me.Invoke(WriteDataGridView2Instance, New Object() {c, "複数の映像が含まれています...処理できません"})
                    Me.Invoke(WriteButton5TextInstance, New Object() {"終了"})
            End Select
            Exit Sub


        Catch ex As Exception
            ' Any exception writes its message into row c and is rethrown so that EndInvoke in
            ' Button5_Click raises it; Finally closes the source stream in every case.
            Me.Invoke(WriteDataGridView2Instance, New Object() {c, ex.Message})
            Throw
        Finally

            If rfs IsNot Nothing Then
                rfs.Close()
                rfs.Dispose()
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Copies srcFileName to dstFileName one buffer at a time, rewriting timestamps in nVideo
    ''' before each buffer is written. The first DTS-flagged video frame fixes BiasPTS so that its
    ''' PTS becomes startVideoPTS. Later PTS, DTS and PCR values (PCR scaled by 300) are shifted by
    ''' that bias, with separate handling for a 33-bit wrap and for gaps above 900000 ticks. It uses
    ''' the PIDs and stream numbers found by the scan pass.
    ''' </summary>
    Private Sub TimeKeepThread(ByVal c As Integer)
        Dim adpBytes As Integer
        Dim transport_packet_ck, streamID As Integer
        ' BiasPTS is subtracted from the original timestamps; lastBiasPTS holds the bias set at
        ' the last anchoring and replaces it whenever the current bias would push a value past
        ' 8589934591. Both stay 0 until the first DTS frame, so packets before it are written back
        ' with their values unchanged.
        Dim intervalPTS, BiasPTS, lastBiasPTS As Long
        Dim bDTSFrame, bVideoFrame As Boolean
        Dim prevPTS, curPTS, newPTS, newDTS, dtsValue As Long
        Dim pcrValue, newPCR, ptsValue, adjPTS As Long
        Dim lastPTS As Long
        ' Counts DTS-flagged video frames of the chosen stream; a count of 1 selects the anchoring
        ' case below.
        Dim GOPCount As Long = 0

        Try
            rfs = New FileStream(srcFileName, FileMode.Open, FileAccess.Read)
            ofs = New FileStream(dstFileName, FileMode.Create, FileAccess.Write)

            ' Here nBuffPoint and nFilePoint are the fields themselves, so the getValue and set
            ' helpers address the packet being examined.
            nBuffPoint = -188
            nFilePoint = -188

            readSize = rfs.Read(nVideo, 0, nVideo.Length)

            While bForcedEnding = False
                ' Write Button5
                Me.Invoke(WriteButton5TextInstance, New Object() {(((nFilePoint * 100) \ (rfs.Length)).ToString & "%")})

                ' Draw DataGridView
                Application.DoEvents()

                ' Each inner pass walks packets until one needs attention: a video PES start,
                ' which is patched after the loop, or a PCR packet or audio PES, which is patched
                ' in place. All other packets pass through untouched inside their buffer.
                While True
                    nBuffPoint = nBuffPoint + 188
                    nFilePoint = nFilePoint + 188
                    ' The finished buffer is written before the refill, so every patch to its
                    ' packets happens before the walk moves past them. At end of file both streams
                    ' are closed and the sub returns, without the "100%" text.
                    If (readSize - 1) < nBuffPoint Then
                        ofs.Write(nVideo, 0, readSize)
                        readSize = rfs.Read(nVideo, 0, nVideo.Length)
                        If readSize = 0 Then
                            rfs.Close()
                            ofs.Close()
                            rfs.Dispose()
                            ofs.Dispose()
                            Exit Sub
                        End If
                        nBuffPoint = 0
                    End If
                    bDTSFrame = False
                    bVideoFrame = False

                    ' PCR
                    If 0 < (nVideo(nBuffPoint + 3) And 32) AndAlso 0 < (nVideo(nBuffPoint + 5) And 16) Then
                        ' A PCR is present when there is an adaptation field (0x20) and its
                        ' PCR_flag (0x10 of byte 5) is set. The test on the top three bits of byte
                        ' 1 accepts only packets whose transport_error_indicator is clear, and the
                        ' PID must be PCR_PID.
                        transport_packet_ck = nVideo(nBuffPoint + 1) And 224
                        If transport_packet_ck = 0 Or transport_packet_ck = 32 Or transport_packet_ck = 64 Or transport_packet_ck = 96 Then
                            If (nVideo(nBuffPoint + 1) And 31) * 256 + nVideo(nBuffPoint + 2) = PCR_PID Then
                                ' The PCR runs at 27 MHz, 300 times the 90 kHz PTS clock, so the
                                ' bias is multiplied by 300. If the shifted value passes the
                                ' bound, the last anchoring bias is used instead.
                                pcrValue = getValuePCR()
                                newPCR = pcrValue - BiasPTS * 300
                                If 2576980377811 < newPCR Then
                                    setPCRtoArray(pcrValue - lastBiasPTS * 300, c)
                                Else
                                    setPCRtoArray(newPCR, c)
                                End If
                                If (nVideo(nBuffPoint + 1) And 64) = 0 Then Exit While ' a PES start goes on to its PTS
                            End If
                        End If
                    End If

                    ' Get Video PTS
                    If (nVideo(nBuffPoint + 1) And 31) * 256 + nVideo(nBuffPoint + 2) = Video_PID AndAlso 0 < (nVideo(nBuffPoint + 3) And 16) Then
                        adpBytes = 0
                        If nVideo(nBuffPoint + 3) And &H20 Then adpBytes = nVideo(nBuffPoint + 4) + 1

                        If nVideo(nBuffPoint + adpBytes + 4) = 0 AndAlso _
                            nVideo(nBuffPoint + adpBytes + 5) = 0 AndAlso _
                            nVideo(nBuffPoint + adpBytes + 6) = 1 AndAlso _
                            (nVideo(nBuffPoint + adpBytes + 10) And &HC0) = &H80 AndAlso _
                            0 < (nVideo(nBuffPoint + adpBytes + 11) And &HC0) Then
                            ' PTS_DTS_flags & video_stream_id

                            transport_packet_ck = nVideo(nBuffPoint + adpBytes + 13) And &HF0
                            If transport_packet_ck = &H20 Or transport_packet_ck = &H30 Then
                                transport_packet_ck = nVideo(nBuffPoint + adpBytes + 7)
                                streamID = transport_packet_ck And &HF
                                If (transport_packet_ck And &HF0) = &HE0 AndAlso VideoStreamID = streamID Then
                                    bVideoFrame = True
                                    If 0 < (nVideo(nBuffPoint + adpBytes + 11) And &H40) Then
                                        bDTSFrame = True
                                        GOPCount += 1
                                    End If
                                    Exit While
                                End If
                            End If
                        End If
                    End If

                    ' Get Audio PTS
                    If (nVideo(nBuffPoint + 1) And 31) * 256 + nVideo(nBuffPoint + 2) = Audio_PID Then
                        adpBytes = 0
                        If nVideo(nBuffPoint + 3) And &H20 Then adpBytes = nVideo(nBuffPoint + 4) + 1

                        If nVideo(nBuffPoint + adpBytes + 4) = 0 AndAlso _
                                  nVideo(nBuffPoint + adpBytes + 5) = 0 AndAlso _
                                  nVideo(nBuffPoint + adpBytes + 6) = 1 AndAlso _
                            (nVideo(nBuffPoint + adpBytes + 10) And &HC0) = &H80 Then
                            ' PTS_DTS_flags & audio_steam_id

                            transport_packet_ck = nVideo(nBuffPoint + adpBytes + 7)
                            streamID = transport_packet_ck And &H1F
                            If (transport_packet_ck And &HE0) = &HC0 AndAlso AudioStreamID = streamID Then
                                ptsValue = getValuePTS(adpBytes)
                                adjPTS = ptsValue - BiasPTS
                                If 8589934591 < adjPTS Then
                                    setPTStoArray(adpBytes, ptsValue - lastBiasPTS, c)
                                Else
                                    setPTStoArray(adpBytes, adjPTS, c)
                                End If
                                Exit While
                            End If
                        End If
                    End If

                End While

                If bDTSFrame Then
                    Select Case GOPCount
                        ' First GOP: the bias is curPTS - startVideoPTS, so the PTS becomes
                        ' exactly startVideoPTS and the DTS keeps its distance from it. Example:
                        ' PTS 1,000,000,000 and DTS 999,996,997 give bias 676,000,000, new PTS
                        ' 324,000,000 and new DTS 323,996,997.
                        Case 1
                            curPTS = getValuePTS(adpBytes)
                            BiasPTS = curPTS - startVideoPTS
                            lastBiasPTS = BiasPTS
                            newPTS = curPTS - BiasPTS
                            setPTStoArray(adpBytes, newPTS, c)
                            lastPTS = newPTS
                            setDTStoArray(adpBytes, getValueDTS(adpBytes) - BiasPTS, c)
                        Case Else
                            ' prevPTS and curPTS are the original, unshifted PTS values of
                            ' consecutive DTS frames, so their difference is the real gap between
                            ' GOP starts.
                            prevPTS = curPTS
                            curPTS = getValuePTS(adpBytes)
                            intervalPTS = curPTS - prevPTS
                            ' A negative gap is taken as a 33-bit wrap. Lowering prevPTS and the
                            ' bias by 2^33 restores the true gap and keeps curPTS - BiasPTS
                            ' continuous. Example: prev 8,589,900,000 and cur 30,000 become a gap
                            ' of 64,592.
                            If intervalPTS < 0 Then
                                prevPTS = prevPTS - 8589934592
                                BiasPTS = BiasPTS - 8589934592
                                intervalPTS = curPTS - prevPTS
                            End If
                            ' A gap over 900000 ticks (10 s at 90 kHz) is treated as a jump: this
                            ' frame goes 9009 ticks after the previous GOP start's new PTS, and
                            ' the bias is recomputed from it and also kept as lastBiasPTS.
                            ' Example: lastPTS 324,000,000 and curPTS 2,000,000,000 give new PTS
                            ' 324,009,009 and bias 1,675,990,991.
                            If 900000 < intervalPTS Then
                                newPTS = lastPTS + 9009
                                BiasPTS = curPTS - newPTS
                                lastBiasPTS = BiasPTS
                                setPTStoArray(adpBytes, newPTS, c)
                                lastPTS = newPTS
                                dtsValue = getValueDTS(adpBytes)
                                newDTS = dtsValue - BiasPTS
                                If 8589934591 < newDTS Then
                                    setDTStoArray(adpBytes, dtsValue - lastBiasPTS, c)
                                Else
                                    setDTStoArray(adpBytes, newDTS, c)
                                End If
                            Else
                                ' Normal gap: shift by the current bias, falling back to
                                ' lastBiasPTS if the result passes 2^33 - 1; lastPTS keeps the
                                ' rewritten value for the next jump.
                                newPTS = curPTS - BiasPTS
                                If 8589934591 < newPTS Then
                                    newPTS = curPTS - lastBiasPTS
                                    setPTStoArray(adpBytes, newPTS, c)
                                Else
                                    setPTStoArray(adpBytes, newPTS, c)
                                End If

                                lastPTS = newPTS
                                dtsValue = getValueDTS(adpBytes)
                                newDTS = dtsValue - BiasPTS
                                If 8589934591 < newDTS Then
                                    setDTStoArray(adpBytes, dtsValue - lastBiasPTS, c)
                                Else
                                    setDTStoArray(adpBytes, newDTS, c)
                                End If
                            End If
                    End Select
                ElseIf bVideoFrame Then
                    ptsValue = getValuePTS(adpBytes)
                    adjPTS = ptsValue - BiasPTS
                    If 8589934591 < adjPTS Then
                        setPTStoArray(adpBytes, ptsValue - lastBiasPTS, c)
                    Else
                        setPTStoArray(adpBytes, adjPTS, c)
                    End If
                End If
            End While
            ' A forced end leaves the partly written output in place and reports the percentage
            ' reached in row c.
            If bForcedEnding = True Then
                Me.Invoke(WriteDataGridView2Instance, New Object() {c, ((nFilePoint * 100) \ (rfs.Length)).ToString & "%...強制終了"})
                Me.Invoke(WriteButton5TextInstance, New Object() {"終了"})
                Exit Sub
            End If

            Me.Invoke(WriteButton5TextInstance, New Object() {"100%"})

        Catch ex As Exception
            ' Reporting matches the scan pass: the message goes into row c, the exception is
            ' rethrown for EndInvoke, and Finally closes both streams.
            Me.Invoke(WriteDataGridView2Instance, New Object() {c, ex.Message})
            Throw
        Finally

            If rfs IsNot Nothing Then
                rfs.Close()
                rfs.Dispose()
            End If

            If ofs IsNot Nothing Then
                ofs.Close()
                ofs.Dispose()
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Reads the PCR of the packet at nBuffPoint. The 33-bit base comes from bytes 6–9 plus the top
    ''' bit of byte 10; it is multiplied by 300 and the 9-bit extension from the low bit of byte 10
    ''' and byte 11 is added. The six reserved bits between them are skipped.
    ''' </summary>
    Private Function getValuePCR() As Long
        Dim bnV As Long

        bnV = (CLng(nVideo(nBuffPoint + 6)) * 16777216 + CLng(nVideo(nBuffPoint + 7)) * 65536 + CLng(nVideo(nBuffPoint + 8)) * 256 + CLng(nVideo(nBuffPoint + 9))) * 2 + (nVideo(nBuffPoint + 10) And 128) \ 128
        bnV = bnV * 300
        bnV = bnV + ((nVideo(nBuffPoint + 10) And 1) * 256 + nVideo(nBuffPoint + 11))

        getValuePCR = bnV
    End Function

    ''' <summary>
    ''' Rebuilds the 33-bit PTS from packet bytes 13–17 after adpBytes, dropping the prefix nibble
    ''' and the three marker bits. Bits 32–30 come from byte 13, 29–22 from byte 14, 21–15 from byte
    ''' 15, 14–7 from byte 16 and 6–0 from byte 17.
    ''' </summary>
    Private Function getValuePTS(ByVal adpBytes As Integer) As Long
        Return (CLng(nVideo(nBuffPoint + adpBytes + 13) And 14) \ 2) * 1073741824 + _
                CLng(nVideo(nBuffPoint + adpBytes + 14)) * 4194304 + _
                (CLng(nVideo(nBuffPoint + adpBytes + 15) And 254) \ 2) * 32768 + _
                CLng(nVideo(nBuffPoint + adpBytes + 16)) * 128 + _
                CLng(nVideo(nBuffPoint + adpBytes + 17)) \ 2
    End Function

    ''' <summary>
    ''' Same layout, read from the five bytes that follow the PTS; it is only called for headers
    ''' whose DTS flag is set.
    ''' </summary>
    Private Function getValueDTS(ByVal adpBytes As Integer) As Long
        Return (CLng(nVideo(nBuffPoint + adpBytes + 18) And 14) \ 2) * 1073741824 + _
                CLng(nVideo(nBuffPoint + adpBytes + 19)) * 4194304 + _
                (CLng(nVideo(nBuffPoint + adpBytes + 20) And 254) \ 2) * 32768 + _
                CLng(nVideo(nBuffPoint + adpBytes + 21)) * 128 + _
                CLng(nVideo(nBuffPoint + adpBytes + 22)) \ 2
    End Function

    ''' <summary>
    ''' Inverse of getValuePCR. The extension (value mod 300) fills bit 0 of byte 10 and byte 11,
    ''' then the base fills bit 7 of byte 10 and bytes 9 down to 6, while And 126 keeps byte 10's
    ''' reserved bits. Example: 301 gives extension 1 (byte 11 = 1) and base 1 (bit 7 of byte 10
    ''' set, bytes 6–9 zero).
    ''' </summary>
    Private Sub setPCRtoArray(ByVal nValue As Long, ByVal c As Integer)
        Try

            nVideo(nBuffPoint + 10) = (nVideo(nBuffPoint + 10) And 126) Or (nValue Mod 300) \ 256
            nVideo(nBuffPoint + 11) = (nValue Mod 300) Mod 256

            ' shrink value
            nValue = nValue \ 300
            nVideo(nBuffPoint + 10) = nVideo(nBuffPoint + 10) Or ((nValue Mod 2) * 128)
            nValue = nValue \ 2
            nVideo(nBuffPoint + 9) = nValue Mod 256
            nValue = nValue \ 256
            nVideo(nBuffPoint + 8) = nValue Mod 256
            nValue = nValue \ 256
            nVideo(nBuffPoint + 7) = nValue Mod 256
            nVideo(nBuffPoint + 6) = nValue \ 256
        Catch exp As Exception
            ' Byte conversions throw on values outside 0–255, so a negative value or a base wider
            ' than 33 bits raises OverflowException. It is reported in row c after the earlier
            ' bytes have already been stored.
            Me.Invoke(WriteDataGridView2Instance, New Object() {c, exp.Message})
        End Try
    End Sub

    ''' <summary>
    ''' Inverse of getValuePTS: And 241 keeps byte 13's prefix nibble and marker bit, and And 1
    ''' keeps the markers of bytes 15 and 17. Example: 324,000,000 gives top bits 0, byte 14 = 77,
    ''' 31 in byte 15's field, byte 16 = 178 and 0 in byte 17's field.
    ''' </summary>
    Private Sub setPTStoArray(ByVal adpBytes As Integer, ByVal nValue As Long, ByVal c As Integer)
        Try
            nVideo(nBuffPoint + adpBytes + 13) = (nVideo(nBuffPoint + adpBytes + 13) And 241) + (nValue \ 1073741824) * 2
            nValue = nValue Mod 1073741824

            nVideo(nBuffPoint + adpBytes + 14) = nValue \ 4194304
            nValue = nValue Mod 4194304

            nVideo(nBuffPoint + adpBytes + 15) = (nVideo(nBuffPoint + adpBytes + 15) And 1) + (nValue \ 32768) * 2
            nValue = nValue Mod 32768

            nVideo(nBuffPoint + adpBytes + 16) = nValue \ 128

            nVideo(nBuffPoint + adpBytes + 17) = (nVideo(nBuffPoint + adpBytes + 17) And 1) + (nValue Mod 128) * 2

        Catch exp As Exception
            Me.Invoke(WriteDataGridView2Instance, New Object() {c, exp.Message})
        End Try
    End Sub

    ''' <summary>
    ''' Same encoding written to the DTS bytes 18–22 after adpBytes; the callers pass values already
    ''' reduced by the bias.
    ''' </summary>
    Private Sub setDTStoArray(ByVal adpBytes As Integer, ByVal nValue As Long, ByVal c As Integer)
        Try

            nVideo(nBuffPoint + adpBytes + 18) = (nVideo(nBuffPoint + adpBytes + 18) And 241) + (nValue \ 1073741824) * 2
            nValue = nValue Mod 1073741824

            nVideo(nBuffPoint + adpBytes + 19) = nValue \ 4194304
            nValue = nValue Mod 4194304

            nVideo(nBuffPoint + adpBytes + 20) = (nVideo(nBuffPoint + adpBytes + 20) And 1) + (nValue \ 32768) * 2
            nValue = nValue Mod 32768

            nVideo(nBuffPoint + adpBytes + 21) = nValue \ 128

            nVideo(nBuffPoint + adpBytes + 22) = (nVideo(nBuffPoint + adpBytes + 22) And 1) + (nValue Mod 128) * 2

        Catch exp As Exception
            Me.Invoke(WriteDataGridView2Instance, New Object() {c, exp.Message})
        End Try

    End Sub

    ''' <summary>
    ''' Recomputes every output name in DataGridView2 from the names in DataGridView1, stopping at
    ''' the first empty row; it runs after a sort or an output-folder change.
    ''' </summary>
    Private Sub setFilesFromDataGriedVew1()
        Dim i As Integer
        Dim sFileN, dir As String

        For i = 0 To (DataGridView1.RowCount - 1)
            sFileN = DataGridView1(0, i).Value
            If String.IsNullOrEmpty(sFileN) = True Then Exit For
            dir = dstPath
            ' An empty dstPath puts the output next to its source, and ".000" goes before the
            ' extension. Example: D:\in\a.ts with no output folder becomes D:\in\a.000.ts.
            If String.IsNullOrEmpty(dstPath) = True Then dir = Path.GetDirectoryName(sFileN)
            ' The backslash is added only when missing, so a dstPath that already ends in "\" is
            ' not doubled.
            If dir.Substring(dir.Length - 1, 1) <> "\" Then dir = dir + "\"
            dir = dir + Path.GetFileNameWithoutExtension(sFileN) + ".000" + Path.GetExtension(sFileN)
            DataGridView2(0, i).Value = dir
        Next

    End Sub

    ''' <summary>
    ''' Appends one row to each grid, filling in the source name, its last-write time and the
    ''' derived output name, and widens each name column to fit its text.
    ''' </summary>
    Private Sub setFilesToDataGridView(ByVal i As Integer, ByVal fileI As String)
        Dim w As Integer
        Dim sFileN, dir As String
        Dim g As Graphics = Graphics.FromHwnd(DataGridView1.Handle)
        Dim sf As New StringFormat


        If Path.GetExtension(fileI).ToLower() = ".ts" Then

            ' Growing both grids by one keeps their row counts equal; the new row is row i because
            ' the callers clear the grids first and count i up from 0.
            DataGridView1.RowCount = DataGridView1.RowCount + 1
            DataGridView2.RowCount = DataGridView2.RowCount + 1

            DataGridView1(0, i).Value = fileI

            w = g.MeasureString(fileI, DataGridView1.Font, Integer.MaxValue, sf).Width
            If DataGridView1.Columns(0).Width < w Then DataGridView1.Columns(0).Width = w

            DataGridView1(1, i).Value = System.IO.File.GetLastWriteTime(fileI)

            sFileN = fileI
            dir = dstPath
            If String.IsNullOrEmpty(dstPath) = True Then dir = Path.GetDirectoryName(sFileN)
            If dir.Substring(dir.Length - 1, 1) <> "\" Then dir = dir + "\"
            sFileN = dir + Path.GetFileNameWithoutExtension(sFileN) + ".000" + Path.GetExtension(sFileN)
            DataGridView2(0, i).Value = sFileN

            w = g.MeasureString(sFileN, DataGridView2.Font, Integer.MaxValue, sf).Width
            If DataGridView2.Columns(0).Width < w Then DataGridView2.Columns(0).Width = w

        End If
        g.Dispose()

    End Sub

    ''' <summary>
    ''' These writers run on the UI thread through Me.Invoke from the worker passes; in the two
    ''' below, i is the DataGridView2 row and column 1 holds its status text.
    ''' </summary>
    Private Sub WriteButton5Text(ByVal Value As String)
        Button5.Text = Value
    End Sub

    Private Sub WriteDataGridView2(ByVal i As Integer, ByVal Value As String)
        DataGridView2(1, i).Value = Value
    End Sub

    Private Sub ForeColorDataGridView2(ByVal i As Integer, ByVal Value As Color)
        DataGridView2(1, i).Style.ForeColor = Value
    End Sub

End Class
