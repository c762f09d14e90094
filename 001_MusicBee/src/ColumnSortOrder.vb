''' <summary>
''' Pairs a column index with its sort direction; the constructor always sets the default sort
''' method.
''' </summary>
Friend Structure ColumnSortOrder
Sub New(columnIndex As Integer, sortOrder As SortOrder)
    Me.ColumnIndex = columnIndex
    Me.SortOrder = sortOrder
    Me.SortMethod = SortMethod.Default
End Sub

Public ColumnIndex As Integer
Public SortOrder As SortOrder
Public SortMethod As SortMethod
End Structure
