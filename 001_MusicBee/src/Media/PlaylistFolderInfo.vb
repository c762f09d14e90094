' Builds a tree of playlist folders and the playlists inside them. For the library (no device id),
' the second constructor scans one disk folder. It recurses into each sub-folder through the same
' constructor, so the whole tree is read when the root is built. Files are typed by extension as
' smart, radio or plain playlists, and anything else is skipped. Both lists are then sorted with
' the nested comparers. For a device, playlists come from its storage object and no sub-folders
' are collected.
Imports System.IO


Namespace Media
    Friend Class PlaylistFolderInfo

        ''' <summary>
        ''' If the device has no sync-to-playlist folder, Path falls back to the root folder and
        ''' Playlists stays empty. Otherwise the sync folder's playlists are loaded. Folders is
        ''' never filled by this constructor.
        ''' </summary>
        Public Sub New(ByVal deviceId As String)
            Dim deviceStorage As Storage = StorageManager.GetStorageByDeviceId(deviceId)
            Me.DeviceId = deviceId
            If deviceStorage.SyncToPlaylistFolderPath.IsEmpty Then
                Path = deviceStorage.RootFolderPath
            Else
                Path = deviceStorage.SyncToPlaylistFolderPath
                Playlists.AddRange(deviceStorage.GetPlaylists(Path))
            End If
        End Sub

        Public Sub New(ByVal deviceId As String, ByVal path As FolderLocation)
            Me.DeviceId = deviceId
            Me.Path = path

            If deviceId Is Nothing Then
                Try
                    Dim playlistFileExtension = Library.Playlists.LibraryFilenameExtension
                    For Each fileSystemInfo As DirectoryFileInfo In Win32.NativeIO.Directory.EnumerateFileSystemInfos(path, Nothing, Win32.DirectorySearchOption.TopDirectoryOnly, False)
                        If (fileSystemInfo.Attributes And FileAttributes.Directory) = FileAttributes.Directory Then
                            ' The child gets the same Nothing device id, so it scans its own
                            ' folder in turn, and the cost of building the root grows with the
                            ' whole folder tree.
                            Folders.Add(New PlaylistFolderInfo(deviceId, CType(fileSystemInfo.Url, FolderLocation)))
                        Else
                            Dim playlistUrl = fileSystemInfo.Url
                            ' A file whose entire name is .xautopf is skipped here; the extension
                            ' test below would otherwise turn it into a smart playlist.
                            If String.Compare(playlistUrl.Filename, ".xautopf", StringComparison.OrdinalIgnoreCase) = 0 Then
                                Continue For
                            End If

                            Dim playlist As PlaylistInfo
                            If String.Compare(playlistUrl.FilenameExtension, ".xautopf", StringComparison.OrdinalIgnoreCase) = 0 Then
                                playlist = New SmartPlaylist(playlistUrl)
                            ElseIf String.Compare(playlistUrl.FilenameExtension, ".xradiopf", StringComparison.OrdinalIgnoreCase) = 0 Then
                                playlist = New RadioPlaylist(playlistUrl)
                            ElseIf String.Compare(playlistUrl.FilenameExtension, playlistFileExtension, StringComparison.OrdinalIgnoreCase) = 0 Then
                                playlist = New PlaylistInfo(New ContentLocation(ContentType.Playlist, playlistUrl))
                            Else
                                Continue For
                            End If

                            Playlists.Add(playlist)
                        End If
                    Next
                    Folders.Sort(New PlaylistFolderInfoComparer)
                    Playlists.Sort(New PlaylistInfoComparer)
                Catch ex As Exception
                End Try
            Else
                ' Device folders take playlists only from the storage object, with no sub-folders
                ' and no sorting applied here.
                Playlists.AddRange(StorageManager.GetStorageByDeviceId(deviceId).GetPlaylists(path))
            End If
        End Sub

        Public ReadOnly DeviceId As String
        Public Path As FolderLocation

        Public NotOverridable Overrides Function ToString() As String
            Return CType(Path(Library.Playlists.RootFolderPath), String)
        End Function

        Public ReadOnly Folders As New List(Of PlaylistFolderInfo)
        Public ReadOnly Playlists As New List(Of PlaylistInfo)

        Private NotInheritable Class PlaylistFolderInfoComparer
            Inherits Comparer(Of PlaylistFolderInfo)

            Public Overrides Function Compare(ByVal folder1 As PlaylistFolderInfo, ByVal folder2 As PlaylistFolderInfo) As Integer
                ' StrCmpLogicalW compares runs of digits as numbers, so a folder named "Mix 2"
                ' sorts before "Mix 10".
                Return Win32.StrCmpLogicalW(folder1.Path.Name, folder2.Path.Name)
            End Function
        End Class

        Private NotInheritable Class PlaylistInfoComparer
            Inherits Comparer(Of PlaylistInfo)

            Public Overrides Function Compare(ByVal playlist1 As PlaylistInfo, ByVal playlist2 As PlaylistInfo) As Integer
                ' Unless playlists are grouped by name, a type rank orders smart playlists first,
                ' radio second and all others third. The ranks are one-character strings, so "1" <
                ' "2" < "3" holds as a string comparison.
                If Not MusicBee.Settings.PanelConfiguration.Navigator.GroupPlaylistsByName Then
                    Dim typeRank1 = If(TypeOf (playlist1) Is SmartPlaylist, "1", If(TypeOf (playlist1) Is RadioPlaylist, "2", "3"))
                    Dim typeRank2 = If(TypeOf (playlist2) Is SmartPlaylist, "1", If(TypeOf (playlist2) Is RadioPlaylist, "2", "3"))
                    If typeRank1 < typeRank2 Then
                        Return -1
                    ElseIf typeRank1 > typeRank2 Then
                        Return 1
                    End If
                End If
                ' Equal ranks, or grouped mode, fall through to a natural order on the file name
                ' without its extension.
                Return Win32.StrCmpLogicalW(playlist1.Url.FilenameWithoutExtension, playlist2.Url.FilenameWithoutExtension)
            End Function
        End Class

    End Class
End Namespace
