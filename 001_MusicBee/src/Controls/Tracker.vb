' Draws and drives a horizontal slider whose position is a Double from 0 to 1, mapped to a pixel
' offset of the button within the bar area. Each change in value, size, mode or state redraws a
' cached GDI bitmap through SetBarImage and then invalidates, and OnPaint only blits that bitmap.
' Mouse presses jump the button and start a drag, moves drag it, release ends it, and the wheel
' steps it. During that sequence BeforeButtonJump, ValueChanged and AfterButtonJump fire in that
' order, but only in the three BarSlide modes.
Imports System.ComponentModel
Imports MusicBee.Controls.Win32

Namespace Controls
  Friend Class Tracker
    Inherits Win32Control

    Public Event BeforeButtonJump As EventHandler
    Public Event ValueChanged As EventHandler
    Public Event AfterButtonJump As EventHandler

    ''' <summary>
    ''' Per-state colours for the button, indexed by State when painting, kept separate from the
    ''' bar's own Colors.
    ''' </summary>
    Public ButtonColors As ColorSet
    ''' <summary>
    ''' Off-screen image holding the whole rendered control, rebuilt by SetBarImage and copied to
    ''' the screen in OnPaint.
    ''' </summary>
    Private barImage As New Win32.GdiBitmap
    Private trackingMode As TrackerMode = TrackerMode.BarSlideNoFill
    Private barValue As Double = 0
    ''' <summary>
    ''' Button position in pixels from barArea.X, kept between 0 and AvailableWidth, and kept in
    ''' step with barValue.
    ''' </summary>
    Private lastButtonOffset As Integer = 0
    ''' <summary>
    ''' Pointer position at the last drag step that actually moved the button; drag deltas are
    ''' measured from here.
    ''' </summary>
    Private lastDragMousePos As Point
    Private dragStarted As Boolean = False
    Private barArea As Rectangle
    Private barButtonSize As Size

    Public Sub New()
      MyBase.New()
      Colors = MusicBee.Settings.CurrentTheme.Colors.InputPanel
      ' With no slider foreground colour in the theme, both bar colours are derived from the input
      ' panel's default colours instead.
      If MusicBee.Settings.CurrentTheme.Colors.Controls.SliderBar.Default.ForeColor.IsEmpty Then
        Colors.Disabled.ForeColor = Colors.Default.Item(0.5)
        Colors.Default.ForeColor = Colors.Default.Item(0.6)
      Else
        Colors.Default.ForeColor = MusicBee.Settings.CurrentTheme.Colors.Controls.SliderBar.Default.ForeColor
        Colors.Disabled.ForeColor = MusicBee.Settings.CurrentTheme.Colors.Controls.SliderBar.Disabled.ForeColor
      End If
      ButtonColors = MusicBee.Settings.CurrentTheme.Colors.Controls.SliderButton
      MyBase.Padding = New Padding(0)
      MyBase.TabIndex = 0
      MyBase.TabStop = False
    End Sub

    Protected NotOverridable Overrides Sub Dispose(disposing As Boolean)
      ' The bitmap is released whether or not disposing is True.
      barImage.Dispose()
      MyBase.Dispose(disposing)
    End Sub

    Public Overrides Sub Initialise()
      isInitialised = True
      BackColor = Colors.Default.BackColor
      ForeColor = Colors.Default.ForeColor
      RefitControls()
      SetBarImage(lastButtonOffset)
    End Sub

    <DefaultValue(GetType(Size), "0,0")> _
    Public Property ButtonSize As Size

    <DefaultValue(GetType(TrackerMode), "BarSlideNoFill")> _
    Public Property Mode As TrackerMode
      Get
        Return trackingMode
      End Get
      Set(value As TrackerMode)
        ' Switching mode puts the button back at 0 without raising ValueChanged.
        If value <> trackingMode Then
          trackingMode = value
          lastButtonOffset = 0
          barValue = 0
          If IsHandleCreated Then
            SetBarImage(0)
            Invalidate()
          End If
        End If
      End Set
    End Property


    <Browsable(True), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible), DefaultValue(GetType(Padding), "0,0,0,0")> _
    Public Shadows Property Padding As Padding
      Get
        Return MyBase.Padding
      End Get
      Set(ByVal value As Padding)
        MyBase.Padding = value
        If IsHandleCreated Then RefitControls()
      End Set
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property Value As Double
      Get
        Return barValue
      End Get
      Set(ByVal value As Double)
        ' Out-of-range input is clamped, so 1.7 becomes 1 and -3 becomes 0.
        If value <= 0 Then
          value = 0.0
        ElseIf value >= 1.0 Then
          value = 1.0
        End If
        If value <> barValue Then
          barValue = value
          ' CInt rounds half to even, so with AvailableWidth 130 a value of 0.25 gives 32.5, which
          ' becomes 32. The redraw is skipped when the pixel offset does not change. Setting Value
          ' in code never raises ValueChanged.
          Dim buttonOffset As Integer = CInt(AvailableWidth * barValue)
          If buttonOffset <> lastButtonOffset Then
            lastButtonOffset = buttonOffset
            SetBarImage(lastButtonOffset)
            Invalidate()
          End If
        End If
      End Set
    End Property

    Protected NotOverridable Overrides ReadOnly Property DefaultSize As System.Drawing.Size
      Get
        Return New System.Drawing.Size(150, 11)
      End Get
    End Property

    Private ReadOnly Property TabStop As Boolean
      Get
        Return False
      End Get
    End Property

    Private ReadOnly Property TabIndex As Integer
      Get
        Return 0
      End Get
    End Property

    ''' <summary>
    ''' Travel of the button's left edge. At the default 150x11 size with no padding or border, the
    ''' bar is 150 wide and the button 22, so this is 128.
    ''' </summary>
    Private ReadOnly Property AvailableWidth As Integer
      Get
        Return barArea.Width - barButtonSize.Width
      End Get
    End Property

    Private ReadOnly Property ButtonBounds As Rectangle
      Get
        ' Hit-test rectangle of the button at its current offset, used by OnMouseDown to tell a
        ' press on the button from a press on the bar.
        Return New Rectangle(New Point(barArea.X + lastButtonOffset, barArea.Y), barButtonSize)
      End Get
    End Property

    Protected Overrides Sub OnElementStateChanged()
      SetBarImage(lastButtonOffset)
      MyBase.OnElementStateChanged()
    End Sub
    Protected Overrides Sub OnLayoutSizeChanged()
      RefitControls()
      ' The offset is recomputed from barValue, so the relative position survives a resize.
      lastButtonOffset = CInt(AvailableWidth * barValue)
      SetBarImage(lastButtonOffset)
      Invalidate()
    End Sub

    Private Sub RefitControls()
      If Not ShowBorders Then
        barArea = New Rectangle(Padding.Left, Padding.Top, Width - Padding.Horizontal, Height - Padding.Vertical)
      Else
        ' With borders on, the bar is inset one pixel on each side so the border drawn last does
        ' not overlap it.
        barArea = New Rectangle(Padding.Left + 1, Padding.Top + 1, Width - 2 - Padding.Horizontal, Height - 2 - Padding.Vertical)
      End If
      ' Without an explicit ButtonSize, the button is twice as wide as the bar is tall.
      barButtonSize = If(Not ButtonSize.IsEmpty, ButtonSize, New Size(barArea.Height * 2, barArea.Height))
    End Sub

    Public Overrides Sub ScaleToFont()
      Bounds = Display.GetFontScaledRectangle(Bounds)
    End Sub

    Private Sub SetBarImage(buttonOffset As Integer)
      ' The bitmap only grows, with six pixels of spare width, so small resizes reuse it.
      If Width + 6 > barImage.Width OrElse Height > barImage.Height Then
        barImage.Dispose()
        barImage = New Win32.GdiBitmap(New Size(Width + 6, Height))
      End If
      barImage.SetImage(Sub(g)
                          ' The fill and slide modes cover the whole client area with the bar, so
                          ' the background is painted only when vertical padding leaves a gap.
                          Select Case Mode
                            Case TrackerMode.BarSlideNoFill, TrackerMode.TextOnly
                              Colors.Default.FillRectangle(g, ClientRectangle)
                            Case Else
                              If Padding.Vertical > 0 Then Colors.Default.FillRectangle(g, ClientRectangle)
                          End Select

                          Select Case Mode
                            Case TrackerMode.BarSlideNoFill
                              Using p As New Pen(Colors(State).ForeColor)
                                g.DrawLine(p, barArea.X, barArea.Y + barArea.Height \ 2, barArea.Right, barArea.Y + barArea.Height \ 2)
                              End Using
                            Case TrackerMode.BarSlideFatNoFill
                              Using b As New SolidBrush(Colors.Default.ForeColor)
                                g.FillRectangle(b, barArea)
                              End Using
                            ' Left of the button is filled with the foreground colour, or the
                            ' border colour when that is empty, and the rest with the back colour.
                            Case TrackerMode.BarSlideLeftFill
                              Using b As New SolidBrush(If(Colors.Default.ForeColor.IsEmpty, Colors.Default.BorderColor, Colors.Default.ForeColor))
                                g.FillRectangle(b, barArea.X, barArea.Y, buttonOffset, barArea.Height)
                                b.Color = Colors.Default.BackColor
                                g.FillRectangle(b, barArea.X + buttonOffset, barArea.Y, barArea.Width - buttonOffset, barArea.Height)
                              End Using
                            Case TrackerMode.NoSlide
                              Using b As New SolidBrush(If(Colors.Default.ForeColor.IsEmpty, Colors.Default.BorderColor, Colors.Default.ForeColor))
                                g.FillRectangle(b, barArea)
                              End Using
                            Case TrackerMode.TextOnly
                              Colors.Default.DrawText(g, Text, Font, New Rectangle(0, 0, Width, Height), ContentAlignment.MiddleLeft, TextPaddingStyle.Standard, TextTrimStyle.EndEllipsis, 1.0)
                          End Select

                          ' The button is drawn in every mode, on top of the bar. Its fill is
                          ' inset one pixel left and right inside its border.
                          Dim buttonLocation As New Point(barArea.X + buttonOffset, barArea.Y)
                          Dim colorElement As ColorElement = ButtonColors(State)
                          colorElement.FillRectangle(g, New Rectangle(buttonLocation.X + 1, buttonLocation.Y, barButtonSize.Width - 2, barButtonSize.Height))
                          colorElement.DrawBorder(g, New Rectangle(buttonLocation.X, buttonLocation.Y, barButtonSize.Width, barButtonSize.Height))

                          If ShowBorders Then Colors.Default.DrawBorder(g, ClientRectangle)
                        End Sub)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
      barImage.Render(e.Graphics, ClientRectangle, Nothing)
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
      MyBase.OnMouseMove(e)
      Select Case Mode
        Case TrackerMode.BarSlideNoFill, TrackerMode.BarSlideLeftFill, TrackerMode.BarSlideFatNoFill
          If e.Button = MouseButtons.Left Then
            ' Dragging needs the drag started in OnMouseDown, so a left-button move that began
            ' outside the bar does nothing.
            If dragStarted Then MoveBarPosition(e.Location, e.X - lastDragMousePos.X)
          End If
      End Select
    End Sub

    Private Sub MoveBarPosition(pt As Point, delta As Integer)
      ' The pointer position is saved only when the button really moves. Once the button is held
      ' at an end, it stays there until the pointer comes back past the point where it stopped.
      If delta <> 0 Then
        Dim buttonOffset As Integer = lastButtonOffset + delta
        If buttonOffset < 0 Then
          buttonOffset = 0
        ElseIf buttonOffset > AvailableWidth Then
          buttonOffset = AvailableWidth
        End If
        If buttonOffset <> lastButtonOffset Then
          lastDragMousePos = pt
          lastButtonOffset = buttonOffset
          SetBarImage(buttonOffset)
          Invalidate()
          ' barValue is derived from the pixel offset here, the reverse of the Value setter.
          barValue = buttonOffset / AvailableWidth
          RaiseEvent ValueChanged(Me, EventArgs.Empty)
        End If
      End If
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
      MyBase.OnMouseDown(e)
      Select Case Mode
        Case TrackerMode.BarSlideNoFill, TrackerMode.BarSlideLeftFill, TrackerMode.BarSlideFatNoFill
          ' Only left presses inside the bar's horizontal span count, and a second press during a
          ' drag is ignored.
          If e.Button = MouseButtons.Left AndAlso e.X >= barArea.Left AndAlso e.X < barArea.Right AndAlso Not dragStarted AndAlso Not IsDisposed Then
            Try
              RaiseEvent BeforeButtonJump(Me, EventArgs.Empty)
              ' A press on the button itself only starts a drag. Elsewhere the button is centred
              ' on the pointer: with barArea.X 0 and a 22-wide button, X=100 gives 89, and X=5
              ' gives -6, clamped to 0.
              If Not ButtonBounds.Contains(e.Location) Then
                Dim buttonOffset As Integer = e.X - barArea.X - barButtonSize.Width \ 2
                If buttonOffset < 0 Then
                  buttonOffset = 0
                ElseIf buttonOffset > AvailableWidth Then
                  buttonOffset = AvailableWidth
                End If
                barValue = buttonOffset / AvailableWidth
                SetBarImage(buttonOffset)
                lastButtonOffset = buttonOffset
                Invalidate()
                RaiseEvent ValueChanged(Me, e)
              End If
            Finally
              ' In Finally, so the drag and mouse capture still begin if a BeforeButtonJump
              ' handler throws.
              dragStarted = True
              lastDragMousePos = e.Location
              Capture = True
            End Try
          End If
      End Select
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
      MyBase.OnMouseUp(e)
      Select Case Mode
        Case TrackerMode.BarSlideNoFill, TrackerMode.BarSlideLeftFill, TrackerMode.BarSlideFatNoFill
          ' AfterButtonJump pairs with each press that started a drag, whether or not the value
          ' changed.
          If dragStarted Then
            dragStarted = False
            Capture = False
            RaiseEvent AfterButtonJump(Me, EventArgs.Empty)
          End If
      End Select
    End Sub

    Protected Overrides Sub OnMouseWheel(e As System.Windows.Forms.MouseEventArgs)
      ' Each notch moves the button by AvailableWidth\40 pixels, with at least 40 used as the
      ' width. A travel of 200 moves 5 pixels, or -5 on a downward notch, and a travel under 40
      ' moves one pixel.
      MoveBarPosition(lastDragMousePos, If(AvailableWidth < 40, 40, AvailableWidth) \ If(e.Delta < 0, -40, 40))
    End Sub
  End Class

End Namespace
