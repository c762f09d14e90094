' Computes DPI and font scaling factors, offers helpers that scale points, sizes and rectangles by
' them, and measures and draws GDI text, optionally with a shadow. The shared constructor of
' Display reads the screen DPI and fills a table of scaled pixel values. InitialiseMetrics later
' derives the font scales and heights from measured sample text; until it runs, the font-scale
' helpers multiply by 1 and the heights are placeholders. Vertical font metrics come from
' rendering glyphs into a small bitmap and scanning its rows for drawn pixels. TextRendering turns
' alignment, padding and trim enums into TextFormatFlags for its drawing overloads, caches
' measured widths, and builds shadows by growing the glyph mask outward in a per-thread bitmap
' before drawing the text over it.
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Security

Friend Class Display
    Public Shared IsDesignMode As Boolean = True
    Public Shared GuiThreadId As Integer
    Public Shared ReadOnly Property IsHighDpi As Boolean
        Get
            ' At 120 DPI the scale is 1.25, so this is True; at 96 DPI the scale is 1.0, so it is
            ' False.
            Return Display.DpiScale >= 1.2
        End Get
    End Property
    ''' <summary>
    ''' Stays at 1 until InitialiseMetrics runs, so font-scaled helpers called earlier return their
    ''' input unchanged.
    ''' </summary>
    Public Shared HorizontalFontScale As Double = 1
    ''' <summary>
    ''' The GetFontScaled* helpers read this value, not HorizontalFontScale; InitialiseMetrics sets
    ''' the two equal.
    ''' </summary>
    Public Shared HorizontalEffectiveFontScale As Double = 1
    Public Shared VerticalFontScale As Single = 1
    Public Shared DefaultFontHeight As Integer
    ''' <summary>
    ''' ReadOnly, but the shared constructor may still replace it; it stays 1 when the constructor
    ''' skips the DPI query.
    ''' </summary>
    Public Shared ReadOnly DpiScale As Single = 1
    Public Shared ReadOnly Dpi As Single = 96
    Public Shared ReadOnly IconSize As Integer = 16
    ''' <summary>
    ''' Filled only by a "Z"+"h" measurement of Fonts.Default, and then returned by
    ''' GetFontTopAndBase without redrawing.
    ''' </summary>
    Private Shared cachedDefaultValues As Integer()
    Public Shared BigFontHeight, SmallFontHeight, Small2FontHeight As Integer
    ''' <summary>
    ''' The array has 129 entries (0 to 128). The constructor fills 1 to 128, so index 0 stays 0.
    ''' </summary>
    Public Shared ReadOnly DpiScaledPx(128) As Integer
    ''' <summary>
    ''' Must run after Fonts is set up, because it measures Fonts.Default, Small, Small2 and Big. It
    ''' replaces the placeholder heights set by the shared constructor. BigFontHeight stays 0 until
    ''' this runs, because the constructor does not set it.
    ''' </summary>
    Public Shared Sub InitialiseMetrics()
        Dim size As Size = TextRenderer.MeasureText(Localisation.GetTranslation("Main.msg.abefopv", "aaaaaaaa bcccdddd eeeeeeeeeeee ffgghhhhhhiiiiiiijkllll:mmnnnnnnn oooooooo ppqrrrrrrsssssstttttttttuuu vwwxyyz"), Fonts.Default)
        Display.DefaultFontHeight = size.Height
        ' Only the growth above 1 is damped. Height 16 gives 16/13 = 1.2308, then 1 + 0.2308 × 0.5
        ' × (1 + (DpiScale − 1) × 0.25), which is 1.1154 at DpiScale 1. A height at or below 13
        ' keeps the raw ratio.
        Display.VerticalFontScale = CSng(Display.DefaultFontHeight / 13)
        If Display.VerticalFontScale > 1 Then
            Display.VerticalFontScale = CSng(1 + (Display.VerticalFontScale - 1) * 0.5 * (1 + (Display.DpiScale - 1) * 0.25))
        End If
        ' Width 600 gives 600/539 = 1.1132, and damping by 0.8 gives 1.0905. Widths at or below
        ' 539 keep the plain ratio.
        Display.HorizontalFontScale = size.Width / 539
        If Display.HorizontalFontScale > 1 Then
            Display.HorizontalFontScale = 1 + (Display.HorizontalFontScale - 1) * 0.8
        End If
        Display.HorizontalEffectiveFontScale = Display.HorizontalFontScale
        ' These heights come from measuring a single space, so they reflect line height, not glyph
        ' extent.
        Display.SmallFontHeight = TextRenderer.MeasureText(" ", Fonts.Small).Height
        Display.Small2FontHeight = TextRenderer.MeasureText(" ", Fonts.Small2).Height
        Display.BigFontHeight = TextRenderer.MeasureText(" ", Fonts.Big).Height
        ' Seeds the cache used by GetFontHeight, with keys built the same way, so these fonts are
        ' never measured there. The Bold entry reuses the default height rather than measuring
        ' Fonts.Bold.
        Display.fontHeightLookup(Fonts.Default.Name & Fonts.Default.Size.ToString & Fonts.Default.Style.ToString) = Display.DefaultFontHeight
        Display.fontHeightLookup(Fonts.Bold.Name & Fonts.Bold.Size.ToString & Fonts.Bold.Style.ToString) = Display.DefaultFontHeight
        Display.fontHeightLookup(Fonts.Big.Name & Fonts.Big.Size.ToString & Fonts.Big.Style.ToString) = Display.BigFontHeight
        Display.fontHeightLookup(Fonts.Small2.Name & Fonts.Small2.Size.ToString & Fonts.Small2.Style.ToString) = Display.Small2FontHeight
    End Sub
    ''' <summary>
    ''' The DPI is queried only when the vertical scroll bar is wider than 17 px. Otherwise Dpi
    ''' stays 96, DpiScale 1 and IconSize 16. At 144 DPI the scale is 1.5 and IconSize becomes 24.
    ''' </summary>
    Shared Sub New()
        If SystemInformation.VerticalScrollBarWidth > 17 Then
            Display.Dpi = Win32.GetDpi()
            Display.DpiScale = Display.Dpi / 96
            Display.IconSize = CInt(16 * Display.DpiScale)
        End If
        For i As Integer = 1 To 128
            ' CInt rounds halves to even, so at scale 1.5 entry 15 is 22 (22.5) and entry 13 is 20
            ' (19.5).
            Display.DpiScaledPx(i) = CInt(i * Display.DpiScale)
        Next

        'Pick some "typical" values for these metrics, assuming "normal" DPI scaling where that is applicable
        Display.DefaultFontHeight = Display.DpiScaledPx(15)
        Display.SmallFontHeight = Display.DpiScaledPx(13)
        Display.Small2FontHeight = Display.DpiScaledPx(14)
    End Sub

    ''' <summary>
    ''' Each GetDpiScaled* helper multiplies every coordinate by DpiScale, X/Y as well as sizes.
    ''' Math.Round with no mode rounds halves to even, so 15 at scale 1.5 gives 22.
    ''' </summary>
    Public Shared Function GetDpiScaledPoint(ByVal x As Integer, ByVal y As Integer) As Point
        Return New Point(CInt(Math.Round(x * Display.DpiScale)), CInt(Math.Round(y * Display.DpiScale)))
    End Function
    Public Shared Function GetDpiScaledWidth(ByVal width As Integer) As Integer
        Return CInt(Math.Round(width * Display.DpiScale))
    End Function
    Public Shared Function GetDpiScaledWidth(ByVal width As Double) As Integer
        Return CInt(Math.Round(width * Display.DpiScale))
    End Function
    Public Shared Function GetDpiScaledHeight(ByVal height As Integer) As Integer
        Return CInt(Math.Round(height * Display.DpiScale))
    End Function
    Public Shared Function GetDpiScaledSize(ByVal width As Integer, ByVal height As Integer) As Size
        Return New Size(CInt(Math.Round(width * Display.DpiScale)), CInt(Math.Round(height * Display.DpiScale)))
    End Function
    Public Shared Function GetDpiScaledSize(ByVal size As Size) As Size
        Return New Size(CInt(Math.Round(size.Width * Display.DpiScale)), CInt(Math.Round(size.Height * Display.DpiScale)))
    End Function
    Public Shared Function GetDpiScaledRectangle(ByVal rect As Rectangle) As Rectangle
        Return New Rectangle(CInt(Math.Round(rect.Left * Display.DpiScale)), CInt(Math.Round(rect.Top * Display.DpiScale)), CInt(Math.Round(rect.Width * Display.DpiScale)), CInt(Math.Round(rect.Height * Display.DpiScale)))
    End Function

    ''' <summary>
    ''' Each GetFontScaled* helper uses the horizontal factor for X and width and the vertical
    ''' factor for Y and height. The two axes can therefore scale differently.
    ''' </summary>
    Public Shared Function GetFontScaledWidth(ByVal width As Integer) As Integer
        Return CInt(Math.Round(width * Display.HorizontalEffectiveFontScale))
    End Function
    Public Shared Function GetFontScaledHeight(ByVal height As Integer) As Integer
        Return CInt(Math.Round(height * Display.VerticalFontScale))
    End Function
    Public Shared Function GetFontScaledLocation(ByVal pt As Point) As Point
        Return New Point(CInt(Math.Round(pt.X * Display.HorizontalEffectiveFontScale)), CInt(Math.Round(pt.Y * Display.VerticalFontScale)))
    End Function
    ''' <summary>
    ''' This Size overload of GetFontScaledLocation computes exactly what GetFontScaledSize does.
    ''' </summary>
    Public Shared Function GetFontScaledLocation(ByVal size As Size) As Size
        Return New Size(CInt(Math.Round(size.Width * Display.HorizontalEffectiveFontScale)), CInt(Math.Round(size.Height * Display.VerticalFontScale)))
    End Function
    Public Shared Function GetFontScaledSize(ByVal size As Size) As Size
        Return New Size(CInt(Math.Round(size.Width * Display.HorizontalEffectiveFontScale)), CInt(Math.Round(size.Height * Display.VerticalFontScale)))
    End Function
    Public Shared Function GetFontScaledRectangle(ByVal rect As Rectangle) As Rectangle
        Return New Rectangle(CInt(Math.Round(rect.X * Display.HorizontalEffectiveFontScale)), CInt(Math.Round(rect.Y * Display.VerticalFontScale)), CInt(Math.Round(rect.Width * Display.HorizontalEffectiveFontScale)), CInt(Math.Round(rect.Height * Display.VerticalFontScale)))
    End Function
    ''' <summary>
    ''' X, Y and Width are scaled, but the height passed in is used as given, unscaled.
    ''' </summary>
    Public Shared Function GetFontScaledRectangle(ByVal rect As Rectangle, ByVal fixedHeight As Integer) As Rectangle
        Return New Rectangle(CInt(Math.Round(rect.X * Display.HorizontalEffectiveFontScale)), CInt(Math.Round(rect.Y * Display.VerticalFontScale)), CInt(Math.Round(rect.Width * Display.HorizontalEffectiveFontScale)), fixedHeight)
    End Function

    '***FONT MEASUREMENT***
    Private Shared ReadOnly fontHeightLookup As New System.Collections.Generic.Dictionary(Of String, Integer)
    ''' <summary>
    ''' Heights are cached by name, size and style text. Two Font objects with the same three values
    ''' share one measurement. Entries are never removed.
    ''' </summary>
    Public Shared Function GetFontHeight(ByVal font As Font) As Integer
        Dim key As String = font.Name & font.Size.ToString & font.Style.ToString
        Dim fontHeight As Integer
        If Not Display.fontHeightLookup.TryGetValue(key, fontHeight) Then
            ' Calls TextRendering.MeasureText, which adds NoPrefix, on a single space.
            fontHeight = TextRendering.MeasureText(" ", font).Height
            Display.fontHeightLookup(key) = fontHeight
        End If
        Return fontHeight
    End Function
    Public Shared Function GetFontTopAndBase(ByVal font As Font) As Integer()
        ' The shortcut works only for the exact Fonts.Default instance, checked by reference, and
        ' only once a "Z"+"h" measurement has filled the cache.
        If font Is Fonts.Default AndAlso Display.cachedDefaultValues IsNot Nothing Then Return Display.cachedDefaultValues
        ' The capital Z sets the top row and the h sets the bottom row. The result is {first
        ' filled row, last filled row, font height}.
        Return Display.GetFontTopAndBase(font, "Z"c, "h"c)
    End Function
    Public Shared Function GetFontMidAndBase(ByVal font As Font) As Integer()
        ' Drawing only "e" makes the top row the lowercase mid height. This result is never
        ' cached.
        Return Display.GetFontTopAndBase(font, "e"c)
    End Function
    ''' <summary>
    ''' Draws every given letter on top of the others in white on a transparent bitmap, then scans
    ''' rows from the top and from the bottom for the first row with a drawn pixel.
    ''' </summary>
    Private Shared Function GetFontTopAndBase(ByVal font As Font, ByVal ParamArray letters As Char()) As Integer()
        Dim fontHeight As Integer = Display.GetFontHeight(font)
        ' The bitmap is half the font height wide. Drawing at x = −1 pulls the glyph one pixel
        ' left so it fits.
        Using baseLineTest As New Bitmap(fontHeight \ 2, fontHeight, PixelFormat.Format32bppArgb)
            Using g As Graphics = Graphics.FromImage(baseLineTest)
                For Each letter As String In letters
                    TextRenderer.DrawText(g, letter, font, New Point(-1, 0), Color.White, TextFormatFlags.NoPadding)
                Next
            End Using
            Dim bmpData As BitmapData = baseLineTest.LockBits(New Rectangle(0, 0, baseLineTest.Width, baseLineTest.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
            ' Holds exactly one bitmap row, copied out of the locked bits for each row tested.
            Dim byteBuffer(bmpData.Stride - 1) As Byte
            Dim firstFilledRow, lastFilledRow As Integer
            firstFilledRow = 0
            Do
                Marshal.Copy(IntPtr.Add(bmpData.Scan0, firstFilledRow * bmpData.Stride), byteBuffer, 0, byteBuffer.Length)
                For j As Integer = 0 To byteBuffer.Length - 4 Step 4
                    ' Only the first byte of each 4-byte pixel is tested. In Format32bppArgb
                    ' memory order this is blue, which white text makes non-zero.
                    If byteBuffer(j) <> 0 Then Exit Do
                Next
                firstFilledRow = firstFilledRow + 1
            Loop While firstFilledRow <> fontHeight
            lastFilledRow = fontHeight - 1
            Do
                Marshal.Copy(IntPtr.Add(bmpData.Scan0, lastFilledRow * bmpData.Stride), byteBuffer, 0, byteBuffer.Length)
                For j As Integer = 0 To byteBuffer.Length - 4 Step 4
                    If byteBuffer(j) <> 0 Then Exit Do
                Next
                lastFilledRow = lastFilledRow - 1
            Loop While lastFilledRow >= 0
            baseLineTest.UnlockBits(bmpData)
            ' For example {3, 12, 16}: ink from row 3 to row 12 in a 16-pixel line.
            Dim retVal As Integer() = New Integer() {firstFilledRow, lastFilledRow, fontHeight}
            ' Only the top-and-base result for Fonts.Default, drawn with "Z" and "h", becomes
            ' the cached value.
            If font Is Fonts.Default AndAlso letters.Length = 2 AndAlso letters(0) = "Z"c AndAlso letters(1) = "h"c Then Display.cachedDefaultValues = retVal
            Return retVal
        End Using
    End Function

    ''' <summary>
    ''' Draws "Z" in each font at the same origin and returns how many rows lower the first font's
    ''' bottom ink row is than the second's. The result is negative when font2 sits lower.
    ''' </summary>
    Public Shared Function GetFontBaseDelta(ByVal font1 As Font, ByVal font2 As Font) As Integer
        Dim fontHeight1 As Integer = TextRenderer.MeasureText(" ", font1).Height
        Dim fontHeight2 As Integer = TextRenderer.MeasureText(" ", font2).Height
        Dim fontHeight As Integer = If(fontHeight1 > fontHeight2, fontHeight1, fontHeight2)
        ' Sized to the taller font, so either glyph fits in the same bitmap.
        Using baseLineTest As New Bitmap(fontHeight \ 2, fontHeight, PixelFormat.Format32bppArgb)
            Using g As Graphics = Graphics.FromImage(baseLineTest)
                TextRenderer.DrawText(g, "Z", font1, New Point(-1, 0), Color.White, TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding)
                Dim bmpData As BitmapData = baseLineTest.LockBits(New Rectangle(0, 0, baseLineTest.Width, baseLineTest.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
                Dim byteBuffer(bmpData.Stride - 1) As Byte
                ' Each scan starts at that font's own height − 1, not at the shared bitmap height.
                Dim lastFilledRow1 As Integer = fontHeight1 - 1
                Dim lastFilledRow2 As Integer
                Do
                    Marshal.Copy(IntPtr.Add(bmpData.Scan0, lastFilledRow1 * bmpData.Stride), byteBuffer, 0, byteBuffer.Length)
                    For j As Integer = 0 To byteBuffer.Length - 4 Step 4
                        If byteBuffer(j) <> 0 Then Exit Do
                    Next
                    lastFilledRow1 = lastFilledRow1 - 1
                Loop While lastFilledRow1 >= 0
                baseLineTest.UnlockBits(bmpData)

                ' The first glyph is wiped before font2 is drawn, so the second scan sees only
                ' font2's ink.
                g.Clear(Color.Transparent)
                TextRenderer.DrawText(g, "Z", font2, New Point(-1, 0), Color.White, TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding)
                bmpData = baseLineTest.LockBits(New Rectangle(0, 0, baseLineTest.Width, baseLineTest.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
                lastFilledRow2 = fontHeight2 - 1
                Do
                    Marshal.Copy(IntPtr.Add(bmpData.Scan0, lastFilledRow2 * bmpData.Stride), byteBuffer, 0, byteBuffer.Length)
                    For j As Integer = 0 To byteBuffer.Length - 4 Step 4
                        If byteBuffer(j) <> 0 Then Exit Do
                    Next
                    lastFilledRow2 = lastFilledRow2 - 1
                Loop While lastFilledRow2 >= 0
                baseLineTest.UnlockBits(bmpData)

                ' Bottom rows 11 and 9 give 2.
                Return lastFilledRow1 - lastFilledRow2
            End Using
        End Using
    End Function
End Class
''' <summary>
''' Stateless text helpers apart from the lazily measured padding, the width cache and the
''' per-thread shadow buffer.
''' </summary>
Friend Class TextRendering
#Region "Native"
    ''' <summary>
    ''' gdi32 imports used to clip drawing to part of the bounds in the two-colour DrawText.
    ''' </summary>
    <DllImport("gdi32.dll", EntryPoint:="SelectClipRgn")>
    <SuppressUnmanagedCodeSecurity()>
    Private Shared Function SelectClipRgn(ByVal hdc As IntPtr, ByVal hrgn As IntPtr) As Integer
    End Function
    <DllImport("gdi32.dll", EntryPoint:="CreateRectRgn")>
    <SuppressUnmanagedCodeSecurity()>
    Private Shared Function CreateRectRgn(ByVal nLeftRect As Integer, ByVal nTopRect As Integer, ByVal nRightRect As Integer, ByVal nBottomRect As Integer) As IntPtr
    End Function
#End Region

#Region "Padding"
    ''' <summary>
    ''' The value 0 also serves as "not yet measured". Until the main window exists, TextPadding
    ''' returns 0 and measures again on the next call.
    ''' </summary>
    Private Shared paddingValue As Integer = 0
    Public Shared ReadOnly Property TextPadding As Integer
        Get
            If TextRendering.paddingValue = 0 AndAlso MusicBeeApplication.MainWindow IsNot Nothing Then
                Using g As Graphics = MusicBeeApplication.MainWindow.CreateGraphics()
                    ' The padding is the extra width LeftAndRightPadding adds to a measured "X".
                    ' Widths of 14 and 8 would give 6.
                    TextRendering.paddingValue = TextRenderer.MeasureText(g, "X", Fonts.Default, Size.Empty, TextFormatFlags.LeftAndRightPadding).Width - TextRenderer.MeasureText(g, "X", Fonts.Default, Size.Empty, TextFormatFlags.Default).Width
                End Using
            End If
            Return TextRendering.paddingValue
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Ordinal comparison keeps keys that differ only in case or culture-equivalent characters
    ''' apart.
    ''' </summary>
    Private Shared ReadOnly cachedTextWidth As New Dictionary(Of String, Integer)(StringComparer.Ordinal)

    ''' <summary>
    ''' NoPrefix makes "&amp;" print literally instead of marking a mnemonic.
    ''' </summary>
    Public Shared Function MeasureText(ByVal text As String, ByVal font As Font) As Size
        Return TextRenderer.MeasureText(text, font, Size.Empty, TextFormatFlags.NoPrefix)
    End Function
    Public Shared Function MeasureText(ByVal text As String, ByVal font As Font, ByVal proposedSize As Size) As Size
        Return TextRenderer.MeasureText(text, font, proposedSize, TextFormatFlags.NoPrefix)
    End Function

    ''' <summary>
    ''' Only WordBreak among the trim styles changes the flags here. Ellipsis styles measure as if
    ''' unwrapped, without SingleLine. Padding picks NoPadding, the default padding, or
    ''' LeftAndRightPadding.
    ''' </summary>
    Public Shared Function MeasureText(ByVal g As Graphics, ByVal text As String, ByVal font As Font, ByVal proposedSize As Size, ByVal padding As TextPaddingStyle, ByVal trimStyle As TextTrimStyle) As Size
        Select Case padding
            Case TextPaddingStyle.None
                Return TextRenderer.MeasureText(g, text, font, proposedSize, (If(trimStyle = TextTrimStyle.WordBreak, TextFormatFlags.NoPrefix Or TextFormatFlags.WordBreak, TextFormatFlags.NoPrefix) Or TextFormatFlags.NoPadding))
            Case TextPaddingStyle.Standard
                Return TextRenderer.MeasureText(g, text, font, proposedSize, (If(trimStyle = TextTrimStyle.WordBreak, TextFormatFlags.NoPrefix Or TextFormatFlags.WordBreak, TextFormatFlags.NoPrefix)))
            Case TextPaddingStyle.LeftAndRight
                Return TextRenderer.MeasureText(g, text, font, proposedSize, (If(trimStyle = TextTrimStyle.WordBreak, TextFormatFlags.NoPrefix Or TextFormatFlags.WordBreak, TextFormatFlags.NoPrefix) Or TextFormatFlags.LeftAndRightPadding))
        End Select
        ' Reached only for a padding value that none of the three cases match.
        Return Size.Empty
    End Function

    Public Shared Function MeasureTextWidthCached(ByVal text As String, ByVal font As Font) As Integer
        ' The key joins a style marker, the font name, the size and the text. The marker is "B"
        ' only when the style equals Bold exactly, and "R" otherwise.
        Dim key As String = If(font.Style = FontStyle.Bold, "B", "R") & font.Name & font.Size.ToString & text
        Dim width As Integer
        ' The lock covers the lookup, the measurement and the insertion, so Add cannot meet a
        ' duplicate key from another thread. Concurrent callers wait while one of them measures.
        SyncLock TextRendering.cachedTextWidth
            If Not TextRendering.cachedTextWidth.TryGetValue(key, width) Then
                width = TextRenderer.MeasureText(text, font, Size.Empty, TextFormatFlags.NoPrefix).Width
                TextRendering.cachedTextWidth.Add(key, width)
            End If
        End SyncLock
        Return width
    End Function

    ''' <summary>
    ''' Maps Left, Center and Right onto the Middle row of ContentAlignment, so text is always
    ''' vertically centred in the bounds.
    ''' </summary>
    Public Shared Sub DrawText(ByVal g As Graphics, ByVal text As String, ByVal font As Font, ByVal fg As Color, ByVal bounds As Rectangle, ByVal alignment As HorizontalAlignment, ByVal padding As TextPaddingStyle, ByVal trimStyle As TextTrimStyle)
        Dim align As ContentAlignment
        Select Case alignment
            Case HorizontalAlignment.Left
                align = ContentAlignment.MiddleLeft
                Exit Select
            Case HorizontalAlignment.Center
                align = ContentAlignment.MiddleCenter
                Exit Select
            Case HorizontalAlignment.Right
                align = ContentAlignment.MiddleRight
                Exit Select
        End Select

        TextRenderer.DrawText(g, text, font, bounds, fg, TextRendering.GetTextFormatFlags(align, padding, trimStyle))
    End Sub
    Public Shared Sub DrawText(ByVal g As Graphics, ByVal text As String, ByVal font As Font, ByVal fg As Color, ByVal bounds As Rectangle, ByVal alignment As ContentAlignment, ByVal padding As TextPaddingStyle, ByVal trimStyle As TextTrimStyle)
        TextRenderer.DrawText(g, text, font, bounds, fg, TextRendering.GetTextFormatFlags(alignment, padding, trimStyle))
    End Sub
    ''' <summary>
    ''' Passing bg lets TextRenderer fill the background behind the text.
    ''' </summary>
    Public Shared Sub DrawText(ByVal g As Graphics, ByVal text As String, ByVal font As Font, ByVal fg As Color, ByVal bg As Color, ByVal bounds As Rectangle, ByVal alignment As ContentAlignment, ByVal padding As TextPaddingStyle, ByVal trimStyle As TextTrimStyle)
        TextRenderer.DrawText(g, text, font, bounds, fg, bg, TextRendering.GetTextFormatFlags(alignment, padding, trimStyle))
    End Sub
    ''' <summary>
    ''' Draws text in fg2 over the leftmost fg2Offset pixels of bounds and in fg1 over the rest, by
    ''' clipping the device context before each pass. textOffset moves only the text, not the split
    ''' point.
    ''' </summary>
    Public Shared Sub DrawText(ByVal g As Graphics, ByVal text As String, ByVal font As Font, ByVal fg1 As Color, ByVal fg2 As Color, ByVal bounds As Rectangle, ByVal textOffset As Integer, ByVal fg2Offset As Integer, ByVal alignment As ContentAlignment, ByVal padding As TextPaddingStyle, ByVal trimStyle As TextTrimStyle)
        Dim flags As TextFormatFlags = TextRendering.GetTextFormatFlags(alignment, padding, trimStyle)
        Dim textBounds As Rectangle = bounds
        textBounds.X += textOffset

        ' With no offset, identical colours or an empty fg2, only the single fg1 draw at the end
        ' runs.
        If fg2Offset > 0 AndAlso fg2 <> fg1 AndAlso Not fg2.IsEmpty Then
            Dim maskBounds As Rectangle = bounds
            maskBounds.Width = fg2Offset
            ' For bounds X = 10, Width = 100 and fg2Offset = 40, the region passed is (10, top,
            ' 49, bottom − 1).
            Dim clipRegion As IntPtr = TextRendering.CreateRectRgn(maskBounds.X, maskBounds.Y, maskBounds.Right - 1, maskBounds.Bottom - 1)

            ' Get the device context from the Graphics object.
            Dim dc As IntPtr = g.GetHdc()
            ' Use SelectClipRgn() to install the clipping region.
            TextRendering.SelectClipRgn(dc, clipRegion)

            ' Release the device context.
            g.ReleaseHdc(dc)
            ' SelectClipRgn keeps its own copy of the region, so deleting this handle does not
            ' remove the clip.
            Win32.DeleteObject(clipRegion)
            TextRenderer.DrawText(g, text, font, textBounds, fg2, flags)

            ' With the numbers above, the second region runs from X = 49, width 60, and is passed
            ' as (49, top, 108, bottom − 1).
            maskBounds.X = maskBounds.Right - 1
            maskBounds.Width = bounds.Width - maskBounds.Width
            clipRegion = TextRendering.CreateRectRgn(maskBounds.X, maskBounds.Y, maskBounds.Right - 1, maskBounds.Bottom - 1)

            ' Get the device context from the Graphics object.
            dc = g.GetHdc()
            ' Use SelectClipRgn() to install the clipping region.
            TextRendering.SelectClipRgn(dc, clipRegion)
            ' Release the device context.
            g.ReleaseHdc(dc)

            Win32.DeleteObject(clipRegion)
        End If
        ' Runs under whatever clip the branch above installed.
        TextRenderer.DrawText(g, text, font, textBounds, fg1, flags)
    End Sub

    ''' <summary>
    ''' Any value other than Right or Center falls back to MiddleLeft.
    ''' </summary>
    Public Shared Function GetContentAlignment(ByVal alignment As HorizontalAlignment) As ContentAlignment
        Dim align As ContentAlignment
        Select Case alignment
            Case HorizontalAlignment.Right
                align = ContentAlignment.MiddleRight
            Case HorizontalAlignment.Center
                align = ContentAlignment.MiddleCenter
            Case Else
                align = ContentAlignment.MiddleLeft
        End Select
        Return align
    End Function

    ''' <summary>
    ''' Builds flags from three independent parts: trim, alignment and padding. MiddleRight with
    ''' None and EndEllipsis gives EndEllipsis | SingleLine | VerticalCenter | Right | NoPadding |
    ''' NoPrefix.
    ''' </summary>
    Private Shared Function GetTextFormatFlags(ByVal alignment As ContentAlignment, ByVal padding As TextPaddingStyle, ByVal trimStyle As TextTrimStyle) As TextFormatFlags
        Dim flags As TextFormatFlags
        ' Every trim style except WordBreak adds SingleLine, so only WordBreak can wrap.
        Select Case trimStyle
            Case TextTrimStyle.Clip
                flags = flags Or TextFormatFlags.SingleLine
                Exit Select
            Case TextTrimStyle.EndEllipsis
                flags = flags Or (TextFormatFlags.EndEllipsis Or TextFormatFlags.SingleLine)
                Exit Select
            Case TextTrimStyle.PathEllipsis
                flags = flags Or (TextFormatFlags.PathEllipsis Or TextFormatFlags.SingleLine)
                Exit Select
            Case TextTrimStyle.WordEllipsis
                flags = flags Or (TextFormatFlags.WordEllipsis Or TextFormatFlags.SingleLine)
                Exit Select
            Case TextTrimStyle.WordBreak
                flags = flags Or TextFormatFlags.WordBreak
                Exit Select
        End Select
        Select Case alignment
            Case ContentAlignment.TopLeft
                flags = flags Or (TextFormatFlags.Top Or TextFormatFlags.Left)
                Exit Select
            Case ContentAlignment.TopCenter
                flags = flags Or (TextFormatFlags.Top Or TextFormatFlags.HorizontalCenter)
                Exit Select
            Case ContentAlignment.TopRight
                flags = flags Or (TextFormatFlags.Top Or TextFormatFlags.Right)
                Exit Select
            Case ContentAlignment.MiddleLeft
                flags = flags Or (TextFormatFlags.VerticalCenter Or TextFormatFlags.Left)
                Exit Select
            Case ContentAlignment.MiddleCenter
                flags = flags Or (TextFormatFlags.VerticalCenter Or TextFormatFlags.HorizontalCenter)
                Exit Select
            Case ContentAlignment.MiddleRight
                flags = flags Or (TextFormatFlags.VerticalCenter Or TextFormatFlags.Right)
                Exit Select
            Case ContentAlignment.BottomLeft
                flags = flags Or (TextFormatFlags.Bottom Or TextFormatFlags.Left)
                Exit Select
            Case ContentAlignment.BottomCenter
                flags = flags Or (TextFormatFlags.Bottom Or TextFormatFlags.HorizontalCenter)
                Exit Select
            Case ContentAlignment.BottomRight
                flags = flags Or (TextFormatFlags.Bottom Or TextFormatFlags.Right)
                Exit Select
        End Select
        ' Standard adds nothing and keeps TextRenderer's default padding.
        Select Case padding
            Case TextPaddingStyle.None
                flags = flags Or TextFormatFlags.NoPadding
                Exit Select
            Case TextPaddingStyle.LeftAndRight
                flags = flags Or TextFormatFlags.LeftAndRightPadding
                Exit Select
        End Select
        ' NoPrefix is added for every combination.
        Return flags Or TextFormatFlags.NoPrefix
    End Function

    ''' <summary>
    ''' This overload is an instance method and skips the shadowWeight = 0 check. It still draws
    ''' plain text then, because the flags overload only shadows when shadowWeight is above 0.
    ''' </summary>
    Public Sub DrawTextWithShadow(ByVal g As Graphics, ByVal text As String, ByVal font As Font, ByVal bounds As Rectangle, ByVal fg As Color, ByVal bg As Color, ByVal alignment As HorizontalAlignment, ByVal trimStyle As TextTrimStyle, ByVal padding As TextPaddingStyle, ByVal shadowWeight As Double, ByVal overlayOpacity As Double, Optional ByVal textContrast As Integer = 100)
        Dim align As ContentAlignment
        Select Case alignment
            Case HorizontalAlignment.Left
                align = ContentAlignment.MiddleLeft
                Exit Select
            Case HorizontalAlignment.Center
                align = ContentAlignment.MiddleCenter
                Exit Select
            Case HorizontalAlignment.Right
                align = ContentAlignment.MiddleRight
                Exit Select
        End Select
        TextRendering.DrawTextWithShadow(g, text, font, bounds, fg, bg, TextRendering.GetTextFormatFlags(align, padding, trimStyle), shadowWeight, overlayOpacity, textContrast)
    End Sub
    Public Shared Sub DrawTextWithShadow(ByVal g As Graphics, ByVal text As String, ByVal font As Font, ByVal bounds As Rectangle, ByVal fg As Color, ByVal bg As Color, ByVal alignment As ContentAlignment, ByVal trimStyle As TextTrimStyle, ByVal padding As TextPaddingStyle, ByVal shadowWeight As Double, ByVal overlayOpacity As Double, Optional ByVal textContrast As Integer = 100)
        ' A zero weight bypasses the shadow path entirely and draws once.
        If shadowWeight = 0 Then
            ' The third argument of GetMidColor is textContrast / 100, and 0 is treated as 1.0.
            ' For example, 80 gives 0.8.
            TextRenderer.DrawText(g, text, font, bounds, ColorElement.GetMidColor(fg, bg, If(textContrast = 0, 1.0, textContrast / 100)), TextRendering.GetTextFormatFlags(alignment, padding, trimStyle))
        Else
            TextRendering.DrawTextWithShadow(g, text, font, bounds, fg, bg, TextRendering.GetTextFormatFlags(alignment, padding, trimStyle), shadowWeight, overlayOpacity, textContrast)
        End If
    End Sub
    Public Shared Sub DrawTextWithShadow(ByVal g As Graphics, ByVal text As String, ByVal font As Font, ByVal bounds As Rectangle, ByVal fg As Color, ByVal bg As Color, ByVal flags As TextFormatFlags, ByVal shadowWeight As Double, ByVal overlayOpacity As Double, ByVal textContrast As Integer)
        ' Null or empty text draws nothing, not even the shadow.
        If Not String.IsNullOrEmpty(text) Then
            If shadowWeight > 0 Then
                ' A height of Integer.MaxValue means "measure it": the height is taken from the
                ' text measured within bounds with the same flags.
                If bounds.Height = Integer.MaxValue Then
                    bounds.Height = TextRenderer.MeasureText(g, text, font, bounds.Size, flags).Height
                End If
                ' The 3-pixel margin leaves room for the three rings of shadow growth. Bounds of
                ' 100×20 give a 106×26 area that starts 3 px up and left.
                Dim maskDisplayArea As Rectangle = Rectangle.Inflate(bounds, 3, 3)

                ' The buffer is reused across calls on the same thread. It only grows, per
                ' dimension, to the largest area seen, and is never shrunk.
                Dim buffer As Bitmap = TextRendering.textDrawingBuffer
                If buffer Is Nothing Then
                    TextRendering.textDrawingBuffer = New Bitmap(maskDisplayArea.Width, maskDisplayArea.Height, PixelFormat.Format32bppArgb)
                    buffer = TextRendering.textDrawingBuffer
                ElseIf buffer.Width < maskDisplayArea.Width OrElse buffer.Height < maskDisplayArea.Height Then
                    buffer = New Bitmap(If(buffer.Width < maskDisplayArea.Width, maskDisplayArea.Width, buffer.Width), If(buffer.Height < maskDisplayArea.Height, maskDisplayArea.Height, buffer.Height), PixelFormat.Format32bppArgb)
                    TextRendering.textDrawingBuffer.Dispose()
                    TextRendering.textDrawingBuffer = buffer
                End If
                Using bufferGraphics As Graphics = Graphics.FromImage(buffer)
                    bufferGraphics.Clear(Color.Transparent)
                    ' The text goes in black at (3, 3) on a cleared transparent buffer. The alpha
                    ' channel is then the glyph mask that DrawShadow grows.
                    TextRenderer.DrawText(bufferGraphics, text, font, New Rectangle(New Point(3, 3), bounds.Size), Color.Black, flags)
                End Using

                ' The shadow is composited onto g first, so the final text draw below lands on top
                ' of it.
                TextRendering.DrawShadow(g, buffer, maskDisplayArea, shadowWeight, overlayOpacity, textContrast)
            End If
            TextRenderer.DrawText(g, text, font, bounds, ColorElement.GetMidColor(fg, bg, If(textContrast = 0, 1.0, textContrast / 100)), flags)
        End If
    End Sub
    ''' <summary>
    ''' Each thread has its own buffer, so concurrent shadow draws do not share a bitmap.
    ''' </summary>
    <ThreadStatic()> _
    Private Shared textDrawingBuffer As Bitmap
    ''' <summary>
    ''' Runs three passes over the top-left bounds-sized part of buffer, each raising the alpha
    ''' around seed pixels. It then draws that part at bounds' location. Only alpha is changed; the
    ''' colour bytes stay as drawn.
    ''' </summary>
    Private Shared Sub DrawShadow(ByVal g As Graphics, ByVal buffer As Bitmap, ByVal bounds As Rectangle, ByVal shadowWeight As Double, ByVal overlayOpacity As Double, Optional ByVal textContrast As Integer = 100)
        Dim bmpData As BitmapData = buffer.LockBits(New Rectangle(0, 0, buffer.Width, buffer.Height), ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb)
        Dim seedAlpha As Integer = 255
        ' With overlayOpacity 0.5, shadowWeight 1 and textContrast 100, this is 50 + 0.35 × 92 =
        ' 82.2, which rounds to 82. The product must fit a byte: above 255, CByte throws
        ' OverflowException.
        Dim ringAlpha As Byte = CByte(Math.Round((50.0 + (0.85 - overlayOpacity) * 92) * shadowWeight * (1 + (100 - textContrast) * 0.005)))
        ' Counts bytes, 4 per pixel, and only covers bounds.Width pixels, even when the reused
        ' buffer is wider.
        Dim width As Integer = bounds.Width * 4
        ' A sliding window of three rows: rows(0) is above, rows(1) is the row being processed and
        ' rows(2) is below. Each row is read once, edited while in the window, and written back
        ' when it leaves.
        Dim rows As Byte()() = New Byte()() {New Byte(width - 1) {}, New Byte(width - 1) {}, New Byte(width - 1) {}}
        ' Each ring seeds from pixels whose alpha equals seedAlpha. In ring 0 these are glyph pixels
        ' at 255; later they are the pixels the previous ring set. Every seed raises its 3 by
        ' 3 neighbourhood to at least ringAlpha, so each ring grows the shadow by one pixel.
        For ring As Integer = 0 To 2
            ' Clearing makes the rows before the first one read count as transparent, with no
            ' seeds.
            Array.Clear(rows(1), 0, width)
            Array.Clear(rows(2), 0, width)
            ' The scanned band widens by one row at each end per ring, matching the one-pixel
            ' growth: ring 0 reads rows 3 to Height − 3, and ring 2 reads rows 1 to Height − 1.
            Dim row As Integer = 3 - ring
            Dim rowEnd As Integer = bounds.Height - 2 + ring
            Do While row < rowEnd
                ' Rotates the arrays instead of allocating. The oldest row is then overwritten by
                ' the next row read.
                Dim recycledRow As Byte() = rows(0)
                rows(0) = rows(1)
                rows(1) = rows(2)
                rows(2) = recycledRow
                Marshal.Copy(IntPtr.Add(bmpData.Scan0, row * bmpData.Stride), rows(2), 0, width)
                For j As Integer = 4 To width - 4 Step 4
                    ' Byte 3 of each pixel is alpha in Format32bppArgb memory order. Seeds must
                    ' match seedAlpha exactly.
                    If rows(1)(j + 3) <> seedAlpha Then Continue For
                    ' In ring 0 the glyph pixel itself drops from 255 to ringAlpha, so ring 1 finds
                    ' it as a seed along with its new neighbours. Neighbours still at 255 are
                    ' left alone, since 255 is not below ringAlpha, and become seeds when their row
                    ' reaches the middle.
                    If ring = 0 Then rows(1)(j + 3) = ringAlpha
                    ' Raises alpha in the 3×3 block around the seed. Pixels already at or above
                    ' ringAlpha, including glyph pixels, keep their value.
                    For k As Integer = j - 4 To j + 4 Step 4
                        For p As Integer = 0 To 2
                            If rows(p)(k + 3) < ringAlpha Then rows(p)(k + 3) = ringAlpha
                        Next
                    Next
                Next
                ' The row leaving the window is written back two rows up. Its edits are final
                ' because no later middle row touches it.
                If row > 1 Then Marshal.Copy(rows(0), 0, IntPtr.Add(bmpData.Scan0, (row - 2) * bmpData.Stride), width)
                row += 1
            Loop
            ' Flushes the last two rows still in the window after the loop ends.
            Marshal.Copy(rows(1), 0, IntPtr.Add(bmpData.Scan0, (row - 2) * bmpData.Stride), width)
            Marshal.Copy(rows(2), 0, IntPtr.Add(bmpData.Scan0, (row - 1) * bmpData.Stride), width)

            seedAlpha = ringAlpha
            ' With the example above, ring 1 seeds at 82 and spreads round(82 × 0.66) = 54, and
            ' ring 2 seeds at 54 and spreads round(54 × 0.4) = 22. The shadow therefore fades
            ' outward.
            ringAlpha = CByte(Math.Round(ringAlpha * If(ring = 0, 0.66, 0.4)))
        Next ring

        buffer.UnlockBits(bmpData)
        ' Only the top-left bounds-sized region of the buffer is drawn, at bounds' position on g.
        g.DrawImage(buffer, bounds.X, bounds.Y, New Rectangle(0, 0, bounds.Width, bounds.Height), GraphicsUnit.Pixel)
    End Sub
End Class
