' Runs background file transfers and shows their progress: device synchronisation, playlist and
' track copies to a device, copies with optional format conversion, moves, and whole-folder copies
' or moves. Each Start method builds a TrackEditRequest and hands it to BackgroundRunner.StartJob,
' with RunDeviceJob or RunFileJob as the worker and OnJobFinished as the completion callback, then
' stores the returned id in the job. Workers report every item through ReportItemStarting,
' ReportItemFailed and ReportItemSucceeded, which append to or update the job's locked change list
' and raise shared events. The Panel_ methods turn those events into grid rows and titles through
' Program.InvokeOnUi. ShowJob rebuilds the view from the change list of a job that may already be
' running.
Imports System.Threading

Partial Friend NotInheritable Class TransferPanel

    ''' <summary>
    ''' Raised when the close button is clicked, so the owner can dismiss the panel.
    ''' </summary>
    Public Event Completed As EventHandler
    ''' <summary>
    ''' Raised when a device starts enumerating, before any item is reported. The event is shared,
    ''' so one subscription hears every job.
    ''' </summary>
    Public Shared Event JobStarted As JobStartedHandler
    ''' <summary>
    ''' These shared events are raised from the job's device callbacks and helpers, which can run
    ''' off the UI thread. Each Panel_ counterpart routes its UI work through Program.InvokeOnUi.
    ''' </summary>
    Private Shared Event DeviceConnected As DeviceConnectedHandler
    Private Shared Event DeviceDisconnected As DeviceDisconnectedHandler
    Private Shared Event JobStarting As JobStartingHandler
    Private Shared Event DeviceReady As DeviceReadyHandler
    Private Shared Event DeviceFailed As DeviceFailedHandler
    Private Shared Event JobStatus As JobStatusHandler
    Private Shared Event ItemFailed As ItemFailedHandler
    Private Shared Event ItemSucceeded As ItemSucceededHandler
    Private Shared Event DeviceFinished As DeviceFinishedHandler
    Private Shared Event DeviceStopped As DeviceStoppedHandler
    Public Shared Event JobEnded As JobEndedHandler

    ''' <summary>
    ''' Form that hosts the panel when it is shown as a window. It is Nothing when the panel is
    ''' embedded; titles and progress then go into the panel's own labels instead of the form
    ''' caption.
    ''' </summary>
    Private ReadOnly _hostForm As FormBase
    ''' <summary>
    ''' BackgroundRunner id of the job on show, copied from the request's _index by ShowJob. It is
    ''' used to ask whether the job is running and to cancel it.
    ''' </summary>
    Private _jobId As Integer
    ''' <summary>
    ''' Kind of the job on show. It picks the title wording in ShowJob and the failure message in
    ''' Panel_JobEnded.
    ''' </summary>
    Private _action As SyncAction
    ''' <summary>
    ''' Number of distinct files in a file job, the N in the title's "of N". Synchronisation jobs
    ''' set it to -1, which stops AddStatusRow from rewriting the title.
    ''' </summary>
    Private _totalFiles As Integer
    ''' <summary>
    ''' Deletion confirmation the device is waiting on. Panel_DeviceFinished sets it,
    ''' ConfirmButton_Click confirms it and ReleaseSession cancels it.
    ''' </summary>
    Private _pendingPrompt As PendingPrompt
    ''' <summary>
    ''' Device work total taken by Panel_DeviceDisconnected for the embedded progress line. A job
    ''' start resets it to 0, and AddStatusRow then uses the completed count as the total.
    ''' </summary>
    Private _totalWork As Integer
    ''' <summary>
    ''' Failures counted by Panel_ItemFailed since the last job start. The embedded progress line
    ''' shows it as "(n failed)".
    ''' </summary>
    Private _failedCount As Integer

    ''' <summary>
    ''' The localised formats are read once for the type and reused for every title and target line.
    ''' </summary>
    Private Shared ReadOnly ProcessingFormat As String = Localiser.GetText("Main.msg.Proc0of1", "Processing...  {0} of {1}")
    Private Shared ReadOnly ToFormat As String = Localiser.GetText("Tfr.msg.to0", "to {0}")
    Private Shared ReadOnly OfSeparator As String = "  " & Localiser.GetText("Tag.ctl.of", "of") & "  "
    ''' <summary>
    ''' Last percentage published by ReportProgress. It is shared by all jobs, so RunDeviceJob
    ''' resets it at the start of each one.
    ''' </summary>
    Private Shared _lastPercent As Integer = 0

    ''' <summary>
    ''' Ends the panel's session. It cancels any pending delete prompt, swallowing errors from that
    ''' cancel so that the job is still cancelled afterwards. It then hides the notice and asks
    ''' BackgroundRunner to cancel the job by id.
    ''' </summary>
    Public Sub ReleaseSession()
        If _pendingPrompt IsNot Nothing Then
            Try
                _pendingPrompt.Cancel()
            Catch ex As Exception
            End Try
            ' Cleared so that neither ConfirmButton_Click nor a second ReleaseSession acts on the
            ' same prompt again.
            _pendingPrompt = Nothing
        End If
        HideNotice()
        BackgroundRunner.CancelJob(_jobId)
    End Sub

    ''' <summary>
    ''' Rebuilds the view for a job that may already be under way. It adds one grid row per recorded
    ''' change, then sets the title, target line and window caption by job kind. All rows go in
    ''' between BeginUpdate and EndUpdate, so the grid repaints once.
    ''' </summary>
    Public Sub ShowJob(job As TrackEditRequest)
        Dim title As String = Nothing
        ' Takes the runner id, so IsRunning, HasActiveJob and ReleaseSession act on this job.
        _jobId = job._index
        Dim counted As Integer
        Dim index As Integer
        Dim device As SyncDevice = job._fileSource
        _itemGrid.BeginUpdate()
        _itemGrid.ClearRows()
        If job IsNot Nothing Then
            _action = job._context
            ' Wait cursor over the panel while work runs. Step 128 resets it to the default if the
            ' job has already finished.
            Me.Cursor = Cursors.WaitCursor
            _closeButton.Cursor = Cursors.Default
            counted = 0
            Dim change As ConvertJob
            ' counted includes every non-encode change plus encode changes that are still pending,
            ' so a finished encode step does not count its file twice. Example: encode completed,
            ' copy completed and copy pending give 2.
            For index = 0 To job._changes.Count - 1
                change = job._changes(index)
                If change.Format <> SyncAction.EncodeFiles OrElse change.State = ItemState.Pending Then
                    counted += 1
                End If
                _itemGrid.AddRow(CreateRow(change))
            Next
            ' Synchronisation has no fixed file total. Setting -1 keeps AddStatusRow from
            ' rewriting the title while rows arrive.
            If _action = SyncAction.AutoSynchronisation Then
                _totalFiles = -1
                _titleLabel.Text = Localiser.GetText("Tfr.msg.Syfi", "Synchronising files")
                _targetLabel.Text = String.Format(ToFormat, device.GetRootPath())
                ' The notice shows only while no change has been recorded yet. The first row that
                ' AddStatusRow adds hides it again.
                _noticeLabel.SetEnabled(job._changes.Count = 0)
                ' In an embedded panel the "to <device>" text is appended to the title. This frees
                ' the target label for the progress line that AddStatusRow writes there.
                If _hostForm Is Nothing Then
                    _titleLabel.Text &= " " & _targetLabel.Text
                    _targetLabel.Text = ""
                Else
                    _hostForm.Text = Localiser.GetText("Tfr.msg.DeSy", "Device Synchronisation...")
                End If
            ElseIf _action = SyncAction.SynchronisedPlaylistCopy Then
                _totalFiles = -1
                If _hostForm IsNot Nothing Then
                    _hostForm.Text = Localiser.GetText("Tfr.msg.SyPl", "Synchronising Playlist...")
                End If
                _titleLabel.Text = Localiser.GetText("Tfr.msg.Copl", "Copying playlist")
                _targetLabel.Text = String.Format(ToFormat, device.GetRootPath())
                _noticeLabel.SetEnabled(False)
            Else
                ' Counts distinct files. Each plain track counts once, and cue-backed tracks that
                ' share a file path count once per path. The exception is a synchronised copy to a
                ' device with a configured source kind, where every cue track counts. Example:
                ' three cue tracks from one image plus two plain tracks give 3.
                Dim seen As New HashSet(Of FilePath2)(PathComparer2.Instance)
                _totalFiles = 0
                For Each track As MediaFile In job._tracks
                    If Not track.IsCueBacked() OrElse (_action = SyncAction.SynchronisedFileCopy AndAlso device._syncOptions.SourceKind <> AudioFormat.Unknown) Then
                        _totalFiles += 1
                    ElseIf seen.Add(track.Path) Then
                        _totalFiles += 1
                    End If
                Next
                Select Case _action
                    Case SyncAction.MoveFiles
                        If _hostForm IsNot Nothing Then
                            _hostForm.Text = Localiser.GetText("Tfr.msg.MoFi", "Moving Files...")
                        End If
                        title = Localiser.GetText("Tfr.msg.Moving  ", "Moving") & "  "
                    Case SyncAction.SynchronisedFileCopy, SyncAction.CopyFiles
                        If _hostForm IsNot Nothing Then
                            _hostForm.Text = Localiser.GetText("Tfr.msg.CoFi", "Copying Files...")
                        End If
                        title = Localiser.GetText("Tfr.msg.Copying  ", "Copying") & "  "
                    Case SyncAction.DeleteFiles
                        If _hostForm IsNot Nothing Then
                            _hostForm.Text = Localiser.GetText("Tfr.msg.DeFi", "Deleting Files...")
                        End If
                        title = Localiser.GetText("Tfr.msg.Deleting  ", "Deleting") & "  "
                End Select
                ' With nothing recorded yet, the title shows only the total, e.g. "Copying  3
                ' file". Otherwise it reads "Copying  2  of  " followed by FormatCount of the
                ' total.
                If counted = 0 Then
                    title = title & CStr(_totalFiles) & "  file"
                Else
                    title = title & CStr(counted) & OfSeparator & TextUtilities.FormatCount(CountKind.Files, _totalFiles)
                End If
                _titleLabel.Text = title
                ' Device copies name the device and deletes show no destination. Every other kind
                ' shows the parent path of the job's target handle.
                Select Case _action
                    Case SyncAction.SynchronisedFileCopy, SyncAction.SynchronisedPlaylistCopy
                        _targetLabel.Text = String.Format(ToFormat, job._fileSource.GetDisplayName(True))
                    Case SyncAction.DeleteFiles
                        _targetLabel.Text = ""
                    Case Else
                        _targetLabel.Text = String.Format(ToFormat, job._jobHandle.GetParentPath())
                End Select
                HideNotice()
            End If
            ' A job that has already finished leaves the view in its final state: normal cursor
            ' and a close caption.
            If Not BackgroundRunner.IsRunning(_jobId) Then
                Me.Cursor = Cursors.Default
                _closeButton.Text = Localiser.CloseText
            End If
        End If
        _itemGrid.EndUpdate()
    End Sub

    ''' <summary>
    ''' Builds the artist/title cell and the status cell for one recorded change, taking the status
    ''' text from the change's action and state. For a failed change it also writes the failure text
    ''' into the error label, so after ShowJob the label holds the last failure in list order.
    ''' Actions not listed here leave the status Nothing.
    ''' </summary>
    Private Function CreateRow(change As ConvertJob) As LabelSet
        Dim status As String = Nothing
        Select Case change.Format
            Case SyncAction.EncodeFiles
                Select Case change.State
                    Case ItemState.Pending
                        status = Localiser.GetText("Tfr.msg.Encoding...", "Encoding...")
                    Case ItemState.Failed
                        status = "Encode Failed - " & change.Error.Message
                        _errorLabel.Text = status
                    Case ItemState.Completed
                        status = Localiser.GetText("Tfr.msg.Encoded", "Encoded")
                End Select
            Case SyncAction.SynchronisedFileCopy, SyncAction.SynchronisedPlaylistCopy, SyncAction.CopyFiles
                Select Case change.State
                    Case ItemState.Pending
                        status = Localiser.GetText("Tfr.msg.Copying...", "Copying...")
                    Case ItemState.Failed
                        status = "Copy Failed - " & change.Error.Message
                        _errorLabel.Text = status
                    Case ItemState.Completed
                        status = Localiser.GetText("Tfr.msg.Copied", "Copied")
                End Select
            Case SyncAction.RenameFiles
                Select Case change.State
                    Case ItemState.Pending
                        status = Localiser.GetText("Tfr.msg.Renaming...", "Renaming...")
                    Case ItemState.Failed
                        status = "Rename Failed - " & change.Error.Message
                        _errorLabel.Text = status
                    Case ItemState.Completed
                        status = Localiser.GetText("Tfr.msg.Renamed", "Renamed")
                End Select
            Case SyncAction.MoveFiles
                Select Case change.State
                    Case ItemState.Pending
                        status = Localiser.GetText("Tfr.msg.Moving...", "Moving...")
                    Case ItemState.Failed
                        status = "Move Failed - " & change.Error.Message
                        _errorLabel.Text = status
                    Case ItemState.Completed
                        status = Localiser.GetText("Tfr.msg.Moved", "Moved")
                End Select
            Case SyncAction.DeleteFiles
                Select Case change.State
                    Case ItemState.Pending
                        status = Localiser.GetText("Tfr.msg.Deleting...", "Deleting...")
                    Case ItemState.Failed
                        status = "Delete Failed - " & change.Error.Message
                        _errorLabel.Text = status
                    Case ItemState.Completed
                        status = Localiser.GetText("Tfr.msg.Deleted", "Deleted")
                End Select
        End Select
        Return New LabelSet(New String() {change.Source.GetTagValue(MusicBee.Media.TagCode.ArtistAndTitle), status})
    End Function

    ''' <summary>
    ''' True while BackgroundRunner still reports the job on show as running.
    ''' </summary>
    Public Function IsRunning() As Boolean
        Return BackgroundRunner.IsRunning(_jobId)
    End Function

    ''' <summary>
    ''' Makes the same runner query as IsRunning.
    ''' </summary>
    Public Function HasActiveJob() As Boolean
        Return BackgroundRunner.IsRunning(_jobId)
    End Function

    ''' <summary>
    ''' Queues a full automatic synchronisation, but only if the device passes CheckWriteable;
    ''' otherwise an error dialog appears and no job starts. A drive-backed device also passes an
    ''' invoker it creates to StartJob.
    ''' </summary>
    Public Shared Sub StartSynchronisation(device As SyncDevice, handler As ObjectHandler, navigation As NavigationHandler)
        If CheckWriteable(device) Then
            Dim job As New TrackEditRequest(Nothing, device, SyncAction.AutoSynchronisation, navigation, Nothing)
            ' The returned id is stored in the job so ShowJob can find it later. RunDeviceJob does
            ' the work and OnJobFinished summarises the result.
            job._index = BackgroundRunner.StartJob(New FilterHandler(AddressOf RunDeviceJob), job, New BoolChangedHandler(AddressOf OnJobFinished), job, If(TypeOf device Is DriveFileSource, DirectCast(device, DriveFileSource).CreateInvoker(), Nothing), False, Nothing, handler)
        End If
    End Sub

    ''' <summary>
    ''' Queues a synchronised copy of the given tracks to the device, after the same writeable
    ''' check.
    ''' </summary>
    Public Shared Sub StartFileSync(tracks As IList(Of MediaFile), device As SyncDevice, handler As ObjectHandler, navigation As NavigationHandler, state As Object)
        If CheckWriteable(device) Then
            Dim job As New TrackEditRequest(tracks, device, SyncAction.SynchronisedFileCopy, navigation, state)
            job._index = BackgroundRunner.StartJob(New FilterHandler(AddressOf RunDeviceJob), job, New BoolChangedHandler(AddressOf OnJobFinished), job, If(TypeOf device Is DriveFileSource, DirectCast(device, DriveFileSource).CreateInvoker(), Nothing), False, Nothing, handler)
        End If
    End Sub

    ''' <summary>
    ''' Queues a copy of one playlist to the device. PlaylistJob carries the playlist that
    ''' RunDeviceJob passes to ProcessPlaylists.
    ''' </summary>
    Public Shared Sub StartPlaylistSync(playlist As PlaylistFile, device As SyncDevice, handler As ObjectHandler, navigation As NavigationHandler, state As Object)
        If CheckWriteable(device) Then
            Dim job As New PlaylistJob(playlist, device, navigation, state)
            job._index = BackgroundRunner.StartJob(New FilterHandler(AddressOf RunDeviceJob), job, New BoolChangedHandler(AddressOf OnJobFinished), job, If(TypeOf device Is DriveFileSource, DirectCast(device, DriveFileSource).CreateInvoker(), Nothing), False, Nothing, handler)
        End If
    End Sub

    ''' <summary>
    ''' Queues a whole-folder copy with no writeable check. RunFileJob handles CopyFolder with a
    ''' single DeviceRegistry.RenameItem call into the target node's parent path.
    ''' </summary>
    Public Shared Sub StartFolderCopy(source As FolderPath, target As FolderPath, navigation As NavigationHandler, state As Object)
        Dim job As New TrackEditRequest(source, New MediaNode2(target), SyncAction.CopyFolder, navigation, state)
        job._index = BackgroundRunner.StartJob(New FilterHandler(AddressOf RunFileJob), job, New BoolChangedHandler(AddressOf OnJobFinished), job, Nothing, False, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Queues a move of tracks into the target node's folder. Duplicates are removed first. With
    ''' Prompt the user confirms any overwrites, and declining returns here without starting a job.
    ''' </summary>
    Public Shared Sub StartMove(tracks As List(Of MediaFile), target As MediaNode2, mode As TransferMode, handler As ObjectHandler, navigation As NavigationHandler)
        tracks = DragDropUtil.RemoveDuplicates(tracks)
        If mode = TransferMode.Prompt Then
            If Not DragDropUtil.ConfirmOverwrite(tracks, target.GetParentPath()) Then
                Return
            End If
            ' After confirmation the job runs as Overwrite, so RunFileJob never sees Prompt from
            ' this method.
            mode = TransferMode.Overwrite
        End If
        Dim job As New TrackEditRequest(tracks, target, SyncAction.MoveFiles, mode, navigation, Nothing)
        job._index = BackgroundRunner.StartJob(New FilterHandler(AddressOf RunFileJob), job, New BoolChangedHandler(AddressOf OnJobFinished), job, Nothing, False, Nothing, handler)
    End Sub

    ''' <summary>
    ''' Queues a MoveFolder job. RunFileJob handles it with one DeviceRegistry.MoveItems call from
    ''' the source into the target node's parent path.
    ''' </summary>
    Public Shared Sub StartDelete(source As FolderPath, target As FolderPath, navigation As NavigationHandler, state As Object)
        Dim job As New TrackEditRequest(source, New MediaNode2(target), SyncAction.MoveFolder, navigation, state)
        job._index = BackgroundRunner.StartJob(New FilterHandler(AddressOf RunFileJob), job, New BoolChangedHandler(AddressOf OnJobFinished), job, Nothing, False, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Queues a CopyFiles job into the target folder, converting formats where the target device
    ''' calls for it. The target's settings must pass CheckWriteable before any overwrite prompt is
    ''' shown.
    ''' </summary>
    Public Shared Sub StartEncode(tracks As List(Of MediaFile), target As MediaNode2, numberTracks As Boolean, mode As TransferMode, handler As ObjectHandler, navigation As NavigationHandler, state As Object)
        tracks = DragDropUtil.RemoveDuplicates(tracks)
        If CheckWriteable(target.GetSettings()) Then
            If mode = TransferMode.Prompt Then
                If Not DragDropUtil.ConfirmOverwrite(tracks, target.GetParentPath()) Then
                    Return
                End If
                mode = TransferMode.Overwrite
            End If
            ' numberTracks travels in _isDirty. RunFileJob then prefixes each file name with its
            ' 1-based position, so the first track becomes "001-song.mp3".
            Dim job As New TrackEditRequest(tracks, target, SyncAction.CopyFiles, mode, navigation, state) With {._isDirty = numberTracks}
            job._index = BackgroundRunner.StartJob(New FilterHandler(AddressOf RunFileJob), job, New BoolChangedHandler(AddressOf OnJobFinished), job, Nothing, False, Nothing, handler)
        End If
    End Sub

    ''' <summary>
    ''' Clears the taskbar progress and tells the owner to dismiss the panel.
    ''' </summary>
    Private Sub CloseButton_Click(sender As Object, e As EventArgs)
        TaskbarIntegration.ScheduleProgressReset(False, True)
        RaiseEvent Completed(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Accepts the delete prompt. It turns the confirmation view back into the progress view and
    ''' sends the host window to the background, minimised. It then confirms the prompt so the
    ''' device carries on.
    ''' </summary>
    Private Sub ConfirmButton_Click(sender As Object, e As EventArgs)
        Me.Cursor = Cursors.WaitCursor
        _promptLabel.SetEnabled(False)
        _titleLabel.SetEnabled(True)
        _targetLabel.SetEnabled(True)
        _itemGrid.SelectionMode = SelectionMode.One
        _itemGrid.ClearRows()
        _confirmButton.SetEnabled(False)
        _closeButton.Cursor = Cursors.Default
        Program.GetActiveForm().Activate()
        If _hostForm IsNot Nothing Then
            _hostForm.RunInBackground = True
            _hostForm.WindowState = FormWindowState.Minimized
        End If
        Program.GetActiveForm().Update()
        If _pendingPrompt IsNot Nothing Then
            _pendingPrompt.Confirm()
            ' Cleared so that ReleaseSession does not cancel a prompt that has already been
            ' confirmed.
            _pendingPrompt = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Gate for device jobs. It passes when the device's _refreshAfterSync flag is set. Otherwise
    ''' it shows an error naming the device root and returns False, the default value of result.
    ''' </summary>
    Private Shared Function CheckWriteable(device As SyncDevice) As Boolean
        Dim result As Boolean
        If device._refreshAfterSync Then
            result = True
        Else
            MessageDialog.ShowError(String.Format(Localiser.GetText("Tfr.msg.Dinw", "Device '{0}' is not writeable"), device.GetRootPath()))
        End If
        Return result
    End Function

    ''' <summary>
    ''' Worker for device jobs. It hooks the device's events to this type's handlers, then lets the
    ''' device run the automatic sync, the playlist copy or the track list. The handlers are
    ''' unhooked in Finally, so the device stops calling in once the job ends. Any unsuccessful
    ''' outcome raises DeviceFailed with the device's last error or the caught exception.
    ''' </summary>
    Private Shared Function RunDeviceJob(state As Object) As Boolean
        Dim device As SyncDevice
        Dim job As TrackEditRequest = DirectCast(state, TrackEditRequest)
        device = job._fileSource
        ' Reset so that this job's first percentage is reported even if it equals the last value
        ' of an earlier job.
        _lastPercent = 0
        ' While the device is scanned, the status names its root in upper case.
        BackgroundRunner.SetStatus(String.Format(Localiser.GetText("Tfr.msg.ScanDevN", "Scanning device {0}"), device.GetRootPath().ToUpper()))
        Dim succeeded As Boolean
        Dim index As Integer
        Dim track As MediaFile
        Dim tracks As MediaFile()
        Dim seen As List(Of FilePath2)
        Dim failure As Exception = Nothing
        Dim skip As Boolean
        Try
            AttachDeviceHandlers(device)
            Try
                Select Case job._context
                    Case SyncAction.AutoSynchronisation
                        ' Each device call gets the job as its state. That state comes back in
                        ' every device event, which is how the handlers reach the change list.
                        succeeded = device.ProcessOperation(SyncMode.Automatic, state)
                    Case SyncAction.SynchronisedPlaylistCopy
                        succeeded = device.ProcessPlaylists(New PlaylistFile() {DirectCast(job, PlaylistJob).Playlist}, state)
                    Case Else
                        ' The array keeps the input's length and order, and a skipped duplicate
                        ' leaves Nothing in its slot.
                        tracks = New MediaFile(job._tracks.Length - 1) {}
                        seen = New List(Of FilePath2)()
                        For index = 0 To job._tracks.Length - 1
                            track = job._tracks(index)
                            skip = False
                            ' Without a format override the device gets one entry per cue-backed
                            ' file. The first occurrence is swapped for the library track of the
                            ' whole file, and later tracks from the same path are skipped.
                            ' Example: tracks 1 to 3 of one image become [file, Nothing, Nothing].
                            If track.IsCueBacked() AndAlso Not device.HasFormatOverride() Then
                                If seen.Contains(track.Path) Then
                                    skip = True
                                Else
                                    track = TrackLibrary.GetTrack(track.Path)
                                    seen.Add(track.Path)
                                End If
                            End If
                            If skip Then
                                tracks(index) = Nothing
                            Else
                                tracks(index) = track
                            End If
                        Next
                        seen = Nothing
                        succeeded = device.ProcessItems(tracks, state)
                        ' Only this branch asks the device for its error. The other branches fail
                        ' with failure still Nothing, and Panel_DeviceFailed ignores a Nothing
                        ' exception.
                        If Not succeeded Then
                            failure = device.GetLastError()
                        End If
                End Select
            Finally
                DetachDeviceHandlers(device)
            End Try
        Catch ex As ThreadAbortException
        Catch ex As Exception
            failure = ex
            succeeded = False
        End Try
        If Not succeeded Then
            ' DeviceFailed is raised for every unsuccessful result, including a plain False with
            ' no exception.
            RaiseEvent DeviceFailed(device, failure)
        End If
        Return succeeded
    End Function

    ''' <summary>
    ''' Subscribes to each device event this type reports on. DetachDeviceHandlers must remove
    ''' exactly the same list, or handlers would pile up on a device reused by later jobs.
    ''' </summary>
    Private Shared Sub AttachDeviceHandlers(device As SyncDevice)
        AddHandler device.EnumerateStarted, AddressOf Device_EnumerateStarted
        AddHandler device.Progress, AddressOf Device_Progress
        AddHandler device.Refreshing, AddressOf Device_Refreshing
        AddHandler device.ListChanged, AddressOf Device_ListChanged
        AddHandler device.SyncCompleted, AddressOf Device_SyncCompleted
        AddHandler device.Finished, AddressOf Device_Finished
        AddHandler device.ItemDeleting, AddressOf Device_ItemDeleting
        AddHandler device.ItemEncodeFailed, AddressOf Device_ItemEncodeFailed
        AddHandler device.ItemPrepared, AddressOf Device_ItemPrepared
        AddHandler device.ItemNotFound, AddressOf Device_ItemNotFound
        AddHandler device.ItemCopyFailed, AddressOf Device_ItemCopyFailed
        AddHandler device.ItemCompleted, AddressOf Device_ItemCompleted
        AddHandler device.ItemReplaced, AddressOf Device_ItemReplaced
        AddHandler device.ItemRenamed, AddressOf Device_ItemRenamed
        AddHandler device.ItemRenameFailed, AddressOf Device_ItemRenameFailed
        AddHandler device.ItemMoved, AddressOf Device_ItemMoved
        AddHandler device.ConfirmPrompt, AddressOf Device_ConfirmPrompt
        AddHandler device.ItemStarting, AddressOf Device_ItemStarting
        AddHandler device.ItemError, AddressOf Device_ItemError
        AddHandler device.ItemProcessed, AddressOf Device_ItemProcessed
        AddHandler device.ItemStatus, AddressOf Device_ItemStatus
        AddHandler device.PlaylistItem, AddressOf Device_PlaylistItem
        AddHandler device.PlaylistError, AddressOf Device_PlaylistError
        AddHandler device.PlaylistAdded, AddressOf Device_PlaylistAdded
    End Sub

    Private Shared Sub DetachDeviceHandlers(device As SyncDevice)
        RemoveHandler device.EnumerateStarted, AddressOf Device_EnumerateStarted
        RemoveHandler device.Progress, AddressOf Device_Progress
        RemoveHandler device.Refreshing, AddressOf Device_Refreshing
        RemoveHandler device.ListChanged, AddressOf Device_ListChanged
        RemoveHandler device.SyncCompleted, AddressOf Device_SyncCompleted
        RemoveHandler device.Finished, AddressOf Device_Finished
        RemoveHandler device.ItemDeleting, AddressOf Device_ItemDeleting
        RemoveHandler device.ItemEncodeFailed, AddressOf Device_ItemEncodeFailed
        RemoveHandler device.ItemPrepared, AddressOf Device_ItemPrepared
        RemoveHandler device.ItemNotFound, AddressOf Device_ItemNotFound
        RemoveHandler device.ItemCopyFailed, AddressOf Device_ItemCopyFailed
        RemoveHandler device.ItemCompleted, AddressOf Device_ItemCompleted
        RemoveHandler device.ItemReplaced, AddressOf Device_ItemReplaced
        RemoveHandler device.ItemRenamed, AddressOf Device_ItemRenamed
        RemoveHandler device.ItemRenameFailed, AddressOf Device_ItemRenameFailed
        RemoveHandler device.ItemMoved, AddressOf Device_ItemMoved
        RemoveHandler device.ConfirmPrompt, AddressOf Device_ConfirmPrompt
        RemoveHandler device.ItemStarting, AddressOf Device_ItemStarting
        RemoveHandler device.ItemError, AddressOf Device_ItemError
        RemoveHandler device.ItemProcessed, AddressOf Device_ItemProcessed
        RemoveHandler device.ItemStatus, AddressOf Device_ItemStatus
        RemoveHandler device.PlaylistItem, AddressOf Device_PlaylistItem
        RemoveHandler device.PlaylistError, AddressOf Device_PlaylistError
        RemoveHandler device.PlaylistAdded, AddressOf Device_PlaylistAdded
    End Sub

    ''' <summary>
    ''' Completion callback for every job kind. It counts a snapshot of the change list. Any failed
    ''' or still pending entry turns the worker's result into a failure, and done counts finished
    ''' entries other than encode steps. Example: three copies completed, one encode completed and
    ''' one copy failed give done 3, failed 1 and succeeded False.
    ''' </summary>
    Private Shared Sub OnJobFinished(state As Object, succeeded As Boolean)
        Dim job As TrackEditRequest = DirectCast(state, TrackEditRequest)
        Dim failed, done, index As Integer
        Dim pending As Integer = 0
        failed = 0
        done = 0
        ' The copy gives the count a fixed list. The same copy is the list handed to the provider
        ' in the batch.
        Dim changes As New List(Of ConvertJob)(job._changes)
        Dim batch As TransferBatch
        Dim handled As Boolean
        Dim change As ConvertJob
        For index = 0 To changes.Count - 1
            change = changes(index)
            Select Case change.State
                Case ItemState.Pending
                    pending += 1
                Case ItemState.Failed
                    failed += 1
                Case Else
                    If change.Format <> SyncAction.EncodeFiles Then
                        done += 1
                    End If
            End Select
        Next
        If failed > 0 OrElse pending > 0 Then
            succeeded = False
        End If
        ' For sync kinds the job state gets its final word. It is Completed on success, Aborted
        ' when nothing failed but the job did not succeed, and a failure message otherwise.
        Select Case job._context
            Case SyncAction.AutoSynchronisation, SyncAction.SynchronisedFileCopy, SyncAction.SynchronisedPlaylistCopy
                If succeeded Then
                    job._state = Localiser.GetText("Main.status.Completed", "Completed")
                ElseIf failed = 0 Then
                    job._state = Localiser.GetText("Main.status.Aborted", "Aborted")
                Else
                    job._state = Localiser.GetText("Tfr.msg.SyFa", "Synchronisation failed")
                End If
        End Select
        ' JobEnded carries the adjusted result, so listeners treat a job with failed or pending
        ' entries as unsuccessful.
        RaiseEvent JobEnded(job, succeeded)
        TaskbarIntegration.ScheduleProgressReset(succeeded, True)
        ' After a failure the progress window is brought back on the UI thread.
        If Not succeeded Then
            Program.InvokeOnUi(New MethodInvoker(AddressOf RestoreProgressWindow))
        End If
        handled = False
        ' The provider, if there is one, sees the outcome first. A label it sets on the batch
        ' replaces the default status text below.
        If job._provider IsNot Nothing Then
            batch = New TransferBatch(succeeded, changes, job._jobHandle, job._state)
            job._provider.Invoke(job._fileSource, batch)
            If batch.Label IsNot Nothing Then
                handled = True
                BackgroundRunner.ShowStatus(batch.Label)
            End If
        End If
        If Not handled Then
            Select Case job._context
                Case SyncAction.AutoSynchronisation
                    ' With no provider label, automatic synchronisation also sends the
                    ' sync-completed command to plugins before setting its status.
                    PluginManager.DispatchCommand(FileEvent.SyncCompleted)
                    If Not succeeded Then
                        If failed = 0 Then
                            BackgroundRunner.ShowStatus(Localiser.GetText("Tfr.msg.Synoco", "Synchronisation not completed"))
                        Else
                            BackgroundRunner.ShowStatus(Localiser.GetText("Tfr.msg.Syfa", "Synchronisation failed"))
                        End If
                    Else
                        BackgroundRunner.ShowStatus(Localiser.GetText("Tfr.msg.Sysuco", "Synchronisation successfully completed"))
                    End If
                Case SyncAction.MoveFiles
                    ' done excludes failures and encode steps, so the count reported is of files
                    ' actually moved, copied or deleted.
                    BackgroundRunner.ShowStatus(TextUtilities.FormatCount(CountKind.Files, done) & " moved")
                Case SyncAction.SynchronisedFileCopy, SyncAction.CopyFiles
                    BackgroundRunner.ShowStatus(TextUtilities.FormatCount(CountKind.Files, done) & " copied")
                Case SyncAction.DeleteFiles
                    BackgroundRunner.ShowStatus(TextUtilities.FormatCount(CountKind.Files, done) & " deleted")
                Case SyncAction.SynchronisedPlaylistCopy
                    BackgroundRunner.ShowStatus(If(succeeded, Localiser.GetText("Tfr.msg.Sysuco", "Synchronisation successfully completed"), If(failed = 0, Localiser.GetText("Tfr.msg.Synoco", "Synchronisation not completed"), Localiser.GetText("Tfr.msg.Syfa", "Synchronisation failed"))))
            End Select
        End If
    End Sub

    ''' <summary>
    ''' The device has begun enumerating. The taskbar bar restarts at 0 and JobStarted is raised
    ''' with the job.
    ''' </summary>
    Private Shared Sub Device_EnumerateStarted(device As SyncDevice, state As Object)
        TaskbarIntegration.SetProgressValue(0)
        RaiseEvent JobStarted(device, DirectCast(state, TrackEditRequest))
    End Sub

    ''' <summary>
    ''' Device progress ticks only refresh the percentage.
    ''' </summary>
    Private Shared Sub Device_Progress(device As SyncDevice, state As Object)
        ReportProgress(device)
    End Sub

    ''' <summary>
    ''' A device refresh is forwarded as DeviceConnected. Panel_DeviceConnected shows the notice
    ''' that synchronisation has stalled.
    ''' </summary>
    Private Shared Sub Device_Refreshing(device As SyncDevice)
        RaiseEvent DeviceConnected(device)
    End Sub

    ''' <summary>
    ''' Forwarded as DeviceDisconnected. Panel_DeviceDisconnected reads the device's work total from
    ''' it.
    ''' </summary>
    Private Shared Sub Device_ListChanged(device As SyncDevice, state As Object)
        RaiseEvent DeviceDisconnected(device)
    End Sub

    ''' <summary>
    ''' Sync completion is forwarded as JobStarting. Panel_JobStarting adds the folder cleanup row.
    ''' </summary>
    Private Shared Sub Device_SyncCompleted(device As SyncDevice, state As Object)
        RaiseEvent JobStarting(device, DirectCast(state, TrackEditRequest))
    End Sub

    ''' <summary>
    ''' Device finish is forwarded as DeviceReady. Panel_DeviceReady marks the last row as
    ''' Completed.
    ''' </summary>
    Private Shared Sub Device_Finished(device As SyncDevice)
        RaiseEvent DeviceReady(device)
    End Sub

    ''' <summary>
    ''' Records that the worker has begun an item. If the device has no work totals (no device, or
    ''' zero work or weight), the runner status names the item and the action. Otherwise the status
    ''' shows the overall percentage instead. The new entry is appended as pending, and JobStatus
    ''' carries the item's title for a new grid row.
    ''' </summary>
    Private Shared Sub ReportItemStarting(device As SyncDevice, state As Object, sourcePath As FilePath2, track As MediaFile, action As SyncAction)
        Dim title As String
        Dim job As TrackEditRequest = DirectCast(state, TrackEditRequest)
        title = track.GetTagValue(MusicBee.Media.TagCode.ArtistAndTitle)
        If device Is Nothing OrElse device._totalWork = 0 OrElse device._totalWeight = 0 Then
            Select Case action
                Case SyncAction.EncodeFiles
                    BackgroundRunner.SetStatus(String.Format(Localiser.GetText("Rip.msg.En{", "Encoding '{0}'"), title))
                Case SyncAction.CopyFiles
                    BackgroundRunner.SetStatus(String.Format(Localiser.GetText("Tfr.msg.Copy0", "Copying '{0}'"), title))
                Case SyncAction.AutoSynchronisation, SyncAction.SynchronisedFileCopy, SyncAction.SynchronisedPlaylistCopy
                    BackgroundRunner.SetStatus(String.Format(Localiser.GetText("Tfr.msg.Copy0to1", "Copying '{0}' to {1}"), title, device.GetRootPath().ToUpper()))
                Case SyncAction.RenameFiles
                    BackgroundRunner.SetStatus(String.Format(Localiser.GetText("Tfr.msg.Ren0", "Renaming '{0}'"), title))
                Case SyncAction.MoveFiles
                    BackgroundRunner.SetStatus(String.Format(Localiser.GetText("Tfr.msg.Move0", "Moving '{0}'"), title))
                Case SyncAction.DeleteFiles
                    BackgroundRunner.SetStatus(String.Format(Localiser.GetText("Tfr.msg.Del0", "Deleting '{0}'"), title))
            End Select
        Else
            ReportProgress(device)
        End If
        ' Locked because ReportItemFailed and ReportItemSucceeded rewrite entries of the same
        ' list. The new entry's index is the one that later failure and success events report.
        SyncLock job._changes
            job._changes.Add(New ConvertJob(sourcePath, track, action))
        End SyncLock
        RaiseEvent JobStatus(job, action, title)
    End Sub

    ''' <summary>
    ''' Publishes the device's completion percentage when it changes. The +1 keeps the divisor above
    ''' zero, so a total weight of 0 gives 0. Example: completed 50 of total 99 gives 5000 \ 100 =
    ''' 50. Because of the +1 and integer division, 100 appears only once completed weight passes
    ''' total weight.
    ''' </summary>
    Private Shared Sub ReportProgress(device As SyncDevice)
        If device IsNot Nothing Then
            Dim percent As Integer = device._completedWeight * 100 \ (device._totalWeight + 1)
            ' Repeated values are dropped, so the status and the taskbar are touched only on a
            ' change.
            If percent <> _lastPercent Then
                _lastPercent = percent
                BackgroundRunner.ShowStatus(String.Format(Localiser.GetText("Tfr.msg.SyncProgr", "Synchronising files...   {0} % complete"), percent))
                TaskbarIntegration.SetProgressValue(percent)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Logs the error, marks the matching entry as failed and raises ItemFailed with its list
    ''' index. It then refreshes the percentage.
    ''' </summary>
    Private Shared Sub ReportItemFailed(device As SyncDevice, state As Object, sourcePath As FilePath2, ex As Exception)
        ErrorLog.LogWithTimestamp(ex.Message)
        Dim index As Integer
        Dim changes As List(Of ConvertJob)
        Dim job As TrackEditRequest = DirectCast(state, TrackEditRequest)
        SyncLock job._changes
            changes = job._changes
            ' The entry marked failed is the newest pending change whose Folder equals
            ' sourcePath. If no entry matches, nothing is updated and ItemFailed is not raised.
            For index = changes.Count - 1 To 0 Step -1
                If changes(index).Folder = sourcePath AndAlso changes(index).State = ItemState.Pending Then
                    Dim change As ConvertJob = changes(index)
                    change.State = ItemState.Failed
                    change.Error = ex
                    changes(index) = change
                    ' Raised while the list lock is still held.
                    RaiseEvent ItemFailed(change.Format, index, ex)
                    Exit For
                End If
            Next
        End SyncLock
        ReportProgress(device)
    End Sub

    ''' <summary>
    ''' Marks the newest matching entry as completed, stores the resulting track as its target and
    ''' raises ItemSucceeded with its index. _changedIds lets each index complete at most once; if
    ''' an entry was already completed, the search moves on to older entries for the same path. No
    ''' match means no event.
    ''' </summary>
    Private Shared Sub ReportItemSucceeded(device As SyncDevice, state As Object, sourcePath As FilePath2, target As MediaFile)
        Dim index As Integer
        Dim change As ConvertJob
        Dim job As TrackEditRequest = DirectCast(state, TrackEditRequest)
        SyncLock job._changes
            Dim changes As List(Of ConvertJob) = job._changes
            For index = changes.Count - 1 To 0 Step -1
                change = changes(index)
                If change.Folder = sourcePath Then
                    ' A cue-backed source shares its path with other tracks, so when a target is
                    ' given the track numbers must match as well. Plain files and a Nothing target
                    ' match on path alone. Example: in RunFileJob the encode step reports Nothing
                    ' and completes the encode entry, then the copy entry appended after it
                    ' completes with the new track.
                    If Not change.Source.IsCueBacked() OrElse target Is Nothing OrElse change.Source.GetTrackNumber() = target.GetTrackNumber() Then
                        If job._changedIds.Add(index) Then
                            change.Target = target
                            change.State = ItemState.Completed
                            changes(index) = change
                            RaiseEvent ItemSucceeded(change.Format, index)
                            Exit For
                        End If
                    End If
                End If
            Next
        End SyncLock
        ReportProgress(device)
    End Sub

    ''' <summary>
    ''' The device's ItemDeleting is recorded as an encode entry.
    ''' </summary>
    Private Shared Sub Device_ItemDeleting(device As SyncDevice, state As Object, sourcePath As FilePath2, track As MediaFile)
        ReportItemStarting(device, state, sourcePath, track, SyncAction.EncodeFiles)
    End Sub

    ''' <summary>
    ''' Item failures for encoding, copying, renaming and general errors, and playlist errors, all
    ''' go through ReportItemFailed, which matches entries by path.
    ''' </summary>
    Private Shared Sub Device_ItemEncodeFailed(device As SyncDevice, state As Object, sourcePath As FilePath2, track As MediaFile, ex As Exception)
        ReportItemFailed(device, state, sourcePath, ex)
    End Sub

    ''' <summary>
    ''' Success reports from the device go through ReportItemSucceeded together with the device's
    ''' track.
    ''' </summary>
    Private Shared Sub Device_ItemPrepared(device As SyncDevice, state As Object, sourcePath As FilePath2, track As MediaFile)
        ReportItemSucceeded(device, state, sourcePath, track)
    End Sub

    ''' <summary>
    ''' The entry's action follows the job kind: sync kinds record a synchronised copy and CopyFiles
    ''' records a plain copy. Other kinds pass action without setting it here.
    ''' </summary>
    Private Shared Sub Device_ItemNotFound(device As SyncDevice, state As Object, sourcePath As FilePath2, track As MediaFile)
        Dim action As SyncAction
        Select Case DirectCast(state, TrackEditRequest)._context
            Case SyncAction.AutoSynchronisation, SyncAction.SynchronisedFileCopy, SyncAction.SynchronisedPlaylistCopy
                action = SyncAction.SynchronisedFileCopy
            Case SyncAction.CopyFiles
                action = SyncAction.CopyFiles
        End Select
        ReportItemStarting(device, state, sourcePath, track, action)
    End Sub

    Private Shared Sub Device_ItemCopyFailed(device As SyncDevice, state As Object, sourcePath As FilePath2, track As MediaFile, ex As Exception)
        ReportItemFailed(device, state, sourcePath, ex)
    End Sub

    Private Shared Sub Device_ItemCompleted(device As SyncDevice, state As Object, sourcePath As FilePath2, track As MediaFile)
        ReportItemSucceeded(device, state, sourcePath, track)
    End Sub

    ''' <summary>
    ''' A replaced item only submits a play of the track, and only when the setting to exclude
    ''' devices is off. No change entry is recorded.
    ''' </summary>
    Private Shared Sub Device_ItemReplaced(device As SyncDevice, state As Object, sourcePath As FilePath2, track As MediaFile, replacement As MediaFile, playCount As Integer)
        If Not AppSettings.WebLastFmSettings.ExcludeDevices Then
            NowPlayingQueue.ScrobbleControl.SubmitPlay(track)
        End If
    End Sub

    ''' <summary>
    ''' A rename is recorded as a new rename entry, still pending.
    ''' </summary>
    Private Shared Sub Device_ItemRenamed(device As SyncDevice, state As Object, sourcePath As FilePath2, track As MediaFile, newPath As FilePath2)
        ReportItemStarting(device, state, sourcePath, track, SyncAction.RenameFiles)
    End Sub

    Private Shared Sub Device_ItemRenameFailed(device As SyncDevice, state As Object, sourcePath As FilePath2, track As MediaFile, newPath As FilePath2, ex As Exception)
        ReportItemFailed(device, state, sourcePath, ex)
    End Sub

    Private Shared Sub Device_ItemMoved(device As SyncDevice, state As Object, sourcePath As FilePath2, track As MediaFile, newPath As FilePath2)
        ReportItemSucceeded(device, state, sourcePath, track)
    End Sub

    ''' <summary>
    ''' The device is waiting for confirmation. The progress window is restored on the UI thread,
    ''' and DeviceFinished carries the prompt to the panel.
    ''' </summary>
    Private Shared Sub Device_ConfirmPrompt(device As SyncDevice, state As Object, prompt As PendingPrompt)
        Program.InvokeOnUi(New MethodInvoker(AddressOf RestoreProgressWindow))
        RaiseEvent DeviceFinished(device, prompt)
    End Sub

    ''' <summary>
    ''' ItemStarting is recorded as a delete entry.
    ''' </summary>
    Private Shared Sub Device_ItemStarting(device As SyncDevice, state As Object, sourcePath As FilePath2, track As MediaFile)
        ReportItemStarting(device, state, sourcePath, track, SyncAction.DeleteFiles)
    End Sub

    Private Shared Sub Device_ItemError(device As SyncDevice, state As Object, sourcePath As FilePath2, track As MediaFile, ex As Exception)
        ReportItemFailed(device, state, sourcePath, ex)
    End Sub

    Private Shared Sub Device_ItemProcessed(device As SyncDevice, state As Object, sourcePath As FilePath2, track As MediaFile)
        ReportItemSucceeded(device, state, sourcePath, track)
    End Sub

    ''' <summary>
    ''' An up-to-date file is recorded as a copy and completed at once, so it still shows in the
    ''' list and in the counts. Other statuses record nothing.
    ''' </summary>
    Private Shared Sub Device_ItemStatus(device As SyncDevice, state As Object, sourcePath As FilePath2, track As MediaFile, status As ItemSyncStatus)
        If status = ItemSyncStatus.UpToDate Then
            ReportItemStarting(device, state, sourcePath, track, SyncAction.SynchronisedFileCopy)
            ReportItemSucceeded(device, state, sourcePath, track)
        End If
    End Sub

    ''' <summary>
    ''' A new MediaFile with the playlist path and a "Playlist 'name'" title gives the playlist its
    ''' own row. Its path is what PlaylistAdded and PlaylistError later match.
    ''' </summary>
    Private Shared Sub Device_PlaylistItem(device As SyncDevice, state As Object, playlist As PlaylistFile)
        Dim track As New MediaFile() With {.Path = playlist.GetPath()}
        track.SetTagValue(MusicBee.Media.TagCode.Title, Localiser.GetText("Main.menu.Playlist", "Playlist") & " '" & playlist.GetDisplayName() & "'")
        ReportItemStarting(device, state, playlist.GetPath(), track, SyncAction.SynchronisedPlaylistCopy)
    End Sub

    Private Shared Sub Device_PlaylistError(device As SyncDevice, state As Object, sourcePath As FilePath2, playlist As PlaylistFile, ex As Exception)
        ReportItemFailed(device, state, sourcePath, ex)
    End Sub

    ''' <summary>
    ''' Completes the playlist's entry by path, passing a new MediaFile with that path as the target
    ''' track.
    ''' </summary>
    Private Shared Sub Device_PlaylistAdded(device As SyncDevice, state As Object, sourcePath As FilePath2, playlist As PlaylistFile)
        Dim track As New MediaFile() With {.Path = playlist.GetPath()}
        ReportItemSucceeded(device, state, sourcePath, track)
    End Sub

    ''' <summary>
    ''' Brings the runner's progress window back. With no progress form, the registered restore
    ''' callback is called with its state. Otherwise the form is shown at normal size with its
    ''' minimise box turned off.
    ''' </summary>
    Private Shared Sub RestoreProgressWindow()
        Dim progressForm As Form = BackgroundRunner.GetProgressForm()
        If progressForm Is Nothing Then
            If BackgroundRunner.GetRestoreCallback() IsNot Nothing Then
                BackgroundRunner.GetRestoreCallback().Invoke(BackgroundRunner.GetRestoreState())
            End If
        Else
            progressForm.Visible = True
            progressForm.WindowState = FormWindowState.Normal
            progressForm.MinimizeBox = False
        End If
    End Sub

    ''' <summary>
    ''' Worker for local file jobs. Folder copy and folder move are single DeviceRegistry calls, and
    ''' a playlist copy returns True at once. Copy and move walk the track list, reporting each item
    ''' and counting failures, so one failed item makes the result False. After the loop, library
    ''' renames are published and folder moves are passed on.
    ''' </summary>
    Private Shared Function RunFileJob(state As Object) As Boolean
        Dim newTrack As MediaFile = Nothing
        Dim options As OrganiserSettings = Nothing
        Dim targetDevice As SyncDevice = Nothing
        Dim existing As MediaFile = Nothing
        Dim canConvert As Boolean
        Dim job As TrackEditRequest = DirectCast(state, TrackEditRequest)
        Dim track As MediaFile
        Dim sourcePath As FilePath2
        Dim device As SyncDevice = job._fileSource
        Dim index As Integer
        Dim targetPath As FilePath2
        Dim needsConvert As Boolean
        Dim movePath As FilePath2
        Dim result As Boolean
        ' Only the runner status is set here; the work itself follows below.
        Select Case job._context
            Case SyncAction.SynchronisedPlaylistCopy
                Return True
            Case SyncAction.CopyFiles, SyncAction.CopyFolder
                BackgroundRunner.SetStatus(Localiser.GetText("Tfr.msg.Cofil", "Copying files"))
            Case SyncAction.MoveFiles, SyncAction.MoveFolder
                BackgroundRunner.SetStatus(Localiser.GetText("Tfr.msg.Mofil", "Moving files"))
        End Select
        ' Folder jobs end here. An error becomes the runner status and the result False.
        If job._context = SyncAction.CopyFolder Then
            Try
                DeviceRegistry.RenameItem(job._source, job._jobHandle.GetParentPath())
                result = True
            Catch ex As ThreadAbortException
                result = False
            Catch ex As Exception
                BackgroundRunner.SetStatus(ex.Message)
                result = False
            End Try
            Return result
        End If
        If job._context = SyncAction.MoveFolder Then
            Try
                DeviceRegistry.MoveItems(job._source, job._jobHandle.GetParentPath())
                result = True
            Catch ex As ThreadAbortException
                result = False
            Catch ex As Exception
                BackgroundRunner.SetStatus(ex.Message)
                result = False
            End Try
            Return result
        End If
        Try
            Dim selection As New TrackSelection()
            ' Conversion is possible only when the target device converts formats and has a format
            ' override. options and targetDevice are set only for CopyFiles.
            If job._context = SyncAction.CopyFiles Then
                targetDevice = DeviceRegistry.GetItemForPath(job._jobHandle.GetPath())
                options = targetDevice._syncOptions
                canConvert = targetDevice._convertFormats AndAlso targetDevice.HasFormatOverride()
            End If
            Dim expandedPaths As New List(Of FilePath2)()
            Dim folderMoves As New Dictionary(Of FolderPath, FolderPath)(PathComparer.Instance)
            Dim failures As Integer = 0
            For index = 0 To job._tracks.Length - 1
                ' Taskbar progress by position. Index 0 shows 1 so the bar is visibly started, and
                ' later indexes show index*100\count; index 3 of 10 shows 30.
                TaskbarIntegration.SetProgressValue(If(index = 0, 1, index * 100 \ job._tracks.Length))
                track = job._tracks(index)
                sourcePath = FilePath2.Empty
                Try
                    Dim skip As Boolean = track Is Nothing
                    If Not skip Then
                        sourcePath = track.Path
                        ' Cue-backed tracks expand to their whole file once per path, as in
                        ' RunDeviceJob. The exception is CopyFiles with conversion, where each cue
                        ' track is converted on its own.
                        If track.IsCueBacked() Then
                            If job._context <> SyncAction.CopyFiles OrElse Not canConvert Then
                                If expandedPaths.Contains(sourcePath) Then
                                    skip = True
                                Else
                                    track = TrackLibrary.GetTrack(sourcePath)
                                    expandedPaths.Add(sourcePath)
                                End If
                            End If
                        End If
                    End If
                    If skip Then
                        Continue For
                    End If
                    ' Tracks that are not playable are skipped without a row or a failure.
                    If Not track.IsPlayable() Then
                        Continue For
                    End If
                    Dim existingFolder As FolderPath
                    If job._context = SyncAction.CopyFiles Then
                        ' The target keeps the source file name but sits in the target node's
                        ' folder.
                        targetPath = New FilePath2(CStr(sourcePath))
                        targetPath.SetDirectory(job._jobHandle.GetParentPath())
                        If job._isDirty Then
                            targetPath.SetFileName((index + 1).ToString("000") & "-" & targetPath.GetFileName())
                        End If
                        needsConvert = False
                        ' Decides whether to convert. With options.CopyFiles, a drive converts
                        ' unless the format equals the configured source kind, and other devices
                        ' convert formats they do not support. Otherwise, with OverwriteExisting,
                        ' the tag reader decides. In the remaining case every track converts.
                        If canConvert Then
                            Dim trackFormat As AudioFormat = TagReader.GetAudioFormat(track)
                            If options.CopyFiles Then
                                If targetDevice._deviceKind = DeviceKind.Drive Then
                                    needsConvert = Not (trackFormat = options.SourceKind)
                                Else
                                    needsConvert = Not targetDevice._supportedFormats.Contains(trackFormat)
                                End If
                            ElseIf options.OverwriteExisting Then
                                needsConvert = TagReader.NeedsConversion(track)
                            Else
                                needsConvert = True
                            End If
                            ' Each converted cue track gets its own file name. Example: track 3 of
                            ' "album.flac" becomes "album_Track03.flac", and the conversion later
                            ' sets the extension. A track number that does not parse gives
                            ' "_Track00".
                            If needsConvert AndAlso track.IsCueBacked() Then
                                Dim trackNumber As Integer
                                Integer.TryParse(track.GetTagValue(MusicBee.Media.TagCode.TrackNo), trackNumber)
                                targetPath.SetFileName(targetPath.GetNameWithoutExtension() & "_Track" & trackNumber.ToString("00") & targetPath.GetExtension())
                            End If
                        End If
                        Dim libraryTrack As MediaFile = Nothing
                        ' KeepBoth numbers the name until it is free. Otherwise an existing
                        ' library entry at the target supplies its added date and category to the
                        ' copy.
                        If job._mode = TransferMode.KeepBoth Then
                            Dim copyNumber As Integer = 1
                            ' Each pass numbers the original name. "song.mp3" becomes
                            ' "song (2).mp3", and if that also exists, "song (3).mp3".
                            Dim baseName As String = targetPath.GetNameWithoutExtension()
                            While DeviceRegistry.IsDirectory(targetPath)
                                copyNumber += 1
                                targetPath.SetFileName(baseName & " (" & CStr(copyNumber) & ")" & targetPath.GetExtension())
                            End While
                        ElseIf AppState.IsInLibrary(targetPath) Then
                            libraryTrack = TrackLibrary.GetTrack(targetPath)
                        End If
                        ' Conversion writes a temporary file. It is recorded as an encode entry
                        ' completed with no target, then as a second entry for the copy itself.
                        If needsConvert Then
                            ReportItemStarting(device, job, sourcePath, track, SyncAction.EncodeFiles)
                            Dim tempPath As FilePath2 = FilePath2.Empty
                            Try
                                track = TagReader.ConvertFile(selection, track, options.CreateStorage(), 0, options.EncoderProfile, options.NormaliseVolume, True, False)
                                tempPath = track.Path
                                targetPath.SetExtension(track.Path.GetExtension())
                                ReportItemSucceeded(device, job, sourcePath, Nothing)
                                ' The copy entry records the converted track, whose path is the
                                ' temporary file.
                                ReportItemStarting(device, job, sourcePath, track, job._context)
                                newTrack = TrackLibrary.ResolveTrackTarget(track, targetPath, MediaKind.None, Nothing)
                            Finally
                                If Not tempPath.IsEmpty() Then
                                    FileServices.FileServices.FileService.DeleteFile(tempPath, True)
                                End If
                            End Try
                        Else
                            ReportItemStarting(device, job, sourcePath, track, job._context)
                            ' Copying over a library track keeps that entry's added date and
                            ' category and saves them on the new copy.
                            If libraryTrack IsNot Nothing Then
                                newTrack = DeviceRegistry.CopyItem(selection, track, targetPath)
                                newTrack.AddedDate = libraryTrack.AddedDate
                                newTrack.Category = libraryTrack.Category
                                TrackLibrary.SaveMetadata(newTrack)
                            Else
                                newTrack = TrackLibrary.ResolveTrackTarget(track, targetPath, MediaKind.None, Nothing)
                            End If
                        End If
                        ReportItemSucceeded(device, job, sourcePath, newTrack)
                    ElseIf job._context = SyncAction.MoveFiles Then
                        ' A track that is playing is stopped before its file is moved.
                        If PlaybackService.IsPlaying(track) Then
                            PlaybackService.Stop()
                        End If
                        ReportItemStarting(device, job, sourcePath, track, job._context)
                        movePath = New FilePath2(CStr(sourcePath))
                        movePath.SetDirectory(job._jobHandle.GetParentPath())
                        If job._mode = TransferMode.KeepBoth Then
                            Dim copyNumber As Integer = 1
                            Dim baseName As String = movePath.GetNameWithoutExtension()
                            While DeviceRegistry.IsDirectory(movePath)
                                copyNumber += 1
                                movePath.SetFileName(baseName & " (" & CStr(copyNumber) & ")" & movePath.GetExtension())
                            End While
                        ElseIf DeviceRegistry.IsDirectory(movePath) Then
                            If track.Category = 0 AndAlso TrackLibrary.TryGetTrack(movePath, existing) Then
                                track.Category = existing.Category
                                track.AddedDate = existing.AddedDate
                            End If
                            If DeviceRegistry.IsDirectory(sourcePath) AndAlso sourcePath <> movePath Then
                                DeviceRegistry.DeleteItemAt(movePath)
                            End If
                        End If
                        ' folderMoves maps each source folder to the single folder its tracks
                        ' moved to. If tracks from one folder land in different folders, the entry
                        ' becomes Empty and stays so. Example: A to X, then A to Y, leaves A
                        ' mapped to Empty.
                        Dim sourceFolder As FolderPath = track.Path.GetDirectory()
                        ' RenameTrack returns the moved track, whose folder feeds folderMoves and
                        ' the success report.
                        existing = TrackLibrary.RenameTrack(selection, track, movePath, MediaKind.Moved, Nothing)
                        If Not folderMoves.TryGetValue(sourceFolder, existingFolder) Then
                            folderMoves.Add(sourceFolder, existing.Path.GetDirectory())
                        ElseIf Not existingFolder.IsEmpty() AndAlso existing.Path.GetDirectory() <> existingFolder Then
                            folderMoves(sourceFolder) = FolderPath.Empty
                        End If
                        ReportItemSucceeded(device, job, sourcePath, existing)
                    End If
                Catch ex As ThreadAbortException
                Catch ex As Exception
                    failures += 1
                    ReportItemFailed(device, job, sourcePath, ex)
                End Try
            Next
            ' Renames gathered in the selection are published once, after the loop.
            TrackLibrary.NotifyRenamed(selection.Pairs)
            TrackLibrary.FlushPendingMoves()
            If folderMoves.Count > 0 Then
                ' Folder follow-up runs only when at least one track was moved. Moving artwork and
                ' removing empty folders each also need auto-organise to be on.
                TrackLibrary.ProcessFolderRenames(folderMoves, AppState.AutoOrganise AndAlso AppState.ServiceHub.MoveArtwork, AppState.AutoOrganise AndAlso AppState.ServiceHub.RemoveEmptyFolders)
            End If
            ' True only when no item failed.
            result = failures = 0
        Catch ex As ThreadAbortException
            result = False
        Catch ex As Exception
            ErrorLog.WriteExceptionToLog(ex)
            result = False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Resets the per-job counters when a job starts.
    ''' </summary>
    Private Sub Panel_JobStarted(device As SyncDevice, job As TrackEditRequest)
        _totalWork = 0
        _failedCount = 0
    End Sub

    ''' <summary>
    ''' Takes the device's work total for the "of N" part of the embedded progress line.
    ''' </summary>
    Private Sub Panel_DeviceDisconnected(device As SyncDevice)
        _totalWork = device._totalWork
    End Sub

    ''' <summary>
    ''' Shows a notice that synchronisation has stalled while the device processes file operations.
    ''' </summary>
    Private Sub Panel_DeviceConnected(device As SyncDevice)
        StatusReporter.ShowNotice(Localiser.GetText("Tfr.msg.Syhtstwtdev", "Synchronisation has temporarily stalled for 3-10 minutes while the device processes current file operations."))
    End Sub

    ''' <summary>
    ''' Adds a "Folder Cleanup" row on the UI thread. The CleanUp action gives it the deleting
    ''' status and keeps it from changing the title.
    ''' </summary>
    Private Sub Panel_JobStarting(device As SyncDevice, job As TrackEditRequest)
        Program.InvokeOnUi(New JobTextHandler(AddressOf AddStatusRow), New Object() {job, SyncAction.CleanUp, Localiser.GetText("Tfr.msg.FoldCleanup", "Folder Cleanup")})
    End Sub

    ''' <summary>
    ''' -1 makes UpdateRowStatus mark the last grid row as Completed; that is the cleanup row if
    ''' nothing was added after it.
    ''' </summary>
    Private Sub Panel_DeviceReady(device As SyncDevice)
        Program.InvokeOnUi(New ProgressTextHandler(AddressOf UpdateRowStatus), New Object() {-1, Localiser.GetText("Main.status.Completed", "Completed")})
    End Sub

    Private Sub HideNotice()
        _noticeLabel.SetEnabled(False)
    End Sub

    ''' <summary>
    ''' Shows a device failure on the UI thread. The message goes into the error label when that
    ''' label is enabled; otherwise the notice is just hidden. A Nothing exception does nothing.
    ''' </summary>
    Private Sub Panel_DeviceFailed(device As SyncDevice, ex As Exception)
        If ex IsNot Nothing Then
            Program.InvokeOnUi(New MethodInvoker(Sub()
                                                     If _errorLabel.GetEnabled() Then
                                                         _errorLabel.Text = ex.Message
                                                         Return
                                                     End If
                                                     _noticeLabel.SetEnabled(False)
                                                 End Sub))
        End If
    End Sub

    ''' <summary>
    ''' Adds a row for the item that is starting, on the UI thread.
    ''' </summary>
    Private Sub Panel_JobStatus(job As TrackEditRequest, action As SyncAction, text As String)
        Program.InvokeOnUi(New JobTextHandler(AddressOf AddStatusRow), New Object() {job, action, text})
    End Sub

    ''' <summary>
    ''' Counts the failure straight away, then rewrites the failed row's status on the UI thread.
    ''' The index is the change's list index, used here as a grid row index.
    ''' </summary>
    Private Sub Panel_ItemFailed(action As SyncAction, index As Integer, ex As Exception)
        _failedCount += 1
        Select Case action
            Case SyncAction.EncodeFiles
                Program.InvokeOnUi(New ProgressTextHandler(AddressOf UpdateRowStatus), New Object() {index, "Encode Failed - " & ex.Message})
            Case SyncAction.SynchronisedFileCopy, SyncAction.SynchronisedPlaylistCopy, SyncAction.CopyFiles
                Program.InvokeOnUi(New ProgressTextHandler(AddressOf UpdateRowStatus), New Object() {index, "Copy Failed - " & ex.Message})
            Case SyncAction.RenameFiles
                Program.InvokeOnUi(New ProgressTextHandler(AddressOf UpdateRowStatus), New Object() {index, "Rename Failed - " & ex.Message})
            Case SyncAction.MoveFiles
                Program.InvokeOnUi(New ProgressTextHandler(AddressOf UpdateRowStatus), New Object() {index, "Move Failed - " & ex.Message})
            Case SyncAction.DeleteFiles
                Program.InvokeOnUi(New ProgressTextHandler(AddressOf UpdateRowStatus), New Object() {index, "Delete Failed - " & ex.Message})
        End Select
    End Sub

    ''' <summary>
    ''' Rewrites the finished row's status with the completed wording for its action.
    ''' </summary>
    Private Sub Panel_ItemSucceeded(action As SyncAction, index As Integer)
        Select Case action
            Case SyncAction.EncodeFiles
                Program.InvokeOnUi(New ProgressTextHandler(AddressOf UpdateRowStatus), New Object() {index, Localiser.GetText("Tfr.msg.Encoded", "Encoded")})
            Case SyncAction.SynchronisedFileCopy, SyncAction.SynchronisedPlaylistCopy, SyncAction.CopyFiles
                Program.InvokeOnUi(New ProgressTextHandler(AddressOf UpdateRowStatus), New Object() {index, Localiser.GetText("Tfr.msg.Copied", "Copied")})
            Case SyncAction.RenameFiles
                Program.InvokeOnUi(New ProgressTextHandler(AddressOf UpdateRowStatus), New Object() {index, Localiser.GetText("Tfr.msg.Renamed", "Renamed")})
            Case SyncAction.MoveFiles
                Program.InvokeOnUi(New ProgressTextHandler(AddressOf UpdateRowStatus), New Object() {index, Localiser.GetText("Tfr.msg.Moved", "Moved")})
            Case SyncAction.DeleteFiles
                Program.InvokeOnUi(New ProgressTextHandler(AddressOf UpdateRowStatus), New Object() {index, Localiser.GetText("Tfr.msg.Deleted", "Deleted")})
        End Select
    End Sub

    ''' <summary>
    ''' Switches to the delete confirmation view on the UI thread. The host window comes back, the
    ''' grid lists each file awaiting deletion with "Delete?", and the prompt is kept for
    ''' ConfirmButton_Click or ReleaseSession. An embedded panel only hides the notice and clears
    ''' the target label.
    ''' </summary>
    Private Sub Panel_DeviceFinished(device As SyncDevice, prompt As PendingPrompt)
        Program.InvokeOnUi(New DeviceStateHandler(Sub(sender As SyncDevice, pending As PendingPrompt)
                                                      HideNotice()
                                                      If _hostForm Is Nothing Then
                                                          _targetLabel.Text = ""
                                                          Return
                                                      End If
                                                      _hostForm.WindowState = FormWindowState.Normal
                                                      _hostForm.RunInBackground = False
                                                      _promptLabel.SetEnabled(True)
                                                      _titleLabel.SetEnabled(False)
                                                      _targetLabel.SetEnabled(False)
                                                      _closeButton.Text = Localiser.CancelText
                                                      _itemGrid.SelectionMode = SelectionMode.None
                                                      _itemGrid.BeginUpdate()
                                                      _itemGrid.ClearRows()
                                                      For Each file As MediaFile In pending.Files
                                                          _itemGrid.AddRow(New String() {file.GetTagValue(MusicBee.Media.TagCode.ArtistAndTitle), Localiser.GetText("Main.menu.Delete", "Delete") & "?"})
                                                      Next
                                                      _itemGrid.EndUpdate()
                                                      _itemGrid.SetEnabled(True)
                                                      _confirmButton.SetEnabled(True)
                                                      _pendingPrompt = pending
                                                      Me.Focus()
                                                      Me.Cursor = Cursors.Default
                                                  End Sub), New Object() {device, prompt})
    End Sub

    ''' <summary>
    ''' Ends a session whose device has gone away. It cancels any prompt and the job, adds an
    ''' aborted row at the end, and brings the host window back with a close caption.
    ''' </summary>
    Private Sub Panel_DeviceStopped(device As SyncDevice)
        Program.InvokeOnUi(New MethodInvoker(Sub()
                                                 ReleaseSession()
                                                 _itemGrid.AddRow(New String() {Localiser.GetText("Tfr.msg.A-dd", "Aborted - device disconnected"), ""})
                                                 _itemGrid.ScrollToRow(_itemGrid.RowCount() - 1)
                                                 If _hostForm IsNot Nothing Then
                                                     _hostForm.RunInBackground = False
                                                     _hostForm.WindowState = FormWindowState.Normal
                                                 End If
                                                 _closeButton.Text = Localiser.CloseText
                                                 Me.Cursor = Cursors.Default
                                             End Sub))
    End Sub

    ''' <summary>
    ''' Final view update on the UI thread. It recounts the change list, and any failure overrides
    ''' success. A successful job closes the host window, or shows the job state in an embedded
    ''' panel. Otherwise a result message chosen by job kind goes into the title, or into the target
    ''' label when embedded.
    ''' </summary>
    Private Sub Panel_JobEnded(job As TrackEditRequest, succeeded As Boolean)
        Program.InvokeOnUi(New MethodInvoker(Sub()
                                                 Dim failed As Integer = 0
                                                 Dim done As Integer = 0
                                                 Dim index As Integer
                                                 Dim message As String = Nothing
                                                 Dim change As ConvertJob
                                                 For index = 0 To job._changes.Count - 1
                                                     change = job._changes(index)
                                                     If change.State = ItemState.Failed Then
                                                         failed += 1
                                                     ElseIf change.Format <> SyncAction.EncodeFiles Then
                                                         done += 1
                                                     End If
                                                 Next
                                                 If failed > 0 Then
                                                     succeeded = False
                                                 End If
                                                 _confirmButton.SetEnabled(False)
                                                 _closeButton.Text = Localiser.CloseText
                                                 Me.Cursor = Cursors.Default
                                                 If succeeded Then
                                                     If _hostForm IsNot Nothing Then
                                                         _hostForm.Close()
                                                         Return
                                                     End If
                                                     HideNotice()
                                                     _targetLabel.Text = DirectCast(job._state, String)
                                                     Return
                                                 End If
                                                 Select Case _action
                                                     Case SyncAction.AutoSynchronisation
                                                         message = If(failed = 0, Localiser.GetText("Main.status.Aborted", "Aborted"), Localiser.GetText("Tfr.msg.SyFa", "Synchronisation failed"))
                                                     Case SyncAction.MoveFiles
                                                         message = String.Format(Localiser.GetText("Main.msg.0mo", "{0} moved"), TextUtilities.FormatCount(CountKind.Files, done))
                                                     Case SyncAction.SynchronisedFileCopy, SyncAction.CopyFiles
                                                         message = String.Format(Localiser.GetText("Main.msg.0co", "{0} copied"), TextUtilities.FormatCount(CountKind.Files, done))
                                                 End Select
                                                 If _hostForm IsNot Nothing Then
                                                     ' The title is left alone while the host form is
                                                     ' being disposed.
                                                     If Not _hostForm.Disposing Then
                                                         _titleLabel.Text = message
                                                     End If
                                                 Else
                                                     HideNotice()
                                                     _targetLabel.Text = message
                                                 End If
                                             End Sub))
    End Sub

    ''' <summary>
    ''' Adds a row for an item that is starting and scrolls to it. For file jobs it also recounts
    ''' the change list to refresh the "Copying  n  of  N" title; cleanup rows and sync jobs leave
    ''' the title alone. Errors are logged rather than passed on.
    ''' </summary>
    Private Sub AddStatusRow(job As TrackEditRequest, action As SyncAction, text As String)
        Dim status As String = Nothing
        Dim index As Integer
        Dim title As String = Nothing
        Try
            If _noticeLabel.GetEnabled() Then
                HideNotice()
            End If
            ' Embedded synchronisation shows a progress line. Example: 120 done, _totalWork 500
            ' and 2 failures give ProcessingFormat with 120 and FormatCount of 500, followed by "
            ' (2 failed)". A _totalWork of 0 uses the done count as the total, and -1 shows a
            ' plain "Processing...".
            If job._context = SyncAction.AutoSynchronisation AndAlso _hostForm Is Nothing Then
                _targetLabel.Text = If(_totalWork = -1, "Processing...", String.Format(ProcessingFormat, job._fileSource._completedWork.ToString("#,##0"), TextUtilities.FormatCount(CountKind.Files, If(_totalWork = 0, job._fileSource._completedWork, _totalWork)) & If(_failedCount = 0, "", "   (" & _failedCount.ToString("#,##0") & " failed)")))
            End If
            Dim counted As Integer
            Dim change As ConvertJob
            Select Case action
                Case SyncAction.EncodeFiles
                    status = Localiser.GetText("Tfr.msg.Encoding...", "Encoding...")
                Case SyncAction.SynchronisedFileCopy, SyncAction.SynchronisedPlaylistCopy, SyncAction.CopyFiles
                    status = Localiser.GetText("Tfr.msg.Copying...", "Copying...")
                Case SyncAction.MoveFiles
                    status = Localiser.GetText("Tfr.msg.Moving...", "Moving...")
                Case SyncAction.RenameFiles
                    status = Localiser.GetText("Tfr.msg.Renaming...", "Renaming...")
                Case SyncAction.DeleteFiles, SyncAction.CleanUp
                    status = Localiser.GetText("Tfr.msg.Deleting...", "Deleting...")
            End Select
            ' Row text is indented by one space.
            _itemGrid.AddRow(New String() {" " & text, status})
            _itemGrid.InvalidateRow(_itemGrid.RowCount() - 1)
            If _totalFiles <> -1 AndAlso action <> SyncAction.CleanUp Then
                Select Case job._context
                    Case SyncAction.MoveFiles
                        title = Localiser.GetText("Tfr.msg.Moving  ", "Moving") & "  "
                    Case SyncAction.SynchronisedFileCopy, SyncAction.EncodeFiles, SyncAction.CopyFiles
                        title = Localiser.GetText("Tfr.msg.Copying  ", "Copying") & "  "
                    Case SyncAction.DeleteFiles
                        title = Localiser.GetText("Tfr.msg.Deleting  ", "Deleting") & "  "
                End Select
                counted = 0
                ' Same count as in ShowJob: encode entries count only while pending.
                For index = 0 To job._changes.Count - 1
                    change = job._changes(index)
                    If change.Format <> SyncAction.EncodeFiles OrElse change.State = ItemState.Pending Then
                        counted += 1
                    End If
                Next
                _titleLabel.Text = title & CStr(counted) & OfSeparator & TextUtilities.FormatCount(CountKind.Files, _totalFiles)
            End If
            _itemGrid.ScrollToRow(_itemGrid.RowCount() - 1)
        Catch ex As ThreadAbortException
        Catch ex As Exception
            ErrorLog.WriteExceptionToLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the status cell of one grid row, where -1 means the last row. An empty grid is left
    ''' alone, and any error is logged rather than passed on.
    ''' </summary>
    Private Sub UpdateRowStatus(index As Integer, text As String)
        Try
            If _noticeLabel.GetEnabled() Then
                HideNotice()
            End If
            If _itemGrid.RowCount() > 0 Then
                If index = -1 Then
                    index = _itemGrid.RowCount() - 1
                End If
                _itemGrid.GetRow(index).GetCell(1).SetText(text)
                _itemGrid.InvalidateRow(index)
            End If
        Catch ex As ThreadAbortException
        Catch ex As Exception
            ErrorLog.WriteExceptionToLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Device job that carries the playlist to copy. It passes no tracks, so RunDeviceJob reads
    ''' Playlist instead.
    ''' </summary>
    Private NotInheritable Class PlaylistJob
        Inherits TrackEditRequest

        Public Playlist As PlaylistFile

        Public Sub New(playlistFile As PlaylistFile, device As SyncDevice, navigation As NavigationHandler, state As Object)
            MyBase.New(Nothing, device, SyncAction.SynchronisedPlaylistCopy, navigation, state)
            Playlist = playlistFile
        End Sub
    End Class

    ''' <summary>
    ''' Delegate types for the events above and for the calls passed to Program.InvokeOnUi.
    ''' </summary>
    Public Delegate Sub JobEndedHandler(job As TrackEditRequest, succeeded As Boolean)
    Private Delegate Sub JobStatusHandler(job As TrackEditRequest, action As SyncAction, text As String)
    Private Delegate Sub DeviceDisconnectedHandler(device As SyncDevice)
    Private Delegate Sub JobTextHandler(job As TrackEditRequest, action As SyncAction, text As String)
    Private Delegate Sub ItemFailedHandler(action As SyncAction, index As Integer, ex As Exception)
    Private Delegate Sub DeviceFinishedHandler(device As SyncDevice, prompt As PendingPrompt)
    Private Delegate Sub DeviceStoppedHandler(device As SyncDevice)
    Private Delegate Sub DeviceFailedHandler(device As SyncDevice, ex As Exception)
    Private Delegate Sub ProgressTextHandler(index As Integer, text As String)
    Private Delegate Sub DeviceConnectedHandler(device As SyncDevice)
    Private Delegate Sub ItemSucceededHandler(action As SyncAction, index As Integer)
    Private Delegate Sub JobStartingHandler(device As SyncDevice, job As TrackEditRequest)
    Private Delegate Sub DeviceStateHandler(device As SyncDevice, prompt As PendingPrompt)
    Private Delegate Sub DeviceReadyHandler(device As SyncDevice)
    Public Delegate Sub JobStartedHandler(device As SyncDevice, job As TrackEditRequest)

End Class
