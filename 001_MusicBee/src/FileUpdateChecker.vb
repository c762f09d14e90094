' Scans a list of tracks on a background thread to find which files are missing from disk and
' which are read-only, then reports the result. Each folder is listed once and cached, and each
' track's path is matched against that listing; found snapshots, missing paths and the read-only
' count are kept in fields shared by the worker and the UI-side methods. The StartCheck overloads
' pass a user state, so the worker hands its result to OnScanCompleted, which sends a message to a
' LyricsHandler or shows it on an ErrorProvider. A direct StartScan call with no user state asks
' about read-only files itself and reports back through the caller's callback on the UI thread.
' ConfirmUpdate stops any running scan and then acts on the stored results.
Imports System.IO
Imports System.Threading

Friend NotInheritable Class FileUpdateChecker
    ''' <summary>
    ''' Snapshots of the files that matched a track path, in scan order; read back by ConfirmUpdate
    ''' and the no-user-state branch to clear read-only attributes.
    ''' </summary>
    Private ReadOnly _foundFiles As List(Of FileSnapshot)
    ''' <summary>
    ''' Number of tracks passed to the last StartScan, not the number actually scanned.
    ''' </summary>
    Private _totalCount As Integer
    ''' <summary>
    ''' The limit as passed to StartScan; the worker counts down its own copy, so this keeps the
    ''' original for the message prefixes.
    ''' </summary>
    Private _limit As Integer
    Private ReadOnly _missingFiles As List(Of FilePath2)
    ''' <summary>
    ''' Updated with Interlocked.Increment on the worker thread and read by the UI-side methods.
    ''' </summary>
    Private _readOnlyCount As Integer
    Private _worker As Thread
    ''' <summary>
    ''' The provider and control are only stored once OnScanCompleted shows a message, so
    ''' ConfirmUpdate can clear that message later.
    ''' </summary>
    Private _errorProvider As ErrorProvider
    Private _errorControl As TooltipControl

    Public Sub New()
        _foundFiles = New List(Of FileSnapshot)
        _missingFiles = New List(Of FilePath2)
        _readOnlyCount = 0
    End Sub

    Public Sub StopWorker()
        If _worker IsNot Nothing Then
            ' Join waits until the aborted thread has ended, and the field is cleared so StartScan
            ' does not abort it a second time.
            _worker.Abort()
            _worker.Join()
            _worker = Nothing
        End If
    End Sub

    Public Sub StartCheck(ByVal files As IList(Of MediaFile), ByVal handler As LyricsHandler, ByVal limit As Integer)
        ' A non-null user state makes the worker wait 100 ms, run at below-normal priority and
        ' pass its result to OnScanCompleted without asking the user anything.
        StartScan(files, Nothing, True, AddressOf OnScanCompleted, limit, New Object() {handler})
    End Sub

    Public Sub StartCheck(ByVal files As IList(Of MediaFile), ByVal errorProvider As ErrorProvider, ByVal control As TooltipControl, ByVal limit As Integer)
        StartScan(files, Nothing, True, AddressOf OnScanCompleted, limit, New Object() {errorProvider, control})
    End Sub

    Public Function ConfirmUpdate() As Boolean
        ' The scan is stopped first so the lists and count below are not changed by the worker
        ' while they are read.
        StopWorker()
        Try
            If _missingFiles.Count > 0 Then
                ' If any file is missing, the update is refused and the missing paths go to
                ' DragDropUtil.alow.
                DragDropUtil.alow(_missingFiles)
                Return False
            End If
            If _readOnlyCount > 0 Then
                ' Unlike the worker's prompt, this confirmation defaults to Yes.
                If MessageDialog.ShowConfirmation(MessageBoxIcon.Question, GetReadOnlyMessage(), MessageBoxButtons.YesNo, DialogResult.Yes) <> DialogResult.Yes Then
                    Return False
                End If
                For Each snapshot As FileSnapshot In _foundFiles
                    If (snapshot.Attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                        ' Rewrites the file's attributes with only the ReadOnly bit removed and
                        ' every other bit left as it was.
                        FileServices.FileServices.FileService.ypx(snapshot.Location, snapshot.Attributes And Not FileAttributes.ReadOnly, False)
                    End If
                Next
                If _errorProvider IsNot Nothing Then
                    ' Clears the read-only warning that OnScanCompleted put on the control.
                    _errorProvider.SetError(_errorControl, "")
                End If
            End If
        Catch ex As Exception
        End Try
        ' Reached when nothing is missing, when the user accepts read-only files, and also when an
        ' exception is caught above.
        Return True
    End Function

    Private Sub OnScanCompleted(ByVal succeeded As Boolean, ByVal state As Object)
        Dim message As String = ""
        If _missingFiles.Count > 0 Then
            message = GetMissingMessage()
        End If
        If _readOnlyCount > 0 Then
            ' With both problems, the messages are joined with a blank line between them.
            If message.Length > 0 Then
                message = message & Environment.NewLine & Environment.NewLine
            End If
            message = message & GetReadOnlyMessage()
        End If
        Dim arguments As Object() = DirectCast(state, Object())
        ' The first state element is either a LyricsHandler (first overload) or an ErrorProvider
        ' (second overload); TryCast tells the two apart.
        Dim handler As LyricsHandler = TryCast(arguments(0), LyricsHandler)
        If handler IsNot Nothing Then
            ' The handler always gets the found files, even with an empty message, and it is
            ' called on the worker thread.
            handler.Invoke(_foundFiles, message)
            Return
        End If
        If message.Length > 0 Then
            ' The ErrorProvider is only touched when there is something to show, and always on the
            ' UI thread, skipping controls that were disposed while the scan ran.
            Program.InvokeOnUi(
                Sub()
                    _errorProvider = DirectCast(arguments(0), ErrorProvider)
                    _errorControl = DirectCast(arguments(1), TooltipControl)
                    If Not _errorControl.IsDisposed Then
                        _errorProvider.SetIconAlignment(_errorControl, ErrorIconAlignment.MiddleLeft)
                        _errorProvider.SetIconPadding(_errorControl, 5)
                        _errorProvider.SetError(_errorControl, message)
                    End If
                End Sub)
        End If
    End Sub

    Private Function GetMissingMessage() As String
        Dim message As String = Localiser.GetText("Main.msg.Fnfael", "Files not found at expected location")
        ' The count prefix is only added when every file was within the limit and there was more
        ' than one; e.g. 20 files, limit 100, 3 missing gives "[3/ " plus FormatCount of 20, then
        ' "]  " and the text.
        If _limit >= _totalCount AndAlso _totalCount <> 1 Then
            Return "[" & CStr(_missingFiles.Count) & "/ " & TextUtilities.FormatCount(CountKind.Files, _totalCount) & "]  " & message
        End If
        Return message
    End Function

    Private Function GetReadOnlyMessage() As String
        Dim message As String = Localiser.GetText("Main.msg.Tfirody", "Read-only files detected - do you want to update the files anyway?")
        If _limit >= _totalCount AndAlso _totalCount <> 1 Then
            Return "[" & CStr(_readOnlyCount) & "/ " & TextUtilities.FormatCount(CountKind.Files, _totalCount) & "]  " & message
        End If
        Return message
    End Function

    Public Sub StartScan(ByVal files As IList(Of MediaFile), ByVal selection As Boolean(), ByVal checkReadOnly As Boolean, ByVal callback As BoolObjectHandler, ByVal limit As Integer, ByVal userState As Object)
        ' A scan already running is aborted and joined before the shared lists are cleared, so two
        ' workers never fill them at once.
        If _worker IsNot Nothing Then
            _worker.Abort()
            _worker.Join()
        End If
        _totalCount = files.Count
        _limit = limit
        _foundFiles.Clear()
        _missingFiles.Clear()
        _readOnlyCount = 0
        _worker = New Thread(
            Sub()
                Try
                    If userState IsNot Nothing Then
                        ' Short delay before the background check starts its file listing.
                        Thread.Sleep(100)
                    End If
                    ' Caches one listing per folder, keyed with PathComparer.sql, so tracks in the
                    ' same folder cost one search.
                    Dim folders As New Dictionary(Of FolderPath, List(Of FileSnapshot))(PathComparer.sql)
                    For index As Integer = 0 To _totalCount - 1
                        If selection Is Nothing OrElse selection(index) Then
                            ' Each selected index uses one unit of the limit, playable or not;
                            ' e.g. with limit 3 and five selected files, indexes 0 to 2 are
                            ' checked and index 3 drives the count to -1 and ends the loop.
                            limit -= 1
                            If limit < 0 Then
                                Exit For
                            End If
                            Dim track As MediaFile = files(index)
                            ' Tracks that are not playable are counted neither as found nor as
                            ' missing.
                            If track.IsPlayable() Then
                                Dim filePath As FilePath2 = track.Path
                                Dim folder As FolderPath = filePath.GetDirectory()
                                Dim snapshots As List(Of FileSnapshot) = Nothing
                                If Not folders.TryGetValue(folder, snapshots) Then
                                    Try
                                        snapshots = FileServices.FileServices.FileSearch.yrg(folder, Nothing, FileServices.SearchOption.TopDirectoryOnly)
                                    Catch searchError As Exception
                                        ' A folder that cannot be listed is cached as empty, so
                                        ' every track in it is reported missing.
                                        snapshots = New List(Of FileSnapshot)
                                    End Try
                                    folders(folder) = snapshots
                                End If
                                For Each snapshot As FileSnapshot In snapshots
                                    If snapshot.Location = filePath Then
                                        ' A track marked NotFound that now matches is set back to
                                        ' Opened.
                                        If track.LoadState = LoadState.NotFound Then
                                            track.LoadState = LoadState.Opened
                                        End If
                                        If checkReadOnly AndAlso (snapshot.Attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                                            Interlocked.Increment(_readOnlyCount)
                                        End If
                                        _foundFiles.Add(snapshot)
                                        ' Skips the missing-file steps below once a match has been
                                        ' recorded.
                                        GoTo NextFile
                                    End If
                                Next
                                ' No snapshot matched, so an Opened track is marked NotFound and
                                ' its path is added to the missing list.
                                If track.LoadState = LoadState.Opened Then
                                    track.LoadState = LoadState.NotFound
                                End If
                                _missingFiles.Add(filePath)
                            End If
                        End If
NextFile:
                    Next
                Catch scanFailure As Exception
                End Try
                If userState IsNot Nothing Then
                    Try
                        ' The user-state path always reports success; OnScanCompleted builds its
                        ' own message from the fields.
                        callback.Invoke(True, userState)
                    Catch callbackError As Exception
                        ErrorLog.WriteExceptionToLog(callbackError)
                    End Try
                Else
                    Dim scanError As Exception = Nothing
                    Dim succeeded As Boolean
                    Try
                        ' Without a user state, success means nothing is missing, and read-only
                        ' files are only asked about when that holds.
                        succeeded = (_missingFiles.Count = 0)
                        If succeeded AndAlso _readOnlyCount > 0 Then
                            Dim answer As DialogResult
                            ' The prompt defaults to No, and it only clears the ReadOnly bits if
                            ' the answer is Yes.
                            Program.InvokeOnUi(Sub() answer = MessageDialog.ShowMessageBox(MessageDialog.ConfirmationTitle, MessageBoxIcon.Question, Localiser.GetText("Main.msg.Tfirody", "Read-only file(s) detected - do you still want to update the file(s)?"), MessageBoxButtons.YesNo, DialogResult.No))
                            If answer <> DialogResult.Yes Then
                                succeeded = False
                            Else
                                For Each snapshot As FileSnapshot In _foundFiles
                                    If (snapshot.Attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                                        FileServices.FileServices.FileService.ypx(snapshot.Location, snapshot.Attributes And Not FileAttributes.ReadOnly, False)
                                    End If
                                Next
                            End If
                        End If
                    Catch updateError As Exception
                        succeeded = False
                        scanError = updateError
                    End Try
                    Try
                        Program.InvokeOnUi(
                            Sub()
                                ' An exception from the read-only step is shown to the user;
                                ' otherwise any missing files go to DragDropUtil.alow before the
                                ' callback gets the result.
                                If scanError IsNot Nothing Then
                                    ErrorLog.ShowStartupError(scanError, Nothing)
                                ElseIf _missingFiles.Count > 0 Then
                                    DragDropUtil.alow(_missingFiles)
                                End If
                                callback.Invoke(succeeded, userState)
                            End Sub)
                    Catch notifyError As Exception
                        ErrorLog.WriteExceptionToLog(notifyError)
                    End Try
                End If
            End Sub) With {.IsBackground = True, .Priority = If(userState IsNot Nothing, ThreadPriority.BelowNormal, ThreadPriority.Normal)}
        _worker.Start()
    End Sub
End Class
