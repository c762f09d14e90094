' Lets the user choose which media files get ReplayGain analysis (on track basis, album basis or
' both) or have their written gain removed, then runs that work as a background task and shows a
' status for each file in a virtual list. Load sorts each file into a disabled reason or a
' pre-checked state, and the list reads its text and check marks back through retrieve handlers
' over files, filesChecked, fileMessage and disabledIndices. The action button groups the checked
' files and queues one task item per group, or one per file when undoing. Task items report
' through ShowMessage, which moves row updates onto the UI thread. OnVolumeAnalysisCompleted then
' either closes the panel or keeps it open with a clipping warning. The constructor must run
' before Load, because Load writes to the parent dialog and to controls set up there.
Imports MusicBee.Media

Friend Partial Class VolumeAnalysisPanel
  Inherits Controls.DesignerPanel

  ''' <summary>
  ''' The reason a row cannot be processed. Load records one per unusable file in disabledIndices,
  ''' and column 2 shows a matching text for every value except None.
  ''' </summary>
  Private Enum Status As Byte
    None = 0
    NotLocated = 1
    NotOnComputer = 2
    NotSupported = 3
    Device = 4
  End Enum

  ''' <summary>
  ''' Pairs a checked file with its row in files, so background work can address that row through
  ''' ShowMessage.
  ''' </summary>
  Private Class TrackInformation
    Public Index As Integer
    Public File As MediaFile
  End Class

  ''' <summary>
  ''' One unit of background work. On album basis it holds the checked files that share an album id;
  ''' otherwise it holds a single file. Files and Tracks are filled in step, and FirstIndex (the row
  ''' of the first file added) orders the queue.
  ''' </summary>
  Private Class Grouping
    Public ReadOnly Files As New List(Of MediaFile)
    Public ReadOnly Indices As New List(Of Integer)
    Public ReadOnly Tracks As New List(Of TrackInformation)
    Public FirstIndex As Integer
    Public GainType As GainType
  End Class

  Private Shared ReadOnly analysingText As String = Localisation.GetTranslation("Vol.msg.An{", "Analysing '{0}'")

  Private ReadOnly parentDialog As VolumeAnalysisDialog
  Public IsActive As Boolean = False
  
  ''' <summary>
  ''' files, filesChecked and fileMessage are indexed alike by list row. fileMessage is written by
  ''' ShowMessage on the UI thread and read by fileList_GetSubItemText.
  ''' </summary>
  Private files As IList(Of MediaFile)
  Private filesChecked As Boolean()
  Private fileMessage As String()
  Private ReadOnly disabledIndices As New Dictionary(Of Integer, Status)
  Private modeSelected As VolumeAdjustmentMode
  ''' <summary>
  ''' Ensures the list shrinks only once per panel to make room for clippingMessage.
  ''' </summary>
  Private fileListAdjusted As Boolean = False
  ''' <summary>
  ''' soundWillBeClipped and nonClipAdjustmentDb are written by CalculateGainValues on the task
  ''' thread and reset at each analysis start. They are read by ShowMessage and
  ''' OnVolumeAnalysisCompleted.
  ''' </summary>
  Private soundWillBeClipped As Boolean = False
  Private nonClipAdjustmentDb As Double = 0
  Private currentTask As TaskManager.TaskThread = Nothing
  ''' <summary>
  ''' Kept so ReplayGainProgressHandler, a callback that receives no task parameter, can post status
  ''' text.
  ''' </summary>
  Private activeTask As TaskManager.TaskThread
  ''' <summary>
  ''' tracksToAdjustTotal and tracksToAdjustCount together drive the taskbar percentage.
  ''' </summary>
  Private tracksToAdjustTotal As Integer
  Private tracksToAdjustCount As Integer
  ''' <summary>
  ''' Accumulates across groups; a nonzero value makes completion redraw the grid panels.
  ''' </summary>
  Private missingFileCount As Integer = 0

  Private ReadOnly selectColumn As New Controls.ListView.ColumnHeader
  Private ReadOnly nameColumn As New Controls.ListView.ColumnHeader
  Private ReadOnly messageColumn As New Controls.ListView.ColumnHeader
  Private ReadOnly adjustToolTip As ToolTip

  ''' <summary>
  ''' Stops a running task with a dialog and drops the reference. If work was active, it marks the
  ''' taskbar activity as not completed.
  ''' </summary>
  Private Sub Abort()
    If currentTask IsNot Nothing Then
      currentTask.AbortWithDialog
      currentTask = Nothing
    End If
    If IsActive Then
      IsActive = False
      TaskBar.SetActivityCompleted(False, False)
    End If
  End Sub

  ''' <summary>
  ''' Must be called after the constructor, which sets parentDialog and creates the controls used
  ''' here.
  ''' </summary>
  Public Sub Load(files As List(Of MediaFile), mode As VolumeAdjustmentMode)
    ' Everything below, and every list handler, indexes into this consolidated list rather than
    ' the caller's list.
    files = FileHelper.GetConsolidatedFiles(files)
    Me.files = files
    ' With a single file, album basis is unchecked and disabled, and track basis is disabled too.
    ' actionButton_Click then forces track basis, so one file is always processed per track.
    calcTrackBasis.Enabled = files.Count > 1
    calcAlbumBasis.Checked = files.Count > 1
    calcAlbumBasis.Enabled = files.Count > 1
    ' New Boolean(n - 1) {} has n elements. For an empty list the upper bound is -1, which gives
    ' an empty array, so the loop below does nothing.
    Me.filesChecked = New Boolean(files.Count - 1) {}
    Me.fileMessage = New String(files.Count - 1) {}
    Dim multiTrackAlbumsWithNoGain As HashSet(Of Int64) = FileHelper.GetMultiTrackAlbumsWithNoGain(files)

    ' The tests run in order and the first match wins. For example, a missing web file is recorded
    ' as NotLocated only.
    For i As Integer = 0 To files.Count - 1
      Dim mediaFile As MediaFile = files(i)
      If mediaFile.IsMissing Then
        filesChecked(i) = False
        disabledIndices.Add(i, Status.NotLocated)
      ElseIf mediaFile.Url.Scheme = UrlScheme.Web Then
        filesChecked(i) = False
        disabledIndices.Add(i, Status.NotOnComputer)
      ElseIf mediaFile.Storage.IsMassStorageDevice = False Then
        filesChecked(i) = False
        disabledIndices.Add(i, Status.Device)
      ElseIf File.IsGainCalculateSupported(mediaFile.Url) = False Then
        filesChecked(i) = False
        disabledIndices.Add(i, Status.NotSupported)
      Else
        Dim trackGainEmpty As Boolean = mediaFile.GetReplayGainValues(GainType.Track).IsEmpty
        If mode = VolumeAdjustmentMode.Undo Then
          ' Comparison binds tighter than OrElse. The row is therefore checked when the file has
          ' track gain or album gain, that is, when there is something to remove.
          filesChecked(i) = trackGainEmpty = False OrElse mediaFile.GetReplayGainValues(GainType.Album).IsEmpty = False
        Else
          ' For analysis, pre-check files without track gain, plus files that have an album whose
          ' id appears in the set built above.
          filesChecked(i) = trackGainEmpty OrElse (mediaFile.AlbumHasValue AndAlso multiTrackAlbumsWithNoGain.Contains(mediaFile.AlbumUniqueId))
        End If
      End If
    Next

    ' Only None and Undo change the mode here, and None becomes CalculateOnly. Undo hides the
    ' analysis options and stretches the list to 26 px above the action button.
    ' OnLayoutSizeChanged reuses this same formula.
    Select Case mode
      Case VolumeAdjustmentMode.None
        Me.modeSelected = VolumeAdjustmentMode.CalculateOnly
        parentDialog.Text = Localisation.GetTranslation("Vol.msg.AnVo","Analyse Volume")
      Case VolumeAdjustmentMode.Undo
        Me.modeSelected = VolumeAdjustmentMode.Undo
        parentDialog.Text = Localisation.GetTranslation("Vol.msg.ReOrVo","Restore Original Volume")
        fileList.Height = actionButton.Top - fileList.Top - 26
        selectAllCheck.Visible = False
        calculateAdjustments.Visible = False
        calcTrackBasis.Visible = False
        calcAlbumBasis.Visible = False
        clippingAlert.Visible = False
        adjustValuesLabel.Visible = False
        adjustValues.Visible = False
        minus5dBLabel.Visible = False
        zerodBLabel.Visible = False
        plus5dBLabel.Visible = False
        seperatorLine.Visible = False
    End Select

    ' The list is virtual: only the row count is given, and each cell comes from the retrieve
    ' handlers.
    Me.fileList.AddItems(files.Count)
    autoMinimise.Checked = Settings.GuiSettings.AutoMinimiseDialogWindow
  End Sub

  Public Sub New(parent As VolumeAnalysisDialog)
    Me.parentDialog = parent
    SuspendLayout()
    InitializeComponent()
    Me.clippingMessage.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight

    Me.selectColumn.Text = ""
    ' Equal width, minimum and maximum keep the check-box column fixed at 21 px.
    Me.selectColumn.Width = 21
    Me.selectColumn.MaximumWidth = 21
    Me.selectColumn.MinimumWidth = 21

    Me.nameColumn.Tag = "nameColumn"
    Me.nameColumn.Text = "name"
    Me.nameColumn.Width = 375

    Me.messageColumn.Tag = "messageColumn"
    Me.messageColumn.Text = "status"
    Me.messageColumn.Width = 145

    Me.fileList.Columns = New Controls.ListView.ColumnHeader() {Me.selectColumn, Me.nameColumn, Me.messageColumn}
    ' Rows draw their text and check state from the panel's arrays through these three callbacks
    ' instead of storing items.
    fileList.SetRetrieveHandlers(AddressOf fileList_GetSubItemText, AddressOf fileList_GetItemChecked, AddressOf fileList_SetItemChecked)
    Localisation.SetTranslatedValues("Vol", Controls)
    calcTrackBasis.Text = Localisation.GetTranslation("Vol.ctl.8D1F1E51","on track basis")
    calcAlbumBasis.Text = Localisation.GetTranslation("Vol.ctl.801489EF","on album basis")
    ScaleToFont
    fileList.FitHeight(9, clippingMessage)
    calcAlbumBasis.Left = calcTrackBasis.Right + 25
    minus5dBLabel.Text = minus5dBLabel.Text.Replace("6"c, "9"c)
    ' Pulls the label back so it ends at least 8 px inside the panel's right edge.
    If adjustValuesLabel.Right > Width - 8 Then
      adjustValuesLabel.Left = Width - adjustValuesLabel.Width - 8
    End If
    clippingAlert.Checked = Settings.DialogWindowConfiguration.VolumeAnalysis.AlertReplayGainClipping
    errorProvider.SetIconAlignment(adjustValuesLabel, ErrorIconAlignment.MiddleLeft)
    Me.adjustToolTip = New ToolTip(components)

    ' The handler is attached before the saved value is restored, so ValueChanged sets the error
    ' text and tooltip for that value.
    AddHandler adjustValues.ValueChanged, AddressOf Me.adjustValues_ValueChanged
    ' The saved adjustment is in dB and is accepted only between -9 and 6. The slider holds
    ' tenths, so a saved 2.5 becomes 25.
    If Settings.DialogWindowConfiguration.VolumeAnalysis.LastReplayGainAdjustment >= -9 AndAlso Settings.DialogWindowConfiguration.VolumeAnalysis.LastReplayGainAdjustment <= 6 Then
      adjustValues.Value = CInt(Settings.DialogWindowConfiguration.VolumeAnalysis.LastReplayGainAdjustment * 10)
    End If
    selectAllCheck.Location = New Drawing.Point(fileList.Left + 5, fileList.Top + Display.DpiScaledPx(4))
    selectAllCheck.Checked = True
    adjustToolTip.SetToolTip(adjustValues, "-99.99 dB")
    ResumeLayout
    ' Escape triggers the close button and Enter triggers the action button in the parent dialog.
    parent.CancelButton = closeButton
    parent.AcceptButton = actionButton
    AddHandler fileList.ItemCheck, AddressOf Me.fileList_ItemCheck
    AddHandler selectAllCheck.Click, AddressOf Me.selectAllCheck_Click
    AddHandler adjustToolTip.Popup, AddressOf Me.toolTip_Popup
    AddHandler closeButton.Click, AddressOf Me.closeButton_Click
    AddHandler actionButton.Click, AddressOf Me.actionButton_Click
  End Sub

  ''' <summary>
  ''' Column 1 prefixes the disc-and-track value plus ". " only when that value is non-empty. Column
  ''' 2 shows a disabled reason first, otherwise the last message from ShowMessage. Every other case
  ''' returns "".
  ''' </summary>
  Private Function fileList_GetSubItemText(itemIndex As Integer, colIndex As Integer) As String
    Dim mediaFile As MediaFile = files(itemIndex)
    Select Case colIndex
      Case 1
        Return If(mediaFile(TagCode.DiscAndTrackNo).Length = 0, "", mediaFile(TagCode.DiscAndTrackNo) & ". ") & mediaFile(TagCode.ArtistAndTitle)
      Case 2
        Dim itemStatus As Status
        If Me.disabledIndices.TryGetValue(itemIndex, itemStatus) Then
          Select Case itemStatus
            Case Status.NotLocated
              Return Localisation.GetTranslation("Vol.msg.nolo", "not located")
            Case Status.NotSupported
              ' Drops the first character of the extension and upper-cases the rest.
              Return "n/a for " & mediaFile.Url.FilenameExtension.Substring(1).ToUpper
            Case Status.NotOnComputer
              Return Localisation.GetTranslation("Vol.msg.noonco", "not on computer")
            Case Status.Device
              Return Localisation.GetTranslation("Vol.msg.denosu", "device not supported")
          End Select
        ElseIf fileMessage(itemIndex) IsNot Nothing Then
          Return fileMessage(itemIndex)
        End If
    End Select

    Return ""
  End Function

  ''' <summary>
  ''' Disabled rows always read as unchecked, whatever filesChecked holds.
  ''' </summary>
  Private Function fileList_GetItemChecked(itemIndex As Integer) As Boolean
    Dim itemStatus As Status
    If disabledIndices.TryGetValue(itemIndex, itemStatus) Then
      Return False
    Else
      Return Me.filesChecked(itemIndex)
    End If
  End Function

  ''' <summary>
  ''' Writes without checking disabledIndices. Disabled rows stay unchecked only because
  ''' fileList_GetItemChecked and fileList_ItemCheck filter them.
  ''' </summary>
  Private Sub fileList_SetItemChecked(itemIndex As Integer, checked As Boolean)
    Me.filesChecked(itemIndex) = checked
  End Sub

  Private Sub fileList_ItemCheck(sender As Object, e As ItemCheckEventArgs)
    If Me.disabledIndices.ContainsKey(e.Index) Then
      ' Overrides the requested state, so a disabled row cannot become checked.
      e.NewValue = CheckState.Unchecked
    Else
      ' CheckState.Unchecked is 0, so both Checked and Indeterminate count as checked.
      Me.filesChecked(e.Index) = e.NewValue <> 0
    End If
  End Sub

  ''' <summary>
  ''' The first layout has no previous height and is skipped. Example: if the panel grows by 40 px,
  ''' the list grows by 40 px and every control at or below clippingMessage moves down 40 px.
  ''' </summary>
  Protected Overrides Sub OnLayoutSizeChanged() 
    If Me.lastSize.Height > 0 Then
      Dim heightDiff As Integer = Me.Height - Me.lastSize.Height
      fileList.Size = New System.Drawing.Size(Width - 22, If(modeSelected = VolumeAdjustmentMode.Undo, actionButton.Top - fileList.Top - 26, fileList.Height + heightDiff))
      Dim clippingMessageTop As Integer = clippingMessage.Top
      For Each childControl As Windows.Forms.Control In Controls
        If childControl.Top >= clippingMessageTop Then
          childControl.Top += heightDiff
        End If
      Next
      seperatorLine.Width = Width - 14
      ' Right-aligns the buttons to the list, with the action button 10 px to the left of the
      ' close button.
      closeButton.Left = fileList.Right - actionButton.Width
      actionButton.Left = closeButton.Left - actionButton.Width - 10
      Invalidate()
    End If
  End Sub

  ''' <summary>
  ''' Select-all never checks disabled rows, and unchecking clears every row.
  ''' </summary>
  Private Sub selectAllCheck_Click(sender As Object, e As EventArgs)
    For i As Integer = 0 To fileList.ItemCount - 1
      filesChecked(i) = selectAllCheck.Checked AndAlso Not disabledIndices.ContainsKey(i)
    Next
    fileList.Refresh()
  End Sub

  ''' <summary>
  ''' Value is in tenths of a dB. For example, -15 shows as "-1.5" and 25 as "+2.5"; zero shows "0"
  ''' and removes the error icon.
  ''' </summary>
  Private Sub adjustValues_ValueChanged(sender As Object, e As EventArgs)
    If adjustValues.Value = 0 Then
      errorProvider.SetError(adjustValuesLabel, "")
    Else
      errorProvider.SetError(adjustValuesLabel, String.Format(Localisation.GetTranslation("Vol.msg.Tcrvwbab", "The calculated replaygain values will be adjusted by {0}dB"), (adjustValues.Value / 10.0).ToString("+0.0;-0.0;0")))
    End If
    Dim adjustmentText As String = (adjustValues.Value / 10.0).ToString("+0.0;-0.0;0") & " dB"
    ' The tooltip is replaced only when its text would change.
    If adjustToolTip.GetToolTip(adjustValues) <> adjustmentText Then
      adjustToolTip.SetToolTip(adjustValues, adjustmentText)
    End If
  End Sub

  ''' <summary>
  ''' Recomputes the text as the tooltip opens, so it matches the current slider value.
  ''' </summary>
  Private Sub toolTip_Popup(sender As Object, e As PopupEventArgs)
    Dim adjustmentText As String = (adjustValues.Value / 10.0).ToString("+0.0;-0.0;0") & " dB"
    If adjustToolTip.GetToolTip(adjustValues) <> adjustmentText Then
      adjustToolTip.SetToolTip(adjustValues, adjustmentText)
    End If
  End Sub

  ''' <summary>
  ''' While work is running, marks the taskbar activity as cancelled, then closes with Cancel. It
  ''' does not itself touch currentTask.
  ''' </summary>
  Private Sub closeButton_Click(sender As Object, e As EventArgs)
    If IsActive Then
      TaskBar.SetActivityCompleted(False, True)
    End If
    OnPanelClosing(DialogResult.Cancel)
  End Sub

  Private Sub actionButton_Click(sender As Object, e As EventArgs)
    Dim selectedFileReadOnly As Boolean = False
    For i As Integer = 0 To Me.files.Count - 1
      Dim mediaFile As MediaFile = Me.files(i)
      ' Only checked, enabled rows whose file is present are checked for the read-only attribute.
      If filesChecked(i) = False OrElse disabledIndices.ContainsKey(i) OrElse mediaFile.IsMissing Then Continue For
      Dim attributes As IO.FileAttributes = Win32.NativeIO.File.GetAttributes(mediaFile.Url, False)
      If (attributes And IO.FileAttributes.ReadOnly) = IO.FileAttributes.ReadOnly Then
        ' The prompt appears only at the first read-only file. Declining returns before any
        ' attribute is changed or any work is queued. After the user accepts, later read-only
        ' files are made writable without asking.
        If selectedFileReadOnly = False Then
          selectedFileReadOnly = True
          If MusicBee.Controls.ConfirmationDialog.ShowPrompt(mediaFile(TagCode.ArtistAndTitle), MessageBoxIcon.Question, Localisation.GetTranslation("Tag.msg.Tfirodyws","Read-only file detected - do you still want to save the changes and update the file"), MessageBoxButtons.YesNo, DialogResult.Yes) <> DialogResult.Yes Then
            Return
          End If
        End If
        Win32.NativeIO.File.SetAttributes(mediaFile.Url, attributes And Not IO.FileAttributes.ReadOnly, False)
      End If
    Next

    IsActive = True
    ' If neither basis is checked, track basis is forced on.
    If calcTrackBasis.Checked = False AndAlso calcAlbumBasis.Checked = False Then calcTrackBasis.Checked = True
    Settings.GuiSettings.AutoMinimiseDialogWindow = autoMinimise.Checked
    Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
    SetEnabled(false)
    closeButton.Text = Localisation.CancelValue
    Me.closeButton.Cursor = System.Windows.Forms.Cursors.Default
    parentDialog.MinimizeBox = True
    ' With auto-minimise on, the dialog is hidden while the work runs and the main window gets
    ' focus.
    If autoMinimise.Checked Then
      parentDialog.Visible = False
      MusicBeeApplication.ActiveWindow.Activate
    End If

    Try
      ' Group keys compare ordinally and ignore case.
      Dim gainGroups As New Dictionary(Of String, Grouping)(StringComparer.OrdinalIgnoreCase)
      Dim trackInfoForCheckedFiles As New List(Of TrackInformation)

      For i As Integer = 0 To files.Count - 1
        If filesChecked(i) Then
          Dim mediaFile As MediaFile = files(i)
          ' A file that is currently playing is stopped before its gain is written.
          If Player.IsFilePlaying(mediaFile, True) Then
            Player.StopNow(False)
          End If
          Dim groupName As String = mediaFile.AlbumUniqueId.ToString
          ' Outside album basis, or for a file with no album, the row index is appended after a
          ' Chr(0). Example: album id 42 at row 7 becomes "42", Chr(0), "7", so each such file
          ' forms its own group.
          If calcAlbumBasis.Checked = False OrElse mediaFile.AlbumHasValue = False Then
            groupName = groupName & Chr(0) & i
          End If
          Dim trackInfo = New TrackInformation
          trackInfo.File = mediaFile
          trackInfo.Index = i
          Dim group As Grouping
          If gainGroups.TryGetValue(groupName, group) = False Then
            group = New Grouping()
            group.FirstIndex = i
            ' Album basis unchecked gives Track. Album basis with track basis gives All. Album
            ' basis alone gives Album.
            group.GainType = If(Not calcAlbumBasis.Checked, GainType.Track, If(calcTrackBasis.Checked, GainType.All, GainType.Album))
            gainGroups.Add(groupName, group)
          End If
          group.Files.Add(mediaFile)
          group.Indices.Add(i)
          group.Tracks.Add(trackInfo)
          trackInfoForCheckedFiles.Add(trackInfo)
        End If
      Next

      ' No checked row remains, so the panel closes with Cancel and a status message, and no task
      ' is created.
      If trackInfoForCheckedFiles.Count = 0 Then
        IsActive = False
        MusicBeeMain.StatusActivityText = Localisation.GetTranslation("Vol.msg.Nofiup", "No files updated")
        OnPanelClosing(DialogResult.Cancel)
        Return
      End If

      If modeSelected = VolumeAdjustmentMode.Undo Then
        ' Undo queues one task item per file, with OnVolumeAnalysisCompleted as the completion
        ' callback.
        currentTask = TaskManager.CreateTaskThread(parentDialog, AddressOf OnVolumeAnalysisCompleted, trackInfoForCheckedFiles.Count)
        For Each trackInfo As TrackInformation In trackInfoForCheckedFiles
          currentTask.Enqueue(AddressOf ExecuteRestoreOriginalVolume, trackInfo)
        Next

      Else
        tracksToAdjustTotal = trackInfoForCheckedFiles.Count
        tracksToAdjustCount = 0
        TaskBar.SetActivityProgress(0)
        ' Resets the per-run clipping state. The checkbox and slider values are saved to settings
        ' because CalculateGainValues reads them from there, not from the controls.
        soundWillBeClipped = False
        Settings.DialogWindowConfiguration.VolumeAnalysis.AlertReplayGainClipping = Me.clippingAlert.Checked
        Settings.DialogWindowConfiguration.VolumeAnalysis.LastReplayGainAdjustment = adjustValues.Value / 10.0F
        ' leave sorted as user tends to observe progress of analysis from start to end of playlist
        Dim sortedGainGroups As New SortedList(Of Integer, Grouping)
        ' The keys are unique because each FirstIndex is a distinct row.
        For Each group As Grouping In gainGroups.Values
          sortedGainGroups.Add(group.FirstIndex, group)
        Next

        currentTask = TaskManager.CreateTaskThread(parentDialog, AddressOf OnVolumeAnalysisCompleted, sortedGainGroups.Values.Count)
        For Each group As Grouping In sortedGainGroups.Values
          currentTask.Enqueue(AddressOf CalculateGainValues, group)
        Next

      End If

    Catch ex As Threading.ThreadAbortException
      IsActive = False
    Catch ex As Exception
      ShowProcessingComplete()
      ErrorHandler.ReportError(ex, Nothing)
    End Try
  End Sub

  ''' <summary>
  ''' The action button is hidden rather than disabled while work runs.
  ''' </summary>
  Private Sub SetEnabled(isEnabled As Boolean)
    Me.selectAllCheck.Enabled = isEnabled
    Me.calculateAdjustments.Enabled = isEnabled
    Me.calcTrackBasis.Enabled = isEnabled
    Me.calcAlbumBasis.Enabled = isEnabled
    Me.adjustValues.Enabled = isEnabled
    Me.clippingAlert.Enabled = isEnabled
    Me.autoMinimise.Enabled = isEnabled
    Me.actionButton.Visible = isEnabled
  End Sub

  ''' <summary>
  ''' Runs on the task thread for one Grouping. It calculates gain over the group's present files,
  ''' writes the results per file, and advances the shared progress and clipping state.
  ''' </summary>
  Private Sub CalculateGainValues(parameters As Object)
    Dim taskParams As TaskManager.TaskParameters = CType(parameters, TaskManager.TaskParameters)
    Dim group As Grouping = CType(taskParams.Parameters, Grouping)
    activeTask = taskParams.Task
    Dim taskItemId As Integer = activeTask.LogNewTaskItem(Localisation.GetTranslation("Vol.msg.CaVo", "Calculating Volume"))
    Dim groupMissingFileCount As Integer = 0

    Try
      If group.Tracks.Count > 0 Then
        groupMissingFileCount += FileHelper.GetMissingFileCount(group.Files)
        Dim nonMissingFiles As New List(Of MediaFile)
        For Each track As TrackInformation In group.Tracks
          If track.File.IsMissing Then
            ' Missing files are marked as failed and left out of the calculation.
            ShowMessage(track.Index, String.Format(Localisation.GetTranslation("Vol.msg.Fa-0", "Failed - {0}"), Localisation.GetTranslation("Org.msg.nolo", "not located")), True)
          Else
            nonMissingFiles.Add(track.File)
            ShowMessage(track.Index, Localisation.GetTranslation("Vol.msg.CaVo", "Calculating Volume") & "...", True)
          End If
        Next

        ' Ratings are captured before the calculation and written back after it, so any change to
        ' Rating made during the calculation is undone. An empty group of present files gives an
        ' empty array.
        Dim trackRating(nonMissingFiles.Count - 1) As Integer
        For i As Integer = 0 To nonMissingFiles.Count - 1
          trackRating(i) = nonMissingFiles(i).Rating
        Next

        ' The saved dB adjustment is passed in, and ReplayGainProgressHandler is called back with
        ' each file as it is analysed.
        Dim amplitude As Double = File.ReplayGain.CalculateReplayGainValues(nonMissingFiles, group.GainType, Settings.DialogWindowConfiguration.VolumeAnalysis.LastReplayGainAdjustment, AddressOf Me.ReplayGainProgressHandler)
        ' An amplitude above 1 means the gained peak passes full scale. The largest value of the
        ' clipping groups is kept in nonClipAdjustmentDb.
        If Settings.DialogWindowConfiguration.VolumeAnalysis.AlertReplayGainClipping AndAlso amplitude > 1 Then
          ' Keeps the largest clipping across groups. For example, if the first clipping group
          ' gives 1.2 dB and a later one gives 0.8 dB, the value stays 1.2 dB.
          nonClipAdjustmentDb = If(soundWillBeClipped, Math.Max(nonClipAdjustmentDb, WaveForm.AmplificationToDecibel(amplitude)), WaveForm.AmplificationToDecibel(amplitude))
          soundWillBeClipped = True
        End If

        For i As Integer = 0 To nonMissingFiles.Count - 1
          nonMissingFiles(i).Rating = trackRating(i)
        Next

        For Each track As TrackInformation In group.Tracks
          Dim mediaFile As MediaFile = track.File
          If mediaFile.IsMissing = False Then
            Try
              ' Reads back the values that the calculation left on the file object.
              Dim gain As GainCollection = mediaFile.GetReplayGainValues
              Dim peakTrackAmplitude As Double = 0
              Dim peakAlbumAmplitude As Double = 0
              If Settings.DialogWindowConfiguration.VolumeAnalysis.AlertReplayGainClipping Then
                Dim trackGainInfo As GainInformation
                Dim albumGainInfo As GainInformation
                If gain.TryGetValue(GainType.Track, trackGainInfo) Then
                  ' Scales the stored peak by the gain factor. For example, a factor of 1.2
                  ' applied to a peak of 0.9 gives 1.08, which is above full scale and is
                  ' reported.
                  peakTrackAmplitude = trackGainInfo.PeakAmplitude * WaveForm.DecibelToAmplication(trackGainInfo.AdjustmentDb)
                End If
                If gain.TryGetValue(GainType.Album, albumGainInfo) Then
                  peakAlbumAmplitude = albumGainInfo.PeakAmplitude * WaveForm.DecibelToAmplication(albumGainInfo.AdjustmentDb)
                End If
              End If
              ' Persists the gain, refreshes the modification date from disk, updates the cache
              ' and notifies plugins, in that order.
              mediaFile.SetGain(gain)
              mediaFile.DateModified = StorageManager.GetFileModificationDate(mediaFile.Url)
              FileManager.UpdateCache(mediaFile)
              PluginManager.Notify(mediaFile, PluginNotifyType.ReplayGainChanged, True)
              ' With no clipping, shows "Done" when alerts are off and "OK" when they are on; with
              ' alerts off, the peaks stay 0. Otherwise it lists each clipping part. The format's
              ' leading "-" is literal, so 1.5 dB is shown as "track -1.5dB ".
              ShowMessage(track.Index, If(peakTrackAmplitude <= 1 AndAlso peakAlbumAmplitude <= 1, If(Settings.DialogWindowConfiguration.VolumeAnalysis.AlertReplayGainClipping = False, Localisation.GetTranslation("Vol.msg.Done", "Done"), Localisation.GetTranslation("Vol.msg.OK", "OK")), If(peakTrackAmplitude <= 1, "", Localisation.GetTranslation("Vol.msg.track", "track") & " " & WaveForm.AmplificationToDecibel(peakTrackAmplitude).ToString("-0.0dB ")) & If(peakAlbumAmplitude <= 1, "", Localisation.GetTranslation("Vol.msg.album", "album") & " " & WaveForm.AmplificationToDecibel(peakAlbumAmplitude).ToString("-0.0dB"))), False)
            Catch ex As Threading.ThreadAbortException
            Catch ex As Exception
              ' A failure on one file marks only that row, and the other files in the group are
              ' still written.
              ShowMessage(track.Index, String.Format(Localisation.GetTranslation("Vol.msg.Fa-0", "Failed - {0}"), ex.Message), False)
            End Try
          End If
        Next

        ' Missing files count as done. Example: with a total of 40, after groups of 12 and 8 the
        ' integer division gives 20*100\40 = 50 percent.
        tracksToAdjustCount += group.Tracks.Count
        TaskBar.SetActivityProgress(tracksToAdjustCount * 100 \ tracksToAdjustTotal)
      End If

      ' Any missing file in the group logs the whole task item as a FileNotFoundException, even if
      ' the other files succeeded.
      If groupMissingFileCount > 0 Then
        missingFileCount += groupMissingFileCount
        activeTask.LogTaskException(taskItemId, New IO.FileNotFoundException)
      Else
        activeTask.LogTaskStatus(taskItemId, TaskManager.TaskItemStatus.Completed, True)
      End If
    Catch ex As Threading.ThreadAbortException
        Return
    Catch ex As Exception
      ' Decoder and not-supported errors are not written to the error log, but they are still
      ' shown on each row and logged on the task.
      If Not (TypeOf ex Is FileDecoderException OrElse TypeOf ex Is NotSupportedException) Then ErrorHandler.LogError(ex)
      For Each track As TrackInformation In group.Tracks
        ShowMessage(track.Index, String.Format(Localisation.GetTranslation("Vol.msg.Fa-0","Failed - {0}"), ex.Message), False)
      Next
      activeTask.LogTaskException(taskItemId, ex)
    End Try
  End Sub

  Private Sub ReplayGainProgressHandler(mediaFile As MediaFile)
    activeTask.SetStatusMessage(String.Format(VolumeAnalysisPanel.analysingText, mediaFile(TagCode.ArtistAndTitle)))
  End Sub

  ''' <summary>
  ''' Runs on the task thread for one file: it removes the gain from the file on disk, clears it in
  ''' memory, then refreshes the cache.
  ''' </summary>
  Private Sub ExecuteRestoreOriginalVolume(parameters As Object)
    Dim taskParams As TaskManager.TaskParameters = CType(parameters, TaskManager.TaskParameters)
    Dim track As TrackInformation = CType(taskParams.Parameters, TrackInformation)
    Dim taskItemId As Integer = taskParams.Task.LogNewTaskItem(Localisation.GetTranslation("Vol.msg.UnVo", "Undoing Volume"))

    Try
      taskParams.Task.SetStatusMessage(String.Format(Localisation.GetTranslation("Vol.msg.Rva", "Removing volume adjustment '{0}'"), track.File(TagCode.ArtistAndTitle)))
      ShowMessage(track.Index, Localisation.GetTranslation("Vol.msg.ReVo", "Removing Volume Adjustment..."), True)
      File.ReplayGain.RemoveGain(track.File)
      track.File.ClearGain
      FileManager.UpdateCache(track.File)
      ShowMessage(track.Index, Localisation.GetTranslation("Vol.msg.Done", "Done"), True)
      taskParams.Task.LogTaskStatus(taskItemId, TaskManager.TaskItemStatus.Completed, True)
    Catch ex As Threading.ThreadAbortException
        Return
    Catch ex As Exception
      ErrorHandler.LogError(ex)
      ShowMessage(track.Index, String.Format(Localisation.GetTranslation("Vol.msg.Fa-0","Failed - {0}"), ex.Message), False)
      taskParams.Task.LogTaskException(taskItemId, ex)
    End Try
  End Sub

  ''' <summary>
  ''' Called once the task thread finishes, and clears the running state first.
  ''' </summary>
  Private Sub OnVolumeAnalysisCompleted(sender As TaskManager.TaskThread, normalCompletion As Boolean)
    IsActive = False
    currentTask = Nothing
    If missingFileCount > 0 Then
      MusicBeeMain.OnNotifyRedrawGridPanels
    End If
    ' Notifies every file in the list, not only the processed ones.
    MusicBeeApplication.OnNotifyFilesUpdated(Me.files, TagCode.ReplayGainTrack, False)
    TaskBar.SetActivityCompleted(normalCompletion, True)

    If normalCompletion Then
      If modeSelected = VolumeAdjustmentMode.Undo Then
        MusicBeeMain.StatusActivityText = Localisation.GetTranslation("Vol.msg.Voreco", "Volume reset completed")
      Else
        MusicBeeMain.StatusActivityText = Localisation.GetTranslation("Vol.msg.Voanco", "Volume analysis completed")
      End If
      ' Clipping under 0.05 dB is ignored and the panel closes with OK. Otherwise the controls are
      ' re-enabled and the dialog is reshown, so the status column can be read.
      If soundWillBeClipped AndAlso nonClipAdjustmentDb >= 0.05 Then
        SetEnabled(True)
        ShowProcessingComplete()
        parentDialog.MinimizeBox = False
        parentDialog.Visible = True
        MusicBeeApplication.ActiveWindow.Activate
        MusicBee.Controls.ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Vol.msg.Putwrvwhsc", "WARNING: Playback using the written replaygain values would result in some clipping. Check the status column to see the adjustment required"))
      Else
        OnPanelClosing(DialogResult.OK)
      End If
    Else
      ' After an abnormal finish the dialog is reshown with the Close text, but the action button
      ' stays hidden.
      ShowProcessingComplete()
      parentDialog.Visible = True
      parentDialog.MinimizeBox = False
    End If
  End Sub

  ''' <summary>
  ''' May be called from the task thread, so the row update is marshalled through
  ''' MusicBeeApplication.Invoke before fileMessage is written and the row is redrawn.
  ''' </summary>
  Private Sub ShowMessage(index As Integer, message As String, ensureVisible As Boolean)
    MusicBeeApplication.Invoke(New MethodInvoker(Sub()
      ' The first message after clipping is detected shrinks the list by one row and places
      ' clippingMessage just below it.
      If soundWillBeClipped AndAlso fileListAdjusted = False Then
        fileListAdjusted = True
        fileList.Height -= fileList.ItemHeight
        clippingMessage.Visible = True
        clippingMessage.Top = fileList.Bottom + 2
      End If
      If ensureVisible Then
        fileList.EnsureVisible(index)
      End If
      fileMessage(index) = message
      fileList.InvalidateGridItem(index)
    End Sub))
  End Sub

  ''' <summary>
  ''' Only restores the cursor and the close text. Controls come back only through SetEnabled(True).
  ''' </summary>
  Private Sub ShowProcessingComplete()
    IsActive = False
    Me.Cursor = System.Windows.Forms.Cursors.Default
    closeButton.Text = Localisation.CloseValue
  End Sub

End Class
