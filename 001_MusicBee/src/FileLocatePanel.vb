' Lists media files whose locations are missing and lets the user pair each one with a replacement
' file, either by picking a file by hand or by running an automatic match on a background thread.
' Load sizes three per-row arrays (tick state, located file, difference text) to match
' missingUrls, and the virtual list reads them back through retrieve handlers. Auto-match scans
' the root folders of unticked rows for audio files with a wanted extension, then MatchFiles
' narrows the candidates by unique filename, unique size and unique artist plus title. A manual
' pick runs MatchFiles again on the picked file's folder for the remaining missing files that
' shared the same original folder. Both paths record pairs through SetMatchInformation, which
' locks the shared set of candidates already in use, and Proceed copies the ticked pairs into the
' two public lists before closing with OK.
Imports MusicBee.Controls
Partial Friend Class FileLocatePanel
    Inherits DesignerPanel

    ''' <summary>
    ''' The owning assistant; the constructor makes closeButton its cancel button.
    ''' </summary>
    Private ReadOnly parent As FileLocateAssistant
    ''' <summary>
    ''' Worker started by Start Auto-Match and kept so that Stop can end it while it is still alive.
    ''' </summary>
    Private scannerThread As Threading.Thread

    ''' <summary>
    ''' Number of list rows that fit on screen, which is also the number of locate buttons created;
    ''' Load lowers it to the missing-file count when there are fewer files than rows.
    ''' </summary>
    Private rowCount As Int32
    Private excludeLibraryFiles As Boolean

    ''' <summary>
    ''' Rows are addressed by their index here, and checked, locatedUrls and differences use the
    ''' same index for the same row.
    ''' </summary>
    Private missingUrls As List(Of Url)
    Private checked As Boolean()
    Private locatedUrls As Url()
    Private differences As String()
    ''' <summary>
    ''' Filled only by actionButton_Click, in step with ReplacementUrls, so entry n of one list
    ''' pairs with entry n of the other.
    ''' </summary>
    Public ReadOnly SelectedMissingUrls As New List(Of Url)
    Public ReadOnly ReplacementUrls As New List(Of Url)
    ''' <summary>
    ''' Every candidate currently assigned to some row. Both the UI thread and the worker reach it,
    ''' so it is only read or changed inside SyncLock on the set itself; the comparer ignores case.
    ''' </summary>
    Private ReadOnly candidateFilesAlreadyMatched As New HashSet(Of Url)(UrlComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Also serves as the idle marker: the start/stop handler compares the button text against this
    ''' exact string.
    ''' </summary>
    Private ReadOnly startSearchMessage As String = Localisation.GetTranslation("Floc.msg.StartSear", "Start Auto-Match")

    Private ReadOnly selectColumn As New ListView.ColumnHeader
    Private ReadOnly fromFilePathColumn As New ListView.ColumnHeader
    Private ReadOnly fromFileNameColumn As New ListView.ColumnHeader
    Private ReadOnly toFilePathColumn As New ListView.ColumnHeader
    Private ReadOnly toFileNameColumn As New ListView.ColumnHeader
    Private ReadOnly matchInfoColumn As New ListView.ColumnHeader
    Private ReadOnly locateButtonColumn As New ListView.ColumnHeader
    ''' <summary>
    ''' Column order fixes the colIndex values that fileList_GetSubItemText sees: 0 is the tick box,
    ''' 1 and 2 the original folder and name, 3 and 4 the located folder and name, 5 the
    ''' differences, and 6 the space under the locate buttons.
    ''' </summary>
    Public Sub New(ByVal parent As FileLocateAssistant)
        Me.parent = parent
        ' Layout is suspended while the controls are built and scaled, so the list is sized once
        ' before FitHeight measures it.
        Me.SuspendLayout()
        InitializeComponent()
        infoMessage.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        infoMessage.Text = Localisation.GetTranslation("Floc.msg.Safactbtl",
            "Click the '...' button to manually locate a file or click ""Start Auto-Match"" to have MusicBee locate the files.")
        startStopSearchButton.Text = startSearchMessage
        selectColumn.Text = ""
        ' The tick and button columns are pinned to a single width so the overlaid locate buttons
        ' stay lined up with their column.
        selectColumn.Width = 21
        selectColumn.MinimumWidth = 21
        selectColumn.MaximumWidth = 21
        fromFilePathColumn.Text = Localisation.GetTranslation("Floc.msg.origfil", "original filename")
        fromFilePathColumn.Width = 180
        fromFileNameColumn.Text = ""
        fromFileNameColumn.Width = 170
        toFilePathColumn.Text = Localisation.GetTranslation("Floc.msg.locatfil", "located filename")
        toFilePathColumn.Width = 180
        toFileNameColumn.Text = ""
        toFileNameColumn.Width = 170
        matchInfoColumn.Text = Localisation.GetTranslation("Floc.msg.differen", "differences")
        matchInfoColumn.Width = 200
        locateButtonColumn.Width = 25
        locateButtonColumn.MinimumWidth = 25
        locateButtonColumn.MaximumWidth = 25
        fileList.Columns = {selectColumn, fromFilePathColumn, fromFileNameColumn, toFilePathColumn, toFileNameColumn, matchInfoColumn, locateButtonColumn}
        ' Keeping the scroll bars shown matches the fixed scroll bar width subtracted when the
        ' locate buttons are placed in Load.
        fileList.AutoHideScrollBars = False
        ' The list is virtual: it holds only an item count and asks these handlers for each row's
        ' text and tick state when it draws.
        fileList.SetRetrieveHandlers(AddressOf fileList_GetSubItemText, AddressOf fileList_GetItemChecked, AddressOf fileList_SetItemChecked)
        actionButton.Text = Localisation.GetTranslation("Main.btn.Proceed", "Proceed")
        closeButton.Text = Localisation.CloseValue
        ScaleToFont()
        ' Runs after ScaleToFont so the row height used for fitting reflects the scaled font.
        rowCount = fileList.FitHeight(15, closeButton)
        Me.ResumeLayout()
        parent.CancelButton = closeButton

        AddHandler actionButton.Click, AddressOf actionButton_Click
        AddHandler closeButton.Click, AddressOf closeButton_Click
        AddHandler startStopSearchButton.Click, AddressOf startStopSearchButton_Click
    End Sub
    ''' <summary>
    ''' Needs a non-null missingUrls. It builds the locate buttons and sizes the row arrays, so it
    ''' runs before any handler reads them.
    ''' </summary>
    Public Sub Load(ByVal fileSource As ContentLocation, ByVal files As List(Of Media.MediaFile), missingUrls As List(Of Url))
        Me.missingUrls = missingUrls

        ' Outside Music, AudioBooks and Inbox sources, files that already belong to a library are
        ' not offered as replacements (see the scan in LocateMissingFiles).
        excludeLibraryFiles = fileSource.Type <> ContentType.Music AndAlso _
                              fileSource.Type <> ContentType.AudioBooks AndAlso _
                              fileSource.Type <> ContentType.Inbox

        ' With no missing files rowCount becomes 0, so no buttons are made and the ReDims below
        ' give empty arrays.
        If missingUrls.Count < rowCount Then rowCount = missingUrls.Count

        ' Buttons belong to visible row positions, not to items; locateButton_Click adds the
        ' list's TopIndex to a button's Tag to find its item.
        Dim locateButtons As SelectorButton() = New SelectorButton(rowCount - 1) {}
        For i As Int32 = 0 To rowCount - 1
            Dim locateButton As New SelectorButton
            ' Each button sits just left of the scroll bar and is centred in row i. Example:
            ' ItemHeight 20, button height 16, i = 3 gives top + header height + 60 + 2 + 1.
            locateButton.Location = New Point(fileList.Right - locateButton.Width - Settings.GuiSettings.VerticalScrollBarWidth, _
                                            fileList.Top + ListView.ColumnsHeaderHeight + i * fileList.ItemHeight + (fileList.ItemHeight - locateButton.Height) \ 2 + 1)
            locateButton.Tag = i
            AddHandler locateButton.Click, AddressOf locateButton_Click
            locateButtons(i) = locateButton
        Next
        Me.Controls.AddRange(locateButtons)
        ' The buttons are brought to the front so they draw over the list rather than under it.
        For i As Int32 = 0 To locateButtons.Length - 1
            locateButtons(i).BringToFront()
        Next

        ' All rows start unticked, with no located file and no difference text.
        ReDim checked(missingUrls.Count - 1)
        ReDim locatedUrls(missingUrls.Count - 1)
        ReDim differences(missingUrls.Count - 1)

        fileList.AddItems(missingUrls.Count)

        If missingUrls.Count > 0 Then fileList.SelectedIndex = 0
        fileList.InvalidateGrid()
    End Sub
    Private Sub startStopSearchButton_Click(sender As Object, e As EventArgs)
        ' The button text doubles as the running state; the worker resets it when it
        ' finishes.
        If startStopSearchButton.Text = startSearchMessage Then
            ' start auto match
            startStopSearchButton.Text = Localisation.GetTranslation("Main.btn.Stop", "Stop")
            ' The thread starts at 10% on the taskbar; the disk scan moves it toward 66, and
            ' MatchFiles covers 66 to 100.
            fileList.Cursor = Cursors.WaitCursor

            TaskBar.SetActivityProgress(10)

            ' A background thread keeps the dialog responsive during the disk scan and does not
            ' keep the process alive on exit.
            scannerThread = New Threading.Thread(AddressOf LocateMissingFiles)
            scannerThread.IsBackground = True
            scannerThread.Start()
        Else
            ' stop auto match
            If scannerThread IsNot Nothing AndAlso scannerThread.IsAlive Then
                ' Abort surfaces in the worker as a ThreadAbortException, which the worker
                ' swallows, so this branch resets the UI itself.
                scannerThread.Abort()
            End If
            searchingDiscMessage.Text = ""
            TaskBar.SetActivityCompleted(True, False)
            fileList.Cursor = Cursors.Default
            startStopSearchButton.Text = startSearchMessage
        End If
    End Sub
    ''' <summary>
    ''' Runs on the worker thread. Every UI change goes through Invoke, and only MatchFiles touches
    ''' the row arrays, through SetMatchInformation.
    ''' </summary>
    Private Sub LocateMissingFiles()
        Try
            Dim searchingMessage As String
            ' compile list of all missing files url's
            Dim extensions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim extensionsList As New List(Of KeyValuePair(Of Int32, Url))
            Dim pathsList As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            ' Only unticked rows are searched. Each root folder is scanned once because the path
            ' set ignores case, and the extension set limits which scanned files are kept.
            For i As Int32 = 0 To missingUrls.Count - 1
                If checked(i) = False Then
                    pathsList.Add(missingUrls(i).RootFolderPath)
                    extensionsList.Add(New KeyValuePair(Of Int32, Url)(i, missingUrls(i)))
                    extensions.Add(missingUrls(i).FilenameExtension)
                End If
            Next

            ' compile list of all files on volumes that missing files were previously located
            Dim indexedFileList As New List(Of DirectoryFileInfo)
            ' The lambda reads searchingMessage when it runs, so assigning a new message and then
            ' invoking shows the new text.
            Dim setDiskMessage As New Windows.Forms.MethodInvoker(Sub() searchingDiscMessage.Text = searchingMessage)
            Dim previousProgressPercent As Int32 = 0
            Dim progressPercent As Double = 0
            ' Progress grows by this amount per file and the amount shrinks by 5% each time the
            ' whole percent changes, so later steps need more files. Example: the first step comes
            ' after 1000 files, the next after about 1053. Once past 55 it stops at 66 on the
            ' taskbar.
            Dim progressIncrement As Double = 0.001

            For Each searchingDisk As String In pathsList
                ' The last character of the root path is dropped for display.
                searchingMessage = String.Format(Localisation.GetTranslation("Floc.msg.SearDisc", "Searching {0} for music files..."), searchingDisk.Substring(0, searchingDisk.Length - 1))
                MusicBeeApplication.Invoke(setDiskMessage)

                For Each newFile As DirectoryFileInfo In Win32.NativeIO.Directory.EnumerateFiles(searchingDisk, Nothing, Win32.DirectorySearchOption.AllDirectories, True, True)
                    If Media.File.IsAudioFile(newFile.Url) Then
                        Dim mf As Media.MediaFile
                        ' With exclusion on, a file passes only when no media record is found for
                        ' it or the record is in no library; otherwise every audio file passes.
                        If Not excludeLibraryFiles OrElse Not Media.FileManager.TryGetFile(newFile.Url, mf) OrElse Not mf.IsInAnyLibrary Then
                            If extensions.Contains(newFile.Url.FilenameExtension) Then indexedFileList.Add(newFile)
                        End If
                    End If

                    'enable progress bar updates
                    progressPercent += progressIncrement
                    Dim progressPercentInteger As Int32 = CInt(progressPercent)
                    If progressPercentInteger <> previousProgressPercent Then
                        previousProgressPercent = progressPercentInteger
                        TaskBar.SetActivityProgress(10 + progressPercentInteger)
                        If progressPercentInteger > 55 Then
                            progressIncrement = 0
                        Else
                            progressIncrement *= 0.95
                        End If
                    End If
                Next
            Next
            ' Sets the start of the 66 to 100 range that MatchFiles fills.
            TaskBar.SetActivityProgress(66)

            ' filter out all mismatching files
            searchingMessage = Localisation.GetTranslation("Floc.msg.MatchFiles", "Searching for matching files...")
            MusicBeeApplication.Invoke(setDiskMessage)

            ' Passing True lets MatchFiles advance the taskbar and mark it complete.
            MatchFiles(extensionsList, indexedFileList, True)

            MusicBeeApplication.Invoke(New Windows.Forms.MethodInvoker(Sub()
                                                                           startStopSearchButton.Text = startSearchMessage
                                                                           actionButton.Enabled = True
                                                                           fileList.Cursor = Cursors.Default
                                                                           searchingDiscMessage.Text = ""
                                                                           fileList.Cursor = Cursors.Default
                                                                           ' With no missing files there is nothing to apply,
                                                                           ' so the user is told and the panel closes as
                                                                           ' cancelled.
                                                                           If missingUrls.Count = 0 Then
                                                                               actionButton.Enabled = False
                                                                               ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Floc.msg.NoMissFil", "No missing files detected"))
                                                                               OnPanelClosing(DialogResult.Cancel)
                                                                           End If
                                                                       End Sub))
        Catch ex As Threading.ThreadAbortException

        Catch ex As Exception
            ' Any other failure resets the controls on the UI thread, marks the taskbar activity
            ' as failed and shows the error text.
            MusicBeeApplication.Invoke(New Windows.Forms.MethodInvoker(Sub()
                                                                           startStopSearchButton.Text = startSearchMessage
                                                                           fileList.Cursor = Cursors.Default
                                                                           searchingDiscMessage.Text = ""
                                                                           TaskBar.SetActivityCompleted(False, True)
                                                                           ConfirmationDialog.ShowInformation(ex.Message)
                                                                       End Sub))
        End Try
    End Sub
    Protected Overrides Sub OnLayoutSizeChanged()
        RefitControls()
        Me.Invalidate()
    End Sub
    Private Sub RefitControls()
        ' Keeps equal margins on both sides, less 2 pixels, and the close button is then
        ' right-aligned to the list.
        fileList.Width = Me.Width - fileList.Left * 2 - 2
        closeButton.Left = fileList.Right - closeButton.Width
    End Sub
    ''' <summary>
    ''' Columns 3 to 5 stay blank until a row is matched; columns 0 and 6 always return an empty
    ''' string.
    ''' </summary>
    Private Function fileList_GetSubItemText(itemIndex As Int32, colIndex As Int32) As String
        Select Case colIndex
            Case 1
                Return missingUrls(itemIndex).FolderPath.ToString()
            Case 2
                Return missingUrls(itemIndex).Filename
            Case 3
                If locatedUrls(itemIndex).IsEmpty = False Then Return locatedUrls(itemIndex).FolderPath.ToString()
            Case 4
                If locatedUrls(itemIndex).IsEmpty = False Then Return locatedUrls(itemIndex).Filename
            Case 5
                If differences(itemIndex) IsNot Nothing Then Return differences(itemIndex)
        End Select
        Return ""
    End Function
    Private Function fileList_GetItemChecked(itemIndex As Int32) As Boolean
        Return checked(itemIndex)
    End Function
    Private Sub fileList_SetItemChecked(itemIndex As Int32, checked As Boolean)
        ' Ticks, and unticks, are ignored on rows with no located file. An unticked located row is
        ' left out by Proceed and is searched again by the next auto-match.
        If locatedUrls(itemIndex).IsEmpty = False Then Me.checked(itemIndex) = checked
    End Sub
    Private Sub locateButton_Click(sender As Object, e As EventArgs)
        Dim locateButton As SelectorButton = DirectCast(sender, SelectorButton)
        ' Example: Tag 2 with TopIndex 10 points at item 12.
        Dim missingUrlIndex As Int32 = fileList.TopIndex + CInt(locateButton.Tag)
        fileList.SelectedIndex = missingUrlIndex
        fileList.Cursor = Cursors.Default
        Dim missingFileUrl As Url = missingUrls(missingUrlIndex)
        Dim missingFolder As FolderLocation = missingFileUrl.FolderPath
        ' The picker opens in the missing file's old folder and gives an empty Url when cancelled.
        Dim candidateFileUrl As Url = Media.FileHelper.SelectMusicFile(Me, Localisation.GetTranslation("Main.menu.RFiInCS", "Choose the source file..."), missingFolder)
        If candidateFileUrl.IsEmpty = False Then
            actionButton.Enabled = True
            Dim candidateFileAlreadyMatched As Boolean
            SyncLock candidateFilesAlreadyMatched
                candidateFileAlreadyMatched = candidateFilesAlreadyMatched.Contains(candidateFileUrl)
            End SyncLock
            ' A file already held by any row, this one included, is refused so that no file
            ' replaces two missing files.
            If candidateFileAlreadyMatched Then    'file has already been matched to a missing file
                ConfirmationDialog.ShowInformation("""" & candidateFileUrl.Filename & """ has already been matched to another missing file")
                Return
            End If

            checked(missingUrlIndex) = False
            ' SetMatchInformation releases this row's earlier candidate from the shared set before
            ' it registers the new one.
            SetMatchInformation(missingUrlIndex, missingFileUrl, candidateFileUrl)

            ' The other unlocated files from the same original folder are gathered so they can be
            ' paired from the picked file's folder in one step.
            Dim remainingMissingFilesInDir As New List(Of KeyValuePair(Of Int32, Url))
            For i As Int32 = 0 To missingUrls.Count - 1
                If missingUrls(i).FolderPath = missingFolder AndAlso locatedUrls(i).IsEmpty Then
                    remainingMissingFilesInDir.Add(New KeyValuePair(Of Int32, Url)(i, missingUrls(i)))
                End If
            Next
            ' Only the top level of the picked folder is searched. With False no taskbar progress
            ' is shown, and it runs on the UI thread.
            MatchFiles(remainingMissingFilesInDir, Win32.NativeIO.Directory.GetFiles(candidateFileUrl.FolderPath, Nothing, Win32.DirectorySearchOption.TopDirectoryOnly, True), False)
        End If
    End Sub
    ''' <summary>
    ''' Changes missingFileItems in place; each entry's Key is the row index and its Value the
    ''' missing Url. A non-zero-size file is matched only when a unique same-extension size match
    ''' and a unique artist plus title match point to the same candidate, and that candidate also
    ''' agrees with any filename match. A zero-size file needs only a unique filename match.
    ''' </summary>
    Private Sub MatchFiles(ByVal missingFileItems As List(Of KeyValuePair(Of Int32, Url)), ByVal candidateFileList As List(Of DirectoryFileInfo), ByVal showProgress As Boolean)
        If missingFileItems.Count > 0 Then

            ' Each item removed in the size pass or visited in the final pass adds this share, so
            ' at most 34 is added to 66. Example: 4 items add 8.5 each.
            Dim maxProgress As Double = 34 / missingFileItems.Count
            Dim progress As Double = 66

            Dim candidateFileUrl As Url
            Dim missingFileUrl As Url

            ' map candidate files to a dictionary
            Dim candidateFiles As New Dictionary(Of Url, DirectoryFileInfo)(candidateFileList.Count, UrlComparer.OrdinalIgnoreCase)
            ' matchedNames maps a missing Url to its name or size match, and matchedFiles holds
            ' those candidates for the artist plus title pass.
            Dim matchedNames As New Dictionary(Of Url, Url)(UrlComparer.OrdinalIgnoreCase)
            Dim matchedFiles As New HashSet(Of Url)(UrlComparer.OrdinalIgnoreCase)
            Dim nameMatchList As New Dictionary(Of String, Url)(StringComparer.OrdinalIgnoreCase)
            For Each candidateFile As DirectoryFileInfo In candidateFileList
                Dim filename = candidateFile.Url.Filename
                ' Two candidates with the same filename make that name ambiguous, so the entry is
                ' blanked rather than removed. This stops a third duplicate from re-adding it.
                ' Sizes and artist+title keys below use the same rule.
                If nameMatchList.ContainsKey(filename) Then
                    nameMatchList(filename) = Url.Empty
                Else
                    nameMatchList.Add(filename, candidateFile.Url)
                End If
                candidateFiles(candidateFile.Url) = candidateFile
            Next

            ' filter out for files that match filename
            For i As Int32 = missingFileItems.Count - 1 To 0 Step -1
                missingFileUrl = missingFileItems(i).Value
                ' A blanked, ambiguous name gives Url.Empty and is skipped.
                If nameMatchList.TryGetValue(missingFileUrl.Filename, candidateFileUrl) AndAlso Not candidateFileUrl.IsEmpty Then
                    matchedFiles.Add(candidateFileUrl)
                    matchedNames.Add(missingFileUrl, candidateFileUrl)
                End If
            Next

            ' filter out all candiate files that do not have same extension as name matched candidate file
            If missingFileItems.Count > 0 Then
                Dim extensions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Dim setExtensions As New System.Windows.Forms.MethodInvoker(Sub()
                                                                                extensions.Clear()
                                                                                For i As Int32 = 0 To missingFileItems.Count - 1
                                                                                    extensions.Add(missingFileItems(i).Value.FilenameExtension)
                                                                                Next
                                                                            End Sub)
                ' The lambda rebuilds the extension set from the items still present, so after the
                ' size pass it only covers extensions that can still match.
                setExtensions.Invoke()

                ' Maps each size to the single candidate of a wanted extension with that size, or
                ' to Url.Empty when more than one shares the size.
                Dim sizeMatchList As New Dictionary(Of Long, Url)
                For Each candidateFile As DirectoryFileInfo In candidateFiles.Values
                    If extensions.Contains(candidateFile.Url.FilenameExtension) Then
                        If sizeMatchList.ContainsKey(candidateFile.Length) Then
                            sizeMatchList(candidateFile.Length) = Url.Empty
                        Else
                            sizeMatchList.Add(candidateFile.Length, candidateFile.Url)
                        End If
                    End If
                Next
                ' Walking backwards means RemoveAt(i) shifts only entries that have already been
                ' visited.
                For i As Int32 = missingFileItems.Count - 1 To 0 Step -1
                    Dim kvp As KeyValuePair(Of Int32, Url) = missingFileItems(i)
                    missingFileUrl = kvp.Value
                    ' The size comes from the media record through FileManager.GetFile, since the
                    ' file itself is missing.
                    Dim sizeInBytes = Media.FileManager.GetFile(missingFileUrl).FileSizeInBytes
                    ' A zero size is not used for size matching; the item is kept and handled by
                    ' the zero-size branch of the final pass.
                    If sizeInBytes = 0 Then Continue For

                    If sizeMatchList.TryGetValue(sizeInBytes, candidateFileUrl) AndAlso Not candidateFileUrl.IsEmpty AndAlso _
                       String.Compare(candidateFileUrl.FilenameExtension, kvp.Value.FilenameExtension, StringComparison.OrdinalIgnoreCase) = 0 Then

                        ' Removing the size stops the same candidate from being size-matched to a
                        ' second missing file.
                        sizeMatchList.Remove(sizeInBytes)
                        Dim matchedExtensionUrl As Url
                        ' If the name match and the size match point to different files, the item
                        ' is dropped as ambiguous. If they agree it stays, and if there was no
                        ' name match the size match takes its place.
                        If matchedNames.TryGetValue(missingFileUrl, matchedExtensionUrl) Then
                            If matchedExtensionUrl <> candidateFileUrl Then
                                missingFileItems.RemoveAt(i)
                                If showProgress Then
                                    progress += maxProgress
                                    TaskBar.SetActivityProgress(CInt(progress))
                                End If
                            End If
                        Else
                            matchedFiles.Add(candidateFileUrl)
                            matchedNames.Add(missingFileUrl, candidateFileUrl)
                        End If
                    Else
                        ' An item with no unique same-extension size match is dropped here and
                        ' gets no further chance in this call.
                        missingFileItems.RemoveAt(i)
                        If showProgress Then
                            progress += maxProgress
                            TaskBar.SetActivityProgress(CInt(progress))
                        End If
                    End If
                Next

                ' finally cache match data form remaining art and/or title matches
                If missingFileItems.Count > 0 Then
                    setExtensions.Invoke()

                    ' Only candidates already picked by name or size are keyed, so this pass
                    ' confirms earlier matches and never finds new ones.
                    Dim nameTitleMatchList As New Dictionary(Of String, Url)(StringComparer.OrdinalIgnoreCase)
                    For Each candidateFile As DirectoryFileInfo In candidateFiles.Values
                        If extensions.Contains(candidateFile.Url.FilenameExtension) AndAlso matchedFiles.Contains(candidateFile.Url) Then
                            Dim mf = Media.FileManager.GetFile(candidateFile.Url)
                            Dim key = mf(Media.TagCode.Artist) & mf(Media.TagCode.Title)
                            ' Empty keys are skipped, so a missing file with no artist and no
                            ' title can only be matched here when its size is zero.
                            If key.Length > 0 Then
                                If nameTitleMatchList.ContainsKey(key) Then
                                    nameTitleMatchList(key) = Url.Empty
                                Else
                                    nameTitleMatchList.Add(key, candidateFile.Url)
                                End If
                            End If
                        End If
                    Next
                    For i As Int32 = missingFileItems.Count - 1 To 0 Step -1
                        Dim kvp As KeyValuePair(Of Int32, Url) = missingFileItems(i)
                        missingFileUrl = kvp.Value
                        Dim mf = Media.FileManager.GetFile(missingFileUrl)
                        Dim key = mf(Media.TagCode.Artist) & mf(Media.TagCode.Title)
                        If mf.FileSizeInBytes = 0 Then
                            If matchedNames.TryGetValue(missingFileUrl, candidateFileUrl) Then SetMatchInformation(kvp.Key, missingFileUrl, candidateFileUrl)
                        Else
                            If nameTitleMatchList.TryGetValue(key, candidateFileUrl) AndAlso Not candidateFileUrl.IsEmpty AndAlso _
                               String.Compare(candidateFileUrl.FilenameExtension, kvp.Value.FilenameExtension, StringComparison.OrdinalIgnoreCase) = 0 Then

                                nameTitleMatchList.Remove(key)
                                Dim matchedExtensionUrl As Url
                                ' Example: a missing file with a size match to X, a name match to
                                ' X and a unique artist plus title match to X is paired with X; if
                                ' the name match pointed at Y it would have been dropped in the
                                ' size pass.
                                If matchedNames.TryGetValue(missingFileUrl, matchedExtensionUrl) AndAlso matchedExtensionUrl = candidateFileUrl Then SetMatchInformation(kvp.Key, missingFileUrl, candidateFileUrl)
                            End If
                        End If

                        ' Progress advances for every remaining item, matched or not.
                        If showProgress Then
                            progress += maxProgress
                            TaskBar.SetActivityProgress(CInt(progress))
                        End If
                    Next

                End If
            End If
        End If

        ' Runs even when there was nothing to match, so the taskbar activity always ends.
        If showProgress Then TaskBar.SetActivityCompleted(True, False)
    End Sub
    ''' <summary>
    ''' Called from the worker and from the UI thread, so all reads and writes of the row arrays
    ''' happen inside the lock.
    ''' </summary>
    Private Sub SetMatchInformation(index As Int32, missingFileUrl As Url, candidateFileUrl As Url)
        SyncLock candidateFilesAlreadyMatched
            ' A ticked row is never overwritten, so a manual pick (ticked here) survives a later
            ' auto-match. Clearing the tick in locateButton_Click is what lets a new manual pick replace an
            ' earlier one.
            If checked(index) Then Return
            If locatedUrls(index).IsEmpty = False Then candidateFilesAlreadyMatched.Remove(locatedUrls(index))
            ' Add returns False when another row already holds the candidate, and this row is then
            ' not updated.
            If candidateFilesAlreadyMatched.Add(candidateFileUrl) = False Then Return
            checked(index) = True
            locatedUrls(index) = candidateFileUrl

            Dim mf As Media.MediaFile = Media.FileManager.GetFile(missingFileUrl)
            Dim candidateFile As Media.MediaFile = Media.FileManager.GetFile(candidateFileUrl)
            Dim allMatch As Boolean = True

            Dim differencesStr As String = ""
            ' Artist and title are compared as one combined tag, ignoring case.
            If String.Compare(candidateFile(Media.TagCode.ArtistAndTitle), mf(Media.TagCode.ArtistAndTitle), StringComparison.OrdinalIgnoreCase) = 0 Then
                differencesStr &= "; " & Localisation.GetTranslation("Floc.msg.ArtTitMatch", "Artist, Title match")
            Else
                allMatch = False
                differencesStr &= "; " & Localisation.GetTranslation("Floc.msg.orignal", "original") & "=" & mf(Media.TagCode.ArtistAndTitle) & ", " & Localisation.GetTranslation("Floc.msg.replwith", "replace with") & "=" & candidateFile(Media.TagCode.ArtistAndTitle)
            End If
            If candidateFile.FileSizeAdjusted = mf.FileSizeAdjusted Then
                differencesStr &= "; " & Localisation.GetTranslation("Floc.msg.SizeMatch", "Sizes match")
            Else
                allMatch = False
                differencesStr &= "; " & Localisation.GetTranslation("Floc.msg.orignalSiz", "original size") & "=" & mf.FileSizeAdjusted & ", " & Localisation.GetTranslation("Floc.msg.replwith", "replace with") & "=" & candidateFile.FileSizeAdjusted
            End If
            ' Substring(2) strips the leading "; ". Example: matching titles with different sizes
            ' give "Artist, Title match; original size=..., replace with=...".
            differences(index) = If(allMatch, Localisation.GetTranslation("Floc.msg.AllMatch", "Artist, Title and Size match"), differencesStr.Substring(2))
            ' Only this row is redrawn, and the redraw reads the values just stored.
            fileList.InvalidateGridItem(index)
        End SyncLock
    End Sub
    Private Sub actionButton_Click(sender As Object, e As EventArgs)
        ' Both buttons are disabled first so the lists cannot be filled twice before the panel
        ' closes.
        actionButton.Enabled = False
        closeButton.Enabled = False
        ' Only rows that are both ticked and located are handed over, in row order, keeping the
        ' two public lists in step.
        For i As Int32 = 0 To locatedUrls.Length - 1
            If checked(i) Then
                If locatedUrls(i).IsEmpty = False Then
                    SelectedMissingUrls.Add(missingUrls(i))
                    ReplacementUrls.Add(locatedUrls(i))
                End If
            End If
        Next
        OnPanelClosing(DialogResult.OK)
    End Sub
    Private Sub closeButton_Click(sender As Object, e As EventArgs)
        ' Closes without filling the public lists, so the caller gets empty lists.
        OnPanelClosing(DialogResult.Cancel)
    End Sub

End Class
