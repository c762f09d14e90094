' Builds the right-click menu for the media list grid and the comparer that decides how the grid's
' files are sorted. The menu creates its items once as fields. Each time it opens, OnOpening
' shows, hides, enables, relabels and checks those items from the grid's selection, content
' location and settings. Click handlers then act on the grid's selected files and invalidate or
' notify so the view redraws. The comparer's SetSortParameters turns user, override and grouping
' requirements into one ordered field list. It then fills a jump table of comparer delegates. For
' virtual tags it also fills per-file value dictionaries that the delegates use.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms.VisualStyles

Partial Class MediaListView
    Inherits Controls.ListView
    Implements IMediaFileGrid

#Region "Classes"
    Protected Partial Class MediaListViewGrid
        Inherits VirtualListViewGrid

        ''' <summary>
        ''' Derived menus inherit these shared items. Nothing is rebuilt when the menu opens;
        ''' OnOpening only changes each item's Visible, Enabled, Text and Checked state, so every
        ''' item's state must be set again on every opening.
        ''' </summary>
        Protected MustInherit Class MediaContextMenu
            Inherits Controls.CustomContextMenuStrip

            ''' <summary>
            ''' Grid whose selection, settings and source files drive every handler below; Dispose
            ''' sets it to Nothing.
            ''' </summary>
            Protected ownerGrid As MediaListViewGrid
            ''' <summary>
            ''' Assigned in the constructor rather than here because it needs the grid's parent and
            ''' the content type passed in.
            ''' </summary>
            Protected ReadOnly playMenuItem As PlayContextMenu
            Protected ReadOnly listSectionSeparator As New ToolStripSeparator
            Protected ReadOnly listMenuItem As New ListMenuItem
            Protected ReadOnly locateMenuItem As Controls.CustomToolStripMenuItem = _
                New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.btn.Locate", "Locate..."), AddressOf locateMenuItem_Click)
            ''' <summary>
            ''' Starts with empty text because OnOpening sets it to "Edit" or "View Properties"
            ''' depending on whether the application is locked.
            ''' </summary>
            Protected ReadOnly editMenuItem As New ToolStripCommandItem("", ApplicationCommand.EditProperties)
            Protected ReadOnly removeCuesheetMenuItem As Controls.CustomToolStripMenuItem = _
                New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.RemCueshe", "Remove Cuesheet"), AddressOf removeCuesheetMenuItem_Click)
            Protected ReadOnly ratingTrackMenuItem As New RatingMenuItem(True, TagCode.Rating)
            Protected ReadOnly sendToMenuItem As New SendToMenuItem(FileAutoSelectMode.None, False)
            Protected ReadOnly addToPlaylistMenuItem As New SendToPlaylistMenuItem(FileAutoSelectMode.None)
            Protected ReadOnly removeMenuItem As Controls.CustomToolStripMenuItem = _
                New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.Remove", "Remove"), AddressOf removeMenuItem_Click)
            Protected ReadOnly tickedItemsMenuSeparator As New ToolStripSeparator
            Protected ReadOnly tickSelectionMenuItem As Controls.CustomToolStripMenuItem = _
                New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.TickSel", "Tick Selection"), AddressOf tickSelectionMenuItem_Click)
            Protected ReadOnly untickSelectionMenuItem As Controls.CustomToolStripMenuItem = _
                New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.UTickSel", "Untick Selection"), AddressOf untickSelectionMenuItem_Click)
            Protected ReadOnly selectUntickedMenuItem As Controls.CustomToolStripMenuItem = _
                New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.SelUntick", "Select all Unticked Files"), AddressOf selectUntickedMenuItem_Click)
            ''' <summary>
            ''' The "Download To" submenu items pass a DownloadSaveTo value as their third argument;
            ''' downloadToMenuItem_Click reads that choice back from the clicked item's Tag.
            ''' </summary>
            Protected ReadOnly downloadSectionSeparator As New System.Windows.Forms.ToolStripSeparator
            Protected ReadOnly downloadMenuItem As New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.DoNo", "Download Now"), ApplicationCommand.WebDownloadNow)
            Protected ReadOnly downloadToMenuItem As New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.DoTo", "Download To"))
            Protected ReadOnly downloadToLibraryMenuItem As Controls.CustomToolStripMenuItem = _
                New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.MuLi", "Music Library"), AddressOf downloadToMenuItem_Click, DownloadSaveTo.Library)
            Protected ReadOnly downloadToInboxMenuItem As Controls.CustomToolStripMenuItem = _
                New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.Inbox", "Inbox"), AddressOf downloadToMenuItem_Click, DownloadSaveTo.Inbox)
            Protected ReadOnly downloadToFolderMenuItem As Controls.CustomToolStripMenuItem = _
                New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.Folder...", "Folder..."), AddressOf downloadToMenuItem_Click, DownloadSaveTo.None)
            ''' <summary>
            ''' Has no text of its own; OnOpening sets it to the last folder that downloads were
            ''' moved to.
            ''' </summary>
            Protected ReadOnly downloadToLastMenuItem As Controls.CustomToolStripMenuItem = _
                New Controls.CustomToolStripMenuItem("", AddressOf downloadToMenuItem_Click, DownloadSaveTo.LastFolder)
            Protected ReadOnly addStationMenuItem As New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.NeSt", "New Station"), ApplicationCommand.LibraryCreateRadioLink)
            Protected ReadOnly openWebPageMenuItem As Controls.CustomToolStripMenuItem = _
                New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.OwDB", "Open with Default Browser"), AddressOf openWebPageContextMenuItem_Click)

            Protected ReadOnly searchMenuItem As SearchMenuItem

            ' menu items added by plugins
            Protected mainPluginMenuItems() As ToolStripItem

            ' used only to allow plugins to add items after this one
            Protected ReadOnly pluginsMenuSeparator As New ToolStripSeparator


            ''' <summary>
            ''' Wires the download submenu and builds the items that need the grid's parent. The
            ''' list submenu's state is computed only when that submenu expands.
            ''' </summary>
            Public Sub New(ByVal parent As MediaListViewGrid, ByVal parentContentType As ContentType)
                Me.ownerGrid = parent

                ' Order is Library, Inbox, separator, Folder..., separator, last folder.
                Me.downloadToMenuItem.DropDownItems.AddRange(New ToolStripItem() {Me.downloadToLibraryMenuItem, _
                                                                                   Me.downloadToInboxMenuItem, New ToolStripSeparator, _
                                                                                   Me.downloadToFolderMenuItem, New ToolStripSeparator, Me.downloadToLastMenuItem})

                Me.playMenuItem = New PlayContextMenu(parent.parent, parentContentType)
                Me.searchMenuItem = New SearchMenuItem(parent.parent)

                ' Only shows "Del" beside the item; the key itself is handled elsewhere.
                Me.removeMenuItem.ShortcutKeyDisplayString = "Del"

                AddHandler Me.listMenuItem.DropDownOpening, AddressOf listMenuItem_DropDownOpening
            End Sub

            ''' <summary>
            ''' Drops the grid reference and disposes the plugin separator and play submenu
            ''' explicitly before the base class disposes the strip.
            ''' </summary>
            Protected Overrides Sub Dispose(ByVal disposing As Boolean)
                Me.ownerGrid = Nothing
                Me.pluginsMenuSeparator.Dispose()
                Me.playMenuItem.Dispose()
                MyBase.Dispose(disposing)
            End Sub

            ''' <summary>
            ''' Recomputes every item's state from scratch for the current selection. Everything
            ''' runs inside Try so an exception is logged and the menu still opens. SuspendLayout is
            ''' paired with ResumeLayout(False) in Finally, so layout resumes even after a failure.
            ''' </summary>
            Protected Overrides Sub OnOpening(ByVal e As CancelEventArgs)
                Dim settings As MediaListViewSettings = Me.ownerGrid.Settings
                Dim selectedFiles As List(Of MediaFile) = Me.ownerGrid.SelectedFiles
                ' Empty selection disables send-to, add-to-playlist, download, remove, edit and
                ' rating below.
                Dim hasSelectedItems As Boolean = selectedFiles.Count > 0

                Me.SuspendLayout()

                Dim selectedFile As MediaFile
                Dim artist As String
                Try
                    Dim contentType As ContentType = Me.ParentContentType

                    Dim hitInfo As FieldHitInfo = Me.ownerGrid.GetHitField
                    ' With nothing selected, an empty MediaFile is used so that the per-file calls
                    ' below (rating, cuesheet check, search) still receive an object.
                    If selectedFiles.Count = 0 Then
                        artist = ""
                        selectedFile = New MediaFile
                    Else
                        selectedFile = selectedFiles(0)
                        artist = selectedFile(TagCode.Artist)
                    End If
                    ' Every item is reset to visible first. Items hidden by the rules below on a
                    ' previous opening would otherwise stay hidden.
                    For i As Integer = 0 To Me.Items.Count - 1
                        Me.Items(i).Visible = True
                    Next

                    KeyboardHandler.SetMenuKeys(Me.Items)

                    Me.playMenuItem.Initialise(selectedFiles, artist, hitInfo)
                    ' AndAlso binds tighter than OrElse. The list section is hidden for any
                    ' location other than Playlist or NowPlaying, and also whenever upcoming
                    ' tracks are shown. Example: NowPlaying with NowPlayingShowUpcoming False
                    ' shows it; a library view hides it.
                    If contentType <> ContentType.Playlist AndAlso contentType <> ContentType.NowPlaying OrElse settings.NowPlayingShowUpcoming = True Then
                        Me.listSectionSeparator.Visible = False
                        Me.listMenuItem.Visible = False
                    Else
                        Me.listSectionSeparator.Visible = True
                        Me.listMenuItem.Visible = True
                    End If
                    Me.playMenuItem.Initialise(selectedFiles, artist, Me.ownerGrid.GetHitField)
                    ' Locate is offered only for exactly one selected file that no longer exists
                    ' on disk.
                    Me.locateMenuItem.Visible = selectedFiles.Count = 1 AndAlso Not selectedFile.Exists
                    editMenuItem.Text = If(EnvironmentSettings.ApplicationLocked, Localisation.GetTranslation("Main.menu.ViPr", "View Properties"), Localisation.GetTranslation("Main.menu.Edit.2", "Edit"))

                    Me.ratingTrackMenuItem.Visible = True
                    Me.ratingTrackMenuItem.SetMenu(selectedFile)
                    Me.sendToMenuItem.SetPortableDeviceId(ownerGrid.Settings.ContentLocation.DeviceId)
                    Me.sendToMenuItem.SetSendToItems(selectedFiles)
                    Me.addToPlaylistMenuItem.SetPortableDeviceId(ownerGrid.Settings.ContentLocation.DeviceId)
                    ' Track search results are never removed, edited or rated, even when selected.
                    Dim canAlter As Boolean = hasSelectedItems AndAlso Not contentType = ContentType.TrackSearch
                    Me.removeMenuItem.Enabled = canAlter
                    Me.editMenuItem.Enabled = canAlter
                    ' Only the first selected file decides whether "Remove Cuesheet" appears.
                    Me.removeCuesheetMenuItem.Visible = canAlter AndAlso selectedFile.IsVirtualFile
                    Me.sendToMenuItem.Visible = True
                    Me.sendToMenuItem.Enabled = hasSelectedItems
                    Me.addToPlaylistMenuItem.Visible = True
                    Me.addToPlaylistMenuItem.Enabled = hasSelectedItems
                    Me.ratingTrackMenuItem.Enabled = canAlter

                    If selectedFile Is Nothing Then
                        Me.searchMenuItem.Visible = False
                    Else
                        Dim hitField As TagCode
                        Dim usingAlbumArtist As Boolean
                        ' When the click landed on the AlbumArtist column, the search item uses
                        ' the album artist value and field instead of the track artist.
                        If hitInfo Is Nothing Then
                            usingAlbumArtist = False
                        Else
                            usingAlbumArtist = hitInfo.Field = TagCode.AlbumArtist
                            If usingAlbumArtist Then artist = selectedFile(TagCode.AlbumArtist)
                        End If
                        hitField = If(usingAlbumArtist, TagCode.AlbumArtist, TagCode.Artist)
                        Me.searchMenuItem.Initialise(selectedFiles, hitField, artist, hitInfo)
                    End If

                    Me.openWebPageMenuItem.Visible = False

                    Me.downloadSectionSeparator.Visible = False

                    ' The label becomes "Cancel Download" when any selected file is currently
                    ' downloading.
                    If Not DownloadManager.IsAnyFilesDownloading(selectedFiles) Then
                        downloadMenuItem.Text = Localisation.GetTranslation("Main.menu.DoNo", "Download Now")
                    Else
                        downloadMenuItem.Text = Localisation.GetTranslation("Main.menu.CaDo", "Cancel Download")
                    End If
                    Me.downloadMenuItem.Enabled = hasSelectedItems

                    ' Download items start hidden. They reappear only when every selected file is
                    ' a web file.
                    Me.downloadMenuItem.Visible = False
                    Me.downloadMenuItem.Enabled = Not DownloadManager.IsAnyFilesCompletedDownload(selectedFiles)
                    Me.downloadToMenuItem.Visible = False

                    Me.addStationMenuItem.Visible = False

                    ' Radio locations offer "New Station" instead of rating.
                    If ownerGrid.Settings.ContentLocation.Type = ContentType.Radio Then
                        downloadSectionSeparator.Visible = True
                        Me.addStationMenuItem.Visible = True
                        Me.ratingTrackMenuItem.Visible = False
                    Else
                        If hasSelectedItems Then
                            Me.openWebPageMenuItem.Visible = contentType = ContentType.TrackSearch
                            Dim webFileCount As Integer = 0
                            Dim soundCloudCount As Integer = 0
                            ' Counting stops at the first non-web file, so webFileCount equals the
                            ' selection size only when all files are web. Example: three files
                            ' with a local one second gives a count of 1 against 3, and the
                            ' download items stay hidden.
                            For Each selectedFile In selectedFiles
                                If selectedFile.Url.Scheme <> UrlScheme.Web Then Exit For

                                ' A SoundCloud file without a download URL adds to
                                ' soundCloudCount; a single one disables both download items.
                                If selectedFile.Alert = MediaFileAlert.SoundCloudIndicator AndAlso selectedFile(TagCode.FileDownloadUrl).Length = 0 Then soundCloudCount += 1

                                webFileCount += 1
                            Next
                            If webFileCount = selectedFiles.Count Then
                                Me.downloadSectionSeparator.Visible = True
                                Me.downloadMenuItem.Enabled = soundCloudCount = 0
                                Me.downloadMenuItem.Visible = True
                                Me.downloadToMenuItem.Enabled = soundCloudCount = 0
                                Me.downloadToMenuItem.Visible = True

                                ' The three options act as a radio group: all are cleared, then
                                ' one is checked. Any setting other than Library or LastFolder
                                ' marks Inbox.
                                downloadToLibraryMenuItem.Checked = False
                                downloadToInboxMenuItem.Checked = False
                                downloadToLastMenuItem.Checked = False
                                Select Case EnvironmentConfiguration.Internet.DownloadSaveTo
                                    Case DownloadSaveTo.Library
                                        downloadToLibraryMenuItem.Checked = True
                                    Case DownloadSaveTo.LastFolder
                                        downloadToLastMenuItem.Checked = True
                                    Case Else
                                        downloadToInboxMenuItem.Checked = True
                                End Select
                                downloadToLastMenuItem.Text = EnvironmentConfiguration.Internet.LastDownloadMoveToDirectory.ToString(True)
                                Me.ratingTrackMenuItem.Visible = False
                            End If
                        End If
                    End If

                    ' In locked mode every top-level item is hidden except remove-from-queue and
                    ' skip-track. The four play items are then re-shown, with Play Last omitted
                    ' for Now Playing.
                    If EnvironmentSettings.ApplicationLocked Then
                        For Each menuItem As ToolStripItem In Me.Items
                            If menuItem IsNot Me.playMenuItem.RemoveFromQueueMenuItem AndAlso menuItem IsNot Me.playMenuItem.SkipTrackMenuItem Then
                                menuItem.Visible = False
                            End If
                        Next
                        Me.playMenuItem.PlayMenuItem.Visible = True
                        Me.playMenuItem.PlayNextMenuItem.Visible = True
                        If ownerGrid.Settings.ContentLocation.Type <> ContentType.NowPlaying Then Me.playMenuItem.PlayLastMenuItem.Visible = True
                        Me.playMenuItem.PlayMoreMenuItem.Visible = True
                    Else
                        ' tick / untick menu
                        If Not ownerGrid.Settings.FieldsContains(TagCode.FileTickedFlag) OrElse ownerGrid.Settings.ConsolidateAlbums Then
                            tickedItemsMenuSeparator.Visible = False
                            tickSelectionMenuItem.Visible = False
                            selectUntickedMenuItem.Visible = False
                            untickSelectionMenuItem.Visible = False
                        Else
                            tickedItemsMenuSeparator.Visible = True
                            selectUntickedMenuItem.Visible = True
                            Dim hasTickedItem As Boolean = False
                            Dim hasUntickedItem As Boolean = False
                            ' A mixed selection shows both Tick and Untick. An all-ticked
                            ' selection shows only Untick. An empty selection shows neither,
                            ' though "Select all Unticked Files" stays visible.
                            For Each file As MediaFile In selectedFiles
                                If file.IsTicked Then
                                    hasTickedItem = True
                                Else
                                    hasUntickedItem = True
                                End If
                            Next
                            tickSelectionMenuItem.Visible = hasUntickedItem
                            untickSelectionMenuItem.Visible = hasTickedItem
                        End If
                    End If

                    ' plugin menu items
                    Me.mainPluginMenuItems = PluginManager.GetContextMenuItems("Main")
                Catch ex As Exception
                    ErrorHandler.LogError(ex)
                Finally
                    Me.ResumeLayout(False)
                End Try
            End Sub

            ''' <summary>
            ''' A podcast location on a device is treated as computer files; every other location
            ''' reports its own type.
            ''' </summary>
            Protected ReadOnly Property ParentContentType() As ContentType
                Get
                    If ownerGrid.Settings.ContentLocation.Type = ContentType.Podcast AndAlso ownerGrid.Settings.ContentLocation.DeviceId IsNot Nothing Then
                        Return ContentType.ComputerFiles
                    Else
                        Return ownerGrid.Settings.ContentLocation.Type
                    End If
                End Get
            End Property


            ''' <summary>
            ''' Lets the user locate the missing file, then redraws the grid so the row reflects the
            ''' result.
            ''' </summary>
            Private Sub locateMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
                FileHelper.CheckFileExistsAndLocate(ownerGrid.SelectedFile, False)
                ownerGrid.Invalidate()
            End Sub

            ''' <summary>
            ''' Several virtual tracks from one cue sheet resolve to the same file through their
            ''' Url. Files are therefore collected without duplicates, so each file is edited and
            ''' cached once.
            ''' </summary>
            Private Sub removeCuesheetMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
                Dim filesToEdit As New List(Of MediaFile)
                For Each selectedFile As MediaFile In ownerGrid.SelectedFiles
                    If selectedFile.IsVirtualFile Then
                        Dim editFile As MediaFile = FileManager.GetFile(selectedFile.Url)
                        If Not filesToEdit.Contains(editFile) Then filesToEdit.Add(editFile)
                    End If
                Next

                ' Each file is dropped from the cue sheet cache, its cue sheet tag is cleared and
                ' its cache entry updated. Views are notified once after all files are done.
                For Each editFile As MediaFile In filesToEdit
                    CueSheetManager.RemoveCueSheetFromCache(editFile)
                    editFile(TagCode.FileCueSheet) = ""
                    FileManager.UpdateCache(editFile)
                Next

                MusicBeeMain.OnNotifyContentInvalidated(Nothing)
            End Sub

            Private Sub removeMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
                ownerGrid.RemoveSelectedFiles(ownerGrid.SelectedFiles, False)
            End Sub

            ''' <summary>
            ''' Computes the list submenu state when it expands. Every list action receives its
            ''' target playlist through Tag: a new StaticPlaylist for Now Playing, otherwise the
            ''' grid's source folder.
            ''' </summary>
            Private Sub listMenuItem_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs)
                Dim isNowPlayingList As Boolean = ownerGrid.Settings.ContentLocation.Type = ContentType.NowPlaying
                listMenuItem.UndoPlaylistMenuItem.Visible = isNowPlayingList
                listMenuItem.UndoRedoToolSeparator.Visible = isNowPlayingList

                Dim playlist As FolderInfo
                If isNowPlayingList Then
                    ' Undo entries apply only to the Now Playing list, so they are set and shown
                    ' only there.
                    PlaylistHelper.SetNowPlayingListMenuItems(listMenuItem.UndoPlaylistMenuItem)
                    playlist = New StaticPlaylist()
                Else
                    playlist = ownerGrid.Settings.ContentSourceFolder
                End If

                Dim fileCount As Integer = ownerGrid.SourceFiles.Length

                listMenuItem.ClearMenuItem.Tag = playlist
                listMenuItem.RemoveDeadLinksMenuItem.Tag = playlist
                listMenuItem.RemoveDuplicatesMenuItem.Tag = playlist
                listMenuItem.ShuffleMenuItem.Tag = playlist
                listMenuItem.RestoreOrderMenuItem.Tag = playlist
                listMenuItem.UpdateOrderMenuItem.Tag = playlist

                ' This first check covers only smart playlists and controls Restore Order alone.
                ' The variable is then reused to also include radio playlists for the edit
                ' actions.
                Dim isSmartPlaylist As Boolean = Not isNowPlayingList AndAlso File.IsSmartPlaylist(ownerGrid.Settings.ContentLocation.Url)
                listMenuItem.RestoreOrderMenuItem.Enabled = Not isSmartPlaylist AndAlso Not isNowPlayingList

                isSmartPlaylist = Not isNowPlayingList AndAlso (File.IsSmartPlaylist(ownerGrid.Settings.ContentLocation.Url) OrElse _
                                          File.IsRadioPlaylist(ownerGrid.Settings.ContentLocation.Url))
                ' An editable list needs at least one file and must not be smart or radio. Shuffle
                ' needs only a non-empty list, so it stays enabled on smart playlists.
                Dim canAlterList As Boolean = fileCount > 0 AndAlso Not isSmartPlaylist
                ' Remove Dead Links is also disabled on Now Playing, even when the list is
                ' otherwise editable.
                listMenuItem.RemoveDeadLinksMenuItem.Enabled = canAlterList AndAlso Not isNowPlayingList
                listMenuItem.RemoveDuplicatesMenuItem.Enabled = canAlterList
                listMenuItem.ClearMenuItem.Enabled = canAlterList
                listMenuItem.CropMenuItem.Enabled = canAlterList
                listMenuItem.ShuffleMenuItem.Enabled = fileCount > 0
                listMenuItem.UpdateOrderMenuItem.Enabled = canAlterList
            End Sub

            ''' <summary>
            ''' Each file is refreshed before its flag is read, so the decision uses current data.
            ''' Only files whose flag actually changes are written back to the cache.
            ''' </summary>
            Private Sub tickSelectionMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
                For Each file As MediaFile In ownerGrid.SelectedFiles
                    FileManager.RefreshFile(file)
                    If Not file.IsTicked Then
                        file.IsTicked = True
                        FileManager.UpdateCachedAttributes(file, True)
                    End If
                Next
                ownerGrid.Invalidate()
            End Sub

            ''' <summary>
            ''' Mirrors tickSelectionMenuItem_Click: each file is refreshed first, and only files
            ''' that were ticked are changed and cached.
            ''' </summary>
            Private Sub untickSelectionMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
                For Each file As MediaFile In ownerGrid.SelectedFiles
                    FileManager.RefreshFile(file)
                    If file.IsTicked Then
                        file.IsTicked = False
                        FileManager.UpdateCachedAttributes(file, True)
                    End If
                Next
                ownerGrid.Invalidate()
            End Sub

            ''' <summary>
            ''' Changes the grid selection, then shows the menu again, which runs OnOpening against
            ''' the new selection.
            ''' </summary>
            Private Sub selectUntickedMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
                ownerGrid.SelectUntickedFiles()
                Me.Show()
            End Sub

            ''' <summary>
            ''' DownloadSaveTo.None marks the "Folder..." item. It opens a folder browser starting
            ''' at the Windows music folder. Confirming stores LastFolder and the chosen path;
            ''' cancelling leaves the configuration unchanged. Every other item stores its own value
            ''' directly.
            ''' </summary>
            Private Sub downloadToMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
                Dim downloadSaveTo As DownloadSaveTo = CType(DirectCast(sender, Controls.CustomToolStripMenuItem).Tag, Media.DownloadSaveTo)

                If downloadSaveTo = DownloadSaveTo.None Then
                    Using browse As New Controls.FolderBrowser
                        browse.SelectedPath = EnvironmentSettings.WindowsMusicFolder
                        If browse.ShowDialog(Me) = DialogResult.OK Then
                            EnvironmentConfiguration.Internet.DownloadSaveTo = Media.DownloadSaveTo.LastFolder
                            EnvironmentConfiguration.Internet.LastDownloadMoveToDirectory = browse.SelectedPath
                        End If
                    End Using
                Else
                    EnvironmentConfiguration.Internet.DownloadSaveTo = downloadSaveTo
                End If
            End Sub

            ''' <summary>
            ''' Opens the Origin tag of the grid's selected file.
            ''' </summary>
            Private Sub openWebPageContextMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
                Net.WebClient.OpenLink(Me.ownerGrid.SelectedFile(TagCode.Origin), False)
            End Sub
        End Class


        Protected NotInheritable Partial Class ListViewMediaFileComparer
            Inherits Comparer(Of MediaFile)

            ''' <summary>
            ''' Indexed by CByte of a virtual tag code, so it holds 256 slots. Each filled slot maps
            ''' FileId to that tag's value, computed once in SetSortParameters.
            ''' </summary>
            Private virtualTagKeys(255) As Dictionary(Of Integer, String)
            Private sortingFields() As FieldSortOrder
            ''' <summary>
            ''' One comparer delegate per entry of sortingFields, in the same order.
            ''' </summary>
            Private comparerJumpTable() As MediaFileComparerDelegate

            ''' <summary>
            ''' Builds the final sort field list and comparer table. Returns False when no
            ''' comparison sort is needed: natural order, or Rank first without allowRankSort. In
            ''' that case the jump table is left untouched. Returns True after the table is rebuilt.
            ''' </summary>
            Public Function SetSortParameters(ByVal files() As MediaFile, ByVal groupBy As ListGrouping, _
                                              ByVal groupingField As TagCode, ByVal sortOverride As DefinedSortOrder, _
                                              ByVal sortingFields As List(Of FieldSortOrder), _
                                              Optional ByVal allowRankSort As Boolean = False) As Boolean

                Dim currentSortingFields As List(Of FieldSortOrder)
                ' The Descending bit is masked off. An override that is only Descending, or none
                ' at all, falls back to a copy of the caller's fields.
                If (sortOverride And Not DefinedSortOrder.Descending) = Nothing Then
                    ' take a copy, so that sorting table's order not altered
                    currentSortingFields = New List(Of FieldSortOrder)(sortingFields)
                Else
                    currentSortingFields = DefinedSorting.GetSortingFields(sortOverride, True)
                End If

                Select Case groupBy
                    ' Album grouping appends, when not already covered, the grouping field and the
                    ' album artist (unless artist is excluded). It then adds the album sorting
                    ' fields and always ends with disc and track number.
                    Case ListGrouping.Album
                        If Not ListContains(currentSortingFields, TagCode.Album) AndAlso Not ListContains(currentSortingFields, groupingField) Then currentSortingFields.Add(New FieldSortOrder(groupingField, SortOrder.Ascending))
                        If Not Global.MusicBee.Settings.AlbumGroupingOptions.ExcludeArtist AndAlso Not ListContains(currentSortingFields, TagCode.AlbumArtist) AndAlso Not ListContains(currentSortingFields, TagCode.SortAlbumArtist) Then
                            currentSortingFields.Add(New FieldSortOrder(TagCode.AlbumArtist, SortOrder.Ascending))
                        End If
                        For Each sortingRequirement As FieldSortOrder In DefinedSorting.GetAlbumSortingFields(SortOrder.Ascending)
                            If Not ListContains(currentSortingFields, sortingRequirement.Field) Then currentSortingFields.Add(sortingRequirement)
                        Next
                        currentSortingFields.Add(New FieldSortOrder(TagCode.DiscAndTrackNo, SortOrder.Ascending))
                    ' A natural-order list still needs one entry. If nothing else applies,
                    ' TagCode.None is added so the checks below see a non-empty list.
                    Case ListGrouping.NaturalOrder
                        If groupingField <> Nothing AndAlso Not ListContains(currentSortingFields, groupingField) Then currentSortingFields.Add(New FieldSortOrder(groupingField, DefinedSorting.GetSortOrder(sortOverride)))
                        If currentSortingFields.Count = 0 Then currentSortingFields.Add(New FieldSortOrder(TagCode.None, SortOrder.Ascending))
                    ' Other groupings append the grouping field. Unless disc/track order is
                    ' already present, they add album fields and album artist (only without an
                    ' override), then disc/track and title as tie-breakers.
                    Case Else
                        If groupingField <> Nothing AndAlso Not ListContains(currentSortingFields, groupingField) Then currentSortingFields.Add(New FieldSortOrder(groupingField, DefinedSorting.GetSortOrder(sortOverride)))
                        If Not ListContains(currentSortingFields, TagCode.DiscAndTrackNo) Then
                            If (sortOverride And Not DefinedSortOrder.Descending) = Nothing Then
                                For Each sortingRequirement As FieldSortOrder In DefinedSorting.GetAlbumSortingFields(SortOrder.Ascending)
                                    If Not ListContains(currentSortingFields, sortingRequirement.Field) Then currentSortingFields.Add(sortingRequirement)
                                Next
                                If Not Global.MusicBee.Settings.AlbumGroupingOptions.ExcludeArtist AndAlso Not ListContains(currentSortingFields, TagCode.AlbumArtist) Then currentSortingFields.Add(New FieldSortOrder(TagCode.AlbumArtist, SortOrder.Ascending))
                            End If
                            currentSortingFields.Add(New FieldSortOrder(TagCode.DiscAndTrackNo, SortOrder.Ascending))
                            currentSortingFields.Add(New FieldSortOrder(TagCode.Title, SortOrder.Ascending))
                        End If
                End Select

                Me.sortingFields = currentSortingFields.ToArray

                ' Natural order is kept only when the first field is Rank or None. Example:
                ' natural order with Title first becomes None, so a jump table is built and True
                ' is returned.
                If groupBy = ListGrouping.NaturalOrder AndAlso Me.sortingFields.Length > 0 AndAlso Me.sortingFields(0).Field <> TagCode.Rank AndAlso Me.sortingFields(0).Field <> TagCode.None Then groupBy = ListGrouping.None

                Select Case groupBy
                    Case ListGrouping.NaturalOrder
                        Return False
                    Case Else
                        If Me.sortingFields.Length > 0 AndAlso Me.sortingFields(0).Field = TagCode.Rank AndAlso Not allowRankSort Then Return False

                        ' ReDim sizes the table to exactly one slot per sorting field.
                        ReDim comparerJumpTable(Me.sortingFields.Length - 1)
                        For i As Integer = 0 To comparerJumpTable.Length - 1
                            Dim code As TagCode = Me.sortingFields(i).Field
                            ' Virtual tag values are computed once per file here so that
                            ' comparisons only look them up by FileId. The comparer is chosen from
                            ' the tag's data type: number, date, or string for anything else.
                            If Media.File.Tagging.VirtualTags.IsVirtualTag(code) Then
                                Dim tagKeys As New Dictionary(Of Integer, String)(files.Length)
                                ' CByte throws OverflowException for a code outside 0 to 255.
                                virtualTagKeys(CByte(code)) = tagKeys
                                Dim tagIndex As Integer = Media.File.Tagging.VirtualTags.GetTagIndex(code)
                                For j As Integer = 0 To files.Length - 1
                                    tagKeys(files(j).FileId) = files(j).VirtualTags(tagIndex, -1)
                                Next
                                Select Case Fields.GetDataType(code)
                                    Case DataType.Number
                                        comparerJumpTable(i) = AddressOf VirtualFieldNumberComparer
                                    Case DataType.Date
                                        comparerJumpTable(i) = AddressOf VirtualFieldDateComparer
                                    Case Else
                                        comparerJumpTable(i) = AddressOf VirtualFieldStringComparer
                                End Select
                            Else
                                comparerJumpTable(i) = MediaFileComparer.GetComparerDelegate(code)
                            End If
                        Next
                        Return True
                End Select
            End Function

            ''' <summary>
            ''' Reports the leading sort field only when it is date-typed, YearOnly or Decade. An
            ''' empty field list or any other leading field gives TagCode.None.
            ''' </summary>
            Public ReadOnly Property YearSortField As TagCode
                Get
                    If sortingFields.Length = 0 OrElse _
                       (Fields.GetDataType(sortingFields(0).Field) <> DataType.Date AndAlso sortingFields(0).Field <> TagCode.YearOnly AndAlso sortingFields(0).Field <> TagCode.Decade) Then Return TagCode.None
                    Return sortingFields(0).Field
                End Get
            End Property

            ''' <summary>
            ''' A field also counts as present when IsDependency reports a dependency between a
            ''' listed field and searchFor. Such a field then suppresses the extra sort entries that
            ''' would otherwise be appended.
            ''' </summary>
            Private Function ListContains(ByVal list As List(Of FieldSortOrder), ByVal searchFor As TagCode) As Boolean
                For Each field As FieldSortOrder In list
                    If field.Field = searchFor Then Return True
                    If Media.File.Tagging.VirtualTags.IsDependency(field.Field, searchFor) Then Return True
                Next
                Return False
            End Function
        End Class
    End Class
#End Region

End Class
