
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SystemConfigurationPanel1
	Inherits MusicBee.Controls.SettingsPanel
	
#Region "Windows Form Designer generated code"
	
	Private confirmationsDeadLinks As MusicBee.Controls.CheckBox
	Private confirmationsWarnMissingTags As MusicBee.Controls.CheckBox
	Private confirmationsPlaylistDeleteFile As MusicBee.Controls.CheckBox
	Private confirmationPermanentDelete As MusicBee.Controls.CheckBox
	Private confirmationsPasteTags As MusicBee.Controls.CheckBox
	Private confirmationsPlaylistTrackDeletion As MusicBee.Controls.CheckBox
	Private confirmationsDeleteArtwork As MusicBee.Controls.CheckBox
	Private confirmationsArtworkOptions As MusicBee.Controls.CheckBox
	Private confirmationsWarnDuplicatesInPlaylistCheck As MusicBee.Controls.CheckBox
	Private confirmationsHeader As MusicBee.Controls.Label
	Private confirmationsLine As MusicBee.Controls.Line
	Private generalMinimiseTo As MusicBee.Controls.ComboBox
	Private fileTypesShellContextMenus As MusicBee.Controls.CheckBox
	Private generalIconButton As MusicBee.Controls.Button
	Private fileTypesSelectNoneButton As MusicBee.Controls.Button
	Private generalIcon As System.Windows.Forms.PictureBox
	Private fileTypesSelectAllButton As MusicBee.Controls.Button
	Private appRestartWarning As MusicBee.Controls.Label
	Private fileTypesList As MusicBee.Controls.ListBox
	Private generalStartMinimised As MusicBee.Controls.CheckBox
	Private fileTypesHeader As MusicBee.Controls.Label
	Private fileTypesLine As MusicBee.Controls.Line
	Private generalMinimiseToLabel As MusicBee.Controls.Label
	Private systemTray2Click As MusicBee.Controls.ComboBox
	Private generalLanguage As MusicBee.Controls.ComboBox
	Private systemTray2ClickLabel As MusicBee.Controls.Label
	Private generalLanguageLabel As MusicBee.Controls.Label
	Private systemTray1Click As MusicBee.Controls.ComboBox
	Private generalCheckForUpdates As MusicBee.Controls.CheckBox
	Private systemTray1ClickLabel As MusicBee.Controls.Label
	Private generalHeader As MusicBee.Controls.Label
	Private generalLine As MusicBee.Controls.Line
	Private systemTrayHeader As MusicBee.Controls.Label
	Private generalShowSplashScreen As MusicBee.Controls.CheckBox
	Private systemTrayLine As MusicBee.Controls.Line
	Private systemTrayAlwaysShow As MusicBee.Controls.CheckBox
	Private errorProvider As System.Windows.Forms.ErrorProvider
	
	Private components As System.ComponentModel.IContainer
	
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		Me.confirmationsDeadLinks = New MusicBee.Controls.CheckBox()
		Me.confirmationsWarnMissingTags = New MusicBee.Controls.CheckBox()
		Me.confirmationsPlaylistDeleteFile = New MusicBee.Controls.CheckBox()
		Me.confirmationPermanentDelete = New MusicBee.Controls.CheckBox()
		Me.confirmationsPasteTags = New MusicBee.Controls.CheckBox()
		Me.confirmationsPlaylistTrackDeletion = New MusicBee.Controls.CheckBox()
		Me.confirmationsDeleteArtwork = New MusicBee.Controls.CheckBox()
		Me.confirmationsArtworkOptions = New MusicBee.Controls.CheckBox()
		Me.confirmationsWarnDuplicatesInPlaylistCheck = New MusicBee.Controls.CheckBox()
		Me.confirmationsHeader = New MusicBee.Controls.Label()
		Me.confirmationsLine = New MusicBee.Controls.Line()
		Me.generalMinimiseTo = New MusicBee.Controls.ComboBox()
		Me.fileTypesShellContextMenus = New MusicBee.Controls.CheckBox()
		Me.generalIconButton = New MusicBee.Controls.Button()
		Me.fileTypesSelectNoneButton = New MusicBee.Controls.Button()
		Me.generalIcon = New System.Windows.Forms.PictureBox()
		Me.fileTypesSelectAllButton = New MusicBee.Controls.Button()
		Me.appRestartWarning = New MusicBee.Controls.Label()
		Me.fileTypesList = New MusicBee.Controls.ListBox()
		Me.generalStartMinimised = New MusicBee.Controls.CheckBox()
		Me.fileTypesHeader = New MusicBee.Controls.Label()
		Me.fileTypesLine = New MusicBee.Controls.Line()
		Me.generalMinimiseToLabel = New MusicBee.Controls.Label()
		Me.systemTray2Click = New MusicBee.Controls.ComboBox()
		Me.generalLanguage = New MusicBee.Controls.ComboBox()
		Me.systemTray2ClickLabel = New MusicBee.Controls.Label()
		Me.generalLanguageLabel = New MusicBee.Controls.Label()
		Me.systemTray1Click = New MusicBee.Controls.ComboBox()
		Me.generalCheckForUpdates = New MusicBee.Controls.CheckBox()
		Me.systemTray1ClickLabel = New MusicBee.Controls.Label()
		Me.generalHeader = New MusicBee.Controls.Label()
		Me.generalLine = New MusicBee.Controls.Line()
		Me.systemTrayHeader = New MusicBee.Controls.Label()
		Me.generalShowSplashScreen = New MusicBee.Controls.CheckBox()
		Me.systemTrayLine = New MusicBee.Controls.Line()
		Me.systemTrayAlwaysShow = New MusicBee.Controls.CheckBox()
		Me.errorProvider = New System.Windows.Forms.ErrorProvider(Me.components)
		CType(Me.generalIcon, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(Me.errorProvider, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		'
		'confirmationsDeadLinks
		'
		Me.confirmationsDeadLinks.Bounds = New System.Drawing.Rectangle(31, 529, 276, 13)
		Me.confirmationsDeadLinks.Name = "confirmationsDeadLinks"
		Me.confirmationsDeadLinks.TabIndex = 308
		Me.confirmationsDeadLinks.Text = "confirm removal of dead links when rescanning library"
		'
		'confirmationsWarnMissingTags
		'
		Me.confirmationsWarnMissingTags.Bounds = New System.Drawing.Rectangle(31, 403, 285, 13)
		Me.confirmationsWarnMissingTags.Name = "confirmationsWarnMissingTags"
		Me.confirmationsWarnMissingTags.TabIndex = 301
		Me.confirmationsWarnMissingTags.Text = "warn when files are not reorganised due to missing tags"
		'
		'confirmationsPlaylistDeleteFile
		'
		Me.confirmationsPlaylistDeleteFile.Bounds = New System.Drawing.Rectangle(48, 475, 278, 13)
		Me.confirmationsPlaylistDeleteFile.Enabled = False
		Me.confirmationsPlaylistDeleteFile.Name = "confirmationsPlaylistDeleteFile"
		Me.confirmationsPlaylistDeleteFile.TabIndex = 305
		Me.confirmationsPlaylistDeleteFile.Text = "include option to permanently delete the removed files"
		'
		'confirmationPermanentDelete
		'
		Me.confirmationPermanentDelete.Bounds = New System.Drawing.Rectangle(31, 439, 268, 13)
		Me.confirmationPermanentDelete.Name = "confirmationPermanentDelete"
		Me.confirmationPermanentDelete.TabIndex = 303
		Me.confirmationPermanentDelete.Text = "confirm permanent file deletion (using SHIFT delete)"
		'
		'confirmationsPasteTags
		'
		Me.confirmationsPasteTags.Bounds = New System.Drawing.Rectangle(31, 421, 254, 13)
		Me.confirmationsPasteTags.Name = "confirmationsPasteTags"
		Me.confirmationsPasteTags.TabIndex = 302
		Me.confirmationsPasteTags.Text = "confirm pasting tags from one file into another file"
		'
		'confirmationsPlaylistTrackDeletion
		'
		Me.confirmationsPlaylistTrackDeletion.Bounds = New System.Drawing.Rectangle(31, 457, 194, 13)
		Me.confirmationsPlaylistTrackDeletion.Name = "confirmationsPlaylistTrackDeletion"
		Me.confirmationsPlaylistTrackDeletion.TabIndex = 304
		Me.confirmationsPlaylistTrackDeletion.Text = "confirm removal of files from playlists"
		'
		'confirmationsDeleteArtwork
		'
		Me.confirmationsDeleteArtwork.Bounds = New System.Drawing.Rectangle(31, 511, 281, 13)
		Me.confirmationsDeleteArtwork.Name = "confirmationsDeleteArtwork"
		Me.confirmationsDeleteArtwork.TabIndex = 307
		Me.confirmationsDeleteArtwork.Text = "confirm deletion of artwork that is no longer referenced"
		'
		'confirmationsArtworkOptions
		'
		Me.confirmationsArtworkOptions.Bounds = New System.Drawing.Rectangle(31, 493, 271, 13)
		Me.confirmationsArtworkOptions.Name = "confirmationsArtworkOptions"
		Me.confirmationsArtworkOptions.TabIndex = 306
		Me.confirmationsArtworkOptions.Text = "confirm picture storage options when adding artwork"
		'
		'confirmationsWarnDuplicatesInPlaylistCheck
		'
		Me.confirmationsWarnDuplicatesInPlaylistCheck.Bounds = New System.Drawing.Rectangle(31, 385, 261, 13)
		Me.confirmationsWarnDuplicatesInPlaylistCheck.Name = "confirmationsWarnDuplicatesInPlaylistCheck"
		Me.confirmationsWarnDuplicatesInPlaylistCheck.TabIndex = 300
		Me.confirmationsWarnDuplicatesInPlaylistCheck.Text = "warn when duplicate tracks are added to a playlist"
		'
		'confirmationsHeader
		'
		Me.confirmationsHeader.Bounds = New System.Drawing.Rectangle(24, 363, 81, 13)
		Me.confirmationsHeader.Name = "confirmationsHeader"
		Me.confirmationsHeader.Text = "  confirmations  "
		'
		'confirmationsLine
		'
		Me.confirmationsLine.Bounds = New System.Drawing.Rectangle(11, 372, 470, 1)
		Me.confirmationsLine.Name = "confirmationsLine"
		'
		'generalMinimiseTo
		'
		Me.generalMinimiseTo.Bounds = New System.Drawing.Rectangle(103, 106, 125, 19)
		Me.generalMinimiseTo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.generalMinimiseTo.Name = "generalMinimiseTo"
		Me.generalMinimiseTo.TabIndex = 5
		'
		'fileTypesShellContextMenus
		'
		Me.fileTypesShellContextMenus.Bounds = New System.Drawing.Rectangle(31, 257, 299, 13)
		Me.fileTypesShellContextMenus.Name = "fileTypesShellContextMenus"
		Me.fileTypesShellContextMenus.TabIndex = 200
		Me.fileTypesShellContextMenus.Text = "enable MusicBee in Windows Explorer and context menus"
		'
		'generalIconButton
		'
		Me.generalIconButton.Bounds = New System.Drawing.Rectangle(400, 56, 80, 19)
		Me.generalIconButton.Name = "generalIconButton"
		Me.generalIconButton.Text = " Select Icon..."
		'
		'fileTypesSelectNoneButton
		'
		Me.fileTypesSelectNoneButton.Bounds = New System.Drawing.Rectangle(175, 299, 70, 19)
		Me.fileTypesSelectNoneButton.Name = "fileTypesSelectNoneButton"
		Me.fileTypesSelectNoneButton.Text = "Select None"
		'
		'generalIcon
		'
		Me.generalIcon.Location = New System.Drawing.Point(447, 22)
		Me.generalIcon.Name = "generalIcon"
		Me.generalIcon.Size = New System.Drawing.Size(32, 32)
		Me.generalIcon.TabIndex = 13
		Me.generalIcon.TabStop = False
		'
		'fileTypesSelectAllButton
		'
		Me.fileTypesSelectAllButton.Bounds = New System.Drawing.Rectangle(175, 278, 70, 19)
		Me.fileTypesSelectAllButton.Name = "fileTypesSelectAllButton"
		Me.fileTypesSelectAllButton.Text = "Select All"
		'
		'appRestartWarning
		'
		Me.appRestartWarning.Bounds = New System.Drawing.Rectangle(234, 29, 87, 13)
		Me.appRestartWarning.Name = "appRestartWarning"
		Me.appRestartWarning.Text = "restart is required"
		Me.appRestartWarning.Visible = False
		'
		'fileTypesList
		'
		Me.fileTypesList.Bounds = New System.Drawing.Rectangle(31, 278, 123, 70)
		Me.fileTypesList.CheckBoxes = True
		Me.fileTypesList.Name = "fileTypesList"
		Me.fileTypesList.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
		Me.fileTypesList.ShowBorders = True
		Me.fileTypesList.ShowHeader = False
		Me.fileTypesList.TabIndex = 0
		Me.fileTypesList.TabStop = False
		'
		'generalStartMinimised
		'
		Me.generalStartMinimised.Bounds = New System.Drawing.Rectangle(31, 88, 93, 13)
		Me.generalStartMinimised.Name = "generalStartMinimised"
		Me.generalStartMinimised.TabIndex = 4
		Me.generalStartMinimised.Text = "start minimised"
		'
		'fileTypesHeader
		'
		Me.fileTypesHeader.Bounds = New System.Drawing.Rectangle(24, 236, 60, 13)
		Me.fileTypesHeader.Name = "fileTypesHeader"
		Me.fileTypesHeader.Text = "  file types  "
		'
		'fileTypesLine
		'
		Me.fileTypesLine.Bounds = New System.Drawing.Rectangle(11, 245, 470, 1)
		Me.fileTypesLine.Name = "fileTypesLine"
		'
		'generalMinimiseToLabel
		'
		Me.generalMinimiseToLabel.Bounds = New System.Drawing.Rectangle(31, 108, 61, 13)
		Me.generalMinimiseToLabel.Name = "generalMinimiseToLabel"
		Me.generalMinimiseToLabel.Text = "minimise to:"
		'
		'systemTray2Click
		'
		Me.systemTray2Click.Bounds = New System.Drawing.Rectangle(162, 205, 170, 19)
		Me.systemTray2Click.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.systemTray2Click.Name = "systemTray2Click"
		Me.systemTray2Click.TabIndex = 102
		'
		'generalLanguage
		'
		Me.generalLanguage.Bounds = New System.Drawing.Rectangle(103, 27, 125, 19)
		Me.generalLanguage.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.generalLanguage.MaxDropDownItems = 24
		Me.generalLanguage.Name = "generalLanguage"
		Me.generalLanguage.TabIndex = 1
		'
		'systemTray2ClickLabel
		'
		Me.systemTray2ClickLabel.Bounds = New System.Drawing.Rectangle(50, 207, 99, 13)
		Me.systemTray2ClickLabel.Name = "systemTray2ClickLabel"
		Me.systemTray2ClickLabel.Text = "double click action:"
		'
		'generalLanguageLabel
		'
		Me.generalLanguageLabel.Bounds = New System.Drawing.Rectangle(31, 29, 54, 13)
		Me.generalLanguageLabel.Name = "generalLanguageLabel"
		Me.generalLanguageLabel.Text = "language:"
		'
		'systemTray1Click
		'
		Me.systemTray1Click.Bounds = New System.Drawing.Rectangle(162, 184, 170, 19)
		Me.systemTray1Click.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.systemTray1Click.Name = "systemTray1Click"
		Me.systemTray1Click.TabIndex = 101
		'
		'generalCheckForUpdates
		'
		Me.generalCheckForUpdates.Bounds = New System.Drawing.Rectangle(31, 52, 161, 13)
		Me.generalCheckForUpdates.Name = "generalCheckForUpdates"
		Me.generalCheckForUpdates.TabIndex = 2
		Me.generalCheckForUpdates.Text = "check for updates on startup"
		'
		'systemTray1ClickLabel
		'
		Me.systemTray1ClickLabel.Bounds = New System.Drawing.Rectangle(50, 186, 94, 13)
		Me.systemTray1ClickLabel.Name = "systemTray1ClickLabel"
		Me.systemTray1ClickLabel.Text = "single click action:"
		'
		'generalHeader
		'
		Me.generalHeader.Bounds = New System.Drawing.Rectangle(24, 6, 70, 13)
		Me.generalHeader.Name = "generalHeader"
		Me.generalHeader.Text = "  application  "
		'
		'generalLine
		'
		Me.generalLine.Bounds = New System.Drawing.Rectangle(11, 15, 470, 1)
		Me.generalLine.Name = "generalLine"
		'
		'systemTrayHeader
		'
		Me.systemTrayHeader.Bounds = New System.Drawing.Rectangle(24, 140, 90, 13)
		Me.systemTrayHeader.Name = "systemTrayHeader"
		Me.systemTrayHeader.Text = "  notification tray  "
		'
		'generalShowSplashScreen
		'
		Me.generalShowSplashScreen.Bounds = New System.Drawing.Rectangle(31, 70, 168, 13)
		Me.generalShowSplashScreen.Name = "generalShowSplashScreen"
		Me.generalShowSplashScreen.TabIndex = 3
		Me.generalShowSplashScreen.Text = "show splash screen on startup"
		'
		'systemTrayLine
		'
		Me.systemTrayLine.Bounds = New System.Drawing.Rectangle(11, 149, 470, 1)
		Me.systemTrayLine.Name = "systemTrayLine"
		'
		'systemTrayAlwaysShow
		'
		Me.systemTrayAlwaysShow.Bounds = New System.Drawing.Rectangle(31, 163, 128, 13)
		Me.systemTrayAlwaysShow.Name = "systemTrayAlwaysShow"
		Me.systemTrayAlwaysShow.TabIndex = 100
		Me.systemTrayAlwaysShow.Text = "always show tray icon"
		'
		'errorProvider
		'
		Me.errorProvider.BlinkStyle = System.Windows.Forms.ErrorBlinkStyle.NeverBlink
		Me.errorProvider.ContainerControl = Me
		'
		'SystemConfigurationPanel1
		'
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
		Me.Controls.Add(Me.confirmationsDeadLinks)
		Me.Controls.Add(Me.confirmationsWarnMissingTags)
		Me.Controls.Add(Me.confirmationsPlaylistDeleteFile)
		Me.Controls.Add(Me.confirmationPermanentDelete)
		Me.Controls.Add(Me.confirmationsPasteTags)
		Me.Controls.Add(Me.confirmationsPlaylistTrackDeletion)
		Me.Controls.Add(Me.confirmationsDeleteArtwork)
		Me.Controls.Add(Me.confirmationsArtworkOptions)
		Me.Controls.Add(Me.confirmationsWarnDuplicatesInPlaylistCheck)
		Me.Controls.Add(Me.confirmationsHeader)
		Me.Controls.Add(Me.confirmationsLine)
		Me.Controls.Add(Me.generalMinimiseTo)
		Me.Controls.Add(Me.fileTypesShellContextMenus)
		Me.Controls.Add(Me.generalIconButton)
		Me.Controls.Add(Me.fileTypesSelectNoneButton)
		Me.Controls.Add(Me.generalIcon)
		Me.Controls.Add(Me.fileTypesSelectAllButton)
		Me.Controls.Add(Me.appRestartWarning)
		Me.Controls.Add(Me.fileTypesList)
		Me.Controls.Add(Me.generalStartMinimised)
		Me.Controls.Add(Me.fileTypesHeader)
		Me.Controls.Add(Me.fileTypesLine)
		Me.Controls.Add(Me.generalMinimiseToLabel)
		Me.Controls.Add(Me.systemTray2Click)
		Me.Controls.Add(Me.generalLanguage)
		Me.Controls.Add(Me.systemTray2ClickLabel)
		Me.Controls.Add(Me.generalLanguageLabel)
		Me.Controls.Add(Me.systemTray1Click)
		Me.Controls.Add(Me.generalCheckForUpdates)
		Me.Controls.Add(Me.systemTray1ClickLabel)
		Me.Controls.Add(Me.generalHeader)
		Me.Controls.Add(Me.generalLine)
		Me.Controls.Add(Me.systemTrayHeader)
		Me.Controls.Add(Me.generalShowSplashScreen)
		Me.Controls.Add(Me.systemTrayLine)
		Me.Controls.Add(Me.systemTrayAlwaysShow)
		Me.Name = "SystemConfigurationPanel1"
		Me.Size = New System.Drawing.Size(485, 570)
		CType(Me.generalIcon, System.ComponentModel.ISupportInitialize).EndInit()
		CType(Me.errorProvider, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)
		Me.PerformLayout()
		
	End Sub
	
#End Region
	
End Class
