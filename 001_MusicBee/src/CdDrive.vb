' Exposes an optical drive as a sync device with two modes, picked by RefreshDiscState and read by
' almost every file method through State. When the disc has a usable file system, browsing and
' file access go to a DriveMediaSource. Otherwise each audio track is shown as a synthetic
' TrackNN.cda item and ripped to a WAV file through the DiscApi.CdRom layer. A rip in
' ReadTracksCore writes the WAV, and in secure mode reads the disc a second time to compare it
' with the file. It then rereads suspect sectors through a raw DriveHandle and patches the WAV
' once enough rereads agree byte for byte. The tail and session fields carry offset-shifted bytes
' from one call to the next when consecutive tracks are ripped with the same session value.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security

Partial Friend NotInheritable Class CdDrive
    Inherits SyncDevice

    ''' <summary>
    ''' TrackStarted, Progress and TrackCompleted fire during the writing pass. The three Verify
    ''' events fire only in the second pass, which runs when SecureRead is set. The correction
    ''' events and SectorLost fire only when suspect sectors were recorded.
    ''' </summary>
    Public Event TrackStarted As TrackStartedHandler
    Public Event Progress As ProgressHandler
    Public Event TrackCompleted As TrackCompletedHandler
    Public Event VerifyTrackStarted As VerifyTrackStartedHandler
    Public Event VerifyProgress As VerifyProgressHandler
    Public Event VerifyTrackCompleted As VerifyTrackCompletedHandler
    Public Event CorrectionStarted As CorrectionStartedHandler
    Public Event SectorLost As SectorLostHandler
    Public Event CorrectionCompleted As CorrectionCompletedHandler
    ''' <summary>
    ''' Shared, so one subscription hears every drive instance; the drive is passed as the first
    ''' argument. It is raised from GetItems only when the synthetic track list is rebuilt.
    ''' </summary>
    Public Shared Event TracksLoaded As TracksLoadedHandler

    ''' <summary>
    ''' Stays -1 when no DiscApi drive reports this letter; every DiscApi.CdRom call then receives
    ''' -1 as its drive index.
    ''' </summary>
    Public DriveIndex As Integer = -1
    Public DriveLetter As Char
    ''' <summary>
    ''' Integer.MinValue is the "no offset" marker, and both ReadTracksCore and WriteCorrectedSector
    ''' treat it as 0. The value counts stereo samples and is multiplied by 4 to get bytes, so 6
    ''' means 24 bytes.
    ''' </summary>
    Public ReadOffset As Integer = Integer.MinValue
    Public IsDataTrack As Boolean = False
    ''' <summary>
    ''' Set in the constructor from the drive's cache size times 1024. RereadSuspectSectors keeps
    ''' reading until it has read twice this many bytes, so a value of 0 makes that method read
    ''' nothing.
    ''' </summary>
    Public ScanDepth As Integer
    Public HasPreEmphasis As Boolean = False
    Public State As DriveState
    ''' <summary>
    ''' Holds the drive's MaxSpeed value rather than a track number. It is the default read speed in
    ''' ReadTracksCore and the speed restored after correction.
    ''' </summary>
    Public LastTrackNumber As Integer
    ''' <summary>
    ''' Applied only when it is positive and below LastTrackNumber; otherwise the rip asks DiscApi
    ''' for speed -1.
    ''' </summary>
    Public ReadLimit As Integer
    Public IsRecovering As Boolean
    ''' <summary>
    ''' Turns on the verify pass. Together with UseReadCache it also requests C2 data from the
    ''' stream, which switches ReadBlock into block-parsing mode and rescales the expected WAV
    ''' length.
    ''' </summary>
    Public SecureRead As Boolean
    Public IsSearching As Boolean
    Public IsLoaded As Boolean
    Public UseReadCache As Boolean
    Public DiscTitle As String
    ''' <summary>
    ''' Track list built by GetItems and reused while GetDiscTitle returns the same non-empty id.
    ''' Both fields are read and written only under _trackLock.
    ''' </summary>
    Private _cachedTracks As List(Of MediaFile)
    Private _cachedDiscId As String
    Private ReadOnly _trackLock As New Object()
    Private ReadOnly _drive As DriveInfo
    Private ReadOnly _fileSource As DriveMediaSource
    ''' <summary>
    ''' Staging buffer for ReadBlock in C2 mode. The position and length are reset whenever the
    ''' stream moves to another track, so no bytes from the previous track are handed out. The
    ''' buffer is dropped in ReadTracksCore's Finally.
    ''' </summary>
    Private _c2Buffer() As Byte
    Private _c2BufferPos As Integer = 0
    Private _c2BufferLength As Integer = 0
    ''' <summary>
    ''' _lastRipSession stores the endingTrack argument of the last rip, and _lastRipTrack the last
    ''' track ripped. With a negative offset, a following call for track _lastRipTrack + 1 with the
    ''' same session value starts with _ripTail instead of zeros.
    ''' </summary>
    Private _lastRipSession As Integer
    Private _lastRipTrack As Integer
    Private _ripTail() As Byte
    ''' <summary>
    ''' Verify-pass counterparts of the rip carry-over fields, used to compare the start of a track
    ''' against the tail read at the end of the previous verify.
    ''' </summary>
    Private _lastVerifySession As Integer
    Private _lastVerifyTrack As Integer
    Private _verifyTail() As Byte
    ''' <summary>
    ''' Speed-measurement accumulators shared by the rip and verify loops. They are reset only when
    ''' a rip starts with a session value different from _lastRipSession, so consecutive calls in
    ''' one session keep averaging.
    ''' </summary>
    Private _statCounter As Integer
    Private _statTicks As Long
    Private _statBytes As Integer
    Private _statSamples As Integer
    ''' <summary>
    ''' Running mean of speed samples. _statSamples is capped at 10, so once it is saturated each
    ''' new sample weighs 1/11: an average of 8 with a new sample of 19 gives (8×10+19)/11 = 9.
    ''' </summary>
    Private _averageSpeed As Double
    Private _lastSpeed As Double

#Region "Constructors"

    ''' <summary>
    ''' Sets the base-class fields for a read-only, non-writable device whose id and root start as
    ''' the drive root. It then looks up DiscApi hardware details and finally classifies the disc.
    ''' </summary>
    Public Sub New(ByVal drive As DriveInfo)
        _drive = drive
        _fileSource = New DriveMediaSource(drive)
        _deviceKind = DeviceKind.None
        _nameFilter = Nothing
        _isWritable = False
        _verifyCopies = True
        _preserveFolders = False
        _autoRefresh = False
        _ignoreErrors = False
        _allowDuplicates = False
        _resumePartial = True
        _showProgress = False
        _refreshAfterSync = False
        _isCancelled = False
        _queuedWork = 4096
        _pendingWork = 0
        _deviceId = drive.RootDirectory.FullName
        _rootPath = drive.RootDirectory.FullName
        _rootFolder = New FolderPath(_rootPath)
        _targetFolder = New FolderPath(drive.RootDirectory.FullName)
        DriveLetter = Char.ToUpper(drive.RootDirectory.FullName.Chars(0))
        ' Tries DiscApi indexes 0 to 255 until GetInfo returns Nothing. The first index whose
        ' letter matches this drive wins and ends the loop.
        Try
            Dim index = 0
            While (index <= Byte.MaxValue)
                Dim vol_info = DiscApi.CdRom.GetInfo(index)
                If vol_info Is Nothing Then Exit While

                If (Char.ToUpper(vol_info.GetLetter()) = DriveLetter) Then
                    DriveIndex = index

                    ' Replaces the root path with the vendor string, so GetDisplayName shows
                    ' "vendor - product" once a match is found.
                    _rootPath = vol_info.GetVendor()
                    _manufacturer = vol_info.GetProduct()
                    DiscTitle = _manufacturer

                    ' Strip everything beyond the first whitespace.
                    Dim ws_index = DiscTitle.IndexOf(" "c)
                    ' For example, a product string "DVD RW AD" leaves DiscTitle as "DVD". A
                    ' string with no space is kept whole.
                    If ws_index <> -1 Then DiscTitle = DiscTitle.Substring(0, ws_index)

                    _revision = vol_info.GetRevision()

                    ' The same index is queried again for the track and capability fields. If it
                    ' returns Nothing, the loop ends with only the vendor, product and revision
                    ' filled in.
                    Dim volume = DiscApi.CdRom.GetInfo(index)
                    If volume Is Nothing Then Exit While

                    IsDataTrack = ((volume.ReadWriteFlags And DiscApi.CdRom.TrackFlag.ReadCdda) = DiscApi.CdRom.TrackFlag.ReadCdda)
                    HasPreEmphasis = volume.HasCdText

                    ' The bound keeps the multiplication inside Integer range: 2097151×1024 =
                    ' 2147482624 fits, while 2097152×1024 would reach 2^31. Larger caches leave
                    ' ScanDepth at 0.
                    If (volume.CacheSize < 2097151) Then ScanDepth = volume.CacheSize * 1024

                    LastTrackNumber = volume.MaxSpeed

                    Exit While
                End If

                index += 1
            End While
        Catch ex As Exception
            ' Any failure during the lookup is only logged. The drive keeps its defaults,
            ' including DriveIndex -1, and RefreshDiscState still runs.
            ErrorLog.WriteExceptionToLog(ex)
        End Try

        RefreshDiscState()
    End Sub

#End Region ' Constructors

    ''' <summary>
    ''' Starts from audio-CD mode and switches to file-system mode only when the device is ready and
    ''' the disc is not a CDFS volume on which some track has a known audio length. A CDFS disc with
    ''' at least one such track returns early in audio mode, and any exception is swallowed, which
    ''' also leaves audio mode.
    ''' </summary>
    Public Sub RefreshDiscState()
        _connectionKind = FolderKind.AudioCd
        _hasFileSystem = False
        State = DriveState.AudioCd
        Try
            If IsDeviceReady() Then
                ' The DiscApi hold is released before the file-system probe. The Finally releases
                ' it again on every exit path, including the early Return.
                DiscApi.CdRom.Release(DriveIndex)
                If String.Compare(_drive.DriveFormat, "CDFS", StringComparison.OrdinalIgnoreCase) = 0 Then
                    For index = 0 To (GetTrackCount() - 1)
                        If IsTrackPresent(index) Then Return
                    Next index
                End If
                _connectionKind = FolderKind.Files
                _hasFileSystem = True
                State = DriveState.FileSystem
            End If
        Catch
        Finally
            DiscApi.CdRom.Release(DriveIndex)
        End Try
    End Sub

    ''' <summary>
    ''' Both setters change DiscApi-wide configuration, not just this drive.
    ''' </summary>
    Public Shared Sub SetCacheSize(ByVal value As Integer)
        DiscApi.SetConfig(DiscApi.SettingKey.CdCacheSize, value)
    End Sub

    Public Shared Sub SetVerboseLogging(ByVal value As Boolean)
        DiscApi.SetConfig(DiscApi.SettingKey.CdVerboseLogging, value)
    End Sub

    ''' <summary>
    ''' Opens the drive door and always reports that sync should be skipped.
    ''' </summary>
    Public Overrides Function ShouldSkipSync() As Boolean
        DiscApi.CdRom.Door(DriveIndex, DiscApi.CdRom.DriveCommand.Open)
        Return True
    End Function

    ''' <summary>
    ''' A missing DriveInfo means not ready. If DriveInfo.IsReady throws, DiscApi's own readiness
    ''' check answers instead.
    ''' </summary>
    Public Overrides Function IsDeviceReady() As Boolean
        If _drive Is Nothing Then Return False
        Try
            Return _drive.IsReady
        Catch
            Return DiscApi.CdRom.IsReady(DriveIndex)
        End Try
    End Function

    ''' <summary>
    ''' The shell folder icon is used only when the shared drive icon is missing. If that lookup
    ''' throws, the missing shared icon, Nothing, is returned.
    ''' </summary>
    Protected Overrides Function GetIcon() As Bitmap
        If IconResources.CdDriveIcon Is Nothing Then
            Try
                Return FileServices.GetFolderIcon(_targetFolder, False)
            Catch
            End Try
        End If

        Return IconResources.CdDriveIcon
    End Function

    Public Overrides Function GetFreeSpace() As ULong
        ' A pressed disc offers nothing to write to, so free space is reported as zero.
        Return 0UL
    End Function

#Region "Public && Overriden Methods"
    Public Function GetDisplayName() As String
        ' Shows vendor and product after a successful constructor lookup. Without a match, the
        ' first part is still the drive root path.
        Return _rootPath & " - " & _manufacturer
    End Function

    Public Overrides Function ToString() As String
        ' Renders, for example, "E: [Vendor - Product]".
        Return DriveLetter & ": [" & GetDisplayName() & "]"
    End Function
#End Region ' Public && Overriden Methods

#Region "File System Access/Modification Methods"

    Public Overrides Function IsFolderUsable(ByVal folder As FolderPath) As Boolean
        ' Both checks go to the DriveMediaSource regardless of State.
        Return _fileSource.IsDeviceReady() AndAlso
               _fileSource.IsFolderUsable(folder)
    End Function

    ''' <summary>
    ''' Audio discs have no folders, so an empty list comes back in audio mode or when the medium is
    ''' not ready.
    ''' </summary>
    Public Overrides Function GetSubFolders(ByVal folder As FolderPath) As List(Of FolderPath)
        If State <> DriveState.FileSystem OrElse
           (Not _fileSource.IsDeviceReady()) Then
            Return New List(Of FolderPath)()
        End If

        Return _fileSource.GetSubFolders(folder)
    End Function

    ''' <summary>
    ''' In audio mode one MediaFile is built per TOC entry and cached by disc id under _trackLock.
    ''' An empty id never matches the cache, so every call rebuilds and raises TracksLoaded. In
    ''' file-system mode the DriveMediaSource answers.
    ''' </summary>
    Public Overrides Function GetItems(ByVal folder As FolderPath, ByVal kind As MediaKind,
            ByVal search As FileServices.SearchOption) As List(Of MediaFile)

        If State <> DriveState.FileSystem Then
            SyncLock _trackLock
                Dim current_cddb = GetDiscTitle()
                If current_cddb.Length = 0 OrElse
                   String.Compare(current_cddb, _cachedDiscId, StringComparison.OrdinalIgnoreCase) <> 0 Then
                    Dim files As New List(Of MediaFile)()

                    For index = 0 To (GetTrackCount() - 1)
                        Dim f = New MediaFile
                        ' Index 0 becomes Track01.cda and index 9 becomes Track10.cda. CreateItem
                        ' and GetFileStamp read the number back from the characters after the
                        ' first five.
                        f.Path = TempFiles.ResolveFile(_targetFolder, "Track" & CStr((index + 1)).PadLeft(2, "0"c) & ".cda")
                        f.Duration = GetTrackDuration(index)
                        f.SetSampleRate(44100)
                        f.ChannelMode = ChannelMode.Stereo
                        ' 1411 follows from 44100 samples per second × 16 bits × 2 channels =
                        ' 1411200 bits per second.
                        f.Bitrate = New Bitrate(BitrateKind.Constant, CShort(1411))

                        Dim tr = f
                        ' Size = milliseconds × 44100 samples × 4 bytes per stereo sample ÷ 1000,
                        ' so 1000 ms gives 176400 bytes. The Long literals keep the product from
                        ' overflowing.
                        tr.SetFileSizeValue((tr.Duration.Milliseconds * 44100L * 4L) \ 1000L)

                        tr.SetTagValue(MusicBee.Media.TagCode.TrackNumber, (index + 1).ToString())
                        tr.SetTagValue(MusicBee.Media.TagCode.Title, "Track " & (index + 1).ToString("00"))

                        ' A track whose length query returned -1 gets a zero duration and is
                        ' marked NotLoaded.
                        If tr.Duration.Milliseconds = 0 Then tr.LoadState = LoadState.NotLoaded

                        files.Add(tr)
                    Next index

                    _cachedDiscId = current_cddb
                    _cachedTracks = files

                    ' Raised inside the lock and only on a rebuild, with a copy of the list as an
                    ' array.
                    RaiseEvent TracksLoaded(Me, files.ToArray())
                End If

                ' Every caller receives the same cached list instance until the disc id changes.
                Return _cachedTracks
            End SyncLock
        Else
            ' On file-system discs item enumeration is passed straight to the DriveMediaSource.
            Return _fileSource.GetItems(folder, kind, search)
        End If
    End Function

    Public Overrides Function GetPlaylists(ByVal folder As FolderPath) As List(Of PlaylistFile)
        If (State <> DriveState.FileSystem) OrElse
           (Not _fileSource.IsDeviceReady()) Then
            ' Playlists exist only on file-system discs; audio mode or an unready medium yields an
            ' empty list.
            Return New List(Of PlaylistFile)()
        End If

        Return _fileSource.GetPlaylists(folder)
    End Function

    Public Overrides Function GetChildItems(ByVal file As FilePath2) As List(Of MediaFile)
        Return _fileSource.GetChildItems(file)
    End Function

    Public Overrides Function CanRemoveFile(ByVal file As FilePath2) As Boolean
        ' Defers to the general file service's existence check for the given path.
        Return FileServices.FileServices.FileService.FileExists(file)
    End Function

    Public Overrides Function IsReadOnlyFile(ByVal file As FilePath2) As Boolean
        ' Every file on an optical disc is reported read-only.
        Return True
    End Function

    ''' <summary>
    ''' In audio mode only names ending in .cda get a length and the real file's attributes and
    ''' times; any other name gets an empty FileStamp.
    ''' </summary>
    Public Overrides Function GetFileStamp(ByVal file As FilePath2) As FileStamp
        If (State <> DriveState.FileSystem) Then
            Dim info As New FileStamp()

            If file.GetRaw().EndsWith(".cda", StringComparison.OrdinalIgnoreCase) Then
                ' Parse the track number from the file name
                Dim trackNumber As Integer
                ' Expects the "TrackNN" form: Substring(5) drops the first five characters, so
                ' "Track07" gives 7, which becomes TOC index 6. Names of fewer than five
                ' characters make Substring throw.
                If Integer.TryParse(file.GetNameWithoutExtension().Substring(5), trackNumber) Then
                    Dim length = DiscApi.CdRom.GetTrackLength(DriveIndex, (trackNumber - 1))
                    ' A -1 length from DiscApi is stored as 0, and the DiscApi hold is released
                    ' right after the query.
                    info.Length = If((length = -1), 0, length)
                    DiscApi.CdRom.Release(DriveIndex)
                End If

                Dim fileInfo = FileServices.FileServices.FileService.GetFileStamp(file)
                info.Attributes = fileInfo.Attributes
                info.Modified = fileInfo.Modified
                info.Created = fileInfo.Created
            End If

            Return info
        End If

        Return _fileSource.GetFileStamp(file)
    End Function

    Public Overrides Function GetLastModified(ByVal file As FilePath2) As Date
        ' Read straight from the general file service, whatever the disc mode.
        Return FileServices.FileServices.FileService.GetLastWriteTime(file)
    End Function

    Public Overrides Function GetExistingItem(ByVal file As FilePath2) As MediaFile
        ' Builds a fresh MediaFile for the path each call; nothing is looked up from the GetItems
        ' cache.
        Return New MediaFile(file)
    End Function

    Public Overrides Function GetArtwork(ByVal file As FilePath2) As List(Of PictureInfo)
        ' Artwork is read with the tag reader from the given path.
        Return TagReader.GetPictures(file)
    End Function

    Public Overrides Function ListFiles(ByVal file As FilePath2) As List(Of FilePath2)
        Return _fileSource.ListFiles(file)
    End Function

    Public Overrides Function GetFileInfo(ByVal file As FilePath2) As ByteBuffer
        Return _fileSource.GetFileInfo(file)
    End Function

    ''' <summary>
    ''' In audio mode the target gets a .wav extension and the track is ripped before a playback
    ''' clone pointing at the WAV is returned. Integer.MaxValue is passed as the session value, so
    ''' consecutive CreateItem calls share a session and negative-offset tails carry from one track
    ''' to the next.
    ''' </summary>
    Public Overrides Function CreateItem(ByVal selection As TrackSelection, ByVal track As MediaFile, ByVal file_location As FilePath2,
            ByVal convertToLossless As Boolean, Optional ByVal pictures As List(Of PictureInfo) = Nothing) As MediaFile
        If State <> DriveState.FileSystem Then
            file_location.SetExtension(".wav")
            Dim cd_track As Integer
            ' A name whose characters after "Track" do not parse raises FileNotFoundException
            ' carrying the original path.
            If (Not Integer.TryParse(track.Path.GetNameWithoutExtension().ToString().Substring(5), cd_track)) Then Throw New FileNotFoundException(CStr(track.Path))

            ReadTrack(Integer.MaxValue, cd_track - 1, file_location)
            Return track.CloneForPlayback(file_location, False)
        Else
            ' Pictures are not passed on to the file-system source.
            Return _fileSource.CreateItem(selection, track, file_location, convertToLossless, Nothing)
        End If
    End Function

    Public Overrides Function OpenFileStream(ByVal location As FilePath2, ByVal options As FileOptions) As Stream
        ' Streams are opened by the DriveMediaSource in both modes.
        Return _fileSource.OpenFileStream(location, options)
    End Function

    Public Overrides Function DirectoryExists(ByVal file As FilePath2) As Boolean
        ' Always False, in both modes.
        Return False
    End Function

    ''' <summary>
    ''' BeginItem and EndItem need no per-item work on this device.
    ''' </summary>
    Public Overrides Sub BeginItem(ByVal track As MediaFile)
    End Sub

    Public Overrides Sub EndItem(ByVal track As MediaFile)
    End Sub

#End Region ' File System Access/Modification Methods

#Region "Disc Query Methods"

    Public Function GetTrackCount() As Integer
        ' The count includes tracks whose length query fails; callers test each index with
        ' IsTrackPresent or check for -1 lengths.
        Return DiscApi.CdRom.GetTrackCount(DriveIndex)
    End Function

    Public Function IsTrackPresent(ByVal trackNum As Integer) As Boolean
        ' A length of -1 marks a track with no audio length. GetCueSheet records such tracks as
        ' data, and RefreshDiscState ignores them.
        Return DiscApi.CdRom.GetTrackLength(DriveIndex, trackNum) <> -1
    End Function

    ''' <summary>
    ''' Releases the DiscApi hold, then tries to open a raw handle. The DriveHandle constructor
    ''' throws when CreateFile fails, so success comes down to construction; IsOpen always returns
    ''' True.
    ''' </summary>
    Public Function TryOpenDevice() As Boolean
        DiscApi.CdRom.Release(DriveIndex)

        Try
            Using handle As New DriveHandle(DriveLetter)
                Return handle.IsOpen()
            End Using
        Catch
            Return False
        End Try
    End Function

    Public Function GetTrackSectors(ByVal trackIndex As Integer) As Integer
        Dim offset = DiscApi.CdRom.GetTrackLength(DriveIndex, trackIndex)
        ' Returns the byte length from GetTrackLength, with -1 and 0 both mapped to 0.
        Return If(offset <= 0, 0, offset)
    End Function

    Public Function GetTrackDuration(ByVal index As Integer) As Duration
        Dim length = DiscApi.CdRom.GetTrackLength(DriveIndex, index)
        ' Byte length ÷ 176400 bytes per second × 1000 gives milliseconds. For example, 52920000
        ' bytes gives 300000 ms, five minutes.
        Return If(length = -1, CType(0, Duration), New Duration(length * 1000L \ 176400L))
    End Function

    Public Function GetTrackFrameCount(ByVal index As Integer) As Integer
        Dim position = DiscApi.CdRom.GetTrackPosition(DriveIndex, index)
        ' Byte position ÷ 4 gives samples, rounded up to whole 588-sample sectors. For example,
        ' 352800 bytes gives 88200 samples and (88200+587)\588 = 150 sectors.
        Return If(position = -1, 0, (position \ 4 + 587) \ 588)
    End Function

    ''' <summary>
    ''' Builds a cue sheet holding a disc id, one TrackRange per TOC entry with start and length in
    ''' sectors, and a final offset. Tracks are laid end to end starting at the first track's sector
    ''' position minus 150.
    ''' </summary>
    Public Function GetCueSheet() As CueSheet
        Dim q2 = New CueSheet()
        Dim cddb As String = GetDiscTitle()
        If Not String.IsNullOrEmpty(cddb) Then
            Dim pidx As Integer = cddb.IndexOf("+"c)
            If (pidx <> -1) Then
                ' GetDiscTitle has already turned spaces into '+', so the id is the first
                ' space-separated token: "A+B+C" yields "A".
                q2.DiscId = cddb.Substring(0, pidx)
            End If
        End If

        Dim trackCount As Integer = GetTrackCount()
        Dim sz As String = CStr(DiscApi.CdRom.GetID(DriveIndex, DiscApi.CdRom.TextKind.Cddb2))
        Dim trackLengths() As String
        ' The Cddb2 text is split on spaces; entry trackn + 1 is read as the sector mark that ends
        ' a data track.
        If String.IsNullOrEmpty(sz) Then trackLengths = New String() {} Else trackLengths = sz.Split(" "c)

        ' sum keeps the raw, possibly negative, start for the final offset, while offs is clamped
        ' at 0 for laying out the tracks.
        Dim sum = (GetTrackFrameCount(0) - 150)
        Dim sumo = 0

        Dim offs = sum
        If offs < 0 Then offs = 0

        For trackn = 0 To (trackCount - 1)
            Dim q3 As New TrackRange()
            q3.Start = offs

            Dim td_len = 0
            If Not IsTrackPresent(trackn) Then
                q3.Codec = TrackKind.Data
                If trackn + 1 < trackLengths.Length Then
                    Dim secMark As Integer
                    ' Data-track bytes = (mark − 150 − offs) sectors × 588 × 4. A mark of 20150
                    ' with offs 15000 gives 5000 sectors, 11760000 bytes. Without a usable mark
                    ' the length stays 0.
                    If Integer.TryParse(trackLengths(trackn + 1), secMark) Then td_len = ((secMark - 150 - offs) * 588 * 4)
                End If
            Else
                q3.Codec = TrackKind.Audio
                q3.Position = trackn + 1
                td_len = DiscApi.CdRom.GetTrackLength(DriveIndex, trackn)
            End If
            ' Converts bytes to whole sectors, rounding up, as in GetTrackFrameCount.
            q3.Length = (td_len \ 4 + 587) \ 588
            sumo += td_len

            offs += q3.Length
            q2.Tracks.Add(q3)
        Next

        ' Total bytes are rounded to sectors once, not per track, so this can differ from the sum
        ' of the track lengths by the per-track rounding.
        q2.SetOffset(sum + ((sumo \ 4 + 587) \ 588))

        Return q2
    End Function

    ''' <summary>
    ''' Parses DiscApi CD-Text lines of the form KEY=value. Keys ending in 0 fill album fields,
    ''' other numeric suffixes fill per-track entries, and lines without '=' are ignored. Nothing
    ''' comes back when DiscApi returns no text.
    ''' </summary>
    Public Function ReadCdText() As TrackEntry2
        Dim rt() As String
        rt = DiscApi.CdRom.GetCdText(DriveIndex)
        If rt Is Nothing Then Return Nothing
        Dim info As New TrackEntry2()

        For Each line As String In rt
            Dim i As Integer = line.IndexOf("="c)
            If (Not (i = -1)) Then
                Dim k As String
                Dim v As String
                k = line.Substring(0, i).TrimEnd()
                v = line.Substring(i + 1).TrimStart()
                If String.Compare(k, "TITLE0", StringComparison.OrdinalIgnoreCase) = 0 Then
                    ' The placeholder strings become empty, so they never reach the tags.
                    info.Title = If(v = "Unknown Album", "", v)
                ElseIf String.Compare(k, "PERFORMER0", StringComparison.OrdinalIgnoreCase) = 0 Then
                    info.Artist = If(v = "Unknown Artist", "", v)
                ElseIf String.Compare(k, "COMPOSER0", StringComparison.OrdinalIgnoreCase) = 0 Then
                    info.Composer = If(v = "Unknown Composer", "", v)
                ElseIf String.Compare(k, "GENRE0", StringComparison.OrdinalIgnoreCase) = 0 Then
                    ' The album genre is stored in the Comment field.
                    info.Comment = v
                Else
                    ' Walks back over trailing digits but never past index 0. "TITLE12" gives
                    ' cbound 5, suffix "12" and prefix "TITLE". A key without trailing digits
                    ' yields an empty suffix that fails to parse, so the line is dropped.
                    Dim cbound As Integer = k.Length - 1
                    Do While cbound > 0 AndAlso Char.IsDigit(k.Chars(cbound))
                        cbound -= 1
                    Loop
                    cbound += 1

                    Dim trackNumber As Integer
                    ' Suffix 0 is rejected, so album keys not matched above, such as MESSAGE0, are
                    ' discarded.
                    If (Integer.TryParse(k.Substring(cbound), trackNumber)) AndAlso (trackNumber > 0) Then
                        Dim e As TrackEntry = Nothing
                        ' Linear search, so entries appear in first-seen order with one entry per
                        ' track number; later lines for the same track update that entry.
                        For idx = 0 To (info.Entries.Count - 1)
                            If info.Entries.Item(idx).TrackNumber = trackNumber Then
                                e = info.Entries.Item(idx)
                                Exit For
                            End If
                        Next
                        If e Is Nothing Then
                            e = New TrackEntry()
                            info.Entries.Add(e)
                            e.TrackNumber = trackNumber
                        End If

                        k = k.Substring(0, cbound)
                        If String.Compare(k, "TITLE", StringComparison.OrdinalIgnoreCase) = 0 Then
                            e.Title = v
                        ElseIf String.Compare(k, "PERFORMER", StringComparison.OrdinalIgnoreCase) = 0 Then
                            e.Artist = v
                        ElseIf String.Compare(k, "COMPOSER", StringComparison.OrdinalIgnoreCase) = 0 Then
                            e.SetTagValue(MusicBee.Media.TagCode.Composer, v)
                        ElseIf String.Compare(k, "SONGWRITER", StringComparison.OrdinalIgnoreCase) = 0 Then
                            e.SetTagValue(MusicBee.Media.TagCode.Lyricist, v)
                        ElseIf String.Compare(k, "GENRE", StringComparison.OrdinalIgnoreCase) = 0 Then
                            e.SetTagValue(MusicBee.Media.TagCode.Genre, v)
                        ElseIf String.Compare(k, "MESSAGE", StringComparison.OrdinalIgnoreCase) = 0 Then
                            e.SetTagValue(MusicBee.Media.TagCode.Comment, v)
                        End If
                    End If
                End If
            End If
        Next line

        Return info
    End Function

    Public Function GetReadSpeed() As Single
        ' Current drive speed as reported by DiscApi.
        Return DiscApi.CdRom.GetSpeed(DriveIndex)
    End Function

#End Region ' Disc Query Methods

#Region "Methods: Read"

    ''' <summary>
    ''' endingTrack is never used as a track bound. It is only a session key compared with the last
    ''' rip and verify sessions to decide whether offset tails and speed statistics carry over.
    ''' </summary>
    Public Function ReadTrack(ByVal endingTrack As Integer, ByVal startingTrack As Integer,
                              ByVal file_target_location As FilePath2) As List(Of IntRange)
        ' The single track is wrapped in a one-element array so one core routine serves both entry
        ' points.
        Return ReadTracksCore(endingTrack, New Integer() {startingTrack}, file_target_location)
    End Function

    Public Function ReadTracks(ByVal endingTrack As Integer, ByVal startingTracks As List(Of Integer),
                               ByVal file_target_location As FilePath2) As List(Of IntRange)
        Return ReadTracksCore(endingTrack, startingTracks, file_target_location)
    End Function

    ''' <summary>
    ''' Three phases. First it writes a 44-byte WAV header and the audio of each requested track. In
    ''' secure mode it then rereads the disc and compares it with the file, recording suspect
    ''' sectors. Finally it rereads those sectors through a raw handle and patches agreed-on data
    ''' into the WAV. The returned ranges describe tracks left with unresolved sectors and stay
    ''' empty in non-secure mode.
    ''' </summary>
    Private Function ReadTracksCore(ByVal endingTrack As Integer, ByVal startingTracks As IList(Of Integer),
                                    ByVal file_target_location As FilePath2) As List(Of IntRange)
        Dim readSpeed As Integer
        ' A positive limit below the drive maximum is applied; otherwise DiscApi receives -1 for
        ' its default speed.
        If ReadLimit > 0 AndAlso ReadLimit < LastTrackNumber Then
            readSpeed = ReadLimit
            DiscApi.CdRom.SetSpeed(DriveIndex, readSpeed)
        Else
            readSpeed = LastTrackNumber
            DiscApi.CdRom.SetSpeed(DriveIndex, -1)
        End If

        Dim flags As DiscApi.OpenFlags = DiscApi.OpenFlags.Decode
        ' Uses the same condition that puts ReadBlock into C2 block mode and rescales totalLength
        ' below; the three places must stay in step.
        If SecureRead AndAlso UseReadCache Then flags = flags Or DiscApi.OpenFlags.C2Errors

        ' The stream is opened on the first requested track, and later tracks are selected with
        ' StreamSetTrack. A handle of 0 means the open failed.
        Dim device As Integer = DiscApi.CdRom.StreamCreate(DriveIndex, startingTracks.Item(0), flags)
        If (device = 0) Then
            Throw New AnalysisError("Unable to open CD track")
        End If

        Dim pregap_offset As Integer
        ' Offset in samples, times 4 for bytes. A negative offset delays the audio by padding or
        ' carrying a tail; a positive one skips leading bytes and borrows from the next track.
        If ReadOffset = Integer.MinValue Then pregap_offset = 0 Else pregap_offset = ReadOffset

        Dim maxTrack As Integer = GetTrackCount()
        ' Byte position of every audio track, laid end to end from leadIn. Tracks with a -1 length
        ' stay 0 and add nothing, and lastTrack ends up as the last audio track's index.
        Dim trackStart(maxTrack - 1) As Integer

        Dim lastTrack As Integer = 0
        ' Subtracts 352800 bytes, twice the 176400 per second used in GetTrackDuration, and clamps
        ' at 0: a position of 400000 gives leadIn 47200.
        Dim leadIn As Integer = DiscApi.CdRom.GetTrackPosition(DriveIndex, 0) - 352800
        If (leadIn < 0) Then leadIn = 0
        Dim position As Integer = leadIn

        For track As Integer = 0 To maxTrack - 1
            Dim len As Integer = DiscApi.CdRom.GetTrackLength(DriveIndex, track)
            If (len <> -1) Then
                lastTrack = track
                trackStart(track) = position
                position += len
            End If
        Next track

        Dim multisource As Boolean = (startingTracks.Count > 1)
        Dim result As New List(Of IntRange)
        Dim errorSectors As New Dictionary(Of Integer, SectorRecord)
        Dim failedTracks As New List(Of Integer)
        ' 26 sectors of 588 samples × 4 bytes = 61152 bytes, the same size RereadSuspectSectors
        ' later requests for a 26-sector raw read.
        Dim buffer(0 To (588 * 4 * 26) - 1) As Byte
        ' Speed statistics restart only when the session value changes.
        If (endingTrack <> _lastRipSession) Then
            _statCounter = 0
            _statTicks = 0
            _statBytes = 0
            _statSamples = 0
            _averageSpeed = 0
            _lastSpeed = 0
        End If

        Dim total_bytes_read As Integer = 0
        Try
            ' FileMode.Create truncates any existing file at the target.
            Using fs As FileStream = FileServices.FileServices.FileService.OpenFile(file_target_location, FileMode.Create, FileAccess.Write,
                    FileShare.None, 65536, False)

                Dim totalLength As Long
                ' For a multi-track rip the size is the end position of the last audio track,
                ' leadIn included. For one track it is the stream length: in C2 mode each
                ' 2648-byte block holds 2352 audio bytes, so 2648000 becomes 2352000. On the last
                ' track a positive offset shortens it, because no following track exists to borrow
                ' from.
                If (multisource) Then
                    totalLength = position
                Else
                    totalLength = DiscApi.ChannelGetLength(device, DiscApi.SizeOrigin.Bytes)
                    If (SecureRead AndAlso UseReadCache) Then totalLength = totalLength \ 2648L * 2352L
                    If (ReadOffset > 0 AndAlso startingTracks(0) = lastTrack) Then totalLength -= ReadOffset * 4
                End If

                ' Preallocates header plus audio; the header below takes its sample count from
                ' totalLength ÷ 4.
                fs.SetLength(totalLength + 44L)

                ' Write WAV header
                Dim hdr() As Byte = WavHeader.CreateWavHeader(44100, 2, CInt(totalLength \ 4L), 16)
                fs.Write(hdr, 0, 44)

                ' Writing leadIn zero bytes puts each track at file offset 44 + trackStart,
                ' matching the positions used by the verify and correction phases.
                If (multisource) Then
                    For index As Integer = 0 To (leadIn - 1)
                        fs.WriteByte(0)
                    Next index
                End If

                Dim amount_read As Integer = 0
                For Each currTrack As Integer In startingTracks
                    ' A failed track switch throws; the outer Finally still frees the stream.
                    If Not DiscApi.CdRom.StreamSetTrack(device, currTrack) Then Throw New InvalidOperationException()

                    ' The staging buffer is cleared for each track so C2 blocks never straddle
                    ' tracks.
                    _c2BufferPos = 0
                    _c2BufferLength = 0

                    Dim trackBytes = DiscApi.CdRom.GetTrackLength(DriveIndex, currTrack)

                    ' e4 counts bytes taken from the disc for this track and e5 is how many may be
                    ' written. For offset ≥ 0, e5 is the whole track.
                    Dim e4 As Integer = 0
                    Dim e5 As Integer = trackBytes
                    ' With offset -6, 24 bytes are held back at the end (e5 shrinks) and 24 bytes
                    ' are placed first. They are zeros, unless this call continues the same
                    ' session directly after _lastRipTrack, in which case that track's saved tail
                    ' goes there.
                    If (pregap_offset < 0) Then
                        e5 += pregap_offset * 4
                        If (currTrack = 0) OrElse (endingTrack <> _lastRipSession) OrElse (currTrack <> _lastRipTrack + 1) Then
                            For index As Integer = 1 To pregap_offset * -4
                                fs.WriteByte(0)
                            Next index
                        Else
                            For index As Integer = 0 To (_ripTail.Length - 1)
                                fs.WriteByte(_ripTail(index))
                            Next index
                        End If
                    ElseIf (pregap_offset > 0) Then
                        ' A positive offset reads offset×4 bytes and discards them. They count
                        ' toward e4 but are never written.
                        Dim reader1 As ReadResult = ReadBlock(device, buffer, pregap_offset * 4)
                        total_bytes_read += reader1.Length
                        e4 += reader1.Length
                    End If
                    ' Updated only after the carry-over decision above, which compares against the
                    ' previous value.
                    _lastRipSession = endingTrack
                    RaiseEvent TrackStarted(currTrack)

                    ' Reads full blocks until ReadBlock reports -1, which happens once the channel
                    ' is inactive at the end of the track.
                    While True
                        Dim q20 As Long = Now.Ticks
                        Dim rez = ReadBlock(device, buffer, buffer.Length)
                        If (rez.Length = -1) Then Exit While
                        _statTicks += (Now.Ticks - q20)
                        total_bytes_read += rez.Length
                        _statBytes += rez.Length
                        ' Every tenth block, speed = KB ÷ seconds ÷ 176.4, since ticks are 10^7
                        ' per second. Ten blocks, 611520 bytes, read in 0.5 s give 1194.4 KB/s,
                        ' about 6.77×.
                        If (_statCounter = 9) Then
                            Dim q7 As Double
                            If (_statTicks = 0) Then
                                q7 = 0R
                            Else
                                q7 = _statBytes / 1024.0R / (_statTicks / 10000000.0R) / 176.4R
                            End If

                            _averageSpeed = (_averageSpeed * _statSamples + q7) / (_statSamples + 1)
                            If (_statSamples < 10) Then
                                _statSamples += 1
                            End If
                            _statTicks = 0
                            _statBytes = 0
                            _statCounter = 0
                        Else
                            _statCounter += 1
                        End If

                        amount_read = rez.Length
                        ' Writes only up to e5. The block that crosses the limit is cut, and
                        ' anything read after that is dropped.
                        If (e4 + rez.Length < e5) Then
                            fs.Write(buffer, 0, rez.Length)
                        ElseIf (e5 > e4) Then
                            fs.Write(buffer, 0, e5 - e4)
                        End If
                        e4 += rez.Length

                        ' The counter runs 0 to 9 and resets after 9, so progress fires when it
                        ' reaches 4 or 9, that is twice per ten blocks.
                        If ((_statCounter Mod 5) = 4) Then
                            RaiseEvent Progress(currTrack, CInt(e4 * 100L \ trackBytes), _averageSpeed, total_bytes_read)
                        End If
                    End While

                    ' A positive offset appends offset×4 bytes read from the start of the next
                    ' track, restoring the bytes skipped at the front. On the last track, or if
                    ' the switch fails, nothing is appended.
                    If (pregap_offset > 0) Then
                        If (currTrack < (maxTrack - 1)) Then
                            If (DiscApi.CdRom.StreamSetTrack(device, (currTrack + 1))) Then
                                _c2BufferPos = 0
                                _c2BufferLength = 0
                                amount_read = ReadBlock(device, buffer, pregap_offset * 4).Length
                                If amount_read > 0 Then
                                    total_bytes_read += amount_read
                                    fs.Write(buffer, 0, amount_read)
                                End If
                            End If
                        End If
                    ElseIf (pregap_offset < 0) Then
                        ' Saves the last |offset|×4 bytes read, which are exactly the bytes held
                        ' back by e5. If the final block was shorter than the tail, the missing
                        ' front part comes from the end of the buffer, left there by the previous
                        ' full-size read.
                        _lastRipTrack = currTrack
                        _ripTail = New Byte((pregap_offset * -4) - 1) {}
                        Dim q10 As Integer = 0
                        For q11 As Integer = (amount_read - _ripTail.Length) To amount_read - 1
                            If (q11 >= 0) Then
                                _ripTail(q10) = buffer(q11)
                            Else
                                _ripTail(q10) = buffer((buffer.Length + q11))
                            End If
                            q10 += 1
                        Next q11
                    End If

                    RaiseEvent TrackCompleted(currTrack)
                Next currTrack
            End Using

            ' Without secure mode the rip ends here with an empty range list.
            If Not SecureRead Then Return result

            Dim fileBuffer(0 To (588 * 4 * 26) - 1) As Byte
            ' The verify pass reads the WAV back sequentially, skipping the header and leadIn
            ' padding so file and disc positions line up again.
            Using r As Stream = DeviceRegistry.OpenFile(file_target_location, FileOptions.SequentialScan)
                r.Read(fileBuffer, 0, 44)
                If (multisource) Then
                    For index As Integer = 0 To (leadIn - 1)
                        r.ReadByte()
                    Next index
                End If

                Dim q17 As Integer = 0
                For Each currTrack As Integer In startingTracks
                    If Not DiscApi.CdRom.StreamSetTrack(device, currTrack) Then Throw New InvalidOperationException()
                    _c2BufferPos = 0
                    _c2BufferLength = 0
                    Dim mismatches As Integer = 0
                    Dim c2Errors As Integer = 0

                    Dim trLength As Integer = DiscApi.CdRom.GetTrackLength(DriveIndex, currTrack)

                    Dim utilIndex As Integer = 0
                    Dim trackEnd As Integer = trLength
                    If (pregap_offset < 0) Then
                        trackEnd += pregap_offset * 4
                        ' The prefix written for a negative offset is read back from the file. It
                        ' is compared with the previous verify tail only when the same session
                        ' continues directly after _lastVerifyTrack; otherwise it is skipped. A
                        ' negative position marks sectors just before the track start.
                        Dim e6 As Integer = r.Read(fileBuffer, 0, pregap_offset * -4)
                        If (currTrack > 0) AndAlso (endingTrack = _lastVerifySession) AndAlso (currTrack = (_lastVerifyTrack + 1)) Then
                            mismatches += CompareBuffers(trackStart(currTrack), (pregap_offset * 4), fileBuffer, e6, _verifyTail, _verifyTail.Length, errorSectors)
                        End If
                    ElseIf (pregap_offset > 0) Then
                        ' Mirrors the rip pass: the skipped leading bytes are read from disc but
                        ' have no counterpart in the file.
                        Dim reader2 As ReadResult = ReadBlock(device, buffer, pregap_offset * 4)
                        total_bytes_read += reader2.Length
                        utilIndex += reader2.Length
                    End If
                    ' Updated only after the continuation test above, which compares against the
                    ' previous value.
                    _lastVerifySession = endingTrack
                    RaiseEvent VerifyTrackStarted(currTrack)

                    While True
                        Dim q20 As Long = Now.Ticks
                        Dim rez = ReadBlock(device, buffer, buffer.Length)
                        If (rez.Length = -1) Then Exit While
                        _statTicks += (Now.Ticks - q20)
                        total_bytes_read += rez.Length
                        _statBytes += rez.Length
                        If (_statCounter = 9) Then
                            Dim q13 As Double
                            If (_statTicks = 0) Then
                                q13 = 0R
                            Else
                                q13 = _statBytes / 1024.0R / (_statTicks / 10000000.0R) / 176.4R
                            End If

                            _averageSpeed = (_averageSpeed * _statSamples + q13) / (_statSamples + 1)
                            If (_statSamples < 10) Then
                                _statSamples += 1
                            End If
                            _statTicks = 0
                            _statBytes = 0
                            _statCounter = 0
                        Else
                            _statCounter += 1
                        End If
                        ' C2 error offsets from ReadBlock are turned into suspect sectors and
                        ' counted separately from byte mismatches.
                        If rez.ErrorOffsets IsNot Nothing Then
                            MarkErrorSectors(trackStart(currTrack), utilIndex, rez.ErrorOffsets, errorSectors)
                            c2Errors += rez.ErrorOffsets.Count
                        End If
                        q17 = rez.Length
                        Dim q15 As Integer
                        ' The file is read for the same span that was written, capped at trackEnd.
                        ' Past trackEnd nothing is read, and the comparison covers zero bytes.
                        If ((utilIndex + rez.Length) < trackEnd) Then
                            q15 = r.Read(fileBuffer, 0, rez.Length)
                        ElseIf (trackEnd > utilIndex) Then
                            q15 = r.Read(fileBuffer, 0, (trackEnd - utilIndex))
                        Else
                            q15 = 0
                        End If

                        ' Both counts are q15, so this is a byte-by-byte comparison of what was
                        ' just read with what was written.
                        mismatches += CompareBuffers(trackStart(currTrack), utilIndex, fileBuffer, q15, buffer, q15, errorSectors)

                        utilIndex += rez.Length
                        If ((_statCounter Mod 5) = 4) Then
                            RaiseEvent VerifyProgress(currTrack, CInt(utilIndex * 100L \ trLength), _averageSpeed, total_bytes_read)
                        End If
                    End While

                    ' The bytes appended from the next track are checked too, with sector numbers
                    ' based on that track's start.
                    If (pregap_offset > 0) Then
                        If (currTrack < (maxTrack - 1)) Then
                            If (DiscApi.CdRom.StreamSetTrack(device, (currTrack + 1))) Then
                                q17 = ReadBlock(device, buffer, pregap_offset * 4).Length
                                If (q17 > 0) Then
                                    total_bytes_read += q17
                                    Dim nextRead As Integer = r.Read(fileBuffer, 0, q17)
                                    mismatches += CompareBuffers(trackStart((currTrack + 1)), 0, fileBuffer, nextRead, buffer, q17, errorSectors)
                                End If
                            End If
                        End If
                    ElseIf (pregap_offset < 0) Then
                        _lastVerifyTrack = currTrack
                        ' Tail saved for a continuing verify of the next track, taken from the
                        ' final block in the same way as _ripTail.
                        _verifyTail = New Byte(((-pregap_offset * 4) - 1)) {}
                        Dim q16 As Integer = 0
                        For i As Integer = (q17 - _ripTail.Length) To (q17 - 1)
                            If (i >= 0) Then
                                _verifyTail(q16) = buffer(i)
                            Else
                                _verifyTail(q16) = buffer((buffer.Length + i))
                            End If
                            q16 += 1
                        Next i
                    End If
                    ' A track counts as failed if any byte differed or any C2 error was flagged.
                    If ((mismatches > 0) OrElse (c2Errors > 0)) Then
                        failedTracks.Add(currTrack)
                    End If

                    ' Reports byte mismatches, the track length in bytes and the C2 error block
                    ' count.
                    RaiseEvent VerifyTrackCompleted(currTrack, mismatches, trLength, c2Errors)
                Next currTrack
            End Using
        Finally
            ' Runs on success or failure: the staging buffer is dropped and the DiscApi stream
            ' freed before any raw access.
            _c2Buffer = Nothing
            DiscApi.StreamFree(device)
        End Try

        ' The correction phase runs only when the write or verify passes recorded suspect sectors.
        If (errorSectors.Count > 0) Then
            RaiseEvent CorrectionStarted()

            ' Byte position of the first ripped data on the disc. A sector s sits at file offset
            ' 44 − offset×4 + s×2352 − dataStart; with offset 0, sector 100 and dataStart 0 that
            ' is 235244.
            Dim dataStart As Integer
            If (multisource) Then
                dataStart = trackStart(0)
            Else
                dataStart = trackStart(startingTracks(0))
            End If

            ' Reads at half speed with the drive cache off, then releases DiscApi so DriveHandle
            ' can open the device. The outer Finally restores the cache and the LastTrackNumber
            ' speed.
            DiscApi.CdRom.SetSpeed(DriveIndex, CInt(readSpeed * 0.5))
            DiscApi.CdRom.SetCacheEnabled(DriveIndex, False)
            DiscApi.CdRom.Release(DriveIndex)

            Try
                ' The temporary file stores 2352-byte copies of every suspect sector. Copy 0 is
                ' taken from the WAV, and each later copy is a fresh raw read; a sector's Offsets
                ' list maps each read index to its slot.
                Dim randomPath As String = Path.GetTempFileName()
                Dim sectorData(0 To 2351) As Byte
                Dim compareData(0 To 2351) As Byte

                Try
                    Using handle As New DriveHandle(DriveLetter)

                        Using fs2 As FileStream = FileServices.FileServices.FileService.OpenFile(CType(randomPath, FilePath2), FileMode.Open, FileAccess.ReadWrite,
                                FileShare.None, 4096, False)

                            ' Room for nine copies per sector. Further copies simply extend the
                            ' file.
                            fs2.SetLength(CLng(errorSectors.Count * 2352 * 9))

                            Dim writePos As Integer = 0
                            Using stream2 As Stream = DeviceRegistry.OpenFile(file_target_location, FileOptions.RandomAccess)

                                For Each record As SectorRecord In errorSectors.Values
                                    If record.Status <> SectorStatus.Suspect Then Continue For
                                    ' With a positive offset, sectors at or before 0 have no place
                                    ' in the file and are skipped.
                                    If (record.Sector <= 0) AndAlso (ReadOffset > 0) Then Continue For

                                    ' If the computed offset falls inside the header, the copy
                                    ' starts at 44 and its missing leading bytes stay zero in
                                    ' sectorData.
                                    Dim e4 As Integer = 44 - pregap_offset * 4 + record.Sector * 2352 - dataStart
                                    Dim j As Integer
                                    If (e4 >= 44) Then
                                        j = 0
                                    Else
                                        j = (44 - e4)
                                        e4 = 44
                                        Array.Clear(sectorData, 0, sectorData.Length)
                                    End If

                                    stream2.Seek(e4, SeekOrigin.Begin)
                                    stream2.Read(sectorData, j, (2352 - j))
                                    fs2.Write(sectorData, 0, 2352)

                                    ' Read index 0 is always the copy taken from the WAV.
                                    record.Offsets = New List(Of Integer)(New Integer() {writePos})

                                    writePos += 2352
                                Next record
                            End Using

                            ' Seven rounds each add one raw reread per suspect sector (read
                            ' indexes 1 to 7). After every round, RereadSuspectSectors reads the
                            ' disc around those sectors.
                            For verificationRun As Integer = 1 To 7
                                For Each record As SectorRecord In errorSectors.Values
                                    If (record.Status <> SectorStatus.Suspect) Then Continue For

                                    handle.ReadSectors(record.Sector, sectorData)
                                    fs2.Write(sectorData, 0, 2352)
                                    record.Offsets.Add(writePos)

                                    writePos += 2352
                                Next record
                                RereadSuspectSectors(handle, errorSectors, buffer)
                            Next verificationRun

                            ' Up to nine voting rounds, with read indexes 8 to 16. Each new read
                            ' is compared with every earlier copy, identical copies are grouped,
                            ' and a group reaching eight members settles the sector. The loop ends
                            ' early once nothing is left.
                            For count As Integer = 1 To 9
                                Dim readIndex As Integer = (7 + count)

                                Dim resolved = New List(Of Integer)()
                                For Each record As SectorRecord In errorSectors.Values
                                    If (record.Status <> SectorStatus.Suspect) Then Continue For

                                    handle.ReadSectors(record.Sector, sectorData)
                                    ' An explicit seek is needed because the comparisons below
                                    ' move the temp file's position.
                                    fs2.Seek(writePos, SeekOrigin.Begin)
                                    fs2.Write(sectorData, 0, 2352)
                                    record.Offsets.Add(writePos)

                                    writePos += 2352
                                    For utilIndex As Integer = 0 To (record.Offsets.Count - 2)
                                        Dim rez2 As List(Of Integer) = Nothing
                                        Dim index3 As Integer = -1
                                        ' Looks for the agreement group that already contains
                                        ' earlier read utilIndex.
                                        For Each list As List(Of Integer) In record.Candidates
                                            index3 = list.IndexOf(utilIndex)
                                            If (index3 <> -1) Then
                                                rez2 = list
                                                Exit For
                                            End If
                                        Next list

                                        ' Compares only when utilIndex belongs to no group or
                                        ' leads its group, so each group is checked once through
                                        ' its first member.
                                        If (index3 <= 0) Then
                                            Dim storedOffset As Integer = record.Offsets.Item(utilIndex)
                                            fs2.Seek(storedOffset, SeekOrigin.Begin)
                                            fs2.Read(compareData, 0, 2352)

                                            Dim same As Boolean = True
                                            For index5 As Integer = 0 To 2351
                                                If (compareData(index5) <> sectorData(index5)) Then
                                                    same = False
                                                    Exit For
                                                End If
                                            Next index5

                                            ' On a match the new read joins the group. At eight
                                            ' members the sector is marked Corrected. The WAV is
                                            ' rewritten only when the group's first member is not
                                            ' copy 0; otherwise the file already held the agreed
                                            ' bytes.
                                            If same Then
                                                If rez2 IsNot Nothing Then
                                                    rez2.Add(readIndex)
                                                    If (rez2.Count = 8) Then
                                                        record.Status = SectorStatus.Corrected
                                                        If (rez2(0) <> 0) Then
                                                            WriteCorrectedSector(file_target_location, record, sectorData, dataStart)
                                                        End If
                                                        resolved.Add(record.Sector)
                                                    End If
                                                Else
                                                    ' utilIndex is in no group: join the group holding
                                                    ' the new read if there is one, otherwise start a
                                                    ' two-member group.
                                                    For Each list As List(Of Integer) In record.Candidates
                                                        index3 = list.IndexOf(readIndex)
                                                        If (index3 <> -1) Then
                                                            rez2 = list
                                                            Exit For
                                                        End If
                                                    Next list

                                                    If rez2 IsNot Nothing Then
                                                        rez2.Add(utilIndex)
                                                        If (rez2.Count = 8) Then
                                                            record.Status = SectorStatus.Corrected
                                                            If (rez2(0) <> 0) Then
                                                                WriteCorrectedSector(file_target_location, record, sectorData, dataStart)
                                                            End If
                                                            resolved.Add(record.Sector)
                                                        End If
                                                    Else
                                                        rez2 = New List(Of Integer)(New Integer() {utilIndex, readIndex})
                                                        record.Candidates.Add(rez2)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next utilIndex
                                Next record

                                ' Settled sectors are removed after the enumeration, since the
                                ' dictionary cannot change while it is enumerated.
                                For Each filter As Integer In resolved
                                    errorSectors.Remove(filter)
                                Next filter

                                If (errorSectors.Count = 0) Then Exit For
                            Next count

                            ' Sectors still unresolved are grouped per track into the returned
                            ' ranges, and each gets its best-supported copy written.
                            Dim ranges As New Dictionary(Of Integer, IntRange)
                            For Each checks As SectorRecord In errorSectors.Values
                                Dim offset2 = checks.Sector * 2352

                                ' Picks the last track whose byte start is not beyond the sector's
                                ' byte position, defaulting to the final track.
                                Dim trNum = (maxTrack - 1)
                                For index9 = 1 To maxTrack - 1
                                    If trackStart(index9) > offset2 Then
                                        trNum = (index9 - 1)
                                        Exit For
                                    End If
                                Next index9

                                ' A track with unresolved sectors is taken off failedTracks, which
                                ' affects which tracks get SectorLost below.
                                failedTracks.Remove(trNum)
                                Dim range As IntRange = Nothing
                                ' The first sector of a track creates a range of (track, 1); every
                                ' further sector increments its End.
                                If Not ranges.TryGetValue(trNum, range) Then
                                    range = New IntRange(trNum, 1)
                                    ranges.Add(trNum, range)
                                Else
                                    range.[End] += 1
                                End If

                                ' The group with the most members wins; ties go to the earliest
                                ' group. A copy-0 winner means the WAV already holds those bytes.
                                If (checks.Candidates.Count > 0) Then
                                    Dim best As List(Of Integer) = checks.Candidates.Item(0)
                                    For Each candidate As List(Of Integer) In checks.Candidates
                                        If (candidate.Count > best.Count) Then
                                            best = candidate
                                        End If
                                    Next candidate

                                    If (best.Item(0) <> 0) Then
                                        fs2.Seek(checks.Offsets(best.Item(0)), SeekOrigin.Begin)
                                        fs2.Read(sectorData, 0, 2352)
                                        WriteCorrectedSector(file_target_location, checks, sectorData, dataStart)
                                    End If
                                End If
                            Next checks

                            For Each filter As Integer In failedTracks
                                ' SectorLost is raised for each track still left in failedTracks.
                                RaiseEvent SectorLost(filter)
                            Next filter

                            result.AddRange(ranges.Values)

                            ' Reports how many sectors were never settled.
                            RaiseEvent CorrectionCompleted(errorSectors.Count)
                        End Using
                    End Using
                Catch ex As Threading.ThreadAbortException
                Catch ex As Exception
                    ' Errors are logged, and listeners still get CorrectionCompleted with the
                    ' remaining count.
                    ErrorLog.WriteExceptionToLog(ex)
                    RaiseEvent CorrectionCompleted(errorSectors.Count)
                Finally
                    ' The temp file is deleted whether correction succeeded, failed or was
                    ' aborted.
                    FileServices.FileServices.FileService.DeleteFile(CType(randomPath, FilePath2), True)
                End Try
            Finally
                DiscApi.CdRom.SetCacheEnabled(DriveIndex, True)
                DiscApi.CdRom.SetSpeed(DriveIndex, LastTrackNumber)
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' In plain mode ChannelGetData is passed through, and -1 signals an inactive channel. In C2
    ''' mode the stream delivers 2648-byte blocks: the first 2352 bytes of each are copied out as
    ''' audio, and the 296 bytes after them are scanned for nonzero values that flag a C2 error.
    ''' </summary>
    Private Function ReadBlock(ByVal handle As Integer, ByVal data() As Byte, ByVal count As Integer) As ReadResult
        Dim result As New ReadResult()
        If Not UseReadCache OrElse Not SecureRead Then
            If CInt(DiscApi.ChannelIsActive(handle)) = 0 Then
                result.Length = -1
            Else
                result.Length = DiscApi.ChannelGetData(handle, data, count)
            End If
        Else
            Dim remaining As Integer = count
            While remaining > 0
                If _c2BufferPos >= _c2BufferLength Then
                    _c2BufferPos = 0
                    If _c2Buffer Is Nothing Then
                        ' 68848 bytes = 26 blocks of 2648, matching the 26-sector audio buffer.
                        _c2Buffer = New Byte(68847) {}
                    End If
                    If CInt(DiscApi.ChannelIsActive(handle)) = 0 Then
                        ' -1 is returned only when nothing was copied yet; a partial request
                        ' returns what it gathered.
                        If result.Length = 0 Then
                            result.Length = -1
                        End If
                        _c2BufferLength = 0
                        Exit While
                    End If
                    _c2BufferLength = DiscApi.ChannelGetData(handle, _c2Buffer, 68848)
                    ' A read that is not a whole number of blocks would break the block
                    ' arithmetic, so it throws IOException.
                    If _c2BufferLength Mod 2648 <> 0 Then
                        Throw New IOException()
                    End If
                End If

                ' Audio bytes left in the current block. At position 0 that is 2352; at position
                ' 3000, inside the second block, it is 2648+2648−296−3000 = 2000.
                Dim available As Integer = _c2BufferPos \ 2648 * 2648 + 2648 - 296 - _c2BufferPos
                Dim chunk As Integer
                If remaining <= available Then
                    chunk = remaining
                Else
                    chunk = available
                End If
                Buffer.BlockCopy(_c2Buffer, _c2BufferPos, data, result.Length, chunk)
                _c2BufferPos += chunk
                If chunk >= available Then
                    ' The byte at trailer index 294 is tested first; if it is 0, the whole
                    ' 296-byte trailer is scanned.
                    Dim hasError As Boolean = _c2Buffer(_c2BufferPos + 296 - 2) <> 0
                    If Not hasError Then
                        For index As Integer = _c2BufferPos To _c2BufferPos + 296 - 1
                            If _c2Buffer(index) <> 0 Then
                                hasError = True
                                Exit For
                            End If
                        Next index
                    End If
                    If hasError Then
                        If result.ErrorOffsets Is Nothing Then
                            result.ErrorOffsets = New List(Of Integer)()
                        End If
                        ' Records the output position where this chunk began; MarkErrorSectors
                        ' turns it into a sector number.
                        result.ErrorOffsets.Add(result.Length)
                    End If
                    ' Skips the trailer so the position lands on the next block's audio.
                    _c2BufferPos += 296
                End If
                remaining -= chunk
                result.Length += chunk
            End While
        End If
        Return result
    End Function

    ''' <summary>
    ''' Sector = trackOffset\2352 + (position + offset)\2352. For trackOffset 235200, position 4704
    ''' and offset 100 that is 100 + 2 = 102. Sectors already recorded are left unchanged.
    ''' </summary>
    Private Sub MarkErrorSectors(ByVal trackOffset As Integer, ByVal position As Integer, ByVal offsets As List(Of Integer),
                                 ByVal sectors As Dictionary(Of Integer, SectorRecord))
        For Each offset As Integer In offsets
            Dim sector As Integer = trackOffset \ 2352 + (position + offset) \ 2352
            If Not sectors.ContainsKey(sector) Then
                sectors.Add(sector, New SectorRecord(sector, SectorStatus.Suspect))
            End If
        Next offset
    End Sub

    ''' <summary>
    ''' Returns the number of differing bytes, recording the sector of each difference. If the file
    ''' supplied fewer bytes than the disc, the shortfall counts as differences and only the sector
    ''' at position is marked.
    ''' </summary>
    Private Function CompareBuffers(ByVal trackOffset As Integer, ByVal position As Integer, ByVal fileData() As Byte, ByVal fileCount As Integer,
                                    ByVal discData() As Byte, ByVal discCount As Integer, ByVal sectors As Dictionary(Of Integer, SectorRecord)) As Integer
        Dim differences As Integer = 0
        If fileCount < discCount Then
            differences += discCount - fileCount
            Dim sector As Integer = trackOffset \ 2352 + position \ 2352
            If Not sectors.ContainsKey(sector) Then
                sectors.Add(sector, New SectorRecord(sector, SectorStatus.Suspect))
            End If
        Else
            For index As Integer = 0 To discCount - 1
                If fileData(index) <> discData(index) Then
                    differences += 1
                    Dim sector As Integer = trackOffset \ 2352 + (position + index) \ 2352
                    If Not sectors.ContainsKey(sector) Then
                        sectors.Add(sector, New SectorRecord(sector, SectorStatus.Suspect))
                    End If
                End If
            Next index
        End If
        Return differences
    End Function

    ''' <summary>
    ''' Walks the disc from the first track's start in 26-sector windows. Each window is trimmed to
    ''' leave out suspect sectors, cutting from whichever side is nearer, and the rest is read into
    ''' the scratch buffer. Reading stops at 2×ScanDepth bytes or the lead-out. With window 1000 to
    ''' 1025 and sector 1003 suspect, 3 &lt; 22, so reading starts at 1004.
    ''' </summary>
    Private Sub RereadSuspectSectors(ByVal handle As DriveHandle, ByVal sectors As Dictionary(Of Integer, SectorRecord), ByVal data() As Byte)
        Dim sector As Integer = handle.GetTrackStart(0)
        Dim leadOut As Integer = handle.GetLeadOut()
        Dim bytesRead As Integer = 0
        Do While bytesRead < ScanDepth * 2 AndAlso sector < leadOut
            Dim first As Integer = sector
            Dim last As Integer = sector + 25
            For Each record As SectorRecord In sectors.Values
                If record.Status = SectorStatus.Suspect AndAlso record.Sector >= first AndAlso record.Sector <= last Then
                    If record.Sector - first < last - record.Sector Then
                        first = record.Sector + 1
                    Else
                        last = record.Sector - 1
                    End If
                    If first > last Then Exit For
                End If
            Next record
            If first <= last Then
                bytesRead += handle.ReadSectors(first, last, data)
            End If
            sector += 26
        Loop
    End Sub

    Private Sub WriteCorrectedSector(ByVal file As FilePath2, ByVal track As SectorRecord, ByVal data() As Byte,
                                     ByVal index As Integer)
        ' Uses the same offset formula as the copy taken into the temp file. A sector that starts
        ' inside the header is written from byte 44, skipping its first 44 − offset bytes.
        Dim offset As Integer = 44 - If(ReadOffset = Integer.MinValue, 0, ReadOffset) * 4 + track.Sector * 2352 - index
        Dim startBytes As Integer
        If (offset >= 44) Then
            startBytes = 0
        Else
            startBytes = (44 - offset)
            offset = 44
        End If

        Using stream As FileStream = FileServices.FileServices.FileService.OpenFile(file, FileMode.Open, FileAccess.Write,
                FileShare.None, 4096, False)
            Dim length2 As Integer
            If offset + 2352 <= stream.Length Then
                length2 = 2352
            Else
                ' Near the end of the file only the part of the sector that fits is written;
                ' nothing is written if that part is no larger than the skipped prefix.
                length2 = CInt(stream.Length - offset)
            End If
            If (length2 > startBytes) Then
                stream.Seek(offset, SeekOrigin.Begin)
                stream.Write(data, startBytes, (length2 - startBytes))
            End If
        End Using
    End Sub

#End Region ' Methods: Read

#Region "CDDB Related Methods"

    Public Function GetDiscInfo() As String
        ' UPC text from DiscApi.
        Return DiscApi.CdRom.GetID(DriveIndex, DiscApi.CdRom.TextKind.Upc)
    End Function

    ''' <summary>
    ''' CDDB id with spaces replaced by '+', or "" when DiscApi returns nothing. GetItems uses it as
    ''' its cache key and GetCueSheet splits it on '+'.
    ''' </summary>
    Public Function GetDiscTitle() As String
        DiscApi.CdRom.GetID(DriveIndex, DiscApi.CdRom.TextKind.Cddb)
        Dim q2 = DiscApi.CdRom.GetID(DriveIndex, DiscApi.CdRom.TextKind.Cddb)
        Return If(String.IsNullOrEmpty(q2), "", q2.Replace(" "c, "+"c))
    End Function

    Public Function GetDiscGenre() As String
        DiscApi.CdRom.GetID(DriveIndex, DiscApi.CdRom.TextKind.Cddb)
        ' Returns DiscApi's MusicBrainz text, after a CDDB query.
        Return DiscApi.CdRom.GetID(DriveIndex, DiscApi.CdRom.TextKind.MusicBrainz)
    End Function

#End Region ' CDDB Related Methods

    ''' <summary>
    ''' Raw device handle for the correction phase. The constructor opens the device and reads the
    ''' table of contents at once, and Dispose closes the handle.
    ''' </summary>
    Private NotInheritable Class DriveHandle
        Implements IDisposable

        Private ReadOnly _driveLetter As Char
        Private _handle As IntPtr = IntPtr.Zero
        Private ReadOnly _toc As New NativeMethods.TocData()

        Public Sub New(ByVal drive As Char)
            _driveLetter = drive
            Open()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Try
                If IsHandleValid() Then
                    NativeMethods.CloseHandle(_handle)
                    _handle = IntPtr.Zero
                End If
            Catch
            End Try
            GC.SuppressFinalize(Me)
        End Sub

        Private Function IsHandleValid() As Boolean
            ' A handle equal to -1 or zero is treated as not open.
            Return _handle.ToInt32() <> -1 AndAlso _handle <> IntPtr.Zero
        End Function

        Private Sub Open()
            If Not IsHandleValid() Then
                ' Opens the device path for the drive letter, for example \\.\E:. Failure throws
                ' IOException, which TryOpenDevice relies on.
                _handle = NativeMethods.CreateFile("\\.\" & _driveLetter & ":", 2147483648UI, 1UI, IntPtr.Zero, 3UI, 0UI, IntPtr.Zero)
                If Not IsHandleValid() Then Throw New IOException()
            End If

            Dim bytesReturned As Integer = 0
            ' The result of this call is not checked; if it fails, the TOC keeps its constructed
            ' contents.
            NativeMethods.DeviceIoControl(_handle, 147456UI, IntPtr.Zero, 0UI, _toc, Convert.ToUInt32(Marshal.SizeOf(Of NativeMethods.TocData)(_toc)), bytesReturned, IntPtr.Zero)
        End Sub

        Public Function IsOpen() As Boolean
            Return True
        End Function

        Public Function GetTrackStart(ByVal index As Integer) As Integer
            Dim entry As NativeMethods.TocEntry = _toc.Tracks.GetEntry(index)
            ' Minutes, seconds and frames become a sector number at 75 frames per second, minus
            ' 150. For example, 00:02:00 maps to sector 0.
            Return entry.Minutes * 60 * 75 + entry.Seconds * 75 + entry.Frames - 150
        End Function

        Public Function GetTrackEnd(ByVal index As Integer) As Integer
            Dim entry As NativeMethods.TocEntry = _toc.Tracks.GetEntry(index + 1)
            Return entry.Minutes * 60 * 75 + entry.Seconds * 75 + entry.Frames - 150
        End Function

        Public Function GetLeadOut() As Integer
            ' Reads the TOC entry whose index equals the LastSession field.
            Dim entry As NativeMethods.TocEntry = _toc.Tracks.GetEntry(_toc.LastSession)
            Return entry.Minutes * 60 * 75 + entry.Seconds * 75 + entry.Frames - 150
        End Function

        Private Function ReadRaw(ByVal data() As Byte, ByVal sector As Integer, ByVal count As Integer) As Integer
            Dim request As New NativeMethods.RawReadRequest()
            request.Mode = NativeMethods.TrackModeType.Cdda
            request.Count = Convert.ToUInt32(count)
            ' The request gives its start as sector × 2048, while the output buffer is sized at
            ' 2352 bytes per sector.
            request.Offset = sector * 2048
            Dim input As NativeMethods.RawReadRequest = request
            Dim bytesReturned As Integer = 0
            NativeMethods.DeviceIoControl(_handle, 147518UI, input, Convert.ToUInt32(Marshal.SizeOf(Of NativeMethods.RawReadRequest)(input)), data, Convert.ToUInt32(count * 2352), bytesReturned, IntPtr.Zero)
            ' Returns the byte count the device reported; RereadSuspectSectors adds it up as its
            ' stopping measure.
            Return bytesReturned
        End Function

        Public Function ReadSectors(ByVal sector As Integer, ByVal data() As Byte) As Integer
            Return ReadRaw(data, sector, 1)
        End Function

        Public Function ReadSectors(ByVal first As Integer, ByVal last As Integer, ByVal data() As Byte) As Integer
            ' Reads the inclusive range first to last, so 1004 to 1025 is 22 sectors.
            Return ReadRaw(data, first, last - first + 1)
        End Function
    End Class

    <SuppressUnmanagedCodeSecurity()>
    Partial Private NotInheritable Class NativeMethods

        ''' <summary>
        ''' Plain kernel32 imports used only by DriveHandle.
        ''' </summary>
        <DllImport("kernel32.dll", EntryPoint:="CreateFile")>
        Public Shared Function CreateFile(ByVal fileName As String, ByVal desiredAccess As UInteger, ByVal shareMode As UInteger, ByVal securityAttributes As IntPtr,
                                          ByVal creationDisposition As UInteger, ByVal flagsAndAttributes As UInteger, ByVal templateFile As IntPtr) As IntPtr
        End Function

        <DllImport("kernel32.dll", EntryPoint:="CloseHandle")>
        Public Shared Function CloseHandle(ByVal handle As IntPtr) As Integer
        End Function

        ''' <summary>
        ''' Two DeviceIoControl shapes share one entry point: one fills a TocData, the other sends a
        ''' RawReadRequest and fills a byte array.
        ''' </summary>
        <DllImport("kernel32.dll", EntryPoint:="DeviceIoControl")>
        Public Shared Function DeviceIoControl(ByVal device As IntPtr, ByVal ioControlCode As UInteger, ByVal inBuffer As IntPtr, ByVal inBufferSize As UInteger,
                                               <Out()> ByVal outBuffer As TocData, ByVal outBufferSize As UInteger, ByRef bytesReturned As Integer, ByVal overlapped As IntPtr) As Integer
        End Function

        <DllImport("kernel32.dll", EntryPoint:="DeviceIoControl")>
        Public Shared Function DeviceIoControl(ByVal device As IntPtr, ByVal ioControlCode As UInteger, <[In]()> ByVal inBuffer As RawReadRequest, ByVal inBufferSize As UInteger,
                                               <[In](), Out()> ByVal outBuffer() As Byte, ByVal outBufferSize As UInteger, ByRef bytesReturned As Integer, ByVal overlapped As IntPtr) As Integer
        End Function

        ''' <summary>
        ''' Marshalled inline as an 800-byte array: 100 entries of 8-byte TocEntry values.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Public NotInheritable Class TrackTable
            <MarshalAs(UnmanagedType.ByValArray, SizeConst:=800)>
            Private ReadOnly _data() As Byte

            Public Sub New()
                ' Array.Resize on the unassigned array creates it at the full 800 bytes.
                Array.Resize(_data, 100 * Marshal.SizeOf(GetType(TocEntry)))
            End Sub

            Public Function GetEntry(ByVal index As Integer) As TocEntry
                Dim pinnedEntries As GCHandle = GCHandle.Alloc(_data, GCHandleType.Pinned)
                Try
                    ' Pins the bytes and reads the entry at index × entry size; the handle is
                    ' freed even if reading fails.
                    Return DirectCast(Marshal.PtrToStructure(New IntPtr(pinnedEntries.AddrOfPinnedObject().ToInt32() + index * Marshal.SizeOf(GetType(TocEntry))), GetType(TocEntry)), TocEntry)
                Finally
                    pinnedEntries.Free()
                End Try
            End Function
        End Class

        <StructLayout(LayoutKind.Sequential)>
        Public NotInheritable Class TocData
            ''' <summary>
            ''' Set to the marshalled size of the whole structure in the constructor.
            ''' </summary>
            Public Length As UShort
            Public FirstSession As Byte
            Public LastSession As Byte
            Public Tracks As New TrackTable()

            Public Sub New()
                Length = CUShort(Marshal.SizeOf(Of TocData)(Me))
            End Sub
        End Class

        <StructLayout(LayoutKind.Sequential)>
        Public NotInheritable Class RawReadRequest
            ''' <summary>
            ''' Sequential layout: start offset, sector count, then read mode.
            ''' </summary>
            Public Offset As Long
            Public Count As UInteger
            Public Mode As TrackModeType = TrackModeType.Cdda
        End Class

        ''' <summary>
        ''' Eight one-byte fields, matching the entry size TrackTable uses. ADR lives in the low
        ''' nibble of _adrControl and Control in the high nibble.
        ''' </summary>
        Public Structure TocEntry
            Public Reserved As Byte
            Private _adrControl As Byte
            Public TrackNumber As Byte
            Public Reserved1 As Byte
            Public Hours As Byte
            Public Minutes As Byte
            Public Seconds As Byte
            Public Frames As Byte

            Public Function GetAdr() As Byte
                Return CByte(_adrControl And &HF)
            End Function

            Public Sub SetAdr(ByVal value As Byte)
                ' Keeps the Control nibble and replaces ADR with the low four bits of value.
                _adrControl = CByte((_adrControl And &HF0) Or (value And &HF))
            End Sub

            Public Function GetControl() As Byte
                Return CByte((_adrControl And &HF0) >> 4)
            End Function

            Public Sub SetControl(ByVal value As Byte)
                ' Keeps ADR and shifts value into the high nibble: Control 4 with ADR 1 gives
                ' &H41.
                _adrControl = CByte((_adrControl And &HF) Or (value << 4))
            End Sub
        End Structure
    End Class

    ''' <summary>
    ''' One suspect sector. Offsets maps each read index to its copy's position in the temp file,
    ''' with 0 being the WAV copy. Candidates holds groups of read indexes whose copies matched byte
    ''' for byte.
    ''' </summary>
    Private NotInheritable Class SectorRecord
        Public Sector As Integer
        Public Offsets As New List(Of Integer)()
        Public Status As SectorStatus
        Public ReadOnly Candidates As New List(Of List(Of Integer))()

        Public Sub New(ByVal sectorNumber As Integer, ByVal initialStatus As SectorStatus)
            Sector = sectorNumber
            Status = initialStatus
        End Sub
    End Class

    ''' <summary>
    ''' Length is -1 at the end of the stream. ErrorOffsets stays Nothing unless a C2 trailer
    ''' flagged an error.
    ''' </summary>
    Private Structure ReadResult
        Public Length As Integer
        Public ErrorOffsets As List(Of Integer)
    End Structure

    Public Delegate Sub VerifyTrackStartedHandler(ByVal track As Integer)
    ''' <summary>
    ''' Percent is bytes verified × 100 ÷ track bytes; speed is the running average as a multiple of
    ''' 176.4 KB/s.
    ''' </summary>
    Public Delegate Sub VerifyProgressHandler(ByVal track As Integer, ByVal percent As Integer, ByVal speed As Double, ByVal bytesRead As Integer)
    Public Delegate Sub SectorLostHandler(ByVal track As Integer)
    Public Delegate Sub TrackCompletedHandler(ByVal track As Integer)
    ''' <summary>
    ''' Receives the count of sectors left unsettled after correction.
    ''' </summary>
    Public Delegate Sub CorrectionCompletedHandler(ByVal remaining As Integer)
    ''' <summary>
    ''' Same arguments as VerifyProgress, but for the writing pass.
    ''' </summary>
    Public Delegate Sub ProgressHandler(ByVal track As Integer, ByVal percent As Integer, ByVal speed As Double, ByVal bytesRead As Integer)
    Public Delegate Sub TrackStartedHandler(ByVal track As Integer)
    ''' <summary>
    ''' Mismatches and length are both in bytes; c2Errors counts flagged blocks.
    ''' </summary>
    Public Delegate Sub VerifyTrackCompletedHandler(ByVal track As Integer, ByVal mismatches As Integer, ByVal length As Integer, ByVal c2Errors As Integer)
    ''' <summary>
    ''' Receives the drive and an array copy of the rebuilt track list.
    ''' </summary>
    Public Delegate Sub TracksLoadedHandler(ByVal drive As CdDrive, ByVal tracks() As MediaFile)
    Public Delegate Sub CorrectionStartedHandler()
End Class
