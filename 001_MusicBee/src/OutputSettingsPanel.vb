''' <summary>
''' Settings page for audio output, playback buffering, resampling, input plugins, the external
''' player and crossfade or silence options. The constructor reads AppSettings into the controls,
''' and Execute writes them back through ApplyOutputDevice and PlaybackService.ApplyAudioSettings.
''' The output-type combo has a fixed layout: DirectSound, WASAPI shared, WASAPI exclusive and ASIO
''' at positions 0 to 3, then any UPnP names, then output plugins, and a final "Import" entry. The
''' index fields record where each group starts and which device was picked in each mode. This lets
''' switching types restore the earlier choice. LoadOutputTypes must fill these index fields before
''' anything reads them.
''' </summary>
Friend NotInheritable Class OutputSettingsPanel

    ''' <summary>
    ''' The output mode whose device list is shown now. The type-change handler reads it to decide
    ''' which per-mode device index gets the outgoing selection.
    ''' </summary>
    Private currentOutputMode As AudioOutputMode
    ''' <summary>
    ''' Combo position that was last accepted. The "Import" entry uses it to put the selection back
    ''' instead of leaving the import item selected.
    ''' </summary>
    Private lastOutputTypeIndex As Integer
    ''' <summary>
    ''' Combo position of the first UPnP name, or -1 when none were added. UpnpSelectedIndex is the
    ''' position that matches the saved UPnP device name, or -1.
    ''' </summary>
    Private upnpStartIndex As Integer
    Private upnpSelectedIndex As Integer
    ''' <summary>
    ''' Combo position of the first output plugin, or -1. Any position at or beyond it counts as a
    ''' plugin, except the trailing "Import" entry. PluginSelectedIndex is the position of the saved
    ''' plugin file, or -1.
    ''' </summary>
    Private pluginStartIndex As Integer
    Private pluginSelectedIndex As Integer
    ''' <summary>
    ''' Remembered device positions for shared, ASIO and exclusive modes; -1 means none. The
    ''' constructor sets them from settings. After the handle exists, they are updated from
    ''' outputDeviceCombo each time the mode is left.
    ''' </summary>
    Private sharedDeviceIndex As Integer
    Private asioDeviceIndex As Integer
    Private exclusiveDeviceIndex As Integer
    Private ReadOnly inputPluginColumn As New GridControlBase.ListColumn()
    Private ReadOnly exclusiveWarning As String = Localiser.GetText("Sys.msg.OutputExc", "WARNING: {0} is exclusive and no other applications will be able to access the sound output device while MusicBee plays a track. To release the device, you need to stop (not pause) playback.")
    Private ReadOnly restartRequiredText As String = Localiser.GetText("Sys.msg.Rartte", "Requires a restart to take effect")

    ''' <summary>
    ''' The order of steps matters here. Handlers are attached before values load, and
    ''' LoadOutputTypes runs before pluginSelectedIndex is checked. Setting
    ''' outputTypeCombo.SelectedIndex runs the type handler, which fills outputDeviceCombo. The
    ''' control handle does not exist yet at that point, so the handler keeps the indices set here.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Localiser.ApplyTranslations("Sys", Me.Controls)
        inputPluginColumn.Width = 293
        inputPluginList.Columns = New GridControlBase.ListColumn() {inputPluginColumn}
        bufferSlider.ThumbSize = DisplayScale.ScaleSize(New Size(8, 11))
        ResizeAndTheme()
        headingLabel1._themeSet.Renderer = BarImageRenderer.Shell.DialogStyles.Heading
        headingLabel2._themeSet.Renderer = BarImageRenderer.Shell.DialogStyles.Heading
        headingLabel4._themeSet.Renderer = BarImageRenderer.Shell.DialogStyles.Heading
        headingLabel3._themeSet.Renderer = BarImageRenderer.Shell.DialogStyles.Heading
        crossfadeSecondsLabel._themeSet.Renderer.TextColor = BarImageRenderer.Shell.Dialog.RenderHelper.TextColor
        fadeInSecondsLabel._themeSet.Renderer.TextColor = BarImageRenderer.Shell.Dialog.RenderHelper.TextColor
        addSilenceSecondsLabel._themeSet.Renderer.TextColor = BarImageRenderer.Shell.Dialog.RenderHelper.TextColor
        headingLabel4.Font = Fonts.BoldFont
        headingLabel1.Font = Fonts.BoldFont
        headingLabel2.Font = Fonts.BoldFont
        headingLabel3.Font = Fonts.BoldFont
        outputTypeCombo.AddSelectedIndexChanged(New EventHandler(AddressOf OutputTypeCombo_SelectedIndexChanged))
        AddHandler configureOutputButton.Click, AddressOf ConfigureOutputButton_Click
        bufferCheckBox.AddCheckedChanged(New EventHandler(AddressOf BufferCheckBox_CheckedChanged))
        bufferSlider.AddChanged(New EventHandler(AddressOf BufferSlider_Changed))
        bufferOptionCheckBox.AddCheckedChanged(New EventHandler(AddressOf BufferOptionCheckBox_CheckedChanged))
        resampleCheckBox.AddCheckedChanged(New EventHandler(AddressOf ResampleCheckBox_CheckedChanged))
        AddHandler externalPlayerRadio.Click, AddressOf ExternalPlayerRadio_Click
        AddHandler soundFontButton.Click, AddressOf SoundFontButton_Click
        AddHandler importInputPluginButton.Click, AddressOf ImportInputPluginButton_Click
        AddHandler equalizerButton.Click, AddressOf EqualizerButton_Click
        crossfadeCheckBox.AddCheckedChanged(New EventHandler(AddressOf CrossfadeCheckBox_CheckedChanged))
        crossfadeExcludeAlbumsCheckBox.AddCheckedChanged(New EventHandler(AddressOf PlaybackOption_CheckedChanged))
        crossfadeSkippedCheckBox.AddCheckedChanged(New EventHandler(AddressOf PlaybackOption_CheckedChanged))
        fadeInCheckBox.AddCheckedChanged(New EventHandler(AddressOf PlaybackOption_CheckedChanged))
        fadePlayerControlsCheckBox.AddCheckedChanged(New EventHandler(AddressOf PlaybackOption_CheckedChanged))
        normaliseStreamCheckBox.AddCheckedChanged(New EventHandler(AddressOf PlaybackOption_CheckedChanged))
        trimSilenceCheckBox.AddCheckedChanged(New EventHandler(AddressOf PlaybackOption_CheckedChanged))
        replayGainCheckBox.AddCheckedChanged(New EventHandler(AddressOf PlaybackOption_CheckedChanged))
        addSilenceCheckBox.AddCheckedChanged(New EventHandler(AddressOf AddSilenceCheckBox_CheckedChanged))

        Dim resampleRate As Integer
        Select Case AppSettings.StartupResumeMode
            ' A resume mode with no matching radio (anything besides Resume and ResumePlaying)
            ' falls back to the first radio.
            Case OutputModeKind.Resume
                startupMode1Radio.IsChecked = True
            Case OutputModeKind.ResumePlaying
                startupMode2Radio.IsChecked = True
            Case Else
                startupMode0Radio.IsChecked = True
        End Select
        ' The second and third radios sit 8 pixels to the right of the one before, so they follow
        ' the label widths of the language in use.
        startupMode1Radio.LeftEdge = startupMode0Radio.RightEdge + 8
        startupMode2Radio.LeftEdge = startupMode1Radio.RightEdge + 8
        outputErrorProvider.SetIconAlignment(outputDeviceCombo, ErrorIconAlignment.MiddleRight)
        LoadOutputTypes()
        DirectCast(configureOutputButton, TooltipControl).Font = Fonts.SmallFont
        ' A saved output plugin that no longer appears in the combo leaves pluginSelectedIndex at
        ' -1. The setting is then reset to WASAPI shared with device -1, so the steps below select
        ' a shared type.
        If AppSettings.OutputDeviceSettings.OutputApi = AudioOutputMode.WinampPlugin AndAlso pluginSelectedIndex = -1 Then
            AppSettings.OutputDeviceSettings.SoundDeviceNumber = -1
            AppSettings.OutputDeviceSettings.OutputApi = AudioOutputMode.WasapiShared
        End If
        currentOutputMode = AppSettings.OutputDeviceSettings.OutputApi
        sharedDeviceIndex = -1
        asioDeviceIndex = -1
        exclusiveDeviceIndex = -1
        Dim seconds As Double
        ' Exclusive and ASIO have fixed combo positions 2 and 3. UPnP and plugin modes use the
        ' position LoadOutputTypes found, which can be -1 when the saved name was not listed.
        ' Other modes leave SelectedIndex unchanged, and the check below handles that.
        Select Case currentOutputMode
            Case AudioOutputMode.WasapiExclusive
                exclusiveDeviceIndex = AppSettings.OutputDeviceSettings.SoundDeviceNumber
                outputTypeCombo.SelectedIndex = 2
            Case AudioOutputMode.Asio
                asioDeviceIndex = AppSettings.OutputDeviceSettings.SoundDeviceNumber
                outputTypeCombo.SelectedIndex = 3
            Case AudioOutputMode.Upnp
                outputTypeCombo.SelectedIndex = upnpSelectedIndex
            Case AudioOutputMode.WinampPlugin
                outputTypeCombo.SelectedIndex = pluginSelectedIndex
        End Select
        ' Fallback for shared output and any unmatched selection. The stored device number is
        ' decremented when positive, so a stored 3 becomes combo position 2. A stored 0 or -1
        ' stays as is, and -1 later selects the primary-driver entry. The DirectSound output flag
        ' picks position 0, and any other flag picks position 1.
        If outputTypeCombo.SelectedIndex = -1 Then
            sharedDeviceIndex = AppSettings.OutputDeviceSettings.SoundDeviceNumber
            If sharedDeviceIndex > 0 Then
                sharedDeviceIndex -= 1
            End If
            outputTypeCombo.SelectedIndex = If(AppSettings.OutputDeviceSettings.OutputFlags <> DiscApi.OutputFlags.DirectSound, 1, 0)
        End If
        lastOutputTypeIndex = outputTypeCombo.SelectedIndex
        playerOptionCheckBox.Checked = AppSettings.PlayerOption
        wasapiOptionCheckBox.Checked = AppSettings.OutputDeviceSettings.WasapiOption
        ' A buffer of at least 2000 ms turns the checkbox on. The slider maps 2000–30000 ms onto
        ' 0–1: for example, 9000 ms gives (9000-2000)/28000 = 0.25, shown as 9.0 seconds. When
        ' BufferOption is set, the slider is held at 0.
        bufferCheckBox.Checked = AppSettings.BufferMilliseconds >= 2000
        bufferOptionCheckBox.Checked = AppSettings.BufferOption
        bufferSlider.Value = If(AppSettings.BufferMilliseconds < 2000 OrElse AppSettings.BufferOption, 0.0, (AppSettings.BufferMilliseconds - 2000) / 28000.0)
        UpdateBufferLabel()
        upmixCheckBox.Checked = AppSettings.AudioProcessingSettings.UpmixChannelCount > 0
        resampleCheckBox.Checked = AppSettings.AudioProcessingSettings.ResampleRate <> 0
        resampleRateCombo.BeginUpdate()
        resampleRateCombo.ClearItems()
        resampleRateCombo.AddItems(New String() {Localiser.GetText("Sys.msg.44K", "44.1K"), Localiser.GetText("Sys.msg.48K", "48K"), Localiser.GetText("Sys.msg.96K", "96K"), Localiser.GetText("Sys.msg.192K", "192K")})
        resampleRate = AppSettings.AudioProcessingSettings.ResampleRate
        ' Rates map to the nearest listed step at or below them. For example, 22050 gives index 0
        ' (44.1K), and 88200 gives index 1 (48K). A rate of 0 (resampling off) also gives 48K, so
        ' 48K is the preset if the user turns resampling on.
        If resampleRate >= 192000 Then
            resampleRateCombo.SelectedIndex = 3
        ElseIf resampleRate >= 96000 Then
            resampleRateCombo.SelectedIndex = 2
        ElseIf resampleRate = 0 OrElse resampleRate >= 48000 Then
            resampleRateCombo.SelectedIndex = 1
        Else
            resampleRateCombo.SelectedIndex = 0
        End If
        resampleRateCombo.EndUpdate()
        resampleDownCheckBox.LeftEdge = resampleRateCombo.RightEdge + DisplayScale.ScaleTable(6)
        resampleDownCheckBox.Checked = AppSettings.AudioProcessingSettings.ResampleDown
        ' Row 0 is always the MIDI entry, labelled with the SoundFont file name when one is set.
        ' Rows after it follow InputPluginRegistry.Plugins in order and carry each PluginEntry as
        ' row data. The SoundFont button reads that data.
        inputPluginList.SetRowStyle(2)
        inputPluginList.AddRow(New LabelSet(If(AppSettings.SoundFont.IsEmpty(), "MIDI", String.Concat("MIDI (", AppSettings.SoundFont.GetFileName(), ")")), Nothing))
        For pluginIndex As Integer = 0 To DiscApi.InputPluginRegistry.Plugins.Count - 1
            inputPluginList.AddRow(New LabelSet(DiscApi.InputPluginRegistry.Plugins(pluginIndex).Name, DiscApi.InputPluginRegistry.Plugins(pluginIndex)))
        Next
        inputPluginList.SetSelectionChangedCallback(New GridControlBase.DeviceListCallback(AddressOf InputPluginList_SelectionChanged))
        inputPluginList.SelectedIndex = 0
        DirectCast(soundFontButton, TooltipControl).Font = Fonts.SmallFont
        DirectCast(importInputPluginButton, TooltipControl).Font = Fonts.SmallFont
        ' The external player is selected only when the internal player is off and a location is
        ' saved. An empty location falls back to the internal player.
        If Not AppSettings.OutputDeviceSettings.UseInternalPlayer AndAlso Not AppSettings.OutputDeviceSettings.ExternalPlayerLocation.IsEmpty() Then
            externalPlayerRadio.IsChecked = True
        Else
            internalPlayerRadio.IsChecked = True
        End If
        ' The text handler is attached before the text is assigned, so loading the saved location
        ' also runs path validation.
        externalPlayerTextBox.AddTextChanged(New EventHandler(AddressOf ExternalPlayerTextBox_TextChanged))
        externalPlayerTextBox.Text = CStr(AppSettings.OutputDeviceSettings.ExternalPlayerLocation)
        crossfadeCheckBox.Checked = AppSettings.AudioProcessingSettings.CrossfadeEnabled
        seconds = AppSettings.AudioProcessingSettings.CrossfadeDuration.ToSeconds()
        crossfadeDurationTextBox.Text = seconds.ToString("0.0")
        crossfadeExcludeAlbumsCheckBox.Checked = AppSettings.AudioProcessingSettings.CrossfadeExcludeAlbums
        crossfadeSkippedCheckBox.Checked = AppSettings.AudioProcessingSettings.CrossfadeSkipped
        fadeInCheckBox.Checked = AppSettings.AudioProcessingSettings.FadeInPeriod.Milliseconds > 0
        fadePlayerControlsCheckBox.Checked = AppSettings.AudioProcessingSettings.FadePlayerControls
        DirectCast(addSilenceTextBox, ScrollHost).LeftEdge = addSilenceCheckBox.RightEdge + 2
        addSilenceCheckBox.Checked = AppSettings.AudioProcessingSettings.AddSilence.Milliseconds > 0
        ' Whole milliseconds are shown as seconds, so 1500 ms displays "1.5". An AddSilence of
        ' zero shows "0" with the checkbox cleared.
        seconds = AppSettings.AudioProcessingSettings.AddSilence.Milliseconds / 1000.0
        addSilenceTextBox.Text = seconds.ToString()
        addSilenceSecondsLabel.LeftEdge = DirectCast(addSilenceTextBox, ScrollHost).RightEdge + 6
        addSilenceSecondsLabel.Text = crossfadeSecondsLabel.Text
        trimSilenceCheckBox.Checked = AppSettings.AudioProcessingSettings.TrimSilence
        normaliseStreamCheckBox.Checked = AppSettings.AudioProcessingSettings.NormaliseStreamVolume
        replayGainCheckBox.Checked = AppSettings.AudioProcessingSettings.ReplayGainActive
        audioOptionCheckBox.Checked = AppSettings.AudioOption
        DirectCast(equalizerButton, TooltipControl).Font = Fonts.SmallFont
        ' Layout below places each text box and its "seconds" label just right of the control
        ' before it, in the order crossfade, fade-in, and their labels.
        FormBase.LinkControls(New TooltipControl() {externalPlayerRadio}, New TooltipControl() {externalPlayerTextBox})
        DirectCast(crossfadeDurationTextBox, ScrollHost).LeftEdge = crossfadeCheckBox.RightEdge + 2
        crossfadeSecondsLabel.LeftEdge = DirectCast(crossfadeDurationTextBox, ScrollHost).RightEdge + 5
        fadeInCheckBox.LeftEdge = crossfadeSecondsLabel.RightEdge + DisplayScale.ScaleTable(7)
        DirectCast(fadeInTextBox, ScrollHost).LeftEdge = fadeInCheckBox.RightEdge + 2
        fadeInSecondsLabel.Text = Localiser.GetText("Sys.ctl.7F639CA4", "seconds")
        fadeInSecondsLabel.LeftEdge = DirectCast(fadeInTextBox, ScrollHost).RightEdge + 5
        Dim fadeInText As String
        ' A zero fade-in still shows "0.5" in the box, so ticking fade-in offers a half-second
        ' default. Execute uses the same 0.5 when parsing fails.
        If AppSettings.AudioProcessingSettings.FadeInPeriod.Milliseconds <> 0 Then
            seconds = AppSettings.AudioProcessingSettings.FadeInPeriod.Milliseconds / 1000.0
            fadeInText = seconds.ToString()
        Else
            fadeInText = "0.5"
        End If
        fadeInTextBox.Text = fadeInText
        HookChangeHandlers()
    End Sub

    ''' <summary>
    ''' Rebuilds outputTypeCombo and recomputes the UPnP and plugin start and selected indices. UPnP
    ''' names are added when PluginManager returns a list. An empty list still adds the saved UPnP
    ''' device name if UPnP is the current API, so the saved choice stays selectable. A null list
    ''' adds no UPnP entries.
    ''' </summary>
    Private Sub LoadOutputTypes()
        outputTypeCombo.BeginUpdate()
        outputTypeCombo.ClearItems()
        outputTypeCombo.AddItems(New String() {"DirectSound", "WASAPI (Shared)", "WASAPI (Exclusive)", "ASIO"})
        upnpStartIndex = -1
        upnpSelectedIndex = -1
        Dim upnpNames As String() = PluginManager.GetPluginNames()
        If upnpNames IsNot Nothing Then
            If upnpNames.Length = 0 Then
                If AppSettings.OutputDeviceSettings.OutputApi = AudioOutputMode.Upnp AndAlso AppSettings.OutputDeviceSettings.UpnpDeviceName IsNot Nothing Then
                    upnpStartIndex = outputTypeCombo.ItemCount()
                    upnpSelectedIndex = upnpStartIndex
                    outputTypeCombo.AddItem(AppSettings.OutputDeviceSettings.UpnpDeviceName)
                End If
            Else
                upnpStartIndex = outputTypeCombo.ItemCount()
                For Each upnpName As String In upnpNames
                    ' Case-insensitive match against the saved UPnP name. If more than one name
                    ' matches, the last one wins.
                    If String.Compare(upnpName, AppSettings.OutputDeviceSettings.UpnpDeviceName, StringComparison.OrdinalIgnoreCase) = 0 Then
                        upnpSelectedIndex = outputTypeCombo.ItemCount()
                    End If
                    outputTypeCombo.AddItem(upnpName)
                Next
            End If
        End If
        pluginStartIndex = -1
        pluginSelectedIndex = -1
        ' Plugins are added as PluginEntry objects rather than strings. ApplyOutputDevice casts
        ' SelectedItem back to PluginEntry to read its FilePath. A plugin matches the saved one by
        ' exact FilePath equality.
        For Each plugin As DiscApi.PluginEntry In PlaybackService.OutputPlugins.GetPlugins()
            If pluginStartIndex = -1 Then
                pluginStartIndex = outputTypeCombo.ItemCount()
            End If
            If plugin.FilePath = AppSettings.OutputDeviceSettings.OutputPlugin Then
                pluginSelectedIndex = outputTypeCombo.ItemCount()
            End If
            outputTypeCombo.AddItem(plugin)
        Next
        ' The "Import" entry is always last. The type handler detects it as ItemCount - 1, so
        ' nothing may be appended after it.
        outputTypeCombo.AddItem(Localiser.GetText("Sys.msg.ImpWinOut", "Import Winamp Output Plugin..."))
        outputTypeCombo.EndUpdate()
    End Sub

    ''' <summary>
    ''' Writes every control back to settings. The output device is applied before the audio
    ''' settings, so a device change and its errors are handled first. Unparsable duration text
    ''' falls back to fixed defaults and does not raise an error.
    ''' </summary>
    Public Overrides Sub Execute()
        Dim sampleRate As Integer
        Dim seconds As Double
        Dim resampleDown As Boolean
        Dim upmixChannels As Integer
        Select Case True
            Case startupMode1Radio.IsChecked
                AppSettings.StartupResumeMode = OutputModeKind.Resume
            Case startupMode2Radio.IsChecked
                AppSettings.StartupResumeMode = OutputModeKind.ResumePlaying
            Case Else
                AppSettings.StartupResumeMode = OutputModeKind.None
        End Select
        ApplyOutputDevice()
        AppSettings.PlayerOption = playerOptionCheckBox.Checked
        ' Resampling off stores rate 0 and clears resample-down, whatever the combo shows. Combo
        ' index 0, or any unexpected index, maps to 44100.
        If Not resampleCheckBox.Checked Then
            sampleRate = 0
            resampleDown = False
        Else
            Select Case resampleRateCombo.SelectedIndex
                Case 1
                    sampleRate = 48000
                Case 2
                    sampleRate = 96000
                Case 3
                    sampleRate = 192000
                Case Else
                    sampleRate = 44100
            End Select
            resampleDown = resampleDownCheckBox.Checked
        End If
        ' Upmix is either off (0) or 6 channels. No other count is produced here.
        If Not upmixCheckBox.Checked Then
            upmixChannels = 0
        Else
            upmixChannels = 6
        End If
        ' Inverse of the constructor's mapping. A slider at 0.25 gives 2000 + CInt(7000.0) = 9000
        ' ms. An unchecked box gives 0, and the constructor reads any value below 2000 as off.
        Dim bufferMilliseconds As Integer = If(Not bufferCheckBox.Checked, 0, 2000 + CInt(bufferSlider.Value * 28000.0))
        PlaybackService.ApplyAudioSettings(bufferOptionCheckBox.Checked, bufferMilliseconds, sampleRate, resampleDown, upmixChannels, ds32BitCheckBox.Checked, audioOptionCheckBox.Checked)
        AppSettings.OutputDeviceSettings.UseInternalPlayer = internalPlayerRadio.IsChecked
        AppSettings.OutputDeviceSettings.ExternalPlayerLocation = CType(externalPlayerTextBox.Text.Trim(), FilePath2)
        AppSettings.AudioProcessingSettings.CrossfadeEnabled = crossfadeCheckBox.Checked
        ' CInt rounds to the nearest value, so "2.5" gives a Duration of 2500. Non-numeric text
        ' gives 5000, and a negative number passes through unchanged.
        If Not Double.TryParse(crossfadeDurationTextBox.Text, seconds) Then
            seconds = 5.0
        End If
        AppSettings.AudioProcessingSettings.CrossfadeDuration = New Duration(CInt(seconds * 1000.0))
        If Not fadeInCheckBox.Checked Then
            AppSettings.AudioProcessingSettings.FadeInPeriod = Duration.Zero()
        Else
            If Not Double.TryParse(fadeInTextBox.Text, seconds) Then
                seconds = 0.5
            End If
            AppSettings.AudioProcessingSettings.FadeInPeriod = New Duration(CInt(seconds * 1000.0))
        End If
        AppSettings.AudioProcessingSettings.CrossfadeExcludeAlbums = crossfadeExcludeAlbumsCheckBox.Checked
        AppSettings.AudioProcessingSettings.CrossfadeSkipped = crossfadeSkippedCheckBox.Checked
        AppSettings.AudioProcessingSettings.FadePlayerControls = fadePlayerControlsCheckBox.Checked
        AppSettings.AudioProcessingSettings.TrimSilence = trimSilenceCheckBox.Checked
        Dim silenceSeconds As Double
        ' Unchecked or unparsable text both store zero silence, and the constructor then shows the
        ' box cleared.
        If Not addSilenceCheckBox.Checked OrElse Not Double.TryParse(addSilenceTextBox.Text, silenceSeconds) Then
            AppSettings.AudioProcessingSettings.AddSilence = Duration.Zero()
        Else
            AppSettings.AudioProcessingSettings.AddSilence = New Duration(CInt(silenceSeconds * 1000.0))
        End If
        AppSettings.AudioProcessingSettings.NormaliseStreamVolume = normaliseStreamCheckBox.Checked
        AppSettings.AudioProcessingSettings.ReplayGainActive = replayGainCheckBox.Checked
    End Sub

    ''' <summary>
    ''' Maps the selected combo position to an output mode, flags and a device, then re-initialises
    ''' output only when something differs from the saved settings. DirectSound is stored as WASAPI
    ''' shared with the DirectSound flag. The 32-bit option is saved only for DirectSound, and the
    ''' WASAPI option only for exclusive mode.
    ''' </summary>
    Private Sub ApplyOutputDevice()
        Dim outputMode As AudioOutputMode
        Dim upnpDeviceName As String = Nothing
        Dim pluginFile As FilePath2 = FilePath2.Empty
        Dim typeIndex As Integer = outputTypeCombo.SelectedIndex
        Dim flags As DiscApi.OutputFlags = Nothing
        ' A position of -1, meaning nothing selected, is treated as DirectSound.
        If typeIndex <= 0 Then
            AppSettings.OutputDeviceSettings.Ds32Bit = ds32BitCheckBox.Checked
            outputMode = AudioOutputMode.WasapiShared
            flags = DiscApi.OutputFlags.DirectSound
        ElseIf typeIndex = 1 Then
            outputMode = AudioOutputMode.WasapiShared
            flags = DiscApi.OutputFlags.None
        ElseIf typeIndex = 2 Then
            outputMode = AudioOutputMode.WasapiExclusive
            AppSettings.OutputDeviceSettings.WasapiOption = wasapiOptionCheckBox.Checked
        ElseIf typeIndex = 3 Then
            outputMode = AudioOutputMode.Asio
        ElseIf pluginStartIndex <> -1 AndAlso outputTypeCombo.SelectedIndex >= pluginStartIndex Then
            outputMode = AudioOutputMode.WinampPlugin
            pluginFile = DirectCast(outputTypeCombo.SelectedItem, DiscApi.PluginEntry).FilePath
        Else
            outputMode = AudioOutputMode.Upnp
            upnpDeviceName = outputTypeCombo.SelectedItem.ToString()
        End If
        Dim deviceNumber As Integer
        Dim deviceLabel As String
        ' AndAlso binds tighter than OrElse. Device -1 is used for shared or DirectSound with the
        ' primary-driver entry (position 0 or none), and for every UPnP or plugin mode. Otherwise
        ' the IndexedName's own Index and Label are passed, not the combo position.
        If outputMode = AudioOutputMode.WasapiShared AndAlso outputDeviceCombo.SelectedIndex <= 0 OrElse (outputMode = AudioOutputMode.Upnp OrElse outputMode = AudioOutputMode.WinampPlugin) Then
            deviceNumber = -1
            deviceLabel = Nothing
        Else
            deviceNumber = DirectCast(outputDeviceCombo.SelectedItem, IndexedName).Index
            deviceLabel = DirectCast(outputDeviceCombo.SelectedItem, IndexedName).Label
        End If
        ' Any change in mode, flags, device number, UPnP name or plugin file re-initialises
        ' output. Playback is stopped first only when the mode, UPnP name or plugin changes. A
        ' device or flag change alone re-initialises without that stop. Exceptions from the stop
        ' are ignored so initialisation still runs.
        If outputMode <> AppSettings.OutputDeviceSettings.OutputApi OrElse flags <> AppSettings.OutputDeviceSettings.OutputFlags OrElse deviceNumber <> AppSettings.OutputDeviceSettings.SoundDeviceNumber OrElse (outputMode = AudioOutputMode.Upnp AndAlso String.Compare(upnpDeviceName, AppSettings.OutputDeviceSettings.UpnpDeviceName, StringComparison.OrdinalIgnoreCase) <> 0 OrElse outputMode = AudioOutputMode.WinampPlugin AndAlso pluginFile <> AppSettings.OutputDeviceSettings.OutputPlugin) Then
            If outputMode <> AppSettings.OutputDeviceSettings.OutputApi OrElse (outputMode = AudioOutputMode.Upnp AndAlso String.Compare(upnpDeviceName, AppSettings.OutputDeviceSettings.UpnpDeviceName, StringComparison.OrdinalIgnoreCase) <> 0 OrElse outputMode = AudioOutputMode.WinampPlugin AndAlso pluginFile <> AppSettings.OutputDeviceSettings.OutputPlugin) Then
                Try
                    NowPlayingQueue.PrepareStop(False)
                Catch ex As Exception
                End Try
            End If
            ' The flags are stored before InitialiseOutput is called. A BassException is reported
            ' with its error code, and the remaining settings are still saved.
            Try
                AppSettings.OutputDeviceSettings.OutputFlags = flags
                PlaybackService.InitialiseOutput(outputMode, deviceNumber, deviceLabel, pluginFile, upnpDeviceName)
            Catch ex As BassException
                MessageDialog.ShowError(String.Format(Localiser.GetText("Sys.msg.Utitod", "Unable to initialise the output device - restart MusicBee and try again ({0})"), ex.ErrorCode.ToString()))
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Repopulates outputDeviceCombo for the chosen type. Once the handle exists, it first saves
    ''' the outgoing mode's device position into its own index field, so switching away and back
    ''' keeps the earlier device. During construction that save is skipped, which keeps the indices
    ''' loaded from settings.
    ''' </summary>
    Private Sub OutputTypeCombo_SelectedIndexChanged(sender As Object, e As EventArgs)
        SetDirty(True)
        UpdateConfigureButton()
        outputErrorProvider.SetError(outputDeviceCombo, "")
        Dim deviceIndex As Integer
        Dim selectedDevice As Integer
        Dim typeIndex As Integer = outputTypeCombo.SelectedIndex
        Dim wasapiDevices, asioDevices As List(Of IndexedName)
        Dim asioIndex, wasapiIndex As Integer
        If typeIndex <= 1 Then
            If Me.IsHandleCreated Then
                If currentOutputMode = AudioOutputMode.WasapiExclusive Then
                    exclusiveDeviceIndex = outputDeviceCombo.SelectedIndex
                ElseIf currentOutputMode = AudioOutputMode.Asio Then
                    asioDeviceIndex = outputDeviceCombo.SelectedIndex
                End If
                currentOutputMode = AudioOutputMode.WasapiShared
            End If
            outputDeviceCombo.BeginUpdate()
            outputDeviceCombo.ClearItems()
            ' Position 0 is the primary-driver entry, so shared devices start at position 1.
            ' ApplyOutputDevice maps position 0 to device -1. A remembered index out of range
            ' falls back to 0.
            outputDeviceCombo.AddItem(Localiser.PrimarySoundDriverText)
            For Each device As IndexedName In PlaybackService.GetSharedDevices()
                outputDeviceCombo.AddItem(device)
            Next
            outputDeviceCombo.EndUpdate()
            If sharedDeviceIndex = -1 Then
                selectedDevice = 0
            Else
                selectedDevice = sharedDeviceIndex
                If selectedDevice < 0 OrElse selectedDevice >= outputDeviceCombo.ItemCount() Then
                    selectedDevice = 0
                End If
            End If
            lastOutputTypeIndex = typeIndex
            outputDeviceCombo.SelectedIndex = selectedDevice
        ElseIf typeIndex = 2 Then
            wasapiDevices = PlaybackService.GetWasapiDevices()
            ' With no WASAPI devices, the selection goes back to DirectSound and an information
            ' message is shown. The exclusive warning is not set.
            If wasapiDevices.Count = 0 Then
                outputTypeCombo.SelectedIndex = 0
                MessageDialog.ShowInformation(Localiser.GetText("Sys.msg.NWdwd", "No WASAPI devices were detected."))
            Else
                If Me.IsHandleCreated Then
                    If currentOutputMode = AudioOutputMode.WasapiShared Then
                        sharedDeviceIndex = outputDeviceCombo.SelectedIndex
                    ElseIf currentOutputMode = AudioOutputMode.Asio Then
                        asioDeviceIndex = outputDeviceCombo.SelectedIndex
                    End If
                    currentOutputMode = AudioOutputMode.WasapiExclusive
                End If
                wasapiIndex = 0
                outputDeviceCombo.BeginUpdate()
                outputDeviceCombo.ClearItems()
                ' Picks the entry whose device Index equals exclusiveDeviceIndex and falls back to
                ' the first entry if none match.
                For deviceIndex = 0 To wasapiDevices.Count - 1
                    If wasapiDevices(deviceIndex).Index = exclusiveDeviceIndex Then
                        wasapiIndex = deviceIndex
                    End If
                    outputDeviceCombo.AddItem(wasapiDevices(deviceIndex))
                Next
                outputDeviceCombo.SelectedIndex = wasapiIndex
                outputDeviceCombo.EndUpdate()
                lastOutputTypeIndex = 2
                ' Shows the exclusive-access warning as an error icon next to the device combo. It
                ' is cleared at the top of this handler on the next type change.
                outputErrorProvider.SetError(outputDeviceCombo, String.Format(exclusiveWarning, "WASAPI"))
            End If
        ElseIf typeIndex = 3 Then
            asioDevices = PlaybackService.GetAsioDevices()
            If asioDevices.Count = 0 Then
                outputTypeCombo.SelectedIndex = 0
                MessageDialog.ShowInformation(Localiser.GetText("Sys.msg.NAdwd", "No ASIO devices were detected."))
            Else
                If Me.IsHandleCreated Then
                    If currentOutputMode = AudioOutputMode.WasapiShared Then
                        sharedDeviceIndex = outputDeviceCombo.SelectedIndex
                    ElseIf currentOutputMode = AudioOutputMode.WasapiExclusive Then
                        exclusiveDeviceIndex = outputDeviceCombo.SelectedIndex
                    End If
                    currentOutputMode = AudioOutputMode.Asio
                End If
                outputDeviceCombo.BeginUpdate()
                outputDeviceCombo.ClearItems()
                outputDeviceCombo.AddItems(asioDevices.ToArray())
                outputDeviceCombo.EndUpdate()
                ' The Configure button is enabled only when ASIO devices exist. This runs after
                ' UpdateConfigureButton and takes precedence over it. The remembered ASIO index is
                ' a combo position, clamped to 0 when out of range.
                configureOutputButton.EnabledFlag = asioDevices.Count > 0
                If asioDevices.Count > 0 Then
                    asioIndex = asioDeviceIndex
                    If asioIndex < 0 OrElse asioIndex >= outputDeviceCombo.ItemCount() Then
                        asioIndex = 0
                    End If
                    outputDeviceCombo.SelectedIndex = asioIndex
                    outputErrorProvider.SetError(outputDeviceCombo, String.Format(exclusiveWarning, "ASIO"))
                End If
                lastOutputTypeIndex = 3
            End If
        ElseIf typeIndex = outputTypeCombo.ItemCount() - 1 Then
            outputTypeCombo.RemoveSelectedIndexChanged(New EventHandler(AddressOf OutputTypeCombo_SelectedIndexChanged))
            outputTypeCombo.SelectedIndex = lastOutputTypeIndex
            outputTypeCombo.AddSelectedIndexChanged(New EventHandler(AddressOf OutputTypeCombo_SelectedIndexChanged))
            ImportOutputPlugin()
        Else
            ' UPnP names and output plugins share this branch. The device list shrinks to a single
            ' "Configured in Plugin" entry, and ApplyOutputDevice ignores it because these modes
            ' always use device -1.
            outputDeviceCombo.ClearItems()
            outputDeviceCombo.AddItem(Localiser.GetText("Sys.msg.SetInPlug", "Configured in Plugin"))
            outputDeviceCombo.SelectedIndex = 0
            lastOutputTypeIndex = outputTypeCombo.SelectedIndex
            currentOutputMode = AudioOutputMode.WinampPlugin
        End If
        ' Only DirectSound lets the user change the 32-bit option, which is restored from
        ' settings. Every other type forces it checked and disabled. The WASAPI option is enabled
        ' only for exclusive mode.
        If outputTypeCombo.SelectedIndex = 0 Then
            ds32BitCheckBox.EnabledFlag = True
            ds32BitCheckBox.Checked = AppSettings.OutputDeviceSettings.Ds32Bit
        Else
            ds32BitCheckBox.Checked = True
            ds32BitCheckBox.EnabledFlag = False
        End If
        ds32BitCheckBox.SetEnabled(outputTypeCombo.SelectedIndex <> 2)
        wasapiOptionCheckBox.SetEnabled(outputTypeCombo.SelectedIndex = 2)
    End Sub

    Private Sub UpdateConfigureButton()
        ' The Configure button is enabled for ASIO and for any position at or past the first
        ' plugin. That range includes the trailing "Import" entry.
        configureOutputButton.EnabledFlag = outputTypeCombo.SelectedIndex = 3 OrElse pluginStartIndex <> -1 AndAlso outputTypeCombo.SelectedIndex >= pluginStartIndex
    End Sub

    ''' <summary>
    ''' Copies a chosen plugin into the app's plugin folder and registers it. It then reloads the
    ''' combo without firing the type handler. Built-in types (positions 0–3) keep their selection,
    ''' and otherwise the first plugin is selected, or DirectSound when no plugin is listed. Cancel
    ''' or a failed import only disables the Configure button.
    ''' </summary>
    Private Sub ImportOutputPlugin()
        Dim pluginFile As FilePath2 = LocatePlugin(Localiser.GetText("Sys.msg.ImpWinOut", "Import Winamp Output Plugin..."), "Winamp Output Plugins|out_*.dll")
        If pluginFile.IsEmpty() OrElse Not PlaybackService.OutputPlugins.ImportPlugin(pluginFile) Then
            configureOutputButton.EnabledFlag = False
            Return
        End If
        outputTypeCombo.RemoveSelectedIndexChanged(New EventHandler(AddressOf OutputTypeCombo_SelectedIndexChanged))
        Dim previousIndex As Integer = outputTypeCombo.SelectedIndex
        LoadOutputTypes()
        outputTypeCombo.SelectedIndex = If(previousIndex < 4, previousIndex, If(pluginStartIndex = -1, 0, pluginStartIndex))
        outputTypeCombo.AddSelectedIndexChanged(New EventHandler(AddressOf OutputTypeCombo_SelectedIndexChanged))
        MessageDialog.ShowInformation(String.Format(Localiser.GetText("Sys.msg.Wininaaod", "Wimamp plugin: {0} is now available as an output device"), pluginFile.GetFileName()))
    End Sub

    ''' <summary>
    ''' Returns the copy inside the Plugins folder, not the file the user picked. Cancel returns
    ''' Empty. A file already present at the target is reused rather than overwritten. Any copy or
    ''' path error shows a message and returns Empty.
    ''' </summary>
    Private Function LocatePlugin(title As String, filter As String) As FilePath2
        Dim dialog As OpenFileDialog
        Dim result, targetFile As FilePath2
        Dim winampFolder As FolderPath = FolderPath.Combine(FolderPath.GetSpecialFolderPath(Environment.SpecialFolder.ProgramFilesX86), "Winamp")
        dialog = New OpenFileDialog()
        Dim pluginsFolder As FolderPath
        Dim sourceFile As FilePath2
        Try
            dialog.Title = title
            dialog.Filter = filter
            dialog.Multiselect = False
            ' The dialog starts in the Plugins subfolder of a "Winamp" folder under Program Files
            ' (x86) when that folder exists, and in Program Files otherwise.
            If FileServices.FileServices.FileSearch.FolderExists(winampFolder) Then
                dialog.InitialDirectory = CStr(FolderPath.Combine(winampFolder, "Plugins"))
            Else
                dialog.InitialDirectory = FolderPath.GetSpecialFolderPath(Environment.SpecialFolder.ProgramFiles)
            End If
            If dialog.ShowDialog(Me) = DialogResult.Cancel Then
                Return FilePath2.Empty
            End If
            sourceFile = New FilePath2(dialog.FileName)
        Finally
            dialog.Dispose()
        End Try
        Try
            ' Portable installs keep plugins beside the application. Other installs keep them in
            ' the user data folder.
            If AppEnvironment.IsPortable Then
                pluginsFolder = FolderPath.Combine(AppEnvironment.AppFolder, "Plugins")
            Else
                pluginsFolder = FolderPath.Combine(AppEnvironment.UserDataFolder, "Plugins")
            End If
            targetFile = TempFiles.ResolveFile(pluginsFolder, sourceFile.GetFileName())
            If Not FileServices.FileServices.FileService.FileExists(targetFile) Then
                FileServices.FileServices.FileService.CopyFile(sourceFile, targetFile, False, False)
            End If
            result = targetFile
        Catch ex As Exception
            MessageDialog.ShowError(String.Format(Localiser.GetText("EQ.msg.UtitWp", "Unable to import the Winamp plugin:{0}"), Environment.NewLine & ex.Message))
            result = FilePath2.Empty
        End Try
        Return result
    End Function

    Private Sub ConfigureOutputButton_Click(sender As Object, e As EventArgs)
        ' For ASIO, the chosen device is applied first so the dialog opens against the device now
        ' in use. The combo position and text are passed to the dialog. For plugins, Execute saves
        ' every setting before the plugin's own configuration is shown.
        If outputTypeCombo.SelectedIndex = 3 Then
            ApplyOutputDevice()
            Dim dialog As New ListEditorDialog2(outputDeviceCombo.SelectedIndex, outputDeviceCombo.Text)
            Try
                dialog.ShowDialog(Me)
            Finally
                dialog.Dispose()
            End Try
        Else
            Execute()
            PlaybackService.OutputPlugins.ConfigurePlugin(Me.FindForm())
        End If
    End Sub

    ''' <summary>
    ''' The slider is usable only when buffering is on and the option box is off. Turning buffering
    ''' on with the slider at 0 sets 0.10714285714285714, which the label shows as 2 +
    ''' 0.10714285714285714 × 28 = 5.0 seconds. Turning it off resets the slider and clears the
    ''' option.
    ''' </summary>
    Private Sub BufferCheckBox_CheckedChanged(sender As Object, e As EventArgs)
        bufferSlider.EnabledFlag = bufferCheckBox.Checked AndAlso Not bufferOptionCheckBox.Checked
        bufferOptionCheckBox.EnabledFlag = bufferCheckBox.Checked
        If Not bufferCheckBox.Checked Then
            bufferSlider.Value = 0.0
            bufferOptionCheckBox.Checked = False
        ElseIf bufferSlider.Value = 0.0 Then
            bufferSlider.Value = 0.10714285714285714
        End If
        UpdateBufferLabel()
    End Sub

    Private Sub BufferOptionCheckBox_CheckedChanged(sender As Object, e As EventArgs)
        ' With the option checked the slider is pinned at 0, so Execute saves the 2000 ms minimum.
        If bufferOptionCheckBox.Checked Then
            bufferSlider.Value = 0.0
            UpdateBufferLabel()
        End If
        bufferSlider.EnabledFlag = bufferCheckBox.Checked AndAlso Not bufferOptionCheckBox.Checked
    End Sub

    Private Sub BufferSlider_Changed(sender As Object, e As EventArgs)
        UpdateBufferLabel()
    End Sub

    Private Sub UpdateBufferLabel()
        ' Slider 0–1 is shown as 2.0–30.0 seconds, rounded to one decimal with midpoints rounded
        ' away from zero. With buffering off the label reads "1 second", while Execute stores 0
        ' ms.
        bufferLabel.Text = If(Not bufferCheckBox.Checked, Localiser.GetText("Sys.msg.1second", "1 second"), Math.Round(2.0 + bufferSlider.Value * 28.0, 1, MidpointRounding.AwayFromZero).ToString("0.0") & " " & Localiser.GetText("Sys.msg.nseconds", "seconds"))
    End Sub

    Private Sub ResampleCheckBox_CheckedChanged(sender As Object, e As EventArgs)
        resampleRateCombo.EnabledFlag = resampleCheckBox.Checked
        resampleDownCheckBox.EnabledFlag = resampleCheckBox.Checked
    End Sub

    Private Sub ExternalPlayerRadio_Click(sender As Object, e As EventArgs)
        SetDirty(True)
        ' Once the external player is chosen with an empty path box, the box is validated as well.
        If externalPlayerRadio.IsChecked AndAlso externalPlayerTextBox.Text.Length = 0 AndAlso DragDropUtil.ValidatePathBox(externalPlayerTextBox) Then
            SetDirty(True)
        End If
    End Sub

    Private Sub ExternalPlayerTextBox_TextChanged(sender As Object, e As EventArgs)
        ' Marks the page dirty only when the path box passes validation.
        If DragDropUtil.ValidatePathBox(externalPlayerTextBox) Then
            SetDirty(True)
        End If
    End Sub

    Private Sub InputPluginList_SelectionChanged(sender As Object, e As EventArgs)
        ' Row 0 (MIDI) makes the shared button set the SoundFont. Any other row makes it configure
        ' the selected plugin.
        If inputPluginList.SelectedIndex = 0 Then
            soundFontButton.Text = Localiser.GetTextWithEllipsis("Sys.msg.ImpSouFo", "Set SoundFont")
            Return
        End If
        soundFontButton.Text = Localiser.GetTextWithEllipsis("Sys.btn.376F95FE", "Configure")
    End Sub

    Private Sub SoundFontButton_Click(sender As Object, e As EventArgs)
        If inputPluginList.SelectedIndex = 0 Then
            Dim dialog As New OpenFileDialog()
            Try
                dialog.Title = "MIDI SoundFont"
                dialog.Filter = "Sound Fonts|*.sf2;*.sfz"
                dialog.Multiselect = False
                ' With no SoundFont saved, the dialog starts in the application's Plugins folder.
                ' Otherwise it opens on the current file. A chosen file is saved at once and the
                ' MIDI row label is refreshed, before Execute runs.
                If AppSettings.SoundFont.IsEmpty() Then
                    dialog.InitialDirectory = CStr(FolderPath.Combine(AppEnvironment.AppFolder, "Plugins"))
                Else
                    dialog.FileName = CStr(AppSettings.SoundFont)
                    dialog.InitialDirectory = CStr(AppSettings.SoundFont.GetDirectory())
                End If
                If dialog.ShowDialog(Me) <> DialogResult.Cancel Then
                    AppSettings.SoundFont = New FilePath2(dialog.FileName)
                    inputPluginList.GetRow(0).GetCell(0).SetText("MIDI (" & AppSettings.SoundFont.GetFileName() & ")")
                    inputPluginList.RefreshRow(0)
                End If
            Finally
                dialog.Dispose()
            End Try
        ElseIf inputPluginList.SelectedIndex <> -1 Then
            DiscApi.InputPluginRegistry.ConfigurePlugin(DirectCast(inputPluginList.GetSelectedRow().GetData(), DiscApi.PluginEntry))
        End If
    End Sub

    Private Sub ImportInputPluginButton_Click(sender As Object, e As EventArgs)
        Dim pluginFile As FilePath2 = LocatePlugin(Localiser.GetText("Sys.msg.LWIP", "Locate Winamp Input Plugin..."), "Winamp Input Plugins|in_*.dll")
        ' A copied file that the registry rejects is deleted, so it does not remain in the Plugins
        ' folder. On success the newly registered plugin is taken as the last in the registry and
        ' added as a row. A restart notice is then shown on the import button.
        If Not pluginFile.IsEmpty() Then
            If Not DiscApi.InputPluginRegistry.ImportPlugin(CStr(pluginFile)) Then
                FileServices.FileServices.FileService.DeleteFile(pluginFile, True)
                MessageDialog.ShowError(Localiser.GetText("Sys.msg.Tspinsup", "The selected file is not a supported input plugin"))
                Return
            End If
            Dim plugin As DiscApi.PluginEntry = DiscApi.InputPluginRegistry.Plugins(DiscApi.InputPluginRegistry.Plugins.Count - 1)
            inputPluginList.AddRow(New LabelSet(New String() {plugin.Name}, plugin))
            inputPluginList.RefreshRows()
            soundFontButton.EnabledFlag = True
            SetDirty(True)
            outputErrorProvider.SetIconAlignment(importInputPluginButton, ErrorIconAlignment.BottomLeft)
            outputErrorProvider.SetError(importInputPluginButton, restartRequiredText)
            InputPluginRefresher.Invoke()
        End If
    End Sub

    Private Sub EqualizerButton_Click(sender As Object, e As EventArgs)
        Dim dialog As New EqualizerDialog()
        Try
            ' The equalizer dialog copies the host form's TopMost, so it is not hidden behind a
            ' topmost settings window.
            dialog.TopMost = Me.FindForm().TopMost
            dialog.ShowDialog(Me)
        Finally
            dialog.Dispose()
        End Try
    End Sub

    Private Sub CrossfadeCheckBox_CheckedChanged(sender As Object, e As EventArgs)
        ' Duration, fade-in and the album and skip options all depend on crossfade. The fade-in
        ' box also needs fade-in checked.
        Dim crossfadeOn As Boolean = crossfadeCheckBox.Checked
        crossfadeDurationTextBox.EnabledFlag = crossfadeOn
        fadeInCheckBox.EnabledFlag = crossfadeOn
        crossfadeExcludeAlbumsCheckBox.EnabledFlag = crossfadeOn
        crossfadeSkippedCheckBox.EnabledFlag = crossfadeOn
        fadeInTextBox.EnabledFlag = crossfadeOn AndAlso fadeInCheckBox.Checked
    End Sub

    Private Sub PlaybackOption_CheckedChanged(sender As Object, e As EventArgs)
        ' Several checkboxes share this handler, but it only recomputes whether the fade-in box is
        ' enabled, from the crossfade and fade-in states.
        fadeInTextBox.EnabledFlag = crossfadeCheckBox.Checked AndAlso fadeInCheckBox.Checked
    End Sub

    Private Sub AddSilenceCheckBox_CheckedChanged(sender As Object, e As EventArgs)
        addSilenceTextBox.EnabledFlag = addSilenceCheckBox.Checked
    End Sub
End Class
