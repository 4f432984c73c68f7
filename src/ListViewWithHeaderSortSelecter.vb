''' <summary>
''' The units list: a list view that remembers which column its items are sorted by, and in which
''' direction.
''' </summary>
Public Class ListViewWithHeaderSortSelecter
    Inherits ListView

    ''' <summary>
    ''' -1 until a column header is clicked, which leaves the units in their worked-out order.
    ''' </summary>
    Public Property SortColumn As Integer = -1
    Public Property ColumnSortAscending As Boolean = True
End Class
