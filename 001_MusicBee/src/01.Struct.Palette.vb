' Defines a color palette for owner-drawn controls and the color math that goes with it.
' ColorScheme holds border, fill, gradient-end, accent (text) and hover colors and paints
' backgrounds, borders, lines, polygons and text with them. The drawing helpers pick a color
' through GetRoleColor, and text is drawn in an opaque color that ScaleColor mixes toward
' BackColor after ScaleAlpha adjusts the opacity using BarImageRenderer.DisplayConfig.xxr. Shared
' helpers do linear blends, HSL conversion, brightness shifts, and luma and contrast measures.
' ColorSchemeSet groups five schemes and selects one by an ArtworkRenderer state value.
Imports System.Drawing.Drawing2D

''' <summary>
''' A value type, so methods that reassign fields, such as BlendTranslucent and DarkenAccents,
''' change only the copy they are called on.
''' </summary>
Friend Structure ColorScheme
    Public BorderColor As Color 'Border
    Public BackColor As Color 'Fill
    Public GradientEndColor As Color 'GradientFill
    Public GradientStyle As GradientMode 'GradientMode
    Public AccentColor As Color 'Text
    ''' <summary>
    ''' Neither constructor sets this, so it stays at the default Color (Color.Empty, alpha 0) until
    ''' assigned.
    ''' </summary>
    Public HoverColor As Color

    ''' <summary>
    ''' The fill is used for both gradient ends, so FillBackground takes its solid-brush branch for
    ''' a scheme built this way.
    ''' </summary>
    Public Sub New(ByVal border As Color, ByVal text As Color, ByVal fill As Color)
        Me.BorderColor = border
        Me.BackColor = fill
        Me.GradientEndColor = fill
        Me.GradientStyle = GradientMode.None
        Me.AccentColor = text
    End Sub
    ''' <summary>
    ''' Text comes first here, and the border color also serves as both fill ends.
    ''' </summary>
    Public Sub New(ByVal text As Color, ByVal border As Color)
        Me.BorderColor = border
        Me.BackColor = border
        Me.GradientEndColor = border
        Me.GradientStyle = GradientMode.None
        Me.AccentColor = text
    End Sub

    ''' <summary>
    ''' Maps opacity 0..1 to alpha 0..255. CInt rounds half to even, so 0.5 gives 127.5, which
    ''' rounds to 128. Values outside 0..1 give an alpha out of range, and FromArgb then throws
    ''' ArgumentException.
    ''' </summary>
    Public Function BackColorAt(ByVal opacity As Double) As Color
        Return Color.FromArgb(CInt(255 * opacity), Me.BackColor)
    End Function
    Public Function GradientEndAt(ByVal opacity As Double) As Color
        Return Color.FromArgb(CInt(255 * opacity), Me.GradientEndColor)
    End Function
    Public Function BorderColorAt(ByVal opacity As Double) As Color
        Return Color.FromArgb(CInt(255 * opacity), Me.BorderColor)
    End Function
    Public Function AccentColorAt(ByVal opacity As Double) As Color
        Return Color.FromArgb(CInt(255 * opacity), Me.AccentColor)
    End Function
    Public Function HoverColorAt(ByVal opacity As Double) As Color
        Return Color.FromArgb(CInt(255 * opacity), Me.HoverColor)
    End Function
    ''' <summary>
    ''' Mixes each channel linearly and returns an opaque color. For example, accent red 255 over
    ''' back red 0 at 0.6 gives 153.
    ''' </summary>
    Public Function BlendWithBack(ByVal opacity As Double) As Color
        Return Color.FromArgb(CInt(Me.AccentColor.R * opacity + Me.BackColor.R * (1 - opacity)), CInt(Me.AccentColor.G * opacity + Me.BackColor.G * (1 - opacity)), CInt(Me.AccentColor.B * opacity + Me.BackColor.B * (1 - opacity)))
    End Function
    ''' <summary>
    ''' The background is taken as 25% BackColor plus 75% GradientEndColor. For example, back 0 and
    ''' end 200 give 150, and accent 255 at 0.5 gives 202.5, which rounds to 202.
    ''' </summary>
    Public Function BlendWithGradient(ByVal opacity As Double) As Color
        Return Color.FromArgb(CInt(Me.AccentColor.R * opacity + (Me.BackColor.R * 0.25 + Me.GradientEndColor.R * 0.75) * (1 - opacity)), CInt(Me.AccentColor.G * opacity + (Me.BackColor.G * 0.25 + Me.GradientEndColor.G * 0.75) * (1 - opacity)), CInt(Me.AccentColor.B * opacity + (Me.BackColor.B * 0.25 + Me.GradientEndColor.B * 0.75) * (1 - opacity)))
    End Function
    Public Function ScaleColor(ByVal opacity As Double) As Color
        ' Both ends return the plain accent, and only values strictly between 0 and 1 are mixed
        ' toward BackColor.
        If opacity <= 0 OrElse opacity >= 1 Then Return Me.AccentColor
        Return Me.BlendWithBack(opacity)
    End Function
    Public Function FadeColor(ByVal opacity As Double) As Color
        ' Apart from this zero case, the result equals ScaleColor(ScaleAlpha(opacity)).
        If opacity = 0 Then Return Me.AccentColor
        Return Me.ScaleColor(opacity + BarImageRenderer.DisplayConfig.xxr * (1 - opacity))
    End Function

    Public Function HasGradient() As Boolean
        Return Me.GradientStyle
    End Function
    Public Function IsDarkRole(ByVal role As ColorRole) As Boolean
        ' GetBrightness is HSL lightness, so (60,60,60) at about 0.235 counts as dark and
        ' (64,64,64) at about 0.251 does not.
        Return Me.GetRoleColor(role).GetBrightness < 0.25
    End Function
    Public Shared Function IsDark(ByVal color As Color) As Boolean
        Return color.GetBrightness < 0.25
    End Function

    Private Function GetLinearMode() As LinearGradientMode
        Select Case Me.GradientStyle
            Case GradientMode.Horizontal
                Return LinearGradientMode.Horizontal
            Case GradientMode.ForwardDiagonal
                Return LinearGradientMode.ForwardDiagonal
            ' Every other style, including None, falls back to Vertical.
            Case Else
                Return LinearGradientMode.Vertical
        End Select
    End Function

    ''' <summary>
    ''' Flattens translucent colors onto base, using each color's alpha/255 as its own weight. Blend
    ''' also mixes alpha, so a back alpha of 128 over an opaque base gives about 191, not 255.
    ''' </summary>
    Public Sub BlendTranslucent(ByVal base As Color)
        ' GradientEndColor is flattened only when BackColor itself is translucent.
        If Me.BackColor.A < 255 Then
            Me.BackColor = Blend(Me.BackColor, base, Me.BackColor.A / CDbl(255))
            Me.GradientEndColor = Blend(Me.GradientEndColor, base, Me.GradientEndColor.A / CDbl(255))
        End If
        If Me.BorderColor.A < 255 Then Me.BorderColor = Blend(Me.BorderColor, base, Me.BorderColor.A / CDbl(255))
    End Sub
    Public Sub FillBackground(ByVal g As Graphics, ByVal paint As Rectangle)
        ' An empty rectangle returns early because LinearGradientBrush rejects a zero-size
        ' rectangle.
        If paint.Width <= 0 OrElse paint.Height <= 0 Then Return
        ' A gradient brush is built only when a style is set and the two ends differ.
        If Me.GradientStyle = GradientMode.None OrElse Me.BackColor.Equals(Me.GradientEndColor) Then
            Using br As SolidBrush = New SolidBrush(Me.BackColor)
                g.FillRectangle(br, paint)
            End Using
        Else 'gradient fill
            Dim po As PixelOffsetMode = g.PixelOffsetMode
            ' A half-pixel offset is used unless the area starts at the top row. The saved mode is
            ' put back afterwards, so the caller's Graphics is left as it was.
            g.PixelOffsetMode = If(paint.Y = 0, PixelOffsetMode.None, PixelOffsetMode.Half)
            Using brush As LinearGradientBrush = New LinearGradientBrush(paint, Me.BackColor, Me.GradientEndColor, Me.GetLinearMode())
                g.FillRectangle(brush, paint)
            End Using
            g.PixelOffsetMode = po
        End If
    End Sub
    Public Sub DrawBorder(ByVal g As Graphics, ByVal paint As Rectangle)
        ' ControlPaint.DrawBorder keeps the line inside the rectangle, while DrawOutline's
        ' DrawRectangle covers one extra pixel on the right and bottom.
        ControlPaint.DrawBorder(g, paint, Me.BorderColor, ButtonBorderStyle.Solid)
    End Sub
    Public Sub DrawOutline(ByVal g As Graphics, ByVal border As ColorRole, ByVal paint As Rectangle)
        Using pen As Pen = New Pen(Me.GetRoleColor(border))
            g.DrawRectangle(pen, paint)
        End Using
    End Sub
    Public Sub DrawLine(ByVal g As Graphics, ByVal border As ColorRole, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer)
        Using pen As Pen = New Pen(Me.GetRoleColor(border))
            g.DrawLine(pen, x1, y1, x2, y2)
        End Using
    End Sub
    Public Sub FillShape(ByVal g As Graphics, ByVal color As ColorRole, ByVal points() As PointF)
        Using brush As SolidBrush = New SolidBrush(Me.GetRoleColor(color))
            g.FillPolygon(brush, points)
        End Using
    End Sub


    ' Text Rendering for Owner Draw Controls
    Public Sub DrawText(ByVal g As Graphics, ByVal text As String, ByVal font As Font, ByVal pointPixel As Point, ByVal format As TextFlags)
        ' NoPrefix keeps '&' literal. A TextFlags value other than these three draws nothing.
        Select Case format
            Case TextFlags.Normal
                TextRenderer.DrawText(g, text, font, pointPixel, Me.AccentColor, TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding)
            Case TextFlags.FitToWidth
                TextRenderer.DrawText(g, text, font, pointPixel, Me.AccentColor, TextFormatFlags.NoPrefix)
            Case TextFlags.LeftAndRightPadding
                TextRenderer.DrawText(g, text, font, pointPixel, Me.AccentColor, TextFormatFlags.NoPrefix Or TextFormatFlags.LeftAndRightPadding)
        End Select
    End Sub
    Public Sub DrawAlignedText(ByVal g As Graphics, ByVal text As String, ByVal font As Font, ByVal paint As Rectangle, ByVal halign As HorizontalAlignment, ByVal textMode As TextFlags, ByVal escape As TextTrimming, ByVal opacity As Double)
        ' The opacity is folded into an opaque color mixed toward BackColor, not into an alpha.
        ' Unlike the other overload, this one does not return early on empty text.
        TextRenderHelper.DrawText(g, text, font, Me.ScaleColor(ScaleAlpha(opacity)), paint, halign, textMode, escape)
    End Sub
    Public Sub DrawAlignedText(ByVal g As Graphics, ByVal text As String, ByVal font As Font, ByVal paint As Rectangle, ByVal align As ContentAlignment, ByVal textMode As TextFlags, ByVal escape As TextTrimming, ByVal opacity As Double)
        If String.IsNullOrEmpty(text) Then Return
        TextRenderHelper.DrawText(g, text, font, Me.ScaleColor(ScaleAlpha(opacity)), paint, align, textMode, escape)
    End Sub
    Public Shared Function ScaleAlpha(ByVal opacity As Double) As Double
        ' Moves opacity toward 1 by the fraction xxr of the remaining gap; for example, with xxr
        ' at 0.5, an opacity of 0.4 becomes 0.7.
        Return opacity + BarImageRenderer.DisplayConfig.xxr * (1 - opacity)
    End Function
    Public Shared Function Blend(ByVal color1 As Color, ByVal color2 As Color, ByVal ratio As Double) As Color
        ' ratio is the weight of color1, and values at or beyond either end return one input
        ' unchanged. For example, Blend(White, Black, 0.25) gives channels of 63.75, which round
        ' to 64, with alpha 255.
        If ratio >= 1 Then
            Return color1
        ElseIf ratio <= 0 Then
            Return color2
        End If
        Dim aValue As Integer = color1.A, bValue As Integer = color2.A
        Return Color.FromArgb(CInt(aValue * ratio + bValue * (1 - ratio)), CInt(color1.R * ratio + color2.R * (1 - ratio)), CInt(color1.G * ratio + color2.G * (1 - ratio)), CInt(color1.B * ratio + color2.B * (1 - ratio))) 'faster to calculate inline than call to System.Drawing.Color.Mix
    End Function
    Public Shared Function BlendOpaque(ByVal color1 As Color, ByVal color2 As Color, ByVal ratio As Double) As Color
        ' Alpha is forced to 255 and ratio is not clamped, so a ratio outside 0..1 can push a
        ' channel out of range and make FromArgb throw.
        Return Color.FromArgb(255, CInt(color1.R * ratio + color2.R * (1 - ratio)), CInt(color1.G * ratio + color2.G * (1 - ratio)), CInt(color1.B * ratio + color2.B * (1 - ratio)))
    End Function

    'color & brightness util functions
    Public Shared Function ToLightTone(ByVal color As Color) As Color
        ' The result is always opaque, and each channel is lightened on its own.
        Return Color.FromArgb(LightenChannel(CInt(color.R)), LightenChannel(CInt(color.G)), LightenChannel(CInt(color.B)))
    End Function
    ''' <summary>
    ''' Adds 76 minus 19 for each band of (channel + 32) \ 64, so dark channels gain most: 0→76,
    ''' 100→138, 200→219. Above 223 the value drops instead, so 224→205.
    ''' </summary>
    Private Shared Function LightenChannel(ByVal channel As Integer) As Integer
        If channel > 223 Then Return channel - (76 - (((channel + &H20) \ &H40) * 19)) - 19
        Return channel + 76 - (((channel + &H20) \ &H40) * 19)
    End Function
    Public Shared Function ToDarkTone(ByVal color As Color) As Color
        Dim v As Color
        ' The branch is chosen by the red channel alone. The chosen tone is then weighted one
        ' third against two thirds of the original, so (200,200,200) becomes 143 and then (143 +
        ' 400) \ 3 = 181.
        If color.R < 128 Then
            v = ToLightTone(color)
        Else
            v = Color.FromArgb(DarkenChannel(CInt(color.R)), DarkenChannel(CInt(color.G)), DarkenChannel(CInt(color.B)))
        End If
        Return Color.FromArgb(CInt((v.R + color.R * 2) \ 3), CInt((v.G + color.G * 2) \ 3), CInt((v.B + color.B * 2) \ 3))
    End Function
    Private Shared Function DarkenChannel(ByVal channel As Integer) As Integer
        ' Mirrors LightenChannel around 255, so 200 maps to 255 − LightenChannel(55) = 255 − 112 =
        ' 143.
        Return &HFF - LightenChannel(&HFF - channel)
    End Function

    Public Shared Function FromRgbClamped(ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer) As Color
        ' Each channel is clamped to 0..255 so FromArgb cannot throw; (300,-5,128) gives
        ' (255,0,128).
        If red < 0 Then
            red = 0
        ElseIf red > &HFF Then
            red = &HFF
        End If
        If green < 0 Then
            green = 0
        ElseIf green > &HFF Then
            green = &HFF
        End If
        If blue < 0 Then
            blue = 0
        ElseIf blue > &HFF Then
            blue = &HFF
        End If
        Return Color.FromArgb(red, green, blue)
    End Function

#Region "gui color transforms"

    ''' <summary>
    ''' A role not listed here yields Color.Empty. The outline, line, polygon and IsDarkRole helpers
    ''' all pick their color here.
    ''' </summary>
    Private Function GetRoleColor(ByVal border As ColorRole) As Color
        Select Case border
            Case ColorRole.Text
                Return Me.AccentColor
            Case ColorRole.TextSelected
                Return Me.HoverColor
            Case ColorRole.GradientFill
                Return Me.BackColor
            Case ColorRole.GradientFillSecondary
                Return Me.GradientEndColor
            Case ColorRole.Border
                Return Me.BorderColor
        End Select
        Return Color.Empty
    End Function

    Public Sub DarkenAccents()
        ' Only opaque colors change. With a negative change, ShiftBrightness pushes lightness away
        ' from the middle, so 0.6 becomes 0.68 and 0.3 becomes 0.22.
        If Me.AccentColor.A = &HFF Then Me.AccentColor = ShiftBrightness(Me.AccentColor, -0.08F)
        If Me.HoverColor.A = &HFF Then Me.HoverColor = ShiftBrightness(Me.HoverColor, -0.06F)
    End Sub

    Public Shared Function ShiftBrightness(ByVal color As Color, ByVal change As Single) As Color
        Dim v As Single = color.GetBrightness
        ' Hue and saturation are kept. A positive change pulls lightness toward the middle, above
        ' 0.45 downward and otherwise upward, and FromHsl clamps the result to 0..1.
        Return FromHsl(color.GetHue, color.GetSaturation, v + If(v > 0.45, -change, change))
    End Function
    Public Shared Function ShiftBrightnessTowards(ByVal color As Color, ByVal [with] As Color, ByVal change As Single) As Color
        ' The direction follows the reference color: a dark [with] lowers lightness and a light
        ' one raises it.
        Dim v As Single = color.GetBrightness + If([with].GetBrightness < 0.5, -change, change)
        If v < 0 Then
            v = 0
        ElseIf v > 1 Then
            v = 1
        End If
        Return FromHsl(color.GetHue, color.GetSaturation, v)
    End Function
    Public Shared Function ShiftBrightnessDefault(ByVal color As Color) As Color
        Dim v As Single = color.GetBrightness
        ' Lightness above 0.3 drops by 0.075, above 0.04 it rises by 0.1, and otherwise it rises
        ' by 0.125.
        Return FromHsl(color.GetHue, color.GetSaturation, v + If(v > 0.3, -0.075F, If(v > 0.04, 0.1F, 0.125F)))
    End Function

    Public Shared Function MakeReadableOnLight(ByVal color As Color) As Color
        ' The contrast gray is 128 or more exactly when luma is at most half of 255, so dark
        ' colors return unchanged. Lighter ones are darkened in 0.02 lightness steps from at most
        ' 0.55 until they become dark.
        If GetContrastGray(color).R >= 128 Then Return color
        Dim hue As Single = color.GetHue, sat As Single = color.GetSaturation, br As Single = color.GetBrightness
        If br > 0.55F Then br = 0.55F 'must be darker if already very bright
        Do
            br -= 0.02F
            color = FromHsl(hue, sat, br)
            If GetContrastGray(color).R > 128 Then Return color
        Loop
    End Function
    Public Shared Function GetContrastGray(ByVal color As Color) As Color
        ' v is inverted luma from 0 to 1. Light colors map to grays 0..75 and dark ones to
        ' 180..255; white gives 75, black gives 180, and luma of exactly half gives 255.
        Dim v As Double = 1 - (0.299 * color.R + 0.587 * color.G + 0.114 * color.B) / 255
        Dim vv As Integer = CInt(If(v < 0.5, 150 * (1 - v) - 75, 150 * (1 - v) + 180))
        Return Color.FromArgb(vv, vv, vv)
    End Function
    Public Shared Function GetShadowGray(ByVal color As Color) As Color
        Dim tc As Color = GetContrastGray(color)
        Dim v As Integer
        ' Pushes the contrast gray 30 further from the middle, clamped to 0..255, so white gives
        ' 75→45 and black gives 180→210.
        If tc.R < 90 Then
            v = tc.R - 30
            If v < 0 Then v = 0
        Else
            v = tc.R + 30
            If v > 255 Then v = 255
        End If
        Return Color.FromArgb(v, v, v)
    End Function
    Public Shared Function GetContrastRatio(ByVal color1 As Double, ByVal color2 As Double) As Double
        ' Takes luma on the 0–1 scale. Black against white gives 1.05 / 0.05 = 21.
        If color1 > color2 Then Return (color1 + 0.05) / (color2 + 0.05)
        Return (color2 + 0.05) / (color1 + 0.05)
    End Function
    Public Shared Function GetContrastRatioOfColors(ByVal color1 As Color, ByVal color2 As Color) As Double
        ' Luma is scaled to 0..1 first. White against (128,128,128) gives 1.05 / 0.552 ≈ 1.90.
        Dim b1 As Double = GetLuma(color1) / 255, b2 As Double = GetLuma(color2) / 255
        Return GetContrastRatio(b1, b2)
    End Function
    Public Shared Function GetLuma(ByVal color As Color) As Double
        ' The weights sum to 1, so the result stays within 0..255.
        Return 0.299 * color.R + 0.587 * color.G + 0.114 * color.B
    End Function

    ''' <summary>
    ''' Converts HSL to RGB. Saturation 0 makes q equal p, which gives gray, and lightness 0 makes q
    ''' zero, which skips to black.
    ''' </summary>
    Public Shared Function FromHsl(ByVal hue As Single, ByVal sat As Single, ByVal br As Single) As Color 'input: 0<=hue<=360, 0<=sat<=1, 0<=br<=1
        If br < 0 Then
            br = 0
        ElseIf br > 1 Then
            br = 1
        End If
        Dim r As Single = br, g As Single = br, b As Single = br
        Dim q, p, f, t, up, down As Single
        Dim i As Integer
        If br <= 0.5 Then
            q = br * (1 + sat)
        Else
            q = br + sat - br * sat
        End If
        If q > 0 Then
            hue /= 60
            p = br + br - q
            f = (q - p) / q
            ' i is the 60-degree sextant of the hue, and t grows across it. For example, hue 120,
            ' sat 1 and br 0.5 give q=1, p=0, i=2 and t=0, so the result is (0,255,0).
            i = CInt(Math.Truncate(hue))
            t = q * f * (hue - i)
            up = p + t
            down = q - t
            Select Case i
                Case 0
                    r = q : g = up : b = p
                Case 1
                    r = down : g = q : b = p
                Case 2
                    r = p : g = q : b = up
                Case 3
                    r = p : g = down : b = q
                Case 4
                    r = up : g = p : b = q
                Case 5
                    r = q : g = p : b = down
            End Select
        End If
        Return Color.FromArgb(CInt(r * &HFF), CInt(g * &HFF), CInt(b * &HFF))
    End Function

#End Region

End Structure

''' <summary>
''' Holds one scheme per interaction state, indexed by an ArtworkRenderer value.
''' </summary>
Friend Structure ColorSchemeSet
    Public Normal As ColorScheme
    Public Hovered As ColorScheme
    Public Disabled As ColorScheme
    Public Pressed As ColorScheme
    Public Selected As ColorScheme

    Default Public Property Item(ByVal state As ArtworkRenderer) As ColorScheme
        Get
            Select Case state
                Case ArtworkRenderer.Normal : Return Me.Normal
                Case ArtworkRenderer.Disabled : Return Me.Disabled
                Case ArtworkRenderer.Hovered : Return Me.Hovered
                Case ArtworkRenderer.Pressed : Return Me.Pressed
                Case ArtworkRenderer.Selected : Return Me.Selected
                ' Reading with an unlisted state falls back to Normal.
                Case Else : Return Me.Normal
            End Select
        End Get
        Set(ByVal value As ColorScheme)
            Select Case state
                Case ArtworkRenderer.Normal : Me.Normal = value
                Case ArtworkRenderer.Disabled : Me.Disabled = value
                Case ArtworkRenderer.Hovered : Me.Hovered = value
                Case ArtworkRenderer.Pressed : Me.Pressed = value
                Case ArtworkRenderer.Selected : Me.Selected = value
                Case Else
                    ' Writing with an unlisted state assigns the same scheme to all five states at
                    ' once.
                    Me.Normal = value : Me.Disabled = value : Me.Hovered = value : Me.Pressed = value : Me.Selected = value
            End Select
        End Set
    End Property
End Structure
