' Starts playback of a media file on a background thread and hands off from the stream now playing
' to a newly opened one. Play starts a thread that runs ExecutePlay. Under playStartLock,
' ExecutePlay clones the requested file into the shared pending slot and opens a SoundStream with
' DSP, equaliser and cue-sheet chapters. It then publishes that stream as pendingStream and blocks
' on waitForPlaySignal before promoting it to currentStream and starting output. pendingPlayWait
' is reset before each start and set when it ends, so WaitPendingPlayActions can wait briefly. The
' chapter helpers map the play position onto the current stream's chapters, and OpenStreamHandle
' and OpenStream build streams for other callers.
#Region "Imports"

Imports System.Runtime.InteropServices
Imports System.Threading

#End Region

Namespace Media
    Partial Friend Class Player
#Region "Public Events"

#End Region

#Region "Public Fields"

#End Region

#Region "Private Fields"

#Region "Singletons"


#End Region

#Region "Flags"

#End Region

#Region "Media Properties"

#End Region

#Region "Playback Control"

#End Region

#Region "Staging"
#End Region

#End Region

#Region "SkipBack"

        ''' <summary>
        ''' Moves back by gap and clamps at zero. For example, position 3000 ms with a 5000 ms gap
        ''' gives -2000, so the seek goes to 0. The last argument tells SetPosition whether the
        ''' player is currently playing.
        ''' </summary>
        Public Shared Sub SkipBack(ByVal gap As Duration)
            Dim seekPos As Long = CInt(Position - gap.MilliSeconds)
            If seekPos < 0 Then seekPos = 0
            SetPosition(seekPos, True, PlayState = MusicBee.Media.PlayState.Playing)
        End Sub

        ''' <summary>
        ''' There is no clamp here, so a target beyond the end of the track goes to SetPosition
        ''' unchanged.
        ''' </summary>
        Public Shared Sub SkipForward(ByVal gap As Duration)
            SetPosition(CInt(Position + gap.MilliSeconds), True, PlayState = MusicBee.Media.PlayState.Playing)
        End Sub

#End Region

#Region "public Methods"

#Region "Play"


        ''' <summary>
        ''' Any streamed playlist is dropped first. In single-file UPnP output with a pending
        ''' stop-at-end request, the request is consumed and ExecuteDelayedStop runs on a background
        ''' thread instead of playing. Otherwise pendingPlayWait is reset before the thread starts,
        ''' so WaitPendingPlayActions blocks until ExecutePlay's Finally sets it.
        ''' </summary>
        Public Shared Sub Play(ByVal file As MediaFile, ByVal errorHandler As MusicPlayerErrorHandler)

            currentStreamedPlaylist = Nothing

            If UpnpOutputSingleFile AndAlso isStopAtEndOfTrackUpnp Then
                isStopAtEndOfTrackUpnp = False
                Dim stopThread As New Thread(AddressOf ExecuteDelayedStop) With {.IsBackground = True}
                stopThread.Start(New Object() {True, False})
            Else
                playerThread = New Thread(AddressOf ExecutePlay) With {.IsBackground = True}
                pendingPlayWait.Reset()
                playerThread.Start(New Object() {file, errorHandler})
            End If
        End Sub


        ''' <summary>
        ''' Unlike the other overload, this leaves currentStreamedPlaylist untouched and passes
        ''' Nothing as the error handler.
        ''' </summary>
        Public Shared Sub Play(ByVal file As MediaFile, ByVal preservePlaylist As Boolean)
            playerThread = New Thread(AddressOf ExecutePlay) With {.IsBackground = True}
            pendingPlayWait.Reset()
            playerThread.Start(New Object() {file, Nothing})
        End Sub


#End Region

        ''' <summary>
        ''' BASS_STREAM_AUTOFREE makes BASS free the stream once it stops, so this fire-and-forget
        ''' sound never needs FreeStream. A zero handle means creation failed.
        ''' </summary>
        Public Shared Function PlaySound(ByVal url As Url) As Boolean
            Dim sound As Integer

            ' create the sound stream
            sound = Bass.BASS_StreamCreateFile(url, Bass.BASSFlag.BASS_STREAM_AUTOFREE)

            If sound = 0 Then
                Return False ' Error creating the sound stream
            End If

            ' play the Sound
            Return Bass.BASS_ChannelPlay(sound, True)

        End Function

#Region "private Methods"

        '**************************************************************************************************
        'Play Support Methods
        '**************************************************************************************************

        Private Shared Sub ExecutePlay(ByVal parameters As Object)
            ' Keeps the URL as requested, before any ASX redirection. It is restored onto the
            ' pending file after opening and is used as the exception Source.
            Dim rescueUrl As Url
            Dim parameterValues As Object() = DirectCast(parameters, Object())

            Dim fileToPlay As Object = parameterValues(0)
            Dim errorHandler As MusicPlayerErrorHandler = DirectCast(parameterValues(1), MusicPlayerErrorHandler)
            ' playStartLock lets only one ExecutePlay thread run at a time, and each waits for
            ' PlayerReady before touching any stream.
            SyncLock playStartLock
                MusicBeeApplication.PlayerReady.WaitOne()

                Dim pendingStreamValue As SoundStream = Nothing
                Dim actualPlayTime As DateTime = Nothing
                ' Records whether a next track was already loading when this call began. That
                ' decides below whether OnFileLoading fires. The flag stays True for the whole
                ' start and is cleared in Finally.
                Dim playNextLoadingState As Boolean = IsNextTrackLoading
                IsNextTrackLoading = True
                Try
                    terminating = False
                    currentRadioStation = Nothing

                    pendingMusicFileQueued = False
                    pendingMusicFile = Nothing
                    pendingMusicFileNotified = False

                    Dim detectEndOfStreamFromPosition As Boolean = False

                    ' A Nothing file means nothing follows: the current stream is told to stop at
                    ' its end. The handshake below still runs, with no pending stream.
                    If fileToPlay Is Nothing Then
                        If currentStream IsNot Nothing Then
                            currentStream.StopAtEndOfTrack = True
                            currentStream.StoppingWithNothingFollowing = True
                        End If
                    Else
                        'to pre-empt race conditions on the pending music file
                        SyncLock pendingMusicFileLock
                            ' The clone keeps status changes and the URL rewrite off the caller's
                            ' object. pendingMusicFileQueued is cleared again once promotion or
                            ' failure is decided.
                            originalMusicFile = DirectCast(fileToPlay, MediaFile)
                            pendingMusicFile = originalMusicFile.Clone
                            pendingMusicFileQueued = True
                            rescueUrl = pendingMusicFile.Url
                            ' A local ASX file is played through its Origin URL instead. Bitrate,
                            ' sample rate, channels and duration come from the target file, and
                            ' its artwork is used only when the ASX entry has none.
                            If File.GetCodec(pendingMusicFile) = FileCodec.Asx AndAlso rescueUrl.Scheme = UrlScheme.File Then
                                pendingMusicFile.Url = CType(pendingMusicFile(TagCode.Origin), Url)
                                Dim mf As MediaFile = FileManager.GetFile(pendingMusicFile.Url)
                                pendingMusicFile.Bitrate = mf.Bitrate
                                pendingMusicFile.SampleRate = mf.SampleRate
                                pendingMusicFile.Channels = mf.Channels
                                pendingMusicFile.Duration = mf.Duration
                                If pendingMusicFile.Artwork.Count = 0 AndAlso mf.Artwork.Count > 0 Then pendingMusicFile.Artwork = mf.Artwork.Clone
                            End If
                            pendingMusicFile.Status = MediaFileStatus.Pending
                        End SyncLock

                        Dim fileStorage As Storage = pendingMusicFile.Storage
                        If pendingMusicFile.IsRadioStation Then currentRadioStation = pendingMusicFile.Clone

                        AlbumArtworkManager.NowPlaying.PreloadPendingFile(pendingMusicFile)

                        If playNextLoadingState Then
                            loadingMusicFile = pendingMusicFile
                        Else
                            ' The loading notice is raised only when nothing is playing. It counts
                            ' as buffering for web storage, Windows portable devices, or an iPod
                            ' without file seek support.
                            If PlayState <> MusicBee.Media.PlayState.Playing Then OnFileLoading(pendingMusicFile, fileStorage.StorageType = StorageType.WebStorage OrElse fileStorage.PortableDeviceType = PortableDeviceType.WindowsPortableDevice OrElse (fileStorage.PortableDeviceType = PortableDeviceType.Ipod AndAlso Not fileStorage.IsFileSeekSupported))
                        End If

                        pendingStreamValue = New SoundStream
                        ' Success is shown by IsStreamOpened, not by an exception. Failure details
                        ' stay in ExceptionInfo and are mapped to errors after the play signal.
                        OpenStream(pendingStreamValue, pendingMusicFile, MusicBee.Settings.PlayerSettings.Dsp.TrimSilence, False, False, False, 0)
                        pendingStreamValue.Chapters = CueSheetManager.GetChapters(pendingMusicFile)


                        'set properties before firing PlayPending event:
                        If pendingStreamValue.IsStreamOpened Then
                            pendingStreamValue.DetectEndOfStreamFromPosition = detectEndOfStreamFromPosition
                            ' The DSP chain is attached here only for single-file UPnP output.
                            ' Every DSP is reset, even a disabled one, so none carries state from
                            ' the previous track.
                            If UpnpOutputSingleFile Then
                                For Each d In DspManager.DspChain
                                    d.Reset()
                                    If d.Enabled Then
                                        d.AssignToStream(pendingStreamValue.Handle, pendingMusicFile)
                                    End If
                                Next
                            End If
                            ApplyEqualiser(pendingStreamValue)
                            ' PlayPending fires only for a stream that opened, after DSP and
                            ' equaliser are applied, so listeners see a fully prepared handle.
                            RaiseEvent PlayPending(pendingStreamValue.Handle)
                        End If

                        ' The file stays Pending while it opens. Afterwards it takes the shared
                        ' original file's status, or Opened if that field has been cleared by now.
                        SyncLock pendingMusicFileLock
                            If originalMusicFile Is Nothing Then
                                pendingMusicFile.Status = MediaFileStatus.Opened
                            Else
                                pendingMusicFile.Status = originalMusicFile.Status
                            End If
                        End SyncLock

                        ' Restores the requested URL, so an ASX entry keeps its own URL even
                        ' though its Origin was opened.
                        pendingMusicFile.Url = rescueUrl
                    End If

                    If Player.bufferingInProgress Then OnBufferingEnd(CurrentMedia)

                    Dim crossfadeNext As Boolean
                    If currentStream Is Nothing Then
                        crossfadeNext = False
                    Else
                        ' True only for the next virtual track of the same file with no crossfade.
                        ' For example, track 3 playing and track 4 of the same image queued gives
                        ' True. The current stream is told a virtual track follows.
                        crossfadeNext = (pendingStreamValue IsNot Nothing AndAlso pendingStreamValue.IsStreamOpened AndAlso currentStream.CrossfadePeriod.MilliSeconds = 0 AndAlso pendingMusicFile.IsVirtualFile AndAlso pendingMusicFile.Url = currentMusicFile.Url AndAlso pendingMusicFile.TrackNo = currentMusicFile.TrackNo + 1)
                        currentStream.IsVirtualTrackFollowing = crossfadeNext
                    End If

                    ' Publishes the prepared stream under its lock, then blocks until another part
                    ' of the player signals that the hand-off may happen.
                    SyncLock pendingStreamLock
                        pendingStream = pendingStreamValue
                    End SyncLock
                    waitForPlaySignal.WaitOne()
                    pendingStream = Nothing
                    If pendingStreamValue IsNot Nothing Then
                        ' On a codec error, the fadeout and current streams are freed and the file
                        ' is reopened with trimming and decode-only off. The equaliser is applied
                        ' again because the stream is new.
                        If Not pendingStreamValue.IsStreamOpened AndAlso pendingStreamValue.ExceptionInfo IsNot Nothing AndAlso pendingStreamValue.ExceptionInfo.ErrorCode = Bass.BASSError.BASS_ERROR_CODEC Then
                            If fadeoutStream IsNot Nothing Then
                                FreeStream(fadeoutStream)
                                fadeoutStream = Nothing
                            End If
                            If currentStream IsNot Nothing Then
                                FreeStream(currentStream)
                                currentStream = Nothing
                            End If
                            pendingStreamValue = OpenStream(pendingMusicFile, False, False)
                            If pendingStreamValue.IsStreamOpened Then ApplyEqualiser(pendingStreamValue)
                        Else
                            ' For a continued virtual track that has already started, the current
                            ' stream object is kept as the one to promote instead of the new one.
                            If crossfadeNext AndAlso pendingStreamValue.HasPlayStarted Then
                                pendingStreamValue = currentStream
                                pendingStreamValue.HasPlayStarted = True
                            End If
                        End If
                    End If

                    pendingMusicFileQueued = False
                    forceJumpPosition = 0
                    If pendingStreamValue IsNot Nothing Then
                        ' On a failed open the file still becomes current, with no stream. With no
                        ' error info the error is generic, BASS_ERROR_FILEOPEN becomes
                        ' FileNotFoundException, and any other code passes the loader's exception
                        ' through. Exit Try skips the final stop check, but Finally still runs.
                        If Not pendingStreamValue.IsStreamOpened Then
                            currentMusicFile = pendingMusicFile
                            currentStream = Nothing
                            Dim loadError As PlayerException = pendingStreamValue.ExceptionInfo
                            If loadError Is Nothing Then
                                OnPlayError(pendingStreamValue, errorHandler, New Exception("Unable to load file: " & currentMusicFile.Url), False)
                            ElseIf loadError.ErrorCode = Bass.BASSError.BASS_ERROR_FILEOPEN Then
                                OnPlayError(pendingStreamValue, errorHandler, New IO.FileNotFoundException(loadError.Message, loadError), False)
                            Else
                                OnPlayError(pendingStreamValue, errorHandler, loadError, False)
                            End If
                            Exit Try
                        Else
                            currentMusicFile = pendingMusicFile
                            currentStream = pendingStreamValue
                            currentStream.PartialFileMsOffset = CInt(forceJumpPosition)
                            ' Starts position tracking from the stream's start byte, with the
                            ' unchanged-position counter reset.
                            lastTrackBytePosition = currentStream.StartTimeBytePosition
                            lastTrackPositionUnchangedCount = 0

                            ' A stream already playing, such as a continued virtual track, keeps
                            ' its current amplification.
                            If Not currentStream.HasPlayStarted Then ApplyAmplification(currentStream)


                            ' When a stream is fading out and a fade-in period is set, the new
                            ' stream starts at volume 0 and slides over that many ms. The target
                            ' is 1.0 under DirectSound and autoFadeVolume otherwise. Without a
                            ' fade, only non-DirectSound output gets autoFadeVolume set directly.
                            If fadeoutStream IsNot Nothing AndAlso MusicBee.Settings.PlayerSettings.Dsp.EffectiveFadeInPeriod.MilliSeconds > 0 Then
                                currentStream.SetAttribute(Bass.BASSAttribute.BASS_ATTRIB_VOL, 0.0F)
                                currentStream.SetSlide(Bass.BASSAttribute.BASS_ATTRIB_VOL, If(MusicBee.Settings.PlayerSettings.Output.Api = DeviceOutputApi.DirectSound, 1.0F, autoFadeVolume), CInt(MusicBee.Settings.PlayerSettings.Dsp.EffectiveFadeInPeriod))
                            ElseIf MusicBee.Settings.PlayerSettings.Output.Api <> DeviceOutputApi.DirectSound Then
                                currentStream.SetAttribute(Bass.BASSAttribute.BASS_ATTRIB_VOL, autoFadeVolume)
                            End If

                            ' The HDCD status text is cleared when the previous track had HDCD and
                            ' this one does not. When HDCD is detected, the decoder is attached
                            ' and the message matching peak extension is shown.
                            If (DspManager.HdCdDsp.State <> HdCdStatus.NotDetected AndAlso currentStream.HdCdStatus = HdCdStatus.NotDetected) Then MusicBeeMain.StatusActivityText = ""
                            DspManager.HdCdDsp.State = currentStream.HdCdStatus
                            If currentStream.HdCdStatus <> HdCdStatus.NotDetected Then
                                DspManager.HdCdDsp.AssignToStream(currentStream.Handle)
                                Select Case DspManager.HdCdDsp.State
                                    Case HdCdStatus.DetectedNoPeakExtend
                                        MusicBeeMain.StatusActivityText = Localisation.GetTranslation("Main.msg.HDCDact", "HDCD active")
                                    Case HdCdStatus.DetectedPeakExtend
                                        MusicBeeMain.StatusActivityText = Localisation.GetTranslation("Main.msg.HDCDactPE", "HDCD active (peak extension enabled)")
                                End Select
                            End If

                            ' Locally the stream is played. Over UPnP the renderer plays the file,
                            ' and a virtual track's URL gets "#<TrackNo-1>#" appended, so track 3
                            ' becomes "...#2#". Exit Sub on error still runs Finally and releases
                            ' pendingPlayWait.
                            If Not currentStream.HasPlayStarted Then
                                Try
                                    If Not UpnpOutputSingleFile Then
                                        currentStream.Play()
                                    Else
                                        'UPNP - single file, renderer plays the file
                                        currentStream.HasPlayStarted = PluginManager.UpnpOutputPlugin.PlayToRenderingDevice(If(Not currentMusicFile.IsVirtualFile, currentMusicFile.Url, New Url(currentMusicFile.Url.ToString & "#" & (currentMusicFile.TrackNo - 1).ToString & "#")), currentStream.Handle)
                                    End If
                                Catch x As PlayerException
                                    OnPlayError(currentStream, errorHandler, x, False)
                                    Exit Sub
                                End Try
                            End If
                            ' Cleared because currentStream now owns the stream, so the
                            ' thread-abort handler must not free it.
                            pendingStreamValue = Nothing

                            ' When playback starts, the player moves to Playing if it is not there
                            ' already, and the position timer starts ticking every 75 ms.
                            If Not currentStream.HasPlayStarted Then
                                OnPlayError(currentStream, errorHandler, New PlayerException("Unable to start playback", currentMusicFile), False)
                            ElseIf PlayState <> MusicBee.Media.PlayState.Playing Then
                                SetPlayState(MusicBee.Media.PlayState.Playing)
                                playPositionTimer.Change(75, 75)
                            End If
                            ' Finally copies this into playStartTime. It stays the default
                            ' DateTime if the start failed before this point.
                            actualPlayTime = DateTime.UtcNow
                            positionLocked = False
                            OnPlayStarted(currentMusicFile, currentStream)

                            ' For items with a download URL in mp3 format, tags are read from that
                            ' URL, and any failure is swallowed. They are copied onto the current
                            ' file only when both artist and title are present.
                            If currentMusicFile(TagCode.FileDownloadUrl).Length > 0 Then
                                Dim format As String = currentMusicFile(TagCode.FileFormat)
                                Dim mf As MediaFile = Nothing
                                Try
                                    If String.Compare(format, "mp3", StringComparison.OrdinalIgnoreCase) = 0 Then
                                        mf = File.GetFile(CType(currentMusicFile(TagCode.FileDownloadUrl), Url), FileCodec.Mp3)
                                    End If
                                Catch
                                End Try
                                If mf IsNot Nothing AndAlso mf.TagHasValue(TagCode.Artist) AndAlso mf.TagHasValue(TagCode.Title) Then
                                    mf.CopyTo(currentMusicFile, True)
                                    RaiseEvent StreamMetadataChanged(currentMusicFile)
                                End If
                            End If
                        End If
                    End If
                    ' With nothing playing and nothing fading out, for example a Nothing file and
                    ' no current stream, a full stop is done.
                    If fadeoutStream Is Nothing AndAlso currentStream Is Nothing Then ExecuteStop(False, MusicBee.Media.PlayState.Stopped, -1)
                Catch t As ThreadAbortException
                    ' A stream that was never promoted is freed, and errors from closing it are
                    ' ignored.
                    pendingMusicFileQueued = False
                    If pendingStreamValue IsNot Nothing Then
                        Try
                            FreeStream(pendingStreamValue)
                        Catch
                        End Try
                    End If
                Catch ex As System.Net.WebException
                    pendingMusicFileQueued = False
                    ' Connection or DNS failures and the listed HTTP status codes become
                    ' FileNotFoundException, and a timeout becomes TimeoutException. Other
                    ' failures pass the WebException itself with True as the last argument.
                    Select Case ex.Status
                        Case System.Net.WebExceptionStatus.ConnectFailure, System.Net.WebExceptionStatus.NameResolutionFailure
                            OnPlayError(pendingStreamValue, errorHandler, New IO.FileNotFoundException(ex.Message, ex), False)
                        Case System.Net.WebExceptionStatus.Timeout
                            OnPlayError(pendingStreamValue, errorHandler, New TimeoutException(ex.Message, ex), False)
                        Case Else
                            Dim response As System.Net.HttpWebResponse = DirectCast(ex.Response, System.Net.HttpWebResponse)
                            If response Is Nothing Then
                                OnPlayError(pendingStreamValue, errorHandler, ex, True)
                            Else
                                Select Case response.StatusCode
                                    Case System.Net.HttpStatusCode.NoContent, System.Net.HttpStatusCode.MovedPermanently, System.Net.HttpStatusCode.BadRequest, System.Net.HttpStatusCode.Forbidden, System.Net.HttpStatusCode.NotFound, System.Net.HttpStatusCode.NotAcceptable, System.Net.HttpStatusCode.Gone, System.Net.HttpStatusCode.RequestedRangeNotSatisfiable
                                        OnPlayError(pendingStreamValue, errorHandler, New IO.FileNotFoundException(ex.Message, ex), False)
                                    Case Else
                                        OnPlayError(pendingStreamValue, errorHandler, ex, True)
                                End Select
                            End If
                    End Select
                Catch ex As ThreadStartException
                    pendingMusicFileQueued = False
                Catch ex As Exception
                    ' Tags the error with the requested URL. The last argument is False for
                    ' timeouts and invalid COM objects and True otherwise.
                    ex.Source = "url: " & rescueUrl

                    pendingMusicFileQueued = False
                    OnPlayError(pendingStreamValue, errorHandler, ex, Not (TypeOf ex Is TimeoutException OrElse TypeOf ex Is InvalidComObjectException))
                Finally
                    ' Runs on every exit, including Exit Sub and Exit Try. It clears the loading
                    ' flag, releases waiters, and restarts play-time accounting.
                    IsNextTrackLoading = False
                    pendingPlayWait.Set()
                    accumulatedPlayTime = 0
                    playStartTime = actualPlayTime
                End Try
            End SyncLock
        End Sub

        Public Shared Sub WaitPendingPlayActions()
            ' Waits at most 500 ms and then returns whether or not the start has finished.
            pendingPlayWait.WaitOne(500)
        End Sub

        ''' <summary>
        ''' Reads the shared pendingMusicFile, not the stream's own file. A per-file equaliser name
        ''' overrides the default, and with no pending file the default is used.
        ''' </summary>
        Private Shared Sub ApplyEqualiser(ByVal stream As SoundStream)
            If MusicBee.Settings.PlayerSettings.Dsp.EqualiserEnabled Then
                If pendingMusicFile Is Nothing OrElse pendingMusicFile(TagCode.EqualiserName).Length = 0 Then
                    ApplyEqualiserSettings(stream, MusicBee.Settings.PlayerSettings.Dsp.DefaultEqualiserName, pendingMusicFile)
                Else
                    ApplyEqualiserSettings(stream, pendingMusicFile(TagCode.EqualiserName), pendingMusicFile)
                End If
            End If
        End Sub

        Public Shared Sub FreeStream(ByVal stream As SoundStream)
            ' Closes the stream with the argument 0.
            stream.Close(0)
        End Sub
        ''' <summary>
        ''' Exceptions thrown by Error handlers are swallowed, so reporting an error can never throw
        ''' again.
        ''' </summary>
        Private Shared Sub OnError(ByVal ex As Exception)
            Try
                RaiseEvent [Error](ex)
            Catch
            End Try
        End Sub

        Private Shared Sub OnFileLoading(ByVal file As MediaFile, ByVal buffering As Boolean)
            Try
                pendingMusicFileNotified = True
                ' -1 resets the last-seen byte position, so position tracking starts fresh for the
                ' loading track.
                lastTrackBytePosition = -1
                lastTrackPositionUnchangedCount = 0
                loadingMusicFile = file
                IsNextTrackLoading = True
                bufferingInProgress = buffering
                If buffering Then
                    RaiseEvent BufferingStart(file)
                End If
            Catch ex As Exception
                Debug.Assert(False, ex.Message, ex.StackTrace)
            End Try
        End Sub


        ''' <summary>
        ''' Clears the first 5 FFT values and restarts the capture timer at 75 ms. Any open
        ''' buffering notice is closed before PlayStarted fires, so listeners see the events in
        ''' order.
        ''' </summary>
        Private Shared Sub OnPlayStarted(ByVal file As MediaFile, ByVal stream As SoundStream)
            Try
                If captureFftTimer IsNot Nothing Then
                    Array.Clear(scaledFftData, 0, 5)
                    captureFftTimer.Change(75, 75)
                End If
                If Not pendingMusicFileNotified Then pendingMusicFileNotified = True
                If bufferingInProgress Then
                    bufferingInProgress = False
                    RaiseEvent BufferingEnd(file)
                End If
                RaiseEvent PlayStarted(file)

            Catch e As Exception
                Debug.Assert(False, e.Message, e.StackTrace)
            End Try
        End Sub
        Private Shared Sub OnBufferingStart(ByVal file As MediaFile)
            Try
                bufferingInProgress = True

                RaiseEvent BufferingStart(file)

            Catch e As Exception
                Debug.Assert(False, e.Message, e.StackTrace)
            End Try
        End Sub

        Private Shared Sub OnBufferingEnd(ByVal file As MediaFile)
            Try
                bufferingInProgress = False

                RaiseEvent BufferingEnd(file)

            Catch e As Exception
                Debug.Assert(False, e.Message, e.StackTrace)
            End Try
        End Sub

        ''' <summary>
        ''' The lookup is skipped once the application is closing. It is redone when the stored
        ''' chapter index is invalid, the position is before that chapter's start, or the position
        ''' is past its end (not checked for the last chapter). The scan then picks the last chapter
        ''' starting at or before the position. With chapters at 0, 60000 and 120000 ms and position
        ''' 75000, it picks index 1. The title becomes the track title, " ::: ", then the chapter
        ''' title.
        ''' </summary>
        Private Shared Sub OnPositionChanged()
            Try
                If MusicBeeApplication.State >= ApplicationState.Closing Then Exit Sub
                RaiseEvent PositionChanged()
                Dim stream As SoundStream = Player.currentStream
                Dim mf As MediaFile = Player.currentMusicFile
                Dim chapters As ChapterInfo() = If(stream Is Nothing, Nothing, stream.Chapters)
                If chapters IsNot Nothing Then
                    Dim currentIndex As Integer = stream.CurrentChapterIndex
                    Dim playPosition As TimePoint = Player.Position
                    Dim changed As Boolean = False
                    If currentIndex < 0 OrElse playPosition.MilliSeconds < chapters(currentIndex).StartPosition.MilliSeconds Then
                        changed = True
                    ElseIf currentIndex < chapters.Length - 1 AndAlso playPosition.MilliSeconds > chapters(currentIndex).StartPosition.MilliSeconds + chapters(currentIndex).Duration.MilliSeconds Then
                        changed = True
                    End If
                    If changed Then
                        currentIndex = 0
                        For c As Integer = chapters.Length - 1 To 0 Step -1
                            If playPosition.MilliSeconds >= chapters(c).StartPosition.MilliSeconds Then
                                currentIndex = c
                                Exit For
                            End If
                        Next

                        stream.CurrentChapterIndex = currentIndex
                        mf(TagCode.Title) = stream.TrackTitle & " ::: " & chapters(currentIndex).Title
                        RaiseEvent StreamMetadataChanged(mf)
                    End If
                End If
            Catch ex As Exception
                Debug.Assert(False, ex.Message, ex.StackTrace)
            End Try
        End Sub

        ''' <summary>
        ''' Returns the title of the last chapter that starts at or before position. It returns
        ''' Nothing when there are no chapters or the position is before the first one.
        ''' </summary>
        Public Shared Function GetChapterTitle(ByVal position As TimePoint) As String
            Dim stream As SoundStream = Player.currentStream
            Dim chapters As ChapterInfo() = If(stream Is Nothing, Nothing, stream.Chapters)
            If chapters IsNot Nothing Then
                For c As Integer = chapters.Length - 1 To 0 Step -1
                    If position.MilliSeconds >= chapters(c).StartPosition.MilliSeconds Then
                        Return chapters(c).Title
                    End If
                Next
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Finds the current chapter, then steps by direction. With chapters at 0, 60000 and 120000
        ''' ms and position 75000, direction 1 gives 120000 and -1 gives 0. Stepping past either
        ''' end, or having no current chapter, gives TimePoint.Zero.
        ''' </summary>
        Public Shared Function GetNextChapterPosition(Optional ByVal direction As Integer = 1) As TimePoint
            Dim currentPosition As TimePoint = Player.Position
            Dim stream As SoundStream = Player.currentStream
            Dim chapters As ChapterInfo() = If(stream Is Nothing, Nothing, stream.Chapters)
            If chapters IsNot Nothing Then
                For c As Integer = chapters.Length - 1 To 0 Step -1
                    If currentPosition.MilliSeconds >= chapters(c).StartPosition.MilliSeconds Then
                        c += direction
                        Return If(c < 0 OrElse c = chapters.Length, TimePoint.Zero, chapters(c).StartPosition)
                    End If
                Next
            End If
            Return TimePoint.Zero
        End Function

        Public Shared Sub OnEqualiserEnabledChanged()
            ' Plugins are notified before the event is raised.
            PluginManager.Notify(PluginNotifyType.PlayerEqualiserOnOffChanged)
            RaiseEvent EqualiserEnableChanged()
        End Sub


        ''' <summary>
        ''' A local ASX file is resolved to its Origin first. Silence trimming applies only when the
        ''' setting is on and useMusicBeeSettings is True. The DSP chain and equaliser apply when
        ''' either flag is set. The handle is returned whether or not the stream opened, so callers
        ''' must check it.
        ''' </summary>
        Public Shared Function OpenStreamHandle(ByVal sourceFile As MediaFile, ByVal useMusicBeeSettings As Boolean, ByVal enableDsp As Boolean, ByVal gainMode As ReplayGainMode) As Integer

            If File.GetCodec(sourceFile) = FileCodec.Asx AndAlso sourceFile.Url.Scheme = UrlScheme.File Then sourceFile = FileManager.GetFile(CType(sourceFile(TagCode.Origin), Url))

            Dim s As New SoundStream
            OpenStream(s, sourceFile, If(MusicBee.Settings.PlayerSettings.Dsp.TrimSilence, useMusicBeeSettings, False), False, Not useMusicBeeSettings, Not useMusicBeeSettings OrElse UpnpOutputSingleFile, TimePoint.Zero)

            If s.IsStreamOpened Then
                If useMusicBeeSettings OrElse enableDsp Then
                    For Each d In DspManager.DspChain
                        d.Reset()
                        If d.Enabled Then
                            d.AssignToStream(s.Handle, sourceFile)
                        End If
                    Next

                    If MusicBee.Settings.PlayerSettings.Dsp.EqualiserEnabled Then
                        If sourceFile(TagCode.EqualiserName).Length = 0 Then
                            ApplyEqualiserSettings(s, MusicBee.Settings.PlayerSettings.Dsp.DefaultEqualiserName, sourceFile)
                        Else
                            ApplyEqualiserSettings(s, sourceFile(TagCode.EqualiserName), sourceFile)
                        End If
                    End If
                End If

                If Not useMusicBeeSettings Then
                    ' The explicit gain mode is used only when the player's own settings are not.
                    ' Smart mode uses the configured gain type, with All mapped to Album.
                    Select Case gainMode
                        Case ReplayGainMode.Track
                            s.ReplayGainAmplification = GetReplayGainValue(sourceFile, GainType.Track, False)
                        Case ReplayGainMode.Album
                            s.ReplayGainAmplification = GetReplayGainValue(sourceFile, GainType.Album, False)
                        Case ReplayGainMode.Smart
                            s.ReplayGainAmplification = GetReplayGainValue(sourceFile, If(MusicBee.Settings.PlayerSettings.Dsp.ReplayGainType = GainType.All, GainType.Album, MusicBee.Settings.PlayerSettings.Dsp.ReplayGainType), True)
                    End Select
                End If

                ApplyAmplification(s, If(useMusicBeeSettings, True, enableDsp), DeviceOutputApi.Undefined)
            End If

            Return s.Handle
        End Function

        ''' <summary>
        ''' Wraps the full OpenStream with no extra flags and a zero start, and returns the stream
        ''' even if opening failed. IsStreamOpened reports whether it opened.
        ''' </summary>
        Public Shared Function OpenStream(ByVal file As MediaFile, ByVal trimSilence As Boolean, ByVal decodeOnly As Boolean) As SoundStream
            Dim s As New SoundStream

            OpenStream(s, file, trimSilence, decodeOnly, False, False, TimePoint.Zero)
            Return s
        End Function

#End Region

#End Region

#Region "Private variables"
#End Region

#Region "Position"

#End Region
    End Class
End Namespace
