' Opens a media file as a BASS stream for `Player` and prepares it for playback. `OpenStream`
' first works out the decoder flags, where the file is stored, and the start, end and resume
' positions from tags. It then opens the file in one of three ways: local or plugin storage, a CD
' track, or a web URL. A web URL may first be expanded from a playlist. Finally it sets the start
' position, the trimmed length, and the preload, crossfade and end syncs that route back into the
' shared position callback. The two `GetReplayGainValue` overloads choose and convert the
' ReplayGain amplification applied to the stream.
Imports MusicBee.Audio.AudioTools
Imports MusicBee.Util

Namespace Media

    Partial Friend Class Player

        ''' <summary>
        ''' Sets up `stream` in place and returns nothing; a failure to open is reported through
        ''' `stream.ExceptionInfo`, although some paths throw instead. The sentinel -1 marks an
        ''' absent start, end or remembered position throughout. `initialFileOffset` is only passed
        ''' to BASS for web URLs, and a non-zero value stops the tag duration being overwritten from
        ''' the stream length.
        ''' </summary>
        Private Shared Sub OpenStream(stream As SoundStream, sourceFile As MediaFile, trimSilence As Boolean, decodeOnly As Boolean, outOfBandPlayback As Boolean, disableJumpTo As Boolean, initialFileOffset As Integer)
            Dim fileUrl As Url = sourceFile.Url
            Dim extension As String = fileUrl.FilenameExtension
            If Not decodeOnly Then
                ' Only real playback clears the shared HTTP tag block, so a decode-only open of
                ' another file cannot wipe the metadata of the stream that is playing.
                httpStreamTagBlock = Nothing
            End If
            ' `Array.BinarySearch` only gives correct results if `SupportedPluginFileExtensions`
            ' is sorted with the same case-insensitive ordinal comparer.
            stream.IsPluginStream = Array.BinarySearch(SupportedPluginFileExtensions, extension, StringComparer.OrdinalIgnoreCase) >= 0
            ' Every stream is opened as a decoding channel.
            Dim flags As Bass.BASSFlag = Bass.BASSFlag.BASS_STREAM_DECODE
            ' Float samples are requested for decode-only and out-of-band opens, and for any
            ' output other than the Winamp plugin. The one exception is DirectSound without 32-bit
            ' output enabled.
            If decodeOnly OrElse outOfBandPlayback OrElse ((MusicBee.Settings.PlayerSettings.Output.Api <> DeviceOutputApi.DirectSound OrElse MusicBee.Settings.PlayerSettings.Output.DirectSound32BitOutput) AndAlso MusicBee.Settings.PlayerSettings.Output.Api <> DeviceOutputApi.WinampPlugin) Then
                flags = flags Or Bass.BASSFlag.BASS_SAMPLE_FLOAT
            End If
            ' MIDI files additionally get the mixer filter and no-ramp-in flags.
            If File.IsMidiFile(fileUrl) Then
                flags = flags Or Bass.BASSFlag.BASS_MIXER_FILTER Or Bass.BASSFlag.BASS_MIXER_NORAMPIN
            End If
            Dim storage As Storage = StorageManager.GetStorage(fileUrl)
            Dim storeType As StorageType = storage.StorageType
            Dim isTempCopy As Boolean = False
            ' Windows portable devices, and iPods that cannot seek, are copied to a local temp
            ' file and then read as ordinary mass storage. An iPod that can seek is read directly
            ' as mass storage.
            If storeType = StorageType.PortableDevice Then
                If storage.PortableDeviceType = PortableDeviceType.WindowsPortableDevice OrElse (storage.PortableDeviceType = PortableDeviceType.Ipod AndAlso Not storage.IsFileSeekSupported) Then
                    storeType = StorageType.MassStorage
                    ' The temp name keeps the original extension, so format detection by extension
                    ' still works on the copy.
                    fileUrl = FileLocation.GetTempUrl(extension)
                    storage.CopyFile(sourceFile, fileUrl, True, Nothing)
                    isTempCopy = True
                ElseIf storage.IsFileSeekSupported Then
                    storeType = StorageType.MassStorage
                End If
            End If
            Dim startTimeMs As Integer
            ' Out-of-band playback of a non-virtual file ignores the start/end tags and plays the
            ' whole file; virtual files always keep their tagged bounds.
            If outOfBandPlayback AndAlso Not sourceFile.IsVirtualFile Then
                startTimeMs = -1
            ElseIf Not Integer.TryParse(sourceFile.GetTagValue(TagCode.PlaybackStartTime), startTimeMs) Then
                startTimeMs = -1
            End If
            Dim endTimeMs As Integer
            If outOfBandPlayback AndAlso Not sourceFile.IsVirtualFile Then
                endTimeMs = -1
            ElseIf Not Integer.TryParse(sourceFile.GetTagValue(TagCode.PlaybackEndTime), endTimeMs) OrElse endTimeMs <= startTimeMs Then
                endTimeMs = -1
            End If
            Dim rememberedPositionMs As Integer
            ' A remembered resume position is only honoured for normal playback, and only if it
            ' parses to a positive number.
            If decodeOnly OrElse outOfBandPlayback OrElse disableJumpTo Then
                rememberedPositionMs = -1
            ElseIf Not Integer.TryParse(sourceFile(TagCode.RememberPlaybackPosition), rememberedPositionMs) OrElse rememberedPositionMs <= 0 Then
                rememberedPositionMs = -1
            End If
            ' The resume position is relative to the start time. For example, start 30000 with
            ' remembered 12000 gives an initial position of 42000; with neither present playback
            ' begins at 0.
            Dim initialPositionMs As Integer
            If rememberedPositionMs = -1 Then
                If startTimeMs = -1 Then
                    initialPositionMs = 0
                Else
                    initialPositionMs = startTimeMs
                End If
            ElseIf startTimeMs = -1 Then
                initialPositionMs = rememberedPositionMs
            Else
                initialPositionMs = startTimeMs + rememberedPositionMs
            End If
            Select Case storeType
                Case StorageType.MassStorage, StorageType.PluginStorage
                    ' Local and plugin sources are always treated as seekable; temp copies are
                    ' included because their type was rewritten to `MassStorage` above.
                    currentFileIsSeekSupported = True
                    Try
                    If storeType = StorageType.PluginStorage Then
                        Dim pluginStream As System.IO.Stream = storage.GetStream(fileUrl)
                        ' A plugin that returns no stream is treated as a missing file.
                        If pluginStream Is Nothing Then
                            Throw New System.IO.FileNotFoundException()
                        End If
                        ' The async file buffer size is a global BASS setting, so it has to be set
                        ' just before each stream creation that uses `BASS_ASYNCFILE`.
                        Bass.BASS_SetConfig(Bass.BASSConfig.BASS_CONFIG_ASYNCFILE_BUFFER, 131072)
                        stream.CustomReader = New PluginStorageStream(pluginStream, flags Or Bass.BASSFlag.BASS_ASYNCFILE)
                        stream.Initialise(stream.CustomReader.StreamHandle, decodeOnly)
                    Else
                        ' Silence trimming only applies when the file has no explicit start/end
                        ' tags and is neither MIDI nor a ZxTune file.
                        If trimSilence AndAlso startTimeMs = -1 AndAlso endTimeMs = -1 AndAlso Not File.IsMidiFile(fileUrl) AndAlso Not File.IsZxTuneFile(fileUrl) Then
                            Dim silenceRange As TimePoint() = GetSilenceRange(sourceFile, False)
                            ' The detected silence start replaces the initial position only when
                            ' there is no resume position to honour.
                            If rememberedPositionMs = -1 Then
                                initialPositionMs = CInt(silenceRange(0))
                            End If
                            ' A negative end point is not used as a fixed end time. Its magnitude
                            ' is handed to the stream as an ending-silence scan trigger instead.
                            If silenceRange(1) < CType(0, TimePoint) Then
                                stream.ScanEndingSilenceTriggerMs = -silenceRange(1).MilliSeconds
                            Else
                                endTimeMs = CInt(silenceRange(1))
                            End If
                        End If
                        ' ASX files are opened through the URL stored in their Origin tag, not the
                        ' file itself.
                        If File.GetCodecFromUrl(fileUrl) = FileCodec.Asx Then
                            fileUrl = New Url(sourceFile(TagCode.Origin))
                        End If
                        If decodeOnly Then
                            stream.StreamCreate(fileUrl, flags, True)
                        Else
                            Dim bufferSize As Long
                            ' With load-entire-file on, a local file's whole size is used as the
                            ' buffer, capped at 48,000,000 bytes.
                            If MusicBee.Settings.PlayerSettings.LoadEntireFile AndAlso fileUrl.Scheme = UrlScheme.File AndAlso sourceFile.FileSizeInBytes > 0 Then
                                bufferSize = sourceFile.FileSizeInBytes
                                If bufferSize > 48000000 Then
                                    bufferSize = 48000000
                                End If
                            Else
                                ' Otherwise the buffer holds roughly `BufferSizeMs` of audio,
                                ' estimated from the average byte rate. For example, a
                                ' 5,000,000-byte file lasting 250,000 ms with a 5000 ms setting
                                ' gives 100,000, which is raised to the 262144 minimum. An unknown
                                ' duration gives 0, which is then clamped up.
                                If sourceFile.Duration.MilliSeconds <= 0 Then
                                    bufferSize = 0
                                Else
                                    bufferSize = sourceFile.FileSizeInBytes * If(MusicBee.Settings.PlayerSettings.BufferSizeMs < 2000, 1000L, MusicBee.Settings.PlayerSettings.BufferSizeMs) \ sourceFile.Duration.MilliSeconds
                                End If
                                ' Settings under 2000 ms use a fixed 1000 ms estimate, clamped to
                                ' 49152–262144 bytes; larger settings are clamped to
                                ' 262144–6291456 bytes.
                                If MusicBee.Settings.PlayerSettings.BufferSizeMs < 2000 Then
                                    If bufferSize < 49152 Then
                                        bufferSize = 49152
                                    ElseIf bufferSize > 262144 Then
                                        bufferSize = 262144
                                    End If
                                ElseIf bufferSize < 262144 Then
                                    bufferSize = 262144
                                ElseIf bufferSize > 6291456 Then
                                    bufferSize = 6291456
                                End If
                            End If
                            Bass.BASS_SetConfig(Bass.BASSConfig.BASS_CONFIG_ASYNCFILE_BUFFER, CInt(bufferSize))
                            stream.StreamCreate(fileUrl, flags Or Bass.BASSFlag.BASS_ASYNCFILE, False)
                        End If
                    End If
                    Catch ex As Exception When isTempCopy
                        StorageManager.DeleteFile(fileUrl, True, True)
                        Throw
                    End Try
                    If Not stream.IsStreamOpened Then
                        stream.ExceptionInfo = New PlayerException("Unable to open file", sourceFile)
                        If isTempCopy Then
                            StorageManager.DeleteFile(fileUrl, True, True)
                        End If
                    Else
                        ' The temp file's URL is recorded against the stream handle in the shared
                        ' `streamResources` map. The map is locked because it is shared state.
                        If isTempCopy Then
                            SyncLock streamResources
                                streamResources.Add(stream.Handle, fileUrl)
                            End SyncLock
                        End If
                        ' Decode-only streams get unity gain, so ReplayGain is never applied to
                        ' them.
                        stream.ReplayGainAmplification = If(decodeOnly, 1.0, GetReplayGainValue(sourceFile))
                    End If
                Case StorageType.CdStorage
                    currentFileIsSeekSupported = True
                    Dim trackNumber As Integer
                    ' The track number is taken from the file name after its first five
                    ' characters. BASS numbers CD tracks from zero, hence the `trackNumber - 1`.
                    If Not Integer.TryParse(fileUrl.FilenameWithoutExtension.Substring(5), trackNumber) Then
                        Throw New InvalidOperationException(CStr(fileUrl))
                    End If
                    stream.Initialise(Bass.BassCd.BASS_CD_StreamCreate(DirectCast(sourceFile.Storage, CdStorage).DriveIndex, trackNumber - 1, flags), decodeOnly)
                    If stream.Handle = 0 Then
                        stream.ExceptionInfo = New CdReadException("Unable to load file: " & fileUrl)
                    End If
                    stream.ReplayGainAmplification = 1.0
                Case StorageType.WebStorage
                    ' Continuous web streams such as radio cannot be seeked; other web files can
                    ' until a playlist proves otherwise below.
                    currentFileIsSeekSupported = Not sourceFile.IsContinuousStream
                    stream.ReplayGainAmplification = 1.0
                    Dim threadAborted As Boolean = False
                    Try
                        Dim mimeType As String = Nothing
                        Dim isSoundCloud As Boolean = False
                        ' These API URLs are assumed to serve MPEG audio and are flagged so a
                        ' later unknown error can be reported as rate limiting.
                        If fileUrl.Location.StartsWith("https://api.soundcloud.com/") Then
                            mimeType = "audio/mpeg"
                            isSoundCloud = True
                        Else
                            If File.IsAudioFile(fileUrl) Then
                                mimeType = File.GetMimeTypeFromUrl(fileUrl)
                            End If
                            ' The MIME type is guessed from the URL for known audio extensions, or
                            ' else requested from the server with a 10 second timeout.
                            If String.IsNullOrEmpty(mimeType) Then
                                mimeType = MusicBee.Net.HttpSession.RequestMimeType(fileUrl, CType(10000, Duration))
                            End If
                        End If
                        Dim playlistFiles As List(Of MediaFile) = Nothing
                        ' Playlist MIME types are fetched and parsed so that the actual audio
                        ' entries can be opened.
                        If mimeType = "application/xspf+xml" OrElse mimeType = "audio/x-scpls" OrElse mimeType = "audio/x-mpegurl" OrElse mimeType = "video/x-ms-asf" Then
                            Try
                                Try
                                    playlistFiles = New StaticPlaylist(httpSession.RequestStream(fileUrl), Nothing).GetFiles(System.Windows.Forms.SortOrder.None)
                                Catch ex As Exception
                                    playlistFiles = New List(Of MediaFile)
                                End Try
                                ' An empty result from this directory host triggers a genre search
                                ' for a station whose name matches the file's Title exactly; the
                                ' station's tune-in playlist is then fetched instead.
                                If fileUrl.Location.StartsWith("http://yp.shoutcast.com/") AndAlso playlistFiles.Count = 0 Then
                                    Dim shoutcastSession As New MusicBee.Net.HttpSession()
                                    Dim formatFilter As String = sourceFile(TagCode.FileFormat)
                                    ' The FileFormat tag narrows the search by MIME type;
                                    ' unrecognised formats search without a filter.
                                    Select Case formatFilter
                                        Case "MP3"
                                            formatFilter = "&mt=audio/mpeg"
                                        Case "AAC+"
                                            formatFilter = "&mt=audio/aacp"
                                        Case Else
                                            formatFilter = ""
                                    End Select
                                    Dim response As String = shoutcastSession.RequestString(CType(" http://api.shoutcast.com/legacy/genresearch?k=YOUR_SHOUTCAST_API_KEY&genre=" & Uri.EscapeDataString(sourceFile(TagCode.Genre)) & formatFilter, Url))
                                    Using reader As New System.Xml.XmlTextReader(response, System.Xml.XmlNodeType.Document, Nothing)
                                        reader.XmlResolver = Nothing
                                        Dim tuneInBase As String = Nothing
                                        While reader.Read()
                                            If reader.NodeType = System.Xml.XmlNodeType.Element Then
                                                If reader.Name = "tunein" Then
                                                    tuneInBase = reader.GetAttribute("base")
                                                ElseIf reader.Name = "station" AndAlso String.Compare(reader.GetAttribute("name"), sourceFile(TagCode.Title), StringComparison.Ordinal) = 0 Then
                                                    fileUrl = CType("http://yp.shoutcast.com" & tuneInBase & "?id=" & reader.GetAttribute("id"), Url)
                                                    playlistFiles = New StaticPlaylist(httpSession.RequestStream(fileUrl), Nothing).GetFiles(System.Windows.Forms.SortOrder.None)
                                                    Exit While
                                                End If
                                            End If
                                        End While
                                    End Using
                                End If
                                Dim hasUnknownDuration As Boolean = False
                                ' Any entry without a known duration marks the whole playlist as a
                                ' live, non-seekable source.
                                For Each playlistFile As MediaFile In playlistFiles
                                    If playlistFile.Duration.MilliSeconds <= 0 Then
                                        hasUnknownDuration = True
                                        currentFileIsSeekSupported = False
                                        Exit For
                                    End If
                                Next
                                ' A playlist whose entries all have durations is kept as the
                                ' current streamed playlist. Its first track's tags are copied
                                ' into `sourceFile` and that track's URL is opened.
                                If Not hasUnknownDuration AndAlso playlistFiles.Count > 0 Then
                                    currentStreamedPlaylistUrl = fileUrl
                                    currentStreamedPlaylist = playlistFiles
                                    currentStreamedPlaylistIndex = 0
                                    Dim firstTrack As MediaFile = GetNextPlaylistTrack(0)
                                    firstTrack.CopyTo(sourceFile)
                                    fileUrl = firstTrack.Url
                                End If
                            Catch ex As Exception
                            End Try
                        End If
                        ' The first attempt uses `BASS_STREAM_BLOCK` and the caller's file offset.
                        stream.Initialise(Bass.BASS_StreamCreateURL(fileUrl, initialFileOffset, flags Or Bass.BASSFlag.BASS_STREAM_BLOCK), decodeOnly)
                        If stream.Handle = 0 Then
                            Dim errorCode As Bass.BASSError = Bass.BASS_ErrorGetCode()
                            ' A timeout is raised as its own exception, whereas other failures
                            ' fall through to the MIME-specific retries below.
                            If errorCode = Bass.BASSError.BASS_ERROR_TIMEOUT Then
                                Throw New TimeoutException(CStr(fileUrl))
                            End If
                            If isSoundCloud AndAlso errorCode = Bass.BASSError.BASS_ERROR_UNKNOWN Then
                                Throw New PlayerException("MusicBee is being rate limited by soundcloud - try again in a few hours")
                            End If
                        End If
                        ' Retries by MIME type. AAC/MP4 types are reopened without block mode and
                        ' from offset 0. Playlists try each entry in turn until one opens.
                        ' Anything else is tried as a WMA stream.
                        If stream.Handle = 0 Then
                            Select Case mimeType
                                Case "audio/aac", "audio/mp4", "audio/x-aac", "audio/x-m4a", "audio/x-m4b", "audio/x-m4p", "audio/aacp"
                                    stream.Initialise(Bass.BASS_StreamCreateURL(fileUrl, 0, flags), decodeOnly)
                                Case "application/xspf+xml", "audio/x-scpls", "audio/x-mpegurl", "video/x-ms-asf"
                                    ' `playlistFiles` is still Nothing when the earlier playlist
                                    ' fetch never ran, so there is nothing to try.
                                    If playlistFiles IsNot Nothing Then
                                        Try
                                            For Each playlistFile As MediaFile In playlistFiles
                                                fileUrl = playlistFile.Url
                                                If mimeType = "video/x-ms-asf" Then
                                                    stream.Initialise(Bass.BassWma.BASS_WMA_StreamCreateFile(CStr(fileUrl), 0, 0, flags), decodeOnly)
                                                    If stream.IsStreamOpened Then
                                                        ' Each opened entry gets a metadata-change sync that
                                                        ' fires `streamEventCallback`; ASF entries use the
                                                        ' WMA variant.
                                                        stream.SetSync(Bass.BASSSync.BASS_SYNC_WMA_CHANGE, 0, streamEventCallback, IntPtr.Zero)
                                                        Exit For
                                                    End If
                                                Else
                                                    stream.Initialise(Bass.BASS_StreamCreateURL(fileUrl, 0, flags Or Bass.BASSFlag.BASS_STREAM_BLOCK), decodeOnly)
                                                    If stream.IsStreamOpened Then
                                                        stream.SetSync(Bass.BASSSync.BASS_SYNC_META, 0, streamEventCallback, IntPtr.Zero)
                                                        Exit For
                                                    End If
                                                End If
                                            Next
                                        Catch ex As System.Net.WebException
                                        Catch ex As Exception
                                            ErrorHandler.LogError(ex)
                                        End Try
                                    End If
                                Case Else
                                    stream.Initialise(Bass.BassWma.BASS_WMA_StreamCreateFile(CStr(fileUrl), 0, 0, flags Or Bass.BASSFlag.BASS_STREAM_RESTRATE), decodeOnly)
                                    If stream.IsStreamOpened Then
                                        stream.SetSync(Bass.BASSSync.BASS_SYNC_WMA_CHANGE, 0, streamEventCallback, IntPtr.Zero)
                                    End If
                            End Select
                        ElseIf sourceFile.IsContinuousStream Then
                            Dim syncType As Bass.BASSSync
                            Dim channelInfo As Bass.BASS_CHANNELINFO = Bass.BASS_ChannelGetInfo(stream.Handle)
                            If channelInfo IsNot Nothing Then
                                If channelInfo.ctype <> Bass.BASSChannelType.BASS_CTYPE_STREAM_WMA Then
                                    If channelInfo.ctype <> Bass.BASSChannelType.BASS_CTYPE_STREAM_OGG AndAlso channelInfo.ctype <> Bass.BASSChannelType.BASS_CTYPE_STREAM_OPUS Then
                                        syncType = Bass.BASSSync.BASS_SYNC_META
                                    Else
                                        syncType = Bass.BASSSync.BASS_SYNC_OGG_CHANGE
                                    End If
                                Else
                                    syncType = Bass.BASSSync.BASS_SYNC_WMA_META
                                End If
                                stream.SetSync(syncType, 0, streamEventCallback, IntPtr.Zero)
                            End If
                        End If
                        If Not stream.IsStreamOpened Then
                            stream.ExceptionInfo = New PlayerException("Unable to open stream", sourceFile)
                        Else
                            ' A non-zero `Tempo` wraps the opened stream in a tempo stream using
                            ' the same flags.
                            If Tempo <> 0 Then
                                stream.CreateTempoStream(flags)
                            End If
                            If MusicBee.Settings.PlayerSettings.Dsp.NormaliseStreamVolume Then
                                ApplyDynamicVolumeAdjustmentSettings(stream.Handle)
                            End If
                            ' For live streams played normally, the initial HTTP tags are read
                            ' into the shared tag block. The station title moves into Album before
                            ' the metadata is parsed, and the result is copied to the current
                            ' music file and announced.
                            If sourceFile.IsContinuousStream AndAlso Not outOfBandPlayback Then
                                httpStreamTagBlock = New Bass.BassTags.TAG_INFO()
                                If Bass.BassTags.BASS_TAG_GetFromURL(stream.Handle, httpStreamTagBlock, currentRadioStation Is Nothing OrElse currentRadioStation(TagCode.Encoder).Length = 0) Then
                                    sourceFile(TagCode.Album) = sourceFile(TagCode.Title)
                                    GetStreamMetadata(httpStreamTagBlock, sourceFile)
                                    If currentMusicFile IsNot Nothing Then
                                        sourceFile.CopyTagsTo(currentMusicFile)
                                    End If
                                    RaiseEvent StreamMetadataChanged(sourceFile)
                                End If
                            End If
                            ' The stall sync uses user value 1, so `streamEventCallback` can tell
                            ' it apart from the metadata syncs, which use 0.
                            stream.SetStallSync(streamEventCallback, New IntPtr(1))
                        End If
                    Catch ex As System.Threading.ThreadAbortException
                        threadAborted = True
                    Finally
                        If bufferingInProgress AndAlso Not threadAborted Then
                            OnBufferingEnd(sourceFile)
                        End If
                    End Try
            End Select
            ' Title, URL and chapters are assigned even when the open failed, so error reporting
            ' can still name the track.
            stream.TrackTitle = sourceFile(TagCode.Title)
            stream.TrackArtistAndTitle = sourceFile(TagCode.ArtistAndTitle)
            stream.Url = fileUrl
            stream.Chapters = CueSheetManager.GetChapters(sourceFile)
            If stream.IsStreamOpened Then
                stream.StopAtEndOfTrack = False
                stream.StoppingWithNothingFollowing = False
                stream.StartTimeBytePosition = 0
                stream.StartTimeMsPosition = 0
                ' The tag duration is corrected from the real stream length, but only when the
                ' stream was opened from its beginning.
                If stream.Length > 0 AndAlso initialFileOffset = 0 Then
                    sourceFile.Duration.MilliSeconds = CInt(stream.BytesToSeconds(stream.Length) * 1000)
                End If
                stream.IsNextSongTriggerFired = False
                ' `StartTimeBytePosition` is only set when there is a start time. A resume-only
                ' position seeks without moving the logical start.
                If initialPositionMs > 0 Then
                    If startTimeMs > 0 Then
                        stream.StartTimeBytePosition = stream.SecondsToBytes(startTimeMs / 1000)
                        stream.StartTimeMsPosition = startTimeMs
                    End If
                    stream.SetPosition(stream.SecondsToBytes(initialPositionMs / 1000), False, False)
                End If
                Dim endAdjusted As Boolean = False
                If endTimeMs > 0 Then
                    Dim endBytePosition As Long = stream.SecondsToBytes(endTimeMs / 1000)
                    ' An end before the start collapses the playable length to the start position.
                    ' An end before the natural length trims the stream. Either way the change is
                    ' remembered for the end sync.
                    If endBytePosition < stream.StartTimeBytePosition Then
                        endAdjusted = True
                        stream.Length = stream.StartTimeBytePosition
                    ElseIf endBytePosition < stream.Length Then
                        endAdjusted = True
                        stream.Length = endBytePosition
                    End If
                End If
                ' Web streams that report no length fall back to the length implied by the tag
                ' duration.
                If stream.Length <= 0 AndAlso storeType = StorageType.WebStorage AndAlso sourceFile.Duration.MilliSeconds > 0 Then
                    stream.Length = stream.SecondsToBytes(sourceFile.Duration.MilliSeconds / 1000)
                End If
                ' Preload and crossfade are disabled by setting both triggers to `Long.MaxValue`.
                ' This happens for decode-only, out-of-band, UPnP single-file, unknown-length and
                ' CD streams.
                If decodeOnly OrElse outOfBandPlayback OrElse UpnpOutputSingleFile OrElse stream.Length <= 0 OrElse storeType = StorageType.CdStorage Then
                    stream.CrossfadePeriod.MilliSeconds = 0
                    stream.PreloadTriggerPos = Long.MaxValue
                    stream.CrossfadeTriggerPos = Long.MaxValue
                Else
                    Dim preloadSeconds As Double = If(MusicBee.Settings.PlayerSettings.PlaybackFollowsCursor, 1.25, 3.5)
                    Dim currentTrackNo As Integer
                    Dim nextTrackNo As Integer
                    ' When crossfading is on but excluded for albums, and the new file directly
                    ' follows the current one (same disc with the next track, or the next disc's
                    ' track 1), the current stream's crossfade is cancelled. Missing disc numbers
                    ' count as disc 1.
                    If MusicBee.Settings.PlayerSettings.Dsp.EffectiveCrossfadePeriod.MilliSeconds > 0 AndAlso MusicBee.Settings.PlayerSettings.Dsp.CrossfadeExcludeAlbums AndAlso CurrentMedia IsNot Nothing AndAlso String.Compare(sourceFile(TagCode.Album), CurrentMedia(TagCode.Album), StringComparison.OrdinalIgnoreCase) = 0 AndAlso String.Compare(sourceFile(TagCode.AlbumArtist), CurrentMedia(TagCode.AlbumArtist), StringComparison.OrdinalIgnoreCase) = 0 AndAlso String.Compare(sourceFile(TagCode.AlbumArtist), CurrentMedia(TagCode.AlbumArtist), StringComparison.OrdinalIgnoreCase) = 0 AndAlso String.Compare(sourceFile(TagCode.AlbumArtist), CurrentMedia(TagCode.AlbumArtist), StringComparison.OrdinalIgnoreCase) = 0 AndAlso String.Compare(sourceFile(TagCode.AlbumArtist), CurrentMedia(TagCode.AlbumArtist), StringComparison.OrdinalIgnoreCase) = 0 AndAlso String.Compare(sourceFile(TagCode.AlbumArtist), CurrentMedia(TagCode.AlbumArtist), StringComparison.OrdinalIgnoreCase) = 0 AndAlso Integer.TryParse(CurrentMedia(TagCode.TrackNo), currentTrackNo) AndAlso Integer.TryParse(sourceFile(TagCode.TrackNo), nextTrackNo) Then
                        Dim currentDiscNo As Integer
                        If Not Integer.TryParse(CurrentMedia(TagCode.DiscNo), currentDiscNo) Then
                            currentDiscNo = 1
                        End If
                        Dim nextDiscNo As Integer
                        If Not Integer.TryParse(sourceFile(TagCode.DiscNo), nextDiscNo) Then
                            nextDiscNo = 1
                        End If
                        If (nextDiscNo = currentDiscNo AndAlso nextTrackNo = currentTrackNo + 1) OrElse (nextDiscNo = currentDiscNo + 1 AndAlso nextTrackNo = 1) Then
                            ' The current stream's pending syncs are removed, and its preload is
                            ' re-armed `preloadSeconds` before its last byte with no crossfade
                            ' trigger. This joins the two tracks end to start.
                            If currentStream IsNot Nothing Then
                                If currentStream.PreloadSyncHandle <> 0 Then
                                    currentStream.RemoveSync(currentStream.PreloadSyncHandle)
                                    currentStream.PreloadSyncHandle = 0
                                End If
                                If currentStream.CrossfadeSyncHandle <> 0 Then
                                    currentStream.RemoveSync(currentStream.CrossfadeSyncHandle)
                                    currentStream.CrossfadeSyncHandle = 0
                                End If
                                currentStream.CrossfadePeriod.MilliSeconds = 0
                                currentStream.PreloadTriggerPos = currentStream.Length - 1 - currentStream.SecondsToBytes(preloadSeconds)
                                currentStream.CrossfadeTriggerPos = currentStream.Length - 1
                                If Not UpnpOutputSingleFile Then
                                    currentStream.PreloadSyncHandle = currentStream.SetSync(Bass.BASSSync.BASS_SYNC_POS, currentStream.PreloadTriggerPos, playPositionCallback, New IntPtr(1))
                                End If
                            End If
                        End If
                    End If
                    Dim lastBytePosition As Long = stream.Length - 1
                    ' Web streams, plugin streams and files with any DisableCrossfade tag value
                    ' never crossfade; they only preload shortly before the end.
                    If storeType = StorageType.WebStorage OrElse sourceFile(TagCode.DisableCrossfade).Length > 0 OrElse stream.IsPluginStream Then
                        stream.CrossfadePeriod.MilliSeconds = 0
                        stream.PreloadTriggerPos = lastBytePosition - stream.SecondsToBytes(preloadSeconds)
                        stream.CrossfadeTriggerPos = lastBytePosition
                    Else
                        ' Otherwise preload fires the crossfade period plus the preload lead
                        ' before the end. For example, with a 4 s crossfade and 3.5 s lead it
                        ' fires 7.5 s before the last byte, while the crossfade itself fires 4 s
                        ' before it.
                        stream.PreloadTriggerPos = lastBytePosition - stream.SecondsToBytes(MusicBee.Settings.PlayerSettings.Dsp.EffectiveCrossfadePeriod.Seconds + preloadSeconds)
                        stream.CrossfadePeriod = MusicBee.Settings.PlayerSettings.Dsp.EffectiveCrossfadePeriod
                        stream.CrossfadeTriggerPos = lastBytePosition - stream.SecondsToBytes(MusicBee.Settings.PlayerSettings.Dsp.EffectiveCrossfadePeriod.Seconds)
                    End If
                    ' A track too short for that window loses its crossfade and preloads
                    ' `preloadSeconds` before the end, never earlier than byte 0.
                    If stream.PreloadTriggerPos <= 0 Then
                        stream.CrossfadePeriod.MilliSeconds = 0
                        stream.PreloadTriggerPos = lastBytePosition - stream.SecondsToBytes(preloadSeconds)
                        If stream.PreloadTriggerPos < 0 Then
                            stream.PreloadTriggerPos = 0
                        End If
                        stream.CrossfadeTriggerPos = lastBytePosition
                    End If
                    If Not UpnpOutputSingleFile Then
                        ' Position syncs go to the shared `playPositionCallback`; user value 1
                        ' marks preload and 2 marks the crossfade start.
                        stream.PreloadSyncHandle = stream.SetSync(Bass.BASSSync.BASS_SYNC_POS, stream.PreloadTriggerPos, playPositionCallback, New IntPtr(1))
                        If stream.CrossfadePeriod.MilliSeconds > 0 Then
                            stream.CrossfadeSyncHandle = stream.SetSync(Bass.BASSSync.BASS_SYNC_POS, stream.CrossfadeTriggerPos, playPositionCallback, New IntPtr(2))
                        End If
                    End If
                End If
                If UpnpOutputSingleFile AndAlso Not outOfBandPlayback Then
                    If stream.PreloadTriggerPos = Long.MaxValue Then
                        upnpPreLoadTriggerMs = Integer.MaxValue
                        upnpCrossFadeTriggerMs = Integer.MaxValue
                    Else
                        ' UPnP single-file output tracks these triggers in milliseconds instead of
                        ' syncs. `BytesToSeconds` multiplied by 1e7 and divided by 1e4 equals
                        ' seconds × 1000, so 2.5 s becomes 2500.
                        upnpPreLoadTriggerMs = CInt(stream.BytesToSeconds(stream.PreloadTriggerPos) * 10000000.0 / 10000)
                        upnpCrossFadeTriggerMs = CInt(stream.BytesToSeconds(stream.CrossfadeTriggerPos) * 10000000.0 / 10000)
                    End If
                    upnpStreamEndTriggerMs = CInt(stream.BytesToSeconds(stream.Length) * 10000000.0 / 10000)
                End If
                ' Decode-only streams get an end sync (user value 10) only when their length was
                ' trimmed, and return before the free sync and volume adjustment are set.
                If decodeOnly Then
                    If Not endAdjusted Then
                        stream.EndStreamAdjustedSyncHandle = 0
                        Return
                    End If
                    stream.EndStreamAdjustedSyncHandle = stream.SetSync(Bass.BASSSync.BASS_SYNC_POS, stream.Length - 1, playPositionCallback, New IntPtr(10))
                    Return
                End If
                stream.StreamFreeSyncHandle = stream.SetSync(Bass.BASSSync.BASS_SYNC_FREE, 0, streamFreeCallback, IntPtr.Zero)
                ' For normal playback, a trimmed length gets an end sync with user value 7,
                ' because BASS would otherwise play on past the trimmed end.
                If Not endAdjusted OrElse UpnpOutputSingleFile OrElse outOfBandPlayback Then
                    stream.EndStreamAdjustedSyncHandle = 0
                Else
                    stream.EndStreamAdjustedSyncHandle = stream.SetSync(Bass.BASSSync.BASS_SYNC_POS, stream.Length - 1, playPositionCallback, New IntPtr(7))
                End If
                Dim volumeAdjustment As Double
                ' The relative volume tag scales the gain by 1 + value / 255; for example, 51
                ' multiplies it by 1.2.
                If sourceFile(TagCode.RelativeVolumeAdjustment).Length > 0 AndAlso Double.TryParse(sourceFile(TagCode.RelativeVolumeAdjustment), volumeAdjustment) Then
                    stream.ReplayGainAmplification *= (1 + volumeAdjustment / 255)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns unity gain when ReplayGain is off. A specific configured mode is used directly.
        ''' "All" picks Track under shuffle or AutoDJ, Album when the file continues an album
        ''' sequence, and Track otherwise.
        ''' </summary>
        Private Shared Function GetReplayGainValue(file As MediaFile) As Double
            Dim amplification As Double
            If Not MusicBee.Settings.PlayerSettings.Dsp.ReplayGainEnabled Then
                amplification = 1.0
            Else
                Dim gainType As GainType
                If MusicBee.Settings.PlayerSettings.Dsp.ReplayGainType <> GainType.All Then
                    gainType = MusicBee.Settings.PlayerSettings.Dsp.ReplayGainType
                ElseIf MusicBee.Settings.PlayerSettings.List.ShuffleEnabled OrElse PlayManager.AutoDj.Activated Then
                    gainType = GainType.Track
                ElseIf PlayManager.IsNextTrackInAlbumSequence(file) Then
                    gainType = GainType.Album
                Else
                    gainType = GainType.Track
                End If
                ' Falling back to the other gain type is allowed only in "All" mode.
                amplification = GetReplayGainValue(file, gainType, MusicBee.Settings.PlayerSettings.Dsp.ReplayGainType = GainType.All)
            End If
            Return amplification
        End Function

        ''' <summary>
        ''' Looks up the requested gain and, if allowed, tries the other type when it is empty. The
        ''' dB adjustment is then converted to an amplification factor.
        ''' </summary>
        Private Shared Function GetReplayGainValue(file As MediaFile, gainType As GainType, allowFallback As Boolean) As Double
            Dim amplification As Double
            Dim gainInfo As GainInformation = file.GetReplayGainValues(gainType)
            If gainInfo.IsEmpty Then
                If allowFallback Then
                    If gainType = GainType.Track Then
                        gainInfo = file.GetReplayGainValues(GainType.Album)
                    Else
                        gainInfo = file.GetReplayGainValues(GainType.Track)
                    End If
                End If
            End If
            If gainInfo.IsEmpty Then
                amplification = 1.0
            Else
                Dim gain As Double = WaveForm.DecibelToAmplication(gainInfo.AdjustmentDb)
                ' A factor of 0.01 or less is treated as invalid and replaced by unity gain, as is
                ' a missing value.
                amplification = If(gain <= 0.01, 1.0, gain)
            End If
            Return amplification
        End Function
    End Class

End Namespace
