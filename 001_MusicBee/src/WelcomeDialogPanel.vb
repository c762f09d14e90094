' Runs the first-start library import. It offers music folders to scan plus Windows Media and
' iTunes library imports, and the action button hands the chosen work to a background thread. That
' thread runs each import, assesses the ticked folders, then calls ExecuteImport and
' ImportComplete through MusicBeeApplication.Invoke. Progress arrives through library events that
' draw straight onto processingMessage, and assessment failures collect in errorList until
' completion. ImportComplete starts playback if nothing is queued, reports the outcome and closes
' the panel with OK. Closing earlier while the worker lives asks first and then aborts the thread.
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Threading
Imports System.Windows.Forms

Partial Friend Class WelcomeDialogPanel
    Inherits Controls.DesignerPanel

    Private ReadOnly parentWindow As Controls.Form
    Private ReadOnly checkColumn As New Controls.ListView.ColumnHeader()
    Private ReadOnly folderColumn As New Controls.ListView.ColumnHeader()
    ''' <summary>
    ''' Filled by actionButton_Click from the ticked rows, with shell-library entries expanded, and
    ''' read by the worker; it stays empty when Scan Folders is off, which skips the folder
    ''' assessment.
    ''' </summary>
    Private sourceFolders As List(Of FolderLocation) = Nothing
    Private importWindowsMedia As Boolean = False
    Private importItunes As Boolean = False
    Private scanExisting As Boolean = True               'ie. Scan Folders
    ''' <summary>
    ''' Filled by the AssessmentFailed handler; its count decides the task bar outcome, and each
    ''' entry is written to the log in ImportComplete.
    ''' </summary>
    Private errorList As New List(Of KeyValuePair(Of Url, Exception))
    Private fileUrls As Url()
    ''' <summary>
    ''' Set from the action click until ImportComplete or Abort clears it; closeButton_Click treats
    ''' any non-Nothing value as a scan in progress and prompts.
    ''' </summary>
    Private workerThread As Thread = Nothing
    Private assessment As List(Of Media.ReorganisationAction)
    ''' <summary>
    ''' Set by Abort so the worker's catch block, which also receives the abort exception, does not
    ''' report completion afterwards.
    ''' </summary>
    Private terminate As Boolean = False
    ''' <summary>
    ''' Defaults to the library file in the user's Music folder and is replaced by the file picked
    ''' when that default does not exist.
    ''' </summary>
    Private itunesUrl As Url = FileLocation.BuildUrl(CType(FolderLocation.GetSpecialFolder(Environment.SpecialFolder.MyMusic), FolderLocation), "iTunes", "iTunes Music Library.xml")
    ''' <summary>
    ''' The trailing spaces separate this prefix from the file name appended to it in
    ''' LibraryOrganisation_ImportReadFile.
    ''' </summary>
    Private ReadOnly scanningMessage As String = Localisation.GetTranslation("Scan.msg.Scanning...", "Scanning...") & "   "

    Public Sub New(ByVal parentWindow As Controls.Form)
        MyBase.New()
        Me.parentWindow = parentWindow

        SuspendLayout()
        InitializeComponent()
        Localisation.SetTranslatedValues("Welc", Controls)

        ' The check column is pinned at 21 pixels by equal width, minimum and maximum.
        checkColumn.Width = 21
        checkColumn.MaximumWidth = 21
        checkColumn.MinimumWidth = 21
        folderColumn.Width = 402
        folderList.Columns = New Controls.ListView.ColumnHeader() {checkColumn, folderColumn}
        introLabel.Font = Fonts.Bold
        chooseFolders.Font = Fonts.Small
        ScaleToFont()

        introLabel.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        processingMessage.Colors.Default = Settings.CurrentTheme.Colors.StatusBarStandalone

        If Settings.GuiSettings.EffectiveUseNativeWindowBorders Then
            chooseFolders.Bounds = New Rectangle(chooseFolders.Left - 2, chooseFolders.Top - 1, chooseFolders.Width + 2, chooseFolders.Height + 2)
        End If

        Media.FileManager.SetCacheDirty(False)
        Settings.OrganisationSettings.ScanOnStartup = False

        ' These events report folder-assessment progress and failures; the handlers draw progress
        ' text and fill errorList.
        AddHandler Media.Library.AssessingFile, AddressOf LibraryOrganisation_AssessingFile
        AddHandler Media.Library.AssessmentFailed, AddressOf LibraryOrganisation_AssessmentFailed

        Try
            ' Stays False for UNC paths and when DriveInfo throws, so those cases fall back to the
            ' music folders.
            Dim isRemovable As Boolean = False
            Try
                'Catch waking up of network drives
                If Not Settings.EnvironmentSettings.StartupPath.StartsWith("\\") Then
                    Dim driveInfo As New IO.DriveInfo(Settings.EnvironmentSettings.StartupPath)
                    isRemovable = (driveInfo.DriveType = IO.DriveType.Removable)
                End If
            Catch
            End Try

            ' On a removable drive only the startup folder is offered; otherwise the user's Music
            ' folder is added here and the variable then holds the common Music folder for the
            ' shared add below. Each folder that exists is listed ticked and ticks Scan Folders.
            Dim folderPath As String
            If isRemovable Then
                'portable install
                folderPath = Settings.EnvironmentSettings.StartupPath
            Else
                'default mode - add user's and common music folders
                folderPath = FolderLocation.GetSpecialFolder(Environment.SpecialFolder.MyMusic)
                If Win32.NativeIO.Directory.Exists(folderPath) Then
                    folderList.AddItem(New Controls.ListViewItemData(New String() {"", folderPath}, New FolderLocation(folderPath), True))
                    scanExistingCheck.Checked = True
                End If
                folderPath = FolderLocation.GetSpecialFolder(Environment.SpecialFolder.CommonMusic)
            End If
            If Win32.NativeIO.Directory.Exists(folderPath) Then
                folderList.AddItem(New Controls.ListViewItemData(New String() {"", folderPath}, New FolderLocation(folderPath), True))
                scanExistingCheck.Checked = True
            End If
        Catch ex As Exception
            ' A failure is logged and keeps whatever folders were already listed.
            ErrorHandler.LogError(ex)
        End Try

        ResumeLayout()

        ' Enter triggers the action button and Escape the close button until ImportComplete clears
        ' CancelButton.
        parentWindow.AcceptButton = actionButton
        parentWindow.CancelButton = closeButton

        ' Handlers are attached only after the default folders are listed and Scan Folders ticked,
        ' so those setup changes call none of them.
        AddHandler importWindowsMediaCheck.CheckedChanged, AddressOf importWindowsMediaCheck_CheckedChanged
        AddHandler importItunesCheck.CheckedChanged, AddressOf importItunesCheck_CheckedChanged
        AddHandler scanExistingCheck.CheckedChanged, AddressOf scanExistingCheck_CheckedChanged
        AddHandler chooseFolders.Click, AddressOf chooseFolders_Click
        AddHandler folderList.ItemCheckedChanged, AddressOf folderList_ItemChecked
        AddHandler actionButton.Click, AddressOf actionButton_Click
        AddHandler closeButton.Click, AddressOf closeButton_Click
    End Sub


    '===================================================================================================================
    ' Close and Abort
    '===================================================================================================================

    Public Sub OnParentClosing(ByVal e As FormClosingEventArgs)
        ' The prompt appears only while the worker is still alive; any answer but Yes cancels the
        ' close.
        If workerThread IsNot Nothing AndAlso workerThread.IsAlive AndAlso MusicBee.Controls.ConfirmationDialog.ShowPrompt(MessageBoxIcon.Exclamation, Localisation.GetTranslation("Welc.msg.Fasbs-dywt", "Files are still being scanned - do you want to abort the import process?"), MessageBoxButtons.YesNo, DialogResult.No) <> DialogResult.Yes Then e.Cancel = True
        ' Abort also runs when no worker exists, which just sets terminate.
        If Not e.Cancel Then Abort()
    End Sub

    Private Sub Abort()
        terminate = True
        If workerThread IsNot Nothing AndAlso workerThread.IsAlive Then
            ' Thread.Abort raises ThreadAbortException inside ExecuteImportAssessment, whose catch
            ' logs it and, with terminate already set, skips ImportComplete.
            workerThread.Abort()
            workerThread = Nothing
        End If
    End Sub


    '===================================================================================================================
    ' Control Event Handlers
    '===================================================================================================================

    Private Sub importWindowsMediaCheck_CheckedChanged(sender As Object, e As EventArgs)
        importWindowsMedia = importWindowsMediaCheck.Checked
        ' Ticking either import unticks Scan Folders; unticking an import does not tick it again.
        If importWindowsMedia Then scanExistingCheck.Checked = False
        SetActionButtonEnabled()
    End Sub

    Private Sub importItunesCheck_CheckedChanged(sender As Object, e As EventArgs)
        ' The picker opens only when ticking and the default iTunes library file is missing.
        If importItunesCheck.Checked AndAlso Not Win32.NativeIO.File.Exists(itunesUrl) Then
            Using openFileDialog As New OpenFileDialog()
                openFileDialog.DefaultExt = ".xml"
                openFileDialog.InitialDirectory = FolderLocation.GetSpecialFolder(Environment.SpecialFolder.MyMusic)
                openFileDialog.FileName = FileLocation.BuildUrl(CType(openFileDialog.InitialDirectory, FolderLocation), "iTunes Music Library.xml")
                openFileDialog.Filter = "iTunes XML file|iTunes Music Library.xml|XML files (*.xml)|*.xml"
                openFileDialog.FilterIndex = 0
                openFileDialog.Title = Localisation.GetTranslation("Welc.msg.LoiTLi", "Locate iTunes Library")
                openFileDialog.ValidateNames = True
                openFileDialog.CheckFileExists = True
                ' Cancelling the picker unticks the box, so importItunes below ends up False.
                If openFileDialog.ShowDialog(Me) <> DialogResult.OK Then
                    importItunesCheck.Checked = False
                Else
                    itunesUrl = CType(openFileDialog.FileName, Url)
                End If
            End Using
        End If
        importItunes = importItunesCheck.Checked
        If importItunes Then scanExistingCheck.Checked = False
        SetActionButtonEnabled()
    End Sub

    Private Sub scanExistingCheck_CheckedChanged(sender As Object, e As EventArgs)
        scanExisting = scanExistingCheck.Checked
        SetActionButtonEnabled()
    End Sub

    Private Sub chooseFolders_Click(sender As Object, e As EventArgs)
        ' Choosing folders implies scanning them, so Scan Folders is ticked first.
        scanExistingCheck.Checked = True
        Using form As New FolderSelector(parentWindow, New Point(Left + 10, Top + 20), Localisation.GetTranslation("Welc.msg.ChFo", "Choose Folders..."), Localisation.GetTranslation("Welc.msg.Sfcmtattl", "Select folders containing music to add to the library"))
            Dim tickedFolders As New FolderLocationCollection
            For i As Integer = 0 To folderList.ItemCount - 1
                Dim item As Controls.ListView.ListViewItem = folderList(i)
                If item.Checked Then tickedFolders.Add(CType(item.Tag, FolderLocation))
            Next
            ' The selector starts from the folders currently ticked; unticked rows are not passed
            ' to it.
            form.Load(tickedFolders, Media.DriveCategories.All)
            If form.ShowDialog() <> DialogResult.OK Then Exit Sub
            ' The list is rebuilt from the same collection handed to the selector, with every
            ' entry ticked, so rows that were unticked before are gone.
            PopulateFolderList(GetCheckedFolders(tickedFolders.GetValues()))
        End Using
    End Sub

    Private Function GetCheckedFolders(ByVal tickedFolders As List(Of FolderLocation)) As List(Of CheckedFolder)
        Dim folderList As New List(Of CheckedFolder)
        For Each folder As FolderLocation In tickedFolders
            folderList.Add(New CheckedFolder(folder, True))
        Next
        Return folderList
    End Function

    Private Sub PopulateFolderList(ByVal folders As List(Of CheckedFolder))
        folderList.BeginUpdate()
        folderList.Clear()
        For Each folder As CheckedFolder In folders
            folderList.AddItem(New Controls.ListViewItemData(New String() {"", folder.Path.ToString()}, folder.Path, folder.Checked))
        Next
        folderList.EndUpdate()
        SetActionButtonEnabled()
    End Sub

    Private Sub folderList_ItemChecked(sender As Object, e As Controls.ItemEventArgs)
        SetActionButtonEnabled()
    End Sub

    Private Sub SetActionButtonEnabled()
        ' Either import alone is enough; otherwise Scan Folders needs at least one ticked row, so
        ' two listed folders with none ticked leave the button disabled.
        If importWindowsMediaCheck.Checked OrElse importItunesCheck.Checked Then
            actionButton.Enabled = True
        ElseIf scanExistingCheck.Checked Then
            Dim checkedCount As Integer = 0
            For i As Integer = 0 To folderList.ItemCount - 1
                If folderList.ItemChecked(i) Then checkedCount += 1
            Next i
            actionButton.Enabled = checkedCount > 0
        Else
            actionButton.Enabled = False
        End If
    End Sub

    Private Sub actionButton_Click(sender As Object, e As EventArgs)
        Cursor = Cursors.WaitCursor
        closeButton.Cursor = Cursors.Default
        ' Both buttons move up by 22 DPI-scaled pixels while the processing message is shown.
        actionButton.Top -= Display.DpiScaledPx(22)
        closeButton.Top -= Display.DpiScaledPx(22)
        importWindowsMediaCheck.Enabled = False
        importItunesCheck.Enabled = False
        scanExistingCheck.Enabled = False
        chooseFolders.Enabled = False
        If importItunesCheck.Checked Then Settings.AlbumGroupingOptions.GroupByCompilation = True
        If importWindowsMediaCheck.Checked Then Settings.TaggingSettings.Artwork.ScanFilterAddFolderJpg()
        processingMessage.Width = Width
        processingMessage.Visible = True
        actionButton.Enabled = False
        processingMessage.Text = ""
        processingMessage.Visible = True
        Update()

        sourceFolders = New List(Of FolderLocation)

        ' The last-scanned list is reset and records each ticked entry as chosen, including
        ' shell-library entries before expansion.
        If scanExisting Then
            Media.Library.Settings.LastScannedFolders = New List(Of FolderLocation)
            For i As Integer = 0 To folderList.ItemCount - 1
                Dim item As Controls.ListView.ListViewItem = folderList(i)
                If item.Checked Then
                    Dim folder As FolderLocation = CType(item.Tag, FolderLocation)
                    ' A location beginning with "::" is a shell library and is expanded into its
                    ' folder paths; a Nothing result adds no folders.
                    If Not folder.Location.StartsWith("::") Then
                        sourceFolders.Add(folder)
                    Else
                        Dim libraries As List(Of FolderLocation) = Media.FolderManager.GetShellLibraryFolderPaths(folder)
                        If libraries IsNot Nothing Then sourceFolders.AddRange(libraries)
                    End If
                    Media.Library.Settings.LastScannedFolders.Add(folder)
                End If
            Next
        End If

        closeButton.Cursor = Cursors.Default
        closeButton.Text = Localisation.CancelValue

        ' A background thread does not keep the process alive if the application exits during the
        ' import.
        workerThread = New Thread(AddressOf ExecuteImportAssessment)
        workerThread.IsBackground = True
        workerThread.Start()
    End Sub

    Private Sub closeButton_Click(sender As Object, e As EventArgs)
        ' Any answer but Yes keeps the panel open and the worker running.
        If workerThread IsNot Nothing AndAlso MusicBee.Controls.ConfirmationDialog.ShowPrompt(MessageBoxIcon.Exclamation, Localisation.GetTranslation("Welc.msg.Fasbs-dywt", "Files are still being scanned - do you want to abort the import process?"), MessageBoxButtons.YesNo, DialogResult.No) <> DialogResult.Yes Then Exit Sub
        If workerThread IsNot Nothing Then Abort()
        ' Closing through this button always reports Cancel.
        OnPanelClosing(DialogResult.Cancel)
    End Sub


    '===================================================================================================================
    ' Worker thread
    '===================================================================================================================

    Private Sub ExecuteImportAssessment()
        Try
            ' The count before importing lets ImportComplete receive only the files added, e.g.
            ' 1,000 before and 1,250 after gives 250.
            Dim numFilesBegin As Integer = Media.Library.GetFiles(False).Count
            TaskBar.SetActivityProgress(0)
            If importWindowsMedia Then
                ' The progress handler is attached only for the duration of each import, and
                ' Finally detaches it even when the import throws or is aborted.
                AddHandler Media.Library.Import.ReadFile, AddressOf LibraryOrganisation_ImportReadFile
                Try
                    Media.Library.Import.ImportWindowsMediaLibrary(False, False, False)
                Finally
                    RemoveHandler Media.Library.Import.ReadFile, AddressOf LibraryOrganisation_ImportReadFile
                End Try
            End If
            If importItunes Then
                AddHandler Media.Library.Import.ReadFile, AddressOf LibraryOrganisation_ImportReadFile
                Try
                    Media.Library.Import.ImportItunesMediaLibrary(itunesUrl, False, False, False)
                Finally
                    RemoveHandler Media.Library.Import.ReadFile, AddressOf LibraryOrganisation_ImportReadFile
                End Try
            End If

            ' The folder assessment runs on this thread, and the files it lists are imported by
            ' ExecuteImport through Invoke.
            If sourceFolders.Count > 0 Then
                assessment = New List(Of Media.ReorganisationAction)(Media.Library.Import.GetAssessment(sourceFolders, False, False, False, Nothing, True, Nothing))
                MusicBeeApplication.Invoke(New MethodInvoker(AddressOf ExecuteImport))
            End If

            MusicBeeApplication.Invoke(New ImportCompleteDelegate(AddressOf ImportComplete), Media.Library.GetFiles(False).Count - numFilesBegin)
        Catch ex As Exception
            ErrorHandler.LogError(ex)
            ' After a failure completion is still reported, with 0 files added, unless Abort set
            ' terminate.
            If Not terminate Then MusicBeeApplication.Invoke(New ImportCompleteDelegate(AddressOf ImportComplete), 0)
        End Try
    End Sub


    Private Sub LibraryOrganisation_AssessingFile(url As Url, scannedCount As Integer, totalCount As Integer, newCount As Integer)
        ' Only every third callback redraws; the shown count is one-based, and the percentage uses
        ' integer division, e.g. 150 of 600 gives 25.
        If scannedCount Mod 3 = 0 Then
            Try
                ShowProcessingMessage(String.Format(Localisation.Scanning, (scannedCount + 1).ToString("#,##0"), totalCount.ToString("#,##0")))
                ' Errors here, such as dividing by a zero total, are swallowed so progress display
                ' never stops the assessment.
                TaskBar.SetActivityProgress(scannedCount * 100 \ totalCount)
            Catch
            End Try
        End If
    End Sub

    Private Sub LibraryOrganisation_AssessmentFailed(url As Url, ex As Exception)
        errorList.Add(New KeyValuePair(Of Url, Exception)(url, ex))
    End Sub

    Private Sub LibraryOrganisation_ImportReadFile(url As Url, scannedCount As Integer, totalCount As Integer)
        ' A count of -1 shows "Scanning..." with the file name instead of counts; otherwise every
        ' second callback redraws.
        If scannedCount = -1 OrElse (scannedCount Mod 2 = 0) Then
            Try
                ShowProcessingMessage(If(scannedCount = -1, scanningMessage & url.Filename, String.Format(Localisation.Scanning, scannedCount.ToString("#,##0"), totalCount.ToString("#,##0"))))
                TaskBar.SetActivityProgress(scannedCount * 100 \ totalCount)
            Catch
            End Try
        End If
    End Sub

    Private Sub ShowProcessingMessage(ByVal text As String)
        Using formGraphics As Graphics = processingMessage.CreateGraphics()
            ' Text is drawn straight onto the label instead of setting Text, so it is not kept by
            ' the control and a repaint can clear it. It is vertically centred, e.g. height 24
            ' with font height 15 gives y = 5.
            TextRenderer.DrawText(formGraphics, text, Fonts.Default, New Point(Display.DpiScaledPx(3), (processingMessage.Height + 1 - Display.DefaultFontHeight) \ 2), processingMessage.Colors.Default.ForeColor, processingMessage.Colors.Default.BackColor, TextFormatFlags.LeftAndRightPadding)
        End Using
    End Sub

    Private Sub ExecuteImport()
        Try
            Dim successMessage As String = Localisation.GetTranslation("Scan.msg.Imfi.2", "Importing files...")
            Dim separator As String = "  "
            Dim total As Integer = assessment.Count
            ' The 50 trailing spaces are drawn with the back colour, overwriting any longer
            ' progress text left at the same spot.
            ShowProcessingMessage(successMessage & separator & total.ToString("#,##0") & Space(50))
            ' fileUrls receives each assessed file's source URL in assessment order.
            ReDim fileUrls(assessment.Count - 1)
            For i As Integer = 0 To fileUrls.Length - 1
                fileUrls(i) = assessment(i).SourceUrl
            Next i
            ' Failures are logged here and not rethrown, so the worker still goes on to report
            ' completion.
            Media.Library.Import.ImportFiles(assessment)
        Catch ex As Exception
            ErrorHandler.LogError(ex)
        End Try
    End Sub

    Private Sub ImportComplete(ByVal numFilesAdded As Integer)
        ' Only when nothing is queued does it load a random artist's tracks, sorted by album
        ' track, as the playlist, loading the first at time 0; any error leaves playback
        ' untouched.
        If Media.PlayManager.NowPlayingListCount = 0 Then
            Try
                Dim files As List(Of Media.MediaFile) = Media.FileManager.GetRandomArtistFiles(False)
                If files.Count > 0 Then
                    files.Sort(New Media.AlbumTrackComparer(files, New Media.TagCode() {}))
                    Media.PlayManager.SetPlaylist(files, 0, New ContentLocation(ContentType.Music))
                    Media.Player.Load(files(0), CType(0, TimePoint))
                    Media.PlayManager.OnReady()
                End If
            Catch ex As Exception
            End Try
        End If
        closeButton.Text = Localisation.CloseValue
        closeButton.Enabled = False
        ' With the work finished, Escape no longer maps to the close button.
        parentWindow.CancelButton = Nothing
        processingMessage.Visible = False
        Cursor = Cursors.Default
        Update()

        ' The task bar shows success only when no file failed assessment.
        TaskBar.SetActivityCompleted(errorList.Count = 0, True)

        ' Zero added files gets its own message; the missing-tags warning appears only when files
        ' were added and that setting is raised.
        If numFilesAdded = 0 Then
            MusicBee.Controls.ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Welc.msg.Nnfwf", "No new files were found."))
        ElseIf Settings.EnvironmentSettings.FilesWithMissingTags Then
            MusicBee.Controls.ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Scan.msg.Fifihtm(it", "Tracks imported from the iTunes library may have file tags missing (see Help/Support/View Error Log). You could lose tag values from your MusicBee library if the files are not corrected first."))
        End If

        If errorList.Count > 0 Then
            For i As Integer = 0 To errorList.Count - 1
                ErrorHandler.LogMessage("Unable to scan: " & errorList(i).Key.ToString() & " - " & errorList(i).Value.Message)
            Next
        End If
        ' The worker has done its work and only waits for this call to return, so the close
        ' below does not ask whether to abort it.
        workerThread = Nothing
        OnPanelClosing(DialogResult.OK)
    End Sub

    ''' <summary>
    ''' Carries the added-file count through MusicBeeApplication.Invoke to ImportComplete.
    ''' </summary>
    Private Delegate Sub ImportCompleteDelegate(ByVal numFilesAdded As Integer)

End Class
