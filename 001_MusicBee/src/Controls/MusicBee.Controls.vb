' Implements a list view around an inner grid control: it owns the column headers, the border and
' the client geometry, and forwards item storage, scrolling, selection and row painting to the
' grid. Each add, insert, remove or count change ends in RefitControls, which sizes the grid below
' the header, fits or sums the column widths, and gives the grid the total width and item count as
' its scroll size. String rows added between BeginUpdate and EndUpdate are held in cachedAddItems
' and passed to the grid in one batch. Header mouse handling turns drags near column edges into
' timer-paced width changes, and left clicks into single- or multi-column sort orders that the
' grid applies.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports MusicBee.Settings

Namespace Controls
  Partial Friend Class ListView
    Inherits Win32Control
    Implements ISelectablePanel

#Region "Declarations"

    'Columnheader dragging ability

    'Mousemove event timer, avoids triggering that event too many times while moving mouse cursor thus causing the "arrow" cursor

#End Region

#Region "Private methods"
    Private Sub RefitControls()
      ' The horizontal bar state is read before anything is resized, so it can later be compared
      ' with the state the new size would produce; Unknown counts as Hidden for that comparison.
      Dim prevHorizontalScrollBar As BarState = grid.HorizontalScrollBar
      If prevHorizontalScrollBar = BarState.Unknown Then
        prevHorizontalScrollBar = BarState.Hidden
      End If

      RefitGrid()

      If AutoHideScrollBars Then
        ' With auto-hidden bars the grid is told the row count first, so its own scroll height
        ' matches the items before the columns are fitted.
        grid.AutoScrollHeight = ItemCount
      End If

      If AutoFit Then
        FitColumns()
      Else
        ' A width of zero means the sum has not been taken yet, so the columns are summed only
        ' once until something resets it.
        If calculatedColumnsWidth = 0 Then RecalcColumnsWidth()
      End If
      Dim newSize As New Size(calculatedColumnsWidth, ItemCount)

      Dim scrollBars As BarState() = grid.GetScrollBars(newSize)
      ' Fitting can itself change whether a bar appears. When the first bar state returned for the
      ' new size differs from the earlier horizontal state, the columns are fitted again: to the
      ' full grid width if that state is Hidden, or else to the width less the vertical scroll
      ' bar.
      If AutoFit AndAlso scrollBars(0) <> prevHorizontalScrollBar Then
        FitColumns(If(scrollBars(0) = BarState.Hidden, grid.Width, grid.Width - GuiSettings.VerticalScrollBarWidth))
      End If
      RefitVericalScrollBar()
    End Sub

    Protected Sub RefitHorizontalScrollBar()
      ' The column widths are summed again before the grid is given the new scroll size, so it
      ' follows any width change made before this call.
      RecalcColumnsWidth()
      grid.AutoScrollSize = New Size(calculatedColumnsWidth, ItemCount)
    End Sub

    Protected Sub RefitVericalScrollBar()
      ' Uses the width already summed in calculatedColumnsWidth without recounting, so it relies
      ' on an earlier RecalcColumnsWidth or FitColumns.
      grid.AutoScrollSize = New Size(calculatedColumnsWidth, ItemCount)
    End Sub

    Private Sub RefitGrid()
      Dim newBounds As Rectangle
      ' The grid sits under the header. With borders it is inset one pixel on each side, so width
      ' loses 2 and height loses the header plus 2. For example, 200x300 with a 24 px header gives
      ' (1, 25, 198, 274).
      If Not ShowBorders Then
        newBounds = New Rectangle(0, EffectiveHeaderHeight, Width, Height - EffectiveHeaderHeight)
      Else
        newBounds = New Rectangle(1, 1 + EffectiveHeaderHeight, Width - 2, Height - EffectiveHeaderHeight - 2)
      End If
      ' Bounds are assigned only when they differ, so an unchanged layout does not trigger a
      ' resize of the grid.
      If newBounds <> grid.Bounds Then grid.Bounds = newBounds
    End Sub

    Public Overrides ReadOnly Property ClientRectangle As Rectangle
      Get
        ' Uses the same geometry as RefitGrid, so hit tests made against this rectangle line up
        ' with the area the grid covers.
        Dim headerOffset As Integer = EffectiveHeaderHeight
        If Not ShowBorders Then
          Return New Rectangle(0, headerOffset, Width, Height - headerOffset)
        End If
        Return New Rectangle(1, 1 + headerOffset, Width - 2, Height - headerOffset - 2)
      End Get
    End Property

    Public Overrides ReadOnly Property ClientSize As Size
      Get
        ' Same as the size of ClientRectangle: the header height is excluded, and with borders one
        ' pixel is lost on each side.
        If Not ShowBorders Then
          Return New Size(Width, Height - EffectiveHeaderHeight)
        End If
        Return New Size(Width - 2, Height - EffectiveHeaderHeight - 2)
      End Get
    End Property

    Private Sub RecalcColumnsWidth()
      ' Sets calculatedColumnsWidth to the plain sum of all column widths, which the refit methods
      ' use as the horizontal scroll extent.
      calculatedColumnsWidth = 0
      For i As Integer = Columns.Length - 1 To 0 Step -1
        calculatedColumnsWidth += Columns(i).Width
      Next
    End Sub
#End Region

#Region "Public methods"
    Public Sub ResetScrollBarColors(ByVal colors As MusicBee.Settings.Skin.ScrollBarColorSet)
      ' The colors are stored here and also handed to the grid, because the grid draws the scroll
      ' bars.
      ScrollBarColors = colors
      grid.ResetScrollBarColors(colors)
    End Sub

    Public Sub SetBackgroundImage(ByVal image As Win32.SynchronisedGdiBitmap, ByVal sourceLocation As Point, ByVal sliderColor As Color)
      grid.SetBackgroundImage(image, sourceLocation, sliderColor)
    End Sub

    Public Sub SelectAll(ByVal [set] As Boolean)
      grid.SelectAll([set])
      ' Selection changes made this way raise the selected-index event here, so listeners hear
      ' about a select-all or deselect-all.
      OnGridSelectedIndexChanged(New SelectedIndexChangedEventArgs())
    End Sub

    Public Function GetCheckedCount() As Integer
      Dim count As Integer = 0
      ' Counts by asking the grid for the checked state of each row in turn, so the cost grows
      ' with the item count.
      For i As Integer = ItemCount - 1 To 0 Step -1
        If grid.ItemChecked(i) Then count += 1
      Next
      Return count
    End Function

    'returns cell hit information
    Public Function GetHitInformation(ByVal e As MouseEventArgs) As ListViewHitInfo
      ' Y is shifted down by the header height before the shared overload runs. That overload
      ' subtracts it again after its bounds check, so a point measured from the grid's top maps
      ' onto rows.
      Return GetHitInformation(New Point(e.X, e.Y + EffectiveHeaderHeight))
    End Function

    'returns cell hit information
    Public Function GetHitInformation(ByVal e As DragEventArgs) As ListViewHitInfo
      ' Drag coordinates are in screen space and are converted to this control's client space
      ' before the hit test.
      Return GetHitInformation(PointToClient(New Point(e.X, e.Y)))
    End Function

    'returns cell hit information
    Protected Function GetHitInformation(pt As Point) As ListViewHitInfo
      ' Points outside the client area, which excludes the header, are reported as OutOfBounds
      ' with no column or row.
      Dim hitInfo As New ListViewHitInfo()
      If Not ClientRectangle.Contains(pt) Then
        hitInfo.Region = ListViewHitInfo.Regions.OutOfBounds
        Return hitInfo
      End If

      ' Column edges are accumulated from the negated scroll position. With columns 80 and 120
      ' wide and no scroll, X = 100 falls in column 1 at offset 20 inside it.
      Dim x As Integer = -grid.AutoScrollPosition.X
      pt.Y -= EffectiveHeaderHeight
      For i As Integer = 0 To Columns.Length - 1
        If x + Columns(i).Width > pt.X Then
          hitInfo.ColumnIndex = i
          hitInfo.SubItemMousePosition = New Point(pt.X - x, pt.Y Mod ItemHeight)
          Exit For
        End If
        x += Columns(i).Width
      Next

      ' The loop leaves the column index unset when the point lies past the last column, and that
      ' case is tested against -1.
      If hitInfo.ColumnIndex = -1 Then
        hitInfo.Region = ListViewHitInfo.Regions.OutOfBounds
        Return hitInfo
      End If

      If pt.Y < 0 Then
        hitInfo.ItemIndex = -1
        hitInfo.Region = ListViewHitInfo.Regions.HeaderRow
      Else
        ' The row is the top visible index plus whole row heights. With ItemHeight 20 and Y = 45
        ' after removing the header, this gives TopIndex + 2, and the sub-item Y is 45 Mod 20 = 5.
        Dim itemIndex As Integer = TopIndex + pt.Y \ ItemHeight
        hitInfo.Region = ListViewHitInfo.Regions.Grid
        ' A point below the last item is still in the grid region but has item index -1 and no
        ' item objects.
        If itemIndex >= ItemCount Then
          hitInfo.ItemIndex = -1
        Else
          hitInfo.Item = New ListViewItem(Me, itemIndex)
          hitInfo.SubItem = New ListViewSubItem(Me, itemIndex, hitInfo.ColumnIndex)
          hitInfo.ItemIndex = itemIndex
        End If
      End If

      Return hitInfo
    End Function

    'return values: positive - row index, -1 - header row, -2 - out of bounds
    Public Function GetRowAtPoint(pt As Point) As Integer
      Return grid.GetRowAtPoint(pt)
    End Function

    Protected Function GetColumnAtPoint(pt As Point, Optional allowAfterEndColumn As Boolean = False) As Integer
      ' Negative X returns -1 straight away. Otherwise columns are walked with the same
      ' scroll-adjusted edges as in GetHitInformation.
      If pt.X < 0 Then Return -1

      Dim x As Integer = -grid.AutoScrollPosition.X
      For i As Integer = 0 To Columns.Length - 1
        If x + Columns(i).Width > pt.X Then
          Return i
        End If
        x += Columns(i).Width
      Next

      ' A point past the right edge of the last column maps to the last column only when
      ' allowAfterEndColumn is set; otherwise it returns -1.
      Return If(allowAfterEndColumn, Columns.Length - 1, -1)
    End Function

    Private Function GetColumnBounds(ByVal colIndex As Integer) As Rectangle
      ' The left edge is the scroll-adjusted sum of the widths before colIndex. The height stops
      ' one pixel short of the header, which leaves the header's bottom line out.
      Dim x As Integer = -grid.AutoScrollPosition.X
      For i As Integer = 0 To colIndex - 1
        x += Columns(i).Width
      Next
      Return New Rectangle(x, 0, Columns(colIndex).Width, EffectiveHeaderHeight - 1)
    End Function

    Public Overloads Sub BeginUpdate()
      ' Creating the list switches AddItems for string rows into buffering mode. Calling it again
      ' drops any rows buffered so far.
      cachedAddItems = New List(Of String())()
    End Sub

    Public Overloads Sub EndUpdate()
      If cachedAddItems IsNot Nothing Then
        ' The buffer is set to Nothing before AddItems runs, so the rows go straight to the grid
        ' instead of being buffered again. A single refit then covers the whole batch.
        Dim bufferedRows As String()() = cachedAddItems.ToArray()
        cachedAddItems = Nothing

        AddItems(bufferedRows)
      End If
      ' The grid is repainted even when nothing was buffered.
      grid.Invalidate()
    End Sub

    Public Overridable Overloads Sub Clear()
      ' Clearing empties the buffer but keeps buffering on if BeginUpdate is active.
      If cachedAddItems IsNot Nothing Then cachedAddItems.Clear()

      ' The grid is cleared and refit only when it holds items, so clearing an empty list does no
      ' layout work.
      If ItemCount > 0 Then
        grid.Clear(True)
        RefitControls()
      End If
    End Sub

    Public Sub Reset(Optional resetTopIndex As Boolean = True)
      ' Buffered rows are always dropped. The grid itself is cleared, and its scroll height
      ' zeroed, only when resetTopIndex is set and items exist.
      If cachedAddItems IsNot Nothing Then cachedAddItems.Clear()

      'prevent scroll reset on mbtree updates
      If resetTopIndex AndAlso ItemCount > 0 Then
        grid.Clear(True)
        grid.AutoScrollHeight = 0
      End If
    End Sub

    Public Overloads Sub AddItem(ByVal value As String)
      AddItems(New String() {value})
    End Sub

    Public Overloads Sub AddItem(ByVal value As String())
      AddItems(New String()() {value})
    End Sub

    Public Overloads Sub AddItem(ByVal value As ListViewItemData)
      AddItems(New ListViewItemData() {value})
    End Sub

    Public Overloads Sub AddItems(ByVal values As String())
      ' Each string becomes a one-cell row, so this overload fills only the first column.
      Dim rows As String()() = New String(values.Length - 1)() {}
      For i As Integer = 0 To values.Length - 1
        rows(i) = New String() {values(i)}
      Next

      ' While buffering, rows are only queued; the grid and the layout are left alone until
      ' EndUpdate.
      If cachedAddItems IsNot Nothing Then
        cachedAddItems.AddRange(rows)
        Return
      End If

      grid.AddItems(rows)
      RefitControls()
    End Sub

    Public Overloads Sub AddItems(ByVal values As String()())
      If cachedAddItems IsNot Nothing Then
        cachedAddItems.AddRange(values)
        Return
      End If

      grid.AddItems(values)
      RefitControls()
    End Sub

    Public Overloads Sub AddItems(ByVal items As ListViewItemData())
      ' Item-data and count overloads bypass the BeginUpdate buffer and always go to the grid and
      ' refit at once.
      grid.AddItems(items)
      RefitControls()
    End Sub

    Public Overloads Sub AddItems(ByVal count As Integer)
      grid.AddItems(count)
      RefitControls()
    End Sub

    Public Overloads Sub SetItems(ByVal values As String())
      grid.Clear(True)
      AddItems(values)
    End Sub

    Public Sub ResetItems()
      ' Sets the count to zero without RefitControls, so column widths and scroll size keep their
      ' previous values until the next refit.
      grid.ItemCount = 0
    End Sub

    Public Overloads Sub SetItems(ByVal count As Integer)
      ' The grid is given a row count directly, with no row data, and the layout is refit for that
      ' count.
      grid.ItemCount = count
      RefitControls()
    End Sub

    Public Overloads Sub Insert(ByVal index As Integer, ByVal item As ListViewItemData)
      grid.Insert(index, item)
      RefitControls()
    End Sub

    Public Overloads Sub RemoveAt(ByVal index As Integer)
      grid.RemoveAt(index)
      RefitControls()
    End Sub

    Public Sub EditItem(ByVal rowIndex As Integer, ByVal columnIndex As Integer)
      grid.EditItem(rowIndex, columnIndex)
    End Sub

    Public Sub ScrollDown(Optional ByVal incrementCount As Integer = 1)
      ' TopIndex is changed by the step given; any clamping to the valid range is left to the
      ' grid.
      grid.TopIndex += incrementCount
    End Sub

    Public Sub ScrollUp(Optional ByVal incrementCount As Integer = 1)
      grid.TopIndex -= incrementCount
    End Sub

    Public Sub InvokeMouseWheel(ByVal m As Message)
      ' 64-bit WParam and LParam are cut to their first four bytes, which are the low 32 bits on
      ' little-endian machines, to fit the integer SendMessage signature. The message goes
      ' straight to the grid's handle.
      Win32.SendMessage(grid.Handle, m.Msg, BitConverter.ToInt32(BitConverter.GetBytes(m.WParam.ToInt64()), 0), BitConverter.ToInt32(BitConverter.GetBytes(m.LParam.ToInt64()), 0))
    End Sub

    Private Sub ISelectablePanel_ActivatePanel() Implements ISelectablePanel.ActivatePanel
      'do nothing
    End Sub

    Private Function ISelectablePanel_GetPanels() As ISelectablePanel() Implements ISelectablePanel.GetPanels
      ' The grid is reported as the only selectable panel, so focus handling goes to the grid and
      ' not to this wrapper.
      Return New ISelectablePanel() {grid}
    End Function

    Public Sub EnsureVisible(ByVal index As Integer)
      grid.EnsureVisible(index)
    End Sub

    Public Sub EnsureVisible(ByVal index As Integer, ByVal buffer As Integer)
      grid.EnsureVisible(index, buffer)
    End Sub

    Public Sub FitHeight(ByVal roundUp As Boolean)
      ' The height is snapped to whole rows plus the header and any border. For example, height
      ' 105, header 20, ItemHeight 20 and no borders give 85 \ 20 = 4 rows, so 100. With roundUp,
      ' 19 is added first, giving 5 rows, so 120.
      Dim roundUpAdjustment As Integer = If(Not roundUp, 0, ItemHeight - 1)
      If Not ShowBorders Then
        Height = ((Height - EffectiveHeaderHeight + roundUpAdjustment) \ ItemHeight) * ItemHeight + EffectiveHeaderHeight
      Else
        Height = ((Height - EffectiveHeaderHeight - 2 + roundUpAdjustment) \ ItemHeight) * ItemHeight + EffectiveHeaderHeight + 2
      End If
    End Sub

    Public Sub FitHeight(ByVal rowCount As Integer)
      If Not ShowBorders Then
        ' The height is set to exactly rowCount rows plus the header, and 2 more pixels when
        ' borders are drawn.
        Height = EffectiveHeaderHeight + rowCount * ItemHeight
      Else
        Height = EffectiveHeaderHeight + rowCount * ItemHeight + 2
      End If
    End Sub

    Public Function FitHeight(ByVal preferedRowCount As Integer, ByVal boundingControl As Control) As Integer
      ' The row count is reduced one row at a time until the bottom edge sits at least 10 scaled
      ' pixels above the top of boundingControl. The count that fits is returned.
      Do
        FitHeight(preferedRowCount)
        If Bottom + Display.DpiScaledPx(10) <= boundingControl.Bounds.Top Then Exit Do
        preferedRowCount -= 1
      Loop
      Return preferedRowCount
    End Function

    Public Sub FitColumns()
      FitColumns(grid.ClientRectangle.Width)
    End Sub

    Private Sub FitColumns(targetWidth As Integer)
      Dim changed As Boolean = False
      ' The right grid margin is kept free. A target of zero or less returns early, without the
      ' completion hook and without setting autoFitDone.
      targetWidth -= Me.GridMargin.Right
      If targetWidth <= 0 Then Return

      Dim hasMinAndMaxWidth As Boolean = False
      Dim totalWidth As Integer = 0
      For i As Integer = 0 To Columns.Length - 1
        Dim column As ColumnHeader = Columns(i)
        ' A column with no width yet gets an equal share of the target, clamped to its minimum and
        ' maximum. For example, 600 px over 3 columns gives 200 each.
        If column.Width = 0 Then
          column.Width = targetWidth \ Columns.Length
          If column.Width < column.MinimumWidth Then
            column.Width = column.MinimumWidth
          ElseIf column.Width > column.MaximumWidth Then
            column.Width = column.MaximumWidth
          End If
        End If
        totalWidth += column.Width
        If column.MinimumWidth > 0 OrElse column.MaximumWidth <> Integer.MaxValue Then
          hasMinAndMaxWidth = True
        End If
      Next

      If totalWidth > 0 Then
        ' Rescaling happens when the sum misses the target, or always when AutoFit is off.
        If totalWidth <> targetWidth OrElse Not AutoFit Then
          'two passes to ensure less difference
          If hasMinAndMaxWidth Then
            ' The first pass handles constrained columns with one factor taken from the starting
            ' totals. Each width is clamped and kept within the target still left, and is removed
            ' from both totals, so the second pass shares out only what remains.
            Dim targetFactor As Double = CDbl(targetWidth) / totalWidth
            For i As Integer = 0 To Columns.Length - 1
              Dim column As ColumnHeader = Columns(i)

              ' UnconstrainedWidth keeps the fractional, unclamped width between fits, so repeated
              ' fits scale from it and do not drift through rounded or clamped values.
              Dim currentWidthUnfactored As Double = If(column.UnconstrainedWidth = 0, column.Width, column.UnconstrainedWidth)

              If column.MinimumWidth > 0 Then
                totalWidth -= column.Width
                column.UnconstrainedWidth = currentWidthUnfactored * targetFactor
                Dim newWidth As Integer = CInt((column.UnconstrainedWidth))
                If newWidth < column.MinimumWidth Then
                  newWidth = column.MinimumWidth
                ElseIf newWidth > column.MaximumWidth Then
                  newWidth = column.MaximumWidth
                End If
                If newWidth > targetWidth Then newWidth = targetWidth
                If column.Width <> newWidth Then column.Width = newWidth
                targetWidth -= newWidth
              ElseIf column.MaximumWidth <> Integer.MaxValue Then
                totalWidth -= column.Width
                column.UnconstrainedWidth = currentWidthUnfactored * targetFactor
                Dim newWidth As Integer = CInt(column.UnconstrainedWidth)
                If newWidth > column.MaximumWidth Then
                  newWidth = column.MaximumWidth
                End If
                If newWidth > targetWidth Then newWidth = targetWidth
                If column.Width <> newWidth Then column.Width = newWidth
                targetWidth -= newWidth
              End If
            Next
          End If

          For i As Integer = 0 To Columns.Length - 1
            Dim column As ColumnHeader = Columns(i)
            ' Unconstrained columns get a factor recomputed from what is left at each step. For
            ' widths 100 and 300 and a target of 600, the first gets 600/400 × 100 = 150. The
            ' second then has 0 total left and takes the remaining 450, so rounding never leaves a
            ' gap.
            If column.MinimumWidth = 0 AndAlso column.MaximumWidth = Integer.MaxValue Then
              Dim targetFactor As Double = CDbl(targetWidth) / totalWidth
              totalWidth -= column.Width
              If totalWidth = 0 Then
                column.UnconstrainedWidth = targetWidth
              Else
                column.UnconstrainedWidth = (If(column.UnconstrainedWidth = 0, column.Width, column.UnconstrainedWidth)) * targetFactor
              End If
              Dim newWidth As Integer = CInt((column.UnconstrainedWidth))
              If column.Width <> newWidth Then
                changed = True
                column.Width = newWidth
              End If
              targetWidth -= column.Width
            End If
          Next
        End If
      End If

      ' The width sum is refreshed even when no rescale ran, so the scroll size below reflects any
      ' widths set above.
      RecalcColumnsWidth()
      If grid.ScrollBarVisible(ScrollOrientation.HorizontalScroll) Then
        ' The scroll size is updated only while the horizontal bar is shown, and through the
        ' application's Invoke instead of directly.
        MusicBeeApplication.Invoke(New MethodInvoker(Sub()
                                                       grid.AutoScrollSize = New Size(calculatedColumnsWidth, ItemCount)
                                                     End Sub))
      End If

      ' The header strip and grid are repainted only when an unconstrained column's width changed;
      ' constrained-pass changes do not set this flag.
      If changed Then
        Invalidate(New Rectangle(0, 0, grid.Width, EffectiveHeaderHeight))
        grid.Invalidate()
      End If

      OnAutoFitCompleted()
      ' The hook runs before autoFitDone is set, so overrides see the flag still at its previous
      ' value.
      autoFitDone = True
    End Sub

    Protected Overridable Sub OnAutoFitCompleted()
      'do nothing
    End Sub
#End Region

#Region "Events"
    Protected Overridable Sub OnQueryEditAllowed(e As CancelListViewSubItemEventArgs)
      RaiseEvent QueryEditAllowed(Me, e)
    End Sub

    Protected Overridable Sub OnBeforeEdit(e As EditEventArgs)
      RaiseEvent BeforeEdit(Me, e)
    End Sub

    Protected Overridable Sub OnAfterEdit(e As EditEventArgs)
      RaiseEvent AfterEdit(Me, e)
    End Sub

#End Region

    Public Overloads Function CreateGraphics() As Graphics
      Return grid.CreateGraphics()
    End Function

    Public Sub InvalidateGrid()
      grid.Invalidate()
    End Sub

    Public Sub InvalidateGrid(ByVal rect As Rectangle)
      grid.Invalidate(rect)
    End Sub

    Public Sub InvalidateGridItem(index As Integer)
      ' Rows outside the visible page, with partially shown rows counted, are not repainted, which
      ' avoids computing bounds for off-screen items.
      If (index >= TopIndex AndAlso index < TopIndex + grid.ItemsPerPageRoundedUp) Then grid.Invalidate(grid.ItemBounds(index))
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
      ' The header is painted through the shared drawing buffer, clipped to the paint rectangle.
      ' It is drawn even with the header hidden when a bottom padding is set, and is one pixel
      ' taller with borders.
      Dim headerPainter As New Win32.BitmapGraphicHandler(AddressOf PaintColumnsHeaderBackground)
      If ShowHeader OrElse Header.BottomPadding > 0 Then
        Win32.drawingBuffer.Render(e.Graphics, headerPainter, New Rectangle(0, 0, Width, If(Not ShowBorders, ColumnsHeaderHeight, ColumnsHeaderHeight + 1)), e.ClipRectangle)
      End If
      If ShowBorders Then
        ' The outline uses Width - 1 and Height - 1 so the one-pixel border lands inside the
        ' control's bounds.
        Colors.Default.DrawRectangle(e.Graphics, ColorComponent.Border, New Rectangle(0, 0, Width - 1, Height - 1))
      End If
    End Sub

    ''' <summary>
    ''' Draw check box
    ''' </summary>
    Public Function DrawCheckBox(ByVal g As Graphics, ByVal bounds As Rectangle, ByVal rowIndex As Integer) As Integer
      ' The box size follows the icon size, so with an icon size of 16 the box is 13 px. It is
      ' centered vertically in the row bounds and moved down slightly on high DPI.
      Dim boxWidth As Integer = Display.IconSize - 3 - ((Display.IconSize - 16) \ 2)
      Dim x As Integer = bounds.X + Display.DpiScaledPx(4)
      Dim y As Integer = bounds.Top + ((bounds.Height + 1 - boxWidth) \ 2)
      If Display.IsHighDpi Then y += Display.DpiScaledPx(1) - 1
      CheckBoxColors.Default.DrawBorder(g, New Rectangle(x, y, boxWidth, boxWidth))
      If Not CheckBoxColors.Default.BackColor.IsEmpty Then
        CheckBoxColors.Default.FillRectangle(g, New Rectangle(x + 1, y + 1, boxWidth - 2, boxWidth - 2))
      End If

      ' The tick is drawn only for checked rows, 3 px inside the box corner.
      If Me.ItemChecked(rowIndex) Then
        g.DrawImage(ImageGallery.SmallCheckTick, New Point(x + 3, y + 3))
      End If

      ' Returns the X just right of the box plus a small gap, where the caller can start drawing
      ' the cell's text.
      Return x + boxWidth + Display.DpiScaledPx(2)
    End Function

    ''' <summary>
    ''' Paints the header of the column being dragged, for the drag image.
    ''' </summary>
    Private Sub PaintColumnsHeaderBuffer(g As Graphics)
      ' Draws only the dragged column's header at the origin onto its own background, so the
      ' result can serve as a drag image.
      Header.Colors.Default.FillRectangle(g, New Rectangle(0, 0, Columns(dragColumnIndex).Width, ColumnsHeaderHeight))
      DrawColumnHeader(g, dragColumnIndex, Point.Empty)
    End Sub

    Private Sub DrawColumnHeader(g As Graphics, index As Integer, pt As Point)
      Dim column As ColumnHeader = Me.Columns(index)
      Dim columnPadding As Padding = HeaderColumnPadding
      ' One pixel is taken from the header height to keep the header's bottom line clear of
      ' content.
      Dim columnHeaderHeight As Integer = ColumnsHeaderHeight - 1
      Dim sortDirection As SortOrder = GetColumnSortOrder(index)

      Dim txt As String = column.Text
      Dim textSize As Size
      ' Text is measured only when it is needed. Otherwise textSize stays 0x0.
      If column.TextAlign = HorizontalAlignment.Right OrElse sortDirection <> SortOrder.None Then
        textSize = TextRendering.MeasureText(txt, Font)
        textSize.Width += TextRendering.TextPadding \ 2 - 1
      End If

      Dim sortIconX As Integer
      ' Width left for text after the header padding, less room for a right-aligned sort icon.
      Dim availTextWidth As Integer = column.Width - columnPadding.Horizontal
      If SortIconAlignment = HorizontalAlignment.Right Then availTextWidth -= Display.IconSize + Display.DpiScaledPx(3)

      Select Case column.TextAlign
        Case HorizontalAlignment.Right
          ' Right-aligned text at least as wide as the column drops one trailing space and moves 1
          ' px left, so more of the visible text fits.
          If textSize.Width >= column.Width AndAlso txt.EndsWith(" ") Then
            pt.X -= 1
            txt = txt.Substring(0, txt.Length - 1)
          End If
          If AllowColumnSorting AndAlso sortDirection <> SortOrder.None Then
            ' Below 26 scaled pixels there is no room for both, so the sort indicator is dropped
            ' for this paint and text keeps the space. Otherwise 14 scaled pixels are reserved for
            ' the icon.
            If availTextWidth < Display.DpiScaledPx(26) Then
              'hide sort icon, show a part of text (transition of Right align and right border)
              sortDirection = SortOrder.None
            Else
              availTextWidth -= Display.DpiScaledPx(14)
              sortIconX = pt.X + availTextWidth - TextRendering.TextPadding
            End If
          End If
        Case HorizontalAlignment.Center
          ' Centered text places the icon just after the text's right edge, computed from the
          ' center of the available width.
          sortIconX = pt.X + (availTextWidth + textSize.Width - TextRendering.TextPadding) \ 2
        Case Else
          sortIconX = pt.X + textSize.Width
      End Select

      Dim iconY As Integer = pt.Y + columnPadding.Top + (columnHeaderHeight - columnPadding.Vertical) \ 2 - 2

      If availTextWidth > 0 Then
        ' The marker text "~~" draws a tick image instead of text. The tick is recolored to the
        ' header's text color once and cached in tickImage.
        If txt = "~~" Then
          If tickImage Is Nothing Then tickImage = ImagingHelper.RemapColors(ImageGallery.SmallCheckTick, Header.Colors.Default.ForeColor, False)
          g.DrawImage(tickImage, New Point(pt.X + Display.DpiScaledPx(4), pt.Y + columnPadding.Top + (columnHeaderHeight - Display.DpiScaledPx(9)) \ 2))
        ElseIf txt = "[~]" Then
          ' The marker text "[~]" draws a filled box inset within the header cell instead of text.
          Using brush As New SolidBrush(Header.Colors.Default(0.15))
            g.FillRectangle(brush, New Rectangle(pt.X + Display.DpiScaledPx(2), pt.Y + columnPadding.Top + Display.DpiScaledPx(3), column.Width - Display.DpiScaledPx(5), columnHeaderHeight - columnPadding.Vertical - Display.DpiScaledPx(5)))
          End Using
        Else
          Header.Colors.Default.DrawText(g, txt, Font,
                                 New Rectangle(pt.X + columnPadding.Left, pt.Y + columnPadding.Top, availTextWidth, columnHeaderHeight - columnPadding.Vertical), column.TextAlign, TextPaddingStyle.LeftAndRight, TextTrimStyle.EndEllipsis, 1.0)
        End If

        If AllowColumnSorting AndAlso sortDirection <> SortOrder.None Then
          ' The sort icon is drawn only when the measured text plus 14 scaled pixels is still
          ' narrower than the column.
          If textSize.Width + Display.DpiScaledPx(14) < column.Width Then
            'draw sort icon
            g.PixelOffsetMode = PixelOffsetMode.HighQuality
            g.SmoothingMode = SmoothingMode.AntiAlias
            If SortIconAlignment = HorizontalAlignment.Right Then sortIconX = pt.X + availTextWidth
            If sortDirection = SortOrder.Ascending Then
              ' The ascending triangle points up and is drawn only when showAscendingSortIcon is
              ' set; the descending triangle, pointing down, is always drawn.
              If showAscendingSortIcon Then
                Header.Colors.Default.FillPolygon(g, ColorComponent.Foreground, New PointF() {New PointF(sortIconX + 2 * Display.DpiScale, iconY + 5 * Display.DpiScale),
                                                                                               New PointF(sortIconX + 11 * Display.DpiScale, iconY + 5 * Display.DpiScale),
                                                                                               New PointF(sortIconX + (6.25F * Display.DpiScale), iconY + 0.5F)})
              End If
            Else
              Dim arrowTop As Integer = iconY + 1
              Header.Colors.Default.FillPolygon(g, ColorComponent.Foreground, New PointF() {New PointF(sortIconX + 3 * Display.DpiScale, arrowTop),
                                                                                            New PointF(sortIconX + 11 * Display.DpiScale, arrowTop),
                                                                                            New PointF(sortIconX + (7 * Display.DpiScale), arrowTop + 4 * Display.DpiScale)})
            End If
            g.PixelOffsetMode = PixelOffsetMode.None
            g.SmoothingMode = SmoothingMode.None

            'draw sort column position number
            If SortColumns IsNot Nothing AndAlso SortColumns.Length > 1 Then
              ' With more than one sort column, the column's 1-based position in the sort order is
              ' drawn in tiny text beside the icon.
              Dim sortPosition As Integer = GetColumnSortIndex(index) + 1
              Header.Colors.Default.DrawText(g, sortPosition.ToString(), Fonts.Tiny, New Point(sortIconX + Display.DpiScaledPx(12), iconY - Display.DpiScaledPx(3)), TextPaddingStyle.None)
            End If
          End If
        End If
      End If
    End Sub

    Private ReadOnly Property ColumnWidthChangeInProgress As Boolean
      Get
        ' A resize counts as in progress only while a column edge is chosen, the mouse is
        ' captured, and the left button is held.
        Return dragColumnIndex <> -1 AndAlso Capture AndAlso MouseButtons = Windows.Forms.MouseButtons.Left
      End Get
    End Property

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
      ' The latest position is stored on each move. The timer tick compares it with lastMousePos
      ' to find how far the edge moved.
      newMousePos = e.Location
      If Not Capture Then
        If AllowColumnResize Then
          Dim dragZone As Integer = Display.DpiScaledPx(3)
          Dim x As Integer = -grid.AutoScrollPosition.X
          ' Each column's right edge is tested, with a zone of 3 scaled pixels on either side,
          ' inside the header band only. The scan stops at the first edge right of the mouse.
          For i As Integer = 0 To Columns.Length - 1
            x += Columns(i).Width
            If e.X >= x - 1 - dragZone AndAlso e.X <= x - 1 + dragZone AndAlso e.Y < ColumnsHeaderHeight Then
              If Cursor <> Cursors.VSplit Then Cursor = Cursors.VSplit
              dragColumnIndex = i
              Return
            ElseIf e.X < x Then
              Exit For
            End If
          Next
        End If
        ' Leaving every edge zone resets the split cursor, but dragColumnIndex keeps the last
        ' value set.
        If Cursor = Cursors.VSplit Then Cursor = Cursors.[Default]
      ElseIf Cursor = Cursors.VSplit AndAlso mouseMoveTimer.Enabled = False Then
        ' While dragging, moves only start the timer, so resize work is done at most once per tick
        ' and not on every mouse message.
        mouseMoveTimer.Start()
      End If
      MyBase.OnMouseMove(e)
    End Sub

    Private Sub mouseMoveTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
      mouseMoveTimer.Stop()

      ' Resize column
      If dragColumnIndex <> -1 Then
        ' lastMousePos advances only once a change is applied. Moves that clamp to zero therefore
        ' build up until the width can change.
        Dim offset As Integer = newMousePos.X - lastMousePos.X
        Dim column As ColumnHeader = Columns(dragColumnIndex)
        ' A column with no minimum still keeps at least 3 scaled pixels. The offset is clamped so
        ' the new width stays within minimum and maximum.
        Dim minWidth As Integer = If(column.MinimumWidth = 0, Display.DpiScaledPx(3), column.MinimumWidth)
        If column.Width + offset < minWidth Then
          offset = minWidth - column.Width
        End If
        If column.Width + offset > column.MaximumWidth Then
          offset = column.MaximumWidth - column.Width
        End If
        If offset = 0 Then
          Return
        End If

        Dim newWidth As Integer = column.Width + offset
        Dim widthChangingArgs As New ColumnWidthChangingEventArgs(dragColumnIndex, newWidth)
        ' Listeners can cancel the change or replace the width, so the offset is recomputed from
        ' the width they return.
        OnColumnWidthChanging(widthChangingArgs)
        If widthChangingArgs.Cancel Then Return

        offset = widthChangingArgs.NewWidth - column.Width
        If Not AutoFit Then
          column.Width = widthChangingArgs.NewWidth
        Else
          ' With AutoFit, growing a column takes the space from the columns to its right, each
          ' shrunk no lower than its minimum. For example, with +30 and a 40 px neighbor, the
          ' neighbor drops to 10; a 20 px neighbor goes to 3 and passes 13 on.
          If offset > 0 Then
            Dim leftover As Integer = offset
            Dim i As Integer = dragColumnIndex + 1
            While leftover > 0 AndAlso i < Columns.Length
              column = Columns(i)
              minWidth = If(column.MinimumWidth = 0, Display.DpiScaledPx(3), column.MinimumWidth)
              Dim w As Integer = Columns(i).Width - leftover
              If w < minWidth Then
                leftover -= column.Width - minWidth
                column.Width = minWidth
              Else
                column.Width = w
                leftover = 0
              End If
              i += 1
            End While
            ' The dragged column grows only by the space actually taken from its right-hand
            ' neighbors.
            Columns(dragColumnIndex).Width += offset - leftover
          Else
            ' Shrinking removes width from the dragged column first and then from columns to its
            ' left, each down to its minimum, until the offset is used up or column 0 is passed.
            Dim leftover As Integer = offset
            Dim i As Integer = dragColumnIndex
            Dim w As Integer
            Do
              column = Columns(i)
              minWidth = If(column.MinimumWidth = 0, Display.DpiScaledPx(3), column.MinimumWidth)
              w = column.Width + leftover
              If w < minWidth Then
                leftover += column.Width - minWidth
                column.Width = minWidth
              Else
                column.Width = w
                leftover = 0
              End If
              i -= 1
            Loop Until leftover = 0 OrElse i = -1
            ' The amount actually freed, a negative number, is given to the columns on the right,
            ' each grown up to its maximum width.
            leftover = offset - leftover
            i = dragColumnIndex + 1
            While i < Columns.Length
              column = Columns(i)
              Dim maxWidth As Integer = column.MaximumWidth
              w = column.Width - leftover
              If w <= maxWidth Then
                column.Width = w
                Exit While
              Else
                If column.Width < maxWidth Then
                  leftover += maxWidth - column.Width
                  column.Width = maxWidth
                End If
              End If
              i += 1
              If i = Columns.Length Then Exit While
              w = Columns(i).Width - (offset - leftover)
            End While
          End If
        End If

        For cIndex As Integer = 0 To Columns.Length - 1
          ' The new widths become the unconstrained baseline, so the next FitColumns scales from
          ' the layout the user just set.
          Columns(cIndex).UnconstrainedWidth = Columns(cIndex).Width
        Next
        If AutoFit Then
          FitColumns()
          Invalidate(True)
        Else
          RecalcColumnsWidth()

          ' Painting is suspended while the scroll size changes and then resumed with a repaint,
          ' so the resize shows as one update.
          Win32.SuspendPaint(Me)
          Try
            grid.AutoScrollSize = New Size(calculatedColumnsWidth, ItemCount)
          Finally
            Win32.ResumePaint(Me, True)
          End Try
        End If

        lastMousePos = newMousePos
        OnColumnWidthChanged(New System.Windows.Forms.ColumnWidthChangedEventArgs(dragColumnIndex))
      End If
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
      If Cursor = Cursors.VSplit Then Cursor = Cursors.[Default]
      MyBase.OnMouseLeave(e)
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
      ' A drag begins only with the left button over a column edge. Capture keeps the mouse
      ' messages coming when the pointer leaves the control.
      If e.Button = Windows.Forms.MouseButtons.Left AndAlso Cursor = Cursors.VSplit Then
        Capture = True
        lastMousePos = e.Location
      End If
      MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
      If Cursor = Cursors.VSplit Then
        Capture = False
        Cursor = Cursors.[Default]
        ' Ending the drag clears the column index that the resize timer and
        ' ColumnWidthChangeInProgress check.
        dragColumnIndex = -1
      End If
      MyBase.OnMouseUp(e)
    End Sub

    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
      If e.Button = Windows.Forms.MouseButtons.Left Then
        Dim columnIndex As Integer = GetColumnAtPoint(e.Location, False)
        If Not (Cursor = Cursors.VSplit) Then
          'initialize/modify sort descriptor
          If AllowColumnSorting AndAlso e.Button = Windows.Forms.MouseButtons.Left AndAlso columnIndex <> -1 Then
            ' Only a plain click or Ctrl+click changes sorting. The old sort list is copied first
            ' so it can be put back if a listener cancels.
            If Control.ModifierKeys = Keys.None OrElse Control.ModifierKeys = Keys.Control Then
              Dim previousSortColumns As ColumnSortOrder() = Nothing
              If SortColumns IsNot Nothing Then
                previousSortColumns = New ColumnSortOrder(SortColumns.Length - 1) {}
                Array.Copy(SortColumns, previousSortColumns, SortColumns.Length)
              End If
              If Control.ModifierKeys = Keys.None Then
                ' A plain click on the only sort column flips its direction; any other plain click
                ' replaces the list with that column ascending.
                If SortColumns IsNot Nothing AndAlso SortColumns.Length = 1 AndAlso SortColumns(0).ColumnIndex = columnIndex Then
                  SortColumns(0).SortOrder = If(SortColumns(0).SortOrder = SortOrder.Descending, SortOrder.Ascending, SortOrder.Descending)
                Else
                  SortColumns = New ColumnSortOrder() {New ColumnSortOrder(columnIndex, SortOrder.Ascending)}
                End If
              Else
                Dim changed As Boolean = False
                If SortColumns IsNot Nothing Then
                  ' Ctrl+click flips a column that is already in the sort list, or appends it as
                  ' ascending, which builds a multi-column sort.
                  For i As Integer = 0 To SortColumns.Length - 1
                    If SortColumns(i).ColumnIndex = columnIndex Then
                      changed = True
                      If SortColumns(i).SortOrder = SortOrder.Descending Then
                        SortColumns(i).SortOrder = SortOrder.Ascending
                      Else
                        SortColumns(i).SortOrder = SortOrder.Descending
                      End If
                      Exit For
                    End If
                  Next
                End If
                If Not changed Then
                  Array.Resize(SortColumns, If(SortColumns Is Nothing, 0, SortColumns.Length) + 1)
                  SortColumns(SortColumns.Length - 1) = New ColumnSortOrder(columnIndex, SortOrder.Ascending)
                End If
              End If

              Dim sortChangingArgs As New SortOrderChangingEventArgs(columnIndex)
              OnSortOrderChanging(sortChangingArgs)

              If sortChangingArgs.Cancel Then
                SortColumns = previousSortColumns
              Else
                ' When the grid reports that it re-sorted, the whole control is repainted;
                ' otherwise only the header is, to show the new indicator.
                If grid.Sort(SortColumns) Then
                  Invalidate(True)
                Else
                  Invalidate(New Rectangle(0, 0, Width, HeaderHeight))
                End If

                OnSortOrderChanged(EventArgs.Empty)
              End If
            End If
          End If
        End If
      End If

      MyBase.OnMouseClick(e)
    End Sub

  End Class
End Namespace
