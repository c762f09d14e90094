' Shows and edits the player settings: output API and sound device, buffering, resampling,
' upmixing, video player, Winamp input plugins and playback effects. The constructor loads
' Settings.PlayerSettings into the controls, and UpdateConfiguration writes them back,
' reinitialising the sound device only when the output target changed. The playerOutputApi list
' always holds DirectSound, ASIO and WASAPI at positions 0 to 2, followed by any UPnP devices,
' then any Winamp output plugins, and finally an import entry. The start-index fields record where
' each group begins. When the API changes, the device list is rebuilt, the previous API's
' selection is saved into the per-API selected-index fields, and the new API's remembered
' selection is restored. Most other handlers only set IsDirty or enable dependent controls.
Partial Friend NotInheritable Class SystemConfigurationPanel5
    Inherits Controls.SettingsPanel

    Public Sub New(ByVal parent As SystemConfigurationDialog)
        MyBase.New()
        Me.parentDialog = parent
        InitializeComponent()
        Localisation.SetTranslatedValues("Sys", Me.Controls)
        Me.nameCol.Width = 293
        ' The plugin list has a single fixed-width name column.
        Me.inputPluginsList.Columns = New Controls.ListView.ColumnHeader() {Me.nameCol}
        Me.playerBuffer.ButtonSize = Display.GetDpiScaledSize(New Size(8, 11))
        ScaleToFont()
        inputPluginsHeader.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        videoPlayerHeader.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        playerHeader.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        soundEffectsHeader.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        playerHeader.Font = Fonts.Bold
        inputPluginsHeader.Font = Fonts.Bold
        videoPlayerHeader.Font = Fonts.Bold
        soundEffectsHeader.Font = Fonts.Bold

        ' Handlers are attached before the saved values are loaded, so loading values below runs
        ' them. Setting playerOutputApi.SelectedIndex, for instance, fills playerSoundDevice
        ' through the handler.
        AddHandler playerStartupDoNothing.Click, AddressOf Me.playerStartup_Click
        AddHandler playerStartupResumePlayback.Click, AddressOf Me.playerStartup_Click
        AddHandler playerStartupResumePosition.Click, AddressOf Me.playerStartup_Click
        AddHandler Me.playerOutputApi.SelectedIndexChanged, AddressOf Me.playerOutputApi_SelectedIndexChanged
        AddHandler playerAsioConfigButton.Click, AddressOf Me.playerAsioConfigButton_Click
        AddHandler playerSoundDevice.SelectedIndexChanged, AddressOf Me.playerSoundDevice_SelectedIndexChanged
        AddHandler player32BitOutput.CheckedChanged, AddressOf Me.player32BitOutput_CheckedChanged
        AddHandler playerUpmixStereo.CheckedChanged, AddressOf Me.control_CheckChanged
        AddHandler playerMinimiseStutter.CheckedChanged, AddressOf Me.playerMinimiseStutter_CheckedChanged
        AddHandler playerBuffer.ValueChanged, AddressOf Me.playerBuffer_ValueChanged
        AddHandler playerLoadFile.CheckedChanged, AddressOf Me.playerLoadFile_CheckedChanged
        AddHandler Me.playerResampleOn.CheckedChanged, AddressOf Me.playerResampleOn_CheckedChanged
        AddHandler Me.videoPlayerWindows.Click, AddressOf Me.videoPlayerWindows_Click
        AddHandler Me.videoPlayerExternal.Click, AddressOf Me.videoPlayerExternal_Click
        AddHandler inputPluginsConfigureButton.Click, AddressOf Me.inputPluginsConfigureButton_Click
        AddHandler Me.inputPluginsWinampButton.Click, AddressOf Me.inputPluginsWinampButton_Click
        AddHandler effectsDspManagerButton.Click, AddressOf Me.effectsDspManagerButton_Click
        AddHandler Me.effectsCrossfade.CheckedChanged, AddressOf Me.effectsCrossfade_CheckedChanged
        AddHandler effectsCrossfadeValue.TextChanged, AddressOf Me.effectsCrossfadeValue_TextChanged
        AddHandler Me.effectDontCrossadeAlbum.CheckedChanged, AddressOf Me.effects_CheckedChanged
        AddHandler Me.effectCrossadeSkipTrack.CheckedChanged, AddressOf Me.effects_CheckedChanged
        AddHandler Me.effectsFadeIn.CheckedChanged, AddressOf Me.effects_CheckedChanged
        AddHandler Me.effectsFadeStop.CheckedChanged, AddressOf Me.effects_CheckedChanged
        AddHandler Me.effectsNormaliseStreamVolume.CheckedChanged, AddressOf Me.effects_CheckedChanged
        AddHandler Me.effectsTrimSilence.CheckedChanged, AddressOf Me.effects_CheckedChanged
        AddHandler Me.effectsReplayGainEnabled.CheckedChanged, AddressOf Me.effects_CheckedChanged
        AddHandler Me.effectsAddSilence.CheckedChanged, AddressOf Me.effectsAddSilence_CheckedChanged

        ' Each startup mode has its own radio button; None and any other value select "do
        ' nothing".
        Select Case Settings.PlayerSettings.StartupResumeMode
            Case Media.PlaybackStartupMode.ResumePlayback : playerStartupResumePlayback.Checked = true
            Case Media.PlaybackStartupMode.ResumePosition : playerStartupResumePosition.Checked = true
            Case Else : playerStartupDoNothing.Checked = true
        End Select

        ' The radio buttons are placed side by side after font scaling, each 8 pixels after the
        ' previous one.
        playerStartupResumePlayback.Left = playerStartupDoNothing.Right + 8
        playerStartupResumePosition.Left = playerStartupResumePlayback.Right + 8
        errorProvider.SetIconAlignment(playerSoundDevice, ErrorIconAlignment.MiddleRight)
        ' This must run before the checks below, because it sets outputPluginIndex and
        ' upnpPluginIndex.
        Me.InitialisePlayerOutputApi()
        playerAsioConfigButton.Font = Fonts.Small

        ' A saved plugin output whose plugin is no longer listed, or WASAPI on XP, falls back to
        ' DirectSound with device number -1.
        If Settings.PlayerSettings.Output.Api = Media.DeviceOutputApi.WinampPlugin AndAlso outputPluginIndex = -1 Then
            Settings.PlayerSettings.Output.SoundDeviceNumber = -1
            Settings.PlayerSettings.Output.Api = Media.DeviceOutputApi.DirectSound
        ElseIf Settings.EnvironmentSettings.OsVersion = WindowsVersion.XP AndAlso Settings.PlayerSettings.Output.Api = Media.DeviceOutputApi.Wasapi Then
            Settings.PlayerSettings.Output.SoundDeviceNumber = -1
            Settings.PlayerSettings.Output.Api = Media.DeviceOutputApi.DirectSound
        End If

        ' previousOutputApi starts as the saved API, so the handler knows which selection to save
        ' when the user first switches.
        previousOutputApi = Settings.PlayerSettings.Output.Api
        ' -1 means no remembered selection; below, only the saved API's slot is filled.
        selectedDirectSoundIndex = -1
        selectedAsioOutputIndex = -1
        selectedWasapiOutputIndex = -1

        Select Case previousOutputApi
            ' The remembered index is assigned before SelectedIndex, because setting SelectedIndex
            ' runs the handler, which reads it. ASIO treats the stored number as a list position,
            ' while WASAPI matches it against each device's DeviceNumber.
            Case Media.DeviceOutputApi.Asio : selectedAsioOutputIndex = Settings.PlayerSettings.Output.SoundDeviceNumber : playerOutputApi.SelectedIndex = 1
            Case Media.DeviceOutputApi.Wasapi : selectedWasapiOutputIndex = Settings.PlayerSettings.Output.SoundDeviceNumber : playerOutputApi.SelectedIndex = 2
            ' upnpPluginIndex and outputPluginIndex are -1 when the saved device or plugin wasn't
            ' found.
            Case Media.DeviceOutputApi.Upnp : playerOutputApi.SelectedIndex = upnpPluginIndex
            Case Media.DeviceOutputApi.WinampPlugin : playerOutputApi.SelectedIndex = outputPluginIndex
        End Select

        ' If no entry was selected above, DirectSound is used with the saved device number as the
        ' remembered position.
        If playerOutputApi.SelectedIndex = -1 Then
            selectedDirectSoundIndex = Settings.PlayerSettings.Output.SoundDeviceNumber
            ' On Vista or later, a stored number above 0 is reduced by one to give the list
            ' position; position 0 is the default-device entry. For example, a stored 3 selects
            ' position 2. On older versions the number is used unchanged.
            If selectedDirectSoundIndex > 0 AndAlso Settings.EnvironmentSettings.OsVersion >= WindowsVersion.Vista Then selectedDirectSoundIndex -= 1
            playerOutputApi.SelectedIndex = 0
        End If

        ' This is restored when the user picks the import entry, so that entry never stays
        ' selected.
        previousOutputApiIndex = playerOutputApi.SelectedIndex
        playerWasapiEventMode.Checked = Settings.PlayerSettings.Output.WasapiEventMode
        ' Stutter minimisation counts as on whenever the buffer is at least 2000 ms.
        playerMinimiseStutter.Checked = Settings.PlayerSettings.BufferSizeMs >= 2000
        playerLoadFile.Checked = Settings.PlayerSettings.LoadEntireFile
        ' The slider runs from 0 to 1 over 2000 to 30000 ms: value = (ms − 2000) / 28000, so 9000
        ' ms gives 0.25. The slider stays at 0 when the buffer is below 2000 ms or the whole file
        ' is loaded. UpdateConfiguration applies the reverse mapping.
        playerBuffer.Value = If(Settings.PlayerSettings.BufferSizeMs < 2000 OrElse Settings.PlayerSettings.LoadEntireFile, 0, (Settings.PlayerSettings.BufferSizeMs - 2000) / 28000)
        Me.SetPlayerBufferInfo()
        ' Any channel count above 0 checks the box; saving always writes 6.
        playerUpmixStereo.Checked = Settings.PlayerSettings.Dsp.UpmixChannelCount > 0
        playerResampleOn.Checked = Settings.PlayerSettings.Dsp.ResampleRate <> 0
        playerResampleRate.BeginUpdate()
        playerResampleRate.Clear()
        playerResampleRate.AddItems(Localisation.GetTranslation("Sys.msg.48K", "48K"), Localisation.GetTranslation("Sys.msg.96K", "96K"), Localisation.GetTranslation("Sys.msg.192K", "192K"))
        ' A rate of 192000 or more selects 192K, and 96000 or more selects 96K. Anything lower,
        ' including 0 (resampling off), selects 48K; for example 88200 shows 48K.
        Select Case Settings.PlayerSettings.Dsp.ResampleRate
            Case Is >= 192000 : playerResampleRate.SelectedIndex = 2
            Case Is >= 96000 : playerResampleRate.SelectedIndex = 1
            Case Else : playerResampleRate.SelectedIndex = 0
        End Select
        playerResampleRate.EndUpdate()
        inputPluginsList.FitHeight(2)
        ' Row 0 is always the MIDI SoundFont entry with no tag, and the handlers treat index 0
        ' specially. Winamp plugin rows follow in LoadedPlugins order, each tagged with its plugin
        ' info for ConfigPlugin.
        Me.inputPluginsList.AddItem(New Controls.ListViewItemData(If(Settings.PlayerSettings.SoundFontUrl.IsEmpty, "MIDI", "MIDI (" & Settings.PlayerSettings.SoundFontUrl.Filename & ")"), Nothing))

        For pluginIndex As Integer = 0 To Bass.BassWinamp.LoadedPlugins.Count - 1
            Me.inputPluginsList.AddItem(New Controls.ListViewItemData(Bass.BassWinamp.LoadedPlugins(pluginIndex).Name, Bass.BassWinamp.LoadedPlugins(pluginIndex)))
        Next

        ' The handler is attached just before row 0 is selected, so the configure button gets the
        ' "Set SoundFont" caption.
        AddHandler Me.inputPluginsList.SelectedIndexChanged, AddressOf Me.inputPluginsList_SelectedIndexChanged
        inputPluginsList.SelectedIndex = 0
        inputPluginsConfigureButton.Font = Fonts.Small
        inputPluginsWinampButton.Font = Fonts.Small
        ' The external player is chosen only when Windows' default is off and a location is
        ' stored; otherwise the Windows player is chosen.
        If (Not Settings.PlayerSettings.Output.VideoPlayerWindowsDefault AndAlso Not Settings.PlayerSettings.Output.VideoPlayerLocation.IsEmpty) Then videoPlayerExternal.Checked = True Else videoPlayerWindows.Checked = True
        videoPlayerLocation.EnableSelectorButton(AddressOf Me.videoPlayerLocationButton_Click)
        videoPlayerLocation.Text = Settings.PlayerSettings.Output.VideoPlayerLocation
        effectsCrossfade.Checked = Settings.PlayerSettings.Dsp.CrossfadeEnabled
        ' The crossfade period is shown in seconds with one decimal.
        effectsCrossfadeValue.Text = Settings.PlayerSettings.Dsp.CrossfadePeriod.Seconds.ToString("0.0")
        effectDontCrossadeAlbum.Checked = Settings.PlayerSettings.Dsp.CrossfadeExcludeAlbums
        effectCrossadeSkipTrack.Checked = Settings.PlayerSettings.Dsp.CrossfadeSkippedTracks
        effectsFadeIn.Checked = Settings.PlayerSettings.Dsp.FadeInPeriod.MilliSeconds > 0
        effectsFadeStop.Checked = Settings.PlayerSettings.Dsp.FadeSoundOnStop
        effectsSilencePeriod.Left = effectsAddSilence.Right + 2
        effectsAddSilence.Checked = Settings.PlayerSettings.Dsp.AddSilencePeriod.MilliSeconds > 0
        ' The period is shown in seconds, so 1500 ms becomes "1.5".
        effectsSilencePeriod.Text = (Settings.PlayerSettings.Dsp.AddSilencePeriod.MilliSeconds / 1000).ToString
        effectsSilenceLabel.Left = effectsSilencePeriod.Right + 6
        ' The silence field reuses the crossfade "seconds" label text.
        effectsSilenceLabel.Text = effectsSecondsLabel.Text
        effectsTrimSilence.Checked = Settings.PlayerSettings.Dsp.TrimSilence
        effectsNormaliseStreamVolume.Checked = Settings.PlayerSettings.Dsp.NormaliseStreamVolume
        effectsReplayGainEnabled.Checked = Settings.PlayerSettings.Dsp.ReplayGainEnabled
        effectsLogarithmicVolume.Checked = Settings.PlayerSettings.LogarithmicVolume
        effectsDspManagerButton.Font = Fonts.Small

        MusicBee.Controls.Form.FitToPrompts(New Win32Control() {videoPlayerExternal}, New Win32Control() {videoPlayerLocation})
        ' The effect controls are laid out left to right after the crossfade checkbox, each placed
        ' relative to the previous control's right edge.
        effectsCrossfadeValue.Left = effectsCrossfade.Right + 2
        effectsSecondsLabel.Left = effectsCrossfadeValue.Right + 5
        effectsFadeIn.Left = effectsSecondsLabel.Right + Display.DpiScaledPx(7)
    End Sub

    ''' <summary>
    ''' This is the API whose devices playerSoundDevice currently shows. The handler uses it to
    ''' decide which remembered selection to update before rebuilding the list.
    ''' </summary>
    Private previousOutputApi As Media.DeviceOutputApi
    ''' <summary>
    ''' This is the last real API entry selected; it is restored after the import entry is chosen.
    ''' </summary>
    Private previousOutputApiIndex As Integer
    ''' <summary>
    ''' UPnP entries start here in playerOutputApi, or -1 when there are none.
    ''' </summary>
    Private upnpPluginStartIndex As Integer
    ''' <summary>
    ''' This is the position of the saved UPnP device, or -1 if it wasn't found.
    ''' </summary>
    Private upnpPluginIndex As Integer
    ''' <summary>
    ''' Winamp output plugin entries start here, or -1 when none are installed. Any selected index
    ''' at or beyond it is treated as a plugin.
    ''' </summary>
    Private outputPluginStartIndex As Integer
    ''' <summary>
    ''' This is the position of the saved output plugin, or -1 if it wasn't found.
    ''' </summary>
    Private outputPluginIndex As Integer
    ''' <summary>
    ''' The remembered DirectSound list position, or -1.
    ''' </summary>
    Private selectedDirectSoundIndex As Integer
    ''' <summary>
    ''' The remembered ASIO list position, or -1.
    ''' </summary>
    Private selectedAsioOutputIndex As Integer
    ''' <summary>
    ''' The remembered WASAPI DeviceNumber (not a list position), or -1.
    ''' </summary>
    Private selectedWasapiOutputIndex As Integer
    ''' <summary>
    ''' Set by SelectWinampPlugin only when it copied the file, so a failed input-plugin import
    ''' deletes only its own copy and leaves an existing file in place.
    ''' </summary>
    Private pluginFileCopied As Boolean
    Private ReadOnly nameCol As New Controls.ListView.ColumnHeader
    ''' <summary>
    ''' {0} is replaced with "ASIO" or "WASAPI" when the warning is shown next to the device list.
    ''' </summary>
    Private ReadOnly exclusiveMessage As String = Localisation.GetTranslation("Sys.msg.OutputExc", "WARNING: {0} is exclusive and no other applications will be able to access the sound output device while MusicBee plays a track. To release the device, you need to stop (not pause) playback.")
    Private ReadOnly restartMessage As String = Localisation.GetTranslation("Sys.msg.Rartte", "Requires a restart to take effect")
    Private ReadOnly parentDialog As SystemConfigurationDialog

    ''' <summary>
    ''' Rebuilds playerOutputApi and recomputes the start and selected indexes for the UPnP and
    ''' plugin groups. For example, with no UPnP devices and two plugins, the plugins sit at 3 and
    ''' 4, outputPluginStartIndex is 3, and the import entry is at 5.
    ''' </summary>
    Private Sub InitialisePlayerOutputApi()
        playerOutputApi.BeginUpdate()
        playerOutputApi.Clear()
        playerOutputApi.AddItems(Localisation.GetTranslation("Sys.ctl.8655BB38", "DirectSound"), Localisation.GetTranslation("Sys.ctl.5A4B4342", "ASIO"), Localisation.GetTranslation("Sys.ctl.F0E913CB", "WASAPI"))
        upnpPluginStartIndex = -1
        upnpPluginIndex = -1

        If Not PluginManager.UpnpOutputPlugin Is Nothing Then
            Dim upnpDevices As String() = PluginManager.UpnpOutputPlugin.GetRenderingDevices

            ' If the UPnP plugin reports no devices but a UPnP device is saved by name, that name
            ' is added as a single entry so the saved selection still shows.
            If upnpDevices.Length = 0 Then
                If Settings.PlayerSettings.Output.Api = Media.DeviceOutputApi.Upnp AndAlso Not Settings.PlayerSettings.Output.UpnpDeviceName Is Nothing Then
                    upnpPluginStartIndex = playerOutputApi.ItemCount
                    upnpPluginIndex = upnpPluginStartIndex
                    playerOutputApi.AddItem(Settings.PlayerSettings.Output.UpnpDeviceName)
                End If
            Else
                upnpPluginStartIndex = playerOutputApi.ItemCount

                For Each upnpDevice As String In upnpDevices
                    ' Names are matched ignoring case; if several match, the last one wins.
                    If String.Compare(upnpDevice, Settings.PlayerSettings.Output.UpnpDeviceName, StringComparison.OrdinalIgnoreCase) = 0 Then upnpPluginIndex = playerOutputApi.ItemCount
                    playerOutputApi.AddItem(upnpDevice)
                Next
            End If
        End If

        outputPluginStartIndex = -1
        outputPluginIndex = -1

        For Each plugin As Bass.WinampPluginInfo In Media.Player.WinampOutputPlugin.GetPlugins
            ' The start index is recorded at the first plugin, so it stays -1 when none are
            ' installed.
            If outputPluginStartIndex = -1 Then outputPluginStartIndex = playerOutputApi.ItemCount
            If plugin.Url = Settings.PlayerSettings.Output.PluginUrl Then outputPluginIndex = playerOutputApi.ItemCount
            playerOutputApi.AddItem(plugin)
        Next

        ' The import entry is always last, and the handler identifies it as ItemCount − 1.
        playerOutputApi.AddItem(Localisation.GetTranslation("Sys.msg.ImpWinOut", "Import Winamp Output Plugin..."))
        playerOutputApi.EndUpdate()
    End Sub

    ''' <summary>
    ''' Writes the panel's values to Settings and the player.
    ''' </summary>
    Public Overrides Sub UpdateConfiguration()
        If True = playerStartupResumePlayback.Checked Then
            Settings.PlayerSettings.StartupResumeMode = Media.PlaybackStartupMode.ResumePlayback
        ElseIf True = playerStartupResumePosition.Checked Then
            Settings.PlayerSettings.StartupResumeMode = Media.PlaybackStartupMode.ResumePosition
        Else
            Settings.PlayerSettings.StartupResumeMode = Media.PlaybackStartupMode.None
        End If

        Dim api As Media.DeviceOutputApi
        Dim upnpDevice As String = Nothing, pluginUrl As Url = Url.Empty
        Dim soundDeviceNumber As Integer, soundDeviceName As String

        ' Index 0 or below (including -1) means DirectSound, 1 means ASIO and 2 means WASAPI.
        ' Higher entries are plugins when they sit at or after outputPluginStartIndex, and UPnP
        ' devices otherwise.
        Select Case playerOutputApi.SelectedIndex
            Case Is <= 0 : api = Media.DeviceOutputApi.DirectSound
            Case 1 : api = Media.DeviceOutputApi.Asio
            Case 2 : api = Media.DeviceOutputApi.Wasapi : Settings.PlayerSettings.Output.WasapiEventMode = playerWasapiEventMode.Checked
            Case Else
                If outputPluginStartIndex <> -1 AndAlso playerOutputApi.SelectedIndex >= outputPluginStartIndex Then
                    api = Media.DeviceOutputApi.WinampPlugin
                    pluginUrl = CType(DirectCast(playerOutputApi.SelectedItem, Bass.WinampPluginInfo).Url, Url)
                Else
                    api = Media.DeviceOutputApi.Upnp
                    upnpDevice = playerOutputApi.SelectedItem.ToString
                End If
        End Select

        ' The DirectSound default entry, UPnP and plugins all store device number -1 with no name.
        ' For ASIO, WASAPI and specific DirectSound devices, the number and name come from the
        ' selected OutputDevice.
        If (api = Media.DeviceOutputApi.DirectSound AndAlso playerSoundDevice.SelectedIndex <= 0) OrElse api = Media.DeviceOutputApi.Upnp OrElse api = Media.DeviceOutputApi.WinampPlugin Then
            soundDeviceNumber = -1
            soundDeviceName = Nothing
        Else
            soundDeviceNumber = DirectCast(playerSoundDevice.SelectedItem, Media.OutputDevice).DeviceNumber
            soundDeviceName = DirectCast(playerSoundDevice.SelectedItem, Media.OutputDevice).Name
        End If

        ' The sound device is reinitialised only if the API, device number, UPnP device name
        ' (ignoring case) or plugin URL differs from the saved settings.
        If api <> Settings.PlayerSettings.Output.Api OrElse soundDeviceNumber <> Settings.PlayerSettings.Output.SoundDeviceNumber OrElse (api = Media.DeviceOutputApi.Upnp AndAlso String.Compare(upnpDevice, Settings.PlayerSettings.Output.UpnpDeviceName, StringComparison.OrdinalIgnoreCase) <> 0) OrElse (api = Media.DeviceOutputApi.WinampPlugin AndAlso pluginUrl <> Settings.PlayerSettings.Output.PluginUrl) Then
            ' The FFT capture flag is read before the switch and written back afterwards, so the
            ' value in effect beforehand is kept.
            Dim fftLookupSetting As Boolean = Media.Player.CaptureFftData
            ' Playback stops only when the API or the UPnP or plugin target changes; a new device
            ' number under the same API does not stop it. Errors from Stop are ignored so the
            ' switch is still attempted.
            If api <> Settings.PlayerSettings.Output.Api OrElse (api = Media.DeviceOutputApi.Upnp AndAlso String.Compare(upnpDevice, Settings.PlayerSettings.Output.UpnpDeviceName, StringComparison.OrdinalIgnoreCase) <> 0) OrElse (api = Media.DeviceOutputApi.WinampPlugin AndAlso pluginUrl <> Settings.PlayerSettings.Output.PluginUrl) Then
                Try
                    Media.PlayManager.Stop(-1)
                Catch
                End Try
            End If

            Try
                Media.Player.SetSoundDevice(api, upnpDevice, pluginUrl, soundDeviceNumber, soundDeviceName, MusicBeeApplication.MainWindow.Handle)
            Catch ex As PlayerException
                MusicBee.Controls.ConfirmationDialog.ShowError(String.Format(Localisation.GetTranslation("Sys.msg.Utitod", "Unable to initialise the output device - restart MusicBee and try again ({0})"), ex.ErrorCode.ToString))
            End Try

            Media.Player.CaptureFftData = fftLookupSetting
        End If

        Dim resampleRate As Integer
        Dim upmixChannelCount As Integer
        Dim stutterBufferSizeMs As Integer

        ' Unchecked gives 0, index 1 gives 96000, index 2 gives 192000, and anything else gives
        ' 48000.
        If Not playerResampleOn.Checked Then
            resampleRate = 0
        Else
            Select Case playerResampleRate.SelectedIndex
                Case 1 : resampleRate = 96000
                Case 2 : resampleRate = 192000
                Case Else : resampleRate = 48000
            End Select
        End If

        If Not playerUpmixStereo.Checked Then
            upmixChannelCount = 0
        Else
            upmixChannelCount = 6
        End If

        ' This reverses the constructor's slider mapping: a value of 0.25 gives 2000 + 7000 = 9000
        ' ms. When stutter minimisation is unchecked, 0 is used.
        stutterBufferSizeMs = If(playerMinimiseStutter.Checked, 2000 + CInt(playerBuffer.Value * 28000), 0)
        Media.Player.SetConfig(playerLoadFile.Checked, stutterBufferSizeMs, resampleRate, upmixChannelCount, player32BitOutput.Checked, effectsLogarithmicVolume.Checked)
        Settings.PlayerSettings.Output.VideoPlayerWindowsDefault = videoPlayerWindows.Checked
        Settings.PlayerSettings.Output.VideoPlayerLocation = CType(videoPlayerLocation.Text.Trim, Url)
        Settings.PlayerSettings.Dsp.CrossfadeEnabled = effectsCrossfade.Checked

        Dim crossfadeSeconds As Double

        ' Text that doesn't parse as a number falls back to 5 seconds; "2.5" becomes 2500 ms.
        If Not Double.TryParse(effectsCrossfadeValue.Text, crossfadeSeconds) Then crossfadeSeconds = 5
        Settings.PlayerSettings.Dsp.CrossfadePeriod = New Duration(CInt(crossfadeSeconds * 1000))

        ' Unchecked clears fade-in. Checked with no existing period sets 500 ms; otherwise the
        ' existing period is kept.
        If Not effectsFadeIn.Checked Then
            Settings.PlayerSettings.Dsp.FadeInPeriod = Duration.Zero
        ElseIf Settings.PlayerSettings.Dsp.FadeInPeriod.MilliSeconds = 0 Then
            Settings.PlayerSettings.Dsp.FadeInPeriod = New Duration(500)
        End If

        Settings.PlayerSettings.Dsp.CrossfadeExcludeAlbums = effectDontCrossadeAlbum.Checked
        Settings.PlayerSettings.Dsp.CrossfadeSkippedTracks = effectCrossadeSkipTrack.Checked
        Settings.PlayerSettings.Dsp.FadeSoundOnStop = effectsFadeStop.Checked
        Settings.PlayerSettings.Dsp.TrimSilence = effectsTrimSilence.Checked

        Dim addSilencePeriod As Double

        ' The period is stored only when the box is checked and the text parses; otherwise it is
        ' set to zero.
        If effectsAddSilence.Checked AndAlso Double.TryParse(effectsSilencePeriod.Text, addSilencePeriod) Then
            Settings.PlayerSettings.Dsp.AddSilencePeriod = New Duration(CInt(addSilencePeriod * 1000))
        Else
            Settings.PlayerSettings.Dsp.AddSilencePeriod = Duration.Zero
        End If

        Settings.PlayerSettings.Dsp.NormaliseStreamVolume = effectsNormaliseStreamVolume.Checked
        Settings.PlayerSettings.Dsp.ReplayGainEnabled = effectsReplayGainEnabled.Checked
    End Sub

    ''' <summary>
    ''' Rebuilds playerSoundDevice for the newly selected API and restores that API's remembered
    ''' selection. It also updates the 32 bit and WASAPI event-mode controls.
    ''' </summary>
    Private Sub playerOutputApi_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        IsDirty = True
        Me.SetPlayerControlVisibility()
        ' This clears the exclusive-mode warning; the ASIO and WASAPI branches set it again.
        errorProvider.SetError(playerSoundDevice, "")

        Select Case playerOutputApi.SelectedIndex
            Case 0
                ' Before the device list is replaced, the selection of the API being left is
                ' remembered, so switching back restores it. This is skipped during construction.
                If IsHandleCreated Then
                    If previousOutputApi = Media.DeviceOutputApi.Wasapi Then
                        selectedWasapiOutputIndex = DirectCast(playerSoundDevice.SelectedItem, Media.OutputDevice).DeviceNumber
                    ElseIf previousOutputApi = Media.DeviceOutputApi.Asio Then
                        selectedAsioOutputIndex = playerSoundDevice.SelectedIndex
                    End If

                    previousOutputApi = Media.DeviceOutputApi.DirectSound
                End If

                Dim directSoundIndex As Integer
                playerSoundDevice.BeginUpdate()
                playerSoundDevice.Clear()
                playerSoundDevice.AddItem(Localisation.DefaultDeviceName)

                For Each device As Media.OutputDevice In Media.Player.GetDirectSoundDevices
                    playerSoundDevice.AddItem(device)
                Next

                playerSoundDevice.EndUpdate()

                ' A remembered position of -1, or one outside the rebuilt list, selects position
                ' 0, the default device.
                If selectedDirectSoundIndex = -1 Then
                    directSoundIndex = 0
                Else
                    directSoundIndex = selectedDirectSoundIndex
                    If directSoundIndex < 0 OrElse directSoundIndex >= playerSoundDevice.ItemCount Then directSoundIndex = 0
                End If

                previousOutputApiIndex = 0
                playerSoundDevice.SelectedIndex = directSoundIndex
            Case 1
                Try
                    Dim outputDevices As List(Of Media.OutputDevice) = Media.Player.GetAsioOutputDevices

                    ' With no ASIO devices the selection goes back to DirectSound, which runs this
                    ' handler again for index 0 before the message is shown.
                    If outputDevices.Count = 0 Then
                        playerOutputApi.SelectedIndex = 0
                        MusicBee.Controls.ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Sys.msg.NAdwd", "No ASIO devices were detected."))
                    Else
                        If IsHandleCreated Then
                            If previousOutputApi = Media.DeviceOutputApi.DirectSound Then
                                selectedDirectSoundIndex = playerSoundDevice.SelectedIndex
                            ElseIf previousOutputApi = Media.DeviceOutputApi.Wasapi Then
                                selectedWasapiOutputIndex = DirectCast(playerSoundDevice.SelectedItem, Media.OutputDevice).DeviceNumber
                            End If

                            previousOutputApi = Media.DeviceOutputApi.Asio
                        End If

                        playerSoundDevice.BeginUpdate()
                        playerSoundDevice.Clear()
                        playerSoundDevice.AddItems(outputDevices.ToArray)
                        playerSoundDevice.EndUpdate()
                        ' This branch only runs with at least one device, so the button ends up
                        ' enabled.
                        playerAsioConfigButton.Enabled = outputDevices.Count > 0

                        If outputDevices.Count > 0 Then
                            Dim asioOutputIndex As Integer = selectedAsioOutputIndex
                            ' The remembered position is clamped to the new list, and position 0
                            ' is used otherwise.
                            If asioOutputIndex < 0 OrElse asioOutputIndex >= playerSoundDevice.ItemCount Then asioOutputIndex = 0
                            playerSoundDevice.SelectedIndex = asioOutputIndex
                            errorProvider.SetError(playerSoundDevice, String.Format(exclusiveMessage, "ASIO"))
                        End If

                        previousOutputApiIndex = 1
                    End If
                Catch ex As DllNotFoundException
                    playerOutputApi.SelectedIndex = 0
                    MusicBee.Controls.ConfirmationDialog.ShowError("BassAsio.dll is missing")
                End Try
            Case 2
                Try
                    Dim outputDevices As List(Of Media.OutputDevice) = Media.Player.GetWasapiOutputDevices

                    If outputDevices.Count = 0 Then
                        playerOutputApi.SelectedIndex = 0
                        MusicBee.Controls.ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Sys.msg.NWdwd", "No WASAPI devices were detected."))
                    Else
                        If IsHandleCreated Then
                            If previousOutputApi = Media.DeviceOutputApi.DirectSound Then
                                selectedDirectSoundIndex = playerSoundDevice.SelectedIndex
                            ElseIf previousOutputApi = Media.DeviceOutputApi.Asio Then
                                selectedAsioOutputIndex = playerSoundDevice.SelectedIndex
                            End If

                            previousOutputApi = Media.DeviceOutputApi.Wasapi
                        End If

                        Dim selectedIndex As Integer = 0
                        playerSoundDevice.BeginUpdate()
                        playerSoundDevice.Clear()

                        ' The WASAPI selection is found by DeviceNumber, so it follows the device
                        ' even if list order changes. If there is no match, position 0 is
                        ' selected.
                        For i As Integer = 0 To outputDevices.Count - 1
                            If outputDevices(i).DeviceNumber = selectedWasapiOutputIndex Then selectedIndex = i
                            playerSoundDevice.AddItem(outputDevices(i))
                        Next

                        playerSoundDevice.SelectedIndex = selectedIndex
                        playerSoundDevice.EndUpdate()
                        previousOutputApiIndex = 2
                        errorProvider.SetError(playerSoundDevice, String.Format(exclusiveMessage, "WASAPI"))
                    End If
                Catch ex As TypeInitializationException
                    playerOutputApi.SelectedIndex = 0
                    MusicBee.Controls.ConfirmationDialog.ShowError("basswasapi.dll is missing")
                End Try
            ' The handler is detached while the previous index is restored, so picking the import
            ' entry doesn't rebuild the device list; the import dialog then runs.
            Case playerOutputApi.ItemCount - 1
                RemoveHandler Me.playerOutputApi.SelectedIndexChanged, AddressOf Me.playerOutputApi_SelectedIndexChanged
                playerOutputApi.SelectedIndex = previousOutputApiIndex
                AddHandler Me.playerOutputApi.SelectedIndexChanged, AddressOf Me.playerOutputApi_SelectedIndexChanged
                Me.ImportWinampOutputPlugin()
            Case Else
                ' UPnP and plugin entries get a single placeholder device row.
                playerSoundDevice.Clear()
                playerSoundDevice.AddItem(Localisation.GetTranslation("Sys.msg.SetInPlug", "Configured in Plugin"))
                playerSoundDevice.SelectedIndex = 0
                previousOutputApiIndex = playerOutputApi.SelectedIndex
                previousOutputApi = Media.DeviceOutputApi.WinampPlugin
        End Select

        ' Outside DirectSound, 32 bit output is forced on and locked. DirectSound restores the
        ' saved preference, which runs player32BitOutput_CheckedChanged.
        If playerOutputApi.SelectedIndex <> 0 Then
            player32BitOutput.Enabled = False
            player32BitOutput.Checked = True
        Else
            player32BitOutput.Enabled = True
            player32BitOutput.Checked = Settings.PlayerSettings.Output.DirectSound32BitOutput
        End If

        ' The 32 bit box is hidden for WASAPI, where the event-mode box is shown instead.
        player32BitOutput.Visible = playerOutputApi.SelectedIndex <> 2
        playerWasapiEventMode.Visible = playerOutputApi.SelectedIndex = 2
    End Sub

    Private Sub SetPlayerControlVisibility()
        ' The shared config button opens the ASIO editor at index 1 or the plugin's own
        ' configuration at any entry from outputPluginStartIndex on.
        playerAsioConfigButton.Enabled = playerOutputApi.SelectedIndex = 1 OrElse (outputPluginStartIndex <> -1 AndAlso playerOutputApi.SelectedIndex >= outputPluginStartIndex)
    End Sub

    Private Sub ImportWinampOutputPlugin()
        Dim pluginUrl As Url = Me.SelectWinampPlugin(Localisation.GetTranslation("Sys.msg.ImpWinOut", "Import Winamp Output Plugin..."), "Winamp Output Plugins|out_*.dll")

        ' If the user cancels or the plugin can't be added, only the config button is disabled and
        ' the list is left unchanged.
        If pluginUrl.IsEmpty OrElse Not Media.Player.WinampOutputPlugin.AddPlugin(pluginUrl) Then
            playerAsioConfigButton.Enabled = False
            Return
        End If

        ' The list is rebuilt with the handler detached. A fixed API (index below 3) stays
        ' selected; otherwise the first plugin entry is chosen, or DirectSound when no plugins
        ' exist.
        RemoveHandler Me.playerOutputApi.SelectedIndexChanged, AddressOf Me.playerOutputApi_SelectedIndexChanged
        Dim apiIndex As Integer = playerOutputApi.SelectedIndex
        Me.InitialisePlayerOutputApi()
        playerOutputApi.SelectedIndex = If(apiIndex < 3, apiIndex, If(outputPluginStartIndex = -1, 0, outputPluginStartIndex))
        AddHandler Me.playerOutputApi.SelectedIndexChanged, AddressOf Me.playerOutputApi_SelectedIndexChanged
        MusicBee.Controls.ConfirmationDialog.ShowInformation(String.Format(Localisation.GetTranslation("Sys.msg.Wininaaod", "Wimamp plugin: {0} is now available as an output device"), pluginUrl.Filename))
    End Sub

    Private Function SelectWinampPlugin(ByVal title As String, ByVal filter As String) As Url
        ' The file dialog starts in Winamp's Plugins folder when Winamp is installed under the x86
        ' Program Files folder, and in Program Files otherwise.
        Dim selectedPlugin As Url, winampFolder As FolderLocation = FolderLocation.BuildPath(FolderLocation.GetSpecialFolder(Environment.SpecialFolder.ProgramFilesX86), "Winamp")

        Using form As New OpenFileDialog()
            form.Title = title
            form.Filter = filter
            form.Multiselect = False
            If Win32.NativeIO.Directory.Exists(winampFolder) Then form.InitialDirectory = FolderLocation.BuildPath(winampFolder, "Plugins") Else form.InitialDirectory = FolderLocation.GetSpecialFolder(Environment.SpecialFolder.ProgramFiles)
            If form.ShowDialog(Me) = DialogResult.Cancel Then Return Url.Empty
            selectedPlugin = New Url(form.FileName)
        End Using

        Try
            ' The plugin is copied into a Plugins folder under the startup path in portable mode,
            ' or under the application data path otherwise. A file with the same name already
            ' there is reused rather than overwritten.
            Dim pluginFolder As FolderLocation = If(Settings.EnvironmentSettings.PortableMode, FolderLocation.BuildPath(Settings.EnvironmentSettings.StartupPath, "Plugins"), FolderLocation.BuildPath(Settings.EnvironmentSettings.ApplicationDataPath, "Plugins"))
            Dim pluginUrl As Url = FileLocation.BuildUrl(pluginFolder, selectedPlugin.Filename)
            pluginFileCopied = False
            If Not Win32.NativeIO.File.Exists(pluginUrl) Then Win32.NativeIO.File.Copy(selectedPlugin, pluginUrl, False, False) : pluginFileCopied = True
            Return pluginUrl
        Catch ex As Exception
            ' A copy failure is reported and Url.Empty is returned; callers check IsEmpty.
            MusicBee.Controls.ConfirmationDialog.ShowError(String.Format(Localisation.GetTranslation("EQ.msg.UtitWp", "Unable to import the Winamp plugin:{0}"), Environment.NewLine & ex.Message))
        End Try

        Return Url.Empty
    End Function

    Private Sub playerStartup_Click(ByVal sender As Object, ByVal e As EventArgs)
        IsDirty = True
    End Sub

    Private Sub playerAsioConfigButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        If playerOutputApi.SelectedIndex = 1 Then
            Me.EditAsioConfiguration()
        Else
            ' For a plugin, the pending settings are applied first so the plugin is the active
            ' output before its configuration opens. The cursor is restored even if applying
            ' fails.
            Cursor = Cursors.WaitCursor

            Try
                UpdateConfiguration()
            Finally
                Cursor = Cursors.Default
            End Try

            Media.Player.WinampOutputPlugin.Config(FindForm)
        End If
    End Sub

    Private Sub EditAsioConfiguration()
        ' The ASIO editor receives the device's list position and display text.
        Using form As New AsioConfigurationEditor(playerSoundDevice.SelectedIndex, playerSoundDevice.Text)
            form.ShowDialog(Me)
        End Using
    End Sub

    Private Sub playerSoundDevice_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        IsDirty = True
    End Sub

    Private Sub player32BitOutput_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Changes made before the handle exists are ignored.
        If IsHandleCreated Then
            IsDirty = True
        Else
            Return
        End If

        ' The warning appears only when 32 bit output is turned on under DirectSound.
        If playerOutputApi.SelectedIndex = 0 AndAlso player32BitOutput.Checked Then MusicBee.Controls.ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Sys.msg.Nascs3bo-d", "Not all sound cards support 32 bit output - disable this option if music files no longer play"))
    End Sub

    Private Sub playerMinimiseStutter_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        IsDirty = True
        playerBuffer.Enabled = playerMinimiseStutter.Checked AndAlso Not playerLoadFile.Checked
        playerLoadFile.Enabled = playerMinimiseStutter.Checked

        ' Turning it off resets the slider and unchecks load-file. Turning it on with the slider
        ' at 0 sets 3000/28000, which gives 2000 + 3000 = 5000 ms ("5.0 seconds").
        If Not playerMinimiseStutter.Checked Then
            playerBuffer.Value = 0
            playerLoadFile.Checked = False
        ElseIf playerBuffer.Value = 0 Then
            playerBuffer.Value = 3000 / 28000
        End If

        Me.SetPlayerBufferInfo()
    End Sub

    Private Sub playerLoadFile_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Loading the entire file makes the buffer slider irrelevant, so it is zeroed and
        ' disabled.
        If True = playerLoadFile.Checked Then
            playerBuffer.Value = 0
            Me.SetPlayerBufferInfo()
        End If

        playerBuffer.Enabled = playerMinimiseStutter.Checked AndAlso Not playerLoadFile.Checked
    End Sub

    Private Sub playerBuffer_ValueChanged(ByVal sender As Object, ByVal e As EventArgs)
        Me.SetPlayerBufferInfo()
    End Sub

    Private Sub SetPlayerBufferInfo()
        ' The label shows "1 second" when stutter minimisation is off. Otherwise it shows 2 +
        ' value × 28 seconds rounded to one decimal, so 0.25 gives "9.0 seconds".
        playerBufferInfo.Text = If(Not playerMinimiseStutter.Checked, Localisation.GetTranslation("Sys.msg.1second", "1 second"), Math.Round(2 + (playerBuffer.Value * 28), 1, MidpointRounding.AwayFromZero).ToString("0.0") & " " & Localisation.GetTranslation("Sys.msg.nseconds", "seconds"))
    End Sub

    Private Sub playerResampleOn_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        IsDirty = True
        playerResampleRate.Enabled = playerResampleOn.Checked
    End Sub

    Private Sub control_CheckChanged(ByVal sender As Object, ByVal e As EventArgs)
        IsDirty = True
    End Sub

    Private Sub videoPlayerWindows_Click(ByVal sender As Object, ByVal e As EventArgs)
        IsDirty = True
    End Sub

    Private Sub videoPlayerExternal_Click(ByVal sender As Object, ByVal e As EventArgs)
        IsDirty = True
        ' Choosing the external player with no location set opens the executable picker straight
        ' away.
        If videoPlayerExternal.Checked AndAlso videoPlayerLocation.Text.Length = 0 AndAlso Media.FileHelper.LocateExeDialog(videoPlayerLocation) Then IsDirty = True
    End Sub

    Private Sub videoPlayerLocationButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Media.FileHelper.LocateExeDialog(videoPlayerLocation) Then IsDirty = True
    End Sub

    Private Sub inputPluginsList_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Row 0 is the MIDI entry, so its button chooses a SoundFont; plugin rows get "Configure".
        If inputPluginsList.SelectedIndex = 0 Then
            inputPluginsConfigureButton.Text = Localisation.GetTranslation("Sys.msg.ImpSouFo", "Set SoundFont")
        Else
            inputPluginsConfigureButton.Text = Localisation.GetTranslation("Sys.btn.376F95FE", "Configure")
        End If
    End Sub

    Private Sub inputPluginsConfigureButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        If inputPluginsList.SelectedIndex = 0 Then
            Using form As New OpenFileDialog()
                form.Title = "MIDI SoundFont"
                form.Filter = "Sound Fonts|*.sf2;*.sfz"
                form.Multiselect = False
                ' With no SoundFont set, the dialog starts in the startup Plugins folder;
                ' otherwise it opens at the current file.
                If Settings.PlayerSettings.SoundFontUrl.IsEmpty Then form.InitialDirectory = FolderLocation.BuildPath(Settings.EnvironmentSettings.StartupPath, "Plugins") Else form.FileName = Settings.PlayerSettings.SoundFontUrl : form.InitialDirectory = Settings.PlayerSettings.SoundFontUrl.FolderPath
                If form.ShowDialog(Me) = DialogResult.Cancel Then Return
                ' The SoundFont is saved to Settings immediately, not through UpdateConfiguration,
                ' and the row text is refreshed.
                Settings.PlayerSettings.SoundFontUrl = New Url(form.FileName)
                inputPluginsList(0)(0).Text = "MIDI (" & Settings.PlayerSettings.SoundFontUrl.Filename & ")"
                inputPluginsList.InvalidateGridItem(0)
            End Using
        Else
            ' Plugin rows carry their WinampPluginInfo in Tag.
            Bass.BassWinamp.ConfigPlugin(DirectCast(inputPluginsList.SelectedItem.Tag, Bass.WinampPluginInfo))
        End If
    End Sub

    Private Sub inputPluginsWinampButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim pluginUrl As Url = Me.SelectWinampPlugin(Localisation.GetTranslation("Sys.msg.LWIP", "Locate Winamp Input Plugin..."), "Winamp Input Plugins|in_*.dll")
        If pluginUrl.IsEmpty Then Return

        If Not Bass.BassWinamp.AddPlugin(pluginUrl) Then
            ' If the plugin cannot be loaded, the copy made by this import is deleted.
            If pluginFileCopied Then Media.StorageManager.DeleteFile(pluginUrl, True, True)
            MusicBee.Controls.ConfirmationDialog.ShowError(Localisation.GetTranslation("Sys.msg.Tspinsup", "The selected file is not a supported input plugin"))
            Return
        End If

        ' The new plugin is taken to be the last entry in LoadedPlugins after AddPlugin succeeds.
        Dim loadedPlugin As Bass.WinampPluginInfo = Bass.BassWinamp.LoadedPlugins(Bass.BassWinamp.LoadedPlugins.Count - 1)
        inputPluginsList.AddItem(New Controls.ListViewItemData(New String() {loadedPlugin.Name}, loadedPlugin))
        inputPluginsList.InvalidateGrid()
        inputPluginsConfigureButton.Enabled = True
        IsDirty = True
        errorProvider.SetIconAlignment(inputPluginsWinampButton, ErrorIconAlignment.BottomLeft)
        ' The restart notice is attached to the import button, and RestartHandler is invoked.
        errorProvider.SetError(inputPluginsWinampButton, restartMessage)
        RestartHandler.Invoke()
    End Sub

    Private Sub effectsDspManagerButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Using form As New EqualiserSettingsDialog()
            ' The equaliser dialog takes the hosting form's TopMost setting.
            form.TopMost = Me.FindForm.TopMost
            form.ShowDialog(Me)
        End Using
    End Sub

    Private Sub effectsCrossfade_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        IsDirty = True
        ' The crossfade length, fade-in, album exclusion and skipped-track options are enabled
        ' only while crossfade is on.
        effectsCrossfadeValue.Enabled = effectsCrossfade.Checked
        effectsFadeIn.Enabled = effectsCrossfade.Checked
        effectDontCrossadeAlbum.Enabled = effectsCrossfade.Checked
        effectCrossadeSkipTrack.Enabled = effectsCrossfade.Checked
    End Sub

    Private Sub effectsCrossfadeValue_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
        IsDirty = True
    End Sub

    Private Sub effects_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        IsDirty = True
    End Sub

    Private Sub effectsAddSilence_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        IsDirty = True
        ' The silence period box is editable only while adding silence is checked.
        effectsSilencePeriod.Enabled = effectsAddSilence.Checked
    End Sub
End Class
