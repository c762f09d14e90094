' Describes a panel-like surface: body and border schemes, frame and edge sets, caption schemes,
' and success, warning and error colors. The palette builds PanelStyle first, then copies it whole
' to LinkStyle and overrides a few fields.
Partial Class ThemeDefinitions
    Public Structure MenuStyle
        Public BodyStyle, BodyAltStyle As ColorScheme
        Public BodyColor As Color
        Public BorderStyleSet As ColorScheme
        Public ShadowStyle, HighlightStyle As ColorScheme
        Public GlowStyle, AccentStyle As ColorScheme
        Public BodyFrame, BodyEdge As ColorSchemeSet
        Public CaptionStyle As ColorScheme
        Public CaptionColor As Color
        Public CaptionBorderStyle, CaptionGlowStyle, CaptionHighlightStyle As ColorScheme
        Public CaptionAltColor, SeparatorColor, BorderAltColor, SuccessColor, WarningColor, ErrorColor As Color
        Public StatusIconStyle, StatusLabelStyle As ColorScheme
    End Structure
End Class
