' Shows a non-modal dialog around TransferFileManager and offers shared entry points for syncing,
' moving and copying. Each entry point passes its work to TransferFileManager together with
' CreateTransferDialog, the callback that builds and shows the dialog for a task. The dialog
' restores and saves its bounds under the "Tfr.Bounds" setting, asks before closing while the
' panel is active, and disposes itself when the panel raises Closing. TransferedFile records one
' transfer result. TransferFileCompletedArgs carries the list of results to the completion
' handler. DeleteFiles deletes without a dialog, in one batch for a single portable device or file
' by file otherwise.
Imports MusicBee.Media
Imports System.ComponentModel
Imports MusicBee.Controls

''' <summary>
''' Represents a completed file transfer action
''' </summary>
Friend Structure TransferedFile
    Public SourceFile As MediaFile
    Public SourceUrl As Url
    Public TargetFile As MediaFile
    Public TransferType As FileTransferType
    Public TransferStatus As FileTransferStatus
    ''' <summary>
    ''' Nothing marks success; GetTargetFiles keeps only entries where it is Nothing.
    ''' </summary>
    Public Exception As Exception

    ''' <summary>
    ''' TargetFile, TransferStatus and Exception keep their defaults here and are filled in after
    ''' the transfer.
    ''' </summary>
    Public Sub New(ByVal sourceUrl As Url, ByVal sourceFile As MediaFile, ByVal transferType As FileTransferType)
        Me.SourceFile = sourceFile
        Me.SourceUrl = sourceUrl
        Me.TransferType = transferType
    End Sub
End Structure

''' <summary>
''' Provides the file helper class with information about the transffered files
''' </summary>
Friend Class TransferFileCompletedArgs
    ''' <summary>
    ''' Returns false if the set of transferred files might be incomplete
    ''' </summary>
    Public ReadOnly NormalCompletion As Boolean
    Public ReadOnly TransferedFiles As List(Of TransferedFile)
    Public ReadOnly Count As Integer
    Public ReadOnly DestinationFolder As FolderInfo
    Public StatusMessage As String
    Public ReadOnly CallerParameters As Object

    Public Sub New(ByVal normalCompletion As Boolean, ByVal transferedFiles As List(Of TransferedFile), ByVal destinationFolder As FolderInfo, ByVal callerParameters As Object)
        Me.NormalCompletion = normalCompletion
        Me.TransferedFiles = transferedFiles
        ' Count is taken once at construction; later changes to the list do not update it.
        Me.Count = transferedFiles.Count
        Me.DestinationFolder = destinationFolder
        Me.CallerParameters = callerParameters
    End Sub

    Public Function GetTargetFiles() As List(Of MediaFile)
        Dim targetFiles As List(Of MediaFile) = New List(Of MediaFile)
        For Each transferedFile As TransferedFile In TransferedFiles
            Select Case transferedFile.TransferType
                ' These three types fall through to the success check; any other transfer type is
                ' skipped.
                Case FileTransferType.SynchronisedFileCopy, FileTransferType.MoveFiles, FileTransferType.CopyFiles
                Case Else
                    Continue For
            End Select
            ' Failed transfers are left out, so the result can be shorter than Count.
            If transferedFile.Exception Is Nothing Then targetFiles.Add(transferedFile.TargetFile)
        Next
        Return targetFiles
    End Function
End Class

''' <summary>
''' A dialog for file transfer tasks. It wraps the main transfer panel and handles the parent dialog related events.
''' </summary>
Friend NotInheritable Class TransferFileDialog
    Inherits MusicBee.Controls.Form

    ''' <summary>
    ''' Built during field initialisation, before the constructor body runs, with this dialog as its
    ''' owner.
    ''' </summary>
    Private ReadOnly mainPanel As New TransferFileManager(Me)

    Private Sub New(ByVal owner As System.Windows.Forms.Form, ByVal task As TaskManager.TaskThread)
        MyBase.New(True)
        Me.paintBackground = True
        ShowIcon = False
        Me.MaximizeBox = False

        SuspendLayout()

        Dim boundingBox As Rectangle = Settings.DialogStateSettings.GetValue(Of Rectangle)("Tfr.Bounds")
        ' With no saved bounds, the client area is sized to the panel and the dialog is placed
        ' 150,100 from the owner's top-left. Otherwise the saved size is used with the default
        ' panel location.
        If boundingBox.IsEmpty Then
            mainPanel.Location = SetClientSize(mainPanel.Size)
            boundingBox.Location = New Point(owner.Left + 150, owner.Top + 100)
        Else
            Size = boundingBox.Size
            mainPanel.Location = DefaultPanelLocation
        End If

        Me.MinimumSize = Display.GetFontScaledSize(New Size(450, 200))

        Controls.Add(mainPanel)
        SetBoundedLocation(Me, boundingBox.Location, True)
        ResumeLayout()

        'initialise
        task.Owner = Me
        ' The task's owner is set before Initialise, so the task already refers to this dialog.
        mainPanel.Initialise(task)

        AddHandler mainPanel.Closing, AddressOf Me.mainPanel_Closing
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        ' The prompt appears only while a transfer is active and the user or the owner is closing;
        ' any answer other than Yes cancels the close.
        If mainPanel.IsActive AndAlso _
         (e.CloseReason = CloseReason.UserClosing OrElse e.CloseReason = CloseReason.FormOwnerClosing) AndAlso _
         ConfirmationDialog.ShowPrompt(MessageBoxIcon.Warning, _
           Localisation.GetTranslation("Tfr.msg.Fasbt-dywt", "Files are still being transfered - do you want to abort the process?"), _
          MessageBoxButtons.YesNo, DialogResult.No) <> DialogResult.Yes Then
            e.Cancel = True
        End If

        ' After a user close goes through, focus returns to the owner.
        If Not e.Cancel AndAlso Me.Owner IsNot Nothing AndAlso e.CloseReason = CloseReason.UserClosing Then
            Owner.Activate()
        End If

    End Sub

    Private Sub mainPanel_Closing(ByVal sender As Object, ByVal e As EventArgs)
        Dispose()
    End Sub

    Protected Overrides Sub OnLocationChanged(ByVal e As EventArgs)
        ' Bounds are saved on each move and resize unless minimized, so a minimized position is
        ' not stored.
        If WindowState <> System.Windows.Forms.FormWindowState.Minimized Then Settings.DialogStateSettings.SetValue("Tfr.Bounds", Bounds)
    End Sub

    Protected Overrides Sub OnLayoutSizeChanged(ByVal invalidatedHorizontalArea As Rectangle, ByVal invalidatedVerticalArea As Rectangle)
        mainPanel.Bounds = DefaultPanelBounds
        Invalidate(True)
        If WindowState <> System.Windows.Forms.FormWindowState.Minimized Then Settings.DialogStateSettings.SetValue("Tfr.Bounds", Bounds)
    End Sub

    Private Shared Sub CreateTransferDialog(ByVal task As TaskManager.TaskThread)
        Dim owner As System.Windows.Forms.Form = MusicBeeApplication.ActiveWindow
        Dim transferDialog As New TransferFileDialog(owner, task)
        transferDialog.Show(owner)
    End Sub

    Protected Overrides Sub OnWindowStateChanging(ByVal newState As System.Windows.Forms.FormWindowState)
        ' Minimizing hides the form instead; any other state shows it.
        Visible = Not (newState = System.Windows.Forms.FormWindowState.Minimized)
    End Sub

    Public Shared Sub Synchronise(ByVal device As Storage, ByVal completionHandler As TransferFileCompletionHandler, ByVal callerParameters As Object)
        TransferFileManager.Synchronise(device, AddressOf CreateTransferDialog, completionHandler, callerParameters)
    End Sub

    Public Shared Sub SynchroniseFiles(ByVal files As IList(Of MediaFile), ByVal device As Storage, ByVal completionHandler As TransferFileCompletionHandler, ByVal callerParameters As Object)
        TransferFileManager.SynchroniseFiles(files, device, AddressOf CreateTransferDialog, completionHandler, callerParameters)
    End Sub

    Public Shared Sub SynchronisePlaylist(ByVal playlist As PlaylistInfo, ByVal device As Storage, ByVal completionHandler As TransferFileCompletionHandler, ByVal callerParameters As Object)
        TransferFileManager.SynchronisePlaylist(playlist, device, AddressOf CreateTransferDialog, completionHandler, callerParameters)
    End Sub

    Public Shared Sub MoveFiles(ByVal files As IList(Of MediaFile), ByVal destFolder As FolderInfo, ByVal replaceTarget As FileTransferReplaceFile, ByVal completionHandler As TransferFileCompletionHandler, ByVal callerParameters As Object)
        TransferFileManager.MoveFiles(files, destFolder, replaceTarget, AddressOf CreateTransferDialog, completionHandler, callerParameters)
    End Sub

    Public Shared Sub CopyFiles(ByVal files As IList(Of MediaFile), ByVal destFolder As FolderInfo, ByVal preserveOrdering As Boolean, ByVal replaceTarget As FileTransferReplaceFile, ByVal completionHandler As TransferFileCompletionHandler, ByVal callerParameters As Object)
        TransferFileManager.CopyFiles(files, destFolder, preserveOrdering, replaceTarget, AddressOf CreateTransferDialog, completionHandler, callerParameters)
    End Sub

    Public Shared Function DeleteFiles(ByVal files As List(Of MediaFile)) As List(Of MediaFile)
        ' All counts and indexes below refer to this consolidated list, not to the caller's.
        files = FileHelper.GetConsolidatedFiles(files)
        Dim deletedFiles As New List(Of MediaFile)
        ' Taskbar progress starts only after 1.5 seconds, so short deletes show no progress.
        Dim startTime As Long = Date.UtcNow.Ticks
        Dim removableDevice As Storage = Nothing
        Dim lastIndex As Integer = files.Count - 1
        ' removableDevice is kept only if every file is on one removable device. A non-removable file or
        ' a second device clears it. An empty list leaves removableDevice as Nothing, and the per-file
        ' branch then deletes nothing.
        For i As Integer = 0 To lastIndex
            Dim device As Storage = StorageManager.GetStorage(files(i).Url)
            If Not device.IsRemoveableDevice Then
                removableDevice = Nothing
                Exit For
            End If
            If removableDevice Is Nothing Then
                removableDevice = device
            ElseIf device IsNot removableDevice Then
                removableDevice = Nothing
                Exit For
            End If
        Next

        ' TypeOf on Nothing is False, so mixed, non-removable or empty lists take the per-file
        ' branch.
        If TypeOf removableDevice Is WindowsPortableDevice Then
            MusicBeeMain.StatusActivityText = Localisation.GetTranslation("Tfr.msg.Defil", "Deleting files") & "..."
            For i As Integer = 0 To lastIndex
                Dim f As MediaFile = files(i)
                ' Each pending save is awaited and plugins are told FileDeleting before the batch
                ' runs.
                FileManager.WaitForFileSave(f)
                PluginManager.Notify(f, PluginNotifyType.FileDeleting, False)
            Next

            Try
                ' The batch succeeds or fails as a whole: every file is added on success, and one
                ' Nothing per file on failure, so indexes still match.
                removableDevice.DeleteFiles(files, False)
                deletedFiles.AddRange(files)

                For i As Integer = 0 To lastIndex
                    PluginManager.Notify(files(i), PluginNotifyType.FileDeleted, True)
                Next
            Catch
                For i As Integer = 0 To files.Count - 1
                    deletedFiles.Add(Nothing)
                Next
            End Try
        Else
            For i As Integer = 0 To lastIndex
                Try
                    ' Progress percent is the index share; for example, i = 3 of 10 files gives
                    ' 30.
                    If (Date.UtcNow.Ticks - startTime) \ TimeSpan.TicksPerMillisecond > 1500 Then TaskBar.SetActivityProgress(i * 100 \ files.Count)
                    MusicBeeMain.StatusActivityText = Localisation.GetTranslation("Tfr.msg.Defil", "Deleting files") & "..." & "   " & i + 1 & "/ " & files.Count

                    Dim file As MediaFile = files(i)
                    FileHelper.DeleteFile(file, True, False)
                    deletedFiles.Add(file)
                Catch
                    ' A failed file leaves Nothing at its index and the loop continues with the
                    ' rest.
                    deletedFiles.Add(Nothing)
                End Try
            Next
        End If

        ' The taskbar is marked complete only when the same 1.5 second threshold has passed.
        If (Date.UtcNow.Ticks - startTime) \ TimeSpan.TicksPerMillisecond > 1500 Then TaskBar.SetActivityCompleted(True, False)

        ' The result has one entry per consolidated file, with Nothing where the delete failed.
        Return deletedFiles
    End Function

End Class
