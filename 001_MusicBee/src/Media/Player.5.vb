' Reacts to BASS sync callbacks on the playing stream and decides what follows. A preload sync
' loads the next track on a background thread. A crossfade sync hands the current stream to
' fadeoutStream and slides its volume to zero, and a slide-end sync frees that stream. An end sync
' tidies the stream and then stops, triggers the next track, or starts the pending stream. These
' callbacks share static state with the player thread (currentStream, fadeoutStream,
' pendingStream, the pending file and waitForPlaySignal), guarded in places by the lock objects
' shown. Every stop goes through ExecuteStop, which saves the resume position and listened time
' and stops the stream on a helper thread with a 1500 ms limit.
Imports System.Threading

Namespace Media
    Partial Friend Class Player

        ''' <summary>
        ''' Shared sync callback whose user pointer selects the action: 1 preload, 2 crossfade
        ''' start, 3 volume slide finished, 4 and 7 end of stream, 10 stop the channel. Every
        ''' exception is caught and dropped, so no error leaves the callback.
        ''' </summary>
        Private Shared Sub ExecutePlayPositionTrigger(ByVal syncHandle As Integer, ByVal streamHandle As Integer, ByVal data As Integer, ByVal user As IntPtr)
            Try
                Select Case user.ToInt32()
                    Case 1
                        ' The preload sync has fired, so its handle is cleared; cases 2, 4 and 7
                        ' only remove that sync while this handle is non-zero.
                        currentStream.PreloadSyncHandle = 0
                        ' Stop after current marks the stream to stop at its end; the next track is still
                        ' asked for, so the list moves on to it and this track is counted.
                        If StopAtEndOfTrack Then currentStream.StopAtEndOfTrack = True
                        ' Only one loader thread runs at a time; a preload arriving while one is
                        ' alive does nothing. The silence remover is turned off before the next
                        ' track is requested.
                        If nextTrackLoader Is Nothing OrElse Not nextTrackLoader.IsAlive Then
                            currentStream.DisableSilenceRemover()
                            ' Loading runs on a background thread so the callback returns at once;
                            ' ExecuteStop aborts this thread if it is still alive.
                            nextTrackLoader = New Thread(AddressOf ExecuteLoadNextTrack)
                            nextTrackLoader.IsBackground = True
                            nextTrackLoader.Start()
                        End If
                    Case 2
                        ' Crossfade start: a preload sync that has not fired yet is removed, so it
                        ' cannot start a second load after the handover.
                        If currentStream.PreloadSyncHandle <> 0 Then
                            currentStream.RemoveSync(currentStream.PreloadSyncHandle)
                            currentStream.PreloadSyncHandle = 0
                        End If
                        currentStream.CrossfadeSyncHandle = 0
                        ' With stop-after-current set, nothing is done here; the stream plays to
                        ' its end, where case 4/7 stops playback.
                        If Not StopAtEndOfTrack Then
                            Dim loadingFile As MediaFile = Nothing
                            ' The pending file is read under its lock and is reported as loading
                            ' only while its status is still Pending.
                            SyncLock pendingMusicFileLock
                                If pendingMusicFile IsNot Nothing AndAlso pendingMusicFile.Status = MediaFileStatus.Pending Then
                                    loadingFile = pendingMusicFile
                                End If
                            End SyncLock
                            If loadingFile IsNot Nothing Then
                                OnFileLoading(loadingFile, True)
                            End If
                            ' The end-of-stream sync is removed so the outgoing stream, now
                            ' fading, does not also run the end-of-stream case.
                            currentStream.RemoveEndOfStreamSync()
                            currentStream.DisableSilenceRemover()
                            ' A stream still fading from an earlier crossfade is closed at once
                            ' before the current one takes its place.
                            If fadeoutStream IsNot Nothing Then
                                fadeoutStream.Close(0)
                            End If
                            fadeoutStream = currentStream
                            ' The fade length is the time left in the stream, capped at the
                            ' crossfade period. Example: 3 s of bytes left with a 5000 ms
                            ' crossfade gives a 3000 ms slide; 8 s left gives 5000 ms.
                            Dim remainingBytes As Long = fadeoutStream.Length - fadeoutStream.GetPosition()
                            Dim fadePeriod As New Duration(CInt(fadeoutStream.BytesToSeconds(remainingBytes) * 1000))
                            ' With no time left, no slide is started: the stream is closed and the
                            ' output reset directly.
                            If fadePeriod.MilliSeconds <= 0 Then
                                fadeoutStream.Close(0)
                                fadeoutStream = Nothing
                                SoundStream.Reset()
                            Else
                                If fadePeriod.MilliSeconds > fadeoutStream.CrossfadePeriod.MilliSeconds Then
                                    fadePeriod = fadeoutStream.CrossfadePeriod
                                End If
                                ' Code 3 on the slide sync brings control back to case 3 when the
                                ' volume reaches zero. If either the sync or the slide cannot be
                                ' set, the stream is closed at once, so fadeoutStream never holds
                                ' a stream that nothing will free.
                                If fadeoutStream.SetSync(Bass.BASSSync.BASS_SYNC_SLIDE, 0L, playPositionCallback, New IntPtr(3)) = 0 OrElse Not fadeoutStream.SetSlide(Bass.BASSAttribute.BASS_ATTRIB_VOL, 0.0F, fadePeriod.MilliSeconds) Then
                                    fadeoutStream.Close(0)
                                    fadeoutStream = Nothing
                                    SoundStream.Reset()
                                End If
                            End If
                            ' If the preload path already triggered the next track, only the play
                            ' signal is released. Otherwise the next track, or the next streamed
                            ' playlist entry, is requested now.
                            If Not currentStream.IsNextSongTriggerFired Then
                                If currentStreamedPlaylist Is Nothing Then
                                    IsNextTrackLoading = True
                                    TriggerNextTrack(False, IsTimeListenedCountable)
                                Else
                                    TriggerNextPlaylistTrack()
                                End If
                            Else
                                waitForPlaySignal.Set()
                            End If
                        End If
                    Case 3
                        If fadeoutStream IsNot Nothing Then
                            ' This comparison is made before freeing. If the faded stream is still
                            ' the current one, nothing replaced it, so the output clone is dropped
                            ' and playback is stopped on a separate thread.
                            Dim isCurrentStream As Boolean = currentStream IsNot Nothing AndAlso fadeoutStream.Handle = currentStream.Handle
                            FreeStream(fadeoutStream)
                            fadeoutStream = Nothing
                            If isCurrentStream Then
                                SoundStream.CloseOutputStreamClone()
                                SoundStream.OutputStreamHandle = 0
                                ' The array hands StoppingWithNothingFollowing and
                                ' IsNextSongTriggerFired, in that order, to ExecuteDelayedStop as
                                ' its two flags.
                                Dim delayedStopThread As New Thread(AddressOf ExecuteDelayedStop) With {.IsBackground = True}
                                delayedStopThread.Start(New Object() {currentStream.StoppingWithNothingFollowing, currentStream.IsNextSongTriggerFired})
                            End If
                        End If
                    Case 4, 7
                        ' currentStream is copied once, so every later check in this case uses the
                        ' same instance even if another thread changes the field.
                        Dim stream As SoundStream = currentStream
                        Dim timeCountable As Boolean
                        If stream IsNot Nothing Then
                            ' Any preload or crossfade sync still set is removed, so neither can
                            ' fire after the end has been handled.
                            If stream.PreloadSyncHandle <> 0 Then
                                stream.RemoveSync(stream.PreloadSyncHandle)
                                stream.PreloadSyncHandle = 0
                            End If
                            If stream.CrossfadeSyncHandle <> 0 Then
                                stream.RemoveSync(stream.CrossfadeSyncHandle)
                                stream.CrossfadeSyncHandle = 0
                            End If
                            If Not stream.IsPluginStream Then
                                ' openStreamChannels keeps the same end from being handled twice:
                                ' a handle already listed leaves the whole case through Exit
                                ' Select. Entries are removed again in ExecuteStreamFreeTrigger.
                                ' Streams followed by a virtual track are not added, matching the
                                ' fact that they are not closed below.
                                SyncLock openStreamChannels
                                    If openStreamChannels.IndexOf(stream.Handle) <> -1 Then
                                        Exit Select
                                    End If
                                    If Not stream.IsVirtualTrackFollowing Then
                                        openStreamChannels.Add(stream.Handle)
                                    End If
                                End SyncLock
                            End If
                            Dim playingFile As MediaFile = CurrentMedia
                            ' For a non-virtual file that has a remembered position, the value is
                            ' reset to "0" under the file's lock and then the cache is updated.
                            If playingFile IsNot Nothing AndAlso playingFile(TagCode.RememberPlaybackPosition).Length > 0 AndAlso Not playingFile.IsVirtualFile Then
                                SyncLock playingFile
                                    playingFile(TagCode.RememberPlaybackPosition) = "0"
                                End SyncLock
                                FileManager.UpdateCache(playingFile)
                            End If
                            ' Countability is read before the stream is closed and is passed to
                            ' TriggerNextTrack below.
                            timeCountable = IsTimeListenedCountable
                            stream.RemoveEndOfStreamSync()
                            If Not stream.IsVirtualTrackFollowing Then
                                stream.Close(0)
                            End If
                            stream.PartialFileByteOffset = 0
                            stream.PartialFileMsOffset = 0
                            stream.PartialFileDecodedByteOffset = 0L
                        End If
                        ' There are three outcomes. Playback stops when there is no stream or
                        ' stop-after-current is set. The next track is requested if it was not
                        ' triggered yet. Otherwise the pending stream prepared by the preload is
                        ' started.
                        If stream Is Nothing OrElse stream.StopAtEndOfTrack OrElse StopAtEndOfTrack Then
                            Dim stopThread As New Thread(AddressOf ExecuteDelayedStop)
                            stopThread.IsBackground = True
                            If stream Is Nothing Then
                                stopThread.Start(New Object() {False, False})
                            Else
                                ' Here the first flag is the negation of
                                ' StoppingWithNothingFollowing, so PlayStoppedAfterCurrent is
                                ' raised only when a track was to follow. With no stream, both
                                ' flags are False and no event is raised.
                                stopThread.Start(New Object() {Not stream.StoppingWithNothingFollowing, stream.IsNextSongTriggerFired})
                            End If
                        ElseIf Not stream.IsNextSongTriggerFired Then
                            SoundStream.Reset()
                            If currentStreamedPlaylist Is Nothing Then
                                IsNextTrackLoading = True
                                TriggerNextTrack(False, timeCountable)
                            Else
                                TriggerNextPlaylistTrack()
                            End If
                        Else
                            ' The pending stream is read under pendingStreamLock. A virtual-track
                            ' follower hands over through Replace. An unopened stream, or one with
                            ' different playback settings, needs the output reset. Otherwise the
                            ' effects are applied and it is played, and on success the output
                            ' position is rewound to byte 0.
                            SyncLock pendingStreamLock
                                If pendingStream IsNot Nothing Then
                                    If stream.IsVirtualTrackFollowing Then
                                        stream.Replace(pendingStream)
                                        pendingStream.HasPlayStarted = True
                                    ElseIf Not pendingStream.IsStreamOpened OrElse Not SoundStream.IsSamePlaybackSettings(pendingStream) Then
                                        SoundStream.Reset()
                                    Else
                                        ApplyEqualiser(pendingStream)
                                        ApplyAmplification(pendingStream)
                                        If Not pendingStream.Play() Then
                                            SoundStream.Reset()
                                        Else
                                            Bass.BASS_ChannelSetPosition(SoundStream.OutputStreamHandle, 0L, Bass.BASSMode.BASS_POS_BYTES)
                                        End If
                                    End If
                                Else
                                    SoundStream.Reset()
                                End If
                            End SyncLock
                            ' The signal is set on every path through this branch, after the lock
                            ' is released.
                            waitForPlaySignal.Set()
                        End If
                    Case 10
                        ' Code 10 stops the channel that raised the sync, by its handle.
                        Bass.BASS_ChannelStop(streamHandle)
                End Select
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Runs on the loader thread. Without a streamed playlist it triggers the next track with
        ''' waitForCrossfadeStart True, which leaves the play signal reset. With a playlist it
        ''' resets the signal itself before asking for the next entry. Errors are logged.
        ''' </summary>
        Private Shared Sub ExecuteLoadNextTrack()
            Try
                If currentStreamedPlaylist Is Nothing Then
                    TriggerNextTrack(True, IsTimeListenedCountable)
                Else
                    waitForPlaySignal.Reset()
                    TriggerNextPlaylistTrack()
                End If
            Catch ex As Exception
                ErrorHandler.LogError(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Waits for a delay chosen by output API before stopping: DirectSound sleeps for the BASS
        ''' buffer length in ms, ASIO for 100 ms, WASAPI for 400 ms, and the Winamp plugin until it
        ''' reports end of playback; UPnP does not wait. Then a hard stop runs.
        ''' </summary>
        Private Shared Sub ExecuteDelayedStop(ByVal parameters As Object)
            Try
                Select Case MusicBee.Settings.PlayerSettings.Output.Api
                    Case DeviceOutputApi.DirectSound
                        Thread.Sleep(Bass.BASS_GetConfig(Bass.BASSConfig.BASS_CONFIG_BUFFER))
                    Case DeviceOutputApi.Asio
                        Thread.Sleep(100)
                    Case DeviceOutputApi.Wasapi
                        Thread.Sleep(400)
                    Case DeviceOutputApi.WinampPlugin
                        WinampOutputPlugin.WaitForEndOfPlayback()
                    Case DeviceOutputApi.Upnp
                End Select
                ExecuteStop(True, MusicBee.Media.PlayState.Stopped, -1)
                ' parameters must be a two-Boolean Object array as built by
                ' ExecutePlayPositionTrigger; any other shape throws here, after the stop has
                ' already happened, and the error is dropped.
                Dim values As Object() = DirectCast(parameters, Object())
                Dim notifyStopped As Boolean = DirectCast(values(0), Boolean)
                Dim nextTrackTriggered As Boolean = DirectCast(values(1), Boolean)
                If notifyStopped Then
                    ' The pending file is reported only when the next track had been triggered;
                    ' otherwise Nothing is passed.
                    RaiseEvent PlayStoppedAfterCurrent(If(nextTrackTriggered, pendingMusicFile, Nothing))
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Raises NextTrackTrigger at most once per stream, guarded by IsNextSongTriggerFired. With
        ''' waitForCrossfadeStart True (the preload path), waitForPlaySignal is reset and stays so
        ''' until the crossfade or end case sets it. With False, the signal is set at once.
        ''' </summary>
        Private Shared Sub TriggerNextTrack(ByVal waitForCrossfadeStart As Boolean, ByVal isTimeCountable As Boolean)
            If currentStream IsNot Nothing AndAlso Not currentStream.IsNextSongTriggerFired Then
                currentStream.IsNextSongTriggerFired = True
                If Not waitForCrossfadeStart Then
                    waitForPlaySignal.Set()
                Else
                    waitForPlaySignal.Reset()
                End If
                Try
                    RaiseEvent NextTrackTrigger(isTimeCountable)
                Catch ex As ThreadAbortException
                Catch ex As Exception
                    OnError(ex)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Advances the streamed playlist by one and starts ExecutePlay for that entry on a new
        ''' playerThread, marking the current stream as having triggered its successor. At the end
        ''' of the list, the stream is instead marked to stop at its end with nothing following,
        ''' which the end case turns into a delayed stop without PlayStoppedAfterCurrent.
        ''' </summary>
        Private Shared Sub TriggerNextPlaylistTrack()
            Try
                Dim nextFile As MediaFile
                RaiseEvent StreamMetadataChanging(CurrentMedia)
                nextFile = GetNextPlaylistTrack(1)
                If nextFile Is Nothing Then
                    currentStream.StopAtEndOfTrack = True
                    currentStream.StoppingWithNothingFollowing = True
                Else
                    playerThread = New Thread(AddressOf ExecutePlay)
                    playerThread.IsBackground = True
                    ' The wait handle is reset before the new thread starts, so the reset cannot
                    ' race with anything that thread does.
                    pendingPlayWait.Reset()
                    playerThread.Start(New Object() {nextFile, Nothing})
                    currentStream.IsNextSongTriggerFired = True
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Moves the index by increment and returns the entry there. When the index is out of
        ''' range, it returns Nothing and clears the streamed playlist, so later checks treat
        ''' playback as no longer playlist-driven. Example: with 3 entries at index 2, increment 1
        ''' gives 3, so the list is dropped and Nothing is returned; the index itself is not reset.
        ''' </summary>
        Private Shared Function GetNextPlaylistTrack(ByVal increment As Integer) As MediaFile
            currentStreamedPlaylistIndex += increment
            Dim result As MediaFile
            If currentStreamedPlaylistIndex < 0 OrElse currentStreamedPlaylistIndex >= currentStreamedPlaylist.Count Then
                currentStreamedPlaylist = Nothing
                result = Nothing
            Else
                Dim resolvedFile As MediaFile
                Dim playlistFile As MediaFile = currentStreamedPlaylist(currentStreamedPlaylistIndex)
                Try
                    ' The library's copy of the file is preferred. A playlist duration fills in a
                    ' missing duration, and any lookup failure falls back to the playlist entry
                    ' itself.
                    resolvedFile = FileManager.GetFile(playlistFile.Url)
                    If resolvedFile.Duration.MilliSeconds <= 0 AndAlso playlistFile.Duration.MilliSeconds > 0 Then
                        resolvedFile.Duration = playlistFile.Duration
                    End If
                Catch ex As Exception
                    resolvedFile = playlistFile
                End Try
                result = resolvedFile
            End If
            Return result
        End Function

        ''' <summary>
        ''' Copies tags read from a stream into the file. When both artist and title are empty, the
        ''' album text becomes the title and the album is cleared. The format comes from the channel
        ''' type and is blank for types not listed. Bitrate is set only when positive, as constant
        ''' and narrowed to Short.
        ''' </summary>
        Private Shared Sub GetStreamMetadata(ByVal data As Bass.BassTags.TAG_INFO, ByVal file As MediaFile)
            If String.IsNullOrEmpty(data.Artist) AndAlso String.IsNullOrEmpty(data.Title) Then
                file(TagCode.Title) = data.Album
                file(TagCode.Album) = ""
            Else
                file(TagCode.Artist) = data.Artist
                file(TagCode.Title) = data.Title
                file(TagCode.Album) = data.Album
            End If
            file(TagCode.Genre) = data.Genre
            file(TagCode.Comment) = data.Comment
            Select Case data.ChannelInfo.ctype
                Case Bass.BASSChannelType.BASS_CTYPE_STREAM_AAC
                    file(TagCode.FileFormat) = "AAC"
                Case Bass.BASSChannelType.BASS_CTYPE_STREAM_OGG
                    file(TagCode.FileFormat) = "OGG"
                Case Bass.BASSChannelType.BASS_CTYPE_STREAM_MP3
                    file(TagCode.FileFormat) = "MP3"
                Case Bass.BASSChannelType.BASS_CTYPE_STREAM_WMA
                    file(TagCode.FileFormat) = "WMA"
                Case Bass.BASSChannelType.BASS_CTYPE_STREAM_FLAC
                    file(TagCode.FileFormat) = "FLAC"
                Case Else
                    file(TagCode.FileFormat) = ""
            End Select
            If data.Bitrate > 0 Then
                file.Bitrate = New Bitrate(BitrateType.Constant, CShort(data.Bitrate))
            End If
        End Sub

        ''' <summary>
        ''' Sync callback for stream events. Code 0 is a metadata change: tags are re-read into
        ''' currentMusicFile, and if the title or artist differs by ordinal compare, listened time
        ''' restarts and the timer is armed once for 11000 ms. Other codes report buffering, which
        ''' starts when data is 0 and ends otherwise.
        ''' </summary>
        Private Shared Sub ExecuteStreamEventTrigger(ByVal syncHandle As Integer, ByVal streamHandle As Integer, ByVal data As Integer, ByVal user As IntPtr)
            Try
                If user.ToInt32() = 0 Then
                    If httpStreamTagBlock IsNot Nothing AndAlso currentStream IsNot Nothing Then
                        ' The clone is taken before reading, so the change can be detected and the
                        ' old metadata passed to StreamMetadataChanging.
                        Dim previousFile As MediaFile = currentMusicFile.Clone()
                        If Bass.BassTags.BASS_TAG_GetFromURL(currentStream.Handle, httpStreamTagBlock, currentMusicFile(TagCode.Encoder).Length = 0) Then
                            GetStreamMetadata(httpStreamTagBlock, currentMusicFile)
                            If String.Compare(currentMusicFile(TagCode.Title), previousFile(TagCode.Title), StringComparison.Ordinal) <> 0 OrElse String.Compare(currentMusicFile(TagCode.Artist), previousFile(TagCode.Artist), StringComparison.Ordinal) <> 0 Then
                                RaiseEvent StreamMetadataChanging(previousFile)
                                ' Listened time restarts from zero for the new item in the stream.
                                accumulatedPlayTime = 0
                                playStartTime = DateTime.UtcNow
                                metadataChangedTimer.Change(11000, -1)
                            End If
                        End If
                    End If
                ElseIf data = 0 Then
                    OnBufferingStart(CurrentMedia)
                Else
                    OnBufferingEnd(CurrentMedia)
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Runs when a stream is freed. It drops the handle from openStreamChannels and releases
        ''' any resource registered for the handle: temp URLs are deleted, disposables are disposed,
        ''' and other values are just dropped. Lookup and removal happen together under the lock, so
        ''' a resource is released by at most one caller. The Finally block clears
        ''' isStopAtEndOfTrack even when an error occurs.
        ''' </summary>
        Private Shared Sub ExecuteStreamFreeTrigger(ByVal syncHandle As Integer, ByVal streamHandle As Integer, ByVal data As Integer, ByVal user As IntPtr)
            Try
                SyncLock openStreamChannels
                    openStreamChannels.Remove(streamHandle)
                End SyncLock
                Dim resource As Object = Nothing
                Dim found As Boolean
                SyncLock streamResources
                    found = streamResources.TryGetValue(streamHandle, resource)
                    If found Then
                        streamResources.Remove(streamHandle)
                    End If
                End SyncLock
                Dim resourceUrl As Url
                If found Then
                    If TypeOf resource Is Url Then
                        resourceUrl = DirectCast(resource, Url)
                        If FileLocation.IsTempUrl(resourceUrl) Then
                            StorageManager.DeleteFile(resourceUrl, True, True)
                        End If
                    ElseIf TypeOf resource Is IDisposable Then
                        DirectCast(resource, IDisposable).Dispose()
                    End If
                End If
                RaiseEvent StreamClosed()
            Catch ex As Exception
            Finally
                isStopAtEndOfTrack = False
            End Try
        End Sub

        ''' <summary>
        ''' Runs once after the delay set in ExecuteStreamEventTrigger and reports the file's
        ''' metadata as it is at that time.
        ''' </summary>
        Private Shared Sub metadataChangedTimer_Tick(ByVal state As Object)
            Try
                RaiseEvent StreamMetadataChanged(currentMusicFile)
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Adds three effects to the stream: damp at priority 3, compressor at 2 and a fixed volume
        ''' at 1. In BASS, a higher priority is applied first, so the chain is damp, then
        ''' compressor, then volume.
        ''' </summary>
        Private Shared Sub ApplyDynamicVolumeAdjustmentSettings(ByVal streamHandle As Integer)
            Bass.BassFx.Load()
            Dim dampHandle As Integer = Bass.BASS_ChannelSetFX(streamHandle, Bass.BASSFXType.BASS_FX_BFX_DAMP, 3)
            Dim damp As New Bass.BassFx.BASS_BFX_DAMP()
            damp.Preset_Soft()
            damp.fDelay = 3.0F
            Bass.BASS_FXSetParameters(dampHandle, damp)
            Dim compressorHandle As Integer = Bass.BASS_ChannelSetFX(streamHandle, Bass.BASSFXType.BASS_FX_BFX_COMPRESSOR, 2)
            Dim compressor As New Bass.BassFx.BASS_BFX_COMPRESSOR()
            compressor.fGain = 2.0F
            compressor.fThreshold = -16.0F
            compressor.fRatio = 4.0F
            compressor.fAttack = 2.2F
            compressor.fRelease = 800.0F
            Bass.BASS_FXSetParameters(compressorHandle, compressor)
            Dim volumeHandle As Integer = Bass.BASS_ChannelSetFX(streamHandle, Bass.BASSFXType.BASS_FX_BFX_VOLUME, 1)
            Dim volume As New Bass.BassFx.BASS_BFX_VOLUME(0.6309F)
            Bass.BASS_FXSetParameters(volumeHandle, volume)
        End Sub

        ''' <summary>
        ''' Loads the named settings into currentEqualiser even when the stream has no handle, so
        ''' later amplification uses them. A Nothing name removes the stream's equaliser effect.
        ''' With auto-select on, the genre picks the preset by name. The old effect is always
        ''' replaced by a new peaking EQ at priority 50, with one band per gain value.
        ''' </summary>
        Private Shared Sub ApplyEqualiserSettings(ByVal stream As SoundStream, ByVal equaliserName As String, ByVal file As MediaFile)
            Bass.BassFx.Load()
            currentEqualiser = EqualiserManager.GetSettings(equaliserName)
            If stream IsNot Nothing AndAlso stream.Handle <> 0 Then
                If equaliserName Is Nothing Then
                    If stream.EqualiserHandle <> 0 Then
                        Bass.BASS_ChannelRemoveFX(stream.Handle, stream.EqualiserHandle)
                        stream.EqualiserHandle = 0
                    End If
                Else
                    Dim isTenBand As Boolean
                    If currentEqualiser.AutoSelect AndAlso file IsNot Nothing AndAlso file.TagHasValue(TagCode.Genre) Then
                        Dim genreSettings As EqualiserSettings = EqualiserManager.GetSettings(FileLocation.GetLocalFilename(file(TagCode.Genre)))
                        ' The genre category is tried only when the genre lookup returns the
                        ' NoSettings10 instance itself, compared by reference.
                        If genreSettings Is EqualiserManager.NoSettings10 Then
                            genreSettings = EqualiserManager.GetSettings(FileLocation.GetLocalFilename(file(TagCode.GenreCategory)))
                        End If
                        currentEqualiser = genreSettings
                    End If
                    If stream.EqualiserHandle <> 0 Then
                        Bass.BASS_ChannelRemoveFX(stream.Handle, stream.EqualiserHandle)
                    End If
                    stream.EqualiserHandle = Bass.BASS_ChannelSetFX(stream.Handle, Bass.BASSFXType.BASS_FX_BFX_PEAKEQ, 50)
                    ' Ten or fewer gains use the 10-band centres at bandwidth 1.0; more use the
                    ' 15-band centres at 0.79. Example: 15 gains set bands 0 to 14 from Bands15.
                    isTenBand = currentEqualiser.GainDb.Length <= 10
                    For band As Integer = 0 To currentEqualiser.GainDb.Length - 1
                        Dim peakEq As New Bass.BassFx.BASS_BFX_PEAKEQ()
                        peakEq.lBand = band
                        If isTenBand Then
                            peakEq.fBandwidth = 1.0F
                            peakEq.fCenter = EqualiserManager.Bands10(band)
                        Else
                            peakEq.fBandwidth = 0.79F
                            peakEq.fCenter = EqualiserManager.Bands15(band)
                        End If
                        peakEq.fGain = currentEqualiser.GainDb(band)
                        Bass.BASS_FXSetParameters(stream.EqualiserHandle, peakEq)
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' Reads the DSP and output settings under playerStateLock and applies them, but only to an
        ''' opened stream.
        ''' </summary>
        Private Shared Sub ApplyAmplification(ByVal stream As SoundStream)
            If stream IsNot Nothing AndAlso stream.IsStreamOpened Then
                SyncLock playerStateLock
                    ApplyAmplification(stream, MusicBee.Settings.PlayerSettings.Dsp.EqualiserEnabled, MusicBee.Settings.PlayerSettings.Output.Api)
                End SyncLock
            End If
        End Sub

        ''' <summary>
        ''' The combined gain is the ReplayGain factor, times the equaliser pre-amp when enabled,
        ''' times playerVolume under WASAPI. Example: 0.8 × 1.25 gives 1.0 without WASAPI, so any
        ''' amplifier effect is removed. Any other value creates the volume effect once per stream;
        ''' after that, only its level is updated.
        ''' </summary>
        Private Shared Sub ApplyAmplification(ByVal stream As SoundStream, ByVal equaliserEnabled As Boolean, ByVal outputApi As DeviceOutputApi)
            Dim amplification As Double = stream.ReplayGainAmplification
            If equaliserEnabled AndAlso currentEqualiser IsNot Nothing Then
                amplification *= currentEqualiser.PreAmpLevel
            End If
            If outputApi = DeviceOutputApi.Wasapi Then
                amplification *= playerVolume
            End If
            If amplification = 1.0 Then
                ' The handle is cleared only if the removal succeeds, so a failed removal is tried
                ' again on the next call.
                If stream.SoundAmplifierHandle <> 0 AndAlso Bass.BASS_ChannelRemoveFX(stream.Handle, stream.SoundAmplifierHandle) Then
                    stream.SoundAmplifierHandle = 0
                End If
            Else
                Bass.BassFx.Load()
                Dim volume As New Bass.BassFx.BASS_BFX_VOLUME()
                If stream.SoundAmplifierHandle = 0 Then
                    stream.SoundAmplifierHandle = Bass.BASS_ChannelSetFX(stream.Handle, Bass.BASSFXType.BASS_FX_BFX_VOLUME, 2147483646)
                End If
                volume.fVolume = CSng(amplification)
                volume.lChannel = 0
                Bass.BASS_FXSetParameters(stream.SoundAmplifierHandle, volume)
            End If
        End Sub

        ''' <summary>
        ''' Blocks the caller, polling every 500 ms, until the state is Playing and not suspended;
        ''' there is no timeout.
        ''' </summary>
        Public Shared Sub WaitWhileNotPlaying()
            Do
                If PlayState = MusicBee.Media.PlayState.Playing AndAlso Not SuspendWhileNotPlaying Then
                    Exit Do
                End If
                Thread.Sleep(500)
            Loop
        End Sub

        Public Shared Sub [Stop]()
            ExecuteStop(False, MusicBee.Media.PlayState.Stopped, -1)
        End Sub

        ''' <summary>
        ''' Stops playback, fading out over the crossfade period when asked. The fade is skipped
        ''' when no crossfade is asked for or set, when a fade is already running, or when
        ''' playerThread is still playing something. Otherwise the current stream becomes
        ''' fadeoutStream and slides to zero, and case 3 of the play-position callback frees it. If
        ''' the sync or slide cannot be set, an immediate stop is used instead.
        ''' </summary>
        Public Shared Sub [Stop](ByVal trackIsFollowing As Boolean, ByVal crossfadeFollowingTrack As Boolean, Optional ByVal rampDownDuration As Integer = -1)
            Dim newPlayState As PlayState = If(trackIsFollowing, MusicBee.Media.PlayState.StoppedTrackFollowing, MusicBee.Media.PlayState.Stopped)
            If Not crossfadeFollowingTrack OrElse currentStream Is Nothing OrElse currentStream.CrossfadePeriod.MilliSeconds = 0 OrElse fadeoutStream IsNot Nothing OrElse (playerThread IsNot Nothing AndAlso playerThread.IsAlive) Then
                ExecuteStop(trackIsFollowing, newPlayState, rampDownDuration)
                Return
            End If
            fadeoutStream = currentStream
            If fadeoutStream.SetSync(Bass.BASSSync.BASS_SYNC_SLIDE, 0L, playPositionCallback, New IntPtr(3)) = 0 OrElse Not fadeoutStream.SetSlide(Bass.BASSAttribute.BASS_ATTRIB_VOL, 0.0F, fadeoutStream.CrossfadePeriod.MilliSeconds) Then
                ExecuteStop(trackIsFollowing, newPlayState, rampDownDuration)
            End If
        End Sub

        ''' <summary>
        ''' Hard stop. Passing terminate True also makes ExecuteStop dispose the FFT timer and skip
        ''' its closing position updates.
        ''' </summary>
        Public Shared Sub StopNow(Optional ByVal terminate As Boolean = False)
            terminating = terminate
            ExecuteStop(True, MusicBee.Media.PlayState.Stopped, -1)
        End Sub

        ''' <summary>
        ''' Stops in a fixed order. First the resume position and listened time are saved. Then the
        ''' position timer and any loader or player thread are halted, the play signal is released,
        ''' a separate fading stream is freed, and the current stream is stopped on a helper thread.
        ''' Finally currentStream is cleared and the new state is set. If that helper takes over
        ''' 1500 ms, stopFailed is set and PlayStopException is thrown before the later steps run.
        ''' </summary>
        Private Shared Sub ExecuteStop(ByVal hardStop As Boolean, Optional ByVal newPlayState As PlayState = MusicBee.Media.PlayState.Stopped, Optional ByVal rampDownDuration As Integer = -1)
            Dim stopper As New StreamStopper()
            stopper.HardStop = hardStop
            stopper.NewPlayState = newPlayState
            stopper.RampDownDuration = rampDownDuration
            StopPosition = Position
            If terminating AndAlso captureFftTimer IsNot Nothing Then
                captureFftTimer.Dispose()
                captureFftTimer = Nothing
            End If
            If nextTrackLoader IsNot Nothing AndAlso nextTrackLoader.IsAlive Then
                nextTrackLoader.Abort()
                nextTrackLoader = Nothing
            End If
            Dim originalFile As MediaFile = originalMusicFile
            If originalFile IsNot Nothing Then
                If originalFile(TagCode.RememberPlaybackPosition).Length > 0 Then
                    ' Only files that already hold a remembered position are updated: non-virtual
                    ' files, plus podcast episodes even when virtual.
                    If Not originalFile.IsVirtualFile OrElse TypeOf originalFile Is PodcastEpisode Then
                        SyncLock originalFile
                            ' A stop within 20000 ms of the adjusted end counts as finished and
                            ' stores "0". Example: a 180000 ms track stopped at 170000 stores "0";
                            ' stopped at 150000 it stores "150000".
                            If StopPosition >= originalFile.DurationAdjusted.MilliSeconds - 20000 Then
                                originalFile(TagCode.RememberPlaybackPosition) = "0"
                            Else
                                originalFile(TagCode.RememberPlaybackPosition) = StopPosition.MilliSeconds.ToString()
                            End If
                        End SyncLock
                        FileManager.UpdateCache(originalFile)
                    End If
                End If
                originalMusicFile = Nothing
            End If
            If playStartTime <> DateTime.MinValue Then
                ' Ticks are 100 ns, so dividing by 10000 gives ms. MinValue marks time not being
                ' counted, so no span is added twice.
                accumulatedPlayTime += CInt((DateTime.UtcNow.Ticks - playStartTime.Ticks) \ 10000L)
                playStartTime = DateTime.MinValue
            End If
            Dim lastBytePosition As Long = lastTrackBytePosition
            Dim lastMsPosition As Integer = lastTrackMsPosition
            ' The state is captured before stopping and written back just before SetPlayState, so
            ' SetPlayState changes from the state that was playing.
            stopper.PreviousPlayState = PlayState
            playPositionTimer.Change(-1, -1)
            positionLocked = True
            If playerThread IsNot Nothing AndAlso playerThread.IsAlive Then
                playerThread.Abort()
            End If
            waitForPlaySignal.Set()
            If bufferingInProgress Then
                bufferingInProgress = False
                RaiseEvent BufferingEnd(pendingMusicFile)
            End If
            stopper.Stream = currentStream
            If fadeoutStream IsNot Nothing Then
                ' A fading stream is freed here only when it is not the stream being stopped,
                ' since the stopper handles that one. With continuous UPnP output, it is left
                ' alone.
                If stopper.Stream Is Nothing OrElse fadeoutStream.Handle <> stopper.Stream.Handle Then
                    If Not UpnpOutputContinuous Then
                        FreeStream(fadeoutStream)
                    End If
                End If
            End If
            fadeoutStream = Nothing
            If stopper.Stream Is Nothing Then
                ' With no current stream, position tracking is cleared, but only if a position had
                ' been recorded.
                If lastBytePosition > 0L Then
                    lastTrackPositionUnchangedCount = 0
                    lastTrackMsPosition = -1
                    lastTrackBytePosition = -1L
                End If
            Else
                If MusicBee.Settings.PlayerSettings.Output.Api <> DeviceOutputApi.Upnp Then
                    Dim stopStart As New ThreadStart(AddressOf stopper.StopStream)
                    Dim stopThread As New Thread(stopStart) With {.IsBackground = True}
                    stopThread.Start()
                    ' A background thread with Join keeps a hung output from blocking the caller
                    ' for more than 1500 ms; UPnP output skips this and is stopped further down,
                    ' after the state change.
                    If Not stopThread.Join(1500) Then
                        stopFailed = True
                        Throw New PlayStopException()
                    End If
                End If
                If Not terminating Then
                    ' Single-file UPnP compares the ms position, everything else the byte
                    ' position. When that position differs from the stream's start, the
                    ' partial-file offsets are cleared and the start becomes the last known
                    ' position.
                    If If(UpnpOutputSingleFile, lastMsPosition <> stopper.Stream.StartTimeMsPosition, lastBytePosition <> stopper.Stream.StartTimeBytePosition) Then
                        stopper.Stream.PartialFileByteOffset = 0
                        stopper.Stream.PartialFileDecodedByteOffset = 0L
                        stopper.Stream.PartialFileMsOffset = 0
                        lastTrackMsPosition = stopper.Stream.StartTimeMsPosition
                        lastTrackBytePosition = stopper.Stream.StartTimeBytePosition
                        lastTrackPositionUnchangedCount = 0
                    End If
                End If
            End If
            currentStream = Nothing
            PlayState = stopper.PreviousPlayState
            SetPlayState(stopper.NewPlayState)
            If MusicBee.Settings.PlayerSettings.Output.Api = DeviceOutputApi.Upnp AndAlso stopper.Stream IsNot Nothing Then
                stopper.Stream.Stop(True)
            End If
            If DspManager.HdCdDsp.State <> HdCdStatus.NotDetected Then
                MusicBeeMain.StatusActivityText = ""
            End If
            lastKeepSpinningTick = 0L
            ' Position listeners are notified only when a position had been recorded and the app
            ' is not terminating.
            If If(UpnpOutputSingleFile, lastMsPosition, lastBytePosition) > 0L AndAlso Not terminating Then
                OnPositionChanged()
            End If
        End Sub

        Public Shared Sub Pause()
            Pause(False)
        End Sub

        ''' <summary>
        ''' temporaryPause is stored even when nothing is playing. Listened time so far is added,
        ''' and the pause start is noted for Resume. The stream fades on pause only for a
        ''' non-temporary pause with the setting on and without continuous UPnP output. Single-file
        ''' UPnP output leaves the local stream alone.
        ''' </summary>
        Private Shared Sub Pause(ByVal temporaryPauseOnly As Boolean)
            temporaryPause = temporaryPauseOnly
            If PlayState = MusicBee.Media.PlayState.Playing Then
                playPositionTimer.Change(-1, -1)
                SetPlayState(MusicBee.Media.PlayState.Paused)
                If currentStream IsNot Nothing Then
                    If playStartTime <> DateTime.MinValue Then
                        accumulatedPlayTime += CInt((DateTime.UtcNow.Ticks - playStartTime.Ticks) \ 10000L)
                        playStartTime = DateTime.MinValue
                    End If
                    pauseStartTime = DateTime.UtcNow
                    If Not UpnpOutputSingleFile Then
                        currentStream.Pause(MusicBee.Settings.PlayerSettings.Dsp.FadeSoundOnStop AndAlso Not temporaryPauseOnly AndAlso Not UpnpOutputContinuous, currentMusicFile.IsContinuousStream)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Resumes a paused stream. If the stream cannot simply continue, it is restarted:
        ''' continuous streams are stopped and played again from the saved position, and others are
        ''' repositioned. After a normal resume, a position past the crossfade trigger fires the
        ''' next track at once, and one past the preload trigger starts a preload.
        ''' </summary>
        Public Shared Sub [Resume]()
            If PlayState = MusicBee.Media.PlayState.Paused AndAlso currentStream IsNot Nothing Then
                StorageManager.SpinDisk(CurrentMedia.Url)
                ' Dividing ticks by 10000000 gives whole seconds, truncated: a 55.9 s pause on a
                ' web source gives 55 and resumes normally, while 56 s forces the restart. With
                ' single-file UPnP, Resume on the stream is never called.
                If (CurrentMedia.Url.Scheme = UrlScheme.Web AndAlso (DateTime.UtcNow.Ticks - pauseStartTime.Ticks) \ 10000000L > 55L) OrElse (Not UpnpOutputSingleFile AndAlso Not currentStream.Resume(currentMusicFile.IsContinuousStream)) Then
                    If currentMusicFile.IsContinuousStream Then
                        forceJumpPosition = CLng(Position)
                        [Stop]()
                        Play(CurrentMedia, CType(Nothing, MusicPlayerErrorHandler))
                        Return
                    End If
                    SetPosition(CType(-Position.MilliSeconds, TimePoint))
                    pauseStartTime = DateTime.UtcNow
                    SetSuspended(False)
                    Return
                End If
                Dim timeCountable As Boolean = IsTimeListenedCountable
                SetPlayState(MusicBee.Media.PlayState.Playing)
                ' The position timer fires at once and then every 75 ms.
                playPositionTimer.Change(0, 75)
                playStartTime = DateTime.UtcNow
                If Not currentStream.IsPluginStream Then
                    ' The crossfade check comes first and returns early, so one resume never
                    ' triggers the next track twice. Plugin streams skip both checks.
                    If lastTrackBytePosition >= currentStream.CrossfadeTriggerPos Then
                        currentStream.RemoveEndOfStreamSync()
                        TriggerNextTrack(False, timeCountable)
                        Return
                    End If
                    If lastTrackBytePosition >= currentStream.PreloadTriggerPos Then
                        TriggerNextTrack(True, timeCountable)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' After a jump, passes the position to outputs that track their own: the Winamp plugin
        ''' receives it, and single-file UPnP first resumes if paused, then sends it to the
        ''' rendering device. Other outputs need nothing.
        ''' </summary>
        Public Shared Sub JumpCompleted()
            Select Case MusicBee.Settings.PlayerSettings.Output.Api
                Case DeviceOutputApi.WinampPlugin
                    WinampOutputPlugin.SetJumpPosition(CInt(Position))
                Case DeviceOutputApi.Upnp
                    If UpnpOutputSingleFile Then
                        If PlayState = MusicBee.Media.PlayState.Paused Then
                            [Resume]()
                        End If
                        PluginManager.UpnpOutputPlugin.RenderingDeviceSetPlayPosition(CInt(Position))
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' With suspend True, the player is suspended; if the given file is the one already
        ''' playing, the second flag is set as well and the playing file is returned. Every other
        ''' case returns Nothing. file must not be Nothing while a file is playing, because its
        ''' FileId is read in that case.
        ''' </summary>
        Public Shared Function SetSuspended(ByVal suspend As Boolean, ByVal file As MediaFile) As MediaFile
            If suspend Then
                SetSuspended(True, False)
                Dim playingFile As MediaFile = currentMusicFile
                If playingFile IsNot Nothing AndAlso PlayHasStarted AndAlso file.FileId = playingFile.FileId Then
                    SetSuspended(True, True)
                    Return playingFile
                End If
            Else
                SetSuspended(False, True)
            End If
            Return Nothing
        End Function

    End Class
End Namespace
