' A theme-coloured push button that either paints itself or hosts a standard Windows Forms button
' as a child. Initialise makes that choice once, from the theme setting and DisableNativeButton.
' Whether nativeButton is Nothing records the mode, and painting, hover, the enabled state, text,
' padding and sizing all branch on it. In custom mode the host paints the fill, text and border
' from theme colours for the current state. In native mode the child covers the host and its
' clicks and paints are routed back into this class. Host clicks, native clicks, mnemonics and
' PerformClick all meet in OnClick, which checks the enabled state and passes DialogResult to the
' owning form.
Namespace Controls
Class Button
    Inherits Win32Control
    Implements IButtonControl

    ''' <summary>
    ''' Heights are the default font height plus DPI-scaled room: 8 px for normal buttons and 4 px
    ''' for small ones.
    ''' </summary>
    Public Shared ReadOnly DefaultHeight As Integer = Display.DefaultFontHeight + Display.DpiScaledPx(8)
    Public Shared ReadOnly DefaultSmallHeight As Integer = Display.DefaultFontHeight + Display.DpiScaledPx(4)
    ''' <summary>
    ''' Only the mouse handlers change this, and only for the custom-drawn button; subclasses read
    ''' it to pick their colours.
    ''' </summary>
    Protected displayState As ButtonState = ButtonState.Normal
    ''' <summary>
    ''' Set on every paint so that PaintedForeColor can report the colour last used; it holds
    ''' Color.Empty until the first paint.
    ''' </summary>
    Private textFg As Drawing.Color
    Private isDefault As Boolean
    ''' <summary>
    ''' Stays Nothing in custom-drawn mode; Initialise is the only place the child is created.
    ''' </summary>
    Private nativeButton As System.Windows.Forms.Button = Nothing

    Public Sub New()
        MyBase.New()
        Colors = Settings.CurrentTheme.Colors.Controls.Button
        ShowBorders = True
        Padding = New Padding(0)
        ' The base tab values are written here, while the TabStop and TabIndex properties below
        ' shadow them with fixed values.
        MyBase.TabIndex = 0
        MyBase.TabStop = False
        Font = Fonts.Default
    End Sub

    Public Overrides Sub Initialise()
        ' The flag stops a second run, which would add a second native child; ScaleToFont also
        ' calls this method.
        If Not isInitialised Then
            isInitialised = True
            BackColor = Colors.Default.BackColor
            ForeColor = Colors.Default.ForeColor
            SuspendLayout()
            If Settings.CurrentTheme.Settings.UseNativeButtons AndAlso Not DisableNativeButton Then
                SetStyle(ControlStyles.Opaque, False)
                ' Parent must already be set. With Opaque off, any area the child leaves uncovered
                ' shows the parent's colour.
                BackColor = Parent.BackColor
                nativeButton = New System.Windows.Forms.Button()
                nativeButton.AutoSize = False
                nativeButton.Padding = NativePadding(Padding)
                nativeButton.Text = Text
                nativeButton.TextAlign = ContentAlignment.MiddleCenter
                nativeButton.TabIndex = 0
                nativeButton.TabStop = False
                nativeButton.UseCompatibleTextRendering = False
                nativeButton.UseMnemonic = False
                nativeButton.BackColor = Drawing.SystemColors.Control
                nativeButton.ForeColor = Drawing.SystemColors.ControlText
                ' The child sits 1 px outside the host on every side and is 2 px larger, so its
                ' outer frame falls outside the host's clipped area.
                nativeButton.Bounds = New Drawing.Rectangle(-1, -1, Width + 2, Height + 2)
                Controls.Add(nativeButton)
                ' Once nativeButton exists, the Enabled getter reads only the base value, so this
                ' copies the stored isActive state into the base control.
                Enabled = isActive
                AddHandler nativeButton.Paint, AddressOf nativeButton_Paint
                AddHandler nativeButton.Click, AddressOf nativeButton_Click
            End If
            RefitControls()
            ResumeLayout(False)
        End If
    End Sub

    Public Overrides Sub ScaleToFont()
        ' A height of 21, the same as DefaultSize's height, becomes TextBox.DefaultHeight; other
        ' heights are font-scaled. Initialisation runs after the rescale, so a native child starts
        ' at the final size.
        Bounds = Display.GetFontScaledRectangle(Bounds, If(Height = 21, TextBox.DefaultHeight, Display.GetFontScaledHeight(Height)))
        If Not isInitialised Then Initialise()
    End Sub

    Protected NotOverridable Overrides ReadOnly Property DefaultSize() As System.Drawing.Size
        Get
            Return New Drawing.Size(75, 21)
        End Get
    End Property

    <ComponentModel.DefaultValue(True)>
    Public Overloads Property ShowBorders() As Boolean
        Get
            Return MyBase.ShowBorders
        End Get
        Set(value As Boolean)
            MyBase.ShowBorders = value
        End Set
    End Property

    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    <ComponentModel.Browsable(False)>
    Public Overloads ReadOnly Property TabStop() As Boolean
        Get
            Return False
        End Get
    End Property

    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    <ComponentModel.Browsable(False)>
    Public Overloads ReadOnly Property TabIndex() As Integer
        Get
            Return 0
        End Get
    End Property

    <ComponentModel.DefaultValue(GetType(Padding), "0,0,0,0")>
    Public Overloads Property Padding() As Padding
        Get
            Return MyBase.Padding
        End Get
        Set(value As Padding)
            MyBase.Padding = value
            If Not nativeButton Is Nothing Then
                nativeButton.Padding = NativePadding(value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Under Mono a native button drops a text line taller than its text box (its height less 4 px
    ''' a side) where Windows clips it, so small-font buttons showed no text: the text may reach
    ''' 3 px into that frame, centred as before.
    ''' </summary>
    Private Shared Function NativePadding(value As Padding) As Padding
        ' Example: a Padding of 0 on all sides becomes left 0, top -3, right 0, bottom -3 on the
        ' native button.
        Return New Padding(value.Left, value.Top - 3, value.Right, value.Bottom - 3)
    End Function

    ''' <summary>
    ''' In custom mode the base control stays enabled and isActive alone holds the logical state, so
    ''' the getter combines both values. In native mode the base value decides.
    ''' </summary>
    Public Overrides Property Enabled As Boolean
        Get
            If nativeButton Is Nothing Then
                Return MyBase.Enabled AndAlso isActive
            Else
                Return MyBase.Enabled
            End If
        End Get
        Set(value As Boolean)
            If value <> Enabled Then
                If Not nativeButton Is Nothing Then
                    Me.isActive = value
                    MyBase.Enabled = value
                Else
                    ' The base control is kept enabled, so mouse events keep arriving; OnClick,
                    ' ProcessMnemonic and PerformClick check isActive themselves. EnabledChanged
                    ' is raised by hand because the base value does not change here.
                    MyBase.Enabled = True
                    Me.isActive = value
                    MyBase.OnEnabledChanged(EventArgs.Empty)
                End If
            End If
        End Set
    End Property

    Public Property DialogResult() As System.Windows.Forms.DialogResult = System.Windows.Forms.DialogResult.None Implements IButtonControl.DialogResult

    <ComponentModel.DefaultValue(False)>
    <ComponentModel.Browsable(False)>
    Public Property DisableNativeButton() As Boolean = False

    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Visible)>
    <ComponentModel.Browsable(True)>
    Public NotOverridable Overrides Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(value As String)
            MyBase.Text = value
            ' Custom mode repaints to show the new text; native mode hands the text to the child,
            ' which draws it.
            If nativeButton Is Nothing Then
                Invalidate()
            Else
                nativeButton.Text = value
            End If
        End Set
    End Property

    Public ReadOnly Property PaintedForeColor As Drawing.Color
        Get
            Return textFg
        End Get
    End Property

    Public ReadOnly Property CurrentButtonState As ButtonState
        Get
            Return displayState
        End Get
    End Property

    Protected Overrides Sub OnLayoutSizeChanged()
        If isInitialised Then
            RefitControls()
            Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Example: a host of 75 × 21 keeps a child of 77 × 23 at (-1, -1); the size is written only
    ''' when it differs.
    ''' </summary>
    Private Sub RefitControls()
        If Not nativeButton Is Nothing Then
            If nativeButton.Width <> Me.Width + 2 OrElse nativeButton.Height <> Me.Height + 2 Then
                nativeButton.Size = New Drawing.Size(Width + 2, Height + 2)
            End If
        End If
    End Sub

    Protected Overrides Sub OnPaint(e As System.Windows.Forms.PaintEventArgs)
        Dim paintBounds As New Drawing.Rectangle(0, 0, Width, Height)
        If nativeButton Is Nothing Then
            ' The colours come from the current element state, and the text colour is stored for
            ' PaintedForeColor.
            Dim stateColors As ColorElement = Me.Colors(elementState)
            Me.textFg = stateColors.ForeColor
            If displayState <> ButtonState.MouseOver Then
                stateColors.FillRectangle(e.Graphics, paintBounds)
            Else
                ' If the theme has no highlight back colour, the hover fill is the default fill
                ' lightened by a white overlay of alpha 50, and the text and border keep the state
                ' colours. Otherwise the Highlight element supplies the fill, text and border.
                If Settings.CurrentTheme.Colors.Controls.Button.Highlight.BackColor.IsEmpty Then
                    Me.Colors.Default.FillRectangle(e.Graphics, paintBounds)
                    Using b As New Drawing.SolidBrush(Drawing.Color.FromArgb(50, Drawing.Color.White))
                        e.Graphics.FillRectangle(b, paintBounds)
                    End Using
                Else
                    stateColors = Settings.CurrentTheme.Colors.Controls.Button.Highlight
                    Me.textFg = stateColors.ForeColor
                    stateColors.FillRectangle(e.Graphics, paintBounds)
                End If
            End If
            If Me.Text.Length > 0 Then
                TextRendering.DrawText(e.Graphics, Me.Text, Font, Me.textFg, GetDisplayRectangle(Padding), ContentAlignment.MiddleCenter, TextPaddingStyle.Standard, TextTrimStyle.Clip)
            End If
            If Me.ShowBorders Then
                stateColors.DrawBorder(e.Graphics, paintBounds)
            End If
            ' Base painting runs last, so it draws over the fill, text and border.
            MyBase.OnPaint(e)
        Else
            ' In native mode the host paints only its background, in the default colours; the
            ' child draws the button itself.
            Me.textFg = Me.Colors.Default.ForeColor
            Me.Colors.Default.FillRectangle(e.Graphics, paintBounds)
        End If
    End Sub

    Private Sub nativeButton_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs)
        ' Runs the base paint handling with the child's PaintEventArgs, so base drawing lands on
        ' the native button's surface.
        MyBase.OnPaint(e)
    End Sub

    Protected NotOverridable Overrides Sub OnMouseEnter(e As EventArgs)
        MyBase.OnMouseEnter(e)
        ' Hover is tracked only for the custom-drawn button, and only while it is logically
        ' enabled; leaving resets any other state to Normal.
        If nativeButton Is Nothing AndAlso Enabled AndAlso isActive AndAlso displayState <> ButtonState.MouseOver Then
            displayState = ButtonState.MouseOver
            Invalidate()
        End If
    End Sub

    Protected NotOverridable Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        If nativeButton Is Nothing AndAlso displayState <> ButtonState.Normal Then
            displayState = ButtonState.Normal
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseClick(e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseClick(e)
    End Sub

    Private Sub nativeButton_Click(sender As Object, e As EventArgs)
        ' Native clicks take the same path as host clicks, so the enabled check and DialogResult
        ' handling apply to both.
        OnClick(e)
    End Sub

    Protected Overrides Sub OnClick(e As EventArgs)
        ' This check is what drops clicks on a logically disabled custom button, since its base
        ' control stays enabled.
        If Enabled AndAlso isActive Then
            If nativeButton Is Nothing Then
                displayState = ButtonState.Normal
                Focus()
            End If
            ' Giving the owning form a DialogResult other than None closes a modal form with that
            ' result.
            If DialogResult <> DialogResult.None Then
                Dim parentForm As Form = Me.FindForm
                If Not parentForm Is Nothing Then parentForm.DialogResult = DialogResult
            End If
            MyBase.OnClick(e)
        End If
    End Sub

    Protected NotOverridable Overrides Function ProcessMnemonic(charCode As Char) As Boolean
        ' Only the custom-drawn button answers mnemonics; the native child has UseMnemonic turned
        ' off.
        If nativeButton Is Nothing AndAlso System.Windows.Forms.Control.IsMnemonic(charCode, Text) AndAlso Enabled AndAlso isActive Then
            PerformClick()
            Return True
        End If
        Return MyBase.ProcessMnemonic(charCode)
    End Function

    Public Sub NotifyDefault(value As Boolean) Implements IButtonControl.NotifyDefault
        isDefault = value
    End Sub

    Public Sub PerformClick() Implements IButtonControl.PerformClick
        ' Reaches OnClick with Nothing as the event args, and only when the control can be
        ' selected as well as being enabled.
        If CanSelect AndAlso Enabled AndAlso isActive Then OnClick(Nothing)
    End Sub
End Class
End Namespace
