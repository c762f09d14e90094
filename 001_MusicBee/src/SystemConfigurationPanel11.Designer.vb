<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SystemConfigurationPanel11
	Inherits MusicBee.Controls.SettingsPanel

	Private proxyServerPort As Controls.TextBox
	Private proxyPassword As Controls.TextBox
	Private proxyUsername As Controls.TextBox
	Private proxyUsernameLabel As Controls.Label
	Private proxyServer As Controls.TextBox
	Private proxyHeader As Controls.Label
	Private proxyEnabled As Controls.CheckBox
	Private proxyLine As Controls.Line
	Private proxyServerPortLabel As Controls.Label
	Private proxyPasswordLabel As Controls.Label
	Private webDownloadMusicFileNaming As Controls.TemplateBuilderTextBox
	Private webDownloadMusicFolder As Controls.TextBox
	Private webDownloadArtworkNaming As Controls.TemplateBuilderTextBox
	Private webDownloadArtworkFolder As Controls.TextBox
	Private webDownloadTargetFilenameLabel As Controls.Label
	Private webDownloadTargetFolderLabel As Controls.Label
	Private webDownloadMaxDownloads As Controls.TextBox
	Private webDownloadFileNamingLabel As Controls.Label
	Private webDownloadMaxDownloadsLabel As Controls.Label
	Private webDownloadHeader As Controls.Label
	Private webDownloadMusicTracksLabel As Controls.Label
	Private webDownloadLine As Controls.Line
	Private errorProvider As System.Windows.Forms.ErrorProvider
	Private components As System.ComponentModel.IContainer
	<Global.System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		Me.components = New Global.System.ComponentModel.Container()
		Me.proxyServerPort = New MusicBee.Controls.TextBox()
		Me.proxyPassword = New MusicBee.Controls.TextBox()
		Me.proxyUsername = New MusicBee.Controls.TextBox()
		Me.proxyUsernameLabel = New MusicBee.Controls.Label()
		Me.proxyServer = New MusicBee.Controls.TextBox()
		Me.proxyHeader = New MusicBee.Controls.Label()
		Me.proxyEnabled = New MusicBee.Controls.CheckBox()
		Me.proxyLine = New MusicBee.Controls.Line()
		Me.proxyServerPortLabel = New MusicBee.Controls.Label()
		Me.proxyPasswordLabel = New MusicBee.Controls.Label()
		Me.webDownloadMusicFileNaming = New MusicBee.Controls.TemplateBuilderTextBox()
		Me.webDownloadMusicFolder = New MusicBee.Controls.TextBox()
		Me.webDownloadArtworkNaming = New MusicBee.Controls.TemplateBuilderTextBox()
		Me.webDownloadArtworkFolder = New MusicBee.Controls.TextBox()
		Me.webDownloadTargetFilenameLabel = New MusicBee.Controls.Label()
		Me.webDownloadTargetFolderLabel = New MusicBee.Controls.Label()
		Me.webDownloadMaxDownloads = New MusicBee.Controls.TextBox()
		Me.webDownloadFileNamingLabel = New MusicBee.Controls.Label()
		Me.webDownloadMaxDownloadsLabel = New MusicBee.Controls.Label()
		Me.webDownloadHeader = New MusicBee.Controls.Label()
		Me.webDownloadMusicTracksLabel = New MusicBee.Controls.Label()
		Me.webDownloadLine = New MusicBee.Controls.Line()
		Me.errorProvider = New Global.System.Windows.Forms.ErrorProvider(Me.components)
		Me.webLinksHeader = New MusicBee.Controls.Label()
		Me.webLinksLine = New MusicBee.Controls.Line()
		Me.webLinksMessage = New MusicBee.Controls.Label()
		Me.webLinksNameLabel = New MusicBee.Controls.Label()
		Me.webLinksLabel = New MusicBee.Controls.Label()
		CType(Me.errorProvider, Global.System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		' 
		' proxyServerPort
		' 
		Me.proxyServerPort.Bounds = New Global.System.Drawing.Rectangle(418, 30, 55, 19)
		Me.proxyServerPort.EditMask = MusicBee.Controls.StandardEditMask.Integer
		Me.proxyServerPort.Enabled = False
		Me.proxyServerPort.Name = "proxyServerPort"
		Me.proxyServerPort.TabIndex = 3
		' 
		' proxyPassword
		' 
		Me.proxyPassword.Bounds = New Global.System.Drawing.Rectangle(103, 74, 139, 19)
		Me.proxyPassword.EditMask = MusicBee.Controls.StandardEditMask.Password
		Me.proxyPassword.Enabled = False
		Me.proxyPassword.Name = "proxyPassword"
		Me.proxyPassword.TabIndex = 5
		' 
		' proxyUsername
		' 
		Me.proxyUsername.Bounds = New Global.System.Drawing.Rectangle(103, 52, 139, 19)
		Me.proxyUsername.Enabled = False
		Me.proxyUsername.Name = "proxyUsername"
		Me.proxyUsername.TabIndex = 4
		' 
		' proxyUsernameLabel
		' 
		Me.proxyUsernameLabel.Bounds = New Global.System.Drawing.Rectangle(31, 54, 56, 13)
		Me.proxyUsernameLabel.Name = "proxyUsernameLabel"
		Me.proxyUsernameLabel.Text = "username:"
		' 
		' proxyServer
		' 
		Me.proxyServer.Bounds = New Global.System.Drawing.Rectangle(103, 30, 267, 19)
		Me.proxyServer.Enabled = False
		Me.proxyServer.Name = "proxyServer"
		Me.proxyServer.TabIndex = 2
		' 
		' proxyHeader
		' 
		Me.proxyHeader.Bounds = New Global.System.Drawing.Rectangle(24, 6, 83, 13)
		Me.proxyHeader.Name = "proxyHeader"
		Me.proxyHeader.Text = "  proxy settings  "
		' 
		' proxyEnabled
		' 
		Me.proxyEnabled.Bounds = New Global.System.Drawing.Rectangle(31, 32, 57, 13)
		Me.proxyEnabled.Name = "proxyEnabled"
		Me.proxyEnabled.TabIndex = 1
		Me.proxyEnabled.Text = "server:"
		' 
		' proxyLine
		' 
		Me.proxyLine.Bounds = New Global.System.Drawing.Rectangle(11, 15, 470, 1)
		Me.proxyLine.Name = "proxyLine"
		' 
		' proxyServerPortLabel
		' 
		Me.proxyServerPortLabel.Bounds = New Global.System.Drawing.Rectangle(387, 32, 28, 13)
		Me.proxyServerPortLabel.Name = "proxyServerPortLabel"
		Me.proxyServerPortLabel.Text = "port:"
		' 
		' proxyPasswordLabel
		' 
		Me.proxyPasswordLabel.Bounds = New Global.System.Drawing.Rectangle(31, 74, 55, 13)
		Me.proxyPasswordLabel.Name = "proxyPasswordLabel"
		Me.proxyPasswordLabel.Text = "password:"
		' 
		' webDownloadMusicFileNaming
		' 
		Me.webDownloadMusicFileNaming.Bounds = New Global.System.Drawing.Rectangle(273, 177, 200, 19)
		Me.webDownloadMusicFileNaming.EditMask = MusicBee.Controls.StandardEditMask.FileNamingTemplate
		Me.webDownloadMusicFileNaming.Name = "webDownloadMusicFileNaming"
		Me.webDownloadMusicFileNaming.Padding = New Global.System.Windows.Forms.Padding(2, 2, 20, 2)
		Me.webDownloadMusicFileNaming.TabIndex = 103
		' 
		' webDownloadMusicFolder
		' 
		Me.webDownloadMusicFolder.Bounds = New Global.System.Drawing.Rectangle(103, 177, 164, 19)
		Me.webDownloadMusicFolder.EditMask = MusicBee.Controls.StandardEditMask.FilePath
		Me.webDownloadMusicFolder.Name = "webDownloadMusicFolder"
		Me.webDownloadMusicFolder.Padding = New Global.System.Windows.Forms.Padding(2, 2, 22, 2)
		Me.webDownloadMusicFolder.TabIndex = 102
		' 
		' webDownloadArtworkNaming
		' 
		Me.webDownloadArtworkNaming.Bounds = New Global.System.Drawing.Rectangle(273, 199, 200, 19)
		Me.webDownloadArtworkNaming.EditMask = MusicBee.Controls.StandardEditMask.FileNamingTemplate
		Me.webDownloadArtworkNaming.Name = "webDownloadArtworkNaming"
		Me.webDownloadArtworkNaming.Padding = New Global.System.Windows.Forms.Padding(2, 2, 20, 2)
		Me.webDownloadArtworkNaming.TabIndex = 105
		' 
		' webDownloadArtworkFolder
		' 
		Me.webDownloadArtworkFolder.Bounds = New Global.System.Drawing.Rectangle(103, 199, 164, 19)
		Me.webDownloadArtworkFolder.EditMask = MusicBee.Controls.StandardEditMask.FilePath
		Me.webDownloadArtworkFolder.Name = "webDownloadArtworkFolder"
		Me.webDownloadArtworkFolder.Padding = New Global.System.Windows.Forms.Padding(2, 2, 22, 2)
		Me.webDownloadArtworkFolder.TabIndex = 104
		' 
		' webDownloadTargetFilenameLabel
		' 
		Me.webDownloadTargetFilenameLabel.Bounds = New Global.System.Drawing.Rectangle(273, 160, 57, 13)
		Me.webDownloadTargetFilenameLabel.Name = "webDownloadTargetFilenameLabel"
		Me.webDownloadTargetFilenameLabel.Text = "file naming"
		' 
		' webDownloadTargetFolderLabel
		' 
		Me.webDownloadTargetFolderLabel.Bounds = New Global.System.Drawing.Rectangle(103, 160, 92, 13)
		Me.webDownloadTargetFolderLabel.Name = "webDownloadTargetFolderLabel"
		Me.webDownloadTargetFolderLabel.Text = "save files to folder"
		' 
		' webDownloadMaxDownloads
		' 
		Me.webDownloadMaxDownloads.Bounds = New Global.System.Drawing.Rectangle(207, 136, 37, 19)
		Me.webDownloadMaxDownloads.EditMask = MusicBee.Controls.StandardEditMask.Integer
		Me.webDownloadMaxDownloads.MaxLength = 3
		Me.webDownloadMaxDownloads.Name = "webDownloadMaxDownloads"
		Me.webDownloadMaxDownloads.TabIndex = 100
		' 
		' webDownloadFileNamingLabel
		' 
		Me.webDownloadFileNamingLabel.Bounds = New Global.System.Drawing.Rectangle(31, 201, 45, 13)
		Me.webDownloadFileNamingLabel.Name = "webDownloadFileNamingLabel"
		Me.webDownloadFileNamingLabel.Text = "artwork:"
		' 
		' webDownloadMaxDownloadsLabel
		' 
		Me.webDownloadMaxDownloadsLabel.Bounds = New Global.System.Drawing.Rectangle(31, 138, 177, 13)
		Me.webDownloadMaxDownloadsLabel.Name = "webDownloadMaxDownloadsLabel"
		Me.webDownloadMaxDownloadsLabel.Text = "maximum simultaneous downloads:  "
		' 
		' webDownloadHeader
		' 
		Me.webDownloadHeader.Bounds = New Global.System.Drawing.Rectangle(24, 116, 70, 13)
		Me.webDownloadHeader.Name = "webDownloadHeader"
		Me.webDownloadHeader.Text = "  downloads  "
		' 
		' webDownloadMusicTracksLabel
		' 
		Me.webDownloadMusicTracksLabel.Bounds = New Global.System.Drawing.Rectangle(31, 179, 69, 13)
		Me.webDownloadMusicTracksLabel.Name = "webDownloadMusicTracksLabel"
		Me.webDownloadMusicTracksLabel.Text = "music tracks:"
		' 
		' webDownloadLine
		' 
		Me.webDownloadLine.Bounds = New Global.System.Drawing.Rectangle(11, 125, 470, 1)
		Me.webDownloadLine.Name = "webDownloadLine"
		' 
		' errorProvider
		' 
		Me.errorProvider.BlinkStyle = Global.System.Windows.Forms.ErrorBlinkStyle.NeverBlink
		Me.errorProvider.ContainerControl = Me
		' 
		' webLinksHeader
		' 
		Me.webLinksHeader.Bounds = New Global.System.Drawing.Rectangle(24, 247, 100, 13)
		Me.webLinksHeader.Name = "webLinksHeader"
		Me.webLinksHeader.Text = "  custom web links  "
		' 
		' webLinksLine
		' 
		Me.webLinksLine.Bounds = New Global.System.Drawing.Rectangle(11, 256, 470, 1)
		Me.webLinksLine.Name = "webLinksLine"
		' 
		' webLinksMessage
		' 
		Me.webLinksMessage.AutoSize = False
		Me.webLinksMessage.Bounds = New Global.System.Drawing.Rectangle(31, 270, 442, 45)
		Me.webLinksMessage.Name = "webLinksMessage"
		Me.webLinksMessage.Text = "Custom web links can include tag values for the current playing track and are ope" & "ned in the default browser by right click on the Track Information or Now Playing p" & "anels"
		Me.webLinksMessage.TextAlign = Global.System.Drawing.ContentAlignment.TopLeft
		Me.webLinksMessage.TextTrimStyle = TextTrimStyle.WordBreak
		' 
		' webLinksNameLabel
		' 
		Me.webLinksNameLabel.Bounds = New Global.System.Drawing.Rectangle(31, 317, 33, 13)
		Me.webLinksNameLabel.Name = "webLinksNameLabel"
		Me.webLinksNameLabel.Text = "name"
		' 
		' webLinksLabel
		' 
		Me.webLinksLabel.Bounds = New Global.System.Drawing.Rectangle(150, 317, 46, 13)
		Me.webLinksLabel.Name = "webLinksLabel"
		Me.webLinksLabel.Text = "web-link"
		' 
		' SystemConfigurationPanel11
		' 
		Me.AutoScaleMode = Global.System.Windows.Forms.AutoScaleMode.None
		Me.Controls.Add(Me.webLinksLabel)
		Me.Controls.Add(Me.webLinksNameLabel)
		Me.Controls.Add(Me.webLinksMessage)
		Me.Controls.Add(Me.webLinksHeader)
		Me.Controls.Add(Me.webLinksLine)
		Me.Controls.Add(Me.proxyServerPort)
		Me.Controls.Add(Me.proxyPassword)
		Me.Controls.Add(Me.proxyUsername)
		Me.Controls.Add(Me.proxyUsernameLabel)
		Me.Controls.Add(Me.proxyServer)
		Me.Controls.Add(Me.proxyHeader)
		Me.Controls.Add(Me.proxyEnabled)
		Me.Controls.Add(Me.proxyLine)
		Me.Controls.Add(Me.proxyServerPortLabel)
		Me.Controls.Add(Me.proxyPasswordLabel)
		Me.Controls.Add(Me.webDownloadMusicFileNaming)
		Me.Controls.Add(Me.webDownloadMusicFolder)
		Me.Controls.Add(Me.webDownloadArtworkNaming)
		Me.Controls.Add(Me.webDownloadArtworkFolder)
		Me.Controls.Add(Me.webDownloadTargetFilenameLabel)
		Me.Controls.Add(Me.webDownloadTargetFolderLabel)
		Me.Controls.Add(Me.webDownloadMaxDownloads)
		Me.Controls.Add(Me.webDownloadFileNamingLabel)
		Me.Controls.Add(Me.webDownloadMaxDownloadsLabel)
		Me.Controls.Add(Me.webDownloadHeader)
		Me.Controls.Add(Me.webDownloadMusicTracksLabel)
		Me.Controls.Add(Me.webDownloadLine)
		Me.Name = "SystemConfigurationPanel11"
		Me.Size = New Global.System.Drawing.Size(485, 570)
		CType(Me.errorProvider, Global.System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Private webLinksHeader As Controls.Label
	Private webLinksLine As Controls.Line
	Private webLinksMessage As Controls.Label

	Private webLinksNameLabel As Controls.Label
	Private webLinksLabel As Controls.Label
End Class
