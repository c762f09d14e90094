' Draws a horizontal slider inside a region of a parent control and turns mouse input forwarded
' from that control into a value from 0 to 1. The value maps to a button offset across the bar
' width minus the button width. DrawBar paints the left fill, button and right fill from that
' offset, while the mouse handlers change it and raise ValueChanged. A drag starts in OnMouseDown,
' which records the start point and captures the parent; it moves in OnMouseMove and ends in
' OnMouseUp. Turning Buffering on cancels any drag, blocks input and animates a striped image
' instead.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

Namespace Controls
    Friend Class TrackerSurface

        ''' <summary>
        ''' Raised on a handled left mouse-down before any jump or drag; setting Cancel ignores the
        ''' click.
        ''' </summary>
        Public Event BeforeButtonJump As CancelEventHandler
        ''' <summary>
        ''' Raised only for user input through OnMouseDown or MoveButton, never by the Value setter.
        ''' </summary>
        Public Event ValueChanged As EventHandler
        Public Event AfterButtonJump As EventHandler

        Public Bounds As Rectangle
        Public Visible As Boolean = True
        Public Enabled As Boolean = True
        Public ShowButton As Boolean = True
        Public ButtonVerticalOffset As Integer = 0
        Public ButtonHighlightImage As Bitmap = Nothing
        Public ButtonHighlighted As Boolean = False
        Public FillColor As Color
        Public LeftFillMargin As Integer = 0
        Public LeftFillBrush As Brush
        Public BufferingMargin As Padding
        Public BufferingColors As ColorElement
        Public AllowFractions As Boolean

        Private parentPanel As Control
        Private lastValue As Double = 0
        Private buttonIcon As Bitmap
        Private buttonSize As Size
        Private dragStarted As Boolean = False
        ''' <summary>
        ''' Mouse position and button offset at drag start. Moves are measured against these rather
        ''' than the previous move, so rounding does not accumulate.
        ''' </summary>
        Private dragStartMousePos As Point
        Private dragStartButtonOffset As Integer
        Private bufferingEnabled As Boolean = False
        Private bufferingOffset As Integer
        Private bufferingImage As Win32.GdiBitmap
        Private bufferingTimer As Timer = Nothing 'on UI thread

        Public Sub New(ByVal parent As Control)
            parentPanel = parent
        End Sub

        Public Sub Dispose()
            If buttonIcon IsNot Nothing Then
                buttonIcon.Dispose()
                buttonIcon = Nothing
            End If
            If bufferingTimer IsNot Nothing Then
                bufferingTimer.Dispose()
                bufferingTimer = Nothing
                bufferingImage.Dispose()
            End If
            If LeftFillBrush IsNot Nothing Then
                LeftFillBrush.Dispose()
                LeftFillBrush = Nothing
            End If
        End Sub

        Public Sub SetParent(ByVal parent As Control)
            parentPanel = parent
        End Sub

        ''' <summary>
        ''' Track length for the button's left edge, e.g. a 110 px bar with a 10 px button gives
        ''' 100.
        ''' </summary>
        Private ReadOnly Property AvailableWidth() As Integer
            Get
                Return Bounds.Width - buttonSize.Width
            End Get
        End Property

        Public Property Button() As Bitmap
            Get
                Return buttonIcon
            End Get
            Set(value As Bitmap)
                buttonIcon = value
                ' The cached size drives all offset and hit-test maths, so a button image must be
                ' set before the bar is used.
                buttonSize = buttonIcon.Size
            End Set
        End Property

        Public ReadOnly Property ButtonBounds() As Rectangle
            Get
                ' The left edge is the value's pixel offset and the top is shifted by
                ' ButtonVerticalOffset.
                Return New Rectangle(Bounds.Left + GetButtonOffsetPx(Value), Bounds.Top + ButtonVerticalOffset, Me.Button.Width, Me.Button.Height)
            End Get
        End Property

        Public Property Value() As Double
            Get
                Return lastValue
            End Get
            Set(value As Double)
                If value <> lastValue Then
                    lastValue = value
                    If parentPanel IsNot Nothing Then parentPanel.Invalidate(Bounds)
                End If
            End Set
        End Property

        Private Function GetButtonOffsetPx(ByVal value As Double) As Integer
            ' Rounds half away from zero, e.g. 0.5 × 101 = 50.5 gives 51.
            If Not AllowFractions Then Return CInt(Math.Round(value * AvailableWidth, MidpointRounding.AwayFromZero))

            ' With fractions allowed, the product is first narrowed to Single, like the offset
            ' DrawBar uses, and then rounded.
            Return CInt(Math.Round(CSng(value * AvailableWidth), MidpointRounding.AwayFromZero))
        End Function

        Public Function GetValueAt(ByVal pt As Point) As Double
            ' This is the offset that would centre the button on the point. E.g. Left 10, a 10 px
            ' button and X 65 give 50, which is value 0.5 when the available width is 100.
            Dim dragOffset As Integer = pt.X - Bounds.Left - buttonSize.Width \ 2
            ' Returns -1 when the point's X falls within the button's horizontal span, whatever
            ' its Y.
            If ButtonBounds.Contains(New Point(pt.X, ButtonBounds.Top)) Then Return -1
            If dragOffset <= 0 Then Return 0
            If dragOffset >= AvailableWidth Then Return 1

            Return CDbl(dragOffset) / CDbl(AvailableWidth)
        End Function

        Public Property Buffering() As Boolean
            Get
                Return bufferingEnabled
            End Get
            Set(value As Boolean)
                If value <> bufferingEnabled Then
                    bufferingEnabled = value
                    ' A drag cannot continue while buffering, so the drag is dropped and the
                    ' parent is released from capture.
                    If dragStarted Then
                        dragStarted = False
                        parentPanel.Capture = False
                    End If
                    If bufferingEnabled Then
                        ' The image is six pixels wider than the bar so it can be shown at source
                        ' offsets 0 to 5. An existing image that is wide enough is kept and only
                        ' redrawn.
                        If bufferingImage.IsNothing OrElse Bounds.Width + 6 > bufferingImage.Width Then
                            bufferingImage.Dispose()
                            bufferingImage = New Win32.GdiBitmap(New Size(Bounds.Width + 6, Bounds.Height - Me.BufferingMargin.Vertical))
                        End If
                        bufferingImage.SetImage(
                            Sub(g As Graphics)
                                Using b As New SolidBrush(Me.BufferingColors.BackColor)
                                    g.FillRectangle(b, New Rectangle(0, 0, Bounds.Width + 6, Bounds.Height - Me.BufferingMargin.Vertical))
                                End Using
                                Using p As New Pen(Me.BufferingColors.ForeColor)
                                    ' Each row starts its dashes one pixel further left than the
                                    ' row above, cycling i through 4, 3, 2, 1, 0, 5. The 3-pixel
                                    ' dashes placed every 6 pixels therefore form diagonal
                                    ' stripes.
                                    Dim i As Integer = 5
                                    For y As Integer = 0 To Bounds.Height - Me.BufferingMargin.Vertical - 1
                                        If i = 0 Then
                                            i = 5
                                        Else
                                            i -= 1
                                        End If
                                        ' Starting at -5 lets the shifted dashes also cover the
                                        ' left edge.
                                        For x As Integer = -5 To Bounds.Width + 5 Step 6
                                            g.DrawLine(p, x + i, y, x + i + 2, y)
                                        Next
                                    Next
                                End Using
                            End Sub
                        )
                        bufferingOffset = 0
                        ' The timer is created once inside the application's Invoke and reused on
                        ' later starts.
                        MusicBeeApplication.Invoke(New MethodInvoker(Sub()
                                                                         If bufferingTimer Is Nothing Then
                                                                             bufferingTimer = New Timer()
                                                                             bufferingTimer.Interval = 50
                                                                             AddHandler bufferingTimer.Tick, AddressOf bufferingTimer_Tick
                                                                         End If
                                                                         bufferingTimer.Start()
                                                                     End Sub))
                    Else
                        bufferingTimer.Stop()
                        parentPanel.Invalidate(Bounds)
                    End If
                End If
            End Set
        End Property

        Public Function DrawBar(g As Graphics, Optional bounds As Rectangle = Nothing, Optional leftFillWidth As Single = Single.MinValue) As Single
            If bounds.IsEmpty Then bounds = Me.Bounds
            ' Fractional mode draws at sub-pixel positions with anti-aliasing. Both settings are
            ' set back to None before returning.
            If Me.AllowFractions Then
                g.PixelOffsetMode = PixelOffsetMode.Half
                g.SmoothingMode = SmoothingMode.AntiAlias
            Else
                g.PixelOffsetMode = PixelOffsetMode.None
            End If
            Dim buttonOffset As Single
            If Me.AllowFractions Then
                buttonOffset = CSng(Me.Value * Me.AvailableWidth)
            Else
                buttonOffset = CInt(Math.Round(Me.Value * Me.AvailableWidth, MidpointRounding.AwayFromZero))
            End If
            If Me.Visible AndAlso Not bufferingEnabled Then
                Dim fillBounds As RectangleF
                ' The left fill runs from LeftFillMargin to the button's left edge, extended by
                ' 0.6 px in fractional mode. A width passed in by the caller is used as is.
                If Me.LeftFillBrush IsNot Nothing AndAlso buttonOffset > Me.LeftFillMargin Then
                    If leftFillWidth = Single.MinValue Then leftFillWidth = If(Me.AllowFractions, buttonOffset + 0.6F, buttonOffset) - Me.LeftFillMargin
                    fillBounds = New RectangleF(bounds.Left + Me.LeftFillMargin, bounds.Top, leftFillWidth, bounds.Height)
                    Dim rescaleBrush As TextureBrush = TryCast(Me.LeftFillBrush, TextureBrush)
                    If rescaleBrush IsNot Nothing Then
                        ' Translating aligns the texture with the fill's origin instead of the
                        ' Graphics origin. Resetting afterwards stops the shift from piling up
                        ' across calls.
                        rescaleBrush.TranslateTransform(fillBounds.X, fillBounds.Y)
                        g.FillRectangle(rescaleBrush, fillBounds)
                        rescaleBrush.ResetTransform()
                    Else
                        g.FillRectangle(Me.LeftFillBrush, fillBounds)
                    End If
                End If
                Dim buttonLocation As PointF = New PointF(bounds.Left + buttonOffset, bounds.Top + Me.ButtonVerticalOffset)
                If Not Me.ShowButton Then
                    fillBounds = New RectangleF(buttonLocation, New Size(0, 0))
                Else
                    If buttonLocation.X + buttonSize.Width > bounds.Right Then buttonLocation.X = bounds.Right - buttonSize.Width
                    Dim img As Bitmap = Me.Button
                    If Me.ButtonHighlighted AndAlso Me.ButtonHighlightImage IsNot Nothing Then img = Me.ButtonHighlightImage
                    ' In the standard player layout, a button taller than the space below its
                    ' vertical offset is cropped to the bar's height.
                    If Not MusicBee.Settings.CurrentTheme.IsStandardPlayerLayout OrElse Me.ButtonVerticalOffset + buttonSize.Height <= bounds.Height Then
                        g.DrawImage(img, buttonLocation)
                    Else
                        g.DrawImage(img, buttonLocation.X, buttonLocation.Y, New RectangleF(0, 0, buttonSize.Width, bounds.Height - Me.ButtonVerticalOffset), GraphicsUnit.Pixel)
                    End If
                    ' fillBounds now marks the button's right edge. With no button that edge is the
                    ' offset itself, so FillColor covers everything to its right.
                    fillBounds = New RectangleF(buttonLocation, New Size(buttonSize.Width, 0))
                End If
                If Not Me.FillColor.IsEmpty Then
                    fillBounds = New RectangleF(fillBounds.Right, bounds.Top, bounds.Right - fillBounds.Right, bounds.Height)
                    ' Nothing is filled when the button already reaches the right edge, since the
                    ' width is then zero.
                    If fillBounds.Width > 0 Then
                        Using b As New SolidBrush(Me.FillColor)
                            g.FillRectangle(b, fillBounds)
                        End Using
                    End If
                End If
            End If
            g.SmoothingMode = SmoothingMode.None
            g.PixelOffsetMode = PixelOffsetMode.None

            ' Returns the left fill width used, or Single.MinValue when no left fill was drawn and
            ' none was passed in.
            Return leftFillWidth
        End Function

        Public Sub OnMouseDown(ByVal e As MouseEventArgs)
            ' Only a left click on a visible, non-buffering surface with no drag already running
            ' is handled.
            If e.Button <> Windows.Forms.MouseButtons.Left OrElse Not Visible OrElse bufferingEnabled OrElse
                dragStarted Then Return
            Dim ea As New CancelEventArgs
            RaiseEvent BeforeButtonJump(Me, ea)
            If ea.Cancel Then Return
            ' A click off the button jumps it so its centre sits under the cursor, clamped to the
            ' track. A click on the button keeps the value and only starts the drag.
            If Not ButtonBounds.Contains(e.Location) Then
                Dim dragOffset As Integer = e.X - Bounds.Left - buttonSize.Width \ 2
                If dragOffset < 0 Then
                    dragOffset = 0
                ElseIf dragOffset > AvailableWidth Then
                    dragOffset = AvailableWidth
                End If
                lastValue = CDbl(dragOffset) / CDbl(AvailableWidth)
                parentPanel.Invalidate(Bounds)
                RaiseEvent ValueChanged(Me, EventArgs.Empty)
            End If
            dragStartMousePos = e.Location
            dragStartButtonOffset = GetButtonOffsetPx(Value)
            dragStarted = True
            parentPanel.Capture = True
        End Sub

        Public Sub OnMouseUp(ByVal e As MouseEventArgs)
            If dragStarted Then
                parentPanel.Capture = False
                dragStarted = False
                RaiseEvent AfterButtonJump(Me, EventArgs.Empty)
            End If
        End Sub

        Public Sub OnMouseMove(ByVal e As MouseEventArgs)
            ' Only moves with the left button held continue a drag; the shift is the horizontal
            ' distance from the drag start.
            If e.Button = Windows.Forms.MouseButtons.Left AndAlso dragStarted Then MoveButton(e.Location, e.X - dragStartMousePos.X)
        End Sub

        Public Sub OnMouseWheel(ByVal e As MouseEventArgs, ByVal increment As Integer)
            If Not Visible OrElse bufferingEnabled Then Return

            ' Resetting the start offset makes MoveButton step from the current position instead
            ' of an old drag start.
            dragStartButtonOffset = GetButtonOffsetPx(Value)

            ' The step is the available width divided by increment, signed by wheel direction,
            ' e.g. 200 px and increment 20 give ±10 px. A width below increment gives ±1 px.
            Dim direction As Integer = If(AvailableWidth < increment, increment, AvailableWidth) \ If(e.Delta < 0, -increment, increment)

            MoveButton(Point.Empty, direction)
        End Sub

        Private Sub MoveButton(ByVal pt As Point, ByVal delta As Integer)
            ' The new value is stored even when the pixel offset is unchanged, but the repaint and
            ' ValueChanged happen only when the button moves by a pixel.
            Dim lastButtonOffset As Integer = GetButtonOffsetPx(Value)
            Dim buttonOffset As Integer = dragStartButtonOffset + delta
            If buttonOffset < 0 Then
                buttonOffset = 0
            ElseIf buttonOffset > AvailableWidth Then
                buttonOffset = AvailableWidth
            End If
            lastValue = CDbl(buttonOffset) / CDbl(AvailableWidth)
            If buttonOffset <> lastButtonOffset Then
                parentPanel.Invalidate(Bounds)
                RaiseEvent ValueChanged(Me, EventArgs.Empty)
            End If
        End Sub

        Private Sub bufferingTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
            If bufferingEnabled Then
                Try
                    ' The source offset cycles 0 to 5, matching the 6-pixel stripe period, so the
                    ' pattern scrolls one pixel per 50 ms tick.
                    If bufferingOffset >= 5 Then
                        bufferingOffset = 0
                    Else
                        bufferingOffset += 1
                    End If
                    ' Painting goes straight to the parent, inset vertically by BufferingMargin.
                    ' Any exception here is swallowed and the next tick tries again.
                    Using g As Graphics = parentPanel.CreateGraphics
                        bufferingImage.Render(g, New Rectangle(Bounds.X, Bounds.Y + Me.BufferingMargin.Top, Bounds.Width, Bounds.Height - Me.BufferingMargin.Vertical), New Point(bufferingOffset, 0))
                    End Using
                Catch
                End Try
            End If
        End Sub
    End Class
End Namespace
