Option Strict Off

''' <summary>Sorts ListView rows by the text of one column (ThMonitorStep: click on a column header).</summary>
Public Class ListViewItemComparer
    Implements IComparer

    Private ReadOnly _column As Integer

    Public Sub New(column As Integer)
        _column = column
    End Sub

    Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
        Dim a As ListViewItem = CType(x, ListViewItem), b As ListViewItem = CType(y, ListViewItem)
        Dim sa As String = If(_column < a.SubItems.Count, a.SubItems(_column).Text, "")
        Dim sb As String = If(_column < b.SubItems.Count, b.SubItems(_column).Text, "")
        Return String.Compare(sa, sb, StringComparison.CurrentCultureIgnoreCase)
    End Function
End Class
