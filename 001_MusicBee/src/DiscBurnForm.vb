' Runs the disc-burning dialog: dropped tracks become BurnItem rows, background threads size them,
' checked rows are packed into discs by capacity, and data-disc destination paths are built from a
' naming template. The option controls copy their values into the shared BurnSettings fields.
' BurnItem's size methods and the worker threads read those fields, so a mode change must update
' them before sizes or discs are recalculated. Burn starts RunBurn as a background task. It
' transcodes when asked, re-packs discs with real sizes and hands each disc to BurnAudioCd or
' BurnDataDisc, with EraseDisc running alongside when the disc must be wiped first. BurnProgress
' relays burner progress to the status label, and BurnFinished or CancelBurn close out the task.
Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Threading
Imports MusicBeeBurner

Friend NotInheritable Class DiscBurnForm

    ''' <summary>
    ''' Host dialog that owns this form. During a burn it is locked, and it is hidden when the
    ''' minimise option is checked. It is shown again when a further disc is needed or the burn
    ''' fails.
    ''' </summary>
    Private ReadOnly _hostDialog As ProgressDialog2
    ''' <summary>
    ''' Row model for the grid: item index equals grid row index. CalculateDiscs locks this list
    ''' while it rewrites totals and disc numbers.
    ''' </summary>
    Private ReadOnly _items As New List(Of BurnItem)()
    ''' <summary>
    ''' Id returned by BackgroundRunner.StartTask; CancelBurn and StopWorkers use it to cancel or
    ''' end the burn task.
    ''' </summary>
    Private _taskId As Integer = 0
    ''' <summary>
    ''' Parsed template nodes and the PathPattern built from them by ParseTemplate; UpdatePaths
    ''' reads the pattern's nodes and builds every template path with it.
    ''' </summary>
    Private _templateNodes As TagValue()
    Private _pathPattern As PathPattern
    ''' <summary>
    ''' Set by UpdatePaths when any checked row has an over-long name segment or a duplicate
    ''' destination; it decides whether the path warning label is shown.
    ''' </summary>
    Private _hasPathErrors As Boolean = False
    ''' <summary>
    ''' Background thread running MeasureTracks; InsertTracks aborts it and starts a new one on each
    ''' insert.
    ''' </summary>
    Private _measureThread As Thread = Nothing
    Private _artworkThread As Thread = Nothing
    ''' <summary>
    ''' When true, CalculateDiscs and RunBurn never start a new disc, whatever the capacity.
    ''' </summary>
    Private _overburn As Boolean = False
    ''' <summary>
    ''' Totals over checked rows only, rewritten by CalculateDiscs and displayed by ShowTotals.
    ''' </summary>
    Private _totalBytes As Long = 0L
    Private _totalDuration As Duration = Duration.Zero()
    Private _discCount As Integer = 0
    Private _recorder As DiscBurner.DiscRecorder = Nothing
    ''' <summary>
    ''' Latest media snapshot for the selected recorder. It is replaced by GetCurrentMedia calls
    ''' from the UI thread, device events, the burn task and EraseDisc.
    ''' </summary>
    Private _media As DiscBurner.DiscMediaInfo = Nothing
    Private _pathThread As Thread = Nothing
    ''' <summary>
    ''' Exception caught by RunBurn, shown by BurnFinished in its error message.
    ''' </summary>
    Private _burnError As Exception
    ''' <summary>
    ''' One-based number of the disc being written; RunBurn increments it per disc and BurnProgress
    ''' shows it when more than one disc is planned.
    ''' </summary>
    Private _currentDisc As Integer
    ''' <summary>
    ''' Audio CD capacity in bytes, set by CapacityChanged from the capacity combo.
    ''' </summary>
    Private _cdCapacity As Long
    ''' <summary>
    ''' Set by CancelBurn or when the user declines to insert the next disc; it stops progress
    ''' reporting and prevents source files being recycled.
    ''' </summary>
    Private _cancelled As Boolean = False
    Private ReadOnly _checkColumn As New GridControlBase.ListColumn()
    Private ReadOnly _discColumn As New GridControlBase.ListColumn()
    Private ReadOnly _pathColumn As New GridControlBase.ListColumn()
    Private ReadOnly _artistColumn As New GridControlBase.ListColumn()
    Private ReadOnly _sizeColumn As New GridControlBase.ListColumn()
    Private ReadOnly _timeColumn As New GridControlBase.ListColumn()
    ''' <summary>
    ''' Status text handed from the burn thread to UpdateStatusLabel, which runs on the UI thread.
    ''' </summary>
    Private _statusText As String
    ''' <summary>
    ''' Erase handshake: EraseDisc stores any error here and then signals the event, and the burn
    ''' methods wait on the event and rethrow the stored error.
    ''' </summary>
    Private _eraseDone As ManualResetEvent
    Private _eraseError As Exception
    ''' <summary>
    ''' Shared flag, true from the start of RunBurn until it ends. It makes OnDeviceChanged ignore
    ''' device events and switches ConfirmDiscReady to next-disc wording and the erase confirmation.
    ''' </summary>
    Public Shared _burnInProgress As Boolean = False

    ''' <summary>
    ''' Builds the grid columns, themes and positions controls, then wires handlers before restoring
    ''' saved settings. Restoring a value therefore fires its handler, which brings BurnSettings,
    ''' sizes and labels into step.
    ''' </summary>
    Public Sub New(host As ProgressDialog2)
        Me._hostDialog = host
        Me.InitializeComponent()
        Me._checkColumn.HeaderText = ""
        Me._checkColumn.SetWidth(CheckBoxControl2.TextInset)
        Me._discColumn.Name = "indexColumn"
        Me._discColumn.HeaderText = "disc"
        Me._discColumn.TextAlign = HorizontalAlignment.Center
        Me._discColumn.Width = 40
        Me._pathColumn.Name = "pathColumn"
        Me._pathColumn.HeaderText = "path"
        Me._pathColumn.Width = 270
        Me._artistColumn.Name = "artistColumn"
        Me._artistColumn.HeaderText = "artist - title"
        Me._artistColumn.Width = 217
        Me._sizeColumn.Name = "sizeColumn"
        Me._sizeColumn.HeaderText = "size"
        Me._sizeColumn.Width = 63
        Me._timeColumn.Name = "durationColumn"
        Me._timeColumn.HeaderText = "time"
        Me._timeColumn.Width = 63
        ' Column order fixes the indexes used by GetCellText and PaintCell: 0 checkbox, 1 disc, 2
        ' path, 3 artist-title, 4 size, 5 time.
        Me._trackList.Columns = New GridControlBase.ListColumn() {Me._checkColumn, Me._discColumn, Me._pathColumn, Me._artistColumn, Me._sizeColumn, Me._timeColumn}
        Localiser.ApplyTranslations("Burn", Me.Controls)
        Me._discCountLabel._themeSet.TextScheme = BarImageRenderer.SkinColors.DialogTheme.LabelScheme
        Me._dropHintLabel._themeSet = BarImageRenderer.SkinColors.HeaderTheme
        Me._statusLabel._themeSet.TextScheme = BarImageRenderer.SkinColors.DialogTheme.LabelScheme
        Me._durationLabel._themeSet.TextScheme = BarImageRenderer.SkinColors.DialogTheme.LabelScheme
        Me._totalSizeLabel._themeSet.TextScheme = BarImageRenderer.SkinColors.DialogTheme.LabelScheme
        Me._pathWarningLabel._themeSet.TextScheme = BarImageRenderer.SkinColors.DialogTheme.LabelScheme
        Me._mp3NoteLabel._themeSet.TextScheme = BarImageRenderer.SkinColors.DialogTheme.LabelScheme
        ' The grid holds no row data of its own; it pulls cell text and checkbox state from _items
        ' through these three callbacks.
        Me._trackList.SetCallbacks(New RangeLabelHandler(AddressOf Me.GetCellText), New IndexPredicate(AddressOf Me.IsRowCheckable), New IndexedBoolHandler(AddressOf Me.SetRowChecked))
        Me._templateBox.CommandType = CommandKind.PathTemplate
        Me.ResizeAndTheme()
        ' The three caption labels share the widest caption's width and end 10 pixels left of the
        ' size value label, so their right edges line up.
        Dim captionWidth As Integer = FormBase.GetMaxWidth(New TooltipControl() {Me._sizeCaption, Me._discsCaption, Me._durationCaption})
        Me._sizeCaption.LeftEdge = Me._totalSizeLabel.LeftEdge - captionWidth - 10
        Me._discsCaption.LeftEdge = Me._sizeCaption.LeftEdge
        Me._durationCaption.LeftEdge = Me._sizeCaption.LeftEdge
        FormBase.AlignLeft(New TooltipControl() {Me._audioCdRadio}, New TooltipControl() {Me._capacityComboBox})
        Me._capacityComboBox.AddItems(New String() {"650MB", "700MB", "750MB"})
        Me._capacityComboBox.AddSelectedIndexChanged(New EventHandler(AddressOf Me.CapacityChanged))
        ' The saved capacity is stored as combo index minus one (see BurnClicked), so adding one
        ' restores the index. For example, saved 0 selects index 1, "700MB". CapacityChanged is
        ' attached just above, so this also sets _cdCapacity.
        Me._capacityComboBox.SelectedIndex = Global.BurnSettings.BurnAudioCdCapacity + 1
        ' Index 0 is the 2-second gap and index 1 is no gap; BurnClicked turns index 0 into write
        ' mode 2 and index 1 into 0.
        Me._gapComboBox.AddItems(New String() {Localiser.GetText("Burn.msg.2sec", "2 seconds"), Localiser.GetText("Tag.msg.None", "None")})
        FormBase.AlignLeft(New TooltipControl() {Me._templateLabel}, New TooltipControl() {Me._templateBox})
        Me._mp3NoteLabel.LeftEdge = Me._templateBox.LeftEdge
        Me._moveUpButton.ToolTipText = Localiser.GetText("aNum.msg.Rf-safftlb", "Re-order files - select a file from the list below and click up or down to move it")
        Me._moveDownButton.ToolTipText = Me._moveUpButton.ToolTipText
        Me._checkColumn.SetWidth(CheckBoxControl2.TextInset)
        Me._trackList.InitialiseLayout()
        Me._trackList.SetRowHeight(16, Me._ejectCheckBox)
        Me._trackList.AllowReorder = True
        Me._pathWarningLabel.Font = Fonts.BoldFont
        Me._pathWarningLabel.LeftEdge = (Me.Width - Me._pathWarningLabel.ItemWidth) \ 2
        Me._statusLabel.LeftEdge = Me._minimiseCheckBox.RightEdge + 10
        Me._statusLabel.ItemWidth = Me._burnButton.LeftEdge - Me._statusLabel.LeftEdge - 20
        Me._statusLabel._themeSet.TextScheme = BarImageRenderer.SkinColors.DialogTheme.StatusTheme.InfoScheme
        Me._statusLabel._themeSet.TextScheme.BackColor = BarImageRenderer.SkinColors.PanelTheme.TextScheme.BackColor
        Me._statusLabel.Font = Fonts.BoldFont
        Me._overburnCheckBox.LeftEdge = Me._dataOptionsPanel.ItemWidth - Me._overburnCheckBox.ItemWidth
        Me._burnButton.ApplyButtonLayout(ArrangeMode.Accept)
        Me._cancelButton.ApplyButtonType(ArrangeMode.Cancel)
        Me.ActiveControl = Me._audioCdRadio
        host.AcceptButton = Me._burnButton
        host.CancelButton = Me._cancelButton
        Me._burnerComboBox.AddSelectedIndexChanged(New EventHandler(AddressOf Me.BurnerChanged))
        ' Selecting the first recorder below fires BurnerChanged, which sets _recorder and _media
        ' and fills the speed list.
        For Each recorder As DiscBurner.DiscRecorder In DiscBurner.GetDiscRecorders()
            Me._burnerComboBox.AddItem(recorder)
        Next
        ' With no recorders nothing is selected and _media stays Nothing; ValidateBurnerPresent
        ' then closes the dialog.
        If Me._burnerComboBox.ItemCount() > 0 Then
            Me._burnerComboBox.SelectedIndex = 0
            Me._burnerComboBox.MaxDropDownItems = Me._burnerComboBox.ItemCount()
        End If
        Me._audioCdRadio.AddSelectedChanged(New EventHandler(AddressOf Me.DiscTypeChanged))
        Me._dataDiscRadio.AddSelectedChanged(New EventHandler(AddressOf Me.DiscTypeChanged))
        Me._levelVolumeCheckBox.AddCheckedChanged(New EventHandler(AddressOf Me.LevelVolumeChanged))
        Me._mp3CheckBox.AddCheckedChanged(New EventHandler(AddressOf Me.Mp3Changed))
        Me._playlistFoldersCheckBox.AddCheckedChanged(New EventHandler(AddressOf Me.PlaylistFoldersChanged))
        Me._artworkCheckBox.AddCheckedChanged(New EventHandler(AddressOf Me.ArtworkChanged))
        AddHandler Me._moveUpButton.Click, AddressOf Me.MoveUpClicked
        AddHandler Me._moveDownButton.Click, AddressOf Me.MoveDownClicked
        Me._trackList.AddCellPaint(New GridControlBase.CellPaintHandler(AddressOf Me.PaintCell))
        Me._trackList.AddSelectionChanged(New GridControlBase.DeviceListCallback(AddressOf Me.SelectionChanged))
        Me._trackList.AddItemCheck(New ItemCheckEventHandler(AddressOf Me.ItemChecked))
        Me._trackList.AddCellEditStarting(New ModelChangedHandler(AddressOf Me.CellEditStarting))
        Me._trackList.AddCellEditEnded(New ModelChangedHandler(AddressOf Me.CellEditEnded))
        Me._trackList.AddItemDrag(New GridControlBase.RowDragHandler(AddressOf Me.ItemDrag))
        Me._trackList.AddQueryDrop(New GridControlBase.DropQueryHandler(AddressOf Me.QueryDrop))
        Me._trackList.AddDragLeave(New DragEventHandler(AddressOf Me.TrackListDragLeave))
        Me._trackList.AddDragOver(New DragEventHandler(AddressOf Me.TrackListDragOver))
        Me._trackList.AddDragDrop(New DragEventHandler(AddressOf Me.TrackListDragDrop))
        AddHandler Me._cancelButton.Click, AddressOf Me.CancelClicked
        AddHandler Me._burnButton.Click, AddressOf Me.BurnClicked
        ' Device events call OnDeviceChanged, which routes its UI work through Program.InvokeOnUi.
        DeviceRegistry.AddDeviceEventHandler(New DeviceRegistry.DeviceEventHandler(AddressOf Me.OnDeviceChanged))
        ' Radios are set after their handlers are attached, so DiscTypeChanged copies the restored
        ' mode into BurnSettings._audioCdMode.
        Me._audioCdRadio.Selected = Not Global.BurnSettings.BurnDataDisc
        Me._gapComboBox.SelectedIndex = If(Global.BurnSettings.BurnNoGap, 1, 0)
        Me._levelVolumeCheckBox.Checked = Global.BurnSettings.BurnLevelVolume
        Me._trackGainRadio.Selected = Global.BurnSettings.BurnLevelMode = SourceKind.Track
        Me._albumGainRadio.Selected = Global.BurnSettings.BurnLevelMode = SourceKind.Album
        Me._dataDiscRadio.Selected = Global.BurnSettings.BurnDataDisc
        Me._mp3CheckBox.Checked = Global.BurnSettings.BurnMp3Cd
        ' The saved template text is set before the TextChanged handler is attached on the next
        ' line, so loading it starts no path update.
        Me._templateBox.Text = Global.BurnSettings.FilenameTemplate.ToString()
        Me._templateBox.AddTextChanged(New TextBoxControl.CellEditHandler(AddressOf Me.TemplateChanged))
        Me._playlistFoldersCheckBox.Checked = Global.BurnSettings.BurnPlaylistSubFolders
        Me._artworkCheckBox.Checked = Global.BurnSettings.BurnSaveArtwork
        ' The three after-burn checkboxes are laid out in a row after the label, each 10 pixels
        ' right of the previous one.
        Me._ejectCheckBox.LeftEdge = Me._afterBurnLabel.RightEdge + 10
        Me._playSoundCheckBox.LeftEdge = Me._ejectCheckBox.RightEdge + 10
        Me._removeFilesCheckBox.LeftEdge = Me._playSoundCheckBox.RightEdge + 10
        Me._ejectCheckBox.Checked = Global.BurnSettings.BurnEjectDisc
        Me._playSoundCheckBox.Checked = Global.BurnSettings.BurnPlaySound
        Me._overburnCheckBox.AddCheckedChanged(New EventHandler(AddressOf Me.OverburnChanged))
        Me._minimiseCheckBox.Checked = Settings.AutoMinimiseForm
    End Sub

    ''' <summary>
    ''' Aborts whichever of the artwork, measure and path threads are still alive. If a burn is
    ''' flagged, it also clears the flag, resets taskbar progress and ends the background task.
    ''' </summary>
    Private Sub StopWorkers()
        If Me._artworkThread IsNot Nothing AndAlso Me._artworkThread.IsAlive Then
            Me._artworkThread.Abort()
            Me._artworkThread = Nothing
        End If
        If Me._measureThread IsNot Nothing AndAlso Me._measureThread.IsAlive Then
            Me._measureThread.Abort()
            Me._measureThread = Nothing
        End If
        If Me._pathThread IsNot Nothing AndAlso Me._pathThread.IsAlive Then
            Me._pathThread.Abort()
            Me._pathThread = Nothing
        End If
        If _burnInProgress Then
            _burnInProgress = False
            TaskbarIntegration.ScheduleProgressReset(False, False)
            BackgroundRunner.EndTask(Me._taskId)
        End If
    End Sub

    ''' <summary>
    ''' Closes the dialog with Cancel after telling the user when the recorder combo is empty.
    ''' </summary>
    Public Sub ValidateBurnerPresent()
        If Me._burnerComboBox.ItemCount() = 0 Then
            MessageDialog.ShowInformation(Localiser.GetText("Burn.msg.Ndbdet", "No disc burners detected"))
            Me.RaiseDialogResult(DialogResult.Cancel)
        End If
    End Sub

    ''' <summary>
    ''' Wraps each track as a checked BurnItem tied to the dropped playlist (Nothing when none),
    ''' inserts the batch at insertIndex and grows the grid by the same count. It then measures only
    ''' the new rows, unless an earlier measure had to be aborted.
    ''' </summary>
    Private Sub InsertTracks(insertIndex As Integer, tracks As List(Of MediaFile), playlist As PlaylistFile)
        Dim newItems As New List(Of BurnItem)()
        For index As Integer = 0 To tracks.Count - 1
            newItems.Add(New BurnItem(tracks(index), playlist))
        Next
        Me._items.InsertRange(insertIndex, newItems)
        Me._burnButton.EnabledFlag = True
        Me._trackList.AddRowCount(tracks.Count)
        If Me._measureThread IsNot Nothing AndAlso Me._measureThread.IsAlive Then
            Me._measureThread.Abort()
            ' The aborted measure may not have finished its own items, so the whole list is measured.
            newItems = New List(Of BurnItem)(Me._items)
        End If
        ' Parsed before measuring because MeasureTracks calls UpdatePaths in data mode, and that
        ' reads _pathPattern.
        Me.ParseTemplate()
        Me._measureThread = New Thread(New ParameterizedThreadStart(AddressOf Me.MeasureTracks)) With {.IsBackground = True}
        Me._measureThread.Start(newItems)
    End Sub

    ''' <summary>
    ''' In data mode sizes come from file sizes, so discs and paths are computed first and the list
    ''' refreshes early. In audio mode disc packing needs each row's _trackBytes, so it runs after
    ''' the loop. Any exception, including a thread abort, ends the measure silently.
    ''' </summary>
    Private Sub MeasureTracks(state As Object)
        Dim newItems As List(Of BurnItem) = CType(state, List(Of BurnItem))
        Try
            If Not BurnSettings._audioCdMode Then
                Me.CalculateDiscs()
                ' Called with False so UpdatePaths does not refresh the UI itself; RefreshList on
                ' the next line does that.
                Me.UpdatePaths(False)
                Program.InvokeOnUi(New MethodInvoker(AddressOf Me.RefreshList))
            End If
            For index As Integer = 0 To newItems.Count - 1
                Dim track As MediaFile = newItems(index)._sourceTrack
                ' Audio size is 176,400 bytes per second of duration. For example, 180,000 ms
                ' gives 176,400 × 180,000 \ 1000 = 31,752,000 bytes. Past about 12,173 seconds the
                ' product exceeds Integer range, CInt throws, and the Catch ends the loop.
                newItems(index)._trackBytes = CInt(176400L * track.GetDurationValue().Milliseconds \ 1000L)
                ' Artwork is measured here only while the artwork option is on; otherwise
                ' _artworkBytes stays 0 so LoadArtworkSizes can fill it later.
                If BurnSettings._includeArtwork Then
                    newItems(index)._artworkBytes = Me.GetArtworkSize(track)
                End If
            Next
            If BurnSettings._audioCdMode Then
                Me.CalculateDiscs()
                Program.InvokeOnUi(New MethodInvoker(AddressOf Me.RefreshList))
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the byte length of the track's first artwork. It returns -1 when there is none or
    ''' reading fails, so callers can tell "measured, no artwork" apart from 0, "not yet measured".
    ''' </summary>
    Private Function GetArtworkSize(track As MediaFile) As Integer
        If track.Artwork.ItemCount() > 0 Then
            Try
                Dim artwork As ByteBuffer = track.GetFirstArtworkInfo()
                If artwork.HasData() Then
                    Return artwork.Length
                End If
            Catch ex As Exception
            End Try
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Runs on _artworkThread. It fills only rows still at 0, walking from the end, then
    ''' recalculates discs and shows totals on the UI thread.
    ''' </summary>
    Private Sub LoadArtworkSizes()
        Try
            For index As Integer = Me._items.Count - 1 To 0 Step -1
                If Me._items(index)._artworkBytes = 0 Then
                    Me._items(index)._artworkBytes = Me.GetArtworkSize(Me._items(index)._sourceTrack)
                End If
            Next
            Me.CalculateDiscs()
            Program.InvokeOnUi(New MethodInvoker(AddressOf Me.ArtworkSizesLoaded))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ArtworkSizesLoaded()
        Me.ShowTotals()
    End Sub

    ''' <summary>
    ''' Greedy packing in list order. For example, with capacity 700 and checked rows of 300, 300
    ''' and 200 bytes, the third row brings the running total to 800, so it starts disc 2 with 200
    ''' bytes. Unchecked rows keep their previous disc and track numbers.
    ''' </summary>
    Private Sub CalculateDiscs()
        Dim item As BurnItem
        Dim itemBytes As Long, discBytes As Long
        Dim discNumber As Byte
        Dim trackNumber As Short
        Dim index As Integer
        Dim artworkFolders As HashSet(Of FolderPath) = Nothing
        If Not BurnSettings._audioCdMode AndAlso BurnSettings._includeArtwork Then
            artworkFolders = New HashSet(Of FolderPath)(PathComparer.Default)
        End If
        ' The lock stops two CalculateDiscs calls on different threads from interleaving their
        ' writes to the totals and row numbers.
        SyncLock Me._items
        Me._totalDuration = Duration.Zero()
        Me._totalBytes = 0L
        ' With no media, capacity is 0, which turns off splitting so every row lands on disc 1.
        ' Data discs use the media's TotalSpace, and CDs use the capacity chosen in the combo.
        Dim capacity As Long = If(Me._media Is Nothing, 0L, If(Me._media.IsDataDisc, Me._media.TotalSpace, Me._cdCapacity))
        discBytes = 0L
        discNumber = 1
        trackNumber = 0
        For index = 0 To Me._items.Count - 1
            item = Me._items(index)
            If item.IsChecked() Then
                Me._totalDuration.Milliseconds += item._sourceTrack.GetDurationValue().Milliseconds
                itemBytes = item.GetSectorBytes()
                ' Artwork padding is added once per destination folder, to the first checked row
                ' in that folder; it relies on _destinationPath from the last UpdatePaths.
                If Not BurnSettings._audioCdMode AndAlso BurnSettings._includeArtwork AndAlso Not artworkFolders.Contains(item._destinationPath.GetDirectory()) Then
                    itemBytes += item.GetArtworkPadding()
                    artworkFolders.Add(item._destinationPath.GetDirectory())
                End If
                Me._totalBytes += itemBytes
                discBytes += itemBytes
                ' The row that overflows starts the new disc, so discBytes restarts at that row's
                ' size and track numbering restarts at 1.
                If capacity > 0L AndAlso discBytes > capacity AndAlso Not Me._overburn Then
                    discNumber += CByte(1)
                    trackNumber = 0
                    discBytes = itemBytes
                End If
                item._discNumber = discNumber
                trackNumber += CShort(1)
                item._trackNumber = trackNumber
            End If
        Next
        ' The disc count is the number of the last disc; with no checked rows it stays 1.
        Me._discCount = discNumber
        End SyncLock
        ' The overburn checkbox is enabled once packing needs more than one disc; this method
        ' never disables it again.
        If Me._discCount > 1 Then
            Program.InvokeOnUi(New MethodInvoker(Sub() Me._overburnCheckBox.SetEnabled(True)))
        End If
    End Sub

    Private Sub RefreshList()
        Me._trackList.Refresh()
        Me.ShowTotals()
    End Sub

    ''' <summary>
    ''' Ignored while a burn runs, since RunBurn manages _media then. Profile 0 polls up to 40 times
    ''' at 250 ms, about 10 seconds, until the media reports ready; other profiles read the media
    ''' once.
    ''' </summary>
    Private Sub OnDeviceChanged(deviceEvent As LibraryProfilePair)
        If Not _burnInProgress Then
            If deviceEvent.Profile = 0 Then
                For attempt As Integer = 1 To 40
                    Me._media = DiscBurner.GetCurrentMedia(Me._recorder)
                    If Me._media.IsReady Then
                        Exit For
                    End If
                    Thread.Sleep(250)
                Next
            Else
                Me._media = DiscBurner.GetCurrentMedia(Me._recorder)
            End If
            Me.CalculateDiscs()
            Program.InvokeOnUi(New MethodInvoker(AddressOf Me.ShowMediaInfo))
        End If
    End Sub

    ''' <summary>
    ''' Shows the volume label and status, then rebuilds the speed list: index 0 is "Maximum" and
    ''' each media write speed follows in order.
    ''' </summary>
    Private Sub ShowMediaInfo()
        Me._volumeLabelBox.Text = Me._media.VolumeLabel
        Me.ShowMediaStatus()
        Me.ShowTotals()
        Me._trackList.Refresh()
        Me._speedComboBox.BeginUpdate()
        Me._speedComboBox.ClearItems()
        Me._speedComboBox.AddItem(Localiser.GetText("Burn.msg.Max", "Maximum"))
        If Me._media.WriteSpeed IsNot Nothing Then
            For index As Integer = 0 To Me._media.WriteSpeed.Length - 1
                Me._speedComboBox.AddItem(Me._media.WriteSpeed(index))
            Next
        End If
        ' The saved offset counts from the end of the list, so index = 1 + speeds - offset. For
        ' example, with 4 speeds and offset 3, index 2 is selected. An offset of 0 or out of range
        ' falls back to Maximum.
        If Global.BurnSettings.BurnSpeedOffset <= 0 OrElse Me._media.WriteSpeed Is Nothing OrElse Global.BurnSettings.BurnSpeedOffset > Me._media.WriteSpeed.Length Then
            Me._speedComboBox.SelectedIndex = 0
        Else
            Me._speedComboBox.SelectedIndex = 1 + Me._media.WriteSpeed.Length - Global.BurnSettings.BurnSpeedOffset
        End If
        Me._speedComboBox.EndUpdate()
    End Sub

    ''' <summary>
    ''' Shows the first matching message. A blank disc shows nothing, and in data mode any non-blank
    ''' disc gets the erase warning.
    ''' </summary>
    Private Sub ShowMediaStatus()
        If Me._media Is Nothing OrElse Not Me._media.IsReady Then
            Me._statusLabel.Text = Localiser.GetText("Burn.msg.Ndii", "No disc is inserted")
        ElseIf Me._audioCdRadio.Selected AndAlso Me._media.IsDataDisc AndAlso Not Me._media.IsBlank Then
            Me._statusLabel.Text = Localiser.GetText("Burn.msg.NisaCD", "Disc is not a CD")
        ElseIf Not Me._media.IsBlank Then
            Me._statusLabel.Text = Localiser.GetText("Burn.msg.Ninbawbe", "Disc is not blank and will be erased")
        Else
            Me._statusLabel.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' With no bytes counted, the size shows the not-available text and the disc count is blank.
    ''' </summary>
    Private Sub ShowTotals()
        If Me._totalBytes <= 0L Then
            Me._totalSizeLabel.Text = Localiser.NotAvailableText
        Else
            Me._totalSizeLabel.Text = TextUtilities.FormatFileSize(Me._totalBytes)
        End If
        Me._discCountLabel.Text = If(Me._totalBytes <= 0L, "", If(Me._discCount = 1, Localiser.GetText("Burn.msg.1disc", "1 disc"), String.Format(Localiser.GetText("Burn.msg.9discs", "{0} discs"), Me._discCount)))
        ' Below 7,200,000 ms the total shows in minutes, otherwise in hours. For example,
        ' 4,500,000 ms shows "75.0 mins" and 9,000,000 ms shows "2.5 hours".
        If Me._totalDuration.Milliseconds < 7200000L Then
            Me._durationLabel.Text = (Me._totalDuration.Milliseconds / 60000.0).ToString("0.0") & " " & Localiser.GetText("Main.msg.mins", "mins")
        Else
            Me._durationLabel.Text = (Me._totalDuration.Milliseconds / 3600000.0).ToString("0.0") & " " & Localiser.GetText("Main.msg.hours", "hours")
        End If
    End Sub

    ''' <summary>
    ''' Switches to the chosen recorder, reads its media and refreshes the media-dependent controls.
    ''' </summary>
    Private Sub BurnerChanged(sender As Object, e As EventArgs)
        Me._recorder = CType(Me._burnerComboBox.SelectedItem, DiscBurner.DiscRecorder)
        Me._media = DiscBurner.GetCurrentMedia(Me._recorder)
        Me.ShowMediaInfo()
    End Sub

    ''' <summary>
    ''' Both radios share this handler, and a switch fires it for the deselected radio as well; only
    ''' the newly selected one acts. The mode is copied into BurnSettings first because
    ''' GetSectorBytes and the disc packing read it.
    ''' </summary>
    Private Sub DiscTypeChanged(sender As Object, e As EventArgs)
        If CType(sender, CheckBoxControl).Selected Then
            BurnSettings._audioCdMode = Me._audioCdRadio.Selected
            Me.ShowMediaStatus()
            Me.CalculateDiscs()
            Me.ShowTotals()
            If Me._audioCdRadio.Selected Then
                Me._audioOptionsPanel.EnabledFlag = True
                Me._capacityComboBox.EnabledFlag = True
                Me._dataOptionsPanel.EnabledFlag = False
                Me._volumeLabelBox.EnabledFlag = False
                ' Audio mode clears both path flags on every row, so rows count as plain again and
                ' lose their warning colour.
                For index As Integer = Me._items.Count - 1 To 0 Step -1
                    Me._items(index).SetLongPath(False)
                    Me._items(index).SetPathError(False)
                Next
                Me._trackList.Refresh()
            Else
                ' Data mode rebuilds destination paths on a background thread.
                Me.StartPathUpdate()
                Me._audioOptionsPanel.EnabledFlag = False
                Me._capacityComboBox.EnabledFlag = False
                Me._dataOptionsPanel.EnabledFlag = True
                Me._volumeLabelBox.EnabledFlag = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Index 0 sets 650 × 1,048,576 = 681,574,400 bytes; indexes 1 and 2 set the values for 700MB
    ''' and 750MB. Any other index leaves _cdCapacity unchanged.
    ''' </summary>
    Private Sub CapacityChanged(sender As Object, e As EventArgs)
        Select Case Me._capacityComboBox.SelectedIndex
            Case 0
                Me._cdCapacity = 681574400L
            Case 1
                Me._cdCapacity = 734969629L
            Case 2
                Me._cdCapacity = 787317893L
        End Select
    End Sub

    ''' <summary>
    ''' Track and album gain choices are enabled only while volume levelling is checked.
    ''' </summary>
    Private Sub LevelVolumeChanged(sender As Object, e As EventArgs)
        Me._trackGainRadio.EnabledFlag = Me._levelVolumeCheckBox.Checked
        Me._albumGainRadio.EnabledFlag = Me._levelVolumeCheckBox.Checked
    End Sub

    ''' <summary>
    ''' Transcoding changes GetSectorBytes for lossless sources and the extension used in paths, so
    ''' sizes, totals and paths are all redone.
    ''' </summary>
    Private Sub Mp3Changed(sender As Object, e As EventArgs)
        BurnSettings._transcodeToMp3 = Me._mp3CheckBox.Checked
        Me.CalculateDiscs()
        Me.ShowTotals()
        Me.StartPathUpdate()
        Me._mp3NoteLabel.SetEnabled(Me._mp3CheckBox.Checked)
    End Sub

    ''' <summary>
    ''' Playlist sub-folders change the destination paths, so they are rebuilt.
    ''' </summary>
    Private Sub PlaylistFoldersChanged(sender As Object, e As EventArgs)
        BurnSettings._writePlaylists = Me._playlistFoldersCheckBox.Checked
        Me.StartPathUpdate()
    End Sub

    ''' <summary>
    ''' And binds tighter than OrElse, so the quick path runs when artwork is off or a loader thread
    ''' is still alive. Otherwise a loader is started, and it recalculates when done.
    ''' </summary>
    Private Sub ArtworkChanged(sender As Object, e As EventArgs)
        BurnSettings._includeArtwork = Me._artworkCheckBox.Checked
        If Not BurnSettings._includeArtwork OrElse Me._artworkThread IsNot Nothing AndAlso Me._artworkThread.IsAlive Then
            Me.CalculateDiscs()
            Me.ShowTotals()
            Me._trackList.RefreshRows()
            Return
        End If
        Me._artworkThread = New Thread(New ThreadStart(AddressOf Me.LoadArtworkSizes)) With {.IsBackground = True}
        Me._artworkThread.Start()
    End Sub

    ''' <summary>
    ''' Overburn changes packing, so discs and totals are recalculated.
    ''' </summary>
    Private Sub OverburnChanged(sender As Object, e As EventArgs)
        Me._overburn = Me._overburnCheckBox.Checked
        Me.CalculateDiscs()
        Me.ShowTotals()
        Me._trackList.RefreshRows()
    End Sub

    ''' <summary>
    ''' Any template edit rebuilds paths in the background.
    ''' </summary>
    Private Sub TemplateChanged(sender As Object, e As TrackChangedEventArgs)
        Me.StartPathUpdate()
    End Sub

    ''' <summary>
    ''' Hides the warning until the new result is in, aborts a running path thread, re-parses the
    ''' template and starts UpdatePaths with notify set to True.
    ''' </summary>
    Private Sub StartPathUpdate()
        Me._pathWarningLabel.SetEnabled(False)
        If Me._pathThread IsNot Nothing AndAlso Me._pathThread.IsAlive Then
            Me._pathThread.Abort()
        End If
        Me.ParseTemplate()
        Me._pathThread = New Thread(New ParameterizedThreadStart(AddressOf Me.UpdatePaths)) With {.IsBackground = True}
        Me._pathThread.Start(True)
    End Sub

    ''' <summary>
    ''' A leading backslash is dropped because paths are built under the "\" root that UpdatePaths
    ''' passes to BuildFilePath.
    ''' </summary>
    Private Sub ParseTemplate()
        Dim template As String = Me._templateBox.Text.Trim()
        If template.StartsWith("\") Then
            template = template.Substring(1)
        End If
        Me._templateNodes = NamingTemplate.ParseNodes(template)
        Me._pathPattern = New PathPattern(True, "\", True, Me._templateNodes, False)
    End Sub

    ''' <summary>
    ''' Walks the checked rows in list order, assigning each a destination path, then flags
    ''' over-long name segments and duplicate paths. Track numbers come from a per-disc counter, or
    ''' from a per-playlist counter for playlist rows when playlist folders are on. Exceptions,
    ''' including an abort from StartPathUpdate, end the walk silently.
    ''' </summary>
    Private Sub UpdatePaths(state As Object)
        Dim item As BurnItem
        Dim trackCount As Integer, nodeIndex As Integer, segmentIndex As Integer, index As Integer
        Dim playlistName As String
        Dim playlistCount As Integer
        Dim segments As String()
        Dim prefixLength As Integer
        Dim playlistCounts As Dictionary(Of String, Integer) = Nothing
        Dim usedPaths As HashSet(Of FilePath2)
        Dim discNumber As Byte
        Dim dotIndex As Integer
        Dim notify As Boolean = CBool(state)
        Try
            ' prefixLength is the total length of the template's leading literal nodes (Tag 0 with
            ' no Details); playlist folders are inserted at that position.
            prefixLength = 0
            If BurnSettings._writePlaylists Then
                For nodeIndex = 0 To Me._pathPattern.Nodes.Length - 1
                    If Me._pathPattern.Nodes(nodeIndex).Tag <> 0 OrElse Me._pathPattern.Nodes(nodeIndex).Details IsNot Nothing Then
                        Exit For
                    End If
                    prefixLength += Me._pathPattern.Nodes(nodeIndex).Value.Length
                Next
                playlistCounts = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            End If
            Me._hasPathErrors = False
            usedPaths = New HashSet(Of FilePath2)(PathComparer2.Instance)
            discNumber = 1
            trackCount = 0
            ' trackCount restarts whenever the disc number changes, so template track numbers
            ' begin at 1 on each disc; this relies on _discNumber from CalculateDiscs.
            For index = 0 To Me._items.Count - 1
                item = Me._items(index)
                If item.IsChecked() Then
                    If item._discNumber <> discNumber Then
                        trackCount = 0
                        discNumber = item._discNumber
                    End If
                    ' A path the user typed overrides the template but still counts toward
                    ' numbering for non-playlist rows, so later template numbers stay in sequence.
                    If Not item._customPath.IsEmpty() Then
                        item._destinationPath = item._customPath
                        If Not BurnSettings._writePlaylists OrElse item._playlistSource Is Nothing Then
                            trackCount += 1
                        End If
                    ElseIf Not BurnSettings._writePlaylists OrElse item._playlistSource Is Nothing Then
                        trackCount += 1
                        item._destinationPath = Me._pathPattern.BuildFilePath(CType("\", FolderPath), item._sourceTrack, If(BurnSettings._transcodeToMp3, ".mp3", item._sourceTrack.Path.GetExtension()), trackCount)
                    Else
                        ' Each playlist has its own counter: its first row gets number 1 and the
                        ' next gets 2, whatever the disc counter is.
                        playlistName = item._playlistSource.ToString()
                        If Not playlistCounts.TryGetValue(playlistName, playlistCount) Then
                            playlistCount = 0
                            playlistCounts.Add(playlistName, 0)
                        Else
                            playlistCount += 1
                            playlistCounts(playlistName) = playlistCount
                        End If
                        ' Inserts "\Playlists\" plus the playlist name into the raw path at
                        ' prefixLength, so playlist rows are grouped into a folder per playlist
                        ' placed after the template's fixed leading text.
                        item._destinationPath = CType(Me._pathPattern.BuildFilePath(CType("\", FolderPath), item._sourceTrack, If(BurnSettings._transcodeToMp3, ".mp3", item._sourceTrack.Path.GetExtension()), playlistCount + 1).GetRaw().Insert(prefixLength, "\Playlists\" & playlistName), FilePath2)
                    End If
                    item.SetLongPath(False)
                    ' Segments are checked only when the whole raw path exceeds 64 characters.
                    If item._destinationPath.GetRaw().Length > 64 Then
                        segments = item._destinationPath.GetRaw().Split(New Char() {"\"c})
                        For segmentIndex = 0 To segments.Length - 1
                            If segments(segmentIndex).Length > 64 Then
                                ' A folder segment over 64 characters flags the row. The last
                                ' segment passes only when its final dot is before position 64.
                                ' For example, a 70-character name plus ".mp3" has its dot at 70
                                ' and is flagged.
                                If segmentIndex < segments.Length - 1 Then
                                    item.SetLongPath(True)
                                    Me._hasPathErrors = True
                                    Exit For
                                End If
                                dotIndex = segments(segmentIndex).LastIndexOf("."c)
                                If dotIndex <> -1 AndAlso dotIndex < 64 Then
                                    Exit For
                                End If
                                item.SetLongPath(True)
                                Me._hasPathErrors = True
                                Exit For
                            End If
                        Next
                    End If
                    ' Duplicates are found with PathComparer2: the first row with a path stays
                    ' clean and later rows with the same path are flagged.
                    If Not usedPaths.Contains(item._destinationPath) Then
                        item.SetPathError(False)
                        usedPaths.Add(item._destinationPath)
                    Else
                        item.SetPathError(True)
                        Me._hasPathErrors = True
                    End If
                End If
            Next
            ' Called with False from MeasureTracks, which refreshes the list itself.
            If notify Then
                Program.InvokeOnUi(New MethodInvoker(Sub()
                                                         Me._trackList.RefreshRows()
                                                         Me._pathWarningLabel.SetEnabled(Me._hasPathErrors)
                                                     End Sub))
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Supplies grid cell text from the row model; rows past _items and unknown columns return "".
    ''' </summary>
    Private Function GetCellText(rowIndex As Integer, columnIndex As Integer) As String
        If rowIndex < Me._items.Count Then
            Dim item As BurnItem = Me._items(rowIndex)
            Select Case columnIndex
                Case 1
                    ' The disc column shows "-" for unchecked or flagged rows, and blank while the
                    ' disc number is still 0.
                    Return If(Not item.IsChecked() OrElse Not item.IsPlainTrack(), "-", If(item._discNumber = 0, "", item._discNumber.ToString()))
                Case 2
                    ' Audio mode shows a two-digit track name, for example "Track07.cda"; data
                    ' mode shows the destination path.
                    Return If(Not item.IsChecked(), "-", If(Me._audioCdRadio.Selected, "Track" & item._trackNumber.ToString("00") & ".cda", item._destinationPath.ToString()))
                Case 3
                    Return item._sourceTrack.GetTagValue(MusicBee.Media.TagCode.ArtistAndTitle)
                Case 4
                    ' The size column is blank until a positive sector size is known.
                    Return If(item.GetSectorBytes() <= 0L, "", TextUtilities.FormatFileSize(item.GetSectorBytes()))
                Case 5
                    Return item._sourceTrack.GetTagValue(MusicBee.Media.TagCode.FileDuration)
            End Select
        End If
        Return ""
    End Function

    ''' <summary>
    ''' True only for rows that are checked and carry no path flags.
    ''' </summary>
    Private Function IsRowCheckable(rowIndex As Integer) As Boolean
        Return rowIndex < Me._items.Count AndAlso Me._items(rowIndex).IsPlainTrack() AndAlso Me._items(rowIndex).IsChecked()
    End Function

    Private Sub SetRowChecked(rowIndex As Integer, value As Boolean)
        If rowIndex < Me._items.Count Then
            Me._items(rowIndex).SetChecked(value)
        End If
    End Sub

    ''' <summary>
    ''' Draws the checkbox in column 0 and the text of columns 1 to 5. The path column uses the
    ''' warning scheme for checked rows carrying a path flag.
    ''' </summary>
    Private Sub PaintCell(sender As Object, e As ArtworkPaintEventArgs)
        Dim row As GridControlBase.GridRow = Me._trackList.GetRow(e.RowIndex)
        Me._trackList.DrawCheckBox(e.Graphics, row.GetCell(0).GetBounds(), e.RowIndex)
        For column As Integer = 1 To 5
            Dim scheme As ColorScheme = e.Scheme
            If column = 2 AndAlso Not Me._items(e.RowIndex).IsPlainTrack() AndAlso Me._items(e.RowIndex).IsChecked() Then
                scheme = BarImageRenderer.SkinColors.DialogTheme.StatusTheme.WarningScheme
            End If
            scheme.DrawAlignedText(e.Graphics, row.GetCell(column).GetText(), Fonts.BaseFont, row.GetCell(column).GetBounds(), ContentAlignment.MiddleLeft, TextFlags.SingleLine, TextTrimming.EllipsisCharacter, 1.0)
        Next
    End Sub

    Private Sub SelectionChanged(sender As Object, e As EventArgs)
        Me.UpdateMoveButtons()
    End Sub

    ''' <summary>
    ''' Move buttons need exactly one selected row: up is disabled on the first row, down on the
    ''' last, and both when several rows or none are selected.
    ''' </summary>
    Private Sub UpdateMoveButtons()
        If Me._trackList.GetSelection().ItemCount() > 1 OrElse Me._trackList.SelectedIndex < 0 Then
            Me._moveUpButton.Enabled = False
            Me._moveDownButton.Enabled = False
        ElseIf Me._trackList.SelectedIndex = 0 Then
            Me._moveUpButton.Enabled = False
            Me._moveDownButton.Enabled = Me._trackList.RowCount() > 1
        ElseIf Me._trackList.SelectedIndex = Me._trackList.RowCount() - 1 Then
            Me._moveUpButton.Enabled = True
            Me._moveDownButton.Enabled = False
        Else
            Me._moveUpButton.Enabled = True
            Me._moveDownButton.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Only the path column is editable, and only in data mode; setting _isHandled cancels the edit
    ''' otherwise. The original text is kept in the editor's Tag.
    ''' </summary>
    Private Sub CellEditStarting(sender As Object, e As SelectionEventArgs)
        If Me._audioCdRadio.Selected OrElse e._targetIndex <> 2 Then
            e._isHandled = True
            Return
        End If
        Dim editor As TextBoxControl = CType(e._sourceControl, TextBoxControl)
        editor.InputMode = InputKind.FilePath
        editor.Tag = e._cell.GetText()
        ' The handler is added at each edit start and removed at each edit end, so one edit never
        ' runs the check twice.
        AddHandler editor.Validating, AddressOf Me.ValidatePathEdit
    End Sub

    Private Sub CellEditEnded(sender As Object, e As SelectionEventArgs)
        ' The typed path becomes the row's custom path only when the edit was not handled and was
        ' committed, and paths are then rebuilt.
        If Not e._isHandled AndAlso e._isChecked Then
            Dim newPath As New FilePath2(e._secondaryText)
            Me._items(e._rowIndex)._customPath = newPath
            Me.StartPathUpdate()
        End If
        RemoveHandler CType(e._sourceControl, TextBoxControl).Validating, AddressOf Me.ValidatePathEdit
    End Sub

    ''' <summary>
    ''' Applies the 64-character rule used by UpdatePaths to the typed path. Setting Cancel rejects
    ''' the edit and shows an error.
    ''' </summary>
    Private Sub ValidatePathEdit(sender As Object, e As CancelEventArgs)
        Dim index As Integer
        Dim segments As String()
        Dim editor As TextBoxControl = CType(sender, TextBoxControl)
        editor.TrimText()
        If editor.Text.Length > 64 Then
            segments = editor.Text.Split(New Char() {"\"c})
            Dim dotIndex As Integer
            For index = 0 To segments.Length - 1
                If segments(index).Length > 64 Then
                    If index < segments.Length - 1 Then
                        e.Cancel = True
                        Exit For
                    End If
                    dotIndex = segments(index).LastIndexOf("."c)
                    If dotIndex <> -1 AndAlso dotIndex < 64 Then
                        Exit For
                    End If
                    e.Cancel = True
                    Exit For
                End If
            Next
            If e.Cancel Then
                MessageDialog.ShowError(Localiser.GetText("Burn.msg.Fafnce64", "Folder and file names cannot exceed 64 characters"))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Updates the row's checked state, repacks discs, then refreshes the grid in audio mode or
    ''' rebuilds paths in data mode.
    ''' </summary>
    Private Sub ItemChecked(sender As Object, e As ItemCheckEventArgs)
        Me._items(e.Index).SetChecked(e.NewValue = CheckState.Checked)
        Me.CalculateDiscs()
        Me.ShowTotals()
        If Me._audioCdRadio.Selected Then
            Me._trackList.Refresh()
        Else
            Me.StartPathUpdate()
        End If
    End Sub

    ''' <summary>
    ''' A row drag carries the selected row index as text; DragOver and DragDrop parse it back to
    ''' tell a reorder apart from a file drop.
    ''' </summary>
    Private Sub ItemDrag(sender As Object, e As DragOperationArgs)
        If Me._trackList.SelectedIndex <> -1 Then
            e.Data = New DataObject(DataFormats.Text, Me._trackList.SelectedIndex.ToString())
        End If
    End Sub

    Private Sub QueryDrop(sender As Object, e As ExtendedDragEventArgs2)
        e.DropItem = DropResult.Accept
    End Sub

    Private Sub TrackListDragLeave(sender As Object, e As DragEventArgs)
        Me._dropHintLabel.SetEnabled(False)
    End Sub

    Private Sub TrackListDragOver(sender As Object, e As DragEventArgs)
        Dim sourceIndex As Integer
        ' And binds tighter than OrElse: the drag is accepted for text that parses as a row index,
        ' or for any file drop.
        If e.Data.GetDataPresent(DataFormats.Text) AndAlso Integer.TryParse(e.Data.GetData(DataFormats.Text).ToString(), sourceIndex) OrElse e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim dropInfo As GridRowInfo = Me._trackList.GetDropInfo(e)
            If dropInfo.Zone = GridRowInfo.DropZone.Outside Then
                e.Effect = DragDropEffects.None
            Else
                ' File drops copy and row drags move.
                e.Effect = If(e.Data.GetDataPresent(DataFormats.FileDrop), DragDropEffects.Copy, DragDropEffects.Move)
                If dropInfo.Zone = GridRowInfo.DropZone.Inside Then
                    If dropInfo.RowIndex = -1 Then
                        dropInfo.RowIndex = Me._trackList.RowCount() - 1
                    ElseIf dropInfo.Offset.Y < 7 Then
                        dropInfo.RowIndex -= 1
                    End If
                End If
            End If
        End If
        If e.Effect <> DragDropEffects.None Then
            MyBase.OnDragOver(e)
        End If
    End Sub

    ''' <summary>
    ''' Inserts dropped files after the target row, or moves a dragged row there by adjacent swaps,
    ''' then returns focus to the grid.
    ''' </summary>
    Private Sub TrackListDragDrop(sender As Object, e As DragEventArgs)
        Dim rowIndex As Integer
        Dim droppedPaths As List(Of FilePath2)
        Dim sourceIndex As Integer
        Dim dropInfo As GridRowInfo = Me._trackList.GetDropInfo(e)
        Dim insertIndex As Integer = dropInfo.RowIndex
        ' -1, past the last row, becomes the last row, so the drop appends.
        If insertIndex = -1 Then
            insertIndex = Me._trackList.RowCount() - 1
        End If
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim playlist As PlaylistFile = Nothing
            droppedPaths = DragDropHelper.ReadDroppedPaths(e.Data)
            ' A single dropped playlist file is loaded, and each track read from the drop is tied
            ' to it.
            If droppedPaths.Count = 1 AndAlso DragDropUtil.IsPlaylistFile(droppedPaths) Then
                playlist = AppState.AppHost.LoadPlaylist(droppedPaths(0))
            End If
            Dim handler As New TrackListHandler(Sub(tracks As List(Of MediaFile)) Me.InsertTracks(insertIndex + 1, tracks, playlist))
            DragDropUtil.ReadTracks(e.Data, handler)
        ElseIf e.Data.GetDataPresent(DataFormats.Text) AndAlso Integer.TryParse(e.Data.GetData(DataFormats.Text).ToString(), sourceIndex) Then
            ' Moves by adjacent swaps. For example, from row 1 to row 4 it swaps (1,2), (2,3) and
            ' (3,4). Each swap repacks discs and refreshes rows or paths.
            If sourceIndex < insertIndex Then
                For rowIndex = sourceIndex To insertIndex - 1
                    Me.SwapItems(rowIndex, rowIndex + 1)
                Next
            Else
                For rowIndex = sourceIndex To insertIndex + 1 Step -1
                    Me.SwapItems(rowIndex, rowIndex - 1)
                Next
            End If
            Me._trackList.SelectedIndex = insertIndex
        End If
        Me._trackList.FocusControl()
    End Sub

    ''' <summary>
    ''' UpdateMoveButtons enables this only for a single selected row that is not the first, so
    ''' index - 1 is always valid.
    ''' </summary>
    Private Sub MoveUpClicked(sender As Object, e As EventArgs)
        Dim index As Integer = Me._trackList.SelectedIndex
        Me.SwapItems(index - 1, index)
        Me._trackList.SelectedIndex = index - 1
        Me._trackList.FocusControl()
    End Sub

    ''' <summary>
    ''' Enabled only for a single selected row that is not the last, so index + 1 is valid.
    ''' </summary>
    Private Sub MoveDownClicked(sender As Object, e As EventArgs)
        Dim index As Integer = Me._trackList.SelectedIndex
        Me.SwapItems(index + 1, index)
        Me._trackList.SelectedIndex = index + 1
        Me._trackList.FocusControl()
    End Sub

    ''' <summary>
    ''' Order drives disc packing, numbering and artwork folders, so discs are repacked. Data mode
    ''' also rebuilds paths; audio mode only redraws rows.
    ''' </summary>
    Private Sub SwapItems(first As Integer, second As Integer)
        Dim item As BurnItem = Me._items(first)
        Me._items(first) = Me._items(second)
        Me._items(second) = item
        Me.CalculateDiscs()
        If Me._dataDiscRadio.Selected Then
            Me.StartPathUpdate()
        Else
            Me._trackList.RefreshRows()
        End If
    End Sub

    ''' <summary>
    ''' Runs only when ConfirmDiscReady passes. It saves the options, locks every control except
    ''' Stop, copies run options into BurnSettings and starts RunBurn as a background task.
    ''' </summary>
    Private Sub BurnClicked(sender As Object, e As EventArgs)
        If Me.ConfirmDiscReady() Then
            ' The speed is saved as an offset from the end of the list. For example, with 5 items
            ' and index 2 selected, the offset is 3; 0 means Maximum.
            Global.BurnSettings.BurnSpeedOffset = If(Me._speedComboBox.SelectedIndex <= 0, 0, Me._speedComboBox.ItemCount() - Me._speedComboBox.SelectedIndex)
            Global.BurnSettings.BurnDataDisc = Me._dataDiscRadio.Selected
            ' Capacity is saved as index minus one; the constructor adds one back.
            Global.BurnSettings.BurnAudioCdCapacity = Me._capacityComboBox.SelectedIndex - 1
            Global.BurnSettings.BurnNoGap = Me._gapComboBox.SelectedIndex = 1
            Global.BurnSettings.BurnLevelVolume = Me._levelVolumeCheckBox.Checked
            Global.BurnSettings.BurnLevelMode = If(Me._trackGainRadio.Selected, SourceKind.Track, SourceKind.Album)
            Global.BurnSettings.BurnMp3Cd = Me._mp3CheckBox.Checked
            Dim template As New PathPattern()
            template.Parse(Me._templateBox.Text)
            Global.BurnSettings.FilenameTemplate = template
            Global.BurnSettings.BurnPlaylistSubFolders = Me._playlistFoldersCheckBox.Checked
            Global.BurnSettings.BurnSaveArtwork = Me._artworkCheckBox.Checked
            Global.BurnSettings.BurnEjectDisc = Me._ejectCheckBox.Checked
            Global.BurnSettings.BurnPlaySound = Me._playSoundCheckBox.Checked
            Settings.AutoMinimiseForm = Me._minimiseCheckBox.Checked
            Me._burnerComboBox.EnabledFlag = False
            Me._volumeLabelBox.EnabledFlag = False
            Me._speedComboBox.EnabledFlag = False
            Me._audioCdRadio.EnabledFlag = False
            Me._audioOptionsPanel.EnabledFlag = False
            Me._dataDiscRadio.EnabledFlag = False
            Me._dataOptionsPanel.EnabledFlag = False
            Me._toolStrip.Enabled = False
            Me._ejectCheckBox.EnabledFlag = False
            Me._playSoundCheckBox.EnabledFlag = False
            Me._removeFilesCheckBox.EnabledFlag = False
            Me._minimiseCheckBox.EnabledFlag = False
            Me._statusLabel.ItemWidth = Me._cancelButton.LeftEdge - Me._statusLabel.LeftEdge - 20
            Me._burnButton.SetEnabled(False)
            Me._cancelButton.Text = Localiser.StopText
            Me._statusLabel.Text = ""
            Me._hostDialog.IsLocked = True
            Me.Cursor = Cursors.WaitCursor
            Me._cancelButton.Cursor = Cursors.Default
            Me._currentDisc = 1
            BurnSettings._volumeLabel = Me._volumeLabelBox.Text
            ' A 2-second gap selects write mode 2 and no gap selects 0; BurnProgress and the eject
            ' rule in RunBurn treat mode 0 differently.
            BurnSettings._writeMode = If(Me._gapComboBox.SelectedIndex = 0, 2, 0)
            BurnSettings._useReplayGain = Me._levelVolumeCheckBox.Checked
            ' Holds the track or album levelling choice; BurnAudioCd reads it to pick which
            ' ReplayGain value to apply.
            BurnSettings._gapMode = If(Me._trackGainRadio.Selected, SourceKind.Track, SourceKind.Album)
            If Me._speedComboBox.SelectedIndex <= 0 Then
                BurnSettings._writeSpeed = Nothing
            Else
                BurnSettings._writeSpeed = CType(Me._speedComboBox.SelectedItem, DiscBurner.DiscWriteSpeed)
            End If
            ' The eject checkbox also decides whether each disc is finalised.
            BurnSettings._finaliseDisc = Me._ejectCheckBox.Checked
            If Me._minimiseCheckBox.Checked Then
                Me._hostDialog.Visible = False
                Program.GetActiveForm().Activate()
            End If
            ' RunBurn runs in the background; BurnFinished receives its result and CancelBurn runs
            ' on cancel.
            Me._taskId = BackgroundRunner.StartTask(New FilterHandler(AddressOf Me.RunBurn), Nothing, New BoolChangedHandler(AddressOf Me.BurnFinished), Nothing, New MethodInvoker(AddressOf Me.CancelBurn), False, Me._hostDialog, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Flags the cancel so BurnProgress stops reporting, cancels the task and clears progress and
    ''' status. The progress handler is removed only if the burn is still flagged.
    ''' </summary>
    Private Sub CancelBurn()
        Me._cancelled = True
        BackgroundRunner.CancelTask(Me._taskId)
        StatusReporter.SetProgressVisible(False)
        TaskbarIntegration.ScheduleProgressReset(False, False)
        BackgroundRunner.SetStatusText("")
        If _burnInProgress Then
            RemoveHandler DiscBurner.Progress, AddressOf Me.BurnProgress
        End If
    End Sub

    ''' <summary>
    ''' Loops until the media is ready, suits the chosen disc type and is writeable. Each OK
    ''' re-reads the media, and an unready disc is polled for up to 10 seconds. Cancel at any prompt
    ''' returns False.
    ''' </summary>
    Private Function ConfirmDiscReady() As Boolean
        Do
            If Not Me._media.IsReady Then
                If MessageDialog.ShowMessageBox(Localiser.GetText("Burn.msg.DiscBurn", "Disc Burner"), MessageBoxIcon.Asterisk, If(_burnInProgress, Localiser.GetText("Burn.msg.ItndacOK", "Insert the next disc and click OK to proceed"), Localiser.GetText("Burn.msg.IadatcOK", "Insert a disc and then click OK to proceed")), MessageBoxButtons.OKCancel, DialogResult.Yes) <> DialogResult.Yes Then
                    Return False
                End If
                Me.Update()
                For attempt As Integer = 1 To 40
                    Me._media = DiscBurner.GetCurrentMedia(Me._recorder)
                    If Me._media.IsReady Then
                        Exit For
                    End If
                    Thread.Sleep(250)
                Next
            ElseIf Me._audioCdRadio.Selected AndAlso Me._media.IsDataDisc Then
                If MessageDialog.ShowMessageBox(Localiser.GetText("Burn.msg.DiscBurn", "Disc Burner"), MessageBoxIcon.Exclamation, Localiser.GetText("Burn.msg.TidisaCD", "The inserted disc is not a CD and cannot be burnt as an Audio CD - insert another disc and then click OK to proceed"), MessageBoxButtons.OKCancel, DialogResult.Yes) <> DialogResult.Yes Then
                    Return False
                End If
                Me._media = DiscBurner.GetCurrentMedia(Me._recorder)
            ElseIf Not Me._media.IsWriteable Then
                If MessageDialog.ShowMessageBox(Localiser.GetText("Burn.msg.DiscBurn", "Disc Burner"), MessageBoxIcon.Exclamation, Localiser.GetText("Burn.msg.Tidinwr", "The inserted disc is not writeable - insert another disc and then click OK to proceed"), MessageBoxButtons.OKCancel, DialogResult.Yes) <> DialogResult.Yes Then
                    Return False
                End If
                Me._media = DiscBurner.GetCurrentMedia(Me._recorder)
            Else
                Exit Do
            End If
        Loop
        ' Only during a burn, for a second or later disc, is a non-blank disc confirmed before it
        ' is erased; before the first disc the status label warns instead.
        If _burnInProgress AndAlso Not Me._media.IsBlank AndAlso MessageDialog.ShowMessageBox(Localiser.GetText("Burn.msg.DiscBurn", "Disc Burner"), MessageBoxIcon.Question, Localiser.GetText("Burn.msg.CTidinb", "CONFIRMATION: The inserted disc is not blank - click OK to proceed (it will be erased)"), MessageBoxButtons.OKCancel, DialogResult.No) <> DialogResult.Yes Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Sends text to the background task's status and, through _statusText, to the status label on
    ''' the UI thread; Nothing shows as blank.
    ''' </summary>
    Private Sub SetStatus(text As String)
        BackgroundRunner.SetStatusText(text)
        Me._statusText = text
        Program.InvokeOnUi(New MethodInvoker(AddressOf Me.UpdateStatusLabel))
    End Sub

    Private Sub ReportProgress(text As String)
        BackgroundRunner.SetStatusText(text)
        Me._statusText = text
        Program.InvokeOnUi(New MethodInvoker(AddressOf Me.UpdateStatusLabel))
    End Sub

    ''' <summary>
    ''' Runs on the UI thread from SetStatus and ReportProgress.
    ''' </summary>
    Private Sub UpdateStatusLabel()
        Me._statusLabel.Text = If(Me._statusText, "")
    End Sub

    ''' <summary>
    ''' Transcodes non-MP3 rows when asked, then packs plain rows into discs using real sizes and
    ''' burns each disc as it fills. Between discs it asks for the next one on the UI thread. It
    ''' returns True after the last disc; an abort or error returns False, with the error kept for
    ''' BurnFinished.
    ''' </summary>
    Private Function RunBurn(state As Object) As Boolean
        Dim result As Boolean
        Dim encodedSizes As Long() = Nothing
        BackgroundRunner.SetTaskTitle(Localiser.GetText("Burn.msg.Init", "Burn: Initialising"))
        _burnInProgress = True
        Me._burnError = Nothing
        AddHandler DiscBurner.Progress, AddressOf Me.BurnProgress
        Try
            ' Sets an execution state for the burn's duration; the Finally block sets the other
            ' value.
            FileServices.SetThreadExecutionState(&H80000001UI)
            Dim item As BurnItem
            Dim discItems As List(Of BurnItem)
            Dim itemIndex As Integer
            Dim encodeItem As BurnItem
            Dim folderArtwork As Dictionary(Of FolderPath, FilePath2)
            Dim countIndex As Integer, burnIndex As Integer
            Dim discBytes As Long
            Dim clearIndex As Integer
            Dim itemBytes As Long
            Dim artwork As ByteBuffer
            Dim encodeTotal As Integer, encodeCount As Integer
            Dim artworkFile As FilePath2
            ' Transcoding applies only to data discs; audio CDs always encode to PCM.
            Dim transcode As Boolean = BurnSettings._transcodeToMp3 AndAlso Not BurnSettings._audioCdMode
            Dim track As MediaFile
            Dim folder As FolderPath
            Dim discCapacity As Long
            Dim newFolder As Boolean
            If transcode Then
                Dim selection As New TrackSelection()
                Dim encoder As AlbumTrack = TagReader.GetEncoderSettings(AudioFormat.Mp3).WithPreset(EncodingPreset.Portable)
                encodeTotal = 0
                ' Counts the rows to encode so the status can show "n of m".
                For countIndex = 0 To Me._items.Count - 1
                    If Me._items(countIndex).IsPlainTrack() AndAlso TagReader.GetAudioFormat(Me._items(countIndex)._sourceTrack) <> AudioFormat.Mp3 Then
                        encodeTotal += 1
                    End If
                Next
                encodedSizes = New Long(Me._items.Count - 1) {}
                encodeCount = 0
                For itemIndex = 0 To Me._items.Count - 1
                    encodeItem = Me._items(itemIndex)
                    track = encodeItem._sourceTrack
                    If encodeItem.IsPlainTrack() Then
                        If TagReader.GetAudioFormat(track) = AudioFormat.Mp3 Then
                            ' MP3 sources are burned as they are; an empty encoded path makes
                            ' BurnDataDisc use the source file.
                            encodeItem._encodedFile = FilePath2.Empty
                            encodedSizes(itemIndex) = encodeItem.GetSectorBytes()
                        Else
                            encodeCount += 1
                            Me.SetStatus(String.Format(Localiser.GetText("Burn.msg.Encode", "Burn: MP3 Encoding...  {0} of {1}"), encodeCount, encodeTotal))
                            encodeItem._encodedFile = TagReader.TranscodeFile(selection, track, encoder, 0, False, SourceKind.Track, True, False).Path
                            Dim stamp As FileStamp = FileServices.FileServices.FileService.GetFileStamp(encodeItem._encodedFile)
                            ' Rounds up to a multiple of 2048 and always adds one block. For
                            ' example, 5,000,000 bytes gives (2441 + 1) × 2048 = 5,001,216, and an
                            ' exact 4096 gives 6144.
                            encodedSizes(itemIndex) = (CInt(stamp.Length \ 2048L) + 1) * 2048
                        End If
                    End If
                Next
            Else
                ' Clears encoded paths left from an earlier transcoding run, so the source files
                ' are burned.
                For clearIndex = 0 To Me._items.Count - 1
                    Me._items(clearIndex)._encodedFile = FilePath2.Empty
                Next
            End If
            ' Same capacity rule as CalculateDiscs, but _media is known here because
            ' ConfirmDiscReady passed.
            discCapacity = If(Me._media.IsDataDisc, Me._media.TotalSpace, Me._cdCapacity)
            discBytes = 0L
            discItems = New List(Of BurnItem)()
            folderArtwork = New Dictionary(Of FolderPath, FilePath2)(PathComparer.Default)
            ' Only plain rows, checked with no path flags, are burned.
            For burnIndex = 0 To Me._items.Count - 1
                item = Me._items(burnIndex)
                If item.IsPlainTrack() Then
                    itemBytes = If(transcode, encodedSizes(burnIndex), item.GetSectorBytes())
                    newFolder = False
                    ' The first row in each folder converts its artwork to a JPEG temp file and
                    ' adds the padding. The folder is recorded even without artwork (empty path),
                    ' so later rows in it are skipped.
                    If BurnSettings._includeArtwork AndAlso Not BurnSettings._audioCdMode Then
                        folder = item._destinationPath.GetDirectory()
                        If Not folderArtwork.ContainsKey(folder) Then
                            artworkFile = FilePath2.Empty
                            If item._sourceTrack.Artwork.ItemCount() > 0 Then
                                Try
                                    artwork = item._sourceTrack.GetFirstArtworkInfo()
                                    If artwork.HasData() Then
                                        artworkFile = TempFiles.CreateTempFile(".jpg")
                                        artwork = ImageLoader.ConvertImage(artwork, ImageFormat.Jpeg, System.Drawing.Size.Empty)
                                        ImageLoader.SaveImage(artwork, artworkFile)
                                        item._artworkBytes = artwork.Length
                                        itemBytes += item.GetArtworkPadding()
                                    End If
                                Catch ex As Exception
                                End Try
                            End If
                            newFolder = True
                        End If
                    End If
                    ' When this row would overflow, the collected disc is burned first and this
                    ' row starts the next disc.
                    If discBytes + itemBytes > discCapacity AndAlso Not Me._overburn Then
                        If BurnSettings._audioCdMode Then
                            Me.BurnAudioCd(discItems)
                        Else
                            Me.BurnDataDisc(discItems, folderArtwork)
                        End If
                        ' When not finalising, the disc is ejected, except for an audio CD written
                        ' in mode 0.
                        If Not BurnSettings._finaliseDisc Then
                            If Not BurnSettings._audioCdMode OrElse BurnSettings._writeMode <> 0 Then
                                DiscBurner.Eject(Me._recorder)
                            End If
                        End If
                        ' Marking the media not ready makes ConfirmDiscReady prompt for the next
                        ' disc.
                        Me._media.IsReady = False
                        Me.SetStatus(Nothing)
                        ' A hidden dialog is shown for the prompt and hidden again afterwards;
                        ' declining sets _cancelled and relabels the button Close.
                        Program.InvokeOnUi(New MethodInvoker(Sub()
                                                                 Dim wasHidden As Boolean = Not Me._hostDialog.Visible
                                                                 If wasHidden Then
                                                                     Me._hostDialog.IsLocked = False
                                                                     Me._hostDialog.Visible = True
                                                                 End If
                                                                 Me._cancelled = Not Me.ConfirmDiscReady()
                                                                 If Me._cancelled Then
                                                                     Me._cancelButton.Text = Localiser.CloseText
                                                                     Return
                                                                 End If
                                                                 If wasHidden Then
                                                                     Me._hostDialog.Visible = False
                                                                     Program.GetActiveForm().Activate()
                                                                 End If
                                                             End Sub))
                        ' On decline, encoded temp files from this row onward are deleted, along
                        ' with this row's new artwork; earlier discs' temps were deleted in
                        ' BurnDataDisc.
                        If Me._cancelled Then
                            For clearIndex = burnIndex To Me._items.Count - 1
                                If Me._items(clearIndex).IsPlainTrack() AndAlso Not Me._items(clearIndex)._encodedFile.IsEmpty() Then
                                    FileServices.FileServices.FileService.DeleteFile(Me._items(clearIndex)._encodedFile, True)
                                End If
                            Next
                            If newFolder AndAlso Not artworkFile.IsEmpty() Then
                                FileServices.FileServices.FileService.DeleteFile(artworkFile, True)
                            End If
                            Return False
                        End If
                        Me.SetStatus(Localiser.GetText("Burn.msg.Init", "Burn: Initialising"))
                        discItems.Clear()
                        folderArtwork.Clear()
                        Me._currentDisc += 1
                        discBytes = 0L
                    End If
                    ' The folder's artwork is recorded after any disc split, so it travels with
                    ' the disc this row lands on.
                    If newFolder Then
                        folderArtwork.Add(folder, artworkFile)
                    End If
                    discItems.Add(item)
                    discBytes += itemBytes
                End If
            Next
            ' Burns whatever the loop collected for the last disc.
            If BurnSettings._audioCdMode Then
                Me.BurnAudioCd(discItems)
            Else
                Me.BurnDataDisc(discItems, folderArtwork)
            End If
            Return True
        Catch ex As ThreadAbortException
            ' An abort asks the burner to cancel; result stays False.
            Try
                DiscBurner.CancelBurn()
            Catch cancelEx As Exception
            End Try
        Catch ex As Exception
            Me._burnError = ex
            result = False
        Finally
            ' Runs on every exit: clears the burn flag, detaches progress and restores the
            ' execution state.
            _burnInProgress = False
            RemoveHandler DiscBurner.Progress, AddressOf Me.BurnProgress
            FileServices.SetThreadExecutionState(&H80000000UI)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Writes one data disc from the rows' source or encoded files plus a folder.jpg for each
    ''' folder with artwork. A finalised disc is erased on a parallel thread while the file list is
    ''' built. Temp files for this disc are deleted whether the burn succeeds or fails.
    ''' </summary>
    Private Sub BurnDataDisc(items As List(Of BurnItem), folderArtwork As IEnumerable(Of KeyValuePair(Of FolderPath, FilePath2)))
        Dim eraseThread As Thread = Nothing
        Dim fileList As List(Of KeyValuePair(Of String, String))
        Dim needsErase As Boolean
        Try
            needsErase = Me._media.IsFinalised
            If needsErase Then
                Me.SetStatus(Localiser.GetText("Burn.msg.Erase", "Burn: Erasing Disc"))
                Me._eraseDone = New ManualResetEvent(False)
                eraseThread = New Thread(New ThreadStart(AddressOf Me.EraseDisc)) With {.IsBackground = True}
                eraseThread.Start()
            End If
            fileList = New List(Of KeyValuePair(Of String, String))()
            For Each item As BurnItem In items
                ' Each entry maps a local file to its path on the disc; Substring(1) drops the
                ' leading backslash from the destination.
                fileList.Add(New KeyValuePair(Of String, String)(CStr(If(item._encodedFile.IsEmpty(), item._sourceTrack.Path, item._encodedFile)), item._destinationPath.GetRaw().Substring(1)))
            Next
            For Each entry As KeyValuePair(Of FolderPath, FilePath2) In folderArtwork
                If Not entry.Value.IsEmpty() Then
                    fileList.Add(New KeyValuePair(Of String, String)(CStr(entry.Value), entry.Key.Path.Substring(1) & "folder.jpg"))
                End If
            Next
            ' Burning waits for the erase to finish, and an erase error is rethrown so RunBurn
            ' reports it.
            If needsErase Then
                Me._eraseDone.WaitOne()
                Me._eraseDone.Dispose()
                Me._eraseDone = Nothing
                If Me._eraseError IsNot Nothing Then
                    Throw Me._eraseError
                End If
            End If
            Me.SetStatus(Localiser.GetText("Burn.msg.Prep", "Burn: Preparing Files"))
            DiscBurner.BurnDataDisc(Me._recorder, BurnSettings._volumeLabel, fileList, BurnSettings._writeSpeed, True, BurnSettings._finaliseDisc)
        Finally
            ' An erase thread still alive at this point is aborted.
            If eraseThread IsNot Nothing AndAlso eraseThread.IsAlive Then
                eraseThread.Abort()
            End If
            For Each item As BurnItem In items
                If Not item._encodedFile.IsEmpty() Then
                    FileServices.FileServices.FileService.DeleteFile(item._encodedFile, True)
                End If
            Next
            For Each entry As KeyValuePair(Of FolderPath, FilePath2) In folderArtwork
                FileServices.FileServices.FileService.DeleteFile(entry.Value, True)
            Next
        End Try
    End Sub

    ''' <summary>
    ''' Writes one audio CD: each row is encoded to a temp WAV file with optional gain, padded to
    ''' whole blocks, and the list is burned. A non-blank disc is erased on a parallel thread while
    ''' encoding runs.
    ''' </summary>
    Private Sub BurnAudioCd(items As List(Of BurnItem))
        Dim eraseThread As Thread = Nothing
        Dim gains As ReplayGainList
        Dim wavFile As FilePath2
        Dim gain As Double
        Dim wavFiles As List(Of String) = Nothing
        Dim fileLength As Long
        Dim attempt As Integer, byteIndex As Integer
        Dim needsErase As Boolean
        Dim track As MediaFile
        Dim stamp As FileStamp
        Dim padBytes As Integer
        Try
            needsErase = Not Me._media.IsBlank
            If needsErase Then
                Me.SetStatus(Localiser.GetText("Burn.msg.Erase", "Burn: Erasing Disc"))
                Me._eraseDone = New ManualResetEvent(False)
                eraseThread = New Thread(New ThreadStart(AddressOf Me.EraseDisc)) With {.IsBackground = True}
                eraseThread.Start()
            Else
                Me.SetStatus(Localiser.GetText("Burn.msg.Prep", "Burn: Preparing Files"))
            End If
            wavFiles = New List(Of String)()
            For Each item As BurnItem In items
                track = item._sourceTrack
                wavFile = TempFiles.CreateTempFile(".wav")
                wavFiles.Add(CStr(wavFile))
                gain = 1.0
                ' With levelling on, album gain is used when album mode is chosen and present,
                ' otherwise track gain if present; tracks without gain data keep factor 1.0.
                If BurnSettings._useReplayGain Then
                    gains = track.GetReplayGainSet()
                    If gains.Count = 0 Then
                        gain = 1.0
                    ElseIf BurnSettings._gapMode = SourceKind.Album AndAlso gains.HasGainFor(SourceKind.Album) Then
                        gain = gains(SourceKind.Album).GetGainFactor()
                    ElseIf gains.HasGainFor(SourceKind.Track) Then
                        gain = gains(SourceKind.Track).GetGainFactor()
                    End If
                End If
                Encoder2.EncodeFile(track, AudioFormat.Pcm, 0, CStr(wavFile), Nothing, gain)
                stamp = FileServices.FileServices.FileService.GetFileStamp(wavFile)
                ' Pads with zeros to a multiple of 2352 bytes. For example, 10,000 bytes leaves
                ' remainder 592, so 1,760 bytes are added, giving 11,760 = 5 × 2352.
                If stamp.Length Mod 2352L <> 0L Then
                    fileLength = stamp.Length
                    ' Tries up to five times, sleeping 100 ms after each failed attempt; if all
                    ' fail, the file stays unpadded.
                    For attempt = 1 To 5
                        Try
                            Using stream As FileStream = FileServices.FileServices.FileService.OpenFileStream(wavFile, FileMode.Open, FileAccess.Write, FileShare.None, 4096, False)
                                padBytes = 2352 - CInt(fileLength Mod 2352L)
                                stream.SetLength(fileLength + padBytes)
                                stream.Seek(fileLength, SeekOrigin.Begin)
                                For byteIndex = 1 To padBytes
                                    stream.WriteByte(0)
                                Next
                                stream.Close()
                            End Using
                            Exit For
                        Catch ex As Exception
                        End Try
                        Thread.Sleep(100)
                    Next
                End If
            Next
            If needsErase Then
                Me._eraseDone.WaitOne()
                Me._eraseDone.Dispose()
                Me._eraseDone = Nothing
                If Me._eraseError IsNot Nothing Then
                    Throw Me._eraseError
                End If
            End If
            Me.SetStatus(Localiser.GetText("Burn.msg.Write", "Burn: Writing"))
            ' The inner Finally deletes the WAV files and clears the list, so the outer Finally
            ' only deletes files left when a failure happens earlier.
            Try
                DiscBurner.BurnAudioCd(Me._recorder, wavFiles, BurnSettings._writeSpeed, BurnSettings._writeMode, BurnSettings._finaliseDisc)
            Finally
                For Each wavPath As String In wavFiles
                    FileServices.FileServices.FileService.DeleteFile(CType(wavPath, FilePath2), True)
                Next
                wavFiles.Clear()
            End Try
        Finally
            If eraseThread IsNot Nothing AndAlso eraseThread.IsAlive Then
                eraseThread.Abort()
            End If
            If wavFiles IsNot Nothing Then
                For Each wavPath As String In wavFiles
                    FileServices.FileServices.FileService.DeleteFile(CType(wavPath, FilePath2), True)
                Next
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Erases the disc and re-reads the media. The event is set in Finally, so a waiting burn
    ''' always resumes, and any error is stored for it to rethrow.
    ''' </summary>
    Private Sub EraseDisc()
        Me._eraseError = Nothing
        Try
            DiscBurner.[Erase](Me._recorder)
            Me._media = DiscBurner.GetCurrentMedia(Me._recorder)
        Catch ex As Exception
            Me._eraseError = ex
        Finally
            If Me._eraseDone IsNot Nothing Then
                Me._eraseDone.Set()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing after a cancel. Erase and data-mode "Add" stages show one percentage. Audio
    ''' mode 0 shows a whole-disc percentage; other audio modes show a per-track one, for example
    ''' "2-05" for track 5 of disc 2 when there are several discs.
    ''' </summary>
    Private Sub BurnProgress(stage As String, status As String, trackNumber As Integer, percent As Integer, trackCount As Integer, totalPercent As Integer)
        If Not Me._cancelled Then
            If stage = "Erase" Then
                Me.ReportProgress(String.Format(Localiser.GetText("Burn.msg.Erase9", "Burn: Erasing Disc...  {0}%"), percent))
                Return
            End If
            If BurnSettings._audioCdMode Then
                If BurnSettings._writeMode = 0 Then
                    Me.ReportProgress(String.Format(Localiser.GetText("Burn.msg.Write9", "Burn: Writing Disc{0}...  {1}%"), If(Me._discCount = 1, "", " " & CStr(Me._currentDisc)), percent))
                    Return
                End If
                Select Case status
                    Case "Writing"
                        Me.ReportProgress(String.Format(Localiser.GetText("Burn.msg.WriteTr", "Burn: Writing Track {0}...  {1}%"), If(Me._discCount = 1, "", CStr(Me._currentDisc) & "-") & trackNumber.ToString("00"), percent))
                    Case "Finishing"
                        Me.SetStatus(String.Format(Localiser.GetText("Burn.msg.WriteFin", "Burn: Finishing Disc{0}"), If(Me._discCount = 1, "", " " & CStr(Me._currentDisc))))
                End Select
                Return
            End If
            If stage = "Add" Then
                Me.ReportProgress(String.Format(Localiser.GetText("Burn.msg.Prep9", "Burn: Preparing Files...  {0}%"), percent))
                Return
            End If
            Select Case status
                Case "Writing"
                    Me.ReportProgress(String.Format(Localiser.GetText("Burn.msg.Write9", "Burn: Writing Disc{0}...  {1}%"), If(Me._discCount = 1, "", " " & CStr(Me._currentDisc)), percent))
                Case "Finishing"
                    Me.SetStatus(String.Format(Localiser.GetText("Burn.msg.WriteFin", "Burn: Finishing Disc{0}"), If(Me._discCount = 1, "", " " & CStr(Me._currentDisc))))
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Flashes the window and plays the chosen sound. Success or cancel closes the dialog with OK.
    ''' A failure unlocks and shows the dialog with the error.
    ''' </summary>
    Private Sub BurnFinished(sender As Object, succeeded As Boolean)
        _burnInProgress = False
        FileServices.FlashWindow(Program.GetActiveForm().Handle)
        If Me._playSoundCheckBox.Checked Then
            If RipSettings.PlaySoundUrl.IsEmpty() Then
                System.Media.SystemSounds.Asterisk.Play()
            Else
                PlaybackService.PlaySound(RipSettings.PlaySoundUrl)
            End If
        End If
        If succeeded OrElse Me._cancelled Then
            ' Source files are recycled only after a successful, uncancelled burn, and only for
            ' checked rows that were burned.
            If Me._removeFilesCheckBox.Checked AndAlso Not Me._cancelled Then
                For Each item As BurnItem In Me._items
                    If item.IsPlainTrack() Then
                        FileServices.FileServices.FileService.RecycleFile(item._sourceTrack.Path, True)
                    End If
                Next
            End If
            If Not Me._cancelled Then
                StatusReporter.ShowMessage(Localiser.GetText("Burn.msg.compl", "Burn Completed"))
            End If
            Me.RaiseDialogResult(DialogResult.OK)
            Return
        End If
        If Not Me._hostDialog.Disposing Then
            Me.Cursor = Cursors.Default
            Me._burnButton.SetEnabled(False)
            Me._hostDialog.IsLocked = False
            Me._hostDialog.Visible = True
            ' A NotSupportedException is reported as write protection; any other error shows its
            ' message, and no stored error shows "Unknown".
            MessageDialog.ShowError(Localiser.GetText("Burn.msg.Bfwtfe", "Burn failed with the following error:") & Environment.NewLine & If(Me._burnError Is Nothing, "Unknown", If(TypeOf Me._burnError Is NotSupportedException, "Disc is write protected", Me._burnError.Message)))
        End If
    End Sub

    ''' <summary>
    ''' During a burn the same button reads Stop; it always raises Cancel.
    ''' </summary>
    Private Sub CancelClicked(sender As Object, e As EventArgs)
        Me.RaiseDialogResult(DialogResult.Cancel)
    End Sub

    ''' <summary>
    ''' Run options shared by every instance, written from the UI and read by BurnItem's size
    ''' methods and the worker threads.
    ''' </summary>
    Private NotInheritable Class BurnSettings
        Public Shared _volumeLabel As String
        Public Shared _writeSpeed As DiscBurner.DiscWriteSpeed
        ''' <summary>
        ''' 2 for the 2-second gap, 0 for no gap.
        ''' </summary>
        Public Shared _writeMode As Integer
        Public Shared _useReplayGain As Boolean
        Public Shared _gapMode As SourceKind
        Public Shared _finaliseDisc As Boolean
        Public Shared _transcodeToMp3 As Boolean
        Public Shared _writePlaylists As Boolean
        Public Shared _includeArtwork As Boolean
        ''' <summary>
        ''' Starts in audio CD mode until DiscTypeChanged sets it.
        ''' </summary>
        Public Shared _audioCdMode As Boolean = True
    End Class

    ''' <summary>
    ''' One row: its source track, optional playlist, temp encoded file, assigned disc and track,
    ''' measured sizes, paths and a flag byte.
    ''' </summary>
    Private NotInheritable Class BurnItem
        Public _sourceTrack As MediaFile
        Public _playlistSource As PlaylistFile
        Public _encodedFile As FilePath2
        Public _discNumber As Byte
        Public _trackNumber As Short
        ''' <summary>
        ''' Audio byte size from MeasureTracks; 0 until measured.
        ''' </summary>
        Public _trackBytes As Integer
        ''' <summary>
        ''' 0 means not yet measured, -1 means no artwork, otherwise the artwork's byte length.
        ''' </summary>
        Public _artworkBytes As Integer
        Public _destinationPath As FilePath2
        Public _customPath As FilePath2
        ''' <summary>
        ''' Bit 1 is checked, bit 2 is set by SetPathError and bit 4 by SetLongPath; new rows start
        ''' at 1, checked with no path flags.
        ''' </summary>
        Private _flags As Byte

        Public Sub New(track As MediaFile, playlist As PlaylistFile)
            Me._sourceTrack = track
            Me._playlistSource = playlist
            Me._flags = 1
        End Sub

        ''' <summary>
        ''' Data mode uses the file size, and audio mode the measured PCM size.
        ''' </summary>
        Public Function GetSizeBytes() As Long
            If Not BurnSettings._audioCdMode Then
                Return Me._sourceTrack.GetFileSizeValue()
            End If
            Return Me._trackBytes
        End Function

        ''' <summary>
        ''' Rounds up to 2048-byte blocks, always adding one. In audio mode, 1,764,000 bytes gives
        ''' (750 + 1) × 2048 = 1,538,048. Lossless files that will be transcoded are estimated at
        ''' one sixth: 30,000,000 gives (2441 + 1) × 2048 = 5,001,216.
        ''' </summary>
        Public Function GetSectorBytes() As Long
            Dim size As Long
            If BurnSettings._audioCdMode Then
                size = (Me._trackBytes \ 2352 + 1) * 2048
            ElseIf Not BurnSettings._transcodeToMp3 OrElse Not TagReader.IsLossless(Me._sourceTrack) Then
                size = (Me._sourceTrack.GetFileSizeValue() \ 2048L + 1L) * 2048L
            Else
                size = (Me._sourceTrack.GetFileSizeValue() \ 12288L + 1L) * 2048L
            End If
            Return size
        End Function

        ''' <summary>
        ''' Artwork rounded up to 2048-byte blocks plus one; for example, 100,000 gives (48 + 1) ×
        ''' 2048 = 100,352. Zero or -1 gives 0.
        ''' </summary>
        Public Function GetArtworkPadding() As Integer
            If Me._artworkBytes > 0 Then
                Return (Me._artworkBytes \ 2048 + 1) * 2048
            End If
            Return 0
        End Function

        Public Function IsChecked() As Boolean
            Return (Me._flags And 1) = 1
        End Function

        Public Sub SetChecked(value As Boolean)
            If value Then
                Me._flags = CByte(Me._flags Or 1)
                Return
            End If
            ' Masking with 254 clears only the checked bit and leaves both path flags intact.
            Me._flags = CByte(Me._flags And 254)
        End Sub

        Public Function IsPathTooLong() As Boolean
            Return (Me._flags And 2) = 2
        End Function

        Public Sub SetPathError(value As Boolean)
            If value Then
                Me._flags = CByte(Me._flags Or 2)
                Return
            End If
            Me._flags = CByte(Me._flags And 253)
        End Sub

        Public Function HasPathWarning() As Boolean
            Return (Me._flags And 4) = 4
        End Function

        Public Sub SetLongPath(value As Boolean)
            If value Then
                Me._flags = CByte(Me._flags Or 4)
                Return
            End If
            Me._flags = CByte(Me._flags And 251)
        End Sub

        ''' <summary>
        ''' True only when the flags equal exactly 1. For example, flags 5 (checked with a long
        ''' segment) are not plain, so such rows are skipped by the burn and shown with "-" in the
        ''' disc column.
        ''' </summary>
        Public Function IsPlainTrack() As Boolean
            Return Me._flags = 1
        End Function
    End Class

End Class
