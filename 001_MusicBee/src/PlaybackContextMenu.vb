' Builds the context menu for the playing track and refreshes it each time it opens. The
' constructor lays items out in one of two orders, chosen by the extended flag, and reuses the
' output, playback speed and track items of a private TrackContextMenu2. OnOpening reads the track
' from PlaybackService, enables items to match it, marks the active shuffle order and scope stored
' in AppSettings.NowPlayingSettings, and rebuilds the chapter submenu. Each shuffle click writes
' both to NowPlayingQueue and to those settings, and the next opening reads the settings back to
' set the marks.
Imports System.ComponentModel
Imports MusicBee.Media

Friend NotInheritable Class PlaybackContextMenu
    Inherits PlacedContextMenu

#Region "Member Variables"
    ''' <summary>
    ''' Shown only in the compact layout; the constructor hides it when extended is true.
    ''' </summary>
    Public ReadOnly _stopItem As CommandMenuItem
    ''' <summary>
    ''' Created only in the extended layout and left Nothing otherwise, which is why OnOpening
    ''' checks it before use.
    ''' </summary>
    Private ReadOnly _locateItem As CommandMenuItem
    Private ReadOnly _searchItem As SearchMenuItem
    Private ReadOnly _trackItem As ScreenAwareMenuItem
    Private ReadOnly _stopAfterCurrentItem As ScreenAwareMenuItem
    Private ReadOnly _shuffleRandomItem As ScreenAwareMenuItem
    Private ReadOnly _shuffleHigherRatedItem As ScreenAwareMenuItem
    Private ReadOnly _shuffleRecentItem As ScreenAwareMenuItem
    Private ReadOnly _shuffleSameArtistItem As ScreenAwareMenuItem
    Private ReadOnly _shuffleDifferentArtistItem As ScreenAwareMenuItem
    Private ReadOnly _shuffleTracksItem As ScreenAwareMenuItem
    Private ReadOnly _shuffleAlbumsItem As ScreenAwareMenuItem
    ''' <summary>
    ''' This separator and the chapters item are shown and hidden together, depending on whether
    ''' chapters exist.
    ''' </summary>
    Private ReadOnly _chaptersSeparator As System.Windows.Forms.ToolStripSeparator
    Private ReadOnly _chaptersItem As ScreenAwareMenuItem
    Private ReadOnly _sendToItem As SendToMenuItem
    Private ReadOnly _playlistItem As PlaylistMenuItem
    Private ReadOnly _editItem As CommandMenuItem
    ''' <summary>
    ''' Built with Nothing and PlaylistKind.None. Some of its items are placed straight into this
    ''' menu, and OnOpening refreshes them through UpdateForTracks.
    ''' </summary>
    Private ReadOnly _trackMenu As TrackContextMenu2 = New TrackContextMenu2(Nothing, PlaylistKind.None)
#End Region

#Region "Methods"
    ''' <summary>
    ''' When extended is true, the menu gets locate and search at the top plus SendTo, Playlist and
    ''' Edit at the end; otherwise it is the shorter compact layout.
    ''' </summary>
    Public Sub New(extended As Boolean)
        ' Taken from the track menu rather than built here, so it shares that menu's state.
        Me._trackItem = Me._trackMenu.alve
        Dim stopItem As CommandMenuItem = New CommandMenuItem(Localiser.GetText("Main.menu.Stop", "Stop"), ApplicationCommand.PlaybackStop)
        stopItem.Visible = Not extended
        Me._stopItem = stopItem
        Me._stopAfterCurrentItem = New CommandMenuItem(Localiser.GetText("Main.menu.StafCu", "Stop after Current"), ApplicationCommand.PlaybackStopAfterCurrent)
        ' Random and HigherRating both set the queue's mode and store the order in aect. They also
        ' reset ShuffleSameArtistBias to 0, so a bias left by an artist option does not carry
        ' over.
        Me._shuffleRandomItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.ShRa.2", "Shuffle Randomly"), Sub(sender As Object, e As EventArgs)
                                                                                                                    NowPlayingQueue.SetShuffleMode(PlaybackOrder.Random)
                                                                                                                    AppSettings.NowPlayingSettings.aect = PlaybackOrder.Random
                                                                                                                    AppSettings.NowPlayingSettings.ShuffleSameArtistBias = 0
                                                                                                                End Sub)
        Me._shuffleHigherRatedItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.SwHRTF", "Shuffle with Higher Rated Tracks First"), Sub(sender As Object, e As EventArgs)
                                                                                                                                              NowPlayingQueue.SetShuffleMode(PlaybackOrder.HigherRating)
                                                                                                                                              AppSettings.NowPlayingSettings.aect = PlaybackOrder.HigherRating
                                                                                                                                              AppSettings.NowPlayingSettings.ShuffleSameArtistBias = 0
                                                                                                                                          End Sub)
        Me._shuffleRecentItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.SwRecTF", "Shuffle with Recent Tracks First"), AddressOf Me.OnShuffleRecentClick)
        ' SameArtist sets the bias to -0.5 and passes 0.5 to SetCrossfadeProgress. DifferentArtist
        ' below mirrors this with +0.5 and -0.5.
        Me._shuffleSameArtistItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.SwSAB", "Shuffle with Same Artist Bias"), Sub(sender As Object, e As EventArgs)
                                                                                                                                    AppSettings.NowPlayingSettings.aect = PlaybackOrder.SameArtist
                                                                                                                                    NowPlayingQueue.SetShuffleMode(PlaybackOrder.SameArtist)
                                                                                                                                    AppSettings.NowPlayingSettings.ShuffleSameArtistBias = -0.5
                                                                                                                                    NowPlayingQueue.SetCrossfadeProgress(0.5)
                                                                                                                                End Sub)
        Me._shuffleDifferentArtistItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.SwDAB", "Shuffle with Different Artist Bias"), Sub(sender As Object, e As EventArgs)
                                                                                                                                              AppSettings.NowPlayingSettings.aect = PlaybackOrder.DifferentArtist
                                                                                                                                              NowPlayingQueue.SetShuffleMode(PlaybackOrder.DifferentArtist)
                                                                                                                                              AppSettings.NowPlayingSettings.ShuffleSameArtistBias = 0.5
                                                                                                                                              NowPlayingQueue.SetCrossfadeProgress(-0.5)
                                                                                                                                          End Sub)
        Me._shuffleTracksItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.ShTrIn", "Shuffle Tracks Individually"), AddressOf Me.OnShuffleTracksClick)
        Me._shuffleAlbumsItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.STbA", "Shuffle Tracks by Album"), AddressOf Me.OnShuffleAlbumsClick)
        If extended Then
            Me._locateItem = New CommandMenuItem(Localiser.GetText("Main.menu.LPTiaSo", "Locate Playing Track at Source"), ApplicationCommand.GeneralLocateInCurrentNowPlayingTrack)
            Me._searchItem = New SearchMenuItem(Nothing)
            ' Inserts the item before the last three entries of the search dropdown; for example,
            ' with 10 entries it lands at index 7. The dropdown needs at least three entries, or
            ' the index is negative and Insert throws.
            Me._searchItem.DropDownItems.Insert(Me._searchItem.DropDownItems.Count - 3, New CommandMenuItem(Localiser.GetText("Main.menu.LoPlTr", "Jump to Playing Track"), ApplicationCommand.GeneralGotoNowPlayingTrack))
            Me.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me._locateItem, Me._searchItem, New System.Windows.Forms.ToolStripSeparator()})
        End If
        Me._sendToItem = New SendToMenuItem(MenuCommandFlags.Playing, False)
        ' SendTo fills its submenu lazily, only when that submenu opens.
        AddHandler Me._sendToItem.DropDownOpening, AddressOf Me.OnSendToOpening
        Me._playlistItem = New PlaylistMenuItem(MenuCommandFlags.Playing)
        Me._editItem = New CommandMenuItem(Localiser.GetText("Main.menu.Edit.2", "Edit"), ApplicationCommand.EditPropertiesPlaying)
        If extended Then
            ' The extended layout places output and speed, then the track menu's own
            ' FirstSeparator, after the locate and search block.
            Me.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me._trackMenu.OutputMenu, Me._trackMenu.PlaybackSpeedMenu, Me._trackMenu.FirstSeparator})
        Else
            ' The compact layout starts with a ToolStripRenderer entry and a separator, then
            ' output and speed, then a fresh separator.
            Me.Items.AddRange(New System.Windows.Forms.ToolStripItem() {New ToolStripRenderer(), New System.Windows.Forms.ToolStripSeparator(), Me._trackMenu.OutputMenu, Me._trackMenu.PlaybackSpeedMenu, New System.Windows.Forms.ToolStripSeparator()})
        End If
        ' Added in both layouts; the compact branch hides it further down.
        Me.Items.Add(Me._trackItem)
        Dim shuffleMenu As ScreenAwareMenuItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.ShSe", "Shuffle Settings"))
        ' Holds five playback order items, a separator, then two scope items, tracks and albums.
        shuffleMenu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me._shuffleRandomItem, Me._shuffleHigherRatedItem, Me._shuffleRecentItem, Me._shuffleSameArtistItem, Me._shuffleDifferentArtistItem, New System.Windows.Forms.ToolStripSeparator(), Me._shuffleTracksItem, Me._shuffleAlbumsItem})
        Me._chaptersSeparator = New System.Windows.Forms.ToolStripSeparator()
        Me._chaptersItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.Chapters", "Chapters"))
        ' The compact layout returns early, so SendTo, Playlist and Edit are never added. They are
        ' still created above, so OnOpening can set their Enabled flag without null checks.
        If Not extended Then
            Me._trackItem.Visible = False
            Me.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me._stopItem, Me._stopAfterCurrentItem, New System.Windows.Forms.ToolStripSeparator(), shuffleMenu, Me._chaptersSeparator, Me._chaptersItem})
            Return
        End If
        ' Extended order: stop, stop after current, shuffle, chapters, separator, then SendTo,
        ' Playlist and Edit.
        Me.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me._stopItem, Me._stopAfterCurrentItem, shuffleMenu, Me._chaptersSeparator, Me._chaptersItem, New System.Windows.Forms.ToolStripSeparator(), Me._sendToItem, Me._playlistItem, Me._editItem})
    End Sub

    Protected Overrides Sub OnOpening(e As CancelEventArgs)
        ' AutoClose is set back to True on every opening.
        Me.AutoClose = True
        ' Every item that depends on a track follows whether this value is Nothing.
        Dim track As MediaFile = PlaybackService.ajhh()
        If (track Is Nothing) Then
            ' MediaFile(-1) {} is an empty array (upper bound -1, no elements), so the track menu
            ' is refreshed with no tracks and an empty artist.
            Me._trackMenu.UpdateForTracks(New MediaFile(-1) {}, "", Nothing)
            ' _searchItem is created in the same branch as _locateItem, so this single check
            ' guards both.
            If (Me._locateItem IsNot Nothing) Then
                Me._locateItem.Enabled = False
                Me._searchItem.Enabled = False
            End If
            Me._stopAfterCurrentItem.Enabled = False
        Else
            Dim text As String = track.GetTagValue(TagCode.Artist)
            Me._trackMenu.UpdateForTracks(New MediaFile() {track}, text, Nothing)
            If (Me._locateItem IsNot Nothing) Then
                Me._locateItem.Enabled = True
                Me._searchItem.Enabled = True
                ' The search entries are built for this one track, searching its Artist tag value.
                Me._searchItem.UpdateFindItems(New MediaFile() {track}, TagCode.Artist, text, Nothing)
            End If
            ' Enabled is set only here; when the track is Nothing, _trackItem keeps whatever
            ' Enabled value it had before.
            Me._trackItem.Enabled = True
            Me._stopAfterCurrentItem.Enabled = True
        End If
        ' The check mark comes from PlaybackService.ajht on each opening, not from the last click.
        Me._stopAfterCurrentItem.Checked = PlaybackService.ajht()
        ' The active choice is marked with Indeterminate rather than Checked. The order items
        ' compare against aect and the scope items against aecs.
        Me._shuffleRandomItem.CheckState = If(AppSettings.NowPlayingSettings.aect = PlaybackOrder.Random, CheckState.Indeterminate, CheckState.Unchecked)
        Me._shuffleHigherRatedItem.CheckState = If(AppSettings.NowPlayingSettings.aect = PlaybackOrder.HigherRating, CheckState.Indeterminate, CheckState.Unchecked)
        Me._shuffleRecentItem.CheckState = If(AppSettings.NowPlayingSettings.aect = PlaybackOrder.RecentAdded, CheckState.Indeterminate, CheckState.Unchecked)
        Me._shuffleSameArtistItem.CheckState = If(AppSettings.NowPlayingSettings.aect = PlaybackOrder.SameArtist, CheckState.Indeterminate, CheckState.Unchecked)
        Me._shuffleDifferentArtistItem.CheckState = If(AppSettings.NowPlayingSettings.aect = PlaybackOrder.DifferentArtist, CheckState.Indeterminate, CheckState.Unchecked)
        Me._shuffleTracksItem.CheckState = If(AppSettings.NowPlayingSettings.aecs = TagGroup.Track, CheckState.Indeterminate, CheckState.Unchecked)
        Me._shuffleAlbumsItem.CheckState = If(AppSettings.NowPlayingSettings.aecs = TagGroup.Album, CheckState.Indeterminate, CheckState.Unchecked)
        Me._shuffleSameArtistItem.CheckState = If(AppSettings.NowPlayingSettings.aect = PlaybackOrder.SameArtist, CheckState.Indeterminate, CheckState.Unchecked)
        Me._shuffleDifferentArtistItem.CheckState = If(AppSettings.NowPlayingSettings.aect = PlaybackOrder.DifferentArtist, CheckState.Indeterminate, CheckState.Unchecked)
        ' SendTo, Playlist and Edit are enabled only while a track exists.
        Dim flag As Boolean = track IsNot Nothing
        Me._sendToItem.Enabled = flag
        Me._playlistItem.Enabled = flag
        Me._editItem.Enabled = flag
        ' A Nothing result hides the separator and submenu. An empty array still shows the
        ' submenu, because the loop runs zero times and Visible becomes True.
        Dim chapters As Segment() = PlaybackService.ajkl()
        If (chapters Is Nothing) Then
            Me._chaptersSeparator.Visible = False
            Me._chaptersItem.Visible = False
        Else
            Me._chaptersSeparator.Visible = True
            ' Layout is suspended while items are rebuilt, so the dropdown is laid out once after
            ' all are added.
            Me._chaptersItem.DropDown.SuspendLayout()
            Dim toolStripItemCollection As System.Windows.Forms.ToolStripItemCollection = Me._chaptersItem.DropDownItems
            ' Old chapter items are cleared on each opening, so the list always reflects the
            ' current chapters.
            toolStripItemCollection.Clear()
            ' Only the chapter whose index equals this value is checked; a value outside 0 to
            ' Length-1 checks none.
            Dim index As Integer = PlaybackService.ajkm(PlaybackService.ajig())
            Dim num As Integer = chapters.Length - 1
            For i As Integer = 0 To num
                Dim text2 As String = chapters(i).Label
                ' A label longer than 41 characters keeps its first 40 plus "...": 50 characters
                ' become 43, while a 41-character label stays whole.
                If (text2.Length > 41) Then text2 = text2.Substring(0, 40) & "..."
                ' The number shown is one-based (i + 1) while Tag stores the zero-based i; the
                ' second chapter reads "2.  label  (extent)".
                Dim chapterItem As ScreenAwareMenuItem = New ScreenAwareMenuItem(CStr(i + 1) & ".  " & text2 & "  (" & chapters(i).Extent.ToString() & ")") With {
                    .Checked = (i = index),
                    .Tag = i
                }
                ' The handler reads the zero-based index back from the clicked item's Tag and
                ' passes it to ajkn.
                AddHandler chapterItem.Click, Sub(sender As Object, args As EventArgs) PlaybackService.ajkn(CInt(DirectCast(sender, ScreenAwareMenuItem).Tag))
                toolStripItemCollection.Add(chapterItem)
            Next i
            Me._chaptersItem.DropDown.ResumeLayout()
            Me._chaptersItem.Visible = True
        End If
        ' The base runs last, after every item has been updated.
        MyBase.OnOpening(e)
    End Sub

    Private Sub OnSendToOpening(sender As Object, e As EventArgs)
        Me._sendToItem.ApplyDeviceCopyCommand(False)
        ' The array holds whatever ajhh returns when the submenu opens, which is read again here
        ' rather than reused from OnOpening.
        Me._sendToItem.UpdateForItems(New MediaFile() {PlaybackService.ajhh()})
    End Sub

    ''' <summary>
    ''' Mirrors Random: sets the RecentAdded mode, stores it in aect and resets the artist bias to
    ''' 0.
    ''' </summary>
    Private Sub OnShuffleRecentClick(sender As Object, e As EventArgs)
        NowPlayingQueue.SetShuffleMode(PlaybackOrder.RecentAdded)
        AppSettings.NowPlayingSettings.aect = PlaybackOrder.RecentAdded
        AppSettings.NowPlayingSettings.ShuffleSameArtistBias = 0
    End Sub

    Private Sub OnShuffleTracksClick(sender As Object, e As EventArgs)
        ' Scope changes touch only the random scope and aecs, leaving the order and the bias as
        ' they are.
        NowPlayingQueue.SetRandomScope(TagGroup.Track)
        AppSettings.NowPlayingSettings.aecs = TagGroup.Track
    End Sub

    Private Sub OnShuffleAlbumsClick(sender As Object, e As EventArgs)
        NowPlayingQueue.SetRandomScope(TagGroup.Album)
        AppSettings.NowPlayingSettings.aecs = TagGroup.Album
    End Sub

    Private Sub ToggleAudioOption(sender As Object, e As EventArgs)
        ' Each call flips the stored aeas value.
        AppSettings.AudioProcessingSettings.aeas = Not AppSettings.AudioProcessingSettings.aeas
    End Sub
#End Region

End Class
