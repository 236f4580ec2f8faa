''' <summary>
''' Edits the shared input and output folder paths. It loads the module values into two text boxes
''' and lets either be chosen with a folder browser. Button3 writes both back and saves the settings
''' file.
''' </summary>
Public Class Form2

    Private Sub Form2_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        TextBox1.Text = srcPath
        TextBox2.Text = dstPath
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim folderName As String = SelectFolder(Me, TextBox1.Text)

        ' A cancelled browser returns an empty string, so the box keeps its earlier text.
        If String.IsNullOrEmpty(folderName) = False Then TextBox1.Text = folderName
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Dim folderName As String = SelectFolder(Me, TextBox2.Text)

        If String.IsNullOrEmpty(folderName) = False Then TextBox2.Text = folderName
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        ' In this form, only this handler copies the boxes to the module values.
        srcPath = TextBox1.Text
        dstPath = TextBox2.Text
        SaveSettings()
    End Sub

End Class
