''' <summary>
''' Sorts DataGridView rows by the text in their first cell, ascending or descending, by scaling
''' String.Compare's result with a stored sign.
''' </summary>
Public Class CustomComparer
    Implements IComparer

    Private nOrder As Integer

    Public Sub New(ByVal order As SortOrder)
        If order = SortOrder.Descending Then
            ' A factor of -1 flips every comparison, so descending order is ascending order
            ' reversed. Any other order, None included, sorts ascending.
            nOrder = -1
        Else
            nOrder = 1
        End If
    End Sub

    ' Compares two rows by file name (column 0)
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim row1 As DataGridViewRow = CType(x, DataGridViewRow)
        Dim row2 As DataGridViewRow = CType(y, DataGridViewRow)

        ' For example, "a" against "b" gives -1 ascending, but with nOrder -1 it gives 1, so "b"
        ' comes first.
        Return String.Compare(CStr(row1.Cells(0).Value), CStr(row2.Cells(0).Value)) * nOrder
    End Function

End Class
