' Helpers on the plugin class let plugins query and edit playlists, read the pending file, forward
' sync events and describe a device. A playlist query starts with Playlist_QueryFiles, which loads
' the files into playlistFiles and resets playlistFileIndex to -1. Playlist_QueryGetNextFile then
' steps through them one at a time, or Playlist_QueryGetAllFiles returns them all at once, and
' each clears playlistFiles when done. The editing methods find the playlist by URL, change it,
' and raise UI notifications through MusicBeeApplication.Invoke. Incoming file names pass through
' GetParsedUrlString, and exceptions are swallowed and reported as False or Nothing.
Imports System.Text
Imports System.Runtime.InteropServices
Imports MusicBee.Media

Partial Friend Class Plugin

    ''' <summary>
    ''' Immutable pairing of a notification type with the URL it concerns; both fields are set once
    ''' in the constructor.
    ''' </summary>
    Private Class EventNotification
        Public ReadOnly Type As PluginNotifyType
        Public ReadOnly Url As String
        Public Sub New(notificationType As PluginNotifyType, url As String)
            Me.Type = notificationType
            Me.Url = url
        End Sub
    End Class

#Region "Playlist Plugin Compatiblity Helper Methods"

    ''' <summary>
    ''' Returns False for an empty argument or an unknown playlist. Smart playlists test the file
    ''' directly. Other formats fetch the playlists associated with the file and compare URLs
    ''' ignoring case, so "C:\Lists\Mix.mbp" matches "c:\lists\mix.mbp".
    ''' </summary>
    Private Function Playlist_IsInList(playlistUrl As String, fileUrl As String) As Boolean
        If Not String.IsNullOrEmpty(playlistUrl) AndAlso Not String.IsNullOrEmpty(fileUrl) Then
            Dim playlist As PlaylistInfo = Library.Playlists.GetPlaylist(playlistUrl)
            If playlist Is Nothing Then Return False
            Select Case playlist.Format
                ' Nothing converts to False in a Boolean function, so radio playlists always
                ' report not found.
                Case PlaylistFormat.Radio : Return Nothing 'Not Supported
                Case PlaylistFormat.Smart : Return playlist.IsInList(FileManager.GetFile(fileUrl))
                Case Else
                    Dim lists As List(Of PlaylistInfo) = Library.Playlists.GetAssociatedPlaylists(FileManager.GetFile(fileUrl), False)
                    If lists IsNot Nothing Then
                        For i As Integer = lists.Count - 1 To 0 Step -1
                            If String.Compare(lists(i).Url, playlistUrl, StringComparison.OrdinalIgnoreCase) = 0 Then Return True
                        Next
                    End If
            End Select
        End If
        Return False
    End Function

    ''' <summary>
    ''' The index is reset first so that the first GetNextFile call advances it to 0. Any exception
    ''' from the lookup or GetFiles yields False.
    ''' </summary>
    Private Function Playlist_QueryFiles(playlistUrl As String) As Boolean
        Try
            Me.playlistFileIndex = -1
            If Not String.IsNullOrEmpty(playlistUrl) Then
                Dim playlist As PlaylistInfo = Library.Playlists.GetPlaylist(playlistUrl)
                If playlist IsNot Nothing Then
                    Me.playlistFiles = playlist.GetFiles(SortOrder.None)
                    Return True
                End If
            End If
        Catch
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Copies each file's URL into the ByRef array. On failure the array is left as the caller
    ''' passed it.
    ''' </summary>
    Private Function Playlist_QueryFilesEx(playlistUrl As String, ByRef files As String()) As Boolean
        Dim success As Boolean = Me.Playlist_QueryFiles(playlistUrl)
        If success Then
            ' An empty playlist gives ReDim files(-1), which is a zero-length array.
            ReDim files(Me.playlistFiles.Count - 1)
            For i As Integer = 0 To files.Length - 1
                files(i) = Me.playlistFiles(i).Url
            Next
        End If
        ' Clears the list whether or not the query succeeded, so this call fully ends the query.
        Me.playlistFiles = Nothing
        Return success
    End Function

    ''' <summary>
    ''' StringToHGlobalUni allocates unmanaged memory the caller must release with
    ''' Marshal.FreeHGlobal. A Nothing result marshals to IntPtr.Zero.
    ''' </summary>
    Private Function Playlist_QueryGetNextFile_Unmanaged() As IntPtr
        Return Marshal.StringToHGlobalUni(Playlist_QueryGetNextFile_Managed())
    End Function
    ''' <summary>
    ''' Each call advances the shared index. With two files, successive calls return file 0, then
    ''' file 1, then Nothing. The call that runs past the end also clears the list, and any later
    ''' call fails on the null list, is caught, and also returns Nothing.
    ''' </summary>
    Private Function Playlist_QueryGetNextFile_Managed() As String
        Try
            Me.playlistFileIndex += 1
            If Me.playlistFileIndex >= Me.playlistFiles.Count Then
                Me.playlistFiles = Nothing
            Else
                Return Me.playlistFiles(Me.playlistFileIndex).Url.ToString()
            End If
        Catch
        End Try
        Return Nothing
    End Function


    Private Function Playlist_QueryGetAllFiles_Unmanaged() As IntPtr
        Dim allFiles As String = Me.Playlist_QueryGetAllFiles_Managed()
        Return Marshal.StringToHGlobalUni(allFiles)
    End Function
    ''' <summary>
    ''' Appends a null character after every URL, so two files give "a\0b\0". Once marshalled with
    ''' its own terminator, the buffer ends in a double null. The 65536 capacity only presizes the
    ''' builder. With no prior query the null list throws, and the method returns Nothing.
    ''' </summary>
    Private Function Playlist_QueryGetAllFiles_Managed() As String
        Try
            Dim builder As New StringBuilder(65536)
            For i As Integer = 0 To Me.playlistFiles.Count - 1
                builder.Append(Me.playlistFiles(i).Url.ToString)
                builder.Append(ChrW(0))
            Next
            Me.playlistFiles = Nothing
            Return builder.ToString()
        Catch
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' File names are resolved to MediaFiles before the Invoke. Inside the Invoke the playlist is
    ''' created in Mbp format, made the now-playing list, and announced. The new playlist's Url is
    ''' captured from the lambda into the local variable.
    ''' </summary>
    Private Function Playlist_CreatePlaylist_Managed(folderName As String, playlistName As String, filenames() As String) As String
        Try
            Dim files As New List(Of MediaFile)
            For Each filename As String In filenames
                files.Add(FileManager.GetFile(CType(GetParsedUrlString(filename), Url)))
            Next
            Dim url As Url
            MusicBeeApplication.Invoke(
                Sub()
                    Dim playlist As PlaylistInfo = Library.Playlists.CreatePlaylist(PlaylistFormat.Mbp, folderName, playlistName, files)
                    url = playlist.Url
                    Library.Playlists.SetNowPlaying(playlist)
                    MusicBeeMain.OnNotifyPlaylistsAdded()
                    MusicBeeMain.OnNotifyContentInvalidated(New ContentLocation(ContentType.Playlist, PlaylistInfo.GetPlaylistTitle(playlist.Url)))
                End Sub)
            ' The path is returned only if the Url was set and the file exists on disk; otherwise
            ' the result is Nothing.
            If Not url.IsEmpty AndAlso Win32.NativeIO.File.Exists(url) Then Return url.ToString()
        Catch
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' The lookup runs outside the Try, so only failures from Delete or the notification turn into
    ''' False. The notification reuses the playlists-added event so the list is refreshed.
    ''' </summary>
    Private Function Playlist_DeletePlaylist_Managed(playlistUrl As String) As Boolean
        Dim playlist As PlaylistInfo = Library.Playlists.GetPlaylist(playlistUrl)
        If playlist IsNot Nothing Then
            Try
                playlist.Delete()
                MusicBeeApplication.Invoke(Sub() MusicBeeMain.OnNotifyPlaylistsAdded())
                Return True
            Catch
            End Try
        End If
        Return False
    End Function

    Private Sub ReloadAllPlaylistTabs()
        MusicBeeMain.OnNotifyContentInvalidated(New ContentLocation(ContentType.Playlist))
    End Sub

    ''' <summary>
    ''' Save replaces the whole playlist contents with the given files. Playlist_AddFiles_Managed
    ''' appends instead.
    ''' </summary>
    Private Function Playlist_SetFiles_Managed(playlistUrl As String, filenames() As String) As Boolean
        Dim playlist As PlaylistInfo = Library.Playlists.GetPlaylist(playlistUrl)
        If playlist IsNot Nothing Then
            Try
                Dim files As New List(Of MediaFile)
                For Each filename As String In filenames
                    files.Add(FileManager.GetFile(CType(GetParsedUrlString(filename), Url)))
                Next
                playlist.Save(files)
                MusicBeeApplication.Invoke(AddressOf Me.ReloadAllPlaylistTabs)
                Return True
            Catch
            End Try
        End If
        Return False
    End Function
    ''' <summary>
    ''' Same URL parsing as the other editors, but the lookup is inside the Try, so an invalid
    ''' playlist URL also yields False.
    ''' </summary>
    Private Function Playlist_AddFiles_Managed(playlistUrl As String, filenames() As String) As Boolean
        Try
            Dim playlist As PlaylistInfo = Library.Playlists.GetPlaylist(playlistUrl)
            If playlist IsNot Nothing Then
                Dim files As New List(Of MediaFile)
                For Each filename As String In filenames
                    files.Add(FileManager.GetFile(CType(GetParsedUrlString(filename), Url)))
                Next
                playlist.AddFiles(files)
                MusicBeeApplication.Invoke(AddressOf Me.ReloadAllPlaylistTabs)
                Return True
            End If
        Catch
        End Try
        Return False
    End Function
    ''' <summary>
    ''' The index is not range-checked here; an out-of-range error from RemoveAt is caught and
    ''' returned as False.
    ''' </summary>
    Private Function Playlist_RemoveAt(playlistUrl As String, index As Integer) As Boolean
        Try
            Dim playlist As PlaylistInfo = Library.Playlists.GetPlaylist(playlistUrl)
            If playlist IsNot Nothing Then
                playlist.RemoveAt(index)
                MusicBeeApplication.Invoke(AddressOf Me.ReloadAllPlaylistTabs)
                Return True
            End If
        Catch
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Every index must lie in 0 to Count-1 before anything is saved. With 5 files, a toIndex of 5
    ''' or a fromIndex of -1 returns False and leaves the playlist unchanged. The reordered list
    ''' from PlaylistHelper.MoveFiles is saved over the original.
    ''' </summary>
    Private Function Playlist_MoveFiles(playlistUrl As String, fromIndices() As Integer, toIndex As Integer) As Boolean
        Try
            Dim playlist As PlaylistInfo = Library.Playlists.GetPlaylist(playlistUrl)
            If playlist IsNot Nothing Then
                Dim files As List(Of MediaFile) = playlist.GetFiles(SortOrder.None)
                If toIndex >= 0 AndAlso toIndex < files.Count Then
                    For i As Integer = 0 To fromIndices.Length - 1
                        If fromIndices(i) < 0 OrElse fromIndices(i) >= files.Count Then Return False
                    Next
                    playlist.Save(PlaylistHelper.MoveFiles(files, fromIndices, toIndex, -1))
                    MusicBeeApplication.Invoke(AddressOf Me.ReloadAllPlaylistTabs)
                    Return True
                End If
            End If
        Catch
        End Try
        Return False
    End Function
    ''' <summary>
    ''' The files are read and played inside the Invoke, then the Now Playing view is invalidated
    ''' using its localised label. True only means the call was dispatched without an exception.
    ''' </summary>
    Private Function Playlist_PlayNow(playlistUrl As String) As Boolean
        Try
            Dim playlist As PlaylistInfo = Library.Playlists.GetPlaylist(playlistUrl)
            If playlist IsNot Nothing Then
                MusicBeeApplication.Invoke(Sub()
                                               PlayManager.PlayFilesNow(playlist.GetFiles(SortOrder.None), Nothing)
                                               MusicBeeMain.OnNotifyContentInvalidated(New ContentLocation(Localisation.GetTranslation("Lbl.NowPlaying", "Now Playing")))
                                           End Sub)
                Return True
            End If
        Catch
        End Try
        Return False
    End Function
#End Region

#Region "V13 Pending File"

    ''' <summary>
    ''' Returns Nothing when no pending file is set.
    ''' </summary>
    Private Function Pending_GetFileUrl() As String
        If Me.pendingFile Is Nothing Then Return Nothing
        Return Me.pendingFile.Url.ToString()
    End Function
    ''' <summary>
    ''' The field code is passed unchanged to File_GetTag for the pending file.
    ''' </summary>
    Private Function Pending_GetFileTag([field] As Integer) As String
        If Me.pendingFile Is Nothing Then Return Nothing
        Return Me.File_GetTag(Me.pendingFile, [field])
    End Function
#End Region

#Region "Delegated events from FilesToSync"

    ''' <summary>
    ''' Each Sync_ method forwards to the matching start or end handler and passes back its result
    ''' unchanged.
    ''' </summary>
    Private Function Sync_FileStart(filename As String) As String
        Return Me.startFileSynchronisation(filename)
    End Function

    Private Sub Sync_FileEnd(filename As String, success As Boolean, errorMessage As String)
        Me.endFileSynchronisation(filename, success, errorMessage)
    End Sub

    Private Function Sync_FileDeleteStart(filename As String) As String
        Return Me.startFileDelete(filename)
    End Function

    Private Sub Sync_FileDeleteEnd(filename As String, success As Boolean, errorMessage As String)
        Me.endFileDelete(filename, success, errorMessage)
    End Sub

#End Region

    Private Function GetParsedUrlString(url As String) As String
        Dim parsed As Uri = Nothing
        If Not String.IsNullOrEmpty(url) AndAlso Uri.TryCreate(url, UriKind.Absolute, parsed) AndAlso parsed.Scheme = "file" Then
            Return Win32.NativeIO.FromSystemPath(parsed.LocalPath)
        End If
        Return url
    End Function

    ''' <summary>
    ''' Returns the plugin's Name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.Name
    End Function

#Region "iPod Integration V2"

    ''' <summary>
    ''' Sequential layout marshals the fields in declaration order, so inserting, removing or
    ''' reordering any field shifts every field after it.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Class DeviceProperties

        Private version As Integer 'must always be first field
        Public DeviceName As String
        Public DeviceIcon As Bitmap
        Public Manufacturer As String
        Public Model As String
        Public FirmwareVersion As String
        Public BatteryLevel As Integer
        Public FreeSpace, TotalSpace As ULong
        Public ShowCategoryNodes As Boolean
        Public AudiobooksSupported As Boolean
        Public PodcastsSupported As Boolean
        Public VideoSupported As Boolean
        Public OrganisedFoldersSupported As Boolean
        Public SyncExternalArtwork As Boolean
        Public SyncAllowFileRemoval As Boolean
        Public SyncAllowRating2Way As Boolean
        Public SyncAllowPlayCount2Way As Boolean
        ''' <summary>
        ''' Private bit flags of synchronisation formats, exposed only as the SupportedAudioFormats
        ''' list.
        ''' </summary>
        Private supportedFormatsFlag As SynchronisationSupportedFormats
        ''' <summary>
        ''' Declared after the flags field and must stay there, since its marshalled offset depends
        ''' on that order.
        ''' </summary>
        Public SyncAllowPlaylists2Way As Boolean

        ''' <summary>
        ''' Builds a new list on each read, in a fixed codec order. For example, flags Mp3 Or Flac
        ''' give [Mp3, Flac], and no flags give an empty list. Each test relies on a nonzero And
        ''' result converting to True.
        ''' </summary>
        Public ReadOnly Property SupportedAudioFormats As List(Of FileCodec)
            Get
                Dim list As New List(Of FileCodec)
                If Me.supportedFormatsFlag And SynchronisationSupportedFormats.Mp3 Then list.Add(FileCodec.Mp3)
                If Me.supportedFormatsFlag And SynchronisationSupportedFormats.Aac Then list.Add(FileCodec.Aac)
                If Me.supportedFormatsFlag And SynchronisationSupportedFormats.Wma Then list.Add(FileCodec.Wma)
                If Me.supportedFormatsFlag And SynchronisationSupportedFormats.MusePack Then list.Add(FileCodec.Mpc)
                If Me.supportedFormatsFlag And SynchronisationSupportedFormats.Ogg Then list.Add(FileCodec.Ogg)
                If Me.supportedFormatsFlag And SynchronisationSupportedFormats.Opus Then list.Add(FileCodec.Opus)
                If Me.supportedFormatsFlag And SynchronisationSupportedFormats.Flac Then list.Add(FileCodec.Flac)
                If Me.supportedFormatsFlag And SynchronisationSupportedFormats.Alac Then list.Add(FileCodec.Alac)
                If Me.supportedFormatsFlag And SynchronisationSupportedFormats.Tak Then list.Add(FileCodec.Tak)
                Return list
            End Get
        End Property
    End Class

#End Region

End Class
