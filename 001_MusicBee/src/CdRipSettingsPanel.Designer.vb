<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class CdRipSettingsPanel
  Inherits Controls.DesignerPanel

  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    Me.components.Dispose()
    MyBase.Dispose(disposing)
  End Sub

  Private components As System.ComponentModel.IContainer

  <System.Diagnostics.DebuggerStepThrough()>
  Private Sub InitializeComponent()
    Me.components = New System.ComponentModel.Container()
    Me.errorProvider = New System.Windows.Forms.ErrorProvider(Me.components)
    Me.addToLibrary = New Controls.RadioButton()
    Me.addToInbox = New Controls.RadioButton()
    Me.albumNamingTemplate = New Controls.TemplateBuilderTextBox()
    Me.fileNamingTemplate = New Controls.TemplateBuilderTextBox()
    Me.destination = New Controls.TextBox()
    Me.encoderSettingsButton = New Controls.Button()
    Me.ripSpeed = New Controls.ComboBox()
    Me.ripSpeedLabel = New Controls.Label()
    Me.accurateRipAlwaysShow = New Controls.CheckBox()
    Me.accurateRip = New Controls.CheckBox()
    Me.soundUrl = New Controls.TextBox()
    Me.soundUrlLabel = New Controls.Label()
    Me.autoRip = New Controls.CheckBox()
    Me.driveSettingsHeader = New Controls.Label()
    Me.verifySettingsPanel = New Controls.Panel()
    Me.c2Supported = New Controls.CheckBox()
    Me.verifyRip = New Controls.RadioButton()
    Me.dontVerifyRip = New Controls.RadioButton()
    Me.findOffsetButton = New Controls.Button()
    Me.driveSelector = New Controls.ComboBox()
    Me.driveSettingsLine = New Controls.Line()
    Me.offsetCorrection = New Controls.TextBox()
    Me.offsetLabel = New Controls.Label()
    Me.saveSingleFileLabel = New Controls.Label()
    Me.saveIndividualFilesLabel = New Controls.Label()
    Me.searchInternet = New Controls.CheckBox()
    Me.convertToFormat = New Controls.ComboBox()
    Me.encodingProfile = New Controls.ComboBox()
    Me.encodingProfileLabel = New Controls.Label()
    Me.adjustVolumeCheck = New Controls.CheckBox()
    Me.convertToFormatLabel = New Controls.Label()
    Me.saveToFolderLabel = New Controls.Label()
    Me.preGapHandlingLabel = New Controls.Label()
    Me.preGapPanel = New Controls.Panel()
    Me.preGapRemove = New Controls.RadioButton()
    Me.preGapAppend = New Controls.RadioButton()
    CType(Me.errorProvider, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.verifySettingsPanel.SuspendLayout()
    Me.preGapPanel.SuspendLayout()
    Me.SuspendLayout()
    '
    'errorProvider
    '
    Me.errorProvider.BlinkStyle = System.Windows.Forms.ErrorBlinkStyle.NeverBlink
    Me.errorProvider.ContainerControl = Me
    '
    'addToLibrary
    '
    Me.addToLibrary.Bounds = New System.Drawing.Rectangle(93, 45, 24, 2)
    Me.addToLibrary.Name = "addToLibrary"
    Me.addToLibrary.TabIndex = 3
    '
    'addToInbox
    '
    Me.addToInbox.Bounds = New System.Drawing.Rectangle(236, 45, 24, 2)
    Me.addToInbox.Name = "addToInbox"
    Me.addToInbox.TabIndex = 4
    '
    'albumNamingTemplate
    '
    Me.albumNamingTemplate.Bounds = New System.Drawing.Rectangle(0, 149, 414, 19)
    Me.albumNamingTemplate.Name = "albumNamingTemplate"
    Me.albumNamingTemplate.Padding = New System.Windows.Forms.Padding(2, 2, 22, 2)
    Me.albumNamingTemplate.TabIndex = 8
    '
    'fileNamingTemplate
    '
    Me.fileNamingTemplate.Bounds = New System.Drawing.Rectangle(0, 108, 414, 19)
    Me.fileNamingTemplate.Name = "fileNamingTemplate"
    Me.fileNamingTemplate.Padding = New System.Windows.Forms.Padding(2, 2, 20, 2)
    Me.fileNamingTemplate.TabIndex = 6
    '
    'destination
    '
    Me.destination.Bounds = New System.Drawing.Rectangle(0, 64, 414, 19)
    Me.destination.Name = "destination"
    Me.destination.Padding = New System.Windows.Forms.Padding(2, 2, 22, 2)
    Me.destination.TabIndex = 5
    '
    'encoderSettingsButton
    '
    Me.encoderSettingsButton.Bounds = New System.Drawing.Rectangle(319, 22, 95, 19)
    Me.encoderSettingsButton.Name = "encoderSettingsButton"
    Me.encoderSettingsButton.Text = "Encoder Settings..."
    '
    'ripSpeed
    '
    Me.ripSpeed.Bounds = New System.Drawing.Rectangle(321, 375, 92, 19)
    Me.ripSpeed.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
    Me.ripSpeed.Name = "ripSpeed"
    Me.ripSpeed.TabIndex = 105
    '
    'ripSpeedLabel
    '
    Me.ripSpeedLabel.Bounds = New System.Drawing.Rectangle(256, 377, 53, 13)
    Me.ripSpeedLabel.Name = "ripSpeedLabel"
    Me.ripSpeedLabel.Text = "rip speed:"
    '
    'accurateRipAlwaysShow
    '
    Me.accurateRipAlwaysShow.Bounds = New System.Drawing.Rectangle(21, 395, 118, 13)
    Me.accurateRipAlwaysShow.Enabled = False
    Me.accurateRipAlwaysShow.Name = "accurateRipAlwaysShow"
    Me.accurateRipAlwaysShow.TabIndex = 103
    Me.accurateRipAlwaysShow.Text = "always show results"
    '
    'accurateRip
    '
    Me.accurateRip.Bounds = New System.Drawing.Rectangle(2, 377, 194, 13)
    Me.accurateRip.Name = "accurateRip"
    Me.accurateRip.TabIndex = 102
    Me.accurateRip.Text = "validate rips using AccurateRip.com"
    '
    'soundUrl
    '
    Me.soundUrl.Bounds = New System.Drawing.Rectangle(117, 270, 296, 19)
    Me.soundUrl.Name = "soundUrl"
    Me.soundUrl.Padding = New System.Windows.Forms.Padding(2, 2, 22, 2)
    Me.soundUrl.TabIndex = 15
    Me.soundUrl.TabStop = False
    '
    'soundUrlLabel
    '
    Me.soundUrlLabel.Bounds = New System.Drawing.Rectangle(0, 272, 107, 13)
    Me.soundUrlLabel.Name = "soundUrlLabel"
    Me.soundUrlLabel.Text = "rip completion sound:"
    '
    'autoRip
    '
    Me.autoRip.Bounds = New System.Drawing.Rectangle(0, 206, 198, 13)
    Me.autoRip.Name = "autoRip"
    Me.autoRip.TabIndex = 10
    Me.autoRip.Text = "automatically start rip on CD insertion"
    '
    'driveSettingsHeader
    '
    Me.driveSettingsHeader.Bounds = New System.Drawing.Rectangle(14, 320, 81, 13)
    Me.driveSettingsHeader.Name = "driveSettingsHeader"
    Me.driveSettingsHeader.Text = "  drive settings  "
    '
    'verifySettingsPanel
    '
    Me.verifySettingsPanel.Bounds = New System.Drawing.Rectangle(0, 418, 412, 18)
    Me.verifySettingsPanel.Controls.Add(Me.c2Supported)
    Me.verifySettingsPanel.Controls.Add(Me.verifyRip)
    Me.verifySettingsPanel.Controls.Add(Me.dontVerifyRip)
    Me.verifySettingsPanel.Name = "verifySettingsPanel"
    Me.verifySettingsPanel.TabIndex = 110
    Me.verifySettingsPanel.TabStop = False
    '
    'c2Supported
    '
    Me.c2Supported.Bounds = New System.Drawing.Rectangle(256, 0, 100, 13)
    Me.c2Supported.Enabled = False
    Me.c2Supported.Name = "c2Supported"
    Me.c2Supported.TabIndex = 3
    Me.c2Supported.Text = "check C2 errors"
    '
    'verifyRip
    '
    Me.verifyRip.Bounds = New System.Drawing.Rectangle(81, 0, 161, 13)
    Me.verifyRip.Name = "verifyRip"
    Me.verifyRip.TabIndex = 2
    Me.verifyRip.Text = "secure rip with error recovery"
    '
    'dontVerifyRip
    '
    Me.dontVerifyRip.Bounds = New System.Drawing.Rectangle(0, 0, 65, 13)
    Me.dontVerifyRip.Name = "dontVerifyRip"
    Me.dontVerifyRip.TabIndex = 1
    Me.dontVerifyRip.Text = "quick rip"
    '
    'findOffsetButton
    '
    Me.findOffsetButton.Bounds = New System.Drawing.Rectangle(361, 346, 52, 19)
    Me.findOffsetButton.Name = "findOffsetButton"
    Me.findOffsetButton.Text = "Lookup"
    '
    'driveSelector
    '
    Me.driveSelector.Bounds = New System.Drawing.Rectangle(0, 346, 200, 19)
    Me.driveSelector.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
    Me.driveSelector.Name = "driveSelector"
    Me.driveSelector.TabIndex = 100
    '
    'driveSettingsLine
    '
    Me.driveSettingsLine.Bounds = New System.Drawing.Rectangle(0, 328, 414, 1)
    Me.driveSettingsLine.Name = "driveSettingsLine"
    '
    'offsetCorrection
    '
    Me.offsetCorrection.Bounds = New System.Drawing.Rectangle(321, 346, 36, 19)
    Me.offsetCorrection.MaxLength = 5
    Me.offsetCorrection.Name = "offsetCorrection"
    Me.offsetCorrection.TabIndex = 101
    '
    'offsetLabel
    '
    Me.offsetLabel.Bounds = New System.Drawing.Rectangle(256, 348, 60, 13)
    Me.offsetLabel.Name = "offsetLabel"
    Me.offsetLabel.Text = "read offset:"
    '
    'saveSingleFileLabel
    '
    Me.saveSingleFileLabel.Bounds = New System.Drawing.Rectangle(0, 132, 261, 13)
    Me.saveSingleFileLabel.Name = "saveSingleFileLabel"
    Me.saveSingleFileLabel.Text = "file naming when ripping the entire disc as a single file:"
    '
    'saveIndividualFilesLabel
    '
    Me.saveIndividualFilesLabel.Bounds = New System.Drawing.Rectangle(0, 90, 260, 13)
    Me.saveIndividualFilesLabel.Name = "saveIndividualFilesLabel"
    Me.saveIndividualFilesLabel.Text = "file naming when ripping each track as a separate file:"
    '
    'searchInternet
    '
    Me.searchInternet.Bounds = New System.Drawing.Rectangle(0, 227, 272, 13)
    Me.searchInternet.Name = "searchInternet"
    Me.searchInternet.TabIndex = 11
    Me.searchInternet.Text = "automatically retrieve album artwork from the internet"
    '
    'convertToFormat
    '
    Me.convertToFormat.Bounds = New System.Drawing.Rectangle(61, 0, 80, 19)
    Me.convertToFormat.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
    Me.convertToFormat.MaxDropDownItems = 16
    Me.convertToFormat.Name = "convertToFormat"
    Me.convertToFormat.TabIndex = 1
    '
    'encodingProfile
    '
    Me.encodingProfile.Bounds = New System.Drawing.Rectangle(214, 0, 200, 19)
    Me.encodingProfile.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
    Me.encodingProfile.Name = "encodingProfile"
    Me.encodingProfile.TabIndex = 2
    '
    'encodingProfileLabel
    '
    Me.encodingProfileLabel.Bounds = New System.Drawing.Rectangle(174, 2, 38, 13)
    Me.encodingProfileLabel.Name = "encodingProfileLabel"
    Me.encodingProfileLabel.Text = "profile:"
    '
    'adjustVolumeCheck
    '
    Me.adjustVolumeCheck.Bounds = New System.Drawing.Rectangle(0, 248, 218, 13)
    Me.adjustVolumeCheck.Name = "adjustVolumeCheck"
    Me.adjustVolumeCheck.TabIndex = 14
    Me.adjustVolumeCheck.Text = "analyse volume and write replaygain tags"
    '
    'convertToFormatLabel
    '
    Me.convertToFormatLabel.Bounds = New System.Drawing.Rectangle(0, 2, 60, 13)
    Me.convertToFormatLabel.Name = "convertToFormatLabel"
    Me.convertToFormatLabel.Text = "encode as:"
    '
    'saveToFolderLabel
    '
    Me.saveToFolderLabel.Bounds = New System.Drawing.Rectangle(0, 46, 74, 13)
    Me.saveToFolderLabel.Name = "saveToFolderLabel"
    Me.saveToFolderLabel.Text = "save to folder:"
    '
    'preGapHandlingLabel
    '
    Me.preGapHandlingLabel.Bounds = New System.Drawing.Rectangle(0, 180, 89, 13)
    Me.preGapHandlingLabel.Name = "preGapHandlingLabel"
    Me.preGapHandlingLabel.Text = "pre-gap handling:"
    '
    'preGapPanel
    '
    Me.preGapPanel.Bounds = New System.Drawing.Rectangle(96, 180, 322, 18)
    Me.preGapPanel.Controls.Add(Me.preGapRemove)
    Me.preGapPanel.Controls.Add(Me.preGapAppend)
    Me.preGapPanel.Name = "preGapPanel"
    Me.preGapPanel.TabIndex = 9
    Me.preGapPanel.TabStop = False
    '
    'preGapRemove
    '
    Me.preGapRemove.Bounds = New System.Drawing.Rectangle(134, 0, 60, 13)
    Me.preGapRemove.Name = "preGapRemove"
    Me.preGapRemove.TabIndex = 3
    Me.preGapRemove.Text = "remove"
    '
    'preGapAppend
    '
    Me.preGapAppend.Bounds = New System.Drawing.Rectangle(0, 0, 123, 13)
    Me.preGapAppend.Name = "preGapAppend"
    Me.preGapAppend.TabIndex = 1
    Me.preGapAppend.Text = "append to prior track"
    '
    'CdRipSettingsPanel
    '
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
    Me.Controls.Add(Me.preGapHandlingLabel)
    Me.Controls.Add(Me.preGapPanel)
    Me.Controls.Add(Me.addToLibrary)
    Me.Controls.Add(Me.addToInbox)
    Me.Controls.Add(Me.albumNamingTemplate)
    Me.Controls.Add(Me.fileNamingTemplate)
    Me.Controls.Add(Me.destination)
    Me.Controls.Add(Me.encoderSettingsButton)
    Me.Controls.Add(Me.ripSpeed)
    Me.Controls.Add(Me.ripSpeedLabel)
    Me.Controls.Add(Me.accurateRipAlwaysShow)
    Me.Controls.Add(Me.accurateRip)
    Me.Controls.Add(Me.soundUrl)
    Me.Controls.Add(Me.soundUrlLabel)
    Me.Controls.Add(Me.autoRip)
    Me.Controls.Add(Me.driveSettingsHeader)
    Me.Controls.Add(Me.verifySettingsPanel)
    Me.Controls.Add(Me.findOffsetButton)
    Me.Controls.Add(Me.driveSelector)
    Me.Controls.Add(Me.driveSettingsLine)
    Me.Controls.Add(Me.offsetCorrection)
    Me.Controls.Add(Me.offsetLabel)
    Me.Controls.Add(Me.saveSingleFileLabel)
    Me.Controls.Add(Me.saveIndividualFilesLabel)
    Me.Controls.Add(Me.searchInternet)
    Me.Controls.Add(Me.convertToFormat)
    Me.Controls.Add(Me.encodingProfile)
    Me.Controls.Add(Me.encodingProfileLabel)
    Me.Controls.Add(Me.adjustVolumeCheck)
    Me.Controls.Add(Me.convertToFormatLabel)
    Me.Controls.Add(Me.saveToFolderLabel)
    Me.Name = "CdRipSettingsPanel"
    Me.Size = New System.Drawing.Size(414, 461)
    CType(Me.errorProvider, System.ComponentModel.ISupportInitialize).EndInit()
    Me.verifySettingsPanel.ResumeLayout(False)
    Me.verifySettingsPanel.PerformLayout()
    Me.preGapPanel.ResumeLayout(False)
    Me.preGapPanel.PerformLayout()
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub

  Private searchInternet As Controls.CheckBox
  Private albumNamingTemplate As Controls.TemplateBuilderTextBox
  Private fileNamingTemplate As Controls.TemplateBuilderTextBox
  Private convertToFormat As Controls.ComboBox
  Private encodingProfile As Controls.ComboBox
  Private encodingProfileLabel As Controls.Label
  Private adjustVolumeCheck As Controls.CheckBox
  Private convertToFormatLabel As Controls.Label
  Private destination As Controls.TextBox
  Private saveToFolderLabel As Controls.Label
  Private errorProvider As System.Windows.Forms.ErrorProvider
  Private saveIndividualFilesLabel As Controls.Label
  Private saveSingleFileLabel As Controls.Label
  Private offsetLabel As Controls.Label
  Private driveSelector As Controls.ComboBox
  Private offsetCorrection As Controls.TextBox
  Private driveSettingsHeader As Controls.Label
  Private driveSettingsLine As Controls.Line
  Private dontVerifyRip As Controls.RadioButton
  Private verifyRip As Controls.RadioButton
  Private verifySettingsPanel As Controls.Panel
  Private accurateRip As Controls.CheckBox
  Private accurateRipAlwaysShow As Controls.CheckBox
  Private findOffsetButton As Controls.Button
  Private c2Supported As Controls.CheckBox
  Private autoRip As Controls.CheckBox
  Private soundUrl As Controls.TextBox
  Private soundUrlLabel As Controls.Label
  Private ripSpeed As Controls.ComboBox
  Private ripSpeedLabel As Controls.Label
  Private encoderSettingsButton As Controls.Button
  Private addToLibrary As Controls.RadioButton
  Private addToInbox As Controls.RadioButton
  Private preGapHandlingLabel As Controls.Label
  Private preGapPanel As Controls.Panel
  Private preGapRemove As Controls.RadioButton
  Private preGapAppend As Controls.RadioButton
End Class
