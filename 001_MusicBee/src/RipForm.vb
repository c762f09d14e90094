' Drives a CD ripping window: it lists the tracks of the disc in the selected drive, fills album
' and track fields from CD-Text and online lookups, and then rips the tracks. After ripping it can
' verify them against AccurateRip, and it encodes, tags and adds the files to the library. Control
' runs from LoadDisc or a device insert to ReadDisc, which starts LookupDisc on a background
' thread. The UI callbacks of LookupDisc, ApplyAlbumResult and SearchArtwork move _stage to Ready
' and may start StartRip by themselves. StartRip builds a RipJob and hands RipTracks to
' BackgroundRunner; RipTracks rips, queues EncodeTrack work and loops while the AccurateRip report
' asks for a retry, and RipCompleted then calls FinishRip. Drive events hooked by
' AttachDriveHandlers and all background methods reach the grid only through Program.InvokeOnUi,
' while shared fields such as _ripTasks, the failure counters and _isClosing tie the threads
' together.
Imports System.Media
Imports System.Text
Imports System.Threading
Imports MusicBee.Media

Partial Friend NotInheritable Class RipForm

    ''' <summary>
    ''' Public flag that StartRip sets and that FinishRip, StopThreads, a drive removal, an empty
    ''' drive selection and the cancel path clear; while it is true, OnDeviceEvent ignores disc
    ''' inserts.
    ''' </summary>
    Public IsRipping As Boolean = False
    Private ReadOnly _hostForm As ReportForm
    ''' <summary>
    ''' Set at the end of LoadDisc; until then DriveComboBox_SelectedIndexChanged ignores the index
    ''' changes that LoadDisc makes while it fills the list.
    ''' </summary>
    Private _isInitialised As Boolean = False
    ''' <summary>
    ''' Set by ReleaseTempFiles; the UI callbacks posted from LookupDisc, SearchArtwork and
    ''' RipCompleted check it and do nothing once the form is closing.
    ''' </summary>
    Private _isClosing As Boolean = False
    ''' <summary>
    ''' Gate for the Start button: TrackGrid_CheckedChanged re-enables Start only while this is
    ''' true, and the lookup and artwork callbacks set it once the disc is ready.
    ''' </summary>
    Private _canStart As Boolean = True
    ''' <summary>
    ''' Written on the rip thread: OK before each verify report, Cancel when a pass had rip
    ''' failures, or whatever AccurateRipResultsForm returned; RipTracks branches on it to retry,
    ''' cancel or stop.
    ''' </summary>
    Private _accurateRipResult As DialogResult
    ''' <summary>
    ''' Guards DetachDriveHandlers so the nine drive callbacks are removed at most once for each
    ''' attach.
    ''' </summary>
    Private _driveHandlersAttached As Boolean = False
    ''' <summary>
    ''' Auto only when LoadDisc was given a drive and RipSettings.AutoRipOnInsert is on; in that
    ''' mode the LookupDisc and SearchArtwork callbacks call StartRip by themselves.
    ''' </summary>
    Private _autoRipMode As AutoRipMode
    ''' <summary>
    ''' Message id looked up by name in the constructor and answered in WndProc.
    ''' </summary>
    Private ReadOnly _queryCancelAutoPlayMessage As UInteger
    ''' <summary>
    ''' _drive follows the combo box and device events and can become Nothing; _ripDrive is the copy
    ''' taken when a rip starts, and RipTracks and EncodeTrack read through it.
    ''' </summary>
    Private _drive As CdDrive
    Private _ripDrive As CdDrive
    ''' <summary>
    ''' True while LookupDisc downloads AccurateRip entries; while it is set, SearchArtwork keeps
    ''' Start disabled and shows a searching message.
    ''' </summary>
    Private _isQueryingAccurateRip As Boolean = False
    ''' <summary>
    ''' Nothing when the query failed or has not run, empty when the disc is not on AccurateRip;
    ''' RipTracks verifies only when this holds at least one entry.
    ''' </summary>
    Private _accurateRipEntries As List(Of LabelledRange)
    ''' <summary>
    ''' Background threads for the artwork search and the disc lookup; StopThreads aborts both, and
    ''' starting a new lookup aborts the old one first.
    ''' </summary>
    Private _artworkThread As Thread = Nothing
    Private _lookupThread As Thread = Nothing
    ''' <summary>
    ''' Set only when a lookup returned exactly one album. Auto-rip needs it, so a disc with several
    ''' matches or none never starts a rip by itself.
    ''' </summary>
    Private _metadataRetrieved As Boolean = False
    ''' <summary>
    ''' Idle after ResetDisc, SearchingArtwork while the artwork thread runs, and Ready once the
    ''' tags, plus the artwork when it is searched for, are in place; the AccurateRip callback
    ''' auto-starts only from Ready.
    ''' </summary>
    Private _stage As RipStage = RipStage.Idle
    ''' <summary>
    ''' Id returned by BackgroundRunner.ajwh in StartRip; StopThreads passes it to ajwj.
    ''' </summary>
    Private _ripTaskId As Integer = 0
    Private ReadOnly _clearPictureMenuItem As ScreenAwareMenuItem
    ''' <summary>
    ''' Failure counters for the current run. _ripFailures rises through SetTrackError and a False
    ''' result from RipTracks, _verifyFailures through read errors and rip exceptions, and
    ''' _encodeFailures once per output row of a failed EncodeTrack. FinishRip and RipCompleted
    ''' report success only when all three are zero.
    ''' </summary>
    Private _ripFailures As Integer = 0
    Private _verifyFailures As Integer = 0
    Private _encodeFailures As Integer = 0
    ''' <summary>
    ''' Tasks of the current pass only; RipTracks clears this list at the start of each pass,
    ''' retries included.
    ''' </summary>
    Private ReadOnly _ripTasks As New List(Of RipTask)
    ''' <summary>
    ''' Tasks of the first pass. Later retry passes copy their WAV path and state into the matching
    ''' entry, so volume analysis sees one task per output file.
    ''' </summary>
    Private ReadOnly _allRipTasks As New List(Of RipTask)
    ''' <summary>
    ''' True only on the Encode Selected path. In that case AnalyseVolume calls FinishRip itself,
    ''' because WaitForEncoding skips FinishRip when volume leveling runs.
    ''' </summary>
    Private _isEncodingSelected As Boolean = False
    ''' <summary>
    ''' The running job; the drive callbacks add its _startIndex to the drive track index to find
    ''' the grid row.
    ''' </summary>
    Private _ripJob As RipJob
    ''' <summary>
    ''' Zero until the first TrackStarted event of a rip sets it; ReportProgress measures elapsed
    ''' time from it.
    ''' </summary>
    Private _ripStartTicks As Long
    Private _currentRipTitle As String
    ''' <summary>
    ''' Progress counters in sectors. When SecureRead is on, both count each sector twice, so the
    ''' two stay comparable in ReportProgress.
    ''' </summary>
    Private _sectorsRead As Integer
    Private _totalSectors As Integer
    ''' <summary>
    ''' Running average of the predicted total rip time, and the number of samples in it; the count
    ''' stops at 10.
    ''' </summary>
    Private _averageEstimateMs As Double
    Private _estimateSamples As Integer
    ''' <summary>
    ''' Raised at the start of every RipTracks call and passed to ReadTrack and ReadTracks.
    ''' </summary>
    Private _ripSession As Integer = 0
    ''' <summary>
    ''' Time of the last ReadDisc that did its work; MinValue lets the first call through the
    ''' two-second debounce.
    ''' </summary>
    Private _lastDiscLoad As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Chooser shown when a lookup returns several albums; ResetDisc and StartRip unhook it and
    ''' dispose it.
    ''' </summary>
    Private _albumSelector As ListEditorDialog = Nothing
    ''' <summary>
    ''' Column objects kept so the constructor can set them up before handing the array to the grid.
    ''' </summary>
    Private ReadOnly _checkColumn As New GridControlBase.ListColumn()
    Private ReadOnly _numberColumn As New GridControlBase.ListColumn()
    Private ReadOnly _artistColumn As New GridControlBase.ListColumn()
    Private ReadOnly _titleColumn As New GridControlBase.ListColumn()
    Private ReadOnly _timeColumn As New GridControlBase.ListColumn()
    Private ReadOnly _statusColumn As New GridControlBase.ListColumn()
    ''' <summary>
    ''' These localised texts are cached because they are compared later. CloseButton_Click matches
    ''' row statuses that start with the ripping, verifying or encoding text, and SearchArtwork
    ''' keeps the status label when it holds one of the two AccurateRip messages.
    ''' </summary>
    Private ReadOnly _dragArtworkText As String = Localiser.GetText("Rip.msg.dahorctp", "drag artwork here or right click to paste")
    Private ReadOnly _discNotOnAccurateRipText As String = Localiser.GetText("Rip.msg.dnoA", "disc not on AccurateRip")
    Private ReadOnly _unableToQueryAccurateRipText As String = Localiser.GetText("Rip.msg.utqA", "unable to query AccurateRip")
    Private ReadOnly _rippingText As String = Localiser.GetText("Rip.msg.ripping", "ripping")
    Private ReadOnly _verifyingText As String = Localiser.GetText("Rip.msg.verifying", "verifying")
    Private ReadOnly _encodingText As String = Localiser.GetText("Rip.msg.encoding", "encoding")
    Private ReadOnly _verifyFailedText As String = Localiser.GetText("Rip.msg.vefa", "verify failed")
    ''' <summary>
    ''' Close button caption while a rip or encode runs; CloseButton_Click compares the caption with
    ''' this exact string, spaces included, to tell that state apart.
    ''' </summary>
    Private ReadOnly _cancelButtonText As String = " " & Localiser.agbs & " "
    ''' <summary>
    ''' State for spreading the album artist to the tracks: Enter records the text, TextChanged
    ''' rewrites the matching track artists, and EditEnded stops it.
    ''' </summary>
    Private _isEditingArtist As Boolean = False
    Private _previousArtistText As String = Nothing

    ''' <summary>
    ''' Builds the grid columns, aligns the labels and wires every event handler; Start stays
    ''' disabled until LoadDisc and ReadDisc load a disc.
    ''' </summary>
    Public Sub New(hostForm As ReportForm)
        _hostForm = hostForm
        InitializeComponent()
        _checkColumn.rcl = ""
        _checkColumn.rct(CheckBoxControl2.TextInset)
        _numberColumn.rcl = "#"
        _numberColumn.rct(DisplayScale.ScaleHorizontal(28))
        _artistColumn.rco = "artistCol"
        _artistColumn.rcl = "track artist"
        _artistColumn.rcp = 130
        _titleColumn.rco = "trackNameCol"
        _titleColumn.rcl = "track title"
        _titleColumn.rcp = 198
        _timeColumn.rco = "timeCol"
        _timeColumn.rcl = " time"
        _timeColumn.rcp = 45
        _statusColumn.rco = "statusCol"
        _statusColumn.rcl = "status"
        _statusColumn.rcp = 155
        ' The order of this array fixes the cell indexes the row code uses with qyb: 2 is artist,
        ' 3 is title and 5 is status.
        trackGrid.qnn = New GridControlBase.ListColumn() {_checkColumn, _numberColumn, _artistColumn, _titleColumn, _timeColumn, _statusColumn}
        publisherLabel.Text = Localiser.GetFieldLabel(CType(73, TagCode), "publisher") & ":"
        If Localiser.agbl Then
            publisherLabel.Text = publisherLabel.Text.ToLower()
        End If
        Localiser.ApplyTranslations("Rip", Me.Controls)
        ResizeAndTheme()
        statusLabel._themeSet.hac = BarImageRenderer.SkinColors.xtr.xue
        noDiscLabel._themeSet = BarImageRenderer.SkinColors.xrl
        driveComboBox.LeftEdge = driveLabel.RightEdge + 3
        artworkBox.Text = _dragArtworkText
        ' All seven field labels share one left edge: the value amoe gives for them, plus a
        ' 4-pixel gap, measured back from the album artist box.
        Dim labelWidth As Integer = FormBase.amoe(New TooltipControl() {albumArtistLabel, albumLabel, composerLabel, publisherLabel, genreLabel, discNumberLabel, outputLabel})
        Dim labelLeft As Integer = CType(albumArtistTextBox, ScrollHost).LeftEdge - labelWidth - 4
        albumArtistLabel.LeftEdge = labelLeft
        albumLabel.LeftEdge = labelLeft
        composerLabel.LeftEdge = labelLeft
        publisherLabel.LeftEdge = labelLeft
        genreLabel.LeftEdge = labelLeft
        discNumberLabel.LeftEdge = labelLeft
        ' The disc count box follows the 'of' label, and the year box is right-aligned with the
        ' album artist box, with its label just to its left.
        discOfLabel.LeftEdge = CType(discNumberTextBox, ScrollHost).RightEdge + 6
        CType(discCountTextBox, ScrollHost).LeftEdge = discOfLabel.RightEdge
        CType(yearTextBox, ScrollHost).LeftEdge = CType(albumArtistTextBox, ScrollHost).RightEdge - CType(yearTextBox, ScrollHost).ItemWidth
        yearLabel.LeftEdge = CType(yearTextBox, ScrollHost).LeftEdge - yearLabel.ItemWidth - 3
        outputLabel.LeftEdge = labelLeft
        perDiscOption.LeftEdge = perTrackOption.RightEdge + 8
        ejectCheckBox.LeftEdge = whenDoneLabel.RightEdge + 8
        playSoundCheckBox.LeftEdge = ejectCheckBox.RightEdge + 10
        CType(driveSettingsButton, TooltipControl).Font = Fonts.SmallFont
        statusLabel.Font = Fonts.BoldFont
        genreTextBox.ajxs = TagVocabulary.GetTagValues()(CType(59, TagCode))
        genreTextBox.ajxt = True
        genreTextBox.ajxv = AutoCompleteMode.Suggest
        selectAllCheckBox.Checked = True
        selectAllCheckBox.LeftEdge = trackGrid.LeftEdge + 5
        ' The HDCD option is enabled only when hdcd.exe resolves in the AppEnvironment.adil
        ' folder; DecodeHdcd runs that same file.
        hdcdCheckBox.SetEnabled(FileServices.FileServices.FileService.ypv(TempFiles.ResolveFile(CType(AppEnvironment.adil, FolderPath), "hdcd.exe")))
        ' Artwork right-click menu: ArtworkMenu_Searching supplies the query, ArtworkMenu_Found
        ' shows the result, and a Clear Picture item is added below.
        artworkBox.ContextMenuStrip = New TrackContextMenu(artworkBox, New SessionEventHandler(AddressOf ArtworkMenu_Searching), New ItemEventHandler(AddressOf ArtworkMenu_Found), Nothing)
        Dim artworkMenu As TrackContextMenu = DirectCast(artworkBox.ContextMenuStrip, TrackContextMenu)
        _clearPictureMenuItem = New ScreenAwareMenuItem(Localiser.GetText("Rip.menu.ClPi", "Clear Picture"), New EventHandler(AddressOf ClearPicture_Click))
        artworkMenu.AddItem(_clearPictureMenuItem)
        trackGrid.qvd(64, ejectCheckBox)
        startButton.EnabledFlag = False
        startButton.ApplyButtonLayout(ArrangeMode.Default)
        closeButton.ApplyButtonType(ArrangeMode.Close)
        ' Enter triggers Start; OnShown later sets the close button as the cancel button.
        hostForm.AcceptButton = startButton
        ' WndProc treats a zero id as never matching.
        _queryCancelAutoPlayMessage = FileServices.yct("QueryCancelAutoPlay")
        ' Start stays unavailable until ReadDisc finds checked tracks.
        _canStart = False
        ' Disc inserts and removals arrive through OnDeviceEvent.
        DeviceRegistry.AddDeviceEventHandler(New DeviceRegistry.DeviceEventHandler(AddressOf OnDeviceEvent))
        driveComboBox.skk(New EventHandler(AddressOf DriveComboBox_SelectedIndexChanged))
        AddHandler perTrackOption.Click, AddressOf PerTrackOption_Click
        AddHandler perDiscOption.Click, AddressOf PerDiscOption_Click
        AddHandler albumArtistTextBox.Enter, AddressOf AlbumArtistTextBox_Enter
        albumArtistTextBox.ajyk(New TextBoxControl.CellEditHandler(AddressOf AlbumArtistTextBox_TextChanged))
        albumArtistTextBox.ajym(New TextBoxControl.clc(AddressOf AlbumArtistTextBox_EditEnded))
        trackGrid.qpx(New ItemCheckEventHandler(AddressOf TrackGrid_ItemCheck))
        trackGrid.qpz(New GridControlBase.amb(AddressOf TrackGrid_CheckedChanged))
        trackGrid.qrh(New MouseEventHandler(AddressOf TrackGrid_MouseDown))
        trackGrid.qqj(New GridControlBase.alv(AddressOf TrackGrid_EditKey))
        AddHandler driveSettingsButton.Click, AddressOf DriveSettingsButton_Click
        AddHandler selectAllCheckBox.Click, AddressOf SelectAllCheckBox_Click
        AddHandler encodeSelectedButton.Click, AddressOf EncodeSelectedButton_Click
        AddHandler closeButton.Click, AddressOf CloseButton_Click
        AddHandler startButton.Click, AddressOf StartButton_Click
    End Sub

    ''' <summary>
    ''' Aborts the artwork and lookup threads if they are alive. When a rip is running, it also
    ''' clears IsRipping, resets taskbar progress and passes _ripTaskId to BackgroundRunner.ajwj.
    ''' Callers reset the buttons and fields themselves.
    ''' </summary>
    Private Sub StopThreads()
        If _artworkThread IsNot Nothing AndAlso _artworkThread.IsAlive Then
            _artworkThread.Abort()
            _artworkThread = Nothing
        End If
        If _lookupThread IsNot Nothing AndAlso _lookupThread.IsAlive Then
            _lookupThread.Abort()
            _lookupThread = Nothing
        End If
        If IsRipping Then
            IsRipping = False
            TaskbarIntegration.ScheduleProgressReset(False, False)
            BackgroundRunner.ajwj(_ripTaskId)
        End If
    End Sub

    ''' <summary>
    ''' Called as the form closes. It sets _isClosing first so that late background callbacks skip
    ''' the UI, saves the two completion options, and hands the temp WAV of any task still ripping
    ''' to yqe; errors there are swallowed.
    ''' </summary>
    Public Sub ReleaseTempFiles()
        _isClosing = True
        RipSettings.EjectCdOnCompletion = ejectCheckBox.Checked
        RipSettings.PlaySoundOnCompletion = playSoundCheckBox.Checked
        Try
            For Each task As RipTask In _ripTasks
                If task._state = RipTaskState.Ripping Then
                    FileServices.FileServices.FileService.yqe(task._wavFile, True)
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reads the disc at once when the drive chosen by LoadDisc is ready; otherwise the form waits
    ''' for an insert event.
    ''' </summary>
    Public Sub OnShown()
        _hostForm.CancelButton = closeButton
        albumArtistTextBox.FocusControl()
        If _drive IsNot Nothing AndAlso _drive.IsDeviceReady() Then
            ReadDisc()
        End If
    End Sub

    ''' <summary>
    ''' Fills the drive list and restores saved options. With no drive given, the first ready slot
    ''' becomes _drive, because once _drive is set the later slots only match by identity. Auto-rip
    ''' mode is decided from the argument before that search, so a drive found here still rips
    ''' manually.
    ''' </summary>
    Public Sub LoadDisc(drive As CdDrive)
        _drive = drive
        _autoRipMode = If(Not RipSettings.AutoRipOnInsert OrElse drive Is Nothing, AutoRipMode.Manual, AutoRipMode.Auto)
        driveComboBox.slq()
        driveComboBox.sls()
        Dim selectedIndex As Integer = 0
        Dim index As Integer = 0
        For Each slot As CdDrive In DeviceRegistry.GetDriveSlots()
            driveComboBox.slt(slot)
            If _drive IsNot Nothing Then
                If slot Is _drive Then
                    selectedIndex = index
                End If
            ElseIf slot.IsDeviceReady() Then
                selectedIndex = index
                _drive = slot
            End If
            index += 1
        Next
        driveComboBox.aohy = driveComboBox.sld()
        driveComboBox.aoie = selectedIndex
        driveComboBox.slr()
        ' Per-track and per-disc are exclusive. Select-all is enabled only per track, since in
        ' per-disc mode TrackGrid_ItemCheck keeps every audio row checked.
        perTrackOption.aoju = RipSettings.SaveIndividualTracks
        perDiscOption.aoju = Not perTrackOption.aoju
        selectAllCheckBox.EnabledFlag = perTrackOption.aoju
        ejectCheckBox.Checked = RipSettings.EjectCdOnCompletion
        playSoundCheckBox.Checked = RipSettings.PlaySoundOnCompletion
        minimiseCheckBox.Checked = Settings.AutoMinimiseForm
        If _drive IsNot Nothing Then
            noDiscLabel.SetEnabled(False)
        Else
            noDiscLabel.SetEnabled(True)
            noDiscLabel.Text = Localiser.GetText("Rip.msg.NCil", "No CD is loaded")
        End If
        ' The auto-complete lists come from existing library values, and 'Various Artists' is
        ' always offered for the album artist.
        albumArtistTextBox.ajxu = True
        albumArtistTextBox.ajxv = AutoCompleteMode.Suggest
        Dim artists As New List(Of String)(AppState.hsq(TagCode.Artist))
        If Not artists.Contains("Various Artists") Then
            artists.Add("Various Artists")
        End If
        albumArtistTextBox.ajxs = artists.ToArray()
        albumTextBox.ajxu = True
        albumTextBox.ajxv = AutoCompleteMode.Suggest
        albumTextBox.ajxs = AppState.hsq(TagCode.Album)
        composerTextBox.ajxt = True
        composerTextBox.ajxv = AutoCompleteMode.Suggest
        composerTextBox.ajxs = AppState.hsq(TagCode.Composer)
        publisherTextBox.ajxv = AutoCompleteMode.Suggest
        publisherTextBox.ajxs = AppState.hsq(TagCode.Publisher)
        genreTextBox.ajxs = TagVocabulary.GetTagValues()(CType(59, TagCode))
        genreTextBox.ajxt = True
        genreTextBox.ajxv = AutoCompleteMode.Suggest
        ' From here on, drive combo changes are acted on.
        _isInitialised = True
    End Sub

    ''' <summary>
    ''' Answering the QueryCancelAutoPlay message with 1 asks the shell not to start AutoPlay for an
    ''' inserted disc; every other message goes to the base form.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        If m.Msg = _queryCancelAutoPlayMessage AndAlso _queryCancelAutoPlayMessage <> 0 Then
            m.Result = New IntPtr(1)
            Return
        End If
        MyBase.WndProc(m)
    End Sub

    ''' <summary>
    ''' On insert, unless a rip is running, it selects the drive in the combo box and reads the
    ''' disc. Removal of the selected drive detaches handlers, stops threads, clears the disc and
    ''' returns the buttons to their idle state.
    ''' </summary>
    Private Sub OnDeviceEvent(args As LibraryProfilePair)
        Dim action As DeviceAction = args.Profile
        Select Case action
            Case DeviceAction.Inserted
                If IsRipping Then
                    Exit Select
                End If
                _drive = args.Library
                ' The drive is found by reference; if it is not listed, the combo selection stays
                ' as it was.
                For i As Integer = 0 To driveComboBox.sld() - 1
                    If DirectCast(driveComboBox(i), CdDrive) Is _drive Then
                        driveComboBox.aoie = i
                        Exit For
                    End If
                Next
                noDiscLabel.SetEnabled(False)
                ReadDisc()
            Case DeviceAction.Removed
                ' A disc removed from another drive leaves the selected drive and its rip alone.
                If args.Library IsNot _drive Then Exit Select
                ' Handlers are removed while _drive still refers to the removed drive; _drive is
                ' cleared last.
                DetachDriveHandlers()
                StopThreads()
                ResetDisc()
                ' The 'removed' notice appears only while the combo box still shows that drive.
                If driveComboBox.aoif Is _drive Then
                    noDiscLabel.SetEnabled(True)
                    noDiscLabel.Text = Localiser.GetText("Rip.msg.Chbr", "CD has been removed")
                End If
                _canStart = False
                IsRipping = False
                Me.Cursor = Cursors.Default
                startButton.Text = Localiser.GetText("Rip.btn.StRi", "Start Rip")
                startButton.EnabledFlag = False
                closeButton.Text = Localiser.agbr
                _drive = Nothing
        End Select
    End Sub

    ''' <summary>
    ''' Returns the form to an empty disc. It clears the stage, metadata and AccurateRip state,
    ''' closes any album selector, empties all text fields and the grid, and hands the WAV of each
    ''' task still ripping to yqe before dropping all tasks. It leaves _drive and the Start button
    ''' as they are.
    ''' </summary>
    Private Sub ResetDisc()
        _stage = RipStage.Idle
        _metadataRetrieved = False
        _isQueryingAccurateRip = False
        _accurateRipEntries = Nothing
        If _albumSelector IsNot Nothing Then
            ' The result handler is unhooked before disposal, so the selector no longer calls
            ' AlbumSelector_Result.
            _albumSelector.RemoveResultHandler(New ListEditorDialog.ResultHandler(AddressOf AlbumSelector_Result))
            _albumSelector.Dispose()
            _albumSelector = Nothing
        End If
        artworkBox.CurrentImage = Nothing
        artworkBox.Text = _dragArtworkText
        albumArtistTextBox.Text = ""
        albumTextBox.Text = ""
        composerTextBox.Text = ""
        publisherTextBox.Text = ""
        genreTextBox.Text = ""
        discNumberTextBox.Text = ""
        discCountTextBox.Text = ""
        yearTextBox.Text = ""
        trackGrid.__nfaa4735e26e9f2f6504cc52d()
        For Each task As RipTask In _ripTasks
            If task._state = RipTaskState.Ripping Then
                FileServices.FileServices.FileService.yqe(task._wavFile, True)
            End If
        Next
        _ripTasks.Clear()
        trackGrid.qvh()
        encodeSelectedButton.SetEnabled(False)
        statusLabel.SetEnabled(False)
        selectAllCheckBox.EnabledFlag = False
    End Sub

    ''' <summary>
    ''' After LoadDisc, picking a drive with no disc clears everything and disables Start. Picking a
    ''' ready drive makes it _drive and reads it, subject to the two-second debounce in ReadDisc.
    ''' </summary>
    Private Sub DriveComboBox_SelectedIndexChanged(sender As Object, e As EventArgs)
        If _isInitialised Then
            Dim drive As CdDrive = DirectCast(driveComboBox.aoif, CdDrive)
            startButton.Text = Localiser.GetText("Rip.btn.StRi", "Start Rip")
            closeButton.Text = Localiser.agbr
            If Not drive.IsDeviceReady() Then
                ' Detach runs before _drive is cleared, since it unregisters from _drive.
                DetachDriveHandlers()
                _drive = Nothing
                ResetDisc()
                noDiscLabel.SetEnabled(True)
                noDiscLabel.Text = Localiser.GetText("Rip.msg.NCil", "No CD is loaded")
                _canStart = False
                IsRipping = False
                startButton.EnabledFlag = False
                Return
            End If
            _drive = drive
            noDiscLabel.SetEnabled(False)
            ReadDisc()
        End If
    End Sub

    ''' <summary>
    ''' Runs when the artwork menu starts a search. No tags are passed, the query is built from the
    ''' album artist and album boxes, and the box shows a wait cursor and message until
    ''' ArtworkMenu_Found runs.
    ''' </summary>
    Private Sub ArtworkMenu_Searching(sender As Object, e As TagEditEventArgs)
        Me.Update()
        e.Tags = Nothing
        e.Fields = ArtSearchService.ArtworkSearchApi.fjp(albumArtistTextBox.Text, albumTextBox.Text)
        artworkBox.Cursor = Cursors.WaitCursor
        artworkBox.Text = Localiser.GetText("Rip.msg.sein", "searching internet...")
    End Sub

    ''' <summary>
    ''' The search result can arrive after the form is disposed, in which case nothing is touched;
    ''' an empty result only clears the text.
    ''' </summary>
    Private Sub ArtworkMenu_Found(sender As Object, e As ItemEventArgs)
        If Not Me.IsDisposed Then
            artworkBox.Cursor = Cursors.Default
            artworkBox.Text = ""
            If e.Source IsNot Nothing Then
                artworkBox.SetImageData(e.Source)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Both options save the choice at once, so the filename template that CreateMediaFile picks
    ''' follows the radio buttons.
    ''' </summary>
    Private Sub PerTrackOption_Click(sender As Object, e As EventArgs)
        selectAllCheckBox.EnabledFlag = True
        RipSettings.SaveIndividualTracks = True
    End Sub

    Private Sub PerDiscOption_Click(sender As Object, e As EventArgs)
        selectAllCheckBox.EnabledFlag = False
        RipSettings.SaveIndividualTracks = False
    End Sub

    ''' <summary>
    ''' Snapshot taken on focus; TextChanged compares the track artists with it.
    ''' </summary>
    Private Sub AlbumArtistTextBox_Enter(sender As Object, e As EventArgs)
        _isEditingArtist = True
        _previousArtistText = albumArtistTextBox.Text
    End Sub

    ''' <summary>
    ''' Each keystroke renames the track artists that still equal the previous album artist,
    ''' ignoring case, and then moves the snapshot forward. Typing 'Abbas' over 'Abba' turns rows
    ''' reading 'abba' into 'Abbas' and leaves rows with other artists alone.
    ''' </summary>
    Private Sub AlbumArtistTextBox_TextChanged(sender As Object, e As TrackChangedEventArgs)
        If _isEditingArtist Then
            For i As Integer = 0 To trackGrid.qth() - 1
                Dim row As GridControlBase.GridRow = trackGrid.qtg(i)
                If String.Compare(row.qyb(2).qxu(), _previousArtistText, StringComparison.OrdinalIgnoreCase) = 0 Then
                    row.qyb(2).qxv(albumArtistTextBox.Text)
                End If
            Next
            _previousArtistText = albumArtistTextBox.Text
        End If
    End Sub

    Private Sub AlbumArtistTextBox_EditEnded(sender As Object, e As TrackChangedEventArgs)
        _isEditingArtist = False
    End Sub

    ''' <summary>
    ''' Rows whose track fails IsTrackPresent can never be checked. In per-disc mode an uncheck is
    ''' reverted with a message, since StartRip takes every such track in that mode anyway.
    ''' </summary>
    Private Sub TrackGrid_ItemCheck(sender As Object, e As ItemCheckEventArgs)
        If Not _drive.IsTrackPresent(e.Index) Then
            e.NewValue = CheckState.Unchecked
            Return
        End If
        If perDiscOption.aoju AndAlso e.NewValue <> CheckState.Checked Then
            e.NewValue = CheckState.Checked
            MessageDialog.ShowInformation(Localiser.GetText("Rip.msg.Ycsitwrpd", "You cannot select individual tracks when ripping 'file per disc with cuesheet'"))
        End If
    End Sub

    ''' <summary>
    ''' Start follows the number of checked rows, but only once the disc is ready.
    ''' </summary>
    Private Sub TrackGrid_CheckedChanged(sender As Object, e As IndexEventArgs)
        If _canStart Then
            startButton.EnabledFlag = trackGrid.quj() > 0
        End If
    End Sub

    ''' <summary>
    ''' A click in the artist (2) or title (3) column selects that row and starts editing the cell;
    ''' quk returning -1 in agoo is treated as no row hit.
    ''' </summary>
    Private Sub TrackGrid_MouseDown(sender As Object, e As MouseEventArgs)
        Dim hit As GridRowInfo = trackGrid.quk(e)
        If hit.agoo <> -1 Then
            Dim column As Integer = hit.agoq
            If column = 2 OrElse column = 3 Then
                trackGrid.aohb = hit.agoo
                trackGrid.quy(hit.agoo, hit.agoq)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keyboard moves while editing. Tab walks artist, then title, then the next row's artist, and
    ''' stops at the last title; any other edit key walks backwards and stops at row 0's artist. The
    ''' default handling is always cancelled. Example: Tab on row 2's title moves to row 3's artist.
    ''' </summary>
    Private Sub TrackGrid_EditKey(sender As Object, e As KeyCancelEventArgs)
        e.Cancel = True
        If e.Key = Keys.Tab Then
            If e.Column = 3 Then
                If e.Row = trackGrid.qth() - 1 Then
                    Return
                End If
                e.Column = 2
                e.Row += 1
            Else
                e.Column = 3
            End If
        ElseIf e.Column = 2 Then
            If e.Row = 0 Then
                Return
            End If
            e.Column = 3
            e.Row -= 1
        Else
            e.Column = 2
        End If
        trackGrid.aohb = e.Row
        trackGrid.quy(e.Row, e.Column)
    End Sub

    Private Sub ClearPicture_Click(sender As Object, e As EventArgs)
        artworkBox.CurrentImage = Nothing
    End Sub

    ''' <summary>
    ''' Applies the album chosen in the selector under a wait cursor and shows any error. This path
    ''' never sets _metadataRetrieved, so a chosen album does not auto-start a rip.
    ''' </summary>
    Private Sub AlbumSelector_Result(sender As Object, result As Object)
        Me.Cursor = Cursors.WaitCursor
        Try
            ApplyAlbumResult(DirectCast(result, ArtSearchService.AlbumSearchResult))
        Catch ex As Exception
            ErrorLog.ShowStartupError(ex, Nothing)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' After a settings change, a ready drive that is searching and has no AccurateRip entries yet
    ''' gets a fresh AccurateRip-only lookup with no metadata fetch, replacing any lookup still
    ''' running.
    ''' </summary>
    Private Sub DriveSettingsButton_Click(sender As Object, e As EventArgs)
        Using dialog As New cku(New Point(_hostForm.Left + 10, _hostForm.Top + 30))
            If dialog.admb(Me) = DialogOutcome.Changed Then
                Dim drive As CdDrive = DirectCast(driveComboBox.aoif, CdDrive)
                If drive IsNot Nothing AndAlso drive.IsSearching AndAlso drive.IsDeviceReady() AndAlso _accurateRipEntries Is Nothing Then
                    If _lookupThread IsNot Nothing AndAlso _lookupThread.IsAlive Then
                        _lookupThread.Abort()
                    End If
                    _lookupThread = New Thread(New ParameterizedThreadStart(AddressOf LookupDisc)) With {.IsBackground = True}
                    _lookupThread.Start(New RipRequest(False, True))
                End If
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Applies the select-all state to every row, then calls qvh once for the whole grid.
    ''' </summary>
    Private Sub SelectAllCheckBox_Click(sender As Object, e As EventArgs)
        For i As Integer = 0 To trackGrid.qth() - 1
            trackGrid.qtj(i, selectAllCheckBox.Checked)
        Next
        trackGrid.qvh()
    End Sub

    ''' <summary>
    ''' Re-encodes tasks left VerifyFailed whose first output row still passes qxz; in per-track
    ''' mode FinishRip has already called qya(False) on the other rows. Counters reset, the drive
    ''' handlers are reattached, and the encodes run on a TaskQueue that WaitForEncoding waits on in
    ''' the background. When nothing qualifies, FinishRip runs at once.
    ''' </summary>
    Private Sub EncodeSelectedButton_Click(sender As Object, e As EventArgs)
        Me.Cursor = Cursors.WaitCursor
        _isEncodingSelected = True
        encodeSelectedButton.EnabledFlag = False
        startButton.EnabledFlag = False
        closeButton.Text = _cancelButtonText
        Me.Update()
        _ripFailures = 0
        _verifyFailures = 0
        _encodeFailures = 0
        AttachDriveHandlers()
        Try
            Dim tasks As New List(Of RipTask)
            For Each task As RipTask In _ripTasks
                ' The first output id of a task is its grid row.
                Dim row As GridControlBase.GridRow = trackGrid.qtg(task._trackOutputIds(0))
                If task._state = RipTaskState.VerifyFailed AndAlso row.qxz() Then
                    tasks.Add(task)
                End If
            Next
            If tasks.Count = 0 Then
                FinishRip()
            Else
                Dim queue As New TaskQueue(AppSettings2.EncodingThreadCount, AppSettings2.EncodingPriority, False)
                queue.EnqueueTasks(New FilterHandler(AddressOf EncodeTrack), tasks, -1, Nothing, Nothing, Nothing)
                BackgroundRunner.ajwh(New FilterHandler(AddressOf WaitForEncoding), queue, Nothing, Nothing, Nothing, False, Nothing, Nothing)
            End If
        Catch ex As ThreadAbortException
        Catch ex As Exception
            ErrorLog.ShowStartupError(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Background wait for the Encode Selected queue. With volume leveling, AnalyseVolume runs here
    ''' and calls FinishRip itself because _isEncodingSelected is set; otherwise FinishRip is posted
    ''' to the UI. An abort stops the queue workers.
    ''' </summary>
    Private Function WaitForEncoding(state As Object) As Boolean
        Dim queue As TaskQueue = DirectCast(state, TaskQueue)
        Try
            queue.WaitForWorkers()
            If RipSettings.CalcVolumeLeveling Then
                AnalyseVolume(_allRipTasks)
            Else
                Program.InvokeOnUi(New MethodInvoker(AddressOf FinishRip))
            End If
        Catch ex As ThreadAbortException
            If queue IsNot Nothing Then
                queue.AbortAll()
            End If
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Focus leaves the edit fields before StartRip reads them. SaveIndividualTracks is set from
    ''' the radio buttons because CreateMediaFile picks its filename template from it.
    ''' </summary>
    Private Sub StartButton_Click(sender As Object, e As EventArgs)
        ejectCheckBox.FocusControl()
        RipSettings.SaveIndividualTracks = perTrackOption.aoju
        RipSettings.EjectCdOnCompletion = ejectCheckBox.Checked
        RipSettings.PlaySoundOnCompletion = playSoundCheckBox.Checked
        Settings.AutoMinimiseForm = minimiseCheckBox.Checked
        StartRip()
    End Sub

    ''' <summary>
    ''' The caption decides the action. The cancel caption, meaning a rip is running, or 'Stop', set
    ''' by ApplyAlbumResult during lookup and artwork search, stops the work and keeps the form
    ''' open. Any other caption closes the form with Cancel.
    ''' </summary>
    Private Sub CloseButton_Click(sender As Object, e As EventArgs)
        If closeButton.Text = _cancelButtonText OrElse closeButton.Text = Localiser.GetText("Rip.btn.Stop", "Stop") Then
            noDiscLabel.Text = ""
            artworkBox.Text = _dragArtworkText
            StopThreads()
            For i As Integer = 0 To trackGrid.qth() - 1
                Dim row As GridControlBase.GridRow = trackGrid.qtg(i)
                ' Only rows still showing progress are marked aborted; rows that finished, failed
                ' or verified keep their status.
                If row.qyb(5).qxu().StartsWith(_rippingText, StringComparison.Ordinal) OrElse row.qyb(5).qxu().StartsWith(_verifyingText, StringComparison.Ordinal) OrElse row.qyb(5).qxu().StartsWith(_encodingText, StringComparison.Ordinal) Then
                    SetTrackStatus(i, Localiser.GetText("Rip.msg.aborted", "aborted"), False)
                End If
            Next
            SetStatusText("")
            ' Only a real rip deletes every task's WAV, drops the tasks and unlocks the fields; a
            ' stopped lookup leaves the loaded disc in place.
            If closeButton.Text = _cancelButtonText Then
                For Each task As RipTask In _ripTasks
                    FileServices.FileServices.FileService.yqe(task._wavFile, True)
                Next
                _ripTasks.Clear()
                DetachDriveHandlers()
                driveComboBox.EnabledFlag = True
                hdcdCheckBox.EnabledFlag = True
                encodeSelectedButton.SetEnabled(False)
                driveComboBox.EnabledFlag = True
                driveSettingsButton.EnabledFlag = True
                albumArtistTextBox.aokp = False
                albumTextBox.aokp = False
                yearTextBox.aokp = False
                composerTextBox.aokp = False
                publisherTextBox.aokp = False
                genreTextBox.aokp = False
                discNumberTextBox.aokp = False
                discCountTextBox.aokp = False
                perTrackOption.EnabledFlag = True
                perDiscOption.EnabledFlag = True
                minimiseCheckBox.EnabledFlag = True
            End If
            selectAllCheckBox.EnabledFlag = perTrackOption.aoju
            _canStart = True
            startButton.EnabledFlag = True
            IsRipping = False
            Me.Cursor = Cursors.Default
            _hostForm.CancelButton = closeButton
            closeButton.DialogResult = DialogResult.Cancel
            closeButton.Text = Localiser.agbr
            Return
        End If
        RaiseDialogResult(DialogResult.Cancel)
    End Sub

    ''' <summary>
    ''' Calls within two seconds of the last one that did its work return at once (20,000,000 ticks
    ''' of 100 ns). Otherwise it clears the form, fills the fields and rows from CD-Text, enables
    ''' Start when at least one row is checked, and restarts LookupDisc to fetch metadata and, for a
    ''' searching drive, AccurateRip data.
    ''' </summary>
    Private Sub ReadDisc()
        If DateTime.UtcNow.Ticks - _lastDiscLoad.Ticks > 20000000L Then
            _lastDiscLoad = DateTime.UtcNow
            Me.Cursor = Cursors.WaitCursor
            CType(startButton, TooltipControl).Cursor = Cursors.Default
            CType(closeButton, TooltipControl).Cursor = Cursors.Default
            ResetDisc()
            Dim cdText As TrackEntry2 = _drive.ReadCdText()
            ' CD-Text fields go into the boxes with the same pairing StartRip and CreateMediaFile
            ' use: Genre to the publisher box, Album to the year box, TrackNumber to disc number
            ' and DiscNumber to disc count. Zero numbers leave the boxes empty.
            If cdText IsNot Nothing Then
                albumArtistTextBox.Text = cdText.Artist
                albumTextBox.Text = cdText.Title
                composerTextBox.Text = cdText.Composer
                publisherTextBox.Text = cdText.Genre
                yearTextBox.Text = cdText.Album
                discNumberTextBox.Text = If(cdText.TrackNumber = 0, "", cdText.TrackNumber.ToString())
                discCountTextBox.Text = If(cdText.DiscNumber = 0, "", cdText.DiscNumber.ToString())
            End If
            Dim rows As New List(Of LabelSet)
            _drive.GetTrackCount()
            For i As Integer = 0 To _drive.GetTrackCount() - 1
                Dim row As LabelSet
                If cdText IsNot Nothing AndAlso i < cdText.Entries.Count Then
                    Dim values(6) As String
                    values(1) = ""
                    values(2) = cdText.Entries(i).Artist
                    values(3) = cdText.Entries(i).Title
                    values(4) = _drive.GetTrackDuration(i).ToString()
                    values(5) = ""
                    values(6) = ""
                    row = New LabelSet(values, Nothing, _drive.IsTrackPresent(i))
                Else
                    Dim values(6) As String
                    values(1) = ""
                    values(2) = ""
                    ' Without CD-Text for this track the title is numbered with two digits, so
                    ' track 3 reads 'Track 03'. The check cell values(0) stays Nothing, and
                    ' IsTrackPresent for the track goes in as the last argument.
                    values(3) = "Track " & (i + 1).ToString("00")
                    values(4) = _drive.GetTrackDuration(i).ToString()
                    values(5) = ""
                    values(6) = ""
                    row = New LabelSet(values, Nothing, _drive.IsTrackPresent(i))
                End If
                rows.Add(row)
            Next
            trackGrid.qus(rows.ToArray())
            trackGrid.qvh()
            ' _canStart depends on the grid's checked count from quj, so a disc with no checkable
            ' rows cannot start.
            _canStart = trackGrid.quj() > 0
            selectAllCheckBox.EnabledFlag = perTrackOption.aoju
            startButton.EnabledFlag = _canStart
            ' A drive that is not searching drops any stale AccurateRip state; the new lookup then
            ' skips AccurateRip.
            If Not _drive.IsSearching Then
                _isQueryingAccurateRip = False
                _accurateRipEntries = Nothing
            End If
            ' Only one lookup runs at a time: the old thread is aborted before the new one starts.
            If _lookupThread IsNot Nothing AndAlso _lookupThread.IsAlive Then
                _lookupThread.Abort()
            End If
            _lookupThread = New Thread(New ParameterizedThreadStart(AddressOf LookupDisc)) With {.IsBackground = True}
            _lookupThread.Start(New RipRequest(True, _drive.IsSearching))
        End If
    End Sub

    ''' <summary>
    ''' Background lookup in two halves chosen by RipRequest. For metadata it asks MusicBrainz first
    ''' and FreeDb only when that returns nothing, swallowing the failures of each; the UI callback
    ''' applies a single match or shows a selector for several. For AccurateRip it downloads
    ''' entries, then a UI callback reports the outcome, sets _canStart unless artwork is still
    ''' being searched, and may auto-start. Any other exception ends the thread silently.
    ''' </summary>
    Private Sub LookupDisc(state As Object)
        Try
            Dim request As RipRequest = DirectCast(state, RipRequest)
            If request._fetchMetadata Then
                Dim results As New List(Of ArtSearchService.AlbumSearchResult)
                Try
                    results = ArtSearchService.ni.fft(ArtworkSourceKind.MusicBrainz, _drive.GetDiscGenre())
                Catch ex As Exception
                End Try
                If results.Count = 0 Then
                    Try
                        results = ArtSearchService.ni.fft(ArtworkSourceKind.FreeDb, _drive.GetDiscTitle())
                    Catch ex As Exception
                    End Try
                End If
                ' Exactly one result is applied at once; zero results only restore the cursor,
                ' leaving the CD-Text values in place.
                Program.InvokeOnUi(New MethodInvoker(Sub()
                                                         If Not _isClosing Then
                                                             If results.Count = 1 Then
                                                                 ApplyAlbumResult(results(0))
                                                                 _metadataRetrieved = True
                                                                 Return
                                                             End If
                                                             noDiscLabel.SetEnabled(False)
                                                             If results.Count > 0 Then
                                                                 Dim choices As New List(Of Object)
                                                                 For Each choice As ArtSearchService.AlbumSearchResult In results
                                                                     choices.Add(choice)
                                                                 Next
                                                                 _albumSelector = New ListEditorDialog(New Point(Me.Left + Me.Width - 12, Me.Top + 130))
                                                                 _albumSelector.srd(Localiser.GetText("Rip.msg.AAS", "Artist & Album Selector"), Localiser.GetText("Rip.msg.Cootftrad", "Choose one of the following to retrieve album details:"), False, choices.ToArray(), -1, False, 0)
                                                                 _albumSelector.ShowFor(Me)
                                                                 _albumSelector.AddResultHandler(New ListEditorDialog.ResultHandler(AddressOf AlbumSelector_Result))
                                                                 Me.Focus()
                                                             End If
                                                             Me.Cursor = Cursors.Default
                                                         End If
                                                     End Sub))
            End If
            ' This half runs after the metadata callback has been handed to the UI, so _stage may
            ' already be SearchingArtwork or Ready when the callback below checks it.
            If request._checkAccurateRip Then
                ' The flag is cleared in Finally, even on failure, so SearchArtwork's check sees
                ' the query as over.
                _isQueryingAccurateRip = True
                Try
                    _accurateRipEntries = AccurateRipClient.DownloadAccurateRipEntries(_drive)
                Catch ex As Exception
                    _accurateRipEntries = Nothing
                    ErrorLog.LogWithTimestamp("Accurate rip failed: " & ex.Message)
                Finally
                    _isQueryingAccurateRip = False
                End Try
                Program.InvokeOnUi(New MethodInvoker(Sub()
                                                         If Not _isClosing Then
                                                             statusLabel.TextAlign = ContentAlignment.MiddleLeft
                                                             ' Nothing and empty give different messages; a
                                                             ' successful query clears the label unless the
                                                             ' artwork search is still using it.
                                                             If _accurateRipEntries Is Nothing Then
                                                                 statusLabel.Text = _unableToQueryAccurateRipText
                                                                 statusLabel.SetEnabled(True)
                                                             ElseIf _accurateRipEntries.Count = 0 Then
                                                                 statusLabel.Text = _discNotOnAccurateRipText
                                                                 statusLabel.SetEnabled(True)
                                                             ElseIf _stage <> RipStage.SearchingArtwork Then
                                                                 statusLabel.Text = ""
                                                                 statusLabel.SetEnabled(False)
                                                             End If
                                                             ' Whichever finishes last, this callback or the one
                                                             ' in SearchArtwork, enables Start: here Start waits
                                                             ' for the artwork stage to end, and there it waits
                                                             ' for this query.
                                                             _canStart = Not (_stage = RipStage.SearchingArtwork)
                                                             startButton.EnabledFlag = _canStart
                                                             ' Auto-rip from here needs Auto mode, a single-match
                                                             ' lookup and a finished artwork stage; the
                                                             ' SearchArtwork callback covers the opposite order.
                                                             If _autoRipMode = AutoRipMode.Auto AndAlso _metadataRetrieved AndAlso _stage = RipStage.Ready Then
                                                                 StartRip()
                                                             End If
                                                         End If
                                                     End Sub))
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Fills the form from a lookup result and rebuilds the grid. Start stays disabled and the
    ''' close button reads 'Stop' until the stage reaches Ready, either here when artwork search is
    ''' off or in the SearchArtwork callback.
    ''' </summary>
    Private Sub ApplyAlbumResult(result As ArtSearchService.AlbumSearchResult)
        startButton.EnabledFlag = False
        _canStart = False
        _hostForm.CancelButton = Nothing
        closeButton.DialogResult = DialogResult.None
        closeButton.Text = Localiser.GetText("Rip.btn.Stop", "Stop")
        Dim album As TrackEntry2
        Try
            album = ArtSearchService.ni.ffu(result)
        Catch ex As Exception
            MessageDialog.ShowError(Localiser.GetText("Tag.msg.Utrt", "Unable to retrieve tags"))
            Return
        End Try
        albumArtistTextBox.Text = album.Artist.TrimEnd()
        albumTextBox.Text = album.Title.TrimEnd()
        ' Disc numbers come from the result when either is above 1; otherwise a ' (Disc N)' suffix
        ' is cut from the album title. Example: in 'Greatest Hits (Disc 2)' the suffix starts at
        ' 13 and the digits run from 20 to 21, giving album 'Greatest Hits', disc number '2' and
        ' no count.
        If album.DiscNumber > 1 OrElse album.TrackNumber > 1 Then
            discNumberTextBox.Text = album.TrackNumber.ToString()
            If album.DiscNumber > 1 Then
                discCountTextBox.Text = album.DiscNumber.ToString()
            End If
        Else
            Dim discIndex As Integer = album.Title.IndexOf(" (Disc ", StringComparison.OrdinalIgnoreCase)
            If discIndex = -1 Then
                discNumberTextBox.Text = ""
                discCountTextBox.Text = ""
            Else
                albumTextBox.Text = album.Title.Substring(0, discIndex).TrimEnd()
                Dim endIndex As Integer = discIndex + 7
                Do While endIndex < album.Title.Length AndAlso Char.IsDigit(album.Title(endIndex))
                    endIndex += 1
                Loop
                discNumberTextBox.Text = album.Title.Substring(discIndex + 7, endIndex - discIndex - 7)
                discCountTextBox.Text = ""
            End If
        End If
        ' Same field pairing as ReadDisc: Genre goes to the publisher box and Album to the year
        ' box.
        composerTextBox.Text = album.Composer
        publisherTextBox.Text = album.Genre
        ' The artwork search below gets the title without the disc suffix.
        album.Title = albumTextBox.Text
        yearTextBox.Text = album.Album.TrimEnd()
        ' With multi-genre on and Notes present, up to MultiGenreCount genres from the
        ' Chr(0)-separated Notes fill the genre box; otherwise Comment does.
        If TagSettings.AutoTagSettings.MultiGenreCount <= 1 OrElse String.IsNullOrEmpty(album.Notes) Then
            genreTextBox.Text = album.Comment.TrimEnd()
        Else
            genreTextBox.Text = TextUtilities.JoinUpTo(album.Notes.Split(New Char(0) {}), TagSettings.AutoTagSettings.MultiGenreCount)
        End If
        noDiscLabel.SetEnabled(False)
        Dim trackCount As Integer = _drive.GetTrackCount()
        Dim rows As New List(Of LabelSet)
        For i As Integer = 0 To trackCount - 1
            ' Drive tracks beyond the result's entries get placeholder rows. Tracks that pass
            ' IsTrackPresent get a number, unknown artist, 'Track NN' and time '0'; the others get
            ' 'Data Track' with their duration and False as the last argument.
            If i >= album.Entries.Count Then
                Dim number As String = (i + 1).ToString() & "."
                Dim title As String = "Track " & (i + 1).ToString("00")
                If _drive.IsTrackPresent(i) Then
                    rows.Add(New LabelSet(New String() {"", number, Localiser.UnknownText, title, "0", "", ""}, Nothing, True))
                Else
                    rows.Add(New LabelSet(New String() {"", "", "Data Track", title, _drive.GetTrackDuration(i).ToString(), "", ""}, Nothing, False))
                End If
            Else
                Dim track As TrackEntry = album.Entries(i)
                Dim number As String = If(track.TrackNumber = 0, "", track.TrackNumber.ToString() & ".")
                Dim artist As String
                If Not String.IsNullOrEmpty(track.Artist) Then
                    artist = track.Artist
                Else
                    artist = If(album.Artist, "")
                End If
                ' Duration is looked up by the entry's TrackNumber - 1, while the IsTrackPresent
                ' flag uses the row index i.
                rows.Add(New LabelSet(New String() {"", number, artist, track.Title.TrimEnd(), _drive.GetTrackDuration(track.TrackNumber - 1).ToString(), "", ""}, Nothing, _drive.IsTrackPresent(i)))
            End If
        Next
        trackGrid.__nfaa4735e26e9f2f6504cc52d()
        trackGrid.qus(rows.ToArray())
        trackGrid.qvh()
        selectAllCheckBox.EnabledFlag = perTrackOption.aoju
        Me.Update()
        Me.Cursor = Cursors.Default
        ' Without an artwork search the disc is Ready now; otherwise SearchArtwork completes the
        ' stage from its own thread.
        If Not RipSettings.SearchInternetForArtwork Then
            _canStart = True
            _stage = RipStage.Ready
            startButton.EnabledFlag = True
            closeButton.Text = Localiser.agbr
            Return
        End If
        statusLabel.TextAlign = ContentAlignment.MiddleLeft
        statusLabel.Text = Localiser.GetText("Rip.msg.sein", "searching internet...")
        statusLabel.SetEnabled(True)
        CType(artworkBox, TooltipControl).Cursor = Cursors.WaitCursor
        artworkBox.CurrentImage = Nothing
        artworkBox.Text = Localiser.GetText("Rip.msg.sefoar", "searching for artwork...")
        _stage = RipStage.SearchingArtwork
        _artworkThread = New Thread(New ParameterizedThreadStart(AddressOf SearchArtwork)) With {.IsBackground = True}
        _artworkThread.Start(album)
    End Sub

    ''' <summary>
    ''' Searches for album artwork on a background thread. Whatever happens, Finally posts a UI
    ''' update that shows the image or a 'no artwork found' note, restores the status label, sets
    ''' _stage to Ready and may auto-start the rip.
    ''' </summary>
    Private Sub SearchArtwork(state As Object)
        ' Stays Nothing if the search throws, and the callback then shows that no artwork was
        ' found.
        Dim artwork As QueryContext
        Dim album As TrackEntry2 = DirectCast(state, TrackEntry2)
        Try
            artwork = ArtSearchService.ArtworkSearchApi.fjr(ArtSearchService.ArtworkSearchApi.fjp(album.Artist, album.Title))
        Catch ex As Exception
            ErrorLog.WriteExceptionToLog(ex)
        Finally
            Program.InvokeOnUi(New MethodInvoker(Sub()
                                                     If Not _isClosing Then
                                                         Try
                                                             If artwork Is Nothing Then
                                                                 artworkBox.Text = Localiser.GetText("Rip.msg.noarfo", "no artwork found") & Environment.NewLine & Environment.NewLine & _dragArtworkText
                                                             Else
                                                                 artworkBox.Text = _dragArtworkText
                                                                 artworkBox.SetImageData(artwork.Source)
                                                             End If
                                                             noDiscLabel.SetEnabled(False)
                                                             CType(artworkBox, TooltipControl).Cursor = Cursors.Default
                                                             statusLabel.TextAlign = ContentAlignment.MiddleLeft
                                                             ' AccurateRip messages from LookupDisc are kept;
                                                             ' while the query is still running, the label says
                                                             ' so instead of being cleared.
                                                             If Not _isQueryingAccurateRip Then
                                                                 If statusLabel.Text <> _discNotOnAccurateRipText AndAlso statusLabel.Text <> _unableToQueryAccurateRipText Then
                                                                     statusLabel.SetEnabled(False)
                                                                     statusLabel.Text = ""
                                                                 End If
                                                             Else
                                                                 statusLabel.Text = Localiser.GetText("Rip.msg.seAc", "searching AccurateRip...")
                                                             End If
                                                             ' Start waits for the AccurateRip query, whose
                                                             ' callback enables it later.
                                                             _canStart = Not _isQueryingAccurateRip
                                                             startButton.EnabledFlag = _canStart
                                                             closeButton.Text = Localiser.agbr
                                                             _stage = RipStage.Ready
                                                             ' Auto-start happens here when the lookup had a
                                                             ' single match and AccurateRip is done.
                                                             If _autoRipMode = AutoRipMode.Auto AndAlso _metadataRetrieved AndAlso _canStart Then
                                                                 StartRip()
                                                             End If
                                                         Catch displayEx As Exception
                                                             ErrorLog.ShowStartupError(displayEx, Nothing)
                                                         End Try
                                                     End If
                                                 End Sub))
        End Try
    End Sub

    ''' <summary>
    ''' Starts a rip from the UI thread. With SecureRead the drive must open exclusively or the user
    ''' must confirm. It builds a RipJob from the fields and the grid, creates one MediaFile per
    ''' selected track or one for the disc, asks before overwriting, locks the UI, and schedules
    ''' RipTracks with RipCompleted as the completion callback.
    ''' </summary>
    Private Sub StartRip()
        If Not _drive.SecureRead OrElse _drive.TryOpenDevice() OrElse MessageDialog.ShowConfirmation(MessageBoxIcon.Exclamation, Localiser.GetText("Rip.msg.EattCdirfr", "Exclusive access to the CD drive is required for read verification - close down any other CD ripping applications and then click 'OK' to proceed."), MessageBoxButtons.OKCancel, DialogResult.Cancel) <> DialogResult.Cancel Then
            Dim job As RipJob = New RipJob() With {._startIndex = 0, ._selectedTrackIndices = New List(Of Integer), ._discInfo = New TrackEntry2(albumArtistTextBox.Text.TrimEnd(), albumTextBox.Text.TrimEnd()) With {.Composer = composerTextBox.Text.TrimEnd(), .Genre = publisherTextBox.Text.TrimEnd(), .Comment = genreTextBox.Text.TrimEnd()}}
            ' TryParse leaves 0 for an empty or bad entry, and CreateMediaFile writes no disc tags
            ' for zeros.
            Integer.TryParse(discNumberTextBox.Text, job._discInfo.TrackNumber)
            Integer.TryParse(discCountTextBox.Text, job._discInfo.DiscNumber)
            job._discInfo.Album = yearTextBox.Text.TrimEnd()
            ' Entries is rebuilt with one TrackEntry per grid row, data tracks included, so
            ' Entries(i), row i and drive track i line up.
            job._discInfo.Entries.Clear()
            _ripStartTicks = 0L
            _totalSectors = 0
            _sectorsRead = 0
            For i As Integer = 0 To trackGrid.qth() - 1
                Dim row As GridControlBase.GridRow = trackGrid.qtg(i)
                row.qyb(5).qxv("")
                Dim isAudio As Boolean = _drive.IsTrackPresent(i)
                If isAudio Then
                    ' Per-disc mode takes every track that passes IsTrackPresent, whatever the
                    ' check marks; per-track mode takes only those whose row passes qxz.
                    If perDiscOption.aoju OrElse row.qxz() Then
                        _totalSectors += _drive.GetTrackSectors(i)
                        job._selectedTrackIndices.Add(i)
                    End If
                End If
                ' DiscNumber and DiscCount come from the disc's TrackNumber and DiscNumber, the
                ' same pairing that ReadDisc and ApplyAlbumResult fill.
                Dim track As New TrackEntry() With {.IsFlagged = isAudio, .TrackNumber = i + 1, .DiscNumber = job._discInfo.TrackNumber, .DiscCount = job._discInfo.DiscNumber}
                Dim text As String = row.qyb(2).qxu()
                If Not String.IsNullOrEmpty(text) Then
                    track.Artist = text.TrimEnd()
                Else
                    track.Artist = job._discInfo.Artist
                End If
                text = row.qyb(3).qxu()
                If Not String.IsNullOrEmpty(text) Then
                    track.Title = text.TrimEnd()
                Else
                    track.Title = Localiser.UnknownText
                End If
                job._discInfo.Entries.Add(track)
            Next
            ' Secure reads count every sector twice, matching the doubled increment in RipTracks:
            ' 20,000 selected sectors become a total of 40,000.
            If _drive.SecureRead Then
                _totalSectors *= 2
            End If
            job._artworkInfo = artworkBox.CreateSnapshot()
            job._perTrack = perTrackOption.aoju
            job._decodeHdcd = hdcdCheckBox.Checked
            job._cueSheet = _drive.GetCueSheet()
            ' Per track, _mediaFiles is built in _selectedTrackIndices order, and RipTracks walks
            ' both lists with one running index.
            If job._perTrack Then
                For Each trackIndex As Integer In job._selectedTrackIndices
                    job._mediaFiles.Add(CreateMediaFile(job, job._discInfo.Entries(trackIndex)))
                Next
            Else
                job._mediaFiles.Add(CreateMediaFile(job, Nothing))
            End If
            Dim existingFiles As New List(Of String)
            Dim existingIndices As New List(Of Integer)
            ' Paths for which DeviceRegistry.IsDirectory is true are listed in the overwrite
            ' prompt, shortened under the Personal folder: with Personal at 'C:\Docs',
            ' 'C:\Docs\Music\a.flac' shows as '...\Music\a.flac'.
            For i As Integer = 0 To job._mediaFiles.Count - 1
                If DeviceRegistry.IsDirectory(job._mediaFiles(i).Path) Then
                    existingIndices.Add(i)
                    Dim fileName As String = CType(job._mediaFiles(i).Path, String)
                    If fileName.StartsWith(FolderPath.GetSpecialFolderPath(Environment.SpecialFolder.Personal), StringComparison.OrdinalIgnoreCase) Then
                        fileName = "..." & fileName.Substring(FolderPath.GetSpecialFolderPath(Environment.SpecialFolder.Personal).Length)
                    End If
                    existingFiles.Add(fileName)
                End If
            Next
            ' With nothing to overwrite, or after the user agrees, the rip starts; declining
            ' returns with the form still unlocked.
            If existingFiles.Count <= 0 OrElse PromptDialog.ShowPrompt(_hostForm, Nothing, Localiser.GetText("Rip.msg.COtff", "CONFIRMATION: Overwrite the following files?"), existingFiles.ToArray(), 650, Localiser.GetText("Rip.btn.Overwrite", "Overwrite"), Localiser.agbs, False) = DialogResult.Yes Then
                ' _ripDrive pins the drive for the rip thread, because a removal event sets _drive
                ' to Nothing.
                _ripDrive = _drive
                _ripJob = job
                IsRipping = True
                _isEncodingSelected = False
                Me.Cursor = Cursors.WaitCursor
                CType(ejectCheckBox, TooltipControl).Cursor = Cursors.Default
                CType(playSoundCheckBox, TooltipControl).Cursor = Cursors.Default
                encodeSelectedButton.SetEnabled(False)
                CType(startButton, TooltipControl).Cursor = Cursors.Default
                CType(closeButton, TooltipControl).Cursor = Cursors.Default
                driveComboBox.EnabledFlag = False
                hdcdCheckBox.EnabledFlag = False
                driveSettingsButton.EnabledFlag = False
                albumArtistTextBox.aokp = True
                albumTextBox.aokp = True
                composerTextBox.aokp = True
                publisherTextBox.aokp = True
                genreTextBox.aokp = True
                yearTextBox.aokp = True
                discNumberTextBox.aokp = True
                discCountTextBox.aokp = True
                perTrackOption.EnabledFlag = False
                perDiscOption.EnabledFlag = False
                minimiseCheckBox.EnabledFlag = False
                _hostForm.aokw = True
                _hostForm.CancelButton = Nothing
                If _albumSelector IsNot Nothing Then
                    _albumSelector.RemoveResultHandler(New ListEditorDialog.ResultHandler(AddressOf AlbumSelector_Result))
                    _albumSelector.Dispose()
                    _albumSelector = Nothing
                End If
                selectAllCheckBox.EnabledFlag = False
                statusLabel.SetEnabled(False)
                _canStart = False
                startButton.EnabledFlag = False
                closeButton.Text = _cancelButtonText
                closeButton.DialogResult = DialogResult.None
                _ripTasks.Clear()
                _averageEstimateMs = 0.0
                _estimateSamples = 0
                _ripFailures = 0
                _verifyFailures = 0
                _encodeFailures = 0
                ' When minimising, the host form is hidden and another form activated; RipTracks
                ' shows it again for the AccurateRip report, and FinishRip does so on failures.
                If minimiseCheckBox.Checked Then
                    _hostForm.Visible = False
                    Program.GetActiveForm().Activate()
                End If
                ' Drive events are hooked before the rip begins, so the first TrackStarted sets
                ' _ripStartTicks.
                AttachDriveHandlers()
                TaskbarIntegration.SetProgressValue(0)
                ' The returned id lets StopThreads cancel this run.
                _ripTaskId = BackgroundRunner.ajwh(New FilterHandler(AddressOf RipTracks), job, New BoolChangedHandler(AddressOf RipCompleted), Nothing, Nothing, False, _hostForm, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rip thread. Each pass of the loop rips the selected tracks, encodes those that read cleanly
    ''' and, when verifying, shows the combined AccurateRip report. On Retry the loop runs again,
    ''' with only the tracks not rated Accurate in per-track mode or with the whole disc in per-disc
    ''' mode. It returns True unless an exception or an abort ended it.
    ''' </summary>
    Private Function RipTracks(state As Object) As Boolean
        Dim success As Boolean
        _ripSession += 1
        Dim job As RipJob = DirectCast(state, RipJob)
        ' The priority and folder watching set here are restored in Finally whatever the outcome.
        Thread.CurrentThread.Priority = AppSettings2.EncodingPriority
        Try
            ShellFolders.FolderWatcher.PauseWatching()
            FileServices.yet(&H80000001UI)
            CdDrive.SetVerboseLogging(False)
            CdDrive.SetCacheSize(8)
            _allRipTasks.Clear()
            Dim selection As New TrackSelection()
            Do
                _ripTasks.Clear()
                Dim outputIds As New List(Of Integer)(job._selectedTrackIndices.Count)
                _verifyFailures = 0
                _encodeFailures = 0
                ' Verification needs a searching drive, a known read offset (Integer.MinValue
                ' means unknown) and at least one AccurateRip entry.
                Dim verify As Boolean = _ripDrive.IsSearching AndAlso _ripDrive.ReadOffset <> Integer.MinValue AndAlso _accurateRipEntries IsNot Nothing AndAlso _accurateRipEntries.Count > 0
                Dim frameCounts(job._discInfo.Entries.Count - 1) As Integer
                ' Frame counts are read for per-disc rips and whenever pre-gaps are not appended;
                ' otherwise all stay 0, and EncodeTrack trims only for counts above 0.
                If Not job._perTrack OrElse RipSettings.TrackPreGapHandling <> AddMode.Append Then
                    For i As Integer = 0 To job._discInfo.Entries.Count - 1
                        frameCounts(i) = _ripDrive.GetTrackFrameCount(i)
                    Next
                End If
                Dim sheet As CueSheet = job._cueSheet
                If job._perTrack Then
                    ' Per track, each track is ripped here in turn while a TaskQueue encodes the
                    ' finished ones in parallel.
                    Dim queue As New TaskQueue(AppSettings2.EncodingThreadCount, AppSettings2.EncodingPriority, False)
                    Try
                        sheet.Enabled = False
                        Dim fileIndex As Integer = 0
                        For Each trackIndex As Integer In job._selectedTrackIndices
                            ' The grid row of this output: the job offset plus the drive track
                            ' index.
                            Dim outputId As Integer = job._startIndex + trackIndex
                            outputIds.Add(outputId)
                            Dim wavFile As FilePath2 = TempFiles.CreateTempFile(".wav")
                            ' The cue sheet takes this WAV as its main file for track 0 and as the
                            ' Folder of any other track.
                            If trackIndex = 0 Then
                                sheet.TrackFile = wavFile
                            Else
                                sheet.Tracks(trackIndex).Folder = wavFile
                            End If
                            Dim file As MediaFile = job._mediaFiles(fileIndex)
                            _currentRipTitle = file.GetTagValue(TagCode.ArtistAndTitle)
                            BackgroundRunner.ajwm(String.Format(Localiser.GetText("Rip.msg.Ri{", "Ripping '{0}'"), _currentRipTitle))
                            Dim task As New RipTask() With {._selection = selection, ._trackIndex = trackIndex, ._trackOutputIds = New List(Of Integer)}
                            task._trackOutputIds.Add(outputId)
                            task._tags = file
                            If job._artworkInfo IsNot Nothing AndAlso job._artworkInfo.Data.ytz() Then
                                task._artworkList.Add(job._artworkInfo)
                            End If
                            task._wavFile = wavFile
                            task._verifyEnabled = verify
                            task._sampleCounts = frameCounts
                            task._cueSheet = sheet
                            task._isPerTrack = True
                            Try
                                task._state = RipTaskState.Ripping
                                ' Any error range returned marks the track VerifyFailed; it is not
                                ' encoded now, and its WAV is kept for Encode Selected.
                                Dim readErrors As List(Of IntRange) = _ripDrive.ReadTrack(_ripSession, trackIndex, wavFile)
                                ' Sectors read advance by the track size, or twice that for secure
                                ' reads, in step with _totalSectors.
                                If Not _ripDrive.SecureRead Then
                                    _sectorsRead += _ripDrive.GetTrackSectors(trackIndex)
                                Else
                                    _sectorsRead += _ripDrive.GetTrackSectors(trackIndex) * 2
                                End If
                                If readErrors.Count > 0 Then
                                    _verifyFailures += 1
                                    task._state = RipTaskState.VerifyFailed
                                Else
                                    ' HDCD decoding replaces the WAV before it is queued for
                                    ' encoding.
                                    If job._decodeHdcd Then
                                        DecodeHdcd(file, wavFile)
                                    End If
                                    task._state = RipTaskState.Ripped
                                    queue.EnqueueTask(New FilterHandler(AddressOf EncodeTrack), task, -1, Nothing, Nothing, Nothing, False, Nothing, Nothing)
                                End If
                            Catch ex As ThreadAbortException
                                ' An abort deletes the partial WAV, and the Finally below still
                                ' records the task.
                                FileServices.FileServices.FileService.yqe(wavFile, True)
                                task._state = RipTaskState.Failed
                            Catch ex As Exception
                                ErrorLog.WriteExceptionToLog(ex)
                                ' SetTrackError also raises _ripFailures on the UI thread, and
                                ' that counter ends the loop before verification.
                                Program.InvokeOnUi(New TrackErrorHandler(AddressOf SetTrackError), New Object() {outputId, "failed: " & ex.Message})
                                _verifyFailures += 1
                                FileServices.FileServices.FileService.yqe(wavFile, True)
                                task._state = RipTaskState.Failed
                            Finally
                                ' Every task is recorded whatever its state, so ResetDisc and the
                                ' cancel path can find its WAV.
                                _ripTasks.Add(task)
                            End Try
                            fileIndex += 1
                        Next
                        ' Queued encodes must finish before the report is built from the task
                        ' results.
                        queue.WaitForWorkers()
                    Catch ex As ThreadAbortException
                        queue.AbortAll()
                    End Try
                Else
                    ' Per disc, one WAV holds all selected tracks; the cue sheet describes them
                    ' and the encode runs on this thread.
                    Dim wavFile As FilePath2 = TempFiles.CreateTempFile(".wav")
                    For i As Integer = 0 To job._selectedTrackIndices.Count - 1
                        Dim track As TrackEntry = job._discInfo.Entries(i)
                        If track.IsFlagged Then
                            Dim range As TrackRange = sheet.Tracks(i)
                            If Not String.IsNullOrEmpty(track.Artist) Then
                                range.Artist = track.Artist
                            Else
                                range.Artist = job._discInfo.Artist
                            End If
                            range.Title = track.Title
                            ' When aess exceeds frameCounts(i), StartFrame becomes the difference:
                            ' aess 20,000 with 150 frames gives 19,850. Otherwise StartFrame is
                            ' left as it is.
                            If range.aess > frameCounts(i) Then
                                range.StartFrame = range.aess - frameCounts(i)
                            End If
                            ' Only entries flagged by IsTrackPresent get output rows.
                            outputIds.Add(job._startIndex + i)
                        End If
                    Next
                    Dim file As MediaFile = job._mediaFiles(0)
                    ' The cue sheet stored in the tag names the final file. Right after, TrackFile
                    ' switches to the temp WAV for ripping and matching, and EncodeTrack writes
                    ' the final name back.
                    sheet.TrackFile = CType(file.Path.GetFileName(), FilePath2)
                    sheet.Catalog = _ripDrive.GetDiscInfo()
                    sheet.Performer = file.GetTagValue(TagCode.AlbumArtist)
                    sheet.Title = file.GetTagValue(TagCode.Album)
                    file.SetTagValue(TagCode.FileCueSheet, sheet.ToString())
                    _currentRipTitle = file.GetTagValue(TagCode.Album)
                    BackgroundRunner.ajwm(String.Format(Localiser.GetText("Rip.msg.Ri{", "Ripping '{0}'"), _currentRipTitle))
                    sheet.ApplyToMediaItems(file)
                    sheet.TrackFile = wavFile
                    ' _trackIndex is -1 for the per-disc task, and its output ids cover every
                    ' flagged row.
                    Dim task As New RipTask() With {._selection = selection, ._trackIndex = -1, ._trackOutputIds = outputIds, ._tags = file}
                    If job._artworkInfo IsNot Nothing AndAlso job._artworkInfo.Data.ytz() Then
                        task._artworkList.Add(job._artworkInfo)
                    End If
                    task._wavFile = wavFile
                    task._verifyEnabled = verify
                    task._sampleCounts = frameCounts
                    task._cueSheet = sheet
                    task._isPerTrack = False
                    Try
                        ' ReadTracks returns error ranges, and any range marks the whole disc
                        ' VerifyFailed.
                        If _ripDrive.ReadTracks(_ripSession, job._selectedTrackIndices, wavFile).Count > 0 Then
                            _verifyFailures += 1
                            task._state = RipTaskState.VerifyFailed
                        Else
                            If job._decodeHdcd Then
                                DecodeHdcd(file, wavFile)
                            End If
                            task._state = RipTaskState.Ripped
                            ' EncodeTrack runs inline here, so the disc's match result exists
                            ' before the report below.
                            EncodeTrack(task)
                        End If
                    Catch ex As ThreadAbortException
                        FileServices.FileServices.FileService.yqe(wavFile, True)
                        task._state = RipTaskState.Failed
                    Catch ex As Exception
                        ErrorLog.WriteExceptionToLog(ex)
                        ' Errors are reported on the job's first row.
                        Program.InvokeOnUi(New TrackErrorHandler(AddressOf SetTrackError), New Object() {job._startIndex, "failed: " & ex.Message})
                        _verifyFailures += 1
                        FileServices.FileServices.FileService.yqe(wavFile, True)
                        task._state = RipTaskState.Failed
                    Finally
                        _ripTasks.Add(task)
                    End Try
                End If
                Program.InvokeOnUi(New StatusTextHandler(AddressOf SetStatusText), New Object() {""})
                _accurateRipResult = DialogResult.OK
                ' The first pass fills _allRipTasks. Later passes update the earlier task with the
                ' same MediaFile reference, which the retry setup reuses from the failed task.
                If _allRipTasks.Count = 0 Then
                    _allRipTasks.AddRange(_ripTasks)
                Else
                    For Each previousTask As RipTask In _allRipTasks
                        For Each latestTask As RipTask In _ripTasks
                            If latestTask._tags Is previousTask._tags Then
                                previousTask._wavFile = latestTask._wavFile
                                previousTask._state = latestTask._state
                                Exit For
                            End If
                        Next
                    Next
                End If
                ' Rip failures end the loop with Cancel before the Select below, so nothing is
                ' deleted and volume analysis is ruled out.
                If _ripFailures > 0 Then
                    _accurateRipResult = DialogResult.Cancel
                    Exit Do
                End If
                ' Without verification one pass is enough.
                If Not verify Then
                    Exit Do
                End If
                ' The first task record found is changed in place to become the combined report
                ' for all per-track tasks.
                Dim report As CacheRecord = _ripTasks(0)._verifyResult
                ' worstMatch starts at the first task's value and keeps the highest MatchKind
                ' value seen.
                Dim worstMatch As MatchKind = _ripTasks(0)._accuracy
                If job._perTrack Then
                    For i As Integer = 1 To _ripTasks.Count - 1
                        Dim trackTask As RipTask = _ripTasks(i)
                        ' If the accumulated record is still Nothing, this task's record takes its
                        ' place without adding to amdo or Misses.
                        If report Is Nothing Then
                            report = trackTask._verifyResult
                            If trackTask._accuracy > worstMatch Then
                                worstMatch = trackTask._accuracy
                            End If
                            Continue For
                        End If
                        ' Accurate tracks add to amdo and partial matches to Misses; each track's
                        ' first item is appended, so the report lists one line per verified track.
                        Select Case trackTask._accuracy
                            Case MatchKind.Accurate
                                report.amdo += 1
                            Case MatchKind.PartialMatch
                                report.Misses += 1
                        End Select
                        If trackTask._accuracy > worstMatch Then
                            worstMatch = trackTask._accuracy
                        End If
                        If trackTask._verifyResult IsNot Nothing Then
                            report.Items.Add(trackTask._verifyResult.Items(0))
                        End If
                    Next
                End If
                If report IsNot Nothing Then
                    ' The report dialog appears when any track fell short of Accurate or
                    ' _ripDrive.IsLoaded is true; otherwise the OK default stands.
                    If worstMatch <> MatchKind.Accurate OrElse _ripDrive.IsLoaded Then
                        Program.InvokeOnUi(New MethodInvoker(Sub()
                                                                 ' A hidden host form is made visible again before
                                                                 ' the modal dialog opens.
                                                                 If Not _hostForm.Visible Then
                                                                     FileServices.ygm(Me.Handle)
                                                                     _hostForm.Visible = True
                                                                 End If
                                                                 Using resultsForm As New AccurateRipResultsForm(New Point(_hostForm.Left + 10, _hostForm.Top + 30))
                                                                     resultsForm.LoadAccurateRipReport(New CacheRecord() {report}, _ripDrive.ReadOffset)
                                                                     ' The dialog returns Retry, OK or Cancel, and a
                                                                     ' matched report returns OK whichever way it closes.
                                                                     _accurateRipResult = resultsForm.ShowDialog(Me)
                                                                 End Using
                                                             End Sub))
                    End If
                End If
                Select Case _accurateRipResult
                    Case DialogResult.Cancel
                        ' Cancel removes outputs already written: each ripped task whose file
                        ' passes ypv is taken out of the library and its file handed to yqe, and
                        ' then every row of this pass reads 'cancelled'.
                        For Each rippedTask As RipTask In _ripTasks
                            If rippedTask._state = RipTaskState.Ripped AndAlso FileServices.FileServices.FileService.ypv(rippedTask._tags.Path) Then
                                TrackLibrary.RemoveTrack(rippedTask._tags)
                                FileServices.FileServices.FileService.yqe(rippedTask._tags.Path, True)
                            End If
                        Next
                        For Each outputId As Integer In outputIds
                            Program.InvokeOnUi(New TrackStatusHandler(AddressOf SetTrackStatus), New Object() {outputId, Localiser.GetText("Rip.msg.cancelled", "cancelled"), False})
                        Next
                        Exit Do
                    Case DialogResult.Retry
                        ' On Retry in per-track mode only tasks not rated Accurate remain, reusing
                        ' their MediaFile objects, and the sectors are recounted; in per-disc mode
                        ' the job repeats unchanged.
                        If job._perTrack Then
                            _totalSectors = 0
                            _sectorsRead = 0
                            job._selectedTrackIndices.Clear()
                            job._mediaFiles = New List(Of MediaFile)
                            For Each retryTask As RipTask In _ripTasks
                                If retryTask._accuracy <> MatchKind.Accurate Then
                                    job._mediaFiles.Add(retryTask._tags)
                                    job._selectedTrackIndices.Add(retryTask._trackIndex)
                                    _totalSectors += _ripDrive.GetTrackSectors(retryTask._trackIndex)
                                End If
                            Next
                            If _ripDrive.SecureRead Then
                                _totalSectors *= 2
                            End If
                        End If
                    Case Else
                        Exit Do
                End Select
            Loop
            ' Volume leveling runs only after a clean run accepted as OK, with a codec other than
            ' WAV and gfq true for the first file.
            If _verifyFailures = 0 AndAlso _accurateRipResult = DialogResult.OK AndAlso RipSettings.CalcVolumeLeveling AndAlso TagReader.gfq(_allRipTasks(0)._tags.Path) AndAlso _encodeFailures = 0 AndAlso RipSettings.Codec <> AudioFormat.Wave Then
                AnalyseVolume(_allRipTasks)
            End If
            success = True
        Catch ex As ThreadAbortException
        Catch ex As Exception
            ErrorLog.WriteExceptionToLog(ex)
            success = False
        Finally
            Thread.CurrentThread.Priority = ThreadPriority.Normal
            ShellFolders.FolderWatcher.ResumeWatching()
            FileServices.yet(&H80000000UI)
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Runs hdcd.exe on the WAV and waits for it on the rip thread. Exit code 0 marks the file as
    ''' 24-bit and replaces the WAV with the decoded copy; any other code discards the copy and
    ''' keeps the original. Exceptions are only logged.
    ''' </summary>
    Private Sub DecodeHdcd(file As MediaFile, wavFile As FilePath2)
        Try
            Dim decodedFile As FilePath2 = TempFiles.CreateTempFile(".wav")
            Dim succeeded As Boolean
            Using decoder As New Process()
                decoder.StartInfo.FileName = CType(TempFiles.ResolveFile(CType(AppEnvironment.adil, FolderPath), "hdcd.exe"), String)
                decoder.StartInfo.CreateNoWindow = True
                decoder.StartInfo.UseShellExecute = False
                ' The arguments are -x, then -o with the output path, then the input; both paths
                ' are quoted so paths with spaces pass as one argument.
                decoder.StartInfo.Arguments = "-x -o """ & decodedFile & """ """ & wavFile & """"
                decoder.Start()
                decoder.WaitForExit()
                succeeded = decoder.ExitCode = 0
            End Using
            If Not succeeded Then
                FileServices.FileServices.FileService.yqe(decodedFile, True)
            Else
                file.SetBitDepth(24)
                FileServices.FileServices.FileService.yqe(wavFile, True)
                FileServices.FileServices.FileService.yqh(decodedFile, wavFile, False)
            End If
        Catch ex As Exception
            ErrorLog.WriteExceptionToLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Completion callback of the rip run. A False result counts as a rip failure before FinishRip
    ''' runs. With all three counters at zero it announces success and, if the form is not visible,
    ''' closes with OK.
    ''' </summary>
    Private Sub RipCompleted(sender As Object, success As Boolean)
        If Not _isClosing Then
            If Not success Then
                _ripFailures += 1
            End If
            FinishRip()
            If _ripFailures = 0 AndAlso _verifyFailures = 0 AndAlso _encodeFailures = 0 Then
                StatusReporter.ikj(Localiser.GetText("Rip.msg.Crsc", "CD rip successfully completed"))
                If Not Me.Visible Then
                    RaiseDialogResult(DialogResult.OK)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Restores the idle UI after a rip or an Encode Selected run, resets taskbar progress with the
    ''' overall outcome and plays the completion sound. Verify failures bring the window back with
    ''' Encode Selected enabled, and other failures show a message. Only a fully clean run reaches
    ''' the eject-box call to _ripDrive.ShouldSkipSync and the success text.
    ''' </summary>
    Private Sub FinishRip()
        IsRipping = False
        DetachDriveHandlers()
        encodeSelectedButton.SetEnabled(False)
        startButton.EnabledFlag = True
        driveComboBox.EnabledFlag = True
        hdcdCheckBox.EnabledFlag = True
        driveSettingsButton.EnabledFlag = True
        albumArtistTextBox.aokp = False
        albumTextBox.aokp = False
        composerTextBox.aokp = False
        publisherTextBox.aokp = False
        yearTextBox.aokp = False
        genreTextBox.aokp = False
        discNumberTextBox.aokp = False
        discCountTextBox.aokp = False
        perTrackOption.EnabledFlag = True
        perDiscOption.EnabledFlag = True
        minimiseCheckBox.EnabledFlag = True
        trackGrid.qvc(0)
        trackGrid.Refresh()
        selectAllCheckBox.EnabledFlag = perTrackOption.aoju
        closeButton.EnabledFlag = True
        closeButton.Text = Localiser.agbr
        StatusReporter.ioi(New ViewKey(If(RipSettings.AddToInbox, PlaylistKind.Inbox, PlaylistKind.Library)))
        Me.Update()
        Me.Cursor = Cursors.Default
        TaskbarIntegration.ScheduleProgressReset(_verifyFailures = 0 AndAlso _encodeFailures = 0 AndAlso _ripFailures = 0, True)
        If playSoundCheckBox.Checked Then
            ' An empty sound setting plays the system asterisk; otherwise the configured sound
            ' plays.
            If RipSettings.PlaySoundUrl.IsEmpty() Then
                SystemSounds.Asterisk.Play()
            Else
                PlaybackService.ajka(RipSettings.PlaySoundUrl)
            End If
        End If
        If _verifyFailures > 0 Then
            encodeSelectedButton.EnabledFlag = True
            encodeSelectedButton.SetEnabled(True)
            _hostForm.Visible = True
            _hostForm.WindowState = FormWindowState.Normal
            Dim showOption As Boolean = True
            MessageDialog.ShowCustomMessageBox(Me, MessageDialog.InformationTitle, MessageBoxIcon.Exclamation, Localiser.GetText("Rip.msg.Natsv-ycet", "Not all tracks successfully verified - you can encode the failed tracks by clicking the 'Encode Selected' button"), MessageBoxButtons.OK, DialogResult.OK, Nothing, showOption)
            ' Per track, rows of tasks that did not fail verification get qya(False), leaving only
            ' the failed tracks selected for Encode Selected.
            If RipSettings.SaveIndividualTracks Then
                For Each task As RipTask In _ripTasks
                    If task._state <> RipTaskState.VerifyFailed Then
                        For Each outputId As Integer In task._trackOutputIds
                            trackGrid.qtg(outputId).qya(False)
                        Next
                    End If
                Next
                trackGrid.qvh()
                Return
            End If
        Else
            ' Encode or rip failures show a message and skip both the eject step and the success
            ' text.
            If _encodeFailures > 0 OrElse _ripFailures > 0 Then
                _hostForm.Visible = True
                MessageDialog.ShowInformation(Localiser.GetText("Rip.msg.Natwsrae", "Not all tracks were successfully ripped and encoded"))
                Return
            End If
            If ejectCheckBox.Checked Then
                _ripDrive.ShouldSkipSync()
            End If
            BackgroundRunner.ajwn(Localiser.GetText("Rip.msg.Crsc", "CD rip successfully completed"))
        End If
    End Sub

    ''' <summary>
    ''' The first TrackStarted of a rip starts the clock, and the row status is set with scrollTo
    ''' True.
    ''' </summary>
    Private Sub Drive_TrackStarted(trackIndex As Integer)
        If _ripStartTicks = 0L Then
            _ripStartTicks = Now.Ticks
        End If
        Program.InvokeOnUi(New TrackStatusHandler(AddressOf SetTrackStatus), New Object() {_ripJob._startIndex + trackIndex, "ripping...", True})
    End Sub

    Private Sub Drive_Progress(trackIndex As Integer, percent As Integer, speed As Double, bytesDone As Integer)
        ReportProgress(trackIndex, percent, speed, bytesDone, _rippingText, True)
    End Sub

    ''' <summary>
    ''' Builds the row text and the overall time estimate. Speed 8.4 at 42% gives 'ripping 8X...
    ''' 42%'. Verify passes showSpeed False and gets 'verifying... 42%'. A zero speed gives no
    ''' estimate.
    ''' </summary>
    Private Sub ReportProgress(trackIndex As Integer, percent As Integer, speed As Double, bytesDone As Integer, stageText As String, showSpeed As Boolean)
        Dim status As String = stageText
        Dim estimatedMs As Integer
        Dim speedMultiple As Integer = CInt(speed)
        If speedMultiple = 0 OrElse Not showSpeed Then
            status = status & "... "
        Else
            status = status & " " & CStr(speedMultiple) & "X... "
        End If
        status = status & CStr(percent) & "%"
        If speed = 0.0 Then
            estimatedMs = -1
        Else
            ' The remaining work is divided by speed × 176.4 per second: 176,400 remaining at
            ' speed 1.0 gives 176,400 / 1024 / 176.4 × 1000 ≈ 977 ms.
            estimatedMs = CInt((_totalSectors - _sectorsRead - bytesDone) / 1024.0 / (speed * 176.4) * 1000.0)
        End If
        Program.InvokeOnUi(New MethodInvoker(Sub()
                                                 SetTrackStatus(_ripJob._startIndex + trackIndex, status, False)
                                                 ' Ticks are 100 ns, so dividing by 10,000 gives
                                                 ' milliseconds.
                                                 Dim elapsed As New Duration((Now.Ticks - _ripStartTicks) \ 10000L)
                                                 Dim progressText As String
                                                 ' For the first five seconds, or without an
                                                 ' estimate, only the elapsed time is shown.
                                                 If elapsed.Milliseconds < 5000 OrElse estimatedMs < 0 Then
                                                     status = Localiser.GetText("Rip.msg.Ridu", "Rip duration") & ": " & elapsed.Format(TimeFormat.Full)
                                                 Else
                                                     ' Running average of elapsed plus remaining time. An
                                                     ' average of 60,000 over 10 samples with a new total
                                                     ' of 71,000 gives (600,000 + 71,000) / 11 = 61,000.
                                                     ' The count stops at 10, so each new value keeps a
                                                     ' weight of one in eleven.
                                                     _averageEstimateMs = (_averageEstimateMs * _estimateSamples + elapsed.Milliseconds + estimatedMs) / (_estimateSamples + 1)
                                                     If _estimateSamples < 10 Then
                                                         _estimateSamples += 1
                                                     End If
                                                     ' One second is added to the shown total, and
                                                     ' taskbar progress scales elapsed time to 90: 30,000
                                                     ' elapsed of a 60,000 total sets 45.
                                                     Dim total As New Duration(CInt(_averageEstimateMs) + 1000)
                                                     progressText = elapsed.Format(TimeFormat.Full) & " / " & total.Format(TimeFormat.Full)
                                                     TaskbarIntegration.SetProgressValue(elapsed.Milliseconds * 90 \ total.Milliseconds)
                                                     status = Localiser.GetText("Rip.msg.Ridu", "Rip duration") & "  " & progressText
                                                     BackgroundRunner.ajwm(String.Format(Localiser.GetText("Rip.msg.Ri0{", "Ripping   {0}   '{1}'"), progressText, _currentRipTitle))
                                                 End If
                                                 SetStatusText(status)
                                             End Sub))
    End Sub

    Private Sub Drive_TrackCompleted(trackIndex As Integer)
        Program.InvokeOnUi(New TrackStatusHandler(AddressOf SetTrackStatus), New Object() {_ripJob._startIndex + trackIndex, Localiser.GetText("Rip.msg.rico", "rip completed"), False})
    End Sub

    Private Sub Drive_VerifyTrackStarted(trackIndex As Integer)
        Program.InvokeOnUi(New TrackStatusHandler(AddressOf SetTrackStatus), New Object() {_ripJob._startIndex + trackIndex, _verifyingText & "...", False})
    End Sub

    Private Sub Drive_VerifyProgress(trackIndex As Integer, percent As Integer, speed As Double, bytesDone As Integer)
        ReportProgress(trackIndex, percent, speed, bytesDone, _verifyingText, False)
    End Sub

    ''' <summary>
    ''' Builds the verify result text. No errors give 'verify OK'; C2 errors alone give the sector
    ''' count. Sample errors above 0.1% give a percentage: 5,000 of 1,000,000 reads '0.5% in error'.
    ''' Smaller ones give errorSamples divided by 4, rounded up, so 10 shows as 3.
    ''' </summary>
    Private Sub Drive_VerifyTrackCompleted(trackIndex As Integer, errorSamples As Integer, totalSamples As Integer, c2Errors As Integer)
        Dim status As String
        If errorSamples = 0 AndAlso c2Errors = 0 Then
            status = Localiser.GetText("Rip.msg.veOK", "verify OK")
        ElseIf errorSamples = 0 Then
            status = String.Format(Localiser.GetText("Rip.msg.secwc2er", "{0} sectors with C2 errors"), c2Errors)
        Else
            Dim errorPercent As Double = errorSamples * 100.0 / totalSamples
            Dim detail As String
            If errorPercent > 0.1 Then
                detail = String.Format(Localiser.GetText("Rip.msg.PerError", "{0}% in error"), errorPercent.ToString("0.0"))
            Else
                detail = String.Format(Localiser.GetText("Rip.msg.SampFail", "{0} samples failed"), (errorSamples + 3) \ 4)
            End If
            If c2Errors > 0 Then
                detail = detail & ", " & String.Format(Localiser.GetText("Rip.msg.secwc2er", "{0} sectors with C2 errors"), c2Errors)
            End If
            status = _verifyFailedText & " (" & detail & ")"
        End If
        Program.InvokeOnUi(New TrackStatusHandler(AddressOf SetTrackStatus), New Object() {_ripJob._startIndex + trackIndex, status, False})
    End Sub

    Private Sub Drive_CorrectionStarted()
        Program.InvokeOnUi(New StatusTextHandler(AddressOf SetStatusText), New Object() {Localiser.GetText("Rip.msg.atre", "attempting to recover errors...")})
    End Sub

    ''' <summary>
    ''' The row gets this fixed text whatever state the track is in.
    ''' </summary>
    Private Sub Drive_SectorLost(trackIndex As Integer)
        Program.InvokeOnUi(New TrackStatusHandler(AddressOf SetTrackStatus), New Object() {_ripJob._startIndex + trackIndex, Localiser.GetText("Rip.msg.rdw8mr", "recovery done with 8 matching re-reads"), False})
    End Sub

    Private Sub Drive_CorrectionCompleted(remainingErrors As Integer)
        ' The verify-failure counter is raised only from the read results, so it is kept here.
        Program.InvokeOnUi(New StatusTextHandler(AddressOf SetStatusText), New Object() {""})
    End Sub

    ''' <summary>
    ''' Shows non-empty text right-aligned and hides the label for empty text; repeating the current
    ''' text does nothing. LookupDisc and SearchArtwork set left alignment themselves.
    ''' </summary>
    Private Sub SetStatusText(text As String)
        If text <> statusLabel.Text Then
            statusLabel.TextAlign = ContentAlignment.MiddleRight
            statusLabel.Text = text
            If text.Length = 0 Then
                If statusLabel.GetEnabled() Then
                    statusLabel.SetEnabled(False)
                    Return
                End If
            ElseIf Not statusLabel.GetEnabled() Then
                statusLabel.SetEnabled(True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the MediaFile for one track, or for the whole disc when track is Nothing. It sets
    ''' disc tags from the job, track tags when a track is given, the output path from the per-track
    ''' or album template, artwork and category. The template follows
    ''' RipSettings.SaveIndividualTracks, which the radio buttons keep in step.
    ''' </summary>
    Private Function CreateMediaFile(job As RipJob, track As TrackEntry) As MediaFile
        Dim file As New MediaFile()
        file.SetTagValue(TagCode.AlbumArtist, job._discInfo.Artist)
        file.SetTagValue(TagCode.Album, job._discInfo.Title)
        file.SetTagValue(TagCode.Publisher, job._discInfo.Genre)
        file.SetTagValue(TagCode.Composer, job._discInfo.Composer)
        ' A single genre is stored as it is; several put the first in Genre and all of them,
        ' joined with Chr(0), in GenreSplits. A split of {Rock, Pop} stores Genre 'Rock' and
        ' GenreSplits 'Rock' Chr(0) 'Pop'.
        Dim genres As String() = TextUtilities.SplitList(job._discInfo.Comment)
        If genres.Length <= 1 Then
            file.SetTagValue(TagCode.Genre, job._discInfo.Comment)
        Else
            file.SetTagValue(TagCode.Genre, genres(0))
            file.SetTagValue(TagCode.GenreSplits, TextUtilities.JoinWithChar(genres, ChrW(0)))
        End If
        file.SetTagValue(TagCode.Year, job._discInfo.Album)
        file.SetTagValue(CType(87, TagCode), job._discInfo.CountMarked().ToString())
        ' Zero disc numbers, from empty or unparsable boxes, add no tags.
        If job._discInfo.TrackNumber > 0 Then
            file.SetTagValue(TagCode.DiscNo, job._discInfo.TrackNumber.ToString())
        End If
        If job._discInfo.DiscNumber > 0 Then
            file.SetTagValue(TagCode.DiscCount, job._discInfo.DiscNumber.ToString())
        End If
        ' A missing track artist falls back to the album artist and then to 'Unknown Artist'; a
        ' missing title becomes 'Unknown Title'.
        If track IsNot Nothing Then
            If String.IsNullOrEmpty(track.Artist) Then
                file.SetTagValue(CType(32, TagCode), If(String.IsNullOrEmpty(job._discInfo.Artist), Localiser.GetText("Rip.msg.UnAr", "Unknown Artist"), job._discInfo.Artist))
            Else
                file.SetTagValue(TagCode.Artist, track.Artist)
            End If
            file.SetTagValue(CType(65, TagCode), If(String.IsNullOrEmpty(track.Title), Localiser.GetText("Rip.msg.UnTi", "Unknown Title"), track.Title))
            file.SetTagValue(TagCode.TrackNo, track.TrackNumber.ToString())
        End If
        Dim folder As FolderPath = RipSettings.GetFolderPathOrDefault()
        If RipSettings.SaveIndividualTracks Then
            file.Path = RipSettings.FilenameTemplate.abxe(folder, file, RipSettings.GetCodec().afzy, 0)
        Else
            file.Path = RipSettings.AlbumFilenameTemplate.abxe(folder, file, RipSettings.GetCodec().afzy, 0)
            ' 'pending' holds the album file's cue sheet tag until RipTracks and EncodeTrack write
            ' the real sheet.
            file.SetTagValue(TagCode.FileCueSheet, "pending")
        End If
        If Not RipSettings.AddToInbox AndAlso AppState.hrd Then
            file.Path = AppState.hre.ctx(file, file.Path, CType(1, MediaKind), False)
        End If
        ' When the codec's agaa is set, '.lossy' goes before the extension: 'Song.m4a' becomes
        ' 'Song.lossy.m4a'.
        If RipSettings.GetCodec().agaa Then
            file.Path = TempFiles.ResolveFile(file.Path.GetDirectory(), file.Path.GetNameWithoutExtension() & ".lossy" & file.Path.GetExtension())
        End If
        If job._artworkInfo IsNot Nothing AndAlso ArtworkService.TryAddArtworkQuietly(file, job._artworkInfo) Then
            file.Artwork.alxz(job._artworkInfo.Descriptor)
        End If
        file.Category = MediaKind.None
        Return file
    End Function

    ''' <summary>
    ''' Turns a ripped WAV into the final file. In order it does an optional AccurateRip match and
    ''' an optional pre-gap trim, moves or encodes the WAV to the target path, writes the cue sheet
    ''' and tags, moves the file in the library and sets the row statuses. It runs on TaskQueue
    ''' workers for per-track rips and on the rip thread for per-disc rips. A failure raises
    ''' _encodeFailures per output row and deletes partial outputs, and the temp WAV is deleted in
    ''' every case.
    ''' </summary>
    Private Function EncodeTrack(state As Object) As Boolean
        Dim success As Boolean
        Dim task As RipTask = DirectCast(state, RipTask)
        Dim file As MediaFile
        Dim status As String
        Dim encodedFile As FilePath2
        Dim targetPath As FilePath2
        Dim completed As Boolean = False
        file = task._tags
        targetPath = file.Path
        encodedFile = FilePath2.Empty
        Try
            If RipSettings.Codec = AudioFormat.Wave Then
                status = Localiser.GetText("Rip.msg.saving...", "saving...")
            Else
                status = _encodingText & "..."
            End If
            For Each outputId As Integer In task._trackOutputIds
                Program.InvokeOnUi(New TrackStatusHandler(AddressOf SetTrackStatus), New Object() {outputId, status, False})
            Next
            ' GetMatchKind scores against the number of output rows: 1 for a track, every flagged
            ' row for a disc.
            If Not task._verifyEnabled Then
                task._accuracy = MatchKind.NotVerified
            Else
                Try
                    If Not task._isPerTrack Then
                        task._verifyResult = AccurateRipClient.MatchTracks(_ripDrive, task._cueSheet, _accurateRipEntries)
                    Else
                        task._verifyResult = AccurateRipClient.MatchTracks(_ripDrive, task._cueSheet, task._trackIndex, _accurateRipEntries)
                    End If
                    task._accuracy = GetMatchKind(task._verifyResult, task._trackOutputIds.Count)
                Catch ex As Exception
                    task._accuracy = MatchKind.NotVerified
                    ErrorLog.WriteExceptionToLog(ex)
                End Try
            End If
            ' Remove mode cuts the next track's frame count off the end of this WAV; the last
            ' track, and tracks whose next count is zero, stay whole.
            If RipSettings.TrackPreGapHandling = AddMode.Remove AndAlso task._isPerTrack AndAlso task._trackIndex < task._sampleCounts.Length - 1 AndAlso task._sampleCounts(task._trackIndex + 1) > 0 Then
                TrimPreGap(task._wavFile, task._sampleCounts(task._trackIndex + 1))
            End If
            If RipSettings.Codec = AudioFormat.Wave Then
                file.Path = targetPath
                FileServices.FileServices.FileService.yqi(task._wavFile, file.Path, False)
            Else
                ' The encoder reads from the WAV path set on the file, and afterwards the path
                ' returns to the target.
                file.Path = task._wavFile
                encodedFile = TagReader.ggw(task._selection, file, RipSettings.GetEncodingSettings(), 0, False, SourceKind.Track, True, False).Path
                file.Path = targetPath
                FileServices.FileServices.FileService.yqi(encodedFile, file.Path, False)
                encodedFile = FilePath2.Empty
            End If
            ' Per-disc files get the cue sheet with the target file name; per-track files get an
            ' empty cue sheet tag.
            If task._isPerTrack Then
                file.SetTagValue(TagCode.FileCueSheet, "")
            Else
                task._cueSheet.TrackFile = CType(targetPath.GetFileName(), FilePath2)
                file.SetTagValue(TagCode.FileCueSheet, task._cueSheet.ToString())
            End If
            file.aefi(True, False)
            TrackLibrary.WriteTagsNow(New TagChangeRecord(file, task._artworkList, DirectCast(Nothing, TrackSelection)))
            If RipSettings.AddToInbox Then
                TrackLibrary.MoveTrack(file, CType(2, MediaKind), Nothing)
            Else
                TrackLibrary.MoveTrack(file, CType(1, MediaKind), Nothing)
            End If
            ' From here on the output is kept, even if a status update fails.
            completed = True
            For Each outputId As Integer In task._trackOutputIds
                status = Localiser.GetText("Rip.msg.ripped", "ripped")
                If task._verifyEnabled Then
                    Dim accuracy As MatchKind = MatchKind.None
                    If task._isPerTrack Then
                        accuracy = task._accuracy
                    Else
                        ' Per-disc rows look up their own result: an item's Index - 1 equals the
                        ' row, so row 4 takes the item with Index 5. Rows without an item stay
                        ' plain 'ripped'.
                        Dim keys As List(Of SortKey) = task._verifyResult.Items
                        For i As Integer = 0 To keys.Count - 1
                            If keys(i).Index - 1 = outputId Then
                                accuracy = keys(i).Value
                                Exit For
                            End If
                        Next
                    End If
                    Select Case accuracy
                        Case MatchKind.Accurate
                            status = Localiser.GetText("Rip.msg.acri", "accurately ripped")
                        Case MatchKind.PartialMatch
                            status = Localiser.GetText("Rip.msg.paacri", "partially accurate rip")
                        Case MatchKind.Inaccurate
                            status = Localiser.GetText("Rip.msg.inri", "inaccurately ripped")
                    End Select
                End If
                Program.InvokeOnUi(New TrackUpdateHandler(Sub(row As Integer, text As String)
                                                              trackGrid.qtg(row).qyb(5).qxv(text)
                                                              trackGrid.qvi(row)
                                                              Me.Update()
                                                          End Sub), New Object() {outputId, status})
            Next
            success = True
        Catch ex As ThreadAbortException
        Catch ex As Exception
            If Not TypeOf ex Is AutoShutdownException Then
                ErrorLog.WriteExceptionToLog(ex)
            End If
            ' Each output row counts one encode failure, and SetTrackError also counts one rip
            ' failure per row.
            For Each outputId As Integer In task._trackOutputIds
                _encodeFailures += 1
                Program.InvokeOnUi(New TrackErrorHandler(AddressOf SetTrackError), New Object() {outputId, String.Format(Localiser.GetText("Rip.msg.enfa0", "encoding failed: {0}"), ex.Message)})
            Next
            success = False
        Finally
            ' An incomplete run removes the encoded temp, the target and the file's current path,
            ' and marks the task Failed.
            If Not completed Then
                If Not encodedFile.IsEmpty() Then
                    FileServices.FileServices.FileService.yqe(encodedFile, True)
                End If
                FileServices.FileServices.FileService.yqe(targetPath, True)
                FileServices.FileServices.FileService.yqe(file.Path, True)
                task._state = RipTaskState.Failed
            End If
            FileServices.FileServices.FileService.yqe(task._wavFile, True)
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Scores one AccurateRip record against the number of tracks checked. With 10 rows, amdo 10 is
    ''' Accurate; amdo 7, or any Misses, is PartialMatch; neither is Inaccurate. No record at all is
    ''' NotVerified.
    ''' </summary>
    Private Function GetMatchKind(result As CacheRecord, trackCount As Integer) As MatchKind
        Dim kind As MatchKind
        If result Is Nothing Then
            kind = MatchKind.NotVerified
        ElseIf result.amdo = trackCount Then
            kind = MatchKind.Accurate
        ElseIf result.amdo > 0 OrElse result.Misses > 0 Then
            kind = MatchKind.PartialMatch
        Else
            kind = MatchKind.Inaccurate
        End If
        Return kind
    End Function

    ''' <summary>
    ''' The new length is amfz less frames × 588 × 4 bytes, so 150 frames removes 352,800 bytes;
    ''' when the result is not positive the file is left unchanged.
    ''' </summary>
    Private Sub TrimPreGap(wavFile As FilePath2, frames As Integer)
        Dim length As Long = DeviceRegistry.GetProperties(wavFile).amfz - frames * 588 * 4
        If length > 0L Then
            Using stream As System.IO.FileStream = FileServices.FileServices.FileService.yqk(wavFile, System.IO.FileMode.Open, System.IO.FileAccess.ReadWrite, System.IO.FileShare.None, 4096, False)
                stream.SetLength(length)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Runs the gain calculation over every task that is not Failed, then saves metadata for files
    ''' still available. An exception marks every task's rows with the error. Afterwards it clears
    ''' the status and calls FinishRip only for Encode Selected, since RipCompleted does that for
    ''' full rips.
    ''' </summary>
    Private Function AnalyseVolume(tasks As List(Of RipTask)) As Boolean
        Dim success As Boolean = True
        Try
            BackgroundRunner.ajwm(Localiser.GetText("Rip.msg.Anvo", "Analysing volume"))
            Program.InvokeOnUi(New StatusTextHandler(AddressOf SetStatusText), New Object() {Localiser.GetTextWithEllipsis("Rip.msg.Anvo", "Analysing volume")})
            Dim files As New List(Of MediaFile)
            For Each task As RipTask In tasks
                If task._state <> RipTaskState.Failed Then
                    files.Add(task._tags)
                End If
            Next
            Dim errors As New List(Of KeyValuePair(Of Integer, Exception))
            TagReader.GainCalculatorInstance.ghh(files, SourceKind.All, 0.0, Nothing, errors)
            For Each task As RipTask In tasks
                Dim file As MediaFile = task._tags
                If TrackLibrary.IsAvailable(file.Path) Then
                    file.aefi()
                    TrackLibrary.SaveMetadata(file)
                End If
            Next
        Catch ex As ThreadAbortException
        Catch ex As Exception
            ErrorLog.WriteExceptionToLog(ex)
            success = False
            For Each task As RipTask In tasks
                For Each outputId As Integer In task._trackOutputIds
                    Program.InvokeOnUi(New TrackStatusHandler(AddressOf SetTrackStatus), New Object() {outputId, String.Format(Localiser.GetText("Rip.msg.rbvaf-", "ripped but volume analysis failed - {0}"), ex.Message), False})
                Next
            Next
        End Try
        Program.InvokeOnUi(New StatusTextHandler(AddressOf SetStatusText), New Object() {""})
        ' _isEncodingSelected tells the Encode Selected path apart from a full rip here.
        If _isEncodingSelected Then
            Program.InvokeOnUi(New MethodInvoker(AddressOf FinishRip))
        End If
        Return success
    End Function

    ''' <summary>
    ''' When scrollTo is set the row goes to qvc first; then status cell 5 is written and qvi is
    ''' called for the row.
    ''' </summary>
    Private Sub SetTrackStatus(row As Integer, status As String, scrollTo As Boolean)
        If scrollTo Then
            trackGrid.qvc(row)
        End If
        trackGrid.qtg(row).qyb(5).qxv(status)
        trackGrid.qvi(row)
    End Sub

    ''' <summary>
    ''' Every error reported here counts as a rip failure, which RipTracks, RipCompleted and
    ''' FinishRip read.
    ''' </summary>
    Private Sub SetTrackError(row As Integer, status As String)
        _ripFailures += 1
        trackGrid.qtg(row).qyb(5).qxv(status)
        trackGrid.qvi(row)
    End Sub

    ''' <summary>
    ''' Hooks all nine drive events to _drive. Call it only while _drive is set, and pair it with
    ''' DetachDriveHandlers before _drive changes.
    ''' </summary>
    Private Sub AttachDriveHandlers()
        _driveHandlersAttached = True
        _drive.AddTrackStarted(New CdDrive.TrackStartedHandler(AddressOf Drive_TrackStarted))
        _drive.AddProgress(New CdDrive.ProgressHandler(AddressOf Drive_Progress))
        _drive.AddTrackCompleted(New CdDrive.TrackCompletedHandler(AddressOf Drive_TrackCompleted))
        _drive.AddVerifyTrackStarted(New CdDrive.VerifyTrackStartedHandler(AddressOf Drive_VerifyTrackStarted))
        _drive.AddVerifyProgress(New CdDrive.VerifyProgressHandler(AddressOf Drive_VerifyProgress))
        _drive.AddVerifyTrackCompleted(New CdDrive.VerifyTrackCompletedHandler(AddressOf Drive_VerifyTrackCompleted))
        _drive.AddCorrectionStarted(New CdDrive.CorrectionStartedHandler(AddressOf Drive_CorrectionStarted))
        _drive.AddSectorLost(New CdDrive.SectorLostHandler(AddressOf Drive_SectorLost))
        _drive.AddCorrectionCompleted(New CdDrive.CorrectionCompletedHandler(AddressOf Drive_CorrectionCompleted))
    End Sub

    ''' <summary>
    ''' Unhooks from the current _drive, so it must run before _drive is replaced or cleared; the
    ''' flag turns extra calls into no-ops.
    ''' </summary>
    Private Sub DetachDriveHandlers()
        If _driveHandlersAttached Then
            _driveHandlersAttached = False
            _drive.RemoveTrackStarted(New CdDrive.TrackStartedHandler(AddressOf Drive_TrackStarted))
            _drive.RemoveProgress(New CdDrive.ProgressHandler(AddressOf Drive_Progress))
            _drive.RemoveTrackCompleted(New CdDrive.TrackCompletedHandler(AddressOf Drive_TrackCompleted))
            _drive.RemoveVerifyTrackStarted(New CdDrive.VerifyTrackStartedHandler(AddressOf Drive_VerifyTrackStarted))
            _drive.RemoveVerifyProgress(New CdDrive.VerifyProgressHandler(AddressOf Drive_VerifyProgress))
            _drive.RemoveVerifyTrackCompleted(New CdDrive.VerifyTrackCompletedHandler(AddressOf Drive_VerifyTrackCompleted))
            _drive.RemoveCorrectionStarted(New CdDrive.CorrectionStartedHandler(AddressOf Drive_CorrectionStarted))
            _drive.RemoveSectorLost(New CdDrive.SectorLostHandler(AddressOf Drive_SectorLost))
            _drive.RemoveCorrectionCompleted(New CdDrive.CorrectionCompletedHandler(AddressOf Drive_CorrectionCompleted))
        End If
    End Sub

    ''' <summary>
    ''' Input of one rip: disc info with one entry per grid row, the selected drive track indices
    ''' with their MediaFiles, an artwork snapshot, the cue sheet and the mode flags. Retry passes
    ''' rewrite the selection and the files.
    ''' </summary>
    Private NotInheritable Class RipJob
        Public _decodeHdcd As Boolean
        ''' <summary>
        ''' Added to drive track indices to get grid rows; StartRip sets it to 0.
        ''' </summary>
        Public _startIndex As Integer
        Public _discInfo As TrackEntry2
        Public _selectedTrackIndices As List(Of Integer)
        Public _artworkInfo As PictureInfo
        Public _perTrack As Boolean
        Public _cueSheet As CueSheet
        ''' <summary>
        ''' Per track, one file per selected index in the same order; per disc, a single file.
        ''' </summary>
        Public _mediaFiles As List(Of MediaFile) = New List(Of MediaFile)
    End Class

    Private NotInheritable Partial Class AccurateRipResultsForm
        Inherits FormBase

        ''' <summary>
        ''' Set when the only report record has an accurate count equal to its item count; the
        ''' dialog then returns OK however it is closed.
        ''' </summary>
        Private _matched As Boolean
        Private ReadOnly _panel As ScrollHost
        Private ReadOnly _messageLabel As TextLabel
        Private ReadOnly _resultsTextBox As TextBoxControl
        Private ReadOnly _retryButton As MessageButton
        Private ReadOnly _acceptButton As MessageButton
        Private ReadOnly _cancelButton As MessageButton

        ''' <summary>
        ''' When amkl is set, it and the results box font are disposed with the form.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If amkl IsNot Nothing Then
                amkl.Dispose()
                _resultsTextBox.Font.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Forces OK on every close of a matched report, so RipTracks leaves its loop with OK.
        ''' </summary>
        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            If _matched Then
                Me.DialogResult = System.Windows.Forms.DialogResult.OK
            End If
        End Sub

        ''' <summary>
        ''' Fills the report. An empty array closes at once with Cancel. The message depends on a
        ''' full match, a known offset, or an unknown one (Integer.MinValue). Each record prints the
        ''' same offset header, with '+' for positive values, then one line per item: a two-digit
        ''' index, Flags as eight hex digits, and the result with Priority, e.g. '05  [0000abcd]
        ''' Accurately ripped/ 12'.
        ''' </summary>
        Public Sub LoadAccurateRipReport(results As CacheRecord(), readOffset As Integer)
            If results.Length = 0 Then
                Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
                Close()
            Else
                _matched = False
                If results.Length = 1 AndAlso results(0).amdo = results(0).Items.Count Then
                    _matched = True
                    _messageLabel.Text = Localiser.GetText("Rip.msg.TrMwA", "The rip MATCHED accuraterip.com")
                ElseIf readOffset <> Integer.MinValue Then
                    _messageLabel.Text = Localiser.GetText("Rip.msg.TrdNamA-lb", "The rip did NOT accurately match accuraterip.com - listed below are the results for each track:")
                Else
                    _messageLabel.Text = Localiser.GetText("Rip.msg.AyCdroiuam", "As your CD drive read offset is unknown, all matches from accuraterip.com are displayed - listed below are the results for each track for different drive offsets:")
                End If
                Dim first As CacheRecord = results(0)
                Dim report As New StringBuilder(2048)
                report.Append("Disc ID: " & first.amdi & Environment.NewLine)
                For Each result As CacheRecord In results
                    report.Append("Offset ")
                    If readOffset > 0 Then
                        report.Append("+"c)
                    End If
                    report.Append(readOffset.ToString() & ":" & Environment.NewLine)
                    If result Is first Then
                        report.Append(Localiser.GetText("Rip.msg.[Rwsr", "#   [CRC]      Result/ #users with same result") & Environment.NewLine)
                    End If
                    For Each key As SortKey In result.Items
                        report.Append(key.Index.ToString("00"))
                        report.Append("  [" & String.Format("{0:x8}", key.Flags) & "] ")
                        Select Case key.Value
                            Case MatchKind.Accurate
                                report.Append(Localiser.GetText("Rip.msg.Acri", "Accurately ripped/ "))
                                report.Append(CStr(key.Priority) & Environment.NewLine)
                            Case MatchKind.PartialMatch
                                report.Append(Localiser.GetText("Rip.msg.Pama", "Partial match/ "))
                                report.Append(CStr(key.Priority) & Environment.NewLine)
                            Case Else
                                report.Append(Localiser.GetText("Rip.msg.Noma", "Not matched") & Environment.NewLine)
                        End Select
                    Next
                Next
                _resultsTextBox.Text = report.ToString()
            End If
            ' A matched rip can only be closed: Retry and Accept are disabled and Cancel is
            ' relabelled, while OnFormClosing still returns OK.
            If _matched Then
                _retryButton.SetEnabled(False)
                _acceptButton.SetEnabled(False)
                _cancelButton.Text = Localiser.agbr
            End If
        End Sub

        ''' <summary>
        ''' Retry makes RipTracks run another pass, Accept keeps the files, and Cancel has RipTracks
        ''' delete them.
        ''' </summary>
        Private Sub RetryButton_Click(sender As Object, e As EventArgs)
            Me.DialogResult = System.Windows.Forms.DialogResult.Retry
            Close()
        End Sub

        Private Sub AcceptButton_Click(sender As Object, e As EventArgs)
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Close()
        End Sub

        Private Sub CancelButton_Click(sender As Object, e As EventArgs)
            Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Close()
        End Sub
    End Class

    ''' <summary>
    ''' State of one rip output. _state goes from Pending to Ripping and then to Ripped,
    ''' VerifyFailed or Failed, and EncodeTrack can still set Failed. _trackIndex is the drive
    ''' track, or -1 for a per-disc task. _trackOutputIds are the grid rows it updates, and the
    ''' identity of _tags links a retried task to its first attempt.
    ''' </summary>
    Private NotInheritable Class RipTask
        Public _selection As TrackSelection
        Public _trackIndex As Integer
        Public _trackOutputIds As List(Of Integer)
        Public _state As RipTaskState = RipTaskState.Pending
        Public _verifyEnabled As Boolean
        Public _accuracy As MatchKind
        Public _verifyResult As CacheRecord
        Public _wavFile As FilePath2
        Public _tags As MediaFile
        Public _artworkList As List(Of PictureInfo) = New List(Of PictureInfo)
        ''' <summary>
        ''' Frame counts for all disc tracks, shared by every task of one pass.
        ''' </summary>
        Public _sampleCounts As Integer()
        Public _cueSheet As CueSheet
        Public _isPerTrack As Boolean
    End Class

    ''' <summary>
    ''' Chooses which halves of LookupDisc run: the metadata fetch, the AccurateRip download, or
    ''' both.
    ''' </summary>
    Private Structure RipRequest
        Public ReadOnly _fetchMetadata As Boolean
        Public ReadOnly _checkAccurateRip As Boolean

        Public Sub New(fetchMetadata As Boolean, checkAccurateRip As Boolean)
            _fetchMetadata = fetchMetadata
            _checkAccurateRip = checkAccurateRip
        End Sub
    End Structure

    ''' <summary>
    ''' Delegate shapes for handlers passed to Program.InvokeOnUi together with object-array
    ''' arguments.
    ''' </summary>
    Private Delegate Sub TrackStatusHandler(row As Integer, status As String, scrollTo As Boolean)
    Private Delegate Sub TrackErrorHandler(row As Integer, status As String)
    Private Delegate Sub TrackUpdateHandler(row As Integer, status As String)
    Private Delegate Sub StatusTextHandler(text As String)
End Class
