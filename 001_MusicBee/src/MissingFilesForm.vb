''' <summary>
''' Finds tracks whose files are gone by listing each parent folder on a background thread, then
''' sets each library track's load state to match. It opens this dialog with the missing paths, or a
''' message when there are none. After OK, it queues a background task that merges the chosen
''' replacement paths into the library. The shared scanning flag means only one scan runs at a time,
''' and all UI work is marshalled through Program.InvokeOnUi.
''' </summary>
Friend NotInheritable Class MissingFilesForm
    Inherits FormBase
    Private ReadOnly focusFilter As WebBrowserFocusFilter
    Private Shared scanThread As Threading.Thread
    ''' <summary>
    ''' Set by StartScan and cleared when the scan thread ends, so calls made during a scan are
    ''' ignored.
    ''' </summary>
    Private Shared scanning As Boolean = False

    Public Shared Sub StartScan(view As ViewKey, tracks As List(Of MediaFile))
        If Not scanning Then
            scanning = True
            ' A background thread does not keep the process alive; the view and tracks are packed
            ' in this order and unpacked by index in ScanForMissingFiles.
            scanThread = New Threading.Thread(New Threading.ParameterizedThreadStart(AddressOf ScanForMissingFiles)) With {.IsBackground = True}
            scanThread.Start(New Object() {view, tracks})
        End If
    End Sub

    Private Shared Sub ScanForMissingFiles(parameter As Object)
        Dim pi As Integer
        Dim missingFiles As List(Of FilePath2)
        Dim source As ViewKey
        Dim filesToOpen As List(Of MediaFile)
        Dim pfi As FilePath2
        Dim t As MediaFile = Nothing

        Try
            Dim progress As Integer
            Dim args As Object() = DirectCast(parameter, Object())
            source = DirectCast(args(0), ViewKey)
            filesToOpen = DragDropUtil.DistinctFiles(DirectCast(args(1), List(Of MediaFile)))

            Dim foundFiles As New HashSet(Of FilePath2)(PathComparer2.Instance)
            Dim lastProgress As Integer
            Dim folder As FolderPath
            ' Each folder is listed only once, and foundFiles gathers its top-level files, so a
            ' path counts as present when it appears in its own folder's listing.
            Dim visitedParentFolders As New HashSet(Of FolderPath)(PathComparer.Instance)

            lastProgress = -1
            missingFiles = New List(Of FilePath2)

            For pi = 0 To filesToOpen.Count - 1
                ' Progress is computed every third file. For example, pi 30 of 100 files with 5
                ' missing gives 30 / 105 * 100 = 28.57, which CInt rounds to 29.
                If pi Mod 3 = 0 Then
                    progress = CInt(pi / (filesToOpen.Count + missingFiles.Count) * 100)
                    ' The taskbar is updated only when the rounded percentage changes.
                    If progress <> lastProgress Then
                        lastProgress = progress
                        TaskbarIntegration.SetProgressValue(progress)
                    End If
                    StatusReporter.SetStatus(String.Format(Localiser.OpeningFiles, pi + 1, filesToOpen.Count))
                End If

                pfi = filesToOpen(pi).Path

                ' Paths that are not rooted are skipped, so they are never reported or changed.
                If pfi.IsRooted() Then
                    folder = pfi.GetDirectory()

                    If visitedParentFolders.Add(folder) Then
                        For Each item As FilePath2 In FileServices.FileServices.FileSearch.GetFiles(folder, "*.*", FileServices.SearchOption.TopDirectoryOnly, False)
                            foundFiles.Add(item)
                        Next
                    End If

                    If Not foundFiles.Contains(pfi) Then
                        missingFiles.Add(pfi)

                        ' Only an Opened track is demoted to NotFound; a track that is found again
                        ' but marked missing is restored to Opened.
                        If TrackLibrary.TryGetTrack(pfi, t) AndAlso t.LoadState = LoadState.Opened Then
                            t.SetLoadState(LoadState.NotFound)
                        End If
                    ElseIf TrackLibrary.TryGetTrack(pfi, t) AndAlso t.IsMissing() Then
                        t.SetLoadState(LoadState.Opened)
                    End If
                End If
            Next

            ' missingFiles is complete before this closure runs on the UI thread.
            Program.InvokeOnUi(New MethodInvoker(
                Sub()
                    StatusReporter.SetStatus("")
                    TaskbarIntegration.ScheduleProgressReset(True, False)
                    scanning = False

                    If missingFiles.Count = 0 Then
                        MessageDialog.ShowInformation(Localiser.GetText("Floc.msg.NoMissFil", "No missing files detected"))
                    Else
                        Using form As New MissingFilesForm
                            form.SetData(source, missingFiles)

                            ' The original and replacement lists are packed in the order
                            ' UpdateLocations reads them.
                            If form.ShowDialog(Program.GetActiveForm()) = DialogResult.OK Then
                                BackgroundRunner.QueueTask(New FilterHandler(AddressOf UpdateLocations), New Object() {form.table.OriginalFiles, form.table.ReplacementFiles}, Nothing, Nothing, Nothing, False, Nothing, Nothing)
                            End If
                            StatusReporter.ClearMessages()
                        End Using
                    End If
                End Sub))
        Catch ex As Exception
            StatusReporter.SetStatus(ex.Message)
            TaskbarIntegration.ScheduleProgressReset(False, True)
        Finally
            scanning = False
        End Try
    End Sub

    ''' <summary>
    ''' Runs as a queued background task. It rescans the original paths, merges the results with the
    ''' replacement paths and refreshes the tracks on the UI thread. Any exception makes it return
    ''' False.
    ''' </summary>
    Private Shared Function UpdateLocations(parameter As Object) As Boolean
        Dim args As Object() = DirectCast(parameter, Object())
        Dim result As Boolean
        Dim originalFiles As List(Of FilePath2) = DirectCast(args(0), List(Of FilePath2))
        Dim replacementFiles As List(Of FilePath2) = DirectCast(args(1), List(Of FilePath2))
        BackgroundRunner.ReportStatus(Localiser.GetText("Floc.msg.Upmifili", "Updating the missing file locations..."))
        Try
            Dim locations As List(Of MediaFile) = ScanService.ScanFiles(originalFiles, False, Nothing).Files
            TrackLibrary.MergeTracks(locations, replacementFiles)
            Program.InvokeOnUi(New MethodInvoker(Sub() Program.UpdateTracks(locations, MusicBee.Media.TagCode.None, False)))
            ' The updated count reported is the number of replacement paths.
            BackgroundRunner.ReportStatus(TextUtilities.FilesUpdatedMessage(replacementFiles.Count, 0))
            result = True
        Catch ex As Exception
            result = False
        End Try
        Return result
    End Function

    Private Sub SetData(source As ViewKey, missingFiles As List(Of FilePath2))
        Me.table.SetDataSource(source, missingFiles)
    End Sub

    Private Sub CloseWithResult(result As DialogResult)
        ' DialogResult is set before Close so that ShowDialog returns this value.
        DialogResult = result
        Close()
    End Sub

    Protected Overrides Sub OnLocationChanged(e As EventArgs)
        MyBase.OnLocationChanged(e)
        ' Skipped before the handle exists and while minimized, so the stored bounds keep the last
        ' position that was not minimized.
        If Me.IsHandleCreated AndAlso Me.WindowState <> FormWindowState.Minimized Then
            DialogStateStore.SetState(Of Rectangle)("Floc.Bounds", GetRestoreBounds())
        End If
    End Sub
End Class
