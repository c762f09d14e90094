' A themed text input control that wraps an inner TextBoxBase in a Panel. It forwards the inner
' box's input events and raises its own TextChanged, Leave and TabKeyPressed events, which report
' what caused a change and the text before it. Edit masks reject typed characters and normalise
' assigned values. A mixed-values mode hides the inner box and paints a placeholder until the user
' clicks or tabs in. Autocomplete matches the typed text, or the semicolon-separated section under
' the caret, against an item list. It then either appends the first match inline or shows a popup
' shared by every instance, which rewrites the owner's text through SetAutoCompleteText.
Imports System.ComponentModel
Imports System.IO

Imports MusicBee.Media


Namespace Controls
   ''' <summary>
   ''' Focus, selection and text all live on textBoxControl. The panel's own TabStop is switched on
   ''' only while mixed values hide the inner box, so that Tab can land on the panel and OnEnter can
   ''' reveal the box.
   ''' </summary>
   Class TextBox
      Inherits Panel

#Region "Events"

      Public Delegate Sub LeaveEventHandler(ByVal sender As Object, ByVal e As TextChangedEventArgs)
      Public Delegate Sub TextChangedEventHandler(ByVal sender As Object, ByVal e As TextChangedEventArgs)
      Public Delegate Sub TabKeyPressedEventHandler(ByVal sender As Object, ByVal keyData As Keys)

      ''' <summary>
      ''' These shadow the Control events so subscribers get the change source and the previous text
      ''' from a TextChangedEventArgs, not plain EventArgs.
      ''' </summary>
      Public Shadows Event TextChanged As TextChangedEventHandler
      Public Shadows Event Leave As LeaveEventHandler
      ''' <summary>
      ''' Raised from ProcessDialogKey for Tab and Shift+Tab, before base navigation runs, with the
      ''' raw key data.
      ''' </summary>
      Public Event TabKeyPressed As TabKeyPressedEventHandler

#End Region


      ''' <summary>
      ''' One font line, plus DPI-scaled padding above and below, plus 2 px for the border. For
      ''' example, a 13 px font with DpiScaledPx(2) returning 2 gives 13 + 4 + 2 = 19.
      ''' </summary>
      Public Shared ReadOnly DefaultHeight As Integer

      Shared Sub New()
         DefaultHeight = Display.DefaultFontHeight + Display.DpiScaledPx(2) * 2 + 2
      End Sub

      ''' <summary>
      ''' Every inner-box handler is attached here, before Initialise parents the box, so none of
      ''' its events is missed. The panel's own TabStop starts off so that keyboard focus goes to
      ''' the inner box.
      ''' </summary>
      Public Sub New()
         MyBase.New(ControlClassId.Control)
         Me.EditMask = StandardEditMask.String
         Me.TextAlign = HorizontalAlignment.Left
         Me.Colors = Settings.CurrentTheme.Colors.Controls.InputControl
         Me.ScrollBarColors = Settings.CurrentTheme.Colors.Controls.ScrollBar
         Me.Padding = New Padding(Display.DpiScaledPx(2))
         Me.ShowBorders = True
         MyBase.Font = Fonts.Default
         MyBase.TabStop = False
         ' The panel scrolls in units of one text line, which matches AutoScrollHeight being a
         ' line count and OnScroll treating the scroll value as a line number.
         Me.verticalScrollItemHeight = Display.DefaultFontHeight
         textBoxControl.BorderStyle = System.Windows.Forms.BorderStyle.None
         textBoxControl.Font = Fonts.Default
         AddHandler textBoxControl.Click, AddressOf textBoxControl_Click
         AddHandler textBoxControl.KeyDown, AddressOf textBoxControl_KeyDown
         AddHandler textBoxControl.KeyPress, AddressOf textBoxControl_KeyPress
         AddHandler textBoxControl.KeyUp, AddressOf textBoxControl_KeyUp
         AddHandler textBoxControl.Validating, AddressOf textBoxControl_Validating
         AddHandler textBoxControl.MouseDown, AddressOf textBoxControl_MouseDown
         AddHandler textBoxControl.MouseClick, AddressOf textBoxControl_MouseClick
         AddHandler textBoxControl.MouseUp, AddressOf textBoxControl_MouseUp
         AddHandler textBoxControl.MouseWheel, AddressOf textBoxControl_MouseWheel
         AddHandler textBoxControl.TextChanged, AddressOf textBoxControl_TextChanged
         AddHandler textBoxControl.LostFocus, AddressOf textBoxControl_LostFocus
      End Sub

      ''' <summary>
      ''' Runs once, guarded by isInitialised. The font is copied to the inner box here, so a font
      ''' set on the panel before initialisation reaches it.
      ''' </summary>
      Public Overrides Sub Initialise()
         If Not Me.isInitialised Then
            Me.UpdateColors()
            Me.SuspendLayout()
            Me.Controls.Add(textBoxControl)

            ' Only multiline boxes, which the MultiLine setter gives a vertical panel scroll bar,
            ' run the base initialisation.
            If Me.MultiLine Then
               MyBase.Initialise()
            End If

            Me.isInitialised = True
            textBoxControl.Font = Me.Font

            ' EditMask is read only here, so the password character is applied only if the mask is
            ' already Password when Initialise first runs.
            If Me.EditMask = StandardEditMask.Password Then
               textBoxControl.PasswordChar = "l"c
            End If

            ' Sizing happens while layout is suspended, and layout resumes without forcing an
            ' immediate pass.
            Me.RefitControls()
            Me.ResumeLayout(False)
         End If
      End Sub

      ''' <summary>
      ''' Colours are looked up by the current element state. The panel and the inner box share the
      ''' back colour so the padding area matches the text area.
      ''' </summary>
      Public Overrides Sub UpdateColors()
         Dim element As ColorElement = Me.Colors(Me.elementState)
         Me.BorderColor = element.BorderColor
         Me.BackColor = element.BackColor
         textBoxControl.BackColor = element.BackColor
         textBoxControl.ForeColor = element.ForeColor
      End Sub

      ''' <summary>
      ''' A single-line box has its height forced to DefaultHeight, while a multiline box scales its
      ''' whole rectangle. The selector button is then re-anchored to the new right edge.
      ''' </summary>
      Public Overrides Sub ScaleToFont()
         If Me.MultiLine Then
            Me.Bounds = Display.GetFontScaledRectangle(Me.Bounds)
         Else
            Me.Bounds = Display.GetFontScaledRectangle(Me.Bounds, TextBox.DefaultHeight)
         End If

         If Me.Selector IsNot Nothing Then
            Me.Selector.Location = New Point(Me.Width - Display.IconSize - 3, 1)
         End If

         If Not Me.isInitialised Then
            Me.Initialise()
         End If
      End Sub

#Region "Properties"

      ''' <summary>
      ''' 19 px matches DefaultHeight at the default font size, as in the worked example on
      ''' DefaultHeight.
      ''' </summary>
      Protected Overrides ReadOnly Property DefaultSize As Size
         Get
            Return New Size(100, 19)
         End Get
      End Property

      <DefaultValue(True)> _
      Public Shadows Property ShowBorders As Boolean
         Get
            Return MyBase.ShowBorders
         End Get
         Set(ByVal value As Boolean)
            MyBase.ShowBorders = value
         End Set
      End Property

      <DefaultValue(GetType(StandardEditMask), "String")> _
      Public Property EditMask As StandardEditMask

      ''' <summary>
      ''' Reports the inner box, because the panel itself holds focus only briefly in mixed-values
      ''' mode.
      ''' </summary>
      <Browsable(False)> _
      Public ReadOnly Property IsFocused As Boolean
         Get
            Return textBoxControl.Focused
         End Get
      End Property

      ''' <summary>
      ''' Shadows the panel's TabStop so callers control the inner box. MyBase.TabStop is managed
      ''' separately for the mixed-values case.
      ''' </summary>
      <DefaultValue(True)> _
      Public Shadows Property TabStop As Boolean
         Get
            Return textBoxControl.TabStop
         End Get
         Set(ByVal value As Boolean)
            textBoxControl.TabStop = value
         End Set
      End Property

      <Browsable(True)> _
      <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
      Public Overrides Property Text As String
         Get
            Return textBoxControl.Text
         End Get
         Set(ByVal value As String)
            ' Goes through SetText with Assignment so the TextChanged handler treats the new value
            ' as the baseline and not as user input.
            SetText(value, TextChangeSource.Assignment)
         End Set
      End Property

      ''' <summary>
      ''' The source is recorded before the inner text is written, because the inner TextChanged
      ''' event fires during that write and reads textChangedBy.
      ''' </summary>
      Public Sub SetText(ByVal value As String, ByVal changedBy As TextChangeSource)
         Me.textChangedBy = changedBy

         Select Case Me.EditMask
            ' Empty text is kept. A four-digit number such as "2019", or anything
            ' DateTime.TryParse accepts, is kept verbatim. Any other text, such as "abc", clears
            ' the box.
            Case StandardEditMask.Date
               If value.Length = 0 Then
                  textBoxControl.Text = value
               Else
                  Dim d As DateTime = DateTime.MinValue
                  Dim year As Integer = 0
                  If (value.Length = 4 AndAlso Integer.TryParse(value, year)) OrElse DateTime.TryParse(value, d) Then
                     textBoxControl.Text = value
                  Else
                     textBoxControl.Text = ""
                  End If
               End If
            ' An unparseable value becomes "0" because TryParse leaves d at 0. A parsed value is
            ' re-rendered, so "1.50" shows as "1.5" under a culture with a dot separator.
            Case StandardEditMask.Double
               If value.Length = 0 Then
                  textBoxControl.Text = value
               Else
                  Dim d As Double = 0.0
                  Double.TryParse(value, d)
                  textBoxControl.Text = d.ToString()
               End If
            ' As with Double, "12x" fails to parse and shows as "0", while "007" shows as "7".
            Case StandardEditMask.Integer
               If value.Length = 0 Then
                  textBoxControl.Text = value
               Else
                  Dim i As Integer = 0
                  Integer.TryParse(value, i)
                  textBoxControl.Text = i.ToString()
               End If
            Case Else
               textBoxControl.Text = If(value Is Nothing, "", value)
         End Select

         ' Any assignment reveals the inner box and removes the panel's tab stop. The mixed-values
         ' flag itself is cleared by the TextChanged handler.
         textBoxControl.Visible = True
         MyBase.TabStop = False

         ' Multiline boxes are scrolled back to the top after new text is assigned.
         If Me.MultiLine Then
            Me.AutoScrollPosition = New Point(0, 0)
         End If
      End Sub

      ''' <summary>
      ''' Switching mixed values on hides the inner box and makes the panel a tab stop, so focus can
      ''' reach the panel and OnEnter can reveal the box. Invalidate makes OnPaint draw or remove
      ''' the placeholder.
      ''' </summary>
      Public Overrides Property MixedValues As Boolean
         Get
            Return Me.hasMixedValues
         End Get
         Set(ByVal value As Boolean)
            If value <> Me.hasMixedValues Then
               Me.hasMixedValues = value
               textBoxControl.Visible = Not Me.hasMixedValues
               MyBase.TabStop = Me.hasMixedValues
               Me.Invalidate()
            End If
         End Set
      End Property

      ''' <summary>
      ''' The inner TextChanged handler is detached during the write so that autocomplete text does
      ''' not run matching again. The event is then raised directly as a User change. textBefore is
      ''' left untouched.
      ''' </summary>
      Private Sub SetAutoCompleteText(ByVal value As String)
         Me.textChangedBy = TextChangeSource.User
         RemoveHandler textBoxControl.TextChanged, AddressOf textBoxControl_TextChanged
         textBoxControl.Text = value
         RaiseEvent TextChanged(Me, New TextChangedEventArgs(Me.textChangedBy, Me.textBefore, textBoxControl.Text))
         AddHandler textBoxControl.TextChanged, AddressOf textBoxControl_TextChanged
      End Sub

      <Browsable(False)> _
      <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
      Public Property DisableAutoComplete As Boolean
         Get
            Return Me.isAutoCompleteDisabled
         End Get
         Set(ByVal value As Boolean)
            ' Disabling autocomplete hides the shared popup, whichever box currently owns it.
            Me.isAutoCompleteDisabled = value
            If Me.isAutoCompleteDisabled Then
               CloseAutoComplete()
            End If
         End Set
      End Property

      <DefaultValue(GetType(HorizontalAlignment), "Left")> _
      Public Property TextAlign As HorizontalAlignment

      <DefaultValue(32767)> _
      Public Property MaxLength As Integer
         Get
            Return textBoxControl.MaxLength
         End Get
         Set(ByVal value As Integer)
            textBoxControl.MaxLength = value
         End Set
      End Property

      <DefaultValue(GetType(Padding), "2,2,2,2")> _
      Public Shadows Property Padding As Padding
         Get
            Return MyBase.Padding
         End Get
         Set(ByVal value As Padding)
            MyBase.Padding = value
         End Set
      End Property

      ''' <summary>
      ''' The panel itself is kept enabled, and "disabled" is stored in isActive, which makes the
      ''' inner box read-only. OnEnabledChanged is raised by hand because the base Enabled value
      ''' never changes. The comparison is against isActive, not the base flag.
      ''' </summary>
      Public Overrides Property Enabled As Boolean
         Get
            Return MyBase.Enabled AndAlso Me.isActive
         End Get
         Set(ByVal value As Boolean)
            If value <> Me.isActive Then
               Me.isActive = value
               If Me.Selector IsNot Nothing Then
                  Me.Selector.Enabled = value
               End If
               textBoxControl.ReadOnly = Not value OrElse Me.isReadOnly
               MyBase.Enabled = True
               MyBase.OnEnabledChanged(EventArgs.Empty)
            End If
         End Set
      End Property

      <DefaultValue(False)>
      Public Property [ReadOnly] As Boolean
         Get
            Return Me.isReadOnly
         End Get
         Set(ByVal value As Boolean)
            ' The inner box is read-only whenever this flag is set or the control is inactive.
            ' OnEnabledChanged is raised because GetEnabledState also depends on isReadOnly.
            If value <> Me.isReadOnly Then
               Me.isReadOnly = value
               textBoxControl.ReadOnly = value OrElse Not Me.isActive
               MyBase.OnEnabledChanged(EventArgs.Empty)
            End If
         End Set
      End Property

      Public Shadows Property ContextMenuStrip As ContextMenuStrip
         Get
            Return textBoxControl.ContextMenuStrip
         End Get
         Set(ByVal value As ContextMenuStrip)
            textBoxControl.ContextMenuStrip = value
         End Set
      End Property

      <DefaultValue(False)> _
      Public Property MultiLine As Boolean
         Get
            Return textBoxControl.Multiline
         End Get
         Set(ByVal value As Boolean)
            ' Turning multiline on also enables Return and word wrap, gives the panel a
            ' permanently visible vertical scroll bar, and sizes the scroll range to the current
            ' line count.
            textBoxControl.Multiline = value
            textBoxControl.AcceptsReturn = value
            textBoxControl.WordWrap = value
            If value Then
               MyBase.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
               MyBase.AutoHideScrollBars = False
               MyBase.AutoScrollHeight = Win32.GetNumberOfLines(textBoxControl)
            End If
         End Set
      End Property

      <Browsable(False)> _
      Public ReadOnly Property FirstLineNumber As Integer
         Get
            Return Win32.GetFirstVisibleLineNumber(textBoxControl)
         End Get
      End Property

      <Browsable(False)> _
      <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
      Public Property SelectionStart As Integer
         Get
            Return textBoxControl.SelectionStart
         End Get
         Set(ByVal value As Integer)
            textBoxControl.SelectionStart = value
         End Set
      End Property

      <Browsable(False)> _
      <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
      Public Property SelectionLength As Integer
         Get
            Return textBoxControl.SelectionLength
         End Get
         Set(ByVal value As Integer)
            textBoxControl.SelectionLength = value
         End Set
      End Property

      ''' <summary>
      ''' Replacing the selection counts as the user's typing, so the Leave event reports it.
      ''' </summary>
      Public Property SelectedText As String
         Get
            Return textBoxControl.SelectedText
         End Get
         Set(ByVal value As String)
            Me.textChangedBy = TextChangeSource.User
            textBoxControl.SelectedText = value
         End Set
      End Property

#End Region

#Region "Public Methods"

      Public Sub SelectAll()
         textBoxControl.SelectAll()
      End Sub

      Public Shadows Sub [Select]()
         textBoxControl.Select()
      End Sub

      Public Shadows Sub [Select](ByVal start As Integer, ByVal length As Integer)
         textBoxControl.Select(start, length)
      End Sub

      Public Overrides Sub Focus()
         textBoxControl.Focus()
      End Sub

      ''' <summary>
      ''' The first call creates the array. Later values are appended only if Array.IndexOf, which
      ''' compares case-sensitively, finds no equal string, so "Rock" and "rock" can both be kept.
      ''' The array is re-sorted ignoring case, and that order decides which match comes first.
      ''' </summary>
      Public Sub AddAutoCompleteItem(ByVal value As String)
         If Me.AutoCompleteItems Is Nothing Then
            Me.AutoCompleteItems = New String() {value}
         ElseIf Array.IndexOf(Me.AutoCompleteItems, value) = -1 Then
            Array.Resize(Me.AutoCompleteItems, Me.AutoCompleteItems.Length + 1)
            Me.AutoCompleteItems(Me.AutoCompleteItems.Length - 1) = value
            Array.Sort(Me.AutoCompleteItems, StringComparer.OrdinalIgnoreCase)
         End If
      End Sub

      ''' <summary>
      ''' Lets outside code pass a key to the popup while it is shown and owned. It returns True
      ''' when the key was passed on, whichever box owns the popup.
      ''' </summary>
      Public Function AutoCompleteKeyDown(ByVal e As KeyEventArgs) As Boolean
         If TextBox.autoComplete Is Nothing OrElse TextBox.autoComplete.Owner Is Nothing OrElse Not TextBox.autoComplete.Visible Then
            Return False
         End If

         TextBox.autoComplete.OnKeyDown(e)
         Return True
      End Function

      ''' <summary>
      ''' Scrolls the inner box by line number, then makes the caret visible.
      ''' </summary>
      Public Sub ScrollToLine(ByVal lineNumber As Integer)
         Win32.ScrollToLine(textBoxControl, lineNumber)
         textBoxControl.ScrollToCaret()
      End Sub

#End Region


#Region "Private Methods"

      ''' <summary>
      ''' Before initialisation the inner box is not yet a child, so refitting is skipped until
      ''' Initialise does it.
      ''' </summary>
      Protected Overrides Sub OnLayoutSizeChanged()
         MyBase.OnLayoutSizeChanged()
         If Me.isInitialised Then
            Me.RefitControls()
            Me.Invalidate()
         End If
      End Sub

      ''' <summary>
      ''' The inner box fills the padded display rectangle. A single-line box keeps the fixed
      ''' DefaultHeight, so it sits at the top padding. Scroll settings and the selector are
      ''' refreshed only when the bounds actually change.
      ''' </summary>
      Private Sub RefitControls()
         Me.SetClientRectangle(Nothing)
         Dim newBounds As Rectangle = Me.GetDisplayRectangle(Me.Padding)
         If Not Me.MultiLine Then
            newBounds.Height = TextBox.DefaultHeight
         End If

         If newBounds <> textBoxControl.Bounds Then
            textBoxControl.Bounds = newBounds
            Me.SetScrollBarConfiguration()
            If Me.Selector IsNot Nothing Then
               Me.Selector.Location = New Point(Me.Width - Display.IconSize - 3, 1)
            End If
         End If
      End Sub

      ''' <summary>
      ''' AutoScrollHeight is measured in text lines and is written only when the line count
      ''' differs.
      ''' </summary>
      Private Sub SetScrollBarConfiguration()
         If Me.MultiLine Then
            Dim newScrollBarHeight As Integer = Win32.GetNumberOfLines(textBoxControl)
            If newScrollBarHeight <> MyBase.AutoScrollHeight Then
               MyBase.AutoScrollHeight = newScrollBarHeight
            End If
         End If
      End Sub

      ''' <summary>
      ''' Enter counts as an input key for all three text control kinds. Any other control type
      ''' returns False.
      ''' </summary>
      Public Shared Function IsTextBoxInputKey(ByVal control As Control, ByVal key As Keys) As Boolean
         If TypeOf control Is TextBox Then
            Return key = Keys.Enter OrElse DirectCast(control, TextBox).textBoxControl.IsTextBoxInputKey(key)
         End If
         If TypeOf control Is TextBoxBase Then
            Return key = Keys.Enter OrElse DirectCast(control, TextBoxBase).IsTextBoxInputKey(key)
         End If
         If TypeOf control Is ComboTextBoxBase Then
            Return key = Keys.Enter OrElse DirectCast(control, ComboTextBoxBase).IsTextBoxInputKey(key)
         End If
         Return False
      End Function

      ''' <summary>
      ''' When navigation is disabled, Ctrl and Alt combinations are sent from ProcessDialogKey to
      ''' the KeyDown handler, and Ctrl+A no longer selects all.
      ''' </summary>
      Public Sub SetNavigationEnabled(ByVal enabled As Boolean)
         Me.disableNavigation = Not enabled
      End Sub

      ''' <summary>
      ''' The right padding grows by the icon width plus 4 scaled px so the inner box stops short of
      ''' the button. The button sits 3 px from the right edge and 1 px from the top, and is 4 px
      ''' shorter than DefaultHeight.
      ''' </summary>
      Public Sub EnableSelectorButton(ByVal clickHandler As EventHandler)
         MyBase.Padding = New Padding(Display.DpiScaledPx(2), Display.DpiScaledPx(2), Display.IconSize + Display.DpiScaledPx(4), Display.DpiScaledPx(2))
         Me.Selector = New SelectorButton(New Rectangle(Me.Width - Display.IconSize - 3, 1, Display.IconSize, TextBox.DefaultHeight - 4))
         Me.Selector.Enabled = Me.Enabled
         Me.Selector.Initialise()
         Me.Controls.Add(Me.Selector)
         AddHandler Me.Selector.Click, clickHandler
         Me.Selector.BringToFront()
      End Sub

#End Region

#Region "Event Handlers"

      ''' <summary>
      ''' A read-only box counts as not enabled for the colour state, even though it can still take
      ''' focus.
      ''' </summary>
      Protected Overrides Function GetEnabledState() As Boolean
         Return Me.Enabled AndAlso Me.isActive AndAlso Not Me.isReadOnly
      End Function

      ''' <summary>
      ''' Invalidate(True) repaints the children too, so the inner box picks up the new colours.
      ''' </summary>
      Protected Overrides Sub OnElementStateChanged()
         MyBase.OnElementStateChanged()
         Me.UpdateColors()
         Me.Invalidate(True)
      End Sub

      ''' <summary>
      ''' The background is cleared with the inner box's colour. In mixed-values mode a placeholder
      ''' is drawn inside the inner box's bounds: "-" when the control is narrower than a
      ''' font-scaled 60 px, otherwise Win32Control.mixedText, with a different argument passed to
      ''' Colors.Default for each case. It is vertically centred for a single line and top-aligned
      ''' for multiline.
      ''' </summary>
      Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
         e.Graphics.Clear(textBoxControl.BackColor)
         If Me.hasMixedValues Then
            TextRendering.DrawText(e.Graphics, If(MyBase.Width < Display.GetFontScaledWidth(60), "-", Win32Control.mixedText), _
                                   Fonts.[Default], Me.Colors.[Default](If(MyBase.Width < Display.GetFontScaledWidth(60), 0.6, 0.4)), Me.textBoxControl.Bounds, _
                                   If(Not Me.MultiLine, ContentAlignment.MiddleLeft, ContentAlignment.TopLeft), _
                                   If(Not Me.MultiLine, TextPaddingStyle.None, TextPaddingStyle.Standard), _
                                   TextTrimStyle.[Clip])
         End If
      End Sub

      ''' <summary>
      ''' The panel's scroll value is a line number, and it is passed straight to the inner box.
      ''' </summary>
      Protected Overrides Sub OnScroll(ByVal e As PanelScrollEventArgs)
         Win32.ScrollToLine(textBoxControl, e.NewValue)
      End Sub

      ''' <summary>
      ''' Shared because there is one popup for all instances. It hides the popup no matter which
      ''' box opened it.
      ''' </summary>
      Private Shared Sub CloseAutoComplete()
         If TextBox.autoComplete IsNot Nothing Then
            TextBox.autoComplete.Hide()
         End If
      End Sub

      ''' <summary>
      ''' The text on entry becomes the baseline that Leave and TextChanged report as textBefore. In
      ''' mixed-values mode, entering the panel reveals the inner box and moves focus into it.
      ''' </summary>
      Protected NotOverridable Overrides Sub OnEnter(ByVal e As EventArgs)
         MyBase.OnEnter(e)
         Me.textBefore = textBoxControl.Text
         If Me.hasMixedValues Then
            MyBase.TabStop = False
            textBoxControl.Visible = True
            textBoxControl.Focus()
         End If
      End Sub

      ''' <summary>
      ''' Reports the text on entry and the text on exit, then resets the baseline. Base OnLeave is
      ''' not called, so only this class's Leave event is raised.
      ''' </summary>
      Protected NotOverridable Overrides Sub OnLeave(ByVal e As EventArgs)
         RaiseEvent Leave(Me, New TextChangedEventArgs(Me.textChangedBy, Me.textBefore, textBoxControl.Text))
         Me.textBefore = textBoxControl.Text
      End Sub

      ''' <summary>
      ''' A click on the panel itself while mixed values hide the inner box reveals and focuses the
      ''' box, just as tabbing in does.
      ''' </summary>
      Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
         MyBase.OnMouseDown(e)
         If Me.hasMixedValues Then
            MyBase.TabStop = False
            textBoxControl.Visible = True
            textBoxControl.Focus()
         End If
      End Sub

      ''' <summary>
      ''' Losing focus closes the popup. In mixed-values mode the inner box is hidden again and the
      ''' panel becomes the tab stop. The popup's Show detaches this handler while it takes focus,
      ''' so showing the popup does not close it.
      ''' </summary>
      Private Sub textBoxControl_LostFocus(ByVal sender As Object, ByVal e As EventArgs)
         CloseAutoComplete()

         If Me.hasMixedValues Then
            MyBase.TabStop = True
            textBoxControl.Visible = False
         End If
      End Sub

      Private Sub textBoxControl_Click(ByVal sender As Object, ByVal e As EventArgs)
         MyBase.OnClick(e)
      End Sub

      ''' <summary>
      ''' Any key marks the following change as the user's. lastKeyCharPressed is cleared here, so
      ''' keys that produce no KeyPress, such as arrows and Delete, leave it null, which blocks
      ''' Append-mode completion.
      ''' </summary>
      Private Sub textBoxControl_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
         Me.textChangedBy = TextChangeSource.User
         Me.lastKeyCharPressed = ControlChars.NullChar
         ' In a single-line box, Up and Down never move the caret. They go to the popup when one
         ' is owned, and otherwise to the panel's KeyDown subscribers.
         If (e.KeyCode = Keys.Down OrElse e.KeyCode = Keys.Up) AndAlso Not Me.MultiLine Then
            e.Handled = True
            e.SuppressKeyPress = True
            If TextBox.autoComplete Is Nothing OrElse TextBox.autoComplete.Owner Is Nothing Then
               MyBase.OnKeyDown(e)
            Else
               TextBox.autoComplete.OnKeyDown(e)
            End If
         ElseIf e.Control AndAlso e.KeyCode = Keys.A AndAlso Not e.Alt AndAlso Not e.Shift AndAlso Not Me.disableNavigation Then
            textBoxControl.SelectAll()
            e.Handled = True
            e.SuppressKeyPress = True
         ElseIf Me.AutoCompleteMultiValue Then
            Dim selStart As Integer = Me.SelectionStart
            ' Closes the popup when the caret would cross a semicolon. With "rock; pop": Left at 5
            ' sees ";" at 4; Right at 4 sees ";" at 4; Home at 6 finds ";" before the caret; End
            ' at 2 finds ";" after it.
            If (e.KeyCode = Keys.Left AndAlso selStart > 1 AndAlso Me.Text(selStart - 1) = ";"c) OrElse (e.KeyCode = Keys.Right AndAlso selStart + Me.SelectionLength < Me.Text.Length - 1 AndAlso Me.Text(selStart + Me.SelectionLength) = ";"c) OrElse (e.KeyCode = Keys.Home AndAlso Me.Text.IndexOf(";"c, 0, selStart) <> -1) OrElse (e.KeyCode = Keys.[End] AndAlso Me.Text.IndexOf(";"c, selStart) <> -1) Then
               CloseAutoComplete()
            End If
            MyBase.OnKeyDown(e)
         Else
            MyBase.OnKeyDown(e)
         End If
      End Sub

      ''' <summary>
      ''' Printable characters are remembered for Append mode, and control characters are stored as
      ''' null. Setting Handled drops the character. Control characters always pass, so Backspace
      ''' and Ctrl shortcuts keep working.
      ''' </summary>
      Private Sub textBoxControl_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
         Me.lastKeyCharPressed = If(Char.IsControl(e.KeyChar), ControlChars.NullChar, e.KeyChar)
         Select Case Me.EditMask
            Case StandardEditMask.Integer
               If Not Char.IsNumber(e.KeyChar) AndAlso Not Char.IsControl(e.KeyChar) Then
                  e.Handled = True
               End If
            Case StandardEditMask.Double
               If Not Char.IsNumber(e.KeyChar) AndAlso Not Char.IsControl(e.KeyChar) AndAlso e.KeyChar <> "."c Then
                  e.Handled = True
               End If
            Case StandardEditMask.[Date]
               If Not Char.IsLetterOrDigit(e.KeyChar) AndAlso e.KeyChar <> "/"c AndAlso e.KeyChar <> "-"c AndAlso e.KeyChar <> ":"c AndAlso Not Char.IsControl(e.KeyChar) Then
                  e.Handled = True
               End If
            Case StandardEditMask.Time
               If Not Char.IsNumber(e.KeyChar) AndAlso e.KeyChar <> ":"c AndAlso Not Char.IsControl(e.KeyChar) Then
                  e.Handled = True
               End If
            Case StandardEditMask.FilePath
               ' Rejects the platform's invalid path characters plus "*" and "?". FileName also
               ' rejects ":", "/" and "\".
               If Not Char.IsControl(e.KeyChar) AndAlso Array.IndexOf(invalidFilePathChars, e.KeyChar) <> -1 Then
                  e.Handled = True
               End If
            Case StandardEditMask.FileName
               If Not Char.IsControl(e.KeyChar) AndAlso (Array.IndexOf(invalidFilePathChars, e.KeyChar) <> -1 OrElse e.KeyChar = ":"c OrElse e.KeyChar = "/"c OrElse e.KeyChar = "\"c) Then
                  e.Handled = True
               End If
         End Select
         MyBase.OnKeyPress(e)
      End Sub

      ''' <summary>
      ''' After a key moves the caret in a multiline box, the panel's scroll position is synced to
      ''' the inner box's first visible line.
      ''' </summary>
      Private Sub textBoxControl_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs)
         If Me.MultiLine Then
            Me.HidePopupScrollBar()
            Me.AutoScrollPosition = New Point(0, Win32.GetFirstVisibleLineNumber(textBoxControl))
         End If
         MyBase.OnKeyUp(e)
      End Sub

      ''' <summary>
      ''' Inner-box validation and mouse events are re-raised as the panel's own, so subscribers to
      ''' this control see them.
      ''' </summary>
      Private Sub textBoxControl_Validating(ByVal sender As Object, ByVal e As CancelEventArgs)
         MyBase.OnValidating(e)
      End Sub

      Private Sub textBoxControl_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs)
         MyBase.OnMouseClick(e)
      End Sub

      ''' <summary>
      ''' A mouse press is not forwarded. It only marks the next change, such as a drag-drop or a
      ''' context-menu paste, as the user's.
      ''' </summary>
      Private Sub textBoxControl_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
         Me.textChangedBy = TextChangeSource.User
      End Sub

      Private Sub textBoxControl_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
         MyBase.OnMouseUp(e)
      End Sub

      Private Sub textBoxControl_MouseWheel(ByVal sender As Object, ByVal e As MouseEventArgs)
         MyBase.OnMouseWheel(e)
      End Sub

      ''' <summary>
      ''' Every text change updates the scroll range, raises TextChanged and clears the mixed-values
      ''' flag. An assignment becomes the new baseline. A user edit, when items exist and
      ''' autocomplete is enabled, goes on to matching.
      ''' </summary>
      Private Sub textBoxControl_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
         Me.SetScrollBarConfiguration()
         RaiseEvent TextChanged(Me, New TextChangedEventArgs(Me.textChangedBy, Me.textBefore, textBoxControl.Text))
         Me.hasMixedValues = False
         If Me.textChangedBy = TextChangeSource.Assignment Then
            Me.textBefore = textBoxControl.Text
         ElseIf Me.textChangedBy = TextChangeSource.User AndAlso Me.AutoCompleteItems IsNot Nothing AndAlso Not Me.DisableAutoComplete Then
            Dim value As String = Me.Text
            Dim sectionStartIndex As Integer
            Dim selStart As Integer = Me.SelectionStart
            Dim sectionEndIndex As Integer
            ' In a single-value box the whole text is searched. In multi-value mode only the
            ' section around the caret is searched: from just after the previous ";" (skipping
            ' spaces) to the next ";". For "rock; po" with the caret at 8, the section runs from 6
            ' to 8 and value is "po".
            If Not Me.AutoCompleteMultiValue Then
               sectionStartIndex = 0
               sectionEndIndex = value.Length
            Else
               If selStart <= 1 Then
                  sectionStartIndex = 0
               Else
                  sectionStartIndex = value.LastIndexOf(";"c, selStart - 1) + 1
                  While sectionStartIndex < value.Length AndAlso Char.IsWhiteSpace(value(sectionStartIndex))
                     sectionStartIndex += 1
                  End While
               End If
               sectionEndIndex = value.IndexOf(";"c, selStart)
               If sectionEndIndex = -1 Then
                  sectionEndIndex = value.Length
               End If
               value = value.Substring(sectionStartIndex, sectionEndIndex - sectionStartIndex).TrimStart()
            End If
            ' Nothing is matched when the section is empty or the caret is at its start.
            If value.Length > 0 AndAlso selStart > sectionStartIndex Then
               Dim matchNames As Boolean = Me.AutoCompleteNames
               Dim candidates As String() = Me.AutoCompleteItems
               Dim matches As New List(Of String)
               Dim i As Integer = 0
               ' Prefix matches, ignoring case, come first in item order. Word search then adds
               ' items where " " & value appears after position 0, so "po" finds "Synth pop". Name
               ' matching adds items whose comparable value starts with value but whose raw text
               ' does not.
               While i <= candidates.Length - 1
                  If candidates(i).StartsWith(value, StringComparison.OrdinalIgnoreCase) Then
                     matches.Add(candidates(i))
                  End If
                  i += 1
               End While
               If Me.AutoCompleteWordSearch Then
                  Dim wordStart As String = " " & value
                  i = 0
                  While i <= candidates.Length - 1
                     If candidates(i).IndexOf(wordStart, StringComparison.OrdinalIgnoreCase) > 0 Then
                        matches.Add(candidates(i))
                     End If
                     i += 1
                  End While
               End If
               If matchNames Then
                  i = 0
                  While i <= candidates.Length - 1
                     If Not candidates(i).StartsWith(value, StringComparison.OrdinalIgnoreCase) AndAlso MediaFileComparer.GetComparableValue(candidates(i)).StartsWith(value, StringComparison.OrdinalIgnoreCase) Then
                        matches.Add(candidates(i))
                     End If
                     i += 1
                  End While
               End If
               If matches.Count = 0 Then
                  CloseAutoComplete()
               Else
                  ' Append mode never shows the popup. It completes inline only when the caret is
                  ' at the end, the last key was printable (so Backspace does not re-append) and
                  ' the first match starts with the section.
                  If Me.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Append Then
                     CloseAutoComplete()

                     If selStart = textBoxControl.TextLength AndAlso Me.lastKeyCharPressed <> ControlChars.NullChar AndAlso matches(0).StartsWith(value, StringComparison.OrdinalIgnoreCase) Then
                        ' strings may differ in case, e.g. "male singer" <-> "Male Singer"
                        RemoveHandler textBoxControl.TextChanged, AddressOf textBoxControl_TextChanged

                        ' Typed characters are kept and only the rest of the match is added. For
                        ' "ma" against "Male Singer", the text becomes "male Singer" and the
                        ' selection covers "le Singer" (start 2, length 9).
                        textBoxControl.Text = textBoxControl.Text.Substring(0, selStart) & matches(0).Substring(selStart - sectionStartIndex)
                        RaiseEvent TextChanged(Me, New TextChangedEventArgs(Me.textChangedBy, Me.textBefore, textBoxControl.Text))
                        textBoxControl.Select(selStart, matches(0).Length + sectionStartIndex - selStart)

                        AddHandler textBoxControl.TextChanged, AddressOf textBoxControl_TextChanged

                        Exit Sub
                     End If
                  Else
                     ' LostFocus is detached while the popup is shown, because showing it moves
                     ' focus away and back. The popup is created once and reused. Holding Delete
                     ' or Backspace turns off auto-append, so a deletion is not immediately
                     ' refilled.
                     RemoveHandler textBoxControl.LostFocus, AddressOf textBoxControl_LostFocus
                     If TextBox.autoComplete Is Nothing Then
                        TextBox.autoComplete = New AutoCompletePopup
                     End If
                     TextBox.autoComplete.Show(Me, value, sectionStartIndex, sectionEndIndex, matches, Win32.IsKeyDown(Keys.[Delete]) OrElse Win32.IsKeyDown(Keys.Back), Me.AutoCompleteExtraWidth)
                     AddHandler textBoxControl.LostFocus, AddressOf textBoxControl_LostFocus
                  End If
               End If
            End If
         End If
      End Sub

      ''' <summary>
      ''' With navigation disabled, Ctrl and Alt combinations are treated as typing and consumed.
      ''' Enter and Escape close a popup that does not auto-close and are then swallowed. Tab still
      ''' raises TabKeyPressed before normal navigation.
      ''' </summary>
      Protected Overrides Function ProcessDialogKey(ByVal keyData As Keys) As Boolean
         If Me.disableNavigation AndAlso ((keyData And Keys.Control) = Keys.Control OrElse (keyData And Keys.Alt) = Keys.Alt) Then
            textBoxControl_KeyDown(Me, New KeyEventArgs(keyData))
            Return True
         End If

         If keyData = Keys.Enter OrElse keyData = Keys.Escape Then
            If TextBox.autoComplete IsNot Nothing AndAlso TextBox.autoComplete.Owner IsNot Nothing AndAlso Not TextBox.autoComplete.AutoClose Then
               CloseAutoComplete()
               Return True
            End If
         End If

         If keyData = Keys.Tab OrElse keyData = (Keys.Tab Or Keys.Shift) Then
            RaiseEvent TabKeyPressed(Me, keyData)
         End If

         Return MyBase.ProcessDialogKey(keyData)
      End Function

      Protected NotOverridable Overrides Sub WndProc(ByRef m As Message)
         ' Once a popup has been created, wheel messages sent to the panel scroll its list and do
         ' not reach the base handler.
         If m.Msg = Win32.WM_MOUSEWHEEL AndAlso TextBox.autoComplete IsNot Nothing Then
            TextBox.autoComplete.InvokeMouseWheel(m)
         Else
            MyBase.WndProc(m)
         End If
      End Sub

#End Region

#Region "Private Class"

      ''' <summary>
      ''' One shared instance serves every TextBox, and currentTextBox points to the box it is
      ''' currently editing. Owner is cleared in Hide, which is how the owning TextBox sees the
      ''' popup as closed. The message filter is registered only while the popup is shown.
      ''' </summary>
      Private NotInheritable Class AutoCompletePopup
         Inherits PopupContainer
         Implements IMessageFilter

         ''' <summary>
         ''' Copied from the owner on each Show. When it is False, Enter or Escape in the owner
         ''' closes the popup.
         ''' </summary>
         Public AutoClose As Boolean
         Private ReadOnly itemList As New ListView
         ''' <summary>
         ''' Text and selection saved by the first Down press, restored when Up is pressed on the
         ''' first row.
         ''' </summary>
         Private savedValue As String
         Private savedSelectionStart As Integer
         Private savedSelectionLength As Integer
         Private currentTextBox As TextBox
         Private items As String()

         Public Sub New()
            SuspendLayout()

            ' Colours are taken from the theme once, when the popup is first created.
            BackColor = Settings.CurrentTheme.Colors.Controls.InputControl.[Default].BackColor
            ForeColor = Settings.CurrentTheme.Colors.Controls.InputControl.[Default].ForeColor
            itemList.Columns = New ListView.ColumnHeader() {New ListView.ColumnHeader}
            itemList.Initialise(True, 0)
            Controls.Add(itemList)

            ResumeLayout()

            AddHandler itemList.MouseClick, AddressOf itemList_MouseClick
         End Sub

         ''' <summary>
         ''' Removes the filter so the application stops routing messages to a disposed popup.
         ''' </summary>
         Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Me.messageFilterActive Then
               Me.messageFilterActive = False
               Application.RemoveMessageFilter(Me)
            End If
            MyBase.Dispose(disposing)
         End Sub

         ''' <summary>
         ''' Clearing Owner and items is what marks the popup as closed for the checks in TextBox.
         ''' </summary>
         Public Shadows Sub Hide()
            If Me.messageFilterActive Then
               Me.messageFilterActive = False
               Application.RemoveMessageFilter(Me)
            End If

            Me.itemList.Clear()
            Me.items = Nothing
            Me.Owner = Nothing

            MyBase.Hide()
         End Sub

         Public Overloads Sub Show(ByVal parentTextBox As TextBox, ByVal searchFor As String, ByVal sectionStartIndex As Integer, ByVal sectionEndIndex As Integer, ByVal matches As List(Of String), ByVal disableAutoAppend As Boolean, _
                                   Optional ByVal extraWidth As Integer = 0)
            Dim autoCompleteNames As Boolean = parentTextBox.AutoCompleteNames
            Me.currentTextBox = parentTextBox
            Me.AutoClose = parentTextBox.AutoCompleteAutoClose
            Dim selectionStart As Integer = parentTextBox.SelectionStart

            Dim lowerCaseInserted As Boolean = False
            ' When a single lowercase letter matches no item case-sensitively, a lowercased copy
            ' of the first match is put at the top. With items "Rock" and "Rap", typing "r" lists
            ' "rock" first. The append then uses "Rock" at index 1 and capitalises the typed
            ' letter, giving "Rock" with "ock" selected.
            If parentTextBox.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend AndAlso searchFor.Length = 1 AndAlso Char.IsLower(searchFor(0)) AndAlso Not disableAutoAppend Then
               Dim found As Boolean = False
               For j As Integer = 0 To matches.Count - 1
                  If Not autoCompleteNames AndAlso matches(j).StartsWith(searchFor, StringComparison.Ordinal) OrElse autoCompleteNames AndAlso MediaFileComparer.GetComparableValue(matches(j)).StartsWith(searchFor, StringComparison.Ordinal) Then
                     found = True
                     Exit For
                  End If
               Next
               If Not found Then
                  lowerCaseInserted = True
                  matches.Insert(0, matches(0).ToLower())
               End If
            End If

            Me.items = matches.ToArray()
            Me.itemList.Reset(True)

            ' resize
            Dim rect As Rectangle = Me.GetBounds(parentTextBox, Me.items.Length, Me.itemList.ItemHeight, 5, 5, Display.DpiScaledPx(3), extraWidth)
            If Me.Bounds <> rect Then
               Me.Bounds = rect
               Me.itemList.Size = rect.Size
            End If

            Me.itemList.AddItems(Me.items)
            Me.itemList.InvalidateGrid()

            ' append word completion if possible
            If parentTextBox.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend AndAlso Not disableAutoAppend Then
               ' Text is appended only when the first item literally starts with the search text,
               ' not just its comparable value or a later word.
               If Me.items(0).StartsWith(searchFor, StringComparison.OrdinalIgnoreCase) Then
                  Dim itemIndexToAppend As Integer = 0
                  Dim prefix As String = parentTextBox.Text.Substring(0, selectionStart)
                  If lowerCaseInserted Then
                     itemIndexToAppend = 1
                     prefix = prefix.Substring(0, prefix.Length - 1) & searchFor.ToUpper()
                  End If
                  ' The text up to the caret is kept, followed by the rest of the item and then
                  ' the text after the section. For "rock; po" (caret 8, section 6 to 8) and
                  ' "Pop", the result is "rock; pop" with the final "p" selected (start 8, length
                  ' 1).
                  parentTextBox.SetAutoCompleteText(prefix & Me.items(itemIndexToAppend).Substring(If(selectionStart <= sectionStartIndex, 0, selectionStart - sectionStartIndex)) & parentTextBox.Text.Substring(sectionEndIndex))
                  parentTextBox.Select(selectionStart, Me.items(itemIndexToAppend).Length - (selectionStart - sectionStartIndex))
               End If
            End If
            ' Starting with no row selected is what lets the first Down save the current text.
            Me.itemList.SelectedIndex = -1
            MyBase.Show(parentTextBox.FindForm)
            ' Focus goes back to the owner so typing continues in the text box while the popup is
            ' shown.
            parentTextBox.Focus()

            ' The flag stops the filter from being registered twice across repeated Show calls.
            If Not Me.messageFilterActive Then
               Me.messageFilterActive = True
               Application.AddMessageFilter(Me)
            End If
         End Sub

         Public Shadows Sub OnKeyDown(ByVal e As KeyEventArgs)
            Select Case e.KeyCode
               Case Keys.Up
                  ' Up from the first row restores the text and selection saved by the first
                  ' Down. With no row selected, Up does nothing.
                  If Me.itemList.SelectedIndex = 0 Then
                     currentTextBox.SetAutoCompleteText(savedValue)
                     currentTextBox.Select(savedSelectionStart, savedSelectionLength)
                  ElseIf Me.itemList.SelectedIndex > 0 Then
                     Me.itemList.SelectedIndex -= 1
                     Me.itemList.EnsureVisible(Me.itemList.SelectedIndex)
                     Me.SetTextBoxToSelectedItem()
                  End If
               ' Down stops at the last row. Each step writes the chosen item into the owner's
               ' text.
               Case Keys.Down
                  If Me.itemList.SelectedIndex = -1 Then
                     savedValue = currentTextBox.Text
                     savedSelectionStart = currentTextBox.SelectionStart
                     savedSelectionLength = currentTextBox.SelectionLength
                  End If

                  If Me.itemList.SelectedIndex >= (Me.items.Length - 1) Then
                     Exit Select
                  End If
                  Me.itemList.SelectedIndex += 1
                  Me.itemList.EnsureVisible(Me.itemList.SelectedIndex)
                  Me.SetTextBoxToSelectedItem()
            End Select
         End Sub

         ''' <summary>
         ''' A click on a row writes it into the text and closes the popup. A click on empty space,
         ''' which gives index -1, does nothing.
         ''' </summary>
         Private Sub itemList_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs)
            Me.itemList.SelectedIndex = Me.itemList.GetHitInformation(e).ItemIndex
            If Me.itemList.SelectedIndex <> -1 Then
               Me.SetTextBoxToSelectedItem()
               TextBox.CloseAutoComplete()
            End If
         End Sub

         Public Sub InvokeMouseWheel(ByVal m As Message)
            Me.itemList.InvokeMouseWheel(m)
         End Sub

         ''' <summary>
         ''' Without multi-value mode, or when there is no ";", the whole text is replaced.
         ''' Otherwise only the section around the caret is replaced and the text after it is kept,
         ''' so choosing "Pop" in "rock; po" gives "rock; Pop" with the caret after it.
         ''' </summary>
         Private Sub SetTextBoxToSelectedItem()
            Dim currentText As String = Me.currentTextBox.Text
            If Not Me.currentTextBox.AutoCompleteMultiValue OrElse currentText.IndexOf(";"c) = -1 Then
               Me.currentTextBox.SetAutoCompleteText(Me.items(Me.itemList.SelectedIndex))
               Me.currentTextBox.Select(Me.currentTextBox.Text.Length, 0)
            Else
               Dim sectionStart As Integer
               Dim selectionStart As Integer = Me.currentTextBox.SelectionStart
               If Me.currentTextBox.SelectionStart <= 1 Then
                  sectionStart = 0
               Else
                  sectionStart = currentText.LastIndexOf(";"c, selectionStart - 1) + 1
                  While sectionStart < currentText.Length AndAlso Char.IsWhiteSpace(currentText(sectionStart))
                     sectionStart += 1
                  End While
               End If
               Dim sectionEnd As Integer = currentText.IndexOf(";"c, selectionStart)
               If sectionEnd = -1 Then
                  sectionEnd = currentText.Length
               End If
               currentText = Me.currentTextBox.Text.Substring(0, sectionStart) & Me.items(Me.itemList.SelectedIndex)
               Me.currentTextBox.SetAutoCompleteText(currentText & Me.currentTextBox.Text.Substring(sectionEnd))
               Me.currentTextBox.Select(currentText.Length, 0)
            End If
         End Sub

         ''' <summary>
         ''' While the list is visible, wheel messages from anywhere in the application scroll it
         ''' and are consumed. Message 161 closes the popup and is still passed on. Any exception is
         ''' caught and the message is passed on.
         ''' </summary>
         Private Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
            Try
               If m.Msg = Win32.WM_MOUSEWHEEL Then
                  If Not Me.itemList.Visible Then
                     Return False
                  End If
                  Me.itemList.InvokeMouseWheel(m)
                  Return True
               ElseIf m.Msg = 161 Then
                  TextBox.CloseAutoComplete()
               End If
            Catch ex As Exception
            End Try
            Return False
         End Function

         Private messageFilterActive As Boolean = False
      End Class

#End Region

      ''' <summary>
      ''' The hosted box that actually holds the text, focus and selection.
      ''' </summary>
      Private ReadOnly textBoxControl As New TextBoxBase
      ''' <summary>
      ''' Stays as set until the next setter: KeyDown, MouseDown, SelectedText and
      ''' SetAutoCompleteText set User, and SetText sets the caller's source.
      ''' </summary>
      Private textChangedBy As TextChangeSource = TextChangeSource.Unknown
      ''' <summary>
      ''' Baseline text reported as the previous value. It is reset on entry, on leave and after
      ''' each assignment.
      ''' </summary>
      Private textBefore As String = Nothing
      Private disableNavigation As Boolean = False
      Private isAutoCompleteDisabled As Boolean = False
      Private isReadOnly As Boolean = False
      ''' <summary>
      ''' Null after a non-character key or a control character, which blocks inline appending.
      ''' </summary>
      Private lastKeyCharPressed As Char = ControlChars.NullChar
      ''' <summary>
      ''' One popup for all TextBox instances. Its Owner shows whether some box currently has it
      ''' open.
      ''' </summary>
      Private Shared autoComplete As AutoCompletePopup = Nothing
      Private Shared ReadOnly invalidFilePathChars As Char() = (New List(Of Char)(Path.GetInvalidPathChars()) From {"*"c, "?"c}).ToArray()

      ''' <summary>
      ''' Nothing turns autocomplete off. AddAutoCompleteItem keeps the array sorted, but an array
      ''' assigned directly is searched in its given order.
      ''' </summary>
      Public AutoCompleteItems As String() = Nothing
      Public AutoCompleteMultiValue As Boolean = False
      Public AutoCompleteNames As Boolean = False
      Public AutoCompleteWordSearch As Boolean = False
      Public AutoCompleteMode As System.Windows.Forms.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.None
      Public AutoCompleteAutoClose As Boolean = False
      Public AutoCompleteExtraWidth As Integer = 0
      ''' <summary>
      ''' Created by EnableSelectorButton. Every use checks for Nothing first.
      ''' </summary>
      Public Selector As SelectorButton = Nothing
   End Class
End Namespace
