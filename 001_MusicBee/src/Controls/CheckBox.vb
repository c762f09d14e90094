' A hand-drawn, themed check box that keeps its own checked flag and CheckState in step and raises
' CheckedChanged and CheckStateChanged only when a value really changes. With AutoSize on, it
' sizes itself from the measured caption plus the box width and label margin. Initialise applies
' theme colours and the first size once, and ScaleToFont triggers it if that has not happened yet.
' Mouse clicks and the Space key both toggle through ToggleCheckBox, which goes through the
' property setters. OnPaint draws the background, the box border and state fill, the tick image,
' the caption and an optional focus rectangle through the shared drawing buffer.
Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports MusicBee.SkinElements.Buttons
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports MusicBee.SkinElements.Controls
Imports MusicBee.SkinElements.Common
Imports System.ComponentModel.Design

Namespace Controls

    Friend NotInheritable Class CheckBox
        Inherits Win32Control

        Public Sub New()
            MyBase.New
            ' Colors styles the label area and caption, while CheckBoxColors styles the box
            ' itself; both come from the current theme when the control is built.
            Colors = Settings.CurrentTheme.Colors.InputPanel
            CheckBoxColors = Settings.CurrentTheme.Colors.Controls.InputControl
            MyBase.AutoSize = True
            MyBase.Font = Fonts.[Default]
        End Sub

        Public Sub New(showCheck As Boolean)
            Me.New
            ' Prompt-style labels use a tighter 3 px scaled margin and take no tab stop; setting
            ' CheckVisible to false also switches the caption to the theme's prompt colour.
            Me.LabelMargin = Display.DpiScaledPx(3)
            Me.TabStop = False
            Me.CheckVisible = showCheck
        End Sub

        Public Overrides Sub Initialise()
            If Not Me.isInitialised Then
                Me.isInitialised = True
                MyBase.BackColor = Me.Colors.[Default].BackColor
                MyBase.ForeColor = Me.Colors.[Default].ForeColor
                If Me.textSize.IsEmpty Then
                    ' An empty caption is measured as a single space, so the auto size still gets
                    ' a real text measurement.
                    Me.textSize = TextRendering.MeasureText(If(String.IsNullOrEmpty(Me.Text), " ", Me.Text), Me.Font)
                End If

                MyBase.SuspendLayout
                ' Without AutoSize the designer-given size is kept, and only textSize is prepared.
                If Me.AutoSize Then
                    MyBase.Size = Me.GetCalculatedSize
                End If

                MyBase.ResumeLayout
            End If
        End Sub

        Public Overrides Sub ScaleToFont()
            ' An auto-sized control only has its location scaled, because its size is recomputed
            ' from the font and text; a fixed-size control scales its whole rectangle.
            If Me.AutoSize Then
                MyBase.Location = Display.GetFontScaledLocation(MyBase.Location)
            Else
                MyBase.Bounds = Display.GetFontScaledRectangle(MyBase.Bounds)
            End If

            If Not Me.isInitialised Then
                Me.Initialise
            End If
        End Sub

        <DefaultValue(5)>
        Public Property LabelMargin As Integer = Display.DpiScaledPx(5)

        <DefaultValue(GetType(TextTrimStyle), "Clip")>
        Public Property TextTrimStyle As TextTrimStyle = TextTrimStyle.Clip

        <DefaultValue(True)>
        <Browsable(True)>
        Public Property ShowFocusCues As Boolean = True

        <DefaultValue(True)>
        Public Property CheckVisible As Boolean
            Get
                Return Me.checkVisibleValue
            End Get

            Set(value As Boolean)
                Me.checkVisibleValue = value
                ' CheckBoxColors is reloaded from the theme on every assignment, so any custom box
                ' colours are replaced.
                Me.CheckBoxColors = Settings.CurrentTheme.Colors.Controls.InputControl
                If Not Me.checkVisibleValue Then
                    ' The prompt colour is applied only when the theme defines one; otherwise the
                    ' default caption colour stays.
                    If Not Settings.CurrentTheme.Colors.InputPanelPrompt.IsEmpty Then
                        Me.Colors.[Default].ForeColor = Settings.CurrentTheme.Colors.InputPanelPrompt
                    End If

                    Me.TabStop = False
                End If

                ' Before Initialise or handle creation, textSize may still be empty, so resizing
                ' is left to Initialise instead of computing a width from the box alone.
                If Me.isInitialised OrElse Me.IsHandleCreated Then
                    If Me.AutoSize Then
                        MyBase.Size = Me.GetCalculatedSize
                        Me.Invalidate
                    End If
                End If
            End Set
        End Property

        <DefaultValue(False)>
        Public Property Checked As Boolean
            Get
                Return Me.checkedValue
            End Get

            Set(value As Boolean)
                If value <> Me.checkedValue Then
                    Me.checkedValue = value
                    ' CheckedChanged fires before checkStateValue is updated, so handlers at this
                    ' point still read the old CheckState.
                    RaiseEvent CheckedChanged(Me, EventArgs.Empty)

                    If Me.checkedValue Then
                        If Me.checkStateValue <> CheckState.Checked Then
                            Me.checkStateValue = CheckState.Checked
                            RaiseEvent CheckStateChanged(Me, EventArgs.Empty)
                        End If
                    ElseIf Me.checkStateValue <> CheckState.Unchecked Then
                        Me.checkStateValue = CheckState.Unchecked
                        RaiseEvent CheckStateChanged(Me, EventArgs.Empty)
                    End If

                    Me.Invalidate
                End If
            End Set
        End Property

        <DefaultValue(GetType(CheckState), "Unchecked")>
        Public Property CheckState As CheckState
            Get
                Return Me.checkStateValue
            End Get

            Set(value As CheckState)
                If value <> Me.checkStateValue Then
                    ' CheckState values convert as Unchecked to False and Checked or Indeterminate
                    ' to True, so Indeterminate leaves Checked reporting True.
                    Dim isChecked = CBool(value)
                    If isChecked <> Me.checkedValue Then
                        Me.checkedValue = isChecked
                        RaiseEvent CheckedChanged(Me, EventArgs.Empty)
                    End If

                    Me.checkStateValue = value
                    RaiseEvent CheckStateChanged(Me, EventArgs.Empty)

                    Me.Invalidate
                End If
            End Set
        End Property

        <Browsable(True)>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
        Public Overrides Property Text As String
            Get
                Return MyBase.Text
            End Get

            Set(value As String)
                MyBase.Text = value
                If Me.AutoSize Then
                    ' Changing the text re-measures it and resizes only under AutoSize; otherwise
                    ' the size is untouched and only a repaint follows.
                    Me.textSize = TextRendering.MeasureText(If(String.IsNullOrEmpty(Me.Text), " ", Me.Text), Me.Font)
                    MyBase.Size = Me.GetCalculatedSize
                End If

                Me.Invalidate
            End Set
        End Property

        <DefaultValue(True)>
        <Browsable(True)>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
        Public Overloads Property AutoSize As Boolean
            Get
                Return MyBase.AutoSize
            End Get

            Set(value As Boolean)
                MyBase.AutoSize = value
            End Set
        End Property

        Protected Overrides ReadOnly Property DefaultSize As Size
            Get
                ' Used by WinForms as the initial size before AutoSize or Initialise replace it.
                Return New Size(100, 13)
            End Get
        End Property

        Public Overloads ReadOnly Property CheckBoxWidth As Integer
            Get
                ' Box edge derived from the icon size with integer division: IconSize 16 gives
                ' 16-3-0 = 13, IconSize 24 gives 24-3-4 = 17, and IconSize 32 gives 32-3-8 = 21.
                Return Display.IconSize - 3 - (Display.IconSize - 16) \ 2
            End Get
        End Property

        Protected Overrides Sub OnLayoutSizeChanged()
            ' A fixed-size control trims its caption to its width, so a layout size change needs a
            ' repaint; auto-sized ones resize through their own paths.
            If Me.IsHandleCreated AndAlso Not Me.AutoSize Then
                Me.Invalidate
            End If
        End Sub

        Private Function GetCalculatedSize() As Size
            ' Example: box 13, margin 5, text 60 wide gives 78; with the check hidden the width is
            ' just 60. Height is the font height, not the measured text height.
            Dim width = If(Not Me.CheckVisible, 0, Me.CheckBoxWidth + Me.LabelMargin) + Me.textSize.Width
            Return New Size(width, MyBase.Font.Height)
        End Function

        Protected Overrides Sub OnElementStateChanged()
            MyBase.OnElementStateChanged
            Me.Invalidate
        End Sub

        Protected Overrides Sub OnEnter(e As EventArgs)
            MyBase.OnEnter(e)
            If Me.ShowFocusCues Then
                Me.Invalidate
            End If
        End Sub

        Protected Overrides Sub OnLeave(e As EventArgs)
            MyBase.OnLeave(e)
            If Me.ShowFocusCues Then
                Me.Invalidate
            End If
        End Sub

        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            ' Space toggles only when the control is enabled and the box is visible, but it is
            ' always marked handled, so it never reaches the base handler or produces a key press.
            If e.KeyCode <> Keys.Space Then
                MyBase.OnKeyDown(e)
            Else
                If Me.Enabled AndAlso Me.CheckVisible Then
                    Me.ToggleCheckBox
                End If

                e.Handled = True
                e.SuppressKeyPress = True
            End If
        End Sub

        Protected Overrides Sub OnClick(e As EventArgs)
            If Me.Enabled AndAlso Me.CheckVisible Then
                ' Normally a click anywhere focuses the control and toggles it. With DisableClick,
                ' focus is not taken, and only a click whose X lies within the box width toggles.
                If Not Me.DisableClick Then
                    MyBase.Focus
                    Me.ToggleCheckBox
                ElseIf MyBase.PointToClient(Control.MousePosition).X <= Me.CheckBoxWidth Then
                    Me.ToggleCheckBox
                End If
            End If

            ' The base OnClick runs whether or not a toggle happened, so Click subscribers still
            ' hear every click.
            MyBase.OnClick(e)
        End Sub

        Private Sub ToggleCheckBox()
            ' The Checked setter already aligns CheckState, so the assignments below raise no
            ' further event. From Indeterminate, where Checked is True, a toggle ends at
            ' Unchecked.
            Me.Checked = Not Me.Checked
            If Me.Checked Then
                Me.CheckState = CheckState.Checked
            Else
                Me.CheckState = CheckState.Unchecked
            End If

            Me.Invalidate
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Dim gHandler = New Win32.BitmapGraphicHandler(Sub(g As Graphics)
                                                              g.Clear(Me.Colors.[Default].BackColor)
                                                              Dim paintBounds = Me.ClientRectangle
                                                              Dim boxSize = Me.CheckBoxWidth
                                                              ' Vertically centres the box with a one-pixel
                                                              ' downward nudge. For example, height 20 and box 13
                                                              ' give (20-13)\2+1 = 4, plus one scaled pixel more
                                                              ' on high DPI.
                                                              Dim y = paintBounds.Top + (paintBounds.Height - boxSize) \ 2 + 1
                                                              If Display.IsHighDpi Then
                                                                  y += Display.DpiScaledPx(1)
                                                              End If

                                                              If Me.CheckVisible Then
                                                                  Me.CheckBoxColors.[Default].DrawBorder(g, New Rectangle(paintBounds.X, y, boxSize, boxSize))
                                                                  Dim stateColors = Me.CheckBoxColors(Me.elementState)
                                                                  ' The fill is inset by one pixel on each side so the
                                                                  ' border drawn just before stays visible; its
                                                                  ' colours follow the current element state (normal,
                                                                  ' hot, pressed and so on).
                                                                  stateColors.FillRectangle(g, New Rectangle(paintBounds.X + 1, y + 1, boxSize - 2, boxSize - 2))
                                                                  ' The tick image is placed 3 px in from the box
                                                                  ' corner and drawn only when checked, using the
                                                                  ' disabled variant when the control is disabled.
                                                                  Dim tickLocation = New Point(paintBounds.X + 3, y + 3)
                                                                  If Me.Checked Then
                                                                      g.DrawImage(If(Me.Enabled, ImageGallery.SmallCheckTick, ImageGallery.SmallCheckTickDisabled), tickLocation)
                                                                  End If

                                                                  ' The caption area is shifted right by the box width
                                                                  ' plus the label margin and narrowed by the same
                                                                  ' amount.
                                                                  boxSize += Me.LabelMargin
                                                                  paintBounds.X += boxSize
                                                                  paintBounds.Width -= boxSize
                                                              End If

                                                              If Not Me.AutoSize Then
                                                                  Dim stateColors = Me.Colors(Me.elementState)
                                                                  stateColors.DrawText(g, Me.Text, Me.Font, paintBounds, ContentAlignment.MiddleLeft, TextPaddingStyle.None, Me.TextTrimStyle, 1.0)
                                                              Else
                                                                  Dim stateColors = Me.Colors(Me.elementState)
                                                                  ' Auto-sized controls draw into a rectangle exactly
                                                                  ' as wide as the measured caption and always clip,
                                                                  ' so TextTrimStyle affects only fixed-size controls.
                                                                  stateColors.DrawText(g, Me.Text, Me.Font, New Rectangle(paintBounds.X, paintBounds.Y, TextRendering.MeasureText(Me.Text, Me.Font).Width, paintBounds.Height), ContentAlignment.MiddleLeft, TextPaddingStyle.None, TextTrimStyle.Clip, 1.0)
                                                              End If

                                                              If Me.ShowFocusCues AndAlso MyBase.Focused AndAlso Me.CheckVisible Then
                                                                  ' The focus rectangle starts 3 px left of the
                                                                  ' caption and spans the full control height. It only
                                                                  ' appears when the box is visible, the control is
                                                                  ' focused and focus cues are enabled.
                                                                  ControlPaint.DrawFocusRectangle(g, New Rectangle(paintBounds.X - 3, 0, paintBounds.Width, MyBase.Height))
                                                              End If

                                                          End Sub)
            ' The drawing routine is handed to the shared buffer, which renders it onto the paint
            ' graphics for the client area limited to the clip rectangle.
            Win32.drawingBuffer.Render(e.Graphics, gHandler, MyBase.ClientRectangle, e.ClipRectangle)
        End Sub

        Public Event CheckedChanged As EventHandler

        Public Event CheckStateChanged As EventHandler

        Public CheckBoxColors As ColorSet

        ''' <summary>
        ''' When true, clicks beside the box no longer toggle it; see OnClick.
        ''' </summary>
        Public DisableClick As Boolean = False

        Private checkVisibleValue As Boolean = True

        Private checkedValue As Boolean = False

        Private checkStateValue As CheckState = CheckState.Unchecked

        ''' <summary>
        ''' Cached caption measurement used by GetCalculatedSize; it is filled by Initialise or by
        ''' the Text setter under AutoSize.
        ''' </summary>
        Private textSize As Size

        ''' <summary>
        ''' Hides the inherited Padding with a fixed zero padding for code that accesses this class
        ''' directly.
        ''' </summary>
        Private Shadows ReadOnly Padding As Padding = New Padding(0)
    End Class
End Namespace
