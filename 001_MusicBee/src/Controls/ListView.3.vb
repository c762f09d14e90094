' Lets the list auto-size a column to its widest visible text, reorder columns by dragging a
' header image, repaint the header strip and forward the inner grid's events as the list's own. It
' also defines the ColumnHeader model and the start of the nested grid panel, which stores row
' text, tags, check states and selection. A column drag runs OnDragStarting, then dragCursor_Move
' on each move, which sets dropBeforeColumnIndex and raises ColumnsReordering. It ends in
' dragCursor_DragEnded, which rebuilds Columns, remaps SortColumns and raises ColumnsReordered.
' The grid keeps text in a jagged array, with parallel tag and check arrays created only when
' first needed.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.ComponentModel
Imports System.Drawing.Drawing2D

Namespace Controls
    Partial Friend Class ListView
        Inherits Win32Control
        Implements ISelectablePanel

#Region "Methods"
        Protected Overrides Sub OnMouseDoubleClick(ByVal e As MouseEventArgs)
            ' Runs only while the split cursor shows, dragColumnIndex names a column and AutoFit
            ' is off; in every other case the double-click just goes to the base handler.
            If Not AutoFit AndAlso Cursor = Cursors.VSplit AndAlso dragColumnIndex <> -1 Then
                Me.Cursor = Cursors.Default

                ' Only the rows on screen are measured, not every item. Example: TopIndex 40 and
                ' ItemsPerPage 25 give rows 40 to 64; with ItemCount 50 the end is clamped to 49.
                Dim lastRowIndex As Integer = TopIndex + ItemsPerPage - 1
                If lastRowIndex >= Me.ItemCount Then
                    lastRowIndex = Me.ItemCount - 1
                End If

                ' If no rows are visible the loop does not run, and the column shrinks to the
                ' padding alone.
                Dim maxTextWidth As Integer = 0

                Using g As Graphics = CreateGraphics
                    For i As Integer = TopIndex To lastRowIndex
                        Dim textWidth As Integer = GetColumnTextWidth(g, i, dragColumnIndex)
                        If textWidth > maxTextWidth Then
                            maxTextWidth = textWidth
                        End If
                    Next
                End Using
                ' The 6 px padding is DPI-scaled. RecalcColumnsWidth must run before the next
                ' line, because it refreshes calculatedColumnsWidth, which sets the grid's
                ' horizontal scroll extent.
                Columns(dragColumnIndex).Width = maxTextWidth + Display.DpiScaledPx(6)
                Me.RecalcColumnsWidth()
                ' The scroll size is mixed: width in pixels, height in rows, so vertical scrolling
                ' moves by item rather than by pixel.
                grid.AutoScrollSize = New Size(calculatedColumnsWidth, Me.ItemCount)
                Invalidate(True)
                ' The event is raised only after the new width is applied and the view
                ' invalidated, so handlers see the final width.
                OnColumnWidthChanged(New ColumnWidthChangedEventArgs(dragColumnIndex))
            End If
            MyBase.OnMouseDoubleClick(e)
        End Sub

        ''' <summary>
        ''' Measures the cell text with the default font, left and right padding and clipping, with
        ''' no size limit. Overridable so derived lists can measure their cells in another way.
        ''' </summary>
        Protected Overridable Function GetColumnTextWidth(ByVal g As Graphics, ByVal rowIndex As Integer, ByVal colIndex As Integer) As Integer
            Return TextRendering.MeasureText(g, grid(rowIndex)(colIndex).Text, Fonts.Default, Size.Empty, TextPaddingStyle.LeftAndRight, TextTrimStyle.Clip).Width
        End Function

        Protected Overrides Sub OnDragStarting(ByVal e As MouseEventArgs)
            ' Cleared first, so a drag that never moves over a column leaves no drop target and
            ' dragCursor_DragEnded does nothing.
            dropBeforeColumnIndex = -1

            ' The split cursor means the mouse is on a column edge, so no reorder starts there;
            ' the double-click sizing above uses that state instead.
            If Not (Cursor = Cursors.VSplit) AndAlso AllowColumnReorder Then
                dragColumnIndex = GetColumnAtPoint(e.Location, False)
                If dragColumnIndex <> -1 AndAlso IsColumnDragAllowed(dragColumnIndex) Then
                    Dim columnBounds As Rectangle = GetColumnBounds(dragColumnIndex)
                    columnBounds.Width -= 1
                    ' The dragged header is rendered into columnImageBuffer at the column's size,
                    ' and that bitmap is the image the drag cursor carries.
                    columnImageBuffer.SetDisplayArea(columnBounds.Size)
                    columnImageBuffer.SetImage(Sub(colHeaderBuffer As Graphics) PaintColumnsHeaderBuffer(colHeaderBuffer))
                    ' From here the drag cursor calls dragCursor_Move on each move and
                    ' dragCursor_DragEnded once when the drag stops.
                    DragCursor.StartDrag(Me, columnBounds.Location, 0.5, Orientation.Horizontal, columnImageBuffer.GdiBitmap, AddressOf dragCursor_Move, AddressOf dragCursor_DragEnded)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Columns before dragColumnStartIndex are fixed: they cannot be dragged, and
        ''' dragCursor_Move never sets a drop target before them.
        ''' </summary>
        Protected Overridable Function IsColumnDragAllowed(ByVal columnIndex As Integer) As Boolean
            Return columnIndex >= dragColumnStartIndex
        End Function

        ''' <summary>
        ''' Hit-tests at the horizontal centre of the dragged image. Returns True only when
        ''' ColumnsReordering was not cancelled and the image moved by delta keeps at least
        ''' lockMargin inside the control.
        ''' </summary>
        Private Function dragCursor_Move(ByVal cursorBounds As Rectangle, ByVal delta As Integer) As Boolean
            Dim cursorPoint As New Point(cursorBounds.X + cursorBounds.Width \ 2, 0)
            Dim hoverColumnIndex As Integer = GetColumnAtPoint(cursorPoint, True)
            ' Over a fixed column the point is tried again shifted by delta. A point left of the
            ' control with no column found is treated as column 0.
            If hoverColumnIndex < dragColumnStartIndex Then
                cursorPoint.X += delta
                hoverColumnIndex = GetColumnAtPoint(cursorPoint, True)
                If hoverColumnIndex < 0 AndAlso cursorPoint.X < 0 Then hoverColumnIndex = 0
            End If
            ' Still over a fixed column: the target snaps to the first movable slot and False is
            ' returned without raising ColumnsReordering.
            If hoverColumnIndex < dragColumnStartIndex Then
                dropBeforeColumnIndex = dragColumnStartIndex
                Return False
            End If
            Dim columnBounds As Rectangle = GetColumnBounds(hoverColumnIndex)
            ' Left half of the hovered column drops before it, right half after it. Example:
            ' column 3 spans x 200 to 300; a centre at 240 gives 3, and at 260 gives 4.
            If cursorPoint.X < columnBounds.X + columnBounds.Width \ 2 Then
                dropBeforeColumnIndex = hoverColumnIndex
            Else
                dropBeforeColumnIndex = hoverColumnIndex + 1
            End If
            ' Handlers can veto this position through args.Cancel; the veto only affects the
            ' return value, while dropBeforeColumnIndex keeps the new target.
            Dim args As New ColumnsReorderingEventArgs(dragColumnIndex, dropBeforeColumnIndex)
            OnColumnsReordering(args)
            Dim lockMargin As Integer = Display.DpiScaledPx(6)
            ' Example: Width 500 and a margin of 6 accept a move only when Right + delta is at
            ' least 6 and X + delta is below 494.
            Return Not args.Cancel AndAlso cursorBounds.Right + delta >= lockMargin AndAlso cursorBounds.X + delta < Width - lockMargin
        End Function

        Private Sub dragCursor_DragEnded(ByVal completed As Boolean)
            ' Acts only when the drag finished normally and a target was recorded.
            If completed AndAlso dropBeforeColumnIndex <> -1 Then
                Dim hoverColumn As ColumnHeader = Columns(dragColumnIndex)
                Dim reorderedColumns As New List(Of ColumnHeader)(Me.Columns)
                Dim reordered As Boolean = False
                ' A target equal to dragColumnIndex or dragColumnIndex + 1 leaves the order as it
                ' is, so reordered stays False and no event is raised.
                If dropBeforeColumnIndex < dragColumnIndex Then
                    reordered = True
                    reorderedColumns.RemoveAt(dragColumnIndex)
                    reorderedColumns.Insert(dropBeforeColumnIndex, hoverColumn)
                ElseIf dropBeforeColumnIndex > dragColumnIndex + 1 Then
                    reordered = True
                    reorderedColumns.RemoveAt(dragColumnIndex)
                    ' After RemoveAt, later positions shift left by one. Example: dragging 1
                    ' before 4 inserts at 3, giving order 0, 2, 3, 1, 4.
                    reorderedColumns.Insert(dropBeforeColumnIndex - 1, hoverColumn)
                End If
                If reordered Then
                    Me.Columns = reorderedColumns.ToArray
                    ' The final index of the moved column. Example: drag 1 before 4 gives 3, and
                    ' drag 4 before 1 gives 1.
                    Dim newColumnIndex As Integer = If(dropBeforeColumnIndex > dragColumnIndex, dropBeforeColumnIndex - 1, dropBeforeColumnIndex)
                    ' Sort entries follow their columns. The moved column takes newColumnIndex;
                    ' the others shift down past the removal, then up past the insertion. Example:
                    ' drag 1 to 3 turns sort column 3 into 2 and leaves column 4 at 4.
                    For i As Integer = 0 To SortColumns.Length - 1
                        If SortColumns(i).ColumnIndex = dragColumnIndex Then
                            SortColumns(i).ColumnIndex = newColumnIndex
                        Else
                            If SortColumns(i).ColumnIndex > dragColumnIndex Then
                                SortColumns(i).ColumnIndex -= 1
                            End If
                            If SortColumns(i).ColumnIndex >= newColumnIndex Then
                                SortColumns(i).ColumnIndex += 1
                            End If
                        End If
                    Next
                    ' The event carries the original index and the drop-before index, not
                    ' newColumnIndex.
                    OnColumnsReordered(New ColumnsReorderedEventArgs(dragColumnIndex, dropBeforeColumnIndex))
                    Invalidate(True)
                End If
            End If
            ' Reset on every end, whether completed, cancelled or unchanged, so the next drag
            ' starts clean.
            dropBeforeColumnIndex = -1
        End Sub

        ''' <summary>
        ''' The On* hooks below only raise their event, so an override that does not call MyBase
        ''' suppresses that event.
        ''' </summary>
        Protected Overridable Sub OnColumnsReordering(ByVal e As ColumnsReorderingEventArgs)
            RaiseEvent ColumnsReordering(Me, e)
        End Sub

        Protected Overridable Sub OnColumnsReordered(ByVal e As ColumnsReorderedEventArgs)
            RaiseEvent ColumnsReordered(Me, e)
        End Sub

        Protected Overridable Sub OnColumnWidthChanging(ByVal e As ColumnWidthChangingEventArgs)
            RaiseEvent ColumnWidthChanging(Me, e)
        End Sub

        Protected Overridable Sub OnColumnWidthChanged(ByVal e As ColumnWidthChangedEventArgs)
            RaiseEvent ColumnWidthChanged(Me, e)
        End Sub

        Protected Overridable Sub OnSortOrderChanging(ByVal e As SortOrderChangingEventArgs)
            RaiseEvent ColumnSortOrderChanging(Me, e)
        End Sub

        Protected Overridable Sub OnSortOrderChanged(ByVal e As EventArgs)
            RaiseEvent ColumnSortOrderChanged(Me, e)
        End Sub

        Private Sub OnGridScroll(ByVal e As ScrollEventArgs)
            ' A horizontal scroll moves the column headers, so the header strip is repainted too;
            ' a vertical scroll leaves it alone.
            If e.ScrollOrientation = ScrollOrientation.HorizontalScroll AndAlso ShowHeader Then
                Me.Invalidate(New Rectangle(0, 0, Me.Width, EffectiveHeaderHeight))
            End If
            RaiseEvent Scroll(Me, e)
        End Sub

        ''' <summary>
        ''' The grid handlers below re-raise the inner grid's events with the list itself as sender,
        ''' so subscribers never see the grid.
        ''' </summary>
        Protected Overridable Sub OnGridSelectedIndexChanged(ByVal e As SelectedIndexChangedEventArgs)
            RaiseEvent SelectedIndexChanged(Me, e)
        End Sub

        Private Sub OnGridEnter(ByVal e As EventArgs)
            RaiseEvent Enter(Me, e)
        End Sub

        Private Sub OnGridLeave(ByVal e As EventArgs)
            RaiseEvent Leave(Me, e)
        End Sub

        Private Sub OnGridClick(ByVal e As EventArgs)
            RaiseEvent Click(Me, e)
        End Sub

        Private Sub OnGridDoubleClick(ByVal e As EventArgs)
            RaiseEvent DoubleClick(Me, e)
        End Sub

        Private Sub OnGridKeyDown(ByVal e As KeyEventArgs)
            RaiseEvent KeyDown(Me, e)
        End Sub

        Private Sub OnGridKeyPress(ByVal e As KeyPressEventArgs)
            RaiseEvent KeyPress(Me, e)
        End Sub

        Private Sub OnGridKeyUp(ByVal e As KeyEventArgs)
            RaiseEvent KeyUp(Me, e)
        End Sub

        Protected Overridable Sub OnGridMouseEnter(ByVal e As EventArgs)
            RaiseEvent MouseEnter(Me, e)
        End Sub

        Protected Overridable Sub OnGridMouseMove(ByVal e As MouseEventArgs)
            RaiseEvent MouseMove(Me, e)
        End Sub

        Protected Overridable Sub OnGridMouseLeave(ByVal e As EventArgs)
            RaiseEvent MouseLeave(Me, e)
        End Sub

        Protected Overridable Sub OnGridMouseDown(ByVal e As MouseEventArgs)
            RaiseEvent MouseDown(Me, e)
        End Sub

        Protected Overridable Sub OnGridMouseUp(ByVal e As MouseEventArgs)
            RaiseEvent MouseUp(Me, e)
        End Sub

        Protected Overridable Sub OnGridMouseClick(ByVal e As MouseEventArgs)
            RaiseEvent MouseClick(Me, e)
        End Sub

        Protected Overridable Sub OnGridMouseDoubleClick(ByVal e As MouseEventArgs)
            RaiseEvent MouseDoubleClick(Me, e)
        End Sub

        Private Sub OnGridItemCheck(ByVal e As ItemCheckEventArgs)
            RaiseEvent ItemCheck(Me, e)
        End Sub

        Private Sub OnGridItemChecked(ByVal e As ItemEventArgs)
            RaiseEvent ItemCheckedChanged(Me, e)
        End Sub

        Protected Overridable Sub OnGridDragStarting(ByVal e As DragStartingEventArgs)
            RaiseEvent DragStarting(Me, e)
        End Sub

        Protected Overridable Sub OnGridDragEnter(ByVal e As DragEventArgs)
            RaiseEvent DragEnter(Me, e)
        End Sub

        Protected Overridable Sub OnGridDragOver(ByVal e As DragEventArgs)
            RaiseEvent DragOver(Me, e)
        End Sub

        Protected Overridable Sub OnGridQueryDragOver(ByVal e As ListViewQueryDragOverEventArgs)
            RaiseEvent QueryDragOver(Me, e)
        End Sub

        Protected Overridable Sub OnGridDragLeave(ByVal e As EventArgs)
            RaiseEvent DragLeave(Me, e)
        End Sub

        Protected Overridable Sub OnGridDragDrop(ByVal e As DragEventArgs)
            RaiseEvent DragDrop(Me, e)
        End Sub

        Protected Overridable Sub OnGridDrawItem(ByVal e As ListViewDrawItemEventArgs)
            RaiseEvent DrawItem(Me, e)
        End Sub

        ''' <summary>
        ''' Raises BeforeRowSelect, through which subscribers decide whether the row may be
        ''' selected.
        ''' </summary>
        Protected Sub OnGridIsRowSelectable(ByVal e As ListViewBeforeRowSelectEventArgs)
            RaiseEvent BeforeRowSelect(Me, e)
        End Sub

        ''' <summary>
        ''' Returns the entry's position in SortColumns, or -1 when the column is not sorted or no
        ''' sort list exists.
        ''' </summary>
        Private Function GetColumnSortIndex(ByVal columnIndex As Integer) As Integer
            If Not SortColumns Is Nothing Then
                For i As Integer = 0 To SortColumns.Length - 1
                    If SortColumns(i).ColumnIndex = columnIndex Then
                        Return i
                    End If
                Next
            End If
            Return -1
        End Function

        ''' <summary>
        ''' Gives None for columns that are not in the sort list.
        ''' </summary>
        Protected Overridable Function GetColumnSortOrder(ByVal columnIndex As Integer) As SortOrder
            If Not SortColumns Is Nothing Then
                For i As Integer = 0 To SortColumns.Length - 1
                    If SortColumns(i).ColumnIndex = columnIndex Then
                        Return SortColumns(i).SortOrder
                    End If
                Next
            End If
            Return Windows.Forms.SortOrder.None
        End Function

        Protected Overrides Sub WndProc(ByRef m As Message)
            ' WM_MOUSEACTIVATE
            If m.Msg <> &H21 OrElse Not hotTracking Then
                MyBase.WndProc(m)
                Return
            End If
            ' MA_NOACTIVATE
            m.Result = New IntPtr(3)
        End Sub

        Private Sub UpdateGridAutoScrollSize()
            ' Same extent as set after a double-click resize: pixel width by row count.
            grid.AutoScrollSize = New Size(calculatedColumnsWidth, ItemCount)
        End Sub

        ''' <summary>
        ''' Without a header only a strip of Header.BottomPadding height is painted. With one, it
        ''' paints the fill, a border line, a line in the row background colour, the scroll-bar
        ''' segment, and then each visible column with its separator.
        ''' </summary>
        Private Sub PaintColumnsHeaderBackground(ByVal g As Graphics)
            If Not ShowHeader Then
                grid.Colors.Default.FillRectangle(g, New Rectangle(0, 0, Width, Header.BottomPadding))
                Dim scrollBarBounds As New Rectangle(Width - MusicBee.Settings.GuiSettings.VerticalScrollBarWidth, 0, MusicBee.Settings.GuiSettings.VerticalScrollBarWidth, Header.BottomPadding)
                ' Skipped at zero width, since a LinearGradientBrush cannot be built over an empty
                ' rectangle.
                If scrollBarBounds.Width > 0 Then
                    Using scrollBarBrush As New LinearGradientBrush(scrollBarBounds, grid.ScrollBarColors.Background.BackColor, grid.ScrollBarColors.Background.BackColor2, LinearGradientMode.Horizontal)
                        scrollBarBrush.WrapMode = WrapMode.TileFlipX
                        g.FillRectangle(scrollBarBrush, scrollBarBounds)
                    End Using
                End If
            Else
                Dim lineY As Integer
                ' Without borders the fill covers the full width and the line sits at the last
                ' header pixel. With borders the fill is inset by 1 px and the line moves down one
                ' pixel.
                If Not ShowBorders Then
                    Header.Colors.Default.FillRectangle(g, New Rectangle(0, 0, Width, ColumnsHeaderHeight))
                    lineY = ColumnsHeaderHeight - 1
                Else
                    Header.Colors.Default.FillRectangle(g, New Rectangle(1, 1, Width - 2, ColumnsHeaderHeight))
                    lineY = ColumnsHeaderHeight
                End If
                ' The border line goes one pixel above lineY and the row-coloured line on lineY
                ' itself.
                If Not Header.ShowBorders Then
                    Colors.Default.DrawLine(g, ColorComponent.Border, 0, lineY - 1, Width, lineY - 1)
                Else
                    Header.Colors.Default.DrawLine(g, ColorComponent.Border, 0, lineY - 1, Width, lineY - 1)
                End If
                Using linePen As New Pen(RowColors.Default.BackColor)
                    g.DrawLine(linePen, 0, lineY, Width - 1, lineY)
                End Using
                ' The one-pixel line under the scroll bar gets the scroll bar's gradient so the
                ' bar's column looks unbroken.
                Dim scrollBarLineBounds As New Rectangle(Width - MusicBee.Settings.GuiSettings.VerticalScrollBarWidth, lineY, MusicBee.Settings.GuiSettings.VerticalScrollBarWidth, 1)
                If scrollBarLineBounds.Width > 0 Then
                    Using scrollBarBrush As New LinearGradientBrush(scrollBarLineBounds, grid.ScrollBarColors.Background.BackColor, grid.ScrollBarColors.Background.BackColor2, LinearGradientMode.Horizontal)
                        scrollBarBrush.WrapMode = WrapMode.TileFlipX
                        g.FillRectangle(scrollBarBrush, scrollBarLineBounds)
                    End Using
                End If
                Using separatorPen As New Pen(Color.Transparent)
                    ' Columns start at the grid's horizontal scroll offset, the same x that
                    ' ItemBounds uses, so headers line up with their cells.
                    Dim columnLocation As New Point(-grid.AutoScrollPosition.X, 0)
                    For columnIndex As Integer = 0 To Columns.Length - 1
                        ' Columns entirely outside 0 to Width are skipped, but their widths still
                        ' advance the running x.
                        If columnLocation.X + Columns(columnIndex).Width >= 0 AndAlso columnLocation.X < Width Then
                            DrawColumnHeader(g, columnIndex, columnLocation)
                        End If
                        columnLocation.X += Columns(columnIndex).Width
                        If columnLocation.X >= 0 AndAlso columnLocation.X < Width Then
                            ' Separators are drawn only if the columns are resizable, there are
                            ' more than two, or two with a visible first. In AutoFit the last
                            ' column gets none, and with checkboxes a zero-width first column
                            ' hides them all.
                            If AllowColumnResize OrElse Columns.Length > 2 OrElse (Columns.Length > 1 AndAlso Columns(0).Width > 0) Then
                                If Not AutoFit OrElse columnIndex < Columns.Length - 1 Then
                                    If Not CheckBoxes OrElse Columns(0).Width <> 0 Then
                                        If Not Header.ShowBorders Then
                                            separatorPen.Color = Color.FromArgb(200, RowColors.Default.BorderColor)
                                            g.DrawLine(separatorPen, columnLocation.X, 1, columnLocation.X, lineY - 3)
                                        Else
                                            ' Uses the header border colour unless it equals
                                            ' BackColor2, then a shade indexed by 0.1 on light
                                            ' backgrounds or 0.2 on dark ones. The darker line at
                                            ' x - 1 and a back-colour line at x form a two-tone
                                            ' groove.
                                            separatorPen.Color = Color.FromArgb(200, If(Header.Colors.Default.BorderColor <> Header.Colors.Default.BackColor2, Header.Colors.Default.BorderColor, Header.Colors.Default(If(Not Header.Colors.Default.IsDark(ColorComponent.Background), 0.1, 0.2))))
                                            g.DrawLine(separatorPen, columnLocation.X - 1, 1, columnLocation.X - 1, lineY - 3)
                                            separatorPen.Color = Color.FromArgb(200, Header.Colors.Default.BackColor)
                                            g.DrawLine(separatorPen, columnLocation.X, 1, columnLocation.X, lineY - 3)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End Using
            End If
        End Sub
#End Region

        ''' <summary>
        ''' Widths are in pixels. Reset keeps MinimumWidth and MaximumWidth in step with the field's
        ''' scaling.
        ''' </summary>
        Public Class ColumnHeader
            Public Text As String
            Public TextAlign As HorizontalAlignment = HorizontalAlignment.Left
            Public Field As MusicBee.Media.TagCode
            Public Tag As Object
            Public Width As Integer
            Public MinimumWidth As Integer = 0
            Public MaximumWidth As Integer = Integer.MaxValue
            Public UnconstrainedWidth As Double = 0

            ''' <summary>
            ''' The parameterless form starts 60 px wide with no text.
            ''' </summary>
            Public Sub New()
                Width = 60
            End Sub

            Public Sub New(ByVal text As String, ByVal width As Integer)
                Me.Text = text
                Me.Width = width
            End Sub

            ''' <summary>
            ''' Title and alignment come from the field's code. The Highlight column shows "[~]",
            ''' and right-aligned titles get a trailing space so they do not touch the edge.
            ''' </summary>
            Public Sub New(ByVal field As MusicBee.Media.Field)
                Me.Field = field.Code
                Me.TextAlign = MusicBee.Media.Fields.GetAlignment(field.Code)
                If field.Code = MusicBee.Media.TagCode.Highlight Then
                    Me.Text = "[~]"
                Else
                    Me.Text = MusicBee.Media.Fields.GetDisplayTitle(field.Code)
                    If Me.TextAlign = HorizontalAlignment.Right Then
                        Me.Text &= " "
                    End If
                End If
                Reset(field)
            End Sub

            ''' <summary>
            ''' StatusAlert and Rating take their limits unscaled. Artwork gets a 55 px DPI-scaled
            ''' minimum, and other fields are font-scaled. Integer.MaxValue is kept as it is, so the
            ''' no-limit marker is never scaled.
            ''' </summary>
            Public Sub Reset(ByVal field As MusicBee.Media.Field)
                Me.Width = field.Width
                Select Case field.Code
                    Case MusicBee.Media.TagCode.StatusAlert, MusicBee.Media.TagCode.Rating
                        Me.MinimumWidth = field.MinimumWidth
                        Me.MaximumWidth = field.MaximumWidth
                    Case Else
                        If field.Code = MusicBee.Media.TagCode.Artwork Then
                            Me.MinimumWidth = Display.GetDpiScaledWidth(55)
                        Else
                            Me.MinimumWidth = Display.GetFontScaledWidth(field.MinimumWidth)
                        End If
                        If field.MaximumWidth = Integer.MaxValue Then
                            Me.MaximumWidth = Integer.MaxValue
                        Else
                            Me.MaximumWidth = Display.GetFontScaledWidth(field.MaximumWidth)
                        End If
                End Select
            End Sub
        End Class

        Partial Protected Class ListViewGrid
            Inherits Panel
            Implements ISelectablePanel

#Region "Properties"

#Region "Declares"
            Public RowHighlightTopMargin As Integer = 0

            ''' <summary>
            ''' Kept apart from itemData because AddItems(Integer) raises it without storing any row
            ''' text.
            ''' </summary>
            Public ItemCount As Integer = 0

            ''' <summary>
            ''' One string array per row, indexed by column.
            ''' </summary>
            Private itemData()() As String = Nothing
            Public SelectionMode As System.Windows.Forms.SelectionMode = System.Windows.Forms.SelectionMode.One
            Public ReadOnly SelectedIndices As ListView.SelectedIndexCollection
            Public AllItemsSelected As Boolean
            Public AnchorSelectedIndex As Integer = -1
            Public LastSelectedIndex As Integer = -1
            Public TextTrimStyle As MusicBee.TextTrimStyle = MusicBee.TextTrimStyle.EndEllipsis

            Protected ReadOnly parentListView As ListView

            ''' <summary>
            ''' One byte per row, nonzero meaning checked; created only when a check state is first
            ''' set or items arrive with checkboxes on.
            ''' </summary>
            Private itemsChecked() As Byte = Nothing

            Private isFocusedBeforeClick As Boolean = False
            Protected lastMouseDownIndex As Integer = -1
            Protected lastMouseOverIndex As Integer = -1
            Protected lastClickedRowIndex As Integer = -1
            Protected lastClickedColIndex As Integer = -1
            Private clickAndSelectAllowed As Boolean = True
            Private dragEntryTime As Long
            Private dragDisableInitialScroll As Boolean = False
            Private dragAndSelectStarted As Boolean = False
            Private dragAndSelectAnchorIndex As Integer = -1
            Private lastMouseDownItemSelected As Boolean
            ''' <summary>
            ''' Its interval is the system double-click time, set in the constructor.
            ''' </summary>
            Private ReadOnly mouseClickDelayTimer As New Timer
            Private userInputRowIndex As Integer = -1
            Private userInputColIndex As Integer = -1
            Private userTextBoxControl As TextBox = Nothing
            Private userComboBoxControl As ComboBox = Nothing
            Private userInputControl As Win32Control = Nothing
            ''' <summary>
            ''' Integer.MinValue marks that no row is underlined.
            ''' </summary>
            Protected lastUnderlinedRow As Integer = Integer.MinValue
            Protected forceScrollInvalidate As Boolean = False
            Private itemDragScrollStartTicks As Long = Long.MinValue
            Protected ReadOnly drawingLock As New Object
#End Region

            Public Sub New(ByVal parent As ListView)
                MyBase.New(ControlClassId.Control)
                SetStyle(ControlStyles.ContainerControl, False)
                ' Rows are the default font height plus 4 DPI-scaled px, and this height is also
                ' the vertical scroll step.
                Me.verticalScrollItemHeight = Display.DefaultFontHeight + Display.DpiScaledPx(4)
                Me.HoverTimeout = CType(500, Duration)
                Me.parentListView = parent
                SelectedIndices = New ListView.SelectedIndexCollection(parent)
                mouseClickDelayTimer.Interval = SystemInformation.DoubleClickTime
                AddHandler mouseClickDelayTimer.Tick, AddressOf mouseClickTimer_Tick
            End Sub

            ''' <summary>
            ''' Disposes the timer and any created editors whatever the disposing flag is.
            ''' </summary>
            Protected Overrides Sub Dispose(ByVal disposing As Boolean)
                mouseClickDelayTimer.Dispose()
                If Not userTextBoxControl Is Nothing Then userTextBoxControl.Dispose()
                If Not userComboBoxControl Is Nothing Then userComboBoxControl.Dispose()
                MyBase.Dispose(disposing)
            End Sub

            Public ReadOnly Property IsTransparentBackground As Boolean
                Get
                    ' Any background image makes the grid count as transparent.
                    Return Not backgroundImage Is Nothing
                End Get
            End Property

            ''' <summary>
            ''' Row height and vertical scroll step are one value, so setting it changes both.
            ''' </summary>
            <Browsable(False)> <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> Public Property ItemHeight As Integer
                Get
                    Return verticalScrollItemHeight
                End Get
                Set(ByVal value As Integer)
                    SetVerticalScrollIncrement(value)
                End Set
            End Property

            Default Public ReadOnly Property Items(ByVal index As Integer) As ListViewItem
                Get
                    ' Each access builds a new wrapper holding only the parent list and the row
                    ' index.
                    Return New ListViewItem(parentListView, index)
                End Get
            End Property

            Public ReadOnly Property ItemsPerPageRoundedUp As Integer
                Get
                    ' Counts a partly shown last row. Example: Height 101 and ItemHeight 20 give
                    ' 6, while Truncated gives 5; at Height 100 both give 5.
                    Return (Height - 1) \ ItemHeight + 1
                End Get
            End Property

            Protected ReadOnly Property ItemsPerPageTruncated As Integer
                Get
                    Return Height \ ItemHeight
                End Get
            End Property

            Public ReadOnly Property Values(ByVal itemIndex As Integer) As String()
                Get
                    Return itemData(itemIndex)
                End Get
            End Property

            Public Overridable ReadOnly Property SubItemText(ByVal itemIndex As Integer, ByVal colIndex As Integer) As String
                Get
                    Return itemData(itemIndex)(colIndex)
                End Get
            End Property

            Public Sub SetSubItemText(ByVal itemIndex As Integer, ByVal colIndex As Integer, ByVal value As String)
                itemData(itemIndex)(colIndex) = value
            End Sub

            Public Property TopIndex As Integer
                Get
                    Return VerticalScrollPosition
                End Get
                Set(ByVal value As Integer)
                    ' Clamped so the last page stays full. Example: 30 items at 5 per page cap
                    ' TopIndex at 25. Three items give -2, which the next line raises to 0.
                    If value > ItemCount - ItemsPerPageTruncated Then
                        value = ItemCount - ItemsPerPageTruncated
                    End If
                    If value < 0 Then value = 0
                    ' The scroll position is written only when it really changes.
                    If value <> VerticalScrollPosition Then
                        AutoScrollPosition = New Point(AutoScrollPosition.X, value)
                    End If
                End Set
            End Property

            Public ReadOnly Property ItemBounds(ByVal index As Integer) As Rectangle
                Get
                    ' Spans all columns and starts at the horizontal scroll offset. The y is
                    ' relative to TopIndex, so rows above it get negative y.
                    Return New Rectangle(-AutoScrollPosition.X, (index - TopIndex) * ItemHeight, parentListView.calculatedColumnsWidth, ItemHeight)
                End Get
            End Property

            Protected Overridable ReadOnly Property PictureLocation(ByVal pictureTopRowIndex As Integer) As Point
                Get
                    Return ItemBounds(pictureTopRowIndex).Location
                End Get
            End Property

            Private ReadOnly Property ItemDisplayWidth As Integer
                Get
                    Dim clientBounds As Rectangle = ClientRectangle
                    ' In AutoFit rows fill the client width; otherwise they stop at the columns'
                    ' total width or the client edge, whichever comes first.
                    Return If(parentListView.AutoFit, clientBounds.Width, Math.Min(parentListView.calculatedColumnsWidth, clientBounds.Width))
                End Get
            End Property

            Private ReadOnly Property ItemDisplayBounds(ByVal index As Integer) As Rectangle
                Get
                    Return New Rectangle(0, (index - TopIndex) * ItemHeight, ItemDisplayWidth, ItemHeight)
                End Get
            End Property

            Public ReadOnly Property SubItemBounds(ByVal itemIndex As Integer, ByVal columnIndex As Integer) As Rectangle
                Get
                    ' Adds the widths of all earlier columns. Example: widths 60, 100 and 80 put
                    ' column 2 at the scroll offset plus 160.
                    Dim result As New Point(-AutoScrollPosition.X, (itemIndex - TopIndex) * ItemHeight)
                    Dim cols() As ColumnHeader = parentListView.Columns
                    For i As Integer = 0 To columnIndex - 1
                        result.X += cols(i).Width
                    Next
                    Return New Rectangle(result.X, result.Y, cols(columnIndex).Width, ItemHeight)
                End Get
            End Property

            Public Overridable Property ItemChecked(ByVal index As Integer) As Boolean
                Get
                    ' With no check array every row reads as unchecked; the setter creates one
                    ' sized to the current ItemCount.
                    If itemsChecked Is Nothing Then
                        Return False
                    Else
                        Return itemsChecked(index) <> 0
                    End If
                End Get
                Set(ByVal value As Boolean)
                    If itemsChecked Is Nothing Then
                        itemsChecked = New Byte(ItemCount - 1) {}
                    End If
                    itemsChecked(index) = CByte(If(value, 1, 0))
                End Set
            End Property

            Public Overridable Property Tag(ByVal index As Integer) As Object
                Get
                    ' Same lazy scheme as the check states: Nothing until the first set, then an
                    ' array sized to ItemCount.
                    If tags Is Nothing Then
                        Return Nothing
                    Else
                        Return tags(index)
                    End If
                End Get
                Set(ByVal value As Object)
                    If tags Is Nothing Then
                        tags = New Object(ItemCount - 1) {}
                    End If
                    tags(index) = value
                End Set
            End Property

            Public Property SelectedIndex As Integer
                Get
                    ' With several rows selected, this gives the first entry in SelectedIndices.
                    Return SelectedIndices.First
                End Get
                Set(ByVal value As Integer)
                    SetSelectedIndex(value, False, True)
                End Set
            End Property

            Private Sub ISelectablePanel_ActivatePanel() Implements ISelectablePanel.ActivatePanel
                Focus()
                ' With nothing selected, selects the first row IsRowSelectable accepts; if none
                ' qualifies, the selection stays empty.
                If SelectedIndex = -1 Then
                    For i As Integer = 0 To ItemCount - 1
                        If IsRowSelectable(i) Then
                            SelectedIndex = i
                            Exit For
                        End If
                    Next
                End If
            End Sub

            Private Function ISelectablePanel_GetPanels() As ISelectablePanel() Implements ISelectablePanel.GetPanels

            End Function

            ''' <summary>
            ''' Any open editor is closed first, while the row data it edits still exists. tags and
            ''' itemsChecked are released, so rows added later start with no tag and unchecked.
            ''' </summary>
            Public Overridable Sub Clear(Optional ByVal resetTopIndex As Boolean = True)
                If Not userInputControl Is Nothing AndAlso Controls.Contains(userInputControl) Then
                    EndEdit(False)
                End If
                itemData = Nothing
                tags = Nothing
                itemsChecked = Nothing
                ClearSelectedIndices()
                ItemCount = 0
                ' With False the scroll position is kept, so a refill can stay at the same place.
                If resetTopIndex Then
                    TopIndex = 0
                End If
                ' Mouse and drag tracking hold row indexes, and these are cleared so they cannot
                ' point into the next set of rows.
                dragAndSelectStarted = False
                dragAndSelectAnchorIndex = -1
                lastMouseOverIndex = -1
                lastMouseDownIndex = -1
                lastMouseDownItemSelected = False
                lastClickedRowIndex = -1
                lastClickedColIndex = -1
            End Sub

            Public Sub AddItems(ByVal values()() As String)
                ' The first call keeps the caller's array itself as row storage. Later calls grow
                ' it and copy the new rows onto the end.
                If itemData Is Nothing Then
                    itemData = values
                Else
                    Array.Resize(itemData, itemData.Length + values.Length)
                    Array.Copy(values, 0, itemData, itemData.Length - values.Length, values.Length)
                End If
                ItemCount = itemData.Length
                ' Existing tag and check arrays grow with it, and new rows get Nothing and
                ' unchecked; arrays not yet created stay Nothing.
                If Not tags Is Nothing Then
                    Array.Resize(tags, ItemCount)
                End If
                If Not itemsChecked Is Nothing Then
                    Array.Resize(itemsChecked, ItemCount)
                End If
            End Sub

            Public Sub AddItems(ByVal items() As ListViewItemData)
                ' Appends after ItemCount, not after itemData's length. Array.Resize also creates
                ' itemData and tags when they are Nothing.
                Dim startIndex As Integer = ItemCount
                ItemCount += items.Length
                Array.Resize(itemData, ItemCount)
                Array.Resize(tags, ItemCount)
                ' Check states are stored only while CheckBoxes is on; otherwise items' Checked
                ' values are ignored.
                If parentListView.CheckBoxes Then
                    Array.Resize(itemsChecked, ItemCount)
                End If
                For i As Integer = 0 To items.Length - 1
                    itemData(startIndex + i) = items(i).Values
                    If parentListView.CheckBoxes Then
                        itemsChecked(startIndex + i) = CByte(If(items(i).Checked, 1, 0))
                    End If
                    tags(startIndex + i) = items(i).Tag
                Next
            End Sub

            Public Sub AddItems(ByVal count As Integer)
                ' Only the count grows: no text, tags or check states are stored for these rows.
                ItemCount += count
            End Sub
#End Region

        End Class

    End Class
End Namespace
