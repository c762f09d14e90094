' Hosts the artwork view of the main window: a pictures panel showing album, artist or video
' pictures, and an optional track grid that lists the tracks behind the selected picture, docked
' at the bottom or right. UpdateConfiguration turns the current Settings into grouping state
' (picture grouping, content grouping tag, playlist-order flag, track list location) and pushes it
' into both child panels. SetSourceFiles, ApplySorting and ApplyFilter then prepare sourceFiles
' and bump version counters, clearing backingFilesReady so the panel data is rebuilt. Selection
' and playback queries go to the track grid while it has a selected row (SelectedIndex not -1),
' and to the pictures panel otherwise.
Imports MusicBee.Media

Partial Friend NotInheritable Class MusicBeeMain
    Inherits MusicBee.Controls.Form
    Implements MusicBeeParentWindow, IHeaderPanel, IMessageFilter

    Partial Private Class MediaArtworkPanel
        Inherits Win32Control
        Implements IMainMediaFilePanel, IMediaFileGrid, ISelectablePanel, IMessageFilter

        Public Event ArtistLinkClicked(sender As Object, artist As String)
        ''' <summary>
        ''' Shared by every instance and read once from the theme that is active when the type is
        ''' first used; it is the third entry of the theme's content colour sets.
        ''' </summary>
        Private Shared artworkPanelColors As Skin.ContentColorSet = MusicBee.Settings.CurrentTheme.Colors.Content(2)

        ''' <summary>
        ''' The shared constructor runs after the shared field initialiser and before any instance
        ''' exists, so the ScrollBarColors initialiser of every instance reads the adjusted scroll
        ''' bar colours.
        ''' </summary>
        Shared Sub New()
            artworkPanelColors.Body.ScrollBar = MusicBee.Settings.CurrentTheme.Colors.ArtworkPanelScrollBar    ' otherwise gets overriden by the customthemes colors
        End Sub

        ''' <summary>
        ''' picturesPanel is already built by its field initialiser, because instance initialisers
        ''' run before the constructor body. The sub-header baseline is recorded so that the first
        ''' UpdateConfiguration does not count it as changed.
        ''' </summary>
        Public Sub New()
            Me.Controls.Add(picturesPanel)
            lastExpandedPanelSubHeader = MusicBee.Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.SubHeader
        End Sub

        Private Settings As ArtworkPanelSettings = Nothing

        ' used in Paint:
        Private ScrollBarColors As Skin.ScrollBarColorSet = artworkPanelColors.Body.ScrollBar

        ' filled in BuildPanel, used in Paint and mouse events:
        Private headerFiles As New List(Of GroupedFile)()
        Private headerRowPadding As New List(Of Integer)()
        Private headerInfo As New List(Of GroupHeaderInfo)()

        Private applySortVersion As Integer = 0     ' used to discard incomplete ApplySorting threads
        Private buildPanelVersion As Integer = 0    ' used to ignore obsolete pictures when cached pictures finish loading
        Private backingFilesReady As Boolean = False ' false if panel data needs repopulating after ApplySorting/IndexCoverPicturesInFiles
        ''' <summary>
        ''' Baseline for UpdateConfiguration, which clears the picture cache only when this option
        ''' has been toggled since the previous call.
        ''' </summary>
        Private lastDrawCircularArtistPicture As Boolean = MusicBee.Settings.GuiSettings.DrawCircularArtistPicture

        ''' <summary>
        ''' Stays False until the first UpdateConfiguration, so that call skips the rebuild and
        ''' cache-reset branches.
        ''' </summary>
        Private settingsInitialised As Boolean = False
        Private pictureGroupBy As PictureFileGrouping
        Private contentGroupBy As TagCode
        Private contentGroupingEnabled As Boolean
        Private albumContentGroupByArtist As Boolean
        Private yearSortingField As TagCode
        Private sortByPlaylistOrder As Boolean
        ''' <summary>
        ''' Starts as None, so the first UpdateConfiguration sees a change only if the configured
        ''' location is Bottom or Right.
        ''' </summary>
        Private showTracksLocation As AlbumTracksDisplayLocation = AlbumTracksDisplayLocation.None
        ''' <summary>
        ''' Nothing unless the track list is placed at the bottom or right; UpdateConfiguration
        ''' creates, replaces and disposes it.
        ''' </summary>
        Private tracksPanel As ArtworkTrackDetailsGrid
        Private picturesPanel As PicturesDisplayPanel = New PicturesDisplayPanel(Me)
        ''' <summary>
        ''' Keys are compared ignoring case, so "Abba" and "ABBA" share one count.
        ''' </summary>
        Private albumCount As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' These three baselines are refreshed at the end of each UpdateConfiguration and compared
        ''' on the next call.
        ''' </summary>
        Private lastFitPicturesToPanel As Boolean
        Private lastPictureRowHeight As Integer
        Private lastExpandedPanelSubHeader As TagCode
        Public ReadOnly Colors As ColorSet = artworkPanelColors.Body.Row

        ''' <summary>
        ''' Registers for application messages once the control exists; Dispose removes the
        ''' registration so the filter does not outlive the panel.
        ''' </summary>
        Protected Overrides Sub OnCreateControl()
            Application.AddMessageFilter(Me)
        End Sub

        ''' <summary>
        ''' Child panels are disposed before the base, and tracksPanel is set to Nothing so that
        ''' later checks treat it as absent.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            Application.RemoveMessageFilter(Me)
            If tracksPanel IsNot Nothing Then tracksPanel.Dispose() : tracksPanel = Nothing
            picturesPanel.Dispose()
            MyBase.Dispose(disposing)
        End Sub

        Public Overrides Sub Initialise()
            MyBase.Initialise()
            Font = Fonts.Default
        End Sub

        ''' <summary>
        ''' Called on every settings or view change. The order matters: grouping state first, then
        ''' the track grid, then the pictures panel, and last the rebuild decisions based on the
        ''' remembered baselines.
        ''' </summary>
        Public Overrides Sub UpdateConfiguration(Optional reset As Boolean = False)

            ' A change of picture grouping makes the current source files and header ranges
            ' meaningless, so they are dropped instead of being redrawn.
            If Not Me.isInitialised Then
                Me.Initialise()
                RefitControls()
            ElseIf (Settings.PictureGroupBy <> picturesPanel.Settings.PictureGroupBy) Then
                sourceFiles = {}
                headerFiles.Clear()
                picturesPanel.Clear(False, False)
            End If
            If Settings.ContentView.CustomViewName Is Nothing Then
                pictureGroupBy = Settings.PictureGroupBy
            Else
                ' A custom view takes its grouping from the layout, and video content uses the
                ' separate video grouping.
                pictureGroupBy = If(Settings.ContentLocation.Type <> ContentType.Video, Settings.Layout.PictureGroupBy, Settings.Layout.VideoPictureGroupBy)
            End If
            ' Drill-down tabs never show content grouping headers.
            If Not MusicBeeMain.currentTab.IsDrillDownOfMainContent Then
                If pictureGroupBy = PictureFileGrouping.Album Then
                    contentGroupBy = Settings.Layout.AlbumContentGroupBy
                    ' Grouping albums by Album only makes sense as first-character grouping.
                    ' Without it, grouping is switched off entirely.
                    If contentGroupBy = TagCode.Album AndAlso Not Settings.Layout.AlbumGroupByFirstCharacter Then contentGroupBy = TagCode.None
                    Select Case contentGroupBy
                        ' Artist-like tags mark the grouping as artist based, so albums are
                        ' grouped under people instead of other tags.
                        Case TagCode.AlbumArtist, TagCode.Artist, TagCode.Composer, TagCode.SortAlbumArtist, TagCode.SortArtist, TagCode.Conductor
                            albumContentGroupByArtist = True
                        Case Else
                            albumContentGroupByArtist = False
                    End Select
                    contentGroupingEnabled = contentGroupBy <> TagCode.None
                Else
                    ' Video (File) grouping never uses content grouping. Artist groupings use it
                    ' only with first-character grouping.
                    If pictureGroupBy <> PictureFileGrouping.File Then
                        contentGroupingEnabled = Settings.Layout.ArtistGroupByFirstCharacter
                    Else
                        contentGroupingEnabled = False
                    End If
                    contentGroupBy = If(contentGroupingEnabled, GetGroupByTagCode(False), TagCode.None)
                    albumContentGroupByArtist = False
                End If
            Else
                contentGroupingEnabled = False
                contentGroupBy = TagCode.None
                albumContentGroupByArtist = False
            End If

            sortByPlaylistOrder = False
            ' Playlist order can only be kept for album pictures of a playlist; for other cases
            ' the flag stays False.
            If pictureGroupBy = PictureFileGrouping.Album AndAlso Settings.ContentLocation.Type = ContentType.Playlist Then
                Dim playlist As SmartPlaylist = TryCast(Settings.ContentSourceFolder, SmartPlaylist)
                If playlist IsNot Nothing Then
                    ' A smart playlist keeps its order when its limit selects by the first
                    ' criterion, or when it is ranked. For example, SortOverride None with
                    ' SortingFields {Rank, Title} gives True, and so ApplySorting leaves
                    ' sourceFiles untouched.
                    sortByPlaylistOrder = If(playlist.Query.LimitEnabled AndAlso playlist.Query.LimitSelectedBy = 0,
                                            True,
                                            playlist.SortOverride = DefinedSortOrder.Rank OrElse
                                            (playlist.SortOverride = DefinedSortOrder.None AndAlso
                                            playlist.SortingFields.Length > 0 AndAlso playlist.SortingFields(0).Field = TagCode.Rank))
                Else
                    ' Other playlists follow the user's natural-order option.
                    sortByPlaylistOrder = MusicBee.Settings.PanelConfiguration.ArtworkPanel.UseNaturalOrderForPlaylists
                End If
            End If

            ' Kept so that a direct switch between bottom and right can trigger a refit further
            ' down.
            Dim lastShowTracksLocation As AlbumTracksDisplayLocation = showTracksLocation
            ' A Music Explorer drill-down always shows tracks in place, whatever the configured
            ' location.
            showTracksLocation = If(Settings.IsMusicExplorerDrillDown,
                                AlbumTracksDisplayLocation.InPlace,
                                MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.PanelLocation)
            ' This depends on the enum order: any location value at or above Bottom is treated as
            ' a docked grid.
            If showTracksLocation >= AlbumTracksDisplayLocation.Bottom Then ' Bottom or right 
                ' Bottom and right grids use different class ids. A grid of the other class is
                ' disposed and rebuilt, not reconfigured.
                Dim classId = If(showTracksLocation = AlbumTracksDisplayLocation.Bottom, ControlClassId.ArtworkTrackDetailsBottom, ControlClassId.ArtworkTrackDetailsRight)
                Dim sideBarListType = If(pictureGroupBy <> PictureFileGrouping.Album,
                                         MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.SideBarArtistsListType,
                                         MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.SideBarTracksListType)
                Dim updateData = False
                If tracksPanel IsNot Nothing AndAlso tracksPanel.ClassId <> classId Then
                    tracksPanel.Dispose()
                    tracksPanel = Nothing
                End If
                If tracksPanel Is Nothing Then
                    ' A new grid is filled with data only once the application window is
                    ' displayed; during startup it stays empty.
                    updateData = MusicBeeApplication.State = ApplicationState.Displayed
                    picturesPanel.CloseSelectedPicture()
                    tracksPanel = New ArtworkTrackDetailsGrid(classId)
                    tracksPanel.Settings.ContentLocation = New ContentLocation(ContentType.Music)
                    tracksPanel.Settings.TrackDetailLayout = MusicBee.Settings.LayoutConfiguration.TrackDetailLayout
                    tracksPanel.Settings.AlbumAndTracksLayout = MusicBee.Settings.LayoutConfiguration.AlbumAndTracksLayout
                    ' The same default tag-list view entry is used for the in-place track detail
                    ' fields further down.
                    Dim defaultTagListHeaders As ContentViewConfiguration = MusicBee.Settings.LayoutConfiguration.ContentView(1, 0)
                    tracksPanel.Settings.GroupingField = defaultTagListHeaders.GroupingField
                    RefitControls()
                Else
                    ' An existing grid is refilled only when the configured list type changed.
                    updateData = sideBarListType <> tracksPanel.Settings.ListType
                End If
                tracksPanel.PictureGroupBy = pictureGroupBy
                tracksPanel.Settings.ContentLocation = Settings.ContentLocation
                If showTracksLocation = AlbumTracksDisplayLocation.Right Then    ' sidebar
                    tracksPanel.Settings.ContentView = New ContentView(ContentLayout.Columns)
                    tracksPanel.Settings.ListType = sideBarListType
                    tracksPanel.Settings.TrackDetailLayout = MusicBee.Settings.LayoutConfiguration.TrackDetailLayout
                    tracksPanel.Settings.AlbumAndTracksLayout = MusicBee.Settings.LayoutConfiguration.AlbumAndTracksLayout
                    ' Empty sidebar fields are replaced by a default field list and written back
                    ' to the global settings, so later calls find them set.
                    If MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.SideBarFields.Length = 0 Then MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.SideBarFields = FieldHelper.GetFields(TagCode.StatusAlert, TagCode.DiscAndTrackNo, TagCode.Title)
                    tracksPanel.Settings.Fields = MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.SideBarFields
                    tracksPanel.Settings.SortColumns = MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.SideBarSortColumns
                    tracksPanel.Settings.SortOverride = MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.SideBarSortOverride
                    tracksPanel.Settings.GroupingField = If(pictureGroupBy <> PictureFileGrouping.Album,
                                                            MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.SideBarArtistsGroupingField,
                                                            MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.SideBarTracksGroupingField)
                    tracksPanel.Settings.ThumbListFieldsLeft = MusicBee.Settings.PanelConfiguration.PlayingTracks.SideBar.LeftThumbFields
                    tracksPanel.Settings.ThumbListFieldsRight = MusicBee.Settings.PanelConfiguration.PlayingTracks.SideBar.RightThumbFields
                    tracksPanel.Settings.ThumbListFontLeft = MusicBee.Settings.PanelConfiguration.PlayingTracks.SideBar.LeftThumbFonts
                    tracksPanel.Settings.ThumbListFontRight = MusicBee.Settings.PanelConfiguration.PlayingTracks.SideBar.RightThumbFonts
                    tracksPanel.Settings.ThumbListContrastLeft = MusicBee.Settings.PanelConfiguration.PlayingTracks.SideBar.LeftThumbContrast
                    tracksPanel.Settings.ThumbListContrastRight = MusicBee.Settings.PanelConfiguration.PlayingTracks.SideBar.RightThumbContrast
                Else
                    ' Album pictures, or the option to always show track detail, give a column
                    ' list of tracks. Artist pictures otherwise get large album-and-tracks
                    ' thumbnails with no sort columns.
                    If pictureGroupBy = PictureFileGrouping.Album OrElse MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.AlwaysShowTrackDetail Then
                        tracksPanel.Settings.ContentView = New ContentView(ContentLayout.Columns)
                        tracksPanel.Settings.ListType = MediaListType.TrackDetail
                        Dim defaultTagListHeaders As ContentViewConfiguration = MusicBee.Settings.LayoutConfiguration.ContentView(1, 0)
                        tracksPanel.Settings.Fields = defaultTagListHeaders.Fields
                        tracksPanel.Settings.SortColumns = defaultTagListHeaders.SortColumns
                        tracksPanel.Settings.SortOverride = defaultTagListHeaders.SortOverride
                    Else
                        tracksPanel.Settings.ContentView = New ContentView(ContentLayout.Thumbnails)
                        tracksPanel.Settings.ListType = MediaListType.LargeAlbumAndTracks
                        tracksPanel.Settings.AlbumAndTracksLayout = MusicBee.Settings.LayoutConfiguration.AlbumAndTracksLayout
                        tracksPanel.Settings.Fields = MusicBee.Settings.LayoutConfiguration.ContentView(1, 1).Fields
                        tracksPanel.Settings.SortColumns = {}
                    End If
                End If
                tracksPanel.Settings.AllowSortOverride = True
                ' AndAlso binds tighter than OrElse, so the header is allowed for any non-artist
                ' grouping, or for any grouping with more than one picture selected. For example,
                ' Artist grouping with two pictures selected gives True.
                tracksPanel.Settings.AllowArtworkHeader = pictureGroupBy <> PictureFileGrouping.Artist AndAlso pictureGroupBy <> PictureFileGrouping.SortArtist AndAlso pictureGroupBy <> PictureFileGrouping.AlbumArtist AndAlso pictureGroupBy <> PictureFileGrouping.SortAlbumArtist OrElse picturesPanel.SelectedIndices.Count > 1
                tracksPanel.UpdateConfiguration(False)
                If Not Me.Controls.Contains(tracksPanel) Then Me.Controls.Add(tracksPanel)
                ' The grid is refilled from the current selection only when it is new or its list
                ' type changed, and only if source files exist.
                If updateData AndAlso sourceFiles IsNot Nothing Then PopulateSelectedTracksList(Nothing)
            ElseIf tracksPanel IsNot Nothing Then
                RefitControls()
                tracksPanel.Dispose()
                tracksPanel = Nothing
            ElseIf showTracksLocation = AlbumTracksDisplayLocation.None OrElse
                MusicBee.Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.SubHeader <> lastExpandedPanelSubHeader Then
                picturesPanel.CloseSelectedPicture()
            End If
            lastExpandedPanelSubHeader = MusicBee.Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.SubHeader

            Settings.ExternalFileDragDropEffect = FileHelper.GetAllowedFileOperations(Settings.ContentLocation.Type, False)
            ' The pictures panel shares this same Settings object, so changes made above are
            ' visible to it.
            picturesPanel.Settings = Settings
            picturesPanel.UpdateConfiguration(False)

            If Not settingsInitialised Then
                settingsInitialised = True
            ElseIf reset AndAlso EffectiveContentGroupingEnabled AndAlso
                (Settings.Layout.FitPicturesToPanel <> lastFitPicturesToPanel OrElse picturesPanel.RowHeight <> lastPictureRowHeight) Then
                RebuildContentGrouping(False, Nothing)
            ElseIf MusicBee.Settings.GuiSettings.DrawCircularArtistPicture <> lastDrawCircularArtistPicture AndAlso pictureGroupBy <> PictureFileGrouping.Album _
                AndAlso Not Settings.Layout.AlwaysShowAlbums Then
                Dim state As PanelState = GetState(False)
                picturesPanel.ClearPictureCache()
                picturesPanel.ShowPanel(state)
            End If
            ' The refit done when the grid is created runs before the grid is added to Controls,
            ' so a direct bottom-to-right or right-to-bottom switch refits again once the new grid
            ' is in place.
            If (lastShowTracksLocation = AlbumTracksDisplayLocation.Bottom AndAlso showTracksLocation = AlbumTracksDisplayLocation.Right) OrElse
                (lastShowTracksLocation = AlbumTracksDisplayLocation.Right AndAlso showTracksLocation = AlbumTracksDisplayLocation.Bottom) Then _
                RefitControls()

            ' Baselines are updated last, so the next call compares against this call's final
            ' values.
            lastDrawCircularArtistPicture = MusicBee.Settings.GuiSettings.DrawCircularArtistPicture
            lastPictureRowHeight = picturesPanel.RowHeight
            lastFitPicturesToPanel = Settings.Layout.FitPicturesToPanel
        End Sub

        Public Sub UpdateExpandedPanelSettings()
            picturesPanel.UpdateExpandedPanelSettings()
        End Sub

        Public Sub SetHeight(height As Integer)
            picturesPanel.SetHeight(height)
        End Sub

        ''' <summary>
        ''' True means auto-hidden vertical scroll bars; False removes the scroll bars.
        ''' </summary>
        Public Property HideScrollBars As Boolean
            Get
                Return picturesPanel.AutoHideScrollBars
            End Get
            Set
                picturesPanel.AutoHideScrollBars = Value
                picturesPanel.ScrollBars = If(Value, ScrollBars.Vertical, ScrollBars.None)
            End Set
        End Property

#Region " Headers "
        Protected Overrides ReadOnly Property HasHeader(headerSide As Side) As Boolean
            Get
                ' The right header reads the configured track list location directly, not the
                ' location chosen in UpdateConfiguration.
                Return headerSide = Side.Left OrElse (headerSide = Side.Right AndAlso MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.PanelLocation = AlbumTracksDisplayLocation.Right)
            End Get
        End Property

        ''' <summary>
        ''' Texts are localised with English fallbacks. Album gives "Albums", File gives "Videos"
        ''' and every other grouping gives "Artists". The right side gives "Tracks" only while the
        ''' list is docked there; otherwise the result is Nothing.
        ''' </summary>
        Protected Overrides ReadOnly Property HeaderText(headerSide As Side, Optional abbreviate As Boolean = False) As String
            Get
                If headerSide = Side.Left Then
                    Select Case pictureGroupBy
                        Case PictureFileGrouping.Album : Return Localisation.GetTranslation("Main.msg.Albums2", "Albums")
                        Case PictureFileGrouping.File : Return Localisation.GetTranslation("Main.msg.Videos", "Videos")
                        Case Else : Return Localisation.GetTranslation("UC.msg.Artists", "Artists")
                    End Select
                ElseIf headerSide = Side.Right AndAlso MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.PanelLocation = AlbumTracksDisplayLocation.Right Then
                    Return Localisation.GetTranslation("Stat.msg.Tracks", "Tracks")
                End If
                Return Nothing
            End Get
        End Property

        Protected Overrides ReadOnly Property SelectorMargin(headerSide As Side) As Integer
            Get
                ' On the right, the header selector is offset by the width of the track list.
                Return If(headerSide = Side.Right, MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.PanelWidth, 0)
            End Get
        End Property
#End Region

#Region " Focusing and Selection "
        ''' <summary>
        ''' The panel counts as focused when it or either child has focus.
        ''' </summary>
        Public Overrides ReadOnly Property Focused As Boolean
            Get
                Return MyBase.Focused OrElse picturesPanel.Focused OrElse (tracksPanel IsNot Nothing AndAlso tracksPanel.Focused)
            End Get
        End Property

        Public ReadOnly Property PicturesPanelFocused As Boolean Implements IMainMediaFilePanel.PicturesPanelFocused
            Get
                Return picturesPanel.Focused
            End Get
        End Property

        ''' <summary>
        ''' Keyboard focus always goes to the pictures panel, also when the panel is made visible.
        ''' </summary>
        Public Overrides Sub Focus()
            picturesPanel.Focus()
        End Sub

        Public Overrides Property Visible As Boolean
            Get
                Return MyBase.Visible
            End Get
            Set(value As Boolean)
                MyBase.Visible = value
                If value Then Me.Focus()
            End Set
        End Property

        Public ReadOnly Property ContentOrigin As ContentLocation Implements IMediaFileGrid.ContentOrigin
            Get
                Return Settings.ContentLocation
            End Get
        End Property

        ''' <summary>
        ''' selectedFile is the source index of the first selected picture's range, or -1. When
        ''' included is Nothing, no filter is applied and every source file is returned.
        ''' </summary>
        Public Function GetDisplayedFiles() As ItemList(Of MediaFile) Implements IMediaFileGrid.GetDisplayedFiles
            Dim selectedFile As Integer = If(picturesPanel.SelectedIndices.Count = 0, -1, headerFiles(picturesPanel.SelectedIndices(0)).SourceIndex)
            If included Is Nothing Then Return New ItemList(Of MediaFile)(sourceFiles, selectedFile)

            Dim displayedFiles As New ItemList(Of MediaFile)()
            Select Case pictureGroupBy
                ' The selection is mapped to its position in the filtered list. For example, with
                ' included = {True, False, True} and selectedFile 2, SelectedIndex becomes 1.
                Case PictureFileGrouping.Album, PictureFileGrouping.File
                    For n As Integer = 0 To sourceFiles.Length - 1
                        If included(n) Then
                            If n = selectedFile Then displayedFiles.SelectedIndex = displayedFiles.Count
                            displayedFiles.Add(sourceFiles(n))
                        End If
                    Next
                Case Else
                    ' Artist groupings join the source ranges SourceIndex..EndIndex of every
                    ' header in display order, and leave SelectedIndex unset.
                    For n As Integer = 0 To headerFiles.Count - 1
                        With headerFiles(n)
                            For i As Integer = .SourceIndex To .EndIndex
                                displayedFiles.Add(sourceFiles(i))
                            Next
                        End With
                    Next
            End Select
            Return displayedFiles
        End Function

        Public ReadOnly Property SelectedFiles As ItemList(Of MediaFile) Implements IMainMediaFilePanel.SelectedFiles
            Get
                ' The track grid wins only while it has a selected row; otherwise the files of the
                ' selected pictures are used.
                Return If(tracksPanel Is Nothing OrElse tracksPanel.SelectedIndex = -1, picturesPanel.SelectedFiles, tracksPanel.GetSelectedFiles())
            End Get
        End Property

        Private Function IMediaFileGrid_GetSelectedFiles() As ItemList(Of MediaFile) Implements IMediaFileGrid.GetSelectedFiles
            Return SelectedFiles
        End Function

        Private Function IMediaFileGrid_GetSelectedFilesForEditing() As ItemList(Of MediaFile) Implements IMediaFileGrid.GetSelectedFilesForEditing
            ' Editing works on the split form of the selected files, as returned by
            ' FileHelper.GetSplitFiles.
            Return FileHelper.GetSplitFiles(SelectedFiles, Nothing)
        End Function

        Public Function GetSelectedFilesForPlayback(action As PlayAction) As ItemList(Of MediaFile) Implements IMediaFileGrid.GetSelectedFilesForPlayback
            Return If(tracksPanel Is Nothing OrElse tracksPanel.SelectedIndex = -1, picturesPanel.GetSelectedFilesForPlayback(action), DirectCast(tracksPanel, IMediaFileGrid).GetSelectedFilesForPlayback(action))
        End Function

        Private Function IMediaFileGrid_GetSelectedIndices(indexType As SelectedIndexType) As Integer() Implements IMediaFileGrid.GetSelectedIndices
            ' Always returns picture indices, whatever indexType is asked for and whether or not
            ' the track grid has a selection.
            Return picturesPanel.SelectedIndices.ToArray()
        End Function

        Private Function IMediaFileGrid_GetSelectedFileCount() As Integer Implements IMediaFileGrid.GetSelectedFileCount
            Return If(tracksPanel Is Nothing OrElse tracksPanel.SelectedIndex = -1, picturesPanel.SelectedFiles.Count, tracksPanel.GetSelectedFileCount())
        End Function

#End Region

        Public ReadOnly Property SelectedArtist As String Implements IMainMediaFilePanel.SelectedArtist
            Get
                Return picturesPanel.SelectedArtist
            End Get
        End Property

        Public ReadOnly Property YearSortField As TagCode Implements IMainMediaFilePanel.YearSortField
            Get
                Return yearSortingField
            End Get
        End Property

        Public Function GotoNextFile(delta As Integer) As Boolean Implements IMediaFileGrid.GotoNextFile
            ' Unlike the selection queries, stepping goes to the track grid whenever the grid
            ' exists.
            Return If(tracksPanel Is Nothing, picturesPanel.GotoNextFile(delta), tracksPanel.GotoNextFile(delta))
        End Function

        Public Overloads Sub Invalidate(Optional resetCache As Boolean = False) Implements IMainMediaFilePanel.Invalidate
            If resetCache Then picturesPanel.ClearPictureCache()
            ' Passing True also invalidates the child panels.
            MyBase.Invalidate(True)
        End Sub

        Public Sub Clear(Optional resetSourceFiles As Boolean = False) Implements IMainMediaFilePanel.Clear
            ' Pending picture work is aborted first, so nothing repopulates the panel after it has
            ' been cleared.
            picturesPanel.Abort()
            ' Resetting the source files also drops the header ranges, which index into
            ' sourceFiles and would otherwise point past the new empty array.
            If resetSourceFiles Then
                sourceFiles = {}
                headerFiles.Clear()
                picturesPanel.Clear(False, True)
            Else
                picturesPanel.Clear(True, True)
            End If
            If tracksPanel IsNot Nothing AndAlso tracksPanel.ItemCount > 0 Then
                tracksPanel.Clear(False)
                tracksPanel.InvalidateGrid()
            End If
        End Sub

        Public Overloads Sub Reset(Optional resetTopIndex As Boolean = True, Optional resetCache As Boolean = True) Implements IMainMediaFilePanel.Reset
            ' The abort is started on a background task, so the Clear below runs without waiting
            ' for it.
            If resetCache Then Task.Factory.StartNew(Sub() picturesPanel.Abort())
            picturesPanel.Clear(True, False)
            If tracksPanel IsNot Nothing AndAlso tracksPanel.ItemCount > 0 Then tracksPanel.Reset(resetTopIndex, True)
        End Sub

        Public Sub SetSourceFiles(sourceFiles As MediaFile()) Implements IMainMediaFilePanel.SetSourceFiles
            picturesPanel.Abort()

            ' ApplySorting sorts sourceFiles in place. For playlists, originalSourceFiles gets its
            ' own copy so the playlist order is kept; other content shares the same array. An
            ' empty input gives upper bound -1, which is an empty copy.
            If Settings.ContentLocation.Type <> ContentType.Playlist Then
                originalSourceFiles = sourceFiles
            Else
                originalSourceFiles = New MediaFile(sourceFiles.Length - 1) {}
                Array.Copy(sourceFiles, originalSourceFiles, sourceFiles.Length)
            End If

            Me.sourceFiles = sourceFiles
        End Sub

        Public Sub ApplySorting() Implements IMainMediaFilePanel.ApplySorting
            ' Marks the backing data stale and invalidates any sort still running, before the
            ' fields that depend on the new order are recomputed.
            backingFilesReady = False
            applySortVersion += 1
            yearSortingField = TagCode.None

            Select Case pictureGroupBy
                Case PictureFileGrouping.Album
                    ' Playlist order is kept, so sourceFiles stays as it was supplied and no year
                    ' field is set.
                    If sortByPlaylistOrder Then Return

                    Dim sortFields = DefinedSorting.GetSortingFields(SortingOrder, True)

                    ' Year-based grouping with Year as the first key: the header field is
                    ' remembered, and the key becomes YearOnly so records sort by year alone.
                    If sortFields.Count > 0 AndAlso (contentGroupBy = TagCode.YearOnly OrElse contentGroupBy = TagCode.Decade) AndAlso sortFields(0).Field = TagCode.Year Then
                        yearSortingField = If(contentGroupBy = TagCode.Decade, TagCode.Decade, sortFields(0).Field)
                        sortFields(0).Field = TagCode.YearOnly
                    End If
                    ' The grouping tag is put in front unless it is already the first key; Decade
                    ' counts as present when YearOnly leads. For example, Decade with {Year,
                    ' Album} becomes {YearOnly, Album} with nothing inserted, while Genre with
                    ' {Album} becomes {Genre ascending, Album}.
                    If contentGroupBy <> TagCode.None AndAlso (sortFields.Count = 0 OrElse sortFields(0).Field <> If(contentGroupBy = TagCode.Decade, TagCode.YearOnly, contentGroupBy)) Then
                        sortFields.Insert(0, New FieldSortOrder(contentGroupBy, SortOrder.Ascending))
                    End If
                    ' Without year grouping, a leading date, year or decade key still selects the
                    ' field used for year display.
                    If yearSortingField = TagCode.None AndAlso sortFields.Count > 0 Then
                        If Fields.GetDataType(sortFields(0).Field) = DataType.Date OrElse sortFields(0).Field = TagCode.YearOnly OrElse sortFields(0).Field = TagCode.Decade Then
                            yearSortingField = sortFields(0).Field
                        End If
                    End If

                    ' Sorts the array in place with the given comparer and field list, which is
                    ' why originalSourceFiles is copied for playlists.
                    Parallel.Sort(sourceFiles, New AlbumTrackComparer(sourceFiles, sortFields))
                Case PictureFileGrouping.File ' File (Videos)
                    ' Videos are ordered by title, with the file URL as a tiebreaker. Other
                    ' groupings are not sorted here.
                    Parallel.Sort(sourceFiles, New AlbumTrackComparer(sourceFiles, {TagCode.Title, TagCode.FileUrl}))
            End Select
        End Sub

        ''' <summary>
        ''' Filtering keeps the current sort order; it only marks the panel data stale and
        ''' invalidates earlier builds.
        ''' </summary>
        Public Sub ApplyFilter() Implements IMainMediaFilePanel.ApplyFilter
            backingFilesReady = False
            buildPanelVersion += 1
        End Sub

    End Class

End Class
