' Wraps WinForms TextRenderer to measure and draw text, turning the program's alignment, padding
' and trimming options into TextFormatFlags through one shared helper. Strings that begin with
' ChrW(1) are split on that character into text runs and StyleTag control segments. The measuring
' pass and the drawing pass walk the same segments, and drawing switches colour, font, contrast
' and tab-stop column as it goes. Text with a non-zero fade width is drawn over a soft dark halo.
' The halo is built in a per-thread scratch bitmap whose alpha channel is spread outward in three
' passes. Shared caches of widths and vertical font offsets are locked on the dictionaries
' themselves.
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Security

Friend NotInheritable Class TextRenderHelper

    ''' <summary>
    ''' Raw GDI entry points, used only by the selection overload of DrawText to set a clip on the
    ''' device context itself.
    ''' </summary>
    <DllImport("gdi32.dll", EntryPoint:="SelectClipRgn")>
    <SuppressUnmanagedCodeSecurity>
    Private Shared Function SelectClipRgn(hdc As IntPtr, hrgn As IntPtr) As Integer
    End Function

    <DllImport("gdi32.dll", EntryPoint:="CreateRectRgn")>
    <SuppressUnmanagedCodeSecurity>
    Private Shared Function CreateRectRgn(x1 As Integer, y1 As Integer, x2 As Integer, y2 As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' ThreadStatic gives each thread its own scratch bitmap for shadows. It is reused between
    ''' calls and is replaced only by a larger one.
    ''' </summary>
    <ThreadStatic>
    Private Shared shadowBitmap As Bitmap

    ''' <summary>
    ''' Zero means not yet measured, so a measured difference of zero is computed again on every
    ''' call.
    ''' </summary>
    Private Shared cachedPadding As Integer = 0
    ''' <summary>
    ''' Vertical offsets for runs in a non-base font, keyed by both fonts' ToString and the vertical
    ''' alignment bits.
    ''' </summary>
    Private Shared ReadOnly fontOffsetCache As New Dictionary(Of String, Integer)(11, StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Entries are never removed, so every distinct text and font pair measured stays cached.
    ''' </summary>
    Private Shared ReadOnly widthCache As New Dictionary(Of String, Integer)(131, StringComparer.Ordinal)

    ''' <summary>
    ''' Measures "X" in Fonts.BaseFont with and without LeftAndRightPadding and subtracts the two
    ''' widths. Until Program.MainWindow exists it returns 0 and caches nothing.
    ''' </summary>
    Public Shared Function MeasureTextPadding() As Integer
        If cachedPadding = 0 AndAlso Program.MainWindow IsNot Nothing Then
            Using g As Graphics = Program.MainWindow.CreateGraphics()
                cachedPadding = System.Windows.Forms.TextRenderer.MeasureText(g, "X", Fonts.BaseFont, System.Drawing.Size.Empty, TextFormatFlags.LeftAndRightPadding).Width - System.Windows.Forms.TextRenderer.MeasureText(g, "X", Fonts.BaseFont, System.Drawing.Size.Empty, TextFormatFlags.Default).Width
            End Using
        End If
        Return cachedPadding
    End Function

    ''' <summary>
    ''' NoPrefix prints an ampersand literally instead of treating it as a mnemonic marker.
    ''' </summary>
    Public Shared Function MeasureText(text As String, font As System.Drawing.Font) As System.Drawing.Size
        Return System.Windows.Forms.TextRenderer.MeasureText(text, font, System.Drawing.Size.Empty, TextFormatFlags.NoPrefix)
    End Function

    Public Shared Function MeasureText(text As String, font As System.Drawing.Font, bounds As System.Drawing.Size) As System.Drawing.Size
        Return System.Windows.Forms.TextRenderer.MeasureText(text, font, bounds, TextFormatFlags.NoPrefix)
    End Function

    ''' <summary>
    ''' Like GetTextFormatFlags but with no alignment flags. TextFlags.Half, like any value other
    ''' than None and Full, adds nothing and so keeps TextRenderer's default padding.
    ''' </summary>
    Public Shared Function MeasureText(graphics As Graphics, text As String, font As System.Drawing.Font, bounds As System.Drawing.Size, padding As TextFlags, trimming As TextTrimming) As System.Drawing.Size
        Dim flags As TextFormatFlags
        Select Case trimming
            Case TextTrimming.Word
                flags = TextFormatFlags.NoPrefix Or TextFormatFlags.WordBreak
            Case TextTrimming.EllipsisWord
                flags = TextFormatFlags.NoPrefix Or TextFormatFlags.WordBreak Or TextFormatFlags.WordEllipsis
            Case Else
                flags = TextFormatFlags.NoPrefix
        End Select
        Select Case padding
            Case TextFlags.None
                flags = flags Or TextFormatFlags.NoPadding
            Case TextFlags.Full
                flags = flags Or TextFormatFlags.LeftAndRightPadding
        End Select
        Return System.Windows.Forms.TextRenderer.MeasureText(graphics, text, font, bounds, flags)
    End Function

    ''' <summary>
    ''' The key is a bold letter, then the font name, size and text; for example, bold Arial 9
    ''' measuring "Play" gives "BArial9Play". Italic and underline are not in the key. Lookup,
    ''' measurement and Add all run under the lock, so two threads cannot both add one key, which
    ''' Add would reject.
    ''' </summary>
    Public Shared Function MeasureWidthCached(text As String, font As System.Drawing.Font) As Integer
        Dim width As Integer
        Dim style As String = If((font.Style And FontStyle.Bold) = FontStyle.Bold, "B", "R")
        Dim width_key As String = style & font.Name & font.Size.ToString() & text
        SyncLock widthCache
            If Not widthCache.TryGetValue(width_key, width) Then
                width = System.Windows.Forms.TextRenderer.MeasureText(text, font, System.Drawing.Size.Empty, TextFormatFlags.NoPrefix).Width
                widthCache.Add(width_key, width)
            End If
        End SyncLock
        Return width
    End Function

    Public Shared Sub DrawText(graphics As Graphics, text As String, font As System.Drawing.Font, foreColor As Color, bounds As System.Drawing.Rectangle, hAlign As HorizontalAlignment, padding As TextFlags, trimming As TextTrimming)
        Dim align As ContentAlignment
        Select Case hAlign
            Case HorizontalAlignment.Left
                align = ContentAlignment.MiddleLeft
            Case HorizontalAlignment.Center
                align = ContentAlignment.MiddleCenter
            Case HorizontalAlignment.Right
                align = ContentAlignment.MiddleRight
        End Select
        System.Windows.Forms.TextRenderer.DrawText(graphics, text, font, bounds, foreColor, GetTextFormatFlags(align, padding, trimming))
    End Sub

    Public Shared Sub DrawText(graphics As Graphics, text As String, font As System.Drawing.Font, foreColor As Color, bounds As System.Drawing.Rectangle, align As ContentAlignment, padding As TextFlags, trimming As TextTrimming)
        System.Windows.Forms.TextRenderer.DrawText(graphics, text, font, bounds, foreColor, GetTextFormatFlags(align, padding, trimming))
    End Sub

    Public Shared Sub DrawText(graphics As Graphics, text As String, font As System.Drawing.Font, foreColor As Color, backColor As Color, bounds As System.Drawing.Rectangle, align As ContentAlignment, padding As TextFlags, trimming As TextTrimming)
        System.Windows.Forms.TextRenderer.DrawText(graphics, text, font, bounds, foreColor, backColor, GetTextFormatFlags(align, padding, trimming))
    End Sub

    Public Shared Sub DrawText(graphics As Graphics, text As String, font As System.Drawing.Font, foreColor As Color, backColor As Color, bounds As System.Drawing.Rectangle,
        selectionStart As Integer,
        selectionLength As Integer, align As ContentAlignment, padding As TextFlags, trimming As TextTrimming)
        Dim flags As TextFormatFlags = GetTextFormatFlags(align, padding, trimming)
        Dim textBounds As Rectangle = bounds
        ' The text shifts right by selectionStart pixels, but the clip rectangles below are still
        ' taken from the unshifted bounds.
        textBounds.X += selectionStart
        ' A visible selection is drawn in two clips: first the selectionLength-wide strip at the
        ' left of bounds, drawn in backColor, then the rest, drawn in foreColor by the last
        ' DrawText. For example, X 10, width 100 and a selection of 30 clip 10 to 40, then 39
        ' onward for 70 pixels, overlapping by one.
        If selectionLength > 0 AndAlso backColor <> foreColor AndAlso Not backColor.IsEmpty Then
            Dim clippingRect As Rectangle = bounds
            clippingRect.Width = selectionLength
            Dim newRegion As IntPtr = CreateRectRgn(clippingRect.X, clippingRect.Y, clippingRect.Right, clippingRect.Bottom)
            Dim hDC As IntPtr = graphics.GetHdc()
            SelectClipRgn(hDC, newRegion)
            graphics.ReleaseHdc(hDC)
            ' SelectClipRgn keeps its own copy of the region, so the handle can be deleted right
            ' after it is selected.
            FileServices.DeleteObject(newRegion)
            System.Windows.Forms.TextRenderer.DrawText(graphics, text, font, textBounds, backColor, flags)
            clippingRect.X = clippingRect.Right - 1
            clippingRect.Width = bounds.Width - clippingRect.Width
            newRegion = CreateRectRgn(clippingRect.X, clippingRect.Y, clippingRect.Right, clippingRect.Bottom)
            hDC = graphics.GetHdc()
            SelectClipRgn(hDC, newRegion)
            graphics.ReleaseHdc(hDC)
            FileServices.DeleteObject(newRegion)
        End If
        System.Windows.Forms.TextRenderer.DrawText(graphics, text, font, textBounds, foreColor, flags)
    End Sub

    ''' <summary>
    ''' Every value other than Right or Center yields MiddleLeft.
    ''' </summary>
    Public Shared Function ToContentAlignment(alignment As HorizontalAlignment) As ContentAlignment
        Select Case alignment
            Case HorizontalAlignment.Right
                Return ContentAlignment.MiddleRight
            Case HorizontalAlignment.Center
                Return ContentAlignment.MiddleCenter
            Case Else
                Return ContentAlignment.MiddleLeft
        End Select
    End Function

    ''' <summary>
    ''' Returns a share of the font height, rounded up: one sixth for Half, two sixths for Full,
    ''' otherwise 0. For a height of 18 that is 3 and 6.
    ''' </summary>
    Public Shared Function GetPaddingOffset(font As System.Drawing.Font, padding As TextFlags) As Integer
        Dim height As Integer = DisplayScale.GetFontHeight(font)
        Dim maxd As Integer
        Select Case padding
            Case TextFlags.Half
                maxd = CInt(Math.Ceiling(height / 6.0F))
            Case TextFlags.Full
                maxd = CInt(Math.Ceiling(height / 6.0F * 2.0F))
            Case Else
                maxd = 0
        End Select
        Return maxd
    End Function

    ''' <summary>
    ''' Uses larger shares, 1.5 and 2.5 sixths; for a height of 18, Half gives Ceiling(4.5) = 5 and
    ''' Full gives Ceiling(7.5) = 8.
    ''' </summary>
    Public Shared Function GetWidePaddingOffset(font As System.Drawing.Font, padding As TextFlags) As Integer
        Dim height As Integer = DisplayScale.GetFontHeight(font)
        Dim maxd As Integer
        Select Case padding
            Case TextFlags.Half
                maxd = CInt(Math.Ceiling(height / 6.0F * 1.5F))
            Case TextFlags.Full
                maxd = CInt(Math.Ceiling(height / 6.0F * 2.5F))
            Case Else
                maxd = 0
        End Select
        Return maxd
    End Function

    ''' <summary>
    ''' Only Word and EllipsisWord allow wrapping, and every other listed trimming is single-line.
    ''' Character and EllipsisCharacter produce identical flags, and NoPrefix is always added.
    ''' </summary>
    Private Shared Function GetTextFormatFlags(align As ContentAlignment, padding As TextFlags, trimming As TextTrimming) As TextFormatFlags
        Dim flags As TextFormatFlags
        Select Case trimming
            Case TextTrimming.None
                flags = TextFormatFlags.SingleLine
            Case TextTrimming.Character
                flags = TextFormatFlags.EndEllipsis Or TextFormatFlags.SingleLine
            Case TextTrimming.EllipsisPath
                flags = TextFormatFlags.PathEllipsis Or TextFormatFlags.SingleLine
            Case TextTrimming.EllipsisCharacter
                flags = TextFormatFlags.SingleLine Or TextFormatFlags.EndEllipsis
            Case TextTrimming.Word
                flags = TextFormatFlags.WordBreak
            Case TextTrimming.EllipsisWord
                flags = TextFormatFlags.WordBreak Or TextFormatFlags.WordEllipsis
        End Select
        Select Case align
            Case ContentAlignment.TopLeft
                ' TopLeft adds nothing because the Top and Left flags are both zero.
                flags = flags
            Case ContentAlignment.TopCenter
                flags = flags Or TextFormatFlags.HorizontalCenter
            Case ContentAlignment.TopRight
                flags = flags Or TextFormatFlags.[Right]
            Case ContentAlignment.MiddleLeft
                flags = flags Or TextFormatFlags.VerticalCenter
            Case ContentAlignment.MiddleCenter
                flags = flags Or TextFormatFlags.VerticalCenter Or TextFormatFlags.HorizontalCenter
            Case ContentAlignment.MiddleRight
                flags = flags Or TextFormatFlags.VerticalCenter Or TextFormatFlags.[Right]
            Case ContentAlignment.BottomLeft
                flags = flags Or TextFormatFlags.Bottom
            Case ContentAlignment.BottomCenter
                flags = flags Or TextFormatFlags.Bottom Or TextFormatFlags.HorizontalCenter
            Case ContentAlignment.BottomRight
                flags = flags Or TextFormatFlags.Bottom Or TextFormatFlags.[Right]
        End Select
        Select Case padding
            Case TextFlags.None
                flags = flags Or TextFormatFlags.NoPadding
            Case TextFlags.Full
                flags = flags Or TextFormatFlags.LeftAndRightPadding
        End Select
        Return TextFormatFlags.NoPrefix Or flags
    End Function

    Public Shared Function MeasureFormattedText(graphics As Graphics, text As String, font As System.Drawing.Font, maxSize As System.Drawing.Size, padding As TextFlags) As System.Drawing.Size
        ' The leading ChrW(1) yields an empty first segment, which the length test skips. Segments
        ' starting below a space are StyleTag codes; all the others are text.
        If text.StartsWith(ChrW(1)) Then
            ' control characters switch the font of the text that follows; each part is measured without padding
            Dim width As Integer = 0
            Dim baseFont As Font = font
            For Each ln As String In text.Split(ChrW(1))
                If ln.Length > 0 Then
                    If ln(0) < " "c Then
                        Dim tag As StyleTag = StyleTag.FromControlCode(ln)
                        Select Case tag.Kind
                            Case FormatTagKind.ChangeFont
                                font = tag.GetFont()
                            Case FormatTagKind.DefaultFont
                                font = baseFont
                        End Select
                    Else
                        width += System.Windows.Forms.TextRenderer.MeasureText(graphics, ln, font, System.Drawing.Size.Empty, TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding).Width
                    End If
                End If
            Next
            ' Padding is added once, taken from whatever font is in effect after the last tag. An
            ' italic final font forces Half even when the caller passed None, so at height 18 it
            ' adds 5. A string made only of tags keeps a width of 0.
            If width > 0 Then
                If (font.Style And FontStyle.Italic) <> 0 Then
                    padding = TextFlags.Half
                End If
                width += GetWidePaddingOffset(font, padding)
            End If
            ' The height is always the base font's, whatever fonts the tags select.
            Return New System.Drawing.Size(width, DisplayScale.GetFontHeight(baseFont))
        End If
        Return System.Windows.Forms.TextRenderer.MeasureText(graphics, text, font, maxSize, GetTextFormatFlags(ContentAlignment.MiddleLeft, padding, TextTrimming.None))
    End Function

    Public Shared Sub DrawFormattedText(graphics As Graphics, text As String, font As System.Drawing.Font, bounds As System.Drawing.Rectangle, foreColor As Color, backColor As Color, align As ContentAlignment, trimming As TextTrimming, padding As TextFlags, fadeWidth As Double, fadeStrength As Integer)
        ' A strength of 0 means full strength. The contrast setting then pulls the value toward
        ' 100 in proportion to the gap: 60 with a ContrastScale of 0.5 becomes 60 + CInt(0.5 * 40)
        ' = 80.
        If fadeStrength = 0 Then
            fadeStrength = 100
        End If
        fadeStrength += CInt(BarImageRenderer.DisplayConfig.ContrastScale * (100 - fadeStrength))
        ' Tab stops are anchored to originalBounds because bounds is moved and narrowed as runs
        ' are drawn.
        Dim originalBounds As Rectangle = bounds
        Dim flags As TextFormatFlags = GetTextFormatFlags(align, padding, trimming)
        If text IsNot Nothing Then
            If fadeWidth = 0 Then
                If text.StartsWith(ChrW(1)) Then
                    ' control characters switch the colour, font, contrast and tab stop of the text that follows
                    Dim defaultColor As Color = foreColor
                    Dim baseFont As Font = font
                    Dim defaultStrength As Integer = fadeStrength
                    Dim yOffset As Integer = 0
                    Dim mayOverflow As Boolean
                    ' Runs can only be drawn left to right, so centre and right alignment are
                    ' emulated. The formatted width is measured first, bounds moves to where a
                    ' left-aligned block of that width must start, and align becomes its left
                    ' counterpart. Take Full padding, height 18, X 0, width 200 and a measured
                    ' width of 120. X becomes -6; right alignment then adds 72 to reach 66, centre
                    ' adds 40 to reach 34, and the width becomes 128.
                    Select Case align
                        Case ContentAlignment.TopCenter, ContentAlignment.TopRight, ContentAlignment.MiddleCenter, ContentAlignment.MiddleRight, ContentAlignment.BottomCenter, ContentAlignment.BottomRight
                            mayOverflow = False
                            Dim textSize As System.Drawing.Size = MeasureFormattedText(graphics, text, font, System.Drawing.Size.Empty, TextFlags.None)
                            Dim iw As Integer = textSize.Width
                            If iw > 0 Then
                                bounds.X -= GetPaddingOffset(font, padding)
                            End If
                            ' Text wider than the box keeps its trimming and bounds, and is
                            ' flagged so drawing can stop once the last column is full.
                            If iw > bounds.Width Then
                                mayOverflow = True
                            Else
                                trimming = TextTrimming.None
                                Dim pad As Integer = GetWidePaddingOffset(font, padding)
                                Select Case align
                                    Case ContentAlignment.TopRight, ContentAlignment.MiddleRight, ContentAlignment.BottomRight
                                        bounds.X += bounds.Width - iw - pad
                                    Case Else
                                        bounds.X += (bounds.Width - iw) \ 2
                                End Select
                                iw += pad
                                bounds.Width = iw
                            End If
                            Select Case align
                                Case ContentAlignment.TopCenter, ContentAlignment.TopRight
                                    align = ContentAlignment.TopLeft
                                Case ContentAlignment.MiddleCenter, ContentAlignment.MiddleRight
                                    align = ContentAlignment.MiddleLeft
                                Case ContentAlignment.BottomCenter, ContentAlignment.BottomRight
                                    align = ContentAlignment.BottomLeft
                            End Select
                            flags = GetTextFormatFlags(align, padding, trimming)
                        Case Else
                            mayOverflow = True
                    End Select
                    ' Using the box width as it stands after any narrowing above, this first pass
                    ' only collects column widths from the tab stops, each capped at the box
                    ' width. For a width of 300 with stops at 100 and 250, the columns are 100,
                    ' 150 and the remaining 50. A stop that does not advance within the box adds
                    ' no column.
                    Dim lines As String() = text.Split(ChrW(1))
                    ' widths of the columns between the tab stops
                    Dim hasTabStops As Boolean = False
                    Dim columnWidths As New List(Of Integer)()
                    Dim column As Integer = 0
                    Dim tabX As Integer = 0
                    Dim prevTabX As Integer = 0
                    For i As Integer = 0 To lines.Length - 1
                        Dim ln As String = lines(i)
                        If ln.Length > 0 AndAlso ln(0) < " "c Then
                            Dim tag As StyleTag = StyleTag.FromControlCode(ln)
                            If tag.Kind = FormatTagKind.TabStop Then
                                prevTabX = tabX
                                tabX = tag.TabStop
                                If columnWidths.Count = 0 Then
                                    hasTabStops = True
                                    columnWidths.Add(If(tabX <= bounds.Width, tabX, bounds.Width))
                                Else
                                    Dim rclip As Integer = (If(tabX <= bounds.Width, tabX, bounds.Width)) - (If(prevTabX <= bounds.Width, prevTabX, bounds.Width))
                                    If rclip > 0 Then
                                        columnWidths.Add(rclip)
                                    End If
                                End If
                            End If
                        End If
                    Next
                    If Not hasTabStops Then
                        columnWidths.Add(bounds.Width)
                    Else
                        columnWidths.Add(bounds.Width - tabX)
                        ' At height 18 with Full padding, the first column becomes 100 + (8 - 5) =
                        ' 103.
                        bounds.Width = columnWidths(0) + GetWidePaddingOffset(font, padding) - GetWidePaddingOffset(font, TextFlags.Half)
                    End If
                    For i As Integer = 0 To lines.Length - 1
                        Dim ln As String = lines(i)
                        If ln.Length > 0 Then
                            If ln(0) < " "c Then
                                Dim tag As StyleTag = StyleTag.FromControlCode(ln)
                                Select Case tag.Kind
                                    Case FormatTagKind.ForeColor
                                        foreColor = tag.GetColor()
                                    Case FormatTagKind.DefaultColor
                                        foreColor = defaultColor
                                    Case FormatTagKind.ChangeFont
                                        font = tag.GetFont()
                                        ' A non-base font gets a vertical offset from
                                        ' DisplayScale.MeasureTextHeight so its runs line up with
                                        ' base-font runs. Only the Bottom and VerticalCenter bits
                                        ' are passed and used in the cache key.
                                        If font Is baseFont Then
                                            yOffset = 0
                                        Else
                                            Dim alignFlags As TextFormatFlags = flags And (TextFormatFlags.Bottom Or TextFormatFlags.VerticalCenter)
                                            Dim offsetKey As String = baseFont.ToString() & font.ToString() & CInt(alignFlags)
                                            SyncLock fontOffsetCache
                                                If Not fontOffsetCache.TryGetValue(offsetKey, yOffset) Then
                                                    yOffset = DisplayScale.MeasureTextHeight(baseFont, font, bounds.Height, alignFlags)
                                                    fontOffsetCache(offsetKey) = yOffset
                                                End If
                                            End SyncLock
                                        End If
                                    Case FormatTagKind.DefaultFont
                                        font = baseFont
                                        yOffset = 0
                                    Case FormatTagKind.Contrast
                                        fadeStrength = tag.Contrast
                                    Case FormatTagKind.DefaultContrast
                                        fadeStrength = defaultStrength
                                    Case FormatTagKind.TabStop
                                        ' A stop past the original right edge ends all drawing.
                                        ' The column starts left of the stop by the
                                        ' Full-minus-Half padding difference (3 pixels at height
                                        ' 18) and is widened by the same amount. Every column but
                                        ' the last, which Continue For skips, also gains the
                                        ' wide-padding difference.
                                        tabX = originalBounds.X + tag.TabStop
                                        If tabX > originalBounds.Right Then
                                            Return
                                        End If
                                        bounds.X = tabX
                                        Dim offset As Integer = GetPaddingOffset(font, padding) - GetPaddingOffset(font, TextFlags.Half)
                                        bounds.X -= offset
                                        column += 1
                                        bounds.Width = columnWidths(column) + offset
                                        If column >= columnWidths.Count - 1 Then
                                            Continue For
                                        End If
                                        bounds.Width += GetWidePaddingOffset(font, padding) - GetWidePaddingOffset(font, TextFlags.Half)
                                End Select
                            Else
                                ' The run is measured unpadded so bounds advances by exactly its
                                ' width. yOffset applies only to this DrawText. ColorScheme.Blend
                                ' mixes the colours with factor fadeStrength / 100, where 0 counts
                                ' as 1.0.
                                Dim partSize As System.Drawing.Size = System.Windows.Forms.TextRenderer.MeasureText(graphics, ln, font, System.Drawing.Size.Empty, TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding)
                                Dim lnw As Integer = partSize.Width
                                bounds.Y += yOffset
                                System.Windows.Forms.TextRenderer.DrawText(graphics, ln, font, bounds, ColorScheme.Blend(foreColor, backColor, If(fadeStrength = 0, 1.0, fadeStrength / 100.0)), flags)
                                bounds.Y -= yOffset
                                ' In the last column of text that may overflow, once a run is
                                ' wider than the remaining width less both padding offsets,
                                ' nothing after it is drawn.
                                If mayOverflow AndAlso column = columnWidths.Count - 1 AndAlso lnw > bounds.Width - (GetPaddingOffset(font, padding) + GetWidePaddingOffset(font, padding)) Then
                                    Return
                                End If
                                bounds.X += lnw
                                bounds.Width -= lnw
                            End If
                        End If
                    Next
                Else
                    System.Windows.Forms.TextRenderer.DrawText(graphics, text, font, bounds, ColorScheme.Blend(foreColor, backColor, fadeStrength / 100.0), flags)
                End If
            Else
                DrawTextWithShadow(graphics, text, font, bounds, foreColor, backColor, flags, fadeWidth, fadeStrength)
            End If
        End If
    End Sub

    Public Shared Sub DrawTextWithShadow(graphics As Graphics, text As String, font As System.Drawing.Font, bounds As System.Drawing.Rectangle, foreColor As Color, backColor As Color, flags As TextFormatFlags, fade As Double, fadeStrength As Integer)
        If String.IsNullOrEmpty(text) Then
            Return
        End If
        If fade > 0 Then
            ' A height of Integer.MaxValue is replaced by the measured text height before the
            ' bitmap is sized from bounds.
            If bounds.Height = Integer.MaxValue Then
                bounds.Height = System.Windows.Forms.TextRenderer.MeasureText(graphics, text, font, bounds.Size, flags).Height
            End If
            ' The bitmap area reaches 3 pixels past each side of bounds to make room for the halo.
            ' The text is drawn in black at (3, 3) so it sits inside that margin, and only this
            ' area is copied back.
            Dim bmpRect As Rectangle = Rectangle.Inflate(bounds, 3, 3)
            Dim bmp As Bitmap = shadowBitmap
            If bmp Is Nothing Then
                shadowBitmap = New Bitmap(bmpRect.Width, bmpRect.Height, PixelFormat.Format32bppArgb)
                bmp = shadowBitmap
            ElseIf bmp.Width < bmpRect.Width OrElse bmp.Height < bmpRect.Height Then
                ' Each dimension becomes the larger of the old and the needed size, and the old
                ' bitmap is disposed.
                bmp = New Bitmap(If(bmp.Width < bmpRect.Width, bmpRect.Width, bmp.Width), If(bmp.Height < bmpRect.Height, bmpRect.Height, bmp.Height), PixelFormat.Format32bppArgb)
                shadowBitmap.Dispose()
                shadowBitmap = bmp
            End If
            Using bmpGraphics As Graphics = System.Drawing.Graphics.FromImage(bmp)
                bmpGraphics.Clear(Color.Transparent)
                System.Windows.Forms.TextRenderer.DrawText(bmpGraphics, text, font, New Rectangle(New Point(3, 3), bounds.Size), Color.Black, flags)
            End Using
            SpreadShadow(bmp, bmpRect.Size, fade, fadeStrength)
            graphics.DrawImage(bmp, bmpRect.X, bmpRect.Y, New Rectangle(0, 0, bmpRect.Width, bmpRect.Height), GraphicsUnit.Pixel)
        End If
        ' The real text is drawn last, on top of the halo.
        System.Windows.Forms.TextRenderer.DrawText(graphics, text, font, bounds, ColorScheme.Blend(foreColor, backColor, If(fadeStrength = 0, 1.0, fadeStrength / 100.0)), flags)
    End Sub

    ''' <summary>
    ''' Spreads alpha only, in three passes. Pass 0 turns each fully opaque pixel into highMark and
    ''' raises it and its eight neighbours to at least highMark. Each later pass uses pixels equal
    ''' to the previous level as sources and spreads a lower level one pixel further. With fade 1
    ''' and strength 100 the levels are 101, 67 and 27.
    ''' </summary>
    Private Shared Sub SpreadShadow(bmp As Bitmap, size As System.Drawing.Size, fade As Double, fadeStrength As Integer)
        Dim bmpData As BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb)
        Try
            Dim lowMark As Integer = 255
            ' Weaker strengths raise the level; strength 60 multiplies it by 1.2. A result above
            ' 255 makes CByte throw, which the empty Catch absorbs, leaving the bitmap as drawn.
            Dim highMark As Byte = CByte(100.6 * fade * (1.0 + (100 - fadeStrength) * 0.005))
            ' This is the used width in bytes, not the bitmap's own stride, so only bmpRect
            ' columns are copied; bmpData.Stride locates each row.
            Dim stride As Integer = size.Width * 4
            ' Three buffers hold a rolling window of rows, so a pixel can raise its neighbours
            ' above and below before they are written back.
            Dim rbuff As Byte()() = New Byte()() {New Byte(stride - 1) {}, New Byte(stride - 1) {}, New Byte(stride - 1) {}}
            For pass As Integer = 0 To 2
                Array.Clear(rbuff(1), 0, stride)
                Array.Clear(rbuff(2), 0, stride)
                ' Each pass starts one row earlier and stops one row later than the last: rows 3
                ' to Height-3, then 2 to Height-2, then 1 to Height-1.
                Dim r As Integer = 3 - pass
                While r < size.Height - 2 + pass
                    ' After rotation, rbuff(2) receives row r and rbuff(1) holds row r-1, the row
                    ' being processed. The buffers cleared for this pass stand in for rows not yet
                    ' loaded.
                    Dim t As Byte() = rbuff(0)
                    rbuff(0) = rbuff(1)
                    rbuff(1) = rbuff(2)
                    rbuff(2) = t
                    Marshal.Copy(IntPtr.Add(bmpData.Scan0, r * bmpData.Stride), rbuff(2), 0, stride)
                    ' Columns run from the second pixel to the second-last, so the neighbour loop
                    ' from c - 4 to c + 4 stays in the buffer. The alpha byte is at offset 3 of
                    ' each Format32bppArgb pixel.
                    Dim c As Integer = 4
                    Dim lastColumn As Integer = stride - 5
                    While c <= lastColumn
                        If rbuff(1)(c + 3) = lowMark Then
                            If pass = 0 Then
                                rbuff(1)(c + 3) = highMark
                            End If
                            For x As Integer = c - 4 To c + 4 Step 4
                                Dim tmp As Integer = 0
                                Do
                                    If rbuff(tmp)(x + 3) < highMark Then
                                        rbuff(tmp)(x + 3) = highMark
                                    End If
                                    tmp += 1
                                Loop While tmp <= 2
                            Next
                        End If
                        c += 4
                    End While
                    ' Row r-2 can no longer be changed by later rows, so it is written back. The
                    ' two rows still buffered are flushed after the loop.
                    If r > 1 Then
                        Marshal.Copy(rbuff(0), 0, IntPtr.Add(bmpData.Scan0, (r - 2) * bmpData.Stride), stride)
                    End If
                    r += 1
                End While
                Marshal.Copy(rbuff(1), 0, IntPtr.Add(bmpData.Scan0, (r - 2) * bmpData.Stride), stride)
                Marshal.Copy(rbuff(2), 0, IntPtr.Add(bmpData.Scan0, (r - 1) * bmpData.Stride), stride)
                ' The level just spread becomes the source level for the next pass. The new level
                ' is 66% of it after pass 0 and 40% after pass 1.
                lowMark = highMark
                highMark = CByte(highMark * (If(pass = 0, 0.66, 0.4)))
            Next
        Catch ex As Exception
        Finally
            ' Finally unlocks the bits even after an exception is caught.
            bmp.UnlockBits(bmpData)
        End Try
    End Sub
End Class
