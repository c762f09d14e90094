' Handles the pictures, lyrics and file settings tabs of a tag editor panel. On the pictures tab,
' each artwork row is a panel whose Tag is an index into _loadedNodes. AddOrUpdatePicture and
' OnPictureReload both go through TryApplyPicture, which appends or replaces a node and, on an
' add, creates the next empty row. The lyrics and settings tabs share a lifecycle: Init builds and
' wires the controls into an array, Attach moves them onto the tab once, Reset clears them, Load
' fills them from _currentTrack, and Dispose frees them only if they were never attached. Edits
' are written into _currentTrack tags and flagged with SetDirty; with several tracks selected, the
' row checkboxes start cleared and handlers tick them when a value changes.
Partial Friend NotInheritable Class TagEditorPanel2
    Inherits ThemedUserControl

#Region "Pictures Tab"
    Private Sub OnPictureButtonClick(ByVal sender As Object, ByVal e As EventArgs)
        ' The same handler serves both actions of a row. The caption of its action button holds
        ' the mode: "Add" on an empty row, and "Delete" once TryApplyPicture has filled the row.
        Dim addButton As MessageButton = DirectCast(sender, MessageButton)
        Dim enclosingPanel As Control = addButton.Parent

        ' The caption is compared against the localised text, so the caption and this comparison
        ' must come from the same Localiser key.
        If addButton.Text = Localiser.GetText("Tag.btn.Add", "Add") Then
            'Add
            Using ofd As New OpenFileDialog()
                ofd.Filter = "All image files|*.bmp;*.gif;*.jpg;*.jpeg;*.jpe;*.jfif;*.jif;*.png"
                ' The dialog opens in the folder of the first selected track, which is where
                ' folder artwork for that track would normally sit.
                ofd.InitialDirectory = CStr(_firstTrack.Path.GetDirectory())
                If ofd.ShowDialog(Me) = DialogResult.OK Then
                    Dim file As New FilePath2(ofd.FileName)
                    Dim picture As ByteBuffer = ImageLoader.LoadImage(file)

                    ' AddOrUpdatePicture returns Nothing when TryAddArtwork rejects the image. In
                    ' that case the image box keeps its old picture and tooltip.
                    Dim retv As PictureInfo = Me.AddOrUpdatePicture(enclosingPanel, picture, file, Nothing)
                    If retv IsNot Nothing Then
                        DirectCast(enclosingPanel.Controls.Item("picture"), ImageBox).SetImageData(picture)
                        DirectCast(enclosingPanel.Controls.Item("picture"), ImageBox).TooltipText = ArtworkService2.BuildArtworkDescription(Me._firstTrack, retv.Descriptor, picture, Nothing)
                    End If
                End If
            End Using
        Else
            'Delete
            Dim pictureIndex As Integer = CInt(enclosingPanel.Tag)
            ' The panel Tag is an index into _loadedNodes. This works because deleted nodes are
            ' blanked in place further down rather than removed, so the indexes of the other rows
            ' stay valid.
            Dim pictureData As PictureInfo = Me._loadedNodes(pictureIndex)

            ' The user is asked to confirm unless the file is already queued for deletion and the
            ' descriptor is linked to an organised copy. Only that combination skips the prompt;
            ' every other case reaches ConfirmDeleteArtwork.
            If Not Me._filesToDelete.Contains(pictureData.Descriptor.GetFilePath()) OrElse (pictureData.Descriptor.Flags And ArtworkSource2.LinkToOrganisedCopy) <> ArtworkSource2.LinkToOrganisedCopy Then
                Select Case ArtworkService.ConfirmDeleteArtwork(Me._currentTrack, pictureData)
                    Case DialogResult.Cancel
                        ' Cancel leaves the method before any node, panel or dirty flag is
                        ' touched, so the row stays exactly as it was.
                        Return
                    Case DialogResult.Yes
                        ' Folder thumbnails queue the track's folder image from TempFiles for
                        ' deletion instead of the descriptor's own path.
                        If (pictureData.Descriptor.Flags And ArtworkSource2.FolderThumb) = ArtworkSource2.FolderThumb Then
                            Me._filesToDelete.Add(TempFiles.GetFolderImage(Me._currentTrack))
                        Else
                            Me._filesToDelete.Add(pictureData.Descriptor.GetFilePath())
                        End If
                    Case DialogResult.No
                        ' Answering No keeps the file on disk. For an organised-copy link it only
                        ' records that the link was dropped; AddOrUpdatePicture clears that mark
                        ' again if a linked picture is later applied.
                        If (pictureData.Descriptor.Flags And ArtworkSource2.LinkToOrganisedCopy) = ArtworkSource2.LinkToOrganisedCopy Then
                            Me._organisedCopyUnlinked = True
                        End If
                    Case Else
                        'do nothing
                End Select
            End If

            ' Removing an embedded picture changes the file's tag data, so it is recorded
            ' separately from deleting external files.
            If pictureData.Descriptor.IsEmbedded() Then
                Me._embeddedArtworkChanged = True
            End If

            ' The node is blanked, with no data and no source flags, instead of being removed,
            ' which keeps every later panel's Tag index pointing at its own node.
            Me._loadedNodes(pictureIndex).Data = Nothing
            Me._loadedNodes(pictureIndex).Descriptor.Flags = ArtworkSource2.None

            Me._picturesPanel.SuspendLayout()
            Me._picturesPanel.Controls.Remove(enclosingPanel)
            ' Scrolling is reset and the remaining rows are restacked from the top, each placed
            ' directly below the previous one. For example, rows 120 and 120 pixels tall land at
            ' Y=0 and Y=120, and the scroll height becomes 240.
            Me._picturesPanel.ScrollOffset = 0
            Dim newPos As New Point(0, 0)
            For Each panel As Control In Me._picturesPanel.Controls
                panel.Location = newPos
                newPos.Y += panel.Height
            Next
            Me._picturesPanel.ResumeLayout()
            Me._picturesPanel.ScrollHeight = newPos.Y

            Me.SetPictureEditing(True)

            'Need to change which picture control is linked?
            If pictureIndex = Me._primaryPictureIndex Then
                Me._primaryPictureControl = Nothing
                Me._primaryPicture = Nothing
                Me._primaryPictureIndex = 0

                Dim cl As Control
                Dim pd As PictureInfo
                For Each cl In Me._picturesPanel.Controls
                    Dim clIndex As Integer = CInt(cl.Tag)
                    ' A row whose index equals the node count is taken as the ultrathumb row. It
                    ' is selected but the loop continues, so any later row with real picture data
                    ' replaces it and ends the search.
                    If clIndex = Me._loadedNodes.Count Then
                        'we have an ultrathumb
                        Me._primaryPicture = Nothing
                        Me._primaryPictureIndex = CInt(Me._loadedNodes.Count)
                        Me._primaryPictureControl = cl
                        DirectCast(cl.Controls.Item("primaryCheckBox"), CheckBoxControl2).Checked = True
                    Else
                        pd = Me._loadedNodes(clIndex)
                        ' Rows blanked by earlier deletions have no data, so they are skipped
                        ' here.
                        If pd.Data.HasData() Then
                            'we have a regular picture
                            Me._primaryPicture = pd
                            Me._primaryPictureIndex = clIndex
                            Me._primaryPictureControl = cl
                            DirectCast(cl.Controls.Item("primaryCheckBox"), CheckBoxControl2).Checked = True
                            Exit For
                        End If
                    End If
                Next

                ' SetArtwork receives Nothing when only the ultrathumb row, or no row at all, was
                ' found.
                Me.SetArtwork(Me._primaryPicture)

                Me._artworkCheckBox.Checked = True
            End If

            'Need to add a new pic control?
            If Me._picturesPanel.Controls.Count = 0 Then
                Me.AddPicturePanel(Nothing)
                DirectCast(Me._picturesPanel.Controls.Item(0).Controls.Item("actionButton"), MessageButton).Text = Localiser.GetText("Tag.btn.Add", "Add")
                Me._picturesPanel.ScrollHeight = Me._pictureSpacing
            End If
        End If

        ' This is reached after both branches, including when the file dialog is closed without a
        ' file. Only the Cancel answer to the delete prompt returns before it.
        Me.SetDirty(True)
    End Sub

    Private Sub OnPictureReload(ByVal sender As Object, ByVal e As EventArgs)
        Dim enclosingPanel As Control = DirectCast(sender, MessageButton).Parent
        Dim picture As PictureInfo = Me._loadedNodes(CInt(enclosingPanel.Tag))
        Dim file As FilePath2
        ' A file path is passed only when the descriptor is linked to its source. Otherwise
        ' FilePath2.Empty is passed and the stored picture data is re-applied to the same row.
        If (picture.Descriptor.Flags And ArtworkSource2.LinkToSource) <> ArtworkSource2.LinkToSource Then
            file = FilePath2.Empty
        Else
            file = picture.Descriptor.GetFilePath()
        End If
        Me.TryApplyPicture(enclosingPanel, picture, file, Nothing, False)
    End Sub

    ''' <summary>
    ''' Applies picture bytes to a row, creating a node when the row's index is not yet in
    ''' _loadedNodes. On rejection, an existing node gets its previous data back and Nothing is
    ''' returned; on success, the node is returned and context.Source is set to its data.
    ''' </summary>
    Private Function AddOrUpdatePicture(ByVal panel As Control, ByVal picture As ByteBuffer, ByVal file As FilePath2, ByVal context As QueryContext) As PictureInfo

        Dim retv As PictureInfo
        Dim index As Integer = CInt(panel.Tag)

        ' An index at or past the end means the row has no node yet, for example the empty row
        ' under the last picture.
        If index >= Me._loadedNodes.Count Then
            retv = Nothing
        Else
            retv = Me._loadedNodes(index)
        End If

        Dim oldPic As ByteBuffer
        If retv Is Nothing Then
            oldPic = Nothing
            ' A new node on the primary picture row is typed as the ultrathumb; any other new node
            ' starts with an Unknown picture type.
            If panel Is Me._primaryPictureControl Then
                retv = New PictureInfo(PictureType.Ultrathumb, picture)
            Else
                retv = New PictureInfo(PictureType.Unknown, picture)
            End If
        Else
            ' The old bytes are kept so that the node can be restored if TryApplyPicture rejects
            ' the new ones.
            oldPic = retv.Data
            retv.Data = picture
        End If

        Dim res As Boolean = Me.TryApplyPicture(panel, retv, file, context, False)

        'revert?
        If Not res Then
            retv.Data = oldPic
        Else
            If context IsNot Nothing Then
                context.Source = retv.Data
            End If

            ' Applying a picture that links to an organised copy undoes an earlier unlink recorded
            ' by the delete handler.
            If (retv.Descriptor.Flags And ArtworkSource2.LinkToOrganisedCopy) = ArtworkSource2.LinkToOrganisedCopy Then
                _organisedCopyUnlinked = False
            End If
        End If

        If res Then
            AddOrUpdatePicture = retv
        Else
            AddOrUpdatePicture = Nothing
        End If
    End Function

    ''' <summary>
    ''' Validates the picture through ArtworkService.TryAddArtwork, then either appends it as a new
    ''' node with a fresh empty row or replaces the node at the row's index. It returns False with
    ''' nothing changed if validation fails. The wait cursor is reset in Finally on every exit,
    ''' including the early return.
    ''' </summary>
    Private Function TryApplyPicture(ByVal panel As Control, ByVal picture As PictureInfo, ByVal file As FilePath2, ByVal context As QueryContext, ByVal forceAdd As Boolean) As Boolean
        Me.Cursor = Cursors.WaitCursor
        Try
            Dim addButton As MessageButton = DirectCast(panel.Controls.Item("actionButton"), MessageButton)
            Dim saveToButton As MessageButton = DirectCast(panel.Controls.Item("saveToButton"), MessageButton)

            ' The row counts as an add when forced, or when its button still says Add and its
            ' save-to button is disabled. That is the state AddPicturePanel leaves an empty row in
            ' until this method enables it.
            Dim isAdd As Boolean = forceAdd OrElse (addButton.Text = Localiser.GetText("Tag.btn.Add", "Add") AndAlso Not saveToButton.GetEnabled())
            Dim isUltraThumb As Boolean = (panel Is Me._primaryPictureControl)
            Dim index As Integer = CInt(panel.Tag)
            ' This records whether an existing embedded picture is being replaced, so the effect
            ' on the embedded tag can be checked after TryAddArtwork has run.
            Dim isDataChange As Boolean = picture.Descriptor.IsEmbedded() AndAlso Not isAdd

            ' TryAddArtwork is given -1 for a new picture and the row's node index for a
            ' replacement.
            If Not ArtworkService.TryAddArtwork(Me.FindForm(), Me._currentTrack, picture, file, If(isAdd, -1, index), context) Then
                Return False
            End If

            ' An empty node list is also treated as an add, because there is no slot at the row's
            ' index to replace.
            If isAdd OrElse Me._loadedNodes.Count = 0 Then
                'adding new pic
                Me._loadedNodes.Add(picture)
                DirectCast(panel.Controls.Item("pictureCategoryLabel"), CheckBoxControl2).SetEnabled(True)
                Dim categoryControl As ComboBoxControl = DirectCast(panel.Controls.Item("pictureCategory"), ComboBoxControl)
                categoryControl.Text = PictureInfo.GetPictureTypeName(picture.Descriptor.Type)
                categoryControl.SetEnabled(True)
                DirectCast(panel.Controls.Item("primaryCheckBox"), CheckBoxControl2).SetEnabled(True)
                DirectCast(panel.Controls.Item("pictureLine"), StaticStateControl).SetEnabled(True)

                Me.AddPicturePanel(Nothing)
                ' The scroll height is recomputed as rows times spacing, so 3 rows at a spacing of
                ' 110 give 330.
                Me._picturesPanel.ScrollHeight = Me._picturesPanel.Controls.Count * _pictureSpacing

                saveToButton.SetEnabled(True)
                addButton.Text = Localiser.GetText("Tag.btn.Delete", "Delete")
            Else
                'editing existing pic
                Me._loadedNodes(index) = picture
            End If

            Me.RefreshArtworkStore()

            If Me._multipleTracks Then
                Me.SetPictureEditing(True)
            End If

            ' Applying to the primary row also makes this picture the displayed artwork and ticks
            ' the artwork checkbox so that it will be saved.
            If isUltraThumb Then
                'editing ultrathumb button
                Me._artworkCheckBox.Checked = True
                Me._primaryPicture = picture
                Me.SetArtwork(Me._primaryPicture)
            End If

            ' If a picture that was embedded is no longer embedded after TryAddArtwork, the
            ' embedded artwork in the file has changed.
            If isDataChange AndAlso Not picture.Descriptor.IsEmbedded() Then
                Me._embeddedArtworkChanged = True
            End If

            Me.SetDirty(True)
        Finally
            Me.Cursor = Cursors.Default
        End Try

        Return True
    End Function

#End Region

#Region "Lyrics Tab"
    ''' <summary>
    ''' Builds and wires the lyrics controls. They are only stored in _lyricsControls here;
    ''' AttachLyricsControls puts them on the tab. Both flags are cleared so that the first
    ''' LoadLyrics reads the track.
    ''' </summary>
    Private Sub InitLyricsControls()

        Me._lyricsLoaded = False
        Me._lyricsModified = False

        ' In the same-tab layout, the lyricist controls join the sort list of the main tag
        ' controls, and the lyrics tab gets no index or caption of its own.
        If Me._placement = PanelPlacement.SameTab Then
            Me._sortControlList.AddRange(New TooltipControl() {Me._lyricistCheckBox, Me._lyricistTextBox})
        Else
            Me._lyricsTab.TabIndex = 3
            Me._lyricsTab.Text = Localiser.GetText("Tag.ctl.Lyrics  ", "Lyrics  ")
        End If

        Me._lyricistCheckBox.Tag = MusicBee.Media.TagCode.Lyricist
        Me._lyricistCheckBox.Text = Localiser.GetText("Tag.ctl.lyricist:", "lyricist:")

        Me._lyricistTextBox.AutoCompleteEnabled = True
        Me._lyricistTextBox.AutoCompleteStyle = AutoCompleteMode.Suggest
        Me._lyricistTextBox.Tag = MusicBee.Media.TagCode.Lyricist
        Me._lyricistTextBox.TabIndex = 2

        Me._unsyncButton.Text = Localiser.GetText("Tag.ctl.unsynchroni", "unsynchronised")
        AddHandler Me._unsyncButton.Click, AddressOf Me.OnUnsyncClick
        Me._syncButton.Text = Localiser.GetText("Tag.ctl.syly", "synchronised lyrics")
        ' The synchronised button shows the track's synchronised lyrics tag with newlines
        ' normalised. OnUnsyncClick does the same with the plain lyrics tag.
        AddHandler Me._syncButton.Click, Sub(sender As Object, e As EventArgs)
                                             Me._lyricsTextBox.Text = TextUtilities.NormalizeNewlines(Me._currentTrack.GetTagValue(MusicBee.Media.TagCode.SynchronisedLyrics))
                                         End Sub

        Me._lyricsCheckBox.Text = Localiser.GetText("Sys.ctl.F2A42B33", "lyrics:")
        Me._lyricsCheckBox.SetEnabled(False)
        Me._lyricsTextBox.Multiline = True
        Me._lyricsTextBox.TabIndex = 5
        ' The lyrics box accepts at most 65536 characters.
        Me._lyricsTextBox.MaxTextLength = 65536
        Me._lyricsTextBox.MarkSuppressed()

        Me._noLyricsCheckBox.Text = Localiser.GetText("Tag.ctl.maasNoly", "mark as having no lyrics")
        Me._noLyricsCheckBox.TabIndex = 10

        Me._searchInternetButton.Text = Localiser.GetText("Main.menu.SeIn", "Search Internet")
        Me._searchInternetButton.Font = Fonts.SmallFont

        Me._lyricsControls = New TooltipControl() {Me._searchInternetButton, Me._noLyricsCheckBox, Me._lyricistTextBox, Me._lyricistCheckBox, Me._unsyncButton, Me._syncButton, Me._lyricsTextBox, Me._lyricsCheckBox}

        AddHandler Me._lyricistTextBox.Enter, AddressOf Me.OnLyricistEnter
        ' Lyricist edits are written to the track only when validation reports an accepted change.
        Me._lyricistTextBox.AddValidatedHandler(Sub(sender As Object, e As TrackChangedEventArgs)
                                                    If e.IsChanged(ValidationFlag.Ok) Then
                                                        Me.ApplyTagValue(MusicBee.Media.TagCode.Lyricist, Me._lyricistTextBox.Text)
                                                    End If
                                                End Sub)
        Me._lyricistTextBox.AddListButtonHandler(AddressOf Me.OnLyricistChanged)

        AddHandler Me._lyricsCheckBox.Click, AddressOf Me.OnLyricsFlagClick
        Me._lyricsTextBox.AddValidatedHandler(AddressOf Me.OnLyricsValidated)
        AddHandler Me._lyricsTextBox.KeyDown, AddressOf Me.OnLyricsKeyDown

        AddHandler Me._noLyricsCheckBox.Click, AddressOf Me.OnNoLyricsClick
        AddHandler Me._searchInternetButton.Click, AddressOf Me.OnSearchInternetClick

    End Sub

    ''' <summary>
    ''' Moves the prepared controls onto the lyrics tab and nulls the array, so this runs at most
    ''' once. After that the tab owns the controls and disposes them along with itself.
    ''' </summary>
    Private Sub AttachLyricsControls()
        If Me._lyricsControls IsNot Nothing Then
            Me._lyricsTab.Controls.AddRange(Me._lyricsControls)
            Me._lyricsControls = Nothing
            If Me._placement <> PanelPlacement.SameTab Then
                ' Controls on a separate tab are wired here; in the same-tab layout they are
                ' handled alongside the main tag controls.
                Me.WireControls(Me._lyricsTab.Controls)
            End If
            TooltipControl.MarkSuppressedTree(Me._lyricsTab)
        End If
    End Sub
    Private Sub DisposeLyricsControls()
        ' A lyrics search still running on its background thread is stopped before the panel goes
        ' away.
        If Me._lyricsSearchThread IsNot Nothing AndAlso Me._lyricsSearchThread.IsAlive Then
            Me._lyricsSearchThread.Abort()
            Me._lyricsSearchThread = Nothing
        End If
        ' The array is non-null only if AttachLyricsControls never ran, so only unattached
        ' controls are disposed here.
        If Me._lyricsControls IsNot Nothing Then
            For Each cl As TooltipControl In Me._lyricsControls
                cl.Dispose()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Clears every lyrics field and flag, including _lyricsLoaded, so that the next LoadLyrics
    ''' reads the new track again.
    ''' </summary>
    Private Sub ResetLyricsControls()
        Me._lyricsLoaded = False
        Me._lyricsModified = False
        Me._lyricsFlagClicked = False
        Me._lyricistCheckBox.Checked = False
        Me._lyricistTextBox.Text = ""
        Me._unsyncButton.SetEnabled(False)
        Me._syncButton.SetEnabled(False)
        Me._lyricsCheckBox.Checked = False
        Me._lyricsTextBox.Text = ""
        Me._noLyricsCheckBox.Checked = False
        Me._noLyricsChanged = False
        Me.SetLyricsEnabled(Me._editingEnabled)
    End Sub

    ''' <summary>
    ''' In the same-tab layout only the lyricist is filled. Otherwise everything loads once per
    ''' reset, guarded by _lyricsLoaded, and the sync buttons are enabled only in the Lyrics file
    ''' mode.
    ''' </summary>
    Private Sub LoadLyrics()
        If (Me._placement = PanelPlacement.SameTab) Then
            Me._lyricistTextBox.Text = Me._currentTrack.GetTagValue(MusicBee.Media.TagCode.Lyricist)
        ElseIf Not Me._lyricsLoaded Then
            Me._unsyncButton.Selected = True
            Me._syncButton.Selected = False
            If Me._lyricsMode = FileType.Lyrics Then
                Me._syncButton.SetEnabled(True)
                Me._unsyncButton.SetEnabled(True)
            Else
                Me._unsyncButton.SetEnabled(False)
                Me._syncButton.SetEnabled(False)
            End If

            Dim trackLyrics As String = ""
            If Me._currentTrack Is Nothing Then
                Me._lyricistTextBox.Text = ""
                Me._noLyricsCheckBox.Checked = False
            Else
                Me._lyricistTextBox.Text = Me._currentTrack.GetTagValue(MusicBee.Media.TagCode.Lyricist)

                If Me._multipleTracks Then
                    ' A single dictionary is passed to GetPlainLyrics for every selected track.
                    Dim trackLyricsDict As New Dictionary(Of FolderPath, FilePath2())(PathComparer.Default)
                    trackLyrics = Nothing
                    For Each track As MediaFile In Me._selectedTracks
                        ' The no-lyrics mark stays set on _currentTrack only if every selected
                        ' track has it, and one unmarked track clears it.
                        If Not track.HasLyricsN() Then
                            Me._currentTrack.SetLyricsN(False)
                        End If
                        Dim trackLyrics2 As LyricsDocument = LyricsService.GetPlainLyrics(track, trackLyricsDict)
                        Dim trackLyricsCompare As String = If(trackLyrics2 Is Nothing, "", trackLyrics2.GetRawText())
                        ' The first track's lyrics become the reference text. Any later track that
                        ' differs, ignoring case, blanks the shown text: "La la" against "la la"
                        ' still shows "La la", while "La la" against "Hey" shows an empty box.
                        If trackLyrics Is Nothing Then
                            trackLyrics = trackLyricsCompare
                        ElseIf String.Compare(trackLyricsCompare, trackLyrics, StringComparison.OrdinalIgnoreCase) <> 0 Then
                            trackLyrics = ""
                            ' After a mismatch, the loop stops early only once the no-lyrics mark
                            ' is already cleared, since then neither result can change.
                            If Not Me._currentTrack.HasLyricsN() Then
                                Exit For
                            End If
                        End If
                    Next
                Else
                    Try
                        Me.LoadLyrics(Me._currentTrack)
                        trackLyrics = Me._currentTrack.GetTagValue(MusicBee.Media.TagCode.Lyrics)
                        ' In the Lyrics file mode, non-empty synchronised lyrics take precedence
                        ' over plain lyrics, and the sync button is selected to match.
                        If Me._lyricsMode = FileType.Lyrics Then
                            Dim sly As String = Me._currentTrack.GetTagValue(MusicBee.Media.TagCode.SynchronisedLyrics)
                            If sly.Length > 0 Then
                                Me._syncButton.Selected = True
                                Me._unsyncButton.Selected = False
                                trackLyrics = sly
                            End If
                        End If
                    Catch e As Exception
                        ' On a load error, the text shown is whatever trackLyrics held when the
                        ' exception was thrown, which is the empty string if the failure happened
                        ' before the tag was read.
                        MessageDialog.ShowError(String.Format(Localiser.GetText("Tag.msg.Utll", "Unable to load lyrics:{0}"), Environment.NewLine & e.Message))
                    End Try
                End If

                Me._noLyricsCheckBox.Checked = Me._currentTrack.HasLyricsN()
            End If
            Me._lyricsTextBox.Text = TextUtilities.NormalizeNewlines(trackLyrics)
            ' This is set even after a load error, so the tab is not read again until
            ' ResetLyricsControls runs.
            Me._lyricsLoaded = True
        End If
    End Sub

    Private Sub SetLyricsEnabled(ByVal enabled As Boolean)
        Me._lyricistTextBox.SetEnabledState(enabled)
        Me._lyricsTextBox.SetEnabledState(enabled)
        Me._noLyricsCheckBox.SetEnabledState(enabled)
    End Sub

    Private Sub OnLyricistEnter(ByVal sender As Object, ByVal e As EventArgs)
        ' The lyricist suggestion list is fetched the first time the box gets focus and is reused
        ' after that.
        If Me._lyricistTextBox.AutoCompleteValues Is Nothing Then
            Me._lyricistTextBox.AutoCompleteValues = AppState.GetTagValues(MusicBee.Media.TagCode.Lyricist)
        End If
    End Sub
    Private Sub OnLyricistChanged(ByVal sender As Object, ByVal e As EventArgs)
        Me.ShowTagListDialog(MusicBee.Media.TagCode.Lyricist, Me._lyricistTextBox.AutoCompleteValues)
    End Sub
    Private Sub OnUnsyncClick(ByVal sender As Object, ByVal e As EventArgs)
        Me._lyricsTextBox.Text = TextUtilities.NormalizeNewlines(Me._currentTrack.GetTagValue(MusicBee.Media.TagCode.Lyrics))
    End Sub

    Private Sub OnLyricsFlagClick(ByVal sender As Object, ByVal e As EventArgs)
        Me._lyricsFlagClicked = True
    End Sub
    ''' <summary>
    ''' An accepted edit is stored as synchronised lyrics only in the Lyrics file mode with the sync
    ''' button selected; otherwise it is stored as plain lyrics. Any non-empty text clears the
    ''' no-lyrics mark, and the lyrics checkbox is ticked so the field is applied.
    ''' </summary>
    Private Sub OnLyricsValidated(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        If e.IsChanged(ValidationFlag.Ok) Then
            Me.ApplyTagValue(If(Me._lyricsMode = FileType.Lyrics AndAlso Me._syncButton.Selected, MusicBee.Media.TagCode.SynchronisedLyrics, MusicBee.Media.TagCode.Lyrics), Me._lyricsTextBox.Text)
            If Me._lyricsTextBox.Text.Length > 0 Then
                Me._noLyricsCheckBox.Checked = False
                Me._currentTrack.SetLyricsN(False)
            End If
            Me._lyricsCheckBox.Checked = True
        End If
    End Sub
    Private Sub OnLyricsKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        Dim playPauseCode As Keys = KeyBindings.GetKeys(MusicBee.ApplicationCommand.PlaybackPlayPause)
        ' Only a play/pause binding that includes a modifier toggles playback here. A bare key
        ' binding does not toggle, so that key still types into the box.
        If e.KeyData = playPauseCode Then
            If (playPauseCode And Keys.Modifiers) <> 0 Then
                NowPlayingQueue.TogglePause()
            End If
        ElseIf e.KeyData = (Keys.Control Or Keys.T) OrElse e.KeyData = KeyBindings.GetKeys(MusicBee.ApplicationCommand.EditTimestamp) Then
            'insert timestamp
            e.SuppressKeyPress = True
            e.Handled = True
            LrcParser.InsertTimestamp(Me._lyricsTextBox, Nothing)
        End If
    End Sub

    Private Sub OnNoLyricsClick(ByVal sender As Object, ByVal e As EventArgs)
        Me.SetDirty(True)

        ' For a single track with lyrics present, the mark cannot be set, so the click is undone.
        ' SetDirty has still been called above.
        If Me._lyricsTextBox.Text.Length > 0 AndAlso Not Me._multipleTracks Then
            Me._noLyricsCheckBox.Checked = False
        Else
            Me._noLyricsChanged = True

            If Me._multipleTracks Then
                ' With several tracks, marking no lyrics empties the text and ticks the lyrics
                ' checkbox so the empty value is applied to all of them. Unmarking unticks the
                ' lyrics field unless the user clicked that checkbox.
                If Me._noLyricsCheckBox.Checked Then
                    Me._lyricsTextBox.Text = ""
                    Me._lyricsCheckBox.Checked = True
                ElseIf Not Me._lyricsFlagClicked Then
                    Me._lyricsCheckBox.Checked = False
                End If
            End If

            Me._currentTrack.SetLyricsN(Me._noLyricsCheckBox.Checked)
        End If
    End Sub

    Private Sub OnSearchInternetClick(ByVal sender As Object, ByVal e As EventArgs)
        DirectCast(Me._searchInternetButton, TooltipControl).Cursor = Cursors.WaitCursor
        Me._searchInternetButton.EnabledFlag = False

        ' The search runs on a background thread so it does not keep the process alive. The button
        ' stays disabled with a wait cursor while the thread runs SearchLyricsOnline.
        Me._lyricsSearchThread = New Threading.Thread(AddressOf Me.SearchLyricsOnline)
        Me._lyricsSearchThread.IsBackground = True
        Me._lyricsSearchThread.Start()
    End Sub

#End Region

#Region "File Settings Tab"
    ''' <summary>
    ''' Builds and wires the settings controls and stores them for AttachSettingsControls. The
    ''' volume track bar runs from -1000 to 1000, which its labels present as -100% to 100%.
    ''' </summary>
    Private Sub InitVolumeControls()

        If Me._placement <> PanelPlacement.SameTab Then
            ' On its own tab, the settings page fills the panel below a line height plus 12 pixels
            ' of header.
            Me._settingsTab.Bounds = New Rectangle(4, 23, 562, Me.Height - DisplayScale.LineHeight - 12)
            Me._settingsTab.TabIndex = 5
            Me._settingsTab.Text = Localiser.GetText("Tag.ctl.Settings", "Settings")
        End If

        Me._volumeCheckBox.Text = Localiser.GetText("Tag.ctl.voad", "volume adjustment:")
        Me._volumeTrackBar.LargeChange = 200
        Me._volumeTrackBar.Maximum = 1000
        Me._volumeTrackBar.Minimum = -1000
        Me._volumeTrackBar.SmallChange = 2
        Me._volumeTrackBar.TabStop = False
        Me._volumeTrackBar.TickFrequency = 200
        Me._volumeMinLabel.Text = "-100%"
        Me._volumeNoneLabel.Text = Localiser.GetText("Tag.ctl.none", "none")
        Me._volumeMaxLabel.Text = "100%"

        Me._equaliserCheckBox.Text = Localiser.GetText("Tag.ctl.eqpr", "equaliser preset:")
        Me._equaliserComboBox.DropDownStyle = ComboBoxStyle.DropDownList
        Me._equaliserComboBox.MaxDropDownItems = 16
        Me._equaliserComboBox.TabIndex = 2
        Me._excludeCheckBox.TabIndex = 3
        Me._excludeCheckBox.Text = Localiser.GetText("Tag.ctl.exfrplay", "exclude from playback")
        Me._banComboBox.DropDownStyle = ComboBoxStyle.DropDownList
        Me._banComboBox.TabIndex = 4
        Me._crossfadeCheckBox.TabIndex = 5
        Me._crossfadeCheckBox.Text = Localiser.GetText("Tag.ctl.donocr", "do not crossfade")
        Me._crossfadeComboBox.DropDownStyle = ComboBoxStyle.DropDownList
        ' Each Yes/No combo lists Yes at index 0 and No at index 1. LoadSettings and the change
        ' handlers rely on that order.
        Me._crossfadeComboBox.AddItems(New String() {Localiser.GetText("Main.btn.Yes", "Yes"), Localiser.GetText("Main.btn.No", "No")})
        Me._rememberPositionCheckBox.TabIndex = 6
        Me._rememberPositionCheckBox.Text = Localiser.GetText("Tag.ctl.replpo", "remember playback position")
        Me._rememberPositionComboBox.DropDownStyle = ComboBoxStyle.DropDownList
        Me._rememberPositionComboBox.AddItems(New String() {Localiser.GetText("Main.btn.Yes", "Yes"), Localiser.GetText("Main.btn.No", "No")})
        Me._compilationCheckBox.Text = Localiser.GetText("Tag.ctl.compalbum", "iTunes compilation")
        Me._compilationCheckBox.TabIndex = 7
        Me._compilationComboBox.DropDownStyle = ComboBoxStyle.DropDownList
        Me._compilationComboBox.AddItems(New String() {Localiser.GetText("Main.btn.Yes", "Yes"), Localiser.GetText("Main.btn.No", "No")})
        Me._sequenceCheckBox.TabIndex = 8
        Me._sequenceCheckBox.Text = Localiser.GetText("Tag.ctl.alplalinseq", "keep tracks in sequence when shuffling")
        Me._sequenceComboBox.DropDownStyle = ComboBoxStyle.DropDownList
        Me._sequenceComboBox.AddItems(New String() {Localiser.GetText("Main.btn.Yes", "Yes"), Localiser.GetText("Main.btn.No", "No")})

        Me._startTimeCheckBox.TabStop = False
        Me._startTimeCheckBox.Text = Localiser.GetText("Tag.ctl.stti", "start time:")
        Me._startTimeTextBox.TabIndex = 9
        Me._startTimeTextBox.Text = "0:00"
        Me._startSkipSilenceButton.Text = Localiser.GetText("Tag.btn.SkSi", "Skip Silence")
        Me._startSkipSilenceButton.IsTabStop = False
        Me._endTimeTextBox.TabIndex = 10
        Me._endTimeCheckBox.TabStop = False
        Me._endTimeCheckBox.Text = Localiser.GetText("Tag.ctl.enti", "end time:")
        Me._endSkipSilenceButton.Text = Localiser.GetText("Tag.btn.SkSi", "Skip Silence")
        Me._endSkipSilenceButton.IsTabStop = False

        Me._equaliserComboBox.BeginUpdate()
        Me._equaliserComboBox.ClearItems()
        ' "None" always sits at index 0, so LoadSettings can fall back to it when the track's
        ' preset name matches no item. The "Manual" preset is not offered.
        Me._equaliserComboBox.AddItem(Localiser.GetText("Tag.msg.None", "None"))
        For Each presetName As String In EqualiserPresets.ListPresetNames()
            If presetName <> "Manual" Then
                Me._equaliserComboBox.AddItem(presetName)
            End If
        Next
        Me._equaliserComboBox.EndUpdate()

        'layout
        Me._settingsControls = New Control() {Me._sequenceComboBox, Me._sequenceCheckBox, Me._compilationComboBox, Me._compilationCheckBox, Me._rememberPositionComboBox, Me._rememberPositionCheckBox, Me._crossfadeComboBox, Me._crossfadeCheckBox, Me._volumeMinLabel, Me._volumeNoneLabel, _
            Me._volumeMaxLabel, Me._volumeCheckBox, Me._endSkipSilenceButton, Me._volumeTrackBar, Me._startSkipSilenceButton, Me._endTimeTextBox, Me._endTimeCheckBox, Me._startTimeTextBox, Me._startTimeCheckBox, Me._equaliserComboBox, Me._equaliserCheckBox, Me._banComboBox, Me._excludeCheckBox}

        Me._startSkipSilenceButton.Font = Fonts.SmallFont
        Me._endSkipSilenceButton.Font = Fonts.SmallFont

        AddHandler Me._volumeTrackBar.MouseDown, AddressOf OnVolumeMouseDown
        AddHandler Me._volumeTrackBar.MouseUp, AddressOf OnVolumeMouseUp
        AddHandler Me._volumeTrackBar.Scroll, AddressOf Me.OnVolumeScroll
        Me._equaliserComboBox.AddSelectedIndexChanged(AddressOf Me.OnEqualiserChanged)
        Me._excludeCheckBox.AddCheckedChanged(AddressOf Me.OnBanStateChanged)
        Me._banComboBox.AddSelectedIndexChanged(AddressOf Me.OnBanChanged)
        AddHandler Me._crossfadeCheckBox.Click, AddressOf Me.OnCrossfadeClick
        Me._crossfadeComboBox.AddSelectedIndexChanged(AddressOf Me.OnCrossfadeChanged)
        AddHandler Me._sequenceCheckBox.Click, AddressOf Me.OnSequenceClick
        Me._sequenceComboBox.AddSelectedIndexChanged(AddressOf Me.OnSequenceChanged)
        AddHandler Me._compilationCheckBox.Click, AddressOf Me.OnCompilationClick
        Me._compilationComboBox.AddSelectedIndexChanged(AddressOf Me.OnCompilationChanged)
        AddHandler Me._startTimeCheckBox.Click, AddressOf Me.OnStartTimeClick

        Me._startTimeTextBox.AddEditHandler(AddressOf Me.OnStartTimeEdit)
        Me._startTimeTextBox.AddValidatedHandler(AddressOf Me.OnStartTimeValidated)
        AddHandler Me._endTimeCheckBox.Click, AddressOf Me.OnEndTimeClick
        Me._endTimeTextBox.AddEditHandler(AddressOf Me.OnEndTimeEdit)
        Me._endTimeTextBox.AddValidatedHandler(AddressOf Me.OnEndTimeValidated)
        AddHandler Me._startSkipSilenceButton.Click, AddressOf Me.OnStartSkipSilenceClick
        AddHandler Me._endSkipSilenceButton.Click, AddressOf Me.OnEndSkipSilenceClick

        AddHandler Me._rememberPositionCheckBox.Click, AddressOf Me.OnRememberPositionClick
        Me._rememberPositionComboBox.AddSelectedIndexChanged(AddressOf Me.OnRememberPositionChanged)
    End Sub
    ''' <summary>
    ''' Moves the settings controls onto the tab once and nulls the array, after which the tab owns
    ''' and disposes them.
    ''' </summary>
    Private Sub AttachSettingsControls()
        If Me._settingsControls IsNot Nothing Then
            Me._settingsTab.Controls.AddRange(Me._settingsControls)
            Me._settingsControls = Nothing

            TooltipControl.MarkSuppressedTree(Me._settingsTab)
        End If
    End Sub
    Private Sub DisposeSettingsControls()
        ' The tooltip is never placed on the tab, so it is disposed here unconditionally; the
        ' controls are disposed only if they were never attached.
        Me._volumeToolTip.Dispose()
        If Me._settingsControls IsNot Nothing Then
            For Each cl As Control In Me._settingsControls
                cl.Dispose()
            Next
        End If
    End Sub

    Private Sub ResetSettingsControls()
        Me._volumeTrackBar.Value = 0
        Me._equaliserComboBox.SelectedIndex = -1
        Me._crossfadeCheckBox.Checked = False
        Me._sequenceCheckBox.Checked = False
        Me._compilationCheckBox.Checked = False
        Me._excludeCheckBox.Checked = False
        Me._banComboBox.SelectedIndex = -1
        Me._rememberPositionCheckBox.Checked = False
        Me._startTimeTextBox.Text = ""
        Me._startTimeCheckBox.Checked = False
        Me._endTimeTextBox.Text = ""
        Me._endTimeCheckBox.Checked = False
        ' Cached silence results are cleared so that Skip Silence works out values afresh for the
        ' next track.
        Me._silenceCache.Clear()
        Me.SetSettingsEnabled(Me._editingEnabled)
    End Sub

    Private Sub LoadSettings()
        Dim volAdjust As Integer
        ' The stored adjustment is scaled from ±255 to the bar's ±1000 and clamped. For example,
        ' 128 gives 128/255*1000 = 501.96, which rounds to 502, and 300 gives 1176, which is
        ' clamped to 1000. Unparsable or empty text gives 0.
        If Not Integer.TryParse(Me._currentTrack.GetTagValue(MusicBee.Media.TagCode.RelativeVolumeAdjustment), volAdjust) Then
            volAdjust = 0
        Else
            volAdjust = CInt(volAdjust / 255 * 1000)
            If volAdjust < -1000 Then
                volAdjust = -1000
            ElseIf volAdjust > 1000 Then
                volAdjust = 1000
            End If
        End If
        Me._volumeTrackBar.Value = volAdjust
        Me._equaliserComboBox.Text = Me._currentTrack.GetTagValue(MusicBee.Media.TagCode.EqualiserName)
        ' A preset name not in the list leaves no selection, so "None" is selected instead.
        If Me._equaliserComboBox.SelectedIndex = -1 Then
            Me._equaliserComboBox.SelectedIndex = 0
        End If
        Dim startTime As PlaybackTime
        Dim endTime As PlaybackTime
        If Me._multipleTracks Then
            ' With several tracks, every row checkbox starts cleared, so nothing is applied until
            ' the user changes that row. The combos show _currentTrack's values.
            Me._volumeCheckBox.ShowCheckBox = True
            Me._volumeCheckBox.Checked = False
            Me._equaliserCheckBox.ShowCheckBox = True
            Me._equaliserCheckBox.Checked = False
            Me._excludeCheckBox.Checked = False
            Me._banComboBox.EnabledFlag = True
            Me._banComboBox.ClearItems()
            ' The multi-track ban list has three items: No (0), Full ban (1) and Only when
            ' shuffling (2). A rating/love/ban value of "B" maps to Full ban.
            Me._banComboBox.AddItems(New String() {Localiser.GetText("Main.btn.No", "No"), Localiser.GetText("Tag.msg.Yesfb", "Full ban"), Localiser.GetText("Tag.msg.Yessws", "Only when shuffling")})

            If Me._currentTrack.GetTagValue(MusicBee.Media.TagCode.RatingLoveBan) = "B" Then
                Me._banComboBox.SelectedIndex = 1
            ElseIf Me._currentTrack.HasTagValue(MusicBee.Media.TagCode.SkipWhenShuffling) Then
                Me._banComboBox.SelectedIndex = 2
            Else
                Me._banComboBox.SelectedIndex = 0
            End If

            Me._crossfadeCheckBox.Checked = False
            Me._crossfadeComboBox.SelectedIndex = If(Me._currentTrack.HasTagValue(MusicBee.Media.TagCode.DisableCrossfade), 0, 1)
            Me._crossfadeComboBox.SetEnabled(True)
            Me._sequenceCheckBox.Checked = False
            Me._sequenceComboBox.SelectedIndex = If(Me._currentTrack.HasTagValue(MusicBee.Media.TagCode.KeepTracksInSequence), 0, 1)
            Me._sequenceComboBox.SetEnabled(True)
            Me._compilationCheckBox.Checked = False
            ' Any non-empty compilation flag counts as Yes.
            Me._compilationComboBox.SelectedIndex = If(Me._currentTrack.GetTagValue(MusicBee.Media.TagCode.CompilationFlag).Length > 0, 0, 1)
            Me._compilationComboBox.SetEnabled(True)
            Me._rememberPositionCheckBox.Checked = False
            Me._rememberPositionComboBox.SelectedIndex = If(Me._currentTrack.HasTagValue(MusicBee.Media.TagCode.RememberPlaybackPosition), 0, 1)
            Me._rememberPositionComboBox.SetEnabled(True)
            Me._startTimeTextBox.MultipleValues = True
            Me._endTimeTextBox.MultipleValues = True
            ' Start and end times are not shown per track. The box shows the multiple-values text
            ' when the first track has the tag, and the no-value text when it does not.
            Me._startTimeTextBox.Text = If(Me._firstTrack.HasTagValue(MusicBee.Media.TagCode.PlaybackStartTime), Me._multipleValuesText, Localiser.NoValueText)
            Me._startTimeCheckBox.Checked = False
            Me._endTimeTextBox.Text = If(Me._firstTrack.HasTagValue(MusicBee.Media.TagCode.PlaybackEndTime), Me._multipleValuesText, Localiser.NoValueText)
            Me._endTimeCheckBox.Checked = False

            Me._banComboBox.LeftEdge = Me._crossfadeComboBox.LeftEdge
            ' In the floating layout, the equaliser combo is right-aligned with the ban combo, but
            ' never closer than 6 pixels to its own label.
            If Me._placement = PanelPlacement.Floating Then
                Me._equaliserComboBox.LeftEdge = Me._banComboBox.RightEdge - Me._equaliserComboBox.ItemWidth
                If Me._equaliserComboBox.LeftEdge < Me._equaliserCheckBox.RightEdge + 6 Then
                    Me._equaliserComboBox.LeftEdge = Me._equaliserCheckBox.RightEdge + 6
                End If
            End If
        Else
            Me._volumeCheckBox.ShowCheckBox = False
            Me._equaliserCheckBox.ShowCheckBox = False
            Me._banComboBox.EnabledFlag = False
            ' For a single track, the exclude checkbox carries the yes/no, and the two-item combo
            ' picks the kind: Full ban (0) for "B", Only when shuffling (1) for the
            ' skip-when-shuffling tag. Neither sets no selection.
            Me._excludeCheckBox.Checked = Me._currentTrack.GetTagValue(MusicBee.Media.TagCode.RatingLoveBan) = "B" OrElse Me._currentTrack.HasTagValue(MusicBee.Media.TagCode.SkipWhenShuffling)
            Me._banComboBox.ClearItems()
            Me._banComboBox.AddItems(New String() {Localiser.GetText("Tag.msg.Yesfb", "Full ban"), Localiser.GetText("Tag.msg.Yessws", "Only when shuffling")})

            If Me._currentTrack.GetTagValue(MusicBee.Media.TagCode.RatingLoveBan) = "B" Then
                Me._banComboBox.SelectedIndex = 0
            ElseIf Me._currentTrack.HasTagValue(MusicBee.Media.TagCode.SkipWhenShuffling) Then
                Me._banComboBox.SelectedIndex = 1
            End If

            Me._crossfadeCheckBox.Checked = Me._currentTrack.HasTagValue(MusicBee.Media.TagCode.DisableCrossfade)
            Me._crossfadeComboBox.SetEnabled(False)
            Me._sequenceCheckBox.Checked = Me._currentTrack.HasTagValue(MusicBee.Media.TagCode.KeepTracksInSequence)
            Me._sequenceComboBox.SetEnabled(False)
            Me._compilationCheckBox.Checked = Me._currentTrack.GetTagValue(MusicBee.Media.TagCode.CompilationFlag).Length > 0
            Me._compilationComboBox.SetEnabled(False)
            Me._rememberPositionCheckBox.Checked = Me._currentTrack.HasTagValue(MusicBee.Media.TagCode.RememberPlaybackPosition)
            Me._rememberPositionComboBox.SetEnabled(False)
            Me._startTimeTextBox.MultipleValues = False
            Me._endTimeTextBox.MultipleValues = False
            ' Times are stored as raw integers in PlaybackTime units and shown in the RawMsTime
            ' format.
            Dim rawStartTime As String = Me._currentTrack.GetRawTag(MusicBee.Media.TagCode.PlaybackStartTime)
            Dim rawTime As Integer = CInt(startTime)
            Dim startParsed As Boolean = Integer.TryParse(rawStartTime, rawTime)
            startTime = CType(rawTime, PlaybackTime)
            ' A missing or unparsable start time shows 0:00 with its checkbox cleared.
            If Not startParsed Then
                Me._startTimeTextBox.Text = "0:00"
                Me._startTimeCheckBox.Checked = False
            Else
                Me._startTimeTextBox.Text = startTime.FormatWithStyle(TimeFormat.RawMsTime)
            End If
            Dim rawEndTime As String = Me._currentTrack.GetRawTag(MusicBee.Media.TagCode.PlaybackEndTime)
            rawTime = CInt(endTime)
            Dim endParsed As Boolean = Integer.TryParse(rawEndTime, rawTime)
            endTime = CType(rawTime, PlaybackTime)
            ' A missing or unparsable end time shows the track's full duration with its checkbox
            ' cleared.
            If Not endParsed Then
                Me._endTimeTextBox.Text = New PlaybackTime(Me._currentTrack.Duration).FormatWithStyle(TimeFormat.RawMsTime)
                Me._endTimeCheckBox.Checked = False
            Else
                Me._endTimeTextBox.Text = endTime.FormatWithStyle(TimeFormat.RawMsTime)
            End If

            ' The floating single-track layout puts the equaliser combo 6 pixels right of its
            ' label and right-aligns the ban combo under it. Other layouts put the ban combo 6
            ' pixels right of the exclude checkbox.
            If Me._placement = PanelPlacement.Floating Then
                Me._equaliserComboBox.LeftEdge = Me._equaliserCheckBox.RightEdge + 6
                Me._banComboBox.LeftEdge = Me._equaliserComboBox.RightEdge - Me._banComboBox.ItemWidth
            Else
                Me._banComboBox.LeftEdge = Me._excludeCheckBox.RightEdge + 6
            End If
        End If
    End Sub

    Private Sub SetSettingsEnabled(ByVal enabled As Boolean)
        Me._volumeTrackBar.Enabled = enabled
        Me._volumeCheckBox.SetEnabledState(enabled)
        Me._banComboBox.SetEnabledState(enabled)
        Me._excludeCheckBox.SetEnabledState(enabled)
        Me._compilationCheckBox.SetEnabledState(enabled)
        Me._rememberPositionCheckBox.SetEnabledState(enabled)
        Me._crossfadeCheckBox.SetEnabledState(enabled)
        Me._sequenceCheckBox.SetEnabledState(enabled)
        Me._equaliserComboBox.SetEnabledState(enabled)
        Me._startTimeCheckBox.SetEnabledState(enabled)
        Me._startTimeTextBox.SetEnabledState(enabled)
        Me._startSkipSilenceButton.EnabledFlag = enabled
        Me._endTimeCheckBox.SetEnabledState(enabled)
        Me._endTimeTextBox.SetEnabledState(enabled)
        Me._endSkipSilenceButton.EnabledFlag = enabled
    End Sub

    Private Sub ShowVolumeTooltip()
        Dim pt As Point = Me._settingsTab.PointToClient(Control.MousePosition)
        ' The bar value is shown as a percentage next to the cursor, 8 pixels right and 22 pixels
        ' down in tab coordinates. For example, 502 reads "50%" and -1000 reads "-100%".
        Me._volumeToolTip.Show((Me._volumeTrackBar.Value / CDbl(1000)).ToString("0%"), Me._settingsTab, New Point(pt.X + 8, pt.Y + 22))
    End Sub
    Private Sub OnVolumeMouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        Me.ShowVolumeTooltip()
    End Sub
    Private Sub OnVolumeScroll(ByVal sender As Object, ByVal e As EventArgs)
        Me.SetDirty(True)
        ' This is the inverse of the LoadSettings scaling, using integer division: 502 becomes
        ' 255*502\1000 = 128. A zero result is stored as an empty tag.
        Dim str As String = (255 * Me._volumeTrackBar.Value \ 1000).ToString()
        Me._currentTrack.SetTagValue(MusicBee.Media.TagCode.RelativeVolumeAdjustment, If(str = "0", "", str))
        Me._volumeCheckBox.Checked = True
        Me.ShowVolumeTooltip()
    End Sub
    Private Sub OnVolumeMouseUp(ByVal sender As Object, ByVal e As EventArgs)
        Me._volumeToolTip.Hide(Me._settingsTab)
    End Sub

    Private Sub OnEqualiserChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' The _controlsLoaded guard keeps selections made while LoadSettings runs from being
        ' written back to the track. The ban, crossfade and sequence combo handlers use the same
        ' guard.
        If Me._controlsLoaded Then
            Me.ApplyTagValue(MusicBee.Media.TagCode.EqualiserName, Me._equaliserComboBox.Text)
        End If
    End Sub
    Private Sub OnBanStateChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' With several tracks, the ban combo is always enabled because its "No" item covers the
        ' unbanned case. With one track, it follows the exclude checkbox, selecting the first item
        ' when enabled and clearing the selection when disabled.
        Me._banComboBox.EnabledFlag = Me._multipleTracks OrElse Me._excludeCheckBox.Checked
        If Me._banComboBox.EnabledFlag Then
            If Me._banComboBox.SelectedIndex = -1 Then
                Me._banComboBox.SelectedIndex = 0
            End If
        Else
            Me._banComboBox.SelectedIndex = -1
        End If
    End Sub
    Private Sub OnBanChanged(ByVal sender As Object, ByVal e As EventArgs)
        If Me._controlsLoaded Then
            Me.SetDirty(True)
            ' With several tracks, picking a ban option ticks the exclude checkbox so the choice
            ' is applied.
            If Me._multipleTracks Then
                Me._excludeCheckBox.Checked = True
            End If
        End If
    End Sub
    Private Sub OnCrossfadeClick(ByVal sender As Object, ByVal e As EventArgs)
        Me.SetDirty(True)
        ' With one track, the checkbox itself is the value ("1" or empty). With several tracks,
        ' the click only marks the row, and the value comes from the combo.
        If Not Me._multipleTracks Then
            Me._currentTrack.SetTagValue(MusicBee.Media.TagCode.DisableCrossfade, If(Me._crossfadeCheckBox.Checked, "1", ""))
        End If
    End Sub
    Private Sub OnCrossfadeChanged(ByVal sender As Object, ByVal e As EventArgs)
        If Me._controlsLoaded Then
            Me.SetDirty(True)
            If Me._multipleTracks Then
                Me._crossfadeCheckBox.Checked = True
                ' Index 1 is No and clears the tag; Yes stores "1".
                Me._currentTrack.SetTagValue(MusicBee.Media.TagCode.DisableCrossfade, If(Me._crossfadeComboBox.SelectedIndex = 1, "", "1"))
            End If
        End If
    End Sub
    Private Sub OnSequenceClick(ByVal sender As Object, ByVal e As EventArgs)
        Me.SetDirty(True)
        If Not Me._multipleTracks Then
            Me._currentTrack.SetTagValue(MusicBee.Media.TagCode.KeepTracksInSequence, If(Me._sequenceCheckBox.Checked, "1", ""))
        End If
    End Sub
    Private Sub OnSequenceChanged(ByVal sender As Object, ByVal e As EventArgs)
        If Me._controlsLoaded Then
            Me.SetDirty(True)
            If Me._multipleTracks Then
                Me._sequenceCheckBox.Checked = True
                ' Yes stores "x" followed by the first track's number, for example "x3" for track
                ' 3. No clears the tag.
                Me._currentTrack.SetTagValue(MusicBee.Media.TagCode.KeepTracksInSequence, If(Me._sequenceComboBox.SelectedIndex = 1, "", "x" & Me._firstTrack.GetTagValue(MusicBee.Media.TagCode.TrackNo)))
            End If
        End If
    End Sub

#End Region

End Class
