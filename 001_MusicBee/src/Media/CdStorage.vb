' Presents an optical drive as a Storage with two modes. Discs with audio tracks appear as
' synthetic TrackNN.cda files served through the BASS CD library; any other disc is handed to a
' MassStorage wrapper over the same drive. DetectMediaType picks the mode, and MediaFormat then
' steers the folder, file and copy members. CopyAudioTracks streams tracks into a WAV file with
' read-offset correction, can reread the disc to compare it with the written file, and can collect
' sectors with C2 flags or mismatched bytes. It then reads those sectors again through raw device
' I/O until enough identical reads agree, patches the file, and reports progress through events
' and leftover failures through its return value.
Namespace Media

''' <summary>
''' The constructor fills most public fields from the BASS drive query. The rip settings (speeds,
''' offset, verification switches) are plain fields that callers set before CopyAudioTrack or
''' CopyAudioAlbum, and they are read again on each call.
''' </summary>
Friend NotInheritable Class CdStorage
    Inherits [Storage]

    ''' <summary>
    ''' Raised per track in the order RipStarted, then RipProgressChange a number of times, then
    ''' RipCompleted. trackNo is the zero-based track index taken from the list passed to
    ''' CopyAudioTracks, not the printed track number.
    ''' </summary>
    Event RipCompleted(ByVal trackNo As Integer)
    ''' <summary>
    ''' progress is the percentage of the track's byte length read so far. speed is the running
    ''' average expressed as a multiple of single speed. bytesRead is the total for the whole call,
    ''' so during verification it keeps growing past the rip total.
    ''' </summary>
    Event RipProgressChange(ByVal trackNo As Integer, ByVal progress As Integer, ByVal speed As Double, ByVal bytesRead As Integer)
    Event RipStarted(ByVal trackNo As Integer)

    ''' <summary>
    ''' RecoveryStarted fires only when verification flagged at least one sector. RecoveryCompleted
    ''' passes the number of sectors that stayed unvalidated. RecoveryVerifyStatusChanged fires for
    ''' each flagged track none of whose sectors were left unresolved.
    ''' </summary>
    Event RecoveryCompleted(ByVal badSectorCount As Integer)
    Event RecoveryStarted()
    Event RecoveryVerifyStatusChanged(ByVal trackNo As Integer)

    ''' <summary>
    ''' failedByteCount counts bytes that differed between the disc reread and the written file.
    ''' totalByteCount is the track length in bytes. failedC2SectorCount counts the C2-flagged
    ''' positions the reread reported.
    ''' </summary>
    Event VerifyCompleted(ByVal trackNo As Integer, ByVal failedByteCount As Integer, ByVal totalByteCount As Integer, ByVal failedC2SectorCount As Integer)
    Event VerifyProgressChange(ByVal trackNo As Integer, ByVal progress As Integer, ByVal speed As Double, ByVal bytesRead As Integer)
    Event VerifyStarted(ByVal trackNo As Integer)

    ''' <summary>
    ''' BASS drive index that every BASS_CD call in this class passes. It stays -1 when no BASS
    ''' drive matched this drive letter in the constructor.
    ''' </summary>
    Public DriveIndex As Integer = -1
    Public DriveIdentifier As Char
    ''' <summary>
    ''' Read offset in stereo samples; the code multiplies it by 4 to get bytes, so 6 shifts the
    ''' audio by 24 bytes. Integer.MinValue means unset, and CopyAudioTracks and UpdateSourceFile
    ''' then use 0.
    ''' </summary>
    Public DriveReadOffset As Integer = Integer.MinValue
    ''' <summary>
    ''' True when the drive's BASS read/write flags include BASS_CD_RWFLAG_READCDDASIA.
    ''' </summary>
    Public IsAccurateStream As Boolean = False
    ''' <summary>
    ''' Drive cache in bytes, converted from the KB value BASS reports. ExhaustCdDriveCache reads
    ''' twice this amount, and when it is 0 that routine reads nothing.
    ''' </summary>
    Public CacheSize As Integer
    Public IsCdTextSupported As Boolean = False
    Public MediaFormat As CdFormat
    ''' <summary>
    ''' MaximumRipSpeed only takes effect when it is positive and below MaximumDriveSpeed; otherwise
    ''' CopyAudioTracks asks BASS for its maximum.
    ''' </summary>
    Public MaximumDriveSpeed As Integer
    Public MaximumRipSpeed As Integer
    Public ApplyJitterCorrection As Boolean
    ''' <summary>
    ''' VerifyRip turns on the reread-and-compare pass. Reads carry C2 data only when both VerifyRip
    ''' and VerifyC2Errors are true, which ReadCdStream and the stream flags test together.
    ''' </summary>
    Public VerifyRip As Boolean
    Public ValidateAgainstAccurateRip As Boolean
    Public AlwaysShowAccurateRipResults As Boolean

    Public VerifyC2Errors As Boolean
    Public DriveType As String

    ''' <summary>
    ''' Supplies IsReady and DriveFormat; DetectMediaType uses the format to tell an audio CD
    ''' filesystem from a data disc.
    ''' </summary>
    Private driveInfo As System.IO.DriveInfo
    Private flags As Integer
    ''' <summary>
    ''' Wraps the same drive as ordinary files. It serves every data-disc operation and, whatever
    ''' the mode, playlist files, artwork references, pictures and read streams.
    ''' </summary>
    Private massStorage As MassStorage
    ''' <summary>
    ''' Holds one BASS read of interleaved audio and C2 bytes between ReadCdStream calls. The
    ''' position and length mark how much of it has been handed out. CopyAudioTracks zeroes both
    ''' whenever the stream switches track, so leftovers from one track are never served for the
    ''' next.
    ''' </summary>
    Private bufferWithC2 As Byte()
    Private bufferWithC2ReadPosition As Integer = 0
    Private bufferWithC2ReadLength As Integer = 0

    Public Sub New(ByVal driveInfo As System.IO.DriveInfo)
        Me.driveInfo = driveInfo

        ' Created for every disc, even audio ones, because several overrides call it without
        ' checking MediaFormat.
        massStorage = New MassStorage(driveInfo)
        PortableDeviceType = PortableDeviceType.None
        PortableDeviceId = Nothing
        IsRemoveableDevice = False
        IsRemoveableMedia = True
        IsFoldersSupported = True
        IsPodcastsSupported = False
        IsAudioBooksSupported = False
        IsVideoSupported = False
        IsFileMoveSupported = False
        IsFileSeekSupported = True
        IsFileTagsAndArtworkInDatabase = False
        IsWriteable = False
        IsHighLatency = False
        RecommendedReadBufferSize = 4096
        RecommendedWriteBufferSize = 0

        ' Id and DeviceName start as the root path, such as "E:\". DeviceName is replaced by the
        ' vendor string once a matching BASS drive is found. DriveIdentifier is the uppercased
        ' first character and is what the scan below compares with.
        Id = driveInfo.RootDirectory.FullName
        DeviceName = driveInfo.RootDirectory.FullName
        NamedDevicePath = New FolderLocation(DeviceName)
        RootFolderPath = New FolderLocation(driveInfo.RootDirectory.FullName)
        DriveIdentifier = Char.ToUpper(driveInfo.RootDirectory.FullName(0))

        Try
            ' BASS numbers drives from 0. The scan stops at the first index that returns Nothing
            ' (no more drives) or at the first drive whose letter matches, so DriveIndex stays -1
            ' if none match.
            For index As Integer = 0 To 255
                Dim cdInfo As Bass.BassCd.BASS_CD_INFO = Bass.BassCd.BASS_CD_GetInfo(index)
                If cdInfo Is Nothing Then Exit For

                If Char.ToUpper(cdInfo.DriveLetter) = DriveIdentifier Then
                    DriveIndex = index
                    DeviceName = cdInfo.vendor
                    Model = cdInfo.product
                    DriveType = Model
                    ' DriveType keeps only the text before the first space of the product string;
                    ' "ABC-1234 X" gives "ABC-1234", and a name without spaces is kept whole.
                    Dim spaceIndex As Integer = DriveType.IndexOf(" "c)
                    If spaceIndex <> -1 Then DriveType = DriveType.Substring(0, spaceIndex)
                    FirmwareVersion = cdInfo.rev

                    Dim extendedDriveInfo As Bass.BassCd.BASS_CD_INFO = Bass.BassCd.BASS_CD_GetInfo(index)
                    If extendedDriveInfo Is Nothing Then Exit For

                    IsAccurateStream = (extendedDriveInfo.rwflags And Bass.BassCd.BASSCDRWFlags.BASS_CD_RWFLAG_READCDDASIA) = Bass.BassCd.BASSCDRWFlags.BASS_CD_RWFLAG_READCDDASIA
                    IsCdTextSupported = extendedDriveInfo.cdtext
                    ' &H1FFFFF KB times 1024 is 2,147,482,624, just under Integer.MaxValue, so
                    ' this guard keeps the multiplication from overflowing. Larger reports leave
                    ' CacheSize at 0. A report of 2048 KB gives 2,097,152 bytes.
                    If extendedDriveInfo.cache < &H1FFFFF Then
                        CacheSize = extendedDriveInfo.cache * 1024 'cache is returned in KB
                    End If
                    MaximumDriveSpeed = extendedDriveInfo.maxspeed
                    flags = extendedDriveInfo.rwflags

                    Exit For
                End If
            Next
        Catch ex As System.Exception
            ' A failed drive query is only logged. The object is still built with the defaults,
            ' DriveIndex -1 included, and DetectMediaType still runs.
            ErrorHandler.LogError(ex)
        End Try
        DetectMediaType()
    End Sub

    Public Overrides Sub Dispose()
    End Sub

    Public Overrides Sub Close()
    End Sub

    ''' <summary>
    ''' Starts from audio-CD mode and switches to mass storage only when the drive is ready and the
    ''' disc either lacks the CDFS filesystem or has no audio track. A drive that is not ready, or
    ''' an exception before the switch, leaves audio mode in place.
    ''' </summary>
    Public Sub DetectMediaType()
        StorageType = StorageType.CdStorage
        IsMassStorageDevice = False
        MediaFormat = CdFormat.Cfds
        Try
            If Not IsReady Then Return
            ' BASS is told to release the drive before the filesystem query and again in Finally.
            ' The track queries go through BASS, and the Finally release also runs on the early
            ' returns.
            Bass.BassCd.BASS_CD_Release(DriveIndex)

            If String.Compare(driveInfo.DriveFormat, "CDFS", StringComparison.OrdinalIgnoreCase) = 0 Then
                For index As Integer = 0 To GetNumberOfTracks() - 1
                    ' A single audio track is enough to keep audio mode, even on a mixed disc with
                    ' data tracks.
                    If IsAudioTrack(index) Then Return
                Next
            End If

            StorageType = StorageType.MassStorage
            IsMassStorageDevice = True
            MediaFormat = CdFormat.Udf
        Catch
        Finally
            Bass.BassCd.BASS_CD_Release(DriveIndex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes BASS's global config, so the retry count applies to every CD drive the library reads,
    ''' not just this one.
    ''' </summary>
    Public Shared Sub SetRetryCount(ByVal count As Integer)
        Bass.BASS_SetConfig(Bass.BASSConfig.BASS_CONFIG_CD_RETRY, count)
    End Sub

    ''' <summary>
    ''' Global BASS setting, shared by all drives, like SetRetryCount.
    ''' </summary>
    Public Shared Sub SetAutospeed(ByVal autospeed As Boolean)
        Bass.BASS_SetConfig(Bass.BASSConfig.BASS_CONFIG_CD_AUTOSPEED, autospeed)
    End Sub

    ''' <summary>
    ''' Returns True whatever BASS_CD_Door reports.
    ''' </summary>
    Public Overrides Function Eject() As Boolean
        Bass.BassCd.BASS_CD_Door(DriveIndex, Bass.BassCd.BASSCDDoor.BASS_CD_DOOR_OPEN)
        Return True
    End Function

    ''' <summary>
    ''' DriveInfo.IsReady can throw for some drive states; BASS's own readiness check is then used
    ''' instead.
    ''' </summary>
    Public Overrides ReadOnly Property IsReady() As Boolean
        Get
            If driveInfo Is Nothing Then Return False

            Try
                Return driveInfo.IsReady
            Catch
                Return Bass.BassCd.BASS_CD_IsReady(DriveIndex)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Uses the shell icon of the root folder; any failure yields Nothing instead of an exception.
    ''' </summary>
    Protected Overrides Function GetSmallDeviceIcon() As System.Drawing.Bitmap
        Try
            Return Win32.GetFolderIcon(RootFolderPath, False)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Always 0, which matches IsWriteable being False in the constructor.
    ''' </summary>
    Public Overrides Function GetStorageFreeSpace(Optional storageFolder As FolderLocation = Nothing) As UInt64
        Return 0
    End Function

    Public Overloads ReadOnly Property DeviceNameAndModel() As String
        Get
            Return DeviceName + " - " + Model
        End Get
    End Property

    ''' <summary>
    ''' Produces text like "E: [Vendor - Model]" from DriveIdentifier and DeviceNameAndModel.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return DriveIdentifier & ": [" & DeviceNameAndModel & "]"
    End Function

    ''' <summary>
    ''' Delegates in both modes and answers False whenever the mass-storage view is not ready.
    ''' </summary>
    Public Overrides Function FolderExists(ByVal path As FolderLocation) As Boolean
        Return massStorage.IsReady AndAlso massStorage.FolderExists(path)
    End Function

    Public Overrides Function GetFolders(ByVal path As FolderLocation) As System.Collections.Generic.List(Of FolderLocation)
        ' An audio CD has no folder tree, so an empty list is returned unless the disc is in Udf
        ' mode and massStorage is ready.
        Return If(MediaFormat <> CdFormat.Udf OrElse Not massStorage.IsReady, New List(Of FolderLocation), massStorage.GetFolders(path))
    End Function

    ''' <summary>
    ''' In audio mode, builds one MediaFile per track without reading audio data. Names run
    ''' Track01.cda, Track02.cda and so on, so GetFileInfo and CopyFile can recover the track number
    ''' from the filename.
    ''' </summary>
    Public Overrides Function GetFolderFiles(ByVal category As MediaCategory, ByVal path As FolderLocation, ByVal includeSubFolders As Boolean) As System.Collections.Generic.List(Of MediaFile)
        If MediaFormat <> CdFormat.Udf Then
            Dim files As New List(Of MediaFile)
            For index As Integer = 0 To GetNumberOfTracks() - 1
                Dim file As New MediaFile
                file.Url = FileLocation.BuildUrl(RootFolderPath, "Track" & (index + 1).ToString("00") & ".cda")
                file.Duration = GetTrackDuration(index)
                ' 16-bit stereo PCM at 44.1 kHz is 176,400 bytes per second; 60,000 ms gives 60000
                ' * 44100 * 4 \ 1000 = 10,584,000 bytes.
                file.FileSizeInBytes = file.Duration.MilliSeconds * 44100L * 4L \ 1000L  '16 bit PCM at 44.1 kHz
                file.SampleRate = 44100
                file.Channels = ChannelMode.Stereo
                ' 1411 kbps is 44100 samples * 16 bits * 2 channels / 1000 = 1411.2, truncated.
                file.Bitrate = New Bitrate(BitrateType.Lossless, 1411)
                file(TagCode.TrackNo) = (index + 1).ToString
                file(TagCode.Title) = "Track " & (index + 1).ToString("00")
                ' GetTrackDuration returns 0 for tracks whose BASS length is -1, so data tracks on
                ' a mixed disc end up flagged as an invalid format.
                If file.Duration.MilliSeconds = 0 Then file.Status = MediaFileStatus.InvalidFormat
                files.Add(file)
            Next
            Return files
        Else
            Return massStorage.GetFolderFiles(category, path, includeSubFolders)
        End If
    End Function

    ''' <summary>
    ''' Same gating as GetFolders: an empty list unless Udf mode and massStorage is ready.
    ''' </summary>
    Public Overrides Function GetPlaylists(ByVal path As FolderLocation) As System.Collections.Generic.List(Of PlaylistInfo)
        Return If(MediaFormat <> CdFormat.Udf OrElse Not massStorage.IsReady, New List(Of PlaylistInfo), massStorage.GetPlaylists(path))
    End Function

    Public Overrides Function GetPlaylistFiles(ByVal url As Url) As List(Of MediaFile)
        Return massStorage.GetPlaylistFiles(url)
    End Function

    ''' <summary>
    ''' Checks the path on the drive directly through native I/O in both modes, using only the file
    ''' name from the MediaFile.
    ''' </summary>
    Public Overrides Function FileExists(ByVal path As FolderLocation, ByVal file As MediaFile) As Boolean
        Return Win32.NativeIO.File.Exists(FileLocation.BuildUrl(path, file.Url.Filename))
    End Function

    Public Overrides Function FileExists(ByVal url As Url) As Boolean
        Return Win32.NativeIO.File.Exists(url)
    End Function

    ''' <summary>
    ''' Optical media here are never writable, so every file reports as write protected.
    ''' </summary>
    Public Overrides Function IsFileWriteProtected(ByVal url As Url) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' In audio mode, the first five characters of the file name ("Track") are skipped. "Track07"
    ''' parses to 7, which is BASS track index 6. A name that does not parse returns an empty
    ''' FileInfo.
    ''' </summary>
    Public Overrides Function GetFileInfo(ByVal url As Url) As FileInfo
        If MediaFormat <> CdFormat.Udf Then
            Dim fileInfo As New FileInfo
            Dim trackNumber As Integer
            If Integer.TryParse(url.FilenameWithoutExtension.Substring(5), trackNumber) Then
                ' BASS reports -1 for tracks it cannot treat as audio; that is stored as a length
                ' of 0.
                Dim trackLength As Integer = Bass.BassCd.BASS_CD_GetTrackLength(DriveIndex, trackNumber - 1)
                If trackLength = -1 Then
                    fileInfo.Length = 0
                Else
                    fileInfo.Length = trackLength
                End If
                ' Lets go of BASS's hold on the drive before the native file query below reads the
                ' same .cda entry for its dates.
                Bass.BassCd.BASS_CD_Release(DriveIndex)

                Dim underlyingFileInfo As FileInfo = Win32.NativeIO.File.GetFileInformation(url)
                fileInfo.Exists = underlyingFileInfo.Exists
                fileInfo.DateModified = underlyingFileInfo.DateModified
                fileInfo.DateCreated = underlyingFileInfo.DateCreated
            End If
            Return fileInfo
        Else
            Return massStorage.GetFileInfo(url)
        End If
    End Function

    Public Overrides Function GetFileModificationDate(ByVal url As Url) As Date
        Return Win32.NativeIO.File.GetLastWriteTimeUtc(url)
    End Function

    ''' <summary>
    ''' Wraps the URL in a new MediaFile; no tags or audio are read here.
    ''' </summary>
    Public Overrides Function GetFile(ByVal url As Url) As MediaFile
        Return New MediaFile(url)
    End Function

    Protected Overrides Function GetMatchingFile(ByVal file As MediaFile) As MediaFile
        Return Nothing
    End Function

    ''' <summary>
    ''' Artwork is read from the file itself, while references and pictures go through massStorage.
    ''' </summary>
    Public Overrides Function GetFileArtwork(ByVal url As Url) As List(Of Picture)
        Return File.GetFileArtwork(url)
    End Function

    Public Overrides Function GetFileArtworkReferences(ByVal pictureUrl As Url) As List(Of Url)
        Return massStorage.GetFileArtworkReferences(pictureUrl)
    End Function

    Public Overrides Function GetPicture(ByVal url As Url) As BufferedData
        Return massStorage.GetPicture(url)
    End Function

    ''' <summary>
    ''' In audio mode the target extension is forced to .wav, and the track number comes from the
    ''' name as in GetFileInfo. "Track03.cda" rips BASS track 2, and an unparseable name raises
    ''' FileNotFoundException. The error list from the rip is not passed on.
    ''' </summary>
    Public Overrides Function CopyFile(ByVal file As MediaFile, ByVal toUrl As Url, ByVal preservePlayCounters As Boolean, Optional pictures As List(Of Picture) = Nothing) As MediaFile
        If MediaFormat <> CdFormat.Udf Then
            toUrl.FilenameExtension = ".wav"
            Dim trackNumber As Integer
            If Not Integer.TryParse(file.Url.FilenameWithoutExtension.ToString().Substring(5), trackNumber) Then Throw New IO.FileNotFoundException(file.Url)
            ' Every call here passes Integer.MaxValue as the session id, so successive CopyFile
            ' calls count as one session. With a negative read offset, tail bytes saved from track
            ' N are then written at the start of track N+1.
            CopyAudioTrack(Integer.MaxValue, trackNumber - 1, toUrl)
            Return file.CloneAs(toUrl, False)
        Else
            Return massStorage.CopyFile(file, toUrl, preservePlayCounters, Nothing)
        End If
    End Function

    ''' <summary>
    ''' Delegated in both modes; audio tracks are ripped through CopyFile rather than opened as
    ''' streams.
    ''' </summary>
    Public Overrides Function OpenReadStream(ByVal url As Url, ByVal options As IO.FileOptions) As IO.Stream
        Return massStorage.OpenReadStream(url, options)
    End Function

    ''' <summary>
    ''' There is no cache for optical media, so this is always False and the two cache methods below
    ''' do nothing.
    ''' </summary>
    Public Overrides Function IsCached(ByVal url As Url) As Boolean
        Return False
    End Function

    Public Overrides Sub UpdateCache(ByVal file As MediaFile)
    End Sub

    Public Overrides Sub RemoveFromCache(ByVal file As MediaFile)
    End Sub

    ''' <summary>
    ''' The count includes data tracks; callers use IsAudioTrack to tell them apart.
    ''' </summary>
    Public Function GetNumberOfTracks() As Integer
        Return Bass.BassCd.BASS_CD_GetTracks(DriveIndex)
    End Function

    ''' <summary>
    ''' Treats a BASS track length of -1 as a non-audio track; DetectMediaType, GetCueSheet and
    ''' CopyAudioTracks rely on the same test.
    ''' </summary>
    Public Function IsAudioTrack(ByVal trackIndex As Integer) As Boolean
        Return Bass.BassCd.BASS_CD_GetTrackLength(DriveIndex, trackIndex) <> -1
    End Function

    ''' <summary>
    ''' BASS's hold is released first so the raw device handle in CdTrackReader can be opened. If
    ''' opening the handle or reading the table of contents throws, the result is False.
    ''' </summary>
    Public Function IsDriveExclusiveAccessible() As Boolean
        Bass.BassCd.BASS_CD_Release(DriveIndex)
        Try
            Using reader As CdTrackReader = New CdTrackReader(Me.DriveIdentifier)
                Return reader.IsDriveExclusiveAccessible
            End Using
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Both -1 (non-audio) and 0 come back as 0, so callers can add lengths without checking.
    ''' </summary>
    Public Function GetTrackLength(ByVal trackIndex As Integer) As Integer
        Dim length As Integer = Bass.BassCd.BASS_CD_GetTrackLength(DriveIndex, trackIndex)
        Return If(length <= 0, 0, length)
    End Function

    Public Function GetTrackDuration(ByVal trackIndex As Integer) As Duration
        Dim length As Integer = Bass.BassCd.BASS_CD_GetTrackLength(DriveIndex, trackIndex)
        ' Bytes to milliseconds at 176,400 bytes per second; 10,584,000 bytes gives 60,000 ms.
        Return If(length = -1, CType(0, Duration), New Duration(length * 1000L \ 176400))
    End Function

    Public Function GetTrackPregapFrameCount(ByVal trackIndex As Integer) As Integer
        Dim length As Integer = Bass.BassCd.BASS_CD_GetTrackPregap(DriveIndex, trackIndex)
        ' Bytes to 588-sample sectors, rounding up, at 4 bytes per stereo sample. 352,800 bytes is
        ' 88,200 samples, and (88200 + 587) \ 588 = 150; 353,000 bytes gives 151.
        Return If(length = -1, 0, (length \ 4 + 587) \ 588)
    End Function

    ''' <summary>
    ''' Builds frame positions for every track, including data tracks, at 75 frames per second and
    ''' 588 samples per frame. It also fills the disc id and the total frame count.
    ''' </summary>
    Public Function GetCueSheet() As CueSheet
        Dim cueSheet As New CueSheet

        Dim cddbDiscId As String = GetCddbDiskId()
        If Not String.IsNullOrEmpty(cddbDiscId) Then
            ' GetCddbDiskId joins its parts with '+', so the disc id keeps only the first part; an
            ' id without '+' leaves DiscId unset.
            Dim separatorPos As Integer = cddbDiscId.IndexOf("+"c)
            If separatorPos <> -1 Then cueSheet.DiscId = cddbDiscId.Substring(0, separatorPos)
        End If

        Dim numberOfTracks As Integer = GetNumberOfTracks()
        ' Splits the BASS CDDB2 id on spaces. An empty result becomes a zero-length array, so the
        ' data-track branch below then leaves the byte count at 0.
        Dim cddbTrackOffsets As String = Bass.BassCd.BASS_CD_GetID(DriveIndex, Bass.BassCd.BASSCDId.BASS_CDID_CDDB2)
        Dim cddbTrackOffsetValues As String() = If(String.IsNullOrEmpty(cddbTrackOffsets), New String(-1) {}, cddbTrackOffsets.Split(" "c))

        'Webpage: The preferred logical frame address for LEADIN=0 is -75. Since such an address is not possible in MMC3 the logical
        'frame address of a new session will start at 0, which will result in SCSI direct commands ( e.g. READ ) and 
        'the CFL information in the TOC not matching the LBA used in the physical sector header of the new session. This
        'mismatch must be considered when addressing a CD in such a way. 

        Dim preGapFrameCount As Integer = GetTrackPregapFrameCount(0) - 150
        ' preGapFrameCount counts pregap frames beyond the standard 150. A first-track pregap of
        ' 182 frames gives 32; it can go negative, and only startingFrame is clamped to 0 while
        ' the total below uses the raw value.
        Dim totalByteCount As Integer = 0
        Dim startingFrame As Integer = preGapFrameCount
        If startingFrame < 0 Then startingFrame = 0
        For trackIndex As Integer = 0 To numberOfTracks - 1
            Dim cueSheetTrack As New CueSheetTrack
            cueSheetTrack.StartingFrame = startingFrame
            Dim trackByteCount As Integer = 0
            If Not Me.IsAudioTrack(trackIndex) Then
                cueSheetTrack.Type = CueSheetTrackType.Data

                'calculate the length of the data track
                Dim dataTrackEndFrame As Integer
                ' Element trackIndex + 1 is parsed as the frame where the data track ends; an
                ' index past the end or a non-number leaves trackByteCount at 0.
                If trackIndex + 1 < cddbTrackOffsetValues.Length AndAlso Integer.TryParse(cddbTrackOffsetValues(trackIndex + 1), dataTrackEndFrame) Then
                    'the cddb data offset is based in 75 frames/second, convert to 44100 frames/seconds
                    trackByteCount = (dataTrackEndFrame - 150 - startingFrame) * 588 * 4
                End If
            Else
                cueSheetTrack.Type = CueSheetTrackType.Audio
                cueSheetTrack.TrackNo = trackIndex + 1
                ' Audio tracks take their byte length straight from BASS and are the only ones
                ' given a TrackNo.
                trackByteCount = Bass.BassCd.BASS_CD_GetTrackLength(DriveIndex, trackIndex)
            End If
            ' Rounds bytes up to whole frames: 1,000,000 bytes is 250,000 samples, and (250000 +
            ' 587) \ 588 = 426.
            cueSheetTrack.FrameCount = (trackByteCount \ 4 + 587) \ 588
            totalByteCount += trackByteCount
            startingFrame += cueSheetTrack.FrameCount
            cueSheet.Tracks.Add(cueSheetTrack)
        Next
        ' The total is rounded from the summed bytes, not from the per-track frame counts, and
        ' then the signed pregap frames are added.
        cueSheet.FrameCount = preGapFrameCount + (totalByteCount \ 4 + 587) \ 588

        Return cueSheet
    End Function

    ''' <summary>
    ''' Returns Nothing when BASS reports no CD-TEXT. Each entry has the form "NAME=value"; names
    ''' ending in 0 describe the album, and names with a higher numeric suffix describe that track.
    ''' </summary>
    Public Function GetCdText() As AlbumInformation
        Dim cdText As String() = Bass.BassCd.BASS_CD_GetIDText(DriveIndex)
        If cdText Is Nothing Then Return Nothing

        Dim albumInformation As New AlbumInformation()
        For Each item As String In cdText
            ' Entries without '=' are skipped. Spaces are trimmed only at the end of the name and
            ' the start of the value.
            Dim index As Integer = item.IndexOf("="c)
            If index = -1 Then Continue For

            Dim tagName As String = item.Substring(0, index).TrimEnd()
            Dim tagValue As String = item.Substring(index + 1).TrimStart()

            If String.Compare(tagName, "TITLE0", StringComparison.OrdinalIgnoreCase) = 0 Then
                ' The placeholder strings "Unknown Album", "Unknown Artist" and "Unknown Composer"
                ' are stored as empty strings; the genre is kept as given.
                albumInformation.Name = If(tagValue = "Unknown Album", "", tagValue)
            ElseIf String.Compare(tagName, "PERFORMER0", StringComparison.OrdinalIgnoreCase) = 0 Then
                albumInformation.Artist = If(tagValue = "Unknown Artist", "", tagValue)
            ElseIf String.Compare(tagName, "COMPOSER0", StringComparison.OrdinalIgnoreCase) = 0 Then
                albumInformation.Composer = If(tagValue = "Unknown Composer", "", tagValue)
            ElseIf String.Compare(tagName, "GENRE0", StringComparison.OrdinalIgnoreCase) = 0 Then
                albumInformation.Genre = tagValue
            Else
                ' Walks back from the last character of the name while it sees digits. For
                ' "TITLE3" the walk stops at 'E', so suffixIndex ends at 5 and the suffix "3"
                ' gives track 3. Index 0 is never tested, so a name made only of digits keeps its
                ' first digit.
                Dim suffixIndex As Integer = index - 1
                While suffixIndex > 0 AndAlso Char.IsDigit(tagName(suffixIndex))
                    suffixIndex -= 1
                End While
                suffixIndex += 1

                Dim trackNo As Integer
                ' A zero or non-numeric suffix is ignored, so an unrecognised album-level name
                ' such as "FOO0" sets nothing.
                If Integer.TryParse(tagName.Substring(suffixIndex), trackNo) AndAlso trackNo > 0 Then
                    Dim albumTrack As AlbumTrack = Nothing
                    ' A linear search finds the AlbumTrack already created for this number, so
                    ' several fields for one track land on one object. Tracks are added in the
                    ' order their first entry appears, not sorted.
                    For i As Integer = 0 To albumInformation.Tracks.Count - 1
                        If albumInformation.Tracks(i).TrackNo = trackNo Then
                            albumTrack = albumInformation.Tracks(i)
                            Exit For
                        End If
                    Next
                    If albumTrack Is Nothing Then
                        albumTrack = New AlbumTrack()
                        albumInformation.Tracks.Add(albumTrack)
                        albumTrack.TrackNo = trackNo
                    End If

                    ' Strips the digits to compare the base name. An unknown base name still
                    ' creates the track entry above but sets no field on it.
                    tagName = tagName.Substring(0, suffixIndex)
                    If String.Compare(tagName, "TITLE", StringComparison.OrdinalIgnoreCase) = 0 Then
                        albumTrack.Title = tagValue
                    ElseIf String.Compare(tagName, "PERFORMER", StringComparison.OrdinalIgnoreCase) = 0 Then
                        albumTrack.DisplayArtist = tagValue
                    ElseIf String.Compare(tagName, "COMPOSER", StringComparison.OrdinalIgnoreCase) = 0 Then
                        albumTrack(TagCode.Composer) = tagValue
                    ElseIf String.Compare(tagName, "SONGWRITER", StringComparison.OrdinalIgnoreCase) = 0 Then
                        albumTrack(TagCode.Lyricist) = tagValue
                    ElseIf String.Compare(tagName, "GENRE", StringComparison.OrdinalIgnoreCase) = 0 Then
                        albumTrack(TagCode.Genre) = tagValue
                    ElseIf String.Compare(tagName, "MESSAGE", StringComparison.OrdinalIgnoreCase) = 0 Then
                        albumTrack(TagCode.Comment) = tagValue
                    End If
                End If
            End If
        Next

        Return albumInformation
    End Function

    Public Function GetSpinSpeed() As Single
        Return Bass.BassCd.BASS_CD_GetSpeedFactor(DriveIndex)
    End Function

    ''' <summary>
    ''' Rips one track into its own WAV file by passing a one-element list to CopyAudioTracks.
    ''' </summary>
    Public Function CopyAudioTrack(ByVal sessionId As Integer, ByVal trackIndex As Integer, ByVal outputUrl As Url) As List(Of CdStorageTrackError)
        Return CopyAudioTracks(sessionId, New Integer() {trackIndex}, outputUrl)
    End Function

    ''' <summary>
    ''' Rips several tracks into one WAV file. With more than one index, CopyAudioTracks writes the
    ''' disc pregap and sizes the file for the whole disc.
    ''' </summary>
    Public Function CopyAudioAlbum(ByVal sessionId As Integer, ByVal trackIndices As List(Of Integer), ByVal outputUrl As Url) As List(Of CdStorageTrackError)
        Return CopyAudioTracks(sessionId, trackIndices, outputUrl)
    End Function

#Region "CopyAudioTracks and Private Methods"
    ''' <summary>
    ''' Works in up to three phases: rip the requested tracks to the WAV file, reread them from disc
    ''' and compare with the file when VerifyRip is set, then run sector recovery when the
    ''' comparison flagged sectors. trackIndices must not be empty, since the stream opens on its
    ''' first element. The returned list holds only tracks with sectors still unvalidated after
    ''' recovery and is empty when VerifyRip is off.
    ''' </summary>
    Private Function CopyAudioTracks(ByVal sessionId As Integer, ByVal trackIndices As IList(Of Integer), ByVal outputUrl As Url) As List(Of CdStorageTrackError)
        ' VB Static locals keep their values between calls on the same instance. The session and
        ' track ids decide whether the saved tail bytes may be written at the start of the next
        ' track. The speed figures give a running average that survives across calls in one
        ' session.
        Static lastRipSessionId As Integer
        Static lastRipTrackIndex As Integer
        Static lastRipTailBytes As Byte()
        Static lastVerifySessionId As Integer
        Static lastVerifyTrackIndex As Integer
        Static lastVerifyTailBytes As Byte()
        Static speedSampleCount As Integer
        Static speedElapsedTicks As Long
        Static speedByteCount As Integer
        Static speedAverageCount As Integer
        Static averageSpeed As Double
        Static lastSpeed As Double

        Dim ripSpeed As Integer
        ' A rip-speed cap is applied only when it is below the drive's maximum. Otherwise -1 is
        ' passed to BASS and ripSpeed records the drive maximum, which recovery later halves.
        If MaximumRipSpeed > 0 AndAlso MaximumRipSpeed < MaximumDriveSpeed Then
            ripSpeed = MaximumRipSpeed
            Bass.BassCd.BASS_CD_SetSpeed(DriveIndex, ripSpeed)
        Else
            ripSpeed = MaximumDriveSpeed
            Bass.BassCd.BASS_CD_SetSpeed(DriveIndex, -1)
        End If
        Dim streamFlags As Bass.BASSFlag = Bass.BASSFlag.BASS_STREAM_DECODE
        ' Asking BASS for C2 data makes the stream deliver 2648 bytes per sector instead of 2352;
        ' ReadCdStream strips the extra bytes.
        If VerifyRip AndAlso VerifyC2Errors Then
            streamFlags = streamFlags Or Bass.BASSFlag.BASS_CD_C2ERRORS
        End If
        ' One decode stream is opened on the first requested track and retargeted with
        ' BASS_CD_StreamSetTrack for each later one. A handle of 0 raises CdReadException before
        ' any file is created.
        Dim streamHandle As Integer = Bass.BassCd.BASS_CD_StreamCreate(DriveIndex, trackIndices(0), streamFlags)
        If streamHandle = 0 Then Throw New CdReadException("Unable to open CD track")

        Dim readOffset As Integer
        If DriveReadOffset = Integer.MinValue Then
            readOffset = 0
        Else
            readOffset = DriveReadOffset
        End If
        Dim numberOfTracks As Integer = GetNumberOfTracks()
        ' trackStartPositions holds each audio track's byte position on the disc. Counting starts
        ' after any pregap beyond the standard 150 sectors (150 * 2352 = 352,800 bytes). Data
        ' tracks keep 0 and do not advance discPosition; with a 160-sector pregap, track 0 starts
        ' at 23,520.
        Dim trackStartPositions(numberOfTracks - 1) As Integer
        Dim lastAudioTrackIndex As Integer = 0
        Dim pregapByteCount As Integer = Bass.BassCd.BASS_CD_GetTrackPregap(DriveIndex, 0) - 352800
        If pregapByteCount < 0 Then pregapByteCount = 0
        Dim discPosition As Integer = pregapByteCount
        For trackIndex As Integer = 0 To numberOfTracks - 1
            Dim trackLength As Integer = Bass.BassCd.BASS_CD_GetTrackLength(DriveIndex, trackIndex)
            If trackLength <> -1 Then
                lastAudioTrackIndex = trackIndex
                trackStartPositions(trackIndex) = discPosition
                discPosition += trackLength
            End If
        Next

        Dim isAlbum As Boolean = trackIndices.Count > 1
        Dim trackErrors As New List(Of CdStorageTrackError)
        Dim badSectors As New Dictionary(Of Integer, BadSectorInformation)
        Dim tracksWithErrors As New List(Of Integer)
        ' 61,152 bytes is exactly 26 sectors of 2352 bytes. ExhaustCdDriveCache reuses this buffer
        ' for reads of up to 26 sectors.
        Dim buffer(61151) As Byte
        ' A new session restarts the speed average. Within one session it keeps building across
        ' calls.
        If sessionId <> lastRipSessionId Then
            speedSampleCount = 0
            speedElapsedTicks = 0
            speedByteCount = 0
            speedAverageCount = 0
            averageSpeed = 0
            lastSpeed = 0
        End If
        Dim totalBytesRead As Integer = 0
        Try
            ' The output is created or overwritten with FileShare.None, so nothing else can open
            ' it until the rip phase ends; the Using closes it before verification reopens it.
            Using outputStream As IO.FileStream = Win32.NativeIO.File.OpenWriteStream(outputUrl, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None, 65536, False)
                Dim outputLength As Long
                ' An album's data length is discPosition, covering pregap and all audio tracks. A
                ' single track uses the stream length, converted back to audio bytes when C2 data
                ' is on: 2,648,000 bytes gives 1000 sectors, or 2,352,000.
                If isAlbum Then
                    outputLength = discPosition
                Else
                    outputLength = Bass.BASS_ChannelGetLength(streamHandle, Bass.BASSMode.BASS_POS_BYTES)
                    If VerifyRip AndAlso VerifyC2Errors Then
                        outputLength = outputLength \ 2648 * 2352
                    End If
                    ' With a positive offset, the last audio track has no following track to
                    ' borrow its final bytes from, so the file is shorter by the offset bytes: 6
                    ' samples removes 24.
                    If DriveReadOffset > 0 AndAlso trackIndices(0) = lastAudioTrackIndex Then
                        outputLength -= DriveReadOffset * 4
                    End If
                End If
                ' The file is sized up front to the 44-byte WAV header plus the audio. The header
                ' is given the count of 4-byte stereo sample frames.
                outputStream.SetLength(outputLength + 44)
                Dim waveHeader As Byte() = WaveForm.CreateWaveHeader(44100, 2, CInt(outputLength \ 4), 16)
                outputStream.Write(waveHeader, 0, 44)
                ' Album files start with zeros for the extra pregap, which puts each track at its
                ' disc position relative to the file's audio start.
                If isAlbum Then
                    For index As Integer = 0 To pregapByteCount - 1
                        outputStream.WriteByte(0)
                    Next
                End If

                Dim lastReadCount As Integer = 0
                For Each trackIndex As Integer In trackIndices
                    ' A failed track switch aborts the rip. The C2 buffer indexes are cleared so
                    ' no bytes left from the previous track are served.
                    If Not Bass.BassCd.BASS_CD_StreamSetTrack(streamHandle, trackIndex) Then Throw New InvalidOperationException
                    bufferWithC2ReadPosition = 0
                    bufferWithC2ReadLength = 0
                    Dim trackLength As Integer = Bass.BassCd.BASS_CD_GetTrackLength(DriveIndex, trackIndex)
                    Dim trackPosition As Integer = 0
                    Dim trackEndPosition As Integer = trackLength
                    ' With a negative offset, the track's last |offset|*4 bytes are held back by
                    ' lowering trackEndPosition. An equal-sized lead-in is written first: zeros
                    ' for track 0, a new session or a non-consecutive track, otherwise the tail
                    ' saved from the previous track. Offset -30 gives 120 bytes.
                    If readOffset < 0 Then
                        trackEndPosition += readOffset * 4
                        If trackIndex = 0 OrElse sessionId <> lastRipSessionId OrElse trackIndex <> lastRipTrackIndex + 1 Then
                            For index As Integer = 1 To readOffset * -4
                                outputStream.WriteByte(0)
                            Next
                        Else
                            For index As Integer = 0 To lastRipTailBytes.Length - 1
                                outputStream.WriteByte(lastRipTailBytes(index))
                            Next
                        End If
                    ElseIf readOffset > 0 Then
                        ' With a positive offset, the first offset*4 bytes of the track are read
                        ' and thrown away. They still count in trackPosition, so the loop stops
                        ' writing at the track's real end, and the gap is filled from the next
                        ' track afterwards.
                        Dim offsetResult As ReadCdStreamResult = ReadCdStream(streamHandle, buffer, readOffset * 4)
                        totalBytesRead += offsetResult.ReadCount
                        trackPosition += offsetResult.ReadCount
                    End If
                    ' Recorded before the read loop so the next track's lead-in decision sees this
                    ' session, even if this track fails partway.
                    lastRipSessionId = sessionId
                    RaiseEvent RipStarted(trackIndex)

                    Do
                        ' Only the time spent inside ReadCdStream is counted, so file writes do
                        ' not lower the speed figure.
                        Dim startTicks As Long = Now.Ticks
                        Dim readResult As ReadCdStreamResult = ReadCdStream(streamHandle, buffer, buffer.Length)
                        If readResult.ReadCount = -1 Then Exit Do
                        speedElapsedTicks += Now.Ticks - startTicks
                        totalBytesRead += readResult.ReadCount
                        speedByteCount += readResult.ReadCount
                        ' A sample is taken every tenth read. For example, 611,520 bytes in 0.5 s
                        ' gives 611520 / 1024 / 0.5 / 176.4 ≈ 6.77, the speed as a multiple of
                        ' 176.4.
                        If speedSampleCount = 9 Then
                            Dim speed As Double
                            If speedElapsedTicks = 0 Then
                                speed = 0
                            Else
                                speed = speedByteCount / 1024 / (speedElapsedTicks / 10000000) / 176.4
                            End If
                            ' A running mean whose weight stops growing at 10. After that each
                            ' sample counts 1/11: an average of 4.0 with a new sample of 6.2
                            ' becomes (40 + 6.2) / 11 = 4.2.
                            averageSpeed = (averageSpeed * speedAverageCount + speed) / (speedAverageCount + 1)
                            If speedAverageCount < 10 Then speedAverageCount += 1
                            speedElapsedTicks = 0
                            speedByteCount = 0
                            speedSampleCount = 0
                        Else
                            speedSampleCount += 1
                        End If
                        lastReadCount = readResult.ReadCount
                        ' A whole read is written while it stays before trackEndPosition. The read
                        ' that crosses it is cut to the remainder, and reads wholly past it write
                        ' nothing, which is how the held-back tail is dropped.
                        If trackPosition + readResult.ReadCount < trackEndPosition Then
                            outputStream.Write(buffer, 0, readResult.ReadCount)
                        ElseIf trackEndPosition > trackPosition Then
                            outputStream.Write(buffer, 0, trackEndPosition - trackPosition)
                        End If
                        trackPosition += readResult.ReadCount
                        ' speedSampleCount passes 4 and 9 in each ten-read cycle, so progress is
                        ' raised twice per ten reads.
                        If speedSampleCount Mod 5 = 4 Then
                            RaiseEvent RipProgressChange(trackIndex, CInt(trackPosition * 100L \ trackLength), averageSpeed, totalBytesRead)
                        End If
                    Loop

                    ' For a positive offset, the first offset*4 bytes of the following track
                    ' complete this track's data. This is skipped for the disc's final track or
                    ' when the switch fails; the next loop pass switches to that track again
                    ' anyway.
                    If readOffset > 0 Then
                        If trackIndex < numberOfTracks - 1 AndAlso Bass.BassCd.BASS_CD_StreamSetTrack(streamHandle, trackIndex + 1) Then
                            bufferWithC2ReadPosition = 0
                            bufferWithC2ReadLength = 0
                            lastReadCount = ReadCdStream(streamHandle, buffer, readOffset * 4).ReadCount
                            If lastReadCount > 0 Then
                                totalBytesRead += lastReadCount
                                outputStream.Write(buffer, 0, lastReadCount)
                            End If
                        End If
                    ElseIf readOffset < 0 Then
                        ' Saves the last |offset|*4 bytes read for this track. If the final read
                        ' returned fewer bytes, the front of the tail comes from the end of the
                        ' buffer, which still holds the previous full read. For a 120-byte tail
                        ' and a 50-byte last read, position -70 maps to buffer(61082).
                        lastRipTrackIndex = trackIndex
                        lastRipTailBytes = New Byte(readOffset * -4 - 1) {}
                        Dim tailIndex As Integer = 0
                        For position As Integer = lastReadCount - lastRipTailBytes.Length To lastReadCount - 1
                            If position >= 0 Then
                                lastRipTailBytes(tailIndex) = buffer(position)
                            Else
                                lastRipTailBytes(tailIndex) = buffer(buffer.Length + position)
                            End If
                            tailIndex += 1
                        Next
                    End If
                    RaiseEvent RipCompleted(trackIndex)
                Next
            End Using

            ' Without verification the rip ends here with an empty error list; the Finally below
            ' still frees the stream and the C2 buffer.
            If Not VerifyRip Then Return trackErrors

            Dim verifyBuffer(61151) As Byte
            Using verifyStream As IO.Stream = StorageManager.OpenReadStream(outputUrl, IO.FileOptions.SequentialScan)
                ' Skips the WAV header, and for an album the pregap zeros, so the file lines up
                ' with the first track's data.
                verifyStream.Read(verifyBuffer, 0, 44)
                If isAlbum Then
                    For index As Integer = 0 To pregapByteCount - 1
                        verifyStream.ReadByte()
                    Next
                End If

                Dim lastVerifyReadCount As Integer = 0
                For Each trackIndex As Integer In trackIndices
                    If Not Bass.BassCd.BASS_CD_StreamSetTrack(streamHandle, trackIndex) Then Throw New InvalidOperationException
                    bufferWithC2ReadPosition = 0
                    bufferWithC2ReadLength = 0
                    Dim mismatchedByteCount As Integer = 0
                    Dim c2ErrorCount As Integer = 0
                    Dim trackLength As Integer = Bass.BassCd.BASS_CD_GetTrackLength(DriveIndex, trackIndex)
                    Dim trackPosition As Integer = 0
                    Dim trackEndPosition As Integer = trackLength
                    ' For a negative offset, the lead-in bytes are read from the file. They are
                    ' checked against the saved verify tail only when this track follows the
                    ' previously verified one in the same session; zero lead-ins are not compared.
                    If readOffset < 0 Then
                        trackEndPosition += readOffset * 4
                        Dim offsetReadCount As Integer = verifyStream.Read(verifyBuffer, 0, readOffset * -4)
                        If trackIndex > 0 AndAlso sessionId = lastVerifySessionId AndAlso trackIndex = lastVerifyTrackIndex + 1 Then
                            mismatchedByteCount += GetMismatchedByteCount(trackStartPositions(trackIndex), readOffset * 4, verifyBuffer, offsetReadCount, lastVerifyTailBytes, lastVerifyTailBytes.Length, badSectors)
                        End If
                    ElseIf readOffset > 0 Then
                        ' A positive offset again discards the track's first bytes from the disc,
                        ' keeping disc and file in step as in the rip loop.
                        Dim offsetResult As ReadCdStreamResult = ReadCdStream(streamHandle, buffer, readOffset * 4)
                        totalBytesRead += offsetResult.ReadCount
                        trackPosition += offsetResult.ReadCount
                    End If
                    lastVerifySessionId = sessionId
                    RaiseEvent VerifyStarted(trackIndex)

                    Do
                        Dim startTicks As Long = Now.Ticks
                        Dim readResult As ReadCdStreamResult = ReadCdStream(streamHandle, buffer, buffer.Length)
                        If readResult.ReadCount = -1 Then Exit Do
                        speedElapsedTicks += Now.Ticks - startTicks
                        totalBytesRead += readResult.ReadCount
                        speedByteCount += readResult.ReadCount
                        If speedSampleCount = 9 Then
                            Dim speed As Double
                            If speedElapsedTicks = 0 Then
                                speed = 0
                            Else
                                speed = speedByteCount / 1024 / (speedElapsedTicks / 10000000) / 176.4
                            End If
                            averageSpeed = (averageSpeed * speedAverageCount + speed) / (speedAverageCount + 1)
                            If speedAverageCount < 10 Then speedAverageCount += 1
                            speedElapsedTicks = 0
                            speedByteCount = 0
                            speedSampleCount = 0
                        Else
                            speedSampleCount += 1
                        End If
                        ' C2 positions are turned into sector numbers before the byte comparison,
                        ' so a sector can be flagged by either test.
                        If readResult.PositionsWithC2Error IsNot Nothing Then
                            RecordBadSectors(trackStartPositions(trackIndex), trackPosition, readResult.PositionsWithC2Error, badSectors)
                            c2ErrorCount += readResult.PositionsWithC2Error.Count
                        End If
                        lastVerifyReadCount = readResult.ReadCount
                        Dim verifyReadCount As Integer
                        ' Reads from the file exactly as many bytes as the rip loop wrote for this
                        ' read, so later reads stay aligned with the disc stream.
                        If trackPosition + readResult.ReadCount < trackEndPosition Then
                            verifyReadCount = verifyStream.Read(verifyBuffer, 0, readResult.ReadCount)
                        ElseIf trackEndPosition > trackPosition Then
                            verifyReadCount = verifyStream.Read(verifyBuffer, 0, trackEndPosition - trackPosition)
                        Else
                            verifyReadCount = 0
                        End If
                        ' Compares the bytes taken from the file with the same number of disc
                        ' bytes. Every differing byte adds to the count and marks its sector as
                        ' bad.
                        mismatchedByteCount += GetMismatchedByteCount(trackStartPositions(trackIndex), trackPosition, verifyBuffer, verifyReadCount, buffer, verifyReadCount, badSectors)
                        trackPosition += readResult.ReadCount
                        If speedSampleCount Mod 5 = 4 Then
                            RaiseEvent VerifyProgressChange(trackIndex, CInt(trackPosition * 100L \ trackLength), averageSpeed, totalBytesRead)
                        End If
                    Loop

                    ' Checks the next-track bytes appended after a track ripped with a positive
                    ' offset. Their disc positions are counted from the next track's start.
                    If readOffset > 0 Then
                        If trackIndex < numberOfTracks - 1 AndAlso Bass.BassCd.BASS_CD_StreamSetTrack(streamHandle, trackIndex + 1) Then
                            lastVerifyReadCount = ReadCdStream(streamHandle, buffer, readOffset * 4).ReadCount
                            If lastVerifyReadCount > 0 Then
                                totalBytesRead += lastVerifyReadCount
                                Dim offsetReadCount As Integer = verifyStream.Read(verifyBuffer, 0, lastVerifyReadCount)
                                mismatchedByteCount += GetMismatchedByteCount(trackStartPositions(trackIndex + 1), 0, verifyBuffer, offsetReadCount, buffer, lastVerifyReadCount, badSectors)
                            End If
                        End If
                    ElseIf readOffset < 0 Then
                        ' Saves the verify tail the same way as the rip tail, so the next
                        ' consecutive track's lead-in can be compared.
                        lastVerifyTrackIndex = trackIndex
                        lastVerifyTailBytes = New Byte(-readOffset * 4 - 1) {}
                        Dim tailIndex As Integer = 0
                        For position As Integer = lastVerifyReadCount - lastRipTailBytes.Length To lastVerifyReadCount - 1
                            If position >= 0 Then
                                lastVerifyTailBytes(tailIndex) = buffer(position)
                            Else
                                lastVerifyTailBytes(tailIndex) = buffer(buffer.Length + position)
                            End If
                            tailIndex += 1
                        Next
                    End If
                    ' Tracks are recorded here so that recovery can later report those whose
                    ' flagged sectors were all resolved.
                    If mismatchedByteCount > 0 OrElse c2ErrorCount > 0 Then
                        tracksWithErrors.Add(trackIndex)
                    End If
                    RaiseEvent VerifyCompleted(trackIndex, mismatchedByteCount, trackLength, c2ErrorCount)
                Next
            End Using
        Finally
            ' Runs on success and on failure. The C2 buffer is dropped, and the BASS stream is
            ' freed before recovery opens the drive through raw device I/O.
            bufferWithC2 = Nothing
            Bass.BASS_StreamFree(streamHandle)
        End Try

        If badSectors.Count > 0 Then
            RaiseEvent RecoveryStarted()
            ' The disc byte position of the file's first audio byte: track 0's start for an album,
            ' the single track's start otherwise. It is subtracted from a sector's byte position
            ' to find its offset in the file.
            Dim trackSectorOffset As Integer
            If isAlbum Then
                trackSectorOffset = trackStartPositions(0)
            Else
                trackSectorOffset = trackStartPositions(trackIndices(0))
            End If
            ' Recovery reads at half the rip speed with the BASS cache off, and BASS releases the
            ' drive so CdTrackReader can open it. Cache and speed are restored in the outer
            ' Finally, to the drive maximum.
            Bass.BassCd.BASS_CD_SetSpeed(DriveIndex, CInt(ripSpeed * 0.5))
            Bass.BassCd.BASS_CD_SetCache(DriveIndex, False)
            Bass.BassCd.BASS_CD_Release(DriveIndex)
            Try
                ' Scratch file holding every read of every bad sector, 2352 bytes each. Entry n of
                ' a sector's VerificationFilePositions is read n, and read 0 is the copy taken
                ' from the ripped file.
                Dim verificationFileName As String = IO.Path.GetTempFileName()
                Dim sectorBuffer(2351) As Byte
                Dim compareBuffer(2351) As Byte
                Try
                    Using trackReader As New CdTrackReader(DriveIdentifier)
                        Using verificationStream As IO.FileStream = Win32.NativeIO.File.OpenWriteStream(CType(verificationFileName, Url), IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None, 4096, False)
                            ' Space is reserved for nine reads per sector. Later writes past that
                            ' simply grow the file.
                            verificationStream.SetLength(badSectors.Count * 2352 * 9)
                            Dim verificationPosition As Integer = 0
                            Using sourceStream As IO.Stream = StorageManager.OpenReadStream(outputUrl, IO.FileOptions.RandomAccess)
                                For Each badSector As BadSectorInformation In badSectors.Values
                                    If badSector.ValidateState = BadSectorValidateState.Pending Then
                                        ' Read 0 is copied from the rip only for sectors after 0
                                        ' or when the drive offset is not positive.
                                        If badSector.Sector > 0 OrElse DriveReadOffset <= 0 Then
                                            ' Maps a disc sector to its offset in the WAV file.
                                            ' With offset 6 (24 bytes), sector 100 and a track
                                            ' offset of 0, this gives 44 - 24 + 235,200 = 235,220.
                                            ' A result inside the header is moved to 44, with the
                                            ' skipped bytes zero-filled at the start of
                                            ' sectorBuffer.
                                            Dim filePosition As Integer = 44 - readOffset * 4 + badSector.Sector * 2352 - trackSectorOffset
                                            Dim bufferOffset As Integer
                                            If filePosition >= 44 Then
                                                bufferOffset = 0
                                            Else
                                                bufferOffset = 44 - filePosition
                                                filePosition = 44
                                                Array.Clear(sectorBuffer, 0, sectorBuffer.Length)
                                            End If
                                            sourceStream.Seek(filePosition, IO.SeekOrigin.Begin)
                                            sourceStream.Read(sectorBuffer, bufferOffset, 2352 - bufferOffset)
                                            verificationStream.Write(sectorBuffer, 0, 2352)
                                            badSector.VerificationFilePositions = New List(Of Integer) From {verificationPosition}
                                            verificationPosition += 2352
                                        End If
                                    End If
                                Next
                            End Using

                            ' Seven rereads per sector (reads 1 to 7) are stored without
                            ' comparing. After each pass the drive cache is flooded with other
                            ' sectors so the next pass reads the disc again.
                            For pass As Integer = 1 To 7
                                For Each badSector As BadSectorInformation In badSectors.Values
                                    If badSector.ValidateState = BadSectorValidateState.Pending Then
                                        trackReader.GetData(badSector.Sector, sectorBuffer)
                                        verificationStream.Write(sectorBuffer, 0, 2352)
                                        badSector.VerificationFilePositions.Add(verificationPosition)
                                        verificationPosition += 2352
                                    End If
                                Next
                                ExhaustCdDriveCache(trackReader, badSectors, buffer)
                            Next

                            ' Each of up to nine passes adds one more read per pending sector and
                            ' compares it with the earlier ones. A sector is validated once eight
                            ' reads agree.
                            For pass As Integer = 1 To 9
                                ' Reads 0 to 7 are already stored, so pass 1 appends read 8 and
                                ' pass 9 appends read 16; readIndex equals the new entry's index
                                ' in VerificationFilePositions.
                                Dim readIndex As Integer = 7 + pass
                                Dim validatedSectors As New List(Of Integer)
                                For Each badSector As BadSectorInformation In badSectors.Values
                                    If badSector.ValidateState = BadSectorValidateState.Pending Then
                                        trackReader.GetData(badSector.Sector, sectorBuffer)
                                        verificationStream.Seek(verificationPosition, IO.SeekOrigin.Begin)
                                        verificationStream.Write(sectorBuffer, 0, 2352)
                                        badSector.VerificationFilePositions.Add(verificationPosition)
                                        verificationPosition += 2352
                                        ' The new read is compared with every earlier read of this
                                        ' sector, in ascending order.
                                        For previousIndex As Integer = 0 To badSector.VerificationFilePositions.Count - 2
                                            Dim matchList As List(Of Integer) = Nothing
                                            Dim matchIndex As Integer = -1
                                            For Each matchGroup As List(Of Integer) In badSector.Matches
                                                matchIndex = matchGroup.IndexOf(previousIndex)
                                                If matchIndex <> -1 Then
                                                    matchList = matchGroup
                                                    Exit For
                                                End If
                                            Next
                                            ' An earlier read is compared only if it belongs to no
                                            ' group (-1) or starts one (0). Other members have
                                            ' bytes identical to their group's first read, so
                                            ' comparing them again adds nothing.
                                            If matchIndex <= 0 Then
                                                Dim previousPosition As Integer = badSector.VerificationFilePositions(previousIndex)
                                                verificationStream.Seek(previousPosition, IO.SeekOrigin.Begin)
                                                verificationStream.Read(compareBuffer, 0, 2352)
                                                Dim isMatch As Boolean = True
                                                For byteIndex As Integer = 0 To 2351
                                                    If compareBuffer(byteIndex) <> sectorBuffer(byteIndex) Then
                                                        isMatch = False
                                                        Exit For
                                                    End If
                                                Next
                                                ' On a match with an existing group the new read
                                                ' joins it. Eight members validate the sector, and
                                                ' the file is patched only if the group does not
                                                ' start with read 0, which means the ripped bytes
                                                ' were not among the agreeing reads.
                                                If isMatch Then
                                                    If matchList IsNot Nothing Then
                                                        matchList.Add(readIndex)
                                                        If matchList.Count = 8 Then
                                                            badSector.ValidateState = BadSectorValidateState.Validated
                                                            If matchList(0) <> 0 Then
                                                                UpdateSourceFile(outputUrl, badSector, sectorBuffer, trackSectorOffset)
                                                            End If
                                                            validatedSectors.Add(badSector.Sector)
                                                        End If
                                                    Else
                                                        ' The earlier read is in no group. It joins the
                                                        ' group the new read already joined in this pass, or
                                                        ' else the two form a new pair.
                                                        For Each matchGroup As List(Of Integer) In badSector.Matches
                                                            matchIndex = matchGroup.IndexOf(readIndex)
                                                            If matchIndex <> -1 Then
                                                                matchList = matchGroup
                                                                Exit For
                                                            End If
                                                        Next
                                                        If matchList IsNot Nothing Then
                                                            matchList.Add(previousIndex)
                                                            If matchList.Count = 8 Then
                                                                badSector.ValidateState = BadSectorValidateState.Validated
                                                                If matchList(0) <> 0 Then
                                                                    UpdateSourceFile(outputUrl, badSector, sectorBuffer, trackSectorOffset)
                                                                End If
                                                                validatedSectors.Add(badSector.Sector)
                                                            End If
                                                        Else
                                                            matchList = New List(Of Integer)
                                                            matchList.Add(previousIndex)
                                                            matchList.Add(readIndex)
                                                            badSector.Matches.Add(matchList)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                                ' Validated sectors are removed after the pass, not while
                                ' badSectors.Values is being enumerated. The passes stop early
                                ' once none are left.
                                For Each sector As Integer In validatedSectors
                                    badSectors.Remove(sector)
                                Next
                                If badSectors.Count = 0 Then Exit For
                            Next

                            ' Every sector still pending counts as a failure of the track
                            ' containing it. The file is patched with the most agreed-upon bytes
                            ' where that differs from the rip.
                            Dim trackErrorsByIndex As New Dictionary(Of Integer, CdStorageTrackError)
                            For Each badSector As BadSectorInformation In badSectors.Values
                                Dim sectorPosition As Integer = badSector.Sector * 2352
                                Dim errorTrackIndex As Integer = numberOfTracks - 1
                                Dim trackError As CdStorageTrackError = Nothing
                                ' Finds the first track starting after the sector's byte position
                                ' and charges the one before it. With starts 0, 1,000,000 and
                                ' 2,500,000, sector 500 (byte 1,176,000) goes to track 1;
                                ' otherwise the last track is used.
                                For index As Integer = 1 To numberOfTracks - 1
                                    If trackStartPositions(index) > sectorPosition Then
                                        errorTrackIndex = index - 1
                                        Exit For
                                    End If
                                Next
                                ' A track with an unresolved sector is dropped from
                                ' tracksWithErrors, so it gets no RecoveryVerifyStatusChanged
                                ' event.
                                tracksWithErrors.Remove(errorTrackIndex)
                                If Not trackErrorsByIndex.TryGetValue(errorTrackIndex, trackError) Then
                                    trackError = New CdStorageTrackError(errorTrackIndex, 1)
                                    trackErrorsByIndex.Add(errorTrackIndex, trackError)
                                Else
                                    trackError.FailedSectorCount += 1
                                End If
                                ' Best-effort repair: the largest match group wins, and ties keep
                                ' the earlier group. A group led by read 0 leaves the file as
                                ' ripped; a sector with no groups is left untouched.
                                If badSector.Matches IsNot Nothing AndAlso badSector.Matches.Count > 0 Then
                                    Dim bestMatch As List(Of Integer) = badSector.Matches(0)
                                    For Each matchGroup As List(Of Integer) In badSector.Matches
                                        If matchGroup.Count > bestMatch.Count Then
                                            bestMatch = matchGroup
                                        End If
                                    Next
                                    If bestMatch(0) <> 0 Then
                                        verificationStream.Seek(badSector.VerificationFilePositions(bestMatch(0)), IO.SeekOrigin.Begin)
                                        verificationStream.Read(sectorBuffer, 0, 2352)
                                        UpdateSourceFile(outputUrl, badSector, sectorBuffer, trackSectorOffset)
                                    End If
                                End If
                            Next
                            ' The tracks still listed had mismatches or C2 errors during
                            ' verification, but every flagged sector in them was validated.
                            For Each trackIndex As Integer In tracksWithErrors
                                RaiseEvent RecoveryVerifyStatusChanged(trackIndex)
                            Next
                            trackErrors.AddRange(trackErrorsByIndex.Values)
                            RaiseEvent RecoveryCompleted(badSectors.Count)
                        End Using
                    End Using
                Catch ex As Threading.ThreadAbortException
                Catch ex As Exception
                    ' Any other exception is logged, and RecoveryCompleted is still raised with
                    ' the remaining count. A thread abort skips both.
                    ErrorHandler.LogError(ex)
                    RaiseEvent RecoveryCompleted(badSectors.Count)
                Finally
                    ' The scratch file is deleted whether recovery finishes, fails or is aborted.
                    StorageManager.DeleteFile(CType(verificationFileName, Url), True, True)
                End Try
            Finally
                Bass.BassCd.BASS_CD_SetCache(DriveIndex, True)
                Bass.BassCd.BASS_CD_SetSpeed(DriveIndex, MaximumDriveSpeed)
            End Try
        End If
        ' Holds only the tracks charged with unresolved sectors. It is empty when recovery
        ' resolved every sector or when no sector was flagged.
        Return trackErrors
    End Function

    ''' <summary>
    ''' Fills buffer with up to readCount audio bytes and reports -1 when the stream had already
    ''' stopped before any byte was copied. In C2 mode it also lists the buffer offsets of sectors
    ''' whose C2 bytes are nonzero.
    ''' </summary>
    Private Function ReadCdStream(ByVal streamHandle As Integer, ByVal buffer As Byte(), ByVal readCount As Integer) As ReadCdStreamResult
        Dim result As ReadCdStreamResult = Nothing
        ' Without C2 data the BASS byte count is passed through unchanged, including any -1 that
        ' BASS returns.
        If Not VerifyC2Errors OrElse Not VerifyRip Then
            If Bass.BASS_ChannelIsActive(streamHandle) = Bass.BASSActive.BASS_ACTIVE_STOPPED Then
                result.ReadCount = -1
            Else
                result.ReadCount = Bass.BASS_ChannelGetData(streamHandle, buffer, readCount)
            End If
        Else
            ' With C2 data BASS delivers sectors of 2648 bytes: 2352 of audio followed by 296 of
            ' C2 information. Only the audio part is copied, and a request can span several BASS
            ' reads.
            Dim remainingCount As Integer = readCount
            While remainingCount > 0
                ' The internal buffer is refilled once everything in it has been handed out. It is
                ' allocated on first use at 26 sectors (26 * 2648 = 68,848 bytes) and freed by
                ' CopyAudioTracks.
                If bufferWithC2ReadPosition >= bufferWithC2ReadLength Then
                    bufferWithC2ReadPosition = 0
                    If bufferWithC2 Is Nothing Then
                        bufferWithC2 = New Byte(68847) {}
                    End If
                    If Bass.BASS_ChannelIsActive(streamHandle) = Bass.BASSActive.BASS_ACTIVE_STOPPED Then
                        ' Once the stream stops, a call that copied something returns its partial
                        ' count, and the next call returns -1.
                        If result.ReadCount = 0 Then result.ReadCount = -1
                        bufferWithC2ReadLength = 0
                        Exit While
                    End If
                    bufferWithC2ReadLength = Bass.BASS_ChannelGetData(streamHandle, bufferWithC2, 68848)
                    ' The offset arithmetic below assumes whole 2648-byte sectors, so a partial
                    ' sector from BASS aborts with IOException.
                    If bufferWithC2ReadLength Mod 2648 <> 0 Then Throw New IO.IOException
                End If
                ' Counts the audio bytes left in the current sector. At position 2648 + 1000, the
                ' sector starts at 2648 and its audio ends at 2648 + 2352, leaving 1352.
                Dim sectorRemainingCount As Integer = bufferWithC2ReadPosition \ 2648 * 2648 + 2648 - 296 - bufferWithC2ReadPosition
                Dim copyCount As Integer
                If remainingCount <= sectorRemainingCount Then
                    copyCount = remainingCount
                Else
                    copyCount = sectorRemainingCount
                End If
                System.Buffer.BlockCopy(bufferWithC2, bufferWithC2ReadPosition, buffer, result.ReadCount, copyCount)
                bufferWithC2ReadPosition += copyCount
                If copyCount >= sectorRemainingCount Then
                    ' Once a sector's audio has been fully copied, its 296 trailing bytes are
                    ' checked. One byte is tested first as a shortcut; if it is zero the whole
                    ' block is scanned, and any nonzero byte marks an error.
                    Dim hasC2Error As Boolean = bufferWithC2(bufferWithC2ReadPosition + 296 - 2) <> 0
                    If Not hasC2Error Then
                        For position As Integer = bufferWithC2ReadPosition To bufferWithC2ReadPosition + 296 - 1
                            If bufferWithC2(position) <> 0 Then
                                hasC2Error = True
                                Exit For
                            End If
                        Next
                    End If
                    If hasC2Error Then
                        If result.PositionsWithC2Error Is Nothing Then
                            result.PositionsWithC2Error = New List(Of Integer)
                        End If
                        ' Records the output offset where this sector's last audio chunk was
                        ' placed. RecordBadSectors adds the track position and divides by 2352 to
                        ' get the sector.
                        result.PositionsWithC2Error.Add(result.ReadCount)
                    End If
                    ' Skips the C2 bytes so the position lands on the next sector's audio.
                    bufferWithC2ReadPosition += 296
                End If
                remainingCount -= copyCount
                result.ReadCount += copyCount
            End While
        End If
        Return result
    End Function

    ''' <summary>
    ''' Turns buffer offsets into disc sector numbers. With a track start of 0, track offset 61,152
    ''' and position 3000, the byte 64,152 falls in sector 27; sectors already present keep their
    ''' existing entry.
    ''' </summary>
    Private Sub RecordBadSectors(ByVal discPositionStartOfTrack As Integer, ByVal trackOffset As Integer, ByVal positionsWithC2Error As List(Of Integer), ByVal badSectors As Dictionary(Of Integer, BadSectorInformation))
        For Each position As Integer In positionsWithC2Error
            Dim sector As Integer = discPositionStartOfTrack \ 2352 + (trackOffset + position) \ 2352
            If Not badSectors.ContainsKey(sector) Then
                badSectors.Add(sector, New BadSectorInformation(sector, BadSectorValidateState.Pending))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Counts differing bytes and flags the sector of each one. When the file returned fewer bytes
    ''' than the disc, the missing bytes all count as mismatched and only the sector at trackOffset
    ''' is flagged.
    ''' </summary>
    Private Function GetMismatchedByteCount(ByVal discPositionStartOfTrack As Integer, ByVal trackOffset As Integer, ByVal verifyBuffer As Byte(), ByVal verifyCount As Integer, ByVal buffer As Byte(), ByVal bufferCount As Integer, ByVal badSectors As Dictionary(Of Integer, BadSectorInformation)) As Integer
        Dim mismatchedCount As Integer = 0
        If verifyCount < bufferCount Then
            mismatchedCount += bufferCount - verifyCount
            Dim sector As Integer = discPositionStartOfTrack \ 2352 + trackOffset \ 2352
            If Not badSectors.ContainsKey(sector) Then
                badSectors.Add(sector, New BadSectorInformation(sector, BadSectorValidateState.Pending))
            End If
        Else
            For index As Integer = 0 To bufferCount - 1
                If verifyBuffer(index) <> buffer(index) Then
                    mismatchedCount += 1
                    Dim sector As Integer = discPositionStartOfTrack \ 2352 + (trackOffset + index) \ 2352
                    If Not badSectors.ContainsKey(sector) Then
                        badSectors.Add(sector, New BadSectorInformation(sector, BadSectorValidateState.Pending))
                    End If
                End If
            Next
        End If
        Return mismatchedCount
    End Function

    ''' <summary>
    ''' Reads other parts of the disc in windows of up to 26 sectors, starting at the first track,
    ''' until twice CacheSize bytes have been read or the last sector is reached. The drive cache
    ''' then holds other data when the bad sectors are read again.
    ''' </summary>
    Private Sub ExhaustCdDriveCache(ByVal trackReader As CdTrackReader, ByVal badSectors As Dictionary(Of Integer, BadSectorInformation), ByVal buffer As Byte())
        Dim sector As Integer = trackReader.GetStartSector(0)
        Dim lastSector As Integer = trackReader.GetLastSector()
        Dim readByteCount As Integer = 0
        ' A CacheSize of 0 makes this a no-op, so rereads may come from the drive's cache.
        While readByteCount < CacheSize * 2 AndAlso sector < lastSector
            Dim fromSector As Integer = sector
            Dim toSector As Integer = sector + 25
            For Each badSector As BadSectorInformation In badSectors.Values
                If badSector.ValidateState = BadSectorValidateState.Pending AndAlso badSector.Sector >= fromSector AndAlso badSector.Sector <= toSector Then
                    ' A pending bad sector inside the window cuts it from the nearer side. In
                    ' window 100 to 125, sector 103 moves the start to 104 and sector 120 moves
                    ' the end to 119; a window squeezed empty is skipped.
                    If badSector.Sector - fromSector < toSector - badSector.Sector Then
                        fromSector = badSector.Sector + 1
                    Else
                        toSector = badSector.Sector - 1
                    End If
                    If fromSector > toSector Then Exit For
                End If
            Next
            If fromSector <= toSector Then
                readByteCount += trackReader.GetData(fromSector, toSector, buffer)
            End If
            ' The window always advances by 26 sectors, even when it was shrunk or skipped.
            sector += 26
        End While
    End Sub

    ''' <summary>
    ''' Overwrites one sector of the WAV file with buffer, using the same file-position mapping as
    ''' the recovery copy. The file is opened and closed on every call.
    ''' </summary>
    Private Sub UpdateSourceFile(ByVal outputUrl As Url, ByVal badSector As BadSectorInformation, ByVal buffer As Byte(), ByVal trackSectorOffset As Integer)
        ' With offset 6, sector 100 and a track offset of 0, the position is 44 - 24 + 235,200 =
        ' 235,220. Positions before 44 are moved to 44, and the start of the buffer is skipped by
        ' the same amount so the header is never overwritten.
        Dim filePosition As Integer = 44 - If(DriveReadOffset = Integer.MinValue, 0, DriveReadOffset) * 4 + badSector.Sector * 2352 - trackSectorOffset
        Dim bufferOffset As Integer
        If filePosition >= 44 Then
            bufferOffset = 0
        Else
            bufferOffset = 44 - filePosition
            filePosition = 44
        End If
        Using outputStream As IO.FileStream = Win32.NativeIO.File.OpenWriteStream(outputUrl, IO.FileMode.Open, IO.FileAccess.Write, IO.FileShare.None, 4096, False)
            Dim writeCount As Integer
            ' Writes stop at the current end of the file. Nothing is written when the part that
            ' falls inside the file lies wholly within the skipped bytes.
            If filePosition + 2352 <= outputStream.Length Then
                writeCount = 2352
            Else
                writeCount = CInt(outputStream.Length - filePosition)
            End If
            If writeCount > bufferOffset Then
                outputStream.Seek(filePosition, IO.SeekOrigin.Begin)
                outputStream.Write(buffer, bufferOffset, writeCount - bufferOffset)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' ReadCount of -1 means end of stream. PositionsWithC2Error stays Nothing when no sector in
    ''' the read had C2 errors.
    ''' </summary>
    Private Structure ReadCdStreamResult
        Public ReadCount As Integer
        Public PositionsWithC2Error As List(Of Integer)
    End Structure

    ''' <summary>
    ''' Pending sectors are reread and compared; Validated marks a sector whose eight reads agreed.
    ''' </summary>
    Private Enum BadSectorValidateState As Byte
        DoNotValidate = 0
        Pending = 1
        Validated = 2
    End Enum

    ''' <summary>
    ''' Sector is the disc sector number counted from the same origin as trackStartPositions.
    ''' VerificationFilePositions gives the scratch-file offset of each read, indexed by read
    ''' number. Matches groups the read numbers whose bytes were identical, and each group's first
    ''' element is the read that started it.
    ''' </summary>
    Private Class BadSectorInformation
        Public Sector As Integer
        Public VerificationFilePositions As List(Of Integer) = New List(Of Integer)()
        Public ValidateState As BadSectorValidateState
        Public Matches As List(Of List(Of Integer)) = New List(Of List(Of Integer))()

        Public Sub New(ByVal sector As Integer, ByVal validateState As BadSectorValidateState)
            Me.Sector = sector
            Me.ValidateState = validateState
        End Sub
    End Class

    ''' <summary>
    ''' Sector sizes in bytes: 2352 of audio per sector and 2648 when C2 information follows it.
    ''' </summary>
    Private Class CdInformation
        Public Const NumBytesOnAudioSector As Integer = 2352
        Public Const NumBytesOnAudioSectorPlusC2 As Integer = 2648
        Private Const numBytesOnCddaSector As Integer = 2368
        Private Const subChannelSize As Integer = 16
    End Class

    ''' <summary>
    ''' Reads audio sectors straight from the device through Windows raw-read control codes,
    ''' bypassing BASS. It is used by sector recovery, which needs single-sector reads at exact
    ''' positions.
    ''' </summary>
    Private Class CdTrackReader
        Implements IDisposable

        Private Const numBytesOnCdRomSector As Integer = 2048
        Private driveIdentifier As Char
        ''' <summary>
        ''' Raw device handle; IntPtr.Zero or -1 both count as invalid.
        ''' </summary>
        Private cdHandle As IntPtr = IntPtr.Zero
        Private isTocValid As Boolean = False
        ''' <summary>
        ''' Filled by ReadTableOfContents. isTocValid records whether that control call succeeded.
        ''' </summary>
        Private toc As New NativeMethods.CDROM_TOC()

        ''' <summary>
        ''' Opens the drive and reads its table of contents at once, so a failure surfaces as an
        ''' exception from the constructor.
        ''' </summary>
        Public Sub New(ByVal driveLetter As Char)
            driveIdentifier = driveLetter
            ReadTableOfContents()
        End Sub

        ''' <summary>
        ''' Closes the handle once and clears the TOC flag. Exceptions are swallowed so Dispose can
        ''' be called safely.
        ''' </summary>
        Protected Overloads Sub Dispose(ByVal disposing As Boolean)
            Try
                If (IsValidHandle) Then
                    NativeMethods.CloseHandle(cdHandle)
                    cdHandle = IntPtr.Zero
                End If
                isTocValid = False
            Catch
            End Try
        End Sub

        Public Overloads Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Private ReadOnly Property IsValidHandle As Boolean
            Get
                ' Compares the handle with -1, the value CreateFile returns on failure, and with
                ' zero.
                Return cdHandle.ToInt32() <> -1 AndAlso cdHandle <> IntPtr.Zero
            End Get
        End Property

        Private Sub ReadTableOfContents()
            If Not (IsValidHandle) Then
                ' Opens the drive as a device path such as "\\.\E:" for reading, sharing read
                ' access. An invalid handle raises IOException.
                cdHandle = NativeMethods.CreateFile("\\.\" & driveIdentifier & ":", NativeMethods.GENERIC_READ, NativeMethods.FILE_SHARE_READ, IntPtr.Zero, NativeMethods.OPEN_EXISTING, 0, IntPtr.Zero)
                If (Not (IsValidHandle)) Then
                    Throw New IO.IOException()
                End If
            End If
            Dim bytesReturned As Integer = 0
            ' The TOC class is marshalled as the output buffer, and its Length field, set in its
            ' constructor, gives the size.
            Dim result As Integer = NativeMethods.DeviceIoControl(cdHandle, NativeMethods.IOCTL_CDROM_READ_TOC, IntPtr.Zero, 0, toc, Convert.ToUInt32(Runtime.InteropServices.Marshal.SizeOf(toc)), bytesReturned, IntPtr.Zero)
            isTocValid = result <> 0
        End Sub

        Public Function IsDriveExclusiveAccessible() As Boolean
            Return True
        End Function

        Public Function GetStartSector(ByVal track As Integer) As Integer
            Dim td As NativeMethods.TRACK_DATA = toc.TrackData(track)
            ' Converts minute, second and frame to a sector number and removes the 150-frame
            ' lead-in offset: 00:02:00 gives 2 * 75 - 150 = 0.
            Return (td.Address_1 * 60 * 75) + (td.Address_2 * 75) + td.Address_3 - 150
        End Function

        ''' <summary>
        ''' A track ends where the next TOC entry begins, so this returns the next entry's start
        ''' sector.
        ''' </summary>
        Public Function GetEndSector(ByVal track As Integer) As Integer
            Dim td As NativeMethods.TRACK_DATA = toc.TrackData(track + 1)
            Return (td.Address_1 * 60 * 75) + (td.Address_2 * 75) + td.Address_3 - 150
        End Function

        ''' <summary>
        ''' TOC entries are indexed from zero. With tracks numbered from 1, index LastTrack is the
        ''' entry that follows the last track.
        ''' </summary>
        Public Function GetLastSector() As Integer
            Dim td As NativeMethods.TRACK_DATA = toc.TrackData(toc.LastTrack)
            Return (td.Address_1 * 60 * 75) + (td.Address_2 * 75) + td.Address_3 - 150
        End Function

        Private Function ReadSectors(ByVal buffer As Byte(), ByVal sectorOffset As Integer, ByVal sectorCount As Integer) As Integer
            Dim rri As New NativeMethods.RAW_READ_INFO()
            rri.TrackMode = NativeMethods.TRACK_MODE_TYPE.CDDA
            rri.SectorCount = Convert.ToUInt32(sectorCount)
            ' Raw reads take their disk offset in 2048-byte units, not 2352-byte audio units, so
            ' sector 10 becomes 20,480.
            rri.DiskOffset = (sectorOffset * numBytesOnCdRomSector)
            Dim bytesReturned As Integer = 0
            ' Returns the byte count the driver reported, up to 2352 per requested sector; the
            ' caller's buffer must be large enough for sectorCount sectors.
            NativeMethods.DeviceIoControl(cdHandle, NativeMethods.IOCTL_CDROM_RAW_READ, rri, Convert.ToUInt32(Runtime.InteropServices.Marshal.SizeOf(rri)), buffer, Convert.ToUInt32(sectorCount * CdInformation.NumBytesOnAudioSector), bytesReturned, IntPtr.Zero)
            Return bytesReturned
        End Function

        ''' <summary>
        ''' Reads a single sector; sector recovery uses this for every reread.
        ''' </summary>
        Public Function GetData(ByVal sector As Integer, ByVal buffer As Byte()) As Integer
            Return ReadSectors(buffer, sector, 1)
        End Function

        ''' <summary>
        ''' Reads an inclusive range; 100 to 125 is 26 sectors, which fits the 61,152-byte rip
        ''' buffer exactly.
        ''' </summary>
        Public Function GetData(ByVal sectorFrom As Integer, ByVal sectorTo As Integer, ByVal buffer As Byte()) As Integer
            Return ReadSectors(buffer, sectorFrom, sectorTo - sectorFrom + 1)
        End Function
    End Class

    ''' <summary>
    ''' Win32 declarations for opening the drive, reading its TOC and reading raw audio sectors. The
    ''' constants are the standard Windows access flags and CD-ROM control codes.
    ''' </summary>
    <Security.SuppressUnmanagedCodeSecurity()> _
    Private Class NativeMethods
        Public Const GENERIC_READ As UInteger = &H80000000UI
        Public Const FILE_SHARE_READ As UInteger = &H1
        Public Const OPEN_EXISTING As UInteger = &H3
        Public Const IOCTL_CDROM_READ_TOC As UInteger = &H24000
        Public Const IOCTL_CDROM_RAW_READ As UInteger = &H2403E

        <Runtime.InteropServices.DllImportAttribute("kernel32.dll")> _
        Public Shared Function CreateFile(ByVal fileName As String, ByVal desiredAccess As UInt32, ByVal shareMode As UInt32, ByVal lpSecurityAttributes As IntPtr, ByVal creationDisposition As UInt32, ByVal dwFlagsAndAttributes As UInt32, ByVal hTemplateFile As IntPtr) As IntPtr
        End Function

        <Runtime.InteropServices.DllImportAttribute("kernel32.dll")> _
        Public Shared Function CloseHandle(ByVal hObject As IntPtr) As Integer
        End Function

        ''' <summary>
        ''' Overload for reading the TOC: the CDROM_TOC class is marshalled out as the output
        ''' buffer.
        ''' </summary>
        <Runtime.InteropServices.DllImportAttribute("kernel32.dll")> _
        Public Shared Function DeviceIoControl(ByVal hDevice As IntPtr, ByVal ioControlCode As UInt32, ByVal inBuffer As IntPtr, ByVal inBufferSize As UInt32, <Runtime.InteropServices.Out()> ByVal OutTOC As NativeMethods.CDROM_TOC, ByVal nOutBufferSize As UInt32, ByRef bytesReturned As Integer, ByVal lpOverlapped As IntPtr) As Integer
        End Function

        ''' <summary>
        ''' Overload for raw reads: the read request goes in, and the byte array is filled with
        ''' sector data.
        ''' </summary>
        <Runtime.InteropServices.DllImportAttribute("kernel32.dll")> _
        Public Shared Function DeviceIoControl(ByVal hDevice As IntPtr, ByVal ioControlCode As UInt32, <Runtime.InteropServices.[In]()> ByVal rri As NativeMethods.RAW_READ_INFO, ByVal inBufferSize As UInt32, <Runtime.InteropServices.[In](), Runtime.InteropServices.Out()> ByVal OutBuffer As Byte(), ByVal nOutBufferSize As UInt32, ByRef bytesReturned As Integer, ByVal lpOverlapped As IntPtr) As Integer
        End Function

        ''' <summary>
        ''' One 8-byte TOC entry. Address_1 to Address_3 hold minutes, seconds and frames, as
        ''' GetStartSector reads them.
        ''' </summary>
        Structure TRACK_DATA
            Private Const hex0F As Byte = &HF
            Private Const hexF0 As Byte = &HF0
            Public Reserved As Byte
            Private bitMapped As Byte
            Public TrackNumber As Byte
            Public Reserved1 As Byte
            Public Address_0 As Byte
            Public Address_1 As Byte
            Public Address_2 As Byte
            Public Address_3 As Byte

            ''' <summary>
            ''' Control lives in the low four bits of the shared byte and Adr in the high four.
            ''' </summary>
            Public Property Control() As Byte
                Get
                    Return CByte((bitMapped And hex0F))
                End Get
                Set(ByVal value As Byte)
                    ' Only the low nibble is replaced: Control 4 with Adr 1 gives 0x14.
                    bitMapped = CByte(((bitMapped And hexF0) Or (value And hex0F)))
                End Set
            End Property

            Public Property Adr() As Byte
                Get
                    Return CByte(((bitMapped And hexF0) >> 4))
                End Get
                Set(ByVal value As Byte)
                    bitMapped = CByte(((bitMapped And hex0F) Or (value << 4)))
                End Set
            End Property
        End Structure

        ''' <summary>
        ''' Inline byte storage for up to 100 TOC entries, 8 bytes each, so the TOC marshals as one
        ''' contiguous block.
        ''' </summary>
        <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential)> _
        Class TrackDataList
            Public Const MAXIMUM_NUMBER_TRACKS As Integer = 100
            <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=MAXIMUM_NUMBER_TRACKS * 8)> _
            Private Data((MAXIMUM_NUMBER_TRACKS * Runtime.InteropServices.Marshal.SizeOf(GetType(NativeMethods.TRACK_DATA))) - 1) As Byte

            Default Public ReadOnly Property Item(ByVal index As Integer) As NativeMethods.TRACK_DATA
                Get
                    ' The byte array is pinned so an entry can be unmarshalled from its address at
                    ' index times the entry size; the pin is freed in Finally.
                    Dim handle As Runtime.InteropServices.GCHandle = Runtime.InteropServices.GCHandle.Alloc(Data, Runtime.InteropServices.GCHandleType.Pinned)
                    Try
                        Return CType(Runtime.InteropServices.Marshal.PtrToStructure _
                            (New IntPtr(handle.AddrOfPinnedObject.ToInt32() + (index * Runtime.InteropServices.Marshal.SizeOf(GetType(NativeMethods.TRACK_DATA)))), GetType(NativeMethods.TRACK_DATA)), NativeMethods.TRACK_DATA)
                    Finally
                        handle.Free()
                    End Try
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Native TOC header (length, first track, last track) followed by the entry array.
        ''' </summary>
        <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential)> _
        Class CDROM_TOC
            Public Length As UInt16
            Public FirstTrack As Byte
            Public LastTrack As Byte
            Public TrackData As TrackDataList = New TrackDataList()

            Public Sub New()
                ' The header's Length field is set to the marshalled size of the whole structure.
                Length = Convert.ToUInt16(Runtime.InteropServices.Marshal.SizeOf(Me))
            End Sub
        End Class

        ''' <summary>
        ''' Request block for a raw read: DiskOffset in 2048-byte units, the sector count and the
        ''' track mode.
        ''' </summary>
        <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential)> _
        Class RAW_READ_INFO
            Public DiskOffset As Long
            Public SectorCount As UInt32
            Public TrackMode As TRACK_MODE_TYPE = TRACK_MODE_TYPE.CDDA
        End Class

        Public Enum TRACK_MODE_TYPE
            YellowMode2 = 0
            XAForm2 = 1
            CDDA = 2
        End Enum
    End Class

#End Region

    ''' <summary>
    ''' Returns the catalog (UPC) number from BASS as a string.
    ''' </summary>
    Public Function GetDiskCatalog() As String
        Return Bass.BassCd.BASS_CD_GetID(DriveIndex, Bass.BassCd.BASSCDId.BASS_CDID_UPC)
    End Function

    ''' <summary>
    ''' BASS returns the CDDB id with spaces between its parts; they become '+', and GetCueSheet
    ''' splits on that. An unavailable id yields an empty string instead of Nothing.
    ''' </summary>
    Public Function GetCddbDiskId() As String
        Dim cddbDiscId As String = Bass.BassCd.BASS_CD_GetID(DriveIndex, Bass.BassCd.BASSCDId.BASS_CDID_CDDB)
        Return If(String.IsNullOrEmpty(cddbDiscId), "", cddbDiscId.Replace(" "c, "+"c))
    End Function

    ''' <summary>
    ''' Returns the raw BASS CDDB2 id string, the same one GetCueSheet splits on spaces to find
    ''' data-track end frames.
    ''' </summary>
    Public Function GetGraceNoteDiskId() As String
        Return Bass.BassCd.BASS_CD_GetID(DriveIndex, Bass.BassCd.BASSCDId.BASS_CDID_CDDB2)
    End Function

    ''' <summary>
    ''' Returns the MusicBrainz-style disc id string as BASS computes it, unchanged.
    ''' </summary>
    Public Function GetMusicBrainzDiskId() As String
        Return Bass.BassCd.BASS_CD_GetID(DriveIndex, Bass.BassCd.BASSCDId.BASS_CDID_MUSICBRAINZ)
    End Function
End Class

End Namespace
