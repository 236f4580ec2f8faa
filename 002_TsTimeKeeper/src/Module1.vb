Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

Module Module1

    ' 入出力フォルダ, PATテーブルチェック (settings.config)
    Public srcPath As String
    Public dstPath As String
    Public PATChek As Boolean

    ''' <summary>
    ''' Opens a folder browser at folderName and returns the chosen path, or an empty string on
    ''' cancel.
    ''' </summary>
    Public Function SelectFolder(ByVal owner As IWin32Window, ByVal folderName As String) As String
        Dim fbd As New FolderBrowserDialog

        fbd.SelectedPath = folderName
        If fbd.ShowDialog(owner) = DialogResult.OK Then Return fbd.SelectedPath
        Return ""
    End Function

    ''' <summary>
    ''' Returns every chosen .ts path, or Nothing on cancel, so callers must test for Nothing before
    ''' looping.
    ''' </summary>
    Public Function SelectFiles(ByVal folderName As String) As String()
        Dim ofd As New OpenFileDialog

        ofd.InitialDirectory = folderName
        ofd.Filter = "TSファイル(*.ts)|*.ts"
        ofd.Multiselect = True
        If ofd.ShowDialog() = DialogResult.OK Then Return ofd.FileNames
        Return Nothing
    End Function

    Public Sub SaveSettings()
        Dim mySettings As New Settings
        Dim bf As New BinaryFormatter
        ' FileMode.Create replaces any earlier settings.config beside the executable, so each save
        ' rewrites all three values.
        Dim fs As New FileStream(Application.StartupPath + "\settings.config", FileMode.Create)

        '***** An empty folder is saved as Nothing *****
        With mySettings
            If String.IsNullOrEmpty(srcPath) = False Then .srcPath = srcPath
            If String.IsNullOrEmpty(dstPath) = False Then .dstPath = dstPath
            .PATChek = PATChek
        End With

        ' BinaryFormatter needs Settings to be marked Serializable.
        bf.Serialize(fs, mySettings)
        fs.Close()
    End Sub

End Module
