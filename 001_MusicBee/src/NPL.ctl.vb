' Lays out and applies the layout and panel options page: it copies the stored settings into its
' controls, stacks a group of controls for each content panel beneath the fixed header controls,
' and writes the control states back to the settings when executed. HostForm_Shown runs
' LoadSettings before BuildLayout and then sizes the scroll host from the height BuildLayout
' computed. Execute reads only the controls, so anything LoadSettings skipped or disabled keeps
' its stored value. Event handlers mark the page dirty, show restart notices through the error
' provider and call the subscribers registered with AddChangeHandler. Some editors, such as the
' category picker, the layout editor and the player line fields, write their settings at once and
' do not wait for Execute.
Imports MusicBee.Media

Partial Friend NotInheritable Class PanelLayoutOptions
    ''' <summary>
    ''' Multicast delegate holding every subscriber. It is replaced as a whole by
    ''' compare-and-exchange in AddChangeHandler and RemoveChangeHandler, and RaiseChanged reads it
    ''' once before invoking it.
    ''' </summary>
    Private changeHandlers As ChangeHandler
    Public NoUpdateLayoutsSet As Boolean
    Private ReadOnly hostPanel As ScrollHost
    Private ReadOnly restartNotice As MessageButton
    ''' <summary>
    ''' A value of zero or less means no panel is selected. GetPanelTop, OnPaint and BuildLayout
    ''' each check it before looking the id up in panelBounds.
    ''' </summary>
    Private ReadOnly selectedPanelId As Integer
    ''' <summary>
    ''' Maps a key to an ordered group of controls. For panel heading keys, entry 0 is the heading
    ''' label and entry 1 sits beside it. For panel kinds, the group is moved as a block by
    ''' BuildLayout.
    ''' </summary>
    Private ReadOnly panelControls As Dictionary(Of Integer, List(Of Control))
    Private ReadOnly panelBounds As Dictionary(Of Integer, Rectangle)
    Private ReadOnly noticeProvider As ErrorProvider
    Private lineFieldsMenu As ContextMenuStrip
    Private lineFieldsLabel As ToolStripLabel
    Private line1Options As ToolStripOptionsHost
    Private line2Options As ToolStripOptionsHost
    ''' <summary>
    ''' Records which of the two row height buttons was pressed last: 1 for compact and 2 for
    ''' expanded. It starts at 0, so the first press of either button takes effect. A repeated press
    ''' of the same button is ignored, so the height is never halved or doubled twice in a row.
    ''' </summary>
    Private rowHeightMode As Integer
    Private ReadOnly restartMessage As String
    ''' <summary>
    ''' This localised unit text is stripped from the height and bar width boxes before they are
    ''' parsed as numbers in Execute.
    ''' </summary>
    Private Shared ReadOnly pixelSuffix As String = Localiser.GetText("NPL.ctl.7BB12552", "px")

    ''' <summary>
    ''' Adds a subscriber without a lock. The loop combines the handler with the delegate it last
    ''' read and swaps the result in only if the field still holds that delegate. If another thread
    ''' changed the field in between, CompareExchange returns the newer delegate and the loop
    ''' retries with it, so no concurrent subscription is lost.
    ''' </summary>
    Public Sub AddChangeHandler(handler As ChangeHandler)
        Dim current As ChangeHandler = Me.changeHandlers
        Dim expected As ChangeHandler
        Do
            expected = current
            Dim combined As ChangeHandler = CType([Delegate].Combine(expected, handler), ChangeHandler)
            current = System.Threading.Interlocked.CompareExchange(Me.changeHandlers, combined, expected)
        Loop While current IsNot expected
    End Sub

    ''' <summary>
    ''' Mirror of AddChangeHandler. Delegate.Remove drops the last matching invocation, and the
    ''' compare-and-exchange loop retries until the field was unchanged between the read and the
    ''' swap. Removing a handler that was never added leaves the delegate as it is.
    ''' </summary>
    Public Sub RemoveChangeHandler(handler As ChangeHandler)
        Dim current As ChangeHandler = Me.changeHandlers
        Dim expected As ChangeHandler
        Do
            expected = current
            Dim remaining As ChangeHandler = CType([Delegate].Remove(expected, handler), ChangeHandler)
            current = System.Threading.Interlocked.CompareExchange(Me.changeHandlers, remaining, expected)
        Loop While current IsNot expected
    End Sub

    ''' <summary>
    ''' Copies every stored setting into its control. Enum values are mapped to combo indexes here,
    ''' and Execute maps the indexes back in the opposite direction, so the two Select blocks must
    ''' be kept in step. Controls whose feature is unavailable are disabled instead of filled, which
    ''' makes Execute skip them.
    ''' </summary>
    Private Sub LoadSettings()
        DirectCast(Me.skinButton, TextLabel).Text = Settings.SkinSettings.GetCurrentSkinFolder().GetFileName()
        Me.artistPicCircleCheckBox.Checked = Settings.ArtistPicCircle
        ' With an active skin folder the circle option is greyed out. The checkbox still shows the
        ' stored value.
        If Not Settings.SkinSettings.ActiveSkinFolder.IsEmpty() Then
            Me.artistPicCircleCheckBox.EnabledFlag = False
        End If
        ' Priority combo order is Low, Medium, High. Any priority other than Low or High falls
        ' back to the middle entry.
        Select Case Settings.ScanPriority
            Case Priority2.Low
                Me.priorityComboBox.SelectedIndex = 0
            Case Priority2.High
                Me.priorityComboBox.SelectedIndex = 2
            Case Else
                Me.priorityComboBox.SelectedIndex = 1
        End Select
        Me.narrowScrollBarCheckBox.Checked = Settings.SkinSettings.NarrowScrollBar
        Me.lockLayoutCheckBox.Checked = Settings.LockLayout
        Me.hideHeaderBarCheckBox.Checked = SettingsHub.MainFormSettings.HideHeaderBar
        Me.compactHeaderCheckBox.Checked = SettingsHub.MainFormSettings.CompactHeader
        ' Combo order is Button, Inline, then the Else entry. Execute maps index 2 and anything
        ' unexpected to Below.
        Select Case SettingsHub.MainFormSettings.MenuDock
            Case LinkPlacement.Inline
                Me.menuDockComboBox.SelectedIndex = 1
            Case LinkPlacement.Button
                Me.menuDockComboBox.SelectedIndex = 0
            Case Else
                Me.menuDockComboBox.SelectedIndex = 2
        End Select
        Me.tabsDockComboBox.SelectedIndex = If(SettingsHub.MainFormSettings.IsCaptionTabsMode(), 0, 1)
        ' The tab font checkbox is ticked exactly when a default tab font override exists. The
        ' pickers receive the raw values, which may be Nothing.
        Me.tabFontCheckBox.Checked = (SettingsHub.MainFormSettings.TabBarSettings.DefaultTabFont IsNot Nothing)
        Me.tabFontPicker.Font = SettingsHub.MainFormSettings.TabBarSettings.DefaultTabFont
        Me.highlightTabFontPicker.Font = SettingsHub.MainFormSettings.TabBarSettings.HighlightTabFont
        Me.tabsCentredComboBox.SelectedIndex = If(SettingsHub.MainFormSettings.TabBarSettings.GetTabsCentred(), 0, 1)
        Me.showAudioBooksCheckBox.Checked = SettingsHub.NavigatorSettings.ShowAudioBooks
        Me.showVideoCheckBox.Checked = SettingsHub.NavigatorSettings.ShowVideo
        Me.showPodcastsCheckBox.Checked = SettingsHub.NavigatorSettings.ShowPodcasts
        Me.showRadioStationsCheckBox.Checked = SettingsHub.NavigatorSettings.ShowRadioStations
        Me.showBookmarksCheckBox.Checked = SettingsHub.NavigatorSettings.ShowBookmarks
        Me.showInboxCheckBox.Checked = SettingsHub.NavigatorSettings.ShowInbox
        Me.showHistoryCheckBox.Checked = SettingsHub.NavigatorSettings.ShowHistory
        Me.showNowPlayingCheckBox.Checked = SettingsHub.NavigatorSettings.ShowNowPlaying
        Me.showMusicExplorerCheckBox.Checked = SettingsHub.NavigatorSettings.ShowMusicExplorer
        Me.showPlaylistsTabCheckBox.Checked = SettingsHub.NavigatorSettings.ShowPlaylistsTab
        Me.showAutoDjCheckBox.Checked = SettingsHub.NavigatorSettings.ShowAutoDj
        Me.showPlaylistManagerCheckBox.Checked = SettingsHub.NavigatorSettings.ShowPlaylistManager
        Me.showWebTabCheckBox.Checked = SettingsHub.NavigatorSettings.ShowWebTab
        Me.showComputerTabCheckBox.Checked = SettingsHub.NavigatorSettings.ShowComputerTab
        ' Index 0 is horizontal. Every other orientation value shows as vertical.
        Me.jumpBarOrientationComboBox.SelectedIndex = If(SettingsHub.AzJumpBarSettings.Orientation <> Orientation.Horizontal, 1, 0)
        ' FillCategoryList also selects the current category, so it must run before Execute reads
        ' categoryComboBox.
        Me.FillCategoryList()
        Me.countTypeCheckBox.Checked = SettingsHub.LibraryExplorerSettings.CountType
        ' Combo order is Small, Medium, Large, None. Small and any unlisted size land on index 0,
        ' which Execute maps back to Small.
        Select Case SettingsHub.ThumbPanelSettings.PictureSize
            Case ArtworkSize.None
                Me.thumbSizeComboBox.SelectedIndex = 3
            Case ArtworkSize.Medium
                Me.thumbSizeComboBox.SelectedIndex = 1
            Case ArtworkSize.Large
                Me.thumbSizeComboBox.SelectedIndex = 2
            Case Else
                Me.thumbSizeComboBox.SelectedIndex = 0
        End Select
        Me.hideInPlaylistsCheckBox.Checked = SettingsHub.ThumbPanelSettings.HideInPlaylists
        ' This Select has no Else. An orientation outside the three listed values leaves the
        ' combo's selection unchanged.
        Select Case SettingsHub.QuickBrowseSettings.QuickBrowseOrientation
            Case ArtworkShape.None
                Me.quickBrowseOrientationComboBox.SelectedIndex = 0
            Case ArtworkShape.LinesAtRoot
                Me.quickBrowseOrientationComboBox.SelectedIndex = 1
            Case ArtworkShape.LinesAtNodes
                Me.quickBrowseOrientationComboBox.SelectedIndex = 2
        End Select
        Me.showCountCheckBox.Checked = SettingsHub.QuickBrowseSettings.ShowCount
        Me.visibleNotPlaylistsCheckBox.Checked = SettingsHub.QuickBrowseSettings.VisibleNotPlaylists
        ' A non-empty background path both ticks the checkbox and enables the browse button, whose
        ' text carries the path that Execute reads back.
        Me.backgroundCheckBox.Checked = Not SettingsHub.NowPlayingPictureSettings.TracksBackgroundUrl.IsEmpty()
        Me.backgroundButton.EnabledFlag = Not SettingsHub.NowPlayingPictureSettings.TracksBackgroundUrl.IsEmpty()
        DirectCast(Me.backgroundButton, TextLabel).Text = SettingsHub.NowPlayingPictureSettings.TracksBackgroundUrl.ToString()
        ' Combo order is track detail, small album and tracks, thumbnail. Unlisted modes show as
        ' track detail.
        Select Case SettingsHub.NowPlayingFormSettings.ViewMode
            Case ThumbnailMode.SmallAlbumAndTracks
                Me.nowPlayingViewComboBox.SelectedIndex = 1
            Case ThumbnailMode.Thumbnail
                Me.nowPlayingViewComboBox.SelectedIndex = 2
            Case Else
                Me.nowPlayingViewComboBox.SelectedIndex = 0
        End Select
        Me.lyricsFontCheckBox.Checked = (SettingsHub.LyricsPanelSettings.LyricsFont IsNot Nothing)
        Me.lyricsFontPicker.Font = SettingsHub.LyricsPanelSettings.LyricsFont
        ' Items are added in the order of the TextAlignment values, because the stored alignment
        ' is converted to an index with CInt and Execute casts the index straight back.
        Me.textAlignComboBox.AddItems(New String() {Localiser.GetText("Sys.msg.DefTxtAl", "Default Text Alignment"), Localiser.GetText("Sys.msg.LefTxtAl", "Left Text Alignment"), Localiser.GetText("Sys.msg.CenTxtAl", "Center Text Alignment")})
        Me.textAlignComboBox.SelectedIndex = CInt(SettingsHub.LyricsPanelSettings.TextAlign)
        ' A highlight colour with zero alpha counts as no highlight. Execute stores Color.Empty
        ' when the box is unticked, and that value has zero alpha, so the round trip stays
        ' unticked. The swatch then shows the list accent colour.
        Me.lyricsHighlightCheckBox.Checked = (SettingsHub.LyricsPanelSettings.HighlightColor.A > 0)
        Me.lyricsHighlightCheckBox._themeSet.Scheme.AccentColor = If(SettingsHub.LyricsPanelSettings.HighlightColor.A = 0, BarImageRenderer.SkinColors.ListItem.Scheme.AccentColor, SettingsHub.LyricsPanelSettings.HighlightColor)
        Me.spectrumModeComboBox.SelectedIndex = CInt(SettingsHub.SpectrumSettings.Mode)
        Me.barWidthTextBox.Text = SettingsHub.SpectrumSettings.BarWidth.ToString()
        Me.graphHeightTextBox.Text = SettingsHub.SoundGraphSettings.Height.ToString()
        ' LineMode 2 selects all lines. Any other stored value selects horizontal lines, and
        ' Execute writes back only 2 or 1.
        Me.horizontalLinesOption.Selected = Not (SettingsHub.SoundGraphSettings.LineMode = 2)
        Me.allLinesOption.Selected = (SettingsHub.SoundGraphSettings.LineMode = 2)
        Me.showTextCheckBox.Checked = SettingsHub.SidebarPlayerSettings.ShowText
        Me.showPlayDurationCheckBox.Checked = SettingsHub.SidebarPlayerSettings.ShowPlayDuration
        Me.showPlayBarCheckBox.Checked = Not SettingsHub.SidebarPlayerSettings.HidePlayBar
        Me.showAllCheckBox.Checked = SettingsHub.SidebarPlayerSettings.ShowAll
        Me.playerFontCheckBox.Checked = (SettingsHub.PlayerControlSettings.PlayerFont IsNot Nothing)
        ' The callback passed to Configure runs when a font is picked: it marks the page dirty and
        ' ticks the override checkbox. The second argument is the default font, chosen by the
        ' regular-fonts display setting.
        Me.playerFontPicker.Configure(New MethodInvoker(Sub()
                                                            Me.SetDirty(True)
                                                            Me.playerFontCheckBox.Checked = True
                                                        End Sub), If(BarImageRenderer.DisplayConfig.UseRegularFonts, Fonts.RegularPlus075Font, Fonts.BoldPlus075Font), False)
        Me.playerFontPicker.Font = SettingsHub.PlayerControlSettings.PlayerFont
        ' Extended info is unavailable when the player option state is False, or when a custom
        ' skin leaves it at UseDefault. The checkbox is then disabled and left unfilled, and
        ' Execute keeps the stored value because it checks EnabledFlag.
        If BarImageRenderer.DisplayConfig.PlayerOptionState = TriState.False OrElse (BarImageRenderer._isCustomSkin AndAlso BarImageRenderer.DisplayConfig.PlayerOptionState = TriState.UseDefault) Then
            Me.extendedInfoCheckBox.EnabledFlag = False
        Else
            Me.extendedInfoCheckBox.Checked = SettingsHub.PlayerControlSettings.ShowExtendedInfo
        End If
        ' A forced dark theme pins multi-line on and disables the box. Without the forced theme,
        ' multi-line is offered only if the display config supports it. Execute repeats both
        ' conditions before saving.
        If BarImageRenderer._forceDarkTheme Then
            Me.multiLineCheckBox.EnabledFlag = False
            Me.multiLineCheckBox.Checked = True
        Else
            If Not BarImageRenderer.DisplayConfig.SupportsMultiLine Then
                Me.multiLineCheckBox.EnabledFlag = False
            Else
                Me.multiLineCheckBox.Checked = SettingsHub.PlayerControlSettings.MultiLine
            End If
        End If
        Me.showArtworkCheckBox.Checked = SettingsHub.PlayerControlSettings.ShowArtwork
        Me.showAlbumCheckBox.Checked = SettingsHub.PlayerControlSettings.ShowAlbum
        Me.showLoveRatingCheckBox.Checked = SettingsHub.PlayerControlSettings.ShowLoveRating
        Me.showRatingCheckBox.Checked = SettingsHub.PlayerControlSettings.ShowRating
        ' Exactly one option matches the stored type. An unknown type leaves all five unselected,
        ' and Execute then falls back to SlimMiddle.
        Me.waveBarOption.Selected = (SettingsHub.PlayerControlSettings.ProgressBarType = VisualiserStyle.WaveBar)
        Me.slimAboveOption.Selected = (SettingsHub.PlayerControlSettings.ProgressBarType = VisualiserStyle.SlimAbove)
        Me.slimMiddleOption.Selected = (SettingsHub.PlayerControlSettings.ProgressBarType = VisualiserStyle.SlimMiddle)
        Me.slimBelowOption.Selected = (SettingsHub.PlayerControlSettings.ProgressBarType = VisualiserStyle.SlimBelow)
        Me.hiddenBarOption.Selected = (SettingsHub.PlayerControlSettings.ProgressBarType = VisualiserStyle.Hidden)
        ' With a non-zero animation state the visualiser box is disabled, and Execute leaves
        ' ShowVisualiser untouched.
        If BarImageRenderer.AnimationState > 0 Then
            Me.visualiserCheckBox.EnabledFlag = False
        Else
            Me.visualiserCheckBox.Checked = SettingsHub.PlayerControlSettings.ShowVisualiser
        End If
        Me.showFlipButtonsCheckBox.Checked = SettingsHub.StatusBarSettings.ShowFlipButtons
        Me.showStatsCheckBox.Checked = SettingsHub.StatusBarSettings.ShowStats
        ' The click handlers are attached here rather than at construction, so the progress bar
        ' notice in ProgressBarOption_Click only appears once LoadSettings has run.
        AddHandler Me.waveBarOption.Click, AddressOf Me.ProgressBarOption_Click
        AddHandler Me.slimAboveOption.Click, AddressOf Me.ProgressBarOption_Click
        AddHandler Me.slimMiddleOption.Click, AddressOf Me.ProgressBarOption_Click
        AddHandler Me.slimBelowOption.Click, AddressOf Me.ProgressBarOption_Click
        AddHandler Me.hiddenBarOption.Click, AddressOf Me.ProgressBarOption_Click
    End Sub

    ''' <summary>
    ''' Writes each control back to its setting, reversing the index mappings of LoadSettings. Some
    ''' settings depend on one another, such as the menu dock and the tab dock, so the order of
    ''' assignments matters.
    ''' </summary>
    Public Overrides Sub Execute()
        ' There is no Else branch. With no selection (index -1) the scan priority stays as it was.
        Select Case Me.priorityComboBox.SelectedIndex
            Case 0
                Settings.ScanPriority = Priority2.Low
            Case 1
                Settings.ScanPriority = Priority2.Medium
            Case 2
                Settings.ScanPriority = Priority2.High
        End Select
        ' An unticked checkbox clears the GUI font override so the default font applies. A ticked
        ' one stores the picker's font.
        If (Me.guiFontCheckBox.Checked = False) Then
            Settings.GuiFont = Nothing
        Else
            Settings.GuiFont = Me.guiFontPicker.Font
        End If
        SettingsHub.MainFormSettings.CompactHeader = Me.compactHeaderCheckBox.Checked
        SettingsHub.MainFormSettings.HideHeaderBar = Me.hideHeaderBarCheckBox.Checked
        Settings.SkinSettings.NarrowScrollBar = Me.narrowScrollBarCheckBox.Checked
        Settings.ArtistPicCircle = Me.artistPicCircleCheckBox.Checked
        Settings.LockLayout = Me.lockLayoutCheckBox.Checked
        Select Case Me.menuDockComboBox.SelectedIndex
            Case 0
                SettingsHub.MainFormSettings.MenuDock = LinkPlacement.Button
            Case 1
                SettingsHub.MainFormSettings.MenuDock = LinkPlacement.Inline
            Case Else
                SettingsHub.MainFormSettings.MenuDock = LinkPlacement.Below
        End Select
        ' The tab dock is saved before the menu dock check below reads DockedInCaption.
        SettingsHub.MainFormSettings.TabBarSettings.DockedInCaption = (Me.tabsDockComboBox.SelectedIndex = 0)
        ' Tabs in the caption bar cannot share it with an inline menu. For example, menu index 1
        ' (Inline) with tab index 0 is saved as Button, which enforces the rule that
        ' MenuDockComboBox_SelectedIndexChanged only warns about.
        If (SettingsHub.MainFormSettings.MenuDock = LinkPlacement.Inline AndAlso SettingsHub.MainFormSettings.TabBarSettings.DockedInCaption) Then
            SettingsHub.MainFormSettings.MenuDock = LinkPlacement.Button
        End If
        ' One checkbox controls both tab fonts. Unticking it clears the default font and the
        ' highlight font together.
        If (Me.tabFontCheckBox.Checked = False) Then
            SettingsHub.MainFormSettings.TabBarSettings.DefaultTabFont = Nothing
            SettingsHub.MainFormSettings.TabBarSettings.HighlightTabFont = Nothing
        Else
            SettingsHub.MainFormSettings.TabBarSettings.DefaultTabFont = Me.tabFontPicker.Font
            SettingsHub.MainFormSettings.TabBarSettings.HighlightTabFont = Me.highlightTabFontPicker.Font
        End If
        SettingsHub.MainFormSettings.TabBarSettings.SetTabsCentred(Me.tabsCentredComboBox.SelectedIndex = 0)
        SettingsHub.NavigatorSettings.ShowAudioBooks = Me.showAudioBooksCheckBox.Checked
        SettingsHub.NavigatorSettings.ShowVideo = Me.showVideoCheckBox.Checked
        SettingsHub.NavigatorSettings.ShowPodcasts = Me.showPodcastsCheckBox.Checked
        SettingsHub.NavigatorSettings.ShowRadioStations = Me.showRadioStationsCheckBox.Checked
        SettingsHub.NavigatorSettings.ShowBookmarks = Me.showBookmarksCheckBox.Checked
        SettingsHub.NavigatorSettings.ShowInbox = Me.showInboxCheckBox.Checked
        SettingsHub.NavigatorSettings.ShowHistory = Me.showHistoryCheckBox.Checked
        SettingsHub.NavigatorSettings.ShowNowPlaying = Me.showNowPlayingCheckBox.Checked
        SettingsHub.NavigatorSettings.ShowMusicExplorer = Me.showMusicExplorerCheckBox.Checked
        SettingsHub.NavigatorSettings.ShowPlaylistsTab = Me.showPlaylistsTabCheckBox.Checked
        SettingsHub.NavigatorSettings.ShowAutoDj = Me.showAutoDjCheckBox.Checked
        SettingsHub.NavigatorSettings.ShowPlaylistManager = Me.showPlaylistManagerCheckBox.Checked
        SettingsHub.NavigatorSettings.ShowWebTab = Me.showWebTabCheckBox.Checked
        SettingsHub.NavigatorSettings.ShowComputerTab = Me.showComputerTabCheckBox.Checked
        SettingsHub.AzJumpBarSettings.Orientation = If(Me.jumpBarOrientationComboBox.SelectedIndex = 0, Orientation.Horizontal, Orientation.Vertical)
        ' Index 0 is the "Folders" entry that FillCategoryList adds first, so combo index i refers
        ' to Categories(i - 1). For example, index 3 selects Categories(2).
        If (Me.categoryComboBox.SelectedIndex = 0) Then
            SettingsHub.LibraryExplorerSettings.Category = TagCode.FilePath
        Else
            SettingsHub.LibraryExplorerSettings.Category = SettingsHub.LibraryExplorerSettings.Categories(Me.categoryComboBox.SelectedIndex - 1)
        End If
        SettingsHub.LibraryExplorerSettings.CountType = Me.countTypeCheckBox.Checked
        Select Case Me.thumbSizeComboBox.SelectedIndex
            Case 1
                SettingsHub.ThumbPanelSettings.PictureSize = ArtworkSize.Medium
            Case 2
                SettingsHub.ThumbPanelSettings.PictureSize = ArtworkSize.Large
            Case 3
                SettingsHub.ThumbPanelSettings.PictureSize = ArtworkSize.None
            Case Else
                SettingsHub.ThumbPanelSettings.PictureSize = ArtworkSize.Small
        End Select
        SettingsHub.ThumbPanelSettings.HideInPlaylists = Me.hideInPlaylistsCheckBox.Checked
        Select Case Me.quickBrowseOrientationComboBox.SelectedIndex
            Case 0
                SettingsHub.QuickBrowseSettings.QuickBrowseOrientation = ArtworkShape.None
            Case 1
                SettingsHub.QuickBrowseSettings.QuickBrowseOrientation = ArtworkShape.LinesAtRoot
            Case 2
                SettingsHub.QuickBrowseSettings.QuickBrowseOrientation = ArtworkShape.LinesAtNodes
        End Select
        SettingsHub.QuickBrowseSettings.ShowCount = Me.showCountCheckBox.Checked
        SettingsHub.QuickBrowseSettings.VisibleNotPlaylists = Me.visibleNotPlaylistsCheckBox.Checked
        ' An unticked box clears the background. Otherwise the path is rebuilt from the browse
        ' button's text.
        If (Me.backgroundCheckBox.Checked = False) Then
            SettingsHub.NowPlayingPictureSettings.TracksBackgroundUrl = FilePath2.Empty
        Else
            SettingsHub.NowPlayingPictureSettings.TracksBackgroundUrl = New FilePath2(DirectCast(Me.backgroundButton, TextLabel).Text)
        End If
        ' Index 1 is small album and tracks, 2 is thumbnail, and any other index is track detail.
        Select Case Me.nowPlayingViewComboBox.SelectedIndex
            Case 1
                SettingsHub.NowPlayingFormSettings.ViewMode = ThumbnailMode.SmallAlbumAndTracks
            Case 2
                SettingsHub.NowPlayingFormSettings.ViewMode = ThumbnailMode.Thumbnail
            Case Else
                SettingsHub.NowPlayingFormSettings.ViewMode = ThumbnailMode.TrackDetail
        End Select
        ' The bold lyrics font is always derived from the chosen font, so both are set or cleared
        ' together.
        If (Me.lyricsFontCheckBox.Checked = False) Then
            SettingsHub.LyricsPanelSettings.LyricsFont = Nothing
            SettingsHub.LyricsPanelSettings.BoldLyricsFont = Nothing
        Else
            SettingsHub.LyricsPanelSettings.LyricsFont = Me.lyricsFontPicker.Font
            SettingsHub.LyricsPanelSettings.BoldLyricsFont = New System.Drawing.Font(SettingsHub.LyricsPanelSettings.LyricsFont, System.Drawing.FontStyle.Bold)
        End If
        SettingsHub.LyricsPanelSettings.TextAlign = CType(Me.textAlignComboBox.SelectedIndex, SettingsHub.TextAlignment)
        If (Me.lyricsHighlightCheckBox.Checked = False) Then
            SettingsHub.LyricsPanelSettings.HighlightColor = System.Drawing.Color.Empty
        Else
            SettingsHub.LyricsPanelSettings.HighlightColor = Me.lyricsHighlightCheckBox._themeSet.Scheme.AccentColor
        End If
        ' The variable is shared by both numeric boxes. Each TryParse overwrites it before its
        ' value is used.
        Dim value As UInt16
        ' The "px" suffix is removed before parsing. Text that is not a whole number from 0 to
        ' 65535, or a value not below the display-scaled 300, leaves the stored height unchanged.
        ' For example, "120px" stores 120.
        If UInt16.TryParse(Me.graphHeightTextBox.Text.Replace(pixelSuffix, ""), value) Then
            If value < DisplayScale.ScaleValue(300) Then
                SettingsHub.SoundGraphSettings.Height = value
            End If
        End If
        ' 2 means all lines and 1 means horizontal lines only, matching the check in LoadSettings.
        SettingsHub.SoundGraphSettings.LineMode = If(Me.allLinesOption.Selected, 2, 1)
        SettingsHub.SpectrumSettings.Mode = CType(Me.spectrumModeComboBox.SelectedIndex, SpectrumMode)
        ' The bar width is bounded the same way as the graph height: it is stored only when it
        ' parses and is below the scaled 300.
        If UInt16.TryParse(Me.barWidthTextBox.Text.Replace(pixelSuffix, ""), value) Then
            If value < DisplayScale.ScaleValue(300) Then
                SettingsHub.SpectrumSettings.BarWidth = value
            End If
        End If
        SettingsHub.SidebarPlayerSettings.ShowText = Me.showTextCheckBox.Checked
        SettingsHub.SidebarPlayerSettings.ShowPlayDuration = Me.showPlayDurationCheckBox.Checked
        ' The checkbox shows the inverse of HidePlayBar, so it is negated both when loading and
        ' when saving.
        SettingsHub.SidebarPlayerSettings.HidePlayBar = Not Me.showPlayBarCheckBox.Checked
        SettingsHub.SidebarPlayerSettings.ShowAll = Me.showAllCheckBox.Checked
        If (Me.playerFontCheckBox.Checked = False) Then
            SettingsHub.PlayerControlSettings.PlayerFont = Nothing
        Else
            SettingsHub.PlayerControlSettings.PlayerFont = Me.playerFontPicker.Font
        End If
        ' EnabledFlag is false when LoadSettings left this box unfilled, so its default state must
        ' not overwrite the stored value.
        If Me.extendedInfoCheckBox.EnabledFlag Then
            SettingsHub.PlayerControlSettings.ShowExtendedInfo = Me.extendedInfoCheckBox.Checked
        End If
        ' The same conditions that enabled the multi-line box in LoadSettings. The album line
        ' follows the multi-line choice.
        If (BarImageRenderer.DisplayConfig.SupportsMultiLine AndAlso BarImageRenderer._forceDarkTheme = False) Then
            SettingsHub.PlayerControlSettings.MultiLine = Me.multiLineCheckBox.Checked
            SettingsHub.PlayerControlSettings.ShowAlbumLine = SettingsHub.PlayerControlSettings.MultiLine
        End If
        SettingsHub.PlayerControlSettings.ShowArtwork = Me.showArtworkCheckBox.Checked
        SettingsHub.PlayerControlSettings.ShowAlbum = Me.showAlbumCheckBox.Checked
        SettingsHub.PlayerControlSettings.ShowLoveRating = Me.showLoveRatingCheckBox.Checked
        SettingsHub.PlayerControlSettings.ShowRating = Me.showRatingCheckBox.Checked
        ' Select Case True takes the first selected option in the order written. SlimMiddle is the
        ' fallback, which also covers the case where no option is selected.
        Select Case True
            Case Me.waveBarOption.Selected
                SettingsHub.PlayerControlSettings.ProgressBarType = VisualiserStyle.WaveBar
            Case Me.slimAboveOption.Selected
                SettingsHub.PlayerControlSettings.ProgressBarType = VisualiserStyle.SlimAbove
            Case Me.slimBelowOption.Selected
                SettingsHub.PlayerControlSettings.ProgressBarType = VisualiserStyle.SlimBelow
            Case Me.hiddenBarOption.Selected
                SettingsHub.PlayerControlSettings.ProgressBarType = VisualiserStyle.Hidden
            Case Else
                SettingsHub.PlayerControlSettings.ProgressBarType = VisualiserStyle.SlimMiddle
        End Select
        If Me.visualiserCheckBox.EnabledFlag Then
            SettingsHub.PlayerControlSettings.ShowVisualiser = Me.visualiserCheckBox.Checked
        End If
        SettingsHub.StatusBarSettings.ShowFlipButtons = Me.showFlipButtonsCheckBox.Checked
        SettingsHub.StatusBarSettings.ShowStats = Me.showStatsCheckBox.Checked
    End Sub

    ''' <summary>
    ''' Returns the top of the selected panel's recorded bounds, so a caller can scroll to it. It
    ''' returns 0 when no panel is selected or the id has no bounds.
    ''' </summary>
    Public Function GetPanelTop() As Integer
        Dim result As Integer
        If Me.selectedPanelId <= 0 Then
            result = 0
        Else
            Dim panelRect As Rectangle
            If Not Me.panelBounds.TryGetValue(Me.selectedPanelId, panelRect) Then
                result = 0
            Else
                result = panelRect.Top
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Rebuilds the control collection. It starts with the fixed header controls, then appends a
    ''' heading and the control groups for each content panel that has items, in the order top, left
    ''' sidebar, left main, main, right main, right sidebar, bottom. The running y is the bottom of
    ''' the last placed control, and the final y sets the page height.
    ''' </summary>
    Private Sub BuildLayout()
        Dim panel As PanelSlot
        Dim y As Integer
        Dim layoutControls As New List(Of Control)()
        Dim nextTabIndex As Integer = 100
        ' This lambda captures panel, y, layoutControls and nextTabIndex. The caller must set
        ' panel before each Invoke, and the y and tab index values carry over from one panel to
        ' the next.
        Dim buildPanel As MethodInvoker = Sub()
                                              Dim key As Integer
                                              Dim panelGroup As List(Of Control) = Nothing
                                              Dim items As QueuedItemOptions()
                                              ' A saved backup layout is used only while a panel
                                              ' is selected and a backup exists for this slot.
                                              ' Otherwise the live layout is used.
                                              If Me.selectedPanelId <= 0 OrElse SettingsHub.ContentLayoutSettings.PanelLayoutsBackup(panel) Is Nothing Then
                                                  items = SettingsHub.ContentLayoutSettings.PanelLayouts(panel)
                                              Else
                                                  items = SettingsHub.ContentLayoutSettings.PanelLayoutsBackup(panel)
                                              End If
                                              ' Slots without items get no heading and do not move
                                              ' y.
                                              If items.Length > 0 Then
                                                  y += DisplayScale.ScaleTable(8)
                                                  ' Each slot selects the panelControls key of its
                                                  ' heading group.
                                                  Select Case panel
                                                      Case PanelSlot.TopPanel
                                                          key = 1007
                                                      Case PanelSlot.BottomPanel
                                                          key = 1008
                                                      Case PanelSlot.LeftSidebar
                                                          key = 1002
                                                      Case PanelSlot.LeftMainPanel
                                                          key = 1003
                                                      Case PanelSlot.MainPanel
                                                          key = 1004
                                                      Case PanelSlot.RightMainPanel
                                                          key = 1005
                                                      Case PanelSlot.RightSidebar
                                                          key = 1006
                                                  End Select
                                                  Dim headerGroup As List(Of Control) = Me.panelControls(key)
                                                  Dim heading As TextLabel = DirectCast(headerGroup(0), TextLabel)
                                                  heading.Font = Fonts.BoldFont
                                                  heading._themeSet.Scheme = BarImageRenderer.SkinColors.SectionHeader.HeadingScheme
                                                  heading.TopEdge = y
                                                  ' The second heading control is placed 10 scaled
                                                  ' units below the heading's top edge, and the next
                                                  ' row starts 2 units below the heading.
                                                  headerGroup(1).Top = y + DisplayScale.ScaleTable(10)
                                                  layoutControls.AddRange(headerGroup)
                                                  y = headerGroup(0).Bottom + DisplayScale.ScaleTable(2)
                                                  For index As Integer = 0 To items.Length - 1
                                                      y += DisplayScale.ScaleTable(6)
                                                      ' Items with no registered control group are
                                                      ' skipped, apart from the 6 unit gap already added
                                                      ' to y.
                                                      If Me.panelControls.TryGetValue(items(index).Item, panelGroup) Then
                                                          ' When the main player is shown without the compact
                                                          ' layout and no skin is active, the progress bar
                                                          ' options are disabled and the visualiser box takes
                                                          ' the place of the wave bar option.
                                                          If items(index).Item = PanelKind.PlayerMain AndAlso Not BarImageRenderer.CompactLayout AndAlso Not BarImageRenderer.IsSkinActive() Then
                                                              Me.visualiserCheckBox.TopEdge = Me.waveBarOption.TopEdge
                                                              Me.waveBarOption.SetEnabled(False)
                                                              Me.slimAboveOption.SetEnabled(False)
                                                              Me.slimMiddleOption.SetEnabled(False)
                                                              Me.slimBelowOption.SetEnabled(False)
                                                              Me.hiddenBarOption.SetEnabled(False)
                                                          End If
                                                          ' Shifts the whole group so that its last control
                                                          ' lands at y and keeps the controls' spacing. For
                                                          ' example, if the last control's Top is 500 and y is
                                                          ' 120, the offset is 380 and every control moves up
                                                          ' by 380.
                                                          Dim offset As Integer = panelGroup(panelGroup.Count - 1).Top - y
                                                          ' Controls are walked from last to first, so the
                                                          ' last control gets the lowest tab index. Indexes
                                                          ' keep counting upward across all panels, starting
                                                          ' at 101.
                                                          For controlIndex As Integer = panelGroup.Count - 1 To 0 Step -1
                                                              Dim item As Control = panelGroup(controlIndex)
                                                              item.Top -= offset
                                                              nextTabIndex += 1
                                                              panelGroup(controlIndex).TabIndex = nextTabIndex
                                                          Next
                                                          layoutControls.AddRange(panelGroup)
                                                          ' The next row continues from the bottom of the
                                                          ' group's first control.
                                                          y = panelGroup(0).Bottom
                                                      End If
                                                  Next
                                              End If
                                              ' The backup is consumed on every pass, even when
                                              ' the slot was empty, so a later rebuild reads the
                                              ' live layout.
                                              SettingsHub.ContentLayoutSettings.PanelLayoutsBackup(panel) = Nothing
                                          End Sub
        layoutControls.AddRange(New Control() {Me.Label22, Me.StaticControl1, Me.skinButton, Me.Label56, Me.guiFontPicker, Me.guiFontCheckBox, Me.Label15, Me.priorityComboBox, Me.Label57, Me.narrowScrollBarCheckBox, Me.Label42, Me.artistPicCircleCheckBox, Me.Label47, Me.lockLayoutCheckBox, Me.Label58, Me.Label23, Me.StaticControl2, Me.menuDockComboBox, Me.Label1, Me.tabsCentredComboBox, Me.Label44, Me.highlightTabFontPicker, Me.Label46, Me.tabFontPicker, Me.Label45, Me.tabFontCheckBox, Me.tabsDockComboBox, Me.Label2, Me.MessageButton1, Me.Label3, Me.compactHeaderCheckBox, Me.hideHeaderBarCheckBox})
        ' The panel sections start just above the bottom edge of the last fixed control, because
        ' each section adds 8 scaled units before its heading.
        y = Me.hideHeaderBarCheckBox.BottomEdge - DisplayScale.ScaleTable(2)
        panel = PanelSlot.TopPanel
        buildPanel.Invoke()
        panel = PanelSlot.LeftSidebar
        buildPanel.Invoke()
        panel = PanelSlot.LeftMainPanel
        buildPanel.Invoke()
        panel = PanelSlot.MainPanel
        buildPanel.Invoke()
        panel = PanelSlot.RightMainPanel
        buildPanel.Invoke()
        panel = PanelSlot.RightSidebar
        buildPanel.Invoke()
        panel = PanelSlot.BottomPanel
        buildPanel.Invoke()
        ' The collection is cleared and refilled as a whole. The restart notice is added first,
        ' followed by the fixed and panel controls in layout order.
        Me.Controls.Clear()
        Me.Controls.Add(Me.restartNotice)
        Me.Controls.AddRange(layoutControls.ToArray())
        ' The 10 scaled units of padding below the last control become part of the height that
        ' HostForm_Shown passes to the scroll host.
        Me.Height = y + DisplayScale.ScaleTable(10)
    End Sub

    ''' <summary>
    ''' After the normal paint, draws a marker bar beside the selected panel's recorded bounds: 5
    ''' scaled units wide, 24 scaled units left of the bounds' X, and as tall as the bounds.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim markerBounds As Rectangle
        If Me.selectedPanelId > 0 AndAlso Me.panelBounds.TryGetValue(Me.selectedPanelId, markerBounds) Then
            Dim markerColor As Color
            ' A marker colour from the skin is used when set. Otherwise the colour is an even
            ' blend of red and the list colour blended halfway with its background.
            If Not BarImageRenderer.SkinColors.SectionHeader.MarkerColor.IsEmpty Then
                markerColor = BarImageRenderer.SkinColors.SectionHeader.MarkerColor
            Else
                markerColor = ColorScheme.Blend(BarImageRenderer.SkinColors.ListItem.Scheme.BlendWithBack(0.5), Color.Red, 0.5)
            End If
            Using brush As New SolidBrush(markerColor)
                e.Graphics.FillRectangle(brush, New Rectangle(markerBounds.X - DisplayScale.ScaleTable(24), markerBounds.Y, DisplayScale.ScaleTable(5), markerBounds.Height))
            End Using
        End If
    End Sub

    ''' <summary>
    ''' The field is copied to a local first, so a handler removed on another thread cannot turn the
    ''' delegate to Nothing between the check and the call.
    ''' </summary>
    Private Sub RaiseChanged()
        Dim handler As ChangeHandler = Me.changeHandlers
        If handler IsNot Nothing Then
            handler.Invoke()
        End If
    End Sub

    ''' <summary>
    ''' Refills the category combo with "Folders" at index 0, followed by the tag names of the
    ''' categories in list order. The selected index is the matching category's position plus one.
    ''' If no category matches, index 0 (Folders) is selected, and if several match, the last one
    ''' wins.
    ''' </summary>
    Private Sub FillCategoryList()
        Me.categoryComboBox.ClearItems()
        Dim selected As Integer = 0
        Me.categoryComboBox.AddItem(Localiser.GetText("Main.msg.Folders", "Folders"))
        ' The names array has one slot per category, so for an empty list it has length zero and
        ' only "Folders" is shown.
        Dim names As String() = New String(SettingsHub.LibraryExplorerSettings.Categories.Count - 1) {}
        For index As Integer = 0 To SettingsHub.LibraryExplorerSettings.Categories.Count - 1
            If SettingsHub.LibraryExplorerSettings.Categories(index) = SettingsHub.LibraryExplorerSettings.Category Then
                selected = index + 1
            End If
            names(index) = TagCache.GetTagName(SettingsHub.LibraryExplorerSettings.Categories(index))
        Next
        Me.categoryComboBox.AddItems(names)
        Me.categoryComboBox.SelectedIndex = selected
    End Sub

    ''' <summary>
    ''' The background and skin dialog opens near the parent form's top-left corner. A non-zero
    ''' result counts as a change: it notifies subscribers and puts the restart notice on the skin
    ''' button.
    ''' </summary>
    Private Sub SkinButton_Click(sender As Object, e As EventArgs)
        Using dialog As New BackgroundSettingsForm(New Point(Me.ParentForm.Left + 20, Me.ParentForm.Top + DisplayScale.ScaleTable(30)), False)
            If dialog.ShowModal(Me) <> 0 Then
                Me.RaiseChanged()
                Me.noticeProvider.SetError(Me.skinButton, Me.restartMessage)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The page is filled and laid out only when the host form reports the Shown state.
    ''' LoadSettings must run before BuildLayout, and the scroll height is read after BuildLayout
    ''' has set Height.
    ''' </summary>
    Private Sub HostForm_Shown(sender As Object, e As EventArgs)
        If (StatusReporter.GetFormState(Me.FindForm()) = DialogOutcome.Shown) Then
            Me.LoadSettings()
            Me.BuildLayout()
            Me.Controls.Add(Me.restartNotice)
            Me.hostPanel.VerticalScrollHeight = Me.Height
        End If
    End Sub

    ''' <summary>
    ''' Ticking the box opens the font dialog, whose result is handled by GuiFontPicker_Changed.
    ''' Unticking clears the override immediately and flags the restart notice.
    ''' </summary>
    Private Sub GuiFontCheckBox_CheckedChanged(sender As Object, e As EventArgs)
        If (Me.guiFontCheckBox.Checked) Then
            Me.guiFontPicker.ShowFontDialog()
        Else
            Me.SetDirty(True)
            Me.guiFontPicker.Font = Nothing
            Me.RaiseChanged()
            Me.noticeProvider.SetError(Me.guiFontPicker, Me.restartMessage)
        End If
    End Sub

    ''' <summary>
    ''' Ticks the override box after a font has been picked. If the box was unticked, this raises
    ''' GuiFontCheckBox_CheckedChanged again.
    ''' </summary>
    Private Sub GuiFontPicker_Changed()
        Me.SetDirty(True)
        Me.noticeProvider.SetError(Me.guiFontPicker, Me.restartMessage)
        Me.RaiseChanged()
        Me.guiFontCheckBox.Checked = True
    End Sub

    ''' <summary>
    ''' Inline (index 1) cannot be combined with tabs docked in the caption (tab index 0). The error
    ''' is shown, the selection is left as it is, and Execute later saves it as Button. Restart
    ''' notices and change events are raised only when the Borders skin setting is on.
    ''' </summary>
    Private Sub MenuDockComboBox_SelectedIndexChanged(sender As Object, e As EventArgs)
        Me.SetDirty(True)
        If Me.tabsDockComboBox.SelectedIndex = 0 AndAlso Me.menuDockComboBox.SelectedIndex = 1 Then
            MessageDialog.ShowError(Localiser.GetText("Sys.msg.Wtaditcbtm", "When tabs are docked in the caption bar, the menu can only be displayed as a button"))
            Return
        End If
        If (Settings.SkinSettings.Borders) Then
            Me.RaiseChanged()
            Me.noticeProvider.SetError(Me.menuDockComboBox, Me.restartMessage)
        End If
    End Sub

    ''' <summary>
    ''' Passing Nothing to the error provider removes its icon. Ticking the box shows a warning
    ''' about the setting instead.
    ''' </summary>
    Private Sub HideHeaderBarCheckBox_CheckedChanged(sender As Object, e As EventArgs)
        If (Me.hideHeaderBarCheckBox.Checked = False) Then
            Me.noticeProvider.SetError(Me.hideHeaderBarCheckBox, Nothing)
        Else
            Me.noticeProvider.SetError(Me.hideHeaderBarCheckBox, Localiser.GetText("Sys.msg.Tssbulbfd", "This setting should only be used when your layout has been finalised and when enabled will make changing panel configuration more difficult.") & Environment.NewLine & Environment.NewLine & Localiser.GetText("Sys.msg.Tssbulbfd2", "You can use a hotkey for ""View: Toggle Show Header Bar"" to show and hide the header."))
        End If
    End Sub

    ''' <summary>
    ''' With themed scrollbars, narrow bars are refused and the box is reset. Setting Checked to
    ''' False re-enters this handler with the box unticked, so the error is not shown twice and the
    ''' second pass just returns.
    ''' </summary>
    Private Sub NarrowScrollBarCheckBox_CheckedChanged(sender As Object, e As EventArgs)
        If (BarImageRenderer.DisplayConfig.ThemedScrollBars) Then
            If Me.narrowScrollBarCheckBox.Checked Then
                MessageDialog.ShowError(Localiser.GetText("Sys.msg.Nscansfwt", "Narrow scrollbars are not supported for windows themed scrollbars"))
            End If
            Me.narrowScrollBarCheckBox.Checked = False
            Return
        End If
        Me.SetDirty(True)
        Me.noticeProvider.SetError(Me.narrowScrollBarCheckBox, Me.restartMessage)
        Me.RaiseChanged()
    End Sub

    ''' <summary>
    ''' Caption docking is refused while BordersActive is set. Resetting to index 1 re-enters this
    ''' handler, and neither branch fires on that pass. Without BordersActive, a clash with a
    ''' non-button menu is only reported here and is resolved in Execute.
    ''' </summary>
    Private Sub TabsDockComboBox_SelectedIndexChanged(sender As Object, e As EventArgs)
        If (Settings.SkinSettings.BordersActive AndAlso Me.tabsDockComboBox.SelectedIndex = 0) Then
            Me.tabsDockComboBox.SelectedIndex = 1
            MessageDialog.ShowError(Localiser.GetText("Sys.msg.Tcbdicbwbs", "Tabs cannot be docked in the caption bar when window borders are not skinned"))
        Else
            ' Any menu index other than 0 (Button) clashes with tabs in the caption bar.
            If (Me.tabsDockComboBox.SelectedIndex = 0 AndAlso Me.menuDockComboBox.SelectedIndex <> 0) Then
                MessageDialog.ShowError(Localiser.GetText("Sys.msg.Wtaditcbtm", "When tabs are docked in the caption bar, the menu can only be displayed as a button"))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as the GUI font checkbox, except that unticking clears both the default and the
    ''' highlight tab font pickers.
    ''' </summary>
    Private Sub TabFontCheckBox_CheckedChanged(sender As Object, e As EventArgs)
        If Me.tabFontCheckBox.Checked Then
            Me.tabFontPicker.ShowFontDialog()
        Else
            Me.SetDirty(True)
            Me.tabFontPicker.Font = Nothing
            Me.highlightTabFontPicker.Font = Nothing
        End If
    End Sub

    Private Sub TabFontPicker_Changed()
        Me.SetDirty(True)
        Me.tabFontCheckBox.Checked = True
    End Sub

    ''' <summary>
    ''' Opens the panel picker with PanelSlot.None, offset from the parent form's location.
    ''' </summary>
    Private Sub PanelPickerButton_Click(sender As Object, e As EventArgs)
        Dim formLocation As Point = Me.ParentForm.Location
        Using dialog As New StatusReporter.PanelPickerForm(New Point(formLocation.X + DisplayScale.ScaleTable(20), formLocation.Y + DisplayScale.ScaleTable(30)), PanelSlot.None)
            dialog.ShowModal(Me)
        End Using
    End Sub

    Private Sub CategoriesButton_Click(sender As Object, e As EventArgs)
        ' The popup opens at four fifths of the page width and 10 pixels down, in screen
        ' coordinates. It receives the groupable tag list and the current categories, plus
        ' callbacks for insert, remove and move. A move runs UpdateCategories with both flags set,
        ' so the tag is removed and then inserted at its new position.
        FieldPickerPopup.Show(Me.hostPanel.FindForm(), Me.PointToScreen(New Point(Me.Width * 4 \ 5, 10)), Localiser.GetText("Main.menu.SetCateg", "Set Categories"), TagCache.GetTagList(TagFlags.Groupable, True), GroupingTags.GroupableTagCodes, SettingsHub.LibraryExplorerSettings.Categories.ToArray(), New TagMapper(AddressOf Me.InsertCategory), New ColumnDeselectHandler(AddressOf Me.RemoveCategory), New TagMapper2(Function(tag As TagCode, position As Integer) Me.UpdateCategories(tag, position, True, True)), Nothing)
    End Sub

    Private Function InsertCategory(tag As TagCode, position As Integer) As TagCode()
        Return Me.UpdateCategories(tag, position, True, False)
    End Function

    Private Function RemoveCategory(tag As TagCode) As TagCode()
        Return Me.UpdateCategories(tag, -1, False, True)
    End Function

    ''' <summary>
    ''' Edits the category list in place and returns the new list to the picker. Positions other
    ''' than -1 are reduced by one, and -1 means append. A new or moved tag takes the sort mode of
    ''' the current category, or ArtistAlbum if it has none. Inserting a tag that is already listed
    ''' does nothing.
    ''' </summary>
    Private Function UpdateCategories(tag As TagCode, position As Integer, insert As Boolean, remove As Boolean) As TagCode()
        Me.SetDirty(True)
        If position <> -1 Then
            position -= 1
        End If
        Dim currentCategory As TagCode = SettingsHub.LibraryExplorerSettings.Category
        Dim sort As SortMode = SortMode.ArtistAlbum
        ' The sort mode is read before any removal, so a moved tag that was the current category
        ' keeps its own sort.
        If Not SettingsHub.LibraryExplorerSettings.CategorySorts.TryGetValue(currentCategory, sort) Then
            sort = SortMode.ArtistAlbum
        End If
        If remove Then
            Dim index As Integer = SettingsHub.LibraryExplorerSettings.Categories.IndexOf(tag)
            If index <> -1 Then
                ' Removing the current category clears it to None. The check further down then
                ' makes the first remaining category current.
                If tag = currentCategory Then
                    SettingsHub.LibraryExplorerSettings.Category = TagCode.None
                End If
                SettingsHub.LibraryExplorerSettings.Categories.RemoveAt(index)
                SettingsHub.LibraryExplorerSettings.CategorySorts.Remove(tag)
            End If
        End If
        If insert AndAlso (SettingsHub.LibraryExplorerSettings.Categories.Contains(tag) = False) Then
            If position = -1 Then
                position = SettingsHub.LibraryExplorerSettings.Categories.Count
            End If
            SettingsHub.LibraryExplorerSettings.Categories.Insert(position, tag)
            SettingsHub.LibraryExplorerSettings.CategorySorts(tag) = sort
        End If
        ' The list is never left empty. A default tag is restored, and AlbumArtist is made
        ' current.
        If SettingsHub.LibraryExplorerSettings.Categories.Count = 0 Then
            SettingsHub.LibraryExplorerSettings.Categories.Add(CType(31, TagCode))
            SettingsHub.LibraryExplorerSettings.Category = TagCode.AlbumArtist
        End If
        If SettingsHub.LibraryExplorerSettings.Category = TagCode.None Then
            SettingsHub.LibraryExplorerSettings.Category = SettingsHub.LibraryExplorerSettings.Categories(0)
        End If
        ' The combo is refilled so its items and selection match the edited list before the picker
        ' receives it.
        Me.FillCategoryList()
        Return SettingsHub.LibraryExplorerSettings.Categories.ToArray()
    End Function

    ''' <summary>
    ''' The browse button is enabled only while the box is ticked. Ticking the box with no path yet
    ''' opens the file dialog straight away.
    ''' </summary>
    Private Sub BackgroundCheckBox_CheckedChanged(sender As Object, e As EventArgs)
        Me.SetDirty(True)
        Me.backgroundButton.EnabledFlag = Me.backgroundCheckBox.Checked
        If (Me.backgroundCheckBox.Checked AndAlso DirectCast(Me.backgroundButton, TextLabel).Text.Length = 0) Then
            Me.BackgroundBrowseButton_Click(sender, e)
        End If
    End Sub

    Private Sub BackgroundBrowseButton_Click(sender As Object, e As EventArgs)
        Using dialog As New OpenFileDialog()
            dialog.Title = Localiser.GetText("Sys.msg.SelBackIm", "Select a background image")
            dialog.Filter = "All image files|*.bmp;*.gif;*.jpg;*.jpeg;*.jpe;*.jfif;*.jif;*.png"
            ' With no path yet, browsing starts in the user's Pictures folder. Otherwise it starts
            ' in the folder of the current image.
            If DirectCast(Me.backgroundButton, TextLabel).Text.Length = 0 Then
                dialog.InitialDirectory = FolderPath.GetSpecialFolderPath(Environment.SpecialFolder.MyPictures)
            Else
                Dim imagePath As FilePath2 = New FilePath2(DirectCast(Me.backgroundButton, TextLabel).Text)
                dialog.InitialDirectory = CStr(imagePath.GetDirectory())
            End If
            ' Any result other than Cancel accepts the chosen file. The path is stored in the
            ' button's text, which Execute reads.
            If dialog.ShowDialog(Me) <> DialogResult.Cancel Then
                Me.SetDirty(True)
                DirectCast(Me.backgroundButton, TextLabel).Text = dialog.FileName
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Maps the main view's current layout to the editor's view index: now playing is 2, album and
    ''' tracks is 1, and anything else is 0.
    ''' </summary>
    Private Sub PreviewLayoutButton_Click(sender As Object, e As EventArgs)
        Dim formLocation As Point = Me.ParentForm.Location
        Dim viewIndex As Integer
        Select Case StatusReporter.GetMainView().Layout
            Case MusicBee.ContentLayout.NowPlaying
                viewIndex = 2
            Case MusicBee.ContentLayout.AlbumAndTracks
                viewIndex = 1
            Case Else
                viewIndex = 0
        End Select
        Using editor As New LayoutEditorForm(New Point(formLocation.X + DisplayScale.ScaleHorizontal(200), formLocation.Y + DisplayScale.ScaleTable(30)), viewIndex, Nothing, False)
            editor.ShowDialog(Me)
        End Using
    End Sub

    Private Sub NowPlayingViewComboBox_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' Only the album and tracks view and the thumbnail view (index 1 and above) have an
        ' editable layout.
        Me.editLayoutButton.EnabledFlag = (Me.nowPlayingViewComboBox.SelectedIndex > 0)
    End Sub

    ''' <summary>
    ''' Opens the editor for the layout that matches the selected view. Index 0 maps to track
    ''' detail, although the button is disabled for that index.
    ''' </summary>
    Private Sub EditLayoutButton_Click(sender As Object, e As EventArgs)
        Dim layout As MusicBee.ContentLayout
        Select Case Me.nowPlayingViewComboBox.SelectedIndex
            Case 1
                layout = MusicBee.ContentLayout.AlbumAndTracks
            Case 2
                layout = MusicBee.ContentLayout.NowPlaying
            Case Else
                layout = MusicBee.ContentLayout.TrackDetail
        End Select
        Using editor As New LayoutEditorForm(Program.DefaultLocation, -1, New ContentLayoutKey(layout), True)
            ' Each change in the editor writes the selected view mode straight to the settings and
            ' refreshes the main layout, so the change shows at once without waiting for Execute.
            Dim changed As New EventHandler(Sub(changeSender As Object, args As EventArgs)
                                                Select Case Me.nowPlayingViewComboBox.SelectedIndex
                                                    Case 1
                                                        SettingsHub.NowPlayingFormSettings.ViewMode = ThumbnailMode.SmallAlbumAndTracks
                                                    Case 2
                                                        SettingsHub.NowPlayingFormSettings.ViewMode = ThumbnailMode.Thumbnail
                                                    Case Else
                                                        SettingsHub.NowPlayingFormSettings.ViewMode = ThumbnailMode.TrackDetail
                                                End Select
                                                StatusReporter.RefreshLayout(False)
                                            End Sub)
            editor.AddChangedHandler(changed)
            editor.ShowDialog(Me)
        End Using
    End Sub

    Private Sub PrimaryTrackInfoButton_Click(sender As Object, e As EventArgs)
        Me.ShowTrackInfoSettings(SettingsHub.PrimaryTrackInfoPanel)
    End Sub

    Private Sub SecondaryTrackInfoButton_Click(sender As Object, e As EventArgs)
        Me.ShowTrackInfoSettings(SettingsHub.SecondaryTrackInfoPanel)
    End Sub

    ''' <summary>
    ''' Opens the settings dialog for the given track info panel, offset from the parent form. The
    ''' dialog works on the settings object passed in.
    ''' </summary>
    Private Sub ShowTrackInfoSettings(panelSettings As SettingsHub.TrackInfoPanelSettings)
        Dim formLocation As Point = Me.ParentForm.Location
        Using dialog As New SettingsDialog(New Point(formLocation.X + DisplayScale.ScaleHorizontal(200), formLocation.Y + DisplayScale.ScaleTable(30)), panelSettings, False)
            dialog.ShowModal(Me)
        End Using
    End Sub

    Private Sub DisplayFieldsButton_Click(sender As Object, e As EventArgs)
        DisplayFieldsMenu.ShowFieldsMenu(Me.displayFieldsButton)
    End Sub

    ''' <summary>
    ''' Halves the height in the graph height box. If the text does not parse, the stored height is
    ''' used. For example, 120 becomes 60, and a following expanded press turns 60 back into 120.
    ''' Integer division drops the remainder, so 121 becomes 60.
    ''' </summary>
    Private Sub RowHeightCompact_Click(sender As Object, e As EventArgs)
        If Me.rowHeightMode <> 1 Then
            Me.rowHeightMode = 1
            Dim rowHeight As UInt16 = CType(SettingsHub.SoundGraphSettings.Height, UInt16)
            If Not UInt16.TryParse(Me.graphHeightTextBox.Text, rowHeight) Then
                rowHeight = CType(SettingsHub.SoundGraphSettings.Height, UInt16)
            End If
            Me.graphHeightTextBox.Text = (rowHeight \ 2).ToString()
        End If
    End Sub

    ''' <summary>
    ''' Doubles the height under the same rules. The UInt16 is widened to Integer by the
    ''' multiplication, so 40000 becomes "80000" rather than overflowing.
    ''' </summary>
    Private Sub RowHeightExpanded_Click(sender As Object, e As EventArgs)
        If Me.rowHeightMode <> 2 Then
            Me.rowHeightMode = 2
            Dim rowHeight As UInt16 = CType(SettingsHub.SoundGraphSettings.Height, UInt16)
            If Not UInt16.TryParse(Me.graphHeightTextBox.Text, rowHeight) Then
                rowHeight = CType(SettingsHub.SoundGraphSettings.Height, UInt16)
            End If
            Me.graphHeightTextBox.Text = (rowHeight * 2).ToString()
        End If
    End Sub

    ''' <summary>
    ''' Unticking resets the swatch to the list item theme. Ticking opens a colour dialog seeded
    ''' with the play state highlight colour, and cancelling it unticks the box, which re-enters
    ''' this handler through the unticked branch. Both paths end by rebuilding and repainting the
    ''' swatch.
    ''' </summary>
    Private Sub LyricsHighlightCheckBox_CheckedChanged(sender As Object, e As EventArgs)
        Me.SetDirty(True)
        If Me.lyricsHighlightCheckBox.Checked = False Then
            Me.lyricsHighlightCheckBox._themeSet = BarImageRenderer.SkinColors.ListItem
        Else
            Using dialog As New ColorDialog()
                dialog.Color = BarImageRenderer.SkinColors.PlayState.Highlight.Scheme.AccentColor
                If dialog.ShowDialog(Me) <> DialogResult.OK Then
                    Me.lyricsHighlightCheckBox.Checked = False
                Else
                    Me.lyricsHighlightCheckBox._themeSet.Scheme.AccentColor = dialog.Color
                End If
            End Using
        End If
        Me.lyricsHighlightCheckBox.PrepareContent()
        Me.lyricsHighlightCheckBox.Invalidate()
    End Sub

    ''' <summary>
    ''' Same pattern as the other font checkboxes. The picked font arrives through
    ''' LyricsFontPicker_Changed.
    ''' </summary>
    Private Sub LyricsFontCheckBox_CheckedChanged(sender As Object, e As EventArgs)
        If (Me.lyricsFontCheckBox.Checked) Then
            Me.lyricsFontPicker.ShowFontDialog()
        Else
            Me.SetDirty(True)
            Me.lyricsFontPicker.Font = Nothing
        End If
    End Sub

    Private Sub LyricsFontPicker_Changed()
        Me.SetDirty(True)
        Me.lyricsFontCheckBox.Checked = True
    End Sub

    ''' <summary>
    ''' Ticking opens the player font dialog. The callback given to Configure in LoadSettings, or
    ''' PlayerFontPicker_Changed, then ticks the box again.
    ''' </summary>
    Private Sub PlayerFontCheckBox_CheckedChanged(sender As Object, e As EventArgs)
        If (Me.playerFontCheckBox.Checked) Then
            Me.playerFontPicker.ShowFontDialog()
        Else
            Me.SetDirty(True)
            Me.playerFontPicker.Font = Nothing
        End If
    End Sub

    Private Sub PlayerFontPicker_Changed()
        Me.SetDirty(True)
        Me.playerFontCheckBox.Checked = True
    End Sub

    ''' <summary>
    ''' Shows a notice that the progress bar cannot be changed unless the compact layout is active.
    ''' No notice is shown for the hidden option, or for the wave bar option while a skin is active.
    ''' </summary>
    Private Sub ProgressBarOption_Click(sender As Object, e As EventArgs)
        If Not BarImageRenderer.CompactLayout Then
            If Not BarImageRenderer.IsSkinActive() OrElse sender IsNot Me.waveBarOption Then
                If sender IsNot Me.hiddenBarOption Then
                    MessageDialog.ShowInformation(Localiser.GetText("Sys.msg.Tpbcbcftcs", "The progress bar cannot be changed for the current skin"))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The menu is built once, on the first click, and reused afterwards. The two line texts are
    ''' refreshed from the settings on every show, so edits made since the last show are reflected.
    ''' </summary>
    Private Sub PlayerLinesButton_Click(sender As Object, e As EventArgs)
        If (Me.lineFieldsMenu Is Nothing) Then
            Me.lineFieldsMenu = New ContextMenuStrip()
            Me.lineFieldsLabel = New ToolStripLabel(Localiser.GetText("Main.menu.fdlin12", "fields displayed - lines 1 and 2:"))
            Me.lineFieldsLabel.Enabled = False
            Me.line1Options = New ToolStripOptionsHost()
            Me.line2Options = New ToolStripOptionsHost()
            Me.lineFieldsMenu.Items.AddRange(New ToolStripItem() {Me.lineFieldsLabel, Me.line1Options, Me.line2Options})
            Me.line1Options.AddCommitted(New EventHandler(AddressOf Me.Line1Options_Committed))
            Me.line2Options.AddCommitted(New EventHandler(Sub(commitSender As Object, args As EventArgs)
                                                              SettingsHub.PlayerControlSettings.Line2 = New NamingTemplate(NamingTemplate.ParseNodes(Me.line2Options.Text))
                                                          End Sub))
        End If
        Me.line1Options.Text = SettingsHub.PlayerControlSettings.Line1.ToString()
        Me.line2Options.Text = SettingsHub.PlayerControlSettings.Line2.ToString()
        Me.lineFieldsMenu.Show(Control.MousePosition)
    End Sub

    Private Sub Line1Options_Committed(sender As Object, e As EventArgs)
        SettingsHub.PlayerControlSettings.Line1 = New NamingTemplate(NamingTemplate.ParseNodes(Me.line1Options.Text))
    End Sub

    ''' <summary>
    ''' Subscribers are notified only when extended info is turned off. Turning it on raises no
    ''' change.
    ''' </summary>
    Private Sub ExtendedInfoCheckBox_CheckedChanged(sender As Object, e As EventArgs)
        If Me.extendedInfoCheckBox.Checked = False Then
            Me.RaiseChanged()
        End If
    End Sub

    ''' <summary>
    ''' Parameterless callback type for the subscribers managed by AddChangeHandler and
    ''' RemoveChangeHandler.
    ''' </summary>
    Public Delegate Sub ChangeHandler()
End Class
