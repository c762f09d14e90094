' Builds a library browser panel with a search box, a tag browser and a track list, and lets the
' user switch between library sources (music, audiobooks, podcasts, radio, inbox, playlists) and
' the Now Playing queue. A source change runs SetKind, which calls UpdateKind and then ApplyState
' to reconfigure the columns, and then LoadFiles fills _allFiles and starts async loads into both
' grids. Typing in the search box is debounced by a 300 ms timer before ApplySearch narrows the
' list into _searchResults. A tag-browser selection then narrows _searchResults into
' _displayedFiles. The header is painted by hand, and its captions and buttons are hit-tested
' through the _hotspots array filled during painting. Many fields are Shared, so every instance
' shares the current kind, category, filter and tab.
Imports System.ComponentModel
Imports MusicBee.Media

Partial Friend NotInheritable Class LibraryBrowser
    Inherits TooltipControl

    ''' <summary>
    ''' Raised when the panel should hand control back, such as Escape with no search text, a
    ''' double-click, Return, or a track starting while HideOnPlay is set. The Boolean is True only
    ''' on the Return path in Control_KeyDown.
    ''' </summary>
    Public Event Activated As ItemActivatedHandler
    Public Event Searched As EventHandler
    Public Event Cleared As EventHandler
    Public Event Opened As EventHandler

    ''' <summary>
    ''' When True, a track selected by NowPlayingQueue raises Activated. The player icon is also
    ''' hidden and ignores clicks while PlaybackService.ajhh() returns Nothing.
    ''' </summary>
    Public HideOnPlay As Boolean = False
    Private ReadOnly _viewKind As ViewKind
    Private ReadOnly _searchBox As New TextBoxControl()
    ''' <summary>
    ''' Not ReadOnly because SearchBox_TextChanged disposes the hint on the first text change and
    ''' sets the field to Nothing, so later changes skip that step.
    ''' </summary>
    Private _searchHint As New TextLabel()
    ''' <summary>
    ''' Debounce timer for search. SearchBox_TextChanged restarts it on every keystroke, so
    ''' ApplySearch runs only after 300 ms without typing. Typing "abc" quickly gives one search
    ''' instead of three.
    ''' </summary>
    Private ReadOnly _searchTimer As New Timer()
    Private ReadOnly _tagBrowser As TagBrowser
    Private ReadOnly _trackList As TrackListView
    ''' <summary>
    ''' ResetToDefault and ApplyState use this kind only when its numeric value is non-zero.
    ''' Otherwise they fall back to the Tab stored in settings.
    ''' </summary>
    Private ReadOnly _fixedKind As PlaylistKind
    Private _showTagBrowser As Boolean
    Private _isFiltered As Boolean = False
    Private ReadOnly _borderColor As Color
    Private ReadOnly _headerBackColor As Color
    Private ReadOnly _dimTextColor As Color
    Private ReadOnly _hotTextColor As Color
    Private ReadOnly _artistsMenu As New PlacedContextMenu()
    Private ReadOnly _artistsItem As ScreenAwareMenuItem
    Private ReadOnly _albumsMenu As New PlacedContextMenu()
    Private ReadOnly _albumsItem As ScreenAwareMenuItem
    Private ReadOnly _genresMenu As New PlacedContextMenu()
    Private ReadOnly _genresItem As ScreenAwareMenuItem
    Private ReadOnly _viewMenu As PlacedContextMenu
    Private _sourceMenu As PlacedContextMenu
    Private _musicItem As ScreenAwareMenuItem
    Private _filtersItem As ScreenAwareMenuItem
    Private _audioBooksItem As ScreenAwareMenuItem
    Private _radioItem As ScreenAwareMenuItem
    Private _podcastsItem As ScreenAwareMenuItem
    Private _inboxItem As ScreenAwareMenuItem
    Private _playlistsItem As ScreenAwareMenuItem
    Private ReadOnly _artistsText As String = Localiser.GetText("Main.field.144", "Artists")
    Private ReadOnly _albumsText As String = Localiser.GetText("Main.msg.Albums2", "Albums")
    Private ReadOnly _genresText As String = Localiser.GetText("Main.field.143", "Genres")
    Private ReadOnly _libraryText As String = Localiser.GetText("Main.tree.Library", "Library")
    Private ReadOnly _audioBooksText As String = Localiser.agca
    Private ReadOnly _radioText As String = Localiser.GetText("Main.tree.RaSt", "Radio")
    Private ReadOnly _podcastsText As String = Localiser.GetText("Main.tree.Podcasts", "Podcasts")
    Private ReadOnly _inboxText As String = Localiser.InboxNodeText
    Private ReadOnly _playlistsText As String = Localiser.PlaylistsNodeText
    Private ReadOnly _nowPlayingText As String = Localiser.GetText("Main.tree.NoPl", "Now Playing")
    Private _trackMenu As PlacedContextMenu
    Private _playNowItem As ScreenAwareMenuItem
    Private _queueNextItem As ScreenAwareMenuItem
    Private _queueLastItem As ScreenAwareMenuItem
    Private _skipItem As ScreenAwareMenuItem
    Private _removeFromQueueItem As ScreenAwareMenuItem
    Private _separator As ToolStripSeparator
    Private _removeItem As ScreenAwareMenuItem
    ''' <summary>
    ''' Index 0 holds the source caption and index 1 the Now Playing caption, and UpdateKind sets
    ''' both. Indices 3 to 6 are the category captions drawn in the second header row. OnPaint draws
    ''' caption i in bold when i equals CInt(_category), so this order must match the numeric
    ''' CategoryKind values. Index 2 is never drawn.
    ''' </summary>
    Private ReadOnly _captions As String() = New String() {"", "", "", _artistsText, _albumsText, _genresText, Localiser.GetText("Main.msg.Tracks", "Tracks")}
    ''' <summary>
    ''' Indices 3 to 6 are measured once in the constructor with the bold font. Indices 0 and 1 are
    ''' measured again in UpdateKind because their text changes with the source.
    ''' </summary>
    Private ReadOnly _captionSizes(6) As Size
    ''' <summary>
    ''' Click and hover regions, rebuilt on each paint. 0 is the source caption, 1 the Now Playing
    ''' caption, 3 to 6 the category captions, 7 to 9 the compact-player buttons and 10 the player
    ''' icon. Index 2 is never assigned and stays Rectangle.Empty. Entries for hidden parts are set
    ''' to Empty so they never match a point.
    ''' </summary>
    Private ReadOnly _hotspots(10) As Rectangle
    ''' <summary>
    ''' Starts at Integer.MinValue on both axes so that no hotspot contains it. OnMouseLeave puts it
    ''' back there, which clears every hover highlight.
    ''' </summary>
    Private _mousePosition As New Point(Integer.MinValue, Integer.MinValue)
    ''' <summary>
    ''' Three lists form a pipeline. _allFiles is everything the current source loaded.
    ''' _searchResults is the subset matching the search text. _displayedFiles is what the track
    ''' list shows after any tag-browser selection. All three start as the same list instance.
    ''' </summary>
    Private _allFiles As New List(Of MediaFile)
    Private _searchResults As List(Of MediaFile)
    Private _displayedFiles As List(Of MediaFile)
    ''' <summary>
    ''' Set only when a playlist or podcast is picked in the tag browser. It then replaces _allFiles
    ''' as the base for searching, and LoadFiles resets it to Nothing.
    ''' </summary>
    Private _sourceFiles As List(Of MediaFile)
    ''' <summary>
    ''' _searchText follows the box as the user types, and _appliedSearchText is the text
    ''' ApplySearch last used. The timer tick compares the two to skip redundant searches.
    ''' </summary>
    Private _searchText As String = Nothing
    Private _appliedSearchText As String = Nothing
    Private _selectedValue As String = Nothing
    ''' <summary>
    ''' Track index to reselect once the track list finishes loading, or -1 to select the first row.
    ''' Queue_Progress passes the current position so a queue refresh keeps the user's place.
    ''' </summary>
    Private _restoreIndex As Integer
    ''' <summary>
    ''' Shared across instances. The constructor reloads it from the saved Grouping setting, so
    ''' creating a new browser resets the category for any browser that already exists.
    ''' </summary>
    Private Shared _category As CategoryKind
    Private Shared _countKind As CountKind
    Private Shared _closeBitmap As Bitmap
    Private Shared _restoreBitmap As Bitmap
    Private Shared _minimiseBitmap As Bitmap
    Private Shared _playerBitmap As Bitmap
    Private Shared _playerHotBitmap As Bitmap
    ''' <summary>
    ''' Smart playlist applied as a filter to the Music source. Nothing means unfiltered.
    ''' FilterItem_Click sets it, and LoadFiles passes it to AppState.hsn.
    ''' </summary>
    Private Shared _filter As SmartPlaylist2 = Nothing
    ''' <summary>
    ''' 0 when a library source is active and 1 when Now Playing is active. OnPaint uses it to draw
    ''' the matching caption in bold and the accent colour.
    ''' </summary>
    Private Shared _selectedTab As Integer = 0
    Private Shared _currentKind As PlaylistKind = PlaylistKind.Music
    ''' <summary>
    ''' Last library source other than Now Playing. Caption 0 and the source menu's check marks
    ''' follow it, so switching to Now Playing and back still shows the previous source.
    ''' </summary>
    Private Shared _libraryKind As PlaylistKind = PlaylistKind.Music
    Private Shared _playlistName As String = Nothing

    ''' <summary>
    ''' Builds all child controls and menus but does not add them to Controls. The first ApplyState
    ''' call does that, so ApplyState must run before the panel is usable.
    ''' </summary>
    Public Sub New(kind As ViewKind)
        _viewKind = kind
        _category = SettingsHub.NowPlayingAssistantSettings.Grouping
        _searchResults = _allFiles
        _displayedFiles = _allFiles
        _themeSet = BarImageRenderer.SkinColors.xrl
        TabStop = False
        BackColor = _themeSet.hac.BackColor
        ForeColor = _themeSet.hac.AccentColor
        _borderColor = _themeSet.hac.BlendWithBack(0.3)
        _headerBackColor = _themeSet.hac.BlendWithBack(0.1)
        _dimTextColor = _themeSet.hac.BlendWithBack(0.45)
        _hotTextColor = _themeSet.hac.BlendWithBack(0.35)
        ' The bitmaps are Shared and built only by the first compact-player instance. The Nothing
        ' check stops later instances from rebuilding them. Other view kinds never create them,
        ' and OnPaint only uses them in compact-player mode.
        If kind = ViewKind.CompactPlayer AndAlso _closeBitmap Is Nothing Then
            Dim resources As New ImageResources()
            _closeBitmap = ImageLoader.ezx(resources.GetTintedBitmap("CompactControlsClose"), _borderColor)
            _minimiseBitmap = ImageLoader.ezx(resources.GetTintedBitmap("CompactControlsMinimise"), _borderColor)
            _restoreBitmap = ImageLoader.ezx(resources.GetTintedBitmap("CompactControlsRestore"), _borderColor)
            resources.ReleaseAllResources()
            _playerBitmap = ImageLoader.ezx(IconResources.ampn(0), _dimTextColor)
            _playerHotBitmap = ImageLoader.ezx(IconResources.ampn(0), _hotTextColor)
            ImageLoader.ezz(IconResources.CompactControlsBitmap, _dimTextColor)
        End If
        _searchHint._themeSet = BarImageRenderer.SkinColors.xtr.xuk
        _searchHint._themeSet.hac.AccentColor = BarImageRenderer.SkinColors.xtr.xuk.hac.BlendWithBack(0.45)
        _searchHint.Text = String.Format(Localiser.GetText("NPA.msg.Search", "Search {0}"), "")
        _searchHint.Font = Fonts.ItalicFont
        _searchHint.MarkSuppressed()
        ' Clicking the hint disposes it and moves focus to the real search box underneath.
        AddHandler _searchHint.Click, Sub(sender As Object, e As EventArgs)
                                          _searchHint.Dispose()
                                          _searchBox.FocusControl()
                                      End Sub
        _searchBox.aokg = False
        _searchBox.MarkSuppressed()
        _tagBrowser = New TagBrowser(kind, CType(Nothing, IGridSource)) With {.TabIndex = 1}
        _tagBrowser._tagSelection.adhr = True
        _tagBrowser._tagSelection.adhw = True
        _tagBrowser.qpp(New GridControlBase.DeviceListCallback(AddressOf TagBrowser_SelectionChanged))
        _trackList = New TrackListView(kind, PanelKind.Control) With {.aogl = False, .aogn = True, .ShowColumnHeaders = False, .qnq = BarImageRenderer.SkinColors.xrl, .qnr = BarImageRenderer.SkinColors.xrl, .aogo = bnr.None, .TabStop = True, .TabIndex = 2}
        Select Case _category
            Case CategoryKind.Tracks, CategoryKind.Podcasts, CategoryKind.Radio, CategoryKind.NowPlaying
            Case Else
                _trackList.aogk = ItemDrawMode2.Grouped
        End Select
        _trackList.aogx = SelectionMode.MultiExtended
        _trackList.aogp = True
        ' Each item carries its BrowseFilter both as a constructor argument and, below, in Tag.
        ' ArtistItem_Click reads Tag to decide which artist field to browse by.
        _artistsMenu.Items.AddRange(New ToolStripItem() {New ScreenAwareMenuItem(TagCache.GetTagName(TagCode.Artist), AddressOf ArtistItem_Click, BrowseFilter.Artist), New ScreenAwareMenuItem(TagCache.GetTagName(TagCode.AlbumArtist), AddressOf ArtistItem_Click, BrowseFilter.AlbumArtist), New ScreenAwareMenuItem(TagCache.GetTagName(TagCode.Composer), AddressOf ArtistItem_Click, BrowseFilter.Composer)})
        AddHandler _artistsMenu.Opening, AddressOf ArtistsMenu_Opening
        _artistsItem = New ScreenAwareMenuItem(_artistsText) With {.DropDown = _artistsMenu}
        _artistsMenu.Items(0).Tag = BrowseFilter.Artist
        _artistsMenu.Items(1).Tag = BrowseFilter.AlbumArtist
        _artistsMenu.Items(2).Tag = BrowseFilter.Composer
        _albumsMenu.Items.Add(New ScreenAwareMenuItem(TagCache.GetTagName(TagCode.Album), AddressOf AlbumItem_Click, BrowseFilter.Album))
        AddHandler _albumsMenu.Opening, AddressOf AlbumsMenu_Opening
        _albumsItem = New ScreenAwareMenuItem(_albumsText) With {.DropDown = _albumsMenu}
        _genresItem = New ScreenAwareMenuItem(TagCache.GetTagName(TagCode.Genre), AddressOf GenreItem_Click)
        _genresMenu.Items.AddRange(New ToolStripItem() {New ScreenAwareMenuItem(TagCache.GetTagName(TagCode.Genre), AddressOf GenreItem_Click, BrowseFilter.Genre), New ScreenAwareMenuItem(TagCache.GetTagName(TagCode.GenreCategory), AddressOf GenreItem_Click, BrowseFilter.GenreCategory), New ScreenAwareMenuItem(TagCache.GetTagName(TagCode.Grouping), AddressOf GenreItem_Click, BrowseFilter.Grouping)})
        ' Shows the current genre sub-type by clearing all three checks, then setting the chosen
        ' item to Indeterminate. A missing or unknown GenreSubType marks the plain Genre item.
        AddHandler _genresMenu.Opening, Sub(sender As Object, e As CancelEventArgs)
                                            For i As Integer = 0 To 2
                                                DirectCast(_genresItem.DropDownItems(i), ScreenAwareMenuItem).Checked = False
                                            Next
                                            Select Case SettingsHub.NowPlayingAssistantSettings.GenreSubType
                                                Case BrowseFilter.GenreCategory
                                                    DirectCast(_genresItem.DropDownItems(1), ScreenAwareMenuItem).CheckState = CheckState.Indeterminate
                                                Case BrowseFilter.Grouping
                                                    DirectCast(_genresItem.DropDownItems(2), ScreenAwareMenuItem).CheckState = CheckState.Indeterminate
                                                Case Else
                                                    DirectCast(_genresItem.DropDownItems(0), ScreenAwareMenuItem).CheckState = CheckState.Indeterminate
                                            End Select
                                        End Sub
        _genresItem = New ScreenAwareMenuItem(_genresText) With {.DropDown = _genresMenu}
        _genresMenu.Items(0).Tag = BrowseFilter.Genre
        _genresMenu.Items(1).Tag = BrowseFilter.GenreCategory
        _genresMenu.Items(2).Tag = BrowseFilter.Grouping
        _viewMenu = New PlacedContextMenu()
        _viewMenu.Items.AddRange(New ToolStripItem() {_artistsItem, _albumsItem, _genresItem})
        ContextMenuStrip = _viewMenu
        ' Only the category captions are measured here. Captions 0 and 1 depend on the source and
        ' are measured in UpdateKind.
        For i As Integer = 3 To 6
            _captionSizes(i) = TextRenderHelper.MeasureText(_captions(i), Fonts.BoldFont)
        Next
        AddHandler _viewMenu.Opening, AddressOf ViewMenu_Opening
        AddHandler _searchBox.KeyDown, AddressOf Control_KeyDown
        _searchBox.ajyk(New TextBoxControl.CellEditHandler(AddressOf SearchBox_TextChanged))
        ' Stores a copy of the track list's sort columns in settings whenever the sort changes.
        ' ApplyState reads that copy back for the Tracks, Podcasts and Radio categories.
        _trackList.qpn(New EventHandler(Sub(sender As Object, e As EventArgs) SettingsHub.NowPlayingAssistantSettings.Sort = New List(Of ColumnSort)(_trackList.qno)))
        _trackList.qqr(New KeyEventHandler(AddressOf Control_KeyDown))
        _trackList.qrd(New MouseEventHandler(AddressOf TrackList_MouseClick))
        ' These subscriptions are the reason Dispose must run. Dispose passes delegates for the
        ' same three methods back to NowPlayingQueue.
        NowPlayingQueue.afcg(New NowPlayingQueue.ListChangedHandler(AddressOf Queue_ListChanged))
        NowPlayingQueue.afcc(New NowPlayingQueue.ProgressHandler(AddressOf Queue_Progress))
        NowPlayingQueue.afbu(New NowPlayingQueue.TrackSelectedHandler(AddressOf Queue_TrackSelected))
        _searchTimer.Interval = 300
        AddHandler _searchTimer.Tick, AddressOf SearchTimer_Tick
    End Sub

    ''' <summary>
    ''' The three queue handlers are removed first, so a queue event can no longer call into a
    ''' disposed instance. The Finally block makes sure the base disposal runs even if a step
    ''' throws. The source and track menus are created lazily and may still be Nothing.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            NowPlayingQueue.afcd(New NowPlayingQueue.ProgressHandler(AddressOf Queue_Progress))
            NowPlayingQueue.afch(New NowPlayingQueue.ListChangedHandler(AddressOf Queue_ListChanged))
            NowPlayingQueue.afbv(New NowPlayingQueue.TrackSelectedHandler(AddressOf Queue_TrackSelected))
            _searchTimer.Dispose()
            If _viewMenu IsNot Nothing Then
                _viewMenu.Dispose()
            End If
            If _sourceMenu IsNot Nothing Then
                _sourceMenu.Dispose()
            End If
            If _trackMenu IsNot Nothing Then
                _trackMenu.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ''' <summary>
    ''' Returns to the default source and reloads from scratch. The -1 argument means no row is
    ''' restored, so the first row is selected.
    ''' </summary>
    Public Sub ResetToDefault()
        _searchBox.FocusControl()
        SetKind(If(CInt(_fixedKind) <> 0, _fixedKind, SettingsHub.NowPlayingAssistantSettings.Tab))
        LoadFiles(-1)
    End Sub

    ''' <summary>
    ''' Reconfigures both grids for the current kind and category. The steps are: choose the tag
    ''' columns, choose sort and grouping, show or hide the tag browser, set the secondary tag, then
    ''' adjust column sizes. SetKind and ChangeCategory both call it before any reload, so column
    ''' setup always comes before the data arrives.
    ''' </summary>
    Public Overrides Sub ApplyState(Optional force As Boolean = False)
        UpdateKind(If(CInt(_fixedKind) <> 0, _fixedKind, SettingsHub.NowPlayingAssistantSettings.Tab))
        _tagBrowser.ApplyLayout(force)
        _trackList.ViewState.SourceInfo = New ViewKey(_currentKind)
        _trackList.ViewState.Style = ThumbnailMode.TrackDetail
        _trackList.ViewState.Header = SettingsHub.ContentLayoutSettings.TrackDetailSettings
        ' Artist and plain Title are shown for the flat Tracks view, podcasts and playlists. Other
        ' categories get AlbumArtist and TrackAndTitle. For Music in the Tracks category the
        ' columns become Indicator, Artist, Album, Title and FileDuration, which is five columns.
        Dim showArtist As Boolean = _category = CategoryKind.Tracks OrElse _currentKind = PlaylistKind.Podcast OrElse _currentKind = PlaylistKind.Playlist
        Dim tags As New List(Of TagCode) From {TagCode.Indicator}
        Select Case _currentKind
            Case PlaylistKind.Radio
                tags.AddRange(New TagCode() {TagCode.Title, TagCode.Genre, TagCode.FileFormat, TagCode.FileBitrate})
            Case PlaylistKind.Podcast
                tags.AddRange(New TagCode() {TagCode.EpisodeDate, TagCode.None, TagCode.Title, TagCode.FileDuration})
            Case PlaylistKind.NowPlaying
                tags.AddRange(New TagCode() {TagCode.Rank, TagCode.Title, TagCode.Artist, TagCode.FileDuration})
            Case Else
                If _currentKind = PlaylistKind.Playlist Then
                    tags.Add(TagCode.PlaylistPosition)
                End If
                tags.AddRange(New TagCode() {If(showArtist, TagCode.Artist, TagCode.AlbumArtist), TagCode.Album, If(showArtist, TagCode.Title, TagCode.TrackAndTitle), TagCode.FileDuration})
        End Select
        ' The array is sized from the list, so each branch above can add a different number of
        ' tags without other changes.
        Dim columns(tags.Count - 1) As ColumnDefinition
        For i As Integer = 0 To columns.Length - 1
            columns(i) = TagCache.GetTagInfo(tags(i))
        Next
        _trackList.ViewState.Columns = columns
        ' Browsed categories and Now Playing get an empty sort so the list keeps its source order.
        ' Other categories restore the saved sort, falling back to ascending on column 1 when none
        ' is saved.
        Select Case _category
            Case CategoryKind.Artists, CategoryKind.Albums, CategoryKind.Genres, CategoryKind.Playlists, CategoryKind.NowPlaying
                _trackList.ViewState.Items = New ColumnSort() {}
            Case Else
                _trackList.ViewState.Items = SettingsHub.NowPlayingAssistantSettings.Sort.ToArray()
                If _trackList.ViewState.Items.Length = 0 Then
                    _trackList.ViewState.Items = New ColumnSort() {New ColumnSort(1, SortOrder.Ascending)}
                End If
        End Select
        _trackList.AllowDrop = False
        If _currentKind = PlaylistKind.NowPlaying Then
            _trackList.AllowDrop = True
        End If
        ' Tracks, Radio and Now Playing show no tag browser. In that case TrackList_ItemsLoaded
        ' picks the starting row. In the other categories the track list fills from the tag
        ' browser's selection.
        Select Case _category
            Case CategoryKind.Tracks, CategoryKind.Radio, CategoryKind.NowPlaying
                _showTagBrowser = False
                _trackList.ViewState.Sort = ItemDrawMode2.None
                _tagBrowser.SetEnabled(False)
            Case Else
                _tagBrowser.SetEnabled(True)
                _showTagBrowser = True
                _trackList.ViewState.Sort = If(_category = CategoryKind.Playlists, ItemDrawMode2.None, ItemDrawMode2.Grouped)
        End Select
        Select Case _category
            Case CategoryKind.Artists
                _trackList.ViewState.SecondaryTag = TagCode.AlbumAndYear
            Case CategoryKind.Albums
                _trackList.ViewState.SecondaryTag = TagCode.AlbumAndYear
            Case CategoryKind.Genres
                _trackList.ViewState.SecondaryTag = TagCode.AlbumArtist
            Case Else
                _trackList.ViewState.SecondaryTag = TagCode.None
        End Select
        ' The track list must apply its new state before its columns can be fetched and resized
        ' below.
        _trackList.ApplyState(False)
        ' Every category first gets the shared values set here. The Select Case below then
        ' overrides them per category.
        Dim firstColumn As GridControlBase.ListColumn = _trackList.qnn(1)
        firstColumn.rcq = 0
        firstColumn.rcr = 0
        Dim secondColumn As GridControlBase.ListColumn = _trackList.qnn(2)
        secondColumn.rcq = 0
        secondColumn.rcr = 0
        Dim thirdColumn As GridControlBase.ListColumn = _trackList.qnn(3)
        thirdColumn.rcr = Integer.MaxValue
        thirdColumn.rcp = 120
        thirdColumn.rcs = 120.0
        Dim fourthColumn As GridControlBase.ListColumn = _trackList.qnn(4)
        fourthColumn.rcp = 34
        fourthColumn.rcs = 34.0
        Select Case _category
            Case CategoryKind.Genres
                firstColumn.rcs = 0.0
                secondColumn.rcr = Integer.MaxValue
                secondColumn.rcs = 60.0
                secondColumn.rcp = 60
            Case CategoryKind.Podcasts
                firstColumn.rcr = Integer.MaxValue
                firstColumn.rcs = 35.0
                firstColumn.rcq = 50
                firstColumn.rcp = 35
            Case CategoryKind.Radio
                firstColumn.rcr = Integer.MaxValue
                firstColumn.rcs = 150.0
                firstColumn.rcp = 150
                secondColumn.rcr = Integer.MaxValue
                secondColumn.rcs = 70.0
                secondColumn.rcp = 70
                thirdColumn.rcs = 30.0
                thirdColumn.rcp = 30
            Case CategoryKind.Tracks, CategoryKind.Playlists
                firstColumn.rcr = Integer.MaxValue
                firstColumn.rcs = 100.0
                firstColumn.rcp = 100
                secondColumn.rcr = Integer.MaxValue
                secondColumn.rcs = 80.0
                secondColumn.rcp = 80
                thirdColumn.rcs = 100.0
                thirdColumn.rcp = 100
            Case CategoryKind.NowPlaying
                secondColumn.rcr = Integer.MaxValue
                secondColumn.rcs = 120.0
                secondColumn.rcp = 120
                thirdColumn.rcr = Integer.MaxValue
                thirdColumn.rcs = 100.0
                thirdColumn.rcp = 100
                fourthColumn.rcs = 30.0
                fourthColumn.rcp = 30
                ' Only the Now Playing category calls ahem, passing the size of _allFiles.
                _trackList.ahem(_allFiles.Count, True)
        End Select
        ' On the first call no children exist yet. They are added with layout suppressed, and the
        ' method returns before LayoutControls, which runs later through OnPreferredSizeChanged or
        ' the next ApplyState call.
        If Controls.Count = 0 Then
            _searchBox.MarkSuppressed()
            _searchHint.MarkSuppressed()
            DirectCast(_tagBrowser, GridControlBase).MarkSuppressed()
            Controls.AddRange(New Control() {_searchHint, _searchBox, _tagBrowser, _trackList})
            Return
        End If
        LayoutControls()
        _trackList.qve()
    End Sub

    ''' <summary>
    ''' Updates the shared kind, count kind, category and the tag the tag browser groups by. It does
    ''' not load data or repaint; SetKind adds those steps. Any kind not handled explicitly,
    ''' including AudioBooks and Inbox, takes the library branch. That branch ends as Music unless
    ''' the kind is AudioBooks or Inbox.
    ''' </summary>
    Private Sub UpdateKind(kind As PlaylistKind)
        _selectedTab = 0
        _trackList.ViewState.Expanded = False
        Select Case kind
            Case PlaylistKind.Podcast
                _currentKind = PlaylistKind.Podcast
                _countKind = CountKind.Podcasts
                _category = CategoryKind.Podcasts
                _tagBrowser._tagSelection.adhs = TagCode.PodcastSubscription
            Case PlaylistKind.Radio
                _currentKind = PlaylistKind.Radio
                _countKind = CountKind.Items
                _category = CategoryKind.Radio
            Case PlaylistKind.Playlist
                _currentKind = PlaylistKind.Playlist
                _countKind = CountKind.Items
                _category = CategoryKind.Playlists
                _tagBrowser._tagSelection.adhs = TagCode.Playlists
            Case PlaylistKind.NowPlaying
                _selectedTab = 1
                _currentKind = PlaylistKind.NowPlaying
                _countKind = CountKind.Tracks
                _category = CategoryKind.NowPlaying
                _trackList.ViewState.Expanded = True
            Case Else
                ' Returning to a library source from a podcast, radio, playlist or Now Playing
                ' view restores the grouping saved in settings, so the earlier Artists, Albums,
                ' Genres or Tracks choice comes back.
                Select Case _category
                    Case CategoryKind.Podcasts, CategoryKind.Radio, CategoryKind.Playlists, CategoryKind.NowPlaying
                        _category = SettingsHub.NowPlayingAssistantSettings.Grouping
                End Select
                Select Case _category
                    Case CategoryKind.Artists
                        Select Case SettingsHub.NowPlayingAssistantSettings.akze
                            Case BrowseFilter.AlbumArtist
                                _tagBrowser._tagSelection.adhs = TagCode.AlbumArtist
                            Case BrowseFilter.Composer
                                _tagBrowser._tagSelection.adhs = TagCode.Composer
                            Case Else
                                _tagBrowser._tagSelection.adhs = TagCode.Artist
                        End Select
                    Case CategoryKind.Albums
                        _tagBrowser._tagSelection.adhs = TagCode.Album
                    Case CategoryKind.Genres
                        Select Case SettingsHub.NowPlayingAssistantSettings.GenreSubType
                            Case BrowseFilter.GenreCategory
                                _tagBrowser._tagSelection.adhs = TagCode.GenreCategory
                            Case BrowseFilter.Grouping
                                _tagBrowser._tagSelection.adhs = TagCode.Grouping
                            Case Else
                                _tagBrowser._tagSelection.adhs = TagCode.Genre
                        End Select
                End Select
                Select Case kind
                    Case PlaylistKind.AudioBooks
                        _currentKind = PlaylistKind.AudioBooks
                    Case PlaylistKind.Inbox
                        _currentKind = PlaylistKind.Inbox
                    Case Else
                        _currentKind = PlaylistKind.Music
                End Select
        End Select
        ' Now Playing never overwrites _libraryKind. Caption 0 therefore keeps naming the library
        ' source the user came from.
        If _currentKind <> PlaylistKind.NowPlaying Then
            _libraryKind = _currentKind
        End If
        Select Case _libraryKind
            Case PlaylistKind.Music
                _captions(0) = _libraryText
            Case PlaylistKind.AudioBooks
                _captions(0) = _audioBooksText
            Case PlaylistKind.Podcast
                _captions(0) = _podcastsText
            Case PlaylistKind.Radio
                _captions(0) = _radioText
            Case PlaylistKind.Inbox
                _captions(0) = _inboxText
            Case PlaylistKind.Playlist
                _captions(0) = _playlistsText
        End Select
        _captions(1) = _nowPlayingText
        ' Only captions 0 and 1 are measured here, with the larger bold font, because their text
        ' changes with the source. OnPaint draws the unselected one with a regular font within the
        ' same measured size.
        For i As Integer = 0 To 1
            _captionSizes(i) = TextRenderHelper.MeasureText(_captions(i), Fonts.BoldPlus075Font)
        Next
    End Sub

    ''' <summary>
    ''' Replaces _allFiles from the current source and resets the search pipeline so all three lists
    ''' share it again. It then starts async loads. Both grids report back through
    ''' TagBrowser_ItemsLoaded and TrackList_ItemsLoaded, which finish row selection.
    ''' </summary>
    Private Sub LoadFiles(restoreIndex As Integer)
        _restoreIndex = restoreIndex
        Select Case _currentKind
            Case PlaylistKind.Music
                _allFiles = AppState.hsn(_filter, True)
            Case PlaylistKind.AudioBooks, PlaylistKind.Radio, PlaylistKind.Inbox
                _allFiles = AppState.hsm(ViewKey.ToNodeType(_currentKind), True)
            Case PlaylistKind.NowPlaying
                _allFiles = NowPlayingQueue.afdd()
            ' Podcasts and playlists are listed as placeholder MediaFile objects that carry only
            ' the tag the browser groups by. Podcasts also carry the feed title, and the
            ' subscription id is stored as text so TagBrowser_SelectionChanged can turn it back
            ' into a number.
            Case PlaylistKind.Podcast
                _allFiles = New List(Of MediaFile)
                For Each feed As PodcastFeed In SubscriptionManager.GetSubscriptionsSnapshot()
                    Dim file As New MediaFile()
                    file.SetTagValue(TagCode.Title, feed.Title)
                    file.SetTagValue(TagCode.PodcastSubscription, feed.InstanceId.ToString())
                    _allFiles.Add(file)
                Next
                _allFiles.Sort(New TrackComparer(TagCode.SortTitle))
            Case PlaylistKind.Playlist
                _allFiles = New List(Of MediaFile)
                For Each playlist As PlaylistFile In AppState.AppHost.hzn()
                    ' Smart playlists are skipped, so only static playlists appear.
                    If Not TypeOf playlist Is SmartPlaylist Then
                        Dim file As New MediaFile()
                        file.SetTagValue(TagCode.Playlists, playlist.ToString())
                        _allFiles.Add(file)
                    End If
                Next
        End Select
        _selectedValue = Nothing
        _searchResults = _allFiles
        _displayedFiles = _allFiles
        ' Clearing _sourceFiles means a search now runs over the new _allFiles, not over a
        ' playlist or feed picked earlier.
        _sourceFiles = Nothing
        If _showTagBrowser Then
            _tagBrowser.LoadItemsAsync(_allFiles, New MethodInvoker(AddressOf TagBrowser_ItemsLoaded))
        End If
        ' Podcasts and playlists leave the track list unchanged here. It only fills once a feed or
        ' playlist is picked in the tag browser and TagBrowser_SelectionChanged runs.
        Select Case _currentKind
            Case PlaylistKind.Podcast, PlaylistKind.Playlist
            Case Else
                _isFiltered = False
                _trackList.ahev(_allFiles, False, False, Nothing, New MethodInvoker(AddressOf TrackList_ItemsLoaded))
        End Select
    End Sub

    Private Sub RefreshCache()
        _trackList.RefreshItemCache()
    End Sub

    ''' <summary>
    ''' Reports focus if any of the three child controls has it, not only the panel itself.
    ''' </summary>
    Public Overrides ReadOnly Property Focused As Boolean
        Get
            Return _tagBrowser.Focused OrElse _searchBox.Focused OrElse _trackList.Focused
        End Get
    End Property

    Public Function GetTrackIndices(mode As InsertMode) As Integer()
        Return _trackList.__ndde4d2edf9048d0900358b17(mode)
    End Function

    ''' <summary>
    ''' Always fills source and key. It returns True only when at least one file was found.
    ''' SelectionOrAll falls back to the whole list when nothing is selected, so it returns False
    ''' only for an empty list. Unrecognised kinds use the selection.
    ''' </summary>
    Public Function TryGetSelectedTracks(kind As ContentType, ByRef source As IGridSource, ByRef key As ViewKey, ByRef files As IndexedList(Of MediaFile)) As Boolean
        Dim grid As IGridSource = _trackList
        Select Case kind
            Case ContentType.Focused
                files = grid.__n4cc9794cd587eedc164de91f()
            Case ContentType.PlayNow
                files = grid.__n59bedd0ceb1874d1a2ec9a37(QueueAction.PlayNow)
            Case ContentType.All, ContentType.AllShuffled
                files = grid.__na0ba34c140fe1bcddd62ce41()
            Case ContentType.SelectionOrAll
                Dim selected As IndexedList(Of MediaFile) = grid.__naf6505df8ace47c64dc95b35()
                If selected.Count > 0 Then
                    files = selected
                Else
                    files = grid.__na0ba34c140fe1bcddd62ce41()
                End If
            Case Else
                files = grid.__naf6505df8ace47c64dc95b35()
        End Select
        key = _trackList.GetSourceType()
        source = grid
        Return files IsNot Nothing AndAlso files.Count > 0
    End Function

    Protected Overrides Sub OnPreferredSizeChanged()
        LayoutControls()
        Invalidate()
    End Sub

    ''' <summary>
    ''' A BaseUnit-sized square placed 3 scaled units to the right of the search box and centred
    ''' vertically on it. With a box 20 high and a BaseUnit of 16, its top is the box top plus 2.
    ''' </summary>
    Private Function GetClearButtonBounds() As Rectangle
        Return New Rectangle(DirectCast(_searchBox, ScrollHost).RightEdge + DisplayScale.ScaleTable(3), DirectCast(_searchBox, ScrollHost).TopEdge + (DirectCast(_searchBox, ScrollHost).Height - DisplayScale.BaseUnit) \ 2, DisplayScale.BaseUnit, DisplayScale.BaseUnit)
    End Function

    ''' <summary>
    ''' Spans the panel's width on the line below the category captions. The captions start 8 scaled
    ''' units under the search box, and this line starts a further caption height plus 10 scaled
    ''' units down. Its rectangle is invalidated whenever a count changes.
    ''' </summary>
    Private Function GetCountBounds() As Rectangle
        Return New Rectangle(DisplayScale.ScaleTable(8), DirectCast(_searchBox, ScrollHost).BottomEdge + DisplayScale.ScaleTable(8) + _captionSizes(3).Height + DisplayScale.ScaleTable(10), ItemWidth, DisplayScale.LineHeight)
    End Function

    ''' <summary>
    ''' All drawing goes through a callback passed to FileServices.PaintHelper. The same pass also
    ''' rebuilds _hotspots, so the mouse handlers hit-test against the most recently painted layout.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim callback As New FileServices.PaintCallback(
            Sub(g As Graphics)
                g.Clear(_themeSet.hac.BackColor)
                Dim position As Point
                Using brush As New SolidBrush(_headerBackColor)
                    g.FillRectangle(brush, New Rectangle(0, 0, ItemWidth, DirectCast(_searchBox, ScrollHost).BottomEdge + DisplayScale.ScaleTable(8) + DisplayScale.LineHeight + DisplayScale.ScaleTable(5)))
                End Using
                ' The three window buttons exist only in the compact player with the setting
                ' enabled. Otherwise their hotspots are emptied so old rectangles cannot catch
                ' clicks.
                If _viewKind <> ViewKind.CompactPlayer OrElse Not SettingsHub.CompactPlayerSettings.CanShowArtistInBar() Then
                    _hotspots(7) = Rectangle.Empty
                    _hotspots(8) = Rectangle.Empty
                    _hotspots(9) = Rectangle.Empty
                Else
                    position = New Point(ItemWidth - IconResources.CompactControlsBitmap.Width - DisplayScale.ScaleTable(8), DisplayScale.ScaleTable(4))
                    g.DrawImage(IconResources.CompactControlsBitmap, position)
                    Dim buttonSize As Integer = DisplayScale.ScaleTable(12)
                    ' The three hit boxes differ slightly in width, with offsets of 17 and 20
                    ' scaled units, so each one matches its glyph in CompactControlsBitmap. The
                    ' hover bitmaps are drawn on top of the shared strip only for the button under
                    ' the cursor.
                    _hotspots(7) = New Rectangle(position, New Size(buttonSize - 1, buttonSize))
                    position.X += DisplayScale.ScaleTable(17)
                    _hotspots(8) = New Rectangle(position, New Size(buttonSize + 1, buttonSize))
                    position.X += DisplayScale.ScaleTable(20)
                    _hotspots(9) = New Rectangle(position, New Size(buttonSize - 2, buttonSize))
                    If _hotspots(7).Contains(_mousePosition) Then
                        g.DrawImage(_minimiseBitmap, _hotspots(7).Location)
                    End If
                    If _hotspots(8).Contains(_mousePosition) Then
                        g.DrawImage(_restoreBitmap, _hotspots(8).Location)
                    End If
                    If _hotspots(9).Contains(_mousePosition) Then
                        g.DrawImage(_closeBitmap, _hotspots(9).Location)
                    End If
                End If
                Dim searchBounds As Rectangle = DirectCast(_searchBox, ScrollHost).aohh
                ' Extends the search box background 20 scaled units to the right, where the clear
                ' button sits. The outline and outer frame include that extension.
                BarImageRenderer.SkinColors.xtr.xuk.hac.FillBackground(g, New Rectangle(searchBounds.Right, searchBounds.Top, DisplayScale.ScaleTable(20), searchBounds.Height))
                BarImageRenderer.SkinColors.xtr.xuk.hac.DrawOutline(g, ColorRole.Border, New Rectangle(searchBounds.X - 1, searchBounds.Y - 1, searchBounds.Width + DisplayScale.ScaleTable(20) + 1, searchBounds.Height + 1))
                ' The clear glyph is drawn only while the box has text. SearchBox_TextChanged
                ' invalidates its bounds when the text switches between empty and non-empty.
                If _searchBox.Text.Length > 0 Then
                    ArtworkIcons.DrawGrid(g, GetClearButtonBounds().Location, BarImageRenderer.SkinColors.xtr.xuk.hac.AccentColor, False)
                End If
                Using pen As New Pen(ColorScheme.ShiftBrightness(_themeSet.hac.BackColor, 0.25F))
                    g.DrawRectangle(pen, searchBounds.X - 2, searchBounds.Y - 2, searchBounds.Width + DisplayScale.ScaleTable(20) + 3, searchBounds.Height + 3)
                End Using
                If _category <> CategoryKind.Tracks Then
                    Using pen As New Pen(_borderColor)
                        g.DrawLine(pen, _tagBrowser.RightEdge, _tagBrowser.TopEdge, _tagBrowser.RightEdge, _tagBrowser.BottomEdge)
                    End Using
                End If
                ' The tab captions are laid out right to left from the right edge. In the compact
                ' player, room is first reserved for the player icon, then a 12-unit gap is left.
                position = New Point(ItemWidth - DisplayScale.ScaleTable(9), DirectCast(_searchBox, ScrollHost).TopEdge - 1)
                If _viewKind = ViewKind.CompactPlayer Then
                    position.X -= DisplayScale.BaseUnit
                    _hotspots(10) = New Rectangle(New Point(position.X, position.Y + (DisplayScale.LineHeight - DisplayScale.BaseUnit) \ 2), New Size(DisplayScale.BaseUnit, DisplayScale.BaseUnit))
                    ' The player icon is hidden when HideOnPlay is set and PlaybackService.ajhh()
                    ' returns Nothing. OnMouseClick uses the same test before raising Activated.
                    If PlaybackService.ajhh() IsNot Nothing OrElse Not HideOnPlay Then
                        g.DrawImage(If(_hotspots(10).Contains(_mousePosition), _playerHotBitmap, _playerBitmap), _hotspots(10).Location)
                    End If
                    position.X -= DisplayScale.ScaleTable(12)
                End If
                ' Draws the Now Playing caption first, then the source caption to its left, with
                ' 18 scaled units between them. Each hotspot takes the caption's measured size.
                For i As Integer = 1 To 0 Step -1
                    position.X -= _captionSizes(i).Width
                    _hotspots(i) = New Rectangle(position, _captionSizes(i))
                    TextRenderer.DrawText(g, _captions(i), If(i <> _selectedTab, Fonts.RegularPlus075Font, Fonts.BoldPlus075Font), New Rectangle(position, _captionSizes(i)), If(i <> _selectedTab, If(_hotspots(i).Contains(_mousePosition), _hotTextColor, _dimTextColor), ForeColor), TextFormatFlags.NoPrefix Or TextFormatFlags.Right Or TextFormatFlags.VerticalCenter)
                    position.X -= DisplayScale.ScaleTable(18)
                Next
                ' A small downward triangle after the source caption marks it as opening a menu.
                Dim arrowY As Integer = _hotspots(0).Y + _hotspots(0).Height \ 2
                Dim arrowX As Integer = _hotspots(0).Right
                Using brush As New SolidBrush(ForeColor)
                    g.FillPolygon(brush, New Point() {New Point(arrowX, arrowY), New Point(arrowX + DisplayScale.ScaleTable(8), arrowY), New Point(arrowX + DisplayScale.ScaleTable(4), arrowY + DisplayScale.ScaleTable(4))})
                End Using
                ' The category hotspots are cleared every paint and rebuilt only for library
                ' views. Podcast, radio, playlist and Now Playing views therefore have no
                ' clickable category captions.
                _hotspots(3) = Rectangle.Empty
                _hotspots(4) = Rectangle.Empty
                _hotspots(5) = Rectangle.Empty
                _hotspots(6) = Rectangle.Empty
                position = New Point(DisplayScale.ScaleTable(8), DirectCast(_searchBox, ScrollHost).BottomEdge + DisplayScale.ScaleTable(8))
                Select Case _category
                    Case CategoryKind.Podcasts, CategoryKind.Radio, CategoryKind.Playlists, CategoryKind.NowPlaying
                    Case Else
                        For i As Integer = 3 To 6
                            _hotspots(i) = New Rectangle(position, _captionSizes(i))
                            TextRenderer.DrawText(g, _captions(i), If(i <> CInt(_category), Fonts.BaseFont, Fonts.BoldFont), New Rectangle(position, _captionSizes(i)), If(i <> CInt(_category), If(_hotspots(i).Contains(_mousePosition), _hotTextColor, _dimTextColor), ForeColor), TextFormatFlags.NoPrefix Or TextFormatFlags.VerticalCenter)
                            position.X += _captionSizes(i).Width + DisplayScale.ScaleTable(6)
                        Next
                End Select
                position = GetCountBounds().Location
                Dim filterName As String = ""
                If _currentKind = PlaylistKind.Music AndAlso _filter IsNot Nothing Then
                    filterName = _filter.GetDisplayName()
                End If
                ' Browsed categories show the tag browser's count. It is computed from qth() minus
                ' one, prefixed with the filter name when both exist and suffixed with the
                ' sub-type when it is not the default. The track count then moves to the track
                ' list's left edge.
                If _category <> CategoryKind.Tracks AndAlso _category <> CategoryKind.Radio AndAlso _category <> CategoryKind.NowPlaying Then
                    Dim subType As String = ""
                    Select Case _category
                        Case CategoryKind.Artists
                            If SettingsHub.NowPlayingAssistantSettings.akze = BrowseFilter.Composer Then
                                subType = TagCache.GetTagName(TagCode.Composer)
                            End If
                        Case CategoryKind.Genres
                            If SettingsHub.NowPlayingAssistantSettings.GenreSubType = BrowseFilter.GenreCategory Then
                                subType = TagCache.GetTagName(TagCode.GenreCategory)
                            ElseIf SettingsHub.NowPlayingAssistantSettings.GenreSubType = BrowseFilter.Grouping Then
                                subType = TagCache.GetTagName(TagCode.Grouping)
                            End If
                    End Select
                    TextRenderer.DrawText(g, If(filterName.Length = 0 OrElse _tagBrowser.qth() = 0, "", filterName & ": ") & TextUtilities.FormatCount(_countKind, _tagBrowser.qth() - 1) & If(subType.Length = 0, "", "  [" & subType & "]"), Fonts.BaseFont, position, _dimTextColor)
                    position.X = _trackList.LeftEdge
                ElseIf filterName.Length > 0 Then
                    Dim label As String = filterName & ":"
                    TextRenderer.DrawText(g, label, Fonts.BaseFont, position, _dimTextColor)
                    position.X += TextRenderer.MeasureText(label, Fonts.BaseFont).Width
                End If
                ' Always drawn last. Radio shows an item count and everything else a track count,
                ' both taken from _displayedFiles, so the number follows search and tag selection.
                TextRenderer.DrawText(g, TextUtilities.FormatCount(If(_category = CategoryKind.Radio, CountKind.Items, CountKind.Tracks), _displayedFiles.Count), Fonts.BaseFont, position, _dimTextColor)
            End Sub)
        FileServices.PaintHelper.yna(e.Graphics, callback, ClientRectangle, e.ClipRectangle)
    End Sub

    ''' <summary>
    ''' Repaints only hotspots whose hover state changes. A hotspot is invalidated when the cursor
    ''' enters or leaves it, so moving within one rectangle causes no repaint.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        For i As Integer = 0 To 10
            If _hotspots(i).Contains(e.Location) Then
                If Not _hotspots(i).Contains(_mousePosition) Then
                    Invalidate(_hotspots(i))
                End If
            ElseIf _hotspots(i).Contains(_mousePosition) Then
                Invalidate(_hotspots(i))
            End If
        Next
        _mousePosition = e.Location
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        For i As Integer = 0 To 10
            If _hotspots(i).Contains(_mousePosition) Then
                Invalidate(_hotspots(i))
            End If
        Next
        _mousePosition = New Point(Integer.MinValue, Integer.MinValue)
    End Sub

    ''' <summary>
    ''' Each right press puts _viewMenu back. OnMouseClick may then swap in a category menu when the
    ''' right-click lands on a category caption.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        _mousePosition = e.Location
        If e.Button = MouseButtons.Right Then
            ContextMenuStrip = _viewMenu
        End If
    End Sub

    ''' <summary>
    ''' Checks hotspots in index order and acts on the first hit only, through Exit For. The source
    ''' caption is widened by 10 pixels on each side so the arrow next to it also counts. The clear
    ''' button is checked after the loop and applies an empty search at once, without waiting for
    ''' the timer.
    ''' </summary>
    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        For i As Integer = 0 To 10
            If i = 0 AndAlso Rectangle.Inflate(_hotspots(0), 10, 0).Contains(_mousePosition) Then
                ' The source menu is built on first use. The filter list is read once here, so
                ' filters added later do not appear until a new instance is created.
                If _sourceMenu Is Nothing Then
                    _sourceMenu = New PlacedContextMenu()
                    _musicItem = New ScreenAwareMenuItem(Localiser.MusicNodeText, AddressOf MusicItem_Click)
                    _filtersItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.Filters", "Filters"))
                    Dim filters As List(Of SmartPlaylist2) = AutoPlaylistStore.LoadFilters()
                    If filters.Count = 0 Then
                        _filtersItem.Visible = False
                    Else
                        _filtersItem.DropDown.SuspendLayout()
                        _filtersItem.DropDownItems.Add(New ScreenAwareMenuItem(Localiser.GetText("Main.menu.NoFi", "No Filter"), AddressOf FilterItem_Click, Nothing))
                        _filtersItem.DropDownItems.Add(New ToolStripSeparator())
                        For Each filterPlaylist As SmartPlaylist2 In filters
                            ' A single ampersand in a filter name would become a mnemonic marker,
                            ' so it is doubled to display literally.
                            _filtersItem.DropDownItems.Add(New ScreenAwareMenuItem(filterPlaylist.GetDisplayName().Replace("&", "&&"), AddressOf FilterItem_Click, filterPlaylist))
                        Next
                        _filtersItem.DropDown.ResumeLayout()
                    End If
                    _audioBooksItem = New ScreenAwareMenuItem(_audioBooksText, AddressOf AudioBooksItem_Click)
                    _podcastsItem = New ScreenAwareMenuItem(_podcastsText, Sub(s As Object, args As EventArgs)
                                                                              ' Setting aohb to -1 before loading matches the test
                                                                              ' at the start of TagBrowser_SelectionChanged, which
                                                                              ' then ignores selection events until
                                                                              ' TagBrowser_ItemsLoaded sets it to 0.
                                                                              _tagBrowser.aohb = -1
                                                                              SetKind(PlaylistKind.Podcast)
                                                                              LoadFiles(-1)
                                                                          End Sub)
                    _radioItem = New ScreenAwareMenuItem(_radioText, AddressOf RadioItem_Click)
                    _inboxItem = New ScreenAwareMenuItem(_inboxText, AddressOf InboxItem_Click)
                    _playlistsItem = New ScreenAwareMenuItem(_playlistsText, AddressOf PlaylistsItem_Click)
                    _sourceMenu.Items.AddRange(New ToolStripItem() {_musicItem, _filtersItem, _audioBooksItem, _podcastsItem, _radioItem, _inboxItem, _playlistsItem})
                End If
                ' While Now Playing is shown, no source item is checked, because the kind is
                ' forced to None.
                Dim kind As PlaylistKind = _libraryKind
                If _selectedTab <> 0 Then
                    kind = PlaylistKind.None
                End If
                _musicItem.Checked = kind = PlaylistKind.Music
                ' Item 0 is No Filter and item 1 a separator, so the filter items start at index
                ' 2. The Music item's text is rebuilt each time so the name of the active filter
                ' can be appended.
                If _filtersItem.HasDropDownItems Then
                    _musicItem.Text = Localiser.MusicNodeText
                    DirectCast(_filtersItem.DropDownItems(0), ScreenAwareMenuItem).Checked = _filter Is Nothing
                    For j As Integer = 2 To _filtersItem.DropDownItems.Count - 1
                        Dim item As ScreenAwareMenuItem = DirectCast(_filtersItem.DropDownItems(j), ScreenAwareMenuItem)
                        item.Checked = item.Tag Is _filter
                        If item.Checked Then
                            _musicItem.Text = _musicItem.Text & "  (" & _filter.GetDisplayName() & ")"
                        End If
                    Next
                End If
                _audioBooksItem.Visible = SettingsHub.NavigatorSettings.ShowAudioBooks
                _audioBooksItem.Checked = kind = PlaylistKind.AudioBooks
                _podcastsItem.Visible = SettingsHub.NavigatorSettings.ShowPodcasts
                _podcastsItem.Checked = kind = PlaylistKind.Podcast
                _radioItem.Visible = SettingsHub.NavigatorSettings.ShowRadioStations
                _radioItem.Checked = kind = PlaylistKind.Radio
                _inboxItem.Visible = SettingsHub.NavigatorSettings.ShowInbox
                _inboxItem.Checked = kind = PlaylistKind.Inbox
                _playlistsItem.Checked = kind = PlaylistKind.Playlist
                _sourceMenu.Show(Me, New Point(_hotspots(0).Left, _hotspots(0).Bottom + 2))
            ElseIf _hotspots(i).Contains(_mousePosition) Then
                Select Case i
                    ' Switching to Now Playing saves the kind through SetKind, loads the queue,
                    ' and then repaints the captions without reloading the tag browser.
                    Case 1
                        SetKind(PlaylistKind.NowPlaying)
                        LoadFiles(-1)
                        ChangeCategory(False)
                    Case 3
                        ' Clicking the already-selected category caption with the left button
                        ' opens its sub-menu. Clicking another category switches to it and
                        ' reloads. Non-library views ignore the click.
                        Select Case _category
                            Case CategoryKind.Artists
                                If e.Button = MouseButtons.Left Then
                                    _artistsMenu.Show(Me, New Point(_hotspots(3).Left + 3, _hotspots(3).Bottom + 3))
                                End If
                            Case CategoryKind.Podcasts, CategoryKind.Radio, CategoryKind.Playlists, CategoryKind.NowPlaying
                            Case Else
                                _category = CategoryKind.Artists
                                _countKind = CountKind.Artists
                                ChangeCategory(True)
                        End Select
                        If e.Button = MouseButtons.Right Then
                            ContextMenuStrip = _artistsMenu
                        End If
                    Case 4
                        Select Case _category
                            Case CategoryKind.Albums
                                If e.Button = MouseButtons.Left Then
                                    _albumsMenu.Show(Me, New Point(_hotspots(4).Left + 3, _hotspots(4).Bottom + 3))
                                End If
                            Case CategoryKind.Podcasts, CategoryKind.Radio, CategoryKind.Playlists, CategoryKind.NowPlaying
                            Case Else
                                _category = CategoryKind.Albums
                                _countKind = CountKind.Albums
                                ChangeCategory(True)
                        End Select
                        If e.Button = MouseButtons.Right Then
                            ContextMenuStrip = _albumsMenu
                        End If
                    Case 5
                        Select Case _category
                            Case CategoryKind.Genres
                                If e.Button = MouseButtons.Left Then
                                    _genresMenu.Show(Me, New Point(_hotspots(5).Left + 3, _hotspots(5).Bottom + 3))
                                End If
                            Case CategoryKind.Podcasts, CategoryKind.Radio, CategoryKind.Playlists, CategoryKind.NowPlaying
                            Case Else
                                _category = CategoryKind.Genres
                                _countKind = CountKind.Genres
                                ChangeCategory(True)
                        End Select
                        If e.Button = MouseButtons.Right Then
                            ContextMenuStrip = _genresMenu
                        End If
                    Case 6
                        Select Case _category
                            Case CategoryKind.Podcasts, CategoryKind.Radio, CategoryKind.Playlists, CategoryKind.NowPlaying
                            Case Else
                                _category = CategoryKind.Tracks
                                _countKind = CountKind.Tracks
                                ChangeCategory(True)
                                Invalidate()
                        End Select
                    ' Hotspots 7 to 9 are the compact-player buttons. Their events only exist as
                    ' hotspots when OnPaint laid them out.
                    Case 7
                        RaiseEvent Searched(Me, EventArgs.Empty)
                    Case 8
                        RaiseEvent Cleared(Me, EventArgs.Empty)
                    Case 9
                        RaiseEvent Opened(Me, EventArgs.Empty)
                    Case 10
                        If PlaybackService.ajhh() IsNot Nothing OrElse Not HideOnPlay Then
                            RaiseEvent Activated(Me, False)
                        End If
                End Select
                Exit For
            End If
        Next
        ' _searchText must be non-empty as well as the click falling inside the button. Otherwise
        ' a click on the hidden button area would trigger a pointless search.
        If GetClearButtonBounds().Contains(e.Location) AndAlso Not String.IsNullOrEmpty(_searchText) Then
            _searchText = ""
            ApplySearch()
            _searchBox.Text = ""
            Invalidate(GetClearButtonBounds())
        End If
    End Sub

    ''' <summary>
    ''' Stores the resolved kind as the default Tab, so ResetToDefault returns to it. It then
    ''' reapplies the layout and repaints. It does not load data; each caller follows it with
    ''' LoadFiles.
    ''' </summary>
    Private Sub SetKind(kind As PlaylistKind)
        UpdateKind(kind)
        SettingsHub.NowPlayingAssistantSettings.Tab = _currentKind
        ApplyState(False)
        Invalidate()
    End Sub

    ''' <summary>
    ''' Saves the category as the default grouping, except for Now Playing, and reconfigures the
    ''' grids. When reload is True it reloads the tag browser from the current search results. It
    ''' also resets the track list to all files, even if a search is active.
    ''' </summary>
    Private Sub ChangeCategory(reload As Boolean)
        _searchBox.FocusControl()
        ' Invalidates the strip from the source caption to the Now Playing caption, then the row
        ' of category captions, so the bold selection is redrawn.
        Invalidate(New Rectangle(_hotspots(0).Left, _hotspots(0).Top, _hotspots(1).Right - _hotspots(0).Left, _hotspots(0).Height))
        Invalidate(New Rectangle(_hotspots(3).Left, _hotspots(3).Top, _hotspots(6).Right - _hotspots(3).Left, _hotspots(3).Height))
        If _category <> CategoryKind.NowPlaying Then
            SettingsHub.NowPlayingAssistantSettings.Grouping = _category
        End If
        ApplyState(False)
        If reload Then
            If _showTagBrowser Then
                _tagBrowser.aohb = -1
                _selectedValue = Nothing
                _tagBrowser.LoadItemsAsync(_searchResults, New MethodInvoker(AddressOf TagBrowser_ItemsLoaded))
            End If
            _trackList.ahew(_allFiles)
            _isFiltered = False
            _displayedFiles = _allFiles
            _trackList.ahex(New MethodInvoker(AddressOf TrackList_ItemsLoaded))
        End If
    End Sub

    Protected Overrides Sub OnMouseDoubleClick(e As MouseEventArgs)
        RaiseEvent Activated(Me, False)
    End Sub

    ''' <summary>
    ''' Runs when the tag browser selection changes. Playlists and podcasts load their own tracks
    ''' into _sourceFiles. Other categories filter _searchResults by the selected value, and no
    ''' selection shows all results. The check for -1 skips events raised while the browser is being
    ''' reset.
    ''' </summary>
    Private Sub TagBrowser_SelectionChanged(sender As Object, e As EventArgs)
        _selectedValue = Nothing
        If _tagBrowser.aohb <> -1 Then
            Select Case _category
                Case CategoryKind.Playlists
                    _playlistName = _tagBrowser.GetSelectedValue()
                    _sourceFiles = AppState.AppHost.hzj(_playlistName).GetTracks3(TriState.UseDefault)
                    _displayedFiles = _sourceFiles
                Case CategoryKind.Podcasts
                    ' The selected value is the subscription id that LoadFiles stored as text, so
                    ' CInt turns it back into a number to find the feed.
                    Dim feed As PodcastFeed = SubscriptionManager.FindById(CInt(_tagBrowser.GetSelectedValue()))
                    _sourceFiles = New List(Of MediaFile)
                    For Each episode As PlaylistEntry In feed.Episodes
                        If Not episode.IsUnresolved() Then
                            episode.LoadState = LoadState.Pending
                        End If
                        _sourceFiles.Add(episode)
                    Next
                    _sourceFiles.Sort(New TrackComparer(TagCode.PublishDate, SortOrder.Descending))
                    _displayedFiles = _sourceFiles
                Case Else
                    _selectedValue = _tagBrowser.GetSelectedValue()
                    If _selectedValue Is Nothing Then
                        _displayedFiles = _searchResults
                    Else
                        ' Only the text after the last ChrW(0) is used to match. A value of "X" &
                        ' ChrW(0) & "Y" filters on "Y", and a value without that character is used
                        ' unchanged.
                        Dim separatorIndex As Integer = _selectedValue.LastIndexOf(ChrW(0))
                        If separatorIndex <> -1 Then
                            _selectedValue = _selectedValue.Substring(separatorIndex + 1)
                        End If
                        Dim criteria As PlaylistCriteria
                        ' Artist, composer, genre and album use their Match tags in the criteria.
                        ' Any other grouping tag is matched by the tag itself.
                        Select Case _tagBrowser._tagSelection.adhs
                            Case TagCode.Artist
                                criteria = New PlaylistCriteria(New TagCondition(TagCode.ArtistMatch, _selectedValue))
                            Case TagCode.Composer
                                criteria = New PlaylistCriteria(New TagCondition(TagCode.ComposerMatch, _selectedValue))
                            Case TagCode.Genre
                                criteria = New PlaylistCriteria(New TagCondition(TagCode.GenreMatch, _selectedValue))
                            Case TagCode.Album
                                criteria = New PlaylistCriteria(New TagCondition(TagCode.AlbumMatch, _selectedValue))
                            Case Else
                                criteria = New PlaylistCriteria(New TagCondition(_tagBrowser._tagSelection.adhs, _selectedValue))
                        End Select
                        _displayedFiles = DragDropUtil.alnp(_searchResults, criteria)
                    End If
            End Select
            _isFiltered = False
            _trackList.ahev(_displayedFiles, False, False, Nothing, New MethodInvoker(AddressOf TrackList_ItemsLoaded))
            Invalidate(GetCountBounds())
        End If
    End Sub

    ''' <summary>
    ''' Disposes the placeholder hint on the first edit. It repaints the clear button only when the
    ''' text switches between empty and non-empty, then restarts the debounce timer.
    ''' </summary>
    Private Sub SearchBox_TextChanged(sender As Object, e As EventArgs)
        If _searchHint IsNot Nothing Then
            _searchHint.Dispose()
            _searchHint = Nothing
        End If
        _searchText = _searchBox.Text
        If String.IsNullOrEmpty(_appliedSearchText) <> String.IsNullOrEmpty(_searchText) Then
            Invalidate(GetClearButtonBounds())
        End If
        _searchTimer.Stop()
        _searchTimer.Start()
    End Sub

    ''' <summary>
    ''' The timer is not stopped here, so it keeps ticking every 300 ms. The text comparison makes
    ''' the repeat ticks do nothing until the text changes again.
    ''' </summary>
    Private Sub SearchTimer_Tick(sender As Object, e As EventArgs)
        If _searchText <> _appliedSearchText Then
            ApplySearch()
        End If
    End Sub

    ''' <summary>
    ''' Filters the current base list, which is _sourceFiles if a playlist or feed is open and
    ''' _allFiles otherwise, by the parsed search terms. It then reloads both grids. If any step
    ''' throws, the method ends silently with _appliedSearchText already updated, so the timer does
    ''' not retry that text.
    ''' </summary>
    Private Sub ApplySearch()
        Dim terms As String() = Nothing
        Dim termTypes As Integer() = Nothing
        Try
            _appliedSearchText = _searchText
            _selectedValue = Nothing
            ' Library views reset aohb to -1 because the tag browser is reloaded from the new
            ' results below. Playlist and podcast views keep the browser's selection because their
            ' list of playlists or feeds is not searched.
            Select Case _libraryKind
                Case PlaylistKind.Podcast, PlaylistKind.Playlist
                Case Else
                    _tagBrowser.aohb = -1
            End Select
            ' Empty text restores the full base list.
            If String.IsNullOrEmpty(_searchText) Then
                _displayedFiles = If(_sourceFiles, _allFiles)
                _searchResults = If(_sourceFiles, _allFiles)
            Else
                Dim query As String = _searchText
                Dim tagCodes As TagCode() = Nothing
                Dim fields As String() = Nothing
                TextUtilities.ParseSearchQuery(query, terms, termTypes, tagCodes, fields)
                _searchResults = New List(Of MediaFile)
                Dim source As List(Of MediaFile) = If(_sourceFiles, _allFiles)
                For i As Integer = 0 To source.Count - 1
                    Dim file As MediaFile = source(i)
                    If file.aeke(terms, termTypes) Then
                        _searchResults.Add(file)
                    End If
                Next
            End If
            _displayedFiles = _searchResults
            If _showTagBrowser Then
                Select Case _libraryKind
                    Case PlaylistKind.Podcast, PlaylistKind.Playlist
                    Case Else
                        _tagBrowser.LoadItemsAsync(_displayedFiles, New MethodInvoker(AddressOf TagBrowser_ItemsLoaded))
                End Select
            End If
            ' True whenever fewer files are shown than were loaded, for example 40 of 100.
            ' GetSelectedSourceIndices then maps selected rows back to queue positions instead of
            ' using them directly.
            _isFiltered = _displayedFiles.Count < _allFiles.Count
            _trackList.ahev(_displayedFiles, _isFiltered, False, Nothing, New MethodInvoker(AddressOf TrackList_ItemsLoaded))
            Invalidate(GetCountBounds())
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' For podcast and playlist sources, setting aohb to 0 once the items are loaded is the point
    ''' where TagBrowser_SelectionChanged stops skipping selection events.
    ''' </summary>
    Private Sub TagBrowser_ItemsLoaded()
        Invalidate(GetCountBounds())
        If _libraryKind = PlaylistKind.Podcast OrElse _libraryKind = PlaylistKind.Playlist Then
            _tagBrowser.aohb = 0
        End If
    End Sub

    ''' <summary>
    ''' Chooses the starting row only when there is no tag browser. A restore index past the end is
    ''' clamped to the last row, so 7 with 5 rows becomes 4. With no restore index, row 0 is chosen
    ''' if any rows exist. An unfiltered Now Playing view also refreshes its item cache.
    ''' </summary>
    Private Sub TrackList_ItemsLoaded()
        If Not _showTagBrowser Then
            If _restoreIndex <> -1 Then
                If _restoreIndex >= _trackList.qth() Then
                    _restoreIndex = _trackList.qth() - 1
                End If
                _trackList.aohb = _restoreIndex
            ElseIf _trackList.qth() > 0 Then
                _trackList.aohb = 0
                If _category = CategoryKind.NowPlaying AndAlso _searchBox.Text.Length = 0 Then
                    RefreshCache()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shared by the search box and the track list. Escape first clears the search text, which goes
    ''' through SearchBox_TextChanged and the timer, and only a second Escape raises Activated.
    ''' Delete works only in the Now Playing track list.
    ''' </summary>
    Private Sub Control_KeyDown(sender As Object, e As KeyEventArgs)
        Select Case e.KeyCode
            Case Keys.Escape
                If Not String.IsNullOrEmpty(_searchText) Then
                    _searchBox.Text = ""
                Else
                    RaiseEvent Activated(Me, False)
                End If
            Case Keys.Delete
                If sender Is _trackList AndAlso _currentKind = PlaylistKind.NowPlaying Then
                    NowPlayingQueue.RemoveTracksByKey(_trackList.GetSelectedItems())
                End If
            Case Keys.Down
                ' Down arrow moves focus to the track list when there is no tag browser or the
                ' Tracks category is shown. Otherwise it moves focus to the tag browser, so the
                ' user steps from search to browser to tracks.
                If _category = CategoryKind.Tracks OrElse Not _showTagBrowser Then
                    If Not _trackList.Focused Then
                        DirectCast(_trackList, GridControlBase).FocusControl()
                    End If
                ElseIf Not _trackList.Focused Then
                    DirectCast(_tagBrowser, GridControlBase).FocusControl()
                End If
            Case Keys.Return
                ' If the Return key is bound to a command, that command gets the files. If not,
                ' Return plays them, or in Now Playing jumps to the selected queue positions.
                ' Either way the key is marked handled and Activated is raised with True.
                Dim command As MusicBee.ApplicationCommand = KeyBindings.afyy(Keys.Return)
                Dim files As IList(Of MediaFile) = _trackList.__n59bedd0ceb1874d1a2ec9a37(QueueAction.PlayNow)
                If command = MusicBee.ApplicationCommand.None Then
                    If _currentKind = PlaylistKind.NowPlaying Then
                        NowPlayingQueue.afep(GetSelectedSourceIndices())
                    Else
                        NowPlayingQueue.PlayTracks(files, New ViewKey(_currentKind))
                    End If
                Else
                    Program.CommandRouter.ExecuteCommand(command, Nothing, files)
                End If
                e.Handled = True
                RaiseEvent Activated(Me, True)
        End Select
    End Sub

    Private Sub MusicItem_Click(sender As Object, e As EventArgs)
        _sourceMenu.Hide()
        SetKind(PlaylistKind.Music)
        LoadFiles(-1)
    End Sub

    ''' <summary>
    ''' Tag holds the filter, and Nothing for the No Filter item, so both cases set _filter
    ''' directly. The view's SourceInfo is cleared before the Music kind is reapplied.
    ''' </summary>
    Private Sub FilterItem_Click(sender As Object, e As EventArgs)
        _filter = DirectCast(DirectCast(sender, ScreenAwareMenuItem).Tag, SmartPlaylist2)
        _trackList.ViewState.SourceInfo = ViewKey.Empty
        SetKind(PlaylistKind.Music)
        LoadFiles(-1)
    End Sub

    Private Sub AudioBooksItem_Click(sender As Object, e As EventArgs)
        SetKind(PlaylistKind.AudioBooks)
        Invalidate()
        LoadFiles(-1)
    End Sub

    Private Sub RadioItem_Click(sender As Object, e As EventArgs)
        SetKind(PlaylistKind.Radio)
        LoadFiles(-1)
    End Sub

    Private Sub InboxItem_Click(sender As Object, e As EventArgs)
        SetKind(PlaylistKind.Inbox)
        LoadFiles(-1)
    End Sub

    Private Sub PlaylistsItem_Click(sender As Object, e As EventArgs)
        _tagBrowser.aohb = -1
        SetKind(PlaylistKind.Playlist)
        LoadFiles(-1)
    End Sub

    ''' <summary>
    ''' Non-library views cancel the category menu. The three category items are also hidden,
    ''' because ContextMenuStrip may at that moment be _viewMenu.
    ''' </summary>
    Private Sub ViewMenu_Opening(sender As Object, e As CancelEventArgs)
        Dim visible As Boolean
        Select Case _currentKind
            Case PlaylistKind.Podcast, PlaylistKind.Radio, PlaylistKind.NowPlaying, PlaylistKind.Playlist
                visible = False
                e.Cancel = True
            Case Else
                visible = True
        End Select
        For i As Integer = 0 To 2
            ContextMenuStrip.Items(i).Visible = visible
        Next
    End Sub

    ''' <summary>
    ''' Marks the current artist field as Indeterminate after clearing all three items. An unset or
    ''' unknown value marks the Artist item.
    ''' </summary>
    Private Sub ArtistsMenu_Opening(sender As Object, e As CancelEventArgs)
        For i As Integer = 0 To 2
            DirectCast(_artistsItem.DropDownItems(i), ScreenAwareMenuItem).Checked = False
        Next
        Select Case SettingsHub.NowPlayingAssistantSettings.akze
            Case BrowseFilter.AlbumArtist
                DirectCast(_artistsItem.DropDownItems(1), ScreenAwareMenuItem).CheckState = CheckState.Indeterminate
            Case BrowseFilter.Composer
                DirectCast(_artistsItem.DropDownItems(2), ScreenAwareMenuItem).CheckState = CheckState.Indeterminate
            Case Else
                DirectCast(_artistsItem.DropDownItems(0), ScreenAwareMenuItem).CheckState = CheckState.Indeterminate
        End Select
    End Sub

    Private Sub ArtistItem_Click(sender As Object, e As EventArgs)
        _category = CategoryKind.Artists
        _countKind = CountKind.Artists
        SettingsHub.NowPlayingAssistantSettings.akze = CType(DirectCast(sender, ScreenAwareMenuItem).Tag, BrowseFilter)
        ChangeCategory(True)
    End Sub

    ''' <summary>
    ''' Runs on every opening of the albums menu. It switches to Music first if a non-library source
    ''' is active, then reloads the Albums view, because the menu has only one choice.
    ''' </summary>
    Private Sub AlbumsMenu_Opening(sender As Object, e As EventArgs)
        Select Case _currentKind
            Case PlaylistKind.Podcast, PlaylistKind.Radio, PlaylistKind.NowPlaying, PlaylistKind.Playlist
                SetKind(PlaylistKind.Music)
        End Select
        DirectCast(_albumsItem.DropDownItems(0), ScreenAwareMenuItem).CheckState = CheckState.Indeterminate
        ChangeCategory(True)
    End Sub

    Private Sub AlbumItem_Click(sender As Object, e As EventArgs)
        _category = CategoryKind.Albums
        _countKind = CountKind.Albums
        ChangeCategory(True)
    End Sub

    Private Sub GenreItem_Click(sender As Object, e As EventArgs)
        _category = CategoryKind.Genres
        _countKind = CountKind.Genres
        SettingsHub.NowPlayingAssistantSettings.GenreSubType = CType(DirectCast(sender, ScreenAwareMenuItem).Tag, BrowseFilter)
        ChangeCategory(True)
    End Sub

    ''' <summary>
    ''' The track context menu is built on the first right-click in the track list and then attached
    ''' to it. Later right-clicks reuse it, and TrackMenu_Opening adjusts its items each time.
    ''' </summary>
    Private Sub TrackList_MouseClick(sender As Object, e As MouseEventArgs)
        If e.Button = MouseButtons.Right AndAlso _trackMenu Is Nothing Then
            _trackMenu = New PlacedContextMenu()
            _playNowItem = New ScreenAwareMenuItem(Localiser.PlayNowMenuText, AddressOf PlayNowItem_Click)
            _queueNextItem = New ScreenAwareMenuItem(Localiser.QueueNextMenuText, AddressOf QueueNextItem_Click)
            _queueLastItem = New ScreenAwareMenuItem("", AddressOf QueueLastItem_Click)
            _skipItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.SkTr", "Skip Track"), AddressOf SkipItem_Click)
            _removeFromQueueItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.RefrQu", "Remove from Queue"), AddressOf RemoveFromQueueItem_Click)
            _separator = New ToolStripSeparator()
            _removeItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.Remove", "Remove"), Sub(s As Object, args As EventArgs)
                                                                                                 If _currentKind = PlaylistKind.NowPlaying Then
                                                                                                     NowPlayingQueue.RemoveTracksByKey(_trackList.GetSelectedItems())
                                                                                                 End If
                                                                                             End Sub) With {.ShortcutKeyDisplayString = "Del"}
            _trackMenu.Items.AddRange(New ToolStripItem() {_playNowItem, _queueNextItem, _queueLastItem, _skipItem, _removeFromQueueItem, _separator, _removeItem})
            _trackList.ContextMenuStrip = _trackMenu
            AddHandler _trackMenu.Opening, AddressOf TrackMenu_Opening
        End If
    End Sub

    ''' <summary>
    ''' Cancels the menu while the track list's aohb is -1. Queue-only items (skip, remove from
    ''' queue, remove) appear only in Now Playing, where Queue Last is hidden. Remove from Queue is
    ''' disabled if any selected position gives -1 from NowPlayingQueue.afdz.
    ''' </summary>
    Private Sub TrackMenu_Opening(sender As Object, e As CancelEventArgs)
        If _trackList.aohb = -1 Then
            e.Cancel = True
            Return
        End If
        _queueLastItem.Text = If(NowPlayingQueue.IsShuffling(), Localiser.QueueRandomMenuText, Localiser.agco)
        If _category <> CategoryKind.NowPlaying Then
            _skipItem.Visible = False
            _removeFromQueueItem.Visible = False
        Else
            _skipItem.Visible = True
            _removeFromQueueItem.Enabled = True
            Dim indices As Integer() = GetSelectedSourceIndices()
            For Each index As Integer In indices
                If NowPlayingQueue.afdz(index) = -1 Then
                    _removeFromQueueItem.Enabled = False
                    Exit For
                End If
            Next
            _removeFromQueueItem.Visible = True
        End If
        If _category = CategoryKind.NowPlaying Then
            _separator.Visible = True
            _removeItem.Visible = True
            _queueLastItem.Visible = False
        Else
            _separator.Visible = False
            _removeItem.Visible = False
            _queueLastItem.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Converts selected rows to positions in _allFiles. When the list is unfiltered and ready, row
    ''' numbers already match. Otherwise each displayed file is looked up by sort key. For example,
    ''' with _allFiles keys A, B, C and a displayed list C, A, selecting row 0 returns position 2.
    ''' Duplicate keys map to their first position, and files whose key is not found are dropped.
    ''' </summary>
    Public Function GetSelectedSourceIndices() As Integer()
        Dim result As Integer()
        Dim selected As Integer() = _trackList.__ndde4d2edf9048d0900358b17(InsertMode.Selection)
        If Not _isFiltered AndAlso _trackList.IsDataReady() Then
            result = selected
        Else
            Dim positions As New Dictionary(Of Long, Integer)(_allFiles.Count)
            For i As Integer = 0 To _allFiles.Count - 1
                Dim key As Long = _allFiles(i).GetSortKey()
                If Not positions.ContainsKey(key) Then
                    positions.Add(key, i)
                End If
            Next
            Dim indices As New List(Of Integer)
            For Each index As Integer In selected
                Dim position As Integer
                If positions.TryGetValue(_displayedFiles(index).GetSortKey(), position) Then
                    indices.Add(position)
                End If
            Next
            result = indices.ToArray()
        End If
        Return result
    End Function

    ''' <summary>
    ''' Now Playing plays from the selected queue positions instead of re-queuing the files. Other
    ''' sources pass the selected files together with a ViewKey for the current kind.
    ''' </summary>
    Private Sub PlayNowItem_Click(sender As Object, e As EventArgs)
        If _currentKind = PlaylistKind.NowPlaying Then
            NowPlayingQueue.afep(GetSelectedSourceIndices())
        Else
            NowPlayingQueue.PlayTracksNow(_trackList.__n59bedd0ceb1874d1a2ec9a37(QueueAction.PlayNow), New ViewKey(_currentKind))
        End If
    End Sub

    Private Sub QueueNextItem_Click(sender As Object, e As EventArgs)
        If _currentKind = PlaylistKind.NowPlaying Then
            NowPlayingQueue.QueueAdd(GetSelectedSourceIndices())
        Else
            NowPlayingQueue.QueueNextTracks(_trackList.__n59bedd0ceb1874d1a2ec9a37(QueueAction.QueueNext), False)
        End If
    End Sub

    Private Sub QueueLastItem_Click(sender As Object, e As EventArgs)
        If _currentKind <> PlaylistKind.NowPlaying Then
            NowPlayingQueue.QueueLastTracks(_trackList.__n59bedd0ceb1874d1a2ec9a37(QueueAction.QueueLast))
        End If
    End Sub

    Private Sub SkipItem_Click(sender As Object, e As EventArgs)
        _trackList.UnlockColumns()
    End Sub

    Private Sub RemoveFromQueueItem_Click(sender As Object, e As EventArgs)
        _trackList.LockColumns()
    End Sub

    ''' <summary>
    ''' Called by NowPlayingQueue. While Now Playing is shown it reloads the queue and passes the
    ''' current aohb as the restore index, so the selection position survives the reload. The
    ''' IsDisposed check covers events that arrive during teardown.
    ''' </summary>
    Private Sub Queue_Progress(value As Boolean)
        If Not IsDisposed AndAlso _category = CategoryKind.NowPlaying Then
            _trackList.ViewState.SourceInfo = ViewKey.Empty
            LoadFiles(_trackList.aohb)
        End If
    End Sub

    ''' <summary>
    ''' A lighter response than Queue_Progress: the track list is only told to update through qvh,
    ''' without reloading _allFiles.
    ''' </summary>
    Private Sub Queue_ListChanged(value As Boolean)
        If Not IsDisposed AndAlso _category = CategoryKind.NowPlaying Then
            _trackList.qvh()
        End If
    End Sub

    Private Sub Queue_TrackSelected(file As MediaFile)
        If HideOnPlay Then
            RaiseEvent Activated(Me, False)
        End If
    End Sub

    ''' <summary>
    ''' byKeyboard is True only when activation comes from the Return key in Control_KeyDown.
    ''' </summary>
    Public Delegate Sub ItemActivatedHandler(sender As Object, byKeyboard As Boolean)
End Class
