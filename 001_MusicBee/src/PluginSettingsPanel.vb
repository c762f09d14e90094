' Backs the plugin settings page: sections for the native last.fm, CD art and lyrics plugins, plus
' one row per loaded plugin, all stacked vertically inside pnlPlugins. Click handlers change
' settings or plugin state at once and then redo the layout. Execute copies the remaining checkbox
' and path values into the settings objects and then calls das on each active plugin. Layout
' depends on fixed child positions: sections are found by index in pnlPlugins.Controls. When a
' section changes height, every control with a higher TabIndex is shifted by the difference, and
' VerticalScrollHeight is then recomputed from the last control's Bottom.
Partial Friend NotInheritable Class PluginSettingsPanel

 ''' <summary>
 ''' Working list that ExcludeFolders_Click replaces with a new list on OK; Execute hands this list
 ''' to the last.fm settings.
 ''' </summary>
 Private excludedFolders As List(Of FolderPath)

 ''' <summary>
 ''' Indexed by section position, 0 for last.fm and 1 for CD art, matching the index passed to
 ''' UpdateSectionHeader.
 ''' </summary>
 Private ReadOnly enableButtons() As MessageButton
 Private ReadOnly uninstallButtons() As MessageButton
 ''' <summary>
 ''' Being ReadOnly, this is fixed when the panel is constructed; Execute compares the current CD
 ''' art flag against it.
 ''' </summary>
 Private ReadOnly cdArtInitiallyEnabled As Boolean
 Private themeColors As ColorScheme
 ''' <summary>
 ''' Appended to the titles of disabled sections and plugins.
 ''' </summary>
 Private ReadOnly disabledSuffix As String
 Private ReadOnly rowHeight As Integer
 Private ReadOnly rowSpacing As Integer
 ''' <summary>
 ''' Shows restartMessage on the add button when AddPlugin_Click gets no loadable file and
 ''' AppSettings2.InstallPlugins is set.
 ''' </summary>
 Private ReadOnly errorProvider As ErrorProvider
 Private ReadOnly restartMessage As String

 ''' <summary>
 ''' Copies the states that click handlers have not already applied. The device checkbox is inverted
 ''' because the setting stores an exclusion.
 ''' </summary>
 Public Overrides Sub Execute()
  AppSettings.WebLastFmSettings.ExcludeDevices = Not chkScrobbleDevices.Checked
  AppSettings.WebLastFmSettings.ExcludePodcasts = chkExcludePodcasts.Checked
  AppSettings.WebLastFmSettings.ExcludeFolders = excludedFolders

  ' Acts only on a change. Switching it on when no play count cache exists runs the last.fm play
  ' count sync command.
  If chkSyncPlayCounts.Checked <> PluginSettings.LastFmSettings.err Then
   PluginSettings.LastFmSettings.err = chkSyncPlayCounts.Checked
   If PluginSettings.LastFmSettings.err AndAlso Not LastFmSync.PlayCountCacheExists() Then
    Program.CommandRouter.ExecuteCommand(MusicBee.ApplicationCommand.ToolsSyncPlayCountLastFm, False, Nothing)
   End If
  End If
  PluginSettings.LastFmSettings.SyncLovedTracks = chkSyncLovedTracks.Checked

  PluginSettings.CdArtSettings.CdArtLaunch = chkCdArtLaunch.Checked
  ' ConnectToWindow runs only when the CdArtDisabled flag is now set and cdArtInitiallyEnabled was
  ' False when the panel was built.
  If PluginSettings.CdArtSettings.CdArtDisabled AndAlso Not cdArtInitiallyEnabled Then
   PluginBridge.ConnectToWindow()
  End If
  PluginSettings.MiniLyricsSettings.SearchEmbedded = chkSearchEmbedded.Checked
  PluginSettings.MiniLyricsSettings.SearchDownloaded = chkSearchDownloaded.Checked
  ' Stores an empty path when optDefaultPath.aoju is True, otherwise the text box value.
  PluginSettings.MiniLyricsSettings.SearchPath = CType(If(optDefaultPath.aoju, "", txtSearchPath.Text), FolderPath)

  For Each plugin As PluginHost2 In PluginManager._activePlugins
   plugin.das()
  Next
 End Sub

#Region " UI Events "

 ''' <summary>
 ''' The dialog starts in the Downloads folder under the user profile and accepts a single mb_*.dll
 ''' or .zip file.
 ''' </summary>
 Private Sub AddPlugin_Click(ByVal sender As Object, ByVal e As EventArgs)
  Using od As New OpenFileDialog
   od.Title = Localiser.GetText("Sys.msg.AddDoPlg", "Select a plugin .DLL or .ZIP file that you have downloaded...")
   od.Filter = "Plugins (mb_*.dll,*.zip)|mb_*.dll;*.zip"
   od.Multiselect = False
   od.InitialDirectory = CType(FolderPath.acpw(FolderPath.GetSpecialFolderPath(Environment.SpecialFolder.UserProfile), "Downloads"), String)
   If od.ShowDialog(Me) <> DialogResult.Cancel Then
    ' alpf maps the chosen file to a plugin path; an empty result means there is nothing to load
    ' right now.
    Dim pluginFile As FilePath2 = DragDropUtil.alpf("Plugins", CType(od.FileName, FilePath2), "mb_", New String() {".dll"})
    If pluginFile.IsEmpty() Then
     ' When InstallPlugins is set, InvokeDelegate runs if present and the add button shows
     ' restartMessage instead of refreshing the list.
     If AppSettings2.InstallPlugins Then
      If InvokeDelegate IsNot Nothing Then
       InvokeDelegate.Invoke()
      End If
      errorProvider.SetError(btnAddPlugin, restartMessage)
      Return
     End If
    ElseIf PluginManager.LoadPlugin(pluginFile) IsNot Nothing Then
     ' Resets the scroll to the top before rebuilding the rows. It then sizes the scroll range as
     ' the current offset plus the last control's Bottom.
     pnlPlugins.VerticalScrollPosition = 0
     RefreshPluginList()
     pnlPlugins.VerticalScrollHeight = pnlPlugins.VerticalScrollPosition + pnlPlugins.Controls(pnlPlugins.Controls.Count - 1).Bottom
    End If
   End If
  End Using
 End Sub

 ''' <summary>
 ''' Expands or collapses the last.fm section and moves the controls below it. delta starts as minus
 ''' the old height and then gains the new height. For example, collapsing from 200 to 80 gives
 ''' -120, which moves every later control up by 120.
 ''' </summary>
 Private Sub UpdateLastFmSection()
  Dim delta As Integer = -lastFmPanel.Height
  lblLastFmHeader.Text = "  last.fm "
  UpdateSectionHeader(0, AppSettings.WebLastFmSettings.Enabled)
  ' Expands to the height saved in Tag only when both conditions hold. Collapsing first saves the
  ' current height in Tag, then cuts the panel just above chkScrobbleDevices.
  If AppSettings.WebLastFmSettings.Enabled AndAlso Not String.IsNullOrEmpty(ArtSearchService.ns.fht) Then
   lastFmPanel.Height = CInt(lastFmPanel.Tag)
  Else
   lastFmPanel.Tag = lastFmPanel.Height
   lastFmPanel.Height = chkScrobbleDevices.TopEdge - 1
  End If
  If delta <> 0 Then
   delta += lastFmPanel.Height
   For i As Integer = 0 To pnlPlugins.Controls.Count - 1
    ' Later controls are those with a higher TabIndex, and each one must be a TooltipControl or
    ' the cast throws.
    If pnlPlugins.Controls(i).TabIndex > lastFmPanel.TabIndex Then
     With DirectCast(pnlPlugins.Controls(i), TooltipControl)
      .TopEdge = .TopEdge + delta
     End With
    End If
   Next i
  End If
 End Sub

 ''' <summary>
 ''' Uses the same scheme as UpdateLastFmSection, but here a True CdArtDisabled selects the expanded
 ''' layout. The collapsed height keeps lblCdArtInfo plus a margin of 6.
 ''' </summary>
 Private Sub UpdateCdArtSection()
  Dim delta As Integer = -cdArtPanel.Height
  lblCdArtHeader.Text = Localiser.GetText("Sys.msg.cdardi", "  cd art display ")
  UpdateSectionHeader(1, PluginSettings.CdArtSettings.CdArtDisabled)
  If PluginSettings.CdArtSettings.CdArtDisabled Then
   cdArtPanel.Height = CInt(cdArtPanel.Tag)
  Else
   cdArtPanel.Tag = cdArtPanel.Height
   cdArtPanel.Height = lblCdArtInfo.BottomEdge + 6
  End If
  ' delta is the new height minus the old, so an unchanged height moves nothing.
  delta += cdArtPanel.Height
  If delta <> 0 Then
   For i As Integer = 0 To pnlPlugins.Controls.Count - 1
    If pnlPlugins.Controls(i).TabIndex > cdArtPanel.TabIndex Then
     With DirectCast(pnlPlugins.Controls(i), TooltipControl)
      .TopEdge = .TopEdge + delta
     End With
    End If
   Next i
  End If
 End Sub

 ''' <summary>
 ''' Relies on fixed child positions: the header is the third control from the end of the section
 ''' and the info label is child 1.
 ''' </summary>
 Private Sub UpdateSectionHeader(ByVal index As Integer, ByVal enabled As Boolean)
  Dim section As Control = pnlPlugins.Controls(index)
  Dim header As TooltipControl = DirectCast(section.Controls(section.Controls.Count - 3), TooltipControl)
  header._themeSet.hac = BarImageRenderer.SkinColors.xtr.xue
  Dim infoLabel As TextLabel = DirectCast(section.Controls(1), TextLabel)
  If enabled Then
   infoLabel.EnabledFlag = True
   header.Font = Fonts.BoldFont
   enableButtons(index).Text = Localiser.GetText("Sys.btn.Disable", "Disable")
  Else
   infoLabel.EnabledFlag = False
   header.Font = Fonts.BaseFont
   ' Appends to the header's current text, so the text has to be reset before each call; both
   ' section updaters assign their header label just before calling.
   header.Text &= disabledSuffix
   enableButtons(index).Text = Localiser.GetText("Sys.btn.Enable", "Enable")
  End If
 End Sub

 Private Sub EnableLastFm_Click(ByVal sender As Object, ByVal e As EventArgs)
  NowPlayingQueue.ScrobbleControl.ConfigureScrobbling(True)
  UpdateLastFmSection()
  pnlPlugins.VerticalScrollHeight = pnlPlugins.VerticalScrollPosition + pnlPlugins.Controls(pnlPlugins.Controls.Count - 1).Bottom
 End Sub

 Private Sub UninstallLastFm_Click(ByVal sender As Object, ByVal e As EventArgs)
  MessageDialog.ShowInformation(String.Format(Localiser.GetText("Sys.msg.LianptMacb", "{0} is a native plugin to MusicBee and cannot be uninstalled"), "Last.fm"))
 End Sub

 ''' <summary>
 ''' Joins folders with "; ", so two folders A and B show as A; B. An empty list leaves the button
 ''' blank.
 ''' </summary>
 Private Sub ShowExcludedFolders(ByVal folders As List(Of FolderPath))
  btnExcludeFolders.Text = ""
  For Each folder As FolderPath In folders
   If btnExcludeFolders.Text.Length = 0 Then
    btnExcludeFolders.Text = folder.ToString()
   Else
    btnExcludeFolders.Text &= "; " & folder.ToString()
   End If
  Next folder
  btnExcludeFolders.TooltipText = btnExcludeFolders.Text
 End Sub

 Private Sub ExcludeFolders_Click(ByVal sender As Object, ByVal e As EventArgs)
  Using shareForm As New NetworkShareForm(Me.ParentForm, New Point(Program.DefaultLocation.X + 10, Program.DefaultLocation.Y + 30), Localiser.GetText("Sys.msg.ScEx", "Scrobbling Exclusion"), Localiser.GetText("Sys.msg.Stftefs", "Select the folders to exclude from scrobbling"))
   ' The dialog works on a copy, so Cancel leaves excludedFolders as it was.
   Dim folders As New List(Of FolderPath)(excludedFolders)
   Dim sortedFolders As New SortedItemList(folders)
   shareForm.LoadShares(sortedFolders, DialogMode.ExcludeFolders)
   If shareForm.ShowDialog() = DialogResult.OK Then
    SetDirty(True)
    ' On OK a fresh list is built from the dialog's items in their enumeration order. The list an
    ' earlier Execute gave to the settings is therefore not modified.
    excludedFolders = New List(Of FolderPath)
    For Each folder As FolderPath In sortedFolders
     excludedFolders.Add(folder)
    Next folder
    ShowExcludedFolders(excludedFolders)
   End If
  End Using
 End Sub

 Private Sub Panel_MouseWheel(ByVal sender As Object, ByVal e As MouseEventArgs)
  ' Moves one LineHeight per event whatever the size of the delta; a delta of zero scrolls down.
  If e.Delta > 0 Then
   pnlPlugins.VerticalScrollPosition -= DisplayScale.LineHeight
  Else
   pnlPlugins.VerticalScrollPosition += DisplayScale.LineHeight
  End If
 End Sub

 Private Sub ToggleCdArt_Click(ByVal sender As Object, ByVal e As EventArgs)
  ' Writes the setting directly, so the change takes effect without waiting for Execute.
  PluginSettings.CdArtSettings.CdArtDisabled = Not PluginSettings.CdArtSettings.CdArtDisabled
  UpdateCdArtSection()
  pnlPlugins.VerticalScrollHeight = pnlPlugins.VerticalScrollPosition + pnlPlugins.Controls(pnlPlugins.Controls.Count - 1).Bottom
 End Sub

 Private Sub CdArtOption_Changed(ByVal sender As Object, ByVal e As EventArgs)
  SetDirty(True)
 End Sub

 Private Sub UninstallCdArt_Click(ByVal sender As Object, ByVal e As EventArgs)
  MessageDialog.ShowInformation(Localiser.GetText("Sys.msg.CADianptMa", "CD Art Display is a native plugin to MusicBee and cannot be uninstalled"))
 End Sub

 Private Sub SearchEmbedded_Changed(ByVal sender As Object, ByVal e As EventArgs)
  SetDirty(True)
  UpdateMiniLyricsControls()
 End Sub

 Private Sub SearchDownloaded_Changed(ByVal sender As Object, ByVal e As EventArgs)
  SetDirty(True)
  UpdateMiniLyricsControls()
 End Sub

 ''' <summary>
 ''' With downloaded-lyrics search on, both path options get aoli True, and the text box and its
 ''' ajxr follow optCustomPath.aoju. With it off, all four are set False.
 ''' </summary>
 Private Sub UpdateMiniLyricsControls()
  If chkSearchDownloaded.Checked Then
   optCustomPath.aoli = True
   optDefaultPath.aoli = True
   txtSearchPath.aoli = optCustomPath.aoju
   txtSearchPath.ajxr.aoli = txtSearchPath.aoli
  Else
   optCustomPath.aoli = False
   optDefaultPath.aoli = False
   txtSearchPath.aoli = False
   txtSearchPath.ajxr.aoli = False
  End If
 End Sub

 Private Sub BrowseSearchPath_Click(ByVal sender As Object, ByVal e As EventArgs)
  Using fBrowse As New FolderBrowserDialog
   ' Only a confirmed choice marks the page dirty; the selected path option is not changed here.
   If fBrowse.ShowDialog(Me) = DialogResult.OK Then
    SetDirty(True)
    txtSearchPath.Text = fBrowse.SelectedPath
   End If
  End Using
 End Sub

 Private Sub PluginConfigure_Click(ByVal sender As Object, ByVal e As EventArgs)
  Dim plugin As PluginHost2 = DirectCast(DirectCast(sender, MessageButton).Tag, PluginHost2)
  ' Passes IntPtr.Zero, whereas PluginEnable_Click passes the settings host handle after enabling.
  plugin.dax(IntPtr.Zero)
 End Sub

 ''' <summary>
 ''' Assumes each plugin row keeps its title at child 0, its config label at 3 and its settings host
 ''' at 5.
 ''' </summary>
 Private Sub PluginEnable_Click(ByVal sender As Object, ByVal e As EventArgs)
  Dim button As MessageButton = DirectCast(sender, MessageButton)
  Dim panel As ScrollHost = DirectCast(button.Parent, ScrollHost)
  Dim titleLabel As TextLabel = DirectCast(panel.Controls(0), TextLabel)
  Dim configLabel As TextLabel = DirectCast(panel.Controls(3), TextLabel)
  Dim plugin As PluginHost2 = DirectCast(button.Tag, PluginHost2)
  If plugin.CacheEnabled Then
   PluginManager.DisablePlugin(plugin)
   button.Text = Localiser.GetText("Sys.btn.Enable", "Enable")
   titleLabel.Font = Fonts.BaseFont
   titleLabel.Text = "  " & plugin._filePath & " " & disabledSuffix
   configLabel.EnabledFlag = False
   panel.Controls(5).Enabled = False
  Else
   ' Enabling reloads from plugin._currentTrack and stores the new host in the button's Tag so
   ' later clicks use it. If loading fails, only the scroll height is updated.
   plugin = PluginManager.LoadPlugin(plugin._currentTrack)
   If plugin IsNot Nothing Then
    button.Tag = plugin
    button.Text = Localiser.GetText("Sys.btn.Disable", "Disable")
    titleLabel.Font = Fonts.BoldFont
    titleLabel.Text = "  " & plugin._filePath & " "
    configLabel.EnabledFlag = True
    Dim settingsHost As Control = panel.Controls(5)
    settingsHost.Enabled = True
    ' An empty settings Panel is grown by plugin._trackIndex, and the row and every later control
    ' grow or move by the same amount. For example, 120 makes the host 120 high and pushes later
    ' rows down 120. The loop starts at panel.TabIndex + 1, so a row's TabIndex must equal its
    ' position in pnlPlugins.Controls.
    If TypeOf settingsHost Is System.Windows.Forms.Panel AndAlso settingsHost.Height = 0 Then
     settingsHost.Height = plugin._trackIndex
     panel.Height += plugin._trackIndex
     For i As Integer = panel.TabIndex + 1 To pnlPlugins.Controls.Count - 1
      Dim ctl As Control = pnlPlugins.Controls(i)
      ctl.Top = ctl.Top + plugin._trackIndex
     Next i
     ' The plugin receives the host's handle only after the host has been given its height.
     plugin.dax(settingsHost.Handle)
    End If
   End If
  End If
  pnlPlugins.VerticalScrollHeight = pnlPlugins.VerticalScrollPosition + pnlPlugins.Controls(pnlPlugins.Controls.Count - 1).Bottom
 End Sub

 Private Sub PluginUninstall_Click(ByVal sender As Object, ByVal e As EventArgs)
  Dim plugin As PluginHost2 = DirectCast(DirectCast(sender, MessageButton).Tag, PluginHost2)
  If MessageDialog.ShowConfirmation(MessageBoxIcon.Question, String.Format(Localiser.GetText("Sys.msg.COUn{", "CONFIRMATION: Uninstall '{0}'?"), plugin._filePath), MessageBoxButtons.YesNo, DialogResult.Yes) = DialogResult.Yes Then
   ' Uninstalling the lyrics helper, matched on file name without regard to case, stops the
   ' auto-fetcher before the plugin is removed.
   If String.Compare(plugin._currentTrack.GetFileName(), "mb_MiniLyricsHelper.dll", StringComparison.OrdinalIgnoreCase) = 0 Then
    LyricsAutoFetcher.UnsubscribeAndStop()
   End If
   PluginManager.RemovePlugin(plugin)
   RefreshPluginList()
   pnlPlugins.VerticalScrollHeight = pnlPlugins.VerticalScrollPosition + pnlPlugins.Controls(pnlPlugins.Controls.Count - 1).Bottom
  End If
 End Sub
#End Region

#Region " Methods "

 ''' <summary>
 ''' Pairs a row index with the PluginSettingsPanel that owns it.
 ''' </summary>
 Friend NotInheritable Class PanelClosure
  Public _rowIndex As Integer
  Public _owner As PluginSettingsPanel
 End Class

#End Region

End Class
