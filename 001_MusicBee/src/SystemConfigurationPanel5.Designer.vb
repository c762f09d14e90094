<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Friend NotInheritable Class SystemConfigurationPanel5
    Inherits Controls.SettingsPanel

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.inputPluginsWinampButton = New MusicBee.Controls.Button()
        Me.inputPluginsConfigureButton = New MusicBee.Controls.Button()
        Me.inputPluginsList = New MusicBee.Controls.ListView()
        Me.inputPluginsHeader = New MusicBee.Controls.Label()
        Me.inputPluginsLine = New MusicBee.Controls.Line()
        Me.videoPlayerWindows = New MusicBee.Controls.RadioButton()
        Me.videoPlayerLocation = New MusicBee.Controls.TextBox()
        Me.videoPlayerExternal = New MusicBee.Controls.RadioButton()
        Me.videoPlayerHeader = New MusicBee.Controls.Label()
        Me.videoPlayerLine = New MusicBee.Controls.Line()
        Me.effectsFadeIn = New MusicBee.Controls.CheckBox()
        Me.effectsCrossfadeValue = New MusicBee.Controls.TextBox()
        Me.effectsSilencePeriod = New MusicBee.Controls.TextBox()
        Me.effectsSilenceLabel = New MusicBee.Controls.Label()
        Me.effectsTrimSilence = New MusicBee.Controls.CheckBox()
        Me.effectsAddSilence = New MusicBee.Controls.CheckBox()
        Me.effectsLogarithmicVolume = New MusicBee.Controls.CheckBox()
        Me.effectCrossadeSkipTrack = New MusicBee.Controls.CheckBox()
        Me.effectDontCrossadeAlbum = New MusicBee.Controls.CheckBox()
        Me.effectsReplayGainEnabled = New MusicBee.Controls.CheckBox()
        Me.effectsNormaliseStreamVolume = New MusicBee.Controls.CheckBox()
        Me.effectsDspManagerButton = New MusicBee.Controls.Button()
        Me.effectsFadeStop = New MusicBee.Controls.CheckBox()
        Me.effectsSecondsLabel = New MusicBee.Controls.Label()
        Me.effectsCrossfade = New MusicBee.Controls.CheckBox()
        Me.soundEffectsHeader = New MusicBee.Controls.Label()
        Me.soundEffectsLine = New MusicBee.Controls.Line()
        Me.playerOutputApi = New MusicBee.Controls.ComboBox()
        Me.playerAsioConfigButton = New MusicBee.Controls.Button()
        Me.playerOutputLabel = New MusicBee.Controls.Label()
        Me.playerResampleRate = New MusicBee.Controls.ComboBox()
        Me.playerUpmixStereo = New MusicBee.Controls.CheckBox()
        Me.player32BitOutput = New MusicBee.Controls.CheckBox()
        Me.playerResampleOn = New MusicBee.Controls.CheckBox()
        Me.playerMinimiseStutter = New MusicBee.Controls.CheckBox()
        Me.playerSoundDevice = New MusicBee.Controls.ComboBox()
        Me.playerSoundDeviceLabel = New MusicBee.Controls.Label()
        Me.playerStartupPanel = New MusicBee.Controls.Panel()
        Me.playerStartupResumePosition = New MusicBee.Controls.RadioButton()
        Me.playerStartupResumePlayback = New MusicBee.Controls.RadioButton()
        Me.playerStartupDoNothing = New MusicBee.Controls.RadioButton()
        Me.playerStartupLabel = New MusicBee.Controls.Label()
        Me.playerHeader = New MusicBee.Controls.Label()
        Me.playerLine = New MusicBee.Controls.Line()
        Me.errorProvider = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.playerBuffer = New MusicBee.Controls.Tracker()
        Me.playerBufferInfo = New MusicBee.Controls.Label()
        Me.playerWasapiEventMode = New MusicBee.Controls.CheckBox()
        Me.playerLoadFile = New MusicBee.Controls.CheckBox()
        Me.playerStartupPanel.SuspendLayout()
        CType(Me.errorProvider, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'inputPluginsWinampButton
        '
        Me.inputPluginsWinampButton.Bounds = New System.Drawing.Rectangle(373, 335, 100, 19)
        Me.inputPluginsWinampButton.Name = "inputPluginsWinampButton"
        Me.inputPluginsWinampButton.Text = "Import Winamp"
        '
        'inputPluginsConfigureButton
        '
        Me.inputPluginsConfigureButton.Bounds = New System.Drawing.Rectangle(373, 315, 100, 19)
        Me.inputPluginsConfigureButton.Name = "inputPluginsConfigureButton"
        Me.inputPluginsConfigureButton.Padding = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.inputPluginsConfigureButton.Text = "Configure"
        '
        'inputPluginsList
        '
        Me.inputPluginsList.Bounds = New System.Drawing.Rectangle(31, 315, 336, 34)
        Me.inputPluginsList.Name = "inputPluginsList"
        Me.inputPluginsList.ShowBorders = True
        Me.inputPluginsList.ShowHeader = False
        Me.inputPluginsList.TabIndex = 0
        Me.inputPluginsList.TabStop = False
        '
        'inputPluginsHeader
        '
        Me.inputPluginsHeader.Bounds = New System.Drawing.Rectangle(24, 288, 78, 13)
        Me.inputPluginsHeader.Name = "inputPluginsHeader"
        Me.inputPluginsHeader.Text = "  input plugins  "
        '
        'inputPluginsLine
        '
        Me.inputPluginsLine.Bounds = New System.Drawing.Rectangle(11, 297, 470, 1)
        Me.inputPluginsLine.Name = "inputPluginsLine"
        '
        'videoPlayerWindows
        '
        Me.videoPlayerWindows.Bounds = New System.Drawing.Rectangle(30, 239, 124, 13)
        Me.videoPlayerWindows.GroupId = 2
        Me.videoPlayerWindows.Name = "videoPlayerWindows"
        Me.videoPlayerWindows.TabIndex = 100
        Me.videoPlayerWindows.Text = "use Windows default"
        '
        'videoPlayerLocation
        '
        Me.videoPlayerLocation.Bounds = New System.Drawing.Rectangle(156, 255, 318, 19)
        Me.videoPlayerLocation.EditMask = MusicBee.Controls.StandardEditMask.FilePath
        Me.videoPlayerLocation.Name = "videoPlayerLocation"
        Me.videoPlayerLocation.Padding = New System.Windows.Forms.Padding(2, 2, 22, 2)
        Me.videoPlayerLocation.TabIndex = 0
        Me.videoPlayerLocation.TabStop = False
        '
        'videoPlayerExternal
        '
        Me.videoPlayerExternal.Bounds = New System.Drawing.Rectangle(30, 257, 116, 13)
        Me.videoPlayerExternal.GroupId = 2
        Me.videoPlayerExternal.Name = "videoPlayerExternal"
        Me.videoPlayerExternal.TabIndex = 101
        Me.videoPlayerExternal.Text = "use external player:"
        '
        'videoPlayerHeader
        '
        Me.videoPlayerHeader.Bounds = New System.Drawing.Rectangle(24, 216, 76, 13)
        Me.videoPlayerHeader.Name = "videoPlayerHeader"
        Me.videoPlayerHeader.Text = "  video player  "
        '
        'videoPlayerLine
        '
        Me.videoPlayerLine.Bounds = New System.Drawing.Rectangle(11, 225, 470, 1)
        Me.videoPlayerLine.Name = "videoPlayerLine"
        '
        'effectsFadeIn
        '
        Me.effectsFadeIn.Bounds = New System.Drawing.Rectangle(242, 390, 107, 13)
        Me.effectsFadeIn.Enabled = False
        Me.effectsFadeIn.Name = "effectsFadeIn"
        Me.effectsFadeIn.TabIndex = 403
        Me.effectsFadeIn.Text = "fade in new track"
        '
        'effectsCrossfadeValue
        '
        Me.effectsCrossfadeValue.Bounds = New System.Drawing.Rectangle(156, 387, 28, 19)
        Me.effectsCrossfadeValue.EditMask = MusicBee.Controls.StandardEditMask.[Double]
        Me.effectsCrossfadeValue.Enabled = False
        Me.effectsCrossfadeValue.Name = "effectsCrossfadeValue"
        Me.effectsCrossfadeValue.TabIndex = 401
        '
        'effectsSilencePeriod
        '
        Me.effectsSilencePeriod.Bounds = New System.Drawing.Rectangle(223, 536, 25, 19)
        Me.effectsSilencePeriod.EditMask = MusicBee.Controls.StandardEditMask.[Double]
        Me.effectsSilencePeriod.Enabled = False
        Me.effectsSilencePeriod.Name = "effectsSilencePeriod"
        Me.effectsSilencePeriod.TabIndex = 412
        '
        'effectsSilenceLabel
        '
        Me.effectsSilenceLabel.Bounds = New System.Drawing.Rectangle(252, 538, 47, 13)
        Me.effectsSilenceLabel.Name = "effectsSilenceLabel"
        Me.effectsSilenceLabel.Text = "seconds"
        '
        'effectsTrimSilence
        '
        Me.effectsTrimSilence.Bounds = New System.Drawing.Rectangle(31, 518, 239, 13)
        Me.effectsTrimSilence.Name = "effectsTrimSilence"
        Me.effectsTrimSilence.TabIndex = 410
        Me.effectsTrimSilence.Text = "remove silence at start and end of each track"
        '
        'effectsAddSilence
        '
        Me.effectsAddSilence.Bounds = New System.Drawing.Rectangle(31, 538, 181, 13)
        Me.effectsAddSilence.Name = "effectsAddSilence"
        Me.effectsAddSilence.TabIndex = 411
        Me.effectsAddSilence.Text = "add silence to end of each track:"
        '
        'effectsLogarithmicVolume
        '
        Me.effectsLogarithmicVolume.Bounds = New System.Drawing.Rectangle(31, 500, 168, 13)
        Me.effectsLogarithmicVolume.Name = "effectsLogarithmicVolume"
        Me.effectsLogarithmicVolume.TabIndex = 409
        Me.effectsLogarithmicVolume.Text = "use logarithmic volume scaling"
        '
        'effectCrossadeSkipTrack
        '
        Me.effectCrossadeSkipTrack.Bounds = New System.Drawing.Rectangle(49, 409, 174, 13)
        Me.effectCrossadeSkipTrack.Enabled = False
        Me.effectCrossadeSkipTrack.Name = "effectCrossadeSkipTrack"
        Me.effectCrossadeSkipTrack.TabIndex = 404
        Me.effectCrossadeSkipTrack.Text = "crossfade when skipping tracks"
        '
        'effectDontCrossadeAlbum
        '
        Me.effectDontCrossadeAlbum.Bounds = New System.Drawing.Rectangle(49, 427, 205, 13)
        Me.effectDontCrossadeAlbum.Enabled = False
        Me.effectDontCrossadeAlbum.Name = "effectDontCrossadeAlbum"
        Me.effectDontCrossadeAlbum.TabIndex = 405
        Me.effectDontCrossadeAlbum.Text = "do not crossfade when playing albums"
        '
        'effectsReplayGainEnabled
        '
        Me.effectsReplayGainEnabled.Bounds = New System.Drawing.Rectangle(31, 482, 249, 13)
        Me.effectsReplayGainEnabled.Name = "effectsReplayGainEnabled"
        Me.effectsReplayGainEnabled.TabIndex = 408
        Me.effectsReplayGainEnabled.Text = "normalise volume of tracks with replay gain tags"
        '
        'effectsNormaliseStreamVolume
        '
        Me.effectsNormaliseStreamVolume.Bounds = New System.Drawing.Rectangle(31, 464, 214, 13)
        Me.effectsNormaliseStreamVolume.Name = "effectsNormaliseStreamVolume"
        Me.effectsNormaliseStreamVolume.TabIndex = 407
        Me.effectsNormaliseStreamVolume.Text = "dynamically normalise volume of streams"
        '
        'effectsDspManagerButton
        '
        Me.effectsDspManagerButton.Bounds = New System.Drawing.Rectangle(374, 536, 100, 19)
        Me.effectsDspManagerButton.Name = "effectsDspManagerButton"
        Me.effectsDspManagerButton.Padding = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.effectsDspManagerButton.Text = "Equaliser & DSP..."
        '
        'effectsFadeStop
        '
        Me.effectsFadeStop.Bounds = New System.Drawing.Rectangle(31, 446, 155, 13)
        Me.effectsFadeStop.Name = "effectsFadeStop"
        Me.effectsFadeStop.TabIndex = 406
        Me.effectsFadeStop.Text = "smooth fade when stopping"
        '
        'effectsSecondsLabel
        '
        Me.effectsSecondsLabel.Bounds = New System.Drawing.Rectangle(190, 390, 47, 13)
        Me.effectsSecondsLabel.Name = "effectsSecondsLabel"
        Me.effectsSecondsLabel.Text = "seconds"
        '
        'effectsCrossfade
        '
        Me.effectsCrossfade.Bounds = New System.Drawing.Rectangle(31, 390, 121, 13)
        Me.effectsCrossfade.Name = "effectsCrossfade"
        Me.effectsCrossfade.TabIndex = 400
        Me.effectsCrossfade.Text = "crossfade tracks for:"
        '
        'soundEffectsHeader
        '
        Me.soundEffectsHeader.Bounds = New System.Drawing.Rectangle(24, 365, 83, 13)
        Me.soundEffectsHeader.Name = "soundEffectsHeader"
        Me.soundEffectsHeader.Text = "  sound effects  "
        '
        'soundEffectsLine
        '
        Me.soundEffectsLine.Bounds = New System.Drawing.Rectangle(11, 374, 470, 1)
        Me.soundEffectsLine.Name = "soundEffectsLine"
        '
        'playerOutputApi
        '
        Me.playerOutputApi.Bounds = New System.Drawing.Rectangle(116, 27, 251, 19)
        Me.playerOutputApi.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.playerOutputApi.Name = "playerOutputApi"
        Me.playerOutputApi.TabIndex = 1
        '
        'playerAsioConfigButton
        '
        Me.playerAsioConfigButton.Bounds = New System.Drawing.Rectangle(374, 26, 100, 19)
        Me.playerAsioConfigButton.Enabled = False
        Me.playerAsioConfigButton.Name = "playerAsioConfigButton"
        Me.playerAsioConfigButton.Padding = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.playerAsioConfigButton.Text = "Configure"
        '
        'playerOutputLabel
        '
        Me.playerOutputLabel.Bounds = New System.Drawing.Rectangle(31, 27, 40, 13)
        Me.playerOutputLabel.Name = "playerOutputLabel"
        Me.playerOutputLabel.Text = "output:"
        '
        'playerResampleRate
        '
        Me.playerResampleRate.Bounds = New System.Drawing.Rectangle(203, 162, 55, 19)
        Me.playerResampleRate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.playerResampleRate.Enabled = False
        Me.playerResampleRate.Name = "playerResampleRate"
        Me.playerResampleRate.TabIndex = 8
        '
        'playerUpmixStereo
        '
        Me.playerUpmixStereo.Bounds = New System.Drawing.Rectangle(116, 145, 114, 13)
        Me.playerUpmixStereo.Name = "playerUpmixStereo"
        Me.playerUpmixStereo.TabIndex = 6
        Me.playerUpmixStereo.Text = "upmix stereo to 5.1"
        '
        'player32BitOutput
        '
        Me.player32BitOutput.Bounds = New System.Drawing.Rectangle(116, 72, 104, 13)
        Me.player32BitOutput.Name = "player32BitOutput"
        Me.player32BitOutput.TabIndex = 3
        Me.player32BitOutput.Text = "use 32 bit output"
        '
        'playerResampleOn
        '
        Me.playerResampleOn.Bounds = New System.Drawing.Rectangle(116, 164, 82, 13)
        Me.playerResampleOn.Name = "playerResampleOn"
        Me.playerResampleOn.TabIndex = 7
        Me.playerResampleOn.Text = "resample to:"
        '
        'playerMinimiseStutter
        '
        Me.playerMinimiseStutter.Bounds = New System.Drawing.Rectangle(116, 90, 272, 13)
        Me.playerMinimiseStutter.Name = "playerMinimiseStutter"
        Me.playerMinimiseStutter.TabIndex = 4
        Me.playerMinimiseStutter.Text = "increase buffer size (if tracks stutter during playback)"
        '
        'playerSoundDevice
        '
        Me.playerSoundDevice.Bounds = New System.Drawing.Rectangle(116, 48, 251, 19)
        Me.playerSoundDevice.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.playerSoundDevice.Name = "playerSoundDevice"
        Me.playerSoundDevice.TabIndex = 2
        '
        'playerSoundDeviceLabel
        '
        Me.playerSoundDeviceLabel.Bounds = New System.Drawing.Rectangle(31, 50, 74, 13)
        Me.playerSoundDeviceLabel.Name = "playerSoundDeviceLabel"
        Me.playerSoundDeviceLabel.Text = "sound device:"
        '
        'playerStartupPanel
        '
        Me.playerStartupPanel.Bounds = New System.Drawing.Rectangle(11, 188, 446, 18)
        Me.playerStartupPanel.Controls.Add(Me.playerStartupResumePosition)
        Me.playerStartupPanel.Controls.Add(Me.playerStartupResumePlayback)
        Me.playerStartupPanel.Controls.Add(Me.playerStartupDoNothing)
        Me.playerStartupPanel.Controls.Add(Me.playerStartupLabel)
        Me.playerStartupPanel.Name = "playerStartupPanel"
        Me.playerStartupPanel.TabIndex = 10
        Me.playerStartupPanel.TabStop = False
        '
        'playerStartupResumePosition
        '
        Me.playerStartupResumePosition.Bounds = New System.Drawing.Rectangle(304, 0, 98, 13)
        Me.playerStartupResumePosition.GroupId = 1
        Me.playerStartupResumePosition.Name = "playerStartupResumePosition"
        Me.playerStartupResumePosition.TabIndex = 3
        Me.playerStartupResumePosition.Text = "resume position"
        '
        'playerStartupResumePlayback
        '
        Me.playerStartupResumePlayback.Bounds = New System.Drawing.Rectangle(187, 0, 105, 13)
        Me.playerStartupResumePlayback.GroupId = 1
        Me.playerStartupResumePlayback.Name = "playerStartupResumePlayback"
        Me.playerStartupResumePlayback.TabIndex = 2
        Me.playerStartupResumePlayback.Text = "resume playback"
        '
        'playerStartupDoNothing
        '
        Me.playerStartupDoNothing.Bounds = New System.Drawing.Rectangle(104, 0, 75, 13)
        Me.playerStartupDoNothing.GroupId = 1
        Me.playerStartupDoNothing.Name = "playerStartupDoNothing"
        Me.playerStartupDoNothing.TabIndex = 1
        Me.playerStartupDoNothing.Text = "do nothing"
        '
        'playerStartupLabel
        '
        Me.playerStartupLabel.Bounds = New System.Drawing.Rectangle(20, 0, 57, 13)
        Me.playerStartupLabel.Name = "playerStartupLabel"
        Me.playerStartupLabel.Text = "on startup:"
        '
        'playerHeader
        '
        Me.playerHeader.Bounds = New System.Drawing.Rectangle(24, 6, 76, 13)
        Me.playerHeader.Name = "playerHeader"
        Me.playerHeader.Text = "  audio player  "
        '
        'playerLine
        '
        Me.playerLine.Bounds = New System.Drawing.Rectangle(11, 15, 470, 1)
        Me.playerLine.Name = "playerLine"
        '
        'errorProvider
        '
        Me.errorProvider.BlinkStyle = System.Windows.Forms.ErrorBlinkStyle.NeverBlink
        Me.errorProvider.ContainerControl = Me
        '
        'playerBuffer
        '
        Me.playerBuffer.Bounds = New System.Drawing.Rectangle(135, 110, 232, 11)
        Me.playerBuffer.Enabled = False
        Me.playerBuffer.Name = "playerBuffer"
        Me.playerBuffer.TabIndex = 0
        Me.playerBuffer.TabStop = False
        '
        'playerBufferInfo
        '
        Me.playerBufferInfo.AutoSize = False
        Me.playerBufferInfo.Bounds = New System.Drawing.Rectangle(374, 108, 63, 13)
        Me.playerBufferInfo.Name = "playerBufferInfo"
        Me.playerBufferInfo.Text = "1 second"
        '
        'playerWasapiEventMode
        '
        Me.playerWasapiEventMode.Bounds = New System.Drawing.Rectangle(116, 72, 81, 13)
        Me.playerWasapiEventMode.Name = "playerWasapiEventMode"
        Me.playerWasapiEventMode.TabIndex = 3
        Me.playerWasapiEventMode.Text = "event mode"
        Me.playerWasapiEventMode.Visible = False
        '
        'playerLoadFile
        '
        Me.playerLoadFile.Bounds = New System.Drawing.Rectangle(135, 126, 179, 13)
        Me.playerLoadFile.Enabled = False
        Me.playerLoadFile.Name = "playerLoadFile"
        Me.playerLoadFile.TabIndex = 5
        Me.playerLoadFile.Text = "or load the entire file into memory"
        '
        'SystemConfigurationPanel5
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.playerLoadFile)
        Me.Controls.Add(Me.playerWasapiEventMode)
        Me.Controls.Add(Me.playerMinimiseStutter)
        Me.Controls.Add(Me.playerBuffer)
        Me.Controls.Add(Me.playerBufferInfo)
        Me.Controls.Add(Me.inputPluginsWinampButton)
        Me.Controls.Add(Me.inputPluginsConfigureButton)
        Me.Controls.Add(Me.inputPluginsList)
        Me.Controls.Add(Me.inputPluginsHeader)
        Me.Controls.Add(Me.inputPluginsLine)
        Me.Controls.Add(Me.videoPlayerWindows)
        Me.Controls.Add(Me.videoPlayerLocation)
        Me.Controls.Add(Me.videoPlayerExternal)
        Me.Controls.Add(Me.videoPlayerHeader)
        Me.Controls.Add(Me.videoPlayerLine)
        Me.Controls.Add(Me.effectsFadeIn)
        Me.Controls.Add(Me.effectsCrossfadeValue)
        Me.Controls.Add(Me.effectsSilencePeriod)
        Me.Controls.Add(Me.effectsSilenceLabel)
        Me.Controls.Add(Me.effectsTrimSilence)
        Me.Controls.Add(Me.effectsAddSilence)
        Me.Controls.Add(Me.effectsLogarithmicVolume)
        Me.Controls.Add(Me.effectCrossadeSkipTrack)
        Me.Controls.Add(Me.effectDontCrossadeAlbum)
        Me.Controls.Add(Me.effectsReplayGainEnabled)
        Me.Controls.Add(Me.effectsNormaliseStreamVolume)
        Me.Controls.Add(Me.effectsDspManagerButton)
        Me.Controls.Add(Me.effectsFadeStop)
        Me.Controls.Add(Me.effectsSecondsLabel)
        Me.Controls.Add(Me.effectsCrossfade)
        Me.Controls.Add(Me.soundEffectsHeader)
        Me.Controls.Add(Me.soundEffectsLine)
        Me.Controls.Add(Me.playerOutputApi)
        Me.Controls.Add(Me.playerAsioConfigButton)
        Me.Controls.Add(Me.playerOutputLabel)
        Me.Controls.Add(Me.playerResampleRate)
        Me.Controls.Add(Me.playerUpmixStereo)
        Me.Controls.Add(Me.player32BitOutput)
        Me.Controls.Add(Me.playerResampleOn)
        Me.Controls.Add(Me.playerSoundDevice)
        Me.Controls.Add(Me.playerSoundDeviceLabel)
        Me.Controls.Add(Me.playerStartupPanel)
        Me.Controls.Add(Me.playerHeader)
        Me.Controls.Add(Me.playerLine)
        Me.Name = "SystemConfigurationPanel5"
        Me.Size = New System.Drawing.Size(485, 570)
        Me.playerStartupPanel.ResumeLayout(False)
        Me.playerStartupPanel.PerformLayout()
        CType(Me.errorProvider, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private inputPluginsWinampButton As Controls.Button
    Private inputPluginsConfigureButton As Controls.Button
    Private inputPluginsList As Controls.ListView
    Private inputPluginsHeader As Controls.Label
    Private inputPluginsLine As Controls.Line
    Private videoPlayerWindows As Controls.RadioButton
    Private videoPlayerLocation As Controls.TextBox
    Private videoPlayerExternal As Controls.RadioButton
    Private videoPlayerHeader As Controls.Label
    Private videoPlayerLine As Controls.Line
    Private effectsFadeIn As Controls.CheckBox
    Private effectsCrossfadeValue As Controls.TextBox
    Private effectsSilencePeriod As Controls.TextBox
    Private effectsSilenceLabel As Controls.Label
    Private effectsTrimSilence As Controls.CheckBox
    Private effectsAddSilence As Controls.CheckBox
    Private effectsLogarithmicVolume As Controls.CheckBox
    Private effectCrossadeSkipTrack As Controls.CheckBox
    Private effectDontCrossadeAlbum As Controls.CheckBox
    Private effectsReplayGainEnabled As Controls.CheckBox
    Private effectsNormaliseStreamVolume As Controls.CheckBox
    Private effectsDspManagerButton As Controls.Button
    Private effectsFadeStop As Controls.CheckBox
    Private effectsSecondsLabel As Controls.Label
    Private effectsCrossfade As Controls.CheckBox
    Private soundEffectsHeader As Controls.Label
    Private soundEffectsLine As Controls.Line
    Private playerOutputApi As Controls.ComboBox
    Private playerAsioConfigButton As Controls.Button
    Private playerOutputLabel As Controls.Label
    Private playerResampleRate As Controls.ComboBox
    Private playerUpmixStereo As Controls.CheckBox
    Private player32BitOutput As Controls.CheckBox
    Private playerResampleOn As Controls.CheckBox
    Private playerMinimiseStutter As Controls.CheckBox
    Private playerSoundDevice As Controls.ComboBox
    Private playerSoundDeviceLabel As Controls.Label
    Private playerStartupPanel As Controls.Panel
    Private playerStartupResumePosition As Controls.RadioButton
    Private playerStartupResumePlayback As Controls.RadioButton
    Private playerStartupDoNothing As Controls.RadioButton
    Private playerStartupLabel As Controls.Label
    Private playerHeader As Controls.Label
    Private playerLine As Controls.Line
    Private errorProvider As System.Windows.Forms.ErrorProvider
    Private components As System.ComponentModel.IContainer
    Private playerBufferInfo As Controls.Label
    Private playerBuffer As Controls.Tracker
    Private playerWasapiEventMode As Controls.CheckBox
    Private playerLoadFile As Controls.CheckBox
End Class
