''' <summary>
''' Compares ListViewItems by the text of one column. It is meant for use as a ListView item sorter.
''' </summary>
Public Class clsListviewSorter
    Implements IComparer
    Private m_ColumnNumber As Integer
    Private m_SortOrder As SortOrder
    '
    ' This constructor takes the index of the column
    ' to be sorted and the sorting order.
    Public Sub New(ByVal column_number As Integer, ByVal sort_order As SortOrder)
        m_ColumnNumber = column_number
        m_SortOrder = sort_order
    End Sub
    '
    ' This method returns -1, 0, or 1 depending on whether
    ' item 1 comes before item 2, they are at the same position,
    ' or item 1 comes after item 2 in the sort order.
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim item_1 As String
        Dim item_2 As String
        Dim item_x As ListViewItem
        Dim item_y As ListViewItem
        '
        ' Prepare information about the items x and y being compared.
        item_x = CType(x, ListViewItem)
        ' A missing subitem counts as an empty string, so short rows sort as empty.
        If item_x.SubItems.Count <= m_ColumnNumber Then
            item_1 = ""
        Else
            item_1 = item_x.SubItems(m_ColumnNumber).Text
        End If
        item_y = CType(y, ListViewItem)
        If item_y.SubItems.Count <= m_ColumnNumber Then
            item_2 = ""
        Else
            item_2 = item_y.SubItems(m_ColumnNumber).Text
        End If

        '
        ' make decision on how to sort, Double or String based on sort order (Ascending or Descending)
        If m_SortOrder = SortOrder.Ascending Then

            ' Numbers are compared by value only when both cells parse, so "10" sorts after "9".
            ' Mixed cells fall through to a string comparison.
            If (IsNumeric(item_1) And IsNumeric(item_2)) Then
                Return CDbl(item_1).CompareTo(CDbl(item_2))
            ElseIf (IsDate(item_1) And IsDate(item_2)) Then
                Return Date.Parse(item_1).CompareTo(Date.Parse(item_2))
            Else
                Return String.Compare(item_1, item_2)
            End If

        Else
            ' Descending order swaps the arguments instead of negating the result.
            If (IsNumeric(item_1) And IsNumeric(item_2)) Then
                Return CDbl(item_2).CompareTo(CDbl(item_1))
            ElseIf (IsDate(item_1) And IsDate(item_2)) Then
                Return Date.Parse(item_2).CompareTo(Date.Parse(item_1))
            Else
                Return String.Compare(item_2, item_1)
            End If

        End If

    End Function
End Class
