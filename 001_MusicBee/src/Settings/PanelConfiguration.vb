Imports MusicBee.Media

Namespace Settings

    ''' <summary>
    ''' Holds layout settings in Shared fields, so there is one configuration per process. Each
    ''' nested class reads its values in Load and writes its keys in Save.
    ''' </summary>
    Friend Class PanelConfiguration

        ''' <summary>
        ''' Loads every panel class from appSettings. The order matters where one class reads
        ''' another's freshly loaded values; see the notes at MainForm and TrackInformationPanel.
        ''' </summary>
        Public Shared Sub Load(ByVal appSettings As ApplicationSettings)

            ' Navigator loads first but depends on no other panel class. On an upgrade it takes
            ' its height from FormLibraryExplorerOffset. LibraryExplorer reads the same key
            ' separately, so neither needs the other's result.
            Navigator.Load(appSettings)
            ' MainForm must load before LibraryExplorer. On an upgrade, LibraryExplorer.Load
            ' derives its panel height from MainForm.NormalStateBounds.
            MainForm.Load(appSettings)
            ' None of the Load calls from MainPanel through NowPlayingBar reads a field of another
            ' panel class. Their order among themselves therefore carries no dependency; only the
            ' two notes in this method mark real ordering needs.
            MainPanel.Load(appSettings)
            RadioPanel.Load(appSettings)
            PodcastsPanel.Load(appSettings)
            MusicExplorer.Load(appSettings)
            VisualiserPanel.Load(appSettings)
            VolumeVisualiserPanel.Load(appSettings)
            SpacerPanel.Load(appSettings)
            CompactPlayer.Load(appSettings)
            MiniPlayer.Load(appSettings)
            SideBarPlayer.Load(appSettings)
            ThumbPlayer.Load(appSettings)
            MainPlayer.Load(appSettings)
            PlayingTracks.Load(appSettings)
            NowPlayingPanel.Load(appSettings)
            NowPlayingBar.Load(appSettings)
            ' TrackInformationPanel must load before AlbumCoverPanel, ArtistBioPanel and
            ' LyricsPanel. On first run and on upgrade, each of them copies its TrackSource and
            ' PanelHeight.
            TrackInformationPanel.Load(appSettings)
            AlbumCoverPanel.Load(appSettings)
            ' ArtistPicturePanel sits among the classes that copy from TrackInformationPanel. It
            ' reads only AP_Height and AP_MainPanelHeight and copies nothing.
            ArtistPicturePanel.Load(appSettings)
            ArtistBioPanel.Load(appSettings)
            LyricsPanel.Load(appSettings)
            ' WaveBarPanel and SpectrumVisualiserPanel each apply their own minimum height and
            ' upgrade increase. They share no state with the track panels above.
            WaveBarPanel.Load(appSettings)
            SpectrumVisualiserPanel.Load(appSettings)
            ArtworkPanel.Load(appSettings)
            ' AzJumpBar, PlaylistManager, FolderManager and ThumbBrowser read no other panel
            ' class's fields. LibraryExplorer follows them and also comes after MainForm, whose
            ' window height it needs on an upgrade.
            AzJumpBar.Load(appSettings)
            PlaylistManager.Load(appSettings)
            FolderManager.Load(appSettings)
            ThumbBrowser.Load(appSettings)
            LibraryExplorer.Load(appSettings)
            ' ColumnBrowser and the classes after it read only their own keys. ColumnBrowser's
            ' upgrade step compacts its own six field slots and touches nothing outside the class.
            ColumnBrowser.Load(appSettings)
            NowPlayingAssistant.Load(appSettings)
            PopupNotification.Load(appSettings)
            ' StatusBar loads last. A class added after it may read any class above, since all of
            ' them are loaded by then.
            StatusBar.Load(appSettings)

        End Sub

        ''' <summary>
        ''' Writes every panel class in the same sequence as Load. Each Save reads only its own
        ''' class and its nested classes, so this order decides only where keys fall in the output,
        ''' not their values. A new panel class must be added to both Load and Save; otherwise its
        ''' settings are read but never written, or written but never read.
        ''' </summary>
        Public Shared Sub Save(ByVal writer As XmlStreamWriter)

            Navigator.Save(writer)
            ' MainForm.Save opens the NavigatorInitialTabs element and closes it before returning.
            ' The classes saved after it therefore write their keys at the same level as those
            ' saved before it.
            MainForm.Save(writer)
            MainPanel.Save(writer)
            RadioPanel.Save(writer)
            PodcastsPanel.Save(writer)
            MusicExplorer.Save(writer)
            VisualiserPanel.Save(writer)
            VolumeVisualiserPanel.Save(writer)
            SpacerPanel.Save(writer)
            CompactPlayer.Save(writer)
            MiniPlayer.Save(writer)
            SideBarPlayer.Save(writer)
            ThumbPlayer.Save(writer)
            MainPlayer.Save(writer)
            PlayingTracks.Save(writer)
            NowPlayingPanel.Save(writer)
            NowPlayingBar.Save(writer)
            ' TrackInformationPanel.Save writes its source and height under its own keys.
            ' AlbumCoverPanel, ArtistBioPanel and LyricsPanel save their own source and height
            ' keys as well, so on a later normal load they read those keys instead of copying.
            TrackInformationPanel.Save(writer)
            AlbumCoverPanel.Save(writer)
            ArtistPicturePanel.Save(writer)
            ArtistBioPanel.Save(writer)
            LyricsPanel.Save(writer)
            WaveBarPanel.Save(writer)
            SpectrumVisualiserPanel.Save(writer)
            ArtworkPanel.Save(writer)
            AzJumpBar.Save(writer)
            PlaylistManager.Save(writer)
            FolderManager.Save(writer)
            ThumbBrowser.Save(writer)
            LibraryExplorer.Save(writer)
            ColumnBrowser.Save(writer)
            NowPlayingAssistant.Save(writer)
            PopupNotification.Save(writer)
            StatusBar.Save(writer)

        End Sub

        Private Shared Sub LoadTrackInfoLayoutSettings(ByVal appSettings As ApplicationSettings, ByVal config As TrackDetailOptions, ByVal prefix As String, ByVal useStandardIndex As Boolean)

            ' Seven text lines, indexes 0 to 6. The Prompt, Line, LineSpan and LineFont arrays of
            ' config need at least seven entries. Contrast needs at least ten, because the second
            ' loop reaches index 9; a shorter array throws an IndexOutOfRangeException.
            For i As Integer = 0 To 6
                Dim numString As String
                If useStandardIndex Then
                    numString = i.ToString()
                Else
                    ' The shifted mapping is 0 → 0a, 1 → 0b, 2 → 1, 3 → 2, 4 → 3, 5 → 4 and 6 → 5.
                    ' No prompt or rule key with suffix 6 is ever read on this path.
                    Select Case i
                        Case 0 : numString = "0a"
                        Case 1 : numString = "0b"
                        Case Else : numString = (i - 1).ToString()
                    End Select
                End If

                ' The rules key carries a .NamingRule suffix that SaveTrackInfoLayoutSettings does
                ' not write. The same split runs through this class: loads add a type suffix such
                ' as .string, .int or .MediaField, and the matching save omits it.
                config.Prompt(i) = appSettings.GetString(prefix & "PromptLine" & numString)
                ' The emptiness check below calls Line(i).Length. A Nothing from GetNamingRules
                ' would therefore raise a NullReferenceException there instead of counting as an
                ' empty line.
                config.Line(i) = appSettings.GetNamingRules(prefix & "TrackInfoLine" & numString & ".NamingRule")

                ' A line with neither a prompt nor naming rules gets fixed values instead of
                ' stored ones: span 1, no font and zero contrast.
                If String.IsNullOrEmpty(config.Prompt(i)) AndAlso config.Line(i).Length = 0 Then
                    config.LineSpan(i) = 1
                    config.LineFont(i) = Nothing
                    config.Contrast(i) = 0
                Else
                    config.LineSpan(i) = appSettings.GetInteger(prefix & "TrackInfoMax" & i)
                    ' A span of zero or less becomes 1, so a line with content always spans at
                    ' least one row.
                    If config.LineSpan(i) <= 0 Then config.LineSpan(i) = 1
                    ' A font that cannot be read is ignored, and LineFont(i) keeps whatever value
                    ' it already held.
                    Try
                        config.LineFont(i) = appSettings.GetFont(prefix & "LineFont" & i)
                    Catch
                    End Try
                    ' Like the span and font, contrast uses the plain index i, not the shifted
                    ' suffix.
                    config.Contrast(i) = appSettings.GetInteger(prefix & "Contrast" & i)
                End If
            Next
            ' Indexes 7 to 9 carry only a contrast value; they have no prompt, rules, font or
            ' span.
            For i As Integer = 7 To 9
                config.Contrast(i) = appSettings.GetInteger(prefix & "Contrast" & i)
            Next
            ' These four display flags are read once per layout, not per line, and they carry the
            ' prefix. NP3_, CP3_ and FormNowPlaying therefore each keep separate values.
            config.ShowTrackRating = appSettings.GetBoolean(prefix & "TrackRating")
            config.ShowLastFmLove = appSettings.GetBoolean(prefix & "TrackLove")
            config.ShowTrackUrl = appSettings.GetBoolean(prefix & "TrackUrl")
            config.ShowFileProperties = appSettings.GetBoolean(prefix & "TrackInfoExtended")

        End Sub

        ''' <summary>
        ''' Writes the keys that LoadTrackInfoLayoutSettings reads, with the same 0a/0b suffix
        ''' mapping for the prompt and rule keys when useStandardIndex is False. Font, contrast and
        ''' span keys use the plain index in both methods.
        ''' </summary>
        Private Shared Sub SaveTrackInfoLayoutSettings(ByVal writer As XmlStreamWriter, ByVal config As TrackDetailOptions, ByVal prefix As String, ByVal useStandardIndex As Boolean)

            ' Mirrors the load loop. Every line gets its prompt, rule, font and span keys written,
            ' empty or not. The load, by contrast, ignores the stored font, span and contrast of a
            ' line that has neither prompt nor rules.
            For i As Integer = 0 To 6
                Dim numString As String
                If useStandardIndex Then
                    ' i.ToString without parentheses is the same call as i.ToString() in the load
                    ' method, so both produce identical key suffixes.
                    numString = i.ToString
                Else
                    Select Case i
                        Case 0 : numString = "0a"
                        Case 1 : numString = "0b"
                        Case Else : numString = (i - 1).ToString()
                    End Select
                End If

                ' Prompt and rule keys use numString. They must keep the same mapping as the load
                ' method, or prompts and rules are read back into different lines.
                writer.WriteValue(prefix & "PromptLine" & numString, config.Prompt(i))
                writer.WriteValue(prefix & "TrackInfoLine" & numString, config.Line(i))
                ' The font key, like the contrast and span keys below, uses i directly, as the
                ' load method does.
                writer.WriteValue(prefix & "LineFont" & i, config.LineFont(i))
                ' Zero contrast is not written.
                If config.Contrast(i) <> 0 Then writer.WriteValue(prefix & "Contrast" & i, config.Contrast(i))
                ' The span is written as held. The load raises a zero or negative span to 1 only
                ' for lines that have content.
                writer.WriteValue(prefix & "TrackInfoMax" & i, config.LineSpan(i))
            Next
            ' Contrast slots 7 to 9 are written only when non-zero, the same rule as for the text
            ' lines.
            For i As Integer = 7 To 9
                If config.Contrast(i) <> 0 Then writer.WriteValue(prefix & "Contrast" & i, config.Contrast(i))
            Next
            ' The four display flags are written whatever their value, unlike the contrast keys.
            writer.WriteValue(prefix & "TrackRating", config.ShowTrackRating)
            writer.WriteValue(prefix & "TrackLove", config.ShowLastFmLove)
            writer.WriteValue(prefix & "TrackUrl", config.ShowTrackUrl)
            writer.WriteValue(prefix & "TrackInfoExtended", config.ShowFileProperties)

        End Sub

        ''' <summary>
        ''' Main window placement, menu and button docking, tab styling, side panel widths, and the
        ''' list of tabs opened at start-up.
        ''' </summary>
        Public Class MainForm

            ''' <summary>
            ''' Read and written as an enum name rather than a number.
            ''' </summary>
            Public Shared WindowState As FormWindowState
            ''' <summary>
            ''' The window rectangle in normal state. Load builds it from four integer subkeys, and
            ''' Save writes it back as a Location and a Size. LibraryExplorer.Load reads its Height
            ''' on an upgrade.
            ''' </summary>
            Public Shared NormalStateBounds As Rectangle
            ''' <summary>
            ''' The stored menu dock. Use EffectiveMenuBarDock for layout, because that property
            ''' forces Below when native borders are on without DWM composition.
            ''' </summary>
            Public Shared MenuBarDock As MenuDock
            ''' <summary>
            ''' Where the command buttons sit. On an upgrade Load derives it from older boolean
            ''' keys, and Save always writes it as MF_ButtonsDock.
            ''' </summary>
            Public Shared CommandButtonsDock As CommandButtonsDock
            Public Shared RecolorButtonIcons As Boolean
            Public Shared HideHeaderBar As Boolean
            Public Shared ShowColumnBrowser As Boolean
            Public Shared ShowAzBar As Boolean
            ''' <summary>
            ''' Eleven slots indexed by Side values. Load and Save touch only Side.Left, LeftMain,
            ''' RightMain and Right; the other slots are not persisted.
            ''' </summary>
            Public Shared PanelWidth(10) As Integer
            ''' <summary>
            ''' Search box width in the caption bar, kept under MF_CaptionSearchTextWidth. The
            ''' header-bar width below keeps the older NavigatorSearchTextWidth key.
            ''' </summary>
            Public Shared CaptionBarSearchTextWidth As Integer
            Public Shared HeaderBarSearchTextWidth As Integer
            ''' <summary>
            ''' The tag editor dock, read and written as an integer under FormTagEditorDock.
            ''' </summary>
            Public Shared TagEditorDock As WindowDock

            ''' <summary>
            ''' Tab strip appearance. IncludeIcons, TextCentered and TextUpper are rebuilt from
            ''' TabStyleCentered on every load, so any direct change to those three fields is lost
            ''' at the next load.
            ''' </summary>
            Public Class Tabs

                ''' <summary>
                ''' The raw stored orientation. Load never leaves it at Vertical, and
                ''' EffectiveTabsOrientation may report Horizontal in place of HorizontalCaptionBar.
                ''' </summary>
                Public Shared Orientation As TabOrientation
                Public Shared IncludeIcons As Boolean
                Public Shared TextFontDefault As Font
                Public Shared TextFontHighlight As Font
                Public Shared TextCentered As Boolean
                Public Shared TextUpper As Boolean

                ''' <summary>
                ''' Setting this property also rewrites IncludeIcons, TextUpper and TextCentered.
                ''' The centred style means no icons, with upper-case, centred text. The other style
                ''' means icons, with text that is neither upper-case nor centred.
                ''' </summary>
                Public Shared Property TabStyleCentered As Boolean
                    Get
                        ' Returns only the backing flag. It does not reflect later direct changes
                        ' to the three fields it once set.
                        Return tabStyleCenteredValue
                    End Get
                    Set(ByVal value As Boolean)
                        ' The flag is stored before the three fields are written. All three are
                        ' overwritten on every assignment, even when the value equals the current
                        ' setting.
                        tabStyleCenteredValue = value
                        If value Then
                            IncludeIcons = False
                            TextUpper = True
                            TextCentered = True
                        Else
                            IncludeIcons = True
                            TextUpper = False
                            TextCentered = False
                        End If
                    End Set
                End Property
                ''' <summary>
                ''' Backing store for TabStyleCentered; only the property setter writes it.
                ''' </summary>
                Private Shared tabStyleCenteredValue As Boolean

            End Class

            ''' <summary>
            ''' Index into InitialTabs of the tab shown at start-up. Load and Save compare it with
            ''' InitialTabs.Count before indexing. A stored index past the end therefore leaves the
            ''' column browser selections unread and unwritten.
            ''' </summary>
            Public Shared InitialTabIndex As Integer = 0
            ''' <summary>
            ''' Tabs opened at start-up, in display order. Load replaces the whole list. Save writes
            ''' the entries in order, leaving out hidden tabs that are not pinned.
            ''' </summary>
            Public Shared InitialTabs As New List(Of InitialTabConfiguration)

            ''' <summary>
            ''' Reads the window, tab strip, docking and side widths, then rebuilds InitialTabs from
            ''' the stored NavigatorInitialTabs groups. Several steps branch on
            ''' UserConfiguration.IsV25Upgrade and IsFirstInitialisation. Order matters:
            ''' Tabs.Orientation must be set before the menu dock is adjusted for caption-bar tabs
            ''' and before EffectiveTabsInCaptionBar is read.
            ''' </summary>
            Public Shared Sub Load(ByVal appSettings As ApplicationSettings)

                WindowState = appSettings.GetEnum("FormWindowState", GetType(FormWindowState))
                ' Save writes FormLocation and FormSize as whole Point and Size values. Here they
                ' are read back through the X, Y, Width and Height subkeys.
                NormalStateBounds = New Rectangle(appSettings.GetInteger("FormLocation.X"), appSettings.GetInteger("FormLocation.Y"), appSettings.GetInteger("FormSize.Width"), appSettings.GetInteger("FormSize.Height"))
                ' The integer converts implicitly to MenuDock, so any stored number is accepted,
                ' including one with no named MenuDock member.
                MenuBarDock = appSettings.GetInteger("LayoutMenuDock")
                ' Zero means no dock was stored, and the default then depends on whether native
                ' window borders are in effect.
                If MenuBarDock = 0 Then MenuBarDock = If(GuiSettings.EffectiveUseNativeWindowBorders, MenuDock.MenuCaptionBar, MenuDock.Inline)
                ' TabsInCaption is tested first. When both TabsInCaption and TabsVertical are
                ' true, the orientation is HorizontalCaptionBar; TabsVertical counts only when
                ' TabsInCaption is false.
                Tabs.Orientation = If(appSettings.GetBoolean("TabsInCaption"), TabOrientation.HorizontalCaptionBar, If(appSettings.GetBoolean("TabsVertical"), TabOrientation.Vertical, TabOrientation.Horizontal))
                ' A stored vertical orientation is loaded as horizontal, so Tabs.Orientation is
                ' never Vertical after Load.
                If Tabs.Orientation = TabOrientation.Vertical Then Tabs.Orientation = TabOrientation.Horizontal
                ' Setting TabStyleCentered also sets IncludeIcons, TextUpper and TextCentered,
                ' which have no keys of their own. Any later assignment to those three must come
                ' after this line, or it is overwritten here.
                Tabs.TabStyleCentered = appSettings.GetBoolean("MF_TabsCentred")
                ' The two tab fonts are read after TabStyleCentered and are independent of it.
                Tabs.TextFontDefault = appSettings.GetFont("MF_TabFontDefault")
                Tabs.TextFontHighlight = appSettings.GetFont("MF_TabFontHighlight")
                ' Tabs in the caption bar together with an inline menu are loaded with the menu as
                ' a button instead.
                If Tabs.Orientation = TabOrientation.HorizontalCaptionBar AndAlso MenuBarDock = MenuDock.Inline Then MenuBarDock = MenuDock.Button
                ' EffectiveTabsInCaptionBar reads Tabs.Orientation, so this block must stay after
                ' the orientation is loaded above. On an upgrade the button dock is derived from
                ' one of two older boolean keys, chosen by where the tabs sit; otherwise it is
                ' read directly from MF_ButtonsDock.
                If UserConfiguration.IsV25Upgrade Then
                    If Not EffectiveTabsInCaptionBar Then
                        CommandButtonsDock = If(appSettings.GetBoolean("HotkeyGroupIconsInMainPanel"), CommandButtonsDock.MainPanel, CommandButtonsDock.HeaderBarRight)
                    Else
                        CommandButtonsDock = If(appSettings.GetBoolean("HotkeyGroupIconsInCaptionBar"), CommandButtonsDock.CaptionBar, CommandButtonsDock.HeaderBarRight)
                    End If
                Else
                    ' Outside an upgrade the dock comes straight from the integer key, converted
                    ' implicitly to CommandButtonsDock.
                    CommandButtonsDock = appSettings.GetInteger("MF_ButtonsDock")
                End If
                ' Icon recolouring is kept under the older HotkeyColourIcons key name.
                RecolorButtonIcons = appSettings.GetBoolean("HotkeyColourIcons")
                ' Both search box widths are read as stored, with no default or clamp.
                CaptionBarSearchTextWidth = appSettings.GetInteger("MF_CaptionSearchTextWidth")
                HeaderBarSearchTextWidth = appSettings.GetInteger("NavigatorSearchTextWidth")
                ' The Left width has no default. A zero or negative stored value is kept as it is.
                PanelWidth(Side.Left) = appSettings.GetInteger("NavigatorWidth")
                PanelWidth(Side.LeftMain) = appSettings.GetInteger("NavigatorThumbBrowserWidth")
                ' The left main width defaults to 250 DPI-scaled pixels when it is zero or
                ' negative. On an upgrade, a smaller stored width is raised to that same minimum.
                If PanelWidth(Side.LeftMain) <= 0 Then
                    PanelWidth(Side.LeftMain) = Display.GetDpiScaledWidth(250)
                ElseIf UserConfiguration.IsV25Upgrade AndAlso PanelWidth(Side.LeftMain) < Display.GetDpiScaledWidth(250) Then
                    PanelWidth(Side.LeftMain) = Display.GetDpiScaledWidth(250)
                End If
                PanelWidth(Side.RightMain) = appSettings.GetInteger("NavigatorRightPanel")
                ' The right main width gets the same 250-pixel default, but it has no upgrade
                ' minimum. The left and right side widths get no default.
                If PanelWidth(Side.RightMain) <= 0 Then PanelWidth(Side.RightMain) = Display.GetDpiScaledWidth(250)
                ' Like the Left width, the Right width is taken as stored, with no default or
                ' clamp.
                PanelWidth(Side.Right) = appSettings.GetInteger("FormNowPlayingSidebarWidth")
                HideHeaderBar = appSettings.GetBoolean("MF_HideHeaderBar")
                ' A global column browser flag, separate from each tab's ColumnBrowserHidden.
                ShowColumnBrowser = appSettings.GetBoolean("NavigatorQuickBrowseVisible")
                ' The jump bar counts as shown only when the stored byte is 2; Save writes 2 or 0.
                ShowAzBar = (appSettings.GetByte("NavigatorShowJumpList") = 2)
                ' Read as an integer and converted implicitly to WindowDock.
                TagEditorDock = appSettings.GetInteger("FormTagEditorDock")

                'Initial Tabs
                Dim noAutoOpenLeft As Boolean = appSettings.GetBoolean("NavigatorNoAutoOpenTreeBrowser")
                Dim noAutoOpenRight As Boolean = appSettings.GetBoolean("NavigatorNoAutoOpenTreeBrowserRight")
                ' Read before the tabs are built. After the loop it picks which tab receives the
                ' stored column browser selections.
                InitialTabIndex = appSettings.GetInteger("NavigatorInitialTabIndex")
                ' A fresh list is built on every call, so loading again discards tabs from an
                ' earlier load.
                InitialTabs = New List(Of InitialTabConfiguration)

                ' Records, across all groups in this load, whether a Now Playing tab has been
                ' kept. Only the upgrade branch reads or sets it.
                Dim nowPlayingFound As Boolean = False
                ' Each keyGroup holds the fields of one stored NavigationLocation element. Per-tab
                ' keys are read with keyGroup, so they come from that element. Keys read without
                ' it, such as NavigatorLibraryFilterName, are global.
                For Each keyGroup As List(Of XmlField) In appSettings.GetFilteredGroup("NavigatorInitialTabs.NavigationLocation")
                    Dim contentType As ContentType
                    ' On an upgrade the stored number is an older folder type and is converted
                    ' through GetContentTypeFromFolderType; otherwise it is the ContentType value
                    ' itself.
                    Dim contentTypeValue As Integer = appSettings.GetInteger("NavigatorInitialTabs.NavigationLocation.FolderCategory", keyGroup)
                    If Not UserConfiguration.IsV25Upgrade Then
                        contentType = CType(contentTypeValue, ContentType)
                    Else
                        contentType = ContentLocation.GetContentTypeFromFolderType(contentTypeValue)
                        ' On an upgrade, only the first Now Playing or Artist Info tab is kept. An
                        ' Artist Info tab becomes Now Playing, and later tabs of either kind are
                        ' dropped.
                        If contentType = ContentType.NowPlaying Then
                            ' Continue For skips the rest of the body. A dropped tab creates no
                            ' InitialTabConfiguration and does not count toward the empty-list
                            ' check after the loop.
                            If nowPlayingFound Then Continue For
                            nowPlayingFound = True
                        ElseIf contentType = ContentType.ArtistInfo Then
                            If nowPlayingFound Then Continue For
                            nowPlayingFound = True
                            ' The Artist Info tab keeps its place in the order but is converted.
                            ' Whichever of the two kinds appears first becomes the single Now
                            ' Playing tab.
                            contentType = ContentType.NowPlaying
                        End If
                    End If

                    ' Tabs whose type maps to Unknown are skipped and do not appear in
                    ' InitialTabs.
                    If contentType = ContentType.Unknown Then Continue For

                    ' Music recommendation tabs open as Music Explorer.
                    If contentType = ContentType.MusicRecommendations Then contentType = ContentType.MusicExplorer

                    ' Fields not read below keep whatever default InitialTabConfiguration gives
                    ' them. On the upgrade path these include ThumbBrowserHidden and
                    ' ThumbBrowserFilterValue.
                    Dim tab As New InitialTabConfiguration

                    Dim contentUrl As String = appSettings.GetString("NavigatorInitialTabs.NavigationLocation.Url", keyGroup)
                    Dim contentDeviceId As String = Nothing
                    ' A missing url skips the device check. A stored DeviceSummary type with no
                    ' url therefore stays DeviceSummary, with a Nothing url.
                    If contentUrl IsNot Nothing Then
                        ' A url of the form "deviceId|url" marks a device tab, split at the first
                        ' pipe. For example, "D1|Music" gives device id "D1" and url "Music", and
                        ' the type becomes DeviceSummary whatever type was stored. Save writes
                        ' device tabs in the same form.
                        Dim pipeIndex As Integer = contentUrl.IndexOf("|"c)
                        ' IndexOf finds the first pipe, and only that one splits. For example,
                        ' "D1|a|b" gives device id "D1" and url "a|b".
                        If pipeIndex <> -1 Then
                            contentType = ContentType.DeviceSummary
                            contentDeviceId = contentUrl.Substring(0, pipeIndex)
                            contentUrl = contentUrl.Substring(pipeIndex + 1)
                        ElseIf contentType = ContentType.DeviceSummary Then
                            contentUrl = Nothing
                            contentType = ContentType.Music
                        End If
                    End If

                    ' Built after the url and type have been adjusted, so the ContentLocation
                    ' holds the final type, url and device id.
                    tab.ContentLocation = New ContentLocation(contentType, New Url(contentUrl), contentDeviceId)
                    ' A missing layout defaults to ThumbList. A layout value at or above
                    ' NextLayout is out of range and is replaced by AlbumArtist.
                    tab.View = New ContentView(appSettings.GetByte("NavigatorInitialTabs.NavigationLocation.Layout", keyGroup, CByte(ContentLayout.ThumbList)), appSettings.GetString("NavigatorInitialTabs.NavigationLocation.CustomSettingsName", keyGroup))
                    ' The replacement view is built without the stored CustomSettingsName, so an
                    ' out-of-range layout also drops that name.
                    If tab.View.Layout >= ContentLayout.NextLayout Then tab.View = New ContentView(ContentLayout.AlbumArtist)
                    ' CustView is stored per tab and written back by Save unchanged.
                    tab.IsCustomView = appSettings.GetBoolean("NavigatorInitialTabs.NavigationLocation.CustView", keyGroup)
                    tab.LibraryFilterName = appSettings.GetString("NavigatorInitialTabs.NavigationLocation.LibraryFilter", keyGroup)
                    ' An empty per-tab filter name falls back to the global
                    ' NavigatorLibraryFilterName.
                    If String.IsNullOrEmpty(tab.LibraryFilterName) Then tab.LibraryFilterName = appSettings.GetString("NavigatorLibraryFilterName")
                    ' The Library Explorer node path, the playlist manager url and the header
                    ' override text are all read verbatim from the group.
                    tab.LibraryExplorerSelectedNodePath = appSettings.GetString("NavigatorInitialTabs.NavigationLocation.ExplorerSelectedNode", keyGroup)
                    ' The GetString result is always wrapped in a new Url. Save turns it back into
                    ' a string with CStr.
                    tab.PlaylistManagerDefaultUrl = New Url(appSettings.GetString("NavigatorInitialTabs.NavigationLocation.PmUrl", keyGroup))
                    tab.TabHeaderOverrideText = appSettings.GetString("NavigatorInitialTabs.NavigationLocation.TextOverride", keyGroup)
                    ' Read as an integer. Non-zero means pinned, and Save writes Pin only in that
                    ' case.
                    tab.TabPin = appSettings.GetInteger("NavigatorInitialTabs.NavigationLocation.Pin", keyGroup)
                    ' A pinned tab with no Lock key is treated as partly locked. Save writes Lock
                    ' whenever a tab is pinned, so the key is present from the next save on.
                    If tab.TabPin <> 0 AndAlso Not appSettings.ValueExists("NavigatorInitialTabs.NavigationLocation.Lock", keyGroup) Then 'Compatibility with pre-beta
                        tab.TabLock = TabLockState.PartialLock
                    Else
                        ' A true Locked flag takes precedence over the numeric Lock value.
                        If appSettings.GetBoolean("NavigatorInitialTabs.NavigationLocation.Locked", keyGroup) Then
                            tab.TabLock = TabLockState.PartialLock
                        Else
                            ' The numeric Lock value converts implicitly to TabLockState.
                            tab.TabLock = appSettings.GetInteger("NavigatorInitialTabs.NavigationLocation.Lock", keyGroup)
                        End If
                    End If

                    ' Maps a stored panel state. The strings "1", "2" and "3" give HideAutoOpen,
                    ' Hide and UserConfigurable, and anything else gives Show. The string "true"
                    ' is an older boolean form. For a panelSide equal to the zero value of Side it
                    ' follows noAutoOpenLeft; for Side.Right it follows noAutoOpenRight; for any
                    ' other side it means Hide. Save must keep writing these states in a form that
                    ' reads back as "1", "2" or "3".
                    Dim getPanelDisplayStateFunction As GetPanelDisplayStateDelegate =
                        Function(group As List(Of XmlField), key As String, panelSide As Side) As PanelDisplayState
                            ' The lambda reads the raw string for key within group. The Case
                            ' values are compared as exact strings.
                            Select Case appSettings.GetString(key, group)
                                Case "1"
                                    Return PanelDisplayState.HideAutoOpen
                                Case "2"
                                    Return PanelDisplayState.Hide
                                Case "3"
                                    Return PanelDisplayState.UserConfigurable
                                Case "true"
                                    If panelSide = Nothing Then
                                        Return If(noAutoOpenLeft, PanelDisplayState.Hide, PanelDisplayState.HideAutoOpen)
                                    ElseIf panelSide = Side.Right Then
                                        Return If(noAutoOpenRight, PanelDisplayState.Hide, PanelDisplayState.HideAutoOpen)
                                    Else
                                        Return PanelDisplayState.Hide
                                    End If
                                Case Else
                                    Return PanelDisplayState.Show
                            End Select
                        End Function
                    ' On first run every tab starts with the left panel hidden and set to
                    ' auto-open, and any stored left panel state is ignored.
                    If UserConfiguration.IsFirstInitialisation Then
                        tab.PanelsDisplayState(Side.Left) = PanelDisplayState.HideAutoOpen
                        tab.PanelsDefaultToAutoOpen(Side.Left) = True
                    Else
                        ' The left panel key is HideLeftPanel. The decoded state then sets both
                        ' the display state and the auto-open flag for Side.Left.
                        Dim displayState As PanelDisplayState = getPanelDisplayStateFunction(keyGroup, "NavigatorInitialTabs.NavigationLocation.HideLeftPanel", Side.Left)
                        ' UserConfigurable is only a storage marker. It loads as Show with
                        ' auto-open enabled, which is the pair Save writes back as
                        ' UserConfigurable. Any other state turns auto-open on only when it is
                        ' HideAutoOpen.
                        If displayState = PanelDisplayState.UserConfigurable Then
                            displayState = PanelDisplayState.Show
                            tab.PanelsDefaultToAutoOpen(Side.Left) = True
                        Else
                            tab.PanelsDefaultToAutoOpen(Side.Left) = displayState = PanelDisplayState.HideAutoOpen
                        End If
                        tab.PanelsDisplayState(Side.Left) = displayState
                    End If
                    ' Passing Side.All means a stored "true" is read as Hide for both main panels.
                    tab.PanelsDisplayState(Side.LeftMain) = getPanelDisplayStateFunction(keyGroup, "NavigatorInitialTabs.NavigationLocation.HideLeftMain", Side.All)
                    tab.PanelsDisplayState(Side.RightMain) = getPanelDisplayStateFunction(keyGroup, "NavigatorInitialTabs.NavigationLocation.HideRightMain", Side.All)
                    ' The right panel key is HideDefaultRightPanel, read from the same group as
                    ' the other per-tab keys.
                    Dim rightState As PanelDisplayState = getPanelDisplayStateFunction(keyGroup, "NavigatorInitialTabs.NavigationLocation.HideDefaultRightPanel", Side.Right)
                    ' Same decoding as the left panel: UserConfigurable loads as Show with
                    ' auto-open on.
                    If rightState = PanelDisplayState.UserConfigurable Then
                        rightState = PanelDisplayState.Show
                        tab.PanelsDefaultToAutoOpen(Side.Right) = True
                    Else
                        tab.PanelsDefaultToAutoOpen(Side.Right) = rightState = PanelDisplayState.HideAutoOpen
                    End If
                    ' Assigned last, after the UserConfigurable marker has been turned into Show.
                    tab.PanelsDisplayState(Side.Right) = rightState

                    ' On an upgrade, auto-open is switched on for each side unless the matching
                    ' older global no-auto-open flag was set. The browser visibility keys are
                    ' inverted from their older Show form.
                    If UserConfiguration.IsV25Upgrade Then
                        ' These lines run after the decoding above. On an upgrade they can turn
                        ' auto-open on even where the stored state gave Show or Hide, but they
                        ' never turn it off.
                        If Not noAutoOpenLeft Then tab.PanelsDefaultToAutoOpen(Side.Left) = True
                        If Not noAutoOpenRight Then tab.PanelsDefaultToAutoOpen(Side.Right) = True

                        tab.LibraryExplorerHidden = Not appSettings.GetBoolean("NavigatorInitialTabs.NavigationLocation.ShowExplorer", keyGroup)
                        tab.ColumnBrowserHidden = Not appSettings.GetBoolean("NavigatorInitialTabs.NavigationLocation.ShowTrackBrowser", keyGroup)
                        ' The stored value is cast to ThumbType so its flag groups can be masked
                        ' with And below.
                        Dim thumbBrowserValue As ThumbType = CType(appSettings.GetInteger("NavigatorInitialTabs.NavigationLocation.ThumbBrowser", keyGroup), ThumbType)
                        ' The older ThumbType value packs a base kind and a sub-kind into flag
                        ' groups. An album base gives Album. A genre base gives Genre Category,
                        ' Grouping or Genre, according to its grouping flags. Any other base is
                        ' read as an artist kind and gives Album Artist, Composer or Artist.
                        Select Case thumbBrowserValue And ThumbType.BaseTypeFlags
                            Case ThumbType.Album : tab.ThumbBrowserDisplayField = TagCode.Album
                            Case ThumbType.Genre
                                Select Case thumbBrowserValue And ThumbType.GroupingTypeFlags
                                    Case ThumbType.GenreCategory : tab.ThumbBrowserDisplayField = TagCode.GenreCategory
                                    Case ThumbType.Grouping : tab.ThumbBrowserDisplayField = TagCode.Grouping
                                    Case Else : tab.ThumbBrowserDisplayField = TagCode.Genre
                                End Select
                            Case Else
                                Select Case thumbBrowserValue And ThumbType.ArtistTypeFlags
                                    Case ThumbType.AlbumArtist : tab.ThumbBrowserDisplayField = TagCode.AlbumArtist
                                    Case ThumbType.Composer : tab.ThumbBrowserDisplayField = TagCode.Composer
                                    Case Else : tab.ThumbBrowserDisplayField = TagCode.Artist
                                End Select
                        End Select
                    Else
                        ' The non-upgrade path reads the Hide keys directly. ThumbBrowserHidden
                        ' has no older key and is read only here.
                        tab.LibraryExplorerHidden = appSettings.GetBoolean("NavigatorInitialTabs.NavigationLocation.HideLibExplorer", keyGroup)
                        tab.ThumbBrowserHidden = appSettings.GetBoolean("NavigatorInitialTabs.NavigationLocation.HideThumbBrowser", keyGroup)
                        tab.ColumnBrowserHidden = appSettings.GetBoolean("NavigatorInitialTabs.NavigationLocation.HideColumnBrowser", keyGroup)

                        ' Display field and filter value are read only outside an upgrade. On an
                        ' upgrade the display field comes from the ThumbType mapping above.
                        tab.ThumbBrowserDisplayField = appSettings.GetTagCode("NavigatorInitialTabs.NavigationLocation.ThumbBrowserField", keyGroup)
                        tab.ThumbBrowserFilterValue = appSettings.GetString("NavigatorInitialTabs.NavigationLocation.ThumbBrowserValue", keyGroup)
                    End If
                    ' Read on both paths, after the display field has been set, which the fallback
                    ' below needs.
                    tab.ThumbBrowserFilterField = appSettings.GetTagCode("NavigatorInitialTabs.NavigationLocation.ThumbBrowserFilter", keyGroup)
                    ' A missing filter field means the filter uses the display field. Save writes
                    ' the filter key only when the two differ, so this default restores the saved
                    ' state.
                    If tab.ThumbBrowserFilterField = Nothing Then tab.ThumbBrowserFilterField = tab.ThumbBrowserDisplayField
                    ' Save writes these three only when they are true or not TagCode.None.
                    tab.ThumbBrowserSortByCount = appSettings.GetBoolean("NavigatorInitialTabs.NavigationLocation.ThumbBrowserSortByCount", keyGroup)
                    tab.ThumbBrowserGroupByFirstLetter = appSettings.GetBoolean("NavigatorInitialTabs.NavigationLocation.ThumbBrowserGroupByLetter", keyGroup)
                    tab.ThumbBrowserGroupByField = appSettings.GetTagCode("NavigatorInitialTabs.NavigationLocation.ThumbBrowserGroupByField", keyGroup)

                    ' The artwork grouping is cast with CType from its stored integer.
                    tab.ArtworkPanelGroupBy = CType(appSettings.GetInteger("NavigatorInitialTabs.NavigationLocation.GroupBy", keyGroup), PictureFileGrouping)
                    ' TopIndex and SelectedIndex are restored as stored, with no check against the
                    ' size of the list they refer to.
                    tab.TopIndex = appSettings.GetInteger("NavigatorInitialTabs.NavigationLocation.TopIndex", keyGroup)
                    tab.SelectedIndex = appSettings.GetInteger("NavigatorInitialTabs.NavigationLocation.SelectedIndex", keyGroup)

                    ' Search scope, text and query are restored per tab. Save writes SearchGlobal
                    ' only when it is true.
                    tab.SearchEntireLibrary = appSettings.GetBoolean("NavigatorInitialTabs.NavigationLocation.SearchGlobal", keyGroup)
                    tab.SearchTextFilterValue = appSettings.GetString("NavigatorInitialTabs.NavigationLocation.SearchText", keyGroup)
                    tab.SearchQueryFilter = appSettings.GetQuery("NavigatorInitialTabs.NavigationLocation.SearchQuery.Query", keyGroup, True)

                    ' Only tabs that passed the skips above reach the list, in stored order.
                    InitialTabs.Add(tab)
                Next

                ' The defaults apply whenever no group produced a tab. That includes the case
                ' where every stored tab mapped to Unknown or was dropped on upgrade.
                If InitialTabs.Count = 0 Then 'No tabs defined
                    ' Assigned before each call; see the comment on the lambda.
                    Dim location As ContentLocation
                    ' The lambda reads the captured location variable when it is called, not when
                    ' it is declared, so location must be assigned before every call. The five
                    ' calls below add Music, Now Playing, Playlist Directory, Music Explorer and
                    ' Podcast tabs in that order. Each starts as a thumb list with every panel
                    ' shown.
                    Dim addInitialTab As System.Windows.Forms.MethodInvoker =
                        Sub()
                            ' A new configuration is made on each call, so the five default tabs
                            ' are separate objects. Only ContentLocation and View are set on each.
                            Dim tab As New InitialTabConfiguration
                            tab.ContentLocation = location
                            tab.View = New ContentView(ContentLayout.ThumbList)
                            InitialTabs.Add(tab)
                        End Sub
                    location = New ContentLocation(ContentType.Music)
                    addInitialTab()
                    location = New ContentLocation(ContentType.NowPlaying)
                    addInitialTab()
                    location = New ContentLocation(ContentType.PlaylistDirectory)
                    addInitialTab()
                    location = New ContentLocation(ContentType.MusicExplorer)
                    addInitialTab()
                    location = New ContentLocation(ContentType.Podcast)
                    addInitialTab()

                ElseIf InitialTabIndex < InitialTabs.Count Then
                    ' Six column browser slots, 0 to 5, restored only into the initial tab. Other
                    ' tabs get no stored selections.
                    For i As Integer = 0 To 5
                        Dim browserValues As List(Of String) = appSettings.GetStringList("InitialColumnBrowser" & i & ".string")
                        ' An empty stored list becomes Nothing for that column, which matches
                        ' Save: a Nothing entry is not written. For example,
                        ' InitialColumnBrowser2.string with no values leaves column 2 as Nothing.
                        InitialTabs(InitialTabIndex).ColumnBrowserValues(i) = If(browserValues.Count = 0, Nothing, browserValues.ToArray)
                    Next
                End If

            End Sub

            ''' <summary>
            ''' Writes the window keys, then one NavigationLocation element per kept tab inside
            ''' NavigatorInitialTabs, then the adjusted initial index, then the initial tab's column
            ''' browser selections. Several per-tab keys are written only when they differ from a
            ''' default, and Load's fallbacks rebuild those defaults.
            ''' </summary>
            Public Shared Sub Save(ByVal writer As XmlStreamWriter)

                ' Saved by name, which is the form GetEnum reads back on load.
                writer.WriteValue("FormWindowState", WindowState.ToString())
                ' Point and Size are written whole. Load reads them back through the X, Y, Width
                ' and Height subkeys.
                writer.WriteValue("FormLocation", NormalStateBounds.Location)
                writer.WriteValue("FormSize", NormalStateBounds.Size)
                ' MenuBarDock is saved as it stands after Load. An Inline dock that Load changed
                ' to Button for caption-bar tabs is therefore saved as Button.
                writer.WriteValue("LayoutMenuDock", MenuBarDock)
                ' Load never leaves Orientation at Vertical. TabsVertical is therefore written
                ' False unless other code sets Vertical after Load.
                writer.WriteValue("TabsVertical", Tabs.Orientation = TabOrientation.Vertical)
                writer.WriteValue("TabsInCaption", Tabs.Orientation = TabOrientation.HorizontalCaptionBar)
                ' Only the centred flag is stored. The three tab fields it controls are rebuilt
                ' from it on load.
                writer.WriteValue("MF_TabsCentred", Tabs.TabStyleCentered)
                writer.WriteValue("MF_TabFontDefault", Tabs.TextFontDefault)
                writer.WriteValue("MF_TabFontHighlight", Tabs.TextFontHighlight)
                ' After an upgrade load this writes the derived dock. Later loads then read
                ' MF_ButtonsDock instead of the older boolean keys.
                writer.WriteValue("MF_ButtonsDock", CommandButtonsDock)
                writer.WriteValue("HotkeyColourIcons", RecolorButtonIcons)
                writer.WriteValue("MF_CaptionSearchTextWidth", CaptionBarSearchTextWidth)
                writer.WriteValue("NavigatorSearchTextWidth", HeaderBarSearchTextWidth)
                ' The four persisted PanelWidth slots, each under its own key. The other slots are
                ' not saved.
                writer.WriteValue("NavigatorWidth", PanelWidth(Side.Left))
                writer.WriteValue("NavigatorThumbBrowserWidth", PanelWidth(Side.LeftMain))
                writer.WriteValue("NavigatorRightPanel", PanelWidth(Side.RightMain))
                writer.WriteValue("FormNowPlayingSidebarWidth", PanelWidth(Side.Right))
                writer.WriteValue("MF_HideHeaderBar", HideHeaderBar)
                writer.WriteValue("NavigatorQuickBrowseVisible", ShowColumnBrowser)
                writer.WriteValue("NavigatorShowJumpList", If(ShowAzBar, 2, 0))
                writer.WriteValue("FormTagEditorDock", TagEditorDock)

                ' Opened here and closed after the loop. Each kept tab goes into a
                ' NavigationLocation child element, which Load reads back as one keyGroup.
                writer.WriteStartElement("NavigatorInitialTabs")
                ' Hidden tabs that are not pinned are not written, so the saved initial index is
                ' moved down for such a tab that comes before it. Example: with five tabs, initial
                ' index 3, and tab 1 hidden and unpinned, four tabs are written and the saved
                ' index is 2.
                Dim newInitialTabIndex As Integer = InitialTabIndex
                ' i is the tab's index in InitialTabs, not its position in the output. The two
                ' differ once a tab has been skipped.
                For i As Integer = 0 To InitialTabs.Count - 1
                    Dim tab As InitialTabConfiguration = InitialTabs(i)
                    ' A pinned tab is written even when hidden.
                    If tab.TabHidden AndAlso tab.TabPin = Nothing Then
                        ' Only skipped tabs before the initial one shift the index. A skipped tab
                        ' after it leaves the index unchanged.
                        If i < InitialTabIndex Then newInitialTabIndex -= 1
                        Continue For
                    End If
                    ' Every WriteValue until the matching WriteEndElement lands inside this tab's
                    ' element.
                    writer.WriteStartElement("NavigationLocation")
                    ' Written as the ContentType value, the form that a non-upgrade Load reads.
                    writer.WriteValue("FolderCategory", tab.ContentLocation.Type)
                    ' Device tabs are written as "deviceId|url", the form Load splits at the first
                    ' pipe.
                    writer.WriteValue("Url", If(tab.ContentLocation.DeviceId Is Nothing, tab.ContentLocation.Url.ToString, tab.ContentLocation.DeviceId + "|" + tab.ContentLocation.Url.ToString))
                    ' Written even when Load filled it from the global NavigatorLibraryFilterName.
                    ' From then on the tab carries its own copy.
                    writer.WriteValue("LibraryFilter", tab.LibraryFilterName)
                    ' The display field is always written. Whether the filter field is written
                    ' depends on it.
                    writer.WriteValue("ThumbBrowserField", tab.ThumbBrowserDisplayField)
                    If tab.ThumbBrowserFilterField <> tab.ThumbBrowserDisplayField Then writer.WriteValue("ThumbBrowserFilter", tab.ThumbBrowserFilterField)
                    writer.WriteValue("ThumbBrowserValue", tab.ThumbBrowserFilterValue)
                    ' These three keys are written only when set to something other than false or
                    ' TagCode.None.
                    If tab.ThumbBrowserSortByCount Then writer.WriteValue("ThumbBrowserSortByCount", tab.ThumbBrowserSortByCount)
                    If tab.ThumbBrowserGroupByFirstLetter Then writer.WriteValue("ThumbBrowserGroupByLetter", tab.ThumbBrowserGroupByFirstLetter)
                    If tab.ThumbBrowserGroupByField <> TagCode.None Then writer.WriteValue("ThumbBrowserGroupByField", tab.ThumbBrowserGroupByField)
                    writer.WriteValue("ExplorerSelectedNode", tab.LibraryExplorerSelectedNodePath)
                    ' CStr gives the Url's string form, which Load wraps in a new Url.
                    writer.WriteValue("PmUrl", CStr(tab.PlaylistManagerDefaultUrl))
                    writer.WriteValue("TextOverride", tab.TabHeaderOverrideText)
                    ' Pin is written only for a pinned tab.
                    If tab.TabPin <> Nothing Then writer.WriteValue("Pin", tab.TabPin)
                    If tab.TabLock <> Nothing OrElse tab.TabPin <> Nothing Then writer.WriteValue("Lock", tab.TabLock) 'Writing both Pin and Lock for compatibility with pre-Beta
                    ' Copied to a local so that the UserConfigurable substitution does not change
                    ' the tab's own state.
                    Dim leftPanel As PanelDisplayState = tab.PanelsDisplayState(Side.Left)
                    ' Show with auto-open is written as UserConfigurable. Plain Show is not
                    ' written at all, and Load reads a missing value back as Show.
                    If leftPanel = PanelDisplayState.Show AndAlso tab.PanelsDefaultToAutoOpen(Side.Left) Then
                        leftPanel = PanelDisplayState.UserConfigurable
                    End If
                    If leftPanel <> PanelDisplayState.Show Then writer.WriteValue("HideLeftPanel", leftPanel)
                    ' The right side panel uses the same encoding as the left: Show with auto-open
                    ' becomes UserConfigurable, and plain Show is omitted.
                    Dim rightPanel As PanelDisplayState = tab.PanelsDisplayState(Side.Right)
                    If rightPanel = PanelDisplayState.Show AndAlso tab.PanelsDefaultToAutoOpen(Side.Right) Then
                        rightPanel = PanelDisplayState.UserConfigurable
                    End If
                    If rightPanel <> PanelDisplayState.Show Then writer.WriteValue("HideDefaultRightPanel", rightPanel)
                    ' Any non-Show state of the main panels, HideAutoOpen included, is written as
                    ' plain Hide.
                    If tab.PanelsDisplayState(Side.LeftMain) <> PanelDisplayState.Show Then writer.WriteValue("HideLeftMain", PanelDisplayState.Hide)
                    If tab.PanelsDisplayState(Side.RightMain) <> PanelDisplayState.Show Then writer.WriteValue("HideRightMain", PanelDisplayState.Hide)
                    ' The three browser flags are written only when hidden, under the non-upgrade
                    ' Hide keys that Load reads.
                    If tab.ColumnBrowserHidden Then writer.WriteValue("HideColumnBrowser", True)
                    If tab.LibraryExplorerHidden Then writer.WriteValue("HideLibExplorer", True)
                    If tab.ThumbBrowserHidden Then writer.WriteValue("HideThumbBrowser", True)
                    ' Layout and custom view name are written as two keys, which Load combines
                    ' into one ContentView.
                    writer.WriteValue("Layout", tab.View.Layout)
                    writer.WriteValue("CustView", tab.IsCustomView)
                    writer.WriteValue("CustomSettingsName", tab.View.CustomViewName)
                    ' Grouping, top index and selected index are always written.
                    writer.WriteValue("GroupBy", tab.ArtworkPanelGroupBy)
                    writer.WriteValue("TopIndex", tab.TopIndex)
                    writer.WriteValue("SelectedIndex", tab.SelectedIndex)
                    If tab.SearchEntireLibrary Then writer.WriteValue("SearchGlobal", tab.SearchEntireLibrary)
                    writer.WriteValue("SearchText", tab.SearchTextFilterValue)
                    ' Written under SearchQuery. Load reads it from SearchQuery.Query.
                    writer.WriteValue("SearchQuery", tab.SearchQueryFilter)
                    ' Closes this tab's NavigationLocation element. Every pass through the loop
                    ' that opens one reaches this line.
                    writer.WriteEndElement()
                Next
                ' Closes NavigatorInitialTabs. The keys below are written outside it.
                writer.WriteEndElement()
                ' Written after the loop, because the skips above may have lowered it.
                writer.WriteValue("NavigatorInitialTabIndex", newInitialTabIndex)

                ' Uses the unadjusted InitialTabIndex, because the in-memory list still holds
                ' every tab, hidden ones included.
                If InitialTabIndex < InitialTabs.Count Then
                    For i As Integer = 0 To 5
                        ' Column browser selections are written only for columns holding fewer
                        ' than 16 values.
                        If InitialTabs(InitialTabIndex).ColumnBrowserValues(i) IsNot Nothing AndAlso InitialTabs(InitialTabIndex).ColumnBrowserValues(i).Length < 16 Then
                            ' Each column's values are written as one list under
                            ' InitialColumnBrowser plus the column number. Load reads the same
                            ' name with a .string suffix.
                            writer.WriteValue("InitialColumnBrowser" & i, InitialTabs(InitialTabIndex).ColumnBrowserValues(i))
                        End If
                    Next
                End If

            End Sub

            ''' <summary>
            ''' With native window borders and no DWM composition, the menu always sits below,
            ''' whatever dock is stored.
            ''' </summary>
            Public Shared ReadOnly Property EffectiveMenuBarDock As MenuDock
                Get
                    ' With native borders off, or with DWM enabled, the stored dock is returned
                    ' unchanged.
                    If Not GuiSettings.EffectiveUseNativeWindowBorders OrElse EnvironmentSettings.IsDwmEnabled Then
                        Return MenuBarDock
                    Else
                        Return MenuDock.Below
                    End If
                End Get
            End Property

            ''' <summary>
            ''' With native borders and no DWM, EffectiveMenuBarDock is Below, so this property is
            ''' False. It is True only with native borders, a positive OsVersion and an effective
            ''' dock other than Below.
            ''' </summary>
            Public Shared ReadOnly Property MenuInGlassCaptionBar As Boolean
                Get
                    Return GuiSettings.EffectiveUseNativeWindowBorders AndAlso EnvironmentSettings.OsVersion > 0 AndAlso EffectiveMenuBarDock <> MenuDock.Below
                End Get
            End Property

            ''' <summary>
            ''' Caption-bar tabs fall back to horizontal only when native borders are in use without
            ''' DWM composition; any other orientation is returned unchanged.
            ''' </summary>
            Public Shared ReadOnly Property EffectiveTabsOrientation As TabOrientation
                Get
                    ' Example: HorizontalCaptionBar with native borders and DWM enabled stays
                    ' HorizontalCaptionBar. With native borders and DWM off it becomes Horizontal.
                    ' Horizontal and Vertical are always returned unchanged.
                    Return If(Tabs.Orientation <> TabOrientation.HorizontalCaptionBar OrElse Not GuiSettings.EffectiveUseNativeWindowBorders OrElse EnvironmentSettings.IsDwmEnabled, Tabs.Orientation, TabOrientation.Horizontal)
                End Get
            End Property

            ''' <summary>
            ''' True only when native window borders are off and the tabs are set to the caption
            ''' bar.
            ''' </summary>
            Public Shared ReadOnly Property EffectiveTabsInCaptionBar As Boolean
                Get
                    Return If(GuiSettings.EffectiveUseNativeWindowBorders, False, Tabs.Orientation = TabOrientation.HorizontalCaptionBar AndAlso (Not GuiSettings.EffectiveUseNativeWindowBorders OrElse EnvironmentSettings.IsDwmEnabled))
                End Get
            End Property

        End Class

        ''' <summary>
        ''' Navigator settings: its panel height, which tree nodes are expanded or shown, the
        ''' filtered folders and the folders expanded at start-up.
        ''' </summary>
        Public Class Navigator

            ''' <summary>
            ''' Never negative after Load. On an upgrade it comes from an older key; see Load.
            ''' </summary>
            Public Shared PanelHeight As Integer
            Public Shared TreeExpanded(5) As Boolean
            Public Shared ShowLibraryFilters As Boolean
            Public Shared ShowBookmarks As Boolean
            Public Shared ShowPodcasts As Boolean
            Public Shared ShowAudioBooks As Boolean
            Public Shared ShowRadio As Boolean
            Public Shared ShowVideo As Boolean
            Public Shared ShowInbox As Boolean
            Public Shared ShowHistory As Boolean
            Public Shared ShowNowPlaying As Boolean
            Public Shared ShowMusicExplorer As Boolean
            Public Shared ShowPlaylistsTab As Boolean
            Public Shared ShowAutoDj As Boolean
            Public Shared ShowPlaylistManager As Boolean
            Public Shared ShowServicesTab As Boolean
            Public Shared ShowComputerTab As Boolean
            Public Shared ShowSubFolderFiles As Boolean
            Public Shared GroupPlaylistsByName As Boolean
            Public Shared ShowFilteredFolders As Boolean
            ''' <summary>
            ''' Replaced on each load by the list GetFolderLocationList returns.
            ''' </summary>
            Public Shared FilteredFolders As List(Of FolderLocation)
            Public Shared AllowFolderTreeMove As Boolean
            ''' <summary>
            ''' Six slots. Only slots 2 and 4 are persisted, under NavigatorPlaylistFoldersExpanded
            ''' and NavigatorInitialExpandedFolders.
            ''' </summary>
            Public Shared InitialExpandedFolders(5) As List(Of FolderLocation)

            ''' <summary>
            ''' Reads every navigator key. Only the height has an upgrade path; the other values are
            ''' straight reads with no dependency on other panel classes.
            ''' </summary>
            Public Shared Sub Load(ByVal appSettings As ApplicationSettings)

                ' On an upgrade the height comes from the older FormLibraryExplorerOffset key,
                ' with 300 DPI-scaled pixels when that is zero. Save writes only Nav_PanelHeight.
                If UserConfiguration.IsV25Upgrade Then
                    PanelHeight = appSettings.GetInteger("FormLibraryExplorerOffset")
                    If PanelHeight = 0 Then PanelHeight = Display.GetDpiScaledHeight(300)
                Else
                    PanelHeight = appSettings.GetInteger("Nav_PanelHeight")
                End If
                ' A negative stored or upgraded height is clamped to zero; a zero height is kept.
                If PanelHeight < 0 Then PanelHeight = 0
                ' Slot 1 is always expanded and is not saved. Slots 0 and 5 are not read here.
                TreeExpanded(1) = True
                TreeExpanded(2) = appSettings.GetBoolean("NavigatorPlaylistExpanded")
                TreeExpanded(3) = appSettings.GetBoolean("NavigatorWebExpanded")
                TreeExpanded(4) = appSettings.GetBoolean("NavigatorFolderExpanded")
                ShowLibraryFilters = appSettings.GetBoolean("NavigatorShowLibraryFilters")
                ShowBookmarks = appSettings.GetBoolean("NavigatorShowBookmarks")
                ShowPodcasts = appSettings.GetBoolean("NavigatorShowPodcasts")
                ShowAudioBooks = appSettings.GetBoolean("NavigatorShowAudioBooks")
                ShowRadio = appSettings.GetBoolean("NavigatorShowRadioStations")
                ShowVideo = appSettings.GetBoolean("NavigatorShowVideo")
                ShowInbox = appSettings.GetBoolean("NavigatorShowInbox")
                ShowHistory = appSettings.GetBoolean("NavigatorShowHistory")
                ShowNowPlaying = appSettings.GetBoolean("NavigatorShowNowPlaying")
                ShowMusicExplorer = appSettings.GetBoolean("NavigatorShowMusicExplorer")
                ShowPlaylistsTab = appSettings.GetBoolean("NavigatorShowPlaylistsTab")
                ' These two flags use the shorter Nav_ prefix, while the flags around them use
                ' Navigator. Save writes the same names.
                ShowAutoDj = appSettings.GetBoolean("Nav_ShowAutoDj")
                ShowPlaylistManager = appSettings.GetBoolean("Nav_ShowPlaylistManager")
                ShowServicesTab = appSettings.GetBoolean("NavigatorShowWebTab")
                ShowComputerTab = appSettings.GetBoolean("NavigatorShowComputerTab")
                ShowSubFolderFiles = appSettings.GetBoolean("NavigatorShowSubFolderFiles")
                ShowFilteredFolders = appSettings.GetBoolean("NavigatorShowFilteredFolders")
                GroupPlaylistsByName = appSettings.GetBoolean("NavigatorGroupPlaylistsByName")
                ' Read with GetFolderLocationList. Save writes it with WriteFolderLocationList,
                ' unlike the expanded folders below.
                FilteredFolders = appSettings.GetFolderLocationList("NavigatorFilteredFolders.string", Nothing)
                AllowFolderTreeMove = appSettings.GetBoolean("NavigatorAllowFolderTreeMove")

                ' Every slot gets a list, so slots 0, 1, 3 and 5 hold empty lists. Only slots 2
                ' and 4 are filled from the store.
                For i As Integer = 0 To 5
                    ' Each slot is replaced with a new list on every load, so no list from an
                    ' earlier load survives.
                    InitialExpandedFolders(i) = New List(Of FolderLocation)
                Next
                Dim playlistLocations As New List(Of FolderLocation)
                ' Stored playlist folder paths are strings and are wrapped as FolderLocation
                ' values.
                For Each folderPath As String In appSettings.GetStringList("NavigatorPlaylistFoldersExpanded.string")
                    ' Each stored string path becomes a FolderLocation through its String
                    ' constructor.
                    playlistLocations.Add(New FolderLocation(folderPath))
                Next
                ' Slot 2 receives the wrapped playlist paths, replacing the empty list set above.
                InitialExpandedFolders(2) = playlistLocations
                ' Slot 4 is replaced outright by the list GetFolderLocationList returns.
                InitialExpandedFolders(4) = appSettings.GetFolderLocationList("NavigatorInitialExpandedFolders.string", Nothing)

            End Sub

            ''' <summary>
            ''' The height always goes to Nav_PanelHeight, so a height taken from
            ''' FormLibraryExplorerOffset on an upgrade load is carried forward under the newer key.
            ''' </summary>
            Public Shared Sub Save(ByVal writer As XmlStreamWriter)

                writer.WriteValue("Nav_PanelHeight", PanelHeight)
                ' Only slots 2 to 4 of TreeExpanded are written.
                writer.WriteValue("NavigatorPlaylistExpanded", TreeExpanded(2))
                writer.WriteValue("NavigatorWebExpanded", TreeExpanded(3))
                writer.WriteValue("NavigatorFolderExpanded", TreeExpanded(4))
                writer.WriteValue("NavigatorShowLibraryFilters", ShowLibraryFilters)
                writer.WriteValue("NavigatorShowBookmarks", ShowBookmarks)
                writer.WriteValue("NavigatorShowPodcasts", ShowPodcasts)
                writer.WriteValue("NavigatorShowAudioBooks", ShowAudioBooks)
                writer.WriteValue("NavigatorShowRadioStations", ShowRadio)
                writer.WriteValue("NavigatorShowVideo", ShowVideo)
                writer.WriteValue("NavigatorShowInbox", ShowInbox)
                writer.WriteValue("NavigatorShowHistory", ShowHistory)
                writer.WriteValue("NavigatorShowNowPlaying", ShowNowPlaying)
                writer.WriteValue("NavigatorShowMusicExplorer", ShowMusicExplorer)
                writer.WriteValue("NavigatorShowPlaylistsTab", ShowPlaylistsTab)
                writer.WriteValue("Nav_ShowAutoDj", ShowAutoDj)
                writer.WriteValue("Nav_ShowPlaylistManager", ShowPlaylistManager)
                writer.WriteValue("NavigatorShowWebTab", ShowServicesTab)
                writer.WriteValue("NavigatorShowComputerTab", ShowComputerTab)
                writer.WriteValue("NavigatorShowSubFolderFiles", ShowSubFolderFiles)
                writer.WriteValue("NavigatorShowFilteredFolders", ShowFilteredFolders)
                writer.WriteValue("NavigatorGroupPlaylistsByName", GroupPlaylistsByName)
                ' Written with WriteFolderLocationList, the counterpart of GetFolderLocationList
                ' in Load.
                writer.WriteFolderLocationList("NavigatorFilteredFolders", FilteredFolders)
                writer.WriteValue("NavigatorAllowFolderTreeMove", AllowFolderTreeMove)

                ' Slot 2 is written with WriteValue and read back as a string list, each string
                ' wrapped as a FolderLocation. Slot 4 is read back with GetFolderLocationList.
                writer.WriteValue("NavigatorPlaylistFoldersExpanded", InitialExpandedFolders(2))
                writer.WriteValue("NavigatorInitialExpandedFolders", InitialExpandedFolders(4))

            End Sub

        End Class

        ''' <summary>
        ''' Podcast view settings: the subscriptions filter and panel width, hiding artwork, the
        ''' info panel height and the listened-last sort.
        ''' </summary>
        Public Class PodcastsPanel

            Public Shared HideArtwork As Boolean
            Public Shared SubscriptionsFilter As String
            Public Shared SubscriptionsPanelWidth As Integer
            Public Shared SortListenedLast As Boolean
            Public Shared PodcastInfoHeight As Integer

            Public Shared Sub Load(ByVal appSettings As ApplicationSettings)

                SubscriptionsFilter = appSettings.GetString("SubscriptionsFilter")
                HideArtwork = appSettings.GetBoolean("SubscriptionsHideArtwork")
                SubscriptionsPanelWidth = appSettings.GetInteger("SubscriptionsBrowserWidth")
                ' The subscriptions width is at least 150 DPI-scaled pixels; smaller values, zero
                ' included, are raised to it.
                If SubscriptionsPanelWidth < Display.GetDpiScaledWidth(150) Then SubscriptionsPanelWidth = Display.GetDpiScaledWidth(150)
                ' The info panel height is only clamped at zero; it has no default.
                PodcastInfoHeight = appSettings.GetInteger("PodcastInfoHeight")
                If PodcastInfoHeight < 0 Then PodcastInfoHeight = 0
                SortListenedLast = appSettings.GetBoolean("PodcastSortListenedLast")

            End Sub

            ''' <summary>
            ''' The width is written as held, so a width raised to the 150-pixel minimum on load is
            ''' saved at that minimum.
            ''' </summary>
            Public Shared Sub Save(ByVal writer As XmlStreamWriter)

                writer.WriteValue("SubscriptionsFilter", SubscriptionsFilter)
                writer.WriteValue("SubscriptionsHideArtwork", HideArtwork)
                writer.WriteValue("SubscriptionsBrowserWidth", SubscriptionsPanelWidth)
                writer.WriteValue("PodcastInfoHeight", PodcastInfoHeight)
                writer.WriteValue("PodcastSortListenedLast", SortListenedLast)

            End Sub

        End Class

        ''' <summary>
        ''' Radio view settings. ShowRadioDirectory starts True, but Load always overwrites it from
        ''' the inverted key.
        ''' </summary>
        Public Class RadioPanel

            Public Shared ShowRadioDirectory As Boolean = True
            Public Shared StationDirectoryHeight As Integer
            Public Shared PresetsDefaultCountry As String
            Public Shared PresetsFilePath As Url

            Public Shared Sub Load(ByVal appSettings As ApplicationSettings)

                ' Stored inverted: the key records hiding the directory.
                ShowRadioDirectory = Not appSettings.GetBoolean("HideRadioDirectory")
                StationDirectoryHeight = appSettings.GetInteger("StationDirectoryHeight")
                ' A negative directory height becomes zero; zero is kept.
                If StationDirectoryHeight < 0 Then StationDirectoryHeight = 0
                ' Read as a Url and written back through CStr.
                PresetsFilePath = appSettings.GetUrl("PresetsFilePath")
                PresetsDefaultCountry = appSettings.GetString("PresetsDefaultCountry")

            End Sub

            Public Shared Sub Save(ByVal writer As XmlStreamWriter)

                writer.WriteValue("HideRadioDirectory", Not ShowRadioDirectory)
                writer.WriteValue("StationDirectoryHeight", StationDirectoryHeight)
                writer.WriteValue("PresetsFilePath", CStr(PresetsFilePath))
                writer.WriteValue("PresetsDefaultCountry", PresetsDefaultCountry)

            End Sub

        End Class

        ''' <summary>
        ''' Jump bar orientation and the multi-letter option. Orientation starts Horizontal, but
        ''' Load overwrites it.
        ''' </summary>
        Public Class AzJumpBar

            Public Shared Orientation As Orientation = System.Windows.Forms.Orientation.Horizontal
            Public Shared MultiLetter As Boolean

            Public Shared Sub Load(ByVal appSettings As ApplicationSettings)

                ' The stored integer converts implicitly to System.Windows.Forms.Orientation,
                ' where 0 is Horizontal and 1 is Vertical.
                Orientation = appSettings.GetInteger("NavigatorAzOrientation")
                MultiLetter = appSettings.GetBoolean("NavigatorAzMultiLetter")

            End Sub

            Public Shared Sub Save(ByVal writer As XmlStreamWriter)

                writer.WriteValue("NavigatorAzOrientation", Orientation)
                writer.WriteValue("NavigatorAzMultiLetter", MultiLetter)

            End Sub

        End Class

        ''' <summary>
        ''' Up to six browser columns. Fields, SizeAdjustment, SortOrder and SortByCount are
        ''' parallel arrays indexed by column, 0 to 5.
        ''' </summary>
        Public Class ColumnBrowser

            Public Shared PanelHeight As Integer
            Public Shared PanelWidthVerticalStack As Integer
            Public Shared PanelWidthSideBySide As Integer
            Public Shared Orientation As ColumnBrowserOrientation
            Public Shared HideInPlaylists As Boolean
            Public Shared ShowCount As Boolean
            ''' <summary>
            ''' TagCode.None marks an unused column. The upgrade step in Load moves the used columns
            ''' to the front.
            ''' </summary>
            Public Shared Fields(5) As TagCode
            ''' <summary>
            ''' Stored as a whole percentage and held as a fraction. Values below 0.001 in magnitude
            ''' are not written.
            ''' </summary>
            Public Shared SizeAdjustment(5) As Single
            Public Shared SortOrder(5) As SortOrder
            Public Shared SortByCount(5) As Boolean

            Public Shared Sub Load(ByVal appSettings As ApplicationSettings)

                ' Height and both widths are read without clamps or defaults.
                PanelHeight = appSettings.GetInteger("NavigatorQuickBrowseHeight")
                PanelWidthVerticalStack = appSettings.GetInteger("NavigatorQuickBrowseWidth")
                PanelWidthSideBySide = appSettings.GetInteger("CB_PanelWidthSbS")
                ' Converts implicitly from the stored integer.
                Orientation = appSettings.GetInteger("NavigatorQuickBrowseOrientation")
                HideInPlaylists = appSettings.GetBoolean("NavigatorQuickBrowseVisibleNotPlaylists")
                ShowCount = appSettings.GetBoolean("NavigatorQuickBrowseShowCount")
                ' Each column has its own named key rather than an indexed one. Save writes the
                ' same six names.
                Fields(0) = appSettings.GetTagCode("NavigatorTrackBrowserPrimaryFilter")
                Fields(1) = appSettings.GetTagCode("NavigatorTrackBrowserPrimary2Filter")
                Fields(2) = appSettings.GetTagCode("NavigatorTrackBrowserSecondaryFilter")
                Fields(3) = appSettings.GetTagCode("NavigatorTrackBrowserTertiaryFilter")
                Fields(4) = appSettings.GetTagCode("NavigatorTrackBrowser4Filter")
                Fields(5) = appSettings.GetTagCode("NavigatorTrackBrowser5Filter")
                For i As Integer = 0 To 5
                    ' Stored as a whole percentage: 25 loads as 0.25 and -10 as -0.1.
                    SizeAdjustment(i) = appSettings.GetInteger("CB_SizeAdj" & i) / 100.0F
                    ' Converts implicitly to System.Windows.Forms.SortOrder. Save leaves out
                    ' SortOrder.None.
                    SortOrder(i) = appSettings.GetInteger("NavigatorTrackBrowserSort" & i)
                    SortByCount(i) = appSettings.GetBoolean("NavigatorTrackBrowserSortByCount" & i)
                Next

                If UserConfiguration.IsV25Upgrade Then 'Squash empty fields together
                    ' Example: [Artist, None, Album, None, None, Genre] becomes [Artist, Album,
                    ' Genre, None, None, None]. The sort order and sort-by-count flag move with
                    ' their field.
                    Dim targetIndex As Integer = 0
                    ' targetIndex counts the non-empty fields seen so far and is the next free
                    ' slot.
                    For sourceIndex As Integer = 0 To 5
                        If Fields(sourceIndex) <> TagCode.None Then
                            ' A field already in its final slot is left in place.
                            If sourceIndex > targetIndex Then
                                Fields(targetIndex) = Fields(sourceIndex)
                                SortByCount(targetIndex) = SortByCount(sourceIndex)
                                SortOrder(targetIndex) = SortOrder(sourceIndex)
                            End If
                            ' Advances for every non-empty field, whether it was copied or not.
                            targetIndex += 1
                        End If
                    Next
                    ' Only Fields is cleared in the tail. SortByCount and SortOrder keep their old
                    ' values there, and SizeAdjustment is not moved at all.
                    For i As Integer = targetIndex To 5
                        Fields(i) = TagCode.None
                    Next
                End If

            End Sub

            ''' <summary>
            ''' The panel sizes, orientation and six fields are always written. Per-column sort and
            ''' size keys are written only when they differ from their defaults.
            ''' </summary>
            Public Shared Sub Save(ByVal writer As XmlStreamWriter)

                writer.WriteValue("NavigatorQuickBrowseHeight", PanelHeight)
                writer.WriteValue("NavigatorQuickBrowseWidth", PanelWidthVerticalStack)
                writer.WriteValue("CB_PanelWidthSbS", PanelWidthSideBySide)
                writer.WriteValue("NavigatorQuickBrowseOrientation", Orientation)
                writer.WriteValue("NavigatorQuickBrowseVisibleNotPlaylists", HideInPlaylists)
                writer.WriteValue("NavigatorQuickBrowseShowCount", ShowCount)

                ' Written under the same six names that Load reads.
                writer.WriteValue("NavigatorTrackBrowserPrimaryFilter", Fields(0))
                writer.WriteValue("NavigatorTrackBrowserPrimary2Filter", Fields(1))
                writer.WriteValue("NavigatorTrackBrowserSecondaryFilter", Fields(2))
                writer.WriteValue("NavigatorTrackBrowserTertiaryFilter", Fields(3))
                writer.WriteValue("NavigatorTrackBrowser4Filter", Fields(4))
                writer.WriteValue("NavigatorTrackBrowser5Filter", Fields(5))
                For i As Integer = 0 To 5
                    ' Only non-default sorts, true count flags, and size adjustments of at least
                    ' 0.001 in magnitude are written.
                    If SortOrder(i) <> System.Windows.Forms.SortOrder.None Then writer.WriteValue("NavigatorTrackBrowserSort" & i, SortOrder(i))
                    If SortByCount(i) Then writer.WriteValue("NavigatorTrackBrowserSortByCount" & i, True)
                    ' CInt rounds halves to even, so an adjustment of -0.125 is written as -12.
                    If Math.Abs(SizeAdjustment(i)) >= 0.001 Then writer.WriteValue("CB_SizeAdj" & i, CInt(SizeAdjustment(i) * 100.0F))
                Next

            End Sub

        End Class

        ''' <summary>
        ''' Thumb browser sizes, picture size, hiding in playlists, and whether artist pictures are
        ''' allowed.
        ''' </summary>
        Public Class ThumbBrowser

            Public Shared PanelHeight As Integer
            Public Shared PanelWidth As Integer
            Public Shared PictureSize As PictureSize
            Public Shared HideInPlaylists As Boolean
            Public Shared AllowArtistPictures As Boolean

            Public Shared Sub Load(ByVal appSettings As ApplicationSettings)

                PanelHeight = appSettings.GetInteger("ThumbPanelHeight")
                ' The height clamps a negative value to zero, while the width below gets a default
                ' only at exactly zero.
                If PanelHeight < 0 Then PanelHeight = 0
                PanelWidth = appSettings.GetInteger("ThumbPanelWidth")
                ' Only an exact zero width gets the 220-pixel default; a negative width is kept.
                If PanelWidth = 0 Then PanelWidth = Display.GetDpiScaledWidth(220)
                ' Converts implicitly from the stored integer.
                PictureSize = appSettings.GetInteger("ThumbPictureSize")
                HideInPlaylists = appSettings.GetBoolean("ThumbHideInPlaylists")
                ' Stored inverted: the key records always showing album covers.
                AllowArtistPictures = Not appSettings.GetBoolean("ThumbAlwaysShowAlbumCover")

            End Sub

            Public Shared Sub Save(ByVal writer As XmlStreamWriter)

                writer.WriteValue("ThumbPanelHeight", PanelHeight)
                writer.WriteValue("ThumbPanelWidth", PanelWidth)
                writer.WriteValue("ThumbPictureSize", PictureSize)
                writer.WriteValue("ThumbHideInPlaylists", HideInPlaylists)
                ' Written inverted, to match the load.
                writer.WriteValue("ThumbAlwaysShowAlbumCover", Not AllowArtistPictures)

            End Sub

        End Class

        ''' <summary>
        ''' Library Explorer settings: panel height, the list of groupings, the primary grouping,
        ''' and a sort order per grouping.
        ''' </summary>
        Public Class LibraryExplorer

            Public Shared PanelHeight As Integer
            ''' <summary>
            ''' After Load the list is never empty and holds no TagCode.None. It starts with
            ''' PrimaryGrouping when that was missing and is not File Path.
            ''' </summary>
            Public Shared AvailableGroupings As List(Of TagCode)
            Public Shared PrimaryGrouping As TagCode
            ''' <summary>
            ''' ReadOnly applies only to the reference. Load adds or overwrites keys but never
            ''' clears the dictionary, so groupings from an earlier load keep their entries.
            ''' </summary>
            Public Shared ReadOnly Sorting As New Dictionary(Of TagCode, DefinedSortOrder)
            Public Shared ShowCount As Boolean
            Public Shared ShowTrackFinder As Boolean

            Public Shared Sub Load(ByVal appSettings As ApplicationSettings)
                If UserConfiguration.IsV25Upgrade Then
                    ' The older key gives an offset, which is subtracted from the window height
                    ' together with 88 scaled pixels.
                    Dim excessHeight As Integer = appSettings.GetInteger("FormLibraryExplorerOffset")
                    ' Example with no DPI scaling: a form 900 pixels high with an offset of 200
                    ' gives 900 − 200 − 88 = 612. This needs MainForm.Load to have run first.
                    PanelHeight = PanelConfiguration.MainForm.NormalStateBounds.Height - excessHeight - Display.DpiScaledPx(88) 'Dock Panel (79) + Header Bar (8) + Footer status bar (1)
                Else
                    PanelHeight = appSettings.GetInteger("LE_PanelHeight")
                End If
                ' A negative result from either path becomes zero.
                If PanelHeight < 0 Then PanelHeight = 0

                ' Read before the grouping list, because both the fallback below and the insert
                ' after the loop use it.
                PrimaryGrouping = appSettings.GetTagCode("FormLibraryExplorerCategory")
                ' A file url grouping or an empty grouping falls back to Album Artist.
                If PrimaryGrouping = TagCode.FileUrl OrElse PrimaryGrouping = TagCode.None Then PrimaryGrouping = TagCode.AlbumArtist

                ' Read with an .int suffix. Save writes the list under the name without it.
                AvailableGroupings = appSettings.GetTagList("FormLibraryExplorerCategories.int")
                If AvailableGroupings.Count = 0 Then
                    ' The four defaults are used only when no groupings are stored.
                    ' PrimaryGrouping is then put in front if it is not among them.
                    AvailableGroupings.AddRange({TagCode.AlbumArtist, TagCode.Genre, TagCode.Mood, TagCode.Occasion})
                Else
                    ' Runs backwards so that RemoveAt does not skip entries. Each None becomes
                    ' Genre Category if that is not in the list yet, and is removed otherwise.
                    ' Example: [Genre, None, None] becomes [Genre, Genre Category].
                    For i As Integer = AvailableGroupings.Count - 1 To 0 Step -1
                        ' Only None entries are touched; every other grouping stays where it is.
                        If AvailableGroupings(i) = TagCode.None Then
                            If AvailableGroupings.Contains(TagCode.GenreCategory) Then
                                ' RemoveAt(i) shifts only entries after i, and the backward loop
                                ' has already passed them.
                                AvailableGroupings.RemoveAt(i)
                            Else
                                ' The first None reached from the end becomes Genre Category when
                                ' the list lacks it. The Contains check then removes every later
                                ' None.
                                AvailableGroupings(i) = TagCode.GenreCategory
                            End If
                        End If
                    Next
                End If
                ' The primary grouping is put first when it is missing from the list, except for
                ' File Path, which is never added.
                If PrimaryGrouping <> TagCode.FilePath AndAlso Not AvailableGroupings.Contains(PrimaryGrouping) Then AvailableGroupings.Insert(0, PrimaryGrouping)

                ' Index 0 holds the main sort, and index k holds the stored override for grouping
                ' k − 1.
                Dim sortOverrides As New List(Of DefinedSortOrder)
                ' The main sort is the first entry of sortOverrides, followed by the stored
                ' overrides. Groupings beyond the available entries use the main sort.
                Dim sort As DefinedSortOrder = appSettings.GetInteger("FormLibraryExplorerSorting")
                ' Added first, so the stored overrides start at index 1.
                sortOverrides.Add(sort)
                For Each sortInteger As Integer In appSettings.GetIntegerList("FormLibraryExplorerSortOverrides.int")
                    ' Each stored integer converts implicitly to DefinedSortOrder.
                    sortOverrides.Add(sortInteger)
                Next
                ' Example: groupings [AlbumArtist, Genre, Mood], main sort S and stored overrides
                ' [A, B] give sortOverrides [S, A, B]. AlbumArtist gets A, Genre gets B, and Mood,
                ' which has no override, gets S.
                For i As Integer = 0 To AvailableGroupings.Count - 1
                    If i + 1 >= sortOverrides.Count Then
                        Sorting(AvailableGroupings(i)) = sort
                    Else
                        Sorting(AvailableGroupings(i)) = sortOverrides(i + 1)
                    End If
                Next
                Sorting(TagCode.Rank) = DefinedSortOrder.None 'Bug where sort got set to none

                ShowCount = appSettings.GetInteger("FormLibraryExplorerCountType") <> 0
                ShowTrackFinder = appSettings.GetBoolean("FormLibraryExplorerSTF")

            End Sub

            ''' <summary>
            ''' Writes one override per grouping in list order, so the overrides line up with the
            ''' groupings on the next load.
            ''' </summary>
            Public Shared Sub Save(ByVal writer As XmlStreamWriter)

                writer.WriteValue("LE_PanelHeight", PanelHeight)
                ' Written as loaded. A File Path primary grouping is saved even though Load never
                ' inserts it into AvailableGroupings.
                writer.WriteValue("FormLibraryExplorerCategory", PrimaryGrouping)
                writer.WriteValue("FormLibraryExplorerCategories", AvailableGroupings, True)
                Dim sort As DefinedSortOrder
                ' A missing or None sort for the primary grouping is saved as ArtistAlbum.
                If Not Sorting.TryGetValue(PrimaryGrouping, sort) OrElse sort = DefinedSortOrder.None Then sort = DefinedSortOrder.ArtistAlbum
                ' The main sort written here is the primary grouping's own sort, not the value
                ' Load read from this key.
                writer.WriteValue("FormLibraryExplorerSorting", sort)
                Dim sortOverrides As New List(Of Integer)
                ' One sort is written per grouping, in grouping order, with the main sort used
                ' where a grouping has none.
                For i As Integer = 0 To AvailableGroupings.Count - 1
                    Dim groupSort As DefinedSortOrder
                    If Sorting.TryGetValue(AvailableGroupings(i), groupSort) Then
                        sortOverrides.Add(groupSort)
                    Else
                        sortOverrides.Add(sort)
                    End If
                Next
                ' Written as integers. Load reads them back from
                ' FormLibraryExplorerSortOverrides.int.
                writer.WriteValue("FormLibraryExplorerSortOverrides", sortOverrides)
                ' Saved as 2 or 0; Load treats any non-zero value as true.
                writer.WriteValue("FormLibraryExplorerCountType", If(ShowCount, 2, 0))
                writer.WriteValue("FormLibraryExplorerSTF", ShowTrackFinder)

            End Sub

        End Class

        ''' <summary>
        ''' Holds only the folder manager's panel height, clamped at zero on load and saved as held.
        ''' </summary>
        Public Class FolderManager

            Public Shared PanelHeight As Integer

            Public Shared Sub Load(ByVal appSettings As ApplicationSettings)

                PanelHeight = appSettings.GetInteger("FM_PanelHeight")
                If PanelHeight < 0 Then PanelHeight = 0

            End Sub

            Public Shared Sub Save(ByVal writer As XmlStreamWriter)

                writer.WriteValue("FM_PanelHeight", PanelHeight)

            End Sub

        End Class

        ''' <summary>
        ''' Playlist manager height (clamped at zero on load), header visibility and the track
        ''' finder flag.
        ''' </summary>
        Public Class PlaylistManager

            Public Shared PanelHeight As Integer
            Public Shared HeaderHidden As Boolean
            Public Shared ShowTrackFinder As Boolean

            Public Shared Sub Load(ByVal appSettings As ApplicationSettings)

                PanelHeight = appSettings.GetInteger("PM_PanelHeight")
                If PanelHeight < 0 Then PanelHeight = 0
                HeaderHidden = appSettings.GetBoolean("PM_HeaderHidden")
                ShowTrackFinder = appSettings.GetBoolean("PM_ShowTrackFinder")

            End Sub

            Public Shared Sub Save(ByVal writer As XmlStreamWriter)

                writer.WriteValue("PM_PanelHeight", PanelHeight)
                writer.WriteValue("PM_HeaderHidden", HeaderHidden)
                writer.WriteValue("PM_ShowTrackFinder", ShowTrackFinder)

            End Sub

        End Class

        ''' <summary>
        ''' Now playing bar height (clamped at zero), default tab, theatre mode name and two
        ''' details-tab flags.
        ''' </summary>
        Public Class NowPlayingBar

            Public Shared PanelHeight As Integer
            Public Shared DefaultTab As Integer
            Public Shared TheatreMode As String
            Public Shared ShowLyricsInDetailsTab As Boolean
            Public Shared ShowArtistInDetailsTab As Boolean

            Public Shared Sub Load(ByVal appSettings As ApplicationSettings)

                PanelHeight = appSettings.GetInteger("NPB_Height")
                If PanelHeight < 0 Then PanelHeight = 0
                ' An index stored as an integer and read without a range check.
                DefaultTab = appSettings.GetInteger("NPB_DefaultTab")
                ' Stored as a string name under the older TrackAndArtist key.
                TheatreMode = appSettings.GetString("TrackAndArtistTheatreModeBottomPane")
                ShowLyricsInDetailsTab = appSettings.GetBoolean("TrackAndArtistShowLyricsBottom")
                ShowArtistInDetailsTab = appSettings.GetBoolean("NPB_ShowArtist")

            End Sub

            Public Shared Sub Save(ByVal writer As XmlStreamWriter)

                writer.WriteValue("NPB_Height", PanelHeight)
                writer.WriteValue("NPB_DefaultTab", DefaultTab)
                writer.WriteValue("TrackAndArtistTheatreModeBottomPane", TheatreMode)
                writer.WriteValue("TrackAndArtistShowLyricsBottom", ShowLyricsInDetailsTab)
                writer.WriteValue("NPB_ShowArtist", ShowArtistInDetailsTab)

            End Sub

        End Class

        ''' <summary>
        ''' Whether the playing track is highlighted in the main panel, the highlight colour, and
        ''' the picture size.
        ''' </summary>
        Public Class MainPanel

            Public Shared HighlightPlayingTrack As Boolean
            Public Shared PlayingTrackHighlightColor As Color
            Public Shared PictureSize As PictureSize

            Public Shared Sub Load(ByVal appSettings As ApplicationSettings)
                HighlightPlayingTrack = appSettings.GetBoolean("FormNowPlayingFollow")
                ' Stored as an ARGB integer; Save writes ToArgb, so the colour round-trips
                ' exactly.
                PlayingTrackHighlightColor = Color.FromArgb(appSettings.GetInteger("MainPanelHighlightColour"))
                ' Converts implicitly from the stored integer.
                PictureSize = appSettings.GetInteger("MP_PictureSize")

            End Sub

            Public Shared Sub Save(ByVal writer As XmlStreamWriter)
                writer.WriteValue("FormNowPlayingFollow", HighlightPlayingTrack)
                writer.WriteValue("MainPanelHighlightColour", PlayingTrackHighlightColor.ToArgb)
                writer.WriteValue("MP_PictureSize", PictureSize)

            End Sub

        End Class

        ''' <summary>
        ''' Artwork panel settings: picture scale and alignment, sorting, drill-down views, and two
        ''' nested groups for the expanded panel and the tracks list.
        ''' </summary>
        Public Class ArtworkPanel

            ''' <summary>
            ''' Read with GetDouble and saved as a Double, with no range check.
            ''' </summary>
            Public Shared PictureScale As Double
            Public Shared PictureTextAlign As ContentAlignment
            Public Shared ArtistAlbumSort As ArtistAlbumSort
            Public Shared DoubleClickPlayAlbum As Boolean
            ''' <summary>
            ''' Each drill-down view is stored as a layout byte plus a custom view name.
            ''' </summary>
            Public Shared AlbumDrillDownView As ContentView
            Public Shared ArtistDrillDownView As ContentView
            Public Shared ArtistDrillDownPanelGroupBy As PictureFileGrouping
            Public Shared UseNaturalOrderForPlaylists As Boolean
            Public Shared DefaultArtistGrouping As PictureFileGrouping

            ''' <summary>
            ''' Expanded album panel settings. It has no Load or Save of its own; ArtworkPanel.Load
            ''' and Save fill and write it.
            ''' </summary>
            Public Class ExpandedPanel

                Public Shared ShowAllArtwork As Boolean
                Public Shared SubHeader As TagCode
                Public Shared TitleField As TagCode
                ''' <summary>
                ''' Replaced on each load by an array copied from the stored tag list.
                ''' </summary>
                Public Shared ExtraFields() As TagCode
                Public Shared DisableArtwork As Boolean
                Public Shared ShowTrackRating As Boolean
                Public Shared ShowTrackLove As Boolean
                Public Shared AutoColor As Boolean
                Public Shared AlbumTextFont As Font
                Public Shared AlbumArtistTextFont As Font
                Public Shared SubHeaderTextFont As Font
                Public Shared Line1TextFont As Font
                Public Shared Line2TextFont As Font

            End Class

            ''' <summary>
            ''' Album tracks list settings. Like ExpandedPanel, it is filled and written by
            ''' ArtworkPanel's Load and Save.
            ''' </summary>
            Public Class TracksList

                Public Shared PanelLocation As AlbumTracksDisplayLocation
                Public Shared PanelHeight As Integer
                Public Shared PanelWidth As Integer
                ''' <summary>
                ''' Save writes these fields, the sort columns and the sort override only when this
                ''' array has entries.
                ''' </summary>
                Public Shared SideBarFields() As Field
                Public Shared SideBarSortColumns() As ColumnSortOrder
                Public Shared SideBarSortOverride As DefinedSortOrder
                Public Shared SideBarTracksListType As MediaListType
                Public Shared SideBarArtistsListType As MediaListType
                Public Shared SideBarTracksGroupingField As TagCode
                Public Shared SideBarArtistsGroupingField As TagCode
                Public Shared AlwaysShowTrackDetail As Boolean

            End Class

            ''' <summary>
            ''' Reads every artwork key with no defaults and no clamps. Enum values are converted
            ''' with CType from the stored integers.
            ''' </summary>
            Public Shared Sub Load(ByVal appSettings As ApplicationSettings)

                PictureScale = appSettings.GetDouble("NavigatorArtworkScale")
                PictureTextAlign = CType(appSettings.GetInteger("AP_TextAlign"), ContentAlignment)
                DefaultArtistGrouping = CType(appSettings.GetInteger("AP_DefaultArtistGrp"), PictureFileGrouping)
                UseNaturalOrderForPlaylists = appSettings.GetBoolean("LayoutUsePlaylistOrder")
                ArtistAlbumSort = CType(appSettings.GetInteger("NavigatorArtworkArtistAlbumSort"), ArtistAlbumSort)
                DoubleClickPlayAlbum = appSettings.GetBoolean("CoversDoubleClickPlayAlbum")
                ' The layout byte and name become one ContentView. Save writes Layout and
                ' CustomViewName back as two keys.
                AlbumDrillDownView = New ContentView(appSettings.GetByte("AP_DrillDown"), appSettings.GetString("AP_DrillDownView"))
                ArtistDrillDownView = New ContentView(appSettings.GetByte("AP_ArtDrillDown"), appSettings.GetString("AP_ArtDrillDownView"))
                ArtistDrillDownPanelGroupBy = CType(appSettings.GetInteger("AP_ArtDrillDownGrouping"), PictureFileGrouping)

                ArtworkPanel.TracksList.PanelLocation = CType(appSettings.GetInteger("AP_ShowTracksLocation"), AlbumTracksDisplayLocation)
                ArtworkPanel.TracksList.AlwaysShowTrackDetail = appSettings.GetBoolean("NavigatorArtworkShowTrackDetail")
                ArtworkPanel.TracksList.PanelHeight = appSettings.GetInteger("NavigatorArtworkTracksHeight")
                ArtworkPanel.TracksList.PanelWidth = appSettings.GetInteger("NavigatorArtworkTracksWidth")
                ArtworkPanel.TracksList.SideBarTracksListType = appSettings.GetInteger("AP_SideBarLayout")
                ArtworkPanel.TracksList.SideBarArtistsListType = appSettings.GetInteger("AP_SideBarArtistsLayout")
                ' Read with GetUniqueFields. Save tests its Length to decide whether the side bar
                ' keys are written.
                ArtworkPanel.TracksList.SideBarFields = appSettings.GetUniqueFields("AP_ArtSideFields.MediaField")
                ' The sort columns list is copied into an array.
                ArtworkPanel.TracksList.SideBarSortColumns = appSettings.GetColumnSortOrder("AP_ArtSideBarSort.ColumnSortOrder").ToArray
                ArtworkPanel.TracksList.SideBarSortOverride = appSettings.GetInteger("AP_ArtSideBarSortOverride")
                ArtworkPanel.TracksList.SideBarTracksGroupingField = appSettings.GetTagCode("AP_ArtSideBarGrouping")
                ArtworkPanel.TracksList.SideBarArtistsGroupingField = appSettings.GetTagCode("AP_ArtSideBarArtistsGrouping")
                ArtworkPanel.ExpandedPanel.AutoColor = appSettings.GetBoolean("NavigatorArtworkAutoColour")
                ArtworkPanel.ExpandedPanel.DisableArtwork = appSettings.GetBoolean("AP_DisableArtwork")
                ArtworkPanel.ExpandedPanel.ShowAllArtwork = appSettings.GetBoolean("AP_ShowAllArtwork")
                ArtworkPanel.ExpandedPanel.SubHeader = appSettings.GetTagCode("NavigatorArtworkGroupSubHeader")
                ArtworkPanel.ExpandedPanel.TitleField = appSettings.GetTagCode("AP_ExpandedTitle")
                ' Copied into an array from the stored tag list.
                ArtworkPanel.ExpandedPanel.ExtraFields = appSettings.GetTagList("NavigatorArtworkExtraFields.int").ToArray
                ArtworkPanel.ExpandedPanel.ShowTrackLove = appSettings.GetBoolean("NavigatorArtworkShowTracksLove")
                ArtworkPanel.ExpandedPanel.ShowTrackRating = appSettings.GetBoolean("NavigatorArtworkShowTracksRating")
                ArtworkPanel.ExpandedPanel.AlbumTextFont = appSettings.GetFont("AP_AlbumFont")
                ArtworkPanel.ExpandedPanel.AlbumArtistTextFont = appSettings.GetFont("AP_AlbumArtistFont")
                ArtworkPanel.ExpandedPanel.SubHeaderTextFont = appSettings.GetFont("AP_SubHeaderFont")
                ArtworkPanel.ExpandedPanel.Line1TextFont = appSettings.GetFont("AP_Line1Font")
                ArtworkPanel.ExpandedPanel.Line2TextFont = appSettings.GetFont("AP_Line2Font")

            End Sub

            ''' <summary>
            ''' Enum fields are written with CInt where Load converts them with CType. The three
            ''' side bar keys depend on SideBarFields having entries.
            ''' </summary>
            Public Shared Sub Save(ByVal writer As XmlStreamWriter)

                writer.WriteValue("NavigatorArtworkScale", PictureScale)
                writer.WriteValue("NavigatorArtworkArtistAlbumSort", ArtistAlbumSort)
                writer.WriteValue("CoversDoubleClickPlayAlbum", DoubleClickPlayAlbum)
                writer.WriteValue("NavigatorArtworkAutoColour", ArtworkPanel.ExpandedPanel.AutoColor)
                writer.WriteValue("AP_DisableArtwork", ArtworkPanel.ExpandedPanel.DisableArtwork)
                writer.WriteValue("AP_ShowAllArtwork", ArtworkPanel.ExpandedPanel.ShowAllArtwork)
                writer.WriteValue("AP_ExpandedTitle", ArtworkPanel.ExpandedPanel.TitleField)
                writer.WriteValue("NavigatorArtworkGroupSubHeader", ArtworkPanel.ExpandedPanel.SubHeader)
                writer.WriteValue("NavigatorArtworkExtraFields", ArtworkPanel.ExpandedPanel.ExtraFields, True)
                writer.WriteValue("NavigatorArtworkShowTracksLove", ArtworkPanel.ExpandedPanel.ShowTrackLove)
                writer.WriteValue("NavigatorArtworkShowTracksRating", ArtworkPanel.ExpandedPanel.ShowTrackRating)
                writer.WriteValue("AP_ShowTracksLocation", ArtworkPanel.TracksList.PanelLocation)
                writer.WriteValue("NavigatorArtworkShowTrackDetail", ArtworkPanel.TracksList.AlwaysShowTrackDetail)
                writer.WriteValue("NavigatorArtworkTracksHeight", ArtworkPanel.TracksList.PanelHeight)
                writer.WriteValue("NavigatorArtworkTracksWidth", ArtworkPanel.TracksList.PanelWidth)
                writer.WriteValue("LayoutUsePlaylistOrder", UseNaturalOrderForPlaylists)
                ' The drill-down views are split back into their layout and custom name keys.
                writer.WriteValue("AP_DrillDown", AlbumDrillDownView.Layout)
                writer.WriteValue("AP_DrillDownView", AlbumDrillDownView.CustomViewName)
                writer.WriteValue("AP_ArtDrillDown", ArtistDrillDownView.Layout)
                writer.WriteValue("AP_ArtDrillDownView", ArtistDrillDownView.CustomViewName)
                writer.WriteValue("AP_ArtDrillDownGrouping", ArtistDrillDownPanelGroupBy)
                ' CInt writes the alignment as its integer value, which Load reads with
                ' GetInteger.
                writer.WriteValue("AP_TextAlign", CInt(PictureTextAlign))
                writer.WriteValue("AP_DefaultArtistGrp", CInt(DefaultArtistGrouping))
                writer.WriteValue("AP_SideBarLayout", CInt(ArtworkPanel.TracksList.SideBarTracksListType))
                writer.WriteValue("AP_SideBarArtistsLayout", CInt(ArtworkPanel.TracksList.SideBarArtistsListType))
                ' The side bar fields, their sort columns and the sort override are written only
                ' when at least one field is set.
                If ArtworkPanel.TracksList.SideBarFields.Length > 0 Then
                    writer.WriteValue("AP_ArtSideFields", ArtworkPanel.TracksList.SideBarFields)
                    writer.WriteValue("AP_ArtSideBarSort", ArtworkPanel.TracksList.SideBarSortColumns)
                    writer.WriteValue("AP_ArtSideBarSortOverride", CInt(ArtworkPanel.TracksList.SideBarSortOverride))
                End If
                writer.WriteValue("AP_ArtSideBarGrouping", ArtworkPanel.TracksList.SideBarTracksGroupingField)
                writer.WriteValue("AP_ArtSideBarArtistsGrouping", ArtworkPanel.TracksList.SideBarArtistsGroupingField)
                writer.WriteValue("AP_AlbumFont", ArtworkPanel.ExpandedPanel.AlbumTextFont)
                writer.WriteValue("AP_AlbumArtistFont", ArtworkPanel.ExpandedPanel.AlbumArtistTextFont)
                writer.WriteValue("AP_SubHeaderFont", ArtworkPanel.ExpandedPanel.SubHeaderTextFont)
                writer.WriteValue("AP_Line1Font", ArtworkPanel.ExpandedPanel.Line1TextFont)
                writer.WriteValue("AP_Line2Font", ArtworkPanel.ExpandedPanel.Line2TextFont)

            End Sub

        End Class

        ''' <summary>
        ''' Playing tracks list settings: track finder, upcoming tracks, list type and highlight,
        ''' plus field layouts for the side bar, the bottom pane and the floating window.
        ''' </summary>
        Public Class PlayingTracks

            Public Shared ShowTrackFinder As Boolean
            Public Shared ShowUpcomingTracks As Boolean
            Public Shared ListType As MediaListType
            Public Shared HighlightPlayingTrack As Boolean
            Public Shared PlayingTrackHighlightColor As Color

            ''' <summary>
            ''' Side bar layout: list height, thumb size, three left and three right thumb lines
            ''' (each with field, font and contrast), and two field lists.
            ''' </summary>
            Public Class SideBar

                Public Shared PanelHeight As Integer
                Public Shared ThumbSize As PictureSize
                ''' <summary>
                ''' Three slots each, 0 to 2, filled from indexed keys by PlayingTracks.Load.
                ''' </summary>
                Public Shared LeftThumbFields(2) As TagCode
                Public Shared LeftThumbFonts(2) As Font
                Public Shared LeftThumbContrast(2) As Integer
                Public Shared RightThumbFields(2) As TagCode
                Public Shared RightThumbFonts(2) As Font
                Public Shared RightThumbContrast(2) As Integer
                ''' <summary>
                ''' Never empty after Load, because an empty stored list is replaced by a default
                ''' set.
                ''' </summary>
                Public Shared TrackDetailFields As List(Of Field)
                Public Shared AlbumAndTrackFields As List(Of Field)

            End Class

            ''' <summary>
            ''' Bottom pane height and its two field lists. Each list gets a default set when the
            ''' stored list is empty.
            ''' </summary>
            Public Class BottomPane

                Public Shared PanelHeight As Integer
                Public Shared TrackDetailFields As List(Of Field)
                Public Shared AlbumAndTrackFields As List(Of Field)

            End Class

            ''' <summary>
            ''' Field list for the floating window, with its own default set.
            ''' </summary>
            Public Class FloatingWindow

                Public Shared TrackDetailFields As List(Of Field)

            End Class
            ''' <summary>
            ''' Reads the list flags, then the side bar thumb layout, then each field list with its
            ''' fallback.
            ''' </summary>
            Public Shared Sub Load(ByVal appSettings As ApplicationSettings)

                ShowTrackFinder = appSettings.GetBoolean("FormNowPlayingShowTrackFinder")
                ShowUpcomingTracks = appSettings.GetBoolean("PT_ShowUpcoming")
                ' Converts implicitly from the stored integer.
                ListType = appSettings.GetInteger("FormNowPlayingPanelLayout")
                ' rankWasHidden is true only when the older FormNowPlayingShowRank key exists and
                ' is false. It is passed to every GetFields call below, and Save never writes that
                ' key.
                Dim rankWasHidden As Boolean = False
                If appSettings.ValueExists("FormNowPlayingShowRank") Then
                    rankWasHidden = Not appSettings.GetBoolean("FormNowPlayingShowRank")
                End If
                ' The highlight keys here are separate from MainPanel's FormNowPlayingFollow and
                ' MainPanelHighlightColour.
                HighlightPlayingTrack = appSettings.GetBoolean("FormNowPlayingHighlight")
                ' Stored as an ARGB integer; Save writes ToArgb.
                PlayingTrackHighlightColor = Color.FromArgb(appSettings.GetInteger("HighlightColour"))

                ' The side bar list height is read without a clamp.
                PlayingTracks.SideBar.PanelHeight = appSettings.GetInteger("FormNowPlayingSidebarFileListHeight")
                ' The older NowPlayingThumbLarge flag overrides PT_ThumbSize. Only PT_ThumbSize is
                ' saved.
                If appSettings.GetBoolean("NowPlayingThumbLarge") Then
                    PlayingTracks.SideBar.ThumbSize = PictureSize.Large
                Else
                    PlayingTracks.SideBar.ThumbSize = appSettings.GetInteger("PT_ThumbSize")
                End If

                For i As Integer = 0 To 2
                    ' Left slots use the older NowPlayingThumb keys and right slots the PT_ keys,
                    ' each with the slot index appended.
                    PlayingTracks.SideBar.LeftThumbFields(i) = appSettings.GetTagCode("NowPlayingThumbFields" & i)
                    PlayingTracks.SideBar.LeftThumbFonts(i) = appSettings.GetFont("NowPlayingThumbFonts" & i)
                    PlayingTracks.SideBar.LeftThumbContrast(i) = appSettings.GetInteger("NowPlayingThumbContrast" & i)
                    PlayingTracks.SideBar.RightThumbFields(i) = appSettings.GetTagCode("PT_ThumbFieldsR" & i)
                    PlayingTracks.SideBar.RightThumbFonts(i) = appSettings.GetFont("PT_ThumbFontsR" & i)
                    PlayingTracks.SideBar.RightThumbContrast(i) = appSettings.GetInteger("PT_ThumbContrastR" & i)
                Next
                ' An empty first left field is taken to mean no thumb layout was stored. The
                ' defaults put title and artist on the left at contrast 100 and 40, with duration
                ' on the right at 100.
                If PlayingTracks.SideBar.LeftThumbFields(0) = Nothing Then
                    PlayingTracks.SideBar.LeftThumbFields(0) = TagCode.Title
                    PlayingTracks.SideBar.LeftThumbFields(1) = TagCode.Artist
                    PlayingTracks.SideBar.LeftThumbContrast(0) = 100
                    PlayingTracks.SideBar.LeftThumbContrast(1) = 40
                    PlayingTracks.SideBar.RightThumbFields(0) = TagCode.FileDuration
                    PlayingTracks.SideBar.RightThumbContrast(0) = 100
                End If

                PlayingTracks.SideBar.TrackDetailFields = appSettings.GetFields("FormNowPlayingSidebarFields.MediaField", rankWasHidden)
                ' Each empty field list gets its own default set, so none of these lists is left
                ' empty after Load.
                If PlayingTracks.SideBar.TrackDetailFields.Count = 0 Then PlayingTracks.SideBar.TrackDetailFields = New List(Of Field)(FieldHelper.GetFields({TagCode.StatusAlert, TagCode.Rank, TagCode.Title, TagCode.Artist}))
                ' Read after the track detail list, so that the fallback below can copy it.
                PlayingTracks.SideBar.AlbumAndTrackFields = appSettings.GetFields("FormNowPlayingSidebarFieldsAlbTr.MediaField", rankWasHidden)
                ' Copied into a new list so that editing the album-and-track fields does not
                ' change the track detail fields.
                If PlayingTracks.SideBar.AlbumAndTrackFields.Count = 0 Then PlayingTracks.SideBar.AlbumAndTrackFields = New List(Of Field)(PlayingTracks.SideBar.TrackDetailFields)
                PlayingTracks.BottomPane.PanelHeight = appSettings.GetInteger("FormNowPlayingBottomPanelHeight")
                PlayingTracks.BottomPane.TrackDetailFields = appSettings.GetFields("FormNowPlayingBottomPanelFields.MediaField", rankWasHidden)
                ' The bottom pane default is nine fields: status, rank, title, artist, album, disc
                ' and track number, genre, rating and duration.
                If PlayingTracks.BottomPane.TrackDetailFields.Count = 0 Then PlayingTracks.BottomPane.TrackDetailFields = New List(Of Field)(FieldHelper.GetFields({TagCode.StatusAlert, TagCode.Rank, TagCode.Title, TagCode.Artist, TagCode.Album, TagCode.DiscAndTrackNo, TagCode.Genre, TagCode.Rating, TagCode.FileDuration}))
                PlayingTracks.BottomPane.AlbumAndTrackFields = appSettings.GetFields("FormNowPlayingBottomPanelAlbTr.MediaField", rankWasHidden)
                ' This default starts with the artwork field and, unlike the others, has no rank
                ' field.
                If PlayingTracks.BottomPane.AlbumAndTrackFields.Count = 0 Then PlayingTracks.BottomPane.AlbumAndTrackFields = New List(Of Field)(FieldHelper.GetFields({TagCode.Artwork, TagCode.StatusAlert, TagCode.DiscAndTrackNo, TagCode.Title, TagCode.Artist, TagCode.Rating, TagCode.FileDuration}))
                PlayingTracks.FloatingWindow.TrackDetailFields = appSettings.GetFields("FormNowPlayingWindowFields.MediaField", rankWasHidden)
                ' The floating window default is the side bar's four fields plus duration.
                If PlayingTracks.FloatingWindow.TrackDetailFields.Count = 0 Then PlayingTracks.FloatingWindow.TrackDetailFields = New List(Of Field)(FieldHelper.GetFields({TagCode.StatusAlert, TagCode.Rank, TagCode.Title, TagCode.Artist, TagCode.FileDuration}))

            End Sub

            ''' <summary>
            ''' Writes the list flags, the side bar height, thumb size and thumb lines, then the
            ''' five field lists. Each list goes under the key name Load uses, without its
            ''' .MediaField suffix.
            ''' </summary>
            Public Shared Sub Save(ByVal writer As XmlStreamWriter)

                writer.WriteValue("FormNowPlayingShowTrackFinder", ShowTrackFinder)
                writer.WriteValue("FormNowPlayingPanelLayout", ListType)
                writer.WriteValue("PT_ShowUpcoming", ShowUpcomingTracks)
                writer.WriteValue("FormNowPlayingHighlight", HighlightPlayingTrack)
                writer.WriteValue("HighlightColour", PlayingTrackHighlightColor.ToArgb)

                writer.WriteValue("FormNowPlayingSidebarFileListHeight", PlayingTracks.SideBar.PanelHeight)
                writer.WriteValue("PT_ThumbSize", PlayingTracks.SideBar.ThumbSize)
                For i As Integer = 0 To 2
                    writer.WriteValue("NowPlayingThumbFields" & i, PlayingTracks.SideBar.LeftThumbFields(i))
                    writer.WriteValue("NowPlayingThumbFonts" & i, PlayingTracks.SideBar.LeftThumbFonts(i))
                    writer.WriteValue("NowPlayingThumbContrast" & i, PlayingTracks.SideBar.LeftThumbContrast(i))
                    writer.WriteValue("PT_ThumbFieldsR" & i, PlayingTracks.SideBar.RightThumbFields(i))
                    writer.WriteValue("PT_ThumbFontsR" & i, PlayingTracks.SideBar.RightThumbFonts(i))
                    writer.WriteValue("PT_ThumbContrastR" & i, PlayingTracks.SideBar.RightThumbContrast(i))
                Next
                writer.WriteValue("FormNowPlayingSidebarFields", PlayingTracks.SideBar.TrackDetailFields)
                writer.WriteValue("FormNowPlayingSidebarFieldsAlbTr", PlayingTracks.SideBar.AlbumAndTrackFields)

                writer.WriteValue("FormNowPlayingBottomPanelHeight", PlayingTracks.BottomPane.PanelHeight)
                writer.WriteValue("FormNowPlayingBottomPanelFields", PlayingTracks.BottomPane.TrackDetailFields)
                writer.WriteValue("FormNowPlayingBottomPanelAlbTr", PlayingTracks.BottomPane.AlbumAndTrackFields)

                writer.WriteValue("FormNowPlayingWindowFields", PlayingTracks.FloatingWindow.TrackDetailFields)

            End Sub

        End Class

        ''' <summary>
        ''' Sort columns, a keep-open flag and the content tab for the now playing assistant.
        ''' </summary>
        Public Class NowPlayingAssistant

            ''' <summary>
            ''' Starts at Music, but Load overwrites it from NowPlayingContentTab.
            ''' </summary>
            Public Shared ContentType As ContentType = ContentType.Music
            Public Shared SortColumns As New List(Of ColumnSortOrder)
            Public Shared KeepOpen As Boolean

            Public Shared Sub Load(ByVal appSettings As ApplicationSettings)

                ' Replaced by the list GetColumnSortOrder returns.
                SortColumns = appSettings.GetColumnSortOrder("FormNowPlayingAssistantSort.ColumnSortOrder")
                KeepOpen = appSettings.GetBoolean("NowPlayingAssistantKeepOpen")
                ' Converts implicitly to ContentType.
                ContentType = appSettings.GetInteger("NowPlayingContentTab")

            End Sub

            Public Shared Sub Save(ByVal writer As XmlStreamWriter)

                writer.WriteValue("FormNowPlayingAssistantSort", SortColumns)
                writer.WriteValue("NowPlayingAssistantKeepOpen", KeepOpen)
                writer.WriteValue("NowPlayingContentTab", ContentType)

            End Sub

        End Class

        ''' <summary>
        ''' Now playing view settings: a shared NowPlayingPanelLayout, sidebar sizes and visibility,
        ''' a playlist sort, and the artist picture options.
        ''' </summary>
        Public Class NowPlayingPanel

            ''' <summary>
            ''' One layout object created once. Load sets its fields in place, and on first run or
            ''' upgrade it replaces TrackDetails.
            ''' </summary>
            Public Shared Layout As New NowPlayingPanelLayout
            Public Shared DefaultTab As Integer
            Public Shared RightSidebarWidth As Integer
            Public Shared HideRightSidebar As Boolean
            Public Shared HideMainPlayer As Boolean
            Public Shared SidebarPlayerDock As WindowDock
            Public Shared PlayingTracksHeight As Integer
            Public Shared RetrieveWebArtistPictures As Boolean
            Public Shared IncludeFlickrArtistPictures As Boolean
            Public Shared ShowUpcomingTracks As Boolean
            Public Shared PlaylistSortOverride As DefinedSortOrder
            Public Shared PlaylistSortColumns() As ColumnSortOrder

            ''' <summary>
            ''' On first run or upgrade this builds a fixed layout; otherwise it reads the NP_ keys
            ''' and the NP3_ track info lines. The sidebar and picture keys after the branch are
            ''' read on both paths.
            ''' </summary>
            Public Shared Sub Load(ByVal appSettings As ApplicationSettings)

                ' On first run and on upgrade, the stored layout is ignored and a fixed one is
                ' built. TheatreMode, ShowVisualiser and OverlayControlsOnPicture are not set on
                ' this path.
                If UserConfiguration.IsFirstInitialisation OrElse UserConfiguration.IsV25Upgrade Then
                    ' Tab index 1 on first run and upgrade; otherwise it comes from NP_DefaultTab.
                    DefaultTab = 1
                    Layout.Feature = NowPlayingFeatureType.ArtistPicture
                    Layout.AlbumCoverSize = PictureSize.Medium
                    Layout.ListType = MediaListType.TrackDetail
                    Layout.PlaylistFeatureListType = MediaListType.TrackDetail
                    Layout.LeftMainPanelElement = ControlClassId.Lyrics
                    Layout.RightMainPanelElement = ControlClassId.Control
                    Layout.MainPanelElement = ControlClassId.ArtistPicture
                    Layout.RightSidebarElement = ControlClassId.PlayingTracks
                    Layout.ShowTrackDetails = True
                    ' A new TrackDetailOptions replaces the previous one, so no stored line
                    ' settings reach this path.
                    Layout.TrackDetails = New TrackDetailOptions
                    ' Three lines (title, artist and status alert), each a single naming rule.
                    Layout.TrackDetails.Line(0) = {New NamingRule(TagCode.Title)}
                    Layout.TrackDetails.Line(1) = {New NamingRule(TagCode.Artist)}
                    Layout.TrackDetails.Line(2) = {New NamingRule(TagCode.StatusAlert)}
                    ' Lines from index 3 up are set to empty rule arrays.
                    For i As Integer = 3 To Layout.TrackDetails.Line.Length - 1
                        Layout.TrackDetails.Line(i) = {}
                    Next
                    ' Uses GuiSettings.DefaultFont when it is set, or the system message box font
                    ' otherwise.
                    Dim baseFont As Font = If(GuiSettings.DefaultFont Is Nothing, SystemFonts.MessageBoxFont, GuiSettings.DefaultFont)
                    Layout.TrackDetails.LineFont(0) = New Font(baseFont.FontFamily, baseFont.SizeInPoints + 1.5F)
                    Layout.TrackDetails.LineFont(1) = New Font(baseFont.FontFamily, baseFont.SizeInPoints - 0.75F, FontStyle.Bold)
                    Layout.TrackDetails.LineFont(2) = New Font(baseFont.FontFamily, baseFont.SizeInPoints - 0.75F)
                    Layout.TrackDetails.Contrast(0) = 70
                    Layout.TrackDetails.Contrast(1) = 100
                    Layout.TrackDetails.Contrast(2) = 70
                    Layout.TrackDetails.Contrast(3) = 70
                    Layout.TrackDetails.LineSpan(0) = 1
                    Layout.TrackDetails.LineSpan(1) = 1
                    Layout.TrackDetails.LineSpan(2) = 1
                    Layout.TrackDetails.LineSpan(3) = 1
                Else
                    ' On this path each layout field is read from its NP_ key, and enum values go
                    ' through CType.
                    DefaultTab = appSettings.GetInteger("NP_DefaultTab")
                    Layout.Feature = CType(appSettings.GetInteger("NP_BackFeature"), NowPlayingFeatureType)
                    Layout.TheatreMode = appSettings.GetString("NP_TheatMode")
                    Layout.AlbumCoverSize = CType(appSettings.GetInteger("NP_CoverSize"), PictureSize)
                    Layout.ShowVisualiser = appSettings.GetBoolean("NP_ShowVisualisr")
                    Layout.ListType = CType(appSettings.GetInteger("NP_ListTyp"), MediaListType)
                    Layout.PlaylistFeatureListType = CType(appSettings.GetInteger("NP_PlayListTyp"), MediaListType)
                    Layout.ShowTrackDetails = appSettings.GetBoolean("NP_ShowTrakDet")
                    Layout.LeftMainPanelElement = CType(appSettings.GetInteger("NP_LeftMain"), ControlClassId)
                    Layout.MainPanelElement = CType(appSettings.GetInteger("NP_Main"), ControlClassId)
                    Layout.RightMainPanelElement = CType(appSettings.GetInteger("NP_RightMain"), ControlClassId)
                    Layout.RightSidebarElement = CType(appSettings.GetInteger("NP_RightSbar"), ControlClassId)
                    Layout.OverlayControlsOnPicture = appSettings.GetBoolean("NP_RightPanOverly")
                    ' Fills the TrackDetails object that Layout already holds, using the shifted
                    ' 0a/0b prompt and rule keys.
                    LoadTrackInfoLayoutSettings(appSettings, Layout.TrackDetails, "NP3_", False)
                End If
                ' Set on every load and never saved.
                Layout.TrackDetails.ExtraLinePadding = True
                ' The playlist sort is reset on every load and is never saved.
                PlaylistSortColumns = {}
                PlaylistSortOverride = DefinedSortOrder.None
                ' Read on both paths and converted implicitly to WindowDock.
                SidebarPlayerDock = appSettings.GetInteger("NP_SBPlayerDock")
                RightSidebarWidth = appSettings.GetInteger("NP_RightSBWidth")
                HideRightSidebar = appSettings.GetBoolean("NP_HideRightSB")
                HideMainPlayer = appSettings.GetBoolean("NP_HideMainPlayer")
                PlayingTracksHeight = appSettings.GetInteger("NP_PlayingTrHeight")
                ShowUpcomingTracks = appSettings.GetBoolean("NP_ShowUpcomingTracks")

                ' The artist picture keys keep older names: CompactRotateArtistPictures feeds
                ' RetrieveWebArtistPictures.
                RetrieveWebArtistPictures = appSettings.GetBoolean("CompactRotateArtistPictures")
                IncludeFlickrArtistPictures = appSettings.GetBoolean("ArtistVisualiserIncludeFlickr")

            End Sub

            ''' <summary>
            ''' Writes every layout key, then the NP3_ lines through the shared helper. This
            ''' includes TheatreMode, ShowVisualiser and OverlayControlsOnPicture, which a first-run
            ''' or upgrade load leaves as they were.
            ''' </summary>
            Public Shared Sub Save(ByVal writer As XmlStreamWriter)

                writer.WriteValue("NP_DefaultTab", DefaultTab)
                writer.WriteValue("NP_BackFeature", Layout.Feature)
                writer.WriteValue("NP_TheatMode", Layout.TheatreMode)
                writer.WriteValue("NP_CoverSize", Layout.AlbumCoverSize)
                writer.WriteValue("NP_ShowVisualisr", Layout.ShowVisualiser)
                writer.WriteValue("NP_ListTyp", Layout.ListType)
                writer.WriteValue("NP_PlayListTyp", Layout.PlaylistFeatureListType)
                writer.WriteValue("NP_ShowTrakDet", Layout.ShowTrackDetails)
                writer.WriteValue("NP_LeftMain", Layout.LeftMainPanelElement)
                writer.WriteValue("NP_Main", Layout.MainPanelElement)
                writer.WriteValue("NP_RightMain", Layout.RightMainPanelElement)
                writer.WriteValue("NP_RightSbar", Layout.RightSidebarElement)
                writer.WriteValue("NP_RightPanOverly", Layout.OverlayControlsOnPicture)
                writer.WriteValue("NP_SBPlayerDock", SidebarPlayerDock)
                ' Same prefix and False flag as the load call, so the keys match.
                SaveTrackInfoLayoutSettings(writer, Layout.TrackDetails, "NP3_", False)
                writer.WriteValue("NP_RightSBWidth", RightSidebarWidth)
                writer.WriteValue("NP_HideRightSB", HideRightSidebar)
                writer.WriteValue("NP_HideMainPlayer", HideMainPlayer)
                writer.WriteValue("NP_PlayingTrHeight", PlayingTracksHeight)
                writer.WriteValue("NP_ShowUpcomingTracks", ShowUpcomingTracks)

                writer.WriteValue("CompactRotateArtistPictures", RetrieveWebArtistPictures)
                writer.WriteValue("ArtistVisualiserIncludeFlickr", IncludeFlickrArtistPictures)

            End Sub

        End Class

        ''' <summary>
        ''' Track information panel settings: heights for three places, the track source, artwork
        ''' and link options, and the line layout. AlbumCoverPanel, ArtistBioPanel and LyricsPanel
        ''' copy its PanelHeight and TrackSource on first run and upgrade.
        ''' </summary>
        Public Class TrackInformationPanel

            Public Shared PanelHeight As Integer
            Public Shared TrackSource As TrackDisplaySource
            Public Shared ArtworkSize As Integer
            Public Shared ArtworkLocation As TextImageRelation
            Public Shared LinkToFilter As Boolean
            Public Shared ShowWikipediaLink As Boolean
            Public Shared ShowHypemLink As Boolean
            Public Shared ShowGoogleLink As Boolean
            ''' <summary>
            ''' The reference is read-only; Load changes the object's contents in place.
            ''' </summary>
            Public Shared ReadOnly Details As New TrackDetailOptions
            ''' <summary>
            ''' Ten custom link flags, indexes 0 to 9, stored under keys numbered 1 to 10.
            ''' </summary>
            Public Shared ShowCustomWebLink(9) As Boolean

            ''' <summary>
            ''' Height of the track information panel in the floating window.
            ''' </summary>
            Public Class FloatingWindow
                Public Shared PanelHeight As Integer
            End Class

            ''' <summary>
            ''' Height of the track information panel in the now playing view. This nested class
            ''' shares its name with PanelConfiguration.NowPlayingPanel.
            ''' </summary>
            Public Class NowPlayingPanel
                Public Shared PanelHeight As Integer
            End Class

            ''' <summary>
            ''' Reads the heights and source, builds the derived fonts, reads the link flags and the
            ''' lines, then the artwork settings. The first-run default rules must follow the line
            ''' load.
            ''' </summary>
            Public Shared Sub Load(ByVal appSettings As ApplicationSettings)

                ' Read first on every path, because the upgrade branch below adjusts this stored
                ' value.
                PanelHeight = appSettings.GetInteger("FormNowPlayingSidebarArtworkHeight")
                ' Both heights are read as stored, with no clamp or default.
                FloatingWindow.PanelHeight = appSettings.GetInteger("TIP_FloatHeight")
                NowPlayingPanel.PanelHeight = appSettings.GetInteger("TIP_NowPlayHeight")
                ' First run uses 350 DPI-scaled pixels, and an upgrade shrinks the stored height.
                ' TrackSource is read only outside those two cases, so on first run and on upgrade
                ' it keeps its current value, which AlbumCoverPanel, LyricsPanel and
                ' ArtistBioPanel then copy.
                If UserConfiguration.IsFirstInitialisation Then
                    PanelHeight = Display.GetDpiScaledHeight(350)
                ElseIf UserConfiguration.IsV25Upgrade Then
                    ' Example: with a default font height of 15 and a small font height of 12, 15
                    ' + 11 + 12 + 5 = 43 pixels are taken off. A result below zero is clamped on
                    ' the next line.
                    PanelHeight -= Display.DefaultFontHeight + 11 + Display.SmallFontHeight + 5
                Else
                    ' Converts implicitly from the stored integer.
                    TrackSource = appSettings.GetInteger("TIP_Source")
                End If
                If PanelHeight < 0 Then PanelHeight = 0

                ' The derived fonts below are rebuilt only when a default font is stored.
                Details.DefaultFont = appSettings.GetFont("FormNowPlayingTrackInfoFont")
                If Details.DefaultFont IsNot Nothing Then
                    ' If building any derived font fails, the remaining derived fonts keep their
                    ' earlier values.
                    Try
                        Details.BoldFont = New Font(Details.DefaultFont, FontStyle.Bold)
                        Details.UnderlineFont = New Font(Details.DefaultFont, FontStyle.Underline)
                        ' The small font is the default size times 6.75/8.25, so a 9 pt default
                        ' gives about 7.36 pt.
                        Details.SmallFont = New Font(Details.DefaultFont.FontFamily, Details.DefaultFont.Size * 6.75F / 8.25F)
                        ' Built from SmallFont, so it cannot be made if SmallFont was not.
                        Details.SmallUnderlineFont = New Font(Details.SmallFont, FontStyle.Underline)
                    Catch
                    End Try
                End If

                ' Any non-zero value means shown. Save writes CInt of a Boolean, which is -1 for
                ' True and 0 for False.
                ShowWikipediaLink = appSettings.GetInteger("FormNowPlayingShowWikipediaLink") <> 0
                ShowHypemLink = appSettings.GetInteger("FormNowPlayingShowHypemLink") <> 0
                ShowGoogleLink = appSettings.GetInteger("FormNowPlayingShowGoogleLink") <> 0
                For i As Integer = 0 To 9
                    ' Key numbers start at 1: index 0 reads FormNowPlayingShowCustom1Link.
                    ShowCustomWebLink(i) = appSettings.GetBoolean("FormNowPlayingShowCustom" & (i + 1) & "Link")
                Next

                Details.SplitMultiValueTags = appSettings.GetBoolean("FormNowPlayingSplitMultiValueTags")
                ' Uses the FormNowPlaying prefix with the shifted 0a/0b mapping for prompt and
                ' rule keys.
                LoadTrackInfoLayoutSettings(appSettings, Details, "FormNowPlaying", False)
                ' Must stay after LoadTrackInfoLayoutSettings, which would otherwise replace these
                ' default rules.
                If UserConfiguration.IsFirstInitialisation Then
                    Details.Line(0) = {New NamingRule(TagCode.Title)}
                    Details.Line(1) = {New NamingRule(TagCode.Artist)}
                    Details.Line(2) = {New NamingRule(TagCode.AlbumAndYear)}
                    Details.Line(3) = {New NamingRule(TagCode.FilePlayCount)}
                End If

                ' Read by enum name; Save writes ArtworkLocation.ToString to match.
                ArtworkLocation = appSettings.GetEnum("FormNowPlayingArtwork", GetType(TextImageRelation))
                ' The artwork size is read as an integer, with no clamp.
                ArtworkSize = appSettings.GetInteger("FormNowPlayingArtworkSize")
                LinkToFilter = appSettings.GetBoolean("LinkToFilter")

            End Sub

            ''' <summary>
            ''' Writes every key Load reads, including TIP_Source on a first-run or upgrade load
            ''' where that value was not read. The derived fonts are not written.
            ''' </summary>
            Public Shared Sub Save(ByVal writer As XmlStreamWriter)

                writer.WriteValue("FormNowPlayingSidebarArtworkHeight", PanelHeight)
                writer.WriteValue("TIP_FloatHeight", FloatingWindow.PanelHeight)
                writer.WriteValue("TIP_NowPlayHeight", NowPlayingPanel.PanelHeight)
                writer.WriteValue("TIP_Source", TrackSource)
                writer.WriteValue("FormNowPlayingTrackInfoFont", Details.DefaultFont)
                writer.WriteValue("FormNowPlayingShowWikipediaLink", CInt(ShowWikipediaLink))
                writer.WriteValue("FormNowPlayingShowHypemLink", CInt(ShowHypemLink))
                writer.WriteValue("FormNowPlayingShowGoogleLink", CInt(ShowGoogleLink))
                For i As Integer = 0 To 9
                    ' Only links that are switched on are written.
                    If ShowCustomWebLink(i) Then writer.WriteValue("FormNowPlayingShowCustom" & (i + 1) & "Link", ShowCustomWebLink(i))
                Next
                writer.WriteValue("FormNowPlayingSplitMultiValueTags", Details.SplitMultiValueTags)
                ' Same prefix and flag as the load call.
                SaveTrackInfoLayoutSettings(writer, Details, "FormNowPlaying", False)
                ' ToString gives the enum name.
                writer.WriteValue("FormNowPlayingArtwork", ArtworkLocation.ToString)
                writer.WriteValue("FormNowPlayingArtworkSize", ArtworkSize)
                writer.WriteValue("LinkToFilter", LinkToFilter)

            End Sub

        End Class

        ''' <summary>
        ''' Album cover picture source and height, copied from TrackInformationPanel on first run
        ''' and upgrade.
        ''' </summary>
        Public Class AlbumCoverPanel

            Public Shared PanelHeight As Integer
            Public Shared PictureSource As TrackDisplaySource

            Public Shared Sub Load(ByVal appSettings As ApplicationSettings)

                ' Copies from TrackInformationPanel, which must already be loaded. No clamp is
                ' applied here on either path.
                If UserConfiguration.IsFirstInitialisation OrElse UserConfiguration.IsV25Upgrade Then
                    PictureSource = TrackInformationPanel.TrackSource
                    PanelHeight = TrackInformationPanel.PanelHeight
                Else
                    ' Outside those cases both values come from their own keys.
                    PictureSource = appSettings.GetInteger("ACP_Source")
                    PanelHeight = appSettings.GetInteger("FormNowPlayingSidebarArtwork2Height")
                End If

            End Sub

            Public Shared Sub Save(ByVal writer As XmlStreamWriter)

                writer.WriteValue("ACP_Source", PictureSource)
                writer.WriteValue("FormNowPlayingSidebarArtwork2Height", PanelHeight)

            End Sub

        End Class

        ''' <summary>
        ''' Artist picture heights for the sidebar and the main panel, read and written without
        ''' clamps.
        ''' </summary>
        Public Class ArtistPicturePanel

            Public Shared SidebarPanelHeight As Integer
            Public Shared MainPanelHeight As Integer

            Public Shared Sub Load(ByVal appSettings As ApplicationSettings)

                SidebarPanelHeight = appSettings.GetInteger("AP_Height")
                MainPanelHeight = appSettings.GetInteger("AP_MainPanelHeight")

            End Sub

            Public Shared Sub Save(ByVal writer As XmlStreamWriter)

                writer.WriteValue("AP_Height", SidebarPanelHeight)
                writer.WriteValue("AP_MainPanelHeight", MainPanelHeight)

            End Sub

        End Class

        ''' <summary>
        ''' Lyrics panel height, track source, fonts, custom colour and transparency flag.
        ''' </summary>
        Public Class LyricsPanel

            Public Shared PanelHeight As Integer
            Public Shared DefaultFont As Font
            Public Shared BoldFont As Font
            ''' <summary>
            ''' Neither loaded nor saved by this class.
            ''' </summary>
            Public Shared TransparentWindow As Boolean
            Public Shared CustomColor As Color
            Public Shared TrackSource As TrackDisplaySource

            Public Shared Sub Load(ByVal appSettings As ApplicationSettings)

                ' Copies from TrackInformationPanel on first run and on upgrade, so that class
                ' must load first.
                If UserConfiguration.IsFirstInitialisation OrElse UserConfiguration.IsV25Upgrade Then
                    TrackSource = TrackInformationPanel.TrackSource
                    PanelHeight = TrackInformationPanel.PanelHeight
                Else
                    TrackSource = appSettings.GetInteger("LYP_Source")
                    PanelHeight = appSettings.GetInteger("LYP_Height")
                End If
                If PanelHeight < 0 Then PanelHeight = 0
                ' An ARGB integer; Save writes ToArgb.
                CustomColor = Color.FromArgb(appSettings.GetInteger("LyricsCustomColour"))

                ' The lyrics font key uses the FormNowPlaying prefix.
                DefaultFont = appSettings.GetFont("FormNowPlayingLyricsFont")
                ' BoldFont is replaced only when a lyrics font is stored and its bold form can be
                ' built; otherwise it keeps its earlier value.
                If DefaultFont IsNot Nothing Then
                    Try
                        BoldFont = New Font(DefaultFont, FontStyle.Bold)
                    Catch
                    End Try
                End If

            End Sub

            ''' <summary>
            ''' BoldFont is not written, because Load rebuilds it from the stored font.
            ''' </summary>
            Public Shared Sub Save(ByVal writer As XmlStreamWriter)

                writer.WriteValue("LYP_Source", TrackSource)
                writer.WriteValue("LYP_Height", PanelHeight)
                writer.WriteValue("LyricsCustomColour", CustomColor.ToArgb)
                writer.WriteValue("FormNowPlayingLyricsFont", DefaultFont)

            End Sub

            ''' <summary>
            ''' Falls back to the shared default font when no lyrics font is set.
            ''' </summary>
            Public Shared ReadOnly Property EffectiveDefaultFont As Font
                Get
                    Return If(DefaultFont Is Nothing, Fonts.Default, DefaultFont)
                End Get
            End Property

            ''' <summary>
            ''' Falls back to the shared bold font when no bold lyrics font was built.
            ''' </summary>
            Public Shared ReadOnly Property EffectiveBoldFont As Font
                Get
                    Return If(BoldFont Is Nothing, Fonts.Bold, BoldFont)
                End Get
            End Property

        End Class

        ''' <summary>
        ''' Artist bio height and track source, copied from TrackInformationPanel on first run and
        ''' upgrade and clamped at zero.
        ''' </summary>
        Public Class ArtistBioPanel

            Public Shared PanelHeight As Integer
            Public Shared TrackSource As TrackDisplaySource

            Public Shared Sub Load(ByVal appSettings As ApplicationSettings)

                ' Copies from TrackInformationPanel on first run and on upgrade, so that class
                ' must load first.
                If UserConfiguration.IsFirstInitialisation OrElse UserConfiguration.IsV25Upgrade Then
                    TrackSource = TrackInformationPanel.TrackSource
                    PanelHeight = TrackInformationPanel.PanelHeight
                Else
                    TrackSource = appSettings.GetInteger("ABP_Source")
                    PanelHeight = appSettings.GetInteger("ABP_Height")
                End If
                If PanelHeight < 0 Then PanelHeight = 0

            End Sub

            Public Shared Sub Save(ByVal writer As XmlStreamWriter)

                writer.WriteValue("ABP_Source", TrackSource)
                writer.WriteValue("ABP_Height", PanelHeight)

            End Sub

        End Class

        ''' <summary>
        ''' Spectrum visualiser height and type.
        ''' </summary>
        Public Class SpectrumVisualiserPanel

            Public Shared PanelHeight As Integer
            Public Shared SpectrumType As SpectrumVisualiserType

            Public Shared Sub Load(ByVal appSettings As ApplicationSettings)

                PanelHeight = appSettings.GetInteger("SpectrumHeight")
                ' A height of 5 scaled pixels or less is treated as unset and becomes 34. Only a
                ' real stored height gets the upgrade increase of 6.
                If PanelHeight <= Display.DpiScaledPx(5) Then
                    ' Example: if DpiScaledPx returns 5, 34 and 6 for those arguments, a stored 4
                    ' becomes 34, and a stored 40 becomes 46 on an upgrade.
                    PanelHeight = Display.DpiScaledPx(34)
                ElseIf UserConfiguration.IsV25Upgrade Then
                    PanelHeight += Display.DpiScaledPx(6)
                End If
                ' Converts implicitly from the stored integer.
                SpectrumType = appSettings.GetInteger("SpectrumType")

            End Sub

            Public Shared Sub Save(ByVal writer As XmlStreamWriter)

                writer.WriteValue("SpectrumHeight", PanelHeight)
                writer.WriteValue("SpectrumType", SpectrumType)

            End Sub

        End Class

        ''' <summary>
        ''' Holds only the wave bar height.
        ''' </summary>
        Public Class WaveBarPanel

            Public Shared PanelHeight As Integer

            Public Shared Sub Load(ByVal appSettings As ApplicationSettings)

                PanelHeight = appSettings.GetInteger("SoundGraphHeight")
                ' The same rule as the spectrum panel, but the upgrade increase here is 7 scaled
                ' pixels.
                If PanelHeight <= Display.DpiScaledPx(5) Then
                    PanelHeight = Display.DpiScaledPx(34)
                ElseIf UserConfiguration.IsV25Upgrade Then
                    ' Example: if DpiScaledPx(7) is 7, a stored 40 becomes 47 on an upgrade.
                    PanelHeight += Display.DpiScaledPx(7)
                End If

            End Sub

            Public Shared Sub Save(ByVal writer As XmlStreamWriter)

                writer.WriteValue("SoundGraphHeight", PanelHeight)

            End Sub

        End Class

        ''' <summary>
        ''' Visualiser heights, the visualiser id, the startup mode and the full-screen dock.
        ''' </summary>
        Public Class VisualiserPanel

            Public Shared SidebarPanelHeight As Integer
            Public Shared MainPanelHeight As Integer
            Public Shared VisualiserId As String
            Public Shared StartupMode As VisualiserMode
            ''' <summary>
            ''' This is a constant, so only the full-screen dock is loaded and saved.
            ''' </summary>
            Public Const NormalDock As VisualiserDock = VisualiserDock.SeparateTab
            Public Shared FullScreenDock As VisualiserDock

            Public Shared Sub Load(ByVal appSettings As ApplicationSettings)

                ' Both heights are read without a clamp.
                SidebarPanelHeight = appSettings.GetInteger("VIS_Height")
                MainPanelHeight = appSettings.GetInteger("VIS_MainHeight")
                VisualiserId = appSettings.GetUrl("NavigatorVisualiserId")
                ' An empty id falls back to Interference.dll in the BBPlugin folder under the
                ' startup path.
                If String.IsNullOrEmpty(VisualiserId) Then VisualiserId = FileLocation.BuildUrl(EnvironmentSettings.StartupPath, "BBPlugin", "Interference.dll")
                ' Converts implicitly to VisualiserMode.
                StartupMode = appSettings.GetInteger("LayoutVisualiserStartup")
                FullScreenDock = appSettings.GetInteger("LayoutVisualiserFullScreenDock")

            End Sub

            Public Shared Sub Save(ByVal writer As XmlStreamWriter)

                writer.WriteValue("VIS_Height", SidebarPanelHeight)
                writer.WriteValue("VIS_MainHeight", MainPanelHeight)
                writer.WriteValue("NavigatorVisualiserId", VisualiserId)
                writer.WriteValue("LayoutVisualiserStartup", StartupMode)
                writer.WriteValue("LayoutVisualiserFullScreenDock", FullScreenDock)

            End Sub

            ''' <summary>
            ''' Desktop mode always docks to the desktop, and full-screen mode uses the stored dock.
            ''' Every other mode uses NormalDock.
            ''' </summary>
            Public Shared ReadOnly Property EffectiveDock(ByVal mode As VisualiserMode) As VisualiserDock
                Get
                    ' Desktop and Fullscreen are the only modes with a dock of their own.
                    Select Case mode
                        Case VisualiserMode.Desktop : Return VisualiserDock.Desktop
                        Case VisualiserMode.Fullscreen : Return FullScreenDock
                        Case Else : Return NormalDock
                    End Select
                End Get
            End Property

        End Class

        ''' <summary>
        ''' Holds only the volume visualiser type.
        ''' </summary>
        Public Class VolumeVisualiserPanel

            Public Shared VolumeType As VolumeVisualiserType

            Public Shared Sub Load(ByVal appSettings As ApplicationSettings)

                VolumeType = appSettings.GetInteger("VV_Type")

            End Sub

            Public Shared Sub Save(ByVal writer As XmlStreamWriter)

                writer.WriteValue("VV_Type", VolumeType)

            End Sub

        End Class

        ''' <summary>
        ''' Ten spacer heights, indexes 0 to 9, each under its own indexed key.
        ''' </summary>
        Public Class SpacerPanel

            Public Shared PanelHeight(9) As Integer

            Public Shared Sub Load(ByVal appSettings As ApplicationSettings)

                For i As Integer = 0 To 9
                    ' Read for every index. Save writes only positive heights.
                    PanelHeight(i) = appSettings.GetInteger("SP_Height" & i)
                Next

            End Sub

            Public Shared Sub Save(ByVal writer As XmlStreamWriter)

                For i As Integer = 0 To 9
                    ' Only positive heights are written.
                    If PanelHeight(i) > 0 Then writer.WriteValue("SP_Height" & i, PanelHeight(i))
                Next

            End Sub

        End Class

        ''' <summary>
        ''' Music explorer settings: filter panel, top tracks hiding, ranking, album sort and the
        ''' links to include.
        ''' </summary>
        Public Class MusicExplorer

            Public Shared FilterPanelWidth As Integer
            Public Shared FilterPanelDisplayField As TagCode
            Public Shared FilterPanelShowThumbnails As Boolean
            Public Shared FilterPanelHide As Boolean
            Public Shared TopTacksPanelHide As Boolean
            Public Shared RankByRating As Boolean
            Public Shared ArtistAlbumSort As ArtistAlbumSort
            Public Shared IncludedLinks As List(Of TagCode)

            Public Shared Sub Load(ByVal appSettings As ApplicationSettings)

                FilterPanelWidth = appSettings.GetInteger("MEX_FilterPanelWidth")
                FilterPanelHide = appSettings.GetBoolean("MEX_FilterPanelHide")
                FilterPanelDisplayField = appSettings.GetTagCode("MEX_FilterField")
                FilterPanelShowThumbnails = appSettings.GetBoolean("MEX_FilterThumbShow")
                TopTacksPanelHide = appSettings.GetBoolean("MEX_TopTacksHide")
                RankByRating = appSettings.GetBoolean("MEX_RankByRating")
                ArtistAlbumSort = CType(appSettings.GetInteger("MEX_AlbSort"), ArtistAlbumSort)
                ' Replaced by the list GetTagList returns.
                IncludedLinks = appSettings.GetTagList("MEX_Links.int")
                ' Both Add calls belong to the single-line If, so the two default links are added
                ' only when no links are stored.
                If IncludedLinks.Count = 0 Then IncludedLinks.Add(TagCode.RelatedArtists) : IncludedLinks.Add(TagCode.WebLink)

            End Sub

            Public Shared Sub Save(ByVal writer As XmlStreamWriter)

                writer.WriteValue("MEX_FilterPanelWidth", FilterPanelWidth)
                writer.WriteValue("MEX_FilterPanelHide", FilterPanelHide)
                writer.WriteValue("MEX_FilterField", FilterPanelDisplayField)
                writer.WriteValue("MEX_FilterThumbShow", FilterPanelShowThumbnails)
                writer.WriteValue("MEX_TopTacksHide", TopTacksPanelHide)
                writer.WriteValue("MEX_RankByRating", RankByRating)
                writer.WriteValue("MEX_AlbSort", ArtistAlbumSort)
                writer.WriteValue("MEX_Links", IncludedLinks, True)

            End Sub

        End Class

        ''' <summary>
        ''' Compact player settings: window bounds and opacity, a layout with its own track info
        ''' lines, side panel flags and heights, and a sidebar field list.
        ''' </summary>
        Public Class CompactPlayer

            Public Shared Layout As New NowPlayingPanelLayout
            Public Shared Bounds As Rectangle
            Public Shared ApplicationOpacity As Double
            Public Shared AlwaysOnTop As Boolean
            Public Shared ApplicationMinimiseTo As ApplicationWindowType
            Public Shared TrackDetailFields As List(Of Field)
            Public Shared HideCaptionBar As Boolean
            Public Shared PlayerShowTrackRating As Boolean
            Public Shared PlayerShowLoveRating As Boolean
            Public Shared ProgressBarType As ProgressBarType
            Public Shared ShowPlayingTrackText As Boolean
            Public Shared TrackInfoPanelHeight As Integer
            Public Shared LyricsPanelHeight As Integer
            Public Shared ArtistBioHeight As Integer
            Public Shared PlayingTracksPanelHeight As Integer
            Public Shared RightPanelSplitterAdjustment As Double
            Public Shared RightPanelPlayingTracksEnabled As Boolean
            Public Shared RightPanelLyricsEnabled As Boolean
            Public Shared RightPanelArtistBioEnabled As Boolean
            Public Shared ShowUpcomingTracks As Boolean

            Public Shared Sub Load(ByVal appSettings As ApplicationSettings)

                ' Built from four subkeys; Save writes Location and Size whole.
                Bounds = New Rectangle(appSettings.GetInteger("FormCompactCustomLayoutPos.X"), appSettings.GetInteger("FormCompactCustomLayoutPos.Y"), appSettings.GetInteger("FormCompactCustomLayoutSize.Width"), appSettings.GetInteger("FormCompactCustomLayoutSize.Height"))
                RightPanelSplitterAdjustment = appSettings.GetDouble("CompactSplitterAdjustment")
                ApplicationOpacity = appSettings.GetDouble("CompactOpacity")
                AlwaysOnTop = appSettings.GetBoolean("WindowAlwaysOnTop")
                ApplicationMinimiseTo = appSettings.GetInteger("CompactMinimiseTo")
                ' Read from CompactShowArtistInBar and written back to it. EffectiveHideCaptionBar
                ' then applies it.
                HideCaptionBar = appSettings.GetBoolean("CompactShowArtistInBar")
                PlayerShowTrackRating = appSettings.GetBoolean("CompactPlayerTrackRating")
                PlayerShowLoveRating = appSettings.GetBoolean("CompactPlayerLoveRating")
                ' Converts implicitly from the stored integer.
                ProgressBarType = appSettings.GetInteger("CompactProgressBarType")
                ' None and SlimAbove are replaced by SlimMiddle on load, so the compact player
                ' never holds either value after Load.
                If ProgressBarType = MusicBee.ProgressBarType.None OrElse ProgressBarType = MusicBee.ProgressBarType.SlimAbove Then ProgressBarType = MusicBee.ProgressBarType.SlimMiddle
                RightPanelPlayingTracksEnabled = appSettings.GetBoolean("CompactShowNowPlaying")
                RightPanelLyricsEnabled = appSettings.GetBoolean("CompactShowLyrics")
                RightPanelArtistBioEnabled = appSettings.GetBoolean("CompactShowArtistBio")
                ' Always true after Load, and not saved.
                Layout.ShowTrackDetails = True

                ' On first run and on upgrade a fixed layout is built. ShowPlayingTrackText and
                ' the four panel heights are read only on the other path, so here they keep their
                ' current values.
                If UserConfiguration.IsFirstInitialisation OrElse UserConfiguration.IsV25Upgrade Then
                    ' Compared with NowPlayingPanel's fixed layout, this one turns the visualiser
                    ' on and overlays the controls on the picture. It leaves MainPanelElement,
                    ' RightMainPanelElement and PlaylistFeatureListType untouched.
                    Layout.Feature = NowPlayingFeatureType.ArtistPicture
                    Layout.ShowVisualiser = True
                    Layout.AlbumCoverSize = PictureSize.Medium
                    Layout.ListType = MediaListType.TrackDetail
                    Layout.LeftMainPanelElement = ControlClassId.Control
                    Layout.RightSidebarElement = ControlClassId.PlayingTracks
                    ' A new TrackDetailOptions replaces the old one, dropping line settings from
                    ' any previous load.
                    Layout.TrackDetails = New TrackDetailOptions
                    Layout.TrackDetails.Line(0) = {New NamingRule(TagCode.Title)}
                    Layout.TrackDetails.Line(1) = {New NamingRule(TagCode.Artist)}
                    Layout.TrackDetails.Line(2) = {New NamingRule(TagCode.StatusAlert)}
                    For i As Integer = 3 To Layout.TrackDetails.Line.Length - 1
                        Layout.TrackDetails.Line(i) = {}
                    Next
                    Dim baseFont As Font = If(GuiSettings.DefaultFont Is Nothing, SystemFonts.MessageBoxFont, GuiSettings.DefaultFont)
                    ' The same font sizes as the now playing default: with a 9 pt base, 10.5 pt,
                    ' 8.25 pt bold and 8.25 pt.
                    Layout.TrackDetails.LineFont(0) = New Font(baseFont.FontFamily, baseFont.SizeInPoints + 1.5F)
                    Layout.TrackDetails.LineFont(1) = New Font(baseFont.FontFamily, baseFont.SizeInPoints - 0.75F, FontStyle.Bold)
                    Layout.TrackDetails.LineFont(2) = New Font(baseFont.FontFamily, baseFont.SizeInPoints - 0.75F)
                    Layout.TrackDetails.Contrast(0) = 70
                    Layout.TrackDetails.Contrast(1) = 100
                    Layout.TrackDetails.Contrast(2) = 70
                    Layout.TrackDetails.Contrast(3) = 70
                    Layout.TrackDetails.LineSpan(0) = 1
                    Layout.TrackDetails.LineSpan(1) = 1
                    Layout.TrackDetails.LineSpan(2) = 1
                    Layout.TrackDetails.LineSpan(3) = 1
                    ' Rating and file properties are switched off in the compact default.
                    Layout.TrackDetails.ShowTrackRating = False
                    Layout.TrackDetails.ShowFileProperties = False
                    Layout.OverlayControlsOnPicture = True
                Else
                    ' Layout values convert implicitly from their integer keys, whereas
                    ' NowPlayingPanel uses CType.
                    Layout.Feature = appSettings.GetInteger("CP_BackFeature")
                    Layout.TheatreMode = appSettings.GetString("CP_TheatMode")
                    Layout.ShowVisualiser = appSettings.GetBoolean("CP_Visualiser")
                    Layout.AlbumCoverSize = appSettings.GetInteger("CP_CoverSize")
                    Layout.ListType = appSettings.GetInteger("CP_ListTyp")
                    Layout.LeftMainPanelElement = appSettings.GetInteger("CP_LeftMain")
                    Layout.MainPanelElement = appSettings.GetInteger("CP_Main")
                    Layout.RightSidebarElement = appSettings.GetInteger("CP_RightSbar")
                    Layout.OverlayControlsOnPicture = appSettings.GetBoolean("CP_ControlsOverly")
                    ' Uses the CP3_ prefix with the shifted prompt and rule keys.
                    LoadTrackInfoLayoutSettings(appSettings, Layout.TrackDetails, "CP3_", False)
                    ShowPlayingTrackText = appSettings.GetBoolean("CP_ShowTrackText")
                    TrackInfoPanelHeight = appSettings.GetInteger("CP_TrackInfoHeight")
                    LyricsPanelHeight = appSettings.GetInteger("CP_LyricsHeight")
                    ArtistBioHeight = appSettings.GetInteger("CP_ArtistBioHeight")
                    PlayingTracksPanelHeight = appSettings.GetInteger("CP_PlayTracksHeight")
                End If
                ' Read on both paths, with False passed to GetFields. Save writes it under
                ' CP_SidebarFields.
                TrackDetailFields = appSettings.GetFields("CP_SidebarFields.MediaField", False)
                ' Set on every load and not saved.
                Layout.TrackDetails.ExtraLinePadding = True
                ShowUpcomingTracks = appSettings.GetBoolean("CP_ShowUpcomingTracks")

            End Sub

            ''' <summary>
            ''' Writes every compact key, including the layout and the CP3_ lines. ShowTrackDetails
            ''' and ExtraLinePadding are not written.
            ''' </summary>
            Public Shared Sub Save(ByVal writer As XmlStreamWriter)

                writer.WriteValue("FormCompactCustomLayoutPos", Bounds.Location)
                writer.WriteValue("FormCompactCustomLayoutSize", Bounds.Size)
                writer.WriteValue("CompactSplitterAdjustment", RightPanelSplitterAdjustment)
                writer.WriteValue("CompactOpacity", ApplicationOpacity)
                writer.WriteValue("WindowAlwaysOnTop", AlwaysOnTop)
                writer.WriteValue("CompactMinimiseTo", ApplicationMinimiseTo)
                writer.WriteValue("CompactShowArtistInBar", HideCaptionBar)
                writer.WriteValue("CompactPlayerTrackRating", PlayerShowTrackRating)
                writer.WriteValue("CompactPlayerLoveRating", PlayerShowLoveRating)
                ' Written as its integer value.
                writer.WriteValue("CompactProgressBarType", CInt(ProgressBarType))
                writer.WriteValue("CP_BackFeature", Layout.Feature)
                writer.WriteValue("CP_TheatMode", Layout.TheatreMode)
                writer.WriteValue("CP_Visualiser", Layout.ShowVisualiser)
                writer.WriteValue("CP_CoverSize", Layout.AlbumCoverSize)
                writer.WriteValue("CP_ListTyp", Layout.ListType)
                writer.WriteValue("CP_LeftMain", Layout.LeftMainPanelElement)
                writer.WriteValue("CP_Main", Layout.MainPanelElement)
                writer.WriteValue("CP_RightSbar", Layout.RightSidebarElement)
                writer.WriteValue("CompactShowNowPlaying", RightPanelPlayingTracksEnabled)
                writer.WriteValue("CompactShowLyrics", RightPanelLyricsEnabled)
                writer.WriteValue("CompactShowArtistBio", RightPanelArtistBioEnabled)
                writer.WriteValue("CP_ControlsOverly", Layout.OverlayControlsOnPicture)
                writer.WriteValue("CP_SidebarFields", TrackDetailFields)
                SaveTrackInfoLayoutSettings(writer, Layout.TrackDetails, "CP3_", False)
                writer.WriteValue("CP_ShowTrackText", ShowPlayingTrackText)
                writer.WriteValue("CP_TrackInfoHeight", TrackInfoPanelHeight)
                writer.WriteValue("CP_LyricsHeight", LyricsPanelHeight)
                writer.WriteValue("CP_ArtistBioHeight", ArtistBioHeight)
                writer.WriteValue("CP_PlayTracksHeight", PlayingTracksPanelHeight)
                writer.WriteValue("CP_ShowUpcomingTracks", ShowUpcomingTracks)

            End Sub

            ''' <summary>
            ''' The stored hide flag applies only outside the Playlist and Theatre Mode features.
            ''' </summary>
            Public Shared ReadOnly Property EffectiveHideCaptionBar As Boolean
                Get
                    ' Example: with HideCaptionBar True and Feature set to Playlist, this returns
                    ' False.
                    Return HideCaptionBar AndAlso Layout.Feature <> NowPlayingFeatureType.Playlist AndAlso Layout.Feature <> NowPlayingFeatureType.TheatreMode
                End Get
            End Property

        End Class

        ''' <summary>
        ''' Main player settings: progress bar, text font, scrolling and format, button style, and
        ''' what the player shows.
        ''' </summary>
        Public Class MainPlayer

            Public Shared TrackTextFont As Font
            ''' <summary>
            ''' Also the value that MiniPlayer.TextScroll reads and writes.
            ''' </summary>
            Public Shared TextScroll As Boolean
            Public Shared TextFormat As NamingConvention
            Public Shared ProgressType As ProgressBarType
            Public Shared EnlargeProgressBar As Boolean
            Public Shared UseMetroButtons As Boolean
            Public Shared ShowAlbumCover As Boolean
            Public Shared ShowRating As Boolean
            Public Shared ShowLoveRating As Boolean
            Public Shared ShowVisualiser As Boolean

            Public Shared Sub Load(ByVal appSettings As ApplicationSettings)

                ' Converted with CType. EffectiveProgressBarType may report Custom in its place.
                ProgressType = CType(appSettings.GetInteger("MP_ProgBarType"), ProgressBarType)
                TrackTextFont = appSettings.GetFont("FormNowPlayingPlayerFont")
                TextScroll = appSettings.GetBoolean("FormNowPlayingTextScroll")
                ' The rules are wrapped in a NamingConvention. Save writes its Rules under the key
                ' without the .NamingRule suffix.
                TextFormat = New NamingConvention(appSettings.GetNamingRules("FormNowPlayingTextFormat.NamingRule"))
                EnlargeProgressBar = appSettings.GetBoolean("FormPlayerEnlargeProgressBar")
                UseMetroButtons = appSettings.GetBoolean("MP_MetroButtons")
                ShowAlbumCover = appSettings.GetBoolean("MP_ShowAlbum")
                ' Stored inverted: the key records hiding the rating.
                ShowRating = Not appSettings.GetBoolean("FormNowPlayingHideRating")
                ShowLoveRating = appSettings.GetBoolean("FormNowPlayingShowLoveRating")
                ShowVisualiser = appSettings.GetBoolean("FormPlayerShowFft")

            End Sub

            Public Shared Sub Save(ByVal writer As XmlStreamWriter)

                writer.WriteValue("MP_ProgBarType", ProgressType)
                writer.WriteValue("FormNowPlayingPlayerFont", TrackTextFont)
                writer.WriteValue("FormNowPlayingTextScroll", TextScroll)
                writer.WriteValue("FormNowPlayingTextFormat", TextFormat.Rules)
                writer.WriteValue("FormPlayerEnlargeProgressBar", EnlargeProgressBar)
                writer.WriteValue("MP_MetroButtons", UseMetroButtons)
                writer.WriteValue("MP_ShowAlbum", ShowAlbumCover)
                writer.WriteValue("FormNowPlayingHideRating", Not ShowRating)
                writer.WriteValue("FormNowPlayingShowLoveRating", ShowLoveRating)
                writer.WriteValue("FormPlayerShowFft", ShowVisualiser)

            End Sub

            ''' <summary>
            ''' The standard player layout keeps the stored type. A custom skin keeps it only when
            ''' it is WaveBar and the skin offers a wave bar; every other combination uses Custom.
            ''' </summary>
            Public Shared ReadOnly Property EffectiveProgressBarType As ProgressBarType
                Get
                    ' Example: a custom skin without a wave bar and a stored WaveBar type gives
                    ' Custom.
                    Return If(CurrentTheme.IsStandardPlayerLayout OrElse (CurrentTheme.IsCustomSkinWaveBarAvailable AndAlso ProgressType = ProgressBarType.WaveBar), ProgressType, ProgressBarType.Custom) 'Revert to Custom progress bar if no wavebar
                End Get
            End Property

        End Class

        ''' <summary>
        ''' Sidebar player display options.
        ''' </summary>
        Public Class SideBarPlayer

            Public Shared HideProgressBar As Boolean
            Public Shared ShowTrackText As Boolean
            Public Shared ShowPlayDuration As Boolean
            Public Shared ShowAllControls As Boolean

            Public Shared Sub Load(ByVal appSettings As ApplicationSettings)

                HideProgressBar = appSettings.GetBoolean("PlayerSidebarPlayerHidePB")
                ' Stored inverted: the key records hiding the text, and Save writes the negation.
                ShowTrackText = Not appSettings.GetBoolean("SBP_HideText")
                ShowPlayDuration = appSettings.GetBoolean("SBP_ShowPlayDur")
                ShowAllControls = appSettings.GetBoolean("PlayerSidebarPlayerShowAll2")

            End Sub

            Public Shared Sub Save(ByVal writer As XmlStreamWriter)

                writer.WriteValue("PlayerSidebarPlayerHidePB", HideProgressBar)
                writer.WriteValue("SBP_HideText", Not ShowTrackText)
                writer.WriteValue("SBP_ShowPlayDur", ShowPlayDuration)
                writer.WriteValue("PlayerSidebarPlayerShowAll2", ShowAllControls)

            End Sub

        End Class

        ''' <summary>
        ''' Mini player dock, top-most and layout options, four field lines with font and contrast,
        ''' and display flags. TextScroll is shared with MainPlayer.
        ''' </summary>
        Public Class MiniPlayer

            Public Shared Dock As DockStyle
            Public Shared TopMost As Boolean
            Public Shared WideLayoutFloating As Boolean
            Public Shared WideLayoutWhenDocked As Boolean
            Public Shared HideInTaskbar As Boolean
            Public Shared NarrowLayoutFont As Font
            Public Shared ShowRating As Boolean
            Public Shared ShowLastFmLove As Boolean
            Public Shared ShowVisualiser As Boolean
            Public Shared PlaylistLayout As MediaListType
            Public Shared ShowUpcomingTracks As Boolean
            ''' <summary>
            ''' Four slots, 0 to 3, saved under indexed keys.
            ''' </summary>
            Public Shared Fields(3) As TagCode
            Public Shared Fonts(3) As Font
            Public Shared Contrast(3) As Integer

            Public Shared Sub Load(ByVal appSettings As ApplicationSettings)

                ' Converted with CType. EffectiveNarrowLayout treats DockStyle.None as floating.
                Dock = CType(appSettings.GetInteger("PlayerMiniPlayerDock"), DockStyle)
                TopMost = appSettings.GetBoolean("PlayerMiniPlayerTopMost")
                WideLayoutFloating = appSettings.GetBoolean("PlayerMiniPlayerMod")
                WideLayoutWhenDocked = appSettings.GetBoolean("Mini_WideWhenDocked")

                For i As Integer = 0 To 3
                    ' The indexed keys MiniPlayerFields, MiniPlayerFonts and MiniPlayerContrast,
                    ' each with the slot number appended.
                    Fields(i) = appSettings.GetTagCode("MiniPlayerFields" & i)
                    Fonts(i) = appSettings.GetFont("MiniPlayerFonts" & i)
                    Contrast(i) = appSettings.GetInteger("MiniPlayerContrast" & i)
                Next
                ' An empty first field is taken to mean no layout was stored. Title and artist are
                ' shown at contrast 100 and 40.
                If Fields(0) = Nothing Then
                    Fields(0) = TagCode.Title
                    Fields(1) = TagCode.Artist
                    Contrast(0) = 100
                    Contrast(1) = 40
                End If

                ShowRating = appSettings.GetBoolean("PlayerMiniPlayerShowRatings")
                ShowLastFmLove = appSettings.GetBoolean("PlayerMiniPlayerShowLastFmLove")
                ShowVisualiser = appSettings.GetBoolean("PlayerMiniPlayerShowSpectrum")
                NarrowLayoutFont = appSettings.GetFont("LayoutMiniPlayerFont")
                HideInTaskbar = appSettings.GetBoolean("PlayerMiniPlayerHideTaskbar")
                ' The MP_ prefix is also used by MainPanel and MainPlayer keys. The names stay
                ' distinct, so a new key must not reuse one of theirs.
                PlaylistLayout = appSettings.GetInteger("MP_PlaylistType")
                ShowUpcomingTracks = appSettings.GetBoolean("MP_ShowUpcomingTracks")

            End Sub

            ''' <summary>
            ''' Writes the four field lines even when they are the defaults Load filled in.
            ''' </summary>
            Public Shared Sub Save(ByVal writer As XmlStreamWriter)

                writer.WriteValue("PlayerMiniPlayerDock", Dock)
                writer.WriteValue("PlayerMiniPlayerTopMost", TopMost)
                writer.WriteValue("PlayerMiniPlayerMod", WideLayoutFloating)
                writer.WriteValue("Mini_WideWhenDocked", WideLayoutWhenDocked)
                For i As Integer = 0 To 3
                    writer.WriteValue("MiniPlayerFields" & i, Fields(i))
                    writer.WriteValue("MiniPlayerFonts" & i, Fonts(i))
                    writer.WriteValue("MiniPlayerContrast" & i, Contrast(i))
                Next
                writer.WriteValue("PlayerMiniPlayerShowRatings", ShowRating)
                writer.WriteValue("PlayerMiniPlayerShowLastFmLove", ShowLastFmLove)
                writer.WriteValue("PlayerMiniPlayerShowSpectrum", ShowVisualiser)
                writer.WriteValue("LayoutMiniPlayerFont", NarrowLayoutFont)
                writer.WriteValue("PlayerMiniPlayerHideTaskbar", HideInTaskbar)
                writer.WriteValue("MP_PlaylistType", PlaylistLayout)
                writer.WriteValue("MP_ShowUpcomingTracks", ShowUpcomingTracks)

            End Sub

            ''' <summary>
            ''' When floating, with no dock, WideLayoutFloating decides the layout; when docked,
            ''' WideLayoutWhenDocked decides. The narrow layout is the opposite of whichever flag
            ''' applies.
            ''' </summary>
            Public Shared ReadOnly Property EffectiveNarrowLayout As Boolean
                Get
                    Return Not If(Dock = DockStyle.None, WideLayoutFloating, WideLayoutWhenDocked)
                End Get
            End Property

            ''' <summary>
            ''' Shares MainPlayer.TextScroll; the mini player has no key of its own for this value.
            ''' </summary>
            Public Shared Property TextScroll As Boolean
                Get
                    ' Reads MainPlayer's field directly, so MainPlayer.Load and Save govern its
                    ' stored value.
                    Return MainPlayer.TextScroll
                End Get
                Set(ByVal value As Boolean)
                    MainPlayer.TextScroll = value
                End Set
            End Property

        End Class

        ''' <summary>
        ''' Taskbar thumbnail player buttons and preview options.
        ''' </summary>
        Public Class ThumbPlayer

            Public Shared ShowStopButton As Boolean
            Public Shared ShowRatingButtons As Boolean
            Public Shared ShowLastFmLoveButton As Boolean
            Public Shared ShowVolumeButtons As Boolean
            Public Shared ShowMuteButton As Boolean
            Public Shared ShowShuffleButton As Boolean
            Public Shared ShowArtworkOnly As Boolean
            Public Shared ShowPlayingTrack As Boolean

            Public Shared Sub Load(ByVal appSettings As ApplicationSettings)

                ShowStopButton = appSettings.GetBoolean("ThumbPlayerShowStopButton")
                ShowRatingButtons = appSettings.GetBoolean("ThumbPlayerShowRatingButtons")
                ShowLastFmLoveButton = appSettings.GetBoolean("ThumbPlayerShowLastFmLoveButton")
                ShowVolumeButtons = appSettings.GetBoolean("ThumbPlayerShowVolumeButtons")
                ShowMuteButton = appSettings.GetBoolean("ThumbPlayerShowMuteButton")
                ShowShuffleButton = appSettings.GetBoolean("ThumbPlayerShowShuffleButton")
                ShowArtworkOnly = appSettings.GetBoolean("ThumbPlayerShowArtworkOnly")
                ' Stored inverted: the key records disabling the taskbar preview.
                ShowPlayingTrack = Not appSettings.GetBoolean("GUI_DisableTaskbarPreview")

            End Sub

            Public Shared Sub Save(ByVal writer As XmlStreamWriter)

                writer.WriteValue("ThumbPlayerShowStopButton", ShowStopButton)
                writer.WriteValue("ThumbPlayerShowRatingButtons", ShowRatingButtons)
                writer.WriteValue("ThumbPlayerShowLastFmLoveButton", ShowLastFmLoveButton)
                writer.WriteValue("ThumbPlayerShowVolumeButtons", ShowVolumeButtons)
                writer.WriteValue("ThumbPlayerShowMuteButton", ShowMuteButton)
                writer.WriteValue("ThumbPlayerShowShuffleButton", ShowShuffleButton)
                writer.WriteValue("ThumbPlayerShowArtworkOnly", ShowArtworkOnly)
                writer.WriteValue("GUI_DisableTaskbarPreview", Not ShowPlayingTrack)

            End Sub

        End Class

        ''' <summary>
        ''' Popup window bounds, opacity, six text lines and their fonts.
        ''' </summary>
        Public Class PopupNotification

            Public Shared Bounds As Rectangle
            Public Shared Opacity As Double
            Public Shared ShowTrackPosition As Boolean
            Public Shared ShowTrackRating As Boolean
            Public Shared ShowLastFmLove As Boolean
            ''' <summary>
            ''' Six slots: slot 0 is always FileDuration, slots 1 to 4 hold stored lines, and slot 5
            ''' is FileFormat or None.
            ''' </summary>
            Public Shared Lines(5) As TagCode
            Public Shared Fonts(5) As Font

            Public Shared Sub Load(ByVal appSettings As ApplicationSettings)

                ' Built from four subkeys; Save writes Location and Size whole.
                Bounds = New Rectangle(appSettings.GetInteger("FormNotificationLocation.X"), appSettings.GetInteger("FormNotificationLocation.Y"), appSettings.GetInteger("NotifyLayoutSize.Width"), appSettings.GetInteger("NotifyLayoutSize.Height"))
                Opacity = appSettings.GetDouble("PlayerPopupOpacity")
                ShowTrackPosition = appSettings.GetBoolean("NotifyShowPosition")
                ' A fresh array on each load, so values left in any slot by other code are
                ' replaced.
                Lines = New TagCode(5) {}
                ' Set on every load and never written by Save.
                Lines(0) = TagCode.FileDuration
                ' On first run the four lines get fixed defaults, and the stored line keys are not
                ' read.
                If UserConfiguration.IsFirstInitialisation Then
                    Lines(1) = TagCode.Title
                    Lines(2) = TagCode.Artist
                    Lines(3) = TagCode.AlbumAndYear
                    Lines(4) = TagCode.None
                Else
                    ' Keys NotifyLayoutLine1 to NotifyLayoutLine4 fill slots 1 to 4.
                    For i As Integer = 1 To 4
                        Lines(i) = appSettings.GetTagCode("NotifyLayoutLine" & i)
                    Next
                End If
                ' Slot 5 is encoded as a boolean: true gives FileFormat, and false gives None.
                Lines(5) = If(appSettings.GetBoolean("NotifyLayoutShowFileProperties"), TagCode.FileFormat, TagCode.None)
                ShowTrackRating = appSettings.GetBoolean("NotifyShowTrackRating")
                ShowLastFmLove = appSettings.GetBoolean("NotifyShowLastFmLove")
                ' Fonts 0 to 4 use indexed keys, and font 5 has a key of its own.
                Fonts = New Font(5) {}
                ' Slots 0 to 4 read NotifyLayoutFont0 to NotifyLayoutFont4.
                For i As Integer = 0 To 4
                    Fonts(i) = appSettings.GetFont("NotifyLayoutFont" & i)
                Next
                Fonts(5) = appSettings.GetFont("NotifyLayoutFontProperties")

            End Sub

            Public Shared Sub Save(ByVal writer As XmlStreamWriter)

                writer.WriteValue("FormNotificationLocation", Bounds.Location)
                writer.WriteValue("NotifyLayoutSize", Bounds.Size)
                writer.WriteValue("PlayerPopupOpacity", Opacity)
                writer.WriteValue("NotifyShowPosition", ShowTrackPosition)
                For i As Integer = 1 To 4
                    writer.WriteValue("NotifyLayoutLine" & i, Lines(i))
                Next
                ' True only when slot 5 is exactly FileFormat. Any other field in slot 5 is saved
                ' as false and reloads as None.
                writer.WriteValue("NotifyLayoutShowFileProperties", Lines(5) = TagCode.FileFormat)
                writer.WriteValue("NotifyShowTrackRating", ShowTrackRating)
                writer.WriteValue("NotifyShowLastFmLove", ShowLastFmLove)
                For i As Integer = 0 To 4
                    writer.WriteValue("NotifyLayoutFont" & i, Fonts(i))
                Next
                writer.WriteValue("NotifyLayoutFontProperties", Fonts(5))

            End Sub

        End Class

        ''' <summary>
        ''' Status bar flags: flip buttons, summary statistics, rounding and play time remaining.
        ''' </summary>
        Public Class StatusBar

            Public Shared ShowPanelFlipButtons As Boolean
            Public Shared ShowSummaryStatistics As Boolean
            Public Shared ShowPlayTimeRemaining As Boolean
            Public Shared SummaryInfoRounded As Boolean

            Public Shared Sub Load(ByVal appSettings As ApplicationSettings)

                ShowPanelFlipButtons = appSettings.GetBoolean("ShowPanelFlipButtons")
                ShowSummaryStatistics = appSettings.GetBoolean("SB_ShowStats")
                ' Rounding keeps the older NavigatorSummaryInfoRounded key name.
                SummaryInfoRounded = appSettings.GetBoolean("NavigatorSummaryInfoRounded")
                ShowPlayTimeRemaining = appSettings.GetBoolean("ShowPlayTimeRemaining")

            End Sub

            Public Shared Sub Save(ByVal writer As XmlStreamWriter)

                writer.WriteValue("ShowPanelFlipButtons", ShowPanelFlipButtons)
                writer.WriteValue("SB_ShowStats", ShowSummaryStatistics)
                writer.WriteValue("NavigatorSummaryInfoRounded", SummaryInfoRounded)
                writer.WriteValue("ShowPlayTimeRemaining", ShowPlayTimeRemaining)

            End Sub

        End Class

        ''' <summary>
        ''' The signature of the panel state lambda in MainForm.Load.
        ''' </summary>
        Private Delegate Function GetPanelDisplayStateDelegate(ByVal group As List(Of XmlField), ByVal key As String, ByVal panelSide As Side) As PanelDisplayState

    End Class

End Namespace
