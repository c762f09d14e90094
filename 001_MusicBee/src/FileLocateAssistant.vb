' Finds library files whose paths no longer exist and lets the user point them at new locations.
' LocateMissingFiles starts one background scan at a time, guarded by a shared flag. The scan
' lists each folder once, updates each file's found or not-found status, then switches to the UI
' thread to report that nothing is missing or to show this dialog over the missing list. Accepting
' the dialog queues SaveLocatedFiles on a task thread, which merges the selected missing files
' with their replacement paths and raises a files-updated notification on the UI thread.
Imports MusicBee.Controls
Imports System.Threading
Imports MusicBee.Media

Friend NotInheritable Class FileLocateAssistant
    Inherits Form
#Region "Constructor"
    Private ReadOnly mainPanel As FileLocatePanel
    Private ReadOnly mouseHandler As MouseMessageFilter

    ''' <summary>
    ''' Private, so the dialog is only created by the scan's UI-thread callback, which calls Load
    ''' before showing it.
    ''' </summary>
    Private Sub New()
        MyBase.New(False)
        Me.mainPanel = New FileLocatePanel(Me)
        Me.mouseHandler = New MouseMessageFilter(Me)
        MyBase.DisableControlsBox()
        MyBase.Text = Localisation.GetTranslation("Main.menu.LocMisFile", "Locate Missing Files")
        Me.mainPanel.Location = MyBase.SetClientSize(Me.mainPanel.Size)
        MyBase.Controls.Add(Me.mainPanel)
        ' Only the location of the saved bounds is restored; an empty rectangle means no position
        ' was saved yet, so the default window location is used.
        Dim savedBounds As Rectangle = Settings.DialogStateSettings.GetValue(Of Rectangle)("Floc.Bounds")
        If Not savedBounds.IsEmpty Then
            MyBase.Location = savedBounds.Location
        Else
            MyBase.Location = MusicBeeApplication.DefaultWindowLocation
        End If
        Form.SetBoundedLocation(Me, MyBase.Location, True)
        AddHandler Me.mainPanel.PanelClosing, AddressOf Me.mainPanel_PanelClosing
    End Sub
#End Region
#Region "Helper Thread"
    Private Shared scannerThread As Thread
    ''' <summary>
    ''' Shared across all calls and set while a scan is running, so a second request returns at once
    ''' instead of starting another thread.
    ''' </summary>
    Private Shared _isActive As Boolean = False
    ''' <summary>
    ''' Holds the task thread created for the latest accepted dialog; SaveLocatedFiles reads it to
    ''' log its progress.
    ''' </summary>
    Private Shared locateTask As TaskManager.TaskThread = Nothing

    Public Shared Sub LocateMissingFiles(ByVal source As ContentLocation, ByVal files As List(Of MediaFile))
        If FileLocateAssistant._isActive Then
            Return
        End If
        FileLocateAssistant._isActive = True
        FileLocateAssistant.scannerThread = New Thread(AddressOf FileLocateAssistant.ScanForMissingFiles)
        FileLocateAssistant.scannerThread.IsBackground = True
        ' The source and file list travel to the thread packed into one object array, which
        ' ScanForMissingFiles unpacks in the same order.
        FileLocateAssistant.scannerThread.Start(New Object() {source, files})
    End Sub

    Private Shared Sub ScanForMissingFiles(ByVal parameters As Object)
        Try
            Dim thisParameters As Object() = CType(parameters, Object())
            Dim source As ContentLocation = CType(thisParameters(0), ContentLocation)
            ' The list is consolidated before scanning, and this consolidated list, not the
            ' caller's, is what is counted and later handed to the dialog.
            Dim files As List(Of MediaFile) = FileHelper.GetConsolidatedFiles(CType(thisParameters(1), List(Of MediaFile)))
            Dim scannedFileUrls As New HashSet(Of Url)(UrlComparer.OrdinalIgnoreCase)
            ' Both sets compare case-insensitively, so paths that differ only in letter case count
            ' as the same file or folder.
            Dim scannedDirectories As New HashSet(Of FolderLocation)(FolderLocationComparer.OrdinalIgnoreCase)
            Dim lastProgressValue As Integer = -1
            Dim missingUrls As New List(Of Url)()
            Dim thisFile As MediaFile = Nothing
            Dim fileIndex As Integer = 0
            Dim count As Integer = files.Count

            While fileIndex < count
                ' Progress is refreshed every third file, starting with the first. The count
                ' of missing files found so far is included in the divisor. For example, fileIndex =
                ' 30 with 100 files and 20 missing gives 30 / 120 * 100 = 25.
                If fileIndex Mod 3 = 0 Then
                    Dim progressValue As Integer = CInt(fileIndex / (files.Count + missingUrls.Count) * 100)
                    If progressValue <> lastProgressValue Then
                        lastProgressValue = progressValue
                        TaskBar.SetActivityProgress(progressValue)
                    End If
                    ' The status text gets the one-based position of the current file and the file
                    ' total.
                    MusicBeeMain.StatusActivityText = String.Format(Localisation.Scanning, fileIndex + 1, files.Count)
                End If
                Dim thisUrl As Url = files(fileIndex).Url
                ' Only local file URLs are checked; any other scheme is skipped and is never
                ' reported as missing.
                If thisUrl.Scheme = UrlScheme.File Then
                    Dim thisDirectory As FolderLocation = thisUrl.FolderPath
                    ' Add returns False for a folder already seen, so each folder is listed from
                    ' disk only once however many files it holds, and every file in it goes into
                    ' the lookup set.
                    If scannedDirectories.Add(thisDirectory) Then
                        For Each thisChildFileUrl As Url In Win32.NativeIO.Directory.EnumerateUrls(thisDirectory, "*.*", Win32.DirectorySearchOption.TopDirectoryOnly, False)
                            scannedFileUrls.Add(thisChildFileUrl)
                        Next
                    End If
                    If Not scannedFileUrls.Contains(thisUrl) Then
                        missingUrls.Add(thisUrl)
                        ' Only a file currently marked Opened is switched to NotFound; other
                        ' statuses are left as they are.
                        If FileManager.TryGetFile(thisUrl, thisFile) AndAlso thisFile.Status = MediaFileStatus.Opened Then
                            thisFile.SetStatus(MediaFileStatus.NotFound)
                        End If
                    Else
                        ' A file found on disk that was flagged as missing is set back to Opened.
                        If FileManager.TryGetFile(thisUrl, thisFile) AndAlso thisFile.IsMissing Then
                            thisFile.SetStatus(MediaFileStatus.Opened)
                        End If
                    End If
                End If
                fileIndex += 1
            End While

            MusicBeeApplication.Invoke(New MethodInvoker(Sub()
                                                             MusicBeeMain.StatusActivityText = ""
                                                             TaskBar.SetActivityCompleted(True, False)
                                                             ' The flag is cleared here, before any message or
                                                             ' dialog is shown, as well as in the Finally block.
                                                             FileLocateAssistant._isActive = False
                                                             If missingUrls.Count = 0 Then
                                                                 ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Floc.msg.NoMissFil", "No missing files detected"))
                                                                 Return
                                                             End If
                                                             Using dialog As New FileLocateAssistant()
                                                                 dialog.Load(source, files, missingUrls)
                                                                 If dialog.ShowDialog(MusicBeeApplication.ActiveWindow) = DialogResult.OK Then
                                                                     ' Only an OK result saves anything; the panel's
                                                                     ' selected missing URLs and their replacement URLs
                                                                     ' are handed to SaveLocatedFiles as one object
                                                                     ' array.
                                                                     FileLocateAssistant.locateTask = TaskManager.CreateTaskThread(Nothing, Nothing)
                                                                     FileLocateAssistant.locateTask.Enqueue(AddressOf FileLocateAssistant.SaveLocatedFiles, New Object() {dialog.mainPanel.SelectedMissingUrls, dialog.mainPanel.ReplacementUrls})
                                                                 End If
                                                                 ' Grid panels are redrawn whether or not the dialog
                                                                 ' was accepted.
                                                                 MusicBeeMain.OnNotifyRedrawGridPanels()
                                                             End Using
                                                         End Sub))
        Catch ex As Exception
            ' On failure the error is logged, the status text shows its message and the
            ' taskbar activity is marked as failed instead of completed.
            ErrorHandler.LogError(ex)
            MusicBeeMain.StatusActivityText = ex.Message
            TaskBar.SetActivityCompleted(False, True)
        Finally
            ' Clearing the flag here also frees it when the scan fails, so a later request can
            ' start a new scan.
            FileLocateAssistant._isActive = False
        End Try
    End Sub

    Private Shared Sub SaveLocatedFiles(ByVal parameters As Object)
        ' The task manager wraps the queued object array in TaskParameters, so the two lists are
        ' unpacked from its Parameters in the order they were queued.
        Dim thisParams As Object() = CType(CType(parameters, TaskManager.TaskParameters).Parameters, Object())
        Dim missingUrls As List(Of Url) = CType(thisParams(0), List(Of Url))
        Dim replacementUrls As List(Of Url) = CType(thisParams(1), List(Of Url))
        Dim parentTaskCell As Integer = locateTask.LogNewTaskItem(Localisation.GetTranslation("Floc.msg.Upmifili", "Updating the missing file locations..."))
        ' A ThreadAbortException is swallowed without marking the task item as failed; any other
        ' exception is logged against this item.
        Try
            Dim newFiles As New List(Of MediaFile)()
            For Each thisMissingUrl As Url In missingUrls
                ' Each missing URL is turned back into its media file before MergeFiles combines
                ' these files with the replacement URLs.
                newFiles.Add(FileManager.GetFile(thisMissingUrl))
            Next
            FileManager.MergeFiles(newFiles, replacementUrls)
            ' The update notification is raised on the UI thread.
            MusicBeeApplication.Invoke(New MethodInvoker(Sub()
                                                             MusicBeeApplication.OnNotifyFilesUpdated(newFiles, TagCode.None, False)
                                                         End Sub))
            locateTask.LogTaskStatus(parentTaskCell, TaskManager.TaskItemStatus.Completed, True)
            MusicBeeMain.StatusActivityText = StringHelper.GetFilesUpdatedCount(replacementUrls.Count)
        Catch ex As ThreadAbortException
        Catch ex As Exception
            locateTask.LogTaskException(parentTaskCell, ex)
        End Try
    End Sub
#End Region

    Private Sub Load(ByVal fileSource As ContentLocation, ByVal files As List(Of MediaFile), ByVal missingUrls As List(Of Url))
        Me.mainPanel.Load(fileSource, files, missingUrls)
    End Sub

    ''' <summary>
    ''' The panel decides the result, and copying it to the form is what makes ShowDialog return it
    ''' to the scan callback; the state argument is not used.
    ''' </summary>
    Private Sub mainPanel_PanelClosing(ByVal result As DialogResult, ByVal state As Object)
        MyBase.DialogResult = result
        Me.Close()
    End Sub

    Protected Overrides Sub OnLocationChanged(ByVal e As EventArgs)
        ' Bounds are saved only once the window handle exists and the window is not minimised, so
        ' earlier moves and minimised coordinates are not stored under the key the constructor
        ' reads.
        If Me.IsHandleCreated AndAlso Not (MyBase.WindowState = FormWindowState.Minimized) Then
            Settings.DialogStateSettings.SetValue(Of Rectangle)("Floc.Bounds", Bounds)
        End If
    End Sub
End Class
