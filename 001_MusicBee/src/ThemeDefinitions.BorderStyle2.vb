' Holds the title and title-glow color schemes, plus a plain title color.
Partial Class ThemeDefinitions
    Public Structure BorderStyle2
        Public TitleStyle, TitleGlowStyle As ColorScheme
        Public TitleColor As Color
    End Structure
End Class
