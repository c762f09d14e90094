Friend Structure ColumnSort
    Public Column As Integer
    Public Order As SortOrder
    Public Kind As qf

    ''' <summary>
    ''' Pairs a column index with a sort direction; the caller does not supply Kind.
    ''' </summary>
    Public Sub New(ByVal columnIndex As Integer, ByVal direction As SortOrder)
        Me.Column = columnIndex
        Me.Order = direction
        ' Assigning Nothing leaves Kind at its type's default value.
        Me.Kind = Nothing
    End Sub
End Structure
