' Renders the player's vector-style glyphs (transport buttons, toolbar toggles, menu and caption
' icons, selector chevrons, panel toggles, a rating star) and artwork placeholders with GDI+,
' either onto new 32-bit premultiplied bitmaps or onto a caller's Graphics. Most glyphs come in
' pairs: a Get function sizes and allocates the bitmap, opens a Graphics on it and hands it to the
' matching Draw routine. The Draw routine derives every coordinate from Display's DPI scale, so
' one set of proportions serves all scaling factors. Draw routines change SmoothingMode and
' PixelOffsetMode on the Graphics they receive, and many reset both to None on exit, so callers
' sharing a Graphics must not rely on earlier settings. Circular artwork masks are built once per
' size and colour combination and kept in a locked shared dictionary until ClearCropToCircleMask
' disposes them.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Text

Friend Class ImageGenerator

#Region "Button Drawing Methods"
    ''' <summary>
    ''' The caller owns the returned bitmap. When the border colour of metroButtonColors has alpha 0
    ''' (the default), the bitmap is exactly buttonSize. Otherwise it is 16 scaled pixels larger in
    ''' each dimension, which leaves room for the ring DrawPlayButton paints around the glyph.
    ''' </summary>
    Public Shared Function GetPlayButton(buttonSize As Size, fg As Color, Optional metroButtonColors As ColorElement = Nothing) As Bitmap
        Dim containerSize = If(metroButtonColors.BorderColor.A = 0, buttonSize, New Size(buttonSize.Width + Display.DpiScaledPx(16), buttonSize.Height + Display.DpiScaledPx(16)))
        Dim bmp As Bitmap = New Bitmap(containerSize.Width, containerSize.Height, PixelFormat.Format32bppPArgb)
        Using g = Graphics.FromImage(bmp)
            DrawPlayButton(g, containerSize, buttonSize, fg, metroButtonColors)
        End Using
        Return bmp
    End Function
    ''' <summary>
    ''' The glyph is centred in containerSize with integer division. For example, a 40x40 container
    ''' and a 24x24 button give an origin of (8,8). Containers the same size as the button start at
    ''' (0,0). Both smoothing and pixel offset are left at None on return.
    ''' </summary>
    Public Shared Sub DrawPlayButton(g As Graphics, containerSize As Size, buttonSize As Size, fg As Color, metroButtonColors As ColorElement)
        g.PixelOffsetMode = PixelOffsetMode.HighQuality
        g.SmoothingMode = SmoothingMode.AntiAlias
        Dim pt = New Point((containerSize.Width - buttonSize.Width) \ 2, (containerSize.Height - buttonSize.Height) \ 2)

        If metroButtonColors.BorderColor.A <> 0 Then
            ' The ring starts 3 scaled pixels left of and 4.5 above the glyph origin and is 7
            ' scaled pixels larger than the button. The uneven offsets balance the triangle, which
            ' sits right of centre. Buttons at least 24 scaled pixels wide get a ring one more
            ' scaled pixel larger on every side.
            Dim rect = New RectangleF(New PointF(pt.X - 3.0F * Display.DpiScale, pt.Y - 4.5F * Display.DpiScale), New Size(buttonSize.Width + Display.DpiScaledPx(7), buttonSize.Height + Display.DpiScaledPx(7)))
            If buttonSize.Width >= Display.DpiScaledPx(24) Then rect.Inflate(Display.DpiScaledPx(1), Display.DpiScaledPx(1))
            ' An empty BackColor leaves the disc unfilled, so only the outline ring is drawn.
            If Not metroButtonColors.BackColor.IsEmpty Then
                Using sb = New SolidBrush(metroButtonColors.BackColor)
                    g.FillEllipse(sb, rect)
                End Using
            End If
            Using p = New Pen(metroButtonColors.BorderColor, 2.5F * Display.DpiScale)
                g.DrawEllipse(p, rect)
            End Using
        End If

        ' At 125% scaling or below, the triangle is raised by one pixel.
        If Display.DpiScale <= 1.25 Then pt.Y -= 1
        ' The arrow half-height is 40% of the button width, and the rightward shift is 30% of
        ' that, rounded to an integer. For example, a width of 20 gives a stride of 8 and an
        ' adjustment of 2.4, which rounds to 2.
        Dim stride = CInt(buttonSize.Width * 0.4)
        Dim leftAdjustment As Integer = stride * 0.3
        ' With rightToLeft True, DrawArrow draws a triangle whose apex points right, which is the
        ' play shape.
        DrawArrow(g, New Rectangle(pt, buttonSize), stride, leftAdjustment, True, fg)
        g.SmoothingMode = SmoothingMode.None
        g.PixelOffsetMode = PixelOffsetMode.None
    End Sub
    ''' <summary>
    ''' Uses the same container rule as GetPlayButton. A non-transparent border colour adds 16
    ''' scaled pixels in each dimension for the ring.
    ''' </summary>
    Public Shared Function GetPauseButton(buttonSize As Size, fg As Color, Optional metroButtonColors As ColorElement = Nothing) As Bitmap
        Dim containerSize = If(metroButtonColors.BorderColor.A = 0, buttonSize, New Size(buttonSize.Width + Display.DpiScaledPx(16), buttonSize.Height + Display.DpiScaledPx(16)))
        Dim bmp As Bitmap = New Bitmap(containerSize.Width, containerSize.Height, PixelFormat.Format32bppPArgb)
        Using g = Graphics.FromImage(bmp)
            DrawPauseButton(g, containerSize, buttonSize, fg, metroButtonColors)
        End Using
        Return bmp
    End Function
    ''' <summary>
    ''' The ring differs slightly from the play ring: it is offset 2 and 4 scaled pixels and grows
    ''' by 6. Smoothing is switched on only while the ring is drawn. With a ring, buttons narrower
    ''' than 22 scaled pixels move their bars one pixel right.
    ''' </summary>
    Public Shared Sub DrawPauseButton(g As Graphics, containerSize As Size, buttonSize As Size, fg As Color, metroButtonColors As ColorElement)
        Dim pt = New Point((containerSize.Width - buttonSize.Width) \ 2, (containerSize.Height - buttonSize.Height) \ 2)

        If metroButtonColors.BorderColor.A <> 0 Then
            g.PixelOffsetMode = PixelOffsetMode.HighQuality
            g.SmoothingMode = SmoothingMode.AntiAlias
            Dim rect = New RectangleF(New PointF(pt.X - 2.0F * Display.DpiScale, pt.Y - 4.0F * Display.DpiScale), New Size(buttonSize.Width + Display.DpiScaledPx(6), buttonSize.Height + Display.DpiScaledPx(6)))
            If buttonSize.Width >= Display.DpiScaledPx(24) Then rect.Inflate(Display.DpiScaledPx(1), Display.DpiScaledPx(1))
            If Not metroButtonColors.BackColor.IsEmpty Then
                Using sb = New SolidBrush(metroButtonColors.BackColor)
                    g.FillEllipse(sb, rect)
                End Using
            End If
            Using p = New Pen(metroButtonColors.BorderColor, 2.5F * Display.DpiScale)
                g.DrawEllipse(p, rect)
            End Using
            g.SmoothingMode = SmoothingMode.None
            g.PixelOffsetMode = PixelOffsetMode.None
            If buttonSize.Width < Display.DpiScaledPx(22) Then pt.X += 1
        End If

        Using sb = New SolidBrush(fg)
            ' The first bar starts 25% of the width in, is 25% wide and 75% tall. Its top is
            ' offset by half of the 20% left over after an 80% height. For a 20x20 button this
            ' gives x = pt.X+5, y = pt.Y+2, and a 5x15 bar.
            Dim rect = New RectangleF(pt.X + CInt(buttonSize.Width * 0.25F), pt.Y + (buttonSize.Height - CInt(buttonSize.Height * 0.8F)) \ 2, CInt(buttonSize.Width * 0.25F), CInt(buttonSize.Height * 0.75F))
            ' Bars at least 6 scaled pixels wide are drawn anti-aliased, with a half-pixel left
            ' shift and a quarter-pixel trim. In that case SmoothingMode stays AntiAlias after the
            ' method returns. Narrower bars are drawn without smoothing so they keep crisp edges.
            If rect.Width >= Display.DpiScaledPx(6) Then
                g.SmoothingMode = SmoothingMode.AntiAlias
                rect.X -= 0.5F
                rect.Width -= 0.25F
                g.FillRectangle(sb, rect)
                ' The second bar starts after the first bar's right edge, plus a gap of one
                ' twelfth of the button width. For a width of 24 the gap is 2 pixels, plus the
                ' half pixel added in this branch.
                rect.X = rect.Right + 0.5F + buttonSize.Width \ 12
            Else
                ' At exactly 100% there is no nudge. Scales above 100% and below 125% shift the
                ' bars half a pixel right, and 125% or more shifts them a full pixel.
                If Display.DpiScale >= 1.25 Then rect.X += 1 Else If Display.DpiScale > 1 AndAlso Display.DpiScale < 1.25 Then rect.X += 0.5F
                g.FillRectangle(sb, rect)
                rect.X = rect.Right + buttonSize.Width \ 12
            End If
            ' Draws the second bar at the X computed in whichever branch ran. Both bars share
            ' width, top and height.
            g.FillRectangle(sb, rect)
        End Using
    End Sub
    ''' <summary>
    ''' No ring variant exists for stop, so the bitmap is exactly buttonSize and the glyph origin is
    ''' (0,0).
    ''' </summary>
    Public Shared Function GetPlayStopButton(buttonSize As Size, fg As Color) As Bitmap
        Dim bmp As Bitmap = New Bitmap(buttonSize.Width, buttonSize.Height, PixelFormat.Format32bppPArgb)
        Using g = Graphics.FromImage(bmp)
            DrawPlayStopButton(g, buttonSize, buttonSize, fg)
        End Using
        Return bmp
    End Function
    Public Shared Sub DrawPlayStopButton(g As Graphics, containerSize As Size, buttonSize As Size, fg As Color)
        Dim pt = New Point((containerSize.Width - buttonSize.Width) \ 2, (containerSize.Height - buttonSize.Height) \ 2)
        Using sb = New SolidBrush(fg)
            ' The square is 30% in from the left, 33% down, 40% wide and 35% tall, each rounded
            ' with CInt. For example, a 32-pixel button gives x 10, y 11 (10.56 rounds up), width
            ' 13 and height 11.
            g.FillRectangle(sb, New Rectangle(pt.X + CInt(buttonSize.Width * 0.3F), pt.Y + CInt(buttonSize.Height * 0.33F), CInt(buttonSize.Width * 0.4F), CInt(buttonSize.Height * 0.35F)))
        End Using
    End Sub
    Public Shared Function GetPlayPreviousButton(buttonSize As Size, fg As Color, Optional metroButtonColors As ColorElement = Nothing) As Bitmap
        Dim containerSize = If(metroButtonColors.BorderColor.A = 0, buttonSize, New Size(buttonSize.Width + Display.DpiScaledPx(16), buttonSize.Height + Display.DpiScaledPx(16)))
        Dim bmp As Bitmap = New Bitmap(containerSize.Width, containerSize.Height, PixelFormat.Format32bppPArgb)
        Using g = Graphics.FromImage(bmp)
            DrawPlayPreviousButton(g, containerSize, buttonSize, fg, metroButtonColors)
        End Using
        Return bmp
    End Function
    ''' <summary>
    ''' The public entry point always passes flip False. The one-pixel vertical nudge for mirrored
    ''' drawing is only reachable through DrawPlayNextButton.
    ''' </summary>
    Public Shared Sub DrawPlayPreviousButton(g As Graphics, containerSize As Size, buttonSize As Size, fg As Color, metroButtonColors As ColorElement)
        DrawPlayPreviousButton(g, containerSize, buttonSize, fg, metroButtonColors, False)
    End Sub
    ''' <summary>
    ''' Draws two overlapping left-pointing triangles and, when there is no ring, a thin bar at
    ''' their left. The flip flag means the caller will mirror the result horizontally afterwards.
    ''' </summary>
    Private Shared Sub DrawPlayPreviousButton(g As Graphics, containerSize As Size, buttonSize As Size, fg As Color, metroButtonColors As ColorElement, flip As Boolean)
        g.PixelOffsetMode = PixelOffsetMode.HighQuality
        g.SmoothingMode = SmoothingMode.AntiAlias
        Dim pt = New Point((containerSize.Width - buttonSize.Width) \ 2, (containerSize.Height - buttonSize.Height) \ 2)
        Dim circle = metroButtonColors.BorderColor.A <> 0

        If circle Then
            ' This ring uses fractional sizes, growing by 5.25 scaled pixels. It is drawn with a
            ' 2-scaled-pixel pen, thinner than the 2.5 used for play and pause.
            Dim rect = New RectangleF(New PointF(pt.X - 3.0F * Display.DpiScale, pt.Y - 2.5F * Display.DpiScale), New SizeF(buttonSize.Width + 5.25F * Display.DpiScale, buttonSize.Height + 5.25F * Display.DpiScale))
            If Not metroButtonColors.BackColor.IsEmpty Then
                Using sb = New SolidBrush(metroButtonColors.BackColor)
                    g.FillEllipse(sb, rect)
                End Using
            End If
            Using p = New Pen(metroButtonColors.BorderColor, 2 * Display.DpiScale)
                g.DrawEllipse(p, rect)
            End Using
        End If

        ' The stride is 30% of the width, and the shift is (stride + 0.5) / 2.5 rounded to an
        ' integer. For example, a width of 20 gives a stride of 6 and 6.5 / 2.5 = 2.6, which
        ' rounds to 3. With a ring, 2 scaled pixels are taken off so the pair sits further left
        ' inside the circle.
        Dim stride = CInt(buttonSize.Width * 0.3F)
        Dim leftAdjustment As Integer = ((stride + 0.5) / 2.5)
        If circle Then leftAdjustment -= Display.DpiScaledPx(2)
        ' Only at exactly 125% and only for the mirrored next button, the glyph moves down one
        ' pixel.
        If flip AndAlso Display.DpiScale = 1.25 Then pt.Y += 1
        ' Both triangles are one pixel right of the centred origin. The second is shifted a
        ' further stride to the left, so it overlaps the first and forms the double arrow.
        DrawArrow(g, New Rectangle(New Point(pt.X + 1, pt.Y), buttonSize), stride, leftAdjustment, False, fg)
        DrawArrow(g, New Rectangle(New Point(pt.X + 1, pt.Y), buttonSize), stride, leftAdjustment - stride, False, fg)

        ' The skip bar is 1.75 scaled pixels wide. It stands just left of the arrows and is 1.7
        ' pixels shorter than the arrow height (stride*2). Its top is moved down 0.85 to keep it
        ' centred on the arrows.
        If Not circle Then
            Using sb = New SolidBrush(fg)
                g.FillRectangle(sb, New RectangleF(pt.X + ((buttonSize.Width - stride) \ 2) - stride + 2, pt.Y + (buttonSize.Height - stride * 2) \ 2 + 0.85F, Display.GetDpiScaledWidth(1.75), stride * 2 - 1.7F))
            End Using
        End If
        g.SmoothingMode = SmoothingMode.None
        g.PixelOffsetMode = PixelOffsetMode.None
    End Sub
    ''' <summary>
    ''' The next button is the previous-button bitmap mirrored horizontally, ring offsets included.
    ''' This path always uses flip False, so the 125% nudge of DrawPlayNextButton does not apply
    ''' here.
    ''' </summary>
    Public Shared Function GetPlayNextButton(buttonSize As Size, fg As Color, Optional metroButtonColors As ColorElement = Nothing) As Bitmap
        Dim bmp = GetPlayPreviousButton(buttonSize, fg, metroButtonColors)
        bmp.RotateFlip(RotateFlipType.RotateNoneFlipX)
        Return bmp
    End Function
    ''' <summary>
    ''' Mirroring works on a whole image, so the glyph is first rendered into a temporary
    ''' container-sized bitmap. The flipped bitmap is then drawn at (0,0) of g, matching the other
    ''' Draw routines, which also lay out from the origin.
    ''' </summary>
    Public Shared Sub DrawPlayNextButton(g As Graphics, containerSize As Size, buttonSize As Size, fg As Color, metroButtonColors As ColorElement)
        Using bmp As Bitmap = New Bitmap(containerSize.Width, containerSize.Height, PixelFormat.Format32bppPArgb)
            Using gc = Graphics.FromImage(bmp)
                DrawPlayPreviousButton(gc, containerSize, buttonSize, fg, metroButtonColors, True)
            End Using
            bmp.RotateFlip(RotateFlipType.RotateNoneFlipX)
            g.DrawImage(bmp, New Point(0, 0))
        End Using
    End Sub
    ''' <summary>
    ''' Keeps three cached bitmaps in the caller's variables. If the play bitmap already exists at
    ''' this width, nothing is redrawn. Otherwise all three are disposed and rebuilt, so the three
    ''' references must be either all Nothing or all set together.
    ''' </summary>
    Public Shared Sub DrawAlbumPlayButtons(buttonSize As Integer, ByRef albumPlayButton As Bitmap, ByRef albumPauseButton As Bitmap, ByRef albumStopButton As Bitmap)
        If albumPlayButton IsNot Nothing AndAlso albumPlayButton.Width = buttonSize Then Return
        If albumPlayButton IsNot Nothing Then
            albumPlayButton.Dispose()
            albumPauseButton.Dispose()
            albumStopButton.Dispose()
        End If
        albumPlayButton = New Bitmap(buttonSize, buttonSize, PixelFormat.Format32bppPArgb)
        albumPauseButton = New Bitmap(buttonSize, buttonSize, PixelFormat.Format32bppPArgb)
        albumStopButton = New Bitmap(buttonSize, buttonSize, PixelFormat.Format32bppPArgb)

        ' Opacity of the centre of the radial background gradient.
        Dim alpha = 200
        Dim highlight As ColorElement
        ' When the theme gives the button highlight no background, a content row colour is used
        ' instead. Its fore colour is replaced by the value the ColorElement indexer returns for
        ' 0.8.
        If Settings.CurrentTheme.Colors.Controls.Button.Highlight.BackColor.IsEmpty Then
            highlight = Settings.CurrentTheme.Colors.Content(2).Body.Row.[Default]
            highlight.ForeColor = highlight(0.8)
        Else
            highlight = Settings.CurrentTheme.Colors.Controls.Button.Highlight
        End If

        ' Shared background painter for all three bitmaps. The path gradient runs from the
        ' highlight back colour at alpha 200 in the centre to highlight(0.15) at the rim. A
        ' narrower bell (0.12) is used above 40 scaled pixels. The disc is inset half a pixel so
        ' its anti-aliased edge stays inside the bitmap.
        Dim paintBackground As New Win32.BitmapGraphicHandler(
            Sub(g)
                g.SmoothingMode = SmoothingMode.AntiAlias
                g.PixelOffsetMode = PixelOffsetMode.Half

                Using gp = New GraphicsPath
                    gp.AddEllipse(New RectangleF(0, 0, buttonSize, buttonSize))

                    Using sb = New PathGradientBrush(gp)
                        sb.CenterColor = Color.FromArgb(alpha, highlight.BackColor)
                        sb.SurroundColors = {highlight(0.15)}
                        sb.SetSigmaBellShape(If(buttonSize > Display.DpiScaledPx(40), 0.12F, 0.17F))
                        g.FillEllipse(sb, New RectangleF(0.5F, 0.5F, buttonSize - 1, buttonSize - 1))
                    End Using
                End Using
            End Sub)

        ' The glyph occupies 20/32 of the button. For example, a 48-pixel button gives 48*20 \ 32
        ' = 30.
        Dim contentSize As Integer = buttonSize * 20 \ 32
        Using g = Graphics.FromImage(albumPlayButton)
            paintBackground.Invoke(g)
            ' The container passed here is not the bitmap size. It is 2 pixels narrower when the
            ' artwork picture scale is below 0.2, and 2 pixels taller at 125% or below, which
            ' moves the centred glyph by one pixel. For example, with button 48 and content 30, a
            ' 48x50 container puts the glyph at (9,10) instead of (9,9). Nothing selects the
            ' variant with no ring.
            DrawPlayButton(g, New Size(buttonSize - If(Settings.PanelConfiguration.ArtworkPanel.PictureScale >= 0.2, 0, 2), buttonSize + If(Display.DpiScale > 1.25, 0, 2)), New Size(contentSize, contentSize), highlight.ForeColor, Nothing)
        End Using
        Using g = Graphics.FromImage(albumPauseButton)
            paintBackground.Invoke(g)
            DrawPauseButton(g, New Size(buttonSize, buttonSize + If(Display.DpiScale > 1.25, 0, 2)), New Size(contentSize, contentSize), highlight.ForeColor, Nothing)
        End Using
        Using g = Graphics.FromImage(albumStopButton)
            paintBackground.Invoke(g)
            DrawPlayStopButton(g, New Size(buttonSize, buttonSize), New Size(contentSize, contentSize), highlight.ForeColor)
        End Using
    End Sub
#End Region
#Region "Options Drawing Methods"
    ''' <summary>
    ''' The bitmap is one icon square. The scale multiplies a design grid roughly 12 units tall, and
    ''' the default of 1.33 fills the icon.
    ''' </summary>
    Public Shared Function GetSpeakerIcon(fg As Color, showSound As Boolean, Optional scale As Single = 1.33F) As Bitmap
        Dim iconSize = Display.IconSize
        Dim bmp As Bitmap = New Bitmap(iconSize, iconSize, PixelFormat.Format32bppPArgb)
        Using g = Graphics.FromImage(bmp)
            DrawSpeakerIcon(g, New Point(0, 0), fg, showSound, scale)
        End Using
        Return bmp
    End Function
    ''' <summary>
    ''' Coordinates are design units multiplied by scale and DPI. Scales below 1.33 move the glyph
    ''' down half a scaled pixel. The cone polygon is anti-aliased, but the sound wave is drawn with
    ''' smoothing off, and only PixelOffsetMode is reset at the end.
    ''' </summary>
    Public Shared Sub DrawSpeakerIcon(g As Graphics, pt As PointF, fg As Color, showSound As Boolean, Optional scale As Single = 1.33F)
        If scale < 1.33 Then pt.Y += 0.5F * Display.DpiScale
        scale *= Display.DpiScale
        Using sb = New SolidBrush(fg)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.PixelOffsetMode = PixelOffsetMode.Half
            ' X coordinates at 2 and 8 units are rounded away from zero so the box and the cone's
            ' back edge fall on whole pixels, while Y stays fractional. For example, scale 1.33 at
            ' 100% gives x values 5.32, 11 and 3.
            g.FillPolygon(sb, {New PointF(pt.X + 4 * scale, pt.Y + 4 * scale), New PointF(pt.X + CSng(Math.Round(8 * scale, MidpointRounding.AwayFromZero)), pt.Y + 1 * scale), New PointF(pt.X + CSng(Math.Round(8 * scale, MidpointRounding.AwayFromZero)), pt.Y + 11 * scale), New PointF(pt.X + 4 * scale, pt.Y + 8 * scale), New PointF(pt.X + CSng(Math.Round(2 * scale, MidpointRounding.AwayFromZero)), pt.Y + 8 * scale), New PointF(pt.X + CSng(Math.Round(2 * scale, MidpointRounding.AwayFromZero)), pt.Y + 4 * scale), New PointF(pt.X + 4 * scale, pt.Y + 4 * scale)})
        End Using
        g.SmoothingMode = SmoothingMode.None
        If showSound Then
            Dim x = CInt(Math.Round(8 * scale, MidpointRounding.AwayFromZero))
            Dim shift = Display.DpiScaledPx(3)
            Using p = New Pen(fg)
                ' The wave starts 3 scaled pixels right of the cone's rounded back edge. The loop
                ' runs DpiScaledPx(1) times, drawing one solid one-pixel column each time from 3
                ' to 9 units high. A final column at alpha 100 softens the right edge.
                x = CInt(pt.X + Math.Round(8 * scale, MidpointRounding.AwayFromZero)) + shift
                For i = Display.DpiScaledPx(1) - 1 To 0 Step -1
                    g.DrawLine(p, x, pt.Y + 3 * scale, x, pt.Y + 9 * scale)
                    x += 1
                Next
                p.Color = Color.FromArgb(100, p.Color)
                g.DrawLine(p, x, pt.Y + 3 * scale, x, pt.Y + 9 * scale)
            End Using
        End If
        g.PixelOffsetMode = PixelOffsetMode.None
    End Sub
    ''' <summary>
    ''' The triangle box is horizontally centred as if it were 1.5*stride wide, then moved by
    ''' leftAdjustment plus one scaled pixel. The box itself is 1.3*stride wide (stride*26\20) and
    ''' 2*stride tall, centred vertically. For example, bounds 20x20 at the origin with stride 8 and
    ''' adjustment 2 give left = 2 + (20-12)\2 + DpiScaledPx(1), top 2, width 10, height 16.
    ''' </summary>
    Public Shared Sub DrawArrow(g As Graphics, bounds As Rectangle, arrowStride As Integer, leftAdjustment As Integer, rightToLeft As Boolean, fg As Color)
        Dim rect = New Rectangle(bounds.Left + leftAdjustment + (bounds.Width - arrowStride * 3 \ 2) \ 2 + Display.DpiScaledPx(1), bounds.Top + (bounds.Height - arrowStride * 2) \ 2, arrowStride * 26 \ 20, arrowStride * 2)
        Using sb = New SolidBrush(fg)
            If rightToLeft Then
                ' rightToLeft True gives vertices at top-left, bottom-left and right-middle, so
                ' the apex points right. False mirrors this so the apex points left.
                g.FillPolygon(sb, {rect.Location, New Point(rect.Left, rect.Bottom), New Point(rect.Right, rect.Top + (rect.Bottom - rect.Top) \ 2)})
            Else
                g.FillPolygon(sb, {New Point(rect.Left, rect.Top + (rect.Bottom - rect.Top) \ 2), New Point(rect.Right, rect.Top), New Point(rect.Right, rect.Bottom)})
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Builds a right-pointing triangle from vertical one-pixel columns that each lose one pixel at
    ''' top and bottom. For example, a 4x8 bitmap gets columns spanning rows 0–7, 1–6, 2–5 and 3–4.
    ''' With expand False the bitmap is rotated 90° clockwise, so it points down.
    ''' </summary>
    Public Shared Function GetExpandCollapseIcon(fg As Color, expand As Boolean) As Bitmap
        Dim size = Display.GetDpiScaledSize(New Size(4, 8))
        Dim bmp As Bitmap = New Bitmap(size.Width, size.Height, PixelFormat.Format32bppPArgb)
        Using g = Graphics.FromImage(bmp)
            g.PixelOffsetMode = PixelOffsetMode.None
            g.SmoothingMode = SmoothingMode.None
            Dim top As Integer = 0, bottom = size.Height - 1
            Using p = New Pen(fg)
                For x = 0 To size.Width - 1
                    g.DrawLine(p, x, top, x, bottom)
                    top += 1
                    bottom -= 1
                Next
                ' SourceCopy makes the semi-transparent diagonal replace the pixels under it
                ' rather than blend onto them. This thins the triangle's body to alpha 150 along
                ' that stroke.
                g.CompositingMode = CompositingMode.SourceCopy
                p.Color = Color.FromArgb(150, fg)
                p.Width = Display.DpiScale
                g.DrawLine(p, Display.DpiScale * 2.0F - 1, size.Height * 0.5F - Display.DpiScale, Display.DpiScale, size.Height * 0.5F + Display.DpiScale - 1)
            End Using
        End Using
        If Not expand Then bmp.RotateFlip(RotateFlipType.Rotate90FlipNone)
        Return bmp
    End Function
    ''' <summary>
    ''' The height is the default font height, not the icon size, so DrawMenuIcon can line the bars
    ''' up with that font's metrics.
    ''' </summary>
    Public Shared Function GetMenuIcon(fg As Color) As Bitmap
        Dim bmp As Bitmap = New Bitmap(Display.IconSize, Display.DefaultFontHeight, PixelFormat.Format32bppPArgb)
        Using g = Graphics.FromImage(bmp)
            DrawMenuIcon(g, New Point(0, 0), fg)
        End Using
        Return bmp
    End Function
    ''' <summary>
    ''' Draws three horizontal bars 4 scaled pixels apart, working upward from the bottom bar. A
    ''' theme MenuIcon colour overrides fg. Unless the theme asks for sharp menu buttons, faint
    ''' one-pixel lines at shadowWeight and half of it soften the bar edges. The bottom bar gets one
    ''' above, the middle one on each side, and the top one below.
    ''' </summary>
    Public Shared Sub DrawMenuIcon(g As Graphics, pt As Point, fg As Color, Optional shadowWeight As Integer = 80)
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.PixelOffsetMode = PixelOffsetMode.Half
        If Not Settings.CurrentTheme.Colors.MenuIcon.IsEmpty Then fg = Settings.CurrentTheme.Colors.MenuIcon

        Dim fontOffset = Display.GetFontTopAndBase(Fonts.Default)
        Dim point1X = pt.X + Display.DpiScaledPx(2)
        Dim point2X = pt.X + Display.IconSize - Display.DpiScaledPx(2)
        ' The bottom bar's row comes from the second offset Display.GetFontTopAndBase returns for
        ' the default font. It is raised by the DPI scale less one pixel.
        Dim point1Y = pt.Y + fontOffset(1) - Display.DpiScale + 1
        ' Sharp mode turns off anti-aliasing and the soft edge lines, so the bars land on whole
        ' pixels.
        If Settings.CurrentTheme.Settings.MenuButtonSharp Then
            g.SmoothingMode = SmoothingMode.None
            g.PixelOffsetMode = PixelOffsetMode.None
        End If
        Using p = New Pen(fg, Display.DpiScale)
            Using tp = New Pen(Color.FromArgb(shadowWeight, fg))
                Using ttp = New Pen(Color.FromArgb(shadowWeight \ 2, fg))
                    g.DrawLine(p, point1X, point1Y, point2X, point1Y)
                    If Not Settings.CurrentTheme.Settings.MenuButtonSharp Then g.DrawLine(tp, point1X, point1Y - 1, point2X, point1Y - 1)
                    point1Y -= Display.DpiScaledPx(4)
                    g.DrawLine(p, point1X, point1Y, point2X, point1Y)
                    If Not Settings.CurrentTheme.Settings.MenuButtonSharp Then
                        g.DrawLine(ttp, point1X, point1Y - 1, point2X, point1Y - 1)
                        g.DrawLine(ttp, point1X, point1Y + 1, point2X, point1Y + 1)
                    End If
                    point1Y -= Display.DpiScaledPx(4)
                    If Not Settings.CurrentTheme.Settings.MenuButtonSharp Then g.DrawLine(tp, point1X, point1Y + 1, point2X, point1Y + 1)
                    g.DrawLine(p, point1X, point1Y, point2X, point1Y)
                End Using
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' A transparent bg1 selects an unframed bitmap holding the icon and, via DrawTextSelector with
    ''' text suppressed, only the selector chevron past a gap as wide as the label. Any other bg1
    ''' gives a framed button: vertical gradient, optional border, icon, bold label, chevron, and
    ''' corners cut by clearing pixels.
    ''' </summary>
    Public Shared Function GetAutoHideMenuButton(bg1 As Color, bg2 As Color, fg As Color, bdr1 As Color, bdr2 As Color) As Bitmap
        Dim margin As Integer = Display.DpiScaledPx(6)
        Dim iconScreenWidth As Integer = Display.IconSize + Display.DpiScaledPx(10)
        ' The label width drives both bitmap widths and the chevron position in either layout.
        Dim musicBeeTextWidth As Integer = TextRendering.MeasureText("MusicBee", Fonts.Bold).Width
        If bg1 = Color.Transparent Then
            ' The unframed height is the larger of the default font height and the icon size.
            Dim height As Integer = If(Display.DefaultFontHeight < Display.IconSize, Display.IconSize, Display.DefaultFontHeight)
            Dim unframedBitmap As Bitmap = New Bitmap(margin + iconScreenWidth + musicBeeTextWidth + Display.DpiScaledPx(17), height, PixelFormat.Format32bppPArgb)
            Using g = Graphics.FromImage(unframedBitmap)
                ' A configured icon path swaps the drawn menu bars for the application icon image.
                If Not Settings.EnvironmentConfiguration.IconPath.IsEmpty Then
                    g.DrawImage(ImageGallery.ApplicationIconImage, margin, 0)
                Else
                    ' The bars use the menu button fore colour darkened by 0.1. They are placed in
                    ' the bottom default-font-height band so they align the same way as in
                    ' GetMenuIcon.
                    DrawMenuIcon(g, New Point(margin, unframedBitmap.Height - Display.DefaultFontHeight), ColorElement.GetBrightnessAdjustedColor(Settings.CurrentTheme.Colors.MenuButton.ForeColor, -0.1F), 80)
                End If
                ' The indent puts the chevron logic just past the icon column. The indent height
                ' is 1 only when the font is shorter than the icon.
                DrawTextSelector(g, New Rectangle(0, 0, unframedBitmap.Width, unframedBitmap.Height), New Size(margin + iconScreenWidth + Display.DpiScaledPx(4), If(Display.DefaultFontHeight >= Display.IconSize, 0, 1)), "MusicBee", Fonts.Bold, Settings.CurrentTheme.Colors.MenuButton.ForeColor, True, False, SelectorPadding.Default, True)
            End Using
            Return unframedBitmap
        End If

        Dim buttonHeight As Integer = Fonts.Bold.Height + Display.DpiScaledPx(6)
        Dim topMargin As Integer = Display.DpiScaledPx(4)
        ' With native borders the button must fit under the caption bar. It is made one pixel
        ' shorter than CaptionHeight, and the top margin shrinks by the same amount, but not below
        ' 0. For example, buttonHeight 30 and CaptionHeight 25 give a 24-pixel bitmap with topMargin
        ' reduced by 6.
        If Settings.GuiSettings.EffectiveUseNativeWindowBorders AndAlso buttonHeight >= SystemInformation.CaptionHeight Then
            Dim newHeight As Integer = SystemInformation.CaptionHeight - 1
            topMargin -= (buttonHeight - newHeight)
            If topMargin < 0 Then topMargin = 0
            buttonHeight = newHeight
        End If
        ' Width is margin, icon column, label, 5 scaled pixels, half an icon for the chevron, and
        ' 10 scaled pixels of trailing space.
        Dim buttonBitmap As Bitmap = New Bitmap(margin + iconScreenWidth + musicBeeTextWidth + Display.DpiScaledPx(5) + Display.IconSize \ 2 + Display.DpiScaledPx(10), buttonHeight, PixelFormat.Format32bppPArgb)
        Dim size = buttonBitmap.Size
        Using g = Graphics.FromImage(buttonBitmap)
            Using lgb = New LinearGradientBrush(New Rectangle(0, 0, size.Width, size.Height), bg1, bg2, LinearGradientMode.Vertical)
                g.FillRectangle(lgb, New Rectangle(0, 0, size.Width, size.Height))
            End Using
            ' A border alpha of 0 means no border. When one is drawn it is forced to full opacity.
            If bdr2.A <> 0 Then
                Using p = New Pen(Color.FromArgb(255, bdr2))
                    ' Only the sides and bottom are outlined, never the top. Rounded mode stops
                    ' the sides 3 pixels short and adds short dots at alpha 176 and 100 to fake
                    ' anti-aliased bottom corners.
                    If Settings.CurrentTheme.Settings.UseSquareTabCorners Then
                        g.DrawLine(p, 0, 1, 0, size.Height - 1)
                        g.DrawLine(p, size.Width - 1, 1, size.Width - 1, size.Height - 1)
                        g.DrawLine(p, 1, size.Height - 1, size.Width - 2, size.Height - 1)
                    Else
                        g.DrawLine(p, 0, 1, 0, size.Height - 4)
                        g.DrawLine(p, size.Width - 1, 1, size.Width - 1, size.Height - 4)
                        g.DrawLine(p, 3, size.Height - 1, size.Width - 4, size.Height - 1)
                        p.Color = Color.FromArgb(176, bdr2)
                        g.DrawLine(p, 0, size.Height - 3, 0.5F, size.Height - 3)
                        g.DrawLine(p, size.Width - 1, size.Height - 3, size.Width - 0.5F, size.Height - 3)
                        g.DrawLine(p, 2, size.Height - 1, 2.5F, size.Height - 1)
                        g.DrawLine(p, size.Width - 3, size.Height - 1, size.Width - 2.5F, size.Height - 1)
                        p.Color = Color.FromArgb(100, bdr2)
                        g.DrawLine(p, 1, size.Height - 2, 1.5F, size.Height - 2)
                        g.DrawLine(p, size.Width - 2, size.Height - 2, size.Width - 1.5F, size.Height - 2)
                    End If
                End Using
            End If
            ' The top row is overwritten, not blended, with bg1 at alpha 128, so the frame's top
            ' edge is half transparent whatever the gradient underneath.
            g.CompositingMode = CompositingMode.SourceCopy
            Using p = New Pen(Color.FromArgb(128, bg1))
                g.DrawLine(p, 0, 0, size.Width, 0)
            End Using
            g.CompositingMode = CompositingMode.SourceOver

            Dim menuIconX As Integer = margin
            ' Vertical reference for the chevron, one pixel above the centre row.
            Dim menuIconBottom As Integer = size.Height \ 2 - 1
            Using fb = New SolidBrush(fg)
                Using sf = New StringFormat()
                    sf.FormatFlags = StringFormatFlags.NoWrap Or StringFormatFlags.MeasureTrailingSpaces
                    sf.Alignment = StringAlignment.Near
                    sf.LineAlignment = StringAlignment.Center
                    Dim pt As Point
                    If Not Settings.EnvironmentConfiguration.IconPath.IsEmpty Then
                        ' The application icon is centred vertically. pt.Y is then reset to
                        ' topMargin so the label is placed the same way as when the drawn bars are
                        ' used.
                        pt = New Point(menuIconX, (size.Height - 1 - Display.IconSize) \ 2)
                        g.DrawImage(ImageGallery.ApplicationIconImage, pt)
                        pt.Y = topMargin
                    Else
                        pt = New Point(menuIconX, topMargin)
                        ' The bars' colour comes from GetBrightnessAdjustedColor applied to fg
                        ' against bg1 with -0.2.
                        DrawMenuIcon(g, pt, ColorElement.GetBrightnessAdjustedColor(fg, bg1, -0.2F), 80)
                    End If
                    Dim menuTextX As Integer = menuIconX + iconScreenWidth
                    Dim fontOffset = Display.GetFontTopAndBase(Fonts.Bold)
                    Dim fontFamily = Fonts.Bold.FontFamily
                    ' Line spacing and descent are converted from font design units to pixels:
                    ' point size × DPI × units ÷ em height. The rectangle top subtracts the
                    ' rounded-up distance from line top to baseline. For example, a line spacing
                    ' of 10.4 and a descent of 1.9 subtract 9. It also subtracts 1 pixel at 120%
                    ' or below, or 2 scaled pixels above.
                    Dim lineSpacing As Single = Fonts.Bold.Size * Display.DpiScale * fontFamily.GetLineSpacing(FontStyle.Bold) / fontFamily.GetEmHeight(FontStyle.Bold)
                    Dim descent As Single = Fonts.Bold.Size * Display.DpiScale * fontFamily.GetCellDescent(FontStyle.Bold) / fontFamily.GetEmHeight(FontStyle.Bold)
                    g.DrawString("MusicBee", Fonts.Bold, fb, New Rectangle(menuTextX, pt.Y - If(Display.DpiScale <= 1.2, 1, Display.DpiScaledPx(2)) + fontOffset(1) - CInt(Math.Ceiling(lineSpacing - descent)), size.Width, Fonts.Bold.Height), sf)
                End Using
            End Using

            ' The chevron starts 3 scaled pixels after the label. It is a V 0.4 icon widths wide
            ' and 0.2 deep, matching the one DrawTextSelector draws.
            Dim starIconLeftX As Integer = menuIconX + iconScreenWidth + musicBeeTextWidth + Display.DpiScaledPx(3)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.PixelOffsetMode = PixelOffsetMode.None
            Using p = New Pen(fg, Display.DpiScale + 0.8F)
                g.DrawLines(p, {New PointF(starIconLeftX, menuIconBottom), New PointF(starIconLeftX + Display.IconSize * 0.2F, menuIconBottom + Display.IconSize * 0.2F), New PointF(starIconLeftX + Display.IconSize * 0.4F, menuIconBottom)})
            End Using
        End Using
        ' The nested loops clear three pixels at each bottom corner: (0,h-1), (0,h-2) and (1,h-1),
        ' plus their mirrors on the right. These finish the rounded corners drawn by the border
        ' code.
        If Not Settings.CurrentTheme.Settings.UseSquareTabCorners Then
            For x = 0 To 1
                For y = 0 To 1 - x
                    buttonBitmap.SetPixel(x, size.Height - y - 1, Color.Transparent)
                    buttonBitmap.SetPixel(size.Width - x - 1, size.Height - y - 1, Color.Transparent)
                Next
            Next
        End If
        Return buttonBitmap
    End Function

#End Region 'Options


#Region "Captions Drawing Methods"
    ''' <summary>
    ''' Normal state fills the whole square through the ColorElement. Highlighted state fills a
    ''' 1-pixel-inset square with the back colour and outlines it with the border colour. In both
    ''' cases the cross is drawn on top.
    ''' </summary>
    Public Shared Function GetCloseButton(surface As ColorElement, highlight As Boolean) As Bitmap
        Dim bmp As Bitmap = New Bitmap(Display.IconSize, Display.IconSize, PixelFormat.Format32bppPArgb)
        Using g = Graphics.FromImage(bmp)
            If Not highlight Then
                surface.FillRectangle(g, New Rectangle(0, 0, Display.IconSize, Display.IconSize))
            Else
                Using sb = New SolidBrush(surface.BackColor)
                    g.FillRectangle(sb, New Rectangle(1, 1, bmp.Width - 2, bmp.Height - 2))
                End Using
                Using p = New Pen(surface.BorderColor)
                    g.DrawRectangle(p, New Rectangle(0, 0, bmp.Width - 1, bmp.Height - 1))
                End Using
            End If
            DrawCross(g, New Point(0, 0), surface.ForeColor)
        End Using
        Return bmp
    End Function
    ''' <summary>
    ''' Builds the X row by row. On each row, short horizontal segments are drawn at a left x and a
    ''' right x, which then step one pixel toward and past each other. The loop stops after
    ''' DpiScaledPx(8) rows, or once the right segment has moved left of the starting left x. With
    ''' starts of 4 and 11, the segments pass each other between the fourth and fifth rows.
    ''' </summary>
    Public Shared Sub DrawCross(g As Graphics, pt As Point, color As Color, Optional small As Boolean = False)
        g.SmoothingMode = SmoothingMode.None
        g.PixelOffsetMode = PixelOffsetMode.None
        Using p = New Pen(color)
            Dim point1X = pt.X + Display.DpiScaledPx(4)
            ' The right stroke starts 7 scaled pixels right of the left stroke. small narrows that
            ' gap by one scaled pixel on each side and lowers the cross by one.
            Dim point2X = pt.X + Display.DpiScaledPx(4) + Display.DpiScaledPx(7)

            Dim point1Y = pt.Y + Display.DpiScaledPx(4)
            If small Then
                point1Y += Display.DpiScaledPx(1)
                point1X += Display.DpiScaledPx(1)
                point2X -= Display.DpiScaledPx(1)
            End If

            Dim xLeft = point1X
            For i = 1 To Display.DpiScaledPx(8)

                ' Each segment spans DpiScale*2-1 pixels beyond its start. At 100% this is a
                ' 2-pixel dash, so the diagonals look thicker than one pixel.
                g.DrawLine(p, point1X, point1Y, point1X + Display.DpiScale * 2 - 1, point1Y)
                g.DrawLine(p, point2X, point1Y, point2X + Display.DpiScale * 2 - 1, point1Y)

                point1X += 1
                point2X -= 1

                If point2X < xLeft Then Exit For
                point1Y += 1
            Next i
        End Using
    End Sub
#End Region

#Region "Button Selector Drawing Methods"

    ''' <summary>
    ''' Cached font offsets from Display.GetFontMidAndBase for the Font last seen by
    ''' DrawTextSelector. They are shared by all callers and recomputed only when a different Font
    ''' instance arrives.
    ''' </summary>
    Private Shared fontOffsets() As Integer
    Private Shared fontUsed As Font

    ''' <summary>
    ''' Draws the text (unless suppressed) and, when wanted, a chevron after it. Returns the
    ''' rectangle covering text plus chevron. The text is measured with font when the chevron is
    ''' shown, otherwise with Fonts.Bold. Bounds are moved by the indent and then vertically reduced
    ''' to the text height. For example, height 30 with text height 18 gives an offset of 6 and a
    ''' height of 18.
    ''' </summary>
    Public Shared Function DrawTextSelector(g As Graphics, bounds As Rectangle, indent As Size, text As String, font As Font, fg As Color, Optional showSelectorArrow As Boolean = True, Optional shadow As Boolean = False, Optional selectorPadding As SelectorPadding = SelectorPadding.Default, Optional supressText As Boolean = False) As Rectangle
        Dim size = TextRendering.MeasureText(text, If(showSelectorArrow, font, Fonts.Bold))
        bounds.X += indent.Width
        bounds.Width -= indent.Width
        bounds.Y += indent.Height
        Dim adjustment = bounds.Height - size.Height
        bounds.Y += adjustment \ 2
        bounds.Height -= adjustment
        If Not supressText Then
            If Not shadow Then
                TextRendering.DrawText(g, text, font, fg, bounds, ContentAlignment.MiddleLeft, TextPaddingStyle.Standard, TextTrimStyle.EndEllipsis)
            Else
                TextRendering.DrawTextWithShadow(g, text, font, bounds, fg, Color.Transparent, ContentAlignment.MiddleLeft, TextTrimStyle.Clip, TextPaddingStyle.Standard, 0.9, 0.3, 100)
            End If
        End If
        ' Without a chevron, the returned width is the text plus either an icon and 4 scaled
        ' pixels (Default padding) or 7 scaled pixels.
        If Not showSelectorArrow Then
            bounds.Width = size.Width + If(selectorPadding = SelectorPadding.Default, Display.DpiScaledPx(4) + Display.IconSize, Display.DpiScaledPx(7))
            Return bounds
        End If
        ' When the text nearly fills the space there is no room for a chevron, and only the width
        ' is adjusted. The subtracted amount is negative for icons wider than 8 scaled pixels. For
        ' example, with a 16-pixel icon and DpiScaledPx(4)=4, the test is text width ≥ bounds
        ' width + 4, and the width grows by 4.
        If size.Width >= bounds.Width - CInt(Display.DpiScaledPx(4) - Display.IconSize * 0.5F) Then
            bounds.Width -= CInt(Display.DpiScaledPx(4) - Display.IconSize * 0.5F)
            Return bounds
        End If
        ' The comparison is by reference, so an equal but distinct Font still triggers a fresh
        ' offset lookup.
        If font IsNot ImageGenerator.fontUsed Then
            ImageGenerator.fontUsed = font
            ImageGenerator.fontOffsets = Display.GetFontMidAndBase(font)
        End If
        ' With no padding the chevron pulls 2 scaled pixels back into the text box. Otherwise it
        ' starts 4 scaled pixels after the text.
        Dim x = bounds.X + size.Width
        Select Case selectorPadding
            Case SelectorPadding.None
                x -= Display.DpiScaledPx(2)
            Case Else
                x += Display.DpiScaledPx(4)
        End Select
        ' Centres a 5-scaled-pixel band between the two cached font offsets, using integer
        ' division. For example, offsets 4 and 14 with a 5-pixel band give 4 + (14-4-5)\2 = 6
        ' below bounds.Y.
        Dim y As Single = bounds.Y + ImageGenerator.fontOffsets(0) + (ImageGenerator.fontOffsets(1) - ImageGenerator.fontOffsets(0) - Display.DpiScaledPx(5)) \ 2
        If shadow Then y += 0.5F
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.PixelOffsetMode = PixelOffsetMode.None
        Dim penWeight As Single = Display.DpiScale + 0.8F
        Using p = New Pen(fg, penWeight)
            Dim t() As PointF = {New PointF(x, y), New PointF(x + Display.IconSize * 0.2F, y + Display.IconSize * 0.2F), New PointF(x + Display.IconSize * 0.4F, y)}
            ' The shadow is the same polyline in black at twice the width, drawn first so the
            ' coloured stroke sits on top of it.
            If shadow Then
                p.Color = Color.Black
                p.Width = penWeight * 2
                g.DrawLines(p, t)
                p.Color = fg
                p.Width = penWeight
            End If
            g.DrawLines(p, t)
        End Using
        g.SmoothingMode = SmoothingMode.None
        ' The returned width runs from bounds.X to the chevron start plus an icon width (Default)
        ' or 14 scaled pixels.
        bounds.Width = x + If(selectorPadding = SelectorPadding.Default, Display.IconSize, Display.DpiScaledPx(14)) - bounds.X
        Return bounds
    End Function
#End Region

#Region "Panel Open/Close Button Drawing Methods"
    ''' <summary>
    ''' A 19x15 scaled glyph: a 4x10 outline for the panel at the left (x 2) or right (x 12), plus a
    ''' triangle-and-stem arrow. For the left panel, open points the arrow right (away from the
    ''' outline) and closed points it left. For the right panel, open points left and closed points
    ''' right. Side values other than Left and Right get the outline but no arrow.
    ''' </summary>
    Public Shared Function GetPanelOpenClose(side As Side, open As Boolean, fg As Color) As Bitmap
        Dim bmp As Bitmap = New Bitmap(Display.DpiScaledPx(19), Display.DpiScaledPx(15), PixelFormat.Format32bppPArgb)
        Using g = Graphics.FromImage(bmp)
            ' Anti-aliasing is used only above 100%. At exactly 100% the shapes are drawn on whole
            ' pixels.
            If Display.DpiScale > 1 Then
                g.PixelOffsetMode = PixelOffsetMode.Half
                g.SmoothingMode = SmoothingMode.AntiAlias
            End If
            Using p = New Pen(fg, Display.DpiScale)
                Select Case side
                    Case Side.Left
                        g.DrawRectangle(p, 2 * Display.DpiScale, 2 * Display.DpiScale, 4 * Display.DpiScale, 10 * Display.DpiScale)
                    Case Else
                        g.DrawRectangle(p, 12 * Display.DpiScale, 2 * Display.DpiScale, 4 * Display.DpiScale, 10 * Display.DpiScale)
                End Select
            End Using
            Using sb = New SolidBrush(fg)
                Select Case side
                    Case Side.Left
                        If open Then
                            g.FillPolygon(sb, {New PointF(13 * Display.DpiScale, 2 * Display.DpiScale), New PointF(13 * Display.DpiScale, 12 * Display.DpiScale), New PointF(18 * Display.DpiScale, 7 * Display.DpiScale)})
                            ' At exactly 100% the stem starts at pixel 9 rather than 9.25. This
                            ' keeps it on a whole pixel while smoothing is off.
                            g.FillRectangle(sb, If(Display.DpiScale = 1.0F, 9.0F, 9.25F * Display.DpiScale), 4.75F * Display.DpiScale, 4.5F * Display.DpiScale, 4.5F * Display.DpiScale)
                        Else
                            g.FillPolygon(sb, {New PointF(8 * Display.DpiScale, 7 * Display.DpiScale), New PointF(13 * Display.DpiScale, 2 * Display.DpiScale), New PointF(13 * Display.DpiScale, 12 * Display.DpiScale)})
                            g.FillRectangle(sb, 12.5F * Display.DpiScale, 4.75F * Display.DpiScale, 4.5F * Display.DpiScale, 4.5F * Display.DpiScale)
                        End If
                    Case Side.Right
                        If open Then
                            g.FillPolygon(sb, {New PointF(1 * Display.DpiScale, 7 * Display.DpiScale), New PointF(6 * Display.DpiScale, 2 * Display.DpiScale), New PointF(6 * Display.DpiScale, 12 * Display.DpiScale)})
                            g.FillRectangle(sb, 5.5F * Display.DpiScale, 4.75F * Display.DpiScale, 4.5F * Display.DpiScale, 4.5F * Display.DpiScale)
                        Else
                            g.FillPolygon(sb, {New PointF(5 * Display.DpiScale, 2 * Display.DpiScale), New PointF(5 * Display.DpiScale, 12 * Display.DpiScale), New PointF(10 * Display.DpiScale, 7 * Display.DpiScale)})
                            ' Same whole-pixel rule as the left-side stem: x is 1.0 at 100%
                            ' instead of 1.25.
                            g.FillRectangle(sb, If(Display.DpiScale = 1.0F, 1.0F, 1.25F * Display.DpiScale), 4.75F * Display.DpiScale, 4.5F * Display.DpiScale, 4.5F * Display.DpiScale)
                        End If
                End Select
            End Using
        End Using
        Return bmp
    End Function
#End Region

#Region "Toolstrip Button Drawing Methods"

    ''' <summary>
    ''' Draws three slider units. Each is a tall gap-width column with a short crossbar centred on
    ''' it, and the three are separated by one scaled pixel and centred as a group. For example,
    ''' with barSize 1x2, gapSize 3x12 and one-pixel spacing in an 18-pixel bitmap, each unit is 5
    ''' wide and the group 17, so x starts at 0 and y at 3.
    ''' </summary>
    Public Shared Function GetEqualiserButton(fg As Color) As Bitmap
        Dim barSize = New Size(CInt(1 * Display.DpiScale), CInt(2.25 * Display.DpiScale))
        Dim gapSize = New Size(Display.DpiScaledPx(3), Display.DpiScaledPx(12))
        Dim bmp As Bitmap = New Bitmap(Display.DpiScaledPx(18), Display.DpiScaledPx(18), PixelFormat.Format32bppPArgb)
        Using g = Graphics.FromImage(bmp)
            g.SmoothingMode = SmoothingMode.None
            g.PixelOffsetMode = PixelOffsetMode.None
            Using sb = New SolidBrush(fg)
                Dim x = (bmp.Width - (((barSize.Width * 2 + gapSize.Width) * 3) + (Display.DpiScaledPx(1) * 2))) \ 2
                Dim y = (bmp.Height - gapSize.Height) \ 2
                For i = 1 To 3
                    ' The column starts one bar width into the unit. The crossbar spans the full
                    ' unit width, so it sticks out one bar width on each side.
                    g.FillRectangle(sb, x + barSize.Width, y, gapSize.Width, gapSize.Height)
                    g.FillRectangle(sb, x, y + (gapSize.Height - barSize.Height) \ 2, barSize.Width * 2 + gapSize.Width, barSize.Height)
                    x += (barSize.Width * 2 + gapSize.Width) + Display.DpiScaledPx(1)
                Next i
            End Using
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' RepeatMode.None draws a flat centred 16x3 scaled bar. Any other mode draws a
    ''' 13.5-scaled-pixel ring, and RepeatMode.One adds a "1" inside it.
    ''' </summary>
    Public Shared Function GetRepeatButton(fg As Color, mode As RepeatMode) As Bitmap
        Dim lineSize = Display.DpiScaledPx(18)
        Dim bmp As Bitmap = New Bitmap(lineSize, lineSize, PixelFormat.Format32bppPArgb)
        Using g = Graphics.FromImage(bmp)
            If mode = RepeatMode.None Then
                g.SmoothingMode = SmoothingMode.None
                g.PixelOffsetMode = PixelOffsetMode.None
                Using sb = New SolidBrush(fg)
                    g.FillRectangle(sb, Display.DpiScaledPx(1), (bmp.Height - Display.DpiScaledPx(3)) \ 2, Display.DpiScaledPx(16), Display.DpiScaledPx(3))
                End Using
            Else
                g.SmoothingMode = SmoothingMode.AntiAlias
                g.PixelOffsetMode = PixelOffsetMode.HighQuality
                Using p = New Pen(fg, 1.75F * Display.DpiScale)
                    g.DrawEllipse(p, New RectangleF(2 * Display.DpiScale, 2 * Display.DpiScale, 13.5F * Display.DpiScale, 13.5F * Display.DpiScale))
                    If mode = RepeatMode.One Then
                        ' The "1" is a vertical stroke 7 scaled pixels tall. A second stroke one
                        ' pen width to the left, as tall as the pen is wide, forms its flag.
                        p.Width = CInt(2 * Display.DpiScale)
                        Dim arrowLeft = Display.DpiScaledPx(9)
                        Dim arrowTop = CInt(5.25 * Display.DpiScale) + 1
                        g.DrawLine(p, arrowLeft, arrowTop, arrowLeft, arrowTop + Display.DpiScaledPx(5) + Display.DpiScaledPx(2) - 1)
                        g.DrawLine(p, arrowLeft - p.Width + 1, arrowTop, arrowLeft - p.Width + 1, arrowTop + p.Width)
                    End If
                End Using
            End If
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' Two horizontal bars sit above and below the middle. When enabled, a diagonal joins the upper
    ''' bar's left part to the lower bar's right part.
    ''' </summary>
    Public Shared Function GetShuffleButton(fg As Color, enabled As Boolean) As Bitmap
        Dim size = Display.DpiScaledPx(18)
        Dim bmp As Bitmap = New Bitmap(size, size, PixelFormat.Format32bppPArgb)
        Dim midY = (bmp.Height - Display.DpiScaledPx(2)) \ 2
        Dim lineSize = New Rectangle(Display.DpiScaledPx(1), 0, Display.DpiScaledPx(17), Display.DpiScaledPx(3))
        Using g = Graphics.FromImage(bmp)
            g.SmoothingMode = SmoothingMode.None
            g.PixelOffsetMode = PixelOffsetMode.None
            Using sb = New SolidBrush(fg)
                lineSize.Y = midY - Display.DpiScaledPx(4)
                g.FillRectangle(sb, lineSize)
                lineSize.Y = midY + Display.DpiScaledPx(3)
                g.FillRectangle(sb, lineSize)
                If enabled Then
                    ' SourceCopy makes the transparent pen actually erase pixels. The wide
                    ' transparent stroke cuts a gap through both bars, then a narrower fg stroke
                    ' fills its centre, leaving a clear margin either side of the diagonal.
                    g.CompositingMode = CompositingMode.SourceCopy
                    g.SmoothingMode = SmoothingMode.AntiAlias
                    Dim x = lineSize.X + (lineSize.Width - Display.DpiScaledPx(4)) \ 2
                    Using p = New Pen(Color.Transparent, Display.DpiScaledPx(5))
                        g.DrawLine(p, x, midY - Display.DpiScaledPx(4), x + Display.DpiScaledPx(4), midY - 2 + CInt(6.25 * Display.DpiScale))
                        p.Color = fg
                        p.Width = Display.DpiScaledPx(3)
                        g.DrawLine(p, x, midY - Display.DpiScaledPx(4), x + Display.DpiScaledPx(4), midY - 2 + CInt(6.25 * Display.DpiScale))
                    End Using
                    g.SmoothingMode = SmoothingMode.None
                    ' Redraws the 7-scaled-pixel stubs where the diagonal meets the bars: the
                    ' top-left stub from x 1, and the bottom-right stub ending at 17 scaled
                    ' pixels. These restore bar pixels the erasing stroke cleared.
                    lineSize.Y = midY - Display.DpiScaledPx(4)
                    lineSize.Width = Display.DpiScaledPx(7)
                    g.FillRectangle(sb, lineSize)
                    lineSize.Y = midY + Display.DpiScaledPx(3)
                    lineSize.X = Display.DpiScaledPx(1) + Display.DpiScaledPx(16) - Display.DpiScaledPx(7)
                    lineSize.Width = Display.DpiScaledPx(7)
                    g.FillRectangle(sb, lineSize)
                End If
            End Using
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' Draws a square outline with a 3-scaled-pixel pen and a short stand underneath. The stand is
    ''' two 2-pixel-wide posts, each 5 scaled pixels tall. SourceCopy stays on throughout, so the
    ''' transparent columns between the posts erase that stretch of the square's lower edge.
    ''' </summary>
    Public Shared Function GetAutoDjButton(fg As Color) As Bitmap
        Dim size = Display.DpiScaledPx(18)
        Dim bmp As Bitmap = New Bitmap(size, size, PixelFormat.Format32bppPArgb)
        Dim midY = (bmp.Height - Display.DpiScaledPx(3)) \ 2 + Display.DpiScaledPx(1)
        Dim rect As Rectangle
        Using g = Graphics.FromImage(bmp)
            g.SmoothingMode = SmoothingMode.None
            g.PixelOffsetMode = PixelOffsetMode.None
            g.CompositingMode = CompositingMode.SourceCopy
            Using p = New Pen(fg, Display.DpiScaledPx(3))
                Dim x, y As Integer
                midY -= Display.DpiScaledPx(4)
                rect = New Rectangle(Display.DpiScaledPx(3) + Display.DpiScaledPx(1), midY, Display.DpiScaledPx(9), Display.DpiScaledPx(9))
                ' At exactly 125% and 200% the square is moved one pixel right and made one pixel
                ' narrower to keep its edges even.
                If Display.DpiScale = 1.25 OrElse Display.DpiScale = 2 Then
                    rect.X += 1
                    rect.Width -= 1
                End If
                g.DrawRectangle(p, rect)
                p.Width = 1
                ' The posts start 7 scaled pixels below the square's top, so they overlap its
                ' bottom edge and extend below it.
                midY += Display.DpiScaledPx(9) + Display.DpiScaledPx(3) - Display.DpiScaledPx(5)
                x = Display.DpiScaledPx(3) + Display.DpiScaledPx(3)
                For lineX = x To x + Display.DpiScaledPx(2) - 1
                    g.DrawLine(p, lineX, midY, lineX, midY + Display.DpiScaledPx(5))
                Next lineX
                x += Display.DpiScaledPx(2)
                ' The gap between posts is 9−2−3−2 scaled pixels, one pixel less at 125%.
                y = Display.DpiScaledPx(9) - Display.DpiScaledPx(2) - Display.DpiScaledPx(3) - Display.DpiScaledPx(2)
                If Display.DpiScale = 1.25 Then y -= 1
                p.Color = Color.Transparent
                For lineX = x To x + y - 1
                    g.DrawLine(p, lineX, midY, lineX, midY + Display.DpiScaledPx(5))
                Next lineX
                x += y
                p.Color = fg
                For lineX = x To x + Display.DpiScaledPx(2) - 1
                    g.DrawLine(p, lineX, midY, lineX, midY + Display.DpiScaledPx(5))
                Next lineX
            End Using
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' Builds a five-pointed star from 10 vertices that alternate between an outer radius (7.3
    ''' scaled) and an inner radius (3.1 scaled), 36° apart. The centre is half the bitmap's width
    ''' and height.
    ''' </summary>
    Public Shared Function GetStar(fg As Color) As Bitmap
        Dim cx As Single = Display.DpiScaledPx(13) * 0.5F
        Dim cy As Single = Display.DpiScaledPx(12) * 0.5F
        Dim majorRadius As Single = 7.3F * Display.DpiScale
        Dim minorRadius As Single = 3.1F * Display.DpiScale
        ' Steps of π/5 (36°) and 2π/5 (72°). Outer points sit at 0°, 72° and 144° from the top on
        ' the right side, and inner points at 36°, 108° and 180°.
        Dim step1 As Double = Math.PI / 5.0
        Dim step2 As Double = 2 * step1

        Dim sin1 = CSng(Math.Sin(step1))
        Dim sin2 = CSng(Math.Sin(step2))
        Dim cos1 = CSng(Math.Cos(step1))
        Dim cos2 = CSng(Math.Cos(step2))

        Dim pts(9) As PointF
        ' Vertices 0–5 go clockwise from the top point down the right half, ending at the inner
        ' point straight below the centre.
        pts(0) = New PointF(cx, cy)
        pts(0).Y -= majorRadius
        pts(1) = New PointF(cx, cy)
        pts(1).X += minorRadius * sin1
        pts(1).Y -= minorRadius * cos1
        pts(2) = New PointF(cx, cy)
        pts(2).X += majorRadius * sin2
        pts(2).Y -= majorRadius * cos2
        pts(3) = New PointF(cx, cy)
        pts(3).X += minorRadius * sin2
        pts(3).Y += minorRadius * cos2
        pts(4) = New PointF(cx, cy)
        pts(4).X += majorRadius * sin1
        pts(4).Y += majorRadius * cos1
        pts(5) = New PointF(cx, cy)
        pts(5).Y += minorRadius
        pts(6) = New PointF(cx, cy)
        ' Vertices 6–9 mirror vertices 4, 3, 2 and 1 across the vertical line through cx, which
        ' completes the left half in drawing order.
        pts(6).X += (pts(6).X - pts(4).X)
        pts(6).Y = pts(4).Y
        pts(7) = New PointF(cx, cy)
        pts(7).X += (pts(7).X - pts(3).X)
        pts(7).Y = pts(3).Y
        pts(8) = New PointF(cx, cy)
        pts(8).X += (pts(8).X - pts(2).X)
        pts(8).Y = pts(2).Y
        pts(9) = New PointF(cx, cy)
        pts(9).X += (pts(9).X - pts(1).X)
        pts(9).Y = pts(1).Y

        ' Small hand adjustments: the side points 2 and 8 are pulled 0.3 inward, and the bottom
        ' points 4 and 6 are pushed 0.2 outward and 0.3 down. For example, with a 13x12 bitmap at
        ' 100%, point 2 starts at about (13.44, 3.74) and ends at about (13.14, 3.74).
        pts(2).X -= 0.3F * Display.DpiScale
        pts(8).X += 0.3F * Display.DpiScale
        pts(4).X += 0.2F * Display.DpiScale
        pts(4).Y += 0.3F * Display.DpiScale
        pts(6).X -= 0.2F * Display.DpiScale
        pts(6).Y += 0.3F * Display.DpiScale

        ' Unlike the other glyph bitmaps, this one uses the default bitmap pixel format rather
        ' than premultiplied ARGB.
        Dim bmp As Bitmap = New Bitmap(Display.DpiScaledPx(13), Display.DpiScaledPx(12))
        Using g = Graphics.FromImage(bmp)
            Using sb = New SolidBrush(fg)
                g.PixelOffsetMode = PixelOffsetMode.Half
                g.SmoothingMode = SmoothingMode.AntiAlias
                g.FillPolygon(sb, pts)
            End Using
        End Using

        Return bmp
    End Function

#End Region

#Region "Picture Drawing Methods"
    ''' <summary>
    ''' The background is bg brightened by 0.1. The artist icon is stretched over the whole square
    ''' with bicubic interpolation.
    ''' </summary>
    Public Shared Function GetUnknownArtist(pictureSize As Integer, bg As Color) As Bitmap
        Dim bmp = New Bitmap(pictureSize, pictureSize, PixelFormat.Format32bppPArgb)
        Using g = Graphics.FromImage(bmp)
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            g.CompositingMode = CompositingMode.SourceOver
            g.CompositingQuality = Drawing2D.CompositingQuality.AssumeLinear
            g.Clear(ColorElement.GetBrightnessAdjustedColor(bg, 0.1F))
            g.DrawImage(ImageGallery.ArtistIconLarge, New Rectangle(0, 0, pictureSize, pictureSize))
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' Wraps DrawUnknownAlbumImage on a fresh square bitmap owned by the caller.
    ''' </summary>
    Public Shared Function GetUnknownAlbum(pictureSize As Integer, isVideo As Boolean) As Bitmap
        Dim bmp As Bitmap = New Bitmap(pictureSize, pictureSize, PixelFormat.Format32bppPArgb)
        Using g = Graphics.FromImage(bmp)
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            g.CompositingMode = CompositingMode.SourceOver
            g.CompositingQuality = Drawing2D.CompositingQuality.AssumeLinear
            DrawUnknownAlbumImage(g, New Rectangle(0, 0, pictureSize, pictureSize), isVideo)
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' Scales the image to fit maxPictureSize while keeping its aspect ratio. The image is drawn
    ''' only if present. Returns the rectangle used. For example, a 400x300 image in a 200x200 box
    ''' is wider than tall, so it becomes 200x150. A missing image, or fitToSize, uses
    ''' maxPictureSize unchanged. disableNoCoverText is passed only for signature compatibility with
    ''' DrawAlbumCover.
    ''' </summary>
    Public Shared Function DrawPicture(g As Graphics, image As Win32.SynchronisedBitmap, maxPictureSize As Size, Optional pt As Point = Nothing, Optional containerSize As Size = Nothing, Optional disableNoCoverText As Boolean = False, Optional fitToSize As Boolean = False) As Rectangle
        Dim pictureSize As Size
        If image Is Nothing OrElse fitToSize Then
            pictureSize = maxPictureSize
        Else
            If image.Width > image.Height Then
                pictureSize = New Size(maxPictureSize.Width, image.Height * maxPictureSize.Width \ image.Width)
            Else
                pictureSize = New Size(image.Width * maxPictureSize.Height \ image.Height, maxPictureSize.Height)
            End If
        End If
        ' These clamps matter when the box is not square. For example, a 400x100 image in a 100x20
        ' box first becomes 100x25. The height clamp then turns that into 80x20.
        If pictureSize.Width > maxPictureSize.Width Then
            pictureSize = New Size(maxPictureSize.Width, pictureSize.Height * maxPictureSize.Width \ pictureSize.Width)
        End If
        If pictureSize.Height > maxPictureSize.Height Then
            pictureSize = New Size(pictureSize.Width * maxPictureSize.Height \ pictureSize.Height, maxPictureSize.Height)
        End If
        ' A container height of Integer.MaxValue means bottom-align. pt.Y is set (not added) to
        ' the height left over, and X is untouched. A non-empty container centres the picture by
        ' adding offsets to pt. For example, 200x150 in a 220x220 container adds (10,35). An empty
        ' container leaves pt as given.
        If containerSize.Height = Integer.MaxValue Then
            pt.Y = maxPictureSize.Height - pictureSize.Height
        ElseIf Not containerSize.IsEmpty Then
            pt.X += (containerSize.Width - pictureSize.Width) \ 2
            pt.Y += (containerSize.Height - pictureSize.Height) \ 2
        End If
        Dim bounds As New Rectangle(pt, pictureSize)
        If image IsNot Nothing Then image.Render(g, bounds)
        Return bounds
    End Function

    ''' <summary>
    ''' Sets high-quality modes on g and leaves them set. A non-empty imageFillColor clears the
    ''' entire surface of g, not just rect. The image is then stretched into rect. Square pictures
    ''' get an optional 1-pixel outline, which GDI+ draws one pixel past the right and bottom edges
    ''' of rect. Circle pictures get the cached mask laid over them.
    ''' </summary>
    Public Shared Sub DrawPicture(g As Graphics, sourceImage As Bitmap, rect As Rectangle, cropToCircle As Boolean, Optional backgroundColor As Color = Nothing, Optional borderColor As Color = Nothing, Optional imageFillColor As Color = Nothing, Optional barColor As Color = Nothing, Optional barHeight As Integer = 0)
        g.CompositingQuality = CompositingQuality.AssumeLinear
        g.PixelOffsetMode = PixelOffsetMode.Half
        g.InterpolationMode = InterpolationMode.HighQualityBicubic
        g.SmoothingMode = SmoothingMode.AntiAlias
        If Not imageFillColor.IsEmpty Then g.Clear(imageFillColor)
        g.DrawImage(sourceImage, rect)
        If Not cropToCircle Then
            If Not borderColor.IsEmpty Then
                Using p = New Pen(borderColor)
                    g.DrawRectangle(p, rect)
                End Using
            End If
            Return
        End If
        ' Opaque mask pixels outside the circle hide the picture's corners. A positive barHeight
        ' colours that many bottom rows with barColor.
        Dim mask = GetCropToCircleMask(rect.Size, backgroundColor, Nothing, barColor, barHeight)
        mask.Render(g, rect.Location)
    End Sub

    ''' <summary>
    ''' The Using block disposes sourceImage after the ellipse is painted, so the caller must not
    ''' use the bitmap it passed in. The brush tiles from the origin, so an ellipse at (0,0) maps
    ''' source pixels one-to-one. The returned bitmap is new and owned by the caller.
    ''' </summary>
    Public Shared Function GetCropToCircleImage(sourceImage As Bitmap) As Bitmap
        Dim size = sourceImage.Size
        Dim thumbnail As Bitmap = New Bitmap(size.Width, size.Height, PixelFormat.Format32bppPArgb)
        Using original = sourceImage
            Using textureBrush = New TextureBrush(sourceImage)
                Using g = Graphics.FromImage(thumbnail)
                    g.SmoothingMode = SmoothingMode.AntiAlias
                    g.PixelOffsetMode = PixelOffsetMode.Half
                    g.FillEllipse(textureBrush, New Rectangle(0, 0, size.Width, size.Height))
                End Using
            End Using
        End Using
        Return thumbnail
    End Function

    ''' <summary>
    ''' Unlike the other overload, this one leaves sourceImage alive and paints into destImage,
    ''' clearing it to transparent first. The ellipse is sized from sourceImage, so destImage is
    ''' expected to be at least that large.
    ''' </summary>
    Public Shared Sub GetCropToCircleImage(sourceImage As Bitmap, destImage As Bitmap)
        Using textureBrush = New TextureBrush(sourceImage)
            Using g = Graphics.FromImage(destImage)
                g.Clear(Color.Transparent)
                g.SmoothingMode = SmoothingMode.AntiAlias
                g.PixelOffsetMode = PixelOffsetMode.Half
                g.FillEllipse(textureBrush, New Rectangle(0, 0, sourceImage.Width, sourceImage.Height))
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Passing a bg2 different from bg1 gives a vertical gradient from bg2 at the top to bg1 at the
    ''' bottom. The mask comes from, and stays in, the shared cache.
    ''' </summary>
    Public Shared Sub DrawCropToCircleMask(g As Graphics, pt As Point, targetSize As Size, bg1 As Color, Optional bg2 As Color = Nothing)
        Dim mask = GetCropToCircleMask(targetSize, bg1, bg2)
        mask.Render(g, pt)
    End Sub

    ''' <summary>
    ''' Disposes every cached mask and empties the cache under its lock. Any mask a caller still
    ''' holds is disposed as well, so masks should only be used right after they are fetched.
    ''' </summary>
    Public Shared Sub ClearCropToCircleMask()
        SyncLock ImageGenerator.maskCache
            For Each value In ImageGenerator.maskCache.Values
                value.Dispose()
            Next
            ImageGenerator.maskCache.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' One builder per thread, reused for every key. Keys are assembled before the cache lock is
    ''' taken, so a shared builder would let threads overwrite each other's key.
    ''' </summary>
    <ThreadStatic()>
    Private Shared maskKey As System.Text.StringBuilder
    ''' <summary>
    ''' Grows by one entry for each distinct size and colour combination until ClearCropToCircleMask
    ''' runs. Ordinal comparison is enough because keys are plain digit and comma strings.
    ''' </summary>
    Private Shared ReadOnly maskCache As New Generic.Dictionary(Of String, Win32.SynchronisedBitmap)(StringComparer.Ordinal)
    ''' <summary>
    ''' The key lists width, height and bg1 ARGB, each followed by a comma. bg2's ARGB is added only
    ''' when it is non-empty and differs from bg1, and the bar height plus bg3 ARGB only when the
    ''' bar height is positive. For example, a 64x64 mask over opaque black is "64,64,255,0,0,0,".
    ''' Returned masks are shared cache entries, and callers must not dispose them.
    ''' </summary>
    Private Shared Function GetCropToCircleMask(targetSize As Size, bg1 As Color, Optional bg2 As Color = Nothing, Optional bg3 As Color = Nothing, Optional bg3Height As Integer = 0) As Win32.SynchronisedBitmap

        Dim keyBuilder As System.Text.StringBuilder
        Dim existingBuilder = ImageGenerator.maskKey
        If existingBuilder Is Nothing Then
            ImageGenerator.maskKey = New System.Text.StringBuilder(32)
            keyBuilder = ImageGenerator.maskKey
        Else
            keyBuilder = existingBuilder
        End If
        keyBuilder.Length = 0
        keyBuilder.Append(targetSize.Width.ToString()).Append(","c)
        keyBuilder.Append(targetSize.Height.ToString()).Append(","c)
        keyBuilder.Append(bg1.A.ToString()).Append(","c)
        keyBuilder.Append(bg1.R.ToString()).Append(","c)
        keyBuilder.Append(bg1.G.ToString()).Append(","c)
        keyBuilder.Append(bg1.B.ToString()).Append(","c)
        ' A bg2 equal to bg1 produces the same key as no bg2, which matches the rendering below,
        ' where both cases draw a solid colour.
        If bg2 <> bg1 AndAlso Not bg2.IsEmpty Then
            keyBuilder.Append(bg2.A.ToString()).Append(","c)
            keyBuilder.Append(bg2.R.ToString()).Append(","c)
            keyBuilder.Append(bg2.G.ToString()).Append(","c)
            keyBuilder.Append(bg2.B.ToString()).Append(","c)
        End If
        If bg3Height > 0 Then
            keyBuilder.Append(bg3Height.ToString()).Append(","c)
            keyBuilder.Append(bg3.A.ToString()).Append(","c)
            keyBuilder.Append(bg3.R.ToString()).Append(","c)
            keyBuilder.Append(bg3.G.ToString()).Append(","c)
            keyBuilder.Append(bg3.B.ToString()).Append(","c)
        End If

        SyncLock ImageGenerator.maskCache
            Dim sync As Win32.SynchronisedBitmap
            ' The lookup and the build happen under one lock, so two threads cannot build and add
            ' the same key. Dictionary.Add would throw on the second.
            If ImageGenerator.maskCache.TryGetValue(keyBuilder.ToString(), sync) Then Return sync
            Using bmp As Bitmap = New Bitmap(targetSize.Width, targetSize.Height, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
                ' draw mask with transparent circle
                Using g = Graphics.FromImage(bmp)
                    ' SourceCopy with a white ellipse on a transparent bitmap leaves alpha 255
                    ' inside the circle, 0 outside, and partial values along the anti-aliased
                    ' edge. The next step inverts these values.
                    g.SmoothingMode = SmoothingMode.AntiAlias
                    g.PixelOffsetMode = PixelOffsetMode.Half
                    g.CompositingMode = CompositingMode.SourceCopy
                    g.FillEllipse(Brushes.White, New Rectangle(0, 0, targetSize.Width, targetSize.Height))
                End Using
                'add colors to the mask
                Dim bmpData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb)
                ' Each row is copied out, rewritten and copied back through a one-row buffer of
                ' Stride bytes.
                Dim rgbValues(bmpData.Stride - 1) As Byte
                For i = 0 To targetSize.Height - 1
                    Runtime.InteropServices.Marshal.Copy(IntPtr.Add(bmpData.Scan0, (i * bmpData.Stride)), rgbValues, 0, rgbValues.Length)
                    Dim bgColor As Color
                    ' Solid mode uses bg1, except for the bottom bg3Height rows, which use bg3.
                    ' For example, height 100 with bar 10 paints rows 90–99 in bg3. Gradient mode
                    ' blends from bg2 on row 0 to bg1 on the last row, and ignores the bar.
                    If bg1 = bg2 OrElse bg2.IsEmpty Then
                        bgColor = bg1
                        If i >= targetSize.Height - bg3Height Then bgColor = bg3
                    Else
                        bgColor = ColorElement.GetMidColor(bg2, bg1, i / (targetSize.Height - 1))
                    End If
                    ' Format32bppArgb stores bytes as B, G, R, A. The colour bytes are overwritten
                    ' and alpha is inverted, so the circle becomes transparent, the outside
                    ' becomes fully opaque whatever the colour's own alpha, and edge pixels stay
                    ' partial.
                    For j = 0 To rgbValues.Length - 4 Step 4
                        rgbValues(j) = bgColor.B
                        rgbValues(j + 1) = bgColor.G
                        rgbValues(j + 2) = bgColor.R
                        rgbValues(j + 3) = 255 - rgbValues(j + 3)
                    Next j
                    Runtime.InteropServices.Marshal.Copy(rgbValues, 0, IntPtr.Add(bmpData.Scan0, (i * bmpData.Stride)), rgbValues.Length)
                Next
                bmp.UnlockBits(bmpData)
                ' build image handler
                sync = New Win32.SynchronisedBitmap(targetSize.Width, targetSize.Height)
                ' The finished mask is copied into a SynchronisedBitmap, the form that is cached
                ' and rendered. The temporary Bitmap is disposed when the Using block ends.
                Using g = sync.CreateGraphics()
                    g.DrawImage(bmp, New Point(0, 0))
                End Using
                ' add to cache
                ImageGenerator.maskCache.Add(keyBuilder.ToString(), sync)
                Return sync
            End Using
        End SyncLock
    End Function
#End Region

#Region "Album Cover Drawing Method"
    ''' <summary>
    ''' The box is square. When there is no image, DrawPicture returns the full box and the
    ''' unknown-album placeholder fills it. disableNoCoverText controls whether the placeholder text
    ''' appears.
    ''' </summary>
    Public Shared Function DrawAlbumCover(g As Graphics, image As Win32.SynchronisedBitmap, maxPictureSize As Integer, Optional pt As Point = Nothing, Optional containerSize As Size = Nothing, Optional disableNoCoverText As Boolean = False, Optional fitToSize As Boolean = False) As Rectangle
        Dim bounds = DrawPicture(g, image, New Size(maxPictureSize, maxPictureSize), pt, containerSize, disableNoCoverText, fitToSize)
        If image Is Nothing Then
            DrawUnknownAlbumImage(g, bounds, False, 0, disableNoCoverText)
        End If
        Return bounds
    End Function
#End Region

#Region "Unknown Album Images Drawing Method"

    ''' <summary>
    ''' Wraps the Graphics overload in a BitmapGraphicHandler and passes it to target.SetImage. The
    ''' delegate captures size, isVideoFile and borderSize, and always draws at the origin.
    ''' </summary>
    Public Shared Sub DrawUnknownAlbumImage(target As Win32.GdiBitmap, size As Drawing.Size, isVideoFile As Boolean, Optional borderSize As Integer = 0)
        target.SetImage(New Win32.BitmapGraphicHandler(Sub(g) DrawUnknownAlbumImage(g, New Rectangle(0, 0, size.Width, size.Height), isVideoFile, borderSize)))
    End Sub

    ''' <summary>
    ''' Chooses the video image, the override image, or the theme-drawn placeholder. The override is
    ''' laid over a fill of its own top-left pixel colour. Interpolation and pixel offset are
    ''' restored on exit, and smoothing is restored in the branch that changes it. If the theme has
    ''' an artwork display mask, it is then painted over bounds.
    ''' </summary>
    Public Shared Sub DrawUnknownAlbumImage(g As Graphics, bounds As Rectangle, isVideoFile As Boolean, Optional borderSize As Integer = 0, Optional disableText As Boolean = False)
        Dim origPixelOffsetMode = g.PixelOffsetMode
        Dim origInterpolation = g.InterpolationMode
        g.PixelOffsetMode = PixelOffsetMode.Half
        g.InterpolationMode = InterpolationMode.HighQualityBicubic
        If isVideoFile Then
            g.DrawImage(ImageGallery.UnknownVideoImageLarge, bounds)
        ElseIf ImageGallery.UnknownAlbumImageOverride IsNot Nothing Then
            Using sb = New SolidBrush(ImageGallery.UnknownAlbumImageOverride.GetPixel(0, 0))
                g.FillRectangle(sb, bounds)
            End Using
            g.DrawImage(ImageGallery.UnknownAlbumImageOverride, bounds)
        Else
            Dim origSmoothing = g.SmoothingMode
            g.SmoothingMode = SmoothingMode.None
            g.PixelOffsetMode = PixelOffsetMode.None
            If Settings.CurrentTheme.Settings.UseArtworkBorders Then
                Using sb = New SolidBrush(Settings.CurrentTheme.Colors.NoArtwork.BackColor)
                    g.FillRectangle(sb, bounds)
                End Using
                ' GDI+ draws a 1-pixel outline one pixel past the right and bottom of its
                ' rectangle. Shrinking by one keeps the frame inside the placeholder.
                bounds.Width -= 1
                bounds.Height -= 1
                Using p As Pen = New Pen(Settings.CurrentTheme.Colors.Controls.ArtworkFrame)
                    g.DrawRectangle(p, bounds)
                End Using
            Else
                Using sb = New SolidBrush(Settings.CurrentTheme.Colors.NoArtwork.BackColor)
                    g.FillRectangle(sb, bounds)
                End Using

                ' borderSize -1 means no border, and a positive value is used as given. Zero picks
                ' a width from the placeholder width: 1 below 100 scaled pixels, 2 scaled below
                ' 220, otherwise 4 scaled. For example, a width of 150 gets a 2-scaled-pixel
                ' border.
                Dim borderWidth As Integer = If(borderSize <> 0, If(borderSize = -1, 0, borderSize), If(bounds.Width < Display.DpiScaledPx(100), 1, If(bounds.Width < Display.GetDpiScaledWidth(220), Display.DpiScaledPx(2), Display.DpiScaledPx(4))))
                ' A thicker pen straddles its path, so the rectangle is inset by half the pen
                ' width to keep the stroke inside. For example, width 4 insets by 2 on every side.
                ' A 1-pixel border only needs the right and bottom trimmed.
                If borderWidth = 1 Then
                    bounds.Width -= 1
                    bounds.Height -= 1
                Else
                    bounds.Inflate(-borderWidth \ 2, -borderWidth \ 2)
                End If
                If borderWidth > 0 Then
                    Using p As Pen = New Pen(Settings.CurrentTheme.Colors.NoArtwork.BorderColor, borderWidth)
                        g.DrawRectangle(p, bounds)
                    End Using
                End If
            End If
            ' The font steps up with placeholder width, with thresholds at 100, 140 and 180 scaled
            ' pixels. The text wraps and is centred within bounds.
            If Not disableText Then
                TextRenderer.DrawText(g, Localisation.GetTranslation("Main.msg.NoCovArt", "No Cover Art"),
                                      If(bounds.Width < Display.DpiScaledPx(100), Fonts.Tiny,
                                      If(bounds.Width < Display.GetDpiScaledWidth(140), Fonts.SmallBold,
                                      If(bounds.Width < Display.GetDpiScaledWidth(180), Fonts.Bold, Fonts.BigBold))),
                                      bounds,
                                      Settings.CurrentTheme.Colors.NoArtwork.ForeColor,
                                      Settings.CurrentTheme.Colors.NoArtwork.BackColor,
                                      TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak)
            End If
            g.SmoothingMode = origSmoothing
        End If
        g.InterpolationMode = origInterpolation
        g.PixelOffsetMode = origPixelOffsetMode
        ' The theme's mask brush is painted over bounds, which by this point may have been inset
        ' for a border. It is locked on the brush object, so other code locking the same brush
        ' cannot use it at the same time.
        If Settings.CurrentTheme.Settings.ArtworkDisplayMask IsNot Nothing Then
            SyncLock Settings.CurrentTheme.Settings.ArtworkDisplayMask
                g.FillRectangle(Settings.CurrentTheme.Settings.ArtworkDisplayMask, bounds)
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Draws a disc-like thumbnail: a square in colors(0.15), a large inner circle inset 3 scaled
    ''' pixels, and an 8-scaled-pixel centre hole in the square's colour. The circle positions are
    ''' measured from (0,0), not from bounds.Location. Smoothing, compositing quality and pixel
    ''' offset are reset afterwards.
    ''' </summary>
    Public Shared Sub DrawUnknownAlbumThumbIcon(g As Graphics, bounds As Rectangle, colors As ColorElement)
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
        g.PixelOffsetMode = PixelOffsetMode.Half
        Using sb = New SolidBrush(colors(0.15))
            g.FillRectangle(sb, bounds)
        End Using

        ' A theme album-thumb colour wins. Otherwise the circle is near-white, at alpha 170 over
        ' dark backgrounds (brightness below 0.35) and fully opaque over light ones.
        Dim innerColor As Color = If(Not Settings.CurrentTheme.Colors.Controls.AlbumThumbColor.IsEmpty,
                                     Settings.CurrentTheme.Colors.Controls.AlbumThumbColor,
                                     Color.FromArgb(If(colors.BackColor.GetBrightness < 0.35, 170, 255), 250, 250, 250))
        Using sb = New SolidBrush(innerColor)
            g.FillEllipse(sb, New Rectangle(Display.DpiScaledPx(3), Display.DpiScaledPx(3), bounds.Width - Display.DpiScaledPx(6), bounds.Height - Display.DpiScaledPx(6)))
        End Using

        Using sb = New SolidBrush(colors(0.15))
            g.FillEllipse(sb, New Rectangle(bounds.Width \ 2 - Display.DpiScaledPx(4), bounds.Height \ 2 - Display.DpiScaledPx(4), Display.DpiScaledPx(8), Display.DpiScaledPx(8)))
        End Using
        g.SmoothingMode = SmoothingMode.None
        g.CompositingQuality = Drawing2D.CompositingQuality.AssumeLinear
        g.PixelOffsetMode = PixelOffsetMode.None
    End Sub

#End Region

#Region "Media Monkey Selector Box Drawing Methods"
    ''' <summary>
    ''' Equal colours, or an empty fg2, give a plain line. Otherwise the gradient's blend reaches
    ''' 75% of the way to fg2 at the midpoint, so the colour changes faster in the first half. The
    ''' brush ends are extended half a pixel before pt1 and 1.5 after pt2 so the end pixels fall
    ''' inside the gradient range.
    ''' </summary>
    Public Shared Sub DrawFadeLine(g As Graphics, pt1 As Point, fg1 As Color, pt2 As Point, fg2 As Color)
        If fg1 = fg2 OrElse fg2.IsEmpty Then
            Using p = New Pen(fg1)
                g.DrawLine(p, pt1, pt2)
            End Using
        Else
            Using lgb = New LinearGradientBrush(New PointF(pt1.X - 0.5F, pt1.Y), New PointF(pt2.X + 1.5F, pt2.Y), fg1, fg2)
                Dim blend = New Blend(3)
                blend.Positions(0) = 0.0F
                blend.Factors(0) = 0
                blend.Positions(1) = 0.5F
                blend.Factors(1) = 0.75F
                blend.Positions(2) = 1.0F
                blend.Factors(2) = 1.0F
                lgb.Blend = blend
                Using p = New Pen(lgb)
                    g.DrawLine(p, pt1, pt2)
                End Using
            End Using
        End If
    End Sub
#End Region

End Class
