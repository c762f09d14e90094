Namespace Media

  ''' <summary>
  ''' A playlist with the set of its files' urls, to tell quickly whether a file is in it.
  ''' </summary>
  Friend NotInheritable Class SortedPlaylist
    Public ReadOnly Playlist As PlaylistInfo
    Public ReadOnly Urls As HashSet(Of Url)

    Public Sub New(ByVal playlist As PlaylistInfo)
      Me.Playlist = playlist
      Urls = New HashSet(Of Url)(playlist.GetLinks(), UrlComparer.OrdinalIgnoreCase)
    End Sub
  End Class

  Partial Class Library

    Partial Public Class Playlists

      ''' <summary>
      ''' How the library's playlists are exported for other programs: the format, the folder,
      ''' and how the file paths in them are written.
      ''' </summary>
      Public Shared ExportAsFormat As PlaylistFormat = PlaylistFormat.M3u
      Public Shared ExportFolderPath As FolderLocation
      Public Shared ExportBaseFilePathFrom As String = ""
      Public Shared ExportBaseFilePathTo As String = ""
      Public Shared ExportRelativeFilePaths As Boolean
      Public Shared ExportUnixConvention As Boolean

      Shared Sub New()
        filePlaylistLinkLock = New Object()
        playlistCachedLookup = New Dictionary(Of String, SortedPlaylist)(StringComparer.OrdinalIgnoreCase)
        playlistFolderCacheLock = New Object()
        Format = PlaylistFormat.Mbp
      End Sub

      ''' <summary>
      ''' The extension of the playlists the library keeps, from their format.
      ''' </summary>
      Public Shared ReadOnly Property LibraryFilenameExtension As String
        Get
          Return File.GetPlaylistFilenameExtension(Format)
        End Get
      End Property

      ''' <summary>
      ''' Every playlist of the library, in its folder tree's order.
      ''' </summary>
      Public Shared Function GetPlaylists() As List(Of PlaylistInfo)
        Dim playlists As New List(Of PlaylistInfo)
        Dim root As PlaylistFolderInfo = GetRootFolder()
        playlists.AddRange(root.Playlists)
        For Each folder As PlaylistFolderInfo In GetPlaylistFolders()
          playlists.AddRange(folder.Playlists)
        Next
        Return playlists
      End Function

      ''' <summary>
      ''' The smart playlist a folder keeps for itself (a file named ".xautopf" in it).
      ''' </summary>
      Public Shared Function GetFolderPlaylist(ByVal folder As FolderLocation) As SmartPlaylist
        Dim url As Url = FileLocation.BuildUrl(folder, ".xautopf")
        If Not Win32.NativeIO.File.Exists(url) Then Return Nothing
        Return New SmartPlaylist(url)
      End Function

      Public Shared Function GetPlaylistFromTitle(ByVal title As String) As PlaylistInfo
        If String.IsNullOrEmpty(title) Then Return Nothing
        For Each playlist As PlaylistInfo In GetPlaylists()
          If String.Compare(playlist.ToString(), title, StringComparison.OrdinalIgnoreCase) = 0 Then Return playlist
        Next
        Return Nothing
      End Function

      Public Shared Function GetAutoPlaylistFromTitle(ByVal title As String) As SmartPlaylist
        Return TryCast(GetPlaylistFromTitle(title), SmartPlaylist)
      End Function

      ''' <summary>
      ''' Creates a playlist of the format in a folder of the playlists folder, holding the files.
      ''' </summary>
      Public Shared Function CreatePlaylist(ByVal format As PlaylistFormat, ByVal folderName As String, ByVal name As String, ByVal files As List(Of MediaFile)) As PlaylistInfo
        Dim folder As FolderLocation = If(String.IsNullOrEmpty(folderName), RootFolderPath, FolderLocation.BuildPath(RootFolderPath, folderName))
        Win32.NativeIO.Directory.Create(folder, False)
        Dim playlist As New PlaylistInfo(FileLocation.BuildUrl(folder, FileLocation.GetLocalFilename(name) & File.GetPlaylistFilenameExtension(format)), format)
        Create(playlist)
        If files IsNot Nothing AndAlso files.Count > 0 Then playlist.AddFiles(files)
        Return playlist
      End Function

      ''' <summary>
      ''' Makes the playlist's files the now playing list.
      ''' </summary>
      Public Shared Sub SetNowPlaying(ByVal playlist As PlaylistInfo)
        PlayManager.SetPlaylist(playlist.GetFiles(SortOrder.None), 0, playlist.ContentLocation)
      End Sub

      ''' <summary>
      ''' Keeps the now playing list as a playlist in the library folder.
      ''' </summary>
      Public Shared Sub SaveNowPlayingList(ByVal files As List(Of MediaFile))
        Dim playlist As New PlaylistInfo(FileLocation.BuildUrl(Library.RootFolderPath, "NowPlaying.mbp"), PlaylistFormat.Mbp)
        playlist.Save(New List(Of MediaFile)(files))
      End Sub

      Public Shared Sub Close()
        SyncLock filePlaylistLinkLock
          filePlaylistLink = Nothing
        End SyncLock
        playlistCachedLookup.Clear()
        InvalidateCache()
      End Sub

#Region " Which playlists a file is in "

      ''' <summary>
      ''' Reads which playlists each file is in. In the background when asked (the handler is
      ''' called when done, and False is returned while it runs); True when the links are there.
      ''' </summary>
      Public Shared Function LoadPlaylistFileLinkages(ByVal background As Boolean, ByVal completionHandler As MethodInvoker) As Boolean
        SyncLock filePlaylistLinkLock
          If filePlaylistLink IsNot Nothing Then Return True
        End SyncLock
        If background Then
          Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                   BuildLinks()
                                                   If completionHandler IsNot Nothing Then MusicBeeApplication.Invoke(completionHandler)
                                                 End Sub)
          Return False
        End If
        BuildLinks()
        Return True
      End Function

      Private Shared Function ReadLinks() As Dictionary(Of Url, List(Of PlaylistInfo))
        Dim links As New Dictionary(Of Url, List(Of PlaylistInfo))(UrlComparer.OrdinalIgnoreCase)
        For Each playlist As PlaylistInfo In GetPlaylists()
          If TypeOf playlist Is SmartPlaylist OrElse TypeOf playlist Is RadioPlaylist Then Continue For
          For Each url As Url In playlist.GetLinks()
            Dim list As List(Of PlaylistInfo) = Nothing
            If Not links.TryGetValue(url, list) Then
              list = New List(Of PlaylistInfo)
              links(url) = list
            End If
            If Not list.Contains(playlist) Then list.Add(playlist)
          Next
        Next
        Return links
      End Function

      Private Shared Sub BuildLinks()
        Dim links As Dictionary(Of Url, List(Of PlaylistInfo)) = ReadLinks()
        SyncLock filePlaylistLinkLock
          If filePlaylistLink Is Nothing Then filePlaylistLink = links
          playlistIdxUrl = FileLocation.BuildUrl(Library.RootFolderPath, "PlaylistLinks.idx")
          playlistIndexFileDeleted = False
        End SyncLock
      End Sub

      ''' <summary>
      ''' Reads the links again when they were read; True when they changed.
      ''' </summary>
      Public Shared Function RefreshPlaylistFileLinkages() As Boolean
        SyncLock filePlaylistLinkLock
          If filePlaylistLink Is Nothing Then Return False
        End SyncLock
        Dim links As Dictionary(Of Url, List(Of PlaylistInfo)) = ReadLinks()
        SyncLock filePlaylistLinkLock
          Dim changed As Boolean = links.Count <> filePlaylistLink.Count
          If Not changed Then
            For Each link As KeyValuePair(Of Url, List(Of PlaylistInfo)) In links
              Dim existing As List(Of PlaylistInfo) = Nothing
              If Not filePlaylistLink.TryGetValue(link.Key, existing) OrElse existing.Count <> link.Value.Count Then
                changed = True
                Exit For
              End If
            Next
          End If
          filePlaylistLink = links
          Return changed
        End SyncLock
      End Function

      ''' <summary>
      ''' The playlists the file is in; only when the links were read already if cachedOnly.
      ''' </summary>
      Public Shared Function GetAssociatedPlaylists(ByVal file As MediaFile, ByVal cachedOnly As Boolean) As List(Of PlaylistInfo)
        If file Is Nothing Then Return New List(Of PlaylistInfo)
        Return GetAssociatedPlaylists(FileManager.GetFileUrl(file), cachedOnly)
      End Function

      Public Shared Function GetAssociatedPlaylists(ByVal url As Url, ByVal cachedOnly As Boolean) As List(Of PlaylistInfo)
        If Not cachedOnly Then LoadPlaylistFileLinkages(False, Nothing)
        SyncLock filePlaylistLinkLock
          Dim list As List(Of PlaylistInfo) = Nothing
          If filePlaylistLink Is Nothing OrElse Not filePlaylistLink.TryGetValue(url, list) Then Return New List(Of PlaylistInfo)
          Return New List(Of PlaylistInfo)(list)
        End SyncLock
      End Function

      Public Shared Function GetAssociatedPlaylistNames(ByVal file As MediaFile, ByVal cachedOnly As Boolean) As String
        Dim names As New List(Of String)
        For Each playlist As PlaylistInfo In GetAssociatedPlaylists(file, cachedOnly)
          names.Add(playlist.ToString())
        Next
        names.Sort(StringComparer.OrdinalIgnoreCase)
        Return String.Join("; ", names)
      End Function

      Public Shared Function IsInAnyPlaylist(ByVal file As MediaFile) As Boolean
        Return GetAssociatedPlaylists(file, False).Count > 0
      End Function

      ''' <summary>
      ''' Whether the file is in the playlist of that title (its query, for a smart playlist).
      ''' </summary>
      Public Shared Function IsInPlaylist(ByVal file As MediaFile, ByVal playlistTitle As String) As Boolean
        Dim lookup As SortedPlaylist = Nothing
        If Not playlistCachedLookup.TryGetValue(playlistTitle, lookup) Then
          Dim playlist As PlaylistInfo = GetPlaylistFromTitle(playlistTitle)
          If playlist Is Nothing Then Return False
          If TypeOf playlist Is SmartPlaylist Then Return playlist.IsInList(file)
          lookup = New SortedPlaylist(playlist)
          playlistCachedLookup(playlistTitle) = lookup
        End If
        Return lookup.Urls.Contains(FileManager.GetFileUrl(file))
      End Function

      ''' <summary>
      ''' Whether the file is in a playlist kept in the folder (a path under the playlists
      ''' folder).
      ''' </summary>
      Public Shared Function IsInPlaylistFolder(ByVal url As Url, ByVal folderName As String) As Boolean
        Dim folder As FolderLocation = FolderLocation.BuildPath(RootFolderPath, folderName)
        LoadPlaylistFileLinkages(False, Nothing)
        SyncLock filePlaylistLinkLock
          Dim list As List(Of PlaylistInfo) = Nothing
          If filePlaylistLink Is Nothing OrElse Not filePlaylistLink.TryGetValue(url, list) Then Return False
          For Each playlist As PlaylistInfo In list
            If folder.IsParentOf(playlist.Url) Then Return True
          Next
        End SyncLock
        Return False
      End Function

      ''' <summary>
      ''' The links of playlists to files, kept up to date as playlists change.
      ''' </summary>
      Public NotInheritable Class Cache
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Adds links from the files to the playlist (only those not there when the playlist
        ''' already had files).
        ''' </summary>
        Public Shared Sub AddLinks(ByVal playlist As PlaylistInfo, ByVal files As IEnumerable(Of MediaFile), ByVal existingPlaylist As Boolean)
          playlistCachedLookup.Remove(playlist.ToString())
          SyncLock filePlaylistLinkLock
            If filePlaylistLink Is Nothing Then Return
            For Each file As MediaFile In files
              Dim url As Url = FileManager.GetFileUrl(file)
              Dim list As List(Of PlaylistInfo) = Nothing
              If Not filePlaylistLink.TryGetValue(url, list) Then
                list = New List(Of PlaylistInfo)
                filePlaylistLink(url) = list
              End If
              If Not existingPlaylist OrElse Not list.Contains(playlist) Then list.Add(playlist)
            Next
          End SyncLock
        End Sub

        Public Shared Sub RemoveLink(ByVal playlist As PlaylistInfo, ByVal url As Url)
          playlistCachedLookup.Remove(playlist.ToString())
          SyncLock filePlaylistLinkLock
            If filePlaylistLink Is Nothing Then Return
            Dim list As List(Of PlaylistInfo) = Nothing
            If filePlaylistLink.TryGetValue(url, list) Then
              list.Remove(playlist)
              If list.Count = 0 Then filePlaylistLink.Remove(url)
            End If
          End SyncLock
        End Sub
      End Class

#End Region

    End Class

  End Class

End Namespace
