' Selection bookkeeping for the list view, plus its event delegate types and header settings. The
' selected-index collection keeps an explicit set of row indices and its lowest member, except
' while the grid's AllItemsSelected flag stands in for every row. Remove expands that flag into an
' explicit set of selectable rows before removing anything. Enumeration returns a sorted snapshot,
' the live set, or a plain counter over all rows, depending on the flag and on whether order was
' requested. Remove and the sorted enumerator hold a lock on the set while they work.
Imports System.Collections.Generic

Namespace Controls
  Partial Friend Class ListView
    Inherits Win32Control
    Implements ISelectablePanel


    Partial Public Class SelectedIndexCollection
      Implements IEnumerable(Of Integer)


      ''' <summary>
      ''' Returns whether index was selected. The anchor and last-selected positions both move to
      ''' the lowest remaining index, or to -1 when nothing is left; for example, removing 3 from
      ''' {3,5,8} makes 5 both the anchor and the last selection.
      ''' </summary>
      Public Function Remove(ByVal index As Integer) As Boolean
        SyncLock selectedIndices
          Dim listGrid As ListViewGrid = parent.grid

          ' The all-selected flag holds no indices, so it is first expanded into every selectable
          ' row. Walking downwards from the end leaves firstIndex at the lowest one. The flag
          ' stays cleared even if index turns out not to be selected.
          If listGrid.AllItemsSelected Then
            selectedIndices.Clear()
            firstIndex = Integer.MaxValue
            For rowIndex As Integer = parent.ItemCount - 1 To 0 Step -1
              If listGrid.IsRowSelectable(rowIndex) Then
                selectedIndices.Add(rowIndex)
                firstIndex = rowIndex
              End If
            Next rowIndex
            listGrid.AllItemsSelected = False
          End If

          If selectedIndices.Remove(index) Then
            ' Only removing the lowest index needs a rescan of the set; Integer.MaxValue marks an
            ' empty set.
            If index = firstIndex Then
              firstIndex = Integer.MaxValue
              For Each selectedIndex As Integer In selectedIndices
                If selectedIndex < firstIndex Then firstIndex = selectedIndex
              Next selectedIndex
            End If

            If firstIndex = Integer.MaxValue Then
              listGrid.AnchorSelectedIndex = -1
              listGrid.LastSelectedIndex = -1
            Else
              listGrid.AnchorSelectedIndex = firstIndex
              listGrid.LastSelectedIndex = firstIndex
            End If
            Return True
          End If

          Return False
        End SyncLock
      End Function


      Private Function GetUntypedEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetTypedEnumerator()
      End Function


      ''' <summary>
      ''' Sorting needs a copy, made under the lock, and that array snapshot is unaffected by later
      ''' changes. A set of zero or one index is returned as its live enumerator, since order cannot
      ''' matter.
      ''' </summary>
      Private Function GetTypedEnumerator() As IEnumerator(Of Integer) Implements IEnumerable(Of Integer).GetEnumerator
        SyncLock selectedIndices
          If Not parent.grid.AllItemsSelected Then
            If selectedIndices.Count <= 1 Then
              Return selectedIndices.GetEnumerator()
            End If

            Dim indices(selectedIndices.Count - 1) As Integer
            selectedIndices.CopyTo(indices)
            Array.Sort(indices)
            Return DirectCast(indices, IEnumerable(Of Integer)).GetEnumerator()
          End If

          ' With everything selected, this yields each row from 0 to ItemCount-1 without checking
          ' whether rows are selectable.
          Return New ItemEnumerator(parent.ItemCount)
        End SyncLock
      End Function


      ''' <summary>
      ''' Unsorted enumeration skips the copy and the lock, returning the set's own enumerator in
      ''' its stored order.
      ''' </summary>
      Public Function GetEnumerator(ByVal sorted As Boolean) As IEnumerator(Of Integer)
        If sorted Then
          Return GetTypedEnumerator()
        ElseIf Not parent.grid.AllItemsSelected Then
          Return selectedIndices.GetEnumerator()
        Else
          Return New ItemEnumerator(parent.ItemCount)
        End If
      End Function


      ''' <summary>
      ''' Counts from 0 up to the item count fixed at creation; Current is -1 before the first
      ''' MoveNext, and a count of 0 ends immediately.
      ''' </summary>
      Private Class ItemEnumerator
        Implements IEnumerator(Of Integer)

        Private itemCount As Integer
        Private index As Integer


        Public Sub New(ByVal count As Integer)
          index = -1
          itemCount = count
        End Sub


        Private Sub Dispose() Implements IDisposable.Dispose
        End Sub


        Public ReadOnly Property Current() As Integer Implements IEnumerator(Of Integer).Current
          Get
            Return index
          End Get
        End Property


        Private ReadOnly Property CurrentObject() As Object Implements IEnumerator.Current
          Get
            Return index
          End Get
        End Property


        Public Sub Reset() Implements IEnumerator.Reset
          index = -1
        End Sub


        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
          index += 1
          Return index < itemCount
        End Function
      End Class


    End Class


    Public Delegate Sub BeforeRowSelectEventHandler(ByVal sender As Object, ByVal e As ListViewBeforeRowSelectEventArgs)
    Public Delegate Sub ColumnSortOrderChangingEventHandler(ByVal sender As Object, ByVal e As SortOrderChangingEventArgs)
    Public Delegate Sub ColumnWidthChangingEventHandler(ByVal sender As Object, ByVal e As ColumnWidthChangingEventArgs)
    Public Delegate Sub ColumnsReorderedEventHandler(ByVal sender As Object, ByVal e As ColumnsReorderedEventArgs)
    Public Delegate Sub ColumnsReorderingEventHandler(ByVal sender As Object, ByVal e As ColumnsReorderingEventArgs)
    Public Delegate Sub DragStartingEventHandler(ByVal sender As Object, ByVal e As DragStartingEventArgs)
    Public Delegate Sub DrawItemEventHandler(ByVal sender As Object, ByVal e As ListViewDrawItemEventArgs)
    Public Delegate Sub ItemCheckedChangedEventHandler(ByVal sender As Object, ByVal e As ItemEventArgs)


    ''' <summary>
    ''' Settings reached through the list view's Header, as VirtualListView does when it assigns
    ''' Header.Colors.
    ''' </summary>
    Public Structure ListViewHeader
      Public BottomPadding As Integer
      Public Colors As ColorSet
      Public ShowBorders As Boolean
    End Structure


    Public Delegate Sub QueryDragOverEventHandler(ByVal sender As Object, ByVal e As ListViewQueryDragOverEventArgs)
    Public Delegate Sub QueryEditAllowedEventHandler(ByVal sender As Object, ByVal e As CancelListViewSubItemEventArgs)
    Public Delegate Sub SelectedIndexChangedEventHandler(ByVal sender As Object, ByVal e As SelectedIndexChangedEventArgs)
  End Class
End Namespace
