' Holds one element's border, background and foreground colours and paints with them, turning the
' two background colours into a linear gradient when a blend style is set. Instance helpers pick a
' stored colour by ColorComponent and fill, outline or draw text through GDI+ and TextRenderer.
' Shared helpers derive new colours: weighted mixes, dimmed or low-emphasis shades, brightness
' shifts through an HSL-to-RGB conversion, grey contrast colours and contrast ratios.
' SetAlphaBlendedColors flattens translucent colours against a backdrop, so later fills use opaque
' colours.
Imports System.Math
Imports System.Drawing.Drawing2D

Friend Structure ColorElement

''' <summary>
''' The gradient is off and BackColor2 equals BackColor, so FillRectangle paints a solid fill until
''' a blend style and a second colour are set.
''' </summary>
Sub New(bdr As Color, fg As Color, bg As Color)
    BorderColor = bdr
    BackColor = bg
    BackColor2 = bg
    BackColorBlendStyle = ColorBlendStyle.None
    ForeColor = fg
End Sub

Sub New(fg As Color, bg As Color)
    BorderColor = bg
    BackColor = bg
    BackColor2 = bg
    BackColorBlendStyle = ColorBlendStyle.None
    ForeColor = fg
End Sub

''' <summary>
''' Mixes the foreground into the background for each channel, with weight as the foreground's
''' share, and the result is always opaque. Example: ForeColor R 200 and BackColor R 40 at weight
''' 0.25 give 200*0.25 + 40*0.75 = 80. A weight outside 0 to 1 can push a channel outside 0–255,
''' which Color.FromArgb rejects.
''' </summary>
Default ReadOnly Property Item(weight As Double) As Color
    Get
        Return Color.FromArgb(ForeColor.R * weight + BackColor.R * (1.0 - weight), ForeColor.G * weight + BackColor.G * (1.0 - weight), ForeColor.B * weight + BackColor.B * (1.0 - weight))
    End Get
End Property

ReadOnly Property ContrastColor(contrast As Double) As Color
    Get
        ' The default 1.0 and also 0 both give the plain foreground. Only values strictly between
        ' 0 and 1 mix it toward the background.
        If contrast <= 0 OrElse contrast >= 1 Then Return ForeColor
        Return Item(contrast)
    End Get
End Property

Public BorderColor As Color
Public BackColor As Color
Public BackColor2 As Color
Public BackColorBlendStyle As ColorBlendStyle
Public ForeColor As Color
Public ForeColor2 As Color

ReadOnly Property IsBlendedColors As Boolean
    Get
        Return BackColorBlendStyle <> ColorBlendStyle.None
    End Get
End Property

ReadOnly Property IsDark(component As ColorComponent) As Boolean
    Get
        ' GetBrightness is the HSL lightness from 0 to 1, so only colours below a quarter of it
        ' count as dark.
        Return GetColor(component).GetBrightness < 0.25
    End Get
End Property

Shared Function IsColorDark(color As Color) As Boolean
    Return color.GetBrightness < 0.25
End Function

Private ReadOnly Property BackColorOrientation As LinearGradientMode
    Get
        Select Case BackColorBlendStyle
            Case ColorBlendStyle.Horizontal : Return LinearGradientMode.Horizontal
            Case ColorBlendStyle.ForwardDiagonal : Return LinearGradientMode.ForwardDiagonal
            Case Else : Return LinearGradientMode.Vertical
        End Select
    End Get
End Property

''' <summary>
''' Uses each colour's alpha as its weight against bg, and forces the result opaque. Example: alpha
''' 128 keeps about half of the colour. BackColor2 is flattened only when BackColor itself is
''' translucent.
''' </summary>
Sub SetAlphaBlendedColors(bg As Color)
    If BackColor.A < 255 Then
        BackColor = Color.FromArgb(255, GetMidColor(BackColor, bg, BackColor.A / 255))
        BackColor2 = Color.FromArgb(255, GetMidColor(BackColor2, bg, BackColor2.A / 255))
    End If
    If BorderColor.A < 255 Then
        BorderColor = Color.FromArgb(255, GetMidColor(BorderColor, bg, BorderColor.A / 255))
    End If
End Sub

Sub FillRectangle(g As Graphics, bounds As Rectangle)
    If BackColorBlendStyle = ColorBlendStyle.None OrElse BackColor.Equals(BackColor2) Then
        Using brush As New SolidBrush(BackColor)
            g.FillRectangle(brush, bounds)
        End Using
    Else
        Dim prevPixelOffsetMode As PixelOffsetMode = g.PixelOffsetMode
        ' Pixel offset becomes Half unless the rectangle starts at the top edge. It is restored
        ' afterwards, so later drawing on the same Graphics is unaffected.
        g.PixelOffsetMode = If(bounds.Y = 0, PixelOffsetMode.None, PixelOffsetMode.Half)

        Using linearBrush As New LinearGradientBrush(bounds, BackColor, BackColor2, BackColorOrientation)
            g.FillRectangle(linearBrush, bounds)
        End Using

        g.PixelOffsetMode = prevPixelOffsetMode
    End If
End Sub

Sub DrawBorder(g As Graphics, bounds As Rectangle)
    ControlPaint.DrawBorder(g, bounds, BorderColor, ButtonBorderStyle.Solid)
End Sub

Sub DrawRectangle(g As Graphics, colorComponent As ColorComponent, bounds As Rectangle)
    Using p As New Pen(GetColor(colorComponent))
        g.DrawRectangle(p, bounds)
    End Using
End Sub

Sub DrawLine(g As Graphics, colorComponent As ColorComponent, x1 As Integer, y1 As Integer, x2 As Integer, y2 As Integer)
    Using p As New Pen(GetColor(colorComponent))
        g.DrawLine(p, x1, y1, x2, y2)
    End Using
End Sub

Sub FillPolygon(g As Graphics, colorComponent As ColorComponent, points As PointF())
    Using b As New SolidBrush(GetColor(colorComponent))
        g.FillPolygon(b, points)
    End Using
End Sub

''' <summary>
''' NoPrefix keeps an ampersand literal instead of turning it into a mnemonic. The padding style
''' only chooses the extra TextFormatFlags.
''' </summary>
Sub DrawText(g As Graphics, text As String, font As Font, pt As Point, padding As TextPaddingStyle)
    Select Case padding
        Case TextPaddingStyle.None
            TextRenderer.DrawText(g, text, font, pt, ForeColor, TextFormatFlags.NoPadding Or TextFormatFlags.NoPrefix)
        Case TextPaddingStyle.Standard
            TextRenderer.DrawText(g, text, font, pt, ForeColor, TextFormatFlags.NoPrefix)
        Case TextPaddingStyle.LeftAndRight
            TextRenderer.DrawText(g, text, font, pt, ForeColor, TextFormatFlags.LeftAndRightPadding Or TextFormatFlags.NoPrefix)
    End Select
End Sub

Sub DrawText(g As Graphics, text As String, font As Font, bounds As Rectangle, alignment As HorizontalAlignment, padding As TextPaddingStyle, trimStyle As TextTrimStyle, Optional contrast As Double = 1.0)
    TextRendering.DrawText(g, text, font, ContrastColor(contrast), bounds, alignment, padding, trimStyle)
End Sub

Sub DrawText(g As Graphics, text As String, font As Font, bounds As Rectangle, alignment As ContentAlignment, padding As TextPaddingStyle, trimStyle As TextTrimStyle, Optional contrast As Double = 1.0)
    ' Null or empty text returns before any drawing, unlike the HorizontalAlignment overload.
    If String.IsNullOrEmpty(text) Then Exit Sub
    TextRendering.DrawText(g, text, font, ContrastColor(contrast), bounds, alignment, padding, trimStyle)
End Sub

''' <summary>
''' Unlike Item, this blends alpha too and returns either input unchanged at or beyond the ends.
''' Example: weight 0.5 of (255,0,0) and white gives about (255,128,128).
''' </summary>
Shared Function GetMidColor(color1 As Color, color2 As Color, weight As Double) As Color
    If weight >= 1.0 Then
        Return color1
    ElseIf weight <= 0.0 Then
        Return color2
    Else
        Return Color.FromArgb(color1.A * weight + color2.A * (1.0 - weight), color1.R * weight + color2.R * (1.0 - weight), color1.G * weight + color2.G * (1.0 - weight), color1.B * weight + color2.B * (1.0 - weight))
    End If
End Function

Shared Function GetLowEmphasisColor(color As Color) As Color
    Return Color.FromArgb(GetLowEmphasisColor(CInt(color.R)), GetLowEmphasisColor(CInt(color.G)), GetLowEmphasisColor(CInt(color.B)))
End Function

''' <summary>
''' Moves a channel toward the middle by a step that shrinks as the value rises: 0 becomes 76, 100
''' becomes 138 and 200 becomes 219. Values above 223 step down instead, so 240 becomes 221.
''' </summary>
Private Shared Function GetLowEmphasisColor(color As Integer) As Integer
    If color > 255 - 32 Then Return color - (76 - ((color + 32) \ 64) * 19) - 19
    Return color + 76 - ((color + 32) \ 64) * 19
End Function

''' <summary>
''' Red alone decides the branch: below 128 the low-emphasis shift is used, otherwise its mirror
''' through 255. The shifted colour then counts one third against two thirds of the original.
''' Example: black becomes (76,76,76), then (25,25,25); white becomes 179, then 229 per channel.
''' </summary>
Shared Function GetDimColor(color As Color) As Color
    Dim dimBg As Color
    If color.R < 128 Then
        dimBg = GetLowEmphasisColor(color)
    Else
        dimBg = Color.FromArgb(GetDimColor(CInt(color.R)), GetDimColor(CInt(color.G)), GetDimColor(CInt(color.B)))
    End If
    Return Color.FromArgb((dimBg.R + color.R * 2) \ 3, (dimBg.G + color.G * 2) \ 3, (dimBg.B + color.B * 2) \ 3)
End Function

Private Shared Function GetDimColor(color As Integer) As Integer
    Return 255 - GetLowEmphasisColor(255 - color)
End Function

Shared Function GetColor(red As Integer, green As Integer, blue As Integer) As Color
    If red < 0 Then red = 0 Else If red > 255 Then red = 255
    If green < 0 Then green = 0 Else If green > 255 Then green = 255
    If blue < 0 Then blue = 0 Else If blue > 255 Then blue = 255
    Return Color.FromArgb(red, green, blue)
End Function

Private Function GetColor(component As ColorComponent) As Color
    Select Case component
        Case ColorComponent.Foreground : Return ForeColor
        Case ColorComponent.Foreground2 : Return ForeColor2
        Case ColorComponent.Background : Return BackColor
        Case ColorComponent.Background2 : Return BackColor2
        Case ColorComponent.Border : Return BorderColor
    End Select
End Function

Shared Function GetBrightnessAdjustedColor(baseColor As Color, brightnessAdjustment As Single) As Color
    Dim b As Single = baseColor.GetBrightness
    ' Colours brighter than 0.45 are darkened and darker ones lightened, keeping hue and
    ' saturation. A negative adjustment reverses both directions, and GetColor clamps the result
    ' into 0 to 1.
    Return GetColor(baseColor.GetHue, baseColor.GetSaturation, b + If(b > 0.45, -brightnessAdjustment, brightnessAdjustment))
End Function

Shared Function GetBrightnessAdjustedColor(baseColor As Color, orientationColor As Color, brightnessAdjustment As Single) As Color
    ' The direction follows orientationColor: a dark reference darkens the base and a light one
    ' brightens it, whatever the base's own brightness.
    Dim b As Single = baseColor.GetBrightness + If(orientationColor.GetBrightness < 0.5F, -brightnessAdjustment, brightnessAdjustment)
    If b < 0 Then b = 0 Else If b > 1 Then b = 1
    Return GetColor(baseColor.GetHue, baseColor.GetSaturation, b)
End Function

Shared Function GetContrastColor(backColor As Color) As Color
    ' lightness here is one minus the weighted luma fraction, so it grows as the background
    ' darkens.
    Dim lightness As Double = 1.0 - (0.299 * backColor.R + 0.587 * backColor.G + 0.114 * backColor.B) / 255.0
    ' Light backgrounds get a grey from 0 to 75 and dark ones a grey from 180 to 255. Example:
    ' black gives 180, white gives 75, and luma 128 gives about 0.
    Dim contrast As Integer = CInt(If(lightness < 0.5, 150 * (1.0 - lightness) - 75, 150 * (1.0 - lightness) + 180))
    Return Color.FromArgb(contrast, contrast, contrast)
End Function

Shared Function GetStrongContrastColor(backColor As Color) As Color
    Dim contrast As Color = GetContrastColor(backColor)
    Dim contrastLevel As Integer
    ' GetContrastColor returns only 0–75 or 180–255, so splitting at 90 separates the two bands.
    ' Each band is then pushed 30 further from the middle and clamped.
    If contrast.R < 90 Then
        contrastLevel = contrast.R - 30
        If contrastLevel < 0 Then contrastLevel = 0
    Else
        contrastLevel = contrast.R + 30
        If contrastLevel > 255 Then contrastLevel = 255
    End If
    Return Color.FromArgb(contrastLevel, contrastLevel, contrastLevel)
End Function

''' <summary>
''' Inputs are brightness fractions from 0 to 1. The larger one is always the numerator, so the
''' ratio runs from 1 up to 21 for 1.0 against 0.0.
''' </summary>
Shared Function GetContrastRatio(percievedBrightness1 As Double, percievedBrightness2 As Double) As Double
    'Per http://www.w3.org/TR/WCAG10/#contrast-ratiodef
    If percievedBrightness1 > percievedBrightness2 Then
        Return (percievedBrightness1 + 0.05) / (percievedBrightness2 + 0.05)
    Else
        Return (percievedBrightness2 + 0.05) / (percievedBrightness1 + 0.05)
    End If
End Function

Shared Function GetContrastRatio(color1 As Color, color2 As Color) As Double
    Return GetContrastRatio(GetPercievedBrightness(color1) / 255.0, GetPercievedBrightness(color2) / 255.0)
End Function

Shared Function GetPercievedBrightness(color As Color) As Double
    Return 0.299 * color.R + 0.587 * color.G + 0.114 * color.B
End Function

''' <summary>
''' Converts HSL to RGB, taking hue in degrees as Color.GetHue returns it. v is the largest channel,
''' m the smallest, and the sextant picks which channel rises or falls. Example: hue 120, saturation
''' 1 and lightness 0.5 give v 1, m 0 and sextant 2, which is pure green. Zero saturation makes v
''' equal m, so the result is grey.
''' </summary>
Shared Function GetColor(hue As Single, saturation As Single, lightness As Single) As Color
    If lightness < 0 Then lightness = 0 Else If lightness > 1 Then lightness = 1
    Dim r As Single = lightness
    Dim g As Single = lightness
    Dim b As Single = lightness
    Dim v As Single = If(lightness <= 0.5F, lightness * (1.0F + saturation), lightness + saturation - lightness * saturation)
    If v > 0 Then
        hue /= 60.0F
        Dim m As Single = lightness + lightness - v
        Dim sv As Single = (v - m) / v
        Dim sextant As Integer = CInt(Truncate(hue))
        Dim fract As Single = v * sv * (hue - sextant)
        Dim mid1 As Single = m + fract
        Dim mid2 As Single = v - fract
        Select Case sextant
            Case 0 : r = v : g = mid1 : b = m
            Case 1 : r = mid2 : g = v : b = m
            Case 2 : r = m : g = v : b = mid1
            Case 3 : r = m : g = mid2 : b = v
            Case 4 : r = mid1 : g = m : b = v
            Case 5 : r = v : g = m : b = mid2
        End Select
    End If
    Return Color.FromArgb(CInt(r * 255.0F), CInt(g * 255.0F), CInt(b * 255.0F))
End Function
End Structure
