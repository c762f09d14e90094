' Supplies three themed WinForms pieces: a shared picture viewer, an owner-drawn radio button and
' a star rating selector that wraps a StarRating helper. The viewer keeps at most one popup window
' in shared fields. Opening a new picture closes the old window first, and that window's
' FormClosed handler releases its image and clears the shared reference. The radio button keeps
' group exclusivity by unchecking sibling RadioButtons under the same parent. The selector
' forwards mouse input, painting and value changes to its inner StarRating, and handles keyboard
' stepping itself.
Imports System.ComponentModel


Namespace Controls
''' <summary>
''' Carries the artwork, its URL and the drag-and-drop effect of a proposed picture change; the
''' inherited Cancel flag from CancelEventArgs lets a handler mark the change as cancelled.
''' </summary>
Friend Class PictureChangingEventArgs
    Inherits CancelEventArgs

    Public SourceArtwork As Media.ArtworkInformation
    Public SourceUrl As Url
    Public Action As DragDropEffects
    Public Sub New(sourceArtwork As Media.ArtworkInformation, url As Url, action As DragDropEffects)
        Me.SourceArtwork = sourceArtwork
        Me.SourceUrl = url
        Me.Action = action
    End Sub
End Class

Friend Class PictureViewer
    ''' <summary>
    ''' The single open viewer window, or Nothing; it is cleared in pictureWindow_FormClosed, so a
    ''' non-Nothing value means a window is currently open.
    ''' </summary>
    Private Shared pictureWindow As PictureDisplayForm = Nothing
    ''' <summary>
    ''' Whether the open window's bitmap must be disposed when it closes; it is read in
    ''' pictureWindow_FormClosed for the window that is closing.
    ''' </summary>
    Private Shared disposeImageOnClose As Boolean

    ''' <summary>
    ''' Closing the window runs pictureWindow_FormClosed, which disposes the image when required and
    ''' resets the shared reference; any exception from Close is ignored.
    ''' </summary>
    Public Shared Sub Dispose()
        If pictureWindow IsNot Nothing Then
            Try
                pictureWindow.Close()
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The bitmap is created here from the Media.Picture, so the viewer owns it and asks for it to
    ''' be disposed when the window closes; conversion failures are swallowed and no window appears.
    ''' </summary>
    Public Shared Sub ShowPicture(owner As Control, picture As Media.Picture, title As String)
        Try
            PictureViewer.ShowPictureInWindow(owner, Win32.SynchronisedBitmap.CreateFromImage(ImagingHelper.GetBitmap(picture)), title, True)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Callers passing their own SynchronisedBitmap keep ownership by default, since disposeOnClose
    ''' defaults to False.
    ''' </summary>
    Public Shared Sub ShowPicture(owner As Control, image As Win32.SynchronisedBitmap, title As String, Optional disposeOnClose As Boolean = False)
        PictureViewer.ShowPictureInWindow(owner, image, title, disposeOnClose)
    End Sub

    Private Shared Sub ShowPictureInWindow(owner As Control, image As Win32.SynchronisedBitmap, title As String, disposeOnClose As Boolean)
        Try
            ' Close runs the old window's FormClosed handler, which uses the old
            ' disposeImageOnClose value, so the flag must be overwritten only after this line.
            If pictureWindow IsNot Nothing Then pictureWindow.Close()
            disposeImageOnClose = disposeOnClose
            Dim pictureSize As Size = image.Size
            ' With native borders the picture size is enlarged by the scaled frame allowance
            ' before it is fitted to the screen.
            If MusicBee.Settings.GuiSettings.EffectiveUseNativeWindowBorders Then
                pictureSize.Width += Display.DpiScaledPx(6)
                pictureSize.Height += Display.DpiScaledPx(24)
            End If
            Dim headerHeight As Integer = Form.HeaderHeight + Display.DpiScaledPx(8)
            ' The fitting area is the working area of the screen under the mouse, less a 10 px
            ' scaled side margin and the header height.
            Dim panelSize As Size = Screen.GetWorkingArea(Control.MousePosition).Size
            panelSize.Width -= Display.DpiScaledPx(10)
            panelSize.Height -= headerHeight
            ' Fits the size in two passes that keep the aspect ratio with integer division. For
            ' example, a 2000x1000 picture in a 1910x1000 panel becomes 1910x955 in the width
            ' pass, and the height pass then leaves it unchanged.
            If pictureSize.Width > panelSize.Width Then
                pictureSize.Height = pictureSize.Height * panelSize.Width \ pictureSize.Width
                pictureSize.Width = panelSize.Width
            End If
            If pictureSize.Height > panelSize.Height Then
                pictureSize.Width = pictureSize.Width * panelSize.Height \ pictureSize.Height
                pictureSize.Height = panelSize.Height
            End If
            pictureWindow = New PictureDisplayForm(image, pictureSize)

            ' A saved "Pic.Bounds" value reopens the window where the user last left it; with no
            ' saved bounds the window opens above and to the left of the mouse pointer, offset by
            ' 10 scaled px.
            Dim windowBounds As Rectangle = Settings.DialogStateSettings.GetValue(Of Rectangle)("Pic.Bounds")
            Dim location As Point
            If Not windowBounds.IsEmpty Then
                location = windowBounds.Location
            Else
                location = New Point(Control.MousePosition.X - pictureWindow.Width - Display.DpiScaledPx(10),
            Control.MousePosition.Y - pictureWindow.Height - Display.DpiScaledPx(10))
            End If
            Dim workingArea As Rectangle = Screen.GetWorkingArea(Control.MousePosition)
            ' Clamps the window into the working area, using the header height plus picture height
            ' as the window height. The top edge is checked first and the bottom only when the top
            ' fits. The right-edge check comes last, so it takes precedence when the picture is
            ' wider than the area.
            If location.Y < workingArea.Top Then
                location.Y = workingArea.Top
            ElseIf (location.Y + headerHeight + pictureSize.Height) > workingArea.Bottom Then
                location.Y = workingArea.Bottom - (headerHeight + pictureSize.Height)
            End If
            If location.X < workingArea.Left Then location.X = workingArea.Left
            If (location.X + pictureSize.Width) > workingArea.Right Then location.X = workingArea.Right - pictureSize.Width
            ' The handle is not yet created here, so OnLocationChanged does not save this computed
            ' position over the stored bounds.
            pictureWindow.Location = location

            ' An empty title falls back to the localised "Unknown Album" text.
            pictureWindow.Text = If(title.Length = 0, Localisation.GetTranslation("Main.msg.UnAl", "Unknown Album"), title)
            AddHandler pictureWindow.FormClosed, AddressOf pictureWindow_FormClosed
            pictureWindow.Show(owner)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The image is only disposed when this viewer created it or the caller asked for it. The
    ''' shared reference is cleared outside the Try, so a failure during disposal still lets the
    ''' next ShowPicture open a fresh window.
    ''' </summary>
    Private Shared Sub pictureWindow_FormClosed(sender As Object, e As FormClosedEventArgs)
        Try
            If disposeImageOnClose Then
                pictureWindow.Image.Dispose()
            End If
            RemoveHandler pictureWindow.FormClosed, AddressOf pictureWindow_FormClosed
        Catch ex As Exception
        End Try
        pictureWindow = Nothing
    End Sub

    ''' <summary>
    ''' A window that paints the bitmap stretched into its client area. It can be dragged by its
    ''' body and closes on Escape or a double-click.
    ''' </summary>
    Private NotInheritable Class PictureDisplayForm
        Inherits Form
        ''' <summary>
        ''' Kept so OnPaint can render it and pictureWindow_FormClosed can dispose it after the form
        ''' closes.
        ''' </summary>
        Public ReadOnly Image As Win32.SynchronisedBitmap
        Public Sub New(image As Win32.SynchronisedBitmap, panelSize As Size)
            MyBase.New()
            ' The client area is set to the already fitted picture size, so Render scales the
            ' image to exactly that size.
            Me.SetClientSize(panelSize)
            Me.Image = image
        End Sub
        ''' <summary>
        ''' The screen position of the pointer at the last drag step, used to compute the movement
        ''' delta.
        ''' </summary>
        Private lastMousePos As Point
        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            ' When the user closes the viewer, focus returns to the owning window.
            If Owner IsNot Nothing AndAlso e.CloseReason = CloseReason.UserClosing Then Owner.Activate()
        End Sub

        Protected Overrides Sub OnLocationChanged(e As EventArgs)
            If Me.IsHandleCreated Then
                ' Every move, including each drag step, is saved as "Pic.Bounds" so the next
                ' ShowPicture reopens at the same place.
                Settings.DialogStateSettings.SetValue("Pic.Bounds", Me.Bounds)
            End If
        End Sub

        Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, keyData As System.Windows.Forms.Keys) As Boolean
            ' Escape is caught in ProcessCmdKey so it closes the window whatever has focus.
            If keyData = Keys.Escape Then
                Me.Close()
                Return True
            End If
            Return MyBase.ProcessCmdKey(msg, keyData)
        End Function

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Image.Render(e.Graphics, Me.ClientRectangle)
        End Sub

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            If e.Button = MouseButtons.Left Then
                ' Screen coordinates are stored because the client coordinates in e shift as the
                ' window itself moves.
                lastMousePos = Control.MousePosition
            End If
        End Sub

        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            If e.Button = MouseButtons.Left Then
                ' Moves the window by the pointer's screen delta. For example, a move from
                ' (500,300) to (510,295) shifts the window by +10 and -5.
                Me.Location = New Point(Me.Location.X - (lastMousePos.X - Control.MousePosition.X), Me.Location.Y - (lastMousePos.Y - Control.MousePosition.Y))
                lastMousePos = Control.MousePosition
            End If
        End Sub

        Protected Overrides Sub OnDoubleClick(e As EventArgs)
            Me.Close()
        End Sub
    End Class
End Class

''' <summary>
''' An owner-drawn radio button using theme colours. In AutoSize mode its size is derived from its
''' measured text.
''' </summary>
Friend Class RadioButton
    Inherits Win32Control

    Public Event CheckedChanged As EventHandler
    Public CheckBoxColors As ColorSet
    Public TextAlignment As ContentAlignment = ContentAlignment.MiddleLeft
    Public TextTrimStyle As TextTrimStyle = MusicBee.TextTrimStyle.Clip

    Public Sub New()
        MyBase.New
        ' Panel colours drive the background and text, while the input-control colours drive the
        ' circle fill and border.
        Me.Colors = Settings.CurrentTheme.Colors.InputPanel
        Me.CheckBoxColors = Settings.CurrentTheme.Colors.Controls.InputControl
        Me.Font = Fonts.Default
        MyBase.AutoSize = True
    End Sub

    Public Overrides Sub Initialise()
        If Not isInitialised Then
            isInitialised = True
            Me.BackColor = Me.Colors.Default.BackColor
            Me.ForeColor = Me.Colors.Default.ForeColor

            ' A single space is measured for empty text so the size still gets a usable height.
            ' Measuring happens only when no size was measured earlier.
            If Me.textSize.IsEmpty Then Me.textSize = TextRendering.MeasureText(If(String.IsNullOrEmpty(Me.Text), " ", Me.Text), Me.Font)
            Me.SuspendLayout()
            If Me.AutoSize Then Me.Size = Me.GetCalculatedSize
            Me.ResumeLayout()
        End If
    End Sub

    Public Overrides Sub ScaleToFont()
        ' An auto-sized button only has its location scaled, because Initialise recomputes its
        ' size from the text; otherwise the whole bounds are scaled.
        If Me.AutoSize Then
            Me.Location = Display.GetFontScaledLocation(Me.Location)
        Else
            Me.Bounds = Display.GetFontScaledRectangle(Me.Bounds)
        End If
        If Not Me.isInitialised Then Me.Initialise()
    End Sub

    <DefaultValue(True), Browsable(True)>
    Public Property ShowFocusCues As Boolean = True

    <DefaultValue(False)>
    Public Property [Checked]() As Boolean
        Get
            Return Me.checkedValue
        End Get
        Set(ByVal value As Boolean)
            ' Acts only on a real change. Checking unchecks sibling buttons through this same
            ' setter, so each of them raises its own CheckedChanged before this button raises its
            ' own.
            If value <> Me.checkedValue Then
                Me.checkedValue = value
                If Me.checkedValue Then
                    Me.ResetCheckOnControlsWithSameParent()
                End If
                Me.Invalidate()
                RaiseEvent CheckedChanged(Me, EventArgs.Empty)
            End If
        End Set
    End Property
    Private checkedValue As Boolean

    <Browsable(True), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Overrides Property Text As String
        Get
            Return MyBase.Text
        End Get
        Set(value As String)
            MyBase.Text = value
            If Me.AutoSize Then
                ' Re-measures and resizes on each text change while AutoSize is on, using a space
                ' for empty text as in Initialise.
                Me.textSize = TextRendering.MeasureText(If(String.IsNullOrEmpty(Me.Text), " ", Me.Text), Me.Font)
                Me.Size = Me.GetCalculatedSize
            End If
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' When this button's GroupId is -1 it unchecks every sibling RadioButton; otherwise it
    ''' unchecks only siblings with the same GroupId.
    ''' </summary>
    <DefaultValue(-1)>
    Public Property GroupId As Integer = -1
    Private Property Padding As System.Windows.Forms.Padding = New System.Windows.Forms.Padding(0)

    <DefaultValue(True), Browsable(True), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Overloads Property AutoSize() As Boolean
        Get
            Return MyBase.AutoSize
        End Get
        Set(ByVal Value As Boolean)
            MyBase.AutoSize = Value
        End Set
    End Property

    Protected Overloads NotOverridable Overrides ReadOnly Property DefaultSize() As Size
        Get
            Return New Size(100, 13)
        End Get
    End Property

    Protected Overrides Sub OnLayoutSizeChanged()
        ' An auto-sized button is resized through its Size setters, so only a fixed-size button
        ' needs an explicit repaint here.
        If Me.IsHandleCreated AndAlso Not Me.AutoSize Then
            Me.Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnElementStateChanged()
        MyBase.OnElementStateChanged()
        Me.Invalidate()
    End Sub

    Private textSize As Size
    ''' <summary>
    ''' Width is the circle size plus LabelMargin plus the text width, and height is the font
    ''' height. For example, an IconSize of 32 gives a circle of 32-3-8 = 21, so 60 px of text makes
    ''' the button 86 px wide.
    ''' </summary>
    Private Function GetCalculatedSize() As Size
        Return New Size(Display.IconSize - 3 - (Display.IconSize - 16) \ 2 + RadioButton.LabelMargin + Me.textSize.Width, Me.Font.Height)
    End Function

    ''' <summary>
    ''' The gap in pixels between the circle and the label; the painting code uses the same value.
    ''' </summary>
    Private Const LabelMargin As Integer = 5

    Protected Overrides Sub OnEnter(ByVal e As EventArgs)
        MyBase.OnEnter(e)
        If Me.ShowFocusCues Then Me.Invalidate()
    End Sub

    Protected Overrides Sub OnLeave(ByVal e As EventArgs)
        MyBase.OnLeave(e)
        If Me.ShowFocusCues Then Me.Invalidate()
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        ' Space only ever checks the button and never unchecks it, matching click behaviour. The
        ' key press is suppressed whether or not anything changed.
        If e.KeyCode = Keys.Space Then
            If Me.Enabled AndAlso (Not Me.Checked) Then
                ' The field is set directly instead of through Checked because the event is raised
                ' here with the key arguments.
                Me.checkedValue = True
                Me.ResetCheckOnControlsWithSameParent()
                Me.Invalidate()
                RaiseEvent CheckedChanged(Me, e)
            End If
            e.Handled = True
            e.SuppressKeyPress = True
        Else
            MyBase.OnKeyDown(e)
        End If
    End Sub

    Protected Overrides Sub OnClick(ByVal e As EventArgs)
        If Me.Enabled Then
            ' Focus is taken first so the focus cue is painted around the newly checked button.
            Me.Focus()
            If Not Me.Checked Then
                Me.checkedValue = True
                Me.ResetCheckOnControlsWithSameParent()
                Me.Invalidate()
                RaiseEvent CheckedChanged(Me, e)
            End If
        End If
        MyBase.OnClick(e)
    End Sub

    Private Sub ResetCheckOnControlsWithSameParent()
        If Me.Parent IsNot Nothing Then
            ' Only direct children of the same parent are visited, so radio buttons in nested
            ' containers are not affected.
            For Each childControl As Windows.Forms.Control In Me.Parent.Controls
                If TypeOf childControl Is RadioButton AndAlso (childControl IsNot Me) Then
                    If Me.GroupId = -1 OrElse DirectCast(childControl, RadioButton).GroupId = Me.GroupId Then
                        Dim siblingButton As RadioButton = DirectCast(childControl, RadioButton)
                        If siblingButton.Checked Then siblingButton.Checked = False
                    End If
                End If
            Next
        End If
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' The drawing lambda is passed to Win32.drawingBuffer.Render together with the client and
        ' clip rectangles.
        Dim bgh As New Win32.BitmapGraphicHandler(Sub(g As Graphics)
                                                      g.Clear(Me.Colors.Default.BackColor)

                                                      Dim rect As Rectangle = Me.ClientRectangle
                                                      ' Matches the circle size used in GetCalculatedSize.
                                                      ' The circle is centred vertically, and on high DPI
                                                      ' it is nudged down one scaled pixel.
                                                      Dim circleSize As Integer = Display.IconSize - 3 - (Display.IconSize - 16) \ 2
                                                      Dim circleTop As Integer = rect.Top + (rect.Height - circleSize) \ 2
                                                      If Display.IsHighDpi Then
                                                          circleTop += Display.DpiScaledPx(1)
                                                      End If
                                                      g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                                                      If Me.Enabled Then
                                                          Using brush As New SolidBrush(Me.CheckBoxColors.Default.BackColor)
                                                              g.FillEllipse(brush, New Rectangle(rect.Left, circleTop, circleSize, circleSize))
                                                          End Using
                                                      End If
                                                      Using borderPen As New Pen(Me.CheckBoxColors.Default.BorderColor)
                                                          g.DrawEllipse(borderPen, New Rectangle(rect.Left, circleTop, circleSize, circleSize))
                                                      End Using

                                                      ' An enabled checked button gets a two-tone dot,
                                                      ' inset 4 px in BackColor with a 5 px inset in
                                                      ' BackColor2; with a 13 px circle these are 5 px and
                                                      ' 3 px wide. A disabled button gets a single dot
                                                      ' inset 3 px.
                                                      If Me.Checked Then
                                                          Dim checkedColors As ColorElement = Settings.CurrentTheme.Colors.Controls.RadioButton(Me.State)
                                                          If Me.Enabled Then
                                                              Using brush As New SolidBrush(checkedColors.BackColor)
                                                                  g.FillEllipse(brush, New Rectangle(rect.Left + 4, circleTop + 4, circleSize - 8, circleSize - 8))
                                                              End Using
                                                              Using brush As New SolidBrush(checkedColors.BackColor2)
                                                                  g.FillEllipse(brush, New Rectangle(rect.Left + 5, circleTop + 5, circleSize - 10, circleSize - 10))
                                                              End Using
                                                          Else
                                                              Using brush As New SolidBrush(checkedColors.BackColor)
                                                                  g.FillEllipse(brush, New Rectangle(rect.Left + 3, circleTop + 3, circleSize - 6, circleSize - 6))
                                                              End Using
                                                          End If
                                                      End If

                                                      ' The text area starts after the circle plus
                                                      ' LabelMargin.
                                                      circleSize += RadioButton.LabelMargin
                                                      rect.X += circleSize
                                                      rect.Width -= circleSize
                                                      Dim textRect As Rectangle = rect
                                                      ' Except for WordBreak, the text rectangle is
                                                      ' narrowed to the measured text width before
                                                      ' drawing.
                                                      If Me.TextTrimStyle <> MusicBee.TextTrimStyle.WordBreak Then textRect.Width = TextRendering.MeasureText(Me.Text, Me.Font).Width
                                                      Me.Colors(Me.elementState).DrawText(g, Me.Text, Me.Font, textRect, Me.TextAlignment, TextPaddingStyle.None, Me.TextTrimStyle, 1.0)

                                                      If Me.ShowFocusCues AndAlso Me.Focused Then
                                                          ' The focus rectangle spans the text area from 3
                                                          ' scaled px left of the text, at full control
                                                          ' height.
                                                          ControlPaint.DrawFocusRectangle(g, New Rectangle(rect.X - Display.DpiScaledPx(3), 0, rect.Width, Me.Height))
                                                      End If
                                                  End Sub)
        Win32.drawingBuffer.Render(e.Graphics, bgh, Me.ClientRectangle, e.ClipRectangle)
    End Sub
End Class

''' <summary>
''' A star rating input that delegates hit-testing, hover and drawing to an inner StarRating. It
''' adds keyboard stepping and raises ValueChanged with itself as the sender.
''' </summary>
Friend Class StarRatingSelector
    Inherits Win32Control

    Public Event ValueChanged As EventHandler

    Public Sub New()
        MyBase.New
        Me.Colors = Settings.CurrentTheme.Colors.Controls.InputControl
        ' The input-control colours supply the background, while the star foreground colours come
        ' from the star rating theme.
        Me.Colors.Default.ForeColor = Settings.CurrentTheme.Colors.Controls.StarRating.Default.ForeColor
        Me.Colors.Default.ForeColor2 = Settings.CurrentTheme.Colors.Controls.StarRating.Default.ForeColor2
    End Sub

    ''' <summary>
    ''' Holds the rating value itself; this control's Value and ValuePercentage read through to it.
    ''' </summary>
    Private starsPanel As New StarRating(Me)
    Public Overrides Sub Initialise()
        Me.isInitialised = True
        Me.BackColor = Me.Colors.Default.BackColor
        Me.ForeColor = Me.Colors.Default.ForeColor
        ' When the theme supplies no secondary star colour, a low-emphasis colour is derived from
        ' the background.
        If Me.Colors.Default.ForeColor2.IsEmpty Then Me.Colors.Default.ForeColor2 = ColorElement.GetLowEmphasisColor(Me.Colors.Default.BackColor)
        Me.starsPanel.Colors = Me.Colors.Default
        Me.starsPanel.ShowBorders = Me.ShowBorders
        ' Forwards the inner panel's changes out through this control's ValueChanged.
        AddHandler Me.starsPanel.ValueChanged, AddressOf starsPanel_ValueChanged
    End Sub

    Public Overrides Property Bounds As Rectangle
        Get
            Return MyBase.Bounds
        End Get
        Set(value As Rectangle)
            If value <> MyBase.Bounds Then
                MyBase.Bounds = value
                ' The star panel always covers the full control from its top-left corner, and it
                ' is resized only when the bounds really change.
                Me.starsPanel.Location = New Point(0, 0)
                Me.starsPanel.Size = value.Size
            End If
        End Set
    End Property

    Protected Overrides ReadOnly Property DefaultSize() As System.Drawing.Size
        Get
            Return New System.Drawing.Size(71, 19)
        End Get
    End Property

    <DefaultValue(True)>
    Public Property ShowBorders As Boolean = True

    <DefaultValue(-1.0)>
    Public Property Value As Double
        Get
            Return Me.starsPanel.Value
        End Get
        Set(ByVal value As Double)
            Me.starsPanel.Value = value
        End Set
    End Property

    <Browsable(False)>
    Public ReadOnly Property ValuePercentage As Integer
        Get
            ' Maps the 0–5 rating to 0–100, so 3.5 becomes 70. The -1 value is passed through
            ' unchanged instead of becoming -20.
            If Me.starsPanel.Value = -1 Then
                Return -1
            Else
                Return CInt(Me.starsPanel.Value * 20)
            End If
        End Get
    End Property

    Protected Overloads Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim r As New Rectangle(0, 0, Me.Width, Me.Height)
        Dim bgh As New Win32.BitmapGraphicHandler(Sub(g As Graphics)
                                                      ' Painting order is background fill, then stars,
                                                      ' then the optional border on top.
                                                      Me.Colors.Default.FillRectangle(g, r)
                                                      Me.starsPanel.DrawStars(g, True)
                                                      If Me.ShowBorders Then
                                                          Me.Colors.Default.DrawBorder(g, r)
                                                      End If
                                                  End Sub)
        Win32.drawingBuffer.Render(e.Graphics, bgh, r, e.ClipRectangle)
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        Me.starsPanel.OnMouseMove(e.Location)
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        MyBase.OnMouseLeave(e)
        Me.starsPanel.OnMouseLeave()
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        ' Mouse-down takes focus so that the arrow and digit keys reach OnKeyDown afterwards.
        Me.Focus()
        MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        MyBase.OnMouseClick(e)
        Me.starsPanel.OnMouseClick(e.Location)
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        Dim newValue As Double = Me.starsPanel.Value
        Select Case e.KeyCode
            ' Arrows step by half a star within 0 to 5. From -1, either direction lands on 0; from
            ' 5, Right gives 5.5, which is clamped back to 5, so nothing changes and no event is
            ' raised.
            Case Keys.Left, Keys.Down
                newValue -= 0.5
                If newValue < 0 Then newValue = 0
                e.Handled = True
            Case Keys.Up, Keys.Right
                newValue += 0.5
                If newValue < 0 Then newValue = 0
                If newValue > 5 Then newValue = 5
                e.Handled = True
            Case Keys.NumPad0, Keys.D0
                newValue = 0
                e.Handled = True
            Case Keys.NumPad1, Keys.D1
                newValue = 1
                e.Handled = True
            Case Keys.NumPad2, Keys.D2
                newValue = 2
                e.Handled = True
            Case Keys.NumPad3, Keys.D3
                newValue = 3
                e.Handled = True
            Case Keys.NumPad4, Keys.D4
                newValue = 4
                e.Handled = True
            Case Keys.NumPad5, Keys.D5
                newValue = 5
                e.Handled = True
        End Select
        ' ValueChanged is raised only when the key actually changed the value.
        If (newValue <> Me.starsPanel.Value) Then
            Me.starsPanel.Value = newValue
            RaiseEvent ValueChanged(Me, EventArgs.Empty)
        End If

        MyBase.OnKeyDown(e)
    End Sub

    ''' <summary>
    ''' Arrow keys would otherwise be taken for focus navigation; returning True delivers them to
    ''' OnKeyDown.
    ''' </summary>
    Protected Overrides Function IsInputKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Select Case keyData
            Case Keys.Down, Keys.Up, Keys.Left, Keys.Right
                Return True
        End Select
        Return MyBase.IsInputKey(keyData)
    End Function

    ''' <summary>
    ''' Re-raises with this control as the sender, so subscribers never see the inner StarRating.
    ''' </summary>
    Private Sub starsPanel_ValueChanged(sender As Object, e As EventArgs)
        RaiseEvent ValueChanged(Me, e)
    End Sub
End Class
End Namespace
