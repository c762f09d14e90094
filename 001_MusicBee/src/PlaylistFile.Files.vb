' Reads and writes playlists in a binary format with a settings header and in M3U, XSPF, ASX, PLS
' and WPL, and exposes the playlist's view settings and track list to the rest of the program.
' Construction records only the path, the format and any device binding. The binary header is read
' lazily by EnsureLoaded the first time a setting getter or setter runs, and once _isLoaded is
' set, later reads no longer copy header values over the in-memory fields. ReadTracks dispatches
' on Format to a per-format reader, and most readers collect paths and hand them to AddTracks.
' Every edit (append, remove, reorder, remap, root change, format change, refresh or export path
' change) rereads the list, changes it and passes it to Save. Save writes a .tmp file under the
' shared FileLock, or hands device lists to DeviceRegistry.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports MusicBee.Media

Partial Friend Class PlaylistFile
    Inherits MediaNode2

#Region "Member Variables"
    ''' <summary>
    ''' Selects the reader in ReadTracks and the writer in Save; apart from the constructors, only
    ''' ChangeFormat reassigns it here.
    ''' </summary>
    Public Format As PlaylistFormat
    Public LoadedPath As FilePath2
    Public SavedPath As FilePath2
    ''' <summary>
    ''' Set to True here only by the constructor that receives an initial track list.
    ''' </summary>
    Public IsNewPlaylist As Boolean = False
    Public BasePath As FilePath2
    ''' <summary>
    ''' Filled from the optional trailing block of a version 5 binary file and written back by
    ''' WriteBinary; it is Nothing when that block is absent or its flag is zero.
    ''' </summary>
    Public SyncInfo As SubscriptionDraft
    ''' <summary>
    ''' When True, a full binary read skips the batch rescan of track paths that
    ''' TrackLibrary.TryGetTrack did not find.
    ''' </summary>
    Public SkipPathMapping As Boolean = False
    ''' <summary>
    ''' Loaded from part 6 of the binary header string; SetRefreshSetting saves at once when the
    ''' value changes.
    ''' </summary>
    Protected RefreshSetting As TriState = TriState.UseDefault
    Private _artworkPath As FilePath2
    ''' <summary>
    ''' Lazily loaded cache of the image at _artworkPath; SetArtworkPath disposes it whenever the
    ''' path changes, so the next GetArtwork reloads it.
    ''' </summary>
    Private _artworkBitmap As Bitmap
    Protected Layout As ContentLayoutKey = New ContentLayoutKey(MusicBee.ContentLayout.Details)
    Protected GroupBy As AlbumSortKey = AlbumSortKey.Album
    ''' <summary>
    ''' Set only by a constructor. An export copy formats paths through FormatExportPath, is never
    ''' treated by Save as lying under AppState.AppHost.hxn, and skips TrackLibrary.SaveMetadata for
    ''' unavailable tracks.
    ''' </summary>
    Private ReadOnly _isExportCopy As Boolean = False
    ''' <summary>
    ''' Guards the header-backed fields: once True, ReadBinary stops copying header values into
    ''' them, so changes made through the setters survive later full reads.
    ''' </summary>
    Private _isLoaded As Boolean = False
    Private _isReadOnly As Boolean = False
    ''' <summary>
    ''' _readOnlyRequested is the read-only wish stored in the binary header, and _isReadOnly tracks
    ''' whether the attribute is applied. SetReadOnly changes both and the file, SetReadOnlyFlag
    ''' changes only the two fields, and ApplyReadOnly turns the stored wish into the file
    ''' attribute.
    ''' </summary>
    Private _readOnlyRequested As Boolean = False
    Protected HighlightColor As Color = Color.Empty
    Protected KeepBackup As Boolean = False
    Protected Title As String = ""
    ''' <summary>
    ''' Nothing means no column groups. WriteBinary stores that as a count of -1 and ReadBinary maps
    ''' -1 back to Nothing, while an empty list round-trips as a count of 0.
    ''' </summary>
    Protected Groups As List(Of KeyValuePair(Of String, List(Of ColumnDefinition))) = Nothing
    ''' <summary>
    ''' Uses the same -1-for-Nothing convention as Groups in the binary file.
    ''' </summary>
    Protected SortColumns As SortColumn() = Nothing
    Protected SortMode As SortMode = SortMode.None
    Protected MainTag As TagCode = TagCode.None
    Protected IsDirty As Boolean
    Protected IsHidden As Boolean
    Protected ExportPath As FilePath2
    ''' <summary>
    ''' Track count from the last binary read or write; ReadBinary uses it as the loop bound for the
    ''' track records that follow the header.
    ''' </summary>
    Private _trackCount As Integer = 0
    Private _isPinned As Boolean
    Private _isLocked As Boolean
    Private _secondaryTag As TagCode

    ''' <summary>
    ''' Maps ASX param names to tag codes in both directions: ReadAsxTracks looks names up through
    ''' TagReader.MediaCatalog.gik and WriteAsx builds its params through TagReader.MediaCatalog.gil
    ''' with the same table. Guest Artist, Performer and Remixer all map to TagCode.ArtistPeople.
    ''' </summary>
    Private Shared ReadOnly AsxTagKeys As TagKey() = New TagKey() {
        New TagKey("Artist", TagCode.Artist),
        New TagKey("Guest Artist", TagCode.ArtistPeople),
        New TagKey("Performer", TagCode.ArtistPeople),
        New TagKey("Remixer", TagCode.ArtistPeople),
        New TagKey("WM/AlbumTitle", TagCode.Album),
        New TagKey("WM/AlbumArtist", TagCode.AlbumArtistTagged),
        New TagKey("Album Rating", TagCode.RatingAlbum),
        New TagKey("WM/Year", TagCode.Year),
        New TagKey("WM/TrackNumber", TagCode.TrackNo),
        New TagKey("WM/PartOfSet", TagCode.DiscNo),
        New TagKey("WM/Genre", TagCode.Genre),
        New TagKey("WM/ContentGroupDescription", TagCode.Grouping),
        New TagKey("Description", TagCode.Comment),
        New TagKey("WM/Composer", TagCode.Composer),
        New TagKey("WM/Conductor", TagCode.Conductor),
        New TagKey("WM/BeatsPerMinute", TagCode.BeatsPerMin),
        New TagKey("CompilationFlag", TagCode.CompilationFlag),
        New TagKey("Encoder", TagCode.Encoder),
        New TagKey("Keywords", TagCode.Keywords),
        New TagKey("Love Rating", TagCode.RatingLoveBan),
        New TagKey("WM/Writer", TagCode.Lyricist),
        New TagKey("Lyrics", TagCode.Lyrics),
        New TagKey("Work", TagCode.Work),
        New TagKey("MovementName", TagCode.MovementName),
        New TagKey("MovementNo", TagCode.MovementNo),
        New TagKey("MovementCount", TagCode.MovementCount),
        New TagKey("ShowMovement", TagCode.ShowMovement),
        New TagKey("WM/Mood", TagCode.Mood),
        New TagKey("Occasion", TagCode.Occasion),
        New TagKey("Publisher", TagCode.Publisher),
        New TagKey("Quality", TagCode.Quality),
        New TagKey("Rating", TagCode.Rating),
        New TagKey("Tempo", TagCode.Tempo)}

    ''' <summary>
    ''' Shared by all instances, so binary header loads, track reads and saves of every PlaylistFile
    ''' in the process are serialized against each other, not just those of one file.
    ''' </summary>
    Private Shared ReadOnly FileLock As Object = New Object()
#End Region

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Format comes from TagReader.gfu on the path. For any non-binary format the registry device
    ''' for the path is checked; when its afps flag is set the view key is bound to the device id. A
    ''' plain M3u format is then narrowed to the device's configured M3U variant, but only if that
    ''' setting is M3uAnsi, M3uExtended or M3u8.
    ''' </summary>
    Public Sub New(ByVal playlistPath As FilePath2)
        Location = New ViewKey(PlaylistKind.Playlist, playlistPath)
        _displayName = playlistPath.GetNameWithoutExtension()
        Format = TagReader.gfu(playlistPath)
        If Format <> PlaylistFormat.Mbp Then
            Dim device As SyncDevice = DeviceRegistry.GetItemForPath(playlistPath)
            If device.afps Then
                Location.Key = device._deviceId
                If Format = PlaylistFormat.M3u AndAlso device._syncOptions IsNot Nothing Then
                    Select Case device._syncOptions.abmg
                        Case PlaylistFormat.M3uAnsi, PlaylistFormat.M3uExtended, PlaylistFormat.M3u8
                            Format = device._syncOptions.abmg
                    End Select
                End If
            End If
        End If
        Mode = ItemType.Playlist
    End Sub

    ''' <summary>
    ''' For a view that already carries a key, the device settings come from GetSettings instead of
    ''' a registry lookup. An M3u file takes the device's M3U variant as in the path constructor,
    ''' and a format that TagReader.gfu reports as Unknown becomes DeviceList, which sends
    ''' ReadTracks and Save to DeviceRegistry.
    ''' </summary>
    Public Sub New(ByVal view As ViewKey)
        Location = view
        _displayName = GetPath().GetNameWithoutExtension()
        Format = TagReader.gfu(GetPath())
        If view.Key IsNot Nothing Then
            If Format = PlaylistFormat.M3u AndAlso GetSettings()._syncOptions IsNot Nothing Then
                Select Case GetSettings()._syncOptions.abmg
                    Case PlaylistFormat.M3uAnsi, PlaylistFormat.M3uExtended, PlaylistFormat.M3u8
                        Format = GetSettings()._syncOptions.abmg
                End Select
            ElseIf Format = PlaylistFormat.Unknown Then
                Format = PlaylistFormat.DeviceList
            End If
        End If
        Mode = ItemType.Playlist
    End Sub

    ''' <summary>
    ''' The caller dictates the format, so no M3U narrowing happens; only the device-key binding is
    ''' repeated. SaveBackup uses this overload with isExportCopy set to True.
    ''' </summary>
    Public Sub New(ByVal playlistPath As FilePath2, ByVal playlistFormat As PlaylistFormat, Optional ByVal isExportCopy As Boolean = False)
        Location = New ViewKey(PlaylistKind.Playlist, playlistPath)
        If playlistFormat <> PlaylistFormat.Mbp Then
            Dim device As SyncDevice = DeviceRegistry.GetItemForPath(playlistPath)
            If device.afps Then
                Location.Key = device._deviceId
            End If
        End If
        _displayName = playlistPath.GetNameWithoutExtension()
        Format = playlistFormat
        _isExportCopy = isExportCopy
        Mode = ItemType.Playlist
    End Sub

    ''' <summary>
    ''' Takes the view and the format exactly as given, with no device lookup at all.
    ''' </summary>
    Public Sub New(ByVal view As ViewKey, ByVal playlistFormat As PlaylistFormat)
        Location = view
        _displayName = view.Source.GetNameWithoutExtension()
        Format = playlistFormat
        Mode = ItemType.Playlist
    End Sub

    ''' <summary>
    ''' Marks the instance new and already loaded, so EnsureLoaded never tries to read a header for
    ''' it; the initial tracks are passed to AppState.AppHost.hyv.
    ''' </summary>
    Public Sub New(ByVal playlistPath As FilePath2, ByVal playlistFormat As PlaylistFormat, ByVal tracks As List(Of MediaFile))
        IsNewPlaylist = True
        Location = New ViewKey(PlaylistKind.Playlist, playlistPath)
        If playlistFormat <> PlaylistFormat.Mbp Then
            Dim device As SyncDevice = DeviceRegistry.GetItemForPath(playlistPath)
            If device.afps Then
                Location.Key = device._deviceId
            End If
        End If
        _displayName = Location.Source.GetNameWithoutExtension()
        Format = playlistFormat
        AppState.AppHost.hyv(Me, tracks)
        _isLoaded = True
        Mode = ItemType.Playlist
    End Sub

    ''' <summary>
    ''' Lets a caller that filled the settings itself stop a later EnsureLoaded from reading the
    ''' header over them.
    ''' </summary>
    Public Sub MarkLoaded()
        _isLoaded = True
    End Sub

    ''' <summary>
    ''' Returns the instance that AppState.AppHost.hzi already holds for the path when there is one,
    ''' so callers share it. Otherwise TagReader.gfl and then TagReader.gfm are tried in that order
    ''' to pick SmartPlaylist2 or SmartPlaylist, with a plain PlaylistFile as the fallback.
    ''' </summary>
    Public Shared Function Create(ByVal playlistPath As FilePath2) As PlaylistFile
        Dim result As PlaylistFile
        Dim existing As PlaylistFile = AppState.AppHost.hzi(playlistPath)
        If existing IsNot Nothing Then
            result = existing
        ElseIf TagReader.gfl(playlistPath) Then
            result = New SmartPlaylist2(playlistPath)
        ElseIf TagReader.gfm(playlistPath) Then
            result = New SmartPlaylist(playlistPath)
        Else
            result = New PlaylistFile(playlistPath)
        End If
        Return result
    End Function

    ''' <summary>
    ''' A keyed view always gets a new PlaylistFile built from the view; only an unkeyed view goes
    ''' through the path-based lookup that can reuse an existing instance.
    ''' </summary>
    Public Shared Function Create(ByVal view As ViewKey) As PlaylistFile
        If view.Key IsNot Nothing Then
            Return New PlaylistFile(view)
        End If
        Return Create(view.Source)
    End Function

    Public Overridable Function GetRefreshSetting() As TriState
        EnsureLoaded()
        Return RefreshSetting
    End Function

    ''' <summary>
    ''' Saving only on change avoids a needless full rewrite, because Save() rereads the entire
    ''' track list before writing it back.
    ''' </summary>
    Public Overridable Sub SetRefreshSetting(ByVal value As TriState)
        EnsureLoaded()
        If value <> RefreshSetting Then
            RefreshSetting = value
            Save()
        End If
    End Sub

    Public Function GetArtworkPath() As FilePath2
        Return _artworkPath
    End Function

    Public Sub SetArtworkPath(ByVal value As FilePath2)
        ' Comparing before disposing means that setting the same path again keeps the cached
        ' bitmap.
        If value <> _artworkPath Then
            If _artworkBitmap IsNot Nothing Then
                _artworkBitmap.Dispose()
                _artworkBitmap = Nothing
            End If
            _artworkPath = value
        End If
    End Sub

    ''' <summary>
    ''' An empty path yields Nothing without touching the disk. Otherwise the file bytes are read
    ''' through FileService.yql and decoded by ImageLoader.ezo into a square DisplayScale.BaseUnit
    ''' on each side, and the result is kept until SetArtworkPath changes the path.
    ''' </summary>
    Public Function GetArtwork() As Bitmap
        If _artworkPath.IsEmpty() Then
            Return Nothing
        End If
        If _artworkBitmap Is Nothing Then
            _artworkBitmap = ImageLoader.ezo(New ByteBuffer(FileServices.FileServices.FileService.yql(_artworkPath)), New Size(DisplayScale.BaseUnit, DisplayScale.BaseUnit))
        End If
        Return _artworkBitmap
    End Function

    Public Overrides Function GetLabel() As String
        ' When GetSettings reports afps, the label is the display name resolved under the device's
        ' _rootFolder rather than the bare name.
        If Not GetSettings().afps Then
            Return GetDisplayName()
        End If
        Return CStr(TempFiles.ResolveFile(GetSettings()._rootFolder, GetDisplayName()))
    End Function

    Public Overrides Function GetDisplayName() As String
        Return _displayName
    End Function

    ''' <summary>
    ''' Renames in memory only: the display name changes, and the file name of Location.Source is
    ''' replaced while its extension is kept, so "Old.m3u" with the value "New" becomes "New.m3u".
    ''' Nothing on disk is renamed here.
    ''' </summary>
    Public Overrides Sub __nfea56110e4032ae24d9a3db4(ByVal value As String)
        _displayName = value
        Location.Source.SetFileName(value & Location.Source.GetExtension())
    End Sub

    Public Overridable Function IsGenerated() As Boolean
        Return False
    End Function

    Public Function IsMarkedReadOnly() As Boolean
        Return _isReadOnly
    End Function

    ''' <summary>
    ''' Does nothing for remote playlists or when the value is unchanged. The attribute goes
    ''' straight onto the file, so this takes effect without a save, and the requested flag is also
    ''' set, so the next binary save stores the wish.
    ''' </summary>
    Public Sub SetReadOnly(ByVal value As Boolean)
        If value <> _isReadOnly AndAlso Not IsRemote() Then
            _readOnlyRequested = value
            _isReadOnly = value
            FileServices.FileServices.FileService.ypx(GetPath(), If(value, FileAttributes.ReadOnly, FileAttributes.Normal), True)
        End If
    End Sub

    ''' <summary>
    ''' Changes only the in-memory state; the file attribute stays as it is until ApplyReadOnly
    ''' runs, or until a Save finds IsMarkedReadOnly True and sets it after writing.
    ''' </summary>
    Public Sub SetReadOnlyFlag(ByVal value As Boolean)
        _readOnlyRequested = value
        _isReadOnly = value
    End Sub

    ''' <summary>
    ''' EnsureLoaded must run first because _readOnlyRequested comes from the binary header. Only a
    ''' True request is applied; a False request leaves an existing attribute alone. Any exception
    ''' from loading or from setting the attribute is caught and leaves _isReadOnly as it was.
    ''' </summary>
    Public Sub ApplyReadOnly()
        If Not IsRemote() Then
            Try
                EnsureLoaded()
                If _readOnlyRequested Then
                    FileServices.FileServices.FileService.ypx(GetPath(), FileAttributes.ReadOnly, True)
                    _isReadOnly = True
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    Public Overridable Function HasGroupedTracks() As Boolean
        ' Grouping is tied to the binary format, the only one whose header stores Groups; every
        ' other format returns False even if Groups was set in memory.
        Return Format = PlaylistFormat.Mbp AndAlso GetGroups() IsNot Nothing
    End Function

    Public Overridable Function CanGroupTracks() As Boolean
        Return HasGroupedTracks()
    End Function

    Public Overridable Function GetGroups() As List(Of KeyValuePair(Of String, List(Of ColumnDefinition)))
        EnsureLoaded()
        Return Groups
    End Function

    Public Overridable Sub SetGroups(ByVal value As List(Of KeyValuePair(Of String, List(Of ColumnDefinition))))
        EnsureLoaded()
        Groups = value
    End Sub

    ''' <summary>
    ''' A linear search with the = string operator; the first group with a matching key wins, and
    ''' Nothing means the name was not found or there are no groups.
    ''' </summary>
    Public Function FindGroup(ByVal groupName As String) As List(Of ColumnDefinition)
        If GetGroups() IsNot Nothing Then
            For Each group As KeyValuePair(Of String, List(Of ColumnDefinition)) In GetGroups()
                If group.Key = groupName Then
                    Return group.Value
                End If
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Each header-backed getter and setter calls EnsureLoaded first, so a setter's value is not
    ''' later replaced by a first header read. None of these setters save; the change is persisted
    ''' only by the next Save.
    ''' </summary>
    Public Overridable Function GetSortMode() As SortMode
        EnsureLoaded()
        Return SortMode
    End Function

    Public Overridable Sub SetSortMode(ByVal value As SortMode)
        EnsureLoaded()
        SortMode = value
    End Sub

    Public Overridable Function GetSortColumns() As SortColumn()
        EnsureLoaded()
        Return SortColumns
    End Function

    Public Overridable Sub SetSortColumns(ByVal value As SortColumn())
        EnsureLoaded()
        SortColumns = value
    End Sub

    Public Overridable Function GetMainTag() As TagCode
        EnsureLoaded()
        Return MainTag
    End Function

    Public Overridable Sub SetMainTag(ByVal value As TagCode)
        EnsureLoaded()
        MainTag = value
    End Sub

    ''' <summary>
    ''' Pinned, locked and secondary-tag state are kept in memory only and are not part of the
    ''' binary header, so these accessors skip EnsureLoaded.
    ''' </summary>
    Public Overridable Function GetIsPinned() As Boolean
        Return _isPinned
    End Function

    Public Overridable Sub SetIsPinned(ByVal value As Boolean)
        _isPinned = value
    End Sub

    Public Overridable Function GetIsLocked() As Boolean
        Return _isLocked
    End Function

    Public Overridable Sub SetIsLocked(ByVal value As Boolean)
        _isLocked = value
    End Sub

    Public Overridable Function GetSecondaryTag() As TagCode
        Return _secondaryTag
    End Function

    Public Overridable Sub SetSecondaryTag(ByVal value As TagCode)
        _secondaryTag = value
    End Sub

    Public Overridable Function GetIsHidden() As Boolean
        EnsureLoaded()
        Return IsHidden
    End Function

    Public Overridable Sub SetIsHidden(ByVal value As Boolean)
        EnsureLoaded()
        IsHidden = value
    End Sub

    Public Overridable Function GetLayout() As ContentLayoutKey
        EnsureLoaded()
        Return Layout
    End Function

    Public Overridable Sub SetLayout(ByVal value As ContentLayoutKey)
        EnsureLoaded()
        Layout = value
    End Sub

    Public Overridable Function GetGroupBy() As AlbumSortKey
        EnsureLoaded()
        Return GroupBy
    End Function

    Public Overridable Sub SetGroupBy(ByVal value As AlbumSortKey)
        EnsureLoaded()
        GroupBy = value
    End Sub

    Public Overridable Function GetHighlightColor() As Color
        EnsureLoaded()
        Return HighlightColor
    End Function

    Public Overridable Sub SetHighlightColor(ByVal value As Color)
        EnsureLoaded()
        HighlightColor = value
    End Sub

    Public Overridable Function GetTitle() As String
        EnsureLoaded()
        Return Title
    End Function

    Public Overridable Sub SetTitle(ByVal value As String)
        EnsureLoaded()
        Title = value
    End Sub

    ''' <summary>
    ''' Base playlists report False. An override that returns True makes SetReadOnly and
    ''' ApplyReadOnly do nothing.
    ''' </summary>
    Public Overridable Function IsRemote() As Boolean
        Return False
    End Function

    Public Overridable Function GetKeepBackup() As Boolean
        EnsureLoaded()
        Return KeepBackup
    End Function

    Public Overridable Sub SetKeepBackup(ByVal value As Boolean)
        EnsureLoaded()
        KeepBackup = value
    End Sub

    Public Overridable Function GetExportPath() As FilePath2
        EnsureLoaded()
        Return ExportPath
    End Function

    ''' <summary>
    ''' Like SetRefreshSetting, a changed export path is persisted at once through Save; the path is
    ''' stored as part 7 of the binary header string.
    ''' </summary>
    Public Overridable Sub SetExportPath(ByVal value As FilePath2)
        EnsureLoaded()
        If value <> ExportPath Then
            ExportPath = value
            Save()
        End If
    End Sub

    ''' <summary>
    ''' Strips the extension from the path relative to AppState.AppHost.hxn. For example,
    ''' "Rock\Best.m3u" gives "Rock\Best". With no dot the whole relative path is returned.
    ''' "Rock\.m3u", whose dot directly follows a backslash, gives "Rock" because the separator is
    ''' dropped too. A dot at index 0 gives an empty string.
    ''' </summary>
    Public Shared Function GetPlaylistName(ByVal playlistPath As FilePath2) As String
        Dim relativePath As FilePath2 = playlistPath.GetRelativeTo(AppState.AppHost.hxn)
        Dim dotIndex As Integer = relativePath.GetRaw().LastIndexOf("."c)
        If dotIndex = -1 Then
            Return relativePath.GetRaw()
        ElseIf dotIndex = 0 OrElse relativePath.GetRaw()(dotIndex - 1) <> "\"c Then
            Return relativePath.GetRaw().Substring(0, dotIndex)
        Else
            Return relativePath.GetRaw().Substring(0, dotIndex - 1)
        End If
    End Function

    ''' <summary>
    ''' Sealed, so every subclass shows the same relative, extensionless name produced by
    ''' GetPlaylistName.
    ''' </summary>
    Public NotOverridable Overrides Function ToString() As String
        Return GetPlaylistName(Location.Source)
    End Function

    Public Overrides Sub Rename(ByVal newName As String)
        ' The new file name keeps the current extension and sits in the same parent folder; the
        ' rename itself is delegated to AppState.AppHost.hyy.
        AppState.AppHost.hyy(Me, TempFiles.ResolveFile(GetParentPath(), newName & Location.Source.GetExtension()))
    End Sub

    Public Overrides Sub Remove()
        AppState.AppHost.hyx(Me)
    End Sub

    ''' <summary>
    ''' Sealed to return False for every playlist type.
    ''' </summary>
    Public NotOverridable Overrides Function IsAvailable() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' A playlist node has no child nodes; its content comes from the track-reading methods
    ''' instead.
    ''' </summary>
    Public Overrides Function GetChildren() As List(Of MediaNode2)
        Return New List(Of MediaNode2)
    End Function

    ''' <summary>
    ''' Base playlists accept no track; subclasses may override.
    ''' </summary>
    Public Overridable Function CanContainTrack(ByVal track As MediaFile) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Reads in Paths mode, so the text formats get path-only entries from AddTracks without a
    ''' scan. Each entry is mapped through DragDropUtil.alns, the same key RemoveTracks compares on.
    ''' </summary>
    Public Overridable Function GetTrackPaths() As List(Of FilePath2)
        Dim paths As New List(Of FilePath2)
        For Each track As MediaFile In ReadTracks(ReadMode.Paths)
            paths.Add(DragDropUtil.alns(track))
        Next
        Return paths
    End Function

    ''' <summary>
    ''' Parses any stream as UTF-8 M3U in Raw mode, where each non-comment line is kept as written
    ''' with no resolution or existence check. The stream is rewound first, so one that has already
    ''' been read can be passed in.
    ''' </summary>
    Public Function ReadTrackPaths(ByVal stream As Stream) As List(Of FilePath2)
        Dim tracks As New List(Of MediaFile)
        stream.Position = 0L
        ReadM3uTracks(stream, Encoding.UTF8, AppState.AppHost.hxn, tracks, ReadMode.Raw, Nothing)
        Dim paths As New List(Of FilePath2)(tracks.Count)
        For Each track As MediaFile In tracks
            paths.Add(track.Path)
        Next
        Return paths
    End Function

    Public Overridable Function GetPathArray() As FilePath2()
        ' Uses the array that AppState.AppHost.hzt holds for this path; only when that is Nothing
        ' is the file read.
        Dim cachedPaths As FilePath2() = AppState.AppHost.hzt(GetPath())
        If cachedPaths IsNot Nothing Then
            Return cachedPaths
        End If
        Return GetTrackPaths().ToArray()
    End Function

    ''' <summary>
    ''' Both overloads ignore their argument and perform a full read with library lookups and
    ''' scanning.
    ''' </summary>
    Public Overrides Function equ(ByVal refresh As TriState) As List(Of MediaFile)
        Return ReadTracks(ReadMode.Full)
    End Function

    Public Overrides Function equ(ByVal searchOption As FileServices.SearchOption) As List(Of MediaFile)
        Return ReadTracks(ReadMode.Full)
    End Function

    Public Overridable Function GetCachedTracks() As List(Of MediaFile)
        ' Falls back to a full read when AppState.AppHost.hzu has nothing for this path.
        Dim cachedTracks As List(Of MediaFile) = AppState.AppHost.hzu(GetPath())
        If cachedTracks IsNot Nothing Then
            Return cachedTracks
        End If
        Return equ(TriState.UseDefault)
    End Function

    Public Function BuildDescription() As String
        ' The description is built line by line: the title if there is one, then, for playlists
        ' under AppState.AppHost.hxn, the relative folder joined with the file name without
        ' extension.
        Dim description As String = GetTitle()
        If Not String.IsNullOrEmpty(description) Then
            description &= Environment.NewLine
        End If
        Dim folderText As String
        If AppState.AppHost.hxn.IsUnderPathString(GetPath()) Then
            Dim relativePath As FilePath2 = GetPath()
            relativePath = relativePath.GetRelativeTo(AppState.AppHost.hxn)
            Dim folder As String = relativePath.GetDirectory().ToString()
            relativePath = GetPath()
            folderText = folder & relativePath.GetNameWithoutExtension()
        Else
            folderText = ""
        End If
        If Not String.IsNullOrEmpty(folderText) Then
            description = description & folderText & Environment.NewLine
        End If
        Dim smartPlaylist As SmartPlaylist2 = TryCast(Me, SmartPlaylist2)
        ' Smart playlists, generated playlists and shuffled SmartPlaylist2 instances stop after
        ' the text lines and get no track statistics.
        If TypeOf Me Is SmartPlaylist OrElse IsGenerated() OrElse smartPlaylist IsNot Nothing AndAlso smartPlaylist.IsShuffled() Then
            Return description
        End If
        ' The totals add GetScaledFileSize and the Milliseconds of each duration across the cached
        ' or freshly read list, and the last line gives count, size and time separated by commas.
        Dim totalSize As Double = 0
        Dim totalDuration As Long = 0
        Dim tracks As List(Of MediaFile) = GetCachedTracks()
        For Each track As MediaFile In tracks
            totalSize += track.GetScaledFileSize()
            totalDuration += track.GetDurationValue().Milliseconds
        Next
        Return description & TextUtilities.FormatCount(CountKind.Track, tracks.Count) & ", " & TextUtilities.FormatFileSize(totalSize) & ", " & Duration.Format(totalDuration, TimeFormat.Full)
    End Function

    Private Sub EnsureLoaded()
        ' Only the first call does work. LoadHeader sets _isLoaded directly for non-binary formats
        ' and missing streams, and ReadBinary sets it for binary files.
        If Not _isLoaded Then
            LoadHeader()
        End If
    End Sub

    ''' <summary>
    ''' Unlike EnsureLoaded this always rereads, but ReadBinary's own _isLoaded guard means an
    ''' already loaded instance keeps its fields; only _trackCount is refreshed.
    ''' </summary>
    Public Overridable Sub Load()
        LoadHeader()
    End Sub

    Private Sub LoadHeader()
        ' Non-binary formats have no stored settings, so they are marked loaded with the field
        ' defaults.
        If Format <> PlaylistFormat.Mbp Then
            _isLoaded = True
            Return
        End If
        ' The binary file is opened under FileLock so the header read cannot interleave with a
        ' Save of any playlist in the process. A Nothing stream from FileService.yqj also leaves
        ' the defaults; otherwise only the header part is parsed.
        SyncLock FileLock
            Using stream As FileStream = FileServices.FileServices.FileService.yqj(Location.Source, FileShare.Read, FileOptions.SequentialScan, True)
                If stream Is Nothing Then
                    _isLoaded = True
                    Return
                End If
                ReadBinary(stream, Nothing, ReadMode.Header)
            End Using
        End SyncLock
    End Sub

    Private Function ReadTracks(ByVal loadMode As ReadMode) As List(Of MediaFile)
        Dim stream As Stream
        Dim tracks As List(Of MediaFile)
        ' Content comes from DeviceRegistry.GetItemsAt when the view has a key whose device
        ' reports afpr as False, or when the format is DeviceList; AndAlso binds tighter than
        ' OrElse, so DeviceList alone is enough. An empty source path gives an empty list without
        ' opening anything.
        If Location.Key IsNot Nothing AndAlso Not DeviceRegistry.GetItemByName(Location.Key).afpr OrElse Format = PlaylistFormat.DeviceList Then
            Return DeviceRegistry.GetItemsAt(Location.Source)
        ElseIf Location.Source.IsEmpty() Then
            Return New List(Of MediaFile)
        End If
        SyncLock FileLock
            ' Binary files open through FileService.yqj and every other format through
            ' DeviceRegistry.OpenFile; Using disposes the stream before the lock is released,
            ' because Return sits inside both blocks.
            If Format = PlaylistFormat.Mbp Then
                stream = FileServices.FileServices.FileService.yqj(Location.Source, FileShare.Read, FileOptions.SequentialScan, False)
            Else
                stream = DeviceRegistry.OpenFile(Location.Source, FileOptions.SequentialScan)
            End If
            Using stream
                tracks = New List(Of MediaFile)
                Select Case Format
                    Case PlaylistFormat.Mbp
                        ReadBinary(stream, tracks, loadMode)
                    Case PlaylistFormat.M3u, PlaylistFormat.M3uExtended, PlaylistFormat.M3u8
                        ' The three UTF-8 M3U variants share one reader and resolve paths against
                        ' the playlist's folder; the ANSI variant differs only in decoding with
                        ' Encoding.Default.
                        ReadM3uTracks(stream, Encoding.UTF8, GetParentPath(), tracks, loadMode, Nothing)
                    Case PlaylistFormat.M3uAnsi
                        ReadM3uTracks(stream, Encoding.Default, GetParentPath(), tracks, loadMode, Nothing)
                    Case PlaylistFormat.Xspf
                        ' The XML, ASX and PLS readers are skipped for an empty stream, leaving an
                        ' empty list; an empty M3U stream returns early inside ReadM3uTracks.
                        If stream.Length > 0L Then
                            ReadXspfTracks(New MarkupTokenizer(stream), tracks, loadMode)
                        End If
                    Case PlaylistFormat.Asx, PlaylistFormat.AsxRedirect
                        If stream.Length > 0L Then
                            Using reader As New StreamReader(stream)
                                ReadAsxTracks(reader, tracks, loadMode)
                            End Using
                        End If
                    Case PlaylistFormat.Pls
                        If stream.Length > 0L Then
                            Using reader As New StreamReader(stream, Encoding.UTF8)
                                ReadPlsTracks(reader, tracks, loadMode)
                            End Using
                        End If
                    Case PlaylistFormat.Wpl
                        If stream.Length > 0L Then
                            Using reader As New XmlTextReader(stream)
                                ReadWplTracks(reader, tracks, loadMode)
                            End Using
                        End If
                End Select
                Return tracks
            End Using
        End SyncLock
    End Function

    ''' <summary>
    ''' The binary layout, in order, is: version byte, main tag byte, hidden byte, one ignored byte,
    ''' a header string, layout byte, keep-backup boolean, groups, sort mode, sort columns, track
    ''' count, one record per track, and from version 5 an optional sync block. Header mode stops
    ''' after the track count. This must stay in step with WriteBinary field for field.
    ''' </summary>
    Private Sub ReadBinary(ByVal stream As Stream, ByVal tracks As List(Of MediaFile), ByVal loadMode As ReadMode)
        Dim track As MediaFile = Nothing
        Dim resolvedPath As FilePath2 = Nothing
        ' The defaults assume paths were written against AppState.hrb. A folder stored in the
        ' header replaces libraryFolder and sourceResolver, so stored paths are expanded against
        ' the folder they were written with.
        Dim libraryFolder As FolderPath = AppState.hrb
        Dim sourceResolver As New PathResolver2(CStr(AppState.hrb), Nothing)
        Dim targetResolver As New PathResolver2(CStr(AppState.hrf), Nothing)
        Dim unknownPaths As New List(Of FilePath2)
        Using reader As New BinaryReader(stream)
            Dim version As Integer = reader.ReadByte()
            Dim mainTagValue As TagCode = TagReader.MediaCatalog.CustomTags.glq(reader.ReadByte())
            Dim hiddenValue As Boolean = reader.ReadByte() = 1
            reader.ReadByte()
            Dim header As String = reader.ReadString()
            Dim layoutValue As MusicBee.ContentLayout = CType(reader.ReadByte(), MusicBee.ContentLayout)
            Dim groupByValue As Integer = 0
            Dim readOnlyValue As Boolean = False
            Dim exportPathValue As FilePath2 = FilePath2.Empty
            Dim highlightValue As Color = Color.Empty
            Dim refreshValue As TriState = TriState.UseDefault
            Dim layoutKey As String = Nothing
            ' From version 3 the header string may pack further fields separated by NUL
            ' characters, each optional so shorter headers still load. The parts are: 0 title, 1
            ' layout key, 2 folder, 3 group-by number, 4 read-only flag, 5 highlight ARGB, 6
            ' refresh setting, 7 export path. Text that does not parse leaves the defaults above.
            If version >= 3 AndAlso header.IndexOf(ChrW(0)) <> -1 Then
                Dim parts As String() = header.Split(New Char() {ChrW(0)})
                header = parts(0)
                layoutKey = parts(1)
                ' An empty layout key is normalised to Nothing before it goes into the
                ' ContentLayoutKey.
                If String.IsNullOrEmpty(layoutKey) Then
                    layoutKey = Nothing
                End If
                If parts.Length >= 3 Then
                    libraryFolder = New FolderPath(parts(2))
                    sourceResolver = New PathResolver2(CStr(libraryFolder), Nothing)
                    If parts.Length >= 4 Then
                        Integer.TryParse(parts(3), groupByValue)
                        If parts.Length >= 5 Then
                            Boolean.TryParse(parts(4), readOnlyValue)
                            If parts.Length >= 6 Then
                                Dim argb As Integer
                                If Integer.TryParse(parts(5), argb) Then
                                    highlightValue = Color.FromArgb(argb)
                                End If
                                If parts.Length >= 7 Then
                                    Dim refreshNumber As Integer
                                    If Integer.TryParse(parts(6), refreshNumber) Then
                                        refreshValue = CType(refreshNumber, TriState)
                                    End If
                                    If parts.Length >= 8 Then
                                        exportPathValue = New FilePath2(parts(7))
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            Dim keepBackupValue As Boolean = reader.ReadBoolean()
            Dim count As Integer = reader.ReadInt32()
            Dim groupsValue As List(Of KeyValuePair(Of String, List(Of ColumnDefinition)))
            ' A group count of -1 means no groups. Each group is a name, a column count, and for
            ' each column a tag byte mapped through CustomTags.glq plus a minimum width; Index is
            ' reassigned from list position, so the stored order defines it.
            If count = -1 Then
                groupsValue = Nothing
            Else
                groupsValue = New List(Of KeyValuePair(Of String, List(Of ColumnDefinition)))
                For groupIndex As Integer = 1 To count
                    Dim groupName As String = reader.ReadString()
                    Dim columnCount As Integer = reader.ReadInt32()
                    Dim columns As New List(Of ColumnDefinition)
                    For columnIndex As Integer = 1 To columnCount
                        Dim column As ColumnDefinition = TagCache.GetTagInfo(TagReader.MediaCatalog.CustomTags.glq(reader.ReadByte()))
                        column.Index = columns.Count
                        column.MinWidth = reader.ReadInt32()
                        columns.Add(column)
                    Next
                    groupsValue.Add(New KeyValuePair(Of String, List(Of ColumnDefinition))(groupName, columns))
                Next
            End If

            Dim sortModeValue As SortMode = CType(reader.ReadInt32(), SortMode)
            count = reader.ReadInt32()
            Dim sortColumnsValue As SortColumn()
            If count = -1 Then
                sortColumnsValue = Nothing
            Else
                ' The VB bound is an upper index, so New SortColumn(count - 1) holds count
                ' elements, and a count of 0 gives an empty array rather than Nothing.
                sortColumnsValue = New SortColumn(count - 1) {}
                For columnIndex As Integer = 0 To count - 1
                    Dim sortField As TagCode = TagReader.MediaCatalog.CustomTags.glq(reader.ReadByte())
                    Dim direction As System.Windows.Forms.SortOrder = CType(reader.ReadInt32(), System.Windows.Forms.SortOrder)
                    sortColumnsValue(columnIndex) = New SortColumn(sortField, direction)
                Next
            End If
            _trackCount = reader.ReadInt32()

            ' Header values are copied only on the first load, so a full read after settings were
            ' changed in memory does not undo them. Full mode both loads them and continues to the
            ' tracks, while the other modes skip them.
            If loadMode = ReadMode.Header OrElse loadMode = ReadMode.Full Then
                If Not _isLoaded Then
                    _isLoaded = True
                    RefreshSetting = refreshValue
                    _readOnlyRequested = readOnlyValue
                    Title = header
                    Layout = New ContentLayoutKey(layoutValue, layoutKey)
                    GroupBy = CType(groupByValue, AlbumSortKey)
                    Groups = groupsValue
                    HighlightColor = highlightValue
                    SortColumns = sortColumnsValue
                    SortMode = sortModeValue
                    MainTag = mainTagValue
                    IsHidden = hiddenValue
                    ExportPath = exportPathValue
                    KeepBackup = keepBackupValue
                End If
                If loadMode = ReadMode.Header Then
                    Return
                End If
            End If

            ' Path mapping applies only when AppEnvironment.adim is set and the folder stored in
            ' the header differs from AppState.hrf. Each path is then expanded with the stored
            ' folder and re-resolved against AppState.hrf, and the original path is kept when
            ' resolution fails.
            Dim mapPaths As Boolean = AppEnvironment.adim AndAlso libraryFolder <> AppState.hrf
            For trackIndex As Integer = 1 To _trackCount
                Dim trackPath As New FilePath2(reader.ReadString())
                Dim chapterIndex As Integer = reader.ReadInt32()
                Dim stub As MediaFile
                ' The int after each path is a chapter number or Integer.MaxValue. Below MaxValue
                ' it is a plain path to look up. MaxValue means a full stub record follows, and
                ' the chapter is reset to -1 so no cue lookup happens for it.
                If chapterIndex < Integer.MaxValue Then
                    stub = Nothing
                    If mapPaths Then
                        If targetResolver.TryResolvePath(sourceResolver.ExpandShortPath(CStr(trackPath)), resolvedPath) Then
                            trackPath = resolvedPath
                        End If
                    End If
                Else
                    chapterIndex = -1
                    stub = New MediaFile() With {.Path = trackPath}
                    stub.SetTagValue(TagCode.Title, reader.ReadString())
                    stub.SetTagValue(TagCode.Artist, reader.ReadString())
                    stub.SetTagValue(TagCode.AlbumArtist, reader.ReadString())
                    stub.SetTagValue(TagCode.Album, reader.ReadString())
                    stub.SetTagValue(TagCode.DiscNo, reader.ReadString())
                    stub.SetTagValue(TagCode.TrackNo, reader.ReadString())
                    stub.aegb(reader.ReadInt32())
                    stub.Duration = CType(reader.ReadInt32(), Duration)
                    Dim artworkText As String = reader.ReadString()
                    ' The text "embedded" becomes a default ArtworkLink, any other non-empty text
                    ' becomes an external front cover at that path, and empty text replaces the
                    ' collection with one built from the track path.
                    If String.Compare(artworkText, "embedded", StringComparison.Ordinal) = 0 Then
                        stub.Artwork.Add(New ArtworkLink())
                    ElseIf Not String.IsNullOrEmpty(artworkText) Then
                        stub.Artwork.Add(New ArtworkLink(PictureType.FrontCover, "", ArtworkSource2.External, New FilePath2(artworkText)))
                    Else
                        stub.Artwork = New ArtworkCollection(trackPath)
                    End If
                    ' Stubs with a playback range are added as they are and never looked up in
                    ' TrackLibrary. The trailing string, which WriteBinary writes empty, is read
                    ' and discarded in every case to keep the reader aligned.
                    Dim hasRange As Boolean = reader.ReadBoolean()
                    If hasRange Then
                        stub.SetTagValue(TagCode.FileTempId, reader.ReadString())
                        stub.SetTagValue(TagCode.PlaybackStartTime, reader.ReadString())
                        stub.SetTagValue(TagCode.PlaybackEndTime, reader.ReadString())
                    End If
                    reader.ReadString()
                    If hasRange Then
                        tracks.Add(stub)
                        Continue For
                    End If
                End If
                ' A library hit wins; a positive chapter then selects cue track chapterIndex - 1,
                ' so a stored 3 picks index 2. Otherwise a stub is used as it is, and a plain path
                ' is opened with MediaFile.OpenFile and remembered for the rescan below.
                If Not TrackLibrary.TryGetTrack(trackPath, track) Then
                    If stub IsNot Nothing Then
                        track = stub
                    Else
                        unknownPaths.Add(trackPath)
                        track = MediaFile.OpenFile(trackPath)
                    End If
                ElseIf chapterIndex > 0 Then
                    track = CueSheetCache.GetCueTrackFile(track, chapterIndex - 1)
                End If
                tracks.Add(track)
            Next

            ' Files older than version 5 have no sync block. OrElse short-circuits, so the flag
            ' int is read only for version 5 and later, and a zero flag also gives Nothing. The
            ' block holds a view kind and source, a path, two ints and two id lists, each list
            ' prefixed with its count.
            If version < 5 OrElse reader.ReadInt32() = 0 Then
                SyncInfo = Nothing
            Else
                SyncInfo = New SubscriptionDraft() With {
                    .Options = New ViewKey(CType(reader.ReadInt32(), PlaylistKind), CType(reader.ReadString(), FilePath2)),
                    .alta = New FilePath2(reader.ReadString()),
                    .altb = reader.ReadInt32(),
                    .altc = New PlaybackTime(reader.ReadInt32())}
                count = reader.ReadInt32()
                SyncInfo.altd = New List(Of Integer)(count)
                For idIndex As Integer = 1 To count
                    SyncInfo.altd.Add(reader.ReadInt32())
                Next
                count = reader.ReadInt32()
                SyncInfo.alte = New List(Of Integer)(count)
                For idIndex As Integer = 1 To count
                    SyncInfo.alte.Add(reader.ReadInt32())
                Next
            End If
        End Using

        ' After the stream is closed, paths that missed the library are scanned in one batch, and
        ' every list position whose path appears in the result is replaced, so repeated entries of
        ' one path are all updated.
        If unknownPaths.Count > 0 AndAlso loadMode = ReadMode.Full AndAlso Not SkipPathMapping Then
            Dim scannedTracks As Dictionary(Of FilePath2, MediaFile) = ScanService.ScanFiles(unknownPaths, False, Nothing).ahuq()
            For trackIndex As Integer = 0 To tracks.Count - 1
                Dim scannedTrack As MediaFile = Nothing
                If scannedTracks.TryGetValue(tracks(trackIndex).Path, scannedTrack) Then
                    tracks(trackIndex) = scannedTrack
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Always writes version 5 with all eight header parts, and stores the current AppState.hrf as
    ''' the folder so a later ReadBinary can tell whether paths were written against another folder.
    ''' The field order must match ReadBinary exactly, and disposing the writer also closes the
    ''' stream.
    ''' </summary>
    Protected Sub WriteBinary(ByVal stream As FileStream, ByVal tracks As IList(Of MediaFile))
        Using writer As New BinaryWriter(stream)
            writer.Write(CByte(5))
            writer.Write(CByte(MainTag))
            writer.Write(CByte(If(IsHidden, 1, 0)))
            writer.Write(CByte(0))
            ' An empty highlight colour is written as an empty part, which ReadBinary's TryParse
            ' turns back into Color.Empty; the refresh setting is written as its integer value.
            writer.Write(Title & vbNullChar &
                         Layout.adib & vbNullChar &
                         AppState.hrf.ToString() & vbNullChar &
                         CInt(GroupBy) & vbNullChar &
                         _readOnlyRequested.ToString() & vbNullChar &
                         If(Not GetHighlightColor().IsEmpty, HighlightColor.ToArgb().ToString(), "") & vbNullChar &
                         CInt(GetRefreshSetting()).ToString() & vbNullChar &
                         GetExportPath().ToString())
            writer.Write(CByte(Layout.adia))
            writer.Write(KeepBackup)

            ' The -1 count stands for Nothing; each column is stored as its tag code in one byte
            ' followed by its minimum width.
            If Groups Is Nothing Then
                writer.Write(-1)
            Else
                writer.Write(Groups.Count)
                For groupIndex As Integer = 0 To Groups.Count - 1
                    writer.Write(Groups(groupIndex).Key)
                    Dim columns As List(Of ColumnDefinition) = Groups(groupIndex).Value
                    writer.Write(columns.Count)
                    For columnIndex As Integer = 0 To columns.Count - 1
                        writer.Write(CByte(columns(columnIndex).Code))
                        writer.Write(columns(columnIndex).MinWidth)
                    Next
                Next
            End If

            writer.Write(CInt(SortMode))
            If SortColumns Is Nothing Then
                writer.Write(-1)
            Else
                writer.Write(SortColumns.Length)
                For columnIndex As Integer = 0 To GetSortColumns().Length - 1
                    writer.Write(CByte(SortColumns(columnIndex).SortField))
                    writer.Write(CInt(SortColumns(columnIndex).SortDirection))
                Next
            End If

            _trackCount = tracks.Count
            writer.Write(_trackCount)
            For trackIndex As Integer = 0 To _trackCount - 1
                Dim track As MediaFile = tracks(trackIndex)
                writer.Write(track.Path.ToString())
                ' Tracks that TrackLibrary.IsCachedWeb accepts and that have no playback range are
                ' stored as a path plus a chapter int. The int is -1 normally, or GetTrackNumber
                ' when IsCueOutOfDate reports True, which ReadBinary uses to pick the cue track.
                ' All other tracks get the Integer.MaxValue marker and a stub record that rebuilds
                ' them without a library entry.
                If TrackLibrary.IsCachedWeb(track.Path) AndAlso Not track.HasPlaybackRange() Then
                    writer.Write(If(Not track.IsCueOutOfDate(), -1, track.GetTrackNumber()))
                Else
                    writer.Write(Integer.MaxValue)
                    writer.Write(track.GetTagValue(TagCode.Title))
                    writer.Write(track.GetTagValue(TagCode.Artist))
                    writer.Write(track.GetTagValue(TagCode.AlbumArtistTagged))
                    writer.Write(track.GetTagValue(TagCode.Album))
                    writer.Write(track.GetTagValue(TagCode.DiscNo))
                    writer.Write(track.GetTagValue(TagCode.TrackNo))
                    writer.Write(track.aega())
                    writer.Write(track.Duration.Milliseconds)
                    ' Only the first artwork entry is recorded. Embedded artwork is written as the
                    ' word "embedded", and only when the file identity is on a local drive. Linked
                    ' artwork is written as its path, and anything else as an empty string.
                    Dim artworkText As String = ""
                    If track.Artwork.Count() > 0 Then
                        Select Case track.Artwork(0).EmbedMode
                            Case ArtworkSource2.EmbedInFile
                                If track.GetFileIdentity()._connectionKind = FolderKind.LocalDrive Then
                                    artworkText = "embedded"
                                End If
                            Case ArtworkSource2.LinkToSource
                                artworkText = CStr(track.Artwork(0).GetPath())
                        End Select
                    End If
                    writer.Write(artworkText)
                    ' The range flag and its three values mirror the hasRange read in ReadBinary;
                    ' the empty string that closes the record is the one ReadBinary discards.
                    If Not track.HasPlaybackRange() Then
                        writer.Write(False)
                    Else
                        writer.Write(True)
                        writer.Write(track.GetTagValue(TagCode.FileTempId))
                        writer.Write(track.GetRawTag(TagCode.PlaybackStartTime))
                        writer.Write(track.GetRawTag(TagCode.PlaybackEndTime))
                    End If
                    writer.Write("")
                End If
            Next

            ' A 0 flag means no sync block; ReadBinary reads this flag only because the version
            ' written above is 5.
            If SyncInfo Is Nothing Then
                writer.Write(0)
            Else
                writer.Write(1)
                writer.Write(CInt(SyncInfo.Options.Kind))
                writer.Write(SyncInfo.Options.Source.ToString())
                writer.Write(SyncInfo.alta.ToString())
                writer.Write(SyncInfo.altb)
                writer.Write(SyncInfo.altc._milliseconds)
                writer.Write(SyncInfo.altd.Count)
                For Each id As Integer In SyncInfo.altd
                    writer.Write(id)
                Next
                writer.Write(SyncInfo.alte.Count)
                For Each id As Integer In SyncInfo.alte
                    writer.Write(id)
                Next
            End If
            ' The flush runs inside the Using block, before disposing the writer closes the
            ' stream.
            NativeClipHelpers.FlushFileStream(stream)
        End Using
    End Sub

    ''' <summary>
    ''' A caller that already consumed the first line can pass it as firstLine. It is then processed
    ''' before any byte is read, and BOM detection is skipped. Otherwise a UTF-8 BOM (239, 187, 191)
    ''' is dropped and marks the text as UTF-8, which turns off the ANSI retry below, while non-BOM
    ''' bytes already read are kept as the start of the first line.
    ''' </summary>
    Protected Sub ReadM3uTracks(ByVal stream As Stream, ByVal textEncoding As Encoding, ByVal baseFolder As FolderPath, ByVal tracks As List(Of MediaFile), ByVal loadMode As ReadMode, ByVal firstLine As String)
        Dim resolvedPath As FilePath2 = Nothing
        Dim alternatePath As FilePath2 = Nothing
        Dim length As Integer
        Dim line As String
        Dim buffer As Byte() = New Byte(4095) {}
        Dim device As SyncDevice
        Dim position As Integer
        Dim paths As List(Of FilePath2)
        Dim isResolved As Boolean
        Dim hasBom As Boolean
        If firstLine IsNot Nothing Then
            length = 0
            hasBom = False
        Else
            If stream.Read(buffer, 0, 1) = 0 Then
                Return
            End If
            If buffer(0) <> 239 Then
                ' A leading line feed is dropped by starting at length 0; any other first byte
                ' stays in buffer(0) and the line loop appends after it.
                length = If(buffer(0) <> 10, 1, 0)
                hasBom = False
            Else
                If stream.Read(buffer, 1, 2) = 0 Then
                    Return
                End If
                If buffer(1) = 187 AndAlso buffer(2) = 191 Then
                    length = 0
                    hasBom = True
                Else
                    length = 3
                    hasBom = False
                End If
            End If
        End If

        ' The folder that relative paths resolve against also decides which device settings apply.
        ' An empty folder uses this playlist's settings and their target folder, the playlist's
        ' own folder uses GetSettings, and any other folder is looked up in DeviceRegistry.
        If baseFolder.IsEmpty() Then
            device = GetSettings()
            baseFolder = device._targetFolder
        ElseIf baseFolder = GetParentPath() Then
            device = GetSettings()
        Else
            device = DeviceRegistry.GetItemForPath(baseFolder)
        End If

        Dim rootPath As String = Nothing
        ' On a portable device the resolver gets the first device root that contains the base
        ' folder; on a syncing device it gets the base folder itself; otherwise it gets no root.
        If device._connectionKind = FolderKind.PortableDevice Then
            For Each root As FolderPath In device.afpl
                If root.IsUnderPathString(CType(baseFolder, FilePath2)) Then
                    rootPath = CStr(root)
                    Exit For
                End If
            Next
        ElseIf device._isSyncing Then
            rootPath = CStr(baseFolder)
        End If

        Dim resolver As New PathResolver2(CStr(baseFolder), rootPath)
        paths = New List(Of FilePath2)
        Dim extInfTitle As String = Nothing
        Dim isDevice As Boolean = device.afps
        ' Each pass yields one line. A CR or LF ends a line, and the LF after a CR yields an empty
        ' line that is skipped. A line longer than 4096 bytes is cut there, and its remainder is
        ' read as the next line. At end of stream, pending bytes still form a last line.
        Do
            If firstLine IsNot Nothing Then
                line = firstLine
                firstLine = Nothing
            Else
                Dim endOfStream As Boolean = False
                Do
                    If stream.Read(buffer, length, 1) = 0 Then
                        If length = 0 Then
                            endOfStream = True
                        End If
                        Exit Do
                    End If
                    If buffer(length) = 10 Then
                        If length > 0 AndAlso buffer(length - 1) = 13 Then
                            length -= 1
                        End If
                        Exit Do
                    End If
                    If buffer(length) = 13 Then
                        Exit Do
                    End If
                    length += 1
                Loop While length <> 4096
                If endOfStream Then
                    Exit Do
                End If
                line = textEncoding.GetString(buffer, 0, length)
            End If

            If line.Length > 0 Then
                If line(0) = "#"c Then
                    ' An #EXTINF title is kept only when the duration is zero or less.
                    ' "#EXTINF:-1,Radio One" keeps "Radio One", while "#EXTINF:215,Artist - Song"
                    ' keeps nothing. "#EXTINF:0 a=b,Name" stops at the space and then jumps to the
                    ' comma, keeping "Name". All other # lines are ignored.
                    If line.StartsWith("#EXTINF:", StringComparison.OrdinalIgnoreCase) Then
                        position = 8
                        Do While position < line.Length AndAlso line(position) = " "c
                            position += 1
                        Loop
                        Dim start As Integer = position
                        position = line.IndexOfAny(New Char() {" "c, ","c}, start)
                        Dim seconds As Integer
                        If position <> -1 AndAlso Integer.TryParse(line.Substring(start, position - start), seconds) AndAlso seconds <= 0 Then
                            If line(position) = " "c Then
                                position = line.IndexOf(","c, start)
                            End If
                            extInfTitle = line.Substring(position + 1).Trim()
                        End If
                    End If
                ElseIf loadMode = ReadMode.Raw Then
                    ' Raw mode keeps the line exactly as read, with no resolution or existence
                    ' check.
                    paths.Add(New FilePath2(line))
                Else
                    ' Device lines may use forward slashes, which are turned into backslashes
                    ' before resolving. A resolved path counts as known when
                    ' TrackLibrary.IsCachedWeb accepts it or, on a device, when DirectoryExists
                    ' does.
                    isResolved = resolver.TryResolvePath(If(Not isDevice, line, line.Replace("/"c, "\"c)), resolvedPath)
                    Dim isKnown As Boolean = isResolved AndAlso TrackLibrary.IsCachedWeb(resolvedPath)
                    If isResolved AndAlso Not isKnown Then
                        If isDevice Then
                            isKnown = device.DirectoryExists(resolvedPath)
                        End If
                    End If
                    ' An unknown path from a file without a BOM is decoded again from the same
                    ' buffer bytes with Encoding.Default. That reading replaces the first only if
                    ' it resolves to a different path that the device, TrackLibrary.IsAvailable or
                    ' DeviceRegistry.IsDirectory accepts, so names that UTF-8 decoding garbled in
                    ' a code-page list can still be found.
                    If Not isKnown AndAlso Not hasBom AndAlso firstLine Is Nothing Then
                        line = Encoding.Default.GetString(buffer, 0, length)
                        If resolver.TryResolvePath(line, alternatePath) AndAlso alternatePath <> resolvedPath Then
                            If isDevice Then
                                If device.DirectoryExists(alternatePath) OrElse device.CanRemoveFile(alternatePath) Then
                                    isResolved = True
                                    resolvedPath = alternatePath
                                End If
                            ElseIf TrackLibrary.IsAvailable(alternatePath) OrElse DeviceRegistry.IsDirectory(alternatePath) Then
                                isResolved = True
                                resolvedPath = alternatePath
                            End If
                        End If
                    End If
                    If isResolved Then
                        ' A URL with no pending #EXTINF title is treated like an ordinary path.
                        ' With a title it becomes a stream track with duration -1, which is also
                        ' added to TrackLibrary.WebTrackCache.
                        If resolvedPath.GetPathKind() = FileKind2.Url Then
                            If String.IsNullOrEmpty(extInfTitle) Then
                                paths.Add(resolvedPath)
                            Else
                                ' Entries gathered so far go in first, so the stream keeps its place in the list.
                                If Not isDevice Then
                                    AddTracks(tracks, paths, loadMode)
                                Else
                                    For Each pendingPath As FilePath2 In paths
                                        tracks.Add(device.GetExistingItem(pendingPath))
                                    Next
                                End If
                                paths.Clear()
                                Dim streamTrack As New MediaFile() With {.Path = resolvedPath, .Duration = CType(-1, Duration)}
                                streamTrack.SetTagValue(TagCode.Title, extInfTitle)
                                tracks.Add(streamTrack)
                                TrackLibrary.WebTrackCache.AddCached(streamTrack)
                            End If
                        ElseIf Not TagReader.gfk(resolvedPath) Then
                            paths.Add(resolvedPath)
                        Else
                            Dim nestedPlaylist As New PlaylistFile(resolvedPath)
                            Dim nestedPaths As List(Of FilePath2) = nestedPlaylist.GetTrackPaths()
                            If nestedPlaylist.Format = PlaylistFormat.Asx AndAlso nestedPaths.Count = 1 Then
                                paths.Add(resolvedPath)
                            Else
                                paths.AddRange(nestedPaths)
                            End If
                        End If
                    End If
                    ' A title applies only to the entry right after its #EXTINF line; any entry
                    ' line, resolved or not, clears it.
                    extInfTitle = Nothing
                End If
            End If
            length = 0
        Loop

        ' Non-device lists resolve their collected paths through AddTracks; device lists take each
        ' item from the device through GetExistingItem.
        If Not isDevice Then
            AddTracks(tracks, paths, loadMode)
            Return
        End If
        For Each devicePath As FilePath2 In paths
            tracks.Add(device.GetExistingItem(devicePath))
        Next
    End Sub

    Private Sub WriteM3u(ByVal stream As FileStream, ByVal tracks As IList(Of MediaFile))
        ' ANSI lists use Encoding.Default and all other variants use UTF-8 without a BOM, so
        ' ReadM3uTracks sees no BOM and keeps its ANSI retry available. The #EXTM3U header and the
        ' #EXTINF lines appear only for M3uExtended; M3u8 writes bare paths like M3u.
        Using writer As New StreamWriter(stream, If(Format = PlaylistFormat.M3uAnsi, Encoding.Default, New UTF8Encoding(False)))
            Dim resolver As New PathResolver2(CStr(GetParentPath()), Nothing)
            If Format = PlaylistFormat.M3uExtended Then
                writer.WriteLine("#EXTM3U")
            End If
            For Each track As MediaFile In tracks
                If Format = PlaylistFormat.M3uExtended Then
                    writer.WriteLine(FormatExtInf(track))
                End If
                writer.WriteLine(FormatTrackPath(track, resolver))
            Next
            NativeClipHelpers.FlushFileStream(stream)
        End Using
    End Sub

    ''' <summary>
    ''' Streams get a duration of 0 so that ReadM3uTracks keeps their title when the list is read
    ''' back. Files get whole seconds by integer division, so 215999 ms gives "#EXTINF:215,"
    ''' followed by the combined artist-and-title tag.
    ''' </summary>
    Public Shared Function FormatExtInf(ByVal track As MediaFile) As String
        If track.IsStream() Then
            Return "#EXTINF:0," & track.GetTagValue(TagCode.Title)
        End If
        Return "#EXTINF:" & (track.Duration.Milliseconds \ 1000).ToString() & "," & track.GetTagValue(TagCode.ArtistAndTitle)
    End Function

    ''' <summary>
    ''' Paths come only from elements inside track elements. The inner loop ends at the matching end
    ''' tag or at end of file, and all elements outside a track are skipped.
    ''' </summary>
    Protected Sub ReadXspfTracks(ByVal tokenizer As MarkupTokenizer, ByVal tracks As List(Of MediaFile), ByVal loadMode As ReadMode)
        Dim paths As New List(Of FilePath2)
        Dim baseUri As Uri = Nothing
        Uri.TryCreate(CStr(GetParentPath()), UriKind.Absolute, baseUri)
        Do While Not tokenizer.IsEndOfStream()
            Dim node As LookupRecord = tokenizer.ReadNextNode()
            If node.aieq = ItemKind.Element AndAlso String.Compare(node.aieo, "track", StringComparison.OrdinalIgnoreCase) = 0 Then
                Do While Not tokenizer.IsEndOfStream()
                    node = tokenizer.ReadNextNode()
                    If node.aieq = ItemKind.EndOfFile Then
                        Exit Do
                    End If
                    If node.aieq = ItemKind.Element Then
                        Dim locationUri As Uri = Nothing
                        ' Both location and identifier elements count. Relative URIs resolve
                        ' against the playlist folder, and file URIs become local paths.
                        If (String.Compare(node.aieo, "location", StringComparison.OrdinalIgnoreCase) = 0 OrElse String.Compare(node.aieo, "identifier", StringComparison.OrdinalIgnoreCase) = 0) AndAlso Uri.TryCreate(node.aier, UriKind.RelativeOrAbsolute, locationUri) Then
                            If Not locationUri.IsAbsoluteUri Then
                                Uri.TryCreate(baseUri, locationUri, locationUri)
                            End If
                            ' Absolute file URIs are stored as local paths; any other URI, such as
                            ' an http URL, keeps the text it was parsed from.
                            paths.Add(New FilePath2(If(locationUri.IsAbsoluteUri AndAlso locationUri.IsFile, locationUri.LocalPath, locationUri.OriginalString)))
                        End If
                    ElseIf node.aieq = ItemKind.EndElement AndAlso String.Compare(node.aieo, "track", StringComparison.OrdinalIgnoreCase) = 0 Then
                        Exit Do
                    End If
                Loop
            End If
        Loop
        AddTracks(tracks, paths, loadMode)
    End Sub

    Private Sub WriteXspf(ByVal stream As FileStream, ByVal tracks As IList(Of MediaFile))
        Dim baseUri As Uri = Nothing
        Uri.TryCreate(CStr(GetParentPath()), UriKind.Absolute, baseUri)
        Using streamWriter As New StreamWriter(stream)
            Using writer As New XmlTextWriter(streamWriter)
                writer.Indentation = 2
                writer.Formatting = System.Xml.Formatting.Indented
                writer.WriteStartDocument()
                writer.WriteStartElement("playlist")
                writer.WriteAttributeString("version", "1")
                writer.WriteAttributeString("xmlns", "http://xspf.org/ns/0/")
                If GetDisplayName() IsNot Nothing AndAlso GetDisplayName().Length > 0 Then
                    writer.WriteElementString("title", GetDisplayName())
                End If
                writer.WriteStartElement("trackList")
                For Each track As MediaFile In tracks
                    writer.WriteStartElement("track")
                    If Not track.Path.IsEmpty() Then
                        ' A path that yields no URI is written verbatim. When
                        ' AppState.AppHost.hxp.hwt is set the location is made relative to the
                        ' playlist folder; otherwise it is written as an absolute URI.
                        Dim trackUri As Uri = track.Path.ToUri()
                        If trackUri Is Nothing Then
                            writer.WriteElementString("location", track.Path.ToString())
                        ElseIf AppState.AppHost.hxp.hwt Then
                            writer.WriteElementString("location", baseUri.MakeRelativeUri(trackUri).OriginalString)
                        Else
                            writer.WriteElementString("location", trackUri.AbsoluteUri)
                        End If
                    End If
                    If track.HasTagValue(TagCode.Title) Then
                        writer.WriteElementString("title", track.GetTagValue(TagCode.Title))
                    End If
                    If track.HasTagValue(TagCode.Artist) Then
                        writer.WriteElementString("creator", track.GetTagValue(TagCode.Artist))
                    End If
                    If track.HasAlbum() Then
                        writer.WriteElementString("album", track.GetTagValue(TagCode.Album))
                    End If
                    ' Optional elements are written only when they have content. Duration is in
                    ' milliseconds and written when positive, and -1, the duration ReadM3uTracks
                    ' gives stream tracks, is written as -1.
                    If track.GetTagValue(TagCode.TrackNo).Length > 0 Then
                        writer.WriteElementString("trackNum", track.GetTagValue(TagCode.TrackNo))
                    End If
                    If track.Duration.Milliseconds > 0 Then
                        writer.WriteElementString("duration", track.Duration.Milliseconds.ToString())
                    ElseIf track.Duration.Milliseconds = -1 Then
                        writer.WriteElementString("duration", "-1")
                    End If
                    writer.WriteEndElement()
                Next
                writer.WriteEndElement()
                writer.WriteEndElement()
                writer.WriteEndDocument()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Clearing XmlResolver stops the reader from resolving external resources, and whitespace
    ''' nodes are dropped. Only the src attribute of media elements at any depth is used, and a src
    ''' longer than 2083 characters or one the resolver rejects is skipped.
    ''' </summary>
    Protected Sub ReadWplTracks(ByVal reader As XmlTextReader, ByVal tracks As List(Of MediaFile), ByVal loadMode As ReadMode)
        Dim paths As New List(Of FilePath2)
        Dim resolver As New PathResolver2(CStr(GetParentPath()), Nothing)
        reader.WhitespaceHandling = WhitespaceHandling.None
        reader.XmlResolver = Nothing
        Dim source As String
        Dim resolvedPath As FilePath2 = Nothing
        Do While reader.Read()
            If reader.NodeType = XmlNodeType.Element AndAlso String.Compare(reader.Name, "media", StringComparison.OrdinalIgnoreCase) = 0 Then
                source = reader.GetAttribute("src")
                If source IsNot Nothing AndAlso source.Length <= 2083 Then
                    If resolver.TryResolvePath(source, resolvedPath) Then
                        paths.Add(resolvedPath)
                    End If
                End If
            End If
        Loop
        AddTracks(tracks, paths, loadMode)
    End Sub

    Private Sub WriteWpl(ByVal stream As FileStream, ByVal tracks As IList(Of MediaFile))
        Using streamWriter As New StreamWriter(stream)
            Using writer As New XmlTextWriter(streamWriter)
                WriteWpl(writer, tracks)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Public, so a caller with its own XmlTextWriter can emit the same document. No XML
    ''' declaration is written, only the wpl processing instruction, and closing the writer is left
    ''' to the caller.
    ''' </summary>
    Public Sub WriteWpl(ByVal writer As XmlTextWriter, ByVal tracks As IList(Of MediaFile))
        Dim resolver As New PathResolver2(CStr(GetParentPath()), Nothing)
        writer.Formatting = System.Xml.Formatting.Indented
        writer.Indentation = 4
        writer.WriteProcessingInstruction("wpl", "version=""1.0""")
        writer.WriteStartElement("smil")
        writer.WriteStartElement("head")
        writer.WriteElementString("title", GetDisplayName())
        writer.WriteEndElement()
        writer.WriteStartElement("body")
        writer.WriteStartElement("seq")
        For Each track As MediaFile In tracks
            writer.WriteStartElement("media")
            writer.WriteAttributeString("src", FormatTrackPath(track, resolver))
            writer.WriteEndElement()
        Next
        writer.WriteEndElement()
        writer.WriteEndElement()
        writer.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Only lines that start with "File" and contain "=" are used. The number after File is
    ''' ignored, so entries come out in file order, not index order, and Title and Length lines are
    ''' not read. "File3=..\a.mp3" resolves "..\a.mp3" against the playlist folder.
    ''' </summary>
    Protected Sub ReadPlsTracks(ByVal reader As StreamReader, ByVal tracks As List(Of MediaFile), ByVal loadMode As ReadMode)
        Dim line As String
        Dim paths As New List(Of FilePath2)
        Dim separatorIndex As Integer
        Dim resolvedPath As FilePath2 = Nothing
        Dim resolver As New PathResolver2(CStr(GetParentPath()), Nothing)
        Do While Not reader.EndOfStream
            line = reader.ReadLine()
            If line.StartsWith("File", StringComparison.OrdinalIgnoreCase) Then
                separatorIndex = line.IndexOf("="c)
                If separatorIndex <> -1 Then
                    If resolver.TryResolvePath(line.Substring(separatorIndex + 1), resolvedPath) Then
                        paths.Add(resolvedPath)
                    End If
                End If
            End If
        Loop
        AddTracks(tracks, paths, loadMode)
    End Sub

    ''' <summary>
    ''' Entries are numbered from 1, and the NumberOfEntries and Version=2 lines come after them;
    ''' Length is the duration in seconds rounded by CInt.
    ''' </summary>
    Private Sub WritePls(ByVal stream As FileStream, ByVal tracks As IList(Of MediaFile))
        Dim resolver As New PathResolver2(CStr(GetParentPath()), Nothing)
        Using writer As New StreamWriter(stream)
            writer.WriteLine("[playlist]")
            For trackIndex As Integer = 0 To tracks.Count - 1
                Dim track As MediaFile = tracks(trackIndex)
                Dim entryNumber As String = (trackIndex + 1).ToString()
                writer.Write("File" & entryNumber & "=")
                writer.WriteLine(FormatTrackPath(track, resolver))
                writer.WriteLine("Title" & entryNumber & "=" & track.GetTagValue(TagCode.Title))
                writer.WriteLine("Length" & entryNumber & "=" & CInt(track.GetDurationValue().ToSeconds()))
            Next
            writer.WriteLine("NumberOfEntries=" & tracks.Count)
            writer.WriteLine("Version=2")
        End Using
    End Sub

    ''' <summary>
    ''' A line-oriented scanner, not an XML parser. Each line is tested for one tag in this order:
    ''' entry start, ref or entryref, param, title, author, banner, entry end. Only the first match
    ''' is handled, so the input must have one tag per line, as WriteAsx writes. The entry's tags
    ''' and gains are reset at each entry start.
    ''' </summary>
    Protected Sub ReadAsxTracks(ByVal reader As StreamReader, ByVal tracks As List(Of MediaFile), ByVal loadMode As ReadMode)
        Dim index As Integer
        Dim line As String
        Dim entry As MediaFile = Nothing
        Dim closeIndex As Integer
        Dim paramName As String
        Dim paramValue As String
        Dim gains As ReplayGainList
        Dim trackGain As Decibels = Nothing
        Dim albumGain As Decibels = Nothing
        Dim bannerPath As FilePath2 = Nothing
        Dim refPath As FilePath2 = Nothing
        Dim paths As New List(Of FilePath2)
        Dim resolver As New PathResolver2(CStr(GetParentPath()), Nothing)
        ' Both encodings are the reader's current encoding and are never reassigned, so
        ' ConvertEncoding always takes its plain substring branch here.
        Dim sourceEncoding As Encoding = reader.CurrentEncoding
        Dim targetEncoding As Encoding = sourceEncoding
        Dim tags As New List(Of SelectionItem)
        Dim tagCodeValue As TagCode
        Dim artwork As ArtworkLink = Nothing
        Do While Not reader.EndOfStream
            line = reader.ReadLine()
            If line Is Nothing Then
                Exit Do
            End If
            index = line.IndexOf("<entry>", StringComparison.OrdinalIgnoreCase)
            If index <> -1 Then
                entry = New MediaFile()
                tags = New List(Of SelectionItem)
                trackGain = New Decibels()
                albumGain = New Decibels()
            Else
                index = line.IndexOf("<ref ", StringComparison.OrdinalIgnoreCase)
                If index = -1 Then
                    index = line.IndexOf("<entryref ", StringComparison.OrdinalIgnoreCase)
                End If
                If index = -1 Then
                    index = line.IndexOf("<param ", StringComparison.OrdinalIgnoreCase)
                    If index = -1 Then
                        index = line.IndexOf("<title>", StringComparison.OrdinalIgnoreCase)
                        If index = -1 Then
                            index = line.IndexOf("<author>", StringComparison.OrdinalIgnoreCase)
                            If index = -1 Then
                                index = line.IndexOf("<banner ", StringComparison.OrdinalIgnoreCase)
                                If index = -1 Then
                                    ' Closing an entry applies the collected tags through
                                    ' TagReader.MediaCatalog.gig. It stores any track and album
                                    ' gains seen both as a replay gain set and as the formatted
                                    ' FileReplayGain tag.
                                    If line.IndexOf("</entry", StringComparison.OrdinalIgnoreCase) <> -1 Then
                                        TagReader.MediaCatalog.gig(entry, tags)
                                        gains = New ReplayGainList()
                                        If Not trackGain.IsUnset() Then
                                            gains.AddGain(SourceKind.Track, trackGain)
                                        End If
                                        If Not albumGain.IsUnset() Then
                                            gains.AddGain(SourceKind.Album, albumGain)
                                        End If
                                        entry.SetReplayGainSet(gains)
                                        entry.SetTagValue(TagCode.FileReplayGain, gains.FormatTags(Nothing))
                                    End If
                                Else
                                    ' A banner that resolves to this playlist file means embedded
                                    ' artwork. "folder.jpg", written as is or as the file name in
                                    ' the entry's own folder, means the folder thumbnail; AndAlso
                                    ' binds tighter than OrElse, so the folder check applies only
                                    ' to the file-name test. Any other path is linked.
                                    index = line.IndexOf(""""c, index)
                                    If index <> -1 Then
                                        index += 1
                                        Dim bannerEnd As Integer = FindClosingQuote(line, index)
                                        If bannerEnd <> -1 Then
                                            Dim bannerText As String = ConvertEncoding(line, index, bannerEnd - index, sourceEncoding, targetEncoding)
                                            If resolver.TryResolvePath(bannerText, bannerPath) Then
                                                artwork = New ArtworkLink()
                                                If bannerPath = Location.Source Then
                                                    artwork.EmbedMode = ArtworkSource2.EmbedInFile
                                                ElseIf String.Compare(bannerText, "folder.jpg", StringComparison.OrdinalIgnoreCase) = 0 OrElse String.Compare(bannerPath.GetFileName(), "folder.jpg", StringComparison.OrdinalIgnoreCase) = 0 AndAlso bannerPath.GetDirectory() = entry.Path.GetDirectory() Then
                                                    artwork.EmbedMode = ArtworkSource2.FolderThumb
                                                Else
                                                    artwork.EmbedMode = ArtworkSource2.LinkToSource
                                                    artwork.SetPath(bannerPath)
                                                End If
                                                entry.Artwork.Add(artwork)
                                            End If
                                        End If
                                    End If
                                End If
                            Else
                                ' Skips the eight characters of "<author>" and takes the text up
                                ' to the closing tag on the same line, storing it as DISPLAY
                                ' ARTIST; a tag split across lines is ignored.
                                index += 8
                                Dim authorEnd As Integer = line.IndexOf("</author>", index, StringComparison.OrdinalIgnoreCase)
                                If authorEnd <> -1 Then
                                    tags.Add(New SelectionItem("DISPLAY ARTIST", TagCode.DisplayArtist, ConvertEncoding(line, index, authorEnd - index, sourceEncoding, targetEncoding)))
                                End If
                            End If
                        Else
                            ' Skips the seven characters of "<title>" and stores the text up to
                            ' the closing tag as the track title.
                            index += 7
                            Dim titleEnd As Integer = line.IndexOf("</title>", index, StringComparison.OrdinalIgnoreCase)
                            If titleEnd <> -1 Then
                                tags.Add(New SelectionItem(TagCode.TrackTitle, ConvertEncoding(line, index, titleEnd - index, sourceEncoding, targetEncoding)))
                            End If
                        End If
                    Else
                        ' Name and value are the first two quoted strings on the line;
                        ' FindClosingQuote skips doubled quotes, and the value then has them
                        ' undone. Timestamp, Added and Item Type set fields directly, Item Type on
                        ' whichever ArtworkLink the artwork variable last received; other names
                        ' are mapped through AsxTagKeys and also offered to the gain calculator.
                        index = line.IndexOf(""""c, index)
                        index += 1
                        closeIndex = FindClosingQuote(line, index)
                        If closeIndex <> -1 AndAlso closeIndex < line.Length - 1 Then
                            paramName = line.Substring(index, closeIndex - index)
                            index = line.IndexOf(""""c, closeIndex + 1)
                            If index <> -1 Then
                                index += 1
                                closeIndex = FindClosingQuote(line, index)
                                If closeIndex <> -1 Then
                                    paramValue = ConvertEncoding(line, index, closeIndex - index, sourceEncoding, targetEncoding).Replace("""""", """")
                                    If String.Compare(paramName, "Timestamp", StringComparison.OrdinalIgnoreCase) = 0 Then
                                        DateTime.TryParse(paramValue, entry.DateModified)
                                    ElseIf String.Compare(paramName, "Added", StringComparison.OrdinalIgnoreCase) = 0 Then
                                        DateTime.TryParse(paramValue, entry.aedy)
                                    ElseIf String.Compare(paramName, "Item Type", StringComparison.OrdinalIgnoreCase) = 0 Then
                                        Dim pictureTypeValue As Byte
                                        If Byte.TryParse(paramValue, pictureTypeValue) Then
                                            artwork.Holder = CType(pictureTypeValue, PictureType)
                                        End If
                                    Else
                                        tagCodeValue = TagReader.MediaCatalog.gik(AsxTagKeys, paramName, FileType.Playlist)
                                        tags.Add(New SelectionItem(paramName, tagCodeValue, paramValue))
                                        TagReader.GainCalculatorInstance.ghk(paramName, paramValue, trackGain, albumGain)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Else
                    ' For a ref, the href runs from the quote after "=" to the last quote before
                    ' "/>", or to the end of the line when there is no "/>". For example, <ref
                    ' href="C:\a.mp3" /> yields C:\a.mp3. A ref to another .asx file is ignored.
                    artwork = New ArtworkLink()
                    index = line.IndexOf(" href", index + 4, StringComparison.OrdinalIgnoreCase)
                    If index <> -1 Then
                        index = line.IndexOf("="c, index + 5)
                        If index <> -1 Then
                            index = line.IndexOf(""""c, index + 1)
                            Dim hrefEnd As Integer = line.IndexOf("/>", index + 1, StringComparison.Ordinal)
                            If hrefEnd = -1 Then
                                hrefEnd = line.Length - 1
                            End If
                            Dim tagEnd As Integer = hrefEnd
                            Do While hrefEnd > index
                                If line(hrefEnd) = """"c Then
                                    Exit Do
                                End If
                                hrefEnd -= 1
                            Loop
                            If hrefEnd = index Then
                                hrefEnd = tagEnd + 1
                            End If
                            Dim hrefText As String = ConvertEncoding(line, index + 1, hrefEnd - index - 1, sourceEncoding, targetEncoding)
                            If resolver.TryResolvePath(hrefText, refPath) AndAlso String.Compare(refPath.GetExtension(), ".asx", StringComparison.OrdinalIgnoreCase) <> 0 Then
                                ' In redirect files the entry itself becomes the track and is
                                ' added at once, so tags read later, up to the closing entry tag,
                                ' land on that same object. Ordinary ASX files only collect the
                                ' path for AddTracks.
                                If Format = PlaylistFormat.AsxRedirect Then
                                    entry.Path = refPath
                                    entry.aefi()
                                    tracks.Add(entry)
                                Else
                                    paths.Add(refPath)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Loop
        AddTracks(tracks, paths, loadMode)
    End Sub

    ''' <summary>
    ''' Converts the substring through bytes only when the two encodings are different objects;
    ''' otherwise it returns the plain substring.
    ''' </summary>
    Private Shared Function ConvertEncoding(ByVal text As String, ByVal startIndex As Integer, ByVal length As Integer, ByVal sourceEncoding As Encoding, ByVal targetEncoding As Encoding) As String
        If sourceEncoding Is targetEncoding Then
            Return text.Substring(startIndex, length)
        End If
        Return targetEncoding.GetString(sourceEncoding.GetBytes(text.Substring(startIndex, length)))
    End Function

    ''' <summary>
    ''' Returns the index of the first quote at or after startIndex that is not part of a doubled
    ''' pair. For a""b" from index 0, the pair at 1 and 2 is skipped and 4 is returned. Returns -1
    ''' when startIndex is past the end or no quote is found.
    ''' </summary>
    Private Shared Function FindClosingQuote(ByVal text As String, ByVal startIndex As Integer) As Integer
        Dim index As Integer = startIndex
        If index >= text.Length Then
            Return -1
        End If
        Do
            index = text.IndexOf(""""c, index)
            If index = -1 Then
                Return -1
            End If
            If index = text.Length - 1 OrElse text(index + 1) <> """"c Then
                Return index
            End If
            index += 2
        Loop While index <> text.Length
        Return index
    End Function

    ''' <summary>
    ''' The StreamWriter's default encoding is UTF-8, which matches the encoding param. Plain ASX
    ''' writes ref, title and author per entry. Redirect files also write every mapped tag, Added
    ''' and Timestamp, replay gains and artwork banners, which ReadAsxTracks reads back into the
    ''' entry.
    ''' </summary>
    Private Sub WriteAsx(ByVal stream As FileStream, ByVal tracks As IList(Of MediaFile))
        Dim resolver As New PathResolver2(CStr(GetParentPath()), Nothing)
        Using writer As New StreamWriter(stream)
            writer.WriteLine("<asx version=""3.0"">")
            writer.WriteLine("  <param name=""encoding"" value=""utf-8"" />")
            If Format = PlaylistFormat.AsxRedirect Then
                writer.WriteLine("  <title>MusicBee redirection file</title>")
            End If
            For Each track As MediaFile In tracks
                Dim tags As List(Of SelectionItem) = TagReader.MediaCatalog.gil(AsxTagKeys, track, FileType.Playlist, Nothing, "Display Composer")
                writer.WriteLine("  <entry>")
                writer.Write("    <ref href=""")
                writer.Write(FormatTrackPath(track, resolver))
                writer.WriteLine(""" />")
                writer.Write("    <title>")
                writer.Write(track.GetTagValue(TagCode.Title))
                writer.WriteLine("</title>")
                writer.Write("    <author>")
                writer.Write(track.GetTagValue(TagCode.Artist))
                writer.WriteLine("</author>")
                If Format = PlaylistFormat.AsxRedirect Then
                    For Each tag As SelectionItem In tags
                        If tag.ajwr IsNot Nothing Then
                            WriteAsxParam(writer, tag.ajwp, tag.ajwr.ToString())
                        End If
                    Next
                    ' Dates use a fixed yyyy-MM-dd HH:mm:ss layout, and ReadAsxTracks reads them
                    ' back with DateTime.TryParse.
                    WriteAsxParam(writer, "Added", track.aedy.ToString("yyyy-MM-dd HH:mm:ss"))
                    WriteAsxParam(writer, "Timestamp", track.DateModified.ToString("yyyy-MM-dd HH:mm:ss"))
                    If track.HasReplayGain() Then
                        Dim gainTags As New List(Of SelectionItem)
                        Dim gains As New ReplayGainList()
                        ' Gains come from the file's own tags through TagReader.ggv, split on NUL;
                        ' a parse failure is ignored and just yields fewer gain params.
                        Try
                            gains.ParseReplayGainTags(TagReader.ggv(track.Path).FormatTags(Nothing).Split(New Char() {ChrW(0)}))
                        Catch ex As Exception
                        End Try
                        For Each gain As KeyValuePair(Of SourceKind, Decibels) In gains
                            TagReader.MediaCatalog.gim(gainTags, gain.Key, Double.NaN, gain.Value, "")
                        Next
                        For Each gainTag As SelectionItem In gainTags
                            WriteAsxParam(writer, gainTag.ajwp, gainTag.ajwr.ToString())
                        Next
                    End If
                    ' Folder thumbnails are written with href folder.jpg, which ReadAsxTracks maps
                    ' back to FolderThumb. Other artwork is written only when HasEmbedding reports
                    ' True and the artwork has a path.
                    For Each artwork As ArtworkLink In track.Artwork
                        If (artwork.EmbedMode And ArtworkSource2.FolderThumb) = ArtworkSource2.FolderThumb Then
                            writer.WriteLine("    <banner href = ""folder.jpg"">")
                            writer.WriteLine("      <param name = ""Item Storage"" value = ""1"" />")
                            writer.WriteLine("      <param name = ""Item Type"" value = """ & CByte(artwork.Holder) & """ />")
                            writer.WriteLine("    </banner>")
                        ElseIf artwork.HasEmbedding() Then
                            If Not artwork.GetPath().IsEmpty() Then
                                writer.WriteLine("    <banner href = """ & FormatArtworkPath(artwork.GetPath(), resolver) & """>")
                                writer.WriteLine("      <param name = ""Item Storage"" value = ""1"" />")
                                writer.WriteLine("      <param name = ""Item Type"" value = """ & CByte(artwork.Holder) & """ />")
                                writer.WriteLine("    </banner>")
                            End If
                        End If
                    Next
                End If
                writer.WriteLine("  </entry>")
            Next
            writer.WriteLine("</asx>")
        End Using
    End Sub

    Private Sub WriteAsxParam(ByVal writer As StreamWriter, ByVal paramName As String, ByVal value As String)
        ' Empty values are left out entirely, and quotes are doubled, the inverse of the
        ' unescaping in ReadAsxTracks.
        If value.Length > 0 Then
            writer.WriteLine("    <param name = """ & paramName & """ value = """ & value.Replace("""", """""") & """ />")
        End If
    End Sub

    ''' <summary>
    ''' Outside Full mode, each path becomes a bare MediaFile holding only the path. In Full mode
    ''' the whole batch is scanned first, and then each track is fetched from TrackLibrary in list
    ''' order, so order and repeats are preserved.
    ''' </summary>
    Private Sub AddTracks(ByVal tracks As List(Of MediaFile), ByVal paths As List(Of FilePath2), ByVal loadMode As ReadMode)
        If paths.Count > 0 Then
            If loadMode <> ReadMode.Full Then
                For Each trackPath As FilePath2 In paths
                    tracks.Add(New MediaFile() With {.Path = trackPath})
                Next
            Else
                ScanService.ScanFiles(paths, False, Nothing)
                For Each trackPath As FilePath2 In paths
                    tracks.Add(TrackLibrary.GetTrack(trackPath))
                Next
            End If
        End If
    End Sub

    Private Function FormatTrackPath(ByVal track As MediaFile, ByVal resolver As PathResolver2) As String
        ' Paths go through the device's sync options only when GetSettings reports afps and this
        ' is not an export copy. Export copies use FormatExportPath, except redirect ASX, which
        ' like the remaining cases is expanded by the resolver.
        Dim device As SyncDevice = GetSettings()
        If Not device.afps OrElse _isExportCopy Then
            If _isExportCopy AndAlso Format <> PlaylistFormat.AsxRedirect Then
                Return FormatExportPath(track.Path)
            End If
            Return resolver.ExpandShortPath(CStr(track.Path))
        End If
        Return device._syncOptions.abmm(track.Path, device._targetFolder, GetParentPath())
    End Function

    Private Function FormatArtworkPath(ByVal artworkPath As FilePath2, ByVal resolver As PathResolver2) As String
        If _isExportCopy Then
            Return FormatExportPath(artworkPath)
        End If
        Return resolver.ExpandShortPath(CStr(artworkPath))
    End Function

    ''' <summary>
    ''' Applies three optional rewrites in order. With AppState.AppHost.hxp.hwt set and no forward
    ''' slash, FileServices.yel tries to make the path relative to the playlist folder. A leading
    ''' hwv prefix is replaced by hww, ignoring case. With hwu set, backslashes become forward
    ''' slashes. With hwv "C:\A" and hww "D:\B", a path "C:\A\x.mp3" left absolute becomes
    ''' "D:\B\x.mp3".
    ''' </summary>
    Private Function FormatExportPath(ByVal filePath As FilePath2) As String
        Dim text As String = filePath.GetRaw()
        If AppState.AppHost.hxp.hwt AndAlso text.IndexOf("/"c) = -1 Then
            Dim relativePath As New StringBuilder(260)
            If FileServices.yel(relativePath, CStr(GetParentPath()), 16, text, 0) Then
                text = relativePath.ToString()
            End If
        End If
        If Not String.IsNullOrEmpty(AppState.AppHost.hxp.hwv) AndAlso text.StartsWith(AppState.AppHost.hxp.hwv, StringComparison.OrdinalIgnoreCase) Then
            text = AppState.AppHost.hxp.hww & text.Substring(AppState.AppHost.hxp.hwv.Length)
        End If
        If AppState.AppHost.hxp.hwu Then
            text = text.Replace("\"c, "/"c)
        End If
        Return text
    End Function

    ''' <summary>
    ''' Reads the full list, appends the new tracks in order without any duplicate check and
    ''' rewrites the whole playlist.
    ''' </summary>
    Public Overridable Sub AppendTracks(ByVal newTracks As IList(Of MediaFile))
        Dim tracks As List(Of MediaFile) = equ(TriState.UseDefault)
        tracks.AddRange(newTracks)
        Save(tracks)
    End Sub

    Public Overridable Sub RemoveTracks(ByVal tracksToRemove As MediaFile())
        RemoveTracks(tracksToRemove, Nothing)
    End Sub

    ''' <summary>
    ''' Matching is by the DragDropUtil.alns key under PathComparer2. A path in tracksToKeep
    ''' protects only its first occurrence, because it is taken out of the keep set when met. For
    ''' the list [p1, p2, p1] with keep {p1, p2} and remove {p1}, the result is [p1, p2]. Nothing is
    ''' saved when no entry was removed.
    ''' </summary>
    Private Sub RemoveTracks(ByVal tracksToRemove As MediaFile(), ByVal tracksToKeep As List(Of MediaFile))
        Dim removePaths As New HashSet(Of FilePath2)(tracksToRemove.Length, PathComparer2.Instance)
        Dim keepPaths As New HashSet(Of FilePath2)(PathComparer2.Instance)
        For Each track As MediaFile In tracksToRemove
            removePaths.Add(DragDropUtil.alns(track))
        Next
        If tracksToKeep IsNot Nothing Then
            For Each track As MediaFile In tracksToKeep
                keepPaths.Add(DragDropUtil.alns(track))
            Next
        End If
        Dim tracks As List(Of MediaFile) = equ(TriState.UseDefault)
        Dim changed As Boolean = False
        Dim index As Integer = 0
        Do While index < tracks.Count
            Dim trackPath As FilePath2 = DragDropUtil.alns(tracks(index))
            If keepPaths.Contains(trackPath) Then
                keepPaths.Remove(trackPath)
                index += 1
            ElseIf Not removePaths.Contains(trackPath) Then
                index += 1
            Else
                changed = True
                tracks.RemoveAt(index)
            End If
        Loop
        If changed Then
            Save(tracks)
        End If
    End Sub

    ''' <summary>
    ''' Collects the tracks that IsMissing reports and those whose path DeviceRegistry.IsDirectory
    ''' rejects, removes them in one rewrite and returns how many were collected.
    ''' </summary>
    Public Function RemoveDuplicateTracks() As Integer
        Dim tracksToRemove As New List(Of MediaFile)
        For Each track As MediaFile In equ(TriState.UseDefault)
            If track.IsMissing() Then
                tracksToRemove.Add(track)
            ElseIf Not DeviceRegistry.IsDirectory(track.Path) Then
                tracksToRemove.Add(track)
            End If
        Next
        RemoveTracks(tracksToRemove.ToArray(), Nothing)
        Return tracksToRemove.Count
    End Function

    ''' <summary>
    ''' Duplicates are judged by the combined artist-and-title tag, ignoring case, and 197 is only
    ''' the set's initial capacity. The first track with each name is passed as tracksToKeep, so
    ''' removing a later copy that shares its path cannot remove the first as well.
    ''' </summary>
    Public Function RemoveDuplicateTitles() As Integer
        Dim namesPresent As New HashSet(Of String)(197, StringComparer.OrdinalIgnoreCase)
        Dim tracksToKeep As New List(Of MediaFile)
        Dim tracksToRemove As New List(Of MediaFile)
        For Each track As MediaFile In equ(TriState.UseDefault)
            If namesPresent.Add(track.GetTagValue(TagCode.ArtistAndTitle)) Then
                tracksToKeep.Add(track)
            Else
                tracksToRemove.Add(track)
            End If
        Next
        RemoveTracks(tracksToRemove.ToArray(), tracksToKeep)
        Return tracksToRemove.Count
    End Function

    Public Overridable Sub ReorderTracks(ByVal indexes As IList(Of Integer))
        ' DragDropUtil.alno computes the new order from the full list and the given indexes, and
        ' the whole list is saved.
        Save(DragDropUtil.alno(equ(TriState.UseDefault), indexes))
    End Sub

    ''' <summary>
    ''' Leaves DeviceList playlists and an empty map alone. A quick pass over GetPathArray, which
    ''' may come from a cache, checks whether any path is in the map, and only then is the list
    ''' reread and rewritten. DragDropUtil.alnu gives the key looked up in the map, and a hit is
    ''' rebuilt by alns from the new path and chapter + 1. Returns whether any key matched.
    ''' </summary>
    Public Overridable Function RemapPaths(ByVal pathMap As Dictionary(Of FilePath2, FilePath2)) As Boolean
        Dim found As Boolean = False
        Dim chapter As Integer = 0
        If Format <> PlaylistFormat.DeviceList AndAlso pathMap.Count > 0 Then
            Dim currentPaths As FilePath2() = DragDropUtil.alnv(GetPathArray())
            Dim newPath As FilePath2 = Nothing
            For index As Integer = 0 To currentPaths.Length - 1
                Dim ignored As FilePath2 = Nothing
                If pathMap.TryGetValue(currentPaths(index), ignored) Then
                    found = True
                    Exit For
                End If
            Next
            If found Then
                Dim paths As List(Of FilePath2) = GetTrackPaths()
                Dim tracks As New List(Of MediaFile)
                For index As Integer = 0 To paths.Count - 1
                    Dim basePathValue As FilePath2 = DragDropUtil.alnu(paths(index), chapter)
                    If pathMap.TryGetValue(basePathValue, newPath) Then
                        paths(index) = DragDropUtil.alns(newPath, chapter + 1)
                    End If
                    tracks.Add(DragDropUtil.alnt(CStr(paths(index))))
                Next
                Save(tracks)
            End If
        End If
        Return found
    End Function

    ''' <summary>
    ''' Moves every path under oldRoot to the same relative place under newRoot. With old D:\Music
    ''' and new E:\Audio, D:\Music\A\b.mp3 becomes E:\Audio\A\b.mp3. Nothing is saved when no path
    ''' lies under oldRoot, and DeviceList playlists are skipped.
    ''' </summary>
    Public Overridable Sub ReplaceRoot(ByVal oldRoot As FolderPath, ByVal newRoot As FolderPath)
        If Format <> PlaylistFormat.DeviceList Then
            Dim paths As List(Of FilePath2) = GetTrackPaths()
            Dim changed As Boolean = False
            Dim tracks As New List(Of MediaFile)(paths.Count)
            For index As Integer = 0 To paths.Count - 1
                Dim trackPath As FilePath2 = paths(index)
                If oldRoot.IsUnderPathString(trackPath) Then
                    changed = True
                    trackPath = TempFiles.ResolveFile(newRoot, CStr(trackPath.GetRelativeTo(oldRoot)))
                End If
                tracks.Add(DragDropUtil.alnt(CStr(trackPath)))
            Next
            If changed Then
                Save(tracks)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirrors the playlist's folder relative to AppState.AppHost.hxn under
    ''' AppState.AppHost.hxp.hwr, or uses hwr itself for playlists outside hxn. The extension comes
    ''' from TagReader.gft for the format in hxp.hws.
    ''' </summary>
    Public Function GetDefaultSavePath() As FilePath2
        Dim folder As FolderPath
        If Not AppState.AppHost.hxn.IsUnderPathString(Location.Source) Then
            folder = AppState.AppHost.hxp.hwr
        Else
            folder = FolderPath.acpw(AppState.AppHost.hxp.hwr, CStr(Location.Source.GetRelativeTo(AppState.AppHost.hxn).GetDirectory()))
        End If
        Return TempFiles.ResolveFile(folder, GetDisplayName() & TagReader.gft(AppState.AppHost.hxp.hws))
    End Function

    Public Overridable Sub SaveBackup(ByVal tracks As List(Of MediaFile))
        ' The backup is a separate export-copy instance in the hxp.hws format, so its paths go
        ' through FormatExportPath and its Save never counts it as under hxn, which keeps it from
        ' starting another backup.
        Call New PlaylistFile(GetDefaultSavePath(), AppState.AppHost.hxp.hws, True).Save(If(tracks, equ(TriState.UseDefault)))
    End Sub

    ''' <summary>
    ''' Rewrites the file from a fresh full read, so even a header-only change costs a full read and
    ''' write.
    ''' </summary>
    Public Overridable Sub Save()
        Save(equ(TriState.UseDefault))
    End Sub

    Public Overridable Sub Save(ByVal tracks As List(Of MediaFile))
        ' A Nothing list is saved as an empty playlist. EnsureLoaded runs before writing so the
        ' header holds the stored values rather than defaults.
        If tracks Is Nothing Then
            tracks = New List(Of MediaFile)
        End If
        EnsureLoaded()
        ' DeviceList playlists and non-binary playlists on portable devices are handed to
        ' DeviceRegistry.SaveEntry, and no file is written here.
        If Format = PlaylistFormat.DeviceList OrElse Format <> PlaylistFormat.Mbp AndAlso GetSettings()._connectionKind = FolderKind.PortableDevice Then
            DeviceRegistry.SaveEntry(Me, tracks)
            Return
        End If

        Dim inLibrary As Boolean
        ' A playlist counts as in the library only when its folder lies under AppState.AppHost.hxn
        ' and it is neither an export copy nor a NowPlaying view. Only then are deferred library
        ' saves, the hzr call and backups considered.
        If Not _isExportCopy AndAlso Location.Kind <> PlaylistKind.NowPlaying Then
            Dim folder As FolderPath = Location.Source.GetDirectory()
            inLibrary = folder.IsUnder(AppState.AppHost.hxn)
        Else
            inLibrary = False
        End If
        If inLibrary Then
            ' With AppState.ServiceHub.hvf set, a deferred library save is always requested.
            ' Otherwise one is requested only when some SmartPlaylist2 with the Playlist filter
            ' lists this file among its SourcePaths.
            If AppState.ServiceHub.hvf Then
                TrackLibrary.DeferSave()
            Else
                For Each playlist As PlaylistFile In AppState.AppHost.hzn()
                    Dim smartPlaylist As SmartPlaylist2 = TryCast(playlist, SmartPlaylist2)
                    If smartPlaylist IsNot Nothing AndAlso (smartPlaylist.acrx And LibraryFilter.Playlist) = LibraryFilter.Playlist AndAlso smartPlaylist.SourcePaths.Contains(Location.Source) Then
                        TrackLibrary.DeferSave()
                        Exit For
                    End If
                Next
            End If
        End If

        ' Before writing, tracks that are neither cue-backed nor of an audio category are
        ' registered. URLs go into WebTrackCache if not cached yet, and, unless this is an export
        ' copy, files that TrackLibrary.IsAvailable rejects have their metadata stored through
        ' SaveMetadata.
        For Each track As MediaFile In tracks
            If Not track.IsCueBacked() AndAlso Not track.HasAudioCategory() Then
                If track.Path.GetPathKind() = FileKind2.Url Then
                    If Not TrackLibrary.WebTrackCache.IsCached(track.Path) Then
                        TrackLibrary.WebTrackCache.AddCached(track)
                    End If
                ElseIf Not _isExportCopy AndAlso Not TrackLibrary.IsAvailable(track.Path) Then
                    TrackLibrary.SaveMetadata(track)
                End If
            End If
        Next

        SyncLock FileLock
            ' The list is written to a .tmp path beside the playlist and passed to FileService.yqi
            ' only after the writer has closed, so an exception while writing leaves the existing
            ' file untouched. A read-only playlist has its attribute cleared first and set again
            ' afterwards.
            Dim tempPath As FilePath2 = Location.Source
            tempPath.SetExtension(".tmp")
            Using stream As FileStream = DriveMediaSource.CreateWriteStream(tempPath, FileMode.Create)
                Select Case Format
                    Case PlaylistFormat.Mbp
                        WriteBinary(stream, tracks)
                    Case PlaylistFormat.Xspf
                        WriteXspf(stream, tracks)
                    Case PlaylistFormat.Asx, PlaylistFormat.AsxRedirect
                        WriteAsx(stream, tracks)
                    Case PlaylistFormat.Pls
                        WritePls(stream, tracks)
                    Case PlaylistFormat.Wpl
                        WriteWpl(stream, tracks)
                    ' Case Else covers all M3U variants, so any format not listed above is written
                    ' as M3U.
                    Case Else
                        WriteM3u(stream, tracks)
                End Select
            End Using
            If IsMarkedReadOnly() Then
                FileServices.FileServices.FileService.ypx(Location.Source, FileAttributes.Normal, False)
            End If
            FileServices.FileServices.FileService.yqi(tempPath, Location.Source, False)
            If IsMarkedReadOnly() Then
                FileServices.FileServices.FileService.ypx(Location.Source, FileAttributes.ReadOnly, False)
            End If
        End SyncLock

        ' After the file is written, a library playlist passes the saved list to
        ' AppState.AppHost.hzr and writes a backup through SaveBackup when the header asks for
        ' one.
        If inLibrary Then
            AppState.AppHost.hzr(Me, tracks)
            If GetKeepBackup() Then
                SaveBackup(tracks)
            End If
        End If
    End Sub

    ''' <summary>
    ''' With no list given, binary and XSPF playlists keep their tracks as read. Other formats
    ''' expand each track that IsCueOutOfDate reports into its cue tracks from
    ''' CueSheetCache.GetCueTrackList. Format and extension change before Save, so the new format is
    ''' written to the new path, and the old file is deleted only when asked and when the path
    ''' actually changed.
    ''' </summary>
    Public Sub ChangeFormat(ByVal newFormat As PlaylistFormat, ByVal tracks As List(Of MediaFile), ByVal deleteOld As Boolean)
        Dim oldPath As FilePath2
        If tracks Is Nothing Then
            If Format = PlaylistFormat.Mbp OrElse Format = PlaylistFormat.Xspf Then
                tracks = equ(TriState.UseDefault)
            Else
                tracks = New List(Of MediaFile)
                For Each track As MediaFile In equ(TriState.UseDefault)
                    If Not track.IsCueOutOfDate() Then
                        tracks.Add(track)
                    Else
                        tracks.AddRange(CueSheetCache.GetCueTrackList(track))
                    End If
                Next
            End If
        End If
        oldPath = Location.Source
        Format = newFormat
        Location.Source.SetExtension(TagReader.gft(newFormat))
        Save(tracks)
        If deleteOld AndAlso Location.Source <> oldPath Then
            FileServices.FileServices.FileService.yqf(oldPath, True)
        End If
    End Sub

End Class
