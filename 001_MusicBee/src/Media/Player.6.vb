' Drives playback timing, suspension and audio analysis for the shared player, and probes files
' and network streams through short-lived BASS decode handles. Suspension either pauses output or,
' when the handle is released, records position and play state, stops, and later reloads and
' resumes. A 75 ms position timer polls either the UPnP renderer or the current SoundStream, fires
' the same position triggers the BASS syncs use, detects stalled or ended streams and starts a
' background ending-silence scan that moves the preload and crossfade syncs earlier. Other helpers
' validate files, measure length, build a waveform on up to two threads, find leading and trailing
' silence and read format and tag details, then free or close what they opened. The data readers
' copy currentStream into a local first so a concurrent swap cannot change the object between
' check and read.
Imports System.Threading

Namespace Media
Partial Friend Class Player

    ''' <summary>
    ''' With suspend True the position timer stops; local outputs are paused, while continuous UPnP
    ''' output keeps playing on the renderer, so only the listened time is banked and the pause
    ''' moment noted. With suspend False local outputs resume, and for continuous UPnP any crossfade
    ''' or preload position already reached is acted on here before polling restarts.
    ''' </summary>
    Public Shared Sub SetSuspended(ByVal suspend As Boolean)
        If suspend Then
            playPositionTimer.Change(Timeout.Infinite, Timeout.Infinite)
            If Settings.PlayerSettings.Output.Api <> DeviceOutputApi.Upnp Then
                Pause(True)
            ElseIf UpnpOutputContinuous Then
                If playStartTime <> DateTime.MinValue Then
                    ' Banks the elapsed milliseconds, e.g. 25,000,000 ticks since play started
                    ' gives 2500 ms; resetting playStartTime to MinValue stops the same span being
                    ' added again on a later suspend.
                    accumulatedPlayTime += CInt((DateTime.UtcNow.Ticks - playStartTime.Ticks) \ TimeSpan.TicksPerMillisecond)
                    playStartTime = DateTime.MinValue
                End If
                pauseStartTime = DateTime.UtcNow
            End If
        Else
            If Settings.PlayerSettings.Output.Api <> DeviceOutputApi.Upnp Then
                [Resume]()
            ElseIf UpnpOutputContinuous Then
                ' The crossfade test comes first, so a position past both triggers removes the
                ' end-of-stream sync and calls TriggerNextTrack with False instead of taking the
                ' preload branch.
                If lastTrackBytePosition >= currentStream.CrossfadeTriggerPos Then
                    currentStream.RemoveEndOfStreamSync()
                    TriggerNextTrack(False, IsTimeListenedCountable)
                ElseIf lastTrackBytePosition >= currentStream.PreloadTriggerPos Then
                    TriggerNextTrack(True, IsTimeListenedCountable)
                End If
            End If
            ' Due time 0 runs the first tick at once, then every 75 ms.
            playPositionTimer.Change(0, 75)
        End If
    End Sub

    ''' <summary>
    ''' Overload that releases the device. The static locals keep position and play state from the
    ''' suspending call until the matching resume. releaseHandle False only clears IsSuspended, and
    ''' a resume while IsSuspended is already False does nothing, so repeated resumes cannot reload
    ''' the track twice.
    ''' </summary>
    Private Shared Sub SetSuspended(ByVal suspend As Boolean, ByVal releaseHandle As Boolean)
        Static suspendTime As TimePoint
        Static suspendPlayState As PlayState
        If Not releaseHandle Then
            IsSuspended = False
        ElseIf suspend Then
            playPositionTimer.Change(Timeout.Infinite, Timeout.Infinite)
            IsSuspended = True
            ' Captured before StopNow so the saved values belong to the live track.
            suspendTime = Player.Position
            suspendPlayState = Player.PlayState
            StopNow(False)
        ElseIf IsSuspended Then
            IsSuspended = False
            ' Reloads the same media at the saved point; playback resumes only if it was playing
            ' at suspend, so a paused track comes back paused.
            Load(CurrentMedia, suspendTime)
            If suspendPlayState = Media.PlayState.Playing Then [Resume]()
            If captureFftTimer IsNot Nothing Then captureFftTimer.Change(75, 75)
            playPositionTimer.Change(0, 75)
        End If
    End Sub

    ''' <summary>
    ''' Runs on a timer thread every 75 ms. The empty Catch swallows any exception, so a failing
    ''' tick simply does nothing until the next one.
    ''' </summary>
    Private Shared Sub playPositionTimer_Tick(ByVal stateInfo As Object)
        Try
            Dim currentStreamLocal As SoundStream = currentStream 'to prevent object disposal between check and read
            If terminating Then Exit Sub

            ' Single-file UPnP: the renderer is polled for its position in ms, and work is done
            ' only when that value has moved.
            If UpnpOutputSingleFile Then
                Dim upnpDevicePlayPositionMs As Integer = CInt(PluginManager.UpnpOutputPlugin.RenderingDeviceGetPlayPosition)
                If upnpDevicePlayPositionMs <> lastTrackMsPosition Then

                    ' Fires the preload trigger once: afterwards the threshold is set to
                    ' Integer.MaxValue so no later position can reach it, and a threshold of 0 or
                    ' less disables it. Tag 1 is the same tag ScanEndingSilence gives the preload
                    ' sync.
                    If upnpPreLoadTriggerMs > 0 AndAlso upnpDevicePlayPositionMs >= upnpPreLoadTriggerMs Then
                        upnpPreLoadTriggerMs = Integer.MaxValue
                        ExecutePlayPositionTrigger(0, 0, 0, New IntPtr(1))
                    End If

                    lastTrackMsPosition = upnpDevicePlayPositionMs
                    OnPositionChanged()

                End If
            ElseIf currentStreamLocal IsNot Nothing Then
                ' A lastTrackBytePosition of -1 skips the movement and end checks, leaving only
                ' the silence scan and disk keep-alive below.
                If lastTrackBytePosition <> -1 Then
                    Dim trackPosition As Long = currentStreamLocal.GetPosition()
                    Dim positionChanged As Boolean = (trackPosition <> lastTrackBytePosition)
                    If positionChanged Then
                        lastTrackPositionUnchangedCount = 0
                        lastTrackBytePosition = trackPosition
                        OnPositionChanged()
                    ElseIf PlayState <> Media.PlayState.Playing Then
                        lastTrackPositionUnchangedCount = 0
                    Else
                        ' Counts consecutive ticks in which a playing stream has not moved; any
                        ' movement or a non-playing state resets the count.
                        lastTrackPositionUnchangedCount += 1

                        If currentStreamLocal.DetectEndOfStreamFromPosition Then
                            ' Allowed unchanged ticks: DirectSound always gets 7; otherwise 1 when
                            ' the remainder (Length minus PartialFileDecodedByteOffset minus
                            ' position) is under SampleRate × ChannelCount × 5, else 7. E.g. 44100
                            ' Hz stereo gives a 441,000 window; with 300,000 left the trigger
                            ' fires on the second unchanged tick (count > 1), about 150 ms, while
                            ' elsewhere it needs 8 ticks, about 600 ms.
                            Dim maxTrackPositionUnchangedCount As Integer = If(Settings.PlayerSettings.Output.Api = DeviceOutputApi.DirectSound, 7, If(Math.Abs(currentStreamLocal.Length - currentStreamLocal.PartialFileDecodedByteOffset - trackPosition) < currentStreamLocal.SampleRate * currentStreamLocal.ChannelCount * 5, 1, 7))
                            If lastTrackPositionUnchangedCount > maxTrackPositionUnchangedCount Then
                                lastTrackPositionUnchangedCount = 0
                                ExecutePlayPositionTrigger(0, 0, 0, New IntPtr(4))
                            End If
                        End If
                    End If

                    ' Plugin streams count as ended when the position reaches the last byte, or
                    ' when playing and not moving. Length is set to Long.MaxValue before closing
                    ' and stopping, then the same trigger tag 4 as the stall path fires.
                    If currentStreamLocal.IsPluginStream AndAlso (trackPosition >= currentStreamLocal.Length - 1 OrElse (PlayState = Media.PlayState.Playing AndAlso Not positionChanged)) Then
                        currentStreamLocal.Length = Long.MaxValue
                        currentStreamLocal.Close(0)
                        currentStreamLocal.Stop(True)
                        ExecutePlayPositionTrigger(0, 0, 0, New IntPtr(4))
                    End If
                End If

                ' Starts the ending-silence scan at most once per stream: zeroing
                ' ScanEndingSilenceTriggerMs blocks later ticks, and the upper bound skips it once
                ' the preload position is passed, since the scan moves that sync earlier.
                If currentStreamLocal.ScanEndingSilenceTriggerMs > 0 AndAlso lastTrackBytePosition >= currentStreamLocal.ScanEndingSilenceTriggerMs AndAlso lastTrackBytePosition < currentStreamLocal.PreloadTriggerPos Then
                    currentStreamLocal.ScanEndingSilenceTriggerMs = 0
                    ' The scan decodes the file end, so it runs off the timer thread; IsBackground
                    ' keeps it from holding the process open.
                    With New Thread(AddressOf ScanEndingSilence)
                        .IsBackground = True
                        .Start(currentStreamLocal)
                    End With
                End If

                ' The first tick only records the time; afterwards SpinDisk is called for the
                ' stream's Url whenever more than 30 whole seconds have passed (integer division,
                ' so 31 s in practice).
                Dim newTick As Long = DateTime.UtcNow.Ticks
                If lastKeepSpinningTick = 0 Then
                    lastKeepSpinningTick = newTick
                ElseIf (newTick - lastKeepSpinningTick) \ TimeSpan.TicksPerSecond > 30 Then
                    lastKeepSpinningTick = newTick
                    StorageManager.SpinDisk(currentStreamLocal.Url)
                End If
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Shortens the stream by its trailing silence on a worker thread. The silence in ms is
    ''' converted to bytes (ms / 1000 gives fractional seconds); the preload sync and, when
    ''' crossfade is on, the crossfade sync are removed and re-set that many bytes earlier, Length
    ''' is reduced, and a sync tagged 7 goes on the new last byte. E.g. 1500 ms of silence moves
    ''' both triggers and the end back by SecondsToBytes(1.5). Nothing changes when no silence is
    ''' found or the handles are 0.
    ''' </summary>
    Private Shared Sub ScanEndingSilence(ByVal parameters As Object)
        Dim currentStreamLocal As SoundStream = DirectCast(parameters, SoundStream)
        Try
            Dim endingSilenceLengthBytes As Long = currentStreamLocal.SecondsToBytes(GetEndingSilenceMs(currentStreamLocal.Url) / 1000)
            If endingSilenceLengthBytes > 0 AndAlso currentStreamLocal.Handle <> 0 AndAlso currentStreamLocal.PreloadSyncHandle <> 0 Then
                ' Each sync is removed before its position changes so the old one does not stay at
                ' its former position as well.
                currentStreamLocal.RemoveSync(currentStreamLocal.PreloadSyncHandle)
                currentStreamLocal.PreloadTriggerPos -= endingSilenceLengthBytes
                currentStreamLocal.PreloadSyncHandle = currentStreamLocal.SetSync(Bass.BASSSync.BASS_SYNC_POS, currentStreamLocal.PreloadTriggerPos, playPositionCallback, New IntPtr(1))
                currentStreamLocal.Length -= endingSilenceLengthBytes
                If currentStreamLocal.CrossfadePeriod.MilliSeconds > 0 AndAlso currentStreamLocal.CrossfadeSyncHandle <> 0 Then
                    currentStreamLocal.RemoveSync(currentStreamLocal.CrossfadeSyncHandle)
                    currentStreamLocal.CrossfadeTriggerPos -= endingSilenceLengthBytes
                    currentStreamLocal.CrossfadeSyncHandle = currentStreamLocal.SetSync(Bass.BASSSync.BASS_SYNC_POS, currentStreamLocal.CrossfadeTriggerPos, playPositionCallback, New IntPtr(2))
                End If
                currentStreamLocal.EndStreamAdjustedSyncHandle = currentStreamLocal.SetSync(Bass.BASSSync.BASS_SYNC_POS, currentStreamLocal.Length - 1, playPositionCallback, New IntPtr(7))
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Turns one 256-point FFT frame into five smoothed bars with decaying peaks, and raises
    ''' FftDataChanged while the application is displayed.
    ''' </summary>
    Private Shared Sub captureFftTimer_Tick(ByVal state As Object)
        Static reduceFftSampleRate As Boolean
        Try
            Dim stream As SoundStream = currentStream
            ' Without playback the buffer is zeroed so the bars fall to 0. When stopped or without
            ' a stream, the first such tick makes the timer one-shot at 75 ms and sets the flag;
            ' that final tick clears the flag and schedules nothing, so after one last zero frame
            ' the timer stays idle until Change is called again, as resume in SetSuspended does.
            If stream Is Nothing OrElse Not stream.IsPlaying OrElse PlayState = Media.PlayState.Stopped Then
                Array.Clear(rawFftData, 0, rawFftData.Length)
                If stream Is Nothing OrElse PlayState = Media.PlayState.Stopped Then
                    If reduceFftSampleRate Then
                        reduceFftSampleRate = False
                    Else
                        captureFftTimer.Change(75, Timeout.Infinite)
                        reduceFftSampleRate = True
                    End If
                End If
            Else
                reduceFftSampleRate = False
                ' A failed read (0 or less) is zeroed rather than leaving stale values.
                If stream.GetChannelFftData(rawFftData, Bass.BASSData.BASS_DATA_FFT256) <= 0 Then Array.Clear(rawFftData, 0, rawFftData.Length)
            End If

            Dim value As Double
            Dim targetValue As Double
            Dim targetValuesSum As Double
            Dim targetIndex As Integer
            ' Bins 1 to 125 are grouped 25 per bar, giving bars 0 to 4; bin 0 is skipped. Each bar
            ' keeps its largest bin, scaled as sqrt × 400 and capped at 99.9, e.g. a bin of 0.01
            ' gives 0.1 × 400 = 40.
            Dim i As Integer = 1
            Do
                value = Math.Sqrt(rawFftData(i)) * 4 * 100
                If value > targetValue Then
                    targetValue = value
                    If targetValue > 99.9 Then targetValue = 99.9
                End If

                If i Mod 25 = 0 Then
                    ' Averages the bar with the previous bar's final value, carried in
                    ' targetValuesSum (0 for the first bar). The peak follows a rising bar
                    ' exactly; on a fall it becomes the new value plus 5/6 of the bar's old value,
                    ' e.g. 30 after 60 gives 30 + 50 = 80.
                    targetValue = (targetValue + targetValuesSum) / 2
                    If targetValue >= scaledFftData(targetIndex) Then
                        peakScaledFftData(targetIndex) = targetValue
                    Else
                        peakScaledFftData(targetIndex) = targetValue + 5 * scaledFftData(targetIndex) / 6
                    End If

                    targetValuesSum = targetValue
                    ' Stored only after the peak is worked out, since the peak formula needs the
                    ' old value.
                    scaledFftData(targetIndex) = targetValue
                    targetIndex += 1
                    targetValue = 0
                End If
                i += 1
            Loop While i <= 125

            If MusicBeeApplication.State = ApplicationState.Displayed Then
                ' The same two arrays are passed every time and overwritten on the next tick.
                RaiseEvent FftDataChanged(scaledFftData, peakScaledFftData)
            End If
        Catch
        End Try
    End Sub

#Region "Interference"

    ''' <summary>
    ''' Opens and closes a stream as a test; an unopened stream or any exception gives False.
    ''' </summary>
    Public Shared Function IsFileValid(ByVal audioFile As MediaFile) As Boolean
        If Not Bass.IsAacPluginInstalled AndAlso aacFilenameExtensions.IndexOf(audioFile.Url.FilenameExtension, StringComparison.OrdinalIgnoreCase) <> -1 Then
            'to prevent error message being shown on startup for users who haven't installed the AAC+ plugin.
            'this also means that aac's won't be available from the library on startup (pressing F5 will add them).
            Return True
        End If

        Try
            Dim stream = OpenStream(audioFile, False, True)
            If Not stream.IsStreamOpened Then Return False

            stream.Close(0)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the opened stream's Length, or -1 when it cannot be opened or anything throws; the
    ''' inner Finally closes the stream after Length is read.
    ''' </summary>
    Public Shared Function GetPlaybackLength(ByVal audioFile As MediaFile) As Long
        Try
            Dim stream = OpenStream(audioFile, False, True)
            If Not stream.IsStreamOpened Then Return -1

            Try
                Return stream.Length
            Finally
                stream.Close(0)
            End Try
        Catch
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Fills graph with a loudness curve normalised to the largest per-thread total, and scales
    ''' peak, when given, the same way. Points are split between one thread, or two when more than
    ''' two processors exist; each worker gets its own stream positioned at its slice, receives the
    ''' shared arrays and its own partialScaleTotals slot, and signals its ManualResetEvent. Only
    ''' mass-storage files are handled; any open failure returns False.
    ''' </summary>
    Public Shared Function GetSoundGraph(ByVal audioFile As MediaFile, ByVal graph As Single(), Optional ByVal peak As Single() = Nothing) As Boolean
        If Not audioFile.Storage.IsMassStorageDevice Then Return False

        Dim openError As Boolean

        Dim partialPosRmsSums(graph.Length - 1) As Double
        Dim processorCount As Integer = If(Environment.ProcessorCount > 2, 2, 1)
        ' E.g. 1000 points on two threads gives 500 each: thread 0 covers 0–499, thread 1 covers
        ' 500–999; with an odd count the extra point goes to the last thread.
        Dim totalSamplesPerThread As Integer = graph.Length \ processorCount
        Dim sampleDistanceSeconds As Double
        Dim partialFileByteCountPerMs As Long
        Dim scaleFactor As Double

        Dim partialFileStreams(processorCount - 1) As SoundStream
        Dim partialScaleTotals(processorCount - 1) As Double
        Dim workerThreads(processorCount - 1) As Thread
        Dim threadCompleteSignals(processorCount - 1) As ManualResetEvent
        ' The lambda captures sampleDistanceSeconds as a variable, so the value set in the
        ' thread-0 step is seen by every worker, all of which start after it.
        Dim threadParameterizedStart As New ParameterizedThreadStart(Sub(threadParameters As Object) GetSoundGraphOneThread(threadParameters, partialFileStreams, partialScaleTotals, partialPosRmsSums, threadCompleteSignals, sampleDistanceSeconds, peak))

        Try
            For threadIndex = 0 To processorCount - 1

                partialFileStreams(threadIndex) = OpenStream(audioFile, False, True) 'openForStorageRead
                If Not partialFileStreams(threadIndex).IsStreamOpened Then
                    openError = True
                    ' Already started workers are joined before leaving so the Finally block can
                    ' close their streams.
                    For Each startedThread In workerThreads
                        If startedThread IsNot Nothing Then startedThread.Join()
                    Next
                    Exit Try
                End If

                If threadIndex = 0 Then
                    ' Bytes from StartTimeBytePosition to the end. partialFileByteCountPerMs holds
                    ' the bytes in 0.02 s, so sampleDistanceSeconds counts 20 ms blocks per graph
                    ' point: 10,000,001 bytes, 4000 bytes per block and 1000 points gives
                    ' 10,000,000 / 4,000,000 = 2.5.
                    Dim startPositionBytes As Long = (partialFileStreams(0).Length - partialFileStreams(0).StartTimeBytePosition)
                    partialFileByteCountPerMs = Bass.BASS_ChannelSeconds2Bytes(partialFileStreams(0).Handle, 0.02)
                    If startPositionBytes <= 0 OrElse partialFileByteCountPerMs <= 0 Then
                        openError = True
                        Exit Try
                    End If
                    sampleDistanceSeconds = (startPositionBytes - 1) / (partialFileByteCountPerMs * graph.Length)
                Else
                    ' Later threads seek to their slice; in the example thread 1 starts at
                    ' StartTimeBytePosition + 500 × 2.5 × 4000, i.e. 5,000,000 bytes in, the
                    ' midpoint.
                    partialFileStreams(threadIndex).SetPosition(partialFileStreams(0).StartTimeBytePosition + CLng(threadIndex * totalSamplesPerThread * sampleDistanceSeconds * partialFileByteCountPerMs), False, False)
                End If

                threadCompleteSignals(threadIndex) = New ManualResetEvent(False)
                workerThreads(threadIndex) = New Thread(threadParameterizedStart)
                ' Parameters are thread index, first point and last point inclusive.
                workerThreads(threadIndex).Start(New Object() {threadIndex, threadIndex * totalSamplesPerThread, If(threadIndex = processorCount - 1, graph.Length - 1, ((threadIndex + 1) * totalSamplesPerThread) - 1)})
            Next
            WaitHandle.WaitAll(threadCompleteSignals)

        Catch
            ' On an exception running workers are aborted; the Finally block below still closes
            ' streams and disposes events before False is returned.
            For threadIndex = 0 To processorCount - 1
                If workerThreads(threadIndex) IsNot Nothing AndAlso workerThreads(threadIndex).IsAlive Then workerThreads(threadIndex).Abort()
            Next
            Return False
        Finally

            For threadIndex = 0 To processorCount - 1
                If partialFileStreams(threadIndex) IsNot Nothing Then
                    partialFileStreams(threadIndex).Close(0)
                End If
                ' The largest per-thread total becomes the shared scale.
                If partialScaleTotals(threadIndex) > scaleFactor Then scaleFactor = partialScaleTotals(threadIndex)
                If threadCompleteSignals(threadIndex) IsNot Nothing Then threadCompleteSignals(threadIndex).Dispose()
            Next

        End Try

        If openError Then Return False

        ' A zero scale gives a factor of 0, so every point becomes 0 instead of dividing by zero.
        Dim inversePeakScaleFactor As Double = If(scaleFactor = 0, 0, 1 / scaleFactor)
        For i = 0 To partialPosRmsSums.Length - 1
            If peak IsNot Nothing Then peak(i) *= CSng(inversePeakScaleFactor)
            graph(i) = CSng(partialPosRmsSums(i) * inversePeakScaleFactor)
        Next

        Return True
    End Function

    ''' <summary>
    ''' Returns {start, end}. The start is the leading silence length; the end begins at the full
    ''' duration and is reduced by the trailing silence, except for mp3 files over 900,000 ms, where
    ''' it stays at full duration, and unforced mp3 scans, where it is CType of the negated byte
    ''' position lying 15 s plus the crossfade period before the end.
    ''' </summary>
    Public Shared Function GetSilenceRange(ByVal audioFile As MediaFile, ByVal forceScan As Boolean) As TimePoint()
        Dim silenceStart As TimePoint = TimePoint.Zero
        Dim silenceEnd As New TimePoint(audioFile.Duration)

        Dim mp3 As Boolean = (File.GetCodecFromUrl(audioFile.Url) = FileCodec.Mp3)

        ' Short tracks are always scanned: with a 5000 ms crossfade, anything under 25,000 ms sets
        ' forceScan.
        If audioFile.Duration.MilliSeconds < 20000 + Settings.PlayerSettings.Dsp.EffectiveCrossfadePeriod.MilliSeconds Then forceScan = True

        Dim flags As Bass.BASSFlag = Bass.BASSFlag.BASS_SAMPLE_FLOAT Or Bass.BASSFlag.BASS_STREAM_DECODE
        If forceScan Then flags = flags Or Bass.BASSFlag.BASS_MIXER_PAUSE

        Dim streamHandle As Integer = Bass.BASS_StreamCreateFile(audioFile.Url, flags)
        If streamHandle <> 0 Then
            Try
                Dim streamInfo = Bass.BASS_ChannelGetInfo(streamHandle)
                ' freq × chans \ 25 floats plus one (VB upper bound) hold 1/25 s, which is why
                ' each silent block counts 40 ms; 44100 Hz stereo gives 3528 + 1 elements.
                Dim samples(streamInfo.freq * streamInfo.chans \ 25) As Single
                silenceStart = New TimePoint(GetStartingSilenceMs(streamHandle, samples))

                ' -1 means no audible block was found or reading failed; the start falls back to
                ' zero and no end scan runs.
                If silenceStart = CType(-1, TimePoint) Then
                    silenceStart = TimePoint.Zero
                ElseIf mp3 AndAlso audioFile.Duration.MilliSeconds > 900000 Then
                    'skip scanning the end of long mp3 files
                ElseIf mp3 AndAlso Not forceScan Then
                    silenceEnd = CType(-(Bass.BASS_ChannelGetLength(streamHandle) - Bass.BASS_ChannelSeconds2Bytes(streamHandle, 15 + Settings.PlayerSettings.Dsp.EffectiveCrossfadePeriod.MilliSeconds / 1000)), TimePoint)
                Else
                    silenceEnd.MilliSeconds -= GetEndingSilenceMs(streamHandle, samples)
                End If

            Finally
                Bass.BASS_StreamFree(streamHandle)
            End Try
        End If

        Return {silenceStart, silenceEnd}
    End Function

    ''' <summary>
    ''' Reads forward in 40 ms blocks; samplesRead is a byte count, so \ 4 gives floats. A block is
    ''' audible when the square root of its summed squares exceeds 0.075, and the ms before it is
    ''' returned, e.g. two silent blocks then sound gives 80. End of data or an exception gives -1.
    ''' </summary>
    Private Shared Function GetStartingSilenceMs(ByVal streamHandle As Integer, ByVal samples As Single()) As Integer
        Try
            Dim totalMs As Integer
            Do
                Dim samplesRead = Bass.BASS_ChannelGetData(streamHandle, samples, samples.Length * 4 Or &H40000000)
                If samplesRead <= 0 Then Return -1
                Dim sum As Single = 0
                For sampleIndex = (samplesRead \ 4) - 1 To 0 Step -1
                    sum += samples(sampleIndex) * samples(sampleIndex)
                Next
                If Math.Sqrt(sum) > 0.075F Then Return totalMs
                totalMs += 40
            Loop
        Catch
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Opens its own decode stream for callers that have only a Url; returns 0 when the file cannot
    ''' be opened, and the handle is freed in Finally.
    ''' </summary>
    Private Shared Function GetEndingSilenceMs(ByVal fileUrl As Url) As Integer
        Dim streamHandle As Integer = Bass.BASS_StreamCreateFile(fileUrl, Bass.BASSFlag.BASS_MIXER_PAUSE Or Bass.BASSFlag.BASS_SAMPLE_FLOAT Or Bass.BASSFlag.BASS_STREAM_DECODE)
        If streamHandle = 0 Then Return 0
        Try
            Dim streamInfo = Bass.BASS_ChannelGetInfo(streamHandle)
            Dim samples(streamInfo.freq * streamInfo.chans \ 25) As Single
            Return GetEndingSilenceMs(streamHandle, samples)
        Finally
            Bass.BASS_StreamFree(streamHandle)
        End Try
    End Function

    ''' <summary>
    ''' Walks back from the end one buffer at a time, seeking then reading each block, and adds 40
    ''' ms per silent block until an audible one; three silent blocks then sound gives 120. Going
    ''' before the start, a failed read or an exception gives 0, so callers trim nothing.
    ''' </summary>
    Private Shared Function GetEndingSilenceMs(ByVal streamHandle As Integer, ByVal samples As Single()) As Integer
        Try
            Dim totalMs As Integer
            Dim pos As Long = Bass.BASS_ChannelGetLength(streamHandle, Bass.BASSMode.BASS_POS_BYTES)
            Do
                pos -= samples.Length * 4
                If pos < 0 Then Return 0
                Bass.BASS_ChannelSetPosition(streamHandle, pos)
                Dim samplesRead = Bass.BASS_ChannelGetData(streamHandle, samples, samples.Length * 4 Or &H40000000)
                If samplesRead <= 0 Then Return 0
                Dim sum As Single = 0
                For sampleIndex = (samplesRead \ 4) - 1 To 0 Step -1
                    sum += samples(sampleIndex) * samples(sampleIndex)
                Next
                If Math.Sqrt(sum) > 0.075F Then Return totalMs
                totalMs += 40
            Loop
        Catch
        End Try
        Return 0
    End Function

#End Region

#Region "File and Tag Reading"

    ''' <summary>
    ''' Any exception is swallowed and the partly filled MediaFile returned, so callers get at least
    ''' the Url.
    ''' </summary>
    Public Shared Function GetFileInformation(ByVal fileUrl As Url) As MediaFile
        Dim audioFile As New MediaFile
        audioFile.Url = fileUrl
        Try
            If String.Compare(fileUrl.FilenameExtension, ".tak", StringComparison.OrdinalIgnoreCase) = 0 Then

                TakFile.GetFileInformation(audioFile)

            ElseIf String.Compare(fileUrl.FilenameExtension, ".cda", StringComparison.OrdinalIgnoreCase) = 0 Then
                ' Fixed CD audio values: 44100 × 2 × 16 \ 1000 = 1411 kbit/s.
                audioFile.SampleRate = 44100
                audioFile.ChannelCount = 2
                audioFile.Bitrate = New Bitrate(BitrateType.Constant, CShort(44100 * 2 * 16 \ 1000))
            Else
                Dim streamHandle As Integer = Bass.BASS_StreamCreateFile(fileUrl, Bass.BASSFlag.BASS_STREAM_DECODE)

                ' The Winamp plugin is tried only for listed extensions; BinarySearch needs
                ' SupportedPluginFileExtensions sorted in the same case-insensitive order.
                If streamHandle = 0 AndAlso Array.BinarySearch(SupportedPluginFileExtensions, fileUrl.FilenameExtension, StringComparer.OrdinalIgnoreCase) >= 0 Then
                    streamHandle = Bass.BassWinamp.BASS_WINAMP_StreamCreate(CStr(fileUrl), Bass.BASSFlag.BASS_DEFAULT)
                End If

                If streamHandle <> 0 Then

                    Try

                        ' get audio properties
                        Dim lengthBytes As Long = Bass.BASS_ChannelGetLength(streamHandle)
                        ' Duration is left untouched when the length is unknown (0 or less).
                        If lengthBytes > 0 Then audioFile.Duration.MilliSeconds = CInt(Bass.BASS_ChannelBytes2Seconds(streamHandle, lengthBytes) * 1000)
                        Dim streamInfo = Bass.BASS_ChannelGetInfo(streamHandle)
                        audioFile.SampleRate = streamInfo.freq
                        audioFile.ChannelCount = streamInfo.chans
                        audioFile.Bitrate = New Bitrate(BitrateType.Unknown)
                        ' origres 0 is reported as 16 bits.
                        audioFile(TagCode.BitDepth) = If(streamInfo.origres = 0, 16, streamInfo.origres).ToString()
                        If streamInfo.ctype = Bass.BASSChannelType.BASS_CTYPE_STREAM_ALAC Then
                            audioFile.TagVersion = TagFormat.MpegAlac
                        ElseIf streamInfo.ctype = Bass.BASSChannelType.BASS_CTYPE_STREAM_MP4 Then
                            audioFile.TagVersion = TagFormat.MpegAac
                        End If

                        ' get generic tag properties
                        Dim tags As New Bass.BassTags.TAG_INFO
                        ' The tag bitrate then replaces Unknown only when between 1 and 32766,
                        ' keeping CShort in range.
                        Bass.BassTags.BASS_TAG_GetFromFile(streamHandle, tags)

                        'bitrate
                        If tags.Bitrate > 0 AndAlso tags.Bitrate < Short.MaxValue Then audioFile.Bitrate = New Bitrate(BitrateType.Constant, CShort(tags.Bitrate))

                        If fileUrl.Location.EndsWith(".wma", StringComparison.OrdinalIgnoreCase) Then
                            Dim codec As String = Runtime.InteropServices.Marshal.PtrToStringAnsi(Bass.BASS_ChannelGetTags(streamHandle, Bass.BASSTag.BASS_TAG_WMA_CODEC))
                            ' WMA is marked lossless from the codec name suffix alone.
                            If codec IsNot Nothing AndAlso codec.EndsWith(" Lossless", StringComparison.OrdinalIgnoreCase) Then
                                audioFile(TagCode.FileEncodingQuality) = "Lossless"
                            End If
                        End If


                    Finally
                        Bass.BASS_StreamFree(streamHandle)
                    End Try

                End If
            End If

        Catch
        End Try

        Return audioFile
    End Function

    ''' <summary>
    ''' Opens a network stream for metadata and format, returning Nothing when no handle can be
    ''' made. If the direct open fails, the MIME type picks a fallback: playlist types try each
    ''' entry in order until one opens, ASF playlists try entries from last to first through the WMA
    ''' add-on, HTML throws InvalidDataException, and anything else is tried as WMA directly.
    ''' Duration is -1 for streams.
    ''' </summary>
    Public Shared Function GetStreamInformation(ByVal streamUrl As Url) As MediaFile
        Dim streamHandle As Integer = Bass.BASS_StreamCreateURL(streamUrl, 0, Bass.BASSFlag.BASS_STREAM_BLOCK Or Bass.BASSFlag.BASS_STREAM_DECODE)
        If streamHandle = 0 Then
            Select Case httpSession.RequestMimeType(streamUrl).ToLower
                Case "application/xspf+xml", "audio/x-scpls", "audio/x-mpegurl"
                    'extract location from playlist
                    Dim tempPlaylist As New StaticPlaylist(httpSession.RequestStream(streamUrl), Nothing)
                    For Each playlistFile In tempPlaylist.GetFiles(SortOrder.None)
                        streamUrl = playlistFile.Url
                        streamHandle = Bass.BASS_StreamCreateURL(streamUrl, 0, Bass.BASSFlag.BASS_STREAM_BLOCK)

                        If streamHandle <> 0 Then
                            Exit For
                        End If
                    Next
                Case "video/x-ms-asf"
                    'wma stream
                    Dim tempPlaylist As New StaticPlaylist(httpSession.RequestStream(streamUrl), Nothing)
                    Dim files = tempPlaylist.GetFiles(SortOrder.None)

                    For i = files.Count - 1 To 0 Step -1
                        streamUrl = files(i).Url

                        streamHandle = Bass.BassWma.BASS_WMA_StreamCreateFile(CStr(streamUrl), 0, 0, Bass.BASSFlag.BASS_STREAM_RESTRATE)

                        If streamHandle <> 0 Then
                            Exit For
                        End If
                    Next
                Case "text/html"
                    Throw New System.IO.InvalidDataException

                Case Else
                    streamHandle = Bass.BassWma.BASS_WMA_StreamCreateFile(CStr(streamUrl), 0, 0, Bass.BASSFlag.BASS_STREAM_RESTRATE)

            End Select
        End If

        If streamHandle = 0 Then Return Nothing

        Try
            Dim streamFile As New MediaFile
            streamFile.Duration = CType(-1, Duration)

            Dim tags As New Bass.BassTags.TAG_INFO
            ' URL tags are tried first, then file tags.
            If Bass.BassTags.BASS_TAG_GetFromURL(streamHandle, tags, False) Then
                GetStreamMetadata(tags, streamFile)
            ElseIf Bass.BassTags.BASS_TAG_GetFromFile(streamHandle, tags) Then
                GetStreamMetadata(tags, streamFile)
            End If

            Dim streamInfo = Bass.BASS_ChannelGetInfo(streamHandle)
            If streamInfo IsNot Nothing Then
                Select Case streamInfo.ctype
                    Case Bass.BASSChannelType.BASS_CTYPE_STREAM_OGG
                        streamFile(TagCode.FileFormat) = "OGG"
                    Case Bass.BASSChannelType.BASS_CTYPE_STREAM_WMA
                        ' Only when tags gave no bitrate: the first WMA tag starting with Bitrate
                        ' is parsed after ':' or '='; values of 8000 or more are divided by 1000,
                        ' so 128000 becomes 128. An unparseable first match ends the search.
                        If streamFile.Bitrate.Value = 0 Then
                            Dim wmaInfos = Bass.BASS_ChannelGetTagsWMA(streamHandle)
                            If wmaInfos IsNot Nothing Then
                                For Each wmaInfo In wmaInfos
                                    If wmaInfo.StartsWith("Bitrate", StringComparison.OrdinalIgnoreCase) Then
                                        Dim bitrateValue As Integer
                                        Dim valueIndex As Integer = wmaInfo.IndexOfAny({":"c, "="c})
                                        If valueIndex = -1 OrElse Not Integer.TryParse(wmaInfo.Substring(valueIndex + 1), bitrateValue) Then Exit For
                                        If bitrateValue >= 8000 Then bitrateValue \= 1000
                                        streamFile.Bitrate = New Bitrate(BitrateType.Constant, CShort(bitrateValue))
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                        streamFile(TagCode.FileFormat) = "WMA"
                    Case Bass.BASSChannelType.BASS_CTYPE_STREAM_AAC
                        streamFile(TagCode.FileFormat) = "AAC+"
                    ' Every other channel type is labelled MP3.
                    Case Else
                        streamFile(TagCode.FileFormat) = "MP3"
                End Select
            End If

            Return streamFile

        Finally
            ' The handle is freed even after Return.
            Bass.BASS_StreamFree(streamHandle)
        End Try
    End Function

#End Region

#Region "Data"

    ''' <summary>
    ''' Zeros the first two entries unless actively playing, so peak must hold at least two values.
    ''' </summary>
    Public Shared Sub GetPeakData(ByVal peak As Single())
        Dim stream As SoundStream = currentStream 'to prevent object disposal between check and read
        If stream Is Nothing OrElse Not stream.IsPlaying OrElse PlayState <> Media.PlayState.Playing Then
            Array.Clear(peak, 0, 2)
            Exit Sub
        End If

        stream.GetChannelPeakData(peak)
    End Sub

    ''' <summary>
    ''' Gated on PlayHasStarted rather than PlayState; the RMS covers a 200 ms window.
    ''' </summary>
    Public Shared Sub GetRmsData(ByVal rms As Single())
        Dim stream As SoundStream = currentStream 'to prevent object disposal between check and read
        If stream Is Nothing OrElse Not PlayHasStarted Then
            Array.Clear(rms, 0, 2)
            Exit Sub
        End If

        stream.GetChannelRmsData(rms, New Duration(200))
    End Sub

    Public Shared Function GetSpectrumData(ByVal rawFftData As Single()) As Integer
        Dim stream As SoundStream = currentStream 'to prevent object disposal between check and read
        If stream Is Nothing OrElse Not stream.IsPlaying OrElse PlayState = Media.PlayState.Stopped Then Return 0

        ' The array length picks an FFT of twice its size, e.g. 1024 gives FFT2048; any other
        ' length returns 0 without touching the array.
        If rawFftData.Length = 256 Then Return stream.GetChannelFftData(rawFftData, Bass.BASSData.BASS_DATA_FFT512)
        If rawFftData.Length = 1024 Then Return stream.GetChannelFftData(rawFftData, Bass.BASSData.BASS_DATA_FFT2048)
        If rawFftData.Length = 2048 Then Return stream.GetChannelFftData(rawFftData, Bass.BASSData.BASS_DATA_FFT4096)
        If rawFftData.Length = 4096 Then Return stream.GetChannelFftData(rawFftData, Bass.BASSData.BASS_DATA_FFT8192)
        Return 0
    End Function

    ''' <summary>
    ''' Lays channels back to back around index 2047: the first channel's bins run leftwards to
    ''' index 0, the second rightwards to 4094, and mono mirrors one channel on both sides. Needs at
    ''' least 4096 slots; fftBuffer is reused and only grown.
    ''' </summary>
    Public Shared Function GetCenteredSpectrumData(ByVal rawFftData As Single()) As Integer
        Dim stream As SoundStream = currentStream 'to prevent object disposal between check and read
        If stream Is Nothing OrElse Not stream.IsPlaying OrElse PlayState = Media.PlayState.Stopped OrElse rawFftData.Length < 4096 Then Return 0

        Dim channelCount As Integer = stream.ChannelCount
        Dim totalFftDataCount As Integer = channelCount * 2048
        If fftBuffer Is Nothing OrElse fftBuffer.Length < totalFftDataCount Then ReDim fftBuffer(totalFftDataCount - 1)
        Dim bytesRead As Integer = stream.GetChannelFftData(fftBuffer, Bass.BASSData.BASS_LEVEL_RMS Or Bass.BASSData.BASS_DATA_FFT_INDIVIDUAL Or Bass.BASSData.BASS_DATA_FFT256)

        Dim fftBufferIndex As Integer
        If channelCount = 1 Then
            For i = 0 To totalFftDataCount - 1
                rawFftData(2047 - fftBufferIndex) = fftBuffer(i)
                rawFftData(2047 + fftBufferIndex) = fftBuffer(i)
                fftBufferIndex += 1
            Next
        Else
            ' Steps over interleaved per-channel bins and uses only the first two channels; index
            ' 2047 is written twice, ending with the second channel's first bin.
            For i = 0 To totalFftDataCount - 1 Step channelCount
                rawFftData(2047 - fftBufferIndex) = fftBuffer(i)
                rawFftData(2047 + fftBufferIndex) = fftBuffer(i + 1)
                fftBufferIndex += 1
            Next
        End If

        Return bytesRead
    End Function

#End Region

End Class
End Namespace
