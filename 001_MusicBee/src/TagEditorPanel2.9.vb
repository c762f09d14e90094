' Handles the flag, playback-time and lyrics controls of the tag editor panel, along with small
' helper classes for refreshing sort fields, applying a value to a checkbox/control pair,
' finishing an artwork load and refreshing tracks after a save. Control events mark the panel
' dirty and pass text through UpdateTagValue. For a single track they also write straight into
' _editFile; in multi-track mode the matching checkbox is ticked so the field counts as changed.
' Reading playback times from files runs on a worker task, and results reach the controls through
' Program.InvokeOnUi. _playbackTimes is filled once and then shared by the revert and from-file
' handlers.
Imports MusicBee.Media

Friend NotInheritable Partial Class TagEditorPanel2
    Inherits ThemedUserControl

    ''' <summary>
    ''' Track whose tags the controls write into. SortBoxRefresher.UpdateField does nothing while
    ''' this is Nothing.
    ''' </summary>
    Private _editFile As MediaFile
    ''' <summary>
    ''' Chooses the write path for flags. Single-track mode writes from the checkbox handlers, and
    ''' multi-track mode writes from the combo box handlers.
    ''' </summary>
    Private _multipleTracks As Boolean
    ''' <summary>
    ''' The combo box handlers do nothing until this is True, so earlier selection changes neither
    ''' mark the panel dirty nor write tags.
    ''' </summary>
    Private _initialised As Boolean
    Private ReadOnly _primaryFlagCheckBox As CheckBoxControl2
    Private ReadOnly _primaryFlagComboBox As ComboBoxControl
    Private ReadOnly _secondaryFlagCheckBox As CheckBoxControl2
    Private ReadOnly _secondaryFlagComboBox As ComboBoxControl
    Private ReadOnly _startTimeCheckBox As CheckBoxControl2
    Private ReadOnly _startTimeTextBox As TextBoxControl
    Private ReadOnly _endTimeCheckBox As CheckBoxControl2
    Private ReadOnly _endTimeTextBox As TextBoxControl
    ''' <summary>
    ''' Holds one PlaybackTime array per loaded track, in selection order. Element 0 of an array is
    ''' used as the start time and element 1 as the end time. The list is also the lock object for
    ''' LoadPlaybackTimes.
    ''' </summary>
    Private ReadOnly _playbackTimes As List(Of PlaybackTime())
    ''' <summary>
    ''' Shown in a multi-track time box once its value has been taken from the files rather than
    ''' typed.
    ''' </summary>
    Private Shared ReadOnly FromFileText As String

    ''' <summary>
    ''' Checked writes "1" and unchecked writes an empty value. When a custom flag tag is configured
    ''' (FlagTagIndex not -1), the same value goes to that tag through UpdateTagValue. The value is
    ''' stored on _editFile only in single-track mode.
    ''' </summary>
    Private Sub SecondaryFlagCheckBox_CheckedChanged(sender As Object, e As EventArgs)
        SetDirty(True)
        If TagReader.MediaCatalog.CustomTags.FlagTagIndex <> -1 Then
            UpdateTagValue(TagReader.MediaCatalog.CustomTags.GetTagCode(TagReader.MediaCatalog.CustomTags.FlagTagIndex), If(Not _secondaryFlagCheckBox.Checked, "", "1"))
        End If
        If Not _multipleTracks Then
            _editFile.SetTagValue(CType(92, TagCode), If(Not _secondaryFlagCheckBox.Checked, "", "1"))
        End If
    End Sub

    ''' <summary>
    ''' Combo index 1 clears the flag with an empty string, and any other index sets "1". In
    ''' multi-track mode, picking an entry also ticks the secondary checkbox to mark the field as
    ''' changed.
    ''' </summary>
    Private Sub SecondaryFlagComboBox_SelectedIndexChanged(sender As Object, e As EventArgs)
        If _initialised Then
            SetDirty(True)
            If TagReader.MediaCatalog.CustomTags.FlagTagIndex <> -1 Then
                UpdateTagValue(TagReader.MediaCatalog.CustomTags.GetTagCode(TagReader.MediaCatalog.CustomTags.FlagTagIndex), If(_secondaryFlagComboBox.ItemIndex = 1, "", "1"))
            End If
            If _multipleTracks Then
                _secondaryFlagCheckBox.Checked = True
                _editFile.SetTagValue(CType(92, TagCode), If(_secondaryFlagComboBox.ItemIndex = 1, "", "1"))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Re-applies the text currently in the box. In multi-track mode the box then shows the
    ''' mixed-values text if no playback times have been loaded yet, or FromFileText if they have.
    ''' </summary>
    Private Sub StartTimeRevert_Click(sender As Object, e As EventArgs)
        UpdateTagValue(TagCode.PlaybackStartTime, _startTimeTextBox.Text)
        If _multipleTracks Then
            _startTimeTextBox.Text = If(_playbackTimes.Count = 0, Localiser.MixedValuesText, FromFileText)
        End If
    End Sub

    Private Sub EndTimeRevert_Click(sender As Object, e As EventArgs)
        UpdateTagValue(TagCode.PlaybackEndTime, _endTimeTextBox.Text)
        If _multipleTracks Then
            _endTimeTextBox.Text = If(_playbackTimes.Count = 0, Localiser.MixedValuesText, FromFileText)
        End If
    End Sub

    ''' <summary>
    ''' Any edit ticks the checkbox. The tag itself is written only on validation.
    ''' </summary>
    Private Sub StartTimeTextBox_TextChanged(sender As Object, e As TrackChangedEventArgs)
        _startTimeCheckBox.Checked = True
    End Sub

    ''' <summary>
    ''' Writes the start time only when validation reports a value change, so leaving the box
    ''' untouched leaves the tag alone.
    ''' </summary>
    Private Sub StartTimeTextBox_Validated(sender As Object, e As TrackChangedEventArgs)
        If e.IsChanged(ValidationFlag.Value) Then
            UpdateTagValue(TagCode.PlaybackStartTime, _startTimeTextBox.Text)
        End If
    End Sub

    Private Sub EndTimeTextBox_TextChanged(sender As Object, e As TrackChangedEventArgs)
        _endTimeCheckBox.Checked = True
    End Sub

    Private Sub EndTimeTextBox_Validated(sender As Object, e As TrackChangedEventArgs)
        If e.IsChanged(ValidationFlag.Value) Then
            UpdateTagValue(TagCode.PlaybackEndTime, _endTimeTextBox.Text)
        End If
    End Sub

    ''' <summary>
    ''' Reads playback times on a worker task, then switches to the UI thread to apply the first
    ''' track's start time, formatted with milliseconds. In multi-track mode the first track's value
    ''' is still what gets written, and the box just shows FromFileText.
    ''' </summary>
    Private Sub StartTimeFromFile_Click(sender As Object, e As EventArgs)
        Task.Factory.StartNew(
            Sub()
                LoadPlaybackTimes()
                Program.InvokeOnUi(
                    Sub()
                        UpdateTagValue(TagCode.PlaybackStartTime, _playbackTimes(0)(0).FormatWithStyle(TimeFormat.Milliseconds))
                        If _multipleTracks Then
                            _startTimeTextBox.Text = FromFileText
                        End If
                    End Sub)
            End Sub)
    End Sub

    ''' <summary>
    ''' Same as StartTimeFromFile_Click, but takes element 1, the end time, of the first track's
    ''' times.
    ''' </summary>
    Private Sub EndTimeFromFile_Click(sender As Object, e As EventArgs)
        Task.Factory.StartNew(
            Sub()
                LoadPlaybackTimes()
                Program.InvokeOnUi(
                    Sub()
                        UpdateTagValue(TagCode.PlaybackEndTime, _playbackTimes(0)(1).FormatWithStyle(TimeFormat.Milliseconds))
                        If _multipleTracks Then
                            _endTimeTextBox.Text = FromFileText
                        End If
                    End Sub)
            End Sub)
    End Sub

    ''' <summary>
    ''' Fills _playbackTimes only when it is empty; once it holds entries, nothing is read again.
    ''' The lock keeps two concurrent from-file clicks from loading the list twice. The wait cursor
    ''' is switched on and off through the UI thread and is reset in Finally even if reading a file
    ''' throws.
    ''' </summary>
    Private Sub LoadPlaybackTimes()
        Dim files As IList(Of MediaFile)
        SyncLock _playbackTimes
            If _playbackTimes.Count = 0 Then
                Program.InvokeOnUi(Sub() Me.UseWaitCursor = True)
                Try
                    ' Falls back to a one-element array holding _firstTrack when there is no
                    ' selection list, so a single-track edit still produces exactly one entry at
                    ' index 0.
                    files = If(_selectedTracks, New MediaFile() {_firstTrack})
                    For Each file As MediaFile In files
                        _playbackTimes.Add(PlaybackService.GetPlaybackTimes(file, True))
                    Next
                Finally
                    Program.InvokeOnUi(Sub() Me.UseWaitCursor = False)
                End Try
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' In single-track mode, a checked box stores "0" and an unchecked box stores an empty value on
    ''' _editFile. In multi-track mode only the panel is marked dirty.
    ''' </summary>
    Private Sub PrimaryFlagCheckBox_CheckedChanged(sender As Object, e As EventArgs)
        SetDirty(True)
        If Not _multipleTracks Then
            _editFile.SetTagValue(CType(81, TagCode), If(Not _primaryFlagCheckBox.Checked, "", "0"))
        End If
    End Sub

    ''' <summary>
    ''' Ignored until _initialised. In multi-track mode, index 1 stores an empty value and any other
    ''' index stores "1", and the checkbox is ticked to mark the field as changed.
    ''' </summary>
    Private Sub PrimaryFlagComboBox_SelectedIndexChanged(sender As Object, e As EventArgs)
        If _initialised Then
            SetDirty(True)
            If _multipleTracks Then
                _primaryFlagCheckBox.Checked = True
                _editFile.SetTagValue(CType(81, TagCode), If(_primaryFlagComboBox.ItemIndex = 1, "", "1"))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Compares the control's current text with dest ordinally. If they are equal, it clears the
    ''' control's error mark and returns False. Otherwise it stores dest via UpdateTagValue, shows
    ''' the old text as a "Changed from" note and returns True. Example: old text "Rock &amp; Roll"
    ''' with dest "Rock" gives "Changed from 'Rock &amp;&amp; Roll'". An empty old text leaves the
    ''' note blank.
    ''' </summary>
    Private Function SetTagDirtyFlag(control As TooltipControl, code As TagCode, dest As String) As Boolean
        Dim source As String = control.Text
        If String.Compare(dest, source, StringComparison.Ordinal) = 0 Then
            _errorProvider.SetError(control, "")
            Return False
        End If
        UpdateTagValue(code, dest)
        _errorProvider.SetError(control, If(source.Length = 0, "", "Changed from '" & source.Replace("&", "&&") & "'"))
        Return True
    End Function

    ''' <summary>
    ''' Fits the LyricsHandler delegate, and an empty errorText does nothing. Otherwise, on the UI
    ''' thread and only while the panel is not disposed, the text is raised through the Saving
    ''' event. The exception is PanelPlacement.SameTab, where the text is shown as an error icon
    ''' beside the lyrics status control instead.
    ''' </summary>
    Private Sub OnLyricsSearchError(files As List(Of FileSnapshot), errorText As String)
        If errorText.Length > 0 Then
            Program.InvokeOnUi(
                Sub()
                    If Not IsDisposed Then
                        If _placement <> PanelPlacement.SameTab Then
                            RaiseEvent Saving(errorText)
                        ElseIf _lyricsStatusControl IsNot Nothing Then
                            _errorProvider.SetIconAlignment(_lyricsStatusControl, ErrorIconAlignment.MiddleRight)
                            ' Puts the icon's left side 22 pixels in from the panel's right edge.
                            ' With Width 400 and Right 300 the padding is 78, so the icon starts
                            ' at 378.
                            _errorProvider.SetIconPadding(_lyricsStatusControl, Me.Width - _lyricsStatusControl.Right - 22)
                            _errorProvider.SetError(_lyricsStatusControl, errorText)
                        End If
                    End If
                End Sub)
        End If
    End Sub

    ''' <summary>
    ''' Any exception from the online lookup leaves lyrics as Nothing, which is reported as "No
    ''' lyrics found". The button's cursor and enabled state are restored on the UI thread before
    ''' that check, so both outcomes reset it.
    ''' </summary>
    Private Sub SearchOnlineLyrics()
        Try
            Dim lyrics As LyricsDocument = Nothing
            Try
                lyrics = ArtSearchService.OnlineLyricsProvider.FindLyrics(_editFile)
            Catch ex As Exception
            End Try
            Program.InvokeOnUi(
                Sub()
                    _searchLyricsButton.Cursor = Cursors.Default
                    _searchLyricsButton.EnabledFlag = True
                    If lyrics Is Nothing Then
                        MessageDialog.ShowInformation(Localiser.GetText("Main.msg.Nolyfo", "No lyrics found"))
                        Return
                    End If
                    _lyricsLabel.Changed = True
                    ' Line endings are first folded to LF and then expanded to CRLF. Mixed input
                    ' such as "a CRLF b LF c" therefore ends up as "a CRLF b CRLF c", with no
                    ' doubled CR.
                    _lyricsTextBox.Text = lyrics.GetRawText().Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
                    UpdateTagValue(TagCode.Lyrics, _lyricsTextBox.Text)
                    ' Fetched lyrics are marked unsynced: the unsynced box is ticked, the synced
                    ' box is cleared and SetLyricsN(False) is called on the file.
                    _unsyncedLyricsCheckBox.Checked = True
                    _syncedLyricsCheckBox.Checked = False
                    _editFile.SetLyricsN(False)
                    _lyricsTextBox.FocusControl()
                End Sub)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Bundles one sort text box with its tag code, validation hint and owner panel, so UpdateField
    ''' can refresh that box later.
    ''' </summary>
    Friend NotInheritable Class SortBoxRefresher
        Public _field As TextBoxControl
        Public _tagCode As TagCode
        Public _hint As ValidationFlag
        Public _owner As TagEditorPanel2

        ''' <summary>
        ''' Does nothing without an edit file. A tag listed in _explicitTags is only marked hot and
        ''' keeps its text. Otherwise the box gets the sort override: from the album overrides for
        ''' SortAlbum, and from the general overrides for any other code. Suggestions from the
        ''' selected tracks are set only in multi-track mode; a single track gets none.
        ''' </summary>
        Friend Sub UpdateField()
            If _owner._editFile IsNot Nothing Then
                _field.Tag = _tagCode
                If _owner._explicitTags.Contains(_tagCode) Then
                    _field.IsHot = True
                ElseIf _tagCode = TagCode.SortAlbum Then
                    _field.SetValue(_owner._editFile.GetSortOverride(_tagCode, _owner._albumSortOverrides), _hint)
                Else
                    _field.SetValue(_owner._editFile.GetSortOverride(_tagCode, _owner._sortOverrides), _hint)
                End If
                If Not _owner._multipleTracks Then
                    _field.SetSuggestions(Nothing)
                Else
                    _field.SetSuggestions(DragDropUtil.GetValues(_owner._selectedTracks, _tagCode))
                End If
                ' Text is drawn in the normal input colour when the file holds a value for the tag
                ' or the box is hot. Otherwise it uses the faded colour with factor 0.5.
                _field._themeSet.Palette.ForeColor = If(_owner._editFile.HasTagValue(_tagCode) OrElse _field.IsHot, BarImageRenderer.SkinColors.Editor.Input.Palette.ForeColor, BarImageRenderer.SkinColors.Editor.Input.Palette.Faded(0.5))
                _field.PrepareContent()
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Carries a value and tag code so they can be applied to a checkbox/control pair. ApplyValue
    ''' fits the ControlHandler delegate.
    ''' </summary>
    Friend NotInheritable Class TagValueApplier
        Public _sourceControl As Control
        Public _value As String
        Public _tagCode As TagCode
        Public _owner As TagEditorPanel2

        ''' <summary>
        ''' Ticks the pair's checkbox unless that checkbox raised the change, then marks the control
        ''' as edited, shows the value and writes it to the owner's _editFile.
        ''' </summary>
        Friend Sub ApplyValue(checkBox As CheckBoxControl2, control As TooltipControl)
            If checkBox IsNot _sourceControl Then
                checkBox.Checked = True
            End If
            control.State = ArtworkRenderer.Edited
            control.Text = _value
            _owner._editFile.SetTagValue(_tagCode, _value)
        End Sub
    End Class

    ''' <summary>
    ''' Records the panel's load version at the start of an artwork load.
    ''' </summary>
    Friend NotInheritable Class LoadContext
        Public _expectedVersion As Integer
        Public _owner As TagEditorPanel2

        ''' <summary>
        ''' Copies only the expected version. _owner stays Nothing and has to be set before
        ''' CompleteIfCurrent runs.
        ''' </summary>
        Public Sub New(other As LoadContext)
            If other IsNot Nothing Then
                _expectedVersion = other._expectedVersion
            End If
        End Sub

        ''' <summary>
        ''' Applies the artwork results only when _owner._loadVersion still equals the version
        ''' recorded here. If the version has moved on, nothing is changed.
        ''' </summary>
        Friend Sub CompleteIfCurrent()
            If _owner._loadVersion = _expectedVersion Then
                _owner.UpdateArtworkText()
                _owner.SetArtwork(_owner._artwork)
                _owner._artworkPanel.EnabledFlag = True
                _owner._artworkPanel.UseWaitCursor = False
                _owner.RebuildPictureItems()
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Passed to the post-save refresh: it records which tracks were saved and whether the sort
    ''' cache must be reset.
    ''' </summary>
    Friend NotInheritable Class SaveState
        Public _tracks As IList(Of MediaFile)
        Public _refreshLibrary As Boolean
        Public _updateInvoker As MethodInvoker

        ''' <summary>
        ''' Copies the track list reference and the refresh flag but not _updateInvoker, so a copy
        ''' builds its own invoker on first use.
        ''' </summary>
        Public Sub New(other As SaveState)
            If other IsNot Nothing Then
                _tracks = other._tracks
                _refreshLibrary = other._refreshLibrary
            End If
        End Sub

        ''' <summary>
        ''' Builds the UpdateTracks invoker on the first call and reuses it afterwards. It runs the
        ''' invoker on the UI thread, then resets the sort cache when _refreshLibrary is set.
        ''' Exceptions from any step end the method without being raised.
        ''' </summary>
        Friend Sub RefreshTracks()
            Try
                Dim invoker As MethodInvoker
                If _updateInvoker IsNot Nothing Then
                    invoker = _updateInvoker
                Else
                    invoker = New MethodInvoker(Sub() Program.UpdateTracks(_tracks, TagCode.None, False))
                    _updateInvoker = invoker
                End If
                Program.InvokeOnUi(invoker)
                If _refreshLibrary Then
                    Settings.SortMappingSettings.ResetSortCache()
                End If
            Catch ex As Exception
            End Try
        End Sub
    End Class

    Private Delegate Sub FieldPairHandler(firstField As TextBoxControl, firstTag As TagCode, secondField As TextBoxControl, secondTag As TagCode)
    Private Delegate Sub FieldPairUpdateHandler(firstField As TextBoxControl, firstTag As TagCode, secondField As TextBoxControl, secondTag As TagCode)
    Public Delegate Sub LyricsCallback(text As String)
    ''' <summary>
    ''' Signature matched by TagValueApplier.ApplyValue.
    ''' </summary>
    Private Delegate Sub ControlHandler(checkBox As CheckBoxControl2, control As TooltipControl)
End Class
