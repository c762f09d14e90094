
''' <summary>
''' A settings page that loads general, tray, file-type and confirmation preferences from Settings
''' into its controls when it is constructed, and writes them back only when UpdateConfiguration is
''' called. Between those two points, the event handlers set the inherited IsDirty flag and record
''' pending work in fields: an icon path to apply, whether file associations must be re-registered,
''' and the language index at load time for the restart warning. Changes to file types and the shell
''' context menu go through VerifyUserIsAdmin first, and are refused or rolled back for
''' non-administrators. The combo boxes map to enum values by position, so the item lists in the
''' constructor and the Select Case blocks in both methods must stay in the same order.
''' </summary>
Friend NotInheritable Class SystemConfigurationPanel1
	
#Region "Fields"
	
	Private ReadOnly parentDialog As SystemConfigurationDialog
	Private isFileAssociatonsChanged As Boolean = False
	Private initialLangIndex As Integer
	Private iconChanged As Boolean = False
	Private newIconPath As Url = Url.Empty
	
#End Region
	
#Region "Form code"
	
	Public Sub New(ByVal parent As SystemConfigurationDialog)
		MyBase.New
		Me.parentDialog = parent
		Me.InitializeComponent()
		Localisation.SetTranslatedValues("Sys", Me.Controls)
		Me.ScaleToFont
		Me.generalHeader.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
		Me.systemTrayHeader.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
		Me.fileTypesHeader.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
		Me.confirmationsHeader.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
		Me.appRestartWarning.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
		Me.generalHeader.Font = Fonts.Bold
		Me.fileTypesHeader.Font = Fonts.Bold
		Me.systemTrayHeader.Font = Fonts.Bold
		Me.confirmationsHeader.Font = Fonts.Bold
		Me.appRestartWarning.Font = Fonts.Bold
		AddHandler Me.generalLanguage.SelectedIndexChanged, AddressOf Me.generalLanguage_SelectedIndexChanged
		AddHandler Me.generalCheckForUpdates.CheckedChanged, AddressOf Me.control_CheckChanged
		AddHandler Me.generalShowSplashScreen.CheckedChanged, AddressOf Me.control_CheckChanged
		AddHandler Me.generalIconButton.Click, AddressOf Me.generalIconButton_Click
		AddHandler Me.systemTray2Click.SelectedIndexChanged, AddressOf Me.systemTrayClick_SelectedIndexChanged
		AddHandler Me.fileTypesSelectAllButton.Click, AddressOf Me.fileTypesSelectAllButton_Click
		AddHandler Me.fileTypesSelectNoneButton.Click, AddressOf Me.fileTypesSelectNoneButton_Click
		AddHandler Me.fileTypesList.ItemCheck, AddressOf Me.fileTypesList_ItemCheck
		AddHandler Me.fileTypesShellContextMenus.Click, AddressOf Me.fileTypesShellContextMenus_Click
		AddHandler Me.confirmationsWarnDuplicatesInPlaylistCheck.Click, AddressOf Me.confirmations_Click
		AddHandler Me.confirmationsArtworkOptions.Click, AddressOf Me.confirmations_Click
		AddHandler Me.confirmationsDeleteArtwork.Click, AddressOf Me.confirmations_Click
		AddHandler Me.confirmationsPlaylistTrackDeletion.CheckedChanged, AddressOf Me.confirmationsPlaylistTrackDeletion_CheckedChanged
		AddHandler Me.confirmationsPlaylistDeleteFile.Click, AddressOf Me.confirmations_Click
		AddHandler Me.confirmationsDeadLinks.Click, AddressOf Me.confirmations_Click
		Me.generalLanguage.AddItems(Localisation.GetLanguages)
		' A stored language that is empty or "0" counts as unset, so the search is skipped. The
		' name match ignores case.
		If ((String.IsNullOrEmpty(Settings.GuiSettings.Language) OrElse (Settings.GuiSettings.Language = "0")) = False) Then
			For i As Integer = 0 To (Me.generalLanguage.ItemCount - 1)
				If (String.Compare(Me.generalLanguage(i).ToString, Settings.GuiSettings.Language, StringComparison.OrdinalIgnoreCase) = 0) Then
					Me.generalLanguage.SelectedIndex = i
					Exit For
				End If
			Next
		End If
		' If no item matched, the selection stays at -1 and only the displayed text is set to
		' English. UpdateConfiguration stores English back as an empty string.
		If (Me.generalLanguage.SelectedIndex = -1) Then
			Me.generalLanguage.Text = "English"
		End If
		' The restart warning compares against this index, so it appears only when the selection
		' differs from the language that was loaded. Choosing the original language again hides
		' it.
		Me.initialLangIndex = Me.generalLanguage.SelectedIndex
		' The icon is right-aligned with the button and placed 6 px above it. For example, if the
		' scaled size is 32 and the button has Right 200 and Top 100, the bounds are x 168, y 62,
		' 32 by 32.
		Dim iconSize As Integer = Display.DpiScaledPx(32)
		Me.generalIcon.Bounds = New Rectangle((Me.generalIconButton.Right - iconSize), (Me.generalIconButton.Top - iconSize - 6), iconSize, iconSize)
		Try
			Me.generalIcon.Image = ImagingHelper.GetBitmap(ImageGallery.ApplicationIconLarge, New Size(iconSize, iconSize))
		Catch ex As Exception
			' If the icon cannot be loaded, the error is shown on the picture box and construction
			' continues.
			Me.errorProvider.SetIconAlignment(Me.generalIcon, ErrorIconAlignment.MiddleLeft)
			Me.errorProvider.SetError(Me.generalIcon, "The selected icon file is corrupt")
		End Try
		Me.generalIconButton.Font = Fonts.Small
		Me.generalCheckForUpdates.Checked = Settings.EnvironmentConfiguration.CheckForUpdates
		Me.generalShowSplashScreen.Checked = Settings.GuiSettings.ShowSplashScreen
		Me.generalStartMinimised.Checked = Settings.GuiSettings.StartMinimised
		' Keeps the combo box from starting left of its label's right edge after the font scaling
		' above.
		If (Me.generalMinimiseTo.Left < Me.generalMinimiseToLabel.Right) Then
			Me.generalMinimiseTo.Left = Me.generalMinimiseToLabel.Right
		End If
		' The item order here, index 0 to 3, is the mapping used by the Select Case below and in
		' UpdateConfiguration. Any other stored value falls back to index 0, Taskbar.
		Me.generalMinimiseTo.AddItems(New String() {Localisation.GetTranslation("Sys.ctl.FE76FD65", "Taskbar"), Localisation.GetTranslation("Sys.ctl.5D418347", "Notification Tray"), Localisation.GetTranslation("Sys.ctl.6EBE6649", "Mini Player"), Localisation.GetTranslation("Main.menu.CoPl", "Compact Player")})
		Select Case Settings.GuiSettings.MinimiseTo
			Case ApplicationWindowType.NotificationTray
				Me.generalMinimiseTo.SelectedIndex = 1
			Case ApplicationWindowType.MiniPlayer
				Me.generalMinimiseTo.SelectedIndex = 2
			Case ApplicationWindowType.CompactPlayer
				Me.generalMinimiseTo.SelectedIndex = 3
			Case Else
				Me.generalMinimiseTo.SelectedIndex = 0
		End Select
		Me.systemTrayAlwaysShow.Checked = Settings.GuiSettings.AlwaysShowTrayIcon
		' Index 0, Show Main Window, is the default, and UpdateConfiguration saves it as
		' GeneralShowMainPanel. The order must match both Select Case blocks for the single-click
		' action.
		Me.systemTray1Click.AddItems(New String() {Localisation.GetTranslation("Sys.msg.ShMaWi", "Show Main Window"), Localisation.GetTranslation("Sys.msg.ShMiPl", "Show Mini Player"), Localisation.GetTranslation("Sys.msg.ShTrIn", "Show Track Information"), Localisation.GetTranslation("Sys.msg.Play/Pause", "Play/Pause"), Localisation.GetTranslation("Sys.msg.SeVo", "Set Volume")})
		Select Case Settings.GuiSettings.TraySingleClickAction
			Case ApplicationCommand.GeneralShowMiniPlayer
				Me.systemTray1Click.SelectedIndex = 1
			Case ApplicationCommand.GeneralShowTrackInfo
				Me.systemTray1Click.SelectedIndex = 2
			Case ApplicationCommand.PlaybackPlayPause
				Me.systemTray1Click.SelectedIndex = 3
			Case ApplicationCommand.GeneralSelectVolume
				Me.systemTray1Click.SelectedIndex = 4
			Case Else
				Me.systemTray1Click.SelectedIndex = 0
		End Select
		' Same list and index mapping as the single-click combo, applied to the double-click
		' action.
		Me.systemTray2Click.AddItems(New String() {Localisation.GetTranslation("Sys.msg.ShMaWi", "Show Main Window"), Localisation.GetTranslation("Sys.msg.ShMiPl", "Show Mini Player"), Localisation.GetTranslation("Sys.msg.ShTrIn", "Show Track Information"), Localisation.GetTranslation("Sys.msg.Play/Pause", "Play/Pause"), Localisation.GetTranslation("Sys.msg.SeVo", "Set Volume")})
		Select Case Settings.GuiSettings.TrayDoubleClickAction
			Case ApplicationCommand.GeneralShowMiniPlayer
				Me.systemTray2Click.SelectedIndex = 1
			Case ApplicationCommand.GeneralShowTrackInfo
				Me.systemTray2Click.SelectedIndex = 2
			Case ApplicationCommand.PlaybackPlayPause
				Me.systemTray2Click.SelectedIndex = 3
			Case ApplicationCommand.GeneralSelectVolume
				Me.systemTray2Click.SelectedIndex = 4
			Case Else
				Me.systemTray2Click.SelectedIndex = 0
		End Select
		' The supported extensions are copied and sorted ordinally, so the list order does not
		' depend on the current culture.
		Dim extensions As New List(Of String)(Media.FileHelper.GetSupportedAudioExtensions)
		extensions.Sort(StringComparer.Ordinal)
		Me.fileTypesShellContextMenus.Checked = Settings.EnvironmentConfiguration.EnableShellContextMenu
		' The file-type list is usable only while shell context menus are enabled.
		' fileTypesShellContextMenus_Click keeps this in step.
		Me.fileTypesList.Enabled = Settings.EnvironmentConfiguration.EnableShellContextMenu
		Me.fileTypesList.FitHeight(4)
		Dim extension As String
		For Each extension In extensions
			' The first character, the leading dot, is dropped and the rest is upper-cased:
			' ".flac" becomes "FLAC". This form is checked against AssociatedFileTypes and saved
			' back to it.
			extension = extension.Substring(1).ToUpper
			Me.fileTypesList.AddItem(extension)
			If Settings.EnvironmentConfiguration.AssociatedFileTypes.Contains(extension) Then
				' The item just added is the last one, so it is checked at index ItemCount - 1.
				Me.fileTypesList.ItemChecked(Me.fileTypesList.ItemCount - 1) = True
			End If
		Next
		Me.fileTypesSelectAllButton.Font = Fonts.Small
		Me.fileTypesSelectNoneButton.Font = Fonts.Small
		Me.confirmationsWarnDuplicatesInPlaylistCheck.Checked = Settings.GuiSettings.ConfirmationOptions.CheckDuplicatesInPlaylist
		Me.confirmationsWarnMissingTags.Checked = Settings.GuiSettings.ConfirmationOptions.PromptWarnMissingTags
		Me.confirmationsPasteTags.Checked = Settings.GuiSettings.ConfirmationOptions.PromptPasteTags
		Me.confirmationPermanentDelete.Checked = Settings.GuiSettings.ConfirmationOptions.PromptPermanentDelete
		Me.confirmationsPlaylistTrackDeletion.Checked = Settings.GuiSettings.ConfirmationOptions.PromptDeleteFromPlaylist
		' The checkbox shows permission to delete, while the setting stores the opposite.
		' UpdateConfiguration inverts it again.
		Me.confirmationsPlaylistDeleteFile.Checked = (Settings.GuiSettings.ConfirmationOptions.DisablePermanentDeleteFromPlaylist = False)
		Me.confirmationsDeleteArtwork.Checked = Settings.GuiSettings.ConfirmationOptions.DeleteUnreferencedArtwork
		Me.confirmationsArtworkOptions.Checked = Settings.GuiSettings.ConfirmationOptions.PromptForPictureSaveOptions
		Me.confirmationsDeadLinks.Checked = Settings.GuiSettings.ConfirmationOptions.PromptRemoveDeadLinks
		Me.ActiveControl = Me.generalLanguage
	End Sub
	
	Public Overrides Sub UpdateConfiguration()
		' English is saved as an empty string, which the constructor reads as unset. Any other
		' choice is saved by its item text.
		Settings.GuiSettings.Language = If((Me.generalLanguage.Text = "English"), "", Me.generalLanguage.SelectedItem.ToString)
		Settings.EnvironmentConfiguration.CheckForUpdates = Me.generalCheckForUpdates.Checked
		' The flag is cleared before SetIcon, so applying the page a second time does not set the
		' same icon again.
		If Me.iconChanged Then
			Me.iconChanged = False
			MusicBeeApplication.SetIcon(Me.newIconPath, True)
		End If
		Settings.GuiSettings.ShowSplashScreen = Me.generalShowSplashScreen.Checked
		Settings.GuiSettings.StartMinimised = Me.generalStartMinimised.Checked
		Select Case Me.generalMinimiseTo.SelectedIndex
			Case 1
				Settings.GuiSettings.MinimiseTo = ApplicationWindowType.NotificationTray
			Case 2
				Settings.GuiSettings.MinimiseTo = ApplicationWindowType.MiniPlayer
			Case 3
				Settings.GuiSettings.MinimiseTo = ApplicationWindowType.CompactPlayer
			Case Else
				Settings.GuiSettings.MinimiseTo = ApplicationWindowType.Taskbar
		End Select
		Settings.GuiSettings.AlwaysShowTrayIcon = Me.systemTrayAlwaysShow.Checked
		Select Case Me.systemTray1Click.SelectedIndex
			Case 1
				Settings.GuiSettings.TraySingleClickAction = ApplicationCommand.GeneralShowMiniPlayer
			Case 2
				Settings.GuiSettings.TraySingleClickAction = ApplicationCommand.GeneralShowTrackInfo
			Case 3
				Settings.GuiSettings.TraySingleClickAction = ApplicationCommand.PlaybackPlayPause
			Case 4
				Settings.GuiSettings.TraySingleClickAction = ApplicationCommand.GeneralSelectVolume
			Case Else
				Settings.GuiSettings.TraySingleClickAction = ApplicationCommand.GeneralShowMainPanel
		End Select
		Select Case Me.systemTray2Click.SelectedIndex
			Case 1
				Settings.GuiSettings.TrayDoubleClickAction = ApplicationCommand.GeneralShowMiniPlayer
			Case 2
				Settings.GuiSettings.TrayDoubleClickAction = ApplicationCommand.GeneralShowTrackInfo
			Case 3
				Settings.GuiSettings.TrayDoubleClickAction = ApplicationCommand.PlaybackPlayPause
			Case 4
				Settings.GuiSettings.TrayDoubleClickAction = ApplicationCommand.GeneralSelectVolume
			Case Else
				Settings.GuiSettings.TrayDoubleClickAction = ApplicationCommand.GeneralShowMainPanel
		End Select
		' The associated types are rebuilt from scratch, so an unchecked item drops out. Every
		' checked item is added in its upper-case, dot-free form.
		Settings.EnvironmentConfiguration.AssociatedFileTypes.Clear
		Dim i As Integer = 0
		Do While (i < Me.fileTypesList.ItemCount)
			If Me.fileTypesList.ItemChecked(i) Then
				Settings.EnvironmentConfiguration.AssociatedFileTypes.Add(Me.fileTypesList(i).ToString)
			End If
			i = (i + 1)
		Loop
		Settings.EnvironmentConfiguration.EnableShellContextMenu = Me.fileTypesShellContextMenus.Checked
		' Associations are re-registered only after a checkbox or list change that passed the
		' admin check. Any failure is reported as a missing-permission message and is not
		' rethrown.
		If Me.isFileAssociatonsChanged Then
			Try
				Media.FileHelper.SetFileAssociations(Settings.EnvironmentConfiguration.EnableShellContextMenu)
			Catch ex As Exception
				MusicBee.Controls.ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Sys.msg.Ydnhtpntcf", "You do not have the permissions necessary to change file associations - you need to start MusicBee using Run As Administrator"))
			End Try
		End If
		Settings.GuiSettings.ConfirmationOptions.CheckDuplicatesInPlaylist = Me.confirmationsWarnDuplicatesInPlaylistCheck.Checked
		Settings.GuiSettings.ConfirmationOptions.PromptWarnMissingTags = Me.confirmationsWarnMissingTags.Checked
		Settings.GuiSettings.ConfirmationOptions.PromptPasteTags = Me.confirmationsPasteTags.Checked
		Settings.GuiSettings.ConfirmationOptions.PromptPermanentDelete = Me.confirmationPermanentDelete.Checked
		Settings.GuiSettings.ConfirmationOptions.PromptDeleteFromPlaylist = Me.confirmationsPlaylistTrackDeletion.Checked
		Settings.GuiSettings.ConfirmationOptions.DisablePermanentDeleteFromPlaylist = (Me.confirmationsPlaylistDeleteFile.Checked = False)
		Settings.GuiSettings.ConfirmationOptions.DeleteUnreferencedArtwork = Me.confirmationsDeleteArtwork.Checked
		Settings.GuiSettings.ConfirmationOptions.PromptForPictureSaveOptions = Me.confirmationsArtworkOptions.Checked
		Settings.GuiSettings.ConfirmationOptions.PromptRemoveDeadLinks = Me.confirmationsDeadLinks.Checked
	End Sub
	
#End Region
	
#Region "Configuration Options"
	
	''' <summary>
	''' The IsHandleCreated guard ignores the selection made in the constructor. Only user changes
	''' mark the page dirty, update the warning and call RestartHandler.
	''' </summary>
	Private Sub generalLanguage_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
		If Me.IsHandleCreated Then
			Me.IsDirty = True
			Me.appRestartWarning.Visible = (Me.generalLanguage.SelectedIndex <> Me.initialLangIndex)
			Me.RestartHandler.Invoke()
		End If
	End Sub
	
	Private Sub generalIconButton_Click(ByVal sender As Object, ByVal e As EventArgs)
		' The chosen file is not applied here: it is previewed, and its path is kept for
		' UpdateConfiguration.
		Using dialog As New OpenFileDialog
			dialog.Title = Localisation.GetTranslation("Sys.msg.MuApIc", "MusicBee Application Icon")
			dialog.Filter = "Icons (*.icon)|*.ico"
			dialog.DefaultExt = ".ico"
			dialog.FilterIndex = 0
			dialog.Multiselect = False
			dialog.InitialDirectory = CStr(FolderLocation.BuildPath(Settings.EnvironmentSettings.StartupPath, "Skins"))
			If (dialog.ShowDialog(Me.parentDialog) = DialogResult.OK) Then
				Dim newImage As Image
				' The icon is loaded at 32x32 and copied to a bitmap, so the Icon and its file
				' handle can be released when the Using block ends.
				Using appIcon As New Icon(dialog.FileName, New Size(32, 32))
					newImage = appIcon.ToBitmap
				End Using
				Me.iconChanged = True
				' The previous preview image is disposed before it is replaced, so its resources
				' are not left to the garbage collector.
				If Me.generalIcon.Image IsNot Nothing Then
					Me.generalIcon.Image.Dispose
				End If
				Me.generalIcon.Image = newImage
				Me.newIconPath = CType(dialog.FileName, Url)
				' Also tells the owning dialog that the icon changed, apart from this page's own
				' iconChanged flag.
				Me.parentDialog.IsIconChanged = True
			End If
		End Using
	End Sub
	
	Private Sub control_CheckChanged(ByVal sender As Object, ByVal e As EventArgs)
		Me.IsDirty = True
	End Sub
	
	Private Sub systemTrayClick_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
		Me.IsDirty = True
	End Sub
	
	''' <summary>
	''' This is the gate for every file-association change. For a non-administrator it shows the
	''' permissions message before returning False, so callers only need to undo or skip their
	''' change.
	''' </summary>
	Private Function VerifyUserIsAdmin() As Boolean
		If Win32.IsUserAnAdmin Then
			Return True
		End If
		MusicBee.Controls.ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Sys.msg.Ydnhtpntcf", "You do not have the permissions necessary to change file associations - you need to start MusicBee using Run As Administrator"))
		Return False
	End Function
	
	''' <summary>
	''' When the admin check fails, the checkbox is flipped back to cancel the toggle, and nothing
	''' is marked dirty. In both cases the list's enabled state then follows the checkbox's final
	''' value.
	''' </summary>
	Private Sub fileTypesShellContextMenus_Click(ByVal sender As Object, ByVal e As EventArgs)
		If Me.VerifyUserIsAdmin Then
			Me.IsDirty = True
			Me.isFileAssociatonsChanged = True
		Else
			Me.fileTypesShellContextMenus.Checked = Not Me.fileTypesShellContextMenus.Checked
		End If
		Me.fileTypesList.Enabled = Me.fileTypesShellContextMenus.Checked
	End Sub
	
	''' <summary>
	''' Checks every item after one admin check, then repaints the list and its child controls.
	''' </summary>
	Private Sub fileTypesSelectAllButton_Click(ByVal sender As Object, ByVal e As EventArgs)
		If Me.VerifyUserIsAdmin Then
			Me.isFileAssociatonsChanged = True
			Me.IsDirty = True
			Dim i As Integer = 0
			Do While (i < Me.fileTypesList.ItemCount)
				Me.fileTypesList.ItemChecked(i) = True
				i = (i + 1)
			Loop
			Me.fileTypesList.Invalidate(True)
		End If
	End Sub
	
	''' <summary>
	''' Clears every item after one admin check, so UpdateConfiguration will remove all associated
	''' types.
	''' </summary>
	Private Sub fileTypesSelectNoneButton_Click(ByVal sender As Object, ByVal e As EventArgs)
		If Me.VerifyUserIsAdmin Then
			Me.isFileAssociatonsChanged = True
			Me.IsDirty = True
			Dim i As Integer = 0
			Do While (i < Me.fileTypesList.ItemCount)
				Me.fileTypesList.ItemChecked(i) = False
				i = (i + 1)
			Loop
			Me.fileTypesList.Invalidate(True)
		End If
	End Sub
	
	''' <summary>
	''' Items checked from saved settings in the constructor are set before the handle exists. They
	''' skip this admin prompt and do not mark the page dirty.
	''' </summary>
	Private Sub fileTypesList_ItemCheck(ByVal sender As Object, ByVal e As ItemCheckEventArgs)
		If Me.IsHandleCreated Then
			If (Me.VerifyUserIsAdmin = False) Then
				' Restoring the current value cancels the user's check change.
				e.NewValue = e.CurrentValue
			Else
				Me.IsDirty = True
				Me.isFileAssociatonsChanged = True
			End If
		End If
	End Sub
	
	Private Sub confirmations_Click(ByVal sender As Object, ByVal e As EventArgs)
		Me.IsDirty = True
	End Sub
	
	Private Sub confirmationsPlaylistTrackDeletion_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
		Me.IsDirty = True
		' The delete-file option applies only when the track deletion prompt is on. Turning the
		' prompt off disables the option and unchecks it, so DisablePermanentDeleteFromPlaylist is
		' saved as True.
		Me.confirmationsPlaylistDeleteFile.Enabled = Me.confirmationsPlaylistTrackDeletion.Checked
		If (Me.confirmationsPlaylistTrackDeletion.Checked = False) Then
			Me.confirmationsPlaylistDeleteFile.Checked = False
		End If
	End Sub
	
#End Region
	
End Class
