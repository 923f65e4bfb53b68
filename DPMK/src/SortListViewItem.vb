''' <summary>
''' Compares two rows by one column: text columns by their text in the given order, number
''' columns (PID, Memory Usage shown as "5,120 KB") by the value of their digits. A row that does
''' not have the column's sub-item yet (the list sorts as each row is added) compares as empty text.
''' </summary>
Public Class SortListViewItem
    Implements IComparer

    Enum SortOrder
        Ascending = 0
        Descending = 1
    End Enum

    Private g_Column As Integer
    Private g_Order As SortOrder
    Private g_IsNumber As Boolean

    Public Sub New(ByVal Column As Integer, ByVal Order As SortOrder, ByVal IsNumber As Boolean)
        g_Column = Column
        g_Order = Order
        g_IsNumber = IsNumber
    End Sub

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim a As String = TextOf(x)
        Dim b As String = TextOf(y)
        Dim result As Integer
        If g_IsNumber Then
            result = NumberOf(a).CompareTo(NumberOf(b))
        Else
            result = String.Compare(a, b)
        End If
        If g_Order = SortOrder.Descending Then Return -result
        Return result
    End Function

    Private Function TextOf(ByVal Item As Object) As String
        Dim cells As ListViewItem.ListViewSubItemCollection = CType(Item, ListViewItem).SubItems
        If cells.Count > g_Column Then Return cells(g_Column).Text
        Return ""
    End Function

    Private Shared Function NumberOf(ByVal Text As String) As Long
        Dim digits As String = New String(Array.FindAll(Text.ToCharArray(), AddressOf Char.IsDigit))
        If digits = "" Then Return 0
        Return CLng(digits)
    End Function
End Class
