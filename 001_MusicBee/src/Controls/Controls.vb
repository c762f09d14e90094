' Themed label-style controls drawn on Win32Control. Label sizes itself from a cached text
' measurement, TextBoxLabel draws that as a bordered input-style box that can host a selector
' button, FontSelectorBox opens a font dialog and shows the chosen font's family and size, and
' Line fills its bounds with one theme colour. Label re-measures text in textSize whenever Text or
' Font changes under AutoSize, and GetCalculatedSize turns that measurement into the control size.
' Subclasses adjust painting through the protected textPadding and yAdjustment fields, which
' OnPaint applies. ScaleToFont rescales bounds for the font scale and then calls Initialise if it
' has not yet run, which applies the colours and the auto size.
Namespace Controls

    #Region "Label Controls"

    Friend Class Label
        Inherits Win32Control

        ''' <summary>
        ''' Cached measured text size, taken from a single space when the text is empty. It stays
        ''' empty until Initialise, or until a Text or Font change under AutoSize.
        ''' </summary>
        Private textSize As Size
        Protected textPadding As TextPaddingStyle = TextPaddingStyle.None
        ''' <summary>
        ''' OnPaint adds this many pixels to the top of the text rectangle and subtracts them from
        ''' its height, so negative values move the text upward.
        ''' </summary>
        Protected yAdjustment As Integer = 0

        Public Sub New()

            MyBase.New()

            ' Starts from the input panel colours; a non-empty prompt colour in the theme replaces
            ' the default foreground.
            MyBase.Colors = Settings.CurrentTheme.Colors.InputPanel

            If Not Settings.CurrentTheme.Colors.InputPanelPrompt.IsEmpty Then
                MyBase.Colors.Default.ForeColor = Settings.CurrentTheme.Colors.InputPanelPrompt
            End If

            MyBase.AutoSize = True
            MyBase.TabStop = False
            MyBase.Font = Fonts.Default

        End Sub

        Public Overrides Sub Initialise()

            ' Runs only once. ScaleToFont also calls this when it has not yet run.
            If isInitialised = False Then

                isInitialised = True

                BackColor = Colors.Default.BackColor
                ForeColor = Colors.Default.ForeColor

                ' Empty text is measured as a single space, so the result is never empty and the
                ' IsEmpty test means "not yet measured".
                If textSize.IsEmpty = True Then textSize = TextRendering.MeasureText(If(String.IsNullOrEmpty(Text), " ", Text), Font)

                SuspendLayout()

                If AutoSize = True Then
                    Size = GetCalculatedSize()
                End If

                ResumeLayout()

            End If

        End Sub

        ''' <summary>
        ''' Enabled is backed by isActive instead of the base property, and EnabledChanged is raised
        ''' only when the value really changes.
        ''' </summary>
        Public Overrides Property Enabled() As Boolean
            Get
                Return Me.isActive
            End Get
            Set(ByVal value As Boolean)

                If value <> Me.isActive Then
                    Me.isActive = value
                    Me.OnEnabledChanged(EventArgs.Empty)
                End If

            End Set
        End Property

        Public Overrides Property Font() As System.Drawing.Font
            Get
                Return MyBase.Font
            End Get
            Set(ByVal value As System.Drawing.Font)
                MyBase.Font = value

                ' Only auto-sized labels re-measure and resize; a fixed-size label keeps its
                ' bounds.
                If AutoSize = True Then
                    textSize = TextRendering.MeasureText(If(String.IsNullOrEmpty(Text), " ", Text), Font)
                    Size = GetCalculatedSize()
                End If
            End Set
        End Property

        Public Overrides Sub ScaleToFont()

            If AutoSize = True Then
                ' An auto-sized label only moves, because its size follows its text.
                Location = Display.GetFontScaledLocation(Location)
            Else
                ' The height passed doubles the font-scale increase: Height 20 at
                ' VerticalFontScale 1.25 gives 20 * (1 + 0.25 * 2) = 30.
                Bounds = Display.GetFontScaledRectangle(Bounds, Height * (1 + (Display.VerticalFontScale - 1) * 2))
            End If

            If Not isInitialised Then Initialise()

        End Sub

        <ComponentModel.DefaultValue(GetType(System.Drawing.ContentAlignment), "MiddleLeft")> Public Property TextAlign As ContentAlignment = ContentAlignment.MiddleLeft

        <ComponentModel.DefaultValue(GetType(TextTrimStyle), "Clip")> Public Property TextTrimStyle As TextTrimStyle = TextTrimStyle.Clip

        ''' <summary>
        ''' TabStop and TabIndex are shadowed to always read False and 0, and they are hidden from
        ''' the designer.
        ''' </summary>
        <ComponentModel.Browsable(False), ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)> Public Overloads ReadOnly Property TabStop() As Boolean
            Get
                Return False
            End Get
        End Property

        <ComponentModel.Browsable(False), ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)> Public Overloads ReadOnly Property TabIndex() As Integer
            Get
                Return 0
            End Get
        End Property

        <ComponentModel.Browsable(True), ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Visible)> Public Overrides Property Text() As String
            Get
                Return MyBase.Text
            End Get
            Set(ByVal value As String)
                ' Under AutoSize the size is recomputed from the new text, and the label is
                ' repainted in either case.
                MyBase.Text = value

                If AutoSize = True Then
                    textSize = TextRendering.MeasureText(If(String.IsNullOrEmpty(Text), " ", Text), Font)
                    Size = GetCalculatedSize()
                End If

                Invalidate()

            End Set
        End Property

        <ComponentModel.DefaultValue(True), ComponentModel.Browsable(True), ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Visible)> Public Overloads Property AutoSize As Boolean

            Get
                Return MyBase.AutoSize
            End Get
            Set(ByVal value As Boolean)
                MyBase.AutoSize = value
            End Set
        End Property

        <ComponentModel.DefaultValue(GetType(Padding), "0,0,0,0")> Public Overloads Property Padding() As Padding
            Get
                Return MyBase.Padding
            End Get
            Set(ByVal value As Padding)
                MyBase.Padding = value
            End Set
        End Property

        Protected Overrides Sub OnLayoutSizeChanged()

            ' Repaints only once a window handle exists.
            If IsHandleCreated Then Invalidate()

        End Sub

        ''' <summary>
        ''' Width is horizontal padding plus measured text width, and height is vertical padding
        ''' plus the font's line height. With padding 2 on every side, text width 50 and Font.Height
        ''' 15, the size is 54 x 19.
        ''' </summary>
        Private Function GetCalculatedSize() As Size

            Return New Size(MyBase.Padding.Horizontal + textSize.Width, MyBase.Padding.Vertical + Font.Height)

        End Function

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)

            ' With borders the background follows the current element state; otherwise it is
            ' always the default background.
            e.Graphics.Clear(If(ShowBorders = True, Colors(elementState).BackColor, Colors.Default.BackColor))

            Dim rect As Rectangle = GetDisplayRectangle(MyBase.Padding)
            rect.Y += yAdjustment
            rect.Height -= yAdjustment

            ' Auto-sized text is drawn at the rectangle's top-left without alignment or trimming.
            ' Fixed-size text uses TextAlign and TextTrimStyle inside the rectangle.
            If AutoSize = True Then
                Colors(elementState).DrawText(e.Graphics, Text, Font, rect.Location, textPadding)
            Else
                Colors(elementState).DrawText(e.Graphics, Text, Font, rect, TextAlign, textPadding, TextTrimStyle)
            End If

            If ShowBorders = True Then
                Colors.Default.DrawBorder(e.Graphics, New Rectangle(0, 0, Width, Height))
            End If

        End Sub

        ''' <summary>
        ''' Clicks on a disabled label do nothing. Otherwise the label takes focus before Click is
        ''' raised, and subclasses cannot override this.
        ''' </summary>
        Protected Overloads NotOverridable Overrides Sub OnClick(ByVal e As EventArgs)

            If Not Enabled Then Return

            Focus()

            MyBase.OnClick(e)

        End Sub

    End Class

    ''' <summary>
    ''' A fixed-size, bordered label styled as an input control. Clicks on its body go to the same
    ''' handler as its optional selector button.
    ''' </summary>
    Friend Class TextBoxLabel
        Inherits Label

        Public Selector As SelectorButton = Nothing
        Protected clickHandler As EventHandler

        Public Sub New()

            MyBase.Colors = Settings.CurrentTheme.Colors.InputPanel
            ' The Disabled state receives the input panel's default colours before Default is
            ' replaced by the input control colours.
            MyBase.Colors.Disabled = Colors.Default
            MyBase.Colors.Default = Settings.CurrentTheme.Colors.Controls.InputControl.Default
            MyBase.Colors.Default.BorderColor = Settings.CurrentTheme.Colors.Controls.InputControl.Default.BorderColor

            MyBase.textPadding = TextPaddingStyle.Standard

            MyBase.AutoSize = False
            MyBase.ShowBorders = True
            ' A uniform 2 px padding, DPI-scaled, keeps the text clear of the border.
            MyBase.Padding = New Padding(Display.DpiScaledPx(2))

        End Sub

        <ComponentModel.Browsable(False)> Public Overloads ReadOnly Property AutoSize As Boolean
            Get
                Return MyBase.AutoSize
            End Get
        End Property

        <ComponentModel.Browsable(False)> Public Overloads ReadOnly Property ShowBorders As Boolean
            Get
                Return MyBase.ShowBorders
            End Get
        End Property

        <ComponentModel.Browsable(False), ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)> Public Overloads Property Padding() As Padding
            Get
                Return MyBase.Padding
            End Get
            Set(ByVal value As Padding)
                MyBase.Padding = value
            End Set
        End Property

        Public Overrides Property Enabled() As Boolean
            Get
                Return Me.isActive
            End Get
            Set(ByVal value As Boolean)

                If value <> Me.isActive Then

                    Me.isActive = value

                    ' Enabling or disabling also carries over to the selector button, if there is
                    ' one.
                    If Selector IsNot Nothing Then
                        Selector.Enabled = value
                    End If

                    Me.OnEnabledChanged(EventArgs.Empty)
                End If

            End Set
        End Property

        Protected Overrides Sub OnElementStateChanged()

            MyBase.OnElementStateChanged()

            UpdateColors()

            ' Invalidate(True) also repaints child controls such as the selector button.
            Invalidate(True)

        End Sub

        ''' <summary>
        ''' The right padding reserves the icon width plus 4 px so text stops before the button. The
        ''' button sits 2 px in from the right and top edges at the current Width, with height
        ''' TextBox.DefaultHeight - 4.
        ''' </summary>
        Public Sub EnableSelectorButton(ByVal clickHandler As EventHandler)

            Me.clickHandler = clickHandler

            MyBase.Padding = New Padding(Display.DpiScaledPx(2), Display.DpiScaledPx(2), Display.IconSize + Display.DpiScaledPx(4), Display.DpiScaledPx(2))

            Selector = New SelectorButton(New Rectangle(Width - Display.IconSize - 2, 2, Display.IconSize, TextBox.DefaultHeight - 4))

            ' The button starts with the label's current enabled state.
            Selector.Enabled = Enabled

            Selector.Initialise()
            Me.Controls.Add(Selector)

            AddHandler Selector.Click, clickHandler

            Selector.BringToFront()

        End Sub

        Protected Overrides Sub OnLayoutSizeChanged()

            ' Keeps the selector pinned to the right edge after a resize. It is moved and
            ' repainted only after initialisation, and only when its X position is wrong.
            If isInitialised = True AndAlso Selector IsNot Nothing Then
                If Selector.Location.X <> Width - Display.IconSize - 2 Then
                    Selector.Location = New Point(Width - Display.IconSize - 2, 2)
                    Invalidate()
                End If
            End If

        End Sub

        Public Overrides Sub ScaleToFont()

            ' Passes TextBox.DefaultHeight as the height instead of the control's own, so the box
            ' lines up with text box rows.
            MyBase.Bounds = Display.GetFontScaledRectangle(MyBase.Bounds, TextBox.DefaultHeight)

            If Selector IsNot Nothing Then Selector.Location = New Point(Width - Display.IconSize - 2, 2)

            If Not isInitialised Then Initialise()

        End Sub

        ''' <summary>
        ''' A click on the body calls the selector's handler with the Selector as sender, after the
        ''' base handling. Nothing happens while the control is disabled.
        ''' </summary>
        Protected Overrides Sub OnMouseClick(e As MouseEventArgs)

            MyBase.OnMouseClick(e)

            If Enabled = False Then Return

            If clickHandler IsNot Nothing Then
                clickHandler.Invoke(Me.Selector, e)
            End If

        End Sub

    End Class

    ''' <summary>
    ''' Configure must be called before use: it supplies the fallback font, the selection callback
    ''' and the selector button.
    ''' </summary>
    Friend NotInheritable Class FontSelectorBox
        Inherits TextBoxLabel

        Private selectHandler As MethodInvoker, defaultFont As Font, validateFontStyles As Boolean = False

        Public Sub New()

            MyBase.New()

            ' Replaces the whole colour set with the input control colours.
            MyBase.Colors = Settings.CurrentTheme.Colors.Controls.InputControl

        End Sub

        Public Sub Configure(ByVal selectHandler As MethodInvoker, ByVal defaultFont As Font, Optional ByVal validateFontStyles As Boolean = False)

            Me.selectHandler = selectHandler
            Me.defaultFont = defaultFont
            Me.validateFontStyles = validateFontStyles

            Me.EnableSelectorButton(AddressOf selector_Click)
            ' Zero top and bottom padding overrides the 2 px vertical padding that TextBoxLabel
            ' sets.
            MyBase.Padding = New Padding(Display.DpiScaledPx(2), 0, Display.IconSize + Display.DpiScaledPx(4), 0)

        End Sub

        Public Overrides Property Font() As System.Drawing.Font
            Get
                Return MyBase.Font
            End Get
            Set(ByVal value As System.Drawing.Font)

                ' Nothing falls back to defaultFont, so assigning Nothing before Configure leaves
                ' value as Nothing.
                If value Is Nothing Then value = defaultFont

                MyBase.Font = value

                ' Larger fonts shift the text upward: up to 11pt gives 0, above 11 up to 12pt
                ' gives -1 scaled px, and anything larger gives -2 scaled px.
                If value.SizeInPoints <= 11 Then
                    Me.yAdjustment = 0
                ElseIf value.SizeInPoints <= 12 Then
                    Me.yAdjustment = -Display.DpiScaledPx(1)
                Else
                    Me.yAdjustment = -Display.DpiScaledPx(2)
                End If

                ' The displayed text is the family name followed by the point size, for example a
                ' 10pt font shows as ", 10pt" after its family name.
                Text = value.FontFamily.Name & ", " & value.SizeInPoints & "pt"

            End Set
        End Property

        ''' <summary>
        ''' Does not call the base handler, which would invoke selector_Click through clickHandler
        ''' and open the dialog a second time.
        ''' </summary>
        Protected Overrides Sub OnMouseClick(e As MouseEventArgs)

            If Enabled = False Then Return

            SetFont()

        End Sub

        Private Sub selector_Click(ByVal sender As Object, ByVal e As EventArgs)

            SetFont()

        End Sub

        ''' <summary>
        ''' Shows the font dialog repeatedly until the user cancels or picks an acceptable font.
        ''' With validateFontStyles, the family must offer Regular, Bold, Underline and Italic.
        ''' Missing styles collect as ",Bold,Italic", and Substring(1) drops the leading comma
        ''' before the error is shown and the dialog reopens.
        ''' </summary>
        Public Sub SetFont()

            Using fd As New FontDialog

                fd.FontMustExist = True
                fd.AllowVerticalFonts = False

                ' The dialog opens at the current font.
                fd.Font = Font

                Do

                    Try
                        If fd.ShowDialog(Me) <> DialogResult.OK Then Return

                        If validateFontStyles = True Then
                            Dim missingStyles As String = ""
                            If fd.Font.FontFamily.IsStyleAvailable(FontStyle.Regular) = False Then missingStyles &= ",Regular"
                            If fd.Font.FontFamily.IsStyleAvailable(FontStyle.Bold) = False Then missingStyles &= ",Bold"
                            If fd.Font.FontFamily.IsStyleAvailable(FontStyle.Underline) = False Then missingStyles &= ",Underline"
                            If fd.Font.FontFamily.IsStyleAvailable(FontStyle.Italic) = False Then missingStyles &= ",Italic"
                            If missingStyles.Length > 0 Then
                                ConfirmationDialog.ShowError(fd.Font.Name & " does not support the following required styles:  " & missingStyles.Substring(1))
                                Continue Do
                            End If
                        End If

                        ' Assigning through this class's Font setter updates the displayed text
                        ' and yAdjustment before the caller is notified.
                        Font = fd.Font

                        selectHandler?.Invoke()

                        Return

                    Catch e As Exception
                        ErrorHandler.LogMessage(e.Message)
                        ConfirmationDialog.ShowError("The selected font is not a valid font for MusicBee (the selected font needs to be a TrueType font)")
                    End Try

                Loop

            End Using

        End Sub

        Public Function GetPersistedFont() As Font

            ' Returns Nothing when the current font matches the default, so only a non-default
            ' choice is returned for storing.
            Return If(Not Fonts.IsSameFont(Font, defaultFont), Font, Nothing)

        End Function

    End Class

    #End Region

    ''' <summary>
    ''' A plain filled rectangle in the theme's faint line colours, often used as a separator.
    ''' </summary>
    Friend Class Line
        Inherits Win32Control

        Public UseColorComponent As ColorComponent = ColorComponent.Background

        Public Sub New()

            MyBase.New()

            MyBase.Colors.Default = Settings.CurrentTheme.Colors.Controls.FaintLine

            MyBase.TabIndex = 0

            MyBase.TabStop = False

        End Sub

        Public Overrides Sub ScaleToFont()

            ' Rescales the bounds and passes the line's current height as the height.
            MyBase.Bounds = Display.GetFontScaledRectangle(MyBase.Bounds, Height)

            If Not isInitialised Then Initialise()

        End Sub

        <ComponentModel.Browsable(False), ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)> Public Overloads ReadOnly Property TabStop() As Boolean
            Get
                Return False
            End Get
        End Property

        <ComponentModel.Browsable(False), ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)> Public Overloads ReadOnly Property TabIndex() As Integer
            Get
                Return 0
            End Get
        End Property

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)

            Dim lineColor As Color

            ' Border selects the border colour; any other component selects the background colour.
            Select Case UseColorComponent
                Case ColorComponent.Border
                    lineColor = Colors.Default.BorderColor
                Case Else
                    lineColor = Colors.Default.BackColor
            End Select

            Using brush As New SolidBrush(lineColor)
                e.Graphics.FillRectangle(brush, New Rectangle(0, 0, Width, Height))
            End Using

        End Sub

    End Class

End Namespace
