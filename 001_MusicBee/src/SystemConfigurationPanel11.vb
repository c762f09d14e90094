' Settings panel for internet options: the proxy server and its credentials, the download limit,
' the folders and file naming for downloaded music and artwork, and ten custom web links. The
' constructor builds twenty textboxes, two per link row. It then styles the headers, wires the
' change and validation handlers, and loads the current values from
' EnvironmentConfiguration.Internet. Edits set IsDirty, and the Validating handlers tidy the text
' and flag problems through errorProvider. UpdateConfiguration writes every value back and passes
' the proxy settings to Net.ConnectionManager.
Imports System.ComponentModel

Imports MusicBee.Controls
Imports MusicBee.Media
Imports MusicBee.Settings

Friend NotInheritable Class SystemConfigurationPanel11
	Inherits SettingsPanel

#Region "Constructor"

	''' <summary>
	''' InitializeComponent must run first, because every later step reads designer controls.
	''' Translation and font scaling come before the layout code, so row positions are taken from
	''' the already scaled labels.
	''' </summary>
	Public Sub New(ByVal parent As SystemConfigurationDialog)
		Me.parentDialog = parent
		Me.InitializeComponent()
		Localisation.SetTranslatedValues("Sys", Me.Controls)
		Me.ScaleToFont()

		' Rows start two DPI-scaled pixels below the name column label; the loop counter is
		' declared here as well.
		Dim customWebLinksLoc As Integer = Me.webLinksNameLabel.Bottom + Display.DpiScaledPx(2), i As Integer

		' create custom name textboxes
		For i = 0 To 9
			' Each row sits DefaultHeight - 1 below the previous one, so neighbouring boxes share
			' a border pixel. If DefaultHeight were 20, row 3 would start at customWebLinksLoc +
			' 57. The name box fills the space from the name label to the link label, less five
			' scaled pixels.
			Dim customWebLinkNameTextBox As New MusicBee.Controls.TextBox With { _
				.Bounds = New Rectangle(Me.webLinksNameLabel.Left, customWebLinksLoc + i * (MusicBee.Controls.TextBox.DefaultHeight - 1), Me.webLinksLabel.Left - Me.webLinksNameLabel.Left - Display.DpiScaledPx(5), MusicBee.Controls.TextBox.DefaultHeight), _
				.TabIndex = 200 + i * 6, _
				.Text = MusicBee.Settings.EnvironmentConfiguration.Internet.CustomWebLinkName(i) _
			}
			customWebLinkNameTextBox.Initialise()
			Me.customWebLinkName(i) = customWebLinkNameTextBox

			' create custom web link textboxes
			Dim customWebLinkTextBox As New MusicBee.Controls.TemplateBuilderTextBox()
			' Only the first link row gets a DefaultValue; the other nine have none.
			If i = 0 Then
				customWebLinkTextBox.DefaultValue = "http://google.com/?q=<Artist>"
			End If

			' The link box stretches to the right edge of the artwork naming box, so the link
			' column lines up with the download fields above it. Its TabIndex follows its row's
			' name box: row 2 uses 212 for the name and 213 for the link, with a stride of six per
			' row.
			customWebLinkTextBox.Bounds = New Rectangle(Me.webLinksLabel.Left, customWebLinksLoc + i * (MusicBee.Controls.TextBox.DefaultHeight - 1), (Me.webDownloadArtworkNaming.Right - Me.webLinksLabel.Left), MusicBee.Controls.TextBox.DefaultHeight)
			customWebLinkTextBox.TabIndex = 201 + i * 6
			customWebLinkTextBox.Text = MusicBee.Settings.EnvironmentConfiguration.Internet.CustomWebLink(i)
			customWebLinkTextBox.Initialise()

			Me.customWebLink(i) = customWebLinkTextBox
		Next i

		' The controls are added only after the loop, once both arrays are filled in all ten
		' slots.
		Me.Controls.AddRange(Me.customWebLink)
		Me.Controls.AddRange(Me.customWebLinkName)

		Me.proxyHeader.Colors.Default = CurrentTheme.Colors.Controls.MessageHighlight
		Me.webDownloadHeader.Colors.Default = CurrentTheme.Colors.Controls.MessageHighlight
		Me.webLinksHeader.Colors.Default = CurrentTheme.Colors.Controls.MessageHighlight
		Me.webLinksMessage.Colors.Default = CurrentTheme.Colors.Controls.MessageHighlight

		Me.webDownloadMusicFileNaming.IncludeTags = NamingTemplateFlags.FileNamingTags
		Me.webDownloadArtworkNaming.IncludeTags = NamingTemplateFlags.FileNamingTags

		Me.proxyHeader.Font = Fonts.Bold
		Me.webDownloadHeader.Font = Fonts.Bold
		Me.webLinksHeader.Font = Fonts.Bold

		' These handlers are attached before the stored values are loaded below, so any change
		' events raised by those assignments reach them.
		AddHandler Me.proxyEnabled.CheckedChanged, AddressOf Me.proxyEnabled_CheckedChanged
		AddHandler Me.proxyServer.Validating, AddressOf Me.proxyServer_Validating
		AddHandler Me.proxyServerPort.Validating, AddressOf Me.proxyServerPort_Validating
		AddHandler Me.proxyServer.TextChanged, AddressOf Me.proxy_TextChanged
		AddHandler Me.proxyServerPort.TextChanged, AddressOf Me.proxy_TextChanged
		AddHandler Me.webDownloadMaxDownloads.TextChanged, AddressOf Me.webDownloadMaxDownloads_TextChanged
		AddHandler Me.webDownloadMusicFolder.TextChanged, AddressOf Me.webDownloadMusicFolder_TextChanged
		AddHandler Me.webDownloadMusicFolder.Validating, AddressOf Me.webDownloadMusicFolder_Validating
		AddHandler Me.webDownloadMusicFileNaming.TextChanged, AddressOf Me.webDownloadMusicFileNaming_TextChanged
		AddHandler Me.webDownloadArtworkFolder.TextChanged, AddressOf Me.webDownloadArtworkFolder_TextChanged
		AddHandler Me.webDownloadArtworkFolder.Validating, AddressOf Me.webDownloadArtworkFolder_Validating
		AddHandler Me.webDownloadArtworkNaming.TextChanged, AddressOf Me.webDownloadArtworkFileNaming_TextChanged

		Me.errorProvider.SetIconAlignment(Me.proxyServer, ErrorIconAlignment.MiddleLeft)
		Me.webDownloadMusicFolder.EnableSelectorButton(AddressOf Me.webDownloadMusicFolderSelector_Click)
		Me.webDownloadMusicFileNaming.Initialise(NamingTemplateFlags.FileNamingTags)
		Me.webDownloadArtworkFolder.EnableSelectorButton(AddressOf Me.webDownloadArtworkFolderSelector_Click)
		Me.webDownloadArtworkNaming.Initialise(NamingTemplateFlags.FileNamingTags)

		' Places the max downloads box directly after its label, whatever width the translated
		' label text has.
		Me.webDownloadMaxDownloads.Left = Me.webDownloadMaxDownloadsLabel.Right

		Me.proxyEnabled.Checked = EnvironmentConfiguration.Internet.UseProxy
		' With no stored proxy address, the host is shown blank and the port is shown as 80.
		If (EnvironmentConfiguration.Internet.Proxy.Address Is Nothing) Then
			Me.proxyServer.Text = ""
			Me.proxyServerPort.Text = "80"
		Else
			Me.proxyServer.Text = EnvironmentConfiguration.Internet.Proxy.Address.Host
			Me.proxyServerPort.Text = EnvironmentConfiguration.Internet.Proxy.Address.Port.ToString()
		End If
		If (EnvironmentConfiguration.Internet.Proxy.Credentials Is Nothing) Then
			Me.proxyUsername.Text = ""
			Me.proxyPassword.Text = ""
		Else
			' DirectCast requires the stored credentials to be a NetworkCredential; any other
			' ICredentials type raises InvalidCastException here.
			Dim credential As System.Net.NetworkCredential = DirectCast(EnvironmentConfiguration.Internet.Proxy.Credentials, System.Net.NetworkCredential)
			Me.proxyUsername.Text = credential.UserName
			Me.proxyPassword.Text = credential.Password
		End If
		Me.webDownloadMaxDownloads.Text = EnvironmentConfiguration.Internet.MaxSimultaneousDownloads.ToString()
		' The effective folder is indexed with Library.RootFolderPath, and the result is shown as
		' text.
		Me.webDownloadMusicFolder.Text = CStr(EnvironmentConfiguration.Internet.DownloadsMusicEffectiveFolderPath(Library.RootFolderPath))
		Me.webDownloadMusicFileNaming.Text = EnvironmentConfiguration.Internet.DownloadsMusicFileNaming.ToString()
		Me.webDownloadArtworkFolder.Text = CStr(EnvironmentConfiguration.Internet.DownloadsArtworkEffectiveFolderPath(Library.RootFolderPath))
		Me.webDownloadArtworkNaming.Text = EnvironmentConfiguration.Internet.DownloadsArtworkFileNaming.ToString()
	End Sub

#End Region

#Region "Implementation"

	Public Overrides Sub UpdateConfiguration()
		EnvironmentConfiguration.Internet.UseProxy = Me.proxyEnabled.Checked
		' An empty host clears the proxy address, whatever the port box holds.
		If (Me.proxyServer.Text.Length = 0) Then
			EnvironmentConfiguration.Internet.Proxy.Address = Nothing
		Else
			' An empty port falls back to 80 and is also written back into the box.
			If (Me.proxyServerPort.Text.Length = 0) Then
				Me.proxyServerPort.Text = "80"
			End If
			EnvironmentConfiguration.Internet.Proxy.Address = New Uri("http://" & Me.proxyServer.Text & ":" & Me.proxyServerPort.Text)
		End If
		' Credentials are stored only when a username is given, so a password entered on its own
		' is dropped.
		If (Me.proxyUsername.Text.Length = 0) Then
			EnvironmentConfiguration.Internet.Proxy.Credentials = Nothing
		Else
			EnvironmentConfiguration.Internet.Proxy.Credentials = New System.Net.NetworkCredential(proxyUsername.Text, proxyPassword.Text)
		End If
		' Copies the updated proxy settings into Net.ConnectionManager, so it gets the new values.
		Net.ConnectionManager.UseProxy = EnvironmentConfiguration.Internet.UseProxy
		Net.ConnectionManager.Proxy = EnvironmentConfiguration.Internet.Proxy

		Dim maxSimultaneousDownloads As Integer
		' Text that does not parse gives 5, and zero or below gives 1. For example, "abc" gives 5,
		' "-3" gives 1 and "8" gives 8. No upper limit is applied.
		If Not Integer.TryParse(Me.webDownloadMaxDownloads.Text, maxSimultaneousDownloads) Then
			EnvironmentConfiguration.Internet.MaxSimultaneousDownloads = 5
		ElseIf (maxSimultaneousDownloads <= 0) Then
			EnvironmentConfiguration.Internet.MaxSimultaneousDownloads = 1
		Else
			EnvironmentConfiguration.Internet.MaxSimultaneousDownloads = maxSimultaneousDownloads
		End If

		' A relative path is built under the library root. A result equal to root\Downloads is
		' stored as FolderLocation.Empty, so a folder is stored explicitly only when it differs
		' from that path.
		Dim downloadsMusicFolderPath As New FolderLocation(Me.webDownloadMusicFolder.Text)
		If Not downloadsMusicFolderPath.IsPathRooted Then downloadsMusicFolderPath = FolderLocation.BuildPath(Library.RootFolderPath, Me.webDownloadMusicFolder.Text)
		If downloadsMusicFolderPath <> FolderLocation.BuildPath(Library.RootFolderPath, "Downloads") Then
			EnvironmentConfiguration.Internet.DownloadsMusicFolderPath = downloadsMusicFolderPath
		Else
			EnvironmentConfiguration.Internet.DownloadsMusicFolderPath = FolderLocation.Empty
		End If
		' namingTemplate is shared by both naming boxes, so each Parse must be followed straight
		' away by wrapping the result in a new FileNamingConvention, before the next Parse
		' overwrites it.
		Me.namingTemplate.Parse(Me.webDownloadMusicFileNaming.Text)
		EnvironmentConfiguration.Internet.DownloadsMusicFileNaming = New FileNamingConvention(Me.namingTemplate, True)

		Dim downloadsArtworkFolderPath As New FolderLocation(Me.webDownloadArtworkFolder.Text)
		If Not downloadsArtworkFolderPath.IsPathRooted Then downloadsArtworkFolderPath = FolderLocation.BuildPath(Library.RootFolderPath, Me.webDownloadArtworkFolder.Text)
		' Same rule as for music, with root\Downloads\Artwork as the path that is stored as Empty.
		If downloadsArtworkFolderPath <> FolderLocation.BuildPath(Library.RootFolderPath, "Downloads\Artwork") Then
			EnvironmentConfiguration.Internet.DownloadsArtworkFolderPath = downloadsArtworkFolderPath
		Else
			EnvironmentConfiguration.Internet.DownloadsArtworkFolderPath = FolderLocation.Empty
		End If
		Me.namingTemplate.Parse(Me.webDownloadArtworkNaming.Text)
		EnvironmentConfiguration.Internet.DownloadsArtworkFileNaming = New FileNamingConvention(Me.namingTemplate, True)

		' custom web links
		For i As Integer = 0 To 9
			' Name and link are written at the same index, so each stored name stays paired with
			' its link.
			EnvironmentConfiguration.Internet.CustomWebLinkName(i) = customWebLinkName(i).Text
			EnvironmentConfiguration.Internet.CustomWebLink(i) = customWebLink(i).Text
		Next
	End Sub

	Private Sub proxyEnabled_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
		Me.IsDirty = True
		' The four proxy fields are enabled only while the proxy checkbox is ticked; toggling it
		' always marks the panel dirty.
		If Me.proxyEnabled.Checked Then
			Me.proxyServer.Enabled = True
			Me.proxyServerPort.Enabled = True
			Me.proxyUsername.Enabled = True
			Me.proxyPassword.Enabled = True
		Else
			Me.proxyServer.Enabled = False
			Me.proxyServerPort.Enabled = False
			Me.proxyUsername.Enabled = False
			Me.proxyPassword.Enabled = False
		End If
	End Sub

	Private Sub proxyServer_Validating(ByVal sender As Object, ByVal e As CancelEventArgs)
		Me.proxyServer.Text = Me.proxyServer.Text.TrimEnd()
		Dim pos As Integer = Me.proxyServer.Text.IndexOf("://")
		If (pos <> -1) Then
			Me.proxyServer.Text = Me.proxyServer.Text.Substring(pos + 3)
		End If
		ValidateProxyServer(e)
	End Sub

	Private Sub proxyServerPort_Validating(ByVal sender As Object, ByVal e As CancelEventArgs)
		Me.proxyServerPort.Text = Me.proxyServerPort.Text.TrimEnd()
		ValidateProxyServer(e)
	End Sub

	Private Sub ValidateProxyServer(ByVal e As CancelEventArgs)
		' The error is cleared first, so a corrected value removes the old message. An empty host
		' always passes, and any error is shown on the host box even when the port box raised the
		' check.
		Me.errorProvider.SetError(Me.proxyServer, "")
		Dim proxyUri As Uri
		If (Me.proxyServer.Text.Length > 0) AndAlso Not Uri.TryCreate("http://" & Me.proxyServer.Text & ":" & Me.proxyServerPort.Text, UriKind.Absolute, proxyUri) Then
			' Setting Cancel keeps focus in the field until host and port together form a valid
			' absolute URI.
			e.Cancel = True
			Me.errorProvider.SetError(Me.proxyServer, String.Format("'{0}:{1}' is not a valid host name", Me.proxyServer.Text, Me.proxyServerPort.Text))
		End If
	End Sub

	Private Sub proxy_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs)
		Me.IsDirty = True
	End Sub

	Private Sub webDownloadMaxDownloads_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs)
		Me.IsDirty = True
	End Sub

	Private Sub webDownloadMusicFolder_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs)
		Me.IsDirty = True
	End Sub

	Private Sub webDownloadMusicFolder_Validating(ByVal sender As Object, ByVal e As CancelEventArgs)
		' Blank text is replaced with the current effective folder. A relative entry is resolved
		' under the library root before the existence check. A missing folder shows an error but
		' does not cancel, so focus can still leave the field.
		Dim musicFolder As New FolderLocation(Me.webDownloadMusicFolder.Text.TrimEnd())
		If musicFolder.IsEmpty Then
			musicFolder = EnvironmentConfiguration.Internet.DownloadsMusicEffectiveFolderPath
			Me.webDownloadMusicFolder.Text = CStr(musicFolder(Library.RootFolderPath))
		Else
			If Not musicFolder.IsPathRooted Then musicFolder = FolderLocation.BuildPath(Library.RootFolderPath, CStr(musicFolder))
		End If
		If Not StorageManager.FolderExists(musicFolder) Then
			Me.errorProvider.SetError(Me.webDownloadMusicFolder, Localisation.GetTranslation("Sys.msg.Fonofo", "Folder not found"))
		Else
			Me.errorProvider.SetError(Me.webDownloadMusicFolder, "")
		End If
	End Sub

	Private Sub webDownloadMusicFolderSelector_Click(ByVal sender As Object, ByVal e As EventArgs)
		' The browser is disposed by Using and opens at the current effective folder. Any result
		' other than Cancel is taken as a choice.
		Using musicFolderBrowser As New FolderBrowser()
			musicFolderBrowser.SelectedPath = EnvironmentConfiguration.Internet.DownloadsMusicEffectiveFolderPath
			musicFolderBrowser.Description = Localisation.GetTranslation("Sys.msg.Stffmfd", "Select the folder for music file downloads:")
			Dim res As DialogResult = musicFolderBrowser.ShowDialog(Me)
			If (res <> Windows.Forms.DialogResult.Cancel) Then
				Me.IsDirty = True
				Dim musicFolder As New FolderLocation(musicFolderBrowser.SelectedPath)
				' Focusing the box afterwards lets its Validating handler check the chosen folder
				' when focus moves away.
				Me.webDownloadMusicFolder.Text = CStr(musicFolder(Library.RootFolderPath))
				Me.webDownloadMusicFolder.Focus()
			End If
		End Using
	End Sub

	Private Sub webDownloadMusicFileNaming_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs)
		Me.IsDirty = True
	End Sub

	Private Sub webDownloadArtworkFolder_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs)
		Me.IsDirty = True
	End Sub

	Private Sub webDownloadArtworkFolder_Validating(ByVal sender As Object, ByVal e As CancelEventArgs)
		' Follows the same steps as the music folder check, applied to the artwork folder box.
		Dim artworkFolder As New FolderLocation(Me.webDownloadArtworkFolder.Text.TrimEnd())
		If artworkFolder.IsEmpty Then
			artworkFolder = EnvironmentConfiguration.Internet.DownloadsArtworkEffectiveFolderPath
			Me.webDownloadArtworkFolder.Text = CStr(artworkFolder(Library.RootFolderPath))
		Else
			If Not artworkFolder.IsPathRooted Then artworkFolder = FolderLocation.BuildPath(Library.RootFolderPath, CStr(artworkFolder))
		End If
		If Not StorageManager.FolderExists(artworkFolder) Then
			Me.errorProvider.SetError(Me.webDownloadArtworkFolder, Localisation.GetTranslation("Sys.msg.Fonofo", "Folder not found"))
		Else
			Me.errorProvider.SetError(Me.webDownloadArtworkFolder, "")
		End If
	End Sub

	Private Sub webDownloadArtworkFolderSelector_Click(ByVal sender As Object, ByVal e As EventArgs)
		Using artworkFolderBrowser As New FolderBrowser()
			' Works like the music selector, but starts at the effective artwork folder and fills
			' the artwork box.
			artworkFolderBrowser.SelectedPath = EnvironmentConfiguration.Internet.DownloadsArtworkEffectiveFolderPath
			artworkFolderBrowser.Description = Localisation.GetTranslation("Sys.msg.Stffad", "Select the folder for artwork downloads:")
			Dim res As DialogResult = artworkFolderBrowser.ShowDialog(Me)
			If (res <> Windows.Forms.DialogResult.Cancel) Then
				Me.IsDirty = True
				Dim artworkFolder As New FolderLocation(artworkFolderBrowser.SelectedPath)
				Me.webDownloadArtworkFolder.Text = CStr(artworkFolder(Library.RootFolderPath))
				Me.webDownloadArtworkFolder.Focus()
			End If
		End Using
	End Sub

	Private Sub webDownloadArtworkFileNaming_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs)
		Me.IsDirty = True
	End Sub

#End Region

#Region "Private Fields"
	Private ReadOnly parentDialog As SystemConfigurationDialog
	''' <summary>
	''' Parsed twice in UpdateConfiguration, once for each naming box.
	''' </summary>
	Private ReadOnly namingTemplate As New FileNamingConvention
	''' <summary>
	''' Both arrays hold exactly ten boxes, indexed 0 to 9 to match the ten stored link slots; the
	''' constructor fills them.
	''' </summary>
	Private ReadOnly customWebLinkName(0 To 9) As MusicBee.Controls.TextBox
	Private ReadOnly customWebLink(0 To 9) As MusicBee.Controls.TextBox
#End Region
End Class
