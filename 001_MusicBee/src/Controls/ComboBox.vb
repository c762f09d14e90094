' An owner-drawn drop-down control that keeps its own list of items, an optional parallel list of
' tick states and a selected index, and shows them in one popup list that all instances share. In
' DropDown style, an inner text box holds the editable text and autocomplete, and its edits are
' mirrored into the control's own Text. In DropDownList style the text is painted directly. Mouse
' clicks, the wheel and the Up, Down, Return, Escape and Delete keys open, steer or close the
' popup. The popup writes selection and ticks back into the owning combo and raises its events
' through the combo's private methods.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports System.ComponentModel

Namespace Controls
    ''' <summary>
    ''' Inherits Win32Control, whose Colors, State, isInitialised, isActive, hasMixedValues and
    ''' mixedText fields and members are used throughout this class.
    ''' </summary>
    Friend Class ComboBox
        Inherits Win32Control

        Public Event ItemCheck As ItemCheckEventHandler
        Public Event ItemDelete As CancelEventHandler
        Public Shadows Event SelectedIndexChanged As System.EventHandler
        ''' <summary>
        ''' Shadows the base Leave event so handlers receive the text from when focus entered next
        ''' to the text at the moment of leaving.
        ''' </summary>
        Public Shadows Event Leave As LeaveEventHandler
        Public Delegate Sub LeaveEventHandler(ByVal sender As Object, ByVal e As TextChangedEventArgs)

        ''' <summary>
        ''' Height is the font height plus the scaled two-pixel padding on top and bottom plus two
        ''' border pixels; with a font height of 15 and a scaled padding of 2 that is 15 + 4 + 2 =
        ''' 21.
        ''' </summary>
        Public ReadOnly Shared DefaultHeight As Integer = Display.DefaultFontHeight + (Display.DpiScaledPx(2) * 2) + 2

        ''' <summary>
        ''' When left as Nothing and AutoCompleteMode is Append, Initialise and EndUpdate fill this
        ''' from the item strings; EndUpdate rebuilds it every time it runs in that mode.
        ''' </summary>
        Public AutoCompleteItems As String() = Nothing
        Public AutoCompleteWordSearch As Boolean = False
        ''' <summary>
        ''' Multi-value mode treats the text as values separated by ";" so that selection, ticking
        ''' and popup opening work on a list rather than one string.
        ''' </summary>
        Public AutoCompleteMultiValue As Boolean = False
        ''' <summary>
        ''' When set, wheel messages only open the popup while this control or its text box has
        ''' focus; otherwise they are passed to the base window procedure.
        ''' </summary>
        Public MouseWheelMustBeFocused As Boolean = False
        Public ButtonColors As ColorSet
        Public ShowHighlightColor As Boolean = True
        ''' <summary>
        ''' Added to the popup's computed width in ListBoxPopup.Show, so the list can be wider than
        ''' the combo itself.
        ''' </summary>
        Public ExtraDropdownWidth As Integer = 0
        ''' <summary>
        ''' Shown as the text by SetTextFromCheckedItems when nothing is ticked and no typed values
        ''' remain; Nothing leaves the text empty.
        ''' </summary>
        Public NoneTickedMessage As String = Nothing

        Private ReadOnly itemList As New List(Of Object)
        ''' <summary>
        ''' Runs parallel to itemList by index while CheckBoxes is on, and is kept empty while it is
        ''' off; AddItem, AddItems and the CheckBoxes setter keep the two counts in step.
        ''' </summary>
        Private ReadOnly checkedList As New List(Of Boolean)
        Private checkBoxesValue As Boolean = False
        ''' <summary>
        ''' -1 means no selection; SelectedItem and the DropDownList text both depend on this value.
        ''' </summary>
        Private selectedItemIndex As Integer = -1
        ''' <summary>
        ''' Holds the index from when the popup opened or when SelectedIndexChanged was last raised,
        ''' so closing the popup raises the event only if the selection changed since then.
        ''' </summary>
        Private prevSelectedItemIndex As Integer = -1
        Private textBoxControl As TextBox
        ''' <summary>
        ''' Captured on entering the control and reported as the old text in the Leave event.
        ''' </summary>
        Private textBefore As String = Nothing
        Private buttonDisplayState As ButtonState = ButtonState.Normal
        ''' <summary>
        ''' One popup serves every ComboBox; its Parent field names the combo that currently owns
        ''' it, and Parent Is Me is the test used everywhere for whether this combo's list is open.
        ''' </summary>
        Private Shared popupList As ListBoxPopup

        Public Sub New()
            Colors = Settings.CurrentTheme.Colors.Controls.InputControl
            ButtonColors = Settings.CurrentTheme.Colors.Controls.DropdownButton
            MyBase.Padding = New Padding(Display.DpiScaledPx(2))
            MyBase.ShowBorders = True
            MyBase.Font = Fonts.Default
        End Sub
        Public Overrides Sub Initialise()
            ' Builds the child text box only once; the autocomplete settings below are pushed
            ' again on every call, so a later Initialise picks up changed settings.
            If Not isInitialised Then
                isInitialised = True

                BackColor = Colors.Default.BackColor
                ForeColor = Colors.Default.ForeColor

                SuspendLayout()
                ' Only DropDown style gets an editable text box; DropDownList paints its text in
                ' RenderGraphic instead.
                If DropDownStyle = ComboBoxStyle.DropDown Then
                    textBoxControl = New TextBox
                    textBoxControl.Padding = New Padding(0)
                    textBoxControl.ShowBorders = False
                    If AutoCompleteMode = AutoCompleteMode.Append AndAlso AutoCompleteItems Is Nothing Then
                        ' With no items, itemList.Count - 1 is -1 and ReDim yields an empty array.
                        ReDim AutoCompleteItems(itemList.Count - 1)
                        For i As Integer = 0 To itemList.Count - 1
                            AutoCompleteItems(i) = itemList(i).ToString
                        Next
                    End If
                    textBoxControl.AutoCompleteExtraWidth = Display.DpiScaledPx(28)
                    textBoxControl.BackColor = Colors.Default.BackColor
                    textBoxControl.ForeColor = Colors.Default.ForeColor
                    textBoxControl.Text = MyBase.Text
                    ' The text box takes over this control's tab stop, so tabbing lands directly
                    ' in the editable text.
                    textBoxControl.TabStop = TabStop
                    TabStop = False
                    ' With mixed values, the text box is hidden so the painted mixed placeholder
                    ' shows, and the combo itself becomes the tab stop until the user enters it.
                    If hasMixedValues Then
                        TabStop = True
                        textBoxControl.Visible = False
                    End If
                    Controls.Add(textBoxControl)
                    textBoxControl.Initialise()
                    AddHandler textBoxControl.KeyDown, AddressOf textBoxControl_KeyDown
                    AddHandler textBoxControl.TextChanged, AddressOf textBoxControl_TextChanged
                    AddHandler textBoxControl.Leave, AddressOf textBoxControl_Leave
                    AddHandler textBoxControl.LostFocus, AddressOf textBoxControl_LostFocus
                End If
                RefitControls()
                ResumeLayout(False)
            End If
            If textBoxControl IsNot Nothing Then
                textBoxControl.AutoCompleteWordSearch = AutoCompleteWordSearch
                textBoxControl.AutoCompleteMultiValue = AutoCompleteMultiValue
                textBoxControl.AutoCompleteMode = AutoCompleteMode
                textBoxControl.AutoCompleteItems = AutoCompleteItems
            End If
        End Sub

        Public Overrides Sub ScaleToFont()
            ' Resizes to the font-scaled default height before the first Initialise, so the text
            ' box is fitted to the final bounds.
            Bounds = Display.GetFontScaledRectangle(Bounds, DefaultHeight)
            If Not isInitialised Then
                Initialise()
            End If
        End Sub

#Region "Public Properties"
        <DefaultValue(GetType(ComboBoxStyle), "DropDown")>
        Public Property DropDownStyle As ComboBoxStyle = ComboBoxStyle.DropDown

        <DefaultValue(32767)>
        Public Property MaxLength As Integer = 32767

        Public AutoClose As Boolean = True

        <DefaultValue(GetType(AutoCompleteMode), "None")>
        Public Property AutoCompleteMode As AutoCompleteMode = AutoCompleteMode.None

        <DefaultValue(6)>
        Public Property MaxDropDownItems As Integer = 6

        Protected NotOverridable Overrides ReadOnly Property DefaultSize As Size
            Get
                Return New Size(100, 19)
            End Get
        End Property

        <DefaultValue(True)>
        Public Overloads Property ShowBorders() As Boolean
            Get
                Return MyBase.ShowBorders
            End Get
            Set(ByVal value As Boolean)
                MyBase.ShowBorders = value
            End Set
        End Property

        <DefaultValue(GetType(Padding), "2,2,2,2")>
        Public Overloads Property Padding() As Padding
            Get
                Return MyBase.Padding
            End Get
            Set(ByVal value As Padding)
                MyBase.Padding = value
            End Set
        End Property

        Public Overrides Property Enabled() As Boolean
            Get
                ' A disabled combo reports False through isActive even though the base control
                ' stays enabled.
                Return MyBase.Enabled AndAlso isActive
            End Get
            Set(ByVal value As Boolean)
                ' The base control is forced to stay enabled while isActive carries the disabled
                ' state, and the text box follows the new value; OnEnabledChanged is raised only
                ' when the value changes.
                If value <> isActive Then
                    MyBase.Enabled = True
                    isActive = value
                    If textBoxControl IsNot Nothing Then
                        textBoxControl.Enabled = value
                    End If
                    OnEnabledChanged(EventArgs.Empty)
                End If
            End Set
        End Property

        Public Shadows ReadOnly Property Focused() As Boolean
            Get
                ' Focus inside the inner text box counts as focus on the combo, which
                ' RenderGraphic and the wheel handling rely on.
                Return MyBase.Focused OrElse (textBoxControl IsNot Nothing AndAlso textBoxControl.Focused)
            End Get
        End Property

        Public ReadOnly Property ItemCount() As Integer
            Get
                Return itemList.Count
            End Get
        End Property

        Default Public Property Items(ByVal index As Integer) As Object
            Get
                Return itemList(index)
            End Get
            Set(ByVal value As Object)
                itemList(index) = value
            End Set
        End Property

        <DefaultValue(False)> _
        Public Property CheckBoxes() As Boolean
            Get
                Return checkBoxesValue
            End Get
            Set(ByVal value As Boolean)
                ' Turning ticks on appends one False per existing item (none when the list is
                ' empty), and turning them off discards all tick states.
                If value <> checkBoxesValue Then
                    checkBoxesValue = value
                    If Not value Then
                        checkedList.Clear()
                    Else
                        checkedList.AddRange(New Boolean(ItemCount - 1) {})
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' Index into checkedList, which has entries only while CheckBoxes is on.
        ''' </summary>
        Public Property Checked(ByVal index As Integer) As Boolean
            Get
                Return checkedList(index)
            End Get
            Set(ByVal value As Boolean)
                checkedList(index) = value
            End Set
        End Property

        <Browsable(False)>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public Property SelectedIndex() As Integer
            Get
                Return selectedItemIndex
            End Get
            Set(ByVal value As Integer)
                ' Values past the end are clamped to the last item, and on an empty list to -1,
                ' which clears the text.
                If value >= itemList.Count Then value = itemList.Count - 1
                If value <> selectedItemIndex Then
                    selectedItemIndex = value
                    ' The text is rewritten on both branches, but SelectedIndexChanged is raised
                    ' only when the index actually changes.
                    SetText(If(value = -1, "", itemList(value).ToString))
                    OnSelectedIndexChanged()
                Else
                    SetText(If(value = -1, "", itemList(value).ToString))
                End If
            End Set
        End Property

        <Browsable(False)> <EditorBrowsable(EditorBrowsableState.Always)>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public ReadOnly Property SelectedItem() As Object
            Get
                Return If(selectedItemIndex <> -1, itemList(selectedItemIndex), Nothing)
            End Get
        End Property

        Public Sub SetSelectedIndex(ByVal value As String, ByVal selectedIndex As Integer)
            ' Selects the first item whose string equals value, ignoring case; when value is empty
            ' or no item matches, the fallback index is used instead.
            If Not String.IsNullOrEmpty(value) Then
                For i As Integer = 0 To itemList.Count - 1
                    If String.Compare(itemList(i).ToString(), value, StringComparison.OrdinalIgnoreCase) = 0 Then
                        Me.SelectedIndex = i
                        Return
                    End If
                Next
            End If
            Me.SelectedIndex = selectedIndex
        End Sub

        ''' <summary>
        ''' Requires DropDown style, because only then does the text box exist.
        ''' </summary>
        Public Sub [Select](ByVal start As Integer, ByVal length As Integer)
            textBoxControl.Select(start, length)
        End Sub

        Public Overrides Property MixedValues() As Boolean
            Get
                Return hasMixedValues
            End Get
            Set(ByVal value As Boolean)
                ' Toggling shows or hides the text box so either the real text or the painted
                ' mixed placeholder appears; the combo takes the tab stop while the placeholder is
                ' shown.
                If value <> hasMixedValues Then
                    hasMixedValues = value
                    If textBoxControl IsNot Nothing Then
                        textBoxControl.Visible = Not hasMixedValues
                        TabStop = hasMixedValues
                    End If
                    Invalidate()
                End If
            End Set
        End Property
#End Region

        Public Sub BeginUpdate()

        End Sub

        Public Sub EndUpdate()
            ' Rebuilds the display text from the ticks and refreshes the text box's autocomplete
            ' list from the current items.
            If CheckBoxes Then SetTextFromCheckedItems()
            If textBoxControl IsNot Nothing AndAlso
                AutoCompleteMode = AutoCompleteMode.Append Then
                ReDim AutoCompleteItems(itemList.Count - 1)
                For i As Integer = 0 To itemList.Count - 1
                    AutoCompleteItems(i) = itemList(i).ToString
                Next
                textBoxControl.AutoCompleteItems = AutoCompleteItems
            End If
        End Sub

        Public Sub Clear()
            ' The base text is cleared directly, so no SelectedIndexChanged is raised and the text
            ' box, if any, is not updated here.
            MyBase.Text = ""
            itemList.Clear()
            checkedList.Clear()
            selectedItemIndex = -1
        End Sub

        Public Sub AddItem(ByVal item As Object)
            ' The tick entry is added first so checkedList stays the same length as itemList.
            If CheckBoxes Then checkedList.Add(False)
            itemList.Add(item)
        End Sub

        Public Sub AddItems(ByVal ParamArray items As Object())
            ' Adds one False per new item when ticks are on, keeping the two lists aligned.
            If CheckBoxes Then checkedList.AddRange(New Boolean(items.Length - 1) {})
            itemList.AddRange(items)
        End Sub

        Private ReadOnly Property TextBoxBounds() As Rectangle
            Get
                ' The text area is the padded display rectangle minus a scroll-bar-wide strip on
                ' the right, where the button is drawn.
                Dim rect As Rectangle = GetDisplayRectangle(Padding)
                rect.Width -= SystemInformation.VerticalScrollBarWidth
                Return rect
            End Get
        End Property

        Private ReadOnly Property ButtonBounds() As Rectangle
            Get
                ' Sits against the right edge at scroll-bar width; with borders the rectangle is
                ' shrunk by one pixel on each side, so the button starts at Width - 2 - scrollbar
                ' width + 1.
                Dim rect As New Rectangle(0, 0, Width, Height)
                If ShowBorders Then rect.Inflate(-1, -1)
                Return New Rectangle(rect.Width - SystemInformation.VerticalScrollBarWidth + 1, rect.Top, SystemInformation.VerticalScrollBarWidth, rect.Height)
            End Get
        End Property

        Protected Overrides Sub OnLayoutSizeChanged()
            ' Keeps the text box matched to TextBoxBounds whenever the layout size changes.
            RefitControls()

            Invalidate()
        End Sub

        Private Sub RefitControls()
            If textBoxControl IsNot Nothing Then
                textBoxControl.Bounds = Me.TextBoxBounds
            End If
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            Dim renderer As New Win32.BitmapGraphicHandler(AddressOf RenderGraphic)
            ' Drawing goes through Win32.drawingBuffer, which receives the whole client rectangle
            ' and the clip rectangle and calls RenderGraphic.
            Win32.drawingBuffer.Render(e.Graphics, renderer, New Rectangle(0, 0, Width, Height), e.ClipRectangle)
        End Sub

        Private Sub RenderGraphic(ByVal g As Graphics)
            Dim borderBounds As New Rectangle(0, 0, Width, Height)
            If ShowBorders Then borderBounds.Inflate(-1, -1)

            Dim buttonRect As Rectangle = Me.ButtonBounds
            Dim drawingState As ControlElementState = ControlElementState.Default
            If Not Enabled Then drawingState = ControlElementState.Disabled

            ' Fills the text area left of the button in the normal or disabled colour.
            Colors(drawingState).FillRectangle(g, New Rectangle(borderBounds.Left, borderBounds.Top, buttonRect.Left, borderBounds.Height))

            Dim buttonDrawingState As ControlElementState = drawingState
            ' A theme highlight colour is used on hover when one is set; otherwise the white
            ' overlay further down marks the hover.
            If Me.buttonDisplayState = ButtonState.MouseOver AndAlso Not ButtonColors.Highlight.BackColor.IsEmpty Then buttonDrawingState = ControlElementState.Highlight
            Dim buttonColor As ColorElement = ButtonColors(buttonDrawingState)
            buttonColor.FillRectangle(g, buttonRect)
            buttonColor.DrawBorder(g, buttonRect)

            g.PixelOffsetMode = PixelOffsetMode.HighQuality
            g.SmoothingMode = SmoothingMode.HighQuality

            ' Centres a 9-pixel-wide arrow in the button; with a 17-pixel scroll bar width the
            ' arrow starts (17 - 9) \ 2 = 4 pixels in.
            Dim startX As Integer = buttonRect.Left + (SystemInformation.VerticalScrollBarWidth - 9) \ 2
            Dim startY As Integer = Height \ 2 - 2
            Using brush As New SolidBrush(buttonColor.ForeColor)
                ' Triangle from (startX, startY) down to a 1-pixel flat tip 7 pixels lower and
                ' back up to startX + 9.
                g.FillPolygon(brush, New Point() {New Point(startX, startY), New Point(startX + 4, startY + 7), New Point(startX + 5, startY + 7), New Point(startX + 9, startY)})
            End Using
            ' Smoothing is reset so the text and border drawn later are not anti-aliased.
            g.PixelOffsetMode = PixelOffsetMode.None
            g.SmoothingMode = SmoothingMode.None

            If Me.buttonDisplayState = ButtonState.MouseOver AndAlso ButtonColors.Highlight.BackColor.IsEmpty Then
                Using brush As New SolidBrush(Color.FromArgb(50, Color.White))
                    g.FillRectangle(brush, buttonRect)
                End Using
            End If

            ' Mixed values paint a faded placeholder over the text area; in DropDown style without
            ' mixed values the text box child covers this area, so nothing is drawn for it here.
            If hasMixedValues Then
                Colors(drawingState).FillRectangle(g, TextBoxBounds)
                TextRendering.DrawText(g, mixedText, Fonts.Default, Colors.Default(0.4), TextBoxBounds, ContentAlignment.MiddleLeft, TextPaddingStyle.None, TextTrimStyle.Clip)
            ElseIf DropDownStyle = ComboBoxStyle.DropDownList Then
                ' The highlight marks keyboard focus only while the popup is not open for this
                ' combo.
                If Me.Focused AndAlso ShowHighlightColor AndAlso (popupList Is Nothing OrElse popupList.Parent IsNot Me) Then drawingState = ControlElementState.Highlight

                Colors(drawingState).FillRectangle(g, TextBoxBounds)

                If Me.Text.Length > 0 Then
                    Colors(drawingState).DrawText(g, Me.Text, Me.Font, TextBoxBounds, ContentAlignment.MiddleLeft, TextPaddingStyle.Standard, TextTrimStyle.Clip, 1.0)
                End If

            End If

            ' The border is drawn last so it stays on top of the fills.
            If ShowBorders Then Colors.Default.DrawBorder(g, New Rectangle(0, 0, Width, Height))
        End Sub

        Protected Overrides Sub OnElementStateChanged()
            MyBase.OnElementStateChanged()

            If textBoxControl IsNot Nothing Then
                ' Passes the element state on so the text box matches this control's look.
                textBoxControl.State = State
            End If

            Invalidate()
        End Sub

        Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
            MyBase.OnMouseMove(e)

            ' Hover is tracked only over the button area and only when enabled, and a repaint is
            ' requested only when the state flips.
            If Enabled AndAlso ButtonBounds.Contains(e.Location) Then
                If buttonDisplayState <> ButtonState.MouseOver Then
                    buttonDisplayState = ButtonState.MouseOver
                    Invalidate()
                End If
            ElseIf buttonDisplayState <> ButtonState.Normal Then
                buttonDisplayState = ButtonState.Normal
                Invalidate()
            End If
        End Sub

        Protected Overrides NotOverridable Sub OnMouseLeave(ByVal e As EventArgs)
            MyBase.OnMouseLeave(e)

            If buttonDisplayState <> ButtonState.Normal Then
                buttonDisplayState = ButtonState.Normal
                Invalidate()
            End If
        End Sub

        Protected Overrides Sub OnMouseClick(ByVal e As System.Windows.Forms.MouseEventArgs)
            MyBase.OnMouseClick(e)

            If Enabled AndAlso e.Button = System.Windows.Forms.MouseButtons.Left Then
                Focus()
                ' A left click toggles the list: it opens when the shared popup belongs to nothing
                ' or to another combo, and closes and refocuses otherwise.
                If popupList Is Nothing OrElse popupList.Parent IsNot Me Then
                    OpenPopupListBox()
                Else
                    ClosePopupListBox(True)
                End If
            End If
        End Sub

        ''' <summary>
        ''' The base handler is not called, so the wheel only opens the list; when the list is
        ''' already open for this combo, the popup's message filter takes wheel messages instead.
        ''' </summary>
        Protected Overrides Sub OnMouseWheel(ByVal e As System.Windows.Forms.MouseEventArgs)
            If popupList Is Nothing OrElse popupList.Parent IsNot Me Then
                If Not MouseWheelMustBeFocused OrElse Focused Then
                    Focus()
                    OpenPopupListBox()
                End If
            End If
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Message)
            If m.Msg = Win32.WM_MOUSEWHEEL Then
                If Not MouseWheelMustBeFocused OrElse Focused Then
                    Dim location As Point = DataHelper.GetPointFromMessageParam(m.LParam)
                    ' The delta is the high word of the low 32 bits of WParam, sign-extended:
                    ' shifting left 32 then arithmetic-right 48 turns &HFF880000 into -120.
                    OnMouseWheel(New MouseEventArgs(MouseButtons.None, 0, location.X, location.Y, CInt((m.WParam.ToInt64 << 32) >> 48)))
                    Return
                End If
            End If
            MyBase.WndProc(m)
        End Sub

        Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
            If keyData = Keys.Return OrElse keyData = Keys.Escape Then
                ' Return and Escape both just close an open list, leaving the selection made so
                ' far.
                If popupList IsNot Nothing AndAlso popupList.Parent Is Me Then
                    ClosePopupListBox(True)
                    Return True
                End If
            End If

            If keyData = Keys.Down OrElse keyData = Keys.Up Then
                If popupList Is Nothing OrElse popupList.Parent IsNot Me Then
                    ' The text box's autocomplete gets first use of Up and Down; if it does not
                    ' use them, Down opens the list on the first or matching item, and Up does
                    ' nothing while the list is closed.
                    If textBoxControl Is Nothing OrElse Not textBoxControl.AutoCompleteKeyDown(New KeyEventArgs(keyData)) Then
                        If keyData = Keys.Down Then
                            OpenPopupListBox()
                            popupList.GotoFirstItem()
                        End If
                    End If
                Else
                    popupList.OnKeyDown(keyData)
                End If

                ' Up and Down are always reported handled here, so the base never processes them.
                Return True

            ElseIf keyData = Keys.Delete Then
                ' Delete is taken over only while this combo's list is open; otherwise it reaches
                ' the text box as usual.
                If popupList IsNot Nothing AndAlso popupList.Parent Is Me Then
                    RemoveSelectedItem()
                    Return True
                End If
            End If
            Return MyBase.ProcessCmdKey(msg, keyData)
        End Function

        Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
            ' DropDownList style jumps to the next item starting with the typed character,
            ' searching from just after the selection and wrapping round.
            If DropDownStyle = ComboBoxStyle.DropDownList Then
                Dim i As Integer
                ' With items Apple, Avocado and Banana and Apple selected, "a" picks Avocado;
                ' pressing "a" again scans Banana, then wraps to Apple.
                Dim startIndex As Integer = selectedItemIndex + 1

                For i = startIndex To itemList.Count - 1
                    If Me(i).ToString.StartsWith(e.KeyChar, StringComparison.OrdinalIgnoreCase) Then
                        MyBase.Text = Me(i).ToString
                        Invalidate()
                        ' The index is set directly, so no SelectedIndexChanged is raised for
                        ' type-ahead.
                        selectedItemIndex = i
                        ' Whenever the shared popup exists, it is shown again for this combo so
                        ' its highlighted row follows the new selection.
                        If popupList IsNot Nothing Then popupList.Show(Me)
                        Return
                    End If
                Next

                For i = 0 To startIndex - 1
                    If Me(i).ToString.StartsWith(e.KeyChar, StringComparison.OrdinalIgnoreCase) Then
                        MyBase.Text = Me(i).ToString
                        Invalidate()
                        selectedItemIndex = i
                        If popupList IsNot Nothing Then popupList.Show(Me)
                        Return
                    End If
                Next
            End If
            MyBase.OnKeyPress(e)
        End Sub

        Private Sub RemoveSelectedItem()
            If SelectedIndex <> -1 Then
                ' Cancel starts as True, so the item is removed only if an ItemDelete handler sets
                ' Cancel to False; with no handler nothing is deleted.
                Dim args As New CancelEventArgs With {.Cancel = True}
                RaiseEvent ItemDelete(Me, args)
                If Not args.Cancel Then
                    popupList.RemoveSelectedItem()
                End If
            End If
        End Sub

        Private Sub OpenPopupListBox()
            ' In multi-value Append mode, ticks are first rebuilt from the typed text so that
            ' values typed by hand appear ticked in the list.
            If CheckBoxes AndAlso AutoCompleteMultiValue AndAlso
                AutoCompleteMode = AutoCompleteMode.Append AndAlso
                MyBase.Text.Length > 0 Then
                Dim vals As String() = MyBase.Text.Split(";"c)
                For i As Integer = 0 To vals.Length - 1
                    vals(i) = vals(i).Trim
                Next
                SetCheckedItemsFromText(vals)
            End If

            ' A hidden list is made anew: under Mono one made before a modal dialog opened stays
            ' disabled in it, and one that its owner gave up is left in a hidden parent window.
            If popupList IsNot Nothing AndAlso Not popupList.Visible Then popupList.Dispose()
            If popupList Is Nothing OrElse popupList.IsDisposed Then
                Parent.FindForm()

                popupList = New ListBoxPopup
            End If

            ' Autocomplete is switched off while the list is open unless it is Append mode, so the
            ' text box's own suggestions do not compete with the list.
            If textBoxControl IsNot Nothing AndAlso
                AutoCompleteMode <> AutoCompleteMode.Append Then
                textBoxControl.DisableAutoComplete = True
            End If

            ' Records the selection at opening; ClosePopupListBox compares against it to decide
            ' whether to raise SelectedIndexChanged.
            prevSelectedItemIndex = selectedItemIndex
            popupList.Show(Me)
        End Sub

        ''' <summary>
        ''' Closes whichever combo holds focus, whether focus is on the combo itself or on its inner
        ''' text box, without moving focus.
        ''' </summary>
        Public Shared Sub ClosePopupListBox()
            Dim activeControl As Control = Win32.GetFocusedControl
            If TypeOf activeControl Is ComboBox Then
                CType(activeControl, ComboBox).ClosePopupListBox(False)
            ElseIf activeControl IsNot Nothing AndAlso TypeOf activeControl.Parent Is ComboBox Then
                CType(activeControl.Parent, ComboBox).ClosePopupListBox(False)
            End If
        End Sub

        Private Sub ClosePopupListBox(ByVal setFocus As Boolean)
            If textBoxControl IsNot Nothing Then textBoxControl.DisableAutoComplete = False
            If popupList IsNot Nothing Then
                ' Ticks made in the list are turned into the display text before the list is
                ' hidden.
                If CheckBoxes AndAlso popupList.Visible Then SetTextFromCheckedItems()

                ' Changes already reported during keyboard navigation moved prevSelectedItemIndex
                ' forward, so they are not raised a second time here.
                If popupList.Parent Is Me AndAlso selectedItemIndex <> prevSelectedItemIndex Then OnSelectedIndexChanged()

                ' Hide clears the popup's Parent, which marks the list as closed for every combo.
                popupList.Hide()
                If setFocus Then
                    If textBoxControl Is Nothing Then
                        Focus()
                    Else
                        textBoxControl.Focus()
                    End If
                End If

                Me.Invalidate(TextBoxBounds)
            End If
        End Sub

#Region "Text property"
        <Browsable(True)>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
        Public Overrides Property Text() As String
            Get
                Return MyBase.Text
            End Get
            Set(ByVal value As String)
                ' Selects the first item whose string equals the value, ignoring case, and raises
                ' no SelectedIndexChanged.
                If value Is Nothing Then value = ""

                selectedItemIndex = -1
                For i As Integer = 0 To ItemCount - 1
                    If String.Compare(Me(i).ToString(), value, StringComparison.OrdinalIgnoreCase) = 0 Then
                        selectedItemIndex = i
                        Exit For
                    End If
                Next

                ' A DropDownList cannot show text that is not an item, so unmatched text becomes
                ' empty.
                If DropDownStyle = ComboBoxStyle.DropDownList AndAlso selectedItemIndex = -1 Then
                    value = ""
                End If

                ' Setting empty text also clears every tick.
                If value.Length = 0 AndAlso checkedList IsNot Nothing Then
                    For i As Integer = checkedList.Count - 1 To 0 Step -1
                        checkedList(i) = False
                    Next
                End If

                SetText(value)
            End Set
        End Property

        Private Sub SetText(ByVal value As String)
            If value Is Nothing Then value = ""
            MyBase.Text = value
            If textBoxControl IsNot Nothing Then
                ' Any programmatic text reveals the text box and ends the mixed placeholder's
                ' tab-stop state, then puts the caret at the end.
                textBoxControl.Visible = True
                Me.TabStop = False
                textBoxControl.Text = value
                textBoxControl.Select(value.Length, 0)
            Else
                Invalidate(TextBoxBounds)
            End If
        End Sub

        Public Sub SetTextFromCheckedItems(Optional ByVal refresh As Boolean = False)
            Dim checkedText As String = ""
            If checkedList IsNot Nothing Then
                Dim list As New List(Of String)()
                ' Ticked items are collected first, in item order, before sorting.
                For i As Integer = 0 To checkedList.Count - 1
                    If checkedList(i) Then list.Add(itemList(i).ToString)
                Next
                ' In multi-value Append mode, typed values that are not item names are kept; a
                ' HashSet seeded with every item string drops those names and repeats, so item
                ' names count only if ticked.
                If MyBase.Text.Length > 0 AndAlso AutoCompleteMultiValue AndAlso AutoCompleteMode = AutoCompleteMode.Append Then
                    Dim existingVals As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                    For i As Integer = 0 To itemList.Count - 1
                        existingVals.Add(itemList(i).ToString)
                    Next
                    Dim vals As String() = MyBase.Text.Split(";"c)
                    For i As Integer = 0 To vals.Length - 1
                        Dim val As String = vals(i).Trim
                        ' With items A, B and C, only B ticked and text "b; Zed; zed", "b" is
                        ' dropped as an item name and "zed" as a repeat, giving "B; Zed".
                        If val.Length > 0 AndAlso existingVals.Add(val) Then
                            list.Add(val)
                        End If
                    Next
                End If
                If list.Count > 0 Then
                    ' Values are sorted case-insensitively and joined with "; ", the separator
                    ' that splitting and SetComboBoxToSelectedItem expect.
                    list.Sort(Settings.EnvironmentSettings.StringComparerCaseInsensitive)
                    checkedText = list(0)
                    For i As Integer = 1 To list.Count - 1
                        checkedText += "; " & list(i)
                    Next
                End If
            End If

            If checkedText.Length = 0 AndAlso NoneTickedMessage IsNot Nothing Then checkedText = NoneTickedMessage

            MyBase.Text = checkedText
            If textBoxControl Is Nothing Then
                Invalidate()
            Else
                textBoxControl.Visible = True
                Me.TabStop = False
                textBoxControl.Text = checkedText
            End If
            ' Refresh re-copies ticks into the list, but only if this combo owns the open popup.
            If refresh AndAlso popupList IsNot Nothing AndAlso popupList.Parent Is Me Then
                popupList.SetCheckBoxes()
                popupList.Invalidate(True)
            End If
        End Sub

        ''' <summary>
        ''' Needs CheckBoxes on so checkedList has an entry per item; clears all ticks, then ticks
        ''' one matching item for each non-empty value, ignoring case.
        ''' </summary>
        Public Sub SetCheckedItemsFromText(ByVal list As IList(Of String))
            Dim i As Integer
            For i = ItemCount - 1 To 0 Step -1
                Me.Checked(i) = False
            Next

            If list IsNot Nothing Then
                For Each val As String In list
                    If val.Length > 0 Then
                        ' Scanning from the end means the highest-index item wins when several
                        ' items share the same text.
                        For i = ItemCount - 1 To 0 Step -1
                            If String.Compare(Me(i).ToString(), val, StringComparison.OrdinalIgnoreCase) = 0 Then
                                Me.Checked(i) = True
                                Exit For
                            End If
                        Next
                    End If
                Next
            End If
        End Sub

#End Region

        Private Sub OnSelectedIndexChanged()
            ' Syncs the baseline before raising, so ClosePopupListBox sees no pending change for a
            ' selection already reported.
            prevSelectedItemIndex = selectedItemIndex
            RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
        End Sub

        Private Sub OnItemCheck(ByVal e As ItemCheckEventArgs)
            RaiseEvent ItemCheck(Me, e)
        End Sub

        Protected Overrides NotOverridable Sub OnEnter(ByVal e As EventArgs)
            MyBase.OnEnter(e)

            ' Saves the text for the old-text part of the Leave event.
            textBefore = MyBase.Text
            If textBoxControl Is Nothing Then
                Focus()
                Invalidate(TextBoxBounds)
            Else
                ' Entering a mixed-values combo reveals the text box so it can be edited;
                ' textBoxControl_LostFocus hides it again if nothing was typed.
                If hasMixedValues Then
                    TabStop = False
                    textBoxControl.Visible = True
                End If
                textBoxControl.Focus()
            End If
        End Sub

        Protected Overrides Sub OnLeave(ByVal e As System.EventArgs)
            ' Closes the list without refocusing, then reports the text from entry alongside the
            ' current text.
            ClosePopupListBox(False)
            RaiseEvent Leave(Me, New TextChangedEventArgs(TextChangeSource.Unknown, textBefore, Me.Text))
            Invalidate(Me.TextBoxBounds)
        End Sub

        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            MyBase.OnMouseDown(e)

            ' A click on a mixed-values combo reveals the text box and moves focus into it.
            If hasMixedValues AndAlso textBoxControl IsNot Nothing Then
                TabStop = False
                textBoxControl.Visible = True
                textBoxControl.Focus()
            End If
        End Sub

        Private Sub textBoxControl_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
            ' Any edit in the text box ends the mixed state and mirrors the text into the base
            ' Text, which the Text property and painting read.
            hasMixedValues = False
            MyBase.Text = textBoxControl.Text
        End Sub

        Private Sub textBoxControl_LostFocus(ByVal sender As Object, ByVal e As EventArgs)
            ' Still mixed means nothing was typed, so the placeholder is shown again and the combo
            ' becomes the tab stop.
            If hasMixedValues AndAlso textBoxControl IsNot Nothing Then
                TabStop = True
                textBoxControl.Visible = False
            End If
        End Sub

        Private Sub textBoxControl_Leave(ByVal sender As Object, ByVal e As EventArgs)
            ClosePopupListBox(False)
        End Sub

        Private Sub textBoxControl_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
            ' Ctrl+A selects all the text only when Alt and Shift are not also held.
            If e.Control AndAlso e.KeyCode = Keys.A AndAlso Not e.Alt AndAlso Not e.Shift Then
                textBoxControl.Select(0, textBoxControl.Text.Length)
                e.Handled = True
                e.SuppressKeyPress = True
            End If
        End Sub

        ''' <summary>
        ''' The shared drop-down window: a single-column ListView showing a string snapshot of the
        ''' owner's items, with optional ticks, and a message filter that is active while it is
        ''' shown.
        ''' </summary>
        Private NotInheritable Class ListBoxPopup
            Inherits PopupContainer
            Implements IMessageFilter
            Public Parent As ComboBox
            Private ReadOnly panel As New ListView()
            Private items As String()
            ''' <summary>
            ''' Owner text from before keyboard navigation, restored when Up moves above the first
            ''' row.
            ''' </summary>
            Private savedValue As String
            Public Sub New()
                SuspendLayout()
                BackColor = Settings.CurrentTheme.Colors.Controls.InputControl.Default.BackColor
                ForeColor = Settings.CurrentTheme.Colors.Controls.InputControl.Default.ForeColor
                panel.ShowBorders = False
                panel.Columns = New ListView.ColumnHeader() {New ListView.ColumnHeader}
                panel.Initialise(True, 0)
                Controls.Add(panel)
                ResumeLayout(False)
                AddHandler panel.ItemCheck, AddressOf panel_ItemCheck
                AddHandler panel.MouseClick, AddressOf panel_MouseClick
            End Sub

            Protected Overrides Sub Dispose(ByVal disposing As Boolean)
                ' The filter is removed on disposal so the application stops routing messages to a
                ' disposed window.
                Application.RemoveMessageFilter(Me)
                MyBase.Dispose(disposing)
            End Sub

            Public Property SelectedIndex() As Integer
                Get
                    Return panel.SelectedIndex
                End Get

                Set(value As Integer)
                    panel.SelectedIndex = value
                End Set
            End Property

            ''' <summary>
            ''' Empties the list and clears Parent and Owner; a Parent of Nothing is what every
            ''' combo treats as closed.
            ''' </summary>
            Public Shadows Sub Hide()
                Application.RemoveMessageFilter(Me)
                panel.Clear()
                items = Nothing
                Owner = Nothing
                Parent = Nothing
                MyBase.Hide()
            End Sub

            Public Overloads Sub Show(ByVal parentCombo As ComboBox)
                Dim parentForm As System.Windows.Forms.Form = parentCombo.FindForm
                Dim isTopMost As Boolean = parentForm IsNot Nothing AndAlso parentForm.TopMost
                ' The popup follows the owner form's TopMost; topMostChanging is set around the
                ' change and reset in Finally even if setting TopMost throws.
                If isTopMost <> Me.TopMost Then
                    PopupContainer.topMostChanging = True
                    Try
                        Me.TopMost = isTopMost
                    Finally
                        PopupContainer.topMostChanging = False
                    End Try
                End If
                Me.Parent = parentCombo
                ' Item strings are captured now, so later changes to the combo's items need a
                ' fresh Show to appear.
                Dim allItems As List(Of Object) = parentCombo.itemList
                ReDim items(allItems.Count - 1)
                Dim i As Integer
                For i = 0 To items.Length - 1
                    items(i) = allItems(i).ToString
                Next

                panel.Reset(True)
                panel.CheckBoxes = parentCombo.CheckBoxes

                ' Row count limits come from MaxDropDownItems; with the default 6 they are 6 * 3 \
                ' 4 = 4 and 6.
                Dim popupBounds As Rectangle = GetBounds(parentCombo, items.Length, panel.ItemHeight, parentCombo.MaxDropDownItems * 3 \ 4, parentCombo.MaxDropDownItems, 0, 0)

                popupBounds.Width += parentCombo.ExtraDropdownWidth

                ' The extra pixel in height and the one-pixel inset of the panel leave room for
                ' the border drawn in OnPaint.
                popupBounds.Height += 1
                If Me.Bounds <> popupBounds Then
                    Me.Bounds = popupBounds
                    panel.Bounds = New Rectangle(1, 1, popupBounds.Width - 2, popupBounds.Height - 2)
                End If

                panel.AddItems(items)
                SetCheckBoxes()
                GotoFirstItem()
                panel.InvalidateGrid()
                MyBase.Show(parentCombo.FindForm)
                ' Removing before adding keeps a single registration of the filter when Show runs
                ' again while already shown.
                Application.RemoveMessageFilter(Me)
                Application.AddMessageFilter(Me)
            End Sub

            Public Sub SetCheckBoxes()
                ' Copies tick states row by row from the owner; items and checkedList have the
                ' same length while CheckBoxes is on.
                If Parent.CheckBoxes Then
                    For i As Integer = 0 To items.Length - 1
                        panel.ItemChecked(i) = Parent.checkedList(i)
                    Next
                End If
            End Sub

            Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
                MyBase.OnPaint(e)
                Using pen As New Pen(Settings.CurrentTheme.Colors.Controls.InputControl.Default.BorderColor)
                    e.Graphics.DrawRectangle(pen, New Rectangle(0, 0, Width - 1, Height - 1))
                End Using
            End Sub

            Public Sub GotoFirstItem()
                savedValue = Parent.Text
                ' In tick mode no row is preselected; otherwise the first row is, then the row
                ' matching the owner's text, ignoring case.
                If items.Length > 0 AndAlso Not Parent.CheckBoxes Then
                    panel.SelectedIndex = 0
                    panel.TopIndex = 0
                    Dim parentText As String = Parent.Text
                    If parentText.Length > 0 Then
                        For i As Integer = 0 To items.Length - 1
                            If String.Compare(items(i), parentText, StringComparison.OrdinalIgnoreCase) = 0 Then
                                panel.SelectedIndex = i
                                ' Scrolling to three quarters of a page beyond the match shows
                                ' rows below it; with 8 rows per page, a match at 10 ensures row
                                ' 16 is visible.
                                panel.EnsureVisible(i + panel.ItemsPerPage * 3 \ 4)
                                Exit For
                            End If
                        Next
                    End If
                End If
            End Sub

            Public Sub OnKeyDown(ByVal keyCode As Keys)
                Dim combo As ComboBox = Parent
                Select Case keyCode
                    Case Keys.Up
                        ' Up from the first row or from no selection drops the selection and
                        ' restores the saved text, and still raises SelectedIndexChanged.
                        If panel.SelectedIndex <= 0 Then
                            panel.SelectedIndex = -1
                            combo.SetText(savedValue)
                        Else
                            panel.SelectedIndex -= 1
                            panel.EnsureVisible(panel.SelectedIndex)
                            SetComboBoxToSelectedItem()
                        End If
                        combo.OnSelectedIndexChanged()
                    Case Keys.Down
                        ' The owner's current text is saved the first time Down moves into the
                        ' list, so Up can restore it later.
                        If panel.SelectedIndex = -1 Then savedValue = Parent.Text
                        ' Down stops at the last row and raises the event only when it moves.
                        If panel.SelectedIndex < items.Length - 1 Then
                            panel.SelectedIndex += 1
                            panel.EnsureVisible(panel.SelectedIndex)
                            SetComboBoxToSelectedItem()
                            combo.OnSelectedIndexChanged()
                        End If
                End Select
            End Sub

            Public Sub RemoveSelectedItem()
                ' Uses the popup's highlighted row, and removes that index from the panel, the
                ' owner's itemList and the string snapshot so the three stay aligned.
                Dim i As Integer = SelectedIndex
                panel.RemoveAt(i)
                Parent.itemList.RemoveAt(i)
                Dim remaining As New List(Of String)(items)
                remaining.RemoveAt(i)
                items = remaining.ToArray()
                ' After a row is removed, the same index selects the row that moved up into its
                ' place.
                popupList.SelectedIndex = i
            End Sub

            Private Sub panel_ItemCheck(ByVal sender As Object, ByVal e As ItemCheckEventArgs)
                Dim combo As ComboBox = Parent
                ' ItemCheck handlers run before the new state is stored, so checkedList still
                ' holds the old value while they run.
                combo.OnItemCheck(e)
                ' Any non-zero CheckState, Checked or Indeterminate, is stored as ticked.
                combo.checkedList(e.Index) = CUInt(e.NewValue) <> 0
            End Sub

            Private Sub panel_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs)
                ' Clicking outside a row gives index -1, which leaves everything else unchanged.
                panel.SelectedIndex = panel.GetHitInformation(e).ItemIndex
                If panel.SelectedIndex <> -1 Then
                    Dim combo As ComboBox = Parent
                    SetComboBoxToSelectedItem()
                    combo.OnSelectedIndexChanged()
                    ' A click closes the list only in single-select mode with AutoClose on; tick
                    ' mode stays open for more ticks.
                    If combo.AutoClose AndAlso Not combo.CheckBoxes Then
                        combo.ClosePopupListBox(True)
                    End If
                End If
            End Sub

            Private Sub SetComboBoxToSelectedItem()
                ' The owner's index is set directly; callers raise SelectedIndexChanged
                ' themselves.
                Parent.selectedItemIndex = panel.SelectedIndex
                If Not Parent.CheckBoxes Then
                    If Not Parent.AutoCompleteMultiValue Then
                        Parent.SetText(items(panel.SelectedIndex))
                    Else
                        ' Multi-value text replaces only the part after the last ";" and one
                        ' following space, so "Rock; Po" with Pop chosen becomes "Rock; Pop".
                        Dim locSep As Integer = Parent.Text.LastIndexOf(";"c)
                        If locSep = -1 Then
                            Parent.SetText(items(panel.SelectedIndex))
                        Else
                            If locSep < Parent.Text.Length - 1 AndAlso Parent.Text.Chars(locSep + 1) = " "c Then
                                locSep += 1
                            End If
                            Parent.SetText(Parent.Text.Substring(0, locSep + 1) & items(panel.SelectedIndex))
                        End If
                    End If
                Else
                    ' In tick mode the text comes from the ticks rather than from the highlighted
                    ' row.
                    Parent.SetTextFromCheckedItems()
                End If
            End Sub

            Private Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
                ' Wheel messages anywhere in the application go to the list while it is shown and
                ' are consumed, so other controls do not scroll.
                If m.Msg = Win32.WM_MOUSEWHEEL Then
                    panel.InvokeMouseWheel(m)
                    Return True
                End If
                ' Message 161 closes the list when it has an owner; the message is still passed
                ' on, because the function returns False.
                If m.Msg = 161 AndAlso Parent IsNot Nothing Then
                    Parent.ClosePopupListBox(False)
                End If
                Return False
            End Function
        End Class

    End Class

End Namespace
