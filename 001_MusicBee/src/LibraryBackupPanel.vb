' Builds four rows of source and target folder boxes, prefilled from the saved mappings. Row 0
' always stands for the application settings folder, and rows 1 to 3 are user-chosen folders. The
' action button validates the rows, saves them and queues ExecuteBackup on a task thread.
' ExecuteBackup mirrors each source into its target: it deletes target files that have no source,
' copies new files and files whose timestamps differ, then cleans up folders that lost files.
' OnBackupCompleted runs when the task ends and either closes the panel with OK or restores the
' dialog and reports the errors. IsActive is the shared flag the dialog reads to guard closing.
Partial Friend NotInheritable Class LibraryBackupPanel
    Inherits Controls.DesignerPanel

#Region "Public events"

    ' Declare the backup completed event
    Public Event BackupCompleted As EventHandler

#End Region

#Region "Private variables"

    ''' <summary>
    ''' Set true once a backup is queued, and cleared by OnBackupCompleted or Abort; the dialog's
    ''' close guard reads it.
    ''' </summary>
    Public IsActive As Boolean = False

    Private ReadOnly parentDialog As LibraryBackupDialog

    ''' <summary>
    ''' Incremented only in ExecuteBackup's exception handler and read by OnBackupCompleted to pick
    ''' the success or error path.
    ''' </summary>
    Private errorCount As Integer = 0
    ''' <summary>
    ''' Each of the three row arrays holds four entries, indexed 0 to 3, and index 0 is the settings
    ''' folder row.
    ''' </summary>
    Private prompts(3) As Controls.Label
    Private sourceFolders(3) As Controls.TextBox
    Private targetFolders(3) As Controls.TextBox
    ''' <summary>
    ''' Filled on the UI thread just before the task is queued, so ExecuteBackup works from this
    ''' array rather than reading the text boxes.
    ''' </summary>
    Private mappedFolders() As FolderMapping
    Private task As TaskManager.TaskThread = Nothing
    Private lastException As Exception = Nothing
    Private musicSourceFolderPrompt As Controls.Label = Nothing
    Private musicTargetFolderPrompt As Controls.Label = Nothing

#End Region

#Region "Constructors"

    '******************************************************************
    ' Constructors
    '******************************************************************

    Public Sub New(ByVal parent As LibraryBackupDialog)

        ' Preserve the parent
        Me.parentDialog = parent

        ' Paired with the ResumeLayout after all rows are added, so layout runs once rather than
        ' once per control.
        Me.SuspendLayout()

        ' Initialise the visual components
        Me.InitializeComponent()

        ' Add the common dialog controls in translated form
        Localisation.SetTranslatedValues("LBck", Me.Controls)

        ' Scale other sizes that arent part of the ui scale
        ScaleToFont()

        ' Assign default colors on specific components
        Me.message.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight

        ' Create the controls
        For i As Integer = 0 To 3
            ' Create the prompt
            Dim promptControl As New Controls.Label
            ' Row i sits i*(DefaultHeight+2) below row 0; for example, with a DefaultHeight of 20,
            ' row 2 is 44 pixels lower. The number label is 2 pixels lower than its text box (4
            ' against 2).
            promptControl.Location = New Point(12, Me.copyFromLabel.Bottom + 4 + (i * (MusicBee.Controls.TextBox.DefaultHeight + 2)))
            promptControl.Text = CStr(i + 1) & ":"
            promptControl.Initialise()
            Me.prompts(i) = promptControl

            ' Create the text box for the source folder
            Dim sourceFolderControl As New Controls.TextBox
            sourceFolderControl.Bounds = New Rectangle(Me.copyFromLabel.Left, Me.copyFromLabel.Bottom + 2 + (i * (MusicBee.Controls.TextBox.DefaultHeight + 2)), Display.GetFontScaledWidth(236), MusicBee.Controls.TextBox.DefaultHeight)
            ' The row index stored in Tag is what targetFolderSelector_Click reads back to find
            ' the matching source box.
            sourceFolderControl.Tag = i
            ' Tab order alternates source and target down the rows: row 0 gets 0 and 1, row 1 gets
            ' 2 and 3, and so on.
            sourceFolderControl.TabIndex = i * 2
            ' Only row 1 can show the placeholder prompt, so only its box needs the Enter handler
            ' that removes it.
            If i = 1 Then
                AddHandler sourceFolderControl.Enter, AddressOf sourceFolder_Enter
            End If

            ' Create the text box for the backup folder
            Dim targetFolderControl As New Controls.TextBox
            targetFolderControl.Bounds = New Rectangle(Me.copyToLabel.Left, Me.copyToLabel.Bottom + 2 + (i * (MusicBee.Controls.TextBox.DefaultHeight + 2)), Display.GetFontScaledWidth(241), MusicBee.Controls.TextBox.DefaultHeight)
            targetFolderControl.Tag = i
            targetFolderControl.TabIndex = i * 2 + 1

            ' Fill in the folders
            If i < Settings.OrganisationSettings.MappedBackupFolders.Count Then
                sourceFolderControl.Text = Win32.NativeIO.FromSystemPath(Settings.OrganisationSettings.MappedBackupFolders(i).FromFolderPath)
                targetFolderControl.Text = Win32.NativeIO.FromSystemPath(Settings.OrganisationSettings.MappedBackupFolders(i).ToFolderPath)
            End If

            ' Is this the MusicBee settings folder?
            If i = 0 Then
                ' Yes - disable the control
                sourceFolderControl.ReadOnly = True
                ' Row 0's text is replaced with a label even after a saved path was filled in; the
                ' backup itself uses ApplicationDataPath for this row.
                sourceFolderControl.Text = Localisation.GetTranslation("LBck.msg.MBSetFold", "MusicBee Settings Folder")
                sourceFolderControl.TabStop = False
            Else
                ' No - add the selector buttons
                sourceFolderControl.EnableSelectorButton(AddressOf sourceFolderSelector_Click)
                ' The placeholder depends on row 1's target being empty, not its source, so it can
                ' cover a prefilled source path.
                If i = 1 AndAlso targetFolderControl.Text.Length = 0 Then
                    ' Add a prompt about this being the music files folder
                    Me.musicSourceFolderPrompt = New Controls.Label
                    Me.musicSourceFolderPrompt.AutoSize = False
                    ' The label is laid over the text box itself, inset 3 pixels from the left and
                    ' 1 from the top, and 25 pixels narrower than the box.
                    Me.musicSourceFolderPrompt.Bounds = New Rectangle(sourceFolderControl.Left + 3, sourceFolderControl.Top + 1, sourceFolderControl.Width - 25, sourceFolderControl.Height - 2)
                    Me.musicSourceFolderPrompt.Font = Fonts.Italic
                    Me.musicSourceFolderPrompt.Text = Localisation.GetTranslation("LBck.ctl.23768236", "Enter the music files folder")
                    Me.musicSourceFolderPrompt.Colors = Settings.CurrentTheme.Colors.Controls.InputControl
                    Me.musicSourceFolderPrompt.Colors.Default.ForeColor = Settings.CurrentTheme.Colors.Controls.InputControl.Default(0.4)
                    Me.Controls.Add(Me.musicSourceFolderPrompt)
                    Me.musicSourceFolderPrompt.Visible = True
                    ' BringToFront keeps the placeholder above the row controls that AddRange adds
                    ' to the collection later.
                    Me.musicSourceFolderPrompt.BringToFront()
                    AddHandler Me.musicSourceFolderPrompt.Click, AddressOf musicFolderPrompt_Click
                End If
            End If
            targetFolderControl.EnableSelectorButton(AddressOf targetFolderSelector_Click)
            ' Every target box is checked on leaving it, but targetFolder_Leave only validates
            ' when the text was edited.
            AddHandler targetFolderControl.Leave, AddressOf targetFolder_Leave

            ' Initialise the controls
            sourceFolderControl.Initialise()
            Me.sourceFolders(i) = sourceFolderControl
            targetFolderControl.Initialise()
            Me.targetFolders(i) = targetFolderControl
        Next

        ' Default the music files folder
        If Settings.OrganisationSettings.MappedBackupFolders.Count = 0 Then
            ' With no saved mappings, row 1's source defaults to the library root folder, and row
            ' 1's empty target also brings up the placeholder.
            Me.sourceFolders(1).Text = Media.Library.RootFolderPath
        End If

        ' Append the child controls to the parent form
        Me.Controls.AddRange(Me.targetFolders)
        Me.Controls.AddRange(Me.sourceFolders)
        Me.Controls.AddRange(Me.prompts)

        ' Initialise the check box informing whether we should automatically minimise the dialog
        Me.autoMinimise.Checked = Settings.GuiSettings.AutoMinimiseDialogWindow

        Me.ResumeLayout()

        ' Hookup events
        parent.CancelButton = Me.closeButton
        AddHandler Me.closeButton.Click, AddressOf Me.closeButton_Click
        AddHandler Me.actionButton.Click, AddressOf Me.actionButton_Click
    End Sub

#End Region

#Region "Public methods"

    ''' <summary>
    ''' Stops a running task through the task manager's abort dialog and drops the reference, so a
    ''' later Abort does nothing more than clear IsActive.
    ''' </summary>
    Public Sub Abort()
        If Me.task IsNot Nothing Then
            Me.task.AbortWithDialog()
            Me.task = Nothing
        End If

        Me.IsActive = False
    End Sub

#End Region

#Region "Private methods"
    ''' <summary>
    ''' Setting the field to Nothing after disposing makes repeat calls from the three handlers
    ''' harmless.
    ''' </summary>
    Private Sub DisposeMusicSourcePrompt()
        If Me.musicSourceFolderPrompt IsNot Nothing Then
            Me.musicSourceFolderPrompt.Dispose()
            Me.musicSourceFolderPrompt = Nothing
        End If
    End Sub
#End Region

#Region "Event handlers"

    Private Sub musicFolderPrompt_Click(sender As Object, e As EventArgs)
        DisposeMusicSourcePrompt()
        ' Focusing row 1 raises its Enter event, which finds the prompt already gone.
        Me.sourceFolders(1).Select()
    End Sub

    Private Sub sourceFolder_Enter(sender As Object, e As EventArgs)
        DisposeMusicSourcePrompt()
    End Sub

    Private Sub sourceFolderSelector_Click(ByVal sender As Object, ByVal e As EventArgs)
        DisposeMusicSourcePrompt()
        ' The handler treats the sender's parent as the text box that the selector belongs to.
        Dim fileTextBox As Control = DirectCast(sender, Control).Parent
        Using dialog As New Controls.FolderBrowser
            dialog.Description = Localisation.GetTranslation("LBck.msg.Ctsftwbb", "Choose the source folder that will be backed up")
            ' An empty box starts browsing at My Music; otherwise the browser starts at the box's
            ' current text.
            dialog.SelectedPath = If(fileTextBox.Text.Length = 0, FolderLocation.GetSpecialFolder(Environment.SpecialFolder.MyMusic), fileTextBox.Text)
            If dialog.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                fileTextBox.Text = dialog.SelectedPath
            End If
        End Using
    End Sub

    Private Sub targetFolderSelector_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim fileTextBox As Control = DirectCast(sender, Control).Parent
        ' Tag holds the row index set in the constructor; it picks the source text for the
        ' description and the source folder for the containment check.
        Dim index As Integer = DirectCast(fileTextBox.Tag, Integer)
        Dim path As FolderLocation
        Using dialog As New Controls.FolderBrowser
            dialog.Description = String.Format(Localisation.GetTranslation("LBck.msg.Sttdaffff", "Choose the backup folder for files from {0}"), sourceFolders(index).Text)
            dialog.SelectedPath = If(fileTextBox.Text.Length = 0, FolderLocation.GetSpecialFolder(Environment.SpecialFolder.MyComputer), fileTextBox.Text)
            ' Re-shows the browser after each rejected choice until one is accepted; cancelling
            ' returns and leaves the box unchanged.
            While True
                If dialog.ShowDialog(Me) <> Windows.Forms.DialogResult.OK Then
                    Return
                End If
                ' Row 0's box shows only a label, so its containment check uses the real settings
                ' folder instead.
                Dim sourceFolder As FolderLocation = If(index = 0, Settings.EnvironmentSettings.ApplicationDataPath, New FolderLocation(sourceFolders(index).Text))
                path = dialog.SelectedPath
                If path.IsChildOf(sourceFolder) Then
                    MusicBee.Controls.ConfirmationDialog.ShowError("The backup folder cannot be in the source folder")
                ElseIf index > 0 AndAlso path = targetFolders(0).Text Then
                    MusicBee.Controls.ConfirmationDialog.ShowError(Localisation.GetTranslation("LBck.msg.TbfcbLSf", "The backup folder cannot be the same as the Library Settings backup folder"))
                ElseIf Not (path <> targetFolders(index).Text) OrElse ValidateTargetFolder(path) Then
                    Exit While
                End If
            End While
            ' Reached only through Exit While, so path is always assigned here.
            fileTextBox.Text = path
        End Using
    End Sub

    Private Sub targetFolder_Leave(ByVal sender As Object, ByVal e As Controls.TextChangedEventArgs)
        ' Skips validation when the text was not edited, so tabbing through an unchanged box gives
        ' no repeated warnings.
        If e.IsModified Then
            ValidateTargetFolder(DirectCast(sender, Controls.TextBox).Text)
        End If
    End Sub

    ' Verifies that the target folder is accessible and warns when it is not empty
    Private Function ValidateTargetFolder(ByVal targetFolder As FolderLocation) As Boolean

        ' An empty location is treated as valid, which lets a row be cleared.
        If Not targetFolder.IsEmpty Then
            ' Verify that the target folder is empty
            Try
                ' Any exception from the emptiness check, such as a missing drive, is reported as
                ' inaccessible and returns False.
                If Not Win32.NativeIO.Directory.IsEmpty(targetFolder, False) Then
                    MusicBee.Controls.ConfirmationDialog.ShowInformation(Localisation.GetTranslation("LBck.msg.Wtsfine", "WARNING: the selected folder is not empty. Existing files might be deleted if the equivalent file does not exist in the source folder."))
                End If
            Catch
                MusicBee.Controls.ConfirmationDialog.ShowError(String.Format(Localisation.GetTranslation("LBck.msg.DriNotRe", "Drive {0} is not accessible"), targetFolder))
                Return False
            End Try
        End If
        Return True

    End Function

    Private Sub actionButton_Click(ByVal sender As Object, ByVal e As EventArgs)

        ' ExecuteBackup chooses what to copy by comparing modification times, so the backup
        ' refuses to start while timestamps are preserved on tag edits.
        If Settings.TaggingSettings.PreserveTimestamp Then
            MusicBee.Controls.ConfirmationDialog.ShowInformation(Localisation.GetTranslation("LBck.msg.Yntuufmti", "You need to untick ""dont update file modification time"" in Tags(1) preferences - otherwise MusicBee will be unable to detect updated files for backup."))
            Return
        End If

        ' Test whether we have anything to backup now (including the Library settings backup)
        Dim mappedFolders As New List(Of FolderMapping)
        ' Any row with both boxes filled counts. Row 0's source always holds its label, so row 0
        ' counts as soon as its target is set.
        Dim hasMappedFolders As Boolean = False
        For i As Integer = 0 To 3
            Dim isReady As Boolean = (Me.sourceFolders(i).Text.Length > 0) AndAlso (Me.targetFolders(i).Text.Length > 0)
            If isReady Then
                hasMappedFolders = True
            End If
            If i = 0 Then
                ' Row 0 is always added, even with an empty target, so the saved list always
                ' starts with the settings mapping; ExecuteBackup skips empty targets.
                mappedFolders.Add(New FolderMapping(Settings.EnvironmentSettings.ApplicationDataPath, New FolderLocation(Win32.NativeIO.FromSystemPath(Me.targetFolders(0).Text))))
            Else
                If isReady Then
                    mappedFolders.Add(New FolderMapping(New FolderLocation(Win32.NativeIO.FromSystemPath(Me.sourceFolders(i).Text)), New FolderLocation(Win32.NativeIO.FromSystemPath(Me.targetFolders(i).Text))))
                End If
            End If
        Next
        ' Compares every ordered pair, so the check runs both ways. Example: E:\Bk and E:\Bk\Music
        ' are rejected because mirroring E:\Bk would delete the second target's files as having no
        ' source.
        For i As Integer = 0 To mappedFolders.Count - 1
            For j As Integer = 0 To mappedFolders.Count - 1
                If j <> i Then
                    If mappedFolders(j).ToFolderPath.IsParentOf(mappedFolders(i).ToFolderPath) Then
                        MusicBee.Controls.ConfirmationDialog.ShowError(String.Format(Localisation.GetTranslation("LBck.msg.Etfcbasf", """{0}"" is the parent folder of one of the other target folders and will conflict when performing the backup."), mappedFolders(j).ToFolderPath.ToString))
                        Return
                    End If
                End If
            Next
        Next

        ' Remember the new mapped folders
        Settings.OrganisationSettings.MappedBackupFolders = mappedFolders

        ' Beginning backing up, are all devices that we are backing up from or to connected?
        For Each mapping As FolderMapping In mappedFolders
            ' Mappings with no target, such as an unset row 0, are not drive-checked.
            If Not mapping.ToFolderPath.IsEmpty Then
                If Not Media.StorageManager.GetStorage(mapping.FromFolderPath).IsReady Then
                    MusicBee.Controls.ConfirmationDialog.ShowError(String.Format(Localisation.GetTranslation("LBck.msg.DriNotRe", "Drive {0} is not accessible"), mapping.FromFolderPath.RootDevicePath))
                    Return
                End If
                If Not Media.StorageManager.GetStorage(mapping.ToFolderPath).IsReady Then
                    MusicBee.Controls.ConfirmationDialog.ShowError(String.Format(Localisation.GetTranslation("LBck.msg.DriNotRe", "Drive {0} is not accessible"), mapping.ToFolderPath.RootDevicePath))
                    Return
                End If
            End If
        Next


        ' Verify that the target folders exist
        If hasMappedFolders = False Then
            MusicBee.Controls.ConfirmationDialog.ShowError(Localisation.GetTranslation("LBck.msg.Tbfnts", "A backup folder needs to be selected"))
            Return
        End If

        ' Snapshot for the task thread, replacing the one from any earlier run.
        Me.mappedFolders = mappedFolders.ToArray()

        ' Store the users choice for future runs
        Settings.GuiSettings.AutoMinimiseDialogWindow = Me.autoMinimise.Checked

        ' We are now active
        Me.IsActive = True

        ' Change the button texts
        Me.autoMinimise.Enabled = False
        Me.actionButton.Enabled = False
        ' Minimising is allowed only while running; the error path in OnBackupCompleted turns it
        ' off again.
        Me.parentDialog.MinimizeBox = True
        Me.closeButton.Cursor = Cursors.Default
        Me.closeButton.Text = Localisation.CancelValue

        ' Minimise the dialog window if the user has opted so
        If Me.autoMinimise.Checked Then
            ' The main window is activated before the dialog is hidden, and the dialog is shown
            ' again only on the error path in OnBackupCompleted.
            MusicBeeApplication.ActiveWindow.Activate()
            Me.parentDialog.Visible = False
        End If

        ' OnBackupCompleted is the callback given to the task thread and receives whether the task
        ' ended normally.
        Me.task = TaskManager.CreateTaskThread(Me.parentDialog, AddressOf OnBackupCompleted)

        ' ExecuteBackup reads its argument as TaskManager.TaskParameters and uses its Task, not
        ' the Nothing passed here.
        Me.task.Enqueue(AddressOf ExecuteBackup, Nothing)
    End Sub

    Private Sub closeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.OnPanelClosing(Windows.Forms.DialogResult.Cancel)
    End Sub

    Private Sub ExecuteBackup(ByVal parameters As Object)
        '
        ' Examples:
        ' c:\users\<user>\appdata\roaming\MusicBee -> c:\temp\mb\backups\MusicBee
        '
        ' Note that if the mappedFolders array no longer contains the device with InternalCache, Downloads or Now Playing files delete them from the backup device
        ' delete orphaned files

        Dim taskParameters As TaskManager.TaskParameters = parameters

        ' Log the task item that will be visible in the task manager
        Dim backupTaskItem As Integer = taskParameters.Task.LogNewTaskItem(Localisation.GetTranslation("LBck.msg.BainPr", "Backup in Progress"))

        ' Initialise the task message (so it works with copy/pasted Anonymous methods)
        Dim message As String
        ' The lambda captures the variable message, not its value, so each Invoke shows the latest
        ' text with "..." added.
        Dim updateMessageLabel As New MethodInvoker(Sub() Me.message.Text = message & "...")
        Try
            ' Create a set of folders to skip from backing up
            Dim settingsFolder As FolderLocation = Settings.EnvironmentSettings.ApplicationDataPath
            ' Files under these settings subfolders are left out of the source list, so any copies
            ' of them already in the target are treated as having no source and deleted.
            Dim ignoreFolders As FolderLocation() = {FolderLocation.BuildPath(settingsFolder, "InternalCache"), FolderLocation.BuildPath(settingsFolder, "Downloads"), FolderLocation.BuildPath(settingsFolder, "Now Playing")}

            ' For each folder that we are copying to or from
            Dim copyList As New List(Of KeyValuePair(Of Url, Url))
            Dim deleteList As New List(Of Url)
            ' Walks the mappings from last to first, so row 3's work is queued first and the
            ' settings folder's last; deleting and copying happen later, across all mappings.
            For mapped As Integer = Me.mappedFolders.Length - 1 To 0 Step -1
                ' Does this folder need removing?
                Dim map As FolderMapping = Me.mappedFolders(mapped)
                If map.ToFolderPath.IsEmpty Then
                    ' Yes
                    Continue For
                End If


                ' Both the dictionary and the set are case-insensitive, so paths that differ only
                ' in letter case count as the same file.
                Dim sourceFiles As New Dictionary(Of Url, DirectoryFileInfo)(UrlComparer.OrdinalIgnoreCase)
                Dim targetFiles As New HashSet(Of Url)(UrlComparer.OrdinalIgnoreCase)

                '
                ' Enumerate the source files
                '
                For Each source As DirectoryFileInfo In Win32.NativeIO.Directory.EnumerateFiles(map.FromFolderPath, "*.*", Win32.DirectorySearchOption.AllDirectories, False, True)
                    Dim sourceFile As New Url(CType(source.Url, String))

                    ' Is this a hidden file that we are not interested in
                    Dim ignoreHiddenFile As Boolean = False
                    For i As Integer = 0 To ignoreFolders.Length - 1
                        If ignoreFolders(i).IsParentOf(sourceFile) Then
                            ignoreHiddenFile = True
                            Exit For
                        End If
                    Next
                    ' The AlbumArt_{ prefix match is case-sensitive; the other two names are
                    ' matched ignoring case. Skipped files are also deleted from the target, like
                    ' the ignored folders.
                    If ignoreHiddenFile OrElse String.Compare(sourceFile.Filename, "AlbumArtSmall.jpg", StringComparison.OrdinalIgnoreCase) = 0 OrElse sourceFile.Filename.StartsWith("AlbumArt_{", StringComparison.Ordinal) OrElse String.Compare(sourceFile.Filename, "Thumbs.db", StringComparison.OrdinalIgnoreCase) = 0 Then
                        Continue For
                    End If

                    ' Add the file to the list
                    sourceFiles(sourceFile) = source

                Next source

                '
                ' Enumerate the target files if the target folder exists
                '
                If Win32.NativeIO.Directory.Exists(map.ToFolderPath) Then
                    For Each target As DirectoryFileInfo In Win32.NativeIO.Directory.EnumerateFiles(map.ToFolderPath, "*.*", Win32.DirectorySearchOption.AllDirectories, False, True)
                        Dim targetFile As New Url(CType(target.Url, String))

                        ' Map the target file back to the source folder
                        Dim sourceFile As Url = FileLocation.BuildUrl(map.FromFolderPath, targetFile(map.ToFolderPath))

                        ' Does this file still exist in the source list?
                        Dim sourceData As DirectoryFileInfo = Nothing
                        If Not sourceFiles.TryGetValue(sourceFile, sourceData) Then
                            ' No - we need to delete it
                            deleteList.Add(targetFile)
                        Else
                            ' Yes - does the time on both match
                            Dim sourceTime As Date = sourceData.DateModified
                            ' A modification time of MinValue falls back to the creation time; the
                            ' target side is handled the same way.
                            If sourceTime = Date.MinValue Then
                                sourceTime = sourceData.CreationDate
                            End If
                            Dim targetTime As Date = target.DateModified
                            If targetTime = Date.MinValue Then
                                targetTime = target.CreationDate
                            End If
                            ' Any difference triggers an overwrite, whether the source is newer or
                            ' older than the copy.
                            If sourceTime <> targetTime Then
                                copyList.Add(New KeyValuePair(Of Url, Url)(New Url(CType(sourceData.Url, String)), targetFile))
                            End If
                        End If

                        ' Add the target to the list of accepted files
                        targetFiles.Add(targetFile)
                    Next target
                End If

                '
                ' Copy the files
                '
                For Each sourceUrl As Url In sourceFiles.Keys
                    ' The reverse mapping: D:\Music\a\b.mp3 becomes E:\Bk\Music\a\b.mp3 for the
                    ' mapping D:\Music -> E:\Bk\Music.
                    Dim targetFile As Url = FileLocation.BuildUrl(map.ToFolderPath, sourceUrl(map.FromFolderPath))
                    If Not targetFiles.Contains(targetFile) Then
                        copyList.Add(New KeyValuePair(Of Url, Url)(sourceUrl, targetFile))
                    End If

                Next sourceUrl

            Next mapped

            ' For each file that is to be deleted
            Dim deletedFolders As New HashSet(Of FolderLocation)(FolderLocationComparer.OrdinalIgnoreCase)
            ' Formats counts with group separators, for example 1234 as "1,234" under a culture
            ' that uses commas.
            Dim fileCountText As String = deleteList.Count.ToString("#,##0")
            For i As Integer = 0 To deleteList.Count - 1
                message = String.Format(Localisation.GetTranslation("LBck.msg.Deleting", "Deleting {0}/ {1} '{2}'"), (i + 1).ToString("#,##0"), fileCountText, deleteList(i).Filename)
                ' Update the task message
                Me.task.SetStatusMessage(message)

                ' The dialog label is updated only when auto-minimise was off at the start; the
                ' task status message is always set.
                If Not Settings.GuiSettings.AutoMinimiseDialogWindow Then
                    MusicBeeApplication.Invoke(updateMessageLabel)
                End If

                ' Delete the file
                Media.StorageManager.DeleteFile(deleteList(i), True, True)

                ' Add the folder location to the list of folders to clean up
                deletedFolders.Add(deleteList(i).FolderPath)
            Next

            ' For each file that is to be copied
            fileCountText = copyList.Count.ToString("#,##0")
            For i As Integer = 0 To copyList.Count - 1
                Dim sourceFile As Url = copyList(i).Key
                Dim targetFile As Url = copyList(i).Value
                message = String.Format(Localisation.GetTranslation("LBck.msg.C", "Copying {0}/ {1} '{2}'"), (i + 1).ToString("#,##0"), fileCountText, sourceFile.Filename)

                ' Update the task message
                Me.task.SetStatusMessage(message)

                If Not Settings.GuiSettings.AutoMinimiseDialogWindow Then
                    MusicBeeApplication.Invoke(updateMessageLabel)
                End If

                ' Overwrite is on, so files queued for changed timestamps replace their existing
                ' target copies.
                Win32.NativeIO.File.Copy(sourceFile, targetFile, True, False)

            Next

            ' For each folder that has a delete file, clean it up
            Dim foldersToCleanUp As New List(Of FolderLocation)(deletedFolders)
            foldersToCleanUp.Sort(FolderLocationComparer.OrdinalIgnoreCase)
            ' An ordinal sort puts a folder before its subfolders, such as E:\Bk\a before
            ' E:\Bk\a\b, so walking backwards cleans the deepest folders before their parents.
            For i As Integer = foldersToCleanUp.Count - 1 To 0 Step -1
                Media.StorageManager.CleanUpFolders(foldersToCleanUp(i))
            Next

            ' Report success
            taskParameters.Task.LogTaskStatus(backupTaskItem, TaskManager.TaskItemStatus.Completed, True)

        Catch ex As Threading.ThreadAbortException

        Catch ex As Exception
            ' A single exception ends the whole run, leaving the remaining deletes and copies
            ' undone. The error text is pushed to the label even when the dialog is hidden.
            ErrorHandler.LogError(ex)
            Me.lastException = ex
            Me.errorCount += 1
            message = ex.Message
            MusicBeeApplication.Invoke(updateMessageLabel)
            taskParameters.Task.LogTaskException(backupTaskItem, ex)

        End Try
    End Sub

#End Region

#Region "Callbacks"

    ''' <summary>
    ''' Resets the running state before choosing the outcome, so the dialog's close guard no longer
    ''' prompts.
    ''' </summary>
    Private Sub OnBackupCompleted(ByVal sender As TaskManager.TaskThread, ByVal normalCompletion As Boolean)
        Me.IsActive = False
        Me.task = Nothing

        ' Success needs both no caught exceptions and a normal end of the task.
        If Me.errorCount = 0 AndAlso normalCompletion Then
            MusicBeeMain.StatusActivityText = Localisation.GetTranslation("LBck.msg.Bahaco", "Backup has completed")
            RaiseEvent BackupCompleted(Me, EventArgs.Empty)
            ' Raises BackupCompleted first, then asks the dialog to close with OK.
            Me.OnPanelClosing(Windows.Forms.DialogResult.OK)
        Else
            Me.Cursor = Cursors.Default
            Me.closeButton.Enabled = True
            Me.closeButton.Text = Localisation.CloseValue

            Me.parentDialog.MinimizeBox = False
            ' Shows the dialog again, because it may have been hidden when auto-minimise was on.
            Me.parentDialog.Visible = True
            ' Only the last caught exception's message is appended, even if errorCount is higher.
            MusicBee.Controls.ConfirmationDialog.ShowInformation(Localisation.GetTranslation("LBck.msg.Bcwe", "Backup completed with errors") & If(Me.lastException Is Nothing, "", ":" & Environment.NewLine & Me.lastException.Message))
        End If
    End Sub

#End Region
End Class
