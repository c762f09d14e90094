<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend NotInheritable Class SystemConfigurationPanel16
	Inherits Controls.SettingsPanel

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		Me.pluginsPanel = New MusicBee.Controls.Panel
		Me.lastFmPanel = New MusicBee.Controls.Panel
		Me.lastFmScrobbleDevice = New MusicBee.Controls.CheckBox
		Me.lastFmSyncLabel = New MusicBee.Controls.Label
		Me.lastFmSyncLovedTracks = New MusicBee.Controls.CheckBox
		Me.lastFmInfo = New MusicBee.Controls.Label
		Me.lastFmSyncPlayCount = New MusicBee.Controls.CheckBox
		Me.lastFmRadioStationsMessage = New MusicBee.Controls.Label
		Me.lastFmExcludePodcasts = New MusicBee.Controls.CheckBox
		Me.lastFmHeader = New MusicBee.Controls.Label
		Me.lastFmLine = New MusicBee.Controls.Line
		Me.lastFmExcludeFolders = New MusicBee.Controls.TextBoxLabel
		Me.lastFmExcludeFoldersLabel = New MusicBee.Controls.Label
		Me.cdArtDisplayPanel = New MusicBee.Controls.Panel
		Me.cdArtDisplayInfo = New MusicBee.Controls.Label
		Me.cdArtDisplayLaunch = New MusicBee.Controls.CheckBox
		Me.cdArtDisplayHeader = New MusicBee.Controls.Label
		Me.cdArtDisplayLine = New MusicBee.Controls.Line
		Me.miniLyricsPanel = New System.Windows.Forms.Panel
		Me.miniLyricsRetrieveEmbeded = New MusicBee.Controls.CheckBox
		Me.miniLyricsNamedAsTitle = New MusicBee.Controls.RadioButton
		Me.miniLyricsNamedAsFilename = New MusicBee.Controls.RadioButton
		Me.miniLyricsSearchPath = New MusicBee.Controls.TextBox
		Me.miniLyricsRetrieveDownloaded = New MusicBee.Controls.CheckBox
		Me.addPluginButton = New MusicBee.Controls.Button
		Me.pluginsPanel.SuspendLayout()
		Me.lastFmPanel.SuspendLayout()
		Me.cdArtDisplayPanel.SuspendLayout()
		Me.miniLyricsPanel.SuspendLayout()
		Me.SuspendLayout()
		'
		'pluginsPanel
		'
		Me.pluginsPanel.Bounds = New System.Drawing.Rectangle(0, 35, 485, 515)
		Me.pluginsPanel.Controls.Add(Me.lastFmPanel)
		Me.pluginsPanel.Controls.Add(Me.cdArtDisplayPanel)
		Me.pluginsPanel.Controls.Add(Me.miniLyricsPanel)
		Me.pluginsPanel.Name = "pluginsPanel"
		Me.pluginsPanel.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
		Me.pluginsPanel.TabIndex = 2
		Me.pluginsPanel.TabStop = False
		'
		'lastFmPanel
		'
		Me.lastFmPanel.Bounds = New System.Drawing.Rectangle(11, 6, 452, 189)
		Me.lastFmPanel.Controls.Add(Me.lastFmScrobbleDevice)
		Me.lastFmPanel.Controls.Add(Me.lastFmSyncLabel)
		Me.lastFmPanel.Controls.Add(Me.lastFmSyncLovedTracks)
		Me.lastFmPanel.Controls.Add(Me.lastFmInfo)
		Me.lastFmPanel.Controls.Add(Me.lastFmSyncPlayCount)
		Me.lastFmPanel.Controls.Add(Me.lastFmRadioStationsMessage)
		Me.lastFmPanel.Controls.Add(Me.lastFmExcludePodcasts)
		Me.lastFmPanel.Controls.Add(Me.lastFmHeader)
		Me.lastFmPanel.Controls.Add(Me.lastFmLine)
		Me.lastFmPanel.Controls.Add(Me.lastFmExcludeFolders)
		Me.lastFmPanel.Controls.Add(Me.lastFmExcludeFoldersLabel)
		Me.lastFmPanel.Name = "lastFmPanel"
		Me.lastFmPanel.TabIndex = 1
		Me.lastFmPanel.TabStop = False
		'
		'lastFmScrobbleDevice
		'
		Me.lastFmScrobbleDevice.Bounds = New System.Drawing.Rectangle(21, 43, 331, 13)
		Me.lastFmScrobbleDevice.Name = "lastFmScrobbleDevice"
		Me.lastFmScrobbleDevice.TabIndex = 1
		Me.lastFmScrobbleDevice.Text = "scrobble tracks played on portable devices (when auto-synching)"
		'
		'lastFmSyncLabel
		'
		Me.lastFmSyncLabel.Bounds = New System.Drawing.Rectangle(20, 151, 237, 13)
		Me.lastFmSyncLabel.Name = "lastFmSyncLabel"
		Me.lastFmSyncLabel.Text = "synchronise from last.fm to your library on startup:"
		'
		'lastFmSyncLovedTracks
		'
		Me.lastFmSyncLovedTracks.Bounds = New System.Drawing.Rectangle(177, 169, 146, 13)
		Me.lastFmSyncLovedTracks.Name = "lastFmSyncLovedTracks"
		Me.lastFmSyncLovedTracks.TabIndex = 5
		Me.lastFmSyncLovedTracks.Text = "synchronise Loved tracks"
		'
		'lastFmInfo
		'
		Me.lastFmInfo.Bounds = New System.Drawing.Rectangle(20, 22, 190, 13)
		Me.lastFmInfo.Name = "lastFmInfo"
		Me.lastFmInfo.Text = "Scrobble played music tracks to last.fm"
		'
		'lastFmSyncPlayCount
		'
		Me.lastFmSyncPlayCount.Bounds = New System.Drawing.Rectangle(20, 169, 135, 13)
		Me.lastFmSyncPlayCount.Name = "lastFmSyncPlayCount"
		Me.lastFmSyncPlayCount.TabIndex = 4
		Me.lastFmSyncPlayCount.Text = "synchronise Play Count"
		'
		'lastFmRadioStationsMessage
		'
		Me.lastFmRadioStationsMessage.AutoSize = False
		Me.lastFmRadioStationsMessage.Bounds = New System.Drawing.Rectangle(20, 117, 432, 25)
		Me.lastFmRadioStationsMessage.Name = "lastFmRadioStationsMessage"
		Me.lastFmRadioStationsMessage.Text = "scrobbling of tracks played on radio stations can be enabled per station (using Ed" & _
		"it Station from the Radio Stations panel)"
		Me.lastFmRadioStationsMessage.TextTrimStyle = TextTrimStyle.WordBreak
		'
		'lastFmExcludePodcasts
		'
		Me.lastFmExcludePodcasts.Bounds = New System.Drawing.Rectangle(20, 61, 144, 13)
		Me.lastFmExcludePodcasts.Name = "lastFmExcludePodcasts"
		Me.lastFmExcludePodcasts.TabIndex = 2
		Me.lastFmExcludePodcasts.Text = "do not scrobble podcasts"
		'
		'lastFmHeader
		'
		Me.lastFmHeader.Bounds = New System.Drawing.Rectangle(13, 0, 5, 15)
		Me.lastFmHeader.Name = "lastFmHeader"
		'
		'lastFmLine
		'
		Me.lastFmLine.Bounds = New System.Drawing.Rectangle(0, 9, 458, 1)
		Me.lastFmLine.Name = "lastFmLine"
		'
		'lastFmExcludeFolders
		'
		Me.lastFmExcludeFolders.Bounds = New System.Drawing.Rectangle(20, 95, 432, 19)
		Me.lastFmExcludeFolders.Name = "lastFmExcludeFolders"
		Me.lastFmExcludeFolders.TextTrimStyle = TextTrimStyle.EndEllipsis
		'
		'lastFmExcludeFoldersLabel
		'
		Me.lastFmExcludeFoldersLabel.Bounds = New System.Drawing.Rectangle(21, 78, 222, 13)
		Me.lastFmExcludeFoldersLabel.Name = "lastFmExcludeFoldersLabel"
		Me.lastFmExcludeFoldersLabel.Text = "do not scrobble tracks in the following folders:"
		'
		'cdArtDisplayPanel
		'
		Me.cdArtDisplayPanel.Bounds = New System.Drawing.Rectangle(11, 205, 452, 63)
		Me.cdArtDisplayPanel.Controls.Add(Me.cdArtDisplayInfo)
		Me.cdArtDisplayPanel.Controls.Add(Me.cdArtDisplayLaunch)
		Me.cdArtDisplayPanel.Controls.Add(Me.cdArtDisplayHeader)
		Me.cdArtDisplayPanel.Controls.Add(Me.cdArtDisplayLine)
		Me.cdArtDisplayPanel.Name = "cdArtDisplayPanel"
		Me.cdArtDisplayPanel.TabIndex = 2
		Me.cdArtDisplayPanel.TabStop = False
		'
		'cdArtDisplayInfo
		'
		Me.cdArtDisplayInfo.Bounds = New System.Drawing.Rectangle(20, 22, 250, 13)
		Me.cdArtDisplayInfo.Name = "cdArtDisplayInfo"
		Me.cdArtDisplayInfo.Text = "Show the current song cover in a customizable skin"
		'
		'cdArtDisplayLaunch
		'
		Me.cdArtDisplayLaunch.Bounds = New System.Drawing.Rectangle(20, 43, 107, 13)
		Me.cdArtDisplayLaunch.Name = "cdArtDisplayLaunch"
		Me.cdArtDisplayLaunch.TabIndex = 1
		Me.cdArtDisplayLaunch.Text = "launch on startup"
		'
		'cdArtDisplayHeader
		'
		Me.cdArtDisplayHeader.Bounds = New System.Drawing.Rectangle(13, 0, 5, 15)
		Me.cdArtDisplayHeader.Name = "cdArtDisplayHeader"
		'
		'cdArtDisplayLine
		'
		Me.cdArtDisplayLine.Bounds = New System.Drawing.Rectangle(0, 9, 458, 1)
		Me.cdArtDisplayLine.Name = "cdArtDisplayLine"
		'
		'miniLyricsPanel
		'
		Me.miniLyricsPanel.Controls.Add(Me.miniLyricsRetrieveEmbeded)
		Me.miniLyricsPanel.Controls.Add(Me.miniLyricsNamedAsTitle)
		Me.miniLyricsPanel.Controls.Add(Me.miniLyricsNamedAsFilename)
		Me.miniLyricsPanel.Controls.Add(Me.miniLyricsSearchPath)
		Me.miniLyricsPanel.Controls.Add(Me.miniLyricsRetrieveDownloaded)
		Me.miniLyricsPanel.Location = New System.Drawing.Point(31, 420)
		Me.miniLyricsPanel.Name = "miniLyricsPanel"
		Me.miniLyricsPanel.Size = New System.Drawing.Size(408, 75)
		Me.miniLyricsPanel.TabIndex = 0
		Me.miniLyricsPanel.Visible = False
		'
		'miniLyricsRetrieveEmbeded
		'
		Me.miniLyricsRetrieveEmbeded.Bounds = New System.Drawing.Rectangle(0, 0, 269, 13)
		Me.miniLyricsRetrieveEmbeded.Name = "miniLyricsRetrieveEmbeded"
		Me.miniLyricsRetrieveEmbeded.TabIndex = 1
		Me.miniLyricsRetrieveEmbeded.Text = "retrieve and show new lyrics embedded by minilyrics"
		'
		'miniLyricsNamedAsTitle
		'
		Me.miniLyricsNamedAsTitle.Bounds = New System.Drawing.Rectangle(19, 54, 93, 13)
		Me.miniLyricsNamedAsTitle.Enabled = False
		Me.miniLyricsNamedAsTitle.Name = "miniLyricsNamedAsTitle"
		Me.miniLyricsNamedAsTitle.TabIndex = 4
		Me.miniLyricsNamedAsTitle.Text = "specific folder:"
		'
		'miniLyricsNamedAsFilename
		'
		Me.miniLyricsNamedAsFilename.Bounds = New System.Drawing.Rectangle(19, 35, 207, 13)
		Me.miniLyricsNamedAsFilename.Enabled = False
		Me.miniLyricsNamedAsFilename.Name = "miniLyricsNamedAsFilename"
		Me.miniLyricsNamedAsFilename.TabIndex = 3
		Me.miniLyricsNamedAsFilename.Text = "same folder and name as the music file"
		'
		'miniLyricsSearchPath
		'
		Me.miniLyricsSearchPath.Bounds = New System.Drawing.Rectangle(121, 52, 286, 19)
		Me.miniLyricsSearchPath.Enabled = False
		Me.miniLyricsSearchPath.Name = "miniLyricsSearchPath"
		Me.miniLyricsSearchPath.Padding = New System.Windows.Forms.Padding(2, 2, 22, 2)
		Me.miniLyricsSearchPath.TabIndex = 5
		Me.miniLyricsSearchPath.TabStop = False
		'
		'miniLyricsRetrieveDownloaded
		'
		Me.miniLyricsRetrieveDownloaded.Bounds = New System.Drawing.Rectangle(0, 18, 361, 13)
		Me.miniLyricsRetrieveDownloaded.Name = "miniLyricsRetrieveDownloaded"
		Me.miniLyricsRetrieveDownloaded.TabIndex = 2
		Me.miniLyricsRetrieveDownloaded.Text = "retrieve and show the downloaded lyrics file - configured in minilyrics as:"
		'
		'addPluginButton
		'
		Me.addPluginButton.Bounds = New System.Drawing.Rectangle(400, 6, 63, 19)
		Me.addPluginButton.Name = "addPluginButton"
		Me.addPluginButton.Text = "Add Plugin"
		'
		'SystemConfigurationPanel16
		'
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
		Me.Controls.Add(Me.addPluginButton)
		Me.Controls.Add(Me.pluginsPanel)
		Me.Name = "SystemConfigurationPanel16"
		Me.Size = New System.Drawing.Size(485, 570)
		Me.pluginsPanel.ResumeLayout(False)
		Me.lastFmPanel.ResumeLayout(False)
		Me.lastFmPanel.PerformLayout()
		Me.cdArtDisplayPanel.ResumeLayout(False)
		Me.cdArtDisplayPanel.PerformLayout()
		Me.miniLyricsPanel.ResumeLayout(False)
		Me.miniLyricsPanel.PerformLayout()
		Me.ResumeLayout(False)

	End Sub
	Private pluginsPanel As Controls.Panel
	Private lastFmPanel As Controls.Panel
	Private lastFmScrobbleDevice As Controls.CheckBox
	Private lastFmSyncLabel As Controls.Label
	Private lastFmSyncLovedTracks As Controls.CheckBox
	Private lastFmInfo As Controls.Label
	Private lastFmSyncPlayCount As Controls.CheckBox
	Private lastFmRadioStationsMessage As Controls.Label
	Private lastFmExcludePodcasts As Controls.CheckBox
	Private lastFmHeader As Controls.Label
	Private lastFmLine As Controls.Line
	Private lastFmExcludeFolders As Controls.TextBoxLabel
	Private lastFmExcludeFoldersLabel As Controls.Label
	Private cdArtDisplayPanel As Controls.Panel
	Private cdArtDisplayInfo As Controls.Label
	Private cdArtDisplayLaunch As Controls.CheckBox
	Private cdArtDisplayHeader As Controls.Label
	Private cdArtDisplayLine As Controls.Line
	Private miniLyricsPanel As System.Windows.Forms.Panel
	Private miniLyricsRetrieveEmbeded As Controls.CheckBox
	Private miniLyricsNamedAsTitle As Controls.RadioButton
	Private miniLyricsNamedAsFilename As Controls.RadioButton
	Private miniLyricsSearchPath As Controls.TextBox
	Private miniLyricsRetrieveDownloaded As Controls.CheckBox
	Private addPluginButton As Controls.Button
End Class
