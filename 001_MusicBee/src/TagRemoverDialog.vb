''' <summary>
''' Lets the user strip tags from a list of media files, either all tags or chosen tag names. Load
''' shows a wait prompt and starts ExecuteLoad on a background thread. That thread gathers distinct
''' non-picture tag names from the files, labels them with mapped names, then invokes back to the UI
''' thread to show the choices. isClosing and the abort in OnFormClosing keep that update off a form
''' that is closing. Checking either radio button enables Execute. actionButton_Click then removes
''' every tag, or saves per-file tag lists where matched tags have Nothing values, all under one
''' undo batch id, and reports the count in UpdatedFileCount.
''' </summary>
Friend NotInheritable Class TagRemoverDialog
    Inherits Controls.Form

    ''' <summary>
    ''' In remove-all mode this counts every file processed. In remove-specific mode it counts files
    ''' with at least one matched tag. It stays 0 if the dialog is closed without executing.
    ''' </summary>
    Public UpdatedFileCount As Integer = 0
    ''' <summary>
    ''' Set in OnFormClosing and checked inside the invoked delegate, so loader results are not
    ''' written into controls once closing has begun.
    ''' </summary>
    Private isClosing As Boolean = False
    Private files As List(Of Media.MediaFile)
    Private loaderThread As System.Threading.Thread

    Private ReadOnly mainPanel As New Controls.Panel
    Private ReadOnly removeTag As New Controls.ComboBox
    Private ReadOnly removeOne As New Controls.RadioButton
    Private ReadOnly removeAll As New Controls.RadioButton
    Private ReadOnly prompt As New Controls.Label
    Private ReadOnly actionButton As New Controls.Button
    Private ReadOnly closeButton As New Controls.Button

    Public Sub New()
        Me.SuspendLayout()
        Me.Text = Localisation.GetTranslation("Main.menu.ReTa", "Remove Tags")

        prompt.Location = New Point(25, 32)

        ' Hidden until loading finishes and enabled only while removeOne is checked. With
        ' CheckBoxes, several names can be picked, and actionButton_Click reads the resulting Text
        ' as a ';'-separated list.
        removeTag.Enabled = False
        removeTag.Bounds = New Rectangle(170, 74, 180, 19)
        removeTag.CheckBoxes = True
        removeTag.AutoClose = False
        removeTag.MaxDropDownItems = 24
        removeTag.TabStop = False
        removeTag.Visible = False

        removeOne.Location = New Point(38, 75)
        removeOne.Name = "removeOne"
        removeOne.TabStop = False
        removeOne.Text = "remove specific tags:"
        removeOne.Visible = False

        removeAll.Location = New Point(38, 54)
        removeAll.Name = "removeAll"
        removeAll.TabStop = False
        removeAll.Text = "remove all tags"
        removeAll.Visible = False

        ' Stays disabled until a radio button changes state, so Execute cannot run before a
        ' removal mode is chosen.
        actionButton.Enabled = False
        actionButton.Bounds = New Rectangle(200, 165, 70, 21)
        actionButton.Name = "actionButton"
        actionButton.Padding = New Padding(0)
        actionButton.Text = Localisation.GetTranslation("Main.btn.Execute", "Execute")

        closeButton.DialogResult = Windows.Forms.DialogResult.Cancel
        closeButton.Bounds = New Rectangle(280, 165, 70, 21)
        closeButton.Text = Localisation.CloseValue
        mainPanel.Size = New Size(398, 206)
        mainPanel.ShowBorders = True
        mainPanel.Controls.AddRange(New Control() {removeTag, removeOne, removeAll, prompt, actionButton,
            closeButton})

        Localisation.SetTranslatedValues("tRem", mainPanel.Controls)
        mainPanel.ScaleToFont()

        ' Font scaling may widen the radio label, so the combo is moved to start 9 pixels right of
        ' removeOne and shrunk by the same amount to keep its right edge fixed. For example,
        ' removeOne.Right 180 and removeTag.Left 170 give a delta of 19: Left becomes 189 and a
        ' width of 180 becomes 161.
        Dim labelWidthDelta As Integer = removeOne.Right + 9 - removeTag.Left
        removeTag.Left += labelWidthDelta
        removeTag.Width -= labelWidthDelta

        mainPanel.Location = Me.SetClientSize(mainPanel.Size)
        Me.Controls.Add(mainPanel)
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.AcceptButton = actionButton
        Me.CancelButton = closeButton
        Dim savedBounds As Rectangle = Settings.DialogStateSettings.GetValue(Of Rectangle)("tRem.Bounds")

        ' Only the saved location is reused, not the saved size. With no saved bounds, the
        ' application's default window location is used.
        SetBoundedLocation(Me, If(savedBounds.IsEmpty, MusicBeeApplication.DefaultWindowLocation, savedBounds.Location), True)
        Me.ResumeLayout()
        AddHandler removeAll.CheckedChanged, AddressOf remove_CheckedChanged
        AddHandler removeOne.CheckedChanged, AddressOf remove_CheckedChanged
        AddHandler actionButton.Click, AddressOf actionButton_Click
        AddHandler closeButton.Click, AddressOf closeButton_Click
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        Me.isClosing = True

        ' Stops a loader thread that is still running. Together with isClosing, this keeps the
        ' invoked UI update from running against a closing form.
        If loaderThread IsNot Nothing AndAlso loaderThread.IsAlive Then
            loaderThread.Abort()
            loaderThread = Nothing
        End If
    End Sub

    Protected Overrides Sub OnLocationChanged(ByVal e As EventArgs)
        If Me.IsHandleCreated Then
            Settings.DialogStateSettings.SetValue("tRem.Bounds", Me.Bounds)
        End If
    End Sub

    Public Sub Load(ByVal files As List(Of Media.MediaFile))
        Me.Cursor = Cursors.WaitCursor
        Me.files = files
        prompt.Text = Localisation.GetTranslation("Main.msg.Plwalo", "Please wait, loading...")
        ' Update repaints the wait prompt right away, before the background thread starts. The
        ' wait cursor stays until the invoked delegate resets it.
        Me.Update()
        loaderThread = New System.Threading.Thread(AddressOf ExecuteLoad)
        ' A background thread does not keep the process alive if the application exits while
        ' loading.
        loaderThread.IsBackground = True
        loaderThread.Start()
    End Sub

    Private Sub ExecuteLoad()
        Try
            Dim singleTags As New HashSet(Of String)
            Dim loadedCount As Integer = 0

            ' For files in Id3 format, names are gathered from both ID3v2 and APEv2 tags; other
            ' formats are read with TagFormat.None. Nameless pairs and picture values are skipped,
            ' and the HashSet keeps each name once.
            For Each inspectFile As Media.MediaFile In Me.files
                If Media.File.GetTagFormatFromUrl(inspectFile.Url) = Media.FileTagFormats.Id3 Then
                    For Each pair As Media.TagValuePair In Media.File.GetFileTags(inspectFile.Url, Media.TagFormat.Id3V2, False)
                        If pair.Name IsNot Nothing AndAlso Not TypeOf pair.Value Is Media.Picture AndAlso Not singleTags.Contains(pair.Name) Then
                            singleTags.Add(pair.Name)
                        End If
                    Next

                    For Each pair As Media.TagValuePair In Media.File.GetFileTags(inspectFile.Url, Media.TagFormat.Ape2, False)
                        If pair.Name IsNot Nothing AndAlso Not TypeOf pair.Value Is Media.Picture AndAlso Not singleTags.Contains(pair.Name) Then
                            singleTags.Add(pair.Name)
                        End If
                    Next
                Else
                    For Each pair As Media.TagValuePair In Media.File.GetFileTags(inspectFile.Url, Media.TagFormat.None, False)
                        If pair.Name IsNot Nothing AndAlso Not TypeOf pair.Value Is Media.Picture AndAlso Not singleTags.Contains(pair.Name) Then
                            singleTags.Add(pair.Name)
                        End If
                    Next
                End If

                loadedCount += 1

                ' Only the first 32 files are sampled, so a tag name found only in later files
                ' does not appear in the combo list.
                If loadedCount = 32 Then
                    Exit For
                End If
            Next

            ' Builds a reverse map, ignoring case, from each mapping's Value string to its Name.
            ' Id3 mappings are added before Mpeg ones, and the first entry for a value wins.
            Dim translationMap As New Dictionary(Of String, String)(System.StringComparer.OrdinalIgnoreCase)

            For Each pair As Media.TagValuePair In Media.File.Tagging.Id3.GetTagMapping()
                If Not translationMap.ContainsKey(DirectCast(pair.Value, String)) Then
                    translationMap.Add(DirectCast(pair.Value, String), pair.Name)
                End If
            Next

            For Each pair As Media.TagValuePair In Media.File.Tagging.Mpeg.GetTagMapping()
                If Not translationMap.ContainsKey(DirectCast(pair.Value, String)) Then
                    translationMap.Add(DirectCast(pair.Value, String), pair.Name)
                End If
            Next

            Dim tagNames As New List(Of String)(singleTags)

            For i As Integer = 0 To tagNames.Count - 1
                Dim translation As String

                ' A name with a mapping becomes "X  (Y)" when "X" maps to "Y". Names without a
                ' standard mapping try custom Id3 mappings, then Mpeg4 ones, using the mapping's
                ' Id. The two-space "  (" marker is what actionButton_Click cuts off to recover
                ' the raw name.
                If translationMap.TryGetValue(tagNames(i), translation) Then
                    tagNames(i) = tagNames(i) + "  (" + translation + ")"
                Else
                    Dim customMapping As Media.CustomTagMapping = Media.File.Tagging.CustomTags.GetTagMapping(tagNames(i), Media.FileTagFormats.Id3)

                    If customMapping Is Nothing Then
                        customMapping = Media.File.Tagging.CustomTags.GetTagMapping(tagNames(i), Media.FileTagFormats.Mpeg4)
                    End If

                    If customMapping IsNot Nothing Then
                        tagNames(i) = tagNames(i) + "  (" + customMapping.Id + ")"
                    End If
                End If
            Next

            tagNames.Sort(System.StringComparer.OrdinalIgnoreCase)
            ' Controls may only be touched on the UI thread, so the prompt, radio buttons and
            ' combo items are set inside a delegate passed to MusicBeeApplication.Invoke.
            MusicBeeApplication.Invoke(New MethodInvoker(Sub()
                                                             If Not Me.isClosing Then
                                                                 Me.prompt.Text = String.Format(Localisation.GetTranslation("tRem.msg.Rtft", "Remove tags for the {0}?", Me.files.Count, "{0}"), StringHelper.GetCountPrompt(ItemType.SelectedFile, Me.files.Count))
                                                                 Me.removeOne.Visible = True
                                                                 Me.removeAll.Visible = True
                                                                 Me.removeTag.AddItems(tagNames.ToArray())
                                                                 Me.removeTag.Visible = True
                                                                 Me.Cursor = Cursors.Default
                                                             End If
                                                         End Sub))
        Catch ex As Exception
            ' If loading fails, the error is logged, and the prompt keeps the loading text while
            ' the wait cursor stays.
            ErrorHandler.LogError(ex)
        End Try
    End Sub

    Private Sub remove_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Either radio button enables Execute, but the combo takes input only in remove-specific
        ' mode.
        removeTag.Enabled = removeOne.Checked
        actionButton.Enabled = True
    End Sub

    Private Sub actionButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.Cursor = Cursors.WaitCursor
        UpdatedFileCount = 0

        ' Remove-all path: if a file is currently playing, playback is stopped before its tags are
        ' removed.
        If removeAll.Checked Then
            For Each removeFile As Media.MediaFile In Me.files
                If Media.Player.IsFilePlaying(removeFile, True) Then
                    Media.PlayManager.StopNow(False)
                End If

                Media.File.RemoveTags(removeFile)
                UpdatedFileCount += 1
            Next
        Else
            ' Splits the combo text on ';', trims each part, drops empty parts and cuts off any "
            ' (" label. For example, "A  (Alpha); ;B" becomes ["A", "B"]. The loop runs backwards
            ' so RemoveAt does not shift entries not yet visited.
            Dim removeTagList As New List(Of String)(removeTag.Text.Split(";"c))

            For i As Integer = removeTagList.Count - 1 To 0 Step -1
                removeTagList(i) = removeTagList(i).Trim()

                If removeTagList(i).Length = 0 Then
                    removeTagList.RemoveAt(i)
                Else
                    Dim indexOfId As Integer = removeTagList(i).IndexOf("  (", StringComparison.Ordinal)

                    If indexOfId <> -1 Then
                        removeTagList(i) = removeTagList(i).Substring(0, indexOfId)
                    End If
                End If
            Next

            Dim removeTagArray As String() = removeTagList.ToArray()
            ' Every FileSaveInformation built below shares this one batch id from TagUndoManager,
            ' labelled with the Remove Tags text.
            Dim batchId As Integer = Media.TagUndoManager.GetNextBatchId(Localisation.GetTranslation("Main.menu.ReTa", "Remove Tags"))
            Dim updateList As New List(Of Media.FileSaveInformation)
            Dim hasCueSheetChanges As Boolean = False
            Dim queuedFileCount As Integer = 0

            For Each updateFile As Media.MediaFile In Me.files
                ' Lyric flag changes below are made on the object returned by Clone, and that
                ' object is what is passed for saving.
                updateFile = updateFile.Clone()
                Dim saveInformation As New Media.FileSaveInformation(updateFile, batchId, True)
                Dim tagChanges As Boolean = False

                If Media.File.GetTagFormatFromUrl(updateFile.Url) = Media.FileTagFormats.Id3 Then
                    Dim singleTagChanges As Boolean = False
                    Dim removedTags As New List(Of Media.TagCode)
                    ' For files in Id3 format, ID3v2 and APEv2 tags are each matched on their own.
                    ' A tag format with at least one match adds an entry to updateList.
                    Dim tagUpdateList As List(Of Media.TagValuePair) = Media.File.GetFileTags(updateFile.Url, Media.TagFormat.Id3V2, False)

                    If tagUpdateList.Count > 0 Then
                        For i As Integer = tagUpdateList.Count - 1 To 0 Step -1
                            Dim pair As Media.TagValuePair = tagUpdateList(i)
                            ' Records the code of every ID3v2 pair, including nameless and picture
                            ' pairs, so ID3v1 values with those codes are left out later.
                            removedTags.Add(pair.Code)

                            If pair.Name Is Nothing OrElse TypeOf pair.Value Is Media.Picture Then
                                tagUpdateList.RemoveAt(i)
                                Continue For
                            End If

                            For j As Integer = removeTagArray.Length - 1 To 0 Step -1
                                If String.Compare(pair.Name, removeTagArray(j), StringComparison.OrdinalIgnoreCase) = 0 Then
                                    singleTagChanges = True

                                    ' Removing one kind of lyrics clears only that kind's flag and
                                    ' keeps the other kind's current state. Removing a cue sheet
                                    ' also drops it from the cue sheet cache.
                                    If pair.Code = Media.TagCode.Lyrics Then
                                        updateFile.SetHasLyrics(False, updateFile.HasSynchedLyrics)
                                    ElseIf pair.Code = Media.TagCode.SynchronisedLyrics Then
                                        updateFile.SetHasLyrics(updateFile.HasUnsynchedLyrics, False)
                                    ElseIf pair.Code = Media.TagCode.FileCueSheet Then
                                        hasCueSheetChanges = True
                                        Media.CueSheetManager.RemoveCueSheetFromCache(Media.FileManager.GetFile(updateFile.Url))
                                    End If

                                    ' A matched tag is replaced by a pair with a Nothing value.
                                    ' Unmatched tags stay in the list, so the whole list is
                                    ' written back with only the matched tags emptied.
                                    tagUpdateList(i) = New Media.TagValuePair(pair.Name, pair.Code, Nothing)
                                    Exit For
                                End If
                            Next
                        Next

                        If singleTagChanges Then
                            tagChanges = True

                            ' When ID3v2 tags change, ID3v1 values whose codes are not among the
                            ' ID3v2 codes are added to the list. This carries data held only in
                            ' ID3v1 into the saved ID3v2 list.
                            Using stream As IO.Stream = Media.StorageManager.OpenReadStream(updateFile.Url, IO.FileOptions.None)
                                For Each pair As Media.TagValuePair In Media.File.Tagging.Id3.ReadId3V1Tags(stream, True)
                                    If Not removedTags.Contains(pair.Code) Then
                                        tagUpdateList.Add(pair)
                                    End If
                                Next
                            End Using

                            saveInformation.UpdatedTags = tagUpdateList
                            saveInformation.UpdatedTagsFormat = Media.TagFormat.Id3V2
                            updateList.Add(saveInformation)
                        End If
                    End If

                    tagUpdateList = Media.File.GetFileTags(updateFile.Url, Media.TagFormat.Ape2, False)

                    If tagUpdateList.Count > 0 Then
                        ' Reset so the APEv2 result is judged only by APEv2 matches. tagChanges
                        ' still remembers an ID3v2 match for the file count.
                        singleTagChanges = False

                        For i As Integer = tagUpdateList.Count - 1 To 0 Step -1
                            Dim pair As Media.TagValuePair = tagUpdateList(i)

                            If pair.Name Is Nothing OrElse TypeOf pair.Value Is Media.Picture Then
                                tagUpdateList.RemoveAt(i)
                            Else
                                For j As Integer = removeTagArray.Length - 1 To 0 Step -1
                                    If String.Compare(pair.Name, removeTagArray(j), StringComparison.OrdinalIgnoreCase) = 0 Then
                                        singleTagChanges = True
                                        tagUpdateList(i) = New Media.TagValuePair(pair.Name, pair.Code, Nothing)

                                        If pair.Code = Media.TagCode.FileCueSheet Then
                                            hasCueSheetChanges = True
                                            Media.CueSheetManager.RemoveCueSheetFromCache(Media.FileManager.GetFile(updateFile.Url))
                                        End If

                                        Exit For
                                    End If
                                Next
                            End If
                        Next

                        If singleTagChanges Then
                            tagChanges = True
                            saveInformation.UpdatedTags = tagUpdateList
                            saveInformation.UpdatedTagsFormat = Media.TagFormat.Ape2
                            updateList.Add(saveInformation)
                        End If
                    End If

                    If tagChanges Then
                        queuedFileCount += 1
                    End If

                    ' Files in Id3 format are done here, so the generic TagFormat.None path below
                    ' is skipped for them.
                    Continue For
                End If

                ' Other formats follow the same matching, except that removing Lyrics clears both
                ' lyric flags.
                Dim tagPairs As List(Of Media.TagValuePair) = Media.File.GetFileTags(updateFile.Url, Media.TagFormat.None, False)

                For i As Integer = tagPairs.Count - 1 To 0 Step -1
                    Dim pair As Media.TagValuePair = tagPairs(i)

                    If pair.Name Is Nothing OrElse TypeOf pair.Value Is Media.Picture Then
                        tagPairs.RemoveAt(i)
                        Continue For
                    End If

                    For j As Integer = 0 To removeTagArray.Length - 1
                        If String.Compare(removeTagArray(j), pair.Name, StringComparison.OrdinalIgnoreCase) = 0 Then
                            tagChanges = True

                            If pair.Code = Media.TagCode.Lyrics Then
                                updateFile.SetHasLyrics(False, False)
                            ElseIf pair.Code = Media.TagCode.FileCueSheet Then
                                hasCueSheetChanges = True
                                Media.CueSheetManager.RemoveCueSheetFromCache(Media.FileManager.GetFile(updateFile.Url))
                            End If

                            tagPairs(i) = New Media.TagValuePair(pair.Name, pair.Code, Nothing)
                            Exit For
                        End If
                    Next
                Next

                If tagChanges Then
                    queuedFileCount += 1
                    saveInformation.UpdatedTags = tagPairs
                    saveInformation.UpdatedTagsFormat = Media.TagFormat.None
                    updateList.Add(saveInformation)
                End If
            Next

            ' All queued saves are sent in a single SaveFiles call after every file has been
            ' examined.
            Media.FileManager.SaveFiles(updateList, True)

            ' Content listeners are notified once, and only if a cue sheet tag was removed from
            ' some file.
            If hasCueSheetChanges Then
                MusicBeeMain.OnNotifyContentInvalidated(Nothing)
            End If

            UpdatedFileCount = queuedFileCount
        End If

        ' Both modes end with OK, so the caller can read UpdatedFileCount. The close button
        ' instead leaves Cancel.
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub closeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
End Class
