' Manages the playlists stored under one root folder: it writes default smart playlists, creates,
' moves, deletes and imports playlists and folders, and changes the root path or save format. The
' shared state is a lazily built folder tree guarded by playlistFolderCacheLock, a title-keyed
' lookup cache, and a link map with an index file on disk guarded by filePlaylistLinkLock.
' Operations that change playlists on disk drop or patch these caches so later reads rebuild them.
' Moving a playlist or folder first rewrites smart playlists and active library filters that point
' at the old location, then moves on disk, then saves the rewritten smart playlists. Renames and
' removals of library files reach the playlists that contain them through the link map.
Namespace Media
Partial Class Library

  Partial Public Class Playlists

    Public Shared RootFolderPath As FolderLocation
    Public Shared Format As PlaylistFormat
    ''' <summary>
    ''' Maps each URL to a list of PlaylistInfo; Nothing means not loaded. Delete and Move edit the
    ''' lists in place rather than rebuilding the map.
    ''' </summary>
    Private Shared filePlaylistLink As Dictionary(Of Url, List(Of PlaylistInfo))
    Private Shared ReadOnly filePlaylistLinkLock As Object
    ''' <summary>
    ''' Once True, later calls to DeleteLinkagesCacheFile skip deleting the index file again; this
    ''' code only ever sets it to True.
    ''' </summary>
    Private Shared playlistIndexFileDeleted As Boolean
    ''' <summary>
    ''' Keyed by playlist title, as produced by PlaylistInfo.GetPlaylistTitle from a URL.
    ''' </summary>
    Private Shared ReadOnly playlistCachedLookup As Dictionary(Of String, SortedPlaylist)
    ''' <summary>
    ''' Root of the cached folder tree, or Nothing when it must be rebuilt by GetRootFolder.
    ''' </summary>
    Private Shared playlistFolderCache As PlaylistFolderInfo
    Private Shared ReadOnly playlistFolderCacheLock As Object
    Private Shared playlistIdxUrl As Url

    ''' <summary>
    ''' Writes three smart playlist files into the root folder, named from localised menu captions.
    ''' FileMode.Create overwrites any existing file of the same name, so calling this again resets
    ''' the three playlists.
    ''' </summary>
    Public Shared Sub InitialiseAutoPlaylists()
      Using plStream As IO.FileStream = MassStorage.OpenFileWriteStream(FileLocation.BuildUrl(RootFolderPath, Localisation.GetTranslation("Main.menu.RecAdd", "Recently Added") & ".xautopf"), IO.FileMode.Create)
        Using writer As New IO.StreamWriter(plStream)
          writer.WriteLine("<?xml version=""1.0"" encoding=""UTF-8""?>")
          writer.WriteLine("<SmartPlaylist KeepLive=""True"">")
          writer.WriteLine("  <Source Type=""1"" />")
          writer.WriteLine("  <Conditions CombineMethod=""All"">")
          writer.WriteLine("    <Condition Field=""FileDateAdded"" Comparison=""InTheLast"" Value=""6m"" />")
          writer.WriteLine("  </Conditions>")
          writer.WriteLine("  <SortBy Field=""12"" Order=""Descending"" />")
          writer.WriteLine("  <Fields>")
          writer.WriteLine("    <Group Id=""TrackDetail"">")
          writer.WriteLine("      <Field Code=""20""/><Field Code=""30""/><Field Code=""53""/><Field Code=""32""/><Field Code=""65""/><Field Code=""16""/><Field Code=""12""/>")
          writer.WriteLine("    </Group>")
          writer.WriteLine("    <Group Id=""AlbumAndTracks"">")
          writer.WriteLine("      <Field Code=""40""/><Field Code=""20""/><Field Code=""53""/><Field Code=""32""/><Field Code=""65""/><Field Code=""16""/><Field Code=""12""/>")
          writer.WriteLine("    </Group>")
          writer.WriteLine("  </Fields>")
          writer.WriteLine("  <Limit Enabled=""False"" Count=""25"" Type=""Items"" SelectedBy=""Random"" />")
          writer.WriteLine("</SmartPlaylist>")
        End Using
      End Using

      Using plStream As IO.FileStream = MassStorage.OpenFileWriteStream(FileLocation.BuildUrl(RootFolderPath, Localisation.GetTranslation("Main.menu.RecPlay", "Recently Played") & ".xautopf"), IO.FileMode.Create)
        Using writer As New IO.StreamWriter(plStream)
          writer.WriteLine("<?xml version=""1.0"" encoding=""UTF-8""?>")
          writer.WriteLine("<SmartPlaylist KeepLive=""True"">")
          writer.WriteLine("  <Source Type=""1"" />")
          writer.WriteLine("  <Conditions CombineMethod=""All"">")
          writer.WriteLine("    <Condition Field=""FileLastPlayed"" Comparison=""InTheLast"" Value=""2w"" />")
          writer.WriteLine("  </Conditions>")
          writer.WriteLine("  <Limit Enabled=""False"" Count=""25"" Type=""Items"" SelectedBy=""Random"" />")
          writer.WriteLine("  <SortBy Field=""13"" Order=""Descending"" />")
          writer.WriteLine("  <Fields>")
          writer.WriteLine("    <Group Id=""TrackDetail"">")
          writer.WriteLine("      <Field Code=""20""/><Field Code=""30""/><Field Code=""53""/><Field Code=""32""/><Field Code=""65""/><Field Code=""16""/><Field Code=""13""/>")
          writer.WriteLine("    </Group>")
          writer.WriteLine("    <Group Id=""AlbumAndTracks"">")
          writer.WriteLine("      <Field Code=""40""/><Field Code=""20""/><Field Code=""53""/><Field Code=""32""/><Field Code=""65""/><Field Code=""16""/><Field Code=""13""/>")
          writer.WriteLine("    </Group>")
          writer.WriteLine("  </Fields>")
          writer.WriteLine("</SmartPlaylist>")
        End Using
      End Using

      Using plStream As IO.FileStream = MassStorage.OpenFileWriteStream(FileLocation.BuildUrl(RootFolderPath, Localisation.GetTranslation("Main.menu.Top25Pl", "Top 25 Most Played") & ".xautopf"), IO.FileMode.Create)
        Using writer As New IO.StreamWriter(plStream)
          writer.WriteLine("<?xml version=""1.0"" encoding=""UTF-8""?>")
          writer.WriteLine("<SmartPlaylist KeepLive=""True"">")
          writer.WriteLine("  <Source Type=""1"" />")
          writer.WriteLine("  <Conditions CombineMethod=""All"">")
          writer.WriteLine("    <Condition Field=""FilePlayCount"" Comparison=""GreaterThan"" Value=""0"" />")
          writer.WriteLine("  </Conditions>")
          ' Unlike the other two files, this one enables the limit, capping the result at 25 items
          ' chosen by most often played.
          writer.WriteLine("  <Limit Enabled=""True"" Count=""25"" Type=""Items"" SelectedBy=""MostOftenPlayed"" />")
          writer.WriteLine("  <SortBy Field=""14"" Order=""Descending"" />")
          writer.WriteLine("  <Fields>")
          writer.WriteLine("    <Group Id=""TrackDetail"">")
          writer.WriteLine("      <Field Code=""20""/><Field Code=""30""/><Field Code=""53""/><Field Code=""32""/><Field Code=""65""/><Field Code=""16""/><Field Code=""14""/>")
          writer.WriteLine("    </Group>")
          writer.WriteLine("    <Group Id=""AlbumAndTracks"">")
          writer.WriteLine("      <Field Code=""40""/><Field Code=""20""/><Field Code=""53""/><Field Code=""32""/><Field Code=""65""/><Field Code=""16""/><Field Code=""14""/>")
          writer.WriteLine("    </Group>")
          writer.WriteLine("  </Fields>")
          writer.WriteLine("</SmartPlaylist>")
        End Using
      End Using
    End Sub

    Public Shared Sub InvalidateCache()
      SyncLock playlistFolderCacheLock
        playlistFolderCache = Nothing
      End SyncLock
    End Sub

    Public Shared Sub InvalidateLookupCache()
      ' Clears without taking a lock, unlike the folder cache.
      playlistCachedLookup.Clear()
    End Sub

    Private Shared Sub RemovePlaylistFromCachedLookup(playlistUrl As Url)
      ' Skips computing the title when the cache is empty; removing a title that is not present
      ' does nothing.
      If playlistCachedLookup.Count > 0 Then
        playlistCachedLookup.Remove(PlaylistInfo.GetPlaylistTitle(playlistUrl))
      End If
    End Sub

    ''' <summary>
    ''' Picks the first free name in the sequence "Folder", "Folder (2)", "Folder (3)" and so on;
    ''' index starts at 1 and is incremented before its first use, so "(1)" is never produced.
    ''' </summary>
    Public Shared Function CreateFolder(parentFolderPath As FolderLocation) As FolderLocation
      ' The folder tree is dropped first so the next GetRootFolder sees the new folder.
      SyncLock playlistFolderCacheLock
        playlistFolderCache = Nothing
      End SyncLock
      Dim name = "Folder"
      Dim index = 1
      Dim folderLoc As FolderLocation
      Do
        folderLoc = FolderLocation.BuildPath(parentFolderPath, name)
        If Not StorageManager.FolderExists(folderLoc) Then
          Exit Do
        End If
        index += 1
        name = "Folder (" & index & ")"
      Loop
      StorageManager.CreateFolder(folderLoc)

      Return folderLoc
    End Function

    Public Shared Sub MoveFolder(fromPath As FolderLocation, toPath As FolderLocation)
      ' Path of the old folder relative to the root, the form stored in Playlists-tag conditions
      ' of smart playlists.
      Dim fromStr As String = fromPath(RootFolderPath).Location

      Dim updatedPlaylists As New List(Of SmartPlaylist)
      Dim playlistUrl As Url
      ' Only playlists whose folder equals fromPath exactly have their URL repointed here; the
      ' disk move below then makes the new URL valid.
      For Each pl In GetPlaylists()
        If TypeOf pl Is SmartPlaylist Then
          GetUpdatedMoveFolderPlaylists(DirectCast(pl, SmartPlaylist), fromStr, fromPath, toPath, updatedPlaylists)
        End If
        playlistUrl = pl.Url
        If playlistUrl.FolderPath = fromPath Then
          pl.ContentLocation.Url = FileLocation.BuildUrl(toPath, playlistUrl.Filename)
        End If
      Next

      Dim allUpdatedPlaylists As New List(Of SmartPlaylist)
      ' Active library filters get the same rewrite but are collected separately so both groups
      ' can be saved after the move.
      For Each filter As SmartPlaylist In LibraryFilterManager.ActiveFilters
        GetUpdatedMoveFolderPlaylists(filter, fromStr, fromPath, toPath, allUpdatedPlaylists)
      Next

      ' The disk move happens after the in-memory rewrite and before any save, so the saved smart
      ' playlists land at their new location.
      StorageManager.MoveFolder(fromPath, toPath)

      For Each folder In GetPlaylistFolders()
        ' Rewrites the cached folder paths by prefix: with fromPath "Root\A" and toPath "Root\X",
        ' a folder "Root\A\B" becomes "Root\X" & "\B" = "Root\X\B".
        If folder.Path.Location.StartsWith(fromPath) Then
          folder.Path.Location = toPath & folder.Path.Location.Substring(fromPath.Location.Length)
        End If
      Next

      For Each plToSave In updatedPlaylists
        plToSave.Save()
      Next
      For Each plToSave In allUpdatedPlaylists
        plToSave.Save()
      Next
    End Sub

    ''' <summary>
    ''' Repoints one smart playlist at a moved folder and adds it to updatedPlaylists once if
    ''' anything changed. A Playlists condition whose value starts with searchFor (case-insensitive)
    ''' keeps its tail: searchFor "Rock", value "Rock\Faves", new relative folder "Music\Rock" gives
    ''' "Music\Rock\Faves".
    ''' </summary>
    Private Shared Sub GetUpdatedMoveFolderPlaylists(autoPlaylist As SmartPlaylist, searchFor As String, fromPath As FolderLocation, toPath As FolderLocation, updatedPlaylists As List(Of SmartPlaylist))
      Dim match = False
      For Each condition In autoPlaylist.Query.Conditions
        If condition.Field = TagCode.Playlists AndAlso condition.CompareTo1 IsNot Nothing AndAlso condition.CompareTo1.StartsWith(searchFor, StringComparison.OrdinalIgnoreCase) Then
          match = True
          condition.CompareTo1 = toPath(RootFolderPath).Location & condition.CompareTo1.Substring(searchFor.Length)
        End If
      Next
      ' A playlist source is repointed only when the source playlist sits directly in fromPath;
      ' its file name is kept.
      If (autoPlaylist.FileSource And FileSources.Playlist) = FileSources.Playlist AndAlso autoPlaylist.SourcePlaylistUrl.FolderPath = fromPath Then
        match = True
        autoPlaylist.SourcePlaylistUrl = FileLocation.BuildUrl(toPath, autoPlaylist.SourcePlaylistUrl.Filename)
      End If
      If match Then
        updatedPlaylists.Add(autoPlaylist)
      End If
    End Sub

    ''' <summary>
    ''' Repoints one smart playlist at a single moved playlist. A Playlists condition must equal
    ''' searchFor exactly (ignoring case); its new value is toPath relative to the root with the
    ''' extension cut at the last dot, so "Sub\Mix.xautopf" becomes "Sub\Mix".
    ''' </summary>
    Private Shared Sub GetUpdatedMovePlaylists(autoPlaylist As SmartPlaylist, searchFor As String, fromUrl As Url, toPath As Url, updatedPlaylists As List(Of SmartPlaylist))
      Dim match = False
      For Each condition In autoPlaylist.Query.Conditions
        If condition.Field = TagCode.Playlists AndAlso condition.CompareTo1 IsNot Nothing AndAlso String.Compare(condition.CompareTo1, searchFor, StringComparison.OrdinalIgnoreCase) = 0 Then
          match = True
          condition.CompareTo1 = toPath(RootFolderPath).Location
          condition.CompareTo1 = condition.CompareTo1.Substring(0, condition.CompareTo1.LastIndexOf("."c))
        End If
      Next
      ' The source URL must match the old playlist URL exactly and is replaced by the full new
      ' URL.
      If (autoPlaylist.FileSource And FileSources.Playlist) = FileSources.Playlist AndAlso autoPlaylist.SourcePlaylistUrl = fromUrl Then
        match = True
        autoPlaylist.SourcePlaylistUrl = toPath
      End If
      If match Then
        updatedPlaylists.Add(autoPlaylist)
      End If
    End Sub

    ''' <summary>
    ''' The folder tree is dropped before the delete so the next read rebuilds without the folder.
    ''' </summary>
    Public Shared Sub DeleteFolder(path As FolderLocation)
      SyncLock playlistFolderCacheLock
        playlistFolderCache = Nothing
      End SyncLock

      StorageManager.DeleteFolder(path)
    End Sub

    Public Shared Sub SetPlaylistsFormat(saveAsFormat As PlaylistFormat)
      ' The old extension is read before Format changes so the loop finds the files still saved in
      ' the old format.
      Dim oldExtension = LibraryFilenameExtension

      ' Each file in any subfolder is converted in turn; a failure is logged and the rest are
      ' still converted. Format is updated at the end even if some files failed.
      For Each currentFile As Url In Win32.NativeIO.Directory.EnumerateUrls(Playlists.RootFolderPath, "*" & oldExtension,
                                              Win32.DirectorySearchOption.AllDirectories, False)
        Try
          Dim plInfo As PlaylistInfo = New PlaylistInfo(currentFile)
          plInfo.SaveAs(saveAsFormat, Nothing, True)
        Catch ex As Exception
          ErrorHandler.LogError(ex)
        End Try
      Next

      Playlists.Format = saveAsFormat
    End Sub

    Public Shared Sub SetPlaylistsPath(path As FolderLocation)
      ' Nothing happens when the path is unchanged.
      If path = RootFolderPath Then
        Exit Sub
      End If

      ' With no previous root there is nothing to move, and only the root is set.
      If Not RootFolderPath.IsEmpty Then
        Try
          For Each currentFile As Url In Win32.NativeIO.Directory.GetUrls(RootFolderPath, "*.*", Win32.DirectorySearchOption.AllDirectories, True)
            If File.IsPlaylistFile(currentFile) Then
              ' Keeps each file's path relative to the root under the new root. A failed move is
              ' logged and the remaining files are still moved.
              Try
                Win32.NativeIO.File.Move(currentFile, FileLocation.BuildUrl(path, currentFile(RootFolderPath)), False)
              Catch ex As Exception
                ErrorHandler.LogError(ex)
              End Try
            End If
          Next
        Catch ex As Exception
          ' Catches failures of the enumeration itself; the cache is still invalidated and the new
          ' root still set.
          ErrorHandler.LogError(ex)
        End Try
      End If

      InvalidateCache()

      RootFolderPath = path
    End Sub

    ''' <summary>
    ''' Drops the folder tree before saving so the next GetRootFolder includes the new playlist.
    ''' </summary>
    Public Shared Sub Create(playlist As PlaylistInfo)
      SyncLock playlistFolderCacheLock
        playlistFolderCache = Nothing
      End SyncLock
      playlist.Save(Nothing)
    End Sub

    Public Shared Sub Delete(playlist As PlaylistInfo)
      SyncLock playlistFolderCacheLock
        playlistFolderCache = Nothing
      End SyncLock

      StorageManager.DeletePlaylist(playlist)

      ' Radio playlists have companion files in the same folder named with the playlist file name
      ' followed by "_"; those are deleted too.
      If TypeOf playlist Is RadioPlaylist Then
        For Each relatedFile In Win32.NativeIO.Directory.GetUrls(playlist.ContentLocation.Url.FolderPath, playlist.ContentLocation.Url.Filename & "_*", Win32.DirectorySearchOption.TopDirectoryOnly, True)
          StorageManager.DeleteFile(relatedFile, False, True)
        Next
      End If

      ' Removes the deleted playlist from every list in the link map. Walking backwards keeps
      ' RemoveAt from shifting unvisited entries, and Exit For removes at most one entry per list.
      SyncLock filePlaylistLinkLock
        If filePlaylistLink IsNot Nothing Then
          Dim linkLists As New List(Of List(Of PlaylistInfo))(filePlaylistLink.Values)
          For Each links As List(Of PlaylistInfo) In linkLists
            For i = links.Count - 1 To 0 Step -1
              If links(i).Url = playlist.Url Then
                ' Passing False deletes the index file on disk but keeps the in-memory map that is
                ' being edited here.
                DeleteLinkagesCacheFile(False)
                links.RemoveAt(i)
                Exit For
              End If
            Next
          Next
        End If
      End SyncLock

      RemovePlaylistFromCachedLookup(playlist.Url)
    End Sub

    ''' <summary>
    ''' The playlist's text and old URL are captured before the move, since the smart-playlist
    ''' rewrite and the later link and lookup updates match against the old location.
    ''' </summary>
    Public Shared Sub Move(playlist As PlaylistInfo, toPath As Url)
      Dim textToSearchFor As String = playlist.ToString
      Dim oldFileUrl As Url = playlist.ContentLocation.Url
      Dim updatedPlaylists As New List(Of SmartPlaylist)
      For Each pl In GetPlaylists()
        If TypeOf pl Is SmartPlaylist Then
          GetUpdatedMovePlaylists(DirectCast(pl, SmartPlaylist), textToSearchFor, oldFileUrl, toPath, updatedPlaylists)
        End If
      Next
      Dim allUpdatedPlaylists As New List(Of SmartPlaylist)
      For Each filter As SmartPlaylist In LibraryFilterManager.ActiveFilters
        GetUpdatedMovePlaylists(filter, textToSearchFor, oldFileUrl, toPath, allUpdatedPlaylists)
      Next

      ' Any exported static copy is deleted before the move and exported again afterwards, so the
      ' copy follows the playlist.
      If playlist.SaveStaticCopy Then
        StorageManager.DeleteFile(playlist.ExportUrl, False, True)
      End If
      StorageManager.MovePlaylist(playlist, toPath)
      If playlist.SaveStaticCopy Then
        playlist.Export()
      End If

      For Each plToSave In updatedPlaylists
        plToSave.Save()
      Next
      For Each plToSave In allUpdatedPlaylists
        plToSave.Save()
      Next

      ' Radio companion files are moved from the old folder into the new folder, keeping their
      ' names.
      If TypeOf playlist Is RadioPlaylist Then
        For Each relatedFile In Win32.NativeIO.Directory.GetUrls(oldFileUrl.FolderPath, oldFileUrl.Filename & "_*", Win32.DirectorySearchOption.TopDirectoryOnly, True)
          MassStorage.MoveFile(relatedFile, FileLocation.BuildUrl(toPath.FolderPath, relatedFile.Filename))
        Next
      End If

      ' Entries in the link map that still hold the old URL are replaced by the moved playlist
      ' object; at most one per list, as in Delete.
      SyncLock filePlaylistLinkLock
        If filePlaylistLink IsNot Nothing Then
          Dim linkLists As New List(Of List(Of PlaylistInfo))(filePlaylistLink.Values)
          For Each links As List(Of PlaylistInfo) In linkLists
            For i = links.Count - 1 To 0 Step -1
              If links(i).Url = oldFileUrl Then
                DeleteLinkagesCacheFile(False)
                links(i) = playlist
                Exit For
              End If
            Next
          Next
        End If
      End SyncLock

      ' The lookup cache is keyed by title, so the title is derived from the old URL.
      RemovePlaylistFromCachedLookup(oldFileUrl)

      SyncLock playlistFolderCacheLock
        playlistFolderCache = Nothing
      End SyncLock
    End Sub

    ''' <summary>
    ''' Does nothing when the folder tree has not been built; otherwise swaps in the given object
    ''' wherever its URL appears.
    ''' </summary>
    Public Shared Sub UpdateCache(playlist As PlaylistInfo)
      SyncLock playlistFolderCacheLock
        If playlistFolderCache IsNot Nothing Then
          UpdateCache(playlistFolderCache, playlist)
        End If
      End SyncLock
    End Sub

    ''' <summary>
    ''' Recurses into subfolders first, then replaces every entry in this folder whose URL matches,
    ''' so duplicates anywhere in the tree are all updated.
    ''' </summary>
    Private Shared Sub UpdateCache(folder As PlaylistFolderInfo, playlist As PlaylistInfo)
      For Each subFolder In folder.Folders
        UpdateCache(subFolder, playlist)
      Next
      For i = 0 To folder.Playlists.Count - 1
        If folder.Playlists(i).Url = playlist.Url Then
          folder.Playlists(i) = playlist
        End If
      Next
    End Sub

    Public Shared Sub Import(url As Url, Optional targetFolder As FolderLocation = Nothing)
      Dim playlist = New PlaylistInfo(url)
      ' The file list is read from the original location before any copy, then written back in the
      ' current Format.
      Dim files As List(Of MediaFile) = playlist.GetFiles(SortOrder.None)

      ' An empty targetFolder means the root; with the root as target and a file already there,
      ' newUrl equals url and no copy is made.
      Dim newUrl As Url = FileLocation.BuildUrl(If(targetFolder.IsEmpty, RootFolderPath, targetFolder), url.Filename)
      Dim filesWereCopied = url <> newUrl
      If filesWereCopied Then
        Win32.NativeIO.File.Copy(url, newUrl, True, False)
      End If
      playlist = New PlaylistInfo(newUrl)
      playlist.SaveAs(Format, files, filesWereCopied)
      ' The link map is only updated when it is already loaded; otherwise it will be built later
      ' with the new playlist.
      If filePlaylistLink IsNot Nothing Then
        Playlists.Cache.AddLinks(playlist, playlist.GetFiles(SortOrder.None), False)
      End If
      Dim parentFolder As PlaylistFolderInfo = GetRootFolder()
      ' If no cached folder matches targetFolder, the playlist is added to the root folder's list
      ' instead.
      If Not targetFolder.IsEmpty Then
        For Each folder In GetPlaylistFolders()
          If folder.Path = targetFolder Then
            parentFolder = folder
            Exit For
          End If
        Next
      End If
      parentFolder.Playlists.Add(playlist)
    End Sub

    ''' <summary>
    ''' Deletes the playlist index file at most once. With resetCache False and the map not loaded,
    ''' the map is loaded first so it survives the deletion; with resetCache True the in-memory map
    ''' is also dropped and will be rebuilt later.
    ''' </summary>
    Private Shared Sub DeleteLinkagesCacheFile(Optional resetCache As Boolean = True)
      SyncLock filePlaylistLinkLock
        If Not playlistIndexFileDeleted Then
          If filePlaylistLink Is Nothing AndAlso Not resetCache Then
            LoadPlaylistFileLinkages(False, Nothing)
          End If
          playlistIndexFileDeleted = True
          Win32.NativeIO.File.Delete(playlistIdxUrl, True)
        End If
        If resetCache Then
          filePlaylistLink = Nothing
        End If
      End SyncLock
    End Sub

#Region "Modifications to playlists resulting from other operations"
    ' - folder renamed
    Public Shared Sub RenameFolder(fromPath As FolderLocation, toPath As FolderLocation, exceptions As List(Of Url))
      ' Many links may change, so the whole link map is reset before each playlist rewrites its
      ' own entries.
      DeleteLinkagesCacheFile(True)
      For Each playlist In GetPlaylists()
        playlist.RenameFolder(fromPath, toPath, exceptions)
      Next
      playlistCachedLookup.Clear()
    End Sub

    ' - files renamed
    Public Shared Sub RenameFiles(fromTo As IList(Of KeyValuePair(Of Url, Url)))
      ' Only rename pairs whose old URL has linked playlists are passed on, and each affected
      ' playlist is collected once. Every affected playlist receives the full filtered list, not
      ' just its own pairs.
      If fromTo.Count > 0 Then
        Dim fromToInPlaylist As New List(Of KeyValuePair(Of Url, Url))
        Dim affectedPlaylists As New List(Of PlaylistInfo)
        For Each renamePair In fromTo
          Dim linkedPlaylists = GetAssociatedPlaylists(renamePair.Key, False)
          If linkedPlaylists IsNot Nothing AndAlso linkedPlaylists.Count > 0 Then
            For Each pl In linkedPlaylists
              If Not affectedPlaylists.Contains(pl) Then
                affectedPlaylists.Add(pl)
              End If
            Next
            fromToInPlaylist.Add(renamePair)
          End If
        Next
        Dim playlistsChanged = False
        For Each playlist In affectedPlaylists
          If playlist.RenameFiles(fromToInPlaylist) Then
            playlistsChanged = True
          End If
        Next
        ' The link map is reset only when at least one playlist reported a change.
        If playlistsChanged Then
          DeleteLinkagesCacheFile()
        End If
        ' Snapped files in smart playlists get the unfiltered list, including pairs with no linked
        ' playlist.
        SmartPlaylist.RenameSnappedFiles(fromTo)
        playlistCachedLookup.Clear()
      End If
    End Sub

    ' - files removed from library or moved to trash
    Public Shared Sub RemoveFiles(files As List(Of MediaFile))
      ' Builds the affected playlists and affected files the same way as RenameFiles; each
      ' playlist is listed once.
      Dim affectedPlaylists As New List(Of PlaylistInfo)
      Dim affectedFiles As New List(Of MediaFile)
      For Each track In files
        Dim linkedPlaylists = GetAssociatedPlaylists(track, False)
        If linkedPlaylists IsNot Nothing AndAlso linkedPlaylists.Count > 0 Then
          For Each pl In linkedPlaylists
            If Not affectedPlaylists.Contains(pl) Then
              affectedPlaylists.Add(pl)
            End If
          Next
          affectedFiles.Add(track)
        End If
      Next
      For Each pl In affectedPlaylists
        Try
          ' Each playlist gets the full list of affected files. An error in one playlist is
          ' logged so the others are still updated.
          pl.RemoveFiles(affectedFiles.ToArray())
        Catch ex As Exception
          ErrorHandler.LogError(ex)
        End Try
      Next
      ' The lookup cache is cleared even when no playlist was affected.
      playlistCachedLookup.Clear()
    End Sub
#End Region

    Public Shared Function GetRootFolder() As PlaylistFolderInfo
      Return GetRootFolder(Nothing)
    End Function

    ''' <summary>
    ''' With deviceId Nothing the root folder tree is built once under the lock and reused until
    ''' invalidated; for any other deviceId a new tree is built on every call and never cached.
    ''' </summary>
    Public Shared Function GetRootFolder(deviceId As String) As PlaylistFolderInfo
      If deviceId Is Nothing Then
        SyncLock playlistFolderCacheLock
          If playlistFolderCache Is Nothing Then
            playlistFolderCache = New PlaylistFolderInfo(deviceId, RootFolderPath)
          End If
          Return playlistFolderCache
        End SyncLock
      End If
      Return New PlaylistFolderInfo(deviceId)
    End Function

    Public Shared Function GetPlaylistFolders() As List(Of PlaylistFolderInfo)
      Return GetPlaylistFolders(Nothing)
    End Function

    ''' <summary>
    ''' Returns every folder below the root in depth-first order, not including the root: a root
    ''' with A (holding B) and C gives A, B, C.
    ''' </summary>
    Public Shared Function GetPlaylistFolders(deviceId As String) As List(Of PlaylistFolderInfo)
      Dim folders As New List(Of PlaylistFolderInfo)
      GetPlaylistFolders(GetRootFolder(deviceId), folders)
      Return folders
    End Function

    Private Shared Sub GetPlaylistFolders(folder As PlaylistFolderInfo, folders As List(Of PlaylistFolderInfo))
      For Each subfolder In folder.Folders
        folders.Add(subfolder)
        GetPlaylistFolders(subfolder, folders)
      Next
    End Sub

    ''' <summary>
    ''' Linear scan comparing the playlist's content URL with url.
    ''' </summary>
    Public Shared Function PlaylistExists(url As Url) As Boolean
      For Each playlist In GetPlaylists()
        If playlist.ContentLocation.Url = url Then
          Return True
        End If
      Next
      Return False
    End Function

    ''' <summary>
    ''' An empty URL gives Nothing. A URL whose file name is exactly ".xautopf" is resolved as that
    ''' folder's own playlist through GetFolderPlaylist; other URLs are found by a linear scan, with
    ''' Nothing when none matches.
    ''' </summary>
    Public Shared Function GetPlaylist(url As Url) As PlaylistInfo
      If url.IsEmpty Then
        Return Nothing
      ElseIf String.Compare(url.Filename, ".xautopf", StringComparison.Ordinal) = 0 Then
        Return GetFolderPlaylist(url.FolderPath)
      Else
        For Each playlist In GetPlaylists()
          If playlist.ContentLocation.Url = url Then
            Return playlist
          End If
        Next
        Return Nothing
      End If
    End Function

  End Class

End Class
End Namespace
