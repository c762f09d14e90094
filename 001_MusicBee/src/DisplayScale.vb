' Holds process-wide UI scaling state in shared fields and turns design-time pixel values into
' screen pixels. The shared constructor fixes ScaleFactor from the DPI reported by
' FileServices.yfg() and fills ScaleTable. CalibrateScale later measures real fonts to set ScaleX,
' ScaleY and the line heights, so ScaleHorizontal, ScaleVertical, ScaleOffset, ScaleExtent and
' ScaleBounds multiply by 1 until it has run. ScalePoint, ScaleValue, ScaleSize and ScaleRectangle
' use only the DPI factor. The glyph and baseline measurers draw white text onto a transparent
' bitmap and scan its rows for inked pixels, sizing that bitmap from GetFontHeight's cache.
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Friend NotInheritable Class DisplayScale
    Public Shared Enabled As Boolean = True
    Public Shared Spacing As Integer
    Public Shared LineHeight As Integer
    Public Shared MenuLineHeight As Integer
    Public Shared SmallLineHeight As Integer
    Public Shared LargeLineHeight As Integer
    Public Shared HorizontalScale As Double = 1
    Public Shared ScaleX As Double = 1
    Public Shared ScaleY As Single = 1
    Public Shared ReadOnly ScaleFactor As Single = 1
    Public Shared ReadOnly Dpi As Single
    Public Shared ReadOnly BaseUnit As Integer = 16
    ''' <summary>
    ''' One entry per logical pixel count from 1 to 128 holding its DPI-scaled size; index 0 stays
    ''' 0, and values above 128 are not covered here, so ScaleValue handles those.
    ''' </summary>
    Public Shared ReadOnly ScaleTable As Integer() = New Integer(128) {}
    Private Shared defaultGlyphBounds As Integer()
    Private Shared ReadOnly fontHeights As New Dictionary(Of String, Integer)(59, StringComparer.OrdinalIgnoreCase)

    Shared Sub New()
        Dpi = FileServices.yfg()
        ' Scaling applies only above 100 DPI, so 96 or 100 DPI keeps factor 1 and BaseUnit 16; at
        ' 120 DPI the factor is 1.25, BaseUnit is 20 and ScaleTable(15) = CInt(18.75) = 19.
        If Dpi > 100.0F Then
            ScaleFactor = Dpi / 96.0F
            BaseUnit = CInt(16.0F * ScaleFactor)
        End If
        For index As Integer = 1 To 128
            ScaleTable(index) = CInt(index * ScaleFactor)
        Next
        ' Provisional line heights taken from the table; CalibrateScale overwrites them with
        ' measured font heights.
        LineHeight = ScaleTable(15)
        SmallLineHeight = ScaleTable(13)
        LargeLineHeight = ScaleTable(14)
    End Sub

    Public Shared Function IsLargeScale() As Boolean
        Return ScaleFactor >= 1.2
    End Function

    Public Shared Sub CalibrateScale()
        ' A fixed, localisable sample sentence is measured in the base font; its height is
        ' compared with 13 and its width with 539 to derive the vertical and horizontal factors.
        Dim textSize As Size = TextRenderer.MeasureText(Localiser.GetText("Main.msg.abefopv", "aaaaaaaa bcccdddd eeeeeeeeeeee ffgghhhhhhiiiiiiijkllll:mmnnnnnnn oooooooo ppqrrrrrrsssssstttttttttuuu vwwxyyz"), Fonts.BaseFont)
        LineHeight = textSize.Height
        ScaleY = CSng(LineHeight / 13)
        ' Only growth is damped: half the excess is kept, raised slightly at higher DPI. For
        ' example, a height of 17 at ScaleFactor 1.25 gives 1.3077, then 1 + 0.3077 * 0.5 * 1.0625
        ' = 1.163, plus 0.1 when the base font is larger than 12 pt.
        If ScaleY > 1.0F Then
            ScaleY = CSng(1 + (ScaleY - 1.0F) * 0.5 * (1 + (ScaleFactor - 1.0F) * 0.25))
            If Fonts.BaseFont.Size > 12.0F Then
                ScaleY += 0.1F
            End If
        End If
        HorizontalScale = textSize.Width / 539
        ' Widths above 539 keep 80% of the excess, so 647 / 539 = 1.200 becomes 1.160; narrower
        ' text is used unchanged.
        If HorizontalScale > 1 Then
            HorizontalScale = 1 + (HorizontalScale - 1) * 0.8
        End If
        ScaleX = HorizontalScale
        SmallLineHeight = TextRenderer.MeasureText(" ", Fonts.SmallFont).Height
        LargeLineHeight = TextRenderer.MeasureText(" ", Fonts.SmallerFont).Height
        MenuLineHeight = TextRenderer.MeasureText(" ", Fonts.RegularPlus075Font).Height
        ' Stores measured heights in fontHeights keyed by each font's ToString text; the bold font
        ' is given the base font's height rather than being measured.
        fontHeights(Fonts.BaseFont.ToString()) = LineHeight
        fontHeights(Fonts.BoldFont.ToString()) = LineHeight
        fontHeights(Fonts.RegularPlus075Font.ToString()) = MenuLineHeight
        fontHeights(Fonts.SmallerFont.ToString()) = LargeLineHeight
    End Sub

    Public Shared Function ScalePoint(x As Integer, y As Integer) As Point
        Return New Point(CInt(x * ScaleFactor), CInt(y * ScaleFactor))
    End Function

    Public Shared Function ScaleValue(value As Integer) As Integer
        Return CInt(value * ScaleFactor)
    End Function

    Public Shared Function ScaleValue(value As Double) As Integer
        Return CInt(value * ScaleFactor)
    End Function

    Public Shared Function ScaleSize(width As Integer, height As Integer) As Size
        Return New Size(CInt(width * ScaleFactor), CInt(height * ScaleFactor))
    End Function

    Public Shared Function ScaleSize(value As Size) As Size
        Return New Size(CInt(value.Width * ScaleFactor), CInt(value.Height * ScaleFactor))
    End Function

    Public Shared Function ScaleRectangle(bounds As Rectangle) As Rectangle
        Return New Rectangle(CInt(bounds.Left * ScaleFactor), CInt(bounds.Top * ScaleFactor), CInt(bounds.Width * ScaleFactor), CInt(bounds.Height * ScaleFactor))
    End Function

    Public Shared Function ScaleHorizontal(value As Integer) As Integer
        Return CInt(value * ScaleX)
    End Function

    Public Shared Function ScaleVertical(value As Integer) As Integer
        Return CInt(value * ScaleY)
    End Function

    Public Shared Function ScaleOffset(location As Point) As Point
        Return New Point(CInt(location.X * ScaleX), CInt(location.Y * ScaleY))
    End Function

    Public Shared Function ScaleOffset(value As Size) As Size
        Return New Size(CInt(value.Width * ScaleX), CInt(value.Height * ScaleY))
    End Function

    Public Shared Function ScaleExtent(value As Size) As Size
        Return New Size(CInt(value.Width * ScaleX), CInt(value.Height * ScaleY))
    End Function

    Public Shared Function ScaleBounds(bounds As Rectangle) As Rectangle
        Return New Rectangle(CInt(bounds.X * ScaleX), CInt(bounds.Y * ScaleY), CInt(bounds.Width * ScaleX), CInt(bounds.Height * ScaleY))
    End Function

    ''' <summary>
    ''' Same as ScaleBounds except the height is passed through as given, without ScaleY.
    ''' </summary>
    Public Shared Function ScaleBounds(bounds As Rectangle, height As Integer) As Rectangle
        Return New Rectangle(CInt(bounds.X * ScaleX), CInt(bounds.Y * ScaleY), CInt(bounds.Width * ScaleX), height)
    End Function

    ''' <summary>
    ''' Returns how many unscaled pixels a window of the given design height overflows the working
    ''' area of the screen near location, or 0 when it fits. The excess is divided by ScaleY to get
    ''' back to design units, so 60 px too tall at ScaleY 1.2 gives 50.
    ''' </summary>
    Public Shared Function ComputeOverflow(location As Point, height As Integer) As Integer
        Dim result As Integer
        Dim requiredHeight As Integer = CInt(height * ScaleY) + FormBase.amjq + ScaleTable(3) * 2
        Dim workingArea As Rectangle = Screen.GetWorkingArea(New Point(location.X + ScaleTable(8), location.Y + ScaleTable(8)))
        If requiredHeight <= workingArea.Height Then
            result = 0
        Else
            result = CInt((requiredHeight - workingArea.Height) / ScaleY)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Measures the height of a space once per name, size and style combination and caches it.
    ''' Results below 2 are raised to 2, so bitmaps sized height \ 2 wide from this value are at
    ''' least 1 pixel wide.
    ''' </summary>
    Public Shared Function GetFontHeight(font As Font) As Integer
        Dim key As String = font.Name & font.Size.ToString() & font.Style.ToString()
        Dim height As Integer
        If Not fontHeights.TryGetValue(key, height) Then
            height = TextRenderHelper.MeasureText(" ", font).Height
            If height < 2 Then
                height = 2
            End If
            fontHeights(key) = height
        End If
        Return height
    End Function

    Public Shared Function GetGlyphBounds(font As Font) As Integer()
        Dim result As Integer()
        ' The base font's bounds are cached after the first call, matched by object identity; any
        ' other font is measured again on every call.
        If font Is Fonts.BaseFont AndAlso defaultGlyphBounds IsNot Nothing Then
            result = defaultGlyphBounds
        Else
            ' Z and h are drawn over each other, so the returned rows span the ink of both.
            Dim bounds As Integer() = MeasureGlyphBounds(font, True, New Char() {"Z"c, "h"c})
            If font Is Fonts.BaseFont Then
                defaultGlyphBounds = bounds
            End If
            result = bounds
        End If
        Return result
    End Function

    Public Shared Function GetLetterBounds(font As Font) As Integer()
        Return MeasureGlyphBounds(font, True, New Char() {"e"c})
    End Function

    ''' <summary>
    ''' Draws each character in white at x = -1 onto one transparent bitmap that is height \ 2 wide,
    ''' then returns {first inked row, last inked row, bitmap height}. If nothing is inked, top ends
    ''' at height and bottom at -1.
    ''' </summary>
    Public Shared Function MeasureGlyphBounds(font As Font, useTextRenderer As Boolean, chars As Char()) As Integer()
        Dim rowBytes As Byte()
        Dim data As BitmapData
        Dim height As Integer = GetFontHeight(font)
        Dim top As Integer
        Dim bottom As Integer
        Dim result As Integer()
        Using bmp As New Bitmap(height \ 2, height, PixelFormat.Format32bppArgb)
            Using g As Graphics = Graphics.FromImage(bmp)
                For Each c As Char In chars
                    Dim text As String = CStr(c)
                    If Not useTextRenderer Then
                        Using format As New StringFormat()
                            format.FormatFlags = StringFormatFlags.NoWrap
                            format.Alignment = StringAlignment.Near
                            format.LineAlignment = StringAlignment.Center
                            ' The GDI+ path centres the glyph vertically in a box font.Height tall
                            ' instead of placing it at the top.
                            g.DrawString(text, font, Brushes.White, New Rectangle(-1, 0, bmp.Width, font.Height), format)
                        End Using
                    Else
                        TextRenderer.DrawText(g, text, font, New Point(-1, 0), Color.White, TextFormatFlags.NoPadding)
                    End If
                Next
            End Using
            ' Only the first byte of each 4-byte pixel is tested; white ink sets it, while the
            ' untouched bitmap leaves it zero.
            data = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
            rowBytes = New Byte(data.Stride - 1) {}
            top = 0
            ' Scans downward from row 0, and Exit Do leaves top at the first row that has ink.
            Do
                Marshal.Copy(IntPtr.Add(data.Scan0, top * data.Stride), rowBytes, 0, rowBytes.Length)
                For x As Integer = 0 To rowBytes.Length - 4 Step 4
                    If rowBytes(x) <> 0 Then
                        Exit Do
                    End If
                Next
                top += 1
            Loop While top <> height
            bottom = height - 1
            ' Scans upward from the last row, so bottom ends at the lowest inked row.
            Do
                Marshal.Copy(IntPtr.Add(data.Scan0, bottom * data.Stride), rowBytes, 0, rowBytes.Length)
                For x As Integer = 0 To rowBytes.Length - 4 Step 4
                    If rowBytes(x) <> 0 Then
                        Exit Do
                    End If
                Next
                bottom -= 1
            Loop While bottom >= 0
            bmp.UnlockBits(data)
            result = New Integer() {top, bottom, height}
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Draws Z in each font with the same flags and returns the difference between their lowest
    ''' inked rows, that is, how far the first font's baseline sits below the second's; a font that
    ''' draws no ink counts as -1. With lineHeight 0 each font uses its natural height, otherwise
    ''' both are drawn into a box of that height so the alignment flags decide placement.
    ''' </summary>
    Public Shared Function MeasureTextHeight(firstFont As Font, secondFont As Font, lineHeight As Integer, flags As TextFormatFlags) As Integer
        flags = flags Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding
        Dim data As BitmapData
        Dim rowBytes As Byte()
        Dim firstBaseline As Integer
        Dim secondBaseline As Integer
        Dim firstHeight As Integer = If(lineHeight = 0, TextRenderer.MeasureText(" ", firstFont).Height, lineHeight)
        Dim secondHeight As Integer = If(lineHeight = 0, TextRenderer.MeasureText(" ", secondFont).Height, lineHeight)
        ' The bitmap is sized for the taller font so both glyphs fit.
        Dim maxHeight As Integer = If(firstHeight > secondHeight, firstHeight, secondHeight)
        Using bmp As New Bitmap(maxHeight \ 2, maxHeight, PixelFormat.Format32bppArgb)
            Using g As Graphics = Graphics.FromImage(bmp)
                If lineHeight = 0 Then
                    TextRenderer.DrawText(g, "Z", firstFont, New Point(-1, 0), Color.White, flags)
                Else
                    TextRenderer.DrawText(g, "Z", firstFont, New Rectangle(-1, 0, bmp.Width, lineHeight), Color.White, flags)
                End If
                data = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
                rowBytes = New Byte(data.Stride - 1) {}
                firstBaseline = firstHeight - 1
                Do
                    Marshal.Copy(IntPtr.Add(data.Scan0, firstBaseline * data.Stride), rowBytes, 0, rowBytes.Length)
                    For x As Integer = 0 To rowBytes.Length - 4 Step 4
                        If rowBytes(x) <> 0 Then
                            Exit Do
                        End If
                    Next
                    firstBaseline -= 1
                Loop While firstBaseline >= 0
                bmp.UnlockBits(data)
                ' Clears the first glyph so the second scan sees only the second font's ink;
                ' rowBytes is reused because the bitmap, and so its stride, has not changed.
                g.Clear(Color.Transparent)
                If lineHeight = 0 Then
                    TextRenderer.DrawText(g, "Z", secondFont, New Point(-1, 0), Color.White, flags)
                Else
                    TextRenderer.DrawText(g, "Z", secondFont, New Rectangle(-1, 0, bmp.Width, lineHeight), Color.White, flags)
                End If
                data = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
                secondBaseline = secondHeight - 1
                Do
                    Marshal.Copy(IntPtr.Add(data.Scan0, secondBaseline * data.Stride), rowBytes, 0, rowBytes.Length)
                    For x As Integer = 0 To rowBytes.Length - 4 Step 4
                        If rowBytes(x) <> 0 Then
                            Exit Do
                        End If
                    Next
                    secondBaseline -= 1
                Loop While secondBaseline >= 0
                bmp.UnlockBits(data)
                Return firstBaseline - secondBaseline
            End Using
        End Using
    End Function
End Class
