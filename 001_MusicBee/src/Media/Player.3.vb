' Handles the device and configuration side of the shared player state, plus loading and seeking.
' It lists output devices for DirectSound, ASIO, WASAPI and UPnP through BASS and the plugin
' manager. SetSoundDevice stops playback, tears down whichever API the settings name, frees BASS,
' reinitialises for the new API, reloads the current track and refreshes ActiveOutputDevices and
' the PriorOutputApi/PriorActiveDevices snapshot that GetActiveSoundDevices reads. The equaliser,
' DSP and balance methods act on currentStream or the shared output stream handle. Load and the
' SetPosition overloads maintain currentStream, currentMusicFile and the lastTrack* position
' fields that position reporting reads.
#Region "Imports"

Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Threading
#End Region

Namespace Media


    Partial Friend Class Player

#Region "Variables"

#End Region

#Region "Setup"

        ''' <summary>
        ''' The field is updated and playStateChanged raised only on a real change, and any
        ''' exception thrown by a handler is swallowed after the field is already set. When the
        ''' state is unchanged, only the video player plugin is told, so it can resync to the
        ''' current URL.
        ''' </summary>
        Private Shared Sub SetPlayState(ByVal newState As PlayState)
            If newState <> playState Then
                Try
                    Dim prevState As PlayState = playState
                    playState = newState
                    ' The FFT capture timer is restarted at a 75 ms interval only on the Paused to
                    ' Playing transition, not when starting from Stopped.
                    If captureFftTimer IsNot Nothing AndAlso prevState = PlayState.Paused AndAlso newState = PlayState.Playing Then
                        captureFftTimer.Change(75, 75)
                    End If
                    ' Raised after the field is assigned, so handlers that read playState already
                    ' see newState.
                    RaiseEvent playStateChanged(prevState, newState, temporaryPause)
                Catch
                End Try
            ElseIf PluginManager.VideoPlayerPlugin IsNot Nothing AndAlso CurrentMedia IsNot Nothing Then
                PluginManager.VideoPlayerPlugin.Notify(PluginNotifyType.PlayStateChanged, CurrentMedia.Url, True)
            End If
        End Sub
#End Region

#Region "Device/Config Methods"

        ''' <summary>
        ''' Builds the list from the PriorActiveDevices/PriorOutputApi snapshot taken at the end of
        ''' SetSoundDevice rather than querying hardware, then appends UPnP renderer names. While
        ''' UPnP is the selected API, no DirectSound, ASIO or WASAPI entry is marked active.
        ''' </summary>
        Public Shared Function GetActiveSoundDevices() As List(Of OutputDevice)
            Dim priorDeviceList As List(Of OutputDevice) = PriorActiveDevices
            Dim priorApi As DeviceOutputApi = PriorOutputApi
            ' Without a UPnP plugin an empty array is used, so the UPnP loop below is skipped.
            Dim upnpDevices() As String = If(PluginManager.UpnpOutputPlugin Is Nothing, New String() {}, PluginManager.UpnpOutputPlugin.GetRenderingDevices())
            Dim isUpnpEnabled As Boolean = (Settings.PlayerSettings.Output.Api = DeviceOutputApi.Upnp)
            Dim devices As New List(Of OutputDevice)
            Dim dev As OutputDevice
            ' A synthetic "default device" entry numbered -1 exists only for DirectSound, and it
            ' is active when the stored device number is -1.
            If priorApi = DeviceOutputApi.DirectSound Then
                dev = New OutputDevice(-1, Localisation.DefaultDeviceName) With {.OutputApi = DeviceOutputApi.DirectSound}
                devices.Add(dev)
                If Settings.PlayerSettings.Output.SoundDeviceNumber = -1 AndAlso ISUpnpEnabled = False Then dev.IsActive = True
            End If
            For Each dev In priorDeviceList
                devices.Add(dev)
                dev.OutputApi = priorApi
                ' A prior device is active when its number equals the stored SoundDeviceNumber and
                ' UPnP is not the selected API.
                dev.IsActive = dev.DeviceNumber = Settings.PlayerSettings.Output.SoundDeviceNumber AndAlso ISUpnpEnabled = False
            Next
            If upnpDevices.Length > 0 Then
                For Each deviceName As String In upnpDevices
                    ' Every UPnP entry gets device number 0; these entries are told apart by name,
                    ' matched case-insensitively against UpnpDeviceName.
                    dev = New OutputDevice(0, deviceName) With {.OutputApi = DeviceOutputApi.Upnp}
                    If ISUpnpEnabled AndAlso String.Compare(deviceName, Settings.PlayerSettings.Output.UpnpDeviceName, StringComparison.OrdinalIgnoreCase) = 0 Then dev.IsActive = True
                    devices.Add(dev)
                Next
            End If
            Return devices
        End Function

        Public Shared Function GetDirectSoundDevices() As List(Of OutputDevice)
            Dim devices As New List(Of OutputDevice)
            ' Enumeration starts at BASS index 2 when OsVersion converts to 2 or more, otherwise
            ' at 1, so lower indexes are never listed. Example: 5 devices and OsVersion 3 give
            ' indexes 2, 3 and 4.
            Dim start As Integer = If(CInt(Settings.EnvironmentSettings.OsVersion) >= 2, 2, 1)
            For i As Integer = start To Bass.BASS_GetDeviceCount() - 1
                devices.Add(New OutputDevice(i, Bass.BASS_GetDeviceInfo(i).name))
            Next
            Return devices
        End Function

        Public Shared Function GetAsioOutputDevices() As List(Of OutputDevice)
            Dim devices As New List(Of OutputDevice)
            ' The ASIO device number is simply the array index that BASS_ASIO returns.
            Dim deviceInfos As Bass.BassAsio.BASS_ASIO_DEVICEINFO() = Bass.BassAsio.BASS_ASIO_GetDeviceInfos()
            For i As Integer = 0 To deviceInfos.Length - 1
                devices.Add(New OutputDevice(i, deviceInfos(i).name))
            Next
            Return devices
        End Function

        Public Shared Function GetWasapiOutputDevices() As List(Of OutputDevice)
            Dim devices As New List(Of OutputDevice)
            ' WASAPI devices are listed only when OsVersion converts to more than 0; otherwise the
            ' list is empty.
            If CInt(Settings.EnvironmentSettings.OsVersion) > 0 Then
                Dim deviceInfos As Bass.BassWasapi.BASS_WASAPI_DEVICEINFO() = Bass.BassWasapi.BASS_WASAPI_GetDeviceInfos()
                For i As Integer = 0 To deviceInfos.Length - 1
                    Dim dev = deviceInfos(i)
                    ' Disabled and non-output endpoints are skipped, but each kept device keeps
                    ' its raw index. Numbering can therefore have gaps, for example 0 and 3.
                    If Not dev.IsEnabled OrElse Not dev.IsOutput Then Continue For
                    devices.Add(New OutputDevice(i, dev.Name))
                Next
            End If
            Return devices
        End Function

        ''' <summary>
        ''' Reuses the running ASIO session when the handler exists for this same device; otherwise
        ''' it initialises the device only for the query and frees it afterwards. It returns one
        ''' entry per channel in the first channel group, or an empty list if initialisation fails.
        ''' </summary>
        Public Shared Function GetAsioDeviceChannels(ByVal deviceNumber As Integer) As List(Of AsioDeviceChannelInfo)
            Dim channelInfo As New List(Of AsioDeviceChannelInfo)
            Dim alreadyInitialised As Boolean = (asioOutputHandler IsNot Nothing AndAlso deviceNumber = Settings.PlayerSettings.Output.SoundDeviceNumber)
            Dim success As Boolean
            If alreadyInitialised Then success = True Else success = Bass.BassAsio.BASS_ASIO_Init(deviceNumber, Nothing)
            If success Then
                Try
                    Dim deviceInfo As Bass.BassAsio.BASS_ASIO_INFO = Bass.BassAsio.BASS_ASIO_GetInfo()
                    Dim speakerCount As Integer = GetAsioSpeakerCount(deviceInfo)
                    ' An empty or missing speaker arrangement is seeded here as a side effect of
                    ' the query.
                    If Settings.PlayerSettings.Output.SpeakerArrangement Is Nothing OrElse Settings.PlayerSettings.Output.SpeakerArrangement.Length = 0 Then InitialiseSpeakerArrangement(deviceInfo, speakerCount)
                    For i As Integer = 0 To speakerCount - 1
                        Dim inf As Bass.BassAsio.BASS_ASIO_CHANNELINFO = Bass.BassAsio.BASS_ASIO_ChannelGetInfo(False, i)
                        channelInfo.Add(New AsioDeviceChannelInfo(inf.name, CType(inf.format, SampleBitFormat)))
                    Next
                Finally
                    If alreadyInitialised = False Then
                        Bass.BassAsio.BASS_ASIO_Free()
                        ' After freeing the temporary device, this reselects the configured device
                        ' so that later BASS_ASIO calls address the device the running handler
                        ' uses.
                        If asioOutputHandler IsNot Nothing Then Bass.BassAsio.BASS_ASIO_SetDevice(Settings.PlayerSettings.Output.SoundDeviceNumber)
                    End If
                End Try
            End If
            Return channelInfo
        End Function

        ''' <summary>
        ''' Counts the leading output channels that share channel 0's group. Example: groups 0,0,1,1
        ''' return 2, and a device whose channels all share one group returns its full output count.
        ''' With no outputs the result is 0.
        ''' </summary>
        Private Shared Function GetAsioSpeakerCount(ByVal deviceInfo As Bass.BassAsio.BASS_ASIO_INFO) As Integer
            'use the first channel group as the speakerCount
            Dim firstGroup As Integer
            For i As Integer = 0 To deviceInfo.outputs - 1
                Dim inf As Bass.BassAsio.BASS_ASIO_CHANNELINFO = Bass.BassAsio.BASS_ASIO_ChannelGetInfo(False, i)
                If i = 0 Then
                    firstGroup = inf.group
                ElseIf inf.group <> firstGroup Then
                    Return i
                End If
            Next
            Return deviceInfo.outputs
        End Function

        ''' <summary>
        ''' Opens the driver control panel. If a handler is running on a different device, nothing
        ''' happens, so a second device is never initialised next to the live one. A device
        ''' initialised only for the panel is freed afterwards.
        ''' </summary>
        Public Shared Sub ConfigureAsioDevice(ByVal deviceNumber As Integer)
            Dim alreadyInitialised As Boolean = (asioOutputHandler IsNot Nothing AndAlso deviceNumber = Settings.PlayerSettings.Output.SoundDeviceNumber)
            Dim success As Boolean
            If alreadyInitialised Then
                success = True
            ElseIf asioOutputHandler IsNot Nothing Then
                success = False
            Else
                success = Bass.BassAsio.BASS_ASIO_Init(deviceNumber, Nothing)
            End If
            If success Then
                Try
                    Bass.BassAsio.BASS_ASIO_ControlPanel()
                Finally
                    If alreadyInitialised = False Then Bass.BassAsio.BASS_ASIO_Free()
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Select the sound device and save it to the output settings
        ''' </summary>
        Public Shared Sub SetSoundDevice(ByVal api As DeviceOutputApi, ByVal upnpOutputDeviceName As String, ByVal winampPluginUrl As Url, ByVal deviceNumber As Integer, ByVal deviceName As String, ByVal hWnd As IntPtr)

            ' Selecting the Winamp plugin that is already active is a no-op and leaves playback
            ' untouched.
            If Settings.PlayerSettings.Output.Api = DeviceOutputApi.WinampPlugin AndAlso api = DeviceOutputApi.WinampPlugin AndAlso winampPluginUrl = Settings.PlayerSettings.Output.PluginUrl Then Exit Sub
            Dim media As MediaFile = CurrentMedia
            Dim priorPlayState As PlayState
            Dim priorPosition As TimePoint
            ' Play state and position are captured before stopping so the track can be restored
            ' once the new output is up.
            If media IsNot Nothing Then
                priorPlayState = PlayState
                priorPosition = Position
                ExecuteStop(True, PlayState.Stopped, -1)
            End If
            ' Teardown must happen before the settings change: the Select below acts on the old
            ' API, because Output.Api is only overwritten after the new device initialises.
            SoundStream.Dispose()
            Select Case Settings.PlayerSettings.Output.Api
                Case DeviceOutputApi.Asio
                    If asioOutputHandler IsNot Nothing Then
                        asioOutputHandler.Stop()
                        asioOutputHandler.Dispose()
                        asioOutputHandler = Nothing
                    End If
                    Bass.BassAsio.BASS_ASIO_Free()
                Case DeviceOutputApi.WinampPlugin
                    WinampOutputPlugin.ClosePlugin()
                Case DeviceOutputApi.Upnp
                    If PluginManager.UpnpOutputPlugin IsNot Nothing Then PluginManager.UpnpOutputPlugin.SetActiveRenderingDevice(Nothing)
            End Select
            Bass.BASS_Free()
            ' The new device number and name are stored before initialisation because the init
            ' calls read SoundDeviceNumber from settings. The plugin URL and UPnP name are cleared
            ' here and set again only for their own API.
            Settings.PlayerSettings.Output.SoundDeviceNumber = deviceNumber
            Settings.PlayerSettings.Output.SoundDeviceName = deviceName
            Settings.PlayerSettings.Output.PluginUrl = Url.Empty
            Settings.PlayerSettings.Output.UpnpDeviceName = Nothing
            OutputUpnpDeviceReady = False
            ' DirectSound keeps one BASS update thread with a 90 ms period; the other APIs set
            ' both values to 0, which turns off BASS's automatic updating.
            If api = DeviceOutputApi.DirectSound Then
                Bass.BASS_SetConfig(Bass.BASSConfig.BASS_CONFIG_UPDATETHREADS, 1)
                Bass.BASS_SetConfig(Bass.BASSConfig.BASS_CONFIG_UPDATEPERIOD, 90)
            Else
                Bass.BASS_SetConfig(Bass.BASSConfig.BASS_CONFIG_UPDATETHREADS, 0)
                Bass.BASS_SetConfig(Bass.BASSConfig.BASS_CONFIG_UPDATEPERIOD, 0)
            End If
            Select Case api
                Case DeviceOutputApi.DirectSound
                    ' Only DirectSound opens the chosen BASS device; every other API opens BASS
                    ' device 0, the no-sound device, so BASS decodes while the other API does the
                    ' output.
                    If Bass.BASS_Init(Settings.PlayerSettings.Output.SoundDeviceNumber, 48000, Bass.BASSInit.BASS_DEVICE_DEFAULT, hWnd, IntPtr.Zero) = False Then Throw New PlayerException(initialiseDeviceFailMessage)
                Case DeviceOutputApi.Asio
                    ' A failure in either BASS or ASIO initialisation throws. Because Output.Api
                    ' has not been written yet, it still names the old API at that point.
                    If Bass.BASS_Init(0, 48000, Bass.BASSInit.BASS_DEVICE_DEFAULT, hWnd, IntPtr.Zero) = False OrElse InitialiseAsioDevice(Settings.PlayerSettings.Output.SoundDeviceNumber) = False Then Throw New PlayerException(initialiseDeviceFailMessage)
                Case DeviceOutputApi.Wasapi
                    If Bass.BASS_Init(0, 48000, Bass.BASSInit.BASS_DEVICE_DEFAULT, hWnd, IntPtr.Zero) = False Then Throw New PlayerException(initialiseDeviceFailMessage)
                Case DeviceOutputApi.WinampPlugin, DeviceOutputApi.Upnp
                    If Bass.BASS_Init(0, 48000, Bass.BASSInit.BASS_DEVICE_DEFAULT, hWnd, IntPtr.Zero) = False Then Throw New PlayerException(initialiseDeviceFailMessage)
                    If api = DeviceOutputApi.WinampPlugin Then
                        Settings.PlayerSettings.Output.PluginUrl = winampPluginUrl
                        If WinampOutputPlugin.LoadPlugin() = False Then Throw New PlayerException(initialiseDeviceFailMessage)
                    Else
                        Settings.PlayerSettings.Output.UpnpDeviceName = upnpOutputDeviceName
                        ' OutputUpnpDeviceReady becomes True only if the requested name is among
                        ' the renderers listed right now and the plugin accepts it; otherwise it
                        ' stays False.
                        For Each deviceName In PluginManager.UpnpOutputPlugin.GetRenderingDevices()
                            If String.Compare(deviceName, upnpOutputDeviceName, StringComparison.OrdinalIgnoreCase) = 0 Then
                                OutputUpnpDeviceReady = PluginManager.UpnpOutputPlugin.SetActiveRenderingDevice(upnpOutputDeviceName)
                                Exit For
                            End If
                        Next
                    End If
            End Select
            ' Written only after initialisation succeeded.
            Settings.PlayerSettings.Output.Api = api
            media = CurrentMedia
            If media IsNot Nothing Then
                ' Only a track that had a position above 0 is reloaded, and it is resumed only if
                ' it was Playing. A stopped track at zero stays unloaded.
                If priorPosition > 0 Then
                    Load(media, priorPosition.MilliSeconds)
                    If priorPlayState = PlayState.Playing Then
                        [Resume]()
                    End If
                End If
            End If
            ' The device list is refreshed for the new API; Winamp and UPnP yield an empty list.
            Select Case api
                Case DeviceOutputApi.DirectSound
                    ActiveOutputDevices = GetDirectSoundDevices()
                Case DeviceOutputApi.Asio
                    ActiveOutputDevices = GetAsioOutputDevices()
                Case DeviceOutputApi.Wasapi
                    ActiveOutputDevices = GetWasapiOutputDevices()
                Case DeviceOutputApi.WinampPlugin, DeviceOutputApi.Upnp
                    ActiveOutputDevices = New List(Of OutputDevice)
            End Select
            ' The snapshot changes only when the list is non-empty. After switching to Winamp or
            ' UPnP, GetActiveSoundDevices still lists the last hardware API's devices.
            If ActiveOutputDevices.Count > 0 Then
                PriorOutputApi = api
                PriorActiveDevices = ActiveOutputDevices
            End If

        End Sub

        ''' <summary>
        ''' Initialises the selected asio sound card or the first on the list
        ''' </summary>
        ''' <param name="deviceNumber">The device number to initialise, or -1 for the first detected output device</param>
        Private Shared Function InitialiseAsioDevice(ByVal deviceNumber As Integer) As Boolean
            ' -1 maps to device 0. The init call is marshalled through MusicBeeApplication.Invoke,
            ' and success is captured by the lambda.
            Dim success As Boolean
            If deviceNumber = -1 Then deviceNumber = 0
            MusicBeeApplication.Invoke(New MethodInvoker(Sub() success = Bass.BassAsio.BASS_ASIO_Init(deviceNumber, Nothing)))
            If success = False Then Return False
            Dim deviceInfo As Bass.BassAsio.BASS_ASIO_INFO = Bass.BassAsio.BASS_ASIO_GetInfo()
            Dim speakerCount As Integer = GetAsioSpeakerCount(deviceInfo)
            If Settings.PlayerSettings.Output.SpeakerArrangement Is Nothing OrElse Settings.PlayerSettings.Output.SpeakerArrangement.Length = 0 Then InitialiseSpeakerArrangement(deviceInfo, speakerCount)
            ' The channel count is the smaller of the group size and the arrangement length.
            ' Trailing channels whose arrangement entry is 0 are then dropped, but never below 2.
            ' Example: 8 channels with entries 5 to 7 at 0 and entry 4 non-zero gives 5.
            If speakerCount <= Settings.PlayerSettings.Output.SpeakerArrangement.Length Then asioOutputChannelCount = speakerCount Else asioOutputChannelCount = Settings.PlayerSettings.Output.SpeakerArrangement.Length
            For i As Integer = asioOutputChannelCount - 1 To 2 Step -1 'work backwards to drop trailing zeros to save cpu
                If Settings.PlayerSettings.Output.SpeakerArrangement(i) <> 0 Then Exit For
                asioOutputChannelCount -= 1
            Next

            asioOutputHandler = New Bass.BassAsio.BassAsioHandler(deviceNumber, asioOutputChannelCount)
            ' The buffer starts at the driver's preferred size, is raised to at least 128, and is
            ' clamped to bufmax only when bufmax is not below bufpref. Example: bufpref 64 and
            ' bufmax 96 give 96; bufpref 512 and bufmax 256 stay at 512.
            Dim bufSize As Integer = deviceInfo.bufpref
            If bufSize < 128 Then bufSize = 128
            If bufSize > deviceInfo.bufmax AndAlso deviceInfo.bufmax >= deviceInfo.bufpref Then bufSize = deviceInfo.bufmax
            asioOutputHandler.BufferSize = bufSize
            Return True
        End Function

        ''' <summary>
        ''' The array always has at least 8 slots. The first speakerCount slots copy
        ''' defaultArrangement and the rest are None. If defaultArrangement is shorter than
        ''' speakerCount, the index error is caught and the setting becomes the defaultArrangement
        ''' array itself, the same reference.
        ''' </summary>
        Private Shared Sub InitialiseSpeakerArrangement(ByVal deviceInfo As Bass.BassAsio.BASS_ASIO_INFO, ByVal speakerCount As Integer)
            If speakerCount <= 8 Then
                Settings.PlayerSettings.Output.SpeakerArrangement = New SpeakerLocation(7) {}
            Else
                Settings.PlayerSettings.Output.SpeakerArrangement = New SpeakerLocation(speakerCount - 1) {}
            End If
            Try
                For i As Integer = 0 To speakerCount - 1
                    Settings.PlayerSettings.Output.SpeakerArrangement(i) = defaultArrangement(i)
                Next
                ' For 8 or more speakers this loop does not run.
                For i = speakerCount To 7
                    Settings.PlayerSettings.Output.SpeakerArrangement(i) = SpeakerLocation.None
                Next
            Catch
                Settings.PlayerSettings.Output.SpeakerArrangement = defaultArrangement
            End Try
        End Sub

        ''' <summary>
        ''' Full setup for bass config
        ''' </summary>
        Public Shared Sub SetConfig(ByVal loadEntireFile As Boolean, ByVal bufferSizeMs As Integer, ByVal resampleOutputRate As Integer, ByVal upmixToChannelCount As Integer, ByVal forceUse32BitOutput As Boolean, ByVal useLogarithmicVolume As Boolean)
            ' The buffer and 32-bit settings are just stored here; they take effect wherever later
            ' stream code reads them.
            Settings.PlayerSettings.LoadEntireFile = loadEntireFile
            Settings.PlayerSettings.BufferSizeMs = bufferSizeMs
            ' Set default sample format
            Settings.PlayerSettings.Output.DirectSound32BitOutput = forceUse32BitOutput
            ' A change to the resample rate or upmix count stops current playback at once, if play
            ' has started, before the new values are stored.
            If (resampleOutputRate <> Settings.PlayerSettings.Dsp.ResampleRate OrElse upmixToChannelCount <> Settings.PlayerSettings.Dsp.UpmixChannelCount) Then
                If playHasStarted Then StopNow(False)
                Settings.PlayerSettings.Dsp.ResampleRate = resampleOutputRate
                Settings.PlayerSettings.Dsp.UpmixChannelCount = upmixToChannelCount
            End If
            If useLogarithmicVolume <> Settings.PlayerSettings.LogarithmicVolume Then
                Settings.PlayerSettings.LogarithmicVolume = useLogarithmicVolume
                Dim suspendedFile As MediaFile = Nothing
                ' SetSuspended returns the file to resume afterwards. Nothing means nothing was
                ' playing and nothing is restored.
                If PlayHasStarted Then suspendedFile = SetSuspended(True, CurrentMedia)
                Bass.BASS_SetConfig(Bass.BASSConfig.BASS_CONFIG_CURVE_VOL, Settings.PlayerSettings.LogarithmicVolume)
                If suspendedFile IsNot Nothing Then SetSuspended(False, suspendedFile)
            End If
        End Sub

        ''' <summary>
        ''' Passing Nothing frees the previous unmanaged buffer and clears the field. Otherwise it
        ''' builds "host:port", or "user:password@host:port" when a user name is present. The
        ''' address part is empty when Address is Nothing.
        ''' </summary>
        Public Shared Sub SetProxy(ByVal proxy As WebProxy)
            If proxy Is Nothing Then
                If httpProxy <> IntPtr.Zero Then Marshal.FreeHGlobal(httpProxy)
                httpProxy = IntPtr.Zero
                Exit Sub
            End If
            Dim addr As String = If(proxy.Address Is Nothing, "", proxy.Address.Host + ":" + CStr(proxy.Address.Port))
            Dim credentials As NetworkCredential = DirectCast(proxy.Credentials, NetworkCredential)
            If (credentials IsNot Nothing) AndAlso (credentials.UserName.Length > 0) Then addr = credentials.UserName + ":" + credentials.Password + "@" + addr
            ' The unmanaged ANSI buffer stays in httpProxy after the call and is freed when
            ' the proxy is set to Nothing or replaced.
            Dim previousProxy As IntPtr = httpProxy
            httpProxy = Marshal.StringToHGlobalAnsi(addr)
            Bass.BASS_SetConfigPtr(Bass.BASSConfig.BASS_CONFIG_NET_PROXY, httpProxy)
            ' The old buffer is freed only after BASS has been handed the new pointer, so the
            ' configured value never points at released memory.
            If previousProxy <> IntPtr.Zero Then Marshal.FreeHGlobal(previousProxy)
        End Sub

        ''' <summary>
        ''' Does nothing without an open stream. It recomputes the gain for CurrentMedia, then
        ''' reruns the equaliser path because that path also reapplies amplification.
        ''' </summary>
        Public Shared Sub UpdateReplayGain()
            If currentStream Is Nothing OrElse currentStream.IsStreamOpened = False Then Exit Sub
            currentStream.ReplayGainAmplification = GetReplayGainValue(CurrentMedia)
            UpdateEqualiser(Settings.PlayerSettings.Dsp.EqualiserEnabled)
        End Sub

        Public Shared Sub UpdateEqualiser(ByVal enabled As Boolean)
            ' Uses the equaliser saved as the default name.
            UpdateEqualiser(EqualiserManager.GetSettings(Settings.PlayerSettings.Dsp.DefaultEqualiserName), enabled)
        End Sub

        ''' <summary>
        ''' Disabling clears the equaliser only if it is currently enabled. Enabling loads BassFx
        ''' first and applies the named settings. The enabled-changed event fires only on real
        ''' transitions. equaliser is dereferenced on both paths, because its name is always stored
        ''' as the default.
        ''' </summary>
        Public Shared Sub UpdateEqualiser(ByVal equaliser As EqualiserSettings, ByVal enabled As Boolean)
            If enabled = False Then
                If Settings.PlayerSettings.Dsp.EqualiserEnabled Then
                    ApplyEqualiserSettings(currentStream, Nothing, currentMusicFile)
                    Settings.PlayerSettings.Dsp.EqualiserEnabled = False
                    OnEqualiserEnabledChanged()
                End If
            Else
                Bass.BassFx.Load()
                ApplyEqualiserSettings(currentStream, equaliser.Name, currentMusicFile)
                If Settings.PlayerSettings.Dsp.EqualiserEnabled = False Then
                    Settings.PlayerSettings.Dsp.EqualiserEnabled = True
                    OnEqualiserEnabledChanged()
                End If
            End If
            ' Amplification is reapplied after every equaliser change whenever the stream is open.
            If currentStream IsNot Nothing AndAlso currentStream.IsStreamOpened Then ApplyAmplification(currentStream)
            Settings.PlayerSettings.Dsp.DefaultEqualiserName = equaliser.Name
        End Sub

        ''' <summary>
        ''' Under UPnP, DSPs attach to the current decoding stream, or 0 when none exists; every
        ''' other API uses the shared output stream handle. Callers treat 0 as "no stream" and skip
        ''' attaching or removing.
        ''' </summary>
        Private Shared Function GetDspStreamHandle() As Integer
            If Settings.PlayerSettings.Output.Api <> DeviceOutputApi.Upnp Then Return SoundStream.OutputStreamHandle
            If currentStream Is Nothing Then Return 0
            Return currentStream.Handle
        End Function

        Public Shared Sub UpdateStereoBalance(ByVal balance As Single)
            ' An unchanged balance makes no BASS call.
            If balance = Settings.PlayerSettings.Dsp.StereoBalance Then Exit Sub
            SoundStream.SetStereoBalance(GetDspStreamHandle(), balance)
            Settings.PlayerSettings.Dsp.StereoBalance = balance
        End Sub

        ''' <summary>
        ''' DspLastActive is the remembered set of active DSPs. Each DspState is enabled only when
        ''' enabling globally and its Id is in that set. Disabling stops and detaches every chain
        ''' DSP; enabling restarts and reattaches only the remembered ones and leaves the rest
        ''' untouched.
        ''' </summary>
        Public Shared Sub UpdateAllDsp(ByVal enabled As Boolean)
            For Each dspInfo As DspState In Settings.PlayerSettings.Dsp.DspState
                dspInfo.Enabled = (enabled AndAlso Settings.PlayerSettings.Dsp.DspLastActive.Contains(dspInfo.Id))
            Next
            DspManager.SetEnabled(enabled)
            Dim streamHandle As Integer = GetDspStreamHandle()
            For Each dsp As Dsp In DspManager.DspChain
                If enabled = False Then
                    dsp.Stop()
                    dsp.Enabled = False
                    If streamHandle <> 0 Then dsp.RemoveFromStream()
                ElseIf Settings.PlayerSettings.Dsp.DspLastActive.Contains(dsp.Id) Then
                    dsp.Start()
                    If streamHandle <> 0 Then dsp.AssignToStream(streamHandle, currentMusicFile)
                    dsp.Enabled = True
                End If
            Next
        End Sub

        ''' <summary>
        ''' dsp is the edited instance and chainDsp the live one, matched by Id; an unknown Id does
        ''' nothing. A running DSP is reattached only if it was previously disabled, or if it is a
        ''' stereo enhancer or mono downmix, which are reattached even while already enabled.
        ''' </summary>
        Public Shared Sub UpdateDsp(ByVal dsp As Dsp, ByVal configure As Boolean)
            Dim streamHandle As Integer = GetDspStreamHandle()
            For Each chainDsp As Dsp In DspManager.DspChain
                If chainDsp.Id = dsp.Id Then
                    If Not dsp.Enabled Then
                        chainDsp.Stop()
                        If streamHandle <> 0 Then chainDsp.RemoveFromStream()
                    Else
                        chainDsp.Start()
                        If configure Then chainDsp.Configure()
                        If streamHandle <> 0 Then
                            If chainDsp.Enabled = False OrElse dsp.Category = DspCategory.StereoEnhancer OrElse dsp.Category = DspCategory.DownmixMono Then chainDsp.AssignToStream(streamHandle, currentMusicFile)
                        End If
                    End If
                    ' The enabled flag is copied after the attach decision, so that decision sees
                    ' the chain entry's old state.
                    chainDsp.Enabled = dsp.Enabled
                    Exit Sub
                End If
            Next
        End Sub

        ''' <summary>
        ''' Copies new ranks onto the matching chain DSPs, reattaching each changed one on the live
        ''' stream, then reorders the chain if any rank changed.
        ''' </summary>
        Public Shared Sub UpdateDsp(ByVal ParamArray dsp() As Dsp)
            Dim streamHandle As Integer = GetDspStreamHandle()
            Dim rankModified As Boolean
            For Each chainDsp As Dsp In DspManager.DspChain
                For Each d As Dsp In dsp
                    If chainDsp.Id = d.Id Then
                        If d.Rank = chainDsp.Rank Then Exit For
                        rankModified = True
                        chainDsp.Rank = d.Rank
                        ' With no stream, only the rank is updated.
                        If streamHandle = 0 Then Exit For
                        chainDsp.RemoveFromStream()
                        chainDsp.AssignToStream(streamHandle, currentMusicFile)
                        Exit For
                    End If
                Next
            Next
            If rankModified Then
                Dim updatedChain As List(Of Dsp) = New List(Of Dsp)
                For Each chainDsp As Dsp In DspManager.DspChain
                    Dim inserted As Boolean = False
                    ' This is a stable insertion sort: each DSP goes after the last entry whose
                    ' rank is not above its own, so equal ranks keep their previous order.
                    ' Example: ranks 3,1,3,2 become 1,2,3,3, with the two 3s in their original
                    ' order.
                    For i As Integer = updatedChain.Count - 1 To 0 Step -1
                        If chainDsp.Rank >= updatedChain(i).Rank Then
                            inserted = True
                            updatedChain.Insert(i + 1, chainDsp)
                            Exit For
                        End If
                    Next
                    If Not inserted Then updatedChain.Insert(0, chainDsp)
                Next
                DspManager.DspChain.Clear()
                DspManager.DspChain.AddRange(updatedChain)
            End If
        End Sub
#End Region

#Region "Transport Methods"

        Public Shared Sub SetCurrentMedia(ByVal file As MediaFile)
            ' The player keeps file.Clone() rather than the caller's instance; Nothing clears it.
            currentMusicFile = If(file Is Nothing, Nothing, file.Clone())
        End Sub

        Public Shared Function GetPreviousPlaylistFile() As MediaFile
            ' Nothing when no streamed playlist is active; otherwise the neighbour at offset -1,
            ' or +1 in the next method.
            Return If(currentStreamedPlaylist Is Nothing, Nothing, GetNextPlaylistTrack(-1))
        End Function

        Public Shared Function GetNextPlaylistFile() As MediaFile
            Return If(currentStreamedPlaylist Is Nothing, Nothing, GetNextPlaylistTrack(1))
        End Function

        Public Shared Sub Load(ByVal file As MediaFile, ByVal initialPosition As TimePoint)

            ' Any streamed playlist is dropped. originalMusicFile keeps the caller's instance,
            ' while the working copy is a clone.
            currentStreamedPlaylist = Nothing
            originalMusicFile = file
            ' A missing file or empty URL clears the media, the stream and the seek flag.
            If file Is Nothing OrElse file.Url.IsEmpty Then
                currentMusicFile = Nothing
                currentStream = Nothing
                currentFileIsSeekSupported = False
                Exit Sub
            End If
            ' Only continuous streams are treated as unseekable.
            currentFileIsSeekSupported = file.IsContinuousStream = False
            currentMusicFile = file.Clone()
            ' A non-playable file, or an initial position of zero, records the media without
            ' opening a stream; the stream is opened later.
            If file.IsPlayable = False OrElse initialPosition = TimePoint.Zero Then
                currentStream = Nothing
                Exit Sub
            End If
            currentStream = OpenStream(currentMusicFile, Settings.PlayerSettings.Dsp.TrimSilence, False)
            If currentStream IsNot Nothing AndAlso currentStream.IsStreamOpened Then
                ' The equaliser is applied before amplification, the same order UpdateEqualiser
                ' uses.
                ApplyEqualiser(currentStream)
                ApplyAmplification(currentStream)
                PlayState = PlayState.Paused
                ' Unlocked before seeking, because SetPosition exits while positionLocked is set.
                positionLocked = False
                ' -1 means leave the stream at its start without seeking.
                If initialPosition <> -1 Then SetPosition(CLng(initialPosition), False, False)
                ' The position timer fires immediately and then every 75 ms.
                playPositionTimer.Change(0, 75)
            End If
        End Sub

        ''' <summary>
        ''' Resets play-time accounting so that ms counts as already played from now on, then seeks
        ''' with a flush and without resuming.
        ''' </summary>
        Public Shared Sub ResumePosition(ByVal ms As Integer)
            playStartTime = Date.UtcNow
            accumulatedPlayTime = ms
            SetPosition(ms, True, False)
        End Sub

        Public Shared Sub SetPosition(ByVal ms As Long, ByVal flush As Boolean, ByVal [resume] As Boolean)
            ' The public overload never forces a real reposition.
            SetPosition(ms, flush, [resume], False)
        End Sub

#End Region

#Region "private execute"

        Private Shared Sub SetPosition(ByVal ms As Long, ByVal flush As Boolean, ByVal [resume] As Boolean, ByVal forcePosition As Boolean)
            Dim stream As SoundStream = currentStream
            If stream Is Nothing OrElse positionLocked Then Exit Sub
            Dim jumpPosition As Long = ms
            ' Except for single-file UPnP output, the requested time is offset by the stream's
            ' start position.
            If UpnpOutputSingleFile = False Then jumpPosition += stream.StartTimeMsPosition
            ' For high-latency media or single-file UPnP, an unforced call only records the
            ' position: it is clamped to DurationAdjusted, the byte position excludes
            ' PartialFileDecodedByteOffset, and the event is raised. The actual reopen happens in
            ' the TimePoint overload.
            If CurrentMediaIsHighLatency OrElse UpnpOutputSingleFile Then
                If forcePosition = False Then
                    'don't reposition the stream if latency is high, just update the current position which get read by Position
                    Dim duration As Duration = CurrentMedia.DurationAdjusted
                    If jumpPosition > duration.MilliSeconds Then jumpPosition = duration.MilliSeconds
                    lastTrackMsPosition = CInt(jumpPosition)
                    lastTrackBytePosition = stream.SecondsToBytes(jumpPosition / 1000) - stream.PartialFileDecodedByteOffset
                    lastTrackPositionUnchangedCount = 0
                    OnPositionChanged()
                    Exit Sub
                End If
            End If
            Dim jumpPositionBytes As Long = stream.SecondsToBytes((jumpPosition / 1000))
            Dim byteLength As Long = stream.SecondsToBytes(1)
            ' Targets within the last second are clamped to one second before the end. This call
            ' passes a byte position, while the other branch passes seconds. Example: a 10 s
            ' stream and a 9.5 s target seek to the 9 s byte offset.
            If jumpPositionBytes >= stream.Length - byteLength Then
                stream.SetPosition(stream.Length - byteLength, flush, [resume])
                'otherwise we can end up strangely jumping around at the end of a track
            Else
                stream.SetPosition(jumpPosition / 1000.0F, flush, [resume])
            End If
            Dim newTrackPosition As Long = stream.GetPosition()
            ' The change is reported only when the byte position actually moved, which also resets
            ' the unchanged counter.
            If newTrackPosition <> lastTrackBytePosition Then
                lastTrackPositionUnchangedCount = 0
                lastTrackBytePosition = newTrackPosition
                OnPositionChanged()
            End If
        End Sub

        ''' <summary>
        ''' Seeks in a remote file by reopening it at an estimated byte offset instead of seeking
        ''' the live stream. Plugin streams go through the forced private overload instead.
        ''' </summary>
        Public Shared Sub SetPosition(ByVal ms As TimePoint)
            Dim stream As SoundStream = currentStream
            Dim file As MediaFile = CurrentMedia
            If stream Is Nothing OrElse file Is Nothing Then Exit Sub
            If stream.IsPluginStream Then
                SetPosition(ms.MilliSeconds, True, False, True)
                Exit Sub
            End If
            ' The buffering start and end events bracket the reopen; the Finally raises the end
            ' event even if reopening fails.
            OnBufferingStart(file)
            Try
                Dim detectEos As Boolean = stream.DetectEndOfStreamFromPosition
                Dim byteOffset As Integer = CInt(Bass.BASS_StreamGetFilePosition(stream.Handle, Bass.BASSMode.BASS_FILEPOS_START))
                Dim extraBytes As Integer
                ' A negative time means "continue from the cache": the offset is the existing
                ' partial offset plus the current byte position, and the time is made positive.
                If ms.MilliSeconds < 0 Then
                    'hook into cache to exact offet
                    extraBytes = stream.PartialFileByteOffset + CInt(Bass.BASS_StreamGetFilePosition(stream.Handle, Bass.BASSMode.BASS_POS_BYTES))
                    ms.MilliSeconds = Math.Abs(ms.MilliSeconds)
                Else
                    ' Otherwise the offset is proportional to the time. Example: 60000 of 240000
                    ' ms in an 8,000,000 byte file gives 2,000,000.
                    Dim fileSize As Long = MusicBee.Net.HttpSession.RequestContentLength(file.Url, CType(2500, Duration))
                    Dim positionFraction As Double = CDbl(ms.MilliSeconds) / CDbl(file.DurationAdjusted.MilliSeconds)
                    extraBytes = CInt(fileSize * positionFraction)
                End If
                ' The old stream and the output stream clone are released before the new stream
                ' opens.
                Call FreeStream(stream)
                SoundStream.OutputStreamHandle = 0
                SoundStream.CloseOutputStreamClone()
                stream = New SoundStream
                OpenStream(stream, file, False, False, False, False, byteOffset + extraBytes)
                ' The recorded offsets let position code map the partial stream back to track
                ' time. The end-of-stream detection flag is carried over from the old stream.
                stream.PartialFileByteOffset = byteOffset + extraBytes
                stream.DetectEndOfStreamFromPosition = detectEos
                stream.PartialFileMsOffset = CInt(ms)
                stream.PartialFileDecodedByteOffset = Bass.BASS_ChannelSeconds2Bytes(stream.Handle, ms.MilliSeconds / 1000)
                ' currentStream is replaced only after the new stream is opened and configured.
                currentStream = stream
                lastTrackBytePosition = currentStream.GetPosition()
                lastTrackPositionUnchangedCount = 0
            Finally
                OnBufferingEnd(file)
            End Try
        End Sub

        ''' <summary>
        ''' value is a fraction of DurationAdjusted clamped to 0..1. Example: 0.25 of 200000 ms
        ''' gives 50000. It is ignored without media or for continuous streams. A playing track is
        ''' suspended around the seek and resumed afterwards.
        ''' </summary>
        Public Shared Sub SetRelativePosition(ByVal value As Double)
            Dim media As MediaFile = CurrentMedia
            If media Is Nothing OrElse media.IsContinuousStream Then Exit Sub
            Dim originalPlaystate As PlayState = PlayState
            If originalPlaystate = PlayState.Playing Then SetSuspended(True)
            If value < 0 Then value = 0
            If value > 1 Then value = 1
            Dim newPosition As Long = CLng(New TimePoint(CInt(media.DurationAdjusted.MilliSeconds * value)))
            SetPosition(newPosition, True, False)
            Select Case Settings.PlayerSettings.Output.Api
                Case DeviceOutputApi.WinampPlugin
                    ' The Winamp plugin needs the jump position sent separately, taken from
                    ' Position after the seek.
                    WinampOutputPlugin.SetJumpPosition(CInt(Position))
                Case DeviceOutputApi.Upnp
                    If UpnpOutputSingleFile Then
                        ' Single-file UPnP resumes if paused, then sends the position to the
                        ' renderer.
                        If PlayState = PlayState.Paused Then [Resume]()
                        PluginManager.UpnpOutputPlugin.RenderingDeviceSetPlayPosition(CInt(Position))
                    End If
                Case Else
                    ' High-latency storage only recorded the position above, so the TimePoint
                    ' overload performs the real reopen here.
                    If media.Storage.IsHighLatency Then SetPosition(New TimePoint(CInt(media.DurationAdjusted.MilliSeconds * value)))
            End Select
            If originalPlaystate = PlayState.Playing Then SetSuspended(False)
        End Sub
#End Region

    End Class

End Namespace
