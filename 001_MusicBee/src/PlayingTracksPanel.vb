' Shows the tracks of the current play list in a hosted media list view, either the whole
' now-playing list or only the upcoming files, and passes the IMediaFileGrid and ISelectablePanel
' calls through to that view. The outer class holds the display settings and the theme colors.
' UpdateConfiguration copies them into the inner view, and RefitControls places an optional text
' finder above the list and a summary bar below it. The nested list view reloads itself when
' PlayManager events fire and adds an artwork-size submenu. Its nested grid toggles skip marks
' from the status column, turns removed rows into play-list indices, and supplies a context menu
' that adds plugin items when it opens and takes them out when it closes. Settings has to be
' filled in before UpdateConfiguration runs, because that call is what hands it to the inner view.
Imports MusicBee.Controls
Imports MusicBee.Media
Imports MusicBee.Settings

Friend Class PlayingTracksPanel
    Inherits Win32Control
    Implements IMediaFileGrid, ISelectablePanel

    ''' <summary>
    ''' Re-raised from the inner list's SelectedIndexChanged, with this panel as the sender and the
    ''' original event arguments.
    ''' </summary>
    Public Event SelectedIndexChanged(ByVal sender As Object, ByVal e As SelectedIndexChangedEventArgs)

    ''' <summary>
    ''' List view whose rows come from PlayManager. The four handlers added in the constructor are
    ''' removed in Dispose with the same delegates. Without that, the shared PlayManager events
    ''' would keep a reference to the disposed view and keep calling into it.
    ''' </summary>
    Protected NotInheritable Class PlayingTracksListView : Inherits MediaListView
        Protected loadedAlbumId As Long = -1
        Private pictureSizeMenuItem As CustomToolStripMenuItem
        Private pictureNoneMenuItem As CustomToolStripMenuItem
        Private pictureSmallMenuItem As CustomToolStripMenuItem
        Private pictureMediumMenuItem As CustomToolStripMenuItem

        Public Sub New(ByVal containerId As PanelContainer, Optional ByVal classId As ControlClassId = ControlClassId.Control)
            ' The grid type passed here is the nested PlayingTracksListViewGrid, so the skip
            ' toggling, removal mapping and context menu below apply to this list.
            MyBase.New(containerId, GetType(PlayingTracksListViewGrid), classId)
            AddHandler PlayManager.Ready, AddressOf PlayManager_Ready
            AddHandler PlayManager.PlaylistQueueChanged, AddressOf PlayManager_PlaylistQueueChanged
            AddHandler PlayManager.PlaylistChanged, AddressOf PlayManager_PlaylistChanged
            AddHandler PlayManager.PlaylistUpcomingTracksChanged, AddressOf PlayManager_UpcomingTracksChanged
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            RemoveHandler PlayManager.Ready, AddressOf PlayManager_Ready
            RemoveHandler PlayManager.PlaylistQueueChanged, AddressOf PlayManager_PlaylistQueueChanged
            RemoveHandler PlayManager.PlaylistChanged, AddressOf PlayManager_PlaylistChanged
            RemoveHandler PlayManager.PlaylistUpcomingTracksChanged, AddressOf PlayManager_UpcomingTracksChanged
            MyBase.Dispose(disposing)
        End Sub

        Protected Overrides Sub OnCreateControl()
            MyBase.OnCreateControl()
            ' If the player became ready before this control was created, the Ready event has
            ' already fired and would never reach it, so the first load is done here. Otherwise
            ' PlayManager_Ready does the load later.
            If PlayManager.IsReady Then PlayManager_Ready()
        End Sub

        Protected Overrides Sub CreateContextMenu()
            MyBase.CreateContextMenu()
            pictureSizeMenuItem = New CustomToolStripMenuItem(Localisation.GetTranslation(TagCode.Artwork, "Artwork"))
            pictureNoneMenuItem = New CustomToolStripMenuItem(Localisation.GetTranslation("Sys.msg.NotDisp", "Not Displayed"), AddressOf pictureNoneMenuItem_Click)
            pictureSmallMenuItem = New CustomToolStripMenuItem(Localisation.GetTranslation("NP.menu.SmaPicture", "Small Picture"), AddressOf pictureSmallMenuItem_Click)
            pictureMediumMenuItem = New CustomToolStripMenuItem(Localisation.GetTranslation("NP.menu.MedPicture", "Medium Picture"), AddressOf pictureMediumMenuItem_Click)
            pictureSizeMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {pictureNoneMenuItem, pictureSmallMenuItem, pictureMediumMenuItem})
            ' Inserts the Artwork submenu ahead of the base menu's last two items. For example,
            ' with 10 items it goes in at index 8.
            contextMenu.Items.Insert(contextMenu.Items.Count - 2, pictureSizeMenuItem)
        End Sub

        Protected Overrides Sub InitialiseContextMenu()
            MyBase.InitialiseContextMenu()
            ' The artwork submenu is shown only in the track-detail list type. The checks below
            ' run every time the menu is prepared, so they follow the current columns.
            pictureSizeMenuItem.Visible = (Settings.ListType = MediaListType.TrackDetail)
            Dim index As Integer = GetColumnIndex(TagCode.Artwork)
            ' Indeterminate serves as the marked state here. GetColumnIndex returns -1 when there
            ' is no artwork column, which marks "Not Displayed". Small or Medium is marked only
            ' when the column exists and the main panel's picture size matches.
            pictureNoneMenuItem.CheckState = If(index = -1, CheckState.Indeterminate, CheckState.Unchecked)
            pictureSmallMenuItem.CheckState = If(index <> -1 AndAlso PanelConfiguration.MainPanel.PictureSize = PictureSize.Small, CheckState.Indeterminate, CheckState.Unchecked)
            pictureMediumMenuItem.CheckState = If(index <> -1 AndAlso PanelConfiguration.MainPanel.PictureSize = PictureSize.Medium, CheckState.Indeterminate, CheckState.Unchecked)
        End Sub

        Private Sub pictureNoneMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
            SetPictureSize(PictureSize.None)
        End Sub

        Private Sub pictureSmallMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
            SetPictureSize(PictureSize.Small)
        End Sub

        Private Sub pictureMediumMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
            SetPictureSize(PictureSize.Medium)
        End Sub

        Private Sub PlayManager_Ready()
            LoadPlayingTracks()
        End Sub

        ''' <summary>
        ''' Picks both the source list and the row to scroll to. In the upcoming view the playing
        ''' track is row 0. In the full view, PlayManager.CurrentIndex is a source index, so the
        ''' grid converts it to a list row first.
        ''' </summary>
        Public Sub LoadPlayingTracks()
            Dim state As PanelState = GetState()
            Dim tracks As List(Of MediaFile)
            If Settings.NowPlayingShowUpcoming Then
                ' The upcoming files start with the playing track (if any).
                tracks = PlayManager.GetUpcomingFiles()
                state.GotoIndex = 0
            Else
                state.GotoIndex = mediaGrid.GetListIndexBySourceIndex(PlayManager.CurrentIndex)
                tracks = PlayManager.NowPlayingList
            End If
            LoadFiles(tracks, False, False, state, Nothing)
        End Sub

        ''' <summary>
        ''' Clearing SortColumns makes the reloaded list keep play order. The state is taken from
        ''' the grid with GetState(True), and disableGotoPlayingTrack is handed on, so the caller
        ''' can keep the list from jumping to the playing track. Unlike LoadPlayingTracks, this path
        ''' passes the synchronousArtworkRetrieval flag.
        ''' </summary>
        Private Sub PlayManager_PlaylistChanged(ByVal disableGotoPlayingTrack As Boolean)
            SortColumns = New ColumnSortOrder() {}
            Dim state As PanelState = mediaGrid.GetState(True)
            state.DisableGotoPlayingTrack = disableGotoPlayingTrack
            LoadFiles(If(Not Settings.NowPlayingShowUpcoming, PlayManager.NowPlayingList, PlayManager.GetUpcomingFiles()), False, synchronousArtworkRetrieval, state, Nothing)
        End Sub

        ''' <summary>
        ''' Upcoming-track changes only affect what is shown in the upcoming view, so the full view
        ''' ignores them.
        ''' </summary>
        Private Sub PlayManager_UpcomingTracksChanged()
            If Settings.NowPlayingShowUpcoming Then LoadPlayingTracks()
        End Sub

        Private Sub PlayManager_PlaylistQueueChanged(ByVal addRemove As Boolean)
            ' In the full view a queue change only repaints the grid and does not reload the
            ' files. In the upcoming view it does nothing here.
            If Not Settings.NowPlayingShowUpcoming Then grid.Invalidate()
        End Sub

        Protected Overrides Function PopupDragToLeftSidebarEnabled() As Boolean
            ' True only in the main application container while the left sidebar is hidden.
            Return (containerId = PanelContainer.MainApplication AndAlso MusicBeeMain.IsPanelHidden(ApplicationPanelId.LeftSidebar))
        End Function

        Protected Overrides Function ShowDragToLeftSidebarPopup() As Boolean
            Return mediaGrid.ShowDragToLeftSidebarPopup()
        End Function

        Protected Overrides Sub OnGridSelectedIndexChanged(ByVal e As SelectedIndexChangedEventArgs)
            MyBase.OnGridSelectedIndexChanged(e)
            ' Refreshes the status-bar summary after every selection change.
            mediaGrid.SetFileSummary()
        End Sub

        ''' <summary>
        ''' Grid with play-list behaviour: status-column skip toggling, removal mapped to play-list
        ''' indices, and the now-playing context menu.
        ''' </summary>
        Private NotInheritable Class PlayingTracksListViewGrid : Inherits MediaListViewGrid

            Public Sub New(ByVal parent As PlayingTracksListView)
                MyBase.New(parent)
                ' The theme's separator colors replace the base ones only when the now-playing
                ' theme sets a fore color. Otherwise the base grid's colors stay.
                If Not CurrentTheme.Colors.NowPlayingList.TrackSeparatorColors.ForeColor.IsEmpty Then trackDetailsSeparatorColors = CurrentTheme.Colors.NowPlayingList.TrackSeparatorColors
            End Sub

            Public Overrides Sub UpdateConfiguration(Optional ByVal reset As Boolean = False)
                MyBase.UpdateConfiguration(reset)
                ' In thumbnail view the wheel scrolls a third of the system line count, and at
                ' least 1. For example, 3 lines gives 1, 7 gives 2 and 2 gives 1. Outside the main
                ' panel the full line count is used. In the main panel's other list types the base
                ' value stays.
                If Settings.ListType = MediaListType.Thumbnail Then
                    ScrollMouseWheelIncrement = If(EnvironmentSettings.MouseWheelScrollLines < 3, 1, EnvironmentSettings.MouseWheelScrollLines \ 3)
                ElseIf Settings.ParentPanelId <> ApplicationPanelId.MainPanel Then
                    ScrollMouseWheelIncrement = EnvironmentSettings.MouseWheelScrollLines
                End If
            End Sub

            Public Overrides Function ShowDragToLeftSidebarPopup() As Boolean
                ' The popup is suppressed while the playlist manager is visible, whatever the base
                ' grid decides.
                Return (Not MusicBeeMain.IsPlaylistManagerVisible AndAlso MyBase.ShowDragToLeftSidebarPopup())
            End Function

            Public Overrides Sub SetFileSummary()
                ' Only touches the status text when summary stats are on. With no source files, an
                ' empty summary is sent.
                If Settings.ShowSummaryStats Then
                    If SourceFiles Is Nothing Then
                        MusicBeeMain.SetStatusSummaryText("")
                    Else
                        MusicBeeMain.SetStatusSummaryText(GetFileSummary(False))
                    End If
                End If
            End Sub

            Protected Overrides Sub OnEnter(ByVal e As EventArgs)
                ' When focus arrives with nothing selected, the first row that IsRowSelectable
                ' accepts is selected. If no row qualifies, the selection stays at -1.
                If SelectedIndex = -1 Then
                    For i As Integer = 0 To ItemCount - 1
                        If IsRowSelectable(i) Then
                            SetSelectedIndex(i, False, False)
                            Exit For
                        End If
                    Next
                End If
                MyBase.OnEnter(e)
            End Sub

            Protected Overrides Function PreProcessMouseDown(ByVal e As MouseEventArgs) As Boolean
                Dim args As ListViewHitInfo = GetHitInformation(e.Location)
                ' A left click on the status-alert column of a row that shows a file, outside
                ' thumbnail view, toggles that track's skip mark by its source index. It then
                ' returns True without passing the click to the base handler.
                If e.Button = MouseButtons.Left AndAlso Settings.ListType <> MediaListType.Thumbnail AndAlso args.ItemIndex <> -1 AndAlso backingFileList(args.ItemIndex).IsFileDisplayed AndAlso args.ColumnIndex = parent.GetColumnIndex(TagCode.StatusAlert) Then
                    ' In the large album-and-tracks layout with text on the right, only the last
                    ' 18 DPI-scaled pixels of the cell toggle skip. For example, in a 100 px cell
                    ' at 100% scale, a click at X up to 82 goes to normal handling.
                    If Settings.ListType = MediaListType.LargeAlbumAndTracks AndAlso Settings.AlbumAndTracksLayout.TextOnRight AndAlso args.SubItemMousePosition.X <= args.SubItem.Bounds.Width - Display.DpiScaledPx(18) Then Return MyBase.PreProcessMouseDown(e)
                    Dim fileIndex As Integer = backingFileList(args.ItemIndex).SourceIndex
                    If PlayManager.GetSkipIndexOf(fileIndex) = -1 Then
                        PlayManager.SkipAdd(New Integer() {fileIndex})
                    Else
                        PlayManager.SkipRemove(New Integer() {fileIndex})
                    End If
                    Return True
                End If
                Return MyBase.PreProcessMouseDown(e)
            End Function

            ''' <summary>
            ''' A permanent delete is handed to the application-wide removal. Otherwise the files
            ''' are only taken off the play list, and the playing index is adjusted to match.
            ''' </summary>
            Protected Overrides Sub RemoveSelectedFiles(ByVal files As List(Of MediaFile), ByVal forcePermanentDelete As Boolean)
                If forcePermanentDelete Then
                    MusicBeeMain.RemoveSelectedFiles(New ContentLocation(ContentType.NowPlaying), files, True)
                Else
                    Dim isCurrentFileRemoved As Boolean = False
                    Dim selectedIndices() As Integer = Me.SelectedIndices.ToArray()
                    Dim indexSet As New HashSet(Of Integer)()
                    Dim currentIndex As Integer = PlayManager.CurrentIndex
                    ' Walks the selection backwards, comparing each source index with the playing
                    ' index as it has been reduced so far. Rows with source index -1 have no file
                    ' and are skipped. For example, with playing index 5 and sources visited as 5
                    ' then 2: 5 matches, so the flag is set and the index becomes 4; then 2 is
                    ' below 4, so it becomes 3.
                    For i As Integer = selectedIndices.Length - 1 To 0 Step -1
                        Dim index As Integer = backingFileList(selectedIndices(i)).SourceIndex
                        If index <> -1 Then
                            If index = currentIndex Then
                                isCurrentFileRemoved = True
                                currentIndex -= 1
                            ElseIf index < currentIndex Then
                                currentIndex -= 1
                            End If
                            indexSet.Add(index)
                        End If
                    Next
                    ' The files that stay, in their original source order, for the full-view
                    ' removal call.
                    Dim remainingFiles As New List(Of MediaFile)(SourceFiles.Length)
                    For i As Integer = 0 To SourceFiles.Length - 1
                        If Not indexSet.Contains(i) Then remainingFiles.Add(SourceFiles(i))
                    Next
                    ' The selection is cleared before PlayManager changes the list, so no selected
                    ' row is left pointing at a removed file.
                    Me.SelectedIndices.Clear()
                    If Settings.NowPlayingShowUpcoming Then
                        If Settings.ListType = MediaListType.SmallAlbumAndTracks AndAlso selectedIndices.Length > 0 Then
                            ' Keeps only selected rows that lie inside backingFileList and show a
                            ' file, before they are renumbered below.
                            Dim displayedSelection As New List(Of Integer)(selectedIndices.Length)
                            For i As Integer = 0 To selectedIndices.Length - 1
                                If selectedIndices(i) < backingFileList.Length AndAlso backingFileList(selectedIndices(i)).IsFileDisplayed Then displayedSelection.Add(selectedIndices(i))
                            Next
                            selectedIndices = displayedSelection.ToArray()
                            ' hiddenRowsSeen counts the rows without a file seen so far, and each
                            ' selected row moves back by that count. For example, rows {0 no
                            ' file, 1, 2, 3 no file, 4} with 2 and 4 selected become 1 and 2.
                            ' The walk matches rows in ascending order, so it relies on
                            ' selectedIndices being sorted that way.
                            Dim indexTracked As Integer = 0
                            Dim hiddenRowsSeen As Integer = 0
                            For i As Integer = 0 To backingFileList.Length - 1
                                If indexTracked < selectedIndices.Length AndAlso i = selectedIndices(indexTracked) Then
                                    selectedIndices(indexTracked) -= hiddenRowsSeen
                                    indexTracked += 1
                                    If indexTracked = selectedIndices.Length Then Exit For
                                ElseIf Not backingFileList(i).IsFileDisplayed Then
                                    hiddenRowsSeen += 1
                                End If
                            Next
                        End If
                        ' In the upcoming view, row numbers are positions among the upcoming
                        ' files. PlayManager reports whether the playing track was among them, and
                        ' that replaces the flag worked out from source indices.
                        isCurrentFileRemoved = PlayManager.SetUpcomingFilesRemoved(selectedIndices)
                    Else
                        ' In the full view, PlayManager gets the list that remains, the selected
                        ' rows and the playing index already shifted for the removals.
                        PlayManager.SetPlaylistFilesRemoved(remainingFiles, selectedIndices, currentIndex)
                    End If
                    ' Runs only when the playing track was removed and files remain. Before
                    ' playback starts, only the upcoming view loads the next track. During
                    ' playback it moves to the next track if one follows, and otherwise stops. If
                    ' every file was removed, the player is left as it is here.
                    If isCurrentFileRemoved AndAlso remainingFiles.Count > 0 Then
                        If Not Player.PlayHasStarted Then
                            If Settings.NowPlayingShowUpcoming Then PlayManager.LoadNextTrack()
                        ElseIf PlayManager.IsAnyFollowingSongs Then
                            PlayManager.PlayNextTrack()
                        Else
                            PlayManager.Stop(-1)
                        End If
                    End If
                End If
            End Sub

            Protected Overrides Sub CreateContextMenu()
                ' Replaces the base grid's context menu with the now-playing menu.
                contextMenu = New PlayingTracksContextMenu(Me)
            End Sub

            Private NotInheritable Class PlayingTracksContextMenu : Inherits MediaListViewGrid.MediaContextMenu
                ''' <summary>
                ''' Holds the plugin items fetched in OnOpening, so that OnClosing removes exactly
                ''' those items.
                ''' </summary>
                Private nowPlayingMenuItems As System.Windows.Forms.ToolStripItem()
                ''' <summary>
                ''' Its text is set in OnOpening, so it always names the view the toggle switches
                ''' to.
                ''' </summary>
                Private ReadOnly toggleShowUpcomingMenuItem As New ToolStripCommandItem("", ApplicationCommand.ViewToggleShowUpcomingTracks)
                Private ReadOnly toggleShowUpcomingSeparator As New ToolStripSeparator()
                Private ReadOnly locatePlayingTrackMenuItem As New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.LoPlTr", "Jump to Playing Track"), ApplicationCommand.GeneralGotoNowPlayingTrack)

                Public Sub New(ByVal parent As PlayingTracksListViewGrid)
                    MyBase.New(parent, ContentType.NowPlaying)
                    removeMenuItem.Text = Localisation.GetTranslation("Main.menu.Remove", "Remove")
                    ' "Jump to Playing Track" and a separator go at the top of the search submenu.
                    searchMenuItem.DropDownItems.Insert(0, locatePlayingTrackMenuItem)
                    searchMenuItem.DropDownItems.Insert(1, New ToolStripSeparator())
                    ' Builds the whole menu order: the upcoming toggle first, then the play items,
                    ' the list, edit and tick sections, and the search submenu last.
                    Items.AddRange(New System.Windows.Forms.ToolStripItem() {toggleShowUpcomingMenuItem, toggleShowUpcomingSeparator})
                    Items.AddRange(playMenuItem.GetMenuItems())
                    Items.AddRange(New System.Windows.Forms.ToolStripItem() {listSectionSeparator, listMenuItem, New ToolStripSeparator(), locateMenuItem, editMenuItem, ratingTrackMenuItem, addToPlaylistMenuItem, sendToMenuItem, removeMenuItem,
                                                            tickedItemsMenuSeparator, tickSelectionMenuItem, untickSelectionMenuItem, selectUntickedMenuItem,
                                                            New ToolStripSeparator(), searchMenuItem})
                End Sub

                Protected Overrides Sub OnOpening(ByVal e As System.ComponentModel.CancelEventArgs)
                    MyBase.OnOpening(e)
                    toggleShowUpcomingMenuItem.Text = If(ownerGrid.Settings.NowPlayingShowUpcoming, Localisation.GetTranslation("Main.msg.ShPlyTracks", "Show Playing Tracks"), Localisation.GetTranslation("Main.msg.ShUpcTracks", "Show Upcoming Tracks"))
                    ' Both play items are reset and then set from the selection. Remove-from-queue
                    ' shows if any selected track is queued. The skip check follows only the first
                    ' selected track.
                    playMenuItem.RemoveFromQueueMenuItem.Visible = False
                    playMenuItem.SkipTrackMenuItem.Checked = False
                    ' In the upcoming view, the rows are the upcoming-file indices (the playing
                    ' track is the first of them).
                    Dim firstIndex As Boolean = True
                    For Each i As Integer In ownerGrid.SelectedIndices
                        Dim index As Integer
                        ' How a selected row becomes the index given to the queue and skip lookups
                        ' depends on the view. The upcoming view asks PlayManager. Non-artwork
                        ' lists call GetListIndexBySourceIndex, and artwork-oriented lists call
                        ' GetSourceIndexByListIndex.
                        If ownerGrid.Settings.NowPlayingShowUpcoming Then
                            index = PlayManager.GetUpcomingSourceFileIndex(i)
                        ElseIf Not ownerGrid.Settings.ArtworkOrientedListType Then
                            index = ownerGrid.GetListIndexBySourceIndex(i)
                        Else
                            index = ownerGrid.GetSourceIndexByListIndex(i)
                        End If
                        If PlayManager.GetQueueIndexOf(index) <> -1 Then playMenuItem.RemoveFromQueueMenuItem.Visible = True
                        If firstIndex Then
                            playMenuItem.SkipTrackMenuItem.Checked = (PlayManager.GetSkipIndexOf(index) <> -1)
                            firstIndex = False
                        End If
                    Next
                    listMenuItem.ClearBeforeMenuItem.Visible = True
                    ' Clear-before is always visible in this menu, but enabled only while a row is
                    ' selected.
                    listMenuItem.ClearBeforeMenuItem.Enabled = (ownerGrid.SelectedIndex <> -1)
                    nowPlayingMenuItems = PluginManager.GetContextMenuItems("NowPlaying")
                    ' Plugin items are appended only while the plugins separator is absent.
                    ' OnClosing removes that separator, so a repeated opening without a close does
                    ' not add the items twice.
                    If mainPluginMenuItems.Length > 0 OrElse nowPlayingMenuItems.Length > 0 Then
                        If Not Items.Contains(pluginsMenuSeparator) Then
                            Items.Add(pluginsMenuSeparator)
                            Items.AddRange(mainPluginMenuItems)
                            Items.AddRange(nowPlayingMenuItems)
                        End If
                    End If
                End Sub

                ''' <summary>
                ''' Removes the main plugin items and the now-playing plugin items in reverse order,
                ''' inside a single layout suspension. The separator goes last, which lets the next
                ''' OnOpening add the items again.
                ''' </summary>
                Protected Overrides Sub OnClosing(ByVal e As System.Windows.Forms.ToolStripDropDownClosingEventArgs)
                    MyBase.OnClosing(e)
                    If Items.Contains(pluginsMenuSeparator) Then
                        SuspendLayout()
                        For i As Integer = mainPluginMenuItems.Length - 1 To 0 Step -1
                            Items.Remove(mainPluginMenuItems(i))
                        Next
                        For i As Integer = nowPlayingMenuItems.Length - 1 To 0 Step -1
                            Items.Remove(nowPlayingMenuItems(i))
                        Next
                        Items.Remove(pluginsMenuSeparator)
                        ResumeLayout()
                    End If
                End Sub
            End Class
        End Class
    End Class

    ''' <summary>
    ''' Builds the inner list and fixes this panel's content. The rows come from the now-playing
    ''' location with no sort override and rank by position, and the fields and thumbnail layout
    ''' come from the play-list sidebar configuration. FilesLoaded is handled only in the
    ''' now-playing popup, so summaryStats is filled in only there.
    ''' </summary>
    Public Sub New(ByVal containerId As PanelContainer, Optional ByVal classId As ControlClassId = ControlClassId.Control)
        MyBase.New(CInt(classId))
        Me.containerId = containerId
        tracksPanel = New PlayingTracksListView(containerId, classId)
        tracksPanel.ColumnPadding = ColumnPadding.Left
        tracksPanel.ReadOnly = False
        ' If the theme sets no now-playing row background, all four color sets fall back to the
        ' general content colors. Otherwise the now-playing colors are used.
        If CurrentTheme.Colors.NowPlayingList.Row.Default.BackColor.IsEmpty Then
            ListHeaderColors = CurrentTheme.Colors.Content(0).Body.Header
            RowColors = CurrentTheme.Colors.FileListContent
            AlternateRowColors = CurrentTheme.Colors.Content(0).Body.AlternateRow
            ScrollBarColors = CurrentTheme.Colors.Panel.ScrollBar
        Else
            ListHeaderColors = CurrentTheme.Colors.NowPlayingList.Header
            RowColors = CurrentTheme.Colors.NowPlayingList.Row
            AlternateRowColors = CurrentTheme.Colors.NowPlayingList.AlternateRow
            ScrollBarColors = CurrentTheme.Colors.NowPlayingList.ScrollBar
        End If
        ' The panel itself takes no tab focus. Focus is sent to the inner list through the Focus
        ' override.
        TabStop = False
        Settings.SortOverride = DefinedSortOrder.None
        Settings.SortColumns = {}
        Settings.ContentLocation = New ContentLocation(ContentType.NowPlaying)
        Settings.Fields = PanelConfiguration.PlayingTracks.SideBar.TrackDetailFields.ToArray()
        Settings.ThumbListFieldsLeft = PanelConfiguration.PlayingTracks.SideBar.LeftThumbFields
        Settings.ThumbListFieldsRight = PanelConfiguration.PlayingTracks.SideBar.RightThumbFields
        Settings.ThumbListFontLeft = PanelConfiguration.PlayingTracks.SideBar.LeftThumbFonts
        Settings.ThumbListFontRight = PanelConfiguration.PlayingTracks.SideBar.RightThumbFonts
        Settings.ThumbListContrastLeft = PanelConfiguration.PlayingTracks.SideBar.LeftThumbContrast
        Settings.ThumbListContrastRight = PanelConfiguration.PlayingTracks.SideBar.RightThumbContrast
        Settings.RankUsingPosition = True
        Controls.Add(tracksPanel)
        AddHandler tracksPanel.KeyPress, AddressOf tracksPanel_KeyPress
        AddHandler tracksPanel.FieldsConfigurationChanged, AddressOf tracksPanel_FieldsConfigurationChanged
        AddHandler tracksPanel.ColumnsReordered, AddressOf tracksPanel_ColumnsReordered
        AddHandler tracksPanel.SelectedIndexChanged, AddressOf tracksPanel_SelectedIndexChanged
        If containerId = PanelContainer.NowPlayingPopup Then AddHandler tracksPanel.FilesLoaded, AddressOf tracksPanel_FilesLoaded
    End Sub

    Public Overrides Sub UpdateConfiguration(Optional ByVal reset As Boolean = False)
        ' Must be computed before tracksPanel.Settings is replaced below. It is true only after
        ' the first call, and only when the list type differs from the one the inner view last
        ' had. In that case the panel is fully reloaded instead of just invalidated.
        Dim updateSummaryBar As Boolean = (IsInitialised AndAlso Settings.ListType <> tracksPanel.Settings.ListType)
        IsInitialised = True
        ' Thumbnail view uses the row colors for the panel. Other views use the header colors with
        ' BackColor2 set equal to BackColor, giving a single-colour background.
        If Settings.ListType = MediaListType.Thumbnail Then
            Colors = RowColors
        Else
            Colors = ListHeaderColors
            Colors.Default.BackColor2 = Colors.Default.BackColor
        End If
        BackColor = RowColors.Default.BackColor
        tracksPanel.BackgroundMask = BackgroundMask
        tracksPanel.Header.Colors = ListHeaderColors
        tracksPanel.RowColors = RowColors
        tracksPanel.AlternateRowColors = AlternateRowColors
        tracksPanel.ScrollBarColors = ScrollBarColors
        tracksPanel.Settings = Settings
        tracksPanel.OverlayOpactity = OverlayOpactity
        tracksPanel.UpdateConfiguration(reset)
        If updateSummaryBar Then
            ' With the header hidden, the parent is repainted as well before the reload.
            If Not HeaderVisible Then Parent.Invalidate()
            tracksPanel.ReloadPanel(Nothing)
        ElseIf Settings.ListType = MediaListType.Thumbnail Then
            tracksPanel.InvalidateGrid()
        End If
    End Sub

    Public Overrides ReadOnly Property Focused() As Boolean
        Get
            Return tracksPanel.Focused
        End Get
    End Property

    Public Overrides Property Cursor() As Windows.Forms.Cursor
        Get
            Return MyBase.Cursor
        End Get
        Set(ByVal value As Windows.Forms.Cursor)
            MyBase.Cursor = value
            tracksPanel.Cursor = value
        End Set
    End Property

    Public ReadOnly Property FinderEnabled() As Boolean
        Get
            Return (finder IsNot Nothing AndAlso finder.Visible)
        End Get
    End Property

    Private ReadOnly Property SummaryBarBounds() As Rectangle
        Get
            ' The strip from the list's bottom edge to the panel's bottom. When the summary bar is
            ' off, RefitControls extends the list to the full height, so this strip has zero
            ' height.
            Return New Rectangle(0, tracksPanel.Bottom, Width, Height - tracksPanel.Bottom)
        End Get
    End Property

    Public Sub SetBackgroundImage(ByVal image As Win32.SynchronisedGdiBitmap, Optional ByVal sourceLocation As Point = Nothing)
        ' A SliderAlpha of 0 is treated as 200. The overlay color combines that alpha with the
        ' panel's default fore color.
        tracksPanel.SetBackgroundImage(image, sourceLocation, Color.FromArgb(If(Settings.SliderAlpha = 0, 200, Settings.SliderAlpha), Colors.Default.ForeColor))
    End Sub

    Public ReadOnly Property ContentOrigin() As ContentLocation Implements IMediaFileGrid.ContentOrigin
        Get
            Return tracksPanel.ContentOrigin
        End Get
    End Property

    Public Function GetDisplayedFiles() As ItemList(Of MediaFile) Implements IMediaFileGrid.GetDisplayedFiles
        ' These members call the inner view through the IMediaFileGrid interface, and the others
        ' call it directly. Either way the inner list is the single source of files and selection.
        Return DirectCast(tracksPanel, IMediaFileGrid).GetDisplayedFiles()
    End Function

    Public Function GetSelectedFiles() As ItemList(Of MediaFile) Implements IMediaFileGrid.GetSelectedFiles
        Return tracksPanel.GetSelectedFiles()
    End Function

    Public Function GetSelectedFilesForEditing() As ItemList(Of MediaFile) Implements IMediaFileGrid.GetSelectedFilesForEditing
        Return DirectCast(tracksPanel, IMediaFileGrid).GetSelectedFilesForEditing()
    End Function

    Public Function GetSelectedFilesForPlayback(ByVal [action] As PlayAction) As ItemList(Of MediaFile) Implements IMediaFileGrid.GetSelectedFilesForPlayback
        Return tracksPanel.GetSelectedFilesForPlayback([action])
    End Function

    Public Function GetSelectedIndices(ByVal indexType As SelectedIndexType) As Integer() Implements IMediaFileGrid.GetSelectedIndices
        Return DirectCast(tracksPanel, IMediaFileGrid).GetSelectedIndices(indexType)
    End Function

    Public Function GetSelectedFileCount() As Integer Implements IMediaFileGrid.GetSelectedFileCount
        Return tracksPanel.GetSelectedFileCount()
    End Function

    Public Function GotoFile(ByVal file As MediaFile) As Boolean
        Return tracksPanel.GotoFile(file)
    End Function

    Public Function GotoNextFile(ByVal delta As Integer) As Boolean Implements IMediaFileGrid.GotoNextFile
        Return tracksPanel.GotoNextFile(delta)
    End Function

    Public Sub GotoPlayingTrack()
        tracksPanel.GotoPlayingTrack()
    End Sub

    Public Function Find(ByVal text As String, Optional ByVal startFromSelected As Boolean = False, Optional ByVal searchType As DataType = DataType.String) As Boolean Implements IMediaFileGrid.Find
        Return tracksPanel.Find(text, startFromSelected, searchType)
    End Function

    Private Sub ISelectablePanel_ActivatePanel() Implements ISelectablePanel.ActivatePanel
        ' nothing to do here
    End Sub

    Private Function ISelectablePanel_GetPanels() As ISelectablePanel() Implements ISelectablePanel.GetPanels
        Return DirectCast(tracksPanel, ISelectablePanel).GetPanels()
    End Function

    Public Sub SelectAll(Optional ByVal [set] As Boolean = True) Implements IMediaFileGrid.SelectAll
        tracksPanel.SelectAll([set])
    End Sub

    Public Sub EnsureSelectedItemVisible() Implements IMediaFileGrid.EnsureSelectedItemVisible
        tracksPanel.EnsureSelectedItemVisible()
    End Sub

    Public Overrides Sub Focus()
        tracksPanel.Focus()
    End Sub

    ''' <summary>
    ''' Decides in the constructor whether FilesLoaded is handled.
    ''' </summary>
    Private ReadOnly containerId As PanelContainer
    ''' <summary>
    ''' Text drawn at the right of the summary bar. It stays Nothing until FilesLoaded sets it.
    ''' </summary>
    Private summaryStats As String
    ''' <summary>
    ''' The settings UpdateConfiguration hands to the inner view. The column handlers copy the
    ''' fields and sort columns back from that view.
    ''' </summary>
    Public Settings As New MediaListViewSettings
    Public ListHeaderColors, RowColors, AlternateRowColors As ColorSet
    Public ScrollBarColors As Skin.ScrollBarColorSet
    Public OverlayOpactity As Double = 0.3
    Public BackgroundMask As Color = Color.Empty
    ''' <summary>
    ''' Chooses which PanelConfiguration field list the column handlers save into. None counts as a
    ''' sidebar placement.
    ''' </summary>
    Protected parentPanelId As ApplicationPanelId = ApplicationPanelId.None
    Protected ReadOnly tracksPanel As PlayingTracksListView

    Public Sub Reload()
        tracksPanel.ReloadPanel(Nothing)
    End Sub

    ''' <summary>
    ''' Shows or hides the list's column header (the panel menu's header item). The control the
    ''' menu belongs to is repainted.
    ''' </summary>
    Public Sub SetHeaderBarVisibility(ByVal parentControl As Win32Control, ByVal visible As Boolean)
        Settings.HideHeader = Not visible
        UpdateConfiguration(False)
        ' Repaints a different parent only. UpdateConfiguration has already applied the change to
        ' this panel.
        If parentControl IsNot Nothing AndAlso parentControl IsNot Me Then parentControl.Invalidate()
    End Sub

    Public Sub RefreshFiles(ByVal files As IList(Of MediaFile), ByVal updatedField As TagCode) Implements IMediaFileGrid.RefreshFiles
        tracksPanel.RefreshFiles(files, updatedField)
    End Sub

    Protected Overrides Sub OnLayoutSizeChanged()
        RefitControls()
    End Sub

    Protected finder As TextFinderPanel = Nothing

    ''' <summary>
    ''' The finder, when visible, sits at the top and is the font height plus 9 scaled pixels tall.
    ''' The list starts below it, and the summary bar reserves the font height plus 8 scaled pixels
    ''' at the bottom. For example, with a 15 px font at 100% scale and both showing, the finder is
    ''' 24 px, the list spans Height - 47, and the bar gets 23 px.
    ''' </summary>
    Private Sub RefitControls()
        Dim finderHeight As Integer = 0
        If finder IsNot Nothing AndAlso finder.Visible Then
            finder.Bounds = New Rectangle(0, 0, Width, Display.DefaultFontHeight + Display.DpiScaledPx(9))
            finderHeight = finder.Height
        End If
        tracksPanel.Bounds = New Rectangle(0, finderHeight, Width, Height - If(Settings.ShowSummaryBar, finderHeight + Display.DefaultFontHeight + Display.DpiScaledPx(8), finderHeight))
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        ' The finder is drawn from this panel's paint, and only when its bounds meet the clip
        ' rectangle.
        If finder IsNot Nothing AndAlso finder.Visible Then
            If finder.Bounds.IntersectsWith(e.ClipRectangle) Then finder.OnPaint(New PaintEventArgs(e.Graphics, e.ClipRectangle))
        End If

        If Settings.ShowSummaryBar Then
            Dim barBounds As Rectangle = Me.SummaryBarBounds
            If barBounds.IntersectsWith(e.ClipRectangle) Then
                ' The bar uses the alternate-row colors. When their background equals the plain
                ' row background, the fill comes from summaryColors(0.01) instead.
                Dim summaryColors As ColorElement = CurrentTheme.Colors.Content(0).Body.AlternateRow.Default
                If summaryColors.BackColor = CurrentTheme.Colors.Content(0).Body.Row.Default.BackColor Then summaryColors.BackColor = summaryColors(0.01)
                Using brush As New SolidBrush(summaryColors.BackColor)
                    e.Graphics.FillRectangle(brush, barBounds)
                End Using
                ' The "Upcoming Tracks" label is drawn at the left and the stats at the right,
                ' both in the same bounds.
                If Settings.NowPlayingShowUpcoming Then summaryColors.DrawText(e.Graphics, Localisation.GetTranslation("Main.msg.UpcTracks", "Upcoming Tracks"), Fonts.Default, barBounds, ContentAlignment.MiddleLeft, TextPaddingStyle.Standard, TextTrimStyle.Clip, 0.45)
                If summaryStats IsNot Nothing Then summaryColors.DrawText(e.Graphics, summaryStats, Fonts.Default, barBounds, ContentAlignment.MiddleRight, TextPaddingStyle.Standard, TextTrimStyle.Clip, 0.45)
            End If
        End If
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' Every mouse-down is forwarded to the finder too, whether or not it is visible.
        If finder IsNot Nothing Then finder.OnMouseDown(e)
    End Sub

    Private Sub tracksPanel_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        ' Typing a printable character opens the finder and sends the key again so that the
        ' character goes into the finder. Control characters such as Enter and Backspace stay
        ' with the list. SendKeys reads + ^ % ~ ( { as keys, so those go in braces, which send
        ' the character itself; ) and } go as typed, as Mono refuses "{)}" and "{}}".
        If Not Char.IsControl(e.KeyChar) Then
            e.Handled = True
            ShowTrackFinder(True)
            SendKeys.Send(If("+^%~({".IndexOf(e.KeyChar) = -1, CStr(e.KeyChar), "{" & e.KeyChar & "}"))
        End If
    End Sub

    ''' <summary>
    ''' Copies the reordered fields and sort from the inner view, then saves a new list of the
    ''' fields into one configuration slot. Non-main, non-floating placements use the sidebar's
    ''' track fields. Otherwise, large album-and-tracks uses the bottom pane's album-and-track
    ''' fields, and every other type uses its track fields. UpdateConfiguration then pushes Settings
    ''' back to the view.
    ''' </summary>
    Private Sub tracksPanel_ColumnsReordered(ByVal sender As Object, ByVal e As ColumnsReorderedEventArgs)
        Settings.Fields = tracksPanel.Settings.Fields
        Settings.SortColumns = tracksPanel.Settings.SortColumns
        If parentPanelId <> ApplicationPanelId.MainPanel AndAlso parentPanelId <> ApplicationPanelId.Floating Then
            PanelConfiguration.PlayingTracks.SideBar.TrackDetailFields = New List(Of Field)(Settings.Fields)
        ElseIf Settings.ListType <> MediaListType.LargeAlbumAndTracks Then
            PanelConfiguration.PlayingTracks.BottomPane.TrackDetailFields = New List(Of Field)(Settings.Fields)
        Else
            PanelConfiguration.PlayingTracks.BottomPane.AlbumAndTrackFields = New List(Of Field)(Settings.Fields)
        End If
        UpdateConfiguration()
    End Sub

    ''' <summary>
    ''' The same save path as a column reorder, run when the field set itself changes.
    ''' </summary>
    Private Sub tracksPanel_FieldsConfigurationChanged(ByVal sender As Object, ByVal e As EventArgs)
        Settings.Fields = tracksPanel.Settings.Fields
        Settings.SortColumns = tracksPanel.Settings.SortColumns
        If parentPanelId <> ApplicationPanelId.MainPanel AndAlso parentPanelId <> ApplicationPanelId.Floating Then
            PanelConfiguration.PlayingTracks.SideBar.TrackDetailFields = New List(Of Field)(Settings.Fields)
        ElseIf Settings.ListType <> MediaListType.LargeAlbumAndTracks Then
            PanelConfiguration.PlayingTracks.BottomPane.TrackDetailFields = New List(Of Field)(Settings.Fields)
        Else
            PanelConfiguration.PlayingTracks.BottomPane.AlbumAndTrackFields = New List(Of Field)(Settings.Fields)
        End If
        UpdateConfiguration()
    End Sub

    Private Sub tracksPanel_SelectedIndexChanged(ByVal sender As Object, ByVal e As SelectedIndexChangedEventArgs)
        RaiseEvent SelectedIndexChanged(Me, e)
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        ' The finder gets the first chance at command keys. If it handles one, the key goes no
        ' further.
        Return If(finder IsNot Nothing AndAlso finder.ProcessCmdKey(msg, keyData), True, MyBase.ProcessCmdKey(msg, keyData))
    End Function

    Public ReadOnly Property TrackFinderVisible() As Boolean
        Get
            Return (finder IsNot Nothing AndAlso finder.Visible)
        End Get
    End Property

    ''' <summary>
    ''' The finder is created on the first show, and its two handlers are attached only then. Later
    ''' calls just toggle its visibility and refit the layout. Showing always moves focus to the
    ''' finder, and hiding moves it back to the list.
    ''' </summary>
    Public Overridable Sub ShowTrackFinder(ByVal show As Boolean)
        If show Then
            If finder Is Nothing Then
                finder = New TextFinderPanel(Me)
                AddHandler finder.FindText, AddressOf finder_FindText
                AddHandler finder.Closing, AddressOf finder_Closing
                RefitControls()
            ElseIf Not finder.Visible Then
                finder.Visible = True
                RefitControls()
            End If
            finder.Focus()
        ElseIf finder IsNot Nothing AndAlso finder.Visible Then
            finder.Visible = False
            RefitControls()
            tracksPanel.Focus()
        End If
    End Sub

    Private Sub finder_FindText(ByVal sender As Object, ByVal e As FindTextEventArgs)
        ' Each search continues from the current selection instead of the top of the list.
        tracksPanel.Find(e.Text, True)
    End Sub

    Private Sub finder_Closing(ByVal sender As Object, ByVal e As EventArgs)
        ShowTrackFinder(False)
    End Sub

    ''' <summary>
    ''' The setting is written first, and UpdateConfiguration copies it into the inner view before
    ''' the reload, so LoadPlayingTracks picks the right source. Leaving the upcoming view clears
    ''' the upcoming tracks unless shuffle is on.
    ''' </summary>
    Public Sub ShowUpcomingTracks(ByVal show As Boolean)
        Settings.NowPlayingShowUpcoming = show
        If Not Settings.NowPlayingShowUpcoming AndAlso Not PlayManager.ShuffleEnabled Then PlayManager.ClearUpcomingTracks()
        UpdateConfiguration()
        tracksPanel.LoadPlayingTracks()
    End Sub

    Private Sub tracksPanel_FilesLoaded()
        If Settings.ShowSummaryBar Then
            ' The summary text holds parts separated by a NUL character. The first two parts are
            ' joined for the bar, and only the bar's area is repainted.
            Dim filesSummary() As String = tracksPanel.GetFileSummary().Split(ChrW(0))
            summaryStats = filesSummary(0) & filesSummary(1)
            Invalidate(Me.SummaryBarBounds)
        End If
    End Sub
End Class
