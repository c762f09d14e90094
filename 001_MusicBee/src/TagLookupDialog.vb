' A tag editor window that wraps an editor panel and adds its own Closing and Closed events, save,
' refresh and track navigation controls, and an auto-tag drop-down menu. ShowFor is the entry
' point: it stores the source grid and files, enables controls from the files' properties and the
' lookup mode, then shows the window. A user close is always cancelled; instead, the editor is
' cleared and Closed is raised, so the same instance is reused. Navigation goes through
' Source.SelectAdjacent, which relies on Source also being a TooltipControl.
Imports System.ComponentModel
Imports MusicBee.Media

Partial Friend NotInheritable Class TagLookupDialog

    Public Delegate Sub ClosedHandler(sender As Object, e As EventArgs)
    Public Delegate Sub ClosingHandler(sender As Object, e As CancelEventArgs)

    ''' <summary>
    ''' Shadows Form's events, so subscribers see the dialog's own cancellable close protocol rather
    ''' than the form's.
    ''' </summary>
    Public Shadows Event Closing As ClosingHandler
    Public Shadows Event Closed As ClosedHandler

    Public Source As IGridSource
    Public Tracks As IList(Of MediaFile)

    Private Shared ReadOnly lookupImage As Bitmap
    Private Shared ReadOnly lookupImageSelected As Bitmap
    Private Shared ReadOnly autoTagImage As Bitmap
    Private Shared ReadOnly autoTagImageSelected As Bitmap

    Private identifyTrackItem As ScreenAwareMenuItem
    Private updateTagsItem As ScreenAwareMenuItem
    Private updateArtworkItem As ScreenAwareMenuItem
    Private updateLyricsItem As ScreenAwareMenuItem
    Private inferTagsItem As ScreenAwareMenuItem

    ''' <summary>
    ''' Builds normal and selected variants of the lookup and auto-tag icons, tinted from the skin's
    ''' dialog background and highlight colours blended at 0.9.
    ''' </summary>
    Shared Sub New()
        Dim tint As Color = BarImageRenderer.SkinColors.Theme.Dialog.Background.Blend(0.9)
        lookupImage = ImageLoader.TintImage(IconResources.LookupIcons(0), tint)
        autoTagImage = ImageLoader.TintImage(IconResources.AutoTagIcons(0), tint)
        tint = BarImageRenderer.SkinColors.Theme.Dialog.Highlight.Blend(0.9)
        lookupImageSelected = ImageLoader.TintImage(IconResources.LookupIcons(0), tint)
        autoTagImageSelected = ImageLoader.TintImage(IconResources.AutoTagIcons(0), tint)
    End Sub

    ''' <summary>
    ''' Only user-initiated closes are handled. A Closing subscriber can veto the close; otherwise
    ''' the close is still cancelled, the owner is reactivated, the editor is reset, and Closed is
    ''' raised.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If e.CloseReason = CloseReason.UserClosing Then
            Dim args As New CancelEventArgs()
            RaiseEvent Closing(Me, args)
            If args.Cancel Then
                Me.Focus()
                e.Cancel = True
                Return
            End If
            If Owner IsNot Nothing Then
                Owner.Activate()
            End If
            e.Cancel = True
            editorPanel.SetDirty(False)
            editorPanel.StopBackgroundWork()
            editorPanel.Clear()
            RaiseEvent Closed(Me, EventArgs.Empty)
        End If
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        ' Paints the form before the editor panel is added.
        Me.Update()
        Me.Controls.Add(editorPanel)
        editorPanel.ShowMusicianCreditsHint()
    End Sub

    Public Function CanSave() As Boolean
        Return editorPanel.HasChanges()
    End Function

    Private Sub SetControlsEnabled(enabled As Boolean)
        editorPanel.SetActive(enabled)
        refreshButton.Enabled = enabled
        lookupButton.Enabled = enabled
        editButton.Enabled = enabled
        autoTagButton.Enabled = enabled
    End Sub

    ''' <summary>
    ''' Editing is disabled if any file has a playback range or is a URL, or if the application is
    ''' read-only. An empty or null file list clears the editor and disables saving.
    ''' </summary>
    Public Sub ShowFor(parentForm As Form, source As IGridSource, mode As LookupMode, files As IList(Of MediaFile))
        Me.Source = source
        Tracks = files
        dockButton.Visible = parentForm Is Program.MainWindow
        ' Only assigns TopMost when it differs from the parent's value.
        If parentForm.TopMost <> TopMost Then
            TopMost = parentForm.TopMost
        End If
        Dim canLookup As Boolean
        If files Is Nothing OrElse files.Count = 0 Then
            SetControlsEnabled(False)
            editorPanel.Clear()
            saveButton.EnabledFlag = False
        Else
            Dim editable As Boolean = True
            For i As Integer = 0 To files.Count - 1
                If files(i).HasPlaybackRange() OrElse files(i).Path.GetPathKind() = FileKind2.Url Then
                    editable = False
                End If
            Next
            SetControlsEnabled(editable AndAlso Not AppEnvironment.IsReadOnly)
            LoadTracks(mode = LookupMode.Edit)
            editButton.Enabled = editButton.Enabled AndAlso editorPanel.IsTagEditable()
        End If
        ' Locked mode disables previous/next; other modes re-enable them only when they are
        ' currently disabled.
        If mode = LookupMode.Locked Then
            previousButton.SetEnabled(False)
            nextButton.SetEnabled(False)
        ElseIf Not previousButton.GetEnabled() Then
            previousButton.SetEnabled(True)
            nextButton.SetEnabled(True)
        End If
        Me.Text = editorPanel.GetDisplayTitle()
        ' An owned window is just made visible again; otherwise Show(parentForm) sets the owner on
        ' first display.
        If Owner IsNot Nothing Then
            If Not Me.Visible Then
                MyBase.Show()
            End If
        Else
            Show(parentForm)
        End If
        If mode = LookupMode.Edit Then
            editorPanel.Focus()
        End If
        canLookup = editorPanel.IsActive()
        If files IsNot Nothing Then
            For Each file As MediaFile In files
                ' AndAlso binds tighter than OrElse here, so lookup is blocked by any video, or by
                ' a container format whose tags cannot be written.
                If file.Category = MediaKind.Video OrElse TagReader.IsContainerFormat(file) AndAlso Not TagReader.CanWriteTags(file.Path) Then
                    canLookup = False
                    Exit For
                End If
            Next
        End If
        lookupButton.Enabled = canLookup
        ' Auto-tag additionally needs a single file or the editor's album-file flag.
        canLookup = canLookup AndAlso (files.Count = 1 OrElse editorPanel._isAlbumFile)
        autoTagButton.Enabled = canLookup
        closeButton.Text = Localiser.CloseText
        saveButton.EnabledFlag = editorPanel.IsActive()
    End Sub

    ''' <summary>
    ''' Previous/next and refresh apply only when exactly one track is shown; refresh also requires
    ''' an active editor.
    ''' </summary>
    Private Sub LoadTracks(focus As Boolean)
        tagErrorProvider.SetError(saveButton, "")
        editorPanel.ShowFiles(Tracks, focus, False)
        If Tracks.Count = 1 Then
            previousButton.EnabledFlag = True
            nextButton.EnabledFlag = True
            refreshButton.Enabled = editorPanel.IsActive()
        Else
            previousButton.EnabledFlag = False
            nextButton.EnabledFlag = False
            refreshButton.Enabled = False
        End If
        saveButton.EnabledFlag = editorPanel.IsActive()
    End Sub

    ''' <summary>
    ''' Saving is attempted only after every child panel of the editor agrees to close.
    ''' </summary>
    Public Function TrySave() As Boolean
        Dim saved As Boolean
        If Not editorPanel.CloseChildPanels() Then
            saved = False
        Else
            saved = editorPanel.SaveTags(True, True)
        End If
        Return saved
    End Function

    Public Function CloseWithResult(askUser As Boolean) As DialogResult
        ' Passes No as the default when the dialog's result is Cancel, and Yes otherwise.
        Return editorPanel.ConfirmDiscardChanges(askUser, If(DialogResult = DialogResult.Cancel, DialogResult.No, DialogResult.Yes))
    End Function

    ''' <summary>
    ''' Restores the close button label that OnTagsChanged switched to the cancel text.
    ''' </summary>
    Public Sub ResetTags()
        editorPanel.CommitChanges()
        closeButton.Text = Localiser.CloseText
    End Sub

    Public Sub SetTracks(files As IList(Of MediaFile))
        editorPanel.RefreshIfOverlapping(files)
    End Sub

    Public Sub ClearPending()
        editorPanel.RefreshLayout()
    End Sub

    Protected Overrides Sub OnLocationChanged(e As EventArgs)
        ' Persists every move under "Tag.Location".
        DialogStateStore.SetState(Of Point)("Tag.Location", Location)
    End Sub

    Protected Overrides Sub OnClick(e As EventArgs)
        Me.Focus()
        MyBase.OnClick(e)
    End Sub

    Protected Overrides Function ProcessDialogKey(keyData As Keys) As Boolean
        Dim handled As Boolean
        ' Alt+Up or Alt+Left go to the previous track, Alt+Down or Alt+Right to the next; all
        ' other keys go to the base handling.
        If keyData = (Keys.Alt Or Keys.Up) OrElse keyData = (Keys.Alt Or Keys.Left) Then
            NavigateTrack(-1)
            handled = True
        ElseIf keyData = (Keys.Alt Or Keys.Down) OrElse keyData = (Keys.Alt Or Keys.Right) Then
            NavigateTrack(1)
            handled = True
        Else
            handled = MyBase.ProcessDialogKey(keyData)
        End If
        Return handled
    End Function

    Private Sub OnPreviousClick(sender As Object, e As EventArgs)
        NavigateTrack(-1)
    End Sub

    Private Sub OnNextClick(sender As Object, e As EventArgs)
        NavigateTrack(1)
    End Sub

    ''' <summary>
    ''' The adjacent track is selected only if the editor can be activated. PlayerHost is set to the
    ''' source for the duration of the call and cleared in Finally, even if SelectAdjacent throws.
    ''' DirectCast throws if Source is not a TooltipControl.
    ''' </summary>
    Public Sub NavigateTrack(direction As Integer)
        If editorPanel.TryActivate() Then
            Program.PlayerHost = DirectCast(Source, TooltipControl)
            Try
                Source.SelectAdjacent(direction)
            Finally
                Program.PlayerHost = Nothing
            End Try
        End If
        editorPanel.ClickFocusedControl()
    End Sub

    ''' <summary>
    ''' On a failed save the dialog stays open and its pending state is committed through ResetTags.
    ''' </summary>
    Private Sub OnSaveClick(sender As Object, e As EventArgs)
        Me.Cursor = Cursors.WaitCursor
        Try
            If Not editorPanel.CloseChildPanels() Then
                Return
            End If
            If editorPanel.SaveTags(True, False) Then
                Close()
                Return
            End If
            ResetTags()
        Finally
            ' Close may dispose the form, so the cursor is restored only on a live form.
            If Not Me.IsDisposed Then
                Me.Cursor = Cursors.Default
            End If
        End Try
    End Sub

    Private Sub OnCloseClick(sender As Object, e As EventArgs)
        Close()
    End Sub

    Private Sub OnRefreshClick(sender As Object, e As EventArgs)
        Me.Cursor = Cursors.WaitCursor
        Try
            ' Replaces the track list with a single track, re-fetched from the library by the
            ' first track's path, and reloads it without focusing the editor.
            Tracks = New MediaFile() {TrackLibrary.GetTrack(Tracks(0).Path)}
            LoadTracks(False)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub OnAutoTagDropDownOpening(sender As Object, e As EventArgs)
        ' The menu is built lazily on the first opening, and its check marks are synced from the
        ' settings only at that moment; after that, the click handlers keep them in step.
        If autoTagButton.DropDownItems.Count = 0 Then
            CreateAutoTagMenu()
            identifyTrackItem.Checked = TagSettings.AutoTagSettings.IdentifyTrack
            updateTagsItem.Checked = TagSettings.AutoTagSettings.RetrieveTags
            updateArtworkItem.Checked = TagSettings.AutoTagSettings.RetrieveArtwork
            updateLyricsItem.Checked = TagSettings.AutoTagSettings.RetrieveLyrics
        End If
    End Sub

    Private Sub OnLookupClick(sender As Object, e As EventArgs)
        editorPanel.ShowWebLookup()
    End Sub

    Private Sub OnUpdateArtworkClick(sender As Object, e As EventArgs)
        TagSettings.AutoTagSettings.RetrieveArtwork = Not TagSettings.AutoTagSettings.RetrieveArtwork
        updateArtworkItem.Checked = TagSettings.AutoTagSettings.RetrieveArtwork
    End Sub

    Private Sub OnInferTagsClick(sender As Object, e As EventArgs)
        editorPanel.InferTagsFromFileName()
    End Sub

    Private Sub OnRequestCloseClick(sender As Object, e As EventArgs)
        editorPanel.RequestClose(True)
    End Sub

    Private Sub OnMenuClick(sender As Object, e As EventArgs)
        editorPanel.ShowContextMenu()
    End Sub

    Private Sub SetSaveError(message As String)
        tagErrorProvider.SetError(saveButton, message)
    End Sub

    Private Sub OnTagsChanged(sender As Object, e As EventArgs)
        closeButton.Text = Localiser.CancelText
    End Sub

    ''' <summary>
    ''' Each toggle item flips its auto-tag setting and then mirrors the new value in its check
    ''' mark. The lambdas read the item fields at click time, after those fields have been assigned.
    ''' </summary>
    Private Sub CreateAutoTagMenu()
        identifyTrackItem = New ScreenAwareMenuItem(Localiser.GetText("Tag.menu.IT(aSS", "Identify Track (by analysing Sound Signature)"), New EventHandler(Sub(sender As Object, e As EventArgs)
                                                                                                                                                            TagSettings.AutoTagSettings.IdentifyTrack = Not TagSettings.AutoTagSettings.IdentifyTrack
                                                                                                                                                            identifyTrackItem.Checked = TagSettings.AutoTagSettings.IdentifyTrack
                                                                                                                                                        End Sub)) With {.ToolTipText = Localiser.GetText("Tag.help.Iatbaidss", "Identifies a track by analysing its' digital sound signature")}
        updateTagsItem = New ScreenAwareMenuItem(Localiser.GetText("Tag.menu.UpTa", "Update Tags"), New EventHandler(Sub(sender As Object, e As EventArgs)
                                                                                                                       TagSettings.AutoTagSettings.RetrieveTags = Not TagSettings.AutoTagSettings.RetrieveTags
                                                                                                                       updateTagsItem.Checked = TagSettings.AutoTagSettings.RetrieveTags
                                                                                                                   End Sub))
        updateArtworkItem = New ScreenAwareMenuItem(Localiser.GetText("Tag.menu.UAfW", "Update Artwork from Web"), New EventHandler(AddressOf OnUpdateArtworkClick))
        updateLyricsItem = New ScreenAwareMenuItem(Localiser.GetText("Tag.menu.ULfW", "Update Lyrics from Web"), New EventHandler(Sub(sender As Object, e As EventArgs)
                                                                                                                                     TagSettings.AutoTagSettings.RetrieveLyrics = Not TagSettings.AutoTagSettings.RetrieveLyrics
                                                                                                                                     updateLyricsItem.Checked = TagSettings.AutoTagSettings.RetrieveLyrics
                                                                                                                                 End Sub))
        inferTagsItem = New ScreenAwareMenuItem(Localiser.GetText("Tag.menu.ITfF", "Infer Tags from Filename"), New EventHandler(AddressOf OnInferTagsClick))
        autoTagButton.DropDownItems.AddRange(New ToolStripItem() {identifyTrackItem, updateTagsItem, updateArtworkItem, updateLyricsItem, New ToolStripSeparator(), inferTagsItem})
    End Sub

    Private Sub OnDockClick(sender As Object, e As EventArgs)
        ' Switches the tag editor's placement to the content pane, then reruns the EditReopen
        ' command so it opens there.
        SettingsHub.MainFormSettings.TagEditorDock = PanelPlacement.ContentPane
        Program.CommandRouter.ExecuteCommand(MusicBee.ApplicationCommand.EditReopen, Nothing, Nothing)
    End Sub

End Class
