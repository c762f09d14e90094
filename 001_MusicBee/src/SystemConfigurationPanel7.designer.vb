Imports MusicBee.Controls

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SystemConfigurationPanel7
	Inherits MusicBee.Controls.SettingsPanel

	Private musicLibraryFiltersInfo As MusicBee.Controls.Label
	Private monitoredFoldersIgnoreLabel As MusicBee.Controls.Label
	Private monitoredFoldersIgnoreKb As MusicBee.Controls.TextBox
	Private monitoredFoldersIgnoreCheck As MusicBee.Controls.CheckBox
	Private monitoredFoldersIncludeVideoFiles As MusicBee.Controls.CheckBox
	Private monitoredFoldersSelector As MusicBee.Controls.Button
	Private monitoredFoldersDuplicates As MusicBee.Controls.CheckBox
	Private monitoredFoldersHeader As MusicBee.Controls.Label
	Private monitoredFolderList As MusicBee.Controls.ListView
	Private monitoredFoldersSweepButton As MusicBee.Controls.Button
	Private monitoredFoldersAddToNowPlaying As MusicBee.Controls.RadioButton
	Private monitoredFoldersAddToInbox As MusicBee.Controls.RadioButton
	Private monitoredFoldersAddToLibrary As MusicBee.Controls.RadioButton
	Private monitoredFoldersSweepToEnabled As MusicBee.Controls.CheckBox
	Private monitoredFoldersInfo As MusicBee.Controls.Label
	Private monitoredFoldersLiveScan As MusicBee.Controls.RadioButton
	Private monitoredFoldersStartupScan As MusicBee.Controls.RadioButton
	Private monitoredFoldersNewFileActionLabel As MusicBee.Controls.Label
	Private monitoredFoldersLine As MusicBee.Controls.Line
	Private musicLibraryMoveButton As MusicBee.Controls.Button
	Private musicLibraryExportTags As MusicBee.Controls.CheckBox
	Private musicLibraryFiltersButton As MusicBee.Controls.Button
	Private musicLibraryFiltersLabel As MusicBee.Controls.Label
	Private musicLibraryCheckUpdated As MusicBee.Controls.CheckBox
	Private musicLibraryReOrganiseButton As MusicBee.Controls.Button
	Private musicLibraryAutoOrganise As MusicBee.Controls.CheckBox
	Private musicLibraryHeader As MusicBee.Controls.Label
	Private musicLibraryLine As MusicBee.Controls.Line
	Private playlistsFormat As MusicBee.Controls.ComboBox
	Private playlistsExportRelativePath As MusicBee.Controls.CheckBox
	Private playlistsExportUnix As MusicBee.Controls.CheckBox
	Private playlistsExportPathToLabel As MusicBee.Controls.Label
	Private playlistsExportBaseFilePathTo As MusicBee.Controls.TextBox
	Private playlistsExportBaseFilePathFrom As MusicBee.Controls.TextBox
	Private playlistsFolder As MusicBee.Controls.TextBox
	Private playlistsExportPathFromLabel As MusicBee.Controls.Label
	Private playlistsRelativePath As MusicBee.Controls.CheckBox
	Private playlistsExportToFormat As MusicBee.Controls.ComboBox
	Private playlistsExportTo As MusicBee.Controls.TextBox
	Private playlistsExportToLabel As MusicBee.Controls.Label
	Private playlistsLibraryLabel As MusicBee.Controls.Label
	Private playlistsHeader As MusicBee.Controls.Label
	Private playlistsLine As MusicBee.Controls.Line
	Private podcastNewEpisodesRule As MusicBee.Controls.ComboBox
	Private podcastNewEpisodesRuleLabel As MusicBee.Controls.Label
	Private podcastKeepEpisodesRule As MusicBee.Controls.ComboBox
	Private podcastKeepEpisodesLabel As MusicBee.Controls.Label
	Private podcastCheckUpdates As MusicBee.Controls.ComboBox
	Private podcastCheckUpdatesLabel As MusicBee.Controls.Label
	Private podcastsHeader As MusicBee.Controls.Label
	Private podcastsLine As MusicBee.Controls.Line
	Private podcastFolder As MusicBee.Controls.TextBox
	Private errorProvider As System.Windows.Forms.ErrorProvider
	Private components As System.ComponentModel.IContainer

	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		Me.musicLibraryFiltersInfo = New MusicBee.Controls.Label()
		Me.monitoredFoldersIgnoreLabel = New MusicBee.Controls.Label()
		Me.monitoredFoldersIgnoreKb = New MusicBee.Controls.TextBox()
		Me.monitoredFoldersIgnoreCheck = New MusicBee.Controls.CheckBox()
		Me.monitoredFoldersIncludeVideoFiles = New MusicBee.Controls.CheckBox()
		Me.monitoredFoldersSelector = New MusicBee.Controls.Button()
		Me.monitoredFoldersDuplicates = New MusicBee.Controls.CheckBox()
		Me.monitoredFoldersHeader = New MusicBee.Controls.Label()
		Me.monitoredFolderList = New MusicBee.Controls.ListView()
		Me.monitoredFoldersSweepButton = New MusicBee.Controls.Button()
		Me.monitoredFoldersAddToNowPlaying = New MusicBee.Controls.RadioButton()
		Me.monitoredFoldersAddToInbox = New MusicBee.Controls.RadioButton()
		Me.monitoredFoldersAddToLibrary = New MusicBee.Controls.RadioButton()
		Me.monitoredFoldersSweepToEnabled = New MusicBee.Controls.CheckBox()
		Me.monitoredFoldersInfo = New MusicBee.Controls.Label()
		Me.monitoredFoldersLiveScan = New MusicBee.Controls.RadioButton()
		Me.monitoredFoldersStartupScan = New MusicBee.Controls.RadioButton()
		Me.monitoredFoldersNewFileActionLabel = New MusicBee.Controls.Label()
		Me.monitoredFoldersLine = New MusicBee.Controls.Line()
		Me.musicLibraryMoveButton = New MusicBee.Controls.Button()
		Me.musicLibraryExportTags = New MusicBee.Controls.CheckBox()
		Me.musicLibraryFiltersButton = New MusicBee.Controls.Button()
		Me.musicLibraryFiltersLabel = New MusicBee.Controls.Label()
		Me.musicLibraryCheckUpdated = New MusicBee.Controls.CheckBox()
		Me.musicLibraryReOrganiseButton = New MusicBee.Controls.Button()
		Me.musicLibraryAutoOrganise = New MusicBee.Controls.CheckBox()
		Me.musicLibraryHeader = New MusicBee.Controls.Label()
		Me.musicLibraryLine = New MusicBee.Controls.Line()
		Me.playlistsFormat = New MusicBee.Controls.ComboBox()
		Me.playlistsExportRelativePath = New MusicBee.Controls.CheckBox()
		Me.playlistsExportUnix = New MusicBee.Controls.CheckBox()
		Me.playlistsExportPathToLabel = New MusicBee.Controls.Label()
		Me.playlistsExportBaseFilePathTo = New MusicBee.Controls.TextBox()
		Me.playlistsExportBaseFilePathFrom = New MusicBee.Controls.TextBox()
		Me.playlistsFolder = New MusicBee.Controls.TextBox()
		Me.playlistsExportPathFromLabel = New MusicBee.Controls.Label()
		Me.playlistsRelativePath = New MusicBee.Controls.CheckBox()
		Me.playlistsExportToFormat = New MusicBee.Controls.ComboBox()
		Me.playlistsExportTo = New MusicBee.Controls.TextBox()
		Me.playlistsExportToLabel = New MusicBee.Controls.Label()
		Me.playlistsLibraryLabel = New MusicBee.Controls.Label()
		Me.playlistsHeader = New MusicBee.Controls.Label()
		Me.playlistsLine = New MusicBee.Controls.Line()
		Me.podcastNewEpisodesRule = New MusicBee.Controls.ComboBox()
		Me.podcastNewEpisodesRuleLabel = New MusicBee.Controls.Label()
		Me.podcastKeepEpisodesRule = New MusicBee.Controls.ComboBox()
		Me.podcastKeepEpisodesLabel = New MusicBee.Controls.Label()
		Me.podcastCheckUpdates = New MusicBee.Controls.ComboBox()
		Me.podcastCheckUpdatesLabel = New MusicBee.Controls.Label()
		Me.podcastsHeader = New MusicBee.Controls.Label()
		Me.podcastsLine = New MusicBee.Controls.Line()
		Me.podcastFolder = New MusicBee.Controls.TextBox()
		Me.errorProvider = New System.Windows.Forms.ErrorProvider(Me.components)
		Me.podcastNamingLabel = New MusicBee.Controls.Label()
		Me.podcastReorganiseButton = New MusicBee.Controls.Button()
		Me.monitoredExcludeButton = New MusicBee.Controls.Button()
		CType(Me.errorProvider, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'musicLibraryFiltersInfo
        '
        Me.musicLibraryFiltersInfo.AutoSize = False
        Me.musicLibraryFiltersInfo.Bounds = New System.Drawing.Rectangle(208, 85, 245, 29)
        Me.musicLibraryFiltersInfo.Name = "musicLibraryFiltersInfo"
        Me.musicLibraryFiltersInfo.Text = "filters enable you to view subsets of your library"
        Me.musicLibraryFiltersInfo.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.musicLibraryFiltersInfo.TextTrimStyle = TextTrimStyle.WordBreak
        '
        'monitoredFoldersIgnoreLabel
        '
        Me.monitoredFoldersIgnoreLabel.Bounds = New System.Drawing.Rectangle(201, 209, 53, 13)
        Me.monitoredFoldersIgnoreLabel.Name = "monitoredFoldersIgnoreLabel"
        Me.monitoredFoldersIgnoreLabel.Text = "KB in size"
        '
        'monitoredFoldersIgnoreKb
        '
        Me.monitoredFoldersIgnoreKb.Bounds = New System.Drawing.Rectangle(165, 207, 32, 19)
        Me.monitoredFoldersIgnoreKb.EditMask = MusicBee.Controls.StandardEditMask.Integer
        Me.monitoredFoldersIgnoreKb.Enabled = False
        Me.monitoredFoldersIgnoreKb.Name = "monitoredFoldersIgnoreKb"
        Me.monitoredFoldersIgnoreKb.TabIndex = 105
        '
        'monitoredFoldersIgnoreCheck
        '
        Me.monitoredFoldersIgnoreCheck.Bounds = New System.Drawing.Rectangle(31, 209, 134, 13)
        Me.monitoredFoldersIgnoreCheck.Name = "monitoredFoldersIgnoreCheck"
        Me.monitoredFoldersIgnoreCheck.TabIndex = 104
        Me.monitoredFoldersIgnoreCheck.Text = "ignore tracks less than "
        '
        'monitoredFoldersIncludeVideoFiles
        '
        Me.monitoredFoldersIncludeVideoFiles.Bounds = New System.Drawing.Rectangle(31, 191, 109, 13)
        Me.monitoredFoldersIncludeVideoFiles.Name = "monitoredFoldersIncludeVideoFiles"
        Me.monitoredFoldersIncludeVideoFiles.TabIndex = 103
        Me.monitoredFoldersIncludeVideoFiles.Text = "include video files"
        '
        'monitoredFoldersSelector
        '
        Me.monitoredFoldersSelector.Bounds = New System.Drawing.Rectangle(384, 191, 85, 19)
        Me.monitoredFoldersSelector.Name = "monitoredFoldersSelector"
        Me.monitoredFoldersSelector.Text = "Choose Folders"
        '
        'monitoredFoldersDuplicates
        '
        Me.monitoredFoldersDuplicates.Bounds = New System.Drawing.Rectangle(120, 252, 208, 13)
        Me.monitoredFoldersDuplicates.Name = "monitoredFoldersDuplicates"
        Me.monitoredFoldersDuplicates.TabIndex = 115
        Me.monitoredFoldersDuplicates.Text = "mark and send duplicates to the Inbox "
        '
        'monitoredFoldersHeader
        '
        Me.monitoredFoldersHeader.Bounds = New System.Drawing.Rectangle(24, 111, 99, 13)
        Me.monitoredFoldersHeader.Name = "monitoredFoldersHeader"
        Me.monitoredFoldersHeader.Text = "  monitored folders  "
        '
        'monitoredFolderList
        '
        Me.monitoredFolderList.Bounds = New System.Drawing.Rectangle(31, 151, 438, 34)
        Me.monitoredFolderList.CheckBoxes = True
        Me.monitoredFolderList.Name = "monitoredFolderList"
        Me.monitoredFolderList.ShowBorders = True
        Me.monitoredFolderList.ShowHeader = False
        Me.monitoredFolderList.TabIndex = 0
        Me.monitoredFolderList.TabStop = False
        '
        'monitoredFoldersSweepButton
        '
        Me.monitoredFoldersSweepButton.Bounds = New System.Drawing.Rectangle(384, 266, 85, 19)
        Me.monitoredFoldersSweepButton.Enabled = False
        Me.monitoredFoldersSweepButton.Name = "monitoredFoldersSweepButton"
        Me.monitoredFoldersSweepButton.Text = "Organisation"
        '
        'monitoredFoldersAddToNowPlaying
        '
        Me.monitoredFoldersAddToNowPlaying.Bounds = New System.Drawing.Rectangle(305, 235, 114, 13)
        Me.monitoredFoldersAddToNowPlaying.GroupId = 2
        Me.monitoredFoldersAddToNowPlaying.Name = "monitoredFoldersAddToNowPlaying"
        Me.monitoredFoldersAddToNowPlaying.TabIndex = 112
        Me.monitoredFoldersAddToNowPlaying.Text = "add to now playing"
        '
        'monitoredFoldersAddToInbox
        '
        Me.monitoredFoldersAddToInbox.Bounds = New System.Drawing.Rectangle(213, 235, 83, 13)
        Me.monitoredFoldersAddToInbox.GroupId = 2
        Me.monitoredFoldersAddToInbox.Name = "monitoredFoldersAddToInbox"
        Me.monitoredFoldersAddToInbox.TabIndex = 111
        Me.monitoredFoldersAddToInbox.Text = "add to inbox"
        '
        'monitoredFoldersAddToLibrary
        '
        Me.monitoredFoldersAddToLibrary.Bounds = New System.Drawing.Rectangle(119, 235, 85, 13)
        Me.monitoredFoldersAddToLibrary.GroupId = 2
        Me.monitoredFoldersAddToLibrary.Name = "monitoredFoldersAddToLibrary"
        Me.monitoredFoldersAddToLibrary.TabIndex = 110
        Me.monitoredFoldersAddToLibrary.Text = "add to library"
        '
        'monitoredFoldersSweepToEnabled
        '
        Me.monitoredFoldersSweepToEnabled.Bounds = New System.Drawing.Rectangle(120, 269, 228, 13)
        Me.monitoredFoldersSweepToEnabled.Name = "monitoredFoldersSweepToEnabled"
        Me.monitoredFoldersSweepToEnabled.TabIndex = 116
        Me.monitoredFoldersSweepToEnabled.Text = "automatically sweep and organise new files"
        '
        'monitoredFoldersInfo
        '
        Me.monitoredFoldersInfo.Bounds = New System.Drawing.Rectangle(308, 131, 121, 13)
        Me.monitoredFoldersInfo.Name = "monitoredFoldersInfo"
        Me.monitoredFoldersInfo.Text = "activated on next restart"
        Me.monitoredFoldersInfo.Visible = False
        '
        'monitoredFoldersLiveScan
        '
        Me.monitoredFoldersLiveScan.Bounds = New System.Drawing.Rectangle(165, 131, 121, 13)
        Me.monitoredFoldersLiveScan.GroupId = 1
        Me.monitoredFoldersLiveScan.Name = "monitoredFoldersLiveScan"
        Me.monitoredFoldersLiveScan.TabIndex = 101
        Me.monitoredFoldersLiveScan.Text = "continuously monitor"
        '
        'monitoredFoldersStartupScan
        '
        Me.monitoredFoldersStartupScan.Bounds = New System.Drawing.Rectangle(32, 131, 120, 13)
        Me.monitoredFoldersStartupScan.GroupId = 1
        Me.monitoredFoldersStartupScan.Name = "monitoredFoldersStartupScan"
        Me.monitoredFoldersStartupScan.TabIndex = 100
        Me.monitoredFoldersStartupScan.Text = "scan on startup only"
        '
        'monitoredFoldersNewFileActionLabel
        '
        Me.monitoredFoldersNewFileActionLabel.Bounds = New System.Drawing.Rectangle(31, 235, 78, 13)
        Me.monitoredFoldersNewFileActionLabel.Name = "monitoredFoldersNewFileActionLabel"
        Me.monitoredFoldersNewFileActionLabel.Text = "new file action:"
        '
        'monitoredFoldersLine
        '
        Me.monitoredFoldersLine.Bounds = New System.Drawing.Rectangle(11, 120, 470, 1)
        Me.monitoredFoldersLine.Name = "monitoredFoldersLine"
        '
        'musicLibraryMoveButton
        '
        Me.musicLibraryMoveButton.Bounds = New System.Drawing.Rectangle(384, 26, 85, 19)
        Me.musicLibraryMoveButton.Name = "musicLibraryMoveButton"
        Me.musicLibraryMoveButton.Text = "Move Library"
        '
        'musicLibraryExportTags
        '
        Me.musicLibraryExportTags.Bounds = New System.Drawing.Rectangle(31, 46, 254, 13)
        Me.musicLibraryExportTags.Name = "musicLibraryExportTags"
        Me.musicLibraryExportTags.TabIndex = 2
        Me.musicLibraryExportTags.Text = "export the library as an iTunes formatted XML file"
        '
        'musicLibraryFiltersButton
        '
        Me.musicLibraryFiltersButton.Bounds = New System.Drawing.Rectangle(102, 83, 85, 19)
        Me.musicLibraryFiltersButton.Name = "musicLibraryFiltersButton"
        Me.musicLibraryFiltersButton.Text = "Configure"
        '
        'musicLibraryFiltersLabel
        '
        Me.musicLibraryFiltersLabel.Bounds = New System.Drawing.Rectangle(31, 85, 66, 13)
        Me.musicLibraryFiltersLabel.Name = "musicLibraryFiltersLabel"
        Me.musicLibraryFiltersLabel.Text = "define filters:"
        '
        'musicLibraryCheckUpdated
        '
        Me.musicLibraryCheckUpdated.Bounds = New System.Drawing.Rectangle(31, 64, 232, 13)
        Me.musicLibraryCheckUpdated.Name = "musicLibraryCheckUpdated"
        Me.musicLibraryCheckUpdated.TabIndex = 3
        Me.musicLibraryCheckUpdated.Text = "on startup check for updated or missing files"
        '
        'musicLibraryReOrganiseButton
        '
        Me.musicLibraryReOrganiseButton.Bounds = New System.Drawing.Rectangle(223, 26, 85, 19)
        Me.musicLibraryReOrganiseButton.Enabled = False
        Me.musicLibraryReOrganiseButton.Name = "musicLibraryReOrganiseButton"
        Me.musicLibraryReOrganiseButton.Text = "Organisation"
        '
        'musicLibraryAutoOrganise
        '
        Me.musicLibraryAutoOrganise.Bounds = New System.Drawing.Rectangle(31, 28, 141, 13)
        Me.musicLibraryAutoOrganise.Name = "musicLibraryAutoOrganise"
        Me.musicLibraryAutoOrganise.TabIndex = 1
        Me.musicLibraryAutoOrganise.Text = "auto-organise media files"
        '
        'musicLibraryHeader
        '
        Me.musicLibraryHeader.Bounds = New System.Drawing.Rectangle(24, 6, 76, 13)
        Me.musicLibraryHeader.Name = "musicLibraryHeader"
        Me.musicLibraryHeader.Text = "  music library  "
        '
        'musicLibraryLine
        '
        Me.musicLibraryLine.Bounds = New System.Drawing.Rectangle(11, 15, 470, 1)
        Me.musicLibraryLine.Name = "musicLibraryLine"
        '
        'playlistsFormat
        '
        Me.playlistsFormat.Bounds = New System.Drawing.Rectangle(391, 419, 75, 19)
        Me.playlistsFormat.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.playlistsFormat.Name = "playlistsFormat"
        Me.playlistsFormat.TabIndex = 301
        '
        'playlistsExportRelativePath
        '
        Me.playlistsExportRelativePath.Bounds = New System.Drawing.Rectangle(152, 462, 124, 13)
        Me.playlistsExportRelativePath.Name = "playlistsExportRelativePath"
        Me.playlistsExportRelativePath.TabIndex = 310
        Me.playlistsExportRelativePath.Text = "use relative file paths"
        '
        'playlistsExportUnix
        '
        Me.playlistsExportUnix.Bounds = New System.Drawing.Rectangle(152, 479, 158, 13)
        Me.playlistsExportUnix.Name = "playlistsExportUnix"
        Me.playlistsExportUnix.TabIndex = 311
        Me.playlistsExportUnix.Text = "use unix path convention (/)"
        '
        'playlistsExportPathToLabel
        '
        Me.playlistsExportPathToLabel.Bounds = New System.Drawing.Rectangle(391, 498, 19, 13)
        Me.playlistsExportPathToLabel.Name = "playlistsExportPathToLabel"
        Me.playlistsExportPathToLabel.Text = "to:"
        '
        'playlistsExportBaseFilePathTo
        '
        Me.playlistsExportBaseFilePathTo.Bounds = New System.Drawing.Rectangle(391, 515, 75, 19)
        Me.playlistsExportBaseFilePathTo.Enabled = False
        Me.playlistsExportBaseFilePathTo.Name = "playlistsExportBaseFilePathTo"
        Me.playlistsExportBaseFilePathTo.TabIndex = 314
        '
        'playlistsExportBaseFilePathFrom
        '
        Me.playlistsExportBaseFilePathFrom.Bounds = New System.Drawing.Rectangle(152, 515, 236, 19)
        Me.playlistsExportBaseFilePathFrom.Enabled = False
        Me.playlistsExportBaseFilePathFrom.Name = "playlistsExportBaseFilePathFrom"
        Me.playlistsExportBaseFilePathFrom.TabIndex = 313
        '
        'playlistsFolder
        '
        Me.playlistsFolder.Bounds = New System.Drawing.Rectangle(152, 419, 236, 19)
        Me.playlistsFolder.Name = "playlistsFolder"
        Me.playlistsFolder.Padding = New System.Windows.Forms.Padding(2, 2, 22, 2)
        Me.playlistsFolder.TabIndex = 300
        '
        'playlistsExportPathFromLabel
        '
        Me.playlistsExportPathFromLabel.Bounds = New System.Drawing.Rectangle(48, 517, 30, 13)
        Me.playlistsExportPathFromLabel.Name = "playlistsExportPathFromLabel"
        Me.playlistsExportPathFromLabel.Text = "from:"
        '
        'playlistsRelativePath
        '
        Me.playlistsRelativePath.Bounds = New System.Drawing.Rectangle(31, 498, 210, 13)
        Me.playlistsRelativePath.Name = "playlistsRelativePath"
        Me.playlistsRelativePath.TabIndex = 312
        Me.playlistsRelativePath.Text = "map base file paths in exported playlists"
        '
        'playlistsExportToFormat
        '
        Me.playlistsExportToFormat.Bounds = New System.Drawing.Rectangle(391, 440, 75, 19)
        Me.playlistsExportToFormat.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.playlistsExportToFormat.MaxDropDownItems = 16
        Me.playlistsExportToFormat.Name = "playlistsExportToFormat"
        Me.playlistsExportToFormat.TabIndex = 303
        '
        'playlistsExportTo
        '
        Me.playlistsExportTo.Bounds = New System.Drawing.Rectangle(152, 440, 236, 19)
        Me.playlistsExportTo.Name = "playlistsExportTo"
        Me.playlistsExportTo.Padding = New System.Windows.Forms.Padding(2, 2, 22, 2)
        Me.playlistsExportTo.TabIndex = 302
        '
        'playlistsExportToLabel
        '
        Me.playlistsExportToLabel.Bounds = New System.Drawing.Rectangle(31, 442, 90, 13)
        Me.playlistsExportToLabel.Name = "playlistsExportToLabel"
        Me.playlistsExportToLabel.Text = "exported playlists:"
        '
        'playlistsLibraryLabel
        '
        Me.playlistsLibraryLabel.Bounds = New System.Drawing.Rectangle(31, 421, 76, 13)
        Me.playlistsLibraryLabel.Name = "playlistsLibraryLabel"
        Me.playlistsLibraryLabel.Text = "library playlists:"
        '
        'playlistsHeader
        '
        Me.playlistsHeader.Bounds = New System.Drawing.Rectangle(24, 400, 55, 13)
        Me.playlistsHeader.Name = "playlistsHeader"
        Me.playlistsHeader.Text = "  playlists  "
        '
        'playlistsLine
        '
        Me.playlistsLine.Bounds = New System.Drawing.Rectangle(11, 409, 470, 1)
        Me.playlistsLine.Name = "playlistsLine"
        '
        'podcastNewEpisodesRule
        '
        Me.podcastNewEpisodesRule.Bounds = New System.Drawing.Rectangle(152, 352, 205, 19)
        Me.podcastNewEpisodesRule.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.podcastNewEpisodesRule.Name = "podcastNewEpisodesRule"
        Me.podcastNewEpisodesRule.TabIndex = 203
        '
        'podcastNewEpisodesRuleLabel
        '
        Me.podcastNewEpisodesRuleLabel.Bounds = New System.Drawing.Rectangle(31, 354, 102, 13)
        Me.podcastNewEpisodesRuleLabel.Name = "podcastNewEpisodesRuleLabel"
        Me.podcastNewEpisodesRuleLabel.Text = "new episode action:"
        '
        'podcastKeepEpisodesRule
        '
        Me.podcastKeepEpisodesRule.Bounds = New System.Drawing.Rectangle(152, 373, 205, 19)
        Me.podcastKeepEpisodesRule.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.podcastKeepEpisodesRule.MaxDropDownItems = 16
        Me.podcastKeepEpisodesRule.Name = "podcastKeepEpisodesRule"
        Me.podcastKeepEpisodesRule.TabIndex = 204
        '
        'podcastKeepEpisodesLabel
        '
        Me.podcastKeepEpisodesLabel.Bounds = New System.Drawing.Rectangle(31, 375, 34, 13)
        Me.podcastKeepEpisodesLabel.Name = "podcastKeepEpisodesLabel"
        Me.podcastKeepEpisodesLabel.Text = "keep:"
        '
        'podcastCheckUpdates
        '
        Me.podcastCheckUpdates.Bounds = New System.Drawing.Rectangle(152, 331, 205, 19)
        Me.podcastCheckUpdates.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.podcastCheckUpdates.Name = "podcastCheckUpdates"
        Me.podcastCheckUpdates.TabIndex = 202
        '
        'podcastCheckUpdatesLabel
        '
        Me.podcastCheckUpdatesLabel.Bounds = New System.Drawing.Rectangle(31, 333, 96, 13)
        Me.podcastCheckUpdatesLabel.Name = "podcastCheckUpdatesLabel"
        Me.podcastCheckUpdatesLabel.Text = "check for updates:"
        '
        'podcastsHeader
        '
        Me.podcastsHeader.Bounds = New System.Drawing.Rectangle(24, 290, 62, 13)
        Me.podcastsHeader.Name = "podcastsHeader"
        Me.podcastsHeader.Text = "  podcasts  "
        '
        'podcastsLine
        '
        Me.podcastsLine.Bounds = New System.Drawing.Rectangle(11, 299, 470, 1)
        Me.podcastsLine.Name = "podcastsLine"
        '
        'podcastFolder
        '
        Me.podcastFolder.Bounds = New System.Drawing.Rectangle(152, 310, 205, 19)
        Me.podcastFolder.Name = "podcastFolder"
        Me.podcastFolder.Padding = New System.Windows.Forms.Padding(2, 2, 22, 2)
        Me.podcastFolder.ReadOnly = True
        Me.podcastFolder.TabIndex = 200
        Me.podcastFolder.TabStop = False
        '
        'errorProvider
        '
        Me.errorProvider.BlinkStyle = System.Windows.Forms.ErrorBlinkStyle.NeverBlink
        Me.errorProvider.ContainerControl = Me
        '
        'podcastNamingLabel
        '
        Me.podcastNamingLabel.Bounds = New System.Drawing.Rectangle(31, 312, 87, 13)
        Me.podcastNamingLabel.Name = "podcastNamingLabel"
        Me.podcastNamingLabel.Text = "naming template:"
        '
        'podcastReorganiseButton
        '
        Me.podcastReorganiseButton.Bounds = New System.Drawing.Rectangle(384, 310, 85, 19)
        Me.podcastReorganiseButton.Name = "podcastReorganiseButton"
        Me.podcastReorganiseButton.Text = "Reorganise"
        '
        'monitoredExcludeButton
        '
        Me.monitoredExcludeButton.Bounds = New System.Drawing.Rectangle(293, 191, 85, 19)
        Me.monitoredExcludeButton.Name = "monitoredExcludeButton"
        Me.monitoredExcludeButton.Text = "Exclude"
        '
        'SystemConfigurationPanel7
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.monitoredExcludeButton)
        Me.Controls.Add(Me.monitoredFoldersHeader)
        Me.Controls.Add(Me.monitoredFoldersLine)
        Me.Controls.Add(Me.podcastReorganiseButton)
        Me.Controls.Add(Me.podcastNamingLabel)
        Me.Controls.Add(Me.musicLibraryFiltersInfo)
        Me.Controls.Add(Me.monitoredFoldersIgnoreLabel)
        Me.Controls.Add(Me.monitoredFoldersIgnoreKb)
        Me.Controls.Add(Me.monitoredFoldersIgnoreCheck)
        Me.Controls.Add(Me.monitoredFoldersIncludeVideoFiles)
        Me.Controls.Add(Me.monitoredFoldersSelector)
        Me.Controls.Add(Me.monitoredFoldersDuplicates)
        Me.Controls.Add(Me.monitoredFolderList)
        Me.Controls.Add(Me.monitoredFoldersSweepButton)
        Me.Controls.Add(Me.monitoredFoldersAddToNowPlaying)
        Me.Controls.Add(Me.monitoredFoldersAddToInbox)
        Me.Controls.Add(Me.monitoredFoldersAddToLibrary)
        Me.Controls.Add(Me.monitoredFoldersSweepToEnabled)
        Me.Controls.Add(Me.monitoredFoldersInfo)
        Me.Controls.Add(Me.monitoredFoldersLiveScan)
        Me.Controls.Add(Me.monitoredFoldersStartupScan)
        Me.Controls.Add(Me.monitoredFoldersNewFileActionLabel)
        Me.Controls.Add(Me.musicLibraryMoveButton)
        Me.Controls.Add(Me.musicLibraryExportTags)
        Me.Controls.Add(Me.musicLibraryFiltersButton)
        Me.Controls.Add(Me.musicLibraryFiltersLabel)
        Me.Controls.Add(Me.musicLibraryCheckUpdated)
        Me.Controls.Add(Me.musicLibraryReOrganiseButton)
        Me.Controls.Add(Me.musicLibraryAutoOrganise)
        Me.Controls.Add(Me.musicLibraryHeader)
        Me.Controls.Add(Me.musicLibraryLine)
        Me.Controls.Add(Me.playlistsFormat)
        Me.Controls.Add(Me.playlistsExportRelativePath)
        Me.Controls.Add(Me.playlistsExportUnix)
        Me.Controls.Add(Me.playlistsExportPathToLabel)
        Me.Controls.Add(Me.playlistsExportBaseFilePathTo)
        Me.Controls.Add(Me.playlistsExportBaseFilePathFrom)
        Me.Controls.Add(Me.playlistsFolder)
        Me.Controls.Add(Me.playlistsExportPathFromLabel)
        Me.Controls.Add(Me.playlistsRelativePath)
        Me.Controls.Add(Me.playlistsExportToFormat)
        Me.Controls.Add(Me.playlistsExportTo)
        Me.Controls.Add(Me.playlistsExportToLabel)
        Me.Controls.Add(Me.playlistsLibraryLabel)
        Me.Controls.Add(Me.playlistsHeader)
        Me.Controls.Add(Me.playlistsLine)
        Me.Controls.Add(Me.podcastNewEpisodesRule)
        Me.Controls.Add(Me.podcastNewEpisodesRuleLabel)
        Me.Controls.Add(Me.podcastKeepEpisodesRule)
        Me.Controls.Add(Me.podcastKeepEpisodesLabel)
        Me.Controls.Add(Me.podcastCheckUpdates)
        Me.Controls.Add(Me.podcastCheckUpdatesLabel)
        Me.Controls.Add(Me.podcastsHeader)
        Me.Controls.Add(Me.podcastsLine)
        Me.Controls.Add(Me.podcastFolder)
        Me.Name = "SystemConfigurationPanel7"
        Me.Size = New System.Drawing.Size(485, 570)
        CType(Me.errorProvider, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

	End Sub
	Private podcastNamingLabel As MusicBee.Controls.Label
	Private podcastReorganiseButton As MusicBee.Controls.Button
	Private monitoredExcludeButton As MusicBee.Controls.Button
End Class
