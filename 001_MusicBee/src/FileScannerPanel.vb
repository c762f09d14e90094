' Runs a folder-scan panel that lets the user tick source folders and set import options, then
' imports new and changed media files into the library or the inbox on a background task. The
' constructor restores the saved folders and options. actionButton_Click saves the choices,
' expands the ticked rows into sourceFolders and enqueues ExecuteImportAssessment on a task
' thread. That worker tallies the assessed actions into the count fields, updates the status of
' cached files under the scanned folders, can reroute duplicates, and then imports. Library and
' FileOrganisation events feed progress and errorList while it runs, and OnImportCompleted reads
' the counts, deadFiles and errorList to report the result.
Imports MusicBee.Media
Imports MusicBee.Controls

Partial Friend NotInheritable Class FileScannerPanel

#Region "Declarations"

    ''' <summary>
    ''' Pairs a file Url with its last-modified date; it is the element type of the per-folder
    ''' dictionary created in ExecuteImportAssessment.
    ''' </summary>
    Private Structure FileDateModifiedInfo
        Public Url As Url
        Public DateModified As Date
        Public Sub New(ByVal url As Url, ByVal dateModified As Date)
            Me.Url = url
            Me.DateModified = dateModified
        End Sub
    End Structure

    ''' <summary>
    ''' Set to True when a scan starts and back to False in OnImportCompleted or Abort;
    ''' closeButton_Click uses it to decide whether a running taskbar activity must be ended.
    ''' </summary>
    Public IsActive As Boolean = False

    Private ReadOnly parentDialog As FileScannerDialog
    ''' <summary>
    ''' The folders that are actually scanned: the ticked rows, with each "::" shell-library entry
    ''' replaced by its member folders. PopulateFolderList builds it and actionButton_Click rebuilds
    ''' it, and the worker thread reads it.
    ''' </summary>
    Private sourceFolders As List(Of FolderLocation) = Nothing
    ''' <summary>
    ''' The worker thread sets these counters for each run, and OnImportCompleted reads them after
    ''' the task ends; missingTagsFileCount counts new files whose issues include NotReorganised.
    ''' </summary>
    Private missingTagsFileCount As Integer = 0
    Private newPlaylistCount As Integer = 0
    Private newFileCount As Integer = 0
    Private updatedCount As Integer = 0
    Private anyStatusChange As Boolean = False
    Private newDuplicatesCount As Integer = 0
    ''' <summary>
    ''' Cached files that have a media category and were not found on a ready drive;
    ''' OnImportCompleted offers them for removal.
    ''' </summary>
    Private deadFiles As New List(Of MediaFile)
    ''' <summary>
    ''' Failures from assessment and reorganisation events, keyed by url; any entry makes
    ''' OnImportCompleted take the failure path.
    ''' </summary>
    Private errorList As New List(Of KeyValuePair(Of Url, Exception))
    ''' <summary>
    ''' Holds the source urls in the same order as the import actions, so that FileOrganisation
    ''' events that report only an index can be mapped back to a file and scaled into progress.
    ''' </summary>
    Private fileUrls As Url()
    ''' <summary>
    ''' The background task for the current scan, or Nothing when no scan is running.
    ''' </summary>
    Private task As TaskManager.TaskThread = Nothing

    Private ReadOnly checkColumn As New Controls.ListView.ColumnHeader
    Private ReadOnly folderColumn As New Controls.ListView.ColumnHeader

#End Region

#Region "Setup / Cleanup"

    ''' <summary>
    ''' Controls are translated before ScaleToFont, and restrictTypesButton is placed against
    ''' restrictTypes only after scaling, so the button sits at the checkbox's scaled right edge.
    ''' </summary>
    Public Sub New(ByVal parent As FileScannerDialog)
        'calling sequence here is important
        MyBase.New()
        Me.parentDialog = parent
        Me.SuspendLayout()
        Me.InitializeComponent()

        Me.processingMessage.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight

        ' Setting the width, minimum and maximum to the same 21 pixels fixes the checkbox column,
        ' so only the folder column can change width.
        Me.checkColumn.Width = 21
        Me.checkColumn.MinimumWidth = 21
        Me.checkColumn.MaximumWidth = 21
        Me.folderColumn.Width = 515
        Me.folderList.Columns = {Me.checkColumn, Me.folderColumn}

        Localisation.SetTranslatedValues("Scan", Me.Controls)

        Me.ScaleToFont()

        Me.chooseFolders.Font = Fonts.Small
        Me.restrictTypesButton.Left = Me.restrictTypes.Right
        Me.restrictTypesButton.Font = Fonts.Small

        AddHandler folderList.ItemCheckedChanged, AddressOf folderList_ItemCheckedChanged

        addToLibrary.Text = Localisation.GetTranslation("Sys.ctl.552ED68", "add to library")
        addToInbox.Text = Localisation.GetTranslation("Sys.ctl.6BE16EA5", "add to inbox")

        ' The saved inbox preference decides which radio button starts checked and which one has
        ' focus.
        If Settings.OrganisationSettings.AddNewImportedFilesToInbox Then
            Me.addToInbox.Checked = True
            Me.ActiveControl = addToInbox
        Else
            Me.addToLibrary.Checked = True
            Me.ActiveControl = addToLibrary
        End If

        ' Only the text before the first hyphen is kept. For example, "abc - def" becomes "abc ",
        ' and text with no hyphen stays as it is.
        Dim pos As Integer = addToLibrary.Text.IndexOf("-"c)
        If pos <> -1 Then
            addToLibrary.Text = addToLibrary.Text.Substring(0, pos)
        End If

        ' With no saved folders the list starts empty, so PopulateFolderList leaves actionButton
        ' disabled until folders are chosen.
        Dim checkedFolders As List(Of CheckedFolder)
        If Library.Settings.LastScannedFolders.Count = 0 Then
            checkedFolders = New List(Of CheckedFolder)
        Else
            checkedFolders = GetCheckedFolders(Library.Settings.LastScannedFolders)
        End If
        PopulateFolderList(checkedFolders)
        folderList.FitHeight(6, importAudioFiles)

        Me.importPlaylists.Checked = Settings.OrganisationSettings.ImportPlaylists
        Me.includeVideoFiles.Checked = Settings.OrganisationSettings.ImportVideoFiles
        ' restrictTypes starts ticked when any excluded file types are saved, and the edit button
        ' is enabled only while it is ticked.
        Me.restrictTypes.Checked = Settings.OrganisationSettings.ExcludeFileTypes.Count > 0
        Me.restrictTypesButton.Enabled = Me.restrictTypes.Checked
        Me.detectDuplicates.Checked = Library.Settings.FolderMonitor.DetectDuplicates

        Me.autoMinimise.Checked = Settings.GuiSettings.AutoMinimiseDialogWindow

        Me.ResumeLayout()
        parent.CancelButton = closeButton
        parent.AcceptButton = actionButton
        ' These handlers are attached only after the checkbox states above are restored, so
        ' setting restrictTypes.Checked during construction does not run
        ' restrictTypes_CheckedChanged and open the file-types dialog.
        AddHandler chooseFolders.Click, AddressOf chooseFolders_Click
        AddHandler restrictTypes.CheckedChanged, AddressOf restrictTypes_CheckedChanged
        AddHandler restrictTypesButton.Click, AddressOf restrictTypesButton_Click
        AddHandler closeButton.Click, AddressOf closeButton_Click
        AddHandler actionButton.Click, AddressOf actionButton_Click

        ' These Library handlers report assessment progress through task and collect failures into
        ' errorList.
        AddHandler Library.AssessingFile, AddressOf LibraryOrganisation_AssessingFile
        AddHandler Library.AssessmentFailed, AddressOf LibraryOrganisation_AssessmentFailed
    End Sub

    ''' <summary>
    ''' Moves focus to restrictTypes, replacing the ActiveControl chosen in the constructor.
    ''' </summary>
    Public Sub CompleteInitialisation()
        Me.restrictTypes.Focus()
    End Sub

    ''' <summary>
    ''' Stops a running scan through the task's abort dialog and forgets the task. When no scan is
    ''' running it only clears IsActive.
    ''' </summary>
    Private Sub Abort()
        If task IsNot Nothing Then
            task.AbortWithDialog()
            task = Nothing
        End If
        Me.IsActive = False
    End Sub

#End Region

#Region "Populate Folder List"

    ''' <summary>
    ''' A SortedList keyed with a case-insensitive comparer removes duplicates and sorts the rows,
    ''' and every returned entry is ticked. For example, D:\Music, d:\music and C:\A give C:\A, then
    ''' D:\Music, keeping the first spelling.
    ''' </summary>
    Private Function GetCheckedFolders(ByVal tickedFolders As IList(Of FolderLocation)) As List(Of CheckedFolder)
        Dim checkedFolders As New SortedList(Of FolderLocation, CheckedFolder)(FolderLocationComparer.OrdinalIgnoreCase)
        For Each path As FolderLocation In tickedFolders
            If Not checkedFolders.ContainsKey(path) Then
                checkedFolders.Add(path, New CheckedFolder(path, True))
            End If
        Next
        Return New List(Of CheckedFolder)(checkedFolders.Values)
    End Function

    ''' <summary>
    ''' Rebuilds both the visible rows and sourceFolders. Every entry becomes a row tagged with its
    ''' FolderLocation and a blank first cell for the checkbox. Only ticked entries go into
    ''' sourceFolders, and a "::" entry adds nothing when FolderManager returns Nothing.
    ''' actionButton is enabled whenever at least one row exists.
    ''' </summary>
    Private Sub PopulateFolderList(ByVal folders As List(Of CheckedFolder))
        sourceFolders = New List(Of FolderLocation)
        ' EndUpdate sits in Finally, so the list is not left suspended if adding a row throws.
        folderList.BeginUpdate()
        Try
            folderList.Clear()
            For Each checkedFolder As CheckedFolder In folders
                If checkedFolder.Checked Then
                    If Not checkedFolder.Path.Location.StartsWith("::") Then
                        sourceFolders.Add(checkedFolder.Path)
                    Else
                        Dim libraryPaths As List(Of FolderLocation) = FolderManager.GetShellLibraryFolderPaths(checkedFolder.Path)
                        If libraryPaths IsNot Nothing Then
                            sourceFolders.AddRange(libraryPaths)
                        End If
                    End If
                End If
                folderList.AddItem(New ListViewItemData(New String() {"", checkedFolder.Path.ToString}, checkedFolder.Path, checkedFolder.Checked))
            Next
        Finally
            folderList.EndUpdate()
        End Try
        actionButton.Enabled = (folderList.ItemCount > 0)
    End Sub

#End Region

#Region "Control Events"

    ''' <summary>
    ''' Recounts the ticked rows after each change, so the action button is enabled only while at
    ''' least one folder is ticked.
    ''' </summary>
    Private Sub folderList_ItemCheckedChanged(ByVal sender As Object, ByVal e As Controls.ItemEventArgs)
        Dim checkedFolderCount As Integer = 0
        For i As Integer = 0 To folderList.ItemCount - 1
            If folderList(i).Checked Then
                checkedFolderCount += 1
            End If
        Next
        actionButton.Enabled = checkedFolderCount > 0
    End Sub

    Private Sub chooseFolders_Click(ByVal sender As Object, ByVal e As EventArgs)
        SelectSourceLocations(Localisation.GetTranslation("Scan.msg.ChFo", "Choose Folders..."))
    End Sub

    ''' <summary>
    ''' Seeds the selector with the ticked rows only. On OK it rebuilds the list from the values
    ''' held in that same collection afterwards. On cancel it returns False and leaves the list and
    ''' sourceFolders unchanged.
    ''' </summary>
    Private Function SelectSourceLocations(ByVal title As String) As Boolean
        Using selector As New FolderSelector(parentDialog, New Point(parentDialog.Left + 20, parentDialog.Top + 20), title, Localisation.GetTranslation("Scan.msg.Sfcmtattl", "Select folders containing music to add to the library"))
            Dim folders As FolderLocationCollection = New FolderLocationCollection
            For i As Integer = 0 To folderList.ItemCount - 1
                Dim item As Controls.ListView.ListViewItem = folderList(i)
                If item.Checked Then
                    folders.Add(CType(item.Tag, FolderLocation))
                End If
            Next
            selector.Load(folders, DriveCategories.All)
            If selector.ShowDialog() <> DialogResult.OK Then
                Return False
            End If
            PopulateFolderList(GetCheckedFolders(folders.GetValues))
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Ticking opens the file-types dialog straight away. Unticking only disables the button; the
    ''' saved exclusions are cleared when the scan starts.
    ''' </summary>
    Private Sub restrictTypes_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        Me.restrictTypesButton.Enabled = Me.restrictTypes.Checked
        If Me.restrictTypes.Checked Then
            ConfigureRestrictedFileTypes()
        End If
    End Sub

    Private Sub restrictTypesButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ConfigureRestrictedFileTypes()
    End Sub

    ''' <summary>
    ''' After the dialog closes, the checkbox is re-synced to whether any types are excluded. If the
    ''' user leaves the list empty, the box unticks, and the handler then only disables the button
    ''' because Checked is now False.
    ''' </summary>
    Private Sub ConfigureRestrictedFileTypes()
        Using dlg As New FileTypesDialog(New Point(parentDialog.Left + restrictTypesButton.Right + 10, parentDialog.Top + restrictTypesButton.Top - 50))
            dlg.ShowDialog(Me)
            Me.restrictTypes.Checked = Settings.OrganisationSettings.ExcludeFileTypes.Count > 0
        End Using
    End Sub

    ''' <summary>
    ''' While a scan is active, the taskbar activity is marked finished with a False first argument,
    ''' the same value OnImportCompleted passes when a scan fails.
    ''' </summary>
    Private Sub closeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Me.IsActive Then
            TaskBar.SetActivityCompleted(False, True)
        End If
        OnPanelClosing(DialogResult.Cancel)
    End Sub

    ''' <summary>
    ''' When the files are to be organised into the library, a missing root music folder stops
    ''' everything: nothing is saved and no task starts. Otherwise the options are saved, the ticked
    ''' rows are stored and expanded into sourceFolders, the panel is locked into its busy state,
    ''' and the worker is queued.
    ''' </summary>
    Private Sub actionButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim musicFolder As FolderLocation = Library.PrimaryRootFolder(MediaCategory.Music)
        If addToLibrary.Checked AndAlso Library.KeepOrganised AndAlso Not Win32.NativeIO.Directory.Exists(musicFolder) Then
            ConfirmationDialog.ShowError(String.Format(Localisation.GetTranslation("Main.msg.Trmfnleant", "The root music folder ""{0}"" no longer exists and needs to be updated in the Library preferences"), musicFolder.ToString))
            Exit Sub
        End If

        Settings.OrganisationSettings.AddNewImportedFilesToInbox = addToInbox.Checked
        Settings.OrganisationSettings.ImportPlaylists = importPlaylists.Checked
        Settings.OrganisationSettings.ImportVideoFiles = includeVideoFiles.Checked
        Library.Settings.FolderMonitor.DetectDuplicates = detectDuplicates.Checked
        ' Unticking restrictTypes empties the saved exclusion list here, so GetAssessment then
        ' receives an empty array of excluded types.
        If Not restrictTypes.Checked Then
            Settings.OrganisationSettings.ExcludeFileTypes.Clear()
        End If

        ' Rebuilt from the ticked rows with shell libraries expanded. The ticked rows themselves are
        ' saved as LastScannedFolders.
        sourceFolders.Clear()
        Dim checkedLocations As New List(Of FolderLocation)
        For i As Integer = 0 To folderList.ItemCount - 1
            Dim item As Controls.ListView.ListViewItem = folderList(i)
            If item.Checked Then
                Dim folder As FolderLocation = CType(item.Tag, FolderLocation)
                checkedLocations.Add(folder)
                ' Uses the same "::" expansion as PopulateFolderList, repeated because rows may
                ' have been ticked or unticked since the list was built.
                If Not folder.Location.StartsWith("::") Then
                    sourceFolders.Add(folder)
                Else
                    Dim libraryPaths As List(Of FolderLocation) = FolderManager.GetShellLibraryFolderPaths(folder)
                    If libraryPaths IsNot Nothing Then
                        sourceFolders.AddRange(libraryPaths)
                    End If
                End If
            End If
        Next
        Library.Settings.LastScannedFolders = checkedLocations

        Settings.GuiSettings.AutoMinimiseDialogWindow = Me.autoMinimise.Checked

        ' Busy state: the options are disabled, the action button is hidden and the close button
        ' becomes Cancel. On failure OnImportCompleted partly reverses this; on success the panel
        ' closes.
        Me.Cursor = Cursors.WaitCursor
        Me.IsActive = True
        Me.chooseFolders.Enabled = False
        Me.importPlaylists.Enabled = False
        Me.detectDuplicates.Enabled = False
        Me.addToInbox.Enabled = False
        Me.addToLibrary.Enabled = False
        Me.actionButton.Visible = False
        Me.processingMessage.Text = ""
        Me.processingMessage.Visible = True
        Me.autoMinimise.Visible = False
        ' Minimising is allowed only during the scan; the failure path in OnImportCompleted turns
        ' it off again.
        parentDialog.MinimizeBox = True
        Me.closeButton.Cursor = Cursors.Default
        Me.closeButton.Text = Localisation.CancelValue
        ' Auto-minimise hides the dialog and activates the main window; the failure path in
        ' OnImportCompleted shows the dialog again.
        If Me.autoMinimise.Checked Then
            parentDialog.Visible = False
            MusicBeeApplication.ActiveWindow.Activate()
        End If

        ' OnImportCompleted is registered as the completion callback. ExecuteImportAssessment
        ' casts the argument it receives to TaskManager.TaskParameters to reach its task.
        task = TaskManager.CreateTaskThread(parentDialog, AddressOf OnImportCompleted)
        task.Enqueue(AddressOf ExecuteImportAssessment, Nothing)
    End Sub

    ''' <summary>
    ''' Runs on the task thread, so text shown in the panel goes through ShowProcessingMessage. Its
    ''' steps are: assess, count, reconcile cached files, optionally reroute duplicates, import, and
    ''' optionally apply ReplayGain. An abort exception is swallowed, and any other exception is
    ''' logged against the task item.
    ''' </summary>
    Private Sub ExecuteImportAssessment(ByVal parameters As Object)
        Dim preparationTaskItem As Integer = CType(parameters, TaskManager.TaskParameters).Task.LogNewTaskItem(Localisation.GetTranslation("Scan.msg.Imfi", "Importing files"))
        Try
            TaskBar.SetActivityProgress(0)
            Dim dateModifiedList As Dictionary(Of Url, Date)
            ' dateModifiedList is declared without a value and handed to GetAssessment; its keys
            ' are then used as the set of files found on disk.
            Dim actions As New List(Of ReorganisationAction)(Library.Import.GetAssessment(sourceFolders, Settings.OrganisationSettings.ImportPlaylists, Settings.OrganisationSettings.ImportVideoFiles, Settings.OrganisationSettings.AddNewImportedFilesToInbox, Settings.OrganisationSettings.ExcludeFileTypes.ToArray, True, dateModifiedList))
            ' The counters are reset for each run. For example, the actions AddPlaylist, None,
            ' Rescan, X with NotReorganised, and Y give 1 playlist, 1 updated, 2 new files and 1
            ' missing-tags file.
            newPlaylistCount = 0
            newFileCount = 0
            updatedCount = 0
            missingTagsFileCount = 0
            Dim dateModifiedHistory As New Dictionary(Of FolderLocation, FileDateModifiedInfo())(FolderLocationComparer.OrdinalIgnoreCase)
            For Each action As ReorganisationAction In actions
                Select Case action.Action
                    Case ReorganisationActions.AddPlaylist
                        newPlaylistCount += 1
                    Case ReorganisationActions.None
                    Case ReorganisationActions.Rescan
                        updatedCount += 1
                    Case Else
                        newFileCount += 1
                        If (action.Issues And ReorganisationIssues.NotReorganised) = ReorganisationIssues.NotReorganised Then
                            missingTagsFileCount += 1
                        End If
                End Select
            Next

            ' Reconciles the cached files with the scan. Folders are tried from last to first, the
            ' first folder that contains a file decides its case, and Exit For ensures a file
            ' under nested folders is handled only once.
            Me.anyStatusChange = False
            Dim files As MediaFile() = FileManager.GetCachedFiles()
            Dim driveMap As Dictionary(Of String, Boolean) = Nothing
            Dim folders As FolderLocation() = sourceFolders.ToArray
            Dim missingFiles As New List(Of MediaFile)
            For Each cachedFile As MediaFile In files
                For i As Integer = folders.Length - 1 To 0 Step -1
                    If folders(i).IsParentOf(cachedFile.Url) Then
                        If dateModifiedList.ContainsKey(cachedFile.Url) Then
                            If cachedFile.IsMissing Then
                                Me.anyStatusChange = True
                                cachedFile.Status = MediaFileStatus.Opened
                            End If
                        ElseIf Not Settings.OrganisationSettings.ImportVideoFiles AndAlso File.IsVideoFile(cachedFile.Url) OrElse cachedFile.Status = MediaFileStatus.NotAccessible Then
                            'do nothing
                        Else
                            ' The drive states are fetched lazily, at most once per run, and only
                            ' when some file is absent from the scan results.
                            If driveMap Is Nothing Then
                                driveMap = StorageManager.GetDrivesWithState(False)
                            End If
                            If Not StorageManager.IsDriveReady(cachedFile.Url, driveMap) Then
                                Me.anyStatusChange = True
                                cachedFile.Status = MediaFileStatus.NotAccessible
                            Else
                                If cachedFile.Category <> MediaCategory.None Then
                                    Me.deadFiles.Add(cachedFile)
                                Else
                                    missingFiles.Add(cachedFile)
                                End If
                                Me.anyStatusChange = True
                                cachedFile.Status = MediaFileStatus.NotFound
                            End If
                        End If
                        Exit For
                    End If
                Next
            Next
            ' Uncategorised missing files are unlinked only after every cached file has been
            ' checked.
            For Each file As MediaFile In missingFiles
                FileManager.RemoveLink(file)
            Next

            ' With nothing new or updated, only the message is shown; no import runs, and the task
            ' item is still logged as completed.
            If Me.newFileCount = 0 AndAlso Me.newPlaylistCount = 0 AndAlso Me.updatedCount = 0 Then
                ShowProcessingMessage(Localisation.GetTranslation("Scan.msg.Nnff", "No new files found..."))
            Else

                ' filesToCheck is sized by newFileCount and filled from exactly the actions
                ' counted in it, in action order. The second pass walks the actions in the same
                ' order to map each isDupArray entry back. For example, Rescan, A, AddPlaylist, B
                ' gives filesToCheck A, B, and a result of False, True sends B to the inbox.
                If Library.Settings.FolderMonitor.DetectDuplicates Then
                    Me.newDuplicatesCount = 0
                    Dim filesToCheck As MediaFile() = New MediaFile(newFileCount - 1) {}
                    Dim index As Integer = 0

                    For Each action As ReorganisationAction In actions
                        Select Case action.Action
                            Case ReorganisationActions.None, ReorganisationActions.AddPlaylist, ReorganisationActions.Rescan
                            Case Else
                                Dim mediaFile As MediaFile = action.File
                                filesToCheck(index) = mediaFile
                                ' Clears any earlier duplicate flag, so only this run's result
                                ' stands.
                                mediaFile.IsDuplicate = False
                                index += 1
                        End Select
                    Next

                    Dim isDupArray As Boolean() = Library.GetDuplicates(filesToCheck)
                    ' If GetDuplicates returns Nothing, no action is changed and
                    ' newDuplicatesCount stays 0.
                    If isDupArray IsNot Nothing Then
                        index = 0
                        For Each action As ReorganisationAction In actions
                            Select Case action.Action
                                Case ReorganisationActions.None, ReorganisationActions.AddPlaylist, ReorganisationActions.Rescan
                                Case Else
                                    If isDupArray(index) Then
                                        Me.newDuplicatesCount += 1
                                        action.Action = ReorganisationActions.MoveToInbox
                                        action.File.IsDuplicate = True
                                    End If
                                    index += 1
                            End Select
                        Next
                    End If
                End If

                ShowProcessingMessage(Localisation.GetTranslation("Scan.msg.Imfi.2", "Importing files..."))

                ' Kept index-aligned with actions so that the index-based error and progress
                ' handlers can find the url.
                Me.fileUrls = New Url(actions.Count - 1) {}
                For i As Integer = 0 To fileUrls.Length - 1
                    fileUrls(i) = actions(i).SourceUrl
                Next
                ' The progress handler is attached only when files are organised into the library.
                ' This matches the assessment progress, which then fills only the first half of
                ' the bar.
                If Not Settings.OrganisationSettings.AddNewImportedFilesToInbox AndAlso Library.KeepOrganised Then
                    AddHandler FileOrganisation.BeginFileReorganisation, AddressOf LibraryOrganisation_BeginFileReorganisation
                End If
                AddHandler FileOrganisation.ErrorFileReorganisation, AddressOf LibraryOrganisation_Error
                AddHandler FileOrganisation.ErrorPlaylistReorganisation, AddressOf LibraryOrganisation_Error
                ' Finally resets the flag and detaches the handlers even if ImportFiles throws, so
                ' a later scan does not attach them a second time.
                Library.IsImportInProgress = True
                Try
                    Library.Import.ImportFiles(actions)
                Finally
                    Library.IsImportInProgress = False
                    If Not Settings.OrganisationSettings.AddNewImportedFilesToInbox AndAlso Library.KeepOrganised Then
                        RemoveHandler FileOrganisation.BeginFileReorganisation, AddressOf LibraryOrganisation_BeginFileReorganisation
                    End If
                    RemoveHandler FileOrganisation.ErrorFileReorganisation, AddressOf LibraryOrganisation_Error
                    RemoveHandler FileOrganisation.ErrorPlaylistReorganisation, AddressOf LibraryOrganisation_Error
                End Try
                ' Covers the same actions as the new-file count, including duplicates that were
                ' rerouted to MoveToInbox, because those fall into Case Else.
                If Settings.TaggingSettings.MetaData.AutoSaveReplayGainTags AndAlso Not Settings.OrganisationSettings.AddNewImportedFilesToInbox Then
                    Dim reorganisedFiles As New List(Of MediaFile)
                    For Each action As ReorganisationAction In actions
                        Select Case action.Action
                            Case ReorganisationActions.None, ReorganisationActions.AddPlaylist, ReorganisationActions.Rescan
                            Case Else
                                reorganisedFiles.Add(action.File)
                        End Select
                    Next
                    File.ReplayGain.ApplyReplayGain(reorganisedFiles, Nothing, True)
                End If

            End If

            CType(parameters, TaskManager.TaskParameters).Task.LogTaskStatus(preparationTaskItem, TaskManager.TaskItemStatus.Completed, True)
        Catch ex As Threading.ThreadAbortException
        Catch ex As Exception
            ErrorHandler.LogError(ex)
            CType(parameters, TaskManager.TaskParameters).Task.LogTaskException(preparationTaskItem, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Counts as a success only when the task completed normally and errorList is empty. It offers
    ''' dead files for removal, builds the summary text, refreshes the library or inbox and the
    ''' playlists, and then either closes the panel or shows it again with errors logged.
    ''' </summary>
    Private Sub OnImportCompleted(ByVal sender As TaskManager.TaskThread, ByVal normalCompletion As Boolean)
        Me.IsActive = False
        Me.task = Nothing

        TaskBar.SetActivityCompleted(normalCompletion AndAlso Me.errorList.Count = 0, True)

        If deadFiles.Count > 0 Then
            FileHelper.PromptRemoveDeadFiles("Folder scan", deadFiles, "")
        End If

        Dim promptText As String = ""
        If newFileCount = 0 Then
            promptText = Localisation.GetTranslation("Scan.msg.Frac-nnff", "File rescan/ add completed - no new files found")
        Else
            ' The added figure excludes duplicates. For example, 5 new files of which 2 are
            ' duplicates reports 3 added and then 2 sent to Inbox.
            promptText = String.Format(Localisation.GetTranslation("Scan.msg.Frac-a", "File rescan/ add completed - {0} added"), StringHelper.GetCountPrompt(ItemType.NewFile, newFileCount - newDuplicatesCount))
            If newDuplicatesCount > 0 Then
                promptText += String.Format(Localisation.GetTranslation("Scan.msg.,0ndp", ", {0} sent to Inbox"), newDuplicatesCount)
            End If
        End If
        If newPlaylistCount > 0 Then
            promptText += ", " + If(newPlaylistCount = 1, "1 playlist added", newPlaylistCount & " playlists added")
        End If
        promptText += If(updatedCount = 0, "", ", " + String.Format(Localisation.GetTranslation("Main.msg.0up", "{0} updated"), updatedCount))
        If missingTagsFileCount > 0 Then
            promptText += "  -  " + String.Format(Localisation.GetTranslation("Main.msg.0norgdmta", "{0} not reorganised due to missing tags."), StringHelper.GetCountPrompt(ItemType.File, missingTagsFileCount))
            If Settings.GuiSettings.ConfirmationOptions.PromptWarnMissingTags Then
                ConfirmationDialog.ShowPrompt(MessageBoxIcon.Exclamation, String.Format(Localisation.GetTranslation("Main.msg.0norgdmta", "{0} not reorganised due to missing tags."), StringHelper.GetCountPrompt(ItemType.File, missingTagsFileCount)) & Environment.NewLine & Localisation.GetTranslation("Main.msg.fiarlateoel", "[filenames are listed at the end of the error log: Help/ Support/ View Error Log]"), MessageBoxButtons.OK, DialogResult.OK, Localisation.GetTranslation("Main.msg.dnshmeaga", "do not show this message again"), Settings.GuiSettings.ConfirmationOptions.PromptWarnMissingTags)
            End If
        End If
        ' A status change alone, with nothing added, still refreshes the view. Whether the library
        ' or the inbox is refreshed depends on where the new files were sent.
        If newFileCount > 0 OrElse updatedCount > 0 OrElse anyStatusChange Then
            MusicBeeMain.OnNotifyContentInvalidated(New ContentLocation(If(Not Settings.OrganisationSettings.AddNewImportedFilesToInbox, ContentType.Library, ContentType.Inbox)))
        End If
        If newPlaylistCount > 0 Then
            MusicBeeMain.OnNotifyPlaylistsAdded()
        End If
        If normalCompletion AndAlso errorList.Count = 0 Then
            MusicBeeMain.StatusActivityText = promptText
            OnPanelClosing(DialogResult.OK)
        Else
            MusicBeeMain.StatusActivityText = Localisation.GetTranslation("Scan.msg.Fiscfa", "File scan failed")
            ' On failure the dialog is shown again, with the summary text, a Close button and a
            ' normal cursor, so that the user can read the result.
            parentDialog.MinimizeBox = False
            parentDialog.Visible = True
            processingMessage.Text = promptText
            closeButton.Text = Localisation.CloseValue
            Cursor = Cursors.Default
            If errorList.Count <> 0 Then
                For i As Integer = 0 To errorList.Count - 1
                    Dim item As KeyValuePair(Of Url, Exception) = errorList(i)
                    ErrorHandler.LogMessage("Unable to scan: " & item.Key.ToString & " - " & item.Value.GetType.ToString & ":" & item.Value.Message)
                Next
            End If
            ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Scan.msg.Eodtfs-pst", "Errors occurred during the file scan - please see the log in the Help/ Support/ View Error Log menu"))
        End If
    End Sub

    ''' <summary>
    ''' Updates the status only on even counts, which halves the updates. For example, counts 1 to 4
    ''' update at 2 and 4, with thousands separators.
    ''' </summary>
    Private Sub FileManager_ScanStarted(ByVal url As Url, ByVal count As Integer, ByVal total As Integer)
        If count Mod 2 = 0 Then
            task.SetStatusMessage(String.Format(Localisation.GetTranslation("Scan.msg.Ro", "Rescanning {0} of {1}"), count.ToString("#,##0"), total.ToString("#,##0")))
        End If
    End Sub

    ''' <summary>
    ''' Reports only on even scanned counts. Progress is scaled to 50 when reorganisation follows,
    ''' and to 100 otherwise, using integer division. For example, 30 of 120 scanned with
    ''' reorganisation gives 30*50\120 = 12.
    ''' </summary>
    Private Sub LibraryOrganisation_AssessingFile(ByVal url As Url, ByVal scannedCount As Integer, ByVal totalCount As Integer, ByVal newCount As Integer)
        If scannedCount Mod 2 = 0 Then
            If scannedCount = 0 Then
                task.SetStatusMessage(Localisation.GetTranslation("Scan.msg.Scanning...", "Scanning..."))
            ElseIf newCount = 0 Then
                task.SetStatusMessage(String.Format(Localisation.Scanning, scannedCount.ToString("#,##0"), totalCount.ToString("#,##0")))
            Else
                task.SetStatusMessage(String.Format(Localisation.Scanning, scannedCount.ToString("#,##0"), totalCount.ToString("#,##0")) + "/  " + StringHelper.GetCountPrompt(ItemType.NewFile, newCount))
            End If
            TaskBar.SetActivityProgress(scannedCount * If(Not Settings.OrganisationSettings.AddNewImportedFilesToInbox AndAlso Library.KeepOrganised, 50, 100) \ totalCount)
        End If
    End Sub

    ''' <summary>
    ''' Each assessment failure is logged and also collected, so the completion step reports the
    ''' scan as failed.
    ''' </summary>
    Private Sub LibraryOrganisation_AssessmentFailed(ByVal url As Url, ByVal ex As Exception)
        ErrorHandler.LogError(ex)
        errorList.Add(New KeyValuePair(Of Url, Exception)(url, ex))
    End Sub

    ''' <summary>
    ''' Fills the second half of the bar. For example, index 10 of 40 files gives 50 + 500\40 = 62.
    ''' </summary>
    Private Sub LibraryOrganisation_BeginFileReorganisation(ByVal index As Integer)
        TaskBar.SetActivityProgress(50 + index * 50 \ fileUrls.Length)
    End Sub

    ''' <summary>
    ''' An index outside fileUrls is still logged, but it cannot be mapped to a url, so it does not
    ''' enter errorList or on its own fail the scan.
    ''' </summary>
    Private Sub LibraryOrganisation_Error(ByVal index As Integer, ByVal ex As Exception)
        ErrorHandler.LogError(ex)
        If index >= 0 AndAlso index < fileUrls.Length Then
            errorList.Add(New KeyValuePair(Of Url, Exception)(fileUrls(index), ex))
        End If
    End Sub

    ''' <summary>
    ''' Of the two overloads, this one is bound to whichever FileOrganisation event delegate
    ''' supplies a Url instead of an index.
    ''' </summary>
    Private Sub LibraryOrganisation_Error(ByVal url As Url, ByVal ex As Exception)
        ErrorHandler.LogError(ex)
        errorList.Add(New KeyValuePair(Of Url, Exception)(url, ex))
    End Sub

    ''' <summary>
    ''' Called from the task thread, so the label is updated through MusicBeeApplication.Invoke
    ''' instead of directly.
    ''' </summary>
    Private Sub ShowProcessingMessage(ByVal message As String)
        MusicBeeApplication.Invoke(New MethodInvoker(Sub()
                                                         processingMessage.Text = message
                                                     End Sub))
    End Sub

#End Region

End Class
