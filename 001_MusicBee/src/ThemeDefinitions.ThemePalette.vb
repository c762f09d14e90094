' Builds the default theme palette. The constructor fills the style structures section by section
' with fixed RGB values and system colors. Many styles are then made by copying one that is
' already finished and overriding a few fields, so the order of assignments decides what each copy
' receives. Two locally blended tones feed the hover, pressed and tab-frame backgrounds. Small
' helpers test whether the text box and combo frames carry a back color, and pick a button face
' alt color from the shared skin colors and the player dock setting. DarkenFrameAccents applies a
' darkening step to the normal schemes of several frames and to the grid row.
Partial Class ThemeDefinitions
    Partial Class ThemePalette
        ''' <summary>
        ''' Fields not written here keep their type defaults, so any Color never assigned stays
        ''' Color.Empty.
        ''' </summary>
        Public Sub New()
            ' This must come first. ToolbarStyles is a class-typed field and is Nothing until this
            ' line, so every ToolbarStyles write below would throw a NullReferenceException
            ' without it.
            Me.ToolbarStyles = New ToolbarTheme()

            Me.BackgroundColor = Color.White 'generic form background
            Me.BorderColor = Color.FromArgb(210, 210, 210) 'generic form border

            'toolbar
            Dim controlMidTone As Color = ColorScheme.Blend(SystemColors.ControlDark, SystemColors.Control, 0.5)
            ' Like controlMidTone above, this tone is blended from two system colors, here with
            ' factor 0.33. It becomes the gradient end of the pressed frame's normal state and of
            ' tab 0's outer frame.
            Dim controlLightTone As Color = ColorScheme.Blend(SystemColors.ControlLight, SystemColors.ControlLightLight, 0.33)

            'help balloon
            Me.LightFill = Color.FromArgb(250, 250, 250) : Me.LightFillAlt = Color.FromArgb(250, 250, 250)

            'menubar
            Me.MenuItemStyle.PressedStyle.BackColor = SystemColors.MenuBar : Me.MenuItemStyle.PressedStyle.AccentColor = SystemColors.MenuText
            ' This copies MenuItemStyle as it stands now, with only the pressed back and accent
            ' set. The normal and hover schemes of MenuItemStyle are assigned further down, after
            ' this copy.
            Me.MenuSelectedStyle = Me.MenuItemStyle
            ' Each channel is the integer mean of the menu bar color and (113, 111, 100),
            ' truncated by \. For example, a menu bar of (240, 240, 240) gives (353\2, 351\2,
            ' 340\2) = (176, 175, 170). Alpha is 255 because only three values are passed.
            Me.MenuHeaderStyle.BackColor = Color.FromArgb((SystemColors.MenuBar.R + 113) \ 2, (SystemColors.MenuBar.G + 111) \ 2, (SystemColors.MenuBar.B + 100) \ 2)
            ' The header gradient therefore runs from that midpoint to the pure (113, 111, 100)
            ' tone.
            Me.MenuHeaderStyle.GradientEndColor = Color.FromArgb(113, 111, 100)

            'generic object
            Me.ControlStyles.NormalFill.BorderColor = Color.WhiteSmoke : Me.ControlStyles.NormalFill.BackColor = Color.FromArgb(25, 25, 25) : Me.ControlStyles.NormalFill.AccentColor = Color.WhiteSmoke
            Me.ControlStyles.NormalFrame.Normal.BorderColor = Color.FromArgb(105, 105, 105) : Me.ControlStyles.NormalFrame.Normal.BackColor = Color.FromArgb(25, 25, 25) : Me.ControlStyles.NormalFrame.Normal.AccentColor = Color.WhiteSmoke
            ' Only the accent is set for the hovered state; its other colors are left as they are.
            Me.ControlStyles.NormalFrame.Hovered.AccentColor = Color.FromArgb(210, 210, 210)
            Me.ControlStyles.NormalFrame.Selected.BorderColor = Color.FromArgb(105, 105, 105) : Me.ControlStyles.NormalFrame.Selected.BackColor = Color.FromArgb(90, 90, 90) : Me.ControlStyles.NormalFrame.Selected.AccentColor = Color.WhiteSmoke
            ' The hover back is the blended controlMidTone, so it follows the system ControlDark
            ' and Control colors.
            Me.ControlStyles.HoverStyle.BorderColor = Color.FromArgb(113, 111, 100) : Me.ControlStyles.HoverStyle.AccentColor = Color.FromArgb(25, 25, 25) : Me.ControlStyles.HoverStyle.BackColor = controlMidTone
            Me.ControlStyles.PressedFrame.Normal.BorderColor = SystemColors.ControlDark : Me.ControlStyles.PressedFrame.Normal.AccentColor = SystemColors.ControlText : Me.ControlStyles.PressedFrame.Normal.BackColor = SystemColors.ControlLight : Me.ControlStyles.PressedFrame.Normal.GradientEndColor = controlLightTone
            ' FromArgb(alpha, color) keeps the RGB of the ThemedToolStrip color and sets alpha to
            ' 100 of 255, about 39% opacity.
            Me.ControlStyles.PressedFrame.Selected.BorderColor = Color.FromArgb(100, ThemedToolStrip.ButtonCheckedBorderColor)
            Me.ControlStyles.PressedFrame.Selected.BackColor = Color.FromArgb(100, ThemedToolStrip.ButtonCheckedColor)
            ' The pressed back gets the same alpha of 100, while its accent stays an opaque system
            ' color.
            Me.ControlStyles.PressedFrame.Pressed.BackColor = Color.FromArgb(100, ThemedToolStrip.ButtonPressedColor) : Me.ControlStyles.PressedFrame.Pressed.AccentColor = SystemColors.ControlDark
            ' Gradient start and end are both SystemColors.Control, so this scheme paints flat.
            ' BarButtonStyle copies it below.
            Me.ControlStyles.CheckedStyle.BorderColor = SystemColors.ControlDark : Me.ControlStyles.CheckedStyle.AccentColor = SystemColors.ControlText : Me.ControlStyles.CheckedStyle.BackColor = SystemColors.Control : Me.ControlStyles.CheckedStyle.GradientEndColor = SystemColors.Control
            ' The SelectedFrame states set here are later copied into FocusedFrame, ActiveFrame
            ' and the tab styles' inner frames, so they must be complete before those copies.
            Me.ControlStyles.SelectedFrame.Normal.BorderColor = Color.FromArgb(165, 165, 165) : Me.ControlStyles.SelectedFrame.Normal.BackColor = Color.FromArgb(250, 250, 250) : Me.ControlStyles.SelectedFrame.Normal.AccentColor = Color.Black
            Me.ControlStyles.SelectedFrame.Hovered.AccentColor = Color.Silver
            Me.ControlStyles.SelectedFrame.Disabled.AccentColor = Color.IndianRed
            ' The selected and pressed states take the system highlight and inactive caption
            ' colors, so they follow the user's system color settings.
            Me.ControlStyles.SelectedFrame.Selected.BackColor = SystemColors.Highlight : Me.ControlStyles.SelectedFrame.Selected.BorderColor = SystemColors.Highlight : Me.ControlStyles.SelectedFrame.Selected.AccentColor = SystemColors.HighlightText
            Me.ControlStyles.SelectedFrame.Pressed.BackColor = SystemColors.InactiveCaption : Me.ControlStyles.SelectedFrame.Pressed.BorderColor = SystemColors.InactiveCaption : Me.ControlStyles.SelectedFrame.Pressed.AccentColor = SystemColors.InactiveCaptionText
            ' SelectedStyle starts as a copy of the whole NormalFill scheme, then gets its own
            ' border color.
            Me.ControlStyles.SelectedStyle = Me.ControlStyles.NormalFill : Me.ControlStyles.SelectedStyle.BorderColor = Color.WhiteSmoke
            ' This is taken only after every SelectedFrame state above is set, so the focused
            ' frame receives all of them.
            Me.ControlStyles.FocusedFrame = Me.ControlStyles.SelectedFrame

            ' BarButtonStyle starts from CheckedStyle, then gets a light gray back, a gray border,
            ' a Flat gradient mode and a darker accent.
            Me.BarButtonStyle = Me.ControlStyles.CheckedStyle
            Me.BarButtonStyle.BackColor = Color.FromArgb(244, 244, 244) : Me.BarButtonStyle.BorderColor = Color.FromArgb(185, 185, 185) : Me.BarButtonStyle.GradientStyle = GradientMode.Flat
            Me.BarButtonStyle.AccentColor = Color.FromArgb(130, 130, 130)

            ' This is taken after BarButtonStyle's overrides, so it starts from that flat
            ' light-gray look; only its accent is changed next.
            Me.BarButtonDisabledStyle = Me.BarButtonStyle
            Me.BarButtonDisabledStyle.AccentColor = Color.FromArgb(150, 150, 150)

            ' ActiveFrame starts as a copy of the finished SelectedFrame. Each state's accent is
            ' then passed through ColorScheme.ToLightTone, and a HoverColor is added.
            Me.ControlStyles.ActiveFrame = Me.ControlStyles.SelectedFrame
            ' The normal state gets an explicit Color.Empty as HoverColor instead of a derived
            ' tone.
            Me.ControlStyles.ActiveFrame.Normal.AccentColor = ColorScheme.ToLightTone(Me.ControlStyles.ActiveFrame.Normal.AccentColor) : Me.ControlStyles.ActiveFrame.Normal.HoverColor = Color.Empty
            ' HoverColor is derived from SelectedFrame's selected back, which was set to
            ' SystemColors.Highlight above.
            Me.ControlStyles.ActiveFrame.Selected.AccentColor = ColorScheme.ToLightTone(Me.ControlStyles.ActiveFrame.Selected.AccentColor) : Me.ControlStyles.ActiveFrame.Selected.HoverColor = ColorScheme.ToLightTone(Me.ControlStyles.SelectedFrame.Selected.BackColor)
            ' The pressed hover is derived the same way, from SystemColors.InactiveCaption.
            Me.ControlStyles.ActiveFrame.Pressed.AccentColor = ColorScheme.ToLightTone(Me.ControlStyles.ActiveFrame.Pressed.AccentColor) : Me.ControlStyles.ActiveFrame.Pressed.HoverColor = ColorScheme.ToLightTone(Me.ControlStyles.SelectedFrame.Pressed.BackColor)
            ' ActiveFace is not copied from anything. Only these selected and pressed fields are
            ' written, and they reuse the same light tones as ActiveFrame.
            Me.ControlStyles.ActiveFace.Selected.AccentColor = Color.Empty : Me.ControlStyles.ActiveFace.Selected.HoverColor = ColorScheme.ToLightTone(Me.ControlStyles.SelectedFrame.Selected.BackColor)
            Me.ControlStyles.ActiveFace.Pressed.HoverColor = ColorScheme.ToLightTone(Me.ControlStyles.SelectedFrame.Pressed.BackColor)

            'tabcontrol (tracklist)
            Me.ButtonStates.NormalState.FaceStyle = Me.ControlStyles.NormalFill
            ' Back and gradient end are equal, so the normal face frame paints as a flat (100,
            ' 100, 100) with a lighter border and accent.
            Me.ButtonStates.NormalState.FaceFrame.Normal.BorderColor = Color.FromArgb(230, 230, 230) : Me.ButtonStates.NormalState.FaceFrame.Normal.AccentColor = Color.FromArgb(170, 170, 170) : Me.ButtonStates.NormalState.FaceFrame.Normal.BackColor = Color.FromArgb(100, 100, 100) : Me.ButtonStates.NormalState.FaceFrame.Normal.GradientEndColor = Color.FromArgb(100, 100, 100)
            ' The selected state uses the same dark (25, 25, 25) as ControlStyles.NormalFill,
            ' again as a flat fill.
            Me.ButtonStates.NormalState.FaceFrame.Selected.AccentColor = Color.WhiteSmoke : Me.ButtonStates.NormalState.FaceFrame.Selected.BackColor = Color.FromArgb(25, 25, 25) : Me.ButtonStates.NormalState.FaceFrame.Selected.GradientEndColor = Color.FromArgb(25, 25, 25) : Me.ButtonStates.NormalState.FaceFrame.Selected.BorderColor = Color.FromArgb(80, 80, 80)
            ' This is taken after both face frame states are set, so checked buttons start with
            ' the same frame as normal ones.
            Me.ButtonStates.CheckedState.FaceFrame = Me.ButtonStates.NormalState.FaceFrame

            'mini player rows
            Me.ListViewStyles = Me.ControlStyles : Me.ListViewStyles.SelectedFrame.Normal.AccentColor = Color.FromArgb(55, 55, 81) : Me.ListViewStyles.SelectedFrame.Selected.AccentColor = Color.FromArgb(55, 55, 81)
            ' Both the list view and tree view styles are whole copies of ControlStyles, taken
            ' after every ControlStyles field above is set. The tree view copy stays unchanged.
            ' The list view copy, just above, only recolors the normal and selected accents of its
            ' selected frame to (55, 55, 81).
            Me.TreeViewStyles = Me.ControlStyles

            'trackbar
            Me.TitleBarStyle.TitleStyle.BorderColor = SystemColors.ControlDark : Me.TitleBarStyle.TitleStyle.AccentColor = SystemColors.ControlText : Me.TitleBarStyle.TitleStyle.BackColor = SystemColors.ControlDark
            ' TitleColor is not assigned in this constructor, so it keeps the default Color value,
            ' Color.Empty.
            Me.TitleBarStyle.TitleGlowStyle.BorderColor = Color.FromArgb(250, 250, 250) : Me.TitleBarStyle.TitleGlowStyle.AccentColor = Color.Black : Me.TitleBarStyle.TitleGlowStyle.BackColor = Color.FromArgb(250, 250, 250)

            'contentpanel
            Me.PanelStyle.BodyStyle.BorderColor = Color.FromArgb(155, 155, 155) : Me.PanelStyle.BodyStyle.AccentColor = Color.FromArgb(60, 60, 60) : Me.PanelStyle.BodyStyle.BackColor = Color.FromArgb(200, 200, 200) : Me.PanelStyle.BodyStyle.GradientEndColor = Me.PanelStyle.BodyStyle.BackColor
            ' Both body schemes set their gradient end equal to their back color, so they paint as
            ' flat fills. BodyAltStyle's border color is not set.
            Me.PanelStyle.BodyAltStyle.AccentColor = Color.Black : Me.PanelStyle.BodyAltStyle.BackColor = Color.FromArgb(220, 220, 220) : Me.PanelStyle.BodyAltStyle.GradientEndColor = Me.PanelStyle.BodyAltStyle.BackColor
            ' The normal body frame gets an explicit Vertical gradient from white to
            ' SystemColors.Control.
            Me.PanelStyle.BodyFrame.Normal.BorderColor = Color.FromArgb(115, 115, 115) : Me.PanelStyle.BodyFrame.Normal.AccentColor = Color.FromArgb(70, 70, 70) : Me.PanelStyle.BodyFrame.Normal.BackColor = Color.White : Me.PanelStyle.BodyFrame.Normal.GradientEndColor = SystemColors.Control : Me.PanelStyle.BodyFrame.Normal.GradientStyle = GradientMode.Vertical
            ' The hovered and selected states keep a white start but end on (241, 241, 236), and
            ' set no GradientStyle of their own.
            Me.PanelStyle.BodyFrame.Hovered.AccentColor = Color.FromArgb(120, 120, 120) : Me.PanelStyle.BodyFrame.Hovered.BackColor = Color.White : Me.PanelStyle.BodyFrame.Hovered.GradientEndColor = Color.FromArgb(241, 241, 236)
            Me.PanelStyle.BodyFrame.Selected.AccentColor = Color.FromArgb(95, 95, 95) : Me.PanelStyle.BodyFrame.Selected.BackColor = Color.White : Me.PanelStyle.BodyFrame.Selected.GradientEndColor = Color.FromArgb(241, 241, 236)
            ' The border set's back follows BodyStyle.BackColor, so BodyStyle must be assigned
            ' first; here it resolves to (200, 200, 200).
            Me.PanelStyle.BorderStyleSet.BackColor = Me.PanelStyle.BodyStyle.BackColor : Me.PanelStyle.BorderStyleSet.AccentColor = Color.FromArgb(70, 70, 70) : Me.PanelStyle.BorderStyleSet.BorderColor = Color.FromArgb(70, 70, 70)
            ' This copies the finished normal body frame scheme, including its vertical gradient.
            Me.PanelStyle.HighlightStyle = Me.PanelStyle.BodyFrame.Normal
            Me.PanelStyle.BodyEdge.Normal.AccentColor = Color.Black : Me.PanelStyle.BodyEdge.Pressed.AccentColor = Color.FromArgb(160, 160, 160)
            Me.PanelStyle.CaptionBorderStyle.BorderColor = Color.FromArgb(224, 187, 30) : Me.PanelStyle.CaptionBorderStyle.BackColor = Color.FromArgb(217, 217, 217)
            ' This copies the hovered body frame scheme. LinkStyle later clears the accent in its
            ' own copy of this field.
            Me.PanelStyle.CaptionHighlightStyle = Me.PanelStyle.BodyFrame.Hovered
            Me.PanelStyle.SeparatorColor = Color.FromArgb(60, 60, 60)
            Me.PanelStyle.BorderAltColor = Color.FromArgb(170, 170, 170)

            'rating columns
            Me.PanelStyle.ErrorColor = Color.FromArgb(255, 20, 7)
            ' These status colors are set before LinkStyle copies PanelStyle, so LinkStyle carries
            ' the same error, warning and success colors.
            Me.PanelStyle.WarningColor = Color.FromArgb(247, 229, 82)
            Me.PanelStyle.SuccessColor = Color.FromArgb(80, 219, 62)

            'mainmenu container
            Me.TooltipStyle.TipBackColor = Color.Black : Me.TooltipStyle.TipBorderStyle = Me.PanelStyle.BodyAltStyle

            'player panel (top)
            Me.LinkStyle = Me.PanelStyle
            ' LinkStyle is a copy of PanelStyle taken after every PanelStyle field above. After
            ' the copy, only its body back, its three body frame accents and its caption highlight
            ' accent are changed.
            Me.LinkStyle.BodyStyle.BackColor = Color.FromArgb(230, 230, 220)
            Me.LinkStyle.BodyFrame.Normal.AccentColor = Color.FromArgb(76, 98, 133)
            Me.LinkStyle.BodyFrame.Hovered.AccentColor = Color.FromArgb(130, 130, 130)
            Me.LinkStyle.BodyFrame.Selected.AccentColor = Color.FromArgb(106, 128, 153)
            Me.LinkStyle.CaptionHighlightStyle.AccentColor = Color.Empty

            'spectrum analyzer
            Me.RadioMarkStyle.Normal.BorderColor = Color.Black : Me.RadioMarkStyle.Normal.AccentColor = Color.Black : Me.RadioMarkStyle.Normal.BackColor = Color.FromArgb(250, 250, 250) : Me.RadioMarkStyle.Normal.GradientEndColor = Color.FromArgb(218, 221, 224) : Me.RadioMarkStyle.Normal.GradientStyle = GradientMode.Vertical

            'playlist panel
            Me.DisabledButtonMark.Normal.BorderColor = Color.Black : Me.DisabledButtonMark.Normal.BackColor = Color.FromArgb(245, 245, 248) : Me.DisabledButtonMark.Normal.AccentColor = Color.FromArgb(55, 55, 81) : Me.DisabledButtonMark.Selected.AccentColor = Color.FromArgb(29, 86, 167)
            Me.ToolbarStyles.ToolbarButtonFrame.Normal.BorderColor = Color.FromArgb(127, 157, 185) : Me.ToolbarStyles.ToolbarButtonFrame.Normal.BackColor = Color.White : Me.ToolbarStyles.ToolbarButtonFrame.Normal.AccentColor = Color.Black
            ' The hovered back reuses DisabledButtonMark's normal back, (245, 245, 248), so
            ' DisabledButtonMark must be set before this line.
            Me.ToolbarStyles.ToolbarButtonFrame.Hovered.BackColor = Me.DisabledButtonMark.Normal.BackColor : Me.ToolbarStyles.ToolbarButtonFrame.Hovered.AccentColor = Color.Gray
            Me.ToolbarStyles.ToolbarButtonFrame.Disabled.AccentColor = Color.IndianRed
            ' The selected and pressed states use the same system highlight and inactive caption
            ' colors as ControlStyles.SelectedFrame.
            Me.ToolbarStyles.ToolbarButtonFrame.Selected.BackColor = SystemColors.Highlight : Me.ToolbarStyles.ToolbarButtonFrame.Selected.AccentColor = SystemColors.HighlightText
            Me.ToolbarStyles.ToolbarButtonFrame.Pressed.BackColor = SystemColors.InactiveCaption : Me.ToolbarStyles.ToolbarButtonFrame.Pressed.AccentColor = SystemColors.InactiveCaptionText
            ' Back and border are both ControlDarkDark, and only the accent is light.
            Me.ToolbarStyles.ToolbarDivider.BorderColor = SystemColors.ControlDarkDark : Me.ToolbarStyles.ToolbarDivider.AccentColor = SystemColors.ControlLightLight : Me.ToolbarStyles.ToolbarDivider.BackColor = SystemColors.ControlDarkDark
            Me.ToolbarStyles.ToolbarHighlightFrame.Normal.BorderColor = Color.FromArgb(85, 112, 168) : Me.ToolbarStyles.ToolbarHighlightFrame.Normal.AccentColor = Color.White : Me.ToolbarStyles.ToolbarHighlightFrame.Normal.BackColor = Color.FromArgb(85, 112, 168)
            Me.ToolbarStyles.ToolbarHighlightFrame.Hovered.BorderColor = Color.FromArgb(85, 112, 168) : Me.ToolbarStyles.ToolbarHighlightFrame.Hovered.AccentColor = Color.FromArgb(182, 200, 233) : Me.ToolbarStyles.ToolbarHighlightFrame.Hovered.BackColor = Color.FromArgb(115, 142, 208)
            ' The check frame's normal state runs from (57, 171, 57) to (34, 161, 34); no
            ' GradientStyle is set for it here.
            Me.ToolbarStyles.ToolbarCheckFrame.Normal.BackColor = Color.FromArgb(57, 171, 57) : Me.ToolbarStyles.ToolbarCheckFrame.Normal.GradientEndColor = Color.FromArgb(34, 161, 34)
            Me.ToolbarStyles.ToolbarCheckFrame.Hovered.BackColor = Color.FromArgb(192, 192, 192)
            ' This is a VerticalGlass gradient from (225, 234, 254) to (173, 201, 249), and the
            ' end color equals the border.
            Me.ToolbarStyles.ToolbarPressFrame.Normal.BorderColor = Color.FromArgb(173, 201, 249) : Me.ToolbarStyles.ToolbarPressFrame.Normal.AccentColor = Color.FromArgb(77, 97, 133) : Me.ToolbarStyles.ToolbarPressFrame.Normal.BackColor = Color.FromArgb(225, 234, 254) : Me.ToolbarStyles.ToolbarPressFrame.Normal.GradientEndColor = Color.FromArgb(173, 201, 249) : Me.ToolbarStyles.ToolbarPressFrame.Normal.GradientStyle = GradientMode.VerticalGlass
            Me.ToolbarStyles.ToolbarPressFrame.Hovered.BorderColor = Color.FromArgb(230, 230, 220) : Me.ToolbarStyles.ToolbarPressFrame.Hovered.AccentColor = Color.FromArgb(201, 201, 194) : Me.ToolbarStyles.ToolbarPressFrame.Hovered.BackColor = Color.FromArgb(241, 241, 236) : Me.ToolbarStyles.ToolbarPressFrame.Hovered.GradientEndColor = Color.FromArgb(230, 230, 220) : Me.ToolbarStyles.ToolbarPressFrame.Hovered.GradientStyle = GradientMode.VerticalGlass
            ' This copies PanelStyle's normal body frame, so it also gets the white-to-Control
            ' vertical gradient.
            Me.ToolbarStyles.ToolbarMenuStyle = Me.PanelStyle.BodyFrame.Normal
            ' This is taken after the normal, hovered, disabled, selected and pressed states of
            ' ToolbarButtonFrame are all set.
            Me.ToolbarStyles.ToolbarPrimaryFrame = Me.ToolbarStyles.ToolbarButtonFrame
            Me.ToolbarStyles.ToolbarDropFrame.Normal.BorderColor = Color.Black : Me.ToolbarStyles.ToolbarDropFrame.Normal.AccentColor = SystemColors.ControlText : Me.ToolbarStyles.ToolbarDropFrame.Normal.BackColor = SystemColors.Control
            Me.ToolbarStyles.ToolbarDropFrame.Selected.AccentColor = SystemColors.ControlText : Me.ToolbarStyles.ToolbarDropFrame.Selected.BackColor = SystemColors.ControlDark
            Me.ToolbarStyles.ToolbarDropFrame.Pressed.AccentColor = SystemColors.ControlText : Me.ToolbarStyles.ToolbarDropFrame.Pressed.BackColor = SystemColors.ControlLightLight
            Me.ToolbarStyles.ToolbarAccentColor = Color.FromArgb(122, 150, 223)
            ' GripFrame copies HighlightFrame after its normal and hovered states are set.
            Me.ToolbarStyles.ToolbarGripFrame = Me.ToolbarStyles.ToolbarHighlightFrame
            Me.ToolbarStyles.ToolbarArrowColor = Color.Silver
            Me.ToolbarStyles.ToolbarOverflowFrame.Normal.BorderColor = Color.FromArgb(160, 160, 160) : Me.ToolbarStyles.ToolbarOverflowFrame.Normal.AccentColor = Color.Black : Me.ToolbarStyles.ToolbarOverflowFrame.Normal.BackColor = Color.FromArgb(225, 225, 225)
            Me.ToolbarStyles.ToolbarOverflowFrame.Selected.AccentColor = Color.White : Me.ToolbarStyles.ToolbarOverflowFrame.Selected.BackColor = Color.FromArgb(50, 60, 90)
            Me.ToolbarStyles.ToolbarOverflowFrame.Pressed.AccentColor = Color.Black : Me.ToolbarStyles.ToolbarOverflowFrame.Pressed.BackColor = Color.FromArgb(170, 180, 206)
            ' Order within this line matters. The edge set first copies ButtonFrame and gets a
            ' black normal border. Its pressed state is then replaced by ButtonFrame's whole
            ' normal scheme. Only after that is the pressed accent set to the hovered accent,
            ' Color.Gray. The hovered back is cleared to Color.Empty last.
            Me.ToolbarStyles.ToolbarButtonEdge = Me.ToolbarStyles.ToolbarButtonFrame : Me.ToolbarStyles.ToolbarButtonEdge.Normal.BorderColor = Color.Black : Me.ToolbarStyles.ToolbarButtonEdge.Pressed = Me.ToolbarStyles.ToolbarButtonFrame.Normal : Me.ToolbarStyles.ToolbarButtonEdge.Pressed.AccentColor = Me.ToolbarStyles.ToolbarButtonFrame.Hovered.AccentColor : Me.ToolbarStyles.ToolbarButtonEdge.Hovered.BackColor = Color.Empty

            'node and context menu option design
            Me.MenuItemStyle.NormalStyle.BorderColor = Color.FromArgb(120, 120, 120) : Me.MenuItemStyle.NormalStyle.BackColor = Color.FromArgb(120, 120, 120) : Me.MenuItemStyle.NormalStyle.AccentColor = SystemColors.MenuText
            ' These normal and hover schemes are assigned after MenuSelectedStyle was copied from
            ' MenuItemStyle near the top.
            Me.MenuItemStyle.HoverStyle.BackColor = Color.FromArgb(180, 180, 180) : Me.MenuItemStyle.HoverStyle.AccentColor = SystemColors.MenuText
            ' ItemBackColor reads NormalStyle's border and ItemBorderColor reads its back. Both
            ' are (120, 120, 120) here, so each gets that gray.
            Me.MenuColorSet.ItemBackColor = Me.MenuItemStyle.NormalStyle.BorderColor : Me.MenuColorSet.ItemBorderColor = Me.MenuItemStyle.NormalStyle.BackColor
            ' The hover color follows HoverStyle's back, (180, 180, 180).
            Me.MenuColorSet.ItemHoverColor = Me.MenuItemStyle.HoverStyle.BackColor : Me.MenuColorSet.ItemDisabledColor = Color.FromArgb(100, 100, 100) : Me.MenuColorSet.ItemTextColor = Color.FromArgb(246, 246, 246) : Me.MenuColorSet.ItemIconColor = Color.FromArgb(200, 200, 200)
            Me.MenuColorSet.ItemShadowColor = Color.Empty : Me.MenuColorSet.ItemAltBackColor = Color.FromArgb(237, 234, 219)
            ' The caption border colors are explicitly Color.Empty; only the caption backs carry
            ' color.
            Me.MenuColorSet.ItemCaptionStyle.BorderColor = Color.Empty : Me.MenuColorSet.ItemCaptionStyle.BackColor = Color.FromArgb(255, 192, 111)
            Me.MenuColorSet.ItemCaptionAltStyle.BorderColor = Color.Empty : Me.MenuColorSet.ItemCaptionAltStyle.BackColor = Color.FromArgb(254, 128, 62)
            Me.MenuColorSet.SeparatorTextColor = Color.FromArgb(150, 150, 150) : Me.MenuColorSet.SeparatorLineColor = SystemColors.MenuText : Me.MenuColorSet.DisabledTextColor = SystemColors.GrayText

            'menu panel rows (including right area showing tracknr)
            Me.MenuColorSet.MenuEdgeStyle.BorderColor = Color.FromArgb(70, 70, 70) : Me.MenuColorSet.MenuEdgeStyle.BackColor = Color.FromArgb(200, 200, 200)

            ' Array elements are variables, so these writes change the stored TabStyle entry in
            ' place. Tab 2's inner frame takes FocusedFrame's normal, selected and pressed
            ' schemes; its hovered state is not set.
            Me.TabStyles(2).FrameSet.InnerFrame.Normal = Me.ControlStyles.FocusedFrame.Normal
            Me.TabStyles(2).FrameSet.InnerFrame.Selected = Me.ControlStyles.FocusedFrame.Selected
            Me.TabStyles(2).FrameSet.InnerFrame.Pressed = Me.ControlStyles.FocusedFrame.Pressed
            ' This equals ToolbarButtonFrame's normal border, (127, 157, 185).
            Me.TabStyles(2).FrameSet.FrameColor = Color.FromArgb(127, 157, 185)

            ' Tab 1 takes only the normal and hovered schemes from SelectedFrame.
            Me.TabStyles(1).FrameSet.InnerFrame.Normal = Me.ControlStyles.SelectedFrame.Normal
            Me.TabStyles(1).FrameSet.InnerFrame.Hovered = Me.ControlStyles.SelectedFrame.Hovered
            Me.TabStyles(1).FrameSet.FrameColor = Color.FromArgb(127, 157, 185)
            Me.TabStyles(1).TabBaseColor = Color.LightGray

            ' Assigning Nothing to a structure array element resets it to its default value,
            ' clearing every TabStyle field before entry 0 is rebuilt.
            Me.TabStyles(0) = Nothing
            Me.TabStyles(0).FrameSet.InnerFrame.Normal = Me.ControlStyles.SelectedFrame.Normal
            ' This override comes after the copy above, so the copy does not replace the (252,
            ' 252, 252) back.
            Me.TabStyles(0).FrameSet.InnerFrame.Normal.BackColor = Color.FromArgb(252, 252, 252)
            Me.TabStyles(0).FrameSet.InnerFrame.Hovered = Me.ControlStyles.SelectedFrame.Hovered
            Me.TabStyles(0).FrameSet.InnerFrame.Selected = Me.ControlStyles.SelectedFrame.Selected
            Me.TabStyles(0).FrameSet.InnerFrame.Pressed = Me.ControlStyles.SelectedFrame.Pressed
            Me.TabStyles(0).FrameSet.OuterFrame.Normal.BorderColor = Color.FromArgb(135, 135, 135) : Me.TabStyles(0).FrameSet.OuterFrame.Normal.AccentColor = SystemColors.ControlText : Me.TabStyles(0).FrameSet.OuterFrame.Normal.BackColor = SystemColors.ControlLight : Me.TabStyles(0).FrameSet.OuterFrame.Normal.GradientEndColor = controlLightTone : Me.TabStyles(0).FrameSet.OuterFrame.Normal.GradientStyle = GradientMode.Vertical
            ' Only the focus frame's normal back and accent and its hovered accent are set.
            ' Entries 3 to 5 of TabStyles are not touched by this constructor.
            Me.TabStyles(0).FrameSet.FocusFrame.Normal.BackColor = Color.FromArgb(238, 238, 238) : Me.TabStyles(0).FrameSet.FocusFrame.Normal.AccentColor = Color.Black : Me.TabStyles(0).FrameSet.FocusFrame.Hovered.AccentColor = Color.DarkGray
        End Sub

        ''' <summary>
        ''' Returns True when the text box inner frame's normal scheme holds any non-empty back
        ''' color. The constructor above never sets TextBoxFrame, and an unassigned Color is
        ''' Color.Empty.
        ''' </summary>
        Public Function HasTextBoxBackColor() As Boolean
            Return Me.TextBoxFrame.InnerFrame.Normal.BackColor.IsEmpty = False
        End Function

        ''' <summary>
        ''' This is the same test for the combo frame. Only Color.Empty counts as no color:
        ''' Color.FromArgb(0, 0, 0, 0) is transparent yet not empty, so it gives True.
        ''' </summary>
        Public Function HasComboBackColor() As Boolean
            Return Me.ComboFrame.InnerFrame.Normal.BackColor.IsEmpty = False
        End Function

        ''' <summary>
        ''' This reads BarImageRenderer.SkinColors and the layout settings rather than this
        ''' instance. The selected-state alt color is returned only when player controls dock to
        ''' TopPane and that color is non-empty. Every other case returns the checked-state alt
        ''' color; for example, TopPane with an empty selected color still returns the checked one.
        ''' </summary>
        Public Function GetButtonFaceAltColor() As Color
            ' OrElse short-circuits, so the skin's selected color is examined only when the dock
            ' is TopPane.
            If SettingsHub.ContentLayoutSettings.PlayerControlDock <> PanelPlacement.TopPane OrElse BarImageRenderer.SkinColors.ButtonStates.SelectedState.FaceAltColor.IsEmpty Then
                Return BarImageRenderer.SkinColors.ButtonStates.CheckedState.FaceAltColor
            Else
                Return BarImageRenderer.SkinColors.ButtonStates.SelectedState.FaceAltColor
            End If
        End Function

        ''' <summary>
        ''' Calls DarkenAccents on each listed scheme, on this instance's own fields. For frame sets
        ''' only the Normal state is touched, and hovered, selected and pressed states are left
        ''' alone. GridRowStyle is passed as a whole scheme. Tab entries 0 to 2 are the ones the
        ''' constructor fills.
        ''' </summary>
        Public Sub DarkenFrameAccents()
            Me.TabStyles(0).FrameSet.InnerFrame.Normal.DarkenAccents() : Me.TabStyles(0).FrameSet.FocusFrame.Normal.DarkenAccents() : Me.TabStyles(1).FrameSet.InnerFrame.Normal.DarkenAccents() : Me.TabStyles(2).FrameSet.InnerFrame.Normal.DarkenAccents()
            Me.TabHeaderStyle.Normal.DarkenAccents()
            Me.ComboFrame.InnerFrame.Normal.DarkenAccents() : Me.ComboFrame.FocusFrame.Normal.DarkenAccents()
            Me.ControlStyles.FocusedFrame.Normal.DarkenAccents()
            Me.SliderThumbStyle.Normal.DarkenAccents()
            Me.TextBoxFrame.InnerFrame.Normal.DarkenAccents() : Me.TextBoxFrame.FocusFrame.Normal.DarkenAccents()
            Me.GridRowStyle.DarkenAccents()
        End Sub
    End Class

    ''' <summary>
    ''' A reference type holding toolbar schemes, frame sets and colors. Each ThemePalette creates
    ''' its own in its constructor. Assigning it to another variable shares the same object instead
    ''' of copying it.
    ''' </summary>
    Public NotInheritable Class ToolbarTheme
        Public ToolbarBase As ColorScheme
        Public ToolbarHover As ColorScheme
        Public ToolbarDivider As ColorScheme
        Public ToolbarPressed As ColorScheme
        Public ToolbarChecked As ColorScheme
        Public ToolbarBorderColor As Color
        Public ToolbarButtonFrame As ColorSchemeSet
        Public ToolbarButtonEdge As ColorSchemeSet
        Public ToolbarButtonFace As ColorSchemeSet
        Public ToolbarButtonGlow As ColorSchemeSet
        Public ToolbarIconStyle As ColorScheme
        Public ToolbarDropFrame As ColorSchemeSet
        Public ToolbarDropEdge As ColorSchemeSet
        Public ToolbarTextStyle As ColorScheme
        Public ToolbarHintStyle As ColorScheme
        Public ToolbarHighlightFrame As ColorSchemeSet
        Public ToolbarSeparatorStyle As ColorScheme
        Public ToolbarCheckFrame As ColorSchemeSet
        Public ToolbarPressFrame As ColorSchemeSet
        Public ToolbarPrimaryFrame As ColorSchemeSet
        Public ToolbarOverflowFrame As ColorSchemeSet
        Public ToolbarOverflowEdge As ColorSchemeSet
        Public ToolbarArrowStyle As ColorScheme
        Public ToolbarArrowColor As Color
        Public ToolbarMenuStyle As ColorScheme
        Public ToolbarAccentColor As Color
        Public ToolbarStateColors As ColorSet
        Public ToolbarGripFrame As ColorSchemeSet
        Public ToolbarGripEdge As ColorSchemeSet
        Public ToolbarGripFace As ColorSchemeSet
        Public ToolbarGripColor As Color
        Public ToolbarGripAltColor As Color
        Public ToolbarLabelFrame As ColorSchemeSet
        Public ToolbarLabelStyle As ColorScheme 'linked item shade
        Public ToolbarLabelColor As Color
        Public ToolbarLabelAltColor As Color
        Public ToolbarFooterStyle As ColorScheme
        Public ToolbarTipStyle As ColorScheme
        Public ToolbarNoteStyle As ColorScheme
    End Class

End Class
