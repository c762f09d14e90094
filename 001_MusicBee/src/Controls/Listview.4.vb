' Keeps a list view's row data in parallel arrays, paints the visible rows, scrolls by moving
' pixels that are already drawn, runs in-place cell editing and handles keyboard navigation for
' the grid panel. Row text lives in itemData. Optional tags and checked bytes are kept in step
' with it by Insert, RemoveAt and Sort. Painting goes OnPaint or OnScroll, then DrawGridPanel,
' then DrawGridRows, then OnDrawItem, then OnDrawSubItem, and subclasses can override the
' overridable hooks. Editing is a cycle: EditItem shows a reused TextBox or ComboBox and records
' the edited cell, and EndEdit, reached from a key, focus loss or a scroll, writes the text back
' and clears that record.
Namespace Controls
Partial Friend Class ListView
    Inherits Win32Control

    Partial Protected Class ListViewGrid
        Inherits Panel
        Implements ISelectablePanel

#Region "Data Operations"

        ''' <summary>
        ''' Grows every allocated row array by one and shifts the tail right, so index must be 0 to
        ''' the old ItemCount. For example, with ItemCount 3 and index 1, the count becomes 4 and
        ''' Array.Copy moves 4-1-1=2 entries (old rows 1 and 2 go to 2 and 3) before row 1 is
        ''' overwritten. tags and itemsChecked are only kept in step when they exist.
        ''' </summary>
        Public Sub Insert(ByVal index As Integer, ByVal item As ListViewItemData)
            ItemCount += 1
            ReDim Preserve itemData(ItemCount - 1)
            ' Array.Copy handles overlapping source and destination correctly, so shifting within
            ' the same array is allowed.
            Array.Copy(itemData, index, itemData, index + 1, itemData.Length - index - 1)
            itemData(index) = item.Values
            If tags IsNot Nothing Then
                ReDim Preserve tags(ItemCount - 1)
                Array.Copy(tags, index, tags, index + 1, tags.Length - index - 1)
                tags(index) = item.Tag
            End If
            If itemsChecked IsNot Nothing Then
                ReDim Preserve itemsChecked(ItemCount - 1)
                Array.Copy(itemsChecked, index, itemsChecked, index + 1, itemsChecked.Length - index - 1)
                ' Checked state is stored as a byte, 1 for checked and 0 for not, which is also
                ' the form Sort packs and restores.
                itemsChecked(index) = If(item.Checked, CByte(1), CByte(0))
            End If
        End Sub

        ''' <summary>
        ''' Only lowers ItemCount; the arrays keep their length, so rows past the new count are just
        ''' no longer read.
        ''' </summary>
        Public Sub RemoveItems(ByVal count As Integer)
            ItemCount -= count
        End Sub

        ''' <summary>
        ''' Shifts every row after index one place left, then trims the last slot, so rows keep
        ''' their order. For example, with 4 rows and index 1, rows 2 and 3 move to 1 and 2 and the
        ''' arrays shrink to length 3. tags and itemsChecked are handled the same way when present.
        ''' </summary>
        Public Sub RemoveAt(ByVal index As Integer)
            Array.Copy(itemData, index + 1, itemData, index, itemData.Length - index - 1)
            ItemCount -= 1
            ReDim Preserve itemData(ItemCount - 1)
            If tags IsNot Nothing Then
                Array.Copy(tags, index + 1, tags, index, tags.Length - index - 1)
                ReDim Preserve tags(ItemCount - 1)
            End If
            If itemsChecked IsNot Nothing Then
                Array.Copy(itemsChecked, index + 1, itemsChecked, index, itemsChecked.Length - index - 1)
                ReDim Preserve itemsChecked(ItemCount - 1)
            End If
        End Sub

#End Region

#Region "Item Selection"

        ''' <summary>
        ''' Explicit selected indices are always cleared first, and selecting everything is then a
        ''' single AllItemsSelected flag. Clearing always repaints; selecting repaints only when the
        ''' flag was not already set.
        ''' </summary>
        Public Overridable Sub SelectAll(ByVal [set] As Boolean)
            ClearSelectedIndices()
            If [set] = False Then
                AllItemsSelected = False
                InvalidateAllItems()
            ElseIf AllItemsSelected = False Then
                AllItemsSelected = True
                InvalidateAllItems()
            End If
        End Sub
#End Region

#Region "Drawing"

        ''' <summary>
        ''' Per-row tag objects kept parallel to itemData. When Nothing, no tags are stored and
        ''' Insert, RemoveAt and Sort skip them.
        ''' </summary>
        Private tags As Object()

#End Region


#Region "Grid Scrolling Logic"

        ''' <summary>
        ''' The index is clamped into 0..ItemCount-1 first, so an out-of-range index is judged as
        ''' the nearest end row. A row is visible when TopIndex &lt;= index &lt; TopIndex +
        ''' ItemsPerPageTruncated. For example, with TopIndex 10 and 20 rows per page, rows 10 to 29
        ''' are visible.
        ''' </summary>
        Public Function IsVisible(
            ByVal index As Integer) As Boolean
            If index < 0 Then
                index = 0
            ElseIf index > ItemCount - 1 Then
                index = ItemCount - 1
            End If
            Dim itemsPerPage As Integer = ItemsPerPageTruncated
            If index < TopIndex Then
                Return False
            ElseIf index >= TopIndex + itemsPerPage Then
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Scrolls the least needed: a row above the view becomes the top row, and a row below
        ''' becomes the last whole row. For example, with TopIndex 10, 20 rows per page and index
        ''' 35, TopIndex becomes 35+1-20=16, so row 35 sits at the bottom. The index is clamped the
        ''' same way as in IsVisible.
        ''' </summary>
        Public Sub EnsureVisible(
             ByVal index As Integer)
            If index < 0 Then
                index = 0
            ElseIf index > ItemCount - 1 Then
                index = ItemCount - 1
            End If
            Dim itemsPerPage As Integer = ItemsPerPageTruncated
            If index < TopIndex Then
                TopIndex = index
            ElseIf index >= TopIndex + itemsPerPage Then
                TopIndex = index + 1 - itemsPerPage
            End If
        End Sub

        ''' <summary>
        ''' Chooses TopIndex by the buffer value. Zero or less behaves like EnsureVisible(index).
        ''' Int32.MaxValue puts the row at the top. A row near the start, or a buffer of at least
        ''' ItemCount, shows the start, and a row within buffer of the end scrolls to the last row.
        ''' Otherwise, a buffer above 1 leaves that many rows above the target. For example, with
        ''' buffer 3 and index 50 in 100 rows, TopIndex becomes 47.
        ''' </summary>
        Public Sub EnsureVisible(
            ByVal index As Integer,
            ByVal buffer As Integer)

            If buffer <= 0 Then
                EnsureVisible(index)
            ElseIf buffer = Int32.MaxValue Then
                TopIndex = If(index < 0, 0, index)
            ElseIf index <= buffer OrElse buffer >= ItemCount Then
                TopIndex = 0
            ElseIf index >= ItemCount - buffer Then
                EnsureVisible(ItemCount)
            Else
                Dim itemsPerPage As Integer = ItemsPerPageTruncated
                ' With a buffer of 1, a row outside the view lands about a twelfth of a page from
                ' the top, and a row in view but below the first fifth is pulled up to that fifth.
                ' For example, with 20 rows per page, TopIndex 10 and index 16, 16 > 10+4, so
                ' TopIndex becomes 12; index 40 is outside, so TopIndex becomes 40-1=39.
                If buffer > 1 Then
                    TopIndex = index - buffer
                ElseIf index < TopIndex OrElse index > TopIndex + itemsPerPage Then
                    TopIndex = index - itemsPerPage \ 12
                ElseIf index > TopIndex + itemsPerPage \ 5 Then
                    TopIndex = index - itemsPerPage \ 5
                End If
            End If

        End Sub

#End Region

#Region "Sorting"

        ''' <summary>
        ''' Packs each row as {values, checked byte, tag} so one Array.Sort moves all three
        ''' together, then unpacks them back into the parallel arrays in the new order. Missing
        ''' arrays are packed as 0 or Nothing and are not written back. Array.Sort is not stable, so
        ''' rows that compare equal may change relative order. Returns False only when there is no
        ''' data.
        ''' </summary>
        Public Function Sort(
            ByVal sortingColumns As ColumnSortOrder()) As Boolean
            If itemData IsNot Nothing Then
                Dim comparer As ListViewCombinedItemComparer
                comparer = New ListViewCombinedItemComparer(sortingColumns)
                Dim sortedRows(ItemCount - 1)() As Object
                For n As Integer = 0 To ItemCount - 1
                    sortedRows(n) = {itemData(n), If(itemsChecked Is Nothing, CByte(0), itemsChecked(n)), If(tags Is Nothing, Nothing, tags(n))}
                Next n
                Array.Sort(sortedRows, comparer)
                For n As Integer = 0 To sortedRows.Length - 1
                    itemData(n) = CType(sortedRows(n)(0), String())
                    If itemsChecked IsNot Nothing Then
                        itemsChecked(n) = CType(sortedRows(n)(1), Byte)
                    End If
                    If tags IsNot Nothing Then
                        tags(n) = sortedRows(n)(2)
                    End If
                Next n
            End If
            Return itemData IsNot Nothing
        End Function

#End Region

#Region "Editing"

        ''' <summary>
        ''' The parent can veto the edit and supply the start text through the query event. The
        ''' editor is sized to the column bounds and to the row's offset from TopIndex. For example,
        ''' with TopIndex 10, ItemHeight 20 and row 13, the editor's top is 60.
        ''' </summary>
        Public Sub EditItem(ByVal rowIndex As Integer, ByVal columnIndex As Integer)
            Dim e As New CancelListViewSubItemEventArgs(rowIndex, columnIndex, SubItemText(rowIndex, columnIndex))
            parentListView.OnQueryEditAllowed(e)
            If e.Cancel = False AndAlso rowIndex < ItemCount Then
                Dim colBounds As System.Drawing.Rectangle = parentListView.GetColumnBounds(columnIndex)
                ' The first column's editor is clipped so it ends at the panel's right edge.
                If columnIndex = 0 Then
                    If colBounds.Right > ClientSize.Width Then
                        colBounds.Width -= colBounds.Right - ClientSize.Width
                    End If
                End If
                colBounds.Y = (rowIndex - TopIndex) * ItemHeight
                colBounds.Height = ItemHeight
                If e.EditWithComboxBox Then
                    ' The ComboBox and TextBox are each created once, on first use, and reused for
                    ' later edits, so their handlers are attached only once.
                    If userComboBoxControl Is Nothing Then
                        userComboBoxControl = New ComboBox()
                        userComboBoxControl.BackColor = parentListView.RowColors.Default(0.25)
                        userComboBoxControl.ForeColor = parentListView.RowColors.Default.ForeColor
                        userComboBoxControl.AutoCompleteMultiValue = True
                        userComboBoxControl.AutoCompleteMode = AutoCompleteMode.Append
                        userComboBoxControl.CheckBoxes = True
                        userComboBoxControl.MaxDropDownItems = 16
                        AddHandler userComboBoxControl.Leave, AddressOf userInputControl_Leave
                    End If
                    userInputControl = userComboBoxControl
                Else
                    If userTextBoxControl Is Nothing Then
                        userTextBoxControl = New TextBox()
                        userTextBoxControl.Padding = New Padding(4, 1, 4, 1)
                        userTextBoxControl.BackColor = parentListView.RowColors.Default(0.25)
                        userTextBoxControl.ForeColor = parentListView.RowColors.Default.ForeColor
                        AddHandler userTextBoxControl.KeyDown, AddressOf userTextBoxControl_KeyDown
                        AddHandler userTextBoxControl.Leave, AddressOf userInputControl_Leave
                    End If
                    userInputControl = userTextBoxControl
                End If
                userInputControl.Bounds = colBounds
                userInputControl.Text = e.Text
                Dim editArgs As New EditEventArgs()
                editArgs.ItemIndex = rowIndex
                editArgs.Item = New ListViewItem(parentListView, rowIndex)
                editArgs.ColumnIndex = columnIndex
                editArgs.SubItem = New ListViewSubItem(parentListView, rowIndex, columnIndex)
                editArgs.InputControl = userInputControl
                ' The parent gets a second chance to cancel, and to adjust the input control,
                ' before it is shown.
                parentListView.OnBeforeEdit(editArgs)
                If Not editArgs.Cancel Then
                    userInputControl.Initialise()
                    Controls.Add(userInputControl)
                    userInputControl.Visible = True
                    userInputControl.BringToFront()
                    userInputControl.Focus()
                    ' Recording the edited cell marks an edit as open; EndEdit reads these and
                    ' resets them to -1.
                    userInputRowIndex = rowIndex
                    userInputColIndex = columnIndex
                End If
            End If
        End Sub

        ''' <summary>
        ''' args.Cancel reports a discarded edit. The subitem text is written only when saving and
        ''' the text actually changed, and only if row data exists. The indices are reset to -1
        ''' before the control is removed, because removing it can raise Leave, and
        ''' userInputControl_Leave skips EndEdit when the row index is already -1, so the edit is
        ''' not ended twice.
        ''' </summary>
        Private Sub EndEdit(ByVal saveData As Boolean)
            Dim args As New EditEventArgs()
            args.Cancel = Not saveData
            args.ItemIndex = userInputRowIndex
            args.Item = New ListViewItem(parentListView, userInputRowIndex)
            args.SubItem = New ListViewSubItem(parentListView, userInputRowIndex, userInputColIndex)
            args.ColumnIndex = userInputColIndex
            Try
                If saveData AndAlso userInputControl.Text <> args.SubItem.Text Then
                    args.IsChanged = True
                    If itemData IsNot Nothing Then
                        args.SubItem.Text = userInputControl.Text
                    End If
                    args.TextAfter = userInputControl.Text
                End If
            Catch ex As Exception
            End Try
            userInputRowIndex = -1
            userInputColIndex = -1
            Controls.Remove(userInputControl)
            userInputControl.Visible = False
            ' Repaints the cell area the editor covered, so the stored text shows again.
            [Invalidate](userInputControl.Bounds)
            args.InputControl = userInputControl
            parentListView.OnAfterEdit(args)
        End Sub

        ''' <summary>
        ''' Tab and Enter commit, and Ctrl+Z discards. Unmodified Up and Down commit and then open
        ''' the same column on the next row up or down, scrolling it into view. At the first or last
        ''' row they just return focus to the grid. Handled keys are suppressed so the TextBox does
        ''' not act on them too.
        ''' </summary>
        Private Sub userTextBoxControl_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
            Select Case e.KeyCode
                Case Keys.Tab, Keys.Enter
                    e.Handled = True
                    e.SuppressKeyPress = True
                    EndEdit(True)
                    Focus()
                    Exit Select
                Case Keys.Z
                    If e.Control Then
                        e.Handled = True
                        e.SuppressKeyPress = True
                        EndEdit(False)
                        Focus()
                    End If
                    Exit Select
                Case Keys.Up
                    If e.Modifiers = Keys.None Then
                        e.Handled = True
                        e.SuppressKeyPress = True
                        EndEdit(True)
                        If Me.SelectedIndex > 0 Then
                            Me.SelectedIndex -= 1
                            lastClickedRowIndex = Me.SelectedIndex
                            EnsureVisible(lastClickedRowIndex)
                            EditItem(lastClickedRowIndex, lastClickedColIndex)
                        Else
                            Focus()
                        End If
                    End If
                    Exit Select
                Case Keys.Down
                    If e.Modifiers = Keys.None Then
                        e.Handled = True
                        e.SuppressKeyPress = True
                        EndEdit(True)
                        If Me.SelectedIndex < ItemCount - 1 Then
                            Me.SelectedIndex += 1
                            lastClickedRowIndex = Me.SelectedIndex
                            EnsureVisible(lastClickedRowIndex)
                            EditItem(lastClickedRowIndex, lastClickedColIndex)
                        Else
                            Focus()
                        End If
                    End If
                    Exit Select
            End Select
        End Sub

        ''' <summary>
        ''' Commits only when an edit is still open; the editor must still be a child of the panel
        ''' and the row index not yet reset by EndEdit.
        ''' </summary>
        Private Sub userInputControl_Leave(ByVal sender As Object, ByVal e As EventArgs)
            If Controls.Contains(userInputControl) Then
                If userInputRowIndex <> -1 Then
                    ' only if not triggered by keydown handler
                    EndEdit(True)
                End If
            End If
        End Sub
#End Region

#Region "Drawing"

        ''' <summary>
        ''' An empty clip rectangle means there is nothing to repaint, so drawing is skipped.
        ''' </summary>
        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            If Not e.ClipRectangle.IsEmpty Then
                Me.DrawGridPanel(e.Graphics, e.ClipRectangle)
            End If
        End Sub

        ''' <summary>
        ''' Paints the rows that cross clipRect, through the shared drawing buffer: onto g, or,
        ''' with g Nothing, only into the buffer, which OnScroll then shows itself. Rows past the
        ''' last item get no columns, so only their padding is filled.
        ''' </summary>
        Private Sub DrawGridPanel(ByVal g As Graphics, ByVal clipRect As Rectangle)
            ' The row painting is wrapped as a callback, so the shared buffer can run it against
            ' its own Graphics.
            Dim painter As New Win32.BitmapGraphicHandler(Sub(bufferGraphics As Graphics) DrawGridRows(bufferGraphics, clipRect))
            If g Is Nothing Then
                Win32.drawingBuffer.SetImage(painter, Me.ClientRectangle)
            Else
                Win32.drawingBuffer.Render(g, painter, Me.ClientRectangle, clipRect)
            End If
        End Sub

        ''' <summary>
        ''' Turns the clip rectangle into a row range and a column range and draws each row through
        ''' OnDrawItem. For example, with ItemHeight 20, TopIndex 10 and a clip from y 45 to 85, the
        ''' rows drawn are 10+45\20=12 through 10+84\20=14. Rows at or past ItemCount get zero-width
        ''' column bounds and a padding rectangle that spans the clip.
        ''' </summary>
        Private Sub DrawGridRows(ByVal g As Graphics, ByVal clipRect As Rectangle)
            SyncLock drawingLock
                Dim rowHeight As Integer = Me.ItemHeight
                Dim rowStartIndex As Integer = Me.TopIndex + Math.Max(0, clipRect.Top) \ rowHeight
                Dim rowEndIndex As Integer = Me.TopIndex + Math.Max(0, clipRect.Bottom - 1) \ rowHeight
                ' The columns that cross the clip, laid out from the horizontal scroll offset.
                Dim cols As ColumnHeader() = parentListView.Columns
                Dim columnStartIndex As Integer = -1, columnEndIndex As Integer = -1
                Dim columnsLeft As Integer = 0
                ' x starts at the negated horizontal scroll position. For example, with widths
                ' 100, 150 and 200, a scroll of 120 and a clip from 0 to 300, column 0 (-120 to
                ' -20) is skipped, column 1 starts the range with columnsLeft -20, and column 2
                ' (130 to 330) ends it. Zero-width columns are never in range.
                Dim x As Integer = -Me.AutoScrollPosition.X
                For i As Integer = 0 To cols.Length - 1
                    If x + cols(i).Width > clipRect.Left AndAlso x < clipRect.Right AndAlso cols(i).Width > 0 Then
                        If columnStartIndex = -1 Then
                            columnStartIndex = i
                            columnsLeft = x
                        End If
                        columnEndIndex = i
                    End If
                    x += cols(i).Width
                Next
                ' When no column crosses the clip, the left and right edges collapse to one point,
                ' so the item width is zero and only padding is drawn.
                Dim columnsRight As Integer = If(columnEndIndex = -1, Math.Max(x, clipRect.Left), x)
                If columnStartIndex = -1 Then columnsLeft = columnsRight
                OnDrawGridStarting(rowStartIndex, rowEndIndex)
                Using fillBrush As New SolidBrush(parentListView.RowColors.Default.BackColor)
                    For rowIndex As Integer = rowStartIndex To rowEndIndex
                        Dim y As Integer = (rowIndex - Me.TopIndex) * rowHeight
                        ' Everything right of the last column, down to the clip's right edge, is
                        ' row padding; for example, with columnsRight 330 and a clip ending at
                        ' 300, its width is 0.
                        Dim rightPaddingBounds As New Rectangle(Math.Max(columnsRight, clipRect.Left), y, Math.Max(0, clipRect.Right - Math.Max(columnsRight, clipRect.Left)), rowHeight)
                        Dim state As ControlElementState = ControlElementState.Default
                        If Not Me.Enabled Then
                            state = ControlElementState.Disabled
                        ElseIf rowIndex < Me.ItemCount AndAlso Me.SelectedIndices(rowIndex) Then
                            state = If(Me.Focused, ControlElementState.Highlight, ControlElementState.LowLight)
                        End If
                        If rowIndex < Me.ItemCount Then
                            OnDrawItem(g, rowIndex, New Rectangle(columnsLeft, y, columnsRight - columnsLeft, rowHeight), columnStartIndex, columnEndIndex, fillBrush, state, rightPaddingBounds)
                        Else
                            OnDrawItem(g, rowIndex, New Rectangle(columnsLeft, y, 0, rowHeight), -1, -1, fillBrush, state, New Rectangle(Math.Min(columnsLeft, clipRect.Left), y, clipRect.Right - Math.Min(columnsLeft, clipRect.Left), rowHeight))
                        End If
                    Next
                End Using
                ' OnDrawGridEnding runs inside the drawing lock and OnDrawGridCompleted runs after
                ' it is released, so subclasses can pick which side their work belongs on.
                OnDrawGridEnding()
            End SyncLock
            OnDrawGridCompleted()
        End Sub

        Protected Overridable Sub OnDrawGridStarting(ByVal rowStartIndex As Integer, ByVal rowEndIndex As Integer)
        End Sub

        Protected Overridable Sub OnDrawGridEnding()
        End Sub

        Protected Overridable Sub OnDrawGridCompleted()
        End Sub

        ''' <summary>
        ''' Chooses the row colours from state, then either hands the row to owner drawing or fills
        ''' the background, draws each subitem and draws the selection border. The right padding is
        ''' always filled last with the default background colour.
        ''' </summary>
        Protected Overridable Sub OnDrawItem(ByVal g As Graphics, ByVal rowIndex As Integer, ByVal columnsBounds As Rectangle, ByVal columnStartIndex As Integer, ByVal columnEndIndex As Integer, ByVal fillBrush As SolidBrush, ByVal state As ControlElementState, ByVal rightPaddingBounds As Rectangle)

            Dim isFlat As Boolean = False
            Dim rowStyle As ColorElement
            ' row differentiation and item/grid
            Select Case state
                Case ControlElementState.Disabled
                    ' Disabled rows alternate by even or odd index directly here, not through
                    ' IsAlternateRow. With no disabled fore colour the normal colours are used;
                    ' with no disabled back colour the normal back colour for that parity fills
                    ' in.
                    rowStyle = If(rowIndex Mod 2 = 0, parentListView.RowColors.Disabled, parentListView.AlternateRowColors.Disabled)
                    If rowStyle.ForeColor.IsEmpty Then
                        rowStyle = If(rowIndex Mod 2 = 0, parentListView.RowColors.Default, parentListView.AlternateRowColors.Default)
                    ElseIf rowStyle.BackColor.IsEmpty Then
                        rowStyle.BackColor = If(rowIndex Mod 2 <> 0, parentListView.AlternateRowColors.Default, parentListView.RowColors.Default).BackColor
                        rowStyle.BackColor2 = rowStyle.BackColor
                    End If
                Case ControlElementState.LowLight
                    isFlat = True
                    rowStyle = parentListView.RowColors.Lowlight
                Case ControlElementState.Highlight
                    isFlat = True
                    rowStyle = parentListView.RowColors.Highlight
                Case Else
                    rowStyle = If(IsAlternateRow(rowIndex), parentListView.AlternateRowColors.Default, parentListView.RowColors.Default)
            End Select
            ' With owner drawing, real rows go to the parent's draw event, and rows past the data
            ' only get filled with the row style.
            If parentListView.OwnerDraw Then
                If rowIndex >= Me.ItemCount Then
                    rowStyle.FillRectangle(g, columnsBounds)
                Else
                    parentListView.OnGridDrawItem(New ListViewDrawItemEventArgs(g, rowIndex, columnsBounds, state, rowStyle))
                End If
            Else

                ' draw subitems
                If columnsBounds.Width > 0 Then
                    ' items and sub-items
                    Dim dataBounds As Rectangle = columnsBounds

                    ' Columns before ItemFillStartingColumn are filled with the default colour and
                    ' left out of the row fill. For example, if it returns 2 and drawing starts at
                    ' column 0, the widths of columns 0 and 1 are painted plain and dataBounds
                    ' starts after them.
                    If columnEndIndex <> -1 Then
                        Dim fillStartColIndex As Integer = ItemFillStartingColumn(rowIndex)
                        ' if fillstartcolindex is less than starting col index then skip fill during item draw
                        If fillStartColIndex > columnStartIndex Then
                            Dim itemFillBounds As Rectangle = columnsBounds
                            itemFillBounds.Width = 0
                            For i As Integer = columnStartIndex To fillStartColIndex - 1
                                itemFillBounds.Width += parentListView.Columns(i).Width
                            Next
                            parentListView.RowColors.Default.FillRectangle(g, itemFillBounds)
                            dataBounds.X += itemFillBounds.Width
                            dataBounds.Width -= itemFillBounds.Width
                        End If
                    End If

                    ' A background image is kept visible by filling only selected (flat) rows;
                    ' without an image every row gets its full background.
                    If Me.backgroundImage Is Nothing Then
                        ' highlight margin above hightlighted rows
                        If Me.RowHighlightTopMargin > 0 Then
                            ' A selected row under an unselected row keeps a strip of normal
                            ' background at its top, RowHighlightTopMargin high, which separates
                            ' the selection from the row above.
                            If isFlat AndAlso Me.SelectedIndices(rowIndex - 1) = False Then
                                fillBrush.Color = If(IsAlternateRow(rowIndex), parentListView.AlternateRowColors.Default, parentListView.RowColors.Default).BackColor
                                g.FillRectangle(fillBrush, New Rectangle(dataBounds.X, dataBounds.Top, dataBounds.Width, Me.RowHighlightTopMargin))
                                dataBounds.Y += Me.RowHighlightTopMargin
                                dataBounds.Height -= Me.RowHighlightTopMargin
                            End If
                        End If
                        ' Single colours go through the shared brush; blended colours are drawn by
                        ' the colour element itself.
                        If rowStyle.IsBlendedColors = False Then
                            fillBrush.Color = rowStyle.BackColor
                            g.FillRectangle(fillBrush, dataBounds)
                        Else
                            rowStyle.FillRectangle(g, dataBounds)
                        End If
                    Else
                        If isFlat Then
                            rowStyle.FillRectangle(g, dataBounds)
                        End If
                    End If

                    ' subitems
                    Dim cols As ColumnHeader() = parentListView.Columns
                    Dim xPos As Integer = columnsBounds.X
                    For colIndex As Integer = columnStartIndex To columnEndIndex
                        Dim colWidth As Integer = cols(colIndex).Width
                        ' In the first column the checkbox takes its drawn width from that
                        ' column's text area.
                        If parentListView.CheckBoxes AndAlso colIndex = 0 Then
                            Dim cbwidth As Integer = parentListView.DrawCheckBox(g, columnsBounds, rowIndex)
                            xPos += cbwidth
                            colWidth -= cbwidth
                        End If
                        OnDrawSubItem(g, rowIndex, colIndex, New Rectangle(xPos, columnsBounds.Y + 1, colWidth, columnsBounds.Height - 1), TextRendering.GetContentAlignment(cols(colIndex).TextAlign), rowStyle, state)
                        xPos += colWidth
                    Next

                    ' draw grid border for selected item
                    If isFlat AndAlso rowStyle.BorderColor <> rowStyle.BackColor Then
                        ' highlight margin above hightlighted rows
                        If rowIndex = 0 OrElse Not Me.SelectedIndices(rowIndex - 1) Then
                            ' The top border is drawn only on the first row of a run of selected
                            ' rows, which leaves adjacent selected rows joined; the bottom border
                            ' is drawn on every selected row.
                            rowStyle.DrawLine(g, ColorComponent.Border, dataBounds.Left, columnsBounds.Top + Me.RowHighlightTopMargin, columnsBounds.Right - 1, columnsBounds.Top + Me.RowHighlightTopMargin)
                        End If
                        rowStyle.DrawLine(g, ColorComponent.Border, dataBounds.Left, columnsBounds.Bottom - 1, columnsBounds.Right - 1, columnsBounds.Bottom - 1)
                    End If
                End If
            End If

            ' The shared brush is recoloured here, so any earlier fill colour is overwritten.
            If rightPaddingBounds.Width > 0 AndAlso fillBrush IsNot Nothing Then
                fillBrush.Color = parentListView.RowColors.Default.BackColor
                g.FillRectangle(fillBrush, rightPaddingBounds)
            End If
        End Sub

        ''' <summary>
        ''' Fills bounds with the row colours for state, optionally starting below the top highlight
        ''' margin that OnDrawItem leaves.
        ''' </summary>
        Protected Sub DrawBackground(ByVal g As Graphics, ByVal bounds As Rectangle, ByVal state As ControlElementState, ByVal adjustForRowMargin As Boolean)
            Dim surface As ColorElement = parentListView.RowColors(state)
            If adjustForRowMargin Then
                bounds.Y += Me.RowHighlightTopMargin
                bounds.Height -= Me.RowHighlightTopMargin
            End If
            surface.FillRectangle(g, bounds)
        End Sub

        ''' <summary>
        ''' Draws the cell text with the row's colours, padded left and right and trimmed by
        ''' TextTrimStyle.
        ''' </summary>
        Protected Overridable Sub OnDrawSubItem(ByVal g As Graphics, ByVal rowIndex As Integer, ByVal colIndex As Integer, ByVal columnBounds As Rectangle, ByVal alignment As System.Drawing.ContentAlignment, ByVal surface As ColorElement, ByVal state As ControlElementState)
            surface.DrawText(g, Me.SubItemText(rowIndex, colIndex), Me.Font, columnBounds, alignment, TextPaddingStyle.LeftAndRight, Me.TextTrimStyle, 1)
        End Sub

        ''' <summary>
        ''' Any open edit is discarded, because the editor would no longer line up with its cell.
        ''' Otherwise it scrolls by moving the pixels already drawn and paints only the newly
        ''' exposed strip. A full repaint is used instead when there is a background image, a
        ''' pending invalidate or a forced one, or when the shift is nearly a whole view.
        ''' </summary>
        Protected Overrides Sub OnScroll(ByVal e As PanelScrollEventArgs)
            If userInputControl IsNot Nothing AndAlso userInputControl.Visible Then
                EndEdit(False)
            End If
            parentListView.OnGridScroll(e)
            If Me.backgroundImage IsNot Nothing OrElse Me.invalidatePending OrElse forceScrollInvalidate Then
                Me.Invalidate(Me.ClientRectangle)
                Me.Update()
                forceScrollInvalidate = False
            Else
                Dim pixelsShift As Integer = e.OldValue - e.NewValue
                If pixelsShift <> 0 Then
                    If e.ScrollOrientation = ScrollOrientation.VerticalScroll Then
                        ' Vertical scroll values count rows, so they are turned into pixels. For
                        ' example, going from 5 to 7 with a row height of 20 gives -40: content
                        ' moves up 40 and a 40-pixel strip at the bottom is exposed.
                        pixelsShift *= Me.verticalScrollItemHeight
                    End If
                    Dim clientBounds As Rectangle = Me.ClientRectangle
                    If e.ScrollOrientation = ScrollOrientation.HorizontalScroll Then
                        If pixelsShift >= clientBounds.Width - 1 Then
                            Me.Invalidate(clientBounds)
                            Me.Update()
                            Return
                        End If
                        Dim exposedArea As Rectangle
                        If pixelsShift > 0 Then
                            exposedArea = New Rectangle(0, 0, pixelsShift, clientBounds.Height)
                        Else
                            exposedArea = New Rectangle(clientBounds.Width + pixelsShift, 0, -pixelsShift, clientBounds.Height)
                        End If
                        ' The strip is first drawn into the buffer only, the existing pixels are
                        ' moved by ScrollWindow, and then the buffered strip is copied into the
                        ' gap.
                        Me.DrawGridPanel(Nothing, exposedArea)
                        Win32.ScrollWindow(Me.Handle, clientBounds, pixelsShift, 0, &H0)
                        Using graph As Graphics = Me.CreateGraphics()
                            Win32.drawingBuffer.Render(graph, clientBounds.Location, exposedArea)
                        End Using
                    Else
                        ' If fewer than one row's height of old content would survive, moving it
                        ' is not worth it, so the whole view is repainted.
                        If Math.Abs(pixelsShift) >= clientBounds.Height - Me.ItemHeight Then
                            Me.Invalidate(clientBounds)
                            Me.Update()
                            Return
                        End If
                        Dim exposedArea As Rectangle
                        If pixelsShift > 0 Then
                            exposedArea = New Rectangle(0, 0, clientBounds.Width, pixelsShift)
                        Else
                            exposedArea = New Rectangle(0, clientBounds.Height + pixelsShift, clientBounds.Width, -pixelsShift)
                        End If
                        Me.DrawGridPanel(Nothing, exposedArea)
                        Win32.ScrollWindow(Me.Handle, clientBounds, 0, pixelsShift, &H0)
                        Using graph As Graphics = Me.CreateGraphics()
                            Win32.drawingBuffer.Render(graph, clientBounds.Location, exposedArea)
                        End Using
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns 0 here, so no columns are skipped when filling a row; subclasses can return a
        ''' later column.
        ''' </summary>
        Protected Overridable Function ItemFillStartingColumn(ByVal rowIndex As Integer) As Integer
            Return 0
        End Function

#End Region

#Region "Selection Events"

        ''' <summary>
        ''' Each call raises the parent's selectable query; a row is selectable unless a handler
        ''' cancels it.
        ''' </summary>
        Public Overridable Function IsRowSelectable(ByVal rowIndex As Integer) As Boolean
            Dim e As New ListViewBeforeRowSelectEventArgs(rowIndex)
            parentListView.OnGridIsRowSelectable(e)
            Return Not e.Cancel
        End Function

        ''' <summary>
        ''' Odd rows are the alternates; row 0 uses the normal colours.
        ''' </summary>
        Protected Overridable Function IsAlternateRow(ByVal rowIndex As Integer) As Boolean
            Return rowIndex Mod 2 = 1
        End Function

#End Region

#Region "Mouse pointer-related Finding of Item"

        ''' <summary>
        ''' Returns -1 for points outside the panel, below the last item, or right of the total
        ''' column width after scrolling. For example, with TopIndex 10, ItemHeight 20 and y 45, the
        ''' row is 12.
        ''' </summary>
        Public Function GetRowAtPoint(ByVal pt As System.Drawing.Point) As Integer
            Dim rowIndex As Integer = Me.TopIndex + pt.Y \ Me.ItemHeight
            If rowIndex >= Me.ItemCount OrElse pt.X < 0 OrElse pt.X >= Me.Width OrElse pt.X >= -Me.AutoScrollPosition.X + parentListView.calculatedColumnsWidth OrElse pt.Y < 0 OrElse pt.Y >= Me.Height Then
                Return -1
            End If
            Return rowIndex
        End Function

        ''' <summary>
        ''' Unlike GetRowAtPoint, this never returns -1 for a point off the rows; it clamps to the
        ''' first or last row. With no items it returns -1, which is ItemCount-1.
        ''' </summary>
        Public Function GetConstrainedRowAtPoint(ByVal pt As System.Drawing.Point) As Integer
            Dim rowIndex As Integer = Me.TopIndex + pt.Y \ Me.ItemHeight
            If rowIndex < 0 Then
                Return 0
            End If
            If rowIndex >= Me.ItemCount Then
                Return Me.ItemCount - 1
            End If
            Return rowIndex
        End Function

        ''' <summary>
        ''' Walks the column widths from the scroll offset and returns the first column whose right
        ''' edge passes pt.X. For example, with widths 100 and 150, no scroll and x 120, the running
        ''' edge reaches 250 at column 1. Points left of the columns or right of them all give -1.
        ''' </summary>
        Protected Function GetColumnAtPoint(ByVal pt As System.Drawing.Point) As Integer
            Dim scrollX As Integer = -Me.AutoScrollPosition.X
            If pt.X >= scrollX Then
                For i As Integer = 0 To parentListView.Columns.Length - 1
                    scrollX += parentListView.Columns(i).Width
                    If scrollX > pt.X Then
                        Return i
                    End If
                Next
            End If
            Return -1
        End Function

#End Region

#Region "Event overrides"

        ''' <summary>
        ''' Repaints the selected rows, because their colours change from LowLight to Highlight when
        ''' focus arrives.
        ''' </summary>
        Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
            Try
                Dim selectedEnumerator As IEnumerator(Of Integer) = Me.SelectedIndices.GetEnumerator(False)
                While selectedEnumerator.MoveNext()
                    Me.Invalidate(Me.ItemDisplayBounds(selectedEnumerator.Current))
                End While
            Catch ex As Exception
            End Try
        End Sub
        ''' <summary>
        ''' Repaints the selected rows, because they change back to LowLight when focus leaves.
        ''' </summary>
        Protected Overrides Sub OnLostFocus(ByVal e As EventArgs)
            Try
                Dim selectedEnumerator As IEnumerator(Of Integer) = Me.SelectedIndices.GetEnumerator(False)
                While selectedEnumerator.MoveNext()
                    Me.Invalidate(Me.ItemDisplayBounds(selectedEnumerator.Current))
                End While
            Catch ex As Exception
            End Try
        End Sub
        Protected Overrides Sub OnEnter(ByVal e As EventArgs)
            parentListView.OnGridEnter(e)
        End Sub
        Protected Overrides Sub OnLeave(ByVal e As EventArgs)
            parentListView.OnGridLeave(e)
        End Sub
        Protected Overrides Sub OnClick(ByVal e As EventArgs)
            parentListView.OnGridClick(e)
        End Sub
        Protected Overrides Sub OnDoubleClick(ByVal e As EventArgs)
            parentListView.OnGridDoubleClick(e)
        End Sub
        Protected Overrides Sub OnAppsKeyDown()
            MyBase.OnAppsKeyDown()
            Return
        End Sub

        ''' <summary>
        ''' The Apps key opens the context menu by faking a right-click near the selected row. The
        ''' other navigation keys move the selection through GotoNextItem. Keys not handled here are
        ''' passed to the parent and return early. The handled ones also reach the parent at the
        ''' end.
        ''' </summary>
        Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
            If e.KeyCode = Keys.Apps Then
                ' The click point is the row's top plus four fifths of a row, minus the vertical
                ' scroll in pixels, clamped into the panel. For example, row 12, height 20 and
                ' scroll 10 give 240+16-200=56.
                Dim y As Integer = Me.SelectedIndex * Me.ItemHeight + Me.ItemHeight * 4 \ 5 - Me.VerticalScrollPosition * Me.ItemHeight
                OnMouseClick(New MouseEventArgs(MouseButtons.Right, 0, Display.DpiScaledPx(5), If(y < 0, 0, If(y > Height - Me.ItemHeight, Height - Me.ItemHeight, y)), 0))
                e.Handled = True
                e.SuppressKeyPress = True
            ElseIf Me.SelectionMode <> System.Windows.Forms.SelectionMode.None Then
                If ModifierKeys = Keys.None OrElse ModifierKeys = Keys.Shift OrElse ModifierKeys = Keys.Control OrElse ModifierKeys = (Keys.Control Or Keys.Shift) Then
                    Dim delta As Integer
                    Select Case e.KeyCode
                        Case Keys.Up
                            delta = -1
                            Exit Select
                        Case Keys.Down
                            delta = 1
                            Exit Select
                        ' Left and Right only scroll horizontally, 10 scaled pixels at a time,
                        ' never below 0, and leave the selection unchanged (delta 0).
                        Case Keys.Left
                            delta = 0
                            If Me.ScrollBarVisible(ScrollOrientation.HorizontalScroll) Then
                                If Me.AutoScrollPosition.X > 0 Then
                                    Me.AutoScrollPosition = New Point(If(Me.AutoScrollPosition.X < Display.DpiScaledPx(10), 0, Me.AutoScrollPosition.X - Display.DpiScaledPx(10)), Me.AutoScrollPosition.Y)
                                End If
                            End If
                            Exit Select
                        Case Keys.Right
                            delta = 0
                            If Me.ScrollBarVisible(ScrollOrientation.HorizontalScroll) Then
                                Me.AutoScrollPosition = New Point(Me.AutoScrollPosition.X + Display.DpiScaledPx(10), Me.AutoScrollPosition.Y)
                            End If
                            Exit Select
                        Case Keys.PageUp
                            delta = -Me.ItemsPerPageTruncated
                            Exit Select
                        Case Keys.PageDown
                            delta = Me.ItemsPerPageTruncated
                            Exit Select
                        ' Home and End move by a full item count, and GotoNextItem clamps that to
                        ' the first or last row.
                        Case Keys.Home
                            delta = -Me.ItemCount
                            Exit Select
                        Case Keys.[End]
                            delta = Me.ItemCount
                            Exit Select
                        Case Keys.Space
                            If parentListView.CheckBoxes = False Then
                                Exit Select
                            End If
                            e.SuppressKeyPress = True
                            e.Handled = True
                            Me.ToggleCheckBox(Me.SelectedIndex)
                            Return
                        Case Else
                            parentListView.OnGridKeyDown(e)
                            Return
                    End Select
                    If delta <> 0 Then
                        ' Control alone is passed as no modifier, so Ctrl with an arrow key moves
                        ' the selection as a plain arrow does.
                        Me.GotoNextItem(delta, e.KeyCode, If(ModifierKeys = Keys.Control, Keys.None, ModifierKeys))
                    End If
                End If
            End If
            parentListView.OnGridKeyDown(e)
        End Sub

        ''' <summary>
        ''' Moves from LastSelectedIndex by delta until it reaches a selectable row, turning at
        ''' either end to step inward one row at a time. For example, from row 0 with delta -1 it
        ''' clamps to 0 and continues with delta 1. The step limit of 2*ItemCount+2 ends the search
        ''' when no row is selectable. Returns True only when the selection changed.
        ''' </summary>
        Protected Function GotoNextItem(ByVal delta As Integer, Optional ByVal keyCode As Keys = Keys.None, Optional ByVal modifierKey As Keys = Keys.None) As Boolean

            If Me.ItemCount <= 0 Then
                Return False ' empty listbox
            End If

            Dim index As Integer = Me.LastSelectedIndex
            Dim steps As Integer = 0
            Do
                steps += 1
                If steps > 2 * Me.ItemCount + 2 Then
                    Return False
                End If
                index += delta
                If index < 0 Then
                    delta = 1  ' so that next index will end up at 0
                    index = 0
                ElseIf index >= Me.ItemCount Then
                    delta = -1  ' so that next index will end up at ItemCount - 1
                    index = Me.ItemCount - 1
                End If
            Loop While Not Me.IsRowSelectable(index)

            Select Case keyCode
                Case Keys.PageUp
                    If index >= 0 Then
                        Me.TopIndex -= Me.ItemsPerPageTruncated
                    Else
                        index = 0
                    End If
                Case Keys.PageDown
                    If index < Me.ItemCount - 1 Then
                        Me.TopIndex += Me.ItemsPerPageTruncated
                    End If
            End Select

            ' A move back onto the same row still counts when several rows were selected, because
            ' it narrows the selection.
            If index <> Me.LastSelectedIndex OrElse Me.SelectedIndices.Count > 1 Then
                Me.SetSelectedIndexUsingKeyModifier(index, modifierKey)
                lastClickedRowIndex = index
                Return True
            Else
                Return False
            End If

        End Function

        Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
            parentListView.OnGridKeyPress(e)
        End Sub

        Protected Overrides Sub OnKeyUp(ByVal e As KeyEventArgs)
            parentListView.OnGridKeyUp(e)
        End Sub

        ''' <summary>
        ''' The base handler runs before the parent hears of the mouse entering.
        ''' </summary>
        Protected Overrides Sub OnMouseEnter(ByVal e As EventArgs)
            MyBase.OnMouseEnter(e)
            parentListView.OnGridMouseEnter(e)
        End Sub

#End Region

    End Class

End Class
End Namespace
