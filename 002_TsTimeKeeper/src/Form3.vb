''' <summary>
''' Shows the shared PAT-table-check flag in a check box and saves the changed value on confirm.
''' </summary>
Public Class Form3

    Private Sub Form3_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        CheckBox1.Checked = PATChek
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        PATChek = CheckBox1.Checked
        SaveSettings()
    End Sub

End Class
