' Holds one ItemStyle for each visual state a control can show. Focus is kept as a single color
' scheme rather than a full ItemStyle.
Partial Class ThemeDefinitions
    Public Structure ControlStates
        Public NormalState As ItemStyle
        Public HoverState As ItemStyle
        Public PressedState As ItemStyle
        Public FocusStyle As ColorScheme
        Public DisabledState As ItemStyle
        Public CheckedState As ItemStyle
        Public IndeterminateState As ItemStyle
        Public SelectedState As ItemStyle
    End Structure
End Class
