' Presents an iPod that Windows has mounted as a SyncDevice. Its tracks and playlists come from
' the iPod's own database rather than from folders. The constructor reads the device info, picks
' names and capabilities, takes a lock and builds a lookup from file path to track id. Reads such
' as GetItems, GetExistingItem and GetTrack turn database tracks into MediaFile objects through
' CreateSongFromIPodSong, UpdateTransferMarks and UpdateSongDynamicData, then store them in the
' folder cache. Writes go back into the track objects and then through CorrectAndSaveDatabase,
' which saves at once unless OnSyncBegin has queued saving until OnSyncEnd. OnSyncStarting saves,
' releases the lock and clears IPod, and members that dereference IPod need it still set.
Imports System.IO
Imports MusicBee.Media
Imports MusicBeeIPod

''' <summary>
'''   An iPod device that is currently recognized in Windows
''' </summary>
Friend NotInheritable Class IPodDevice
    Inherits SyncDevice

#Region "Member Variables"
    ' The drive on which the iPod is mounted
    Protected ReadOnly aiDriveInfo As DriveInfo
    ' The iPod device
    Protected IPod As MusicBeeIPod.IPod
    ' Keep this lookup table handy to quickly find a track
    Protected ReadOnly aiTrackLookup As Dictionary(Of FilePath2, Integer) = Nothing
    ' Do we need to save changes to the database
    Private aiSavingQueued As Boolean = False

    ''' <summary>
    ''' Dates at or before this value count as unset. CreateSongFromIPodSong turns such a DateAdded
    ''' into the current time and such a LastPlayed into Date.MinValue, and GetLastModified returns
    ''' this value when a path has no track.
    ''' </summary>
    Protected Shared ReadOnly ITunesEpoch As New Date(1904, 1, 1)
#End Region

#Region "Constructors"
    ''' <summary>
    '''   Initializes a new instance of the IPodDevice class
    ''' </summary>
    Public Sub New()
        ' Sets only the device kind. IPod, the drive info and aiTrackLookup stay Nothing, so
        ' members that use them need the other constructor.
        _deviceKind = DeviceKind.IPod
    End Sub

    ''' <summary>
    '''   Initializes a new instance of the IPodDevice class
    ''' </summary>
    Public Sub New(ByVal pIPod As MusicBeeIPod.IPod, ByVal pDriveInfo As DriveInfo)
        ' Set member variables
        aiDriveInfo = pDriveInfo
        _deviceKind = DeviceKind.IPod
        _connectionKind = FolderKind.Virtual
        _supportsMove = True
        _supportsStreaming = True
        _verifyCopies = False
        _allowDuplicates = True
        ' Follows _supportsMove, which was set to True just above, so partial transfers resume
        ' here.
        _resumePartial = _supportsMove
        _isCancelled = False
        ' Refresh after sync starts out on only for a writable iPod. It is switched off again
        ' further down if two database tracks resolve to the same path.
        _refreshAfterSync = pIPod.IsWritable
        _showProgress = True
        _autoRefresh = True
        _ignoreErrors = True
        _preserveFolders = True
        ' Both work counters start at the same value.
        _queuedWork = 65536
        _pendingWork = 65536
        ' Set the basic device information when retrieving it from the iPod
        _deviceId = pIPod.DeviceInfo.SerialNumber
        ' The serial number comes first and the FireWire id is the fallback. If both are empty,
        ' the display name chosen below becomes the id.
        If String.IsNullOrEmpty(_deviceId) Then
            _deviceId = pIPod.DeviceInfo.FirewireId
        End If
        ' Now get some nicer name suggestions
        Dim lFamily As MusicBeeIPod.IPodFamily = pIPod.DeviceInfo.Family
        ' The family picks the default display name. The Nano and Shuffle families also change the
        ' refresh and error-handling flags set above.
        Select Case lFamily
            Case MusicBeeIPod.IPodFamily.iPodNanoG1, MusicBeeIPod.IPodFamily.iPodNanoG2,
                 MusicBeeIPod.IPodFamily.iPodNanoG3, MusicBeeIPod.IPodFamily.iPodNanoG4,
                 MusicBeeIPod.IPodFamily.iPodNanoG5
                _rootPath = "iPod Nano"
                ' This compares enum values, so the result follows the declared order of
                ' IPodFamily. It holds for Nano families from iPodNanoG3 onward in that order.
                _autoRefresh = lFamily >= MusicBeeIPod.IPodFamily.iPodNanoG3
                _ignoreErrors = False
            Case MusicBeeIPod.IPodFamily.iPodMini
                _rootPath = "iPod Mini"
            Case MusicBeeIPod.IPodFamily.iPodShuffleG1, MusicBeeIPod.IPodFamily.iPodShuffleG2,
                 MusicBeeIPod.IPodFamily.iPodShuffleG3
                _rootPath = "iPod Shuffle"
                ' Only the third-generation Shuffle keeps auto refresh.
                _autoRefresh = lFamily = MusicBeeIPod.IPodFamily.iPodShuffleG3
                _ignoreErrors = False
            Case MusicBeeIPod.IPodFamily.iPhone, MusicBeeIPod.IPodFamily.iPhone3G,
                 MusicBeeIPod.IPodFamily.iPhone3GS
                ' The iPhone families prefer the name the file system reports and fall back to a
                ' generic label.
                If String.IsNullOrEmpty(pIPod.FileSystem.Name) Then
                    _rootPath = "iPhone/iTouch"
                Else
                    _rootPath = pIPod.FileSystem.Name
                End If
            Case Else
                _rootPath = "iPod"
        End Select
        ' The family-based name is captured here, before a master playlist name can replace
        ' _rootPath. For example, a Nano whose master playlist is called "Kitchen" gets
        ' manufacturer "iPod Nano" and root path "Kitchen".
        _manufacturer = _rootPath
        ' Is there a master playlist with a name given by the user?
        If pIPod.Playlists.Count > 0 AndAlso pIPod.Playlists(0).IsMaster Then
            ' Only the first playlist is checked, and only when it is flagged as master.
            _rootPath = pIPod.Playlists(0).Name
        End If
        ' Last resort is to use the name
        If String.IsNullOrEmpty(_deviceId) Then
            _deviceId = _rootPath
        End If
        ' The name filter takes whatever id survived the fallbacks: serial number, FireWire id or
        ' display name.
        _nameFilter = _deviceId
        IPod = pIPod
        _friendlyName = "Apple Inc"
        ' The volume label is the raw serial number even when it is empty, whereas _deviceId may
        ' have fallen back to another value.
        _volumeLabel = pIPod.DeviceInfo.SerialNumber
        _driveLetter = Nothing
        _selectedIndex = -1
        ' Construct the root path
        _rootFolder = New FolderPath(_rootPath)
        ' The drive root is the base folder. Every track path, playlist location and artwork path
        ' in this class is built from it with TempFiles.ResolveFile.
        _targetFolder = New FolderPath(pDriveInfo.RootDirectory.FullName)
        _deleteAfterSync = True
        ' Set total drive size
        _bytesFree = CULng(pIPod.FileSystem.TotalSize)
        ' List of supported file types
        _supportedFormats.Add(AudioFormat.Mp3)
        ' Only MP3, AAC and ALAC are listed, so other formats are not offered as supported.
        _supportedFormats.Add(AudioFormat.Aac)
        _supportedFormats.Add(AudioFormat.Alac)
        ' The settings object is given this device and is created only after the capability fields
        ' above have been set.
        _syncOptions = New OrganiserSettings(Me)
        ' Is there a set of supported cover sizes?
        If pIPod.DeviceInfo.SupportedArtworkFormats.Count = 0 Then
            ' When the iPod reports no artwork formats, artwork is switched off and _imageSizes
            ' stays empty.
            _syncOptions.ArtworkMode = ArtworkSource2.None
        Else
            For Each lSupportedSize As Parsers.Artwork.SupportedArtworkFormat In pIPod.DeviceInfo.SupportedArtworkFormats
                ' Each reported format adds one size, with width and height converted to Integer.
                ' Repeated sizes are not filtered out.
                _imageSizes.Add(New Size(CInt(lSupportedSize.Width), CInt(lSupportedSize.Height)))
            Next
        End If
        ' Try a quick lock
        Try
            ' A failed lock is ignored and construction goes on without it. The matching
            ' ReleaseLock in OnSyncStarting also swallows its failures.
            pIPod.AcquireLock()
        Catch
        End Try
        ' Build track lookup table
        aiTrackLookup = New Dictionary(Of FilePath2, Integer)(pIPod.Tracks.Count, PathComparer2.Instance)
        For Each lTrack As Parsers.iTunesDB.Track In pIPod.Tracks
            Dim lPath As FilePath2 = TempFiles.ResolveFile(_targetFolder, lTrack.FilePath)
            ' The first track that resolves to a path wins. Later tracks with the same path are
            ' left out of the lookup, and refresh after sync is turned off.
            If aiTrackLookup.ContainsKey(lPath) Then
                ' The iPod contains multiple tracks with the same path
                _refreshAfterSync = False
            Else
                aiTrackLookup.Add(lPath, lTrack.Id)
            End If
        Next
    End Sub
#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Runs these steps in order: reset the sync state, save pending database changes, clear the
    ''' save queue, close the folder cache, release the lock and drop the iPod object. The Finally
    ''' clears IPod even when releasing the lock throws. After this, IsDeviceReady returns False and
    ''' ShouldSkipSync returns True without ejecting.
    ''' </summary>
    Public Overrides Sub OnSyncStarting()
        If IPod IsNot Nothing Then
            ResetSyncState()
            If IPod.NeedsSaving Then
                Try
                    ' A failed save is swallowed so that the cache is still closed and the lock
                    ' still released.
                    CorrectAndSaveDatabase()
                Catch
                End Try
            End If
            aiSavingQueued = False
            If _folderCache IsNot Nothing Then
                Try
                    _folderCache.Close()
                Catch
                End Try
            End If
            Try
                IPod.ReleaseLock()
            Catch
            Finally
                ' Forget the iPod object
                IPod = Nothing
            End Try
        End If
    End Sub

    ''' <summary>
    '''   Saves the database right away unless saving is queued until the end of a sync
    ''' </summary>
    Private Sub CorrectAndSaveDatabase(ByVal pFast As Boolean)
        ' This overload decides between three cases. If saving is not queued, it does a full save
        ' with temp cleanup. If saving is queued and pFast is True, it saves the database alone
        ' when it has changes. If saving is queued and pFast is False, nothing is saved until
        ' OnSyncEnd. Playlist edits pass True and track edits pass False, so during a queued sync
        ' only playlist edits reach the device at once.
        If aiSavingQueued = False Then
            CorrectAndSaveDatabase()
        ElseIf pFast = True AndAlso IPod.NeedsSaving = True Then
            IPod.SaveChanges()
        End If
    End Sub

    ''' <summary>
    '''   Save the changes and remove the temporary files left by the save
    ''' </summary>
    Private Sub CorrectAndSaveDatabase()
        ' Does nothing once OnSyncStarting has cleared IPod.
        If IPod IsNot Nothing Then
            ' The time is taken before saving, so only temp files created during or after this
            ' save are treated as its leftovers.
            Dim lPreSaveTime As Date = Date.UtcNow
            If IPod.NeedsSaving = True Then
                IPod.SaveChanges()
            End If
            ' Searches only the top level of the system temp folder for files matching *.tmp.
            Dim lResult As List(Of FileSnapshot) = FileServices.FileServices.FileSearch.FindFiles(CType(Path.GetTempPath(), FolderPath), "*.tmp",
                                                                                               FileServices.SearchOption.TopDirectoryOnly)
            For lIdx As Integer = lResult.Count - 1 To 0 Step -1
                ' The name without its extension must also end in "tmp". For example, "x.tmp.tmp"
                ' gives "x.tmp" and qualifies, while "abc.tmp" gives "abc" and is kept. A matching
                ' file created before lPreSaveTime is also kept.
                If lResult(lIdx).Location.GetNameWithoutExtension().EndsWith("tmp", StringComparison.OrdinalIgnoreCase) AndAlso
                   lResult(lIdx).CreatedTime >= lPreSaveTime Then
                    FileServices.FileServices.FileService.DeleteFile(lResult(lIdx).Location, True)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Ejects the device and reports whether the sync should be skipped. IPod is read once into a
    ''' local, so the steps below use one reference even if the field is cleared meanwhile. With no
    ''' iPod the result is True and nothing is ejected.
    ''' </summary>
    Public Overrides Function ShouldSkipSync() As Boolean
        Dim lResult As Boolean
        Dim lCurrentIPod As MusicBeeIPod.IPod = IPod
        If lCurrentIPod Is Nothing Then
            lResult = True
        Else
            ' The registry entry goes before the eject attempt, so it is removed even if both ways
            ' of ejecting fail. AddSong checks this registry and stops once the entry is gone.
            DeviceRegistry.RemoveItem(_deviceId)
            Try
                lCurrentIPod.Eject()
                lResult = True
            Catch
                ' When the library eject throws, the fallback ejects by the iPod's first drive
                ' letter, and that call's result becomes the answer.
                lResult = DriveMediaSource.EjectDriveLetter(lCurrentIPod.DriveLetter(0))
            End Try
        End If
        Return lResult
    End Function

    Public Overrides Function IsDeviceReady() As Boolean
        ' Ready only while the iPod object is still held (before OnSyncStarting) and the drive
        ' root directory exists.
        Return IPod IsNot Nothing AndAlso FileServices.FileServices.DirectoryService.Exists(CStr(_targetFolder))
    End Function

    Protected Overrides Function GetIcon() As Bitmap
        Dim lIcon As Bitmap
        ' Uses the dedicated iPod icon when that resource loaded, and otherwise the generic
        ' portable device icon.
        If IconResources.IPodIcon IsNot Nothing Then
            lIcon = IconResources.IPodIcon
        Else
            lIcon = IconResources.GetPortableDeviceIconSmall()
        End If
        Return lIcon
    End Function

    Public Overrides Function GetFreeSpace() As ULong
        ' Read live from the iPod file system each time, unlike _bytesFree, which was set once to
        ' the total size.
        Return CULng(IPod.FileSystem.AvailableFreeSpace)
    End Function

    Public Overrides Function IsFolderUsable(ByVal pDir As FolderPath) As Boolean
        Dim lResult As Boolean
        ' The drive root is accepted without touching the disk. Any other folder must exist on the
        ' drive.
        If pDir = _targetFolder Then
            ' No need to check the root path
            lResult = True
        Else
            lResult = FileServices.FileServices.FileSearch.DirectoryExists(pDir)
        End If
        Return lResult
    End Function

    Public Overrides Function GetSubFolders(ByVal pDir As FolderPath) As List(Of FolderPath)
        ' Always empty, because tracks are listed from the database and not by walking folders.
        Return New List(Of FolderPath)
    End Function

    ''' <summary>
    ''' pFolder and pSearchOption are not used: every database track is tested against pType alone.
    ''' Each included track is either refreshed from the cache or built new, gets its artwork links
    ''' set, is stored back in the cache and is added to the result.
    ''' </summary>
    Public Overrides Function GetItems(ByVal pFolder As FolderPath, ByVal pType As MediaKind, ByVal pSearchOption As FileServices.SearchOption) As List(Of MediaFile)
        Dim lSongInfo As Parsers.iTunesDB.Track
        Dim lInclude As Boolean
        Dim lSongFile As MediaFile = Nothing
        Dim lAudioFiles As New List(Of MediaFile)
        For Each lSongInfo In IPod.Tracks
            ' Podcasts are picked by PodcastFlag and not by MediaType. MediaKind.None accepts the
            ' audio, podcast, audiobook and video media types together.
            Select Case pType
                Case MediaKind.Music
                    lInclude = lSongInfo.MediaType = Parsers.iTunesDB.MediaType.Audio
                Case MediaKind.Podcast
                    lInclude = lSongInfo.PodcastFlag
                Case MediaKind.AudioBook
                    lInclude = lSongInfo.MediaType = Parsers.iTunesDB.MediaType.AudioBook
                Case MediaKind.Video
                    lInclude = lSongInfo.MediaType = Parsers.iTunesDB.MediaType.Video
                Case MediaKind.None
                    lInclude = lSongInfo.MediaType = Parsers.iTunesDB.MediaType.Audio OrElse
                               lSongInfo.MediaType = Parsers.iTunesDB.MediaType.Podcast OrElse
                               lSongInfo.MediaType = Parsers.iTunesDB.MediaType.AudioBook OrElse
                               lSongInfo.MediaType = Parsers.iTunesDB.MediaType.Video
            End Select
            If lInclude Then
                ' Construct a name that is relative to the root
                Dim lFileName As FilePath2 = TempFiles.ResolveFile(_targetFolder, lSongInfo.FilePath)
                ' The cache key is the track path resolved against the drive root, the same form
                ' used as keys in aiTrackLookup.
                If Not GetFolderCache().TryGetItem(lFileName, lSongFile) Then
                    lSongFile = CreateSongFromIPodSong(lSongInfo)
                Else
                    UpdateTransferMarks(lSongFile, lSongInfo)
                End If
                UpdateSongDynamicData(lSongFile, lSongInfo)
                ' and cache the result
                GetFolderCache().StoreItem(lSongFile)
                lAudioFiles.Add(lSongFile)
            End If
        Next
        Return lAudioFiles
    End Function

    ''' <summary>
    ''' Builds a throwaway MediaFile from the database track and copies it into pSong with
    ''' CopyFrom(..., False). It then sets the id, rating, last played time and play count
    ''' explicitly, so those come from the iPod whatever CopyFrom did with them.
    ''' </summary>
    Private Sub UpdateTransferMarks(ByVal pSong As MediaFile, ByVal pSongInfo As Parsers.iTunesDB.Track)
        Dim lDummySong As MediaFile = CreateSongFromIPodSong(pSongInfo)
        pSong.CopyFrom(lDummySong, False)
        ' The instance id is the negated database id; for example, track 42 becomes -42.
        ' GetIPodTrack(MediaFile) negates it back to find the track.
        pSong.InstanceId = -pSongInfo.Id
        pSong.SetRating(lDummySong.GetRating())
        pSong.LastPlayed = lDummySong.LastPlayed
        pSong.PlayCount = lDummySong.PlayCount
    End Sub

    ''' <summary>
    ''' A file counts as removable only while the iPod object is held and the file exists. Any
    ''' exception counts as not removable.
    ''' </summary>
    Public Overrides Function CanRemoveFile(ByVal pPath As FilePath2) As Boolean
        Dim lResult As Boolean
        Try
            If IPod Is Nothing Then
                lResult = False
            Else
                lResult = FileServices.FileServices.FileService.FileExists(pPath)
            End If
        Catch
            lResult = False
        End Try
        Return lResult
    End Function

    Public Overrides Function IsFileLocked(ByVal pPath As FilePath2) As Boolean
        ' Files on this device are never reported as locked.
        Return False
    End Function

    ''' <summary>
    ''' Finds a database track by tags and returns the index of the first match, or -1. Title and
    ''' artist are always compared case-insensitively. A PlaylistEntry then only needs a
    ''' podcast-flagged track, and anything else also needs an equal album and track number. The
    ''' result is -1 when the iPod object has been cleared.
    ''' </summary>
    Private Function FindTrackInfo(ByVal pTrack As MediaFile) As Integer
        Dim lIndex As Integer
        Dim lSongInfo As Parsers.iTunesDB.Track
        If IPod IsNot Nothing Then
            ' A podcast is recognised by its runtime type, PlaylistEntry, not by a tag.
            Dim lIsPodcast As Boolean = TypeOf pTrack Is PlaylistEntry
            ' To match the file, compare the title, artist and album or podcast flag
            Dim lTitle As String = pTrack.GetTagValue(TagCode.Title)
            Dim lArtist As String = GetArtistTag(pTrack, TagCode.Artist)
            Dim lAlbum As String = pTrack.GetTagValue(TagCode.Album)
            Dim lTrackNo As UInteger
            ' A missing or unparsable track number leaves 0, which matches database tracks whose
            ' TrackNumber is 0.
            UInteger.TryParse(pTrack.GetTagValue(TagCode.TrackNo), lTrackNo)
            ' These are the same placeholders UpdateIPodTrack writes for missing tags, so a song
            ' written without a title, artist or album still matches its own track. For example,
            ' an untagged song matches a track titled "Unknown Title" by "Unknown Artist".
            If lTitle.Length = 0 Then lTitle = "Unknown Title"
            If lArtist.Length = 0 Then lArtist = "Unknown Artist"
            If lAlbum.Length = 0 Then lAlbum = "Unknown Album"
            For lIndex = 0 To IPod.Tracks.Count - 1
                lSongInfo = IPod.Tracks(lIndex)
                If String.Compare(lSongInfo.Title, lTitle, StringComparison.OrdinalIgnoreCase) = 0 AndAlso
                   String.Compare(lSongInfo.Artist, lArtist, StringComparison.OrdinalIgnoreCase) = 0 Then
                    If lIsPodcast Then
                        If lSongInfo.PodcastFlag Then
                            Return lIndex
                        End If
                    ElseIf String.Compare(lSongInfo.Album, lAlbum, StringComparison.OrdinalIgnoreCase) = 0 _
                        AndAlso lSongInfo.TrackNumber = lTrackNo Then
                        Return lIndex
                    End If
                End If
            Next
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Looks the path up in aiTrackLookup and returns Nothing for an unknown path, even if the
    ''' cache holds an item for it. A known track is refreshed from the cache entry or built new,
    ''' gets its artwork links set and is stored back in the cache.
    ''' </summary>
    Public Overrides Function GetExistingItem(ByVal pPath As FilePath2) As MediaFile
        Dim lFile As MediaFile = Nothing
        ' First check if we already know it
        If Not GetFolderCache().TryGetItem(pPath, lFile) Then
            lFile = Nothing
        End If
        Dim lSongInfo As Parsers.iTunesDB.Track = GetIPodTrack(pPath)
        If lSongInfo IsNot Nothing Then
            If lFile Is Nothing Then
                lFile = CreateSongFromIPodSong(lSongInfo)
            ElseIf lSongInfo.PodcastFlag = True Then
                Dim lPodcast As New PlaylistEntry()
                lFile.CopyTo(lPodcast)
                UpdateTransferMarks(lPodcast, lSongInfo)
                lFile = lPodcast
            Else
                UpdateTransferMarks(lFile, lSongInfo)
            End If
            UpdateSongDynamicData(lFile, lSongInfo)
            ' and cache the result
            GetFolderCache().StoreItem(lFile)
            Return lFile
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Matches by tags through FindTrackInfo instead of by path, then refreshes the item the same
    ''' way GetExistingItem does. Unlike GetExistingItem and GetTrack, it does not store the result
    ''' in the folder cache.
    ''' </summary>
    Protected Overrides Function ResolveItem(ByVal pTrack As MediaFile) As MediaFile
        Dim lSongInfo As Parsers.iTunesDB.Track
        Dim lFile As MediaFile = Nothing
        Dim lPodcast As PlaylistEntry
        Dim lResult As MediaFile
        Dim lIndex As Integer = FindTrackInfo(pTrack)
        If lIndex = -1 Then
            lResult = Nothing
        Else
            lSongInfo = IPod.Tracks(lIndex)
            Dim lPath As FilePath2 = TempFiles.ResolveFile(_targetFolder, lSongInfo.FilePath)
            If Not GetFolderCache().TryGetItem(lPath, lFile) Then
                lFile = CreateSongFromIPodSong(lSongInfo)
            ElseIf lSongInfo.PodcastFlag Then
                lPodcast = New PlaylistEntry()
                lFile.CopyTo(lPodcast)
                UpdateTransferMarks(lPodcast, lSongInfo)
                lFile = lPodcast
            Else
                UpdateTransferMarks(lFile, lSongInfo)
            End If
            UpdateSongDynamicData(lFile, lSongInfo)
            lResult = lFile
        End If
        Return lResult
    End Function

    ''' <summary>
    ''' Looks a track up by database id and refreshes or builds its item like GetExistingItem.
    ''' GetChildItems uses it for playlist members. Returns Nothing for an unknown id.
    ''' </summary>
    Private Function GetTrack(ByVal pSongId As Integer) As MediaFile
        Dim lSongInfo As Parsers.iTunesDB.Track = IPod.Tracks.FindById(pSongId)
        Dim lFile As MediaFile = Nothing
        Dim lPodcast As PlaylistEntry
        If lSongInfo IsNot Nothing Then
            Dim lPath As FilePath2 = TempFiles.ResolveFile(_targetFolder, lSongInfo.FilePath)
            ' First check if we already know it
            If Not GetFolderCache().TryGetItem(lPath, lFile) Then
                lFile = CreateSongFromIPodSong(lSongInfo)
            ElseIf lSongInfo.PodcastFlag Then
                lPodcast = New PlaylistEntry()
                lFile.CopyTo(lPodcast)
                UpdateTransferMarks(lPodcast, lSongInfo)
                lFile = lPodcast
            Else
                UpdateTransferMarks(lFile, lSongInfo)
            End If
            UpdateSongDynamicData(lFile, lSongInfo)
            ' Add the file to the cache
            GetFolderCache().StoreItem(lFile)
            Return lFile
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Builds a fresh MediaFile from a database track, or a PlaylistEntry when the track is flagged
    ''' as a podcast. Most fields copy straight across. Out-of-range counts, ratings and dates
    ''' become "unset" values instead of being passed through.
    ''' </summary>
    Private Function CreateSongFromIPodSong(ByVal pSongInfo As Parsers.iTunesDB.Track) As MediaFile
        Dim lFile As MediaFile
        Dim lPodcast As PlaylistEntry
        If Not pSongInfo.PodcastFlag Then
            lFile = New MediaFile()
        Else
            lPodcast = New PlaylistEntry()
            lPodcast.SetTagValue(TagCode.EpisodeDescription, pSongInfo.DescriptionText)
            ' A podcast that has been played at least once is marked as not new. Otherwise IsNew
            ' keeps its default.
            If pSongInfo.PlayCount > 0 Then
                lPodcast.IsNew = False
            End If
            lPodcast.FilePath = CStr(TempFiles.ResolveFile(_targetFolder, pSongInfo.FilePath))
            lFile = lPodcast
        End If
        lFile.InstanceId = -pSongInfo.Id
        lFile.Path = TempFiles.ResolveFile(_targetFolder, pSongInfo.FilePath)
        lFile.SetSampleRate(CInt(pSongInfo.SampleRate))
        ' The database does not store the channel mode, so stereo is assumed. The bitrate is
        ' always treated as constant, and CShort throws OverflowException for values above 32767.
        lFile.ChannelMode = ChannelMode.Stereo
        lFile.Bitrate = New Bitrate(BitrateKind.Constant, CShort(pSongInfo.Bitrate))

        ' The database time is treated as local time and converted to UTC. A value at or before
        ' the epoch means no date was stored, so the current time is used.
        Dim lAdded As Date = TimeZone.CurrentTimeZone.ToUniversalTime(pSongInfo.DateAdded.DateTime)
        If lAdded <= ITunesEpoch Then
            lFile.DateAdded = Date.UtcNow
        Else
            lFile.DateAdded = lAdded
        End If

        ' The size comes from the file system. Modified comes from the database through
        ' GetLastModified, so a path missing from aiTrackLookup gets ITunesEpoch.
        Dim lStamp As FileStamp = GetFileStamp(lFile.Path)
        lFile.SetFileSizeValue(lStamp.Length)
        lFile.DateModified = lStamp.Modified

        Dim lLastPlayed As Date = TimeZone.CurrentTimeZone.ToUniversalTime(pSongInfo.DateLastPlayed.DateTime)
        If lLastPlayed <= ITunesEpoch Then
            lFile.LastPlayed = Date.MinValue
        Else
            lFile.LastPlayed = lLastPlayed
        End If
        ' A play count outside 0 to 65535 becomes 0 rather than being capped; for example, 70000
        ' gives 0.
        If pSongInfo.PlayCount < 0 OrElse pSongInfo.PlayCount > 65535 Then
            lFile.PlayCount = 0
        Else
            lFile.PlayCount = CUShort(pSongInfo.PlayCount)
        End If
        ' One to five stars map onto a 0 to 100 scale by multiplying by 20, so 3 stars give 60.
        ' Anything else becomes -1, meaning unrated. UpdateIPodTrack reverses this: (60 + 10) \ 20
        ' = 3.
        If pSongInfo.Rating.StarRating <= 0 OrElse pSongInfo.Rating.StarRating > 5 Then
            lFile.SetRating(-1)
        Else
            lFile.SetRating(pSongInfo.Rating.StarRating * 20)
        End If
        lFile.Duration = New Duration(CLng(pSongInfo.Length.MilliSeconds))
        lFile.SetTagValue(TagCode.Title, pSongInfo.Title)
        lFile.SetTagValue(TagCode.Artist, pSongInfo.Artist)
        lFile.SetTagValue(TagCode.AlbumArtist, pSongInfo.AlbumArtist)
        ' A compilation with no album artist is given "Various Artists".
        If String.IsNullOrEmpty(pSongInfo.AlbumArtist) AndAlso pSongInfo.IsCompilation Then
            lFile.SetTagValue(TagCode.AlbumArtist, "Various Artists")
        End If
        lFile.SetTagValue(TagCode.Album, pSongInfo.Album)
        ' Zero values for year, disc and track numbers and counts leave the tag unset instead of
        ' writing "0".
        If pSongInfo.Year > 0 Then
            lFile.SetTagValue(TagCode.Year, pSongInfo.Year.ToString())
        End If
        lFile.SetTagValue(TagCode.Genre, pSongInfo.Genre)
        lFile.SetTagValue(TagCode.Comment, pSongInfo.Comment)
        lFile.SetTagValue(TagCode.Composer, pSongInfo.Composer)
        If pSongInfo.DiscNumber > 0 Then
            lFile.SetTagValue(TagCode.DiscNo, pSongInfo.DiscNumber.ToString())
        End If
        If pSongInfo.TotalDiscCount > 0 Then
            lFile.SetTagValue(TagCode.DiscCount, pSongInfo.TotalDiscCount.ToString())
        End If
        If pSongInfo.TrackNumber > 0 Then
            lFile.SetTagValue(TagCode.TrackNo, pSongInfo.TrackNumber.ToString())
        End If
        If pSongInfo.AlbumTrackCount > 0 Then
            lFile.SetTagValue(TagCode.TrackCount, pSongInfo.AlbumTrackCount.ToString())
        End If
        If pSongInfo.IsCompilation Then
            lFile.SetTagValue(TagCode.CompilationFlag, "1")
        End If
        lFile.SetTagValue(TagCode.VolumeAdjustment, pSongInfo.VolumeAdjustment.ToString())
        ' The Boolean is written as "True" or "False", which UpdateIPodTrack reads back with
        ' Boolean.TryParse.
        lFile.SetTagValue(TagCode.RememberPlaybackPosition, pSongInfo.RememberPlaybackPosition.ToString())
        ' Starts with an empty collection tied to the file path. UpdateSongDynamicData adds the
        ' artwork link.
        lFile.Artwork = New ArtworkCollection(lFile.Path)
        Return lFile
    End Function

    ''' <summary>
    ''' Artwork links for iPod tracks point at a name made from the track id under the drive root;
    ''' for example, id 42 gives root\42. GetFileInfo parses that name back into an id. Only the
    ''' first link marked LinkToOrganisedCopy is updated. A new front-cover link is added when none
    ''' exists and the track has artwork.
    ''' </summary>
    Private Sub UpdateSongDynamicData(ByVal pFile As MediaFile, ByVal pSongInfo As Parsers.iTunesDB.Track)
        Dim lIndex As Integer
        Dim lLink As ArtworkLink
        Dim lFound As Boolean
        Dim lSongId As Integer
        If pFile.Artwork.HasContent() Then
            lFound = False
            Try
                For lIndex = 0 To pFile.Artwork.Count() - 1
                    lLink = pFile.Artwork(lIndex)
                    If (lLink.EmbedMode And ArtworkSource2.LinkToOrganisedCopy) = ArtworkSource2.LinkToOrganisedCopy Then
                        lFound = True
                        If pSongInfo.Artwork.Count = 0 Then
                            ' The mask keeps only the EmbedInFile bit. For example,
                            ' LinkToOrganisedCopy with EmbedInFile becomes EmbedInFile alone, and
                            ' the path is cleared because the track has no artwork.
                            lLink.EmbedMode = lLink.EmbedMode And ArtworkSource2.EmbedInFile
                            lLink.SetPath(FilePath2.Empty)
                        Else
                            lSongId = pSongInfo.Id
                            lLink.SetPath(TempFiles.ResolveFile(_targetFolder, lSongId.ToString()))
                        End If
                        ' Writes the changed link back into the collection at the same index.
                        pFile.Artwork.Replace(lIndex, lLink)
                        Exit For
                    End If
                Next
                If Not lFound AndAlso pSongInfo.Artwork.Count > 0 Then
                    lSongId = pSongInfo.Id
                    ' Any exception in the loop above is swallowed, so the collection can be left
                    ' partly updated.
                    pFile.Artwork.Add(New ArtworkLink(PictureType.FrontCover, "", ArtworkSource2.LinkToOrganisedCopy, TempFiles.ResolveFile(_targetFolder, lSongId.ToString())))
                End If
            Catch
            End Try
        Else
            ' With no artwork content, the collection is replaced outright, holding either one
            ' link to the track's artwork or nothing.
            Dim lLinks As New ArtworkCollection(pFile.Path)
            If pSongInfo.Artwork.Count > 0 Then
                lSongId = pSongInfo.Id
                lLinks.Add(New ArtworkLink(PictureType.FrontCover, "", ArtworkSource2.LinkToOrganisedCopy, TempFiles.ResolveFile(_targetFolder, lSongId.ToString())))
            End If
            pFile.Artwork = lLinks
        End If
    End Sub

    ''' <summary>
    ''' Copies a MediaFile's tags onto a database track. The modified time is stamped now and copied
    ''' back to pSong, so GetLastModified and the song agree. A missing title, artist or album
    ''' becomes the placeholder that FindTrackInfo also uses.
    ''' </summary>
    Private Sub UpdateIPodTrack(ByVal pSong As MediaFile, ByVal pIPodTrack As Parsers.iTunesDB.Track)
        pIPodTrack.DateLastModified = New MusicBeeIPod.DataTypes.IPodDateTime(Date.UtcNow)
        pSong.DateModified = pIPodTrack.DateLastModified.DateTime
        pIPodTrack.Bitrate = CUInt(pSong.Bitrate.Value)
        If Not pSong.HasTagValue(TagCode.Title) Then
            pIPodTrack.Title = "Unknown Title"
        Else
            pIPodTrack.Title = pSong.GetTagValue(TagCode.Title)
        End If
        If Not pSong.HasTagValue(TagCode.Artist) Then
            pIPodTrack.Artist = "Unknown Artist"
        Else
            pIPodTrack.Artist = pSong.GetTagValue(TagCode.Artist)
        End If
        pIPodTrack.AlbumArtist = pSong.GetTagValue(TagCode.AlbumArtist)
        If Not pSong.HasAlbum() Then
            pIPodTrack.Album = "Unknown Album"
        Else
            pIPodTrack.Album = pSong.GetTagValue(TagCode.Album)
        End If
        pIPodTrack.IsCompilation = pSong.GetTagValue(TagCode.CompilationFlag) = "1"
        ' A property passed to TryParse is written back even when parsing fails, so an empty or
        ' bad tag sets the field to 0, or to False for the Boolean below.
        UInteger.TryParse(pSong.GetYearOnly(), pIPodTrack.Year)
        pIPodTrack.Genre = pSong.GetTagValue(TagCode.Genre)
        pIPodTrack.Comment = pSong.GetTagValue(TagCode.Comment)
        pIPodTrack.Composer = pSong.GetTagValue(TagCode.Composer)
        UInteger.TryParse(pSong.GetTagValue(TagCode.DiscNo), pIPodTrack.DiscNumber)
        UInteger.TryParse(pSong.GetTagValue(TagCode.DiscCount), pIPodTrack.TotalDiscCount)
        UInteger.TryParse(pSong.GetTagValue(TagCode.TrackNo), pIPodTrack.TrackNumber)
        UInteger.TryParse(pSong.GetTagValue(TagCode.TrackCount), pIPodTrack.AlbumTrackCount)
        Boolean.TryParse(pSong.GetTagValue(TagCode.RememberPlaybackPosition), pIPodTrack.RememberPlaybackPosition)
        If pSong.GetRating() <= 0 Then
            pIPodTrack.Rating = New MusicBeeIPod.DataTypes.IPodRating(0)
        Else
            ' Converts 0 to 100 into stars with rounding: 50 gives 3, 49 gives 2 and 100 gives 5.
            ' AddSong and OnItemUpdated use rating \ 20 instead, so 50 gives 2 there.
            pIPodTrack.Rating = New MusicBeeIPod.DataTypes.IPodRating((pSong.GetRating() + 10) \ 20)
        End If
    End Sub

    ''' <summary>
    ''' Looks only at the first artwork link marked LinkToOrganisedCopy and leaves the loop after it
    ''' either way. A non-empty linked path that DeviceRegistry reports as a directory is passed to
    ''' SetArtwork as a path. Otherwise the picture at the same index in pPictures is loaded, which
    ''' assumes links and pictures share indexes. If nothing was set, existing track artwork is
    ''' removed.
    ''' </summary>
    Private Sub UpdateIPodArtwork(ByVal pSong As MediaFile, ByVal pTrack As Parsers.iTunesDB.Track, ByVal pPictures As List(Of PictureInfo))
        Dim lIndex As Integer
        Dim lFound As Boolean = False
        Dim lImageRef As Bitmap
        For lIndex = 0 To pSong.Artwork.Count() - 1
            Dim lArtwork As ArtworkLink = pSong.Artwork(lIndex)
            If (lArtwork.EmbedMode And ArtworkSource2.LinkToOrganisedCopy) = ArtworkSource2.LinkToOrganisedCopy Then
                ' Use linked file when possible
                If Not lArtwork.GetPath().IsEmpty() AndAlso DeviceRegistry.IsDirectory(lArtwork.GetPath()) Then
                    lFound = True
                    pTrack.SetArtwork(CStr(lArtwork.GetPath()))
                    Exit For
                End If
                ' Import the artwork
                Try
                    If pPictures Is Nothing Then
                        ' The picture list is fetched from the song only when it is needed and
                        ' none was passed in.
                        pPictures = pSong.GetArtworkList()
                    End If
                    If lIndex < pPictures.Count AndAlso pPictures(lIndex).Data.HasData() Then
                        lImageRef = ImageLoader.LoadBitmap(pPictures(lIndex).Data)
                        Try
                            pTrack.SetArtwork(lImageRef)
                        Finally
                            ' The bitmap is disposed once SetArtwork has returned, whether or not
                            ' it threw.
                            If lImageRef IsNot Nothing Then lImageRef.Dispose()
                        End Try
                        lFound = True
                    End If
                Catch
                End Try
                Exit For
            End If
        Next
        ' Remove other types of artwork
        If Not lFound AndAlso pTrack.Artwork.Count > 0 Then
            pTrack.RemoveArtwork()
        End If
    End Sub

    ''' <summary>
    ''' Maps a path to a track through aiTrackLookup. Returns Nothing for a path the lookup does not
    ''' hold.
    ''' </summary>
    Private Function GetIPodTrack(ByVal pPath As FilePath2) As Parsers.iTunesDB.Track
        Dim lTrack As Parsers.iTunesDB.Track
        Dim lSongId As Integer
        If Not aiTrackLookup.TryGetValue(pPath, lSongId) Then
            lTrack = Nothing
        Else
            lTrack = IPod.Tracks.FindById(lSongId)
        End If
        Return lTrack
    End Function

    Private Function GetIPodTrack(ByVal pFile As MediaFile) As Parsers.iTunesDB.Track
        ' Relies on InstanceId holding the negated database id set by this class; for example,
        ' InstanceId -42 finds track 42.
        Return IPod.Tracks.FindById(-pFile.InstanceId)
    End Function

    ''' <summary>
    ''' Returns the database's last-modified time for a known path, or ITunesEpoch when the path or
    ''' its track is missing.
    ''' </summary>
    Public Overrides Function GetLastModified(ByVal pPath As FilePath2) As Date
        Dim lSongId As Integer
        If aiTrackLookup.TryGetValue(pPath, lSongId) Then
            Dim lSong As Parsers.iTunesDB.Track = IPod.Tracks.FindById(lSongId)
            If lSong IsNot Nothing Then
                Return lSong.DateLastModified.DateTime
            End If
        End If
        Return ITunesEpoch
    End Function

    Public Overrides Function GetFileStamp(ByVal pPath As FilePath2) As FileStamp
        Dim lStamp As FileStamp = FileServices.FileServices.FileService.GetFileStamp(pPath)
        ' Length and the other fields come from the file system, but the modified time is replaced
        ' with the database value.
        lStamp.Modified = GetLastModified(pPath)
        Return lStamp
    End Function

    Public Overrides Function GetArtwork(ByVal pPath As FilePath2) As List(Of PictureInfo)
        ' Artwork is read from the file's own tags, not from the iPod artwork database.
        Return TagReader.ReadArtwork(pPath)
    End Function

    Public Overrides Function ListFiles(ByVal pPath As FilePath2) As List(Of FilePath2)
        ' Always empty; this device does not list files this way.
        Return New List(Of FilePath2)
    End Function

    ''' <summary>
    ''' Serves the artwork paths built by UpdateSongDynamicData. The file name must parse as a track
    ''' id, otherwise the result is Nothing. Of the track's stored artwork formats, the widest is
    ''' loaded and converted to a buffer. For example, widths 56, 140 and 320 pick index 2, and on
    ''' equal widths the first one wins.
    ''' </summary>
    Public Overrides Function GetFileInfo(ByVal pPath As FilePath2) As ByteBuffer
        Dim lSongInfo As Parsers.iTunesDB.Track
        Dim lCount As Integer
        Dim lImageRef As Bitmap
        Dim lIndex, lWidth As Integer
        Dim lArtwork As Parsers.Artwork.IPodImageFormat
        Dim lResult As ByteBuffer
        Dim lSongId As Integer
        If Not Integer.TryParse(pPath.GetFileName(), lSongId) Then
            lResult = Nothing
        Else
            lSongInfo = IPod.Tracks.FindById(lSongId)
            If lSongInfo Is Nothing OrElse lSongInfo.Artwork.Count = 0 Then
                lResult = Nothing
            Else
                lIndex = 0
                lWidth = 0
                For lCount = 0 To lSongInfo.Artwork.Count - 1
                    lArtwork = lSongInfo.Artwork(lCount)
                    If lArtwork.Width > lWidth Then
                        lIndex = lCount
                        lWidth = CInt(lArtwork.Width)
                    End If
                Next
                lImageRef = lSongInfo.Artwork(lIndex).LoadFromFile()
                Try
                    lResult = ImageLoader.ToBuffer(lImageRef)
                Finally
                    If lImageRef IsNot Nothing Then lImageRef.Dispose()
                End Try
            End If
        End If
        Return lResult
    End Function

#Region "Playlist Handling"
    ''' <summary>
    ''' Lists user playlists only, skipping the master and podcast playlists. Each location is the
    ''' drive root joined with the playlist name and tagged with this device's id. The list is
    ''' sorted with ItemOrderComparer.
    ''' </summary>
    Public Overrides Function GetPlaylists(ByVal pSubFolder As FolderPath) As List(Of PlaylistFile)
        Dim lIndex As Integer
        Dim lPlaylistInfo As Parsers.iTunesDB.Playlist
        Dim lPlaylists As New List(Of PlaylistFile)
        Dim lPlaylistList As Parsers.iTunesDB.PlaylistList = IPod.Playlists
        For lIndex = 0 To lPlaylistList.Count - 1
            lPlaylistInfo = lPlaylistList(lIndex)
            ' Find all playlists that are not master or podcast playlists
            If Not lPlaylistInfo.IsMaster AndAlso Not lPlaylistInfo.IsPodcastPlaylist Then
                Dim lPlaylist As New PlaylistFile()
                lPlaylist.SetName(lPlaylistInfo.Name)
                lPlaylist.Location = New ViewKey(PlaylistKind.Playlist, TempFiles.ResolveFile(_targetFolder, lPlaylistInfo.Name), _deviceId)
                lPlaylist.Format = PlaylistFormat.IPod
                lPlaylists.Add(lPlaylist)
            End If
        Next
        lPlaylists.Sort(New ItemOrderComparer())
        Return lPlaylists
    End Function

    ''' <summary>
    ''' Finds the playlist by the file-name part of the path. Its tracks go through GetTrack, so
    ''' they are refreshed and cached, and ids that no longer resolve are skipped.
    ''' </summary>
    Public Overrides Function GetChildItems(ByVal pPlaylist As FilePath2) As List(Of MediaFile)
        Dim lSongs As New List(Of MediaFile)
        Dim lPlaylist As Parsers.iTunesDB.Playlist = IPod.Playlists.GetPlaylistByName(pPlaylist.GetFileName())
        If lPlaylist IsNot Nothing Then
            For Each lSongInPlayList As Parsers.iTunesDB.Track In lPlaylist.Tracks
                Dim lSong As MediaFile
                lSong = GetTrack(lSongInPlayList.Id)
                If lSong IsNot Nothing Then
                    lSongs.Add(lSong)
                End If
            Next
        End If
        Return lSongs
    End Function

    ''' <summary>
    ''' Adds the playlist and saves with pFast set, so it is written even while saving is queued.
    ''' The returned location has the same drive-root-plus-name form that GetPlaylists produces.
    ''' </summary>
    Public Overrides Function CreatePlaylist(ByVal pFolder As FolderPath, ByVal pName As String) As PlaylistFile
        IPod.Playlists.Add(pName)
        CorrectAndSaveDatabase(True)
        ' Create the playlist
        Dim lPlaylist As New PlaylistFile(CType(pName, FilePath2), PlaylistFormat.IPod, False)
        lPlaylist.Location.Source = TempFiles.ResolveFile(_targetFolder, pName)
        Return lPlaylist
    End Function

    ''' <summary>
    ''' Replaces the playlist's contents with the given songs, found by InstanceId. Songs with no
    ''' matching track are skipped. The playlist is found by display name.
    ''' </summary>
    Public Overrides Sub SetPlaylistItems(ByVal pPlaylist As PlaylistFile, ByVal pTracks As List(Of MediaFile))
        Dim lPlaylistTrack As Parsers.iTunesDB.Track
        Dim lCurrentPlaylist As Parsers.iTunesDB.Playlist = IPod.Playlists.GetPlaylistByName(pPlaylist.GetDisplayName())
        ' Make a copy of all current tracks so that we can remove them
        Dim lCurrentTracks As New List(Of Parsers.iTunesDB.Track)
        Dim lIdList As HashSet(Of Integer)
        ' The current tracks are copied first because RemoveTrack changes the playlist's own track
        ' collection, which must not be enumerated while it changes.
        For Each lSongInPlayList As Parsers.iTunesDB.Track In lCurrentPlaylist.Tracks
            lCurrentTracks.Add(lSongInPlayList)
        Next
        ' Remove all tracks from the playlist
        For Each lTrack As Parsers.iTunesDB.Track In lCurrentTracks
            lCurrentPlaylist.RemoveTrack(lTrack)
        Next
        ' And then add the songs into the playlist and save it
        lIdList = New HashSet(Of Integer)(pTracks.Count)
        ' The HashSet drops repeats and keeps the first occurrence in order; for example, songs A,
        ' B, A give a playlist of A then B.
        For Each lNewTrack As MediaFile In pTracks
            lPlaylistTrack = GetIPodTrack(lNewTrack)
            If lPlaylistTrack IsNot Nothing AndAlso lIdList.Contains(lPlaylistTrack.Id) = False Then
                lCurrentPlaylist.AddTrack(lPlaylistTrack)
                lIdList.Add(lPlaylistTrack.Id)
            End If
        Next
        CorrectAndSaveDatabase(True)
    End Sub

    ''' <summary>
    ''' Renames the playlist instead of adding an entry. The new name drops its extension, so
    ''' "Road.m3u" becomes "Road". After saving, the PlaylistFile's name and location are updated to
    ''' match.
    ''' </summary>
    Public Overrides Sub AddPlaylistEntry(ByVal pPlaylist As PlaylistFile, ByVal pNewName As FilePath2)
        ' Get the playlist
        Dim lCurrentPlaylist As Parsers.iTunesDB.Playlist =
            IPod.Playlists.GetPlaylistByName(pPlaylist.GetDisplayName())
        ' Rename it
        lCurrentPlaylist.Name = pNewName.GetNameWithoutExtension()
        CorrectAndSaveDatabase(True)
        pPlaylist.SetName(lCurrentPlaylist.Name)
        pPlaylist.Location.Source = TempFiles.ResolveFile(_targetFolder, lCurrentPlaylist.Name)
    End Sub

    Public Overrides Sub DeletePlaylist(ByVal pPlaylist As PlaylistFile)
        Dim lCurrentPlaylist As Parsers.iTunesDB.Playlist =
            IPod.Playlists.GetPlaylistByName(pPlaylist.GetDisplayName())
        IPod.Playlists.Remove(lCurrentPlaylist, False)
        ' Saved at once even during a queued sync, like the other playlist edits.
        CorrectAndSaveDatabase(True)
    End Sub
#End Region

    Public Overrides Sub ReplaceItem(ByVal pSelection As TrackSelection, ByVal pSong As MediaFile, ByVal pPath As FilePath2)
        ' Only moves the file. The database track and aiTrackLookup are left unchanged.
        FileServices.FileServices.FileService.MoveFile(pSong.Path, pPath, False)
    End Sub

    ''' <summary>
    ''' When the registry maps pPath to an iPod, the song is added to this device's database.
    ''' Otherwise the source must be on an iPod and the target must support moves, or
    ''' InvalidOperationException is thrown. The file is then moved, and the copy's size and
    ''' modified time come from the target device.
    ''' </summary>
    Public Overrides Function CreateItem(ByVal pSelection As TrackSelection, ByVal pSong As MediaFile, ByVal pPath As FilePath2, ByVal pForPlayback As Boolean, Optional ByVal pPictures As List(Of PictureInfo) = Nothing) As MediaFile
        Dim lResult As MediaFile
        Dim lTargetDevice As SyncDevice = DeviceRegistry.GetItemForPath(pPath)
        If lTargetDevice._deviceKind = DeviceKind.IPod Then
            lResult = AddSong(pSong, pPath, pForPlayback, pPictures)
        Else
            If pSong.GetFileIdentity()._deviceKind <> DeviceKind.IPod OrElse Not lTargetDevice._supportsMove Then
                Throw New InvalidOperationException()
            End If
            Dim lCopy As MediaFile = pSong.CloneForPlayback(pPath, pForPlayback)
            MoveFileWithAttributes(pSong.Path, pPath)
            Dim lStamp As FileStamp = lCopy.GetFileIdentity().GetFileStamp(pPath)
            lCopy.SetFileSizeValue(lStamp.Length)
            lCopy.DateModified = lStamp.Modified
            lResult = lCopy
        End If
        Return lResult
    End Function

    ''' <summary>
    ''' Handles three cases in order. If the exact target path is already in aiTrackLookup, that
    ''' track is updated and the file is moved over it. If a track matches by tags, that track is
    ''' updated and the file goes to that track's existing path. Otherwise a new database track is
    ''' made from the source file and recorded in aiTrackLookup. Every case ends with a deferred
    ''' save and a cache store.
    ''' </summary>
    Private Function AddSong(ByVal pSong As MediaFile, ByVal pPath As FilePath2, ByVal pForPlayback As Boolean, ByVal pPictures As List(Of PictureInfo)) As MediaFile
        Dim lCopy As MediaFile = pSong.CloneForPlayback(pPath, pForPlayback)
        Dim lNewTrack As NewTrack
        Dim lAddedTrack As Parsers.iTunesDB.Track
        Dim lArtworkFile As FilePath2 = FilePath2.Empty
        Try
            Dim lMatchedTrack, lExistingTrack As Parsers.iTunesDB.Track
            Dim lPicture As PictureInfo
            Dim lFeed As PodcastFeed
            Dim lFileID As Integer
            ' The first priority is to see if we have an entry for that specific file
            If aiTrackLookup.TryGetValue(pPath, lFileID) Then
                lExistingTrack = IPod.Tracks.FindById(lFileID)
                ' Update the details
                UpdateIPodTrack(lCopy, lExistingTrack)
                ' Update the artwork
                UpdateIPodArtwork(lCopy, lExistingTrack, pPictures)
                ' The registry is checked before moving; once ShouldSkipSync has removed this
                ' device, the move is refused with DriveNotFoundException.
                If DeviceRegistry.GetItemForPath(pPath) Is Nothing Then
                    ' The device has been ejected
                    Throw New DriveNotFoundException(CStr(pPath))
                End If
                MoveFileWithAttributes(pSong.Path, pPath)
                ' Update the local ID
                lCopy.InstanceId = -lExistingTrack.Id
            ElseIf FindTrackInfo(lCopy) <> -1 Then
                ' Found a track with matching artist/album/title
                lMatchedTrack = IPod.Tracks(FindTrackInfo(lCopy))
                ' Update the details
                UpdateIPodTrack(lCopy, lMatchedTrack)
                ' Update the artwork
                UpdateIPodArtwork(lCopy, lMatchedTrack, pPictures)
                ' The requested path is replaced by the matched track's own path, so the file
                ' lands where the database already expects it.
                pPath = TempFiles.ResolveFile(_targetFolder, lMatchedTrack.FilePath)
                If DeviceRegistry.GetItemForPath(pPath) Is Nothing Then
                    ' The device has been ejected
                    Throw New DriveNotFoundException(CStr(pPath))
                End If
                MoveFileWithAttributes(pSong.Path, pPath)
                ' Update the path
                lCopy.Path = pPath
                ' Update the local ID
                lCopy.InstanceId = -lMatchedTrack.Id
            Else
                ' The new track is described from the source file path and the cloned song's tags;
                ' the database then assigns the track's id and FilePath.
                lNewTrack = New NewTrack With {
                    .FilePath = CStr(pSong.Path),
                    .IsVideo = TagReader.IsVideoFile(pSong.Path),
                    .Bitrate = CUInt(lCopy.Bitrate.Value),
                    .Length = CUInt(CInt(lCopy.Duration)),
                    .Title = lCopy.GetTagValue(TagCode.Title),
                    .Artist = lCopy.GetTagValue(TagCode.Artist),
                    .AlbumArtist = lCopy.GetTagValue(TagCode.AlbumArtist)
                }
                ' Deal with the artwork
                If pPictures Is Nothing Then
                    pPictures = pSong.GetArtworkList()
                End If
                For Each lPicture In pPictures
                    ' Only the first picture marked LinkToOrganisedCopy that has data is written
                    ' to a temp file. If saving fails, ArtworkFile stays unset, but the temp path
                    ' is still deleted in the Finally.
                    If (lPicture.Descriptor.EmbedMode And ArtworkSource2.LinkToOrganisedCopy) = ArtworkSource2.LinkToOrganisedCopy AndAlso
                       lPicture.Data.HasData() Then
                        lArtworkFile = TempFiles.CreateTempFile(".tmp")
                        Try
                            ImageLoader.SaveToFile(lPicture.Data, lArtworkFile)
                            lNewTrack.ArtworkFile = CStr(lArtworkFile)
                        Catch
                        End Try
                        Exit For
                    End If
                Next
                UInteger.TryParse(lCopy.GetYearOnly(), lNewTrack.Year)
                lNewTrack.Comments = lCopy.GetTagValue(TagCode.Comment)
                lNewTrack.Composer = lCopy.GetTagValue(TagCode.Composer)
                UInteger.TryParse(lCopy.GetTagValue(TagCode.DiscNo), lNewTrack.DiscNumber)
                UInteger.TryParse(lCopy.GetTagValue(TagCode.DiscCount), lNewTrack.TotalDiscCount)
                UInteger.TryParse(lCopy.GetTagValue(TagCode.TrackNo), lNewTrack.TrackNumber)
                UInteger.TryParse(lCopy.GetTagValue(TagCode.TrackCount), lNewTrack.AlbumTrackCount)
                If pSong.IsPodcast() Then
                    ' Check if there is a parent feed
                    lFeed = SubscriptionManager.FindById(DirectCast(pSong, PlaylistEntry).TrackNumber)
                    If lFeed Is Nothing Then
                        lNewTrack.Album = lNewTrack.Artist
                    Else
                        lNewTrack.Album = lFeed.Title
                    End If
                    lNewTrack.DescriptionText = lCopy.GetTagValue(TagCode.EpisodeDescription)
                    lNewTrack.Genre = "Podcast"
                Else
                    lNewTrack.Album = lCopy.GetTagValue(TagCode.Album)
                    lNewTrack.Genre = lCopy.GetTagValue(TagCode.Genre)
                End If
                ' And update the iPod adding a new track
                lAddedTrack = IPod.Tracks.Add(lNewTrack)
                ' The media type is set after Add. A podcast is also put in a "Podcasts" playlist,
                ' which is created when missing, and failures there are swallowed.
                If pSong.IsPodcast() Then
                    lAddedTrack.MediaType = Parsers.iTunesDB.MediaType.Podcast
                    lAddedTrack.PodcastFlag = True
                    lAddedTrack.DescriptionText = lCopy.GetTagValue(TagCode.EpisodeDescription)
                    ' Add the track to the podcasts playlist
                    Try
                        Dim lPodcasts As Parsers.iTunesDB.Playlist = IPod.Playlists.GetPlaylistByName("Podcasts")
                        If lPodcasts Is Nothing Then
                            lPodcasts = IPod.Playlists.Add("Podcasts")
                        End If
                        lPodcasts.AddTrack(lAddedTrack)
                    Catch
                    End Try
                ElseIf pSong.IsAudioBook() Then
                    lAddedTrack.MediaType = Parsers.iTunesDB.MediaType.AudioBook
                ElseIf TagReader.IsVideoFile(pSong.Path) Then
                    lAddedTrack.MediaType = Parsers.iTunesDB.MediaType.Video
                End If
                lAddedTrack.IsCompilation = lCopy.GetTagValue(TagCode.CompilationFlag) = "1"
                If lCopy.GetRating() > 0 Then
                    ' The rating is truncated, so 50 gives 2 stars. A rating of 0 or less leaves
                    ' the track's default.
                    lAddedTrack.Rating = New MusicBeeIPod.DataTypes.IPodRating(lCopy.GetRating() \ 20)
                End If
                lCopy.DateModified = lAddedTrack.DateLastModified.DateTime
                ' Update the local ID
                lCopy.InstanceId = -lAddedTrack.Id
                ' Update the file name to the iPod path
                lCopy.Path = TempFiles.ResolveFile(_targetFolder, lAddedTrack.FilePath)
                ' Add this file to our lookup list
                aiTrackLookup.Add(lCopy.Path, lAddedTrack.Id)
            End If
            ' Save changes
            CorrectAndSaveDatabase(False)
            ' The copy goes into the cache under its final iPod path after the save step.
            GetFolderCache().StoreItem(lCopy)
        Finally
            ' Remove the temp file
            If Not lArtworkFile.IsEmpty() Then
                ' Removes the temp artwork file whether or not adding the track succeeded.
                FileServices.FileServices.FileService.DeleteFile(lArtworkFile, True)
            End If
        End Try
        Return lCopy
    End Function

    ''' <summary>
    ''' Writes the song's tags and the first organised-copy picture to its track, and points that
    ''' picture's descriptor at the id-based artwork path. When no such picture exists, the track's
    ''' artwork is removed. Then, if pictures were given and any link on the file is embedded, they
    ''' are written into the file's tags instead.
    ''' </summary>
    Public Overrides Sub ApplyArtwork(ByVal pSelection As TrackSelection, ByVal pSong As MediaFile, ByVal pPictures As List(Of PictureInfo))
        Dim lTrack As Parsers.iTunesDB.Track = GetIPodTrack(pSong)
        If lTrack IsNot Nothing Then
            UpdateIPodTrack(pSong, lTrack)
            Dim lPicture As PictureInfo
            Dim lFound As Boolean = False
            Dim lImageRef As Bitmap
            For Each lPicture In pPictures
                If (lPicture.Descriptor.EmbedMode And ArtworkSource2.LinkToOrganisedCopy) = ArtworkSource2.LinkToOrganisedCopy AndAlso
                   lPicture.Data.HasData() Then
                    lFound = True
                    lImageRef = ImageLoader.LoadBitmap(lPicture)
                    Try
                        lTrack.SetArtwork(lImageRef)
                    Finally
                        If lImageRef IsNot Nothing Then lImageRef.Dispose()
                    End Try
                    lPicture.Descriptor.SetPath(TempFiles.ResolveFile(_targetFolder, lTrack.Id.ToString()))
                    Exit For
                End If
            Next
            If Not lFound AndAlso lTrack.Artwork.Count > 0 Then
                lTrack.RemoveArtwork()
            End If
            ' Deferred like other track edits when saving is queued.
            CorrectAndSaveDatabase(False)
            Dim lFileItem As MediaFile
            If Not lFound AndAlso pPictures.Count > 0 Then
                lFileItem = New MediaFile(pSong.Path)
                For Each lLink As ArtworkLink In lFileItem.Artwork
                    If lLink.IsEmbeddedInFile() Then
                        TagReader.WriteArtwork(pSong, pPictures)
                        Exit For
                    End If
                Next
            End If
            GetFolderCache().StoreItem(pSong)
        End If
    End Sub

    Public Overrides Sub OnItemDeleted(ByVal pSong As MediaFile)
        ' Strips the file's tags and updates the cache. The database track is left in place.
        TagReader.DeleteTags(pSong)
        GetFolderCache().StoreItem(pSong)
    End Sub

    ''' <summary>
    ''' Finds the track by InstanceId but removes the lookup entry by path. The cache entry is
    ''' removed even when no track was found.
    ''' </summary>
    Public Overrides Sub MarkItemRemoved(ByVal pTrack As MediaFile, ByVal pDropTransitions As Boolean)
        Dim lTrack As Parsers.iTunesDB.Track = GetIPodTrack(pTrack)
        If lTrack IsNot Nothing Then
            ' Delete the track from the iPod
            IPod.Tracks.Remove(lTrack)
            ' Remove it from lookup list
            aiTrackLookup.Remove(pTrack.Path)
            ' And save
            CorrectAndSaveDatabase(False)
        End If
        GetFolderCache().RemoveItem(pTrack.Path)
    End Sub

    ''' <summary>
    ''' Same removal as the MediaFile overload, but the track is found through aiTrackLookup by
    ''' path.
    ''' </summary>
    Public Overrides Sub MarkItemRemoved(ByVal pPath As FilePath2, ByVal pDropTransitions As Boolean)
        Dim lTrack As Parsers.iTunesDB.Track = GetIPodTrack(pPath)
        If lTrack IsNot Nothing Then
            ' Delete the track from the iPod
            IPod.Tracks.Remove(lTrack)
            ' Remove it from lookup list
            aiTrackLookup.Remove(pPath)
            ' And save
            CorrectAndSaveDatabase(False)
        End If
        GetFolderCache().RemoveItem(pPath)
    End Sub

    ''' <summary>
    ''' pArtwork is not used; the track's artwork is removed and a deferred save follows.
    ''' </summary>
    Public Overrides Sub SetItemPath(ByVal pTrack As MediaFile, ByVal pArtwork As FilePath2)
        Dim lTrack As Parsers.iTunesDB.Track = GetIPodTrack(pTrack)
        If lTrack IsNot Nothing Then
            lTrack.RemoveArtwork()
            ' and Save
            CorrectAndSaveDatabase(False)
        End If
    End Sub

    ''' <summary>
    ''' Pushes rating, play count and last played time from the song into its track. The rating is
    ''' truncated (rating \ 20), and the save is deferred when queued.
    ''' </summary>
    Public Overrides Sub OnItemUpdated(ByVal pSong As MediaFile)
        Dim lSong As Parsers.iTunesDB.Track = GetIPodTrack(pSong)
        If lSong IsNot Nothing Then
            If pSong.GetRating() <= 0 Then
                lSong.Rating = New MusicBeeIPod.DataTypes.IPodRating(0)
            Else
                lSong.Rating = New MusicBeeIPod.DataTypes.IPodRating(pSong.GetRating() \ 20)
            End If
            lSong.PlayCount = CInt(pSong.PlayCount)
            lSong.DateLastPlayed = New MusicBeeIPod.DataTypes.IPodDateTime(pSong.LastPlayed)
            ' and Save
            CorrectAndSaveDatabase(False)
            GetFolderCache().StoreItem(pSong)
        End If
    End Sub

    ''' <summary>
    ''' A full sync queues track saves until OnSyncEnd and starts the file system sync. A fast sync
    ''' changes nothing, so saves go through at once.
    ''' </summary>
    Public Overrides Sub OnSyncBegin(ByVal pFast As Boolean, Optional ByVal pOnly As Boolean = False)
        If Not pFast Then
            aiSavingQueued = True
            IPod.FileSystem.StartSync()
        End If
    End Sub

    Public Overrides Sub OnSyncEnd(ByVal pFast As Boolean)
        ' Clearing the flag first makes later edits save at once again. The parameterless save
        ' ignores the flag and always writes any pending changes and cleans up temp files.
        aiSavingQueued = False
        CorrectAndSaveDatabase()
    End Sub

    Public Overrides Function OpenFileStream(ByVal pPath As FilePath2, ByVal pOptions As FileOptions) As Stream
        ' pOptions is not used: the file is always opened for sequential reading and shared for
        ' reading.
        Return FileServices.FileServices.FileService.OpenRead(pPath, FileShare.Read, FileOptions.SequentialScan, False)
    End Function

    Public Overrides Function OpenReadStream(ByVal pPath As FilePath2) As Stream
        ' Opens the file read-write with no sharing and a 4096-byte buffer.
        Return FileServices.FileServices.FileService.OpenStream(pPath, FileMode.Open, FileAccess.ReadWrite, FileShare.None, 4096, False)
    End Function

    Public Overrides Function OpenItemStream(ByVal pTrack As MediaFile, ByVal pCreateMode As FileMode, ByVal pBufferSize As Integer) As Stream
        ' Opens the song's own path for writing with no sharing, using the caller's mode and
        ' buffer size.
        Return FileServices.FileServices.FileService.OpenStream(pTrack.Path, pCreateMode, FileAccess.Write, FileShare.None, pBufferSize, False)
    End Function

    Public Overrides Function OpenWriteStream(ByVal pTrack As FilePath2, ByVal pCreateMode As FileMode, ByVal pBufferSize As Integer) As Stream
        Return FileServices.FileServices.FileService.OpenStream(pTrack, pCreateMode, FileAccess.Write, FileShare.None, pBufferSize, False)
    End Function

    Public Overrides Function DirectoryExists(ByVal pDir As FilePath2) As Boolean
        ' Answered from the folder cache, not the disk.
        Return GetFolderCache().HasDirectory(pDir)
    End Function

    Public Overrides Sub BeginItem(ByVal pTrack As MediaFile)
        ' The item goes into the cache while it is being worked on; EndItem removes it by path.
        GetFolderCache().StoreItem(pTrack)
    End Sub

    Public Overrides Sub EndItem(ByVal pTrack As MediaFile)
        GetFolderCache().RemoveItem(pTrack.Path)
    End Sub
#End Region

End Class
