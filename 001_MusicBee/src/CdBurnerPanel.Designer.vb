Imports MusicBee.Controls

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend NotInheritable Class CdBurnerPanel
    Inherits MusicBee.Controls.DesignerPanel

    Private closeButton As MusicBee.Controls.Button
    Private actionButton As MusicBee.Controls.Button
    Private fileList As MusicBee.Controls.VirtualListView
    Private duplicatesWarningLabel As MusicBee.Controls.Label
    Private seperatorLine2 As MusicBee.Controls.Line
    Private autoMinimise As MusicBee.Controls.CheckBox
    Private filesToBurnLabel As MusicBee.Controls.Label
    Private driveSelector As MusicBee.Controls.ComboBox
    Private burnToLabel As MusicBee.Controls.Label
    Private discVolumeLabel As MusicBee.Controls.TextBox
    Private discDescriptionLabel As MusicBee.Controls.Label
    Private deleteSourceFiles As MusicBee.Controls.CheckBox
    Private playSound As MusicBee.Controls.CheckBox
    Private onCompletionLabel As MusicBee.Controls.Label
    Private ejectDisc As MusicBee.Controls.CheckBox
    Private burnModeData As MusicBee.Controls.RadioButton
    Private burnModeAudio As MusicBee.Controls.RadioButton
    Private discFormatLabel As MusicBee.Controls.Label
    Private burnSpeedLabel As MusicBee.Controls.Label
    Private burnSpeed As MusicBee.Controls.ComboBox
    Private trackGap As MusicBee.Controls.ComboBox
    Private trackGapLabel As MusicBee.Controls.Label
    Private levelVolumeCheck As MusicBee.Controls.CheckBox
    Private createPlaylistFoldersCheck As MusicBee.Controls.CheckBox
    Private filenamingLabel As MusicBee.Controls.Label
    Private fileNamingTemplate As MusicBee.Controls.TemplateBuilderTextBox
    Private convertMp3Check As MusicBee.Controls.CheckBox
    Private audioCdPanel As MusicBee.Controls.Panel
    Private levelVolumeByAlbum As MusicBee.Controls.RadioButton
    Private levelVolumeByTrack As MusicBee.Controls.RadioButton
    Private dataCdPanel As MusicBee.Controls.Panel
    Private fileMoverToolBar As MusicBee.Controls.CustomToolStrip
    Private moveUpButton As System.Windows.Forms.ToolStripButton
    Private moveDownButton As System.Windows.Forms.ToolStripButton
    Private dragDropLabel As MusicBee.Controls.Label
    Private infoFileSize As MusicBee.Controls.Label
    Private discStatusLabel As MusicBee.Controls.Label
    Private fileSizeLabel As MusicBee.Controls.Label
    Private discsRequiredLabel As MusicBee.Controls.Label
    Private infoDiscsRequired As MusicBee.Controls.Label
    Private infoPlayTime As MusicBee.Controls.Label
    Private playTimeLabel As MusicBee.Controls.Label
    Private mp3FileEstimatesLabel As MusicBee.Controls.Label
    Private saveArtwork As MusicBee.Controls.CheckBox
    Private capacity As MusicBee.Controls.ComboBox

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        RemoveHandler MusicBee.Media.StorageManager.CdMediaStatusChange, AddressOf Me.StorageManager_CdMediaStatusChange
        Me.Abort()
        MyBase.Dispose(disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.closeButton = New MusicBee.Controls.Button()
        Me.actionButton = New MusicBee.Controls.Button()
        Me.fileList = New MusicBee.Controls.VirtualListView()
        Me.duplicatesWarningLabel = New MusicBee.Controls.Label()
        Me.capacity = New MusicBee.Controls.ComboBox()
        Me.discsRequiredLabel = New MusicBee.Controls.Label()
        Me.infoDiscsRequired = New MusicBee.Controls.Label()
        Me.infoPlayTime = New MusicBee.Controls.Label()
        Me.playTimeLabel = New MusicBee.Controls.Label()
        Me.fileSizeLabel = New MusicBee.Controls.Label()
        Me.discStatusLabel = New MusicBee.Controls.Label()
        Me.infoFileSize = New MusicBee.Controls.Label()
        Me.dragDropLabel = New MusicBee.Controls.Label()
        Me.burnModeData = New MusicBee.Controls.RadioButton()
        Me.fileMoverToolBar = New MusicBee.Controls.CustomToolStrip()
        Me.moveUpButton = New System.Windows.Forms.ToolStripButton()
        Me.moveDownButton = New System.Windows.Forms.ToolStripButton()
        Me.dataCdPanel = New MusicBee.Controls.Panel()
        Me.fileNamingTemplate = New MusicBee.Controls.TemplateBuilderTextBox()
        Me.saveArtwork = New MusicBee.Controls.CheckBox()
        Me.mp3FileEstimatesLabel = New MusicBee.Controls.Label()
        Me.filenamingLabel = New MusicBee.Controls.Label()
        Me.createPlaylistFoldersCheck = New MusicBee.Controls.CheckBox()
        Me.convertMp3Check = New MusicBee.Controls.CheckBox()
        Me.audioCdPanel = New MusicBee.Controls.Panel()
        Me.levelVolumeByAlbum = New MusicBee.Controls.RadioButton()
        Me.levelVolumeByTrack = New MusicBee.Controls.RadioButton()
        Me.trackGap = New MusicBee.Controls.ComboBox()
        Me.levelVolumeCheck = New MusicBee.Controls.CheckBox()
        Me.trackGapLabel = New MusicBee.Controls.Label()
        Me.burnModeAudio = New MusicBee.Controls.RadioButton()
        Me.discFormatLabel = New MusicBee.Controls.Label()
        Me.burnSpeedLabel = New MusicBee.Controls.Label()
        Me.burnSpeed = New MusicBee.Controls.ComboBox()
        Me.discVolumeLabel = New MusicBee.Controls.TextBox()
        Me.discDescriptionLabel = New MusicBee.Controls.Label()
        Me.deleteSourceFiles = New MusicBee.Controls.CheckBox()
        Me.playSound = New MusicBee.Controls.CheckBox()
        Me.onCompletionLabel = New MusicBee.Controls.Label()
        Me.ejectDisc = New MusicBee.Controls.CheckBox()
        Me.driveSelector = New MusicBee.Controls.ComboBox()
        Me.burnToLabel = New MusicBee.Controls.Label()
        Me.filesToBurnLabel = New MusicBee.Controls.Label()
        Me.autoMinimise = New MusicBee.Controls.CheckBox()
        Me.seperatorLine2 = New MusicBee.Controls.Line()
        Me.fileMoverToolBar.SuspendLayout()
        Me.dataCdPanel.SuspendLayout()
        Me.audioCdPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'closeButton
        '
        Me.closeButton.Bounds = New System.Drawing.Rectangle(618, 471, 70, 21)
        Me.closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.closeButton.Name = "closeButton"
        Me.closeButton.Text = "Close"
        '
        'actionButton
        '
        Me.actionButton.Bounds = New System.Drawing.Rectangle(538, 471, 70, 21)
        Me.actionButton.Enabled = False
        Me.actionButton.Name = "actionButton"
        Me.actionButton.Text = "Burn"
        '
        'fileList
        '
        Me.fileList.AllowColumnReorder = False
        Me.fileList.AllowColumnSorting = False
        Me.fileList.AllowDrop = True
        Me.fileList.Bounds = New System.Drawing.Rectangle(13, 212, 675, 193)
        Me.fileList.CheckBoxes = True
        Me.fileList.ItemHeight = 19
        Me.fileList.Name = "fileList"
        Me.fileList.OwnerDraw = True
        Me.fileList.ReadOnly = False
        Me.fileList.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.fileList.ShowBorders = True
        Me.fileList.TabIndex = 0
        Me.fileList.TabStop = False
        '
        'duplicatesWarningLabel
        '
        Me.duplicatesWarningLabel.Bounds = New System.Drawing.Rectangle(155, 192, 348, 13)
        Me.duplicatesWarningLabel.Name = "duplicatesWarningLabel"
        Me.duplicatesWarningLabel.Text = "some filenames are too long or duplicated - please edit and change them"
        Me.duplicatesWarningLabel.Visible = False
        '
        'capacity
        '
        Me.capacity.Bounds = New System.Drawing.Rectangle(175, 78, 65, 19)
        Me.capacity.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.capacity.Name = "capacity"
        Me.capacity.TabIndex = 11
        '
        'discsRequiredLabel
        '
        Me.discsRequiredLabel.Bounds = New System.Drawing.Rectangle(528, 30, 75, 13)
        Me.discsRequiredLabel.Name = "discsRequiredLabel"
        Me.discsRequiredLabel.Text = "discs required:"
        '
        'infoDiscsRequired
        '
        Me.infoDiscsRequired.Bounds = New System.Drawing.Rectangle(614, 30, 5, 15)
        Me.infoDiscsRequired.Name = "infoDiscsRequired"
        '
        'infoPlayTime
        '
        Me.infoPlayTime.Bounds = New System.Drawing.Rectangle(614, 48, 5, 15)
        Me.infoPlayTime.Name = "infoPlayTime"
        '
        'playTimeLabel
        '
        Me.playTimeLabel.Bounds = New System.Drawing.Rectangle(528, 48, 74, 13)
        Me.playTimeLabel.Name = "playTimeLabel"
        Me.playTimeLabel.Text = "total play time:"
        '
        'fileSizeLabel
        '
        Me.fileSizeLabel.Bounds = New System.Drawing.Rectangle(528, 12, 67, 13)
        Me.fileSizeLabel.Name = "fileSizeLabel"
        Me.fileSizeLabel.Text = "total file size:"
        '
        'discStatusLabel
        '
        Me.discStatusLabel.AutoSize = False
        Me.discStatusLabel.Bounds = New System.Drawing.Rectangle(251, 475, 268, 15)
        Me.discStatusLabel.Name = "discStatusLabel"
        Me.discStatusLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.discStatusLabel.TextTrimStyle = TextTrimStyle.EndEllipsis
        '
        'infoFileSize
        '
        Me.infoFileSize.Bounds = New System.Drawing.Rectangle(614, 12, 5, 15)
        Me.infoFileSize.Name = "infoFileSize"
        '
        'dragDropLabel
        '
        Me.dragDropLabel.Bounds = New System.Drawing.Rectangle(194, 282, 306, 13)
        Me.dragDropLabel.Name = "dragDropLabel"
        Me.dragDropLabel.Text = "drag and drop music tracks, podcasts, or playlists into this panel"
        '
        'burnModeData
        '
        Me.burnModeData.Bounds = New System.Drawing.Rectangle(325, 81, 118, 13)
        Me.burnModeData.Name = "burnModeData"
        Me.burnModeData.TabIndex = 12
        Me.burnModeData.Text = "data CD/ DVD/ BD"
        '
        'fileMoverToolBar
        '
        CType(Me.fileMoverToolBar, System.Windows.Forms.ToolStrip).Dock = System.Windows.Forms.DockStyle.None
        Me.fileMoverToolBar.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.fileMoverToolBar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.moveUpButton, Me.moveDownButton})
        Me.fileMoverToolBar.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
        Me.fileMoverToolBar.Location = New System.Drawing.Point(640, 188)
        Me.fileMoverToolBar.Name = "fileMoverToolBar"
        Me.fileMoverToolBar.Padding = New System.Windows.Forms.Padding(0)
        Me.fileMoverToolBar.ShowBorders = False
        Me.fileMoverToolBar.Size = New System.Drawing.Size(55, 25)
        Me.fileMoverToolBar.TabIndex = 2
        '
        'moveUpButton
        '
        Me.moveUpButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.moveUpButton.Enabled = False
        Me.moveUpButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.moveUpButton.Margin = New System.Windows.Forms.Padding(1)
        Me.moveUpButton.Name = "moveUpButton"
        Me.moveUpButton.Size = New System.Drawing.Size(23, 22)
        '
        'moveDownButton
        '
        Me.moveDownButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.moveDownButton.Enabled = False
        Me.moveDownButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.moveDownButton.Margin = New System.Windows.Forms.Padding(1)
        Me.moveDownButton.Name = "moveDownButton"
        Me.moveDownButton.Size = New System.Drawing.Size(23, 22)
        '
        'dataCdPanel
        '
        Me.dataCdPanel.Bounds = New System.Drawing.Rectangle(344, 99, 346, 80)
        Me.dataCdPanel.Controls.Add(Me.fileNamingTemplate)
        Me.dataCdPanel.Controls.Add(Me.saveArtwork)
        Me.dataCdPanel.Controls.Add(Me.mp3FileEstimatesLabel)
        Me.dataCdPanel.Controls.Add(Me.filenamingLabel)
        Me.dataCdPanel.Controls.Add(Me.createPlaylistFoldersCheck)
        Me.dataCdPanel.Controls.Add(Me.convertMp3Check)
        Me.dataCdPanel.Enabled = False
        Me.dataCdPanel.Name = "dataCdPanel"
        Me.dataCdPanel.TabIndex = 30
        Me.dataCdPanel.TabStop = False
        '
        'fileNamingTemplate
        '
        Me.fileNamingTemplate.Bounds = New System.Drawing.Rectangle(79, 20, 264, 19)
        Me.fileNamingTemplate.EditMask = MusicBee.Controls.StandardEditMask.FileNamingTemplate
        Me.fileNamingTemplate.Name = "fileNamingTemplate"
        Me.fileNamingTemplate.Padding = New System.Windows.Forms.Padding(2, 2, 20, 2)
        Me.fileNamingTemplate.TabIndex = 2
        Me.fileNamingTemplate.TabStop = False
        '
        'saveArtwork
        '
        Me.saveArtwork.Bounds = New System.Drawing.Rectangle(0, 43, 144, 13)
        Me.saveArtwork.Name = "saveArtwork"
        Me.saveArtwork.TabIndex = 3
        Me.saveArtwork.Text = "save artwork to folder.jpg"
        '
        'mp3FileEstimatesLabel
        '
        Me.mp3FileEstimatesLabel.Bounds = New System.Drawing.Rectangle(79, 0, 112, 13)
        Me.mp3FileEstimatesLabel.Name = "mp3FileEstimatesLabel"
        Me.mp3FileEstimatesLabel.Text = "file sizes are estimated"
        Me.mp3FileEstimatesLabel.Visible = False
        '
        'filenamingLabel
        '
        Me.filenamingLabel.Bounds = New System.Drawing.Rectangle(0, 22, 60, 13)
        Me.filenamingLabel.Name = "filenamingLabel"
        Me.filenamingLabel.Text = "file naming:"
        '
        'createPlaylistFoldersCheck
        '
        Me.createPlaylistFoldersCheck.Bounds = New System.Drawing.Rectangle(0, 60, 255, 13)
        Me.createPlaylistFoldersCheck.Name = "createPlaylistFoldersCheck"
        Me.createPlaylistFoldersCheck.TabIndex = 4
        Me.createPlaylistFoldersCheck.Text = "create a sub-folder for each playlist and its tracks"
        '
        'convertMp3Check
        '
        Me.convertMp3Check.Bounds = New System.Drawing.Rectangle(0, 0, 65, 13)
        Me.convertMp3Check.Name = "convertMp3Check"
        Me.convertMp3Check.TabIndex = 1
        Me.convertMp3Check.Text = "MP3 CD"
        '
        'audioCdPanel
        '
        Me.audioCdPanel.Bounds = New System.Drawing.Rectangle(118, 99, 162, 80)
        Me.audioCdPanel.Controls.Add(Me.levelVolumeByAlbum)
        Me.audioCdPanel.Controls.Add(Me.levelVolumeByTrack)
        Me.audioCdPanel.Controls.Add(Me.trackGap)
        Me.audioCdPanel.Controls.Add(Me.levelVolumeCheck)
        Me.audioCdPanel.Controls.Add(Me.trackGapLabel)
        Me.audioCdPanel.Name = "audioCdPanel"
        Me.audioCdPanel.TabIndex = 20
        Me.audioCdPanel.TabStop = False
        '
        'levelVolumeByAlbum
        '
        Me.levelVolumeByAlbum.Bounds = New System.Drawing.Rectangle(68, 60, 67, 13)
        Me.levelVolumeByAlbum.Enabled = False
        Me.levelVolumeByAlbum.Name = "levelVolumeByAlbum"
        Me.levelVolumeByAlbum.ShowFocusCues = False
        Me.levelVolumeByAlbum.TabIndex = 4
        Me.levelVolumeByAlbum.Text = "by album"
        '
        'levelVolumeByTrack
        '
        Me.levelVolumeByTrack.Bounds = New System.Drawing.Rectangle(0, 60, 63, 13)
        Me.levelVolumeByTrack.Enabled = False
        Me.levelVolumeByTrack.Name = "levelVolumeByTrack"
        Me.levelVolumeByTrack.ShowFocusCues = False
        Me.levelVolumeByTrack.TabIndex = 3
        Me.levelVolumeByTrack.Text = "by track"
        '
        'trackGap
        '
        Me.trackGap.Bounds = New System.Drawing.Rectangle(1, 20, 161, 19)
        Me.trackGap.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.trackGap.Name = "trackGap"
        Me.trackGap.TabIndex = 1
        '
        'levelVolumeCheck
        '
        Me.levelVolumeCheck.Bounds = New System.Drawing.Rectangle(1, 43, 84, 13)
        Me.levelVolumeCheck.Name = "levelVolumeCheck"
        Me.levelVolumeCheck.TabIndex = 2
        Me.levelVolumeCheck.Text = "level volume"
        '
        'trackGapLabel
        '
        Me.trackGapLabel.Bounds = New System.Drawing.Rectangle(1, 3, 104, 13)
        Me.trackGapLabel.Name = "trackGapLabel"
        Me.trackGapLabel.Text = "gap between tracks:"
        '
        'burnModeAudio
        '
        Me.burnModeAudio.Bounds = New System.Drawing.Rectangle(100, 81, 69, 13)
        Me.burnModeAudio.Checked = True
        Me.burnModeAudio.Name = "burnModeAudio"
        Me.burnModeAudio.TabIndex = 10
        Me.burnModeAudio.Text = "audio CD"
        '
        'discFormatLabel
        '
        Me.discFormatLabel.Bounds = New System.Drawing.Rectangle(12, 81, 61, 13)
        Me.discFormatLabel.Name = "discFormatLabel"
        Me.discFormatLabel.Text = "disc format:"
        '
        'burnSpeedLabel
        '
        Me.burnSpeedLabel.Bounds = New System.Drawing.Rectangle(12, 57, 63, 13)
        Me.burnSpeedLabel.Name = "burnSpeedLabel"
        Me.burnSpeedLabel.Text = "burn speed:"
        '
        'burnSpeed
        '
        Me.burnSpeed.Bounds = New System.Drawing.Rectangle(100, 55, 180, 19)
        Me.burnSpeed.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.burnSpeed.Name = "burnSpeed"
        Me.burnSpeed.TabIndex = 2
        '
        'discVolumeLabel
        '
        Me.discVolumeLabel.Bounds = New System.Drawing.Rectangle(100, 32, 180, 19)
        Me.discVolumeLabel.Enabled = False
        Me.discVolumeLabel.MaxLength = 32
        Me.discVolumeLabel.Name = "discVolumeLabel"
        Me.discVolumeLabel.TabIndex = 1
        Me.discVolumeLabel.TabStop = False
        '
        'discDescriptionLabel
        '
        Me.discDescriptionLabel.Bounds = New System.Drawing.Rectangle(12, 34, 54, 13)
        Me.discDescriptionLabel.Name = "discDescriptionLabel"
        Me.discDescriptionLabel.Text = "disc label:"
        '
        'deleteSourceFiles
        '
        Me.deleteSourceFiles.Bounds = New System.Drawing.Rectangle(277, 430, 110, 13)
        Me.deleteSourceFiles.Name = "deleteSourceFiles"
        Me.deleteSourceFiles.TabIndex = 102
        Me.deleteSourceFiles.Text = "delete source files"
        '
        'playSound
        '
        Me.playSound.Bounds = New System.Drawing.Rectangle(185, 430, 76, 13)
        Me.playSound.Name = "playSound"
        Me.playSound.TabIndex = 101
        Me.playSound.Text = "play sound"
        '
        'onCompletionLabel
        '
        Me.onCompletionLabel.Bounds = New System.Drawing.Rectangle(16, 430, 76, 13)
        Me.onCompletionLabel.Name = "onCompletionLabel"
        Me.onCompletionLabel.Text = "on completion:"
        '
        'ejectDisc
        '
        Me.ejectDisc.Bounds = New System.Drawing.Rectangle(100, 430, 70, 13)
        Me.ejectDisc.Name = "ejectDisc"
        Me.ejectDisc.TabIndex = 100
        Me.ejectDisc.Text = "eject disc"
        '
        'driveSelector
        '
        Me.driveSelector.Bounds = New System.Drawing.Rectangle(100, 10, 240, 19)
        Me.driveSelector.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.driveSelector.Name = "driveSelector"
        Me.driveSelector.TabIndex = 0
        Me.driveSelector.TabStop = False
        '
        'burnToLabel
        '
        Me.burnToLabel.Bounds = New System.Drawing.Rectangle(12, 12, 63, 13)
        Me.burnToLabel.Name = "burnToLabel"
        Me.burnToLabel.Text = "target drive:"
        '
        'filesToBurnLabel
        '
        Me.filesToBurnLabel.Bounds = New System.Drawing.Rectangle(14, 192, 82, 13)
        Me.filesToBurnLabel.Name = "filesToBurnLabel"
        Me.filesToBurnLabel.Text = "files to be burnt:"
        '
        'autoMinimise
        '
        Me.autoMinimise.Bounds = New System.Drawing.Rectangle(13, 475, 206, 13)
        Me.autoMinimise.Name = "autoMinimise"
        Me.autoMinimise.TabIndex = 120
        Me.autoMinimise.Text = "minimise to status bar when burn starts"
        '
        'seperatorLine2
        '
        Me.seperatorLine2.Bounds = New System.Drawing.Rectangle(8, 457, 681, 1)
        Me.seperatorLine2.Name = "seperatorLine2"
        '
        'CdBurnerPanel
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.capacity)
        Me.Controls.Add(Me.discsRequiredLabel)
        Me.Controls.Add(Me.infoDiscsRequired)
        Me.Controls.Add(Me.infoPlayTime)
        Me.Controls.Add(Me.playTimeLabel)
        Me.Controls.Add(Me.fileSizeLabel)
        Me.Controls.Add(Me.discStatusLabel)
        Me.Controls.Add(Me.infoFileSize)
        Me.Controls.Add(Me.dragDropLabel)
        Me.Controls.Add(Me.duplicatesWarningLabel)
        Me.Controls.Add(Me.fileList)
        Me.Controls.Add(Me.burnModeData)
        Me.Controls.Add(Me.fileMoverToolBar)
        Me.Controls.Add(Me.dataCdPanel)
        Me.Controls.Add(Me.audioCdPanel)
        Me.Controls.Add(Me.burnModeAudio)
        Me.Controls.Add(Me.discFormatLabel)
        Me.Controls.Add(Me.burnSpeedLabel)
        Me.Controls.Add(Me.burnSpeed)
        Me.Controls.Add(Me.discVolumeLabel)
        Me.Controls.Add(Me.discDescriptionLabel)
        Me.Controls.Add(Me.deleteSourceFiles)
        Me.Controls.Add(Me.playSound)
        Me.Controls.Add(Me.onCompletionLabel)
        Me.Controls.Add(Me.ejectDisc)
        Me.Controls.Add(Me.driveSelector)
        Me.Controls.Add(Me.burnToLabel)
        Me.Controls.Add(Me.filesToBurnLabel)
        Me.Controls.Add(Me.autoMinimise)
        Me.Controls.Add(Me.seperatorLine2)
        Me.Controls.Add(Me.actionButton)
        Me.Controls.Add(Me.closeButton)
        Me.Name = "CdBurnerPanel"
        Me.Size = New System.Drawing.Size(704, 502)
        Me.fileMoverToolBar.ResumeLayout(False)
        Me.fileMoverToolBar.PerformLayout()
        Me.dataCdPanel.ResumeLayout(False)
        Me.dataCdPanel.PerformLayout()
        Me.audioCdPanel.ResumeLayout(False)
        Me.audioCdPanel.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
