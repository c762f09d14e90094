' A flat set of colors and a few schemes for menu items, captions, separators, disabled items and
' the menu edge. The palette constructor copies part of it from MenuItemStyle.
Partial Class ThemeDefinitions
    Public Structure MenuColors
        Public ItemBackColor, ItemBorderColor, ItemFaceColor, ItemHoverColor, ItemPressColor, ItemDisabledColor As Color
        Public ItemLayoutStyle As ColorScheme
        Public ItemTextColor, ItemIconColor, ItemGlowColor, ItemShadowColor, ItemAltBackColor As Color
        Public ItemCaptionStyle, ItemCaptionAltStyle As ColorScheme
        Public SeparatorTextColor, SeparatorLineColor, DisabledTextColor, DisabledIconColor As Color
        Public MenuEdgeStyle As ColorScheme
    End Structure
End Class
