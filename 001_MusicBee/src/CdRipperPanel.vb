' Drives the CD ripping panel. It reads a disc's track list and CD-Text, then looks up album
' details, artwork and AccurateRip checksums on background threads, and lets the user edit tags
' per track. ProceedRip copies the form into a RipInformation and queues ExecuteRipCd on a task
' thread. That loop rips each selected track, or the whole disc into one file with a cue sheet,
' into temporary wave files and queues ExecuteVerifyAndEncode for each on an encoder thread queue.
' It then waits, and may rip again after the AccurateRip results dialog. Drive events and worker
' threads report back through MusicBeeApplication.Invoke into ShowMessage and ShowActionMessage.
' The failure counters, encodeList and isClosing are shared by the UI, task and encoder threads,
' and ShowRipFinished reads the counters to restore the controls and report the outcome.
Imports System.Text
Imports System.Threading
Imports MusicBee.Controls
Imports MusicBee.Media
Imports MusicBee.Net

Partial Friend NotInheritable Class CdRipperPanel
    Inherits DesignerPanel

#Region "Members"       

#Region "Constants"           

    ''' <summary>
    ''' The six headers are assigned to fileList in this order, and cells are read by position
    ''' throughout: 1 is track artist, 2 title, 3 time, 4 HDCD and 5 status. Reordering them would
    ''' break every item(n) access in this class.
    ''' </summary>
    Private ReadOnly fileCheckedCol As New Controls.ListView.ColumnHeader
    Private ReadOnly artistCol As New Controls.ListView.ColumnHeader
    Private ReadOnly trackNameCol As New Controls.ListView.ColumnHeader
    Private ReadOnly timeCol As New Controls.ListView.ColumnHeader()
    Private ReadOnly hdCdCol As New Controls.ListView.ColumnHeader()
    Private ReadOnly statusCol As New Controls.ListView.ColumnHeader

    ''' <summary>
    ''' Shown in the cover box whenever it has no image, and restored after a search, a reset or a
    ''' stopped lookup.
    ''' </summary>
    Private ReadOnly pictureMessage As String = Localisation.GetTranslation("Rip.msg.dahorctp", "drag artwork here or right click to paste")
    ''' <summary>
    ''' This text and the next are also compared with actionMessage.Text in ExecuteLoadArtwork,
    ''' which leaves the label showing either of them when the artwork search ends.
    ''' </summary>
    Private ReadOnly notOnAccurateRip As String = Localisation.GetTranslation("Rip.msg.dnoA", "disc not on AccurateRip")
    Private ReadOnly unableToAccessAccurateRip As String = Localisation.GetTranslation("Rip.msg.utqA", "unable to query AccurateRip")
    ''' <summary>
    ''' The three progress prefixes are matched with StartsWith in closeButton_Click to find rows
    ''' that were still in progress and mark them aborted, so row texts must begin with them.
    ''' </summary>
    Private ReadOnly rippingMessage As String = Localisation.GetTranslation("Rip.msg.ripping", "ripping")
    Private ReadOnly verifyingMessage As String = Localisation.GetTranslation("Rip.msg.verifying", "verifying")
    Private ReadOnly encodingMessage As String = Localisation.GetTranslation("Rip.msg.encoding", "encoding")
    Private ReadOnly verifyFailed As String = Localisation.GetTranslation("Rip.msg.vefa", "verify failed")
    ''' <summary>
    ''' The padding spaces give the in-rip cancel caption a distinct value; closeButton_Click
    ''' compares the button text with this exact string to tell that a rip is running.
    ''' </summary>
    Private ReadOnly cancelAfterMessage As String = " " & Localisation.CancelValue & " "

#End Region

#Region "Structures"

    ''' <summary>
    ''' Parameter bundle for QueryInternet, passed through ParameterizedThreadStart. A Nothing
    ''' provider list skips the album lookup and only fetches AccurateRip values, which is how
    ''' settingsButton_Click uses it.
    ''' </summary>
    Private Structure QueryInternetParameters
        Public ReadOnly Providers As List(Of WebHost)
        Public ReadOnly QueryAccurateRip As Boolean
        Public Sub New(ByVal providerList As List(Of WebHost), ByVal queryAccurate As Boolean)
            Me.Providers = providerList
            Me.QueryAccurateRip = queryAccurate
        End Sub
    End Structure

#End Region

#Region "Enums"

    ''' <summary>
    ''' AutoRip comes from the rip-on-insert setting in Load. In that mode the load paths call
    ''' ProceedRip by themselves once the track list, artwork and AccurateRip data are ready.
    ''' </summary>
    Private Enum RipMode
        Manual
        AutoRip
    End Enum

    ''' <summary>
    ''' Lifecycle of one EncodeInformation. It is Started while the drive copies audio. It becomes
    ''' Errors when the read reported track errors, Successful when it was queued for encoding, or
    ''' Deleted when the copy threw or the encode failed and its files were removed. Entries still
    ''' Started when the panel closes or resets have their temporary wave deleted.
    ''' </summary>
    Private Enum RipStatus
        NotStarted
        Started
        Errors
        Deleted
        Successful
    End Enum

    ''' <summary>
    ''' Pending while the artwork thread runs. Proceeding stays blocked until the state becomes
    ''' Ready, and the AccurateRip path starts an automatic rip only once it is Ready.
    ''' </summary>
    Private Enum PictureReadyState
        NotStarted
        Pending
        Ready
    End Enum

#End Region

#Region "Classes"

    ''' <summary>
    ''' Snapshot of the form taken by ProceedRip and handed to the rip task, so later edits in the
    ''' panel do not reach a running rip.
    ''' </summary>
    Private Class RipInformation
        Public HdCd As Boolean
        ''' <summary>
        ''' Added to a track index to get its row in fileList. ProceedRip sets it to 0, so rows and
        ''' zero-based track indices coincide.
        ''' </summary>
        Public FilelistOffset As Integer
        ''' <summary>
        ''' Album.Tracks holds one AlbumTrack for every row, audio or data, checked or not, so it
        ''' can be indexed by track position.
        ''' </summary>
        Public Album As AlbumInformation
        Public AnyTrackArtists As Boolean
        ''' <summary>
        ''' Zero-based indices of the tracks to rip. In per-track mode Files holds one file per
        ''' entry in the same order, and ExecuteRipCd relies on that when it walks both with one
        ''' counter.
        ''' </summary>
        Public Tracks As List(Of Integer)
        Public AlbumCover As Picture
        Public SingleFilePerTrack As Boolean
        Public CueSheet As CueSheet
        ''' <summary>
        ''' Per-track mode holds one target file per entry of Tracks; album mode holds exactly one
        ''' file for the whole disc.
        ''' </summary>
        Public Files As New List(Of MediaFile)
    End Class

    ''' <summary>
    ''' Work item for one output file. ExecuteRipCd creates it and ExecuteVerifyAndEncode processes
    ''' it on the encoder thread queue, and the same objects are kept in encodeList and
    ''' volumeLevelingList.
    ''' </summary>
    Private Class EncodeInformation
        ''' <summary>
        ''' Zero-based track number in per-track mode, or -1 for the single album file.
        ''' </summary>
        Public TrackIndex As Integer
        ''' <summary>
        ''' Rows that show this file's status: one row for a track file, or every audio row for the
        ''' album file.
        ''' </summary>
        Public FilelistIndices As List(Of Integer)
        Public RipStatus As RipStatus = RipStatus.NotStarted
        Public ValidateAccurateRip As Boolean
        Public AccurateRipStatus As AccurateRipMatchStatus
        Public AccurateRipResults As AccurateRipResult
        Public SoundUrl As Url
        Public File As MediaFile
        Public FilePictures As New List(Of Picture)
        ''' <summary>
        ''' One pregap frame count per disc track, shared by all entries of a rip. It stays all zero
        ''' when per-track mode keeps pregaps.
        ''' </summary>
        Public PreGapFrameCount() As Integer
        Public CueSheet As CueSheet
        Public SingleFilePerTrack As Boolean
    End Class

    ''' <summary>
    ''' Modal window listing AccurateRip results after a rip. Its DialogResult tells ExecuteRipCd
    ''' what to do next: OK continues, Retry rips the failed tracks again, and Cancel deletes the
    ''' encoded files.
    ''' </summary>
    Private NotInheritable Class CdRipperVerificationDialog
        Inherits Controls.Form

        ''' <summary>
        ''' Set by Load when a single result matched every track. OnFormClosing then turns the
        ''' outcome into OK, whichever way the window was closed.
        ''' </summary>
        Private matched As Boolean

        Private ReadOnly mainPanel As New Controls.Panel()
        Private ReadOnly message As New Controls.Label
        Private ReadOnly results As New Controls.TextBox
        Private ReadOnly retryButton As New Controls.Button
        Private ReadOnly actionButton As New Controls.Button
        Private ReadOnly closeButton As New Controls.Button

        ''' <summary>
        ''' Lays out fixed pixel bounds inside mainPanel, scales them to the font and sizes the
        ''' client area to the panel. It then positions the window using dialogLocation and hooks up
        ''' the three buttons.
        ''' </summary>
        Public Sub New(ByVal dialogLocation As Point)
            MyBase.New()
            SuspendLayout()

            Text = Localisation.GetTranslation("Rip.msg.AcRe", "AccurateRip.com Results")

            mainPanel.SuspendLayout()
            mainPanel.ShowBorders = True
            mainPanel.Size = New Size(414, 265)

            '
            'message
            '
            message.AutoSize = False
            message.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
            message.Bounds = New Rectangle(6, 10, 398, 28)
            message.TextAlign = ContentAlignment.TopLeft
            message.TextTrimStyle = TextTrimStyle.WordBreak

            '
            'retryButton
            '
            retryButton.ToolTipText = Localisation.GetTranslation("Rip.msg.Rtttfavusr", "Re-rip the tracks that failed accuraterip validation using secure rip mode")

            '
            'results
            '
            results.Font = New Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, GraphicsUnit.Point)
            results.ReadOnly = True
            results.ScrollBars = ScrollBars.Vertical
            results.MultiLine = True
            results.Bounds = New Rectangle(5, 44, 402, 174)
            results.TabStop = False

            '
            'retryButon
            '
            retryButton.Bounds = New Rectangle(164, 234, 80, 21)
            retryButton.Text = Localisation.GetTranslation("Rip.btn.ReTr", "Re-rip Tracks")

            '
            'actionButon
            '
            actionButton.Bounds = New Rectangle(254, 234, 70, 21)
            actionButton.Text = Localisation.GetTranslation("Rip.btn.Continue", "Continue")

            '
            'closeButon
            '
            closeButton.DialogResult = DialogResult.Cancel
            closeButton.Bounds = New Rectangle(334, 234, 70, 21)
            closeButton.Text = Localisation.GetTranslation("Rip.btn.CaRi", "Cancel Rip")

            mainPanel.Controls.AddRange(New Control() {message, results, retryButton, actionButton, closeButton})
            mainPanel.ScaleToFont()
            mainPanel.Location = SetClientSize(mainPanel.Size)
            Controls.Add(mainPanel)

            mainPanel.ResumeLayout(False)

            SetBoundedLocation(Me, dialogLocation, True)
            ResumeLayout(False)

            ' Cancel is the default outcome, so a window closed by its frame cancels the rip
            ' unless OnFormClosing turns it into OK.
            DialogResult = DialogResult.Cancel

            AddHandler retryButton.Click, AddressOf retryButton_Click
            AddHandler actionButton.Click, AddressOf actionButton_Click
            AddHandler closeButton.Click, AddressOf closeButton_Click
        End Sub

        ''' <summary>
        ''' Disposes the Courier font that the constructor created for the results box; the form
        ''' does not own that font otherwise.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                results.Font.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

        Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
            If matched Then DialogResult = DialogResult.OK
        End Sub

        ''' <summary>
        ''' An empty array closes the window at once with Cancel. One result whose match count
        ''' equals its track count is a full match; otherwise the message depends on whether the
        ''' drive read offset is known, with Int32.MinValue meaning unknown. The text is the disc
        ''' ID, then for each result an offset line, a header before the first result only, and one
        ''' line per track. For example, track 3 with CRC 1a2b matched by 42 submissions prints as
        ''' "03  [00001a2b] Accurately ripped/ 42".
        ''' </summary>
        Public Sub Load(ByVal results As AccurateRipResult(), ByVal driveReadOffset As Integer)
            If results.Length = 0 Then
                DialogResult = DialogResult.Cancel
                Close()
            Else
                matched = False
                If (results.Length = 1) AndAlso (results(0).MatchCount = results(0).Tracks.Count) Then
                    matched = True
                    message.Text = Localisation.GetTranslation("Rip.msg.TrMwA", "The rip MATCHED accuraterip.com")
                ElseIf driveReadOffset <> Int32.MinValue Then
                    message.Text = Localisation.GetTranslation("Rip.msg.TrdNamA-lb", "The rip did NOT accurately match accuraterip.com - listed below are the results for each track:")
                Else
                    message.Text = Localisation.GetTranslation("Rip.msg.AyCdroiuam", "As your CD drive read offset is unknown, all matches from accuraterip.com are displayed - listed below are the results for each track for different drive offsets:")
                End If

                Dim firstResult As AccurateRipResult = results(0)
                Dim sb As New StringBuilder(2048)
                sb.Append("Disc ID: " & firstResult.AccurateRipId & Environment.NewLine)

                For Each result As AccurateRipResult In results
                    sb.Append("Offset ")
                    ' Positive offsets get an explicit plus sign, so 6 prints as "Offset +6:" and
                    ' -30 as "Offset -30:".
                    If driveReadOffset > 0 Then sb.Append("+"c)
                    sb.Append(driveReadOffset.ToString() & ":" & Environment.NewLine)

                    If result Is firstResult Then _
                        sb.Append(Localisation.GetTranslation("Rip.msg.[Rwsr", "#   [CRC]      Result/ #users with same result") & Environment.NewLine)

                    For Each track As AccurateRipTrackResult In result.Tracks
                        sb.Append(track.TrackNo.ToString("00"))
                        ' The CRC is shown as eight lowercase hex digits with leading zeros,
                        ' keeping the columns aligned in the monospaced box.
                        sb.Append("  [" & String.Format("{0:x8}", track.Crc) & "] ")
                        Select Case track.AccurateRipStatus
                            Case AccurateRipMatchStatus.Accurate
                                sb.Append(Localisation.GetTranslation("Rip.msg.Acri", "Accurately ripped/ "))
                                sb.Append(CStr(track.MatchingSubmissionsCount) & Environment.NewLine)
                            Case AccurateRipMatchStatus.Partial
                                sb.Append(Localisation.GetTranslation("Rip.msg.Pama", "Partial match/ "))
                                sb.Append(CStr(track.MatchingSubmissionsCount) & Environment.NewLine)
                            Case Else
                                sb.Append(Localisation.GetTranslation("Rip.msg.Noma", "Not matched") & Environment.NewLine)
                        End Select
                    Next
                Next
                Me.results.Text = sb.ToString()
            End If

            ' On a full match only the close button stays, captioned Close; OnFormClosing still
            ' returns OK, so the rip carries on.
            If matched Then
                retryButton.Visible = False
                actionButton.Visible = False
                closeButton.Text = Localisation.CloseValue
            End If
        End Sub

        Private Sub retryButton_Click(ByVal sender As Object, ByVal e As EventArgs)
            DialogResult = DialogResult.Retry
            Close()
        End Sub

        Private Sub actionButton_Click(ByVal sender As Object, ByVal e As EventArgs)
            DialogResult = DialogResult.OK
            Close()
        End Sub

        Private Sub closeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
            DialogResult = DialogResult.Cancel
            Close()
        End Sub

    End Class

#End Region

#Region "Variables"

    ''' <summary>
    ''' True from ProceedRip until the rip ends. While it is set, a newly inserted disc does not
    ''' replace the drive or the track list.
    ''' </summary>
    Public IsActive As Boolean = False
    Private ReadOnly parentDialog As CdRipperDialog
    ''' <summary>
    ''' Guards driveSelector_SelectedIndexChanged so that filling the selector in Load does not
    ''' start a track-list load.
    ''' </summary>
    Private isLoadComplete As Boolean = False
    ''' <summary>
    ''' Set once the panel starts closing. Every callback marshalled to the UI thread checks it and
    ''' skips its GUI work.
    ''' </summary>
    Private isClosing As Boolean = False
    ''' <summary>
    ''' Whether the action button may be enabled. fileList_ItemCheckedChanged only updates the
    ''' button while this is true, and the background lookups clear or set it.
    ''' </summary>
    Private isProceedAllowed As Boolean = True
    ''' <summary>
    ''' Outcome of one pass of the rip loop. It is OK unless exceptions occurred or the verification
    ''' dialog returned Cancel or Retry.
    ''' </summary>
    Private ripProceedStatus As DialogResult
    Private ripHandlersLoaded As Boolean = False
    Private mode As RipMode
    ''' <summary>
    ''' Id of the registered QueryCancelAutoPlay message, answered in WndProc; 0 if registration
    ''' failed.
    ''' </summary>
    Private cancelAutoPlayMessageId As Integer
    ''' <summary>
    ''' Drive chosen in the selector. Rip event handlers are attached to it, so it must not change
    ''' while they are attached.
    ''' </summary>
    Private selectedCdDrive As CdStorage

    ''' <summary>
    ''' Drive captured by ProceedRip for the running rip. ExecuteRipCd and the encoder work read it
    ''' rather than selectedCdDrive, which a disc event can clear.
    ''' </summary>
    Private activeRipDrive As CdStorage
    ''' <summary>
    ''' True while QueryInternet fetches AccurateRip values. ExecuteLoadArtwork keeps proceeding
    ''' blocked while it is set.
    ''' </summary>
    Private retrievingAccurateRip As Boolean = False
    ''' <summary>
    ''' Nothing when the values are unknown or the service could not be reached, and an empty list
    ''' when the disc is not listed. Verification needs a non-empty list.
    ''' </summary>
    Private expectedAccurateRip As List(Of AccurateRipInformation)
    Private artworkLoaderThread As Thread = Nothing
    Private queryInternetThread As Thread = Nothing
    Private pictureReady As PictureReadyState = PictureReadyState.NotStarted
    ''' <summary>
    ''' Task thread for the current rip or encode-only pass. ShowRipFinished sets it to Nothing, and
    ''' encodeFailedButton_Click creates one if needed.
    ''' </summary>
    Private task As TaskManager.TaskThread = Nothing
    ''' <summary>
    ''' Pool of encoder threads sized and prioritised from the settings. Join waits for all queued
    ''' work, and Abort gives it one second to stop.
    ''' </summary>
    Private encoderThreadPool As ThreadQueue

    Private clearImageMenuItem As Controls.CustomToolStripMenuItem
    Private retrieveImageMenuItem As Controls.CustomToolStripMenuItem

    ''' <summary>
    ''' numExceptions is raised by ShowRipFailed and by abnormal task completion. numFailedRip is
    ''' raised by read errors or copy failures, and numFailedEncode once per row of a failed encode.
    ''' Together they decide the finish message, the eject and the auto-close.
    ''' </summary>
    Private numExceptions As Integer = 0
    Private numFailedRip As Integer = 0
    Private numFailedEncode As Integer = 0
    ''' <summary>
    ''' One entry per file of the current pass. It is cleared at the start of each loop pass, so
    ''' after a retry it holds only the re-ripped files.
    ''' </summary>
    Private ReadOnly encodeList As New List(Of EncodeInformation)
    ''' <summary>
    ''' Entries of the first pass, kept across retries for album volume analysis. Later passes
    ''' update the SoundUrl and RipStatus of the matching files.
    ''' </summary>
    Private ReadOnly volumeLevelingList As New List(Of EncodeInformation)
    ''' <summary>
    ''' True for an "Encode Selected" pass. ExecuteAlbumLeveling then calls ShowRipFinished itself,
    ''' since no rip task completion does it.
    ''' </summary>
    Private encodeOnly As Boolean = False

    Private activeRipInfo As RipInformation
    ''' <summary>
    ''' Ticks of the first RipStarted event of a rip, 0 until then. ShowProgressChange measures
    ''' elapsed time from it.
    ''' </summary>
    Private startTime As Long
    Private currentFileLabel As String
    ''' <summary>
    ''' Bytes read and total bytes for the rip. Both count each track twice when read verification
    ''' is on, because every sector is then read twice.
    ''' </summary>
    Private totalAudioBytesRead As Integer
    Private totalAudioByteCount As Integer
    ''' <summary>
    ''' Running average of the estimated total rip duration in milliseconds, and how many estimates
    ''' it holds, capped at 10.
    ''' </summary>
    Private lastEstimatedDuration As Double
    Private lastEstimatedDurationObservations As Integer

    ''' <summary>
    ''' Incremented at each ExecuteRipCd run and passed to the drive's copy calls.
    ''' </summary>
    Private sessionId As Integer = 0

#End Region

#End Region

#Region "Initialisation"

    ''' <summary>
    ''' Sets up the columns, aligns the labels to the widest one and wires the artwork context menu.
    ''' It also registers for AutoPlay cancellation and for disc insert and remove events, and
    ''' creates the encoder pool. The action button starts disabled until a disc's track list is
    ''' loaded and at least one track is checked.
    ''' </summary>
    Public Sub New(ByVal parent As CdRipperDialog)
        MyBase.New()

        Me.parentDialog = parent

        SuspendLayout()
        InitializeComponent()

        '
        'fileCheckedCol
        '
        fileCheckedCol.Text = ""
        fileCheckedCol.Width = 20
        fileCheckedCol.MaximumWidth = 20
        fileCheckedCol.MinimumWidth = 20

        '
        'artistCol
        '
        artistCol.Tag = "artistCol"
        artistCol.Text = "track artist"
        artistCol.Width = 130

        '
        'trackNameCol
        '
        trackNameCol.Tag = "trackNameCol"
        trackNameCol.Text = "track title"
        trackNameCol.Width = 198

        '
        'timeCol
        '
        timeCol.Tag = "timeCol"
        timeCol.Text = " time"
        timeCol.Width = 40

        '
        'hdcdCol
        '
        hdCdCol.Tag = ""
        hdCdCol.Text = "HDCD"
        ' Width 0 hides the HDCD column. ProceedRip widens it to 50 the first time an HDCD rip
        ' starts.
        hdCdCol.Width = 0
        hdCdCol.MaximumWidth = 50

        '
        'statusCol
        '
        statusCol.Tag = "statusCol"
        statusCol.Text = "status"
        statusCol.Width = 130
        ' The status column cannot be widened past 160 pixels scaled to the font.
        statusCol.MaximumWidth = Display.GetFontScaledWidth(160)

        '
        'fileList
        '
        fileList.Columns = New Controls.ListView.ColumnHeader() {fileCheckedCol, artistCol, trackNameCol, timeCol, hdCdCol, statusCol}

        Localisation.SetTranslatedValues("Rip", Controls)
        Me.ScaleToFont()

        '
        'actionMessage
        '
        actionMessage.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight

        '
        'messageLabel
        '
        messageLabel.Colors = Settings.CurrentTheme.Colors.FileListContent

        '
        'ripFromLabel & driveSelector
        '
        driveSelector.Left = ripFromLabel.Right + 3

        '
        'albumCover
        '
        albumCover.Text = pictureMessage

        '
        'fields
        '
        Dim maxLabelWidth As Integer = MusicBee.Controls.Form.GetWidth(New Win32Control() {albumArtistLabel, albumNameLabel, composerLabel, genreLabel, discNoLabel, ripAsLabel})
        ' Every label starts the widest label's width plus 4 pixels left of albumArtist. For
        ' example, a field at 120 and a widest label of 70 put every label at 46.
        Dim fieldLeft As Integer = albumArtist.Left - maxLabelWidth - 4
        albumArtistLabel.Left = fieldLeft
        albumNameLabel.Left = fieldLeft
        composerLabel.Left = fieldLeft
        genreLabel.Left = fieldLeft
        discNoLabel.Left = fieldLeft
        discOfLabel.Left = discNo.Right + 6
        totalDiscs.Left = discOfLabel.Right
        year.Left = albumArtist.Right - year.Width
        yearLabel.Left = year.Left - yearLabel.Width - 3

        '
        'ripAsLabel
        '
        ripAsLabel.Left = fieldLeft
        singleFileForAlbum.Left = singleFilePerTrack.Right + 8
        ejectCd.Left = onCompletionLabel.Right + 8
        playSound.Left = ejectCd.Right + 10

        settingsButton.Font = Fonts.Small
        actionMessage.Font = Fonts.Bold

        ' Genre offers multi-value suggestions from the known genre list.
        genre.AutoCompleteItems = ReferenceData.List(TagCode.Genre)
        genre.AutoCompleteMultiValue = True
        genre.AutoCompleteMode = AutoCompleteMode.Suggest

        '
        'selectAllCheck
        '
        selectAllCheck.Checked = True
        selectAllCheck.Left = fileList.Left + 5

        '
        'fileList
        '
        fileList.FitHeight(10, ejectCd)

        '
        'hdcdCheck
        '
        hdcdCheck.Visible = Win32.NativeIO.File.Exists(FileLocation.BuildUrl(Settings.EnvironmentSettings.StartupPath, "hdcd.exe"))

        albumCover.ContextMenuStrip = New PictureBoxContextMenu(albumCover, AddressOf artworkContextMenu_SearchBegin, AddressOf artworkContextMenu_SearchComplete, Nothing)

        Dim artworkMenu As PictureBoxContextMenu = DirectCast(albumCover.ContextMenuStrip, PictureBoxContextMenu)
        clearImageMenuItem = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Rip.menu.ClPi", "Clear Picture"), New EventHandler(AddressOf ClearImage))
        artworkMenu.AddMenuItem(clearImageMenuItem)

        ' The Windows shell sends this registered message before starting AutoPlay. WndProc
        ' answers it, so a disc inserted while the panel is open does not launch another AutoPlay
        ' handler.
        cancelAutoPlayMessageId = Win32.RegisterWindowMessage("QueryCancelAutoPlay")
        AddHandler StorageManager.CdMediaStatusChange, AddressOf StorageManager_CdMediaStatusChange

        ResumeLayout()

        ' The pool lives as long as the panel; each rip or encode-only pass queues work on it and
        ' joins it.
        encoderThreadPool = New ThreadQueue(Settings.EnvironmentConfiguration.EncodingThreadCount, Settings.EnvironmentConfiguration.EncodingPriority)

        ' Nothing may proceed until LoadCdTableOfContents has filled a track list.
        isProceedAllowed = False
        actionButton.Enabled = False
        parent.AcceptButton = actionButton

        AddHandler Me.driveSelector.SelectedIndexChanged, New EventHandler(AddressOf Me.driveSelector_SelectedIndexChanged)
        AddHandler Me.hdcdCheck.Click, New EventHandler(AddressOf Me.hdcdCheck_Click)
        AddHandler Me.singleFilePerTrack.Click, New EventHandler(AddressOf Me.singleFilePerTrack_Click)
        AddHandler Me.singleFileForAlbum.Click, New EventHandler(AddressOf Me.singleFileForAlbum_Click)
        AddHandler Me.albumArtist.Enter, New EventHandler(AddressOf Me.albumArtistName_Enter)
        AddHandler Me.albumArtist.TextChanged, New Controls.TextBox.TextChangedEventHandler(AddressOf Me.albumArtistName_TextChanged)
        AddHandler Me.albumArtist.Leave, New Controls.TextBox.LeaveEventHandler(AddressOf Me.albumArtistName_Leave)
        AddHandler Me.fileList.ItemCheck, New ItemCheckEventHandler(AddressOf Me.fileList_ItemCheck)
        AddHandler Me.fileList.ItemCheckedChanged, New Controls.ListView.ItemCheckedChangedEventHandler(AddressOf Me.fileList_ItemCheckedChanged)
        AddHandler Me.fileList.MouseClick, New MouseEventHandler(AddressOf Me.fileList_MouseClick)
        AddHandler Me.fileList.Scroll, New ScrollEventHandler(AddressOf Me.fileList_Scroll)
        AddHandler Me.editBox.Leave, New Controls.TextBox.LeaveEventHandler(AddressOf Me.editBox_Leave)
        AddHandler Me.settingsButton.Click, New EventHandler(AddressOf Me.settingsButton_Click)
        AddHandler Me.selectAllCheck.Click, New EventHandler(AddressOf Me.selectAllCheck_Click)
        AddHandler Me.encodeFailedButton.Click, New EventHandler(AddressOf Me.encodeFailedButton_Click)
        AddHandler Me.actionButton.Click, New EventHandler(AddressOf Me.actionButton_Click)
        AddHandler Me.closeButton.Click, New EventHandler(AddressOf Me.closeButton_Click)
    End Sub

    ''' <summary>
    ''' Stops background work. The artwork and lookup threads are aborted if alive, and the rip task
    ''' is aborted through its own dialog. The encoder pool gets one second, and an error is shown
    ''' if it is still running after that. IsActive is cleared last.
    ''' </summary>
    Private Sub Abort()
        If artworkLoaderThread IsNot Nothing AndAlso artworkLoaderThread.IsAlive Then
            artworkLoaderThread.Abort()
            artworkLoaderThread = Nothing
        End If

        If queryInternetThread IsNot Nothing AndAlso queryInternetThread.IsAlive Then
            queryInternetThread.Abort()
            queryInternetThread = Nothing
        End If

        If Not task Is Nothing Then task.AbortWithDialog()

        If Not encoderThreadPool Is Nothing AndAlso encoderThreadPool.IsAlive() AndAlso Not encoderThreadPool.Abort(1000) Then
            MusicBee.Controls.ConfirmationDialog.ShowError(ThreadQueue.AbortFailedMessage)
        End If

        IsActive = False
    End Sub

    ''' <summary>
    ''' Saves the completion checkboxes and deletes the temporary wave of any entry still being
    ''' copied. Errors are ignored, so closing always continues. Setting isClosing first makes
    ''' pending UI callbacks from worker threads do nothing.
    ''' </summary>
    Public Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        isClosing = True
        Settings.RipSettings.EjectCdOnCompletion = ejectCd.Checked
        Settings.RipSettings.PlaySoundOnCompletion = playSound.Checked

        Try
            For Each encodeInfo As EncodeInformation In encodeList
                If encodeInfo.RipStatus <> RipStatus.Started Then Continue For
                StorageManager.DeleteFile(encodeInfo.SoundUrl, True, True)
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Must follow Load, which sets selectedCdDrive. It makes closeButton the dialog's cancel
    ''' button and loads the track list only when that drive has a disc ready.
    ''' </summary>
    Public Sub CompleteInitialisation()
        parentDialog.CancelButton = closeButton
        albumArtist.Focus()

        If Not selectedCdDrive Is Nothing AndAlso selectedCdDrive.IsReady Then
            LoadCdTableOfContents()
        End If
    End Sub

    ''' <summary>
    ''' Fills the selector with every CD drive. A drive passed in is selected. With none passed, the
    ''' first ready drive becomes selectedCdDrive, since later drives then only compare against it.
    ''' If no drive is ready, index 0 is shown with the "No CD is loaded" message. isLoadComplete is
    ''' set last, so the selection change raised here is ignored.
    ''' </summary>
    Public Sub Load(ByVal cdDrive As CdStorage)
        selectedCdDrive = cdDrive
        mode = If(Settings.RipSettings.AutoRipOnInsert, RipMode.AutoRip, RipMode.Manual)

        'Populate drive selector with all available drives and select the current/first one
        driveSelector.BeginUpdate()
        driveSelector.Clear()
        Dim selectedIndex As Integer = 0
        Dim i As Integer = 0
        For Each sd As CdStorage In StorageManager.GetCdDrives()
            driveSelector.AddItem(sd)
            If Not selectedCdDrive Is Nothing Then
                If sd Is selectedCdDrive Then selectedIndex = i
            ElseIf sd.IsReady Then
                selectedIndex = i
                selectedCdDrive = sd
            End If
            i += 1
        Next
        ' The drop-down shows every drive without scrolling.
        driveSelector.MaxDropDownItems = driveSelector.ItemCount
        driveSelector.SelectedIndex = selectedIndex
        driveSelector.EndUpdate()

        singleFilePerTrack.Checked = Settings.RipSettings.SaveIndividualTracks
        singleFileForAlbum.Checked = Not singleFilePerTrack.Checked
        ' Picking individual tracks only makes sense with one file per track, so the select-all
        ' box follows that radio button.
        selectAllCheck.Enabled = singleFilePerTrack.Checked

        ejectCd.Checked = Settings.RipSettings.EjectCdOnCompletion
        playSound.Checked = Settings.RipSettings.PlaySoundOnCompletion
        autoMinimise.Checked = Settings.GuiSettings.AutoMinimiseDialogWindow

        If Not selectedCdDrive Is Nothing Then
            messageLabel.Visible = False
        Else
            messageLabel.Visible = True
            messageLabel.Text = Localisation.GetTranslation("Rip.msg.NCil", "No CD is loaded")
        End If
        isLoadComplete = True
    End Sub

    ''' <summary>
    ''' Grows fileList by the change in panel height and moves every control at or below the
    ''' completion options down by the same amount. Field widths stretch to fileList's right edge.
    ''' For a panel 40 pixels taller, fileList gains 40 pixels and the bottom row moves down 40. A
    ''' lastSize.Height of 0 or less means there is no earlier size to compare with.
    ''' </summary>
    Protected Overrides Sub OnLayoutSizeChanged()
        If lastSize.Height <= 0 Then Return

        Dim heightDifference As Integer = Height - lastSize.Height
        fileList.Size = New Size(Me.Width - 28, fileList.Height + heightDifference)

        settingsButton.Left = fileList.Right - settingsButton.Width

        Dim fieldWidth As Integer = fileList.Right - albumArtist.Left
        albumArtist.Width = fieldWidth
        album.Width = fieldWidth
        composer.Width = fieldWidth
        genre.Width = fieldWidth
        year.Width = fileList.Right - year.Left

        ' The threshold is read once before the loop, so moving onCompletionLabel itself does not
        ' shift it.
        Dim separatorLineTop As Integer = onCompletionLabel.Top
        For Each ctrl As Control In Controls
            If ctrl.Top < separatorLineTop Then Continue For
            ctrl.Top += heightDifference
        Next
        seperatorLine.Width = Me.Width - 14

        closeButton.Left = fileList.Right - actionButton.Width
        actionButton.Left = closeButton.Left - actionButton.Width - 10
    End Sub

#End Region

#Region "Storage Event Handlers"

    ''' <summary>
    ''' Returning 1 for the QueryCancelAutoPlay message tells the shell to cancel AutoPlay. The zero
    ''' check stops other messages from being answered when registration failed.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        If m.Msg = cancelAutoPlayMessageId AndAlso cancelAutoPlayMessageId <> 0 Then
            m.Result = New IntPtr(1)
        Else
            MyBase.WndProc(m)
        End If
    End Sub

    ''' <summary>
    ''' Raised when a disc is inserted or removed in any drive. An insertion selects that drive and
    ''' loads its track list, unless a rip is running. A removal from the selected drive stops all
    ''' work and resets the panel.
    ''' </summary>
    Private Sub StorageManager_CdMediaStatusChange(ByVal e As CdMediaStatusChangeEventArgs)
        Select Case e.EventType
            Case CdMediaStatusChangeType.CdInserted
                ' A disc inserted while a rip runs leaves the running rip's drive and list alone.
                If IsActive Then Exit Select
                selectedCdDrive = e.Drive
                'Select newly inserted cd drive
                For i As Integer = 0 To driveSelector.ItemCount - 1
                    If CType(driveSelector(i), CdStorage) Is selectedCdDrive Then
                        driveSelector.SelectedIndex = i
                        Exit For
                    End If
                Next
                messageLabel.Visible = False
                LoadCdTableOfContents()

            Case CdMediaStatusChangeType.CdRemoved
                ' A disc removed from another drive leaves the selected drive and its rip alone.
                If e.Drive IsNot selectedCdDrive Then Exit Select
                ' Handlers come off before Abort, so no more progress events arrive. They also
                ' come off before selectedCdDrive is cleared, because RemoveRipEventHandlers
                ' detaches them from that drive.
                RemoveRipEventHandlers()
                Abort()
                ' Lets queued messages, including updates invoked by the stopped threads, run
                ' before the fields are cleared.
                Application.DoEvents()
                ResetDataFields()
                ' The removal message shows only if the emptied drive is the one on display.
                If driveSelector.SelectedItem Is selectedCdDrive Then
                    messageLabel.Visible = True
                    messageLabel.Text = Localisation.GetTranslation("Rip.msg.Chbr", "CD has been removed")
                End If
                isProceedAllowed = False
                IsActive = False
                Cursor = Cursors.Default
                actionButton.Text = Localisation.GetTranslation("Rip.btn.StRi", "Start Rip")
                actionButton.Enabled = False
                closeButton.Text = Localisation.CloseValue
                selectedCdDrive = Nothing
        End Select
    End Sub

#End Region

#Region "UI Events"

    ''' <summary>
    ''' While the cell editor is visible, Escape discards the edit and Enter writes it into the
    ''' cell. Tag is cleared before hiding, so editBox_Leave, which checks Tag, does not write the
    ''' text a second time.
    ''' </summary>
    Protected Overrides Function ProcessDialogKey(ByVal keyData As Keys) As Boolean
        If editBox.Visible AndAlso keyData = Keys.Escape Then
            editBox.Tag = Nothing
            editBox.Visible = False
            Return True
        ElseIf editBox.Visible AndAlso keyData = Keys.Enter Then
            CType(editBox.Tag, ListViewHitInfo).SubItem.Text = editBox.Text
            editBox.Tag = Nothing
            editBox.Visible = False
            Return True
        End If

        Return MyBase.ProcessDialogKey(keyData)
    End Function

    ''' <summary>
    ''' Clears the lookup state, the tag fields and the track list, and disposes any open artist
    ''' selector. It also deletes the temporary wave of every entry still being copied before
    ''' emptying encodeList. It does not stop threads; callers call Abort first where needed.
    ''' </summary>
    Private Sub ResetDataFields()
        pictureReady = PictureReadyState.NotStarted
        retrievingAccurateRip = False
        expectedAccurateRip = Nothing

        If Not artistSelector Is Nothing Then
            RemoveHandler artistSelector.ItemSelected, AddressOf artistSelector_ItemSelected
            artistSelector.Dispose()
            artistSelector = Nothing
        End If

        albumCover.Image = Nothing
        albumCover.Text = pictureMessage
        albumArtist.Text = ""
        album.Text = ""
        composer.Text = ""
        genre.Text = ""
        discNo.Text = ""
        totalDiscs.Text = ""
        year.Text = ""

        fileList.Clear()

        Dim encodeInfo As EncodeInformation
        For Each encodeInfo In encodeList
            If encodeInfo.RipStatus <> RipStatus.Started Then Continue For
            StorageManager.DeleteFile(encodeInfo.SoundUrl, True, True)
        Next
        encodeList.Clear()

        fileList.InvalidateGrid()

        encodeFailedButton.Visible = False
        actionMessage.Visible = False

        selectAllCheck.Enabled = False
    End Sub

    ''' <summary>
    ''' Ignored until Load has finished. A drive without a disc clears the panel, while a ready
    ''' drive becomes selectedCdDrive and its track list is loaded.
    ''' </summary>
    Private Sub driveSelector_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        If Not isLoadComplete Then Return

        Dim newSelectedCdDrive As CdStorage = CType(driveSelector.SelectedItem, CdStorage)
        actionButton.Text = Localisation.GetTranslation("Rip.btn.StRi", "Start Rip")
        closeButton.Text = Localisation.CloseValue

        If Not newSelectedCdDrive.IsReady Then
            ' Handlers come off the old drive before selectedCdDrive is cleared.
            RemoveRipEventHandlers()
            selectedCdDrive = Nothing
            ResetDataFields()
            messageLabel.Visible = True
            messageLabel.Text = Localisation.GetTranslation("Rip.msg.NCil", "No CD is loaded")
            isProceedAllowed = False
            IsActive = False
            actionButton.Enabled = False
            Return
        End If
        selectedCdDrive = newSelectedCdDrive
        messageLabel.Visible = False
        LoadCdTableOfContents()
    End Sub

    ''' <summary>
    ''' Checks again that the decoder exists when the box is ticked, and unticks it with an error if
    ''' it does not.
    ''' </summary>
    Private Sub hdcdCheck_Click(ByVal sender As Object, ByVal e As EventArgs)
        If hdcdCheck.Checked AndAlso Not Win32.NativeIO.File.Exists(FileLocation.BuildUrl(Settings.EnvironmentSettings.StartupPath, "hdcd.exe")) Then
            hdcdCheck.Checked = False
            MusicBee.Controls.ConfirmationDialog.ShowError(Localisation.GetTranslation("Rip.msg.Ydnhhi", "You do not have hdcd.exe installed."))
        End If
    End Sub

    ''' <summary>
    ''' Fills the artwork search from the artist and album fields and cancels with an error if
    ''' either is empty. Update repaints the panel before the search starts.
    ''' </summary>
    Private Sub artworkContextMenu_SearchBegin(ByVal sender As Object, ByVal e As PictureSearchBeginEventArgs)
        Update()
        e.SourceFiles = Nothing
        e.ArtistName = albumArtist.Text
        e.AlbumName = album.Text
        If (e.ArtistName.Length = 0) OrElse (e.AlbumName.Length = 0) Then
            e.Cancel = True
            MusicBee.Controls.ConfirmationDialog.ShowError(Localisation.GetTranslation("Rip.msg.Scbdwtaaa", "Search cannot be done without the artist and album"))
            Return
        End If
        albumCover.Cursor = Cursors.WaitCursor
        albumCover.Text = Localisation.GetTranslation("Rip.msg.sein", "searching internet...")
    End Sub

    ''' <summary>
    ''' Restores the normal cursor and loads any artwork found; with none found the box keeps its
    ''' empty text.
    ''' </summary>
    Private Sub artworkContextMenu_SearchComplete(ByVal sender As Object, ByVal e As PictureSearchCompleteEventArgs)
        albumCover.Cursor = Cursors.Default
        albumCover.Text = ""
        If Not e.Artwork Is Nothing Then albumCover.Load(e.Artwork, True)
    End Sub

    ''' <summary>
    ''' The setting is written straight away because CreateFileFromActiveCd picks the filename
    ''' template from Settings.RipSettings.SaveIndividualTracks, not from the radio button.
    ''' </summary>
    Private Sub singleFilePerTrack_Click(ByVal sender As Object, ByVal e As EventArgs)
        selectAllCheck.Enabled = True
        Settings.RipSettings.SaveIndividualTracks = True
    End Sub

    Private Sub singleFileForAlbum_Click(ByVal sender As Object, ByVal e As EventArgs)
        selectAllCheck.Enabled = False
        Settings.RipSettings.SaveIndividualTracks = False
    End Sub

#Region "Set Artist All"

    ''' <summary>
    ''' Set between Enter and Leave of the album artist field, so only the user's typing renames
    ''' track artists, not text set by code.
    ''' </summary>
    Private isAlbumArtistNameInFocus As Boolean = False
    Private albumArtistNameBefore As String = Nothing

    Private Sub albumArtistName_Enter(ByVal sender As Object, ByVal e As EventArgs)
        isAlbumArtistNameInFocus = True
        albumArtistNameBefore = albumArtist.Text
    End Sub

    ''' <summary>
    ''' Each change renames every track-artist cell equal to the previous album artist, ignoring
    ''' case, and then remembers the new value. For example, with the field empty and blank track
    ''' cells, typing "X" fills all blank cells with "X". Cells that hold another artist are left
    ''' alone.
    ''' </summary>
    Private Sub albumArtistName_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        If Not isAlbumArtistNameInFocus Then Return

        For i As Integer = 0 To fileList.ItemCount - 1
            Dim item As Controls.ListView.ListViewItem = fileList(i)
            If String.Compare(item(1).Text, albumArtistNameBefore, StringComparison.OrdinalIgnoreCase) = 0 Then
                item(1).Text = albumArtist.Text
            End If
        Next
        albumArtistNameBefore = albumArtist.Text
    End Sub

    Private Sub albumArtistName_Leave(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        isAlbumArtistNameInFocus = False
    End Sub

#End Region

    ''' <summary>
    ''' Data tracks can never be checked. In one-file-per-disc mode every audio track is forced back
    ''' to checked with a message, since the whole disc goes into one file.
    ''' </summary>
    Private Sub fileList_ItemCheck(ByVal sender As Object, ByVal e As ItemCheckEventArgs)
        If Not selectedCdDrive.IsAudioTrack(e.Index) Then
            e.NewValue = CheckState.Unchecked
            Return
        End If

        If singleFileForAlbum.Checked AndAlso (e.NewValue <> CheckState.Checked) Then
            e.NewValue = CheckState.Checked
            MusicBee.Controls.ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Rip.msg.Ycsitwrpd", "You cannot select individual tracks when ripping 'file per disc with cuesheet'"))
        End If
    End Sub

    ''' <summary>
    ''' The button follows the checked count only while proceeding is allowed, so a pending lookup
    ''' cannot be bypassed by ticking rows.
    ''' </summary>
    Private Sub fileList_ItemCheckedChanged(ByVal sender As Object, ByVal e As ItemEventArgs)
        If isProceedAllowed Then actionButton.Enabled = (fileList.GetCheckedCount() > 0)
    End Sub

    ''' <summary>
    ''' A click on the artist or title cell opens editBox over that cell. The hit information is
    ''' stored in Tag, and every later commit path writes through it.
    ''' </summary>
    Private Sub fileList_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim hitInfo As ListViewHitInfo = fileList.GetHitInformation(e)

        If hitInfo.ItemIndex = -1 Then Return
        Select Case hitInfo.ColumnIndex
            Case 1, 2 ' track artist & title                
                editBox.Text = hitInfo.SubItem.Text
                editBox.Tag = hitInfo
                editBox.Bounds = New Rectangle(fileList.Left + hitInfo.SubItem.Bounds.Left + 4, fileList.Top + fileList.HeaderHeight + hitInfo.SubItem.Bounds.Top, hitInfo.SubItem.Bounds.Width - 4, hitInfo.SubItem.Bounds.Height + 2)
                editBox.Visible = True
                editBox.Focus()
        End Select
    End Sub

    ''' <summary>
    ''' Keeps editBox over its row while scrolling. It is hidden when the row leaves the area
    ''' between the header and the bottom, and shown again with focus when the row comes back.
    ''' </summary>
    Private Sub fileList_Scroll(ByVal sender As Object, ByVal e As ScrollEventArgs)
        If editBox.Tag Is Nothing Then Return
        Dim hitInfo As ListViewHitInfo = CType(editBox.Tag, ListViewHitInfo)
        Dim itemTop As Integer = fileList(hitInfo.ItemIndex).Bounds.Top
        If itemTop < fileList.HeaderHeight OrElse itemTop >= fileList.Height - fileList.HeaderHeight Then
            editBox.Visible = False
        Else
            If Not editBox.Visible Then
                editBox.Visible = True
                editBox.Focus()
            End If
            editBox.Top = fileList.Top + itemTop
        End If
    End Sub

    ''' <summary>
    ''' Writes the edit back when focus leaves the editor, unless Escape or Enter already cleared
    ''' Tag.
    ''' </summary>
    Private Sub editBox_Leave(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        If editBox.Tag Is Nothing Then Return
        CType(editBox.Tag, ListViewHitInfo).SubItem.Text = editBox.Text
        editBox.Tag = Nothing
        editBox.Visible = False
    End Sub

    Private Sub ClearImage(ByVal sender As Object, ByVal e As EventArgs)
        albumCover.Image = Nothing
    End Sub

    Private artistSelector As ListSelector = Nothing

    ''' <summary>
    ''' Loads the chosen disc's details with a wait cursor. Errors are reported, not thrown, and the
    ''' cursor is always restored.
    ''' </summary>
    Private Sub artistSelector_ItemSelected(ByVal sender As Object, ByVal item As Object)
        Cursor = Cursors.WaitCursor
        Try
            LoadAlbumDetailsFromInternet(CType(item, WebServices.RequestResponse))
        Catch ex As Exception
            ErrorHandler.ReportError(ex, Nothing)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' After the settings dialog returns OK, starts an AccurateRip-only lookup when all of these
    ''' hold: the drive now validates against AccurateRip, it has a disc, no values are loaded yet,
    ''' and the internet is reachable. Any running lookup thread is aborted first.
    ''' </summary>
    Private Sub settingsButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Using dialog As New CdRipSettingsDialog(New Point(parentDialog.Left + 10, parentDialog.Top + 30))
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                Dim cd As CdStorage = CType(driveSelector.SelectedItem, CdStorage)

                If Not (cd Is Nothing) AndAlso cd.ValidateAgainstAccurateRip AndAlso
                    cd.IsReady AndAlso expectedAccurateRip Is Nothing AndAlso ConnectionManager.IsInternetConnected() Then
                    If Not (queryInternetThread Is Nothing) AndAlso queryInternetThread.IsAlive Then
                        queryInternetThread.Abort()
                    End If

                    queryInternetThread = New Thread(New ParameterizedThreadStart(AddressOf QueryInternet))
                    queryInternetThread.IsBackground = True
                    queryInternetThread.Start(New QueryInternetParameters(Nothing, True))
                End If
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Copies the select-all state to every row, then repaints the grid once.
    ''' </summary>
    Private Sub selectAllCheck_Click(ByVal sender As Object, ByVal e As EventArgs)
        For i As Integer = 0 To fileList.ItemCount - 1
            fileList.ItemChecked(i) = selectAllCheck.Checked
        Next
        fileList.InvalidateGrid()
    End Sub

    ''' <summary>
    ''' Encodes again the entries whose rip had read errors, but only those whose first row is still
    ''' checked; ShowRipFinished unchecks the others. The work goes on the encoder pool, and
    ''' WaitForEncodeComplete on the task thread waits for it. With nothing to encode, the list is
    ''' cleared and the panel restored at once.
    ''' </summary>
    Private Sub encodeFailedButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Cursor = Cursors.WaitCursor
        encodeOnly = True
        encodeFailedButton.Enabled = False
        actionButton.Enabled = False
        closeButton.Text = cancelAfterMessage
        Update()
        numExceptions = 0
        numFailedRip = 0
        numFailedEncode = 0
        AddRipEventHandlers()

        Try
            Dim encodeCount As Integer = 0
            For Each encodeInfo As EncodeInformation In encodeList
                Dim item As Controls.ListView.ListViewItem = fileList(encodeInfo.FilelistIndices(0))
                If encodeInfo.RipStatus = RipStatus.Errors AndAlso item.Checked Then
                    ' ShowRipFinished set task to Nothing, so a new task thread without a
                    ' completion callback is created for this pass.
                    If task Is Nothing Then task = TaskManager.CreateTaskThread(parentDialog, Nothing)
                    encodeCount += 1
                    encoderThreadPool.Enqueue(AddressOf ExecuteVerifyAndEncode, encodeInfo, 0)
                End If
            Next

            If encodeCount = 0 Then
                encodeList.Clear()
                ShowRipFinished()
            Else
                task.Enqueue(AddressOf WaitForEncodeComplete, Nothing)
            End If
        Catch ex As ThreadAbortException
        Catch ex As Exception
            ErrorHandler.ReportError(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the task thread. With volume levelling on, it waits for the encodes, queues album
    ''' levelling and waits again; ExecuteAlbumLeveling then restores the controls because
    ''' encodeOnly is set.
    ''' </summary>
    Private Sub WaitForEncodeComplete(ByVal parameters As Object)
        Dim taskParams As TaskManager.TaskParameters = CType(parameters, TaskManager.TaskParameters)

        Dim index As Integer = taskParams.Task.LogNewTaskItem(Localisation.GetTranslation("Rip.msg.Wfetc", "Wait for encoding to complete"))
        If Settings.RipSettings.CalcVolumeLevelingValues Then
            encoderThreadPool.Join()
            encoderThreadPool.Enqueue(AddressOf ExecuteAlbumLeveling, volumeLevelingList, 0, False)
        End If

        encoderThreadPool.Join()
        ' Without volume levelling nothing else restores the controls after an encode-only pass.
        If Not Settings.RipSettings.CalcVolumeLevelingValues Then MusicBeeApplication.Invoke(New MethodInvoker(AddressOf ShowRipFinished))
        taskParams.Task.LogTaskStatus(index, TaskManager.TaskItemStatus.Completed, True)
    End Sub

    ''' <summary>
    ''' Moving focus to ejectCd first makes an open cell editor lose focus, so its Leave handler
    ''' writes the edit before ProceedRip reads the cells. The checkbox choices are saved to the
    ''' settings before the rip starts.
    ''' </summary>
    Private Sub actionButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ejectCd.Focus()
        Settings.RipSettings.SaveIndividualTracks = singleFilePerTrack.Checked
        Settings.RipSettings.EjectCdOnCompletion = ejectCd.Checked
        Settings.RipSettings.PlaySoundOnCompletion = playSound.Checked
        Settings.GuiSettings.AutoMinimiseDialogWindow = autoMinimise.Checked
        ProceedRip()
    End Sub

    ''' <summary>
    ''' The button caption shows the state: the cancel caption during a rip, "Stop" while album
    ''' details or artwork load, and Close otherwise. In the first two cases work is aborted, rows
    ''' still ripping, verifying or encoding are marked aborted, and the panel is made usable again.
    ''' A cancelled rip also deletes every temporary wave and unlocks the fields. Otherwise the
    ''' panel closes with Cancel.
    ''' </summary>
    Private Sub closeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        If closeButton.Text = cancelAfterMessage OrElse closeButton.Text = Localisation.GetTranslation("Rip.btn.Stop", "Stop") Then
            messageLabel.Text = ""
            albumCover.Text = pictureMessage
            Abort()
            For i As Integer = 0 To fileList.ItemCount - 1
                Dim item As Controls.ListView.ListViewItem = fileList(i)
                If item(5).Text.StartsWith(rippingMessage, StringComparison.Ordinal) OrElse item(5).Text.StartsWith(verifyingMessage, StringComparison.Ordinal) OrElse item(5).Text.StartsWith(encodingMessage, StringComparison.Ordinal) Then
                    ShowMessage(i, Localisation.GetTranslation("Rip.msg.aborted", "aborted"), False)
                End If
            Next
            ShowActionMessage("")

            If closeButton.Text = cancelAfterMessage Then 'Cancel after
                For Each encodeInfo As EncodeInformation In encodeList
                    StorageManager.DeleteFile(encodeInfo.SoundUrl, True, True)
                Next
                encodeList.Clear()
                RemoveRipEventHandlers()
                driveSelector.Enabled = True
                hdcdCheck.Enabled = True
                encodeFailedButton.Visible = False
                driveSelector.Enabled = True
                settingsButton.Enabled = True
                albumArtist.ReadOnly = False
                album.ReadOnly = False
                year.ReadOnly = False
                composer.ReadOnly = False
                genre.ReadOnly = False
                discNo.ReadOnly = False
                totalDiscs.ReadOnly = False
                singleFilePerTrack.Enabled = True
                singleFileForAlbum.Enabled = True
                autoMinimise.Enabled = True
            End If

            selectAllCheck.Enabled = singleFilePerTrack.Checked


            isProceedAllowed = True
            actionButton.Enabled = True
            IsActive = False
            Cursor = Cursors.Default
            parentDialog.CancelButton = closeButton
            closeButton.DialogResult = DialogResult.Cancel
            closeButton.Text = Localisation.CloseValue
        Else
            OnPanelClosing(DialogResult.Cancel)
        End If
    End Sub

#End Region

#Region "Load CD"

    ''' <summary>
    ''' Loads the selected disc. It clears the panel, fills the fields from CD-Text when present and
    ''' adds one row per track with the disc's durations. It then either starts the rip at once
    ''' (auto mode while offline) or starts QueryInternet for album details and AccurateRip values.
    ''' </summary>
    Private Sub LoadCdTableOfContents()
        'only load from this thread one at a time
        Static inloadCdTableOfContents As Boolean
        ' The static flag blocks a nested call while a load runs, for example from a disc event
        ' handled during Application.DoEvents below.
        If inloadCdTableOfContents Then Return
        inloadCdTableOfContents = True

        Try
            Cursor = Cursors.WaitCursor
            actionButton.Cursor = Cursors.Default
            closeButton.Cursor = Cursors.Default

            ResetDataFields()

            Dim albumInfo As AlbumInformation = selectedCdDrive.GetCdText()

            If albumInfo IsNot Nothing Then
                albumArtist.Text = albumInfo.Artist
                album.Text = albumInfo.Name
                composer.Text = albumInfo.Composer
                year.Text = albumInfo.Year
                ' A disc number or count of 0 means not present and shows as blank.
                discNo.Text = If(albumInfo.DiscNo = 0, "", albumInfo.DiscNo.ToString())
                totalDiscs.Text = If(albumInfo.TotalDiscs = 0, "", albumInfo.TotalDiscs.ToString())
            End If

            Dim listViewData As New List(Of ListViewItemData)

            For i As Integer = 0 To selectedCdDrive.GetNumberOfTracks() - 1
                Dim itemData As ListViewItemData
                ' Rows beyond the CD-Text track list, and all rows without CD-Text, get a numbered
                ' title such as "Track 07" for index 6.
                If albumInfo IsNot Nothing AndAlso i < albumInfo.Tracks.Count Then
                    itemData = New ListViewItemData(New String() {Nothing, albumInfo.Tracks(i).DisplayArtist, albumInfo.Tracks(i).Title, selectedCdDrive.GetTrackDuration(i).ToString(), "", ""}, Nothing, selectedCdDrive.IsAudioTrack(i))
                Else
                    itemData = New ListViewItemData(New String() {Nothing, "", "Track " & (i + 1).ToString("00"), selectedCdDrive.GetTrackDuration(i).ToString(), "", ""}, Nothing, selectedCdDrive.IsAudioTrack(i))
                End If
                listViewData.Add(itemData)
            Next

            fileList.AddItems(listViewData.ToArray)
            fileList.InvalidateGrid()
            ' Proceeding is allowed only if loading left at least one row checked.
            isProceedAllowed = (fileList.GetCheckedCount() > 0)
            selectAllCheck.Enabled = singleFilePerTrack.Checked
            actionButton.Enabled = isProceedAllowed

            ' Shows the track list before the possibly slow lookups start.
            Application.DoEvents()

            If Not ConnectionManager.IsInternetConnected Then
                expectedAccurateRip = Nothing
                retrievingAccurateRip = False
                If mode = RipMode.AutoRip AndAlso isProceedAllowed Then
                    ProceedRip()
                Else
                    Cursor = Cursors.Default
                End If
            Else
                ' Without validation the AccurateRip state is cleared. The lookup still runs for
                ' album details, with its AccurateRip flag false.
                If Not selectedCdDrive.ValidateAgainstAccurateRip Then
                    retrievingAccurateRip = False
                    expectedAccurateRip = Nothing
                End If

                ' Only one lookup thread runs at a time; an older one is aborted before a new one
                ' replaces the field.
                If Not (queryInternetThread Is Nothing) AndAlso queryInternetThread.IsAlive Then
                    queryInternetThread.Abort()
                End If

                queryInternetThread = New Thread(New ParameterizedThreadStart(AddressOf QueryInternet))
                queryInternetThread.IsBackground = True
                queryInternetThread.Start(New QueryInternetParameters(Settings.TaggingSettings.MetaData.TagProviders, selectedCdDrive.ValidateAgainstAccurateRip))
            End If
        Catch ex As ThreadAbortException
        Catch generalException As Exception
            Cursor = Cursors.Default
            MusicBee.Controls.ConfirmationDialog.ShowError(Localisation.GetTranslation("Rip.msg.UtltftC", "Unable to load tracks from this CD"))
        Finally
            inloadCdTableOfContents = False
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a background thread. Providers are tried in the given order, and the loop stops at
    ''' the first one that returns at least one disc; a provider without a disc id, or one that
    ''' throws, is skipped. On the UI thread one disc is loaded directly and several open a
    ''' selector. Then, if asked, AccurateRip values are fetched and the action message and proceed
    ''' state updated. Any exception ends the thread quietly.
    ''' </summary>
    Private Sub QueryInternet(ByVal parameters As Object)
        Try
            Dim providerParams As QueryInternetParameters = CType(parameters, QueryInternetParameters)

            If Not providerParams.Providers Is Nothing Then
                Dim matchingDiscs As New List(Of WebServices.RequestResponse)

                For Each provider As WebHost In providerParams.Providers
                    Select Case provider
                        Case WebHost.MusicBrainz
                            Dim mbId As String = selectedCdDrive.GetMusicBrainzDiskId
                            If Not String.IsNullOrEmpty(mbId) Then
                                Try
                                    matchingDiscs = WebServices.CdTrackDataQuery.QueryMatchingDiscs(WebHost.MusicBrainz, mbId)
                                    If Not (matchingDiscs Is Nothing) AndAlso matchingDiscs.Count > 0 Then Exit For
                                Catch
                                End Try
                            End If
                        Case WebHost.GraceNote
                            Dim gnId As String = selectedCdDrive.GetGraceNoteDiskId
                            If Not String.IsNullOrEmpty(gnId) Then
                                Try
                                    matchingDiscs = WebServices.CdTrackDataQuery.QueryMatchingDiscs(WebHost.GraceNote, gnId)
                                    If Not (matchingDiscs Is Nothing) AndAlso matchingDiscs.Count > 0 Then Exit For
                                Catch
                                End Try
                            End If
                        Case WebHost.FreeDb
                            Dim cddbId As String = selectedCdDrive.GetCddbDiskId
                            If Not String.IsNullOrEmpty(cddbId) Then
                                Try
                                    matchingDiscs = WebServices.CdTrackDataQuery.QueryMatchingDiscs(WebHost.FreeDb, cddbId)
                                    If Not (matchingDiscs Is Nothing) AndAlso matchingDiscs.Count > 0 Then Exit For
                                Catch
                                End Try
                            End If
                    End Select
                Next

                ' Marshals to the UI thread; isClosing guards against touching a closing form.
                MusicBeeApplication.Invoke(New MethodInvoker(
                    Sub()
                        If Not isClosing Then
                            'No errors on closing so continue
                            Try
                                ' A single match needs no choice and is loaded at once; with none,
                                ' only the message and cursor change.
                                If matchingDiscs.Count = 1 Then
                                    LoadAlbumDetailsFromInternet(matchingDiscs(0))
                                Else
                                    messageLabel.Visible = False
                                    If matchingDiscs.Count > 0 Then
                                        Dim matchingDiscItems As New List(Of Object)
                                        For Each item As WebServices.RequestResponse In matchingDiscs
                                            matchingDiscItems.Add(item)
                                        Next
                                        ' The selector opens beside the panel. Its ItemSelected
                                        ' handler loads the chosen disc, and ResetDataFields or
                                        ' ProceedRip disposes it.
                                        artistSelector = New ListSelector(New Point(Left + Width - 12, Top + 130))
                                        artistSelector.Load(Localisation.GetTranslation("Rip.msg.AAS", "Artist & Album Selector"), Localisation.GetTranslation("Rip.msg.Cootftrad", "Choose one of the following to retrieve album details:"), False, matchingDiscItems.ToArray(), -1, False, 0)
                                        artistSelector.Show(Me)
                                        AddHandler artistSelector.ItemSelected, AddressOf artistSelector_ItemSelected
                                        Focus()
                                        Application.DoEvents()
                                    End If
                                    Cursor = Cursors.Default
                                End If
                            Catch ex As Exception
                                ErrorHandler.ReportError(ex, Nothing)
                            End Try
                        End If
                    End Sub))
            End If

            If providerParams.QueryAccurateRip Then
                ' The flag stays set for the whole fetch, so ExecuteLoadArtwork can tell that
                ' AccurateRip is still pending.
                retrievingAccurateRip = True
                Try
                    Try
                        expectedAccurateRip = AccurateRipHelper.GetExpectedAccurateRipValues(selectedCdDrive)
                    Catch
                        expectedAccurateRip = Nothing
                    End Try
                Finally
                    retrievingAccurateRip = False
                End Try
                MusicBeeApplication.Invoke(New MethodInvoker(
                    Sub()
                        If Not isClosing Then
                            actionMessage.TextAlign = ContentAlignment.MiddleLeft
                            ' Nothing means the query failed and an empty list means the disc is
                            ' not listed; either message stays visible. Otherwise the label is
                            ' cleared, unless the artwork search still shows its own message.
                            If expectedAccurateRip Is Nothing Then
                                actionMessage.Text = unableToAccessAccurateRip
                                actionMessage.Visible = True
                            ElseIf expectedAccurateRip.Count = 0 Then
                                actionMessage.Text = notOnAccurateRip
                                actionMessage.Visible = True
                            ElseIf pictureReady <> PictureReadyState.Pending Then
                                actionMessage.Text = ""
                                actionMessage.Visible = False
                            End If
                            ' Proceeding waits for the artwork search. In auto mode the rip starts
                            ' here only if the artwork is already Ready; otherwise
                            ' ExecuteLoadArtwork starts it.
                            isProceedAllowed = (pictureReady <> PictureReadyState.Pending)
                            actionButton.Enabled = isProceedAllowed
                            If mode = RipMode.AutoRip AndAlso pictureReady = PictureReadyState.Ready Then ProceedRip()
                        End If
                    End Sub))
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Fetches full details for the chosen disc and fills the fields and the track list. While this
    ''' runs, the close button becomes Stop and is detached from Escape, so closeButton_Click aborts
    ''' rather than closes. With artwork search on, an artwork thread is started and proceeding
    ''' waits for it; otherwise the panel is ready at once.
    ''' </summary>
    Private Sub LoadAlbumDetailsFromInternet(ByVal cookie As WebServices.RequestResponse)
        actionButton.Enabled = False
        isProceedAllowed = False

        parentDialog.CancelButton = Nothing
        closeButton.DialogResult = DialogResult.None
        closeButton.Text = Localisation.GetTranslation("Rip.btn.Stop", "Stop")

        Dim albumDetails As AlbumInformation

        Try
            albumDetails = WebServices.CdTrackDataQuery.RetrieveDiscInformation(cookie)
        Catch
            MusicBee.Controls.ConfirmationDialog.ShowError(Localisation.GetTranslation("Tag.msg.Utrt", "Unable to retrieve tags"))
            Return

        End Try

        albumArtist.Text = albumDetails.Artist.TrimEnd()
        album.Text = albumDetails.Name.TrimEnd()

        ' A disc number from the service wins. Otherwise a " (Disc " suffix in the album name is
        ' split off: "Greatest Hits (Disc 2)" gives the album "Greatest Hits" and disc "2". Digits
        ' are read from 7 characters after the match, the length of " (Disc ", until the first
        ' non-digit.
        If albumDetails.TotalDiscs > 1 OrElse albumDetails.DiscNo > 1 Then
            discNo.Text = albumDetails.DiscNo.ToString()
            If albumDetails.TotalDiscs > 1 Then
                totalDiscs.Text = albumDetails.TotalDiscs.ToString()
            End If
        Else
            Dim discIndex As Integer = albumDetails.Name.IndexOf(" (Disc ", StringComparison.OrdinalIgnoreCase)
            If discIndex = -1 Then
                discNo.Text = ""
                totalDiscs.Text = ""
            Else
                album.Text = albumDetails.Name.Substring(0, discIndex).TrimEnd()
                Dim j As Integer = discIndex + 7
                While j < albumDetails.Name.Length AndAlso Char.IsDigit(albumDetails.Name.Chars(j))
                    j += 1
                End While
                discNo.Text = albumDetails.Name.Substring(discIndex + 7, j - discIndex - 7)
                totalDiscs.Text = ""
            End If
        End If

        composer.Text = albumDetails.Composer
        ' The trimmed album name goes back into albumDetails, so the artwork search uses the name
        ' without the disc suffix.
        albumDetails.Name = album.Text
        year.Text = albumDetails.Year.TrimEnd()

        ' Multiple genres arrive separated by NUL characters and are combined, up to the
        ' configured count.
        If (Settings.TaggingSettings.AutoTag.MultiGenreCount > 1) AndAlso Not String.IsNullOrEmpty(albumDetails.GenreSplits) Then
            genre.Text = StringHelper.GetCombinedValue(albumDetails.GenreSplits.Split(New Char() {ChrW(0)}), True, Settings.TaggingSettings.AutoTag.MultiGenreCount)
        Else
            genre.Text = albumDetails.Genre.TrimEnd()
        End If

        messageLabel.Visible = False

        Dim trackCount As Integer = selectedCdDrive.GetNumberOfTracks()

        Dim listViewData As New List(Of ListViewItemData)

        For i As Integer = 0 To trackCount - 1
            ' Rows past the returned track list get placeholders: audio tracks get the unknown
            ' artist and time "0", and data tracks get "Data Track" with their real duration.
            If i >= albumDetails.Tracks.Count Then
                If selectedCdDrive.IsAudioTrack(i) Then
                    listViewData.Add(New ListViewItemData(New String() {"", Localisation.UnknownValue, "Track " & (i + 1).ToString("00"), "0", "", ""}, Nothing, True))
                Else
                    listViewData.Add(New ListViewItemData(New String() {"", "Data Track", "Track " & (i + 1).ToString("00"), selectedCdDrive.GetTrackDuration(i).ToString(), "", ""}, False))
                End If
            Else
                Dim track As AlbumTrack = albumDetails.Tracks.Item(i)
                Dim artist As String
                ' An empty track artist falls back to the album artist, or to an empty string if
                ' that is missing too.
                If Not String.IsNullOrEmpty(track.DisplayArtist) Then
                    artist = track.DisplayArtist
                Else
                    artist = If(albumDetails.Artist Is Nothing, "", albumDetails.Artist)
                End If
                ' The duration is looked up by the returned track number, so track number 1 reads
                ' disc track 0.
                listViewData.Add(New ListViewItemData(New String() {"", artist, track.Title.TrimEnd(), selectedCdDrive.GetTrackDuration(track.TrackNo - 1).ToString(), "", ""}, Nothing, selectedCdDrive.IsAudioTrack(i)))
            End If
        Next

        fileList.Clear()
        fileList.AddItems(listViewData.ToArray)
        fileList.InvalidateGrid()
        selectAllCheck.Enabled = singleFilePerTrack.Checked
        Update()
        Cursor = Cursors.Default

        If Not Settings.RipSettings.SearchInternetForArtwork Then
            isProceedAllowed = True
            pictureReady = PictureReadyState.Ready
            actionButton.Enabled = True
            closeButton.Text = Localisation.CloseValue
        Else
            actionMessage.TextAlign = ContentAlignment.MiddleLeft
            actionMessage.Text = Localisation.GetTranslation("Rip.msg.sein", "searching internet...")
            actionMessage.Visible = True

            albumCover.Cursor = Cursors.WaitCursor
            albumCover.Image = Nothing
            albumCover.Text = Localisation.GetTranslation("Rip.msg.sefoar", "searching for artwork...")
            pictureReady = PictureReadyState.Pending

            ' The thread is kept in artworkLoaderThread so Abort can stop it; proceeding stays
            ' blocked while pictureReady is Pending.
            artworkLoaderThread = New Thread(AddressOf ExecuteLoadArtwork)
            artworkLoaderThread.IsBackground = True
            artworkLoaderThread.Start(albumDetails)
        End If
    End Sub

    ''' <summary>
    ''' Background thread. It searches for artwork by album artist and name, and errors are only
    ''' logged. The Finally block always runs the UI update, so the panel leaves the pending state
    ''' even when the search fails.
    ''' </summary>
    Private Sub ExecuteLoadArtwork(ByVal parameters As Object)
        Dim albumDetails As AlbumInformation = CType(parameters, AlbumInformation)
        Dim artworkFound As ArtworkInformation = Nothing
        Try
            artworkFound = WebServices.ArtworkQuery.GetArtwork(StringHelper.GetSearchArtist(albumDetails.Artist), albumDetails.Name, "", True, Nothing, Nothing)
        Catch ex As Exception
            ErrorHandler.LogError(ex)
        Finally
            MusicBeeApplication.Invoke(New MethodInvoker(
                Sub()
                    If Not isClosing Then
                        Try
                            If artworkFound Is Nothing Then
                                albumCover.Text = Localisation.GetTranslation("Rip.msg.noarfo", "no artwork found") & Environment.NewLine & Environment.NewLine & pictureMessage
                            Else
                                albumCover.Text = pictureMessage
                                albumCover.Load(artworkFound.ImageData)
                            End If
                            messageLabel.Visible = False
                            albumCover.Cursor = Cursors.Default
                            actionMessage.TextAlign = ContentAlignment.MiddleLeft
                            ' The artwork is done, but while AccurateRip is still loading,
                            ' proceeding stays blocked with a searching message and QueryInternet
                            ' enables it later. AccurateRip failure messages already shown are
                            ' kept.
                            If Not retrievingAccurateRip Then
                                If Not ((actionMessage.Text = notOnAccurateRip) OrElse (actionMessage.Text = unableToAccessAccurateRip)) Then
                                    actionMessage.Visible = False
                                    actionMessage.Text = ""
                                End If
                            Else
                                actionMessage.Text = Localisation.GetTranslation("Rip.msg.seAc", "searching AccurateRip...")
                            End If
                            isProceedAllowed = Not retrievingAccurateRip
                            actionButton.Enabled = isProceedAllowed
                            closeButton.Text = Localisation.CloseValue
                            pictureReady = PictureReadyState.Ready
                            ' Whichever of this and the AccurateRip lookup finishes last starts
                            ' the automatic rip.
                            If mode = RipMode.AutoRip AndAlso isProceedAllowed Then ProceedRip()
                        Catch ex As Exception
                            ErrorHandler.ReportError(ex, Nothing)
                        End Try
                    End If
                End Sub))
        End Try
    End Sub

#End Region

#Region "Rip"

    ''' <summary>
    ''' Starts a rip from the form's current contents. It asks for exclusive drive access when read
    ''' verification is on, and shows the HDCD column if needed. It then builds RipInformation and
    ''' its target files, confirms overwriting existing files, locks the form and queues
    ''' ExecuteRipCd on a new task thread. Returning early at either prompt leaves the panel
    ''' unchanged.
    ''' </summary>
    Private Sub ProceedRip()
        If selectedCdDrive.VerifyRip AndAlso Not selectedCdDrive.IsDriveExclusiveAccessible() AndAlso
            MusicBee.Controls.ConfirmationDialog.ShowPrompt(MessageBoxIcon.Exclamation, Localisation.GetTranslation("Rip.msg.EattCdirfr", "Exclusive access to the CD drive is required for read verification - please close down any other CD ripping applications and then click 'OK' to proceed."),
                           MessageBoxButtons.OKCancel, DialogResult.Cancel) = DialogResult.Cancel Then Return

        ' The HDCD column is opened once, taking 25 pixels each from the artist and title columns.
        If hdcdCheck.Checked AndAlso (hdCdCol.Width = 0) Then
            artistCol.Width -= 25
            trackNameCol.Width -= 25
            hdCdCol.Width = 50
        End If

        Dim ripInfo As New RipInformation
        ripInfo.FilelistOffset = 0
        ripInfo.Tracks = New List(Of Integer)
        ripInfo.Album = New AlbumInformation With {.Artist = albumArtist.Text.TrimEnd(), .Name = album.Text.TrimEnd()}
        ripInfo.Album.Composer = composer.Text.TrimEnd()
        ripInfo.Album.Genre = genre.Text.TrimEnd()
        ' Unparsable or empty disc fields leave 0, which CreateFileFromActiveCd treats as no disc
        ' tag.
        Int32.TryParse(discNo.Text, ripInfo.Album.DiscNo)
        Int32.TryParse(totalDiscs.Text, ripInfo.Album.TotalDiscs)
        ripInfo.Album.Year = year.Text.TrimEnd()
        ripInfo.Album.Tracks.Clear()
        ripInfo.AnyTrackArtists = False

        startTime = 0
        totalAudioByteCount = 0
        totalAudioBytesRead = 0
        ' Every row becomes an AlbumTrack, so Album.Tracks stays indexed by track position. Only
        ' checked audio rows, or all audio rows in one-file-per-disc mode, go into Tracks and into
        ' the byte total.
        For i As Integer = 0 To fileList.ItemCount - 1
            Dim item As Controls.ListView.ListViewItem = fileList(i)
            item(5).Text = ""
            Dim isAudioTrack As Boolean = selectedCdDrive.IsAudioTrack(i)
            If isAudioTrack AndAlso (singleFileForAlbum.Checked OrElse item.Checked) Then
                totalAudioByteCount += selectedCdDrive.GetTrackLength(i)
                ripInfo.Tracks.Add(i)
            End If

            Dim track As New AlbumTrack
            track.IsAudioTrack = isAudioTrack
            track.TrackNo = i + 1
            track.DiscNo = ripInfo.Album.DiscNo
            track.TotalDiscs = ripInfo.Album.TotalDiscs
            Dim cellText As String = item(1).Text
            If Not String.IsNullOrEmpty(cellText) Then
                track.DisplayArtist = cellText.TrimEnd()
                ' Any row artist that differs from the album artist, ignoring case, switches the
                ' files to album-artist tagging in CreateFileFromActiveCd.
                If String.Compare(track.DisplayArtist, ripInfo.Album.Artist, StringComparison.OrdinalIgnoreCase) <> 0 Then
                    ripInfo.AnyTrackArtists = True
                End If
            Else
                track.DisplayArtist = ripInfo.Album.Artist
            End If
            cellText = item(2).Text
            If Not String.IsNullOrEmpty(cellText) Then
                track.Title = cellText.TrimEnd()
            Else
                track.Title = Localisation.UnknownValue
            End If
            ripInfo.Album.Tracks.Add(track)
        Next
        ' Verification reads each sector twice, so the expected byte total doubles; 50 MB of audio
        ' counts as 100 MB for the time estimate.
        If selectedCdDrive.VerifyRip Then totalAudioByteCount *= 2

        ripInfo.AlbumCover = albumCover.Picture
        ripInfo.SingleFilePerTrack = singleFilePerTrack.Checked
        ripInfo.HdCd = hdcdCheck.Checked
        ripInfo.CueSheet = selectedCdDrive.GetCueSheet()
        ' Target file paths and tags are fixed here, before ripping, so the overwrite check below
        ' sees the real paths.
        If ripInfo.SingleFilePerTrack Then
            For Each trackNo As Integer In ripInfo.Tracks
                ripInfo.Files.Add(CreateFileFromActiveCd(ripInfo, ripInfo.Album.Tracks.Item(trackNo)))
            Next
        Else
            ripInfo.Files.Add(CreateFileFromActiveCd(ripInfo, Nothing))
        End If

        ' Files that already exist are listed for confirmation. Paths under the Documents folder
        ' are shortened to "..." plus the rest of the path.
        Dim confirmNames As New List(Of String)
        Dim indexes As New List(Of Integer)
        For j As Integer = 0 To ripInfo.Files.Count - 1
            If (StorageManager.FileExists(ripInfo.Files.Item(j).Url)) Then
                indexes.Add(j)
                Dim filename As String = CType(ripInfo.Files.Item(j).Url, String)
                If filename.StartsWith(FolderLocation.GetSpecialFolder(Environment.SpecialFolder.Personal), StringComparison.OrdinalIgnoreCase) Then
                    filename = "..." & filename.Substring(FolderLocation.GetSpecialFolder(Environment.SpecialFolder.Personal).Length)
                End If
                confirmNames.Add(filename)
            End If
        Next
        If confirmNames.Count > 0 AndAlso (MusicBee.Controls.ConfirmationListDialog.Prompt(parentDialog, Nothing, Localisation.GetTranslation("Rip.msg.COtff", "CONFIRMATION: Overwrite the following files?"), confirmNames.ToArray(), 650, Localisation.GetTranslation("Rip.btn.Overwrite", "Overwrite"), Localisation.CancelValue, False) <> DialogResult.Yes) Then Return

        ' From here the rip owns activeRipDrive and activeRipInfo; the drive event handlers read
        ' activeRipInfo for the row offset.
        activeRipDrive = selectedCdDrive
        activeRipInfo = ripInfo
        IsActive = True
        encodeOnly = False

        Cursor = Cursors.WaitCursor
        ejectCd.Cursor = Cursors.Default
        playSound.Cursor = Cursors.Default
        encodeFailedButton.Visible = False
        actionButton.Cursor = Cursors.Default
        closeButton.Cursor = Cursors.Default
        driveSelector.Enabled = False
        hdcdCheck.Enabled = False
        settingsButton.Enabled = False
        albumArtist.ReadOnly = True
        album.ReadOnly = True
        composer.ReadOnly = True
        genre.ReadOnly = True
        year.ReadOnly = True
        discNo.ReadOnly = True
        totalDiscs.ReadOnly = True
        singleFilePerTrack.Enabled = False
        singleFileForAlbum.Enabled = False
        autoMinimise.Enabled = False
        ' Fields are locked read-only and the cancel button detached, so nothing in the form can
        ' change the snapshot or close the panel mid-rip.
        parentDialog.MinimizeBox = True
        parentDialog.CancelButton = Nothing

        If Not artistSelector Is Nothing Then
            RemoveHandler artistSelector.ItemSelected, AddressOf artistSelector_ItemSelected
            artistSelector.Dispose()
            artistSelector = Nothing
        End If
        selectAllCheck.Enabled = False

        actionMessage.Visible = False
        isProceedAllowed = False
        actionButton.Enabled = False
        ' The caption switch is what closeButton_Click uses to treat the next click as cancelling
        ' the rip.
        closeButton.Text = cancelAfterMessage
        closeButton.DialogResult = DialogResult.None

        encodeList.Clear()
        lastEstimatedDuration = 0
        lastEstimatedDurationObservations = 0
        numExceptions = 0
        numFailedRip = 0
        numFailedEncode = 0

        If autoMinimise.Checked Then
            parentDialog.Visible = False
            MusicBeeApplication.ActiveWindow.Activate()
        End If

        AddRipEventHandlers()
        TaskBar.SetActivityProgress(0)

        ' OnRipCdTaskCompleted runs when the task ends, whether normally or not.
        task = TaskManager.CreateTaskThread(parentDialog, AddressOf OnRipCdTaskCompleted)
        task.Enqueue(AddressOf ExecuteRipCd, ripInfo)
    End Sub

    ''' <summary>
    ''' Runs on the task thread. Each pass rips the selected tracks into temporary wave files,
    ''' queues the clean ones for encoding and waits for the encoder pool. When AccurateRip
    ''' validation applies, it then shows the results dialog, whose answer continues, cancels and
    ''' deletes the encoded files, or rips again. A Retry in per-track mode narrows Tracks and Files
    ''' to the tracks that were not accurate; in album mode the whole album is ripped again. Album
    ''' volume levelling follows when every rip succeeded.
    ''' </summary>
    Private Sub ExecuteRipCd(ByVal parameters As Object)
        sessionId += 1

        Dim taskParams As TaskManager.TaskParameters = CType(parameters, TaskManager.TaskParameters)
        Dim ripInfo As RipInformation = CType(taskParams.Parameters, RipInformation)
        Dim taskItemIndex As Integer = taskParams.Task.LogNewTaskItem("Ripping CD")
        Try
            FolderManager.Monitoring.SuspendMonitor()
            Win32.SetThreadExecutionState(&H80000001UI) ' ES_CONTINUOUS Or ES_SYSTEM_REQUIRED
            ' Auto speed is switched off and the read retry count set to 8 before any reading.
            CdStorage.SetAutospeed(False)
            CdStorage.SetRetryCount(8)
            volumeLevelingList.Clear()

            Do
                encodeList.Clear()
                Dim fileListIndices As New List(Of Integer)(ripInfo.Tracks.Count)
                numFailedRip = 0
                numFailedEncode = 0

                ' Verification needs the setting, a known drive read offset (Int32.MinValue means
                ' unknown) and a non-empty list of expected values.
                Dim validateAccurateRip As Boolean = activeRipDrive.ValidateAgainstAccurateRip AndAlso
                                                     (activeRipDrive.DriveReadOffset <> Int32.MinValue) AndAlso
                                                     (expectedAccurateRip IsNot Nothing) AndAlso
                                                     (expectedAccurateRip.Count > 0)
                ' One entry per disc track. It stays at zero when per-track mode keeps pregaps, so
                ' no trimming happens later.
                Dim preGapCount(ripInfo.Album.Tracks.Count - 1) As Integer
                If (Not ripInfo.SingleFilePerTrack) OrElse (Settings.RipSettings.TrackPreGapHandling <> PreGapHandling.DontRemove) Then
                    For i As Integer = 0 To ripInfo.Album.Tracks.Count - 1
                        preGapCount(i) = activeRipDrive.GetTrackPregapFrameCount(i)
                    Next
                End If

                Dim cueSheetStub As CueSheet = ripInfo.CueSheet

                If ripInfo.SingleFilePerTrack Then
                    cueSheetStub.RippedAsSingleAlbumFile = False
                    Dim j As Integer = 0
                    For Each trackNo As Integer In ripInfo.Tracks
                        Dim track As AlbumTrack = ripInfo.Album.Tracks.Item(trackNo)

                        Dim listIndex As Integer = ripInfo.FilelistOffset + trackNo
                        fileListIndices.Add(listIndex)

                        Dim ripFileUrl As Url = FileLocation.GetTempUrl(".wav")

                        ' Track 0's audio source is stored on the cue sheet itself, and later
                        ' tracks on their own cue sheet track.
                        If trackNo = 0 Then
                            cueSheetStub.SourceMusicFileUrl = ripFileUrl
                        Else
                            cueSheetStub.Tracks(trackNo).SourceMusicFileUrl = ripFileUrl
                        End If

                        ' j walks Files in step with Tracks, which relies on ProceedRip and the
                        ' retry path building both in the same order.
                        Dim audioFile As MediaFile = ripInfo.Files.Item(j)
                        currentFileLabel = audioFile(TagCode.ArtistAndTitle)
                        task.SetStatusMessage(String.Format(Localisation.GetTranslation("Rip.msg.Ri{", "Ripping '{0}'"), currentFileLabel))

                        Dim encodeInfo As New EncodeInformation
                        encodeInfo.TrackIndex = trackNo
                        encodeInfo.FilelistIndices = New List(Of Integer)
                        encodeInfo.FilelistIndices.Add(listIndex)
                        encodeInfo.File = audioFile
                        If ripInfo.AlbumCover IsNot Nothing AndAlso ripInfo.AlbumCover.Data.HasValue Then encodeInfo.FilePictures.Add(ripInfo.AlbumCover)
                        encodeInfo.SoundUrl = ripFileUrl
                        encodeInfo.ValidateAccurateRip = validateAccurateRip
                        encodeInfo.PreGapFrameCount = preGapCount
                        encodeInfo.CueSheet = cueSheetStub
                        encodeInfo.SingleFilePerTrack = True
                        ' Status Started marks a temporary wave that closing or resetting must
                        ' delete. Read errors leave the wave in place with status Errors for a
                        ' later "Encode Selected". A clean read is HDCD-decoded if asked and
                        ' queued for encoding.
                        Try
                            encodeInfo.RipStatus = RipStatus.Started
                            Dim trackErrors As List(Of CdStorageTrackError) = activeRipDrive.CopyAudioTrack(sessionId, trackNo, ripFileUrl)

                            If Not activeRipDrive.VerifyRip Then
                                totalAudioBytesRead += activeRipDrive.GetTrackLength(trackNo)
                            Else
                                totalAudioBytesRead += activeRipDrive.GetTrackLength(trackNo) * 2
                            End If

                            If trackErrors.Count > 0 Then
                                numFailedRip += 1
                                encodeInfo.RipStatus = RipStatus.Errors
                            Else
                                If ripInfo.HdCd Then
                                    DecodeHdCd(audioFile, New Integer() {listIndex}, ripFileUrl)
                                End If
                                encodeInfo.RipStatus = RipStatus.Successful
                                encoderThreadPool.Enqueue(AddressOf ExecuteVerifyAndEncode, encodeInfo, 0)
                            End If
                        Catch ex As ThreadAbortException
                            ' An abort deletes the partial wave; the Finally block still adds the
                            ' entry, so encodeList covers every track attempted.
                            If StorageManager.FileExists(ripFileUrl) Then StorageManager.DeleteFile(ripFileUrl, True, True)
                            encodeInfo.RipStatus = RipStatus.Deleted
                        Catch ex As Exception
                            ErrorHandler.LogError(ex)
                            ' ShowRipFailed also raises numExceptions, which ends the loop after
                            ' this pass.
                            MusicBeeApplication.Invoke(New ShowRipFailedDelegate(AddressOf ShowRipFailed), listIndex, "failed: " & ex.Message)
                            numFailedRip += 1
                            If StorageManager.FileExists(ripFileUrl) Then StorageManager.DeleteFile(ripFileUrl, True, True)
                            encodeInfo.RipStatus = RipStatus.Deleted
                        Finally
                            encodeList.Add(encodeInfo)
                        End Try
                        j += 1
                    Next
                Else
                    ' In album mode one temporary wave holds the whole disc, and the cue sheet
                    ' carries the track boundaries, artists and titles.
                    Dim ripFileUrl As Url = FileLocation.GetTempUrl(".wav")

                    For i As Integer = 0 To ripInfo.Album.Tracks.Count - 1
                        Dim track As AlbumTrack = ripInfo.Album.Tracks(i)
                        If Not track.IsAudioTrack Then Continue For
                        Dim trackStub As CueSheetTrack = cueSheetStub.Tracks(i)

                        If Not String.IsNullOrEmpty(track.DisplayArtist) Then
                            trackStub.Artist = track.DisplayArtist
                        Else
                            trackStub.Artist = ripInfo.Album.Artist
                        End If
                        trackStub.Title = track.Title
                        ' The pregap start is set only when the track starts after its pregap; a
                        ' track at frame 30000 with a 150-frame pregap gets 29850.
                        If trackStub.StartingFrame > preGapCount(i) Then _
                            trackStub.PreGapStartingFrame = trackStub.StartingFrame - preGapCount(i)

                        fileListIndices.Add(ripInfo.FilelistOffset + i)
                    Next

                    ' The cue-sheet tag is written while the sheet names the final file.
                    ' SourceMusicFileUrl then points at the temporary wave for the verify and
                    ' encode step, which sets the final name again before saving.
                    Dim audioFile As MediaFile = ripInfo.Files.Item(0)
                    'set cuesheet filename before writing the cuesheet
                    cueSheetStub.SourceMusicFileUrl = CType(audioFile.Url.Filename, Url)
                    'set catalogue id
                    cueSheetStub.Catalog = activeRipDrive.GetDiskCatalog()
                    cueSheetStub.AlbumArtist = audioFile(TagCode.AlbumArtist)
                    cueSheetStub.Album = audioFile(TagCode.Album)
                    audioFile(TagCode.FileCueSheet) = cueSheetStub.ToString

                    currentFileLabel = audioFile(TagCode.Album)

                    task.SetStatusMessage(String.Format(Localisation.GetTranslation("Rip.msg.Ri{", "Ripping '{0}'"), currentFileLabel))

                    cueSheetStub.Load(audioFile)
                    cueSheetStub.SourceMusicFileUrl = ripFileUrl

                    Dim encodeInfo As New EncodeInformation
                    encodeInfo.TrackIndex = -1
                    encodeInfo.FilelistIndices = fileListIndices
                    encodeInfo.File = audioFile
                    If (ripInfo.AlbumCover IsNot Nothing) AndAlso ripInfo.AlbumCover.Data.HasValue Then encodeInfo.FilePictures.Add(ripInfo.AlbumCover)
                    encodeInfo.SoundUrl = ripFileUrl
                    encodeInfo.ValidateAccurateRip = validateAccurateRip
                    encodeInfo.PreGapFrameCount = preGapCount
                    encodeInfo.CueSheet = cueSheetStub
                    encodeInfo.SingleFilePerTrack = False
                    Try
                        ' Any reported track error fails the whole album file, which keeps status
                        ' Errors for a later "Encode Selected".
                        If activeRipDrive.CopyAudioAlbum(sessionId, ripInfo.Tracks, ripFileUrl).Count > 0 Then
                            numFailedRip += 1
                            encodeInfo.RipStatus = RipStatus.Errors
                        Else
                            If ripInfo.HdCd Then
                                DecodeHdCd(audioFile, fileListIndices, ripFileUrl)
                            End If
                            encodeInfo.RipStatus = RipStatus.Successful
                            encoderThreadPool.Enqueue(AddressOf ExecuteVerifyAndEncode, encodeInfo, 0)
                        End If
                    Catch ex As ThreadAbortException
                        If StorageManager.FileExists(ripFileUrl) Then StorageManager.DeleteFile(ripFileUrl, True, True)
                        encodeInfo.RipStatus = RipStatus.Deleted
                    Catch ex As Exception
                        ErrorHandler.LogError(ex)
                        MusicBeeApplication.Invoke(New ShowRipFailedDelegate(AddressOf ShowRipFailed), ripInfo.FilelistOffset, "failed: " & ex.Message)
                        numFailedRip += 1
                        If StorageManager.FileExists(ripFileUrl) Then StorageManager.DeleteFile(ripFileUrl, True, True)
                        encodeInfo.RipStatus = RipStatus.Deleted
                    Finally
                        encodeList.Add(encodeInfo)
                    End Try
                End If

                MusicBeeApplication.Invoke(New ShowActionMessageDelegate(AddressOf ShowActionMessage), "")
                ' All encodes of this pass, including AccurateRip verification, must finish before
                ' their results are combined below.
                encoderThreadPool.Join()
                ripProceedStatus = DialogResult.OK

                ' The first pass fills the levelling list. After a retry the same MediaFile
                ' objects come back, so matching by reference updates the sound location and
                ' status of the re-ripped files only.
                If volumeLevelingList.Count = 0 Then
                    volumeLevelingList.AddRange(encodeList)
                Else
                    For Each levelingInfo As EncodeInformation In volumeLevelingList
                        For Each currentInfo As EncodeInformation In encodeList
                            If levelingInfo.File IsNot currentInfo.File Then Continue For
                            levelingInfo.SoundUrl = currentInfo.SoundUrl
                            levelingInfo.RipStatus = currentInfo.RipStatus
                            Exit For
                        Next
                    Next
                End If

                ' Any failure reported through ShowRipFailed ends the loop with Cancel.
                If numExceptions > 0 Then
                    ripProceedStatus = DialogResult.Cancel
                    Exit Do
                End If

                If Not validateAccurateRip Then Exit Do
                ' In per-track mode the first entry result found collects the others. Match counts
                ' are added and each entry's first track result is appended, so the dialog shows one
                ' combined list. The status kept is the numerically highest of all entries. This
                ' changes that entry's own result object.
                Dim accurateRipResults As AccurateRipResult = encodeList.Item(0).AccurateRipResults
                Dim accurateRipResultStatus As AccurateRipMatchStatus = encodeList.Item(0).AccurateRipStatus
                If ripInfo.SingleFilePerTrack Then
                    For i As Integer = 1 To encodeList.Count - 1
                        Dim encodeInfo As EncodeInformation = encodeList.Item(i)
                        If accurateRipResults Is Nothing Then
                            accurateRipResults = encodeInfo.AccurateRipResults
                            If encodeInfo.AccurateRipStatus > accurateRipResultStatus Then accurateRipResultStatus = encodeInfo.AccurateRipStatus
                            Continue For
                        End If
                        Select Case encodeInfo.AccurateRipStatus
                            Case AccurateRipMatchStatus.Accurate
                                accurateRipResults.MatchCount += 1
                            Case AccurateRipMatchStatus.Partial
                                accurateRipResults.PartialMatchCount += 1
                        End Select
                        If encodeInfo.AccurateRipStatus > accurateRipResultStatus Then accurateRipResultStatus = encodeInfo.AccurateRipStatus
                        If encodeInfo.AccurateRipResults Is Nothing Then Continue For
                        accurateRipResults.Tracks.Add(encodeInfo.AccurateRipResults.Tracks.Item(0))
                    Next
                End If
                ' The dialog appears for anything short of a full match, or every time when the
                ' drive's setting asks for it. It is shown on the UI thread, and the panel is made
                ' visible again if auto-minimise hid it.
                If (accurateRipResults IsNot Nothing) AndAlso ((accurateRipResultStatus <> AccurateRipMatchStatus.Accurate) OrElse (activeRipDrive.AlwaysShowAccurateRipResults)) Then
                    MusicBeeApplication.Invoke(New MethodInvoker(
                        Sub()
                            If Not parentDialog.Visible Then
                                Win32.FlashTaskBar(parentDialog.Handle)
                                parentDialog.Visible = True
                            End If
                            Using dialog As New CdRipperVerificationDialog(New Point(parentDialog.Left + 10, parentDialog.Top + 30))
                                dialog.Load(New AccurateRipResult() {accurateRipResults}, activeRipDrive.DriveReadOffset)
                                ripProceedStatus = dialog.ShowDialog(Me)
                            End Using
                        End Sub))
                End If

                Select Case ripProceedStatus
                    Case DialogResult.Cancel
                        For Each encodeInfo As EncodeInformation In encodeList
                            ' Cancel deletes the encoded outputs of successful entries and removes
                            ' their library links, then marks every row of the pass cancelled.
                            If encodeInfo.RipStatus <> RipStatus.Successful OrElse Not StorageManager.FileExists(encodeInfo.File.Url) Then Continue For
                            FileManager.RemoveLink(encodeInfo.File)
                            StorageManager.DeleteFile(encodeInfo.File.Url, True, True)
                        Next
                        For Each index As Integer In fileListIndices
                            MusicBeeApplication.Invoke(New ShowMessageDelegate(AddressOf ShowMessage), index, Localisation.GetTranslation("Rip.msg.cancelled", "cancelled"), False)
                        Next
                        Exit Do
                    Case DialogResult.Retry
                        ' Retry keeps only the tracks whose status was not Accurate and recomputes
                        ' the byte totals for them, doubled with verification. In album mode
                        ' nothing changes, and the same album is ripped again.
                        If ripInfo.SingleFilePerTrack Then
                            totalAudioByteCount = 0
                            totalAudioBytesRead = 0
                            ripInfo.Tracks.Clear()
                            ripInfo.Files = New List(Of MediaFile)
                            For Each encodeInfo As EncodeInformation In encodeList
                                If encodeInfo.AccurateRipStatus = AccurateRipMatchStatus.Accurate Then Continue For
                                ripInfo.Files.Add(encodeInfo.File)
                                ripInfo.Tracks.Add(encodeInfo.TrackIndex)
                                totalAudioByteCount += activeRipDrive.GetTrackLength(encodeInfo.TrackIndex)
                            Next
                            If activeRipDrive.VerifyRip Then totalAudioByteCount *= 2
                        End If
                    ' OK, and any other answer, ends the loop with the encoded files kept.
                    Case Else
                        Exit Do
                End Select
            Loop

            ' Album levelling needs every rip to succeed and the first levelled file's format to
            ' support gain calculation, and it is only queued when no encode failed and the codec
            ' is not wave. The pool is joined, so the task ends only after levelling.
            If (numFailedRip = 0) AndAlso (ripProceedStatus = DialogResult.OK) AndAlso Settings.RipSettings.CalcVolumeLevelingValues AndAlso
                File.IsGainCalculateSupported(volumeLevelingList.Item(0).File.Url) Then
                If (numFailedEncode = 0) AndAlso (Settings.RipSettings.TargetCodec <> FileCodec.Wave) Then
                    encoderThreadPool.Enqueue(AddressOf ExecuteAlbumLeveling, volumeLevelingList, 0, False)
                End If

                encoderThreadPool.Join()
            End If

            taskParams.Task.LogTaskStatus(taskItemIndex, TaskManager.TaskItemStatus.Completed, True)
        Catch ex As ThreadAbortException
        Catch ex As Exception
            ErrorHandler.LogError(ex)
            taskParams.Task.LogTaskException(taskItemIndex, ex)
        Finally
            ' Folder monitoring resumes and the execution state returns to normal even when the
            ' rip throws or is aborted.
            FolderManager.Monitoring.ResumeMonitor()
            Win32.SetThreadExecutionState(&H80000000UI) ' ES_CONTINUOUS
        End Try
    End Sub

    ''' <summary>
    ''' Runs the HDCD decoder on the ripped wave into a new temporary file and shows HDCD or no in
    ''' the rows' HDCD column. On exit code 0 it replaces the source wave with the decoded one and
    ''' records file format "24". Any exception is only logged, which leaves the undecoded wave to
    ''' be encoded.
    ''' </summary>
    Private Sub DecodeHdCd(ByVal audioFile As MediaFile, ByVal indices As IList(Of Integer), ByVal soundUrl As Url)
        Try
            Dim destUrl As Url = FileLocation.GetTempUrl(".wav")

            Dim success As Boolean
            Using p As New Process
                p.StartInfo.FileName = CType(FileLocation.BuildUrl(Settings.EnvironmentSettings.StartupPath, "hdcd.exe"), String)
                p.StartInfo.CreateNoWindow = True
                p.StartInfo.UseShellExecute = False
                ' Both paths are quoted, so spaces in them survive the command line.
                p.StartInfo.Arguments = "-x -o """ & destUrl & """ """ & soundUrl & """"
                p.Start()
                p.WaitForExit()
                success = (p.ExitCode = 0)
            End Using

            MusicBeeApplication.Invoke(New MethodInvoker(
                Sub()
                    For Each index As Integer In indices
                        fileList(index)(4).Text = If(success, "HDCD", Localisation.GetTranslation("Rip.msg.no", "no"))
                    Next
                End Sub))

            If Not success Then
                StorageManager.DeleteFile(destUrl, True, True)
            Else
                audioFile(TagCode.FileFormat) = "24"
                StorageManager.DeleteFile(soundUrl, True, True)
                MassStorage.MoveFile(destUrl, soundUrl)
            End If
        Catch ex As Exception
            ErrorHandler.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Called when the rip task ends. Abnormal completion counts as an exception unless the panel
    ''' is closing. With no failures at all, a panel hidden by auto-minimise closes itself.
    ''' </summary>
    Private Sub OnRipCdTaskCompleted(ByVal sender As TaskManager.TaskThread, ByVal normalCompletion As Boolean)
        If isClosing Then
            'Do not produce gui output if the form is closing
        ElseIf Not normalCompletion Then
            numExceptions += 1
        End If

        If Not isClosing Then
            ShowRipFinished()
            If numExceptions = 0 AndAlso numFailedRip = 0 AndAlso numFailedEncode = 0 Then
                MusicBeeMain.StatusActivityText = Localisation.GetTranslation("Rip.msg.Crsc", "CD rip successfully completed")

                If Not Visible Then
                    OnPanelClosing(DialogResult.OK)
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Restores the controls after a rip or encode-only pass and refreshes the library view. It
    ''' reports success or failure on the task bar and plays the completion sound if asked. Read
    ''' errors show the "Encode Selected" button, failed encodes or exceptions show a message, and
    ''' only a clean rip ejects the disc.
    ''' </summary>
    Private Sub ShowRipFinished()
        IsActive = False
        task = Nothing
        RemoveRipEventHandlers()
        encodeFailedButton.Visible = False
        actionButton.Enabled = True
        driveSelector.Enabled = True
        hdcdCheck.Enabled = True
        settingsButton.Enabled = True
        albumArtist.ReadOnly = False
        album.ReadOnly = False
        composer.ReadOnly = False
        year.ReadOnly = False
        genre.ReadOnly = False
        discNo.ReadOnly = False
        totalDiscs.ReadOnly = False
        singleFilePerTrack.Enabled = True
        singleFileForAlbum.Enabled = True
        autoMinimise.Enabled = True
        fileList.EnsureVisible(0)
        fileList.Refresh()
        selectAllCheck.Enabled = singleFilePerTrack.Checked
        closeButton.Enabled = True
        closeButton.Text = Localisation.CloseValue

        MusicBeeMain.OnNotifyContentInvalidated(New ContentLocation(If(Settings.RipSettings.AddToInbox, ContentType.Inbox, ContentType.AllFiles)))
        Update()
        Cursor = Cursors.Default

        TaskBar.SetActivityCompleted(numFailedRip = 0 AndAlso numFailedEncode = 0 AndAlso numExceptions = 0, True)

        If playSound.Checked Then
            If Settings.RipSettings.PlaySoundUrl.IsEmpty Then
                System.Media.SystemSounds.Asterisk.Play()
            Else
                Player.PlaySound(Settings.RipSettings.PlaySoundUrl)
            End If
        End If

        If numFailedRip > 0 Then
            encodeFailedButton.Enabled = True
            encodeFailedButton.Visible = True
            parentDialog.Visible = True
            Dim singleTry As Boolean = True
            MusicBee.Controls.ConfirmationDialog.ShowPrompt(Me, MusicBee.Controls.ConfirmationDialog.InformationHeaderText, MessageBoxIcon.Exclamation, Localisation.GetTranslation("Rip.msg.Natsv-ycet", "Not all tracks successfully verified - you can encode the failed tracks by clicking the 'Encode Selected' button"), MessageBoxButtons.OK, DialogResult.OK, Nothing, singleTry)

            'uncheck all tracks which did not have read errors
            If Settings.RipSettings.SaveIndividualTracks Then
                ' Only entries with read errors stay checked, which is exactly what
                ' encodeFailedButton_Click looks for.
                For Each encodeInfo As EncodeInformation In encodeList
                    If encodeInfo.RipStatus = RipStatus.Errors Then Continue For
                    For Each filelistIndex As Integer In encodeInfo.FilelistIndices
                        Dim item As Controls.ListView.ListViewItem = fileList(filelistIndex)
                        item.Checked = False
                    Next
                Next
                fileList.InvalidateGrid()
            End If
        ElseIf (numFailedEncode > 0) OrElse (numExceptions > 0) Then
            parentDialog.Visible = True
            MusicBee.Controls.ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Rip.msg.Natwsrae", "Not all tracks were successfully ripped and encoded"))
        Else
            ' Eject happens only on a clean run, after pending messages are processed so the final
            ' status is drawn first.
            If ejectCd.Checked Then
                Application.DoEvents()
                activeRipDrive.Eject()
            End If

            TaskManager.SetStatusMessage(Localisation.GetTranslation("Rip.msg.Crsc", "CD rip successfully completed"))
        End If
    End Sub

    ''' <summary>
    ''' Drive events arrive on the rip thread and are passed to the UI thread. The first RipStarted
    ''' of a rip sets startTime, since ProceedRip resets it to 0.
    ''' </summary>
    Private Sub activeCdDrive_RipStarted(ByVal trackNo As Integer)
        If startTime = 0 Then startTime = Now.Ticks
        MusicBeeApplication.Invoke(New ShowMessageDelegate(AddressOf ShowMessage), activeRipInfo.FilelistOffset + trackNo, "ripping...", True)
    End Sub

    Private Sub activeCdDrive_RipProgressChange(ByVal trackNo As Integer, ByVal progress As Integer, ByVal speed As Double, ByVal bytesRead As Integer)
        ShowProgressChange(trackNo, progress, speed, bytesRead, rippingMessage, True)
    End Sub

    ''' <summary>
    ''' Formats the row text as, for example, "ripping 8X... 45%", leaving the speed out for
    ''' verification or when it rounds to 0. The remaining time in milliseconds is the remaining
    ''' bytes divided by 1024 and by speed times 176.4, the 1x CD audio rate in thousands of bytes
    ''' per second. With 10,000,000 bytes left at 8x: 10,000,000/1024 = 9766, divided by 1411.2
    ''' gives 6.92, so 6920 ms. Speed 0 gives -1, meaning no estimate.
    ''' </summary>
    Private Sub ShowProgressChange(ByVal trackNo As Integer, ByVal progress As Integer, ByVal speed As Double, ByVal bytesRead As Integer, ByVal message As String, ByVal showSpeed As Boolean)
        Dim roundedSpeed As Integer = CInt(speed)
        If roundedSpeed = 0 OrElse Not showSpeed Then
            message &= "... "
        Else
            message &= " " & CStr(roundedSpeed) & "X... "
        End If
        message &= CStr(progress) & "%"
        Dim estimatedDurationRemaining As Integer
        If speed = 0 Then
            estimatedDurationRemaining = -1
        Else
            estimatedDurationRemaining = CInt((((totalAudioByteCount - totalAudioBytesRead - bytesRead) / 1024) / (speed * 176.4)) * 1000)
        End If
        MusicBeeApplication.Invoke(New MethodInvoker(
            Sub()
                ShowMessage(activeRipInfo.FilelistOffset + trackNo, message, False)
                Dim elapsedDuration As New Duration((Now.Ticks - startTime) \ TimeSpan.TicksPerMillisecond)
                Dim displayMessage As String
                ' For the first five seconds, or without an estimate, only the elapsed time is
                ' shown.
                If (elapsedDuration.MilliSeconds < 5000) OrElse (estimatedDurationRemaining < 0) Then
                    displayMessage = Localisation.GetTranslation("Rip.msg.Ridu", "Rip duration") & ": " & elapsedDuration.ToString(TimeFormatFlags.None)
                Else
                    ' The total is a running average of elapsed plus remaining time. The
                    ' observation count stops at 10, so each new estimate weighs at least 1/11: an
                    ' average of 120000 over 10 estimates with a new value of 131000 becomes
                    ' (1200000 + 131000)/11 = 121000.
                    lastEstimatedDuration = ((lastEstimatedDuration * lastEstimatedDurationObservations) + elapsedDuration.MilliSeconds + estimatedDurationRemaining) / (lastEstimatedDurationObservations + 1)
                    If lastEstimatedDurationObservations < 10 Then lastEstimatedDurationObservations += 1
                    Dim totalDuration As New Duration(CInt(lastEstimatedDuration) + 1000)
                    Dim durations As String = elapsedDuration.ToString(TimeFormatFlags.None) & " / " & totalDuration.ToString(TimeFormatFlags.None)
                    ' The task bar shows elapsed over total scaled to 90; 30000 of 121000 ms gives
                    ' 22.
                    TaskBar.SetActivityProgress((elapsedDuration.MilliSeconds * 90) \ totalDuration.MilliSeconds)
                    displayMessage = Localisation.GetTranslation("Rip.msg.Ridu", "Rip duration") & "  " & durations
                    task.SetStatusMessage(String.Format(Localisation.GetTranslation("Rip.msg.Ri0{", "Ripping   {0}   '{1}'"), durations, currentFileLabel))
                End If
                ShowActionMessage(displayMessage)
            End Sub))
    End Sub

    Private Sub activeCdDrive_RipCompleted(ByVal trackNo As Integer)
        MusicBeeApplication.Invoke(New ShowMessageDelegate(AddressOf ShowMessage), activeRipInfo.FilelistOffset + trackNo, Localisation.GetTranslation("Rip.msg.rico", "rip completed"), False)
    End Sub

    Private Sub activeCdDrive_VerifyStarted(ByVal trackNo As Integer)
        MusicBeeApplication.Invoke(New ShowMessageDelegate(AddressOf ShowMessage), activeRipInfo.FilelistOffset + trackNo, verifyingMessage & "...", False)
    End Sub

    Private Sub activeCdDrive_VerifyProgressChange(ByVal trackNo As Integer, ByVal progress As Integer, ByVal speed As Double, ByVal bytesRead As Integer)
        ShowProgressChange(trackNo, progress, speed, bytesRead, verifyingMessage, False)
    End Sub

    ''' <summary>
    ''' Builds the verify result text. No failed bytes and no C2 sectors means OK, and C2 sectors
    ''' alone are counted. Failed bytes above 0.1% show a percentage, and smaller amounts a sample
    ''' count rounded up at 4 bytes per sample. For example, 10 failed bytes give 3 samples, and 500
    ''' of 100000 bytes give "0.5% in error".
    ''' </summary>
    Private Sub activeCdDrive_VerifyCompleted(ByVal trackNo As Integer, ByVal failedByteCount As Integer, ByVal totalByteCount As Integer, ByVal failedC2SectorCount As Integer)
        Dim message As String
        If (failedByteCount = 0) AndAlso (failedC2SectorCount = 0) Then
            message = Localisation.GetTranslation("Rip.msg.veOK", "verify OK")
        ElseIf failedByteCount = 0 Then
            message = String.Format(Localisation.GetTranslation("Rip.msg.secwc2er", "{0} sectors with C2 errors"), failedC2SectorCount)
        Else
            Dim percentageError As Double = failedByteCount * 100.0 / (totalByteCount)
            Dim verifyErrorMessage As String
            If percentageError > 0.1 Then
                verifyErrorMessage = String.Format(Localisation.GetTranslation("Rip.msg.PerError", "{0}% in error"), percentageError.ToString("0.0"))
            Else
                verifyErrorMessage = String.Format(Localisation.GetTranslation("Rip.msg.SampFail", "{0} samples failed"), (failedByteCount + 3) \ 4)
            End If
            If failedC2SectorCount > 0 Then
                verifyErrorMessage = verifyErrorMessage & ", " & String.Format(Localisation.GetTranslation("Rip.msg.secwc2er", "{0} sectors with C2 errors"), failedC2SectorCount)
            End If
            message = verifyFailed & " (" & verifyErrorMessage & ")"
        End If
        MusicBeeApplication.Invoke(New ShowMessageDelegate(AddressOf ShowMessage), activeRipInfo.FilelistOffset + trackNo, message, False)
    End Sub

    Private Sub activeCdDrive_RecoveryStarted()
        MusicBeeApplication.Invoke(New ShowActionMessageDelegate(AddressOf ShowActionMessage), Localisation.GetTranslation("Rip.msg.atre", "attempting to recover errors..."))
    End Sub

    Private Sub activeCdDrive_RecoveryVerifyStatusChanged(ByVal trackNo As Integer)
        MusicBeeApplication.Invoke(New ShowMessageDelegate(AddressOf ShowMessage), activeRipInfo.FilelistOffset + trackNo, Localisation.GetTranslation("Rip.msg.rdw8mr", "recovery done with 8 matching re-reads"), False)
    End Sub

    Private Sub activeCdDrive_RecoveryCompleted(ByVal badSectorCount As Integer)
        ' numFailedRip is raised only from the read results, so it is kept here.
        MusicBeeApplication.Invoke(New ShowActionMessageDelegate(AddressOf ShowActionMessage), "")
    End Sub

    ''' <summary>
    ''' Repeated text is ignored, which avoids needless repaints. Progress messages are
    ''' right-aligned, while the AccurateRip status paths set MiddleLeft themselves. An empty
    ''' message hides the label.
    ''' </summary>
    Private Sub ShowActionMessage(ByVal message As String)
        If message = actionMessage.Text Then Return
        actionMessage.TextAlign = ContentAlignment.MiddleRight
        actionMessage.Text = message
        If message.Length = 0 Then
            If actionMessage.Visible Then actionMessage.Visible = False
        ElseIf Not actionMessage.Visible Then
            actionMessage.Visible = True
        End If
    End Sub

    Private Sub ShowAccurateRipFailed()
        ShowActionMessage(Localisation.GetTranslation("Rip.msg.untveAcc", "unable to verify AccurateRip"))
    End Sub

    ''' <summary>
    ''' Builds the target MediaFile with tags from the album and, for a track file, from the track.
    ''' Without per-track artists the album artist goes to Artist and AlbumArtist is blank;
    ''' otherwise AlbumArtist holds it and each track keeps its own artist. The path comes from the
    ''' per-track or album template chosen by the saved setting, then the library organisation rule,
    ''' then a ".lossy" infix when LossyWavEnabled is set.
    ''' </summary>
    Private Function CreateFileFromActiveCd(ByVal ripInfo As RipInformation, ByVal track As AlbumTrack) As MediaFile
        Dim audioFile As New MediaFile
        If Not ripInfo.AnyTrackArtists Then
            audioFile(TagCode.Artist) = ripInfo.Album.Artist
            audioFile(TagCode.AlbumArtist) = ""
        Else
            audioFile(TagCode.AlbumArtist) = ripInfo.Album.Artist
        End If
        audioFile(TagCode.Album) = ripInfo.Album.Name
        audioFile(TagCode.Composer) = ripInfo.Album.Composer
        Dim genres As String() = StringHelper.GetSplitValues(ripInfo.Album.Genre)
        ' With several genres, the first goes to Genre and all of them, NUL-separated, go to
        ' GenreSplits.
        If genres.Length <= 1 Then
            audioFile(TagCode.Genre) = ripInfo.Album.Genre
        Else
            audioFile(TagCode.Genre) = genres(0)
            audioFile(TagCode.GenreSplits) = StringHelper.GetCombinedValue(genres, ChrW(0))
        End If
        audioFile(TagCode.Year) = ripInfo.Album.Year
        audioFile(TagCode.TrackCount) = ripInfo.Album.AudioTrackCount.ToString()
        If ripInfo.Album.DiscNo > 0 Then audioFile(TagCode.DiscNo) = ripInfo.Album.DiscNo.ToString()
        If ripInfo.Album.TotalDiscs > 0 Then audioFile(TagCode.DiscCount) = ripInfo.Album.TotalDiscs.ToString()
        If Not (track Is Nothing) Then
            ' ProceedRip fills an empty row artist with the album artist, so this branch runs only
            ' when both are empty.
            If String.IsNullOrEmpty(track.DisplayArtist) Then
                audioFile(TagCode.AlbumArtistListSplits) = If(String.IsNullOrEmpty(ripInfo.Album.Artist), Localisation.GetTranslation("Rip.msg.UnAr", "Unknown Artist"), ripInfo.Album.Artist)
            Else
                audioFile(TagCode.Artist) = track.DisplayArtist
            End If
            audioFile(TagCode.Title) = If(String.IsNullOrEmpty(track.Title), Localisation.GetTranslation("Rip.msg.UnTi", "Unknown Title"), track.Title)
            audioFile(TagCode.TrackNo) = track.TrackNo.ToString()
        End If

        Dim rootLocation As FolderLocation = Settings.RipSettings.EffectiveTargetFolderPath
        If Settings.RipSettings.SaveIndividualTracks Then
            audioFile.Url = Settings.RipSettings.FilenameTemplate.GetFormatedUrl(rootLocation, audioFile, Settings.RipSettings.TargetMediaFileSettings.DefaultFileExtension, -1)
        Else
            audioFile.Url = Settings.RipSettings.AlbumFilenameTemplate.GetFormatedUrl(rootLocation, audioFile, Settings.RipSettings.TargetMediaFileSettings.DefaultFileExtension, -1)
            ' "pending" marks an album file still waiting for its cue sheet; ExecuteRipCd replaces
            ' it with the real sheet.
            audioFile(TagCode.FileCueSheet) = "pending"
        End If

        If Not Settings.RipSettings.AddToInbox AndAlso Library.KeepOrganised Then
            audioFile.Url = Library.Organisation.GetFormatedUrl(audioFile, audioFile.Url, MediaCategory.Music, False)
        End If

        ' For example, "01 Song.flac" becomes "01 Song.lossy.flac" in the same folder.
        If Settings.RipSettings.TargetMediaFileSettings.LossyWavEnabled Then audioFile.Url = FileLocation.BuildUrl(audioFile.Url.FolderPath, audioFile.Url.FilenameWithoutExtension & ".lossy" & audioFile.Url.FilenameExtension)

        If Not (ripInfo.AlbumCover Is Nothing) AndAlso ArtworkHelper.SetSaveArtworkToInformation(audioFile, ripInfo.AlbumCover) Then audioFile.Artwork.Add(ripInfo.AlbumCover.Properties)
        audioFile.Category = MediaCategory.None
        Return audioFile
    End Function

    ''' <summary>
    ''' Runs on an encoder thread for one ripped file. It reports progress on the rows, verifies
    ''' against AccurateRip when enabled and trims the next track's pregap if configured. It then
    ''' writes the wave or encodes into a temporary file, moves the result to its target, sets the
    ''' cue-sheet tag, saves tags and pictures, and adds the file to the library. A failure counts
    ''' one failed encode per row and deletes partial outputs; the temporary wave is always deleted.
    ''' </summary>
    Private Sub ExecuteVerifyAndEncode(ByVal parameter As Object)
        Dim encodeInfo As EncodeInformation = CType(parameter, EncodeInformation)

        Dim succeeded As Boolean = False
        Dim audioFile As MediaFile = encodeInfo.File
        Dim destUrl As Url = audioFile.Url
        Dim tempUrl As Url = Url.Empty
        Try

            Dim message As String
            ' A wave target is only moved into place, so the rows say saving. Otherwise the task
            ' status names the track, or the album for an album file, which has no title tag.
            If Settings.RipSettings.TargetCodec = FileCodec.Wave Then
                message = Localisation.GetTranslation("Rip.msg.saving...", "saving...")
            Else
                message = encodingMessage & "..."
                task.SetStatusMessage(String.Format(Localisation.GetTranslation("Rip.msg.En{", "Encoding '{0}'"), If(Not audioFile.TagHasValue(TagCode.Title), audioFile(TagCode.Album), audioFile(TagCode.ArtistAndTitle))))
            End If

            For Each fileListIndex As Integer In encodeInfo.FilelistIndices
                MusicBeeApplication.Invoke(New ShowMessageDelegate(AddressOf ShowMessage), fileListIndex, message, False)
            Next

            If Not encodeInfo.ValidateAccurateRip Then
                encodeInfo.AccurateRipStatus = AccurateRipMatchStatus.NoResults
            Else
                Try
                    If Not encodeInfo.SingleFilePerTrack Then
                        encodeInfo.AccurateRipResults = AccurateRipHelper.VerifyRip(activeRipDrive, encodeInfo.CueSheet, expectedAccurateRip)
                    Else
                        encodeInfo.AccurateRipResults = AccurateRipHelper.VerifyRip(activeRipDrive, encodeInfo.CueSheet, encodeInfo.TrackIndex, expectedAccurateRip)
                    End If
                    ' The expected match count is the number of rows, so a track file needs one
                    ' match and an album file needs one per audio track.
                    encodeInfo.AccurateRipStatus = GetAccurateRipResultStatus(encodeInfo.AccurateRipResults, encodeInfo.FilelistIndices.Count)
                Catch ex As Exception
                    encodeInfo.AccurateRipStatus = AccurateRipMatchStatus.NoResults
                    ErrorHandler.LogError(ex)
                End Try
            End If

            ' The next track's pregap is read as the tail of this track's audio, so it is trimmed
            ' from this file; the last track is never trimmed.
            If (Settings.RipSettings.TrackPreGapHandling = PreGapHandling.Remove) AndAlso encodeInfo.SingleFilePerTrack AndAlso
                (encodeInfo.TrackIndex < encodeInfo.PreGapFrameCount.Length - 1) AndAlso (encodeInfo.PreGapFrameCount(encodeInfo.TrackIndex + 1) > 0) Then _
                RemovePreGapFrames(encodeInfo.SoundUrl, encodeInfo.PreGapFrameCount(encodeInfo.TrackIndex + 1))

            If Not StorageManager.FolderExists(destUrl.FolderPath) Then StorageManager.CreateFolder(destUrl.FolderPath)

            If Settings.RipSettings.TargetCodec = FileCodec.Wave Then
                audioFile.Url = destUrl
                StorageManager.ReplaceFile(audioFile, encodeInfo.SoundUrl)
            Else
                ' Encoding goes to a temporary file with the target extension. tempUrl is reset to
                ' Empty after ReplaceFile, so the Finally block does not delete the moved file.
                tempUrl = FileLocation.GetTempUrl(destUrl.FilenameExtension)
                audioFile.Url = encodeInfo.SoundUrl
                File.Encode(audioFile, Settings.RipSettings.TargetEncodingProfile, 0, 1, tempUrl)
                audioFile.Url = destUrl
                StorageManager.ReplaceFile(audioFile, tempUrl)
                tempUrl = Url.Empty
            End If

            ' A track file gets an empty cue-sheet tag. The album file's sheet is rewritten to
            ' name the final file rather than the temporary wave.
            If encodeInfo.SingleFilePerTrack Then
                audioFile(TagCode.FileCueSheet) = ""
            Else
                encodeInfo.CueSheet.SourceMusicFileUrl = CType(destUrl.Filename, Url)
                audioFile(TagCode.FileCueSheet) = encodeInfo.CueSheet.ToString()
            End If
            audioFile.RefreshFileProperties(True, False)
            FileManager.SaveFile(New FileSaveInformation(audioFile, encodeInfo.FilePictures, -1, False), False)
            ' The file joins the Inbox or the Music category according to the rip setting.
            If Settings.RipSettings.AddToInbox Then
                FileManager.MoveToLibrary(MediaCategory.Inbox, audioFile, False, Nothing)
            Else
                FileManager.MoveToLibrary(MediaCategory.Music, audioFile, False, Nothing)
            End If
            succeeded = True

            For Each fileListIndex As Integer In encodeInfo.FilelistIndices
                message = Localisation.GetTranslation("Rip.msg.ripped", "ripped")
                If encodeInfo.ValidateAccurateRip Then
                    Dim trackMatchStatus As AccurateRipMatchStatus = AccurateRipMatchStatus.Unknown
                    If encodeInfo.SingleFilePerTrack Then
                        trackMatchStatus = encodeInfo.AccurateRipStatus
                    Else
                        With encodeInfo.AccurateRipResults.Tracks
                            For i As Integer = 0 To .Count - 1
                                ' In album mode a row's status is found by matching the result's
                                ' one-based TrackNo minus 1 against the row index, which holds
                                ' because FilelistOffset is 0.
                                If (.Item(i).TrackNo - 1) <> fileListIndex Then Continue For
                                trackMatchStatus = .Item(i).AccurateRipStatus
                                Exit For
                            Next
                        End With
                    End If

                    Select Case trackMatchStatus
                        Case AccurateRipMatchStatus.Accurate
                            message = Localisation.GetTranslation("Rip.msg.acri", "accurately ripped")
                        Case AccurateRipMatchStatus.Partial
                            message = Localisation.GetTranslation("Rip.msg.paacri", "partially accurate rip")
                        Case AccurateRipMatchStatus.NoMatch
                            message = Localisation.GetTranslation("Rip.msg.inri", "inaccurately ripped")
                    End Select
                End If
                MusicBeeApplication.Invoke(New ShowEncodeDoneDelegate(AddressOf ShowEncodeDone), fileListIndex, message)
            Next

        Catch ex As ThreadAbortException
        Catch ex As Exception
            ErrorHandler.LogError(ex)
            For Each fileListIndex As Integer In encodeInfo.FilelistIndices
                numFailedEncode += 1
                MusicBeeApplication.Invoke(New ShowRipFailedDelegate(AddressOf ShowRipFailed), fileListIndex, String.Format(Localisation.GetTranslation("Rip.msg.enfa0", "encoding failed: {0}"), ex.Message))
            Next
        Finally
            ' On failure any temporary encode, target file and current file location are removed,
            ' and the entry is marked Deleted, which leaves it out of volume levelling.
            If Not succeeded Then
                If Not tempUrl.IsEmpty AndAlso StorageManager.FileExists(tempUrl) Then StorageManager.DeleteFile(tempUrl, True, True)
                If StorageManager.FileExists(destUrl) Then StorageManager.DeleteFile(destUrl, True, True)
                If StorageManager.FileExists(audioFile.Url) Then StorageManager.DeleteFile(audioFile.Url, True, True)
                encodeInfo.RipStatus = RipStatus.Deleted
            End If
            If StorageManager.FileExists(encodeInfo.SoundUrl) Then StorageManager.DeleteFile(encodeInfo.SoundUrl, True, True)
        End Try
    End Sub

    ''' <summary>
    ''' For a 12-track album file, 12 matches give Accurate, 10 matches or any partial match give
    ''' Partial, and none give NoMatch; a track file needs a single match.
    ''' </summary>
    Private Function GetAccurateRipResultStatus(ByVal results As AccurateRipResult, ByVal trackCount As Integer) As AccurateRipMatchStatus
        If results Is Nothing Then Return AccurateRipMatchStatus.NoResults

        If results.MatchCount = trackCount Then
            Return AccurateRipMatchStatus.Accurate
        ElseIf (results.MatchCount > 0) OrElse (results.PartialMatchCount > 0) Then
            Return AccurateRipMatchStatus.Partial
        Else
            Return AccurateRipMatchStatus.NoMatch
        End If
    End Function

    ''' <summary>
    ''' Writes the final status into the status column and repaints at once.
    ''' </summary>
    Private Sub ShowEncodeDone(ByVal index As Integer, ByVal message As String)
        fileList(index)(5).Text = message
        fileList.InvalidateGridItem(index)
        Me.Update()
    End Sub

    ''' <summary>
    ''' Cuts the pregap from the end of the wave. Each CD frame holds 588 stereo samples of 4 bytes,
    ''' 2352 bytes in all, so 150 frames remove 352800 bytes. Nothing is done if that would leave
    ''' zero bytes or fewer.
    ''' </summary>
    Private Sub RemovePreGapFrames(ByVal fileUrl As Url, ByVal preGapFrameCount As Integer)
        Dim size As Long = StorageManager.GetFileInfo(fileUrl).Length - (preGapFrameCount * 588 * 4)
        If size <= 0 Then Return
        Using s As System.IO.FileStream = Win32.NativeIO.File.OpenWriteStream(fileUrl, System.IO.FileMode.Open, System.IO.FileAccess.ReadWrite, System.IO.FileShare.None, 4096, False)
            s.SetLength(size)
        End Using
    End Sub

    ''' <summary>
    ''' Computes album and track gain for the files that were not deleted, then refreshes the
    ''' library cache entries of those already cached. On an error every row shows that volume
    ''' analysis failed. In an encode-only pass it ends the pass by calling ShowRipFinished.
    ''' </summary>
    Private Sub ExecuteAlbumLeveling(ByVal parameter As Object)
        ' This local is the levelling list passed in, not the field of the same name.
        Dim encodeList As List(Of EncodeInformation) = CType(parameter, List(Of EncodeInformation))

        Try
            task.SetStatusMessage(Localisation.GetTranslation("Rip.msg.Anvo", "Analysing volume"))
            MusicBeeApplication.Invoke(New ShowActionMessageDelegate(AddressOf ShowActionMessage), Localisation.GetTranslation("Rip.msg.Anvo", "Analysing volume") & "...")

            Dim mediaFiles As New List(Of MediaFile)
            For Each encodeInfo As EncodeInformation In encodeList
                If encodeInfo.RipStatus = RipStatus.Deleted Then Continue For
                mediaFiles.Add(encodeInfo.File)
            Next
            File.ReplayGain.CalculateReplayGainValues(mediaFiles, GainType.All, 0, Nothing)

            For Each encodeInfo As EncodeInformation In encodeList
                Dim audioFile As MediaFile = encodeInfo.File
                If Not FileManager.IsCached(audioFile.Url) Then Continue For
                audioFile.RefreshFileProperties()
                FileManager.UpdateCache(audioFile)
            Next

        Catch ex As ThreadAbortException
        Catch ex As Exception
            ErrorHandler.LogError(ex)
            For Each encodeInfo As EncodeInformation In encodeList
                For Each fileListIndex As Integer In encodeInfo.FilelistIndices
                    MusicBeeApplication.Invoke(New ShowMessageDelegate(AddressOf ShowMessage), fileListIndex, String.Format(Localisation.GetTranslation("Rip.msg.rbvaf-", "ripped but volume analysis failed - {0}"), ex.Message), False)
                Next
            Next
        End Try

        MusicBeeApplication.Invoke(New ShowActionMessageDelegate(AddressOf ShowActionMessage), "")
        If encodeOnly Then MusicBeeApplication.Invoke(New MethodInvoker(AddressOf ShowRipFinished))
    End Sub

    ''' <summary>
    ''' Runs on the UI thread through the delegates below; ensureVisible scrolls the row into view
    ''' for a newly started track.
    ''' </summary>
    Private Sub ShowMessage(ByVal index As Integer, ByVal statusText As String, ByVal ensureVisible As Boolean)
        If ensureVisible Then fileList.EnsureVisible(index)
        fileList(index)(5).Text = statusText
        fileList.InvalidateGridItem(index)
    End Sub

    Private Delegate Sub ShowEncodeDoneDelegate(ByVal index As Integer, ByVal message As String)
    Private Delegate Sub ShowActionMessageDelegate(ByVal message As String)
    Private Delegate Sub ShowMessageDelegate(ByVal index As Integer, ByVal text As String, ByVal ensureVisible As Boolean)
    Private Delegate Sub ShowRipFailedDelegate(ByVal trackNo As Integer, ByVal text As String)

    ''' <summary>
    ''' Every rip or encode failure shown this way also counts an exception, which ends the rip loop
    ''' with Cancel and marks the rip as failed.
    ''' </summary>
    Private Sub ShowRipFailed(ByVal index As Integer, ByVal statusText As String)
        numExceptions += 1
        fileList(index)(5).Text = statusText
        fileList.InvalidateGridItem(index)
    End Sub

#Region "Manage Event Handlers"

    ''' <summary>
    ''' Attaches to selectedCdDrive, which ProceedRip has just copied into activeRipDrive.
    ''' </summary>
    Private Sub AddRipEventHandlers()
        ripHandlersLoaded = True
        AddHandler selectedCdDrive.RipStarted, AddressOf activeCdDrive_RipStarted
        AddHandler selectedCdDrive.RipProgressChange, AddressOf activeCdDrive_RipProgressChange
        AddHandler selectedCdDrive.RipCompleted, AddressOf activeCdDrive_RipCompleted
        AddHandler selectedCdDrive.VerifyStarted, AddressOf activeCdDrive_VerifyStarted
        AddHandler selectedCdDrive.VerifyProgressChange, AddressOf activeCdDrive_VerifyProgressChange
        AddHandler selectedCdDrive.VerifyCompleted, AddressOf activeCdDrive_VerifyCompleted
        AddHandler selectedCdDrive.RecoveryStarted, AddressOf activeCdDrive_RecoveryStarted
        AddHandler selectedCdDrive.RecoveryVerifyStatusChanged, AddressOf activeCdDrive_RecoveryVerifyStatusChanged
        AddHandler selectedCdDrive.RecoveryCompleted, AddressOf activeCdDrive_RecoveryCompleted
    End Sub

    ''' <summary>
    ''' The flag makes a second call do nothing. The call must run while selectedCdDrive still
    ''' refers to the drive the handlers were added to.
    ''' </summary>
    Private Sub RemoveRipEventHandlers()
        If Not ripHandlersLoaded Then Return
        ripHandlersLoaded = False
        RemoveHandler selectedCdDrive.RipStarted, AddressOf activeCdDrive_RipStarted
        RemoveHandler selectedCdDrive.RipProgressChange, AddressOf activeCdDrive_RipProgressChange
        RemoveHandler selectedCdDrive.RipCompleted, AddressOf activeCdDrive_RipCompleted
        RemoveHandler selectedCdDrive.VerifyStarted, AddressOf activeCdDrive_VerifyStarted
        RemoveHandler selectedCdDrive.VerifyProgressChange, AddressOf activeCdDrive_VerifyProgressChange
        RemoveHandler selectedCdDrive.VerifyCompleted, AddressOf activeCdDrive_VerifyCompleted
        RemoveHandler selectedCdDrive.RecoveryStarted, AddressOf activeCdDrive_RecoveryStarted
        RemoveHandler selectedCdDrive.RecoveryVerifyStatusChanged, AddressOf activeCdDrive_RecoveryVerifyStatusChanged
        RemoveHandler selectedCdDrive.RecoveryCompleted, AddressOf activeCdDrive_RecoveryCompleted
    End Sub

#End Region

#End Region

End Class
