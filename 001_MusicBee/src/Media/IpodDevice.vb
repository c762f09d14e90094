' Presents a portable player whose tracks, playlists and artwork live in a device database,
' reached through the MusicBeeIPod library, as a Storage. Each track becomes a MediaFile whose
' FileId is the negated track id and whose Url is the device root joined with the track's stored
' path. The constructor sets capability flags, takes the device lock and builds a case-insensitive
' Url-to-track-id map that the lookup, copy and delete methods keep current. Reads build
' MediaFiles from track fields, or refresh cached ones, and attach an artwork link whose Url ends
' in the track id; GetPicture parses that id back out. Writes change the in-memory database and go
' through CommitChangesToIpod, which saves at once outside a sync session but, between
' BeginSynchronisation and EndSynchronisation, saves only when forced. Close commits pending
' changes and releases the lock.
Imports MusicBeeIPod
Imports MusicBeeIPod.Parsers.iTunesDB
Imports MusicBeeIPod.Parsers.Artwork
Imports MusicBeeIPod.DataTypes
Imports System.IO

Namespace Media

  Friend NotInheritable Class IpodDevice
    Inherits Storage

#Region "Globals and Constants"

    Protected driveInfo As DriveInfo
    ''' <summary>
    ''' Device database handle; Close sets it to Nothing, after which IsReady, FileExists and
    ''' IndexOf report nothing found.
    ''' </summary>
    Protected iPod As MusicBeeIPod.IPod
    ''' <summary>
    ''' Maps each track's full device Url to its track id, compared ignoring case. The constructor
    ''' fills it from the database, CopyFileToIpod extends it and DeleteFile trims it; GetFile,
    ''' GetIpodTrack and GetFileModificationDate read it.
    ''' </summary>
    Protected ReadOnly urlToTrackId As Dictionary(Of Url, Integer) = Nothing
    Private copyingFromFileUrl As Url
    Private copyingToFileUrl As Url
    ''' <summary>
    ''' While True, non-forced commits are deferred to EndSynchronisation, so a sync run saves the
    ''' database once instead of after every file.
    ''' </summary>
    Private isSynchronisationStarted As Boolean = False
    ''' <summary>
    ''' Device dates at or before this value are treated as unset when read, and it is returned as
    ''' the modification date of tracks not in the map.
    ''' </summary>
    Protected Shared minDate As Date = New Date(1904, 1, 1)

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Leaves the device handle, the Url map and the capability flags unset; only the device type
    ''' is filled in.
    ''' </summary>
    Public Sub New()
      Me.PortableDeviceType = MusicBee.Media.PortableDeviceType.Ipod
    End Sub

    Public Sub New(iPod As MusicBeeIPod.IPod, driveInfo As DriveInfo)
      Me.driveInfo = driveInfo
      Me.PortableDeviceType = MusicBee.Media.PortableDeviceType.Ipod
      Me.StorageType = MusicBee.Media.StorageType.PortableDevice
      Me.IsMassStorageDevice = True
      Me.IsRemoveableDevice = True
      Me.IsRemoveableMedia = True
      Me.IsFoldersSupported = False
      Me.IsFileMoveSupported = True
      Me.IsFileSeekSupported = Me.IsMassStorageDevice
      Me.IsHighLatency = False
      ' Starts from the device's own writability; the duplicate-path check at the end of the
      ' constructor can still turn it off.
      Me.IsWriteable = iPod.IsWritable
      Me.IsFileTagsAndArtworkInDatabase = True
      Me.IsAudioBooksSupported = True
      Me.IsVideoSupported = True
      Me.IsPodcastsSupported = True
      Me.RecommendedReadBufferSize = &H10000 ' 64kb
      Me.RecommendedWriteBufferSize = &H10000 ' 64kb
      ' Id falls back from serial number to firewire id and then, further down, to the device
      ' name, so it is non-empty whenever any of them is.
      Me.Id = iPod.DeviceInfo.SerialNumber
      If String.IsNullOrEmpty(Me.Id) Then
        Me.Id = iPod.DeviceInfo.FirewireId
      End If

      ' Each family sets a display name and model; families without audiobook or video playback
      ' clear the flags set to True above.
      Select Case iPod.DeviceInfo.Family
        Case IPodFamily.iPodNano1
          Me.DeviceName = "iPod Nano"
          Me.Model = "Nano (Generation 1)"
          Me.IsAudioBooksSupported = False
          Me.IsVideoSupported = False
        Case IPodFamily.iPodNano2
          Me.DeviceName = "iPod Nano"
          Me.Model = "Nano (Generation 2)"
          Me.IsAudioBooksSupported = False
          Me.IsVideoSupported = False
        Case IPodFamily.iPodNano3
          Me.DeviceName = "iPod Nano"
          Me.Model = "Nano (Generation 3)"
          Me.IsVideoSupported = False
        Case IPodFamily.iPodNano4
          Me.DeviceName = "iPod Nano"
          Me.Model = "Nano (Generation 4)"
          Me.IsVideoSupported = False
        Case IPodFamily.iPodNano5
          Me.DeviceName = "iPod Nano"
          Me.Model = "Nano (Generation 5)"
          Me.IsVideoSupported = False
        Case IPodFamily.iPodMini
          Me.DeviceName = "iPod Mini"
          Me.Model = "Mini"
        Case IPodFamily.iPodShuffle1
          Me.DeviceName = "iPod Shuffle"
          Me.Model = "Shuffle (Generation 1)"
          Me.IsAudioBooksSupported = False
          Me.IsVideoSupported = False
        Case IPodFamily.iPodShuffle2
          Me.DeviceName = "iPod Shuffle"
          Me.Model = "Shuffle (Generation 2)"
          Me.IsAudioBooksSupported = False
          Me.IsVideoSupported = False
        Case IPodFamily.iPodShuffle3
          Me.DeviceName = "iPod Shuffle"
          Me.Model = "Shuffle (Generation 3)"
          Me.IsVideoSupported = False
        Case IPodFamily.iPodGen2
          Me.DeviceName = "iPod"
          Me.Model = "iPod (Generation 2)"
        Case IPodFamily.iPodGen3
          Me.DeviceName = "iPod"
          Me.Model = "iPod (Generation 3)"
        Case IPodFamily.iPodGen4
          Me.DeviceName = "iPod"
          Me.Model = "iPod (Generation 4)"
        Case IPodFamily.iPodGen42
          Me.DeviceName = "iPod"
          Me.Model = "iPod (Generation 4.2)"
        Case IPodFamily.iPodGen5
          Me.DeviceName = "iPod"
          Me.Model = "iPod (Generation 5)"
        Case IPodFamily.iPodClassic6
          Me.DeviceName = "iPod"
          Me.Model = "iPod (Classic)"
        ' Phone and touch families use the file system's volume name when it has one, and the
        ' model appends the generation to that name.
        Case IPodFamily.iPhone2G, _
             IPodFamily.iTouchGen1, _
             IPodFamily.iPhone3G
          If String.IsNullOrEmpty(iPod.FileSystem.Name) Then
            Me.DeviceName = "iPhone/iTouch"
          Else
            Me.DeviceName = iPod.FileSystem.Name
          End If
          Select Case iPod.DeviceInfo.Family
            Case IPodFamily.iPhone2G
              Me.Model = Me.DeviceName & " (Generation 1)"
            Case IPodFamily.iTouchGen1
              Me.Model = Me.DeviceName & " (Generation 2)"
            Case IPodFamily.iPhone3G
              Me.Model = Me.DeviceName & " (Generation 3)"
          End Select
        ' Unknown families get a generic name and leave Model unset.
        Case Else ' IPodFamily.Unknown
          Me.DeviceName = "iPod"
      End Select

      ' A master playlist at position 0 supplies the device name in place of the family-based one.
      ' This runs before the Id fallback, so a device with no serial or firewire id is identified
      ' by that name.
      If iPod.Playlists.Count > 0 Then
        If iPod.Playlists(0).IsMaster Then
          Me.DeviceName = iPod.Playlists(0).Name
        End If
      End If
      If String.IsNullOrEmpty(Me.Id) Then
        Me.Id = Me.DeviceName
      End If
      Me.PortableDeviceId = Me.Id

      Me.iPod = iPod
      Me.Manufacturer = "Apple Inc"
      Me.SerialNumber = iPod.DeviceInfo.SerialNumber
      Me.FirmwareVersion = Nothing
      Me.PowerLevel = -1

      Me.NamedDevicePath = New FolderLocation(Me.DeviceName)
      Me.RootFolderPath = New FolderLocation(driveInfo.RootDirectory.FullName)
      Me.IsNativePlaylistSupported = True

      ' Total capacity comes from the device file system as reported by the library, not from
      ' DriveInfo.
      Me.totalStorage = CULng(iPod.FileSystem.TotalSize)

      ' Only these three codecs are listed as supported audio formats.
      Me.SupportedAudioFormats.Add(FileCodec.Mp3)
      Me.SupportedAudioFormats.Add(FileCodec.Aac)
      Me.SupportedAudioFormats.Add(FileCodec.Alac)

      ' Image formats and sizes are advertised only when the device reports artwork formats; each
      ' reported format adds one width-by-height size, e.g. formats of 140x140 and 320x320 give
      ' two sizes.
      If iPod.DeviceInfo.SupportedArtworkFormats.Count > 0 Then
        Me.SupportedImageFormats.AddRange(New String() {"JPEG", "PNG", "GIF", "BMP"})
        For Each artworkFormat In iPod.DeviceInfo.SupportedArtworkFormats
          Me.SupportedImageSizes.Add(New Size(CInt(artworkFormat.Width), CInt(artworkFormat.Height)))
        Next
      End If

      Me.SyncSettings = New SynchronisationSettings(Me)

      ' When the base class reports no artwork support, sync settings are told to place artwork
      ' nowhere.
      If Not IsArtworkSupported Then
        Me.SyncSettings.ArtworkLocation = PictureLocations.None
      End If

      ' Lock failures are ignored, so the device still opens without it; Close releases the lock.
      Try
        iPod.AcquireLock()
      Catch
      End Try

      ' Builds the Url map from every track. Two tracks whose paths resolve to the same Url,
      ' ignoring case, make the device read-only, and only the first track's id is kept for that
      ' Url.
      Me.urlToTrackId = New Dictionary(Of Url, Integer)(iPod.Tracks.Count, UrlComparer.OrdinalIgnoreCase)
      For Each ipodTrack In iPod.Tracks
        Dim trackUrl As Url = FileLocation.BuildUrl(Me.RootFolderPath, ipodTrack.FilePath)
        If Me.urlToTrackId.ContainsKey(trackUrl) Then
          Me.IsWriteable = False
        Else
          Me.urlToTrackId.Add(trackUrl, ipodTrack.Id)
        End If
      Next
    End Sub

#End Region

#Region "Dispose and Close"

    ''' <summary>
    ''' Dispose is Close plus finalizer suppression, so disposing also commits pending database
    ''' changes.
    ''' </summary>
    Public Overrides Sub Dispose()
      Close()
      GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Pending changes are saved and temp artwork cleared while the handle is still valid, then the
    ''' cache is flushed, and the lock is released last. iPod is cleared in Finally, so a second
    ''' Close does nothing.
    ''' </summary>
    Public Overrides Sub Close()
      If iPod IsNot Nothing Then
        If iPod.NeedsSaving Then
          ExecuteCommitChangesToIpod()
        End If
        Me.isSynchronisationStarted = False
        If Me.cache IsNot Nothing Then
          Try
            Me.cache.Flush()
          Catch
          End Try
        End If
        Try
          iPod.ReleaseLock()
        Catch
        Finally
          iPod = Nothing
        End Try
      End If
    End Sub

    ''' <summary>
    ''' Outside a sync session every call does a full commit. During a session only forced calls
    ''' (the playlist edits) save, and they skip the temp-file cleanup; other changes wait for
    ''' EndSynchronisation.
    ''' </summary>
    Private Sub CommitChangesToIpod(forceSave As Boolean)
      If Not Me.isSynchronisationStarted Then
        ExecuteCommitChangesToIpod()
      ElseIf forceSave AndAlso iPod.NeedsSaving Then
        iPod.SaveChanges()
      End If
    End Sub

    ''' <summary>
    ''' Full commit: save if the database is dirty, then delete temp files whose name ends in tmp
    ''' and whose creation time is not earlier than the start time taken before saving.
    ''' </summary>
    Private Sub ExecuteCommitChangesToIpod()
      If iPod IsNot Nothing Then
        Dim timeNow As Date = Date.UtcNow
        If iPod.NeedsSaving Then
          iPod.SaveChanges()
        End If
        ' Listing the temp folder after the save and filtering on timeNow limits deletion to files
        ' created from the save onward, e.g. a file named abctmp.tmp created after timeNow is
        ' removed while an older one is kept.
        Dim fileInfos As List(Of DirectoryFileInfo) = Win32.NativeIO.Directory.GetFiles(CType(Path.GetTempPath(), FolderLocation), "*.tmp", Win32.DirectorySearchOption.TopDirectoryOnly, True)
        For j As Integer = fileInfos.Count - 1 To 0 Step -1
          If fileInfos(j).Url.FilenameWithoutExtension.EndsWith("tmp", StringComparison.OrdinalIgnoreCase) AndAlso fileInfos(j).CreationDate >= timeNow Then
            MassStorage.DeleteFile(fileInfos(j).Url)
          End If
        Next

      End If
    End Sub

#End Region

#Region "Open Device"

    ''' <summary>
    ''' Returns True when already closed. The device is dropped from the active list before
    ''' ejecting; if the library's eject throws, a forced eject of the first character of the drive
    ''' letter decides the result.
    ''' </summary>
    Public Overrides Function Eject() As Boolean
      Dim device As MusicBeeIPod.IPod = Me.iPod
      If device Is Nothing Then
        Return True
      End If

      StorageManager.RemoveActiveDevice(Id)
      Try
        device.Eject()
        Return True
      Catch
        Return MassStorage.ForceEject(device.DriveLetter(0))
      End Try
    End Function

    ''' <summary>
    ''' Ready only while the handle is open and the root drive answers.
    ''' </summary>
    Public Overrides ReadOnly Property IsReady() As Boolean
      Get
        Return iPod IsNot Nothing AndAlso Win32.NativeIO.Drive.IsReady(CStr(Me.RootFolderPath))
      End Get
    End Property

#End Region

#Region "Read Device"

    Protected Overrides Function GetSmallDeviceIcon() As Bitmap
      Return ImageGallery.GenericPortableDeviceIcon
    End Function

    ''' <summary>
    ''' Free space always comes from the device file system, whatever folder is passed.
    ''' </summary>
    Public Overrides Function GetStorageFreeSpace(Optional storageFolder As FolderLocation = Nothing) As ULong
      Return CULng(iPod.FileSystem.AvailableFreeSpace)
    End Function

    ''' <summary>
    ''' The root counts as existing without touching the disk; any other path is checked on disk.
    ''' </summary>
    Public Overrides Function FolderExists(path As FolderLocation) As Boolean
      If path = Me.RootFolderPath Then Return True
      Return Win32.NativeIO.Directory.Exists(path)
    End Function

    ''' <summary>
    ''' Folders are not supported (IsFoldersSupported is False), so the list is always empty.
    ''' </summary>
    Public Overrides Function GetFolders(path As FolderLocation) As List(Of FolderLocation)
      Return New List(Of FolderLocation)
    End Function

    ''' <summary>
    ''' Lists tracks from the database rather than the disk, filtered by category. None accepts
    ''' audio, podcast, audiobook and video media types; Podcast goes by PodcastFlag, not by media
    ''' type. Cached files are refreshed from the track and others are built from it; each then gets
    ''' its artwork link synced and is written back to the cache.
    ''' </summary>
    Public Overrides Function GetFolderFiles(category As MediaCategory, path As FolderLocation, includeSubFolders As Boolean) As List(Of MediaFile)
      Dim results As New List(Of MediaFile)
      For Each iPodTrack In iPod.Tracks
        Dim matchesCategory As Boolean
        Select Case category
          Case MediaCategory.Music
            matchesCategory = iPodTrack.MediaType = MediaType.Audio
          Case MediaCategory.Podcast
            matchesCategory = iPodTrack.PodcastFlag
          Case MediaCategory.AudioBook
            matchesCategory = iPodTrack.MediaType = MediaType.AudioBook
          Case MediaCategory.Video
            matchesCategory = iPodTrack.MediaType = MediaType.Video
          Case MediaCategory.None
            matchesCategory = iPodTrack.MediaType = MediaType.Audio OrElse _
              iPodTrack.MediaType = MediaType.Podcast OrElse _
              iPodTrack.MediaType = MediaType.AudioBook OrElse _
              iPodTrack.MediaType = MediaType.Video
        End Select
        If matchesCategory Then
          Dim trackUrl As Url = FileLocation.BuildUrl(Me.RootFolderPath, iPodTrack.FilePath)
          Dim trackFile As MediaFile = Nothing
          ' Cache lookup uses the same Url form as the constructor map: device root joined with
          ' the track's stored path.
          If Not Me.LoadedCache.TryGetValue(trackUrl, trackFile) Then
            trackFile = Me.GetFileFromPropertiesBag(iPodTrack)
          Else
            Me.SynchroniseToLibrary(trackFile, iPodTrack)
          End If
          Me.SynchroniseFileArtwork(trackFile, iPodTrack)
          Me.LoadedCache.UpdateCache(trackFile)
          results.Add(trackFile)
        End If
      Next
      Return results
    End Function

    ''' <summary>
    ''' Copies the track's tags into an existing library object without replacing it, then
    ''' overwrites id, rating, last-played date and play count with the device values.
    ''' </summary>
    Private Sub SynchroniseToLibrary(libraryFile As MediaFile, ipodTrack As Track)
      Dim newFile As MediaFile = Me.GetFileFromPropertiesBag(ipodTrack)
      libraryFile.Synchronise(newFile, False, False, False)
      ' FileId holds the negated track id, which GetIpodTrack(MediaFile) negates back; track 17
      ' gives FileId -17.
      libraryFile.FileId = -ipodTrack.Id
      libraryFile.Rating = newFile.Rating
      libraryFile.DateLastPlayed = newFile.DateLastPlayed
      libraryFile.PlayCount = newFile.PlayCount
    End Sub

    ''' <summary>
    ''' A closed device, or any exception during the check, counts as the file not existing.
    ''' </summary>
    Public Overrides Function FileExists(url As Url) As Boolean
      Try
        If iPod Is Nothing Then Return False
        Return Win32.NativeIO.File.Exists(url)
      Catch
        Return False
      End Try
    End Function

    ''' <summary>
    ''' Files on the device are never reported as write-protected.
    ''' </summary>
    Public Overrides Function IsFileWriteProtected(url As Url) As Boolean
      Return False
    End Function

    ''' <summary>
    ''' Existence here means a tag match in the database through IndexOf, whatever the path.
    ''' </summary>
    Public Overrides Function FileExists(path As FolderLocation, file As MediaFile) As Boolean
      Return Me.IndexOf(file) <> -1
    End Function

    ''' <summary>
    ''' The artist an iPod track holds for a file: the tag's value, as SetFilePropertiesBag and
    ''' CopyFile write it.
    ''' </summary>
    Private Shared Function GetEffectiveArtist(file As MediaFile, tag As TagCode) As String
      Return file(tag)
    End Function

    ''' <summary>
    ''' Linear search for the index of the first track whose title and artist match ignoring case.
    ''' Podcasts then need only the podcast flag; other files also need the same album and an equal
    ''' track number. Empty values take the same placeholders SetFilePropertiesBag writes, so a file
    ''' with no title still matches the track stored as Unknown Title.
    ''' </summary>
    Private Function IndexOf(searchFile As MediaFile) As Integer
      If iPod Is Nothing Then Return -1
      Dim isPodcast As Boolean = TypeOf searchFile Is PodcastEpisode
      Dim title As String = searchFile(TagCode.Title)
      Dim artist As String = GetEffectiveArtist(searchFile, TagCode.Artist)
      Dim album As String = searchFile(TagCode.Album)
      Dim trackNumber As UInteger
      ' A missing or non-numeric track number parses to 0, which matches tracks stored with track
      ' number 0.
      UInteger.TryParse(searchFile(TagCode.TrackNo), trackNumber)
      If (title.Length = 0) Then
        title = "Unknown Title"
      End If
      If (artist.Length = 0) Then
        artist = "Unknown Artist"
      End If
      If (album.Length = 0) Then
        album = "Unknown Album"
      End If
      For index As Integer = 0 To iPod.Tracks.Count - 1
        Dim iPodTrack As Track = iPod.Tracks(index)
        If String.Compare(iPodTrack.Title, title, StringComparison.OrdinalIgnoreCase) = 0 AndAlso String.Compare(iPodTrack.Artist, artist, StringComparison.OrdinalIgnoreCase) = 0 Then
          If isPodcast Then
            If iPodTrack.PodcastFlag Then Return index
          Else
            If String.Compare(iPodTrack.Album, album, StringComparison.OrdinalIgnoreCase) = 0 AndAlso iPodTrack.TrackNumber = trackNumber Then Return index
          End If
        End If
      Next
      Return -1
    End Function

    ''' <summary>
    ''' Resolves the track through the Url map, so a Url absent from the map returns Nothing even if
    ''' the cache holds a file for it. A cached file for a podcast track is copied into a
    ''' PodcastEpisode, so the returned type follows the device flag.
    ''' </summary>
    Public Overrides Function GetFile(url As Url) As MediaFile
      Dim trackFile As MediaFile = Nothing
      If Not Me.LoadedCache.TryGetValue(url, trackFile) Then
        trackFile = Nothing
      End If
      Dim miniFile = GetIpodTrack(url)
      If miniFile IsNot Nothing Then
        If trackFile Is Nothing Then
          trackFile = Me.GetFileFromPropertiesBag(miniFile)
        Else
          If miniFile.PodcastFlag Then
            Dim podcast As New PodcastEpisode
            trackFile.CopyTo(podcast)
            Me.SynchroniseToLibrary(podcast, miniFile)
            trackFile = podcast
          Else
            Me.SynchroniseToLibrary(trackFile, miniFile)
          End If
        End If
        Me.SynchroniseFileArtwork(trackFile, miniFile)
        Me.LoadedCache.UpdateCache(trackFile)
        Return trackFile
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' Same result as GetFile but found by tag match through IndexOf, and not written back to the
    ''' cache.
    ''' </summary>
    Protected Overrides Function GetMatchingFile(file As MediaFile) As MediaFile
      Dim index As Integer = Me.IndexOf(file)
      If index = -1 Then Return Nothing
      Dim miniFile As Track = iPod.Tracks(index)

      Dim trackUrl As Url = FileLocation.BuildUrl(Me.RootFolderPath, miniFile.FilePath)
      Dim realFile As MediaFile = Nothing
      If Not Me.LoadedCache.TryGetValue(trackUrl, realFile) Then
        realFile = Me.GetFileFromPropertiesBag(miniFile)
      Else
        If miniFile.PodcastFlag Then
          Dim podcast As New PodcastEpisode
          realFile.CopyTo(podcast)
          Me.SynchroniseToLibrary(podcast, miniFile)
          realFile = podcast
        Else
          Me.SynchroniseToLibrary(realFile, miniFile)
        End If
      End If
      Me.SynchroniseFileArtwork(realFile, miniFile)
      Return realFile

    End Function

    ''' <summary>
    ''' Lookup by track id for playlist members; mirrors GetFile(Url), including the podcast
    ''' re-typing and the cache update.
    ''' </summary>
    Private Overloads Function GetFile(trackId As Integer) As MediaFile
      Dim miniFile As Track = iPod.Tracks.FindById(trackId)
      If miniFile IsNot Nothing Then
        Dim trackUrl As Url = FileLocation.BuildUrl(Me.RootFolderPath, miniFile.FilePath)
        Dim trackFile As MediaFile = Nothing
        If Not Me.LoadedCache.TryGetValue(trackUrl, trackFile) Then
          trackFile = Me.GetFileFromPropertiesBag(miniFile)
        Else
          If miniFile.PodcastFlag Then
            Dim podcast As New PodcastEpisode
            trackFile.CopyTo(podcast)
            Me.SynchroniseToLibrary(podcast, miniFile)
            trackFile = podcast
          Else
            Me.SynchroniseToLibrary(trackFile, miniFile)
          End If
        End If
        Me.SynchroniseFileArtwork(trackFile, miniFile)
        Me.LoadedCache.UpdateCache(trackFile)
        Return trackFile
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' Builds a new MediaFile, or a PodcastEpisode when the podcast flag is set, from the track's
    ''' database fields. Size and modification date are read from the file on disk; everything else
    ''' comes from the database.
    ''' </summary>
    Private Function GetFileFromPropertiesBag(iPodTrack As Track) As MediaFile
      Dim result As MediaFile
      If iPodTrack.PodcastFlag Then
        Dim podcast As New PodcastEpisode
        podcast(TagCode.EpisodeDescription) = iPodTrack.DescriptionText
        If iPodTrack.PlayCount = 0 Then
          podcast.HasBeenPlayed = False
        End If
        ' A podcast's Guid is its device Url string, so it stays the same as long as the track's
        ' path does.
        podcast.Guid = CStr(FileLocation.BuildUrl(Me.RootFolderPath, iPodTrack.FilePath))
        result = podcast
      Else
        result = New MediaFile
      End If
      result.FileId = -iPodTrack.Id
      result.Url = FileLocation.BuildUrl(Me.RootFolderPath, iPodTrack.FilePath)
      result.SampleRate = CInt(iPodTrack.SampleRate)
      ' Channel mode is always reported as stereo.
      result.Channels = ChannelMode.Stereo
      result.Bitrate = New Bitrate(BitrateType.Unknown, CShort(iPodTrack.Bitrate))
      ' Device dates are converted from local time to UTC. A date at or before minDate means
      ' unset, so DateAdded falls back to now and DateLastPlayed to Date.MinValue.
      Dim dateAdded As DateTime = TimeZone.CurrentTimeZone.ToUniversalTime(iPodTrack.DateAdded.DateTime)
      If dateAdded <= Me.minDate Then
        result.DateAdded = Date.UtcNow
      Else
        result.DateAdded = dateAdded
      End If
      Dim info As FileInfo = Me.GetFileInfo(result.Url)
      result.FileSizeInBytes = info.Length
      result.DateModified = info.DateModified
      Dim dateLastPlayed As DateTime = TimeZone.CurrentTimeZone.ToUniversalTime(iPodTrack.DateLastPlayed.DateTime)
      If dateLastPlayed <= Me.minDate Then
        result.DateLastPlayed = Date.MinValue
      Else
        result.DateLastPlayed = dateLastPlayed
      End If
      ' PlayCount is stored as a 16-bit unsigned value, so counts outside 0 to 65535 are set to 0
      ' instead of overflowing the conversion.
      If iPodTrack.PlayCount < 0 OrElse iPodTrack.PlayCount > &HFFFF Then
        result.PlayCount = 0
      Else
        result.PlayCount = CType(iPodTrack.PlayCount, UInt16)
      End If
      ' Device stars 1 to 5 become 20 to 100 (3 stars gives 60); 0 or out-of-range stars become
      ' -1.
      If iPodTrack.Rating.StarRating <= 0 OrElse iPodTrack.Rating.StarRating > 5 Then
        result.Rating = -1
      Else
        result.Rating = iPodTrack.Rating.StarRating * 20
      End If
      result.Duration = New Duration(CLng((iPodTrack.Length.MilliSeconds)))
      result(TagCode.Title) = iPodTrack.Title
      result(TagCode.Artist) = iPodTrack.Artist
      result(TagCode.AlbumArtist) = iPodTrack.AlbumArtist
      ' A compilation with no album artist is given Various Artists as its album artist.
      If String.IsNullOrEmpty(iPodTrack.AlbumArtist) AndAlso iPodTrack.IsCompilation Then
        result(TagCode.AlbumArtist) = "Various Artists"
      End If
      result(TagCode.Album) = iPodTrack.Album
      ' Zero numeric fields mean unset on the device, so these tags stay empty instead of being
      ' written as 0.
      If iPodTrack.Year > 0 Then
        result(TagCode.Year) = iPodTrack.Year.ToString()
      End If
      result(TagCode.Genre) = iPodTrack.Genre
      result(TagCode.Comment) = iPodTrack.Comment
      result(TagCode.Composer) = iPodTrack.Composer
      If iPodTrack.DiscNumber > 0 Then
        result(TagCode.DiscNo) = iPodTrack.DiscNumber.ToString()
      End If
      If iPodTrack.TotalDiscCount > 0 Then
        result(TagCode.DiscCount) = iPodTrack.TotalDiscCount.ToString()
      End If
      If iPodTrack.TrackNumber > 0 Then
        result(TagCode.TrackNo) = iPodTrack.TrackNumber.ToString()
      End If
      If iPodTrack.AlbumTrackCount > 0 Then
        result(TagCode.TrackCount) = iPodTrack.AlbumTrackCount.ToString()
      End If
      If iPodTrack.IsCompilation Then
        result(TagCode.CompilationFlag) = "1"
      End If
      result(TagCode.RelativeVolumeAdjustment) = iPodTrack.VolumeAdjustment.ToString()
      result(TagCode.RememberPlaybackPosition) = iPodTrack.RememberPlaybackPosition.ToString()
      ' Artwork is bound to the file Url here; SynchroniseFileArtwork later adds or fixes the link
      ' to the database artwork.
      result.Artwork = New ArtworkCollection(result.Url)

      Return result
    End Function

    ''' <summary>
    ''' Keeps a file's artwork list in line with the track's database artwork. The link Url is the
    ''' device root joined with the track id, which GetPicture parses back into the id. Only the
    ''' first entry carrying the LinkToOrganisedCopy flag is changed.
    ''' </summary>
    Private Sub SynchroniseFileArtwork(targetFile As MediaFile, ipodTrack As Track)
      If targetFile.Artwork.IsInitialised Then
        Dim isAlreadyLinked As Boolean = False
        Try
          For Each pictureInfo In targetFile.Artwork
            If (pictureInfo.Locations And PictureLocations.LinkToOrganisedCopy) = PictureLocations.LinkToOrganisedCopy Then
              isAlreadyLinked = True
              If ipodTrack.Artwork.Count = 0 Then
                ' Masking with EmbedInFile keeps only that bit, which drops the link flag while
                ' keeping embedded status.
                pictureInfo.Locations = pictureInfo.Locations And PictureLocations.EmbedInFile
                pictureInfo.LinkedFileUrl = Url.Empty
                Exit For
              Else
                pictureInfo.LinkedFileUrl = FileLocation.BuildUrl(Me.RootFolderPath, ipodTrack.Id.ToString())
                Exit For
              End If
            End If
          Next
          ' If no entry was linked and the track has artwork, a front-cover link entry is
          ' appended. Errors in this block are ignored and leave the list as far as it got.
          If Not isAlreadyLinked AndAlso ipodTrack.Artwork.Count > 0 Then
            targetFile.Artwork.Add(New PictureInformation(PictureCategory.CoverFront, "", PictureLocations.LinkToOrganisedCopy, FileLocation.BuildUrl(Me.RootFolderPath, ipodTrack.Id.ToString()), Nothing))
          End If
        Catch
        End Try
      Else
        ' An uninitialised collection is replaced outright, holding one front-cover link when the
        ' track has artwork and nothing otherwise.
        Dim artwork As New ArtworkCollection
        If ipodTrack.Artwork.Count > 0 Then
          artwork.Add(New PictureInformation(PictureCategory.CoverFront, "", PictureLocations.LinkToOrganisedCopy, FileLocation.BuildUrl(Me.RootFolderPath, ipodTrack.Id.ToString()), Nothing))
        End If
        targetFile.Artwork = artwork
      End If
    End Sub

    ''' <summary>
    ''' Writes library tags into an existing track. It stamps the track and sourceFile with the same
    ''' modification time, so GetFileModificationDate later agrees with the file.
    ''' </summary>
    Private Sub SetFilePropertiesBag(sourceFile As MediaFile, iPodTrack As Track)
      iPodTrack.DateLastModified = New IPodDateTime(Date.UtcNow)
      sourceFile.DateModified = iPodTrack.DateLastModified.DateTime
      iPodTrack.Bitrate = CUInt(sourceFile.Bitrate.Value)

      ' Empty title, artist and album are stored as placeholders; IndexOf substitutes the same
      ' strings, so the track can still be found.
      If Not sourceFile.TagHasValue(TagCode.Title) Then
        iPodTrack.Title = "Unknown Title"
      Else
        iPodTrack.Title = sourceFile(TagCode.Title)
      End If

      If Not sourceFile.TagHasValue(TagCode.Artist) Then
        iPodTrack.Artist = "Unknown Artist"
      Else
        iPodTrack.Artist = sourceFile(TagCode.Artist)
      End If
      iPodTrack.AlbumArtist = sourceFile(TagCode.AlbumArtist)
      If Not sourceFile.AlbumHasValue Then
        iPodTrack.Album = "Unknown Album"
      Else
        iPodTrack.Album = sourceFile(TagCode.Album)
      End If

      iPodTrack.IsCompilation = (sourceFile(TagCode.CompilationFlag) = "1")
      ' Passing a property ByRef makes VB copy the result back, and a failed parse yields 0, so
      ' empty or non-numeric tags clear the device field.
      UInteger.TryParse(sourceFile.YearOnly, iPodTrack.Year)
      iPodTrack.Genre = sourceFile(TagCode.Genre)
      iPodTrack.Comment = sourceFile(TagCode.Comment)
      iPodTrack.Composer = sourceFile(TagCode.Composer)

      UInteger.TryParse(sourceFile(TagCode.DiscNo), iPodTrack.DiscNumber)
      UInteger.TryParse(sourceFile(TagCode.DiscCount), iPodTrack.TotalDiscCount)
      UInteger.TryParse(sourceFile(TagCode.TrackNo), iPodTrack.TrackNumber)
      UInteger.TryParse(sourceFile(TagCode.TrackCount), iPodTrack.AlbumTrackCount)

      ' Any value that does not parse as True or False stores False.
      Boolean.TryParse(sourceFile(TagCode.RememberPlaybackPosition), iPodTrack.RememberPlaybackPosition)

      ' Library ratings round to the nearest star: 50 gives (50+10)\20 = 3, 30 gives 2 and 100
      ' gives 5; zero or negative clears the rating.
      If sourceFile.Rating <= 0 Then
        iPodTrack.Rating = New IPodRating(0)
      Else
        iPodTrack.Rating = New IPodRating((sourceFile.Rating + 10) \ 20)
      End If
    End Sub

    ''' <summary>
    ''' Only the first artwork entry with the link flag is used. If its linked file exists, the
    ''' device takes the artwork from that path. Otherwise the picture at the same index in
    ''' pictures, loaded from the file when Nothing, is decoded and set. Either way the loop stops
    ''' at that entry.
    ''' </summary>
    Private Sub SetFileArtwork(sourceFile As MediaFile, iPodTrack As Track, pictures As List(Of Picture))
      Dim isAlreadyLinked As Boolean = False
      For fileIndex As Integer = 0 To sourceFile.Artwork.Count - 1
        Dim pictureInfo As PictureInformation = sourceFile.Artwork(fileIndex)
        If (pictureInfo.Locations And PictureLocations.LinkToOrganisedCopy) = PictureLocations.LinkToOrganisedCopy Then
          If StorageManager.FileExists(pictureInfo.LinkedFileUrl) Then
            isAlreadyLinked = True
            iPodTrack.SetArtwork(CStr(pictureInfo.LinkedFileUrl))
            Exit For
          Else
            Try
              If pictures Is Nothing Then
                pictures = sourceFile.GetPictures()
              End If
              ' The guard covers a pictures list shorter than the artwork list or an entry without
              ' data; decode failures are ignored.
              If fileIndex < pictures.Count AndAlso pictures(fileIndex).Data.HasValue Then
                Using bmp As Bitmap = ImagingHelper.GetBitmap(pictures(fileIndex).Data)
                  iPodTrack.SetArtwork(bmp)
                End Using
                isAlreadyLinked = True
              End If
            Catch
            End Try
            Exit For
          End If
        End If
      Next
      ' When nothing was set, existing device artwork is removed, so the track keeps no image the
      ' file no longer links.
      If isAlreadyLinked OrElse iPodTrack.Artwork.Count <= 0 Then Return
      iPodTrack.RemoveArtwork()
    End Sub

    ''' <summary>
    ''' Returns Nothing for Urls absent from the map.
    ''' </summary>
    Private Function GetIpodTrack(url As Url) As Track
      Dim trackId As Integer
      If Not Me.urlToTrackId.TryGetValue(url, trackId) Then
        Return Nothing
      End If
      Return iPod.Tracks.FindById(trackId)
    End Function

    ''' <summary>
    ''' Reverses the FileId negation: a FileId of -17 looks up track 17.
    ''' </summary>
    Private Function GetIpodTrack(libraryFile As MediaFile) As Track
      Return iPod.Tracks.FindById(-libraryFile.FileId)
    End Function

    ''' <summary>
    ''' Answers from the database rather than the disk, so the date is the one SetFilePropertiesBag
    ''' stamped.
    ''' </summary>
    Public Overrides Function GetFileModificationDate(url As Url) As Date
      Dim trackId As Integer
      If Me.urlToTrackId.TryGetValue(url, trackId) Then
        Dim ipodTrack = iPod.Tracks.FindById(trackId)
        If ipodTrack IsNot Nothing Then
          Return ipodTrack.DateLastModified.DateTime
        End If
      End If
      Return Me.minDate
    End Function

    Public Overrides Function GetFileInfo(url As Url) As FileInfo
      Return Win32.NativeIO.File.GetFileInformation(url)
    End Function

    Public Overrides Function GetFileArtwork(url As Url) As List(Of Picture)
      Return File.GetFileArtwork(url)
    End Function

    Public Overrides Function GetFileArtworkReferences(pictureUrl As Url) As List(Of Url)
      Return New List(Of Url)
    End Function

    ''' <summary>
    ''' The Url's file name is the track id placed there by SynchroniseFileArtwork and SaveFile; a
    ''' non-numeric name, an unknown track or a track without artwork yields Nothing.
    ''' </summary>
    Public Overrides Function GetPicture(url As Url) As BufferedData
      Dim trackId As Integer
      If Not Integer.TryParse(url.Filename, trackId) Then Return Nothing
      Dim ipodTrack As Track = iPod.Tracks.FindById(trackId)
      If ipodTrack Is Nothing OrElse ipodTrack.Artwork.Count = 0 Then
        Return Nothing
      Else
        ' get largest artwork size
        Dim index As Integer = 0
        Dim maxWidth As Integer = 0
        ' Picks the widest stored format. Ties keep the earlier one because the test is strictly
        ' greater, e.g. widths 140, 320, 320 select index 1.
        For imageIndex As Integer = 0 To ipodTrack.Artwork.Count - 1
          Dim imageFormat As Parsers.Artwork.IPodImageFormat = ipodTrack.Artwork(imageIndex)
          If imageFormat.Width > maxWidth Then
            index = imageIndex
            maxWidth = CInt(imageFormat.Width)
          End If
        Next
        ' Image data is read from the artwork folder reported by the device file system, using the
        ' chosen format's file name.
        Return ImagingHelper.GetData(FileLocation.BuildUrl(CType(iPod.FileSystem.ArtworkFolderPath, FolderLocation), ipodTrack.Artwork(index).FileName))
      End If
    End Function

#End Region

#Region "Read Playlists"

    ''' <summary>
    ''' Master and podcast playlists are left out. Each playlist's Url is the root joined with its
    ''' name, which GetPlaylistFiles turns back into the name through Url.Filename.
    ''' </summary>
    Public Overrides Function GetPlaylists(path As FolderLocation) As List(Of PlaylistInfo)
      Dim results As New List(Of PlaylistInfo)
      Dim ipodPlaylists As Parsers.iTunesDB.PlaylistList = iPod.Playlists
      For i As Integer = 0 To ipodPlaylists.Count - 1
        Dim iPodPlaylist As Parsers.iTunesDB.Playlist = ipodPlaylists(i)
        If Not iPodPlaylist.IsMaster AndAlso Not iPodPlaylist.IsPodcastPlaylist Then
          Dim info As New PlaylistInfo
          info.Name = iPodPlaylist.Name
          info.ContentLocation = New ContentLocation(ContentType.Playlist, FileLocation.BuildUrl(Me.RootFolderPath, iPodPlaylist.Name), Me.Id)
          info.Format = PlaylistFormat.NativeDevice
          results.Add(info)
        End If
      Next
      results.Sort(New PlaylistNameComparer)
      Return results
    End Function

    ''' <summary>
    ''' An unknown name gives an empty list; member tracks that cannot be resolved are skipped.
    ''' </summary>
    Public Overrides Function GetPlaylistFiles(url As Url) As List(Of MediaFile)
      Dim results As New List(Of MediaFile)
      Dim iPodPlaylist As Parsers.iTunesDB.Playlist = iPod.Playlists.GetPlaylistByName(url.Filename)
      If iPodPlaylist IsNot Nothing Then
        For Each iPodTrack In iPodPlaylist.Tracks
          Dim trackFile As MediaFile = Me.GetFile(iPodTrack.Id)
          If trackFile IsNot Nothing Then
            results.Add(trackFile)
          End If
        Next
      End If
      Return results
    End Function

#End Region

#Region "Edit Playlists"

    ''' <summary>
    ''' The forced commit saves the new playlist even during a sync session. The returned info
    ''' carries the same device Url that GetPlaylists builds for that name.
    ''' </summary>
    Public Overrides Function CreatePlaylist(path As FolderLocation, name As String) As PlaylistInfo
      iPod.Playlists.Add(name)
      CommitChangesToIpod(True)

      Dim newPlaylist As New PlaylistInfo(CType(name, Url), PlaylistFormat.NativeDevice, False)
      newPlaylist.ContentLocation.Url = FileLocation.BuildUrl(Me.RootFolderPath, name)
      Return newPlaylist
    End Function

    ''' <summary>
    ''' Replaces the playlist contents with files in the given order. Files whose FileId resolves to
    ''' no track are skipped, and so are repeat tracks, e.g. files mapping to tracks 5, 9, 5 give a
    ''' playlist of 5 and 9.
    ''' </summary>
    Public Overrides Sub UpdatePlaylist(playlist As PlaylistInfo, files As IList(Of MediaFile))
      Dim iPodPlaylist As Parsers.iTunesDB.Playlist = iPod.Playlists.GetPlaylistByName(playlist.Name)

      Dim currentTracks As New List(Of Parsers.iTunesDB.Track)
      Dim addedTrackIds As HashSet(Of Integer)
      ' The current tracks are copied to a separate list first, so removals do not change the
      ' sequence being enumerated.
      For Each playlistFile In iPodPlaylist.Tracks
        currentTracks.Add(playlistFile)
      Next
      For Each playlistFile In currentTracks
        iPodPlaylist.RemoveTrack(playlistFile)
      Next

      addedTrackIds = New HashSet(Of Integer)
      For Each playlistFile In files
        Dim playlistTrack As Parsers.iTunesDB.Track = Me.GetIpodTrack(playlistFile)
        If playlistTrack IsNot Nothing AndAlso Not addedTrackIds.Contains(playlistTrack.Id) Then
          iPodPlaylist.AddTrack(playlistTrack)
          addedTrackIds.Add(playlistTrack.Id)
        End If
      Next

      CommitChangesToIpod(True)
    End Sub

    ''' <summary>
    ''' The new name is the target Url's file name without extension. After the forced commit, the
    ''' caller's PlaylistInfo takes the stored name and the matching Url.
    ''' </summary>
    Public Overrides Sub MovePlaylist(playlist As PlaylistInfo, toUrl As Url)
      Dim iPodPlaylist As Parsers.iTunesDB.Playlist = iPod.Playlists.GetPlaylistByName(playlist.Name)
      iPodPlaylist.Name = toUrl.FilenameWithoutExtension
      CommitChangesToIpod(True)
      playlist.Name = iPodPlaylist.Name
      playlist.ContentLocation.Url = FileLocation.BuildUrl(Me.RootFolderPath, iPodPlaylist.Name)
    End Sub

    ''' <summary>
    ''' The forced commit saves the deletion even during a sync session.
    ''' </summary>
    Public Overrides Sub DeletePlaylist(playlist As PlaylistInfo)
      Dim iPodPlaylist As Parsers.iTunesDB.Playlist = iPod.Playlists.GetPlaylistByName(playlist.Name)
      iPod.Playlists.Remove(iPodPlaylist, False)
      CommitChangesToIpod(True)
    End Sub

#End Region

#Region "Edit Files"

    ''' <summary>
    ''' This class does not move files on the device; every call throws.
    ''' </summary>
    Public Overrides Sub MoveFile(file As MediaFile, toUrl As Url)
      Throw New InvalidOperationException
    End Sub

    ''' <summary>
    ''' Chooses by direction. Copies into the device go through the database. Copies out of the
    ''' device to a mass-storage target are plain file copies, with size and date refreshed from the
    ''' target. Any other combination throws.
    ''' </summary>
    Public Overrides Function CopyFile(file As MediaFile, toUrl As Url, preservePlayCounters As Boolean, Optional pictures As List(Of Picture) = Nothing) As MediaFile
      Dim targetStorage As Storage = StorageManager.GetStorage(toUrl)
      If targetStorage.PortableDeviceType = PortableDeviceType.Ipod Then
        ' copy to the ipod
        Return Me.CopyFileToIpod(file, toUrl, preservePlayCounters, pictures)

      ElseIf file.Storage.PortableDeviceType = PortableDeviceType.Ipod AndAlso targetStorage.IsMassStorageDevice Then
        ' copy from the ipod to a mass storage folder
        Dim newFile As MediaFile = file.CloneAs(toUrl, preservePlayCounters)
        Me.ExecuteFileCopy(file.Url, toUrl)
        Dim info As FileInfo = newFile.Storage.GetFileInfo(toUrl)
        newFile.FileSizeInBytes = info.Length
        newFile.DateModified = info.DateModified
        Return newFile
      Else
        Throw New InvalidOperationException
      End If

    End Function

    ''' <summary>
    ''' Handles three cases. A target Url already in the map updates that track's tags and artwork
    ''' and overwrites its file. Otherwise a track matching by tags is updated, and the copy is
    ''' redirected to that track's own path. Otherwise a new track is created; the path it reports
    ''' becomes newFile's Url and is added to the map.
    ''' </summary>
    Private Function CopyFileToIpod(sourceFile As MediaFile, toUrl As Url, preservePlayCounters As Boolean, Optional pictures As List(Of Picture) = Nothing) As MediaFile
      Dim newFile As MediaFile = sourceFile.CloneAs(toUrl, preservePlayCounters)

      Dim tempFile As Url = Url.Empty
      Try
        Dim iPodId As Integer
        If Me.urlToTrackId.TryGetValue(toUrl, iPodId) Then
          Dim iPodTrack As Track = iPod.Tracks.FindById(iPodId)
          Me.SetFilePropertiesBag(newFile, iPodTrack)
          Me.SetFileArtwork(newFile, iPodTrack, pictures)
          ' The copy stops before any bytes are written if no storage owns the target; track
          ' fields set above stay changed in memory.
          If StorageManager.GetStorage(toUrl) Is Nothing Then
            Throw New DriveNotFoundException(CStr(toUrl))
          End If
          ExecuteFileCopy(sourceFile.Url, toUrl)
          newFile.FileId = -iPodTrack.Id

        ElseIf FileExists(toUrl.FolderPath, newFile) Then
          Dim iPodTrack As Track = iPod.Tracks(IndexOf(newFile))
          Me.SetFilePropertiesBag(newFile, iPodTrack)
          Me.SetFileArtwork(newFile, iPodTrack, pictures)
          ' The target Url is rewritten to the matched track's path, so the existing file is
          ' overwritten instead of a second one being made.
          toUrl = FileLocation.BuildUrl(Me.RootFolderPath, iPodTrack.FilePath)
          If StorageManager.GetStorage(toUrl) Is Nothing Then
            Throw New DriveNotFoundException(CStr(toUrl))
          End If

          ExecuteFileCopy(sourceFile.Url, toUrl)
          newFile.Url = toUrl
          newFile.FileId = -iPodTrack.Id
        Else

          ' Copy file contents
          Dim trackToAdd As New MusicBeeIPod.NewTrack()
          ' The new track is described by the source file's path; its device path is read back
          ' from the returned track further down.
          trackToAdd.FilePath = CStr(sourceFile.Url)

          If pictures Is Nothing Then
            pictures = sourceFile.GetPictures()
          End If
          ' Only the first linked picture with data is saved, to a temporary .tmp file passed as
          ' the artwork source; if saving fails the track gets no artwork. The Finally block
          ' deletes that file.
          For j As Integer = 0 To pictures.Count - 1
            Dim currentPicture As Picture = pictures(j)
            If (currentPicture.Properties.Locations And PictureLocations.LinkToOrganisedCopy) = PictureLocations.LinkToOrganisedCopy AndAlso currentPicture.Data.HasValue Then
              tempFile = FileLocation.GetTempUrl(".tmp")
              Try
                ImagingHelper.Save(currentPicture.Data, tempFile)
                trackToAdd.ArtworkFile = CStr(tempFile)
                Exit For
              Catch
                Exit For
              End Try
            End If
          Next

          trackToAdd.IsVideo = File.IsVideoFile(sourceFile.Url)
          trackToAdd.Bitrate = CUInt(newFile.Bitrate.Value)
          trackToAdd.Length = CUInt(CInt(newFile.Duration))
          trackToAdd.Title = newFile(TagCode.Title)
          trackToAdd.Artist = newFile(TagCode.Artist)
          trackToAdd.AlbumArtist = newFile(TagCode.AlbumArtist)
          UInteger.TryParse(newFile.YearOnly, trackToAdd.Year)
          trackToAdd.Comments = newFile(TagCode.Comment)
          trackToAdd.Composer = newFile(TagCode.Composer)

          UInteger.TryParse(newFile(TagCode.DiscNo), trackToAdd.DiscNumber)
          UInteger.TryParse(newFile(TagCode.DiscCount), trackToAdd.TotalDiscCount)
          UInteger.TryParse(newFile(TagCode.TrackNo), trackToAdd.TrackNumber)
          UInteger.TryParse(newFile(TagCode.TrackCount), trackToAdd.AlbumTrackCount)

          If sourceFile.IsPodcast Then
            ' A podcast's album is its subscription name, or the artist when the subscription is
            ' unknown; its genre is fixed to Podcast.
            Dim podcastSubscription As Subscription = SubscriptionManager.GetSubscription(CType(sourceFile, PodcastEpisode).SubscriptionId)
            If podcastSubscription Is Nothing Then
              trackToAdd.Album = trackToAdd.Artist
            Else
              trackToAdd.Album = podcastSubscription.Name
            End If

            trackToAdd.DescriptionText = newFile(TagCode.EpisodeDescription)
            trackToAdd.Genre = "Podcast"
          Else
            trackToAdd.Album = newFile(TagCode.Album)
            trackToAdd.Genre = newFile(TagCode.Genre)
          End If

          Me.copyingFromFileUrl = sourceFile.Url
          Me.copyingToFileUrl = toUrl

          Dim iPodTrack As Track = iPod.Tracks.Add(trackToAdd)
          ' Media type is chosen in order: podcast, audiobook library, then video. Other files
          ' keep the media type the returned track already has.
          If sourceFile.IsPodcast Then
            iPodTrack.MediaType = MediaType.Podcast
            iPodTrack.PodcastFlag = True
            iPodTrack.DescriptionText = newFile(TagCode.EpisodeDescription)
            Try
              ' Podcasts are also added to a playlist named Podcasts, created when absent.
              ' Failures there are ignored and the track stays added.
              Dim podcastPlaylist As Parsers.iTunesDB.Playlist = iPod.Playlists.GetPlaylistByName("Podcasts")
              If podcastPlaylist Is Nothing Then
                podcastPlaylist = iPod.Playlists.Add("Podcasts")
              End If
              podcastPlaylist.AddTrack(iPodTrack)
            Catch
            End Try
          ElseIf sourceFile.IsInAudioBookLibrary Then
            iPodTrack.MediaType = MediaType.AudioBook
          ElseIf File.IsVideoFile(sourceFile.Url) Then
            iPodTrack.MediaType = MediaType.Video
          End If
          iPodTrack.IsCompilation = (newFile(TagCode.CompilationFlag) = "1")

          ' The rating converts by truncation here: 50 gives 2 stars and 99 gives 4. A rating of 0
          ' or less leaves the rating the track was added with.
          If newFile.Rating > 0 Then
            iPodTrack.Rating = New IPodRating(newFile.Rating \ 20)
          End If

          ' Update song's metadata in the in-memory database
          newFile.DateModified = iPodTrack.DateLastModified.DateTime
          newFile.FileId = -iPodTrack.Id

          newFile.Url = FileLocation.BuildUrl(Me.RootFolderPath, iPodTrack.FilePath)
          ' Registering the new Url lets later GetFile, delete and overwrite calls find the track;
          ' Dictionary.Add throws if the Url is already present.
          Me.urlToTrackId.Add(newFile.Url, iPodTrack.Id)
        End If

        ' Commits changes to iPod only if we are not sync'ing.
        Me.CommitChangesToIpod(False)
        Me.LoadedCache.UpdateCache(newFile)
        Return newFile
      Finally
        ' Runs on every path, exceptions included, so the temporary artwork file is removed
        ' whether or not the copy succeeded.
        If Not tempFile.IsEmpty AndAlso Win32.NativeIO.File.Exists(tempFile) Then
          StorageManager.DeleteFile(tempFile, True, True)
        End If
      End Try

    End Function

    ''' <summary>
    ''' Updates the track from the file's tags. Artwork follows the first linked picture with data,
    ''' and its link Url becomes the root joined with the track id, the form GetPicture reads. Files
    ''' unknown to the database are ignored.
    ''' </summary>
    Public Overrides Sub SaveFile(file As MediaFile, pictures As List(Of Picture))
      Dim iPodTrack As Track = Me.GetIpodTrack(file)
      If iPodTrack Is Nothing Then Return
      Me.SetFilePropertiesBag(file, iPodTrack)
      Dim isPictureSet As Boolean = False
      For Each currentPicture As Picture In pictures
        If (currentPicture.Properties.Locations And PictureLocations.LinkToOrganisedCopy) = PictureLocations.LinkToOrganisedCopy AndAlso currentPicture.Data.HasValue Then
          isPictureSet = True
          Using bmp As Bitmap = ImagingHelper.GetBitmap(currentPicture)
            iPodTrack.SetArtwork(bmp)
          End Using
          currentPicture.Properties.LinkedFileUrl = FileLocation.BuildUrl(Me.RootFolderPath, iPodTrack.Id.ToString())
          Exit For
        End If
      Next
      ' Device artwork is removed when no linked picture with data was supplied.
      Dim removeArtworkFromDb As Boolean = Not isPictureSet AndAlso iPodTrack.Artwork.Count > 0
      If removeArtworkFromDb Then
        iPodTrack.RemoveArtwork()
      End If
      CommitChangesToIpod(False)
      ' After device artwork is removed, the file is reopened from disk, and if it holds an
      ' embedded picture the file itself is rewritten with the given pictures.
      If removeArtworkFromDb Then
        Dim newFile As New MediaFile(file.Url)
        For Each pictureInfo In newFile.Artwork
          If pictureInfo.EmbedInFile Then
            Media.File.SaveFile(file, pictures)
            Exit For
          End If
        Next
      End If
      LoadedCache.UpdateCache(file)
    End Sub

    ''' <summary>
    ''' Writes the rating into the file through the general file writer; this method leaves the
    ''' database track unchanged.
    ''' </summary>
    Public Overrides Sub SaveRating(file As MediaFile)
      Media.File.SaveRating(file)
      LoadedCache.UpdateCache(file)
    End Sub

    ''' <summary>
    ''' Removes the track from the database and the map with a non-forced commit; the cache entry is
    ''' dropped even when no track matched.
    ''' </summary>
    Public Overrides Sub DeleteFile(file As MediaFile, permanentErase As Boolean, Optional cleanupReferences As Boolean = True)
      Dim iPodTrack As Track = Me.GetIpodTrack(file)
      If iPodTrack IsNot Nothing Then
        Me.iPod.Tracks.Remove(iPodTrack)
        Me.urlToTrackId.Remove(file.Url)
        CommitChangesToIpod(False)
      End If
      Me.LoadedCache.RemoveFromCache(file.Url)
    End Sub

    ''' <summary>
    ''' Same as the MediaFile overload, but the track is found through the Url map instead of
    ''' FileId.
    ''' </summary>
    Public Overrides Sub DeleteFile(url As Url, permanentErase As Boolean)
      Dim iPodTrack As Track = Me.GetIpodTrack(url)
      If iPodTrack IsNot Nothing Then
        Me.iPod.Tracks.Remove(iPodTrack)
        Me.urlToTrackId.Remove(url)
        CommitChangesToIpod(False)
      End If
      Me.LoadedCache.RemoveFromCache(url)
    End Sub

    ''' <summary>
    ''' Removes all of the track's artwork, whatever pictureUrl names.
    ''' </summary>
    Public Overrides Sub DeleteFilePicture(file As MediaFile, pictureUrl As Url, permanentErase As Boolean)
      Dim iPodTrack As Track = Me.GetIpodTrack(file)
      If iPodTrack IsNot Nothing Then
        iPodTrack.RemoveArtwork()
        CommitChangesToIpod(False)
      End If
    End Sub

    ''' <summary>
    ''' Pushes rating, play count and last-played date to the track; the rating truncates to stars,
    ''' so 70 gives 3. The cache is updated only when the track exists.
    ''' </summary>
    Public Overrides Sub UpdateCachedAttributes(file As MediaFile)
      Dim iPodTrack As Track = Me.GetIpodTrack(file)
      If iPodTrack IsNot Nothing Then
        If file.Rating <= 0 Then
          iPodTrack.Rating = New IPodRating(0)
        Else
          iPodTrack.Rating = New IPodRating(file.Rating \ 20)
        End If
        iPodTrack.PlayCount = file.PlayCount
        iPodTrack.DateLastPlayed = New IPodDateTime(file.DateLastPlayed)
        CommitChangesToIpod(False)
        Me.LoadedCache.UpdateCache(file)
      End If
    End Sub

#End Region

#Region "Session Control"

    ''' <summary>
    ''' Estimate runs leave all state untouched; real runs defer non-forced commits and call the
    ''' file system's StartSync.
    ''' </summary>
    Public Overrides Sub BeginSynchronisation(estimateOnly As Boolean)
      If Not estimateOnly Then
        Me.isSynchronisationStarted = True
        iPod.FileSystem.StartSync()
      End If
    End Sub

    ''' <summary>
    ''' Always clears the flag and does a full commit, even after an estimate-only run, saving
    ''' everything deferred during the session.
    ''' </summary>
    Public Overrides Sub EndSynchronisation(estimateOnly As Boolean)
      Me.isSynchronisationStarted = False
      ExecuteCommitChangesToIpod() ' commit changes to ipod
    End Sub

#End Region

#Region "Cache Media Files"

    Public Overrides Function OpenReadStream(url As Url, options As System.IO.FileOptions) As System.IO.Stream
      ' Reads always use shared read access and sequential scan, whatever options are passed.
      Return Win32.NativeIO.File.OpenReadStream(url, FileShare.Read, FileOptions.SequentialScan, False)
    End Function

    Public Overrides Function OpenReadWriteStream(url As Url) As Stream
      ' Opens an existing file for reading and writing with no sharing and a 4096-byte buffer.
      Return Win32.NativeIO.File.OpenWriteStream(url, FileMode.Open, FileAccess.ReadWrite, FileShare.None, 4096, False)
    End Function

    Public Overrides Function OpenWriteStream(file As MediaFile, mode As FileMode, bufferSize As Integer) As Stream
      Return Win32.NativeIO.File.OpenWriteStream(file.Url, mode, FileAccess.Write, FileShare.None, bufferSize, False)
    End Function

    Public Overrides Function OpenWriteStream(url As Url, mode As FileMode, bufferSize As Integer) As Stream
      Return Win32.NativeIO.File.OpenWriteStream(url, mode, FileAccess.Write, FileShare.None, bufferSize, False)
    End Function

    ''' <summary>
    ''' The cache members delegate to LoadedCache, keyed by the same device Url the read methods
    ''' build.
    ''' </summary>
    Public Overrides Function IsCached(url As Url) As Boolean
      Return Me.LoadedCache.IsCached(url)
    End Function

    Public Overrides Sub UpdateCache(file As MediaFile)
      Me.LoadedCache.UpdateCache(file)
    End Sub

    Public Overrides Sub RemoveFromCache(file As MediaFile)
      Me.LoadedCache.RemoveFromCache(file.Url)
    End Sub


#End Region

  End Class
End Namespace
