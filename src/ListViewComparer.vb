''' <summary>
''' Compares two ListView items by the text of one column. When both values are numeric it compares
''' them as Single, otherwise it compares them as strings. Every sort order other than Ascending,
''' including None, takes the reversed branch.
''' </summary>
Public Class ListViewComparer
    Implements System.Collections.IComparer

    ''' <summary>
    ''' This is a zero-based index into SubItems, where index 0 is the item's own text.
    ''' </summary>
    Private m_ColumnNumber As Integer
    Private m_SortOrder As SortOrder

    Public Sub New( _
            ByVal column_number As Integer, _
            ByVal sort_order As SortOrder _
    )
        m_ColumnNumber = column_number
        m_SortOrder = sort_order
    End Sub
    Public Function Compare(ByVal x As Object, ByVal y As Object) _
            As Integer Implements System.Collections.IComparer.Compare
        ' Get the SubItems for the objects.
        Dim item_x As ListViewItem = DirectCast(x, ListViewItem)
        Dim item_y As ListViewItem = DirectCast(y, ListViewItem)
        ' Get the values for the appropriate SubItems.
        '
        ' If we don't have enough columns yet,
        ' return no preference.
        Dim string_x As String
        Dim string_y As String
        ' A row with too few subitems counts as an empty string. Because an empty string is not
        ' numeric, any comparison involving that row falls through to String.Compare.
        If item_x.SubItems.Count <= m_ColumnNumber Then
            string_x = ""
        Else
            string_x = item_x.SubItems(m_ColumnNumber).Text
        End If
        If item_y.SubItems.Count <= m_ColumnNumber Then
            string_y = ""
        Else
            string_y = item_y.SubItems(m_ColumnNumber).Text
        End If
        ' Compare the values.
        If m_SortOrder = SortOrder.Ascending Then
            ' Comparing "10" and "9" numerically gives 1, so "9" sorts first. A plain text
            ' comparison would put "10" first.
            If IsNumeric(string_x) AndAlso IsNumeric(string_y) Then
                If CSng(string_x) > CSng(string_y) Then Return 1
                If CSng(string_x) = CSng(string_y) Then Return 0
                Return -1
            Else
                Return String.Compare(string_x, string_y)
            End If
        Else
            If IsNumeric(string_x) AndAlso IsNumeric(string_y) Then
                If CSng(string_x) > CSng(string_y) Then Return -1
                If CSng(string_x) = CSng(string_y) Then Return 0
                Return 1
            Else
                ' Swapping the arguments reverses the text order for the descending case.
                Return String.Compare(string_y, string_x)
            End If

        End If
    End Function
End Class
