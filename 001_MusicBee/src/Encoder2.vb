' Encodes a media file by decoding it through PlaybackService and DiscApi and pulling the decoded
' data through an encoder attached to the stream. The first EncodeFile overload hands the data to
' an external command-line encoder. Before that it may route the stream through a mixer to
' resample or convert channels, add a volume effect and run a lossyWAV pre-pass into a temporary
' WAV file, which it then reopens as the new source. The second overload writes WMA directly to a
' target file. ListEncoderPresets asks the WMA encoder which bitrates it supports and builds a
' sorted preset list from them. Any spawned encoder process gets its priority from the
' encoding-priority setting.
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Threading

<SuppressUnmanagedCodeSecurity>
Friend NotInheritable Class Encoder2
    ''' <summary>
    ''' Turns the handle returned by EncodeStart into a process id, so that Process.GetProcessById
    ''' can adjust the encoder's priority.
    ''' </summary>
    <DllImport("kernel32.dll")>
    Private Shared Function GetProcessId(p0 As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Serialises OpenStream and CloseStream in the command-line overload. That overload takes it
    ''' for every open and close it performs.
    ''' </summary>
    Private Shared ReadOnly EncoderLock As New Object()

    Public Shared Sub EncodeFile(source As MediaFile, format As AudioFormat, sampleRate As Integer, commandLine As String, lossyWavOptions As String, volume As Double)
        Dim stream As PlaybackService.StreamState
        SyncLock Encoder2.EncoderLock
            stream = PlaybackService.OpenStream(source, False, True)
        End SyncLock
        ' A handle of 0 means the open failed. This is checked before the Try block, so nothing
        ' needs to be cleaned up yet.
        If stream.Handle = 0 Then
            Throw New MessageException("Unable to open file")
        End If

        ' tempFile starts empty. The outer finally block therefore deletes a file only when the
        ' lossyWAV step has assigned one.
        Dim tempFile As FilePath2 = FilePath2.Empty
        Try
            ' A mixer is inserted in three cases: MP3 with more than two channels, PCM that is not
            ' exactly stereo at 44100 Hz, or a requested sampleRate that is non-zero and below the
            ' source rate. A higher requested rate never resamples. For example, a 48000 Hz source
            ' with sampleRate 44100 gets a 44100 Hz mixer.
            If format = AudioFormat.Mp3 AndAlso stream.Info.Channels > 2 OrElse format = AudioFormat.Pcm AndAlso (stream.Info.Channels <> 2 OrElse stream.Info.Frequency <> 44100) OrElse sampleRate <> 0 AndAlso sampleRate < stream.Info.Frequency Then
                DiscApi.Mixer.EnsureLoaded()
                Dim sourceHandle As Integer = stream.Handle
                ' The mixer always outputs two float channels. PCM output is fixed at 44100 Hz.
                ' Other formats use the lower requested rate or, if there is none, the source
                ' rate.
                stream.Handle = DiscApi.Mixer.StreamCreate(If(format = AudioFormat.Pcm, 44100, If(sampleRate <> 0 AndAlso sampleRate < stream.Info.Frequency, sampleRate, stream.Info.Frequency)), 2, DiscApi.OpenFlags.Decode Or DiscApi.OpenFlags.Float)
                Dim channelFlags As DiscApi.OpenFlags = DiscApi.OpenFlags.NoRampIn Or DiscApi.OpenFlags.AutoFree
                If stream.Info.Channels = 1 Then
                    channelFlags = channelFlags Or DiscApi.OpenFlags.Matrix
                ElseIf stream.Info.Channels > 2 Then
                    channelFlags = channelFlags Or DiscApi.OpenFlags.Downmix
                End If

                DiscApi.Mixer.StreamAddChannel(stream.Handle, sourceHandle, channelFlags)
                ' For a mono source, the two-row, one-column matrix feeds the single input channel
                ' into both output channels at 0.5 each.
                If stream.Info.Channels = 1 Then
                    Dim matrix As Single(,) = New Single(1, 0) {}
                    matrix(0, 0) = 0.5F
                    matrix(1, 0) = 0.5F
                    DiscApi.Mixer.ChannelSetMatrix(sourceHandle, matrix)
                End If
            End If

            ' Opus sources have the stream's OpusGain attribute set to 0 before any further
            ' processing.
            If TagReader.GetFormat(source) = AudioFormat.Opus Then
                DiscApi.ChannelSetAttribute(stream.Handle, DiscApi.ChannelAttribute.OpusGain, 0F)
            End If

            ' A volume of exactly 1 adds no effect. Any other value attaches a volume effect at
            ' priority Integer.MaxValue and stores its handle in stream.FxHandle.
            If volume <> 1 Then
                DiscApi.Fx.EnsureLoaded()
                Dim volumeParameters As New DiscApi.Fx.VolumeParameters()
                stream.FxHandle = DiscApi.ChannelSetFx(stream.Handle, DiscApi.FxType.Volume, Integer.MaxValue)
                volumeParameters.Volume = CSng(volume)
                DiscApi.FxSetParameters(stream.FxHandle, volumeParameters)
            End If

            ' The lossyWAV pre-pass feeds the current stream, with mixer and volume already
            ' applied, into lossyWAV.exe on standard input ("-") and passes tempFile as the input
            ' name. The code expects the output next to tempFile with a ".lossy.wav" suffix.
            If Not String.IsNullOrEmpty(lossyWavOptions) Then
                tempFile = TempFiles.CreateTempFile(".wav")
                Dim lossyWavPath As FilePath2 = TempFiles.ResolveFile(CType(AppEnvironment.ApplicationFolder, FolderPath), "lossyWAV.exe")
                Dim lossyEncoder As Integer = DiscApi.EncoderApi.EncodeStart(stream.Handle, """" & lossyWavPath & """ - " & lossyWavOptions & " -f --silent --stdinname """ & tempFile & """",
                    DiscApi.EncoderApi.EncodeFlags.Unicode Or DiscApi.EncoderApi.EncodeFlags.Fp16Bit, Nothing, IntPtr.Zero)
                If lossyEncoder = 0 Then
                    ' tempFile is cleared before throwing, so the finally block does not try to
                    ' delete it.
                    tempFile = FilePath2.Empty
                    Throw New Exception("Unable to start lossyWAV")
                End If

                ' From here on, tempFile names the lossyWAV output. This is the file that gets
                ' reopened and then deleted at the end.
                tempFile = TempFiles.ResolveFile(tempFile.GetDirectory(), tempFile.GetNameWithoutExtension() & ".lossy.wav")
                Using lossyProcess As Process = Process.GetProcessById(Encoder2.GetProcessId(New IntPtr(lossyEncoder)))
                    Try
                        Encoder2.SetProcessPriority(lossyProcess)
                        ' Each chunk read is discarded. Reading only drives the stream through the
                        ' attached lossyWAV encoder, and the loop ends when the channel goes
                        ' inactive or a read returns 0 or less.
                        Dim drainBuffer As Byte() = New Byte(65535) {}
                        While DiscApi.ChannelIsActive(stream.Handle) <> 0
                            If DiscApi.ChannelGetData(stream.Handle, drainBuffer, 65536) <= 0 Then
                                Exit While
                            End If
                        End While
                    Finally
                        ' EncodeStop runs even if setting the priority or reading throws. The
                        ' temporary output is reopened only after lossyWAV has been stopped.
                        DiscApi.EncoderApi.EncodeStop(lossyEncoder)
                    End Try
                End Using

                ' The original stream is swapped for the lossy temporary file. The reopened stream
                ' has no mixer or volume effect, because both are already baked into that file.
                SyncLock Encoder2.EncoderLock
                    PlaybackService.CloseStream(stream)
                End SyncLock
                ' Cloning leaves the caller's MediaFile unchanged while its Path points at the
                ' temporary file.
                Dim tempSource As MediaFile = source.Clone()
                tempSource.Path = tempFile
                SyncLock Encoder2.EncoderLock
                    stream = PlaybackService.OpenStream(tempSource, False, True)
                End SyncLock
                If stream.Handle = 0 Then
                    Throw New MessageException("Unable to open temporary WAV file")
                End If
            End If

            ' Bit depth comes from the original source, not the temporary file. A 24- or 32-bit
            ' source is encoded as 24-bit and anything else as 16-bit.
            Dim bitDepth As Integer = source.GetBitDepth()
            Dim flags As DiscApi.EncoderApi.EncodeFlags
            If bitDepth = 24 OrElse bitDepth = 32 Then
                flags = DiscApi.EncoderApi.EncodeFlags.Fp24Bit
            Else
                flags = DiscApi.EncoderApi.EncodeFlags.Fp16Bit
            End If

            ' Wave, Aiff and Pcm add container flags. Aiff is big-endian, and Pcm is raw data with
            ' no header. Every other format gets only the sample-width and Unicode flags and
            ' relies on commandLine.
            Select Case format
                Case AudioFormat.Wave
                    flags = flags Or DiscApi.EncoderApi.EncodeFlags.Pcm
                Case AudioFormat.Aiff
                    flags = flags Or DiscApi.EncoderApi.EncodeFlags.Pcm Or DiscApi.EncoderApi.EncodeFlags.Aiff Or DiscApi.EncoderApi.EncodeFlags.BigEndian
                Case AudioFormat.Pcm
                    flags = flags Or DiscApi.EncoderApi.EncodeFlags.Pcm Or DiscApi.EncoderApi.EncodeFlags.NoHead
            End Select
            Dim encoderHandle As Integer = DiscApi.EncoderApi.EncodeStart(stream.Handle, commandLine, flags Or DiscApi.EncoderApi.EncodeFlags.Unicode, Nothing, IntPtr.Zero)
            If encoderHandle = 0 Then
                Throw New MessageException("Unable to encode")
            End If

            Try
                Using encodeProcess As Process = Process.GetProcessById(Encoder2.GetProcessId(New IntPtr(encoderHandle)))
                    Encoder2.SetProcessPriority(encodeProcess)
                    ' For TAK sources the reads stop after exactly stream.Info.Length -
                    ' StartOffset bytes. For example, with 100,000 bytes to read, the first read
                    ' takes 65,536, the second is shortened to 34,464, and then the loop returns.
                    Dim isTak As Boolean = String.Compare(source.Path.GetExtension(), ".tak", StringComparison.OrdinalIgnoreCase) = 0
                    Dim readLength As Integer = 65536
                    Dim bytesRead As Long = 0
                    Dim bytesToRead As Long = stream.Info.Length - stream.StartOffset
                    Dim buffer As Byte() = New Byte(65535) {}
                    While DiscApi.ChannelIsActive(stream.Handle) <> 0
                        If isTak AndAlso bytesRead + readLength > bytesToRead Then
                            readLength = CInt(bytesToRead - bytesRead)
                        End If

                        Dim count As Integer = DiscApi.ChannelGetData(stream.Handle, buffer, readLength)
                        If count <= 0 Then
                            ' Returning here still runs EncodeStop and the outer finally, so the
                            ' encoder is stopped and the stream closed on every exit.
                            Return
                        End If

                        bytesRead += count
                        If isTak AndAlso bytesRead >= bytesToRead Then
                            Return
                        End If
                    End While

                    Return
                End Using
            Finally
                DiscApi.EncoderApi.EncodeStop(encoderHandle)
            End Try
        Finally
            ' The finally block closes whichever stream is current at that point: the original,
            ' the mixer or the reopened temporary file. It then deletes the lossy temporary file
            ' if it exists.
            SyncLock Encoder2.EncoderLock
                PlaybackService.CloseStream(stream)
            End SyncLock
            If Not tempFile.IsEmpty() AndAlso FileServices.FileServices.FileService.FileExists(tempFile) Then
                FileServices.FileServices.FileService.DeleteFile(tempFile, True)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' BelowNormal and Lowest map to the BelowNormal class, and AboveNormal and Highest map to
    ''' AboveNormal. Normal leaves the process unchanged. Any failure while setting the class is
    ''' ignored and encoding continues.
    ''' </summary>
    Private Shared Sub SetProcessPriority(process As Process)
        Try
            Select Case AppSettings2.EncodingPriority
                Case ThreadPriority.BelowNormal, ThreadPriority.Lowest
                    process.PriorityClass = ProcessPriorityClass.BelowNormal
                Case ThreadPriority.AboveNormal, ThreadPriority.Highest
                    process.PriorityClass = ProcessPriorityClass.AboveNormal
            End Select
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' WMA-only overload that encodes straight into targetFile. Any other preset format closes the
    ''' stream and throws NotSupportedException carrying the source path.
    ''' </summary>
    Public Shared Sub EncodeFile(source As MediaFile, preset As AudioFormatInfo, volume As Double, targetFile As FilePath2)
        Dim stream As PlaybackService.StreamState = PlaybackService.OpenStream(source, False, True)
        If stream.Handle = 0 Then
            Throw New MessageException("Unable to open file")
        End If

        If preset.Format <> AudioFormat.Wma Then
            PlaybackService.CloseStream(stream)
            Throw New NotSupportedException(CStr(source.Path))
        End If

        Try
            If volume <> 1 Then
                DiscApi.Fx.EnsureLoaded()
                Dim volumeParameters As New DiscApi.Fx.VolumeParameters()
                stream.FxHandle = DiscApi.ChannelSetFx(stream.Handle, DiscApi.FxType.Volume, Integer.MaxValue)
                volumeParameters.Volume = CSng(volume)
                DiscApi.FxSetParameters(stream.FxHandle, volumeParameters)
            End If

            Dim formatInfo As AudioFormatInfo = preset
            Dim info As DiscApi.ChannelInfo = DiscApi.ChannelGetInfo(stream.Handle)
            Dim flags As DiscApi.Wma.WmaFlags
            ' The Full licence tier selects the Pro WMA codec. Every other tier selects Standard.
            If formatInfo.Tier = LicenseTier.Full Then
                flags = DiscApi.Wma.WmaFlags.Pro
            Else
                flags = DiscApi.Wma.WmaFlags.Standard
            End If

            If info.IsFloat() Then
                flags = flags Or DiscApi.Wma.WmaFlags.Float
            End If

            ' When the stream's rate differs from the preset's, a float mixer at the preset rate
            ' with the same channel count is inserted. For example, a 44100 Hz source with a 48000
            ' Hz preset is resampled to 48000. The Float flag is forced because the mixer outputs
            ' float data.
            If info.Frequency <> formatInfo.SampleRate Then
                DiscApi.Mixer.EnsureLoaded()
                Dim sourceHandle As Integer = stream.Handle
                stream.Handle = DiscApi.Mixer.StreamCreate(formatInfo.SampleRate, info.Channels, DiscApi.OpenFlags.Decode Or DiscApi.OpenFlags.Float)
                flags = flags Or DiscApi.Wma.WmaFlags.Float
                DiscApi.Mixer.StreamAddChannel(stream.Handle, sourceHandle, DiscApi.OpenFlags.NoRampIn Or DiscApi.OpenFlags.AutoFree)
            End If

            ' The channel count comes from the info captured before any mixer was added, which
            ' matches the mixer's own channel count.
            Dim wmaEncoder As Integer = DiscApi.Wma.EncodeOpenFile(CStr(targetFile), formatInfo.SampleRate, info.Channels, flags, formatInfo.Quality)
            If wmaEncoder = 0 Then
                Throw New MessageException("Unable to encode")
            End If

            Try
                Dim buffer As Byte() = New Byte(65535) {}
                ' Each decoded chunk is passed to EncodeWrite. EncodeClose in the finally block
                ' finishes the file even when the loop exits early.
                While DiscApi.ChannelIsActive(stream.Handle) <> 0
                    Dim count As Integer = DiscApi.ChannelGetData(stream.Handle, buffer, 65536)
                    If count <= 0 Then
                        Return
                    End If

                    DiscApi.Wma.EncodeWrite(wmaEncoder, buffer, count)
                End While

                Return
            Finally
                DiscApi.Wma.EncodeClose(wmaEncoder)
            End Try
        Finally
            PlaybackService.CloseStream(stream)
        End Try
    End Sub

    ''' <summary>
    ''' Tries every combination of CBR or VBR, six sample rates, stereo only, and the High or Full
    ''' tier. It keeps each bitrate the encoder reports, keyed so that an ordinal sort groups the
    ''' presets by tier, then by mode, then by rate.
    ''' </summary>
    Public Shared Function ListEncoderPresets() As IList(Of AudioFormatInfo)
        Dim presets As New SortedList(Of String, AudioFormatInfo)(StringComparer.Ordinal)
        For Each kind As BitrateKind In New BitrateKind() {BitrateKind.Constant, BitrateKind.Variable}
            For Each sampleRate As Integer In New Integer() {16000, 22050, 32000, 44100, 48000, 96000}
                For Each mode As ChannelMode In New ChannelMode() {ChannelMode.Stereo}
                    Dim channels As Integer = CByte(mode)
                    For Each tier As LicenseTier In New LicenseTier() {LicenseTier.High, LicenseTier.Full}
                        Dim suffix As String = CStr(sampleRate) & CStr(channels)
                        Dim flags As DiscApi.Wma.WmaFlags
                        If kind = BitrateKind.Constant Then
                            flags = DiscApi.Wma.WmaFlags.None
                        Else
                            flags = DiscApi.Wma.WmaFlags.Vbr
                        End If

                        If tier = LicenseTier.Full Then
                            flags = flags Or DiscApi.Wma.WmaFlags.Pro
                        Else
                            flags = flags Or DiscApi.Wma.WmaFlags.Standard
                        End If

                        Dim rates As Integer() = DiscApi.Wma.EncodeGetRates(sampleRate, channels, flags)
                        If rates IsNot Nothing Then
                            For Each rate As Integer In rates
                                Dim key As String
                                If kind = BitrateKind.Constant Then
                                    ' CBR keys store kilobits padded to three digits, so 64000
                                    ' becomes "064" and sorts before 128000 ("128"). The suffix is
                                    ' the sample rate followed by the numeric channel mode.
                                    ' SortedList.Add throws if two combinations produce the same
                                    ' key.
                                    key = CStr(CInt(tier)) & "C" & (rate \ 1000).ToString("000") & suffix
                                Else
                                    ' VBR rates are used as reported, padded to at least three
                                    ' digits.
                                    key = CStr(CInt(tier)) & "V" & rate.ToString("000") & suffix
                                End If

                                presets.Add(key, New AudioFormatInfo(AudioFormat.Wma, tier, EncodingPreset.Custom, kind, rate, sampleRate, mode))
                            Next
                        End If
                    Next
                Next
            Next
        Next

        ' The values are returned in key order.
        Return presets.Values
    End Function
End Class
