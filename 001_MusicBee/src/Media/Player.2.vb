' Drives audio playback through the BASS library: the shared constructor wires timers and native
' sync callbacks, Initialise loads BASS, resolves the output API and device from PlayerSettings
' and applies global stream and network settings, and Dispose tears down only what the active
' output API created. The position and time properties turn the last sampled byte position of
' currentStream into milliseconds, and they decide when a play counts. Volume, mute, auto fade and
' FFT capture each keep a shared field in step with the BASS global or per-channel volume and with
' ASIO, WASAPI or the Winamp output plugin. Initialise must run before anything else touches BASS,
' and it reports failure through InitialisationException instead of throwing.
Imports System.Runtime.InteropServices
Imports MusicBee.Utilities.SafeInterop
Imports System.Drawing.Imaging
Imports System.Threading
Imports MusicBee.Media.Asio
Imports MusicBee.Media.Wasapi
Imports MusicBee.Api
Imports MusicBee.Api.Plugins
Imports MusicBee.Net
Imports MusicBee.Settings
Imports MusicBee.Controls
Imports MusicBee.Library
Imports MusicBee.Utilities
Imports MusicBee.Definitions.Messages

Namespace Media
Partial Friend Class Player

    ''' <summary>
    ''' Keeping the three SYNCPROC delegates in shared fields stops them being collected while BASS
    ''' still holds native pointers to them. The timers are created disabled (-1, -1) and are
    ''' started later with Change. The user agent is placed once in unmanaged ANSI memory because
    ''' BASS_SetConfigPtr later takes only its pointer.
    ''' </summary>
    Shared Sub New()
        httpUserAgent = Marshal.StringToHGlobalAnsi("WinampMPEG/2.7")
        playPositionTimer = New Threading.Timer(AddressOf playPositionTimer_Tick, Nothing, -1, -1)
        metadataChangedTimer = New Threading.Timer(AddressOf metadataChangedTimer_Tick, Nothing, -1, -1)
        CaptureFftData = PanelConfiguration.MainPlayer.ShowVisualiser
        PlayState = MusicBee.Media.PlayState.Stopped
        httpSession.Timeout = CType(10000, Duration)
        streamEventCallback = New Bass.SYNCPROC(AddressOf ExecuteStreamEventTrigger)
        playPositionCallback = New Bass.SYNCPROC(AddressOf ExecutePlayPositionTrigger)
        streamFreeCallback = New Bass.SYNCPROC(AddressOf ExecuteStreamFreeTrigger)
        SupportedPlaylistExtensions = New String() {".asx", ".m3u", ".pls", ".wpl", ".xspf"}
    End Sub

    ''' <summary>
    ''' Each failure path sets InitialisationException and returns with IsInitialised still False.
    ''' The device is resolved before BASS_Init so that the chosen number can be passed to it.
    ''' </summary>
    Public Shared Sub Initialise(ByVal hWnd As IntPtr)
        parentWindowHandle = hWnd

        If Not Bass.Load() Then
            InitialisationException = New PlayerException("Unable to load bass.dll")
            Return
        End If

        ' On Vista and later this makes BASS output follow the system default device when that
        ' device changes.
        If EnvironmentSettings.OsVersion >= WindowsVersion.Vista Then Bass.BASS_SetConfig(Bass.BASSConfig.BASS_CONFIG_DEV_DEFAULT, True)
        Dim directSoundDevices = GetDirectSoundDevices()
        If PlayerSettings.Output.Api = DeviceOutputApi.DirectSound Then
            ' DirectSound relies on one BASS update thread with a 90 ms period. The other APIs
            ' pull data themselves, so automatic updating is switched off with period 0 and no
            ' threads.
            Bass.BASS_SetConfig(Bass.BASSConfig.BASS_CONFIG_UPDATETHREADS, 1)
            Bass.BASS_SetConfig(Bass.BASSConfig.BASS_CONFIG_UPDATEPERIOD, 90)
        Else
            Bass.BASS_SetConfig(Bass.BASSConfig.BASS_CONFIG_UPDATEPERIOD, 0)
            Bass.BASS_SetConfig(Bass.BASSConfig.BASS_CONFIG_UPDATETHREADS, 0)
        End If

        Select Case PlayerSettings.Output.Api
            Case DeviceOutputApi.DirectSound : ActiveOutputDevices = New List(Of OutputDevice)(directSoundDevices)
            Case DeviceOutputApi.Asio : ActiveOutputDevices = GetAsioOutputDevices()
            Case DeviceOutputApi.Wasapi : ActiveOutputDevices = GetWasapiOutputDevices()
            Case DeviceOutputApi.WinampPlugin, DeviceOutputApi.Upnp : ActiveOutputDevices = New List(Of OutputDevice)()
        End Select
        ' When the selected API yields no devices, which is always the case for WinampPlugin and
        ' Upnp, the prior API and device list fall back to DirectSound.
        If ActiveOutputDevices.Count = 0 Then
            PriorOutputApi = DeviceOutputApi.DirectSound
            PriorActiveDevices = directSoundDevices
        Else
            PriorOutputApi = PlayerSettings.Output.Api
            PriorActiveDevices = ActiveOutputDevices
        End If

        Dim foundPrior = False
        ' A saved name takes priority over a saved number. A case-insensitive name match refreshes
        ' the stored number. For example, if the saved name now belongs to device 3,
        ' SoundDeviceNumber becomes 3. Without a name, a non-negative number that matches a device
        ' refreshes the stored name instead.
        If Not String.IsNullOrEmpty(PlayerSettings.Output.SoundDeviceName) Then
            For i = 0 To ActiveOutputDevices.Count - 1
                If String.Compare(ActiveOutputDevices(i).Name, PlayerSettings.Output.SoundDeviceName, StringComparison.OrdinalIgnoreCase) = 0 Then
                    foundPrior = True
                    PlayerSettings.Output.SoundDeviceNumber = ActiveOutputDevices(i).DeviceNumber
                    Exit For
                End If
            Next
        ElseIf PlayerSettings.Output.SoundDeviceNumber >= 0 Then
            For i = 0 To ActiveOutputDevices.Count - 1
                If ActiveOutputDevices(i).DeviceNumber = PlayerSettings.Output.SoundDeviceNumber Then
                    foundPrior = True
                    PlayerSettings.Output.SoundDeviceName = ActiveOutputDevices(i).Name
                    Exit For
                End If
            Next
        End If

        ' With no match, the settings reset to the default device: -1 (the BASS default), or 0
        ' (the first device) under ASIO.
        If Not foundPrior Then
            PlayerSettings.Output.SoundDeviceName = Nothing
            PlayerSettings.Output.SoundDeviceNumber = If(PlayerSettings.Output.Api = DeviceOutputApi.Asio, 0, -1)
        End If
        ' Non-DirectSound APIs initialise BASS on device 0 at 48000 Hz, because their output goes
        ' through their own path. DirectSound uses the resolved number, and if that fails it
        ' retries once with -1. On success the saved device is cleared.
        If Not Bass.BASS_Init(If(PlayerSettings.Output.Api <> DeviceOutputApi.DirectSound, 0, PlayerSettings.Output.SoundDeviceNumber), 48000, Bass.BASSInit.BASS_DEVICE_DEFAULT, hWnd, IntPtr.Zero) Then
            If PlayerSettings.Output.Api <> DeviceOutputApi.DirectSound OrElse Not Bass.BASS_Init(-1, 48000, Bass.BASSInit.BASS_DEVICE_DEFAULT, hWnd, IntPtr.Zero) Then
                InitialisationException = New PlayerException("No soundcard detected")
                Return
            Else
                PlayerSettings.Output.SoundDeviceNumber = -1
                PlayerSettings.Output.SoundDeviceName = Nothing
            End If
        End If

        ' ASIO needs its own device initialisation on top of BASS_Init. If that fails, the method
        ' returns before IsInitialised is set.
        If PlayerSettings.Output.Api = DeviceOutputApi.Asio AndAlso Not InitialiseAsioDevice(PlayerSettings.Output.SoundDeviceNumber) Then
            InitialisationException = New PlayerException(initialiseDeviceFailMessage)
            Return
        End If
        ' IsInitialised becomes True before the rest of the setup. A Winamp plugin load failure
        ' further down therefore still leaves the player initialised.
        IsInitialised = True

        DspManager.Initialise(hWnd)
        If ConnectionManager.UseProxy Then SetProxy(ConnectionManager.Proxy)

        ' These are global network and mixing defaults, in BASS units: buffer and timeout in
        ' milliseconds, prebuffer as a percentage, and resampling quality level 4.
        Bass.BASS_SetConfig(Bass.BASSConfig.BASS_CONFIG_NET_BUFFER, 10000)
        Bass.BASS_SetConfig(Bass.BASSConfig.BASS_CONFIG_FLOATDSP, True)
        Bass.BASS_SetConfig(Bass.BASSConfig.BASS_CONFIG_SRC, 4)
        Bass.BASS_SetConfig(Bass.BASSConfig.BASS_CONFIG_NET_PREBUF, 60)
        Bass.BASS_SetConfig(Bass.BASSConfig.BASS_CONFIG_NET_TIMEOUT, 20000)
        Bass.BASS_SetConfigPtr(Bass.BASSConfig.BASS_CONFIG_NET_AGENT, httpUserAgent)

        Bass.BASS_SetConfig(Bass.BASSConfig.BASS_CONFIG_MIXER_BUFFER, 1)
        Bass.BASS_SetConfig(Bass.BASSConfig.BASS_CONFIG_NET_PLAYLIST, 1)
        Bass.BASS_SetConfig(Bass.BASSConfig.BASS_CONFIG_CD_SKIPERROR, True)
        Bass.BASS_SetConfig(Bass.BASSConfig.BASS_CONFIG_VERIFY, 100000)

        ' The volume curve is set before Volume is assigned, because the Volume setter reads its
        ' result back from BASS_CONFIG_GVOL_STREAM.
        Bass.BASS_SetConfig(Bass.BASSConfig.BASS_CONFIG_CURVE_VOL, PlayerSettings.LogarithmicVolume)
        Volume = PlayerSettings.Volume

        Bass.BASS_PluginLoad("basscd.dll")

        currentEqualiser = EqualiserManager.NoSettings10
        ' If the plugin fails to load, the API is marked Undefined and the player switches to
        ' DirectSound on the default device (-1), returning early. On success, the parent window
        ' is brought back to the foreground.
        If PlayerSettings.Output.Api = DeviceOutputApi.WinampPlugin Then
            If Not WinampOutputPlugin.LoadPlugin Then
                PlayerSettings.Output.Api = DeviceOutputApi.Undefined
                SetSoundDevice(DeviceOutputApi.DirectSound, Nothing, Url.Empty, -1, Nothing, parentWindowHandle)
                Return
            Else
                Win32.SetForegroundWindow(parentWindowHandle)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only the active output API is torn down. ASIO stops its handler before BASS_ASIO_Free, and
    ''' BASS_Free is skipped when stopFailed is set.
    ''' </summary>
    Public Shared Sub Dispose()
        If autoFadeTimer IsNot Nothing Then
            autoFadeTimer.Dispose()
            autoFadeTimer = Nothing
        End If

        Select Case PlayerSettings.Output.Api
            Case DeviceOutputApi.Asio
                If asioOutputHandler IsNot Nothing Then
                    asioOutputHandler.Stop()
                    asioOutputHandler.Dispose()
                    asioOutputHandler = Nothing
                End If
                Bass.BassAsio.BASS_ASIO_Free()
            Case DeviceOutputApi.Wasapi
                SoundStream.Dispose()
            Case DeviceOutputApi.WinampPlugin
                WinampOutputPlugin.ClosePlugin()
        End Select

        If Not stopFailed Then Bass.BASS_Free()
    End Sub

    ''' <summary>
    ''' Both extension lists are built lazily by a single LoadSupportedFileExtensions call that
    ''' fills both arrays, whichever property is read first.
    ''' </summary>
    Public Shared ReadOnly Property SupportedFileExtensions() As String()
        Get
            If supportedFileExtensionValues Is Nothing Then LoadSupportedFileExtensions()
            Return supportedFileExtensionValues
        End Get
    End Property
    Public Shared ReadOnly Property SupportedPluginFileExtensions() As String()
        Get
            If supportedPluginExtensionValues Is Nothing Then LoadSupportedFileExtensions()
            Return supportedPluginExtensionValues
        End Get
    End Property

    ''' <summary>
    ''' Built-in extensions come first. AAC types are added on Vista and later, or when bass_aac.dll
    ''' sits in the startup folder. Winamp plugin extensions that repeat a built-in one, compared
    ''' case-insensitively, are dropped: plugin extensions ".MP3" and ".xyz" add only ".xyz". An
    ''' empty plugin list still produces a non-Nothing empty array, so the load does not repeat.
    ''' Both arrays are sorted case-insensitively.
    ''' </summary>
    Private Shared Sub LoadSupportedFileExtensions()
        Dim exts As New List(Of String)({
           ".mp3", ".wma", ".flac", ".wv", ".tak", ".ogg", ".opus", ".ape", ".mac", ".mpc", ".mp+", ".mpp", ".ofr", ".ofs", ".spx",
           ".tta", ".ac3", ".wav", ".mp1", ".aiff", ".m2a", ".mpa", ".m1a", ".aif", ".mp3pro", ".bwf", ".mus",
           ".dsd", ".dsf", ".dff", ".cda", ".asx",
           ".mid", ".kar", ".mo3", ".it", ".xm", ".s3m", ".mtm", ".mod", ".umx"
       })

        If EnvironmentSettings.OsVersion >= WindowsVersion.Vista OrElse Win32.NativeIO.File.Exists(FileLocation.BuildUrl(CType(EnvironmentSettings.StartupPath, FolderLocation), "bass_aac.dll")) Then exts.AddRange(New String() {".aac", ".m4a", ".m4b", ".mp2"})

        Dim pluginExtensions = Bass.BassWinamp.GetSupportedExtensions()
        If pluginExtensions.Length = 0 Then
            supportedPluginExtensionValues = New String() {}
        Else
            Dim pluginExtsList As New List(Of String)
            For Each ext In pluginExtensions
                Dim found = False
                For i = 0 To exts.Count - 1
                    If String.Compare(ext, exts(i), StringComparison.OrdinalIgnoreCase) = 0 Then
                        found = True : Exit For
                    End If
                Next
                If Not found Then pluginExtsList.Add(ext)
            Next

            supportedPluginExtensionValues = pluginExtsList.ToArray()
            exts.AddRange(pluginExtsList)
            Array.Sort(supportedPluginExtensionValues, StringComparer.OrdinalIgnoreCase)
        End If

        supportedFileExtensionValues = exts.ToArray()
        Array.Sort(supportedFileExtensionValues, StringComparer.OrdinalIgnoreCase)
    End Sub

    ' The media item that will be played if a new play request is issued
    Private Shared ReadOnly pendingMusicFileLock As New Object()
    ''' <summary>
    ''' OnPlayError reads this flag to decide whether OnFileLoading still has to be raised for the
    ''' current file.
    ''' </summary>
    Private Shared pendingMusicFileNotified As Boolean = False

    ' The media item that is currently playing or paused
    ' The media item which is due to be played when the current track is complete. Is used to trigger loading of the next song
    Private Shared currentFileIsSeekSupported As Boolean = False

    Public Shared ReadOnly Property CurrentMedia() As MediaFile
        Get
            Return currentMusicFile
        End Get
    End Property

    Public Shared ReadOnly Property CurrentStreamHandle() As Integer
        Get
            Return SoundStream.OutputStreamHandle
        End Get
    End Property
    Public Shared ReadOnly Property CurrentStreamCloneHandle() As Integer
        Get
            Return SoundStream.OutputStreamCloneHandle
        End Get
    End Property
    Public Shared Sub CloseOutputStreamClone()
        SoundStream.CloseOutputStreamClone()
    End Sub

    ''' <summary>
    ''' Both properties return 0 when there is no current stream.
    ''' </summary>
    Public Shared ReadOnly Property CurrentMediaBitsPerSample() As Integer
        Get
            Return If(currentStream Is Nothing, 0, currentStream.SourceBitsPerSample)
        End Get
    End Property
    Public Shared ReadOnly Property CurrentMediaDsdRate() As Integer
        Get
            Return If(currentStream Is Nothing, 0, currentStream.SourceDsdRate)
        End Get
    End Property
    Public Shared ReadOnly Property CurrentMediaIsSeekSupported() As Boolean
        Get
            Return currentFileIsSeekSupported
        End Get
    End Property
    ''' <summary>
    ''' Media counts as high latency when its storage is high latency or when it plays through a
    ''' plugin stream.
    ''' </summary>
    Public Shared ReadOnly Property CurrentMediaIsHighLatency() As Boolean
        Get
            Dim media = CurrentMedia
            If media IsNot Nothing AndAlso media.Storage.IsHighLatency Then Return True
            Return currentStream IsNot Nothing AndAlso currentStream.IsPluginStream
        End Get
    End Property
    Public Shared ReadOnly Property PendingMedia() As MediaFile
        Get
            Return pendingMusicFile
        End Get
    End Property
    Public Shared ReadOnly Property RadioStation() As MediaFile
        Get
            Return currentRadioStation
        End Get
    End Property

    ''' <summary>
    ''' Both flags require the Upnp API and a loaded UPnP plugin, and they differ only in
    ''' ContinuousStreaming, so at most one is True.
    ''' </summary>
    Public Shared ReadOnly Property UpnpOutputSingleFile() As Boolean
        Get
            Return PlayerSettings.Output.Api = DeviceOutputApi.Upnp AndAlso PluginManager.UpnpOutputPlugin IsNot Nothing AndAlso Not PluginManager.UpnpOutputPlugin.ContinuousStreaming
        End Get
    End Property
    Private Shared ReadOnly Property UpnpOutputContinuous() As Boolean
        Get
            Return PlayerSettings.Output.Api = DeviceOutputApi.Upnp AndAlso PluginManager.UpnpOutputPlugin IsNot Nothing AndAlso PluginManager.UpnpOutputPlugin.ContinuousStreaming
        End Get
    End Property

    ''' <summary>
    ''' Events are raised only when the value changes, and the value is written through
    ''' StopAtEndOfTrack.
    ''' </summary>
    Public Shared Property StopAfterCurrent() As Boolean
        Get
            Return StopAtEndOfTrack
        End Get
        Set(ByVal value As Boolean)
            If value = StopAtEndOfTrack Then Return
            StopAtEndOfTrack = value

            RaiseEvent StopAfterCurrentChanged()

            PluginManager.Notify(PluginNotifyType.StopAfterCurrentChanged)
        End Set
    End Property

    Private Shared isStopAtEndOfTrack As Boolean = False

    ''' <summary>
    ''' This setter has no change check and raises no events. It passes the value to currentStream
    ''' only after that stream's next-song trigger has fired, and it always copies the value to the
    ''' UPnP flag.
    ''' </summary>
    Public Shared Property StopAtEndOfTrack() As Boolean
        Get
            Return isStopAtEndOfTrack
        End Get
        Set(ByVal value As Boolean)
            isStopAtEndOfTrack = value
            If currentStream IsNot Nothing AndAlso currentStream.IsNextSongTriggerFired Then currentStream.StopAtEndOfTrack = isStopAtEndOfTrack
            isStopAtEndOfTrackUpnp = value
        End Set
    End Property


    Private Shared playerVolumeMute As Boolean = False

    Public Shared Property VolumeMute() As Boolean
        Get
            Return playerVolumeMute
        End Get
        Set(ByVal value As Boolean)
            If value = playerVolumeMute Then Return

            ' Unmuting restores PlayerSettings.Volume through the Volume setter, which handles
            ' WASAPI and the Winamp plugin. ASIO is then set again directly. Muting writes 0
            ' straight to BASS without going through Volume, so PlayerSettings.Volume keeps the
            ' level from before the mute.
            If Not value Then
                Volume = PlayerSettings.Volume
                Select Case PlayerSettings.Output.Api
                    Case DeviceOutputApi.Asio : Bass.BassAsio.BASS_ASIO_ChannelSetVolume(False, -1, CSng(Volume))
                End Select
            Else
                Bass.BASS_SetConfig(Bass.BASSConfig.BASS_CONFIG_GVOL_STREAM, 0)

                Select Case PlayerSettings.Output.Api
                    Case DeviceOutputApi.Asio : Bass.BassAsio.BASS_ASIO_ChannelSetVolume(False, -1, 0.0F)
                    Case DeviceOutputApi.Wasapi : playerVolume = 0 : ApplyAmplification(currentStream)
                    Case DeviceOutputApi.WinampPlugin : WinampOutputPlugin.SetVolume(0)
                End Select
            End If
            playerVolumeMute = value

            RaiseEvent VolumeMuteChanged()
        End Set
    End Property

    Private Shared playerVolume As Double = 1

    ''' <summary>
    ''' BASS stores the global stream volume as 0 to 10000, and this property scales it to 0 to 1.
    ''' For example, 0.75 is stored as 7500 and reads back as 0.75.
    ''' </summary>
    Public Shared Property Volume() As Double
        Get
            Return Bass.BASS_GetConfig(Bass.BASSConfig.BASS_CONFIG_GVOL_STREAM) / 10000.0
        End Get
        Set(ByVal value As Double)
            If value >= 0 Then
                Bass.BASS_SetConfig(Bass.BASSConfig.BASS_CONFIG_GVOL_STREAM, CInt(value * 10000))
            Else
                Bass.BASS_SetConfig(Bass.BASSConfig.BASS_CONFIG_GVOL_STREAM, CInt(Bass.BASS_GetVolume() * 10000))
            End If
            ' playerVolume is read back from BASS so that it matches what BASS actually accepted,
            ' and the same read-back value is persisted to PlayerSettings.
            playerVolume = Volume

            Select Case PlayerSettings.Output.Api
                Case DeviceOutputApi.Asio : Bass.BassAsio.BASS_ASIO_ChannelSetVolume(False, -1, CSng(playerVolume))
                Case DeviceOutputApi.Wasapi : ApplyAmplification(currentStream)
                Case DeviceOutputApi.WinampPlugin : WinampOutputPlugin.SetVolume(playerVolume)
            End Select

            PlayerSettings.Volume = Bass.BASS_GetConfig(Bass.BASSConfig.BASS_CONFIG_GVOL_STREAM) / 10000.0

            RaiseEvent VolumeLevelChanged()
        End Set
    End Property

    ''' <summary>
    ''' These are the last sampled positions, with -1 meaning no sample yet. OnPlayError resets all
    ''' three.
    ''' </summary>
    Private Shared lastTrackBytePosition As Long = -1L
    Private Shared lastTrackMsPosition As Integer = -1
    Private Shared lastTrackPositionUnchangedCount As Integer = 0

    Public Shared ReadOnly Property IsNextTrackPending() As Boolean
        Get
            Return pendingMusicFileQueued
        End Get
    End Property

    ''' <summary>
    ''' Playback also counts as started while the next track is loading.
    ''' </summary>
    Public Shared ReadOnly Property PlayHasStarted() As Boolean
        Get
            Return (PlayState = PlayState.Playing OrElse PlayState = PlayState.Paused OrElse IsNextTrackLoading)
        End Get
    End Property

    Public Shared Function IsFilePlaying(ByVal [file] As MediaFile, ByVal Optional includeCrossfadeFile As Boolean = True) As Boolean
        Return If([file] Is Nothing, False, IsFilePlaying([file].Url, includeCrossfadeFile))
    End Function
    ''' <summary>
    ''' Polls up to five times, sleeping timeout \ 5 between checks. It returns False at the first
    ''' failed check and True only if all five pass. For example, a timeout of 1000 gives four
    ''' sleeps of 200 ms. A negative timeout means a single check.
    ''' </summary>
    Public Shared Function IsFilePlaying(ByVal url As Url, ByVal timeout As Integer) As Boolean
        If timeout < 0 Then Return IsFilePlaying(url)

        Dim played As Boolean
        For i = 1 To 5
            played = IsFilePlaying(url)
            If Not played OrElse i = 5 Then Return played
            Thread.Sleep(timeout \ 5)
        Next
    End Function
    Public Shared Function IsFilePlaying(ByVal url As Url, ByVal Optional includeCrossfadeFile As Boolean = True) As Boolean
        ' Shared fields are copied to locals so that each value is read only once during the test.
        ' The current file counts only when Playing or Paused, and the loading file counts only
        ' while IsNextTrackLoading.
        Dim nextUpFile = loadingMusicFile
        Dim currentFile = CurrentMedia
        Dim state = PlayState
        Dim played = ((state = PlayState.Playing OrElse state = PlayState.Paused) AndAlso currentFile IsNot Nothing AndAlso currentFile.Url = url) OrElse (IsNextTrackLoading AndAlso nextUpFile IsNot Nothing AndAlso nextUpFile.Url = url)
        If played OrElse Not includeCrossfadeFile Then Return played

        ' The fading-out stream from a crossfade is checked only when includeCrossfadeFile is set.
        Dim fadingStream = fadeoutStream
        Return fadingStream IsNot Nothing AndAlso fadingStream.Url = url
    End Function

    Public Shared ReadOnly Property Position() As TimePoint
        Get
            ' UPnP single-file output has no local stream, so it uses the millisecond position
            ' reported for it, or 0 before play starts.
            If UpnpOutputSingleFile Then Return If(Not PlayHasStarted, 0, If(lastTrackMsPosition = -1, 0, lastTrackMsPosition))
            If lastTrackBytePosition = -1 OrElse currentStream Is Nothing Then Return TimePoint.Zero

            ' Bytes per second is rate × channels × bytes per sample. For example, 44100 × 2 × (16
            ' \ 8) = 176400, so 352800 bytes past StartTimeBytePosition give 2000 ms, plus
            ' PartialFileMsOffset. A negative result is clamped to 0.
            Dim bytesPerSec As Long = currentStream.SampleRate * (currentStream.ChannelCount * (currentStream.OutputBitsPerSample \ 8))
            If bytesPerSec = 0 Then Return TimePoint.Zero

            Dim msPosition As Long = currentStream.PartialFileMsOffset + CInt((lastTrackBytePosition - currentStream.StartTimeBytePosition) * 1000 \ bytesPerSec)
            Return If(msPosition < 0, 0L, msPosition)
        End Get
    End Property

    Public Shared ReadOnly Property AudiblePosition() As TimePoint
        Get
            If PlayerSettings.Output.Api <> DeviceOutputApi.DirectSound Then Return New TimePoint(Position)
            ' Under DirectSound, 500 ms is subtracted and the result floored at 0: 2000 becomes
            ' 1500, and 300 becomes 0.
            Dim msPosition As Long = CInt(Position - 500)
            Return New TimePoint(If(msPosition <= 0, 0L, msPosition))
        End Get
    End Property

    Public Shared ReadOnly Property TimePlaying() As Duration
        Get
            If UpnpOutputSingleFile Then Return If(lastTrackMsPosition = -1, 0, lastTrackMsPosition)
            If currentStream Is Nothing Then Return Duration.Zero

            ' This uses the same byte-to-millisecond formula as Position, but without
            ' PartialFileMsOffset and without clamping.
            Dim bytesPerSec = currentStream.SampleRate * (currentStream.ChannelCount * (currentStream.OutputBitsPerSample \ 8))
            If bytesPerSec = 0 Then Return Duration.Zero
            Return New Duration(CInt((lastTrackBytePosition - currentStream.StartTimeBytePosition) * 1000 \ bytesPerSec))
        End Get
    End Property

    Public Shared ReadOnly Property TimeRemaining() As Duration
        Get
            ' For UPnP, and for streams of unknown length (-1), the remaining time is the adjusted
            ' duration minus Position. A duration of 0 or less gives 0. With no stream, the full
            ' adjusted duration is returned.
            If UpnpOutputSingleFile Then Return New Duration(If(CurrentMedia.DurationAdjusted.MilliSeconds <= 0, 0, CurrentMedia.DurationAdjusted.MilliSeconds - Position.MilliSeconds))
            If currentStream Is Nothing Then Return CurrentMedia.DurationAdjusted
            If currentStream.Length = -1 Then Return New Duration(If(CurrentMedia.DurationAdjusted.MilliSeconds <= 0, 0, CurrentMedia.DurationAdjusted.MilliSeconds - Position.MilliSeconds))

            Dim bytesPerSec = currentStream.SampleRate * (currentStream.ChannelCount * (currentStream.OutputBitsPerSample \ 8))
            Return New Duration(CInt(CurrentMedia.DurationAdjusted.MilliSeconds - (((lastTrackBytePosition - currentStream.StartTimeBytePosition) * 1000 \ bytesPerSec))))
        End Get
    End Property

    Public Shared ReadOnly Property TimeListened() As Duration
        Get
            ' The result is accumulatedPlayTime plus the running span since playStartTime, in
            ' ticks \ 10000, which is milliseconds. A default playStartTime means no span is
            ' running.
            If playStartTime = Nothing Then Return New Duration(accumulatedPlayTime)
            Return New Duration(accumulatedPlayTime + ((DateTime.UtcNow.Ticks - playStartTime.Ticks) \ 10000))
        End Get
    End Property

    ' Defines how much of every track needs to be listened to before PlayCount and LastPlayed values are updated
    Public Shared ReadOnly Property IsTimeListenedCountable() As Boolean
        Get
            Dim media = CurrentMedia
            ' A podcast counts once the position is within the last 30 seconds of its adjusted
            ' duration.
            If media Is Nothing OrElse Position <= 0 Then Return False
            If media.IsPodcast Then Return Position > media.DurationAdjusted.MilliSeconds - 30000 '30 sec from end

            Dim listenedMs = TimeListened.MilliSeconds
            ' Once anything has been listened to, 3500 ms are added. With scrobbling on, the
            ' thresholds are 240000 ms or 50%. For example, on a 180000 ms track, 86500 listened
            ' gives 90000, which is not above 90000; 87000 gives 90500, which counts.
            If listenedMs > 0 Then listenedMs += 3500
            Return listenedMs > If(PlayerSettings.Scrobbling.ScrobbleEnabled, 4 * 60, PlayerSettings.PlayCountRules.PlaySecs) * 1000 OrElse listenedMs > media.DurationAdjusted.MilliSeconds * If(PlayerSettings.Scrobbling.ScrobbleEnabled, 50, PlayerSettings.PlayCountRules.PlayPercent) \ 100
        End Get
    End Property

    ''' <summary>
    ''' The value is stored as the default tempo and applied immediately, and any current stream is
    ''' reset to it.
    ''' </summary>
    Public Shared Sub ResetTempo(ByVal value As Single)
        PlayerSettings.Dsp.DefaultTempo = value
        Tempo = value
        If currentStream IsNot Nothing Then currentStream.ResetTempo()
    End Sub
    Public Shared Sub RemoveTempo()
        If currentStream IsNot Nothing Then currentStream.RemoveTempo()
    End Sub

    Private Shared captureFftDataEnabled As Boolean = False

    ''' <summary>
    ''' Each array has five elements, indices 0 to 4.
    ''' </summary>
    Public Shared scaledFftData(4) As Double
    Public Shared peakScaledFftData(4) As Double

    Private Shared lastKeepSpinningTick As Long = 0

    Public Shared Property CaptureFftData As Boolean
        Get
            Return captureFftDataEnabled
        End Get
        Set(value As Boolean)
            captureFftDataEnabled = value
            If Not value Then
                If captureFftTimer IsNot Nothing Then
                    rawFftData = Nothing
                    captureFftTimer.Dispose()
                    captureFftTimer = Nothing
                End If
            ElseIf captureFftTimer Is Nothing Then
                ReDim rawFftData(127)
                captureFftTimer = New Threading.Timer(AddressOf captureFftTimer_Tick, Nothing, -1, -1)
                If PlayHasStarted Then captureFftTimer.Change(0, 75)
            End If
        End Set
    End Property

    Private Shared terminating As Boolean = False
    Private Shared temporaryPause As Boolean = False
    Private Shared positionLocked As Boolean = True

    Public Shared Sub SetAutoFade(ByVal startTimeOffset As TimePoint, ByVal fadeDuration As Duration)
        ' A duration of 0 or less cancels the fade. It stops the timer and restores channel volume
        ' to 1, on the output stream under DirectSound or otherwise on the current stream.
        If fadeDuration.MilliSeconds <= 0 Then
            If autoFadeTimer IsNot Nothing Then
                autoFadeTimer.Dispose()
                autoFadeTimer = Nothing

                If PlayerSettings.Output.Api = DeviceOutputApi.DirectSound Then
                    If SoundStream.OutputStreamHandle Then Bass.BASS_ChannelSetAttribute(SoundStream.OutputStreamHandle, Bass.BASSAttribute.BASS_ATTRIB_VOL, 1.0F)
                Else
                    Dim stream = currentStream
                    If stream IsNot Nothing AndAlso stream.Handle Then Bass.BASS_ChannelSetAttribute(stream.Handle, Bass.BASSAttribute.BASS_ATTRIB_VOL, 1.0F)
                End If
            End If
            autoFadeVolume = 1
        Else
            If startTimeOffset < 0 Then startTimeOffset = TimePoint.Zero
            ' Start and period are kept in 100 ns ticks (10000 per ms), and the period is at least
            ' 1000 ms. The timer first fires 1 s after the fade start, then every second. An
            ' existing timer keeps its schedule, and only the start and period fields change.
            autoShutdownFadeStartTicks = DateTime.UtcNow.Ticks + startTimeOffset.MilliSeconds * 10000L
            autoShutdownFadePeriod = (If(fadeDuration.MilliSeconds < 1000, 1000, fadeDuration.MilliSeconds)) * 10000L

            If autoFadeTimer Is Nothing Then autoFadeTimer = New Threading.Timer(AddressOf autoFadeTimer_Tick, Nothing, CInt(startTimeOffset + 1000), 1000)
        End If
    End Sub
    Private Shared autoShutdownFadePeriod As Long = 0L
    Private Shared autoFadeVolume As Single = 1.0F
    Private Shared Sub autoFadeTimer_Tick(ByVal state As Object)
        ' Volume is 1 minus the elapsed fraction × 0.97, floored at 0.03. For example, 5000 ms
        ' into a 10000 ms period gives 1 - 0.5 × 0.97 = 0.515. Outside DirectSound, a volume slide
        ' that is in progress is left alone.
        autoFadeVolume = 1.0F - CSng((DateTime.UtcNow.Ticks - autoShutdownFadeStartTicks) / autoShutdownFadePeriod) * 0.97F
        If autoFadeVolume < 0.03 Then autoFadeVolume = 0.03F

        If PlayerSettings.Output.Api = DeviceOutputApi.DirectSound Then
            If SoundStream.OutputStreamHandle Then Bass.BASS_ChannelSetAttribute(SoundStream.OutputStreamHandle, Bass.BASSAttribute.BASS_ATTRIB_VOL, autoFadeVolume)

        Else
            Dim stream = currentStream
            If stream IsNot Nothing AndAlso stream.Handle AndAlso Not Bass.BASS_ChannelIsSliding(stream.Handle, Bass.BASSAttribute.BASS_ATTRIB_VOL) Then Bass.BASS_ChannelSetAttribute(stream.Handle, Bass.BASSAttribute.BASS_ATTRIB_VOL, autoFadeVolume)
        End If
    End Sub

    ''' <summary>
    ''' The timer resumes only if play has started, and with no timer this method does nothing.
    ''' </summary>
    Public Shared Sub SuspendFftTimer(ByVal suspend As Boolean)
        If captureFftTimer Is Nothing Then Return
        If suspend Then
            captureFftTimer.Change(-1, -1)
        ElseIf PlayHasStarted Then
            captureFftTimer.Change(0, 75)
        End If
    End Sub

    Public Shared ReadOnly Property ErrorException() As Exception
        Get
            Return lastException
        End Get
    End Property

    ''' <summary>
    ''' The method logs if asked, records the exception and frees the stream while ignoring any
    ''' errors from that. It then clears the position samples, notifies listeners, and raises
    ''' OnFileLoading if that has not happened yet.
    ''' </summary>
    Private Shared Sub OnPlayError(ByVal stream As SoundStream, ByVal handler As MusicPlayerErrorHandler, ByVal ex As Exception, ByVal logError As Boolean)
        Try
            If logError Then ErrorHandler.LogError(ex)
            lastException = ex
            If stream IsNot Nothing Then
                Try
                    FreeStream(stream)
                Catch
                End Try
            End If
            lastTrackPositionUnchangedCount = 0 : lastTrackMsPosition = -1 : lastTrackBytePosition = -1L
            OnPositionChanged()
            If Not pendingMusicFileNotified Then OnFileLoading(currentMusicFile, False)

            ' Without a handler or an original file, playback stops and OnError is raised.
            ' Otherwise the original file goes to the handler.
            If handler Is Nothing OrElse originalMusicFile Is Nothing Then
                SetPlayState(PlayState.Stopped)
                OnError(ex)
            Else
                handler(originalMusicFile)
            End If
        Catch exc As ThreadAbortException
        Catch exc As Exception
            ErrorHandler.LogError(exc)
        End Try
    End Sub

End Class
End Namespace
