' Manages one track's playback through a single shared mixer output stream that feeds the
' configured device output (DirectSound, ASIO, WASAPI, UPnP or a Winamp output plugin). Play works
' out the output format from the settings and the track, rebuilds the mixer and the WASAPI device
' when that format changes, attaches the DSP chain, and adds this track's channel to the mixer.
' Later tracks join the same mixer, which is how gapless and padded transitions work. Pause,
' Resume, Stop and the position and sync helpers act on either the track channel (Handle) or the
' shared mixer (OutputStreamHandle), depending on the output API. The shared fields
' outputSampleRate and outputChannelCount record the format the mixer was built with and are
' compared on each Play.
Imports System.Threading

Namespace Media

Partial Friend Class Player

#Region "SoundStream"

   Partial Public Class SoundStream

#Region "Variables"
      ''' <summary>
      ''' Handle of the mixer stream that every SoundStream shares; zero means no mixer exists and
      ''' the next Play must build one.
      ''' </summary>
      Public Shared OutputStreamHandle As Integer
#End Region

#Region "Fields"
      Public TrackArtistAndTitle As String
      Public Url As MusicBee.Url
      Public Handle As Integer
      ''' <summary>
      ''' IsPluginStream makes SetSync, RemoveSync and the stall-sync helpers do nothing, and stops
      ''' Play from adding an end-of-stream sync.
      ''' </summary>
      Public IsPluginStream, IsVirtualTrackFollowing As Boolean
      Public Length, StartTimeBytePosition As Long
      Public StartTimeMsPosition, SourceBitsPerSample, OutputBitsPerSample, SampleRate, ChannelCount As Integer
      Public IsNextSongTriggerFired, HasPlayStarted As Boolean
      Public PreloadTriggerPos, CrossfadeTriggerPos As Long
      Public PreloadSyncHandle, EndStreamAdjustedSyncHandle, EndStreamSyncHandle As Integer
      ''' <summary>
      ''' wasapiPaused is needed because a paused WASAPI device is simply stopped, so Play can only
      ''' tell a pause from a stop by this flag.
      ''' </summary>
      Private streamInMixer, wasapiPaused, isTakStream As Boolean
      Private silenceRemover As SilenceRemoverDsp

      ''' <summary>
      ''' The sample rate and channel count the current mixer and device were built with; Play
      ''' compares a new track's target format against them to decide whether to rebuild.
      ''' </summary>
      Private Shared outputSampleRate, outputChannelCount As Integer
      Private Shared panHandler As PanDsp
      ''' <summary>
      ''' The WASAPI device that the cached format mappings belong to; when the configured device
      ''' changes, the cache is cleared.
      ''' </summary>
      Private Shared wasapiDeviceNumber As Integer
      Private Shared wasapiInitialised As Boolean
      ''' <summary>
      ''' Cache of requested-to-actual WASAPI formats. It is filled when the device, initialised
      ''' with auto-format, picks a different rate or channel count than the one asked for.
      ''' </summary>
      Private Shared adjustedSampleFormats As New List(Of SampleFormatMapping)
#End Region

#Region "Playback Management"
      ''' <summary>
      ''' Returns whether playback is running. It takes one of three paths: resume a paused output,
      ''' build a new mixer and start the device, or add this track to the existing mixer so it
      ''' follows the current track. rampIn fades the volume up over 333 ms.
      ''' </summary>
      Private Function Play(ByVal rampIn As Boolean) As Boolean
         ' Each API reports pause differently, so the state is read from the device, the ASIO
         ' channel, the WASAPI flag or the player's own state.
         Dim isPaused As Boolean
         Select Case MusicBee.Settings.PlayerSettings.Output.Api
            Case DeviceOutputApi.DirectSound
               isPaused = Bass.BASS_ChannelIsActive(OutputStreamHandle) = Bass.BASSActive.BASS_ACTIVE_PAUSED
            Case DeviceOutputApi.Asio
               isPaused = Bass.BassAsio.BASS_ASIO_ChannelIsActive(False, 0) = Bass.BassAsio.BASSASIOActive.BASS_ASIO_ACTIVE_PAUSED
            Case DeviceOutputApi.Wasapi
               isPaused = wasapiPaused AndAlso Not Bass.BassWasapi.BASS_WASAPI_IsStarted()
            Case DeviceOutputApi.Upnp
               isPaused = Player.PlayState = MusicBee.Media.PlayState.Paused
            Case DeviceOutputApi.WinampPlugin
               isPaused = Player.WinampOutputPlugin.PlayState = MusicBee.Media.PlayState.Paused
            Case Else
               isPaused = False
         End Select
         ' The resume path is used only when the output is paused, the mixer exists and this track
         ' is already in it; otherwise playback is set up from scratch below.
         If isPaused AndAlso OutputStreamHandle <> 0 AndAlso streamInMixer Then
            If MusicBee.Settings.PlayerSettings.Output.Api = DeviceOutputApi.WinampPlugin Then
               Player.WinampOutputPlugin.Pause(False)
               Return True
            End If

            ' DirectSound controls volume on the mixer output, while the other APIs use the track
            ' channel. RampdownVolume makes the same choice, so a pause fade is undone on the same
            ' handle.
            Dim streamHandle As Integer = If(MusicBee.Settings.PlayerSettings.Output.Api = DeviceOutputApi.DirectSound, OutputStreamHandle, Handle)
            Dim volume As Single
            Bass.BASS_ChannelGetAttribute(streamHandle, Bass.BASSAttribute.BASS_ATTRIB_VOL, volume)
            ' AndAlso binds tighter than OrElse, so this fades in whenever the volume was left
            ' below 1 by a pause ramp, or when a ramp was asked for and UPnP is not streaming
            ' continuously.
            If volume < 1 OrElse rampIn AndAlso Not Player.UpnpOutputContinuous Then
               Bass.BASS_ChannelSetAttribute(streamHandle, Bass.BASSAttribute.BASS_ATTRIB_VOL, 0.0F)
               Bass.BASS_ChannelSlideAttribute(streamHandle, Bass.BASSAttribute.BASS_ATTRIB_VOL, If(MusicBee.Settings.PlayerSettings.Output.Api = DeviceOutputApi.DirectSound, 1.0F, Player.autoFadeVolume), 333)
            End If
            Select Case MusicBee.Settings.PlayerSettings.Output.Api
               Case DeviceOutputApi.DirectSound
                  Return Bass.BASS_ChannelPlay(OutputStreamHandle, False)
               Case DeviceOutputApi.Asio
                  Return Player.asioOutputHandler.Pause(False)
               Case DeviceOutputApi.Wasapi
                  wasapiPaused = False
                  Return Bass.BassWasapi.BASS_WASAPI_Start()
               Case DeviceOutputApi.Upnp
                  Return True
               Case Else
                  Return False
            End Select
         End If

         Dim streamChannelCount As Integer
         Dim streamSampleRate As Integer
         ' Gets the format the output should run at; for WASAPI, InitialiseWasapiFormat may then
         ' change it to what the device accepts, because both values are passed by reference.
         Me.GetStreamInformation(streamChannelCount, streamSampleRate)
         If MusicBee.Settings.PlayerSettings.Output.Api = DeviceOutputApi.Wasapi Then
            If MusicBee.Settings.PlayerSettings.Output.SoundDeviceNumber <> wasapiDeviceNumber Then 'don't assume the different sound card would support the same sample rate mappings
               adjustedSampleFormats.Clear()
               wasapiDeviceNumber = MusicBee.Settings.PlayerSettings.Output.SoundDeviceNumber
            End If
            ' This may reinitialise the device and, if the format changed, free the mixer so the
            ' branch below builds a new one.
            Me.InitialiseWasapiFormat(streamSampleRate, streamChannelCount)
         ElseIf OutputStreamHandle <> 0 AndAlso (streamSampleRate <> outputSampleRate OrElse streamChannelCount <> outputChannelCount) Then
            ' Other APIs cannot change format on a live mixer, so a mismatch tears everything down
            ' without releasing an ASIO device; OutputStreamHandle is then zero.
            Me.Stop(False)
         End If

         ' Recorded after the comparisons above, so those comparisons saw the previous mixer's
         ' format.
         outputChannelCount = streamChannelCount
         outputSampleRate = streamSampleRate

         ' Autofree releases the track channel when it ends. Downmix is added only when the track
         ' has more channels than the output, for example 6 into 2.
         Dim mixerstreamFlag As Bass.BASSFlag = Bass.BASSFlag.BASS_MIXER_BUFFER Or Bass.BASSFlag.BASS_MIXER_FILTER Or Bass.BASSFlag.BASS_STREAM_AUTOFREE
         If ChannelCount > outputChannelCount Then
            mixerstreamFlag = mixerstreamFlag Or Bass.BASSFlag.BASS_MIXER_DOWNMIX
         ElseIf ChannelCount < outputChannelCount Then
            mixerstreamFlag = mixerstreamFlag Or Bass.BASSFlag.BASS_FX_FREESOURCE 'this has been optimised in Bass dll library, not making a clone for up-mixing or padding without any other DSPs being used
         End If

         ' No mixer exists yet, so one is created at the output format and wired to DSP, balance
         ' and the device.
         If OutputStreamHandle = 0 Then
            Dim streamFlag As Bass.BASSFlag
            Select Case MusicBee.Settings.PlayerSettings.Output.Api
               Case DeviceOutputApi.DirectSound
                  ' DirectSound plays the mixer directly, and uses float only when 32-bit output
                  ' is chosen; the other APIs pull decoded float or integer data from it.
                  streamFlag = If(Me.OutputBitsPerSample = 32, Bass.BASSFlag.BASS_SAMPLE_FLOAT, Bass.BASSFlag.BASS_DEFAULT)
               Case DeviceOutputApi.Asio, DeviceOutputApi.Wasapi, DeviceOutputApi.Upnp
                  streamFlag = Bass.BASSFlag.BASS_SAMPLE_FLOAT Or Bass.BASSFlag.BASS_STREAM_DECODE
               Case DeviceOutputApi.WinampPlugin
                  streamFlag = Bass.BASSFlag.BASS_STREAM_DECODE
            End Select
            OutputStreamHandle = Bass.BassMix.BASS_Mixer_StreamCreate(outputSampleRate, outputChannelCount, streamFlag Or Bass.BASSFlag.BASS_FX_FREESOURCE)
            Bass.BassWasapi.BASS_WASAPI_SetChannel_Unmanaged(OutputStreamHandle)

            Dim dspStreamHandle As Integer = GetDspStreamHandle()
            ' Blocks until the DSP chain has been loaded, so the loop below sees the full chain.
            DspManager.DspChainLoaded.WaitOne()
            For Each effect As Dsp In DspManager.DspChain
               effect.Reset()
               If effect.Enabled Then effect.AssignToStream(dspStreamHandle, Me.TrackArtistAndTitle, Me.Url)
            Next

            ' Any previous pan DSP belonged to the old mixer, so it is dropped before deciding
            ' again.
            panHandler = Nothing
            If MusicBee.Settings.PlayerSettings.Output.Api = DeviceOutputApi.DirectSound Then
               ' DirectSound has a native pan attribute; the other APIs need a PanDsp, and it is
               ' created only when the balance is off centre.
               Bass.BASS_ChannelSetAttribute(OutputStreamHandle, Bass.BASSAttribute.BASS_ATTRIB_PAN, MusicBee.Settings.PlayerSettings.Dsp.StereoBalance)
            ElseIf MusicBee.Settings.PlayerSettings.Dsp.StereoBalance <> 0 Then
               panHandler = New PanDsp(dspStreamHandle, 0)
               panHandler.SetPan(MusicBee.Settings.PlayerSettings.Dsp.StereoBalance)
            End If

            Me.streamInMixer = Bass.BassMix.BASS_Mixer_StreamAddChannel(OutputStreamHandle, Handle, mixerstreamFlag)
            Select Case MusicBee.Settings.PlayerSettings.Output.Api
               Case DeviceOutputApi.DirectSound
                  ' Upmixing needs an explicit matrix so the track's channels land on the right
                  ' speakers; ASIO uses the configured speaker arrangement.
                  If ChannelCount < outputChannelCount Then
                     SetMixingMatrix(Handle, ChannelCount, outputChannelCount)
                  End If
                  HasPlayStarted = Bass.BASS_ChannelPlay(OutputStreamHandle, False)

               Case DeviceOutputApi.Asio
                  If ChannelCount < outputChannelCount Then
                     SetAsioMixingMatrix(Handle, ChannelCount)
                  End If
                  HasPlayStarted = Player.asioOutputHandler.AssignOutputChannel(OutputStreamHandle)

               Case DeviceOutputApi.Wasapi
                  If ChannelCount < outputChannelCount Then
                     SetMixingMatrix(Handle, ChannelCount, outputChannelCount)
                  End If
                  HasPlayStarted = Bass.BassWasapi.BASS_WASAPI_IsStarted() OrElse Bass.BassWasapi.BASS_WASAPI_Start()

               Case DeviceOutputApi.WinampPlugin
                  HasPlayStarted = Player.WinampOutputPlugin.Play(Me.SampleRate, Me.ChannelCount, Me.SourceBitsPerSample)

               Case DeviceOutputApi.Upnp
                  HasPlayStarted = PluginManager.UpnpOutputPlugin.PlayToRenderingDevice(MusicBee.Url.Empty, OutputStreamHandle)
            End Select

            If Not Me.IsPluginStream Then
               ' A one-time end sync on the mixer calls playPositionCallback with parameter 4 when
               ' the output runs dry; plugin streams do not get it.
               EndStreamSyncHandle = Bass.BASS_ChannelSetSync(OutputStreamHandle, Bass.BASSSync.BASS_SYNC_END Or Bass.BASSSync.BASS_SYNC_MIXTIME Or Bass.BASSSync.BASS_SYNC_ONETIME, 0, playPositionCallback, New IntPtr(4))
            End If

         ElseIf rampIn AndAlso streamInMixer Then
            If MusicBee.Settings.PlayerSettings.Output.Api = DeviceOutputApi.DirectSound Then
               Bass.BASS_ChannelSetAttribute(OutputStreamHandle, Bass.BASSAttribute.BASS_ATTRIB_VOL, 0.0F)
               Bass.BASS_ChannelSlideAttribute(OutputStreamHandle, Bass.BASSAttribute.BASS_ATTRIB_VOL, autoFadeVolume, 333)
               Return Bass.BASS_ChannelPlay(OutputStreamHandle, True)
            End If
            Return False

         Else
            ' The mixer and its DSPs are reused for the next track, so effects are reset and told
            ' about the new track rather than reattached.
            For Each effect As Dsp In DspManager.DspChain
               effect.Reset()
               If effect.Enabled Then effect.AssignTrackTitle(TrackArtistAndTitle, Url)
            Next

            Select Case MusicBee.Settings.PlayerSettings.Output.Api
               Case DeviceOutputApi.DirectSound, DeviceOutputApi.Upnp
                  If Bass.BASS_ChannelIsActive(OutputStreamHandle) <> Bass.BASSActive.BASS_ACTIVE_PLAYING Then 'because if it is playing, it was silence, otherwise we are playing a spurious track 
                     Bass.BASS_ChannelPlay(OutputStreamHandle, True)
                  End If

               ' The ASIO output channel is reattached and unpaused only if the ASIO channel is
               ' not already enabled.
               Case DeviceOutputApi.Asio
                  If Bass.BassAsio.BASS_ASIO_ChannelIsActive(False, 0) <> Bass.BassAsio.BASSASIOActive.BASS_ASIO_ACTIVE_ENABLED Then
                     Player.asioOutputHandler.AssignOutputChannel(OutputStreamHandle)
                     Player.asioOutputHandler.Pause(False)
                  End If

               Case DeviceOutputApi.Wasapi
                  wasapiPaused = False
                  If Not Bass.BassWasapi.BASS_WASAPI_IsStarted Then Bass.BassWasapi.BASS_WASAPI_Start()

               Case DeviceOutputApi.WinampPlugin
                  ' Winamp output continues without reopening if it is already playing; otherwise
                  ' it is started with this track's source format.
                  currentMusicFile = pendingMusicFile
                  If Player.WinampOutputPlugin.PlayState = MusicBee.Media.PlayState.Playing Then
                     Player.WinampOutputPlugin.Reset()
                  Else
                     Player.WinampOutputPlugin.Play(Me.SampleRate, Me.ChannelCount, Me.SourceBitsPerSample)
                  End If
            End Select

            If streamInMixer Then
               HasPlayStarted = True
            Else
               ' With UPnP and a crossfade, the track goes to the UPnP encoder instead of the
               ' mixer, and streamInMixer is set on trust.
               If MusicBee.Settings.PlayerSettings.Output.Api = DeviceOutputApi.Upnp AndAlso MusicBee.Settings.PlayerSettings.Dsp.EffectiveCrossfadePeriod.MilliSeconds > 0 Then
                  streamInMixer = True
                  Sockets_Encoder_AddStream(Handle, mixerstreamFlag)
               Else
                  Dim silenceBufferLength As Long = 0
                  If MusicBee.Settings.PlayerSettings.Dsp.AddSilencePeriod.MilliSeconds > 0 Then
                     ' Converts the gap to a byte offset at the track's format; for example, a
                     ' 2000 ms setting becomes 2.0 seconds of bytes, which delays the track's
                     ' start in the mixer.
                     silenceBufferLength = Bass.BASS_ChannelSeconds2Bytes(Handle, MusicBee.Settings.PlayerSettings.Dsp.AddSilencePeriod.MilliSeconds / 1000)
                  End If
                  ' Without a gap, ramp-in is disabled so the new track starts at full level right
                  ' after the previous one; with a gap, the track is added with a start delay and
                  ' keeps the mixer's default ramp.
                  streamInMixer = Bass.BassMix.BASS_Mixer_StreamAddChannelEx(OutputStreamHandle, Handle, If(silenceBufferLength > 0, mixerstreamFlag, mixerstreamFlag Or Bass.BASSFlag.BASS_MIXER_NORAMPIN), silenceBufferLength, 0)
               End If

               ' If adding to the mixer failed, the method reports that playback did not start.
               HasPlayStarted = streamInMixer
               If ChannelCount < outputChannelCount Then
                  If MusicBee.Settings.PlayerSettings.Output.Api = DeviceOutputApi.Asio Then
                     SetAsioMixingMatrix(Handle, ChannelCount)
                  Else
                     SetMixingMatrix(Handle, ChannelCount, outputChannelCount)
                  End If
               End If

               If Not Me.IsPluginStream Then
                  EndStreamSyncHandle = Bass.BASS_ChannelSetSync(OutputStreamHandle, Bass.BASSSync.BASS_SYNC_END Or Bass.BASSSync.BASS_SYNC_MIXTIME Or Bass.BASSSync.BASS_SYNC_ONETIME, 0, playPositionCallback, New IntPtr(4))
               End If
            End If
         End If

         Return HasPlayStarted
      End Function

      ''' <summary>
      ''' Works out the output format for this track. UPnP continuous streaming fixes both values
      ''' from the plugin. Otherwise, with no crossfade and no resample rate, a 96000 Hz track gives
      ''' 96000. With a crossfade active and no resample rate, the result is 44100, so crossfading
      ''' tracks share one mixer format. The channel count is the ASIO output count, the upmix
      ''' setting, or the track's own count.
      ''' </summary>
      Private Sub GetStreamInformation(ByRef targetChannelCount As Integer, ByRef targetSampleRate As Integer)
         If Player.UpnpOutputContinuous Then
            targetSampleRate = PluginManager.UpnpOutputPlugin.ContinuousStreamingSampleRate
            targetChannelCount = PluginManager.UpnpOutputPlugin.ContinuousStreamingChannelCount
         Else
            If MusicBee.Settings.PlayerSettings.Dsp.EffectiveCrossfadePeriod.MilliSeconds = 0 Then
               targetSampleRate = If(MusicBee.Settings.PlayerSettings.Dsp.ResampleRate = 0, Me.SampleRate, MusicBee.Settings.PlayerSettings.Dsp.ResampleRate)
            Else
               targetSampleRate = If(MusicBee.Settings.PlayerSettings.Dsp.ResampleRate = 0, 44100, MusicBee.Settings.PlayerSettings.Dsp.ResampleRate)
            End If
            If MusicBee.Settings.PlayerSettings.Output.Api = DeviceOutputApi.Asio Then
               targetChannelCount = asioOutputChannelCount
            Else
               targetChannelCount = If(MusicBee.Settings.PlayerSettings.Dsp.UpmixChannelCount = 0, Me.ChannelCount, MusicBee.Settings.PlayerSettings.Dsp.UpmixChannelCount)
            End If
         End If
      End Sub

      ''' <summary>
      ''' True when the pending track would produce the same output format as the current mixer,
      ''' meaning it can be added without rebuilding the output.
      ''' </summary>
      Public Shared Function IsSamePlaybackSettings(ByVal pendingStream As SoundStream) As Boolean
         Dim streamSampleRate, streamChannels As Integer
         pendingStream.GetStreamInformation(streamChannels, streamSampleRate)
         Return streamChannels = outputChannelCount AndAlso streamSampleRate = outputSampleRate
      End Function

      ''' <summary>
      ''' Chooses the WASAPI format and (re)initialises the device in exclusive mode when needed.
      ''' The requested rate and channel count may be changed in place to what the device actually
      ''' runs at.
      ''' </summary>
      Private Sub InitialiseWasapiFormat(ByRef requestedSampleRate As Integer, ByRef requestedChannelCount As Integer)
         Dim originalSampleRate As Integer = requestedSampleRate
         Dim originalChannelCount As Integer = requestedChannelCount
         Dim mappingFound As Boolean = False
         ' Searched newest first, so the latest mapping recorded for a source format wins.
         For index As Integer = adjustedSampleFormats.Count - 1 To 0 Step -1
            If adjustedSampleFormats(index).Source.Equals(requestedSampleRate, requestedChannelCount) Then
               mappingFound = True
               Dim targetFormat As SampleFormat = adjustedSampleFormats(index).Target
               requestedSampleRate = targetFormat.SampleRate
               requestedChannelCount = targetFormat.ChannelCount
               Exit For
            End If
         Next
         'if the format check fails
         '   then try padding it with a silence channel to bypass the checkformat query issue (stereo sound is shown by checkformat not being supported)
         If Not mappingFound Then
            ' When the device reports the format as unknown and the channel count is odd, one
            ' silent channel is padded on, so mono becomes 2 and 5 becomes 6.
            If Bass.BassWasapi.BASS_WASAPI_CheckFormat(MusicBee.Settings.PlayerSettings.Output.SoundDeviceNumber, requestedSampleRate, requestedChannelCount, Bass.BassWasapi.BASSWASAPIInit.BASS_WASAPI_EXCLUSIVE) = Bass.BassWasapi.BASSWASAPIFormat.BASS_WASAPI_FORMAT_UNKNOWN AndAlso requestedChannelCount Mod 2 = 1 Then
               requestedChannelCount += 1
            End If
         End If

         ' The device is rebuilt when the format differs from the current output or it has never
         ' been set up; an unchanged format reuses the running device.
         If requestedSampleRate <> outputSampleRate OrElse requestedChannelCount <> outputChannelCount OrElse Not wasapiInitialised Then
            If wasapiInitialised Then
               Bass.BassWasapi.BASS_WASAPI_Free()
               wasapiInitialised = False
            End If

            Dim flags As Bass.BassWasapi.BASSWASAPIInit = Bass.BassWasapi.BASSWASAPIInit.BASS_WASAPI_EXCLUSIVE Or Bass.BassWasapi.BASSWASAPIInit.BASS_WASAPI_AUTOFORMAT
            ' The bit depth setting adds an extra init flag for 16 or 24 bits; any other setting
            ' leaves the flags alone.
            Select Case MusicBee.Settings.PlayerSettings.Output.WasapiBitFormat
               Case BitFormat.Bits16
                  flags = flags Or CType(&H20000, Bass.BassWasapi.BASSWASAPIInit)
               Case BitFormat.Bits24
                  flags = flags Or CType(&H30000, Bass.BassWasapi.BASSWASAPIInit)
            End Select

            Dim bufferBufferSeconds, bufferPeriodSeconds As Single
            ' Higher rates or more channels get shorter buffers and periods: stereo at 48000 or
            ' less uses 0.5 s and 0.05 s, up to 4 channels uses 0.3 s and 0.02 s, and more than 4
            ' uses 0.2 s and 0.01 s.
            If requestedSampleRate <= 48000 AndAlso requestedChannelCount <= 2 Then
               bufferPeriodSeconds = 0.05
               bufferBufferSeconds = 0.5
            Else
               If requestedChannelCount <= 4 Then
                  bufferPeriodSeconds = 0.02
                  bufferBufferSeconds = 0.3
               Else
                  bufferPeriodSeconds = 0.01
                  bufferBufferSeconds = 0.2
               End If
            End If

            If MusicBee.Settings.PlayerSettings.Output.WasapiEventMode Then
               ' In event mode a zero or negative setting divides the default buffer by 6 (0.5 s
               ' becomes about 0.083 s); otherwise the setting is in milliseconds, so 100 gives
               ' 0.1 s.
               If MusicBee.Settings.PlayerSettings.Output.WasapiEventModeBuffer <= 0 Then
                  bufferBufferSeconds /= 6
               Else
                  bufferBufferSeconds = MusicBee.Settings.PlayerSettings.Output.WasapiEventModeBuffer / 1000.0F
               End If
               flags = flags Or Bass.BassWasapi.BASSWASAPIInit.BASS_WASAPI_EVENT
            End If

            ' Runs at most twice. A first failure with BASS_ERROR_ALREADY frees the device and
            ' retries once; every other failure, or a second one, throws.
            For index As Integer = 1 To 2
               If Not Bass.BassWasapi.BASS_WASAPI_Init_Unmanaged(MusicBee.Settings.PlayerSettings.Output.SoundDeviceNumber, requestedSampleRate, requestedChannelCount, CInt(flags), bufferBufferSeconds, bufferPeriodSeconds) Then
                  ' Zeroing the recorded format on failure makes the next Play see a mismatch and
                  ' try again, rather than assume the old format is live.
                  outputChannelCount = 0
                  outputSampleRate = 0
                  Select Case Bass.BASS_ErrorGetCode()
                     Case Bass.BASSError.BASS_ERROR_ALREADY
                        If index <> 2 AndAlso Bass.BassWasapi.BASS_WASAPI_Free() Then
                           Continue For
                        End If
                        Throw New PlayerException("Unable to initialise the output device")
                     Case Bass.BASSError.BASS_ERROR_BUSY
                        Throw New PlayerException("The output device is already in use. Try using the DirectSound player preference if the output device needs to be shared")
                     Case Else
                        Throw New PlayerException("Unable to initialise the output device")
                  End Select
               End If
               wasapiInitialised = True
               Dim wasapiInfo As Bass.BassWasapi.BASS_WASAPI_INFO = Bass.BassWasapi.BASS_WASAPI_GetInfo()
               ' Auto-format lets the device pick a nearby format. When it differs from what was
               ' first asked for, the choice is cached for next time and returned to the caller.
               If Not mappingFound AndAlso (wasapiInfo.freq <> originalSampleRate OrElse wasapiInfo.chans <> originalChannelCount) Then
                  adjustedSampleFormats.Add(New SampleFormatMapping(originalSampleRate, originalChannelCount, wasapiInfo.freq, wasapiInfo.chans))
                  requestedSampleRate = wasapiInfo.freq
                  requestedChannelCount = wasapiInfo.chans
               End If
               Exit For
            Next

            ' A running mixer at the old format can't feed the new device format, so it is freed;
            ' Play then sees a zero handle and builds a matching one.
            If OutputStreamHandle <> 0 Then
               If requestedSampleRate <> outputSampleRate OrElse requestedChannelCount <> outputChannelCount Then
                  CloseOutputStreamClone()
                  Bass.BASS_ChannelStop(OutputStreamHandle)
                  Bass.BASS_StreamFree(OutputStreamHandle)
                  OutputStreamHandle = 0
               End If
            End If
         End If
      End Sub

      ''' <summary>
      ''' Blocks the calling thread for about ms milliseconds, lowering the volume on the same
      ''' handle Play fades in on, and stops early if setting the attribute fails.
      ''' </summary>
      Private Sub RampdownVolume(ByVal ms As Integer)
         'This is designed to provide a logarithmic rampdown of the volume and ends up sounding pretty good at 400ms
         Dim rampTicks As Long = ms * 10000L
         Dim streamHandle As Integer = If(MusicBee.Settings.PlayerSettings.Output.Api = DeviceOutputApi.DirectSound, OutputStreamHandle, Handle)

         Dim initialVolume As Single
         If Bass.BASS_ChannelGetAttribute(streamHandle, Bass.BASSAttribute.BASS_ATTRIB_VOL, initialVolume) Then
            Dim originalTime As Long = DateTime.UtcNow.Ticks
            Dim endTime As Long = originalTime + rampTicks
            ' The divisor is stretched by 20 ms after the end time is fixed, so the log curve
            ' never quite reaches its zero point before the loop stops.
            rampTicks += 200000
            Dim ln100 As Double = Math.Log(100)
            While True
               Dim localTime As Long = DateTime.UtcNow.Ticks
               ' Volume factor is (ln100 - ln(elapsed+5ms)*100/rampTicks) / ln100. For 400 ms the
               ' divisor is 4,200,000, giving about 0.96 of the start volume at first and about
               ' 0.008 by the end; the volume is left there for Play to fade back in.
               If localTime > endTime OrElse Not Bass.BASS_ChannelSetAttribute(streamHandle, Bass.BASSAttribute.BASS_ATTRIB_VOL, CSng(initialVolume * (ln100 - Math.Log(CDbl((localTime + 50000 - originalTime) * 100) / rampTicks)) / ln100)) Then Exit While
               Thread.Sleep(10)
            End While
         End If
      End Sub

      ''' <summary>
      ''' rampDown fades for 400 ms before pausing. allStreams also pauses the track channel under
      ''' DirectSound. Any exception is swallowed, so a pause never throws.
      ''' </summary>
      Public Sub Pause(ByVal rampDown As Boolean, ByVal allStreams As Boolean)
         Try
            If MusicBee.Settings.PlayerSettings.Output.Api = DeviceOutputApi.WinampPlugin Then
               Player.WinampOutputPlugin.Pause(True)
            Else
               If rampDown Then
                  Me.RampdownVolume(400)
               End If

               Select Case MusicBee.Settings.PlayerSettings.Output.Api
                  Case DeviceOutputApi.DirectSound
                     If allStreams Then
                        Bass.BASS_ChannelPause(Handle)
                     End If
                     ' DirectSound pauses the mixer itself; the other APIs stop the device and
                     ' leave the mixer alone.
                     Bass.BASS_ChannelPause(OutputStreamHandle)
                  Case DeviceOutputApi.Asio
                     If asioOutputHandler Is Nothing Then Exit Sub
                     asioOutputHandler.Pause(True)
                  Case DeviceOutputApi.Wasapi
                     wasapiPaused = True
                     ' The flag is set before the stop so that Play treats the stopped device as
                     ' paused.
                     Bass.BassWasapi.BASS_WASAPI_Stop(True)
               End Select
            End If
         Catch
         End Try
      End Sub

      ''' <summary>
      ''' Under DirectSound, allStreams restarts the track channel that Pause paused, then Play
      ''' takes its paused path with a fade-in.
      ''' </summary>
      Public Function [Resume](ByVal allStreams As Boolean) As Boolean
         If allStreams AndAlso MusicBee.Settings.PlayerSettings.Output.Api = DeviceOutputApi.DirectSound Then
            Bass.BASS_ChannelPlay(Me.Handle, False)
         End If
         Return Play(True)
      End Function

      ''' <summary>
      ''' Detaches and releases the output, then frees the shared mixer so the next Play rebuilds
      ''' it. releaseDevice only matters for ASIO; WASAPI is always freed.
      ''' </summary>
      Public Sub [Stop](ByVal releaseDevice As Boolean)
         Select Case MusicBee.Settings.PlayerSettings.Output.Api
            Case DeviceOutputApi.Asio
               If Not Player.asioOutputHandler Is Nothing Then
                  Player.asioOutputHandler.AssignOutputChannel(0)
                  If releaseDevice Then
                     Player.asioOutputHandler.Stop()
                  End If
               End If

            Case DeviceOutputApi.Wasapi
               If wasapiInitialised Then
                  Bass.BassWasapi.BASS_WASAPI_Free()
                  wasapiInitialised = False
               End If

            Case DeviceOutputApi.WinampPlugin
               Player.WinampOutputPlugin.Stop(False)
         End Select

         If OutputStreamHandle <> 0 Then
            If MusicBee.Settings.PlayerSettings.Output.Api <> DeviceOutputApi.Upnp Then
               ' UPnP never attaches DSPs to the mixer stream here, so there is nothing to remove
               ' for it.
               For Each effect As Dsp In DspManager.DspChain
                  effect.Reset()
                  If effect.Enabled Then effect.RemoveFromStream()
               Next
            End If
            Bass.BASS_ChannelStop(OutputStreamHandle)
            Bass.BASS_StreamFree(OutputStreamHandle)
            OutputStreamHandle = 0
            ' The clone is closed after the mixer is freed.
            CloseOutputStreamClone()
         End If
      End Sub

      ''' <summary>
      ''' Takes over another stream's title and timing data, resets the trigger flags and reinstalls
      ''' the preload and end syncs at the new positions, then closes the other stream.
      ''' </summary>
      Public Sub Replace(ByVal stream As SoundStream)
         Me.IsVirtualTrackFollowing = False
         Me.IsNextSongTriggerFired = False
         Me.TrackArtistAndTitle = stream.TrackArtistAndTitle
         Me.PreloadTriggerPos = stream.PreloadTriggerPos
         Me.CrossfadeTriggerPos = stream.CrossfadeTriggerPos
         Me.StartTimeBytePosition = stream.StartTimeBytePosition
         Me.StartTimeMsPosition = stream.StartTimeMsPosition
         Me.Length = stream.Length

         ' Old syncs are removed before new ones are added so that stale positions don't fire
         ' playPositionCallback.
         If Me.PreloadSyncHandle <> 0 Then
            Me.RemoveSync(Me.PreloadSyncHandle) 'remove existing sync handlers
         End If
         If Me.EndStreamAdjustedSyncHandle <> 0 Then
            Me.RemoveSync(Me.EndStreamAdjustedSyncHandle)
         End If
         ' Parameter 1 marks the preload trigger and 7 the adjusted end; the end sync sits one
         ' byte before Length so it fires while the last data is still being played.
         Me.PreloadSyncHandle = Me.SetSync(Bass.BASSSync.BASS_SYNC_POS, Me.PreloadTriggerPos, playPositionCallback, New IntPtr(1))
         Me.EndStreamAdjustedSyncHandle = Me.SetSync(Bass.BASSSync.BASS_SYNC_POS, Me.Length - 1, playPositionCallback, New IntPtr(7))

         stream.Close(0)
      End Sub
#End Region

#Region "Get Information from Stream"
      ''' <summary>
      ''' Reads stereo peak levels over a 0.02 s window from the mixer's buffered data for this
      ''' track; under UPnP or with no handle the array is left untouched.
      ''' </summary>
      Public Sub GetChannelPeakData(ByVal peak As Single())
         If Me.Handle <> 0 AndAlso MusicBee.Settings.PlayerSettings.Output.Api <> DeviceOutputApi.Upnp Then
            Bass.BassMix.BASS_Mixer_ChannelGetLevelEx(Handle, peak, 0.02F, Bass.BASSData.BASS_LEVEL_STEREO)
         End If
      End Sub

      ''' <summary>
      ''' Same as the peak reader, but RMS over the given period; for example, 50 ms becomes 0.05 s.
      ''' </summary>
      Public Sub GetChannelRmsData(ByVal rms As Single(), ByVal period As Duration)
         If Me.Handle <> 0 AndAlso MusicBee.Settings.PlayerSettings.Output.Api <> DeviceOutputApi.Upnp Then
            Bass.BassMix.BASS_Mixer_ChannelGetLevelEx(Handle, rms, period.MilliSeconds / 1000.0F, Bass.BASSData.BASS_LEVEL_STEREO Or Bass.BASSData.BASS_LEVEL_RMS)
         End If
      End Sub

      ''' <summary>
      ''' Returns 0 without touching the array when there is no handle, under UPnP, or when the
      ''' track isn't actively playing, so callers treat 0 as no data.
      ''' </summary>
      Public Function GetChannelFftData(ByVal rawFftData As Single(), ByVal flag As Bass.BASSData) As Integer
         Return If(Me.Handle = 0 OrElse MusicBee.Settings.PlayerSettings.Output.Api = DeviceOutputApi.Upnp OrElse Bass.BASS_ChannelIsActive(Me.Handle) <> Bass.BASSActive.BASS_ACTIVE_PLAYING, 0,
                  Bass.BassMix.BASS_Mixer_ChannelGetData(Me.Handle, rawFftData, CInt(flag)))
      End Function
#End Region

#Region "Get/Set Position"
      ''' <summary>
      ''' Returns the byte position. TAK files use their own reader, and a silence remover reports
      ''' its own adjusted position; otherwise the channel position is used. A zero handle gives 0.
      ''' </summary>
      Public Function GetPosition() As Long
         Return If(Me.Handle = 0, 0,
                  If(Not isTakStream,
                     If(silenceRemover IsNot Nothing, silenceRemover.GetPosition(),
                        Bass.BASS_ChannelGetPosition(Me.Handle)),
                     Player.TakFile.GetPosition(Me.Handle)))
      End Function

      ''' <summary>
      ''' With flush under DirectSound, the mixer is stopped first so buffered audio at the old
      ''' position is discarded, and Play(True) restarts it with a fade if asked; otherwise it is a
      ''' plain seek.
      ''' </summary>
      Public Sub SetPosition(ByVal value As Long, ByVal flush As Boolean, ByVal [resume] As Boolean)
         If flush AndAlso OutputStreamHandle <> 0 AndAlso MusicBee.Settings.PlayerSettings.Output.Api = DeviceOutputApi.DirectSound Then
            Bass.BASS_ChannelStop(OutputStreamHandle)
            SetPosition(value)
            If [resume] Then Play(True)
         Else
            SetPosition(value)
         End If
      End Sub

      ''' <summary>
      ''' Same as the byte overload, but the seconds are first converted to bytes at the track
      ''' channel's format.
      ''' </summary>
      Public Sub SetPosition(ByVal value As Double, ByVal flush As Boolean, ByVal [resume] As Boolean)
         Dim pos As Long = Bass.BASS_ChannelSeconds2Bytes(Me.Handle, value)
         If flush AndAlso OutputStreamHandle <> 0 AndAlso MusicBee.Settings.PlayerSettings.Output.Api = DeviceOutputApi.DirectSound Then
            Bass.BASS_ChannelStop(OutputStreamHandle)
            SetPosition(pos)
            If [resume] Then Play(True)
         Else
            SetPosition(pos)
         End If
      End Sub
      ''' <summary>
      ''' Routes the seek in the same order as GetPosition, so a position read back matches the one
      ''' set.
      ''' </summary>
      Private Sub SetPosition(ByVal position As Long)
         If Not isTakStream Then
            If silenceRemover IsNot Nothing Then
               silenceRemover.SetPosition(position)
            Else
               Bass.BASS_ChannelSetPosition(Me.Handle, position)
            End If
         Else
            Player.TakFile.SetPosition(Me.Handle, position)
         End If
      End Sub

      ''' <summary>
      ''' Free syncs go on Handle and all other types on SourceStreamHandle; plugin streams get 0,
      ''' which RemoveSync and Replace treat as no sync.
      ''' </summary>
      Public Function SetSync(ByVal type As Bass.BASSSync, ByVal param As Long, ByVal proc As Bass.SYNCPROC, ByVal callerParameters As IntPtr) As Integer
         Return If(Me.IsPluginStream, 0, Bass.BASS_ChannelSetSync(If(type = Bass.BASSSync.BASS_SYNC_FREE, Me.Handle, Me.SourceStreamHandle), type, param, proc, callerParameters))
      End Function

      Public Sub RemoveSync(ByVal syncHandle As Integer)
         If Not Me.IsPluginStream Then
            Bass.BASS_ChannelRemoveSync(Me.SourceStreamHandle, syncHandle)
         End If
      End Sub

      Public Function SetStallSync(ByVal proc As Bass.SYNCPROC, ByVal callerParameters As IntPtr) As Integer
         Return If(Me.IsPluginStream, 0, Bass.BassMix.BASS_Mixer_ChannelSetSync(Me.SourceStreamHandle, Bass.BASSSync.BASS_SYNC_STALL, 0, proc, callerParameters))
      End Function

      Public Sub RemoveStallSync(ByVal syncHandle As Integer)
         If Not Me.IsPluginStream Then
            Bass.BassMix.BASS_Mixer_ChannelRemoveSync(Me.SourceStreamHandle, syncHandle)
         End If
      End Sub

      ''' <summary>
      ''' The adjusted end sync lives on the source stream and the end sync on the shared mixer, so
      ''' each is removed from its own channel and its handle is zeroed.
      ''' </summary>
      Public Sub RemoveEndOfStreamSync()
         If Me.EndStreamAdjustedSyncHandle <> 0 Then
            Bass.BASS_ChannelRemoveSync(Me.SourceStreamHandle, Me.EndStreamAdjustedSyncHandle)
            Me.EndStreamAdjustedSyncHandle = 0
         End If
         If Me.EndStreamSyncHandle <> 0 Then
            Bass.BASS_ChannelRemoveSync(OutputStreamHandle, Me.EndStreamSyncHandle)
            Me.EndStreamSyncHandle = 0
         End If
      End Sub

      ''' <summary>
      ''' Attributes and slides act on SourceStreamHandle, not on the mixer or Handle.
      ''' </summary>
      Public Sub SetAttribute(ByVal attrib As Bass.BASSAttribute, ByVal value As Single)
         Bass.BASS_ChannelSetAttribute(SourceStreamHandle, attrib, value)
      End Sub

      Public Function SetSlide(ByVal attrib As Bass.BASSAttribute, ByVal value As Single, ByVal time As Integer) As Boolean
         Return Bass.BASS_ChannelSlideAttribute(SourceStreamHandle, attrib, value, time)
      End Function

      ''' <summary>
      ''' DirectSound sets the pan attribute on the mixer to value. The other APIs use the stored
      ''' balance setting: they create a PanDsp on the mixer when it is first needed and stop and
      ''' drop it when the balance is zero.
      ''' </summary>
      Public Shared Sub SetStereoBalance(ByVal streamHandle As Integer, ByVal value As Single)
         If MusicBee.Settings.PlayerSettings.Output.Api = DeviceOutputApi.DirectSound Then
            Bass.BASS_ChannelSetAttribute(OutputStreamHandle, Bass.BASSAttribute.BASS_ATTRIB_PAN, value)
         Else
            If MusicBee.Settings.PlayerSettings.Dsp.StereoBalance <> 0 Then
               If panHandler Is Nothing Then
                  panHandler = New PanDsp(OutputStreamHandle, 0)
               End If
               panHandler.SetPan(MusicBee.Settings.PlayerSettings.Dsp.StereoBalance)
            ElseIf panHandler IsNot Nothing Then
               panHandler.Stop()
               panHandler = Nothing
            End If
         End If
      End Sub

      ''' <summary>
      ''' The conversions use the track channel's format, so byte values only make sense for this
      ''' stream.
      ''' </summary>
      Public Function BytesToSeconds(ByVal pos As Long) As Double
         Return Bass.BASS_ChannelBytes2Seconds(Me.Handle, pos)
      End Function

      Public Function SecondsToBytes(ByVal pos As Double) As Long
         Return Bass.BASS_ChannelSeconds2Bytes(Me.Handle, pos)
      End Function

      ''' <summary>
      ''' ASIO maps to its fixed output channel count using the configured speaker arrangement
      ''' rather than a default order.
      ''' </summary>
      Private Shared Sub SetAsioMixingMatrix(ByVal streamHandle As Integer, ByVal inputChannelCount As Integer)
         SetMixingMatrix(streamHandle, inputChannelCount, asioOutputChannelCount, MusicBee.Settings.PlayerSettings.Output.SpeakerArrangement)
      End Sub
      Private Shared Sub SetMixingMatrix(ByVal streamHandle As Integer, ByVal inputChannelCount As Integer, ByVal outputChannelCount As Integer)
         ' Speakers are numbered from 1 in order, so 6 outputs give locations 1 to 6, one for each
         ' output channel index.
         Dim speakerLocations As SpeakerLocation() = New SpeakerLocation(outputChannelCount - 1) {}
         For index As Integer = 0 To outputChannelCount - 1
            speakerLocations(index) = CType(index + 1, SpeakerLocation)
         Next
         SetMixingMatrix(streamHandle, inputChannelCount, outputChannelCount, speakerLocations)
      End Sub
#End Region

   End Class

#End Region

End Class
End Namespace
