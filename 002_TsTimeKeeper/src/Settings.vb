''' <summary>
''' Serializable holder for both folder paths and the PAT-check flag.
''' </summary>
<Serializable()> _
Public Class Settings
    Public srcPath As String
    Public dstPath As String
    Public PATChek As Boolean
End Class
