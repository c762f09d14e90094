' Runs file copies, moves, folder transfers and device synchronisation on background task threads,
' and shows their progress in a list control. The shared entry points pack a
' FileTransferParameters object, enqueue ExecuteSynchronisedCopyTask or ExecuteTask, and register
' ExecuteTaskCompletion to run at the end. While work runs, device events and ExecuteTask's own
' calls go through OnFileTransferStarted, OnFileTransferFailed and OnFileTransferCompleted, which
' add or update TransferedFile entries under a lock and raise shared events. Each control instance
' subscribes to those events, ignores other tasks, and moves list updates onto the UI thread with
' MusicBeeApplication.Invoke, relying on list row i matching TransferedFiles(i). Shared fields
' keep the latest sync task, device, completion text and percentage so a control opened later can
' rebuild its view through Initialise.
Imports System.Threading

''' <summary>
''' Combines a static transfer engine with an instance-level progress view; whether a container form
''' is passed in switches the view between a dialog layout with buttons and an embedded layout that
''' shows only headings and the list.
''' </summary>
Friend NotInheritable Class TransferFileManager

    ''' <summary>
    ''' Signature for AddItem, so a FileTransferStarted notification from a worker thread can be
    ''' replayed on the UI thread through MusicBeeApplication.Invoke.
    ''' </summary>
    Private Delegate Sub AddItemDelegate(ByVal transferType As FileTransferType, ByVal filename As String)

    ''' <summary>
    ''' Marshals UpdateItem calls; index is a position in TransferedFiles, which is also the list
    ''' row, and -1 means the last row.
    ''' </summary>
    Private Delegate Sub UpdateItemDelegate(ByVal index As Integer, ByVal status As String)

    ''' <summary>
    ''' Marshals ExecuteQueryFileDeletion so the delete confirmation view is built on the UI thread.
    ''' </summary>
    Private Delegate Sub ExecuteQueryFileDeletionDelegate(ByVal sender As Media.Storage, ByVal e As QueryProceedEventArgs)
    ''' <summary>
    ''' Raised only by the close button; the control itself closes nothing, so the host has to act
    ''' on it.
    ''' </summary>
    Public Event Closing As EventHandler


    'static members
    Private Shared mostRecentSyncDevice As Media.Storage = Nothing

    ''' <summary>
    ''' True when results of the latest sync can be shown for this device, even after the task has
    ''' finished; the comparison is by reference, so a different Storage object for the same device
    ''' gives False.
    ''' </summary>
    Public Shared ReadOnly Property IsSyncStatusAvailable(ByVal device As Media.Storage) As Boolean
        Get
            Return mostRecentTask IsNot Nothing AndAlso ReferenceEquals(device, mostRecentSyncDevice)
        End Get
    End Property

    ''' <summary>
    ''' Like IsSyncStatusAvailable, but also requires the recorded task thread to still be alive.
    ''' </summary>
    Public Shared ReadOnly Property IsSyncInProgress(ByVal device As Media.Storage) As Boolean
        Get
            Return mostRecentTask IsNot Nothing AndAlso ReferenceEquals(device, mostRecentSyncDevice) AndAlso mostRecentTask.IsAlive
        End Get
    End Property

    ''' <summary>
    ''' Afterwards both sync properties return False for any device and Initialise() finds no task
    ''' to restore; the completion text and percentage are left as they are.
    ''' </summary>
    Public Shared Sub ResetSyncStatus()
        mostRecentTask = Nothing
        mostRecentSyncDevice = Nothing
    End Sub

    ''' <summary>
    ''' Starts a full device synchronisation; the parameters carry no file list, so the device
    ''' decides what to copy. When the device is not writeable the user sees an error and nothing is
    ''' queued.
    ''' </summary>
    Public Shared Sub Synchronise(ByVal device As Media.Storage, ByVal displayHandler As TaskOwnerCreateHandler, ByVal completionHandler As TransferFileCompletionHandler, ByVal callerParameters As Object)
        If Not TransferFileManager.IsDeviceWriteable(device) Then
            Return
        End If

        ' The completion callback runs after the queued work ends and turns the recorded file
        ' statuses into the overall result.
        Dim task As TaskManager.TaskThread = TaskManager.CreateTaskThread(Nothing, AddressOf TransferFileManager.ExecuteTaskCompletion)
        ' Used by ForceOpenDialog when the task has no owner window yet and the progress view has
        ' to be shown, for example on failure or a delete query.
        task.OwnerCreateHandler = displayHandler
        task.Parameters = New TransferFileManager.FileTransferParameters(Nothing, device, FileTransferType.AutoSynchronisation, completionHandler, callerParameters)

        ' Plugin storage supplies its own abort handler, so aborting the task can also stop the
        ' plugin's work.
        If TypeOf device Is PluginStorage Then
            task.AbortAndCloseHandler = DirectCast(device, PluginStorage).AbortHandler
        End If

        ' The same object is stored as task.Parameters and passed to Enqueue; the device handlers
        ' reach it through TaskParameters.Parameters while the completion code and the control
        ' read task.Parameters, so keep them one instance or the recorded files will not be seen
        ' by both sides.
        task.Enqueue(AddressOf TransferFileManager.ExecuteSynchronisedCopyTask, task.Parameters)
    End Sub

    ''' <summary>
    ''' Synchronises only the given files, using the same worker as a full sync;
    ''' FileTransferParameters copies the list into its own array, so later edits to the caller's
    ''' list do not reach the task.
    ''' </summary>
    Public Shared Sub SynchroniseFiles(ByVal files As IList(Of Media.MediaFile), ByVal device As Media.Storage, ByVal displayHandler As TaskOwnerCreateHandler, ByVal completionHandler As TransferFileCompletionHandler, ByVal callerParameters As Object)
        If Not TransferFileManager.IsDeviceWriteable(device) Then
            Return
        End If

        Dim task As TaskManager.TaskThread = TaskManager.CreateTaskThread(Nothing, AddressOf TransferFileManager.ExecuteTaskCompletion)
        task.OwnerCreateHandler = displayHandler
        task.Parameters = New TransferFileManager.FileTransferParameters(files, device, FileTransferType.SynchronisedFileCopy, completionHandler, callerParameters)

        If TypeOf device Is PluginStorage Then
            task.AbortAndCloseHandler = DirectCast(device, PluginStorage).AbortHandler
        End If

        task.Enqueue(AddressOf TransferFileManager.ExecuteSynchronisedCopyTask, task.Parameters)
    End Sub

    ''' <summary>
    ''' Copies one playlist to the device; PlaylistTransferParameters derives from
    ''' FileTransferParameters, so every place that casts task.Parameters to the base type keeps
    ''' working.
    ''' </summary>
    Public Shared Sub SynchronisePlaylist(ByVal playlist As Media.PlaylistInfo, ByVal device As Media.Storage, ByVal displayHandler As TaskOwnerCreateHandler, ByVal completionHandler As TransferFileCompletionHandler, ByVal callerParameters As Object)
        If Not TransferFileManager.IsDeviceWriteable(device) Then
            Return
        End If

        Dim task As TaskManager.TaskThread = TaskManager.CreateTaskThread(Nothing, AddressOf TransferFileManager.ExecuteTaskCompletion)
        task.OwnerCreateHandler = displayHandler
        task.Parameters = New TransferFileManager.PlaylistTransferParameters(playlist, device, completionHandler, callerParameters)

        If TypeOf device Is PluginStorage Then
            task.AbortAndCloseHandler = DirectCast(device, PluginStorage).AbortHandler
        End If

        task.Enqueue(AddressOf TransferFileManager.ExecuteSynchronisedCopyTask, task.Parameters)
    End Sub

    ''' <summary>
    ''' Moves a whole folder; no display handler is set, so ForceOpenDialog has nothing to create an
    ''' owner window with.
    ''' </summary>
    Public Shared Sub MoveFolder(ByVal fromPath As FolderLocation, ByVal toPath As FolderLocation, ByVal completionHandler As TransferFileCompletionHandler, ByVal callerParameters As Object)
        Dim task As TaskManager.TaskThread = TaskManager.CreateTaskThread(Nothing, AddressOf TransferFileManager.ExecuteTaskCompletion)
        ' The folder constructor leaves SourceFiles and DestinationDevice as Nothing; ExecuteTask
        ' reads only SourceFolder and DestinationFolder for this kind.
        task.Parameters = New TransferFileManager.FileTransferParameters(fromPath, New Media.FolderInfo(toPath), FileTransferType.MoveFolder, completionHandler, callerParameters)
        task.Enqueue(AddressOf TransferFileManager.ExecuteTask, task.Parameters)
    End Sub

    Public Shared Sub MoveFiles(ByVal files As IList(Of Media.MediaFile), ByVal destFolder As Media.FolderInfo, ByVal replaceTarget As FileTransferReplaceFile, ByVal displayHandler As TaskOwnerCreateHandler, ByVal completionHandler As TransferFileCompletionHandler, ByVal callerParameters As Object)
        ' With Prompt the user is asked once for the whole batch: agreeing turns the mode into
        ' Yes, declining cancels the move before any task exists.
        If replaceTarget = FileTransferReplaceFile.Prompt Then
            If Media.FileHelper.PromptReplaceExistingFiles(files, destFolder.FolderPath) Then
                replaceTarget = FileTransferReplaceFile.Yes
            Else
                Return
            End If
        End If

        Dim task As TaskManager.TaskThread = TaskManager.CreateTaskThread(Nothing, AddressOf TransferFileManager.ExecuteTaskCompletion)
        task.OwnerCreateHandler = displayHandler
        ' This constructor sets DestinationDevice to Nothing, so ExecuteTask passes Nothing as the
        ' sender of its progress calls and the status line names each file instead of a
        ' percentage.
        task.Parameters = New TransferFileManager.FileTransferParameters(files, destFolder, FileTransferType.MoveFiles, replaceTarget, completionHandler, callerParameters)
        task.Enqueue(AddressOf TransferFileManager.ExecuteTask, task.Parameters)
    End Sub

    ''' <summary>
    ''' Copies a whole folder through ExecuteTask, which makes a single StorageManager.CopyFolder
    ''' call and records no per-file entries.
    ''' </summary>
    Public Shared Sub CopyFolder(ByVal fromPath As FolderLocation, ByVal toPath As FolderLocation, ByVal completionHandler As TransferFileCompletionHandler, ByVal callerParameters As Object)
        Dim task As TaskManager.TaskThread = TaskManager.CreateTaskThread(Nothing, AddressOf TransferFileManager.ExecuteTaskCompletion)
        task.Parameters = New TransferFileManager.FileTransferParameters(fromPath, New Media.FolderInfo(toPath), FileTransferType.CopyFolder, completionHandler, callerParameters)
        task.Enqueue(AddressOf TransferFileManager.ExecuteTask, task.Parameters)
    End Sub

    Public Shared Sub CopyFiles(ByVal files As IList(Of Media.MediaFile), ByVal destFolder As Media.FolderInfo, ByVal preserveOrdering As Boolean, ByVal replaceTarget As FileTransferReplaceFile, ByVal displayHandler As TaskOwnerCreateHandler, ByVal completionHandler As TransferFileCompletionHandler, ByVal callerParameters As Object)
        ' Checks the storage behind the destination folder before anything is asked or queued.
        If Not TransferFileManager.IsDeviceWriteable(destFolder.Storage) Then
            Return
        End If

        If replaceTarget = FileTransferReplaceFile.Prompt Then
            If Media.FileHelper.PromptReplaceExistingFiles(files, destFolder.FolderPath) Then
                replaceTarget = FileTransferReplaceFile.Yes
            Else
                Return
            End If
        End If

        Dim task As TaskManager.TaskThread = TaskManager.CreateTaskThread(Nothing, AddressOf TransferFileManager.ExecuteTaskCompletion)
        task.OwnerCreateHandler = displayHandler

        Dim params As New TransferFileManager.FileTransferParameters(files, destFolder, FileTransferType.CopyFiles, replaceTarget, completionHandler, callerParameters)
        ' PreserveOrdering is not a constructor argument, so it is set here before the object is
        ' shared with the task; ExecuteTask then prefixes each target name with the file's
        ' position.
        params.PreserveOrdering = preserveOrdering

        task.Parameters = params

        ' params and task.Parameters are the same object, keeping the device-side and
        ' completion-side views of TransferedFiles consistent.
        task.Enqueue(AddressOf TransferFileManager.ExecuteTask, params)
    End Sub 'CopyFiles

    ''' <summary>
    ''' Builds the progress view. A parentForm gives a bordered dialog with Delete and Cancel
    ''' buttons and a message line; Nothing gives an embedded view without buttons whose list fills
    ''' the area below the headings. The control then restores the most recent task and subscribes
    ''' to the shared transfer events.
    ''' </summary>
    Public Sub New(ByVal parentForm As MusicBee.Controls.Form)
        Me.containerForm = parentForm
        ' Layout is suspended while fixed pixel bounds are set; ScaleToFont rescales them before
        ' ResumeLayout.
        SuspendLayout()

        AutoScaleMode = System.Windows.Forms.AutoScaleMode.None

        Size = New System.Drawing.Size(446, 200)

        ' Hidden until Initialise finds an auto-sync with no recorded files yet; the first added
        ' or updated row hides it again.
        scanningDeviceMessage.Colors = Settings.CurrentTheme.Colors.Controls.TabControl
        scanningDeviceMessage.Location = New System.Drawing.Point(7, 22)
        scanningDeviceMessage.Text = Localisation.GetTranslation("Tfr.msg.scandev", "scanning device...")
        scanningDeviceMessage.Visible = False

        action.AutoSize = False
        action.Colors = Settings.CurrentTheme.Colors.Panel.BarHeader
        action.Bounds = New System.Drawing.Rectangle(4, 4, 438, 19)
        action.Padding = New Padding(7, 0, 14, 0)

        destination.AutoSize = False
        destination.Colors = Settings.CurrentTheme.Colors.Panel.BarHeader
        destination.Bounds = New System.Drawing.Rectangle(4, 23, 438, 17)
        destination.Padding = New Padding(7, 0, 9, 0)
        destination.TextAlign = System.Drawing.ContentAlignment.TopLeft
        destination.TextTrimStyle = TextTrimStyle.EndEllipsis

        ' Shown only while a delete confirmation is pending, in place of the action and
        ' destination headings.
        deleteMessage.AutoSize = False
        deleteMessage.Colors = Settings.CurrentTheme.Colors.Panel.BarHeader
        deleteMessage.Bounds = New System.Drawing.Rectangle(4, 6, 438, 32)
        deleteMessage.Padding = New Padding(7, 0, 14, 0)
        deleteMessage.Text = Localisation.GetTranslation("Tfr.msg.Tffwbdfd", "The following files will be deleted from the device:")
        deleteMessage.Visible = False

        Me.fileList.AllowColumnReorder = False
        Me.fileList.AllowColumnSorting = False
        Me.fileList.Bounds = New System.Drawing.Rectangle(4, 43, 438, 101)
        ' Two columns, file text and status, matching the two-element string arrays added to the
        ' list everywhere else.
        Me.fileList.Columns = New MusicBee.Controls.ListView.ColumnHeader() {Me.fileColumn, Me.statusColumn}
        Me.fileList.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.fileList.ShowHeader = False
        Me.fileList.TabStop = False

        Me.fileColumn.Width = 330

        Me.statusColumn.Width = 88

        Me.message.AutoSize = False
        Me.message.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        Me.message.Bounds = New System.Drawing.Rectangle(6, 152, 350, 13)
        Me.message.TextTrimStyle = TextTrimStyle.EndEllipsis

        ' The Delete button appears only in the delete confirmation view and is hidden again once
        ' the user confirms.
        Me.actionButton.Bounds = New System.Drawing.Rectangle(288, 170, 70, 21)
        Me.actionButton.Text = Localisation.GetTranslation("Main.menu.Delete", "Delete")
        Me.actionButton.Visible = False

        ' Starts as Cancel and is relabelled Close once the task is no longer active.
        Me.closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.closeButton.Bounds = New System.Drawing.Rectangle(369, 170, 70, 21)
        Me.closeButton.Text = Localisation.CancelValue

        BackColor = Settings.CurrentTheme.Colors.Controls.TabControl.Default.BackColor

        ' Embedded mode: headings take the tab control colours and tighter padding, and the
        ' buttons and message line stay hidden.
        If Me.containerForm Is Nothing Then
            action.Padding = New Padding(3, 0, 3, 4)
            action.Colors = Settings.CurrentTheme.Colors.Controls.TabControl
            destination.Colors = Settings.CurrentTheme.Colors.Controls.TabControl
            destination.Padding = New Padding(3, 0, 4, 4)

            closeButton.Visible = False
            actionButton.Visible = False
            message.Visible = False
            fileList.ShowBorders = False
        End If

        Controls.AddRange(New System.Windows.Forms.Control() {scanningDeviceMessage, action, destination, deleteMessage, fileList, actionButton, closeButton, message})

        Localisation.SetTranslatedValues("Tfr", Nothing, Controls)

        ScaleToFont()

        ' These sizes are set after ScaleToFont so they use scaled values; in dialog mode the list
        ' is exactly six rows plus two pixels, e.g. a 16-pixel item height gives 98 pixels.
        If Me.containerForm Is Nothing Then
            fileList.Bounds = New Rectangle(0, fileList.Top, Width, Height - fileList.Top)
        Else
            BorderStyle = BorderStyle.FixedSingle
            fileList.Height = (6 * fileList.ItemHeight) + 2
            message.Top = fileList.Bottom + Display.DpiScaledPx(4)
        End If

        ResumeLayout()

        ' Initialise runs before the event handlers are attached, so a transfer already under way
        ' is first shown from its recorded files and later events append to that list.
        Initialise()

        AddHandler actionButton.Click, AddressOf actionButton_Click
        AddHandler closeButton.Click, AddressOf closeButton_Click

        ' Instance handlers on shared events: every control receives every notification and most
        ' handlers filter by comparing the sender with their own task; the starting and
        ' scan-complete handlers do not filter.
        AddHandler TransferFileManager.SynchronisationStarting, AddressOf TransferFileDialog_SynchronisationStarting
        AddHandler TransferFileManager.SynchronisationScanComplete, AddressOf TransferFileDialog_SynchronisationScanComplete
        AddHandler TransferFileManager.FileTransferStarted, AddressOf TransferFileDialog_FileTransferStarted
        AddHandler TransferFileManager.FileTransferFailed, AddressOf TransferFileDialog_FileTransferFailed
        AddHandler TransferFileManager.FileTransferCompleted, AddressOf TransferFileDialog_FileTransferCompleted
        AddHandler TransferFileManager.QueryFileDelete, AddressOf TransferFileDialog_QueryFileDeletion
        AddHandler TransferFileManager.DeviceClosed, AddressOf TransferFileDialog_DeviceClosed
        AddHandler TransferFileManager.SynchronisationCompleted, AddressOf TransferFileDialog_Completed
        AddHandler TransferFileManager.SynchronisationFailed, AddressOf TransferFileDialog_SynchronisationFailed
    End Sub 'New

    ''' <summary>
    ''' Marks the control initialised and shows whatever the latest sync task recorded; when no sync
    ''' has run, mostRecentTask is Nothing and the list is just cleared.
    ''' </summary>
    Public Overrides Sub Initialise()
        isInitialised = True

        Initialise(mostRecentTask)
    End Sub

    ''' <summary>
    ''' Binds the control to a task and rebuilds the list and headings from the task's recorded
    ''' files, so opening the view part-way through still shows earlier rows. With task Nothing the
    ''' list is emptied and the control stays inactive.
    ''' </summary>
    Public Overloads Sub Initialise(ByVal task As TaskManager.TaskThread)
        Me.task = task

        ' The cast assumes the task was created by this class, since every task created here
        ' stores FileTransferParameters or its playlist subclass.
        Dim params As TransferFileManager.FileTransferParameters = If(task Is Nothing, Nothing, DirectCast(task.Parameters, TransferFileManager.FileTransferParameters))

        fileList.BeginUpdate()
        fileList.Clear()

        If params IsNot Nothing Then
            isActiveValue = True
            transferType = params.TransferType

            ' The wait cursor marks a running transfer; the close button keeps the normal cursor
            ' so it still looks clickable.
            Cursor = System.Windows.Forms.Cursors.WaitCursor
            closeButton.Cursor = System.Windows.Forms.Cursors.Default

            'add existing file actions to listview
            Dim fileErrorCount As Integer = 0
            ' Each recorded entry becomes one row in order, keeping row i aligned with
            ' TransferedFiles(i) as the failure and completion handlers require.
            For i As Integer = 0 To params.TransferedFiles.Count - 1
                Dim f As TransferedFile = params.TransferedFiles(i)

                ' Counts every entry except encode entries that have left None; ExecuteTask
                ' records an encode entry and then a copy entry for the same file, so skipping the
                ' encode entries counts that file once. The result is the done-so-far figure in
                ' the heading.
                If f.TransferType <> FileTransferType.EncodeFiles OrElse f.TransferStatus = FileTransferStatus.None Then
                    fileErrorCount += 1
                End If

                fileList.AddItem(CreateListItem(f))
            Next i

            device = params.DestinationDevice

            Dim action As String

            Select Case transferType
                Case FileTransferType.AutoSynchronisation
                    ' -1 marks an unknown total: a full sync learns its files only from the
                    ' device, and AddItem skips the n-of-total heading while totalFiles is -1.
                    totalFiles = -1
                    Me.action.Text = Localisation.GetTranslation("Tfr.msg.Syfi", "Synchronising files")
                    destination.Text = String.Format(toMessage, device.NamedDeviceLabel)
                    ' The scanning note appears only if the device has not reported any file yet.
                    scanningDeviceMessage.Visible = params.TransferedFiles.Count = 0

                    ' The embedded view has a single heading line, so the destination text is
                    ' appended to the action text and the destination line cleared.
                    If containerForm Is Nothing Then
                        Me.action.Text &= (" " & destination.Text)
                        destination.Text = ""
                    Else
                        containerForm.Text = Localisation.GetTranslation("Tfr.msg.DeSy", "Device Synchronisation...")
                    End If


                Case FileTransferType.SynchronisedPlaylistCopy
                    totalFiles = -1

                    If containerForm IsNot Nothing Then
                        containerForm.Text = Localisation.GetTranslation("Tfr.msg.SyPl", "Synchronising Playlist...")
                    End If

                    Me.action.Text = Localisation.GetTranslation("Tfr.msg.Copl", "Copying playlist")
                    destination.Text = String.Format(toMessage, device.NamedDeviceLabel)
                    scanningDeviceMessage.Visible = False

                Case Else
                    ' Case-insensitive URL set used to count virtual files that share one physical
                    ' file only once.
                    Dim sourceUrls As New HashSet(Of Url)(UrlComparer.OrdinalIgnoreCase)
                    totalFiles = 0

                    ' Mirrors the de-duplication in the workers: each non-virtual file counts;
                    ' virtual files count one by one only when synchronising to a device with a
                    ' set codec, otherwise once per distinct URL. Example: three virtual tracks of
                    ' one image plus two ordinary files count as 3 for a folder copy. The AndAlso
                    ' order matters because device is Nothing for folder copies and moves.
                    For Each mf As Media.MediaFile In params.SourceFiles
                        If (Not mf.IsVirtualFile) OrElse (transferType = FileTransferType.SynchronisedFileCopy AndAlso device.SyncSettings.Codec <> Media.FileCodec.Unknown) Then
                            totalFiles += 1
                        ElseIf sourceUrls.Add(mf.Url) Then
                            totalFiles += 1
                        End If
                    Next

                    Select Case transferType
                        Case FileTransferType.MoveFiles
                            If containerForm IsNot Nothing Then
                                containerForm.Text = Localisation.GetTranslation("Tfr.msg.MoFi", "Moving Files...")
                            End If

                            action = Localisation.GetTranslation("Tfr.msg.Moving  ", "Moving") & "  "
                        Case FileTransferType.SynchronisedFileCopy, FileTransferType.CopyFiles
                            If containerForm IsNot Nothing Then
                                containerForm.Text = Localisation.GetTranslation("Tfr.msg.CoFi", "Copying Files...")
                            End If

                            action = Localisation.GetTranslation("Tfr.msg.Copying  ", "Copying") & "  "
                        Case FileTransferType.DeleteFiles
                            If containerForm IsNot Nothing Then
                                containerForm.Text = Localisation.GetTranslation("Tfr.msg.DeFi", "Deleting Files...")
                            End If

                            action = Localisation.GetTranslation("Tfr.msg.Deleting  ", "Deleting") & "  "
                    End Select

                    ' With no entries recorded yet the heading shows the total alone; otherwise it
                    ' shows the done-so-far count, ofMessage and the count prompt for the total,
                    ' e.g. 3 of 10 files.
                    If fileErrorCount = 0 Then
                        action &= CStr(totalFiles) & "  file"
                    Else
                        action &= (CStr(fileErrorCount) & MusicBee.TransferFileManager.ofMessage & StringHelper.GetCountPrompt(ItemType.File, totalFiles))
                    End If

                    Me.action.Text = action

                    ' Device-bound copies name the device, deletes have no destination, and every
                    ' other kind names the destination folder.
                    Select Case transferType
                        Case FileTransferType.SynchronisedFileCopy, FileTransferType.SynchronisedPlaylistCopy
                            destination.Text = String.Format(toMessage, params.DestinationDevice.NamedDeviceLabel(True))

                        Case FileTransferType.DeleteFiles
                            destination.Text = ""

                        Case Else
                            destination.Text = String.Format(toMessage, params.DestinationFolder.FolderPath)
                    End Select

                    HideScanningMessage()
            End Select

            ' Relies on the numeric order of FileTransferType: kinds valued at or below
            ' SynchronisedPlaylistCopy show the stored completion text, which is Nothing during a
            ' sync because the worker clears it at start.
            If transferType <= FileTransferType.SynchronisedPlaylistCopy AndAlso mostRecentCompletionStatus IsNot Nothing Then
                destination.Text = mostRecentCompletionStatus
            End If

            ' A task that has ended or was aborted puts the view into its finished state, so Abort
            ' will not try to stop it again.
            If Not task.IsAlive OrElse task.Status = TaskManager.TaskItemStatus.Aborted Then
                isActiveValue = False

                ' The dialog title becomes the stored completion text when there is one, otherwise
                ' the generic Aborted text.
                If task.Status = TaskManager.TaskItemStatus.Aborted AndAlso containerForm IsNot Nothing Then
                    containerForm.Text = If(mostRecentCompletionStatus IsNot Nothing, mostRecentCompletionStatus, Localisation.GetTranslation("Main.status.Aborted", "Aborted"))
                End If

                closeButton.Text = Localisation.CloseValue
                Cursor = System.Windows.Forms.Cursors.Default
            End If
        End If

        fileList.EndUpdate()
    End Sub 'Initialise

    Public ReadOnly Property IsActive() As Boolean
        Get
            Return isActiveValue
        End Get
    End Property

    ''' <summary>
    ''' Cancels a pending delete query first, ignoring any exception from it, then stops the task
    ''' once; clearing task afterwards makes the filtered handlers drop later notifications from
    ''' that thread.
    ''' </summary>
    Public Sub Abort()
        If deleteQuery IsNot Nothing Then
            Try
                deleteQuery.Cancel()
            Catch
            End Try
            deleteQuery = Nothing
        End If

        HideScanningMessage()

        If isActiveValue AndAlso task IsNot Nothing Then
            isActiveValue = False
            ' Passes True only for a full auto-sync.
            Me.task.Abort(Me.transferType = FileTransferType.AutoSynchronisation)
            task = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Turns one recorded entry into a list row. The status text depends on both the entry's kind
    ''' and its state, and a failure also copies the text to the message line. An entry still at
    ''' None, or of a kind without a case such as a folder copy, gets no status text.
    ''' </summary>
    Private Function CreateListItem(ByVal transferedFile As TransferedFile) As Controls.ListViewItemData
        Dim status As String

        Select Case transferedFile.TransferType
            Case FileTransferType.EncodeFiles
                Select Case transferedFile.TransferStatus
                    Case FileTransferStatus.Started
                        status = Localisation.GetTranslation("Tfr.msg.Encoding...", "Encoding...")
                    Case FileTransferStatus.Failed
                        status = "Encode Failed - " & transferedFile.Exception.Message
                        Me.message.Text = status
                    Case FileTransferStatus.Completed
                        status = Localisation.GetTranslation("Tfr.msg.Encoded", "Encoded")
                End Select

            ' All copy-like kinds share the Copying and Copied wording, including the top-level
            ' sync kinds.
            Case FileTransferType.AutoSynchronisation, FileTransferType.SynchronisedFileCopy, FileTransferType.SynchronisedPlaylistCopy, FileTransferType.CopyFiles
                Select Case transferedFile.TransferStatus
                    Case FileTransferStatus.Started
                        status = Localisation.GetTranslation("Tfr.msg.Copying...", "Copying...")
                    Case FileTransferStatus.Failed
                        status = "Copy Failed - " & transferedFile.Exception.Message
                        Me.message.Text = status
                    Case FileTransferStatus.Completed
                        status = Localisation.GetTranslation("Tfr.msg.Copied", "Copied")
                End Select

            Case FileTransferType.RenameFiles
                Select Case transferedFile.TransferStatus
                    Case FileTransferStatus.Started
                        status = Localisation.GetTranslation("Tfr.msg.Renaming...", "Renaming...")
                    Case FileTransferStatus.Failed
                        status = "Rename Failed - " & transferedFile.Exception.Message
                        Me.message.Text = status
                    Case FileTransferStatus.Completed
                        status = Localisation.GetTranslation("Tfr.msg.Renamed", "Renamed")
                End Select

            Case FileTransferType.MoveFiles
                Select Case transferedFile.TransferStatus
                    Case FileTransferStatus.Started
                        status = Localisation.GetTranslation("Tfr.msg.Moving...", "Moving...")
                    Case FileTransferStatus.Failed
                        status = "Move Failed - " & transferedFile.Exception.Message
                        Me.message.Text = status
                    Case FileTransferStatus.Completed
                        status = Localisation.GetTranslation("Tfr.msg.Moved", "Moved")
                End Select

            Case FileTransferType.DeleteFiles
                Select Case transferedFile.TransferStatus
                    Case FileTransferStatus.Started
                        status = Localisation.GetTranslation("Tfr.msg.Deleting...", "Deleting...")
                    Case FileTransferStatus.Failed
                        status = "Delete Failed - " & transferedFile.Exception.Message
                        Me.message.Text = status
                    Case FileTransferStatus.Completed
                        status = Localisation.GetTranslation("Tfr.msg.Deleted", "Deleted")
                End Select
        End Select

        ' The file column uses the source file's ArtistAndTitle tag, the same text AddItem
        ' receives through OnFileTransferStarted.
        Return New MusicBee.Controls.ListViewItemData(New String() {transferedFile.SourceFile(Media.TagCode.ArtistAndTitle), status})
    End Function 'CreateListItem

    ''' <summary>
    ''' Keeps child controls placed when the control is resized. The first layout, while
    ''' lastSize.Height is still 0, is skipped; afterwards dHeight is the change in height, e.g.
    ''' growing from 200 to 260 gives 60, which the dialog list gains and the buttons move down by.
    ''' </summary>
    Protected Overrides Sub OnLayoutSizeChanged()
        If lastSize.Height > 0 Then
            Dim dHeight As Integer = Height - lastSize.Height
            action.Width = Width - Display.DpiScaledPx(10)
            destination.Width = action.Width
            deleteMessage.Width = action.Width

            If containerForm Is Nothing Then
                fileList.Size = New System.Drawing.Size(Width, Height - fileList.Top)
            Else
                ' In dialog mode the list width follows the headings and its height changes by
                ' dHeight; the embedded list fills the whole area below its top.
                fileList.Size = New System.Drawing.Size(action.Width, fileList.Height + dHeight)
            End If

            message.Top = fileList.Bottom + Display.DpiScaledPx(4)

            ' The close button is right-aligned to the list using the action button's width, equal
            ' to its own at construction; the Delete button sits 10 pixels to its left and the
            ' message line stops 20 pixels before it.
            closeButton.Location = New System.Drawing.Point(fileList.Right - actionButton.Width - 2, closeButton.Top + dHeight)
            actionButton.Location = New System.Drawing.Point(closeButton.Left - actionButton.Width - 10, actionButton.Top + dHeight)
            message.Width = closeButton.Left - message.Left - 20
        End If
    End Sub

    ''' <summary>
    ''' Marks the taskbar activity finished and asks the host to close; stopping the task is left to
    ''' whoever handles Closing.
    ''' </summary>
    Private Sub closeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        TaskBar.SetActivityCompleted(False, True)

        RaiseEvent Closing(Me, EventArgs.Empty)
    End Sub 'closeButton_Click

    ''' <summary>
    ''' The user confirmed the deletion: the view returns to its progress layout, the dialog is
    ''' minimised and the main window brought forward, then the stored query is executed and cleared
    ''' so it runs once and Abort can no longer cancel it.
    ''' </summary>
    Private Sub actionButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Cursor = System.Windows.Forms.Cursors.WaitCursor

        Me.deleteMessage.Visible = False
        Me.action.Visible = True
        Me.destination.Visible = True
        fileList.SelectionMode = System.Windows.Forms.SelectionMode.One

        fileList.Clear()

        actionButton.Visible = False

        closeButton.Cursor = System.Windows.Forms.Cursors.Default
        MusicBeeApplication.ActiveWindow.Activate()

        If containerForm IsNot Nothing Then
            containerForm.MinimizeBox = True
            containerForm.WindowState = Windows.Forms.FormWindowState.Minimized
        End If

        ' Repaints the main window before Execute is called on this thread.
        MusicBeeApplication.ActiveWindow.Update()

        If deleteQuery IsNot Nothing Then
            deleteQuery.Execute()
            deleteQuery = Nothing
        End If
    End Sub 'actionButton_Click

    ''' <summary>
    ''' Shows a localised error naming the device and returns False when it is not writeable;
    ''' callers then return without queuing anything.
    ''' </summary>
    Private Shared Function IsDeviceWriteable(ByVal device As Media.Storage) As Boolean
        If device.IsWriteable Then
            Return True
        End If

        MusicBee.Controls.ConfirmationDialog.ShowError(String.Format(Localisation.GetTranslation("Tfr.msg.Dinw", "Device '{0}' is not writeable"), device.NamedDeviceLabel))
        Return False
    End Function

    ''' <summary>
    ''' Public so code outside the control can react when a device starts synchronising; raised on
    ''' the thread that raised the device event.
    ''' </summary>
    Public Shared Event SynchronisationStarting(ByVal sender As Media.Storage)


    ''' <summary>
    ''' The private events connect the shared worker side to the control instances, each of which
    ''' subscribes in its constructor.
    ''' </summary>
    Private Shared Event SynchronisationScanComplete(ByVal sender As Media.Storage)

    Private Shared Event SynchronisationFailed(ByVal sender As Media.Storage, ByVal ex As Exception)

    ''' <summary>
    ''' filename is the ArtistAndTitle text; each receiving control appends one row per
    ''' notification.
    ''' </summary>
    Private Shared Event FileTransferStarted(ByVal sender As TaskManager.TaskThread, ByVal transferType As FileTransferType, ByVal filename As String)


    ''' <summary>
    ''' index is the position of the updated entry in TransferedFiles.
    ''' </summary>
    Private Shared Event FileTransferFailed(ByVal sender As TaskManager.TaskThread, ByVal transferType As FileTransferType, ByVal index As Integer, ByVal ex As Exception)


    Private Shared Event FileTransferCompleted(ByVal sender As TaskManager.TaskThread, ByVal transferType As FileTransferType, ByVal index As Integer)


    ''' <summary>
    ''' Carries the device's deletion query to the control so it can list the files and wait for the
    ''' Delete button.
    ''' </summary>
    Private Shared Event QueryFileDelete(ByVal sender As TaskManager.TaskThread, ByVal device As Media.Storage, ByVal e As QueryProceedEventArgs)


    Private Shared Event DeviceClosed(ByVal sender As Media.Storage)

    ''' <summary>
    ''' Raised by ExecuteTaskCompletion after failed and unfinished entries have been folded into
    ''' normalCompletion.
    ''' </summary>
    Public Shared Event SynchronisationCompleted(ByVal sender As TaskManager.TaskThread, ByVal normalCompletion As Boolean)

    ''' <summary>
    ''' True from Initialise with a live task until the task ends, is aborted or its device closes;
    ''' Abort acts only while it is set.
    ''' </summary>
    Private isActiveValue As Boolean
    ''' <summary>
    ''' Nothing selects the embedded layout; every dialog-only step checks it.
    ''' </summary>
    Private containerForm As MusicBee.Controls.Form = Nothing
    ''' <summary>
    ''' Destination device of the bound task, used to filter DeviceClosed and for the embedded
    ''' processing line; Nothing for folder copies and moves.
    ''' </summary>
    Private device As Media.Storage
    Private transferType As FileTransferType
    ''' <summary>
    ''' Files expected in the heading, or -1 for the sync kinds whose total is not known in advance.
    ''' </summary>
    Private totalFiles As Integer
    ''' <summary>
    ''' The pending deletion query; set only in dialog mode and cleared once executed or cancelled.
    ''' </summary>
    Private deleteQuery As QueryProceedEventArgs = Nothing

    ''' <summary>
    ''' The task this control shows; events from any other task are ignored by comparing senders
    ''' with this reference.
    ''' </summary>
    Private task As TaskManager.TaskThread = Nothing

    ''' <summary>
    ''' totalCount comes from the device's scan result and failedCount counts failures since the
    ''' last sync start; both feed the embedded processing line.
    ''' </summary>
    Private totalCount As Integer = 0
    Private failedCount As Integer = 0

    ''' <summary>
    ''' Shared ReadOnly strings are looked up once when the class is first used, so a later language
    ''' change does not reach them.
    ''' </summary>
    Private Shared ReadOnly processingMessage As String = Localisation.GetTranslation("Main.msg.Proc0of1", "Processing...  {0} of {1}")
    Private Shared ReadOnly toMessage As String = Localisation.GetTranslation("Tfr.msg.to0", "to {0}")
    Private Shared ReadOnly ofMessage As String = "  " & Localisation.GetTranslation("Tag.ctl.of", "of") & "  "
    ''' <summary>
    ''' Shared between worker threads and every control: ExecuteSynchronisedCopyTask sets the task,
    ''' device and percentage at the start of each sync and ExecuteTaskCompletion sets the
    ''' completion text at the end.
    ''' </summary>
    Private Shared mostRecentTask As TaskManager.TaskThread = Nothing
    Private Shared mostRecentCompletionStatus As String = Nothing

    ''' <summary>
    ''' Last percentage shown, so UpdateProgress pushes a new status only when the integer value
    ''' changes.
    ''' </summary>
    Private Shared mostRecentPercentComplete As Integer = 0

    ''' <summary>
    ''' Worker for the three synchronisation kinds. It logs a scanning task item, records itself as
    ''' the most recent sync, attaches the shared device handlers for the length of the device call,
    ''' and turns the device's Boolean result into a completed or failed task item.
    ''' </summary>
    Private Shared Sub ExecuteSynchronisedCopyTask(ByVal parameters As Object)
        Dim taskParameters As TaskManager.TaskParameters = DirectCast(parameters, TaskManager.TaskParameters)
        Dim task As TaskManager.TaskThread = taskParameters.Task
        Dim data As TransferFileManager.FileTransferParameters = DirectCast(task.Parameters, TransferFileManager.FileTransferParameters)

        ' The returned item number is used later to mark this entry completed, failed, or failed
        ' with an exception.
        Dim taskItem As Integer = task.LogNewTaskItem(String.Format(Localisation.GetTranslation("Tfr.msg.ScanDevN", "Scanning device {0}"), data.DestinationDevice.NamedDeviceLabel.ToUpper))

        Dim device As Media.Storage = data.DestinationDevice
        mostRecentTask = task
        ' Clearing the completion text first means a control opened during this run shows no
        ' result left from the previous one.
        mostRecentCompletionStatus = Nothing
        mostRecentSyncDevice = device
        mostRecentPercentComplete = 0

        Try
            ' Handlers are shared and added per run; the Finally below removes them, otherwise the
            ' next sync on the same device object would fire each handler twice.
            AddDeviceEventHandlers(device)

            Dim result As Boolean
            Try
                Select Case data.TransferType
                    Case FileTransferType.AutoSynchronisation
                        result = device.Synchronise(taskParameters)
                    Case FileTransferType.SynchronisedPlaylistCopy
                        result = device.Synchronise(DirectCast(data, TransferFileManager.PlaylistTransferParameters).SourcePlaylist, taskParameters)
                    Case Else
                        ' Same length as SourceFiles; skipped duplicates are left as Nothing
                        ' rather than removed, so positions stay the same.
                        Dim sourceFiles(data.SourceFiles.Length - 1) As Media.MediaFile
                        Dim onlineSourceFiles As New List(Of Url)

                        For i As Integer = 0 To data.SourceFiles.Length - 1
                            Dim f As Media.MediaFile = data.SourceFiles(i)
                            Dim ignoreFile As Boolean = False

                            ' Without on-the-fly encoding a virtual file is replaced by the file
                            ' behind its URL and later virtual files with that URL are skipped, so
                            ' a multi-track image is sent once. Example: tracks 1 to 3 of one
                            ' image become the full file at index 0 and Nothing at 1 and 2.
                            If f.IsVirtualFile AndAlso Not device.IsOnTheFlyEncodingEnabled Then
                                If onlineSourceFiles.Contains(f.Url) Then
                                    ignoreFile = True
                                Else
                                    f = Media.FileManager.GetFile(f.Url)
                                    onlineSourceFiles.Add(f.Url)
                                End If
                            End If

                            If ignoreFile Then
                                sourceFiles(i) = Nothing
                            Else
                                sourceFiles(i) = f
                            End If
                        Next

                        onlineSourceFiles = Nothing

                        result = device.Synchronise(sourceFiles, taskParameters)
                End Select
            Finally
                ' Runs even when Synchronise throws, so each event has a single subscription when
                ' the next run starts.
                RemoveDeviceEventHandlers(device)
            End Try

            If result Then
                task.LogTaskStatus(taskItem, TaskManager.TaskItemStatus.Completed, True)
            Else
                task.LogTaskStatus(taskItem, TaskManager.TaskItemStatus.Failed, True)

                ' The device supplies the error object; the control shows its message when it is
                ' not Nothing.
                RaiseEvent SynchronisationFailed(device, device.GetSynchronisationError())
            End If
        Catch ex As Threading.ThreadAbortException
        Catch ex As Exception
            ' Any other failure is logged on the task item and reported; a thread abort is caught
            ' separately without a report, since Abort stops a sync by aborting its task.
            task.LogTaskException(taskItem, ex)
            ErrorHandler.ReportError(ex, Nothing)
        End Try
    End Sub 'ExecuteSynchronisedCopyTask

    ''' <summary>
    ''' Routes every device event the progress view needs to a shared handler; this list has to
    ''' match RemoveDeviceEventHandlers exactly, or handlers stay attached after the run.
    ''' </summary>
    Private Shared Sub AddDeviceEventHandlers(ByVal device As Media.Storage)
        AddHandler device.SynchronisationStarting, AddressOf device_SynchronisationStarting
        AddHandler device.SynchronisationProgressChanged, AddressOf device_SynchronisationProgressChanged
        AddHandler device.SynchronisationScanComplete, AddressOf device_SynchronisationScanComplete
        AddHandler device.FileEncodeStarted, AddressOf device_FileEncodeStarted
        AddHandler device.FileEncodeFailed, AddressOf device_FileEncodeFailed
        AddHandler device.FileGainFailed, AddressOf device_FileGainFailed
        AddHandler device.FileEncodeCompleted, AddressOf device_FileEncodeCompleted
        AddHandler device.FileCopyStarted, AddressOf device_FileCopyStarted
        AddHandler device.FileCopyFailed, AddressOf device_FileCopyFailed
        AddHandler device.FileCopyCompleted, AddressOf device_FileCopyCompleted
        AddHandler device.FileUpdateSourceCompleted, AddressOf device_FileUpdateSourceCompleted
        AddHandler device.FileRenameStarted, AddressOf device_FileRenameStarted
        AddHandler device.FileRenameFailed, AddressOf device_FileRenameFailed
        AddHandler device.FileRenameCompleted, AddressOf device_FileRenameCompleted
        AddHandler device.QueryFileDeletion, AddressOf device_QueryFileDeletion
        AddHandler device.FileDeleteStarted, AddressOf device_FileDeleteStarted
        AddHandler device.FileDeleteFailed, AddressOf device_FileDeleteFailed
        AddHandler device.FileDeleteCompleted, AddressOf device_FileDeleteCompleted
        AddHandler device.FileNoUpdate, AddressOf device_FileNoUpdate
        AddHandler device.PlaylistSynchroniseStarted, AddressOf device_PlaylistSynchroniseStarted
        AddHandler device.PlaylistSynchroniseFailed, AddressOf device_PlaylistSynchroniseFailed
        AddHandler device.PlaylistSynchroniseCompleted, AddressOf device_PlaylistSynchroniseCompleted
    End Sub

    Private Shared Sub RemoveDeviceEventHandlers(ByVal device As Media.Storage)
        RemoveHandler device.SynchronisationStarting, AddressOf device_SynchronisationStarting
        RemoveHandler device.SynchronisationProgressChanged, AddressOf device_SynchronisationProgressChanged
        RemoveHandler device.SynchronisationScanComplete, AddressOf device_SynchronisationScanComplete
        RemoveHandler device.FileEncodeStarted, AddressOf device_FileEncodeStarted
        RemoveHandler device.FileEncodeFailed, AddressOf device_FileEncodeFailed
        RemoveHandler device.FileGainFailed, AddressOf device_FileGainFailed
        RemoveHandler device.FileEncodeCompleted, AddressOf device_FileEncodeCompleted
        RemoveHandler device.FileCopyStarted, AddressOf device_FileCopyStarted
        RemoveHandler device.FileCopyFailed, AddressOf device_FileCopyFailed
        RemoveHandler device.FileCopyCompleted, AddressOf device_FileCopyCompleted
        RemoveHandler device.FileUpdateSourceCompleted, AddressOf device_FileUpdateSourceCompleted
        RemoveHandler device.FileRenameStarted, AddressOf device_FileRenameStarted
        RemoveHandler device.FileRenameFailed, AddressOf device_FileRenameFailed
        RemoveHandler device.FileRenameCompleted, AddressOf device_FileRenameCompleted
        RemoveHandler device.QueryFileDeletion, AddressOf device_QueryFileDeletion
        RemoveHandler device.FileDeleteStarted, AddressOf device_FileDeleteStarted
        RemoveHandler device.FileDeleteFailed, AddressOf device_FileDeleteFailed
        RemoveHandler device.FileDeleteCompleted, AddressOf device_FileDeleteCompleted
        RemoveHandler device.FileNoUpdate, AddressOf device_FileNoUpdate
        RemoveHandler device.PlaylistSynchroniseStarted, AddressOf device_PlaylistSynchroniseStarted
        RemoveHandler device.PlaylistSynchroniseFailed, AddressOf device_PlaylistSynchroniseFailed
        RemoveHandler device.PlaylistSynchroniseCompleted, AddressOf device_PlaylistSynchroniseCompleted
    End Sub

    ''' <summary>
    ''' Runs when a task ends. It works out the real outcome from the recorded entries, stores the
    ''' sync completion text, notifies listeners and the taskbar, opens the progress view on
    ''' failure, calls the caller's completion handler, and sets a default status message unless the
    ''' handler supplied its own.
    ''' </summary>
    Private Shared Sub ExecuteTaskCompletion(ByVal sender As TaskManager.TaskThread, ByVal normalCompletion As Boolean)
        Dim task As TaskManager.TaskThread = sender
        Dim data As TransferFileManager.FileTransferParameters = DirectCast(task.Parameters, TransferFileManager.FileTransferParameters)

        Dim failureCount As Integer = 0
        Dim initialisingCount As Integer = 0
        Dim currentCount As Integer = 0
        ' A copy of the list, so the counts and the list handed to the completion handler are not
        ' affected by later changes.
        Dim transferedFiles As List(Of TransferedFile) = New List(Of TransferedFile)(data.TransferedFiles)

        ' An entry still at Started never finished and one at Failed failed; both are left out of
        ' the success count, and of the rest encode entries are skipped because the same file also
        ' has a copy entry. Example: 5 entries with one Failed and one encode Completed give
        ' failureCount 1 and currentCount 3.
        For Each tf As TransferedFile In transferedFiles
            Select Case tf.TransferStatus
                Case FileTransferStatus.Started
                    initialisingCount += 1
                    Continue For
                Case FileTransferStatus.Failed
                    failureCount += 1
                    Continue For
            End Select

            If tf.TransferType <> FileTransferType.EncodeFiles Then
                currentCount += 1
            End If
        Next

        ' Any failed or unfinished entry overrides the task's own view of success.
        If failureCount > 0 OrElse initialisingCount > 0 Then
            normalCompletion = False
        End If

        ' Same numeric ordering as Initialise, so only the sync kinds store a completion text:
        ' Completed when everything finished, Aborted when nothing failed but the run stopped
        ' early, otherwise the failure text.
        If data.TransferType <= FileTransferType.SynchronisedPlaylistCopy Then
            If normalCompletion Then
                mostRecentCompletionStatus = Localisation.GetTranslation("Main.status.Completed", "Completed")
            ElseIf failureCount = 0 Then
                mostRecentCompletionStatus = Localisation.GetTranslation("Main.status.Aborted", "Aborted")
            Else
                mostRecentCompletionStatus = Localisation.GetTranslation("Tfr.msg.SyFa", "Synchronisation failed")
            End If
        End If

        RaiseEvent SynchronisationCompleted(task, normalCompletion)

        TaskBar.SetActivityCompleted(normalCompletion, True)

        ' A failed run with no visible owner opens one on the UI thread so the user sees the
        ' results.
        If (Not normalCompletion) AndAlso task.Owner Is Nothing Then
            MusicBeeApplication.Invoke(New ForceOpenDialogDelegate(AddressOf TransferFileManager.ForceOpenDialog), task)
        End If

        Dim handlerReportedMessage As Boolean = False
        ' The handler gets the snapshot, the destination folder and the caller's parameters; if it
        ' sets StatusMessage that text wins and the default messages below are skipped.
        If data.CompletionHandler IsNot Nothing Then
            Dim e As New TransferFileCompletedArgs(normalCompletion, transferedFiles, data.DestinationFolder, data.CallerParameters)
            data.CompletionHandler(data.DestinationDevice, e)

            If e.StatusMessage IsNot Nothing Then
                handlerReportedMessage = True
                task.SetStatusMessage(e.StatusMessage, False)
            End If
        End If

        If handlerReportedMessage Then
            Return
        End If

        ' Default status per kind; encodes, folder transfers and renames set none. The counts use
        ' currentCount, e.g. 3 successful copies give the count prompt for 3 followed by copied.
        Select Case data.TransferType
            Case FileTransferType.EncodeFiles, FileTransferType.CopyFolder, FileTransferType.MoveFolder, FileTransferType.RenameFiles
            ' A full sync notifies plugins whether or not it succeeded.
            Case FileTransferType.AutoSynchronisation
                PluginManager.Notify(PluginNotifyType.SyncCompleted)

                If Not normalCompletion Then
                    If failureCount = 0 Then
                        task.SetStatusMessage(Localisation.GetTranslation("Tfr.msg.Synoco", "Synchronisation not completed"), False)
                    Else
                        task.SetStatusMessage(Localisation.GetTranslation("Tfr.msg.Syfa", "Synchronisation failed"), False)
                    End If
                Else
                    task.SetStatusMessage(Localisation.GetTranslation("Tfr.msg.Sysuco", "Synchronisation successfully completed"), False)
                End If
            Case FileTransferType.MoveFiles
                task.SetStatusMessage(StringHelper.GetCountPrompt(ItemType.File, currentCount) & " moved", False)
            Case FileTransferType.SynchronisedFileCopy, FileTransferType.CopyFiles
                task.SetStatusMessage(StringHelper.GetCountPrompt(ItemType.File, currentCount) & " copied", False)
            Case FileTransferType.DeleteFiles
                task.SetStatusMessage(StringHelper.GetCountPrompt(ItemType.File, currentCount) & " deleted", False)
            Case FileTransferType.SynchronisedPlaylistCopy
                If Not normalCompletion Then
                    If failureCount = 0 Then
                        task.SetStatusMessage(Localisation.GetTranslation("Tfr.msg.Synoco", "Synchronisation not completed"), False)
                    Else
                        task.SetStatusMessage(Localisation.GetTranslation("Tfr.msg.Syfa", "Synchronisation failed"), False)
                    End If
                Else
                    task.SetStatusMessage(Localisation.GetTranslation("Tfr.msg.Sysuco", "Synchronisation successfully completed"), False)
                End If
        End Select


    End Sub 'ExecuteTaskCompletion

    ''' <summary>
    ''' Resets taskbar progress to 0 and forwards the start to listeners, which reset their
    ''' counters.
    ''' </summary>
    Private Shared Sub device_SynchronisationStarting(ByVal device As Media.Storage, ByVal callerParameters As Object)
        TaskBar.SetActivityProgress(0)
        RaiseEvent SynchronisationStarting(device)
    End Sub

    ''' <summary>
    ''' callerParameters is the TaskParameters passed to device.Synchronise, which is how every
    ''' device handler finds its task.
    ''' </summary>
    Private Shared Sub device_SynchronisationProgressChanged(ByVal device As Media.Storage, ByVal callerParameters As Object)
        UpdateProgress(device, DirectCast(callerParameters, TaskManager.TaskParameters))
    End Sub

    ''' <summary>
    ''' Forwarded so controls can read the device's file total and hide the scanning note.
    ''' </summary>
    Private Shared Sub device_SynchronisationScanComplete(ByVal device As Media.Storage, ByVal callerParameters As Object)
        RaiseEvent SynchronisationScanComplete(device)
    End Sub

    ''' <summary>
    ''' Records the start of one file step. Without a device or without progress totals, the status
    ''' line names the file and the kind of step; otherwise it shows the percentage. A new entry is
    ''' appended under the list lock, and FileTransferStarted makes each control append the matching
    ''' row.
    ''' </summary>
    Private Shared Sub OnFileTransferStarted(ByVal sender As Media.Storage, ByVal callerParameters As Object, ByVal sourceUrl As Url, ByVal sourceFile As Media.MediaFile, ByVal transferType As FileTransferType)
        Dim taskParameters As TaskManager.TaskParameters = DirectCast(callerParameters, TaskManager.TaskParameters)
        Dim params As TransferFileManager.FileTransferParameters = DirectCast(taskParameters.Parameters, TransferFileManager.FileTransferParameters)

        Dim filename As String = sourceFile(Media.TagCode.ArtistAndTitle)

        ' ExecuteTask passes DestinationDevice, which is Nothing for its file copies and moves, so
        ' those take the per-file message branch.
        If sender Is Nothing OrElse sender.SyncProgressFileTotal = 0 OrElse sender.SyncProgressWeightedTotal = 0 Then
            Select Case transferType
                Case FileTransferType.EncodeFiles
                    taskParameters.Task.SetStatusMessage(String.Format(Localisation.GetTranslation("Rip.msg.En{", "Encoding '{0}'"), filename))

                Case FileTransferType.CopyFiles
                    taskParameters.Task.SetStatusMessage(String.Format(Localisation.GetTranslation("Tfr.msg.Copy0", "Copying '{0}'"), filename))

                Case FileTransferType.AutoSynchronisation, FileTransferType.SynchronisedFileCopy, FileTransferType.SynchronisedPlaylistCopy
                    taskParameters.Task.SetStatusMessage(String.Format(Localisation.GetTranslation("Tfr.msg.Copy0to1", "Copying '{0}' to {1}"), filename, sender.NamedDeviceLabel.ToUpper))

                Case FileTransferType.RenameFiles
                    taskParameters.Task.SetStatusMessage(String.Format(Localisation.GetTranslation("Tfr.msg.Ren0", "Renaming '{0}'"), filename))

                Case FileTransferType.MoveFiles
                    taskParameters.Task.SetStatusMessage(String.Format(Localisation.GetTranslation("Tfr.msg.Move0", "Moving '{0}'"), filename))

                Case FileTransferType.DeleteFiles
                    taskParameters.Task.SetStatusMessage(String.Format(Localisation.GetTranslation("Tfr.msg.Del0", "Deleting '{0}'"), filename))
            End Select
        Else
            UpdateProgress(sender, taskParameters)
        End If

        Dim file As New TransferedFile(sourceUrl, sourceFile, transferType)

        ' Additions here and status changes in the failure and completion methods all take this
        ' lock.
        SyncLock params.TransferedFiles
            params.TransferedFiles.Add(file)
        End SyncLock

        RaiseEvent FileTransferStarted(taskParameters.Task, transferType, filename)
    End Sub

    ''' <summary>
    ''' Shows the weighted percentage on the status line and the taskbar. The +1 keeps the division
    ''' valid when the total is 0; example: count 50 and total 99 give 5000 \ 100 = 50. Nothing
    ''' happens without a device or when the integer percentage has not changed.
    ''' </summary>
    Private Shared Sub UpdateProgress(ByVal sender As Media.Storage, ByVal taskParameters As TaskManager.TaskParameters)
        If sender Is Nothing Then
            Return
        End If

        Dim percent As Integer = (sender.SyncProgressWeightedCount * 100) \ (sender.SyncProgressWeightedTotal + 1)

        If percent = mostRecentPercentComplete Then
            Return
        End If

        mostRecentPercentComplete = percent
        taskParameters.Task.SetStatusMessage(String.Format(Localisation.GetTranslation("Tfr.msg.SyncProgr", "Synchronising files...   {0} % complete"), percent))
        TaskBar.SetActivityProgress(percent)
    End Sub

    ''' <summary>
    ''' Marks the latest entry for this URL failed and stores the exception; searching from the end
    ''' hits the most recent step when a file has both an encode and a copy entry. If no entry has
    ''' the URL the list is unchanged.
    ''' </summary>
    Private Shared Sub OnFileTransferFailed(ByVal sender As Media.Storage, ByVal callerParameters As Object, ByVal sourceUrl As Url, ByVal ex As Exception)
        ErrorHandler.LogMessage(ex.Message)

        Dim taskParameters As TaskManager.TaskParameters = DirectCast(callerParameters, TaskManager.TaskParameters)
        Dim params As TransferFileManager.FileTransferParameters = DirectCast(taskParameters.Parameters, TransferFileManager.FileTransferParameters)

        SyncLock params.TransferedFiles
            Dim files As List(Of TransferedFile) = params.TransferedFiles

            For i As Integer = files.Count - 1 To 0 Step -1
                If files(i).SourceUrl = sourceUrl Then
                    Dim file As TransferedFile = files(i)
                    file.TransferStatus = FileTransferStatus.Failed
                    file.Exception = ex
                    ' The changed entry is stored back at its index so the list holds the new
                    ' status.
                    files(i) = file

                    ' Raised with the entry's own kind, so the control writes the matching failure
                    ' wording into row i.
                    RaiseEvent FileTransferFailed(taskParameters.Task, file.TransferType, i, ex)
                    Exit For
                End If
            Next
        End SyncLock

        UpdateProgress(sender, taskParameters)
    End Sub

    ''' <summary>
    ''' Marks one recorded entry completed and attaches the target file. It takes the latest entry
    ''' with this URL that is not yet completed; for a virtual source with a target, the track
    ''' numbers must match too, so each track of one image closes its own entry.
    ''' </summary>
    Private Shared Sub OnFileTransferCompleted(ByVal sender As Media.Storage, ByVal callerParameters As Object, ByVal sourceUrl As Url, ByVal targetFile As Media.MediaFile)
        Dim taskParameters As TaskManager.TaskParameters = DirectCast(callerParameters, TaskManager.TaskParameters)
        Dim params As TransferFileManager.FileTransferParameters = DirectCast(taskParameters.Parameters, TransferFileManager.FileTransferParameters)

        SyncLock params.TransferedFiles
            Dim files As List(Of TransferedFile) = params.TransferedFiles

            For index As Integer = files.Count - 1 To 0 Step -1
                Dim file As TransferedFile = files(index)

                ' TransderedIndices.Add is evaluated last and returns False for an index already
                ' completed, so an entry closes at most once and the search moves to an earlier
                ' one. Example: tracks 1 and 2 of one image at indices 0 and 1; completing track 1
                ' skips index 1 on the track number and closes index 0.
                If file.SourceUrl <> sourceUrl OrElse (file.SourceFile.IsVirtualFile AndAlso targetFile IsNot Nothing AndAlso file.SourceFile.TrackNo <> targetFile.TrackNo) OrElse Not params.TransderedIndices.Add(index) Then
                    Continue For
                End If

                ' targetFile is Nothing for an encode step, since the encoded temporary file is
                ' not the final target.
                file.TargetFile = targetFile
                file.TransferStatus = FileTransferStatus.Completed
                files(index) = file

                RaiseEvent FileTransferCompleted(taskParameters.Task, file.TransferType, index)

                Exit For
            Next
        End SyncLock

        UpdateProgress(sender, taskParameters)
    End Sub

    ''' <summary>
    ''' These device handlers translate each device event into one of the three record methods,
    ''' choosing the transfer kind for starts.
    ''' </summary>
    Private Shared Sub device_FileEncodeStarted(ByVal sender As Media.Storage, ByVal callerParameters As Object, ByVal sourceUrl As Url, ByVal [file] As Media.MediaFile)
        OnFileTransferStarted(sender, callerParameters, sourceUrl, [file], FileTransferType.EncodeFiles)
    End Sub

    Private Shared Sub device_FileEncodeFailed(ByVal sender As Media.Storage, ByVal callerParameters As Object, ByVal sourceUrl As Url, ByVal [file] As Media.MediaFile, ByVal ex As Exception)
        OnFileTransferFailed(sender, callerParameters, sourceUrl, ex)
    End Sub

    ''' <summary>
    ''' A gain failure marks the same entry failed as an encode failure would.
    ''' </summary>
    Private Shared Sub device_FileGainFailed(ByVal sender As Media.Storage, ByVal callerParameters As Object, ByVal sourceUrl As Url, ByVal [file] As Media.MediaFile, ByVal ex As Exception)
        OnFileTransferFailed(sender, callerParameters, sourceUrl, ex)
    End Sub

    Private Shared Sub device_FileEncodeCompleted(ByVal sender As Media.Storage, ByVal callerParameters As Object, ByVal sourceUrl As Url, ByVal [file] As Media.MediaFile)
        OnFileTransferCompleted(sender, callerParameters, sourceUrl, [file])
    End Sub

    ''' <summary>
    ''' Copy starts are recorded as SynchronisedFileCopy for every sync kind and as CopyFiles for
    ''' plain copies, so the row wording and completion counts treat them as copies.
    ''' </summary>
    Private Shared Sub device_FileCopyStarted(ByVal sender As Media.Storage, ByVal callerParameters As Object, ByVal sourceUrl As Url, ByVal [file] As Media.MediaFile)
        Dim transferType As FileTransferType
        Select Case (DirectCast(DirectCast(callerParameters, TaskManager.TaskParameters).Parameters, TransferFileManager.FileTransferParameters)).TransferType
            Case FileTransferType.AutoSynchronisation, FileTransferType.SynchronisedFileCopy, FileTransferType.SynchronisedPlaylistCopy
                transferType = FileTransferType.SynchronisedFileCopy

            Case FileTransferType.CopyFiles
                transferType = FileTransferType.CopyFiles
        End Select

        OnFileTransferStarted(sender, callerParameters, sourceUrl, [file], transferType)
    End Sub

    Private Shared Sub device_FileCopyFailed(ByVal sender As Media.Storage, ByVal callerParameters As Object, ByVal sourceUrl As Url, ByVal [file] As Media.MediaFile, ByVal ex As Exception)
        OnFileTransferFailed(sender, callerParameters, sourceUrl, ex)
    End Sub

    Private Shared Sub device_FileCopyCompleted(ByVal sender As Media.Storage, ByVal callerParameters As Object, ByVal sourceUrl As Url, ByVal [file] As Media.MediaFile)
        OnFileTransferCompleted(sender, callerParameters, sourceUrl, [file])
    End Sub

    ''' <summary>
    ''' Submits the source file for scrobbling unless device plays are excluded in the settings; no
    ''' list entry is recorded.
    ''' </summary>
    Private Shared Sub device_FileUpdateSourceCompleted(ByVal sender As Media.Storage, ByVal callerParameters As Object, ByVal url As Url, ByVal [file] As Media.MediaFile, ByVal deviceFile As Media.MediaFile, ByVal incrementalPlayCount As Integer)
        If Not Settings.PlayerSettings.Scrobbling.ExcludeDevices Then
            Media.PlayManager.Scrobbling.Submit([file])
        End If
    End Sub


    ''' <summary>
    ''' Renames are keyed by the old URL, which the failure and completion calls use as well.
    ''' </summary>
    Private Shared Sub device_FileRenameStarted(ByVal sender As Media.Storage, ByVal callerParameters As Object, ByVal fromUrl As Url, ByVal [file] As Media.MediaFile, ByVal toUrl As Url)
        OnFileTransferStarted(sender, callerParameters, fromUrl, [file], FileTransferType.RenameFiles)
    End Sub

    Private Shared Sub device_FileRenameFailed(ByVal sender As Media.Storage, ByVal callerParameters As Object, ByVal fromUrl As Url, ByVal [file] As Media.MediaFile, ByVal toUrl As Url, ByVal ex As Exception)
        OnFileTransferFailed(sender, callerParameters, fromUrl, ex)
    End Sub

    Private Shared Sub device_FileRenameCompleted(ByVal sender As Media.Storage, ByVal callerParameters As Object, ByVal fromUrl As Url, ByVal [file] As Media.MediaFile, ByVal toUrl As Url)
        OnFileTransferCompleted(sender, callerParameters, fromUrl, [file])
    End Sub

    ''' <summary>
    ''' Brings the progress view up on the UI thread before asking the control to show the deletion
    ''' list.
    ''' </summary>
    Private Shared Sub device_QueryFileDeletion(ByVal sender As Media.Storage, ByVal callerParameters As Object, ByVal e As QueryProceedEventArgs)
        Dim task As TaskManager.TaskThread = DirectCast(callerParameters, TaskManager.TaskParameters).Task
        MusicBeeApplication.Invoke(New ForceOpenDialogDelegate(AddressOf TransferFileManager.ForceOpenDialog), task)
        RaiseEvent QueryFileDelete(task, sender, e)
    End Sub

    Private Shared Sub device_FileDeleteStarted(ByVal sender As Media.Storage, ByVal callerParameters As Object, ByVal sourceUrl As Url, ByVal [file] As Media.MediaFile)
        OnFileTransferStarted(sender, callerParameters, sourceUrl, [file], FileTransferType.DeleteFiles)
    End Sub

    Private Shared Sub device_FileDeleteFailed(ByVal sender As Media.Storage, ByVal callerParameters As Object, ByVal sourceUrl As Url, ByVal [file] As Media.MediaFile, ByVal ex As Exception)
        OnFileTransferFailed(sender, callerParameters, sourceUrl, ex)
    End Sub

    Private Shared Sub device_FileDeleteCompleted(ByVal sender As Media.Storage, ByVal callerParameters As Object, ByVal sourceUrl As Url, ByVal [file] As Media.MediaFile)
        OnFileTransferCompleted(sender, callerParameters, sourceUrl, [file])
    End Sub

    ''' <summary>
    ''' A file skipped as identical is recorded as a started and completed copy, so it shows as
    ''' Copied and counts as a success; other reasons record nothing.
    ''' </summary>
    Private Shared Sub device_FileNoUpdate(ByVal sender As Media.Storage, ByVal callerParameters As Object, ByVal sourceUrl As Url, ByVal [file] As Media.MediaFile, ByVal reason As Media.FileNoUpdateReason)
        If reason = Media.FileNoUpdateReason.FileIsIdentical Then
            OnFileTransferStarted(sender, callerParameters, sourceUrl, [file], FileTransferType.SynchronisedFileCopy)
            OnFileTransferCompleted(sender, callerParameters, sourceUrl, [file])
        End If
    End Sub

    ''' <summary>
    ''' Builds a MediaFile holding only the playlist URL and a Playlist title, so the playlist shows
    ''' as a row like a file.
    ''' </summary>
    Private Shared Sub device_PlaylistSynchroniseStarted(ByVal sender As Media.Storage, ByVal callerParameters As Object, ByVal playlist As Media.PlaylistInfo)
        Dim data As TaskManager.TaskParameters = DirectCast(callerParameters, TaskManager.TaskParameters)
        Dim file As New Media.MediaFile
        file.Url = playlist.Url
        file(Media.TagCode.Title) = Localisation.GetTranslation("Main.menu.Playlist", "Playlist") & " '" & playlist.Name & "'"
        OnFileTransferStarted(sender, callerParameters, playlist.Url, file, FileTransferType.SynchronisedPlaylistCopy)
    End Sub

    Private Shared Sub device_PlaylistSynchroniseFailed(ByVal sender As Media.Storage, ByVal callerParameters As Object, ByVal sourceUrl As Url, ByVal playlist As Media.PlaylistInfo, ByVal ex As Exception)
        OnFileTransferFailed(sender, callerParameters, sourceUrl, ex)
    End Sub


    ''' <summary>
    ''' Completion passes a MediaFile with only the playlist URL as the target.
    ''' </summary>
    Private Shared Sub device_PlaylistSynchroniseCompleted(ByVal sender As Media.Storage, ByVal callerParameters As Object, ByVal sourceUrl As Url, ByVal playlist As Media.PlaylistInfo)
        Dim file As Media.MediaFile = New Media.MediaFile
        file.Url = playlist.Url
        OnFileTransferCompleted(sender, callerParameters, sourceUrl, file)
    End Sub

    Private Sub device_Closed(ByVal sender As Media.Storage)
        RaiseEvent DeviceClosed(sender)
    End Sub

    ''' <summary>
    ''' Used with MusicBeeApplication.Invoke so window handling runs on the UI thread.
    ''' </summary>
    Private Delegate Sub ForceOpenDialogDelegate(ByVal task As TaskManager.TaskThread)

    ''' <summary>
    ''' Makes the task's progress window visible: creates it through OwnerCreateHandler when there
    ''' is none, or restores an existing one; then disables its minimise box and pumps pending
    ''' messages so it paints.
    ''' </summary>
    Private Shared Sub ForceOpenDialog(ByVal task As TaskManager.TaskThread)
        If task.Owner Is Nothing Then
            If task.OwnerCreateHandler IsNot Nothing Then
                task.OwnerCreateHandler(task)
            End If
        Else
            task.Owner.Visible = True
            task.Owner.WindowState = System.Windows.Forms.FormWindowState.Normal
        End If

        If task.Owner IsNot Nothing Then
            task.Owner.MinimizeBox = False
        End If

        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Worker for plain copies and moves of files and folders. A folder transfer is one
    ''' StorageManager call; file transfers loop over SourceFiles and record each step through the
    ''' record methods, so rows and completion counts follow. A failure on one file is recorded and
    ''' the loop goes on to the next.
    ''' </summary>
    Private Shared Sub ExecuteTask(ByVal parameters As Object)
        Dim taskParameters As TaskManager.TaskParameters = DirectCast(parameters, TaskManager.TaskParameters)
        Dim task As TaskManager.TaskThread = taskParameters.Task
        Dim data As TransferFileManager.FileTransferParameters = DirectCast(task.Parameters, TransferFileManager.FileTransferParameters)
        Dim taskItem As Integer
        Dim targetDevice As Media.Storage = Nothing
        Dim syncSettings As Media.SynchronisationSettings = Nothing
        Dim encodeOnTheFly As Boolean = False
        Dim targetFile As Media.MediaFile = Nothing

        Select Case data.TransferType
            Case FileTransferType.CopyFiles, FileTransferType.CopyFolder
                taskItem = task.LogNewTaskItem(Localisation.GetTranslation("Tfr.msg.Cofil", "Copying files"))
            Case FileTransferType.MoveFiles, FileTransferType.MoveFolder
                taskItem = task.LogNewTaskItem(Localisation.GetTranslation("Tfr.msg.Mofil", "Moving files"))
            ' Playlist copies belong to ExecuteSynchronisedCopyTask; this worker returns at once.
            Case FileTransferType.SynchronisedPlaylistCopy
                Return
        End Select

        If data.TransferType = FileTransferType.CopyFolder Then
            Try
                ' Folder transfers record no entries, so ExecuteTaskCompletion sees an empty list
                ' and keeps the task's own completion flag.
                Media.StorageManager.CopyFolder(data.SourceFolder, data.DestinationFolder.FolderPath)
                task.LogTaskStatus(taskItem, TaskManager.TaskItemStatus.Completed, True)
            Catch ex As ThreadAbortException
            Catch ex As Exception
                task.LogTaskException(taskItem, ex)
                task.SetStatusMessage(ex.Message)
            End Try
        ElseIf data.TransferType = FileTransferType.MoveFolder Then
            Try
                Media.StorageManager.MoveFolder(data.SourceFolder, data.DestinationFolder.FolderPath)
                task.LogTaskStatus(taskItem, TaskManager.TaskItemStatus.Completed, True)
            Catch ex As ThreadAbortException
            Catch ex As Exception
                task.LogTaskException(taskItem, ex)
                task.SetStatusMessage(ex.Message)
            End Try
        Else
            Try
                ' On-the-fly encoding applies only when copying to a removable device with that
                ' option enabled.
                If data.TransferType = FileTransferType.CopyFiles Then
                    targetDevice = Media.StorageManager.GetStorage(data.DestinationFolder.Url)
                    syncSettings = targetDevice.SyncSettings
                    encodeOnTheFly = targetDevice.IsRemoveableDevice AndAlso targetDevice.IsOnTheFlyEncodingEnabled
                End If

                Dim onlineSourceFiles As New List(Of Url)
                ' Maps each source folder to where its files went, compared case-insensitively,
                ' for the folder clean-up after moves.
                Dim movedFolders As New Dictionary(Of FolderLocation, FolderLocation)(FolderLocationComparer.OrdinalIgnoreCase)

                For index As Integer = 0 To data.SourceFiles.Length - 1
                    ' The taskbar shows 1 for the first file and index * 100 \ count afterwards;
                    ' with 4 files that is 1, 25, 50, 75.
                    TaskBar.SetActivityProgress(If(index = 0, 1, (index * 100) \ data.SourceFiles.Length))

                    Dim sourceFile As Media.MediaFile = data.SourceFiles(index)
                    Dim sourceUrl As Url = Url.Empty

                    Try
                        ' Nothing entries are skipped, as are repeats of a virtual file's URL once
                        ' the file behind it has been fetched, except when copying with on-the-fly
                        ' encoding, where each track is handled on its own.
                        Dim ignoreFile As Boolean = sourceFile Is Nothing

                        If Not ignoreFile Then
                            sourceUrl = sourceFile.Url

                            If sourceFile.IsVirtualFile Then
                                If data.TransferType <> FileTransferType.CopyFiles OrElse Not encodeOnTheFly Then
                                    If onlineSourceFiles.Contains(sourceUrl) Then
                                        ignoreFile = True
                                    Else
                                        sourceFile = Media.FileManager.GetFile(sourceUrl)
                                        onlineSourceFiles.Add(sourceUrl)
                                    End If
                                End If
                            End If
                        End If

                        If ignoreFile Then
                            Continue For
                        End If

                        ' Files on web storage are skipped without any entry.
                        If sourceFile.Storage.StorageType = Media.StorageType.WebStorage Then
                            Continue For
                        End If

                        If data.TransferType = FileTransferType.CopyFiles Then
                            ' The target keeps the source file name but takes the destination
                            ' folder.
                            Dim targetUrl As New Url(CStr(sourceUrl))
                            targetUrl.FolderPath = data.DestinationFolder.FolderPath

                            If data.PreserveOrdering Then
                                ' Position prefix from the source order, e.g. the first file
                                ' 'song.mp3' becomes '01-song.mp3'; from the 100th file on the
                                ' prefix has three digits.
                                targetUrl.Filename = (index + 1).ToString("00") & "-" & targetUrl.Filename
                            End If

                            Dim encodeFile As Boolean = False

                            If encodeOnTheFly Then
                                Dim codec As Media.FileCodec = Media.File.GetCodec(sourceFile)

                                ' Encode decision: with ConvertUnsupportedFormatsOnly a USB drive
                                ' converts anything not already in the chosen codec and other
                                ' devices convert codecs they do not list as supported; with
                                ' ConvertLosslessFormatsOnly only lossless sources are converted;
                                ' otherwise every file is.
                                If syncSettings.ConvertUnsupportedFormatsOnly Then
                                    If targetDevice.PortableDeviceType = Media.PortableDeviceType.UsbDrive Then
                                        encodeFile = Not (codec = syncSettings.Codec)
                                    Else
                                        encodeFile = Not targetDevice.SupportedAudioFormats.Contains(codec)
                                    End If
                                ElseIf syncSettings.ConvertLosslessFormatsOnly Then
                                    encodeFile = Media.File.IsLosslessCodec(codec)
                                Else
                                    encodeFile = True
                                End If

                                ' Each encoded track of a virtual file gets its own name, e.g.
                                ' 'album.flac' track 3 becomes 'album_Track03.flac' before the
                                ' extension is replaced by the encoder's; an unparsable track
                                ' number gives _Track00.
                                If encodeFile AndAlso sourceFile.IsVirtualFile Then
                                    Dim trackNo As Integer
                                    Integer.TryParse(sourceFile(Media.TagCode.TrackNo), trackNo)
                                    targetUrl.Filename = targetUrl.FilenameWithoutExtension & "_Track" & trackNo.ToString("00") & targetUrl.FilenameExtension
                                End If
                            End If

                            Dim existingFile As Media.MediaFile = Nothing

                            ' With replace set to No a free name is found by numbering from 2:
                            ' 'a.mp3' becomes 'a (2).mp3', then 'a (3).mp3'. Otherwise a library
                            ' entry at the target is kept so its date added and category can be
                            ' carried over.
                            If data.ReplaceTarget = FileTransferReplaceFile.No Then
                                Dim count As Integer = 1
                                Dim baseName As String = targetUrl.FilenameWithoutExtension
                                While Media.StorageManager.FileExists(targetUrl)
                                    count += 1
                                    targetUrl.Filename = baseName & " (" & CStr(count) & ")" & targetUrl.FilenameExtension
                                End While
                            ElseIf Media.Library.IsInLibrary(targetUrl) Then
                                existingFile = Media.FileManager.GetFile(targetUrl)
                            End If

                            If encodeFile Then
                                ' An encoded file gets two entries: the encode step, closed
                                ' without a target once encoding succeeds, then a copy step for
                                ' the encoded file.
                                OnFileTransferStarted(data.DestinationDevice, taskParameters, sourceUrl, sourceFile, FileTransferType.EncodeFiles)

                                Dim tempUrl As Url = Url.Empty
                                Try
                                    ' The encoded file is temporary; its URL is kept so the
                                    ' Finally deletes it whether or not the copy succeeds.
                                    sourceFile = Media.File.Encode(sourceFile, syncSettings.EncodingProfile, syncSettings.LevelVolume, syncSettings.LevelVolumeType, True)
                                    tempUrl = sourceFile.Url
                                    ' The target takes the encoded file's extension.
                                    targetUrl.FilenameExtension = sourceFile.Url.FilenameExtension
                                    OnFileTransferCompleted(data.DestinationDevice, taskParameters, sourceUrl, Nothing)
                                    OnFileTransferStarted(data.DestinationDevice, taskParameters, sourceUrl, sourceFile, data.TransferType)
                                    targetFile = Media.FileManager.CopyFile(sourceFile, targetUrl, Media.MediaCategory.None, Nothing)
                                Finally
                                    ' tempUrl is still empty if Encode threw, so nothing is
                                    ' deleted then.
                                    If Not tempUrl.IsEmpty Then
                                        Media.StorageManager.DeleteFile(tempUrl, True, True)
                                    End If
                                End Try
                            Else
                                OnFileTransferStarted(data.DestinationDevice, taskParameters, sourceUrl, sourceFile, data.TransferType)

                                ' Three copy routes: replacing a library file keeps its date added
                                ' and category and refreshes the cache; copying into the organised
                                ' music folder passes the copy to MoveToLibrary; anything else
                                ' uses FileManager.CopyFile.
                                If existingFile IsNot Nothing Then
                                    targetFile = Media.StorageManager.CopyFile(sourceFile, targetUrl)
                                    targetFile.DateAdded = existingFile.DateAdded
                                    targetFile.Category = existingFile.Category
                                    Media.FileManager.UpdateCache(targetFile)
                                ElseIf Media.Library.KeepOrganised AndAlso Media.Library.IsInOrganisedFolder(CType(data.DestinationFolder.FolderPath, Url), Media.MediaCategory.Music) Then
                                    targetFile = Media.StorageManager.CopyFile(sourceFile, targetUrl)
                                    Media.FileManager.MoveToLibrary(Media.MediaCategory.Music, targetFile, False, targetUrl)
                                Else
                                    targetFile = Media.FileManager.CopyFile(sourceFile, targetUrl, Media.MediaCategory.None, Nothing)
                                End If
                            End If

                            ' Closes the copy entry with the resulting file.
                            OnFileTransferCompleted(data.DestinationDevice, taskParameters, sourceUrl, targetFile)
                        ElseIf data.TransferType = FileTransferType.MoveFiles Then
                            Dim suspendedFile As Media.MediaFile = Nothing

                            ' A playing file is suspended before the move and resumed at its new
                            ' URL afterwards.
                            If Media.Player.IsFilePlaying(sourceFile, False) Then
                                suspendedFile = Media.Player.SetSuspended(True, sourceFile)
                            End If

                            OnFileTransferStarted(data.DestinationDevice, taskParameters, sourceUrl, sourceFile, data.TransferType)

                            Dim movedFile As Media.MediaFile
                            Dim targetUrl As New Url(CStr(sourceUrl))
                            targetUrl.FolderPath = data.DestinationFolder.FolderPath
                            Dim sourceFolder As FolderLocation
                            Dim movedFolder As FolderLocation

                            ' Replace No picks a free numbered name as for copies; replace Yes
                            ' deletes an existing target, first copying its category and date
                            ' added onto the moving file when it is cached.
                            If data.ReplaceTarget = FileTransferReplaceFile.No Then
                                Dim count As Integer = 1
                                Dim baseName As String = targetUrl.FilenameWithoutExtension
                                While Media.StorageManager.FileExists(targetUrl)
                                    count += 1
                                    targetUrl.Filename = baseName & " (" & CStr(count) & ")" & targetUrl.FilenameExtension
                                End While
                            ElseIf Media.StorageManager.FileExists(targetUrl) Then
                                If Media.FileManager.IsCached(targetUrl) Then
                                    Dim existingFile As Media.MediaFile = Media.FileManager.GetFile(targetUrl)
                                    sourceFile.Category = existingFile.Category
                                    sourceFile.DateAdded = existingFile.DateAdded
                                End If

                                Media.StorageManager.DeleteFile(targetUrl, False, True)
                            End If

                            ' Captured before the move so the folder the file came from is
                            ' recorded.
                            sourceFolder = sourceFile.Url.FolderPath

                            ' A move into the organised music folder unlinks the file, moves it
                            ' and passes it to MoveToLibrary; other moves use
                            ' FileManager.MoveFile.
                            If Media.Library.KeepOrganised AndAlso Media.Library.IsInOrganisedFolder(CType(data.DestinationFolder.FolderPath, Url), Media.MediaCategory.Music) Then
                                Media.FileManager.RemoveLink(sourceFile)
                                Media.StorageManager.MoveFile(sourceFile, targetUrl)
                                movedFile = sourceFile
                                Media.FileManager.MoveToLibrary(Media.MediaCategory.Music, movedFile, False, targetUrl)
                            Else
                                movedFile = Media.FileManager.MoveFile(sourceFile, targetUrl)
                            End If

                            ' The first move from a folder records its destination; a later move
                            ' from the same folder to a different destination sets the entry to
                            ' Empty. Example: two files from folder A landing in X and then Y
                            ' leave A mapped to Empty.
                            If Not movedFolders.TryGetValue(sourceFolder, movedFolder) Then
                                movedFolders.Add(sourceFolder, movedFile.Url.FolderPath)
                            ElseIf Not movedFolder.IsEmpty AndAlso movedFile.Url.FolderPath <> movedFolder Then
                                movedFolders(sourceFolder) = FolderLocation.Empty
                            End If

                            If suspendedFile IsNot Nothing Then
                                suspendedFile.Url = movedFile.Url
                                Media.Player.SetSuspended(False, sourceFile)
                            End If

                            OnFileTransferCompleted(data.DestinationDevice, taskParameters, sourceUrl, movedFile)
                        End If
                    Catch ex As ThreadAbortException
                    Catch ex As Exception
                        ' The failure is recorded against this file and the loop continues; a
                        ' thread abort is caught separately, but the runtime raises it again at
                        ' the end of that Catch, which ends the loop.
                        OnFileTransferFailed(data.DestinationDevice, taskParameters, sourceUrl, ex)
                    End Try
                Next

                ' Clean-up runs once after all files, with the folder map only when files were
                ' moved.
                Media.FileManager.CleanUpOrganisedFolders()

                If movedFolders.Count > 0 Then
                    Media.FileManager.CleanUpFolders(movedFolders, Media.Library.KeepOrganised AndAlso Media.Library.Settings.MoveNonMediaFiles)
                End If

                ' The task item is marked completed even when single files failed; those failures
                ' sit in the recorded entries, where ExecuteTaskCompletion counts them.
                task.LogTaskStatus(taskItem, TaskManager.TaskItemStatus.Completed, True)
            Catch ex As ThreadAbortException
            Catch ex As Exception
                ErrorHandler.LogError(ex)
                task.LogTaskException(taskItem, ex)
            End Try
        End If
    End Sub 'ExecuteTask

    ''' <summary>
    ''' Not filtered by task: every control resets its counters when any device starts syncing.
    ''' </summary>
    Private Sub TransferFileDialog_SynchronisationStarting(ByVal sender As Media.Storage)
        totalCount = 0
        failedCount = 0
    End Sub

    ''' <summary>
    ''' Reads the device's file total for the processing line, then hides the scanning note on the
    ''' UI thread.
    ''' </summary>
    Private Sub TransferFileDialog_SynchronisationScanComplete(ByVal sender As Media.Storage)
        totalCount = sender.SyncProgressFileTotal
        MusicBeeApplication.Invoke(New MethodInvoker(AddressOf HideScanningMessage))
    End Sub

    Private Sub HideScanningMessage()
        scanningDeviceMessage.Visible = False
    End Sub

    ''' <summary>
    ''' Shows the device's error message; nothing changes when the device supplied none.
    ''' </summary>
    Private Sub TransferFileDialog_SynchronisationFailed(ByVal sender As Media.Storage, ByVal ex As Exception)
        If ex IsNot Nothing Then
            message.Text = ex.Message
        End If
    End Sub

    ''' <summary>
    ''' Appends a row on the UI thread for each step of this control's own task.
    ''' </summary>
    Private Sub TransferFileDialog_FileTransferStarted(ByVal sender As TaskManager.TaskThread, ByVal transferType As FileTransferType, ByVal filename As String)
        If sender Is task Then
            MusicBeeApplication.Invoke(New AddItemDelegate(AddressOf AddItem), New Object() {transferType, filename})
        End If
    End Sub

    ''' <summary>
    ''' Counts the failure and rewrites row index with the failure wording for its kind; folder
    ''' kinds change no row.
    ''' </summary>
    Private Sub TransferFileDialog_FileTransferFailed(ByVal sender As TaskManager.TaskThread, ByVal transferType As FileTransferType, ByVal index As Integer, ByVal ex As Exception)
        If sender Is task Then
            failedCount += 1

            Select Case transferType
                Case FileTransferType.CopyFolder, FileTransferType.MoveFolder
                Case FileTransferType.EncodeFiles
                    MusicBeeApplication.Invoke(New UpdateItemDelegate(AddressOf UpdateItem), New Object() {index, "Encode Failed - " & ex.Message})
                Case FileTransferType.SynchronisedFileCopy, FileTransferType.SynchronisedPlaylistCopy, FileTransferType.CopyFiles
                    MusicBeeApplication.Invoke(New UpdateItemDelegate(AddressOf UpdateItem), New Object() {index, "Copy Failed - " & ex.Message})
                Case FileTransferType.RenameFiles
                    MusicBeeApplication.Invoke(New UpdateItemDelegate(AddressOf UpdateItem), New Object() {index, "Rename Failed - " & ex.Message})
                Case FileTransferType.MoveFiles
                    MusicBeeApplication.Invoke(New UpdateItemDelegate(AddressOf UpdateItem), New Object() {index, "Move Failed - " & ex.Message})
                Case FileTransferType.DeleteFiles
                    MusicBeeApplication.Invoke(New UpdateItemDelegate(AddressOf UpdateItem), New Object() {index, "Delete Failed - " & ex.Message})
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Rewrites row index with the completed wording for the entry's kind.
    ''' </summary>
    Private Sub TransferFileDialog_FileTransferCompleted(ByVal sender As TaskManager.TaskThread, ByVal transferType As FileTransferType, ByVal index As Integer)
        If sender Is task Then
            Select Case transferType
                Case FileTransferType.CopyFolder, FileTransferType.MoveFolder
                Case FileTransferType.EncodeFiles
                    MusicBeeApplication.Invoke(New UpdateItemDelegate(AddressOf UpdateItem), New Object() {index, Localisation.GetTranslation("Tfr.msg.Encoded", "Encoded")})
                Case FileTransferType.SynchronisedFileCopy, FileTransferType.SynchronisedPlaylistCopy, FileTransferType.CopyFiles
                    MusicBeeApplication.Invoke(New UpdateItemDelegate(AddressOf UpdateItem), New Object() {index, Localisation.GetTranslation("Tfr.msg.Copied", "Copied")})
                Case FileTransferType.RenameFiles
                    MusicBeeApplication.Invoke(New UpdateItemDelegate(AddressOf UpdateItem), New Object() {index, Localisation.GetTranslation("Tfr.msg.Renamed", "Renamed")})
                Case FileTransferType.MoveFiles
                    MusicBeeApplication.Invoke(New UpdateItemDelegate(AddressOf UpdateItem), New Object() {index, Localisation.GetTranslation("Tfr.msg.Moved", "Moved")})
                Case FileTransferType.DeleteFiles
                    MusicBeeApplication.Invoke(New UpdateItemDelegate(AddressOf UpdateItem), New Object() {index, Localisation.GetTranslation("Tfr.msg.Deleted", "Deleted")})
            End Select
        End If
    End Sub

    Private Sub TransferFileDialog_QueryFileDeletion(ByVal sender As TaskManager.TaskThread, ByVal device As Media.Storage, ByVal e As QueryProceedEventArgs)
        If sender Is task Then
            MusicBeeApplication.Invoke(New ExecuteQueryFileDeletionDelegate(AddressOf ExecuteQueryFileDeletion), New Object() {device, e})
        End If
    End Sub

    ''' <summary>
    ''' Switches the dialog to the delete confirmation view: restores the window and disables
    ''' minimising, swaps the headings for the delete message, lists each file with a Delete?
    ''' status, shows the Delete button and keeps the query for actionButton_Click or Abort. The
    ''' embedded view only clears its destination text and keeps no query.
    ''' </summary>
    Private Sub ExecuteQueryFileDeletion(ByVal sender As Media.Storage, ByVal e As QueryProceedEventArgs)
        HideScanningMessage()

        If containerForm Is Nothing Then
            destination.Text = ""
            Return
        End If

        containerForm.WindowState = System.Windows.Forms.FormWindowState.Normal
        containerForm.MinimizeBox = False
        deleteMessage.Visible = True
        action.Visible = False
        destination.Visible = False
        closeButton.Text = Localisation.CancelValue
        fileList.SelectionMode = System.Windows.Forms.SelectionMode.None

        fileList.BeginUpdate()
        fileList.Clear()

        For Each mf As Media.MediaFile In e.Files
            fileList.AddItem(New String() {mf(Media.TagCode.ArtistAndTitle), Localisation.GetTranslation("Main.menu.Delete", "Delete") & "?"})
        Next

        fileList.EndUpdate()
        fileList.Visible = True
        actionButton.Visible = True
        deleteQuery = e
        Focus()
        Cursor = System.Windows.Forms.Cursors.Default
    End Sub

    ''' <summary>
    ''' Only the device this control shows triggers the abort.
    ''' </summary>
    Private Sub TransferFileDialog_DeviceClosed(ByVal sender As Media.Storage)
        If sender Is device Then
            MusicBeeApplication.Invoke(New MethodInvoker(AddressOf ExecuteDeviceClosed))
        End If
    End Sub

    ''' <summary>
    ''' While active, aborts the task, adds a final disconnected row and scrolls to it, restores the
    ''' dialog and switches to the finished state.
    ''' </summary>
    Private Sub ExecuteDeviceClosed()
        If isActiveValue Then
            Abort()
            fileList.AddItem(New String() {Localisation.GetTranslation("Tfr.msg.A-dd", "Aborted - device disconnected"), ""})
            fileList.EnsureVisible(fileList.ItemCount - 1)

            If containerForm IsNot Nothing Then
                containerForm.MinimizeBox = False
                containerForm.WindowState = System.Windows.Forms.FormWindowState.Normal
            End If

            closeButton.Text = Localisation.CloseValue
            Cursor = System.Windows.Forms.Cursors.Default
        End If
    End Sub

    ''' <summary>
    ''' Hands this control's completion to the UI thread.
    ''' </summary>
    Private Sub TransferFileDialog_Completed(ByVal sender As TaskManager.TaskThread, ByVal normalCompletion As Boolean)
        If sender Is task Then
            MusicBeeApplication.Invoke(New TaskCompletionHandler(AddressOf ExecuteClose), New Object() {sender, normalCompletion})
        End If
    End Sub

    ''' <summary>
    ''' Recounts the recorded entries much as ExecuteTaskCompletion does, but entries still at
    ''' Started count towards currentCount here. A successful dialog closes itself and a successful
    ''' embedded view shows the stored completion text; otherwise the heading shows the abort or
    ''' failure text for a full sync, or the moved or copied count.
    ''' </summary>
    Private Sub ExecuteClose(ByVal sender As TaskManager.TaskThread, ByVal normalCompletion As Boolean)
        Dim params As TransferFileManager.FileTransferParameters = DirectCast(sender.Parameters, TransferFileManager.FileTransferParameters)
        Dim failureCount As Integer = 0
        Dim currentCount As Integer = 0

        For i As Integer = 0 To params.TransferedFiles.Count - 1
            Dim f As TransferedFile = params.TransferedFiles(i)

            If f.TransferStatus = FileTransferStatus.Failed Then
                failureCount += 1
            ElseIf f.TransferType <> FileTransferType.EncodeFiles Then
                currentCount += 1
            End If
        Next i

        isActiveValue = False

        If failureCount > 0 Then
            normalCompletion = False
        End If

        Cursor = System.Windows.Forms.Cursors.Default
        closeButton.Text = Localisation.CloseValue

        If normalCompletion Then
            If containerForm IsNot Nothing Then
                containerForm.Close()
            Else
                destination.Text = mostRecentCompletionStatus
            End If
            Return
        End If

        Dim status As String = Nothing

        ' Kinds without a case here, such as deletes, leave status as Nothing.
        Select Case transferType
            Case FileTransferType.AutoSynchronisation
                status = If(failureCount = 0, Localisation.GetTranslation("Main.status.Aborted", "Aborted"), Localisation.GetTranslation("Tfr.msg.SyFa", "Synchronisation failed"))
            Case FileTransferType.MoveFiles
                status = String.Format(Localisation.GetTranslation("Main.msg.0mo", "{0} moved"), StringHelper.GetCountPrompt(ItemType.File, currentCount))
            Case FileTransferType.SynchronisedFileCopy, FileTransferType.CopyFiles
                status = String.Format(Localisation.GetTranslation("Main.msg.0co", "{0} copied"), StringHelper.GetCountPrompt(ItemType.File, currentCount))
        End Select

        ' The dialog title takes the control's own Text.
        If containerForm IsNot Nothing Then
            action.Text = status
            containerForm.Text = Text
        Else
            destination.Text = status
        End If
    End Sub 'ExecuteClose

    ''' <summary>
    ''' UI-thread handler for a started step: hides the scanning note, updates the embedded
    ''' auto-sync processing line, appends the row and, when the total is known, refreshes the
    ''' n-of-total heading. Errors are logged rather than passed back to the invoker.
    ''' </summary>
    Private Sub AddItem(ByVal transferType As FileTransferType, ByVal filename As String)
        Dim params As TransferFileManager.FileTransferParameters
        Dim status As String = Nothing
        Dim actionText As String = Nothing

        Try
            If scanningDeviceMessage.Visible Then
                HideScanningMessage()
            End If

            params = DirectCast(task.Parameters, TransferFileManager.FileTransferParameters)

            If params.TransferType = FileTransferType.AutoSynchronisation AndAlso containerForm Is Nothing Then
                ' The processing line shows the device's running file count against the scan
                ' total, with the number of failures appended when there are any.
                destination.Text = String.Format(processingMessage, device.SyncProgressFileCount.ToString("#,##0"), If(totalCount = -1, "[unknown number of files]", StringHelper.GetCountPrompt(ItemType.File, totalCount)) & If(failedCount = 0, "", "   (" & failedCount.ToString("#,##0") & " failed)"))
            End If

            Select Case transferType
                Case FileTransferType.EncodeFiles
                    status = Localisation.GetTranslation("Tfr.msg.Encoding...", "Encoding...")
                Case FileTransferType.SynchronisedFileCopy, FileTransferType.SynchronisedPlaylistCopy, FileTransferType.CopyFiles
                    status = Localisation.GetTranslation("Tfr.msg.Copying...", "Copying...")
                Case FileTransferType.MoveFiles
                    status = Localisation.GetTranslation("Tfr.msg.Moving...", "Moving...")
                Case FileTransferType.RenameFiles
                    status = Localisation.GetTranslation("Tfr.msg.Renaming...", "Renaming...")
                Case FileTransferType.DeleteFiles
                    status = Localisation.GetTranslation("Tfr.msg.Deleting...", "Deleting...")
            End Select

            fileList.AddItem(New String() {filename, status})
            fileList.InvalidateGridItem(fileList.ItemCount - 1)

            ' totalFiles is -1 for the sync kinds, so only plain copies, moves and deletes refresh
            ' the heading here.
            If totalFiles <> -1 Then
                Select Case params.TransferType
                    Case FileTransferType.MoveFiles
                        actionText = Localisation.GetTranslation("Tfr.msg.Moving  ", "Moving") & "  "
                    Case FileTransferType.SynchronisedFileCopy, FileTransferType.EncodeFiles, FileTransferType.CopyFiles
                        actionText = Localisation.GetTranslation("Tfr.msg.Copying  ", "Copying") & "  "
                    Case FileTransferType.DeleteFiles
                        actionText = Localisation.GetTranslation("Tfr.msg.Deleting  ", "Deleting") & "  "
                End Select

                Dim fileCount As Integer = 0
                For i As Integer = 0 To params.TransferedFiles.Count - 1
                    Dim f As TransferedFile = params.TransferedFiles(i)

                    ' Same count as in Initialise, skipping encode entries that have left None;
                    ' e.g. 4 files copied, one of them encoded with its encode entry completed,
                    ' give 4 rather than 5.
                    If f.TransferType <> FileTransferType.EncodeFiles OrElse f.TransferStatus = FileTransferStatus.None Then
                        fileCount += 1
                    End If
                Next i

                action.Text = actionText & CStr(fileCount) & ofMessage & StringHelper.GetCountPrompt(ItemType.File, totalFiles)
            End If

            fileList.EnsureVisible(fileList.ItemCount - 1)
        Catch ex As ThreadAbortException
        Catch ex As Exception
            ErrorHandler.LogError(ex)
        End Try
    End Sub 'AddItem

    ''' <summary>
    ''' Sets the status cell of one row; -1 addresses the last row and an empty list is left alone.
    ''' </summary>
    Private Sub UpdateItem(ByVal index As Integer, ByVal status As String)
        Try
            If scanningDeviceMessage.Visible Then
                HideScanningMessage()
            End If

            If fileList.ItemCount > 0 Then
                If index = -1 Then
                    index = fileList.ItemCount - 1
                End If

                ' Column 1 is the status column.
                fileList(index)(1).Text = status
                fileList.InvalidateGridItem(index)
            End If
        Catch ex As ThreadAbortException
        Catch ex As Exception
            ErrorHandler.LogError(ex)
        End Try
    End Sub 'UpdateItem


    ''' <summary>
    ''' Everything a transfer task needs plus the shared record of its progress: TransferedFiles
    ''' grows as steps start and is changed under its own lock, and TransderedIndices holds the
    ''' positions already completed.
    ''' </summary>
    Private Class FileTransferParameters
        Public SourceFolder As FolderLocation
        ''' <summary>
        ''' A private copy of the caller's list, or Nothing for full syncs, playlists and folder
        ''' transfers.
        ''' </summary>
        Public ReadOnly SourceFiles() As Media.MediaFile
        Public ReadOnly TransferedFiles As New List(Of TransferedFile)
        ''' <summary>
        ''' Positions in TransferedFiles already marked completed; OnFileTransferCompleted checks it
        ''' so no entry completes twice.
        ''' </summary>
        Public ReadOnly TransderedIndices As New HashSet(Of Integer)
        Public ReadOnly DestinationDevice As Media.Storage
        Public ReadOnly DestinationFolder As Media.FolderInfo
        Public ReadOnly TransferType As FileTransferType
        ''' <summary>
        ''' Writable, unlike most fields, because CopyFiles sets it after construction.
        ''' </summary>
        Public PreserveOrdering As Boolean
        ''' <summary>
        ''' Defaults to No; the device constructor forces Yes and the folder constructor keeps No.
        ''' </summary>
        Public ReadOnly ReplaceTarget As FileTransferReplaceFile = FileTransferReplaceFile.No
        Public ReadOnly CompletionHandler As TransferFileCompletionHandler
        Public ReadOnly CallerParameters As Object

        ''' <summary>
        ''' Files to a folder: no device, with the caller's replace mode.
        ''' </summary>
        Public Sub New(ByVal sourceFiles As IList(Of Media.MediaFile), ByVal destinationFolder As Media.FolderInfo, ByVal transferType As FileTransferType, ByVal replaceTarget As FileTransferReplaceFile, ByVal completionHandler As TransferFileCompletionHandler, ByVal callerParameters As Object)
            If sourceFiles IsNot Nothing Then
                ReDim Me.SourceFiles(sourceFiles.Count - 1)

                For i As Integer = 0 To sourceFiles.Count - 1
                    Me.SourceFiles(i) = sourceFiles(i)
                Next i
            End If

            Me.DestinationDevice = Nothing
            Me.DestinationFolder = destinationFolder
            Me.TransferType = transferType
            Me.ReplaceTarget = replaceTarget
            Me.CompletionHandler = completionHandler
            Me.CallerParameters = callerParameters
        End Sub

        ''' <summary>
        ''' Files to a device: no folder, with replace forced to Yes.
        ''' </summary>
        Public Sub New(ByVal sourceFiles As IList(Of Media.MediaFile), ByVal destinationDevice As Media.Storage, ByVal transferType As FileTransferType, ByVal completionHandler As TransferFileCompletionHandler, ByVal callerParameters As Object)
            If sourceFiles IsNot Nothing Then
                ReDim Me.SourceFiles(sourceFiles.Count - 1)

                For i As Integer = 0 To sourceFiles.Count - 1
                    Me.SourceFiles(i) = sourceFiles(i)
                Next i
            End If

            Me.DestinationDevice = destinationDevice
            Me.TransferType = transferType
            Me.ReplaceTarget = FileTransferReplaceFile.Yes
            Me.CompletionHandler = completionHandler
            Me.CallerParameters = callerParameters
        End Sub

        ''' <summary>
        ''' Folder to folder: only SourceFolder and DestinationFolder are meaningful.
        ''' </summary>
        Public Sub New(ByVal sourceFolder As FolderLocation, ByVal destinationFolder As Media.FolderInfo, ByVal transferType As FileTransferType, ByVal completionHandler As TransferFileCompletionHandler, ByVal callerParameters As Object)
            Me.SourceFolder = sourceFolder
            Me.DestinationFolder = destinationFolder
            Me.TransferType = transferType
            Me.CompletionHandler = completionHandler
            Me.CallerParameters = callerParameters
        End Sub
    End Class 'FileTransferParameters

    ''' <summary>
    ''' Adds the playlist to the device variant, with no files and the playlist copy kind.
    ''' </summary>
    Private Class PlaylistTransferParameters
        Inherits FileTransferParameters

        Public SourcePlaylist As Media.PlaylistInfo

        Public Sub New(ByVal playlist As Media.PlaylistInfo, ByVal destinationDevice As Media.Storage, ByVal completionHandler As TransferFileCompletionHandler, ByVal callerParameters As Object)
            MyBase.New(Nothing, destinationDevice, FileTransferType.SynchronisedPlaylistCopy, completionHandler, callerParameters)
            SourcePlaylist = playlist
        End Sub
    End Class 'PlaylistTransferParameters

End Class
