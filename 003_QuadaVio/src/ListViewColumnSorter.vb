''' <summary>Sorts a ListView by the text of one column, ascending or descending.</summary>
Public Class ListViewColumnSorter
    Implements IComparer

    Public SortColumn As Integer = 0
    Public Order As SortOrder = SortOrder.None

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        ' With no order set, every pair compares equal, so the sort imposes no order.
        If Order = SortOrder.None Then Return 0
        Dim a As ListViewItem = CType(x, ListViewItem), b As ListViewItem = CType(y, ListViewItem)
        ' An item with too few subitems compares as empty text, so it sorts first when ascending.
        Dim ta As String = If(SortColumn < a.SubItems.Count, a.SubItems(SortColumn).Text, "")
        Dim tb As String = If(SortColumn < b.SubItems.Count, b.SubItems(SortColumn).Text, "")
        Dim r As Integer = String.Compare(ta, tb, StringComparison.CurrentCultureIgnoreCase)
        ' Descending negates the result: "b" against "a" gives a positive value, which is returned
        ' as negative.
        Return If(Order = SortOrder.Ascending, r, -r)
    End Function
End Class
