' Holds one color scheme each for a button's normal, hover and pressed looks.
Partial Class ThemeDefinitions
    Public Structure ButtonStyle
        Public NormalStyle, HoverStyle, PressedStyle As ColorScheme
    End Structure
End Class
