' Lets the user pick library sources (checked folders, a Windows Media Player library and an
' iTunes XML library), then imports them on a background thread. The checkbox handlers keep the
' import flags and the Import button's enabled state up to date. The click handler builds the
' folder list, starts the thread and disables the inputs. The thread imports iTunes first, then
' WMP, then folders, and gathers every failure in importErrors. It then marshals CompleteImport
' onto the UI thread with the number of tracks added. ConfirmStopScan lets a closing owner abort a
' running scan.
Imports System.Threading

Partial Friend NotInheritable Class LibraryImportForm
    Inherits ThemedUserControl

    ''' <summary>
    ''' The owner form; CompleteImport clears its CancelButton once the import ends.
    ''' </summary>
    Private ReadOnly ownerForm As FormBase
    Private ReadOnly checkColumn As GridControlBase.ListColumn
    Private ReadOnly folderColumn As GridControlBase.ListColumn
    ''' <summary>
    ''' Built on the UI thread before the scan thread starts, and read only by that thread
    ''' afterwards.
    ''' </summary>
    Private scanFolders As List(Of FolderPath)
    Private importFolders As Boolean
    Private importWmp As Boolean
    Private importITunes As Boolean
    ''' <summary>
    ''' Filled by the scan thread and read by CompleteImport once the thread has reported back.
    ''' </summary>
    Private ReadOnly importErrors As List(Of FileOperationError)
    ''' <summary>
    ''' Stays Nothing until the first import click. After that it is set, so ImportButton_Click
    ''' never starts a second scan.
    ''' </summary>
    Private scanThread As Thread
    Private iTunesLibraryPath As FilePath2

    ''' <summary>
    ''' Lets CompleteImport be marshalled to the UI thread with the count of tracks added.
    ''' </summary>
    Private Delegate Sub ScanCompletedHandler(ByVal addedCount As Integer)

    ''' <summary>
    ''' Intended for the owner's FormClosing. While the scan thread is alive it asks whether to
    ''' stop, with No as the default. No cancels the close. Yes aborts the thread, which then skips
    ''' CompleteImport, and lets the close go on.
    ''' </summary>
    Public Sub ConfirmStopScan(ByVal e As FormClosingEventArgs)
        If scanThread IsNot Nothing AndAlso scanThread.IsAlive Then
            If MessageDialog.ShowConfirmation(MessageBoxIcon.Exclamation, Localiser.GetText("Welc.msg.Fasbs-dywt", "Files are still being scanned - do you want to stop the import process?"), MessageBoxButtons.YesNo, DialogResult.No) <> DialogResult.Yes Then
                e.Cancel = True
                Return
            End If
            scanThread.Abort()
        End If
    End Sub

    Private Sub FoldersCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        importFolders = foldersCheckBox.Checked
        ' Choosing folders and monitoring them only apply when folder import is ticked.
        chooseFoldersButton.EnabledFlag = importFolders
        monitorFoldersCheckBox.EnabledFlag = importFolders
        UpdateImportButton()
    End Sub

    ''' <summary>
    ''' Clicking Choose Folders also ticks folder import. The folders already checked in the grid
    ''' are passed to the share dialog in sorted order. After OK, the list as the dialog left it is
    ''' reloaded with every row checked, and unchecked rows are dropped. Cancel leaves the grid as
    ''' it was.
    ''' </summary>
    Private Sub ChooseFoldersButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        foldersCheckBox.Checked = True
        Using shareForm As New NetworkShareForm(ownerForm, New Point(Me.Left + 10, Me.Top + 20), Localiser.GetText("Welc.msg.ChFo", "Choose Folders..."), Localiser.GetText("Welc.msg.Sfcmtattl", "Select folders containing music to add to the library"))
            Dim selectedFolders As New SortedItemList()
            For index As Integer = 0 To folderGrid.RowCount() - 1
                Dim row As GridControlBase.GridRow = folderGrid.GetRow(index)
                If row.IsChecked() Then
                    selectedFolders.InsertSorted(CType(row.GetValue(), FolderPath))
                End If
            Next
            shareForm.LoadShares(selectedFolders, DialogMode.Folders)
            If shareForm.ShowDialog() = DialogResult.OK Then
                LoadFolders(ToFolderEntries(selectedFolders.AsList()))
            End If
        End Using
    End Sub

    Private Function ToFolderEntries(ByVal folders As List(Of FolderPath)) As List(Of FolderEntry)
        Dim entries As New List(Of FolderEntry)
        For Each folder As FolderPath In folders
            entries.Add(New FolderEntry(folder, True))
        Next
        Return entries
    End Function

    ''' <summary>
    ''' The grid is cleared and refilled between BeginUpdate and EndUpdate. The first label of each
    ''' row is blank and the second shows the path, with the FolderPath as the row value.
    ''' </summary>
    Private Sub LoadFolders(ByVal entries As List(Of FolderEntry))
        folderGrid.BeginUpdate()
        folderGrid.ClearRows()
        For Each entry As FolderEntry In entries
            folderGrid.AddRow(New LabelSet(New String() {"", entry.Folder.ToString()}, entry.Folder, entry.IsChecked))
        Next
        folderGrid.EndUpdate()
        UpdateImportButton()
    End Sub

    Private Sub FolderGrid_RowChecked(ByVal sender As Object, ByVal e As IndexEventArgs)
        UpdateImportButton()
    End Sub

    Private Sub WmpCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        importWmp = wmpCheckBox.Checked
        UpdateImportButton()
    End Sub

    ''' <summary>
    ''' If iTunes is ticked but no library file exists yet, the user is asked to browse for one. The
    ''' box is unticked again if a file still cannot be found, so importITunes only ends up True
    ''' with an existing file.
    ''' </summary>
    Private Sub ITunesCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        iTunesPathTextBox.EnabledFlag = iTunesCheckBox.Checked
        If iTunesCheckBox.Checked AndAlso Not FileServices.FileServices.FileService.FileExists(iTunesLibraryPath) Then
            BrowseITunesLibrary(sender, e)
            If Not FileServices.FileServices.FileService.FileExists(iTunesLibraryPath) Then
                iTunesCheckBox.Checked = False
            End If
        End If
        importITunes = iTunesCheckBox.Checked
        UpdateImportButton()
    End Sub

    ''' <summary>
    ''' The dialog starts in My Music with "iTunes Music Library.xml" filled in. Cancelling ticks
    ''' folder import and leaves iTunesLibraryPath unchanged.
    ''' </summary>
    Private Sub BrowseITunesLibrary(ByVal sender As Object, ByVal e As EventArgs)
        Using openDialog As New OpenFileDialog()
            openDialog.DefaultExt = ".xml"
            openDialog.InitialDirectory = FolderPath.GetSpecialFolderPath(Environment.SpecialFolder.MyMusic)
            openDialog.FileName = CStr(TempFiles.ResolveFile(CType(openDialog.InitialDirectory, FolderPath), "iTunes Music Library.xml"))
            openDialog.Filter = "iTunes XML file|iTunes Music Library.xml|XML files (*.xml)|*.xml"
            openDialog.FilterIndex = 0
            openDialog.Title = Localiser.GetText("Welc.msg.LoiTLi", "Locate iTunes Library")
            openDialog.ValidateNames = True
            openDialog.CheckFileExists = True
            If openDialog.ShowDialog(Me) <> DialogResult.OK Then
                foldersCheckBox.Checked = True
                Return
            End If
            iTunesLibraryPath = CType(openDialog.FileName, FilePath2)
        End Using
    End Sub

    ''' <summary>
    ''' With folder import ticked, the button is enabled only when at least one row is checked:
    ''' three rows with none checked gives disabled, and one checked gives enabled. With folder
    ''' import unticked, the button is always enabled.
    ''' </summary>
    Private Sub UpdateImportButton()
        If foldersCheckBox.Checked Then
            Dim checkedCount As Integer = 0
            For index As Integer = 0 To folderGrid.RowCount() - 1
                If folderGrid.IsRowChecked(index) Then
                    checkedCount += 1
                End If
            Next
            importButton.EnabledFlag = checkedCount > 0
            Return
        End If
        importButton.EnabledFlag = True
    End Sub

    Private Sub ImportButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Skipping the import calls CompleteImport(-1) with no scan. Since -1 is not 0, having no
        ' errors and an empty queue still leads to the play-first-track branch.
        If skipImportCheckBox.Checked Then
            CompleteImport(-1)
            Return
        End If
        If scanThread Is Nothing Then
            Me.Cursor = Cursors.WaitCursor
            Dim index As Integer
            Dim folder As FolderPath
            Dim virtualFolderItems As List(Of FolderPath)
            ' The button moves up and becomes a Stop button. The source inputs are disabled so the
            ' flags the thread reads cannot change during the scan.
            importButton.TopEdge -= DisplayScale.ScaleTable(30)
            importButton.ApplyButtonType(ArrangeMode.Stop)
            importButton.Text = Localiser.GetText("Main.btn.Stop", "Stop")
            DirectCast(importButton, TooltipControl).Cursor = Cursors.Default
            foldersCheckBox.EnabledFlag = False
            monitorFoldersCheckBox.EnabledFlag = False
            chooseFoldersButton.EnabledFlag = False
            skipImportCheckBox.EnabledFlag = False
            wmpCheckBox.EnabledFlag = False
            iTunesCheckBox.EnabledFlag = False
            If iTunesCheckBox.Checked Then
                AlbumGroupingSettings.UseITunesGrouping = True
            End If
            If wmpCheckBox.Checked Then
                TagSettings.ArtworkSettings.AddFolderJpgFilter()
            End If
            statusLabel.ItemWidth = Me.Width - DisplayScale.ScaleTable(8)
            statusLabel.Text = ""
            statusLabel.SetEnabled(True)
            scanFolders = New List(Of FolderPath)
            If importFolders Then
                AppState.ServiceHub.ImportFolders = New List(Of FolderPath)
                For index = 0 To folderGrid.RowCount() - 1
                    Dim row As GridControlBase.GridRow = folderGrid.GetRow(index)
                    If row.IsChecked() Then
                        folder = CType(row.GetValue(), FolderPath)
                        ' A path starting with "::" is a shell virtual folder. It is expanded into
                        ' the folders it contains, and a Nothing result adds none. The folder as
                        ' chosen is still recorded in ImportFolders either way.
                        If Not folder.Path.StartsWith("::") Then
                            scanFolders.Add(folder)
                        Else
                            virtualFolderItems = ShellFolders.GetFolderContents(folder)
                            If virtualFolderItems IsNot Nothing Then
                                scanFolders.AddRange(virtualFolderItems)
                            End If
                        End If
                        AppState.ServiceHub.ImportFolders.Add(folder)
                    End If
                Next
                If monitorFoldersCheckBox.Checked Then
                    AppState.ServiceHub.FolderMonitor.Enabled = True
                    ' The monitor gets its own copy of the import folder list.
                    AppState.ServiceHub.FolderMonitor.Folders = New List(Of FolderPath)(AppState.ServiceHub.ImportFolders)
                End If
            End If
            ' The library is counted before and after the sources are imported, and the difference
            ' is passed on as the added count. For example, 1200 tracks before and 1350 after
            ' report 150. IsBackground keeps the thread from holding the process open.
            scanThread = New Thread(New ThreadStart(Sub()
                                                         TaskbarIntegration.SetProgressValue(0)
                                                         Dim startCount As Integer = TrackLibrary.CountUnsorted()
                                                         Try
                                                             If importITunes Then
                                                                 Dim iTunesResult As TrackSelection2 = AppState.LibraryImporter.ImportITunesLibrary(iTunesLibraryPath, False, False, True, New ImportProgressCallback(AddressOf ReportImportProgress))
                                                                 importErrors.AddRange(iTunesResult.Entries)
                                                             End If
                                                             If importWmp Then
                                                                 Dim wmpResult As TrackSelection2 = AppState.LibraryImporter.ImportWmpLibrary(False, False, True, New ImportProgressCallback(AddressOf ReportImportProgress))
                                                                 importErrors.AddRange(wmpResult.Entries)
                                                             End If
                                                             If scanFolders.Count > 0 Then
                                                                 Dim scanResult As TrackSelection2 = ScanService.SyncFolders(scanFolders.ToArray(), Nothing, Nothing, False, True, False, DestinationKind.Library, False, False, ScanReason.Import, New ImportProgressCallback(AddressOf ReportImportProgress))
                                                                 importErrors.AddRange(scanResult.Entries)
                                                             End If
                                                             ' CompleteImport touches controls, so it runs on the
                                                             ' UI thread through InvokeOnUi.
                                                             Program.InvokeOnUi(New ScanCompletedHandler(AddressOf CompleteImport), New Object() {TrackLibrary.CountUnsorted() - startCount})
                                                         Catch ex As ThreadAbortException
                                                             ' Stopped from ConfirmStopScan; the abort is raised again after this block.
                                                         Catch ex As Exception
                                                             ' Any other exception is logged, and the import
                                                             ' still completes with whatever count was reached.
                                                             ErrorLog.WriteExceptionToLog(ex)
                                                             Program.InvokeOnUi(New ScanCompletedHandler(AddressOf CompleteImport), New Object() {TrackLibrary.CountUnsorted() - startCount})
                                                         End Try
                                                     End Sub)) With {.IsBackground = True}
            scanThread.Start()
        End If
    End Sub

    ''' <summary>
    ''' Each import error is written to the error log, and the user sees how many files were not
    ''' imported. With no errors, an added count of 0 gives a "no new files" notice. Otherwise, if
    ''' nothing is queued, the first music track is queued and played. Every branch ends by raising
    ''' DialogResult.OK.
    ''' </summary>
    Private Sub CompleteImport(ByVal addedCount As Integer)
        ownerForm.CancelButton = Nothing
        Me.Cursor = Cursors.Default
        TaskbarIntegration.ScheduleProgressReset(importErrors.Count = 0, True)
        If importErrors.Count > 0 Then
            For index As Integer = 0 To importErrors.Count - 1
                ErrorLog.LogWithTimestamp(importErrors(index).ToString())
            Next
            MessageDialog.ShowError(Localiser.GetText("Scan.msg.Eodtfs-pst", "Errors occurred during the file import - details are in the error log (Help/ Support/ View Error Log)") & Environment.NewLine & Environment.NewLine & TextUtilities.FormatCount(CountKind.File, importErrors.Count) & " not imported.")
        ElseIf addedCount = 0 Then
            MessageDialog.ShowInformation(Localiser.GetText("Welc.msg.Nnfwf", "No new files were added."))
        ElseIf NowPlayingQueue.GetQueueCount() = 0 Then
            Try
                Dim track As MediaFile = TrackLibrary.FirstMusicTrack()
                If track IsNot Nothing Then
                    NowPlayingQueue.ReplaceQueueAt(New MediaFile() {track}, 0)
                    PlaybackService.LoadTrack(track, PlaybackTime.Start)
                    NowPlayingQueue.StartPlayback()
                End If
            Catch ex As Exception
            End Try
        End If
        RaiseDialogResult(DialogResult.OK)
    End Sub
End Class
