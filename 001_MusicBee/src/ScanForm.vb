' Runs the folder-scan page: a grid of folders to import, destination and import options, and
' buttons that start or cancel the scan. OKButtonClick saves the options and folder list to
' settings, fills scanFolders and hands RunScan to BackgroundRunner. RunScan calls
' ScanService.SyncFolders and copies its counts into the form's fields. ScanCompleted then reads
' those fields to build the status message, refresh views, and either close the form or show
' errors. Paths starting with "::" are never scanned directly; they are expanded through
' ShellFolders.GetFolderContents. ScanStarted is set when a scan starts and cleared by
' ScanCompleted.
Partial Friend NotInheritable Class ScanForm

#Region "Instance variables / properties"

    ''' <summary>
    ''' CancelButtonClick reads this to decide whether the taskbar progress must be reset.
    ''' </summary>
    Public ScanStarted As Boolean = False
    Private ReadOnly ownerDialog As FileScanDialog
    ''' <summary>
    ''' Holds the folders actually passed to the scan, after "::" entries are expanded. It is
    ''' Nothing until ScanControlResetItems first runs in the constructor.
    ''' </summary>
    Private scanFolders As List(Of FolderPath) = Nothing
    ''' <summary>
    ''' These counts are written by RunScan from the scan result and read by ScanCompleted. They
    ''' start at zero for each form.
    ''' </summary>
    Private not_reorganised As Integer = 0
    Private playlists_added As Integer = 0
    Private added As Integer = 0
    Private updated As Integer = 0
    Private sent_to_inbox As Integer = 0
    ''' <summary>
    ''' Filled by RunScan. ScanCompleted passes this list to DragDropUtil.alpr when it is not empty.
    ''' </summary>
    Private ReadOnly selectedFiles As List(Of MediaFile) = New List(Of MediaFile)()
    ''' <summary>
    ''' Holds per-file errors from the scan. A non-empty list makes ScanCompleted treat the run as
    ''' failed, even when RunScan returned True.
    ''' </summary>
    Private ReadOnly failed As List(Of FileOperationError) = New List(Of FileOperationError)()
    ''' <summary>
    ''' Holds the value returned by BackgroundRunner.ajwh for the scan it started.
    ''' </summary>
    Private runId As Integer = 0
    Private ReadOnly checkColumn As GridControlBase.ListColumn = New GridControlBase.ListColumn()
    Private ReadOnly pathColumn As GridControlBase.ListColumn = New GridControlBase.ListColumn()

#End Region

#Region "Constructor/ Destructor"

    Public Sub New(ByVal owner As FileScanDialog)
        Me.ownerDialog = owner
        Me.InitializeComponent()

        Me.lblStatus._themeSet.hac = BarImageRenderer.Shell.xtr.xue
        Me.checkColumn.rct(CheckBoxControl2.TextInset)
        Me.pathColumn.rcp = 515
        Me.lvFolders.qnn = New GridControlBase.ListColumn() {Me.checkColumn, Me.pathColumn}

        Localiser.ApplyTranslations("Scan", Me.Controls)
        Me.ResizeAndTheme()

        DirectCast(Me.btnBrowse, TooltipControl).Font = Fonts.SmallFont
        Me.btnFileTypes.LeftEdge = Me.chkSpecific.RightEdge
        DirectCast(Me.btnFileTypes, TooltipControl).Font = Fonts.SmallFont

        ' On every event from the grid, this counts the rows whose qxz() is true and enables OK
        ' only when that count is above zero. For example, zero of three rows leaves OK disabled.
        Me.lvFolders.qpz(New GridControlBase.amb(Sub(sender As Object, e As IndexEventArgs)
                                                      Dim checkedCount As Integer = 0
                                                      For index As Integer = 0 To Me.lvFolders.qth() - 1
                                                          If Me.lvFolders.qtg(index).qxz() Then
                                                              checkedCount += 1
                                                          End If
                                                      Next
                                                      Me.btnOK.EnabledFlag = checkedCount > 0
                                                  End Sub))

        Me.chkAdd.Text = Localiser.GetText("Sys.ctl.552ED68", "add to library")
        Me.chkInbox.Text = Localiser.GetText("Sys.ctl.6BE16EA5", "add to inbox")

        'set the default destination
        If OrganisationSettings.AddNewFilesToInbox Then
            ' The saved setting picks which destination starts selected and which takes the
            ' initial focus.
            Me.chkInbox.aoju = True
            Me.ActiveControl = Me.chkInbox
        Else
            Me.chkAdd.aoju = True
            Me.ActiveControl = Me.chkAdd
        End If

        ' Keeps only the text before the first dash, so a label "A - B" becomes "A ". Text without
        ' a dash is left as it is.
        Dim dashIndex As Integer = Me.chkAdd.Text.IndexOf("-"c)
        If dashIndex <> -1 Then
            Me.chkAdd.Text = Me.chkAdd.Text.Substring(0, dashIndex)
        End If

        'add the current folders
        Dim items As List(Of amr)
        ' With no stored folders the grid starts empty. Otherwise the stored list is de-duplicated
        ' and ordered by ScanControlGetFolders.
        If AppState.ServiceHub.hvj.Count = 0 Then
            items = New List(Of amr)()
        Else
            items = Me.ScanControlGetFolders(AppState.ServiceHub.hvj)
        End If
        Me.ScanControlResetItems(items)
        Me.lvFolders.qvd(16, Me.chkListHeader)

        'set checkboxes
        Me.chkExpandPlaylists.Checked = OrganisationSettings.ImportPlaylists
        Me.chkImportVideo.Checked = OrganisationSettings.ImportVideoFiles
        ' The file-type restriction shows as on whenever any restricted types are stored, and the
        ' types button follows that state.
        Me.chkSpecific.Checked = OrganisationSettings.RestrictedTypes.Count > 0
        Me.btnFileTypes.EnabledFlag = Me.chkSpecific.Checked
        Me.chkSymbolic.Checked = AppState.ServiceHub.wh.hwj
        Me.chkMinimise.Checked = Settings.AutoMinimiseForm

        Me.btnOK.ApplyButtonType(CType(5, ArrangeMode))
        Me.btnCancel.ApplyButtonType(CType(8, ArrangeMode))
        ' Registering these on the owning dialog makes its Escape and Enter keys trigger Cancel
        ' and OK.
        owner.CancelButton = Me.btnCancel
        owner.AcceptButton = Me.btnOK

        'add handlers
        AddHandler Me.btnBrowse.Click, New EventHandler(AddressOf Me.BtnChooseFoldersClick)
        Me.chkSpecific.AddCheckedChanged(New EventHandler(AddressOf Me.ChkSpecificCheckedChanged))
        AddHandler Me.btnFileTypes.Click, New EventHandler(AddressOf Me.BtnFileTypesClick)
        AddHandler Me.btnCancel.Click, New EventHandler(AddressOf Me.CancelButtonClick)
        AddHandler Me.btnOK.Click, New EventHandler(AddressOf Me.OKButtonClick)
    End Sub

#End Region

#Region "Implementation"

    Public Sub RefreshSelection()
        Me.chkSpecific.FocusControl()
    End Sub

    Private Sub CancelScan()
        If Me.ScanStarted Then
            Me.ScanStarted = False
            TaskbarIntegration.ScheduleProgressReset(False, False)
            BackgroundRunner.ajwj(Me.runId)
        End If
    End Sub

    Private Function ScanControlGetFolders(ByVal input As IList(Of FolderPath)) As List(Of amr)
        ' Keys are compared with PathComparer.sql, so paths that comparer treats as equal collapse
        ' into one entry, and the result follows its order. Every entry is created with True. For
        ' example, an input of A, B, A yields two entries, both flagged True.
        Dim folders As SortedList(Of FolderPath, amr) = New SortedList(Of FolderPath, amr)(PathComparer.sql)
        For Each item As FolderPath In input
            If Not folders.ContainsKey(item) Then
                folders.Add(item, New amr(item, True))
            End If
        Next

        Return New List(Of amr)(folders.Values)
    End Function

    Private Sub ScanControlResetItems(ByVal items As List(Of amr))
        ' scanFolders is rebuilt from scratch each time, so it matches the items just loaded into
        ' the grid.
        Me.scanFolders = New List(Of FolderPath)()

        'add to list
        Me.lvFolders.quo()
        ' The Finally pairs quo() with qup(), so qup() runs even if adding a row throws.
        Try
            Me.lvFolders.__nfaa4735e26e9f2f6504cc52d()
            For Each item As amr In items
                ' Only items with rcv set contribute to scanFolders, but every item still gets a
                ' grid row below.
                If item.rcv Then
                    If Not item.rcu.Path.StartsWith("::") Then
                        Me.scanFolders.Add(item.rcu)
                    Else
                        ' A Nothing result adds no folders for that entry, but its row is still
                        ' shown.
                        Dim folders As List(Of FolderPath) = ShellFolders.GetFolderContents(item.rcu)
                        If folders IsNot Nothing Then
                            Me.scanFolders.AddRange(folders)
                        End If
                    End If
                End If

                Me.lvFolders.qur(New LabelSet(New String() {"", item.rcu.ToString()}, item.rcu, item.rcv))
            Next
        Finally
            Me.lvFolders.qup()
        End Try

        ' OK is enabled from the row count alone, not from how many rows have qxz() true.
        Me.btnOK.EnabledFlag = Me.lvFolders.qth() > 0
    End Sub

    Private Sub ScanControlCheckedItemsChanged(ByVal sender As Object, ByVal e As IndexEventArgs)
        Dim checkedCount As Integer = 0
        For index As Integer = 0 To Me.lvFolders.qth() - 1
            If Me.lvFolders.qtg(index).qxz() Then
                checkedCount += 1
            End If
        Next

        Me.btnOK.EnabledFlag = checkedCount > 0
    End Sub

    Private Sub BtnChooseFoldersClick(ByVal sender As Object, ByVal e As EventArgs)
        Me.ScanControlResetAddFolderDisplay(Localiser.GetText("Scan.msg.ChFo", "Choose Folders..."))
    End Sub

    Private Function ScanControlResetAddFolderDisplay(ByVal title As String) As Boolean
        ' The share form opens 20 pixels right of and below the owner dialog's corner.
        Dim shareForm As NetworkShareForm = New NetworkShareForm(Me.ownerDialog, New Point(Me.ownerDialog.Left + 20, Me.ownerDialog.Top + 20), title, Localiser.GetText("Scan.msg.Sfcmtattl", "Select folders containing music to add to the library"))
        Try
            Dim list As SortedItemList = New SortedItemList()
            For index As Integer = 0 To Me.lvFolders.qth() - 1
                Dim row As GridControlBase.GridRow = Me.lvFolders.qtg(index)
                ' Only rows with qxz() true are passed to the share form as its starting
                ' selection.
                If row.qxz() Then
                    list.InsertSorted(DirectCast(row.qyc(), FolderPath))
                End If
            Next

            shareForm.LoadShares(list, CType(3, DialogMode))
            ' Any result other than OK leaves the grid and scanFolders unchanged, and the Finally
            ' still disposes the form.
            If shareForm.ShowDialog() <> DialogResult.OK Then
                Return False
            End If

            ' The returned list replaces the grid. Because ScanControlGetFolders marks every entry
            ' True, every row comes back with that flag.
            Me.ScanControlResetItems(Me.ScanControlGetFolders(list.AsList()))

            Return True
        Finally
            shareForm.Dispose()
        End Try
    End Function

    Private Sub ChkSpecificCheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        Me.btnFileTypes.EnabledFlag = Me.chkSpecific.Checked
        ' Checking the box opens the types form at once. Unchecking it only disables the types
        ' button.
        If Me.chkSpecific.Checked Then
            Me.ShowFileTypes()
        End If
    End Sub

    Private Sub BtnFileTypesClick(ByVal sender As Object, ByVal e As EventArgs)
        Me.ShowFileTypes()
    End Sub

    Private Sub ShowFileTypes()
        Dim typesForm As ol = New ol(New Point(Me.ownerDialog.Left + Me.btnFileTypes.RightEdge + 10, Me.ownerDialog.Top + Me.btnFileTypes.TopEdge - 50))
        Try
            typesForm.admb(Me)
            ' Re-syncs the box with the stored types, so closing the form with no types left turns
            ' the restriction off.
            Me.chkSpecific.Checked = OrganisationSettings.RestrictedTypes.Count > 0
        Finally
            typesForm.Dispose()
        End Try
    End Sub

    Private Sub CancelButtonClick(ByVal sender As Object, ByVal e As EventArgs)
        ' The dialog closes through RaiseDialogResult in both cases. Only a running scan also
        ' schedules the taskbar reset.
        If Me.ScanStarted Then
            TaskbarIntegration.ScheduleProgressReset(False, True)
        End If

        Me.RaiseDialogResult(DialogResult.Cancel)
    End Sub

    Private Sub OKButtonClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim musicFolder As FolderPath = AppState.hse(CType(1, MediaKind))
        ' Adding to the library while AppState.hrd is set requires the root music folder to exist.
        ' If it is gone, the method stops before any setting is saved or the scan starts.
        If Me.chkAdd.aoju AndAlso AppState.hrd AndAlso Not FileServices.FileServices.FileSearch.yqw(musicFolder) Then
            MessageDialog.ShowError(String.Format(Localiser.GetText("Main.msg.Trmfnleant", "The root music folder ""{0}"" no longer exists and needs to be updated in the Library preferences"), musicFolder.ToString()))
            Return
        End If

        OrganisationSettings.AddNewFilesToInbox = Me.chkInbox.aoju
        OrganisationSettings.ImportPlaylists = Me.chkExpandPlaylists.Checked
        OrganisationSettings.ImportVideoFiles = Me.chkImportVideo.Checked
        AppState.ServiceHub.wh.hwj = Me.chkSymbolic.Checked
        ' Turning the restriction off clears the stored types, so RunScan then passes an empty
        ' type list.
        If Not Me.chkSpecific.Checked Then
            OrganisationSettings.RestrictedTypes.Clear()
        End If

        ' Replaces the list built by ScanControlResetItems with the checked rows, expanding "::"
        ' entries through ShellFolders.GetFolderContents; the saved list keeps the rows as shown.
        Me.scanFolders.Clear()
        Dim checkedFolders As List(Of FolderPath) = New List(Of FolderPath)()
        For index As Integer = 0 To Me.lvFolders.qth() - 1
            Dim row As GridControlBase.GridRow = Me.lvFolders.qtg(index)
            If row.qxz() Then
                Dim folder As FolderPath = DirectCast(row.qyc(), FolderPath)
                checkedFolders.Add(folder)
                If Not folder.Path.StartsWith("::") Then
                    Me.scanFolders.Add(folder)
                Else
                    Dim folders As List(Of FolderPath) = ShellFolders.GetFolderContents(folder)
                    If folders IsNot Nothing Then
                        Me.scanFolders.AddRange(folders)
                    End If
                End If
            End If
        Next
        ' The stored folder list keeps "::" entries unexpanded, so the next opening shows the same
        ' rows.
        AppState.ServiceHub.hvj = checkedFolders
        Settings.AutoMinimiseForm = Me.chkMinimise.Checked

        ' From here the form is locked: inputs are disabled and Cancel is relabelled until
        ' ScanCompleted runs.
        Me.Cursor = Cursors.WaitCursor
        Me.ScanStarted = True
        Me.btnBrowse.EnabledFlag = False
        Me.chkExpandPlaylists.EnabledFlag = False
        Me.chkSymbolic.EnabledFlag = False
        Me.chkInbox.EnabledFlag = False
        Me.chkAdd.EnabledFlag = False
        Me.btnOK.SetEnabled(False)
        Me.lblStatus.Text = ""
        Me.lblStatus.SetEnabled(True)
        Me.chkMinimise.SetEnabled(False)
        Me.ownerDialog.aokw = True
        DirectCast(Me.btnCancel, TooltipControl).Cursor = Cursors.Default
        Me.btnCancel.Text = Localiser.agbs
        ' When minimising, the owner dialog is hidden and the active form is brought forward.
        ' ScanCompleted makes the dialog visible again only when the scan fails.
        If Me.chkMinimise.Checked Then
            Me.ownerDialog.Visible = False
            Program.GetActiveForm().Activate()
        End If

        ' BackgroundRunner runs RunScan and passes its Boolean result on to ScanCompleted.
        Me.runId = BackgroundRunner.ajwh(New FilterHandler(AddressOf Me.RunScan), Nothing, New BoolChangedHandler(AddressOf Me.ScanCompleted), Nothing, Nothing, False, Me.ownerDialog, Nothing)
    End Sub

    Private Function RunScan(ByVal state As Object) As Boolean
        BackgroundRunner.ajwm(Localiser.GetText("Scan.msg.Imfi", "Importing files"))
        Dim result As Boolean
        Try
            TaskbarIntegration.SetProgressValue(0)
            ' Destination kind 2 is used when new files go to the inbox, and 1 otherwise. Progress
            ' for each file comes back through ReportProgress.
            Dim selection As TrackSelection2 = ScanService.SyncFolders(Me.scanFolders.ToArray(), Nothing, OrganisationSettings.RestrictedTypes.ToArray(), OrganisationSettings.ImportVideoFiles, OrganisationSettings.ImportPlaylists, False, CType(If(OrganisationSettings.AddNewFilesToInbox, 2, 1), DestinationKind), False, AppState.ServiceHub.wh.hwj, CType(3, ScanReason), New ImportProgressCallback(AddressOf Me.ReportProgress))
            Me.playlists_added = selection.ahun
            Me.added = selection.IndexOne
            ' The updated count adds two fields of the result together; for example, 4 and 1 give
            ' 5.
            Me.updated = selection.IndexTwo + selection.ahul
            Me.failed.AddRange(selection.Entries)
            Me.sent_to_inbox = selection.IndexFour
            Me.not_reorganised = selection.IndexSeven
            Me.selectedFiles.AddRange(selection.SelectedTracks)
            If Me.added = 0 AndAlso Me.playlists_added = 0 AndAlso Me.updated = 0 Then
                ' The label is written through Program.InvokeOnUi because this method is the job
                ' handed to BackgroundRunner.
                Program.InvokeOnUi(New MethodInvoker(Sub()
                                                         Me.lblStatus.Text = Localiser.GetText("Scan.msg.Nnff", "No new files found...")
                                                     End Sub))
            End If
            result = True
        Catch ex As Threading.ThreadAbortException
        Catch ex As Exception
            ' Other errors are logged and the method returns False, which ScanCompleted treats as
            ' a failed scan.
            ErrorLog.WriteExceptionToLog(ex)
            result = False
        End Try
        Return result
    End Function

    Private Sub ScanCompleted(ByVal sender As Object, ByVal success As Boolean)
        Me.ScanStarted = False
        ' The first argument is true only for a clean run, meaning success with no per-file
        ' failures.
        TaskbarIntegration.ScheduleProgressReset(success AndAlso Me.failed.Count = 0, True)
        If Me.selectedFiles.Count > 0 Then
            DragDropUtil.alpr(Me.selectedFiles, "")
        End If

        Dim message As String
        If Me.added = 0 Then
            message = Localiser.GetText("Scan.msg.Frac-nnff", "File rescan/ add completed - no new files found")
        Else
            ' The added figure excludes files sent to the inbox. For example, 10 added with 3 sent
            ' to the inbox reports 7 added, followed by ", 3 sent to Inbox".
            message = String.Format(Localiser.GetText("Scan.msg.Frac-a", "File rescan/ add completed - {0} added"), TextUtilities.FormatCount(CType(3, CountKind), Me.added - Me.sent_to_inbox))
            If Me.sent_to_inbox > 0 Then
                message &= String.Format(Localiser.GetText("Scan.msg.,0ndp", ", {0} sent to Inbox"), Me.sent_to_inbox)
            End If
        End If

        If Me.playlists_added > 0 Then
            message = message & ", " & If(Me.playlists_added = 1, "1 playlist added", CStr(Me.playlists_added) & " playlists added")
        End If
        message &= If(Me.updated = 0, "", ", " & String.Format(Localiser.GetText("Main.msg.0up", "{0} updated"), Me.updated))

        ' Files not reorganised are both appended to the message and shown in a warning that the
        ' user can turn off through Settings.Confirmations.PromptWarnMissingTags.
        If Me.not_reorganised > 0 Then
            message = message & "  -  " & String.Format(Localiser.GetText("Main.msg.0norgdmta", "{0} not reorganised due to missing tags."), TextUtilities.FormatCount(CType(0, CountKind), Me.not_reorganised))
            MessageDialog.ShowConfirmationWithOption(MessageBoxIcon.Exclamation, String.Format(Localiser.GetText("Main.msg.0norgdmta", "{0} not reorganised due to missing tags."), TextUtilities.FormatCount(CType(0, CountKind), Me.not_reorganised)) & Environment.NewLine & Localiser.GetText("Main.msg.fiarlateoel", "[filenames are listed at the end of the error log: Help/ Support/ View Error Log]"), MessageBoxButtons.OK, DialogResult.OK, Localiser.GetText("Main.msg.dnshmeaga", "do not show this message again"), Settings.Confirmations.PromptWarnMissingTags)
        End If

        If Me.added > 0 OrElse Me.updated > 0 Then
            ' The view key is chosen by the inbox setting: kind 7 when new files go to the inbox,
            ' and 1 otherwise.
            StatusReporter.ioi(New ViewKey(CType(If(Not OrganisationSettings.AddNewFilesToInbox, 1, 7), PlaylistKind)))
        End If
        If Me.playlists_added > 0 Then
            StatusReporter.iod()
        End If

        ' A clean run posts the summary and closes with OK. Any other outcome keeps the form open
        ' and shows the error details.
        If success AndAlso Me.failed.Count = 0 Then
            StatusReporter.ikj(message)
            Me.RaiseDialogResult(DialogResult.OK)
            Return
        End If

        ' This is skipped when the owner dialog is already disposed or being disposed, for example
        ' if it was closed during the scan.
        If Not Me.ownerDialog.IsDisposed AndAlso Not Me.ownerDialog.Disposing Then
            StatusReporter.ikj(Localiser.GetText("Scan.msg.Fiscfa", "File scan failed"))
            Me.ownerDialog.aokw = False
            Me.ownerDialog.Visible = True
            Me.lblStatus.Text = message
            Me.btnCancel.Text = Localiser.agbr
            Me.Cursor = Cursors.Default
            ' Each failure is written to the error log before the message box, whose "not
            ' imported" count equals the number of these entries.
            For index As Integer = 0 To Me.failed.Count - 1
                ErrorLog.LogWithTimestamp(Me.failed(index).ToString())
            Next
            MessageDialog.ShowError(Localiser.GetText("Scan.msg.Eodtfs-pst", "File scan did not complete - details are in the error log (Help/ Support/ View Error Log)") & Environment.NewLine & Environment.NewLine & TextUtilities.FormatCount(CType(0, CountKind), Me.failed.Count) & " not imported.")
        End If
    End Sub

    Private Sub ReportProgress(ByVal file As FilePath2, ByVal index As Integer, ByVal total As Integer, ByVal updatedCount As Integer)
        ' Progress is reported only for indexes 1, 6, 11 and so on, that is, for every fifth file.
        If index Mod 5 = 1 Then
            Dim progressText As String
            If updatedCount = 0 Then
                progressText = String.Format(Localiser.agce, index.ToString("#,##0"), total.ToString("#,##0"))
            Else
                ' When files have been updated, the formatted updated count is appended after the
                ' position text.
                progressText = String.Format(Localiser.agce, index.ToString("#,##0"), total.ToString("#,##0")) & "/  " & TextUtilities.FormatCount(CType(3, CountKind), updatedCount)
            End If
            BackgroundRunner.ajwn(progressText)
            ' Taskbar progress tops out at 90 when files go to the library with AppState.hrd set,
            ' and at 100 otherwise. For example, index 101 of 200 gives 100 * 90 \ 200 = 45.
            TaskbarIntegration.SetProgressValue((index - 1) * If(Not OrganisationSettings.AddNewFilesToInbox AndAlso AppState.hrd, 90, 100) \ total)
        End If
    End Sub

#End Region

End Class
