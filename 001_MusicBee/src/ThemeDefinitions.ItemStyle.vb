' One state's look: face scheme and frame, two face colors, and edge glow and shade.
Partial Class ThemeDefinitions
    Public Structure ItemStyle
        Public FaceStyle As ColorScheme
        Public FaceFrame As ColorSchemeSet
        Public FaceColor As Color
        Public FaceAltColor As Color
        Public EdgeGlowStyle, EdgeShadeStyle As ColorScheme
    End Structure
End Class
