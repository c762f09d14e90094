' Provides a search-and-browse panel. The user picks a library source (music, audiobooks,
' podcasts, radio, inbox or playlists) or the now-playing list or play queue, narrows it by typed
' text and optionally by a thumbnail filter column, then plays or queues tracks from the result.
' Header buttons are painted by hand and hit-tested from buttonBounds. Clicks go through
' SelectActiveNode, SetView and UpdateConfiguration to rebuild the layout, after which
' SetSourceFiles reloads the data. Files flow from sourceFiles through nodeSpecificSourceFiles and
' textSearchFilteredFiles into finalFilteredFiles, which feeds the file list. View state lives in
' Shared fields, and CompleteInitialisation must run after construction to load the first view.
Imports System.ComponentModel
Imports System.Runtime
Imports System.Text.RegularExpressions

Imports MusicBee.Controls
Imports MusicBee.Media

''' <summary>
''' Hosts a search box, a ThumbBrowserPanel filter column and a MediaListView as child controls and
''' paints the header itself. PlayManager events keep the Now Playing and Play Queue views current
''' while the panel is alive.
''' </summary>
Friend NotInheritable Class SearchNavigationPanel
    Inherits Win32Control

#Region "Events"
    ''' <summary>
    ''' These three events come from clicks on header boxes 7, 8 and 9. OnPaint gives those boxes
    ''' bounds only in the compact player with its caption bar hidden.
    ''' </summary>
    Public Event MinimiseClicked As EventHandler
    Public Event MaximiseClicked As EventHandler
    Public Event CloseClicked As EventHandler
    Public Event IconClicked(ByVal sender As Object, ByVal pt As Point)
    ''' <summary>
    ''' Asks the host to close the panel. tentative is True only when raised after Enter plays the
    ''' selection; Escape, double-click, the back icon and AutoClose on play start all pass False.
    ''' </summary>
    Public Event PanelClosing(ByVal sender As Object, ByVal tentative As Boolean)
#End Region

#Region "Fields - Image"
    ''' <summary>
    ''' These highlight bitmaps are Shared and built once, by the first compact-player instance, in
    ''' the constructor. The dim and header colours of that instance are baked into them.
    ''' </summary>
    Private Shared closeHighlightImage As Bitmap
    Private Shared restoreHighlightImage As Bitmap
    Private Shared minimiseHighlightImage As Bitmap
    Private Shared backImage As Bitmap
    Private Shared backHighlightImage As Bitmap
#End Region

#Region "Fields - Config"
    ''' <summary>
    ''' Shared view state: every instance reads and writes these, so a newly opened panel starts
    ''' with the last source, grouping and sub-types chosen. activeFilter is the smart-playlist
    ''' filter applied to Music; Nothing means unfiltered.
    ''' </summary>
    Private Shared activeFilter As SmartPlaylist = Nothing
    ''' <summary>
    ''' activeSourceIndex is 0 while a library source is shown and 1 for Now Playing or Play Queue,
    ''' which is also the header button drawn bold. activeLibraryType and activeNowPlayingType
    ''' remember the last choice on each side, so both source buttons keep their captions while the
    ''' other side is active.
    ''' </summary>
    Private Shared activeSourceIndex As Integer = 0, activeContentType As ContentType = ContentType.Music, activeLibraryType As ContentType = ContentType.Music, activeNowPlayingType As ContentType = ContentType.NowPlaying
    ''' <summary>
    ''' activeGroupingIndex values 3 to 6 double as the indexes of the Artists, Albums, Genres and
    ''' Tracks header buttons in buttonText and buttonBounds. This is why the enum uses those
    ''' numbers.
    ''' </summary>
    Private Shared activeGroupingIndex As GroupingType = GroupingType.Artists, activeGroupItemType As ItemType = ItemType.Artist, activeGroupThumbType As ThumbType = ThumbType.Artist
    ''' <summary>
    ''' Sub-types picked from the grouping menus; SetView turns them into the tag the filter column
    ''' lists, e.g. Composer instead of Artist.
    ''' </summary>
    Private Shared thumbArtistSubType As ThumbType = ThumbType.Artist, thumbGenreSubType As ThumbType = ThumbType.Genre

    ''' <summary>
    ''' Title of the playlist last picked in the filter column, used to look up its files.
    ''' </summary>
    Private Shared selectedPlaylistName As String = Nothing

    ''' <summary>
    ''' Decides the compact-player extras: window boxes, back icon, highlight images and the lower
    ''' search box.
    ''' </summary>
    Private ReadOnly containerId As PanelContainer
    ''' <summary>
    ''' When not None, this takes precedence over the stored content type both at start-up and on
    ''' every UpdateConfiguration.
    ''' </summary>
    Private ReadOnly initialContentType As ContentType
    ''' <summary>
    ''' When True, the panel asks to close as soon as playback starts. While nothing is playing, the
    ''' back icon is neither drawn nor clickable.
    ''' </summary>
    Public AutoClose As Boolean = False
#End Region

#Region "Fields - Controls"
    Private ReadOnly searchBox As New MusicBee.Controls.TextBox
    Private searchBoxPrompt As New MusicBee.Controls.Label
    ''' <summary>
    ''' Debounces typing. It restarts on each text change, fires 300 ms after the last keystroke and
    ''' keeps firing every 300 ms; a tick only searches when the text differs from the last search.
    ''' </summary>
    Private ReadOnly searchTimer As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Thumbnail column listing artists, albums, genres, podcast subscriptions or playlists. It is
    ''' hidden for Tracks, Radio, Now Playing and Play Queue.
    ''' </summary>
    Private ReadOnly filter As ThumbBrowserPanel
    Private ReadOnly fileList As MediaListView
    ''' <summary>
    ''' showFilterPanel mirrors the filter column's visibility as set in UpdateConfiguration.
    ''' sourceFilesFiltered is True when a text search has dropped at least one source file;
    ''' GetSelectedSourceIndices uses it to decide whether selected indices need remapping.
    ''' </summary>
    Private showFilterPanel As Boolean, sourceFilesFiltered As Boolean = False
    ''' <summary>
    ''' Shades derived from the theme colour for separators, header background and unselected header
    ''' captions; the values are set in the constructor.
    ''' </summary>
    Private dimColor As Color, headerBg As Color, headerLowlightFg As Color, headerHighlightFg As Color

    ''' <summary>
    ''' Each sub-type menu is used two ways: as the dropdown of an item in the header context menu,
    ''' and as a popup shown directly under its grouping button.
    ''' </summary>
    Private artistTypeContextMenu As New CustomContextMenuStrip, artistTypeMenuItem As CustomToolStripMenuItem
    Private albumTypeContextMenu As New CustomContextMenuStrip, albumTypeMenuItem As CustomToolStripMenuItem
    Private genreTypeContextMenu As New CustomContextMenuStrip, genreTypeMenuItem As CustomToolStripMenuItem

    Private headerContextMenu As CustomContextMenuStrip
    ''' <summary>
    ''' Built lazily on the first click of source button 0; Dispose only disposes it if it exists.
    ''' </summary>
    Private libraryContextMenu As CustomContextMenuStrip
    Private musicMenuItem As CustomToolStripMenuItem, musicFiltersMenuItem As CustomToolStripMenuItem, audioBooksMenuItem As CustomToolStripMenuItem, radioMenuItem As CustomToolStripMenuItem, podcastsMenuItem As CustomToolStripMenuItem, inboxMenuItem As CustomToolStripMenuItem, playlistsMenuItem As CustomToolStripMenuItem

    Private musicBeeTextSize As Size = Size.Empty

    ''' <summary>
    ''' Translated captions with English fallbacks; the grouping and source ones are upper-cased for
    ''' the header buttons.
    ''' </summary>
    Private ReadOnly artistsText As String = Localisation.GetTranslation("Main.field.144", "Artists")
    Private ReadOnly albumsText As String = Localisation.GetTranslation("Main.msg.Albums2", "Albums")
    Private ReadOnly genresText As String = Localisation.GetTranslation("Main.field.143", "Genres")
    Private ReadOnly musicText As String = Localisation.Music
    Private ReadOnly audioBooksText As String = Localisation.Audiobooks
    Private ReadOnly radioText As String = Localisation.GetTranslation("Main.tree.RaSt", "Radio")
    Private ReadOnly podcastsText As String = Localisation.GetTranslation("Main.tree.Podcasts", "Podcasts")
    Private ReadOnly inboxText As String = Localisation.Inbox
    Private ReadOnly playlistsText As String = Localisation.Playlists
    Private ReadOnly nowPlayingText As String = Localisation.GetTranslation("Main.tree.NoPl", "Now Playing")
    Private ReadOnly playQueueText As String = Localisation.GetTranslation("NPA.ctl.PlayQueue", "Play Queue")

    ''' <summary>
    ''' These items and the file-list context menu are created on the first right press over the
    ''' list.
    ''' </summary>
    Private playNowMenuItem As CustomToolStripMenuItem, playNextMenuItem As CustomToolStripMenuItem, playLastMenuItem As CustomToolStripMenuItem
    Private skipMenuItem As CustomToolStripMenuItem, removeFromQueueMenuItem As CustomToolStripMenuItem, removeSeparator As ToolStripSeparator, removeMenuItem As CustomToolStripMenuItem
    Private fileListContextMenu As CustomContextMenuStrip
#End Region

#Region "Fields"
    ''' <summary>
    ''' Header captions by button index. SetView fills 0 and 1 from the active library and
    ''' now-playing types, 2 stays empty, and 3 to 6 are the upper-cased grouping captions.
    ''' </summary>
    Private buttonText() As String = {"", "", "", Me.artistsText.ToUpper, Me.albumsText.ToUpper, Me.genresText.ToUpper, Localisation.GetTranslation("Main.msg.Tracks", "Tracks").ToUpper}

    ''' <summary>
    ''' buttonSize holds indexes 0 to 6 and buttonBounds 0 to 11. Bounds 0–1 are the source buttons,
    ''' 3–6 the grouping buttons, 7–9 the window boxes and 11 the back icon. OnPaint recomputes them
    ''' every paint, and an Empty rectangle never hit-tests.
    ''' </summary>
    Private buttonSize(6) As Size, buttonBounds(11) As Rectangle
    ''' <summary>
    ''' Last pointer position in client coordinates. The far-off sentinel means no button counts as
    ''' hovered.
    ''' </summary>
    Private lastMousePos As New Point(Integer.MinValue, Integer.MinValue)

    ''' <summary>
    ''' Whole list for the current content type: library files, now-playing list, queue, or
    ''' placeholder items for podcast subscriptions and playlists.
    ''' </summary>
    Private sourceFiles As New List(Of MediaFile)
    ''' <summary>
    ''' sourceFiles (or the node-specific list) after the text search; the filter column's tag query
    ''' narrows this list further.
    ''' </summary>
    Private textSearchFilteredFiles As List(Of MediaFile)
    ''' <summary>
    ''' List actually loaded into the file list and counted in the header. GetSelectedSourceIndices
    ''' reads the selected rows from it.
    ''' </summary>
    Private finalFilteredFiles As List(Of MediaFile)
    ''' <summary>
    ''' Episodes of the selected subscription or files of the selected playlist. The text search
    ''' uses this list as its base when it is set, and SetSourceFiles clears it.
    ''' </summary>
    Private nodeSpecificSourceFiles As List(Of MediaFile)
    ''' <summary>
    ''' searchText follows the box; lastSearchText is the text of the last executed search.
    ''' filterValue is the tag value picked in the filter column.
    ''' </summary>
    Private searchText As String = Nothing, lastSearchText As String = Nothing, filterValue As String = Nothing
    ''' <summary>
    ''' Row to reselect after the file list loads; -1 selects the first row instead.
    ''' </summary>
    Private gotoSelectedIndex As Integer

#End Region

#Region "Construction"
    ''' <summary>
    ''' Only stores settings, builds the child controls and menus, and subscribes to PlayManager. No
    ''' data is loaded until CompleteInitialisation.
    ''' </summary>
    Public Sub New(ByVal containerId As PanelContainer, Optional ByVal initialContentType As ContentType = ContentType.None)
        Me.containerId = containerId
        Me.initialContentType = initialContentType
        ' The Now Playing assistant container always opens in Tracks grouping. Other containers
        ' turn a stored Now Playing content type into Music, so they open on the library.
        If containerId = PanelContainer.NowPlayingAssistant Then
            activeGroupingIndex = GroupingType.Tracks
        ElseIf Settings.PanelConfiguration.NowPlayingAssistant.ContentType = ContentType.NowPlaying Then
            Settings.PanelConfiguration.NowPlayingAssistant.ContentType = ContentType.Music
        End If

        activeNowPlayingType = ContentType.NowPlaying
        ' A stored Play Queue choice is never restored; it falls back to Now Playing.
        If Settings.PanelConfiguration.NowPlayingAssistant.ContentType = ContentType.PlayQueue Then
            Settings.PanelConfiguration.NowPlayingAssistant.ContentType = ContentType.NowPlaying
        End If

        ' All pipeline stages alias the same empty list until SetSourceFiles runs, so a paint
        ' before any load shows a count of zero.
        Me.textSearchFilteredFiles = Me.sourceFiles
        Me.finalFilteredFiles = Me.sourceFiles

        Me.Colors = Settings.CurrentTheme.Colors.FileListContent
        Me.TabStop = False
        MyBase.BackColor = Me.Colors.Default.BackColor
        Me.ForeColor = Me.Colors.Default.ForeColor

        ' Shades taken from the theme's default colour at the given factors.
        Me.dimColor = Me.Colors.Default(0.3)
        Me.headerBg = Me.Colors.Default(0.1)
        Me.headerLowlightFg = Me.Colors.Default(0.45)
        Me.headerHighlightFg = Me.Colors.Default(0.35)

        ' The images are Shared, so the Nothing check means only the first compact-player instance
        ' builds them.
        If containerId = PanelContainer.CompactPlayer AndAlso closeHighlightImage Is Nothing Then
            Dim imageResourceManager As New ImageResourceManager

            closeHighlightImage = ImagingHelper.RemapColors(imageResourceManager.GetScaledImage("CompactControlsClose"), Me.dimColor, False)
            minimiseHighlightImage = ImagingHelper.RemapColors(imageResourceManager.GetScaledImage("CompactControlsMinimise"), Me.dimColor, False)
            restoreHighlightImage = ImagingHelper.RemapColors(imageResourceManager.GetScaledImage("CompactControlsRestore"), Me.dimColor, False)

            ' The scaled source images are only needed to produce the remapped copies above, so
            ' the manager's resources are released at once.
            imageResourceManager.ReleaseAllResources()

            backImage = ImagingHelper.RemapColors(ImageGallery.BrowseBackOn(0), Me.headerLowlightFg, False)
            backHighlightImage = ImagingHelper.RemapColors(ImageGallery.BrowseBackOn(0), Me.headerHighlightFg, False)

            ImagingHelper.RemapColors(ImageGallery.CompactControlsBox, Me.headerLowlightFg, True)
        End If

        Me.searchBoxPrompt.Colors = Settings.CurrentTheme.Colors.Controls.InputControl
        Me.searchBoxPrompt.Colors.Default.ForeColor = Settings.CurrentTheme.Colors.Controls.InputControl.Default(0.45)
        ' The prompt is formatted with an empty argument, so it shows the generic wording without
        ' a source name.
        Me.searchBoxPrompt.Text = String.Format(Localisation.GetTranslation("NPA.msg.Search", "Search {0}"), "")
        Me.searchBoxPrompt.Font = Fonts.Italic
        Me.searchBoxPrompt.Initialise()
        AddHandler Me.searchBoxPrompt.Click, AddressOf Me.searchBoxPrompt_Click
        Me.searchBox.ShowBorders = False
        Me.searchBox.Initialise()

        Me.filter = New ThumbBrowserPanel(containerId)
        Me.filter.TabIndex = 1
        ' The filter column always uses small thumbnails and has no context menu of its own, so
        ' right-clicks there do not compete with the panel's menus.
        Me.filter.Settings.ForceSmallThumb = True
        Me.filter.Settings.DisableContextMenu = True

        AddHandler Me.filter.SelectedIndexChanged, AddressOf Me.filter_SelectedIndexChanged

        Me.fileList = New MediaListView(containerId, ControlClassId.Control)
        Me.fileList.AllowColumnReorder = False
        Me.fileList.AllowColumnSorting = True
        Me.fileList.AllowHeaderRightClick = False
        Me.fileList.RowColors = Settings.CurrentTheme.Colors.FileListContent
        Me.fileList.AlternateRowColors = Settings.CurrentTheme.Colors.FileListContent
        Me.fileList.ColumnPadding = ColumnPadding.Left
        Me.fileList.TabStop = True
        Me.fileList.TabIndex = 2
        ' Only the list-style groupings keep a header at this point; UpdateConfiguration sets
        ' HideHeader again from the grouping each time it runs.
        Select Case activeGroupingIndex
            Case GroupingType.Tracks, GroupingType.Playlists, GroupingType.Radio, GroupingType.NowPlaying, GroupingType.PlayQueue
            Case Else
                Me.fileList.ShowHeader = False
        End Select

        Me.fileList.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.fileList.AutoFit = True

        ' Each item's tag carries the ThumbType that artistTypeMenuItem_Click copies into
        ' thumbArtistSubType.
        Me.artistTypeContextMenu.Items.AddRange(New ToolStripItem() _
        {
            New CustomToolStripMenuItem(Fields.GetDisplayTitle(TagCode.Artist), AddressOf Me.artistTypeMenuItem_Click, ThumbType.Artist),
            New CustomToolStripMenuItem(Fields.GetDisplayTitle(TagCode.AlbumArtist), AddressOf Me.artistTypeMenuItem_Click, ThumbType.AlbumArtist),
            New CustomToolStripMenuItem(Fields.GetDisplayTitle(TagCode.Composer), AddressOf Me.artistTypeMenuItem_Click, ThumbType.Composer)
        })

        AddHandler Me.artistTypeContextMenu.Opening, AddressOf Me.artistTypeContextMenu_Opening
        Me.artistTypeMenuItem = New CustomToolStripMenuItem(Me.artistsText)
        Me.artistTypeMenuItem.DropDown = Me.artistTypeContextMenu

        Me.artistTypeContextMenu.Items(0).Tag = ThumbType.Artist
        Me.artistTypeContextMenu.Items(1).Tag = ThumbType.AlbumArtist
        Me.artistTypeContextMenu.Items(2).Tag = ThumbType.Composer

        ' The album menu has a single item; its opening handler marks it and reapplies the Albums
        ' grouping.
        Me.albumTypeContextMenu.Items.Add(New CustomToolStripMenuItem(Fields.GetDisplayTitle(TagCode.Album), AddressOf Me.albumTypeMenuItem_Click, ThumbType.Album))
        AddHandler Me.albumTypeContextMenu.Opening, AddressOf Me.albumTypeContextMenu_Opening

        Me.albumTypeMenuItem = New CustomToolStripMenuItem(Me.albumsText)
        Me.albumTypeMenuItem.DropDown = Me.albumTypeContextMenu

        Me.genreTypeMenuItem = New CustomToolStripMenuItem(Fields.GetDisplayTitle(TagCode.Genre), AddressOf Me.genreTypeMenuItem_Click)
        Me.genreTypeContextMenu.Items.AddRange(New ToolStripItem() _
        {
            New CustomToolStripMenuItem(Fields.GetDisplayTitle(TagCode.Genre), AddressOf Me.genreTypeMenuItem_Click, ThumbType.Genre),
            New CustomToolStripMenuItem(Fields.GetDisplayTitle(TagCode.GenreCategory), AddressOf Me.genreTypeMenuItem_Click, ThumbType.GenreCategory),
            New CustomToolStripMenuItem(Fields.GetDisplayTitle(TagCode.Grouping), AddressOf Me.genreTypeMenuItem_Click, ThumbType.Grouping)
        })
        AddHandler Me.genreTypeContextMenu.Opening, AddressOf Me.genreTypeContextMenu_Opening

        Me.genreTypeMenuItem = New CustomToolStripMenuItem(Me.genresText)
        Me.genreTypeMenuItem.DropDown = Me.genreTypeContextMenu

        Me.genreTypeContextMenu.Items(0).Tag = ThumbType.Genre
        Me.genreTypeContextMenu.Items(1).Tag = ThumbType.GenreCategory
        Me.genreTypeContextMenu.Items(2).Tag = ThumbType.Grouping

        ' This menu combines the three sub-type menus as submenus. ContextMenuStrip_Opening
        ' cancels it, or hides its items, for content types without groupings.
        Me.headerContextMenu = New CustomContextMenuStrip
        Me.headerContextMenu.Items.AddRange(New ToolStripItem() {Me.artistTypeMenuItem, Me.albumTypeMenuItem, Me.genreTypeMenuItem})
        Me.ContextMenuStrip = Me.headerContextMenu

        ' Grouping captions never change, so they are measured once here with the bold font, which
        ' fits whether the button is drawn active or not.
        For x As Integer = 3 To 6
            Me.buttonSize(x) = TextRendering.MeasureText(Me.buttonText(x), Fonts.Bold)
        Next

        AddHandler Me.headerContextMenu.Opening, AddressOf Me.ContextMenuStrip_Opening

        AddHandler Me.searchBox.KeyDown, AddressOf Me.searchBox_KeyDown
        AddHandler Me.searchBox.TextChanged, AddressOf Me.searchBox_TextChanged
        AddHandler Me.fileList.ColumnSortOrderChanged, AddressOf Me.fileList_ColumnSortOrderChanged
        ' The file list shares the search box's key handler, so Escape, Down and Enter act the
        ' same in both; Delete checks the sender and acts only for the list.
        AddHandler Me.fileList.KeyDown, AddressOf Me.searchBox_KeyDown
        AddHandler Me.fileList.MouseDown, AddressOf Me.fileList_MouseDown

        ' PlayManager's events are shared, and Dispose removes these handlers. The handlers also
        ' check IsDisposed before doing any work.
        AddHandler PlayManager.PlaylistQueueChanged, AddressOf Me.PlayManager_PlaylistQueueChanged
        AddHandler PlayManager.PlaylistChanged, AddressOf Me.PlayManager_PlaylistChanged
        AddHandler PlayManager.PlayStarted, AddressOf Me.PlayManager_PlayStarted

        ' 300 ms between the last keystroke and the search.
        Me.searchTimer.Interval = 300
        AddHandler searchTimer.Tick, AddressOf searchTimer_Tick
    End Sub
    ''' <summary>
    ''' Detaches from PlayManager and disposes the timer and any menus that were created, then
    ''' always runs the base disposal in Finally.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            RemoveHandler PlayManager.PlaylistChanged, AddressOf Me.PlayManager_PlaylistChanged
            RemoveHandler PlayManager.PlaylistQueueChanged, AddressOf Me.PlayManager_PlaylistQueueChanged
            RemoveHandler PlayManager.PlayStarted, AddressOf Me.PlayManager_PlayStarted


            Me.searchTimer.Dispose()

            ' These menus are built lazily and may still be Nothing.
            If Not Me.headerContextMenu Is Nothing Then
                Me.headerContextMenu.Dispose()
            End If
            If Not Me.libraryContextMenu Is Nothing Then
                Me.libraryContextMenu.Dispose()
            End If
            If Not Me.fileListContextMenu Is Nothing Then
                Me.fileListContextMenu.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ''' <summary>
    ''' Must be called once after construction, in this order. SelectActiveNode sets the Shared view
    ''' state and layout, including showFilterPanel, and SetSourceFiles relies on both to load the
    ''' right data.
    ''' </summary>
    Public Sub CompleteInitialisation(ByVal parent As MusicBee.Controls.Form)
        Me.searchBox.Focus()
        Me.SelectActiveNode(If(Me.initialContentType <> ContentType.None, Me.initialContentType, Settings.PanelConfiguration.NowPlayingAssistant.ContentType))
        Me.SetSourceFiles()
    End Sub
    ''' <summary>
    ''' Rebuilds the child controls' configuration from the Shared view state. It re-runs SetView,
    ''' then sets columns, sort, drop permission, filter visibility, grouping field and column
    ''' widths, and adds the child controls on the first call. It loads no files; callers follow
    ''' with SetSourceFiles or a reload.
    ''' </summary>
    Public Overrides Sub UpdateConfiguration(Optional ByVal reset As Boolean = False)
        Me.SetView(If(Me.initialContentType <> ContentType.None, Me.initialContentType, Settings.PanelConfiguration.NowPlayingAssistant.ContentType))

        Me.filter.UpdateConfiguration(reset)

        Me.fileList.Settings.ContentLocation = New ContentLocation(activeContentType)
        Me.fileList.Settings.ListType = MediaListType.TrackDetail
        Me.fileList.Settings.TrackDetailLayout = Settings.LayoutConfiguration.TrackDetailLayout

        ' Column 0 is always the track number. Columns 1 to 4 (1 to 5 for playlists) depend on the
        ' content type, and the width code below addresses them only by position.
        Dim columnCodes As New List(Of Field) From {Fields.GetValue(TagCode.TrackNo)}

        ' Flat lists (Tracks grouping, podcasts, playlists) show Artist and plain Title. Grouped
        ' library views show Album Artist and the combined track-and-title instead.
        Dim displayArtistAlbum As Boolean = activeGroupingIndex = GroupingType.Tracks OrElse activeContentType = ContentType.Podcast OrElse activeContentType = ContentType.Playlist
        Select Case activeContentType
            Case ContentType.Radio
                columnCodes.Add(Fields.GetValue(TagCode.FileName))
                columnCodes.Add(Fields.GetValue(TagCode.FileUrl))
                columnCodes.Add(Fields.GetValue(TagCode.Comment))
                columnCodes.Add(Fields.GetValue(TagCode.FileBitrate))

            Case ContentType.Podcast
                columnCodes.Add(Fields.GetValue(TagCode.EpisodeDate))
                columnCodes.Add(Fields.GetValue(TagCode.PodcastCastTime))
                columnCodes.Add(Fields.GetValue(TagCode.FileName))
                columnCodes.Add(Fields.GetValue(TagCode.FileDuration))

            Case ContentType.NowPlaying
                columnCodes.Add(Fields.GetValue(TagCode.FilePath))
                columnCodes.Add(Fields.GetValue(TagCode.FileName))
                columnCodes.Add(Fields.GetValue(TagCode.FileTagVersion))
                columnCodes.Add(Fields.GetValue(TagCode.FileDuration))

            Case Else
                If activeContentType = ContentType.Playlist Then
                    columnCodes.Add(Fields.GetValue(TagCode.FilePath))
                End If
                columnCodes.Add(Fields.GetValue(If(displayArtistAlbum, TagCode.Artist, TagCode.AlbumArtist)))
                columnCodes.Add(Fields.GetValue(TagCode.Album))
                columnCodes.Add(Fields.GetValue(If(displayArtistAlbum, TagCode.Title, TagCode.TrackAndTitle)))
                columnCodes.Add(Fields.GetValue(TagCode.FileDuration))
        End Select

        Me.fileList.Settings.Fields = columnCodes.ToArray

        If (activeGroupingIndex >= GroupingType.Artists AndAlso activeGroupingIndex <= GroupingType.Genres) OrElse activeGroupingIndex = GroupingType.Playlists OrElse (activeGroupingIndex >= GroupingType.NowPlaying AndAlso activeGroupingIndex <= GroupingType.PlayQueue) Then
            ' Artists, Albums, Genres, Playlists, NowPlaying or PlayQueue
            Me.fileList.Settings.SortColumns = New ColumnSortOrder() {}
        Else
            ' Tracks, Radio, Podcasts
            Me.fileList.Settings.SortColumns = Settings.PanelConfiguration.NowPlayingAssistant.SortColumns.ToArray

            ' If the stored sort value is empty
            If Me.fileList.Settings.SortColumns.Length = 0 Then
                Me.fileList.Settings.SortColumns = {New ColumnSortOrder(1, SortOrder.Ascending)}
            End If
        End If

        ' Drops into the list are allowed only for Now Playing and Play Queue.
        Me.fileList.AllowDrop = False
        Select Case activeContentType
            Case ContentType.NowPlaying, ContentType.PlayQueue
                Me.fileList.AllowDrop = True
        End Select

        ' The flat views hide the filter column and show the list header. Views with a filter
        ' column hide the header, except Playlists.
        Select Case activeGroupingIndex
            Case GroupingType.Tracks, GroupingType.Radio, GroupingType.NowPlaying, GroupingType.PlayQueue
                Me.showFilterPanel = False
                Me.fileList.Settings.HideHeader = False
                Me.filter.Visible = False
            Case Else
                Me.filter.Visible = True
                Me.showFilterPanel = True
                Me.fileList.Settings.HideHeader = activeGroupingIndex <> GroupingType.Playlists
        End Select

        ' Artists and Albums group rows by album and year, Genres by album artist, and every other
        ' view is ungrouped.
        Select Case activeGroupingIndex
            Case GroupingType.Artists
                Me.fileList.Settings.GroupingField = TagCode.AlbumAndYear
            Case GroupingType.Albums
                Me.fileList.Settings.GroupingField = TagCode.AlbumAndYear
            Case GroupingType.Genres
                Me.fileList.Settings.GroupingField = TagCode.AlbumArtist
            Case Else
                Me.fileList.Settings.GroupingField = TagCode.None
        End Select

        Me.fileList.UpdateConfiguration(False)

        ' Columns 1 and 2 start with zero minimum and maximum width, so they stay hidden unless
        ' the grouping below widens them. In Artists grouping, for example, columns 1 and 2 are
        ' Album Artist and Album; both stay at zero width and the AlbumAndYear group rows carry
        ' the album instead.
        Dim column1 As MusicBee.Controls.ListView.ColumnHeader = Me.fileList.Columns(1)
        column1.MinimumWidth = 0
        column1.MaximumWidth = 0

        Dim column2 As MusicBee.Controls.ListView.ColumnHeader = Me.fileList.Columns(2)
        column2.MinimumWidth = 0
        column2.MaximumWidth = 0

        ' Column 3 defaults to 120 and column 4 to 34; the grouping cases below override these.
        Dim column3 As MusicBee.Controls.ListView.ColumnHeader = Me.fileList.Columns(3)
        column3.MaximumWidth = Integer.MaxValue
        column3.Width = 120
        column3.UnconstrainedWidth = 120

        Dim column4 As MusicBee.Controls.ListView.ColumnHeader = Me.fileList.Columns(4)
        column4.Width = 34
        column4.UnconstrainedWidth = 34

        Select Case activeGroupingIndex
            ' Genres groups rows by album artist, so column 1 stays hidden and the Album column in
            ' slot 2 is shown 60 wide.
            Case GroupingType.Genres
                column1.UnconstrainedWidth = 0
                column2.MaximumWidth = Integer.MaxValue
                column2.UnconstrainedWidth = 60
                column2.Width = 60

            Case GroupingType.Podcasts
                column1.MaximumWidth = Integer.MaxValue
                column1.UnconstrainedWidth = 35
                column1.MinimumWidth = 50
                column1.Width = 35

            Case GroupingType.Radio
                column1.MaximumWidth = Integer.MaxValue
                column1.UnconstrainedWidth = 150
                column1.Width = 150

                column2.MaximumWidth = Integer.MaxValue
                column2.UnconstrainedWidth = 70
                column2.Width = 70

                column3.UnconstrainedWidth = 30
                column3.Width = 30

            Case GroupingType.Playlists, GroupingType.Tracks
                column1.MaximumWidth = Integer.MaxValue
                column1.UnconstrainedWidth = 100
                column1.Width = 100

                column2.MaximumWidth = Integer.MaxValue
                column2.UnconstrainedWidth = 80
                column2.Width = 80

                column3.UnconstrainedWidth = 100
                column3.Width = 100

            Case GroupingType.NowPlaying, GroupingType.PlayQueue
                column2.MaximumWidth = Integer.MaxValue
                column2.UnconstrainedWidth = 120
                column2.Width = 120

                column3.MaximumWidth = Integer.MaxValue
                column3.UnconstrainedWidth = 100
                column3.Width = 100

                column4.UnconstrainedWidth = 30
                column4.Width = 30

                ' The rank column width is sized from the number of source files.
                Me.fileList.SetRankingColumnWidth(Me.sourceFiles.Count, True)
        End Select

        ' Child controls are added only on the first call, while Controls is still empty; later
        ' calls only re-lay them out. The prompt label comes before the search box in the
        ' collection, so it sits above the box in z-order.
        If Me.Controls.Count = 0 Then
            Me.searchBox.Initialise()
            Me.searchBoxPrompt.Initialise()
            Me.filter.Initialise()

            Me.Controls.AddRange(New System.Windows.Forms.Control() _
            {
                Me.searchBoxPrompt, Me.searchBox,
                Me.filter,
                Me.fileList
            })

        Else
            Me.RefitControls()
            Me.fileList.FitColumns()
        End If
    End Sub
    ''' <summary>
    ''' Turns a content type into the Shared view state and the filter column's display field, then
    ''' refreshes the two source-button captions and their sizes. It only changes state;
    ''' UpdateConfiguration applies it to the controls.
    ''' </summary>
    Private Sub SetView(ByVal node As ContentType)
        ' Defaults to the library side; the Now Playing and Play Queue branches set 1.
        activeSourceIndex = 0
        ' Only Now Playing ranks rows by their position in the list.
        Me.fileList.Settings.RankUsingPosition = False

        Select Case node
            Case ContentType.Podcast
                activeContentType = ContentType.Podcast
                activeGroupItemType = ItemType.Subscription
                activeGroupingIndex = GroupingType.Podcasts
                activeGroupThumbType = ThumbType.Podcast
                Me.filter.Settings.DisplayField = TagCode.PodcastSubscription

            Case ContentType.Radio
                activeContentType = ContentType.Radio
                activeGroupItemType = ItemType.Item
                activeGroupingIndex = GroupingType.Radio

            Case ContentType.Playlist
                activeContentType = ContentType.Playlist
                activeGroupItemType = ItemType.Item
                activeGroupingIndex = GroupingType.Playlists
                activeGroupThumbType = ThumbType.Playlist
                Me.filter.Settings.DisplayField = TagCode.Playlists

            Case ContentType.NowPlaying
                activeSourceIndex = 1
                activeContentType = ContentType.NowPlaying
                activeGroupItemType = ItemType.Track
                activeGroupingIndex = GroupingType.NowPlaying
                Me.fileList.Settings.RankUsingPosition = True

            Case ContentType.PlayQueue
                activeSourceIndex = 1
                activeContentType = ContentType.PlayQueue
                activeGroupItemType = ItemType.Track
                activeGroupingIndex = GroupingType.PlayQueue

            Case Else
                ' Coming back from a non-library view drops to Tracks. An existing Artists,
                ' Albums, Genres or Tracks grouping is kept.
                Select Case activeGroupingIndex
                    Case GroupingType.Playlists, GroupingType.Radio, GroupingType.Podcasts, GroupingType.NowPlaying, GroupingType.PlayQueue
                        activeGroupingIndex = GroupingType.Tracks
                End Select

                ' The chosen sub-type picks the tag shown in the filter column, e.g.
                ' thumbGenreSubType Grouping lists Grouping values.
                Select Case activeGroupingIndex
                    Case GroupingType.Artists
                        Select Case thumbArtistSubType
                            Case ThumbType.AlbumArtist
                                Me.filter.Settings.DisplayField = TagCode.AlbumArtist
                            Case ThumbType.Composer
                                Me.filter.Settings.DisplayField = TagCode.Composer
                            Case Else
                                Me.filter.Settings.DisplayField = TagCode.Artist
                        End Select

                    Case GroupingType.Albums
                        Me.filter.Settings.DisplayField = TagCode.Album

                    Case GroupingType.Genres
                        Select Case thumbGenreSubType
                            Case ThumbType.GenreCategory
                                Me.filter.Settings.DisplayField = TagCode.GenreCategory
                            Case ThumbType.Grouping
                                Me.filter.Settings.DisplayField = TagCode.Grouping
                            Case Else
                                Me.filter.Settings.DisplayField = TagCode.Genre
                        End Select
                End Select

                ' AudioBooks and Inbox keep their own type. Every other value reaching this
                ' branch, including None, becomes Music.
                Select Case node
                    Case ContentType.AudioBooks
                        activeContentType = ContentType.AudioBooks

                    Case ContentType.Inbox
                        activeContentType = ContentType.Inbox

                    Case Else
                        activeContentType = ContentType.Music
                End Select
        End Select

        ' Records the choice for its side, so the other side's button keeps its last caption.
        Select Case activeContentType
            Case ContentType.NowPlaying, ContentType.PlayQueue
                activeNowPlayingType = activeContentType

            Case Else
                activeLibraryType = activeContentType
        End Select

        ' Button 0 shows the last library type chosen, which may be Podcast, Radio or Playlist
        ' from the branches above.
        Select Case activeLibraryType
            Case ContentType.Music
                Me.buttonText(0) = Me.musicText.ToUpper
            Case ContentType.AudioBooks
                Me.buttonText(0) = Me.audioBooksText.ToUpper
            Case ContentType.Podcast
                Me.buttonText(0) = Me.podcastsText.ToUpper
            Case ContentType.Radio
                Me.buttonText(0) = Me.radioText.ToUpper
            Case ContentType.Inbox
                Me.buttonText(0) = Me.inboxText.ToUpper
            Case ContentType.Playlist
                Me.buttonText(0) = Me.playlistsText.ToUpper
        End Select

        Select Case activeNowPlayingType
            Case ContentType.PlayQueue
                Me.buttonText(1) = Me.playQueueText.ToUpper
            Case Else
                Me.buttonText(1) = Me.nowPlayingText.ToUpper
        End Select

        ' Measured with the big bold font, so the rectangle fits whether the caption is drawn bold
        ' (active) or regular.
        For b As Integer = 0 To 1
            Me.buttonSize(b) = TextRendering.MeasureText(Me.buttonText(b), Fonts.BigBold)
        Next
    End Sub

    ''' <summary>
    ''' Fetches the source list for the active content type and resets every later pipeline stage to
    ''' it. It then starts loading the filter column (when shown) and the file list, which call back
    ''' FilterPanelLoadCompleted and FileListLoadCompleted. selectedIndex is kept for
    ''' FileListLoadCompleted to reselect; -1 selects the first row.
    ''' </summary>
    Private Sub SetSourceFiles(Optional ByVal selectedIndex As Integer = -1)
        Me.gotoSelectedIndex = selectedIndex

        Select Case activeContentType
            Case ContentType.Music
                ' Music files honour the active smart-playlist filter; Nothing returns the
                ' unfiltered music.
                Me.sourceFiles = Library.GetMusicFiles(activeFilter, True)
            Case ContentType.AudioBooks, ContentType.Radio, ContentType.Inbox
                Me.sourceFiles = Library.GetFiles(ContentLocation.GetMediaCategory(activeContentType), True)
            Case ContentType.NowPlaying
                Me.sourceFiles = PlayManager.NowPlayingList
            Case ContentType.PlayQueue
                Me.sourceFiles = PlayManager.GetQueuedFiles()
            ' Subscriptions and playlists become placeholder MediaFile items carrying only a title
            ' and subscription id, or a playlist name, so the filter column can list them. Their
            ' real files load when an entry is selected there.
            Case ContentType.Podcast
                Me.sourceFiles = New List(Of MediaFile)
                For Each subscription As Subscription In SubscriptionManager.GetSubscriptions
                    Dim file As New MediaFile
                    file(TagCode.Title) = subscription.Name
                    file(TagCode.PodcastSubscription) = subscription.SubscriptionId.ToString
                    Me.sourceFiles.Add(file)
                Next
                ' Sorted with a FileName comparer before being handed to the filter column.
                Me.sourceFiles.Sort(New MediaFileComparer(TagCode.FileName))

            Case ContentType.Playlist
                Me.sourceFiles = New List(Of MediaFile)
                For Each pl As PlaylistInfo In Library.Playlists.GetPlaylists
                    ' Radio playlists are left out of the playlist view.
                    If Not TypeOf pl Is RadioPlaylist Then
                        Dim file As New MediaFile
                        file(TagCode.Playlists) = pl.ToString
                        Me.sourceFiles.Add(file)
                    End If
                Next

        End Select
        Me.filterValue = Nothing
        Me.textSearchFilteredFiles = Me.sourceFiles
        Me.finalFilteredFiles = Me.sourceFiles
        Me.nodeSpecificSourceFiles = Nothing
        If Me.showFilterPanel Then
            Me.filter.LoadFiles(Me.sourceFiles, AddressOf Me.FilterPanelLoadCompleted)
        End If
        ' For podcasts and playlists the file list is not loaded here. It is filled by
        ' filter_SelectedIndexChanged once an entry in the filter column is selected.
        Select Case activeContentType
            Case ContentType.Podcast, ContentType.Playlist
            Case Else
                Me.sourceFilesFiltered = False
                Me.fileList.LoadFiles(Me.sourceFiles, False, False, Nothing, AddressOf Me.FileListLoadCompleted)
        End Select
    End Sub
    ''' <summary>
    ''' Selects the first row when the list has any. In Now Playing with an empty search box it then
    ''' moves to the playing track through GotoCurrentTrack.
    ''' </summary>
    Private Sub SelectFirstFile()
        If Me.fileList.ItemCount > 0 Then
            Me.fileList.SelectedIndex = 0

            If activeGroupingIndex = GroupingType.PlayQueue AndAlso Me.fileList.ItemCount = 0 Then
            ElseIf activeGroupingIndex = GroupingType.NowPlaying AndAlso Me.searchBox.Text.Length = 0 Then
                Me.GotoCurrentTrack()
            End If
        End If
    End Sub
    Private Sub GotoCurrentTrack()
        Me.fileList.GotoPlayingTrack()
    End Sub
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Reports True when any child has focus, since the panel itself has TabStop False.
    ''' </summary>
    Public Overrides ReadOnly Property Focused As Boolean
        Get
            Return Me.filter.Focused OrElse Me.searchBox.Focused OrElse Me.fileList.Focused
        End Get
    End Property
    Public Function GetSelectedIndices(ByVal indexType As SelectedIndexType) As Integer()
        Return Me.fileList.GetSelectedIndices(indexType)
    End Function
    ''' <summary>
    ''' Answers host requests for files through the file list's IMediaFileGrid interface.
    ''' SelectedOrDisplayedFiles falls back to all displayed files when nothing is selected. The
    ''' list and its content origin are always returned through the ByRef parameters, and the result
    ''' is True only when at least one file came back.
    ''' </summary>
    Public Function TryGetFiles(ByVal mode As FileSelectMode, ByRef parentControl As IMediaFileGrid, ByRef origin As ContentLocation, ByRef files As ItemList(Of MediaFile)) As Boolean
        With CType(Me.fileList, IMediaFileGrid)
            Select Case mode
                Case FileSelectMode.SelectedFilesEditing : files = .GetSelectedFilesForEditing()
                Case FileSelectMode.SelectedFilesPlayNow : files = .GetSelectedFilesForPlayback(PlayAction.PlayNow)
                Case FileSelectMode.DisplayedFiles : files = .GetDisplayedFiles()
                Case FileSelectMode.SelectedOrDisplayedFiles
                    Dim selectedFiles As ItemList(Of MediaFile) = .GetSelectedFiles()
                    If selectedFiles.Count > 0 Then
                        files = selectedFiles
                    Else
                        files = .GetDisplayedFiles()
                    End If
                Case Else : files = .GetSelectedFiles()
            End Select
            origin = fileList.ContentOrigin
            parentControl = fileList
            Return (files IsNot Nothing AndAlso files.Count > 0)
        End With
    End Function
#End Region

#Region "Drawing Code"
    Protected Overrides Sub OnLayoutSizeChanged()
        Me.RefitControls()
        Me.Invalidate()
    End Sub
    ''' <summary>
    ''' Lays out the search box, filter column and file list from the panel size. Worked example
    ''' where the scaling helpers return their input: Width 600 gives searchRestriction 290, which
    ''' is above 250, so the box is 244 − 20 = 224 wide. Width 400 gives 190, below 450, so 190 − 6
    ''' − 25 − 20 = 139.
    ''' </summary>
    Private Sub RefitControls()
        Dim searchRestriction As Integer = Me.Width \ 2 - Display.DpiScaledPx(10)
        ' The box sits lower in the compact player with its caption bar hidden, leaving the top
        ' strip for the window boxes drawn in OnPaint.
        Dim searchBounds As Rectangle = New Rectangle(Display.DpiScaledPx(10), If(containerId = PanelContainer.CompactPlayer AndAlso Settings.PanelConfiguration.CompactPlayer.EffectiveHideCaptionBar, Display.DpiScaledPx(26), Display.DpiScaledPx(7)), If(searchRestriction > Display.GetDpiScaledWidth(250), Display.GetDpiScaledWidth(244), If(Me.Width < Display.GetDpiScaledWidth(450), searchRestriction - Display.DpiScaledPx(6) - ((Display.GetDpiScaledWidth(450) - Me.Width) \ 2), searchRestriction - Display.DpiScaledPx(6))) - Display.DpiScaledPx(20), Display.DefaultFontHeight + Display.DpiScaledPx(3))
        ' The prompt label is moved with the box only when the box bounds actually change.
        If Me.searchBox.Bounds <> searchBounds Then
            Me.searchBox.Bounds = searchBounds

            If Not Me.searchBoxPrompt Is Nothing Then
                Me.searchBoxPrompt.Location = New Point(Me.searchBox.Left + 3, Me.searchBox.Top + 2)
            End If
        End If

        ' The list area starts below the search box, the grouping-button row and the count line.
        Dim displayBottom As Integer = Me.searchBox.Bottom + Display.DpiScaledPx(18) + Me.buttonSize(3).Height + Display.DefaultFontHeight + Display.DpiScaledPx(4)

        ' Width of the filter column: a third of the panel for playlists, 40% for podcasts and
        ' half otherwise, each less 10 and capped at 300 scaled. For example, Width 900 in
        ' Playlists gives 290, so the list starts at 310 and is 900 − 310 − 4 = 586 wide.
        Dim displayRestriction As Integer = If(activeGroupingIndex = GroupingType.Playlists, _
                                         Me.Width \ 3 - Display.DpiScaledPx(10), _
                                         If(activeGroupingIndex = GroupingType.Podcasts, _
                                            Me.Width * 40 \ 100 - Display.DpiScaledPx(10), _
                                            Me.Width \ 2 - Display.DpiScaledPx(10)))

        If displayRestriction > Display.GetDpiScaledWidth(300) Then
            displayRestriction = Display.GetDpiScaledWidth(300)
        End If
        searchBounds = New Rectangle(Display.DpiScaledPx(10), displayBottom, displayRestriction, Me.Height - displayBottom - Display.DpiScaledPx(15))
        If containerId = PanelContainer.NowPlayingAssistant Then
            searchBounds.Height += Display.DpiScaledPx(10)
        End If

        ' Flat views give the list the full width and leave the hidden filter column's bounds
        ' unchanged.
        Select Case activeGroupingIndex
            Case GroupingType.Tracks, GroupingType.Radio, GroupingType.PlayQueue, GroupingType.NowPlaying
                searchBounds = New Rectangle(0, displayBottom, Me.Width, searchBounds.Height)
            Case Else
                If searchBounds <> Me.filter.Bounds Then
                    Me.filter.Bounds = searchBounds
                End If

                searchBounds.X = displayRestriction + Display.DpiScaledPx(20)
                searchBounds.Width = Me.Width - searchBounds.X - Display.DpiScaledPx(4)
        End Select

        If Me.fileList.Bounds <> searchBounds Then
            Me.fileList.Bounds = searchBounds
        End If
    End Sub
    ''' <summary>
    ''' Icon-sized square just right of the search box, inside the 20-pixel strip painted beside it
    ''' and centred vertically. It holds the clear-search cross.
    ''' </summary>
    Private ReadOnly Property ResetSearchBounds As Rectangle
        Get
            Return New Rectangle(Me.searchBox.Right + Display.DpiScaledPx(3), Me.searchBox.Top + ((Me.searchBox.Height - Display.IconSize) \ 2), Display.IconSize, Display.IconSize)
        End Get
    End Property
    ''' <summary>
    ''' Row for the item and track counts below the grouping buttons. It is invalidated after loads
    ''' and searches so the counts repaint.
    ''' </summary>
    Private ReadOnly Property TrackCountBounds As Rectangle
        Get
            Return New Rectangle(Display.DpiScaledPx(8), Me.searchBox.Bottom + Display.DpiScaledPx(8) + Me.buttonSize(3).Height + Display.DpiScaledPx(10), Me.Width, Display.DefaultFontHeight)
        End Get
    End Property
    ''' <summary>
    ''' Draws the whole header into an off-screen bitmap through the drawing buffer. As it draws, it
    ''' stores each button rectangle in buttonBounds, so the mouse handlers always hit-test against
    ''' the layout of the last paint.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim renderer As New Win32.BitmapGraphicHandler(Sub(g As Graphics)
                                                           g.Clear(Me.Colors.Default.BackColor)
                                                           Using headerBgBrush As New SolidBrush(Me.headerBg)
                                                               ' The header band covers the search box plus one
                                                               ' text line of padding below it.
                                                               g.FillRectangle(headerBgBrush, New Rectangle(0, 0, Me.Width, Me.searchBox.Bottom + Display.DpiScaledPx(8) + Display.DefaultFontHeight + Display.DpiScaledPx(5)))
                                                           End Using

                                                           Dim drawPoint As Point

                                                           Me.buttonBounds(10) = Rectangle.Empty
                                                           ' Window boxes exist only in the compact player with
                                                           ' its caption bar hidden. Otherwise their bounds are
                                                           ' cleared so clicks cannot reach them.
                                                           If Me.containerId <> PanelContainer.CompactPlayer OrElse (Not Settings.PanelConfiguration.CompactPlayer.EffectiveHideCaptionBar) Then
                                                               Me.buttonBounds(7) = Rectangle.Empty
                                                               Me.buttonBounds(8) = Rectangle.Empty
                                                               Me.buttonBounds(9) = Rectangle.Empty
                                                           Else
                                                               drawPoint = New Point(Me.Width - ImageGallery.CompactControlsBox.Width - Display.DpiScaledPx(8), Display.DpiScaledPx(4))

                                                               g.DrawImage(ImageGallery.CompactControlsBox, drawPoint)

                                                               ' Three hit rectangles are laid over the box image
                                                               ' at 17- and 20-pixel scaled steps, with slightly
                                                               ' different widths. A hovered one gets its highlight
                                                               ' image drawn on top.
                                                               Dim boxButtonWidth As Integer = Display.DpiScaledPx(12)
                                                               Me.buttonBounds(7) = New Rectangle(drawPoint, New Size(boxButtonWidth - 1, boxButtonWidth))
                                                               drawPoint.X = drawPoint.X + Display.DpiScaledPx(17)
                                                               Me.buttonBounds(8) = New Rectangle(drawPoint, New Size(boxButtonWidth + 1, boxButtonWidth))
                                                               drawPoint.X = drawPoint.X + Display.DpiScaledPx(20)
                                                               Me.buttonBounds(9) = New Rectangle(drawPoint, New Size(boxButtonWidth - 2, boxButtonWidth))

                                                               If Me.buttonBounds(7).Contains(Me.lastMousePos) Then
                                                                   g.DrawImage(minimiseHighlightImage, Me.buttonBounds(7).Location)
                                                               End If
                                                               If Me.buttonBounds(8).Contains(Me.lastMousePos) Then
                                                                   g.DrawImage(restoreHighlightImage, Me.buttonBounds(8).Location)
                                                               End If
                                                               If Me.buttonBounds(9).Contains(Me.lastMousePos) Then
                                                                   g.DrawImage(closeHighlightImage, Me.buttonBounds(9).Location)
                                                               End If
                                                           End If

                                                           Dim searchBounds As Rectangle = Me.searchBox.Bounds
                                                           ' The strip right of the search box is filled and
                                                           ' framed with the box, so the clear cross appears to
                                                           ' sit inside the input field.
                                                           Settings.CurrentTheme.Colors.Controls.InputControl.Default.FillRectangle(g, New Rectangle(searchBounds.Right, searchBounds.Top, Display.DpiScaledPx(20), searchBounds.Height))
                                                           Settings.CurrentTheme.Colors.Controls.InputControl.Default.DrawRectangle(g, ColorComponent.Background, New Rectangle(searchBounds.X - 1, searchBounds.Y - 1, searchBounds.Width + Display.DpiScaledPx(20) + 1, searchBounds.Height + 1))

                                                           If Me.searchBox.Text.Length > 0 Then
                                                               ImageGenerator.DrawCross(g, Me.ResetSearchBounds.Location, Settings.CurrentTheme.Colors.Controls.InputControl.Default.ForeColor, False)
                                                           End If

                                                           Using p As New Pen(ColorElement.GetBrightnessAdjustedColor(Me.Colors.Default.BackColor, 0.25F))
                                                               g.DrawRectangle(p, searchBounds.X - 2, searchBounds.Y - 2, searchBounds.Width + Display.DpiScaledPx(20) + 3, searchBounds.Height + 3)
                                                           End Using

                                                           If activeGroupingIndex <> GroupingType.Tracks Then
                                                               Using pen As New Pen(Me.dimColor)
                                                                   g.DrawLine(pen, Me.filter.Right, Me.filter.Top, Me.filter.Right, Me.filter.Bottom)
                                                               End Using
                                                           End If

                                                           ' Source buttons are laid out right to left from 6
                                                           ' px inside the right edge. In the compact player
                                                           ' the back icon takes the rightmost slot first.
                                                           Dim location As New Point(Me.Width - Display.DpiScaledPx(6), Me.searchBox.Top - 1)
                                                           If Me.containerId = PanelContainer.CompactPlayer Then
                                                               location.X -= Display.IconSize
                                                               Me.buttonBounds(11) = New Rectangle(New Point(location.X, location.Y + ((Display.DefaultFontHeight - Display.IconSize) \ 2)), New Size(Display.IconSize, Display.IconSize))

                                                               ' The back icon is hidden only when nothing is
                                                               ' playing and AutoClose is set; OnMouseClick ignores
                                                               ' its click in the same case.
                                                               If Not Player.CurrentMedia Is Nothing OrElse Not Me.AutoClose Then
                                                                   g.DrawImage(If(Me.buttonBounds(11).Contains(Me.lastMousePos), backHighlightImage, backImage), Me.buttonBounds(11).Location)
                                                               End If
                                                               location.X -= Display.DpiScaledPx(6)
                                                           End If

                                                           ' Button 1 is placed first at the right, then button
                                                           ' 0 to its left, with a gap of 18 scaled px, or 26
                                                           ' when Play Queue is showing. The active side is
                                                           ' drawn bold in the foreground colour; the other
                                                           ' uses the highlight or low-light shade depending on
                                                           ' hover.
                                                           For i As Integer = 1 To 0 Step -1
                                                               location.X -= Me.buttonSize(i).Width
                                                               Me.buttonBounds(i) = New Rectangle(location, Me.buttonSize(i))
                                                               TextRenderer.DrawText(g, Me.buttonText(i), If(i = activeSourceIndex, Fonts.BigBold, Fonts.Big), New Rectangle(location, Me.buttonSize(i)), If(i = activeSourceIndex, Me.ForeColor, If(Me.buttonBounds(i).Contains(Me.lastMousePos), Me.headerHighlightFg, Me.headerLowlightFg)), TextFormatFlags.Right Or TextFormatFlags.VerticalCenter Or TextFormatFlags.HidePrefix)
                                                               location.X -= If(activeNowPlayingType = ContentType.NowPlaying, Display.DpiScaledPx(18), Display.DpiScaledPx(26))
                                                           Next

                                                           ' A small downward triangle just right of button 0,
                                                           ' 8 px wide and 4 px tall, marks it as opening the
                                                           ' library menu.
                                                           Dim arrowY As Integer = Me.buttonBounds(0).Y + Me.buttonBounds(0).Height \ 2 - 1, arrowX As Integer = Me.buttonBounds(0).Right
                                                           Using arrowBrush As New SolidBrush(Me.ForeColor)
                                                               g.FillPolygon(arrowBrush, New Point() {New Point(arrowX, arrowY), New Point(arrowX + Display.DpiScaledPx(8), arrowY), New Point(arrowX + Display.DpiScaledPx(4), arrowY + Display.DpiScaledPx(4))})
                                                           End Using

                                                           ' Grouping bounds are cleared first and drawn only
                                                           ' for groupings 3 to 6, so the buttons cannot be
                                                           ' clicked in non-library views. A button is bold and
                                                           ' in the foreground colour when its index equals
                                                           ' activeGroupingIndex.
                                                           Me.buttonBounds(3) = Rectangle.Empty
                                                           Me.buttonBounds(4) = Rectangle.Empty
                                                           Me.buttonBounds(5) = Rectangle.Empty
                                                           Me.buttonBounds(6) = Rectangle.Empty
                                                           drawPoint = New Point(Display.DpiScaledPx(8), Me.searchBox.Bottom + Display.DpiScaledPx(8))
                                                           If activeGroupingIndex < GroupingType.Playlists OrElse activeGroupingIndex > GroupingType.PlayQueue Then

                                                               For x As Integer = 3 To 6
                                                                   Me.buttonBounds(x) = New Rectangle(drawPoint, Me.buttonSize(x))
                                                                   TextRenderer.DrawText(g, Me.buttonText(x), If(x = CInt(activeGroupingIndex), Fonts.Bold, Fonts.Default), New Rectangle(drawPoint, Me.buttonSize(x)), If(x = CInt(activeGroupingIndex), Me.ForeColor, If(Me.buttonBounds(x).Contains(Me.lastMousePos), Me.headerHighlightFg, Me.headerLowlightFg)), TextFormatFlags.VerticalCenter Or TextFormatFlags.HidePrefix)
                                                                   drawPoint.X += Me.buttonSize(x).Width + Display.DpiScaledPx(6)
                                                               Next
                                                           End If

                                                           drawPoint = Me.TrackCountBounds.Location

                                                           ' A filter name prefix appears only for Music with
                                                           ' an active smart-playlist filter.
                                                           Dim filterText As String = ""
                                                           If activeContentType = ContentType.Music AndAlso (Not (activeFilter Is Nothing)) Then
                                                               filterText = activeFilter.Name
                                                           End If

                                                           ' With a filter column, the line shows the optional
                                                           ' filter name, a count built from the column's item
                                                           ' count less one, and the chosen sub-type in
                                                           ' brackets when it is not the default. The track
                                                           ' count is then drawn from the file list's left
                                                           ' edge.
                                                           If activeGroupingIndex <> GroupingType.Tracks AndAlso activeGroupingIndex <> GroupingType.Radio AndAlso activeGroupingIndex <> GroupingType.NowPlaying AndAlso activeGroupingIndex <> GroupingType.PlayQueue Then
                                                               Dim subText As String = ""
                                                               Select Case activeGroupingIndex
                                                                   Case GroupingType.Artists
                                                                       If thumbArtistSubType = ThumbType.Composer Then
                                                                           subText = Fields.GetDisplayTitle(TagCode.Composer)
                                                                       ElseIf thumbArtistSubType = ThumbType.AlbumArtist Then
                                                                           subText = Fields.GetDisplayTitle(TagCode.AlbumArtist)
                                                                       End If
                                                                   Case GroupingType.Genres
                                                                       If thumbGenreSubType = ThumbType.GenreCategory Then
                                                                           subText = Fields.GetDisplayTitle(TagCode.GenreCategory)
                                                                       ElseIf thumbGenreSubType = ThumbType.Grouping Then
                                                                           subText = Fields.GetDisplayTitle(TagCode.Grouping)
                                                                       End If
                                                               End Select

                                                               TextRenderer.DrawText(g, _
                                                                                     If(filterText.Length = 0 OrElse Me.filter.ItemCount = 0, "", filterText & ": ") & _
                                                                                     StringHelper.GetCountPrompt(activeGroupItemType, (Me.filter.ItemCount - 1)) & _
                                                                                     If(subText.Length = 0, "", "  [" & subText & "]"), _
                                                                         Fonts.Default, drawPoint, Me.headerLowlightFg)

                                                               drawPoint.X = Me.fileList.Left

                                                           ElseIf filterText.Length > 0 Then
                                                               ' playlist name shown instead of track count
                                                               filterText = filterText & ":"
                                                               TextRenderer.DrawText(g, filterText, Fonts.Default, drawPoint, Me.headerLowlightFg)
                                                               drawPoint.X += TextRenderer.MeasureText(filterText, Fonts.Default).Width
                                                           End If

                                                           ' The track count always comes from
                                                           ' finalFilteredFiles; Radio counts its rows as items
                                                           ' rather than tracks.
                                                           TextRenderer.DrawText(g, StringHelper.GetCountPrompt(If(activeGroupingIndex = GroupingType.Radio, ItemType.Item, ItemType.Track), Me.finalFilteredFiles.Count), Fonts.Default, drawPoint, Me.headerLowlightFg)
                                                       End Sub)

        Win32.drawingBuffer.Render(e.Graphics, renderer, Me.ClientRectangle, e.ClipRectangle)
    End Sub
    ''' <summary>
    ''' Repaints only buttons whose hover state changes, either just entered or just left. Moving
    ''' from button 3 to button 4 invalidates both, while moving within button 3 invalidates
    ''' nothing.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        For i As Integer = 0 To 11

            If Me.buttonBounds(i).Contains(e.Location) Then
                If Not Me.buttonBounds(i).Contains(Me.lastMousePos) Then
                    Me.Invalidate(Me.buttonBounds(i))
                End If

            ElseIf Me.buttonBounds(i).Contains(Me.lastMousePos) Then
                Me.Invalidate(Me.buttonBounds(i))
            End If
        Next

        Me.lastMousePos = e.Location
    End Sub
    ''' <summary>
    ''' Repaints the button that was hovered and resets the position to the sentinel, so nothing is
    ''' drawn as hovered.
    ''' </summary>
    Protected Overrides Sub OnMouseLeave(ByVal e As System.EventArgs)
        For i As Integer = 0 To 11

            If Me.buttonBounds(i).Contains(Me.lastMousePos) Then
                Me.Invalidate(Me.buttonBounds(i))
            End If
        Next

        Me.lastMousePos = New Point(Integer.MinValue, Integer.MinValue)
    End Sub
    ''' <summary>
    ''' Records the press position, which OnMouseClick hit-tests. A right press restores the header
    ''' menu as the panel's context menu, undoing a sub-type menu swapped in by an earlier right
    ''' click on a grouping button.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        Me.lastMousePos = e.Location

        If e.Button = Windows.Forms.MouseButtons.Right Then
            Me.ContextMenuStrip = Me.headerContextMenu
        End If
    End Sub
    ''' <summary>
    ''' Hit-tests the recorded press position against buttonBounds in index order and acts on the
    ''' first match. It then checks the clear-search cross separately.
    ''' </summary>
    Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
        For i As Integer = 0 To 11
            If i = 0 Then
                ' Button 0's hit area is widened by 10 px on each side, so the dropdown arrow
                ' drawn just right of it also opens the library menu.
                If Rectangle.Inflate(Me.buttonBounds(0), 10, 0).Contains(Me.lastMousePos) Then
                    ' The menu is built once; the list of smart-playlist filters is read only at
                    ' that moment.
                    If Me.libraryContextMenu Is Nothing Then
                        Me.libraryContextMenu = New CustomContextMenuStrip

                        Me.musicMenuItem = New CustomToolStripMenuItem(Me.musicText, AddressOf Me.musicMenuItem_Click)

                        Me.musicFiltersMenuItem = New CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.Filters", "Filters"))
                        Dim filters As List(Of SmartPlaylist) = LibraryFilterManager.GetFilters()
                        ' The Filters submenu is hidden when there are no smart-playlist filters.
                        If filters.Count = 0 Then
                            Me.musicFiltersMenuItem.Visible = False
                        Else
                            Me.musicFiltersMenuItem.DropDown.SuspendLayout()
                            Me.musicFiltersMenuItem.DropDownItems.Add(New CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.NoFi", "No Filter"), AddressOf Me.musicFilterContextMenu_ItemClick, Nothing))
                            Me.musicFiltersMenuItem.DropDownItems.Add(New ToolStripSeparator)
                            For Each filter As SmartPlaylist In filters
                                ' Ampersands are doubled so the menu shows them literally rather
                                ' than as access-key markers.
                                Me.musicFiltersMenuItem.DropDownItems.Add(New CustomToolStripMenuItem(filter.Name.Replace("&", "&&"), AddressOf Me.musicFilterContextMenu_ItemClick, filter))
                            Next
                            Me.musicFiltersMenuItem.DropDown.ResumeLayout()
                        End If

                        Me.audioBooksMenuItem = New CustomToolStripMenuItem(Me.audioBooksText, AddressOf Me.audioBooksMenuItem_Click)
                        Me.podcastsMenuItem = New CustomToolStripMenuItem(Me.podcastsText, AddressOf Me.podcastsMenuItem_Click)
                        Me.radioMenuItem = New CustomToolStripMenuItem(Me.radioText, AddressOf Me.radioMenuItem_Click)
                        Me.inboxMenuItem = New CustomToolStripMenuItem(Me.inboxText, AddressOf Me.inboxMenuItem_Click)
                        Me.playlistsMenuItem = New CustomToolStripMenuItem(Me.playlistsText, AddressOf Me.playlistsMenuItem_Click)

                        Me.libraryContextMenu.Items.AddRange(New ToolStripItem() _
                        {
                            musicMenuItem, musicFiltersMenuItem, audioBooksMenuItem, podcastsMenuItem, radioMenuItem, inboxMenuItem, playlistsMenuItem
                        })
                    End If

                    ' With Now Playing or Play Queue active, None is used so no library item shows
                    ' a check.
                    Dim type As ContentType = activeLibraryType
                    If activeSourceIndex <> 0 Then
                        type = ContentType.None
                    End If

                    Me.musicMenuItem.Checked = (type = ContentType.Music)
                    ' Item 0 is No Filter and item 1 a separator, so filter entries start at index
                    ' 2. Their tags are compared by reference with activeFilter, and the match
                    ' also appends the filter name to the Music caption.
                    If Me.musicFiltersMenuItem.HasDropDownItems Then
                        Me.musicMenuItem.Text = Me.musicText
                        DirectCast(Me.musicFiltersMenuItem.DropDownItems(0), CustomToolStripMenuItem).Checked = (activeFilter Is Nothing)

                        For x As Integer = 2 To Me.musicFiltersMenuItem.DropDownItems.Count - 1
                            Dim item As CustomToolStripMenuItem = DirectCast(Me.musicFiltersMenuItem.DropDownItems(x), CustomToolStripMenuItem)
                            item.Checked = (item.Tag Is activeFilter)
                            If item.Checked Then
                                Me.musicMenuItem.Text &= ("  (" + activeFilter.Name + ")")
                            End If
                        Next
                    End If

                    ' Audiobooks, podcasts, radio and inbox follow the navigator's visibility
                    ' settings; music and playlists are always offered.
                    Me.audioBooksMenuItem.Visible = Settings.PanelConfiguration.Navigator.ShowAudioBooks
                    Me.audioBooksMenuItem.Checked = (type = ContentType.AudioBooks)
                    Me.podcastsMenuItem.Visible = Settings.PanelConfiguration.Navigator.ShowPodcasts
                    Me.podcastsMenuItem.Checked = (type = ContentType.Podcast)
                    Me.radioMenuItem.Visible = Settings.PanelConfiguration.Navigator.ShowRadio
                    Me.radioMenuItem.Checked = (type = ContentType.Radio)
                    Me.inboxMenuItem.Visible = Settings.PanelConfiguration.Navigator.ShowInbox
                    Me.inboxMenuItem.Checked = (type = ContentType.Inbox)
                    Me.playlistsMenuItem.Checked = (type = ContentType.Playlist)

                    Me.libraryContextMenu.Show(Me, New Point(Me.buttonBounds(0).Left, Me.buttonBounds(0).Bottom + 2))
                    ' With the menu shown, the loop moves on without running the Select below for
                    ' index 0.
                    Continue For
                End If
            End If

            If Me.buttonBounds(i).Contains(Me.lastMousePos) Then
                Select Case i
                    Case 1
                        ' Switches to the last chosen now-playing view and loads it.
                        ' SelectMenuItem(False) then only refocuses and repaints, because
                        ' SetSourceFiles has already loaded the list.
                        Me.SelectActiveNode(activeNowPlayingType)
                        Me.SetSourceFiles()
                        Me.SelectMenuItem(False)
                    Case 3
                        ' A left click on the active grouping's button opens its sub-type menu. A
                        ' click on another grouping button switches to it and reloads. In
                        ' non-library views the grouping buttons do nothing.
                        Select Case activeGroupingIndex
                            Case GroupingType.Artists
                                If e.Button = MouseButtons.Left Then
                                    Me.artistTypeContextMenu.Show(Me, New Point(Me.buttonBounds(3).Left + 3, Me.buttonBounds(3).Bottom + 3))
                                End If
                            Case GroupingType.Playlists, GroupingType.Radio, GroupingType.Podcasts, GroupingType.NowPlaying, GroupingType.PlayQueue
                            Case Else
                                activeGroupingIndex = GroupingType.Artists
                                activeGroupItemType = ItemType.Artist
                                activeGroupThumbType = ThumbType.Artist
                                Me.SelectMenuItem()
                        End Select
                        ' A right click makes the sub-type menu the panel's context menu;
                        ' OnMouseDown puts the header menu back on the next right press.
                        If e.Button = MouseButtons.Right Then : Me.ContextMenuStrip = Me.artistTypeContextMenu : End If

                    Case 4
                        Select Case activeGroupingIndex
                            Case GroupingType.Albums
                                If e.Button = MouseButtons.Left Then
                                    Me.albumTypeContextMenu.Show(Me, New Point(Me.buttonBounds(4).Left + 3, Me.buttonBounds(4).Bottom + 3))
                                End If
                            Case GroupingType.Playlists, GroupingType.Radio, GroupingType.Podcasts, GroupingType.NowPlaying, GroupingType.PlayQueue
                            Case Else
                                activeGroupingIndex = GroupingType.Albums
                                activeGroupItemType = ItemType.Album
                                activeGroupThumbType = ThumbType.Album
                                Me.SelectMenuItem()
                        End Select
                        If e.Button = MouseButtons.Right Then : Me.ContextMenuStrip = Me.albumTypeContextMenu : End If

                    Case 5
                        Select Case activeGroupingIndex
                            Case GroupingType.Genres
                                If e.Button = MouseButtons.Left Then
                                    Me.genreTypeContextMenu.Show(Me, New Point(Me.buttonBounds(5).Left + 3, Me.buttonBounds(5).Bottom + 3))
                                End If
                            Case GroupingType.Playlists, GroupingType.Radio, GroupingType.Podcasts, GroupingType.NowPlaying, GroupingType.PlayQueue
                            Case Else
                                activeGroupingIndex = GroupingType.Genres
                                activeGroupItemType = ItemType.Genre
                                activeGroupThumbType = ThumbType.Genre
                                Me.SelectMenuItem()
                        End Select
                        If e.Button = MouseButtons.Right Then : Me.ContextMenuStrip = Me.genreTypeContextMenu : End If

                    Case 6
                        ' Tracks has no sub-types, so clicking it only switches the grouping.
                        Select Case activeGroupingIndex
                            Case GroupingType.Playlists, GroupingType.Radio, GroupingType.Podcasts, GroupingType.NowPlaying, GroupingType.PlayQueue
                            Case Else
                                activeGroupingIndex = GroupingType.Tracks
                                activeGroupItemType = ItemType.Track
                                Me.SelectMenuItem()
                        End Select

                    Case 7 : RaiseEvent MinimiseClicked(Me, EventArgs.Empty)
                    Case 8 : RaiseEvent MaximiseClicked(Me, EventArgs.Empty)
                    Case 9 : RaiseEvent CloseClicked(Me, EventArgs.Empty)
                    Case 10 : RaiseEvent IconClicked(Me, e.Location)
                    Case 11
                        ' Matches the drawing rule: while nothing plays and AutoClose is set, the
                        ' invisible back icon ignores clicks.
                        If Player.CurrentMedia Is Nothing AndAlso Me.AutoClose Then
                            Exit For
                        Else
                            RaiseEvent PanelClosing(Me, False)
                        End If
                End Select

                ' Only the first matching button is handled.
                Exit For
            End If
        Next

        ' Clearing through the cross runs the search at once instead of waiting for the timer.
        ' Setting the box text afterwards raises TextChanged, but searchText and lastSearchText
        ' then both hold an empty string, so the next tick does not search again.
        If Me.ResetSearchBounds.Contains(e.Location) AndAlso (Not String.IsNullOrEmpty(Me.searchText)) Then
            Me.searchText = ""
            Me.ApplyTextSearch()
            Me.searchBox.Text = ""
            Me.Invalidate(Me.ResetSearchBounds)
        End If
    End Sub

    ''' <summary>
    ''' Switches the view to a content type: SetView updates the Shared state, the choice is saved
    ''' to settings and the layout is rebuilt. Play Queue is never saved, so it is never restored.
    ''' Callers follow with SetSourceFiles to load the data.
    ''' </summary>
    Private Sub SelectActiveNode(ByVal node As ContentType)
        Me.SetView(node)

        If activeContentType <> ContentType.PlayQueue Then
            Settings.PanelConfiguration.NowPlayingAssistant.ContentType = activeContentType
        End If

        Me.UpdateConfiguration(False)
        Me.Invalidate()
    End Sub
    ''' <summary>
    ''' Applies a grouping change: refocuses the search box, repaints the two header button rows
    ''' from the last paint's bounds and rebuilds the layout. With execute True it also clears the
    ''' filter selection, reloads the filter column from the text-filtered files and reloads the
    ''' list from sourceFiles.
    ''' </summary>
    Private Sub SelectMenuItem(Optional ByVal execute As Boolean = True)
        Me.searchBox.Focus()
        Me.Invalidate(New Rectangle(Me.buttonBounds(0).Left, Me.buttonBounds(0).Top, Me.buttonBounds(1).Right - Me.buttonBounds(0).Left, Me.buttonBounds(0).Height))
        Me.Invalidate(New Rectangle(Me.buttonBounds(3).Left, Me.buttonBounds(3).Top, Me.buttonBounds(6).Right - Me.buttonBounds(3).Left, Me.buttonBounds(3).Height))

        Me.UpdateConfiguration(False)

        If execute Then
            If Me.showFilterPanel Then
                Me.filter.SelectedIndex = -1
                Me.filterValue = Nothing
                Me.filter.LoadFiles(Me.textSearchFilteredFiles, AddressOf Me.FilterPanelLoadCompleted)
            End If

            Me.fileList.ResetSourceFiles(Me.sourceFiles)
            Me.sourceFilesFiltered = False
            Me.fileList.ReloadPanel(AddressOf Me.FileListLoadCompleted)
        End If
    End Sub
    ''' <summary>
    ''' A double-click anywhere on the header closes the panel, non-tentatively.
    ''' </summary>
    Protected Overrides Sub OnMouseDoubleClick(ByVal e As System.Windows.Forms.MouseEventArgs)
        RaiseEvent PanelClosing(Me, False)
    End Sub
#End Region

#Region "Event Handlers"
    ''' <summary>
    ''' Clicking the prompt removes it and moves focus to the box underneath.
    ''' </summary>
    Private Sub searchBoxPrompt_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.searchBoxPrompt.Dispose()
        Me.searchBox.Focus()
    End Sub
    ''' <summary>
    ''' Runs when the filter column selection changes and computes finalFilteredFiles. The result is
    ''' the chosen subscription's episodes, the chosen playlist's files, or the text-filtered files
    ''' narrowed by the chosen tag value. The list and count line are then refreshed.
    ''' </summary>
    Private Sub filter_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        Me.filterValue = Nothing
        Select Case activeGroupingIndex
            Case GroupingType.Podcasts
                ' For podcasts, SelectedValue holds the subscription id that SetSourceFiles stored
                ' on the placeholder item.
                Dim subscription As Subscription = SubscriptionManager.GetSubscription(CInt(Me.filter.SelectedValue))
                Me.nodeSpecificSourceFiles = New List(Of MediaFile)
                For Each episode As PodcastEpisode In subscription.Episodes
                    ' Episodes not yet downloaded are marked Pending before they are listed.
                    If Not episode.IsDownloaded Then
                        episode.Status = MediaFileStatus.Pending
                    End If
                    Me.nodeSpecificSourceFiles.Add(episode)
                Next
                Me.nodeSpecificSourceFiles.Sort(New MediaFileComparer(TagCode.EpisodeDate, SortOrder.Descending)) ' Pre-sort the episodes, by date descending
                Me.finalFilteredFiles = Me.nodeSpecificSourceFiles

            Case GroupingType.Playlists
                SearchNavigationPanel.selectedPlaylistName = Me.filter.SelectedValue
                ' For playlists, SelectedValue holds the playlist name stored by SetSourceFiles,
                ' and the files come back in the playlist's own order.
                Me.nodeSpecificSourceFiles = Library.Playlists.GetPlaylistFromTitle(SearchNavigationPanel.selectedPlaylistName).GetFiles(SortOrder.None)
                Me.finalFilteredFiles = Me.nodeSpecificSourceFiles

            Case Else
                Me.filterValue = Me.filter.SelectedValue

                ' With nothing selected, the list shows everything the text search left.
                If Me.filterValue Is Nothing Then
                    Me.finalFilteredFiles = Me.textSearchFilteredFiles
                Else
                    ' Only the text after the last NUL character is matched. A value of "A" &
                    ' Chr(0) & "B" queries "B"; a value without NUL is used whole.
                    Dim index As Integer = Me.filterValue.LastIndexOf(Chr(&H0))
                    If index <> -1 Then
                        Me.filterValue = Me.filterValue.Substring(index + 1)
                    End If

                    Dim q As Query
                    ' Artist, Composer and Genre are queried through the plural tag codes rather
                    ' than the display tag. The query runs over textSearchFilteredFiles, so the
                    ' tag filter narrows whatever the text search left.
                    Select Case Me.filter.Settings.DisplayField
                        Case TagCode.Artist
                            q = New Query(New QueryCondition(TagCode.Artists, Me.filterValue))

                        Case TagCode.Composer
                            q = New Query(New QueryCondition(TagCode.Composers, Me.filterValue))

                        Case TagCode.Genre
                            q = New Query(New QueryCondition(TagCode.Genres, Me.filterValue))

                        Case TagCode.Album
                            q = New Query(New QueryCondition(TagCode.Album, Me.filterValue))

                        Case Else
                            q = New Query(New QueryCondition(Me.filter.Settings.DisplayField, Me.filterValue))
                    End Select

                    Me.finalFilteredFiles = FileManager.GetFiles(q, Me.textSearchFilteredFiles)
                End If
        End Select

        Me.sourceFilesFiltered = False
        Me.fileList.LoadFiles(Me.finalFilteredFiles, False, False, Nothing, AddressOf Me.FileListLoadCompleted)
        Me.Invalidate(Me.TrackCountBounds)
    End Sub
    ''' <summary>
    ''' Dismisses the prompt label on the first edit and restarts the debounce timer. The
    ''' clear-cross area is repainted only when the box flips between empty and non-empty.
    ''' </summary>
    Private Sub searchBox_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
        If Not Me.searchBoxPrompt Is Nothing Then
            Me.searchBoxPrompt.Dispose()
            Me.searchBoxPrompt = Nothing
        End If

        Me.searchText = Me.searchBox.Text

        If String.IsNullOrEmpty(Me.lastSearchText) <> String.IsNullOrEmpty(Me.searchText) Then
            Me.Invalidate(Me.ResetSearchBounds)
        End If

        Me.searchTimer.Stop()
        Me.searchTimer.Start()
    End Sub
    Private Sub searchTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        ' Extra ticks with unchanged text do nothing, which is why the timer can keep running.
        If Me.searchText <> Me.lastSearchText Then
            Me.ApplyTextSearch()
        End If
    End Sub
    ''' <summary>
    ''' Runs the text search over the base list and rebuilds the later pipeline stages. The base is
    ''' the node-specific files when set, otherwise sourceFiles. The filter column is reloaded from
    ''' the matches when it lists tag values, and the file list is reloaded either way.
    ''' </summary>
    Private Sub ApplyTextSearch()
        Try
            Me.lastSearchText = Me.searchText
            Me.filterValue = Nothing
            ' For podcasts and playlists the filter column lists subscriptions or playlists, so
            ' its selection is kept and the search runs within that entry's files. Other types
            ' clear the selection because the column is reloaded below.
            Select Case activeLibraryType
                Case ContentType.Podcast, ContentType.Playlist
                Case Else
                    Me.filter.SelectedIndex = -1
            End Select


            ' An empty search restores the whole base list.
            If String.IsNullOrEmpty(Me.searchText) Then
                Me.finalFilteredFiles = If(Me.nodeSpecificSourceFiles, Me.sourceFiles)
                Me.textSearchFilteredFiles = If(Me.nodeSpecificSourceFiles, Me.sourceFiles)
            Else
                Dim values() As String = Nothing
                Dim valueLengths() As Integer = Nothing

                Dim searchFields() As TagCode = Nothing
                Dim searchName() As String = Nothing

                ' ParseSearchText splits the text into values and their lengths; TagsContain then
                ' tests each file against them.
                StringHelper.ParseSearchText(Me.searchText, values, valueLengths, searchFields, searchName)
                Me.textSearchFilteredFiles = New List(Of MediaFile)

                Dim files As List(Of MediaFile) = If(Me.nodeSpecificSourceFiles Is Nothing, Me.sourceFiles, Me.nodeSpecificSourceFiles)
                For x As Integer = 0 To files.Count - 1
                    If files(x).TagsContain(values, valueLengths) Then
                        Me.textSearchFilteredFiles.Add(files(x))
                    End If
                Next
            End If

            Me.finalFilteredFiles = Me.textSearchFilteredFiles

            If Me.showFilterPanel AndAlso activeLibraryType <> ContentType.Podcast AndAlso activeLibraryType <> ContentType.Playlist Then
                Me.filter.LoadFiles(Me.finalFilteredFiles, AddressOf Me.FilterPanelLoadCompleted)
            End If

            ' For example, 120 matches out of 500 source files sets the flag to True. The flag is
            ' passed to the list and later tells GetSelectedSourceIndices to remap indices.
            Me.sourceFilesFiltered = Me.finalFilteredFiles.Count < Me.sourceFiles.Count
            Me.fileList.LoadFiles(Me.finalFilteredFiles, Me.sourceFilesFiltered, False, Nothing, AddressOf Me.FileListLoadCompleted)

            Me.Invalidate(Me.TrackCountBounds)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Repaints the counts. For podcasts and playlists it selects the first entry, so the panel
    ''' starts with that subscription or playlist selected.
    ''' </summary>
    Private Sub FilterPanelLoadCompleted()
        Me.Invalidate(Me.TrackCountBounds)

        If activeLibraryType = ContentType.Podcast OrElse activeLibraryType = ContentType.Playlist Then
            Me.filter.SelectedIndex = 0
        End If
    End Sub
    ''' <summary>
    ''' Only the flat views restore a selection here. A remembered row past the end is clamped: row
    ''' 9 in a list that now has 7 rows becomes row 6.
    ''' </summary>
    Private Sub FileListLoadCompleted()
        If Not Me.showFilterPanel Then
            If Me.gotoSelectedIndex = -1 Then
                Me.SelectFirstFile()
            Else
                If Me.gotoSelectedIndex >= Me.fileList.ItemCount Then
                    Me.gotoSelectedIndex = Me.fileList.ItemCount - 1
                End If

                Me.fileList.SelectedIndex = Me.gotoSelectedIndex
            End If
        End If
    End Sub
    ''' <summary>
    ''' Shared by the search box and the file list. Escape clears a search or else closes, Delete
    ''' removes from the list, Down moves focus into the filter column or list, and Enter plays the
    ''' selection.
    ''' </summary>
    Private Sub searchBox_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)

        Select Case e.KeyCode
            Case Keys.Escape
                If Not String.IsNullOrEmpty(Me.searchText) Then
                    Me.searchBox.Text = ""
                Else
                    RaiseEvent PanelClosing(Me, False)
                End If

            Case Keys.Delete
                ' Delete acts only from the list, so in the search box it still edits text. Now
                ' Playing removes files, while Play Queue removes by source position.
                If sender Is Me.fileList Then
                    Select Case activeContentType
                        Case ContentType.NowPlaying
                            PlayManager.RemoveFiles(Me.fileList.GetSelectedFiles())
                        Case ContentType.PlayQueue
                            PlayManager.QueueRemoveAt(Me.GetSelectedSourceIndices())
                    End Select
                End If

            Case Keys.Down
                ' With a filter column, Down from the search box moves into the column; otherwise
                ' it moves into the list.
                If activeGroupingIndex <> GroupingType.Tracks AndAlso Me.showFilterPanel Then
                    If Not Me.fileList.Focused Then
                        Me.filter.Focus()
                    End If
                ElseIf Not Me.fileList.Focused Then
                    Me.fileList.Focus()
                End If

            Case Keys.Enter
                Me.PlaySelectedFilesNow()
        End Select
    End Sub

    ''' <summary>
    ''' Selecting Music resets to the library's music view and reloads its files.
    ''' </summary>
    Private Sub musicMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.libraryContextMenu.Hide()

        Me.SelectActiveNode(ContentType.Music)
        Me.SetSourceFiles()
    End Sub
    Private Sub musicFilterContextMenu_ItemClick(ByVal sender As Object, ByVal e As EventArgs)
        ' The No Filter item's tag is Nothing, so choosing it clears the filter; any other item
        ' applies its smart playlist.
        activeFilter = DirectCast(DirectCast(sender, CustomToolStripMenuItem).Tag, SmartPlaylist)
        Me.fileList.Settings.ContentLocation = ContentLocation.Empty
        Me.SelectActiveNode(ContentType.Music)
        Me.SetSourceFiles()
    End Sub
    Private Sub audioBooksMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.SelectActiveNode(ContentType.AudioBooks)
        Me.Invalidate()
        Me.SetSourceFiles()
    End Sub
    Private Sub podcastsMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.SelectActiveNode(ContentType.Podcast)
        Me.SetSourceFiles()
    End Sub
    Private Sub radioMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.SelectActiveNode(ContentType.Radio)
        Me.SetSourceFiles()
    End Sub
    Private Sub inboxMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.SelectActiveNode(ContentType.Inbox)
        Me.SetSourceFiles()
    End Sub
    Private Sub playlistsMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.SelectActiveNode(ContentType.Playlist)
        Me.SetSourceFiles()
    End Sub
    ''' <summary>
    ''' Cancels the header menu for podcasts, radio, Now Playing and playlists, which have no
    ''' groupings. Otherwise its three sub-type items are shown.
    ''' </summary>
    Private Sub ContextMenuStrip_Opening(ByVal sender As Object, ByVal e As CancelEventArgs)
        Dim showItems As Boolean
        Select Case activeContentType
            Case ContentType.Podcast, ContentType.Radio, ContentType.NowPlaying, ContentType.Playlist
                showItems = False
                e.Cancel = True
            Case Else
                showItems = True
        End Select

        For i As Integer = 0 To 2
            Me.ContextMenuStrip.Items(i).Visible = showItems
        Next
    End Sub
    ''' <summary>
    ''' Clears every check, then marks the current artist sub-type with the indeterminate check
    ''' state.
    ''' </summary>
    Private Sub artistTypeContextMenu_Opening(ByVal sender As Object, ByVal e As CancelEventArgs)
        For x As Integer = 0 To 2
            DirectCast(Me.artistTypeMenuItem.DropDownItems(x), CustomToolStripMenuItem).Checked = False
        Next

        Select Case thumbArtistSubType
            Case ThumbType.AlbumArtist
                DirectCast(Me.artistTypeMenuItem.DropDownItems(1), CustomToolStripMenuItem).CheckState = CheckState.Indeterminate

            Case ThumbType.Composer
                DirectCast(Me.artistTypeMenuItem.DropDownItems(2), CustomToolStripMenuItem).CheckState = CheckState.Indeterminate

            Case Else
                DirectCast(Me.artistTypeMenuItem.DropDownItems(0), CustomToolStripMenuItem).CheckState = CheckState.Indeterminate
        End Select
    End Sub
    ''' <summary>
    ''' Switches to Artists grouping with the clicked sub-type from the item's tag and reloads.
    ''' </summary>
    Private Sub artistTypeMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        activeGroupingIndex = GroupingType.Artists
        activeGroupItemType = ItemType.Artist
        activeGroupThumbType = ThumbType.Artist
        thumbArtistSubType = DirectCast(DirectCast(sender, CustomToolStripMenuItem).Tag, ThumbType)

        Me.SelectMenuItem()
    End Sub
    ''' <summary>
    ''' Opening the album menu from a non-library view first switches back to Music. It then marks
    ''' the single Album item and reapplies the grouping with a reload.
    ''' </summary>
    Private Sub albumTypeContextMenu_Opening(ByVal sender As Object, ByVal e As EventArgs)
        Select Case activeContentType
            Case ContentType.Podcast, ContentType.Radio, ContentType.NowPlaying, ContentType.Playlist
                Me.SelectActiveNode(ContentType.Music)
        End Select

        DirectCast(Me.albumTypeMenuItem.DropDownItems(0), CustomToolStripMenuItem).CheckState = CheckState.Indeterminate
        Me.SelectMenuItem()
    End Sub
    Private Sub albumTypeMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        activeGroupingIndex = GroupingType.Albums
        activeGroupItemType = ItemType.Album
        activeGroupThumbType = ThumbType.Album

        Me.SelectMenuItem()
    End Sub
    ''' <summary>
    ''' Clears every check, then marks the current genre sub-type with the indeterminate check
    ''' state.
    ''' </summary>
    Private Sub genreTypeContextMenu_Opening(ByVal sender As Object, ByVal e As CancelEventArgs)
        For x As Integer = 0 To 2
            DirectCast(Me.genreTypeMenuItem.DropDownItems(x), CustomToolStripMenuItem).Checked = False
        Next

        Select Case thumbGenreSubType
            Case ThumbType.GenreCategory
                DirectCast(Me.genreTypeMenuItem.DropDownItems(1), CustomToolStripMenuItem).CheckState = CheckState.Indeterminate
            Case ThumbType.Grouping
                DirectCast(Me.genreTypeMenuItem.DropDownItems(2), CustomToolStripMenuItem).CheckState = CheckState.Indeterminate
            Case Else
                'ThumbType.Genre
                DirectCast(Me.genreTypeMenuItem.DropDownItems(0), CustomToolStripMenuItem).CheckState = CheckState.Indeterminate
        End Select
    End Sub
    ''' <summary>
    ''' Switches to Genres grouping with the clicked sub-type from the item's tag and reloads.
    ''' </summary>
    Private Sub genreTypeMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        activeGroupingIndex = GroupingType.Genres
        activeGroupItemType = ItemType.Genre
        activeGroupThumbType = ThumbType.Genre
        thumbGenreSubType = DirectCast(DirectCast(sender, CustomToolStripMenuItem).Tag, ThumbType)
        Me.SelectMenuItem()
    End Sub
    ''' <summary>
    ''' Builds the list's context menu on the first right press and attaches it; later presses
    ''' return early because the menu already exists.
    ''' </summary>
    Private Sub fileList_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        If e.Button <> Windows.Forms.MouseButtons.Right OrElse Not Me.fileListContextMenu Is Nothing Then
            Exit Sub
        End If
        Me.fileListContextMenu = New CustomContextMenuStrip()

        Me.playNowMenuItem = New CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.PlNo", "Play Now"), AddressOf Me.playNowMenuItem_Click)
        Me.playNextMenuItem = New CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.QuNe", "Queue Next"), AddressOf Me.playNextMenuItem_Click)
        Me.playLastMenuItem = New CustomToolStripMenuItem("", AddressOf Me.playLastMenuItem_Click)
        Me.skipMenuItem = New CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.SkTr", "Skip Track"), AddressOf Me.skipTrackMenuItem_Click)
        Me.removeFromQueueMenuItem = New CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.RefrQu", "Remove from Queue"), AddressOf Me.removeFromQueueMenuItem_Click)
        Me.removeSeparator = New ToolStripSeparator
        Me.removeMenuItem = New CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.Remove", "Remove"), AddressOf Me.removeMenuItem_Click)
        Me.removeMenuItem.ShortcutKeyDisplayString = "Del"

        Me.fileListContextMenu.Items.AddRange(New ToolStripItem() _
        {
         playNowMenuItem, playNextMenuItem, playLastMenuItem,
         skipMenuItem, removeFromQueueMenuItem,
         removeSeparator, removeMenuItem
        })
        Me.fileList.ContextMenuStrip = Me.fileListContextMenu
        AddHandler Me.fileListContextMenu.Opening, AddressOf Me.fileListContextMenu_Opening
    End Sub
    ''' <summary>
    ''' Saves the user's sort choice. UpdateConfiguration reapplies it to the Tracks, Radio and
    ''' Podcasts views.
    ''' </summary>
    Private Sub fileList_ColumnSortOrderChanged(ByVal sender As Object, ByVal e As EventArgs)
        Settings.PanelConfiguration.NowPlayingAssistant.SortColumns = New List(Of ColumnSortOrder)(Me.fileList.SortColumns)
    End Sub
    ''' <summary>
    ''' The menu is cancelled when nothing is selected and in Play Queue. Play Last reads Queue
    ''' Random while shuffle is on.
    ''' </summary>
    Private Sub fileListContextMenu_Opening(ByVal sender As Object, ByVal e As CancelEventArgs)
        If Me.fileList.SelectedIndex = -1 OrElse activeContentType = ContentType.PlayQueue Then
            e.Cancel = True
            Exit Sub
        End If

        Me.playLastMenuItem.Text = If(PlayManager.ShuffleEnabled, Localisation.GetTranslation("Main.menu.QueRand", "Queue Random"), Localisation.GetTranslation("Main.menu.QuLa.2", "Queue Last"))
        If activeGroupingIndex <> GroupingType.NowPlaying Then
            Me.skipMenuItem.Visible = False
            Me.removeFromQueueMenuItem.Visible = False

        Else
            Me.skipMenuItem.Visible = True

            Me.removeFromQueueMenuItem.Enabled = True
            ' Remove from Queue is enabled only if every selected track is queued. With selected
            ' positions 2 and 5 where 5 is not queued, it is disabled.
            Dim sourceIndices() As Integer = Me.GetSelectedSourceIndices
            For x As Integer = 0 To sourceIndices.Length - 1
                If PlayManager.GetQueueIndexOf(sourceIndices(x)) = -1 Then
                    Me.removeFromQueueMenuItem.Enabled = False
                    Exit For
                End If
            Next
            Me.removeFromQueueMenuItem.Visible = True
        End If

        ' The list views of the play order offer Remove instead of Play Last.
        Select Case activeGroupingIndex
            Case GroupingType.PlayQueue, GroupingType.NowPlaying
                Me.removeSeparator.Visible = True
                Me.removeMenuItem.Visible = True
                Me.playLastMenuItem.Visible = False
            Case Else
                Me.removeSeparator.Visible = False
                Me.removeMenuItem.Visible = False
                Me.playLastMenuItem.Visible = True
        End Select
    End Sub
    ''' <summary>
    ''' Maps selected rows back to positions in sourceFiles by unique identifier. Worked example:
    ''' source ids A, B, C, D and a search showing B, D; selecting row 1 finds D, which maps to
    ''' position 3. Rows whose file is not in sourceFiles are skipped, and selection order is kept.
    ''' </summary>
    Public Function GetSelectedSourceIndices() As Integer()
        ' get the selected control indices
        Dim selectedFinalIndices As Integer() = Me.fileList.GetSelectedIndices(SelectedIndexType.SourceFileIndex)

        If Me.sourceFilesFiltered = False AndAlso Me.fileList.IsRankSorted Then
            ' Source data not search reduced AND displayed in rank sort - we can safely return these
            Return selectedFinalIndices
        End If

        ' Build a lookup
        Dim lookupDictionary As New Dictionary(Of Long, Integer)(Me.sourceFiles.Count)
        For idx As Integer = 0 To Me.sourceFiles.Count - 1
            Dim itemId As Long = Me.sourceFiles(idx).UniqueIdentifier
            ' When an identifier appears more than once, the first position wins.
            If lookupDictionary.ContainsKey(itemId) = False Then
                lookupDictionary.Add(itemId, idx)
            End If
        Next

        ' The final list
        Dim selectedSourceIndexList As New List(Of Integer)

        ' step thru the selected indices as we look them up.
        '  Sequence is respected
        '   Missing items are ignored
        '   We store the actual sourceFile index - not that original index number
        For Each idx As Integer In selectedFinalIndices
            Dim mappedSourceIndex As Integer

            If lookupDictionary.TryGetValue(Me.finalFilteredFiles(idx).UniqueIdentifier, mappedSourceIndex) Then
                ' We found a match - so store the actual index
                selectedSourceIndexList.Add(mappedSourceIndex)
            End If
        Next

        ' return the array
        Return selectedSourceIndexList.ToArray
    End Function
    ''' <summary>
    ''' Now Playing plays at the selected positions within the current list. Other views start
    ''' playback of the selected files from their content location. Either way the panel then asks,
    ''' tentatively, to close.
    ''' </summary>
    Private Sub PlaySelectedFilesNow()
        If activeContentType = ContentType.NowPlaying Then
            PlayManager.PlayAt(GetSelectedSourceIndices(), False)
        Else
            PlayManager.PlayFilesNow(Me.fileList.GetSelectedFilesForPlayback(PlayAction.PlayNow), New ContentLocation(activeContentType))
        End If
        RaiseEvent PanelClosing(Me, True)
    End Sub
    ''' <summary>
    ''' Same as Enter, but the panel stays open.
    ''' </summary>
    Private Sub playNowMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        If activeContentType = ContentType.NowPlaying Then
            PlayManager.PlayAt(GetSelectedSourceIndices(), False)
        Else
            PlayManager.PlayFilesNow(Me.fileList.GetSelectedFilesForPlayback(PlayAction.PlayNow), New ContentLocation(activeContentType))
        End If
    End Sub
    ''' <summary>
    ''' In Now Playing the selected positions are queued; elsewhere the files are queued next.
    ''' </summary>
    Private Sub playNextMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        If activeContentType = ContentType.NowPlaying Then
            PlayManager.QueueAdd(GetSelectedSourceIndices())
        Else
            PlayManager.PlayFilesNext(Me.fileList.GetSelectedFilesForPlayback(PlayAction.QueueNext))
        End If
    End Sub
    ''' <summary>
    ''' Does nothing for Now Playing, where this item is hidden.
    ''' </summary>
    Private Sub playLastMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Not (activeContentType = ContentType.NowPlaying) Then
            PlayManager.PlayFilesLast(Me.fileList.GetSelectedFilesForPlayback(PlayAction.QueueLast))
        End If
    End Sub
    Private Sub skipTrackMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.fileList.ToggleSelectedFilesSkip()
    End Sub
    Private Sub removeFromQueueMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.fileList.RemoveSelectedFilesFromQueue()
    End Sub
    Private Sub removeMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        Select Case activeContentType
            Case ContentType.NowPlaying
                PlayManager.RemoveFiles(Me.fileList.GetSelectedFiles)

            Case ContentType.PlayQueue
                PlayManager.QueueRemoveAt(GetSelectedSourceIndices())
        End Select
    End Sub

#Region "EventHandlers"
    ''' <summary>
    ''' When Now Playing is shown, the list is reloaded and the previously selected row index is
    ''' reselected through gotoSelectedIndex.
    ''' </summary>
    Private Sub PlayManager_PlaylistChanged(ByVal disableGotoPlayingTrack As Boolean)
        If Me.IsDisposed Then
            Exit Sub
        End If

        If activeGroupingIndex = GroupingType.NowPlaying Then
            Me.fileList.Settings.ContentLocation = ContentLocation.Empty
            Me.SetSourceFiles(Me.fileList.SelectedIndex)
        End If
    End Sub
    ''' <summary>
    ''' The Play Queue view reloads on queue changes. Now Playing only repaints the grid, since its
    ''' list is unchanged.
    ''' </summary>
    Private Sub PlayManager_PlaylistQueueChanged(ByVal trackAddRemove As Boolean)
        If Me.IsDisposed Then
            Exit Sub
        End If

        If activeGroupingIndex = GroupingType.PlayQueue Then
            Me.fileList.Settings.ContentLocation = ContentLocation.Empty
            SetSourceFiles()
        ElseIf activeGroupingIndex = GroupingType.NowPlaying Then
            Me.fileList.InvalidateGrid()
        End If
    End Sub
    ''' <summary>
    ''' With AutoClose set, any playback start asks the host to close the panel.
    ''' </summary>
    Private Sub PlayManager_PlayStarted(ByVal file As MediaFile)
        If Me.AutoClose Then
            RaiseEvent PanelClosing(Me, False)
        End If
    End Sub
#End Region

#End Region

#Region "Nested types"
    ''' <summary>
    ''' Values 3 to 6 equal the header button indexes for Artists, Albums, Genres and Tracks, which
    ''' OnPaint and OnMouseClick rely on. The non-library views are contiguous from 20, so range
    ''' tests such as Playlists to PlayQueue cover them.
    ''' </summary>
    Private Enum GroupingType
        Artists = 3
        Albums = 4
        Genres = 5
        Tracks = 6
        Playlists = 20
        Radio = 21
        Podcasts = 22
        NowPlaying = 23
        PlayQueue = 24
    End Enum
#End Region
End Class
