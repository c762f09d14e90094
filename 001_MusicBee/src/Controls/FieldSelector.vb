' A popup for choosing and ordering fields: a ticked list of chosen fields beside "common" and
' "other" lists of the rest, in two columns, or stacked in one column when neither a remove nor a
' move callback is given, where one click picks a field and closes the popup. SelectFields creates
' one shared form, fills its three FieldListBox controls and shows it. Clicks, double-clicks and
' drag-and-drop in the lists raise FieldAdded, FieldRemoved or FieldMoved, which the form passes
' to the caller's callbacks. Each callback returns the new ticked array, and all three lists are
' rebuilt from it. While shown, the form filters application messages to close on an outside click
' or Escape, move itself by its title band, and send wheel turns to the other-fields list.
Imports MusicBee.Media

Namespace Controls

Friend Class FieldSelector
   Inherits PopupContainer
   Implements IMessageFilter

   ''' <summary>
   ''' Set true in OnShown and false in Dispose, so it tells whether a selector is currently on
   ''' screen.
   ''' </summary>
   Public Shared IsVisible As Boolean = False
   Private headerText As String
   Private isClosed As Boolean = False
   Private allFields As List(Of Field)
   ''' <summary>
   ''' Codes placed in the common list rather than the other list, when they are not already ticked.
   ''' </summary>
   Private commonFieldLookup As TagCode()
   Private Const startFieldIndex As Integer = 0
   Private singleColumn As Boolean
   ''' <summary>
   ''' Caller callbacks. The add, remove and move callbacks each return the ticked array the lists
   ''' are rebuilt from.
   ''' </summary>
   Private addFieldHandler As FieldSelectorAddDelegate
   Private removeFieldHandler As FieldSelectorRemoveDelegate
   Private moveFieldHandler As FieldSelectorMoveDelegate
   Private closeHandler As MethodInvoker
   ''' <summary>
   ''' The ticked list shows chosen fields; the common and other lists hold every allFields entry
   ''' not ticked, split by commonFieldLookup.
   ''' </summary>
   Private tickedItemList, commonItemList, otherItemList As FieldListBox
   Private closeHighlighted As Boolean = False
   ''' <summary>
   ''' Screen position of the last title-band drag step, used to move the form by the mouse delta.
   ''' </summary>
   Private lastMousePos As Point
   Private disableDeactivate As Boolean = False
   Private Shared ReadOnly headerBg As Color
   Private Shared ReadOnly headerFg As Color
   Private Shared ReadOnly menuColors As ColorSet
   Private Shared ReadOnly closeImage, closeImageHighlighted As Bitmap
   ''' <summary>
   ''' The one shared instance. SelectFields reuses it while it exists, and Dispose clears it.
   ''' </summary>
   Private Shared dialog As FieldSelector = Nothing
   ''' <summary>
   ''' Height of one list row, and the unit used to compute and trim the form height.
   ''' </summary>
   Private Shared ReadOnly rowHeight As Integer

   ''' <summary>
   ''' A shared constructor runs once, so theme colours and close-button images read here keep their
   ''' first values for the life of the process.
   ''' </summary>
   Shared Sub New()
      rowHeight = Display.DefaultFontHeight + 5
      ' When the theme has no menu header text colour, header bands use the menu margin colour
      ' with a contrasting text colour.
      If Settings.CurrentTheme.Colors.ToolStrip.MenuHeader.ForeColor.IsEmpty Then
         headerBg = Settings.CurrentTheme.Colors.ToolStrip.MenuItemMargin
         headerFg = ColorElement.GetContrastColor(headerBg)
      Else
         headerBg = Settings.CurrentTheme.Colors.ToolStrip.MenuHeader.BackColor
         headerFg = Settings.CurrentTheme.Colors.ToolStrip.MenuHeader.ForeColor
      End If
      menuColors.Default.BackColor = Settings.CurrentTheme.Colors.ToolStrip.MenuItemBackground
      menuColors.Default.ForeColor = Settings.CurrentTheme.Colors.ToolStrip.MenuItemText
      menuColors.Default.BorderColor = Settings.CurrentTheme.Colors.ToolStrip.MenuBorder
      menuColors.Highlight.ForeColor = Settings.CurrentTheme.Colors.ToolStrip.MenuItemHighlightFg
      menuColors.Highlight.BackColor = Settings.CurrentTheme.Colors.ToolStrip.MenuItemHighlightBg
      menuColors.Highlight.ForeColor = If(Not Settings.CurrentTheme.Colors.ToolStrip.MenuItemHighlightFg.IsEmpty, Settings.CurrentTheme.Colors.ToolStrip.MenuItemHighlightFg, Settings.CurrentTheme.Colors.ToolStrip.MenuItemText)
      menuColors.Highlight.BorderColor = Settings.CurrentTheme.Colors.ToolStrip.MenuParentHighlightBorder
      Dim ce As New ColorElement()
      ce.BorderColor = Settings.CurrentTheme.Colors.Panel.Header.[Default](0.5)
      ce.ForeColor = Settings.CurrentTheme.Colors.Panel.Header.[Default].ForeColor
      ce.BackColor = Settings.CurrentTheme.Colors.Panel.Header.[Default].BackColor
      closeImage = ImageGenerator.GetCloseButton(ce, False)
      ce.BackColor = Settings.CurrentTheme.Colors.Panel.Header.[Default](0.15)
      closeImageHighlighted = ImageGenerator.GetCloseButton(ce, True)
   End Sub

   ''' <summary>
   ''' Sizes and positions the form on the screen holding location, then creates the three lists and
   ''' wires their events to this form.
   ''' </summary>
   Private Sub New(location As Point, singleColumn As Boolean, extraHeight As Integer)

      Dim formSize As Size
      If Not singleColumn Then
         ' Two columns leave room for about 34 rows plus extraHeight; for example, rowHeight 20
         ' gives 9 + 680 = 689 pixels.
         formSize = New Size(Display.GetFontScaledWidth(400), 9 + (34 * rowHeight) + extraHeight)
      Else
         formSize = New Size(Display.GetFontScaledWidth(200), 32 + 33 * rowHeight)
      End If
      Dim workingArea As Rectangle = Screen.GetWorkingArea(location)

      ' Keeps the right edge at least 10 pixels inside the working area.
      If location.X + formSize.Width > workingArea.Right - 10 Then
         location.X = workingArea.Right - formSize.Width - 10
      End If
      ' Shifts the form up by its overflow, but never above the working area's top; whatever still
      ' overflows is cut off below.
      Dim bottomOverflow As Integer = location.Y + formSize.Height - workingArea.Bottom
      If bottomOverflow > 0 Then
         location.Y -= bottomOverflow
         If location.Y < workingArea.Top Then location.Y = workingArea.Top
         bottomOverflow = location.Y + formSize.Height - workingArea.Bottom
      End If
      If bottomOverflow > 0 Then
         ' Trims whole rows only: an overflow of 25 with rowHeight 20 removes ((25 - 1) \ 20 + 1)
         ' * 20 = 40 pixels.
         formSize.Height -= ((bottomOverflow - 1) \ rowHeight + 1) * rowHeight
      End If

      Me.Bounds = New Rectangle(location, formSize)
      Me.singleColumn = singleColumn

      ' The ticked list uses a 6-pixel text offset and draws tick boxes; the other two leave an
      ' icon-wide margin for the hover tick.
      tickedItemList = New FieldListBox("TickedItems", singleColumn, True, 6)
      commonItemList = New FieldListBox("CommonItems", singleColumn, False, Display.IconSize + 2)
      otherItemList = New FieldListBox("OtherItems", singleColumn, False, Display.IconSize + 2)
      ' Only the other list scrolls. Initialise sizes the other two to fit all their rows.
      otherItemList.ScrollBars = ScrollBars.Vertical
      Me.Controls.AddRange(New Control() {tickedItemList, commonItemList, otherItemList})
      tickedItemList.Initialise(True, rowHeight)
      commonItemList.Initialise(True, rowHeight)
      otherItemList.Initialise(True, rowHeight)
      ' All three lists share the add, remove and Escape handlers; only the ticked list reports
      ' moves.
      AddHandler commonItemList.FieldAdded, AddressOf itemList_FieldAdded
      AddHandler commonItemList.FieldRemoved, AddressOf itemList_FieldRemoved
      AddHandler commonItemList.KeyDown, AddressOf itemList_KeyDown
      AddHandler otherItemList.FieldAdded, AddressOf itemList_FieldAdded
      AddHandler otherItemList.FieldRemoved, AddressOf itemList_FieldRemoved
      AddHandler otherItemList.KeyDown, AddressOf itemList_KeyDown
      AddHandler tickedItemList.FieldAdded, AddressOf itemList_FieldAdded
      AddHandler tickedItemList.FieldRemoved, AddressOf itemList_FieldRemoved
      AddHandler tickedItemList.FieldMoved, AddressOf tickedItemList_FieldMoved
      AddHandler tickedItemList.KeyDown, AddressOf itemList_KeyDown
   End Sub

   ''' <summary>
   ''' The close button, Escape, an outside click and a single-column pick all end here. It clears
   ''' the shared instance so the next SelectFields builds a new form, stops message filtering, and
   ''' calls the close callback before base disposal.
   ''' </summary>
   Protected Overrides Sub Dispose(disposing As Boolean)
      dialog = Nothing
      isClosed = True
      IsVisible = False
      Application.RemoveMessageFilter(Me)
      If closeHandler IsNot Nothing Then
         closeHandler.Invoke()
      End If
      MyBase.Dispose(disposing)
   End Sub

   Public Shared Sub SelectFields(parent As System.Windows.Forms.Form, pt As Point, header As String, allFields As List(Of Field), commonFields As TagCode(), tickedFields As TagCode(), addFieldHandler As FieldSelectorAddDelegate, removeFieldHandler As FieldSelectorRemoveDelegate, moveFieldHandler As FieldSelectorMoveDelegate, Optional closeHandler As MethodInvoker = Nothing)
      If dialog Is Nothing Then
         ' Single-column mode is chosen when both the remove and move callbacks are absent. Extra
         ' height applies beyond 32 ticked fields, so 35 add 3 * rowHeight. Both are fixed at
         ' creation, so later calls on an existing form keep its first size and mode.
         dialog = New FieldSelector(pt, removeFieldHandler Is Nothing AndAlso moveFieldHandler Is Nothing, If(tickedFields.Length <= 32, 0, ((tickedFields.Length - 32) * rowHeight)))
         dialog.closeHandler = closeHandler
      End If
      ' Every call refreshes the header, lists and callbacks, even when the form is already open.
      dialog.Initialise(header, allFields, commonFields, tickedFields, addFieldHandler, removeFieldHandler, moveFieldHandler)
      If Not dialog.Visible Then dialog.Show(parent)
   End Sub

   Private Sub Initialise(header As String, allFields As List(Of Field), commonFields As TagCode(), tickedFields As TagCode(), addFieldHandler As FieldSelectorAddDelegate, removeFieldHandler As FieldSelectorRemoveDelegate, moveFieldHandler As FieldSelectorMoveDelegate)
      Me.headerText = header
      Me.allFields = allFields
      Me.commonFieldLookup = commonFields
      Me.addFieldHandler = addFieldHandler
      Me.removeFieldHandler = removeFieldHandler
      Me.moveFieldHandler = moveFieldHandler

      Initialise(tickedFields)
   End Sub

   ''' <summary>
   ''' Rebuilds all three lists from tickedFields. It runs on each SelectFields call and after every
   ''' callback returns a new array.
   ''' </summary>
   Private Sub Initialise(tickedFields As TagCode())
      ' In two-column mode each column is half the form width; each list is 10 pixels narrower
      ' than its column.
      Dim w As Integer = If(singleColumn, Me.Width - 2, Me.Width \ 2)

      Dim tickedFieldList As New List(Of TagCode)
      ' A leading None placeholder becomes the Selected Fields header row, and in two-column mode
      ' a trailing one becomes the Drag fields here row. startFieldIndex 1 keeps the header row
      ' inert.
      tickedFieldList.Add(TagCode.None)
      tickedFieldList.AddRange(tickedFields)
      If Not singleColumn Then tickedFieldList.Add(TagCode.None)

      ' In two-column mode the ticked list sits in the right column. In single-column mode it sits
      ' at the top, with the common and other lists below it.
      tickedItemList.Bounds = New Rectangle(If(singleColumn, 6, w + 6), Display.DefaultFontHeight + 10 + 6, w - 10, tickedFieldList.Count * rowHeight)
      tickedItemList.AssignFields(tickedFieldList, 1)

      Dim commonFieldList As New List(Of TagCode)
      Dim otherFieldList As New List(Of TagCode)
      For i As Integer = 0 To allFields.Count - 1
         ' A ticked field appears in neither lower list. Because the placeholders are in
         ' tickedFieldList, an allFields entry equal to TagCode.None is also left out.
         If tickedFieldList.IndexOf(allFields(i).Code) = -1 Then
            If Array.IndexOf(commonFieldLookup, allFields(i).Code) = -1 Then
               otherFieldList.Add(allFields(i).Code)
            Else
               commonFieldList.Add(allFields(i).Code)
            End If
         End If
      Next

      Dim y As Integer
      ' The common list starts below its subheader band: under the ticked list in single-column
      ' mode, or under the title band in the left column otherwise.
      If singleColumn Then
         y = tickedItemList.Bottom + 7 + Display.DefaultFontHeight + 6 + 2
      Else
         y = Display.DefaultFontHeight + 10 + Display.DefaultFontHeight + 11
      End If
      commonItemList.Bounds = New Rectangle(6, y, w - 10, commonFieldList.Count * rowHeight)
      commonItemList.AssignFields(commonFieldList, 0)

      y = commonItemList.Bottom + If(singleColumn, 5, 12) + Display.DefaultFontHeight + 6 + 2
      ' The other list takes the remaining height down to the form's bottom edge and scrolls if
      ' its rows don't fit.
      otherItemList.Bounds = New Rectangle(6, y, commonItemList.Width, (Me.Height - 1) - y)
      otherItemList.AssignFields(otherFieldList, 0)
   End Sub

   Private ReadOnly Property CloseButtonBounds() As Rectangle
      Get
         ' Right-aligned 7 pixels from the edge and centred in the title band; for example, font
         ' height 15 and icon 16 give y = 3 + (24 - 16) \ 2 = 7.
         Return New Rectangle((Me.Width - Display.IconSize) - 7, 3 + ((Display.DefaultFontHeight + 9 - Display.IconSize) \ 2), Display.IconSize, Display.IconSize)
      End Get
   End Property

   ''' <summary>
   ''' The message filter is added only once the form is shown, and removed in Dispose.
   ''' </summary>
   Protected Overrides Sub OnShown(e As EventArgs)
      IsVisible = True
      Application.AddMessageFilter(Me)
   End Sub

   Protected Overrides Sub OnPaint(e As PaintEventArgs)

      ' All drawing happens in this callback, which is handed to Win32.drawingBuffer.Render with
      ' the form bounds and the clip rectangle.
      Dim brFunction As New Win32.BitmapGraphicHandler(
         Sub(g As Graphics)

            Dim paintColors As ColorSet = menuColors

            paintColors.Default.FillRectangle(g, New Rectangle(0, 0, Me.Width, Me.Height))

            Using p As New Pen(Settings.CurrentTheme.Colors.ToolStrip.MenuBorder)
               g.DrawRectangle(p, 0, 0, Me.Width - 1, Me.Height - 1)
            End Using

            Using b As New SolidBrush(Settings.CurrentTheme.Colors.Panel.Header.Default.BackColor)
               ' Title band behind the header text and close button; its height matches the band
               ' PreFilterMessage uses for dragging.
               g.FillRectangle(b, New Rectangle(1, 1, Me.Width - 2, Display.DefaultFontHeight + 11))
            End Using

            ' draw header
            TextRenderer.DrawText(g, headerText, Fonts.Default, New Rectangle(10, 7, Me.Width - 20, Display.DefaultFontHeight), _
                                  Settings.CurrentTheme.Colors.Panel.Header.Default.ForeColor, _
                                  Settings.CurrentTheme.Colors.Panel.Header.Default.BackColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix)
            g.DrawImage(If(Not closeHighlighted, closeImage, closeImageHighlighted), CloseButtonBounds.Location)

            ' draw borders and header fill
            If Not singleColumn Then
               Using p As New Pen(Settings.CurrentTheme.Colors.ToolStrip.MenuItemSeparator)
                  g.DrawLine(p, Me.Width \ 2, Display.DefaultFontHeight + 10 + 3, Me.Width \ 2, Me.Height - 4)
               End Using
            End If
            Using b As New SolidBrush(headerBg)
               ' Subheader bands are placed from the current list bounds, so their offsets follow
               ' the layout set in Initialise.
               g.FillRectangle(b, New Rectangle(4, Display.DefaultFontHeight + 10 + 4, commonItemList.Width + 3, Display.DefaultFontHeight + 6))
               g.FillRectangle(b, New Rectangle(4, commonItemList.Bottom + If(singleColumn, 6, 13), otherItemList.Width + 3, Display.DefaultFontHeight + 6))
               g.FillRectangle(b, New Rectangle(tickedItemList.Left - 2, If(singleColumn, tickedItemList.Bottom + 8, Display.DefaultFontHeight + 10 + 4), tickedItemList.Width + 3, Display.DefaultFontHeight + 6))
            End Using

            ' draw subheaders
            TextRenderer.DrawText(g, Localisation.GetTranslation("FMS.msg.ComFields", "Common Fields"), Fonts.Default, New Point(5, If(singleColumn, tickedItemList.Bottom + 11, Display.DefaultFontHeight + 10 + 7)), headerFg, headerBg)
            TextRenderer.DrawText(g, Localisation.GetTranslation("FMS.msg.OthFields", "Other Fields"), Fonts.Default, New Point(5, commonItemList.Bottom + If(singleColumn, 9, 16)), headerFg, headerBg)

         End Sub)
      Win32.drawingBuffer.Render(e.Graphics, brFunction, New Rectangle(0, 0, Me.Width, Me.Height), e.ClipRectangle)

   End Sub

   ''' <summary>
   ''' The callback gets the field and a target position (-1 to append, as from clicks and
   ''' double-clicks) and returns the new ticked array.
   ''' </summary>
   Private Sub itemList_FieldAdded(field As TagCode, toIndex As Integer)
      disableDeactivate = True
      Dim tickedFields As TagCode() = addFieldHandler.Invoke(field, toIndex)
      disableDeactivate = False
      ' Single-column mode picks a single field, so the selector closes after the first add.
      If singleColumn Then
         Me.Dispose()
         Return
      End If
      ' Skips the rebuild when the form was disposed while the callback ran.
      If Not isClosed Then
         Me.Initialise(tickedFields)
         Me.Invalidate(True)
      End If
   End Sub

   Private Sub itemList_FieldRemoved(field As TagCode)
      disableDeactivate = True
      Dim tickedFields As TagCode() = removeFieldHandler.Invoke(field)
      disableDeactivate = False
      If Not isClosed Then
         Me.Initialise(tickedFields)
         Me.Invalidate(True)
      End If
   End Sub

   Private Sub tickedItemList_FieldMoved(field As TagCode, toIndex As Integer)
      ' Moves are ignored when no move callback was given.
      If moveFieldHandler IsNot Nothing Then
         disableDeactivate = True
         Dim tickedFields As TagCode() = moveFieldHandler.Invoke(field, toIndex)
         disableDeactivate = False
         If Not isClosed Then
            Me.Initialise(tickedFields)
            Me.Invalidate(True)
         End If
      End If
   End Sub

   ''' <summary>
   ''' Escape in a focused list closes the selector; PreFilterMessage also catches Escape
   ''' application-wide.
   ''' </summary>
   Private Sub itemList_KeyDown(sender As Object, e As KeyEventArgs)
      If e.KeyCode = Keys.Escape Then
         Me.Dispose()
      End If
   End Sub

   ''' <summary>
   ''' Entering the close button highlights it. Moving anywhere else reuses OnMouseLeave to clear
   ''' the highlight, repainting only the button area.
   ''' </summary>
   Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
      If CloseButtonBounds.Contains(e.Location) Then
         If Not closeHighlighted Then
            closeHighlighted = True
            Me.Invalidate(CloseButtonBounds)
         End If
      Else
         OnMouseLeave(e)
      End If
   End Sub

   Protected Overrides Sub OnMouseLeave(e As EventArgs)
      If closeHighlighted Then
         closeHighlighted = False
         Me.Invalidate(CloseButtonBounds)
      End If
   End Sub

   Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
      ' Updates the highlight from the press position first, so a press on the close button closes
      ' the form even without an earlier move.
      OnMouseMove(e)
      If closeHighlighted Then
         Me.Dispose()
      End If
   End Sub

   ''' <summary>
   ''' An application-wide filter, active between OnShown and Dispose; returning True swallows the
   ''' message.
   ''' </summary>
   Private Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage

      If (m.Msg = &H201) Then

         ' WM_LBUTTONDOWN
         Dim pt As Point = Me.PointToClient(MousePosition)
         ' A left press outside the form closes it and is swallowed, so it does not also act on
         ' the control underneath.
         If Not Me.ClientRectangle.Contains(pt) Then
            Me.Dispose()
            Return True
         End If
         ' A press in the title band left of the close button starts moving the form: it captures
         ' the mouse and remembers the screen point.
         If pt.X < Me.Width - Display.IconSize - 10 AndAlso pt.Y < Display.DefaultFontHeight + 10 Then
            lastMousePos = MousePosition
            Me.Capture = True
            Return True
         End If

      ElseIf m.Msg = Win32.WM_LBUTTONUP AndAlso Me.Capture Then

         ' WM_LBUTTONUP
         Me.Capture = False

      ElseIf m.Msg = Win32.WM_MOUSEMOVE AndAlso Me.Capture Then

         ' WM_MOUSEMOVE
         Dim pt As Point = MousePosition
         ' Moves by the screen delta since the last step; going from (100, 100) to (105, 98)
         ' shifts the form 5 right and 2 up.
         Me.Location = New Point(Me.Left + pt.X - lastMousePos.X, Me.Top + pt.Y - lastMousePos.Y)
         lastMousePos = pt
         Return True
      ElseIf m.Msg = Win32.WM_MOUSEWHEEL Then
         ' A wheel turn over the other-fields list, when the message is
         ' addressed elsewhere, is resent to that list's grid so it scrolls without having focus.
         If otherItemList.ClientRectangle.Contains(otherItemList.PointToClient(MousePosition)) AndAlso Not m.HWnd.Equals(otherItemList.Handle) Then
            ' The low 32 bits of wParam and lParam are taken byte by byte, so 64-bit values fit
            ' the Int32 parameters without the overflow a direct ToInt32 can raise.
            Win32.SendMessage(otherItemList.GridHandle, Win32.WM_MOUSEWHEEL, BitConverter.ToInt32(BitConverter.GetBytes(m.WParam.ToInt64()), 0), BitConverter.ToInt32(BitConverter.GetBytes(m.LParam.ToInt64()), 0))
            Return True
         End If
      ElseIf m.Msg = Win32.WM_KEYDOWN Then

         ' WM_KEYDOWN
         Dim key As Integer = CInt(ModifierKeys) Or (m.WParam.ToInt32 And 65535)
         If key = Keys.Escape Then
            Me.Dispose()
            Return True
         End If
      End If
      Return False

   End Function

   ''' <summary>
   ''' An owner-drawn, one-column list of fields. Its id sets its role: "TickedItems" is the target
   ''' list, with a header row, a trailing drop row in two-column mode and tick boxes; the others
   ''' are source lists. Drag payloads are strings of the id, a dot and the field code's name.
   ''' </summary>
   Public NotInheritable Class FieldListBox
      Inherits ListView

      ''' <summary>
      ''' FieldAdded's toIndex is -1 to append, or a drop position; FieldMoved carries a drop
      ''' position inside the ticked list.
      ''' </summary>
      Public Event FieldAdded(field As TagCode, toIndex As Integer)
      Public Event FieldRemoved(field As TagCode)
      Public Event FieldMoved(field As TagCode, toIndex As Integer)

      Public HeaderText As String
      ''' <summary>
      ''' Codes shown row by row; for the ticked list this includes the placeholder rows.
      ''' </summary>
      Public Fields As List(Of TagCode)

      Private isClosed As Boolean = False
      Private singleColumn As Boolean
      Private freeFormFields As Boolean
      Private fieldText As List(Of String)
      Private id As String
      ''' <summary>
      ''' Rows before this index ignore hover, clicks, double-clicks and drags.
      ''' </summary>
      Private startFieldIndex As Integer
      Private disableMove As Boolean
      Private showTicks As Boolean = True
      Private xOffset As Integer
      ''' <summary>
      ''' Row under the pointer or current drop target, -1 for none.
      ''' </summary>
      Private hotTrackRowIndex As Integer = -1
      ''' <summary>
      ''' Row pressed last; clicks and drags act on this row, not the row under the release.
      ''' </summary>
      Private mouseDownRowIndex As Integer = -1
      ''' <summary>
      ''' Reset to 0 on press, set to 1 by the first move with the button held; the next move starts
      ''' the drag.
      ''' </summary>
      Private dragTickCount As Integer
      ''' <summary>
      ''' True while something is dragged over the ticked list, which then draws an insertion marker
      ''' instead of a highlight.
      ''' </summary>
      Private dragOverTargetActive As Boolean = False
      ''' <summary>
      ''' Row being dragged; the ticked list keeps it until the drop so a reorder knows its source.
      ''' </summary>
      Private dragSourceRowIndex As Integer = -1
      ''' <summary>
      ''' Row whose margin tick is shown on hover.
      ''' </summary>
      Private lastTickHighlightIndex As Integer = -1
      Private ReadOnly isTargetList As Boolean
      Private Shared dragOverId As String

      Private Shared ReadOnly tickBg As Color
      Private Shared ReadOnly tickMarginImage As Bitmap
      Private Shared ReadOnly tickItemImage As Bitmap
      Private Shared ReadOnly tickItemImageHighlighted As Bitmap

      Shared Sub New()
         tickItemImage = ImagingHelper.RemapColors(ImageGallery.SmallCheckTick, menuColors.Default.ForeColor, False)
         tickItemImageHighlighted = ImagingHelper.RemapColors(ImageGallery.SmallCheckTick, menuColors.Highlight.ForeColor, False)
         ' When the theme's checkbox border colour is empty, a fixed light grey backs the tick
         ' boxes and the tick is drawn in a colour that contrasts with it.
         tickBg = If(Settings.CurrentTheme.Colors.ToolStrip.MenuItemCheckBox.BorderColor.IsEmpty, Color.FromArgb(200, 200, 200), Settings.CurrentTheme.Colors.ToolStrip.MenuItemCheckBox.BackColor)
         tickMarginImage = ImagingHelper.RemapColors(ImageGallery.SmallCheckTick, If(Settings.CurrentTheme.Colors.ToolStrip.MenuItemCheckBox.ForeColor.IsEmpty, ColorElement.GetContrastColor(tickBg), Settings.CurrentTheme.Colors.ToolStrip.MenuItemCheckBox.ForeColor), False)
      End Sub

      Public Sub New(id As String, singleColumn As Boolean, showTicks As Boolean, xOffset As Integer)
         Me.id = id
         Me.singleColumn = singleColumn
         ' The role is fixed by the id string, which is also the prefix of the drag payload.
         isTargetList = id = "TickedItems"
         Me.showTicks = showTicks
         Me.xOffset = xOffset

         MyBase.Font = Fonts.Default
         MyBase.Colors = menuColors
         MyBase.RowColors = menuColors
         MyBase.Columns = New ListView.ColumnHeader() {New ListView.ColumnHeader()}

         MyBase.grid.ScrollBarColors.Background.BackColor = MyBase.Colors.Default.BackColor
         MyBase.grid.ScrollBarColors.Background.BackColor2 = MyBase.Colors.Default.BackColor
         If Not Settings.CurrentTheme.Colors.FieldSelectorScrollBar.Slider.Default.BackColor.IsEmpty Then
            MyBase.grid.ScrollBarColors.Slider = Settings.CurrentTheme.Colors.FieldSelectorScrollBar.Slider
         End If
         MyBase.OwnerDraw = True
         MyBase.AllowDrop = True
         MyBase.ScrollBars = ScrollBars.None
         MyBase.ShowHeader = False
         MyBase.ShowBorders = False
         MyBase.ItemHeight = Display.DefaultFontHeight + Display.DpiScaledPx(5)
         MyBase.TabStop = False

      End Sub

      Protected Overrides Sub Dispose(disposing As Boolean)
         isClosed = True
         MyBase.Dispose(disposing)
      End Sub

      Public ReadOnly Property GridHandle As IntPtr
         Get
            Return MyBase.grid.Handle
         End Get
      End Property

      Public Sub AssignFields(fields As List(Of TagCode), startFieldIndex As Integer)
         Me.Fields = fields
         Me.startFieldIndex = startFieldIndex
         Me.freeFormFields = False
         AssignFields()
      End Sub

      ''' <summary>
      ''' Free-form overload: row i maps to code CType(i, TagCode), and its text comes from
      ''' fieldText instead of field titles.
      ''' </summary>
      Public Sub AssignFields(fieldText As List(Of String))
         Me.fieldText = fieldText

         Fields = New List(Of TagCode)
         For i As Integer = 0 To fieldText.Count - 1
            Fields.Add(CType(i, TagCode))
         Next
         startFieldIndex = 0
         Me.freeFormFields = True
         AssignFields()
      End Sub

      Private Sub AssignFields()
         ' Clears the hover and drag rows, since row indexes change with the new contents.
         hotTrackRowIndex = -1
         dragSourceRowIndex = -1
         BeginUpdate()
         Clear()
         For i As Integer = 0 To Fields.Count - 1
            If freeFormFields Then
               AddItem(fieldText(i))
            ElseIf isTargetList AndAlso i = 0 Then
               If singleColumn Then
                  AddItem(Localisation.GetTranslation("FMS.msg.SelField", "Selected Field"))
               Else
                  AddItem(Localisation.GetTranslation("FMS.msg.SelFields", "Selected Fields"))
               End If
            ElseIf isTargetList AndAlso i = Fields.Count - 1 AndAlso Not singleColumn Then
               AddItem(Localisation.GetTranslation("FMS.msg.DrFieher", "Drag fields here"))
            ElseIf CByte(Fields(i)) = 0 Then
               AddItem(Localisation.GetTranslation("Main.menu.NoGroup", "No Grouping"))
            Else
               AddItem(MusicBee.Media.Fields.GetDisplayTitle(Fields(i)))
            End If
         Next
         EndUpdate()
      End Sub

      Protected Overrides Sub OnGridDrawItem(e As ListViewDrawItemEventArgs)
         Dim r As Rectangle = e.Bounds

         ' AndAlso binds tighter than OrElse: a row is selected when it is being dragged, or when
         ' it is hot while nothing is dragged over the ticked list.
         Dim selected As Boolean = e.ItemIndex = dragSourceRowIndex OrElse e.ItemIndex = hotTrackRowIndex AndAlso Not dragOverTargetActive
         Dim dragTarget As Boolean = dragOverTargetActive AndAlso e.ItemIndex = hotTrackRowIndex AndAlso Not selected
         If Not selected Then
            MyBase.Colors.Default.FillRectangle(e.Graphics, r)
            If showTicks AndAlso e.ItemIndex = 0 Then
               ' The ticked list's header row is filled with the header band colour, one pixel
               ' short.
               r.Height -= 1

               Using b As New SolidBrush(headerBg)
                  e.Graphics.FillRectangle(b, r)
               End Using

            End If
         Else
            Using b As New SolidBrush(MyBase.Colors.Highlight.BackColor)
               e.Graphics.FillRectangle(b, r)
            End Using
         End If
         r.X = xOffset

         Dim textColor As Color = If(e.ItemIndex = hotTrackRowIndex AndAlso Not dragTarget, MyBase.Colors.Highlight.ForeColor, MyBase.Colors.Default.ForeColor)

         If showTicks Then
            If e.ItemIndex = 0 Then
               r.X = -1
               r.Y -= 1
               textColor = headerFg
            ElseIf e.ItemIndex = Fields.Count - 1 AndAlso Not singleColumn Then
               ' The placeholder row gets a dimmed dashed box as a drop target.
               textColor = MyBase.Colors.Default(0.4)
               ControlPaint.DrawBorder(e.Graphics, New Rectangle(1, r.Y + 1, r.Width - 2, r.Height - 1), textColor, ButtonBorderStyle.Dashed)
               r.X = 10
            Else
               ' Centres the tick and frames it with a box one pixel tighter than the centring
               ' gap; for example, row height 20 and a 12-pixel tick give margin 4, then a box
               ' starting 3 pixels above the tick and 18 pixels tall.
               Dim margin As Integer = (MyBase.ItemHeight - tickItemImage.Height) \ 2
               Dim p As New Point(r.X, r.Y + margin)
               margin -= 1
               Dim tickBoxBounds As New Rectangle(1, p.Y - margin, tickItemImage.Width + (margin * 2), tickItemImage.Height + (margin * 2))
               Using b As New SolidBrush(tickBg)
                  e.Graphics.FillRectangle(b, tickBoxBounds)
               End Using
               Using borderPen As New Pen(If(Settings.CurrentTheme.Colors.ToolStrip.MenuItemCheckBox.BorderColor.IsEmpty, Color.FromArgb(70, 70, 70), Settings.CurrentTheme.Colors.ToolStrip.MenuItemCheckBox.BorderColor))
                  e.Graphics.DrawRectangle(borderPen, tickBoxBounds)
               End Using
               e.Graphics.DrawImage(tickMarginImage, p)
               r.X += Display.IconSize
            End If
         Else
            ' Source lists draw a margin tick only on the hovered row, where a two-column click
            ' adds the field.
            If e.ItemIndex = lastTickHighlightIndex Then
               e.Graphics.DrawImage(tickItemImageHighlighted, New Point(1 + ((Display.IconSize - tickItemImage.Width) \ 2), r.Y + 1 + ((MyBase.ItemHeight - tickItemImage.Height) \ 2)))
            End If
         End If

         r.Width -= r.X

         Dim columnText As String = MyBase.grid.SubItemText(e.ItemIndex, 0)

         ' A row whose text is ~~ shows a tick image instead of text.
         If columnText = "~~" Then
            e.Graphics.DrawImage(If(e.ItemIndex = hotTrackRowIndex, tickItemImageHighlighted, tickItemImage), New Point(r.X + 5, r.Y + 1 + ((MyBase.ItemHeight - tickItemImage.Height) \ 2)))
         Else
            TextRenderer.DrawText(e.Graphics, columnText, Fonts.Default, r, textColor, TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix)
         End If

         If selected OrElse dragTarget Then
            r = e.Bounds
            r.Width -= 1
            r.Height -= 1
            If selected Then
               Using p As New Pen(MyBase.Colors.Highlight.BorderColor)
                  e.Graphics.DrawRectangle(p, r)
               End Using
            Else
               Using p As New Pen(MyBase.Colors.[Default](0.45))
                  ' Drop marker: a small plus at the lower left and a line along the row's bottom
                  ' edge.
                  e.Graphics.DrawLine(p, r.X, r.Bottom - 3, r.X + 4, r.Bottom - 3)
                  e.Graphics.DrawLine(p, r.X + 2, r.Bottom - 5, r.X + 2, r.Bottom - 1)
                  e.Graphics.DrawLine(p, r.X, r.Bottom, r.Right, r.Bottom)
               End Using
            End If
         End If

      End Sub

      Protected Overrides Sub OnGridMouseDown(e As MouseEventArgs)
         If isClosed Then Return
         dragTickCount = 0
         ' Remembers the pressed row for click, double-click and drag handling, and re-arms drag
         ' detection.
         mouseDownRowIndex = MyBase.grid.GetRowAtPoint(e.Location)
      End Sub

      Protected Overrides Sub OnGridMouseMove(e As MouseEventArgs)
         If isClosed Then Return

         If e.Button = Windows.Forms.MouseButtons.None Then
            Dim invalidateSelector As MethodInvoker =
                Sub()
                   ' Repaints only the margin strip of that row, turning its index into a y
                   ' position relative to TopIndex.
                   If lastTickHighlightIndex <> -1 Then MyBase.grid.Invalidate(New Rectangle(0, (lastTickHighlightIndex - MyBase.TopIndex) * MyBase.ItemHeight, Display.IconSize + 2, MyBase.ItemHeight))
                End Sub

            ' In two-column mode the margin tick shows only while the pointer is left of the text;
            ' in single-column mode any row under the pointer gets it.
            If e.X >= xOffset + 5 AndAlso Not singleColumn Then
               If lastTickHighlightIndex <> -1 Then
                  invalidateSelector.Invoke()
                  lastTickHighlightIndex = -1
               End If
            Else
               Dim rowIndex As Integer = MyBase.grid.GetRowAtPoint(e.Location)
               If rowIndex <> lastTickHighlightIndex Then
                  invalidateSelector.Invoke()
                  lastTickHighlightIndex = rowIndex
                  invalidateSelector.Invoke()
               End If
            End If

         ElseIf e.Button = Windows.Forms.MouseButtons.Left AndAlso Not singleColumn AndAlso mouseDownRowIndex >= startFieldIndex AndAlso Not (isTargetList AndAlso mouseDownRowIndex >= Fields.Count - 1) Then

            If dragTickCount = 0 Then
               dragTickCount = 1
            Else
               dragSourceRowIndex = mouseDownRowIndex
               If isTargetList Then
                  dragOverTargetActive = True
                  ' Dragging from the ticked list marks it as the drop target at once and clears
                  ' the pressed row, so a click reported after the drag finds -1 and does nothing.
                  mouseDownRowIndex = -1
               End If
               ' The payload is the list id, a dot and the field's name; OnGridDragOver and
               ' OnGridDragDrop split it on the dot.
               MyBase.DoDragDrop(id & "." & Fields(dragSourceRowIndex).ToString(), DragDropEffects.Move)
            End If

         End If

         ' The hover highlight follows the pointer but skips inert rows and the ticked list's
         ' placeholder row.
         Dim hotRowIndex As Integer = MyBase.grid.GetRowAtPoint(PointToClient(MousePosition))
         If hotRowIndex < startFieldIndex OrElse (isTargetList AndAlso hotRowIndex >= Fields.Count - 1) Then
            hotRowIndex = -1
         End If
         SetHighlightRow(hotRowIndex)
      End Sub

      Protected Overrides Sub OnGridMouseLeave(e As EventArgs)
         SetHighlightRow(-1)
         If lastTickHighlightIndex <> -1 Then
            lastTickHighlightIndex = -1
            MyBase.grid.Invalidate(New Rectangle(0, 0, Display.IconSize + 2, Height))
         End If
      End Sub

      Protected Overrides Sub OnGridMouseClick(e As MouseEventArgs)
         If isClosed Then Return
         ' Ignores presses outside the interactive rows. In single-column mode the ticked list
         ' then re-adds the field in row 1, the current selection, which closes the selector.
         If mouseDownRowIndex < startFieldIndex OrElse mouseDownRowIndex >= Fields.Count - (If(singleColumn OrElse Not isTargetList, 0, 1)) Then
            If isTargetList AndAlso singleColumn Then RaiseEvent FieldAdded(Fields(1), 0)
            Return
         End If
         If singleColumn Then
            RaiseEvent FieldAdded(Fields(mouseDownRowIndex), 0)
         ElseIf isTargetList AndAlso e.X < Display.IconSize + 5 Then
            RaiseEvent FieldRemoved(Fields(mouseDownRowIndex))
         ElseIf Not isTargetList AndAlso e.X < Display.IconSize + 5 Then
            RaiseEvent FieldAdded(Fields(mouseDownRowIndex), -1)
         End If
      End Sub

      Protected Overrides Sub OnGridMouseDoubleClick(e As MouseEventArgs)
         If isClosed Then Return

         Dim rowIndex As Integer = MyBase.grid.GetRowAtPoint(e.Location)
         ' Acts only when both clicks hit the same pressed, interactive row.
         If rowIndex <> mouseDownRowIndex OrElse rowIndex < startFieldIndex OrElse (isTargetList AndAlso rowIndex >= Fields.Count - 1) Then Return

         dragSourceRowIndex = -1
         hotTrackRowIndex = -1

         If id = "TickedItems" Then
            Dim field As TagCode = Fields(rowIndex)
            ' The row is removed from the local list before the event, so the list already
            ' reflects the removal before the caller's rebuild.
            Fields.RemoveAt(rowIndex)
            RaiseEvent FieldRemoved(field)
         Else
            RaiseEvent FieldAdded(Fields(rowIndex), -1)
         End If

      End Sub

      Protected Overrides Sub OnGridMouseUp(e As MouseEventArgs)
         dragTickCount = 0
         ' Clears hotTrackRowIndex first, so SetHighlightRow sees a change and repaints the row
         ' even when it is the same one.
         Dim row As Integer = hotTrackRowIndex
         hotTrackRowIndex = -1
         SetHighlightRow(row)
      End Sub

      Private Sub SetHighlightRow(rowIndex As Integer)
         ' Any negative index, such as a miss from GetRowAtPoint, becomes -1; an unchanged row
         ' causes no repaint.
         If rowIndex < 0 Then
            rowIndex = -1
         End If
         If rowIndex = hotTrackRowIndex Then
            Return
         End If

         If hotTrackRowIndex <> -1 Then MyBase.grid.Invalidate(MyBase.grid.ItemBounds(hotTrackRowIndex))
         hotTrackRowIndex = rowIndex
         If hotTrackRowIndex <> -1 Then MyBase.grid.Invalidate(MyBase.grid.ItemBounds(hotTrackRowIndex))
      End Sub

      Private Sub ResetDragSourceRow()
         If dragSourceRowIndex <> -1 Then
            Dim invalidateRect As Rectangle = MyBase.grid.ItemBounds(dragSourceRowIndex)
            dragSourceRowIndex = -1
            MyBase.grid.Invalidate(invalidateRect)
         End If
      End Sub

      Protected Overrides Sub OnQueryContinueDrag(e As QueryContinueDragEventArgs)
         ' Escape or cancel clears all drag state and cancels the drag. A drop from a source list
         ' clears its dragged row; the ticked list keeps its row for OnGridDragDrop to compute a
         ' move.
         If e.EscapePressed OrElse e.Action = DragAction.Cancel Then
            SetHighlightRow(-1)
            dragTickCount = 0
            dragOverTargetActive = False
            ResetDragSourceRow()
            e.Action = DragAction.Cancel
         ElseIf e.Action = DragAction.Drop AndAlso Not isTargetList Then
            ResetDragSourceRow()
         End If
      End Sub

      Protected Overrides Sub OnGridDragOver(e As DragEventArgs)
         ' Refuses by default; only a two-part string payload from one of the three list ids is
         ' accepted.
         e.Effect = DragDropEffects.None
         dragOverId = id
         If Not e.Data.GetDataPresent(DataFormats.StringFormat) Then
            Return
         End If
         Dim payloadParts As String() = CStr(e.Data.GetData(DataFormats.StringFormat)).Split(New Char() {CChar(".")})
         If payloadParts.Length <> 2 Then
            Return
         End If
         If payloadParts(0) <> "TickedItems" AndAlso payloadParts(0) <> "CommonItems" AndAlso payloadParts(0) <> "OtherItems" Then
            Return
         End If
         ' Source lists accept only drags from the ticked list, which untick the field. The ticked
         ' list accepts all three, as an add or a reorder.
         If Not isTargetList AndAlso payloadParts(0) <> "TickedItems" Then
            Return
         End If
         e.Effect = DragDropEffects.Move
         ' Only the ticked list switches to the insertion-marker style for the hovered row.
         dragOverTargetActive = isTargetList
         SetHighlightRow(MyBase.grid.GetRowAtPoint(PointToClient(New Point(e.X, e.Y))))
      End Sub

      Protected Overrides Sub OnGridDragLeave(e As EventArgs)
         dragOverId = Nothing
         dragOverTargetActive = False
         SetHighlightRow(-1)
      End Sub

      Protected Overrides Sub OnGridDragDrop(e As DragEventArgs)
         Dim field As TagCode
         ' The payload is checked again and the field name parsed back to a TagCode; unreadable
         ' data is ignored.
         Dim payloadParts As String() = CStr(e.Data.GetData(DataFormats.StringFormat)).Split(New Char() {CChar(".")})
         If payloadParts.Length <> 2 Then
            Return
         End If
         If Not MusicBee.Media.Fields.TryParse(payloadParts(1), field) Then
            Return
         End If
         dragOverTargetActive = False
         ' Dropping a ticked field on a source list unticks it; drops between source lists do
         ' nothing.
         If Not isTargetList Then
            dragSourceRowIndex = -1
            hotTrackRowIndex = -1
            If payloadParts(0) = "TickedItems" Then
               RaiseEvent FieldRemoved(field)
            End If
         Else
            hotTrackRowIndex = MyBase.grid.GetRowAtPoint(PointToClient(New Point(e.X, e.Y)))
            ' Drops on or below the placeholder are moved onto the last real field, Fields.Count -
            ' 2.
            If hotTrackRowIndex >= Fields.Count - 1 Then
               hotTrackRowIndex = Fields.Count - 2
            End If
            If payloadParts(0) = "TickedItems" Then
               ' A reorder needs a recorded source row and a different target; dropping a row on
               ' itself does nothing.
               If dragSourceRowIndex = -1 OrElse dragSourceRowIndex = hotTrackRowIndex Then
                  dragSourceRowIndex = -1
                  Return
               End If
               ' With rows [header, A, B, C, placeholder], dragging A from row 1 onto C at row 3
               ' lowers the target to 2, giving toIndex 3.
               If dragSourceRowIndex < hotTrackRowIndex Then
                  hotTrackRowIndex -= 1
               End If
               dragSourceRowIndex = -1
            End If
            ' A drop outside any row gives -1 (append); otherwise toIndex is the target row plus
            ' one, so a drop on the header row at 0 gives 1.
            Dim toIndex As Integer = If((hotTrackRowIndex = -1 OrElse hotTrackRowIndex >= Fields.Count), -1, hotTrackRowIndex + 1)
            If payloadParts(0) <> "TickedItems" Then
               RaiseEvent FieldAdded(field, toIndex)
            Else
               RaiseEvent FieldMoved(field, toIndex)
            End If
            ' Processes pending window messages, such as repaints after the handlers rebuilt the
            ' lists, before the highlight is cleared.
            Application.DoEvents()
            SetHighlightRow(-1)
         End If
      End Sub

   End Class

End Class

End Namespace
