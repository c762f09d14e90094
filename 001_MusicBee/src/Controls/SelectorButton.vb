' A custom-drawn button that adds three short vertical marks near its bottom edge on top of the
' normal button painting. Both constructors turn off the native child and force opaque painting
' with zero padding. The parameterless one sizes itself to the icon width and the default font
' height plus 2; the other takes explicit bounds.
Namespace Controls
NotInheritable Class SelectorButton
    Inherits Button

    Public Sub New()
        SetStyle(ControlStyles.Opaque, True)
        MyBase.Colors = Settings.CurrentTheme.Colors.Controls.Button
        DisableNativeButton = True
        Padding = New Padding(0)
        MyBase.Size = New Drawing.Size(Display.IconSize, Display.DefaultFontHeight + 2)
    End Sub

    Public Sub New(buttonBounds As Drawing.Rectangle)
        SetStyle(ControlStyles.Opaque, True)
        MyBase.Colors = Settings.CurrentTheme.Colors.Controls.Button
        DisableNativeButton = True
        Padding = New Padding(0)
        MyBase.Bounds = buttonBounds
    End Sub

    Protected Overrides Sub OnPaint(e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)
        ' The marks run from 5 to 3 font-scaled units above the bottom edge. Their colour follows
        ' the base rule: the highlight fore colour on hover when the theme sets a highlight back
        ' colour, otherwise the default fore colour.
        Dim lineTop As Single = Height - Display.GetFontScaledHeight(5), lineBottom As Single = Height - Display.GetFontScaledHeight(3)
        Dim fg As Drawing.Color
        If displayState = ButtonState.MouseOver AndAlso Not Settings.CurrentTheme.Colors.Controls.Button.Highlight.BackColor.IsEmpty Then
            fg = Settings.CurrentTheme.Colors.Controls.Button.Highlight.ForeColor
        Else
            fg = Settings.CurrentTheme.Colors.Controls.Button.Default.ForeColor
        End If
        ' The pen width scales with DPI; at a DpiScale of 1.5 it is 1.8 × 1.5 = 2.7.
        Using p As New Drawing.Pen(fg, 1.8F * Display.DpiScale)
            e.Graphics.DrawLine(p, Display.DpiScaledPx(4), lineTop, Display.DpiScaledPx(4), lineBottom)
            e.Graphics.DrawLine(p, Display.DpiScaledPx(8), lineTop, Display.DpiScaledPx(8), lineBottom)
            e.Graphics.DrawLine(p, Display.DpiScaledPx(12), lineTop, Display.DpiScaledPx(12), lineBottom)
        End Using
    End Sub
End Class
End Namespace
