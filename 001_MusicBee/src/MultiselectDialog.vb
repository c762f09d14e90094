' Lets the user pair library tracks whose files are missing with files found on disk, then reports
' the checked pairs as two parallel lists. Rows live in parallel arrays indexed like missingFiles.
' A background thread scans folders for candidates, and StartMatching narrows them by file name,
' then size, then artist and title. SpreadFoundFile then records each pair under a lock on
' existingTracks, so a found file is not given to two rows. StreamPlaylist detects a playlist
' stream's format from its first line and keeps its tracks in memory, and ContentLayoutKey pairs a
' layout with an optional view name.
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Xml
Imports MusicBee.Media

Partial Friend NotInheritable Class MissingFileLocatorDialog

    ''' <summary>
    ''' Filled only by ButtonOK_Clicked, in row order, so entry k here and entry k in
    ''' ReplacementFiles form one pair; Cancel leaves both lists untouched.
    ''' </summary>
    Public ReadOnly OriginalFiles As New List(Of FilePath2)
    Public ReadOnly ReplacementFiles As New List(Of FilePath2)

    ''' <summary>
    ''' Background worker running AutoLocateFiles; kept so that a Stop click can abort it.
    ''' </summary>
    Private gThread As Thread
    Private m_CloseInteractor As Integer

    ''' <summary>
    ''' When True, AutoLocateFiles leaves out files the library already holds as audio tracks; when
    ''' False, every readable file with a wanted extension is kept.
    ''' </summary>
    Private searchForFiles As Boolean
    ''' <summary>
    ''' missingFiles, isFileMatched, newFiles and newStatus are parallel, and index i is one grid
    ''' row: the missing path, whether its pairing is checked, the located path (empty until one is
    ''' found) and the differences text.
    ''' </summary>
    Private missingFiles As List(Of FilePath2)
    Private isFileMatched As Boolean()
    Private newFiles As FilePath2()
    Private newStatus As String()
    ''' <summary>
    ''' Found files already assigned to some row, compared with PathComparer2. It is also the lock
    ''' object, because SpreadFoundFile is reached both from the worker thread and from click
    ''' handlers.
    ''' </summary>
    Private ReadOnly existingTracks As New HashSet(Of FilePath2)(PathComparer2.Instance)
    ''' <summary>
    ''' Also acts as the start button's state: ButtonStart_Click compares the caption with this text
    ''' to decide whether to start or stop.
    ''' </summary>
    Private ReadOnly START_TEXT As String = Localiser.GetText("Floc.msg.StartSear", "Start Auto-Match")

    ''' <summary>
    ''' Columns in the order they are handed to the grid below; only sub-items 1 to 5 get text from
    ''' ListGetItemText.
    ''' </summary>
    Private ReadOnly col_placeholder As New GridControlBase.ListColumn()
    Private ReadOnly col_orig As New GridControlBase.ListColumn()
    Private ReadOnly col_placeholder2 As New GridControlBase.ListColumn()
    Private ReadOnly col_new As New GridControlBase.ListColumn()
    Private ReadOnly col_placeholder3 As New GridControlBase.ListColumn()
    Private ReadOnly col_status As New GridControlBase.ListColumn()
    Private ReadOnly col_placeholder4 As New GridControlBase.ListColumn()

    ''' <summary>
    ''' Builds the grid columns and callbacks and wires the buttons, with layout suspended while the
    ''' controls are configured.
    ''' </summary>
    Public Sub New(ofrmOwner As MissingFilesForm)
        SuspendLayout()
        'This call is required by the Windows Form Designer.
        InitializeComponent()

        labelOfml._themeSet.hac = BarImageRenderer.SkinColors.xtr.xue
        labelOfml.Text = Localiser.GetText("Floc.msg.Safactbtl", "Click the '...' button to manually locate a file or click ""Start Auto-Match"" to have MusicBee locate the files.")
        btnStart.Text = START_TEXT
        col_placeholder.rcl = ""
        col_placeholder.rct(CheckBoxControl2.TextInset)
        col_orig.rcl = Localiser.GetText("Floc.msg.origfil", "original filename")
        col_orig.rcp = 180
        col_placeholder2.rcl = ""
        col_placeholder2.rcp = 170
        col_new.rcl = Localiser.GetText("Floc.msg.locatfil", "located filename")
        col_new.rcp = 180
        col_placeholder3.rcl = ""
        col_placeholder3.rcp = 170
        col_status.rcl = Localiser.GetText("Floc.msg.differen", "differences")
        col_status.rcp = 200
        col_placeholder4.rct(25)

        lvwMatches.qnn = New GridControlBase.ListColumn() {col_placeholder, col_orig, col_placeholder2, col_new, col_placeholder3, col_status, col_placeholder4}
        lvwMatches.qox = False
        ' The grid asks these three methods for each row's text and check state, and they read and
        ' write the parallel arrays.
        lvwMatches.SetCallbacks(New RangeLabelHandler(AddressOf ListGetItemText), New IndexPredicate(AddressOf ListGetItemChecked), New IndexedBoolHandler(AddressOf ListSetItemChecked))

        ResizeAndTheme()
        m_CloseInteractor = lvwMatches.qvd(15, btnCancel)
        btnOK.ApplyButtonType(ArrangeMode.Ok)
        btnCancel.ApplyButtonType(ArrangeMode.Cancel)
        ResumeLayout()

        ' Escape on the owning form then acts like the Cancel button.
        ofrmOwner.CancelButton = btnCancel
        AddHandler btnOK.Click, AddressOf ButtonOK_Clicked
        AddHandler btnCancel.Click, AddressOf ButtonCancel_Clicked
        AddHandler btnStart.Click, AddressOf ButtonStart_Click
    End Sub

#Region "Control Events"

    ''' <summary>
    ''' Toggles between starting and stopping the search, using the button caption as its state.
    ''' Starting runs AutoLocateFiles on a background thread. Stopping aborts that thread and
    ''' restores the caption and cursor here, because an aborted worker does not reach
    ''' AutoLocateFiles_Finished.
    ''' </summary>
    Private Sub ButtonStart_Click(sender As Object, e As EventArgs)
        If btnStart.Text = START_TEXT Then
            btnStart.Text = Localiser.GetText("Main.btn.Stop",
                                              "Stop")

            lvwMatches.Cursor = Cursors.WaitCursor
            ' The bar runs from 10 to about 66 while folders are scanned and from 66 to 100 while
            ' matching.
            TaskbarIntegration.SetProgressValue(10)
            gThread = New Thread(AddressOf AutoLocateFiles) With {
                .IsBackground = True
            }
            gThread.Start()
        Else
            ' The thread may already have finished, in which case only the UI is reset.
            If Not (gThread Is Nothing) Then
                If gThread.IsAlive Then
                    gThread.Abort()
                End If
            End If
            lvwMatches.Cursor = Cursors.Default
            btnStart.Text = START_TEXT
        End If
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. It gathers every unchecked row, scans for readable files with one
    ''' of the wanted extensions, and hands rows and files to StartMatching. Controls are updated
    ''' only through Program.InvokeOnUi, because they belong to the UI thread.
    ''' </summary>
    Private Sub AutoLocateFiles()
        Dim libraryTrack As MediaFile = Nothing
        Try
            Dim statusText As String = Nothing
            ' store the file types they should match
            Dim needle_extensions As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            ' filematch candidates list
            Dim in_possibleMatches As New List(Of KeyValuePair(Of Integer, FilePath2))
            Dim in_possibleMatches_directories As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            ' Only unchecked rows are searched. Each one adds its path, its (index, path) pair and
            ' its extension, so a .flac row accepts only .flac candidates.
            For i As Integer = 0 To missingFiles.Count - 1
                If Not isFileMatched(i) Then
                    in_possibleMatches_directories.Add(missingFiles(i).GetNormalized())
                    in_possibleMatches.Add(New KeyValuePair(Of Integer, FilePath2)(i, missingFiles(i)))
                    needle_extensions.Add(missingFiles(i).GetExtension())
                End If
            Next

            Dim out_songList As List(Of FileSnapshot) = New List(Of FileSnapshot)()
            ' The closure reads statusText when it runs, so reassigning statusText and invoking it
            ' again shows the new message.
            Dim setStatusInvoker As MethodInvoker =
                    Sub() lblStatus.Text = statusText

            ' Each scanned file adds dblIncrement. Whenever the rounded total changes, the bar
            ' moves to 10 plus that value and the increment shrinks by 5%, so later steps need
            ' ever more files. Past 55 the increment becomes zero, so the bar stops near 66, where
            ' matching takes over. Starting at 0.001, the first step comes after roughly 500
            ' files.
            Dim intProgress As Integer = 0
            Dim dblProgress As Double = 0
            Dim dblIncrement As Double = 0.001
            Dim intNewValue As Integer
            For Each dirPath As String In in_possibleMatches_directories
                ' The path's last character is dropped for the status text.
                statusText = String.Format(Localiser.GetText("Floc.msg.SearDisc",
                                                             "Searching {0} for music files..."),
                                           dirPath.Substring(0, dirPath.Length - 1))
                Program.InvokeOnUi(setStatusInvoker)
                For Each snapshot As FileSnapshot In FileServices.FileServices.FileSearch.yri(CType(dirPath, FolderPath), Nothing, FileServices.SearchOption.AllFolders, True)
                    If TagReader.gfb(snapshot.Location) Then
                        ' With searchForFiles set, a file the library already has as an audio
                        ' track is skipped. OrElse ensures libraryTrack is read only after
                        ' TryGetTrack succeeded.
                        If Not searchForFiles OrElse Not TrackLibrary.TryGetTrack(snapshot.Location, libraryTrack) OrElse Not libraryTrack.HasAudioCategory() Then
                            If needle_extensions.Contains(snapshot.Location.GetExtension()) Then
                                out_songList.Add(snapshot)
                            End If
                        End If
                    End If
                    dblProgress += dblIncrement
                    intNewValue = CInt(dblProgress)
                    If intNewValue <> intProgress Then
                        intProgress = intNewValue
                        TaskbarIntegration.SetProgressValue(10 + intNewValue)
                        If intNewValue > 55 Then
                            dblIncrement = 0
                        Else
                            dblIncrement *= 0.95
                        End If
                    End If
                Next
            Next

            TaskbarIntegration.SetProgressValue(66)
            statusText = Localiser.GetText("Floc.msg.MatchFiles",
                                           "Searching for matching files...")
            Program.InvokeOnUi(setStatusInvoker)

            ' True makes StartMatching advance the taskbar from 66 toward 100 and reset it at the
            ' end.
            StartMatching(in_possibleMatches, out_songList, True)
            Program.InvokeOnUi(New MethodInvoker(AddressOf AutoLocateFiles_Finished))
        Catch ex As ThreadAbortException
        Catch
            ' Any failure other than an abort, which the Stop click already handled, still
            ' restores the UI through AutoLocateFiles_Finished.
            Program.InvokeOnUi(New MethodInvoker(AddressOf AutoLocateFiles_Finished))
        End Try
    End Sub

    Protected Overrides Sub OnResized()
        PositionBottomControls()
        Invalidate()
    End Sub

    ''' <summary>
    ''' Stretches the grid to the form width minus equal margins and right-aligns the Cancel button
    ''' with the grid.
    ''' </summary>
    Private Sub PositionBottomControls()
        lvwMatches.ItemWidth = Width - lvwMatches.LeftEdge * 2 - 2
        btnCancel.LeftEdge = lvwMatches.RightEdge - btnCancel.ItemWidth
    End Sub

    ''' <summary>
    ''' Sub-items 1 and 2 split the missing path into folder and name, 3 and 4 do the same for the
    ''' located path, and 5 shows the differences. Unlocated rows and every other column fall
    ''' through to an empty string.
    ''' </summary>
    Private Function ListGetItemText(index As Integer, subItem As Integer) As String
        Select Case subItem
            Case 1
                Return missingFiles(index).GetDirectory().ToString()
            Case 2
                Return missingFiles(index).GetFileName()
            Case 3
                If Not newFiles(index).IsEmpty() Then
                    Return newFiles(index).GetDirectory().ToString()
                End If
            Case 4
                If Not newFiles(index).IsEmpty() Then
                    Return newFiles(index).GetFileName()
                End If
            Case 5
                If newStatus(index) IsNot Nothing Then
                    Return newStatus(index)
                End If
        End Select
        Return ""
    End Function

    Private Function ListGetItemChecked(index As Integer) As Boolean
        Return isFileMatched(index)
    End Function

    ''' <summary>
    ''' Check clicks on rows with no located file are ignored, in both directions.
    ''' </summary>
    Private Sub ListSetItemChecked(index As Integer, value As Boolean)
        If Not newFiles(index).IsEmpty() Then
            isFileMatched(index) = value
        End If
    End Sub

    ''' <summary>
    ''' Lets the user pick one row's replacement by hand. It then reruns matching for the other
    ''' unlocated rows from the same original folder, against the files beside the picked one.
    ''' </summary>
    Private Sub ButtonLocate_Click(sender As Object, e As EventArgs)
        Dim button As HoverButton = CType(sender, HoverButton)
        Dim rowIndex As Integer = lvwMatches.aoha + CInt(button.Tag)
        lvwMatches.aohb = rowIndex
        DirectCast(lvwMatches, GridControlBase).Cursor = Cursors.Default
        Dim orig As FilePath2 = missingFiles(rowIndex)
        Dim origFolder As FolderPath = orig.GetDirectory()
        Dim choice As FilePath2 = DragDropUtil.alph(Me, Localiser.GetText("Main.menu.RFiInCS", "Choose the source file..."), origFolder)
        ' An empty path means the picker was closed without a choice.
        If choice.IsEmpty() Then Return
        btnOK.EnabledFlag = True
        Dim affected As Boolean
        ' Locked because a running auto-match may be adding to the same set.
        SyncLock existingTracks
            affected = existingTracks.Contains(choice)
        End SyncLock

        If affected Then
            MessageDialog.ShowInformation("""" & choice.GetFileName() & """ has already been matched to another missing file")
            Return
        End If
        ' Cleared first because SpreadFoundFile ignores checked rows; without this, a manual pick
        ' could not replace an automatic one.
        isFileMatched(rowIndex) = False
        SpreadFoundFile(rowIndex, orig, choice)
        Dim in_possibleMatches As List(Of KeyValuePair(Of Integer, FilePath2)) = New List(Of KeyValuePair(Of Integer, FilePath2))()
        For i As Integer = 0 To missingFiles.Count - 1
            ' Only rows still without a located file are retried, so existing pairings stay.
            If missingFiles(i).GetDirectory() = origFolder AndAlso newFiles(i).IsEmpty() Then
                in_possibleMatches.Add(New KeyValuePair(Of Integer, FilePath2)(i, missingFiles(i)))
            End If
        Next

        ' Candidates come from the picked file's folder only, not its subfolders, and this smaller
        ' search shows no progress.
        StartMatching(in_possibleMatches, FileServices.FileServices.FileSearch.yrg(choice.GetDirectory(), Nothing, FileServices.SearchOption.TopFolderOnly), False)
    End Sub

    ''' <summary>
    ''' Pairs missing paths with found files in narrowing passes and records accepted pairs with
    ''' SpreadFoundFile. A name, size or tag key shared by two found files is stored as an empty
    ''' path, so ambiguous keys never yield a pair. Candidates are walked from last to first so
    ''' RemoveAt does not shift those still to visit.
    ''' </summary>
    Private Sub StartMatching(in_possibleMatches As List(Of KeyValuePair(Of Integer, FilePath2)), out_songList As List(Of FileSnapshot), showProgress As Boolean)
        If in_possibleMatches.Count > 0 Then
            ' 34 points are spread over the candidates so the bar goes from 66 to 100; with 4
            ' candidates each adds 8.5. Each candidate adds once: either when dropped in the size
            ' pass or when handled in the tag pass.
            Dim progress_per_item As Double = 34 / in_possibleMatches.Count
            Dim operation_done As Double = 66
            Dim batchId2dit As Dictionary(Of FilePath2, FileSnapshot)
            Dim batchId2ltOut As Dictionary(Of FilePath2, FilePath2)
            Dim reservedLtOut As HashSet(Of FilePath2)
            Dim fn2ltIn As Dictionary(Of String, FilePath2)
            batchId2dit = New Dictionary(Of FilePath2, FileSnapshot)(out_songList.Count, PathComparer2.Instance)
            batchId2ltOut = New Dictionary(Of FilePath2, FilePath2)(PathComparer2.Instance)
            reservedLtOut = New HashSet(Of FilePath2)(PathComparer2.Instance)
            fn2ltIn = New Dictionary(Of String, FilePath2)(StringComparer.OrdinalIgnoreCase)
            ' Indexes found files by path and by file name. A name seen twice, such as two
            ' different 01.mp3 files, becomes an empty entry so it cannot decide a match.
            For Each ltOut As FileSnapshot In out_songList
                Dim fn As String = ltOut.Location.GetFileName()
                If fn2ltIn.ContainsKey(fn) Then
                    fn2ltIn(fn) = FilePath2.Empty
                Else
                    fn2ltIn.Add(fn, ltOut.Location)
                End If
                batchId2dit(ltOut.Location) = ltOut
            Next

            ' Name pass: a candidate whose file name maps to a single found file gets that file as
            ' its provisional pairing, and the file is reserved.
            For i As Integer = in_possibleMatches.Count - 1 To 0 Step -1
                With in_possibleMatches(i)
                    Dim ltModified As FilePath2 = .Value
                    Dim ltLibrary As FilePath2
                    If fn2ltIn.TryGetValue(ltModified.GetFileName(), ltLibrary) AndAlso Not ltLibrary.IsEmpty() Then
                        reservedLtOut.Add(ltLibrary)
                        batchId2ltOut.Add(ltModified, ltLibrary)
                    End If
                End With
            Next

            If in_possibleMatches.Count > 0 Then
                ' Extensions of the candidates still in play; recomputed after the size pass,
                ' since removals may shrink it.
                Dim extensions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Dim refreshExtensions As MethodInvoker =
                    Sub()
                        extensions.Clear()
                        For j As Integer = 0 To in_possibleMatches.Count - 1
                            extensions.Add(in_possibleMatches(j).Value.GetExtension())
                        Next
                    End Sub
                refreshExtensions.Invoke()

                ' Size index over found files with a wanted extension; a size shared by two files
                ' becomes empty, as with names.
                Dim size2ltOut As New Dictionary(Of Long, FilePath2)()
                For Each snapshot As FileSnapshot In batchId2dit.Values
                    If extensions.Contains(snapshot.Location.GetExtension()) Then
                        If size2ltOut.ContainsKey(snapshot.Size) Then
                            size2ltOut(snapshot.Size) = FilePath2.Empty
                        Else
                            size2ltOut.Add(snapshot.Size, snapshot.Location)
                        End If
                    End If
                Next

                ' Size pass, using the library's recorded size of the missing file. A size of 0
                ' means none is known, so the candidate waits for the tag pass unchanged. A unique
                ' same-extension size match is consumed so no other candidate can use it. It
                ' confirms an agreeing name pairing, drops the candidate on disagreement, or
                ' becomes the pairing if there was none. A candidate without a usable size match
                ' is dropped.
                For i As Integer = in_possibleMatches.Count - 1 To 0 Step -1
                    With in_possibleMatches(i)
                        Dim ltModified As FilePath2 = .Value
                        Dim fileSize As Long = TrackLibrary.GetTrack(ltModified).GetFileSizeValue()
                        If fileSize <> 0L Then
                            Dim ltLibrary As FilePath2
                            If size2ltOut.TryGetValue(fileSize, ltLibrary) AndAlso Not ltLibrary.IsEmpty() Then
                                If String.Compare(ltLibrary.GetExtension(), .Value.GetExtension(), StringComparison.OrdinalIgnoreCase) = 0 Then
                                    size2ltOut.Remove(fileSize)
                                    Dim ltMustBeRemovedModde As FilePath2
                                    If batchId2ltOut.TryGetValue(ltModified, ltMustBeRemovedModde) Then
                                        If ltMustBeRemovedModde <> ltLibrary Then
                                            in_possibleMatches.RemoveAt(i)
                                            If showProgress Then
                                                operation_done += progress_per_item
                                                TaskbarIntegration.SetProgressValue(CInt(operation_done))
                                            End If
                                        End If
                                    Else
                                        reservedLtOut.Add(ltLibrary)
                                        batchId2ltOut.Add(ltModified, ltLibrary)
                                    End If
                                    Continue For
                                End If
                            End If
                            in_possibleMatches.RemoveAt(i)
                            If showProgress Then
                                operation_done += progress_per_item
                                TaskbarIntegration.SetProgressValue(CInt(operation_done))
                            End If
                        End If
                    End With
                Next

                If in_possibleMatches.Count > 0 Then
                    refreshExtensions.Invoke()

                    ' Tag pass index: artist plus title of each reserved found file (one paired in
                    ' an earlier pass). Duplicates become empty, and files with neither tag are
                    ' left out.
                    Dim fn2wdi As New Dictionary(Of String, FilePath2)(StringComparer.OrdinalIgnoreCase)
                    For Each wdit As FileSnapshot In batchId2dit.Values
                        If extensions.Contains(wdit.Location.GetExtension()) AndAlso reservedLtOut.Contains(wdit.Location) Then
                            Dim tags As MediaFile = TrackLibrary.GetTrack(wdit.Location)
                            Dim artistTitleTags As String = tags.GetTagValue(TagCode.Artist) & tags.GetTagValue(TagCode.Title)
                            If artistTitleTags.Length > 0 Then
                                If fn2wdi.ContainsKey(artistTitleTags) Then
                                    fn2wdi(artistTitleTags) = FilePath2.Empty
                                Else
                                    fn2wdi.Add(artistTitleTags, wdit.Location)
                                End If
                            End If
                        End If
                    Next
                    Dim sha1_in_possibleMatches As New List(Of FilePath2)
                    For i As Integer = 0 To in_possibleMatches.Count - 1
                        sha1_in_possibleMatches.Add(in_possibleMatches(i).Value)
                    Next
                    Dim in_possibleMatches_sha1s As Dictionary(Of FilePath2, MediaFile) =
                        ScanService.ScanFiles(sha1_in_possibleMatches, False, Nothing).ahuq()
                    For i As Integer = in_possibleMatches.Count - 1 To 0 Step -1
                        With in_possibleMatches(i)
                            Dim ltModified As FilePath2 = .Value
                            Dim tags As MediaFile = Nothing
                            ' The scan result supplies each candidate's tags and size. A candidate
                            ' absent from it, or with size 0, simply gets its name or size
                            ' pairing, if any.
                            If (Not in_possibleMatches_sha1s.TryGetValue(ltModified, tags)) OrElse tags.GetFileSizeValue() = 0L Then
                                Dim ltLibrary As FilePath2
                                If batchId2ltOut.TryGetValue(ltModified, ltLibrary) Then
                                    SpreadFoundFile(.Key, ltModified, ltLibrary)
                                End If
                            Else
                                Dim artistTitleTags As String = tags.GetTagValue(TagCode.Artist) & tags.GetTagValue(TagCode.Title)
                                Dim ltBatchId As FilePath2
                                ' Otherwise a pair is accepted only if a unique same-extension
                                ' file with equal artist and title is also the file chosen in the
                                ' earlier passes. Its tag key is removed so it serves one
                                ' candidate.
                                If fn2wdi.TryGetValue(artistTitleTags, ltBatchId) AndAlso Not ltBatchId.IsEmpty() Then
                                    If String.Compare(ltBatchId.GetExtension(), .Value.GetExtension(), StringComparison.OrdinalIgnoreCase) = 0 Then
                                        fn2wdi.Remove(artistTitleTags)
                                        Dim ltLibrary As FilePath2
                                        If batchId2ltOut.TryGetValue(ltModified, ltLibrary) AndAlso ltLibrary = ltBatchId Then
                                            SpreadFoundFile(.Key, ltModified, ltBatchId)
                                        End If
                                    End If
                                End If
                            End If

                            If showProgress Then
                                operation_done += progress_per_item
                                TaskbarIntegration.SetProgressValue(CInt(operation_done))
                            End If
                        End With
                    Next
                End If
            End If
        End If
        ' Progress is reset only when this call was driving it.
        If showProgress Then
            TaskbarIntegration.ScheduleProgressReset(True, False)
        End If
    End Sub

    ''' <summary>
    ''' Records library as the located file for row strIndex and builds its differences text, all
    ''' under the existingTracks lock. A checked row is left alone. The row's previous located file
    ''' is released first, then the new one is claimed; if another row already holds it, the row's
    ''' arrays stay as they were.
    ''' </summary>
    Private Sub SpreadFoundFile(strIndex As Integer, modified As FilePath2, library As FilePath2)
        SyncLock existingTracks
            If isFileMatched(strIndex) Then Return
            If Not newFiles(strIndex).IsEmpty() Then
                existingTracks.Remove(newFiles(strIndex))
            End If
            If existingTracks.Add(library) Then
                isFileMatched(strIndex) = True
                newFiles(strIndex) = library

                Dim ltOrigin As MediaFile = TrackLibrary.GetTrack(modified)
                Dim ltTarget As MediaFile = TrackLibrary.GetTrack(library)
                Dim allMatch As Boolean = True
                Dim strOut As String = ""
                ' Tags are compared case-insensitively on the combined artist-and-title value.
                If String.Compare(ltTarget.GetTagValue(TagCode.ArtistAndTitle), ltOrigin.GetTagValue(TagCode.ArtistAndTitle), StringComparison.OrdinalIgnoreCase) = 0 Then
                    strOut &= "; " & Localiser.GetText("Floc.msg.ArtTitMatch", "Artist, Title match")
                Else
                    allMatch = False
                    strOut &= "; " & Localiser.GetText("Floc.msg.orignal", "original") & "=" & ltOrigin.GetTagValue(
                        TagCode.ArtistAndTitle) &
                               ", " & Localiser.GetText("Floc.msg.replwith", "replace with") & "=" & ltTarget.GetTagValue(
                        TagCode.ArtistAndTitle)
                End If
                If ltTarget.GetScaledFileSize() = ltOrigin.GetScaledFileSize() Then
                    strOut &= "; " & Localiser.GetText("Floc.msg.SizeMatch", "Sizes match")
                Else
                    allMatch = False
                    strOut &= "; " & Localiser.GetText("Floc.msg.orignalSiz", "original size") & "=" & ltOrigin.GetScaledFileSize() &
                               ", " & Localiser.GetText("Floc.msg.replwith", "replace with") & "=" & ltTarget.GetScaledFileSize()
                End If
                ' Differences are built as fragments prefixed by "; ", and Substring(2) drops the
                ' first separator. With matching tags but different sizes, for example, the text
                ' starts "Artist, Title match; original size=".
                newStatus(strIndex) =
                    If(allMatch,
                       Localiser.GetText("Floc.msg.AllMatch",
                                         "Artist, Title and Size match"),
                       strOut.Substring(2)
                    )
                lvwMatches.qvi(strIndex)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Disables both buttons so the result is not raised twice. It then copies each checked row
    ''' that has a located file into the two public lists, in row order.
    ''' </summary>
    Private Sub ButtonOK_Clicked(sender As Object, e As EventArgs)
        btnOK.EnabledFlag = False
        btnCancel.EnabledFlag = False
        For i As Integer = 0 To newFiles.Length - 1
            If isFileMatched(i) AndAlso Not newFiles(i).IsEmpty() Then
                OriginalFiles.Add(missingFiles(i))
                ReplacementFiles.Add(newFiles(i))
            End If
        Next

        RaiseDialogResult(DialogResult.OK)
    End Sub

    Private Sub ButtonCancel_Clicked(sender As Object, e As EventArgs)
        RaiseDialogResult(DialogResult.Cancel)
    End Sub

    ''' <summary>
    ''' Runs on the UI thread after the worker ends, restoring the caption and cursor and enabling
    ''' OK. With no missing rows there is nothing to confirm, so the user is told and the dialog
    ''' closes as cancelled.
    ''' </summary>
    Private Sub AutoLocateFiles_Finished()
        btnStart.Text = START_TEXT
        btnOK.EnabledFlag = True
        DirectCast(lvwMatches, GridControlBase).Cursor = Cursors.Default
        lblStatus.Text = ""
        DirectCast(lvwMatches, GridControlBase).Cursor = Cursors.Default
        If missingFiles.Count = 0 Then
            btnOK.EnabledFlag = False
            MessageDialog.ShowInformation(Localiser.GetText("Floc.msg.NoMissFil",
                                                            "No missing files detected"))
            RaiseDialogResult(DialogResult.Cancel)
        End If
    End Sub

#End Region
End Class


''' <summary>
''' A playlist held in memory: the stream constructor parses it once into _batchPaths, and the track
''' accessors hand out that same list.
''' </summary>
Friend NotInheritable Class StreamPlaylist
    Inherits PlaylistFile

    Private _batchPaths As New List(Of MediaFile)()

    Public Sub New(Optional playlistName As String = Nothing)
        Me.__nfea56110e4032ae24d9a3db4(playlistName)
    End Sub

    ''' <summary>
    ''' Detects the format from the first line and hands the rest of the stream to the matching
    ''' reader; the stream is disposed at the end.
    ''' </summary>
    Public Sub New(stream As Stream,
                   Optional defaultFolder As FolderPath = Nothing)
        Using stream
            ' The first line is read one byte at a time so reading stops right after the line
            ' feed, leaving the rest for the format readers. At most 4096 bytes are taken. A CR
            ' before the LF is dropped, so LF and CRLF endings give the same text.
            Dim buffer As Byte() = New Byte(4095) {}
            Dim length As Integer = 0
            Do
                If stream.Read(buffer, length, 1) <= 0 Then
                    Exit Do
                End If
                If buffer(length) = 10 Then
                    If length > 0 AndAlso buffer(length - 1) = 13 Then
                        length -= 1
                    End If
                    Exit Do
                End If
                length += 1
            Loop While length <> 4096
            Dim firstLine As String = Encoding.UTF8.GetString(buffer, 0, length)
            buffer = Nothing
            ' If the first line has no text, no reader runs and the track list stays empty.
            If Not String.IsNullOrEmpty(firstLine) Then
                ' PLS is read as ISO-8859-1, and its header line is already consumed, so the
                ' reader starts at the first entry.
                If String.Compare(firstLine, "[Playlist]", StringComparison.OrdinalIgnoreCase) = 0 Then
                    Format = PlaylistFormat.Pls
                    Using reader As New StreamReader(stream, Encoding.GetEncoding("ISO-8859-1"))
                        ReadPlsTracks(reader, _batchPaths, PlaylistFile.bar.StreamUrls)
                        Return
                    End Using
                End If
                ' Formats are tried in this order, and M3U is the fallback for anything
                ' unrecognised.
                If firstLine.StartsWith("<?xml ", StringComparison.OrdinalIgnoreCase) Then
                    Format = PlaylistFormat.Xspf
                    ReadXspfTracks(New MarkupTokenizer(stream), _batchPaths, PlaylistFile.bar.StreamUrls)
                    Return
                End If
                If firstLine.StartsWith("<asx ", StringComparison.OrdinalIgnoreCase) Then
                    Format = PlaylistFormat.Asx
                    Using reader As New StreamReader(stream)
                        ReadAsxTracks(reader, _batchPaths, PlaylistFile.bar.StreamUrls)
                        Return
                    End Using
                End If
                If firstLine.StartsWith("<wpl ", StringComparison.OrdinalIgnoreCase) Then
                    Format = PlaylistFormat.Wpl
                    Using reader As New XmlTextReader(stream)
                        ' External resolution is turned off for WPL input.
                        reader.XmlResolver = Nothing
                        ReadWplTracks(reader, _batchPaths, PlaylistFile.bar.StreamUrls)
                        Return
                    End Using
                End If
                Format = PlaylistFormat.M3u
                ' M3U receives the already-consumed first line so it is not lost.
                ReadM3uTracks(stream, Encoding.UTF8, defaultFolder, _batchPaths, PlaylistFile.bar.StreamUrls, firstLine)
            End If
        End Using
    End Sub

#Region "Not Implemented"

    ''' <summary>
    ''' None of these settings is kept: getters return fixed neutral values and setters discard
    ''' their argument.
    ''' </summary>
    Public Overrides Function GetTitle() As String
        Return ""
    End Function

    Public Overrides Sub SetTitle(value As String)
    End Sub

    Public Overrides Function GetKeepBackup() As Boolean
        Return False
    End Function

    Public Overrides Sub SetKeepBackup(value As Boolean)
    End Sub

    Public Overrides Function __n2f96619170ab5981d2efac72() As List(Of KeyValuePair(Of String, List(Of ColumnDefinition)))
        Return Nothing
    End Function

    Public Overrides Sub SetGroups(value As List(Of KeyValuePair(Of String, List(Of ColumnDefinition))))
    End Sub

    Public Overrides Function GetSortMode() As SortMode
        Return SortMode.None
    End Function

    Public Overrides Sub SetSortMode(value As SortMode)
    End Sub

    Public Overrides Function GetSortColumns() As SortColumn()
        Return Nothing
    End Function

    Public Overrides Sub SetSortColumns(value As SortColumn())
    End Sub

    Public Overrides Function GetMainTag() As TagCode
        Return TagCode.None
    End Function

    Public Overrides Sub SetMainTag(value As TagCode)
    End Sub

    Public Overrides Function GetIsHidden() As Boolean
        Return False
    End Function

    Public Overrides Sub __ncbe82f6fd12a2fb277212536(value As Boolean)
    End Sub

    Public Overrides Function GetLayout() As ContentLayoutKey
        Return New ContentLayoutKey()
    End Function

    Public Overrides Sub SetLayout(value As ContentLayoutKey)
    End Sub

    Public Overrides Function HasGroupedTracks() As Boolean
        Return False
    End Function

    Public Overrides Function CanGroupTracks() As Boolean
        Return False
    End Function

#End Region

    Public Overrides Function IsRemovable() As Boolean
        Return True
    End Function

    Public Overrides Sub Load()
    End Sub

    Public Overrides Function GetChildren() As List(Of MediaNode2)
        Return New List(Of MediaNode2)()
    End Function

    ''' <summary>
    ''' Projects the in-memory tracks to their paths in playlist order.
    ''' </summary>
    Public Overrides Function GetTrackPaths() As List(Of FilePath2)
        Dim paths As New List(Of FilePath2)(_batchPaths.Count)
        For Each track As MediaFile In _batchPaths
            paths.Add(track.Path)
        Next
        Return paths
    End Function

    Public Overrides Function GetPathArray() As FilePath2()
        Return GetTrackPaths().ToArray()
    End Function

    ''' <summary>
    ''' These return the live list itself, so a caller's changes alter the playlist; the arguments
    ''' are ignored.
    ''' </summary>
    Public Overrides Function GetTracks3(Optional state As TriState = TriState.UseDefault) As List(Of MediaFile)
        Return _batchPaths
    End Function

    Public Overrides Function GetTracks2([option] As FileServices.SearchOption) As List(Of MediaFile)
        Return _batchPaths
    End Function

    Public Overrides Function GetCachedTracks() As List(Of MediaFile)
        Return _batchPaths
    End Function

    ''' <summary>
    ''' Replaces rather than clears the list, so lists handed out earlier keep their old contents.
    ''' </summary>
    Public Sub ResetTracks()
        _batchPaths = New List(Of MediaFile)()
    End Sub

    Public Sub AddTrack(track As MediaFile)
        _batchPaths.Add(track)
    End Sub

    Public Overrides Sub AppendTracks(tracks As IList(Of MediaFile))
        _batchPaths.AddRange(tracks)
    End Sub

    ''' <summary>
    ''' Scans from the end so RemoveAt does not skip entries; every entry with a matching path is
    ''' removed, duplicates included.
    ''' </summary>
    Public Overrides Sub RemoveTracks(ParamArray tracks As MediaFile())
        For Each track As MediaFile In tracks
            For i As Integer = _batchPaths.Count - 1 To 0 Step -1
                If _batchPaths(i).Path = track.Path Then
                    _batchPaths.RemoveAt(i)
                End If
            Next
        Next
    End Sub

    Public Overrides Sub ReorderTracks(order As IList(Of Integer))
        ' The reordered list replaces the old one, so earlier handed-out lists are detached.
        _batchPaths = DragDropUtil.alno(_batchPaths, order)
    End Sub

    ''' <summary>
    ''' Writes the current tracks with WriteBinary, overwriting any existing file because of
    ''' FileMode.Create.
    ''' </summary>
    Public Overrides Sub Save()
        Using fileStream As FileStream = DriveMediaSource.CreateWriteStream(Location.tnm, FileMode.Create)
            WriteBinary(fileStream, _batchPaths)
        End Using
    End Sub

    ''' <summary>
    ''' Only replaces the in-memory list with a copy of trackList, and Nothing empties it; no file
    ''' is written here.
    ''' </summary>
    Public Overrides Sub Save(trackList As List(Of MediaFile))
        If trackList Is Nothing Then
            _batchPaths = New List(Of MediaFile)()
            Return
        End If
        _batchPaths = New List(Of MediaFile)(trackList)
    End Sub
End Class


''' <summary>
''' A content layout plus an optional view name. An empty name is stored as Nothing, so the two mean
''' the same.
''' </summary>
Friend Structure ContentLayoutKey
    Public ReadOnly Layout As ContentLayout
    Public ReadOnly ViewName As String

    Public Sub New(value As ContentLayout)
        Layout = value
    End Sub

    Public Sub New(value As ContentLayout, name As String)
        Layout = value
        ViewName = If(String.IsNullOrEmpty(name), Nothing, name)
    End Sub

    ''' <summary>
    ''' True only for the artwork layout with no named view.
    ''' </summary>
    Public Function IsDefaultArtwork() As Boolean
        Return Layout = ContentLayout.Artwork AndAlso ViewName Is Nothing
    End Function

    ''' <summary>
    ''' SmallAlbumAndTracks and Thumbnail have direct counterparts; every other mode falls back to
    ''' TrackDetail.
    ''' </summary>
    Public Shared Function FromLegacy(mode As ThumbnailMode) As ContentLayoutKey
        Dim selected As ContentLayout
        Select Case mode
            Case ThumbnailMode.SmallAlbumAndTracks
                selected = ContentLayout.AlbumAndTracks
            Case ThumbnailMode.Thumbnail
                selected = ContentLayout.NowPlaying
            Case Else
                selected = ContentLayout.TrackDetail
        End Select
        Return New ContentLayoutKey(selected)
    End Function
End Structure
