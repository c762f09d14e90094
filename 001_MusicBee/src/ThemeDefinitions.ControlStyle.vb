' Collects the schemes, frame sets and plain colors a themed control draws with in each state,
' with separate frame, edge and face sets for an active variant. The palette constructor fills one
' of these, then copies the whole structure into the list view and tree view styles.
Partial Class ThemeDefinitions
    Public Structure ControlStyle
        Public NormalFill As ColorScheme
        Public NormalFrame, NormalEdge As ColorSchemeSet
        Public NormalGlow, NormalShade As ColorScheme
        Public NormalColor, NormalAltColor As Color
        Public HoverFrame As ColorSchemeSet
        Public HoverStyle As ColorScheme
        Public PressedFrame, DisabledFrame As ColorSchemeSet
        Public CheckedStyle As ColorScheme
        Public CheckedColor As Color
        Public CheckedGlow As ColorScheme
        Public SelectedFrame As ColorSchemeSet
        Public SelectedStyle As ColorScheme
        Public SelectedColor As Color
        Public FocusedFrame As ColorSchemeSet
        Public StateColors As ColorSet
        Public ActiveFrame, ActiveEdge, ActiveFace As ColorSchemeSet
        Public ActiveStateColors As ColorSet
    End Structure
End Class
