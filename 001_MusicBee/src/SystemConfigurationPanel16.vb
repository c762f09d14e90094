' Builds and runs the settings page for the player's plugins: the built-in Last.fm and CD Art
' Display entries, the MiniLyrics helper options and one row for each plugin that PluginManager
' reports. The constructor reads settings into controls, lays out each row and then calls
' PopulatePluginList. Edits made on the page stay in controls and fields until UpdateConfiguration
' writes them back. The CD Art Display toggle is the exception, because its click handler writes
' the setting at once. Collapsing or expanding an entry changes its height, so every sibling with
' a higher TabIndex is moved by the same amount. PopulatePluginList and the plugin click handlers
' rely on a fixed order of children inside each plugin row.
Option Strict On
Option Explicit On

Partial Class SystemConfigurationPanel16
	Inherits Controls.SettingsPanel

	Private ReadOnly parentDialog As SystemConfigurationDialog
	Private isLoadCompleted As Boolean = False
	''' <summary>
	''' Working copy of the scrobbling exclusion folders. The folder picker replaces it with a new
	''' list rather than editing it, so the settings' own list stays unchanged until
	''' UpdateConfiguration assigns this one back.
	''' </summary>
	Private lastFmExcludeList As List(Of FolderLocation)
	''' <summary>
	''' Index 0 is the Last.fm Enable/Disable button and index 1 is the CD Art Display one. The
	''' uninstall array below uses the same indices.
	''' </summary>
	Private nativePluginEnableButton(1) As Controls.Button
	Private nativePluginUninstallButton(1) As Controls.Button
	''' <summary>
	''' Snapshot of the CD Art Display enabled setting taken when the page opens.
	''' UpdateConfiguration compares against it to see whether the display was switched on during
	''' this session.
	''' </summary>
	Private cdArtDisplayEnabled As Boolean
	Private customSurface As ColorElement
	''' <summary>
	''' Suffix added to an entry's header when it is off, for example "  last.fm (disabled) ".
	''' </summary>
	Private ReadOnly disabledText As String = "(" & Localisation.GetTranslation("Sys.msg.disabled", "disabled") & ") "
	Private buttonWidth As Int32 = Display.GetFontScaledWidth(63)
	''' <summary>
	''' Left offset of the Enable button from a row's right edge: two button widths plus a scaled 6
	''' px gap. With a width of 70 and a gap of 6, Enable spans Width-146 to Width-76 and Uninstall
	''' starts at Width-71, which leaves 5 px between them.
	''' </summary>
	Private secondButtonOffset As Int32 = buttonWidth * 2 + Display.DpiScaledPx(6)

	Public Sub New(ByVal parent As SystemConfigurationDialog)
		Me.parentDialog = parent
		' This call is required by the Windows Form Designer.
		Me.InitializeComponent()
		' Captions are translated before the add button is measured below, so its width fits the
		' translated text.
		Localisation.SetTranslatedValues("Sys", MyBase.Controls)
		ScaleToFont()
		addPluginButton.Font = Fonts.Small
		Dim addButtonWidth As Int32 = buttonWidth
		' The add button is at least buttonWidth wide and grows to the measured caption plus 8
		' scaled px. It is right-aligned 1 px inside the CD Art Display panel's right edge.
		Dim measuredWidth As Int32 = System.Windows.Forms.TextRenderer.MeasureText(addPluginButton.Text, Fonts.Small).Width + Display.DpiScaledPx(8)
		If measuredWidth > addButtonWidth Then addButtonWidth = measuredWidth
		addPluginButton.Bounds = New Rectangle(cdArtDisplayPanel.Right - addButtonWidth - 1, addPluginButton.Top, addButtonWidth, MusicBee.Controls.Button.DefaultSmallHeight)
		AddHandler addPluginButton.Click, AddressOf addPluginButton_Click
		cdArtDisplayHeader.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
		lastFmHeader.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
		lastFmRadioStationsMessage.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
		customSurface = Settings.CurrentTheme.Colors.InputPanel.Default
		customSurface.ForeColor = Settings.CurrentTheme.Colors.Controls.InputControl.Disabled.ForeColor

		' last.fm
		nativePluginEnableButton(0) = New Controls.Button
		' Enable sits left of Uninstall on the same row as the info label, 1 px above it.
		nativePluginEnableButton(0).Bounds = New Rectangle(lastFmPanel.Width - secondButtonOffset, lastFmInfo.Top - 1, buttonWidth, MusicBee.Controls.Button.DefaultSmallHeight)
		nativePluginUninstallButton(0) = New Controls.Button
		nativePluginUninstallButton(0).Bounds = New Rectangle(lastFmPanel.Width - buttonWidth - 1, lastFmInfo.Top - 1, buttonWidth, MusicBee.Controls.Button.DefaultSmallHeight)
		nativePluginUninstallButton(0).Text = Localisation.GetTranslation("Sys.btn.Uninstall", "Uninstall")
		lastFmPanel.Controls.AddRange(New Windows.Forms.Control() {nativePluginEnableButton(0), nativePluginUninstallButton(0)})
		' Tag holds the full expanded height. SetLastFmControls may collapse the panel and later
		' restores this value from Tag.
		lastFmPanel.Tag = lastFmPanel.Height
		SetLastFmControls()
		AddHandler nativePluginEnableButton(0).Click, AddressOf lastFmEnableButton_Click
		AddHandler nativePluginUninstallButton(0).Click, AddressOf lastFmUninstallButton_Click
		' The checkbox shows the inverse of the ExcludeDevices setting.
		lastFmScrobbleDevice.Checked = Not Settings.PlayerSettings.Scrobbling.ExcludeDevices
		lastFmExcludeFolders.EnableSelectorButton(AddressOf lastFmExcludeFoldersButton_Click)
		lastFmExcludePodcasts.Checked = Settings.PlayerSettings.Scrobbling.ExcludePodcasts
		lastFmExcludeList = Settings.PlayerSettings.Scrobbling.ExcludeFolders
		SetLastFmExcludeFoldersText(lastFmExcludeList)
		lastFmSyncPlayCount.Checked = Settings.ServicesConfiguration.LastFm.SyncPlayCount
		lastFmSyncLovedTracks.Checked = Settings.ServicesConfiguration.LastFm.SyncLovedTracks

		' cd art display
		cdArtDisplayEnabled = Settings.ServicesConfiguration.CdArtDisplay.Enabled
		nativePluginEnableButton(1) = New Controls.Button
		nativePluginEnableButton(1).Bounds = New Rectangle(cdArtDisplayPanel.Width - secondButtonOffset, cdArtDisplayInfo.Top - 1, buttonWidth, MusicBee.Controls.Button.DefaultSmallHeight)
		nativePluginUninstallButton(1) = New Controls.Button
		nativePluginUninstallButton(1).Bounds = New Rectangle(cdArtDisplayPanel.Width - buttonWidth - 1, cdArtDisplayInfo.Top - 1, buttonWidth, MusicBee.Controls.Button.DefaultSmallHeight)
		nativePluginUninstallButton(1).Text = Localisation.GetTranslation("Sys.btn.Uninstall", "Uninstall")
		cdArtDisplayPanel.Controls.AddRange(New Windows.Forms.Control() {nativePluginEnableButton(1), nativePluginUninstallButton(1)})
		' The expanded height is saved for the same reason as for the Last.fm panel.
		cdArtDisplayPanel.Tag = cdArtDisplayPanel.Height
		SetCdArtDisplayControls()
		AddHandler pluginsPanel.MouseWheel, AddressOf pluginsPanel_MouseWheel
		AddHandler nativePluginEnableButton(1).Click, AddressOf cdArtEnableButton_Click
		AddHandler nativePluginUninstallButton(1).Click, AddressOf cdArtUninstallButton_Click
		' Marks the page dirty so the launch-on-startup choice counts as a change.
		AddHandler cdArtDisplayLaunch.Click, AddressOf control_CheckChanged
		cdArtDisplayLaunch.Checked = Settings.ServicesConfiguration.CdArtDisplay.LaunchOnStartup

		' Both built-in rows get the small font before Initialise is called.
		For i As Int32 = 0 To 1
			nativePluginEnableButton(i).Font = Fonts.Small
			nativePluginUninstallButton(i).Font = Fonts.Small
			nativePluginEnableButton(i).Initialise()
			nativePluginUninstallButton(i).Initialise()
			nativePluginEnableButton(i).BringToFront()
		Next

		If MiniLyricsHelperPlugin.Available Then
			' The panel is scaled to the font, and its scaled height goes into Tag.
			' PopulatePluginList uses that Tag as the helper plugin's SettingsPanelHeight.
			miniLyricsPanel.Size = New System.Drawing.Size(Display.GetFontScaledWidth(miniLyricsPanel.Width), Display.GetFontScaledHeight(miniLyricsPanel.Height))
			miniLyricsPanel.Tag = miniLyricsPanel.Size.Height
			MusicBee.Controls.Panel.ScaleControlsToFont(miniLyricsPanel.Controls)
			miniLyricsSearchPath.EnableSelectorButton(AddressOf miniLyricsSearchPath_Click)
			miniLyricsSearchPath.Text = CStr(Settings.ServicesConfiguration.MiniLyrics.SearchPath)
			miniLyricsRetrieveEmbeded.Checked = Settings.ServicesConfiguration.MiniLyrics.SearchEmbedded
			miniLyricsRetrieveDownloaded.Checked = Settings.ServicesConfiguration.MiniLyrics.SearchDownloaded
			AddHandler miniLyricsRetrieveEmbeded.CheckedChanged, AddressOf control_CheckChanged
			AddHandler miniLyricsRetrieveDownloaded.CheckedChanged, AddressOf miniLyricsRetrieveDownloaded_CheckedChanged
			AddHandler miniLyricsNamedAsTitle.CheckedChanged, AddressOf miniLyricsNamedAsTitle_CheckedChanged
			miniLyricsSearchPath.Text = CStr(Settings.ServicesConfiguration.MiniLyrics.SearchPath)
			' An empty search path means the "named as filename" option. Any other path means
			' "named as title", and the text box shows that path.
			miniLyricsNamedAsFilename.Checked = Settings.ServicesConfiguration.MiniLyrics.SearchPath.IsEmpty
			miniLyricsNamedAsTitle.Checked = Not Settings.ServicesConfiguration.MiniLyrics.SearchPath.IsEmpty
			miniLyricsNamedAsTitle.ToolTipText = Localisation.GetTranslation("Sys.msg.tlfntbnats", "the lyrics file needs to be named as the song title in the mini-lyrics preferences")
			' Sets the initial enabled state of the dependent controls, because the handlers above
			' only run on later changes.
			SetMiniLyricsControlsEnabled()
		End If
		PopulatePluginList()
		' The scroll extent is the bottom of the last child in pluginsPanel, which after
		' population is the last plugin row added.
		pluginsPanel.AutoScrollHeight = pluginsPanel.Controls.Item(pluginsPanel.Controls.Count - 1).Bottom
		isLoadCompleted = True
	End Sub

	Public Overrides Sub UpdateConfiguration()
		Settings.PlayerSettings.Scrobbling.ExcludeDevices = Not lastFmScrobbleDevice.Checked
		Settings.PlayerSettings.Scrobbling.ExcludePodcasts = lastFmExcludePodcasts.Checked
		Settings.PlayerSettings.Scrobbling.ExcludeFolders = lastFmExcludeList
		' The play-count setting is only touched when the checkbox differs from it. The sync
		' command runs only when the option is newly switched on and no play-count cache exists
		' yet.
		If lastFmSyncPlayCount.Checked <> Settings.ServicesConfiguration.LastFm.SyncPlayCount Then
			Settings.ServicesConfiguration.LastFm.SyncPlayCount = lastFmSyncPlayCount.Checked
			If Settings.ServicesConfiguration.LastFm.SyncPlayCount AndAlso Not Media.PlayCountHelper.CacheExists() Then
				MusicBeeApplication.Commands.Invoke(ApplicationCommand.ToolsSyncPlayCountLastFm, False, Nothing)
			End If
		End If
		Settings.ServicesConfiguration.LastFm.SyncLovedTracks = lastFmSyncLovedTracks.Checked
		Settings.ServicesConfiguration.CdArtDisplay.LaunchOnStartup = cdArtDisplayLaunch.Checked
		' CD Art Display is started here only if it is enabled now, was disabled when the page
		' opened, and is set to launch on startup.
		If Settings.ServicesConfiguration.CdArtDisplay.Enabled AndAlso Not cdArtDisplayEnabled AndAlso Settings.ServicesConfiguration.CdArtDisplay.LaunchOnStartup Then
			CdArtDisplay.Initialise(False)
		End If
		Settings.ServicesConfiguration.MiniLyrics.SearchEmbedded = miniLyricsRetrieveEmbeded.Checked
		Settings.ServicesConfiguration.MiniLyrics.SearchDownloaded = miniLyricsRetrieveDownloaded.Checked
		' Choosing "named as filename" stores an empty path. That is the same empty-path test the
		' constructor uses to pick the option.
		Settings.ServicesConfiguration.MiniLyrics.SearchPath = CType(If(miniLyricsNamedAsFilename.Checked, "", miniLyricsSearchPath.Text), FolderLocation)

		' Call the plugins to allow them to save their settings
		For Each activePlugin As Plugin In PluginManager.ActivePlugins
			activePlugin.SaveSettings()
		Next
	End Sub

	Private Sub addPluginButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
		Using dialog As New OpenFileDialog()
			dialog.Title = Localisation.GetTranslation("Sys.msg.AddDoPlg", "Select a plugin .DLL or .ZIP file that you have downloaded...")
			' Only files named mb_*.dll or any .zip can be picked.
			dialog.Filter = "Plugins (mb_*.dll,*.zip)|mb_*.dll;*.zip"
			dialog.Multiselect = False
			dialog.InitialDirectory = CStr(FolderLocation.BuildPath(FolderLocation.GetSpecialFolder(Environment.SpecialFolder.UserProfile), "Downloads"))
			' Any result other than Cancel goes ahead and installs the file.
			If dialog.ShowDialog(Me) <> Windows.Forms.DialogResult.Cancel Then
				' The chosen file is copied into the "Plugins" customisation folder with ".dll" as
				' the extension argument. An empty Url result ends the handler without changes.
				Dim pluginUrl As Url = Media.FileHelper.CopyFilesToCustomisationFolder("Plugins", CType(dialog.FileName, Url), New String() {".dll"})
				If Not pluginUrl.IsEmpty Then
					' Enable returns Nothing when the plugin cannot be loaded. In that case the
					' list is left as it was.
					If PluginManager.Enable(pluginUrl) IsNot Nothing Then
						' Scrolling back to the top before rebuilding makes the new rows'
						' positions count from the top of the content.
						pluginsPanel.VerticalScrollPosition = 0
						PopulatePluginList()
						' The scroll position is added to the last child's Bottom, so the scroll
						' extent is measured from the top of the content rather than from the
						' current view. Every later handler that changes a row's height repeats
						' this.
						pluginsPanel.AutoScrollHeight = pluginsPanel.VerticalScrollPosition + pluginsPanel.Controls.Item(pluginsPanel.Controls.Count - 1).Bottom
					End If
				End If
			End If
		End Using
	End Sub

	Private Sub SetLastFmControls()
		' The offset starts as the negative of the old height and gains the new height below,
		' leaving the change in height. For example, 120 collapsed to 40 gives -120 + 40 = -80, so
		' later siblings move up 80 px.
		Dim shiftOffset As Int32 = -lastFmPanel.Height
		lastFmHeader.Text = "  last.fm "
		' Last.fm counts as enabled only when scrobbling is on and a username is set.
		If Settings.PlayerSettings.Scrobbling.ScrobbleEnabled AndAlso Not String.IsNullOrEmpty(Media.WebServices.LastFm.Username) Then
			lastFmHeader.Font = Fonts.Bold
			nativePluginEnableButton(0).Text = Localisation.GetTranslation("Sys.btn.Disable", "Disable")
			lastFmInfo.Enabled = True
			lastFmPanel.Height = CInt(lastFmPanel.Tag)
		Else
			' The current height is stored before collapsing, so a later enable can restore it
			' from Tag.
			lastFmPanel.Tag = lastFmPanel.Height
			' The collapsed panel ends just above the scrobble-device checkbox, which hides every
			' option from there down.
			lastFmPanel.Height = lastFmScrobbleDevice.Top - 1
			lastFmHeader.Font = Fonts.Default
			lastFmHeader.Text &= disabledText
			nativePluginEnableButton(0).Text = Localisation.GetTranslation("Sys.btn.Enable", "Enable")
			lastFmInfo.Enabled = False
		End If
		If shiftOffset <> 0 Then
			shiftOffset += lastFmPanel.Height
			For i As Int32 = 0 To pluginsPanel.Controls.Count - 1
				' Siblings with a higher TabIndex than the Last.fm panel are treated as lying
				' below it and are moved.
				If pluginsPanel.Controls.Item(i).TabIndex > lastFmPanel.TabIndex Then
					pluginsPanel.Controls.Item(i).Top += shiftOffset
				End If
			Next
		End If
	End Sub

	Private Sub SetCdArtDisplayControls()
		Dim shiftOffset As Int32 = -cdArtDisplayPanel.Height
		cdArtDisplayHeader.Text = Localisation.GetTranslation("Sys.msg.cdardi", "  cd art display ")
		If Settings.ServicesConfiguration.CdArtDisplay.Enabled Then
			cdArtDisplayInfo.Enabled = True
			cdArtDisplayHeader.Font = Fonts.Bold
			nativePluginEnableButton(1).Text = Localisation.GetTranslation("Sys.btn.Disable", "Disable")
			cdArtDisplayPanel.Height = CInt(cdArtDisplayPanel.Tag)
		Else
			cdArtDisplayPanel.Tag = cdArtDisplayPanel.Height
			' The collapsed panel keeps the header and info row plus 6 px of margin.
			cdArtDisplayPanel.Height = cdArtDisplayInfo.Bottom + 6
			cdArtDisplayInfo.Enabled = False
			cdArtDisplayHeader.Font = Fonts.Default
			cdArtDisplayHeader.Text &= disabledText
			nativePluginEnableButton(1).Text = Localisation.GetTranslation("Sys.btn.Enable", "Enable")
		End If
		' Uses the same delta rule as SetLastFmControls. A zero change skips the loop.
		shiftOffset = shiftOffset + cdArtDisplayPanel.Height
		If shiftOffset <> 0 Then
			For i As Int32 = 0 To pluginsPanel.Controls.Count - 1
				If pluginsPanel.Controls.Item(i).TabIndex > cdArtDisplayPanel.TabIndex Then
					pluginsPanel.Controls.Item(i).Top += shiftOffset
				End If
			Next
		End If
	End Sub

	Private Sub PopulatePluginList()
		' Layout is suspended while rows are rebuilt. The Finally block resumes it even when an
		' exception stops the rebuild.
		pluginsPanel.SuspendLayout()
		Try
			' miniLyricsPanel is put back in the collection if it is missing, and the loop below
			' spares it. It is reused across rebuilds, while the other children from index 3
			' upward are disposed. The loop runs backwards because each disposed control leaves
			' the collection and shifts later indices down.
			If Not pluginsPanel.Controls.Contains(miniLyricsPanel) Then pluginsPanel.Controls.Add(miniLyricsPanel)
			For i As Int32 = pluginsPanel.Controls.Count - 1 To 3 Step -1
				If Not pluginsPanel.Controls.Item(i) Is miniLyricsPanel Then pluginsPanel.Controls.Item(i).Dispose()
			Next

			' Each row's TabIndex also serves as its index in pluginsPanel.Controls. The loop in
			' pluginToggleEnable_Click depends on this, and it holds when the three kept children
			' and miniLyricsPanel fill indices 0 to 3.
			Dim nextTabIndex As Int32 = 4
			' The first row starts 9 px below the CD Art Display panel with the same left edge and
			' width. Its height is set for each plugin.
			Dim currentBounds As Rectangle = New Rectangle(cdArtDisplayPanel.Left, cdArtDisplayPanel.Bottom + 9, cdArtDisplayPanel.Width, 0)
			Dim tempPanel As Windows.Forms.Panel
			' Hidden unless the MiniLyrics helper plugin turns up in the list.
			miniLyricsPanel.Visible = False
			Dim plugins As New List(Of Plugin)
			plugins.AddRange(PluginManager.GetPlugins())
			For Each currentPlugin As Plugin In plugins
				' Every row starts at five font heights. Rows that host a settings panel grow
				' below.
				currentBounds.Height = Display.DefaultFontHeight * 5
				Dim pluginSurface As New Controls.Panel
				pluginSurface.SuspendLayout()
				pluginSurface.Bounds = currentBounds
				pluginSurface.ShowBorders = False
				pluginSurface.TabIndex = nextTabIndex
				pluginSurface.Font = Fonts.Default
				Dim pluginHeader As New Controls.Label
				pluginHeader.Location = New Point(cdArtDisplayHeader.Left, cdArtDisplayHeader.Top)
				' The plugin name is lower-cased when the localisation allows it, and disabled
				' plugins get the disabled suffix.
				pluginHeader.Text = "  " & If(Localisation.AllowLowerCase, currentPlugin.Name.ToLower, currentPlugin.Name) & If(currentPlugin.Enabled, " ", " " & disabledText)
				pluginHeader.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
				pluginHeader.Initialise()
				Dim pluginLine As New Controls.Line
				pluginLine.Bounds = New Rectangle(0, cdArtDisplayLine.Top, cdArtDisplayLine.Width, 1)
				pluginLine.Initialise()
				Dim pluginInfo As New Controls.Label
				pluginInfo.AutoSize = False
				' The description is one line high and leaves room for both buttons plus 6 px.
				' Longer text is cut with an ellipsis.
				pluginInfo.Bounds = New Rectangle(cdArtDisplayInfo.Left, pluginHeader.Bottom + 8, cdArtDisplayPanel.Width - cdArtDisplayInfo.Left - secondButtonOffset - 6, Display.DefaultFontHeight)
				pluginInfo.Text = currentPlugin.Description
				pluginInfo.TextTrimStyle = TextTrimStyle.EndEllipsis
				pluginInfo.Initialise()
				Dim pluginToggleEnable As New Controls.Button
				' The buttons sit 1 px above the description, or 2 px when the theme uses native
				' buttons.
				pluginToggleEnable.Bounds = New Rectangle(pluginSurface.Width - secondButtonOffset, pluginInfo.Top - If(Settings.CurrentTheme.Settings.UseNativeButtons, 2, 1), buttonWidth, MusicBee.Controls.Button.DefaultSmallHeight)
				Dim pluginUninstall As New Controls.Button
				pluginUninstall.Bounds = New Rectangle(pluginSurface.Width - buttonWidth - 1, pluginInfo.Top - If(Settings.CurrentTheme.Settings.UseNativeButtons, 2, 1), buttonWidth, MusicBee.Controls.Button.DefaultSmallHeight)
				pluginUninstall.Text = Localisation.GetTranslation("Sys.btn.Uninstall", "Uninstall")
				If currentPlugin.Enabled Then
					pluginHeader.Font = Fonts.Bold
					pluginToggleEnable.Text = Localisation.GetTranslation("Sys.btn.Disable", "Disable")
					pluginInfo.Enabled = True
				Else
					pluginHeader.Font = Fonts.Default
					pluginToggleEnable.Text = Localisation.GetTranslation("Sys.btn.Enable", "Enable")
					pluginInfo.Enabled = False
				End If
				pluginSurface.Controls.AddRange(New Windows.Forms.Control() {pluginHeader, pluginLine, pluginToggleEnable, pluginInfo, pluginUninstall})
				pluginUninstall.Initialise()
				' A plugin that reports no settings height gets a Configure button. Any other
				' plugin gets a host panel inside the row.
				If currentPlugin.SettingsPanelHeight = 0 Then
					tempPanel = Nothing
					Dim pluginConfigure As New Controls.Button
					pluginConfigure.Bounds = New Rectangle(cdArtDisplayLaunch.Left, pluginInfo.Bottom + 7, buttonWidth + Display.DpiScaledPx(10), MusicBee.Controls.Button.DefaultSmallHeight)
					pluginConfigure.Text = Localisation.GetTranslation("Sys.btn.Configure", "Configure")
					pluginConfigure.Font = Fonts.Small
					pluginConfigure.Enabled = currentPlugin.Enabled
					pluginConfigure.Tag = currentPlugin
					pluginSurface.Controls.Add(pluginConfigure)
					pluginConfigure.Initialise()
					AddHandler pluginConfigure.Click, AddressOf pluginConfigure_Click
				Else
					' The MiniLyrics helper reuses the designer-built miniLyricsPanel. Its
					' SettingsPanelHeight is overwritten with that panel's scaled height from Tag.
					If String.Compare(currentPlugin.Url.Filename, "mb_MiniLyricsHelper.dll", StringComparison.OrdinalIgnoreCase) = 0 Then
						tempPanel = miniLyricsPanel
						miniLyricsPanel.Visible = True
						currentPlugin.SettingsPanelHeight = CInt(miniLyricsPanel.Tag)
						' A disabled plugin's host panel gets height 0, so enabling it later can
						' expand the panel to SettingsPanelHeight.
						tempPanel.Bounds = New Rectangle(pluginInfo.Left, pluginInfo.Bottom + 7, miniLyricsPanel.Width, If(currentPlugin.Enabled, currentPlugin.SettingsPanelHeight, 0))
					Else
						tempPanel = New Windows.Forms.Panel
						' A third-party plugin gets an empty, borderless host panel that fills the
						' row width to the right of the info label's left edge.
						tempPanel.Bounds = New Rectangle(pluginInfo.Left, pluginInfo.Bottom + 7, currentBounds.Width - pluginInfo.Left, If(currentPlugin.Enabled, currentPlugin.SettingsPanelHeight, 0))
						tempPanel.Font = Fonts.Default
						tempPanel.BorderStyle = Windows.Forms.BorderStyle.None
					End If
					pluginSurface.Controls.Add(tempPanel)
					' The row grows by the host height minus one small button height plus 5. For
					' example, a 100 px host with a 23 px button height adds 82 px.
					pluginSurface.Height += tempPanel.Height - MusicBee.Controls.Button.DefaultSmallHeight + 5
					' The grown height is copied back so the next row is placed below this one.
					currentBounds.Height = pluginSurface.Height
				End If
				pluginToggleEnable.Font = Fonts.Small
				pluginToggleEnable.Initialise()
				pluginToggleEnable.Tag = currentPlugin
				pluginUninstall.Font = Fonts.Small
				pluginUninstall.Initialise()
				pluginUninstall.Tag = currentPlugin
				pluginsPanel.Controls.Add(pluginSurface)
				pluginSurface.ResumeLayout()
				' Only enabled plugins that own a host panel are given its window handle to build
				' their settings into. An exception from a plugin is reported, and the remaining
				' rows are still built.
				If tempPanel IsNot Nothing AndAlso currentPlugin.Enabled Then
					Try
						currentPlugin.Configure(tempPanel.Handle)
					Catch ex As Exception
						ErrorHandler.ReportError(ex, Nothing)
					End Try
				End If
				AddHandler pluginToggleEnable.Click, AddressOf pluginToggleEnable_Click
				AddHandler pluginUninstall.Click, AddressOf uninstallButton_Click
				nextTabIndex += 1
				' The next row starts 1 px below this one.
				currentBounds.Y += currentBounds.Height + 1
			Next
		Catch ex As Exception
			ErrorHandler.ReportError(ex, Nothing)
		Finally
			pluginsPanel.ResumeLayout()
		End Try
	End Sub

	Private Sub lastFmEnableButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
		' The scrobble status is toggled first, because SetLastFmControls reads it back to decide
		' whether to expand or collapse.
		Media.PlayManager.Scrobbling.ToggleScrobbleStatus(True)
		SetLastFmControls()
		pluginsPanel.AutoScrollHeight = pluginsPanel.VerticalScrollPosition + pluginsPanel.Controls.Item(pluginsPanel.Controls.Count - 1).Bottom
	End Sub

	Private Sub lastFmUninstallButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
		MusicBee.Controls.ConfirmationDialog.ShowInformation(String.Format(Localisation.GetTranslation("Sys.msg.LianptMacb", "{0} is a native plugin to MusicBee and cannot be uninstalled"), "Last.fm"))
	End Sub

	''' <summary>
	''' Folders are joined with "; ", and an empty list leaves the text empty. The tooltip repeats
	''' the full text.
	''' </summary>
	Private Sub SetLastFmExcludeFoldersText(ByVal folders As List(Of FolderLocation))
		lastFmExcludeFolders.Text = ""
		For Each f As FolderLocation In folders
			If lastFmExcludeFolders.Text.Length = 0 Then
				lastFmExcludeFolders.Text = f.ToString
			Else
				lastFmExcludeFolders.Text &= "; " & f.ToString
			End If
		Next
		lastFmExcludeFolders.ToolTipText = lastFmExcludeFolders.Text
	End Sub

	Private Sub lastFmExcludeFoldersButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
		Using selector As New FolderSelector(Me.ParentForm, New Point(MusicBeeApplication.DefaultWindowLocation.X + 10, MusicBeeApplication.DefaultWindowLocation.Y + 30), Localisation.GetTranslation("Sys.msg.ScEx", "Scrobbling Exclusion"), Localisation.GetTranslation("Sys.msg.Stftefs", "Select the folders to exclude from scrobbling"))
			' The picker works on a copy, so a cancelled dialog leaves lastFmExcludeList
			' untouched.
			Dim excludeList As List(Of FolderLocation) = New List(Of FolderLocation)(lastFmExcludeList)
			Dim folderCollection As New FolderLocationCollection(excludeList)
			selector.Load(folderCollection, Media.DriveCategories.All)
			If selector.ShowDialog <> Windows.Forms.DialogResult.OK Then Return
			MyBase.IsDirty = True
			' A new list is built from the picker's collection. The page is marked dirty only
			' after the user confirms with OK.
			lastFmExcludeList = New List(Of FolderLocation)
			For Each folder As FolderLocation In folderCollection
				lastFmExcludeList.Add(folder)
			Next
			SetLastFmExcludeFoldersText(lastFmExcludeList)
		End Using
	End Sub

	Private Sub pluginsPanel_MouseWheel(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs)
		' Each wheel event scrolls by one font height, whatever the size of the delta.
		If e.Delta > 0 Then
			pluginsPanel.VerticalScrollPosition -= Display.DefaultFontHeight
		Else
			pluginsPanel.VerticalScrollPosition += Display.DefaultFontHeight
		End If
	End Sub

	Private Sub cdArtEnableButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
		' Unlike the other options, this writes the setting at once. UpdateConfiguration later
		' compares it with the snapshot taken when the page opened.
		Settings.ServicesConfiguration.CdArtDisplay.Enabled = Not Settings.ServicesConfiguration.CdArtDisplay.Enabled
		SetCdArtDisplayControls()
		pluginsPanel.AutoScrollHeight = pluginsPanel.VerticalScrollPosition + pluginsPanel.Controls.Item(pluginsPanel.Controls.Count - 1).Bottom
	End Sub

	Private Sub control_CheckChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
		MyBase.IsDirty = True
	End Sub

	Private Sub cdArtUninstallButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
		MusicBee.Controls.ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Sys.msg.CADianptMa", "CD Art Display is a native plugin to MusicBee and cannot be uninstalled"))
	End Sub

	Private Sub miniLyricsRetrieveDownloaded_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
		MyBase.IsDirty = True
		SetMiniLyricsControlsEnabled()
	End Sub

	Private Sub miniLyricsNamedAsTitle_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
		MyBase.IsDirty = True
		SetMiniLyricsControlsEnabled()
	End Sub

	Private Sub SetMiniLyricsControlsEnabled()
		' The path field is editable only when downloaded lyrics are searched and the "named as
		' title" option is chosen. Its selector button follows the field.
		If miniLyricsRetrieveDownloaded.Checked Then
			miniLyricsNamedAsTitle.Enabled = True
			miniLyricsNamedAsFilename.Enabled = True
			miniLyricsSearchPath.Enabled = miniLyricsNamedAsTitle.Checked
			miniLyricsSearchPath.Selector.Enabled = miniLyricsSearchPath.Enabled
		Else
			miniLyricsNamedAsTitle.Enabled = False
			miniLyricsNamedAsFilename.Enabled = False
			miniLyricsSearchPath.Enabled = False
			miniLyricsSearchPath.Selector.Enabled = False
		End If
	End Sub

	Private Sub miniLyricsSearchPath_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
		Using fb As New FolderBrowserDialog()
			' Only OK changes the path and marks the page dirty.
			If fb.ShowDialog(Me) = DialogResult.OK Then
				MyBase.IsDirty = True
				miniLyricsSearchPath.Text = fb.SelectedPath
			End If
		End Using
	End Sub

	Private Sub pluginConfigure_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
		' The button's Tag holds its plugin. IntPtr.Zero gives the plugin no host window for its
		' settings.
		DirectCast(DirectCast(sender, Controls.Button).Tag, Plugin).Configure(IntPtr.Zero)
	End Sub

	Private Sub pluginToggleEnable_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
		Dim pluginToggleEnable As Controls.Button = DirectCast(sender, Controls.Button)
		Dim pluginSurface As Controls.Panel = DirectCast(pluginToggleEnable.Parent, Controls.Panel)
		' The header and info labels are found by their fixed child indices, as laid out in
		' PopulatePluginList.
		Dim pluginHeader As Controls.Label = DirectCast(pluginSurface.Controls(0), Controls.Label)
		Dim pluginInfo As Controls.Label = DirectCast(pluginSurface.Controls(3), Controls.Label)
		Dim selectedPlugin As Plugin = DirectCast(pluginToggleEnable.Tag, Plugin)
		If selectedPlugin.Enabled Then
			PluginManager.Disable(selectedPlugin)
			pluginToggleEnable.Text = Localisation.GetTranslation("Sys.btn.Enable", "Enable")
			pluginHeader.Font = Fonts.Default
			pluginHeader.Text = "  " & If(Localisation.AllowLowerCase, selectedPlugin.Name.ToLower, selectedPlugin.Name) & " " & disabledText
			pluginInfo.Enabled = False
			' Child 5 is either the Configure button or the settings host. When a plugin is
			' disabled, its host keeps its current height.
			pluginSurface.Controls(5).Enabled = False
		Else
			' Enable returns a new Plugin for the same file, so the Tags of the entry's buttons are
			' replaced for later clicks. If it returns Nothing, the entry keeps its disabled look.
			selectedPlugin = PluginManager.Enable(selectedPlugin.Url)
			If selectedPlugin IsNot Nothing Then
				pluginToggleEnable.Tag = selectedPlugin
				pluginSurface.Controls(4).Tag = selectedPlugin
				If TypeOf pluginSurface.Controls(5) Is Controls.Button Then pluginSurface.Controls(5).Tag = selectedPlugin
				pluginToggleEnable.Text = Localisation.GetTranslation("Sys.btn.Disable", "Disable")
				pluginHeader.Font = Fonts.Bold
				pluginHeader.Text = "  " & If(Localisation.AllowLowerCase, selectedPlugin.Name.ToLower, selectedPlugin.Name) & " "
				pluginInfo.Enabled = True
				With pluginSurface.Controls(5)
					.Enabled = True
					' Only a host panel that was created collapsed is expanded. The row and every
					' later sibling are moved down by SettingsPanelHeight before the plugin fills
					' the host through its handle.
					If TypeOf pluginSurface.Controls(5) Is Windows.Forms.Panel AndAlso .Height = 0 Then
						.Height = selectedPlugin.SettingsPanelHeight
						pluginSurface.Height += selectedPlugin.SettingsPanelHeight
						' Uses TabIndex as a collection index, so the loop starts at the sibling
						' right after this row.
						For s As Int32 = pluginSurface.TabIndex + 1 To pluginsPanel.Controls.Count - 1
							pluginsPanel.Controls.Item(s).Top += selectedPlugin.SettingsPanelHeight
						Next
						selectedPlugin.Configure(.Handle)
					End If
				End With
			End If
		End If
		pluginsPanel.AutoScrollHeight = pluginsPanel.VerticalScrollPosition + pluginsPanel.Controls.Item(pluginsPanel.Controls.Count - 1).Bottom
	End Sub

	Private Sub uninstallButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
		Dim selectedPlugin As Plugin = DirectCast(DirectCast(sender, Controls.Button).Tag, Plugin)
		' The uninstall goes ahead only if the user answers Yes.
		If MusicBee.Controls.ConfirmationDialog.ShowPrompt(MessageBoxIcon.Question, String.Format(Localisation.GetTranslation("Sys.msg.COUn{", "CONFIRMATION: Uninstall '{0}'?"), selectedPlugin.Name), MessageBoxButtons.YesNo, DialogResult.Yes) <> DialogResult.Yes Then
			Return
		End If
		' The MiniLyrics helper is disposed before its plugin is uninstalled.
		If String.Compare(selectedPlugin.Url.Filename, "mb_MiniLyricsHelper.dll", StringComparison.OrdinalIgnoreCase) = 0 Then MiniLyricsHelperPlugin.Dispose()
		PluginManager.Uninstall(selectedPlugin)
		' The list is rebuilt so the removed plugin's row disappears and later rows move up.
		PopulatePluginList()
		pluginsPanel.AutoScrollHeight = pluginsPanel.VerticalScrollPosition + pluginsPanel.Controls.Item(pluginsPanel.Controls.Count - 1).Bottom
	End Sub
End Class
