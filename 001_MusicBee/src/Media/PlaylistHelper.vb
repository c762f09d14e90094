Namespace Media

    ''' <summary>
    ''' Playlist menus and edits shared by the track lists and the context menus: the "Add to
    ''' Playlist" and "Locate in Playlist" drop-downs, the undo list of the Now Playing list, and
    ''' moving files inside a list.
    ''' </summary>
    Friend NotInheritable Class PlaylistHelper

        Private Const MaximumUndoSteps As Integer = 10

        ''' <summary>
        ''' The Now Playing list as it was before each of its last changes, newest first.
        ''' </summary>
        Private Shared ReadOnly nowPlayingHistory As New List(Of KeyValuePair(Of DateTime, MediaFile()))
        Private Shared ReadOnly historyLock As New Object
        Private Shared currentNowPlaying As MediaFile()
        Private Shared restoringNowPlaying As Boolean = False

        Shared Sub New()
            ' Changes are recorded from the first use of the helper on.
            currentNowPlaying = PlayManager.NowPlayingList.ToArray()
            AddHandler PlayManager.PlaylistChanged, AddressOf PlayManager_PlaylistChanged
        End Sub

        Private Sub New()
        End Sub

        Private Shared Sub PlayManager_PlaylistChanged(ByVal disableGotoPlayingTrack As Boolean)
            Dim files As MediaFile() = PlayManager.NowPlayingList.ToArray()
            SyncLock historyLock
                ' Restoring a list from the history is no change to undo.
                If Not restoringNowPlaying AndAlso currentNowPlaying IsNot Nothing AndAlso Not IsSameList(currentNowPlaying, files) Then
                    nowPlayingHistory.Insert(0, New KeyValuePair(Of DateTime, MediaFile())(DateTime.Now, currentNowPlaying))
                    If nowPlayingHistory.Count > MaximumUndoSteps Then nowPlayingHistory.RemoveAt(nowPlayingHistory.Count - 1)
                End If
                currentNowPlaying = files
            End SyncLock
        End Sub

        Private Shared Function IsSameList(ByVal list1 As MediaFile(), ByVal list2 As MediaFile()) As Boolean
            If list1.Length <> list2.Length Then Return False
            For i As Integer = 0 To list1.Length - 1
                If list1(i) IsNot list2(i) Then Return False
            Next
            Return True
        End Function

        ''' <summary>
        ''' The undo item of the Now Playing list menu is enabled when there is a change to undo.
        ''' Its drop-down (SetNowPlayingUndoList) lists the earlier lists.
        ''' </summary>
        Public Shared Sub SetNowPlayingListMenuItems(ByVal undoMenuItem As ToolStripMenuItem)
            SyncLock historyLock
                undoMenuItem.Enabled = nowPlayingHistory.Count > 0
            End SyncLock
            ' A placeholder gives the item a drop-down, so it raises DropDownOpening.
            If undoMenuItem.DropDownItems.Count = 0 Then undoMenuItem.DropDownItems.Add(New ToolStripSeparator)
        End Sub

        ''' <summary>
        ''' DropDownOpening handler of the undo item: one entry per earlier Now Playing list,
        ''' newest first; clicking one makes it the Now Playing list again.
        ''' </summary>
        Public Shared Sub SetNowPlayingUndoList(ByVal sender As Object, ByVal e As EventArgs)
            Dim undoMenuItem As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
            ClearDropDown(undoMenuItem, Nothing)
            SyncLock historyLock
                For Each entry As KeyValuePair(Of DateTime, MediaFile()) In nowPlayingHistory
                    Dim item As New Controls.CustomToolStripMenuItem(String.Format(Localisation.GetTranslation("Main.menu.NPLUndo", "{0}  ({1} tracks)"), entry.Key.ToLongTimeString(), entry.Value.Length))
                    item.Tag = entry.Value
                    AddHandler item.Click, AddressOf undoItem_Click
                    undoMenuItem.DropDownItems.Add(item)
                Next
            End SyncLock
            If undoMenuItem.DropDownItems.Count = 0 Then
                undoMenuItem.DropDownItems.Add(New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.msg.NoCh", "No Changes")) With {.Enabled = False})
            End If
        End Sub

        Private Shared Sub undoItem_Click(ByVal sender As Object, ByVal e As EventArgs)
            Dim files As New List(Of MediaFile)(DirectCast(DirectCast(sender, ToolStripItem).Tag, MediaFile()))
            ' The playing track keeps playing when the restored list holds it.
            Dim trackIndex As Integer = -1
            Dim current As MediaFile = Player.CurrentMedia
            If current IsNot Nothing Then
                For n As Integer = 0 To files.Count - 1
                    If files(n).UniqueIdentifier = current.UniqueIdentifier Then
                        trackIndex = n
                        Exit For
                    End If
                Next
            End If
            SyncLock historyLock
                restoringNowPlaying = True
            End SyncLock
            Try
                PlayManager.SetPlaylist(files, trackIndex, New ContentLocation)
            Finally
                SyncLock historyLock
                    restoringNowPlaying = False
                End SyncLock
            End Try
        End Sub

        ''' <summary>
        ''' Fills the "Add to Playlist" drop-down: the playlists that files can be added to (of the
        ''' library, or of the portable device with deviceId), folders as sub-menus, then the
        ''' fixed items for a new and for an external playlist. Each playlist item has the
        ''' playlist as Tag and calls playlistClickHandler.
        ''' </summary>
        Public Shared Sub SetSendToPlaylistMenu(ByVal menu As ToolStripMenuItem, ByVal newPlaylistSeparator As ToolStripItem, ByVal newPlaylistItem As ToolStripItem,
                                                ByVal externalPlaylistSeparator As ToolStripItem, ByVal externalPlaylistItem As ToolStripItem,
                                                ByVal deviceId As String, ByVal playlistClickHandler As EventHandler)
            menu.DropDown.SuspendLayout()
            ClearDropDown(menu, {newPlaylistSeparator, newPlaylistItem, externalPlaylistSeparator, externalPlaylistItem})
            AddPlaylistItems(menu.DropDownItems, Library.Playlists.GetRootFolder(deviceId), playlistClickHandler)
            If menu.DropDownItems.Count > 0 Then menu.DropDownItems.Add(newPlaylistSeparator)
            menu.DropDownItems.Add(newPlaylistItem)
            menu.DropDownItems.Add(externalPlaylistSeparator)
            menu.DropDownItems.Add(externalPlaylistItem)
            menu.DropDown.ResumeLayout()
        End Sub

        Private Shared Sub AddPlaylistItems(ByVal items As ToolStripItemCollection, ByVal folder As PlaylistFolderInfo, ByVal playlistClickHandler As EventHandler)
            For Each subfolder As PlaylistFolderInfo In folder.Folders
                Dim folderItem As New Controls.CustomToolStripMenuItem(subfolder.ToString().Replace("&", "&&"))
                AddPlaylistItems(folderItem.DropDownItems, subfolder, playlistClickHandler)
                ' A folder without any playlist that takes files is left out.
                If folderItem.DropDownItems.Count > 0 Then items.Add(folderItem) Else folderItem.Dispose()
            Next
            For Each playlist As PlaylistInfo In folder.Playlists
                ' Auto playlists and radio playlists make their own content.
                If TypeOf playlist Is SmartPlaylist OrElse TypeOf playlist Is RadioPlaylist OrElse Not playlist.IsWriteable Then Continue For
                Dim item As New Controls.CustomToolStripMenuItem(playlist.Name.Replace("&", "&&"))
                item.Tag = playlist
                AddHandler item.Click, playlistClickHandler
                items.Add(item)
            Next
        End Sub

        ''' <summary>
        ''' Fills the "Locate in Playlist" drop-down with the playlists that hold the file. Each
        ''' item runs GeneralLocateFileInPlaylist with the playlist and the file.
        ''' </summary>
        Public Shared Sub SetShowInPlaylistsMenu(ByVal file As MediaFile, ByVal menuItem As ToolStripMenuItem)
            menuItem.DropDown.SuspendLayout()
            ClearDropDown(menuItem, Nothing)
            Dim playlists As New List(Of PlaylistInfo)
            GetPlaylistsHolding(Library.Playlists.GetRootFolder(), file, playlists)
            For Each playlist As PlaylistInfo In playlists
                Dim item As New ToolStripCommandItem(playlist.Name.Replace("&", "&&"), ApplicationCommand.GeneralLocateFileInPlaylist)
                item.Tag = New Object() {playlist, file}
                menuItem.DropDownItems.Add(item)
            Next
            If menuItem.DropDownItems.Count = 0 Then
                menuItem.DropDownItems.Add(New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.msg.NoPlaylists", "No Playlists")) With {.Enabled = False})
            End If
            menuItem.DropDown.ResumeLayout()
        End Sub

        Private Shared Sub GetPlaylistsHolding(ByVal folder As PlaylistFolderInfo, ByVal file As MediaFile, ByVal playlists As List(Of PlaylistInfo))
            For Each playlist As PlaylistInfo In folder.Playlists
                If playlist.IsInList(file) Then playlists.Add(playlist)
            Next
            For Each subfolder As PlaylistFolderInfo In folder.Folders
                GetPlaylistsHolding(subfolder, file, playlists)
            Next
        End Sub

        ''' <summary>
        ''' Removes the drop-down's items and disposes them, apart from the kept ones, which the
        ''' caller adds again.
        ''' </summary>
        Private Shared Sub ClearDropDown(ByVal menuItem As ToolStripMenuItem, ByVal keptItems As ToolStripItem())
            For i As Integer = menuItem.DropDownItems.Count - 1 To 0 Step -1
                Dim item As ToolStripItem = menuItem.DropDownItems(i)
                menuItem.DropDownItems.RemoveAt(i)
                If keptItems Is Nothing OrElse Array.IndexOf(keptItems, item) = -1 Then item.Dispose()
            Next
        End Sub

        ''' <summary>
        ''' The list with the files at fromIndices taken out and put back together, in their
        ''' order in the list, in front of the file that was at toIndex. trackedIndex is the
        ''' index of a file to follow (the playing track) and becomes its new index; -1 follows
        ''' none.
        ''' </summary>
        Public Shared Function MoveFiles(ByVal files As List(Of MediaFile), ByVal fromIndices As Integer(), ByVal toIndex As Integer, ByRef trackedIndex As Integer) As List(Of MediaFile)
            Dim moving As New SortedSet(Of Integer)(fromIndices)
            Dim movedFiles As New List(Of MediaFile)(moving.Count)
            Dim result As New List(Of MediaFile)(files.Count)
            Dim insertAt As Integer = -1
            Dim trackedFile As MediaFile = If(trackedIndex >= 0 AndAlso trackedIndex < files.Count, files(trackedIndex), Nothing)
            For i As Integer = 0 To files.Count - 1
                If i = toIndex Then insertAt = result.Count
                If moving.Contains(i) Then
                    movedFiles.Add(files(i))
                Else
                    result.Add(files(i))
                End If
            Next
            If insertAt = -1 Then insertAt = result.Count
            result.InsertRange(insertAt, movedFiles)
            If trackedFile IsNot Nothing Then trackedIndex = result.IndexOf(trackedFile)
            Return result
        End Function

    End Class

End Namespace
