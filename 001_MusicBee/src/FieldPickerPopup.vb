' A floating popup for choosing which tag fields are used. Show keeps one shared instance and
' passes it the data through SetData. It holds three TagListBox lists: ticked fields, common
' fields and other fields. Clicks, drops and removals in the lists come back to the popup, which
' calls the caller's delegates and passes the field array they return to absb. With no removal or
' drop delegate, it uses a narrow single-list layout and closes after the first activation. While
' shown, it acts as an application message filter: it closes on outside clicks and Escape, drags
' by the title band and routes wheel messages; Dispose undoes all of this.
Partial Friend NotInheritable Class FieldPickerPopup
    Inherits OverlayForm
    Implements IMessageFilter

    ''' <summary>
    ''' Set True in OnShown and False in Dispose, so it covers the span from first show to disposal
    ''' rather than following the Visible property.
    ''' </summary>
    Public Shared IsOpen As Boolean = False ' Indicates whether the window is visible

    Private caption As String ' Window caption
    ''' <summary>
    ''' Set first thing in Dispose. The list callbacks check it so they do not rebuild lists on a
    ''' popup that a delegate has just closed.
    ''' </summary>
    Private isClosing As Boolean = False
    ''' <summary>
    ''' Replaced on every SetData call along with the other caller data.
    ''' </summary>
    Private selectedColumns As List(Of ColumnDefinition)
    Private currentFields() As MusicBee.Media.TagCode ' Current fields
    ''' <summary>
    ''' True when Show got neither a removal nor a drop delegate. It selects the narrow layout,
    ''' hides the divider, shifts the header bands and makes activation close the popup.
    ''' </summary>
    Private ReadOnly isSingleList As Boolean ' GroupBy form
    ''' <summary>
    ''' Called with the field and a target index. The returned field array is passed to absb to
    ''' rebuild the lists.
    ''' </summary>
    Private fieldsChanged As TagMapper
    ''' <summary>
    ''' Called with the removed field. Its returned array refreshes the lists the same way as
    ''' fieldsChanged.
    ''' </summary>
    Private fieldRemoved As ColumnDeselectHandler
    ''' <summary>
    ''' Called only from the ticked list's drop handler, for reordering. It is skipped when Nothing.
    ''' </summary>
    Private fieldMoved As TagMapper2
    ''' <summary>
    ''' Assigned only when a new instance is created, so a later Show that reuses the open popup
    ''' keeps the first caller's close action.
    ''' </summary>
    Private closeAction As MethodInvoker ' Action on window close
    Private ReadOnly tickedList, commonList, otherList As TagListBox

    ''' <summary>
    ''' Chooses between closeImage and closeHotImage when painting. It is toggled by the mouse move
    ''' and leave handlers.
    ''' </summary>
    Private closeHot As Boolean = False
    ''' <summary>
    ''' Screen point of the previous drag step. It is replaced on each captured mouse move, so each
    ''' move shifts the window by the delta since the last message.
    ''' </summary>
    Private dragOrigin As Point
    ''' <summary>
    ''' Computed once in the shared constructor from skin colours. TagListBox reads them too when
    ''' drawing its title row.
    ''' </summary>
    Private Shared ReadOnly headerBackColor, headerTextColor As Color
    Private Shared ReadOnly listColors As ColorSchemeSet
    Private Shared ReadOnly closeImage, closeHotImage As Bitmap
    ''' <summary>
    ''' At most one popup exists through this field. Show reuses it while set, and Dispose clears it
    ''' so the next Show builds a fresh one.
    ''' </summary>
    Private Shared instance As FieldPickerPopup = Nothing 'Pointer to window
    ''' <summary>
    ''' Row pitch used for sizing the form and the lists. For example, a LineHeight of 16 gives 21
    ''' pixels.
    ''' </summary>
    Private Shared ReadOnly rowHeight As Integer = DisplayScale.LineHeight + 5

    ''' <summary>
    ''' When the xzs accent colour is empty, the header bands use xzx with a contrasting gray for
    ''' text; otherwise they use the xzs back and accent colours. Both close-button bitmaps come
    ''' from one ColorScheme: the plain one with the full back colour and the hot one with BackColor
    ''' replaced by BlendWithBack(0.15).
    ''' </summary>
    Shared Sub New()
        If BarImageRenderer.SkinColors.xts.xzs.AccentColor.IsEmpty Then
            headerBackColor = BarImageRenderer.SkinColors.xts.xzx
            headerTextColor = ColorScheme.GetContrastGray(headerBackColor)
        Else
            headerBackColor = BarImageRenderer.SkinColors.xts.xzs.BackColor
            headerTextColor = BarImageRenderer.SkinColors.xts.xzs.AccentColor
        End If
        listColors.Normal.BackColor = BarImageRenderer.SkinColors.xts.xzt
        listColors.Normal.AccentColor = BarImageRenderer.SkinColors.xts.yab
        listColors.Normal.BorderColor = BarImageRenderer.SkinColors.xts.xzr
        listColors.Selected.AccentColor = BarImageRenderer.SkinColors.xts.xzv
        listColors.Selected.BackColor = BarImageRenderer.SkinColors.xts.xzu
        ' Selected text falls back to the normal accent yab when xzv is empty, so it does not
        ' inherit an empty colour.
        listColors.Selected.AccentColor = If(Not BarImageRenderer.SkinColors.xts.xzv.IsEmpty, BarImageRenderer.SkinColors.xts.xzv, BarImageRenderer.SkinColors.xts.yab)
        listColors.Selected.BorderColor = BarImageRenderer.SkinColors.xts.xzm
        Dim closeColors As New ColorScheme
        closeColors.BorderColor = BarImageRenderer.SkinColors.xrd.yai.BlendWithBack(0.5)
        closeColors.AccentColor = BarImageRenderer.SkinColors.xrd.yai.AccentColor
        closeColors.BackColor = BarImageRenderer.SkinColors.xrd.yai.BackColor
        closeImage = ArtworkIcons.CreateButtonBitmap(closeColors, False)
        closeColors.BackColor = BarImageRenderer.SkinColors.xrd.yai.BlendWithBack(0.15)
        closeHotImage = ArtworkIcons.CreateButtonBitmap(closeColors, True)
    End Sub

    ' Show the Add/Remove window
    Public Overloads Shared Sub Show(ByVal ownerForm As Form, ByVal position As Point, ByVal title As String, ByVal columns As List(Of ColumnDefinition), ByVal ticked() As MusicBee.Media.TagCode, ByVal available() As MusicBee.Media.TagCode, ByVal onActivated As TagMapper, ByVal onRemoved As ColumnDeselectHandler, ByVal onDropped As TagMapper2, ByVal onClose As MethodInvoker)

        ' The layout flag and the extra height are fixed when the popup is created. A later Show
        ' with more fields or different delegates does not resize it or change its layout.
        If instance Is Nothing Then
            ' 32 fields fit in the base height, and each one beyond that adds a row. For example,
            ' 40 available fields with rowHeight 21 give (40 - 32) * 21 = 168 extra pixels; 30
            ' fields give 0.
            Dim form As New FieldPickerPopup(position, onRemoved Is Nothing AndAlso onDropped Is Nothing, If(available.Length <= 32, 0, (available.Length - 32) * rowHeight))
            form.closeAction = onClose
            instance = form
        End If
        ' Runs on every call, so a repeat Show replaces the title, fields and delegates of the
        ' open popup.
        instance.SetData(title, columns, ticked, available, onActivated, onRemoved, onDropped)
        ' A popup that is already visible is only refreshed, not shown again.
        If instance.Visible = False Then instance.ShowOwned(ownerForm)
    End Sub

    ''' <summary>
    ''' Stores the caller's data and hands the available fields to absb. The stored delegates are
    ''' then used by the list callbacks until the next SetData.
    ''' </summary>
    Private Sub SetData(ByVal title As String, ByVal columns As List(Of ColumnDefinition), ByVal ticked() As MusicBee.Media.TagCode, ByVal available() As MusicBee.Media.TagCode, ByVal onActivated As TagMapper, ByVal onRemoved As ColumnDeselectHandler, ByVal onDropped As TagMapper2)
        caption = title
        selectedColumns = columns
        currentFields = ticked
        fieldsChanged = onActivated
        fieldRemoved = onRemoved
        fieldMoved = onDropped
        absb(available)
    End Sub

    ''' <summary>
    ''' Sizes the form, keeps it inside the working area of the screen that contains position, then
    ''' creates the three lists and wires their callbacks.
    ''' </summary>
    Private Sub New(ByVal position As Point, ByVal singleList As Boolean, ByVal extraHeight As Integer)
        Dim formSize As Size
        If singleList = False Then
            ' Two-column layout. With rowHeight 21 the height is 9 + 34 * 21 = 723 pixels plus
            ' extraHeight.
            formSize = New Size(DisplayScale.ScaleHorizontal(400), 9 + 34 * rowHeight + extraHeight)
        Else
            ' Single-list layout ignores extraHeight. With rowHeight 21 the height is 32 + 33 * 21
            ' = 725 pixels.
            formSize = New Size(DisplayScale.ScaleHorizontal(200), 32 + 33 * rowHeight)
        End If

        ' Position correctly (puts topleft corner of screen if too big, in case of low-res)
        Dim workArea As Rectangle = Screen.GetWorkingArea(position)

        ' Right
        If (position.X + formSize.Width > workArea.Right - 10) Then
            ' Moves the form left so its right edge sits 10 pixels inside the working area.
            position.X = workArea.Right - formSize.Width - 10
        End If

        ' Bottom
        Dim bottomGap As Integer = (position.Y + formSize.Height) - workArea.Bottom
        If (bottomGap > 0) Then
            position.Y = position.Y - bottomGap

            ' Top (top priority)
            If (position.Y < workArea.Top) Then
                ' The top edge wins over the bottom edge, so a form taller than the screen starts
                ' at the top and may still overflow below.
                position.Y = workArea.Top
            End If

            ' Recalc
            bottomGap = (position.Y + formSize.Height) - workArea.Bottom
        End If

        ' Snip size if still necessary
        If (bottomGap > 0) Then
            ' Trims whole rows, rounding up. With rowHeight 21, a gap of 30 gives (29 \ 21) + 1 =
            ' 2 rows, so 42 pixels are removed; a gap of 21 removes exactly 1 row.
            formSize.Height = formSize.Height - (((bottomGap - 1) \ rowHeight) + 1) * rowHeight
        End If

        Bounds = New Rectangle(position, formSize)
        isSingleList = singleList

        ' Only the ticked list is built with withHeader True. Its first row is drawn as a title
        ' and its other rows get tick boxes, hence the smaller text start of 6.
        tickedList = New TagListBox("TickedItems", singleList, True, 6) With {.qoy = ScrollBars.Vertical} ' Left list
        commonList = New TagListBox("CommonItems", singleList, False, DisplayScale.BaseUnit + 2) ' Top right
        otherList = New TagListBox("OtherItems", singleList, False, DisplayScale.BaseUnit + 2) With {.qoy = ScrollBars.Vertical} ' Other Fields list

        ' Add all to panel
        Controls.AddRange(New Control() {tickedList, commonList, otherList})

        tickedList.__n962ba7218e8e2407d06706c1(True, rowHeight)
        commonList.__n962ba7218e8e2407d06706c1(True, rowHeight)
        otherList.__n962ba7218e8e2407d06706c1(True, rowHeight)
        commonList.AddActivatedHandler(AddressOf OnFieldActivated)
        commonList.AddRemovedHandler(AddressOf OnFieldRemoved)
        commonList.qqr(AddressOf OnListKeyDown)
        otherList.AddActivatedHandler(AddressOf OnFieldActivated)
        otherList.AddRemovedHandler(AddressOf OnFieldRemoved)
        otherList.qqr(AddressOf OnListKeyDown)
        tickedList.AddActivatedHandler(AddressOf OnFieldActivated)
        tickedList.AddRemovedHandler(AddressOf OnFieldRemoved)
        ' Only the ticked list reports drops, which reorder the chosen fields. The rebuild that
        ' follows matches OnFieldActivated, including the isClosing check and keeping the list's
        ' aoha value.
        tickedList.AddDroppedHandler(Sub(list As TagListBox, field As MusicBee.Media.TagCode, index As Integer)
                                         If fieldMoved IsNot Nothing Then
                                             Dim fields() As MusicBee.Media.TagCode = fieldMoved.Invoke(field, index)
                                             ' The delegate may have closed the popup, and
                                             ' rebuilding disposed lists must be avoided.
                                             If isClosing = False Then
                                                 ' The list's aoha value is saved before absb and
                                                 ' restored after it, so the rebuild does not change
                                                 ' it.
                                                 Dim topIndex As Integer = list.aoha
                                                 absb(fields)
                                                 list.aoha = topIndex

                                                 Invalidate(True)
                                             End If
                                         End If
                                     End Sub)
        tickedList.qqr(AddressOf OnListKeyDown)
    End Sub

    ''' <summary>
    ''' isClosing is set before anything else so callbacks still unwinding skip their rebuild.
    ''' instance is cleared so the next Show creates a new popup. closeAction runs before base
    ''' disposal, while the controls still exist.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        isClosing = True

        IsOpen = False : instance = Nothing
        Application.RemoveMessageFilter(Me)

        If closeAction IsNot Nothing Then closeAction.Invoke()
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' A BaseUnit square 7 pixels from the right edge, vertically centred in the title band. For
    ''' example, Width 400, BaseUnit 16 and LineHeight 16 give x = 377 and y = 3 + (16 + 9 - 16) \ 2
    ''' = 7.
    ''' </summary>
    Private Function CloseButtonBounds() As Rectangle
        Return New Rectangle(Width - DisplayScale.BaseUnit - 7, 3 + (DisplayScale.LineHeight + 9 - DisplayScale.BaseUnit) \ 2, DisplayScale.BaseUnit, DisplayScale.BaseUnit)
    End Function

    ''' <summary>
    ''' The message filter is installed only once the window is shown, and Dispose removes it again.
    ''' </summary>
    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        IsOpen = True : Application.AddMessageFilter(Me)
    End Sub

    ''' <summary>
    ''' The drawing is wrapped in a callback and handed to PaintHelper.yna with the full client
    ''' rectangle and the clip. Layers are drawn in order: background, border, title band and text,
    ''' close button, divider, header bands, header text.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim paint As New FileServices.PaintCallback(Sub(g As Graphics)

                                                        With listColors
                                                            .Normal.FillBackground(g, New Rectangle(0, 0, Width, Height))
                                                        End With

                                                        ' Outer border
                                                        Using pen As New Pen(BarImageRenderer.SkinColors.xts.xzr)
                                                            g.DrawRectangle(pen, 0, 0, Width - 1, Height - 1)
                                                        End Using

                                                        ' Title
                                                        Using brush As New SolidBrush(BarImageRenderer.SkinColors.xrd.yai.BackColor)
                                                            ' The title band is LineHeight + 11 pixels tall,
                                                            ' inside the 1-pixel border. The drag zone in
                                                            ' PreFilterMessage stops just above its bottom edge.
                                                            g.FillRectangle(brush, New Rectangle(1, 1, Width - 2, DisplayScale.LineHeight + 11))
                                                        End Using
                                                        TextRenderer.DrawText(g, caption, Fonts.BaseFont, New Rectangle(10, 7, Width - 20, DisplayScale.LineHeight), BarImageRenderer.SkinColors.xrd.yai.AccentColor, BarImageRenderer.SkinColors.xrd.yai.BackColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.NoPrefix Or TextFormatFlags.VerticalCenter)

                                                        ' Close button
                                                        g.DrawImage(If(closeHot = False, closeImage, closeHotImage), CloseButtonBounds().Location)

                                                        ' Divider
                                                        If isSingleList = False Then
                                                            Using pen As New Pen(BarImageRenderer.SkinColors.xts.yaa)
                                                                ' The divider runs down the middle from just below
                                                                ' the title band to 4 pixels above the bottom edge.
                                                                g.DrawLine(pen, Width \ 2, DisplayScale.LineHeight + 10 + 3, Width \ 2, Height - 3 - 1)
                                                            End Using
                                                        End If

                                                        ' The band positions and widths come from the lists'
                                                        ' own aolg, aold and aole values, so the bands
                                                        ' follow the lists as they change.
                                                        Using brush As New SolidBrush(headerBackColor)
                                                            ' Common Fields title
                                                            g.FillRectangle(brush, New Rectangle(4, DisplayScale.LineHeight + 10 + 4, commonList.aolg + 3, DisplayScale.LineHeight + 6))

                                                            ' Other fields
                                                            g.FillRectangle(brush, New Rectangle(4, commonList.aold + If(isSingleList = True, 6, 13), otherList.aolg + 3, DisplayScale.LineHeight + 6))

                                                            ' Left fields
                                                            g.FillRectangle(brush, New Rectangle(tickedList.aole - 2, If(isSingleList = True, tickedList.aold + 8, DisplayScale.LineHeight + 10 + 4), tickedList.aolg + 3, DisplayScale.LineHeight + 6))
                                                        End Using

                                                        ' "Common Fields" title
                                                        TextRenderer.DrawText(g, Localiser.GetText("FMS.msg.ComFields", "Common Fields"), Fonts.BaseFont, New Point(5, If(isSingleList = True, tickedList.aold + 11, DisplayScale.LineHeight + 10 + 7)), headerTextColor, headerBackColor)
                                                        ' The text offsets 9 and 16 are the band offsets 6
                                                        ' and 13 plus 3, which places the text inside its
                                                        ' band in both layouts.
                                                        TextRenderer.DrawText(g, Localiser.GetText("FMS.msg.OthFields", "Other Fields"), Fonts.BaseFont, New Point(5, commonList.aold + If(isSingleList = True, 9, 16)), headerTextColor, headerBackColor)
                                                    End Sub)

        FileServices.PaintHelper.yna(e.Graphics, paint, New Rectangle(0, 0, Width, Height), e.ClipRectangle)
    End Sub

    ''' <summary>
    ''' The index is passed through unchanged: -1 for margin clicks, 0 from single-choice lists, or
    ''' a drop target. In the single-list layout the popup closes and the returned array is ignored.
    ''' </summary>
    Private Sub OnFieldActivated(ByVal list As TagListBox, ByVal field As MusicBee.Media.TagCode, ByVal index As Integer)

        Dim fields() As MusicBee.Media.TagCode = fieldsChanged.Invoke(field, index)
        If isSingleList = True Then
            Dispose() : Return
        End If
        If isClosing = False Then
            Dim topIndex As Integer = list.aoha
            absb(fields)
            list.aoha = topIndex

            Invalidate(True)
        End If
    End Sub

    ''' <summary>
    ''' Like OnFieldActivated, but it never closes the popup. The returned array rebuilds the lists
    ''' unless a close is under way.
    ''' </summary>
    Private Sub OnFieldRemoved(ByVal list As TagListBox, ByVal field As MusicBee.Media.TagCode)

        Dim fields() As MusicBee.Media.TagCode = fieldRemoved.Invoke(field)
        If isClosing = False Then
            Dim topIndex As Integer = list.aoha
            absb(fields)
            list.aoha = topIndex

            Invalidate(True)
        End If
    End Sub

    ''' <summary>
    ''' Covers Escape reaching a list through its own key event. PreFilterMessage also closes on
    ''' Escape key-down messages.
    ''' </summary>
    Private Sub OnListKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.KeyCode = Keys.Escape Then Dispose()
    End Sub

    ''' <summary>
    ''' The close button area is repainted only when the hot state changes. Leaving the button
    ''' reuses OnMouseLeave to clear that state.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        If CloseButtonBounds().Contains(e.Location) Then
            If closeHot = False Then
                closeHot = True
                Invalidate(CloseButtonBounds())
            End If
        Else
            OnMouseLeave(e)
        End If
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        If closeHot = True Then
            closeHot = False
            Invalidate(CloseButtonBounds())
        End If
    End Sub

    ''' <summary>
    ''' Sees mouse and key messages for the whole application. Returning True swallows the message,
    ''' and returning False lets it through.
    ''' </summary>
    Private Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
        If m.Msg = 513 Then 'WM_LBUTTONDOWN
            Dim pt As Point = DragDropHelper.PointFromLParam(m.LParam)
            ' When FileServices.yfu returns False for the popup handle and the clicked window, the
            ' popup closes and the click is swallowed.
            If Not FileServices.yfu(Handle, m.HWnd) Then
                Dispose() : Return True
            End If
            ' Presses on the popup's own surface are always swallowed. The close button closes the
            ' popup, and the title band starts a captured drag. Presses on the lists get here with
            ' other handles and pass through.
            If m.HWnd = Handle Then
                If CloseButtonBounds().Contains(pt) Then
                    Dispose()
                ElseIf pt.Y < DisplayScale.LineHeight + 10 Then
                    dragOrigin = PointToScreen(pt) : Capture = True
                End If
                Return True
            End If
        ElseIf m.Msg = 514 AndAlso Capture Then 'WM_LBUTTONUP
            Capture = False
        ElseIf m.Msg = 512 AndAlso m.HWnd = Handle AndAlso Capture Then 'WM_MOUSEMOVE
            ' Moves the window by the pointer delta. For example, dragOrigin (100, 50) and a
            ' pointer at (110, 48) move the window 10 pixels right and 2 up.
            Dim pt As Point = PointToScreen(DragDropHelper.PointFromLParam(m.LParam))
            Location = New Point(Left + pt.X - dragOrigin.X, Top + pt.Y - dragOrigin.Y)
            dragOrigin = pt
            Return True

        ElseIf m.Msg = 522 AndAlso m.HWnd <> otherList.Handle Then 'WM_MOUSEWHEEL
            If otherList.__n73e2476d9280936d506dce0a().Contains(otherList.PointToClient(Control.MousePosition)) Then
                FileServices.ycv(otherList.aogv, 522, CInt((m.WParam.ToInt64() << 32) >> 32), m.LParam.ToInt32())
                Return True
            ElseIf tickedList.__n73e2476d9280936d506dce0a().Contains(tickedList.PointToClient(Control.MousePosition)) Then
                FileServices.ycv(tickedList.aogv, 522, CInt((m.WParam.ToInt64() << 32) >> 32), m.LParam.ToInt32())
                Return True
            End If
        ElseIf m.Msg = 256 AndAlso m.WParam.ToInt32() = 27 Then 'WM_KEYDOWN, VK_ESCAPE
            Dispose() : Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' A list control that shows tag names or plain names. It turns presses, clicks and drags into
    ''' calls on its three delegate fields. In the ticked list the first row is a title and, unless
    ''' single-choice, the last row is a "Drag fields here" placeholder, so only rows between them
    ''' are real fields.
    ''' </summary>
    Public NotInheritable Class TagListBox
        Inherits GridControlBase

        ''' <summary>
        ''' Each field may hold several combined delegates; they are invoked with ?. so an empty
        ''' field does nothing.
        ''' </summary>
        Private activatedHandler As ItemActivatedHandler
        Private removedHandler As ItemRemovedHandler
        Private droppedHandler As ItemDroppedHandler

        Public ListKey As String
        ''' <summary>
        ''' Holds the list given to SetCodes, not a copy, so the removal in OnMouseClick also
        ''' changes the caller's list.
        ''' </summary>
        Public Codes As List(Of MusicBee.Media.TagCode)
        Private isDisposing As Boolean = False
        Private ReadOnly isSingleChoice As Boolean 'Is this a single-choice list?
        ''' <summary>
        ''' True after SetNames. The rows then show names, and each code is just the row's index.
        ''' </summary>
        Private showingNames As Boolean
        Private names As List(Of String)
        ''' <summary>
        ''' Also used as the prefix of the drag data "listName.code", which OnDragEnter and
        ''' OnDragDrop check against the three known keys.
        ''' </summary>
        Private ReadOnly listName As String
        Private firstSelectable As Integer 'The earliest selectable index
        Private ReadOnly hasHeader As Boolean = True
        Private ReadOnly textLeft As Integer 'X-pos of text start
        ''' <summary>
        ''' Row under the pointer. During a drag over the ticked list it marks the drop position
        ''' instead.
        ''' </summary>
        Private highlightIndex As Integer = -1 ' Highlight
        ''' <summary>
        ''' Row hit when the button went down. It is set to -1 once a ticked-list drag starts, so
        ''' the following release does nothing.
        ''' </summary>
        Private pressedIndex As Integer = -1 ' Pending drag item
        ''' <summary>
        ''' 0 after a press and 1 after the first move with the left button. The next move starts
        ''' the drag, so a single jitter does not start one.
        ''' </summary>
        Private mouseDownState As Integer 'MouseDownState
        Private isDropping As Boolean = False ' Drag drop happening
        Private draggedIndex As Integer = -1 'Item currently being dragged
        ''' <summary>
        ''' Row whose tick marker shows in the left margin of a list without a header. It is -1 when
        ''' none.
        ''' </summary>
        Private hoverIndex As Integer = -1
        Private ReadOnly isTickedList As Boolean
        Private Shared ReadOnly tickBackColor As Color
        Private Shared ReadOnly tickImage, normalTickImage, selectedTickImage As Bitmap

        ''' <summary>
        ''' Tick bitmaps are tinted with the normal and selected accents. When the xzy border colour
        ''' is empty, the box background falls back to a fixed light gray; the tick colour falls
        ''' back to a contrasting gray when the xzy accent is empty.
        ''' </summary>
        Shared Sub New()
            normalTickImage = ImageLoader.ezx(IconResources.CheckTickSmallIcon, FieldPickerPopup.listColors.Normal.AccentColor)
            selectedTickImage = ImageLoader.ezx(IconResources.CheckTickSmallIcon, FieldPickerPopup.listColors.Selected.AccentColor)
            tickBackColor = If(BarImageRenderer.SkinColors.xts.xzy.BorderColor.IsEmpty, Color.FromArgb(200, 200, 200), BarImageRenderer.SkinColors.xts.xzy.BackColor)
            tickImage = ImageLoader.ezx(IconResources.CheckTickSmallIcon, If(BarImageRenderer.SkinColors.xts.xzy.AccentColor.IsEmpty, ColorScheme.GetContrastGray(tickBackColor), BarImageRenderer.SkinColors.xts.xzy.AccentColor))
        End Sub

        ''' <summary>
        ''' The ticked-list behaviour depends on the key "TickedItems", so the key string matters as
        ''' well as the flags.
        ''' </summary>
        Public Sub New(ByVal key As String, ByVal singleChoice As Boolean, ByVal withHeader As Boolean, ByVal textStart As Integer)
            listName = key
            isSingleChoice = singleChoice
            isTickedList = key = "TickedItems"
            hasHeader = withHeader
            textLeft = textStart
            ' Layout
            Font = Fonts.BaseFont
            ThemePalette = FieldPickerPopup.listColors ' items
            qnq = FieldPickerPopup.listColors ' header
            qnr = FieldPickerPopup.listColors ' footer
            qnn = New GridControlBase.ListColumn() {New GridControlBase.ListColumn()}
            qoa.scl.xvs.BackColor = ThemePalette.Normal.BackColor
            qoa.scl.xvs.GradientEndColor = ThemePalette.Normal.BackColor
            If Not BarImageRenderer.SkinColors.xsm.xvt.Normal.BackColor.IsEmpty Then qoa.scl.xvt = BarImageRenderer.SkinColors.xsm.xvt
            aogs = True ' No horizontal scroll bar
            AllowDrop = True
            qoy = ScrollBars.None
            aogk = ItemDrawMode2.Full
            aokz = False ' No alternate colours
            ' aogz is used throughout drawing and hover repainting as the row pitch.
            aogz = DisplayScale.LineHeight + DisplayScale.ScaleTable(5)

            TabStop = False
        End Sub

        ''' <summary>
        ''' Lock-free add: combine with the value just read and swap it in only if the field still
        ''' holds that value; otherwise retry with the newer value. A concurrent add or remove is
        ''' then never lost.
        ''' </summary>
        Public Sub AddActivatedHandler(ByVal handler As ItemActivatedHandler)
            Dim current As ItemActivatedHandler = activatedHandler
            Dim previous As ItemActivatedHandler
            Do
                previous = current
                Dim combined As ItemActivatedHandler = CType([Delegate].Combine(previous, handler), ItemActivatedHandler)
                current = Threading.Interlocked.CompareExchange(Of ItemActivatedHandler)(activatedHandler, combined, previous)
            Loop While current IsNot previous
        End Sub

        ''' <summary>
        ''' The same compare-and-swap loop using Delegate.Remove. Removing a handler that is not
        ''' present leaves the field unchanged, and removing the last one sets it to Nothing.
        ''' </summary>
        Public Sub RemoveActivatedHandler(ByVal handler As ItemActivatedHandler)
            Dim current As ItemActivatedHandler = activatedHandler
            Dim previous As ItemActivatedHandler
            Do
                previous = current
                Dim combined As ItemActivatedHandler = CType([Delegate].Remove(previous, handler), ItemActivatedHandler)
                current = Threading.Interlocked.CompareExchange(Of ItemActivatedHandler)(activatedHandler, combined, previous)
            Loop While current IsNot previous
        End Sub

        ''' <summary>
        ''' The same compare-and-swap add as AddActivatedHandler, for removal delegates.
        ''' </summary>
        Public Sub AddRemovedHandler(ByVal handler As ItemRemovedHandler)
            Dim current As ItemRemovedHandler = removedHandler
            Dim previous As ItemRemovedHandler
            Do
                previous = current
                Dim combined As ItemRemovedHandler = CType([Delegate].Combine(previous, handler), ItemRemovedHandler)
                current = Threading.Interlocked.CompareExchange(Of ItemRemovedHandler)(removedHandler, combined, previous)
            Loop While current IsNot previous
        End Sub

        ''' <summary>
        ''' The same compare-and-swap remove, for removal delegates.
        ''' </summary>
        Public Sub RemoveRemovedHandler(ByVal handler As ItemRemovedHandler)
            Dim current As ItemRemovedHandler = removedHandler
            Dim previous As ItemRemovedHandler
            Do
                previous = current
                Dim combined As ItemRemovedHandler = CType([Delegate].Remove(previous, handler), ItemRemovedHandler)
                current = Threading.Interlocked.CompareExchange(Of ItemRemovedHandler)(removedHandler, combined, previous)
            Loop While current IsNot previous
        End Sub

        ''' <summary>
        ''' The same compare-and-swap add, for drop delegates.
        ''' </summary>
        Public Sub AddDroppedHandler(ByVal handler As ItemDroppedHandler)
            Dim current As ItemDroppedHandler = droppedHandler
            Dim previous As ItemDroppedHandler
            Do
                previous = current
                Dim combined As ItemDroppedHandler = CType([Delegate].Combine(previous, handler), ItemDroppedHandler)
                current = Threading.Interlocked.CompareExchange(Of ItemDroppedHandler)(droppedHandler, combined, previous)
            Loop While current IsNot previous
        End Sub

        ''' <summary>
        ''' The same compare-and-swap remove, for drop delegates.
        ''' </summary>
        Public Sub RemoveDroppedHandler(ByVal handler As ItemDroppedHandler)
            Dim current As ItemDroppedHandler = droppedHandler
            Dim previous As ItemDroppedHandler
            Do
                previous = current
                Dim combined As ItemDroppedHandler = CType([Delegate].Remove(previous, handler), ItemDroppedHandler)
                current = Threading.Interlocked.CompareExchange(Of ItemDroppedHandler)(droppedHandler, combined, previous)
            Loop While current IsNot previous
        End Sub

        ''' <summary>
        ''' The flag is set before base disposal so mouse handlers that run during or after teardown
        ''' exit early.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            isDisposing = True : MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' firstIndex sets the first row that can be pressed, hovered or dragged. Rows before it
        ''' only display.
        ''' </summary>
        Public Sub SetCodes(ByVal codeList As List(Of MusicBee.Media.TagCode), ByVal firstIndex As Integer)

            Codes = codeList
            firstSelectable = firstIndex
            showingNames = False : RebuildItems()
        End Sub

        ' Each item's code is an index into the name list
        Public Sub SetNames(ByVal nameList As List(Of String))
            names = nameList
            Codes = New List(Of MusicBee.Media.TagCode)
            For index As Integer = 0 To nameList.Count - 1
                Codes.Add(CType(index, MusicBee.Media.TagCode))
            Next

            firstSelectable = 0
            showingNames = True : RebuildItems()
        End Sub

        'List Updater
        Private Sub RebuildItems()
            highlightIndex = -1 : draggedIndex = -1 ' Highlight and removal indexes reset
            quo()
            __nfaa4735e26e9f2f6504cc52d()
            For index As Integer = 0 To Codes.Count - 1
                If showingNames = True Then
                    qur(names(index))
                ElseIf isTickedList = True AndAlso index = 0 Then
                    If isSingleChoice = True Then
                        qur(Localiser.GetText("FMS.msg.SelField", "Selected Field"))
                    Else
                        qur(Localiser.GetText("FMS.msg.SelFields", "Selected Fields"))
                    End If
                ElseIf isTickedList = True AndAlso index = Codes.Count - 1 AndAlso isSingleChoice = False Then
                    qur(Localiser.GetText("FMS.msg.DrFieher", "Drag fields here"))
                ElseIf Codes(index) = 0 Then
                    qur(Localiser.GetText("Main.menu.NoGroup", "No Grouping"))
                Else
                    qur(TagCache.GetTagName(Codes(index)))
                End If
            Next
            qup()
        End Sub

        Protected Overrides Sub OnDrawItem(ByVal e As ArtworkPaintEventArgs)

            Dim offset As Integer
            Dim itemRect As Rectangle = e.amey
            ' AndAlso binds tighter than OrElse. A row counts as dragged when it is the dragged
            ' row, or when it is highlighted while no drop is in progress.
            Dim isDragged As Boolean = e.amew = draggedIndex OrElse e.amew = highlightIndex AndAlso Not isDropping
            Dim textColor As Color
            ' The highlighted row during a drop gets a drop marker instead of the selected fill.
            Dim isDropTarget As Boolean = isDropping AndAlso e.amew = highlightIndex AndAlso Not isDragged
            Dim itemText As String
            If isDragged = False Then ' Item is not being dragged

                ' Selected Fields title
                If hasHeader AndAlso e.amew = 0 Then
                    itemRect.Height -= 1
                    Using brush As New SolidBrush(FieldPickerPopup.headerBackColor)
                        e.amev.FillRectangle(brush, itemRect)
                    End Using
                End If
            Else ' Item is being dragged
                Using brush As New SolidBrush(ThemePalette.Selected.BackColor)
                    e.amev.FillRectangle(brush, itemRect) ' Do background
                End Using
            End If
            itemRect.X = textLeft
            ' The highlighted row uses the selected accent except when it is the drop target.
            textColor = If(e.amew = highlightIndex AndAlso isDropTarget = False, ThemePalette.Selected.AccentColor, ThemePalette.Normal.AccentColor) ' Use highlight color if this is the pending drop item
            If hasHeader = True Then

                ' "Selected Fields" title
                If e.amew = 0 Then
                    ' Title row text starts at x = -1 and one pixel higher, in the header colours.
                    itemRect.X = -1 : itemRect.Y -= 1 : textColor = FieldPickerPopup.headerTextColor

                    ' Last item with "Drag fields here" text
                ElseIf e.amew = Codes.Count - 1 AndAlso isSingleChoice = False Then
                    ' Faded text and a dashed border make the placeholder row look like a drop
                    ' zone.
                    textColor = ThemePalette.Normal.BlendWithBack(0.4)
                    ControlPaint.DrawBorder(e.amev, New Rectangle(1, itemRect.Y + 1, itemRect.Width - 2, itemRect.Height - 1), textColor, ButtonBorderStyle.Dashed)
                    itemRect.X = 10

                    ' Draggable fields
                Else
                    ' Centres the tick image vertically and draws a box around it that is offset -
                    ' 1 pixels larger on each side. For example, aogz 21 and a 9-pixel image give
                    ' offset 6, the image at y + 6, and a 19 by 19 box starting at y + 1.
                    offset = (aogz - normalTickImage.Height) \ 2
                    Dim imagePos As Point = New Point(itemRect.X, itemRect.Y + offset)
                    offset -= 1 : Dim boxRect As New Rectangle(1, imagePos.Y - offset, normalTickImage.Width + offset * 2, normalTickImage.Height + offset * 2)
                    Using brush As New SolidBrush(tickBackColor)
                        e.amev.FillRectangle(brush, boxRect)
                    End Using
                    Using pen As New Pen(If(BarImageRenderer.SkinColors.xts.xzy.BorderColor.IsEmpty, Color.FromArgb(70, 70, 70), BarImageRenderer.SkinColors.xts.xzy.BorderColor))
                        e.amev.DrawRectangle(pen, boxRect)
                    End Using
                    e.amev.DrawImage(tickImage, imagePos)
                    ' Moves the text past the tick box column, which OnMouseUp treats as the
                    ' removal hit zone.
                    itemRect.X += DisplayScale.BaseUnit
                End If
            ElseIf e.amew = hoverIndex Then
                ' Lists without a header show a selected tick in the left margin only for the
                ' hovered row.
                e.amev.DrawImage(selectedTickImage, New Point(1 + (DisplayScale.BaseUnit - normalTickImage.Width) \ 2, itemRect.Y + 1 + (aogz - normalTickImage.Height) \ 2))
            End If
            itemRect.Width -= itemRect.X
            ' Draw Item
            itemText = qoa.__ne06e9228210d9581fc094a2c(e.amew, 0)
            ' Rows whose text is "~tick~" are drawn as a tick image, which turns selected when the
            ' row is highlighted.
            If itemText = "~tick~" Then
                e.amev.DrawImage(If(e.amew = highlightIndex, selectedTickImage, normalTickImage), New Point(itemRect.X + 5, itemRect.Y + 1 + (aogz - normalTickImage.Height) \ 2))
            Else
                TextRenderer.DrawText(e.amev, itemText, Fonts.BaseFont, itemRect, textColor, TextFormatFlags.NoPrefix Or TextFormatFlags.VerticalCenter)
            End If
            ' Draw outline if this is the dragged item, drop marker if this is the pending drop item
            If isDragged OrElse isDropTarget Then
                ' Uses the full row rectangle, reduced by one so the right and bottom lines stay
                ' inside the row.
                itemRect = e.amey : itemRect.Width -= 1 : itemRect.Height -= 1
                If isDragged Then
                    Using pen As New Pen(ThemePalette.Selected.BorderColor)
                        e.amev.DrawRectangle(pen, itemRect)
                    End Using
                Else
                    Using pen As New Pen(ThemePalette.Normal.BlendWithBack(0.45))
                        ' Draws a small plus at the lower left and a line along the bottom edge.
                        ' OnDragDrop inserts after the marked row.
                        e.amev.DrawLine(pen, itemRect.X, itemRect.Bottom - 3, itemRect.X + 4, itemRect.Bottom - 3) : e.amev.DrawLine(pen, itemRect.X + 2, itemRect.Bottom - 5, itemRect.X + 2, itemRect.Bottom - 1) : e.amev.DrawLine(pen, itemRect.X, itemRect.Bottom, itemRect.Right, itemRect.Bottom)
                    End Using
                End If
            End If

        End Sub

        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            If Not (isDisposing) Then
                ' Only the pressed row is recorded here. The action is decided on later moves,
                ' release or click.
                mouseDownState = 0 : pressedIndex = qoa.__n364bac39bb35f3bc41b7ce5b(e.Location)
            End If
        End Sub

        ''' <summary>
        ''' With no button down, it tracks the hovered row in the left margin, or anywhere in
        ''' single-choice lists. With the left button held on a draggable row of a multi-choice
        ''' list, the first move arms a drag and the second starts it. The highlight is then updated
        ''' unless the control was disposed meanwhile.
        ''' </summary>
        Protected Overrides Sub OnMouseMove2(ByVal e As MouseEventArgs)
            If isDisposing = True Then
                Exit Sub
            End If
            If e.Button = MouseButtons.None Then
                Dim invalidateMarker As New MethodInvoker(Sub()

                                                              If hoverIndex <> -1 Then
                                                                  ' The marker area is the left BaseUnit + 2 pixels of
                                                                  ' the row, offset by aoha rows.
                                                                  qoa.Invalidate(New Rectangle(0, (hoverIndex - aoha) * aogz, DisplayScale.BaseUnit + 2, aogz))
                                                              End If
                                                          End Sub)
                If e.X < textLeft + 5 OrElse isSingleChoice = True Then
                    Dim index As Integer = qoa.__n364bac39bb35f3bc41b7ce5b(e.Location)
                    If index <> hoverIndex Then
                        ' Repaints the old marker, switches rows, then repaints the new marker.
                        invalidateMarker() : hoverIndex = index : invalidateMarker()
                    End If
                ElseIf hoverIndex <> -1 Then
                    invalidateMarker() : hoverIndex = -1
                End If
            ElseIf e.Button = MouseButtons.Left AndAlso isSingleChoice = False AndAlso pressedIndex >= firstSelectable Then
                ' The ticked list's placeholder row cannot be dragged.
                If isTickedList = False OrElse pressedIndex < Codes.Count - 1 Then
                    If mouseDownState = 0 Then ' Single click
                        mouseDownState = 1
                        ' Drag
                    Else
                        draggedIndex = pressedIndex
                        If isTickedList = True Then ' Set drop marker
                            isDropping = True : pressedIndex = -1
                        End If
                        ' DoDragDrop blocks until the drop ends, and the drop may close the popup
                        ' and dispose this list; hence the IsDisposed check below.
                        DoDragDrop(listName + "." + Codes(draggedIndex).ToString, DragDropEffects.Move)
                    End If
                End If
            End If

            If Not IsDisposed Then ' Might have been disposed (e.g. Clicking cross button)

                ' Set highlight manually to avoid waiting for OnMouseMove
                Dim hl As Integer = qoa.__n364bac39bb35f3bc41b7ce5b(e.Location)
                ' Rows before firstSelectable and the ticked list's placeholder never highlight.
                If hl < firstSelectable OrElse (isTickedList = True AndAlso hl >= Codes.Count - 1) Then
                    hl = -1
                End If
                SetHighlight(hl)
            End If
        End Sub

        Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
            If isDisposing = True Then
                Exit Sub
            End If
            ' The upper bound leaves out the placeholder row in a multi-choice ticked list.
            ' Single-choice lists activate on release anywhere on a row. In other lists only the
            ' margin (x below BaseUnit + 5) acts: ticked rows are removed and other rows are added
            ' with index -1.
            If pressedIndex >= firstSelectable AndAlso pressedIndex < Codes.Count - If(isSingleChoice = False AndAlso isTickedList = True, 1, 0) Then
                If isSingleChoice = True Then
                    activatedHandler?.Invoke(Me, Codes(pressedIndex), 0)
                ElseIf isTickedList = True AndAlso e.X < DisplayScale.BaseUnit + 5 Then
                    removedHandler?.Invoke(Me, Codes(pressedIndex))
                ElseIf isTickedList = False AndAlso e.X < DisplayScale.BaseUnit + 5 Then
                    activatedHandler?.Invoke(Me, Codes(pressedIndex), -1)
                End If
            ElseIf isTickedList = True AndAlso isSingleChoice = True Then
                ' A release outside the selectable rows of a single-choice ticked list, such as on
                ' the title row, activates Codes(1). Codes therefore needs at least two entries
                ' there.
                activatedHandler?.Invoke(Me, Codes(1), 0)
            End If
        End Sub

        Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
            If isDisposing = True Then
                Exit Sub
            End If
            Dim index As Integer = qoa.__n364bac39bb35f3bc41b7ce5b(e.Location)
            ' Acts only when the release is on the same row as the press, and never on the
            ' placeholder row.
            If index = pressedIndex AndAlso index >= firstSelectable AndAlso (isTickedList = False OrElse index < Codes.Count - 1) Then
                draggedIndex = -1 : highlightIndex = -1
                If listName = "TickedItems" Then ' Send as a removal
                    ' The field is removed from Codes before the handler runs, so the row
                    ' disappears even before the returned list is rebuilt.
                    Dim field As MusicBee.Media.TagCode = Codes(index) : Codes.RemoveAt(index)
                    removedHandler?.Invoke(Me, field)
                Else ' Send as an addition

                    activatedHandler?.Invoke(Me, Codes(index), -1)
                End If
            End If
        End Sub

        Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
            ' Clearing highlightIndex first makes SetHighlight treat the same index as new and
            ' repaint its row after scrolling. Resetting mouseDownState means a drag must be armed
            ' again.
            mouseDownState = 0 : Dim index As Integer = highlightIndex
            highlightIndex = -1 : SetHighlight(index)
        End Sub

        ' Set Item highlight
        Private Sub SetHighlight(ByVal index As Integer)
            ' Any negative index becomes -1. Only the old and new rows are repainted, and only
            ' when the index changes.
            If index < 0 Then index = -1
            If index <> highlightIndex Then
                If highlightIndex <> -1 Then qoa.Invalidate(qoa.raw(highlightIndex))
                highlightIndex = index
                If highlightIndex <> -1 Then qoa.Invalidate(qoa.raw(highlightIndex))
            End If
        End Sub

        Private Sub ClearDragged()
            ' The dragged row's rectangle is read before the index is cleared so that row can be
            ' repainted.
            If draggedIndex = -1 Then Exit Sub ' Nothing to remove
            Dim r As Rectangle = qoa.raw(draggedIndex)
            draggedIndex = -1 : qoa.Invalidate(r)
        End Sub

        'Dragging
        Protected Overrides Sub OnQueryContinueDrag(ByVal e As QueryContinueDragEventArgs)
            ' Escape or cancel resets every piece of drag state and forces the cancel. A drop from
            ' a list other than the ticked list clears the dragged row here, because only the
            ' ticked list's OnDragDrop clears its own.
            If e.EscapePressed = True OrElse e.Action = DragAction.Cancel Then
                SetHighlight(-1) : mouseDownState = 0 : isDropping = False : ClearDragged() : e.Action = DragAction.Cancel : Exit Sub
            ElseIf e.Action = DragAction.Drop AndAlso isTickedList = False Then
                ClearDragged()
            End If
        End Sub

        Protected Overrides Sub OnDragEnter(ByVal e As DragEventArgs)

            e.Effect = DragDropEffects.None
            ' Accepts only "key.x" text whose key is one of the three lists. The ticked list takes
            ' any of them, while the other lists take only items dragged out of the ticked list,
            ' which become removals.
            If e.Data.GetDataPresent(DataFormats.StringFormat) Then
                Dim parts As String() = CStr(e.Data.GetData(DataFormats.StringFormat)).Split(New Char() {"."c})
                If parts.Length = 2 AndAlso (parts(0) = "TickedItems" OrElse parts(0) = "CommonItems" OrElse parts(0) = "OtherItems") Then
                    If isTickedList = True OrElse parts(0) = "TickedItems" Then

                        e.Effect = DragDropEffects.Move : isDropping = isTickedList
                        SetHighlight(qoa.__n364bac39bb35f3bc41b7ce5b(PointToClient(New Point(e.X, e.Y))))
                    End If
                End If
            End If
        End Sub

        Protected Overrides Sub OnDragLeave(ByVal e As EventArgs)

            ' Clearing isDropping and the highlight removes the drop marker when the pointer
            ' leaves.
            isDropping = False : SetHighlight(-1)
        End Sub

        Protected Overrides Sub OnDragDrop(ByVal e As DragEventArgs)

            Dim field As MusicBee.Media.TagCode
            Dim parts As String() = CStr(e.Data.GetData(DataFormats.StringFormat)).Split(New Char() {"."c})
            ' Data whose second part is not a tag that TagCache.TryParseTag accepts is ignored,
            ' and state is left as is.
            If parts.Length <> 2 OrElse TagCache.TryParseTag(parts(1), field) = False Then Exit Sub
            isDropping = False
            If isTickedList = False Then
                draggedIndex = -1 : highlightIndex = -1
                If parts(0) = "TickedItems" Then ' Send as a removal
                    removedHandler?.Invoke(Me, field)
                End If
            Else ' Dropping in list itself

                highlightIndex = qoa.__n364bac39bb35f3bc41b7ce5b(PointToClient(New Point(e.X, e.Y)))
                ' Drops on or below the placeholder land on the last real row.
                If highlightIndex >= Codes.Count - 1 Then
                    highlightIndex = Codes.Count - 2 ' -1 for the "Drag fields here" row
                End If
                If parts(0) = "TickedItems" Then
                    ' For a reorder, the target is adjusted for the removal of the dragged row.
                    ' For example, with rows title, A, B, C and placeholder, dragging A (row 1)
                    ' onto C (row 3) lowers the highlight to 2, which gives target 3. Dropping a
                    ' row onto itself does nothing.
                    If draggedIndex = -1 OrElse draggedIndex = highlightIndex Then ' No Adjustment
                        draggedIndex = -1 : Exit Sub

                    ElseIf draggedIndex < highlightIndex Then
                        highlightIndex -= 1
                    End If
                    draggedIndex = -1
                End If
                ' A drop on row r becomes target r + 1, after the marked row. A drop on no row
                ' stays -1.
                Dim target As Integer = If((highlightIndex = -1 OrElse highlightIndex >= Codes.Count), -1, highlightIndex + 1)
                If parts(0) <> "TickedItems" Then ' Send as an addition
                    activatedHandler?.Invoke(Me, field, target)

                    ' Send as a move
                Else
                    droppedHandler?.Invoke(Me, field, target)
                End If
                ' Pending window messages are processed before the drop highlight is cleared.
                Application.DoEvents()

                SetHighlight(-1)
            End If
        End Sub

        'Delegates
        Public Delegate Sub ItemRemovedHandler(ByVal list As TagListBox, ByVal field As MusicBee.Media.TagCode)
        ''' <summary>
        ''' The index is -1 for margin clicks and clicks, 0 from single-choice lists, or the target
        ''' computed in OnDragDrop.
        ''' </summary>
        Public Delegate Sub ItemActivatedHandler(ByVal list As TagListBox, ByVal field As MusicBee.Media.TagCode, ByVal index As Integer)
        Public Delegate Sub ItemDroppedHandler(ByVal list As TagListBox, ByVal field As MusicBee.Media.TagCode, ByVal index As Integer)

    End Class

End Class
