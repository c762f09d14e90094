' Loads and saves the application's layout and panel settings as named elements, reading through a
' SettingsReader and writing through an XmlSettingsWriter. LoadAll and SaveAll visit the nested
' settings classes in one fixed order, and PanelLayoutSettings in turn drives most panel-level
' classes. ContentLayoutSettings owns the per-slot panel layout arrays and the per-kind view
' columns that other classes read. Nearly all state sits in shared fields, so one load fills
' global settings that the rest of the program reads directly. Many loaders branch on
' SettingsLoader.NeedsSetup or RecoveredFromBackup to build defaults or read alternative keys, and
' a SaveFlags value limits how much of each class a pass touches.
Imports ContentLayout = MusicBee.ContentLayout
Imports TagCode = MusicBee.Media.TagCode

Partial Friend NotInheritable Class SettingsHub
    ''' <summary>
    ''' Two instances of one per-instance settings class. PanelLayoutSettings loads the primary with
    ''' an empty key suffix and the secondary with suffix "2", so the two never write to the same
    ''' keys.
    ''' </summary>
    Public Shared ReadOnly PrimaryTrackInfoPanel As New TrackInfoPanelSettings
    Public Shared ReadOnly SecondaryTrackInfoPanel As New TrackInfoPanelSettings
    ''' <summary>
    ''' Fixed once when the type initialises: 250 when the primary screen is narrower than 1600
    ''' scaled units, otherwise 285. Callers pass it through DisplayScale.ScaleValue again before
    ''' using it as a width.
    ''' </summary>
    Private Shared ReadOnly ThumbBrowserDefaultWidth As Integer = If(Screen.PrimaryScreen.Bounds.Width < DisplayScale.ScaleValue(1600), 250, 285)

    ''' <summary>
    ''' Reads every section in a fixed order that later sections depend on.
    ''' ContentLayoutSettings.LoadLayout must run before MainFormSettings.Load, which derives
    ''' HasHeaderBarSearch from the header-bar layout. MainFormSettings.Load runs before
    ''' PanelLayoutSettings.Load, so LibraryExplorerSettings can use window bounds already read on a
    ''' Full pass when it converts a recovered file.
    ''' </summary>
    Public Shared Sub LoadAll(reader As SettingsReader, flags As SaveFlags)
        ' The general Settings block is loaded here only on a Layout pass; other flag values leave
        ' it untouched through this method.
        If flags = SaveFlags.Layout Then
            Settings.LoadSettings(reader, SaveFlags.Layout)
        End If
        ContentLayoutSettings.LoadLayout(reader)
        MainFormSettings.Load(reader, flags)
        PanelLayoutSettings.Load(reader, flags)
        RadioPanelSettings.Load(reader)
        SubscriptionsPanelSettings.Load(reader)
        MusicExplorerSettings.Load(reader)
        CompactPlayerSettings.Load(reader)
        MiniPlayerSettings.Load(reader)
        ThumbPlayerSettings.Load(reader)
        PlayerControlSettings.Load(reader)
        NowPlayingSettings.Load(reader)
        PlaylistManagerSettings.Load(reader)
        NowPlayingAssistantSettings.Load(reader)
        NotificationSettings.Load(reader)
        StatusBarSettings.Load(reader)
    End Sub

    ''' <summary>
    ''' Writes the same sections in the same order as LoadAll, so every Save has a matching Load; a
    ''' section added to one list must be added to the other in the same place.
    ''' </summary>
    Public Shared Sub SaveAll(writer As XmlSettingsWriter, flags As SaveFlags)
        If flags = SaveFlags.Layout Then
            Settings.SaveSettings(writer, SaveFlags.Layout)
        End If
        ContentLayoutSettings.SaveLayout(writer)
        MainFormSettings.Save(writer, flags)
        PanelLayoutSettings.Save(writer, flags)
        RadioPanelSettings.Save(writer)
        SubscriptionsPanelSettings.Save(writer)
        MusicExplorerSettings.Save(writer)
        CompactPlayerSettings.Save(writer)
        MiniPlayerSettings.Save(writer)
        ThumbPlayerSettings.Save(writer)
        PlayerControlSettings.Save(writer)
        NowPlayingSettings.Save(writer)
        PlaylistManagerSettings.Save(writer)
        NowPlayingAssistantSettings.Save(writer)
        NotificationSettings.Save(writer)
        StatusBarSettings.Save(writer)
    End Sub

    ''' <summary>
    ''' Reads seven text sections plus three extra column widths into a FontSettings, building each
    ''' key from the prefix, a name and a suffix. Sections 0 and 1 use suffixes "0a" and "0b" and
    ''' the rest use i−1, so i=2 gives "1" and i=6 gives "5"; the TrackInfoMax, SplitTags, LineFont
    ''' and Contrast keys use the plain index i instead. Called with "NP3_", "CP3_" and
    ''' "FormNowPlaying" plus a panel suffix.
    ''' </summary>
    Private Shared Sub LoadTrackInfoSettings(reader As SettingsReader, options As FontSettings, prefix As String)
        Dim suffix As String
        For i = 0 To 6
            Select Case i
                Case 0
                    suffix = "0a"
                Case 1
                    suffix = "0b"
                Case Else
                    suffix = (i - 1).ToString
            End Select
            options._sectionNames(i) = reader.znw(prefix & "PromptLine" & suffix)
            options._sectionItems(i) = reader.zop(prefix & "TrackInfoLine" & suffix & ".NamingRule")
            ' A section with neither prompt text nor a naming rule counts as empty: row height 1,
            ' no font and zero width. Its remaining keys are not read, so its _sectionEnabled
            ' entry keeps whatever it held before.
            If String.IsNullOrEmpty(options._sectionNames(i)) AndAlso options._sectionItems(i).Length = 0 Then
                options._rowHeights(i) = 1
                options._sectionFonts(i) = Nothing
                options._columnWidths(i) = 0
            Else
                options._rowHeights(i) = reader.zob(prefix & "TrackInfoMax" & i)
                ' Heights below 1 are raised to 1, so a zero or negative stored value never
                ' produces a zero-height row.
                If options._rowHeights(i) <= 0 Then options._rowHeights(i) = 1
                options._sectionEnabled(i) = reader.zny(prefix & "SplitTags" & i)
                ' A font that cannot be read leaves the earlier _sectionFonts entry in place
                ' instead of aborting the whole load.
                Try
                    options._sectionFonts(i) = reader.zog(prefix & "LineFont" & i)
                Catch
                End Try
                options._columnWidths(i) = reader.zob(prefix & "Contrast" & i)
            End If
        Next
        ' Indices 7 to 9 exist only as column widths; they carry no text, font, split flag or
        ' height.
        For i = 7 To 9
            options._columnWidths(i) = reader.zob(prefix & "Contrast" & i)
        Next
        ' The five flags are stored under keys unrelated to the field names, so this pairing must
        ' match SaveTrackInfoSettings exactly or values swap on the next load.
        options._useCustomAlbum = reader.zny(prefix & "TrackRating")
        options._useCustomTrack = reader.zny(prefix & "TrackLove")
        options._useCustomArtist = reader.zny(prefix & "PDF")
        options._useCustomHeader = reader.zny(prefix & "TrackUrl")
        options._useCustomFooter = reader.zny(prefix & "TrackInfoExtended")
    End Sub

    ''' <summary>
    ''' Mirror of LoadTrackInfoSettings, using the same "0a", "0b", i−1 suffix scheme for the text
    ''' keys and plain i for the rest.
    ''' </summary>
    Private Shared Sub SaveTrackInfoSettings(writer As XmlSettingsWriter, options As FontSettings, prefix As String)
        Dim suffix As String
        For i = 0 To 6
            Select Case i
                Case 0
                    suffix = "0a"
                Case 1
                    suffix = "0b"
                Case Else
                    suffix = (i - 1).ToString
            End Select
            writer.WriteElement(prefix & "PromptLine" & suffix, options._sectionNames(i))
            writer.WriteElement(prefix & "TrackInfoLine" & suffix, options._sectionItems(i))
            ' SplitTags is written only when true and Contrast only when nonzero, so false flags
            ' and zero widths leave no element in the file.
            If options._sectionEnabled(i) Then writer.WriteElement(prefix & "SplitTags" & i, True)
            writer.WriteElement(prefix & "LineFont" & i, options._sectionFonts(i))
            If options._columnWidths(i) <> 0 Then writer.WriteElement(prefix & "Contrast" & i, options._columnWidths(i))
            writer.WriteElement(prefix & "TrackInfoMax" & i, options._rowHeights(i))
        Next
        For i = 7 To 9
            If options._columnWidths(i) <> 0 Then writer.WriteElement(prefix & "Contrast" & i, options._columnWidths(i))
        Next
        writer.WriteElement(prefix & "TrackRating", options._useCustomAlbum)
        writer.WriteElement(prefix & "TrackLove", options._useCustomTrack)
        writer.WriteElement(prefix & "PDF", options._useCustomArtist)
        writer.WriteElement(prefix & "TrackUrl", options._useCustomHeader)
        writer.WriteElement(prefix & "TrackInfoExtended", options._useCustomFooter)
    End Sub

    ''' <summary>
    ''' Subscriptions panel sizes, filter text and sort choice as shared fields; Load clamps the two
    ''' sizes and Save writes everything back as held.
    ''' </summary>
    Public NotInheritable Class SubscriptionsPanelSettings
        Public Shared FoldersHeight As Integer
        Public Shared FoldersState As String
        Public Shared SubscriptionsFilter As String
        Public Shared ShowSubscriptionArtwork As Boolean
        Public Shared SubscriptionsSort As EpisodeFilter
        Public Shared SubscriptionsBrowserWidth As Integer
        Public Shared ShowUnplayed As Boolean
        Public Shared PodcastInfoHeight As Integer

        Public Shared Sub Load(reader As SettingsReader)
            FoldersHeight = reader.zob("PP_FoldersHeight")
            FoldersState = reader.znw("PP_Folders")
            SubscriptionsFilter = reader.znw("SubscriptionsFilter")
            ' The file stores the inverse, a hide flag, and Save inverts it back the same way.
            ShowSubscriptionArtwork = Not reader.zny("SubscriptionsHideArtwork")
            SubscriptionsBrowserWidth = reader.zob("SubscriptionsBrowserWidth")
            ' Width is held at no less than 150 scaled units, so a stored zero opens the browser
            ' at that minimum.
            If SubscriptionsBrowserWidth < DisplayScale.ScaleValue(150) Then SubscriptionsBrowserWidth = DisplayScale.ScaleValue(150)
            PodcastInfoHeight = reader.zob("PodcastInfoHeight")
            ' Negative heights are clamped to zero.
            If PodcastInfoHeight < 0 Then PodcastInfoHeight = 0
            ShowUnplayed = reader.zny("PP_ShowUnplayed")
            ' The sort is saved as its integer value and cast back to EpisodeFilter here.
            SubscriptionsSort = CType(reader.zob("PP_SubscriptionsFilter"), EpisodeFilter)
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter)
            writer.WriteElement("PP_FoldersHeight", FoldersHeight)
            writer.WriteElement("PP_Folders", FoldersState)
            writer.WriteElement("SubscriptionsFilter", SubscriptionsFilter)
            writer.WriteElement("SubscriptionsHideArtwork", Not ShowSubscriptionArtwork)
            writer.WriteElement("SubscriptionsBrowserWidth", SubscriptionsBrowserWidth)
            writer.WriteElement("PodcastInfoHeight", PodcastInfoHeight)
            writer.WriteElement("PP_ShowUnplayed", ShowUnplayed)
            writer.WriteElement("PP_SubscriptionsFilter", CInt(SubscriptionsSort))
        End Sub

        ''' <summary>
        ''' True only for a positive height, so zero or a negative value counts as no saved height.
        ''' </summary>
        Public Shared Function HasFoldersHeight() As Boolean
            Return FoldersHeight > 0
        End Function
    End Class

    ''' <summary>
    ''' Toolbar height; a stored value below one base unit is replaced by the base unit plus
    ''' ScaleTable(2).
    ''' </summary>
    Public NotInheritable Class ToolbarSettings
        Public Shared Height As Integer

        Public Shared Sub Load(reader As SettingsReader)
            Height = reader.zob("TB_Height")
            If Height < DisplayScale.BaseUnit Then Height = DisplayScale.BaseUnit + DisplayScale.ScaleTable(2)
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter)
            writer.WriteElement("TB_Height", Height)
        End Sub
    End Class

    ''' <summary>
    ''' Shared fixed-size table of 16 tag codes, indices 0 to 15.
    ''' </summary>
    Public NotInheritable Class TagCodeCache
        Public Shared ReadOnly TagCodes(15) As TagCode
    End Class

    ''' <summary>
    ''' Owns the panel layout for each slot and the column layouts for each navigator view kind.
    ''' Each PanelLayouts entry is an ordered array of QueuedItemOptions for one slot, indexed by
    ''' the slot's integer value, and NavigatorViews holds a list view and an album view per kind.
    ''' The nested SavedViewManager reuses the per-layout load and save helpers for saved view
    ''' files.
    ''' </summary>
    Public NotInheritable Class ContentLayoutSettings
        ''' <summary>
        ''' LoadLayout fills index 7 from the key that SaveLayout writes for PanelSlot.HeaderBar,
        ''' index 0 for TopPanel, and so on, and PanelLayoutSettings fills 1 to 5; the load indices
        ''' and the slot values must stay equal for a saved layout to come back in the same slot.
        ''' </summary>
        Public Shared ReadOnly PanelLayouts(11)() As QueuedItemOptions
        ''' <summary>
        ''' Copies taken by ApplyPanelFlags before it reorders PanelLayouts; BuildLayoutString saves
        ''' from these when Settings.ShowOvrAsTab is on, so the file keeps the order before
        ''' reordering.
        ''' </summary>
        Public Shared ReadOnly PanelLayoutsAlternate(11)() As QueuedItemOptions
        Public Shared ReadOnly PanelLayoutsBackup(11)() As QueuedItemOptions
        Public Shared ReadOnly TrackDetailSettings As New RowStyle
        Public Shared ReadOnly AlbumLayoutSettings As New ColumnTemplate
        Public Shared ReadOnly JukeboxSettings As New TagViewSettings
        Public Shared ReadOnly ArtworkSettings As New ColumnSettings
        ''' <summary>
        ''' Navigator layout keys indexed by a fixed view number, 28 entries; LoadLayout fills
        ''' indices 1, 2, 3, 7, 9, 11, 13 and 14.
        ''' </summary>
        Public Shared ReadOnly NavigatorPanels(27) As ContentLayoutKey
        ''' <summary>
        ''' Per-kind view snapshots: column 0 is the list view and column 1 the album view, which
        ''' only kinds read with hasAlbumView receive.
        ''' </summary>
        Public Shared ReadOnly NavigatorViews(27, 1) As LayoutSnapshot
        Public Shared ReadOnly ArtworkGroupings(27) As AlbumSortKey
        ''' <summary>
        ''' Identity map of 46 entries except for the five entries the shared constructor overrides.
        ''' </summary>
        Public Shared ReadOnly PanelIndexMap(45) As Integer
        Public Shared StatusBarVisible As Boolean
        Public Shared PlayerControlDock As PanelPlacement
        Public Shared AltLayoutFlag As Boolean
        Public Shared MainPlayerBelowSidebar As Boolean
        Public Shared ThumbnailBrowserPanel As PanelSlot
        ''' <summary>
        ''' The six slots for which each content layout stores a hide flag under a key ending in the
        ''' slot's integer value.
        ''' </summary>
        Private Shared ReadOnly HideablePanels As PanelSlot() = {PanelSlot.TopPanel, PanelSlot.BottomPanel, PanelSlot.LeftSidebar, PanelSlot.LeftMainPanel, PanelSlot.RightMainPanel, PanelSlot.RightSidebar}

        ''' <summary>
        ''' Starts every index mapped to itself, then overrides five: 18→10, 19→11, 10→18, 8→101 and
        ''' 9→100. Index 11 keeps 11, so both 11 and 19 map to 11.
        ''' </summary>
        Shared Sub New()
            For i = 0 To PanelIndexMap.Length - 1
                PanelIndexMap(i) = i
            Next
            PanelIndexMap(18) = 10
            PanelIndexMap(19) = 11
            PanelIndexMap(10) = 18
            PanelIndexMap(8) = 101
            PanelIndexMap(9) = 100
        End Sub

        ''' <summary>
        ''' Restores the header, top, bottom, floating, compact and now-playing layouts, the
        ''' navigator layout keys, every kind's view columns, the four content-layout blocks and the
        ''' eight sort tables. On setup or recovery the first block builds default layouts from the
        ''' player dock instead of parsing the LC_ keys.
        ''' </summary>
        Public Shared Sub LoadLayout(reader As SettingsReader)
            Dim lastFields As ColumnDefinition() = Nothing
            Dim lastAlbumFields As ColumnDefinition() = Nothing
            Dim showRankColumn As Boolean
            ' Read first because the setup branch below uses it to decide whether the main player
            ' goes in the top or the bottom panel.
            PlayerControlDock = CType(reader.zob("FormPlayerControlDock"), PanelPlacement)
            Dim readNavigatorPanel As NavigatorPanelInvoker
            Dim items As List(Of QueuedItemOptions)
            If SettingsLoader.NeedsSetup OrElse SettingsLoader.RecoveredFromBackup Then
                PanelLayouts(7) = New QueuedItemOptions() {New QueuedItemOptions(PanelKind.Menu), New QueuedItemOptions(PanelKind.NavigationHeaderBar), New QueuedItemOptions(PanelKind.CommandButtons)}
                items = New List(Of QueuedItemOptions)
                ' Exactly one of this line and the PlayerMain line below adds the main player: to
                ' the top panel when docked at the top, otherwise to the bottom panel after the
                ' status bar.
                If PlayerControlDock = PanelPlacement.TopPane Then items.Add(New QueuedItemOptions(PanelKind.PlayerMain))
                PanelLayouts(0) = items.ToArray
                items.Clear()
                items.Add(New QueuedItemOptions(PanelKind.StatusBar))
                If PlayerControlDock <> PanelPlacement.TopPane Then items.Add(New QueuedItemOptions(PanelKind.PlayerMain))
                PanelLayouts(6) = items.ToArray
                PanelLayouts(8) = New QueuedItemOptions() {}
                PanelLayouts(9) = New QueuedItemOptions() {New QueuedItemOptions(PanelKind.PlayerSideBar), New QueuedItemOptions(PanelKind.PlayingTracks), New QueuedItemOptions(PanelKind.Lyrics, True), New QueuedItemOptions(PanelKind.TrackInformation), New QueuedItemOptions(PanelKind.SpectrumVisualiser)}
                PanelLayouts(10) = New QueuedItemOptions() {}
                PanelLayouts(11) = New QueuedItemOptions() {}
            Else
                PanelLayouts(7) = ParseLayoutString(reader.znw("LC_HeaderBar"))
                PanelLayouts(0) = ParseLayoutString(reader.znw("LC_TopPanel"))
                PanelLayouts(6) = ParseLayoutString(reader.znw("LC_BottomPanel"))
                PanelLayouts(8) = ParseLayoutString(reader.znw("LC_Floating"))
                PanelLayouts(9) = ParseLayoutString(reader.znw("LC_Compact"))
                PanelLayouts(11) = ParseLayoutString(reader.znw("LC_NPMainPanel"))
                PanelLayouts(10) = ParseLayoutString(reader.znw("LC_NPSidebar"))
            End If
            ' Empty now-playing layouts, whether from defaults or from empty stored strings, get
            ' fixed content so those slots are never blank.
            If PanelLayouts(11).Length = 0 Then PanelLayouts(11) = New QueuedItemOptions() {New QueuedItemOptions(PanelKind.MainContent)}
            If PanelLayouts(10).Length = 0 Then PanelLayouts(10) = New QueuedItemOptions() {New QueuedItemOptions(PanelKind.TrackInformation), New QueuedItemOptions(PanelKind.Lyrics), New QueuedItemOptions(PanelKind.ArtistBiography, True)}
            ' NowPlayingMainPanel makes the first test in ApplyPanelFlags true for every index, so
            ' this refreshes all twelve alternate copies. Slots 1 to 5 are filled later by
            ' PanelLayoutSettings.Load and can still be Nothing on a first load, which
            ' ApplyPanelFlags skips.
            ApplyPanelFlags(PanelSlot.NowPlayingMainPanel)

            Dim mainLayout As ContentLayout = CType(reader.znz("NavigatorPanelLayout"), ContentLayout)
            NavigatorPanels(1) = New ContentLayoutKey(mainLayout, reader.znw("NavigatorCustomPanel1"))
            Dim audioBooksLayout As ContentLayout = CType(reader.znz("NavigatorPanelAudioBooksLayout"), ContentLayout)
            ' Audiobooks, video and inbox take the main library's layout when their own key yields
            ' ContentLayout.None.
            NavigatorPanels(2) = New ContentLayoutKey(If(audioBooksLayout = ContentLayout.None, mainLayout, audioBooksLayout), reader.znw("NavigatorCustomPanel8"))
            Dim videoLayout As ContentLayout = CType(reader.znz("NavigatorPanelVideoLayout"), ContentLayout)
            NavigatorPanels(3) = New ContentLayoutKey(If(videoLayout = ContentLayout.None, mainLayout, videoLayout), reader.znw("NavigatorCustomPanel9"))
            Dim inboxLayout As ContentLayout = CType(reader.znz("NavigatorPanelInboxLayout"), ContentLayout)
            NavigatorPanels(7) = New ContentLayoutKey(If(inboxLayout = ContentLayout.None, mainLayout, inboxLayout), reader.znw("NavigatorCustomPanel7"))
            NavigatorPanels(13) = New ContentLayoutKey(CType(reader.znz("NavigatorPanelPlaylistsLayout"), ContentLayout), reader.znw("NavigatorCustomPanel2"))
            ' Index 11 always gets a fixed layout value; only its custom panel name comes from the
            ' file, and SaveLayout writes only that name.
            NavigatorPanels(11) = New ContentLayoutKey(CType(3, ContentLayout), reader.znw("NavigatorCustomPanel6"))
            NavigatorPanels(14) = New ContentLayoutKey(CType(reader.znz("NavigatorPanelFoldersLayout"), ContentLayout), reader.znw("NavigatorCustomPanel4"))
            NavigatorPanels(9) = New ContentLayoutKey(CType(reader.znz("NavigatorPanelSearchResultsLayout"), ContentLayout), reader.znw("NavigatorCustomPanel10"))

            showRankColumn = False
            ' The rank column stays off unless znu reports NavigatorShowRank, in which case the
            ' stored flag is inverted.
            If reader.znu("NavigatorShowRank") Then showRankColumn = Not reader.zny("NavigatorShowRank")

            ' Reads one kind's list view and, when hasAlbumView is set, its album view, all under
            ' keys starting with prefix. It also stores the column arrays in the captured
            ' lastFields and lastAlbumFields, which the code after each Invoke tests to fill in
            ' defaults. lastAlbumFields changes only for kinds with an album view, so after a call
            ' with False it still holds the previous kind's value.
            readNavigatorPanel = Sub(kind As PlaylistKind, prefix As String, hasAlbumView As Boolean)
                                     ' A fresh snapshot replaces any earlier one for this kind, so
                                     ' a reload never mixes old and new columns.
                                     Dim view As New LayoutSnapshot(CType(0, ContentLayout))
                                     NavigatorViews(kind, 0) = view
                                     ' The rank option applies only to the playlist kind's column
                                     ' lists.
                                     lastFields = reader.zov(prefix & "Fields.MediaField", kind = PlaylistKind.Playlist AndAlso showRankColumn).ToArray
                                     view.Columns = lastFields
                                     view.SortKeys = reader.zox(prefix & "SortColumns.ColumnSortOrder").ToArray
                                     ' ArtworkGrouping is read for every kind; SaveLayout writes
                                     ' it only when nonzero.
                                     ArtworkGroupings(kind) = CType(reader.zob(prefix & "ArtworkGrouping"), AlbumSortKey)
                                     If hasAlbumView Then
                                         view.ShowHidden = reader.zny(prefix & "ConsolidateAlbums")
                                         view.GroupTag = reader.zoa(prefix & "Grouping")
                                         view.SortState = CType(reader.zob(prefix & "SortOverride"), SortMode)
                                         Dim albumView As New LayoutSnapshot(CType(1, ContentLayout))
                                         NavigatorViews(kind, 1) = albumView
                                         lastAlbumFields = reader.zov(prefix & "ByAlbumFields.MediaField", kind = PlaylistKind.Playlist AndAlso showRankColumn).ToArray
                                         albumView.Columns = lastAlbumFields
                                         albumView.SortKeys = reader.zox(prefix & "ByAlbumSortColumns.ColumnSortOrder").ToArray
                                         albumView.SortState = CType(reader.zob(prefix & "ByAlbumSortOverride"), SortMode)
                                     End If
                                 End Sub

            readNavigatorPanel.Invoke(PlaylistKind.Music, "NavigatorMusicLibrary", True)
            ' An empty list means no columns were stored, so the music list view gets a default
            ' column set sorted ascending on column index 1.
            If lastFields.Length = 0 Then
                NavigatorViews(1, 0).Columns = GroupingTags.CreateTagItems(New TagCode() {TagCode.StatusAlert, TagCode.Artist, TagCode.Title, TagCode.Album, TagCode.Year, TagCode.Genre, TagCode.Rating, TagCode.FileDuration})
                NavigatorViews(1, 0).SortKeys = New ColumnSort() {New ColumnSort(1, SortOrder.Ascending)}
            End If
            ' The album view's default is checked separately here because this call just set
            ' lastAlbumFields.
            If lastAlbumFields.Length = 0 Then
                NavigatorViews(1, 1).Columns = GroupingTags.CreateTagItems(New TagCode() {TagCode.Artwork, TagCode.StatusAlert, TagCode.DiscAndTrackNo, TagCode.Artist, TagCode.Title, TagCode.Rating, TagCode.FileDuration})
            End If
            readNavigatorPanel.Invoke(PlaylistKind.Bookmarks, "NavigatorBookmark", False)
            ' Each later kind follows the same pattern: its defaults are filled only when the call
            ' just made returned no list columns.
            If lastFields.Length = 0 Then
                NavigatorViews(6, 0).Columns = GroupingTags.CreateTagItems(New TagCode() {TagCode.StatusAlert, TagCode.Artist, TagCode.Title, TagCode.Album, TagCode.Comment, TagCode.PlaybackStartTime, TagCode.PlaybackEndTime})
                NavigatorViews(6, 0).SortKeys = New ColumnSort() {New ColumnSort(1, SortOrder.Ascending), New ColumnSort(2, SortOrder.Ascending), New ColumnSort(3, SortOrder.Ascending)}
            End If
            readNavigatorPanel.Invoke(PlaylistKind.Podcast, "NavigatorSubscriptions", False)
            ' Podcast columns default with no sort, and a stored sort made of a single descending
            ' key is also cleared to no sort.
            If lastFields.Length = 0 Then
                NavigatorViews(5, 0).Columns = GroupingTags.CreateTagItems(New TagCode() {TagCode.StatusAlert, TagCode.Title, TagCode.EpisodeDate, TagCode.EpisodeDescription, TagCode.PercentPlayed, TagCode.FileDuration})
                NavigatorViews(5, 0).SortKeys = New ColumnSort() {}
            ElseIf NavigatorViews(5, 0).SortKeys.Length = 1 AndAlso NavigatorViews(5, 0).SortKeys(0).Order = SortOrder.Descending Then
                NavigatorViews(5, 0).SortKeys = New ColumnSort() {}
            End If
            readNavigatorPanel.Invoke(PlaylistKind.AudioBooks, "NavigatorAudioBooks", True)
            If lastFields.Length = 0 Then
                NavigatorViews(2, 0).Columns = GroupingTags.CreateTagItems(New TagCode() {TagCode.StatusAlert, TagCode.Artist, TagCode.Title, TagCode.Album, TagCode.Genre, TagCode.Rating, TagCode.PercentPlayed, TagCode.FileDuration})
                NavigatorViews(2, 0).SortKeys = New ColumnSort() {New ColumnSort(1, SortOrder.Ascending)}
                ' For audiobooks, video, playlists and folders the album view default is set only
                ' together with the list default, not when only the album columns are empty.
                NavigatorViews(2, 1).Columns = GroupingTags.CreateTagItems(New TagCode() {TagCode.Artwork, TagCode.StatusAlert, TagCode.DiscAndTrackNo, TagCode.Artist, TagCode.Title, TagCode.Rating, TagCode.PercentPlayed, TagCode.FileDuration})
            End If
            readNavigatorPanel.Invoke(PlaylistKind.Radio, "NavigatorRadio", False)
            If lastFields.Length = 0 Then
                NavigatorViews(4, 0).Columns = GroupingTags.CreateTagItems(New TagCode() {TagCode.StatusAlert, TagCode.Origin, TagCode.Title, TagCode.Comment, TagCode.Genre, TagCode.FileFormat, TagCode.FileBitrate, TagCode.Rating})
                NavigatorViews(4, 0).SortKeys = New ColumnSort() {New ColumnSort(2, SortOrder.Ascending)}
            End If
            readNavigatorPanel.Invoke(PlaylistKind.Video, "NavigatorVideo", True)
            If lastFields.Length = 0 Then
                NavigatorViews(3, 0).Columns = GroupingTags.CreateTagItems(New TagCode() {TagCode.StatusAlert, TagCode.Title, TagCode.Album, TagCode.Artist, TagCode.Genre, TagCode.Rating, TagCode.FileDuration})
                NavigatorViews(3, 0).SortKeys = New ColumnSort() {New ColumnSort(1, SortOrder.Ascending)}
                NavigatorViews(3, 1).Columns = GroupingTags.CreateTagItems(New TagCode() {TagCode.Artwork, TagCode.StatusAlert, TagCode.Title, TagCode.Artist, TagCode.Genre, TagCode.Rating, TagCode.FileDuration})
            End If
            readNavigatorPanel.Invoke(PlaylistKind.Inbox, "NavigatorInbox", True)
            If lastFields.Length = 0 Then
                NavigatorViews(7, 0).Columns = GroupingTags.CreateTagItems(New TagCode() {TagCode.StatusAlert, TagCode.FileName, TagCode.Artist, TagCode.Title, TagCode.Album, TagCode.Genre, TagCode.FileDateAdded, TagCode.FileDuration})
                NavigatorViews(7, 0).SortKeys = New ColumnSort() {New ColumnSort(6, SortOrder.Descending)}
            End If
            ' Inbox tests its album columns on their own, since lastAlbumFields was set by the
            ' inbox call just made.
            If lastAlbumFields.Length = 0 Then
                NavigatorViews(7, 1).Columns = GroupingTags.CreateTagItems(New TagCode() {TagCode.Artwork, TagCode.StatusAlert, TagCode.DiscAndTrackNo, TagCode.Artist, TagCode.Title, TagCode.FileDateAdded, TagCode.FileDuration})
            End If
            readNavigatorPanel.Invoke(PlaylistKind.History, "NavigatorHistory", True)
            If lastFields.Length = 0 Then
                NavigatorViews(8, 0).Columns = GroupingTags.CreateTagItems(New TagCode() {TagCode.StatusAlert, TagCode.FileLastPlayed, TagCode.FilePlayCount, TagCode.Artist, TagCode.Title, TagCode.Origin})
                NavigatorViews(8, 0).SortKeys = New ColumnSort() {New ColumnSort(1, SortOrder.Descending)}
            End If
            readNavigatorPanel.Invoke(PlaylistKind.SearchResults, "NavigatorSearchR", True)
            If lastFields.Length = 0 Then
                ' Search results take the music view's arrays themselves, not copies, so both
                ' views reference the same column and sort arrays until one is replaced.
                NavigatorViews(9, 0).Columns = NavigatorViews(1, 0).Columns
                NavigatorViews(9, 0).SortKeys = NavigatorViews(1, 0).SortKeys
                NavigatorViews(9, 1).Columns = NavigatorViews(1, 1).Columns
            End If
            readNavigatorPanel.Invoke(PlaylistKind.Playlist, "NavigatorPlaylist", True)
            If lastFields.Length = 0 Then
                NavigatorViews(13, 0).Columns = GroupingTags.CreateTagItems(New TagCode() {TagCode.StatusAlert, TagCode.Rank, TagCode.Artist, TagCode.Title, TagCode.Album, TagCode.Genre, TagCode.Rating, TagCode.FileDuration})
                NavigatorViews(13, 0).SortKeys = New ColumnSort() {New ColumnSort(1, SortOrder.Ascending)}
                NavigatorViews(13, 1).Columns = GroupingTags.CreateTagItems(New TagCode() {TagCode.Artwork, TagCode.StatusAlert, TagCode.Rank, TagCode.DiscAndTrackNo, TagCode.Artist, TagCode.Title, TagCode.Rating, TagCode.FileDuration})
            End If
            readNavigatorPanel.Invoke(PlaylistKind.ComputerFiles, "NavigatorFolder", True)
            If lastFields.Length = 0 Then
                NavigatorViews(14, 0).Columns = GroupingTags.CreateTagItems(New TagCode() {TagCode.StatusAlert, TagCode.FileName, TagCode.Artist, TagCode.Title, TagCode.Album, TagCode.Genre, TagCode.Rating, TagCode.FileDuration})
                NavigatorViews(14, 0).SortKeys = New ColumnSort() {New ColumnSort(1, SortOrder.Ascending)}
                NavigatorViews(14, 1).Columns = GroupingTags.CreateTagItems(New TagCode() {TagCode.Artwork, TagCode.StatusAlert, TagCode.DiscAndTrackNo, TagCode.Artist, TagCode.Title, TagCode.FileName, TagCode.Rating, TagCode.FileDuration})
            End If

            ' These fill the shared instances; SavedViewManager.LoadView calls the same helpers on
            ' new instances for saved views, and the artwork helper relies on the shared
            ' ArtworkSettings already being loaded.
            LoadTrackDetailSettings(reader, TrackDetailSettings)
            LoadAlbumLayoutSettings(reader, AlbumLayoutSettings)
            LoadJukeboxSettings(reader, JukeboxSettings)
            LoadArtworkSettings(reader, ArtworkSettings)

            ' Eight sort tables under keys numbered 1 to 8. Each field takes the order at its
            ' position, or Ascending past the end of the orders: three fields with orders
            ' [Descending] give Descending, Ascending, Ascending.
            For i = 0 To 7
                Dim fields As List(Of TagCode) = reader.zot("NavigatorSortFields" & (i + 1) & ".int")
                Dim orders As List(Of SortOrder) = reader.zou("NavigatorSortOrder" & (i + 1) & ".int")
                Dim columns As New List(Of SortColumn)
                For j = 0 To fields.Count - 1
                    columns.Add(New SortColumn(fields(j), If(j >= orders.Count, SortOrder.Ascending, orders(j))))
                Next
                SortCriteria.SortTable(i) = columns.ToArray
            Next

            ' A bottom panel with more than one entry whose first entry is the main player forces
            ' this flag on; otherwise the stored flag decides. The setup layout puts the status
            ' bar first, so there the stored flag decides.
            If PanelLayouts(6).Length > 1 AndAlso PanelLayouts(6)(0).Item = PanelKind.PlayerMain Then
                MainPlayerBelowSidebar = True
            Else
                MainPlayerBelowSidebar = reader.zny("LC_MainPlayerBelowSB")
            End If
            StatusBarVisible = reader.zny("LC_StatusBar")
        End Sub

        ''' <summary>
        ''' Parses the LC_ layout text: entries separated by "|", each "kind,mode,flag". The mode
        ''' becomes two booleans, mode not "0" and mode equal to "2", matching how BuildLayoutString
        ''' writes Enqueue and PlayNext; a third field equal to "1" sets the first boolean.
        ''' "12,2,1|3,0" yields two entries, the second with no third field so that boolean is
        ''' false. Null or empty text yields an empty array.
        ''' </summary>
        Public Shared Function ParseLayoutString(layout As String) As QueuedItemOptions()
            Dim info() As String
            Dim ranges() As String
            If String.IsNullOrEmpty(layout) Then Return New QueuedItemOptions() {}

            ranges = layout.Split("|"c)
            Dim result(ranges.Length - 1) As QueuedItemOptions
            For i = 0 To ranges.Length - 1
                info = ranges(i).Split(","c)
                ' An entry whose kind is not numeric, or which has no comma so info(1) does not
                ' exist, throws and ends the load.
                result(i) = New QueuedItemOptions(CType(CInt(info(0)), PanelKind), info.Length >= 3 AndAlso info(2) = "1", info(1) <> "0", info(1) = "2")
            Next
            Return result
        End Function

        ''' <summary>
        ''' Builds the text ParseLayoutString reads. With Settings.ShowOvrAsTab on it reads the
        ''' alternate copy taken before ApplyPanelFlags reordered the main array, so the saved order
        ''' is the one before reordering. The mode is "0" when not enqueued, "1" when enqueued
        ''' without PlayNext and "2" when both are set.
        ''' </summary>
        Public Shared Function BuildLayoutString(slot As PanelSlot) As String
            Dim layout() As QueuedItemOptions = If(Settings.ShowOvrAsTab, PanelLayoutsAlternate(slot), PanelLayouts(slot))
            Dim sb As New System.Text.StringBuilder(256)
            For i = 0 To layout.Length - 1
                If i > 0 Then sb.Append("|"c)
                sb.Append(CInt(layout(i).Item).ToString)
                sb.Append(","c)
                sb.Append(If(Not layout(i).Enqueue, "0", If(Not layout(i).PlayNext, "1", "2")))
                sb.Append(","c)
                sb.Append(If(layout(i).IncludeHidden, "1", "0"))
            Next
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Writes the layout strings, navigator layout keys, per-kind views, the four
        ''' content-layout blocks, the sort tables and the dock flags under the keys LoadLayout
        ''' reads.
        ''' </summary>
        Public Shared Sub SaveLayout(writer As XmlSettingsWriter)
            writer.WriteElement("LC_HeaderBar", BuildLayoutString(PanelSlot.HeaderBar))
            writer.WriteElement("LC_TopPanel", BuildLayoutString(PanelSlot.TopPanel))
            writer.WriteElement("LC_BottomPanel", BuildLayoutString(PanelSlot.BottomPanel))
            writer.WriteElement("LC_Floating", BuildLayoutString(PanelSlot.Floating))
            writer.WriteElement("LC_Compact", BuildLayoutString(PanelSlot.CompactPlayer))
            writer.WriteElement("LC_NPMainPanel", BuildLayoutString(PanelSlot.NowPlayingMainPanel))
            writer.WriteElement("LC_NPSidebar", BuildLayoutString(PanelSlot.NowPlayingSideBar))

            writer.WriteElement("NavigatorPanelLayout", CByte(NavigatorPanels(1).adia))
            writer.WriteElement("NavigatorCustomPanel1", NavigatorPanels(1).adib)
            writer.WriteElement("NavigatorPanelAudioBooksLayout", CByte(NavigatorPanels(2).adia))
            writer.WriteElement("NavigatorCustomPanel8", NavigatorPanels(2).adib)
            writer.WriteElement("NavigatorPanelVideoLayout", CByte(NavigatorPanels(3).adia))
            writer.WriteElement("NavigatorCustomPanel9", NavigatorPanels(3).adib)
            writer.WriteElement("NavigatorPanelInboxLayout", CByte(NavigatorPanels(7).adia))
            writer.WriteElement("NavigatorCustomPanel7", NavigatorPanels(7).adib)
            writer.WriteElement("NavigatorPanelPlaylistsLayout", CByte(NavigatorPanels(13).adia))
            writer.WriteElement("NavigatorCustomPanel2", NavigatorPanels(13).adib)
            writer.WriteElement("NavigatorCustomPanel6", NavigatorPanels(11).adib)
            writer.WriteElement("NavigatorPanelFoldersLayout", CByte(NavigatorPanels(14).adia))
            writer.WriteElement("NavigatorCustomPanel4", NavigatorPanels(14).adib)
            writer.WriteElement("NavigatorPanelSearchResultsLayout", CByte(NavigatorPanels(9).adia))
            writer.WriteElement("NavigatorCustomPanel10", NavigatorPanels(9).adib)

            ' Uses the same kinds, prefixes and album-view flags as LoadLayout; if a kind's prefix
            ' or album flag differed between the two, its stored view would not be found on the
            ' next load.
            Dim writeNavigatorPanel As NavigatorPanelInvoker =
                Sub(kind As PlaylistKind, prefix As String, hasAlbumView As Boolean)
                    Dim view As LayoutSnapshot = NavigatorViews(kind, 0)
                    writer.WriteElement(prefix & "Fields", view.Columns)
                    writer.WriteElement(prefix & "SortColumns", view.SortKeys)
                    ' Only a nonzero grouping is written.
                    If ArtworkGroupings(kind) <> 0 Then writer.WriteElement(prefix & "ArtworkGrouping", CInt(ArtworkGroupings(kind)))
                    If hasAlbumView Then
                        writer.WriteElement(prefix & "SortOverride", CInt(view.SortState))
                        writer.WriteElement(prefix & "Grouping", CByte(view.GroupTag))
                        writer.WriteElement(prefix & "ConsolidateAlbums", view.ShowHidden)
                        Dim albumView As LayoutSnapshot = NavigatorViews(kind, 1)
                        writer.WriteElement(prefix & "ByAlbumFields", albumView.Columns)
                        writer.WriteElement(prefix & "ByAlbumSortOverride", CInt(albumView.SortState))
                        writer.WriteElement(prefix & "ByAlbumSortColumns", albumView.SortKeys)
                    End If
                End Sub
            writeNavigatorPanel.Invoke(PlaylistKind.Music, "NavigatorMusicLibrary", True)
            writeNavigatorPanel.Invoke(PlaylistKind.Bookmarks, "NavigatorBookmark", False)
            writeNavigatorPanel.Invoke(PlaylistKind.Podcast, "NavigatorSubscriptions", False)
            writeNavigatorPanel.Invoke(PlaylistKind.AudioBooks, "NavigatorAudioBooks", True)
            writeNavigatorPanel.Invoke(PlaylistKind.Radio, "NavigatorRadio", False)
            writeNavigatorPanel.Invoke(PlaylistKind.Video, "NavigatorVideo", True)
            writeNavigatorPanel.Invoke(PlaylistKind.Inbox, "NavigatorInbox", True)
            writeNavigatorPanel.Invoke(PlaylistKind.History, "NavigatorHistory", True)
            writeNavigatorPanel.Invoke(PlaylistKind.SearchResults, "NavigatorSearchR", True)
            writeNavigatorPanel.Invoke(PlaylistKind.Playlist, "NavigatorPlaylist", True)
            writeNavigatorPanel.Invoke(PlaylistKind.ComputerFiles, "NavigatorFolder", True)

            SaveTrackDetailSettings(writer, TrackDetailSettings)
            SaveAlbumLayoutSettings(writer, AlbumLayoutSettings)
            SaveJukeboxSettings(writer, JukeboxSettings)
            SaveArtworkSettings(writer, ArtworkSettings)

            ' Sort tables are written as tag codes and orders through the SortCriteria helpers,
            ' numbered 1 to 8 like the keys LoadLayout reads.
            For i = 0 To 7
                writer.WriteElement("NavigatorSortFields" & (i + 1), SortCriteria.GetTagCodes(SortCriteria.SortTable(i)), True)
                writer.WriteElement("NavigatorSortOrder" & (i + 1), SortCriteria.GetOrders(SortCriteria.SortTable(i)))
            Next
            writer.WriteElement("FormPlayerControlDock", CInt(PlayerControlDock))
            writer.WriteElement("LC_MainPlayerBelowSB", MainPlayerBelowSidebar)
            writer.WriteElement("LC_StatusBar", StatusBarVisible)
        End Sub

        ''' <summary>
        ''' Refreshes PanelLayoutsAlternate and, when Settings.ShowOvrAsTab is on, reorders
        ''' PanelLayouts so each PlayNext entry moves to the place of the nearest earlier entry that
        ''' is not enqueued. NowPlayingMainPanel selects every index, None selects all but 9 and 10,
        ''' and any other slot selects only its own index.
        ''' </summary>
        Public Shared Sub ApplyPanelFlags(slot As PanelSlot)
            Dim layout() As QueuedItemOptions
            Dim k As Integer
            For i = 0 To PanelLayouts.Length - 1
                If slot = PanelSlot.NowPlayingMainPanel OrElse i = CInt(slot) OrElse (slot = PanelSlot.None AndAlso i <> 10 AndAlso i <> 9) Then
                    layout = PanelLayouts(i)
                    If layout IsNot Nothing Then
                        ' The copy is taken before reordering, so the alternate array keeps the
                        ' order that BuildLayoutString saves.
                        PanelLayoutsAlternate(i) = New QueuedItemOptions(layout.Length - 1) {}
                        Array.Copy(layout, PanelLayoutsAlternate(i), layout.Length)
                        If Settings.ShowOvrAsTab Then
                            ' Walks back from a PlayNext entry while entries are enqueued,
                            ' stopping at index 0 or at the first entry that is not, then swaps.
                            ' With [A not enqueued, B enqueued, C PlayNext and enqueued], C moves
                            ' to 0 with Enqueue false and A moves to 2 with Enqueue true; if B
                            ' were not enqueued, C would swap with B instead.
                            For j = 0 To layout.Length - 1
                                If layout(j).PlayNext Then
                                    k = j
                                    While k > 0 AndAlso layout(k).Enqueue
                                        k -= 1
                                    End While
                                    If k <> j Then
                                        Dim swap As QueuedItemOptions = layout(k)
                                        layout(k) = layout(j)
                                        layout(k).Enqueue = False
                                        layout(j) = swap
                                        layout(j).Enqueue = True
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Searches six slots in this order: top, left sidebar, left main, main, right sidebar,
        ''' bottom; any other slot is not searched.
        ''' </summary>
        Public Shared Function IsVisibleInLayout(kind As PanelKind) As Boolean
            Dim slots() As PanelSlot = {PanelSlot.TopPanel, PanelSlot.LeftSidebar, PanelSlot.LeftMainPanel, PanelSlot.MainPanel, PanelSlot.RightSidebar, PanelSlot.BottomPanel}
            For Each slot In slots
                Dim layout() As QueuedItemOptions = PanelLayouts(slot)
                For j = 0 To layout.Length - 1
                    If layout(j).Item = kind Then Return True
                Next
            Next
            Return False
        End Function

        ''' <summary>
        ''' Returns Not Enqueue for the first match in the same six slots and False when the kind is
        ''' absent, so a False result does not tell an absent kind from an enqueued one.
        ''' </summary>
        Public Shared Function IsPanelNotFixed(kind As PanelKind) As Boolean
            Dim slots() As PanelSlot = {PanelSlot.TopPanel, PanelSlot.LeftSidebar, PanelSlot.LeftMainPanel, PanelSlot.MainPanel, PanelSlot.RightSidebar, PanelSlot.BottomPanel}
            For Each slot In slots
                Dim layout() As QueuedItemOptions = PanelLayouts(slot)
                For j = 0 To layout.Length - 1
                    If layout(j).Item = kind Then Return Not layout(j).Enqueue
                Next
            Next
            Return False
        End Function

        ''' <summary>
        ''' Returns the first of the same six slots holding the kind, or PanelSlot.None;
        ''' PanelLayoutSettings uses it to record where the thumbnail browser sits.
        ''' </summary>
        Public Shared Function FindPanelSlot(kind As PanelKind) As PanelSlot
            Dim slots() As PanelSlot = {PanelSlot.TopPanel, PanelSlot.LeftSidebar, PanelSlot.LeftMainPanel, PanelSlot.MainPanel, PanelSlot.RightSidebar, PanelSlot.BottomPanel}
            For Each slot In slots
                Dim layout() As QueuedItemOptions = PanelLayouts(slot)
                For j = 0 To layout.Length - 1
                    If layout(j).Item = kind Then Return slot
                Next
            Next
            Return PanelSlot.None
        End Function

        ''' <summary>
        ''' Reads the track-detail header font and indent, then one hide flag per hideable slot.
        ''' </summary>
        Private Shared Sub LoadTrackDetailSettings(reader As SettingsReader, style As RowStyle)
            style.Font = reader.zog("TrackDetailHeaderFont")
            style.Indent = reader.zob("TrackDetailHeaderContrast")
            For Each slot In HideablePanels
                style.Flags(slot) = reader.zny("TrackDetailHidePanel" & CInt(slot))
            Next
        End Sub

        ''' <summary>
        ''' Reads the album-and-tracks layout. Fixed header values are assigned before the branch,
        ''' so on setup, or for a file without AlbumH1, they stay as set; only a file with AlbumH1
        ''' overrides them.
        ''' </summary>
        Private Shared Sub LoadAlbumLayoutSettings(reader As SettingsReader, template As ColumnTemplate)
            template.HasHeaderRow = reader.zny("AlbumLayoutGroupingD")
            template.HasFooterRow = reader.zny("AlbumLayoutGroupingP")

            template.HeaderTags(0) = reader.zoa("NavigatorAlbumHeader")
            template.HeaderFonts(0) = reader.zog("AlbumLayoutHeaderFont")
            template.acoa(0) = reader.zob("AlbumLayoutHeaderContrast")

            template.HeaderTags(1) = reader.zoa("NavigatorAlbumHeaderRight")
            template.HeaderFonts(1) = reader.zog("AlbumLayoutHeaderRFont")
            template.acoa(1) = reader.zob("AlbumLayoutHeaderRContrast")

            template.acob = reader.zoa("NavigatorAlbumHeader1")
            template.acoc = reader.zog("AlbumLayoutHeaderFont1")
            template.acod = reader.zob("AlbumLayoutHeaderContrast1")

            For i = 0 To 6
                template.acoe(i) = reader.zoa("NavigatorAlbumListField" & i)
                template.acof(i) = reader.zog("AlbumLayoutFont" & i)
                template.acog(i) = reader.zob("AlbumLayoutContrast" & i)
            Next
            ' When neither the first list field nor the right-hand header is set, the first list
            ' field becomes album artist.
            If template.acoe(0) = 0 AndAlso template.HeaderTags(1) = 0 Then template.acoe(0) = TagCode.AlbumArtist

            template.acoh = reader.zny("AlbumTextOnRight")
            template.acol = reader.zny("AlbumCompressTracks")
            template.acom = reader.zny("AlbumCompressTracksP")
            template.acoi = reader.zob("AlbumLayoutMinTracks")
            template.acoj = reader.zny("AlbumLayoutPadSubHeader")
            template.acok = reader.zny("AlbumLayoutDontSeparateDiscs")

            For Each slot In HideablePanels
                template.acpd(slot) = reader.zny("AlbumHidePanel" & CInt(slot))
            Next

            template.acoo = True
            template.acop = False
            template.acoq = True
            template.acor = TagCode.Album
            template.acou = True
            template.acov(0) = TagCode.YearOnly
            template.acov(1) = TagCode.Genre
            template.acoz = True
            template.WrapText = True
            ' On setup the track layout and acob are forced, overriding the NavigatorAlbumHeader1
            ' value read above.
            If SettingsLoader.NeedsSetup Then
                template.acon = ColumnFormatter.TracksOnly
                template.acob = TagCode.DiscNo
            Else
                template.acon = CType(reader.zob("AlbumTrackLayout"), ColumnFormatter)
                ' AlbumH1 gates the whole header block, and SaveAlbumLayoutSettings always writes
                ' it, so any file that method produced takes this branch. AlbumHDefault and
                ' AlbumHPlaylist are read only when AlbumHDefault itself is reported present.
                If reader.znu("AlbumH1") Then
                    If reader.znu("AlbumHDefault") Then
                        template.acoo = reader.zny("AlbumHDefault")
                        template.acop = reader.zny("AlbumHPlaylist")
                    End If
                    template.acoq = reader.zny("AlbumH1")
                    If reader.znu("AlbumH1Field") Then template.acor = reader.zoa("AlbumH1Field")
                    template.acos = reader.zog("AlbumH1Font")
                    template.acot = reader.zob("AlbumH1Contrast")
                    template.acou = reader.zny("AlbumH2")
                    template.acow = reader.zog("AlbumH2Font")
                    template.acox = reader.zob("AlbumH2Contrast")
                    ' Reads four acov entries, where the fixed values above set only the first
                    ' two.
                    For i = 0 To 3
                        template.acov(i) = reader.zoa("AlbumH2F" & i)
                    Next
                    template.acoy = reader.zob("AlbumMaximumColumnCount")
                    ' A zero maximum column count falls back to AlbumSingleColumn: 1 when set,
                    ' otherwise Integer.MaxValue.
                    If template.acoy = 0 Then template.acoy = If(reader.zny("AlbumSingleColumn"), 1, Integer.MaxValue)
                    template.acoz = reader.zny("AlbumFLove")
                    template.acpa = reader.zny("AlbumFRating")
                    template.WrapText = reader.zny("AlbumFHighlight")
                End If
            End If

            ' Read after both branches, so setup and normal loads both take the title field from
            ' the file.
            template.SortTag = reader.zoa("AlbumTitleField")
        End Sub

        ''' <summary>
        ''' Reads three jukebox fields with their fonts and sizes, the grouping tag and one hide
        ''' flag per hideable slot.
        ''' </summary>
        Private Shared Sub LoadJukeboxSettings(reader As SettingsReader, settings As TagViewSettings)
            For i = 0 To 2
                settings.TagCodes(i) = reader.zoa("JukeboxField" & i)
                settings.Fonts(i) = reader.zog("JukeboxFont" & i)
                settings.FontSizes(i) = reader.zob("JukeboxContrast" & i)
            Next
            settings.SelectedTag = reader.zoa("JukeboxGroupBy")
            For Each slot In HideablePanels
                settings.VisibleColumns(slot) = reader.zny("JukeboxHidePanel" & CInt(slot))
            Next
        End Sub

        ''' <summary>
        ''' Reads the artwork layout into the given ColumnSettings, which is either the shared
        ''' ArtworkSettings or a saved view's own instance. Keys are numbered 1 to 5 for array
        ''' indices 0 to 4.
        ''' </summary>
        Private Shared Sub LoadArtworkSettings(reader As SettingsReader, settings As ColumnSettings)
            Dim l As String
            Dim n As Integer
            For j = 0 To 4
                n = j + 1
                l = n.ToString
                settings.Columns(j) = reader.zoa("NavigatorArtworkLayoutField" & l)
                settings.Fonts(j) = reader.zog("CoversLayoutFont" & l)
                settings.ColumnWidths(j) = reader.zob("NavigatorArtworkLayoutContrast" & l)
            Next
            ' When the first field key is absent and the second width is zero, that width defaults
            ' to 40.
            If Not reader.znu("NavigatorArtworkLayoutField1") AndAlso settings.ColumnWidths(1) = 0 Then settings.ColumnWidths(1) = 40
            settings.amho = reader.zny("CoversHighlighting")
            settings.PrimarySort = CType(reader.zob("NavigatorArtworkGroupBy"), AlbumSortKey)
            settings.amha = CType(reader.zob("NavigatorArtworkVideoGroupBy"), AlbumSortKey)
            settings.PrimaryTag = reader.zoa("CoversGroupBy")
            settings.PrimaryAscending = reader.zny("CoversGroupFirstChar")
            settings.SecondaryAscending = reader.zny("CoversGroupByCompressed")
            settings.amhe = reader.zoa("CoversSubGroupBy")
            settings.GroupSort = CType(reader.zob("AP_DefaultArtistGrp"), AlbumSortKey)
            settings.ShowHeaders = reader.zny("ArtistGroupFirstChar")
            settings.HeaderFont = CType(reader.zob("NavigatorArtworkLayoutSorting"), SortMode)
            settings.CellFont = CType(reader.zob("NavigatorArtworkLayoutVideoSorting"), SortMode)
            settings.WrapText = reader.zny("NavigatorArtworkMergeFields")
            settings.AutoSize = reader.zny("CoversAlwaysShowAlbums")
            settings.ShowIcons = reader.zny("CoversHideAlbumCount")
            settings.ShowTotals = reader.zny("CoversFitPicturesToPanel")
            settings.TextAlignment = CType(reader.zob("AP_TextAlign"), ContentAlignment)
            settings.Visible = reader.zny("CoversTextTransparentBg")
            settings.Sortable = reader.zny("CoversOverlayTextOnPicture")
            settings.Frozen = reader.zny("CoversDoubleClickPlayAlbum")
            settings.amhy = CType(reader.zob("AP_ShowTracksLocation"), DockMode)
            ' The filter panel uses unprefixed AP_ keys; MusicExplorerSettings reads the same
            ' panel layout with a "MEX_" prefix.
            LoadArtworkPanel(reader, "", settings.Filter)
            settings.Filter._showIcons = reader.zny("AP_DisableArtwork")
            settings.Filter._showHeader = reader.zny("AP_ShowAllArtwork")
            settings.Filter._isLocked = reader.zny("AP_AlbumCoverOnRight")
            settings.Filter._layout = CType(reader.zob("NavigatorArtworkArtistAlbumSort"), SortOrder2)
            settings.amia.abes = reader.zow("AP_ArtSideFields.MediaField")
            settings.amia.abet = reader.zox("AP_ArtSideBarSort.ColumnSortOrder").ToArray
            settings.amia.abeu = CType(reader.zob("AP_ArtSideBarSortOverride"), SortMode)
            settings.amia.abez = reader.zny("NavigatorArtworkShowTrackDetail")
            settings.amia.abev = CType(reader.zob("AP_SideBarLayout"), ThumbnailMode)
            settings.amia.abew = CType(reader.zob("AP_SideBarArtistsLayout"), ThumbnailMode)
            settings.amia.abex = reader.zoa("AP_ArtSideBarGrouping")
            settings.amia.abey = reader.zoa("AP_ArtSideBarArtistsGrouping")
            ' A saved view without AP_ShowTracksLocation takes its track location, filter and
            ' side-bar settings from the shared ArtworkSettings, so the shared instance must
            ' already be loaded. The filter and the two side-bar arrays are taken as clones.
            If Not reader.znu("AP_ShowTracksLocation") AndAlso settings IsNot ArtworkSettings Then
                settings.amhy = ArtworkSettings.amhy
                settings.Filter = ArtworkSettings.Filter.Clone()
                settings.amia = ArtworkSettings.amia
                settings.amia.abes = DirectCast(ArtworkSettings.amia.abes.Clone(), ColumnDefinition())
                settings.amia.abet = DirectCast(ArtworkSettings.amia.abet.Clone(), ColumnSort())
            End If

            ' Hide flags are read last, after any copy from the shared settings.
            For Each slot In HideablePanels
                settings.amib(slot) = reader.zny("CoversHidePanel" & CInt(slot))
            Next
        End Sub

        ''' <summary>
        ''' Reads one artwork panel under a key prefix: five header tags, fonts for the first three,
        ''' two group tags, extra fields, two flags, three line fonts and a column count.
        ''' </summary>
        Public Shared Sub LoadArtworkPanel(reader As SettingsReader, prefix As String, panel As TagColumnSettings)
            panel._autoSize = reader.zny(prefix & "NavigatorArtworkAutoColour")
            For i = 0 To 4
                panel._sortTags(i) = reader.zoa(prefix & "AP_Header" & (i + 1))
                If i < 3 Then
                    Dim l As String
                    ' Only headers 0 to 2 have fonts, each under its own key name rather than a
                    ' numbered one.
                    Select Case i
                        Case 0
                            l = "AP_AlbumFont"
                        Case 1
                            l = "AP_AlbumArtistFont"
                        Case Else
                            l = "AP_AlbumFont2"
                    End Select
                    panel._fonts(i) = reader.zog(prefix & l)
                End If
            Next
            panel._primaryTag = reader.zoa(prefix & "NavigatorArtworkGroupSubHeader")
            panel._secondaryTag = reader.zoa(prefix & "AP_ExpandedTitle")
            panel._backupTags = reader.zot(prefix & "NavigatorArtworkExtraFields.int").ToArray
            panel._wrapText = reader.zny(prefix & "NavigatorArtworkShowTracksLove")
            panel._showCounts = reader.zny(prefix & "NavigatorArtworkShowTracksRating")
            panel._headerFont = reader.zog(prefix & "AP_SubHeaderFont")
            panel._bodyFont = reader.zog(prefix & "AP_Line1Font")
            panel._footerFont = reader.zog(prefix & "AP_Line2Font")
            ' AP_MaxColumns wins when present; otherwise AP_SingleColumn gives 1 or
            ' Integer.MaxValue. SaveArtworkPanel always writes AP_MaxColumns, so the fallback only
            ' serves files without it.
            If reader.znu(prefix & "AP_MaxColumns") Then
                panel._columnCount = reader.zob(prefix & "AP_MaxColumns")
            Else
                panel._columnCount = If(reader.zny(prefix & "AP_SingleColumn"), 1, Integer.MaxValue)
            End If
        End Sub

        ''' <summary>
        ''' Hide flags are written only when true.
        ''' </summary>
        Private Shared Sub SaveTrackDetailSettings(writer As XmlSettingsWriter, style As RowStyle)
            writer.WriteElement("TrackDetailHeaderFont", style.Font)
            writer.WriteElement("TrackDetailHeaderContrast", style.Indent)
            For Each slot In HideablePanels
                If style.Flags(slot) Then writer.WriteElement("TrackDetailHidePanel" & CInt(slot), style.Flags(slot))
            Next
        End Sub

        ''' <summary>
        ''' Mirror of LoadAlbumLayoutSettings. The right-hand header trio is written only when its
        ''' tag is nonzero, and each list contrast only when nonzero.
        ''' </summary>
        Private Shared Sub SaveAlbumLayoutSettings(writer As XmlSettingsWriter, template As ColumnTemplate)
            writer.WriteElement("AlbumLayoutGroupingD", template.HasHeaderRow)
            writer.WriteElement("AlbumLayoutGroupingP", template.HasFooterRow)

            writer.WriteElement("NavigatorAlbumHeader", CByte(template.HeaderTags(0)))
            writer.WriteElement("AlbumLayoutHeaderFont", template.HeaderFonts(0))
            writer.WriteElement("AlbumLayoutHeaderContrast", template.acoa(0))
            If template.HeaderTags(1) <> 0 Then
                writer.WriteElement("NavigatorAlbumHeaderRight", CByte(template.HeaderTags(1)))
                writer.WriteElement("AlbumLayoutHeaderRFont", template.HeaderFonts(1))
                writer.WriteElement("AlbumLayoutHeaderRContrast", template.acoa(1))
            End If
            writer.WriteElement("NavigatorAlbumHeader1", CByte(template.acob))
            writer.WriteElement("AlbumLayoutHeaderFont1", template.acoc)
            writer.WriteElement("AlbumLayoutHeaderContrast1", template.acod)

            For i = 0 To 6
                writer.WriteElement("NavigatorAlbumListField" & i, CByte(template.acoe(i)))
                writer.WriteElement("AlbumLayoutFont" & i, template.acof(i))
                If template.acog(i) <> 0 Then writer.WriteElement("AlbumLayoutContrast" & i, template.acog(i))
            Next

            writer.WriteElement("AlbumTextOnRight", template.acoh)
            writer.WriteElement("AlbumCompressTracks", template.acol)
            writer.WriteElement("AlbumCompressTracksP", template.acom)
            writer.WriteElement("AlbumLayoutMinTracks", template.acoi)
            writer.WriteElement("AlbumLayoutDontSeparateDiscs", template.acok)
            writer.WriteElement("AlbumLayoutPadSubHeader", template.acoj)

            For Each slot In HideablePanels
                If template.acpd(slot) Then writer.WriteElement("AlbumHidePanel" & CInt(slot), template.acpd(slot))
            Next

            ' These are written unconditionally, so reloading this output always takes the AlbumH1
            ' branch in the loader.
            writer.WriteElement("AlbumTrackLayout", CInt(template.acon))
            writer.WriteElement("AlbumHDefault", template.acoo)
            writer.WriteElement("AlbumHPlaylist", template.acop)
            writer.WriteElement("AlbumH1", template.acoq)
            writer.WriteElement("AlbumH1Field", CByte(template.acor))
            writer.WriteElement("AlbumH1Font", template.acos)
            writer.WriteElement("AlbumH1Contrast", template.acot)
            writer.WriteElement("AlbumH2", template.acou)
            writer.WriteElement("AlbumH2Font", template.acow)
            writer.WriteElement("AlbumH2Contrast", template.acox)
            For i = 0 To 3
                writer.WriteElement("AlbumH2F" & i, CByte(template.acov(i)))
            Next
            writer.WriteElement("AlbumMaximumColumnCount", template.acoy)
            writer.WriteElement("AlbumFLove", template.acoz)
            writer.WriteElement("AlbumFRating", template.acpa)
            writer.WriteElement("AlbumFHighlight", template.WrapText)
            writer.WriteElement("AlbumTitleField", CByte(template.SortTag))
        End Sub

        ''' <summary>
        ''' Mirror of LoadJukeboxSettings; hide flags are written only when true.
        ''' </summary>
        Private Shared Sub SaveJukeboxSettings(writer As XmlSettingsWriter, settings As TagViewSettings)
            For i = 0 To 2
                writer.WriteElement("JukeboxField" & i, CByte(settings.TagCodes(i)))
                writer.WriteElement("JukeboxFont" & i, settings.Fonts(i))
                writer.WriteElement("JukeboxContrast" & i, settings.FontSizes(i))
            Next
            writer.WriteElement("JukeboxGroupBy", CByte(settings.SelectedTag))
            For Each slot In HideablePanels
                If settings.VisibleColumns(slot) Then writer.WriteElement("JukeboxHidePanel" & CInt(slot), settings.VisibleColumns(slot))
            Next
        End Sub

        ''' <summary>
        ''' Mirror of LoadArtworkSettings, in a different key order. The side-bar fields, sort and
        ''' sort override are written only when there is at least one side-bar field.
        ''' </summary>
        Private Shared Sub SaveArtworkSettings(writer As XmlSettingsWriter, settings As ColumnSettings)
            writer.WriteElement("NavigatorArtworkGroupBy", CInt(settings.PrimarySort))
            writer.WriteElement("NavigatorArtworkVideoGroupBy", CInt(settings.amha))
            writer.WriteElement("CoversGroupBy", CByte(settings.PrimaryTag))
            writer.WriteElement("CoversGroupFirstChar", settings.PrimaryAscending)
            writer.WriteElement("CoversGroupByCompressed", settings.SecondaryAscending)
            writer.WriteElement("CoversSubGroupBy", CByte(settings.amhe))
            writer.WriteElement("AP_DefaultArtistGrp", CInt(settings.GroupSort))
            writer.WriteElement("ArtistGroupFirstChar", settings.ShowHeaders)
            writer.WriteElement("NavigatorArtworkLayoutSorting", CInt(settings.HeaderFont))
            writer.WriteElement("NavigatorArtworkLayoutVideoSorting", CInt(settings.CellFont))

            Dim n As Integer
            Dim l As String
            For j = 0 To 4
                n = j + 1
                l = n.ToString
                writer.WriteElement("CoversLayoutFont" & l, settings.Fonts(j))
                writer.WriteElement("NavigatorArtworkLayoutField" & l, CByte(settings.Columns(j)))
                ' Zero widths are skipped.
                If settings.ColumnWidths(j) <> 0 Then writer.WriteElement("NavigatorArtworkLayoutContrast" & l, settings.ColumnWidths(j))
            Next
            writer.WriteElement("CoversHighlighting", settings.amho)
            writer.WriteElement("NavigatorArtworkMergeFields", settings.WrapText)
            writer.WriteElement("CoversAlwaysShowAlbums", settings.AutoSize)
            writer.WriteElement("CoversHideAlbumCount", settings.ShowIcons)
            writer.WriteElement("CoversFitPicturesToPanel", settings.ShowTotals)
            writer.WriteElement("AP_TextAlign", CInt(settings.TextAlignment))
            writer.WriteElement("CoversTextTransparentBg", settings.Visible)
            writer.WriteElement("CoversOverlayTextOnPicture", settings.Sortable)
            writer.WriteElement("CoversDoubleClickPlayAlbum", settings.Frozen)
            writer.WriteElement("AP_ShowTracksLocation", CInt(settings.amhy))
            writer.WriteElement("AP_DisableArtwork", settings.Filter._showIcons)
            writer.WriteElement("AP_ShowAllArtwork", settings.Filter._showHeader)
            writer.WriteElement("AP_AlbumCoverOnRight", settings.Filter._isLocked)
            writer.WriteElement("NavigatorArtworkArtistAlbumSort", CInt(settings.Filter._layout))
            SaveArtworkPanel(writer, "", settings.Filter)
            If settings.amia.abes.Length > 0 Then
                writer.WriteElement("AP_ArtSideFields", settings.amia.abes)
                writer.WriteElement("AP_ArtSideBarSort", settings.amia.abet)
                writer.WriteElement("AP_ArtSideBarSortOverride", CInt(settings.amia.abeu))
            End If
            writer.WriteElement("NavigatorArtworkShowTrackDetail", settings.amia.abez)
            writer.WriteElement("AP_SideBarLayout", CInt(settings.amia.abev))
            writer.WriteElement("AP_SideBarArtistsLayout", CInt(settings.amia.abew))
            writer.WriteElement("AP_ArtSideBarGrouping", CByte(settings.amia.abex))
            writer.WriteElement("AP_ArtSideBarArtistsGrouping", CByte(settings.amia.abey))

            For Each slot In HideablePanels
                If settings.amib(slot) Then writer.WriteElement("CoversHidePanel" & CInt(slot), settings.amib(slot))
            Next
        End Sub

        ''' <summary>
        ''' Headers 0 and 1 are always written, headers 2 to 4 only when nonzero, and a font goes
        ''' with each written header below index 3; so with header 2 set to zero, AP_AlbumFont2 is
        ''' not saved.
        ''' </summary>
        Public Shared Sub SaveArtworkPanel(writer As XmlSettingsWriter, prefix As String, panel As TagColumnSettings)
            writer.WriteElement(prefix & "NavigatorArtworkAutoColour", panel._autoSize)
            For i = 0 To 4
                If i < 2 OrElse panel._sortTags(i) <> 0 Then
                    writer.WriteElement(prefix & "AP_Header" & (i + 1), CByte(panel._sortTags(i)))
                    If i < 3 Then
                        Dim l As String
                        Select Case i
                            Case 0
                                l = "AP_AlbumFont"
                            Case 1
                                l = "AP_AlbumArtistFont"
                            Case Else
                                l = "AP_AlbumFont2"
                        End Select
                        writer.WriteElement(prefix & l, panel._fonts(i))
                    End If
                End If
            Next
            writer.WriteElement(prefix & "AP_ExpandedTitle", CByte(panel._secondaryTag))
            writer.WriteElement(prefix & "NavigatorArtworkGroupSubHeader", CByte(panel._primaryTag))
            writer.WriteElement(prefix & "NavigatorArtworkExtraFields", panel._backupTags, True)
            writer.WriteElement(prefix & "NavigatorArtworkShowTracksLove", panel._wrapText)
            writer.WriteElement(prefix & "NavigatorArtworkShowTracksRating", panel._showCounts)
            writer.WriteElement(prefix & "AP_SubHeaderFont", panel._headerFont)
            writer.WriteElement(prefix & "AP_Line1Font", panel._bodyFont)
            writer.WriteElement(prefix & "AP_Line2Font", panel._footerFont)
            writer.WriteElement(prefix & "AP_MaxColumns", panel._columnCount)
        End Sub

        ''' <summary>
        ''' Caches the list of saved view files and the views loaded from them. Revision grows on
        ''' every invalidation and every save, so a caller holding an older number can tell that
        ''' names or views changed.
        ''' </summary>
        Public NotInheritable Class SavedViewManager
            Public Shared Revision As Integer = 1
            Private Shared _viewNames() As String = Nothing
            ''' <summary>
            ''' Case-insensitive name-to-view cache, so "Rock" and "rock" share one entry; failed
            ''' loads are stored as Nothing.
            ''' </summary>
            Private Shared ReadOnly _views As New Dictionary(Of String, LayoutSnapshot)(17, StringComparer.OrdinalIgnoreCase)

            ''' <summary>
            ''' Drops the name list and bumps Revision; views already in _views stay cached.
            ''' </summary>
            Public Shared Sub InvalidateViewCache()
                Revision += 1
                _viewNames = Nothing
            End Sub

            ''' <summary>
            ''' Lists .mbv files in the top level of the views folder and sorts the names
            ''' case-insensitively. Any failure is swallowed and yields the names gathered so far,
            ''' possibly unsorted. The result is cached until InvalidateViewCache or SaveView clears
            ''' it.
            ''' </summary>
            Public Shared Function GetViewNames() As String()
                If _viewNames Is Nothing Then
                    Dim names As New List(Of String)
                    Try
                        Dim folder As FolderPath = FolderPath.acpw(AppEnvironment.adin, "Saved Settings\Views")
                        For Each file As FilePath2 In FileServices.FileServices.FileSearch.yrh(folder, "*.mbv", FileServices.SearchOption.TopDirectoryOnly, False)
                            names.Add(file.GetNameWithoutExtension())
                        Next
                        names.Sort(StringComparer.OrdinalIgnoreCase)
                    Catch
                    End Try
                    _viewNames = names.ToArray
                End If
                Return _viewNames
            End Function

            ''' <summary>
            ''' Returns the cached view for the name, or reads its .mbv file, builds a snapshot from
            ''' the common keys and then loads the block that matches its layout. Null names return
            ''' Nothing without touching the cache.
            ''' </summary>
            Public Shared Function LoadView(name As String) As LayoutSnapshot
                If name Is Nothing Then Return Nothing

                Dim view As LayoutSnapshot = Nothing
                If Not _views.TryGetValue(name, view) Then
                    Try
                        Dim file As FilePath2 = TempFiles.ResolveFile(AppEnvironment.adin, "Saved Settings\Views\" & name & ".mbv")
                        Dim reader As New SettingsReader(file, False, Nothing)
                        view = New LayoutSnapshot(New ContentLayoutKey(CType(reader.znz("PanelLayout"), ContentLayout), name)) With {
                            .UseDefaults = reader.zny("Locked"),
                            .Columns = reader.zov("Fields.MediaField", False).ToArray,
                            .SortState = CType(reader.zob("SortOverride"), SortMode),
                            .SortKeys = reader.zox("SortColumns.ColumnSortOrder").ToArray,
                            .ShowHidden = reader.zny("ConsolidateAlbums"),
                            .GroupTag = reader.zoa("Grouping")}
                        ' Only these four layouts carry an extra block; any other layout keeps
                        ' only the common fields.
                        Select Case view.Layout.adia
                            Case ContentLayout.TrackDetail
                                view.Filter = New RowStyle
                                ContentLayoutSettings.LoadTrackDetailSettings(reader, view.Filter)
                            Case ContentLayout.AlbumAndTracks
                                view.Source = New ColumnTemplate
                                ContentLayoutSettings.LoadAlbumLayoutSettings(reader, view.Source)
                            Case ContentLayout.Jukebox
                                view.TagSettings = New TagViewSettings
                                ContentLayoutSettings.LoadJukeboxSettings(reader, view.TagSettings)
                            Case ContentLayout.Artwork
                                view.ViewState = New ColumnSettings
                                ContentLayoutSettings.LoadArtworkSettings(reader, view.ViewState)
                        End Select
                    Catch
                        view = Nothing
                    End Try
                    ' Stored even when Nothing, so a broken file is read at most once per name;
                    ' later calls return Nothing until SaveView replaces the entry.
                    _views(name) = view
                End If
                Return view
            End Function

            ''' <summary>
            ''' Writes the view file unless checkLocked is set and the view is locked, in which case
            ''' only a status message is shown. Either way the name list is cleared, Revision grows
            ''' and the in-memory view replaces the cached one, so a locked view's changes remain in
            ''' memory though not on disk.
            ''' </summary>
            Public Shared Sub SaveView(name As String, view As LayoutSnapshot, checkLocked As Boolean)
                If checkLocked AndAlso view.UseDefaults Then
                    StatusReporter.ikk(String.Format(Localiser.GetText("Main.msg.Tavilacns", "The active view: {0} is locked and changes have not been saved."), name))
                Else
                    Dim file As FilePath2 = TempFiles.ResolveFile(AppEnvironment.adin, "Saved Settings\Views\" & name & ".mbv")
                    Using writer As New XmlSettingsWriter(file)
                        ' The XML declaration and root element are written by hand, so the closing
                        ' root tag below must stay the last line written.
                        writer.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
                        writer.WriteLine("<ApplicationSettings xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"">")
                        writer.WriteElement("PanelLayout", CByte(view.Layout.adia))
                        writer.WriteElement("Locked", view.UseDefaults)
                        writer.WriteElement("Fields", view.Columns)
                        writer.WriteElement("SortOverride", CInt(view.SortState))
                        writer.WriteElement("SortColumns", view.SortKeys)
                        writer.WriteElement("Grouping", CByte(view.GroupTag))
                        writer.WriteElement("ConsolidateAlbums", view.ShowHidden)
                        Select Case view.Layout.adia
                            Case ContentLayout.TrackDetail
                                ContentLayoutSettings.SaveTrackDetailSettings(writer, view.Filter)
                            Case ContentLayout.AlbumAndTracks
                                ContentLayoutSettings.SaveAlbumLayoutSettings(writer, view.Source)
                            Case ContentLayout.Jukebox
                                ContentLayoutSettings.SaveJukeboxSettings(writer, view.TagSettings)
                            Case ContentLayout.Artwork
                                ContentLayoutSettings.SaveArtworkSettings(writer, view.ViewState)
                        End Select
                        writer.WriteLine("</ApplicationSettings>")
                    End Using
                End If
                _viewNames = Nothing
                Revision += 1
                _views(name) = view
            End Sub
        End Class

        ''' <summary>
        ''' Shared signature for the load and save lambdas, so both walk the same kind, prefix and
        ''' album-view triples.
        ''' </summary>
        Friend Delegate Sub NavigatorPanelInvoker(kind As PlaylistKind, prefix As String, hasAlbumView As Boolean)
    End Class

    ''' <summary>
    ''' File manager panel height, clamped to zero or more on load.
    ''' </summary>
    Public NotInheritable Class FileManagerPanelSettings
        Public Shared FileManagerPanelHeight As Integer

        Public Shared Sub Load(reader As SettingsReader)
            FileManagerPanelHeight = reader.zob("FM_PanelHeight")
            If FileManagerPanelHeight < 0 Then FileManagerPanelHeight = 0
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter)
            writer.WriteElement("FM_PanelHeight", FileManagerPanelHeight)
        End Sub
    End Class

    ''' <summary>
    ''' Now playing bar height, default tab and display flags; the height is clamped to zero or
    ''' more.
    ''' </summary>
    Public NotInheritable Class NowPlayingBarSettings
        Public Shared Height As Integer
        Public Shared DefaultTab As Integer
        Public Shared TheatreModeBottomPane As String
        Public Shared AutoColour As Boolean
        Public Shared ShowLyricsBottom As Boolean
        Public Shared ShowArtist As Boolean

        Public Shared Sub Load(reader As SettingsReader)
            Height = reader.zob("NPB_Height")
            If Height < 0 Then Height = 0
            DefaultTab = reader.zob("NPB_DefaultTab")
            TheatreModeBottomPane = reader.znw("TrackAndArtistTheatreModeBottomPane")
            AutoColour = reader.zny("NPB_AutoColor")
            ShowLyricsBottom = reader.zny("TrackAndArtistShowLyricsBottom")
            ShowArtist = reader.zny("NPB_ShowArtist")
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter)
            writer.WriteElement("NPB_Height", Height)
            writer.WriteElement("NPB_DefaultTab", DefaultTab)
            writer.WriteElement("NPB_AutoColor", AutoColour)
            writer.WriteElement("TrackAndArtistTheatreModeBottomPane", TheatreModeBottomPane)
            writer.WriteElement("TrackAndArtistShowLyricsBottom", ShowLyricsBottom)
            writer.WriteElement("NPB_ShowArtist", ShowArtist)
        End Sub
    End Class

    ''' <summary>
    ''' A–Z jump bar orientation, stored as its integer value, and the multi-letter flag.
    ''' </summary>
    Public NotInheritable Class AzJumpBarSettings
        Public Shared Orientation As Orientation
        Public Shared MultiLetter As Boolean

        Public Shared Sub Load(reader As SettingsReader)
            Orientation = CType(reader.zob("NavigatorAzOrientation"), Orientation)
            MultiLetter = reader.zny("NavigatorAzMultiLetter")
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter)
            writer.WriteElement("NavigatorAzOrientation", CInt(Orientation))
            writer.WriteElement("NavigatorAzMultiLetter", MultiLetter)
        End Sub
    End Class

    ''' <summary>
    ''' Status bar display flags read and written under matching keys.
    ''' </summary>
    Public NotInheritable Class StatusBarSettings
        Public Shared ShowFlipButtons As Boolean
        Public Shared ShowStats As Boolean
        Public Shared ShowPlayTimeRemaining As Boolean
        Public Shared SummaryRounded As Boolean

        Public Shared Sub Load(reader As SettingsReader)
            ShowFlipButtons = reader.zny("ShowPanelFlipButtons")
            ShowStats = reader.zny("SB_ShowStats")
            SummaryRounded = reader.zny("NavigatorSummaryInfoRounded")
            ShowPlayTimeRemaining = reader.zny("ShowPlayTimeRemaining")
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter)
            writer.WriteElement("ShowPanelFlipButtons", ShowFlipButtons)
            writer.WriteElement("SB_ShowStats", ShowStats)
            writer.WriteElement("NavigatorSummaryInfoRounded", SummaryRounded)
            writer.WriteElement("ShowPlayTimeRemaining", ShowPlayTimeRemaining)
        End Sub
    End Class

    ''' <summary>
    ''' Music explorer layout. AlbumPanelState is created only when the file has MEX_AP_Header1 and
    ''' saved only when it exists.
    ''' </summary>
    Public NotInheritable Class MusicExplorerSettings
        Public Shared HideArtistStats As Boolean
        Public Shared FilterPanelWidth As Integer
        Public Shared FilterField As TagCode
        Public Shared FilterThumbShow As Boolean
        Public Shared FilterSort As GroupingType
        Public Shared FilterGroupBy As TagCode
        Public Shared FilterGroupByFirstLetter As Boolean
        Public Shared FilterPanelHidden As Boolean
        Public Shared TopTracksHidden As Boolean
        Public Shared TopTracksPanelWidth As Integer
        Public Shared TopTracksTitleField As TagCode
        Public Shared TopTracksSortBy As TagCode
        Public Shared Links As List(Of TagCode)
        Public Shared CustomHeaderImage As FilePath2
        Public Shared AlbumSort As SortOrder2
        Public Shared AlbumGroupBy As TagCode
        Public Shared AlbumGroupByCompressed As Boolean
        Public Shared AlbumPanelState As TagColumnSettings
        Public Shared AlbumPanelFields(3) As TagCode
        Public Shared AlbumPanelFonts(3) As Font
        Public Shared AlbumPanelContrasts(3) As Integer

        Public Shared Sub Load(reader As SettingsReader)
            HideArtistStats = reader.zny("MEX_HideArtistStats")
            FilterPanelWidth = reader.zob("MEX_FilterPanelWidth")
            FilterPanelHidden = reader.zny("MEX_FilterPanelHide")
            FilterField = reader.zoa("MEX_FilterField")
            FilterThumbShow = reader.zny("MEX_FilterThumbShow")
            FilterSort = CType(reader.zob("MEX_FilterSort"), GroupingType)
            FilterGroupBy = reader.zoa("MEX_FilterGroupBy")
            FilterGroupByFirstLetter = reader.zny("MEX_FilterGroupByFirstLetter")
            TopTracksPanelWidth = reader.zob("MEX_TopTracksPanelWidth")
            TopTracksHidden = reader.zny("MEX_TopTacksHide")
            TopTracksSortBy = reader.zoa("MEX_TopTracksSortBy")
            TopTracksTitleField = reader.zoa("MEX_TopTracksTitleField")
            ' A zero sort field falls back to MEX_RankByRating: rating when set, otherwise play
            ' count.
            If TopTracksSortBy = 0 Then
                If reader.zny("MEX_RankByRating") Then
                    TopTracksSortBy = TagCode.Rating
                Else
                    TopTracksSortBy = TagCode.FilePlayCount
                End If
            End If
            Links = reader.zot("MEX_Links.int")
            ' An empty link list is seeded with two fixed tag codes.
            If Links.Count = 0 Then
                Links.Add(CType(59, TagCode))
                Links.Add(CType(105, TagCode))
            End If
            CustomHeaderImage = reader.zoi("MEX_CustomHeaderImage")
            For i = 0 To 3
                AlbumPanelFields(i) = reader.zoa("MEX_AlbumPanelField" & i)
                AlbumPanelFonts(i) = reader.zog("MEX_AlbumPanelFont" & i)
                AlbumPanelContrasts(i) = reader.zob("MEX_AlbumPanelContrast" & i)
            Next
            AlbumSort = CType(reader.zob("MEX_AlbSort"), SortOrder2)
            AlbumGroupBy = reader.zoa("MEX_AlbGroupBy")
            AlbumGroupByCompressed = reader.zny("MEX_AlbGroupByCompressed")
            ' The album panel reuses the artwork panel reader with the "MEX_" prefix; without
            ' MEX_AP_Header1 the field keeps its previous value, which may be Nothing.
            If reader.znu("MEX_AP_Header1") Then
                AlbumPanelState = New TagColumnSettings
                ContentLayoutSettings.LoadArtworkPanel(reader, "MEX_", AlbumPanelState)
            End If
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter)
            writer.WriteElement("MEX_HideArtistStats", HideArtistStats)
            writer.WriteElement("MEX_FilterPanelWidth", FilterPanelWidth)
            writer.WriteElement("MEX_FilterPanelHide", FilterPanelHidden)
            writer.WriteElement("MEX_FilterField", CByte(FilterField))
            writer.WriteElement("MEX_FilterThumbShow", FilterThumbShow)
            writer.WriteElement("MEX_FilterSort", CInt(FilterSort))
            writer.WriteElement("MEX_FilterGroupBy", CByte(FilterGroupBy))
            writer.WriteElement("MEX_FilterGroupByFirstLetter", FilterGroupByFirstLetter)
            writer.WriteElement("MEX_TopTracksPanelWidth", TopTracksPanelWidth)
            writer.WriteElement("MEX_TopTacksHide", TopTracksHidden)
            writer.WriteElement("MEX_TopTracksTitleField", CByte(TopTracksTitleField))
            writer.WriteElement("MEX_TopTracksSortBy", CByte(TopTracksSortBy))
            writer.WriteElement("MEX_Links", Links, True)
            writer.WriteOptionalPath("MEX_CustomHeaderImage", CustomHeaderImage)
            For i = 0 To 3
                writer.WriteElement("MEX_AlbumPanelField" & i, CByte(AlbumPanelFields(i)))
                writer.WriteElement("MEX_AlbumPanelFont" & i, AlbumPanelFonts(i))
                writer.WriteElement("MEX_AlbumPanelContrast" & i, AlbumPanelContrasts(i))
            Next
            writer.WriteElement("MEX_AlbSort", CInt(AlbumSort))
            writer.WriteElement("MEX_AlbGroupBy", CByte(AlbumGroupBy))
            writer.WriteElement("MEX_AlbGroupByCompressed", AlbumGroupByCompressed)
            ' Skipped when no album panel was loaded, so a file without the block is saved without
            ' it.
            If AlbumPanelState IsNot Nothing Then ContentLayoutSettings.SaveArtworkPanel(writer, "MEX_", AlbumPanelState)
        End Sub
    End Class

    ''' <summary>
    ''' Tag panel collapsed flag, source, fields and the last panel slot and index.
    ''' </summary>
    Public NotInheritable Class TagPanelSettings
        Public Shared PanelCollapsed As Boolean
        Public Shared TagSource As ViewMode
        Public Shared TagFields As List(Of TagCode)
        Public Shared LastPanel As PanelSlot
        Public Shared LastIndex As Integer

        Public Shared Sub Load(reader As SettingsReader)
            PanelCollapsed = reader.zny("TAG_PanelCollapsed")
            TagSource = CType(reader.zob("TAG_Source"), ViewMode)
            TagFields = reader.zot("TAG_Fields.int")
            LastPanel = CType(reader.zob("TAG_LastPanel"), PanelSlot)
            LastIndex = reader.zob("TAG_LastIndex")
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter)
            writer.WriteElement("TAG_PanelCollapsed", PanelCollapsed)
            writer.WriteElement("TAG_Source", CInt(TagSource))
            writer.WriteElement("TAG_Fields", TagFields, True)
            writer.WriteElement("TAG_LastPanel", CInt(LastPanel))
            writer.WriteElement("TAG_LastIndex", LastIndex)
        End Sub
    End Class

    ''' <summary>
    ''' Column browser settings. Only the orientation is read and written on every pass; the rest is
    ''' handled only for flag values below SaveFlags.Layout.
    ''' </summary>
    Public NotInheritable Class QuickBrowseSettings
        Public Shared QuickBrowseHeight As Integer
        Public Shared QuickBrowseWidth As Integer
        Public Shared SideBySideWidth As Integer
        Public Shared QuickBrowseOrientation As ArtworkShape
        Public Shared ShowCount As Boolean
        Public Shared VisibleNotPlaylists As Boolean
        Public Shared ReadOnly BrowserFields(7) As TagCode
        Public Shared ReadOnly SizeAdjustments(7) As Single
        Public Shared ReadOnly SortOrders(7) As SortOrder
        Public Shared ReadOnly SortByCount(7) As Boolean

        Public Shared Sub Load(reader As SettingsReader, flags As SaveFlags)
            QuickBrowseOrientation = CType(reader.zob("NavigatorQuickBrowseOrientation"), ArtworkShape)
            If flags < SaveFlags.Layout Then
                QuickBrowseHeight = reader.zob("NavigatorQuickBrowseHeight")
                QuickBrowseWidth = reader.zob("NavigatorQuickBrowseWidth")
                SideBySideWidth = reader.zob("CB_PanelWidthSbS")
                ShowCount = reader.zny("NavigatorQuickBrowseShowCount")
                VisibleNotPlaylists = reader.zny("NavigatorQuickBrowseVisibleNotPlaylists")
                BrowserFields(0) = reader.zoa("NavigatorTrackBrowserPrimaryFilter")
                BrowserFields(1) = reader.zoa("NavigatorTrackBrowserPrimary2Filter")
                BrowserFields(2) = reader.zoa("NavigatorTrackBrowserSecondaryFilter")
                BrowserFields(3) = reader.zoa("NavigatorTrackBrowserTertiaryFilter")
                ' Fields 0 to 3 use the named keys read above and 4 to 7 use numbered keys. Size
                ' adjustments are stored as whole percentages, so a stored 25 reads as 0.25.
                For i = 0 To 7
                    If i >= 4 Then BrowserFields(i) = reader.zoa("NavigatorTrackBrowser" & i & "Filter")
                    SizeAdjustments(i) = reader.zob("CB_SizeAdj" & i) / 100.0F
                    SortOrders(i) = CType(reader.zob("NavigatorTrackBrowserSort" & i), SortOrder)
                    SortByCount(i) = reader.zny("NavigatorTrackBrowserSortByCount" & i)
                Next
                ' On recovery, fields that are set move forward in order together with their sort
                ' settings and the rest are cleared: [A, 0, B, 0, …] becomes [A, B, 0, …]. Size
                ' adjustments are not moved.
                If SettingsLoader.RecoveredFromBackup Then
                    Dim target As Integer = 0
                    For i = 0 To 7
                        If BrowserFields(i) <> 0 Then
                            If i > target Then
                                BrowserFields(target) = BrowserFields(i)
                                SortByCount(target) = SortByCount(i)
                                SortOrders(target) = SortOrders(i)
                            End If
                            target += 1
                        End If
                    Next
                    For i = target To 7
                        BrowserFields(i) = TagCode.None
                    Next
                End If
            End If
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter, flags As SaveFlags)
            writer.WriteElement("NavigatorQuickBrowseOrientation", CInt(QuickBrowseOrientation))
            If flags < SaveFlags.Layout Then
                writer.WriteElement("NavigatorQuickBrowseHeight", QuickBrowseHeight)
                writer.WriteElement("NavigatorQuickBrowseWidth", QuickBrowseWidth)
                writer.WriteElement("CB_PanelWidthSbS", SideBySideWidth)
                writer.WriteElement("NavigatorQuickBrowseShowCount", ShowCount)
                writer.WriteElement("NavigatorQuickBrowseVisibleNotPlaylists", VisibleNotPlaylists)
                writer.WriteElement("NavigatorTrackBrowserPrimaryFilter", CByte(BrowserFields(0)))
                writer.WriteElement("NavigatorTrackBrowserPrimary2Filter", CByte(BrowserFields(1)))
                writer.WriteElement("NavigatorTrackBrowserSecondaryFilter", CByte(BrowserFields(2)))
                writer.WriteElement("NavigatorTrackBrowserTertiaryFilter", CByte(BrowserFields(3)))
                For i = 0 To 7
                    If i >= 4 Then writer.WriteElement("NavigatorTrackBrowser" & i & "Filter", CByte(BrowserFields(i)))
                    ' A sort order is written only when not None, sort-by-count only when true,
                    ' and a size adjustment only when at least 0.001 from zero. 0.25 is written as
                    ' 25, and 0.125 as 12 because CInt rounds halves to even.
                    If SortOrders(i) <> SortOrder.None Then writer.WriteElement("NavigatorTrackBrowserSort" & i, CInt(SortOrders(i)))
                    If SortByCount(i) Then writer.WriteElement("NavigatorTrackBrowserSortByCount" & i, True)
                    If Math.Abs(SizeAdjustments(i)) >= 0.001 Then writer.WriteElement("CB_SizeAdj" & i, CInt(SizeAdjustments(i) * 100.0F))
                Next
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Now playing form settings, filling three nested holders. Highlight values and the sidebar
    ''' file list height are read and written only on a Full pass.
    ''' </summary>
    Public NotInheritable Class NowPlayingFormSettings
        Public Shared ShowTrackFinder As Boolean
        Public Shared ShowUpcoming As Boolean
        Public Shared PanelLayout As ThumbnailMode
        Public Shared Highlight As Boolean
        Public Shared HighlightColour As Color

        Public Shared Sub Load(reader As SettingsReader, flags As SaveFlags)
            ShowTrackFinder = reader.zny("FormNowPlayingShowTrackFinder")
            ShowUpcoming = reader.zny("PT_ShowUpcoming")
            PanelLayout = CType(reader.zob("FormNowPlayingPanelLayout"), ThumbnailMode)
            Dim showRank As Boolean = False
            ' The rank option stays off unless the key is reported present, then the stored flag
            ' is inverted; it is passed to every field-list read below.
            If reader.znu("FormNowPlayingShowRank") Then showRank = Not reader.zny("FormNowPlayingShowRank")
            If flags = SaveFlags.Full Then
                Highlight = reader.zny("FormNowPlayingHighlight")
                HighlightColour = reader.zoj("HighlightColour")
                NowPlayingSidebarSettings.FileListHeight = reader.zob("FormNowPlayingSidebarFileListHeight")
            End If
            ' NowPlayingThumbLarge, when set, forces Large over PT_ThumbSize; Save writes only
            ' PT_ThumbSize.
            If reader.zny("NowPlayingThumbLarge") Then
                NowPlayingSidebarSettings.ThumbSize = ArtworkSize.Large
            Else
                NowPlayingSidebarSettings.ThumbSize = CType(reader.zob("PT_ThumbSize"), ArtworkSize)
            End If
            For i = 0 To 2
                NowPlayingSidebarSettings.ThumbFields(i) = reader.zoa("NowPlayingThumbFields" & i)
                NowPlayingSidebarSettings.ThumbFonts(i) = reader.zog("NowPlayingThumbFonts" & i)
                NowPlayingSidebarSettings.ThumbContrasts(i) = reader.zob("NowPlayingThumbContrast" & i)
                NowPlayingSidebarSettings.ThumbFieldsRight(i) = reader.zoa("PT_ThumbFieldsR" & i)
                NowPlayingSidebarSettings.ThumbFontsRight(i) = reader.zog("PT_ThumbFontsR" & i)
                NowPlayingSidebarSettings.ThumbContrastsRight(i) = reader.zob("PT_ThumbContrastR" & i)
            Next
            ' A zero first thumb field means none were saved, so title and artist on the left with
            ' contrasts 100 and 40, and duration on the right with 100, are filled in.
            If NowPlayingSidebarSettings.ThumbFields(0) = 0 Then
                NowPlayingSidebarSettings.ThumbFields(0) = TagCode.Title
                NowPlayingSidebarSettings.ThumbFields(1) = TagCode.Artist
                NowPlayingSidebarSettings.ThumbContrasts(0) = 100
                NowPlayingSidebarSettings.ThumbContrasts(1) = 40
                NowPlayingSidebarSettings.ThumbFieldsRight(0) = TagCode.FileDuration
                NowPlayingSidebarSettings.ThumbContrastsRight(0) = 100
            End If
            ' Each field list read below gets its own default column set when the file gives none.
            NowPlayingSidebarSettings.SidebarFields = reader.zov("FormNowPlayingSidebarFields.MediaField", showRank)
            If NowPlayingSidebarSettings.SidebarFields.Count = 0 Then
                NowPlayingSidebarSettings.SidebarFields = New List(Of ColumnDefinition)(GroupingTags.CreateTagItems(New TagCode() {TagCode.StatusAlert, TagCode.Rank, TagCode.Title, TagCode.Artist}))
            End If
            NowPlayingSidebarSettings.SidebarAlbumFields = reader.zov("FormNowPlayingSidebarFieldsAlbTr.MediaField", showRank)
            If NowPlayingSidebarSettings.SidebarAlbumFields.Count = 0 Then
                ' A new list holding the same items, so later changes to one list do not alter the
                ' other.
                NowPlayingSidebarSettings.SidebarAlbumFields = New List(Of ColumnDefinition)(NowPlayingSidebarSettings.SidebarFields)
            End If
            NowPlayingBottomPanelSettings.BottomPanelHeight = reader.zob("FormNowPlayingBottomPanelHeight")
            NowPlayingBottomPanelSettings.BottomPanelFields = reader.zov("FormNowPlayingBottomPanelFields.MediaField", showRank)
            If NowPlayingBottomPanelSettings.BottomPanelFields.Count = 0 Then
                NowPlayingBottomPanelSettings.BottomPanelFields = New List(Of ColumnDefinition)(GroupingTags.CreateTagItems(New TagCode() {TagCode.StatusAlert, TagCode.Rank, TagCode.Title, TagCode.Artist, TagCode.Album, TagCode.DiscAndTrackNo, TagCode.Genre, TagCode.Rating, TagCode.FileDuration}))
            End If
            NowPlayingBottomPanelSettings.BottomPanelAlbumTrackFields = reader.zov("FormNowPlayingBottomPanelAlbTr.MediaField", showRank)
            If NowPlayingBottomPanelSettings.BottomPanelAlbumTrackFields.Count = 0 Then
                NowPlayingBottomPanelSettings.BottomPanelAlbumTrackFields = New List(Of ColumnDefinition)(GroupingTags.CreateTagItems(New TagCode() {TagCode.Artwork, TagCode.StatusAlert, TagCode.DiscAndTrackNo, TagCode.Title, TagCode.Artist, TagCode.Rating, TagCode.FileDuration}))
            End If
            NowPlayingWindowSettings.WindowFields = reader.zov("FormNowPlayingWindowFields.MediaField", showRank)
            If NowPlayingWindowSettings.WindowFields.Count = 0 Then
                NowPlayingWindowSettings.WindowFields = New List(Of ColumnDefinition)(GroupingTags.CreateTagItems(New TagCode() {TagCode.StatusAlert, TagCode.Rank, TagCode.Title, TagCode.Artist, TagCode.FileDuration}))
            End If
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter, flags As SaveFlags)
            writer.WriteElement("FormNowPlayingShowTrackFinder", ShowTrackFinder)
            writer.WriteElement("FormNowPlayingPanelLayout", CInt(PanelLayout))
            writer.WriteElement("PT_ShowUpcoming", ShowUpcoming)
            If flags = SaveFlags.Full Then
                writer.WriteElement("FormNowPlayingHighlight", Highlight)
                writer.WriteElement("HighlightColour", HighlightColour)
                writer.WriteElement("FormNowPlayingSidebarFileListHeight", NowPlayingSidebarSettings.FileListHeight)
            End If
            writer.WriteElement("PT_ThumbSize", CInt(NowPlayingSidebarSettings.ThumbSize))
            For i = 0 To 2
                writer.WriteElement("NowPlayingThumbFields" & i, CByte(NowPlayingSidebarSettings.ThumbFields(i)))
                writer.WriteElement("NowPlayingThumbFonts" & i, NowPlayingSidebarSettings.ThumbFonts(i))
                writer.WriteElement("NowPlayingThumbContrast" & i, NowPlayingSidebarSettings.ThumbContrasts(i))
                writer.WriteElement("PT_ThumbFieldsR" & i, CByte(NowPlayingSidebarSettings.ThumbFieldsRight(i)))
                writer.WriteElement("PT_ThumbFontsR" & i, NowPlayingSidebarSettings.ThumbFontsRight(i))
                writer.WriteElement("PT_ThumbContrastR" & i, NowPlayingSidebarSettings.ThumbContrastsRight(i))
            Next
            writer.WriteElement("FormNowPlayingSidebarFields", NowPlayingSidebarSettings.SidebarFields)
            writer.WriteElement("FormNowPlayingSidebarFieldsAlbTr", NowPlayingSidebarSettings.SidebarAlbumFields)
            writer.WriteElement("FormNowPlayingBottomPanelHeight", NowPlayingBottomPanelSettings.BottomPanelHeight)
            writer.WriteElement("FormNowPlayingBottomPanelFields", NowPlayingBottomPanelSettings.BottomPanelFields)
            writer.WriteElement("FormNowPlayingBottomPanelAlbTr", NowPlayingBottomPanelSettings.BottomPanelAlbumTrackFields)
            writer.WriteElement("FormNowPlayingWindowFields", NowPlayingWindowSettings.WindowFields)
        End Sub

        Public NotInheritable Class NowPlayingWindowSettings
            Public Shared WindowFields As List(Of ColumnDefinition)
        End Class

        ''' <summary>
        ''' Sidebar list fields and three thumbnail lines each on the left and the right side.
        ''' </summary>
        Public NotInheritable Class NowPlayingSidebarSettings
            Public Shared FileListHeight As Integer
            Public Shared SidebarFields As List(Of ColumnDefinition)
            Public Shared SidebarAlbumFields As List(Of ColumnDefinition)
            Public Shared ThumbSize As ArtworkSize
            Public Shared ReadOnly ThumbFields(2) As TagCode
            Public Shared ReadOnly ThumbFonts(2) As Font
            Public Shared ReadOnly ThumbContrasts(2) As Integer
            Public Shared ReadOnly ThumbFieldsRight(2) As TagCode
            Public Shared ReadOnly ThumbFontsRight(2) As Font
            Public Shared ReadOnly ThumbContrastsRight(2) As Integer
        End Class

        Public NotInheritable Class NowPlayingBottomPanelSettings
            Public Shared BottomPanelHeight As Integer
            Public Shared BottomPanelFields As List(Of ColumnDefinition)
            Public Shared BottomPanelAlbumTrackFields As List(Of ColumnDefinition)
        End Class
    End Class

    ''' <summary>
    ''' Drill-down targets from the artwork panel and the size of its track list.
    ''' </summary>
    Public NotInheritable Class ArtworkDrillDownSettings
        Public Shared DrillDown As ContentLayoutKey
        Public Shared ArtDrillDown As ContentLayoutKey
        Public Shared DrillDownGrouping As AlbumSortKey

        Public Shared Sub Load(reader As SettingsReader)
            DrillDown = New ContentLayoutKey(CType(reader.znz("AP_DrillDown"), ContentLayout), reader.znw("AP_DrillDownView"))
            ' A drill-down that points at the artwork layout itself is replaced with a fixed
            ' layout value, so it never targets the artwork view.
            If DrillDown.adia = ContentLayout.Artwork Then
                DrillDown = New ContentLayoutKey(CType(1, ContentLayout))
            End If
            ArtDrillDown = New ContentLayoutKey(CType(reader.znz("AP_ArtDrillDown"), ContentLayout), reader.znw("AP_ArtDrillDownView"))
            DrillDownGrouping = CType(reader.zob("AP_ArtDrillDownGrouping"), AlbumSortKey)
            ArtworkTracksSizeSettings.TracksHeight = reader.zob("NavigatorArtworkTracksHeight")
            ArtworkTracksSizeSettings.TracksWidth = reader.zob("NavigatorArtworkTracksWidth")
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter)
            writer.WriteElement("NavigatorArtworkTracksHeight", ArtworkTracksSizeSettings.TracksHeight)
            writer.WriteElement("NavigatorArtworkTracksWidth", ArtworkTracksSizeSettings.TracksWidth)
            writer.WriteElement("AP_DrillDown", CByte(DrillDown.adia))
            writer.WriteElement("AP_DrillDownView", DrillDown.adib)
            writer.WriteElement("AP_ArtDrillDown", CByte(ArtDrillDown.adia))
            writer.WriteElement("AP_ArtDrillDownView", ArtDrillDown.adib)
            writer.WriteElement("AP_ArtDrillDownGrouping", CInt(DrillDownGrouping))
        End Sub

        Public NotInheritable Class ArtworkTracksSizeSettings
            Public Shared TracksHeight As Integer
            Public Shared TracksWidth As Integer
        End Class
    End Class

    ''' <summary>
    ''' Now playing view settings. On setup or recovery View is filled with fixed defaults;
    ''' otherwise it is read from NP_ keys and the NP3_ track-info block.
    ''' </summary>
    Public NotInheritable Class NowPlayingSettings
        Public Shared DefaultTab As Integer
        Public Shared AutoColour As Boolean
        Public Shared SidebarWidth As Integer
        Public Shared HideRightSidebar As Boolean
        Public Shared HideStatusBar As Boolean
        Public Shared HideMainPlayer As Boolean
        Public Shared SbPlayerDock As PanelPlacement
        Public Shared PlayingTrackHeight As Integer
        Public Shared ShowUpcomingTracks As Boolean
        Public Shared SortMode As SortMode
        Public Shared SortColumns As ColumnSort()
        Public Shared ReadOnly View As New ViewState

        Public Shared Sub Load(reader As SettingsReader)
            If SettingsLoader.NeedsSetup OrElse SettingsLoader.RecoveredFromBackup Then
                HideStatusBar = True
                DefaultTab = 1
                View.ViewMode = ViewMode3.ArtistPicture
                View.Category = PanelKind.AlbumCoverPicture
                View.Source = ArtworkSize.Medium
                View.LeftFilter = ThumbnailMode.Thumbnail
                View.RightFilter = ThumbnailMode.TrackDetail
                View.PrimaryContent = PanelKind.ArtistBiography
                View.TertiaryContent = PanelKind.Control
                View.QuaternaryContent = PanelKind.PlayingTracks
                View.aike = True
                View.IsHidden = True
                View.Options = New FontSettings
                View.Options._sectionItems(0) = New TagValue() {New TagValue(CType(65, TagCode))}
                View.Options._sectionItems(1) = New TagValue() {New TagValue(CType(32, TagCode))}
                View.Options._sectionItems(2) = New TagValue() {New TagValue(CType(107, TagCode))}
                Dim baseFont As Font
                ' Sections from 3 on get empty item arrays so none is left Nothing.
                For i = 3 To View.Options._sectionItems.Length - 1
                    View.Options._sectionItems(i) = New TagValue() {}
                Next
                ' Fonts are sized from the GUI font, or the message box font when none is set: a
                ' 9-point base gives 10.5 points, 8.25 points bold and 8.25 points.
                baseFont = If(Settings.GuiFont, SystemFonts.MessageBoxFont)
                View.Options._sectionFonts(0) = New Font(baseFont.FontFamily, baseFont.SizeInPoints + 1.5F)
                View.Options._sectionFonts(1) = New Font(baseFont.FontFamily, baseFont.SizeInPoints - 0.75F, FontStyle.Bold)
                View.Options._sectionFonts(2) = New Font(baseFont.FontFamily, baseFont.SizeInPoints - 0.75F)
                View.Options._columnWidths(0) = 70
                View.Options._columnWidths(1) = 100
                View.Options._columnWidths(2) = 70
                View.Options._columnWidths(3) = 70
                View.Options._rowHeights(0) = 1
                View.Options._rowHeights(1) = 1
                View.Options._rowHeights(2) = 1
                View.Options._rowHeights(3) = 1
            Else
                DefaultTab = reader.zob("NP_DefaultTab")
                View.ViewMode = CType(reader.zob("NP_BackFeature"), ViewMode3)
                View.Title = reader.znw("NP_TheatMode")
                View.Category = CType(reader.zob("NP_PictureType"), PanelKind)
                View.Source = CType(reader.zob("NP_CoverSize"), ArtworkSize)
                View.aike = reader.zny("NP_ShowVisualisr")
                View.IsLocked = reader.zny("NP_ShowWaveBar")
                View.LeftFilter = CType(reader.zob("NP_ListTyp"), ThumbnailMode)
                View.RightFilter = CType(reader.zob("NP_PlayListTyp"), ThumbnailMode)
                View.IsHidden = reader.zny("NP_ShowTrakDet")
                View.PrimaryContent = CType(reader.zob("NP_LeftMain"), PanelKind)
                View.SecondaryContent = CType(reader.zob("NP_Main"), PanelKind)
                View.TertiaryContent = CType(reader.zob("NP_RightMain"), PanelKind)
                View.QuaternaryContent = CType(reader.zob("NP_RightSbar"), PanelKind)
                ' With view mode 0 and no NP_LargeAlbumUpgraded key, the left content moves to the
                ' right main slot and the left becomes the control panel.
                If View.ViewMode = 0 AndAlso Not reader.znu("NP_LargeAlbumUpgraded") Then
                    View.TertiaryContent = View.PrimaryContent
                    View.PrimaryContent = PanelKind.Control
                End If
                View.IsExpanded = reader.zny("NP_RightPanOverly")
                SettingsHub.LoadTrackInfoSettings(reader, View.Options, "NP3_")
                HideStatusBar = reader.zny("NP_HideStatusBar")
            End If
            View.Options._customFontsEnabled = True
            AutoColour = reader.zny("NP_AutoColor")
            ' Sort state is reset on every load and is not saved.
            SortColumns = New ColumnSort() {}
            SortMode = SortMode.None
            SbPlayerDock = CType(reader.zob("NP_SBPlayerDock"), PanelPlacement)
            SidebarWidth = reader.zob("NP_RightSBWidth")
            HideRightSidebar = reader.zny("NP_HideRightSB")
            HideMainPlayer = reader.zny("NP_HideMainPlayer")
            PlayingTrackHeight = reader.zob("NP_PlayingTrHeight")
            ShowUpcomingTracks = reader.zny("NP_ShowUpcomingTracks")
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter)
            writer.WriteElement("NP_DefaultTab", DefaultTab)
            writer.WriteElement("NP_AutoColor", AutoColour)
            writer.WriteElement("NP_BackFeature", CInt(View.ViewMode))
            writer.WriteElement("NP_TheatMode", View.Title)
            writer.WriteElement("NP_PictureType", CInt(View.Category))
            writer.WriteElement("NP_CoverSize", CInt(View.Source))
            writer.WriteElement("NP_ShowVisualisr", View.aike)
            writer.WriteElement("NP_ShowWaveBar", View.IsLocked)
            writer.WriteElement("NP_ListTyp", CInt(View.LeftFilter))
            writer.WriteElement("NP_PlayListTyp", CInt(View.RightFilter))
            writer.WriteElement("NP_ShowTrakDet", View.IsHidden)
            writer.WriteElement("NP_LeftMain", CInt(View.PrimaryContent))
            writer.WriteElement("NP_Main", CInt(View.SecondaryContent))
            writer.WriteElement("NP_RightMain", CInt(View.TertiaryContent))
            writer.WriteElement("NP_RightSbar", CInt(View.QuaternaryContent))
            writer.WriteElement("NP_RightPanOverly", View.IsExpanded)
            writer.WriteElement("NP_SBPlayerDock", CInt(SbPlayerDock))
            SettingsHub.SaveTrackInfoSettings(writer, View.Options, "NP3_")
            writer.WriteElement("NP_RightSBWidth", SidebarWidth)
            writer.WriteElement("NP_HideRightSB", HideRightSidebar)
            writer.WriteElement("NP_HideStatusBar", HideStatusBar)
            writer.WriteElement("NP_HideMainPlayer", HideMainPlayer)
            writer.WriteElement("NP_PlayingTrHeight", PlayingTrackHeight)
            writer.WriteElement("NP_ShowUpcomingTracks", ShowUpcomingTracks)
            ' Always written as true, so the content shift in Load runs at most once for a file
            ' saved by this code.
            writer.WriteElement("NP_LargeAlbumUpgraded", True)
        End Sub
    End Class

    ''' <summary>
    ''' Mini player settings. On setup LargeArtwork is set true instead of read.
    ''' </summary>
    Public NotInheritable Class MiniPlayerSettings
        Public Shared Dock As DockStyle
        Public Shared TopMost As Boolean
        Public Shared Opacity As Double
        Public Shared ModernLayout As Boolean
        Public Shared WideWhenDocked As Boolean
        Public Shared HideTaskbar As Boolean
        Public Shared LargeArtwork As Boolean
        Public Shared ShowRatings As Boolean
        Public Shared ShowLastFmLove As Boolean
        Public Shared ShowSpectrum As Boolean
        Public Shared PlaylistType As ThumbnailMode
        Public Shared ShowUpcomingTracks As Boolean
        Public Shared ReadOnly Fields(3) As TagCode
        Public Shared ReadOnly Fonts(3) As Font
        Public Shared ReadOnly Contrasts(3) As Integer

        Public Shared Sub Load(reader As SettingsReader)
            If SettingsLoader.NeedsSetup Then
                LargeArtwork = True
            Else
                LargeArtwork = reader.zny("MP_LargeArtwork")
            End If
            Dock = CType(reader.zob("PlayerMiniPlayerDock"), DockStyle)
            TopMost = reader.zny("PlayerMiniPlayerTopMost")
            Opacity = reader.zoe("MP_Opacity")
            ModernLayout = reader.zny("PlayerMiniPlayerMod")
            WideWhenDocked = reader.zny("Mini_WideWhenDocked")
            For i = 0 To 3
                Fields(i) = reader.zoa("MiniPlayerFields" & i)
                Fonts(i) = reader.zog("MiniPlayerFonts" & i)
                Contrasts(i) = reader.zob("MiniPlayerContrast" & i)
            Next
            ' A zero first field means none were saved: title and artist with contrasts 100 and 40
            ' are filled in.
            If Fields(0) = 0 Then
                Fields(0) = TagCode.Title
                Fields(1) = TagCode.Artist
                Contrasts(0) = 100
                Contrasts(1) = 40
            End If
            ShowRatings = reader.zny("PlayerMiniPlayerShowRatings")
            ShowLastFmLove = reader.zny("PlayerMiniPlayerShowLastFmLove")
            ShowSpectrum = reader.zny("PlayerMiniPlayerShowSpectrum")
            HideTaskbar = reader.zny("PlayerMiniPlayerHideTaskbar")
            PlaylistType = CType(reader.zob("MP_PlaylistType"), ThumbnailMode)
            ShowUpcomingTracks = reader.zny("MP_ShowUpcomingTracks")
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter)
            writer.WriteElement("PlayerMiniPlayerDock", CInt(Dock))
            writer.WriteElement("PlayerMiniPlayerTopMost", TopMost)
            writer.WriteElement("MP_Opacity", Opacity)
            writer.WriteElement("PlayerMiniPlayerMod", ModernLayout)
            writer.WriteElement("Mini_WideWhenDocked", WideWhenDocked)
            For i = 0 To 3
                writer.WriteElement("MiniPlayerFields" & i, CByte(Fields(i)))
                writer.WriteElement("MiniPlayerFonts" & i, Fonts(i))
                writer.WriteElement("MiniPlayerContrast" & i, Contrasts(i))
            Next
            writer.WriteElement("MP_LargeArtwork", LargeArtwork)
            writer.WriteElement("PlayerMiniPlayerShowRatings", ShowRatings)
            writer.WriteElement("PlayerMiniPlayerShowLastFmLove", ShowLastFmLove)
            writer.WriteElement("PlayerMiniPlayerShowSpectrum", ShowSpectrum)
            writer.WriteElement("PlayerMiniPlayerHideTaskbar", HideTaskbar)
            writer.WriteElement("MP_PlaylistType", CInt(PlaylistType))
            writer.WriteElement("MP_ShowUpcomingTracks", ShowUpcomingTracks)
        End Sub

        ''' <summary>
        ''' Undocked, the layout is compact when ModernLayout is off; docked, it is compact when
        ''' WideWhenDocked is off.
        ''' </summary>
        Public Shared Function IsCompactLayout() As Boolean
            Return Not If(Dock = DockStyle.None, ModernLayout, WideWhenDocked)
        End Function

        ''' <summary>
        ''' Text scrolling is held by PlayerControlSettings, not here.
        ''' </summary>
        Public Shared Function TextScrollEnabled() As Boolean
            Return PlayerControlSettings.TextScroll
        End Function

        Public Shared Sub SetTextScroll(value As Boolean)
            PlayerControlSettings.TextScroll = value
        End Sub
    End Class

    ''' <summary>
    ''' Lyrics panel settings; the fonts, colour, placeholder text and alignment are handled only on
    ''' a Full pass.
    ''' </summary>
    Public NotInheritable Class LyricsPanelSettings
        Public Shared Height As Integer
        Public Shared LyricsFont As Font
        Public Shared BoldLyricsFont As Font
        Public Shared CustomColourEnabled As Boolean
        Public Shared CustomColour As Color
        Public Shared Source As ViewMode
        Public Shared NoLyricsText As String
        Public Shared TextAlign As TextAlignment

        Public Shared Sub Load(reader As SettingsReader, flags As SaveFlags)
            ' On setup or recovery, source and height copy the primary track info panel's current
            ' values.
            If SettingsLoader.NeedsSetup OrElse SettingsLoader.RecoveredFromBackup Then
                Source = SettingsHub.PrimaryTrackInfoPanel.Source
                Height = SettingsHub.PrimaryTrackInfoPanel.Height
            Else
                Source = CType(reader.zob("LYP_Source"), ViewMode)
                Height = reader.zob("LYP_Height")
            End If
            If Height < 0 Then Height = 0
            If flags = SaveFlags.Full Then
                LyricsFont = reader.zog("FormNowPlayingLyricsFont")
                If LyricsFont IsNot Nothing Then
                    Try
                        ' A bold variant that cannot be created leaves BoldLyricsFont unchanged;
                        ' GetBoldLyricsFont falls back when it is Nothing.
                        BoldLyricsFont = New Font(LyricsFont, FontStyle.Bold)
                    Catch
                    End Try
                End If
                CustomColour = reader.zoj("LyricsCustomColour")
                NoLyricsText = reader.znw("LYP_NoLyricsText")
                ' LYP_AlwaysCentered, when set, forces centred text; Save writes only
                ' LYP_TextAlign.
                If reader.zny("LYP_AlwaysCentered") Then
                    TextAlign = TextAlignment.Centre
                Else
                    TextAlign = CType(reader.zob("LYP_TextAlign"), TextAlignment)
                End If
            End If
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter, flags As SaveFlags)
            writer.WriteElement("LYP_Source", CInt(Source))
            writer.WriteElement("LYP_Height", Height)
            If flags = SaveFlags.Full Then
                writer.WriteElement("FormNowPlayingLyricsFont", LyricsFont)
                writer.WriteElement("LyricsCustomColour", CustomColour)
                writer.WriteElement("LYP_NoLyricsText", NoLyricsText)
                writer.WriteElement("LYP_TextAlign", CInt(TextAlign))
            End If
        End Sub

        ''' <summary>
        ''' Falls back to Fonts.BaseFont when no lyrics font was loaded.
        ''' </summary>
        Public Shared Function GetLyricsFont() As Font
            Return If(LyricsFont, Fonts.BaseFont)
        End Function

        Public Shared Function GetBoldLyricsFont() As Font
            Return If(BoldLyricsFont, Fonts.BoldFont)
        End Function
    End Class

    Public NotInheritable Class ArtworkPanelSettings
        Public Shared Height As Integer
        Public Shared MainPanelHeight As Integer

        Public Shared Sub Load(reader As SettingsReader)
            Height = reader.zob("AP_Height")
            MainPanelHeight = reader.zob("AP_MainPanelHeight")
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter)
            writer.WriteElement("AP_Height", Height)
            writer.WriteElement("AP_MainPanelHeight", MainPanelHeight)
        End Sub
    End Class

    ''' <summary>
    ''' Visualiser height, plugin identifier, startup mode and full-screen placement.
    ''' </summary>
    Public NotInheritable Class VisualiserSettings
        Public Shared Height As Integer
        Public Shared VisualiserId As String
        Public Shared Startup As cdq
        Public Shared FullScreenDock As WindowMode

        Public Shared Sub Load(reader As SettingsReader)
            Height = reader.zob("VIS_Height")
            VisualiserId = CStr(reader.zoi("NavigatorVisualiserId"))
            ' An empty identifier falls back to a fixed file path built from AppEnvironment.adil.
            If String.IsNullOrEmpty(VisualiserId) Then
                VisualiserId = CStr(TempFiles.ResolveFile(CType(AppEnvironment.adil, FolderPath), "BBPlugin", "Interference.dll"))
            End If
            ' Startup mode and full-screen placement are stored as integers; MapStartupDock
            ' combines them.
            Startup = CType(reader.zob("LayoutVisualiserStartup"), cdq)
            FullScreenDock = CType(reader.zob("LayoutVisualiserFullScreenDock"), WindowMode)
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter)
            writer.WriteElement("VIS_Height", Height)
            writer.WriteElement("NavigatorVisualiserId", VisualiserId)
            writer.WriteElement("LayoutVisualiserStartup", CInt(Startup))
            writer.WriteElement("LayoutVisualiserFullScreenDock", CInt(FullScreenDock))
        End Sub

        ''' <summary>
        ''' Desktop maps to Desktop, FullScreen to the saved FullScreenDock, and every other value
        ''' to SeparateTab.
        ''' </summary>
        Public Shared Function MapStartupDock(startupMode As cdq) As WindowMode
            Select Case startupMode
                Case cdq.Desktop
                    Return WindowMode.Desktop
                Case cdq.FullScreen
                    Return FullScreenDock
                Case Else
                    Return WindowMode.SeparateTab
            End Select
        End Function
    End Class

    ''' <summary>
    ''' Main window, header bar and tab settings. Load and Save each have three modes: CurrentTab
    ''' covers only the current-tab block, a non-Full pass stops after the header values and
    ''' per-slot hide states, and Full also covers window placement and the saved tabs.
    ''' </summary>
    Public NotInheritable Class MainFormSettings
        Public Shared MenuDock As LinkPlacement
        Public Shared ButtonsDock As PlayerState
        Public Shared HasHeaderBarSearch As Boolean
        Public Shared ColourIcons As Boolean
        Public Shared HideHeaderBar As Boolean
        Public Shared CaptionSearchWidth As Integer
        Public Shared HideSearchBox As Boolean
        Public Shared SearchTextWidth As Integer
        Public Shared TagEditorDock As PanelPlacement
        Public Shared WindowState As FormWindowState
        Public Shared Bounds As Rectangle
        Public Shared CurrentTab As ArtworkSlotSet
        Public Shared InitialTabs As List(Of cdc)
        Public Shared InitialTabIndex As Integer = 0

        Public Shared Sub Load(reader As SettingsReader, flags As SaveFlags)
            Dim tab As cdc
            Dim kind As PlaylistKind
            Dim state As ArtSlot
            If flags = SaveFlags.CurrentTab Then
                CurrentTab = New ArtworkSlotSet
                ' Slots from LeftSidebar to RightSidebar, each stored as an integer under a key
                ' ending in the slot's value.
                For slot As PanelSlot = PanelSlot.LeftSidebar To PanelSlot.RightSidebar
                    CurrentTab.Slots(slot) = CType(reader.zob("CurrentTabHidePanel" & CInt(slot)), ArtSlot)
                Next
                CurrentTab.amde = reader.zny("CurrentTabColumnBrowserHidden")
                CurrentTab.IsDirty = reader.zny("CurrentTabThumbBrowserHidden")
                CurrentTab.IsVisible = reader.zny("CurrentTabExplorerHidden")
                CurrentTab.amdd.anic = reader.zoa("CurrentTabThumbBrowserField")
                CurrentTab.amdd.anid = reader.zoa("CurrentTabThumbBrowserFilter")
                If reader.znu("CurrentTabThumbBrowserSortByCount") Then
                    CurrentTab.amdd.anie = If(reader.zny("CurrentTabThumbBrowserSortByCount"), GroupingType.ByCount, GroupingType.ByName)
                Else
                    CurrentTab.amdd.anie = CType(reader.zob("CurrentTabThumbBrowserSortBy"), GroupingType)
                End If
                CurrentTab.amdd.anig = reader.zny("CurrentTabThumbBrowserGroupByLetter")
                CurrentTab.amdd.anif = reader.zoa("CurrentTabThumbBrowserGroupByField")
                Return
            End If
            MenuDock = CType(reader.zob("LayoutMenuDock"), LinkPlacement)
            ' A zero menu dock defaults by skin borders: Caption with borders active, Menu
            ' otherwise.
            If MenuDock = 0 Then MenuDock = If(Settings.SkinSettings.BordersActive, LinkPlacement.Caption, LinkPlacement.Menu)
            TabBarSettings.TabsInCaption = reader.zny("TabsInCaption")
            TabBarSettings.TabsHidden = reader.zny("MF_TabsHide")
            TabBarSettings.SetTabsCentred(reader.zny("MF_TabsCentred"))
            TabBarSettings.DefaultTabFont = reader.zog("MF_TabFontDefault")
            TabBarSettings.HighlightTabFont = reader.zog("MF_TabFontHighlight")
            ' With tabs in the caption, an Inline menu dock becomes Button.
            If TabBarSettings.TabsInCaption AndAlso MenuDock = LinkPlacement.Inline Then MenuDock = LinkPlacement.Button
            ' On recovery the buttons dock comes from one of two flags chosen by
            ' IsCaptionTabsMode, which uses TabsInCaption read just above.
            If SettingsLoader.RecoveredFromBackup Then
                If Not IsCaptionTabsMode() Then
                    ButtonsDock = If(reader.zny("HotkeyGroupIconsInMainPanel"), PlayerState.Shown, PlayerState.Hidden)
                Else
                    ButtonsDock = If(reader.zny("HotkeyGroupIconsInCaptionBar"), PlayerState.Shown, PlayerState.Hidden)
                End If
            Else
                ButtonsDock = CType(reader.zob("MF_ButtonsDock"), PlayerState)
            End If
            ' True exactly when the header bar layout has two entries, so
            ' ContentLayoutSettings.LoadLayout must already have run.
            HasHeaderBarSearch = ContentLayoutSettings.PanelLayouts(7).Length = 2
            ColourIcons = reader.zny("HotkeyColourIcons")
            CaptionSearchWidth = reader.zob("MF_CaptionSearchTextWidth")
            SearchTextWidth = reader.zob("NavigatorSearchTextWidth")
            HideSearchBox = reader.zny("MF_HideSearchBox")
            HideHeaderBar = reader.zny("MF_HideHeaderBar")
            ' Non-Full passes hand each slot's stored hide state to StatusReporter.ilh and stop
            ' here.
            If flags <> SaveFlags.Full Then
                For slot As PanelSlot = PanelSlot.LeftSidebar To PanelSlot.RightSidebar
                    StatusReporter.ilh(slot, CType(reader.zob("CurrentTabHidePanel" & CInt(slot)), ArtSlot))
                Next
                Return
            End If

            ' Window state is read with its enum type and saved as its name string; the rectangle
            ' comes from separate position and size keys.
            WindowState = CType(reader.zof("FormWindowState", GetType(FormWindowState)), FormWindowState)
            Bounds = New Rectangle(reader.zob("FormLocation.X"), reader.zob("FormLocation.Y"), reader.zob("FormSize.Width"), reader.zob("FormSize.Height"))
            Dim noAutoOpenLeft As Boolean = reader.zny("NavigatorNoAutoOpenTreeBrowser")
            Dim noAutoOpenRight As Boolean = reader.zny("NavigatorNoAutoOpenTreeBrowserRight")
            TagEditorDock = CType(reader.zob("FormTagEditorDock"), PanelPlacement)
            InitialTabIndex = reader.zob("NavigatorInitialTabIndex")
            InitialTabs = New List(Of cdc)

            ' Maps stored hide text: "1" Collapsed, "2" Hidden, "3" AutoCollapsed, anything else
            ' None. A "true" value is Collapsed for a left or right bar unless that side's
            ' no-auto-open flag is set, which makes it Hidden, and Hidden for any other alignment.
            Dim readPanelVisibility As TabVisibilityReader =
                Function(location As List(Of StringPair), key As String, alignment As BarAlignment) As ArtSlot
                    Select Case reader.znw(key, location)
                        Case "1"
                            Return ArtSlot.Collapsed
                        Case "2"
                            Return ArtSlot.Hidden
                        Case "3"
                            Return ArtSlot.AutoCollapsed
                        Case "true"
                            If alignment = BarAlignment.Left Then Return If(noAutoOpenLeft, ArtSlot.Hidden, ArtSlot.Collapsed)
                            If alignment = BarAlignment.Right Then Return If(noAutoOpenRight, ArtSlot.Hidden, ArtSlot.Collapsed)
                            Return ArtSlot.Hidden
                        Case Else
                            Return ArtSlot.None
                    End Select
                End Function

            Dim nowPlayingAdded As Boolean = False
            Dim url As FilePath2
            Dim raw As String
            Dim separator As Integer
            Dim deviceKey As String
            Dim code As Integer
            Dim filter As BrowseFilter
            ' Builds one tab per stored location, skipping some kinds and rewriting others, and
            ' passes the location to every read so values come from that location.
            For Each location As List(Of StringPair) In reader.znv("NavigatorInitialTabs.NavigationLocation")
                code = reader.zob("NavigatorInitialTabs.NavigationLocation.FolderCategory", location)
                ' On recovery the code goes through ViewKey.FromCode, and now playing and artist
                ' info collapse into one now playing tab: whichever appears first is kept and
                ' later ones are dropped.
                If Not SettingsLoader.RecoveredFromBackup Then
                    kind = CType(code, PlaylistKind)
                Else
                    kind = ViewKey.FromCode(code)
                    If kind = PlaylistKind.NowPlaying Then
                        If nowPlayingAdded Then Continue For
                        nowPlayingAdded = True
                    ElseIf kind = PlaylistKind.ArtistInfo Then
                        If nowPlayingAdded Then Continue For
                        nowPlayingAdded = True
                        kind = PlaylistKind.NowPlaying
                    End If
                End If
                Select Case kind
                    Case PlaylistKind.None, PlaylistKind.UpcomingConcerts, PlaylistKind.TrackSearch
                        Continue For
                End Select
                ' Music recommendations tabs open as music explorer.
                If kind = PlaylistKind.MusicRecommendations Then kind = PlaylistKind.MusicExplorer
                tab = New cdc
                url = reader.zoi("NavigatorInitialTabs.NavigationLocation.Url", location)
                deviceKey = Nothing
                ' A URL containing "|" names a device: "key|path" becomes a device summary with
                ' the key and path split at the first "|". A device summary URL without "|"
                ' becomes the music library with no URL. Save joins key and path back the same
                ' way.
                If Not url.IsEmpty() Then
                    raw = url.GetRaw()
                    separator = raw.IndexOf("|"c)
                    If separator <> -1 Then
                        kind = PlaylistKind.DeviceSummary
                        deviceKey = raw.Substring(0, separator)
                        url = New FilePath2(raw.Substring(separator + 1))
                    ElseIf kind = PlaylistKind.DeviceSummary Then
                        url = FilePath2.Empty
                        kind = PlaylistKind.Music
                    End If
                End If
                tab.agox = New ViewKey(kind, url, deviceKey)
                tab.agoy = reader.znw("NavigatorInitialTabs.NavigationLocation.CustLayoutName", location)
                tab.agoz = CType(reader.znw("NavigatorInitialTabs.NavigationLocation.IconOverride", location), FilePath2)
                tab.agpa = New ContentLayoutKey(CType(reader.znz("NavigatorInitialTabs.NavigationLocation.Layout", location, CByte(4)), ContentLayout), reader.znw("NavigatorInitialTabs.NavigationLocation.CustomSettingsName", location))
                tab.agpb = reader.zny("NavigatorInitialTabs.NavigationLocation.CustView", location)
                tab.agpc = reader.znw("NavigatorInitialTabs.NavigationLocation.LibraryFilter", location)
                tab.agpe = reader.znw("NavigatorInitialTabs.NavigationLocation.ExplorerSelectedNode", location)
                tab.agpf = reader.znw("NavigatorInitialTabs.NavigationLocation.TagHierarchyTemplateName", location)
                tab.agpg = reader.znw("NavigatorInitialTabs.NavigationLocation.TagHierarchySelectedNode", location)
                tab.agpm = reader.zoi("NavigatorInitialTabs.NavigationLocation.PmUrl", location)
                tab.agot = reader.znw("NavigatorInitialTabs.NavigationLocation.TextOverride", location)
                tab.agov = CType(reader.zob("NavigatorInitialTabs.NavigationLocation.Pin", location), wy)
                ' A pinned tab with no Lock key is locked, as is one with the Locked flag;
                ' otherwise the stored Lock value is used. Save writes Lock whenever a tab is
                ' pinned, so the first case only applies to files without it.
                If tab.agov <> 0 AndAlso Not reader.znu("NavigatorInitialTabs.NavigationLocation.Lock", location) Then
                    tab.agou = iq.Locked
                ElseIf reader.zny("NavigatorInitialTabs.NavigationLocation.Locked", location) Then
                    tab.agou = iq.Locked
                Else
                    tab.agou = CType(reader.zob("NavigatorInitialTabs.NavigationLocation.Lock", location), iq)
                End If
                ' On setup the left panel is hidden. Otherwise AutoCollapsed is stored as None
                ' plus agpo(1) true, and agpo(1) is otherwise true only for Collapsed; Save
                ' reverses this by writing 3 when the state is 0 and agpo(1) is set.
                If SettingsLoader.NeedsSetup Then
                    tab.agpn(1) = ArtSlot.Hidden
                Else
                    state = readPanelVisibility(location, "NavigatorInitialTabs.NavigationLocation.HideLeftPanel", BarAlignment.Left)
                    If state = ArtSlot.AutoCollapsed Then
                        state = ArtSlot.None
                        tab.agpo(1) = True
                    Else
                        tab.agpo(1) = state = ArtSlot.Collapsed
                    End If
                    tab.agpn(1) = state
                End If
                ' Left main and right main pass no alignment, so a "true" value there reads as
                ' Hidden.
                tab.agpn(2) = readPanelVisibility(location, "NavigatorInitialTabs.NavigationLocation.HideLeftMain", BarAlignment.None)
                tab.agpn(4) = readPanelVisibility(location, "NavigatorInitialTabs.NavigationLocation.HideRightMain", BarAlignment.None)
                ' The right panel follows the same AutoCollapsed rule as the left, using agpo(5).
                state = readPanelVisibility(location, "NavigatorInitialTabs.NavigationLocation.HideDefaultRightPanel", BarAlignment.Right)
                If state = ArtSlot.AutoCollapsed Then
                    state = ArtSlot.None
                    tab.agpo(5) = True
                Else
                    tab.agpo(5) = state = ArtSlot.Collapsed
                End If
                tab.agpn(5) = state
                ' Recovered files: auto-open flags are forced on unless disabled, the explorer and
                ' column browser flags are inverted, and the thumbnail browser field is derived
                ' from bit groups of one stored value.
                If SettingsLoader.RecoveredFromBackup Then
                    If Not noAutoOpenLeft Then tab.agpo(1) = True
                    If Not noAutoOpenRight Then tab.agpo(5) = True
                    tab.agpr = Not reader.zny("NavigatorInitialTabs.NavigationLocation.ShowExplorer", location)
                    tab.agpp = Not reader.zny("NavigatorInitialTabs.NavigationLocation.ShowTrackBrowser", location)
                    filter = CType(reader.zob("NavigatorInitialTabs.NavigationLocation.ThumbBrowser", location), BrowseFilter)
                    ' BaseTypeFlags picks album, genre or artist; within genre, GroupingTypeFlags
                    ' picks category, grouping or plain genre; within artist, ArtistTypeFlags
                    ' picks album artist, composer or plain artist.
                    Select Case filter And BrowseFilter.BaseTypeFlags
                        Case BrowseFilter.Album
                            tab.agph.anic = TagCode.Album
                        Case BrowseFilter.Genre
                            Select Case filter And BrowseFilter.GroupingTypeFlags
                                Case BrowseFilter.GenreCategory
                                    tab.agph.anic = TagCode.GenreCategory
                                Case BrowseFilter.Grouping
                                    tab.agph.anic = TagCode.Grouping
                                Case Else
                                    tab.agph.anic = TagCode.Genre
                            End Select
                        Case Else
                            Select Case filter And BrowseFilter.ArtistTypeFlags
                                Case BrowseFilter.AlbumArtist
                                    tab.agph.anic = TagCode.AlbumArtist
                                Case BrowseFilter.Composer
                                    tab.agph.anic = TagCode.Composer
                                Case Else
                                    tab.agph.anic = TagCode.Artist
                            End Select
                    End Select
                Else
                    tab.agpr = reader.zny("NavigatorInitialTabs.NavigationLocation.HideLibExplorer", location)
                    tab.agpq = reader.zny("NavigatorInitialTabs.NavigationLocation.HideThumbBrowser", location)
                    tab.agpp = reader.zny("NavigatorInitialTabs.NavigationLocation.HideColumnBrowser", location)
                    tab.agph.anic = reader.zoa("NavigatorInitialTabs.NavigationLocation.ThumbBrowserField", location, CByte(0))
                    tab.agpi = reader.znw("NavigatorInitialTabs.NavigationLocation.ThumbBrowserValue", location)
                    tab.agpj = reader.znw("NavigatorInitialTabs.NavigationLocation.MusicExplorerValue", location)
                End If
                tab.agph.anid = reader.zoa("NavigatorInitialTabs.NavigationLocation.ThumbBrowserFilter", location, CByte(0))
                ' A zero filter means the same as the field; Save omits the filter when it equals
                ' the field.
                If tab.agph.anid = 0 Then tab.agph.anid = tab.agph.anic
                ' A stored sort-by-count flag, when present, overrides ThumbBrowserSortBy: true
                ' gives ByCount, false ByName.
                If reader.znu("NavigatorInitialTabs.NavigationLocation.ThumbBrowserSortByCount", location) Then
                    tab.agph.anie = If(reader.zny("NavigatorInitialTabs.NavigationLocation.ThumbBrowserSortByCount", location), GroupingType.ByCount, GroupingType.ByName)
                Else
                    tab.agph.anie = CType(reader.zob("NavigatorInitialTabs.NavigationLocation.ThumbBrowserSortBy", location), GroupingType)
                End If
                tab.agph.anig = reader.zny("NavigatorInitialTabs.NavigationLocation.ThumbBrowserGroupByLetter", location)
                tab.agph.anif = reader.zoa("NavigatorInitialTabs.NavigationLocation.ThumbBrowserGroupByField", location, CByte(0))
                tab.agps = CType(reader.zob("NavigatorInitialTabs.NavigationLocation.GroupBy", location), AlbumSortKey)
                tab.agpt = reader.zob("NavigatorInitialTabs.NavigationLocation.TopIndex", location)
                tab.agpu = reader.zob("NavigatorInitialTabs.NavigationLocation.SelectedIndex", location)
                tab.agpv = reader.zny("NavigatorInitialTabs.NavigationLocation.SearchGlobal", location)
                tab.agpw = reader.znw("NavigatorInitialTabs.NavigationLocation.SearchText", location)
                tab.agpx = reader.zoq("NavigatorInitialTabs.NavigationLocation.SearchQuery.Query", location, True)
                InitialTabs.Add(tab)
            Next

            ' With no tabs, six defaults are added: music, inbox, now playing, playlist directory,
            ' music explorer and podcasts. The lambda reads defaultLocation when invoked, so it is
            ' set before each call; only the first tab, added while the list is empty, gets the
            ' album-and-tracks layout and the rest get track detail.
            If InitialTabs.Count = 0 Then
                Dim newTab As cdc = Nothing
                Dim defaultLocation As ViewKey = Nothing
                Dim addDefaultTab As MethodInvoker = Sub()
                                                         newTab = New cdc With {.agox = defaultLocation, .agpa = New ContentLayoutKey(If(InitialTabs.Count = 0, ContentLayout.AlbumAndTracks, ContentLayout.TrackDetail))}
                                                         newTab.agpn(1) = ArtSlot.Collapsed
                                                         newTab.agpo(1) = True
                                                         InitialTabs.Add(newTab)
                                                     End Sub
                defaultLocation = New ViewKey(PlaylistKind.Music)
                addDefaultTab.Invoke()
                defaultLocation = New ViewKey(PlaylistKind.Inbox)
                addDefaultTab.Invoke()
                defaultLocation = New ViewKey(PlaylistKind.NowPlaying)
                addDefaultTab.Invoke()
                defaultLocation = New ViewKey(PlaylistKind.PlaylistDirectory)
                addDefaultTab.Invoke()
                defaultLocation = New ViewKey(PlaylistKind.MusicExplorer)
                addDefaultTab.Invoke()
                defaultLocation = New ViewKey(PlaylistKind.Podcast)
                addDefaultTab.Invoke()
                Return
            End If
            ' Column browser values and the 16 filter value sets belong only to the initially
            ' selected tab and are skipped when the saved index is past the list; an empty list is
            ' stored as Nothing.
            If InitialTabIndex < InitialTabs.Count Then
                Dim values As List(Of String)
                For i = 0 To 7
                    values = reader.zok("InitialColumnBrowser" & i & ".string")
                    InitialTabs(InitialTabIndex).agpd(i) = If(values.Count = 0, Nothing, values.ToArray)
                Next
                For i = 0 To 15
                    InitialTabs(InitialTabIndex).agpk(i) = reader.zny("PF_All" & i)
                    values = reader.zok("PF_Values" & i & ".string")
                    InitialTabs(InitialTabIndex).agpl(i) = If(values.Count = 0, Nothing, values.ToArray)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Mirror of Load with the same three modes. In Full mode, tabs with agow set and no pin
        ''' are left out, and the saved index shifts down for each such tab before the selected one.
        ''' </summary>
        Public Shared Sub Save(writer As XmlSettingsWriter, flags As SaveFlags)
            Dim tab As cdc
            Dim index As Integer
            Dim hideState As Integer
            If flags = SaveFlags.CurrentTab Then
                ' The current-tab block is taken from StatusReporter.ili, not from the CurrentTab
                ' field.
                Dim tabSet As ArtworkSlotSet = StatusReporter.ili()
                Dim selection As TagSelectionKey
                For slot As PanelSlot = PanelSlot.LeftSidebar To PanelSlot.RightSidebar
                    writer.WriteElement("CurrentTabHidePanel" & CInt(slot), CInt(tabSet.Slots(slot)))
                Next
                writer.WriteElement("CurrentTabThumbBrowserHidden", tabSet.IsDirty)
                writer.WriteElement("CurrentTabExplorerHidden", tabSet.IsVisible)
                writer.WriteElement("CurrentTabColumnBrowserHidden", tabSet.amde)
                selection = tabSet.amdd
                writer.WriteElement("CurrentTabThumbBrowserField", CByte(selection.anic))
                writer.WriteElement("CurrentTabThumbBrowserFilter", CByte(selection.anid))
                writer.WriteElement("CurrentTabThumbBrowserSortBy", CInt(selection.anie))
                writer.WriteElement("CurrentTabThumbBrowserGroupByLetter", selection.anig)
                writer.WriteElement("CurrentTabThumbBrowserGroupByField", CByte(selection.anif))
                Return
            End If
            writer.WriteElement("LayoutMenuDock", CInt(MenuDock))
            writer.WriteElement("TabsInCaption", TabBarSettings.TabsInCaption)
            writer.WriteElement("MF_TabsCentred", TabBarSettings.GetTabsCentred())
            writer.WriteElement("MF_TabsHide", TabBarSettings.TabsHidden)
            writer.WriteElement("MF_TabFontDefault", TabBarSettings.DefaultTabFont)
            writer.WriteElement("MF_TabFontHighlight", TabBarSettings.HighlightTabFont)
            writer.WriteElement("MF_ButtonsDock", CInt(ButtonsDock))
            writer.WriteElement("HotkeyColourIcons", ColourIcons)
            writer.WriteElement("MF_CaptionSearchTextWidth", CaptionSearchWidth)
            writer.WriteElement("NavigatorSearchTextWidth", SearchTextWidth)
            writer.WriteElement("MF_HideSearchBox", HideSearchBox)
            writer.WriteElement("MF_HideHeaderBar", HideHeaderBar)
            If flags <> SaveFlags.Full Then
                For slot As PanelSlot = PanelSlot.LeftSidebar To PanelSlot.RightSidebar
                    writer.WriteElement("CurrentTabHidePanel" & CInt(slot), CInt(StatusReporter.ilg(slot)))
                Next
                Return
            End If
            writer.WriteElement("FormWindowState", WindowState.ToString)
            writer.WriteElement("FormLocation", Bounds.Location)
            writer.WriteElement("FormSize", Bounds.Size)
            writer.WriteElement("FormTagEditorDock", CInt(TagEditorDock))
            writer.WriteStartElement("NavigatorInitialTabs")
            index = InitialTabIndex
            For i = 0 To InitialTabs.Count - 1
                tab = InitialTabs(i)
                ' Tabs [skipped, B, C] with InitialTabIndex 2 write two locations and index 1,
                ' which still points at C.
                If tab.agow AndAlso tab.agov = 0 Then
                    If i < index Then index -= 1
                Else
                    writer.WriteStartElement("NavigationLocation")
                    writer.WriteElement("FolderCategory", CInt(tab.agox.Kind))
                    ' A device key is joined to the path as "key|path", which Load splits again.
                    writer.WriteOptionalPath("Url", If(tab.agox.Key Is Nothing, tab.agox.Source, New FilePath2(tab.agox.Key & "|" & tab.agox.Source)))
                    writer.WriteElement("LibraryFilter", tab.agpc)
                    writer.WriteElement("ThumbBrowserField", CByte(tab.agph.anic))
                    If tab.agph.anid <> tab.agph.anic Then writer.WriteElement("ThumbBrowserFilter", CByte(tab.agph.anid))
                    writer.WriteElement("ThumbBrowserValue", tab.agpi)
                    If tab.agph.anie <> 0 Then writer.WriteElement("ThumbBrowserSortBy", CInt(tab.agph.anie))
                    If tab.agph.anig Then writer.WriteElement("ThumbBrowserGroupByLetter", tab.agph.anig)
                    If tab.agph.anif <> 0 Then writer.WriteElement("ThumbBrowserGroupByField", CByte(tab.agph.anif))
                    writer.WriteElement("MusicExplorerValue", tab.agpj)
                    writer.WriteElement("ExplorerSelectedNode", tab.agpe)
                    writer.WriteElement("TagHierarchyTemplateName", tab.agpf)
                    writer.WriteElement("TagHierarchySelectedNode", tab.agpg)
                    writer.WriteOptionalPath("PmUrl", tab.agpm)
                    writer.WriteElement("TextOverride", tab.agot)
                    writer.WriteElement("IconOverride", CStr(tab.agoz))
                    If tab.agov <> 0 Then writer.WriteElement("Pin", CInt(tab.agov))
                    If tab.agou <> 0 OrElse tab.agov <> 0 Then writer.WriteElement("Lock", CInt(tab.agou))
                    hideState = CInt(tab.agpn(1))
                    ' State 0 with agpo set is written as 3, the AutoCollapsed code that Load
                    ' turns back into None plus agpo; only nonzero results are written.
                    If hideState = 0 AndAlso tab.agpo(1) Then hideState = 3
                    If hideState <> 0 Then writer.WriteElement("HideLeftPanel", hideState)
                    hideState = CInt(tab.agpn(5))
                    If hideState = 0 AndAlso tab.agpo(5) Then hideState = 3
                    If hideState <> 0 Then writer.WriteElement("HideDefaultRightPanel", hideState)
                    ' Any non-None left or right main state is written as 2, which reads back as
                    ' Hidden.
                    If tab.agpn(2) <> 0 Then writer.WriteElement("HideLeftMain", 2)
                    If tab.agpn(4) <> 0 Then writer.WriteElement("HideRightMain", 2)
                    If tab.agpp Then writer.WriteElement("HideColumnBrowser", True)
                    If tab.agpr Then writer.WriteElement("HideLibExplorer", True)
                    If tab.agpq Then writer.WriteElement("HideThumbBrowser", True)
                    writer.WriteElement("Layout", CByte(tab.agpa.adia))
                    writer.WriteElement("CustLayoutName", tab.agoy)
                    writer.WriteElement("CustView", tab.agpb)
                    writer.WriteElement("CustomSettingsName", tab.agpa.adib)
                    writer.WriteElement("GroupBy", CInt(tab.agps))
                    writer.WriteElement("TopIndex", tab.agpt)
                    writer.WriteElement("SelectedIndex", tab.agpu)
                    If tab.agpv Then writer.WriteElement("SearchGlobal", tab.agpv)
                    writer.WriteElement("SearchText", tab.agpw)
                    writer.WriteElement("SearchQuery", tab.agpx)
                    writer.WriteEndElement()
                End If
            Next
            writer.WriteEndElement()
            writer.WriteElement("NavigatorInitialTabIndex", index)
            If InitialTabIndex < InitialTabs.Count Then
                For i = 0 To 7
                    ' Value arrays of 1024 or more entries are not written.
                    If InitialTabs(InitialTabIndex).agpd(i) IsNot Nothing AndAlso InitialTabs(InitialTabIndex).agpd(i).Length < 1024 Then
                        writer.WriteElement("InitialColumnBrowser" & i, InitialTabs(InitialTabIndex).agpd(i))
                    End If
                Next
                For i = 0 To 15
                    writer.WriteElement("PF_All" & i, InitialTabs(InitialTabIndex).agpk(i))
                    If InitialTabs(InitialTabIndex).agpl(i) IsNot Nothing AndAlso InitialTabs(InitialTabIndex).agpl(i).Length < 1024 Then
                        writer.WriteElement("PF_Values" & i, InitialTabs(InitialTabIndex).agpl(i))
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' A header bar with search takes the buttons. Otherwise the saved dock is used, except
        ''' that CaptionBar becomes Hidden when skin borders are active.
        ''' </summary>
        Public Shared Function GetButtonsDock() As PlayerState
            If Not HasHeaderBarSearch Then
                If Not Settings.SkinSettings.BordersActive OrElse ButtonsDock <> PlayerState.CaptionBar Then Return ButtonsDock
                Return PlayerState.Hidden
            End If
            Return PlayerState.HeaderBar
        End Function

        ''' <summary>
        ''' Caption tabs count only when skin borders are not active.
        ''' </summary>
        Public Shared Function IsCaptionTabsMode() As Boolean
            Return TabBarSettings.TabsInCaption AndAlso Not Settings.SkinSettings.BordersActive
        End Function

        ''' <summary>
        ''' Tab bar flags; the centred setting drives three other fields through SetTabsCentred.
        ''' </summary>
        Public NotInheritable Class TabBarSettings
            Public Shared TabsInCaption As Boolean
            Public Shared TabsHidden As Boolean
            Public Shared TabsLeftAligned As Boolean
            Public Shared DefaultTabFont As Font
            Public Shared HighlightTabFont As Font
            Public Shared TabsCentredBorder As Boolean
            Public Shared TabsCentredPadding As Boolean
            Private Shared _tabsCentred As Boolean

            Public Shared Function GetTabsCentred() As Boolean
                Return _tabsCentred
            End Function

            ''' <summary>
            ''' Keeps TabsLeftAligned opposite to the value and both centring extras equal to it;
            ''' writing the private field directly would leave those three out of step.
            ''' </summary>
            Public Shared Sub SetTabsCentred(value As Boolean)
                _tabsCentred = value
                If value Then
                    TabsLeftAligned = False
                    TabsCentredPadding = True
                    TabsCentredBorder = True
                Else
                    TabsLeftAligned = True
                    TabsCentredPadding = False
                    TabsCentredBorder = False
                End If
            End Sub
        End Class
    End Class

    ''' <summary>
    ''' Main player control settings. On setup AutoColour is set true instead of read.
    ''' </summary>
    Public NotInheritable Class PlayerControlSettings
        Public Shared AutoColour As Boolean
        Public Shared PlayerFont As Font
        Public Shared TextScroll As Boolean
        Public Shared TextFormat As NamingTemplate
        Public Shared MultiLine As Boolean
        Public Shared ShowAlbumLine As Boolean
        Public Shared Line1 As NamingTemplate
        Public Shared Line2 As NamingTemplate
        Public Shared ProgressBarType As VisualiserStyle
        Public Shared EnlargeProgressBar As Boolean
        Public Shared MetroButtons As Boolean
        Public Shared ShowStopButton As Boolean
        Public Shared ShowLastFm As Boolean
        Public Shared ShowAlbum As Boolean
        Public Shared ShowRating As Boolean
        Public Shared ShowLoveRating As Boolean
        Public Shared ShowSpectrum As Boolean

        Public Shared Sub Load(reader As SettingsReader)
            If SettingsLoader.NeedsSetup Then
                AutoColour = True
            Else
                AutoColour = reader.zny("MP_AutoColor")
            End If
            ProgressBarType = CType(reader.zob("MP_ProgBarType"), VisualiserStyle)
            PlayerFont = reader.zog("FormNowPlayingPlayerFont")
            TextScroll = reader.zny("FormNowPlayingTextScroll")
            TextFormat = New NamingTemplate(reader.zop("FormNowPlayingTextFormat.NamingRule"))
            MultiLine = reader.zny("MP_MultiLine")
            Line1 = New NamingTemplate(reader.zop("MP_Line1.NamingRule"))
            Line2 = New NamingTemplate(reader.zop("MP_Line2.NamingRule"))
            ' An empty first line means none was saved, so both lines get single fixed tag codes,
            ' replacing whatever Line2 read.
            If Line1.Nodes.Length = 0 Then
                Line1 = New NamingTemplate(New TagValue() {New TagValue(CType(39, TagCode))})
                Line2 = New NamingTemplate(New TagValue() {New TagValue(CType(30, TagCode))})
            End If
            EnlargeProgressBar = reader.zny("FormPlayerEnlargeProgressBar")
            MetroButtons = reader.zny("MP_MetroButtons")
            ShowAlbum = reader.zny("MP_ShowAlbum")
            ShowStopButton = reader.zny("MP_ShowStopButton")
            ShowLastFm = reader.zny("MP_ShowLFM")
            ShowRating = Not reader.zny("FormNowPlayingHideRating")
            ShowLoveRating = reader.zny("FormNowPlayingShowLoveRating")
            ShowSpectrum = reader.zny("FormPlayerShowFft")
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter)
            writer.WriteElement("MP_AutoColor", AutoColour)
            writer.WriteElement("MP_ProgBarType", CInt(ProgressBarType))
            writer.WriteElement("FormNowPlayingPlayerFont", PlayerFont)
            writer.WriteElement("FormNowPlayingTextScroll", TextScroll)
            writer.WriteElement("FormNowPlayingTextFormat", TextFormat.Nodes)
            writer.WriteElement("MP_MultiLine", MultiLine)
            writer.WriteElement("MP_Line1", Line1.Nodes)
            writer.WriteElement("MP_Line2", Line2.Nodes)
            writer.WriteElement("FormPlayerEnlargeProgressBar", EnlargeProgressBar)
            writer.WriteElement("MP_MetroButtons", MetroButtons)
            writer.WriteElement("MP_ShowAlbum", ShowAlbum)
            writer.WriteElement("MP_ShowStopButton", ShowStopButton)
            writer.WriteElement("MP_ShowLFM", ShowLastFm)
            writer.WriteElement("FormNowPlayingHideRating", Not ShowRating)
            writer.WriteElement("FormNowPlayingShowLoveRating", ShowLoveRating)
            writer.WriteElement("FormPlayerShowFft", ShowSpectrum)
        End Sub

        Public Shared Function GetProgressBarType() As VisualiserStyle
            ' AndAlso binds tighter than OrElse, so the stored type is returned when
            ' BarImageRenderer._isCustomSkin is false, when the skin is active and the type is
            ' WaveBar, or when the type is Hidden; any other case gives Custom.
            If Not BarImageRenderer._isCustomSkin OrElse (BarImageRenderer.IsSkinActive() AndAlso ProgressBarType = VisualiserStyle.WaveBar OrElse ProgressBarType = VisualiserStyle.Hidden) Then
                Return ProgressBarType
            End If
            Return VisualiserStyle.Custom
        End Function
    End Class

    ''' <summary>
    ''' Compact player window, view and panel heights. Its View gets fixed defaults on setup or
    ''' recovery, otherwise CP_ keys and the CP3_ track-info block.
    ''' </summary>
    Public NotInheritable Class CompactPlayerSettings
        Public Shared Bounds As Rectangle
        Public Shared Opacity As Double
        Public Shared Maximise As Boolean
        Public Shared AlwaysOnTop As Boolean
        Public Shared MinimiseTo As TrayMinimiseTarget
        Public Shared SplitterAdjustment As Double
        Public Shared ShowNowPlaying As Boolean
        Public Shared ShowLyrics As Boolean
        Public Shared ShowArtistBio As Boolean
        Public Shared SidebarFields As List(Of ColumnDefinition)
        Public Shared ShowArtistInBar As Boolean
        Public Shared PlayerAutoColour As Boolean
        Public Shared TrackRating As Boolean
        Public Shared LoveRating As Boolean
        Public Shared ProgressBarType As VisualiserStyle
        Public Shared ShowTrackText As Boolean
        Public Shared LyricsHeight As Integer
        Public Shared ArtistBioHeight As Integer
        Public Shared PlayTracksHeight As Integer
        Public Shared ShowUpcomingTracks As Boolean
        Public Shared TracksInfoHeight As Integer
        Public Shared ReadOnly View As New ViewState

        Public Shared Sub Load(reader As SettingsReader)
            Bounds = New Rectangle(reader.zob("FormCompactCustomLayoutPos.X"), reader.zob("FormCompactCustomLayoutPos.Y"), reader.zob("FormCompactCustomLayoutSize.Width"), reader.zob("FormCompactCustomLayoutSize.Height"))
            SplitterAdjustment = reader.zoe("CompactSplitterAdjustment")
            Opacity = reader.zoe("CompactOpacity")
            Maximise = reader.zny("CP_Maximise")
            AlwaysOnTop = reader.zny("WindowAlwaysOnTop")
            MinimiseTo = CType(reader.zob("CompactMinimiseTo"), TrayMinimiseTarget)
            ShowArtistInBar = reader.zny("CompactShowArtistInBar")
            PlayerAutoColour = reader.zny("CP_PlayerAutoColor")
            TrackRating = reader.zny("CompactPlayerTrackRating")
            LoveRating = reader.zny("CompactPlayerLoveRating")
            ProgressBarType = CType(reader.zob("CompactProgressBarType"), VisualiserStyle)
            ' Zero and SlimAbove both become SlimMiddle, so neither value survives a load.
            If ProgressBarType = 0 OrElse ProgressBarType = VisualiserStyle.SlimAbove Then
                ProgressBarType = VisualiserStyle.SlimMiddle
            End If
            ShowNowPlaying = reader.zny("CompactShowNowPlaying")
            ShowLyrics = reader.zny("CompactShowLyrics")
            ShowArtistBio = reader.zny("CompactShowArtistBio")
            ' IsHidden is forced true on every load and is not saved.
            View.IsHidden = True
            If SettingsLoader.NeedsSetup OrElse SettingsLoader.RecoveredFromBackup Then
                View.ViewMode = ViewMode3.ArtistPicture
                View.aike = True
                View.Source = ArtworkSize.Medium
                View.LeftFilter = ThumbnailMode.Thumbnail
                View.Options = New FontSettings
                View.Options._sectionItems(0) = New TagValue() {New TagValue(CType(65, TagCode))}
                View.Options._sectionItems(1) = New TagValue() {New TagValue(CType(32, TagCode))}
                View.Options._sectionItems(2) = New TagValue() {New TagValue(CType(107, TagCode))}
                Dim baseFont As Font
                For i = 3 To View.Options._sectionItems.Length - 1
                    View.Options._sectionItems(i) = New TagValue() {}
                Next
                baseFont = If(Settings.GuiFont, SystemFonts.MessageBoxFont)
                View.Options._sectionFonts(0) = New Font(baseFont.FontFamily, baseFont.SizeInPoints + 1.5F)
                View.Options._sectionFonts(1) = New Font(baseFont.FontFamily, baseFont.SizeInPoints - 0.75F, FontStyle.Bold)
                View.Options._sectionFonts(2) = New Font(baseFont.FontFamily, baseFont.SizeInPoints - 0.75F)
                View.Options._columnWidths(0) = 70
                View.Options._columnWidths(1) = 100
                View.Options._columnWidths(2) = 70
                View.Options._columnWidths(3) = 70
                View.Options._rowHeights(0) = 1
                View.Options._rowHeights(1) = 1
                View.Options._rowHeights(2) = 1
                View.Options._rowHeights(3) = 1
                ' Same defaults as the now playing view, with two custom flags cleared and the
                ' controls overlay turned on.
                View.Options._useCustomAlbum = False
                View.Options._useCustomFooter = False
                View.IsExpanded = True
            Else
                View.ViewMode = CType(reader.zob("CP_BackFeature"), ViewMode3)
                View.Title = reader.znw("CP_TheatMode")
                View.aike = reader.zny("CP_Visualiser")
                View.Source = CType(reader.zob("CP_CoverSize"), ArtworkSize)
                View.LeftFilter = CType(reader.zob("CP_ListTyp"), ThumbnailMode)
                View.PrimaryContent = CType(reader.zob("CP_LeftMain"), PanelKind)
                View.SecondaryContent = CType(reader.zob("CP_Main"), PanelKind)
                View.QuaternaryContent = CType(reader.zob("CP_RightSbar"), PanelKind)
                View.IsExpanded = reader.zny("CP_ControlsOverly")
                SettingsHub.LoadTrackInfoSettings(reader, View.Options, "CP3_")
                ShowTrackText = reader.zny("CP_ShowTrackText")
                LyricsHeight = reader.zob("CP_LyricsHeight")
                ArtistBioHeight = reader.zob("CP_ArtistBioHeight")
                PlayTracksHeight = reader.zob("CP_PlayTracksHeight")
                TracksInfoHeight = reader.zob("CP_TracksInfoPanelHeight")
            End If
            ' Sidebar fields are read in every branch with the rank option off.
            SidebarFields = reader.zov("CP_SidebarFields.MediaField", False)
            View.Options._customFontsEnabled = True
            ShowUpcomingTracks = reader.zny("CP_ShowUpcomingTracks")
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter)
            writer.WriteElement("FormCompactCustomLayoutPos", Bounds.Location)
            writer.WriteElement("FormCompactCustomLayoutSize", Bounds.Size)
            writer.WriteElement("CompactSplitterAdjustment", SplitterAdjustment)
            writer.WriteElement("CompactOpacity", Opacity)
            writer.WriteElement("CP_Maximise", Maximise)
            writer.WriteElement("WindowAlwaysOnTop", AlwaysOnTop)
            writer.WriteElement("CompactMinimiseTo", CInt(MinimiseTo))
            writer.WriteElement("CompactShowArtistInBar", ShowArtistInBar)
            writer.WriteElement("CP_PlayerAutoColor", PlayerAutoColour)
            writer.WriteElement("CompactPlayerTrackRating", TrackRating)
            writer.WriteElement("CompactPlayerLoveRating", LoveRating)
            writer.WriteElement("CompactProgressBarType", CInt(ProgressBarType))
            writer.WriteElement("CP_BackFeature", CInt(View.ViewMode))
            writer.WriteElement("CP_TheatMode", View.Title)
            writer.WriteElement("CP_Visualiser", View.aike)
            writer.WriteElement("CP_CoverSize", CInt(View.Source))
            writer.WriteElement("CP_ListTyp", CInt(View.LeftFilter))
            writer.WriteElement("CP_LeftMain", CInt(View.PrimaryContent))
            writer.WriteElement("CP_Main", CInt(View.SecondaryContent))
            writer.WriteElement("CP_RightSbar", CInt(View.QuaternaryContent))
            writer.WriteElement("CompactShowNowPlaying", ShowNowPlaying)
            writer.WriteElement("CompactShowLyrics", ShowLyrics)
            writer.WriteElement("CompactShowArtistBio", ShowArtistBio)
            writer.WriteElement("CP_ControlsOverly", View.IsExpanded)
            writer.WriteElement("CP_SidebarFields", SidebarFields)
            SettingsHub.SaveTrackInfoSettings(writer, View.Options, "CP3_")
            writer.WriteElement("CP_ShowTrackText", ShowTrackText)
            writer.WriteElement("CP_LyricsHeight", LyricsHeight)
            writer.WriteElement("CP_ArtistBioHeight", ArtistBioHeight)
            writer.WriteElement("CP_PlayTracksHeight", PlayTracksHeight)
            writer.WriteElement("CP_TracksInfoPanelHeight", TracksInfoHeight)
            writer.WriteElement("CP_ShowUpcomingTracks", ShowUpcomingTracks)
        End Sub

        ''' <summary>
        ''' True only when the setting is on and the view mode is neither Playlist nor TheatreMode.
        ''' </summary>
        Public Shared Function CanShowArtistInBar() As Boolean
            Return ShowArtistInBar AndAlso View.ViewMode <> ViewMode3.Playlist AndAlso Not (View.ViewMode = ViewMode3.TheatreMode)
        End Function
    End Class

    ''' <summary>
    ''' Radio panel folders, filter, layout flags, directory height and preset source.
    ''' </summary>
    Public NotInheritable Class RadioPanelSettings
        Public Shared FoldersPanelWidth As Integer
        Public Shared Folders As String
        Public Shared Filter As String
        Public Shared ManualSort As Boolean
        Public Shared ThumbsLayout As Boolean
        Public Shared ShowDirectory As Boolean
        Public Shared DirectoryHeight As Integer
        Public Shared PresetsFilePath As FilePath2
        Public Shared PresetsDefaultCountry As String

        Public Shared Sub Load(reader As SettingsReader)
            FoldersPanelWidth = reader.zob("RadioFoldersPanelWidth")
            Folders = reader.znw("RadioFolders")
            Filter = reader.znw("RadioFilter")
            ManualSort = reader.zny("RadioManualSort")
            ThumbsLayout = reader.zny("RadioThumbsLayout")
            DirectoryHeight = reader.zob("StationDirectoryHeight")
            ' Directory heights below 1 become 1.
            If DirectoryHeight <= 0 Then DirectoryHeight = 1
            ShowDirectory = Not reader.zny("HideRadioDirectory")
            PresetsFilePath = reader.zoi("PresetsFilePath")
            PresetsDefaultCountry = reader.znw("PresetsDefaultCountry")
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter)
            writer.WriteElement("RadioFoldersPanelWidth", FoldersPanelWidth)
            writer.WriteElement("RadioFolders", Folders)
            writer.WriteElement("RadioFilter", Filter)
            writer.WriteElement("RadioManualSort", ManualSort)
            writer.WriteElement("RadioThumbsLayout", ThumbsLayout)
            writer.WriteElement("StationDirectoryHeight", DirectoryHeight)
            writer.WriteElement("HideRadioDirectory", Not ShowDirectory)
            writer.WriteElement("PresetsFilePath", CStr(PresetsFilePath))
            writer.WriteElement("PresetsDefaultCountry", PresetsDefaultCountry)
        End Sub

        ''' <summary>
        ''' Zero counts as a saved width; only negative values do not.
        ''' </summary>
        Public Shared Function HasPanelWidth() As Boolean
            Return FoldersPanelWidth >= 0
        End Function
    End Class

    ''' <summary>
    ''' Now playing picture settings; the follow flag and highlight colour are handled only on a
    ''' Full pass.
    ''' </summary>
    Public NotInheritable Class NowPlayingPictureSettings
        Public Shared PictureSize As ArtworkSize
        Public Shared TracksBackgroundUrl As FilePath2
        Public Shared Follow As Boolean
        Public Shared HighlightColour As Color

        Public Shared Sub Load(reader As SettingsReader, flags As SaveFlags)
            PictureSize = CType(reader.zob("MP_PictureSize"), ArtworkSize)
            TracksBackgroundUrl = reader.zoi("MP_TracksBackgroundUrl")
            If flags = SaveFlags.Full Then
                Follow = reader.zny("FormNowPlayingFollow")
                HighlightColour = reader.zoj("MainPanelHighlightColour")
            End If
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter, flags As SaveFlags)
            If flags = SaveFlags.Full Then
                writer.WriteElement("FormNowPlayingFollow", Follow)
                writer.WriteElement("MainPanelHighlightColour", HighlightColour)
            End If
            writer.WriteElement("MP_PictureSize", CInt(PictureSize))
            writer.WriteOptionalPath("MP_TracksBackgroundUrl", TracksBackgroundUrl)
        End Sub
    End Class

    Public NotInheritable Class VisualViewSettings
        Public Shared [Type] As ast

        Public Shared Sub Load(reader As SettingsReader)
            [Type] = CType(reader.zob("VV_Type"), ast)
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter)
            writer.WriteElement("VV_Type", CInt([Type]))
        End Sub
    End Class

    ''' <summary>
    ''' Taskbar thumbnail player buttons; TaskbarPreview is stored inverted as a disable flag.
    ''' </summary>
    Public NotInheritable Class ThumbPlayerSettings
        Public Shared ShowStopButton As Boolean
        Public Shared ShowRatingButtons As Boolean
        Public Shared ShowLastFmLoveButton As Boolean
        Public Shared ShowVolumeButtons As Boolean
        Public Shared ShowMuteButton As Boolean
        Public Shared ShowShuffleButton As Boolean
        Public Shared ShowArtworkOnly As Boolean
        Public Shared TaskbarPreview As Boolean

        Public Shared Sub Load(reader As SettingsReader)
            ShowStopButton = reader.zny("ThumbPlayerShowStopButton")
            ShowRatingButtons = reader.zny("ThumbPlayerShowRatingButtons")
            ShowLastFmLoveButton = reader.zny("ThumbPlayerShowLastFmLoveButton")
            ShowVolumeButtons = reader.zny("ThumbPlayerShowVolumeButtons")
            ShowMuteButton = reader.zny("ThumbPlayerShowMuteButton")
            ShowShuffleButton = reader.zny("ThumbPlayerShowShuffleButton")
            ShowArtworkOnly = reader.zny("ThumbPlayerShowArtworkOnly")
            TaskbarPreview = Not reader.zny("GUI_DisableTaskbarPreview")
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter)
            writer.WriteElement("ThumbPlayerShowStopButton", ShowStopButton)
            writer.WriteElement("ThumbPlayerShowRatingButtons", ShowRatingButtons)
            writer.WriteElement("ThumbPlayerShowLastFmLoveButton", ShowLastFmLoveButton)
            writer.WriteElement("ThumbPlayerShowVolumeButtons", ShowVolumeButtons)
            writer.WriteElement("ThumbPlayerShowMuteButton", ShowMuteButton)
            writer.WriteElement("ThumbPlayerShowShuffleButton", ShowShuffleButton)
            writer.WriteElement("ThumbPlayerShowArtworkOnly", ShowArtworkOnly)
            writer.WriteElement("GUI_DisableTaskbarPreview", Not TaskbarPreview)
        End Sub
    End Class

    ''' <summary>
    ''' Sidebar player flags; ShowText is stored inverted as SBP_HideText.
    ''' </summary>
    Public NotInheritable Class SidebarPlayerSettings
        Public Shared ShowAll As Boolean
        Public Shared ShowText As Boolean
        Public Shared ShowPlayDuration As Boolean
        Public Shared HidePlayBar As Boolean

        Public Shared Sub Load(reader As SettingsReader)
            HidePlayBar = reader.zny("PlayerSidebarPlayerHidePB")
            ShowText = Not reader.zny("SBP_HideText")
            ShowPlayDuration = reader.zny("SBP_ShowPlayDur")
            ShowAll = reader.zny("PlayerSidebarPlayerShowAll2")
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter)
            writer.WriteElement("PlayerSidebarPlayerHidePB", HidePlayBar)
            writer.WriteElement("SBP_HideText", Not ShowText)
            writer.WriteElement("SBP_ShowPlayDur", ShowPlayDuration)
            writer.WriteElement("PlayerSidebarPlayerShowAll2", ShowAll)
        End Sub
    End Class

    ''' <summary>
    ''' Playlist manager panel settings; height is clamped to zero or more.
    ''' </summary>
    Public NotInheritable Class PlaylistManagerSettings
        Public Shared PanelHeight As Integer
        Public Shared HeaderHidden As Boolean
        Public Shared ShowHeader As Boolean
        Public Shared AutoColour As Boolean
        Public Shared HidePlaylistIcon As Boolean
        Public Shared CustomHeaderImage As FilePath2
        Public Shared ShowTrackFinder As Boolean

        Public Shared Sub Load(reader As SettingsReader)
            PanelHeight = reader.zob("PM_PanelHeight")
            If PanelHeight < 0 Then PanelHeight = 0
            HeaderHidden = reader.zny("PM_HeaderHidden")
            CustomHeaderImage = reader.zoi("PM_CustomHeaderImage")
            AutoColour = reader.zny("PM_AutoColor")
            ShowHeader = reader.zny("PM_ShowHeader")
            HidePlaylistIcon = reader.zny("PM_HidePlaylistIcon")
            ShowTrackFinder = reader.zny("PM_ShowTrackFinder")
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter)
            writer.WriteElement("PM_PanelHeight", PanelHeight)
            writer.WriteElement("PM_HeaderHidden", HeaderHidden)
            writer.WriteOptionalPath("PM_CustomHeaderImage", CustomHeaderImage)
            writer.WriteElement("PM_ShowHeader", ShowHeader)
            writer.WriteElement("PM_HidePlaylistIcon", HidePlaylistIcon)
            writer.WriteElement("PM_AutoColor", AutoColour)
            writer.WriteElement("PM_ShowTrackFinder", ShowTrackFinder)
        End Sub
    End Class

    ''' <summary>
    ''' Thumbnail panel settings; a zero width becomes 220 scaled units, and a negative height is
    ''' clamped to 0.
    ''' </summary>
    Public NotInheritable Class ThumbPanelSettings
        Public Shared PanelHeight As Integer
        Public Shared PanelWidth As Integer
        Public Shared PictureSize As ArtworkSize
        Public Shared HideAlbumStats As Boolean
        Public Shared HideInPlaylists As Boolean
        Public Shared AlwaysShowAlbumCover As Boolean

        Public Shared Sub Load(reader As SettingsReader)
            PanelHeight = reader.zob("ThumbPanelHeight")
            If PanelHeight < 0 Then PanelHeight = 0
            PanelWidth = reader.zob("ThumbPanelWidth")
            If PanelWidth = 0 Then PanelWidth = DisplayScale.ScaleValue(220)
            PictureSize = CType(reader.zob("ThumbPictureSize"), ArtworkSize)
            HideAlbumStats = reader.zny("ThumbHideAlbumStats")
            HideInPlaylists = reader.zny("ThumbHideInPlaylists")
            AlwaysShowAlbumCover = reader.zny("ThumbAlwaysShowAlbumCover")
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter)
            writer.WriteElement("ThumbPanelHeight", PanelHeight)
            writer.WriteElement("ThumbPanelWidth", PanelWidth)
            writer.WriteElement("ThumbPictureSize", CInt(PictureSize))
            writer.WriteElement("ThumbHideAlbumStats", HideAlbumStats)
            writer.WriteElement("ThumbHideInPlaylists", HideInPlaylists)
            writer.WriteElement("ThumbAlwaysShowAlbumCover", AlwaysShowAlbumCover)
        End Sub
    End Class

    ''' <summary>
    ''' Navigator visibility flags and, on Full passes only, playlist order and expanded or filtered
    ''' folders.
    ''' </summary>
    Public NotInheritable Class NavigatorSettings
        Public Shared PanelHeight As Integer
        Public Shared ShowLibraryFilters As Boolean
        Public Shared ShowBookmarks As Boolean
        Public Shared ShowPodcasts As Boolean
        Public Shared ShowAudioBooks As Boolean
        Public Shared ShowRadioStations As Boolean
        Public Shared ShowVideo As Boolean
        Public Shared ShowInbox As Boolean
        Public Shared ShowHistory As Boolean
        Public Shared ShowNowPlaying As Boolean
        Public Shared ShowMusicExplorer As Boolean
        Public Shared ShowPlaylistsTab As Boolean
        Public Shared ShowAutoDj As Boolean
        Public Shared ShowPlaylistManager As Boolean
        Public Shared ShowWebTab As Boolean
        Public Shared ShowComputerTab As Boolean
        Public Shared ShowSubFolderFiles As Boolean
        Public Shared GroupPlaylistsByName As Boolean
        Public Shared ManualPlaylistOrder As Boolean
        Public Shared ManualPlaylists As List(Of FilePath2)
        Public Shared AllowFolderTreeMove As Boolean
        Public Shared ShowFilteredFolders As Boolean
        Public Shared FilteredFolders As List(Of FolderPath)
        Public Shared ReadOnly ExpandedFlags(5) As Boolean
        Public Shared ReadOnly ExpandedFolders(5) As List(Of FolderPath)

        Public Shared Sub Load(reader As SettingsReader, flags As SaveFlags)
            ' On recovery the height comes from a different key, with 0 replaced by 300 scaled
            ' units.
            If SettingsLoader.RecoveredFromBackup Then
                PanelHeight = reader.zob("FormLibraryExplorerOffset")
                If PanelHeight = 0 Then PanelHeight = DisplayScale.ScaleValue(300)
            Else
                PanelHeight = reader.zob("Nav_PanelHeight")
            End If
            If PanelHeight < 0 Then PanelHeight = 0
            ShowLibraryFilters = reader.zny("NavigatorShowLibraryFilters")
            ShowBookmarks = reader.zny("NavigatorShowBookmarks")
            ShowPodcasts = reader.zny("NavigatorShowPodcasts")
            ShowAudioBooks = reader.zny("NavigatorShowAudioBooks")
            ShowRadioStations = reader.zny("NavigatorShowRadioStations")
            ShowVideo = reader.zny("NavigatorShowVideo")
            ShowInbox = reader.zny("NavigatorShowInbox")
            ShowHistory = reader.zny("NavigatorShowHistory")
            ShowNowPlaying = reader.zny("NavigatorShowNowPlaying")
            ShowMusicExplorer = reader.zny("NavigatorShowMusicExplorer")
            ShowPlaylistsTab = reader.zny("NavigatorShowPlaylistsTab")
            ShowAutoDj = reader.zny("Nav_ShowAutoDj")
            ShowPlaylistManager = reader.zny("Nav_ShowPlaylistManager")
            ShowWebTab = reader.zny("NavigatorShowWebTab")
            ShowComputerTab = reader.zny("NavigatorShowComputerTab")
            ShowSubFolderFiles = reader.zny("NavigatorShowSubFolderFiles")
            ShowFilteredFolders = reader.zny("NavigatorShowFilteredFolders")

            If flags = SaveFlags.Full Then
                GroupPlaylistsByName = reader.zny("NavigatorGroupPlaylistsByName")
                ManualPlaylistOrder = reader.zny("PM_ManualPlaylistOrder")
                ManualPlaylists = New List(Of FilePath2)
                If ManualPlaylistOrder Then
                    ' The order is one string split on NUL: the first part is a root passed
                    ' through adip.vvb, the rest are paths resolved against it. "R", NUL, "a",
                    ' NUL, "b" gives two playlists; a string holding only the root gives none.
                    Dim urls As String = reader.znw("PM_ManualPlaylistOrderUrls")
                    If urls IsNot Nothing Then
                        Dim parts() As String = urls.Split(ChrW(0))
                        Dim root As String = AppEnvironment.adip.vvb(parts(0))
                        For i = 1 To parts.Length - 1
                            ManualPlaylists.Add(TempFiles.ResolveFile(CType(root, FolderPath), parts(i)))
                        Next
                    End If
                End If
                AllowFolderTreeMove = reader.zny("NavigatorAllowFolderTreeMove")
                ' Entry 1 is always expanded; entries 0 and 5 are not set here.
                ExpandedFlags(1) = True
                ExpandedFlags(2) = reader.zny("NavigatorPlaylistExpanded")
                ExpandedFlags(3) = reader.zny("NavigatorWebExpanded")
                ExpandedFlags(4) = reader.zny("NavigatorFolderExpanded")
                ' All six folder lists are replaced before the used ones are filled, so lists from
                ' an earlier load do not survive.
                For i = 0 To 5
                    ExpandedFolders(i) = New List(Of FolderPath)
                Next
                Dim folders As New List(Of FolderPath)
                For Each path As String In reader.zok("NavigatorPlaylistFoldersExpanded.string")
                    folders.Add(New FolderPath(path))
                Next
                ExpandedFolders(2) = folders
                ExpandedFolders(4) = reader.zor("NavigatorInitialExpandedFolders.string", Nothing)
                FilteredFolders = reader.zor("NavigatorFilteredFolders.string", Nothing)
            End If
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter, flags As SaveFlags)
            writer.WriteElement("Nav_PanelHeight", PanelHeight)
            writer.WriteElement("NavigatorShowLibraryFilters", ShowLibraryFilters)
            writer.WriteElement("NavigatorShowBookmarks", ShowBookmarks)
            writer.WriteElement("NavigatorShowPodcasts", ShowPodcasts)
            writer.WriteElement("NavigatorShowAudioBooks", ShowAudioBooks)
            writer.WriteElement("NavigatorShowRadioStations", ShowRadioStations)
            writer.WriteElement("NavigatorShowVideo", ShowVideo)
            writer.WriteElement("NavigatorShowInbox", ShowInbox)
            writer.WriteElement("NavigatorShowHistory", ShowHistory)
            writer.WriteElement("NavigatorShowNowPlaying", ShowNowPlaying)
            writer.WriteElement("NavigatorShowMusicExplorer", ShowMusicExplorer)
            writer.WriteElement("NavigatorShowPlaylistsTab", ShowPlaylistsTab)
            writer.WriteElement("Nav_ShowAutoDj", ShowAutoDj)
            writer.WriteElement("Nav_ShowPlaylistManager", ShowPlaylistManager)
            writer.WriteElement("NavigatorShowWebTab", ShowWebTab)
            writer.WriteElement("NavigatorShowComputerTab", ShowComputerTab)
            writer.WriteElement("NavigatorShowSubFolderFiles", ShowSubFolderFiles)
            writer.WriteElement("NavigatorShowFilteredFolders", ShowFilteredFolders)

            If flags = SaveFlags.Full Then
                writer.WriteElement("NavigatorGroupPlaylistsByName", GroupPlaylistsByName)
                writer.WriteElement("PM_ManualPlaylistOrder", ManualPlaylistOrder)
                If ManualPlaylistOrder Then
                    Dim sb As New System.Text.StringBuilder(8192)
                    ' The root written first comes from adip.vvc applied to AppState.AppHost.hxn,
                    ' and each path is made relative to that same value, so Load can rebuild full
                    ' paths from the first part.
                    sb.Append(AppEnvironment.adip.vvc(CStr(AppState.AppHost.hxn)))
                    For i = 0 To ManualPlaylists.Count - 1
                        sb.Append(vbNullChar)
                        sb.Append(CStr(ManualPlaylists(i).GetRelativeTo(AppState.AppHost.hxn)))
                    Next
                    writer.WriteElement("PM_ManualPlaylistOrderUrls", sb.ToString)
                End If
                writer.WriteElement("NavigatorAllowFolderTreeMove", AllowFolderTreeMove)
                writer.WriteElement("NavigatorPlaylistExpanded", ExpandedFlags(2))
                writer.WriteElement("NavigatorWebExpanded", ExpandedFlags(3))
                writer.WriteElement("NavigatorFolderExpanded", ExpandedFlags(4))
                writer.WriteOptionalValues("NavigatorFilteredFolders", FilteredFolders)
                writer.WriteElement("NavigatorPlaylistFoldersExpanded", ExpandedFolders(2))
                writer.WriteElement("NavigatorInitialExpandedFolders", ExpandedFolders(4))
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Tag hierarchy panel settings; height is clamped to zero or more.
    ''' </summary>
    Public NotInheritable Class TagHierarchySettings
        Public Shared PanelHeight As Integer
        Public Shared TemplateName As String
        Public Shared ShowCount As Boolean
        Public Shared ExpandedNodes As List(Of String)
        Public Shared ShowFinder As Boolean

        Public Shared Sub Load(reader As SettingsReader)
            PanelHeight = reader.zob("THE_PanelHeight")
            If PanelHeight < 0 Then PanelHeight = 0
            TemplateName = reader.znw("THE_TemplateName")
            ShowCount = reader.zny("THE_ShowCount")
            ExpandedNodes = reader.zok("THE_ExpandedNodes.string")
            ShowFinder = reader.zny("THE_ShowFinder")
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter)
            writer.WriteElement("THE_PanelHeight", PanelHeight)
            writer.WriteElement("THE_TemplateName", TemplateName)
            writer.WriteElement("THE_ShowCount", ShowCount)
            writer.WriteElement("THE_ExpandedNodes", ExpandedNodes)
            writer.WriteElement("THE_ShowFinder", ShowFinder)
        End Sub
    End Class

    ''' <summary>
    ''' Album biography panel; on setup or recovery, source and height copy the primary track info
    ''' panel's current values.
    ''' </summary>
    Public NotInheritable Class AlbumBioPanelSettings
        Public Shared Height As Integer
        Public Shared Source As ViewMode
        Public Shared PersonType As TagCode

        Public Shared Sub Load(reader As SettingsReader)
            PersonType = reader.zoa("ABP_PersonType")
            If SettingsLoader.NeedsSetup OrElse SettingsLoader.RecoveredFromBackup Then
                Source = SettingsHub.PrimaryTrackInfoPanel.Source
                Height = SettingsHub.PrimaryTrackInfoPanel.Height
            Else
                Source = CType(reader.zob("ABP_Source"), ViewMode)
                Height = reader.zob("ABP_Height")
            End If
            If Height < 0 Then Height = 0
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter)
            writer.WriteElement("ABP_PersonType", CByte(PersonType))
            writer.WriteElement("ABP_Source", CInt(Source))
            writer.WriteElement("ABP_Height", Height)
        End Sub
    End Class

    ''' <summary>
    ''' Sound graph height: at or below ScaleTable(5) it becomes ScaleTable(34); on recovery a
    ''' larger value grows by ScaleTable(7).
    ''' </summary>
    Public NotInheritable Class SoundGraphSettings
        Public Shared Height As Integer
        Public Shared Count As Integer

        Public Shared Sub Load(reader As SettingsReader)
            Height = reader.zob("SoundGraphHeight")
            If Height <= DisplayScale.ScaleTable(5) Then
                Height = DisplayScale.ScaleTable(34)
            ElseIf SettingsLoader.RecoveredFromBackup Then
                Height += DisplayScale.ScaleTable(7)
            End If
            Count = reader.zob("SoundGraphCount")
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter)
            writer.WriteElement("SoundGraphHeight", Height)
            writer.WriteElement("SoundGraphCount", Count)
        End Sub
    End Class

    ''' <summary>
    ''' Library explorer height, category list and per-category sort modes.
    ''' </summary>
    Public NotInheritable Class LibraryExplorerSettings
        Public Shared Height As Integer
        Public Shared Categories As List(Of TagCode)
        Public Shared Category As TagCode
        Public Shared CountType As Boolean
        Public Shared SortTagFields As Boolean
        Public Shared ReadOnly CategorySorts As New Dictionary(Of TagCode, SortMode)(17)

        Public Shared Sub Load(reader As SettingsReader, flags As SaveFlags)
            Dim sortOverrides As List(Of SortMode)
            Dim defaultSort As SortMode
            If SettingsLoader.RecoveredFromBackup Then
                Dim offset As Integer = reader.zob("FormLibraryExplorerOffset")
                ' On recovery the height is the main window height minus the stored offset and
                ' ScaleTable(88), using Bounds that MainFormSettings.Load read on a Full pass.
                Height = MainFormSettings.Bounds.Height - offset - DisplayScale.ScaleTable(88)
            Else
                Height = reader.zob("LE_PanelHeight")
            End If
            If Height < 0 Then Height = 0
            Category = reader.zoa("FormLibraryExplorerCategory")
            ' A file URL or empty category falls back to album artist.
            If Category = TagCode.FileUrl OrElse Category = 0 Then Category = TagCode.AlbumArtist
            If flags = SaveFlags.Full Then
                Categories = reader.zot("FormLibraryExplorerCategories.int")
                If Categories.Count = 0 Then
                    Categories.AddRange(New TagCode() {TagCode.AlbumArtist, TagCode.Genre, TagCode.Mood, TagCode.Occasion})
                Else
                    ' Walks backwards so RemoveAt does not shift unvisited entries. Zero codes
                    ' become one fixed tag code, or are removed when that code is already present:
                    ' [0, X, 0] becomes [X, code].
                    For i = Categories.Count - 1 To 0 Step -1
                        If Categories(i) = 0 Then
                            If Categories.Contains(CType(31, TagCode)) Then
                                Categories.RemoveAt(i)
                            Else
                                Categories(i) = CType(31, TagCode)
                            End If
                        End If
                    Next
                End If
            End If
            ' The current category is put first when absent, except for the file path tag.
            If Category <> TagCode.FilePath AndAlso Not Categories.Contains(Category) Then Categories.Insert(0, Category)
            sortOverrides = New List(Of SortMode)
            defaultSort = CType(reader.zob("FormLibraryExplorerSorting"), SortMode)
            For Each value As Integer In reader.zol("FormLibraryExplorerSortOverrides.int")
                sortOverrides.Add(CType(value, SortMode))
            Next
            CategorySorts.Clear()
            ' Sort overrides pair with categories by position; categories past the end take the
            ' default. Categories [A, B] with overrides [S] give A→S and B→default. One fixed tag
            ' code is then always forced to None.
            For i = 0 To Categories.Count - 1
                If i >= sortOverrides.Count Then
                    CategorySorts(Categories(i)) = defaultSort
                Else
                    CategorySorts(Categories(i)) = sortOverrides(i)
                End If
            Next
            CategorySorts(CType(106, TagCode)) = SortMode.None
            ' Any nonzero count type reads as true; Save writes 2 or 0.
            CountType = reader.zob("FormLibraryExplorerCountType") <> 0
            SortTagFields = reader.zny("FormLibraryExplorerSTF")
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter, flags As SaveFlags)
            writer.WriteElement("LE_PanelHeight", Height)
            writer.WriteElement("FormLibraryExplorerCategory", CByte(Category))
            If flags = SaveFlags.Full Then
                writer.WriteElement("FormLibraryExplorerCategories", Categories, True)
            End If
            Dim defaultSort As SortMode
            ' The default is the current category's sort, or ArtistAlbum when it has none or it is
            ' zero; categories without an entry are written with that default.
            If Not CategorySorts.TryGetValue(Category, defaultSort) OrElse defaultSort = 0 Then
                defaultSort = SortMode.ArtistAlbum
            End If
            writer.WriteElement("FormLibraryExplorerSorting", CInt(defaultSort))
            Dim [overrides] As New List(Of Integer)
            For i = 0 To Categories.Count - 1
                Dim sort As SortMode
                If CategorySorts.TryGetValue(Categories(i), sort) Then
                    [overrides].Add(CInt(sort))
                Else
                    [overrides].Add(CInt(defaultSort))
                End If
            Next
            writer.WriteElement("FormLibraryExplorerSortOverrides", [overrides])
            writer.WriteElement("FormLibraryExplorerCountType", If(CountType, 2, 0))
            writer.WriteElement("FormLibraryExplorerSTF", SortTagFields)
        End Sub
    End Class

    ''' <summary>
    ''' Now playing assistant tab, grouping, sub-types, sort and keep-open flag.
    ''' </summary>
    Public NotInheritable Class NowPlayingAssistantSettings
        Public Shared Tab As PlaylistKind
        Public Shared Grouping As CategoryKind
        Public Shared ArtistSubType As BrowseFilter
        Public Shared GenreSubType As BrowseFilter
        Public Shared Sort As List(Of ColumnSort)
        Public Shared KeepOpen As Boolean

        Public Shared Sub Load(reader As SettingsReader)
            Tab = CType(reader.zob("NowPlayingContentTab"), PlaylistKind)
            Grouping = CType(reader.zob("NPA_Grouping"), CategoryKind)
            ArtistSubType = CType(reader.zob("NPA_ArtistSubType"), BrowseFilter)
            GenreSubType = CType(reader.zob("NPA_GenreSubType"), BrowseFilter)
            Sort = reader.zox("FormNowPlayingAssistantSort.ColumnSortOrder")
            KeepOpen = reader.zny("NowPlayingAssistantKeepOpen")
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter)
            writer.WriteElement("NowPlayingContentTab", CInt(Tab))
            writer.WriteElement("NPA_Grouping", CInt(Grouping))
            writer.WriteElement("NPA_ArtistSubType", CInt(ArtistSubType))
            writer.WriteElement("NPA_GenreSubType", CInt(GenreSubType))
            writer.WriteElement("FormNowPlayingAssistantSort", Sort)
            writer.WriteElement("NowPlayingAssistantKeepOpen", KeepOpen)
        End Sub
    End Class

    ''' <summary>
    ''' Notification popup placement, opacity and line layout.
    ''' </summary>
    Public NotInheritable Class NotificationSettings
        Public Shared Bounds As Rectangle
        Public Shared Opacity As Double
        Public Shared ShowPosition As Boolean
        Public Shared ShowTrackRating As Boolean
        Public Shared ShowLastFmLove As Boolean
        Public Shared LayoutFlag As Boolean
        Public Shared ReadOnly Lines(5) As TagCode
        Public Shared ReadOnly Fonts(5) As Font

        Public Shared Sub Load(reader As SettingsReader)
            Bounds = New Rectangle(reader.zob("FormNotificationLocation.X"), reader.zob("FormNotificationLocation.Y"), reader.zob("NotifyLayoutSize.Width"), reader.zob("NotifyLayoutSize.Height"))
            Opacity = reader.zoe("PlayerPopupOpacity")
            ShowPosition = reader.zny("NotifyShowPosition")
            Lines(0) = TagCode.FileDuration
            If SettingsLoader.NeedsSetup Then
                Lines(1) = TagCode.Title
                Lines(2) = TagCode.Artist
                Lines(3) = TagCode.AlbumAndYear
                Lines(4) = TagCode.None
            Else
                For i = 1 To 4
                    Lines(i) = reader.zoa("NotifyLayoutLine" & i)
                Next
            End If
            Lines(5) = If(reader.zny("NotifyLayoutShowFileProperties"), TagCode.FileFormat, TagCode.None)
            ShowTrackRating = reader.zny("NotifyShowTrackRating")
            ShowLastFmLove = reader.zny("NotifyShowLastFmLove")
            For i = 0 To 4
                Fonts(i) = reader.zog("NotifyLayoutFont" & i)
            Next
            Fonts(5) = reader.zog("NotifyLayoutFontProperties")
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter)
            writer.WriteElement("FormNotificationLocation", Bounds.Location)
            writer.WriteElement("NotifyLayoutSize", Bounds.Size)
            writer.WriteElement("PlayerPopupOpacity", Opacity)
            writer.WriteElement("NotifyShowPosition", ShowPosition)
            For i = 1 To 4
                writer.WriteElement("NotifyLayoutLine" & i, CByte(Lines(i)))
            Next
            writer.WriteElement("NotifyLayoutShowFileProperties", Lines(5) = TagCode.FileFormat)
            writer.WriteElement("NotifyShowTrackRating", ShowTrackRating)
            writer.WriteElement("NotifyShowLastFmLove", ShowLastFmLove)
            For i = 0 To 4
                writer.WriteElement("NotifyLayoutFont" & i, Fonts(i))
            Next
            writer.WriteElement("NotifyLayoutFontProperties", Fonts(5))
        End Sub
    End Class

    ''' <summary>
    ''' Per-instance track info panel settings, used for the primary and secondary panels; every key
    ''' carries the instance's suffix.
    ''' </summary>
    Public NotInheritable Class TrackInfoPanelSettings
        Public Height As Integer
        Public FloatHeight As Integer
        Public NowPlayHeight As Integer
        Public Source As ViewMode
        Public ReadOnly TrackInfo As FontSettings
        Public ArtworkSize As Integer
        Public ArtworkRelation As TextImageRelation
        Public CenterText As Boolean
        Public LinkToFilter As Boolean
        Public ShowWikipediaLink As Boolean
        Public ReadOnly ShowCustomLinks As Boolean()

        Public Sub New()
            TrackInfo = New FontSettings
            ShowCustomLinks = New Boolean(13) {}
        End Sub

        Public Sub LoadPanel(reader As SettingsReader, suffix As String)
            Height = reader.zob("FormNowPlayingSidebarArtworkHeight" & suffix)
            ' Without TIP_Source the height just read is replaced by 360 scaled units, plus
            ' ScaleTable(35) on a primary screen at least 1600 scaled units wide, and Source keeps
            ' its value.
            If Not reader.znu("TIP_Source" & suffix) Then
                Height = DisplayScale.ScaleValue(360)
                If Screen.PrimaryScreen.Bounds.Width >= DisplayScale.ScaleValue(1600) Then Height += DisplayScale.ScaleTable(35)
            Else
                Source = CType(reader.zob("TIP_Source" & suffix), ViewMode)
            End If
            If Height < 0 Then Height = 0
            FloatHeight = reader.zob("TIP_FloatHeight" & suffix)
            NowPlayHeight = reader.zob("TIP_NowPlayHeight" & suffix)
            ArtworkRelation = CType(reader.zof("FormNowPlayingArtwork" & suffix, GetType(TextImageRelation)), TextImageRelation)
            ArtworkSize = reader.zob("FormNowPlayingArtworkSize" & suffix)
            CenterText = reader.zny("TIP_CenterText" & suffix)
            TrackInfo._primaryFont = reader.zog("FormNowPlayingTrackInfoFont" & suffix)
            ' Derived fonts come from the primary: bold, underline, a smaller size and its
            ' underline. The smaller size is primary × 6.75 / 8.25, so 8.25 points gives 6.75 and
            ' 11 points gives 9. A failure leaves the earlier derived fonts.
            If TrackInfo._primaryFont IsNot Nothing Then
                Try
                    TrackInfo._secondaryFont = New Font(TrackInfo._primaryFont, FontStyle.Bold)
                    TrackInfo._tertiaryFont = New Font(TrackInfo._primaryFont, FontStyle.Underline)
                    TrackInfo._quaternaryFont = New Font(TrackInfo._primaryFont.FontFamily, TrackInfo._primaryFont.SizeInPoints * 6.75F / 8.25F)
                    TrackInfo._quinaryFont = New Font(TrackInfo._quaternaryFont, FontStyle.Underline)
                Catch
                End Try
            End If
            ' Save writes CInt(True), which is −1 in Visual Basic, so any nonzero value reads back
            ' as true.
            ShowWikipediaLink = reader.zob("FormNowPlayingShowWikipediaLink" & suffix) <> 0
            For i = 0 To 13
                ShowCustomLinks(i) = reader.zny("FormNowPlayingShowCustom" & (i + 1) & "Link" & suffix)
            Next
            SettingsHub.LoadTrackInfoSettings(reader, TrackInfo, "FormNowPlaying" & suffix)
            ' When present, this key sets every section's split flag, and a true value also sets
            ' each row height to 99, after the per-section values were read.
            Dim key As String = "FormNowPlayingSplitMultiValueTags" & suffix
            If reader.znu(key) Then
                Dim split As Boolean = reader.zny(key)
                For i = 0 To 6
                    TrackInfo._sectionEnabled(i) = split
                    If split Then TrackInfo._rowHeights(i) = 99
                Next
            End If
            ' On setup the primary panel, with the empty suffix, gets four default section items
            ' with fixed tag codes.
            If SettingsLoader.NeedsSetup AndAlso suffix.Length = 0 Then
                TrackInfo._sectionItems(0) = New TagValue() {New TagValue(CType(65, TagCode))}
                TrackInfo._sectionItems(1) = New TagValue() {New TagValue(CType(32, TagCode))}
                TrackInfo._sectionItems(2) = New TagValue() {New TagValue(CType(30, TagCode))}
                TrackInfo._sectionItems(3) = New TagValue() {New TagValue(CType(88, TagCode))}
            End If
            LinkToFilter = reader.zny("LinkToFilter" & suffix)
        End Sub

        ''' <summary>
        ''' Mirror of LoadPanel; the Wikipedia and custom link flags are written only when true.
        ''' </summary>
        Public Sub SavePanel(writer As XmlSettingsWriter, suffix As String)
            writer.WriteElement("FormNowPlayingSidebarArtworkHeight" & suffix, Height)
            writer.WriteElement("TIP_FloatHeight" & suffix, FloatHeight)
            writer.WriteElement("TIP_NowPlayHeight" & suffix, NowPlayHeight)
            writer.WriteElement("TIP_Source" & suffix, CInt(Source))
            writer.WriteElement("FormNowPlayingArtwork" & suffix, ArtworkRelation.ToString)
            writer.WriteElement("FormNowPlayingArtworkSize" & suffix, ArtworkSize)
            writer.WriteElement("TIP_CenterText" & suffix, CenterText)
            writer.WriteElement("FormNowPlayingTrackInfoFont" & suffix, TrackInfo._primaryFont)
            If ShowWikipediaLink Then writer.WriteElement("FormNowPlayingShowWikipediaLink" & suffix, CInt(ShowWikipediaLink))
            For i = 0 To 13
                If ShowCustomLinks(i) Then writer.WriteElement("FormNowPlayingShowCustom" & (i + 1) & "Link" & suffix, ShowCustomLinks(i))
            Next
            SettingsHub.SaveTrackInfoSettings(writer, TrackInfo, "FormNowPlaying" & suffix)
            writer.WriteElement("LinkToFilter" & suffix, LinkToFilter)
        End Sub
    End Class

    ''' <summary>
    ''' Second artwork panel; on setup or recovery it copies the primary track info panel's current
    ''' source and height.
    ''' </summary>
    Public NotInheritable Class SecondArtworkSettings
        Public Shared Height As Integer
        Public Shared Source As ViewMode

        Public Shared Sub Load(reader As SettingsReader)
            If SettingsLoader.NeedsSetup OrElse SettingsLoader.RecoveredFromBackup Then
                Source = SettingsHub.PrimaryTrackInfoPanel.Source
                Height = SettingsHub.PrimaryTrackInfoPanel.Height
            Else
                Source = CType(reader.zob("ACP_Source"), ViewMode)
                Height = reader.zob("FormNowPlayingSidebarArtwork2Height")
            End If
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter)
            writer.WriteElement("ACP_Source", CInt(Source))
            writer.WriteElement("FormNowPlayingSidebarArtwork2Height", Height)
        End Sub
    End Class

    ''' <summary>
    ''' Splitter widths, the sidebar and main panel layouts, and the loading of most panel settings
    ''' classes. Widths and the large block of panel classes are read only below SaveFlags.Layout;
    ''' layouts and the trailing classes are handled on every pass.
    ''' </summary>
    Public NotInheritable Class PanelLayoutSettings
        Public Shared ShowJumpList As Boolean
        Public Shared QuickBrowseVisible As Boolean
        Public Shared ReadOnly SplitterDistances(10) As Integer

        Public Shared Sub Load(reader As SettingsReader, flags As SaveFlags)
            If flags < SaveFlags.Layout Then
                SplitterDistances(1) = reader.zob("NavigatorWidth")
                SplitterDistances(2) = reader.zob("NavigatorThumbBrowserWidth")
                ' A zero or negative thumbnail browser width, or on recovery one narrower than the
                ' default, becomes the scaled default width.
                If SplitterDistances(2) <= 0 Then
                    SplitterDistances(2) = DisplayScale.ScaleValue(SettingsHub.ThumbBrowserDefaultWidth)
                ElseIf SettingsLoader.RecoveredFromBackup AndAlso SplitterDistances(2) < DisplayScale.ScaleValue(SettingsHub.ThumbBrowserDefaultWidth) Then
                    SplitterDistances(2) = DisplayScale.ScaleValue(SettingsHub.ThumbBrowserDefaultWidth)
                End If
                SplitterDistances(4) = reader.zob("NavigatorRightPanel")
                If SplitterDistances(4) <= 0 Then SplitterDistances(4) = DisplayScale.ScaleValue(SettingsHub.ThumbBrowserDefaultWidth)
                SplitterDistances(5) = reader.zob("FormNowPlayingSidebarWidth")
            End If
            QuickBrowseVisible = reader.zny("NavigatorQuickBrowseVisible")
            ' The jump list counts as shown only for the stored value 2; Save writes 2 or 0.
            ShowJumpList = reader.znz("NavigatorShowJumpList") = 2
            Dim items As List(Of QueuedItemOptions)
            ' Without LC_LeftSidebar, the five sidebar and main panel layouts are built from the
            ' jump list and column browser flags, with the main content last in the main panel;
            ' otherwise each is parsed from its LC_ key.
            If Not reader.znu("LC_LeftSidebar") Then
                ContentLayoutSettings.PanelLayouts(1) = New QueuedItemOptions() {New QueuedItemOptions(PanelKind.Navigator)}
                ContentLayoutSettings.PanelLayouts(2) = New QueuedItemOptions() {New QueuedItemOptions(PanelKind.ThumbnailBrowser)}
                items = New List(Of QueuedItemOptions)
                If reader.znz("NavigatorShowJumpList") = 2 Then items.Add(New QueuedItemOptions(PanelKind.AzJumpBar))
                If reader.zny("NavigatorQuickBrowseVisible") Then items.Add(New QueuedItemOptions(PanelKind.ColumnBrowser))
                items.Add(New QueuedItemOptions(PanelKind.MainContent))
                ContentLayoutSettings.PanelLayouts(3) = items.ToArray
                ContentLayoutSettings.PanelLayouts(4) = New QueuedItemOptions() {}
                ContentLayoutSettings.PanelLayouts(5) = New QueuedItemOptions() {New QueuedItemOptions(PanelKind.PlayingTracks), New QueuedItemOptions(PanelKind.TrackInformation, False), New QueuedItemOptions(PanelKind.Lyrics, True)}
            Else
                ContentLayoutSettings.PanelLayouts(1) = ContentLayoutSettings.ParseLayoutString(reader.znw("LC_LeftSidebar"))
                ContentLayoutSettings.PanelLayouts(2) = ContentLayoutSettings.ParseLayoutString(reader.znw("LC_LeftMainPanel"))
                ContentLayoutSettings.PanelLayouts(3) = ContentLayoutSettings.ParseLayoutString(reader.znw("LC_MainPanel"))
                ContentLayoutSettings.PanelLayouts(4) = ContentLayoutSettings.ParseLayoutString(reader.znw("LC_RightMainPanel"))
                ContentLayoutSettings.PanelLayouts(5) = ContentLayoutSettings.ParseLayoutString(reader.znw("LC_RightSidebar"))
            End If
            Dim slots() As PanelSlot = {PanelSlot.LeftSidebar, PanelSlot.LeftMainPanel, PanelSlot.MainPanel, PanelSlot.RightMainPanel, PanelSlot.RightSidebar}
            ' Each slot refreshes only its own alternate copy here.
            For Each slot In slots
                ContentLayoutSettings.ApplyPanelFlags(slot)
            Next
            ' Must follow the layout assignments above, since FindPanelSlot searches the arrays
            ' they set.
            ContentLayoutSettings.ThumbnailBrowserPanel = ContentLayoutSettings.FindPanelSlot(PanelKind.ThumbnailBrowser)

            If flags < SaveFlags.Layout Then
                NavigatorSettings.Load(reader, flags)
                ThumbPanelSettings.Load(reader)
                LibraryExplorerSettings.Load(reader, flags)
                TagHierarchySettings.Load(reader)
                FileManagerPanelSettings.Load(reader)
                NowPlayingPictureSettings.Load(reader, flags)
                SecondArtworkSettings.Load(reader)
                ArtworkPanelSettings.Load(reader)
                AlbumBioPanelSettings.Load(reader)
                LyricsPanelSettings.Load(reader, flags)
                SoundGraphSettings.Load(reader)
                ToolbarSettings.Load(reader)
                SettingsHub.PrimaryTrackInfoPanel.LoadPanel(reader, "")
                SettingsHub.SecondaryTrackInfoPanel.LoadPanel(reader, "2")
                ArtworkDrillDownSettings.Load(reader)
                NowPlayingFormSettings.Load(reader, flags)
                SidebarPlayerSettings.Load(reader)
                NowPlayingBarSettings.Load(reader)
            End If
            ' These run on every pass; QuickBrowseSettings applies its own flag check internally.
            QuickBrowseSettings.Load(reader, flags)
            AzJumpBarSettings.Load(reader)
            SpectrumSettings.Load(reader)
            VisualiserSettings.Load(reader)
            VisualViewSettings.Load(reader)
            SpectrumPanelHeights.Load(reader)
            TagPanelSettings.Load(reader)
        End Sub

        ''' <summary>
        ''' Widths and layouts are written on every pass.
        ''' </summary>
        Public Shared Sub Save(writer As XmlSettingsWriter, flags As SaveFlags)
            writer.WriteElement("NavigatorWidth", SplitterDistances(1))
            writer.WriteElement("NavigatorThumbBrowserWidth", SplitterDistances(2))
            writer.WriteElement("NavigatorRightPanel", SplitterDistances(4))
            writer.WriteElement("FormNowPlayingSidebarWidth", SplitterDistances(5))
            writer.WriteElement("NavigatorQuickBrowseVisible", QuickBrowseVisible)
            writer.WriteElement("NavigatorShowJumpList", If(ShowJumpList, 2, 0))
            writer.WriteElement("LC_LeftSidebar", ContentLayoutSettings.BuildLayoutString(PanelSlot.LeftSidebar))
            writer.WriteElement("LC_LeftMainPanel", ContentLayoutSettings.BuildLayoutString(PanelSlot.LeftMainPanel))
            writer.WriteElement("LC_MainPanel", ContentLayoutSettings.BuildLayoutString(PanelSlot.MainPanel))
            writer.WriteElement("LC_RightMainPanel", ContentLayoutSettings.BuildLayoutString(PanelSlot.RightMainPanel))
            writer.WriteElement("LC_RightSidebar", ContentLayoutSettings.BuildLayoutString(PanelSlot.RightSidebar))

            If flags < SaveFlags.Layout Then
                NavigatorSettings.Save(writer, flags)
                ThumbPanelSettings.Save(writer)
                LibraryExplorerSettings.Save(writer, flags)
                TagHierarchySettings.Save(writer)
                FileManagerPanelSettings.Save(writer)
                NowPlayingPictureSettings.Save(writer, flags)
                SecondArtworkSettings.Save(writer)
                ArtworkPanelSettings.Save(writer)
                AlbumBioPanelSettings.Save(writer)
                LyricsPanelSettings.Save(writer, flags)
                SoundGraphSettings.Save(writer)
                ToolbarSettings.Save(writer)
                SettingsHub.PrimaryTrackInfoPanel.SavePanel(writer, "")
                SettingsHub.SecondaryTrackInfoPanel.SavePanel(writer, "2")
                ArtworkDrillDownSettings.Save(writer)
                NowPlayingFormSettings.Save(writer, flags)
                SidebarPlayerSettings.Save(writer)
                NowPlayingBarSettings.Save(writer)
            End If
            QuickBrowseSettings.Save(writer, flags)
            AzJumpBarSettings.Save(writer)
            SpectrumSettings.Save(writer)
            VisualiserSettings.Save(writer)
            VisualViewSettings.Save(writer)
            SpectrumPanelHeights.Save(writer)
            TagPanelSettings.Save(writer)
        End Sub
    End Class

    ''' <summary>
    ''' Spectrum height follows the sound graph rule, with ScaleTable(6) added on recovery.
    ''' </summary>
    Public NotInheritable Class SpectrumSettings
        Public Shared Height As Integer
        Public Shared [Type] As SpectrumMode

        Public Shared Sub Load(reader As SettingsReader)
            Height = reader.zob("SpectrumHeight")
            If Height <= DisplayScale.ScaleTable(5) Then
                Height = DisplayScale.ScaleTable(34)
            ElseIf SettingsLoader.RecoveredFromBackup Then
                Height += DisplayScale.ScaleTable(6)
            End If
            [Type] = CType(reader.zob("SpectrumType"), SpectrumMode)
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter)
            writer.WriteElement("SpectrumHeight", Height)
            writer.WriteElement("SpectrumType", CInt([Type]))
        End Sub
    End Class

    ''' <summary>
    ''' Ten panel heights; only positive values are written.
    ''' </summary>
    Public NotInheritable Class SpectrumPanelHeights
        Public Shared Heights(9) As Integer

        Public Shared Sub Load(reader As SettingsReader)
            For i = 0 To 9
                Heights(i) = reader.zob("SP_Height" & i)
            Next
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter)
            For i = 0 To 9
                If Heights(i) > 0 Then writer.WriteElement("SP_Height" & i, Heights(i))
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Signature of the hide-state reader lambda in MainFormSettings.Load.
    ''' </summary>
    Private Delegate Function TabVisibilityReader(location As List(Of StringPair), key As String, alignment As BarAlignment) As ArtSlot
End Class
