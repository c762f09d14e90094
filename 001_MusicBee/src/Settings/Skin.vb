' Holds a skin's layout options and colour palette, plus two shared flags recording which optional
' colour sections the loaded skin supplied. SetMetricsRead overwrites both flags and the Read
' functions report them. ThemeSettings holds layout and drawing switches with their defaults.
' ThemeColors groups every colour into nested structures and a ControlElementsSet class, and its
' constructor fills a light default palette. Many groups in that constructor are assigned from
' groups set up earlier and then partly overridden, so the order of its statements decides which
' values each derived group receives.
Namespace Settings
Partial Friend Class Skin

    ''' <summary>
    ''' Shared flags, so there is one value for the whole application rather than one per Skin. Both
    ''' start as False until SetMetricsRead is called.
    ''' </summary>
    Private Shared controlMetricsRead As Boolean
    Private Shared nowPlayingTabMetricsRead As Boolean

    ''' <summary>
    ''' Records whether the skin just loaded supplied the slider button colours (the control
    ''' metrics) and the now playing tab bar colours.
    ''' </summary>
    Friend Shared Sub SetMetricsRead(controlMetrics As Boolean, nowPlayingTabMetrics As Boolean)
        ' Both flags are overwritten on every call. A skin that lacks a section therefore clears
        ' that flag instead of keeping the value left by an earlier skin.
        controlMetricsRead = controlMetrics
        nowPlayingTabMetricsRead = nowPlayingTabMetrics
    End Sub

    ''' <summary>
    ''' Returns the flag stored by the latest SetMetricsRead call, or False if that call has not
    ''' happened yet.
    ''' </summary>
    Public Shared Function ReadControlMetrics() As Boolean
        Return controlMetricsRead
    End Function

    ''' <summary>
    ''' Works like ReadControlMetrics, but for the now playing tab bar flag. The two flags are
    ''' independent, so either can be True while the other is False.
    ''' </summary>
    Public Shared Function ReadNowPlayingTabMetrics() As Boolean
        Return nowPlayingTabMetricsRead
    End Function
    ''' <summary>
    ''' Layout and behaviour switches for the current skin. Fields without an initializer start at
    ''' the VB defaults: False, 0, Nothing, or an empty Color.
    ''' </summary>
    Public Class ThemeSettings
        ''' <summary>
        ''' New Padding(0) sets the same value on all four sides, so the frame starts with no
        ''' padding at all.
        ''' </summary>
        Public ApplicationFramePadding As Padding = New Padding(0)
        Public ForceUseNativeWindow As Boolean = False

        Public UseModernMenuButton As Boolean = False
        Public MenuButtonSharp As Boolean = False

        Public UseNativeScrollBars As Boolean = True
        ''' <summary>
        ''' Being a Const, this value is shared by every ThemeSettings and cannot be changed per
        ''' skin, unlike the other fields here.
        ''' </summary>
        Public Const OverlayOpacity As Double = 0.3

        Public ScrollBarPanelMargin As Integer
        Public ScrollBarNoArrows As Boolean
        Public ScrollBarEffectiveNoArrows As Boolean
        ''' <summary>
        ''' The scaled value is computed once, when each ThemeSettings instance is created, and is
        ''' not recomputed when the field is read.
        ''' </summary>
        Public ScrollBarSliderMargin As Integer = Display.DpiScaledPx(2)
        Public ScrollBarLowlightNarrowOnly As Boolean
        Public ScrollBarHighlightMouseOverPanel As Boolean

        Public UseNativeButtons As Boolean = True
        Public UseSquareTabCorners As Boolean = False
        Public CenteredTabInCaptionBarCustomised As Boolean = False
        Public CenteredTabInCaptionBarIsSupported As Boolean = True

        Public UseSystemColors As Boolean = False
        Public MenuButtonOffset As Integer
        Public DefaultIconName As String = "MusicBee"
        Public DisableSinglePxBorder As Boolean = False
        Public WindowBorderWidth As Integer = -1

        Public PlayerSplitProgressDock As DockStyle = DockStyle.None
        Public PlayerSplitProgressXAdj As Integer = 0
        Public PlayerSplitProgressYAdj As Integer = 0

        Public PlayerInfoCentered As Boolean = False
        Public PlayerButtonBorders As Boolean

        Public UseArtworkBorders As Boolean
        Public AlwaysUseColumnBrowserColors As Boolean

        ''' <summary>
        ''' Neither field has an initializer. The colour starts empty and the brush stays Nothing
        ''' until something assigns it, so code that draws with the brush needs it to be set first.
        ''' </summary>
        Public ArtworkDisplayMaskColor As Color
        Public ArtworkDisplayMask As SolidBrush
    End Class

    ''' <summary>
    ''' Every colour used to draw the skin. Most members are structures of ColorElement or ColorSet
    ''' values. Sub New gives them default values, and the two Overridden properties show whether a
    ''' group has been given a back colour since then.
    ''' </summary>
    Public Class ThemeColors
        Public TitlebarActiveForeColor As Color
        Public TitlebarInactiveForeColor As Color
        Public TitlebarOverrideColor As Color
        Public ApplicationBackColor As Color
        Public WindowBackColor As Color
        Public Menubar As MenuColorSet
        Public InLineMenubar As MenuColorSet
        Public MenuBarSeparator As ColorElement
        Public MenuButton As ColorElement
        Public MenuIcon As Color
        Public TopBorder As Color
        Public HeaderBar As ColorElement
        Public HeaderTabButton As ColorElement
        Public AzBarFg As Color
        Public AzBarFg2 As Color
        Public Panel As PanelColorSet
        Public LibraryFilterTick As Color
        Public LeftNavigatorScrollBar As ScrollBarColorSet
        Public Tabs As TabsBarColorSet
        Public BottomTabsBar As TabsBarColorSet
        Public NowPlayingTabsBar As TabsBarColorSet
        Public FilterPanel As ContentBodyColorSet
        Public ColumnBrowser As ContentBodyColorSet
        ''' <summary>
        ''' Content(4) declares five elements, indexes 0 to 4. The constructor fills indexes 0 to 3
        ''' only, so element 4 keeps default, empty values.
        ''' </summary>
        Public Content(4) As ContentColorSet
        Public FileListContent As ColorSet
        Public NowPlayingList As ContentBodyColorSet
        Public NowPlayingTrackInfo As ColorElement
        Public NowPlayingLargeAlbumTrackInfo As ColorElement
        Public Wavebar As ColorElement
        Public WavebarInner As ColorElement
        Public SpectrumVisualiser As ColorElement
        Public TrackInfoPanel As PanelColorSet
        Public TrackInfoPanelScrollBar As ScrollBarColorSet
        Public LyricsPanel As PanelColorSet
        Public ArtworkPanel As PanelColorSet
        Public ArtworkPanelScrollBar As ScrollBarColorSet
        Public ExpandedPanel As ColorSet
        Public MusicExplorerHeader As ColorElement
        Public MusicExplorerHeaderBar As ColorSet
        Public MusicExplorerTopTracks As ColorElement
        Public NowPlayingMainPanel As ColorElement
        ''' <summary>
        ''' This is the only Boolean among the colours here. It defaults to False and nothing in
        ''' this class reads it.
        ''' </summary>
        Public NowPlayingMainPanelDisableAdjustment As Boolean = False
        Public FieldSelectorScrollBar As ScrollBarColorSet
        Public TagEditorWindowBg As Color
        Public TagEditorMenuLine As Color
        Public TagEditorFaintLine As Color
        Public SidebarTagEditorHeader As ColorElement
        Public RadioAndDj As ColorElement
        Public Toolbar As ToolBarColorSet
        Public NowPlayingPopup As PopupColorSet
        Public Player As PlayerColorSet
        Public PlayerFlat As PlayerColorSet
        Public PlayerTopFlat As PlayerColorSet
        Public PlayerStarRating As ColorElement
        Public ModernMiniPlayer As PlayerColorSet
        Public NarrowMiniPlayerDisplay As ColorElement
        Public NarrowMiniPlayerProgressBar As ColorElement
        Public SidebarPlayer As PlayerColorSet
        Public CompactLeftPanel As ColorElement
        Public CompactRightPanel As ContentBodyColorSet
        Public CompactPlayer As PlayerColorSet
        Public TaskbarPlayerProgressBar As ColorElement
        Public TrackInfoPopup As ColorSet
        Public StatusBarStandalone As ColorElement
        Public StatusBarAbovePlayer As ColorElement
        Public StatusBarControl As ColorElement
        Public InputPanel As ColorSet
        Public InputPanelPrompt As Color
        Public PreferencesPanel As ColorElement
        Public VolumeVisualiser As ColorElement
        Public VolumeVisualiserBar As Color
        ''' <summary>
        ''' Unlike the structure fields, Controls is a class, so it is created here. Field
        ''' initializers run before the body of Sub New, so the Controls assignments in the
        ''' constructor find an instance.
        ''' </summary>
        Public Controls As ControlElementsSet = New ControlElementsSet()
        Public ToolStrip As ToolStripColorSet
        Public OverlayColor As ColorElement
        Public NoArtwork As ColorElement
        Public WindowsGlassText As ColorElement
        Public WindowsGlassDefaultControl As ColorElement
        Public WindowsGlassLightControl As ColorElement
        Public WindowsGlassDisabledControl As ColorElement

        ''' <summary>
        ''' Builds the default palette in dependency order. Base groups come first (Menubar, Panel,
        ''' Player, InputPanel, InputControl). Each group that is assigned from one of them comes
        ''' after it, and its own overrides follow that assignment. Moving a derived assignment
        ''' above its source would hand it the source's earlier, partly filled values.
        ''' </summary>
        Public Sub New()
            ' OverlayColor gets the same colours on every OS version. Only the four glass elements
            ' below depend on the version check.
            Me.OverlayColor.ForeColor = Color.White
            Me.OverlayColor.BackColor = Color.FromArgb(116, 116, 116)
            ' Windows versions older than Win7 get dark back colours with light text for the glass
            ' elements. Win7 and later get light back colours with dark grey text.
            If EnvironmentSettings.OsVersion < WindowsVersion.Win7 Then
                WindowsGlassText = New ColorElement With {.BackColor = Color.White, .ForeColor = Color.Black}
                WindowsGlassLightControl = New ColorElement With {.BackColor = Color.Black, .ForeColor = Color.FromArgb(245, 245, 245)}
                WindowsGlassDefaultControl = New ColorElement With {.BackColor = Color.Black, .ForeColor = Color.White}
                WindowsGlassDisabledControl = New ColorElement With {.BackColor = Color.Black, .ForeColor = Color.FromArgb(190, 190, 190)}
            Else
                WindowsGlassText = New ColorElement With {.BackColor = Color.FromArgb(230, 230, 230), .ForeColor = Color.Black}
                WindowsGlassLightControl = New ColorElement With {.BackColor = Color.White, .ForeColor = Color.FromArgb(75, 75, 75)}
                WindowsGlassDefaultControl = New ColorElement With {.BackColor = Color.White, .ForeColor = Color.FromArgb(75, 75, 75)}
                WindowsGlassDisabledControl = New ColorElement With {.BackColor = Color.White, .ForeColor = Color.FromArgb(120, 120, 120)}
            End If

            Me.TitlebarActiveForeColor = Color.White
            Me.TitlebarInactiveForeColor = Color.FromArgb(210, 210, 210)

            ' Both helper colours are built from the current system colours. ControlDarkColor is
            ' used for the bar header back colour below. ControlTabMidColor is used for the tab
            ' selector and for the Content(0) list header.
            Dim ControlDarkColor As Color = ColorElement.GetMidColor(SystemColors.ControlDark, SystemColors.Control, 0.5)
            Dim ControlTabMidColor As Color = ColorElement.GetMidColor(SystemColors.ControlLight, SystemColors.ControlLightLight, 0.33)

            Me.ApplicationBackColor = Color.FromArgb(250, 250, 250)
            Me.WindowBackColor = Color.FromArgb(250, 250, 250)

            Me.Menubar.MenuItem.BackColor = System.Drawing.SystemColors.MenuBar
            Me.Menubar.MenuItem.ForeColor = System.Drawing.SystemColors.MenuText
            ' InLineMenubar takes Menubar as it is at this point, with only MenuItem set. The
            ' ParentItemHighlight and ParentItemPressed colours assigned to Menubar further down
            ' are not part of it.
            Me.InLineMenubar = Me.Menubar
            ' Each channel is the integer mean of the system menu bar colour and the fixed value
            ' used as BackColor2 on the next line. For a menu bar of (240,240,240) this gives
            ' ((240+113)\2, (240+111)\2, (240+100)\2) = (176,175,170). The largest possible sum is
            ' 255+113, so every channel stays within 0 to 255.
            Me.MenuBarSeparator.BackColor = Color.FromArgb((SystemColors.MenuBar.R + 113) \ 2, (SystemColors.MenuBar.G + 111) \ 2, (SystemColors.MenuBar.B + 100) \ 2)
            Me.MenuBarSeparator.BackColor2 = Color.FromArgb(113, 111, 100)

            ' The Panel groups set here are the source for TrackInfoPanel, LyricsPanel,
            ' ArtworkPanel, the Tabs header bar background, the status bar and the list rows
            ' below. They must therefore be complete before those assignments run.
            Me.Panel.Header.Default.BorderColor = Color.WhiteSmoke
            Me.Panel.Header.Default.BackColor = Color.FromArgb(25, 25, 25)
            Me.Panel.Header.Default.ForeColor = Color.WhiteSmoke

            Me.Panel.HeaderControl.Default.BorderColor = Color.FromArgb(105, 105, 105)
            Me.Panel.HeaderControl.Default.BackColor = Color.FromArgb(25, 25, 25)
            Me.Panel.HeaderControl.Default.ForeColor = Color.WhiteSmoke
            Me.Panel.HeaderControl.Disabled.ForeColor = Color.FromArgb(210, 210, 210)
            Me.Panel.HeaderControl.Highlight.BorderColor = Color.FromArgb(105, 105, 105)
            Me.Panel.HeaderControl.Highlight.BackColor = Color.FromArgb(90, 90, 90)
            Me.Panel.HeaderControl.Highlight.ForeColor = Color.WhiteSmoke

            Me.Panel.BarHeader.Default.BorderColor = Color.FromArgb(113, 111, 100)
            Me.Panel.BarHeader.Default.ForeColor = Color.FromArgb(25, 25, 25)
            Me.Panel.BarHeader.Default.BackColor = ControlDarkColor

            ' The default tab selector takes its colours from the system theme, and its second
            ' back colour is the blended ControlTabMidColor.
            Me.Panel.TabSelector.Default.BorderColor = SystemColors.ControlDark
            Me.Panel.TabSelector.Default.ForeColor = SystemColors.ControlText
            Me.Panel.TabSelector.Default.BackColor = SystemColors.ControlLight
            Me.Panel.TabSelector.Default.BackColor2 = ControlTabMidColor

            ' FromArgb(alpha, colour) keeps the red, green and blue of the tool strip colour and
            ' sets alpha to 100 of 255. The fill is therefore about 39 percent opaque over
            ' whatever lies beneath.
            Me.Panel.TabSelector.Highlight.BorderColor = Color.FromArgb(100, Global.MusicBee.Controls.CustomToolStrip.ButtonCheckedHighlightBorder)
            Me.Panel.TabSelector.Highlight.BackColor = Color.FromArgb(100, Global.MusicBee.Controls.CustomToolStrip.ButtonCheckedHighlight)
            Me.Panel.TabSelector.Lowlight.BackColor = Color.FromArgb(100, Global.MusicBee.Controls.CustomToolStrip.ButtonSelectedHighlight)
            Me.Panel.TabSelector.Lowlight.ForeColor = SystemColors.ControlDark

            Me.Panel.SectionHeader.Default.BorderColor = SystemColors.ControlDark
            Me.Panel.SectionHeader.Default.ForeColor = SystemColors.ControlText
            Me.Panel.SectionHeader.Default.BackColor = SystemColors.Control
            Me.Panel.SectionHeader.Default.BackColor2 = SystemColors.Control

            ' Body is the base for SubPanelBody, StarRating, the TrackInfoPanel body and the
            ' Content rows. Its highlight and lowlight colours follow the system selection
            ' colours.
            Me.Panel.Body.Default.BorderColor = Color.FromArgb(165, 165, 165)
            Me.Panel.Body.Default.BackColor = Color.FromArgb(250, 250, 250)
            Me.Panel.Body.Default.ForeColor = Color.Black
            Me.Panel.Body.Disabled.ForeColor = Color.Silver
            Me.Panel.Body.Modified.ForeColor = Color.IndianRed
            Me.Panel.Body.Highlight.BackColor = SystemColors.Highlight
            Me.Panel.Body.Highlight.BorderColor = SystemColors.Highlight
            Me.Panel.Body.Highlight.ForeColor = SystemColors.HighlightText
            Me.Panel.Body.Lowlight.BackColor = SystemColors.InactiveCaption
            Me.Panel.Body.Lowlight.BorderColor = SystemColors.InactiveCaption
            Me.Panel.Body.Lowlight.ForeColor = SystemColors.InactiveCaptionText

            ' SubPanelHeader and SubPanelBody start as the main header and body, so a sub panel
            ' looks the same as its parent panel unless a skin changes it.
            Me.Panel.SubPanelHeader = Me.Panel.Header
            Me.Panel.SubPanelHeader.Default.BorderColor = Color.WhiteSmoke
            Me.Panel.SubPanelBody = Me.Panel.Body

            ' The standalone status bar starts from the section header's Default element and then
            ' replaces every colour except the border style fields. Its blend style is set to
            ' None, so a single back colour is used.
            Me.StatusBarStandalone = Me.Panel.SectionHeader.Default
            Me.StatusBarStandalone.BackColor = Color.FromArgb(244, 244, 244)
            Me.StatusBarStandalone.BorderColor = Color.FromArgb(185, 185, 185)
            Me.StatusBarStandalone.BackColorBlendStyle = ColorBlendStyle.None
            Me.StatusBarStandalone.ForeColor = Color.FromArgb(130, 130, 130)
            ' StatusBarControl reuses the standalone status bar colours and changes only the fore
            ' colour, to a slightly lighter grey: 150 instead of 130.
            Me.StatusBarControl = Me.StatusBarStandalone
            Me.StatusBarControl.ForeColor = Color.FromArgb(150, 150, 150)

            ' StarRating starts as a copy of Body. Its fore colours are then toned down with
            ' GetLowEmphasisColor, and each ForeColor2 is derived from the back colour of the
            ' matching Body state. The Default state gets an empty ForeColor2 instead.
            Me.Panel.StarRating = Me.Panel.Body
            Me.Panel.StarRating.Default.ForeColor = ColorElement.GetLowEmphasisColor(Me.Panel.StarRating.Default.ForeColor)
            Me.Panel.StarRating.Default.ForeColor2 = Color.Empty
            Me.Panel.StarRating.Highlight.ForeColor = ColorElement.GetLowEmphasisColor(Me.Panel.StarRating.Highlight.ForeColor)
            ' ForeColor2 is derived from Body's highlight back colour rather than from a fore
            ' colour. The result depends on the selection colour of the row behind the stars.
            Me.Panel.StarRating.Highlight.ForeColor2 = ColorElement.GetLowEmphasisColor(Me.Panel.Body.Highlight.BackColor)
            Me.Panel.StarRating.Lowlight.ForeColor = ColorElement.GetLowEmphasisColor(Me.Panel.StarRating.Lowlight.ForeColor)
            Me.Panel.StarRating.Lowlight.ForeColor2 = ColorElement.GetLowEmphasisColor(Me.Panel.Body.Lowlight.BackColor)

            ' Assigning Nothing to a Color gives its default value, which equals Color.Empty.
            ' IsEmpty is therefore True for this fore colour.
            Me.Panel.NotLovedIcon.Highlight.ForeColor = Nothing
            Me.Panel.NotLovedIcon.Highlight.ForeColor2 = ColorElement.GetLowEmphasisColor(Me.Panel.Body.Highlight.BackColor)
            Me.Panel.NotLovedIcon.Lowlight.ForeColor2 = ColorElement.GetLowEmphasisColor(Me.Panel.Body.Lowlight.BackColor)


            ' The header bar background reuses the panel header's Default element, so header tabs
            ' sit on the same dark colour as the panel headers.
            Me.Tabs.HeaderBar.Background = Me.Panel.Header.Default
            Me.Tabs.HeaderBar.Tab.Default.BorderColor = Color.FromArgb(230, 230, 230)
            Me.Tabs.HeaderBar.Tab.Default.ForeColor = Color.FromArgb(170, 170, 170)
            Me.Tabs.HeaderBar.Tab.Default.BackColor = Color.FromArgb(100, 100, 100)
            Me.Tabs.HeaderBar.Tab.Default.BackColor2 = Color.FromArgb(100, 100, 100)

            Me.Tabs.HeaderBar.Tab.Highlight.ForeColor = Color.WhiteSmoke
            Me.Tabs.HeaderBar.Tab.Highlight.BackColor = Color.FromArgb(25, 25, 25)
            Me.Tabs.HeaderBar.Tab.Highlight.BackColor2 = Color.FromArgb(25, 25, 25)
            Me.Tabs.HeaderBar.Tab.Highlight.BorderColor = Color.FromArgb(80, 80, 80)

            ' The caption bar tabs reuse the header bar tab colours that were just set. Changes
            ' made to HeaderBar.Tab after this line are not carried into CaptionBar.Tab.
            Me.Tabs.CaptionBar.Tab = Me.Tabs.HeaderBar.Tab

            ' NowPlayingTabsBar starts from the whole Tabs group, including the caption bar. Only
            ' the border of the highlighted header tab is then darkened, from 80 to 40.
            Me.NowPlayingTabsBar = Me.Tabs
            Me.NowPlayingTabsBar.HeaderBar.Tab.Highlight.BorderColor = Color.FromArgb(40, 40, 40)

            ' All three panels start from Panel. TrackInfoPanel then takes SubPanelBody as its
            ' body, and LyricsPanel changes its body text colours. ArtworkPanel keeps Panel
            ' unchanged.
            Me.TrackInfoPanel = Me.Panel
            Me.TrackInfoPanel.Body = Me.Panel.SubPanelBody
            Me.LyricsPanel = Me.Panel
            Me.LyricsPanel.Body.Default.ForeColor = Color.FromArgb(55, 55, 81)
            Me.LyricsPanel.Body.Highlight.ForeColor = Color.FromArgb(55, 55, 81)
            Me.ArtworkPanel = Me.Panel

            ' The toolbar uses the system dark control colour for its background and a near white
            ' body with black text.
            Me.Toolbar.Background.BorderColor = SystemColors.ControlDark
            Me.Toolbar.Background.ForeColor = SystemColors.ControlText
            Me.Toolbar.Background.BackColor = SystemColors.ControlDark

            Me.Toolbar.Body.BorderColor = Color.FromArgb(250, 250, 250)
            Me.Toolbar.Body.ForeColor = Color.Black
            Me.Toolbar.Body.BackColor = Color.FromArgb(250, 250, 250)

            Me.Player.Background.BorderColor = Color.FromArgb(155, 155, 155)
            Me.Player.Background.ForeColor = Color.FromArgb(60, 60, 60)
            Me.Player.Background.BackColor = Color.FromArgb(200, 200, 200)
            ' BackColor2 is set equal to BackColor, so both back colour values of the player
            ' background are identical unless a skin changes one of them.
            Me.Player.Background.BackColor2 = Me.Player.Background.BackColor

            Me.Player.DisplayPanel.ForeColor = Color.Black
            Me.Player.DisplayPanel.BackColor = Color.FromArgb(220, 220, 220)
            Me.Player.DisplayPanel.BackColor2 = Me.Player.DisplayPanel.BackColor

            Me.Player.Control.Default.BorderColor = Color.FromArgb(115, 115, 115)
            Me.Player.Control.Default.ForeColor = Color.FromArgb(70, 70, 70)
            Me.Player.Control.Default.BackColor = Color.White
            Me.Player.Control.Default.BackColor2 = SystemColors.Control
            ' Only the Default control state has a blend style set here. Disabled and Highlight
            ' keep whatever default the style field has, even though each has two back colours.
            Me.Player.Control.Default.BackColorBlendStyle = ColorBlendStyle.Vertical

            Me.Player.Control.Disabled.ForeColor = Color.FromArgb(120, 120, 120)
            Me.Player.Control.Disabled.BackColor = Color.White
            Me.Player.Control.Disabled.BackColor2 = Color.FromArgb(241, 241, 236)

            Me.Player.Control.Highlight.ForeColor = Color.FromArgb(95, 95, 95)
            Me.Player.Control.Highlight.BackColor = Color.White
            Me.Player.Control.Highlight.BackColor2 = Color.FromArgb(241, 241, 236)
            ' SettingActive starts empty, so it holds no colour unless a skin supplies one.
            Me.Player.SettingActive = Color.Empty
            Me.Player.Speaker.BackColor = Me.Player.Background.BackColor
            Me.Player.Speaker.ForeColor = Color.FromArgb(70, 70, 70)
            Me.Player.Speaker.BorderColor = Color.FromArgb(70, 70, 70)
            ' The volume button takes the player control's Default colours as they are at this
            ' line, including the vertical blend style.
            Me.Player.VolumeButton = Me.Player.Control.Default

            Me.Player.StarRating.Default.ForeColor = Color.Black
            Me.Player.StarRating.Lowlight.ForeColor = Color.FromArgb(160, 160, 160)

            Me.Player.ProgressBar.BorderColor = Color.FromArgb(224, 187, 30)
            Me.Player.ProgressBar.BackColor = Color.FromArgb(217, 217, 217)
            ' The progress button reuses the Disabled control colours, which are set only a few
            ' lines above. SidebarPlayer later empties the fore colour of its own copy of this
            ' button.
            Me.Player.ProgressButton = Me.Player.Control.Disabled

            ' Dead, default, low, medium and high spectrum colours are listed in order from grey
            ' through green and yellow to red.
            Me.Player.SpectrumDefault = Color.FromArgb(60, 60, 60)
            Me.Player.SpectrumDead = Color.FromArgb(170, 170, 170)
            Me.Player.SpectrumHigh = Color.FromArgb(255, 20, 7)
            Me.Player.SpectrumMedium = Color.FromArgb(247, 229, 82)
            Me.Player.SpectrumLow = Color.FromArgb(80, 219, 62)

            Me.NowPlayingPopup.Border = Color.Black
            ' The now playing popup body reuses the player display panel colours, with a black
            ' border around them.
            Me.NowPlayingPopup.Body = Me.Player.DisplayPanel

            ' SidebarPlayer is assigned from Player after every Player colour has been set. It
            ' then replaces the background and gives the control and speaker colours a blue tone.
            Me.SidebarPlayer = Me.Player
            Me.SidebarPlayer.Background.BackColor = Color.FromArgb(230, 230, 220)
            Me.SidebarPlayer.Control.Default.ForeColor = Color.FromArgb(76, 98, 133)
            Me.SidebarPlayer.Control.Disabled.ForeColor = Color.FromArgb(130, 130, 130)
            Me.SidebarPlayer.Control.Highlight.ForeColor = Color.FromArgb(106, 128, 153)
            Me.SidebarPlayer.Speaker.ForeColor = Color.FromArgb(76, 98, 133)
            Me.SidebarPlayer.Speaker.BorderColor = Color.FromArgb(76, 98, 133)
            ' Only the sidebar copy is emptied here. Player.ProgressButton keeps the fore colour
            ' it took from the Disabled state.
            Me.SidebarPlayer.ProgressButton.ForeColor = Color.Empty

            ' The taskbar progress bar follows the main Player's progress bar, not the sidebar
            ' player's.
            Me.TaskbarPlayerProgressBar = Me.Player.ProgressBar

            ' Only the Default state of the track info popup is filled, with a vertical blend from
            ' near white to light grey.
            Me.TrackInfoPopup.Default.BorderColor = Color.Black
            Me.TrackInfoPopup.Default.ForeColor = Color.Black
            Me.TrackInfoPopup.Default.BackColor = Color.FromArgb(250, 250, 250)
            Me.TrackInfoPopup.Default.BackColor2 = Color.FromArgb(218, 221, 224)
            Me.TrackInfoPopup.Default.BackColorBlendStyle = ColorBlendStyle.Vertical

            ' InputPanel.Default has to be set before Controls.InputControl.Disabled, which reads
            ' its back colour below.
            Me.InputPanel.Default.BorderColor = Color.Black
            Me.InputPanel.Default.BackColor = Color.FromArgb(245, 245, 248)
            Me.InputPanel.Default.ForeColor = Color.FromArgb(55, 55, 81)
            Me.InputPanel.Highlight.ForeColor = Color.FromArgb(29, 86, 167)
            ' As the skin reader does, a disabled check box or radio button label keeps the Default
            ' colours; left unset its fore colour was empty and the label was not drawn.
            Me.InputPanel.Disabled = Me.InputPanel.Default
            ' InputControl is the base for StarRating and SearchBoxHeaderBar further down, so its
            ' states must all be set before those assignments.
            Me.Controls.InputControl.Default.BorderColor = Color.FromArgb(127, 157, 185)
            Me.Controls.InputControl.Default.BackColor = Color.White
            Me.Controls.InputControl.Default.ForeColor = Color.Black

            ' A disabled input control blends into its panel by taking the InputPanel background,
            ' (245,245,248).
            Me.Controls.InputControl.Disabled.BackColor = Me.InputPanel.Default.BackColor
            Me.Controls.InputControl.Disabled.ForeColor = Color.Gray

            Me.Controls.InputControl.Modified.ForeColor = Color.IndianRed

            Me.Controls.InputControl.Highlight.BackColor = SystemColors.Highlight
            Me.Controls.InputControl.Highlight.ForeColor = SystemColors.HighlightText

            Me.Controls.InputControl.Lowlight.BackColor = SystemColors.InactiveCaption
            Me.Controls.InputControl.Lowlight.ForeColor = SystemColors.InactiveCaptionText

            ' The counter is drawn as light text on the system's darkest control colour, with a
            ' matching border.
            Me.Controls.Counter.BorderColor = SystemColors.ControlDarkDark
            Me.Controls.Counter.ForeColor = SystemColors.ControlLightLight
            Me.Controls.Counter.BackColor = SystemColors.ControlDarkDark

            ' Button is set here, and SliderButton is assigned from it further down, so the slider
            ' shares these colours unless a skin replaces them.
            Me.Controls.Button.Default.BorderColor = Color.FromArgb(85, 112, 168)
            Me.Controls.Button.Default.ForeColor = Color.White
            Me.Controls.Button.Default.BackColor = Color.FromArgb(85, 112, 168)

            Me.Controls.Button.Disabled.BorderColor = Color.FromArgb(85, 112, 168)
            Me.Controls.Button.Disabled.ForeColor = Color.FromArgb(182, 200, 233)
            Me.Controls.Button.Disabled.BackColor = Color.FromArgb(115, 142, 208)

            ' Only back colours are set for the radio button, two greens for the Default state and
            ' grey when disabled.
            Me.Controls.RadioButton.Default.BackColor = Color.FromArgb(57, 171, 57)
            Me.Controls.RadioButton.Default.BackColor2 = Color.FromArgb(34, 161, 34)
            Me.Controls.RadioButton.Disabled.BackColor = Color.FromArgb(192, 192, 192)

            ' Both dropdown button states use a forward diagonal blend between their two back
            ' colours.
            Me.Controls.DropdownButton.Default.BorderColor = Color.FromArgb(173, 201, 249)
            Me.Controls.DropdownButton.Default.ForeColor = Color.FromArgb(77, 97, 133)
            Me.Controls.DropdownButton.Default.BackColor = Color.FromArgb(225, 234, 254)
            Me.Controls.DropdownButton.Default.BackColor2 = Color.FromArgb(173, 201, 249)
            Me.Controls.DropdownButton.Default.BackColorBlendStyle = ColorBlendStyle.ForwardDiagonal

            Me.Controls.DropdownButton.Disabled.BorderColor = Color.FromArgb(230, 230, 220)
            Me.Controls.DropdownButton.Disabled.ForeColor = Color.FromArgb(201, 201, 194)
            Me.Controls.DropdownButton.Disabled.BackColor = Color.FromArgb(241, 241, 236)
            Me.Controls.DropdownButton.Disabled.BackColor2 = Color.FromArgb(230, 230, 220)
            Me.Controls.DropdownButton.Disabled.BackColorBlendStyle = ColorBlendStyle.ForwardDiagonal

            ' The artwork picture scaler takes the player control's Default colours, so this line
            ' must stay after the Player section.
            Me.Controls.ArtworkPictureScaler = Me.Player.Control.Default
            ' StarRating reuses all of InputControl, including its Modified, Highlight and
            ' Lowlight states.
            Me.Controls.StarRating = Me.Controls.InputControl

            ' The tab header border is black, and the Highlight and Lowlight states keep the
            ' control text colour while the back colour changes.
            Me.Controls.TabHeader.Default.BorderColor = Color.Black
            Me.Controls.TabHeader.Default.ForeColor = SystemColors.ControlText
            Me.Controls.TabHeader.Default.BackColor = SystemColors.Control
            Me.Controls.TabHeader.Highlight.ForeColor = SystemColors.ControlText
            Me.Controls.TabHeader.Highlight.BackColor = SystemColors.ControlDark
            Me.Controls.TabHeader.Lowlight.ForeColor = SystemColors.ControlText
            Me.Controls.TabHeader.Lowlight.BackColor = SystemColors.ControlLightLight

            Me.Controls.DownloadStateIndicator = Color.FromArgb(122, 150, 223)

            Me.Controls.ProgressBar.BorderColor = Color.FromArgb(142, 172, 200)
            Me.Controls.ProgressBar.ForeColor = Color.Black
            Me.Controls.ProgressBar.BackColor = Color.FromArgb(210, 216, 226)

            Me.Controls.ProgressBarButton.BorderColor = Color.Black
            Me.Controls.ProgressBarButton.ForeColor = Color.FromArgb(70, 70, 70)
            Me.Controls.ProgressBarButton.BackColor = Color.WhiteSmoke

            Me.Controls.StrongLine.BackColor = Color.Black

            ' SliderButton receives Button's Default and Disabled colours as they stand at this
            ' line.
            Me.Controls.SliderButton = Me.Controls.Button
            Me.Controls.ArtworkFrame = Color.Silver

            Me.Controls.SystemPreferencesMenu.Default.BorderColor = Color.FromArgb(160, 160, 160)
            Me.Controls.SystemPreferencesMenu.Default.ForeColor = Color.Black
            Me.Controls.SystemPreferencesMenu.Default.BackColor = Color.FromArgb(225, 225, 225)
            Me.Controls.SystemPreferencesMenu.Highlight.ForeColor = Color.White
            Me.Controls.SystemPreferencesMenu.Highlight.BackColor = Color.FromArgb(50, 60, 90)
            Me.Controls.SystemPreferencesMenu.Lowlight.ForeColor = Color.Black
            Me.Controls.SystemPreferencesMenu.Lowlight.BackColor = Color.FromArgb(170, 180, 206)

            ' The header bar search box starts as InputControl. Its Lowlight state is then
            ' replaced by the Default element with a grey fore colour, and the Disabled back
            ' colour is emptied.
            Me.Controls.SearchBoxHeaderBar = Me.Controls.InputControl
            Me.Controls.SearchBoxHeaderBar.Lowlight = Me.Controls.InputControl.Default
            Me.Controls.SearchBoxHeaderBar.Lowlight.ForeColor = Me.Controls.InputControl.Disabled.ForeColor
            Me.Controls.SearchBoxHeaderBar.Disabled.BackColor = Color.Empty

            ' These Menubar colours are set after InLineMenubar was assigned, so only Menubar has
            ' them. The tool strip values below copy them.
            Me.Menubar.ParentItemHighlight.BorderColor = Color.FromArgb(120, 120, 120)
            Me.Menubar.ParentItemHighlight.BackColor = Color.FromArgb(120, 120, 120)
            Me.Menubar.ParentItemHighlight.ForeColor = SystemColors.MenuText
            Me.Menubar.ParentItemPressed.BackColor = Color.FromArgb(180, 180, 180)
            Me.Menubar.ParentItemPressed.ForeColor = SystemColors.MenuText

            ' The tool strip's menu parent colours are read from Menubar, so these lines must stay
            ' after the Menubar colours are set.
            Me.ToolStrip.MenuParentHighlightBorder = Me.Menubar.ParentItemHighlight.BorderColor
            Me.ToolStrip.MenuParentHighlightBackColor = Me.Menubar.ParentItemHighlight.BackColor
            Me.ToolStrip.MenuParentPressedBackColor = Me.Menubar.ParentItemPressed.BackColor

            Me.ToolStrip.MenuBorder = Color.FromArgb(100, 100, 100)
            Me.ToolStrip.MenuItemBackground = Color.FromArgb(246, 246, 246)

            Me.ToolStrip.MenuItemHighlightBg = Color.FromArgb(200, 200, 200)
            Me.ToolStrip.MenuItemHighlightBorder = Color.Empty
            Me.ToolStrip.MenuItemMargin = Color.FromArgb(237, 234, 219)

            ' Both check box states use an empty border, so only their back colours are given
            ' here.
            Me.ToolStrip.MenuItemCheckBox.BorderColor = Color.Empty
            Me.ToolStrip.MenuItemCheckBox.BackColor = Color.FromArgb(255, 192, 111)
            Me.ToolStrip.MenuItemCheckBoxSelected.BorderColor = Color.Empty
            Me.ToolStrip.MenuItemCheckBoxSelected.BackColor = Color.FromArgb(254, 128, 62)

            Me.ToolStrip.MenuItemSeparator = Color.FromArgb(150, 150, 150)
            Me.ToolStrip.MenuItemText = SystemColors.MenuText
            Me.ToolStrip.MenuItemTextDisabled = SystemColors.GrayText
            Me.ToolStrip.MenuItemButtonSelected.BorderColor = Color.FromArgb(70, 70, 70)
            Me.ToolStrip.MenuItemButtonSelected.BackColor = Color.FromArgb(200, 200, 200)

            ' Content(3) only needs its row Default colours. It takes Body's Default element and
            ' replaces the fore colour.
            Me.Content(3).Body.Row.Default = Me.Panel.Body.Default
            Me.Content(3).Body.Row.Default.ForeColor = Color.FromArgb(55, 55, 81)

            ' Content(2) rows take the sub panel body states, which are equal to Body at this
            ' point.
            Me.Content(2).Body.Row.Default = Me.Panel.SubPanelBody.Default
            Me.Content(2).Body.Row.Highlight = Me.Panel.SubPanelBody.Highlight
            Me.Content(2).Body.Row.Lowlight = Me.Panel.SubPanelBody.Lowlight
            Me.Content(2).Body.PictureBorder = Color.FromArgb(127, 157, 185)

            ' Content(1) copies the Default and Disabled row states from Body and sets the picture
            ' border and first grouping splitter colour.
            Me.Content(1).Body.Row.Default = Me.Panel.Body.Default
            Me.Content(1).Body.Row.Disabled = Me.Panel.Body.Disabled
            Me.Content(1).Body.PictureBorder = Color.FromArgb(127, 157, 185)

            Me.Content(1).GroupingSplitterBg1 = Color.LightGray

            ' ContentColorSet is a structure, so assigning Nothing resets every field of
            ' Content(0) to its default before the list colours below are filled in.
            Me.Content(0) = Nothing
            Me.Content(0).Body.Row.Default = Me.Panel.Body.Default
            Me.Content(0).Body.Row.Default.BackColor = Color.FromArgb(252, 252, 252)
            Me.Content(0).Body.Row.Disabled = Me.Panel.Body.Disabled
            Me.Content(0).Body.Row.Highlight = Me.Panel.Body.Highlight
            Me.Content(0).Body.Row.Lowlight = Me.Panel.Body.Lowlight
            ' Only Content(0) gets a header here, a vertical blend from the system light colour to
            ' ControlTabMidColor.
            Me.Content(0).Body.Header.Default.BorderColor = Color.FromArgb(135, 135, 135)
            Me.Content(0).Body.Header.Default.ForeColor = SystemColors.ControlText
            Me.Content(0).Body.Header.Default.BackColor = SystemColors.ControlLight
            Me.Content(0).Body.Header.Default.BackColor2 = ControlTabMidColor
            Me.Content(0).Body.Header.Default.BackColorBlendStyle = ColorBlendStyle.Vertical
            ' Content(0) alternate rows use a light grey back colour, (238,238,238), against the
            ' (252,252,252) of normal rows.
            Me.Content(0).Body.AlternateRow.Default.BackColor = Color.FromArgb(238, 238, 238)
            Me.Content(0).Body.AlternateRow.Default.ForeColor = Color.Black
            Me.Content(0).Body.AlternateRow.Disabled.ForeColor = Color.DarkGray
        End Sub

        ''' <summary>
        ''' Sub New never sets FilterPanel, so this returns False for a default palette. It returns
        ''' True once the row Default back colour has been given any colour that is not empty.
        ''' </summary>
        Public ReadOnly Property FilterPanelOverridden() As Boolean
            Get
                Return Not Me.FilterPanel.Row.Default.BackColor.IsEmpty
            End Get
        End Property

        ''' <summary>
        ''' Works the same way as FilterPanelOverridden but tests the now playing list row back
        ''' colour. The constructor also leaves this one empty.
        ''' </summary>
        Public ReadOnly Property NowPlayingListOverridden() As Boolean
            Get
                Return Not Me.NowPlayingList.Row.Default.BackColor.IsEmpty
            End Get
        End Property

        ''' <summary>
        ''' Reads the colours of CurrentTheme, not of this instance, so calling it on a ThemeColors
        ''' that is not the current one still returns the current theme's border.
        ''' </summary>
        Public ReadOnly Property EffectiveCaptionBarBorderColor() As Color
            Get
                Dim borderColor As Color
                ' The PTop border is used only when the main player is docked in the top pane and
                ' that border is not empty. For example, a top pane dock with an empty PTop border
                ' falls back to the CaptionBar border.
                If LayoutConfiguration.MainPlayerDock <> WindowDock.TopPane OrElse CurrentTheme.Colors.Tabs.CaptionBarPTop.BorderLine.IsEmpty Then
                    borderColor = CurrentTheme.Colors.Tabs.CaptionBar.BorderLine
                Else
                    borderColor = CurrentTheme.Colors.Tabs.CaptionBarPTop.BorderLine
                End If
                Return borderColor
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Colours for individual controls. It is a class, so each ThemeColors creates its own instance
    ''' in its field initializer, and code that holds that instance sees later changes to it.
    ''' </summary>
    Public Class ControlElementsSet
        Public MessageHighlight As ColorElement
        Public ListHeader As ColorElement
        Public Counter As ColorElement
        Public SubscriptionCounter As ColorElement
        Public EpisodeNotPlayed As ColorElement
        Public EpisodeDownloadingColor As Color
        Public InputControl As ColorSet
        Public SearchBoxHeaderBar As ColorSet
        Public SearchBoxHeaderBarPTop As ColorSet
        Public SearchBoxCaptionBar As ColorSet
        Public SearchBoxSplitter As ColorElement
        Public TabHeader As ColorSet
        Public TabPanel As ColorSet
        Public Header As ColorElement
        Public Button As ColorSet
        Public FindButton As ColorElement
        Public RadioButton As ColorSet
        Public DropdownButton As ColorSet
        Public StarRating As ColorSet
        Public SystemPreferencesMenu As ColorSet
        Public DevicePreferencesMenu As ColorSet
        Public ProgressBarContainer As Color
        Public ProgressBar As ColorElement
        Public ProgressBarButton As ColorElement
        Public StrongLine As ColorElement
        Public FaintLine As ColorElement
        Public ArtworkFrame As Color
        Public ArtworkPictureScaler As ColorElement
        Public DownloadStateIndicator As Color
        Public ScrollBar As ScrollBarColorSet
        Public SliderButton As ColorSet
        Public SliderBar As ColorSet
        Public ArrowsDefaultColor As Color
        Public ArrowsHighlightColor As Color
        Public AlbumThumbColor As Color
        Public GenreThumbColor As Color
        Public TicketsButton As ColorElement
        Public TabControl As ColorSet
        Public PanelArrangementLargeTickBox As ColorElement
        Public PanelArrangementDropAreaIndicator As Color
        Public PanelArrangementDropRowIndicator As Color
        Public PanelArrangementArea As ColorElement
        Public PanelArrangementIconOutline As ColorElement
        Public PanelArrangementIconFill As ColorElement
    End Class

    ''' <summary>
    ''' One set of colours for a tab strip: background, tabs, separator, border line, add tab button
    ''' and the mask for inactive tab icons. TabsBarColorSet holds several of these.
    ''' </summary>
    Public Structure CaptionBarColorSet
        Public Background As ColorElement
        Public Tab As ColorSet
        Public Separator As Color
        Public BorderLine As Color
        Public AddTab As ColorElement
        Public InactiveTabIconMask As ColorElement
    End Structure

    ''' <summary>
    ''' Colours of a list body: header, rows, alternate rows, separators, picture border and scroll
    ''' bar. ContentColorSet wraps it and adds grouping colours.
    ''' </summary>
    Public Structure ContentBodyColorSet
        Public Header As ColorSet
        Public Row As ColorSet
        Public AlternateRow As ColorSet
        Public TrackSeparatorColors As ColorElement
        Public PictureBorder As Color
        Public ScrollBar As ScrollBarColorSet
    End Structure

    Public Structure ContentColorSet
        Public Body As ContentBodyColorSet
        Public GroupingHeader As ColorElement
        Public GroupingSplitterBg1 As Color
        Public GroupingSplitterBg2 As Color
        Public GroupingSplitterLRBg1 As Color
        Public GroupingSplitterLRBg2 As Color
        Public GroupingSubHeader As ColorElement
        Public ArtworkText As ColorElement
        Public TrackSeparator As ColorElement
        Public SmallAlbumsSeparatorColors As ColorElement
    End Structure

    ''' <summary>
    ''' Menubar and InLineMenubar both use this structure. Parent item colours are set only on
    ''' Menubar in the constructor.
    ''' </summary>
    Public Structure MenuColorSet
        Public ParentItemHighlight As ColorElement
        Public ParentItemPressed As ColorElement
        Public MenuItem As ColorElement
    End Structure

    ''' <summary>
    ''' Panel and the panels derived from it use this structure. Its SubPanel members start out
    ''' equal to Header and Body.
    ''' </summary>
    Public Structure PanelColorSet
        Public Header As ColorSet
        Public HeaderControl As ColorSet
        Public HeaderButtonOverride As ColorSet
        Public CommandButtonTextOverride As ColorElement
        Public CommandButtonInCaptionTextOverride As ColorElement
        Public CommandButtonIconOverride As Color
        Public CommandButtonInCaptionIconOverride As Color
        Public HeaderControlInCaption As ColorSet
        Public BarHeader As ColorSet
        Public TabSelector As ColorSet
        Public NowPlayingTabSelector As ColorSet
        Public SectionHeader As ColorSet
        Public SectionHeaderBorder2 As Color
        Public NowPlayingSectionHeader As ColorElement
        Public Body As ColorSet
        Public SubPanelHeader As ColorSet
        Public SubPanelHeaderBorder2 As Color
        Public SubPanelBody As ColorSet
        Public SubPanelScrollBar As ScrollBarColorSet
        Public StarRating As ColorSet
        Public LovedIcon As ColorSet
        Public NotLovedIcon As ColorSet
        Public ScrollBar As ScrollBarColorSet
    End Structure

    ''' <summary>
    ''' Player, SidebarPlayer and the other player layouts share this layout. Only Player and
    ''' SidebarPlayer receive values in the constructor.
    ''' </summary>
    Public Structure PlayerColorSet
        Public Background As ColorElement
        Public DisplayPanel As ColorElement
        Public TrackPosition As Color
        Public Speaker As ColorElement
        Public VolumeSlideBar As ColorElement
        Public VolumeButton As ColorElement
        Public MetroButtonDefault As ColorElement
        Public MetroButtonHighlight As ColorElement
        Public Control As ColorSet
        Public SettingActive As Color
        Public StarRating As ColorSet
        Public LoveRating As ColorElement
        Public ProgressBarBorder As Color
        Public ProgressBar As ColorElement
        Public ProgressBarMiddle As ColorElement
        Public ProgressButton As ColorElement
        Public SpectrumBase As Color
        Public SpectrumDefault As Color
        Public SpectrumDead As Color
        Public SpectrumLow As Color
        Public SpectrumMedium As Color
        Public SpectrumHigh As Color
        Public Wavebar As ColorElement
        Public WavebarInner As ColorElement
    End Structure

    ''' <summary>
    ''' The popup uses a single border colour plus one element for its body.
    ''' </summary>
    Public Structure PopupColorSet
        Public Border As Color
        Public Body As ColorElement
    End Structure

    ''' <summary>
    ''' Thumb, background and slider states for a scroll bar. The constructor sets none of them, so
    ''' all stay at their defaults.
    ''' </summary>
    Public Structure ScrollBarColorSet
        Public Thumb As ColorElement
        Public Background As ColorElement
        Public Slider As ColorSet
    End Structure

    ''' <summary>
    ''' Tab strip variants for the header bar and caption bar. EffectiveCaptionBarBorderColor
    ''' chooses between the CaptionBar and CaptionBarPTop border lines.
    ''' </summary>
    Public Structure TabsBarColorSet
        Public HeaderBar As CaptionBarColorSet
        Public HeaderBarAlt As CaptionBarColorSet
        Public HeaderBarPTop As CaptionBarColorSet
        Public HeaderBarPTopAltBackground As ColorElement
        Public HeaderBarBlended As CaptionBarColorSet
        Public CaptionBar As CaptionBarColorSet
        Public CaptionBarBlended As CaptionBarColorSet
        Public CaptionBarPTop As CaptionBarColorSet
        Public DropCursor As Color
    End Structure

    ''' <summary>
    ''' TextOverride is never set in the constructor, so it stays empty unless a skin assigns it.
    ''' </summary>
    Public Structure ToolBarColorSet
        Public Background As ColorElement
        Public Body As ColorElement
        Public TextOverride As Color
    End Structure

    ''' <summary>
    ''' Menu colours used by the tool strip drawing. The three menu parent colours are filled from
    ''' Menubar in the constructor, and the remaining fore colours stay empty there.
    ''' </summary>
    Public Structure ToolStripColorSet
        Public MenuParentHighlightBorder As Color
        Public MenuParentHighlightBackColor As Color
        Public MenuParentHighlightForeColor As Color
        Public MenuParentPressedBackColor As Color
        Public MenuParentPressedForeColor As Color
        Public MenuBorder As Color
        Public MenuHeader As ColorElement
        Public MenuItemBackground As Color
        Public MenuItemHighlightBg As Color
        Public MenuItemHighlightFg As Color
        Public MenuItemHighlightBorder As Color
        Public MenuItemMargin As Color
        Public MenuItemCheckBox As ColorElement
        Public MenuItemCheckBoxSelected As ColorElement
        Public MenuItemSeparator As Color
        Public MenuItemText As Color
        Public MenuItemTextDisabled As Color
        Public MenuItemButtonText As Color
        Public MenuItemButtonSelected As ColorElement
    End Structure

End Class
End Namespace
