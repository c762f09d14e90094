' Converts a media file to another format by decoding it through the BASS audio library. The
' samples go either to an external command-line encoder or, for WMA, to the library's own WMA
' writer. Each Encode opens a decode-only stream, may wrap it in a mixer for channel or
' sample-rate conversion, and may add a volume effect. It then pulls 64 KB blocks in a loop and
' raises the shared EncodeProgressChanged event after each block. The external-encoder Encode
' serialises its stream opens and frees on a shared lock, and GetWmaEncodingProfiles lists the WMA
' bitrates the library reports for a fixed grid of settings.
Imports System
Imports System.Collections.Generic
Imports System.Security
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Threading

Namespace Media
    ''' <summary>
    ''' Skips the runtime's security stack walk on each native call made through this class's
    ''' P/Invoke declarations.
    ''' </summary>
    <SuppressUnmanagedCodeSecurity>
    Friend Class FileEncoder

#Region "Public Events"
        ''' <summary>
        ''' Both arguments count decoded stream bytes, not encoded output bytes, and the total is
        ''' raised to match the consumed count whenever the stream runs past its reported length.
        ''' </summary>
        Public Shared Event EncodeProgressChanged(ByVal bytesRead As Integer, ByVal totalBytes As Integer)
#End Region

#Region "Declarations"
        ''' <summary>
        ''' Guards the Player.OpenStream and Player.FreeStream calls made by the external-encoder
        ''' Encode so concurrent encodes do not run them at the same time.
        ''' </summary>
        Private Shared ReadOnly resourceLock As New Object
#End Region

#Region "Public Functions"
        ''' <summary>
        ''' A targetSampleRate of 0 keeps the source rate, and a nonzero rate only takes effect when
        ''' it is lower than the source. An amplificationLevel of exactly 1.0 skips the volume
        ''' effect, and a null or empty lossyWavParameters skips the lossyWAV pass.
        ''' </summary>
        Public Shared Sub Encode(ByVal file As MediaFile, ByVal targetFormat As FileCodec, ByVal targetSampleRate As Integer, ByVal encoderCommandLine As String, ByVal lossyWavParameters As String, ByVal amplificationLevel As Double)
            ' open
            Dim stream As Player.SoundStream
            SyncLock resourceLock : stream = Player.OpenStream(file, False, True) : End SyncLock

            ' check
            If stream.Handle = 0 Then
                ' This check sits before the Try, so its Finally does not run for this failure.
                Throw New FileDecoderException("Unable to open file")
            End If

            ' Stays Empty unless the lossyWAV pass runs; the closing Finally only deletes a temp
            ' file when this is non-empty, which is why it is reset to Empty on that pass's
            ' failure.
            Dim tempUrl As Url = Url.Empty
            Try
                ' apply channel mixers, if required
                If (targetFormat = FileCodec.Mp3 AndAlso stream.ChannelCount > 2) OrElse (targetFormat = FileCodec.Pcm AndAlso (stream.ChannelCount <> 2 OrElse stream.SampleRate <> 44100) OrElse (targetSampleRate <> 0 AndAlso targetSampleRate < stream.SampleRate)) Then
                    ' Mixing is needed for MP3 from more than two channels, for raw PCM that is
                    ' not stereo at 44100 Hz, or when a nonzero target rate is below the source
                    ' rate. The mixer always has two float channels, at 44100 Hz for PCM,
                    ' otherwise at the lower target rate or the source rate. For example, a 48000
                    ' Hz six-channel source going to MP3 with target 0 gets a 48000 Hz stereo
                    ' mixer with DOWNMIX.
                    Bass.BassMix.Load()
                    ' From here stream.Handle points at the mixer, which every later step reads
                    ' from; the original decoder handle is kept only to attach it as the mixer's
                    ' source.
                    Dim originalHandle As Integer = stream.Handle
                    stream.Handle = Bass.BassMix.BASS_Mixer_StreamCreate(If(targetFormat = FileCodec.Pcm, 44100, If((targetSampleRate <> 0 AndAlso targetSampleRate < stream.SampleRate), targetSampleRate, stream.SampleRate)), 2, Bass.BASSFlag.BASS_SAMPLE_FLOAT Or Bass.BASSFlag.BASS_STREAM_DECODE)
                    ' NORAMPIN starts the source at full level instead of ramping in; AUTOFREE
                    ' hands the source channel's release to the library, since only the mixer
                    ' handle is kept in stream from here on.
                    Dim mixerFlags As Bass.BASSFlag = Bass.BASSFlag.BASS_MIXER_NORAMPIN Or Bass.BASSFlag.BASS_STREAM_AUTOFREE
                    If stream.ChannelCount = 1 Then
                        mixerFlags = mixerFlags Or Bass.BASSFlag.BASS_FX_FREESOURCE
                    ElseIf stream.ChannelCount > 2 Then
                        ' DOWNMIX folds the extra source channels into the mixer's two outputs.
                        mixerFlags = mixerFlags Or Bass.BASSFlag.BASS_MIXER_DOWNMIX
                    End If
                    Bass.BassMix.BASS_Mixer_StreamAddChannel(stream.Handle, originalHandle, mixerFlags)
                    If stream.ChannelCount = 1 Then
                        ' A 2x1 matrix: each output row takes the single mono input at 0.5, so a
                        ' mono sample of 1.0 is mixed as 0.5 into both left and right.
                        Dim panningMatrix(1, 0) As Single
                        panningMatrix(0, 0) = 0.5F
                        panningMatrix(1, 0) = 0.5F
                        Bass.BassMix.BASS_Mixer_ChannelSetMatrix(originalHandle, panningMatrix)
                    End If
                End If

                ' apply amplification
                If amplificationLevel <> 1.0 Then
                    ' The volume effect applies a linear gain equal to amplificationLevel, e.g.
                    ' 2.0 doubles and 0.5 halves sample amplitude; priority Integer.MaxValue
                    ' places it ahead of other effects on the channel.
                    Bass.BassFx.Load()
                    Dim volumeEffect As Bass.BassFx.BASS_BFX_VOLUME = New Bass.BassFx.BASS_BFX_VOLUME
                    stream.SoundAmplifierHandle = Bass.BASS_ChannelSetFX(stream.Handle, Bass.BASSFXType.BASS_FX_BFX_VOLUME, Integer.MaxValue)
                    volumeEffect.fVolume = CSng(amplificationLevel)
                    Bass.BASS_FXSetParameters(stream.SoundAmplifierHandle, volumeEffect)
                End If

                ' pre-encode to WAV for lossyWAV
                If Not String.IsNullOrEmpty(lossyWavParameters) Then
                    ' The temp WAV path is handed to lossyWAV as the name for the data arriving on
                    ' standard input.
                    tempUrl = FileLocation.GetTempUrl(".wav")
                    ' Starts lossyWAV from the startup folder, reading 16-bit samples from stdin
                    ' ("-") with the caller's parameters plus fixed switches; the library passes
                    ' it whatever is later decoded from stream.Handle.
                    Dim wavEncoderPid As Integer = Bass.BassEnc.BASS_Encode_Start(stream.Handle, """" & FileLocation.BuildUrl(CType(MusicBee.Settings.EnvironmentSettings.StartupPath, FolderLocation), "lossyWAV.exe") & """ - " & lossyWavParameters & " -f --silent --stdinname """ & tempUrl & """", Bass.BassEnc.BASSEncode.BASS_ENCODE_FP_16BIT Or Bass.BassEnc.BASSEncode.BASS_UNICODE, Nothing, IntPtr.Zero)
                    If wavEncoderPid = 0 Then
                        ' Cleared before throwing so the outer Finally skips deletion.
                        tempUrl = Url.Empty
                        Throw New Exception("Unable to start lossyWAV")
                    End If
                    ' Switches tempUrl to its .lossy.wav sibling, e.g. abc.wav becomes
                    ' abc.lossy.wav in the same folder; this is both the file reopened below and
                    ' the one deleted at the end.
                    tempUrl = FileLocation.BuildUrl(tempUrl.FolderPath, tempUrl.FilenameWithoutExtension & ".lossy.wav")
                    ' GetProcessId turns the encoder handle into a process id, giving a Process
                    ' object whose priority SetPriority can adjust.
                    Using encoderProc As Process = Process.GetProcessById(GetProcessId(New IntPtr(wavEncoderPid)))
                        Try
                            SetPriority(encoderProc)
                            ' The stream's byte length is read once as the progress total before
                            ' decoding; CInt throws OverflowException for a length above
                            ' Integer.MaxValue.
                            Dim totalBytes As Integer = CInt(Bass.BASS_ChannelGetLength(stream.Handle, Bass.BASSMode.BASS_POS_BYTES))
                            RaiseEvent EncodeProgressChanged(0, totalBytes)
                            Dim bytesProcessed As Integer = 0
                            Dim readBuffer(65535) As Byte ' 64KB buffer
                            ' Pulling data from the decode channel is what drives the attached
                            ' encoder; the loop ends when the channel is no longer active or a
                            ' read returns 0 or the error value -1.
                            While Bass.BASS_ChannelIsActive(stream.Handle) <> 0
                                Dim bytesRead As Integer = Bass.BASS_ChannelGetData(stream.Handle, readBuffer, 65536)
                                If bytesRead <= 0 Then Exit While
                                bytesProcessed += bytesRead
                                ' Keeps the total at least the processed count so progress never
                                ' passes 100%, e.g. a reported 1000 bytes with 1200 read raises
                                ' (1200, 1200).
                                If bytesProcessed > totalBytes Then totalBytes = bytesProcessed
                                RaiseEvent EncodeProgressChanged(bytesProcessed, totalBytes)
                            End While
                        Finally
                            ' Runs even when the loop throws, and finishes before the output file
                            ' is reopened below.
                            Bass.BassEnc.BASS_Encode_Stop(wavEncoderPid)
                        End Try
                    End Using

                    ' switch stream to WAV source
                    SyncLock resourceLock : Player.FreeStream(stream) : End SyncLock
                    ' The decoded source is freed and a clone of the file pointing at the lossy
                    ' WAV is opened in its place. The mixer and volume changes are already in that
                    ' WAV's data, so none are applied again.
                    Dim wavFile As MediaFile = file.Clone()
                    wavFile.Url = tempUrl
                    SyncLock resourceLock : stream = Player.OpenStream(wavFile, False, True) : End SyncLock
                    If stream.Handle = 0 Then
                        Throw New FileDecoderException("Unable to open temporary WAV file")
                    End If
                End If

                ' A FileFormat tag of exactly "24" selects 24-bit float encoder input, and
                ' anything else selects 16-bit. The tag is then cleared on the caller's file
                ' object, so it no longer reads "24" after this call.
                Dim highQualityMode As Boolean = file(TagCode.FileFormat) = "24" ' 24 bit source?
                file(TagCode.FileFormat) = ""
                Dim encodeFlags As Bass.BassEnc.BASSEncode = If(highQualityMode, Bass.BassEnc.BASSEncode.BASS_ENCODE_FP_24BIT, Bass.BassEnc.BASSEncode.BASS_ENCODE_FP_16BIT)

                ' configure encoder
                Select Case targetFormat
                    ' With the PCM flag the library writes the samples itself and takes
                    ' encoderCommandLine as the output file name: Wave gets a WAV header, while
                    ' Pcm adds NOHEAD for raw data. Every other format runs encoderCommandLine as
                    ' an external encoder.
                    Case FileCodec.Wave
                        encodeFlags = encodeFlags Or Bass.BassEnc.BASSEncode.BASS_ENCODE_PCM
                    Case FileCodec.Pcm
                        encodeFlags = encodeFlags Or Bass.BassEnc.BASSEncode.BASS_ENCODE_PCM Or Bass.BassEnc.BASSEncode.BASS_ENCODE_NOHEAD
                End Select

                ' start
                Dim encoderPid As Integer = Bass.BassEnc.BASS_Encode_Start(stream.Handle, encoderCommandLine, encodeFlags Or Bass.BassEnc.BASSEncode.BASS_UNICODE, Nothing, IntPtr.Zero)
                If encoderPid = 0 Then
                    ' Thrown inside the outer Try, so the stream is still freed and any lossy temp
                    ' file removed.
                    Throw New FileDecoderException("Unable to encode")
                End If

                ' receive encoder output
                Try
                    Using encoderProc As Process = Process.GetProcessById(GetProcessId(New IntPtr(encoderPid)))
                        SetPriority(encoderProc)
                        Dim totalBytes As Integer = CInt(Bass.BASS_ChannelGetLength(stream.Handle, Bass.BASSMode.BASS_POS_BYTES))
                        RaiseEvent EncodeProgressChanged(0, totalBytes)
                        Dim bytesProcessed As Integer = 0
                        Dim readBuffer(65535) As Byte ' 64KB buffer
                        While Bass.BASS_ChannelIsActive(stream.Handle) <> 0
                            Dim bytesRead As Integer = Bass.BASS_ChannelGetData(stream.Handle, readBuffer, 65536)
                            ' Exit Sub leaves at once, but the inner Finally still stops the
                            ' encoder and the outer Finally still frees the stream and deletes the
                            ' temp file.
                            If bytesRead <= 0 Then Exit Sub
                            bytesProcessed += bytesRead
                            If bytesProcessed > totalBytes Then totalBytes = bytesProcessed
                            RaiseEvent EncodeProgressChanged(bytesProcessed, totalBytes)
                        End While
                    End Using
                Finally
                    Bass.BassEnc.BASS_Encode_Stop(encoderPid)
                End Try
            Finally
                ' close
                SyncLock resourceLock : Player.FreeStream(stream) : End SyncLock

                ' delete temp file
                If Not tempUrl.IsEmpty AndAlso Win32.NativeIO.File.Exists(tempUrl) Then StorageManager.DeleteFile(tempUrl, True, True)
            End Try
        End Sub
        ''' <summary>
        ''' Receives the handle returned by BASS_Encode_Start, wrapped in an IntPtr, and returns the
        ''' matching process id.
        ''' </summary>
        <DllImport("kernel32.dll")>
        Private Shared Function GetProcessId(ByVal handle As IntPtr) As Integer
        End Function
        ''' <summary>
        ''' Maps the configured encoding priority onto the encoder process: Highest or AboveNormal
        ''' give AboveNormal, BelowNormal or Lowest give BelowNormal, and Normal leaves it
        ''' unchanged. Exceptions, such as one from a process that has already exited, are swallowed
        ''' so priority never aborts an encode.
        ''' </summary>
        Private Shared Sub SetPriority(ByVal encoderProcess As Process)
            Try
                Select Case MusicBee.Settings.EnvironmentConfiguration.EncodingPriority
                    Case ThreadPriority.Highest, ThreadPriority.AboveNormal
                        encoderProcess.PriorityClass = ProcessPriorityClass.AboveNormal
                    Case ThreadPriority.BelowNormal, ThreadPriority.Lowest
                        encoderProcess.PriorityClass = ProcessPriorityClass.BelowNormal
                End Select
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' WMA-only overload that writes encodeToUrl directly through the library's WMA encoder at
        ''' the profile's sample rate and bitrate. Unlike the other overload, it does not take
        ''' resourceLock, has no channel mixing or lossyWAV pass, and pushes each decoded block to
        ''' the encoder itself.
        ''' </summary>
        Public Shared Sub Encode(ByVal file As MediaFile, ByVal encodingProfile As CustomEncodingProfile, ByVal amplificationLevel As Double, ByVal encodeToUrl As Url)
            ' open
            Dim stream As Player.SoundStream = Player.OpenStream(file, False, True)

            ' check
            If stream.Handle = 0 Then
                Throw New FileDecoderException("Unable to open file")
            End If

            ' Non-WMA profiles throw NotSupportedException carrying the file URL; the stream is
            ' freed first because this check sits outside the Try whose Finally would otherwise
            ' free it.
            If encodingProfile.Codec <> FileCodec.Wma Then Player.FreeStream(stream) : Throw New NotSupportedException(CStr(file.Url))

            Try
                ' apply amplification
                If amplificationLevel <> 1.0 Then
                    Bass.BassFx.Load()
                    Dim volumeEffect As Bass.BassFx.BASS_BFX_VOLUME = New Bass.BassFx.BASS_BFX_VOLUME
                    stream.SoundAmplifierHandle = Bass.BASS_ChannelSetFX(stream.Handle, Bass.BASSFXType.BASS_FX_BFX_VOLUME, Integer.MaxValue)
                    volumeEffect.fVolume = CSng(amplificationLevel)
                    Bass.BASS_FXSetParameters(stream.SoundAmplifierHandle, volumeEffect)
                End If

                ' Read before any mixer replaces the handle, so info.freq and info.chans describe
                ' the source and the mixer keeps the source channel count.
                Dim info As Bass.BASS_CHANNELINFO = Bass.BASS_ChannelGetInfo(stream.Handle)

                Dim encodeFlags As Bass.BassWma.BASSWMAEncode = If(encodingProfile.CodecProfile = FileCodecProfile.WmaProfessional, Bass.BassWma.BASSWMAEncode.BASS_WMA_ENCODE_PRO, Bass.BassWma.BASSWMAEncode.BASS_WMA_ENCODE_STANDARD)
                ' 32-bit sources are flagged as float input; the resampling mixer below always
                ' outputs float, so that path sets the flag too.
                If info.Is32bit Then encodeFlags = encodeFlags Or Bass.BassWma.BASSWMAEncode.BASS_SAMPLE_FLOAT
                If info.freq <> encodingProfile.SampleRate Then
                    ' resample if required by replacing with a mixer
                    Bass.BassMix.Load()
                    ' Used only when rates differ, e.g. a 48000 Hz source with a 44100 Hz profile
                    ' gets a 44100 Hz float mixer with the same channel count, and stream.Handle
                    ' reads from it afterwards.
                    Dim originalHandle As Integer = stream.Handle
                    stream.Handle = Bass.BassMix.BASS_Mixer_StreamCreate(encodingProfile.SampleRate, info.chans, Bass.BASSFlag.BASS_SAMPLE_FLOAT Or Bass.BASSFlag.BASS_STREAM_DECODE)
                    encodeFlags = encodeFlags Or Bass.BassWma.BASSWMAEncode.BASS_SAMPLE_FLOAT
                    Bass.BassMix.BASS_Mixer_StreamAddChannel(stream.Handle, originalHandle, Bass.BASSFlag.BASS_MIXER_NORAMPIN Or Bass.BASSFlag.BASS_STREAM_AUTOFREE)
                End If

                ' A zero handle is reported as FileDecoderException inside the Try, so the stream
                ' is still freed.
                Dim encoder As Integer = Bass.BassWma.BASS_WMA_EncodeOpenFile(encodingProfile.SampleRate, info.chans, encodeFlags, encodingProfile.BitrateValue, CStr(encodeToUrl))
                If encoder = 0 Then
                    Throw New FileDecoderException("Unable to encode")
                End If
                Try
                    ' receive encoder output
                    Dim totalBytes As Integer = CInt(Bass.BASS_ChannelGetLength(stream.Handle, Bass.BASSMode.BASS_POS_BYTES))
                    RaiseEvent EncodeProgressChanged(0, totalBytes)
                    Dim bytesProcessed As Integer = 0
                    Dim readBuffer(65535) As Byte ' 64KB buffer
                    While Bass.BASS_ChannelIsActive(stream.Handle) <> 0
                        Dim bytesRead As Integer = Bass.BASS_ChannelGetData(stream.Handle, readBuffer, 65536)
                        If bytesRead <= 0 Then Exit Sub
                        ' Each block reaches the WMA encoder before progress is raised, so the
                        ' reported count matches the data already handed over.
                        Bass.BassWma.BASS_WMA_EncodeWrite(encoder, readBuffer, bytesRead)
                        bytesProcessed += bytesRead
                        If bytesProcessed > totalBytes Then totalBytes = bytesProcessed
                        RaiseEvent EncodeProgressChanged(bytesProcessed, totalBytes)
                    End While
                Finally
                    ' Runs on Exit Sub or an exception, before the outer Finally frees the stream.
                    Bass.BassWma.BASS_WMA_EncodeClose(encoder)
                End Try
            Finally
                ' close
                Player.FreeStream(stream)
            End Try
        End Sub

        ''' <summary>
        ''' Asks the library which bitrates it supports for each combination of constant or variable
        ''' rate, six sample rates, stereo, and standard or professional codec; combinations for
        ''' which it returns Nothing add no profiles.
        ''' </summary>
        Public Shared Function GetWmaEncodingProfiles() As IList(Of CustomEncodingProfile)
            Dim encodingProfiles As New SortedList(Of String, CustomEncodingProfile)(StringComparer.Ordinal)
            For Each rateType As BitrateType In {BitrateType.Constant, BitrateType.Variable}
                For Each sampleRate As Integer In {16000, 22050, 32000, 44100, 48000, 96000}
                    For Each channelSetting As ChannelMode In {ChannelMode.Stereo}
                        Dim channels As Integer = CByte(channelSetting)
                        For Each codecProfile As FileCodecProfile In {FileCodecProfile.Standard, FileCodecProfile.WmaProfessional}
                            ' Sample rate and channel count are joined as text, e.g. 44100
                            ' followed by the channel count, to form the key's tail.
                            Dim sampleRateInfo As String = sampleRate & channels
                            Dim encodeFlags As Bass.BassWma.BASSWMAEncode
                            If rateType = BitrateType.Constant Then
                                encodeFlags = Bass.BassWma.BASSWMAEncode.BASS_WMA_ENCODE_DEFAULT
                            Else
                                encodeFlags = Bass.BassWma.BASSWMAEncode.BASS_WMA_ENCODE_RATES_VBR
                            End If
                            If codecProfile = FileCodecProfile.WmaProfessional Then
                                encodeFlags = encodeFlags Or Bass.BassWma.BASSWMAEncode.BASS_WMA_ENCODE_PRO
                            Else
                                encodeFlags = encodeFlags Or Bass.BassWma.BASSWMAEncode.BASS_WMA_ENCODE_STANDARD
                            End If
                            Dim bitrates As Integer() = Bass.BassWma.BASS_WMA_EncodeGetRates(sampleRate, channels, encodeFlags)
                            If bitrates IsNot Nothing Then
                                For Each bitrate As Integer In bitrates
                                    Dim key As String
                                    If rateType = BitrateType.Constant Then
                                        ' Ordinal keys sort by codec profile number, then C before
                                        ' V, then a bitrate padded to three digits, then rate and
                                        ' channels. A constant bitrate is divided by 1000, e.g.
                                        ' 128000 becomes "128", while variable values are padded
                                        ' as they come. A repeated key makes Add throw
                                        ' ArgumentException.
                                        key = CInt(codecProfile) & "C" & (bitrate \ 1000).ToString("000") & sampleRateInfo
                                    Else
                                        key = CInt(codecProfile) & "V" & bitrate.ToString("000") & sampleRateInfo
                                    End If
                                    encodingProfiles.Add(key, New CustomEncodingProfile(FileCodec.Wma, codecProfile, FileEncodingCategory.Custom, rateType, bitrate, sampleRate, channelSetting))
                                Next
                            End If
                        Next
                    Next
                Next
            Next
            ' Values come back in key order, so callers get the profiles sorted by the key scheme
            ' above.
            Return encodingProfiles.Values
        End Function
#End Region

    End Class
End Namespace
