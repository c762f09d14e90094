' Builds and maintains the right-click menu for the album track grid. Every item is created once
' as a field, and the constructor assembles the Download To submenu. Each time the menu opens,
' OnOpening first makes every item visible, then hides, disables or relabels items from the
' current selection, the grid context's source kind and layout, and the network download settings.
' The SendToMenu submenu refreshes itself separately when its own dropdown opens. Click handlers
' act on OwnerGrid's current selection and usually invalidate the grid so changed rows repaint.
Imports MusicBee.Media

Partial Friend Class TrackListView
    Inherits GridControlBase

#Region "ContextMenu"
    Partial Protected Class AlbumTrackGrid
        Inherits GridControlBase.ListItemBase

        Partial Protected MustInherit Class TrackContextMenuBase
            Inherits PlacedContextMenu

            ''' <summary>
            ''' Grid whose selection, context and tracks every handler reads; assigned in the
            ''' constructor and set to Nothing in Dispose, and the handlers use it without a null
            ''' check.
            ''' </summary>
            Protected OwnerGrid As AlbumTrackGrid

            ''' <summary>
            ''' FirstSeparator and SendToMenu are shown together, only when the source is a playlist
            ''' or now-playing list and the layout is not checkable.
            ''' </summary>
            Protected ReadOnly FirstSeparator As New ToolStripSeparator()
            Protected ReadOnly SendToMenu As New ListMenu()
            Protected ReadOnly LocateItem As New ScreenAwareMenuItem(Localiser.GetText("Main.btn.Locate", "Locate..."), AddressOf OnLocateClicked)
            Protected ReadOnly EditPropertiesItem As New CommandMenuItem("", ApplicationCommand.EditProperties)
            ''' <summary>
            ''' The lambda reads the selection at click time, not when the menu opened; OnOpening
            ''' shows it only when the first selected track is cue-backed.
            ''' </summary>
            Protected ReadOnly AddMenuItem As New ScreenAwareMenuItem(Localiser.GetText("Main.menu.RemCueshe", "Remove Cuesheet"), Sub(sender, e) DragDropUtil.aloc(OwnerGrid.GetSelectedTracks()))
            Protected ReadOnly RatingItem As New RatingMenuItem(True, TagCode.Rating)
            Protected ReadOnly ExtraTagItem As New SendToMenuItem(MenuCommandFlags.None, False)
            Protected ReadOnly ExportMenuItem As New PlaylistMenuItem(MenuCommandFlags.None)
            ''' <summary>
            ''' Sends the whole selection with PlaybackState2.None; OnOpening enables it only with a
            ''' selection and when the list may be edited.
            ''' </summary>
            Protected ReadOnly RemoveItem As New ScreenAwareMenuItem(Localiser.GetText("Main.menu.Remove", "Remove"), Sub(sender, e) OwnerGrid.ExecuteTrackAction(OwnerGrid.GetSelectedTracks(), PlaybackState2.None))
            Protected ReadOnly TickSeparator As New ToolStripSeparator
            Protected ReadOnly DeleteMenuItem As New ScreenAwareMenuItem(Localiser.GetText("Main.menu.TickSel", "Tick Selection"), AddressOf OnTickSelection)
            Protected ReadOnly MoveUpMenuItem As New ScreenAwareMenuItem(Localiser.GetText("Main.menu.UTickSel", "Untick Selection"), AddressOf OnUntickSelection)
            ''' <summary>
            ''' After selecting the rows whose tick flag is False, Me.Show() opens the menu again,
            ''' since the click closed it.
            ''' </summary>
            Protected ReadOnly SelectUntickedItem As New ScreenAwareMenuItem(Localiser.GetText("Main.menu.SelUntick", "Select all Unticked Files"), Sub(sender, e)
                                                                                                                                                    OwnerGrid.SelectMatchingRows(False)
                                                                                                                                                    Me.Show()
                                                                                                                                                End Sub)
            Protected ReadOnly SelectTickedItem As New ScreenAwareMenuItem(Localiser.GetText("Main.menu.SelTick", "Select all Ticked Files"), AddressOf OnSelectTicked)
            Protected ReadOnly CopySeparator As New ToolStripSeparator()
            Protected ReadOnly DownloadNowItem As New CommandMenuItem(Localiser.GetText("Main.menu.DoNo", "Download Now"), ApplicationCommand.WebDownloadNow)
            Protected ReadOnly DownloadToItem As New ScreenAwareMenuItem(Localiser.GetText("Main.menu.DoTo", "Download To"))
            ''' <summary>
            ''' The Tag of each download-destination item holds a cqd value, which OnFolderSelected
            ''' reads back to know which item was clicked.
            ''' </summary>
            Protected ReadOnly LibraryItem As New ScreenAwareMenuItem(Localiser.GetText("Main.menu.MuLi", "Music Library"), AddressOf OnFolderSelected, cqd.Library)
            Protected ReadOnly InboxItem As New ScreenAwareMenuItem(Localiser.GetText("Main.menu.Inbox", "Inbox"), AddressOf OnFolderSelected, cqd.Inbox)
            Protected ReadOnly FolderItem As New ScreenAwareMenuItem(Localiser.GetText("Main.menu.Folder...", "Folder..."), AddressOf OnFolderSelected, cqd.None)
            ''' <summary>
            ''' Starts with an empty label; OnOpening fills it with the stored last download folder
            ''' each time the download items are shown.
            ''' </summary>
            Protected ReadOnly ClearMenuItem As New ScreenAwareMenuItem("", AddressOf OnFolderSelected, cqd.LastFolder)
            Protected ReadOnly HelpMenuItem As New CommandMenuItem(Localiser.GetText("Main.menu.NeSt", "New Station"), ApplicationCommand.LibraryCreateRadioLink)
            Protected ReadOnly OpenInBrowserItem As New ScreenAwareMenuItem(Localiser.GetText("Main.menu.OwDB", "Open with Default Browser"), AddressOf OnOpenBrowser)
            ''' <summary>
            ''' Has no initialiser because it needs the grid's owner, so the constructor assigns it.
            ''' </summary>
            Protected ReadOnly FindMenuItem As SearchMenuItem
            Protected ReadOnly FinalSeparator As New ToolStripSeparator()

            ''' <summary>
            ''' Takes the kind of list shown so SortMenuItem can be built for it; FindMenuItem and
            ''' SortMenuItem both use the grid's owner.
            ''' </summary>
            Public Sub New(ByVal grid As AlbumTrackGrid, ByVal kind As PlaylistKind)
                OwnerGrid = grid

                ' Submenu order is Library, Inbox, separator, Folder..., separator, then the
                ' last-used folder.
                DownloadToItem.DropDownItems.AddRange(New ToolStripItem() {LibraryItem, InboxItem, New ToolStripSeparator, FolderItem, New ToolStripSeparator, ClearMenuItem})
                SortMenuItem = New TrackContextMenu2(grid.Owner, kind)
                FindMenuItem = New SearchMenuItem(grid.Owner)

                ' ShortcutKeyDisplayString only shows the text beside the item; it does not bind
                ' the Delete key.
                RemoveItem.ShortcutKeyDisplayString = "Del"
                ' The SendToMenu items are not set in OnOpening; their state is rebuilt each time
                ' that submenu's dropdown opens.
                AddHandler SendToMenu.DropDownOpening, AddressOf OnDropDownOpening
            End Sub

            ''' <summary>
            ''' Drops the grid reference and releases SortMenuItem's source before the base class
            ''' disposes the menu.
            ''' </summary>
            Protected Overrides Sub Dispose(ByVal disposing As Boolean)
                OwnerGrid = Nothing
                FinalSeparator.Dispose()
                SortMenuItem.ReleaseSource()

                MyBase.Dispose(disposing)
            End Sub

            ''' <summary>
            ''' Runs before each display. The menu is suspended while items change, and ResumeLayout
            ''' in the Finally block always pairs with that SuspendLayout, even when a step throws.
            ''' </summary>
            Protected Overrides Sub OnOpening(ByVal e As System.ComponentModel.CancelEventArgs)
                Dim viewLayout As ListLayout = OwnerGrid.Context

                Dim tracks = OwnerGrid.GetSelectedTracks()
                Dim hasTracks = (tracks.Count > 0)

                Me.SuspendLayout()

                Try
                    Dim kind = Me.ResolveTrackSource()
                    Dim hitInfo = OwnerGrid.GetHitInfoAtCursor()

                    Dim artist As String
                    Dim firstTrack As MediaFile
                    ' An empty selection gets an empty artist and a blank MediaFile, so the later
                    ' calls on firstTrack still have an object to work on.
                    If tracks.Count = 0 Then
                        artist = ""
                        firstTrack = New MediaFile
                    Else
                        firstTrack = tracks(0)
                        artist = firstTrack.GetTagValue(TagCode.Artist)
                    End If

                    ' Every item is reset to visible first, so each opening starts from the same
                    ' state and the steps below only need to hide items.
                    For i As Integer = 0 To Me.Items.Count - 1
                        Me.Items(i).Visible = True
                    Next i
                    KeyBindings.afza(Me.Items)

                    'file function menu
                    SortMenuItem.UpdateForTracks(tracks, artist, hitInfo)

                    'tick menu
                    Dim canEdit As Boolean
                    ' For a source that is neither a playlist nor now-playing, or for a checkable
                    ' layout, editing is allowed and SendToMenu is hidden. Otherwise editing is
                    ' blocked only when the grouping is a PlaylistFile marked read-only. Example:
                    ' a read-only playlist file shows SendToMenu disabled, and Remove is disabled
                    ' too.
                    If (Not (kind = PlaylistKind.Playlist OrElse kind = PlaylistKind.NowPlaying)) OrElse viewLayout.Checkable Then
                        canEdit = True
                        FirstSeparator.Visible = False
                        SendToMenu.Visible = False
                    Else
                        FirstSeparator.Visible = True
                        SendToMenu.Visible = True
                        Dim playlist = TryCast(OwnerGrid.Context.Grouping, PlaylistFile)
                        canEdit = (playlist Is Nothing OrElse Not playlist.IsMarkedReadOnly())
                        SendToMenu.Enabled = canEdit
                    End If

                    SortMenuItem.UpdateForTracks(tracks, artist, OwnerGrid.GetHitInfoAtCursor())

                    ' Shown only when exactly one track is selected and that track cannot be read.
                    LocateItem.Visible = (tracks.Count = 1 AndAlso Not firstTrack.IsReadable())

                    'edit properties
                    EditPropertiesItem.Text = If(AppEnvironment.adis, Localiser.GetText("Main.menu.ViPr", "View Properties"), Localiser.GetText("Main.menu.Edit.2", "Edit"))

                    'rating
                    RatingItem.Visible = True
                    ' The check mark follows the first selected track only, or the blank
                    ' placeholder when nothing is selected.
                    RatingItem.UpdateCheckedForTrack(firstTrack)

                    'presets and fields items
                    ExtraTagItem.SetActiveSource(OwnerGrid.Context.SourceInfo.tnn)
                    ' The items are filled from the whole selection, and their source comes from
                    ' the grid context's SourceInfo.
                    ExtraTagItem.UpdateForItems(tracks)
                    ExportMenuItem.SetItemTag(OwnerGrid.Context.SourceInfo.tnn)

                    'track items
                    Dim hasSelection As Boolean = hasTracks
                    ' Needs both a selection and the canEdit result decided above.
                    RemoveItem.Enabled = hasSelection AndAlso canEdit

                    EditPropertiesItem.Enabled = hasSelection
                    ' Only the first selected track is tested for a cue sheet.
                    AddMenuItem.Visible = hasSelection AndAlso firstTrack.IsCueBacked()
                    ExtraTagItem.Visible = True
                    ExtraTagItem.Enabled = hasTracks
                    ExportMenuItem.Visible = True
                    ExportMenuItem.Enabled = hasTracks
                    RatingItem.Enabled = hasSelection

                    'jump menu
                    If firstTrack Is Nothing Then
                        FindMenuItem.Visible = False
                    Else
                        ' Right-clicking an AlbumArtist cell swaps in the first track's album
                        ' artist and passes TagCode.AlbumArtist. Anywhere else, the artist read
                        ' earlier is passed with TagCode.Artist.
                        Dim useAlbumArtist = hitInfo IsNot Nothing AndAlso hitInfo.Code = TagCode.AlbumArtist
                        If useAlbumArtist Then
                            artist = firstTrack.GetTagValue(TagCode.AlbumArtist)
                        End If
                        FindMenuItem.UpdateFindItems(tracks, If(useAlbumArtist, TagCode.AlbumArtist, TagCode.Artist), artist, hitInfo)
                    End If

                    'download now menu
                    OpenInBrowserItem.Visible = False

                    CopySeparator.Visible = False
                    ' The label becomes Cancel Download when the selection holds an active
                    ' download, so one item both starts and cancels.
                    If Not DownloadManager.ContainsActiveDownload(tracks) Then
                        DownloadNowItem.Text = Localiser.GetText("Main.menu.DoNo", "Download Now")
                    Else
                        DownloadNowItem.Text = Localiser.GetText("Main.menu.CaDo", "Cancel Download")
                    End If
                    DownloadNowItem.Enabled = hasTracks
                    ' Hidden by default; only the all-streams branch below makes it visible again.
                    DownloadNowItem.Visible = False
                    DownloadNowItem.Enabled = Not DownloadManager.ContainsCancelledDownload(tracks)
                    DownloadToItem.Visible = False

                    'new station
                    HelpMenuItem.Visible = False

                    ' A radio source shows New Station and its separator and hides rating, and the
                    ' download items stay hidden.
                    If OwnerGrid.Context.SourceInfo.tnl = PlaylistKind.Radio Then
                        CopySeparator.Visible = True
                        HelpMenuItem.Visible = True
                        RatingItem.Visible = False
                    ElseIf hasTracks Then
                        'download to
                        OpenInBrowserItem.Visible = False

                        ' Counts selected tracks from the start until the first one whose path is
                        ' not a stream. Example: with three tracks where the second is a local
                        ' file, the loop stops with sold = 1, and because 1 ≠ 3 the download items
                        ' stay hidden.
                        Dim count As Integer = 0
                        Dim sold As Integer = 0
                        For Each track As MediaFile In tracks
                            If track.Path.GetPathKind() <> FileKind2.Stream Then Exit For
                            sold += 1
                        Next

                        ' Reached only when every selected track is a stream; rating is then
                        ' hidden.
                        If sold = tracks.Count Then
                            CopySeparator.Visible = True
                            DownloadNowItem.Enabled = (count = 0)
                            DownloadNowItem.Visible = True
                            DownloadToItem.Enabled = (count = 0)
                            DownloadToItem.Visible = True

                            ' All three check marks are cleared, then exactly one is set. Any
                            ' category other than Library or LastFolder checks Inbox.
                            LibraryItem.Checked = False
                            InboxItem.Checked = False
                            ClearMenuItem.Checked = False
                            Select Case AppSettings2.NetworkSettings.DefaultDownloadCategory
                                Case cqd.Library
                                    LibraryItem.Checked = True
                                Case cqd.LastFolder
                                    ClearMenuItem.Checked = True
                                Case Else
                                    InboxItem.Checked = True
                            End Select
                            ' Labels the last-folder item with the stored
                            ' LastDownloadMoveToDirectory, passed through acqa(True).
                            ClearMenuItem.Text = AppSettings2.NetworkSettings.LastDownloadMoveToDirectory.acqa(True)

                            'hide tags, when there is at least one file to download
                            RatingItem.Visible = False
                        End If
                    End If

                    ' With AppEnvironment.adis set, every item in Me.Items is hidden except
                    ' SortMenuItem.RemoveFromQueueItem and SortMenuItem.alvk. Then the play items
                    ' and alve are shown again, and alvd is shown too unless the source is
                    ' now-playing.
                    If AppEnvironment.adis Then
                        For Each tsi As ToolStripItem In Me.Items
                            If tsi IsNot SortMenuItem.RemoveFromQueueItem AndAlso tsi IsNot SortMenuItem.alvk Then tsi.Visible = False
                        Next
                        SortMenuItem.PlayNowItem.Visible = True
                        SortMenuItem.PlayNextItem.Visible = True
                        If OwnerGrid.Context.SourceInfo.tnl <> PlaylistKind.NowPlaying Then SortMenuItem.alvd.Visible = True
                        SortMenuItem.alve.Visible = True
                    ElseIf Not OwnerGrid.Context.HasColumn(TagCode.FileTickedFlag) OrElse OwnerGrid.Context.PrimaryTag <> 0 Then
                        TickSeparator.Visible = False
                        DeleteMenuItem.Visible = False
                        SelectUntickedItem.Visible = False
                        SelectTickedItem.Visible = False
                        MoveUpMenuItem.Visible = False
                    Else
                        TickSeparator.Visible = True
                        SelectUntickedItem.Visible = True
                        SelectTickedItem.Visible = True

                        ' n records that some selected track is ticked off and j that some is not.
                        ' DeleteMenuItem (Tick Selection) needs j and MoveUpMenuItem (Untick
                        ' Selection) needs n, so a mixed selection shows both and an empty one
                        ' shows neither.
                        Dim n As Boolean = False
                        Dim j As Boolean = False
                        For Each track As MediaFile In tracks
                            If track.IsTickedOff() Then
                                n = True
                            Else
                                j = True
                            End If
                        Next
                        DeleteMenuItem.Visible = j
                        MoveUpMenuItem.Visible = n
                    End If

                    ' Plugin items for the "Main" menu are fetched again on every opening.
                    ContextItems = PluginManager.GetContextMenuItems("Main")
                Catch ex As Exception
                    ' The error is logged and not rethrown, so the menu still opens with whatever
                    ' state was set before the failure.
                    ErrorLog.WriteExceptionToLog(ex)
                Finally
                    Me.ResumeLayout(False)
                End Try
            End Sub
            ''' <summary>
            ''' Treats a podcast source that has a non-null tnn as computer files; every other
            ''' source keeps its own kind.
            ''' </summary>
            Protected Function ResolveTrackSource() As PlaylistKind
                If OwnerGrid.Context.SourceInfo.tnl = PlaylistKind.Podcast AndAlso OwnerGrid.Context.SourceInfo.tnn IsNot Nothing Then
                    Return PlaylistKind.ComputerFiles
                Else
                    Return OwnerGrid.Context.SourceInfo.tnl
                End If
            End Function
            ''' <summary>
            ''' Passes the first track, not the whole selection, to DragDropUtil.alpg, then
            ''' invalidates so the grid repaints.
            ''' </summary>
            Private Sub OnLocateClicked(ByVal sender As Object, ByVal e As EventArgs)
                DragDropUtil.alpg(OwnerGrid.GetFirstTrack(), False)
                OwnerGrid.Invalidate()
            End Sub
            ''' <summary>
            ''' For now-playing, the undo items are shown and the target is a new StreamPlaylist;
            ''' otherwise it is the context's grouping. The target is stored in each item's Tag for
            ''' that item's handler.
            ''' </summary>
            Private Sub OnDropDownOpening(ByVal sender As Object, ByVal e As EventArgs)
                Dim isNowPlaying = OwnerGrid.Context.SourceInfo.tnl = PlaylistKind.NowPlaying
                Dim source As MediaNode2

                ' Now-playing is never locked. This first value checks gfl only and decides
                ' RestoreOrderItem alone.
                Dim isLocked = Not isNowPlaying AndAlso TagReader.gfl(OwnerGrid.Context.SourceInfo.tnm)

                With Me.SendToMenu
                    .UndoChangesItem.Visible = isNowPlaying
                    .SeparatorAfterUndo.Visible = isNowPlaying
                    If isNowPlaying Then
                        PlaylistCommands.UpdateFolderMenu(.UndoChangesItem)
                        source = New StreamPlaylist(CStr(Nothing))
                    Else
                        source = OwnerGrid.Context.Grouping
                    End If

                    Dim hasItems = OwnerGrid.Tracks.Length > 0

                    .ClearListItem.Tag = source
                    .RemoveDeadLinksItem.Tag = source
                    .RemoveDuplicatesItem.Tag = source
                    .ShuffleListItem.Tag = source
                    .RestoreOrderItem.Tag = source
                    .UpdatePlayOrderItem.Tag = source

                    .RestoreOrderItem.Visible = Not isNowPlaying
                    .RestoreOrderItem.Enabled = Not isLocked
                    ' Recomputed with gfm added; this value drives every item after
                    ' RestoreOrderItem.
                    isLocked = Not isNowPlaying AndAlso (TagReader.gfl(OwnerGrid.Context.SourceInfo.tnm) OrElse TagReader.gfm(OwnerGrid.Context.SourceInfo.tnm))
                    ' Shuffle needs only tracks, while editing items also need the list unlocked.
                    ' Example: a locked list with tracks keeps Shuffle enabled but disables Clear,
                    ' Remove Duplicates, Crop and Update Play Order.
                    Dim canEdit = hasItems AndAlso Not isLocked
                    .RemoveDeadLinksItem.Enabled = canEdit AndAlso Not isNowPlaying
                    .RemoveDuplicatesItem.Enabled = canEdit
                    .ClearListItem.Enabled = canEdit
                    .CropToSelectedItem.Enabled = canEdit
                    .ShuffleListItem.Enabled = hasItems
                    .UpdatePlayOrderItem.Enabled = canEdit
                End With
            End Sub
            ''' <summary>
            ''' Each track is resolved through ResolveCueTrack first. Only tracks whose flag
            ''' actually changes are written and have their cue fields synced, and the grid repaints
            ''' once at the end.
            ''' </summary>
            Private Sub OnTickSelection(ByVal sender As Object, ByVal e As EventArgs)
                For Each track As MediaFile In OwnerGrid.GetSelectedTracks()
                    TrackLibrary.ResolveCueTrack(track)
                    If Not track.IsTickedOff() Then
                        track.SetTickedOff(True)
                        TrackLibrary.SyncCueFields(track)
                    End If
                Next track

                OwnerGrid.Invalidate()
            End Sub
            ''' <summary>
            ''' Mirror of OnTickSelection: only tracks that are ticked off are changed and synced.
            ''' </summary>
            Private Sub OnUntickSelection(ByVal sender As Object, ByVal e As EventArgs)
                For Each track As MediaFile In OwnerGrid.GetSelectedTracks()
                    TrackLibrary.ResolveCueTrack(track)
                    If track.IsTickedOff() Then
                        track.SetTickedOff(False)
                        TrackLibrary.SyncCueFields(track)
                    End If
                Next track

                OwnerGrid.Invalidate()
            End Sub
            ''' <summary>
            ''' Same pattern as the unticked lambda: select the matching rows, then open the menu
            ''' again.
            ''' </summary>
            Private Sub OnSelectTicked(ByVal sender As Object, ByVal e As EventArgs)
                OwnerGrid.SelectMatchingRows(True)
                Me.Show()
            End Sub
            ''' <summary>
            ''' The clicked item's Tag gives the destination. Folder... (cqd.None) opens a browser
            ''' starting at the music folder. OK saves LastFolder and the chosen path, so the next
            ''' opening checks the last-folder item with that path as its label, and Cancel changes
            ''' nothing. Every other item saves its category directly.
            ''' </summary>
            Private Sub OnFolderSelected(ByVal sender As Object, ByVal e As EventArgs)
                Dim destination = DirectCast(DirectCast(sender, ScreenAwareMenuItem).Tag, cqd)
                If destination = cqd.None Then
                    Using fb As New SpecialFolderBrowser
                        fb.SelectedFolder = AppEnvironment.MyMusicFolder
                        If fb.ShowDialog(Me) = DialogResult.OK Then
                            AppSettings2.NetworkSettings.DefaultDownloadCategory = cqd.LastFolder
                            AppSettings2.NetworkSettings.LastDownloadMoveToDirectory = fb.SelectedFolder
                        End If
                    End Using
                Else
                    AppSettings2.NetworkSettings.DefaultDownloadCategory = destination
                End If
            End Sub
            ''' <summary>
            ''' Converts the first track's Origin tag to FilePath2 and passes it to Browser.pyy with
            ''' False.
            ''' </summary>
            Private Sub OnOpenBrowser(ByVal sender As Object, ByVal e As EventArgs)
                Browser.pyy(CType(OwnerGrid.GetFirstTrack().GetTagValue(TagCode.Origin), FilePath2), False)
            End Sub

        End Class

        Friend Delegate Sub TrackAction(ByVal track As MediaFile)

    End Class
#End Region

    Public Delegate Sub ItemActivatedHandler()
    Public Delegate Sub ItemHandler(ByVal menu As PlacedContextMenu)
    ''' <summary>
    ''' Because the parameter is ByRef, a handler can replace the menu instance the caller holds.
    ''' </summary>
    Public Delegate Sub ArtworkChangedHandler(ByRef menu As PlacedContextMenu)
    Public Delegate Sub ColumnChangedHandler(ByVal tracks As List(Of MediaFile), ByVal state As PlaybackState2)
    Public Delegate Sub ActionEventHandler(ByVal sender As Object, ByVal e As FileDropEventArgs)
    Public Delegate Sub ItemActionHandler(ByVal menu As PlacedContextMenu)

End Class
