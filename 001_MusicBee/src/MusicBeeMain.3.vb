' Implements the main window's track list and some helpers for its artwork panel. The track list
' sends dropped files to library, playlist or folder targets according to content type. It builds
' the header and context menus for choosing a view, picture size, sorting and grouping. Each
' layout change goes through UpdateConfiguration and then UpdateDefaultSettings, which writes it
' back to the content view, predefined playlist view or custom view the list came from. Menu items
' are created lazily and reused, and their check and visibility states are refreshed from Settings
' whenever a menu is built. The artwork panel helpers provide a delayed-save picture scale slider,
' group header and grouped file records, and a comparer that orders grouped pictures by name and
' then by album fields.
Imports MusicBee.Media

Partial Friend NotInheritable Class MusicBeeMain
    Inherits Controls.Form
    Implements MusicBeeParentWindow, IHeaderPanel, IMessageFilter

    Partial Private Class MainMediaListView
        Inherits MediaListView
        Implements IMainMediaFilePanel

        Protected Overrides Sub OnGridFileDragDrop(ByVal e As MediaFileDragDropEventArgs)
            ' ContentLocation is modified below, so this local copy is what the drop is routed on.
            Dim targetLocation As ContentLocation = e.TargetLocation

            ' A drop onto a device location is handled as a plain folder copy, unless the target
            ' is a playlist on that device. For example, a device location of type Music becomes
            ' ComputerFiles and takes the SendFilesToFolder branch.
            If Not targetLocation.DeviceId Is Nothing AndAlso targetLocation.Type <> ContentType.Playlist Then targetLocation.Type = ContentType.ComputerFiles
            Try
                Select Case targetLocation.Type
                    Case ContentType.Music, ContentType.AudioBooks, ContentType.Video, ContentType.Inbox
                        ' Library-type targets copy the files when the user dragged with the copy
                        ' effect, and Music also copies when the library is set to copy source
                        ' files. Any other case moves or links the files according to SendFilesTo.
                        ' Folders are consolidated into a flat file list first.
                        SendFilesTo(targetLocation, FileHelper.GetConsolidatedFiles(e.DroppedFiles), e.Effect = System.Windows.Forms.DragDropEffects.Copy OrElse (targetLocation.Type = ContentType.Music AndAlso Library.Settings.CopySourceFiles))
                    Case ContentType.Podcast
                        ' Podcast drops send nothing. They only invalidate the target so that its
                        ' content reloads.
                        OnNotifyContentInvalidated(targetLocation)
                    Case ContentType.Playlist
                        ' Playlists receive the raw dropped files together with any dropped
                        ' playlist files, without consolidation.
                        SendFilesToPlaylist(targetLocation, e.DroppedFiles, e.PlaylistFiles)
                    Case ContentType.ComputerFiles
                        SendFilesToFolder(targetLocation, FileHelper.GetConsolidatedFiles(e.DroppedFiles), e.Effect = System.Windows.Forms.DragDropEffects.Copy)
                    ' Radio and Bookmarks targets accept the drop but do nothing with it.
                    Case ContentType.Radio
                    Case ContentType.Bookmarks
                End Select
            Catch ex As Exception
                ' Any failure while sending files is reported rather than thrown, so a failed drop
                ' cannot end the drag operation with an unhandled exception.
                ErrorHandler.ReportError(ex, Nothing)
            End Try
        End Sub

        Protected Overrides ReadOnly Property HasHeader(ByVal side As Side) As Boolean
            Get
                ' Only the left side of this list carries a header; GetMenuItems returns Nothing
                ' for every other side.
                Return side = side.Left
            End Get
        End Property

        Protected Overrides ReadOnly Property HeaderText(ByVal side As Side, Optional ByVal abbreviate As Boolean = False) As String
            Get
                ' The title follows the list type: "Tracks" or "Album and Tracks". Any other list
                ' type falls out of the Select, and the property then returns Nothing.
                Select Case Settings.ListType
                    Case MediaListType.TrackDetail : Return Localisation.GetTranslation("Main.msg.Tracks", "Tracks")
                    Case MediaListType.LargeAlbumAndTracks : Return Localisation.GetTranslation("Main.menu.AlanTr", "Album and Tracks")
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Builds the menu for the left header. The two header filters give the view selector items
        ''' (tracks, album and tracks, albums or videos, artists, custom views). Every other filter
        ''' gives the view settings items (fields, picture size, sort, group by, customise). The
        ''' item objects are shared between calls, so only their states are refreshed here.
        ''' </summary>
        Protected Overrides Function GetMenuItems(ByVal side As Side, ByVal filter As MenuItemFilter, ByVal activeControl As Boolean) As List(Of System.Windows.Forms.ToolStripItem)
            If side = side.Left Then
                Dim itemList As New List(Of System.Windows.Forms.ToolStripItem)

                ' The header menu, its toggle item and separator are created on first use and then
                ' reused, so the handlers are wired exactly once.
                If headerMenu Is Nothing Then
                    toggleHeaderMenuItem = New TogglePanelHeaderMenuItem(Me)
                    toggleHeaderSeparator = New ToolStripSeparator
                    headerMenu = New MainPanelHeaderMenu(AddressOf SelectorItemClickHandler, AddressOf sortByMenu_DropDownOpening, AddressOf sortByMenuItem_Click)
                End If

                Select Case filter
                    Case MenuItemFilter.HeaderParentAndChildItems, MenuItemFilter.PanelConfigParentItem
                        ' The show/hide header toggle is offered in the header's own menu, and in
                        ' the panel configuration menu only while the header is hidden.
                        If filter = MenuItemFilter.HeaderParentAndChildItems OrElse Not HeaderVisible Then
                            toggleHeaderMenuItem.HeaderVisible = GetHeaderBarVisible(ControlClassId.MainContent)
                            itemList.AddRange(New ToolStripItem() {toggleHeaderMenuItem, toggleHeaderSeparator})
                        End If
                        Dim hasCustomView As Boolean = Settings.ContentView.CustomViewName IsNot Nothing
                        ' A view item shows as checked only when this control is the active one,
                        ' its list type matches, and no custom view is selected. A custom view
                        ' instead checks the custom views item.
                        headerMenu.TracksMenuItem.CheckState = If(activeControl AndAlso Settings.ListType = MediaListType.TrackDetail AndAlso Not hasCustomView, CheckState.Checked, CheckState.Unchecked)
                        headerMenu.AlbumAndTracksMenuItem.CheckState = If(activeControl AndAlso Settings.ListType = MediaListType.LargeAlbumAndTracks AndAlso Not hasCustomView, CheckState.Checked, CheckState.Unchecked)
                        ' The albums and artists items are never shown checked here, because
                        ' selecting them switches this list out for another panel.
                        headerMenu.AlbumsMenuItem.Checked = False
                        headerMenu.ArtistsMenuItem.Checked = False
                        itemList.AddRange(New ToolStripItem() {headerMenu.TracksMenuItem, headerMenu.AlbumAndTracksMenuItem})
                        ' Video content replaces the albums and artists choices with a single
                        ' videos item.
                        If Settings.ContentLocation.Type = ContentType.Video Then
                            headerMenu.VideosMenuItem.Checked = False
                            itemList.Add(headerMenu.VideosMenuItem)
                        Else : itemList.AddRange(New ToolStripItem() {headerMenu.AlbumsMenuItem, headerMenu.ArtistsMenuItem})
                        End If
                        headerMenu.CustomViewsMenuItem.CheckState = If(activeControl AndAlso hasCustomView, CheckState.Checked, CheckState.Unchecked)
                        itemList.Add(headerMenu.CustomViewsMenuItem)
                        ' The customise entry appears only in the panel configuration form of the
                        ' menu.
                        If filter = MenuItemFilter.PanelConfigParentItem Then itemList.AddRange(New ToolStripItem() {headerMenu.Separator, headerMenu.CustomiseMenuItem})
                    Case Else
                        CreateGroupByMenuItems(headerMenu.GroupByMenuItem)
                        ' Grouping applies only to the track detail list, and radio content is
                        ' never grouped.
                        headerMenu.GroupByMenuItem.Visible = Settings.ListType = MediaListType.TrackDetail AndAlso Settings.ContentLocation.Type <> ContentType.Radio
                        itemList.AddRange(New ToolStripItem() {headerMenu.FieldsMenuItem, headerMenu.PictureSizeMenuItem, headerMenu.SortByMenuItem, headerMenu.GroupByMenuItem, headerMenu.Separator, headerMenu.CustomiseMenuItem})
                        headerMenu.PictureSizeMenuItem.Visible = Settings.ListType = MediaListType.TrackDetail
                        ' An artwork column index of -1 means no artwork column is shown. Outside
                        ' track detail the index is forced to -1, so "None" is checked. Small or
                        ' Medium is checked only when the column exists and the configured size
                        ' matches.
                        Dim artworkColIdx As Integer = If(Settings.ListType <> MediaListType.TrackDetail, -1, GetColumnIndex(TagCode.Artwork))
                        headerMenu.PictureSizeNoneMenuItem.CheckState = If(artworkColIdx = -1, CheckState.Checked, CheckState.Unchecked)
                        headerMenu.PictureSizeSmallMenuItem.CheckState = If(artworkColIdx <> -1 AndAlso MusicBee.Settings.PanelConfiguration.MainPanel.PictureSize = PictureSize.Small, CheckState.Checked, CheckState.Unchecked)
                        headerMenu.PictureSizeMediumMenuItem.CheckState = If(artworkColIdx <> -1 AndAlso MusicBee.Settings.PanelConfiguration.MainPanel.PictureSize = PictureSize.Medium, CheckState.Checked, CheckState.Unchecked)
                End Select
                Return itemList
            Else : Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Dispatches the header menu ids. 0 to 4 switch the view layout, 10 opens the field
        ''' chooser, 11 to 13 set the picture size, and 20 opens the layout editor. Other ids are
        ''' ignored. Id 3 groups album pictures by the artwork panel's default artist grouping,
        ''' while ids 2 and 4 group by album and by file.
        ''' </summary>
        Private Sub SelectorItemClickHandler(ByVal id As Integer, ByVal parameters As Object, ByVal parentWindow As IHeaderPanel, ByVal activeControl As IMusicBeeControl, ByVal overlayControls As List(Of IMusicBeeControl))
            Select Case id
                Case 0 : SetViewLayout(New ContentView(ContentLayout.Tracks), PictureFileGrouping.Album)
                Case 1 : SetViewLayout(New ContentView(ContentLayout.AlbumsTracks), PictureFileGrouping.Album)
                Case 2 : SetViewLayout(New ContentView(ContentLayout.Albums), PictureFileGrouping.Album)
                Case 3 : SetViewLayout(New ContentView(ContentLayout.Albums), MusicBee.Settings.PanelConfiguration.ArtworkPanel.DefaultArtistGrouping)
                Case 4 : SetViewLayout(New ContentView(ContentLayout.Albums), PictureFileGrouping.File)
                Case 10 : SetDisplayedFields(Control.MousePosition.X - Left)
                Case 11 : SetPictureSize(PictureSize.None)
                Case 12 : SetPictureSize(PictureSize.Small)
                Case 13 : SetPictureSize(PictureSize.Medium)
                Case 20
                    ' The layout editor is modal and is disposed as soon as it closes. It edits
                    ' the current tab's content view.
                    Using layoutEditor As New PanelLayoutEditor(MusicBeeApplication.DefaultWindowLocation, -1, currentTab.ContentView, False)
                        layoutEditor.ShowDialog(Me)
                    End Using
            End Select
        End Sub

        Protected Overrides Sub CreateContextMenu()
            ' The base menu must be built first, because the new items are placed relative to its
            ' existing items.
            MyBase.CreateContextMenu()
            pictureSizeMenuItem = New MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation(TagCode.Artwork, "Artwork"))
            pictureNoneMenuItem = New MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Sys.msg.NotDisp", "Not Displayed"), New EventHandler(AddressOf pictureNoneMenuItem_Click))
            pictureSmallMenuItem = New MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation("NP.menu.SmaPicture", "Small Picture"), New EventHandler(AddressOf pictureSmallMenuItem_Click))
            pictureMediumMenuItem = New MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation("NP.menu.MedPicture", "Medium Picture"), New EventHandler(AddressOf pictureMediumMenuItem_Click))
            pictureSizeMenuItem.DropDownItems.AddRange(New ToolStripItem() {pictureNoneMenuItem, pictureSmallMenuItem, pictureMediumMenuItem})
            sortByMenuItem = New SortByContextMenuItem(New EventHandler(AddressOf sortByMenu_DropDownOpening), New EventHandler(AddressOf sortByMenuItem_Click), Nothing)
            groupByMenuItem = New MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.GrBy", "Group By"))
            ' The picture size submenu goes just before the base menu's last item, and the sort
            ' and group items are appended after it.
            contextMenu.Items.Insert(contextMenu.Items.Count - 1, pictureSizeMenuItem)
            contextMenu.Items.AddRange(New ToolStripItem() {sortByMenuItem, groupByMenuItem})
        End Sub

        Protected Overrides Sub InitialiseContextMenu()
            MyBase.InitialiseContextMenu()
            ' Refreshes the context menu each time it is initialised, using the same artwork
            ' column rule as the header menu's picture size items.
            pictureSizeMenuItem.Visible = Settings.ListType = MediaListType.TrackDetail
            Dim artworkColIdx As Integer = GetColumnIndex(TagCode.Artwork)
            pictureNoneMenuItem.CheckState = If(artworkColIdx = -1, CheckState.Checked, CheckState.Unchecked)
            pictureSmallMenuItem.CheckState = If(artworkColIdx <> -1 AndAlso MusicBee.Settings.PanelConfiguration.MainPanel.PictureSize = PictureSize.Small, CheckState.Checked, CheckState.Unchecked)
            pictureMediumMenuItem.CheckState = If(artworkColIdx <> -1 AndAlso MusicBee.Settings.PanelConfiguration.MainPanel.PictureSize = PictureSize.Medium, CheckState.Checked, CheckState.Unchecked)
            CreateGroupByMenuItems(groupByMenuItem)
            ' Sorting overrides are hidden for podcasts and when the list does not allow them.
            ' Grouping also needs the track detail list and is hidden for radio.
            sortByMenuItem.Visible = Settings.ContentLocation.Type <> ContentType.Podcast AndAlso Settings.AllowSortOverride
            groupByMenuItem.Visible = Settings.ListType = MediaListType.TrackDetail AndAlso Settings.ContentLocation.Type <> ContentType.Podcast AndAlso Settings.ContentLocation.Type <> ContentType.Radio AndAlso Settings.AllowSortOverride
        End Sub

        ''' <summary>
        ''' Fills a Group By drop-down for either the header menu or the context menu, using one
        ''' shared set of items. A ToolStrip item belongs to only one owner, so adding the set to
        ''' one drop-down takes it from the other. The other drop-down is then empty and gets the
        ''' set back the next time it is built.
        ''' </summary>
        Private Sub CreateGroupByMenuItems(ByVal groupByMenuItem As MusicBee.Controls.CustomToolStripMenuItem)
            If disableGroupByMenuItem Is Nothing Then
                disableGroupByMenuItem = New MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.TuOfGrop", "Turn off Grouping"), New EventHandler(AddressOf disableGroupByMenuItem_Click))
                disableGroupBySeparator = New ToolStripSeparator
                setGroupByMenuItem = New MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.SetGroupBy", "Set Group By Field") & "...", New EventHandler(AddressOf setGroupByMenuItem_Click))
                groupBySeparator = New ToolStripSeparator
                groupByMenuLabel = New ToolStripLabel : groupByMenuLabel.Enabled = False
                collapseAlbumsMenuItem = New MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.ConsAlbums", "Collapse Albums"), New EventHandler(AddressOf collapseAlbumsMenuItem_Click))
            End If
            If groupByMenuItem.DropDownItems.Count = 0 Then groupByMenuItem.DropDownItems.AddRange(New ToolStripItem() {disableGroupByMenuItem, disableGroupBySeparator, setGroupByMenuItem, groupByMenuLabel, groupBySeparator, collapseAlbumsMenuItem})
            ' With no grouping field, the "Turn off Grouping" item, its separator and the label
            ' naming the current field are hidden. Otherwise the label shows the current field's
            ' display title.
            If Settings.GroupingField = TagCode.None Then
                groupByMenuLabel.Visible = False : disableGroupByMenuItem.Visible = False : disableGroupBySeparator.Visible = False
            Else : disableGroupByMenuItem.Visible = True : disableGroupBySeparator.Visible = True : groupByMenuLabel.Visible = True : groupByMenuLabel.Text = Fields.GetDisplayTitle(Settings.GroupingField)
            End If
            collapseAlbumsMenuItem.Checked = Settings.ConsolidateAlbums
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

        ''' <summary>
        ''' The sort submenu is rebuilt from the current settings and sort fields each time it
        ''' opens, so it reflects any sort change made since it was last opened.
        ''' </summary>
        Private Sub sortByMenu_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs)
            CType(sender, SortByContextMenuItem).Initialise(Settings, SortFields)
        End Sub

        Private Sub sortByMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
            ' Each sort item stores its DefinedSortOrder in its Tag.
            Dim sortOrder As DefinedSortOrder = CType(CType(sender, MusicBee.Controls.CustomToolStripMenuItem).Tag, DefinedSortOrder)
            ' A None item turns descending off. Within this branch sortOrder is None, so the mask
            ' test passes and the result depends only on the grouping field and list type. A
            ' grouped track detail list clears the override completely. Any other list keeps its
            ' order and drops only the Descending flag.
            If sortOrder = DefinedSortOrder.None Then
                If Settings.GroupingField <> TagCode.None AndAlso Settings.ListType = MediaListType.TrackDetail AndAlso (sortOrder And Not DefinedSortOrder.Descending) = 0 Then
                    Settings.SortOverride = DefinedSortOrder.None
                Else
                    Settings.SortOverride = Settings.SortOverride And Not DefinedSortOrder.Descending
                End If
            Else
                ' The Descending item adds the flag to the current override and keeps its base
                ' order. For example, an override of album order becomes album order with
                ' Descending set. Any other item replaces the whole override, which clears
                ' Descending.
                If sortOrder = DefinedSortOrder.Descending Then
                    Settings.SortOverride = Settings.SortOverride Or DefinedSortOrder.Descending
                Else
                    Settings.SortOverride = sortOrder
                End If
            End If

            ' Column sorts are cleared, so the chosen override alone decides the order.
            SortColumns = New ColumnSortOrder() {}
            Settings.SortColumns = SortColumns

            MyBase.Invalidate()
            ' For ClassId MainContent the new order is applied but not written to configuration
            ' or defaults.
            If ClassId <> ControlClassId.MainContent Then
                UpdateConfiguration(False)
                UpdateDefaultSettings()
            End If
            ' The column sort handler runs after settings are stored, so the reload it triggers
            ' uses the new override.
            columnSortHandler.Invoke()
            MyBase.OnSortOrderChanged(Nothing)
        End Sub

        ''' <summary>
        ''' Persists the new column sort before reloading. The saved content state is marked to
        ''' return to the selected row, so the reload keeps the user's position.
        ''' </summary>
        Private Sub OnColumnSortOrderChanging()
            Settings.SortColumns = SortColumns
            UpdateConfiguration(False)
            UpdateDefaultSettings()

            Dim loadState As ContentState = currentTab.SaveContentState(False)
            If loadState.PanelState IsNot Nothing Then loadState.PanelState.GotoSelectedIndex = True
            ' Radio and artwork panels are reloaded as a whole. Other panels reload their media
            ' with an ApplySort action, which reuses the saved state.
            If TypeOf currentTab.MainPanel Is RadioPanel OrElse TypeOf currentTab.MainPanel Is MediaArtworkPanel Then
                ReloadPanel(Nothing)
            Else
                LoadMediaPanel(currentTab, LoadAction.ApplySort, FilterSource.None, loadState, True, False)
            End If
        End Sub

        Protected Overrides Sub OnColumnsReordered(ByVal e As MusicBee.Controls.ColumnsReorderedEventArgs)
            MyBase.OnColumnsReordered(e)
            ' A column reorder is saved to the configuration and then to the defaults. A width
            ' change below only updates the defaults.
            UpdateConfiguration(False)
            UpdateDefaultSettings()
        End Sub

        Protected Overrides Sub OnColumnWidthChanged(ByVal e As System.Windows.Forms.ColumnWidthChangedEventArgs)
            MyBase.OnColumnWidthChanged(e)
            UpdateDefaultSettings()
        End Sub

        Protected Overrides Sub OnEnter(ByVal e As EventArgs)
            ' The mouse point is shifted up by the header height, so GetRowAtPoint sees row-area
            ' coordinates.
            Dim pt As Point = PointToClient(Control.MousePosition)
            pt.Y -= EffectiveHeaderHeight
            ' On entering the control, selection listeners are notified again only when a row is
            ' selected and the mouse is over that row.
            If SelectedIndex <> -1 AndAlso GetRowAtPoint(pt) = SelectedIndex Then OnSelectedFilesChanged(Me)
        End Sub

        Protected Overrides Sub OnGridSelectedIndexChanged(ByVal e As MusicBee.Controls.SelectedIndexChangedEventArgs)
            MyBase.OnGridSelectedIndexChanged(e)
            ' The file summary is refreshed before listeners are told, so they see the summary for
            ' the new selection.
            mediaGrid.SetFileSummary()
            OnSelectedFilesChanged(Me)
        End Sub

        Protected Overrides Sub UpdateDefaultSettings()
            ' ClassId ArtworkPanelSideBar and TagManager never save view defaults here.
            If ClassId <> ControlClassId.ArtworkPanelSideBar AndAlso ClassId <> ControlClassId.TagManager Then
                ' Index 0 holds the tracks layout's view settings. Every other layout uses index
                ' 1.
                Dim idx As Integer = If(Settings.ContentView.Layout = ContentLayout.Tracks, 0, 1)
                ' The view the list was made from (CreateListSettings): the content type's own, or a playlist's.
                Dim contentViewConfig As ContentViewConfiguration = If(If(MusicBee.Settings.LayoutConfiguration.ContentView(CInt(Settings.ContentLocation.Type), idx), MusicBee.Settings.LayoutConfiguration.ContentView(CInt(Settings.ContentLocation.Type), 0)), MusicBee.Settings.LayoutConfiguration.ContentView(CInt(ContentType.Playlist), idx))
                ' When the tab shows a predefined playlist view, the settings are saved into that
                ' playlist and the content view configuration is left unchanged.
                Dim predefinedView As PlaylistInfo = currentTab.PredefinedViewContainer(True)
                If predefinedView IsNot Nothing Then
                    Dim layoutKey As String = Settings.ContentView.Layout.ToString
                    Dim fieldList As List(Of Field) = Nothing
                    If predefinedView.FieldGroups IsNot Nothing Then
                        For i As Integer = 0 To predefinedView.FieldGroups.Count - 1
                            ' Existing field lists are keyed by the layout name with an ordinal
                            ' comparison. A match is replaced by a fresh empty list, so the fields
                            ' are rewritten rather than appended to old ones.
                            If String.Compare(predefinedView.FieldGroups(i).Key, layoutKey, StringComparison.Ordinal) = 0 Then
                                fieldList = New List(Of Field)
                                predefinedView.FieldGroups(i) = New KeyValuePair(Of String, List(Of Field))(layoutKey, fieldList)
                                Exit For
                            End If
                        Next
                    End If
                    ' When no entry for this layout exists, one is appended, creating the group
                    ' list first if the playlist has none.
                    If fieldList Is Nothing Then
                        fieldList = New List(Of Field)
                        If predefinedView.FieldGroups Is Nothing Then predefinedView.FieldGroups = New List(Of KeyValuePair(Of String, List(Of Field)))
                        predefinedView.FieldGroups.Add(New KeyValuePair(Of String, List(Of Field))(layoutKey, fieldList))
                    End If
                    fieldList.AddRange(Settings.Fields)
                    ' A shuffled smart playlist always stores a rank ascending sort with no
                    ' override, no grouping and no album collapsing, whatever the list currently
                    ' shows. Other playlists store the current sort, grouping and collapse
                    ' settings.
                    If TypeOf predefinedView Is SmartPlaylist AndAlso CType(predefinedView, SmartPlaylist).IsShuffled Then
                        predefinedView.SortOverride = DefinedSortOrder.None
                        predefinedView.SortingFields = New FieldSortOrder() {New FieldSortOrder(TagCode.Rank, System.Windows.Forms.SortOrder.Ascending)}
                        predefinedView.GroupingField = TagCode.None
                        predefinedView.ConsolidateAlbums = False
                    Else
                        predefinedView.SortOverride = Settings.SortOverride
                        predefinedView.SortingFields = SortFields.ToArray
                        predefinedView.GroupingField = Settings.GroupingField
                        predefinedView.ConsolidateAlbums = Settings.ConsolidateAlbums
                    End If
                    predefinedView.Save()
                Else
                    ' With a custom view active, the content type's view is left untouched and the
                    ' custom view below receives the settings instead.
                    If Settings.ContentView.CustomViewName Is Nothing Then
                        contentViewConfig.Fields = Settings.Fields
                        contentViewConfig.SortOverride = Settings.SortOverride
                        contentViewConfig.SortColumns = SortColumns
                        contentViewConfig.GroupingField = Settings.GroupingField
                        contentViewConfig.ConsolidateAlbums = Settings.ConsolidateAlbums
                    End If
                End If

                If Settings.ContentView.CustomViewName IsNot Nothing Then
                    Dim customView As ContentViewConfiguration = MusicBee.Settings.LayoutConfiguration.CustomViews.GetConfiguration(Settings.ContentView.CustomViewName)
                    ' If the named custom view no longer exists, the list and the tab fall back to
                    ' the built-in view of the same layout rather than saving to it.
                    If customView Is Nothing Then
                        Settings.ContentView = New ContentView(Settings.ContentView.Layout)
                        currentTab.ContentView = Settings.ContentView
                    Else
                        customView.Fields = Settings.Fields
                        customView.SortOverride = Settings.SortOverride
                        customView.SortColumns = SortColumns
                        customView.GroupingField = Settings.GroupingField
                        customView.ConsolidateAlbums = Settings.ConsolidateAlbums
                        MusicBee.Settings.LayoutConfiguration.CustomViews.SaveConfiguration(Settings.ContentView.CustomViewName, customView)
                    End If
                End If

                ' Listeners are notified on every save path, whether the settings went to a
                ' playlist, a content view or a custom view.
                OnPanelFieldsConfigurationChanged(Settings.Fields, Settings.SortOverride, SortColumns)
            End If
        End Sub

        Private Sub disableGroupByMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
            SetGroupingField(TagCode.None, 0)
        End Sub

        Private Sub setGroupByMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
            ' The field chooser opens at the mouse's X and just below the header. It lists the
            ' browseable fields with the current grouping field preselected, and the chosen field
            ' is passed to SetGroupingField.
            MusicBee.Controls.FieldSelector.SelectFields(MusicBeeApplication.ActiveWindow, New Point(Control.MousePosition.X, PointToScreen(New Point(0, HeaderHeight)).Y), Localisation.GetTranslation("Main.menu.SetGroupBy", "Set Group By Field"), Fields.GetValues(FieldOperations.FilterBrowse, True), FieldHelper.CommonBrowseFields, New TagCode() {Settings.GroupingField}, AddressOf SetGroupingField, Nothing, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Any change of grouping clears the sort override and the stored column sorts. Turning
        ''' grouping on removes a leading artwork column. Turning it off sorts the first column
        ''' after the leading one ascending. The settings are then saved and the sort is applied.
        ''' </summary>
        Private Function SetGroupingField(ByVal field As TagCode, ByVal toIndex As Integer) As TagCode()
            Settings.GroupingField = field
            Settings.SortOverride = DefinedSortOrder.None
            Settings.SortColumns = New ColumnSortOrder() {}
            If field <> TagCode.None Then
                ' The artwork column is removed only when it is the first field.
                If Settings.Fields(0).Code = TagCode.Artwork Then RemoveColumn(TagCode.Artwork)
            Else : SortColumns = New ColumnSortOrder() {New ColumnSortOrder(1, System.Windows.Forms.SortOrder.Ascending)}
            End If
            ' The configuration is updated before the defaults, because UpdateDefaultSettings
            ' reads the current Settings, SortColumns and fields.
            UpdateConfiguration(False)
            UpdateDefaultSettings()
            columnSortHandler.Invoke()
            MyBase.Invalidate()
        End Function

        Private Sub collapseAlbumsMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
            ' The selection is cleared first, because collapsing or expanding albums changes which
            ' rows exist and stored indices would point to the wrong rows.
            SelectedIndices.Clear()
            Settings.ConsolidateAlbums = Not Settings.ConsolidateAlbums
            UpdateConfiguration(False)
            UpdateDefaultSettings()
            mediaGrid.RebuildPanel(Nothing)
        End Sub

        Protected Overrides Sub OnFieldsConfigurationChanged()
            ' ClassId TagManager uses the base handling and saves nothing here.
            If ClassId = ControlClassId.TagManager Then
                MyBase.OnFieldsConfigurationChanged()
            Else
                ' Other classes save the new field layout to the configuration and then to the
                ' defaults, in the same order the other handlers use.
                UpdateConfiguration(False)
                UpdateDefaultSettings()
            End If
        End Sub

        Private Sub DownloadManager_DownloadStatusChanged(ByVal job As DownloadJob)
            ' Podcast episode downloads update the list only while it shows podcasts. Every other
            ' download updates whatever is shown. A completed job replaces the source file with
            ' the downloaded file; any other status passes the source file as both arguments.
            If TypeOf job.SourceFile Is PodcastEpisode Then
                If Settings.ContentLocation.Type = ContentType.Podcast Then UpdateFile(job.SourceFile, If(job.DownloadStatus = DownloadState.Completed, job.TargetFile, job.SourceFile))
            Else : UpdateFile(job.SourceFile, If(job.DownloadStatus = DownloadState.Completed, job.TargetFile, job.SourceFile))
            End If
        End Sub

        Protected Overrides Function PopupDragToLeftSidebarEnabled() As Boolean
            ' The drag popup for the left sidebar is offered only when the sidebar is hidden and
            ' set to open automatically, and no playlist manager is open on the tab.
            Return currentTab.IsPanelHidden(ApplicationPanelId.LeftSidebar) AndAlso currentTab.PanelsDisplayState(Side.Left) = PanelDisplayState.HideAutoOpen AndAlso currentTab.PlaylistManager Is Nothing
        End Function

        Protected Overrides Function ShowDragToLeftSidebarPopup() As Boolean
            Return Not IsPlaylistManagerVisible AndAlso mediaGrid.ShowDragToLeftSidebarPopup
        End Function

    End Class

    Partial Private Class MediaArtworkPanel
        Inherits Win32Control
        Implements MusicBeeMain.IMainMediaFilePanel, IMediaFileGrid, ISelectablePanel, IMessageFilter

        ''' <summary>
        ''' Hosts a Tracker slider inside a menu to set the artwork picture scale. The slider starts
        ''' at the stored scale. Moves start a 200 ms timer, and the value is saved and the parent
        ''' notified when the timer ticks.
        ''' </summary>
        Private NotInheritable Class PictureSizingMenuItem
            Inherits ToolStripControlHost

            Private ReadOnly Property parent As MediaArtworkPanel
                Get
                    Return _parent
                End Get
            End Property
            Private ReadOnly _parent As MediaArtworkPanel
            Private pictureScaler As MusicBee.Controls.Tracker
            Private resizeDelayTimer As New Timer

            Public Sub New(ByVal parent As MediaArtworkPanel)
                MyBase.New(New MusicBee.Controls.Tracker)
                _parent = parent
                pictureScaler = CType(Control, MusicBee.Controls.Tracker)
                ' The slider's button, height and width are scaled for the screen DPI, and its
                ' colours come from the current theme's menu and scaler colours.
                Dim buttonSize As Integer = Display.DpiScaledPx(10)
                pictureScaler.ButtonSize = New Size(buttonSize, buttonSize)
                pictureScaler.ShowBorders = False
                pictureScaler.Size = New Size(Display.GetDpiScaledWidth(130), buttonSize + 1)
                pictureScaler.Colors.Default.BackColor = MusicBee.Settings.CurrentTheme.Colors.ToolStrip.MenuItemBackground
                pictureScaler.ButtonColors.Default = MusicBee.Settings.CurrentTheme.Colors.Controls.ArtworkPictureScaler
                pictureScaler.Colors.Default.ForeColor = MusicBee.Settings.CurrentTheme.Colors.Controls.ArtworkPictureScaler.ForeColor
                pictureScaler.Initialise()
                ' The slider is initialised before its value is set and before the handler is
                ' attached, so setting the starting value does not save anything.
                pictureScaler.Value = MusicBee.Settings.PanelConfiguration.ArtworkPanel.PictureScale
                AddHandler pictureScaler.ValueChanged, New EventHandler(AddressOf pictureScaler_ValueChanged)
                resizeDelayTimer.Interval = 200
                AddHandler resizeDelayTimer.Tick, New EventHandler(AddressOf resizeDelayTimer_Tick)
            End Sub

            Protected Overrides Sub Dispose(ByVal disposing As Boolean)
                ' The timer is disposed explicitly because this host owns it.
                resizeDelayTimer.Dispose()
                MyBase.Dispose(disposing)
            End Sub

            Private Sub pictureScaler_ValueChanged(ByVal sender As Object, ByVal e As EventArgs)
                ' Slider moves within one 200 ms interval are combined into a single save.
                resizeDelayTimer.Start()
            End Sub

            Private Sub resizeDelayTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
                ' Stopping first makes each tick a single save. The value is read at tick time, so
                ' the latest slider position is the one stored.
                resizeDelayTimer.Stop()
                MusicBee.Settings.PanelConfiguration.ArtworkPanel.PictureScale = pictureScaler.Value
                parent.OnPictureScalerChanged()
            End Sub

            Public Property Value As Double
                Get
                    Return pictureScaler.Value
                End Get
                Set(value As Double)
                    ' Setting the value goes through the slider, so it can raise ValueChanged and
                    ' schedule a save.
                    pictureScaler.Value = value
                End Set
            End Property

        End Class

        ''' <summary>
        ''' Describes a group header drawn over the artwork pictures. It carries either fixed bounds
        ''' and text, or text with a start and end picture index.
        ''' </summary>
        Private Class GroupHeaderInfo
            Public Sub New(ByVal bounds As Rectangle, ByVal text As String)
                Me.Bounds = bounds
                Me.Text = text
            End Sub
            ''' <summary>
            ''' A group header over the pictures from startIndex; EndIndex is set when the group's
            ''' last picture is known.
            ''' </summary>
            Public Sub New(ByVal text As String, ByVal startIndex As Integer)
                Me.Text = text
                Me.StartIndex = startIndex
                Me.EndIndex = startIndex
            End Sub
            Public ReadOnly Property Bounds As Rectangle
            Public ReadOnly Property Text As String
            Public StartIndex As Integer
            Public EndIndex As Integer
        End Class

        ''' <summary>
        ''' Pairs a media file with its index in the source list. Count or a group id and comparable
        ''' name are added depending on the constructor.
        ''' </summary>
        Private Class GroupedFile
            Public Sub New(ByVal file As MediaFile, ByVal sourceIndex As Integer)
                Me.File = file
                Me.SourceIndex = sourceIndex
            End Sub
            Public Sub New(ByVal file As MediaFile, ByVal sourceIndex As Integer, ByVal count As Integer)
                Me.File = file
                Me.SourceIndex = sourceIndex
                Me.Count = count
            End Sub
            Public Sub New(ByVal file As MediaFile, ByVal sourceIndex As Integer, ByVal groupId As String, ByVal comparableName As String)
                Me.File = file
                Me.SourceIndex = sourceIndex
                Me.GroupId = groupId
                Me.ComparableName = comparableName
            End Sub
            Public ReadOnly Property File As MediaFile
            Public Property SourceIndex As Integer
            ''' <summary>
            ''' Count stays 0 unless the counting constructor is used.
            ''' </summary>
            Public Property Count As Integer
            Public ReadOnly Property GroupId As String
            Public ReadOnly Property ComparableName As String
            ''' <summary>
            ''' The index of the last source item the entry covers. For example, SourceIndex 5 with
            ''' Count 3 gives 7. With Count 0 the result is SourceIndex - 1.
            ''' </summary>
            Public ReadOnly Property EndIndex As Integer
                Get
                    Return SourceIndex + Count - 1
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Orders grouped files by ComparableName, ignoring case under the current culture. Ties
        ''' are broken by the album sorting fields, then AlbumArtist when albums are grouped neither
        ''' by folder nor without artist, and finally TrackNo.
        ''' </summary>
        Private NotInheritable Class GroupedFileComparer
            Inherits Comparer(Of GroupedFile)

            Public Sub New(ByVal groupedFiles As List(Of GroupedFile))
                Dim fields As New List(Of TagCode)
                fields.AddRange(DefinedSorting.GetFields(DefinedSorting.GetAlbumSortingFields(System.Windows.Forms.SortOrder.Ascending)))
                If Not MusicBee.Settings.AlbumGroupingOptions.GroupByFolder AndAlso Not MusicBee.Settings.AlbumGroupingOptions.ExcludeArtist Then fields.Add(TagCode.AlbumArtist)
                fields.Add(TagCode.TrackNo)
                sortingFields = fields.ToArray

                ' One comparer delegate is looked up per sorting field when the comparer is built,
                ' so Compare only calls them in order.
                comparerJumpTable = New MediaFileComparerDelegate(sortingFields.Length - 1) {}
                For i As Integer = 0 To sortingFields.Length - 1
                    comparerJumpTable(i) = MediaFileComparer.GetComparerDelegate(sortingFields(i))
                Next
            End Sub

            Public Overrides Function Compare(ByVal groupedFile1 As GroupedFile, ByVal groupedFile2 As GroupedFile) As Integer
                Dim compareResult As Integer

                ' The name comparison decides first; the field comparers run only when the names
                ' are equal.
                compareResult = String.Compare(groupedFile1.ComparableName, groupedFile2.ComparableName, StringComparison.CurrentCultureIgnoreCase)
                If compareResult <> 0 Then Return compareResult

                For fld As Integer = 0 To comparerJumpTable.Length - 1
                    ' Each delegate receives the field it was built for, and the first field that
                    ' differs decides the order. Zero is returned only when every field ties.
                    compareResult = comparerJumpTable(fld).Invoke(groupedFile1.File, groupedFile2.File, sortingFields(fld))
                    If compareResult <> 0 Then Return compareResult
                Next
                Return 0
            End Function

            Private ReadOnly comparerJumpTable As MediaFileComparerDelegate()
            Private ReadOnly sortingFields As TagCode()
        End Class

    End Class

End Class
