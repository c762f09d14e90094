' Lets the user choose tracks and then either compute replay-gain volume values for them or remove
' those values. The grid pulls each row's text and check state through the lvFiles_ callbacks from
' the parallel per-row arrays and _statusMapping. Pressing OK locks the options and runs a file
' scan. When the scan succeeds, the checked tracks are grouped and handed to
' BackgroundRunner.ajwi, with DiskComplete as the completion callback. In reset mode each
' TrackItem is one job; otherwise each TrackGroup goes to AnalyseGroup, which reports per-row
' status through UpdateUi and records clipping in _clipping and _maxClipDb for DiskComplete to
' read.
Imports System.Threading
Imports MusicBee.Media

Partial Class VolumeAnalysisDialog
    Private ReadOnly _dialog As BoundsAwareDialog
    ''' <summary>
    ''' Set in btnOK_Click and cleared by DiskComplete and DisplayVbComponents; buttonCancel_Click
    ''' only schedules a taskbar progress reset while it is true.
    ''' </summary>
    Public _isRunning As Boolean
    ''' <summary>
    ''' When false, DiskComplete keeps the dialog open after a successful run instead of raising OK,
    ''' and it is reset to false after each run that keeps the dialog open.
    ''' </summary>
    Private _closeOnComplete As Boolean
    Private _files As IList(Of MediaFile)
    ''' <summary>
    ''' Per-row selection, index-aligned with _files, and read directly by btnOK_Click to decide
    ''' which tracks are processed.
    ''' </summary>
    Private _enabled() As Boolean
    ''' <summary>
    ''' Per-row status text written by UpdateUi and shown in column 2 for rows that have no entry in
    ''' _statusMapping.
    ''' </summary>
    Private _status() As String
    ''' <summary>
    ''' Rows keyed by _files index that cannot be processed; such rows always display as unchecked
    ''' and show the mapped message instead of _status.
    ''' </summary>
    Private ReadOnly _statusMapping As Dictionary(Of Integer, TrackStatus)
    Private _mode As AnalysisMode
    ''' <summary>
    ''' Offset in dB, kept in step with the track bar, which counts in tenths; typed values are only
    ''' applied within -9 to +6.
    ''' </summary>
    Private _replayGainAdjustment As Single
    Private _clipping As Boolean
    ''' <summary>
    ''' Largest over-unity dB seen across all groups of the current run, valid only while _clipping
    ''' is true.
    ''' </summary>
    Private _maxClipDb As Double
    Private _work As Double
    ''' <summary>
    ''' One unit per checked file; _work counts toward it in fractions from UpdateProgress.
    ''' </summary>
    Private _totalWork As Integer
    Private _taskId As Integer
    Private ReadOnly _fileChecker As FileUpdateChecker
    Private ReadOnly _checkColumn As GridControlBase.ListColumn
    Private ReadOnly _trackColumn As GridControlBase.ListColumn
    Private ReadOnly _statusColumn As GridControlBase.ListColumn
    Private Shared ReadOnly _msgAnalyse As String = Localiser.GetText("Vol.msg.An{", "Analysing '{0}'")

    ''' <summary>
    ''' Column 1 joins the optional album, optional disc/track number and artist-title, e.g. album
    ''' "X" and number "1-03" give "X  --  1-03. " followed by the artist-title; other columns
    ''' return "" unless handled below.
    ''' </summary>
    Private Function lvFiles_GetText(ByVal itemValue As Integer, ByVal column As Integer) As String
        Dim track As MediaFile = _files(itemValue)
        Select Case column
            Case 1
                Return $"{If(Not track.HasAlbum(), "", track.GetTagValue(TagCode.Album) & "  --  ")}{If(track.GetTagValue(TagCode.DiscAndTrackNo).Length = 0, "", track.GetTagValue(TagCode.DiscAndTrackNo) & ". ")}{track.GetTagValue(TagCode.ArtistAndTitle)}"
            Case 2
                Dim status As TrackStatus
                ' A mapped status takes priority over any status text written during a run.
                If _statusMapping.TryGetValue(itemValue, status) Then
                    Select Case status
                        Case TrackStatus.NoLongerExists : Return Localiser.GetText("Vol.msg.nolo", "not located")
                        Case TrackStatus.NotApplicable : Return "n/a" & " for " & track.Path.fyq().Substring(1).ToUpper()
                        Case TrackStatus.NotOnComputer : Return Localiser.GetText("Vol.msg.noonco", "not on computer")
                        Case TrackStatus.DeviceNotSupported : Return Localiser.GetText("Vol.msg.denosu", "device not supported")
                        Case Else : Return ""
                    End Select
                End If
                ' Before a row's first update its entry is Nothing, so it falls through to "".
                If _status(itemValue) IsNot Nothing Then Return _status(itemValue)
        End Select
        Return ""
    End Function

    Private Function lvFiles_IsChecked(ByVal itemValue As Integer) As Boolean
        ' Rows in _statusMapping report unchecked whatever _enabled holds.
        If _statusMapping.ContainsKey(itemValue) Then Return False
        Return _enabled(itemValue)
    End Function

    Private Sub lvFiles_SetChecked(ByVal itemValue As Integer, ByVal value As Boolean)
        _enabled(itemValue) = value
    End Sub

    Private Sub lvFiles_ItemCheck(ByVal sender As Object, ByVal e As ItemCheckEventArgs)
        ' Rejects the change for mapped rows by forcing the new value back; for other rows any
        ' state except Unchecked counts as selected.
        If _statusMapping.ContainsKey(e.Index) Then
            e.NewValue = CheckState.Unchecked
        Else
            _enabled(e.Index) = e.NewValue <> CheckState.Unchecked
        End If
    End Sub

    Private Sub linkSelectAll_LinkClicked(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The grid reads _enabled through the callbacks, so Refresh is needed to redraw the new
        ' state.
        For i As Integer = 0 To _iconList.qth() - 1
            _enabled(i) = _checkBoxSelectAll.Checked
        Next
        _iconList.Refresh()
    End Sub

    Private Sub trackBarVol_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Track bar value 25 gives +2.5 and text "+2.5", -15 gives "-1.5", and 0 gives "0".
        _replayGainAdjustment = _trackBarVol.Value / 10.0F
        _textBoxVolume.Text = _replayGainAdjustment.ToString("+0.0#;-0.0#;0")
        DisplayVolumeError()
    End Sub

    Private Sub TextBoxVolume_TextChanged(sender As Object, e As TrackChangedEventArgs)
        _replayGainAdjustment = 0
        ' Empty text counts as 0. If parsing fails, TryParse leaves the adjustment at 0 and the
        ' track bar is not moved; an in-range but out-of-bounds value such as 7 also leaves it
        ' unmoved.
        If _textBoxVolume.Text.Length = 0 OrElse Single.TryParse(_textBoxVolume.Text, _replayGainAdjustment) Then
            If _replayGainAdjustment >= -9 AndAlso _replayGainAdjustment <= 6 Then
                ' Detaching stops the track bar from rewriting the text while the user types;
                ' otherwise typing "1." would parse to 1 and the text would be reformatted to
                ' "+1.0" mid-edit.
                RemoveHandler _trackBarVol.ValueChanged, AddressOf trackBarVol_ValueChanged
                ' CInt rounds to the nearest tenth-step, e.g. 2.57 becomes 26, which is 2.6 on the
                ' bar.
                _trackBarVol.Value = CInt(_replayGainAdjustment * 10.0F)
                AddHandler _trackBarVol.ValueChanged, AddressOf trackBarVol_ValueChanged
                DisplayVolumeError()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Tests the track bar rather than the typed value, so typed 0.04 rounds to bar value 0 and
    ''' shows no hint.
    ''' </summary>
    Private Sub DisplayVolumeError()
        If _trackBarVol.Value = 0 Then
            _errorProvider.SetError(_labelVolume, "")
        Else
            _errorProvider.SetError(_labelVolume, String.Format(Localiser.GetText("Vol.msg.Tcrvwbab", "The calculated replaygain values will be adjusted by {0}dB"), _replayGainAdjustment.ToString("+0.0#;-0.0#;0")))
        End If
    End Sub

    Private Sub buttonCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If _isRunning Then TaskbarIntegration.ScheduleProgressReset(False, True)
        RaiseDialogResult(DialogResult.Cancel)
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Cursor = Cursors.WaitCursor

        ' disable ui
        EnableUi(False)
        _isRunning = True

        ' At least one gain scope must be selected, and track gain is the default.
        If Not _checkBoxTrack.Checked AndAlso Not _checkBoxAlbum.Checked Then
            _checkBoxTrack.Checked = True
        End If

        Settings.AutoMinimiseForm = _checkBoxMinimise.Checked
        _buttonOK.Text = Localiser.agbs
        _buttonOK.Cursor = Cursors.Default
        ' The rest of the run happens in this callback. On scan failure the button and cursor are
        ' restored and the dialog closes with Cancel.
        _fileChecker.StartScan(_files, _enabled, True,
            Sub(success As Boolean, scanState As Object)
                If Not success Then
                    DisplayVbComponents()
                    StatusReporter.ioq()
                    RaiseDialogResult(DialogResult.Cancel)
                    Return
                End If
                _dialog.aokw = True
                If _checkBoxMinimise.Checked Then
                    _dialog.Visible = False
                    Program.GetActiveForm().Activate()
                End If
                Try
                    ' Case-insensitive keys put album keys that differ only in case into one
                    ' group.
                    Dim groups As New Dictionary(Of String, TrackGroup)(StringComparer.OrdinalIgnoreCase)
                    Dim items As New List(Of TrackItem)
                    _work = 0
                    _totalWork = 0

                    For file As Integer = 0 To _files.Count - 1
                        If _enabled(file) Then
                            Dim fileUpdate As MediaFile = _files(file)
                            _totalWork = _totalWork + 1
                            If PlaybackService.ajif(fileUpdate) Then PlaybackService.ajli()
                            Dim key As String
                            ' With as-one-album every track shares the key "". With album gain
                            ' off, or for a track without an album, the file index is appended
                            ' after a NUL, so file 4 with album key "K" gets "K", NUL, "4" and
                            ' forms a group of its own.
                            If _checkBoxAsOneAlbum.Checked Then
                                key = ""
                            Else
                                key = fileUpdate.GetAlbumKey().ToString()
                                If Not _checkBoxAlbum.Checked OrElse Not fileUpdate.HasAlbum() Then
                                    key = key & vbNullChar & CStr(file)
                                End If
                            End If
                            Dim newItem As New TrackItem With {._track = fileUpdate, ._index = file}
                            Dim group As TrackGroup = Nothing
                            If Not groups.TryGetValue(key, group) Then
                                ' A group's sort index is the index of the first file that created
                                ' it. Its scope is Track when album gain is off, TrackAndAlbum
                                ' when both boxes are checked, and Album otherwise.
                                group = New TrackGroup With {._sortIndex = file, ._gainScope = If(Not _checkBoxAlbum.Checked, SourceKind.Track, If(_checkBoxTrack.Checked, SourceKind.TrackAndAlbum, SourceKind.Album))}
                                groups.Add(key, group)
                            End If
                            group._tracks.Add(fileUpdate)
                            group._indices.Add(file)
                            group._items.Add(newItem)
                            items.Add(newItem)
                        End If
                    Next file

                    ' No checked files, so nothing is queued and the dialog is cancelled.
                    If items.Count = 0 Then
                        DisplayVbComponents()
                        StatusReporter.ikj(Localiser.GetText("Vol.msg.Nofiup", "No files updated"))
                        RaiseDialogResult(DialogResult.Cancel)
                    ElseIf _mode = AnalysisMode.Reset Then
                        ' Reset works per track, not per group, so the grouping above only affects
                        ' analysis.
                        _taskId = BackgroundRunner.ajwi(New FilterHandler(
                            Function(itemState As Object) As Boolean
                                Dim info As TrackItem = CType(itemState, TrackItem)
                                Try
                                    BackgroundRunner.ajwm(String.Format(Localiser.GetText("Vol.msg.Rva", "Removing volume adjustment '{0}'"), info._track.GetTagValue(TagCode.ArtistAndTitle)))
                                    UpdateUi(info._index, Localiser.GetText("Vol.msg.ReVo", "Removing Volume Adjustment..."), True)
                                    TagReader.GainCalculatorInstance.ghj(info._track)
                                    info._track.aefi()
                                    info._track.ClearReplayGain()
                                    TrackLibrary.SaveMetadata(info._track)
                                    UpdateUi(info._index, Localiser.GetText("Vol.msg.Done", "Done"), True)
                                    ' Returning False reports this item as failed to the runner;
                                    ' the error text has already been placed on its row.
                                    Return True
                                Catch ex As ThreadAbortException
                                Catch ex As Exception
                                    ErrorLog.WriteExceptionToLog(ex)
                                    UpdateUi(info._index, String.Format(Localiser.GetText("Vol.msg.Fa-0", "Failed - {0}"), ex.Message), False)
                                    Return False
                                End Try
                            End Function), items, New BoolChangedHandler(AddressOf DiskComplete), Nothing, _dialog)
                    Else
                        TaskbarIntegration.SetProgressValue(0)
                        _clipping = False
                        SettingsStore.ReplayGainSettings.AlertClipping = _checkBoxClip.Checked
                        SettingsStore.ReplayGainSettings.LastAdjustment = _replayGainAdjustment
                        ' Groups run in the order of their first track in the list, and the keys
                        ' are unique because each file index creates at most one group.
                        Dim sortedList As New SortedList(Of Integer, TrackGroup)
                        For Each trackGroup As TrackGroup In groups.Values
                            sortedList.Add(trackGroup._sortIndex, trackGroup)
                        Next trackGroup

                        _taskId = BackgroundRunner.ajwi(New FilterHandler(AddressOf AnalyseGroup), sortedList.Values, New BoolChangedHandler(AddressOf DiskComplete), Nothing, _dialog)
                    End If
                Catch ex As Exception
                    DisplayVbComponents()
                    ErrorLog.ShowStartupError(ex, Nothing)
                End Try
            End Sub, Integer.MaxValue, Nothing)
    End Sub

    ''' <summary>
    ''' Enables or disables the options of the form
    ''' </summary>
    ''' <param name="enable">flag determines whether form component is enabled or disabled</param>
    Private Sub EnableUi(ByVal enable As Boolean)
        _checkBoxSelectAll.EnabledFlag = enable
        _linkSelectAll.EnabledFlag = enable
        _checkBoxTrack.EnabledFlag = enable
        _checkBoxAlbum.EnabledFlag = enable
        _trackBarVol.Enabled = enable
        _checkBoxClip.EnabledFlag = enable
        _checkBoxAsOneAlbum.EnabledFlag = enable
        _checkBoxMinimise.EnabledFlag = enable
        _buttonCancel.__n242cc7636b840d728b548e24(enable)
    End Sub

#Region "background thread"
    ''' <summary>
    ''' Analyses one group on the background thread and returns False if the calculation or any
    ''' track's save fails.
    ''' </summary>
    Private Function AnalyseGroup(ByVal id As Object) As Boolean
        Dim tasks As TrackGroup = CType(id, TrackGroup)
        BackgroundRunner.ajwm(Localiser.GetText("Vol.msg.CaVo", "Calculating Volume"))
        Dim trackGain As Decibels
        Dim albumGain As Decibels

        Try
            Dim allSucceeded As Boolean = True
            If tasks._items.Count > 0 Then
                ' Calculating Volume
                Dim tracks As New List(Of MediaFile)
                For Each track As TrackItem In tasks._items
                    tracks.Add(track._track)
                    UpdateUi(track._index, Localiser.GetTextWithEllipsis("Vol.msg.CaVo", "Calculating Volume"), True)
                Next

                ' Values from aega are saved index-aligned with tracks and written back with aegb
                ' once ghh has finished without errors.
                Dim savedValues(tracks.Count - 1) As Integer
                For index As Integer = 0 To tracks.Count - 1
                    savedValues(index) = tracks(index).aega()
                Next

                Dim errorList As New List(Of KeyValuePair(Of Integer, Exception))

                ' The adjustment is taken from settings, which btnOK_Click just stored. errorList
                ' keys are positions in tracks, which has the same order as _items, so they index
                ' _items directly.
                Dim gain As Double = TagReader.GainCalculatorInstance.ghh(tracks, tasks._gainScope, SettingsStore.ReplayGainSettings.LastAdjustment, New ItemProcessor(AddressOf UpdateProgress), errorList)

                ' Any error fails the whole group: every row is cleared, failing rows get their
                ' message, and no tags are saved.
                If errorList.Count > 0 Then
                    ' error occurred on at least one track
                    TaskbarIntegration.ScheduleProgressReset(False, True)
                    For Each track As TrackItem In tasks._items
                        UpdateUi(track._index, "", False)
                    Next
                    For Each failure As KeyValuePair(Of Integer, Exception) In errorList
                        UpdateUi(tasks._items(failure.Key)._index, String.Format(Localiser.GetText("Vol.msg.Fa-0", "Failed - {0}"), failure.Value.Message), False)
                    Next
                    Return False
                End If

                ' The first clipping group in a run replaces any stale _maxClipDb, because
                ' btnOK_Click resets _clipping; later groups keep the maximum.
                If SettingsStore.ReplayGainSettings.AlertClipping AndAlso gain > 1 Then
                    ' possibility of clipping
                    _maxClipDb = If(_clipping, Math.Max(_maxClipDb, WavHeader.ToDecibels(gain)), WavHeader.ToDecibels(gain))
                    _clipping = True
                End If

                For index As Integer = 0 To tracks.Count - 1
                    tracks(index).aegb(savedValues(index))
                Next

                For Each task As TrackItem In tasks._items
                    Dim track As MediaFile = task._track
                    Try
                        Dim trackPeak As Double = 0
                        Dim albumPeak As Double = 0

                        Dim gainSet As ReplayGainList
                        ' Without the clipping alert the gain set comes from the track. With it,
                        ' the set is re-read from the file and each stored peak is scaled by its
                        ' gain, and a product above 1 is reported in the status text.
                        If Not SettingsStore.ReplayGainSettings.AlertClipping Then
                            gainSet = track.GetReplayGainSet()
                        Else
                            gainSet = TagReader.ggv(track.Path)
                            ' check for clipping with existing replaygain tags
                            If gainSet.TryGetGain(SourceKind.Track, trackGain) Then trackPeak = trackGain.aitn * WavHeader.FromDecibels(trackGain.GetDecibels())
                            If gainSet.TryGetGain(SourceKind.Album, albumGain) Then albumPeak = albumGain.aitn * WavHeader.FromDecibels(albumGain.GetDecibels())
                        End If
                        track.SetReplayGainSet(gainSet)
                        ' Takes the file's new write time before saving, then notifies plugins of
                        ' the change.
                        track.DateModified = DeviceRegistry.GetLastWriteTime(track.Path)
                        TrackLibrary.SaveMetadata(track)
                        PluginManager.DispatchCommand(FileEvent.ReplayGainChanged, CStr(track.Path), True)

                        Dim statusText As String
                        If trackPeak > 1 OrElse albumPeak > 1 Then
                            ' The leading "-" in the format is a literal, so a track figure of
                            ' 1.34 shows as "-1.3dB ", the reduction the clipping warning tells
                            ' the user to read here.
                            statusText = $"{If(trackPeak > 1, Localiser.GetText("Vol.msg.track", "track") & " " & WavHeader.ToDecibels(trackPeak).ToString("-0.0dB "), "")}{If(albumPeak > 1, Localiser.GetText("Vol.msg.album", "album") & " " & WavHeader.ToDecibels(albumPeak).ToString("-0.0dB"), "")}"
                        Else
                            ' "OK" confirms the clipping check passed; "Done" is shown when no
                            ' check was made.
                            statusText = If(SettingsStore.ReplayGainSettings.AlertClipping, Localiser.GetText("Vol.msg.OK", "OK"), Localiser.GetText("Vol.msg.Done", "Done"))
                        End If
                        UpdateUi(task._index, statusText, False)
                    Catch ex As ThreadAbortException
                    Catch ex As Exception
                        ' One track failing marks the group failed, but the remaining tracks are
                        ' still saved.
                        allSucceeded = False
                        UpdateUi(task._index, String.Format(Localiser.GetText("Vol.msg.Fa-0", "Failed - {0}"), ex.Message), False)
                    End Try
                Next
            End If
            Return allSucceeded
        Catch ex As ThreadAbortException
        Catch ex As Exception
            ' failed
            TaskbarIntegration.ScheduleProgressReset(False, True)
            ' MessageException and NotSupportedException are not logged, but every row in the
            ' group still gets the failure text.
            If Not TypeOf ex Is MessageException AndAlso Not TypeOf ex Is NotSupportedException Then ErrorLog.WriteExceptionToLog(ex)
            For Each track As TrackItem In tasks._items
                UpdateUi(track._index, String.Format(Localiser.GetText("Vol.msg.Fa-0", "Failed - {0}"), ex.Message), False)
            Next
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets the taskbar percentage before adding this step. A call with id 0 adds 0.95 and any
    ''' other call adds 0.05, one unit per track in total, so after 1.0 of 4 units the next call
    ''' shows 25%.
    ''' </summary>
    Private Sub UpdateProgress(ByVal id As Integer, ByVal progress As MediaFile)
        TaskbarIntegration.SetProgressValue(CInt(_work / _totalWork * 100))

        If id = 0 Then
            BackgroundRunner.ajwm(String.Format(_msgAnalyse, progress.GetTagValue(TagCode.ArtistAndTitle)))
            _work = _work + 0.95
        Else
            _work = _work + 0.05
        End If
    End Sub

    ''' <summary>
    ''' Completion callback for both modes; completed is False when the run did not finish
    ''' successfully.
    ''' </summary>
    Private Sub DiskComplete(ByVal parameter As Object, ByVal completed As Boolean)
        _isRunning = False
        Program.UpdateTracks(_files, TagCode.ReplayGainTrack, False)
        TaskbarIntegration.ScheduleProgressReset(completed, True)

        If completed Then
            If _mode = AnalysisMode.Reset Then
                StatusReporter.ikj(Localiser.GetText("Vol.msg.Voreco", "Volume reset completed"))
            Else
                StatusReporter.ikj(Localiser.GetText("Vol.msg.Voanco", "Volume analysis completed"))
            End If

            ' Over-unity of 0.05 dB or less shows the warning label but no message box.
            Dim showClippingWarning As Boolean = _clipping AndAlso _maxClipDb > 0.05

            ' The dialog stays open to show a warning or when auto-close is off; otherwise it
            ' closes with OK.
            If showClippingWarning OrElse Not _closeOnComplete Then
                If _clipping Then _labelClipWarning.__n242cc7636b840d728b548e24(True)
                EnableUi(True)
                DisplayVbComponents()
                _dialog.aokw = False
                _dialog.Visible = True
                Program.GetActiveForm().Activate()

                If showClippingWarning Then MessageDialog.ShowInformation(Localiser.GetText("Vol.msg.Putwrvwhsc", "WARNING: Playback using the written replaygain values would result in some clipping. Check the status column to see the adjustment required"))
                _closeOnComplete = False
            Else
                RaiseDialogResult(DialogResult.OK)
            End If
        Else
            ' failed
            If Not _dialog.Disposing Then
                DisplayVbComponents()
                _dialog.aokw = False
                _dialog.Visible = True
                _dialog.WindowState = FormWindowState.Normal
                _iconList.qvc(0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' With requireInvoke and a visible dialog, qvc is marshalled to the UI thread; the status
    ''' write and qvi still run on the calling thread.
    ''' </summary>
    Private Sub UpdateUi(ByVal id As Integer, ByVal text As String, ByVal requireInvoke As Boolean)
        If requireInvoke AndAlso Me.Visible Then
            Program.InvokeOnUi(New MethodInvoker(Sub() _iconList.qvc(id))) ' allow cross-thread marshalling
        End If
        _status(id) = text
        _iconList.qvi(id)
    End Sub

    ''' <summary>
    ''' Restores the cursor, running flag and OK button text but does not re-enable the options;
    ''' callers use EnableUi for that.
    ''' </summary>
    Private Sub DisplayVbComponents()
        Cursor = Cursors.Default
        _isRunning = False
        _buttonOK.Text = Localiser.agbr
    End Sub
#End Region

    ''' <summary>
    ''' One analysis job. The three lists are filled together in file order, and AnalyseGroup reads
    ''' only _items.
    ''' </summary>
    Private NotInheritable Class TrackGroup
        Public ReadOnly _tracks As New List(Of MediaFile)
        Public ReadOnly _indices As New List(Of Integer)
        Public ReadOnly _items As New List(Of TrackItem)
        Public _sortIndex As Integer
        Public _gainScope As SourceKind
    End Class

    ''' <summary>
    ''' Pairs a track with its row index in _files, _enabled and _status.
    ''' </summary>
    Private NotInheritable Class TrackItem
        Public _index As Integer
        Public _track As MediaFile
    End Class

End Class
