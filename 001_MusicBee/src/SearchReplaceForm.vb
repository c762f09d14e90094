' Runs a two-stage search and replace over the tag values of a set of media files. LoadTracks
' stores the files and groups cue-backed entries by path. The first ApplyBt click computes every
' replacement into grid rows without touching the files, then expands the form and relabels the
' buttons. A second click, recognised by its "Apply Changes" caption, writes the values of rows
' marked OK into the files, repeats them on entries sharing a cue-backed file, queues tag writes
' and refreshes the library. RestoreDefaultState returns to the search stage, and find and replace
' history lives in parallel lists persisted as ChrW(1)-separated strings.
Imports System.Text.RegularExpressions
Imports MusicBee.Media

Partial Friend NotInheritable Class SearchReplaceForm

#Region "Member variables"
  Private allFiles As List(Of MediaFile)
  ''' <summary>
  ''' Cue-backed entries keyed by file path, filled in LoadTracks, so a change applied to one entry
  ''' can be repeated on every other entry that lives in the same file.
  ''' </summary>
  Private ReadOnly filesOrganised As Dictionary(Of FilePath2, List(Of MediaFile))
  Private minSize As System.Drawing.Size
  Private ReadOnly extraHeight As Integer
  ''' <summary>
  ''' Size RestoreDefaultState returns the form to; AdjustLayout keeps its width in step with the
  ''' expanded form.
  ''' </summary>
  Private defaultSize As Size
  ''' <summary>
  ''' Window bounds last seen while expanded; when collapsed, its size is saved with the current
  ''' location, and its height is reused the next time the form expands.
  ''' </summary>
  Private prevOptions As Rectangle
  Private expanded As Boolean
  Private ReadOnly updateChecker As FileUpdateChecker

  Private ReadOnly findHistory As List(Of String)
  ''' <summary>
  ''' Index i of this list pairs with index i of the three option lists below and with item i of
  ''' ReplaceWithBox; every insert and removal touches all four.
  ''' </summary>
  Private ReadOnly replaceHistory As List(Of String)
  Private ReadOnly regexHistory As List(Of Boolean)
  Private ReadOnly wholeWordHistory As List(Of Boolean)
  Private ReadOnly matchCaseHistory As List(Of Boolean)

  Private ReadOnly checkColumn As GridControlBase.ListColumn
  Private ReadOnly fileColumn As GridControlBase.ListColumn
  Private ReadOnly tagColumn As GridControlBase.ListColumn
  Private ReadOnly beforeColumn As GridControlBase.ListColumn
  Private ReadOnly afterColumn As GridControlBase.ListColumn

  Private ReadOnly fileErrorProvider As System.Windows.Forms.ErrorProvider
#End Region

#Region "LoadTracks"
  ''' <summary>
  ''' Each cue-backed file is added to the group for its path, the first one included, so a group
  ''' holds every loaded entry sharing that file.
  ''' </summary>
  Public Sub LoadTracks(ByVal aFiles As List(Of MediaFile))

    For Each lFile As MediaFile In aFiles
      If lFile.IsCueBacked() Then
        Dim lList As List(Of MediaFile)
        If Not Me.filesOrganised.TryGetValue(lFile.Path, lList) Then
          lList = New List(Of MediaFile)
          Me.filesOrganised.Add(lFile.Path, lList)
        End If
        lList.Add(lFile)
      End If
    Next

    ' allFiles, not aFiles, is what the preview searches and what the update check and file counts
    ' use.
    Me.allFiles = DragDropUtil.CopyTracks(aFiles)

    'Add file count
    Me.fileNumberLabel.Text = TextUtilities.FormatCount(CountKind.Files, aFiles.Count) & Localiser.GetText("sRpl.msg.sefose", " selected for search")
  End Sub
#End Region

#Region "OnLocationChanged"

  ''' <summary>
  ''' While collapsed, the saved bounds pair the current location with the expanded size in
  ''' prevOptions, so the dialog reopens at its preview size; nothing is saved while minimised or
  ''' before the handle exists.
  ''' </summary>
  Protected Overrides Sub OnLocationChanged(ByVal e As EventArgs)

    'Save window position (while collapsed, with the expanded size)
    If Me.IsHandleCreated AndAlso (Me.WindowState <> FormWindowState.Minimized) Then DialogStateStore.SetState(Of Rectangle)("sRpl.Bounds", If(Me.expanded, Me.WindowBounds(), New Rectangle(Me.Location, Me.prevOptions.Size)))

  End Sub

#End Region

#Region "ApplyLayout"

  Protected Overrides Sub ApplyLayout(ByVal original As Rectangle, ByVal current As Rectangle)

    'Adjust layout
    Me.AdjustLayout()

  End Sub

#End Region

  Protected Overrides Sub OnShown(ByVal e As EventArgs)
    Me.SearchBox.FocusControl()
    ' Starts updateChecker on the loaded files as soon as the dialog shows, handing it the error
    ' provider and ApplyBt; the apply stage later asks it to confirm before writing.
    Me.updateChecker.StartCheck(Me.allFiles, Me.fileErrorProvider, Me.ApplyBt, 1024)
  End Sub


#Region "AdjustLayout"
  Private Sub AdjustLayout()

    'Set calculated size
    Me.OuterGrid.ClientBounds = Me.ClientArea()
    ' The grid fills the outer grid's width less 23 and reaches to 8 pixels above its bottom; the
    ' buttons and count label are then right-aligned to the grid's right edge.
    Me.replaceTagGrid.Dimensions = New Size(Me.OuterGrid.ItemWidth - 23, Me.OuterGrid.Height - Me.replaceTagGrid.TopEdge - 8)
    Me.replaceTagGrid.CalculateToolTipWidth()
    Me.replaceTagGrid.CalculateDropDownList(False)
    Me.ApplyBt.LeftEdge = Me.replaceTagGrid.RightEdge - Me.ApplyBt.ItemWidth
    Me.CancelBt.LeftEdge = Me.ApplyBt.LeftEdge
    Me.fileNumberLabel.LeftEdge = Me.replaceTagGrid.RightEdge - Me.fileNumberLabel.ItemWidth

    'Store size if expanded
    If Me.expanded Then
      ' Only an expanded form records its size, so a resize made while collapsed never overwrites
      ' the preview size stored under sRpl.Bounds.
      Me.defaultSize.Width = Me.Width
      Me.prevOptions = Me.WindowBounds()
      DialogStateStore.SetState(Of Rectangle)("sRpl.Bounds", Me.prevOptions)
    End If

    Me.Invalidate()
  End Sub

#End Region

#Region "CancelBt_Click"
  Private Sub CancelBt_Click(ByVal sender As Object, ByVal e As EventArgs)
    Me.Cursor = Cursors.Default
    ' The caption tells the stage: after a preview it reads "Start Over" and returns to the search
    ' stage without closing; otherwise the dialog closes with Cancel.
    If Me.CancelBt.Text = Localiser.GetText("sRpl.btn.StOv", "Start Over") Then
      Me.RestoreDefaultState()
      Me.fileNumberLabel.Text = TextUtilities.FormatCount(CountKind.Files, Me.allFiles.Count) & Localiser.GetText("sRpl.msg.sefose", " selected for search")
      Return
    End If
    Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
  End Sub

#End Region

#Region "ApplyBt_Click"
  Private Sub ApplyBt_Click(ByVal sender As Object, ByVal e As EventArgs)
    Dim currentTag As TagCode
    Dim dvf As MediaFile
    Dim justModifiedValue As String = String.Empty
    Dim originalValue As String
    Dim displayValue As String
    Dim genres() As String = New String(99) {}
    Dim cs As StringComparison = If(Me.CaseSensitivityCb.Checked, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)

    'Check that search and replace results can be applied
    If Me.ApplyBt.Text = Localiser.GetText("sRpl.btn.ApCh", "Apply Changes") Then

      'Confirm that the files can be updated
      If Me.updateChecker.ConfirmUpdate() Then

        'Set to wait cursor
        Me.Cursor = Cursors.WaitCursor

        'Update history
        Me.UpdateHistory()

        'Apply changes
        Dim doneFiles As New HashSet(Of FilePath2)(PathComparer2.Instance)
        Dim uiAction As New TrackSelection(Localiser.GetText("Main.menu.SeanRe", "Search and Replace"))
        Dim changeRecords As New List(Of TagChangeRecord)
        Dim updatedFiles As New List(Of MediaFile)

        ' Apply stage: each row marked OK carries, in its Tag, the file and a tag/new-value pair
        ' built during the preview.
        For i As Integer = 0 To Me.replaceTagGrid.RowCount() - 1
          Dim row As GridControlBase.GridRow = Me.replaceTagGrid.GetRow(i)
          If row.IsOK() Then
            Dim tags As Object() = CType(row.Tag(), Object())
            dvf = DirectCast(tags(0), MediaFile)
            Dim mapping As KeyValuePair(Of TagCode, String) = CType(tags(1), KeyValuePair(Of TagCode, String))

            'Record each file once
            If doneFiles.Add(dvf.Path) Then
              ' doneFiles ensures each file gets its artwork reset, update entry and change record
              ' once, however many of its tags change.
              If AppState.ArtworkCacheEnabled Then ArtworkService2.ResetTrackArtwork(dvf)
              updatedFiles.Add(dvf)
              changeRecords.Add(New TagChangeRecord(dvf, uiAction))
            End If

            'Genre splits
            If mapping.Key = TagCode.Genre AndAlso dvf.HasTagValue(TagCode.GenreSplits) Then
              ' For genre-split files the new value, Chr(0)-separated from the preview, replaces
              ' the splits and the first split becomes Genre.
              dvf.SetTagValue(TagCode.GenreSplits, mapping.Value)
              If dvf.SplitTagValues(TagCode.Genres, genres) >= 0 Then
                dvf.SetTagValue(TagCode.Genre, genres(0))
              End If

            Else
              'Set value
              Select Case mapping.Key
                ' Counts are parsed as UInt16; text that fails to parse makes TryParse yield 0,
                ' which is written back to the property.
                Case TagCode.FilePlayCount
                  UInt16.TryParse(mapping.Value, dvf.PlayCount)
                Case TagCode.FileSkipCount
                  UInt16.TryParse(mapping.Value, dvf.SkipCount)
                Case TagCode.ArtistPeople
                  ' For MP3 files the musician credits are also rebuilt from the member names in
                  ' the new value, before the people tag itself is set.
                  If TagReader.GetFileType(dvf.Path) = FileType.Mp3 Then dvf.SetTagValue(TagCode.MusicianCredits, TagReader.MediaCatalog.ToRoleMemberString(TagReader.MediaCatalog.ExtractMemberNames(mapping.Value)))
                  dvf.SetTagValue(TagCode.ArtistPeople, mapping.Value)
                Case Else
                  dvf.SetTagValue(mapping.Key, mapping.Value)
              End Select
            End If

            'Update the other entries that refer to the same file
            Dim fileList As List(Of MediaFile)
            ' Other entries of the same cue-backed file get the same value, but only with the
            ' genre-split handling and a plain SetTagValue, not the count parsing or musician
            ' credits above.
            If dvf.IsCueBacked() AndAlso Me.filesOrganised.TryGetValue(dvf.Path, fileList) Then
              For Each dvf1 As MediaFile In fileList

                'Genre splits
                If mapping.Key = TagCode.Genre AndAlso dvf1.HasTagValue(TagCode.GenreSplits) Then
                  dvf1.SetTagValue(TagCode.GenreSplits, mapping.Value)
                  If dvf1.SplitTagValues(TagCode.Genres, genres) >= 0 Then
                    dvf1.SetTagValue(TagCode.Genre, genres(0))
                  End If

                Else
                  'Set value
                  dvf1.SetTagValue(mapping.Key, mapping.Value)
                End If

              Next
            End If
          End If
        Next

        'Queue tag writes
        TrackLibrary.QueueTagWrites(changeRecords)

        'Update library
        Program.UpdateTracks(updatedFiles, TagCode.None, False)

        'Update file number label
        Me.RestoreDefaultState()
        ' Set after RestoreDefaultState, because its HintModifiedFields call would otherwise leave
        ' the selection count on the label.
        Me.fileNumberLabel.Text = TextUtilities.FilesUpdatedMessage(updatedFiles.Count, 0)
      Else
        ' If the update is not confirmed, nothing is written and the dialog just returns to the
        ' search stage.
        Me.RestoreDefaultState()
      End If

      'Apply selection in search box
      Me.SearchBox.FocusControl()
      Me.SearchBox.SelectText(0, Me.SearchBox.Text.Length)
      Return

    End If

    'Test for correct regular expression
    If Me.NavreCb.Checked Then
      ' A trial replace on a dummy string throws for an invalid pattern or replacement, so the
      ' error shows before any control is disabled.
      Try
        ' Check regular expression is valid
        Dim testString As String
        testString = "test"
        Regex.Replace(testString, Me.SearchBox.Text, Me.ReplaceWithBox.Text, RegexOptions.None)
      Catch ex As Exception
        MessageDialog.ShowError(Localiser.GetText("sRpl.msg.Navre", "No a valid regular expression:") & Environment.NewLine & ex.Message)
        Return
      End Try
    End If

    'Update history
    Me.UpdateHistory()

    'Disable controls
    Me.SearchBox.EnabledFlag = False
    Me.TagCombo.EnabledFlag = False
    Me.ReplaceWithBox.EnabledFlag = False
    Me.NavreCb.EnabledFlag = False
    Me.CaseSensitivityCb.EnabledFlag = False
    Me.WholeWordCb.EnabledFlag = False
    Me.ApplyBt.EnabledFlag = False
    Me.CancelBt.Text = Localiser.CancelText

    Me.Cursor = Cursors.WaitCursor
    Me.replaceTagGrid.PreBatchEditBegin()

    ' SearchField was just stored from TagCombo by UpdateHistory. Searching all tags shows a tag
    ' column, while a single field hides it and names the field in the before/after headers.
    If SettingsStore.SearchReplaceSettings.SearchField = TagCode.None Then
      Me.tagColumn.Width = DisplayScale.ScaleHorizontal(100)
      Me.beforeColumn.Width = DisplayScale.ScaleHorizontal(110)
      Me.beforeColumn.HeaderText = ""
      Me.afterColumn.HeaderText = ""
    Else
      Me.tagColumn.Width = 0
      Me.beforeColumn.Width = DisplayScale.ScaleHorizontal(160)
      Me.beforeColumn.HeaderText = Me.TagCombo.Text
      Me.afterColumn.HeaderText = Me.TagCombo.Text
    End If

    Me.beforeColumn.HeaderText &= Localiser.GetText("sRpl.msg. before", " before")
    Me.afterColumn.HeaderText &= Localiser.GetText("sRpl.msg. after", " after")
    Dim gridSize As Size = Me.replaceTagGrid.ClientSize()
    Me.afterColumn.Width = gridSize.Width - Me.checkColumn.Width - Me.fileColumn.Width - Me.tagColumn.Width - Me.beforeColumn.Width

    Me.replaceTagGrid.PreBatchEditEnd()

    Me.Update()

    'Apply search and replace
    Dim stringsToSearch() As TagCode
    ' Builds the tags to search: for all tags, every editable tag of string, enum or URL kind plus
    ' the multi-artist and multi-composer tags; Artist and Composer also search their people
    ' variants.
    If SettingsStore.SearchReplaceSettings.SearchField = TagCode.None Then
      Dim persistentTags As New List(Of TagCode)
      'Select text tags
      For Each Item As ColumnDefinition In TagCache.GetTagList(TagFlags.Editable, True)
        If Item.ValueKind = DataType.String OrElse Item.ValueKind = DataType.Enum OrElse Item.ValueKind = DataType.Url Then persistentTags.Add(Item.Code)
      Next
      persistentTags.Add(TagCode.MultiArtist)
      persistentTags.Add(TagCode.MultiComposer)
      stringsToSearch = persistentTags.ToArray

    ElseIf SettingsStore.SearchReplaceSettings.SearchField = TagCode.Artist Then
      stringsToSearch = New TagCode() {TagCode.Artist, TagCode.ArtistPeople}

    ElseIf SettingsStore.SearchReplaceSettings.SearchField = TagCode.Composer Then
      stringsToSearch = New TagCode() {TagCode.Composer, TagCode.ComposerPeople}
    Else
      stringsToSearch = New TagCode() {SettingsStore.SearchReplaceSettings.SearchField}
    End If

    ' Counts files with at least one match, not rows; a file matching in three tags adds one.
    Dim occurences As Integer = 0
    For i As Integer = 0 To Me.allFiles.Count - 1
      dvf = Me.allFiles(i)

      Dim foundMatch As Boolean = False
      For k As Integer = 0 To stringsToSearch.Length - 1
        currentTag = stringsToSearch(k)
        originalValue = dvf.GetTagValue(currentTag)
        ' People and genre-split values hold entries separated by Chr(0), shown as "; ". The
        ' replace runs on the raw value, then every "; " in the result becomes a separator, so in
        ' a value holding A and B, replacing "A" with "A; C" yields three entries A, C and B.
        If currentTag = TagCode.ArtistPeople OrElse currentTag = TagCode.ComposerPeople Then
          originalValue = dvf.GetTagValue(currentTag).Replace(Chr(0), "; ")
          justModifiedValue = ReplaceMatching(dvf.GetTagValue(currentTag), cs)
          If justModifiedValue Is Nothing Then Continue For
          justModifiedValue = justModifiedValue.Replace("; ", Chr(0))
          displayValue = justModifiedValue.Replace(Chr(0), "; ")
        ElseIf currentTag = TagCode.Genre AndAlso dvf.HasTagValue(TagCode.GenreSplits) Then
          originalValue = dvf.GetTagValue(TagCode.GenreSplits).Replace(Chr(0), "; ")
          justModifiedValue = ReplaceMatching(dvf.GetTagValue(TagCode.GenreSplits), cs)
          If justModifiedValue Is Nothing Then Continue For
          justModifiedValue = justModifiedValue.Replace("; ", Chr(0))
          displayValue = justModifiedValue.Replace(Chr(0), "; ")
        Else
          ' An empty tag in the Title to Year code range is skipped, so it can never gain a value
          ' here; other empty tags still go through ReplaceMatching.
          If currentTag >= TagCode.Title AndAlso currentTag <= TagCode.Year AndAlso Not dvf.HasTagValue(currentTag) Then Continue For
          displayValue = Nothing
          justModifiedValue = ReplaceMatching(originalValue, cs)
        End If

        If justModifiedValue IsNot Nothing Then
          foundMatch = True
          ' Cells 1 to 4 hold the file name, tag name, old value and new value; cell 0 is left
          ' empty.
          Dim cells(4) As String
          cells(1) = DragDropUtil.GetTrackDisplayName(dvf)
          cells(2) = TagCache.GetTagName(If(currentTag = TagCode.ArtistPeople, TagCode.Artists, If(currentTag = TagCode.ComposerPeople, TagCode.Composers, currentTag)))
          cells(3) = originalValue
          cells(4) = If(displayValue, justModifiedValue)
          ' The row's Tag pairs the file with the tag and the raw new value, which is exactly what
          ' the apply stage reads back.
          Me.replaceTagGrid.AddRowWait(New LabelSet(cells, New Object() {dvf, New KeyValuePair(Of TagCode, String)(currentTag, justModifiedValue)}, True))
        End If
      Next
      If foundMatch Then occurences += 1
    Next

    Me.replaceTagGrid.PostBatchEdit()

    Me.Cursor = Cursors.Default

    If occurences = 0 Then
      MessageDialog.ShowInformation(Localiser.GetText("sRpl.msg.Nomafo", "No matches found."))
      Me.HintModifiedFields()
      Return
    End If

    'Update file number label
    Me.fileNumberLabel.Text = TextUtilities.FormatCount(CountKind.Files, occurences)

    'Update button text
    Me.CancelButton = Nothing
    ' Clearing CancelButton and the button's DialogResult stops Escape or a Start Over click from
    ' closing the dialog.
    Me.CancelBt.DialogResult = System.Windows.Forms.DialogResult.None
    Me.CancelBt.Text = Localiser.GetText("sRpl.btn.StOv", "Start Over")
    Me.ApplyBt.EnabledFlag = True
    Me.ApplyBt.Text = Localiser.GetText("sRpl.btn.ApCh", "Apply Changes")

    'Expand form
    Me.MaximumSize = Size.Empty
    ' Re-expands to the height of the previous expansion if there was one; otherwise the outer
    ' grid grows by extraHeight plus 25 scaled pixels, and the minimum size rises by the same
    ' amount.
    Dim addedHeight As Integer = Me.extraHeight + DisplayScale.ScaleVertical(25)
    If Not Me.prevOptions.Size.IsEmpty Then
      Me.Height = Me.prevOptions.Height
    Else
      Me.OuterGrid.Dimensions = New Size(Me.OuterGrid.ItemWidth, Me.OuterGrid.Height + addedHeight)
    End If
    Me.expanded = True
    Me.MinimumSize = New Size(Me.minSize.Width, Me.minSize.Height + addedHeight)

  End Sub
#End Region

#Region "ReplaceMatching"

  ''' <summary>
  ''' Uses RegEx if RegEx is selected. Returns nothing if no replacement was done.
  ''' </summary>
  ''' <param name="str">the value to search</param>
  ''' <param name="aCaseSensitive">specifies if normal replacement is case sensitive</param>
  ''' <returns>replaced string.</returns>
  ''' <remarks></remarks>
  Private Function ReplaceMatching(ByVal str As String, ByVal aCaseSensitive As StringComparison) As String

    ' The regex path returns Nothing when the result is ordinally unchanged; the plain path below
    ' returns text whenever a match was found, even if replacing leaves it the same.
    If Me.NavreCb.Checked Then
      'Regex replacement
      Dim RetVal As String = Regex.Replace(str, Me.SearchBox.Text, Me.ReplaceWithBox.Text, If(Me.CaseSensitivityCb.Checked, RegexOptions.None, RegexOptions.IgnoreCase))
      If String.Compare(RetVal, str, StringComparison.Ordinal) = 0 Then RetVal = Nothing
      Return RetVal
    End If

    'Normal replacement
    Dim counter As Integer = 0
    ' The search start resumes after each inserted replacement, so replacing "a" with "aa" never
    ' matches its own output. Replacing "a" with "bb" in "aXa" gives "bbXa" and a restart at 2,
    ' then "bbXbb", and position 5 reaches the length.
    Dim preventEndlessLoop As Integer = 0
    Do
      If Me.WholeWordCb.Checked Then
        preventEndlessLoop = TextUtilities.IndexOfWord(str, Me.SearchBox.Text, preventEndlessLoop, aCaseSensitive)
      Else
        preventEndlessLoop = str.IndexOf(Me.SearchBox.Text, preventEndlessLoop, aCaseSensitive)
      End If
      If preventEndlessLoop = -1 Then
        ' counter is still zero here only when no replacement was made, which Nothing signals to
        ' the caller.
        If counter = 0 Then Return Nothing
        Exit Do
      End If
      str = str.Substring(0, preventEndlessLoop) & Me.ReplaceWithBox.Text & str.Substring(preventEndlessLoop + Me.SearchBox.Text.Length)
      preventEndlessLoop += Me.ReplaceWithBox.Text.Length
      If preventEndlessLoop >= str.Length Then Exit Do
      counter += 1
    Loop
    Return str
  End Function

#End Region

#Region "RestoreDefaultState"
  Private Sub RestoreDefaultState()

    'Reset button text and re-enable controls
    Me.expanded = False
    Me.ApplyBt.Text = Localiser.GetText("sRpl.btn.Preview", "Preview")
    Me.HintModifiedFields()

    'Resize form
    Dim overallChangeY As Integer = Me.Height - Me.defaultSize.Height
    ' The grid shrinks by however much the form had grown beyond defaultSize, measured before the
    ' resize.
    Me.ApplyClientSize(Me.defaultSize)
    Me.OuterGrid.Height -= overallChangeY
    Me.MinimumSize = Me.minSize
    ' MaximumSize pins the collapsed form to defaultSize until a preview clears it; Escape and the
    ' Cancel button close the dialog again.
    Me.MaximumSize = Me.defaultSize
    Me.CancelButton = Me.CancelBt
    Me.CancelBt.DialogResult = System.Windows.Forms.DialogResult.Cancel
  End Sub
#End Region

#Region "HintModifiedFields"
  ''' <summary>
  ''' Unlocks the inputs and resets the Cancel caption and file count; RestoreDefaultState and the
  ''' no-match path both end here.
  ''' </summary>
  Private Sub HintModifiedFields()
    'Re-enable controls
    Me.SearchBox.EnabledFlag = True
    Me.TagCombo.EnabledFlag = True
    Me.ReplaceWithBox.EnabledFlag = True
    Me.NavreCb.EnabledFlag = True
    Me.CaseSensitivityCb.EnabledFlag = True
    Me.WholeWordCb.EnabledFlag = True
    Me.ApplyBt.EnabledFlag = True
    Me.CancelBt.Text = Localiser.CloseText
    Me.Cursor = Cursors.Default
    Me.fileNumberLabel.Text = TextUtilities.FormatCount(CountKind.Files, Me.allFiles.Count) & Localiser.GetText("sRpl.msg.sefose", " selected for search")

  End Sub
#End Region

  ''' <summary>
  ''' Whole-word matching applies only to the plain replace, so it is unchecked and disabled while
  ''' regex is on.
  ''' </summary>
  Private Sub NavreCb_Click(ByVal sender As Object, ByVal e As EventArgs)
    Me.WholeWordCb.EnabledFlag = Not Me.NavreCb.Checked
    If Me.NavreCb.Checked Then Me.WholeWordCb.Checked = False
  End Sub

  Private Sub SearchBox_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
    If Me.SearchBox.Text.Length = 0 Then
      Me.ApplyBt.EnabledFlag = False
    Else
      If Not Me.ApplyBt.EnabledFlag Then
        Me.ApplyBt.EnabledFlag = True
      End If
    End If
  End Sub

  ''' <summary>
  ''' Restores the three options saved with the chosen replacement; the index lines up because
  ''' ReplaceWithBox is filled from replaceHistory in the same order.
  ''' </summary>
  Private Sub ReplaceWithBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
    Me.NavreCb.Checked = Me.regexHistory(Me.ReplaceWithBox.SelectedIndex)
    Me.WholeWordCb.Checked = Me.wholeWordHistory(Me.ReplaceWithBox.SelectedIndex)
    Me.CaseSensitivityCb.Checked = Me.matchCaseHistory(Me.ReplaceWithBox.SelectedIndex)
  End Sub

#Region "UpdateSearchHistory"
  Private Sub GetHistory()

    Me.findHistory.Clear()
    Me.replaceHistory.Clear()
    Me.regexHistory.Clear()
    Me.wholeWordHistory.Clear()
    Me.matchCaseHistory.Clear()

    'Get search history
    If SettingsStore.SearchReplaceSettings.SearchHistory IsNot Nothing Then
      For Each f As String In SettingsStore.SearchReplaceSettings.SearchHistory.Split(ChrW(1))
        Me.findHistory.Add(f)
        Me.SearchBox.AddToList(f)
      Next
    End If

    'Get replace history
    If SettingsStore.SearchReplaceSettings.ReplaceHistory IsNot Nothing Then
      For Each f As String In SettingsStore.SearchReplaceSettings.ReplaceHistory.Split(ChrW(1))
        ' Each replace entry ends with three T/F flags for regex, whole word and match case:
        ' "fooTFT" gives text "foo" with regex and match case on.
        Dim l As String = f.Substring(0, f.Length - 3)
        Me.replaceHistory.Add(l)
        Me.ReplaceWithBox.AddToList(l)
        Me.regexHistory.Add(f(f.Length - 3) = "T"c)
        Me.wholeWordHistory.Add(f(f.Length - 2) = "T"c)
        Me.matchCaseHistory.Add(f(f.Length - 1) = "T"c)
      Next
    End If
  End Sub

  Private Sub UpdateHistory()
    Dim pos As Integer
    Dim sb As New System.Text.StringBuilder(4096)

    'Update find history list
    If Me.SearchBox.Text.Length > 0 Then
      ' Moves the search text to the front, dropping an older duplicate, and persists at most the
      ' 10 most recent entries; the in-memory list is not trimmed.
      Dim findPos As Integer = Me.findHistory.IndexOf(Me.SearchBox.Text)
      If findPos <> -1 Then Me.findHistory.RemoveAt(findPos)
      Me.findHistory.Insert(0, Me.SearchBox.Text)

      'Truncate history list
      Dim findHistoryStop As Integer = Me.findHistory.Count - 1
      If findHistoryStop >= 10 Then findHistoryStop = 9
      For i As Integer = 0 To findHistoryStop
        sb.Append(Me.findHistory(i))
        If i < findHistoryStop Then sb.Append(ChrW(1))
      Next
      SettingsStore.SearchReplaceSettings.SearchHistory = sb.ToString

      'Update with current working array info
      Me.SearchBox.ClearList()
      Me.SearchBox.AddItemsToList(Me.findHistory.ToArray)
      Me.SearchBox.Text = Me.findHistory(0)

    End If

    SettingsStore.SearchReplaceSettings.SearchField = CType(Me.TagCombo.SelectedItem, ColumnDefinition).Code

    'Update replace history list
    If Me.ReplaceWithBox.Text.Length > 0 Then
      ' A repeated replacement text is matched on text alone, so its old flags are dropped and the
      ' current options are saved with it.
      pos = Me.replaceHistory.IndexOf(Me.ReplaceWithBox.Text)
      If pos <> -1 Then
        Me.replaceHistory.RemoveAt(pos)
        Me.regexHistory.RemoveAt(pos)
        Me.wholeWordHistory.RemoveAt(pos)
        Me.matchCaseHistory.RemoveAt(pos)
      End If
      Me.replaceHistory.Insert(0, Me.ReplaceWithBox.Text)

      Me.regexHistory.Insert(0, Me.NavreCb.Checked)
      Me.wholeWordHistory.Insert(0, Me.WholeWordCb.Checked)
      Me.matchCaseHistory.Insert(0, Me.CaseSensitivityCb.Checked)

      Dim comboStop As Integer = Me.replaceHistory.Count - 1
      If comboStop >= 10 Then comboStop = 9

      'Each entry is the text followed by its three option flags
      sb.Length = 0
      For i As Integer = 0 To comboStop
        sb.Append(Me.replaceHistory(i))
        sb.Append(If(Me.regexHistory(i), "T", "F"))
        sb.Append(If(Me.wholeWordHistory(i), "T", "F"))
        sb.Append(If(Me.matchCaseHistory(i), "T", "F"))
        If i < comboStop Then sb.Append(ChrW(1))
      Next

      'Update History
      SettingsStore.SearchReplaceSettings.ReplaceHistory = sb.ToString

      'Update with current working array info
      Me.ReplaceWithBox.ClearList()
      ' The combo gets the full in-memory list in the same order as the flag lists, keeping
      ' indexes aligned for ReplaceWithBox_SelectedIndexChanged.
      Me.ReplaceWithBox.AddItemsToList(Me.replaceHistory.ToArray)
      Me.ReplaceWithBox.Text = Me.replaceHistory(0)

    End If

  End Sub

#End Region

End Class
