' Lets the user pick up to four source and backup folder pairs, with row 0 always taking the
' library folder as its source, and mirrors each source into its backup folder on a background
' task. StartBackup_Click builds the mappings and rejects nested targets, inaccessible drives and
' targets that hold library tracks. It then stores the result in folderMappings and starts
' RunBackup through BackgroundRunner. RunBackup compares file lists and timestamps, deletes backup
' files that have no source, copies new or changed files and reindexes the folders it deleted
' from. BackupFinished then notifies subscribers added through AddBackupCompleted and closes the
' form, or reports the error.
Imports System.Threading

''' <summary>
''' Backup form class
''' </summary>
Partial Friend Class BackupForm

    ''' <summary>
    ''' Multicast delegate that only AddBackupCompleted and RemoveBackupCompleted change;
    ''' BackupFinished reads it once before invoking it.
    ''' </summary>
    Private backupCompletedHandlers As EventHandler
    ''' <summary>
    ''' Set to True when the task starts and cleared by CancelBackup or BackupFinished; CancelBackup
    ''' acts only while it is True.
    ''' </summary>
    Public IsRunning As Boolean
    Private ReadOnly progressDisplay As ProgressDialog
    Private ReadOnly driveLabels As TextLabel()
    ''' <summary>
    ''' Indexed by row; StartBackup_Click reads rows 0 to 3, so this array and backupFolderBoxes
    ''' need at least four entries.
    ''' </summary>
    Private ReadOnly sourceFolderBoxes As TextBoxControl()
    Private ReadOnly backupFolderBoxes As TextBoxControl()
    ''' <summary>
    ''' Validated mappings handed from StartBackup_Click to RunBackup, which reads them on the
    ''' background task.
    ''' </summary>
    Private folderMappings As ItemPair()
    ''' <summary>
    ''' Id returned by BackgroundRunner.StartTask, kept so CancelBackup can stop that task.
    ''' </summary>
    Private backgroundTaskId As Integer
    ''' <summary>
    ''' Set by RunBackup when it fails; BackupFinished appends its message to the error notice.
    ''' </summary>
    Private lastError As Exception
    Private warningLabel As TextLabel

#Region "Events"

    ''' <summary>
    ''' Compare-and-swap loop: it combines the handler with the snapshot it read and publishes the
    ''' result only if the field still holds that snapshot, so two concurrent adds cannot overwrite
    ''' each other.
    ''' </summary>
    Public Sub AddBackupCompleted(handler As EventHandler)
        Dim current As EventHandler = backupCompletedHandlers
        Dim previous As EventHandler
        Do
            previous = current
            Dim combined As EventHandler = DirectCast([Delegate].Combine(previous, handler), EventHandler)
            ' CompareExchange returns what the field held; if that is not previous, another thread
            ' changed it and the loop retries with the newer list.
            current = Interlocked.CompareExchange(backupCompletedHandlers, combined, previous)
        Loop While current IsNot previous
    End Sub

    ''' <summary>
    ''' Same retry loop as AddBackupCompleted; removing a handler that is not in the list leaves it
    ''' unchanged, and removing the last one leaves Nothing.
    ''' </summary>
    Public Sub RemoveBackupCompleted(handler As EventHandler)
        Dim current As EventHandler = backupCompletedHandlers
        Dim previous As EventHandler
        Do
            previous = current
            Dim remaining As EventHandler = DirectCast([Delegate].Remove(previous, handler), EventHandler)
            current = Interlocked.CompareExchange(backupCompletedHandlers, remaining, previous)
        Loop While current IsNot previous
    End Sub

#End Region

    ''' <summary>
    ''' IsRunning is cleared first, so a second call does nothing; taskbar progress is reset and the
    ''' runner is asked to cancel the stored task.
    ''' </summary>
    Public Sub CancelBackup()
        If IsRunning Then
            IsRunning = False
            TaskbarIntegration.ScheduleProgressReset(False, False)
            BackgroundRunner.CancelTask(backgroundTaskId)
        End If
    End Sub

    ''' <summary>
    ''' Clearing the field after Dispose makes repeated calls harmless.
    ''' </summary>
    Private Sub RemoveWarningLabel()
        If warningLabel IsNot Nothing Then
            warningLabel.Dispose()
            warningLabel = Nothing
        End If
    End Sub

    Private Sub WarningLabel_Click(sender As Object, e As EventArgs)
        RemoveWarningLabel()
        ' Clicking the warning also selects the text of source row 1.
        sourceFolderBoxes(1).SelectText()
    End Sub

    Private Sub DismissWarning_Click(sender As Object, e As EventArgs)
        RemoveWarningLabel()
    End Sub

    Private Sub SelectSourceFolder_Click(sender As Object, e As EventArgs)
        RemoveWarningLabel()
        ' The browse button sits inside the folder box, so its Parent is the box whose text is
        ' read and replaced; an empty box starts browsing at My Music.
        Dim folderBox As Control = DirectCast(sender, Control).Parent
        Using browser As New SpecialFolderBrowser()
            browser.Description = Localiser.GetText("LBck.msg.Ctsftwbb", "Choose the source folder that will be backed up")
            browser.SelectedFolder = CType(If(folderBox.Text.Length = 0, FolderPath.GetSpecialFolderPath(Environment.SpecialFolder.MyMusic), folderBox.Text), FolderPath)
            If browser.ShowDialog(Me) = DialogResult.OK Then
                folderBox.Text = CStr(browser.SelectedFolder)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The row index comes from the Tag of the parent box. The dialog repeats until a folder passes
    ''' every check or the user cancels, and cancelling leaves the box unchanged.
    ''' </summary>
    Private Sub SelectBackupFolder_Click(sender As Object, e As EventArgs)
        Dim index As Integer
        Dim folderBox As Control = DirectCast(sender, Control).Parent
        index = DirectCast(folderBox.Tag, Integer)
        Using browser As New SpecialFolderBrowser()
            browser.Description = String.Format(Localiser.GetText("LBck.msg.Sttdaffff", "Choose the backup folder for files from {0}"), sourceFolderBoxes(index).Text)
            browser.SelectedFolder = CType(If(folderBox.Text.Length = 0, FolderPath.GetSpecialFolderPath(Environment.SpecialFolder.MyComputer), folderBox.Text), FolderPath)
            Dim selected As FolderPath
            Do
                If browser.ShowDialog(Me) <> DialogResult.OK Then
                    Return
                End If
                ' Row 0 is checked against the library folder, because its mapping always uses the
                ' library as source whatever its source box says.
                Dim sourceFolder As FolderPath = If(index = 0, AppEnvironment.LibraryFolder, New FolderPath(sourceFolderBoxes(index).Text))
                selected = browser.SelectedFolder
                If selected.IsUnder(sourceFolder) Then
                    MessageDialog.ShowError("The backup folder cannot be in the source folder")
                ElseIf index > 0 AndAlso selected = backupFolderBoxes(0).Text Then
                    MessageDialog.ShowError(Localiser.GetText("LBck.msg.TbfcbLSf", "The backup folder cannot be the same as the Library Settings backup folder"))
                ElseIf Not (selected <> backupFolderBoxes(index).Text) OrElse CheckBackupFolder(selected) Then
                    Exit Do
                End If
            Loop
            folderBox.Text = CStr(selected)
        End Using
    End Sub

    ''' <summary>
    ''' Rechecks a folder typed by hand; the result is ignored, so only the messages appear.
    ''' </summary>
    Private Sub BackupFolder_TextChanged(sender As Object, e As TrackChangedEventArgs)
        If e.IsChanged() Then
            CheckBackupFolder(CType(DirectCast(sender, TextBoxControl).Text, FolderPath))
        End If
    End Sub

    ''' <summary>
    ''' Returns True for an empty path without checking. A non-empty folder only shows a warning and
    ''' still returns True. Any exception from the emptiness check is reported as an inaccessible
    ''' drive and returns False.
    ''' </summary>
    Private Function CheckBackupFolder(folder As FolderPath) As Boolean
        If Not folder.IsEmpty() Then
            Try
                If Not FileServices.FileServices.FileSearch.IsFolderEmpty(folder, False) Then
                    MessageDialog.ShowInformation(Localiser.GetText("LBck.msg.Wtsfine", "WARNING: the selected folder is not empty. Existing files might be deleted if the equivalent file does not exist in the source folder."))
                End If
            Catch ex As Exception
                MessageDialog.ShowError(String.Format(Localiser.GetText("LBck.msg.DriNotRe", "Drive {0} is not accessible"), folder))
                Return False
            End Try
        End If
        Return True
    End Function

    Private Sub StartBackup_Click(sender As Object, e As EventArgs)
        ' Blocked because RunBackup finds changed files by comparing modification times.
        If TagSettings.PreserveTimestamp Then
            MessageDialog.ShowInformation(Localiser.GetText("LBck.msg.Yntuufmti", "You need to untick ""dont update file modification time"" in Tags(1) preferences - otherwise MusicBee will be unable to detect updated files for backup."))
            Return
        End If
        Dim mappings As New List(Of ItemPair)
        Dim hasBackupFolder As Boolean = False
        ' Row 0 is always added, even with an empty backup box. Rows 1 to 3 are added only when
        ' both boxes are filled. hasBackupFolder needs some row with both boxes filled, so row 0
        ' with only a backup folder still ends in the error below.
        For index As Integer = 0 To 3
            Dim isComplete As Boolean = sourceFolderBoxes(index).Text.Length > 0 AndAlso backupFolderBoxes(index).Text.Length > 0
            If isComplete Then
                hasBackupFolder = True
            End If
            If index = 0 Then
                mappings.Add(New ItemPair(AppEnvironment.LibraryFolder, New FolderPath(backupFolderBoxes(0).Text)))
            ElseIf isComplete Then
                mappings.Add(New ItemPair(New FolderPath(sourceFolderBoxes(index).Text), New FolderPath(backupFolderBoxes(index).Text)))
            End If
        Next
        ' Every ordered pair of targets is compared, so a parent target is caught whichever row
        ' holds it.
        For outer As Integer = 0 To mappings.Count - 1
            For inner As Integer = 0 To mappings.Count - 1
                If inner <> outer Then
                    If mappings(inner).Target.IsUnderPathString(CType(mappings(outer).Target, FilePath2)) Then
                        Dim message As String = Localiser.GetText("LBck.msg.Etfcbasf", """{0}"" is the parent folder of one of the other target folders and will conflict when performing the backup.")
                        MessageDialog.ShowError(String.Format(message, mappings(inner).Target.ToString()))
                        Return
                    End If
                End If
            Next
        Next
        ' Saved before the drive and library checks, so the mappings are stored even if a later
        ' check rejects them.
        OrganisationSettings.FolderMappings = mappings
        Dim libraryFiles As List(Of MediaFile) = TrackLibrary.GetTracks(False)
        ' Mappings with an empty target are skipped; for the rest, both drives must be accessible
        ' and no library track may lie under the target.
        For mappingIndex As Integer = 0 To mappings.Count - 1
            Dim mapping As ItemPair = mappings(mappingIndex)
            If Not mapping.Target.IsEmpty() Then
                If Not DeviceRegistry.GetItemForPath(mapping.Source).IsAccessible() Then
                    MessageDialog.ShowError(String.Format(Localiser.GetText("LBck.msg.DriNotRe", "Drive {0} is not accessible"), mapping.Source.GetRoot()))
                    Return
                End If
                If Not DeviceRegistry.GetItemForPath(mapping.Target).IsAccessible() Then
                    MessageDialog.ShowError(String.Format(Localiser.GetText("LBck.msg.DriNotRe", "Drive {0} is not accessible"), mapping.Target.GetRoot()))
                    Return
                End If
                For Each libraryFile As MediaFile In libraryFiles
                    If mapping.Target.IsUnderPathString(libraryFile.Path) Then
                        MessageDialog.ShowError(String.Format("The backup folder '{0}' cannot be the parent folder of files already in your library", mapping.Target))
                        Return
                    End If
                Next
            End If
        Next
        If Not hasBackupFolder Then
            MessageDialog.ShowError(Localiser.GetText("LBck.msg.Tbfnts", "A backup folder needs to be selected"))
            Return
        End If
        ' From here the backup is committed: the start button and auto-minimise box are disabled
        ' and Cancel becomes a stop button.
        folderMappings = mappings.ToArray()
        Settings.AutoMinimiseForm = chkAutoMinimise.Checked
        IsRunning = True
        chkAutoMinimise.EnabledFlag = False
        btnStartBackup.EnabledFlag = False
        progressDisplay.IsBusy = True
        btnCancel.Cursor = Cursors.Default
        btnCancel.Text = Localiser.StopText
        If chkAutoMinimise.Checked Then
            Program.GetActiveForm().Activate()
            progressDisplay.Visible = False
        End If
        ' RunBackup runs on the background task, and its Boolean result is passed to
        ' BackupFinished.
        backgroundTaskId = BackgroundRunner.StartTask(New FilterHandler(AddressOf RunBackup), Nothing, New BoolChangedHandler(AddressOf BackupFinished), Nothing, Nothing, False, progressDisplay, Nothing)
    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs)
        RaiseDialogResult(DialogResult.Cancel)
    End Sub

    ''' <summary>
    ''' Plans everything before touching files: it builds one delete list and one copy list across
    ''' all mappings, then deletes, then copies, then reindexes the folders it deleted from.
    ''' </summary>
    Private Function RunBackup(state As Object) As Boolean
        Dim statusText As String
        BackgroundRunner.SetProgressText(Localiser.GetText("LBck.msg.BainPr", "Backup in Progress"))
        ' The lambda captures statusText itself, not its value, so each InvokeOnUi shows the text
        ' most recently assigned.
        Dim updateStatus As New MethodInvoker(Sub() lblStatus.Text = statusText & "...")
        Dim succeeded As Boolean = False
        Try
            Dim libraryFolder As FolderPath = AppEnvironment.LibraryFolder
            ' The cache, downloads and now-playing subfolders of the library are never backed up.
            Dim excludedFolders As FolderPath() = New FolderPath() {FolderPath.Combine(libraryFolder, "InternalCache"), FolderPath.Combine(libraryFolder, "Downloads"), FolderPath.Combine(libraryFolder, "Now Playing")}
            Dim selection As New TrackSelection()
            Dim filesToCopy As New List(Of KeyValuePair(Of FilePath2, FilePath2))
            Dim filesToDelete As New List(Of FilePath2)
            For mappingIndex As Integer = folderMappings.Length - 1 To 0 Step -1
                Dim mapping As ItemPair = folderMappings(mappingIndex)
                If Not mapping.Target.IsEmpty() Then
                    Dim sourceFiles As New Dictionary(Of FilePath2, FileSnapshot)(PathComparer2.Instance)
                    Dim backupFiles As New HashSet(Of FilePath2)(PathComparer2.Instance)
                    For Each sourceFile As FileSnapshot In FileServices.FileServices.FileSearch.GetFiles(mapping.Source, "*.*", FileServices.SearchOption.AllDirectories, False)
                        Dim sourceFilePath As New FilePath2(CStr(sourceFile.Location))
                        Dim excluded As Boolean = False
                        For folderIndex As Integer = 0 To excludedFolders.Length - 1
                            If excludedFolders(folderIndex).IsUnderPathString(sourceFilePath) Then
                                excluded = True
                                Exit For
                            End If
                        Next
                        ' Also skipped: AlbumArtSmall.jpg and Thumbs.db in any letter case, and
                        ' names starting with "AlbumArt_{" matched case-sensitively.
                        If Not excluded AndAlso String.Compare(sourceFilePath.GetFileName(), "AlbumArtSmall.jpg", StringComparison.OrdinalIgnoreCase) <> 0 AndAlso Not sourceFilePath.GetFileName().StartsWith("AlbumArt_{", StringComparison.Ordinal) AndAlso String.Compare(sourceFilePath.GetFileName(), "Thumbs.db", StringComparison.OrdinalIgnoreCase) <> 0 Then
                            sourceFiles(sourceFilePath) = sourceFile
                        End If
                    Next
                    If FileServices.FileServices.FileSearch.FolderExists(mapping.Target) Then
                        For Each backupFile As FileSnapshot In FileServices.FileServices.FileSearch.GetFiles(mapping.Target, "*.*", FileServices.SearchOption.AllDirectories, False)
                            Dim backupPath As New FilePath2(CStr(backupFile.Location))
                            ' Each backup file is mapped back to the source path with the same
                            ' relative path; with no such source it is queued for deletion,
                            ' otherwise its timestamps are compared.
                            Dim expectedSource As FilePath2 = TempFiles.ResolveFile(mapping.Source, CStr(backupPath.GetRelativeTo(mapping.Target)))
                            Dim sourceSnapshot As FileSnapshot = Nothing
                            If Not sourceFiles.TryGetValue(expectedSource, sourceSnapshot) Then
                                filesToDelete.Add(backupPath)
                            Else
                                Dim sourceTime As DateTime = sourceSnapshot.ModifiedTime
                                ' A MinValue modified time falls back to the created time, on both
                                ' sides.
                                If sourceTime = DateTime.MinValue Then
                                    sourceTime = sourceSnapshot.CreatedTime
                                End If
                                Dim backupTime As DateTime = backupFile.ModifiedTime
                                If backupTime = DateTime.MinValue Then
                                    backupTime = backupFile.CreatedTime
                                End If
                                ' Ticks are 100 ns, so dividing by 10000 gives milliseconds. For
                                ' example, 15,000,000 ticks is 1,500 ms, over 1,000, so the file
                                ' is recopied; a difference of one second or less counts as
                                ' unchanged.
                                If Math.Abs(sourceTime.Ticks - backupTime.Ticks) \ 10000L > 1000L Then
                                    filesToCopy.Add(New KeyValuePair(Of FilePath2, FilePath2)(New FilePath2(CStr(sourceSnapshot.Location)), backupPath))
                                End If
                            End If
                            ' Every existing backup path is recorded, including ones queued for
                            ' deletion, so the next loop only copies sources with no backup file
                            ' yet.
                            backupFiles.Add(backupPath)
                        Next
                    End If
                    For Each sourcePath As FilePath2 In sourceFiles.Keys
                        ' Builds the target path from the source's path relative to the mapping's
                        ' source folder.
                        Dim targetPath As FilePath2 = TempFiles.ResolveFile(mapping.Target, CStr(sourcePath.GetRelativeTo(mapping.Source)))
                        If Not backupFiles.Contains(targetPath) Then
                            filesToCopy.Add(New KeyValuePair(Of FilePath2, FilePath2)(sourcePath, targetPath))
                        End If
                    Next
                End If
            Next
            ' Totals are formatted once with group separators, for example 1234 becomes "1,234".
            Dim deleteTotal As String = filesToDelete.Count.ToString("#,##0")
            Dim changedFolders As New HashSet(Of FolderPath)(PathComparer.Instance)
            For deleteIndex As Integer = 0 To filesToDelete.Count - 1
                statusText = String.Format(Localiser.GetText("LBck.msg.Deleting", "Deleting {0}/ {1} '{2}'"), (deleteIndex + 1).ToString("#,##0"), deleteTotal, filesToDelete(deleteIndex).GetFileName())
                BackgroundRunner.SetProgressText(statusText)
                ' Progress text is always set, but the form's label is updated only when the form
                ' is not auto-minimised.
                If Not Settings.AutoMinimiseForm Then
                    Program.InvokeOnUi(updateStatus)
                End If
                FileServices.FileServices.FileService.DeleteFile(filesToDelete(deleteIndex), True)
                ' The HashSet keeps one entry per folder, however many files were deleted from it.
                changedFolders.Add(filesToDelete(deleteIndex).GetDirectory())
            Next
            Dim copyTotal As String = filesToCopy.Count.ToString("#,##0")
            For copyIndex As Integer = 0 To filesToCopy.Count - 1
                Dim copySource As FilePath2 = filesToCopy(copyIndex).Key
                Dim copyTarget As FilePath2 = filesToCopy(copyIndex).Value
                statusText = String.Format(Localiser.GetText("LBck.msg.C", "Copying {0}/ {1} '{2}'"), (copyIndex + 1).ToString("#,##0"), copyTotal, copySource.GetFileName())
                BackgroundRunner.SetProgressText(statusText)
                If Not Settings.AutoMinimiseForm Then
                    Program.InvokeOnUi(updateStatus)
                End If
                ' The move log file is never copied.
                If copySource <> MoveLog.LogFilePath Then
                    FileServices.FileServices.FileService.CopyFile(copySource, copyTarget, True, False)
                End If
            Next
            Dim foldersToIndex As New List(Of FolderPath)(changedFolders)
            foldersToIndex.Sort(PathComparer.Instance)
            ' Folders are indexed in descending order of PathComparer.
            foldersToIndex.Reverse()
            DeviceRegistry.IndexPaths(selection, foldersToIndex, Nothing)
            succeeded = True
        Catch ex As ThreadAbortException
        Catch ex As Exception
            ' Other exceptions are logged and kept for BackupFinished, and the status label shows
            ' the message; the run returns False.
            ErrorLog.WriteExceptionToLog(ex)
            lastError = ex
            statusText = ex.Message
            Program.InvokeOnUi(updateStatus)
            succeeded = False
        End Try
        Return succeeded
    End Function

    ''' <summary>
    ''' On success it reports completion, notifies subscribers and closes with OK. On failure,
    ''' unless the progress display is being disposed, it restores the controls, makes Cancel a
    ''' Close button and shows the error.
    ''' </summary>
    Private Sub BackupFinished(sender As Object, succeeded As Boolean)
        IsRunning = False
        If succeeded Then
            StatusReporter.ShowStatus(Localiser.GetText("LBck.msg.Bahaco", "Backup has completed"))
            ' Copying the field to a local first means a concurrent RemoveBackupCompleted cannot
            ' make it Nothing between the check and the invoke.
            Dim handlers As EventHandler = backupCompletedHandlers
            If handlers IsNot Nothing Then
                handlers.Invoke(Me, EventArgs.Empty)
            End If
            RaiseDialogResult(DialogResult.OK)
            Return
        End If
        If Not progressDisplay.Disposing Then
            Me.Cursor = Cursors.Default
            btnCancel.EnabledFlag = True
            btnCancel.Text = Localiser.CloseText
            progressDisplay.IsBusy = False
            progressDisplay.Visible = True
            MessageDialog.ShowInformation(Localiser.GetText("LBck.msg.Bcwe", "Backup completed with errors") & If(lastError Is Nothing, "", ":" & Environment.NewLine & lastError.Message))
        End If
    End Sub

End Class
