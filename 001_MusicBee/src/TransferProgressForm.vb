' Shows a window hosting a TransferPanel while files are transferred, synced or encoded, and also
' deletes tracks directly. The shared Show methods pass work to TransferPanel's Start methods
' together with ShowForm, which creates the form, owned by the active form, from the state it
' receives. Instance overrides keep the panel sized to the window, save the window bounds under
' "Tfr.Bounds", hide the window when minimized and ask for confirmation before closing while the
' panel is still running. DeleteFiles removes tracks in one batch when they all sit on a single
' MTP device and one at a time otherwise, returning one result per track.
Imports System.Drawing
Imports System.Windows.Forms

Partial Friend NotInheritable Class TransferProgressForm
    Inherits FormBase

    Private ReadOnly panel As TransferPanel

    ''' <summary>
    ''' Only a close started by the user or the owner asks for confirmation; other close reasons
    ''' proceed without asking, and the default answer is No.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If panel.IsRunning() Then
            If e.CloseReason = CloseReason.UserClosing OrElse e.CloseReason = CloseReason.FormOwnerClosing Then
                If MessageDialog.ShowConfirmation(MessageBoxIcon.Exclamation, Localiser.GetText("Tfr.msg.Fasbt-dywt", "Files are still being transferred - do you want to abort the process?"), MessageBoxButtons.YesNo, DialogResult.No) <> DialogResult.Yes Then
                    e.Cancel = True
                End If
            End If
        End If
        ' After a user close that was not cancelled, focus returns to the owner.
        If Not e.Cancel AndAlso Owner IsNot Nothing AndAlso e.CloseReason = CloseReason.UserClosing Then
            Owner.Activate()
        End If
    End Sub

    ''' <summary>
    ''' Has an event-handler signature so it can be attached to an event, and disposes through the
    ''' base class.
    ''' </summary>
    Private Sub DisposeForm(sender As Object, e As EventArgs)
        MyBase.Dispose()
    End Sub

    Protected Overrides Sub OnLocationChanged(e As EventArgs)
        ' Bounds are not saved while minimized, so the stored value keeps the last normal
        ' position.
        If WindowState <> FormWindowState.Minimized Then
            DialogStateStore.SetState("Tfr.Bounds", amne())
        End If
    End Sub

    Protected Overrides Sub OnWindowBoundsChanged(oldBounds As Rectangle, newBounds As Rectangle)
        ' Before the handle exists, the panel is sized in OnHandleCreated instead;
        ' Invalidate(True) repaints the child controls as well.
        If IsHandleCreated Then
            panel.Bounds = amnc()
            Invalidate(True)
        End If
        If WindowState <> FormWindowState.Minimized Then DialogStateStore.SetState("Tfr.Bounds", amne())
    End Sub

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        panel.Bounds = amnc()
    End Sub

    Private Shared Sub ShowForm(state As Object)
        Dim activeForm As Form = Program.GetActiveForm()
        ' state must be a TrackEditRequest, or the cast throws.
        Dim progressForm As New TransferProgressForm(activeForm, CType(state, TrackEditRequest))
        progressForm.Show(activeForm)
    End Sub

    ''' <summary>
    ''' Minimizing hides the window, and any other state shows it.
    ''' </summary>
    Protected Overrides Sub __n3680a2c471f3bcceaded92e4(state As FormWindowState)
        Visible = (state <> FormWindowState.Minimized)
    End Sub

    Public Shared Sub ShowTransfer(files As SyncDevice, priority As NavigationHandler)
        TransferPanel.StartSynchronisation(files, AddressOf ShowForm, priority)
    End Sub

    Public Shared Sub ShowTransferList(tracks As List(Of MediaFile), files As SyncDevice, priority As NavigationHandler, state As Object)
        TransferPanel.StartFileSync(tracks, files, AddressOf ShowForm, priority, state)
    End Sub

    Public Shared Sub ShowTransferBatch(tracks As PlaylistFile, files As SyncDevice, priority As NavigationHandler, state As Object)
        TransferPanel.StartPlaylistSync(tracks, files, AddressOf ShowForm, priority, state)
    End Sub

    Public Shared Sub ShowTransferQueue(tracks As List(Of MediaFile), fileset As MediaNode2, priority As NavigationHandler)
        ' Moves with TransferMode.Copy, while ShowTransferQueueOptions below encodes and passes
        ' its delete flag through.
        TransferPanel.StartMove(tracks, fileset, TransferMode.Copy, AddressOf ShowForm, priority)
    End Sub

    Public Shared Sub ShowTransferQueueOptions(tracks As List(Of MediaFile), fileset As MediaNode2, delete As Boolean, priority As NavigationHandler)
        TransferPanel.StartEncode(tracks, fileset, delete, TransferMode.Copy, AddressOf ShowForm, priority, Nothing)
    End Sub

    ''' <summary>
    ''' Returns a list parallel to the tracks after alnm, holding each track that was deleted or
    ''' Nothing where deletion failed.
    ''' </summary>
    Public Shared Function DeleteFiles(ByVal tracks As List(Of MediaFile)) As List(Of MediaFile)
        Const Interval As Long = 1500L
        tracks = DragDropUtil.alnm(tracks)
        Dim result As New List(Of MediaFile)
        Dim startTicks As Long = DateTime.UtcNow.Ticks
        Dim device As SyncDevice = Nothing
        ' The batch path is used only if every track maps to the same device and each reports
        ' afps; any other case, including an empty list, leaves device Nothing.
        For i As Integer = 0 To tracks.Count - 1
            Dim itemDevice As SyncDevice = DeviceRegistry.GetItemForPath(tracks(i).Path)
            If Not itemDevice.afps Then
                device = Nothing
                Exit For
            End If
            If device Is Nothing Then
                device = itemDevice
            ElseIf itemDevice IsNot device Then
                device = Nothing
                Exit For
            End If
        Next
        If TypeOf device Is MtpDeviceSource Then
            StatusReporter.ikj(Localiser.GetTextWithEllipsis("Tfr.msg.Defil", "Deleting files"))
            For i As Integer = 0 To tracks.Count - 1
                Dim track As MediaFile = tracks(i)
                ' Every track is prioritised and announced as deleting before the single batch
                ' call.
                TrackLibrary.PrioritiseFile(track, True)
                PluginManager.DispatchCommand(FileEvent.FileDeleting, CStr(track.Path), False)
            Next
            Try
                device.__n4055d9250b86baddb5822726(tracks, False, True)
                result.AddRange(tracks)
                For i As Integer = 0 To tracks.Count - 1
                    PluginManager.DispatchCommand(FileEvent.FileDeleted, CStr(tracks(i).Path), True)
                Next
            Catch
                ' If the batch fails, no track is reported deleted, and one Nothing per track
                ' keeps the list parallel.
                For i As Integer = 0 To tracks.Count - 1
                    result.Add(Nothing)
                Next
            End Try
        Else
            For i As Integer = 0 To tracks.Count - 1
                Try
                    ' Ticks are 100 ns, so dividing by 10000 gives milliseconds; progress shows
                    ' only after 1500 ms, when item 3 of 12 shows 25 percent.
                    If (DateTime.UtcNow.Ticks - startTicks) \ 10000L > Interval Then
                        TaskbarIntegration.SetProgressValue(i * 100 \ tracks.Count)
                    End If
                    StatusReporter.ikj(Localiser.GetTextWithEllipsis("Tfr.msg.Defil", "Deleting files") & "   " & (i + 1) & "/ " & tracks.Count)
                    Dim item As MediaFile = tracks(i)
                    DragDropUtil.alou(item, False)
                    result.Add(item)
                Catch
                    result.Add(Nothing)
                End Try
            Next
        End If
        ' The taskbar reset is scheduled only when the whole run lasted past the same 1500 ms
        ' threshold.
        If (DateTime.UtcNow.Ticks - startTicks) \ 10000L > Interval Then
            TaskbarIntegration.ScheduleProgressReset(True, False)
        End If
        Return result
    End Function
End Class
