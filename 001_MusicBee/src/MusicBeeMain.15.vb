' Builds and maintains the right-click menu of the main track list grid. The constructor adds a
' fixed set of items once, in on-screen order. OnOpening then sets each item's visibility, enabled
' state, text and Tag from several inputs: the current selection, the list's content type
' (podcast, radio, bookmarks or anything else), whether the mouse is over artwork, and which
' column was hit. Plugin items are appended when the menu opens and removed again when it closes.
' The click handlers re-read the grid's selection when clicked and rely on the Tag values that the
' last OnOpening stored.
Imports System.Runtime.InteropServices
Imports MusicBee.Constants
Imports MusicBee.Win32
Imports MusicBee.Media

Partial Friend NotInheritable Class MusicBeeMain
    Inherits Controls.Form
    Implements MusicBeeParentWindow, IHeaderPanel, System.Windows.Forms.IMessageFilter

    Partial Private Class MainMediaListView
        Inherits MediaListView
        Implements IMainMediaFilePanel

        Partial Private NotInheritable Class MainMediaListViewGrid
            Inherits MediaListView.MediaListViewGrid

            ''' <summary>
            ''' Extends the base media context menu with bookmark, album rating, artwork, podcast,
            ''' auto-tag, internet search and highlighting items; fields such as playMenuItem,
            ''' removeMenuItem and searchMenuItem are inherited and only adjusted here.
            ''' </summary>
            Private NotInheritable Class MainMediaContextMenu
                Inherits MediaListView.MediaListViewGrid.MediaContextMenu

                ''' <summary>
                ''' The owning grid, used for its selection, hit-testing, list settings and cursor.
                ''' </summary>
                Private parent As MainMediaListViewGrid
                ''' <summary>
                ''' Created with empty text because OnOpening sets it to "New Bookmark" or "End
                ''' Bookmark" on each opening in the Bookmarks list.
                ''' </summary>
                Private bookmarkMenuItem As New ToolStripCommandItem("", ApplicationCommand.NowPlayingBookmark)
                Private ratingAlbumMenuItem As New RatingMenuItem(True, TagCode.RatingAlbum)
                Private showPictureMenuItem As New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.ShowPic", "Show Artwork"), ApplicationCommand.ViewShowFullSizeArtwork)
                Private pasteArtworkMenuItem As New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.PasteArt", "Paste Artwork"), ApplicationCommand.EditPasteAlbumPicture)
                Private podcastsSectionSeparator As New ToolStripSeparator
                Private homeMenuItem As New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.OpenHP", "Open Home Page"), AddressOf homeMenuItem_Click)
                Private refreshPodcastsMenuItem As New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.ChkUpda", "Check for Updates"), ApplicationCommand.GeneralReload)
                Private dontDeleteMenuItem As New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.DNAD", "Do Not Auto Delete"), AddressOf dontDeleteMenuItem_Click)
                ''' <summary>
                ''' Text and Tag are set on every opening; the Tag holds the Boolean passed to
                ''' ToggleEpisodeListened when clicked.
                ''' </summary>
                Private toggleListenedMenuItem As New Controls.CustomToolStripMenuItem("", AddressOf toggleListenedMenuItem_Click)
                ''' <summary>
                ''' Has no click handler of its own; its drop-down of target subscriptions is
                ''' rebuilt by moveEpisodeMenuItem_Opening each time it opens.
                ''' </summary>
                Private moveEpisodeMenuItem As New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.MoPoTo", "Move Podcast To..."))
                Private autoTagSectionSeparator As New ToolStripSeparator
                Private autoTagByAlbumMenuItem As New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.AubyAl", "Auto-Tag by Album"), ApplicationCommand.ToolsAutoTagAlbum)
                Private autoTagByTrackMenuItem As New AutoTagByTrackMenuItem
                Private editHighlightingRulesSeparator As New ToolStripSeparator
                Private editHighlightingRulesMenuItem As New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.SetHiRul", "Set Highlighting Rules"), ApplicationCommand.EditHighlightingRules)
                Private searchSectionSeparator As New ToolStripSeparator
                ''' <summary>
                ''' Built in the constructor with callbacks that start a multi-album artwork search
                ''' and switch the grid cursor during picture searches.
                ''' </summary>
                Private searchInternetMenuItem As Controls.SearchInternetMenuItem
                Private customisePanelMenuItem As New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.CuPaSe", "Customise Panel") & "...", AddressOf customisePanelMenuItem_Click)

                ''' <summary>
                ''' Runs the base constructor first so the inherited items exist before they are
                ''' placed into Items below.
                ''' </summary>
                Public Sub New(parent As MainMediaListViewGrid, parentContentType As ContentType)
                    MyBase.New(parent, parentContentType)
                    Me.parent = parent
                    AddHandler moveEpisodeMenuItem.DropDownOpening, AddressOf moveEpisodeMenuItem_Opening
                    searchInternetMenuItem = New Controls.SearchInternetMenuItem(False, AddressOf OnMultiAlbumArtworkSearch, AddressOf OnPictureSearchBegin, AddressOf OnPictureSearchEnd, Nothing)
                    ' The play items go first, so they sit at the top of the menu.
                    Items.AddRange(playMenuItem.GetMenuItems)
                    ' Fixes the order for the menu's lifetime; OnOpening only hides or shows these
                    ' items and never reorders them, so a new item must be inserted here at the
                    ' position it should appear.
                    Items.AddRange(New ToolStripItem() { _
                                       listSectionSeparator, listMenuItem, customisePanelMenuItem, New ToolStripSeparator, locateMenuItem, bookmarkMenuItem, _
                                       editMenuItem, removeCuesheetMenuItem, showPictureMenuItem, pasteArtworkMenuItem, _
                                       ratingTrackMenuItem, ratingAlbumMenuItem, addToPlaylistMenuItem, sendToMenuItem, removeMenuItem, _
                                       tickedItemsMenuSeparator, tickSelectionMenuItem, untickSelectionMenuItem, selectUntickedMenuItem, _
                                       podcastsSectionSeparator, homeMenuItem, refreshPodcastsMenuItem, downloadSectionSeparator, _
                                       downloadMenuItem, downloadToMenuItem, addStationMenuItem, openWebPageMenuItem, dontDeleteMenuItem, _
                                       toggleListenedMenuItem, moveEpisodeMenuItem, autoTagSectionSeparator, autoTagByAlbumMenuItem, _
                                       autoTagByTrackMenuItem, searchInternetMenuItem, searchSectionSeparator, searchMenuItem, _
                                       editHighlightingRulesSeparator, editHighlightingRulesMenuItem})
                End Sub

                ''' <summary>
                ''' Runs the base opening logic, then overrides item state for this grid. Because
                ''' the same item objects are reused, every item that some content type changes is
                ''' first set to a default here and then adjusted in the Select Case.
                ''' </summary>
                Protected Overrides Sub OnOpening(e As System.ComponentModel.CancelEventArgs)
                    MyBase.OnOpening(e)
                    Dim listContentType As ContentType = Me.ParentContentType
                    Dim files As List(Of MediaFile) = parent.SelectedFiles
                    Dim fileCount As Integer = files.Count
                    Dim hasSelection As Boolean = fileCount > 0
                    Dim file As MediaFile
                    ' With nothing selected a fresh MediaFile stands in, so the tag reads for the
                    ' internet search items have an object to read from.
                    If fileCount = 0 Then
                        file = New MediaFile
                    Else
                        file = files(0)
                    End If
                    Dim hitField As FieldHitInfo = parent.GetHitField
                    ' Hovering over artwork counts only when something is selected.
                    Dim hitArtwork As Boolean = hasSelection AndAlso parent.IsMouseOverArtwork
                    ' Layout is suspended for the many property changes and resumed in Finally, so
                    ' it resumes even if an update throws.
                    Me.SuspendLayout()
                    Try
                        pasteArtworkMenuItem.ShortcutKeyDisplayString = ""
                        ' Paste is offered only with a selection, an image on the clipboard and
                        ' the application not locked.
                        pasteArtworkMenuItem.Visible = hasSelection AndAlso ClipboardManager.ContainsImage AndAlso Not MusicBee.Settings.EnvironmentSettings.ApplicationLocked
                        bookmarkMenuItem.Visible = False
                        customisePanelMenuItem.Visible = listContentType = Global.MusicBee.ContentType.NowPlaying
                        ' Shows "Delete" only when a delete prompt is mandatory for this content
                        ' type and the list is not Radio; otherwise it shows "Remove".
                        removeMenuItem.Text = If(FileHelper.IsDeletePromptMandatory(listContentType) AndAlso listContentType <> Global.MusicBee.ContentType.Radio, Localisation.GetTranslation("Main.menu.Delete", "Delete"), Localisation.GetTranslation("Main.menu.Remove", "Remove"))
                        ' The album rating is shown only in the LargeAlbumAndTracks layout, when
                        ' album ratings are not auto-calculated, and with at least two files
                        ' selected. For example, a single selected track hides it.
                        ratingAlbumMenuItem.Visible = parent.Settings.ListType = MediaListType.LargeAlbumAndTracks AndAlso Not MusicBee.Settings.TaggingSettings.MetaData.AutoCalcAlbumRatings AndAlso fileCount > 1
                        ratingAlbumMenuItem.Enabled = hasSelection
                        ' Podcast-only items default to hidden; the Podcast case turns them back
                        ' on.
                        podcastsSectionSeparator.Visible = False
                        homeMenuItem.Visible = False
                        refreshPodcastsMenuItem.Visible = False
                        dontDeleteMenuItem.Visible = False
                        toggleListenedMenuItem.Visible = False
                        moveEpisodeMenuItem.Visible = False
                        searchSectionSeparator.Visible = True
                        searchMenuItem.Visible = True
                        searchMenuItem.Enabled = hasSelection
                        ' "Locate in playlists" and its separator appear only for exactly one
                        ' selected file.
                        searchMenuItem.LocateInPlaylistsMenuItem.Visible = (fileCount = 1)
                        searchMenuItem.LocateInPlaylistsSeparator.Visible = (fileCount = 1)
                        searchMenuItem.LocateInLibraryMenuItem.Enabled = False
                        autoTagByAlbumMenuItem.Visible = False
                        autoTagByTrackMenuItem.Visible = False
                        ' The artwork items appear when the pointer is over artwork with a
                        ' selection, or whenever the owning view's ClassId is 14.
                        If Not hitArtwork AndAlso parent.parent.ClassId <> 14 Then
                            searchInternetMenuItem.Visible = False
                            showPictureMenuItem.Visible = False
                            autoTagSectionSeparator.Visible = False
                        Else
                            autoTagSectionSeparator.Visible = True
                            searchInternetMenuItem.Visible = True
                            ' The search receives the whole selection, but album, album artist and
                            ' title come only from the first file.
                            searchInternetMenuItem.SourceFiles = files
                            searchInternetMenuItem.AlbumName = file(TagCode.Album)
                            searchInternetMenuItem.ArtistName = file(TagCode.AlbumArtist)
                            searchInternetMenuItem.TrackTitle = file(TagCode.Title)
                            showPictureMenuItem.Visible = True
                        End If
                        editHighlightingRulesMenuItem.Visible = False
                        editHighlightingRulesSeparator.Visible = False
                        Select Case listContentType
                            Case Global.MusicBee.ContentType.Podcast
                                ' True with no selection, or when the single selected item is an
                                ' episode whose Guid is Nothing. For example, one selected
                                ' Guid-less episode hides Send To, Add to Playlist and rating.
                                Dim isDummyFile As Boolean = (fileCount = 0 OrElse (fileCount = 1 AndAlso TypeOf file Is PodcastEpisode AndAlso DirectCast(file, PodcastEpisode).Guid Is Nothing))
                                sendToMenuItem.Visible = Not isDummyFile
                                addToPlaylistMenuItem.Visible = Not isDummyFile
                                ratingTrackMenuItem.Visible = Not isDummyFile
                                podcastsSectionSeparator.Visible = True
                                homeMenuItem.Visible = True
                                homeMenuItem.Enabled = hasSelection
                                refreshPodcastsMenuItem.Visible = True
                                dontDeleteMenuItem.Visible = True
                                ' These items start disabled and unchecked; the loop below enables
                                ' them only if at least one downloaded episode is selected.
                                dontDeleteMenuItem.Enabled = False
                                dontDeleteMenuItem.Checked = False
                                toggleListenedMenuItem.Text = Localisation.GetTranslation("Main.menu.MaasLi", "Mark as Listened")
                                toggleListenedMenuItem.Tag = True
                                toggleListenedMenuItem.Visible = True
                                toggleListenedMenuItem.Enabled = False
                                moveEpisodeMenuItem.Visible = True
                                moveEpisodeMenuItem.Enabled = False
                                downloadSectionSeparator.Visible = True
                                downloadMenuItem.Visible = True
                                downloadToMenuItem.Visible = False
                                ' allLeft becomes True if any downloaded episode has DoNotDelete
                                ' set, and hasNonLeft becomes True if any downloaded episode lacks
                                ' it.
                                Dim allLeft As Boolean
                                Dim hasNonLeft As Boolean
                                ' The loop runs only when the first item is an episode with a
                                ' Guid; otherwise the Else branch applies the single-item rules.
                                If TypeOf file Is PodcastEpisode AndAlso DirectCast(file, PodcastEpisode).Guid IsNot Nothing Then
                                    allLeft = False
                                    hasNonLeft = False
                                    For Each episode As PodcastEpisode In files
                                        ' A single Guid-less episode disables rating, remove, edit
                                        ' and download for the whole selection, because nothing
                                        ' later in the loop re-enables them.
                                        If episode.Guid Is Nothing Then
                                            ratingTrackMenuItem.Enabled = False
                                            removeMenuItem.Enabled = False
                                            editMenuItem.Enabled = False
                                            downloadMenuItem.Enabled = False
                                        Else
                                            ' Any downloaded episode disables Download, and any
                                            ' episode not yet downloaded disables Remove.
                                            If episode.IsDownloaded Then
                                                downloadMenuItem.Enabled = False
                                                dontDeleteMenuItem.Enabled = True
                                                If episode.DoNotDelete Then
                                                    allLeft = True
                                                Else
                                                    hasNonLeft = True
                                                End If
                                                toggleListenedMenuItem.Enabled = True
                                                ' Once any downloaded episode has been played, the
                                                ' item reads "Mark as Not Listened" with Tag False.
                                                ' A mixed selection is therefore offered "not
                                                ' listened" for all of its episodes.
                                                If episode.HasBeenPlayed Then
                                                    toggleListenedMenuItem.Text = Localisation.GetTranslation("Main.menu.MaNL", "Mark as Not Listened")
                                                    toggleListenedMenuItem.Tag = False
                                                End If
                                                moveEpisodeMenuItem.Enabled = True
                                            Else
                                                removeMenuItem.Enabled = False
                                            End If
                                        End If
                                    Next
                                    ' Tag True means a click sets DoNotDelete. For example, if all
                                    ' downloaded episodes are flagged, the item is Checked and Tag
                                    ' False, so a click clears the flag. If two are flagged and
                                    ' one is not, it is Indeterminate and Tag stays True. If none
                                    ' are flagged, it stays unchecked with Tag True.
                                    dontDeleteMenuItem.Tag = True
                                    If allLeft Then
                                        If Not hasNonLeft Then
                                            dontDeleteMenuItem.CheckState = CheckState.Checked
                                            dontDeleteMenuItem.Tag = False
                                        Else
                                            dontDeleteMenuItem.CheckState = CheckState.Indeterminate
                                        End If
                                    End If
                                Else
                                    ' When the first item is not a real episode, rating is
                                    ' disabled and remove and edit are allowed only for a single
                                    ' item.
                                    ratingTrackMenuItem.Enabled = False
                                    removeMenuItem.Enabled = (fileCount = 1)
                                    editMenuItem.Enabled = (fileCount = 1)
                                End If
                                ' Mass-storage placement is judged from the first file only.
                                Dim isInMassStorage As Boolean = (file IsNot Nothing AndAlso file.Storage.IsMassStorageDevice)
                                searchMenuItem.LocateInWindowsExplorerMenuItem.Enabled = If(hasSelection, isInMassStorage, False)
                                searchMenuItem.LocateInPlaylistsSeparator.Visible = False
                                searchMenuItem.LocateInPlaylistsMenuItem.Visible = False
                                ' The search section stays hidden for a dummy selection and for
                                ' files not on mass storage.
                                searchSectionSeparator.Visible = If(isDummyFile, False, isInMassStorage)
                                searchMenuItem.Visible = If(isDummyFile, False, isInMassStorage)
                            Case Global.MusicBee.ContentType.Radio
                                ' Station remove and edit apply only to a single selected station.
                                removeMenuItem.Enabled = (fileCount = 1)
                                editMenuItem.Enabled = (fileCount = 1)
                                sendToMenuItem.Visible = False
                                addToPlaylistMenuItem.Visible = False
                                searchMenuItem.Visible = False
                                searchSectionSeparator.Visible = False
                            Case Global.MusicBee.ContentType.Bookmarks
                                ratingTrackMenuItem.Visible = False
                                sendToMenuItem.Visible = False
                                addToPlaylistMenuItem.Visible = False
                                ' The label reflects whether a bookmark is already in progress,
                                ' and the item is enabled only while some media is current in the
                                ' player.
                                bookmarkMenuItem.Text = If(BookmarksManager.IsBookmarkStarted, Localisation.GetTranslation("Main.menu.BoPTrEnd", "End Bookmark"), Localisation.GetTranslation("Main.menu.BoPTrStart", "New Bookmark"))
                                bookmarkMenuItem.Visible = True
                                bookmarkMenuItem.Enabled = (Player.CurrentMedia IsNot Nothing)
                            Case Else
                                ' Auto-tagging needs a selection and an unlocked application; this
                                ' overrides the auto-tag separator state set by the artwork branch
                                ' above.
                                Dim showAutoTagging As Boolean = hasSelection AndAlso Not MusicBee.Settings.EnvironmentSettings.ApplicationLocked
                                autoTagSectionSeparator.Visible = showAutoTagging
                                autoTagByAlbumMenuItem.Visible = showAutoTagging
                                autoTagByTrackMenuItem.Visible = showAutoTagging
                                ' "Locate in Library" is disabled when the list is already showing
                                ' the Library tree section.
                                searchMenuItem.LocateInLibraryMenuItem.Enabled = Not (parent.Settings.ContentLocation.GetTreeSection = TreeSection.Library)
                                searchMenuItem.LocateInWindowsExplorerMenuItem.Enabled = (hasSelection AndAlso file.Storage.IsMassStorageDevice)
                        End Select
                        ' The highlighting-rules item appears only when the right-click landed on
                        ' the Highlight column.
                        If hitField Is Nothing Then
                            editHighlightingRulesMenuItem.Visible = False
                            editHighlightingRulesSeparator.Visible = False
                        Else
                            editHighlightingRulesMenuItem.Visible = (hitField.Field = TagCode.Highlight)
                            editHighlightingRulesSeparator.Visible = (hitField.Field = TagCode.Highlight)
                        End If
                        ' The Contains check on the separator keeps plugin items from being added
                        ' twice if the menu opens again before OnClosing removes them.
                        If mainPluginMenuItems.Length > 0 AndAlso Not Me.Items.Contains(pluginsMenuSeparator) Then
                            Me.Items.Add(pluginsMenuSeparator)
                            Me.Items.AddRange(mainPluginMenuItems)
                        End If
                    Catch ex As Exception
                    Finally
                        Me.ResumeLayout()
                    End Try
                End Sub

                ''' <summary>
                ''' Removes the plugin items and then their separator, so the next OnOpening can
                ''' append them again at the end. The separator's presence tells whether they were
                ''' added.
                ''' </summary>
                Protected Overrides Sub OnClosing(e As System.Windows.Forms.ToolStripDropDownClosingEventArgs)
                    MyBase.OnClosing(e)
                    If Me.Items.Contains(pluginsMenuSeparator) Then
                        Me.SuspendLayout()
                        ' Removes the items from last to first, then removes the separator,
                        ' reversing the order in which OnOpening added them.
                        For i As Integer = mainPluginMenuItems.Length - 1 To 0 Step -1
                            Me.Items.Remove(mainPluginMenuItems(i))
                        Next
                        Me.Items.Remove(pluginsMenuSeparator)
                        Me.ResumeLayout()
                    End If
                End Sub

                ''' <summary>
                ''' Customise Panel (the Now Playing view): its layout editor; what it applies is shown
                ''' in the window's panels again.
                ''' </summary>
                Private Sub customisePanelMenuItem_Click(sender As Object, e As EventArgs)
                    ' Using disposes the editor once the modal dialog returns; each ApplyChanges
                    ' raised meanwhile refreshes the panel configuration.
                    Using editor As New NowPlayingSettingsEditor()
                        AddHandler editor.ApplyChanges, Sub() MusicBeeMain.OnPanelConfigurationChanged(False)
                        editor.ShowDialog(mainWindow)
                    End Using
                End Sub

                Private Sub importStationsMenuItem_Click(sender As Object, e As EventArgs)
                    ' The radio list is invalidated only when the import reports True.
                    If RadioStationHelper.ImportStations Then
                        OnNotifyContentInvalidated(New ContentLocation(ContentType.Radio))
                    End If
                End Sub

                Private Sub exportStationsMenuItem_Click(sender As Object, e As EventArgs)
                    RadioStationHelper.ExportStations()
                End Sub

                Private Sub homeMenuItem_Click(sender As Object, e As EventArgs)
                    ' Uses the single SelectedFile cast to PodcastEpisode. If the subscription is
                    ' not found or has an empty home page, an information message is shown instead
                    ' of opening a link.
                    Dim episodeSubscription As Subscription = SubscriptionManager.GetSubscription(DirectCast(parent.SelectedFile, PodcastEpisode).SubscriptionId)
                    If episodeSubscription IsNot Nothing AndAlso Not episodeSubscription.HomePage.IsEmpty Then
                        Net.WebClient.OpenLink(episodeSubscription.HomePage, False)
                    Else
                        Global.MusicBee.Controls.ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Main.msg.Tshnhpdef", "This subscription has no home page defined - you can set the home page in the subscription definition (right click/ Edit Subscription)."))
                    End If
                End Sub

                Private Sub dontDeleteMenuItem_Click(sender As Object, e As EventArgs)
                    ' The Tag stored by OnOpening decides whether the selected episodes get
                    ' DoNotDelete set or cleared.
                    MusicBeeApplication.Commands.SetDontDeleteEpisode(parent.SelectedFiles, CBool(DirectCast(sender, Controls.CustomToolStripMenuItem).Tag))
                End Sub

                Private Sub toggleListenedMenuItem_Click(sender As Object, e As EventArgs)
                    ' The Tag stored by OnOpening decides whether the selected episodes are marked
                    ' listened (True) or not listened (False).
                    MusicBeeApplication.Commands.ToggleEpisodeListened(parent.SelectedFiles, CBool(DirectCast(sender, Controls.CustomToolStripMenuItem).Tag))
                End Sub

                Private Sub moveEpisodeMenuItem_Opening(sender As Object, e As EventArgs)
                    Dim files As List(Of MediaFile) = parent.SelectedFiles
                    Dim n As Integer
                    ' Counts down from the end so each Dispose, which takes the item out of the
                    ' drop-down, never shifts an index still to be visited. The drop-down holds
                    ' only the subscription entries added below, so all are rebuilt.
                    For n = moveEpisodeMenuItem.DropDownItems.Count - 1 To 0 Step -1
                        moveEpisodeMenuItem.DropDownItems(n).Dispose()
                    Next
                    For Each targetSubscription As Subscription In SubscriptionManager.GetSubscriptions
                        ' Each ampersand is doubled so it shows literally instead of marking a
                        ' mnemonic; the Tag carries the subscription id that
                        ' moveEpisodeMenuItem_Click reads back.
                        Dim submenuItem As New Controls.CustomToolStripMenuItem(targetSubscription.Name.Replace("&", "&&"), AddressOf moveEpisodeMenuItem_Click)
                        submenuItem.Tag = targetSubscription.SubscriptionId
                        For Each file As PodcastEpisode In files
                            ' A target is disabled when any selected downloaded episode with a
                            ' Guid already belongs to that subscription.
                            If file.Guid IsNot Nothing AndAlso file.IsDownloaded AndAlso file.SubscriptionId = targetSubscription.SubscriptionId Then
                                submenuItem.Enabled = False
                            End If
                        Next
                        moveEpisodeMenuItem.DropDownItems.Add(submenuItem)
                    Next
                End Sub

                ''' <summary>
                ''' Moves only downloaded episodes that have a Guid, saves the subscriptions once
                ''' after the loop, and then reloads the podcasts panel.
                ''' </summary>
                Private Sub moveEpisodeMenuItem_Click(sender As Object, e As EventArgs)
                    Dim files As List(Of MediaFile) = parent.SelectedFiles
                    Dim subscriptionId As Integer = CInt(DirectCast(sender, Controls.CustomToolStripMenuItem).Tag)
                    For Each file As PodcastEpisode In files
                        If file.Guid IsNot Nothing AndAlso file.IsDownloaded Then
                            SubscriptionManager.MoveEpisode(file, subscriptionId)
                        End If
                    Next
                    SubscriptionManager.Save()
                    ReloadPodcastsPanel(Nothing)
                End Sub

                Private Sub OnMultiAlbumArtworkSearch()
                    ' Hands a multi-album artwork search to the auto-tag-missing-pictures command.
                    MusicBeeApplication.Commands.Invoke(ApplicationCommand.ToolsAutoTagMissingPictures, Nothing, Nothing)
                End Sub

                Private Sub OnPictureSearchBegin(sender As Object, e As Controls.PictureSearchBeginEventArgs)
                    ' Shows a wait cursor on the grid until OnPictureSearchEnd restores the
                    ' default cursor.
                    parent.Cursor = Cursors.WaitCursor
                End Sub

                Private Sub OnPictureSearchEnd(sender As Object, e As Controls.PictureSearchCompleteEventArgs)
                    parent.Cursor = Cursors.Default
                End Sub
            End Class

        End Class

    End Class

    Partial Private Class MediaArtworkPanel
        Inherits Win32Control
        Implements IMainMediaFilePanel
        Implements IMediaFileGrid
        Implements ISelectablePanel
        Implements System.Windows.Forms.IMessageFilter

        Partial Private Class PicturesDisplayPanel
            Inherits Controls.Panel
            Implements ISelectablePanel

            Private Class PicturesCacheManager
            End Class

            Private Class ExpandedAlbumPanel
            End Class

        End Class

    End Class
End Class
