' Library settings page covering auto-organise, watched folders, rescans, playlists and podcast
' download options. Event handlers react to edits as they happen: they mark the page dirty, enable
' dependent controls and open organiser or folder dialogs. Execute copies every control's state
' back into AppState at the end. Paths are shown relative to the library folder and turned back
' into absolute paths by ToAbsolutePath. SelectPlaylistFormat and GetPlaylistFormat share one
' combo index order. The two prompted flags make sure each first-time organiser prompt opens once
' per panel.
Imports System.ComponentModel
Imports MusicBee.Media

Friend NotInheritable Class LibrarySettingsPanel
    Private ReadOnly _ownerForm As TagEditorForm
    ''' <summary>
    ''' Set once the auto-organise prompt has been shown, so checking the box again does not reopen
    ''' the organiser.
    ''' </summary>
    Private _organisePrompted As Boolean
    Private _playlistsPrompted As Boolean
    Private ReadOnly _checkColumn As GridControlBase.ListColumn
    Private ReadOnly _folderColumn As GridControlBase.ListColumn
    ''' <summary>
    ''' Default folder naming template built from localised field labels; with the fallback labels
    ''' it reads "&lt;Origin&gt;\&lt;Title&gt;".
    ''' </summary>
    Private Shared ReadOnly DefaultFolderTemplate As String = "<" & Localiser.GetFieldLabel(TagCode.Origin, "Origin") & ">\<" & Localiser.GetFieldLabel(TagCode.Title, "Title") & ">"

    ''' <summary>
    ''' Writes the page back to the settings. Only real changes trigger the costly work: restarting
    ''' the folder watcher, relocating playlists, and re-applying and saving podcast settings.
    ''' </summary>
    Public Overrides Sub Execute()
        AppState.AutoOrganise = AutoOrganiseCheckBox.Checked
        AppState.ServiceHub.AutoUpdateEnabled = AutoUpdateCheckBox.Checked
        ' Combo indexes are cast straight to the enums, so item order in these combos must match
        ' the enum values.
        AppState.ServiceHub.LibraryService.PodcastUpdateInterval = CType(UpdateIntervalCombo.SelectedIndex, UpdateInterval)
        AppState.ServiceHub.LibraryService.PodcastDownloadPolicy = CType(DownloadPolicyCombo.SelectedIndex, DownloadPolicy)
        AppState.ServiceHub.LibraryService.PodcastEpisodeScope = CType(EpisodeScopeCombo.SelectedIndex, EpisodeScope)
        If MoveToLibraryCheckBox.Checked Then
            AppState.ServiceHub.LibraryOptions.Destination = DestinationKind.LibraryFolder
        Else
            AppState.ServiceHub.LibraryOptions.Destination = DestinationKind.OriginalFolder
        End If

        ' Only checked grid rows become watch folders.
        Dim newFolders = New List(Of FolderPath)
        For i As Integer = 0 To WatchFoldersGrid.GetRowCount() - 1
            Dim row As GridControlBase.GridRow = WatchFoldersGrid.GetRow(i)
            If row.IsChecked() Then
                newFolders.Add(CType(row.GetValue(), FolderPath))
            End If
        Next
        Dim newFoldersUpdated As Boolean = False
        ' The folder list counts as changed when the counts differ, or when any new folder is
        ' missing from the stored set under PathComparer.Default. For example, stored {A,B} and
        ' new {A,C} differ because C is absent.
        If newFolders.Count <> AppState.ServiceHub.LibraryOptions.WatchFolders.Count Then
            newFoldersUpdated = True
        Else
            Dim existingFolders = New HashSet(Of FolderPath)(AppState.ServiceHub.LibraryOptions.WatchFolders, PathComparer.Default)
            For Each folder As FolderPath In newFolders
                If Not existingFolders.Contains(folder) Then newFoldersUpdated = True
            Next
        End If
        ' The watcher is restarted only when the monitor toggle or the folder set changed, and
        ' only after both values are stored.
        If AutoMonitorCheckBox.Checked <> AppState.ServiceHub.LibraryOptions.AutoMonitorFolders OrElse newFoldersUpdated Then
            AppState.ServiceHub.LibraryOptions.WatchFolders = newFolders
            AppState.ServiceHub.LibraryOptions.AutoMonitorFolders = AutoMonitorCheckBox.Checked
            ShellFolders.FolderWatcher.StartWatching()
        End If
        AppState.ServiceHub.LibraryOptions.RemoveMissingFiles = RemoveMissingFilesCheckBox.Checked
        AppState.ServiceHub.LibraryOptions.UpdatePlayCountsToTags = UpdatePlayCountsCheckBox.Checked
        AppState.ServiceHub.LibraryOptions.RescanEnabled = RescanCheckBox.Checked
        ' VB passes the property ByRef through a temporary and writes it back, so non-numeric text
        ' stores 0.
        Integer.TryParse(RescanIntervalTextBox.Text, AppState.ServiceHub.LibraryOptions.RescanInterval)
        AppState.ServiceHub.LibraryOptions.IgnoreHiddenFiles = IgnoreHiddenFilesCheckBox.Checked
        AppState.ServiceHub.LibraryOptions.UpdateTagFromFilename = UpdateTagFromFilenameCheckBox.Checked
        AppState.ServiceHub.LibraryOptions.UpdatePlaylistsToTags = UpdatePlaylistsCheckBox.Checked
        Dim playlistsFolder As FolderPath = ToAbsolutePath(PlaylistsFolderTextBox)
        If playlistsFolder <> AppState.AppHost.PlaylistsFolder Then
            ' The flag is set before the attempt, so it stays set even when relocation throws. The
            ' error is logged and shown rather than propagated.
            _ownerForm.PlaylistsRelocated = True
            Try
                AppState.AppHost.RelocatePlaylists(playlistsFolder)
            Catch ex As Exception
                ErrorLog.WriteExceptionToLog(ex)
                MessageDialog.ShowError(String.Format(Localiser.GetText("Sys.msg.Utrp-e.2", "Unable to relocate playlists - error: {0}"), ex.Message))
            End Try
        End If
        ' The main format combo maps index 1 to M3U and every other index to the native format.
        Dim playlistType As PlaylistFormat = If(PlaylistFormatCombo.SelectedIndex = 1, PlaylistFormat.M3U, PlaylistFormat.Native)
        If playlistType <> AppState.AppHost.DefaultPlaylistFormat Then
            _ownerForm.PlaylistsRelocated = True
            AppState.AppHost.SetDefaultPlaylistFormat(playlistType)
        End If
        Dim previousSettings As AppState.PodcastOptions = AppState.AppHost.PodcastSettings
        AppState.AppHost.PodcastSettings.Folder = ToAbsolutePath(PodcastFolderCombo)
        AppState.AppHost.PodcastSettings.PlaylistFormat = GetPlaylistFormat(PodcastPlaylistFormatCombo)
        AppState.AppHost.PodcastSettings.SortDescending = SortDescendingCheckBox.Checked
        AppState.AppHost.PodcastSettings.AppendDateToFilename = AppendDateCheckBox.Checked
        If LoginCheckBox.Checked Then
            AppState.AppHost.PodcastSettings.UserName = UserNameTextBox.Text
            AppState.AppHost.PodcastSettings.Password = PasswordTextBox.Text
        Else
            AppState.AppHost.PodcastSettings.UserName = ""
            AppState.AppHost.PodcastSettings.Password = ""
        End If
        ' Any difference from previousSettings in a podcast field applies the settings and saves
        ' subscriptions. It also reloads the recent-folder list, then saves app settings.
        If AppState.AppHost.PodcastSettings.PlaylistFormat <> previousSettings.PlaylistFormat OrElse
            AppState.AppHost.PodcastSettings.SortDescending <> previousSettings.SortDescending OrElse
            AppState.AppHost.PodcastSettings.AppendDateToFilename <> previousSettings.AppendDateToFilename OrElse
            AppState.AppHost.PodcastSettings.UserName <> previousSettings.UserName OrElse
            AppState.AppHost.PodcastSettings.Password <> previousSettings.Password OrElse
            AppState.AppHost.PodcastSettings.Folder <> previousSettings.Folder Then
            AppState.PodcastManager.ApplySettings(AppState.AppHost.PodcastSettings)
            AppState.PodcastManager.SaveSubscriptions()
            PodcastFolderCombo.ClearItems()
            PodcastFolderCombo.AddItems(AppState.PodcastManager.GetRecentFolders())
            AppState.AppHost.SaveSettings(False)
        End If
    End Sub

    ''' <summary>
    ''' Fills the combo with the eight format names on first use only. It then selects the index
    ''' matching the format; M3U and any unlisted format select 0.
    ''' </summary>
    Private Sub SelectPlaylistFormat(ByVal combo As ComboBoxControl, ByVal playlistType As PlaylistFormat)
        If combo.GetItemCount() = 0 Then
            combo.AddItems(New String() {"M3U", "M3U(ascii)", "M3U(#EXT)", "M3U8", "ASX", "PLS", "WPL", "XSPF"})
        End If
        Select Case playlistType
            Case PlaylistFormat.M3U_ascii
                combo.SelectedIndex = 1
            Case PlaylistFormat.M3U_ext
                combo.SelectedIndex = 2
            Case PlaylistFormat.M3U8
                combo.SelectedIndex = 3
            Case PlaylistFormat.ASX
                combo.SelectedIndex = 4
            Case PlaylistFormat.PLS
                combo.SelectedIndex = 5
            Case PlaylistFormat.WPL
                combo.SelectedIndex = 6
            Case PlaylistFormat.XSPF
                combo.SelectedIndex = 7
            Case Else
                combo.SelectedIndex = 0
        End Select
    End Sub

    ''' <summary>
    ''' Inverse of SelectPlaylistFormat. Any index outside 1–7, including −1 for no selection,
    ''' yields M3U.
    ''' </summary>
    Private Function GetPlaylistFormat(ByVal combo As ComboBoxControl) As PlaylistFormat
        Select Case combo.SelectedIndex
            Case 1
                Return PlaylistFormat.M3U_ascii
            Case 2
                Return PlaylistFormat.M3U_ext
            Case 3
                Return PlaylistFormat.M3U8
            Case 4
                Return PlaylistFormat.ASX
            Case 5
                Return PlaylistFormat.PLS
            Case 6
                Return PlaylistFormat.WPL
            Case 7
                Return PlaylistFormat.XSPF
            Case Else
                Return PlaylistFormat.M3U
        End Select
    End Function

    Private Sub PodcastFolder_Changed(ByVal sender As Object, ByVal e As EventArgs)
        Dim settings As AppState.PodcastOptions = Nothing
        ' When the chosen folder already has stored podcast settings, they replace the values in
        ' the controls. Otherwise the current entries are kept.
        If AppState.PodcastManager.TryGetSettings(ToAbsolutePath(PodcastFolderCombo), settings) Then
            LoadPodcastSettings(settings)
        End If
    End Sub

    Private Sub PodcastFolder_ItemRemoving(ByVal sender As Object, ByVal e As CancelEventArgs, ByVal index As Integer)
        e.Cancel = False
        ' Removal is allowed. The removed item's text is resolved against the library folder
        ' before its stored settings are forgotten, and the change is saved at once.
        AppState.PodcastManager.ForgetFolder(ToAbsolutePath(CType(CStr(PodcastFolderCombo(index)), FolderPath)))
        AppState.PodcastManager.SaveSubscriptions()
    End Sub

    Private Sub LoadPodcastSettings(ByVal settings As AppState.PodcastOptions)
        ' The folder is shown relative to the library folder; ToAbsolutePath reverses this when
        ' reading it back.
        PodcastFolderCombo.Text = CStr(settings.Folder.GetRelativeTo(AppState.LibraryFolder))
        SelectPlaylistFormat(PodcastPlaylistFormatCombo, settings.PlaylistFormat)
        AppendDateCheckBox.Checked = settings.AppendDateToFilename
        SortDescendingCheckBox.Checked = settings.SortDescending
        ' The login box is checked only when a user name is stored.
        LoginCheckBox.Checked = Not String.IsNullOrEmpty(settings.UserName)
        UserNameTextBox.Text = settings.UserName
        PasswordTextBox.Text = settings.Password
    End Sub

    Private Sub ChangeLibraryLocation_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim newPath As FolderPath = Nothing
        Using folderDialog = New FolderBrowserDialog
            folderDialog.Description = Localiser.GetText("Sys.msg.Clfl12", "Select the new location for the MusicBee database, podcast subscriptions and any music sub-folders. Files not located in a library sub-folder will not be moved.")
            folderDialog.SelectedPath = CStr(AppState.LibraryFolder)
            folderDialog.ShowNewFolderButton = True
            ' Reshows the folder dialog until the user confirms an acceptable folder or cancels.
            ' Picking the current library folder, or cancelling, leaves without any change.
            While True
                If folderDialog.ShowDialog(Me) = DialogResult.OK Then
                    newPath = New FolderPath(folderDialog.SelectedPath)
                    If newPath = AppState.LibraryFolder Then
                        Exit Sub
                    ElseIf newPath.IsUnder(AppState.LibraryFolder) Then
                        MessageDialog.ShowError(Localiser.GetText("Sys.msg.Tnlcbacfoc", "The new location cannot be a child folder of the current library"))
                    ElseIf FileServices.FileServices.FileSearch.DirectoryExists(newPath) AndAlso Not FileServices.FileServices.FileSearch.IsDirectoryEmpty(newPath, False) Then
                        MessageDialog.ShowError(Localiser.GetText("Sys.msg.Tnlmbanf", "The new location must be a new or empty folder"))
                    Else
                        ' The confirmation defaults to No; only a Yes answer breaks out of the
                        ' loop.
                        If MessageDialog.ShowConfirmation(MessageBoxIcon.Question,
                            Localiser.GetText("Sys.msg.CCmliblt", "CONFIRMATION: Change the location of the MusicBee database, podcast subscriptions and any music sub-folders to:") &
                            Environment.NewLine & newPath, MessageBoxButtons.OKCancel, DialogResult.No) = DialogResult.Yes Then
                            Exit While
                        End If
                    End If
                Else
                    Exit Sub
                End If
            End While
        End Using
        ' The move itself is left to the owner form, which receives the path; the page then closes
        ' with OK.
        _ownerForm.NewLibraryFolder = newPath
        RaiseDialogResult(DialogResult.OK)
    End Sub

    Private Sub AutoOrganise_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' While importing, the box is put back to the stored value and the change is refused.
        If AppState.IsImporting Then
            AutoOrganiseCheckBox.Checked = AppState.AutoOrganise
            MessageDialog.ShowInformation("Setting cannot be changed while library tracks are being imported")
        Else
            SetDirty(True)
            OrganiseNowButton.EnabledFlag = AutoOrganiseCheckBox.Checked
            ' The warning is attached through the error provider only while the box is checked; an
            ' empty string clears it.
            ErrorProvider1.SetError(AutoOrganiseCheckBox, If(Not AutoOrganiseCheckBox.Checked, "", String.Format(Localiser.GetText("Sys.msg.WFcbmwattl", "WARNING: This setting allows MusicBee to automatically move files without prompting you.{0}Files can be moved when added to the library and when editing tags.{1}MusicBee will name a file using the naming rules you define and the file tag values."), Environment.NewLine & Environment.NewLine, Environment.NewLine & Environment.NewLine)))
            ' The first time the box is checked on this panel, the organiser opens with
            ' uncheck-on-cancel, so cancelling it turns auto-organise back off.
            If AutoOrganiseCheckBox.Checked AndAlso Not _organisePrompted Then
                _organisePrompted = True
                ShowOrganiser(TrackLibrary.GetPendingTracks(), MenuStyle.Custom, True)
            End If
        End If
    End Sub

    Private Sub OrganiseNow_Click(ByVal sender As Object, ByVal e As EventArgs)
        If AppState.IsImporting Then
            MessageDialog.ShowInformation("Setting cannot be changed while library tracks are being imported")
        Else
            _organisePrompted = True
            ShowOrganiser(TrackLibrary.GetPendingTracks(), MenuStyle.Custom, False)
        End If
    End Sub

    ''' <summary>
    ''' Shows the organiser modally. For the Custom style, auto-organise is forced on for the
    ''' dialog's lifetime and restored in Finally, which also runs on the early Exit Sub paths.
    ''' </summary>
    Private Sub ShowOrganiser(ByVal files As List(Of MediaFile), ByVal style As MenuStyle, ByVal uncheckOnCancel As Boolean)
        Using organiser = New OrganiserForm(New Point(_ownerForm.Left + 30, _ownerForm.Top + 30), style)
            Dim previousAutoOrganise As Boolean = AppState.AutoOrganise
            Try
                If style = MenuStyle.Custom Then AppState.AutoOrganise = True
                organiser.LoadFiles(files, False)
                Select Case organiser.ShowModal(Me)
                    ' Cancelling tells the owner form and, when requested, unchecks auto-organise.
                    Case DialogOutcome.Cancel
                        _ownerForm.OrganiseCancelled = True
                        If uncheckOnCancel Then AutoOrganiseCheckBox.Checked = False
                        Exit Sub
                    Case DialogOutcome.Cancel
                        If uncheckOnCancel Then
                            AutoOrganiseCheckBox.Checked = False
                            Exit Sub
                        End If
                End Select
                ' After the playlist-update dialog, an empty playlist export folder means updates
                ' cannot run, so the box is cleared.
                If style = MenuStyle.Album_rename AndAlso AppState.ServiceHub.LibraryOptions.PlaylistExport.Folder.IsEmpty() Then
                    UpdatePlaylistsCheckBox.Checked = False
                End If
            Finally
                AppState.AutoOrganise = previousAutoOrganise
            End Try
        End Using
    End Sub

    Private Sub Setting_Changed(ByVal sender As Object, ByVal e As EventArgs)
        SetDirty(True)
    End Sub

    Private Sub ShowNamingOptions_Click(ByVal sender As Object, ByVal e As EventArgs)
        Using optionsDialog = New DialogBase(New Point(_ownerForm.Left + 30, _ownerForm.Top + 30))
            optionsDialog.ShowModal(Me)
        End Using
    End Sub

    Private Sub OrganisePodcasts_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim files = New List(Of MediaFile)
        ' Gathers every unresolved podcast episode across a snapshot of the subscriptions, so they
        ' can be organised together.
        For Each feed As PodcastFeed In SubscriptionManager.GetSubscriptionsSnapshot()
            For Each episode As PlaylistEntry In feed.Episodes
                If episode.IsUnresolved() Then
                    files.Add(CType(episode, MediaFile))
                End If
            Next
        Next
        Dim organiser As OrganiserForm
        organiser = New OrganiserForm(New Point(_ownerForm.Left - 60, _ownerForm.Top + 60), MenuStyle.File_new)
        Try
            organiser.LoadFiles(files, False)
            organiser.ShowModal(Me)
        Finally
            organiser.Dispose()
        End Try
        ' Refreshes the template text after the dialog: the root relative to the library folder,
        ' followed by either the default template or the stored custom one.
        FolderTemplateTextBox.Text = AppState.ServiceHub.LibraryService.FolderTemplateRoot.GetRelativeTo(AppState.LibraryFolder) & If(Not AppState.ServiceHub.LibraryService.HasCustomTemplate(), DefaultFolderTemplate, NamingTemplate.BuildString(AppState.ServiceHub.LibraryService.FolderTemplate, True, False, False))
    End Sub

    Private Sub ExcludeFolders_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim excludeFolder As New NetworkShareForm(_ownerForm, New Point(_ownerForm.Left + 10, _ownerForm.Top + 20), Localiser.GetText("Sys.msg.ChFo", "Choose Folders..."), Localiser.GetText("Sys.msg.SftbmexM", "Select folders to be excluded from monitoring"))
        Try
            ' The dialog edits this list in place; on OK its contents become the new exclusions.
            Dim exclusions As SortedItemList = New SortedItemList(AppState.ServiceHub.LibraryOptions.WatchFolderExclusions)
            excludeFolder.LoadShares(exclusions, DialogMode.Selective_folder)
            If excludeFolder.ShowDialog() = DialogResult.OK Then
                SetDirty(True)

                AppState.ServiceHub.LibraryOptions.WatchFolderExclusions = exclusions.AsList()
                Dim folders As FolderPath() = AppState.ServiceHub.LibraryOptions.WatchFolderExclusions.ToArray()

                Dim removeFiles As List(Of MediaFile) = New List(Of MediaFile)
                ' Checks every library track against every excluded folder, stopping at the first
                ' match, so the cost grows with tracks × exclusions.
                For Each f As MediaFile In TrackLibrary.GetAllTracks()
                    Dim removeFile As Boolean = False
                    For i As Integer = 0 To folders.Length - 1
                        If folders(i).IsUnderPathString(f.Path) Then
                            removeFile = True
                            Exit For
                        End If
                    Next
                    If removeFile Then
                        removeFiles.Add(f)
                    End If
                Next

                If removeFiles.Count > 0 Then
                    ' Matching tracks are removed and disconnected only after confirmation;
                    ' declining keeps them but the exclusions stay saved.
                    If MessageDialog.ShowConfirmation(MessageBoxIcon.Question, Localiser.GetText("Sys.msg.Rflieflib", "CONFIRMATION: Remove files located in the excluded folders from the library?"), MessageBoxButtons.OKCancel, DialogResult.Yes) = DialogResult.Yes Then
                        For Each f As MediaFile In removeFiles
                            TrackLibrary.RemoveTrack(f)
                            TrackLibrary.DisconnectTrack(f)
                        Next
                    End If
                End If
            End If
        Finally
            excludeFolder.Dispose()
        End Try
    End Sub

    Private Sub ChooseWatchFolders_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim includeFolder As New NetworkShareForm(_ownerForm, New Point(_ownerForm.Left + 10, _ownerForm.Top + 20), Localiser.GetText("Sys.msg.ChFo", "Choose Folders..."), Localiser.GetText("Sys.msg.Sftbm", "Select folders to be monitored"))
        Try
            ' The dialog is seeded with checked rows only. The grid is rebuilt from its result, so
            ' unchecked rows are dropped and every kept folder comes back enabled.
            Dim currentWatchFolders As SortedItemList = New SortedItemList
            For i As Integer = 0 To WatchFoldersGrid.GetRowCount() - 1
                Dim row As GridControlBase.GridRow = WatchFoldersGrid.GetRow(i)
                If row.IsChecked() Then
                    currentWatchFolders.InsertSorted(CType(row.GetValue(), FolderPath))
                End If
            Next
            includeFolder.LoadShares(currentWatchFolders, DialogMode.Selective_folder)
            If includeFolder.ShowDialog() = DialogResult.OK Then
                SetDirty(True)
                LoadWatchFolders(BuildWatchFolderEntries(currentWatchFolders.AsList()))
                CheckOrganiseRules()
            End If
        Finally
            includeFolder.Dispose()
        End Try
    End Sub

    Private Sub CheckOrganiseRules()
        ' Static in an instance method keeps one flag per panel, so the warning appears at most
        ' once per panel.
        Static rulesWarningShown As Boolean
        ' Warns about the first checked folder with no organise rules, and only when files are
        ' both auto-organised and moved to the library folder.
        If AutoOrganiseCheckBox.Checked AndAlso MoveToLibraryCheckBox.Checked AndAlso Not rulesWarningShown Then
            For i As Integer = 0 To WatchFoldersGrid.GetRowCount() - 1
                Dim row As GridControlBase.GridRow = WatchFoldersGrid.GetRow(i)
                If row.IsChecked() Then
                    Dim watchFolder As FolderPath = CType(row.GetValue(), FolderPath)
                    If Not AppState.HasOrganiseRules(CType(watchFolder, FilePath2), MediaKind.Music) Then
                        rulesWarningShown = True
                        MessageDialog.ShowInformation(String.Format(Localiser.GetText("Sys.msg.Noorgrhbd", "No organisation rules have been defined for files on drive: {0} and will NOT be automatically re-organised."), watchFolder.GetCanonicalPath()))
                        Exit Sub
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Removes duplicates, judged by PathComparer.Default and keeping the first occurrence, and
    ''' returns the entries sorted by that comparer.
    ''' </summary>
    Private Function BuildWatchFolderEntries(ByVal folders As List(Of FolderPath)) As List(Of WatchFolderEntry)
        Dim sortedEntries As SortedList(Of FolderPath, WatchFolderEntry) = New SortedList(Of FolderPath, WatchFolderEntry)(PathComparer.Default)
        For Each folder As FolderPath In folders
            If Not sortedEntries.ContainsKey(folder) Then
                sortedEntries.Add(folder, New WatchFolderEntry(folder, True))
            End If
        Next
        Return New List(Of WatchFolderEntry)(sortedEntries.Values)
    End Function

    Private Sub LoadWatchFolders(ByVal entries As List(Of WatchFolderEntry))
        WatchFoldersGrid.ClearRows()
        Dim updatedData = New List(Of LabelSet)
        For Each entry As WatchFolderEntry In entries
            ' The first cell is left blank for the check column. The row value is the folder, and
            ' the check state follows IsEnabled.
            updatedData.Add(New LabelSet({"", entry.Folder.ToString()}, entry.Folder, entry.IsEnabled))
        Next

        WatchFoldersGrid.SetRows(updatedData.ToArray())
        WatchFoldersGrid.RefreshRows()
    End Sub

    Private Sub Rescan_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        RescanIntervalTextBox.EnabledFlag = RescanCheckBox.Checked
    End Sub

    Private Sub UpdatePlaylists_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Same guard as auto-organise: during import the box reverts to the stored setting.
        If AppState.IsImporting Then
            UpdatePlaylistsCheckBox.Checked = AppState.ServiceHub.LibraryOptions.UpdatePlaylistsToTags
            MessageDialog.ShowInformation("Setting cannot be changed while library tracks are being imported")
        Else
            SetDirty(True)
            UpdatePlaylistsNowButton.EnabledFlag = UpdatePlaylistsCheckBox.Checked
            ' The first check on this panel opens the playlist-rename organiser once with no
            ' files.
            If UpdatePlaylistsCheckBox.Checked AndAlso Not _playlistsPrompted Then
                _playlistsPrompted = True
                ShowOrganiser(Nothing, MenuStyle.Album_rename, False)
            End If
        End If
    End Sub

    Private Sub UpdatePlaylistsNow_Click(ByVal sender As Object, ByVal e As EventArgs)
        If AppState.IsImporting Then
            MessageDialog.ShowInformation("Setting cannot be changed while library tracks are being imported")
        Else
            ShowOrganiser(Nothing, MenuStyle.Album_rename, False)
        End If
    End Sub

    Private Sub WatchFolders_Changed(ByVal sender As Object, ByVal e As EventArgs)
        CheckOrganiseRules()
    End Sub

    Private Function ToAbsolutePath(ByVal control As Control) As FolderPath
        ' Trailing whitespace is trimmed before the text becomes a path.
        Return ToAbsolutePath(New FolderPath(control.Text.TrimEnd()))
    End Function

    Private Function ToAbsolutePath(ByVal folder As FolderPath) As FolderPath
        ' Empty paths and reserved names pass through unchanged. Anything else is combined with
        ' the library folder, so a relative entry resolves under it.
        If folder.IsEmpty() OrElse folder.IsReservedName() Then
            Return folder
        Else
            Return FolderPath.Combine(AppState.LibraryFolder, CStr(folder))
        End If
    End Function

    Private Sub PlaylistsFolder_Validating(ByVal sender As Object, ByVal e As CancelEventArgs)
        Dim newRoot As FolderPath = ToAbsolutePath(PlaylistsFolderTextBox)
        ' An empty entry falls back to the current playlists folder and redisplays it relative to
        ' the library.
        If newRoot.IsEmpty() Then
            newRoot = AppState.AppHost.PlaylistsFolder
            PlaylistsFolderTextBox.Text = CStr(newRoot.GetRelativeTo(AppState.LibraryFolder))
        End If

        ' A non-absolute path cancels validation, keeping focus on the box. A missing folder only
        ' shows an error and lets focus leave.
        If Not newRoot.IsAbsolute() Then
            e.Cancel = True
            ErrorProvider1.SetError(PlaylistsFolderTextBox, Localiser.GetText("Sys.msg.Fmbloyc", "Folder must be located on your computer"))
            Exit Sub
        End If

        If Not FileServices.FileServices.FileSearch.DirectoryExists(newRoot) Then
            ErrorProvider1.SetError(PlaylistsFolderTextBox, Localiser.GetText("Sys.msg.Fonofo", "Folder not found"))
            Exit Sub
        End If

        ErrorProvider1.SetError(PlaylistsFolderTextBox, "")
    End Sub

    Private Sub BrowsePlaylistsFolder_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim folderBrowser As SpecialFolderBrowser = New SpecialFolderBrowser
        Try
            folderBrowser.SelectedFolder = ToAbsolutePath(PlaylistsFolderTextBox)
            folderBrowser.Description = Localiser.GetText("Sys.msg.Strffp", "Select the root folder for playlists:")
            If folderBrowser.ShowDialog(Me) = DialogResult.OK Then
                SetDirty(True)
                Dim newFolder As FolderPath = New FolderPath(CStr(folderBrowser.SelectedFolder))
                ' The chosen folder is displayed relative to the library folder, matching how
                ' Execute reads it back.
                PlaylistsFolderTextBox.Text = CStr(newFolder.GetRelativeTo(AppState.LibraryFolder))
                PlaylistsFolderTextBox.FocusControl()
            End If
        Finally
            folderBrowser.Dispose()
        End Try
    End Sub

    Private Sub Login_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        UserNameTextBox.EnabledFlag = LoginCheckBox.Checked
        PasswordTextBox.EnabledFlag = LoginCheckBox.Checked
    End Sub

    Private Sub PlaylistFormat_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Warns only when switching from the native format to M3U (index 1).
        If AppState.AppHost.DefaultPlaylistFormat = PlaylistFormat.Native Then
            If PlaylistFormatCombo.SelectedIndex = 1 Then
                MessageDialog.ShowInformation(Localiser.GetText("Main.msg.M3Upcscf", "WARNING: M3U playlists have restricted functionality and cannot store custom fields or include virtual files."))
            End If
        End If
    End Sub
End Class
