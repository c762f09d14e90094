''' <summary>
''' Submenu that adds the target tracks to, or removes them from, playlists. Each opening resets it
''' to a disabled loading entry and starts a background thread. That thread builds the playlist
''' entries, hands them to the UI thread, and works out which tracks to act on. It then marks each
''' playlist Checked when every target track is in it, or Indeterminate when only some are. Clicking
''' an entry toggles membership for those tracks. A key-binding hold callback can keep the dropdown
''' open; Dispose makes the matching afyo call with the same method.
''' </summary>
Friend NotInheritable Class PlaylistMenuItem
    Inherits ScreenAwareMenuItem

    Private ReadOnly separatorBottom As ToolStripSeparator
    Private ReadOnly newPlaylistItem As CommandMenuItem
    Private ReadOnly externalPlaylistItem As CommandMenuItem
    ''' <summary>
    ''' Shown alone and disabled while entries load, and again at the start of each opening.
    ''' </summary>
    Private ReadOnly loadingItem As ScreenAwareMenuItem = New ScreenAwareMenuItem(Localiser.LoadingText)
    Private ReadOnly separatorTop As ToolStripSeparator = New ToolStripSeparator
    ''' <summary>
    ''' Shortcut to the last send-to playlist. It shares the click handler with the playlist entries
    ''' and is hidden with its separator when no such playlist is found.
    ''' </summary>
    Private ReadOnly lastPlaylistItem As ScreenAwareMenuItem = New ScreenAwareMenuItem("", AddressOf OnPlaylistItemClick)
    Private ReadOnly lastPlaylistSeparator As ToolStripSeparator = New ToolStripSeparator
    ''' <summary>
    ''' Only one loader runs at a time: an opening aborts a loader that is still alive before
    ''' starting its own.
    ''' </summary>
    Private loaderThread As Threading.Thread
    ''' <summary>
    ''' Chooses where GetTargetItems takes tracks from. SetSourceKind keeps the two command entries
    ''' in step with it.
    ''' </summary>
    Private sourceKind As MenuCommandFlags
    Private selectedItems As IList(Of MediaFile)
    ''' <summary>
    ''' Tracks that the click handler adds or removes. The loader thread fills this list, so it
    ''' reflects the most recent opening.
    ''' </summary>
    Private targetItems As IList(Of MediaFile)

    ''' <summary>
    ''' Passed to LibraryOps.BuildMenuItems on each opening, so SetItemTag takes effect the next
    ''' time the menu opens.
    ''' </summary>
    Private itemTag As String = Nothing

    Public Sub New(Optional ByVal source As MenuCommandFlags = Nothing)
        Me.Text = Localiser.GetText("XBOX.menu.AddToPlay", "Include in Playlist").Replace("...", "")
        Me.sourceKind = source
        Me.separatorBottom = New ToolStripSeparator
        Me.newPlaylistItem = New CommandMenuItem(Localiser.GetText("Main.menu.<NPl", "<New Playlist>"), MusicBee.ApplicationCommand.SendToNewPlaylist, source, Nothing)
        Me.externalPlaylistItem = New CommandMenuItem(Localiser.GetText("Main.menu.ExtPlay", "External Playlist..."), MusicBee.ApplicationCommand.PlaylistExport, source, Nothing) With {
            .Tag = Localiser.GetFieldLabel(MusicBee.Media.TagCode.Playlist, "Playlist")}
        Me.loadingItem.Enabled = False
        Me.DropDownItems.Add(Me.loadingItem)
        AddHandler Me.DropDownOpening, AddressOf OnDropDownOpening
        KeyBindings.afyn(New KeyBindings.cbi(AddressOf OnHoldChanged))
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        RemoveHandler Me.DropDownOpening, AddressOf OnDropDownOpening
        KeyBindings.afyo(New KeyBindings.cbi(AddressOf OnHoldChanged))
        MyBase.Dispose(disposing)
    End Sub

    Public Function GetSourceKind() As MenuCommandFlags
        Return Me.sourceKind
    End Function

    Public Sub SetSourceKind(ByVal source As MenuCommandFlags)
        Me.newPlaylistItem.SelectionSource = source
        Me.externalPlaylistItem.SelectionSource = source
        Me.sourceKind = source
    End Sub

    '   returns list of tracks that will be added on click
    Public Function GetSelectedItems() As IList(Of MediaFile)
        Return Me.selectedItems
    End Function

    '   sets list of tracks to be added on click
    Public Sub SetSelectedItems(ByVal value As IList(Of MediaFile))
        Me.newPlaylistItem.CustomItems = value
        Me.externalPlaylistItem.CustomItems = value
        Me.selectedItems = value
    End Sub

    '   event handler to construct context menu
    Private Sub OnDropDownOpening(ByVal sender As Object, ByVal e As EventArgs)
        Me.DropDown.SuspendLayout()
        ' Indexes 0 to 3 and the last two items are the fixed entries reused on every opening;
        ' only the playlist entries between them are disposed. With three playlists, Count is 9
        ' and indexes 6, 5 and 4 are disposed. With only the loading entry present, the loop does
        ' not run.
        Dim i As Integer = Me.DropDownItems.Count - 3
        Do While (i >= 4)
            Me.DropDownItems(i).Dispose()
            i += -1
        Loop
        Me.DropDownItems.Clear()
        Me.DropDownItems.Add(Me.loadingItem)
        Me.DropDown.ResumeLayout()
        If (Not Me.loaderThread Is Nothing AndAlso Me.loaderThread.IsAlive) Then
            Me.loaderThread.Abort()
        End If
        ' The work runs off the UI thread, and each change to the menu goes through
        ' Program.InvokeOnUi. A change is skipped if the dropdown has already closed.
        Me.loaderThread = New Threading.Thread(
            Sub()
                ' Any exception, including the abort raised when a newer opening replaces this
                ' thread, ends the loader without further changes.
                Try
                    Dim playlistItems As List(Of ScreenAwareMenuItem) = LibraryOps.BuildMenuItems(AddressOf OnPlaylistItemClick, Me.itemTag)
                    Dim list As New List(Of ToolStripItem)
                    list.AddRange(New ToolStripItem() {Me.newPlaylistItem, Me.separatorTop, Me.lastPlaylistItem, Me.lastPlaylistSeparator})
                    list.AddRange(playlistItems)
                    list.AddRange(New ToolStripItem() {Me.separatorBottom, Me.externalPlaylistItem})
                    Dim allItems As ToolStripItem() = list.ToArray()
                    Program.InvokeOnUi(New MethodInvoker(
                        Sub()
                            If Me.DropDown.Visible Then
                                Me.DropDown.SuspendLayout()
                                Me.DropDownItems.Clear()
                                Me.DropDownItems.AddRange(allItems)
                                Dim lastPlaylist As PlaylistFile = AppState.AppHost.hzi(AppSettings2.LastSendToPlaylist)
                                Dim some As Boolean = Not lastPlaylist Is Nothing
                                If some Then
                                    Me.lastPlaylistItem.Tag = lastPlaylist
                                    ' Ampersands are doubled so a playlist name shows them
                                    ' literally instead of as mnemonic markers.
                                    Me.lastPlaylistItem.Text = lastPlaylist.ToString().Replace("&", "&&")
                                End If
                                Me.lastPlaylistItem.Visible = some
                                Me.lastPlaylistSeparator.Visible = some
                                Me.DropDown.ResumeLayout()
                            End If
                        End Sub))
                    Me.targetItems = GetTargetItems()
                    ' When the source gives no tracks, all tracks are requested from the active
                    ' form on the UI thread instead.
                    If Me.targetItems Is Nothing Then
                        Dim loadedItems As IndexedList(Of MediaFile)
                        Program.InvokeOnUi(New MethodInvoker(
                            Sub()
                                Dim grid As IGridSource = Nothing
                                Dim key As ViewKey = Nothing
                                DirectCast(Program.GetActiveForm(), IQueryHandler).__n16fd492eeda5931851d0b96d(ContentType.AllTracks, grid, key, loadedItems)
                            End Sub))
                        Me.targetItems = loadedItems
                    End If

                    ' checkedPaths becomes the intersection of each track's playlists and
                    ' partialPaths their union. Example: track A is in P1 and P2 and track B only
                    ' in P2. That gives checked {P2} and partial {P1, P2}, so P2 shows Checked and
                    ' P1 Indeterminate.
                    Dim checkedPaths As New HashSet(Of FilePath2)(PathComparer2.Instance)
                    Dim started As Boolean = False
                    Dim partialPaths As New HashSet(Of FilePath2)(PathComparer2.Instance)
                    ' If targetItems is still Nothing, the check states are left untouched.
                    If Not Me.targetItems Is Nothing Then
                        For Each track As MediaFile In Me.targetItems
                            Dim playlists As List(Of PlaylistFile) = AppState.AppHost.hzw(track, False)
                            If playlists Is Nothing Then
                                ' A track with no playlist list empties the intersection, so no
                                ' playlist can end up Checked.
                                checkedPaths.Clear()
                                started = True
                            Else
                                For Each playlist As PlaylistFile In playlists
                                    partialPaths.Add(playlist.GetPath())
                                Next
                                If Not started Then
                                    For Each playlist As PlaylistFile In playlists
                                        checkedPaths.Add(playlist.GetPath())
                                    Next
                                    started = True
                                Else
                                    ' Paths in checkedPaths that are absent from this track's list
                                    ' are gathered first and removed afterwards, so the set is not
                                    ' changed while it is being enumerated.
                                    Dim missingPaths As New List(Of FilePath2)(checkedPaths)
                                    For Each playlist As PlaylistFile In playlists
                                        missingPaths.Remove(playlist.GetPath())
                                    Next
                                    For Each path As FilePath2 In missingPaths
                                        checkedPaths.Remove(path)
                                    Next
                                End If
                            End If
                        Next
                        Program.InvokeOnUi(New MethodInvoker(
                            Sub()
                                If Me.DropDown.Visible Then
                                    For Each item As ScreenAwareMenuItem In playlistItems
                                        UpdateCheckState(item, checkedPaths, partialPaths)
                                    Next
                                    Me.DropDown.Invalidate()
                                End If
                            End Sub))
                    End If
                Catch ex As Exception
                End Try
            End Sub)
        Me.loaderThread.Start()
    End Sub

    ''' <summary>
    ''' Recurses into submenus; entries without a tag keep their own state, and only their children
    ''' are updated. Checked is tested first, so a playlist in both sets shows Checked.
    ''' </summary>
    Private Sub UpdateCheckState(ByVal item As ScreenAwareMenuItem, ByVal checkedHashSet As HashSet(Of FilePath2), ByVal indeterminateHashSet As HashSet(Of FilePath2))
        Dim path As FilePath2
        If Not item.Tag Is Nothing Then
            path = DirectCast(item.Tag, PlaylistFile).GetPath()
            If checkedHashSet.Contains(path) Then
                item.CheckState = CheckState.Checked
            ElseIf indeterminateHashSet.Contains(path) Then
                item.CheckState = CheckState.Indeterminate
            Else
                item.CheckState = CheckState.Unchecked
            End If
        End If
        For Each child As ScreenAwareMenuItem In item.DropDownItems
            UpdateCheckState(child, checkedHashSet, indeterminateHashSet)
        Next
    End Sub

    ''' <summary>
    ''' A Checked entry removes the target tracks from its playlist; an Unchecked or Indeterminate
    ''' one adds them, so clicking a partly filled playlist fills it. The last-playlist shortcut is
    ''' unchecked again after every click.
    ''' </summary>
    Private Sub OnPlaylistItemClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim tc As ScreenAwareMenuItem = DirectCast(sender, ScreenAwareMenuItem)
        Dim playlist As PlaylistFile = DirectCast(tc.Tag, PlaylistFile)
        If tc.CheckState = CheckState.Checked Then
            Program.CommandRouter.ExecuteCommand(MusicBee.ApplicationCommand.SendToPlaylistRemove, playlist, Me.targetItems)
            tc.Checked = False
        Else
            Program.CommandRouter.ExecuteCommand(MusicBee.ApplicationCommand.SendToPlaylistAdd, playlist, Me.targetItems)
            tc.Checked = True
        End If
        If tc Is Me.lastPlaylistItem Then
            Me.lastPlaylistItem.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' NowPlaying gives a one-element array, or Nothing when nothing is playing. Any source kind
    ''' not listed gives Nothing, which makes the loader fall back to all tracks.
    ''' </summary>
    Private Function GetTargetItems() As IList(Of MediaFile)
        Dim items As IList(Of MediaFile)
        Select Case Me.sourceKind
            Case MenuCommandFlags.NowPlaying
                items = If(PlaybackService.ajhh() Is Nothing, Nothing, New MediaFile() {PlaybackService.ajhh()})
            Case MenuCommandFlags.Custom
                items = Me.selectedItems
            Case MenuCommandFlags.Selection
                items = StatusReporter.ikp(ContentType.SelectedTracks)
            Case Else
                items = Nothing
        End Select
        Return items
    End Function

    ''' <summary>
    ''' While hold is on, the dropdown does not close automatically. When hold ends, the owner,
    ''' which must be a PlacedContextMenu, is closed if it is visible; otherwise only this dropdown
    ''' is closed.
    ''' </summary>
    Private Sub OnHoldChanged(ByVal hold As Boolean)
        If (hold) Then
            Me.DropDown.AutoClose = False
        Else
            Me.DropDown.AutoClose = True
            If Not Me.Owner Is Nothing AndAlso Me.Owner.Visible Then
                DirectCast(Me.Owner, PlacedContextMenu).Close()
                Return
            End If
            If (Me.DropDown.Visible) Then
                Me.DropDown.Close()
            End If
        End If
    End Sub

    Public Sub SetItemTag(ByVal value As String)
        Me.itemTag = value
    End Sub

End Class
