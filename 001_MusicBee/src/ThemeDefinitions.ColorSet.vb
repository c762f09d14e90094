' Bundles a fill scheme, an edge scheme and a frame set. ApplyColors recolors the bundle from two
' colors. The back color fills the edge and fill backs and their gradient ends. The fore color
' goes to the fill border and accent, and to every color of the frame's normal state.
Partial Class ThemeDefinitions
    Public Structure ColorSet
        Public FillStyle As ColorScheme
        Public EdgeStyle As ColorScheme
        Public FrameStyle As ColorSchemeSet

        Public Sub ApplyColors(backColor As Color, foreColor As Color)
            Me.EdgeStyle.BackColor = backColor
            Me.EdgeStyle.GradientEndColor = backColor
            Me.FillStyle.BackColor = backColor
            Me.FillStyle.GradientEndColor = backColor
            Me.FillStyle.BorderColor = foreColor
            Me.FillStyle.AccentColor = foreColor
            Me.FrameStyle.Normal.BorderColor = foreColor
            Me.FrameStyle.Normal.BackColor = foreColor
            Me.FrameStyle.Normal.GradientEndColor = foreColor
        End Sub
    End Structure
End Class
