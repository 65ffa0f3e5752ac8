''' <summary>
''' Orders ListView rows by one column's text, ignoring case under the current culture; ClickColumn
''' sets the column and direction that Compare then reads.
''' </summary>
Friend NotInheritable Class ListViewColumnSorter
    Implements IComparer

    Private _column As Integer = -1
    Private _order As SortOrder = Windows.Forms.SortOrder.None

    Friend Sub ClickColumn(ByVal column As Integer)

        ' A further click on the same column while it is descending falls to the Else branch and
        ' restarts at ascending, so the order toggles between the two and never returns to None.
        If column = _column AndAlso _order = SortOrder.Ascending Then

            _order = SortOrder.Descending

        Else

            _column = column
            _order = SortOrder.Ascending

        End If

    End Sub

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare

        If _column < 0 OrElse _order = SortOrder.None Then Return 0

        Dim itemX As ListViewItem = TryCast(x, ListViewItem)
        Dim itemY As ListViewItem = TryCast(y, ListViewItem)

        If itemX Is Nothing OrElse itemY Is Nothing Then Return 0

        ' Rows with too few subitems compare as empty text, so they sort first when ascending.
        Dim colX = If(_column < itemX.SubItems.Count, itemX.SubItems(_column).Text, "")
        Dim colY = If(_column < itemY.SubItems.Count, itemY.SubItems(_column).Text, "")

        Dim result = String.Compare(colX, colY, StringComparison.CurrentCultureIgnoreCase)

        Return If(_order = SortOrder.Descending, -result, result)

    End Function

End Class
