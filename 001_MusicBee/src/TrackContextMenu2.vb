' Builds and refreshes the playback part of a track context menu. The constructor creates items
' based on whether a grid source was given and on the playlist kind, and nests most of them under
' the Play More submenu. BuildMenuItems returns the top-level items for that kind. UpdateForTracks
' should run before each showing: it stores the first track and the anchor tag that the click
' handlers read, and sets each item's text, enabled and visible state. The Output To submenu is
' rebuilt from PlaybackService every time it opens, and its items are disposed along with it.
Imports MusicBee.Media

Friend NotInheritable Class TrackContextMenu2

    Public ReadOnly PlayNowItem As CommandMenuItem
    Public ReadOnly PlayNextItem As CommandMenuItem
    Public ReadOnly QueueLastItem As CommandMenuItem
    ''' <summary>
    ''' Made visible explicitly only for Library and Playlist lists that have a source.
    ''' </summary>
    Public ReadOnly PlayMoreMenu As New ScreenAwareMenuItem(Localiser.GetText("Main.menu.PlMo", "Play More..."))
    Public ReadOnly FirstSeparator As ToolStripSeparator
    Public ReadOnly OutputMenu As ScreenAwareMenuItem
    Public ReadOnly PlaybackSpeedMenu As ScreenAwareMenuItem
    Public ReadOnly AutoDjItem As ScreenAwareMenuItem
    Public ReadOnly RemoveFromQueueItem As ScreenAwareMenuItem
    Public ReadOnly SkipTrackItem As ScreenAwareMenuItem
    Public ReadOnly PlayShuffledItem As CommandMenuItem
    ''' <summary>
    ''' These items start with empty text. UpdateForTracks fills in the artist, genre or field name.
    ''' </summary>
    Public ReadOnly PlayArtistItem As New ScreenAwareMenuItem("", AddressOf PlayArtist_Click)
    Public ReadOnly PlaySimilarItem As New ScreenAwareMenuItem("", AddressOf PlaySimilar_Click)
    Public ReadOnly PlayAlbumItem As ScreenAwareMenuItem
    Public ReadOnly QueueAlbumNextItem As ScreenAwareMenuItem
    Public ReadOnly QueueAlbumItem As ScreenAwareMenuItem
    Public ReadOnly GenreSeparator As New ToolStripSeparator
    Public ReadOnly PlayGenreItem As New ScreenAwareMenuItem("", AddressOf PlayGenre_Click)
    Public ReadOnly PlayFieldItem As New ScreenAwareMenuItem("", AddressOf PlayField_Click)
    ''' <summary>
    ''' Read only by RemoveFromQueue_Click. ReleaseSource sets it to Nothing.
    ''' </summary>
    Private gridSource As IGridSource
    Private ReadOnly kind As PlaylistKind
    ''' <summary>
    ''' Fixed at construction, so ReleaseSource does not change it. When True, PlayNowItem,
    ''' PlayNextItem, QueueLastItem, RemoveFromQueueItem and SkipTrackItem stay Nothing.
    ''' </summary>
    Private ReadOnly noSource As Boolean
    Private currentTrack As MediaFile
    Private anchorLayout As TagLayoutInfo

    Public Sub New(source As IGridSource, listKind As PlaylistKind)
        gridSource = source
        kind = listKind
        noSource = source Is Nothing

        If Not noSource Then
            PlayNowItem = New CommandMenuItem(Localiser.PlayNowMenuText, MusicBee.ApplicationCommand.PlaybackPlayNow)
            PlayNextItem = New CommandMenuItem(Localiser.QueueNextMenuText & "      ", MusicBee.ApplicationCommand.PlaybackPlayNext)
            ' Now playing lists get remove and skip items. Other kinds get a queue-last item whose
            ' text is set in UpdateForTracks.
            If listKind = PlaylistKind.NowPlaying Then
                RemoveFromQueueItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.RefrQu", "Remove from Queue"), AddressOf RemoveFromQueue_Click)
                SkipTrackItem = New CommandMenuItem(Localiser.GetText("Main.menu.SkTr", "Skip Track"), MusicBee.ApplicationCommand.PlaybackToggleSkip)
            Else
                QueueLastItem = New CommandMenuItem("", MusicBee.ApplicationCommand.PlaybackPlayLast)
            End If
            Select Case listKind
                Case PlaylistKind.Library, PlaylistKind.Playlist
                    PlayMoreMenu.Visible = True
            End Select
        End If
        AutoDjItem = New CommandMenuItem("", MusicBee.ApplicationCommand.PlaybackStartAutoDj)
        FirstSeparator = New ToolStripSeparator
        OutputMenu = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.OutputTo", "Output To"))
        ' This placeholder separator is disposed and replaced when PopulateOutputMenu first runs
        ' on opening.
        OutputMenu.DropDownItems.Add(New ToolStripSeparator)
        AddHandler OutputMenu.DropDownOpening, AddressOf OutputMenu_DropDownOpening
        AddHandler OutputMenu.Disposed, AddressOf OutputMenu_Disposed

        PlaybackSpeedMenu = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.PlaySpeed", "Playback Speed"))

        ' The steps are exact in binary, so there are six items, 0.5 to 3.0. Each Tag is a percent
        ' offset from normal: 0.5 gives -50, 1 gives 0 and 3 gives 200.
        For f As Single = 0.5F To 3.0F Step 0.5F
            PlaybackSpeedMenu.DropDownItems.Add(New ScreenAwareMenuItem(If(f = 1, Localiser.GetText("Main.menu.Normal", "Normal"), f.ToString), AddressOf PlaybackSpeedItem_Click, f * 100.0F - 100.0F))
        Next

        PlayMoreMenu.DropDownItems.AddRange(New ToolStripItem() {AutoDjItem, FirstSeparator, OutputMenu, PlaybackSpeedMenu, New ToolStripSeparator})
        If listKind = PlaylistKind.NowPlaying Then
            PlayShuffledItem = New CommandMenuItem(Localiser.GetText("Main.menu.PlLiSh", "Play Library Shuffled"), MusicBee.ApplicationCommand.PlaybackPlayAllShuffled)
        Else
            PlayShuffledItem = New CommandMenuItem(Localiser.GetText("Main.menu.PATS", "Play All Tracks Shuffled"), MusicBee.ApplicationCommand.PlaybackPlayAllInPanelShuffled)
        End If

        PlayMoreMenu.DropDownItems.AddRange(New ToolStripItem() {PlayShuffledItem, New ToolStripSeparator, PlayArtistItem, PlaySimilarItem})
        PlayAlbumItem = New CommandMenuItem(Localiser.GetText("Main.menu.PlAlNo", "Play Album Now"), MusicBee.ApplicationCommand.PlaybackPlayAlbumNow)
        PlayMoreMenu.DropDownItems.AddRange(New ToolStripItem() {New ToolStripSeparator, PlayAlbumItem})

        ' The album queue items exist only outside the now playing list, so their fields are
        ' Nothing there.
        If listKind <> PlaylistKind.NowPlaying Then
            QueueAlbumNextItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.QuAlNe", "Queue Album Next"), AddressOf QueueAlbumNext_Click)
            QueueAlbumItem = New ScreenAwareMenuItem("", AddressOf QueueAlbumLast_Click)
            PlayMoreMenu.DropDownItems.AddRange(New ToolStripItem() {QueueAlbumNextItem, QueueAlbumItem})
        End If
        PlayMoreMenu.DropDownItems.AddRange(New ToolStripItem() {GenreSeparator, PlayGenreItem, PlayFieldItem})
    End Sub

    Public Sub ReleaseSource()
        gridSource = Nothing
    End Sub

    Public Function BuildMenuItems() As ToolStripItem()
        If kind = PlaylistKind.NowPlaying Then
            ' Elements are Nothing when the menu was built without a source.
            Return New ToolStripItem() {PlayNowItem, PlayNextItem, RemoveFromQueueItem, SkipTrackItem, PlayMoreMenu}
        End If
        Return New ToolStripItem() {PlayNowItem, PlayNextItem, QueueLastItem, PlayMoreMenu}
    End Function

    ''' <summary>
    ''' tracksText is the artist label shown in the Play Artist and Play Similar items. Both are
    ''' disabled when the text is empty, and it is forced empty when there are no items.
    ''' </summary>
    Public Sub UpdateForTracks(items As IList(Of MediaFile), tracksText As String, anchor As TagLayoutInfo)
        anchorLayout = anchor
        Dim hasItems = items.Count > 0
        Dim genreText As String
        If hasItems Then
            currentTrack = items(0)
            genreText = currentTrack.GetTagValue(TagCode.Genre)
        Else
            currentTrack = Nothing
            genreText = ""
            tracksText = ""
        End If
        Dim canPlay = hasItems
        Dim canPlayArtist = tracksText.Length > 0
        PlayArtistItem.Enabled = canPlayArtist
        PlayArtistItem.Text = String.Format(Localiser.GetText("Main.menu.PlAr{", "Play Artist '{0}'"), TextUtilities.TruncateForMenu(tracksText))
        PlaySimilarItem.Enabled = canPlayArtist
        PlaySimilarItem.Text = String.Format(Localiser.GetText("Main.menu.PSimiLib", "Play Similar '{0}'"), TextUtilities.TruncateForMenu(tracksText))
        ' Because canPlay comes first, HasAlbum is never called when currentTrack is Nothing.
        Dim canPlayAlbum = canPlay AndAlso currentTrack.HasAlbum()
        If PlayAlbumItem IsNot Nothing Then PlayAlbumItem.Enabled = canPlayAlbum
        ' The separator is hidden first and shown again if the genre or field item may appear.
        GenreSeparator.Visible = False
        If String.IsNullOrEmpty(genreText) OrElse String.Compare(genreText, Localiser.UnknownText, StringComparison.OrdinalIgnoreCase) = 0 Then
            PlayGenreItem.Visible = False
        Else
            GenreSeparator.Visible = True
            PlayGenreItem.Visible = True
            PlayGenreItem.Text = String.Format(Localiser.GetText("Main.menu.PlGe{", "Play Genre '{0}'"), TextUtilities.TruncateForMenu(genreText))
        End If

        If Not hasItems OrElse anchor Is Nothing Then
            PlayFieldItem.Visible = False
        Else
            Dim info As ColumnDefinition = TagCache.GetTagInfo(anchor.Code)
            Select Case anchor.Code
                ' Anchors on these tags never get a field item.
                Case TagCode.Year, TagCode.ReleaseYear, TagCode.ReleaseDate, TagCode.Genre, TagCode.Title
                    PlayFieldItem.Visible = False
                Case Else
                    ' The separator is shown here even when the visibility test below hides the
                    ' field item.
                    GenreSeparator.Visible = True
                    ' Shown only when the anchor label is non-empty, is not the unknown text, and
                    ' the tag's Category has the ct flag.
                    PlayFieldItem.Visible = (anchor.Label.Length > 0 AndAlso String.Compare(anchor.Label, Localiser.UnknownText, StringComparison.OrdinalIgnoreCase) <> 0 AndAlso (info.Category And TagFlags.ct) <> 0)
                    PlayFieldItem.Text = String.Format(Localiser.GetText("Main.menu.PN", "Play {0} '{1}' Now"), info.Label, TextUtilities.TruncateForMenu(anchor.Label))
            End Select
        End If

        If NowPlayingQueue.AutoDj.IsAutoDjActive OrElse AppSettings.AutoDjSettings.Enabled Then
            AutoDjItem.Text = Localiser.GetText("Main.menu.StAu", "Stop Auto-DJ")
        Else
            AutoDjItem.Text = Localiser.GetText("Main.menu.TuonAu", "Turn on Auto-DJ")
        End If
        ' The Auto-DJ command receives the first track, which may be Nothing.
        AutoDjItem.Tag = currentTrack

        ' QueueLastItem exists only under this exact condition.
        If Not noSource AndAlso kind <> PlaylistKind.NowPlaying Then
            QueueLastItem.Text = If(NowPlayingQueue.IsShuffling(), Localiser.QueueRandomMenuText, Localiser.agco)
        End If

        ' QueueAlbumItem is always created together with QueueAlbumNextItem, so one check covers
        ' both.
        If QueueAlbumNextItem IsNot Nothing Then
            QueueAlbumNextItem.Enabled = canPlayAlbum
            QueueAlbumItem.Enabled = canPlayAlbum
            QueueAlbumItem.Text = If(NowPlayingQueue.IsShuffling(), Localiser.GetText("Main.menu.QueAlbRan", "Queue Album Random"), Localiser.GetText("Main.menu.QuAlLa", "Queue Album Last"))
        End If
        ' Inactive tempo control maps to 0, which matches the Normal item's Tag.
        Dim playbackSpeed As Single = If(Not AppSettings.AudioProcessingSettings.IsTempoControlActive(), 0.0F, AppSettings.AudioProcessingSettings.Tempo)

        For Each playbackSpeedMenuItem As ScreenAwareMenuItem In PlaybackSpeedMenu.DropDownItems
            ' This is an exact Single comparison, so a tempo of 50 checks the 1.5 item, while a
            ' value between the steps such as 30 checks none.
            playbackSpeedMenuItem.Checked = DirectCast(playbackSpeedMenuItem.Tag, Single) = playbackSpeed
        Next
    End Sub

    ''' <summary>
    ''' The handlers are Shared, so they are detached using the sender. Each of the item's own
    ''' children is also disposed.
    ''' </summary>
    Private Shared Sub OutputMenu_Disposed(sender As Object, e As EventArgs)
        Dim outputMenu As ScreenAwareMenuItem = CType(sender, ScreenAwareMenuItem)
        ClearOutputItems(outputMenu)
        RemoveHandler outputMenu.Disposed, AddressOf OutputMenu_Disposed
        RemoveHandler outputMenu.DropDownOpening, AddressOf OutputMenu_DropDownOpening
    End Sub

    Private Shared Sub ClearOutputItems(menu As ScreenAwareMenuItem)
        ' Disposing a ToolStripItem removes it from its owner's collection, so the loop runs
        ' backwards to keep the remaining indices valid.
        For o2 = menu.DropDownItems.Count - 1 To 0 Step -1
            Dim toolStripItem2 As ToolStripItem = menu.DropDownItems(o2)
            RemoveHandler toolStripItem2.Click, AddressOf OutputItem_Click
            toolStripItem2.Dispose()
        Next o2
    End Sub

    Private Shared Sub OutputMenu_DropDownOpening(sender As Object, e As EventArgs)
        PopulateOutputMenu(CType(sender, ScreenAwareMenuItem))
    End Sub

    Private Shared Function PopulateOutputMenu(menu As ScreenAwareMenuItem) As Boolean
        Dim lst As List(Of IndexedName) = PlaybackService.ajiw()
        Dim currentOutputMode = PlaybackService.ajdc
        ' Layout is suspended while every old item is disposed and the new list is added.
        menu.DropDown.SuspendLayout()
        ClearOutputItems(menu)
        Dim menuItem As ScreenAwareMenuItem
        For Each item2 As IndexedName In lst
            ' "&" is doubled so device names show a literal ampersand instead of a mnemonic. The
            ' selected output is marked with the Indeterminate check state.
            menuItem = New ScreenAwareMenuItem(item2.Label.Replace("&", "&&"), AddressOf OutputItem_Click) With {.Tag = item2, .CheckState = If(item2.IsSelected, CheckState.Indeterminate, CheckState.Unchecked)}
            menu.DropDownItems.Add(menuItem)
        Next
        menu.DropDown.ResumeLayout()

        ' True when more than one output is listed. The opening handler discards this value.
        Return lst.Count > 1
    End Function

    Private Shared Sub OutputItem_Click(sender As Object, e As EventArgs)
        Dim menuItem = CType(sender, ScreenAwareMenuItem)
        Try
            Dim d As IndexedName = CType(menuItem.Tag, IndexedName)
            ' For a normal device, the current output mode and plugin are kept and only the index
            ' and name change. For UPnP, the configured sound device is kept and the label goes in
            ' the last argument.
            If d.Source <> AudioOutputMode.Upnp Then
                PlaybackService.ajjd(PlaybackService.ajdc, d.Index, d.Label, AppSettings.OutputDeviceSettings.OutputPlugin, Nothing)
            Else
                PlaybackService.ajjd(AudioOutputMode.Upnp, AppSettings.OutputDeviceSettings.SoundDeviceNumber, AppSettings.OutputDeviceSettings.SoundDeviceName, AppSettings.OutputDeviceSettings.OutputPlugin, d.Label)
            End If

        Catch ex As Exception
            ' Any failure while switching outputs is shown to the user, not rethrown.
            MessageDialog.ShowError(ex.Message)

        End Try
    End Sub

    Private Shared Sub PlaybackSpeedItem_Click(sender As Object, e As EventArgs)
        ' Passes the chosen Tag minus the current tempo. For example, with the tempo at 50,
        ' clicking the 2.0 item (Tag 100) passes 50, and clicking it again passes 0.
        PlaybackService.ajio(DirectCast(CType(sender, ScreenAwareMenuItem).Tag, Single) - (If(Not AppSettings.AudioProcessingSettings.IsTempoControlActive(), 0.0F, AppSettings.AudioProcessingSettings.Tempo)))
    End Sub

    Private Sub PlayArtist_Click(sender As Object, e As EventArgs)
        NowPlayingQueue.PlayListFrom(New PlaylistCriteria(New TagCondition(vk.Artist, currentTrack.GetTagValue(TagCode.Artist))), currentTrack)
    End Sub

    Private Sub PlaySimilar_Click(sender As Object, e As EventArgs)
        ' A result of Nothing from the lookup shows an error, and nothing is played.
        Dim artists As String() = ArtistData.SimilarArtists.GetSimilarArtists(currentTrack.GetTagValue(TagCode.Artist), AppSettings.AutoDjSettings.MinimumArtistSimilarityRating)
        If artists Is Nothing Then
            MessageDialog.ShowError(Localiser.GetText("Main.msg.Unlosiart", "Unable to retrieve similar artists - try again later"))

        Else
            ' The list is sorted with the same comparer that BinarySearch uses below, which the
            ' search needs to find matches.
            Array.Sort(Of String)(artists, StringComparer.OrdinalIgnoreCase)

            Dim list = New List(Of MediaFile)
            ' Every track returned by hsm whose artist is in the similar list, ignoring case, is
            ' collected.
            For Each item5 As MediaFile In AppState.hsm(MediaKind.Music, True)
                If Array.BinarySearch(Of String)(artists, item5.GetTagValue(TagCode.Artist), StringComparer.OrdinalIgnoreCase) >= 0 Then
                    list.Add(item5)
                End If
            Next item5
            NowPlayingQueue.PlayTracksFromPosition(list, currentTrack, Nothing)
        End If
    End Sub

    Private Sub QueueAlbumNext_Click(sender As Object, e As EventArgs)
        ' Only currentTrack is passed here and in QueueAlbumLast_Click.
        NowPlayingQueue.QueueTrackNext(currentTrack)
    End Sub

    Private Sub QueueAlbumLast_Click(sender As Object, e As EventArgs)
        NowPlayingQueue.QueueTrackLast(currentTrack)
    End Sub

    Private Sub PlayGenre_Click(sender As Object, e As EventArgs)
        NowPlayingQueue.PlayListFrom(New PlaylistCriteria(New TagCondition(vk.Genre, currentTrack.GetTagValue(TagCode.Genre))), currentTrack)
    End Sub

    Private Sub PlayField_Click(sender As Object, e As EventArgs)
        ' Uses the anchor code and label stored by UpdateForTracks.
        NowPlayingQueue.PlayListFrom(New PlaylistCriteria(New TagCondition(anchorLayout.Code, anchorLayout.Label)), currentTrack)
    End Sub

    Private Sub RemoveFromQueue_Click(sender As Object, e As EventArgs)
        ' gridSource is Nothing after ReleaseSource. This item exists only for now playing lists.
        NowPlayingQueue.RemoveFromOrder(gridSource.__ndde4d2edf9048d0900358b17(InsertMode.Now))
    End Sub

End Class
