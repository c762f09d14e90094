' Pairs a FrameStyle with a tab fill scheme, per-state colors and text schemes. ThemePalette keeps
' an array of these.
Partial Class ThemeDefinitions
    Public Structure TabStyle
        Public FrameSet As FrameStyle
        Public TabFillStyle As ColorScheme
        Public TabBaseColor, TabHoverColor, TabPressedColor, TabDisabledColor, TabCheckedColor As Color
        Public TabIconStyle As ColorScheme
        Public TabIconColor As Color
        Public TabLabelStyle, TabHintStyle, TabFooterTextStyle As ColorScheme
    End Structure
End Class
