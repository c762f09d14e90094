' Handles the mouse, keyboard and drag-and-drop input of the list view's inner grid panel. It
' turns that input into row selection, checkbox toggles, delayed in-place editing and drag
' operations, and reports each result to the owning list view through its OnGrid callbacks.
' Mouse-down records the pressed row, the drag anchor and whether the row was already selected.
' Mouse-move, mouse-click and drag-start read those fields to decide between extending a
' selection, starting a rubber-band drag-and-select, beginning a real drag or arming the edit
' timer; mouse-up or capture loss ends drag-and-select. Selection changes go through
' SetSelectedIndexUsingKeyModifier and SetSelectedIndex, which keep the anchor and last index and
' repaint only affected rows. During drag-over, DragScroll auto-scrolls near the edges and
' PaintUnderlinedNode draws a drop marker tracked in lastUnderlinedRow.
Imports System.Collections.Generic
Imports System.Globalization
Imports MusicBee.Audio
Imports MusicBee.Forms
Imports MusicBee.Api
Imports System.Threading
Imports System.Runtime.InteropServices

Namespace Controls
Partial Friend Class ListView
    Inherits Win32Control
    Implements ISelectablePanel

    Partial Protected Class ListViewGrid
        Inherits Panel
        Implements ISelectablePanel

        ' item information

        ' all items selected indicator



        '***************************************************************************
        '***************************************************************************
        ' mouse state info

        ' stores if the window was focused before a mouse click

        ' stores the last item that the mouse was pressed down on
        ' stores the last item that the mouse moved onto
        ' stores the last row and col that the mouse clicked

        ' stores the current drag and select anchor

        '***************************************************************************
        '***************************************************************************
        ' selection info
        ' timer used to delay an click and selected item into edit mode

        ' stores a referece to the edit box used when the listview is in editmode

#Region "Mouse Events"

        ''' <summary>
        ''' While a drag-and-select runs, this both auto-scrolls and grows or shrinks the selection.
        ''' Otherwise it moves the hot-tracked selection with the pointer or extends a
        ''' click-and-select. In every case it then updates lastMouseOverIndex and forwards the
        ''' event to the parent.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            Dim delayMs As Integer
            If dragAndSelectStarted Then
                Dim hitInfo = GetHitInformation(e.Location)
                If hitInfo.Region = ListViewHitInfo.Regions.Grid Then
                    ' A pointer below the last row counts as the last row, and one within the top
                    ' 6 scaled pixels of a row counts as the row above; OnDragOver makes the same
                    ' adjustment before calling DragScroll.
                    If hitInfo.ItemIndex = -1 Then
                        hitInfo.ItemIndex = ItemCount - 1
                    ElseIf hitInfo.SubItemMousePosition.Y < Display.DpiScaledPx(6) Then
                        hitInfo.ItemIndex -= 1
                    End If
                    DragScroll(hitInfo.ItemIndex, delayMs)
                    ' A non-zero delay means DragScroll moved TopIndex; the sleep paces repeated
                    ' scrolls and Invalidate repaints the shifted rows.
                    If delayMs > 0 Then
                        Thread.Sleep(delayMs)
                        Invalidate()
                    End If
                End If
            End If

            Dim rowIndex As Integer = GetRowAtPoint(e.Location)
            ' With hot tracking the selection is simply the row under the pointer: the old row is
            ' cleared and repainted and the new one added, with no change notification.
            If parentListView.hotTracking Then
                If rowIndex <> lastMouseOverIndex Then
                    Dim previousIndex As Integer = SelectedIndex
                    If previousIndex <> -1 Then
                        ClearSelectedIndices()
                        InvalidateSelection(previousIndex)
                    End If
                    If rowIndex <> -1 Then
                        SelectedIndices.Add(rowIndex)
                        InvalidateSelection(rowIndex)
                    End If
                End If
            ElseIf dragAndSelectStarted Then
                If rowIndex <> lastMouseOverIndex Then
                    ' The range runs between the anchor set on mouse-down and the row under the
                    ' pointer, in either order. Example: anchor 5 and pointer on row 2 give rows 2
                    ' to 5; if rows 5 to 8 were selected, 6, 7 and 8 are dropped and 2, 3 and 4
                    ' are added.
                    Dim constrainedIndex As Integer = GetConstrainedRowAtPoint(e.Location)
                    Dim startIndex As Integer
                    Dim endIndex As Integer
                    If constrainedIndex < dragAndSelectAnchorIndex Then
                        startIndex = constrainedIndex
                        endIndex = dragAndSelectAnchorIndex
                    Else
                        startIndex = dragAndSelectAnchorIndex
                        endIndex = constrainedIndex
                    End If

                    ' Rows outside the range are collected first and removed afterwards, so
                    ' SelectedIndices is not changed while it is being enumerated.
                    Dim deleteList As New List(Of Integer)
                    For Each i As Integer In SelectedIndices
                        If i < startIndex OrElse i > endIndex Then
                            deleteList.Add(i)
                        End If
                    Next

                    For Each i As Integer In deleteList
                        SelectedIndices.Remove(i)
                        Invalidate(ItemBounds(i))
                    Next

                    Dim addedCount As Integer = 0
                    For i As Integer = startIndex To endIndex
                        ' Rows that IsRowSelectable rejects stay unselected even inside the range.
                        If IsRowSelectable(i) AndAlso Not SelectedIndices(i) Then
                            SelectedIndices.Add(i)
                            addedCount += 1
                            Invalidate(ItemBounds(i))
                        End If
                    Next

                    ' The change notification is raised only when at least one row was removed or
                    ' added.
                    If deleteList.Count > 0 OrElse addedCount > 0 Then
                        parentListView.OnGridSelectedIndexChanged(New SelectedIndexChangedEventArgs)
                    End If
                End If
            ElseIf e.Button = MouseButtons.Left AndAlso lastMouseOverIndex <> -1 AndAlso lastMouseDownIndex <> -1 AndAlso clickAndSelectAllowed AndAlso GetColumnAtPoint(e.Location) < parentListView.dragColumnStartIndex Then
                If Not SelectedIndices(rowIndex) Then
                    If SelectionMode = SelectionMode.MultiExtended Then
                        SelectedIndices.Add(rowIndex)
                        InvalidateSelection(rowIndex)
                    End If
                ElseIf rowIndex < lastMouseDownIndex Then
                    If rowIndex > lastMouseOverIndex Then
                        SelectedIndices.Remove(lastMouseOverIndex)
                        InvalidateSelection(lastMouseOverIndex)
                    End If
                ElseIf rowIndex = lastMouseDownIndex Then
                    If rowIndex <> lastMouseOverIndex Then
                        SelectedIndices.Remove(lastMouseOverIndex)
                        InvalidateSelection(lastMouseOverIndex)
                    End If
                ElseIf rowIndex < lastMouseOverIndex Then
                    SelectedIndices.Remove(lastMouseOverIndex)
                    InvalidateSelection(lastMouseOverIndex)
                End If
            End If
            ' Saved after all branches, so each move compares against the row seen on the previous
            ' move.
            lastMouseOverIndex = rowIndex
            parentListView.OnGridMouseMove(e)
        End Sub

        Protected Function GetHitInformation(pt As Point) As ListViewHitInfo
            ' The parent's hit test works in its own coordinates, which include the column header
            ' above the grid, so the header height is added to Y.
            Return parentListView.GetHitInformation(New Point(pt.X, pt.Y + parentListView.EffectiveHeaderHeight))
        End Function

        ''' <summary>
        ''' When a custom hover handler is set, it alone decides the tooltip: an empty result shows
        ''' nothing, and the cell text is not used. Without a handler, the full cell text is shown
        ''' only when it is wider than the cell, for example text measuring 120 px plus padding in a
        ''' 100 px column.
        ''' </summary>
        Protected Overrides Sub OnMouseHover(e As MouseEventArgs)
            Dim hitInfo = GetHitInformation(e.Location)
            If hitInfo.SubItem IsNot Nothing Then
                If parentListView.CustomHoverTextHandler IsNot Nothing Then
                    Dim hoverText As String = parentListView.CustomHoverTextHandler.Invoke(hitInfo.ItemIndex, hitInfo.ColumnIndex)
                    If Not String.IsNullOrEmpty(hoverText) Then
                        ShowToolTip(hoverText)
                        Return
                    End If
                Else
                    Dim itemText As String = hitInfo.SubItem.Text
                    If TextRendering.MeasureText(itemText, Font).Width + TextRendering.TextPadding > hitInfo.SubItem.Bounds.Width Then
                        ShowToolTip(itemText)
                    End If
                End If
            End If
        End Sub

        Protected Overrides Sub OnMouseLeave(e As EventArgs)
            MyBase.OnMouseLeave(e)
            ' Under hot tracking the hovered row is the selection, so leaving the grid deselects
            ' it. Resetting lastMouseOverIndex makes the next entry count as a new row.
            If parentListView.hotTracking AndAlso lastMouseOverIndex <> -1 Then
                SelectedIndices.Remove(lastMouseOverIndex)
                InvalidateSelection(lastMouseOverIndex)
            End If
            lastMouseOverIndex = -1
            parentListView.OnGridMouseLeave(e)
        End Sub

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            ' Focus is read before the base call and before Focus() below, so OnMouseClick can
            ' tell whether the grid was already focused; that is required for arming in-place
            ' editing.
            isFocusedBeforeClick = Focused
            MyBase.OnMouseDown(e)
            ' Stopping the timer cancels an edit armed by an earlier click, so a new press never
            ' lets that edit fire.
            mouseClickDelayTimer.Stop()
            lastMouseDownIndex = GetRowAtPoint(e.Location)
            If Not parentListView.hotTracking Then
                Focus()
            End If
            lastMouseDownItemSelected = False
            ' Taken from GetConstrainedRowAtPoint, the same lookup OnMouseMove uses for the other
            ' end of the drag-and-select range.
            dragAndSelectAnchorIndex = GetConstrainedRowAtPoint(e.Location)
            clickAndSelectAllowed = False
            ' A derived grid can claim the press by returning True from PreProcessMouseDown, which
            ' skips all selection handling here.
            If SelectionMode <> SelectionMode.None AndAlso Not PreProcessMouseDown(e) Then
                If IsRowSelectable(lastMouseDownIndex) Then
                    clickAndSelectAllowed = True
                    ' A press on an already selected row leaves the selection as it is, and
                    ' OnMouseClick applies the click later. This way a drag started on one row of
                    ' a multi-row selection keeps the whole selection intact.
                    lastMouseDownItemSelected = SelectedIndices(lastMouseDownIndex)
                    If Not lastMouseDownItemSelected Then
                        SetSelectedIndexUsingKeyModifier(lastMouseDownIndex, Control.ModifierKeys)
                    End If
                ElseIf SelectionMode <> SelectionMode.One Then
                    SetSelectedIndexUsingKeyModifier(-1, Control.ModifierKeys)
                End If
            End If
            parentListView.OnGridMouseDown(e)
        End Sub

        Protected Overridable Function PreProcessMouseDown(e As MouseEventArgs) As Boolean
            Return False
        End Function

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            ' Both mouse-up and loss of capture end a drag-and-select; -1 marks that no anchor is
            ' set.
            dragAndSelectStarted = False
            dragAndSelectAnchorIndex = -1
            MyBase.OnMouseUp(e)
            parentListView.OnGridMouseUp(e)
        End Sub

        Protected Overrides Sub OnMouseCaptureChanged(e As EventArgs)
            MyBase.OnMouseCaptureChanged(e)
            dragAndSelectStarted = False
            dragAndSelectAnchorIndex = -1
        End Sub

        Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
            MyBase.OnMouseClick(e)
            ' Counted before the deferred selection change below, so the edit test sees the
            ' selection as it was before this click.
            Dim selectedCount As Integer = SelectedIndices.Count
            ' This is the deferred half of a press on an already selected row; a right click
            ' leaves the selection unchanged.
            If clickAndSelectAllowed AndAlso lastMouseDownItemSelected AndAlso e.Button <> MouseButtons.Right Then
                SetSelectedIndexUsingKeyModifier(lastMouseDownIndex, Control.ModifierKeys)
            End If
            ' Clicks with any modifier key do not update the last clicked cell, so they neither
            ' toggle checkboxes nor arm editing.
            If Control.ModifierKeys = Keys.None Then
                Dim previousRowIndex As Integer = lastClickedRowIndex
                Dim previousColIndex As Integer = lastClickedColIndex
                lastClickedRowIndex = GetRowAtPoint(e.Location)
                lastClickedColIndex = parentListView.GetColumnAtPoint(e.Location, False)
                If parentListView.CheckBoxes AndAlso lastClickedColIndex = 0 Then
                    ToggleCheckBox(lastClickedRowIndex)
                ElseIf e.Button = MouseButtons.Left AndAlso Not parentListView.[ReadOnly] AndAlso lastClickedRowIndex <> -1 AndAlso lastClickedColIndex <> -1 AndAlso lastClickedRowIndex = previousRowIndex AndAlso selectedCount = 1 AndAlso lastClickedColIndex = previousColIndex Then
                    If Math.Abs(e.X - lastMouseDownPos.X) < SystemInformation.MouseHoverSize.Width Then
                        If Math.Abs(e.Y - lastMouseDownPos.Y) < SystemInformation.MouseHoverSize.Height AndAlso isFocusedBeforeClick Then
                            mouseClickDelayTimer.Start()
                        End If
                    End If
                End If
            End If
            parentListView.OnGridMouseClick(e)
        End Sub

        Private Sub ToggleCheckBox(index As Integer)
            If index <> -1 Then
                Dim args As ItemCheckEventArgs
                If ItemChecked(index) Then
                    ' The WinForms ItemCheckEventArgs constructor takes the new value before the
                    ' current one, so a checked row proposes Unchecked.
                    args = New ItemCheckEventArgs(index, CheckState.Unchecked, CheckState.Checked)
                Else
                    args = New ItemCheckEventArgs(index, CheckState.Checked, CheckState.Unchecked)
                End If
                ' Handlers may change NewValue, and the stored state follows whatever value they
                ' leave.
                parentListView.OnGridItemCheck(args)
                ItemChecked(index) = args.NewValue <> CheckState.Unchecked
                Dim rc As Rectangle = ItemBounds(index)
                ' Only the checkbox column of the row, column 0, is repainted.
                rc.Width = parentListView.Columns(0).Width
                Invalidate(rc)
                ' ItemChecked is raised only when the final value differs, so a handler that
                ' reverts NewValue produces no event.
                If args.NewValue <> args.CurrentValue Then
                    parentListView.OnGridItemChecked(New ItemEventArgs(index))
                End If
            End If
        End Sub

        Protected Overrides Sub OnMouseDoubleClick(e As MouseEventArgs)
            MyBase.OnDoubleClick(e)
            parentListView.OnGridMouseDoubleClick(e)
        End Sub

        Private Sub mouseClickTimer_Tick(sender As Object, e As EventArgs)
            mouseClickDelayTimer.Stop()
            ' The row is checked against ItemCount again because the items may have changed while
            ' the timer ran. Exceptions from EditItem are not passed on.
            If lastClickedRowIndex < ItemCount Then
                Try
                    EditItem(lastClickedRowIndex, lastClickedColIndex)
                Catch ex As Exception
                End Try
            End If
        End Sub

        Protected Overrides Function ProcessDialogKey(keyData As Keys) As Boolean
            ' A hidden grid consumes every dialog key.
            If Not Visible Then
                Return True
            End If
            ' While the edit box is visible, Return commits the edit and Escape cancels it, and
            ' focus returns to the grid. Other keys go to the base handler.
            If userInputControl IsNot Nothing AndAlso userInputControl.Visible Then
                Select Case keyData
                    Case Keys.Return
                        EndEdit(True)
                        Focus()
                        Return True
                    Case Keys.Escape
                        EndEdit(False)
                        Focus()
                        Return True
                End Select
            End If
            Return MyBase.ProcessDialogKey(keyData)
        End Function

#End Region

#Region "Selection Methods"

        ''' <summary>
        ''' Every clear of the selection in this code goes through this overridable method.
        ''' </summary>
        Protected Overridable Sub ClearSelectedIndices()
            SelectedIndices.Clear()
        End Sub

        ''' <summary> same as set selectedIndices, but expects indicies to be ordered ascending
        ''' </summary>
        Protected Sub SetSelectedIndices(indices As IList(Of Integer))
            ' Clearing goes through the key-modifier path, which also resets and repaints an
            ' all-items selection.
            SetSelectedIndexUsingKeyModifier(-1, Control.ModifierKeys)
            If indices.Count > 0 Then
                SelectedIndices.AddRange(indices)
                ' The first index becomes both the anchor and the last selected row, which is why
                ' ascending order is expected: [3, 4, 9] anchors at 3. No change notification is
                ' raised here.
                AnchorSelectedIndex = indices(0)
                LastSelectedIndex = AnchorSelectedIndex
                For Each i As Integer In SelectedIndices
                    InvalidateSelection(i)
                Next
            End If
        End Sub

        ''' <summary> Updates the selected indexes using the specified modifier key.
        '''	Normally we update the selected indexes for a given index
        '''	using the Control modifier key and select a range of items
        '''	using the Shift modifier key.
        ''' </summary>
        ''' <param name="index">		The index to be targeted for selection </param>
        ''' <param name="modifierKey">	The modifier key used to control the selection </param>
        Private Sub SetSelectedIndexUsingKeyModifier(index As Integer, modifierKey As Keys)
            ' Single-selection mode ignores modifier keys, so Ctrl and Shift clicks act as plain
            ' clicks.
            If SelectionMode = SelectionMode.One Then
                modifierKey = Keys.None
            End If
            If index = -1 Then
                ' clearing the selected items
                If modifierKey <> Keys.Control Then
                    If AllItemsSelected Then
                        AllItemsSelected = False
                        InvalidateAllItems()
                    Else
                        For Each i As Integer In SelectedIndices
                            InvalidateSelection(i)
                        Next
                    End If
                    ClearSelectedIndices()
                End If
            Else
                ' if the index is not visible then make it visible
                EnsureVisible(index)
                ' update the selection based on the modifier key
                Select Case modifierKey
                    Case Keys.None, Keys.Alt
                        ' SetSelectedIndex returns False when the row is already the only
                        ' selection, and that repeat click goes to OnSelectedIndexClicked instead
                        ' of raising a change event.
                        If Not SetSelectedIndex(index, True, True) Then
                            OnSelectedIndexClicked()
                        End If
                    Case Keys.Control
                        ' A select-all flag is turned into explicit indices of every selectable
                        ' row except the clicked one, so a Ctrl-click removes that row from a
                        ' select-all. The whole grid is then repainted.
                        If AllItemsSelected Then
                            AllItemsSelected = False
                            For i As Integer = 0 To ItemCount - 1
                                If i = index Then
                                    Continue For
                                End If
                                If IsRowSelectable(i) Then
                                    SelectedIndices.Add(i)
                                End If
                            Next
                            Invalidate()
                        Else
                            ' Otherwise Ctrl toggles the row, and the row becomes the anchor for
                            ' later Shift clicks.
                            If Not SelectedIndices(index) Then
                                ' add a row at the specified index into the selection
                                If IsRowSelectable(index) Then
                                    SelectedIndices.Add(index)
                                End If
                            Else
                                SelectedIndices.Remove(index)
                            End If
                        End If
                        InvalidateSelection(index)
                        parentListView.OnGridSelectedIndexChanged(New SelectedIndexChangedEventArgs)
                        AnchorSelectedIndex = index
                    Case Keys.Shift, Keys.Control Or Keys.Shift
                        ' determine if we need to raise the indexchanged event
                        ' and build a selection based on the shift key
                        Dim selectionChanged As Boolean = False
                        Dim anchorIndex As Integer = AnchorSelectedIndex
                        ' With no anchor the range starts at row 0. Example: anchor 3 and a
                        ' Shift-click on 7 give rows 3 to 7; a Shift-click on 1 gives rows 1 to 3.
                        Dim rowStartIndex As Integer = If(AnchorSelectedIndex = -1, 0, AnchorSelectedIndex)
                        Dim rowEndIndex As Integer
                        If index >= rowStartIndex Then
                            rowEndIndex = index
                        Else
                            rowEndIndex = rowStartIndex
                            rowStartIndex = index
                        End If

                        ' clear if we need to
                        If (modifierKey And Keys.Control) = 0 Then
                            Dim deleteList As New List(Of Integer)
                            For Each i As Integer In SelectedIndices
                                If i < rowStartIndex OrElse i > rowEndIndex Then
                                    selectionChanged = True
                                    deleteList.Add(i)
                                End If
                            Next

                            For Each i As Integer In deleteList
                                SelectedIndices.Remove(i)
                                InvalidateSelection(i)
                            Next
                            ' Remove moves the anchor to the lowest row left; the Shift range keeps it.
                            AnchorSelectedIndex = anchorIndex
                        End If

                        ' add a range of items into the selection
                        For i As Integer = rowStartIndex To rowEndIndex
                            ' selectionChanged records whether anything was dropped or added. If
                            ' nothing changed, the click counts as a repeat and goes to
                            ' OnSelectedIndexClicked.
                            If Not SelectedIndices(i) AndAlso IsRowSelectable(i) Then
                                SelectedIndices.Add(i)
                                InvalidateSelection(i)
                                selectionChanged = True
                            End If
                        Next

                        If selectionChanged Then
                            parentListView.OnGridSelectedIndexChanged(New SelectedIndexChangedEventArgs)
                        Else
                            OnSelectedIndexClicked()
                        End If
                End Select
                ' The Shift path never moves the anchor, so repeated Shift clicks all pivot on the
                ' same row. LastSelectedIndex follows every click with a row.
                LastSelectedIndex = index
            End If
        End Sub

        ''' <summary>
        ''' Hook for a click that leaves the selection as it was; it does nothing here.
        ''' </summary>
        Protected Overridable Sub OnSelectedIndexClicked()
        End Sub

        ''' <summary>
        ''' Makes index the only selected row; index -1 just clears. It returns True only when it
        ''' also raised the change notification. It returns False without changing anything when
        ''' index is already the sole selection, and also returns False after changing the selection
        ''' when raiseNotification is False.
        ''' </summary>
        Public Function SetSelectedIndex(index As Integer, userInitiated As Boolean, Optional raiseNotification As Boolean = True) As Boolean
            ' if the number of items is more than one then clear
            ' or if the item is not selected
            If SelectedIndices.Count <> 1 OrElse Not SelectedIndices(index) Then
                ' The select-all flag is read through the parent's grid reference.
                If parentListView.grid.AllItemsSelected Then
                    AllItemsSelected = False
                    InvalidateAllItems()
                Else
                    ' toss out all the items that are selected
                    For Each i As Integer In SelectedIndices
                        InvalidateSelection(i)
                    Next
                End If
                ClearSelectedIndices()
                AnchorSelectedIndex = index
                LastSelectedIndex = index
                '**********************************************************************************
                ' add the current index into the selection
                If index <> -1 Then
                    ' Add reports failure with False, in which case nothing is repainted for the
                    ' row.
                    If Not SelectedIndices.Add(index) Then
                        index = -1
                    Else
                        InvalidateSelection(index)
                    End If
                End If

                If raiseNotification Then
                    parentListView.OnGridSelectedIndexChanged(New SelectedIndexChangedEventArgs(userInitiated))
                    Return True
                End If
            End If
            Return False
        End Function
        Private Sub InvalidateSelection(index As Integer)
            ' The repaint area reaches RowHighlightTopMargin * 2 pixels above and below the row,
            ' or 1 pixel when the margin is 0, so highlight edges drawn outside the row are
            ' refreshed. A margin of 3 inflates by 6 pixels each way.
            Invalidate(Rectangle.Inflate(ItemDisplayBounds(index), 0, If(RowHighlightTopMargin = 0, 1, RowHighlightTopMargin * 2)))
        End Sub
        Private Sub InvalidateAllItems()
            If ItemCount <= 0 Then
                Return
            End If
            ' When the items fill at least a page, the full control height is repainted; otherwise
            ' only the used rows are. For example, 5 rows of 20 px repaint a 100 px strip.
            Invalidate(New Rectangle(0, 0, ItemDisplayWidth, If(ItemCount >= ItemsPerPageTruncated, Height, ItemHeight * ItemCount)))
        End Sub

#End Region

        '***************************************************************************
#Region "Dragging"

        ''' <summary>
        ''' Chooses, when a drag begins, between a rubber-band drag-and-select and a real
        ''' drag-and-drop of data supplied by the parent.
        ''' </summary>
        Protected Overrides Sub OnDragStarting(e As MouseEventArgs)
            If Not AllowDrop Then
                Return
            End If

            ' get the hit test information
            Dim hitInfo = GetHitInformation(e.Location)

            ' begin dragging operation
            If _
                hitInfo.ItemIndex = -1 OrElse
                (Not Settings.GuiSettings.DisableRowAutoSelect AndAlso (hitInfo.ColumnIndex = -1 OrElse If((Not lastMouseDownItemSelected AndAlso parentListView.SelectionMode = SelectionMode.MultiExtended) AndAlso Not IsMouseOverText(e.Location), Not IsMouseOverArtwork(e.Location), False))) Then

                ' Drag-and-select starts when no item is under the pointer. Unless row auto-select
                ' is disabled in settings, it also starts when no column is hit, or, in
                ' MultiExtended mode, when the pressed row was unselected and the pointer is over
                ' neither text nor artwork. Resetting lastMouseOverIndex makes the next move count
                ' as a row change, so OnMouseMove applies the range at once.
                lastMouseOverIndex = -1
                lastMouseDownIndex = -1

                ' allow for a drag and select operation
                dragAndSelectStarted = True
            ElseIf lastMouseDownItemSelected OrElse
                hitInfo.ColumnIndex >= parentListView.dragColumnStartIndex OrElse
                (hitInfo.ColumnIndex = 0 AndAlso parentListView.dragColumnStartIndex = 2) Then

                ' Obtain the data to drag.  Only begin a drag if we actually have
                ' data to drag.
                Dim dropeffect = DragDropEffects.Move
                ' A real drag needs the pressed row to have been selected already, or a column at
                ' or after dragColumnStartIndex, or column 0 when that start index is 2. If the
                ' parent supplies no data, nothing happens.
                Dim dragObject As Object = Nothing
                GetDragObject(hitInfo.ItemIndex, hitInfo.ColumnIndex, dragObject, dropeffect)
                If Not dragObject Is Nothing Then

                    '#########################################################################
                    ' reset vars
                    lastMouseOverIndex = -1
                    lastMouseDownIndex = -1
                    ' Clearing the click state stops the events after the drop from continuing a
                    ' click-and-select or arming an edit on the old cell.
                    clickAndSelectAllowed = False
                    lastClickedRowIndex = -1
                    lastClickedColIndex = -1

                    ' now initiate the drag and drop operation
                    HidePopupScrollBar()
                    ' DragSourcePanel names this grid as the source for the duration of
                    ' DoDragDrop, which blocks until the drop ends. The Finally block clears it
                    ' even if the drag throws.
                    MusicBeeApplication.DragSourcePanel = Me
                    Try
                        OnDoDragDrop(dragObject, dropeffect)
                    Finally
                        MusicBeeApplication.DragSourcePanel = Nothing

                        ' this is to fix a bug when draging songs onto the taskbar while the panel is
                        ' displaying. After the drag the panel does not hide since until the mouse is 
                        ' clicked again
                        MusicBeeMain.CloseSidePanelPopup()
                    End Try
                End If
            End If
        End Sub

        ''' <summary> Get the data to drag.  Here we place the location information on the cell under the mouse.
        ''' </summary>
        ''' <param name="rowIndex"></param>
        ''' <param name="columnIndex"></param>
        ''' <param name="dragObject"></param>
        ''' <param name="effects"></param>
        Protected Overridable Sub GetDragObject(rowIndex As Integer, columnIndex As Integer, ByRef dragObject As Object, ByRef effects As DragDropEffects)
            ' The parent's OnGridDragStarting handler supplies the drag data and effects; the Move
            ' effect set by the caller is replaced by args.Effects.
            Dim args As New DragStartingEventArgs(rowIndex, columnIndex)
            parentListView.OnGridDragStarting(args)
            effects = args.Effects
            dragObject = args.DragObject
        End Sub

        Protected Overridable Sub OnDoDragDrop(dragObject As Object, effects As DragDropEffects)
            DoDragDrop(dragObject, effects)
        End Sub

        Protected Overrides Sub OnDragEnter(e As DragEventArgs)
            MyBase.OnDragEnter(e)

            ' The entry time starts the 500 ms window in which DragScroll does not scroll.
            ' Integer.MinValue marks that no drop underline is drawn.
            dragEntryTime = DateTime.UtcNow.Ticks
            dragDisableInitialScroll = True
            lastUnderlinedRow = Integer.MinValue

            ' Call the OnQueryDragOver method of this class and alert the parent
            ' form of the event.
            Dim args As New ListViewQueryDragOverEventArgs(e, GetHitInformation(PointToClient(New Point(e.X, e.Y))))
            ' Drag coordinates arrive in screen space and are converted to client space before the
            ' hit test.
            OnQueryDragOver(args)
            e.Effect = args.Effect
            parentListView.OnGridDragEnter(e)
        End Sub

        Protected Overrides Sub OnQueryContinueDrag(e As QueryContinueDragEventArgs)
            MyBase.OnQueryContinueDrag(e)
            ' When the drag is cancelled, the marker drawn by OnDragOver is erased.
            If lastUnderlinedRow <> Integer.MinValue AndAlso e.Action = DragAction.Cancel Then
                PaintUnderlinedNode(lastUnderlinedRow, False)
            End If
        End Sub

        Protected Overrides Sub OnDragOver(e As DragEventArgs)
            MyBase.OnDragOver(e)

            ' Call the OnQueryDragOver method of this class and alert the parent
            ' form of the event.
            Dim args As New ListViewQueryDragOverEventArgs(e, GetHitInformation(PointToClient(New Point(e.X, e.Y))))
            OnQueryDragOver(args)
            e.Effect = args.Effect
            ' The query can refuse the drop through Effect None or Cancel, and then no scrolling
            ' or marker drawing happens.
            If e.Effect <> DragDropEffects.None AndAlso Not args.Cancel Then

                Dim hitTest = args.HitInformation
                ' Outside the grid region, the drop is refused and the marker is erased.
                If hitTest.Region <> ListViewHitInfo.Regions.Grid Then
                    e.Effect = DragDropEffects.None
                    If lastUnderlinedRow <> Integer.MinValue Then
                        PaintUnderlinedNode(lastUnderlinedRow, False)
                    End If
                Else
                    If hitTest.ItemIndex = -1 Then
                        hitTest.ItemIndex = ItemCount - 1 ' move it to the last row if we are passed last row
                    ElseIf hitTest.SubItemMousePosition.Y < Display.DpiScaledPx(6) Then
                        hitTest.ItemIndex -= 1 ' we are particularly near the top of the row, move it to the previous row
                    End If

                    Dim delayMs As Integer
                    Dim scrolled = DragScroll(hitTest.ItemIndex, delayMs)
                    ' Once DragScroll reports the pointer away from the edges, the initial scroll
                    ' delay is dropped, so reaching an edge later scrolls at once.
                    If Not scrolled Then
                        dragDisableInitialScroll = False
                    End If
                    ' After a scroll, the rows under the marker have moved, so the old marker is
                    ' erased and redrawn even when the row is the same.
                    If hitTest.ItemIndex <> lastUnderlinedRow OrElse scrolled Then
                        '	Yes, erase the previous underline
                        If lastUnderlinedRow <> Integer.MinValue Then
                            PaintUnderlinedNode(lastUnderlinedRow, False)
                        End If
                    End If

                    '	Set the underline if necessary
                    If hitTest.Region = ListViewHitInfo.Regions.Grid AndAlso args.Underline Then
                        If hitTest.ItemIndex <> lastUnderlinedRow OrElse scrolled Then
                            PaintUnderlinedNode(hitTest.ItemIndex, True)
                        End If
                    End If

                    ' The sleep paces scrolling between successive DragOver events.
                    If delayMs > 0 Then
                        Thread.Sleep(delayMs)
                    End If
                End If
            End If

            parentListView.OnGridDragOver(e)
        End Sub

        ''' <summary>
        ''' Auto-scrolls when itemIndex is at or above the top visible row, or within two rows of
        ''' the bottom of the page. It returns True whenever the row is in such an edge zone, even
        ''' if nothing scrolled. Example: TopIndex 10 and ItemsPerPageRoundedUp 20 put the down zone
        ''' at row 28 and beyond. delayMs returns the pause the caller should sleep, and is 0 when
        ''' nothing scrolled.
        ''' </summary>
        Private Function DragScroll(itemIndex As Integer, ByRef delayMs As Integer) As Boolean
            ' Ticks are 100 ns units, so dividing by 10000 gives milliseconds; the initial
            ' suppression lifts 500 ms after the drag entered.
            If dragDisableInitialScroll AndAlso (DateTime.UtcNow.Ticks - dragEntryTime) \ 10000L > 500L Then
                dragDisableInitialScroll = False
            End If
            Dim up As Boolean = itemIndex <= TopIndex AndAlso TopIndex > 0
            Dim down As Boolean = (itemIndex >= TopIndex + ItemsPerPageRoundedUp - 2 AndAlso ItemCount > ItemsPerPageTruncated)
            delayMs = 0
            If up OrElse down Then
                ' While scrolling is suppressed, the edge zone is still reported but nothing
                ' scrolls, and the ramp clock is reset so the speed-up starts fresh.
                If dragDisableInitialScroll Then
                    itemDragScrollStartTicks = Long.MinValue
                    Return True
                End If
                Dim scrollRows = 0
                ' Long.MinValue marks that no scroll is in progress. The first step scrolls one
                ' row with a 50 ms pause and starts the ramp clock.
                If itemDragScrollStartTicks = Long.MinValue Then
                    delayMs = 50
                    itemDragScrollStartTicks = DateTime.UtcNow.Ticks
                    scrollRows = 1
                Else
                    Dim elapsed As Long = (DateTime.UtcNow.Ticks - itemDragScrollStartTicks) \ 10000L ' elapsed milliseconds
                    If elapsed > 50 * 45 Then
                        delayMs = 5
                        scrollRows = 5
                    Else
                        ' The scroll speeds up the longer the pointer stays at the edge. After 500
                        ' ms, delayMs = 40 and scrollRows = 1; after 1000 ms, 30 and 2; after 2000 ms, 10
                        ' and 4. From 2250 ms (50 * 45) on, it stays at 5 ms and 5 rows per step.
                        delayMs = 50 - CInt(elapsed \ 50)
                        ' Within 50 ms of the first step, delayMs stays 50 and scrollRows is 5 - 5
                        ' = 0, so that step only pauses. For example, an elapsed 30 ms gives no
                        ' movement, while 60 ms gives delayMs 49 and one row.
                        scrollRows = 5 - (delayMs \ 10)
                    End If
                End If
                If up Then
                    TopIndex -= scrollRows
                Else
                    TopIndex += scrollRows
                End If
                Return True
            End If
            ' Leaving the edge zones resets the ramp, so the next visit to an edge starts slowly
            ' again.
            itemDragScrollStartTicks = Long.MinValue
            Return False
        End Function

        ''' <summary>
        ''' Refuses the drag when AllowDrop is off. Otherwise it proposes Move and lets the parent
        ''' adjust the effect, the underline or the cancel flag.
        ''' </summary>
        Protected Overridable Sub OnQueryDragOver(e As ListViewQueryDragOverEventArgs)
            If Not AllowDrop Then
                e.Cancel = True
                Return
            End If

            e.Effect = DragDropEffects.Move
            parentListView.OnGridQueryDragOver(e)
        End Sub

        Protected Overrides Sub OnDragLeave(e As EventArgs)
            MyBase.OnDragLeave(e)

            ' erase any underlining
            If lastUnderlinedRow <> Integer.MinValue Then
                PaintUnderlinedNode(lastUnderlinedRow, False)
            End If
            parentListView.OnGridDragLeave(e)
        End Sub

        Protected Overrides Sub OnDragDrop(e As DragEventArgs)
            MyBase.OnDragDrop(e)
            ' The parent handles the drop first, and the marker is erased afterwards.
            parentListView.OnGridDragDrop(e)

            ' erase any underlining
            If lastUnderlinedRow <> Integer.MinValue Then
                PaintUnderlinedNode(lastUnderlinedRow, False)
            End If
        End Sub

        ''' <summary> True if the mouse is over the text in the current hot subitem.
        ''' </summary>
        ''' <param name="pt"></param>
        ''' <returns></returns>
        Protected Overridable Function IsMouseOverText(pt As Point) As Boolean
            ' Compares the X offset inside the cell with the text width measured in Fonts.Default,
            ' so any point left of the text's end counts as over the text.
            Dim hitInfo = GetHitInformation(pt)
            If hitInfo.SubItem Is Nothing Then
                Return False
            Else
                Return hitInfo.SubItemMousePosition.X <= TextRendering.MeasureText(hitInfo.SubItem.Text, (Fonts.Default)).Width
            End If
        End Function
        ''' <summary>
        ''' The base grid reports no artwork, so the artwork test in OnDragStarting never prevents
        ''' drag-and-select here.
        ''' </summary>
        Protected Overridable Function IsMouseOverArtwork(pt As Point) As Boolean
            Return False
        End Function


#End Region

        '***************************************************************************
        '***************************************************************************
#Region "Row Underline Painting Methods"

        ' keeps track of the row index of the last underline that was drawn so that it can be redrawn when
        ' the drag drop moves around.

        Private Sub PaintUnderlinedNode(index As Integer, [set] As Boolean)
            ' Draws the drop marker straight onto the control through CreateGraphics, outside the
            ' paint cycle, and erases it by invalidating the row and repainting at once.
            ' lastUnderlinedRow records which row carries the marker.
            Using g As Graphics = CreateGraphics()
                '	Find out where is the row: 
                '		if we've scrolled down such that the underlined row is off the screen,
                '			make it an invisible line at the top of the screen
                Dim y As Integer = -1
                ' Index -1 or an empty list puts the line at y 0, above the first row. A visible
                ' row gets a line on its bottom pixel: TopIndex 10, index 12 and ItemHeight 20
                ' give (2 + 1) * 20 - 1 = 59.
                If index < 0 OrElse ItemCount = 0 Then
                    y = 0
                ElseIf index >= TopIndex AndAlso index <= TopIndex + ItemsPerPageTruncated Then
                    y = ((index - TopIndex) + 1) * ItemHeight - 1
                End If
                Dim rightX = ItemDisplayWidth

                '	Draw or erase the underline
                If [set] Then
                    ' The marker is a line from leftX + 2 to the right edge, capped by a 5 px
                    ' vertical tick at leftX and a 3 px tick at leftX + 1, forming a small
                    ' arrowhead.
                    Dim leftX = GetUnderlineRowX(index)
                    Using p As New Pen(parentListView.RowColors.Default(0.33))
                        g.DrawLine(p, leftX + 2, y, rightX, y)
                        g.DrawLine(p, leftX, y - 2, leftX, y + 2)
                        g.DrawLine(p, leftX + 1, y - 1, leftX + 1, y + 1)
                    End Using
                    lastUnderlinedRow = index
                Else
                    '	Restore the items on the row of the old underline
                    If ItemCount > 0 AndAlso index < ItemCount Then
                        ' Index -1 maps to row 0, whose inflated bounds cover the line drawn at y
                        ' 0.
                        Dim rc = ItemDisplayBounds(If(index = -1, 0, index))
                        ' The 2 px vertical inflation covers the tick's reach above and below y,
                        ' and the width is extended by the grid's right margin. Update repaints
                        ' immediately, so the erase finishes before a new marker is drawn.
                        rc.Inflate(0, 2)
                        rc.Width += parentListView.GridMargin.Right

                        Invalidate(rc)
                        Update()
                    End If
                    lastUnderlinedRow = Integer.MinValue
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Derived grids may override this; the base starts the marker at x 0.
        ''' </summary>
        Protected Overridable Function GetUnderlineRowX(rowIndex As Integer) As Integer
            Return 0
        End Function

#End Region

        ''' <summary>
        ''' Orders rows for multi-column sorting. Each row is an Object() whose element 0 is a
        ''' String() of cell texts indexed by column.
        ''' </summary>
        Private NotInheritable Class ListViewCombinedItemComparer
            Inherits Comparer(Of Object())

            Private sortingColumns As ColumnSortOrder()

            Public Sub New(sortingColumns As ColumnSortOrder())
                Me.sortingColumns = sortingColumns
            End Sub

            ''' <summary>
            ''' Sort columns are tried in array order, and the first that differs decides. Default
            ''' columns use StrCmpLogicalW, which compares digit runs as numbers, so "Track 2" sorts
            ''' before "Track 10". Other columns are parsed as integers allowing thousands
            ''' separators in the current culture, and text that fails to parse counts as 0.
            ''' Descending columns negate the result. Example: "1,200" against "950" gives 250.
            ''' </summary>
            Public Overrides Function Compare(item1 As Object(), item2 As Object()) As Integer
                ' start at the lowest index and work up to the highest index
                For index As Integer = 0 To sortingColumns.Length - 1
                    Dim sortColumn As ColumnSortOrder = sortingColumns(index)
                    Dim result As Integer
                    If sortColumn.SortMethod = SortMethod.Default Then
                        result = Win32.StrCmpLogicalW(DirectCast(item1(0), String())(sortColumn.ColumnIndex), DirectCast(item2(0), String())(sortColumn.ColumnIndex))
                    Else
                        Dim number1 As Integer
                        Integer.TryParse(DirectCast(item1(0), String())(sortColumn.ColumnIndex), NumberStyles.AllowThousands, Nothing, number1)
                        Dim number2 As Integer
                        Integer.TryParse(DirectCast(item2(0), String())(sortColumn.ColumnIndex), NumberStyles.AllowThousands, Nothing, number2)
                        result = number1 - number2
                    End If
                    If result <> 0 Then
                        ' this is for when the sort order is of descending type
                        If sortColumn.SortOrder <> SortOrder.Descending Then
                            Return result
                        Else
                            Return result * -1
                        End If
                    End If
                Next

                Return 0
            End Function
        End Class

        Partial Friend NotInheritable Class ItemLayout
            Public Bounds As Rectangle
            Public RowIndex As Integer
            Public ColumnIndex As Integer
            Public ContentBounds As Rectangle
            Public OffsetX As Integer
            Public OffsetY As Integer
            Public State As ControlElementState
            Public Owner As ListView.ListViewGrid

            ''' <summary>
            ''' Copies every field except Owner from source; a Nothing source leaves every field at
            ''' its default.
            ''' </summary>
            Public Sub New(source As ListView.ListViewGrid.ItemLayout)
                If source IsNot Nothing Then
                    Bounds = source.Bounds
                    RowIndex = source.RowIndex
                    ColumnIndex = source.ColumnIndex
                    ContentBounds = source.ContentBounds
                    OffsetX = source.OffsetX
                    OffsetY = source.OffsetY
                    State = source.State
                End If
            End Sub
        End Class
    End Class

End Class
End Namespace
