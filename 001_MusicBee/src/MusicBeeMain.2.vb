' Builds the context menus for the main form's artwork panel and handles their clicks. The menus
' cover the view selector, sort-by, group-by, picture sizing and the right-hand sidebar track
' list. Menu items are created on the first request and then reused, and each later request only
' refreshes their visibility and check states. Click handlers write the choice into settings, call
' UpdateConfiguration(False), then reload the panel through LoadMediaPanel, LoadCurrentMediaPanel
' or RebuildContentGrouping. MainMediaListView is a thin adapter that forwards IMainMediaFilePanel
' calls to its MainMediaListViewGrid and stays subscribed to download status changes until it is
' disposed.
Option Strict On

Imports MusicBee.Controls
Imports MusicBee.Media

Partial Friend NotInheritable Class MusicBeeMain
    Inherits MusicBee.Controls.Form

    Partial Private Class MediaArtworkPanel
        Inherits Win32Control
        Implements IMainMediaFilePanel, IMediaFileGrid, ISelectablePanel, IMessageFilter

        ''' <summary>
        ''' Returns the panel's menu items for the Centre side under any filter. On the Right side
        ''' it returns the track-list type choices only for HeaderChildItems when the artwork
        ''' panel's tracks list is placed on the right. Every other combination gets Nothing.
        ''' </summary>
        Protected Overrides Function GetMenuItems(side As Side, filter As MenuItemFilter, activeControl As Boolean) As List(Of ToolStripItem)
            If side = Side.Centre Then
                Dim menuItems As New List(Of ToolStripItem)
                ' The header menu is built only once. The group-by drop-down order matters: index
                ' 0 is the Video (File) entry, index 1 a separator, indices 2 to 7 the artist and
                ' composer groupings, then a separator and the first-letter item last. Later code
                ' addresses items by these positions.
                If headerMenu Is Nothing Then
                    toggleHeaderMenuItem = New TogglePanelHeaderMenuItem(Me)
                    toggleHeaderSeparator = New ToolStripSeparator
                    headerMenu = New MusicBeeMain.MainPanelHeaderMenu(New MusicBeeMain.HeaderSelectorClickHandler(AddressOf SelectorItemClickHandler), AddressOf sortByMenu_DropDownOpening, AddressOf sortByMenuItem_Click)
                    headerMenu.GroupByMenuItem.DropDownItems.AddRange(
                         {New CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.Video", "Video"), AddressOf groupByMenu_ItemClick, PictureFileGrouping.File),
                          New ToolStripSeparator,
                          New CustomToolStripMenuItem(Media.Fields.GetDisplayTitle(Media.TagCode.AlbumArtist), AddressOf groupByMenu_ItemClick, PictureFileGrouping.AlbumArtist)})
                    headerMenu.GroupByMenuItem.DropDownItems.Add(New CustomToolStripMenuItem(Media.Fields.GetDisplayTitle(Media.TagCode.SortAlbumArtist), AddressOf groupByMenu_ItemClick, PictureFileGrouping.SortAlbumArtist))
                    headerMenu.GroupByMenuItem.DropDownItems.Add(New CustomToolStripMenuItem(Media.Fields.GetDisplayTitle(Media.TagCode.Artist), AddressOf groupByMenu_ItemClick, PictureFileGrouping.Artist))
                    headerMenu.GroupByMenuItem.DropDownItems.Add(New CustomToolStripMenuItem(Media.Fields.GetDisplayTitle(Media.TagCode.SortArtist), AddressOf groupByMenu_ItemClick, PictureFileGrouping.SortArtist))
                    headerMenu.GroupByMenuItem.DropDownItems.Add(New CustomToolStripMenuItem(Media.Fields.GetDisplayTitle(Media.TagCode.Composer), AddressOf groupByMenu_ItemClick, PictureFileGrouping.Composer))
                    headerMenu.GroupByMenuItem.DropDownItems.Add(New CustomToolStripMenuItem(Media.Fields.GetDisplayTitle(Media.TagCode.SortComposer), AddressOf groupByMenu_ItemClick, PictureFileGrouping.SortComposer))
                    artistGroupByFirstLetterMenuItem = New CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.UsFiLetOnl", "Group By First Letter"), AddressOf groupByFirstLetterMenuItem_Click)
                    headerMenu.GroupByMenuItem.DropDownItems.AddRange(
                         {New ToolStripSeparator,
                          artistGroupByFirstLetterMenuItem})
                End If
                ' Sort-by is offered only while pictures are grouped by album.
                headerMenu.SortByMenuItem.Visible = pictureGroupBy = PictureFileGrouping.Album

                Select Case filter
                    Case MenuItemFilter.HeaderParentAndChildItems, MenuItemFilter.PanelConfigParentItem
                        ' A HeaderParentAndChildItems request always gets the header toggle. A
                        ' PanelConfigParentItem request gets it only while the header is hidden,
                        ' so the header can be turned back on.
                        If filter = MenuItemFilter.HeaderParentAndChildItems OrElse Not HeaderVisible Then
                            toggleHeaderMenuItem.HeaderVisible = MusicBeeMain.GetHeaderBarVisible(ControlClassId.MainContent)
                            menuItems.AddRange({toggleHeaderMenuItem, toggleHeaderSeparator})
                        End If
                        ' An active custom view takes the check mark away from every built-in view
                        ' item below.
                        Dim hasCustomView As Boolean = Settings.ContentView.CustomViewName IsNot Nothing

                        ' Tracks and Album-and-Tracks are listed but never checked here, because
                        ' this panel always shows an artwork view.
                        headerMenu.TracksMenuItem.Checked = False
                        headerMenu.AlbumAndTracksMenuItem.Checked = False
                        menuItems.AddRange({headerMenu.TracksMenuItem, headerMenu.AlbumAndTracksMenuItem})

                        If Settings.ContentLocation.Type = ContentType.Video Then
                            ' For video content the single Videos entry stands in for Albums and
                            ' Artists. It is checked only when this control is the active one and
                            ' no custom view is set.
                            headerMenu.VideosMenuItem.CheckState = If(activeControl AndAlso Not hasCustomView, CheckState.Checked, CheckState.Unchecked)
                            menuItems.Add(headerMenu.VideosMenuItem)
                        Else
                            ' Albums and Artists are mutually exclusive: Albums is checked when
                            ' the saved grouping is Album and Artists for any other grouping. Both
                            ' are cleared when the control is inactive or a custom view applies.
                            headerMenu.AlbumsMenuItem.CheckState = If(activeControl AndAlso Settings.PictureGroupBy = PictureFileGrouping.Album AndAlso Not hasCustomView, CheckState.Checked, CheckState.Unchecked)
                            headerMenu.ArtistsMenuItem.CheckState = If(activeControl AndAlso Settings.PictureGroupBy <> PictureFileGrouping.Album AndAlso Not hasCustomView, CheckState.Checked, CheckState.Unchecked)
                            menuItems.AddRange({headerMenu.AlbumsMenuItem, headerMenu.ArtistsMenuItem})
                        End If
                        headerMenu.CustomViewsMenuItem.CheckState = If(activeControl AndAlso hasCustomView, CheckState.Checked, CheckState.Unchecked)
                        menuItems.Add(headerMenu.CustomViewsMenuItem)

                        ' Only the panel-configuration request ends with the separator and the
                        ' Customise entry.
                        If filter = MenuItemFilter.PanelConfigParentItem Then
                            menuItems.AddRange({headerMenu.Separator, headerMenu.CustomiseMenuItem})
                        End If
                        Return menuItems
                    ' Any other filter builds the panel's options menu: sort-by, group-by,
                    ' customise and the picture size slider.
                    Case Else
                        ' Group-by is hidden for Now Playing. Elsewhere it stays visible unless
                        ' the tab's custom search filter has a first condition on the current
                        ' group-by tag, Album or Artist with a default comparison type. Example:
                        ' grouped by Artist, with a first condition on Artist and no comparison
                        ' type, the item is hidden. Grouping by Album always keeps it visible.
                        headerMenu.GroupByMenuItem.Visible = Settings.ContentLocation.Type <> ContentType.NowPlaying AndAlso
                            (currentTab.CustomSearchFilter Is Nothing OrElse pictureGroupBy = PictureFileGrouping.Album OrElse currentTab.CustomSearchFilter.Conditions.Length = 0 _
                               OrElse (currentTab.CustomSearchFilter.Conditions(0).Field <> GetGroupByTagCode(True) _
                                    AndAlso currentTab.CustomSearchFilter.Conditions(0).Field <> TagCode.Album AndAlso currentTab.CustomSearchFilter.Conditions(0).Field <> TagCode.Artist) _
                               OrElse currentTab.CustomSearchFilter.Conditions(0).ComparisonType <> Nothing)
                        ' Playlist-order sorting locks the grouping, so group-by is disabled while
                        ' it is on.
                        headerMenu.GroupByMenuItem.Enabled = Not sortByPlaylistOrder

                        ' Items 0 and 1 (the Video grouping and its separator) appear only for
                        ' video content.
                        If Settings.ContentLocation.Type = ContentType.Video Then
                            headerMenu.GroupByMenuItem.DropDownItems(0).Visible = True
                            headerMenu.GroupByMenuItem.DropDownItems(1).Visible = True
                        Else
                            headerMenu.GroupByMenuItem.DropDownItems(0).Visible = False
                            headerMenu.GroupByMenuItem.DropDownItems(1).Visible = False
                        End If

                        ' Count - 3 leaves the trailing separator and first-letter item out of the
                        ' loop, and index 1 is skipped because it is a separator. Casting either
                        ' separator to CustomToolStripMenuItem would fail. With the ten items
                        ' built above, the loop visits indices 0 and 2 to 7.
                        For index As Integer = 0 To headerMenu.GroupByMenuItem.DropDownItems.Count - 3
                            If index <> 1 Then
                                Dim groupByItem = CType(headerMenu.GroupByMenuItem.DropDownItems(index), CustomToolStripMenuItem)
                                Dim groupBy = CType(groupByItem.Tag, PictureFileGrouping)
                                groupByItem.CheckState = If(pictureGroupBy = groupBy, CheckState.Checked, CheckState.Unchecked)
                            End If
                        Next
                        ' First-letter grouping has no meaning for File grouping. The item can
                        ' only show as checked while it is enabled.
                        artistGroupByFirstLetterMenuItem.Enabled = pictureGroupBy <> PictureFileGrouping.File
                        artistGroupByFirstLetterMenuItem.Checked = Settings.Layout.ArtistGroupByFirstCharacter AndAlso artistGroupByFirstLetterMenuItem.Enabled

                        ' Album grouping uses a separate group-by menu keyed by tag field
                        ' (contentGroupBy) instead of the PictureFileGrouping menu. It is built
                        ' once, on first need.
                        If pictureGroupBy = PictureFileGrouping.Album Then
                            If groupByMenuItem Is Nothing Then
                                groupByMenuItem = New CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.GrBy", "Group By"))
                                ' The "No Grouping" entry carries TagCode.None, so
                                ' groupByMenuItem_Click handles it like any field entry.
                                albumGroupByMenuItem = New CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.NoGroup", "No Grouping"), AddressOf groupByMenuItem_Click, TagCode.None)
                                groupByMenuItem.DropDownItems.Add(albumGroupByMenuItem)
                                groupByMenuItem.DropDownItems.Add(New ToolStripSeparator)

                                fieldsMenuItems = FieldsContextMenu.GetMenuItems({TagCode.Album, TagCode.Artist, TagCode.AlbumArtist, TagCode.Composer, TagCode.Decade, TagCode.Genre, TagCode.GenreCategory, TagCode.YearOnly}, {}, AddressOf groupByMenuItem_Click)

                                groupByMenuItem.DropDownItems.AddRange(fieldsMenuItems)
                                albumGroupByFirstLetterMenuItem = New CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.UsFiLetOnl", "Group By First Letter"), AddressOf groupByFirstLetterMenuItem_Click)
                                groupByMenuItem.DropDownItems.AddRange(
                                        {New ToolStripSeparator,
                                         albumGroupByFirstLetterMenuItem})
                            End If
                            ' Check states are resynchronised on every request, because the
                            ' grouping can change elsewhere between menu openings.
                            groupByMenuItem.Enabled = Not sortByPlaylistOrder
                            albumGroupByMenuItem.CheckState = If(contentGroupBy = TagCode.None, CheckState.Checked, CheckState.Unchecked)
                            FieldsContextMenu.SetMenuItemTickState(fieldsMenuItems, contentGroupBy)

                            ' First-letter grouping is disabled for YearOnly and Decade groupings
                            ' and whenever content grouping is off.
                            albumGroupByFirstLetterMenuItem.Enabled = contentGroupingEnabled AndAlso contentGroupBy <> TagCode.YearOnly AndAlso contentGroupBy <> TagCode.Decade
                            albumGroupByFirstLetterMenuItem.Checked = albumGroupByFirstLetterMenuItem.Enabled AndAlso Settings.Layout.AlbumGroupByFirstCharacter
                        End If
                        ' The picture-size label and padding labels are built once. With AutoSize
                        ' off, the label is sized by hand: its width is the measured text width
                        ' and its height is the default font height plus 6 DPI-scaled pixels. The
                        ' bottom-left alignment sits the text just above the slider. The padding
                        ' labels add 1 and 3 scaled pixels of spacing around the slider.
                        If pictureSizingLabel Is Nothing Then
                            pictureSizingLabel = New ToolStripLabel(Localisation.GetTranslation("Main.menu.picSize", "picture size:"))
                            pictureSizingLabel.AutoSize = False
                            pictureSizingLabel.Size = New Size(TextRendering.MeasureText(pictureSizingLabel.Text, Fonts.Default).Width, Display.DefaultFontHeight + Display.DpiScaledPx(6))
                            pictureSizingLabel.TextAlign = ContentAlignment.BottomLeft
                            pictureSizeMenuItem = New PictureSizingMenuItem(Me)
                            picturePaddingLabel1 = New ToolStripLabel() With {
                                .AutoSize = False,
                                .Height = Display.DpiScaledPx(1)}
                            picturePaddingLabel2 = New ToolStripLabel() With {
                                .AutoSize = False,
                                .Height = Display.DpiScaledPx(3)}
                        End If

                        ' The second slot holds whichever group-by menu matches the current
                        ' grouping: the tag-field menu for Album and the picture-grouping menu
                        ' otherwise.
                        menuItems.AddRange(
                                {headerMenu.SortByMenuItem,
                                 If(pictureGroupBy = PictureFileGrouping.Album, groupByMenuItem, headerMenu.GroupByMenuItem),
                                 headerMenu.Separator,
                                 headerMenu.CustomiseMenuItem,
                                 pictureSizingLabel,
                                 picturePaddingLabel1,
                                 pictureSizeMenuItem,
                                 picturePaddingLabel2})
                        Return menuItems
                End Select
            ElseIf side = Side.Right AndAlso filter = MenuItemFilter.HeaderChildItems AndAlso MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.PanelLocation = AlbumTracksDisplayLocation.Right Then
                Dim menuItems As New List(Of ToolStripItem)
                If trackDetailsMenuItem Is Nothing Then
                    trackDetailsMenuItem = New CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.TrDe", "Track Details"), AddressOf trackDetailsMenuItem_Click)
                    albumAndTracksMenuItem = New CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.AlanTr", "Album and Tracks"), AddressOf albumAndTracksMenuItem_Click)
                    thumbGridMenuItem = New CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.TrWithThu", "Track with Thumbnail"), AddressOf thumbGridMenuItem_Click)
                End If

                ' Album grouping and artist groupings keep separate sidebar list types. The three
                ' handlers below write to the same setting this line reads.
                Dim viewType As MediaListType = If(pictureGroupBy = PictureFileGrouping.Album, MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.SideBarTracksListType, MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.SideBarArtistsListType)

                trackDetailsMenuItem.CheckState = If(viewType = MediaListType.TrackDetail, CheckState.Checked, CheckState.Unchecked)
                albumAndTracksMenuItem.CheckState = If(viewType = MediaListType.SmallAlbumAndTracks, CheckState.Checked, CheckState.Unchecked)
                thumbGridMenuItem.CheckState = If(viewType = MediaListType.Thumbnail, CheckState.Checked, CheckState.Unchecked)
                menuItems.AddRange({trackDetailsMenuItem, albumAndTracksMenuItem, thumbGridMenuItem})
                Return menuItems
            End If
            ' No items are offered for other sides, or for the right side when the tracks list is
            ' placed elsewhere.
            Return Nothing
        End Function

        ''' <summary>
        ''' Ids 0 to 2 select album layouts. Id 3 selects variable-height artwork with the saved
        ''' default artist grouping. Id 20 opens the layout editor on the current tab's view, and
        ''' any other id is ignored.
        ''' </summary>
        Private Sub SelectorItemClickHandler(id As Integer, parameters As Object, parent As IHeaderPanel, activeControl As IMusicBeeControl, overlayControls As List(Of IMusicBeeControl))
            Select Case id
                Case 0
                    SetViewLayout(New ContentView(ContentLayout.Artwork), PictureFileGrouping.Album)
                Case 1
                    SetViewLayout(New ContentView(ContentLayout.AlbumAndTracks), PictureFileGrouping.Album)
                Case 2
                    SetViewLayout(New ContentView(ContentLayout.VariableHeightArtwork), PictureFileGrouping.Album)
                Case 3
                    SetViewLayout(New ContentView(ContentLayout.VariableHeightArtwork), MusicBee.Settings.PanelConfiguration.ArtworkPanel.DefaultArtistGrouping)
                Case 20 'set custom view layout
                    ' The Using block disposes the editor once its modal dialog closes.
                    Using layoutEditor As New PanelLayoutEditor(MusicBeeApplication.DefaultWindowLocation, -1, currentTab.ContentView, False)
                        layoutEditor.ShowDialog(Me)
                    End Using
            End Select
        End Sub

        ''' <summary>
        ''' Each sidebar list-type handler picks the album or artist setting by the current
        ''' grouping, matching the read in GetMenuItems, then applies it through
        ''' UpdateConfiguration(False).
        ''' </summary>
        Private Sub trackDetailsMenuItem_Click(sender As Object, e As EventArgs)
            If pictureGroupBy = PictureFileGrouping.Album Then
                MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.SideBarTracksListType = MediaListType.TrackDetail
            Else
                MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.SideBarArtistsListType = MediaListType.TrackDetail
            End If
            UpdateConfiguration(False)
        End Sub

        Private Sub albumAndTracksMenuItem_Click(sender As Object, e As EventArgs)
            If pictureGroupBy = PictureFileGrouping.Album Then
                MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.SideBarTracksListType = MediaListType.SmallAlbumAndTracks
            Else
                MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.SideBarArtistsListType = MediaListType.SmallAlbumAndTracks
            End If
            UpdateConfiguration(False)
        End Sub

        Private Sub thumbGridMenuItem_Click(sender As Object, e As EventArgs)
            If pictureGroupBy = PictureFileGrouping.Album Then
                MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.SideBarTracksListType = MediaListType.Thumbnail
            Else
                MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.SideBarArtistsListType = MediaListType.Thumbnail
            End If
            UpdateConfiguration(False)
        End Sub

        ''' <summary>
        ''' The tag-field grouping comes from the clicked item's Tag, and choosing the current
        ''' grouping does nothing. Switching to Album grouping also turns first-letter grouping on.
        ''' </summary>
        Private Sub groupByMenuItem_Click(sender As Object, e As EventArgs)
            Dim newGrouping As TagCode = CType(CType(sender, CustomToolStripMenuItem).Tag, TagCode)
            If newGrouping <> contentGroupBy Then
                Settings.Layout.AlbumContentGroupBy = newGrouping
                If newGrouping = TagCode.Album Then
                    Settings.Layout.AlbumGroupByFirstCharacter = True
                End If
                UpdateConfiguration(False)
                ' When included is set, the panel is reloaded with ApplySort. Otherwise the
                ' grouping is rebuilt in place, and the A-Z jump bar's year values are refreshed
                ' because a year-based grouping changes them.
                If included IsNot Nothing Then
                    LoadMediaPanel(currentTab, LoadAction.ApplySort, FilterSource.None, Nothing, True, False)
                Else
                    RebuildContentGrouping(True, Nothing)

                    AzJumpBar.SetYearValues(yearSortingField <> TagCode.None, yearSortingField, sourceFiles)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Toggles the first-letter flag that belongs to the current grouping. It copies
        ''' pictureGroupBy into Settings.PictureGroupBy before applying the configuration, then
        ''' rebuilds the grouping.
        ''' </summary>
        Private Sub groupByFirstLetterMenuItem_Click(sender As Object, e As EventArgs)
            If pictureGroupBy = PictureFileGrouping.Album Then
                Settings.Layout.AlbumGroupByFirstCharacter = Not Settings.Layout.AlbumGroupByFirstCharacter
            Else
                Settings.Layout.ArtistGroupByFirstCharacter = Not Settings.Layout.ArtistGroupByFirstCharacter
            End If
            Settings.PictureGroupBy = pictureGroupBy
            UpdateConfiguration(False)
            RebuildContentGrouping(True, Nothing)
        End Sub

        ''' <summary>
        ''' Runs each time the sort-by list opens and adjusts items by fixed position. Items 0 and 2
        ''' appear only for a playlist grouped by album, where item 0 shows the playlist-order
        ''' state. Items 1 and 10 are always hidden.
        ''' </summary>
        Private Sub sortByMenu_DropDownOpening(sender As Object, e As EventArgs)
            Dim sortByMenu As SortByContextMenuItem = CType(sender, SortByContextMenuItem)
            Dim dropDownItems As ToolStripItemCollection = sortByMenu.DropDownItems
            Dim naturalSortingEnabled As Boolean = False

            ' Playlist order is offered only for a playlist grouped by album.
            If Settings.ContentLocation.Type = ContentType.Playlist AndAlso pictureGroupBy = PictureFileGrouping.Album Then
                dropDownItems(0).Visible = True
                dropDownItems(2).Visible = True

                naturalSortingEnabled = sortByPlaylistOrder
                CType(dropDownItems(0), CustomToolStripMenuItem).CheckState = If(naturalSortingEnabled, CheckState.Checked, CheckState.Unchecked)
            Else
                dropDownItems(0).Visible = False
                dropDownItems(2).Visible = False
            End If
            dropDownItems(1).Visible = False

            ' While playlist order is on, DefinedSortOrder.None is passed in place of
            ' SortingOrder.
            sortByMenu.SetCheckedState(If(naturalSortingEnabled, DefinedSortOrder.None, SortingOrder))
            dropDownItems(10).Visible = False
        End Sub

        Private Sub sortByMenuItem_Click(sender As Object, e As EventArgs)
            Dim selectedSortByField As DefinedSortOrder = CType(CType(sender, CustomToolStripMenuItem).Tag, DefinedSortOrder)

            ' For a playlist grouped by album, choosing Rank switches on playlist order and any
            ' other field switches it off. The choice is stored as a setting only for playlists
            ' that are not smart playlists.
            If Settings.ContentLocation.Type = ContentType.Playlist AndAlso pictureGroupBy = PictureFileGrouping.Album Then
                sortByPlaylistOrder = selectedSortByField = DefinedSortOrder.Rank
                If Not File.IsSmartPlaylist(Settings.ContentLocation.Url) Then
                    MusicBee.Settings.PanelConfiguration.ArtworkPanel.UseNaturalOrderForPlaylists = sortByPlaylistOrder
                End If

                If sortByPlaylistOrder Then
                    ' Restores playlist order by copying the unsorted files back over sourceFiles.
                    ' It copies sourceFiles.Length elements, so originalSourceFiles must be at
                    ' least that long.
                    Array.Copy(originalSourceFiles, sourceFiles, sourceFiles.Length)
                End If
            End If

            ' None and Descending act on the direction bit only, and any other choice replaces the
            ' whole value. Example: with SortingOrder = Album Or Descending, None gives Album,
            ' while choosing Title gives plain Title and drops Descending.
            If sortByPlaylistOrder = False Then
                Select Case selectedSortByField
                    Case DefinedSortOrder.None
                        SortingOrder = SortingOrder And Not DefinedSortOrder.Descending
                    Case DefinedSortOrder.Descending
                        SortingOrder = SortingOrder Or DefinedSortOrder.Descending
                    Case Else
                        SortingOrder = selectedSortByField
                End Select
            End If
            ' Saves the tab state and sets GotoSelectedIndex, so the reload moves to the selected
            ' item.
            Dim state As ContentState = currentTab.SaveContentState(False)
            state.PanelState.GotoSelectedIndex = True
            LoadMediaPanel(currentTab, LoadAction.ApplySort, FilterSource.None, state, True, False)
        End Sub

        ''' <summary>
        ''' The previous video grouping is read before pictureGroupBy is overwritten, so the video
        ''' branch below can detect a switch to or from File grouping.
        ''' </summary>
        Private Sub groupByMenu_ItemClick(sender As Object, e As EventArgs)
            Dim previousVideoGrouping = currentTab.ArtworkPanelGroupBy(CInt(ContentType.Video))
            pictureGroupBy = CType(CType(sender, CustomToolStripMenuItem).Tag, PictureFileGrouping)

            ' Both arrays are indexed by the integer value of the content type. The default
            ' artist grouping is changed only for non-video content not grouped by album.
            Dim applyGrouping = Sub()
                                    currentTab.ArtworkPanelGroupBy(CInt(currentTab.ContentLocation.Type)) = pictureGroupBy
                                    MusicBee.Settings.LayoutConfiguration.ArtworkPictureGrouping(CInt(currentTab.ContentLocation.Type)) = pictureGroupBy
                                    If currentTab.ContentLocation.Type <> ContentType.Video AndAlso pictureGroupBy <> PictureFileGrouping.Album Then MusicBee.Settings.PanelConfiguration.ArtworkPanel.DefaultArtistGrouping = pictureGroupBy
                                End Sub

            ' Where the grouping is saved depends on the context, checked in this order: a
            ' drill-down saves it only when a parent grouping exists; a custom view saves it into
            ' its own layout; a predefined layout saves it into its container playlist; otherwise
            ' it is applied only for a standard artwork layout.
            If currentTab.IsDrillDownOfMainContent Then
                If currentTab.ArtworkPanelParentGroupBy <> Nothing Then
                    MusicBee.Settings.PanelConfiguration.ArtworkPanel.ArtistDrillDownPanelGroupBy = pictureGroupBy
                End If
            ElseIf Settings.ContentView.CustomViewName IsNot Nothing Then
                If Settings.ContentLocation.Type <> ContentType.Video Then
                    Settings.Layout.PictureGroupBy = pictureGroupBy
                Else
                    Settings.Layout.VideoPictureGroupBy = pictureGroupBy
                End If
                SaveCustomSettings()
            ElseIf currentTab.IsLayoutPredefined() Then
                Dim pl As PlaylistInfo = currentTab.PredefinedViewContainer(False)
                If pl IsNot Nothing Then
                    ' A container playlist with no layout of its own falls back to the tab and
                    ' global grouping arrays. A standard artwork layout stores the grouping on the
                    ' playlist, which is saved at once.
                    If pl.View.Layout = ContentLayout.None Then
                        applyGrouping()
                    Else
                        If pl.View.IsStandardArtworkLayout Then
                            pl.ArtworkGrouping = pictureGroupBy
                            pl.Save()
                            ' Album and File grouping are never made the default artist grouping.
                            If pictureGroupBy <> PictureFileGrouping.Album AndAlso pictureGroupBy <> PictureFileGrouping.File Then
                                MusicBee.Settings.PanelConfiguration.ArtworkPanel.DefaultArtistGrouping = pictureGroupBy
                            End If
                        End If
                    End If
                End If
            Else
                If currentTab.ContentView.IsStandardArtworkLayout Then applyGrouping()
            End If

            ' For video, leaving File grouping resets the sort to Album, and entering File
            ' grouping resets it to Title. Example: File to AlbumArtist gives Album sort, and
            ' Artist to File gives Title sort. Any other change keeps the sort order.
            If Settings.ContentLocation.Type = ContentType.Video Then
                If previousVideoGrouping = PictureFileGrouping.File AndAlso pictureGroupBy <> PictureFileGrouping.File Then
                    SortingOrder = DefinedSortOrder.Album
                ElseIf previousVideoGrouping <> PictureFileGrouping.File AndAlso pictureGroupBy = PictureFileGrouping.File Then
                    SortingOrder = DefinedSortOrder.Title
                End If

                Settings.PictureGroupBy = pictureGroupBy
                UpdateConfiguration(False)
                mainWindow.Invalidate()
            End If
            ' The panel is always reloaded with SetView, whichever context saved the grouping.
            LoadCurrentMediaPanel(LoadAction.SetView, FilterSource.None, Nothing, True)
        End Sub

        ''' <summary>
        ''' Copies the current layout into the named custom view's configuration and saves it. It
        ''' needs CustomViewName to be set, which holds for its only caller here.
        ''' </summary>
        Private Sub SaveCustomSettings()
            Dim config As ContentViewConfiguration = MusicBee.Settings.LayoutConfiguration.CustomViews.GetConfiguration(Settings.ContentView.CustomViewName)
            config.CustomArtworkLayout = Settings.Layout
            MusicBee.Settings.LayoutConfiguration.CustomViews.SaveConfiguration(Settings.ContentView.CustomViewName, config)
        End Sub

        Private Sub OnArtistLinkClicked(artistName As String)
            RaiseEvent ArtistLinkClicked(Me, artistName)
        End Sub

        ''' <summary>
        ''' Acts only when a tracks panel exists: it clears the picture selection and empties the
        ''' selected-tracks list.
        ''' </summary>
        Public Sub OnFilterClicked() Implements IMainMediaFilePanel.OnFilterClicked
            If tracksPanel IsNot Nothing Then
                picturesPanel.ClearSelectedIndices()
                PopulateSelectedTracksList(Nothing)
            End If
        End Sub

    End Class

    Partial Private Class MainMediaListView
        Inherits MediaListView
        Implements IMainMediaFilePanel


        ''' <summary>
        ''' The base class creates the grid from the type passed in, and the cast keeps a typed
        ''' reference to it. Only the main-content instance handles column sort changes.
        ''' </summary>
        Public Sub New(Optional classId As ControlClassId = ControlClassId.MainContent)
            MyBase.New(PanelContainer.MainApplication, GetType(MainMediaListViewGrid), classId)
            EnableDragSidebarPopup = True
            [ReadOnly] = False
            mediaGrid = CType(Me.grid, MainMediaListViewGrid)
            If classId = ControlClassId.MainContent Then
                columnSortHandler = New ColumnSortHandlerDelegate(AddressOf OnColumnSortOrderChanging)
            End If
            ' This handler is removed again in Dispose, so the download event does not keep
            ' calling into a disposed panel.
            AddHandler DownloadManager.DownloadStatusChanged, AddressOf DownloadManager_DownloadStatusChanged
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            RemoveHandler DownloadManager.DownloadStatusChanged, AddressOf DownloadManager_DownloadStatusChanged
            MyBase.Dispose(disposing)
        End Sub

        Protected Overrides ReadOnly Property SizingMode As PanelSizingMode
            Get
                Return PanelSizingMode.ResizableAutoFill
            End Get
        End Property

        Public ReadOnly Property YearSortField As TagCode Implements IMainMediaFilePanel.YearSortField
            Get
                Return mediaGrid.YearSortField
            End Get
        End Property

        ''' <summary>
        ''' The base panel is always invalidated. resetCache additionally makes the grid redraw its
        ''' pictures.
        ''' </summary>
        Public Overloads Sub Invalidate(Optional resetCache As Boolean = False) Implements IMainMediaFilePanel.Invalidate
            MyBase.Invalidate(True)
            If resetCache Then
                mediaGrid.RedrawPictures()
            End If
        End Sub

        ''' <summary>
        ''' When resetSourceFiles is set, the grid is given an empty file array after clearing,
        ''' instead of keeping the old files.
        ''' </summary>
        Public Overloads Sub Clear(Optional resetSourceFiles As Boolean = False) Implements IMainMediaFilePanel.Clear
            MyBase.Clear()
            If resetSourceFiles Then
                SetSourceFiles(New MediaFile() {})
            End If
        End Sub

        Public Overloads Sub Reset(Optional resetTopIndex As Boolean = True, Optional resetCache As Boolean = True) Implements IMainMediaFilePanel.Reset
            MyBase.Reset(resetTopIndex)
        End Sub

        Public Overloads Sub SetSourceFiles(sourceFiles As MediaFile()) Implements IMainMediaFilePanel.SetSourceFiles
            mediaGrid.SetSourceFiles(sourceFiles, False)
        End Sub

        ''' <summary>
        ''' This and the members below delegate to mediaGrid, which holds the panel's files,
        ''' sorting, filtering and state.
        ''' </summary>
        Public Sub ApplySorting() Implements IMainMediaFilePanel.ApplySorting
            mediaGrid.ApplySorting()
        End Sub

        Public Overloads Sub BuildPanel(included As BitArray, includedCount As Integer) Implements IMainMediaFilePanel.BuildPanel
            mediaGrid.BuildPanel(included, includedCount)
        End Sub

        Public Overloads Sub ApplyFilter() Implements IMainMediaFilePanel.ApplyFilter
            mediaGrid.ApplyFilter()
        End Sub

        ''' <summary>
        ''' When the header shows, only the column-header strip is repainted. The
        ''' synchronous-artwork flag is set before the grid is shown and is the inverse of
        ''' asyncArtworkRetrieval.
        ''' </summary>
        Public Overloads Sub ShowPanel(state As PanelState, Optional asyncArtworkRetrieval As Boolean = True) Implements IMainMediaFilePanel.ShowPanel
            If ShowHeader Then
                MyBase.Invalidate(New Rectangle(0, 0, Width, MusicBee.Controls.ListView.ColumnsHeaderHeight))
            End If
            synchronousArtworkRetrieval = Not asyncArtworkRetrieval
            mediaGrid.ShowPanel(state)
        End Sub

        Overloads Function GetState(Optional fixTopIndex As Boolean = False) As PanelState Implements IMainMediaFilePanel.GetState
            Return mediaGrid.GetState(fixTopIndex)
        End Function

        Function GotoFile(file As MediaFile) As Boolean Implements IMainMediaFilePanel.GotoFile
            Return mediaGrid.GotoFile(file)
        End Function

    End Class
End Class
