''' <summary>
''' Draws the application's small vector glyphs, its title-bar image, cover-art placeholders and
''' circular artwork masks with GDI+. All sizes come from DisplayScale, and
''' BarImageRenderer.DisplayConfig.xwf switches between two drawing styles, mostly thin outlines
''' versus filled shapes. Many Create* functions allocate a 32-bit premultiplied bitmap, open a
''' Graphics on it and delegate to a matching Draw* routine, so the same routine can also paint
''' straight onto a caller's surface. Several Draw* routines change SmoothingMode, PixelOffsetMode
''' or CompositingMode on the Graphics they receive and set fixed values afterwards rather than the
''' caller's own. Shared state is limited to a per-font letter-bounds cache, a per-thread key
''' builder and a lock-guarded dictionary of round masks that ClearImageCache empties.
''' </summary>
Friend NotInheritable Class ArtworkIcons

#Region "Bitmaps"

    ''' <summary>
    ''' Letter bounds from DisplayScale.GetLetterBounds for letterBoundsFont. DrawLabelWithArrow
    ''' refills both fields only when it is handed a different Font reference, and reads entries 0,
    ''' 1 and 2 to place its arrow.
    ''' </summary>
    Private Shared letterBounds() As Integer
    ''' <summary>
    ''' Compared by reference, so an equal but distinct Font instance still triggers a fresh
    ''' measurement.
    ''' </summary>
    Private Shared letterBoundsFont As Font
    ''' <summary>
    ''' ThreadStatic gives each thread its own builder, so GetRoundMask can build keys without
    ''' holding the cache lock. The builder is created lazily there, because an initializer on a
    ''' ThreadStatic field would run only once, not once per thread.
    ''' </summary>
    <ThreadStatic>
    Private Shared keyBuilder As Text.StringBuilder

    ''' <summary>
    ''' The canvas is bigger than the glyph. With xwf it grows by ScaleTable(6) wide and
    ''' ScaleTable(2) tall. Otherwise it stays iconSize when scheme.BorderColor is fully
    ''' transparent, and grows by ScaleTable(16) each way to make room for the circle DrawArrow then
    ''' paints. CreatePauseBitmap uses the same rule.
    ''' </summary>
    Public Shared Function CreateArrowBitmap(iconSize As Size, foreColor As Color, scheme As ColorScheme) As Bitmap
        Dim bounds As Size = If(BarImageRenderer.DisplayConfig.xwf, New Size(iconSize.Width + DisplayScale.ScaleTable(6), iconSize.Height + DisplayScale.ScaleTable(2)), If(scheme.BorderColor.A = 0, iconSize, New Size(iconSize.Width + DisplayScale.ScaleTable(16), iconSize.Height + DisplayScale.ScaleTable(16))))
        Dim bmp As New Bitmap(bounds.Width, bounds.Height, Imaging.PixelFormat.Format32bppPArgb)
        Using gr As Graphics = Graphics.FromImage(bmp)
            DrawArrow(gr, bounds, iconSize, foreColor, scheme, False)
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' bb is the canvas size and ib the glyph size, and the glyph is centred by integer-halving
    ''' their difference. With xwf it strokes an open right-pointing outline and closes its left
    ''' side with a separate line. Otherwise it may paint a bordered circle, then fills a
    ''' right-pointing triangle through DrawTriangle with dy True. dg asks for an extra thin pass in
    ''' the xwf style.
    ''' </summary>
    Public Shared Sub DrawArrow(gr As Graphics, bb As Size, ib As Size, fg As Color, xb As ColorScheme, dg As Boolean)
        If BarImageRenderer.DisplayConfig.xwf Then
            Const indX As Single = 1
            ' Centred, then raised one pixel. For example, bb 30x26 with ib 24x24 gives loc (3,
            ' 0).
            Dim loc As New PointF((bb.Width - ib.Width) \ 2, (bb.Height - ib.Height) \ 2 - 1)
            Using pen As New Pen(fg, 1.1F * DisplayScale.ScaleFactor)
                gr.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
                gr.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                ' Top-left corner, tip at mid-height on the right, bottom-left corner. DrawLines
                ' leaves the shape open, and the closing left edge is the line drawn last.
                Dim points() As PointF = {New PointF(loc.X, loc.Y + DisplayScale.ScaleFactor), New PointF(loc.X + ib.Width - (1.25F * DisplayScale.ScaleFactor), loc.Y + ib.Height / 2.0F - 0.15F), New PointF(loc.X, loc.Y + ib.Height - (1.33F * DisplayScale.ScaleFactor))}
                gr.DrawLines(pen, points)
                ' A second 1-pixel pass at alpha 105 over the wider stroke darkens the core of the
                ' antialiased line. The pen colour is put back for the strokes that follow.
                If dg Then
                    pen.Color = Color.FromArgb(105, fg)
                    pen.Width = 1
                    gr.DrawLines(pen, points)
                    pen.Color = fg
                End If
                ' Only at scales above 1.25 with glyphs wider than ScaleTable(14): a vertical
                ' stroke just inside the left edge thickens that side.
                If DisplayScale.ScaleFactor > 1.25 AndAlso ib.Width > DisplayScale.ScaleTable(14) Then
                    pen.Width = DisplayScale.ScaleFactor
                    gr.DrawLine(pen, New PointF(loc.X + 0.25F * indX, loc.Y + 0.75F * DisplayScale.ScaleFactor), New PointF(loc.X + 0.25F * indX, loc.Y + ib.Height - (0.85F * DisplayScale.ScaleFactor)))
                End If
                ' The closing left edge is drawn indX to the left of loc.X with pixel offset None,
                ' so it falls on whole pixels rather than half-offset ones.
                gr.PixelOffsetMode = Drawing2D.PixelOffsetMode.None
                pen.Width = DisplayScale.ScaleFactor
                gr.DrawLine(pen, New PointF(loc.X - indX, loc.Y + (0.6F * DisplayScale.ScaleFactor)), New PointF(loc.X - indX, loc.Y + ib.Height - (1.6F * DisplayScale.ScaleFactor)))
            End Using
        Else
            gr.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
            gr.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Dim loc As Point = New Point((bb.Width - ib.Width) \ 2, (bb.Height - ib.Height) \ 2)
            ' A non-transparent border colour turns on the circle. Its rectangle starts 3 units
            ' left of loc and 4.5 units above it, and is ScaleTable(7) larger than the glyph.
            ' Glyphs of ScaleTable(24) or more get one more unit on every side. The disc is filled
            ' only when BackColor is not Empty.
            If xb.BorderColor.A <> 0 Then
                Dim rect As New RectangleF(New PointF(loc.X - (3 * DisplayScale.ScaleFactor), loc.Y - (4.5F * DisplayScale.ScaleFactor)), New Size(ib.Width + DisplayScale.ScaleTable(7), ib.Height + DisplayScale.ScaleTable(7)))
                If ib.Width >= DisplayScale.ScaleTable(24) Then rect.Inflate(DisplayScale.ScaleTable(1), DisplayScale.ScaleTable(1))
                If Not xb.BackColor.IsEmpty Then
                    Using brush As New SolidBrush(xb.BackColor)
                        gr.FillEllipse(brush, rect)
                    End Using
                End If
                Using pen As New Pen(xb.BorderColor, 2.5F * DisplayScale.ScaleFactor)
                    gr.DrawEllipse(pen, rect)
                End Using
            Else
                ' With no circle the glyph shifts one pixel left.
                loc.X -= 1
            End If
            ' Per-scale nudges: exactly 1.5 moves the glyph left one unit, and also up one pixel
            ' for glyphs up to ScaleTable(20). Every scale then moves up one pixel at 1.5 or
            ' below, or one scaled unit above it.
            If DisplayScale.ScaleFactor = 1.5 Then
                loc.X -= DisplayScale.ScaleTable(1)
                If ib.Width <= DisplayScale.ScaleTable(20) Then loc.Y -= 1
            End If
            If DisplayScale.ScaleFactor <= 1.5 Then loc.Y -= 1 Else loc.Y -= DisplayScale.ScaleTable(1)
            ' Triangle proportions: um is 40% of the glyph width and wid is 30% of um. A 24-pixel
            ' glyph gives um = 10 (9.6 rounded on conversion) and wid = 3.
            Dim um As Integer = ib.Width * 0.4
            Dim wid As Integer = um * 0.3
            DrawTriangle(gr, New Rectangle(loc, ib), um, wid, True, fg, Nothing)
            ' Fixed defaults are set here, not the modes the caller had before.
            gr.SmoothingMode = Drawing2D.SmoothingMode.None
            gr.PixelOffsetMode = Drawing2D.PixelOffsetMode.None
        End If
    End Sub

    Public Shared Function CreatePauseBitmap(iconSize As Size, foreColor As Color, scheme As ColorScheme) As Bitmap
        Dim bounds As Size = If(BarImageRenderer.DisplayConfig.xwf, New Size(iconSize.Width + DisplayScale.ScaleTable(6), iconSize.Height + DisplayScale.ScaleTable(2)), If(scheme.BorderColor.A = 0, iconSize, New Size(iconSize.Width + DisplayScale.ScaleTable(16), iconSize.Height + DisplayScale.ScaleTable(16))))
        Dim bmp As New Bitmap(bounds.Width, bounds.Height, Imaging.PixelFormat.Format32bppPArgb)
        Using gr As Graphics = Graphics.FromImage(bmp)
            DrawPauseIcon(gr, bounds, iconSize, foreColor, scheme)
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' Treats the canvas size as a rectangle at the origin and defers to the rectangle overload.
    ''' </summary>
    Public Shared Sub DrawPauseIcon(gr As Graphics, bb As Size, ib As Size, fg As Color, xb As ColorScheme)
        DrawPauseIcon(gr, New Rectangle(New Point(0, 0), bb), ib, fg, xb)
    End Sub

    Public Shared Sub DrawPauseIcon(gr As Graphics, bb As Rectangle, ib As Size, fg As Color, xb As ColorScheme)
        ' Centres the glyph inside bb and includes bb's own offset, so callers can paint into a
        ' sub-rectangle of a larger surface.
        Dim loc As New Point(bb.X + (bb.Width - ib.Width) \ 2, bb.Y + (bb.Height - ib.Height) \ 2)
        If BarImageRenderer.DisplayConfig.xwf Then
            Using pen As New Pen(fg, 1.5F * DisplayScale.ScaleFactor)
                ' With xwf, two vertical strokes 1.5 units wide, ending at y. At scale exactly 1
                ' they are one pixel shorter and drawn without antialiasing or half-pixel offset
                ' so they stay crisp. Other scales antialias.
                Dim y As Single = loc.Y + ib.Height - 1 - (2 * DisplayScale.ScaleFactor)
                If DisplayScale.ScaleFactor = 1 Then
                    y -= 1
                    gr.PixelOffsetMode = Drawing2D.PixelOffsetMode.None
                    gr.SmoothingMode = Drawing2D.SmoothingMode.None
                Else
                    gr.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
                    gr.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                End If
                ' Glyphs up to ScaleTable(16) wide move the first bar one unit right and set the
                ' bars ScaleTable(6) apart instead of ScaleTable(8).
                Dim indent As Boolean = ib.Width <= DisplayScale.ScaleTable(16)
                Dim x As Single = loc.X + (ib.Width / 2.0F) - DisplayScale.ScaleTable(6)
                If indent Then x += DisplayScale.ScaleTable(1)
                gr.DrawLine(pen, New PointF(x, loc.Y + DisplayScale.ScaleFactor), New PointF(x, y))
                x += DisplayScale.ScaleTable(If(indent, 6, 8))
                gr.DrawLine(pen, New PointF(x, loc.Y + DisplayScale.ScaleFactor), New PointF(x, y))
            End Using
        Else
            ' Optional circle as in DrawArrow. The modes are reset to None afterwards because the
            ' bars below are filled as plain pixel rectangles.
            If xb.BorderColor.A <> 0 Then
                gr.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                gr.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                Dim rect As New RectangleF(New PointF(loc.X - (3 * DisplayScale.ScaleFactor), loc.Y - (4.5F * DisplayScale.ScaleFactor)), New Size(ib.Width + DisplayScale.ScaleTable(7), ib.Height + DisplayScale.ScaleTable(7)))
                If ib.Width >= DisplayScale.ScaleTable(24) Then rect.Inflate(DisplayScale.ScaleTable(1), DisplayScale.ScaleTable(1))
                If Not xb.BackColor.IsEmpty Then
                    Using brush As New SolidBrush(xb.BackColor)
                        gr.FillEllipse(brush, rect)
                    End Using
                End If
                Using pen As New Pen(xb.BorderColor, 2.5F * DisplayScale.ScaleFactor)
                    gr.DrawEllipse(pen, rect)
                End Using

                gr.SmoothingMode = Drawing2D.SmoothingMode.None
                gr.PixelOffsetMode = Drawing2D.PixelOffsetMode.None
            End If
            Using brush As New SolidBrush(fg)
                ' Bar geometry, for example ib 24x24: wid = CInt(6) - 1 = 5; rect.X = loc.X + (24
                ' - 10) \ 2 = loc.X + 7; rect.Y = loc.Y + (24 - 19) \ 2 = loc.Y + 2; height = 18.
                Dim wid As Integer = CInt(ib.Width * 0.25F) - 1
                Dim rect As New Rectangle(loc.X + (ib.Width - (wid * 2)) \ 2, loc.Y + (ib.Height - CInt(ib.Height * 0.8F)) \ 2, wid, CInt(ib.Height * 0.75F))
                ' Size-based corrections: the narrowest glyphs shift right one unit, and mid-sized
                ' ones lose a pixel of width and a unit of height.
                If ib.Width <= DisplayScale.ScaleTable(13) Then
                    rect.X += DisplayScale.ScaleTable(1)
                ElseIf ib.Width <= DisplayScale.ScaleTable(20) Then
                    rect.Width -= 1
                    rect.Height -= DisplayScale.ScaleTable(1)
                End If
                ' Scale-based corrections. Above scale 1, short glyphs move left, and also up from
                ' scale 1.5. At scale 1, glyphs up to ScaleTable(20) move left one pixel and widen
                ' by one.
                If DisplayScale.ScaleFactor > 1 Then
                    If ib.Height <= DisplayScale.ScaleTable(20) Then
                        If DisplayScale.ScaleFactor >= 1.5 Then rect.Y -= 1
                        rect.X -= 1
                    End If
                ElseIf ib.Width <= DisplayScale.ScaleTable(20) Then
                    rect.X -= 1
                    rect.Width += 1
                End If
                gr.FillRectangle(brush, rect)
                ' The second bar has the same size and starts ScaleTable(2) past the first bar's
                ' right edge.
                rect.X = rect.Right + DisplayScale.ScaleTable(2)
                gr.FillRectangle(brush, rect)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' The square is 40% of the glyph width by 35% of its height, so a 20x20 glyph gives 8x7. With
    ''' xwf it is a 1-unit outline placed at 17%/30% of the glyph. Otherwise it is filled and placed
    ''' at 30%/33%.
    ''' </summary>
    Public Shared Sub DrawSquareIcon(gr As Graphics, bb As Size, ib As Size, fg As Color)
        Dim loc As New Point((bb.Width - ib.Width) \ 2, (bb.Height - ib.Height) \ 2)
        Dim rect As New Rectangle(0, 0, ib.Width * 0.4F, ib.Height * 0.35F)
        If BarImageRenderer.DisplayConfig.xwf Then
            rect.Location = New Point(loc.X + CInt(ib.Width * 0.17F), loc.Y + CInt(ib.Height * 0.3F))
            gr.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Using pen As New Pen(fg, DisplayScale.ScaleFactor)
                gr.DrawRectangle(pen, rect)
            End Using
            gr.SmoothingMode = Drawing2D.SmoothingMode.None
        Else
            rect.Location = New Point(loc.X + CInt(ib.Width * 0.3F), loc.Y + CInt(ib.Height * 0.33F))
            Using brush As New SolidBrush(fg)
                gr.FillRectangle(brush, rect)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Same canvas rule as CreateArrowBitmap, except that the xwf height grows by ScaleTable(4)
    ''' instead of ScaleTable(2).
    ''' </summary>
    Public Shared Function CreatePlayBitmap(iconSize As Size, foreColor As Color, scheme As ColorScheme) As Bitmap
        Dim bounds As Size = If(BarImageRenderer.DisplayConfig.xwf, New Size(iconSize.Width + DisplayScale.ScaleTable(6), iconSize.Height + DisplayScale.ScaleTable(4)), If(scheme.BorderColor.A = 0, iconSize, New Size(iconSize.Width + DisplayScale.ScaleTable(16), iconSize.Height + DisplayScale.ScaleTable(16))))
        Dim bmp As New Bitmap(bounds.Width, bounds.Height, Imaging.PixelFormat.Format32bppPArgb)
        Using gr As Graphics = Graphics.FromImage(bmp)
            DrawPlayIcon(gr, bounds, iconSize, foreColor, scheme)
        End Using
        Return bmp
    End Function

    Public Shared Sub DrawPlayIcon(gr As Graphics, bb As Size, ib As Size, fg As Color, xb As ColorScheme)
        DrawPlayIcon(gr, bb, ib, fg, xb, False)
    End Sub

    ''' <summary>
    ''' With xwf it draws DrawRotatedPlayIcon into a scratch bitmap, mirrors it horizontally and
    ''' paints it shifted left. Without xwf, DrawRotatedPlayIcon calls back here with dg True. Both
    ''' directions keep the same xwf branch, so the two routines never call each other in a loop.
    ''' </summary>
    Private Shared Sub DrawPlayIcon(gr As Graphics, bb As Size, ib As Size, fg As Color, xb As ColorScheme, dg As Boolean)
        If BarImageRenderer.DisplayConfig.xwf Then
            Using bitmap As New Bitmap(bb.Width, bb.Height, Imaging.PixelFormat.Format32bppPArgb)
                Using gb As Graphics = Graphics.FromImage(bitmap)
                    DrawRotatedPlayIcon(gb, bb, ib, fg, xb)
                End Using
                bitmap.RotateFlip(RotateFlipType.RotateNoneFlipX)
                ' The left shift is ScaleTable(1) when the padding bb.Width - ib.Width is under
                ' ScaleTable(8), otherwise ScaleTable(4).
                gr.DrawImage(bitmap, New Point(-DisplayScale.ScaleTable(If(bb.Width - ib.Width < DisplayScale.ScaleTable(8), 1, 4)), 0))
            End Using
        Else
            gr.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
            gr.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Dim loc As Point = New Point((bb.Width - ib.Width) \ 2, (bb.Height - ib.Height) \ 2)
            ' A non-transparent border switches on a circle 3 units left of loc and 2.5 units
            ' above it, 5.25 units larger than the glyph, with a 2-unit border.
            Dim circle As Boolean = xb.BorderColor.A <> 0
            If circle Then
                Dim rect As New RectangleF(New PointF(loc.X - (3 * DisplayScale.ScaleFactor), loc.Y - (2.5F * DisplayScale.ScaleFactor)), New SizeF(ib.Width + (5.25F * DisplayScale.ScaleFactor), ib.Height + (5.25F * DisplayScale.ScaleFactor)))
                If Not xb.BackColor.IsEmpty Then
                    Using brush As New SolidBrush(xb.BackColor)
                        gr.FillEllipse(brush, rect)
                    End Using
                End If
                Using pen As New Pen(xb.BorderColor, 2 * DisplayScale.ScaleFactor)
                    gr.DrawEllipse(pen, rect)
                End Using
            End If
            ' ht is 30% of the glyph width and wid is (ht + 0.5) / 2.5. A 24-pixel glyph gives ht
            ' = 7 and wid = 3. The circle takes ScaleTable(2) off wid.
            Dim ht As Integer = ib.Width * 0.3F
            Dim wid As Integer = (ht + 0.5) / 2.5
            If circle Then wid -= DisplayScale.ScaleTable(2)
            ' dg is True only on the mirrored path from DrawRotatedPlayIcon. At scale 1.25 that
            ' path drops the glyph one pixel.
            If dg AndAlso DisplayScale.ScaleFactor = 1.25 Then loc.Y += 1
            ' Two filled left-pointing triangles (dy False). The second gets wid - ht as its
            ' shift, so it sits ht pixels left of the first. With wid 3 and ht 7 the shifts are 3
            ' and -4.
            DrawTriangle(gr, New Rectangle(New Point(loc.X + 1, loc.Y), ib), ht, wid, False, fg, Nothing)
            DrawTriangle(gr, New Rectangle(New Point(loc.X + 1, loc.Y), ib), ht, wid - ht, False, fg, Nothing)
            ' Without a circle, a bar 1.75 scaled units wide and ht * 2 - 1.7 tall is added.
            If Not circle Then
                Using brush As New SolidBrush(fg)
                    gr.FillRectangle(brush, New RectangleF(loc.X + (ib.Width - ht) \ 2 - ht + 2, loc.Y + (ib.Height - (ht * 2)) \ 2 + 0.85F, DisplayScale.ScaleValue(1.75), ht * 2 - 1.7F))
                End Using
            End If
            gr.SmoothingMode = Drawing2D.SmoothingMode.None
            gr.PixelOffsetMode = Drawing2D.PixelOffsetMode.None
        End If
    End Sub

    ''' <summary>
    ''' With xwf it draws the xwf rotated form directly. Otherwise the result is simply
    ''' CreatePlayBitmap mirrored horizontally.
    ''' </summary>
    Public Shared Function CreateRotatedPlayBitmap(iconSize As Size, foreColor As Color, scheme As ColorScheme) As Bitmap
        If BarImageRenderer.DisplayConfig.xwf Then
            Dim bounds As New Size(iconSize.Width + DisplayScale.ScaleTable(6), iconSize.Height + DisplayScale.ScaleTable(4))
            Dim bmp As New Bitmap(bounds.Width, bounds.Height, Imaging.PixelFormat.Format32bppPArgb)
            Using gr As Graphics = Graphics.FromImage(bmp)
                DrawRotatedPlayIcon(gr, bounds, iconSize, foreColor, scheme)
            End Using
            Return bmp
        Else
            Dim img As Bitmap = CreatePlayBitmap(iconSize, foreColor, scheme)
            img.RotateFlip(RotateFlipType.RotateNoneFlipX)
            Return img
        End If
    End Function

    ''' <summary>
    ''' xwf form: the same open right-pointing outline as DrawArrow, always with the thin alpha-105
    ''' pass. Then a vertical line near the left edge, doubled by a 0.25 offset at large scales, and
    ''' a vertical line at the tip side. That last line is stroked twice: antialiased at full width,
    ''' then as a plain 1-pixel line.
    ''' </summary>
    Public Shared Sub DrawRotatedPlayIcon(gr As Graphics, bb As Size, ib As Size, fg As Color, xb As ColorScheme)
        If BarImageRenderer.DisplayConfig.xwf Then
            Dim loc As New Point((bb.Width - ib.Width) \ 2, (bb.Height - ib.Height) \ 2)
            Using pen As New Pen(fg, DisplayScale.ScaleFactor)
                gr.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
                gr.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

                Dim points() As PointF = {New PointF(loc.X, (loc.Y + DisplayScale.ScaleFactor)), New PointF(loc.X + ib.Width - (1.25F * DisplayScale.ScaleFactor), loc.Y + ib.Height / 2.0F - 0.15F), New PointF(loc.X, loc.Y + ib.Height - (1.33F * DisplayScale.ScaleFactor))}
                gr.DrawLines(pen, points)
                pen.Color = Color.FromArgb(105, fg)
                pen.Width = 1
                gr.DrawLines(pen, points)
                pen.Color = fg

                gr.PixelOffsetMode = Drawing2D.PixelOffsetMode.None
                pen.Width = DisplayScale.ScaleFactor

                Dim x As Single = loc.X - 1
                Dim start As New PointF(x, loc.Y + (0.25F * DisplayScale.ScaleFactor))
                Dim [end] As New PointF(x, loc.Y + ib.Height - (1.25F * DisplayScale.ScaleFactor))
                gr.DrawLine(pen, start, [end])
                If DisplayScale.IsLargeScale() Then
                    start.X += 0.25F
                    [end].X += 0.25F
                    gr.DrawLine(pen, start, [end])
                End If

                x = loc.X + If(DisplayScale.IsLargeScale(), ib.Width - 0.5F, ib.Width)
                gr.DrawLine(pen, New PointF(x, loc.Y + 1), New PointF(x, loc.Y + ib.Height - (1.33F * DisplayScale.ScaleFactor)))

                gr.SmoothingMode = Drawing2D.SmoothingMode.None
                pen.Width = 1
                gr.DrawLine(pen, New PointF(x, loc.Y + 1), New PointF(x, loc.Y + ib.Height - (1.5F * DisplayScale.ScaleFactor)))
            End Using
        Else
            ' Non-xwf form: renders DrawPlayIcon with dg True into a scratch bitmap of the same
            ' size, mirrors it and paints it at the origin.
            Using bitmap As New Bitmap(bb.Width, bb.Height, Imaging.PixelFormat.Format32bppPArgb)
                Using g As Graphics = Graphics.FromImage(bitmap)
                    DrawPlayIcon(g, bb, ib, fg, xb, True)
                End Using
                bitmap.RotateFlip(RotateFlipType.RotateNoneFlipX)
                gr.DrawImage(bitmap, New Point(0, 0))
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Builds the round play, pause and stop overlays at imageSize x imageSize. It returns early
    ''' when playImage already has that width, so the three images are treated as one set. When
    ''' playImage exists, all three are disposed and replaced, so pauseImage and stopImage must then
    ''' also be set. The caller owns the new bitmaps.
    ''' </summary>
    Public Shared Sub RenderCoverSet(imageSize As Integer, alpha As Integer, ByRef playImage As Bitmap, ByRef pauseImage As Bitmap, ByRef stopImage As Bitmap)
        If playImage IsNot Nothing AndAlso playImage.Width = imageSize Then Exit Sub
        If playImage IsNot Nothing Then playImage.Dispose() : pauseImage.Dispose() : stopImage.Dispose()
        playImage = New Bitmap(imageSize, imageSize, Imaging.PixelFormat.Format32bppPArgb)
        pauseImage = New Bitmap(imageSize, imageSize, Imaging.PixelFormat.Format32bppPArgb)
        stopImage = New Bitmap(imageSize, imageSize, Imaging.PixelFormat.Format32bppPArgb)
        Dim colors As ColorScheme
        ' Colour source: xtr.xut.hag when its BackColor is set. Otherwise xrk(2).xyd.xxy.hac is
        ' used, with its AccentColor set to BlendWithBack(0.9) under xwf or BlendWithBack(0.8)
        ' without it.
        If BarImageRenderer.SkinColors.xtr.xut.hag.BackColor.IsEmpty Then
            colors = BarImageRenderer.SkinColors.xrk(2).xyd.xxy.hac
            colors.AccentColor = colors.BlendWithBack(If(BarImageRenderer.DisplayConfig.xwf, 0.9, 0.8))
        Else
            colors = BarImageRenderer.SkinColors.xtr.xut.hag
        End If
        ' Background shared by all three images: a radial glow whose centre is the back colour at
        ' the given alpha and whose rim is BlendWithBack(0.15). The bell focus is 0.12 for images
        ' larger than ScaleTable(40) and 0.17 otherwise. The ellipse is inset half a pixel so its
        ' antialiased edge stays inside the bitmap.
        Dim drawonto As New FileServices.PaintCallback(
            Sub(g As Graphics)
                g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                g.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
                Using path As New Drawing2D.GraphicsPath
                    path.AddEllipse(New RectangleF(0, 0, imageSize, imageSize))
                    Using glow As New Drawing2D.PathGradientBrush(path)
                        glow.CenterColor = Color.FromArgb(alpha, colors.BackColor)
                        glow.SurroundColors = New Color() {colors.BlendWithBack(0.15)}
                        glow.SetSigmaBellShape(If(imageSize > DisplayScale.ScaleTable(40), 0.12F, 0.17F))
                        g.FillEllipse(glow, New RectangleF(0.5F, 0.5F, imageSize - 1, imageSize - 1))
                    End Using
                End Using
            End Sub)
        ' The glyph is half of imageSize under xwf and 20/32 of it otherwise. For example, 64
        ' gives 32 or 40.
        Dim sz As Integer = If(BarImageRenderer.DisplayConfig.xwf, imageSize * 16 \ 32, imageSize * 20 \ 32)
        ' Under xwf the canvas passed as bb is widened by offset, and because the glyph is centred
        ' by halving, this pushes it right by about half of offset.
        Dim offset As Integer = DisplayScale.ScaleTable(If(DisplayScale.ScaleFactor = 1.25, 5, 4))
        Using gr As Graphics = Graphics.FromImage(playImage)
            drawonto.Invoke(gr)
            ' Here ib is the canvas handed to DrawArrow as bb, not the glyph. Taking 2 off its
            ' width when ArtworkScale is below 0.2, or adding 2 to its height at scales up to
            ' 1.25, moves the centred glyph by one pixel.
            Dim ib As Size = New Size(imageSize - If(AppSettings2.ArtworkScale >= 0.2, 0, 2), imageSize + If(DisplayScale.ScaleFactor > 1.25, 0, 2))
            If BarImageRenderer.DisplayConfig.xwf Then ib.Width += offset
            DrawArrow(gr, ib, New Size(sz, sz), colors.AccentColor, Nothing, True)
        End Using
        Using gr As Graphics = Graphics.FromImage(pauseImage)
            drawonto.Invoke(gr)
            Dim ib As Size = New Size(imageSize, imageSize + If(DisplayScale.ScaleFactor > 1.25, 0, 2))
            If BarImageRenderer.DisplayConfig.xwf Then ib.Width += DisplayScale.ScaleTable(If(DisplayScale.ScaleFactor = 1.25, 4, 3))
            DrawPauseIcon(gr, ib, New Size(sz, sz), colors.AccentColor, Nothing)
        End Using
        Using gr As Graphics = Graphics.FromImage(stopImage)
            drawonto.Invoke(gr)
            Dim ib As Size = New Size(imageSize, imageSize)
            If BarImageRenderer.DisplayConfig.xwf Then ib.Width += offset
            DrawSquareIcon(gr, ib, New Size(sz, sz), colors.AccentColor)
        End Using
    End Sub

    ''' <summary>
    ''' The check bitmap is one BaseUnit square.
    ''' </summary>
    Public Shared Function CreateCheckBitmap(foreColor As Color, withBar As Boolean, compact As Boolean) As Bitmap
        Dim img As New Bitmap(DisplayScale.BaseUnit, DisplayScale.BaseUnit, Imaging.PixelFormat.Format32bppPArgb)
        Using gr As Graphics = Graphics.FromImage(img)
            DrawCheckMark(gr, foreColor, withBar, compact)
        End Using
        Return img
    End Function

    ''' <summary>
    ''' The unit size starts at ScaleFactor. The xwf form is a closed outline: a box from x to x + d
    ''' between rows 4 and 8 units, joined to a flare that reaches x1 between rows 0 and 12 units.
    ''' Example at scale 1, not compact, not large: d = 3, x1 = 7, y = 1, giving points (3,5),
    ''' (7,1), (7,13), (3,9), (0,9), (0,5).
    ''' </summary>
    Public Shared Sub DrawCheckMark(gr As Graphics, foreColor As Color, withBar As Boolean, compact As Boolean)
        Dim size As Single = DisplayScale.ScaleFactor
        If BarImageRenderer.DisplayConfig.xwf Then
            size *= If(compact, 0.83F, 1.0F)
            Dim y As Single = If(DisplayScale.IsLargeScale(), 2, 1)
            Using pen As New Pen(foreColor, DisplayScale.ScaleFactor + 0.25F)
                gr.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                gr.PixelOffsetMode = Drawing2D.PixelOffsetMode.None
                Dim x As Single
                Dim d As Single = (4 * size) - 1
                x = If(DisplayScale.IsLargeScale(), 1, 0)
                Dim x1 As Single = x + d + (4 * size)
                gr.DrawLines(pen, New PointF() {New PointF(x + d, y + (4 * size)), New PointF(x1, y), New PointF(x1, y + (12 * size)), New PointF(x + d, y + (8 * size)), New PointF(x, y + (8 * size)), New PointF(x, y + (4 * size)), New PointF(x + d, y + (4 * size))})
                ' The two diagonals are redrawn as plain 1-pixel lines with no antialiasing to
                ' sharpen them.
                gr.SmoothingMode = Drawing2D.SmoothingMode.None
                pen.Width = 1
                gr.DrawLine(pen, New PointF(x + d, y + (4 * size)), New PointF(x + d + (4 * size), y))
                gr.DrawLine(pen, New PointF(x + d + (4 * size), y + (12 * size)), New PointF(x + d, y + (8 * size)))
                ' The bar is ScaleTable(1) adjacent 1-pixel columns, starting ScaleTable(3) past
                ' x1 + 1. The loop counts down only to repeat that many times.
                If withBar Then
                    Dim start As Integer = CInt(x1) + 1 + DisplayScale.ScaleTable(3)
                    For i As Integer = DisplayScale.ScaleTable(1) - 1 To 0 Step -1
                        gr.DrawLine(pen, start, y + DisplayScale.ScaleTable(2), start, y + DisplayScale.ScaleTable(10))
                        start += 1
                    Next
                End If
            End Using
        Else
            ' Non-xwf form: the same shape filled, with the unit scaled by 1.33, or by 1.1 when
            ' compact. Compact also drops it half a unit. The right and left x values are rounded
            ' away from zero. At scale 1, non-compact, they come out as 11 and 3, and the inner x
            ' is 5.32.
            size *= If(compact, 1.1F, 1.33F)
            Dim yo As Single = 0
            If compact Then yo = 0.5F * DisplayScale.ScaleFactor
            Using b As New SolidBrush(foreColor)
                gr.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                gr.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
                gr.FillPolygon(b, New PointF() {New PointF(4 * size, (yo + 4 * size)), New PointF(Math.Round(8 * size, MidpointRounding.AwayFromZero), (yo + size)), New PointF(Math.Round(8 * size, MidpointRounding.AwayFromZero), (yo + 11 * size)), New PointF(4 * size, (yo + 8 * size)), New PointF(Math.Round(2 * size, MidpointRounding.AwayFromZero), (yo + 8 * size)), New PointF(Math.Round(2 * size, MidpointRounding.AwayFromZero), (yo + 4 * size)), New PointF(4 * size, (yo + 4 * size))})
            End Using
            gr.SmoothingMode = Drawing2D.SmoothingMode.None
            ' The bar is ScaleTable(3) right of the rounded right edge, followed by one extra
            ' column at alpha 100 to soften its edge.
            If withBar Then
                Using pen As New Pen(foreColor)
                    Dim start As Integer = CInt(Math.Round(8 * size, MidpointRounding.AwayFromZero)) + DisplayScale.ScaleTable(3)
                    For i As Integer = DisplayScale.ScaleTable(1) - 1 To 0 Step -1
                        gr.DrawLine(pen, start, (yo + 3 * size), start, (yo + 9 * size))
                        start += 1
                    Next
                    pen.Color = Color.FromArgb(100, pen.Color)
                    gr.DrawLine(pen, start, (yo + 3 * size), start, (yo + 9 * size))
                End Using
            End If
            gr.PixelOffsetMode = Drawing2D.PixelOffsetMode.None
        End If
    End Sub

    ''' <summary>
    ''' ar is the triangle's box: ht * 26 \ 20 wide and ht * 2 tall, centred vertically in bo and
    ''' shifted right by wid. Example: bo 24 wide, ht 10, wid 3 gives a 13x20 box whose left edge is
    ''' bo.Left + 3 + (24 - 15) \ 2 + ScaleTable(1) = bo.Left + 7 + ScaleTable(1).
    ''' </summary>
    Public Shared Sub DrawTriangle(gr As Graphics, bo As Rectangle, ht As Integer, wid As Integer, dy As Boolean, fg As Color, fill As Color)
        Dim ar As New Rectangle(bo.Left + wid + ((bo.Width - ((ht * 3) \ 2)) \ 2) + DisplayScale.ScaleTable(1), bo.Top + (bo.Height - (ht * 2)) \ 2, (ht * 26) \ 20, ht * 2)
        Dim points() As PointF
        ' dy True points right, with the apex at the middle of the right edge. False points left.
        If dy Then
            points = New PointF() {ar.Location, New Point(ar.Left, ar.Bottom), New Point(ar.Right, ar.Top + (ar.Bottom - ar.Top) \ 2)}
        Else
            points = New PointF() {New Point(ar.Left, ar.Top + (ar.Bottom - ar.Top) \ 2), New Point(ar.Right, ar.Top), New Point(ar.Right, ar.Bottom)}
        End If
        ' xwf outlines the shape. From ht of ScaleTable(6) upward the apex is pulled out by a
        ' further ht \ 2. fill is painted only when set; a Nothing argument arrives as
        ' Color.Empty. Triangles under ScaleTable(10) get a second 1-pixel pass. The routine
        ' finishes by setting PixelOffsetMode Half.
        If BarImageRenderer.DisplayConfig.xwf Then
            If ht >= DisplayScale.ScaleTable(6) Then
                Dim indX As Integer = ht \ 2
                If dy Then points(2).X += indX Else points(0).X -= indX
            End If
            gr.PixelOffsetMode = Drawing2D.PixelOffsetMode.None
            If Not fill.IsEmpty Then
                Using fillb As New SolidBrush(fill)
                    gr.FillPolygon(fillb, points)
                End Using
            End If
            Using pen As New Pen(fg, 1.25F * DisplayScale.ScaleFactor)
                gr.DrawPolygon(pen, points)
                If ht < DisplayScale.ScaleTable(10) Then
                    pen.Width = 1
                    gr.DrawPolygon(pen, points)
                End If
            End Using
            gr.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
        Else
            Using brush As New SolidBrush(fg)
                gr.FillPolygon(brush, points)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' The grip tapers because each column is one pixel shorter at both ends. For a 4x8 grip,
    ''' columns 0 to 3 span rows 0-7, 1-6, 2-5 and 3-4. The short diagonal at alpha 150 uses
    ''' SourceCopy, so it replaces those pixels instead of blending over them. Horizontal grips are
    ''' the vertical image turned 90 degrees.
    ''' </summary>
    Public Shared Function CreateResizeGripBitmap(foreColor As Color, vertical As Boolean) As Bitmap
        Dim gripSize As Size = DisplayScale.ScaleSize(New Size(4, 8))
        Dim img As New Bitmap(gripSize.Width, gripSize.Height, Imaging.PixelFormat.Format32bppPArgb)
        Using gr As Graphics = Graphics.FromImage(img)
            gr.PixelOffsetMode = Drawing2D.PixelOffsetMode.None
            gr.SmoothingMode = Drawing2D.SmoothingMode.None
            Dim top As Integer = 0
            Dim bot As Integer = gripSize.Height - 1
            Using pen As New Pen(foreColor)
                For i As Integer = 0 To gripSize.Width - 1
                    gr.DrawLine(pen, i, top, i, bot)
                    top += 1
                    bot -= 1
                Next
                gr.CompositingMode = Drawing2D.CompositingMode.SourceCopy
                pen.Color = Color.FromArgb(150, foreColor)
                pen.Width = DisplayScale.ScaleFactor
                gr.DrawLine(pen, DisplayScale.ScaleFactor * 2 - 1, gripSize.Height * 0.5F - DisplayScale.ScaleFactor, DisplayScale.ScaleFactor, gripSize.Height * 0.5F + DisplayScale.ScaleFactor - 1)
            End Using
        End Using
        If Not vertical Then
            img.RotateFlip(RotateFlipType.Rotate90FlipNone)
        End If
        Return img
    End Function

    Public Shared Function CreateStripesBitmap(foreColor As Color) As Bitmap
        Dim img As New Bitmap(DisplayScale.BaseUnit, DisplayScale.LineHeight, Imaging.PixelFormat.Format32bppPArgb)
        Using gr As Graphics = Graphics.FromImage(img)
            DrawStripes(gr, New Point(0, 0), foreColor, True, 80)
        End Using
        Return img
    End Function

    ''' <summary>
    ''' Three horizontal lines ScaleTable(4) apart, centred on the measured height of "M" in the
    ''' bold font. mThInThickness is the number of rows from the first line to the last, and y
    ''' starts at the first line. A non-Empty SkinColors.xqx overrides the colour passed in.
    ''' </summary>
    Public Shared Sub DrawStripes(gr As Graphics, bb As Point, ib As Color, so As Boolean, prime As Integer)
        gr.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        gr.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
        If Not BarImageRenderer.SkinColors.xqx.IsEmpty Then ib = BarImageRenderer.SkinColors.xqx
        Dim y As Integer
        Dim x0 As Single = bb.X + DisplayScale.ScaleTable(2)
        Dim x1 As Single = bb.X + DisplayScale.BaseUnit - DisplayScale.ScaleTable(2)
        Dim ng() As Integer = DisplayScale.MeasureGlyphBounds(Fonts.BoldFont, so, New Char() {"M"c})
        Dim mFullHt As Integer = ng(1) + 1 - ng(0)
        Dim mThInThickness As Integer = DisplayScale.ScaleTable(4) * 2 + 1
        y = bb.Y + ng(0) + CInt((mFullHt - mThInThickness) / 2)
        ' xwe turns off antialiasing and also the faint companion lines: alpha prime above the
        ' first line, prime \ 2 on both sides of the middle one, and prime below the last.
        If BarImageRenderer.DisplayConfig.xwe Then
            gr.SmoothingMode = Drawing2D.SmoothingMode.None
            gr.PixelOffsetMode = Drawing2D.PixelOffsetMode.None
        End If
        Using p_ln_2 As New Pen(ib, DisplayScale.ScaleFactor)
            Using p_ln As New Pen(Color.FromArgb(prime, ib)), p_ln_4 As New Pen(Color.FromArgb(prime \ 2, ib))
                gr.DrawLine(p_ln_2, x0, y, x1, y)
                If Not BarImageRenderer.DisplayConfig.xwe Then gr.DrawLine(p_ln, x0, y - 1, x1, y - 1)
                y += DisplayScale.ScaleTable(4)
                gr.DrawLine(p_ln_2, x0, y, x1, y)
                If Not BarImageRenderer.DisplayConfig.xwe Then
                    gr.DrawLine(p_ln_4, x0, y - 1, x1, y - 1)
                    gr.DrawLine(p_ln_4, x0, y + 1, x1, y + 1)
                End If
                y += DisplayScale.ScaleTable(4)
                If Not BarImageRenderer.DisplayConfig.xwe Then gr.DrawLine(p_ln, x0, y + 1, x1, y + 1)
                gr.DrawLine(p_ln_2, x0, y, x1, y)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Two forms, chosen by topColor's alpha. Alpha 0 gives a transparent strip with icon and
    ''' arrow. Any other value gives a gradient bar with border, name text, arrow and trimmed bottom
    ''' corners.
    ''' </summary>
    Public Shared Function CreateTitleBarBitmap(topColor As Color, bottomColor As Color, textColor As Color, borderColor As Color) As Bitmap
        Dim xTopPad As Integer = DisplayScale.ScaleTable(6)
        Dim xLeftPad As Integer = DisplayScale.BaseUnit + DisplayScale.ScaleTable(10)
        ' mb_wid is the pixel width of the name text. Both forms reserve it so the arrow lands
        ' after the name.
        Dim mb_wid As Integer = TextRenderHelper.MeasureText("MusicBee", Fonts.BoldFont).Width
        If topColor.A = 0 Then
            ' Height is the larger of LineHeight and BaseUnit. DrawLabelWithArrow is called with
            ' skipText True, so only the arrow is drawn, placed after the name's measured width
            ' from an offset of xTopPad + xLeftPad + ScaleTable(4).
            Dim toret As New Bitmap(xTopPad + xLeftPad + mb_wid + DisplayScale.ScaleTable(17), If(DisplayScale.LineHeight < DisplayScale.BaseUnit, DisplayScale.BaseUnit, DisplayScale.LineHeight), Imaging.PixelFormat.Format32bppPArgb)
            Using g As Graphics = Graphics.FromImage(toret)
                If Not AppSettings2.IconPath.fyd() Then
                    g.DrawImage(IconResources.ampl, xTopPad, 0)
                Else
                    DrawStripes(g, New Point(xTopPad, toret.Height - DisplayScale.LineHeight), ColorScheme.ShiftBrightness(BarImageRenderer.SkinColors.xqw.AccentColor, If(BarImageRenderer.DisplayConfig.xwe, -0.05F, -0.1F)), True, 80)
                End If
                DrawLabelWithArrow(g, New Rectangle(0, 0, toret.Width, toret.Height), New Size(xTopPad + xLeftPad + DisplayScale.ScaleTable(4), If(DisplayScale.LineHeight < DisplayScale.BaseUnit, 1, 0)), "MusicBee", Fonts.BoldFont, BarImageRenderer.SkinColors.xqw.AccentColor, True, False, 0, True)
            End Using
            Return toret
        Else
            ' Clamp example with borders active: bar_ht 26 and CaptionHeight 23 give a new height
            ' of 22, and xTopOff drops by 4, never below 0, so the text keeps its position
            ' relative to the bottom.
            Dim bar_ht As Integer = Fonts.BoldFont.Height + DisplayScale.ScaleTable(6)
            Dim xTopOff As Integer = DisplayScale.ScaleTable(4)
            If Settings.SkinSettings.BordersActive AndAlso bar_ht >= SystemInformation.CaptionHeight Then
                Dim newBarHt As Integer = SystemInformation.CaptionHeight - 1
                xTopOff -= (bar_ht - newBarHt)
                If xTopOff < 0 Then xTopOff = 0
                bar_ht = newBarHt
            End If
            ' Width is padding, name width, the arrow's half BaseUnit and a margin. It is computed
            ' here because both the gradient and the corner trimming read imgsz.
            Dim toret As New Bitmap(xTopPad + xLeftPad + mb_wid + DisplayScale.ScaleTable(5) + DisplayScale.BaseUnit \ 2 + DisplayScale.ScaleTable(10), bar_ht, Imaging.PixelFormat.Format32bppPArgb)
            Dim imgsz As Size = toret.Size
            Using g As Graphics = Graphics.FromImage(toret)
                Using gb As New Drawing2D.LinearGradientBrush(New Rectangle(0, 0, imgsz.Width, imgsz.Height), topColor, bottomColor, Drawing2D.LinearGradientMode.Vertical)
                    g.FillRectangle(gb, New Rectangle(0, 0, imgsz.Width, imgsz.Height))
                End Using
                ' With xwp the border is one polyline down the left side, along the bottom and up
                ' the right side. Otherwise the sides stop 3 pixels above the bottom and the
                ' bottom edge runs from x = 3 to width - 4. Corner pixels at alpha 176 and 100
                ' round off the gaps.
                If borderColor.A <> 0 Then
                    Using pn As New Pen(Color.FromArgb(255, borderColor))
                        If BarImageRenderer.DisplayConfig.xwp Then
                            g.DrawLines(pn, New Point() {New Point(0, 0), New Point(0, imgsz.Height - 1), New Point(imgsz.Width - 1, imgsz.Height - 1), New Point(imgsz.Width - 1, imgsz.Height - 1), New Point(imgsz.Width - 1, 0)})
                        Else
                            g.DrawLine(pn, 0, 0, 0, imgsz.Height - 4)
                            g.DrawLine(pn, imgsz.Width - 1, 0, imgsz.Width - 1, imgsz.Height - 4)
                            g.DrawLine(pn, 3, imgsz.Height - 1, imgsz.Width - 4, imgsz.Height - 1)
                            pn.Color = Color.FromArgb(176, borderColor)
                            g.DrawLine(pn, 0, imgsz.Height - 3, 0.5F, imgsz.Height - 3)
                            g.DrawLine(pn, imgsz.Width - 1, imgsz.Height - 3, imgsz.Width - 0.5F, imgsz.Height - 3)
                            g.DrawLine(pn, 2, imgsz.Height - 1, 2.5F, imgsz.Height - 1)
                            g.DrawLine(pn, imgsz.Width - 3, imgsz.Height - 1, imgsz.Width - 2.5F, imgsz.Height - 1)
                            pn.Color = Color.FromArgb(100, borderColor)
                            g.DrawLine(pn, 1, imgsz.Height - 2, 1.5F, imgsz.Height - 2)
                            g.DrawLine(pn, imgsz.Width - 2, imgsz.Height - 2, imgsz.Width - 1.5F, imgsz.Height - 2)
                        End If
                    End Using
                End If
                ' When AppEnvironment.OsFamily is 2, the top row is replaced, not blended, with
                ' topColor at alpha 128. The mode goes back to SourceOver afterwards.
                If AppEnvironment.OsFamily = 2 Then
                    g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
                    Using p_ln As New Pen(Color.FromArgb(128, topColor))
                        g.DrawLine(p_ln, 0, 0, imgsz.Width, 0)
                    End Using
                    g.CompositingMode = Drawing2D.CompositingMode.SourceOver
                End If
                Dim y As Integer
                Dim wid As Single = DisplayScale.BaseUnit * 0.2F
                Using b As New SolidBrush(textColor)
                    Dim x As Integer = xTopPad
                    Using sf As New StringFormat
                        sf.FormatFlags = StringFormatFlags.NoWrap Or StringFormatFlags.MeasureTrailingSpaces
                        sf.Alignment = StringAlignment.Near
                        sf.LineAlignment = StringAlignment.Center
                        ' Icon image or stripes, chosen by AppSettings2.IconPath.fyd(). The
                        ' stripes colour is shifted towards topColor by -0.2. The name is drawn
                        ' xLeftPad further right, centred on the bar's text row.
                        If Not AppSettings2.IconPath.fyd() Then g.DrawImage(IconResources.ampl, New Point(x, (imgsz.Height - 1 - DisplayScale.BaseUnit) \ 2)) Else DrawStripes(g, New Point(x, xTopOff), ColorScheme.ShiftBrightnessTowards(textColor, topColor, -0.2F), False, 80)
                        x += xLeftPad
                        g.DrawString("MusicBee", Fonts.BoldFont, b, New Rectangle(x, xTopOff, imgsz.Width, Fonts.BoldFont.Height), sf)
                    End Using
                    ' The arrow starts ScaleTable(3) after the name and is centred on the glyph
                    ' bounds of "e". Its drawn height (wid plus the pen width) is subtracted
                    ' before halving, so the V sits mid-height in the lowercase letters.
                    x += mb_wid + DisplayScale.ScaleTable(3)
                    Dim ng() As Integer = DisplayScale.MeasureGlyphBounds(Fonts.BoldFont, False, New Char() {"e"c})
                    y = xTopOff + ng(0) + ((ng(1) + 1 - ng(0)) - CInt(wid + DisplayScale.ScaleFactor + 0.8F)) \ 2
                    g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                    g.PixelOffsetMode = Drawing2D.PixelOffsetMode.None
                    Using pn As New Pen(textColor, DisplayScale.ScaleFactor + 0.8F)
                        g.DrawLines(pn, New PointF() {New PointF(x, y), New PointF(x + wid, y + wid), New PointF(x + (DisplayScale.BaseUnit * 0.4F), y)})
                    End Using
                End Using
            End Using
            ' Unless xwp is set, three pixels are cleared in each bottom corner: (0,h-1), (0,h-2)
            ' and (1,h-1), mirrored on the right. This matches the softened border corners.
            If Not BarImageRenderer.DisplayConfig.xwp Then
                For i As Integer = 0 To 1
                    For j As Integer = 0 To (1 - i) 'round the corners
                        toret.SetPixel(i, imgsz.Height - j - 1, Color.Transparent)
                        toret.SetPixel(imgsz.Width - i - 1, imgsz.Height - j - 1, Color.Transparent)
                    Next
                Next
            End If
            Return toret
        End If
    End Function

    ''' <summary>
    ''' rnd False fills through the scheme's own FillBackground. True paints flat BackColor inset by
    ''' one pixel inside a 1-pixel BorderColor frame. Both then draw the grid in AccentColor.
    ''' </summary>
    Public Shared Function CreateButtonBitmap(xb As ColorScheme, rnd As Boolean) As Bitmap
        Dim bitmap As New Bitmap(DisplayScale.BaseUnit, DisplayScale.BaseUnit, Imaging.PixelFormat.Format32bppPArgb)
        Using gr As Graphics = Graphics.FromImage(bitmap)
            If Not rnd Then
                xb.FillBackground(gr, New Rectangle(0, 0, DisplayScale.BaseUnit, DisplayScale.BaseUnit))
            Else
                Using brush As New SolidBrush(xb.BackColor)
                    gr.FillRectangle(brush, New Rectangle(1, 1, bitmap.Width - 2, bitmap.Height - 2))
                End Using
                Using pen As New Pen(xb.BorderColor)
                    gr.DrawRectangle(pen, New Rectangle(0, 0, bitmap.Width - 1, bitmap.Height - 1))
                End Using
            End If
            DrawGrid(gr, New Point(0, 0), xb.AccentColor, False)
        End Using
        Return bitmap
    End Function

    ''' <summary>
    ''' Draws two converging diagonals, one row per step. The left dash starts at x0 and moves
    ''' right, the right dash starts at x1 and moves left, and each step goes one pixel down. It
    ''' stops after ScaleTable(8) rows or once x1 passes the left dash's first position. Each dash
    ''' is ScaleFactor * 2 - 1 long. so moves the pattern in and down by one unit.
    ''' </summary>
    Public Shared Sub DrawGrid(gr As Graphics, bb As Point, ib As Color, so As Boolean)
        gr.SmoothingMode = Drawing2D.SmoothingMode.None
        gr.PixelOffsetMode = Drawing2D.PixelOffsetMode.None
        Using p As New Pen(ib)
            Dim x0 As Integer = bb.X + DisplayScale.ScaleTable(4)
            Dim x1 As Integer = bb.X + DisplayScale.ScaleTable(4) + DisplayScale.ScaleTable(7)
            Dim y As Integer = bb.Y + DisplayScale.ScaleTable(4)
            If so Then y += DisplayScale.ScaleTable(1) : x0 += DisplayScale.ScaleTable(1) : x1 -= DisplayScale.ScaleTable(1)
            Dim x0min As Integer = x0
            For j As Integer = 1 To DisplayScale.ScaleTable(8)
                gr.DrawLine(p, x0, y, x0 + (DisplayScale.ScaleFactor * 2 - 1), y)
                gr.DrawLine(p, x1, y, x1 + (DisplayScale.ScaleFactor * 2 - 1), y)
                x0 += 1
                x1 -= 1
                If x1 < x0min Then Exit For
                y += 1
            Next
        End Using
    End Sub

    ''' <summary>
    ''' An empty string with skipText True draws only the arrow, placed at the left of b.
    ''' </summary>
    Public Shared Sub DrawEmptyLabel(gr As Graphics, b As Rectangle, fg As Color)
        DrawLabelWithArrow(gr, b, Size.Empty, "", Fonts.BaseFont, fg, True, False, 0, True)
    End Sub

    ''' <summary>
    ''' Returns the rectangle that the label and any arrow occupy, so callers can size hit areas or
    ''' lay out the next item. disp False only measures with the bold font. disp True draws the
    ''' down-pointing V after the text when it fits.
    ''' </summary>
    Public Shared Function DrawLabelWithArrow(gr As Graphics, b As Rectangle, twidSz As Size, str As String, f As Font, fg As Color, disp As Boolean, strShad As Boolean, alnmt As LabelAlign, skipText As Boolean) As Rectangle
        ' Under xwf the bold font is swapped for the base font for measuring and drawing alike.
        If f Is Fonts.BoldFont AndAlso BarImageRenderer.DisplayConfig.xwf Then f = Fonts.BaseFont
        Dim mFont As Font = If(disp, f, Fonts.BoldFont)
        Dim sz As Size = New Size(TextRenderHelper.MeasureWidthCached(str, mFont), DisplayScale.GetFontHeight(mFont))
        ' twidSz is an offset, not a size: b moves right by its Width and down by its Height. b is
        ' then cut to the font height around its centre. For example, b 30 tall with an 18-pixel
        ' font gives vPad 12, so b.Y moves by 6 and the height becomes 18.
        b.X += twidSz.Width : b.Width -= twidSz.Width
        b.Y += twidSz.Height : Dim vPad As Integer = b.Height - sz.Height : b.Y += vPad \ 2 : b.Height -= vPad
        If Not skipText Then
            ' With strShad the text goes through DrawFormattedText with a transparent back colour
            ' and the values 0.9 and 100. Otherwise it is plain left-middle DrawText.
            If Not strShad Then TextRenderHelper.DrawText(gr, str, f, fg, b, ContentAlignment.MiddleLeft, CType(1, TextFlags), CType(1, TextTrimming)) Else TextRenderHelper.DrawFormattedText(gr, str, f, b, fg, Color.Transparent, ContentAlignment.MiddleLeft, CType(0, TextTrimming), CType(1, TextFlags), 0.9, 100)
        End If
        ' There are three outcomes. disp False: the width becomes text width plus ScaleTable(7)
        ' when alnmt is not 0, or ScaleTable(4) + BaseUnit when it is, and no arrow is drawn. Text
        ' that leaves no room: b narrows by the same difference tested here, again with no arrow.
        ' Otherwise the arrow is drawn.
        If Not disp Then
            b.Width = sz.Width + If(alnmt <> 0, DisplayScale.ScaleTable(7), DisplayScale.ScaleTable(4) + DisplayScale.BaseUnit)
        ElseIf sz.Width >= b.Width - CInt(DisplayScale.ScaleTable(4) - DisplayScale.BaseUnit * 0.5F) Then
            b.Width -= CInt(DisplayScale.ScaleTable(4) - DisplayScale.BaseUnit * 0.5F)
        Else
            If f IsNot letterBoundsFont Then letterBoundsFont = f : letterBounds = DisplayScale.GetLetterBounds(f)
            ' The arrow's x follows the text. With alnmt 1 it tucks in by ScaleTable(2); otherwise
            ' it gains a ScaleTable(4) gap.
            Dim offset As Integer = b.X + sz.Width
            If alnmt = 1 Then
                offset -= DisplayScale.ScaleTable(2)
            Else
                offset += DisplayScale.ScaleTable(4)
            End If
            ' y centres a ScaleTable(5)-tall arrow between letterBounds(0) and letterBounds(1). It
            ' drops one more pixel when letterBounds(2) is below 15, and half a pixel more with
            ' the shadow.
            Dim y As Single = b.Y + letterBounds(0) + (letterBounds(1) - letterBounds(0) + 1 - DisplayScale.ScaleTable(5)) \ 2
            If letterBounds(2) < 15 Then y += 1
            If strShad Then y += 0.5F
            gr.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            gr.PixelOffsetMode = Drawing2D.PixelOffsetMode.None
            Dim wid As Single = DisplayScale.ScaleFactor + 0.8F
            Using p_ln As New Pen(fg, wid)
                Dim clr() As PointF = {New PointF(offset, y), New PointF(offset + (DisplayScale.BaseUnit * 0.2F), y + (DisplayScale.BaseUnit * 0.2F)), New PointF(offset + (DisplayScale.BaseUnit * 0.4F), y)}
                ' The shadow is a black stroke twice as wide drawn first, so the coloured V sits
                ' on a dark outline.
                If strShad Then
                    p_ln.Color = Color.Black : p_ln.Width = wid * 2
                    gr.DrawLines(p_ln, clr)
                    p_ln.Color = fg : p_ln.Width = wid
                End If
                gr.DrawLines(p_ln, clr)
            End Using
            gr.SmoothingMode = Drawing2D.SmoothingMode.None
            ' The returned width runs from b.X to one pixel past the arrow plus ScaleTable(14), or
            ' plus BaseUnit when alnmt is 0.
            b.Width = offset + If(alnmt <> 0, DisplayScale.ScaleTable(14), DisplayScale.BaseUnit) - b.X + 1
        End If
        Return b
    End Function

    ''' <summary>
    ''' Canvas is ScaleTable(19) x ScaleTable(15). A 4x10-unit frame sits at x 2 units for align 0,
    ''' or 12 units for any other value. Only align 0 and 2 get a pointer, so other values show just
    ''' the frame. Antialiasing is used only above scale 1.
    ''' </summary>
    Public Shared Function CreateChevronBitmap(align As BarAlignment, expanded As Boolean, foreColor As Color) As Bitmap
        Dim u2 As Single = 2 * DisplayScale.ScaleFactor
        Dim u3 As Single = 3 * DisplayScale.ScaleFactor
        Dim u4 As Single = 4 * DisplayScale.ScaleFactor
        Dim u45 As Single = 4.5F * DisplayScale.ScaleFactor
        Dim u7 As Single = 7 * DisplayScale.ScaleFactor
        Dim u10 As Single = 10 * DisplayScale.ScaleFactor
        Dim u12 As Single = 12 * DisplayScale.ScaleFactor
        Dim u13 As Single = 13 * DisplayScale.ScaleFactor
        Dim xb As New Bitmap(DisplayScale.ScaleTable(19), DisplayScale.ScaleTable(15), Imaging.PixelFormat.Format32bppPArgb)
        Using g As Graphics = Graphics.FromImage(xb)
            If DisplayScale.ScaleFactor > 1 Then
                g.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
                g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            End If
            Using p_ln As New Pen(foreColor, DisplayScale.ScaleFactor)
                If align = 0 Then g.DrawRectangle(p_ln, u2, u2, u4, u10) Else g.DrawRectangle(p_ln, u12, u2, u4, u10)
            End Using
            Dim x As Single
            Dim y As Single
            ' At scale 1 the x and y starts are whole pixels, 9 and 1. Other scales use 9.25 and
            ' 1.25 units, which keeps lines crisp at scale 1.
            If DisplayScale.ScaleFactor = 1 Then
                x = 9
                y = 1
            Else
                x = 9.25F * DisplayScale.ScaleFactor
                y = 1.25F * DisplayScale.ScaleFactor
            End If
            ' ht is the vertical centre of the xwf arrow (4.75 + 2 units) and the top of the small
            ' square in the filled form.
            Dim ht As Single = 4.75F * DisplayScale.ScaleFactor
            If BarImageRenderer.DisplayConfig.xwf Then
                ht += u2
                Using p_ln As New Pen(foreColor, DisplayScale.ScaleFactor)
                    ' xwf: a horizontal shaft 7 units long with an open head. For align 0 the head
                    ' is at the right end when expanded and at the left otherwise; for align 2
                    ' these are reversed.
                    If align = 0 Then
                        g.DrawLine(p_ln, x, ht, x + u7, ht)
                        If expanded Then g.DrawLines(p_ln, New PointF() {New PointF(x + u4, ht - u3), New PointF(x + u7, ht), New PointF(x + u4, ht + u3)}) Else g.DrawLines(p_ln, New PointF() {New PointF(x + u3, ht - u3), New PointF(x, ht), New PointF(x + u3, ht + u3)})
                    ElseIf align = 2 Then
                        g.DrawLine(p_ln, y, ht, y + u7, ht)
                        If expanded Then g.DrawLines(p_ln, New PointF() {New PointF(y + u3, ht - u3), New PointF(y, ht), New PointF(y + u3, ht + u3)}) Else g.DrawLines(p_ln, New PointF() {New PointF(y + u4, ht - u3), New PointF(y + u7, ht), New PointF(y + u4, ht + u3)})
                    End If
                End Using
            Else
                Using brush As New SolidBrush(foreColor)
                    ' Filled form: a triangle plus a 4.5-unit square. For align 0 the triangle
                    ' points right when expanded and left when not; for align 2 it points left
                    ' when expanded and right when not.
                    If align = 0 Then
                        If expanded Then
                            g.FillPolygon(brush, New PointF() {New PointF(u13, u2), New PointF(u13, u12), New PointF(18 * DisplayScale.ScaleFactor, u7)})
                            g.FillRectangle(brush, x, ht, u45, u45)
                        Else
                            g.FillPolygon(brush, New PointF() {New PointF(8 * DisplayScale.ScaleFactor, u7), New PointF(u13, u2), New PointF(u13, u12)})
                            g.FillRectangle(brush, 12.5F * DisplayScale.ScaleFactor, ht, u45, u45)
                        End If
                    ElseIf align = 2 Then
                        If expanded Then
                            g.FillPolygon(brush, New PointF() {New PointF(DisplayScale.ScaleFactor, u7), New PointF(6 * DisplayScale.ScaleFactor, u2), New PointF(6 * DisplayScale.ScaleFactor, u12)})
                            g.FillRectangle(brush, 5.5F * DisplayScale.ScaleFactor, ht, u45, u45)
                        Else
                            g.FillPolygon(brush, New PointF() {New PointF(5 * DisplayScale.ScaleFactor, u2), New PointF(5 * DisplayScale.ScaleFactor, u12), New PointF(u10, u7)})
                            g.FillRectangle(brush, y, ht, u45, u45)
                        End If
                    End If
                End Using
            End If
        End Using
        Return xb
    End Function

    ''' <summary>
    ''' Three groups, each a vertical bar crossed by a horizontal bar that reaches wySz.Width past
    ''' each side. Groups are gap apart and the row is centred in an 18-unit square. Under xwf with
    ''' alternate, the crossbars of groups 1 and 3 sit near the top and group 2's near the bottom.
    ''' Otherwise every crossbar is centred.
    ''' </summary>
    Public Shared Function CreateDotsBitmap(alternate As Boolean, foreColor As Color) As Bitmap
        Dim gap As Integer
        Dim wySz As Size
        Dim barSz As Size
        If BarImageRenderer.DisplayConfig.xwf Then
            gap = DisplayScale.ScaleTable(3)
            wySz = New Size(DisplayScale.ScaleTable(1), DisplayScale.ScaleTable(If(Not alternate, 1, 2)))
            barSz = New Size(DisplayScale.ScaleTable(1), DisplayScale.ScaleTable(13))
        Else
            gap = DisplayScale.ScaleTable(1)
            wySz = New Size(DisplayScale.ScaleTable(1), CInt(2.25 * DisplayScale.ScaleFactor))
            barSz = New Size(DisplayScale.ScaleTable(3), DisplayScale.ScaleTable(12))
        End If
        Dim xb As New Bitmap(DisplayScale.ScaleTable(18), DisplayScale.ScaleTable(18), Imaging.PixelFormat.Format32bppPArgb)
        Using g As Graphics = Graphics.FromImage(xb)
            g.SmoothingMode = Drawing2D.SmoothingMode.None
            g.PixelOffsetMode = Drawing2D.PixelOffsetMode.None
            Using bar_br As New SolidBrush(foreColor)
                ' Total row width is three groups of (2 * wySz.Width + barSz.Width) plus two gaps.
                ' Half of what remains becomes the left margin.
                Dim x As Integer = (xb.Width - ((wySz.Width * 2 + barSz.Width) * 3 + gap * 2)) \ 2
                Dim y As Integer = (xb.Height - barSz.Height) \ 2
                For i As Integer = 1 To 3
                    g.FillRectangle(bar_br, x + wySz.Width, y, barSz.Width, barSz.Height)
                    Dim yd As Integer
                    If BarImageRenderer.DisplayConfig.xwf AndAlso alternate Then
                        Select Case i
                            Case 2
                                yd = barSz.Height - wySz.Height - DisplayScale.ScaleTable(2)
                            Case Else
                                yd = DisplayScale.ScaleTable(2)
                        End Select
                    Else
                        yd = (barSz.Height - wySz.Height) \ 2
                    End If
                    g.FillRectangle(bar_br, x, y + yd, wySz.Width * 2 + barSz.Width, wySz.Height)
                    x += wySz.Width * 2 + barSz.Width + gap
                Next
            End Using
        End Using
        Return xb
    End Function

    ''' <summary>
    ''' Mode 0 is a horizontal bar ScaleTable(16) long, ScaleTable(1) thick under xwf and
    ''' ScaleTable(3) otherwise, centred vertically. Other modes draw a 13.5-unit circle at 2 units
    ''' in, with a pen of 1.51 units under xwf or 1.75 otherwise. Mode 2 adds a vertical stroke and
    ''' a short stub inside.
    ''' </summary>
    Public Shared Function CreateIconBitmap(foreColor As Color, mode As RepeatMode) As Bitmap
        Dim xb As New Bitmap(DisplayScale.ScaleTable(18), DisplayScale.ScaleTable(18), Imaging.PixelFormat.Format32bppPArgb)
        Using g As Graphics = Graphics.FromImage(xb)
            If mode = 0 Then
                g.SmoothingMode = Drawing2D.SmoothingMode.None
                g.PixelOffsetMode = Drawing2D.PixelOffsetMode.None
                Dim wid As Integer = DisplayScale.ScaleTable(If(BarImageRenderer.DisplayConfig.xwf, 1, 3))
                Using bar_br As New SolidBrush(foreColor)
                    g.FillRectangle(bar_br, DisplayScale.ScaleTable(1), (xb.Height - wid) \ 2, DisplayScale.ScaleTable(16), wid)
                End Using
            Else
                g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                g.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
                Using p_ln As New Pen(foreColor, DisplayScale.ScaleFactor * If(BarImageRenderer.DisplayConfig.xwf, 1.51F, 1.75F))
                    g.DrawEllipse(p_ln, New RectangleF(DisplayScale.ScaleFactor * 2, DisplayScale.ScaleFactor * 2, 13.5F * DisplayScale.ScaleFactor, 13.5F * DisplayScale.ScaleFactor))
                    If mode = 2 Then
                        ' The stub sits pen-width left of the stroke's top and is only as tall as
                        ' the pen is wide.
                        Dim x As Integer = DisplayScale.ScaleTable(9) : Dim y As Integer = CInt(5.25 * DisplayScale.ScaleFactor) + 1
                        p_ln.Width = DisplayScale.ScaleTable(2)
                        g.DrawLine(p_ln, x, y, x, y + DisplayScale.ScaleTable(5) + DisplayScale.ScaleTable(2) - 1)
                        g.DrawLine(p_ln, x - p_ln.Width + 1, y, x - p_ln.Width + 1, y + p_ln.Width)
                    End If
                End Using
            End If
        End Using
        Return xb
    End Function

    Public Shared Function CreateSkipBitmap(crossed As Boolean, foreColor As Color) As Bitmap
        Dim img As New Bitmap(DisplayScale.ScaleTable(18), DisplayScale.ScaleTable(18), Imaging.PixelFormat.Format32bppPArgb)
        Using gr As Graphics = Graphics.FromImage(img)
            gr.SmoothingMode = Drawing2D.SmoothingMode.None
            gr.PixelOffsetMode = Drawing2D.PixelOffsetMode.None
            Using brush As New SolidBrush(foreColor)
                ' xwf form: two thin bars ScaleTable(3) above and below the centre line. Each ends
                ' in an open arrowhead that reaches ScaleTable(2) above and below its bar. The
                ' heads are antialiased only above scale 1.
                If BarImageRenderer.DisplayConfig.xwf Then
                    Using pen As New Pen(foreColor, DisplayScale.ScaleFactor * 1.25F)
                        Dim top As Integer = (img.Height - DisplayScale.ScaleTable(1)) \ 2
                        Dim y As Integer = top - DisplayScale.ScaleTable(3)
                        Dim rect As New Rectangle(DisplayScale.ScaleTable(1), y, DisplayScale.ScaleTable(16), DisplayScale.ScaleTable(1))
                        gr.FillRectangle(brush, rect)
                        Dim endX As Integer = rect.Right - 1 - DisplayScale.ScaleTable(2)
                        If DisplayScale.ScaleFactor > 1 Then gr.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                        gr.DrawLines(pen, New PointF() {New Point(endX, rect.Top - DisplayScale.ScaleTable(2)), New PointF(rect.Right - 1, rect.Top + (rect.Height - 1) / 2.0F), New Point(endX, rect.Bottom - 1 + DisplayScale.ScaleTable(2))})
                        gr.SmoothingMode = Drawing2D.SmoothingMode.None
                        Dim y2 As Integer = top + DisplayScale.ScaleTable(3)
                        rect.Y = y2
                        gr.FillRectangle(brush, rect)
                        If DisplayScale.ScaleFactor > 1 Then gr.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                        gr.DrawLines(pen, New PointF() {New Point(endX, rect.Top - DisplayScale.ScaleTable(2)), New PointF(rect.Right - 1, rect.Top + (rect.Height - 1) / 2.0F), New Point(endX, rect.Bottom - 1 + DisplayScale.ScaleTable(2))})
                        ' crossed cuts a ScaleTable(3)-wide gap through both bars with SourceCopy
                        ' and a Transparent brush, which writes alpha zero instead of painting
                        ' nothing. A diagonal then joins the two bars across the gap, and single
                        ' pixels at alpha 164 soften the cut ends.
                        If crossed Then
                            Dim gapX As Integer = rect.X + DisplayScale.ScaleTable(6)
                            gr.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                            gr.CompositingMode = Drawing2D.CompositingMode.SourceCopy
                            gr.FillRectangle(Brushes.Transparent, New Rectangle(gapX, y, DisplayScale.ScaleTable(3), y2 - y + 1))
                            gr.CompositingMode = Drawing2D.CompositingMode.SourceOver
                            pen.Width = 1.51F * DisplayScale.ScaleFactor : gr.DrawLine(pen, gapX - 1, y, gapX + DisplayScale.ScaleTable(3) + 1, y2)
                            gr.SmoothingMode = Drawing2D.SmoothingMode.None
                            brush.Color = Color.FromArgb(164, foreColor)
                            gr.FillRectangle(brush, New Rectangle(gapX + DisplayScale.ScaleTable(3), y, 1, DisplayScale.ScaleTable(1)))
                            gr.FillRectangle(brush, New Rectangle(gapX, y2, 1, DisplayScale.ScaleTable(1)))
                        End If
                    End Using
                Else
                    ' Filled form: two thick bars ScaleTable(3) tall. With crossed, a Transparent
                    ' pen ScaleTable(5) wide under SourceCopy erases a diagonal channel. The same
                    ' diagonal is then drawn ScaleTable(3) wide in colour. Finally the left
                    ' ScaleTable(7) of the top bar and the right ScaleTable(7) of the bottom bar
                    ' are refilled so their ends meet the diagonal.
                    Dim top As Integer = (img.Height - DisplayScale.ScaleTable(2)) \ 2
                    Dim rect As New Rectangle(DisplayScale.ScaleTable(1), top - DisplayScale.ScaleTable(4), DisplayScale.ScaleTable(17), DisplayScale.ScaleTable(3))
                    gr.FillRectangle(brush, rect)
                    rect.Y = top + DisplayScale.ScaleTable(3)
                    gr.FillRectangle(brush, rect)
                    If crossed Then
                        gr.CompositingMode = Drawing2D.CompositingMode.SourceCopy
                        gr.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                        Dim gapX As Integer = rect.X + (rect.Width - DisplayScale.ScaleTable(4)) \ 2
                        Using p_ln As New Pen(Color.Transparent, DisplayScale.ScaleTable(5))
                            gr.DrawLine(p_ln, gapX, top - DisplayScale.ScaleTable(4), gapX + DisplayScale.ScaleTable(4), top - 2 + CInt(6.25 * DisplayScale.ScaleFactor))
                            p_ln.Color = foreColor : p_ln.Width = DisplayScale.ScaleTable(3)
                            gr.DrawLine(p_ln, gapX, top - DisplayScale.ScaleTable(4), gapX + DisplayScale.ScaleTable(4), top - 2 + CInt(6.25 * DisplayScale.ScaleFactor))
                        End Using
                        gr.SmoothingMode = Drawing2D.SmoothingMode.None
                        rect.Y = top - DisplayScale.ScaleTable(4) : rect.Width = DisplayScale.ScaleTable(7)
                        gr.FillRectangle(brush, rect)
                        rect.Y = top + DisplayScale.ScaleTable(3)
                        rect.X = DisplayScale.ScaleTable(1) + DisplayScale.ScaleTable(16) - DisplayScale.ScaleTable(7)
                        rect.Width = DisplayScale.ScaleTable(7)
                        gr.FillRectangle(brush, rect)
                    End If
                End If
            End Using
        End Using
        Return img
    End Function

    Public Shared Function CreateVolumeBitmap(foreColor As Color) As Bitmap
        Dim y, yd As Integer
        Dim img As New Bitmap(DisplayScale.ScaleTable(18), DisplayScale.ScaleTable(18), Imaging.PixelFormat.Format32bppPArgb)
        Using gr As Graphics = Graphics.FromImage(img)
            gr.SmoothingMode = Drawing2D.SmoothingMode.None
            gr.PixelOffsetMode = Drawing2D.PixelOffsetMode.None
            ' xwf form: a frame with top and sides and only short stubs along the bottom. The loop
            ' runs ScaleTable(1) times, each pass one pixel further in, so the outline is
            ' ScaleTable(1) thick. x, y, xx and yy end up moved in, and the two small bars at the
            ' bottom corners are placed from those values.
            If BarImageRenderer.DisplayConfig.xwf Then
                Dim x As Integer = DisplayScale.ScaleTable(2)
                y = DisplayScale.ScaleTable(3)
                Dim xx As Integer = x + DisplayScale.ScaleTable(11)
                Dim yy As Integer = y + DisplayScale.ScaleTable(1) + DisplayScale.ScaleTable(9)
                Using pen As New Pen(foreColor)
                    For i As Integer = DisplayScale.ScaleTable(1) To 1 Step -1
                        gr.DrawLines(pen, New Point() {New Point(x + DisplayScale.ScaleTable(2), yy), New Point(x, yy), New Point(x, y), New Point(xx, y), New Point(xx, yy), New Point(xx - DisplayScale.ScaleTable(2), yy)})
                        x += 1 : y += 1 : xx -= 1 : yy -= 1
                    Next
                End Using
                Using brush As New SolidBrush(foreColor)
                    gr.FillRectangle(brush, New Rectangle(x + DisplayScale.ScaleTable(1), yy - DisplayScale.ScaleTable(2), DisplayScale.ScaleTable(2), DisplayScale.ScaleTable(6)))
                    gr.FillRectangle(brush, New Rectangle(xx + 1 - DisplayScale.ScaleTable(1) - DisplayScale.ScaleTable(2), yy - DisplayScale.ScaleTable(2), DisplayScale.ScaleTable(2), DisplayScale.ScaleTable(6)))
                End Using
            Else
                ' Filled form: SourceCopy is set so that the Transparent pen later writes alpha
                ' zero. A ScaleTable(3)-wide pen draws the square, narrowed by one pixel at scales
                ' 1.25 and 2. Along the bottom, two solid ScaleTable(2) columns stay, and the yd
                ' columns between them are cleared to open a gap.
                y = DisplayScale.ScaleTable(17) \ 2 - DisplayScale.ScaleTable(4)
                gr.CompositingMode = Drawing2D.CompositingMode.SourceCopy
                Using pen As New Pen(foreColor, DisplayScale.ScaleTable(3))
                    Dim frame As New Rectangle(DisplayScale.ScaleTable(3) + DisplayScale.ScaleTable(1), y, DisplayScale.ScaleTable(9), DisplayScale.ScaleTable(9))
                    If DisplayScale.ScaleFactor = 1.25 OrElse DisplayScale.ScaleFactor = 2 Then
                        frame.X += 1
                        frame.Width -= 1
                    End If
                    gr.DrawRectangle(pen, frame)
                    pen.Width = 1
                    y += DisplayScale.ScaleTable(9) + DisplayScale.ScaleTable(3) - DisplayScale.ScaleTable(5)
                    Dim x As Integer = DisplayScale.ScaleTable(3) + DisplayScale.ScaleTable(3)
                    For x1 As Integer = x To x + DisplayScale.ScaleTable(2) - 1
                        gr.DrawLine(pen, x1, y, x1, y + DisplayScale.ScaleTable(5))
                    Next
                    x += DisplayScale.ScaleTable(2)
                    yd = DisplayScale.ScaleTable(9) - DisplayScale.ScaleTable(2) - DisplayScale.ScaleTable(3) - DisplayScale.ScaleTable(2)
                    If DisplayScale.ScaleFactor = 1.25 Then yd -= 1
                    pen.Color = Color.Transparent
                    For x1 As Integer = x To x + yd - 1
                        gr.DrawLine(pen, x1, y, x1, y + DisplayScale.ScaleTable(5))
                    Next
                    x += yd
                    pen.Color = foreColor
                    For x1 As Integer = x To x + DisplayScale.ScaleTable(2) - 1
                        gr.DrawLine(pen, x1, y, x1, y + DisplayScale.ScaleTable(5))
                    Next
                End Using
            End If
        End Using
        Return img
    End Function

    ''' <summary>
    ''' Five-pointed star in a ScaleTable(13) x ScaleTable(12) image, with outer radius 7.3 units
    ''' and inner radius 3.1 units. Vertices alternate outer and inner every 36 degrees (angle is pi
    ''' / 5). Points 0 to 5 run clockwise from the top down the right side to the inner point at the
    ''' bottom.
    ''' </summary>
    Public Shared Function CreateStarBitmap(foreColor As Color) As Bitmap
        Dim center As New PointF(DisplayScale.ScaleTable(13) * 0.5F, DisplayScale.ScaleTable(12) * 0.5F)
        Dim radius As Single = 7.3F * DisplayScale.ScaleFactor
        Dim innerRadius As Single = 3.1F * DisplayScale.ScaleFactor
        Dim angle As Double = Math.PI / 5 ' 2 * PI / 10
        Dim angle2 As Double = angle * 2
        Dim sinA As Single = Math.Sin(angle)
        Dim sin2A As Single = Math.Sin(angle2)
        Dim cosA As Single = Math.Cos(angle)
        Dim cos2A As Single = Math.Cos(angle2)
        Dim points() As PointF =
            {
                center, center, center, center, center, center,
                center, center, center, center
            }
        points(0).Y -= radius                       '1
        points(1).X += innerRadius * sinA           '2
        points(1).Y -= innerRadius * cosA
        points(2).X += radius * sin2A               '3
        points(2).Y -= radius * cos2A
        points(3).X += innerRadius * sin2A          '4
        points(3).Y += innerRadius * cos2A
        points(4).X += radius * sinA                '5
        points(4).Y += radius * cosA
        points(5).Y += innerRadius                  '6
        ' Each point starts at the centre, so X += X - other.X gives 2 * centre.X - other.X. This
        ' mirrors points 4, 3, 2 and 1 onto the left side as points 6 to 9, which continues the
        ' clockwise order.
        points(6).X += points(6).X - points(4).X    '7
        points(6).Y = points(4).Y
        points(7).X += points(7).X - points(3).X    '8
        points(7).Y = points(3).Y
        points(8).X += points(8).X - points(2).X    '9
        points(8).Y = points(2).Y
        points(9).X += points(9).X - points(1).X    '10
        points(9).Y = points(1).Y
        'Move to tidy up points
        points(2).X -= 0.3F * DisplayScale.ScaleFactor
        points(8).X += 0.3F * DisplayScale.ScaleFactor
        points(4).X += 0.2F * DisplayScale.ScaleFactor
        points(4).Y += 0.3F * DisplayScale.ScaleFactor
        points(6).X -= 0.2F * DisplayScale.ScaleFactor
        points(6).Y += 0.3F * DisplayScale.ScaleFactor

        ' Uses the default Bitmap pixel format, unlike the premultiplied bitmaps elsewhere in this
        ' class.
        Dim image As New Bitmap(DisplayScale.ScaleTable(13), DisplayScale.ScaleTable(12))
        Using gr As Graphics = Graphics.FromImage(image)
            Using brush As New SolidBrush(foreColor)
                gr.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
                gr.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                gr.FillPolygon(brush, points)
            End Using
        End Using
        Return image
    End Function

    ''' <summary>
    ''' Background is the given colour brightened by 0.1, with the large artist icon stretched over
    ''' the whole logo.
    ''' </summary>
    Public Shared Function CreateLogoBitmap(logoSize As Size, backColor As Color) As Bitmap
        Dim img As New Bitmap(logoSize.Width, logoSize.Height, Imaging.PixelFormat.Format32bppPArgb)
        Using bg As Graphics = Graphics.FromImage(img)
            bg.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            bg.CompositingMode = Drawing2D.CompositingMode.SourceOver
            bg.CompositingQuality = Drawing2D.CompositingQuality.AssumeLinear
            bg.Clear(ColorScheme.ShiftBrightness(backColor, 0.1F))
            bg.DrawImage(IconResources.ArtistIconLarge, New Rectangle(0, 0, logoSize.Width, logoSize.Height))
        End Using
        Return img
    End Function

    ''' <summary>
    ''' Passes 0 for ci, so DrawNoCoverArt picks the border width from the cover size.
    ''' </summary>
    Public Shared Function CreateCoverBitmap(coverSize As Size, alternate As Boolean, noText As Boolean) As Bitmap
        Dim img As New Bitmap(coverSize.Width, coverSize.Height, Imaging.PixelFormat.Format32bppPArgb)
        Using gr As Graphics = Graphics.FromImage(img)
            gr.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            gr.CompositingMode = Drawing2D.CompositingMode.SourceOver
            gr.CompositingQuality = Drawing2D.CompositingQuality.AssumeLinear
            DrawNoCoverArt(gr, New Rectangle(0, 0, coverSize.Width, coverSize.Height), alternate, 0, noText)
        End Using
        Return img
    End Function

    ''' <summary>
    ''' Scales to fit rectMax while keeping the ei.ykp to ei.ykq ratio. Example: ykp 400, ykq 300,
    ''' rectMax 200x200 gives 200 x (300 * 200 \ 400) = 200x150. The later checks shrink again if
    ''' either side still overflows. With no ei the whole rectMax is used.
    ''' </summary>
    Public Shared Function FitArtwork(gr As Graphics, ei As FileServices.ImageCodec, rectMax As Size, pt As Point, insz As Size) As Rectangle
        Dim sz As Size
        If ei Is Nothing Then
            sz = rectMax
        ElseIf ei.ykp > ei.ykq Then
            sz = New Size(rectMax.Width, ei.ykq * rectMax.Width \ ei.ykp)
        Else
            sz = New Size(ei.ykp * rectMax.Height \ ei.ykq, rectMax.Height)
        End If
        If sz.Width > rectMax.Width Then
            sz = New Size(rectMax.Width, sz.Height * rectMax.Width \ sz.Width)
        End If
        If sz.Height > rectMax.Height Then
            sz = New Size(sz.Width * rectMax.Height \ sz.Height, rectMax.Height)
        End If
        ' insz.Height of Integer.MaxValue means bottom-align: pt.Y is replaced by rectMax.Height -
        ' sz.Height and pt.X is kept. A non-empty insz centres the image inside insz from pt. An
        ' empty insz leaves pt as given.
        If insz.Height = Integer.MaxValue Then
            pt.Y = rectMax.Height - sz.Height
        ElseIf Not insz.IsEmpty Then
            pt.X += (insz.Width - sz.Width) \ 2 : pt.Y += (insz.Height - sz.Height) \ 2
        End If
        Dim rect As New Rectangle(pt, sz)
        ' Drawing happens only when ei exists. The rectangle is returned either way, so
        ' DrawSquareArtwork can put a placeholder in the same spot.
        If ei IsNot Nothing Then ei.ykx(gr, rect)
        Return rect
    End Function

    ''' <summary>
    ''' A set bsc clears the whole surface, not only dst. so True lays a round mask in bc over dst,
    ''' leaving the image visible only inside the inscribed ellipse. Otherwise an ibc outline is
    ''' drawn when that colour is set.
    ''' </summary>
    Public Shared Sub DrawArtwork(gr As Graphics, eb As Bitmap, dst As Rectangle, so As Boolean, bc As Color, ibc As Color, bsc As Color)
        gr.CompositingQuality = Drawing2D.CompositingQuality.AssumeLinear
        gr.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
        gr.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
        gr.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        If Not bsc.IsEmpty Then gr.Clear(bsc)
        gr.DrawImage(eb, dst)
        If Not so Then
            If Not ibc.IsEmpty Then
                Using p_ln As New Pen(ibc)
                    gr.DrawRectangle(p_ln, dst)
                End Using
            End If
        Else
            GetRoundMask(dst.Size, bc, Nothing).ykx(gr, dst.Location)
        End If
    End Sub

    ''' <summary>
    ''' The input bitmap is disposed by the Using block, so the caller must not touch it afterwards.
    ''' The result keeps only the pixels inside the inscribed ellipse and is transparent elsewhere.
    ''' The texture brush starts at the origin, so it lines up with the ellipse at (0,0).
    ''' </summary>
    Public Shared Function CreateCircularBitmap(bitmap As Bitmap) As Bitmap
        Dim retBitmap As New Bitmap(bitmap.Width, bitmap.Height, Imaging.PixelFormat.Format32bppPArgb)
        Using bitmap
            Using tBrush As New TextureBrush(bitmap)
                Using roundG As Graphics = Graphics.FromImage(retBitmap)
                    roundG.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                    roundG.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
                    roundG.FillEllipse(tBrush, New Rectangle(0, 0, bitmap.Width, bitmap.Height))
                End Using
            End Using
        End Using
        Return retBitmap
    End Function

    ''' <summary>
    ''' Reuses an existing target. Clearing to transparent first removes old pixels outside the new
    ''' ellipse. eb is not disposed, and the ellipse takes eb's size.
    ''' </summary>
    Public Shared Sub DrawCircularBitmap(eb As Bitmap, retBitmap As Bitmap)
        Using tBrush As New TextureBrush(eb), roundG As Graphics = Graphics.FromImage(retBitmap)
            roundG.Clear(Color.Transparent)
            roundG.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            roundG.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
            roundG.FillEllipse(tBrush, New Rectangle(0, 0, eb.Width, eb.Height))
        End Using
    End Sub

    ''' <summary>
    ''' The placeholder is just a round mask, shaded from prime to so, drawn at bb.
    ''' </summary>
    Public Shared Sub DrawPlaceholderArt(gr As Graphics, bb As Point, ib As Size, so As Color, prime As Color)
        GetRoundMask(ib, so, prime).ykx(gr, bb)
    End Sub

    ''' <summary>
    ''' Round masks by text key (size and colours, built in GetRoundMask), compared ordinally. The
    ''' cache owns every value and ClearImageCache disposes them.
    ''' </summary>
    Private Shared ReadOnly maskCache As New Dictionary(Of String, FileServices.ImageCodec)(StringComparer.Ordinal)

    Public Shared Sub ClearImageCache()
        ' Takes the same lock as GetRoundMask, so a lookup running at the same time waits until
        ' the dictionary has been disposed and emptied.
        SyncLock maskCache
            For Each img As FileServices.ImageCodec In maskCache.Values
                img.Dispose()
            Next
            maskCache.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns one shared instance per key. Callers only draw it and must not dispose it, because
    ''' ClearImageCache disposes every cached instance. The key is the comma-separated decimal
    ''' width, height and ARGB of so, then prime's ARGB when prime is set and differs. For example,
    ''' 100x100 in opaque black with no prime gives "100,100,255,0,0,0".
    ''' </summary>
    Private Shared Function GetRoundMask(sz As Size, so As Color, prime As Color) As FileServices.ImageCodec
        ' The per-thread builder is reused for each call and emptied by setting Length to 0 before
        ' the key is appended.
        Dim sb As Text.StringBuilder = keyBuilder
        If sb Is Nothing Then keyBuilder = New Text.StringBuilder(32) : sb = keyBuilder
        sb.Length = 0
        With sb
            .Append(sz.Width.ToString()) : .Append(","c) : .Append(sz.Height.ToString()) : .Append(","c) : .Append(so.A.ToString()) : .Append(","c) : .Append(so.R.ToString()) : .Append(","c) : .Append(so.G.ToString()) : .Append(","c) : .Append(so.B.ToString())
            ' prime is appended only when it is set and differs from so. A prime equal to so, or
            ' Empty, therefore shares so's key, which matches the row-colour rule below that
            ' ignores prime in those cases.
            If prime <> so AndAlso Not prime.IsEmpty Then
                .Append(","c) : .Append(prime.A.ToString()) : .Append(","c) : .Append(prime.R.ToString()) : .Append(","c) : .Append(prime.G.ToString()) : .Append(","c) : .Append(prime.B.ToString())
            End If
        End With
        ' Lookup and creation run under one lock, so two threads asking for the same new key get
        ' one shared instance rather than two.
        SyncLock maskCache
            Dim toret As FileServices.ImageCodec = Nothing
            If maskCache.TryGetValue(sb.ToString(), toret) Then Return toret
            ' Non-premultiplied ARGB keeps the alpha byte independent of the colour bytes, so the
            ' raw edits below can set colour and invert alpha separately.
            Dim bmp As New Bitmap(sz.Width, sz.Height, Imaging.PixelFormat.Format32bppArgb)

            Using g As Graphics = Graphics.FromImage(bmp)
                g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                g.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
                ' SourceCopy writes the white ellipse straight onto the transparent bitmap. Alpha
                ' becomes 255 inside, 0 outside and partial on the antialiased rim.
                g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
                g.FillEllipse(Brushes.White, New Rectangle(0, 0, sz.Width, sz.Height))
            End Using

            ' Each row is copied out through Scan0 and the stride, edited, and copied back. In
            ' this format each pixel is 4 bytes in B, G, R, A order.
            Dim bdata As Imaging.BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), Imaging.ImageLockMode.ReadWrite, Imaging.PixelFormat.Format32bppArgb)
            Dim stride As Integer = bdata.Stride

            Dim cols As Byte() = New Byte(stride - 1) {}

            For y As Integer = 0 To sz.Height - 1
                Runtime.InteropServices.Marshal.Copy(IntPtr.Add(bdata.Scan0, y * stride), cols, 0, cols.Length)
                Dim c As Color
                ' Row colour: so alone, or a blend of prime and so by y / (Height - 1), which is 0
                ' on the first row and 1 on the last. For 100 rows, row 50 uses 50/99.
                If so = prime OrElse prime.IsEmpty Then
                    c = so
                Else
                    c = ColorScheme.Blend(prime, so, CDbl(y) / (sz.Height - 1))
                End If
                For x As Integer = 0 To cols.Length - 4 Step 4
                    cols(x) = c.B
                    cols(x + 1) = c.G
                    cols(x + 2) = c.R
                    ' Inverting alpha makes the inside of the ellipse transparent and the outside
                    ' opaque. The result is a frame that covers only the corners, with a smooth
                    ' edge taken from the antialiasing.
                    cols(x + 3) = 255 - cols(x + 3)
                Next
                Runtime.InteropServices.Marshal.Copy(cols, 0, IntPtr.Add(bdata.Scan0, y * stride), cols.Length)
            Next

            bmp.UnlockBits(bdata)

            ' The bitmap is wrapped through ImageCodec.yko, stored under the key and handed out
            ' shared.
            toret = FileServices.ImageCodec.yko(bmp)
            maskCache.Add(sb.ToString(), toret)
            Return toret
        End SyncLock
    End Function

    ''' <summary>
    ''' Fits the artwork into a sz square. With no artwork the fitted area gets a placeholder: full
    ''' no-cover art above ScaleTable(75), and the smaller disc drawing otherwise.
    ''' </summary>
    Public Shared Function DrawSquareArtwork(gr As Graphics, ei As FileServices.ImageCodec, sz As Integer, pt As Point, insz As Size) As Rectangle
        Dim toret As Rectangle = FitArtwork(gr, ei, New Size(sz, sz), pt, insz)
        If ei Is Nothing Then
            If sz > DisplayScale.ScaleTable(75) Then DrawNoCoverArt(gr, toret, False, 0, False) Else DrawDiscPlaceholder(gr, toret, BarImageRenderer.SkinColors.xtt)
        End If
        Return toret
    End Function

    ''' <summary>
    ''' Hands al.yme a callback instead of drawing now. The lambda captures sz, ei and ci, and
    ''' paints the no-cover art at the origin whenever it is invoked.
    ''' </summary>
    Public Shared Sub QueuePaint(al As FileServices.AlbumArtRenderer, sz As Size, ei As Boolean, ci As Integer)
        al.yme(New FileServices.PaintCallback(Sub(g As Graphics) DrawNoCoverArt(g, New Rectangle(0, 0, sz.Width, sz.Height), ei, ci, False)))
    End Sub

    ''' <summary>
    ''' Three sources, in order. ei draws the amrr image. Otherwise amro, when present, is drawn
    ''' over a fill of its own top-left pixel colour, which shows through any transparent parts.
    ''' Otherwise a skin-coloured box with a border and a caption is drawn. Pixel offset and
    ''' interpolation modes are saved here and restored near the end.
    ''' </summary>
    Public Shared Sub DrawNoCoverArt(gr As Graphics, rect As Rectangle, ei As Boolean, ci As Integer, ibc As Boolean)
        Dim pom As Drawing2D.PixelOffsetMode = gr.PixelOffsetMode, im As Drawing2D.InterpolationMode = gr.InterpolationMode
        gr.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half : gr.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
        If ei Then
            ' Each shared image is locked while drawing, because a GDI+ Image cannot be used by
            ' two threads at once.
            SyncLock IconResources.amrr
                gr.DrawImage(IconResources.amrr, rect)
            End SyncLock
        ElseIf IconResources.amro IsNot Nothing Then
            SyncLock IconResources.amro
                Using bB As New SolidBrush(IconResources.amro.GetPixel(0, 0))
                    gr.FillRectangle(bB, rect)
                End Using
                gr.DrawImage(IconResources.amro, rect)
            End SyncLock
        Else
            Dim sm As Drawing2D.SmoothingMode = gr.SmoothingMode
            gr.SmoothingMode = Drawing2D.SmoothingMode.None : gr.PixelOffsetMode = Drawing2D.PixelOffsetMode.None
            Using bB As New SolidBrush(BarImageRenderer.SkinColors.xtt.BackColor)
                gr.FillRectangle(bB, rect)
            End Using
            ' xxl gives a 1-pixel xvb frame. Otherwise the border width is ci when that is
            ' positive, none when ci is -1, and for ci 0 it is picked by width: 1 below
            ' ScaleTable(100), ScaleTable(2) below ScaleValue(220), else ScaleTable(4).
            If BarImageRenderer.DisplayConfig.xxl Then
                rect.Width -= 1 : rect.Height -= 1
                Using pn As New Pen(BarImageRenderer.SkinColors.xtr.xvb)
                    gr.DrawRectangle(pn, rect)
                End Using
            Else
                Dim sz As Integer = If(ci <> 0, If(ci = -1, 0, ci), If(rect.Width < DisplayScale.ScaleTable(100), 1, If(rect.Width < DisplayScale.ScaleValue(220), DisplayScale.ScaleTable(2), DisplayScale.ScaleTable(4))))
                ' A 1-pixel DrawRectangle covers Width + 1 pixels, hence the one-pixel trim. Wider
                ' pens straddle the path, so the rectangle is pulled in by half the width; sz 4
                ' insets it by 2 on each side.
                If sz = 1 Then rect.Width -= 1 : rect.Height -= 1 Else rect.Inflate(-sz \ 2, -sz \ 2)
                If sz > 0 Then
                    Using pn As New Pen(BarImageRenderer.SkinColors.xtt.BorderColor, sz)
                        gr.DrawRectangle(pn, rect)
                    End Using
                End If
            End If
            ' The caption is the localised no-cover text, unless ibc is set. Its font steps up
            ' with rect width through four sizes, and it is word-wrapped and centred.
            If Not ibc Then TextRenderer.DrawText(gr, Localiser.GetText("Main.msg.NoCovArt", "No Cover Art"), If(rect.Width < DisplayScale.ScaleTable(100), Fonts.TinyFont, If(rect.Width < DisplayScale.ScaleValue(140), Fonts.SmallBoldFont, If(rect.Width < DisplayScale.ScaleValue(180), Fonts.BoldFont, Fonts.BoldPlus075Font))), rect, BarImageRenderer.SkinColors.xtt.AccentColor, BarImageRenderer.SkinColors.xtt.BackColor, TextFormatFlags.WordBreak Or TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
            gr.SmoothingMode = sm
        End If
        gr.InterpolationMode = im : gr.PixelOffsetMode = pom
        ' When xxp is set, it is painted under its own lock over rect. rect may already have been
        ' reduced by the border step above.
        If BarImageRenderer.DisplayConfig.xxp IsNot Nothing Then
            SyncLock BarImageRenderer.DisplayConfig.xxp
                gr.FillRectangle(BarImageRenderer.DisplayConfig.xxp, rect)
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' A bundled SpareBitmapRn image is stretched over rect when it is loaded. Otherwise a disc is
    ''' drawn: a back-blended square, a large ellipse inset by ScaleTable(3), and a ScaleTable(8)
    ''' centre hole in the square's colour.
    ''' </summary>
    Public Shared Sub DrawDiscPlaceholder(gr As Graphics, rect As Rectangle, xb As ColorScheme)
        gr.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
        If IconResources.SpareBitmapRn IsNot Nothing Then
            gr.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            gr.DrawImage(IconResources.SpareBitmapRn, rect)
        Else
            gr.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            gr.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
            Using br As New SolidBrush(xb.BlendWithBack(0.15))
                gr.FillRectangle(br, rect)
            End Using
            ' Disc colour: xtr.xvi when set. Otherwise near-white (250) at alpha 170 on a dark
            ' back (brightness under 0.35), or fully opaque on lighter backs.
            Using br As New SolidBrush(If(Not BarImageRenderer.SkinColors.xtr.xvi.IsEmpty, BarImageRenderer.SkinColors.xtr.xvi, Color.FromArgb(If(xb.BackColor.GetBrightness() < 0.35, 170, 255), 250, 250, 250)))
                gr.FillEllipse(br, New Rectangle(rect.X + DisplayScale.ScaleTable(3), rect.Y + DisplayScale.ScaleTable(3), rect.Width - DisplayScale.ScaleTable(6), rect.Height - DisplayScale.ScaleTable(6)))
            End Using
            Using br As New SolidBrush(xb.BlendWithBack(0.15))
                gr.FillEllipse(br, New Rectangle(rect.X + (rect.Width \ 2) - DisplayScale.ScaleTable(4), rect.Y + (rect.Height \ 2) - DisplayScale.ScaleTable(4), DisplayScale.ScaleTable(8), DisplayScale.ScaleTable(8)))
                gr.SmoothingMode = Drawing2D.SmoothingMode.None : gr.CompositingQuality = Drawing2D.CompositingQuality.AssumeLinear
            End Using
        End If
        gr.PixelOffsetMode = Drawing2D.PixelOffsetMode.None
    End Sub

    ''' <summary>
    ''' Solid line when the colours match or colorEnd is Empty. Otherwise a gradient line.
    ''' </summary>
    Public Shared Sub DrawFadingLine(gr As Graphics, start As Point, colorStart As Color, [end] As Point, colorEnd As Color)
        If colorStart = colorEnd OrElse colorEnd.IsEmpty Then
            Using pn As New Pen(colorStart)
                gr.DrawLine(pn, start, [end])
            End Using
        Else
            ' The gradient's ends extend half a pixel before start and 1.5 pixels past the end.
            ' This keeps both end pixels inside the brush range, since a LinearGradientBrush tiles
            ' its colours beyond that range.
            Using lg As New Drawing2D.LinearGradientBrush(New PointF(start.X - 0.5F, start.Y), New PointF([end].X + 1.5F, [end].Y), colorStart, colorEnd)
                ' Blend: 0 at the start, 75% of the way to colorEnd at the midpoint, and fully
                ' colorEnd at the end, so most of the change happens in the first half of the
                ' line.
                Dim cb As New Drawing2D.Blend(3)
                cb.Positions(0) = 0 : cb.Factors(0) = 0
                cb.Positions(1) = 0.5F : cb.Factors(1) = 0.75F
                cb.Positions(2) = 1 : cb.Factors(2) = 1
                lg.Blend = cb
                Using pn As New Pen(lg)
                    gr.DrawLine(pn, start, [end])
                End Using
            End Using
        End If
    End Sub

#End Region

End Class
