' Outer, inner and focus frame sets plus a fill scheme, a color and state colors.
Partial Class ThemeDefinitions
    Public Structure FrameStyle
        Public OuterFrame, InnerFrame, FocusFrame As ColorSchemeSet
        Public FrameFill As ColorScheme
        Public FrameColor As Color
        Public FrameStates As ColorSet
    End Structure
End Class
