Imports System.Runtime.InteropServices
Imports System.Threading

Namespace Media

Partial Friend Class Player

    Partial Public Class SoundStream

#Region "Stream state"
        ''' <summary>
        ''' The decoder's own stream. Handle is what goes into the output mixer: the same stream,
        ''' or the silence remover's output wrapped around it.
        ''' </summary>
        Public SourceStreamHandle As Integer
        Public TrackTitle As String
        Public CustomReader As PluginStorageStream
        Public ExceptionInfo As PlayerException
        Public ReplayGainAmplification As Double = 1.0
        Public EqualiserHandle, SoundAmplifierHandle As Integer
        Public CrossfadePeriod As Duration
        Public CrossfadeSyncHandle, StreamFreeSyncHandle As Integer
        Public StopAtEndOfTrack, StoppingWithNothingFollowing As Boolean
        Public DetectEndOfStreamFromPosition As Boolean
        Public ScanEndingSilenceTriggerMs As Integer
        ''' <summary>A stream reopened part way into a web file: where it starts, in file bytes, ms and decoded bytes.</summary>
        Public PartialFileByteOffset, PartialFileMsOffset As Integer
        Public PartialFileDecodedByteOffset As Long
        Public Chapters As ChapterInfo()
        Public CurrentChapterIndex As Integer = -1
        Public HdCdStatus As HdCdStatus = HdCdStatus.NotDetected
        Public SourceDsdRate As Integer
        ''' <summary>A second handle on the output that other consumers read; 0 when there is none.</summary>
        Public Shared OutputStreamCloneHandle As Integer

        Public ReadOnly Property IsStreamOpened As Boolean
            Get
                Return Handle <> 0
            End Get
        End Property

        ''' <summary>True while the track is in the output and its decoder still has audio to give.</summary>
        Public ReadOnly Property IsPlaying As Boolean
            Get
                Return Handle <> 0 AndAlso HasPlayStarted AndAlso (isTakStream OrElse Bass.BASS_ChannelIsActive(SourceStreamHandle) <> Bass.BASSActive.BASS_ACTIVE_STOPPED)
            End Get
        End Property
#End Region

#Region "Open and close"
        ''' <summary>
        ''' Opens url with the decoder (a Winamp input plug-in for plug-in formats, TAK through its own
        ''' decoder) and takes the stream over.
        ''' </summary>
        Public Sub StreamCreate(ByVal url As Url, ByVal flags As Bass.BASSFlag, ByVal decodeOnly As Boolean)
            Dim streamHandle As Integer
            isTakStream = String.Compare(url.FilenameExtension, ".tak", StringComparison.OrdinalIgnoreCase) = 0
            If isTakStream Then
                streamHandle = TakFile.StreamCreate(url, flags)
            ElseIf IsPluginStream Then
                streamHandle = Bass.BassWinamp.BASS_WINAMP_StreamCreate(CStr(url), flags And Not Bass.BASSFlag.BASS_ASYNCFILE)
            Else
                streamHandle = Bass.BASS_StreamCreateFile(url, flags)
            End If
            Initialise(streamHandle, decodeOnly)
        End Sub

        ''' <summary>
        ''' Takes over an opened decoder stream (0 when opening failed) and reads its format and
        ''' length. Played streams get the silence remover when Trim Silence or Skip Silence asks for it.
        ''' </summary>
        Public Sub Initialise(ByVal streamHandle As Integer, ByVal decodeOnly As Boolean)
            Handle = streamHandle
            SourceStreamHandle = streamHandle
            If streamHandle = 0 Then Return
            Dim info As Bass.BASS_CHANNELINFO = Bass.BASS_ChannelGetInfo(streamHandle)
            If info IsNot Nothing Then
                SampleRate = info.freq
                ChannelCount = info.chans
                OutputBitsPerSample = If(info.Is32bit, 32, 16)
                SourceBitsPerSample = If(info.origres = 0, OutputBitsPerSample, info.origres)
            End If
            Length = If(isTakStream, TakFile.GetLength(streamHandle), Bass.BASS_ChannelGetLength(streamHandle))
            If Not decodeOnly AndAlso Not isTakStream AndAlso Not IsPluginStream AndAlso (MusicBee.Settings.PlayerSettings.Dsp.TrimSilence OrElse MusicBee.Settings.PlayerSettings.Dsp.SilenceRemoverEnabled) Then
                silenceRemover = New SilenceRemoverDsp(streamHandle, If(info Is Nothing, Bass.BASSFlag.BASS_STREAM_DECODE, info.flags))
                If silenceRemover.Handle <> 0 Then
                    Handle = silenceRemover.Handle
                Else
                    silenceRemover.Dispose()
                    silenceRemover = Nothing
                End If
            End If
            ' A played stream goes through a tempo stream, so that the tempo can change while it plays.
            If Not decodeOnly AndAlso Not isTakStream AndAlso Not IsPluginStream Then CreateTempoStream(If(info Is Nothing, Bass.BASSFlag.BASS_STREAM_DECODE, info.flags))
        End Sub

        ''' <summary>Wraps the stream in a tempo stream at Player.Tempo; without a tempo stream the stream plays at its own speed.</summary>
        Public Sub CreateTempoStream(ByVal flags As Bass.BASSFlag)
            Dim tempoHandle As Integer = Bass.BassFx.BASS_FX_TempoCreate(Handle, flags Or Bass.BASSFlag.BASS_STREAM_DECODE Or Bass.BASSFlag.BASS_FX_FREESOURCE)
            If tempoHandle = 0 Then Return
            tempoStreamHandle = tempoHandle
            Handle = tempoHandle
            ResetTempo()
        End Sub

        Public Sub ResetTempo()
            If tempoStreamHandle <> 0 Then Bass.BASS_ChannelSetAttribute(tempoStreamHandle, Bass.BASSAttribute.BASS_ATTRIB_TEMPO, Player.Tempo)
        End Sub

        Public Sub RemoveTempo()
            If tempoStreamHandle <> 0 Then Bass.BASS_ChannelSetAttribute(tempoStreamHandle, Bass.BASSAttribute.BASS_ATTRIB_TEMPO, 0.0F)
        End Sub

        ''' <summary>From here on silences are no longer cut out (the next track is on its way).</summary>
        Public Sub DisableSilenceRemover()
            If silenceRemover IsNot Nothing Then silenceRemover.Disable()
        End Sub

        ''' <summary>
        ''' Frees the stream after fadeOutMs of fading out (0 at once): the silence remover and
        ''' tempo stream over it, the decoder stream and the plug-in reader.
        ''' </summary>
        Public Sub Close(ByVal fadeOutMs As Integer)
            If Handle = 0 AndAlso SourceStreamHandle = 0 Then Return
            If fadeOutMs > 0 AndAlso SetSlide(Bass.BASSAttribute.BASS_ATTRIB_VOL, 0.0F, fadeOutMs) Then Thread.Sleep(fadeOutMs)
            If isTakStream Then
                TakFile.StreamFree(SourceStreamHandle)
            Else
                If silenceRemover IsNot Nothing Then
                    silenceRemover.Dispose()
                    silenceRemover = Nothing
                End If
                If tempoStreamHandle <> 0 Then
                    Bass.BASS_StreamFree(tempoStreamHandle)
                    tempoStreamHandle = 0
                End If
                If SourceStreamHandle <> 0 Then Bass.BASS_StreamFree(SourceStreamHandle)
            End If
            Handle = 0
            SourceStreamHandle = 0
            HasPlayStarted = False
            streamInMixer = False
        End Sub

        Public Function Play() As Boolean
            Return Play(False)
        End Function
#End Region

#Region "Shared output"
        ''' <summary>
        ''' Takes down the output mixer (the next track builds a new one at its own format), as when
        ''' a track that can't join the mixer follows.
        ''' </summary>
        Public Shared Sub Reset()
            If OutputStreamHandle = 0 Then Return
            For Each effect As Dsp In DspManager.DspChain
                effect.Reset()
                If effect.Enabled Then effect.RemoveFromStream()
            Next
            If MusicBee.Settings.PlayerSettings.Output.Api = DeviceOutputApi.Asio AndAlso Player.asioOutputHandler IsNot Nothing Then Player.asioOutputHandler.AssignOutputChannel(0)
            Bass.BASS_ChannelStop(OutputStreamHandle)
            Bass.BASS_StreamFree(OutputStreamHandle)
            OutputStreamHandle = 0
            CloseOutputStreamClone()
        End Sub

        ''' <summary>Releases the output: the mixer, its clone and an open WASAPI device.</summary>
        Public Shared Sub Dispose()
            Reset()
            If wasapiInitialised Then
                Bass.BassWasapi.BASS_WASAPI_Free()
                wasapiInitialised = False
            End If
            If adjustedSampleFormats IsNot Nothing Then adjustedSampleFormats.Clear()
            panHandler = Nothing
        End Sub

        Public Shared Sub CloseOutputStreamClone()
            If OutputStreamCloneHandle <> 0 Then
                Bass.BASS_StreamFree(OutputStreamCloneHandle)
                OutputStreamCloneHandle = 0
            End If
        End Sub

        ''' <summary>Hands a track to the UPnP socket encoder (in the player's native helper).</summary>
        <DllImport("MusicBeeBass.dll", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function Sockets_Encoder_AddStream(ByVal streamHandle As Integer, ByVal flags As Bass.BASSFlag) As <MarshalAs(UnmanagedType.U1)> Boolean
        End Function
#End Region

        Private tempoStreamHandle As Integer

    End Class

    ''' <summary>Stops the current stream for ExecuteStop on a thread of its own, so a stream that hangs can't hold the player.</summary>
    Private NotInheritable Class StreamStopper
        Public HardStop As Boolean
        Public NewPlayState, PreviousPlayState As PlayState
        Public RampDownDuration As Integer
        Public Stream As SoundStream

        ''' <summary>A soft stop of a playing track fades it down first (RampDownDuration ms, -1 for the usual fade, 0 for none).</summary>
        Public Sub StopStream()
            Try
                If Not HardStop AndAlso PreviousPlayState = PlayState.Playing AndAlso RampDownDuration <> 0 Then
                    Stream.Pause(True, False)
                End If
                Stream.Stop(False)
                FreeStream(Stream)
            Catch ex As ThreadAbortException
            Catch ex As Exception
                ErrorHandler.LogError(ex)
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' TAK files: their decoder is a native add-on the engine loads as a plug-in. Where it is not
    ''' there, TAK files don't open (handle 0) and have no information to read.
    ''' </summary>
    Friend NotInheritable Class TakFile
        Public Shared Function StreamCreate(ByVal url As Url, ByVal flags As Bass.BASSFlag) As Integer
            Return Bass.BASS_StreamCreateFile(url, flags)
        End Function

        Public Shared Function GetLength(ByVal streamHandle As Integer) As Long
            Return Bass.BASS_ChannelGetLength(streamHandle)
        End Function

        Public Shared Function GetPosition(ByVal streamHandle As Integer) As Long
            Return Bass.BASS_ChannelGetPosition(streamHandle)
        End Function

        Public Shared Sub SetPosition(ByVal streamHandle As Integer, ByVal position As Long)
            Bass.BASS_ChannelSetPosition(streamHandle, position)
        End Sub

        Public Shared Sub StreamFree(ByVal streamHandle As Integer)
            Bass.BASS_StreamFree(streamHandle)
        End Sub

        ''' <summary>Reads the format and length of a TAK file through its stream.</summary>
        Public Shared Sub GetFileInformation(ByVal audioFile As MediaFile)
            Dim streamHandle As Integer = StreamCreate(audioFile.Url, Bass.BASSFlag.BASS_STREAM_DECODE)
            If streamHandle = 0 Then Return
            Try
                Dim lengthBytes As Long = GetLength(streamHandle)
                If lengthBytes > 0 Then audioFile.Duration.MilliSeconds = CInt(Bass.BASS_ChannelBytes2Seconds(streamHandle, lengthBytes) * 1000)
                Dim info = Bass.BASS_ChannelGetInfo(streamHandle)
                If info IsNot Nothing Then
                    audioFile.SampleRate = info.freq
                    audioFile.ChannelCount = info.chans
                End If
            Finally
                StreamFree(streamHandle)
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' One worker of GetSoundGraph: for the points firstPoint..lastPoint of its share it reads 20 ms
    ''' of audio at each point's place and stores the RMS (and peak), and the largest RMS as the
    ''' thread's scale total. parameters holds {threadIndex, firstPoint, lastPoint}.
    ''' </summary>
    Private Shared Sub GetSoundGraphOneThread(ByVal parameters As Object, ByVal streams As SoundStream(), ByVal scaleTotals As Double(), ByVal posRmsSums As Double(), ByVal completeSignals As ManualResetEvent(), ByVal sampleDistanceSeconds As Double, ByVal peak As Single())
        Dim values As Object() = DirectCast(parameters, Object())
        Dim threadIndex As Integer = CInt(values(0))
        Dim firstPoint As Integer = CInt(values(1))
        Dim lastPoint As Integer = CInt(values(2))
        Try
            Dim stream As SoundStream = streams(threadIndex)
            Dim windowBytes As Long = Bass.BASS_ChannelSeconds2Bytes(stream.Handle, 0.02)
            Dim startPosition As Long = stream.GetPosition()
            Dim samples(CInt(windowBytes \ 4) - 1) As Single
            For point As Integer = firstPoint To lastPoint
                Dim position As Long = startPosition + CLng((point - firstPoint) * sampleDistanceSeconds * windowBytes)
                position -= position Mod Math.Max(1, stream.ChannelCount * 4)
                stream.SetPosition(position, False, False)
                Dim bytesRead As Integer = Bass.BASS_ChannelGetData(stream.Handle, samples, CInt(windowBytes) Or &H40000000)
                If bytesRead <= 0 Then Exit For
                Dim count As Integer = bytesRead \ 4
                Dim sum As Double = 0
                Dim maximum As Single = 0
                For i As Integer = 0 To count - 1
                    sum += samples(i) * samples(i)
                    maximum = Math.Max(maximum, Math.Abs(samples(i)))
                Next
                Dim rms As Double = Math.Sqrt(sum / count)
                posRmsSums(point) = rms
                If peak IsNot Nothing Then peak(point) = maximum
                If rms > scaleTotals(threadIndex) Then scaleTotals(threadIndex) = rms
            Next
        Catch ex As ThreadAbortException
        Catch ex As Exception
            ErrorHandler.LogError(ex)
        Finally
            completeSignals(threadIndex).Set()
        End Try
    End Sub

End Class

End Namespace
