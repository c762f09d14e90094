' Holds the layout, value and drawing state of a slider painted inside an owner control, which
' forwards its mouse events here and calls Draw from its paint code. The value is a fraction from
' 0 to 1. It maps to a pixel offset of the thumb along a travel length equal to the bounds minus
' the thumb size, so SetThumbBitmap must run before any geometry, mouse or drawing call. Mouse
' handlers turn cursor movement into new values and raise DragStarting, ValueChanged and
' DragEnded, while SetValue changes the value silently. While animating, normal drawing and input
' stop and a timer scrolls a striped overlay across the track.
#Region "Imports"
Imports System.Drawing.Drawing2D
#End Region

Friend NotInheritable Class SliderState
    ''' <summary>
    ''' Raised before any click or drag takes effect; a handler that sets Cancel leaves the value
    ''' and the drag state unchanged.
    ''' </summary>
    Public Event DragStarting As ComponentModel.CancelEventHandler
    Public Event ValueChanged As EventHandler
    Public Event DragEnded As EventHandler


    'state
    Public Orientation As Orientation = Orientation.Horizontal
    Public Bounds As Rectangle
    Public TrackPadding As New Padding()
    Public IsEnabled As Boolean = True
    Public IsActive As Boolean = True
    Public DrawThumb As Boolean = True
    Public FillColor As Color
    Public FillBrush As Brush
    Public TileImages() As Bitmap
    Public TileWidth As Integer
    Public ChannelPadding As New Padding()
    Public Theme As ColorScheme
    Public ThumbOffset As Integer = 0
    Public OverrideImage As Bitmap = Nothing
    Public UseOverrideImage As Boolean = False
    Public HighQuality As Boolean
    Public DrawFullImage As Boolean = False

    'private state
    Private RedrawControl As Control
    ''' <summary>
    ''' Fraction of the travel length; mouse input keeps it between 0 and 1, but SetValue stores
    ''' whatever it is given.
    ''' </summary>
    Private Value_ As Double = 0
    Private ImageMarker As Bitmap
    ''' <summary>
    ''' Cached from the thumb bitmap and used in every travel and hit-test calculation, even when an
    ''' override image is drawn.
    ''' </summary>
    Private ImageMarkerSize As Size
    Private Dragging As Boolean = False
    Private DragMousePoint As Point
    ''' <summary>
    ''' Thumb pixel offset at the moment the drag began. Moves are measured from this baseline
    ''' rather than accumulated, so rounding does not drift.
    ''' </summary>
    Private DragValue As Integer
    Private doAnimate As Boolean = False
    Private OverlayOffsetX As Integer
    Private Overlay As FileServices.AlbumArtRenderer
    ''' <summary>
    ''' Created on the first animation and reused afterwards; Release disposes it together with the
    ''' overlay renderer.
    ''' </summary>
    Private OverlayThrottler As Timer = Nothing

    Public Sub New(ByVal owner As Control)
        Me.RedrawControl = owner
    End Sub

    Public Sub AddDragStarting(ByVal handler As ComponentModel.CancelEventHandler)
        AddHandler DragStarting, handler
    End Sub

    Public Sub RemoveDragStarting(ByVal handler As ComponentModel.CancelEventHandler)
        RemoveHandler DragStarting, handler
    End Sub

    Public Sub AddValueChanged(ByVal handler As EventHandler)
        AddHandler ValueChanged, handler
    End Sub

    Public Sub RemoveValueChanged(ByVal handler As EventHandler)
        RemoveHandler ValueChanged, handler
    End Sub

    Public Sub AddDragEnded(ByVal handler As EventHandler)
        AddHandler DragEnded, handler
    End Sub

    Public Sub RemoveDragEnded(ByVal handler As EventHandler)
        RemoveHandler DragEnded, handler
    End Sub

    ''' <summary>
    ''' Disposes the timer, the overlay renderer (only when a timer was made), FillBrush and the
    ''' thumb bitmap. Objects assigned to those fields therefore belong to this instance and must
    ''' not be used after Release.
    ''' </summary>
    Public Sub Release()
        If OverlayThrottler IsNot Nothing Then
            OverlayThrottler.Dispose()
            OverlayThrottler = Nothing
            Overlay.ylq()
        End If
        If FillBrush IsNot Nothing Then
            FillBrush.Dispose()
            FillBrush = Nothing
        End If
        If ImageMarker IsNot Nothing Then
            ImageMarker.Dispose()
            ImageMarker = Nothing
        End If
    End Sub

    Public Sub SetOwner(ByVal owner As Control)
        Me.RedrawControl = owner
    End Sub

    Public Function GetValue() As Double
        Return Me.Value_
    End Function

    ''' <summary>
    ''' Redraws only when enabled and an owner is set. It never raises ValueChanged, so programmatic
    ''' updates do not look like user input.
    ''' </summary>
    Public Sub SetValue(ByVal value As Double)
        If value = Me.Value_ Then Exit Sub
        Me.Value_ = value

        If Me.IsEnabled Then RedrawControl?.Invalidate(Me.Bounds)
    End Sub

    Public Function GetThumbBitmap() As Bitmap
        Return Me.ImageMarker
    End Function

    ''' <summary>
    ''' markerImage must not be Nothing because its size is read at once; the cached size drives
    ''' GetOffsetMax.
    ''' </summary>
    Public Sub SetThumbBitmap(ByVal markerImage As Bitmap)
        Me.ImageMarker = markerImage
        Me.ImageMarkerSize = Me.ImageMarker.Size
    End Sub

    ''' <summary>
    ''' Example: Bounds.Left 10, width 110 and a 10-pixel thumb give a travel of 100, so value 0.25
    ''' puts the thumb at X 35. ThumbOffset is applied only in the horizontal case.
    ''' </summary>
    Public Function GetThumbBounds() As Rectangle
        If Me.Orientation = Orientation.Horizontal Then
            Return New Rectangle(Me.Bounds.Left + GetMarkerOffset(GetValue()), Me.Bounds.Top + Me.ThumbOffset, GetThumbBitmap.Width, GetThumbBitmap.Height)
        Else
            Return New Rectangle(Me.Bounds.Left, Me.Bounds.Top + GetMarkerOffset(GetValue()), GetThumbBitmap.Width, GetThumbBitmap.Height)
        End If
    End Function

    ''' <summary>
    ''' Rounds half away from zero, so 12.5 becomes 13. In high-quality mode the product is first
    ''' narrowed to Single, matching the Single offset Draw uses.
    ''' </summary>
    Private Function GetMarkerOffset(ByVal value As Double) As Integer
        If Not Me.HighQuality Then
            Return CInt(Math.Round(value * GetOffsetMax(), MidpointRounding.AwayFromZero))
        Else
            Return CInt(Math.Round(CSng(value * GetOffsetMax()), MidpointRounding.AwayFromZero))
        End If
    End Function

    ''' <summary>
    ''' Maps a cursor to a value from its X alone, centring the thumb on the cursor. With Left 10, a
    ''' 10-pixel thumb and travel 100, X 70 gives (70-10-5)/100 = 0.55; results below 0 and above 1
    ''' are clamped.
    ''' </summary>
    Public Function PixelToValue(ByVal cursor As Point) As Double
        Dim x As Integer = cursor.X - Me.Bounds.Left - Me.ImageMarkerSize.Width \ 2
        Dim markerBounds As Rectangle = GetThumbBounds()

        ' Returns -1 when the cursor X lies over the thumb. The thumb's own Top is used as Y, so
        ' the vertical cursor position never affects this test.
        If markerBounds.Contains(New Point(cursor.X, GetThumbBounds().Top)) Then
            Return -1
        ElseIf x <= 0 Then
            Return 0
        ElseIf x >= GetOffsetMax() Then
            Return 1
        End If

        Return x / GetOffsetMax()
    End Function

    ''' <summary>
    ''' Travel in pixels along the active axis; it is zero or negative when the thumb is as large as
    ''' the bounds.
    ''' </summary>
    Private Function GetOffsetMax() As Integer
        If Me.Orientation = Orientation.Horizontal Then
            Return Me.Bounds.Width - Me.ImageMarkerSize.Width
        Else
            Return Me.Bounds.Height - Me.ImageMarkerSize.Height
        End If
    End Function

    Public Function GetAnimating() As Boolean
        Return Me.doAnimate
    End Function

    ''' <summary>
    ''' Unchanged calls return at once. Turning animation on cancels any drag without raising
    ''' DragEnded, since input is ignored while animating.
    ''' </summary>
    Public Sub SetAnimating(ByVal animate As Boolean)
        If animate = Me.doAnimate Then Exit Sub
        Me.doAnimate = animate

        If Me.Dragging Then
            Me.Dragging = False
            RedrawControl.Capture = False
        End If

        If Me.doAnimate Then
            ' The renderer is rebuilt when none exists, when ylu returns True, or when the needed
            ' width (Bounds.Width plus 6) exceeds yly. The 6 extra pixels cover the 0 to 5 shift
            ' applied on each tick.
            If Me.Overlay Is Nothing OrElse Me.Overlay.ylu() OrElse Me.Bounds.Width + 6 > Me.Overlay.yly() Then
                Me.Overlay?.ylq()
                Me.Overlay = New FileServices.AlbumArtRenderer(New Size(Me.Bounds.Width + 6, Me.Bounds.Height - Me.ChannelPadding.Vertical))
            End If
            Me.Overlay.yme(New FileServices.PaintCallback(AddressOf DrawOverlay))
            Me.OverlayOffsetX = 0
            Program.InvokeOnUi(New MethodInvoker(AddressOf SetShowOverlayThrottler))
        Else
            ' Turning animation off stops the timer but keeps it for reuse, and invalidates so
            ' Draw paints the normal slider again.
            If Me.OverlayThrottler IsNot Nothing Then Me.OverlayThrottler.Stop()
            RedrawControl.Invalidate(Me.Bounds)
        End If
    End Sub

    ''' <summary>
    ''' Paints the stripe pattern: first the back colour, then 3-pixel dashes every 6 pixels in each
    ''' row. startx steps 4, 3, 2, 1, 0, 5, 4 down the rows, shifting each row one pixel left. This
    ''' gives diagonal stripes that repeat every 6 pixels horizontally.
    ''' </summary>
    Private Sub DrawOverlay(ByVal g As Graphics)
        Using b As New SolidBrush(Me.Theme.BackColor)
            g.FillRectangle(b, New Rectangle(0, 0, Me.Bounds.Width + 6, Me.Bounds.Height - Me.ChannelPadding.Vertical))
        End Using

        Using p As New Pen(Me.Theme.AccentColor)
            Dim startx As Integer = 5
            For i As Integer = 0 To Me.Bounds.Height - Me.ChannelPadding.Vertical - 1
                If startx = 0 Then startx = 5 Else startx -= 1
                ' Starting at -5 lets dashes that begin left of the image still cover its first
                ' columns.
                For j As Integer = -5 To Me.Bounds.Width + 5 Step 6
                    g.DrawLine(p, j + startx, i, j + startx + 2, i)
                Next
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Creates the 50 ms timer on first use only, so the Tick handler is attached once.
    ''' </summary>
    Private Sub SetShowOverlayThrottler()
        If OverlayThrottler Is Nothing Then
            OverlayThrottler = New Timer With {.Interval = 50}
            AddHandler OverlayThrottler.Tick, AddressOf Me.OverlayTimer_Tick
        End If

        OverlayThrottler.Start()
    End Sub

    ''' <summary>
    ''' Each tick moves the offset through 0 to 5 and back to 0, matching the 6-pixel stripe period
    ''' so the motion loops without a jump. It paints straight onto the owner instead of
    ''' invalidating it.
    ''' </summary>
    Private Sub OverlayTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        If Me.doAnimate Then
            ' Any exception while drawing is swallowed, so a failed tick does not stop the timer.
            Try
                If Me.OverlayOffsetX >= 5 Then
                    Me.OverlayOffsetX = 0
                Else
                    Me.OverlayOffsetX += 1
                End If
                Using g As Graphics = RedrawControl.CreateGraphics()
                    ' The target rectangle excludes the top and bottom ChannelPadding, the same
                    ' height the renderer was created with.
                    Me.Overlay.ymd(g, New Rectangle(Me.Bounds.X, Me.Bounds.Y + ChannelPadding.Top, Me.Bounds.Width, Me.Bounds.Height - ChannelPadding.Vertical), New Point(Me.OverlayOffsetX, 0))
                End Using
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Ignores non-left buttons, a disabled slider, animation and a drag already in progress, then
    ''' lets DragStarting veto the press.
    ''' </summary>
    Public Sub OnMouseDown(ByVal e As MouseEventArgs)
        If e.Button <> MouseButtons.Left Then Exit Sub
        If Not Me.IsEnabled Then Exit Sub
        If Me.doAnimate Then Exit Sub
        If Me.Dragging Then Exit Sub

        Dim cancel As New ComponentModel.CancelEventArgs
        RaiseEvent DragStarting(Me, cancel)
        If cancel.Cancel Then Exit Sub

        ' A press off the thumb first jumps the thumb so its centre is under the cursor, clamped
        ' to the travel. With Left 10, a 10-pixel thumb and travel 100, X 200 gives 185, which is
        ' clamped to 100 for value 1. A press on the thumb keeps the value and only starts a drag.
        If Not GetThumbBounds().Contains(e.Location) Then
            Dim positionX As Integer = If(Me.Orientation = Orientation.Horizontal, e.X - Me.Bounds.Left - Me.ImageMarkerSize.Width \ 2, e.Y - Me.Bounds.Top - Me.ImageMarkerSize.Height \ 2)

            If positionX < 0 Then
                positionX = 0
            ElseIf positionX > GetOffsetMax() Then
                positionX = GetOffsetMax()
            End If

            Me.Value_ = positionX / GetOffsetMax()
            RedrawControl.Invalidate(Me.Bounds)
            RaiseEvent ValueChanged(Me, EventArgs.Empty)
        End If

        ' Records the press point and the thumb's pixel offset after any jump; OnMouseMove uses
        ' both as its baseline.
        Me.DragMousePoint = e.Location
        Me.DragValue = GetMarkerOffset(GetValue())
        Me.Dragging = True
        ' Mouse capture keeps move and up events arriving while the cursor is outside the owner.
        RedrawControl.Capture = True
    End Sub

    ''' <summary>
    ''' DragEnded fires only if a drag was active, so stray mouse-ups are ignored.
    ''' </summary>
    Public Sub OnMouseUp()
        If Me.Dragging Then
            RedrawControl.Capture = False
            Me.Dragging = False
            RaiseEvent DragEnded(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Only moves made with the left button held during a drag count. The vertical branch measures
    ''' Y and the horizontal branch measures X; otherwise the two branches match.
    ''' </summary>
    Public Sub OnMouseMove(ByVal e As MouseEventArgs)
        If e.Button <> MouseButtons.Left Then Exit Sub
        If Not Me.Dragging Then Exit Sub

        If Me.Orientation <> Orientation.Horizontal Then
            Dim deltaY As Integer = e.Y - Me.DragMousePoint.Y
            Dim preDragValue As Integer = GetMarkerOffset(GetValue())
            Dim postDragValue As Integer = Me.DragValue + deltaY

            If postDragValue < 0 Then
                postDragValue = 0
            ElseIf postDragValue > GetOffsetMax() Then
                postDragValue = GetOffsetMax()
            End If

            ' The value is always snapped to the new whole-pixel offset, but the redraw and
            ' ValueChanged happen only when that offset differs from the previous one.
            Me.Value_ = postDragValue / GetOffsetMax()
            If postDragValue <> preDragValue Then
                If Me.IsEnabled Then RedrawControl.Invalidate(Me.Bounds)
                RaiseEvent ValueChanged(Me, EventArgs.Empty)
            End If
        Else
            Dim deltaX As Integer = e.X - Me.DragMousePoint.X
            Dim preDragValue As Integer = GetMarkerOffset(GetValue())
            ' The new offset is the start offset plus the cursor's travel, clamped to the range:
            ' starting at offset 25 with the press at X 50, a move to X 58 gives 33 and value
            ' 0.33.
            Dim postDragValue As Integer = Me.DragValue + deltaX

            If postDragValue < 0 Then
                postDragValue = 0
            ElseIf postDragValue > GetOffsetMax() Then
                postDragValue = GetOffsetMax()
            End If

            Me.Value_ = postDragValue / GetOffsetMax()
            If postDragValue <> preDragValue Then
                If Me.IsEnabled Then RedrawControl.Invalidate(Me.Bounds)
                RaiseEvent ValueChanged(Me, EventArgs.Empty)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns baseWidth, either as the caller passed it or as computed by the tile or brush path;
    ''' Single.MinValue asks the brush path to compute it.
    ''' </summary>
    Public Function Draw(ByVal g As Graphics, ByVal drawBounds As Rectangle, ByVal baseWidth As Single) As Single
        ' An empty rectangle means drawing at Bounds.
        If drawBounds.IsEmpty Then drawBounds = Me.Bounds

        If Me.HighQuality Then
            g.PixelOffsetMode = PixelOffsetMode.Half
            g.SmoothingMode = SmoothingMode.AntiAlias
        Else
            g.PixelOffsetMode = PixelOffsetMode.None
        End If

        ' value holds the thumb's pixel offset: fractional in high-quality mode and rounded
        ' otherwise, as in GetMarkerOffset.
        Dim value As Single
        If Me.HighQuality Then
            value = CSng(GetValue() * GetOffsetMax())
        Else
            value = CInt(Math.Round(GetValue() * GetOffsetMax(), MidpointRounding.AwayFromZero))
        End If

        ' Nothing is painted while disabled or animating, but the graphics modes are still reset
        ' below.
        If Me.IsEnabled AndAlso Not Me.doAnimate Then

            ' The vertical orientation only fills drawBounds with FillColor; no thumb or progress
            ' is drawn.
            If Orientation = Orientation.Vertical Then

                Using sb As New SolidBrush(Me.FillColor)
                    g.FillRectangle(sb, drawBounds)
                End Using

            Else

                'draw strip background
                If Me.TileImages IsNot Nothing Then
                    ' In the tile path the filled width runs from the left padding to the thumb's
                    ' right edge. With value 25, a 10-pixel thumb, left padding 5 and TileWidth 8,
                    ' baseWidth is 30, so 3 copies of the last tile are drawn and TileImages(6)
                    ' ends the strip. TileImages therefore needs at least TileWidth entries, and
                    ' this path draws neither a thumb nor a remainder fill.
                    If value > Me.TrackPadding.Left Then
                        baseWidth = value + Me.ImageMarkerSize.Width - Me.TrackPadding.Left
                        Dim newWidth As Int32 = CInt(Fix(baseWidth / Me.TileWidth))
                        Dim stripAdjust As Int32 = CInt(Fix(baseWidth Mod Me.TileWidth))
                        Dim offsetPos As New Point(drawBounds.Left + Me.TrackPadding.Left, drawBounds.Top + Me.TrackPadding.Top)

                        Dim lastImage As Bitmap = Me.TileImages(Me.TileImages.Length - 1)
                        For j As Integer = 0 To newWidth - 1
                            g.DrawImage(lastImage, offsetPos)
                            offsetPos.X += Me.TileWidth
                        Next

                        Dim img As Bitmap = Me.TileImages(stripAdjust)
                        ' The partial tile is cut off at the right edge of drawBounds when a full
                        ' tile would overhang it.
                        g.DrawImage(img, offsetPos.X, offsetPos.Y, New Rectangle(0, 0, If(offsetPos.X + Me.TileWidth <= drawBounds.Right, Me.TileWidth, drawBounds.Right - offsetPos.X - 1), img.Height), GraphicsUnit.Pixel)
                    End If

                Else
                    If Me.FillBrush IsNot Nothing AndAlso value > Me.TrackPadding.Left Then
                        ' The width is computed here only when the caller passed Single.MinValue;
                        ' high-quality mode adds 0.6 pixel to the offset.
                        If baseWidth = Single.MinValue Then
                            baseWidth = If(Me.HighQuality = False, value, value + 0.6F) - Me.TrackPadding.Left
                        End If
                        Dim rect As New RectangleF(CSng(drawBounds.Left + Me.TrackPadding.Left), CSng(drawBounds.Top + Me.TrackPadding.Top), baseWidth, CSng(drawBounds.Height - Me.TrackPadding.Vertical))
                        Dim texture As TextureBrush = TryCast(Me.FillBrush, TextureBrush)

                        If texture IsNot Nothing Then
                            ' The texture is shifted to start at the fill's corner and reset
                            ' afterwards, so the brush is not left transformed for its next use.
                            texture.TranslateTransform(rect.X, rect.Y)
                            g.FillRectangle(texture, rect)
                            texture.ResetTransform()
                        Else
                            g.FillRectangle(Me.FillBrush, rect)
                        End If
                    End If

                    'draw marker
                    Dim pntImage As New PointF(drawBounds.Left + value, CSng(drawBounds.Top + Me.TrackPadding.Top + Me.ThumbOffset))
                    Dim emptyArea As RectangleF

                    ' Without a thumb the empty area starts at the value offset; with one it
                    ' starts after the thumb, so the remainder fill never covers the thumb.
                    If Not Me.DrawThumb Then
                        emptyArea = New RectangleF(pntImage, New Size(0, 0))
                    Else
                        ' The thumb is pulled left so it never overhangs the right edge.
                        If pntImage.X + Me.ImageMarkerSize.Width > drawBounds.Right Then pntImage.X = drawBounds.Right - Me.ImageMarkerSize.Width
                        Dim markerImage As Bitmap = GetThumbBitmap()

                        If Me.UseOverrideImage AndAlso Me.OverrideImage IsNot Nothing Then
                            markerImage = Me.OverrideImage
                        End If

                        ' The bitmap is drawn whole only when it fits the height (or CompactLayout
                        ' is off), there is no vertical track padding and DrawFullImage is False.
                        ' Otherwise its source is cropped to the height left after padding and
                        ' ThumbOffset.
                        If (Not BarImageRenderer.CompactLayout OrElse Me.ThumbOffset + Me.ImageMarkerSize.Height <= drawBounds.Height) AndAlso Me.TrackPadding.Vertical = 0 AndAlso Not Me.DrawFullImage Then
                            g.DrawImage(markerImage, pntImage)
                        Else
                            g.DrawImage(markerImage, pntImage.X, pntImage.Y, New Rectangle(0, 0, Me.ImageMarkerSize.Width, drawBounds.Height - Me.TrackPadding.Vertical - Me.ThumbOffset), GraphicsUnit.Pixel)
                        End If

                        emptyArea = New RectangleF(pntImage, New Size(Me.ImageMarkerSize.Width, 0))
                    End If

                    ' An empty FillColor skips painting the unfilled remainder of the track.
                    If Not Me.FillColor.IsEmpty Then
                        emptyArea = New RectangleF(emptyArea.Right, CSng(drawBounds.Top + Me.TrackPadding.Top), drawBounds.Right - emptyArea.Right, CSng(drawBounds.Height - Me.TrackPadding.Vertical))

                        If emptyArea.Width > 0 Then
                            Using sb As New SolidBrush(Me.FillColor)
                                g.FillRectangle(sb, emptyArea)
                            End Using
                        End If
                    End If
                End If

            End If

        End If

        ' Both modes are reset to their defaults so the caller's Graphics is not left in
        ' anti-aliased or half-offset mode.
        g.SmoothingMode = SmoothingMode.None
        g.PixelOffsetMode = PixelOffsetMode.None
        Return baseWidth
    End Function
End Class
