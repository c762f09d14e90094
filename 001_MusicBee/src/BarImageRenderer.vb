' Builds the shared skin state: it picks and loads a skin file, fills in every color the skin left
' empty by copying or deriving it from related palette entries, and recolors the shared icon
' bitmaps to match. ApplySkinTheme is the entry point. Unless the system-theme setting is chosen,
' it calls LoadSkinFile, which reads the file through an ElementReader and calls
' ApplyPaneSettings; ApplySkinTheme then runs its fallbacks and finally ApplyButtonColors. All
' state lives in Shared fields, so the fallback steps only make sense after the skin has been
' read. RestoreWaveBarPanels and ReloadPanels later swap or rebuild LayoutPanels entries for the
' current bar size and progress-bar style.
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.IO

Partial Friend NotInheritable Class BarImageRenderer

#Region "Pane Variables"
    ' Current skin name
    Public Shared SkinPath As String
    ''' <summary>
    ''' Filled either by the skin reader or by the system-theme branch of ApplySkinTheme; the
    ''' reference is ReadOnly but its members are rewritten on every apply.
    ''' </summary>
    Public Shared ReadOnly DisplayConfig As New ThemeDefinitions.LayoutOptions
    ' Colors
    Public Shared ReadOnly SkinColors As New ThemeDefinitions.ThemePalette
    ' Array of control descriptors
    Public Shared ReadOnly LayoutPanels(22) As ButtonImages
    ''' <summary>
    ''' Keeps the SecondaryKind and regions that RestoreWaveBarPanels takes out of LayoutPanels
    ''' before overwriting them with wave-bar values, so they can be put back when the progress bar
    ''' is not the wave bar.
    ''' </summary>
    Private Shared ReadOnly BackupPanelElements(22) As ButtonImages
    ''' <summary>
    ''' Wave-bar descriptors read by RestoreWaveBarPanels; an entry may be Nothing, and then the
    ''' current regions are kept for indexes below 21.
    ''' </summary>
    Private Shared ReadOnly WaveBarElements(22) As ButtonImages
    ''' <summary>
    ''' RestoreWaveBarPanels does nothing while this is False; IsSkinActive exposes it.
    ''' </summary>
    Private Shared _skinActive As Boolean
    ''' <summary>
    ''' Reset to None on every ApplySkinTheme and then set to Overlay or Docked from the OS family,
    ''' the borders setting and the dock index.
    ''' </summary>
    Public Shared ArtDisplayMode As ArtMode
    Public Shared BaseOffset As Integer = 35
    Public Shared AnimationState As Integer = -1
    Public Shared HoverTabIndex As Integer = -1
    ''' <summary>
    ''' When True, ShowAlbumLine is forced on, and a custom skin outside the Dark-Metro folder does
    ''' not get Glow turned on.
    ''' </summary>
    Public Shared _forceDarkTheme As Boolean
    Public Shared ReadOnly BarBounds(1) As Integer
    Public Shared ReadOnly ButtonStates(1) As ChannelState
    Public Shared ReadOnly ButtonHoverStates(1) As ChannelState
    Public Shared ReadOnly ButtonPressedStates(1) As ChannelState
    Public Shared ContentPadding As Padding
#End Region

#Region "Generic Variables"

    Public Shared CompactLayout As Boolean
    ''' <summary>
    ''' When False, ApplySkinTheme turns on both Outlined and Glow.
    ''' </summary>
    Public Shared _isCustomSkin As Boolean = False
    Public Shared _hasMissingParts As Boolean
    Public Shared ExtraSpacing As Single = 0F
    Public Shared SidePanelVisible As Boolean
    Private Shared _hasLoadedOverlay As Boolean = False
    Private Shared _hasLoadedBackground As Boolean = False
    Private Shared _isLoadPending As Boolean
#End Region

    ''' <summary>
    ''' Applies the current skin end to end. It sets the base colors (hard-coded for the system
    ''' theme, otherwise from the file), adjusts borders and the scroll-bar grip to the player mode,
    ''' fills unset colors through ordered fallbacks, and then tints icons. A failed load does not
    ''' throw out of this method.
    ''' </summary>
    Public Shared Sub ApplySkinTheme()
        Dim scrollBarWidth As Integer
        Dim tabColors As ColorSchemeSet
        Dim toolColor As Color
        ' The system-theme branch reads no file: it sets layout flags and writes fixed palette
        ' colors directly, turning borders on.
        If Settings.SkinSettings.CurrentSkin = "Windows Theme" Then
            DisplayConfig.Enabled = True
            DisplayConfig.AutoSize = True
            DisplayConfig.Animated = True
            DisplayConfig.Movable = True
            Settings.SkinSettings.BordersActive = True
            SkinColors.ControlStyles.IconColors.Normal.AccentColor = Color.FromArgb(205, 205, 205)
            SkinColors.ControlStyles.IconColors.Hovered.AccentColor = Color.FromArgb(157, 157, 157)
            ' A single blended color serves as both the back and the gradient end of both
            ' tool-strip palettes, so tool strips get a flat fill.
            toolColor = ColorScheme.Blend(SystemColors.Control, SystemColors.ControlDark, 0.3)
            SkinColors.ToolStripStyle.BackColor = toolColor
            SkinColors.ToolStripStyle.GradientEndColor = toolColor
            SkinColors.ToolStripStyle.AccentColor = SystemColors.ControlText
            SkinColors.ControlStyles.RowColors.Normal.BorderColor = Color.FromArgb(200, 200, 200)
            SkinColors.ControlStyles.ToolStripColors.BackColor = toolColor
            SkinColors.ControlStyles.ToolStripColors.GradientEndColor = toolColor
            SkinColors.ControlStyles.ToolStripColors.AccentColor = SystemColors.ControlText
            SkinColors.ButtonStates.Primary.GlyphColor = Color.FromArgb(90, 90, 90)
            SkinColors.ControlStyles.CheckBoxColors.BorderColor = Color.FromArgb(210, 210, 210)
            SkinColors.ToolbarStyles.Background.BackColor = SystemColors.MenuBar
            SkinColors.ToolbarStyles.Background.GradientEndColor = SystemColors.MenuBar
            SkinColors.ToolbarStyles.TabColors.Normal.AccentColor = SystemColors.ControlText
            SkinColors.ToolbarStyles.TabColors.Selected.AccentColor = SystemColors.ControlText
            SkinColors.PanelStyle.Background.BackColor = Color.FromArgb(205, 205, 205)
            SkinColors.PanelStyle.ProgressColors.AccentColor = Color.FromArgb(223, 184, 60)
            SkinColors.PanelStyle.ProgressColors.HoverColor = Color.FromArgb(130, 130, 130)
            SkinColors.PanelStyle.ProgressHoverColors.AccentColor = Color.FromArgb(193, 156, 30)
            SkinColors.PanelStyle.ProgressHoverColors.HoverColor = Color.FromArgb(100, 100, 100)
            SkinColors.PanelStyle.LightLine = Color.FromArgb(180, 180, 180)
            SkinColors.PanelStyle.MidLine = Color.FromArgb(150, 150, 150)
            SkinColors.PanelStyle.DarkLine = Color.FromArgb(80, 80, 80)
            SkinColors.PanelStyle.DarkerLine = Color.FromArgb(70, 70, 70)
            SkinColors.PanelStyle.DarkestLine = Color.FromArgb(60, 60, 60)
            SkinColors.ButtonStates.Primary.ShadowStyle.BackColor = Color.FromArgb(180, 0, 0, 0)
            SkinColors.TabStyles(0).Headers.Inactive.Normal.BorderColor = Color.FromArgb(165, 165, 165)
            SkinColors.BarButtonStyle.BorderColor = Color.FromArgb(215, 215, 215)
            ' The header text style takes the panel header scheme with its gradient end set to its
            ' own back color, so header text sits on a flat fill.
            SkinColors.HeaderTextStyle = SkinColors.PanelStyle.HeaderScheme
            SkinColors.HeaderTextStyle.GradientEndColor = SkinColors.HeaderTextStyle.BackColor
        Else
            ' The 2-pixel margin is set before the skin file is read.
            DisplayConfig.Margin = New Padding(2)
            Try
                ' If loading fails, the setting is switched to a fixed fallback skin name and
                ' loading is tried again; that setting change persists. If the fallback also
                ' fails, borders are turned on and the method goes on with whatever the partial
                ' loads left behind.
                LoadSkinFile()
            Catch ex As Exception
                Try
                    Settings.SkinSettings.CurrentSkin = "MusicBee3.xmlc"
                    LoadSkinFile()
                Catch innerEx As Exception
                    Settings.SkinSettings.BordersActive = True
                End Try
            End Try
        End If
        ' An empty first panel slot flags that the skin lacks parts. The flag is only set here,
        ' never reset.
        If LayoutPanels(0) Is Nothing Then
            _hasMissingParts = True
        End If
        ' In caption-tabs or compact player mode, borders are turned off unless the skin is
        ' auto-sized.
        If SettingsHub.MainFormSettings.IsCaptionTabsMode() OrElse SettingsHub.MainFormSettings.PlayerMode = PlayerState.Compact Then
            If Settings.SkinSettings.BordersActive AndAlso Not DisplayConfig.AutoSize Then
                Settings.SkinSettings.BordersActive = False
            End If
        End If
        ' ReservedFlag is False when the layout is visible. Otherwise, the narrow scroll bar
        ' collapses the layout and sets it True; failing that, it is True only for a positive
        ' MinWidth.
        If DisplayConfig.Visible Then
            Settings.SkinSettings.ReservedFlag = False
        ElseIf Settings.SkinSettings.NarrowScrollBar Then
            DisplayConfig.Collapsed = True
            Settings.SkinSettings.ReservedFlag = True
        Else
            Settings.SkinSettings.ReservedFlag = DisplayConfig.MinWidth > 0
        End If
        If Settings.SkinSettings.ReservedFlag Then
            ' The grip gets at least ScaleTable(2). The offset uses MinWidth as an index into
            ' ScaleTable, so MinWidth must stay within that table's range.
            If DisplayConfig.GripWidth < DisplayScale.ScaleTable(2) Then
                DisplayConfig.GripWidth = DisplayScale.ScaleTable(2)
            End If
            If Settings.SkinSettings.NarrowScrollBar Then
                Settings.SkinSettings.ScrollBarOffset = DisplayScale.ScaleTable(8)
            Else
                Settings.SkinSettings.ScrollBarOffset = DisplayScale.ScaleTable(DisplayConfig.MinWidth)
            End If
        End If
        ' The grip must stay below half the scroll-bar width, or half of a halved width when
        ' ReservedFlag is set. With a 17-pixel bar and ReservedFlag, the width is 8, the limit is
        ' 8\2-1=3, and any grip of 3 or more becomes 2. Without the flag, the limit is 7 and the
        ' grip becomes 6. This clamp runs after the ScaleTable minimum, so it wins.
        scrollBarWidth = SystemInformation.VerticalScrollBarWidth
        If Settings.SkinSettings.ReservedFlag Then
            scrollBarWidth \= 2
        End If
        If DisplayConfig.GripWidth >= scrollBarWidth \ 2 - 1 Then
            DisplayConfig.GripWidth = scrollBarWidth \ 2 - 2
        End If
        ' Non-custom skins and skins in the Dark-Metro Series folder get both Outlined and Glow;
        ' other custom skins get only Glow, and only when dark theme is not forced. Outlined is
        ' otherwise left as loaded.
        If Not _isCustomSkin OrElse Settings.SkinSettings.CurrentSkin.StartsWith("Dark-Metro Series\") Then
            DisplayConfig.Outlined = True
            DisplayConfig.Glow = True
        ElseIf Not _forceDarkTheme Then
            DisplayConfig.Glow = True
        End If
        ' AndAlso binds tighter than OrElse, so this reads (MultiLine AndAlso Outlined) OrElse
        ' _forceDarkTheme.
        SettingsHub.PlayerControlSettings.ShowAlbumLine = SettingsHub.PlayerControlSettings.MultiLine AndAlso DisplayConfig.Outlined OrElse _forceDarkTheme
        ArtDisplayMode = ArtMode.None
        ' Artwork is drawn into the title area only when the OS family value is at least 4 and
        ' borders are off. Dock index 0 gives Overlay; index 4, or a resizing layout, leaves None;
        ' any other index gives Docked.
        If CInt(AppEnvironment.OsFamily) >= 4 AndAlso Not Settings.SkinSettings.BordersActive Then
            If DisplayConfig.DockIndex = 0 Then
                ArtDisplayMode = ArtMode.Overlay
            ElseIf DisplayConfig.DockIndex <> 4 AndAlso Not DisplayConfig.Resizing Then
                ArtDisplayMode = ArtMode.Docked
            End If
        End If
        Dim index As Integer
        Dim icons As Bitmap()
        ' The title-bar background is replaced with a 1x28 premultiplied bitmap filled with the
        ' base back color, presumably stretched across the title area. The old bitmap is disposed
        ' first.
        If ArtDisplayMode <> ArtMode.None AndAlso Not SkinColors.BaseStyle.BackColor.IsEmpty Then
            IconResources.TitleBarBackground.Dispose()
            IconResources.TitleBarBackground = New Bitmap(1, 28, PixelFormat.Format32bppPArgb)
            Using g As Graphics = Graphics.FromImage(IconResources.TitleBarBackground)
                g.Clear(SkinColors.BaseStyle.BackColor)
            End Using
        End If
        ' Hovered active and hot tab headers copy their Normal colors, so hovering over those
        ' headers changes nothing.
        SkinColors.TabStyles(0).Headers.Active.Hovered.BackColor = SkinColors.TabStyles(0).Headers.Active.Normal.BackColor
        SkinColors.TabStyles(0).Headers.Active.Hovered.GradientEndColor = SkinColors.TabStyles(0).Headers.Active.Normal.GradientEndColor
        SkinColors.TabStyles(0).Headers.Hot.Hovered.BackColor = SkinColors.TabStyles(0).Headers.Hot.Normal.BackColor
        SkinColors.TabStyles(0).Headers.Hot.Hovered.GradientEndColor = SkinColors.TabStyles(0).Headers.Hot.Normal.GradientEndColor
        ' TabHeaderStyle aliases the active headers. The toolbar button scheme takes the
        ' disabled-mark Normal colors but the Selected accent.
        SkinColors.TabHeaderStyle = SkinColors.TabStyles(0).Headers.Active
        SkinColors.ToolbarStyles.ButtonScheme = SkinColors.DisabledButtonMark.Normal
        SkinColors.ToolbarStyles.ButtonScheme.AccentColor = SkinColors.DisabledButtonMark.Selected.AccentColor
        If SkinColors.ToolbarStyles.ButtonHoverScheme.BackColor.IsEmpty Then
            SkinColors.ToolbarStyles.ButtonHoverScheme = SkinColors.TabStyles(0).Headers.Inactive.Normal
        End If
        If SkinColors.ToolbarStyles.CustomButtonColors.Normal.BackColor.IsEmpty Then
            SkinColors.ToolbarStyles.ActiveButtonColors = SkinColors.DisabledButtonMark
            SkinColors.ToolbarStyles.ActiveButtonColors.Normal.BorderColor = SkinColors.ToolbarStyles.SearchBoxColors.Normal.BorderColor
        Else
            SkinColors.ToolbarStyles.ActiveButtonColors = SkinColors.ToolbarStyles.CustomButtonColors
        End If
        Dim nodeColors As ColorScheme
        Dim menuBackColor As Color
        Dim isDark As Boolean
        Dim iconSets As Bitmap()()
        ' Each block from here on treats an empty BackColor or AccentColor as 'not set by the
        ' skin' and copies a related entry. Order matters: SliderColors and
        ' ListViewStyles.InputColors copy ScrollBarColors only after ScrollBarColors has itself
        ' fallen back to InputColors.
        If SkinColors.FocusedTextBoxFrame.Active.Normal.BackColor.IsEmpty Then
            ' FocusColor is saved across the whole-frame copy so the focused frame keeps its own
            ' focus color.
            Dim focusColor As Color = SkinColors.FocusedTextBoxFrame.FocusColor
            SkinColors.FocusedTextBoxFrame = SkinColors.TextBoxFrame
            SkinColors.FocusedTextBoxFrame.FocusColor = focusColor
        End If
        ' The alternate menu icons are copied once; a non-empty MenuSubIconAlt stops later calls
        ' from copying them again.
        If IconResources.MenuArrowIcon IsNot Nothing AndAlso IconResources.MenuSubIconAlt Is Nothing Then
            IconResources.MenuArrowIconAlt = ImageLoader.CopyImage(IconResources.MenuArrowIcon)
            IconResources.MenuRadioIconAlt = ImageLoader.CopyImage(IconResources.MenuRadioIcon)
            IconResources.MenuCheckIconAlt = ImageLoader.CopyImage(IconResources.MenuCheckIcon)
            IconResources.MenuSubIconAlt = ImageLoader.CopyImage(IconResources.MenuSubIcon)
        End If
        ' ApplyButtonColors reads ActiveIconColors, so this fallback must run before it.
        If SkinColors.ControlStyles.ActiveIconColors.Normal.AccentColor.IsEmpty Then
            SkinColors.ControlStyles.ActiveIconColors = SkinColors.ControlStyles.ButtonColors
        End If
        If SkinColors.ControlStyles.ScrollBarColors.StateColors.Normal.BackColor.IsEmpty Then
            SkinColors.ControlStyles.ScrollBarColors = SkinColors.ControlStyles.InputColors
        End If
        If SkinColors.ControlStateColors.StateColors.Normal.BackColor.IsEmpty Then
            SkinColors.ControlStateColors = SkinColors.ControlStyles.InputColors
        End If
        If SkinColors.SliderThumbStyle.Normal.BackColor.IsEmpty Then
            SkinColors.SliderThumbStyle = SkinColors.ControlStyles.ThumbColors
        End If
        If SkinColors.SliderColors.StateColors.Normal.BackColor.IsEmpty Then
            SkinColors.SliderColors = SkinColors.ControlStyles.ScrollBarColors
        End If
        If SkinColors.ListViewStyles.InputColors.StateColors.Normal.BackColor.IsEmpty Then
            SkinColors.ListViewStyles.InputColors = SkinColors.ControlStyles.ScrollBarColors
        End If
        If SkinColors.TreeColors.StateColors.Normal.BackColor.IsEmpty Then
            SkinColors.TreeColors = SkinColors.ControlStyles.InputColors
        End If
        ' Tree node colors are derived from the TabStyles(2) active header. The back is darkened
        ' by 0.05. Gradient and border blend toward the back by 0.25 and 0.11 on light headers, or
        ' 0.4 and 0.22 on dark ones. Tree back and line blend the gradient end toward the accent
        ' by 0.6 and 0.33.
        If SkinColors.TreeNodeStyle.BackColor.IsEmpty Then
            nodeColors = SkinColors.TabStyles(2).Headers.Active.Normal
            isDark = ColorScheme.IsDark(nodeColors.BackColor)
            SkinColors.TreeNodeStyle.BackColor = ColorScheme.ShiftBrightness(nodeColors.BackColor, -0.05F)
            SkinColors.TreeNodeStyle.GradientEndColor = nodeColors.BlendWithBack(If(Not isDark, 0.25, 0.4))
            SkinColors.TreeNodeStyle.BorderColor = nodeColors.BlendWithBack(If(Not isDark, 0.11, 0.22))
            SkinColors.TreeNodeStyle.AccentColor = nodeColors.AccentColor
            SkinColors.TreeBackColor = ColorScheme.Blend(SkinColors.TreeNodeStyle.GradientEndColor, SkinColors.TreeNodeStyle.AccentColor, 0.6)
            SkinColors.TreeLineColor = ColorScheme.Blend(SkinColors.TreeNodeStyle.GradientEndColor, SkinColors.TreeNodeStyle.AccentColor, 0.33)
        End If
        If SkinColors.ToolStripStyle.BackColor.IsEmpty Then
            SkinColors.ToolStripStyle = SkinColors.ControlStyles.ToolStripColors
        End If
        ' Separator back, border and accent are the thumb back color brightened by 0.09, 0.24 and
        ' 0.5, giving three increasing steps.
        If SkinColors.MenuSeparatorStyle.BackColor.IsEmpty Then
            menuBackColor = SkinColors.ControlStyles.ThumbColors.Normal.BackColor
            SkinColors.MenuSeparatorStyle.BackColor = ColorScheme.ShiftBrightness(menuBackColor, 0.09F)
            SkinColors.MenuSeparatorStyle.BorderColor = ColorScheme.ShiftBrightness(menuBackColor, 0.24F)
            SkinColors.MenuSeparatorStyle.AccentColor = ColorScheme.ShiftBrightness(menuBackColor, 0.5F)
        End If
        If SkinColors.TabStyles(0).SeparatorColor.IsEmpty Then
            SkinColors.TabStyles(0).SeparatorColor = SkinColors.TabStyles(0).Headers.Active.Normal.BlendWithBack(0.1)
        End If
        ' TabStyles(1) uses its separator as its border line, and TabStyles(2) borrows that
        ' separator when it has none.
        If SkinColors.TabStyles(1).BorderLine.IsEmpty Then
            SkinColors.TabStyles(1).BorderLine = SkinColors.TabStyles(1).SeparatorColor
        End If
        If SkinColors.TabStyles(2).SeparatorColor.IsEmpty Then
            SkinColors.TabStyles(2).SeparatorColor = SkinColors.TabStyles(1).SeparatorColor
        End If
        If SkinColors.ToolbarStyles.Background.BackColor.IsEmpty Then
            SkinColors.ToolbarStyles.Background.BackColor = SkinColors.DisabledButtonMark.Normal.BlendWithBack(0.2)
            SkinColors.ToolbarStyles.Background.GradientEndColor = SkinColors.ToolbarStyles.Background.BackColor
        End If
        ' Slot 0 of each of the 19 library icon arrays is the base image. Slot 1 becomes the same
        ' bitmap when no menu icon color is set, or else a tinted copy, so every array needs at
        ' least two slots.
        IconResources.LoadLibraryIcons()
        iconSets = New Bitmap()() {IconResources.MusicLibraryIcons, IconResources.PodcastsIcons, IconResources.AudioBooksIcons, IconResources.VideoIcons, IconResources.RadioIcons, IconResources.InboxIcons, IconResources.HistoryIcons, IconResources.BookmarkIcons, IconResources.SearchResultsIcons, IconResources.PlaylistNowPlayingIcons, IconResources.MusicExplorerIcons, IconResources.PlaylistDirectoryIcons, IconResources.PlaylistAutoDjIcons, IconResources.PlaylistIcons, IconResources.PlaylistSmartIcons, IconResources.PlaylistMixerIcons, IconResources.UpcomingReleasesIcons, IconResources.RecentIcons, IconResources.FolderIcons}
        For index = 0 To iconSets.Length - 1
            icons = iconSets(index)
            If SkinColors.MenuIconColor.IsEmpty Then
                icons(1) = icons(0)
            Else
                icons(1) = ImageLoader.CreateTinted(icons(0), SkinColors.MenuIconColor)
            End If
        Next
        ' Runs after the ActiveIconColors fallback above, which it depends on.
        ApplyButtonColors()
        ImageLoader.Tint(IconResources.HomeIcon, SkinColors.TabHeaderStyle.Normal.AccentColor)
        ' Without a header fill, the header style copies the link style and drops the border back
        ' color.
        If SkinColors.HeaderStyle.Fill.BackColor.IsEmpty Then
            SkinColors.HeaderStyle = SkinColors.LinkStyle
            SkinColors.HeaderStyle.Border.BackColor = Color.Empty
        End If
        tabColors = SkinColors.TabHeaderStyle
        ' The playing-alert icons are drawn only once. If only the paused icons are missing, they
        ' reuse the playing icons.
        If IconResources.PlayingAlertIcon Is Nothing Then
            IconResources.PlayingAlertIcon = ArtworkIcons.CreateCheckBitmap(tabColors.Normal.AccentColor, True, True)
            IconResources.PlayingAlertSelectedIcon = ArtworkIcons.CreateCheckBitmap(tabColors.Selected.AccentColor, True, True)
            IconResources.PlayingAlertPausedIcon = ArtworkIcons.CreateCheckBitmap(tabColors.Normal.AccentColor, False, True)
            IconResources.PlayingAlertPausedIconMirrored = ArtworkIcons.CreateCheckBitmap(tabColors.Selected.AccentColor, False, True)
        ElseIf IconResources.PlayingAlertPausedIcon Is Nothing Then
            IconResources.PlayingAlertPausedIcon = IconResources.PlayingAlertIcon
            IconResources.PlayingAlertPausedIconMirrored = IconResources.PlayingAlertSelectedIcon
        End If
        ' Each toolbar icon is tinted only when the skin supplies its color; otherwise it keeps
        ' its current pixels.
        If Not SkinColors.ToolbarStyles.GripColor.IsEmpty Then
            ImageLoader.Tint(IconResources.ToolbarGripIcon, SkinColors.ToolbarStyles.GripColor)
        End If
        If Not SkinColors.ToolbarStyles.BackIconScheme.BackColor.IsEmpty Then
            ImageLoader.Tint(IconResources.ToolbarBackIcon, SkinColors.ToolbarStyles.BackIconScheme.BackColor)
        End If
        If Not SkinColors.ToolbarStyles.OverflowColor.IsEmpty Then
            ImageLoader.Tint(IconResources.ToolbarOverflowIcon, SkinColors.ToolbarStyles.OverflowColor)
        End If
        ' Drop-down buttons fall back to the menu button colors.
        If SkinColors.ToolbarStyles.DropDownButtonColors.Normal.BackColor.IsEmpty Then
            SkinColors.ToolbarStyles.DropDownButtonColors = SkinColors.ToolbarStyles.MenuButtonColors
        End If
    End Sub

    ''' <summary>
    ''' Resolves which file to load, reads it with the reader flags cleared, and then applies
    ''' defaults that depend on which flags the read set. A FileNotFoundException that survives one
    ''' extension swap, or a missing title-bar image on a non-auto-size skin, propagates to
    ''' ApplySkinTheme.
    ''' </summary>
    Private Shared Sub LoadSkinFile()
        Dim elements As ElementReader = Nothing
        elements = New ElementReader(elements)
        Dim skinFile As FilePath2 = Settings.SkinSettings.GetCurrentSkinFolder()
        Dim candidates As List(Of FilePath2)
        Dim sourceColors As Color(), targetColors As Color()
        Dim folderName As String, extension As String
        ' The random choice takes any file whose extension is a substring of ".xml.xmlc" ('.xml'
        ' is found at index 0 and '.xmlc' at index 4). If the search finds nothing, Next(0)
        ' returns 0, candidates(0) throws, and the fixed fallback file is used.
        If Settings.SkinSettings.CurrentSkin = "#Random#" Then
            Try
                candidates = New List(Of FilePath2)()
                Dim picker As Random
                For Each file As FilePath2 In FileServices.FileServices.FileSearch.FindFiles(AppEnvironment.SkinsFolder, "*.*", FileServices.SearchOption.AllDirectories, False)
                    If file.GetExtension().Length > 0 AndAlso ".xml.xmlc".IndexOf(file.GetExtension(), StringComparison.OrdinalIgnoreCase) <> -1 Then
                        candidates.Add(file)
                    End If
                Next
                picker = New Random()
                skinFile = candidates(picker.Next(candidates.Count))
            Catch ex As Exception
                skinFile = TempFiles.ResolveFile(AppEnvironment.SkinsFolder, "MusicBee3.xmlc")
            End Try
            ' The active skin folder is updated to match the chosen file only when one was already
            ' set.
            If Not Settings.SkinSettings.ActiveSkinFolder.IsEmpty() Then
                Settings.SkinSettings.ActiveSkinFolder = Settings.SkinSettings.FindMatchingSkin(skinFile)
            End If
        End If
        ' SkinPath has no extension and includes the folder unless the file sits directly in
        ' 'Skins'. For example, Skins\A.xmlc gives 'A', and Skins\B\A.xmlc gives 'B\A'.
        folderName = skinFile.GetDirectory().GetName()
        SkinPath = If(folderName = "Skins", "", folderName & "\") & skinFile.GetNameWithoutExtension()
        ' The flags are cleared so that values from a previous load cannot leak into this one; the
        ' read sets them, and the checks below test them.
        elements.OptionB = False
        elements.OptionC = False
        elements.OptionA = False
        elements.OptionD = False
        elements.OptionG = False
        elements.OptionE = False
        elements.OptionF = False
        elements.SearchBorderColor = Color.Empty
        elements.OptionH = False
        elements.OptionI = False
        elements.LoadHandler = New FileHandler(AddressOf elements.ReadSkinElements)
        ' On FileNotFound, the other of .xml and .xmlc is tried once. CurrentSkin then has its
        ' trailing extension replaced, so 'B\A.xmlc' becomes 'B\A.xml'. This assumes CurrentSkin
        ' ends with the same extension as the file.
        Try
            elements.LoadHandler.Invoke(skinFile)
        Catch ex As FileNotFoundException
            extension = skinFile.GetExtension()
            If String.Compare(extension, ".xmlc", StringComparison.OrdinalIgnoreCase) = 0 Then
                skinFile.SetExtension(".xml")
            Else
                skinFile.SetExtension(".xmlc")
            End If
            elements.LoadHandler.Invoke(skinFile)
            Settings.SkinSettings.CurrentSkin = Settings.SkinSettings.CurrentSkin.Substring(0, Settings.SkinSettings.CurrentSkin.Length - extension.Length) & skinFile.GetExtension()
        End Try
        ' A non-auto-size skin must provide a title-bar image. The thrown exception sends
        ' ApplySkinTheme to its fallback skin.
        If Not DisplayConfig.AutoSize AndAlso IconResources.TitleBarBackground Is Nothing Then
            MessageBox.Show("Unable to load skin: " & Settings.SkinSettings.CurrentSkin, "MusicBee")
            Throw New FileNotFoundException()
        End If
        ' Normal menu icons are tinted with the highlight color. The alternate icons map two fixed
        ' grays onto the highlight style's back and accent colors.
        If Not SkinColors.MenuHighlightColor.IsEmpty Then
            ImageLoader.Tint(IconResources.MenuArrowIcon, SkinColors.MenuHighlightColor)
            sourceColors = New Color() {Color.FromArgb(90, 90, 90), Color.FromArgb(220, 220, 220)}
            targetColors = New Color() {SkinColors.MenuHighlightStyle.BackColor, SkinColors.MenuHighlightStyle.AccentColor}
            ImageLoader.Tint(IconResources.MenuArrowIconAlt, sourceColors, targetColors)
            ImageLoader.Tint(IconResources.MenuCheckIcon, SkinColors.MenuHighlightColor)
            ImageLoader.Tint(IconResources.MenuCheckIconAlt, sourceColors, targetColors)
            ImageLoader.Tint(IconResources.MenuRadioIcon, SkinColors.MenuHighlightColor)
            ImageLoader.Tint(IconResources.MenuRadioIconAlt, sourceColors, targetColors)
            ImageLoader.Tint(IconResources.MenuSubIcon, SkinColors.MenuHighlightColor)
        End If
        ' A skin with an inactive panel fill uses the bottom-pane style here; without a fill, only
        ' its background is copied into the panel style.
        If Not SkinColors.InactivePanelStyle.Fill.BackColor.IsEmpty Then
            ApplyPaneSettings(PanelPlacement.BottomPane)
        ElseIf Not SkinColors.InactivePanelStyle.Background.BackColor.IsEmpty Then
            SkinColors.PanelStyle.Background = SkinColors.InactivePanelStyle.Background
        End If
        ' Recomputed after the pane style is chosen so the header text follows the selected pane.
        SkinColors.HeaderTextStyle = SkinColors.PanelStyle.HeaderScheme
        SkinColors.HeaderTextStyle.GradientEndColor = SkinColors.HeaderTextStyle.BackColor
        ' Re-chooses the pane style for the configured player-control dock, replacing the
        ' bottom-pane choice, and sets OptionC so the border default below is skipped.
        If Not SkinColors.InactivePanelStyle.Fill.BackColor.IsEmpty Then
            elements.OptionC = True
            ApplyPaneSettings(SettingsHub.ContentLayoutSettings.PlayerControlDock)
        End If
        ' List views copy the control styles, but rows use the thumb colors with Selected equal to
        ' Normal, so selected rows look unselected.
        SkinColors.ListViewStyles = SkinColors.ControlStyles
        SkinColors.ListViewStyles.RowColors = SkinColors.ControlStyles.ThumbColors
        SkinColors.ListViewStyles.RowColors.Selected = SkinColors.ListViewStyles.RowColors.Normal
        SkinColors.ListViewStyles.InputColors = SkinColors.ControlStyles.ScrollBarColors
        SkinColors.ToolbarStyles.SearchBoxColors.Disabled.BackColor = SkinColors.ToolbarStyles.SearchBoxColors.Normal.BackColor
        If Not elements.OptionC Then
            SkinColors.PanelStyle.Border = SkinColors.PanelStyle.BorderColors.Normal
        End If
        If Not elements.OptionA Then
            SkinColors.MenuSelectedStyle = SkinColors.MenuItemStyle
        End If
        ' Dark rows (GetBrightness, 0 to 1, below 0.18) on a fixed layout, with OptionE unset and
        ' OptionF set, get the dark directory icon and a light gray explorer icon.
        If Not DisplayConfig.Movable AndAlso Not elements.OptionE AndAlso SkinColors.ControlStyles.RowColors.Normal.BackColor.GetBrightness() < 0.18 AndAlso elements.OptionF Then
            IconResources.PlaylistDirectoryIcons(0) = IconResources.PlaylistDirectoryDarkIcon
            ImageLoader.Tint(IconResources.MusicExplorerIcons(0), Color.FromArgb(185, 185, 185))
        End If
        If Not elements.OptionD Then
            SkinColors.ToolbarStyles.CaptionTabColors = SkinColors.ToolbarStyles.TabColors
        End If
        SkinColors.ToolbarStyles.SearchButtonColors.Normal.BorderColor = elements.SearchBorderColor
        ' A transparent pixel at (8,3) of the device icon selects the small ready icon, so the
        ' icon must be at least 9x4 pixels.
        If Not DisplayConfig.Movable AndAlso Not elements.OptionG Then
            If IconResources.DeviceIcons(0).GetPixel(8, 3).A = 0 Then
                IconResources.DeviceReadyIcons(0) = IconResources.DeviceReadySmallIcon
            End If
        End If
    End Sub

    ''' <summary>
    ''' True only when slot 11 exists and its SecondaryKind is the progress bar; an empty slot gives
    ''' False.
    ''' </summary>
    Public Shared Function HasProgressBarStyle() As Boolean
        Return LayoutPanels(11) IsNot Nothing AndAlso LayoutPanels(11).SecondaryKind = ControlId.ProgressBar
    End Function

    ''' <summary>
    ''' The top pane uses the dialog style when the skin defines a dialog fill; every other
    ''' placement uses the inactive panel style. A missing header scheme is made by darkening the
    ''' fill by 0.075.
    ''' </summary>
    Private Shared Sub ApplyPaneSettings(placement As PanelPlacement)
        SkinColors.PanelStyle = If(placement = PanelPlacement.TopPane AndAlso Not SkinColors.DialogStyle.Fill.BackColor.IsEmpty, SkinColors.DialogStyle, SkinColors.InactivePanelStyle)
        If SkinColors.PanelStyle.HeaderScheme.BackColor.IsEmpty Then
            SkinColors.PanelStyle.HeaderScheme.BackColor = ColorScheme.ShiftBrightness(SkinColors.PanelStyle.Fill.BackColor, -0.075F)
            SkinColors.PanelStyle.HeaderScheme.GradientEndColor = ColorScheme.ShiftBrightness(SkinColors.PanelStyle.Fill.GradientEndColor, -0.075F)
        End If
    End Sub

    ''' <summary>
    ''' Slot 0 of each icon array is the normal icon and slot 1 the active one. Base icons are
    ''' tinted only when a normal icon color is set; otherwise device icons fall back to the palette
    ''' accent. The first set of hover icons is created only once, but every slot-1 variant is
    ''' rebuilt on each call from slot 0.
    ''' </summary>
    Private Shared Sub ApplyButtonColors()
        Dim iconColor As Color = SkinColors.ControlStyles.IconColors.Normal.AccentColor
        If Not iconColor.IsEmpty Then
            ImageLoader.Tint(IconResources.ShuffleIcons(0), iconColor)
            ImageLoader.Tint(IconResources.RepeatIcons(0), iconColor)
            ImageLoader.Tint(IconResources.DownloadButtonIcons(0), iconColor)
        Else
            iconColor = SkinColors.ControlStyles.ColorPalette.AccentColor
        End If
        ImageLoader.Tint(IconResources.DeviceIcons(0), iconColor)
        ' Busy device icons are 0.075 darker than the normal icon color.
        ImageLoader.Tint(IconResources.DeviceBusyIcons(0), ColorScheme.ShiftBrightness(iconColor, -0.075F))
        ImageLoader.Tint(IconResources.DeviceReadyIcons(0), iconColor)
        Dim hoverColor As Color
        If Not SkinColors.ControlStyles.IconColors.Hovered.AccentColor.IsEmpty Then
            hoverColor = SkinColors.ControlStyles.IconColors.Hovered.AccentColor
        Else
            ' Without a skin hover color, hover is a blend of light gray and the button back color
            ' at 0.85.
            hoverColor = ColorScheme.Blend(Color.FromArgb(200, 200, 200), SkinColors.ControlStyles.ButtonColors.Normal.BackColor, 0.85)
        End If
        If IconResources.ShuffleHoverIcons(0) Is Nothing Then
            IconResources.ShuffleHoverIcons(0) = ImageLoader.CreateTinted(IconResources.ShuffleIcons(0), hoverColor)
            IconResources.RepeatHoverIcons(0) = ImageLoader.CreateTinted(IconResources.RepeatIcons(0), hoverColor)
            IconResources.DeviceHoverIcons(0) = ImageLoader.CreateTinted(IconResources.DeviceIcons(0), hoverColor)
        End If
        If IconResources.DeviceBusyHoverIcons(0) Is Nothing Then
            ' Busy hover sits three quarters of the way from the icon color toward the hover
            ' color.
            IconResources.DeviceBusyHoverIcons(0) = ImageLoader.CreateTinted(IconResources.DeviceBusyIcons(0), ColorScheme.Blend(iconColor, hoverColor, 0.75))
        End If
        iconColor = SkinColors.ControlStyles.ActiveIconColors.Normal.AccentColor
        IconResources.ShuffleIcons(1) = ImageLoader.CreateTinted(IconResources.ShuffleIcons(0), iconColor)
        IconResources.RepeatIcons(1) = ImageLoader.CreateTinted(IconResources.RepeatIcons(0), iconColor)
        IconResources.DeviceIcons(1) = ImageLoader.CreateTinted(IconResources.DeviceIcons(0), iconColor)
        IconResources.DownloadButtonIcons(1) = ImageLoader.CreateTinted(IconResources.DownloadButtonIcons(0), iconColor)
        IconResources.DeviceBusyIcons(1) = ImageLoader.CreateTinted(IconResources.DeviceBusyIcons(0), iconColor)
        IconResources.DeviceReadyIcons(1) = ImageLoader.CreateTinted(IconResources.DeviceReadyIcons(0), iconColor)
        hoverColor = SkinColors.ControlStyles.ActiveIconColors.Hovered.AccentColor
        IconResources.ShuffleHoverIcons(1) = ImageLoader.CreateTinted(IconResources.ShuffleHoverIcons(0), hoverColor)
        IconResources.RepeatHoverIcons(1) = ImageLoader.CreateTinted(IconResources.RepeatHoverIcons(0), hoverColor)
        IconResources.DeviceHoverIcons(1) = ImageLoader.CreateTinted(IconResources.DeviceIcons(0), hoverColor)
        IconResources.DeviceBusyHoverIcons(1) = ImageLoader.CreateTinted(IconResources.DeviceBusyIcons(0), ColorScheme.Blend(iconColor, hoverColor, 0.75))
        ' The search icon is tinted with the pressed accent; the alternate slot shares the same
        ' bitmap unless an alternate accent is set.
        Dim searchIcon As Bitmap = IconResources.SearchMenuButtonIcons(0)
        ImageLoader.Tint(searchIcon, SkinColors.ToolbarStyles.SearchButtonColors.Pressed.AccentColor)
        If SkinColors.ToolbarStyles.SearchButtonAltColors.Pressed.AccentColor.IsEmpty Then
            IconResources.SearchMenuButtonIcons(1) = searchIcon
        Else
            IconResources.SearchMenuButtonIcons(1) = ImageLoader.CreateTinted(searchIcon, SkinColors.ToolbarStyles.SearchButtonAltColors.Pressed.AccentColor)
        End If
        ImageLoader.Tint(IconResources.SelectorIcon, If(Not SkinColors.ButtonTextColor.IsEmpty, SkinColors.ButtonTextColor, SkinColors.DisabledButtonMark.Normal.AccentColor))
        ImageLoader.Tint(IconResources.SortAscendingIcon, SkinColors.ControlStyles.CheckBoxColors.AccentColor)
        ImageLoader.Tint(IconResources.SortDescendingIcon, SkinColors.ControlStyles.CheckBoxColors.AccentColor)
        ImageLoader.Tint(IconResources.ExpandIcon, SkinColors.ControlStyles.RowColors.Normal.AccentColor)
        ImageLoader.Tint(IconResources.CollapseIcon, SkinColors.ControlStyles.RowColors.Normal.AccentColor)
        ' A new badge bitmap is drawn on every call. The ellipse is inset from the edges: with
        ' BaseUnit 16 it covers x 2.3, y 2.0, width 12.3, height 12. The red grid is drawn on top.
        IconResources.ErrorBadgeIcon = New Bitmap(DisplayScale.BaseUnit, DisplayScale.BaseUnit, PixelFormat.Format32bppPArgb)
        Using g As Graphics = Graphics.FromImage(IconResources.ErrorBadgeIcon)
            g.PixelOffsetMode = PixelOffsetMode.Half
            g.SmoothingMode = SmoothingMode.AntiAlias
            Using brush As New SolidBrush(SkinColors.TabHeaderStyle.Normal.BlendWithBack(0.06))
                g.FillEllipse(brush, New RectangleF(2.3F, 2.0F, DisplayScale.BaseUnit - 3.7F, CSng(DisplayScale.BaseUnit - 4)))
            End Using
            ArtworkIcons.DrawGrid(g, New Point(0, 0), Color.FromArgb(196, 0, 0), True)
        End Using
        ' The selected and hovered arrow variants start as the base bitmaps and are replaced by
        ' tinted copies only when the skin sets those arrow colors.
        IconResources.MoveUpSelectedIcon = IconResources.MoveUpIcon
        IconResources.SpareBitmapUq = IconResources.MoveUpIcon
        IconResources.MoveDownSelectedIcon = IconResources.MoveDownIcon
        IconResources.MoveDownHoveredIcon = IconResources.MoveDownIcon
        If Not SkinColors.ToolbarStyles.ArrowColors.Normal.AccentColor.IsEmpty Then
            ImageLoader.Tint(IconResources.MoveUpIcon, SkinColors.ToolbarStyles.ArrowColors.Normal.AccentColor)
            ImageLoader.Tint(IconResources.MoveDownIcon, SkinColors.ToolbarStyles.ArrowColors.Normal.AccentColor)
            If Not SkinColors.ToolbarStyles.ArrowColors.Selected.AccentColor.IsEmpty Then
                IconResources.MoveUpSelectedIcon = ImageLoader.CreateTinted(IconResources.MoveUpIcon, SkinColors.ToolbarStyles.ArrowColors.Selected.AccentColor)
                IconResources.MoveDownSelectedIcon = ImageLoader.CreateTinted(IconResources.MoveDownIcon, SkinColors.ToolbarStyles.ArrowColors.Selected.AccentColor)
            End If
            If Not SkinColors.ToolbarStyles.ArrowColors.Hovered.AccentColor.IsEmpty Then
                IconResources.SpareBitmapUq = ImageLoader.CreateTinted(IconResources.MoveUpIcon, SkinColors.ToolbarStyles.ArrowColors.Hovered.AccentColor)
                IconResources.MoveDownHoveredIcon = ImageLoader.CreateTinted(IconResources.MoveDownIcon, SkinColors.ToolbarStyles.ArrowColors.Hovered.AccentColor)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the pressed colors for a menu item, with the back set to white when selected with
    ''' borders, or transparent when selected without them. The border always equals the back. As a
    ''' side effect, MenuColorSet is rewritten from the chosen style's normal and hover colors.
    ''' </summary>
    Public Shared Function ResolvePanelColor(selected As Boolean) As ColorScheme
        Dim style As ThemeDefinitions.ButtonStyle = If(selected AndAlso Not Settings.SkinSettings.BordersActive, SkinColors.MenuSelectedStyle, SkinColors.MenuItemStyle)
        Dim result As ColorScheme = style.PressedStyle
        If selected Then
            If Settings.SkinSettings.BordersActive Then
                result.BackColor = Color.White
            Else
                result.BackColor = Color.Transparent
            End If
        End If
        result.BorderColor = result.BackColor
        SkinColors.MenuColorSet.ItemBorder = style.NormalStyle.BorderColor
        SkinColors.MenuColorSet.ItemBack = style.NormalStyle.BackColor
        SkinColors.MenuColorSet.ItemText = style.NormalStyle.AccentColor
        SkinColors.MenuColorSet.HoverBack = style.HoverStyle.BackColor
        SkinColors.MenuColorSet.HoverText = style.HoverStyle.AccentColor
        Return result
    End Function

    Public Shared Function IsSkinActive() As Boolean
        Return _skinActive
    End Function

    ''' <summary>
    ''' Used when the progress-bar type changes. Slots 21 and 22 are replaced wholesale by the
    ''' wave-bar entries (which may be Nothing) in wave-bar mode, and are left alone otherwise.
    ''' Lower slots are backed up and given the wave-bar SecondaryKind and regions in wave-bar mode,
    ''' or restored from the backup otherwise. Each wave-bar call takes a new backup from the
    ''' current entry.
    ''' </summary>
    Public Shared Sub RestoreWaveBarPanels()
        If _skinActive Then
            For index As Integer = 0 To LayoutPanels.Length - 1
                If index >= 21 Then
                    If SettingsHub.PlayerControlSettings.GetProgressBarType() = VisualiserStyle.WaveBar Then
                        LayoutPanels(index) = WaveBarElements(index)
                    End If
                ElseIf LayoutPanels(index) IsNot Nothing Then
                    If SettingsHub.PlayerControlSettings.GetProgressBarType() = VisualiserStyle.WaveBar Then
                        BackupPanelElements(index) = New ButtonImages(LayoutPanels(index).Kind) With {.SecondaryKind = LayoutPanels(index).SecondaryKind, ._regions = LayoutPanels(index)._regions}
                        If WaveBarElements(index) IsNot Nothing Then
                            LayoutPanels(index).SecondaryKind = WaveBarElements(index).SecondaryKind
                            LayoutPanels(index)._regions = WaveBarElements(index)._regions
                        End If
                    ElseIf BackupPanelElements(index) IsNot Nothing Then
                        LayoutPanels(index).SecondaryKind = BackupPanelElements(index).SecondaryKind
                        LayoutPanels(index)._regions = BackupPanelElements(index)._regions
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Every slot except a scrobble button has its frames disposed and is cleared, and then
    ''' BuildPanel runs for every index, including a kept scrobble slot. Positions are set only
    ''' after all panels exist, and the pane style is re-chosen for the player-control dock as in
    ''' LoadSkinFile.
    ''' </summary>
    Public Shared Sub ReloadPanels(barWidth As Integer, barHeight As Integer, redraw As Boolean)
        For index As Integer = 0 To LayoutPanels.Length - 1
            If LayoutPanels(index) IsNot Nothing AndAlso LayoutPanels(index).Kind <> ControlId.ScrobbleButton Then
                LayoutPanels(index).DisposeFrames()
                LayoutPanels(index) = Nothing
            End If
            BuildPanel(index, barWidth, barHeight, redraw)
        Next
        SetPanelPositions(barWidth, redraw)
        If Not SkinColors.InactivePanelStyle.Fill.BackColor.IsEmpty Then
            ApplyPaneSettings(SettingsHub.ContentLayoutSettings.PlayerControlDock)
        End If
    End Sub

End Class
