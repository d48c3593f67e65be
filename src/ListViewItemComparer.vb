''' <summary>
''' Orders two ListView rows by the text of one column. Start dates are stored as "yyyy-MM-dd" or
''' "yyyy-MM-dd HH:mm:ss", so the text order is the time order.
''' </summary>
Public Class ListViewItemComparer
    Implements IComparer

    Private ReadOnly col As Integer

    Public Sub New(column As Integer)
        col = column
    End Sub

    Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
        Return String.CompareOrdinal(CType(x, ListViewItem).SubItems(col).Text, CType(y, ListViewItem).SubItems(col).Text)
    End Function
End Class
