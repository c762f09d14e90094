' Declares the fields of ThemePalette, which its constructor fills. They are plain colors, color
' schemes and sets, and the composite style structures defined in this class. Because those
' composites are structures, assigning one to another copies the structure as it is at that
' moment. ToolbarStyles is a ToolbarTheme class reference that stays Nothing until the constructor
' creates it. The enclosing class is Friend, so it is visible only inside its assembly.
Partial Friend NotInheritable Class ThemeDefinitions
    Partial Public NotInheritable Class ThemePalette
        Public BackgroundColor As Color
        Public BorderColor As Color
        Public BaseStyle As ColorScheme
        Public LightFill As Color
        Public LightFillAlt As Color
        Public MenuItemStyle As ButtonStyle
        ''' <summary>
        ''' The constructor fills this as a copy of MenuItemStyle.
        ''' </summary>
        Public MenuSelectedStyle As ButtonStyle
        Public MenuHeaderStyle As ColorScheme
        Public MenuFooterStyle As ColorScheme
        Public MenuBackColor As Color
        Public MenuBorderColor As Color
        Public ToolStripStyle As ColorScheme
        Public ToolStripHoverStyle As ColorScheme
        Public ToolStripBackColor As Color
        Public ToolStripBorderColor As Color
        ''' <summary>
        ''' This is the source for ListViewStyles, TreeViewStyles, BarButtonStyle and the focused
        ''' and active frames, so its fields must be set before those copies are taken.
        ''' </summary>
        Public ControlStyles As ControlStyle
        Public ControlBackColor As Color
        Public ControlStateColors As ColorSet
        Public ButtonStates As ControlStates
        Public CheckedButtonStates As ControlStates
        ''' <summary>
        ''' HasTextBoxBackColor tests only its inner normal back color. DarkenFrameAccents changes
        ''' its inner and focus normal schemes.
        ''' </summary>
        Public TextBoxFrame As FrameStyle
        Public FocusedTextBoxFrame As FrameStyle
        ''' <summary>
        ''' The upper bound is 5, so this holds six entries, indices 0 to 5; the constructor fills
        ''' only 0, 1 and 2.
        ''' </summary>
        Public TabStyles(5) As TabStyle
        Public TabHeaderStyle As ColorSchemeSet
        Public ComboFrame As FrameStyle
        Public ComboArrowStyle As ColorScheme
        Public ComboDropStyle As ColorScheme
        Public ScrollThumbStyle As ColorScheme
        Public ScrollTrackStyle As ColorScheme
        Public ScrollArrowStyle As ColorScheme
        Public ScrollBackColor As Color
        Public ProgressBarStyle As ColorScheme
        Public ProgressBackColor As Color
        Public SliderStyle As ColorScheme
        Public SliderThumbStyle As ColorSchemeSet
        Public SliderColors As ColorSet
        Public ListViewStyles As ControlStyle
        Public ListHeaderStyle As ColorScheme
        Public ListColors As ColorSet
        Public TreeViewStyles As ControlStyle
        Public TreeColors As ColorSet
        Public TreeNodeStyle As ColorScheme
        Public TreeBackColor As Color
        Public TreeLineColor As Color
        Public TreeIconStyle As ColorScheme
        Public TreeExpandStyle As ColorSchemeSet
        Public GridHeaderStyle As ColorScheme
        Public GridCellStyle As ColorSchemeSet
        Public GridRowStyle As ColorScheme
        Public IsCompact As Boolean = False
        Public GridColors As ColorSet
        Public GridBackColor As Color
        Public GridLineColor As Color
        Public GridSelectColor As Color
        Public StatusBarStyle As ColorScheme
        Public StatusTextStyle As ColorScheme
        Public TitleBarStyle As BorderStyle2
        Public TooltipStyle As TipStyle
        Public PanelStyle As MenuStyle
        Public InactivePanelStyle As MenuStyle
        Public DialogStyle As MenuStyle
        Public DialogTitleStyle As ColorScheme
        Public HeaderStyle As MenuStyle
        Public HeaderTextStyle As ColorScheme
        Public FooterStyle As ColorScheme
        ''' <summary>
        ''' Copied from PanelStyle in the constructor, then partly overridden.
        ''' </summary>
        Public LinkStyle As MenuStyle
        Public LinkTextStyle As ColorScheme
        Public CheckBoxFrame As FrameStyle
        Public RadioStyle As MenuStyle
        Public RadioMarkStyle As ColorSchemeSet
        Public BarButtonStyle As ColorScheme
        Public BarButtonHoverStyle As ColorScheme
        Public BarButtonPressStyle As ColorScheme
        Public BarButtonDisabledStyle As ColorScheme
        Public DisabledButtonMark As ColorSchemeSet
        Public ButtonTextColor As Color
        Public ButtonGlyphStyle As ColorScheme
        Public ButtonEdgeStyle As ColorScheme
        Public ButtonFaceStyle As ColorScheme
        Public HoverTextColor As Color
        Public PressedTextColor As Color
        ''' <summary>
        ''' This is a class reference and is Nothing until the constructor assigns a new
        ''' ToolbarTheme. Every ToolbarStyles write in the constructor depends on that assignment.
        ''' </summary>
        Public ToolbarStyles As ToolbarTheme
        Public MenuColorSet As MenuColors
        Public MenuSeparatorStyle As ColorScheme
        Public MenuSeparatorColor As Color
        Public MenuHighlightColor As Color
        Public MenuHighlightStyle As ColorScheme
        Public MenuIconColor As Color
        Public MenuIconMark As ColorSchemeSet
        Public MenuCheckMark As ColorSchemeSet
    End Class
End Class
