' Keeps the application's panel layout and its per-content-type list views in shared state, fills
' them from ApplicationSettings in Load and writes them back through an XmlStreamWriter in Save
' under the same key names. Load first fills the per-panel element arrays, either from built-in
' defaults on a first run or upgrade or by parsing "|"-separated text. It then derives TabElements
' and ThumbBrowserDock from those arrays, so those two steps must come after the panels are
' filled. Per-content-type views are built by one shared lambda whose most recent result decides
' whether hard-coded field lists replace what was read. The nested CustomViews class stores named
' views as files under the application data folder and caches both the file list and each parsed
' view.
Imports System.Text
Imports MusicBee.Api.Enums
Imports MusicBee.Media
Imports Win32

Namespace Settings
    ''' <summary>
    ''' Every member is Shared, so there is one layout per process; IsElementDisplayable,
    ''' IsElementDisplayed and GetPanel read Elements directly and so depend on Load having filled
    ''' it first.
    ''' </summary>
    Friend Class LayoutConfiguration
        ''' <summary>
        ''' Holds one array of LayoutElement per ApplicationPanelId value, with 12 slots (0 to 11).
        ''' The order inside each array is the order Load parses and Save writes. When overlays are
        ''' shown as tabs, SetTabElements reorders these arrays in place.
        ''' </summary>
        Public Shared Elements(11)() As LayoutElement
        ''' <summary>
        ''' Holds copies of each panel's element order, taken by SetTabElements before any
        ''' default-tab reordering. Save writes these instead of Elements when
        ''' GuiSettings.ShowOverlayAsTabs is set, so the stored order stays as it was loaded.
        ''' </summary>
        Public Shared TabElements(11)() As LayoutElement
        Public Shared PendingElements(11)() As LayoutElement

        ''' <summary>
        ''' These references are ReadOnly, so the Load and Save helpers fill and read the same three
        ''' objects in place rather than replacing them.
        ''' </summary>
        Public Shared ReadOnly TrackDetailLayout As New TrackDetailLayoutOptions()
        Public Shared ReadOnly AlbumAndTracksLayout As New AlbumAndTracksLayoutOptions()
        Public Shared ReadOnly ArtworkLayout As New ArtworkLayoutOptions()

        ''' <summary>
        ''' Indexed by CInt(ContentType), with 27 slots. The second index of ContentView is 0 for
        ''' the default layout and 1 for the by-album layout, built with ContentLayout.TrackDetail and
        ''' ContentLayout.AlbumAndTracks.
        ''' </summary>
        Public Shared DefaultView(26) As ContentView
        ''' <summary>
        ''' SetContentView in Load fills the rows. Column 0 is assigned for every type it handles,
        ''' but column 1 only for calls made with includeAlbumLayout True. Row 18 is assigned
        ''' directly with fixed values.
        ''' </summary>
        Public Shared ContentView(26, 1) As ContentViewConfiguration
        ''' <summary>
        ''' Each entry is read from the type's prefix + "ArtworkGrouping". Save leaves the key out
        ''' when the value is Album.
        ''' </summary>
        Public Shared ArtworkPictureGrouping(26) As PictureFileGrouping

        ''' <summary>
        ''' Holds 40 entries, built by the shared constructor and not touched by Load or Save.
        ''' </summary>
        Public Shared TabIndices(39) As Integer
        Public Shared ShowStatusBar As Boolean

        Public Shared MainPlayerDock As WindowDock
        ''' <summary>
        ''' Load derives this from the BottomPanel elements or from "LC_MainPlayerBelowSB", and Save
        ''' writes it back under that same key.
        ''' </summary>
        Public Shared MainPlayerAboveStatusBar As Boolean

        ''' <summary>
        ''' Set in Load from GetPanel, so it is None when the thumbnail browser is in none of the
        ''' six panels GetPanel searches.
        ''' </summary>
        Public Shared ThumbBrowserDock As ApplicationPanelId

        ''' <summary>
        ''' Starts TabIndices as the identity map, where slot i holds i, and then reassigns five
        ''' slots. Slots 18 and 19 get 10 and 11, slot 10 gets 18, and slots 8 and 9 get 101 and
        ''' 100. The reassignments must follow the loop, which would otherwise overwrite them.
        ''' </summary>
        Shared Sub New()
            For i = 0 To TabIndices.Length - 1
                TabIndices(i) = i
            Next
            TabIndices(18) = 10
            TabIndices(19) = 11
            TabIndices(10) = 18
            TabIndices(8) = 101
            TabIndices(9) = 100
        End Sub

        ''' <summary>
        ''' Fills every shared field in a fixed order: panel elements, the now-playing fallbacks,
        ''' tab elements, the thumbnail dock, default views, per-type content views, the three
        ''' layout option objects, the eight custom sort sets, and finally the player and status bar
        ''' flags. Each step that reads Elements relies on the steps before it.
        ''' </summary>
        Public Shared Sub Load(ByVal appSettings As ApplicationSettings)
            ' The dock is stored right away because the first-run defaults below use it to decide
            ' whether PlayerMain goes into TopPanel or BottomPanel.
            Dim playerDock = CType(appSettings.GetInteger("FormPlayerControlDock"), WindowDock)
            LayoutConfiguration.MainPlayerDock = playerDock
            ' The setContentView lambda reassigns both arrays on each call, so each "Length = 0"
            ' test below checks the list just read for the content type named above it.
            ' albumHiddenFields changes only on calls made with includeAlbumLayout True.
            Dim defaultHiddenFields() As Field
            Dim albumHiddenFields() As Field
            ' hideRank is True only when "NavigatorShowRank" exists and is False; a missing key
            ' gives False. Later it is passed to GetFields for the Playlist type only.
            Dim hideRank =
                If(appSettings.ValueExists("NavigatorShowRank"), Not appSettings.GetBoolean("NavigatorShowRank"), False)

            ' On a first run or a V25 upgrade, the stored LC_ keys are ignored and fixed defaults
            ' are built. The elems list is cleared before each panel that is built conditionally,
            ' so one panel's items never leak into the next.
            If UserConfiguration.IsFirstInitialisation OrElse UserConfiguration.IsV25Upgrade Then
                Dim elems As New List(Of LayoutElement)
                Elements(CInt(ApplicationPanelId.HeaderBar)) = {
                    New LayoutElement(ControlClassId.Menu), New LayoutElement(ControlClassId.NavigationHeaderBar),
                    New LayoutElement(ControlClassId.CommandButtons)
                }

                elems.Clear()
                ' Exactly one of this line and the BottomPanel add further down fires, so
                ' PlayerMain lands in exactly one panel: TopPanel for TopPane, otherwise
                ' BottomPanel after StatusBar.
                If playerDock = WindowDock.TopPane Then elems.Add(New LayoutElement(ControlClassId.PlayerMain))
                Elements(CInt(ApplicationPanelId.TopPanel)) = elems.ToArray()

                Elements(CInt(ApplicationPanelId.LeftSidebar)) = {New LayoutElement(ControlClassId.Navigator)}
                Elements(CInt(ApplicationPanelId.LeftMainPanel)) = {New LayoutElement(ControlClassId.ThumbnailBrowser)}

                elems.Clear()
                ' The jump bar is added only when the stored byte equals 2, the column browser
                ' only when quick browse is visible, and MainContent always goes last. For
                ' example, jump list 2 with quick browse True gives [AzJumpBar, ColumnBrowser,
                ' MainContent], while jump list 1 with quick browse False gives [MainContent].
                If appSettings.GetByte("NavigatorShowJumpList") = 2 Then _
                    elems.Add(New LayoutElement(ControlClassId.AzJumpBar))
                If appSettings.GetBoolean("NavigatorQuickBrowseVisible") Then _
                    elems.Add(New LayoutElement(ControlClassId.ColumnBrowser))
                elems.Add(New LayoutElement(ControlClassId.MainContent))
                Elements(CInt(ApplicationPanelId.MainPanel)) = elems.ToArray()

                ' Empty panels get zero-length arrays rather than Nothing, so the Length tests and
                ' loops later in this class see zero elements.
                Elements(CInt(ApplicationPanelId.RightMainPanel)) = {}
                Elements(CInt(ApplicationPanelId.RightSidebar)) = {
                    New LayoutElement(ControlClassId.PlayingTracks),
                    New LayoutElement(ControlClassId.TrackInformation, False),
                    New LayoutElement(ControlClassId.Lyrics, True)
                }

                elems.Clear()
                elems.Add(New LayoutElement(ControlClassId.StatusBar))
                If playerDock <> WindowDock.TopPane Then elems.Add(New LayoutElement(ControlClassId.PlayerMain))
                Elements(CInt(ApplicationPanelId.BottomPanel)) = elems.ToArray()

                Elements(CInt(ApplicationPanelId.Floating)) = {}
                Elements(CInt(ApplicationPanelId.CompactPlayer)) = {
                    New LayoutElement(ControlClassId.PlayerSideBar),
                    New LayoutElement(ControlClassId.PlayingTracks), New LayoutElement(ControlClassId.Lyrics, True),
                    New LayoutElement(ControlClassId.TrackInformation),
                    New LayoutElement(ControlClassId.SpectrumVisualiser)
                }

                ' These start empty on purpose; the shared fallback after End If fills both
                ' now-playing panels for first-run and stored layouts alike.
                Elements(CInt(ApplicationPanelId.NowPlayingMainPanel)) = {}
                Elements(CInt(ApplicationPanelId.NowPlayingSideBar)) = {}
            Else
                ' Parses the stored panel text. Elements are separated by "|" and the fields
                ' within an element by ",". The first field is the ControlClassId number, and the
                ' second is "0" for a non-overlay, "1" for an overlay or "2" for an overlay that
                ' is the default tab. The third field, when present, is "1" for a hidden header.
                ' For example, "5,2,1|7,0" gives two elements: class 5 as a default-tab overlay
                ' with a hidden header, then class 7 as a plain element. Null or empty text gives
                ' an empty array.
                Dim parseElements As ParseLayoutElementsDelegate =
                        Function(text As String) As LayoutElement()
                            If String.IsNullOrEmpty(text) Then Return {}
                            Dim elementTexts = text.Split("|"c)
                            Dim parsedElements(elementTexts.Length - 1) As LayoutElement
                            For i = 0 To elementTexts.Length - 1
                                ' A missing third field counts as not hidden, because the Length
                                ' >= 3 test short-circuits before parts(2) is read. The second
                                ' field sets two flags: any value other than "0" sets overlay, and
                                ' only "2" sets default tab.
                                Dim parts = elementTexts(i).Split(","c)
                                parsedElements(i) =
                                    New LayoutElement(CType(CInt(parts(0)), ControlClassId),
                                                      parts.Length >= 3 AndAlso parts(2) = "1",
                                                      parts(1) <> "0", parts(1) = "2")
                            Next
                            Return parsedElements
                        End Function

                ' Each LC_ key corresponds to exactly one panel, and these names match the ones
                ' Save passes to saveElements.
                Elements(CInt(ApplicationPanelId.HeaderBar)) = parseElements(appSettings.GetString("LC_HeaderBar"))
                Elements(CInt(ApplicationPanelId.TopPanel)) = parseElements(appSettings.GetString("LC_TopPanel"))
                Elements(CInt(ApplicationPanelId.LeftSidebar)) =
                    parseElements(appSettings.GetString("LC_LeftSidebar"))
                Elements(CInt(ApplicationPanelId.LeftMainPanel)) =
                    parseElements(appSettings.GetString("LC_LeftMainPanel"))
                Elements(CInt(ApplicationPanelId.MainPanel)) = parseElements(appSettings.GetString("LC_MainPanel"))
                Elements(CInt(ApplicationPanelId.RightMainPanel)) =
                    parseElements(appSettings.GetString("LC_RightMainPanel"))
                Elements(CInt(ApplicationPanelId.RightSidebar)) =
                    parseElements(appSettings.GetString("LC_RightSidebar"))
                Elements(CInt(ApplicationPanelId.BottomPanel)) =
                    parseElements(appSettings.GetString("LC_BottomPanel"))
                Elements(CInt(ApplicationPanelId.Floating)) = parseElements(appSettings.GetString("LC_Floating"))
                Elements(CInt(ApplicationPanelId.CompactPlayer)) =
                    parseElements(appSettings.GetString("LC_Compact"))
                Elements(CInt(ApplicationPanelId.NowPlayingMainPanel)) =
                    parseElements(appSettings.GetString("LC_NPMainPanel"))
                Elements(CInt(ApplicationPanelId.NowPlayingSideBar)) =
                    parseElements(appSettings.GetString("LC_NPSidebar"))
            End If

            ' Runs after both branches, so a now-playing panel that is stored or built empty
            ' always gets content. The main panel gets MainContent, and the sidebar gets
            ' TrackInformation, Lyrics and ArtistBiography.
            If Elements(CInt(ApplicationPanelId.NowPlayingMainPanel)).Length = 0 Then _
                Elements(CInt(ApplicationPanelId.NowPlayingMainPanel)) = {
                    New LayoutElement(ControlClassId.MainContent)
                }
            If Elements(CInt(ApplicationPanelId.NowPlayingSideBar)).Length = 0 Then _
                Elements(CInt(ApplicationPanelId.NowPlayingSideBar)) = {
                    New LayoutElement(ControlClassId.TrackInformation),
                    New LayoutElement(ControlClassId.Lyrics),
                    New LayoutElement(ControlClassId.ArtistBiography, True)
                }

            ' Passing NowPlayingMainPanel makes SetTabElements process every slot. This builds
            ' TabElements for all 12 panels after the fallbacks above have been applied.
            SetTabElements(ApplicationPanelId.NowPlayingMainPanel)

            ' This must follow the element fill above, because GetPanel scans Elements.
            ThumbBrowserDock = GetPanel(ControlClassId.ThumbnailBrowser)

            ' Layouts are stored as bytes and cast directly to ContentLayout, so a stored value
            ' outside the enum passes through unchanged.
            Dim layout As ContentLayout = CType(appSettings.GetByte("NavigatorPanelLayout"), ContentLayout)
            Dim audioBookLayout As ContentLayout =
                    CType(appSettings.GetByte("NavigatorPanelAudioBooksLayout"), ContentLayout)
            Dim videoLayout As ContentLayout =
                    CType(appSettings.GetByte("NavigatorPanelVideoLayout"), ContentLayout)
            Dim inboxLayout As ContentLayout =
                    CType(appSettings.GetByte("NavigatorPanelInboxLayout"), ContentLayout)

            DefaultView(CInt(ContentType.Music)) =
                New ContentView(layout, appSettings.GetString("NavigatorCustomPanel1"))
            ' Audio books, video and inbox fall back to the Music layout when their own stored
            ' layout is None. For example, Music = TrackDetail with NavigatorPanelVideoLayout =
            ' None gives Video TrackDetail. Playlists, now playing, folders and search results
            ' take their stored value with no fallback.
            DefaultView(CInt(ContentType.AudioBooks)) =
                New ContentView(If(audioBookLayout = ContentLayout.None, layout, audioBookLayout),
                                appSettings.GetString("NavigatorCustomPanel8"))
            DefaultView(CInt(ContentType.Video)) =
                New ContentView(If(videoLayout = ContentLayout.None, layout, videoLayout),
                                appSettings.GetString("NavigatorCustomPanel9"))
            DefaultView(CInt(ContentType.Inbox)) =
                New ContentView(If(inboxLayout = ContentLayout.None, layout, inboxLayout),
                                appSettings.GetString("NavigatorCustomPanel7"))
            DefaultView(CInt(ContentType.Playlist)) =
                New ContentView(CType(appSettings.GetByte("NavigatorPanelPlaylistsLayout"), ContentLayout),
                                appSettings.GetString("NavigatorCustomPanel2"))
            DefaultView(CInt(ContentType.NowPlaying)) =
                New ContentView(CType(appSettings.GetByte("NavigatorPanelNowPlayingLayout"), ContentLayout),
                                appSettings.GetString("NavigatorCustomPanel6"))
            DefaultView(CInt(ContentType.ComputerFiles)) =
                New ContentView(CType(appSettings.GetByte("NavigatorPanelFoldersLayout"), ContentLayout),
                                appSettings.GetString("NavigatorCustomPanel4"))
            DefaultView(CInt(ContentType.SearchResults)) =
                New ContentView(CType(appSettings.GetByte("NavigatorPanelSearchResultsLayout"), ContentLayout),
                                appSettings.GetString("NavigatorCustomPanel10"))

            ' Builds one content type's views from keys that start with prefix. Column 0 always
            ' gets a fresh TrackDetail configuration with fields, sort columns and artwork
            ' grouping. When includeAlbumLayout is True, column 0 also gets ConsolidateAlbums,
            ' GroupingField and SortOverride, and column 1 gets a fresh AlbumAndTracks
            ' configuration with its own fields, sort columns and sort override. GroupingField and
            ' ConsolidateAlbums are set on column 0 only.
            Dim setContentView =
                    Sub(viewContentType As ContentType, prefix As String, includeAlbumLayout As Boolean)
                        ContentView(viewContentType, 0) = New ContentViewConfiguration(ContentLayout.TrackDetail)

                        ' The hide flag reaches GetFields only for Playlist; every other type
                        ' passes False whatever hideRank holds.
                        defaultHiddenFields =
                            appSettings.GetFields(prefix + "Fields.MediaField",
                                                  (viewContentType = ContentType.Playlist) AndAlso hideRank).ToArray()

                        ContentView(viewContentType, 0).Fields = defaultHiddenFields
                        ContentView(viewContentType, 0).SortColumns =
                            appSettings.GetColumnSortOrder(prefix + "SortColumns.ColumnSortOrder").ToArray()
                        ArtworkPictureGrouping(viewContentType) =
                            CType(appSettings.GetInteger(prefix + "ArtworkGrouping"), PictureFileGrouping)

                        If (includeAlbumLayout) Then
                            ContentView(viewContentType, 0).ConsolidateAlbums =
                                appSettings.GetBoolean(prefix + "ConsolidateAlbums")
                            ContentView(viewContentType, 0).GroupingField = appSettings.GetTagCode(prefix + "Grouping")
                            ContentView(viewContentType, 0).SortOverride =
                                CType(appSettings.GetInteger(prefix + "SortOverride"), DefinedSortOrder)

                            ' A new configuration replaces whatever column 1 held, so nothing from
                            ' an earlier Load carries over.
                            ContentView(viewContentType, 1) = New ContentViewConfiguration(ContentLayout.AlbumAndTracks)

                            albumHiddenFields =
                                appSettings.GetFields(prefix + "ByAlbumFields.MediaField",
                                                      (viewContentType = ContentType.Playlist) AndAlso
                                                      hideRank).ToArray()

                            ContentView(viewContentType, 1).Fields = albumHiddenFields
                            ContentView(viewContentType, 1).SortColumns =
                                appSettings.GetColumnSortOrder(prefix + "ByAlbumSortColumns.ColumnSortOrder").ToArray()
                            ContentView(viewContentType, 1).SortOverride =
                                CType(appSettings.GetInteger(prefix + "ByAlbumSortOverride"), DefinedSortOrder)
                        End If
                    End Sub

            ' Music has to load before SearchResults, because the SearchResults fallback copies
            ' Music's field and sort arrays.
            setContentView(ContentType.Music, "NavigatorMusicLibrary", True)

            ' When no track-detail fields were stored, Music gets a fixed eight-field list and a
            ' single ColumnSortOrder(1, Ascending) sort entry, which replaces whatever sort was
            ' read.
            If defaultHiddenFields.Length = 0 Then
                ContentView(CInt(ContentType.Music), 0).Fields = FieldHelper.GetFields(
                    TagCode.StatusAlert, TagCode.Artist, TagCode.Title, TagCode.Album, TagCode.Year, TagCode.Genre,
                    TagCode.Rating, TagCode.FileDuration)
                ContentView(CInt(ContentType.Music), 0).SortColumns = {New ColumnSortOrder(1, SortOrder.Ascending)}
            End If

            ' This by-album fallback is checked separately from the track-detail one and replaces
            ' only the fields; the by-album sort columns and sort override keep the values read.
            If albumHiddenFields.Length = 0 Then
                ContentView(CInt(ContentType.Music), 1).Fields =
                    FieldHelper.GetFields(TagCode.Artwork, TagCode.StatusAlert, TagCode.DiscAndTrackNo,
                                          TagCode.Artist, TagCode.Title, TagCode.Rating, TagCode.FileDuration)
            End If

            ' Bookmarks load without the album layout, so albumHiddenFields keeps Music's value
            ' here. Their fallback sorts on three entries, 1, 2 and 3, all ascending.
            setContentView(ContentType.Bookmarks, "NavigatorBookmark", False)

            If defaultHiddenFields.Length = 0 Then
                ContentView(CInt(ContentType.Bookmarks), 0).Fields =
                    FieldHelper.GetFields(TagCode.StatusAlert, TagCode.Artist, TagCode.Title, TagCode.Album,
                                          TagCode.Comment, TagCode.PlaybackStartTime, TagCode.PlaybackEndTime)
                ContentView(CInt(ContentType.Bookmarks), 0).SortColumns = {
                    New ColumnSortOrder(1, SortOrder.Ascending), New ColumnSortOrder(2, SortOrder.Ascending),
                    New ColumnSortOrder(3, SortOrder.Ascending)
                }
            End If

            setContentView(ContentType.Podcast, "NavigatorSubscriptions", False)

            If defaultHiddenFields.Length = 0 Then
                ContentView(CInt(ContentType.Podcast), 0).Fields =
                    FieldHelper.GetFields(TagCode.StatusAlert, TagCode.Title, TagCode.EpisodeDate,
                                          TagCode.EpisodeDescription, TagCode.FileDuration)
                ContentView(CInt(ContentType.Podcast), 0).SortColumns = {New ColumnSortOrder(1, SortOrder.Ascending)}
            End If

            ' For audio books, the by-album fields are replaced under the track-detail test rather
            ' than an albumHiddenFields test. Both columns therefore take defaults only when the
            ' track-detail list was empty.
            setContentView(ContentType.AudioBooks, "NavigatorAudioBooks", True)

            If defaultHiddenFields.Length = 0 Then
                ContentView(CInt(ContentType.AudioBooks), 0).Fields =
                    FieldHelper.GetFields(
                        TagCode.StatusAlert, TagCode.Artist, TagCode.Title, TagCode.Album, TagCode.Genre,
                        TagCode.Rating, TagCode.FileDuration)
                ContentView(CInt(ContentType.AudioBooks), 0).SortColumns = {New ColumnSortOrder(1, SortOrder.Ascending)}
                ContentView(CInt(ContentType.AudioBooks), 1).Fields =
                    FieldHelper.GetFields(TagCode.Artwork, TagCode.StatusAlert, TagCode.DiscAndTrackNo,
                                          TagCode.Artist, TagCode.Title, TagCode.Rating, TagCode.FileDuration)
            End If

            setContentView(ContentType.Radio, "NavigatorRadio", False)

            If defaultHiddenFields.Length = 0 Then
                ContentView(CInt(ContentType.Radio), 0).Fields =
                    FieldHelper.GetFields(TagCode.StatusAlert, TagCode.Title, TagCode.Genre, TagCode.FileFormat,
                                          TagCode.FileBitrate, TagCode.Rating)
                ContentView(CInt(ContentType.Radio), 0).SortColumns = {New ColumnSortOrder(1, SortOrder.Ascending)}
            End If

            ' Video follows the same pattern as audio books: both columns are replaced only when
            ' its track-detail field list was empty.
            setContentView(ContentType.Video, "NavigatorVideo", True)

            If defaultHiddenFields.Length = 0 Then
                ContentView(CInt(ContentType.Video), 0).Fields =
                    FieldHelper.GetFields(TagCode.StatusAlert, TagCode.Title, TagCode.Album, TagCode.Artist,
                                          TagCode.Genre, TagCode.Rating, TagCode.FileDuration)
                ContentView(CInt(ContentType.Video), 0).SortColumns = {New ColumnSortOrder(1, SortOrder.Ascending)}
                ContentView(CInt(ContentType.Video), 1).Fields =
                    FieldHelper.GetFields(TagCode.Artwork, TagCode.StatusAlert, TagCode.Title, TagCode.Artist,
                                          TagCode.Genre, TagCode.Rating, TagCode.FileDuration)
            End If

            setContentView(ContentType.Inbox, "NavigatorInbox", True)

            If defaultHiddenFields.Length = 0 Then
                ContentView(CInt(ContentType.Inbox), 0).Fields =
                    FieldHelper.GetFields(TagCode.StatusAlert, TagCode.FileName, TagCode.Artist, TagCode.Title,
                                          TagCode.Album, TagCode.Genre, TagCode.FileDateAdded, TagCode.FileDuration)
                ' The inbox fallback sorts on ColumnSortOrder(6, Descending), unlike the ascending
                ' entry 1 used by most other types.
                ContentView(CInt(ContentType.Inbox), 0).SortColumns = {New ColumnSortOrder(6, SortOrder.Descending)}
            End If

            ' This uses the inbox's own by-album result, because the inbox call above ran with
            ' includeAlbumLayout True.
            If albumHiddenFields.Length = 0 Then
                ContentView(CInt(ContentType.Inbox), 1).Fields =
                    FieldHelper.GetFields(TagCode.Artwork, TagCode.StatusAlert, TagCode.DiscAndTrackNo, TagCode.Artist,
                                          TagCode.Title, TagCode.FileDateAdded, TagCode.FileDuration)
            End If

            ' Row 18 gets a fixed track-detail configuration that is neither read from settings
            ' here nor written by Save.
            ContentView(18, 0) = New ContentViewConfiguration(ContentLayout.TrackDetail)
            ContentView(18, 0).Fields = FieldHelper.GetFields(TagCode.StatusAlert, TagCode.Rank,
                                                              TagCode.ArtistAndTitle,
                                                              TagCode.Comment,
                                                              TagCode.FileDateModified,
                                                              TagCode.FileDuration)
            ContentView(18, 0).SortColumns = {New ColumnSortOrder(1, SortOrder.Descending)}

            setContentView(ContentType.History, "NavigatorHistory", False)

            If defaultHiddenFields.Length = 0 Then
                ContentView(CInt(ContentType.History), 0).Fields =
                    FieldHelper.GetFields(TagCode.StatusAlert, TagCode.FileLastPlayed, TagCode.FilePlayCount,
                                          TagCode.Artist, TagCode.Title, TagCode.Origin)
                ContentView(CInt(ContentType.History), 0).SortColumns = {New ColumnSortOrder(1, SortOrder.Descending)}
            End If

            ' The search-results fallback assigns Music's arrays by reference. Changing an element
            ' inside one array shows up in both views, but assigning a new array to either view
            ' does not affect the other.
            setContentView(ContentType.SearchResults, "NavigatorSearchR", True)

            If defaultHiddenFields.Length = 0 Then
                ContentView(CInt(ContentType.SearchResults), 0).Fields = ContentView(CInt(ContentType.Music), 0).Fields
                ContentView(CInt(ContentType.SearchResults), 0).SortColumns =
                    ContentView(CInt(ContentType.Music), 0).SortColumns
                ContentView(CInt(ContentType.SearchResults), 1).Fields =
                    ContentView(CInt(ContentType.Music), 1).Fields
            End If

            ' Playlist is the only call where hideRank can take effect inside GetFields.
            setContentView(ContentType.Playlist, "NavigatorPlaylist", True)

            If defaultHiddenFields.Length = 0 Then
                ContentView(CInt(ContentType.Playlist), 0).Fields =
                    FieldHelper.GetFields(TagCode.StatusAlert, TagCode.Rank, TagCode.Artist, TagCode.Title,
                                          TagCode.Album, TagCode.Genre, TagCode.Rating, TagCode.FileDuration)
                ContentView(CInt(ContentType.Playlist), 0).SortColumns = {New ColumnSortOrder(1, SortOrder.Ascending)}
                ContentView(CInt(ContentType.Playlist), 1).Fields =
                    FieldHelper.GetFields(TagCode.Artwork, TagCode.StatusAlert, TagCode.Rank, TagCode.DiscAndTrackNo,
                                          TagCode.Artist, TagCode.Title, TagCode.Rating, TagCode.FileDuration)
            End If

            setContentView(ContentType.ComputerFiles, "NavigatorFolder", True)

            If defaultHiddenFields.Length = 0 Then
                ContentView(CInt(ContentType.ComputerFiles), 0).Fields =
                    FieldHelper.GetFields(TagCode.StatusAlert, TagCode.FileName, TagCode.Artist, TagCode.Title,
                                          TagCode.Album, TagCode.Genre, TagCode.Rating, TagCode.FileDuration)
                ContentView(CInt(ContentType.ComputerFiles), 0).SortColumns = {
                    New ColumnSortOrder(1, SortOrder.Ascending)
                }
                ContentView(CInt(ContentType.ComputerFiles), 1).Fields =
                    FieldHelper.GetFields(TagCode.Artwork, TagCode.StatusAlert, TagCode.DiscAndTrackNo, TagCode.Artist,
                                          TagCode.Title, TagCode.FileName, TagCode.Rating, TagCode.FileDuration)
            End If

            ' The three helpers fill the shared option objects in place; CustomViews reuses the
            ' same helpers with its own objects.
            LoadTrackDetailLayoutSettings(appSettings, TrackDetailLayout)
            LoadAlbumAndTracksLayoutSettings(appSettings, AlbumAndTracksLayout)
            LoadArtworkLayoutSettings(appSettings, ArtworkLayout)

            ' Reads eight custom sort sets from keys numbered 1 to 8 into slots 0 to 7. Fields and
            ' orders are zipped by position, and a field with no matching order gets Ascending.
            ' For example, fields [Artist, Album, Title] with orders [Descending] give Artist
            ' Descending, Album Ascending, Title Ascending; extra orders beyond the field count
            ' are ignored.
            For i = 0 To 7
                Dim newSortFields = appSettings.GetTagList("NavigatorSortFields" + (i + 1).ToString + ".int")
                Dim newSortOrders = appSettings.GetSortList("NavigatorSortOrder" + (i + 1).ToString + ".int")
                Dim sortList As New List(Of FieldSortOrder)
                For j = 0 To newSortFields.Count - 1
                    sortList.Add(New FieldSortOrder(newSortFields(j), If(j >= newSortOrders.Count, SortOrder.Ascending, newSortOrders(j))))
                Next

                DefinedSorting.CustomSortSet(i) = sortList.ToArray()
            Next

            ' Only a layout with more than one bottom element, where the first is PlayerMain,
            ' forces this True. Otherwise the stored flag is used. For example, the first-run
            ' bottom panel [StatusBar, PlayerMain] starts with StatusBar, so it takes the stored
            ' value.
            If Elements(CInt(ApplicationPanelId.BottomPanel)).Length > 1 AndAlso
               Elements(CInt(ApplicationPanelId.BottomPanel))(0).ClassId = ControlClassId.PlayerMain Then
                MainPlayerAboveStatusBar = True
            Else
                MainPlayerAboveStatusBar = appSettings.GetBoolean("LC_MainPlayerBelowSB")
            End If
            ShowStatusBar = appSettings.GetBoolean("LC_StatusBar")
        End Sub

        ''' <summary>
        ''' Writes the same keys Load reads, in the same grouping. Some values are written only when
        ''' non-default: artwork grouping when it is not Album, album right-header fields when their
        ''' tag code is nonzero, contrasts when nonzero, and hidden-panel flags when True.
        ''' </summary>
        Public Shared Sub Save(ByVal writer As XmlStreamWriter)
            Dim elementsText As New StringBuilder(512)
            ' Writes one panel as text in the format Load parses. The StringBuilder is shared
            ' across calls and emptied with Length = 0 before each panel. For example, [class 5 as
            ' a default-tab overlay with a hidden header, class 7 as a plain element] becomes
            ' "5,2,1|7,0,0". An empty panel writes an empty string, which Load turns back into an
            ' empty array.
            Dim saveElements As New SaveLayoutElementsDelegate(
                Sub(id As String, panelId As ApplicationPanelId)
                    ' In tab mode the pre-reorder copy in TabElements is written, so reloading and
                    ' calling SetTabElements again applies the same reorder to the same starting
                    ' order.
                    Dim elems = If(GuiSettings.ShowOverlayAsTabs,
                                   TabElements(CInt(panelId)), Elements(CInt(panelId)))
                    elementsText.Length = 0
                    For i = 0 To elems.Length - 1
                        If i > 0 Then elementsText.Append("|"c)
                        elementsText.Append(CInt(elems(i).ClassId).ToString())
                        elementsText.Append(","c)
                        ' DefaultTab is consulted only when Overlay is set, so a non-overlay
                        ' element always writes "0" whatever its DefaultTab flag holds.
                        elementsText.Append(
                            If(Not elems(i).Overlay, "0"c, If(Not elems(i).DefaultTab, "1"c, "2"c)))
                        elementsText.Append(","c)
                        elementsText.Append(If(elems(i).HeaderHidden, "1"c, "0"c))
                    Next
                    writer.WriteValue(id, elementsText.ToString())
                End Sub)

            saveElements("LC_HeaderBar", ApplicationPanelId.HeaderBar)
            saveElements("LC_TopPanel", ApplicationPanelId.TopPanel)
            saveElements("LC_LeftSidebar", ApplicationPanelId.LeftSidebar)
            saveElements("LC_LeftMainPanel", ApplicationPanelId.LeftMainPanel)
            saveElements("LC_MainPanel", ApplicationPanelId.MainPanel)
            saveElements("LC_RightMainPanel", ApplicationPanelId.RightMainPanel)
            saveElements("LC_RightSidebar", ApplicationPanelId.RightSidebar)
            saveElements("LC_BottomPanel", ApplicationPanelId.BottomPanel)
            saveElements("LC_Floating", ApplicationPanelId.Floating)
            saveElements("LC_Compact", ApplicationPanelId.CompactPlayer)
            saveElements("LC_NPMainPanel", ApplicationPanelId.NowPlayingMainPanel)
            saveElements("LC_NPSidebar", ApplicationPanelId.NowPlayingSideBar)

            ' Each layout and custom view name pair uses the same key as the matching DefaultView
            ' assignment in Load, with the layout narrowed to a byte.
            writer.WriteValue("NavigatorPanelLayout", CByte(DefaultView(CInt(ContentType.Music)).Layout))
            writer.WriteValue("NavigatorCustomPanel1", DefaultView(CInt(ContentType.Music)).CustomViewName)
            writer.WriteValue("NavigatorPanelAudioBooksLayout",
                              CByte(DefaultView(CInt(ContentType.AudioBooks)).Layout))
            writer.WriteValue("NavigatorCustomPanel8", DefaultView(CInt(ContentType.AudioBooks)).CustomViewName)
            writer.WriteValue("NavigatorPanelVideoLayout", CByte(DefaultView(CInt(ContentType.Video)).Layout))
            writer.WriteValue("NavigatorCustomPanel9", DefaultView(CInt(ContentType.Video)).CustomViewName)
            writer.WriteValue("NavigatorPanelInboxLayout", CByte(DefaultView(CInt(ContentType.Inbox)).Layout))
            writer.WriteValue("NavigatorCustomPanel7", DefaultView(CInt(ContentType.Inbox)).CustomViewName)
            writer.WriteValue("NavigatorPanelPlaylistsLayout",
                              CByte(DefaultView(CInt(ContentType.Playlist)).Layout))
            writer.WriteValue("NavigatorCustomPanel2", DefaultView(CInt(ContentType.Playlist)).CustomViewName)
            writer.WriteValue("NavigatorPanelNowPlayingLayout",
                              CByte(DefaultView(CInt(ContentType.NowPlaying)).Layout))
            writer.WriteValue("NavigatorCustomPanel6", DefaultView(CInt(ContentType.NowPlaying)).CustomViewName)
            writer.WriteValue("NavigatorPanelFoldersLayout",
                              CByte(DefaultView(CInt(ContentType.ComputerFiles)).Layout))
            writer.WriteValue("NavigatorCustomPanel4", DefaultView(CInt(ContentType.ComputerFiles)).CustomViewName)
            writer.WriteValue("NavigatorPanelSearchResultsLayout",
                              CByte(DefaultView(CInt(ContentType.SearchResults)).Layout))
            writer.WriteValue("NavigatorCustomPanel10", DefaultView(CInt(ContentType.SearchResults)).CustomViewName)

            ' Mirrors Load's lambda for the same prefixes. Fields and sort columns are always
            ' written for column 0, while the sort override, grouping and consolidate flag, plus
            ' all of column 1, are written only for album-capable types.
            Dim setContentView =
                    Sub(contentType As ContentType, prefix As String, includeAlbumLayout As Boolean)
                        writer.WriteValue(prefix + "Fields", ContentView(CInt(contentType), 0).Fields)
                        writer.WriteValue(prefix + "SortColumns", ContentView(CInt(contentType), 0).SortColumns)

                        ' A zero (Album) artwork grouping is not written; the other per-type values always
                        ' are.
                        If ArtworkPictureGrouping(CInt(contentType)) <> PictureFileGrouping.Album Then _
                            writer.WriteValue(prefix + "ArtworkGrouping",
                                              CInt(ArtworkPictureGrouping(CInt(contentType))))

                        If includeAlbumLayout Then
                            writer.WriteValue(prefix + "SortOverride", CInt(ContentView(CInt(contentType), 0).SortOverride))
                            writer.WriteValue(prefix + "Grouping", CByte(ContentView(CInt(contentType), 0).GroupingField))
                            writer.WriteValue(prefix + "ConsolidateAlbums", ContentView(CInt(contentType), 0).ConsolidateAlbums)

                            writer.WriteValue(prefix + "ByAlbumFields", ContentView(CInt(contentType), 1).Fields)
                            writer.WriteValue(prefix + "ByAlbumSortOverride", CInt(ContentView(CInt(contentType), 1).SortOverride))
                            writer.WriteValue(prefix + "ByAlbumSortColumns", ContentView(CInt(contentType), 1).SortColumns)
                        End If
                    End Sub

            ' The type and prefix pairs and their includeAlbumLayout flags match Load's calls
            ' exactly, so each key written here is one Load reads.
            setContentView(ContentType.Music, "NavigatorMusicLibrary", True)
            setContentView(ContentType.Bookmarks, "NavigatorBookmark", False)
            setContentView(ContentType.Podcast, "NavigatorSubscriptions", False)
            setContentView(ContentType.AudioBooks, "NavigatorAudioBooks", True)
            setContentView(ContentType.Radio, "NavigatorRadio", False)
            setContentView(ContentType.Video, "NavigatorVideo", True)
            setContentView(ContentType.Inbox, "NavigatorInbox", True)
            setContentView(ContentType.History, "NavigatorHistory", False)
            setContentView(ContentType.SearchResults, "NavigatorSearchR", True)
            setContentView(ContentType.Playlist, "NavigatorPlaylist", True)
            setContentView(ContentType.ComputerFiles, "NavigatorFolder", True)

            ' The shared option objects are written with the same helpers CustomViews uses for a
            ' single view's file.
            SaveTrackDetailLayoutSettings(writer, TrackDetailLayout)
            SaveAlbumAndTracksLayoutSettings(writer, AlbumAndTracksLayout)
            SaveArtworkLayoutSettings(writer, ArtworkLayout)

            ' DefinedSorting.GetFields and GetSortOrder split each of the eight sets into parallel
            ' field and order lists, the reverse of the zipping Load does. The names are numbered
            ' 1 to 8 for slots 0 to 7.
            For i = 0 To 7
                writer.WriteValue("NavigatorSortFields" + (i + 1).ToString(), DefinedSorting.GetFields(DefinedSorting.CustomSortSet(i)), True)
                writer.WriteValue("NavigatorSortOrder" + (i + 1).ToString(),
                                  DefinedSorting.GetSortOrder(DefinedSorting.CustomSortSet(i)))
            Next

            ' These three are written last; Load reads the dock first and the two flags last.
            writer.WriteValue("FormPlayerControlDock", CInt(MainPlayerDock))
            writer.WriteValue("LC_MainPlayerBelowSB", MainPlayerAboveStatusBar)
            writer.WriteValue("LC_StatusBar", ShowStatusBar)
        End Sub

        ''' <summary>
        ''' Rebuilds TabElements for one panel, or for several. NowPlayingMainPanel selects every
        ''' slot, None selects every slot except NowPlayingSideBar and CompactPlayer, and any other
        ''' value selects only that slot. Each selected panel's array is copied into TabElements
        ''' first. When overlays are shown as tabs, each default-tab overlay is then swapped in
        ''' Elements with the nearest earlier non-overlay element, or with element 0. For example,
        ''' [A, B (overlay), C (overlay, default tab)] becomes [C (not overlay), B, A (overlay)],
        ''' while TabElements keeps [A, B, C].
        ''' </summary>
        Public Shared Sub SetTabElements(ByVal panelId As ApplicationPanelId)
            For i = 0 To Elements.Length - 1
                If (panelId = ApplicationPanelId.NowPlayingMainPanel) OrElse (i = CInt(panelId)) OrElse
                   ((panelId = ApplicationPanelId.None) AndAlso (i <> CInt(ApplicationPanelId.NowPlayingSideBar)) AndAlso
                    (i <> CInt(ApplicationPanelId.CompactPlayer))) Then
                    Dim elems = Elements(i)
                    ' A new array is allocated and filled by Array.Copy, so the reordering below
                    ' changes the order of Elements(i) but not that of TabElements(i).
                    TabElements(i) = New LayoutElement(elems.Length - 1) {}
                    Array.Copy(elems, TabElements(i), elems.Length)

                    ' Outside tab mode, both arrays keep the same order and no flags change.
                    If Not GuiSettings.ShowOverlayAsTabs Then Continue For

                    For j = 0 To elems.Length - 1
                        If Not elems(j).DefaultTab Then Continue For
                        Dim k = j
                        ' The walk starts at j itself, so a default-tab element that is not an
                        ' overlay leaves k equal to j and is not moved. Otherwise it steps back
                        ' over overlays to the first non-overlay element, stopping at index 0.
                        While k > 0 AndAlso elems(k).Overlay
                            k -= 1
                        End While
                        ' The default tab takes the host's position and becomes the non-overlay
                        ' element, and the former host moves to j as an overlay.
                        If k <> j Then
                            Dim temp = elems(k)
                            elems(k) = elems(j)
                            elems(k).Overlay = False
                            elems(j) = temp
                            elems(j).Overlay = True
                        End If
                    Next
                End If
            Next
        End Sub

        ''' <summary>
        ''' Returns True as soon as classId appears in any of the six searched panels, whether or
        ''' not it is an overlay. HeaderBar, RightMainPanel, Floating, CompactPlayer and the two
        ''' now-playing panels are not searched.
        ''' </summary>
        Public Shared Function IsElementDisplayable(ByVal classId As ControlClassId) As Boolean
            For Each panelId In {
                ApplicationPanelId.TopPanel, ApplicationPanelId.LeftSidebar, ApplicationPanelId.LeftMainPanel,
                ApplicationPanelId.MainPanel, ApplicationPanelId.RightSidebar, ApplicationPanelId.BottomPanel
            }
                Dim elems = Elements(CInt(panelId))
                For j = 0 To elems.Length - 1
                    If elems(j).ClassId <> classId Then Continue For
                    Return True
                Next
            Next
            Return False
        End Function

        ''' <summary>
        ''' Searches the same six panels in the same order, and the first match decides the result:
        ''' an overlay gives False even if the same class also appears later as a non-overlay. No
        ''' match gives False.
        ''' </summary>
        Public Shared Function IsElementDisplayed(ByVal classId As ControlClassId) As Boolean
            For Each panelId In {
                ApplicationPanelId.TopPanel, ApplicationPanelId.LeftSidebar, ApplicationPanelId.LeftMainPanel,
                ApplicationPanelId.MainPanel, ApplicationPanelId.RightSidebar, ApplicationPanelId.BottomPanel
            }
                Dim elems = Elements(CInt(panelId))
                For j = 0 To elems.Length - 1
                    If elems(j).ClassId <> classId Then Continue For
                    Return Not elems(j).Overlay
                Next
            Next
            Return False
        End Function

        ''' <summary>
        ''' Returns the first of the six panels, in the listed order, that contains classId, or
        ''' None. For example, a class placed in both LeftSidebar and MainPanel reports LeftSidebar.
        ''' </summary>
        Public Shared Function GetPanel(ByVal classId As ControlClassId) As ApplicationPanelId
            For Each panelId In {
                ApplicationPanelId.TopPanel, ApplicationPanelId.LeftSidebar, ApplicationPanelId.LeftMainPanel,
                ApplicationPanelId.MainPanel, ApplicationPanelId.RightSidebar, ApplicationPanelId.BottomPanel
            }
                Dim elems = Elements(CInt(panelId))
                For j = 0 To elems.Length - 1
                    If elems(j).ClassId <> classId Then Continue For
                    Return panelId
                Next
            Next
            Return ApplicationPanelId.None
        End Function

        ''' <summary>
        ''' Fills the given object in place, so Load can pass the shared instance and
        ''' GetConfiguration can pass a new one for a saved view. The hide flags are indexed by
        ''' CInt(panelId), and their keys carry the same number as a suffix; only the six listed
        ''' panels are read.
        ''' </summary>
        Private Shared Sub LoadTrackDetailLayoutSettings(ByVal appSettings As ApplicationSettings,
                                                         ByVal settings As TrackDetailLayoutOptions)
            settings.HeaderFont = appSettings.GetFont("TrackDetailHeaderFont")
            settings.HeaderContrast = appSettings.GetInteger("TrackDetailHeaderContrast")
            For Each panelId In {
                ApplicationPanelId.TopPanel, ApplicationPanelId.BottomPanel, ApplicationPanelId.LeftSidebar,
                ApplicationPanelId.LeftMainPanel, ApplicationPanelId.RightMainPanel, ApplicationPanelId.RightSidebar
            }
                settings.HidePanels(CInt(panelId)) = appSettings.GetBoolean("TrackDetailHidePanel" + CInt(panelId).ToString())
            Next
        End Sub

        ''' <summary>
        ''' Reads two header rows. Row 0 uses keys with no suffix and row 1 uses the suffix "1".
        ''' Column 0 of each row holds the left header and column 1 the right. For example, row 1's
        ''' right font comes from "AlbumLayoutHeaderRFont1".
        ''' </summary>
        Private Shared Sub LoadAlbumAndTracksLayoutSettings(ByVal appSettings As ApplicationSettings,
                                                            ByVal settings As AlbumAndTracksLayoutOptions)
            settings.ShowHeaderDefault = appSettings.GetBoolean("AlbumLayoutGroupingD")
            settings.ShowHeaderPlaylists = appSettings.GetBoolean("AlbumLayoutGroupingP")

            Dim suffix As String
            For i = 0 To 1
                suffix = If(i = 0, "", i.ToString())
                settings.HeaderField(i, 0) = appSettings.GetTagCode("NavigatorAlbumHeader" + suffix)
                settings.HeaderFont(i, 0) = appSettings.GetFont("AlbumLayoutHeaderFont" + suffix)
                settings.HeaderContrast(i, 0) = appSettings.GetInteger("AlbumLayoutHeaderContrast" + suffix)
                settings.HeaderField(i, 1) = appSettings.GetTagCode("NavigatorAlbumHeaderRight" + suffix)
                settings.HeaderFont(i, 1) = appSettings.GetFont("AlbumLayoutHeaderRFont" + suffix)
                settings.HeaderContrast(i, 1) = appSettings.GetInteger("AlbumLayoutHeaderRContrast" + suffix)
            Next
            ' Reads seven list rows whose key suffixes 0 to 6 match the array indexes directly.
            For i = 0 To 6
                settings.Field(i) = appSettings.GetTagCode("NavigatorAlbumListField" + i.ToString())
                settings.Font(i) = appSettings.GetFont("AlbumLayoutFont" + i.ToString())
                settings.Contrast(i) = appSettings.GetInteger("AlbumLayoutContrast" + i.ToString())
            Next
            ' When list field 0 and the first row's right header both hold tag code 0, list field
            ' 0 becomes AlbumArtist. A saved view or stored layout with both empty therefore still
            ' shows something in the first row.
            If (CByte(settings.Field(0)) = 0) AndAlso
               (CByte(settings.HeaderField(0, 1)) = 0) Then _
                settings.Field(0) = TagCode.AlbumArtist

            settings.TextOnRight = appSettings.GetBoolean("AlbumTextOnRight")

            settings.CompressTracksDefault = appSettings.GetBoolean("AlbumCompressTracks")
            settings.CompressTracksPlaylists = appSettings.GetBoolean("AlbumCompressTracksP")
            settings.MinTracksShowArtwork = appSettings.GetInteger("AlbumLayoutMinTracks")
            settings.PadSubHeader = appSettings.GetBoolean("AlbumLayoutPadSubHeader")
            For Each panelId In {
                ApplicationPanelId.TopPanel, ApplicationPanelId.BottomPanel, ApplicationPanelId.LeftSidebar,
                ApplicationPanelId.LeftMainPanel, ApplicationPanelId.RightMainPanel, ApplicationPanelId.RightSidebar
            }
                settings.HidePanels(CInt(panelId)) = appSettings.GetBoolean("AlbumHidePanel" + CInt(panelId).ToString())
            Next
        End Sub

        ''' <summary>
        ''' Reads four rows whose key suffixes run 1 to 4 while the array indexes run 0 to 3, so
        ''' index i uses suffix i + 1.
        ''' </summary>
        Private Shared Sub LoadArtworkLayoutSettings(ByVal appSettings As ApplicationSettings,
                                                     ByVal settings As ArtworkLayoutOptions)
            For i = 0 To 3
                settings.Font(i) = appSettings.GetFont("CoversLayoutFont" + (i + 1).ToString())
                settings.Field(i) = appSettings.GetTagCode("NavigatorArtworkLayoutField" + (i + 1).ToString())
                settings.Contrast(i) = appSettings.GetInteger("NavigatorArtworkLayoutContrast" + (i + 1).ToString())
            Next
            ' Contrast(1), the row keyed "2", gets 40 only when the "NavigatorArtworkLayoutField1"
            ' key is absent and the stored contrast read as 0. Once that key has been saved, a 0
            ' contrast stays 0.
            If Not appSettings.ValueExists("NavigatorArtworkLayoutField1") _
               AndAlso (settings.Contrast(1) = 0) Then settings.Contrast(1) = 40

            settings.IncludeHighlighting = appSettings.GetBoolean("CoversHighlighting")
            settings.PictureGroupBy = CType(appSettings.GetInteger("NavigatorArtworkGroupBy"), PictureFileGrouping)
            settings.VideoPictureGroupBy =
                CType(appSettings.GetInteger("NavigatorArtworkVideoGroupBy"), PictureFileGrouping)
            settings.AlbumContentGroupBy = appSettings.GetTagCode("CoversGroupBy")
            settings.AlbumGroupByFirstCharacter = appSettings.GetBoolean("CoversGroupFirstChar")
            settings.ArtistGroupByFirstCharacter = appSettings.GetBoolean("ArtistGroupFirstChar")
            settings.SortOrder = CType(appSettings.GetInteger("NavigatorArtworkLayoutSorting"), DefinedSortOrder)
            settings.VideoSortOrder = CType(appSettings.GetInteger("NavigatorArtworkLayoutVideoSorting"),
                                            DefinedSortOrder)

            settings.MergeFields = appSettings.GetBoolean("NavigatorArtworkMergeFields")
            settings.AlwaysShowAlbums = appSettings.GetBoolean("CoversAlwaysShowAlbums")
            settings.HideAlbumCount = appSettings.GetBoolean("CoversHideAlbumCount")
            settings.FitPicturesToPanel = appSettings.GetBoolean("CoversFitPicturesToPanel")
            settings.TextTransparentBg = appSettings.GetBoolean("CoversTextTransparentBg")
            settings.OverlayTextOnPicture = appSettings.GetBoolean("CoversOverlayTextOnPicture")

            For Each panelId In {
                ApplicationPanelId.TopPanel, ApplicationPanelId.BottomPanel, ApplicationPanelId.LeftSidebar,
                ApplicationPanelId.LeftMainPanel, ApplicationPanelId.RightMainPanel, ApplicationPanelId.RightSidebar
            }
                settings.HidePanels(CInt(panelId)) = appSettings.GetBoolean("CoversHidePanel" + CInt(panelId).ToString())
            Next
        End Sub

        ''' <summary>
        ''' Hidden-panel flags are written only when True, so a panel that is not hidden has no key
        ''' at all in the output.
        ''' </summary>
        Private Shared Sub SaveTrackDetailLayoutSettings(ByVal writer As XmlStreamWriter,
                                                         ByVal settings As TrackDetailLayoutOptions)
            writer.WriteValue("TrackDetailHeaderFont", settings.HeaderFont)
            writer.WriteValue("TrackDetailHeaderContrast", settings.HeaderContrast)
            For Each panelId In {
                ApplicationPanelId.TopPanel, ApplicationPanelId.BottomPanel, ApplicationPanelId.LeftSidebar,
                ApplicationPanelId.LeftMainPanel, ApplicationPanelId.RightMainPanel, ApplicationPanelId.RightSidebar
            }
                If settings.HidePanels(CInt(panelId)) Then _
                    writer.WriteValue("TrackDetailHidePanel" + CInt(panelId).ToString(), settings.HidePanels(CInt(panelId)))
            Next
        End Sub

        ''' <summary>
        ''' The left header of both rows is always written. The right header's field, font and
        ''' contrast are written only when its tag code is nonzero, and a list row's contrast only
        ''' when nonzero.
        ''' </summary>
        Private Shared Sub SaveAlbumAndTracksLayoutSettings(ByVal writer As XmlStreamWriter,
                                                            ByVal settings As AlbumAndTracksLayoutOptions)
            writer.WriteValue("AlbumLayoutGroupingD", settings.ShowHeaderDefault)
            writer.WriteValue("AlbumLayoutGroupingP", settings.ShowHeaderPlaylists)

            Dim suffix As String
            For i = 0 To 1
                suffix = If(i = 0, "", i.ToString())
                writer.WriteValue("NavigatorAlbumHeader" + suffix, CByte(settings.HeaderField(i, 0)))
                writer.WriteValue("AlbumLayoutHeaderFont" + suffix, settings.HeaderFont(i, 0))
                writer.WriteValue("AlbumLayoutHeaderContrast" + suffix, settings.HeaderContrast(i, 0))
                If CByte(settings.HeaderField(i, 1)) <> 0 Then
                    writer.WriteValue("NavigatorAlbumHeaderRight" + suffix, CByte(settings.HeaderField(i, 1)))
                    writer.WriteValue("AlbumLayoutHeaderRFont" + suffix, settings.HeaderFont(i, 1))
                    writer.WriteValue("AlbumLayoutHeaderRContrast" + suffix, settings.HeaderContrast(i, 1))
                End If
            Next
            For i = 0 To 6
                writer.WriteValue("NavigatorAlbumListField" + i.ToString(), CByte(settings.Field(i)))
                writer.WriteValue("AlbumLayoutFont" + i.ToString(), settings.Font(i))
                If settings.Contrast(i) <> 0 Then _
                    writer.WriteValue("AlbumLayoutContrast" + i.ToString(), settings.Contrast(i))
            Next

            writer.WriteValue("AlbumTextOnRight", settings.TextOnRight)
            writer.WriteValue("AlbumCompressTracks", settings.CompressTracksDefault)
            writer.WriteValue("AlbumCompressTracksP", settings.CompressTracksPlaylists)
            writer.WriteValue("AlbumLayoutMinTracks", settings.MinTracksShowArtwork)
            writer.WriteValue("AlbumLayoutPadSubHeader", settings.PadSubHeader)

            For Each panelId In {
                ApplicationPanelId.TopPanel, ApplicationPanelId.BottomPanel, ApplicationPanelId.LeftSidebar,
                ApplicationPanelId.LeftMainPanel, ApplicationPanelId.RightMainPanel, ApplicationPanelId.RightSidebar
            }
                If settings.HidePanels(CInt(panelId)) Then _
                    writer.WriteValue("AlbumHidePanel" + CInt(panelId).ToString(), settings.HidePanels(CInt(panelId)))
            Next
        End Sub

        ''' <summary>
        ''' Writes the same keys LoadArtworkLayoutSettings reads, in a different order, using the
        ''' same 1-to-4 key suffixes for array indexes 0 to 3. Contrast is written only when
        ''' nonzero, and hidden-panel flags only when True.
        ''' </summary>
        Private Shared Sub SaveArtworkLayoutSettings(ByVal writer As XmlStreamWriter,
                                                     ByVal settings As ArtworkLayoutOptions)
            writer.WriteValue("NavigatorArtworkGroupBy", CInt(settings.PictureGroupBy))
            writer.WriteValue("NavigatorArtworkVideoGroupBy", CInt(settings.VideoPictureGroupBy))
            writer.WriteValue("CoversGroupBy", CByte(settings.AlbumContentGroupBy))
            writer.WriteValue("CoversGroupFirstChar", settings.AlbumGroupByFirstCharacter)
            writer.WriteValue("ArtistGroupFirstChar", settings.ArtistGroupByFirstCharacter)
            writer.WriteValue("NavigatorArtworkLayoutSorting", CInt(settings.SortOrder))
            writer.WriteValue("NavigatorArtworkLayoutVideoSorting", CInt(settings.VideoSortOrder))

            For i = 0 To 3
                writer.WriteValue("CoversLayoutFont" + (i + 1).ToString(), settings.Font(i))
                writer.WriteValue("NavigatorArtworkLayoutField" + (i + 1).ToString(), CByte(settings.Field(i)))
                If settings.Contrast(i) <> 0 Then _
                    writer.WriteValue("NavigatorArtworkLayoutContrast" + (i + 1).ToString(), settings.Contrast(i))
            Next
            writer.WriteValue("CoversHighlighting", settings.IncludeHighlighting)

            writer.WriteValue("NavigatorArtworkMergeFields", settings.MergeFields)
            writer.WriteValue("CoversAlwaysShowAlbums", settings.AlwaysShowAlbums)
            writer.WriteValue("CoversHideAlbumCount", settings.HideAlbumCount)
            writer.WriteValue("CoversFitPicturesToPanel", settings.FitPicturesToPanel)
            writer.WriteValue("CoversTextTransparentBg", settings.TextTransparentBg)
            writer.WriteValue("CoversOverlayTextOnPicture", settings.OverlayTextOnPicture)

            For Each panelId In {
                ApplicationPanelId.TopPanel, ApplicationPanelId.BottomPanel, ApplicationPanelId.LeftSidebar,
                ApplicationPanelId.LeftMainPanel, ApplicationPanelId.RightMainPanel, ApplicationPanelId.RightSidebar
            }
                If settings.HidePanels(CInt(panelId)) Then _
                    writer.WriteValue("CoversHidePanel" + CInt(panelId).ToString(), settings.HidePanels(CInt(panelId)))
            Next
        End Sub

        ''' <summary>
        ''' These delegate types give the parse and save lambdas in Load and Save their signatures.
        ''' </summary>
        Private Delegate Sub SaveLayoutElementsDelegate(ByVal id As String, ByVal panelId As ApplicationPanelId)

        Private Delegate Function ParseLayoutElementsDelegate(ByVal text As String) As LayoutElement()

        Private Delegate Sub LayoutSettingsDelegate(ByVal viewContentType As ContentType, ByVal prefix As String,
                                                    ByVal includeAlbumLayout As Boolean)

        ''' <summary>
        ''' Manages named views saved as ".mbv" files in the "Saved Settings\Views" folder under the
        ''' application data path. It caches the list of names and each parsed view, and has no
        ''' instance state.
        ''' </summary>
        Public Class CustomViews
            ''' <summary>
            ''' Increases by one each time GetConfiguration reads a view from disk and caches it;
            ''' cache hits leave it unchanged.
            ''' </summary>
            Public Shared Version As Integer = 0
            Private Shared viewNames() As String
            ''' <summary>
            ''' Lookups ignore case, so "Rock" and "rock" share one entry. This class only adds
            ''' entries and never removes them.
            ''' </summary>
            Private Shared ReadOnly settingsLookup As _
                New Dictionary(Of String, ContentViewConfiguration)(StringComparer.OrdinalIgnoreCase)

            ''' <summary>
            ''' Builds the name list once and returns the cached array until SaveConfiguration
            ''' clears it. The list holds the top-level ".mbv" file names without extension, sorted
            ''' ignoring case. A missing folder gives an empty array. If enumeration throws, the
            ''' exception is swallowed and the names gathered so far are cached, unsorted if the
            ''' failure came before the sort.
            ''' </summary>
            Public Shared Function GetSavedViewNames() As String()
                If viewNames Is Nothing Then
                    Dim nameList As New List(Of String)
                    Try
                        Dim path = FolderLocation.BuildPath(EnvironmentSettings.ApplicationDataPath,
                                                            "Saved Settings\Views")
                        If NativeIO.Directory.Exists(path) Then
                            For Each p In NativeIO.Directory.EnumerateUrls(path, "*.mbv", DirectorySearchOption.TopDirectoryOnly, False)
                                nameList.Add(p.FilenameWithoutExtension)
                            Next
                            nameList.Sort(StringComparer.OrdinalIgnoreCase)
                        End If
                    Catch
                    End Try
                    viewNames = nameList.ToArray()
                End If
                Return viewNames
            End Function

            ''' <summary>
            ''' Returns Nothing for a Nothing name. Otherwise it returns the cached configuration,
            ''' or reads "&lt;name&gt;.mbv", builds a configuration and caches it under the name.
            ''' Any exception while reading returns Nothing without caching, so the next call for
            ''' that name tries the file again.
            ''' </summary>
            Public Shared Function GetConfiguration(ByVal name As String) As ContentViewConfiguration
                If name Is Nothing Then Return Nothing
                Dim settings As ContentViewConfiguration = Nothing
                If Not settingsLookup.TryGetValue(name, settings) Then
                    Try
                        Dim url = FileLocation.BuildUrl(EnvironmentSettings.ApplicationDataPath,
                                                        "Saved Settings\Views\" + name + ".mbv")
                        Dim appSettings As New ApplicationSettings(url, False, Nothing)
                        settings =
                            New ContentViewConfiguration(
                                New ContentView(CType(appSettings.GetByte("PanelLayout"), ContentLayout), name))
                        settings.Fields = appSettings.GetFields("Fields.MediaField", False).ToArray()
                        settings.SortOverride = CType(appSettings.GetInteger("SortOverride"), DefinedSortOrder)
                        settings.SortColumns = appSettings.GetColumnSortOrder("SortColumns.ColumnSortOrder").ToArray()
                        settings.ConsolidateAlbums = appSettings.GetBoolean("ConsolidateAlbums")
                        settings.GroupingField = appSettings.GetTagCode("Grouping")
                        ' Only the option object that matches the stored layout is created and
                        ' filled; the other two keep whatever the ContentViewConfiguration
                        ' constructor gave them.
                        Select Case settings.ContentView.Layout
                            Case ContentLayout.TrackDetail
                                settings.CustomTrackDetailLayout = New TrackDetailLayoutOptions()
                                LayoutConfiguration.LoadTrackDetailLayoutSettings(appSettings,
                                                                                  settings.CustomTrackDetailLayout)
                            Case ContentLayout.AlbumAndTracks
                                settings.CustomAlbumAndTracksLayout = New AlbumAndTracksLayoutOptions()
                                LayoutConfiguration.LoadAlbumAndTracksLayoutSettings(appSettings,
                                                                                     settings.CustomAlbumAndTracksLayout)
                            Case ContentLayout.Artwork
                                settings.CustomArtworkLayout = New ArtworkLayoutOptions()
                                LayoutConfiguration.LoadArtworkLayoutSettings(appSettings,
                                                                              settings.CustomArtworkLayout)
                        End Select

                        ' The count is bumped before Add, so it has already risen by the time the
                        ' entry becomes visible in the cache.
                        Version += 1
                        settingsLookup.Add(name, settings)
                    Catch
                        Return Nothing
                    End Try
                End If
                Return settings
            End Function

            ''' <summary>
            ''' Writes the view to "&lt;name&gt;.mbv", overwriting any earlier file, with an XML
            ''' declaration and an ApplicationSettings root around the values. Only the option
            ''' section that matches the view's layout is written, using the same helpers as the
            ''' main settings.
            ''' </summary>
            Public Shared Sub SaveConfiguration(ByVal name As String, ByVal settings As ContentViewConfiguration)
                Dim url = FileLocation.BuildUrl(EnvironmentSettings.ApplicationDataPath,
                                                "Saved Settings\Views\" + name + ".mbv")
                Using writer As New XmlStreamWriter(url)
                    ' Only Load's own reader reads these files back, so the wrapper must stay in
                    ' the shape ApplicationSettings accepts.
                    writer.WriteLine("<?xml version=" + """1.0""" + " encoding=" + """utf-8""" + "?>")
                    writer.WriteLine(
                        "<ApplicationSettings xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"">")

                    writer.WriteValue("PanelLayout", CByte(settings.ContentView.Layout))
                    writer.WriteValue("Fields", settings.Fields)
                    writer.WriteValue("SortOverride", CInt(settings.SortOverride))
                    writer.WriteValue("SortColumns", settings.SortColumns)
                    writer.WriteValue("Grouping", CByte(settings.GroupingField))
                    writer.WriteValue("ConsolidateAlbums", settings.ConsolidateAlbums)
                    Select Case settings.ContentView.Layout
                        Case ContentLayout.TrackDetail
                            SaveTrackDetailLayoutSettings(writer, settings.CustomTrackDetailLayout)
                        Case ContentLayout.AlbumAndTracks
                            SaveAlbumAndTracksLayoutSettings(writer, settings.CustomAlbumAndTracksLayout)
                        Case ContentLayout.Artwork
                            SaveArtworkLayoutSettings(writer, settings.CustomArtworkLayout)
                    End Select

                    writer.WriteLine("</ApplicationSettings>")
                End Using

                ' Clearing the name cache makes the next GetSavedViewNames rescan the folder, so a
                ' newly saved name appears. When the name is not yet cached, GetConfiguration
                ' reads the file just written, caches it, and CopyView copies the re-read values
                ' into the caller's settings. When the name is already cached, the cached entry is
                ' left as it is.
                viewNames = Nothing
                If (settingsLookup Is Nothing) OrElse (Not settingsLookup.ContainsKey(name)) Then _
                    CopyView(GetConfiguration(name), settings)
            End Sub

            ''' <summary>
            ''' Assigns each member from fromContext to toContext, so arrays such as Fields and
            ''' SortColumns end up shared between the two rather than duplicated. A Nothing source
            ''' leaves toContext unchanged.
            ''' </summary>
            Private Shared Sub CopyView(ByVal fromContext As ContentViewConfiguration,
                                        ByVal toContext As ContentViewConfiguration)
                If fromContext Is Nothing Then Return

                toContext.ContentView = fromContext.ContentView
                toContext.Fields = fromContext.Fields
                toContext.SortOverride = fromContext.SortOverride
                toContext.SortColumns = fromContext.SortColumns
                toContext.GroupingField = fromContext.GroupingField
                toContext.ConsolidateAlbums = fromContext.ConsolidateAlbums
                toContext.CustomTrackDetailLayout = fromContext.CustomTrackDetailLayout
                toContext.CustomAlbumAndTracksLayout = fromContext.CustomAlbumAndTracksLayout
                toContext.CustomArtworkLayout = fromContext.CustomArtworkLayout
            End Sub
        End Class
    End Class
End Namespace
