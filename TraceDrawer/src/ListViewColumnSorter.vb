''' <summary>
''' Sorts list view rows by the text of one column. Cells that both read as numbers are compared
''' as numbers, so "20" comes before "100"; other cells compare as text, ignoring case. SortListView
''' is meant for ColumnClick: a new column sorts ascending, the same column again reverses the
''' order.
''' </summary>
Public Class ListViewColumnSorter
    Implements IComparer

    Private _sortColumn As Integer
    Private _sortOrder As System.Windows.Forms.SortOrder = System.Windows.Forms.SortOrder.None
    Private _textComparer As New CaseInsensitiveComparer()

    Public Property SortColumn() As Integer
        Get
            Return _sortColumn
        End Get
        Set(ByVal value As Integer)
            _sortColumn = value
        End Set
    End Property

    Public Property SortOrder() As System.Windows.Forms.SortOrder
        Get
            Return _sortOrder
        End Get
        Set(ByVal value As System.Windows.Forms.SortOrder)
            _sortOrder = value
        End Set
    End Property

    ''' <summary>
    ''' Installs this sorter as the list's ListViewItemSorter and sorts.
    ''' </summary>
    Public Sub SortListView(ByVal listView As ListView, ByVal column As Integer)
        If column = _sortColumn AndAlso _sortOrder = System.Windows.Forms.SortOrder.Ascending Then
            _sortOrder = System.Windows.Forms.SortOrder.Descending
        Else
            _sortColumn = column
            _sortOrder = System.Windows.Forms.SortOrder.Ascending
        End If
        listView.ListViewItemSorter = Me
        listView.Sort()
    End Sub

    ''' <summary>
    ''' A row without the column counts as an empty text. SortOrder None leaves the order as it is.
    ''' </summary>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim textX As String = CellText(CType(x, ListViewItem))
        Dim textY As String = CellText(CType(y, ListViewItem))
        Dim numberX, numberY As Double
        Dim result As Integer

        If Double.TryParse(textX, numberX) AndAlso Double.TryParse(textY, numberY) Then
            result = numberX.CompareTo(numberY)
        Else
            result = _textComparer.Compare(textX, textY)
        End If

        Select Case _sortOrder
            Case System.Windows.Forms.SortOrder.Ascending
                Return result
            Case System.Windows.Forms.SortOrder.Descending
                Return -result
            Case Else
                Return 0
        End Select
    End Function

    Private Function CellText(ByVal item As ListViewItem) As String
        If _sortColumn < item.SubItems.Count Then
            Return item.SubItems(_sortColumn).Text
        End If
        Return ""
    End Function

End Class
