' Finds groups of media files whose chosen tag values match, and lists them so the user can pick a
' kept file and its duplicates in each group. It then hides, deletes, replaces with ASX
' references, or exports the duplicates. Load sorts the files by the selected fields and collects
' runs that match each run's first file. It builds a six-column list in which every group's rows
' are followed by a separator row with no Tag. Dragging moves a path between the kept and
' duplicate sides within one group, and the action code walks the same group layout. A second list
' shows files already flagged as duplicates so the flag can be cleared.
Imports MusicBee.Controls
Imports MusicBee.Media

Partial Friend Class DuplicatesManagerPanel
  Inherits DesignerPanel

  ''' <summary>
  ''' Set to True by ExecuteAction just before it invokes the playlist save command for the export
  ''' action.
  ''' </summary>
  Public IsPlaylistExport As Boolean = False

  Private ReadOnly parentDialog As DuplicatesManagerDialog
  ''' <summary>
  ''' The fields that define a duplicate, in the order used for sorting and comparing. The
  ''' constructor fills it from settings and selectedTag_Click rebuilds it from the menu. The last
  ''' file list is reloaded with it.
  ''' </summary>
  Private duplicateFields As List(Of TagCode) = New List(Of TagCode)
  ''' <summary>
  ''' The list passed to the last Load call, kept so that selectedTag_Click can rerun the search.
  ''' Load sorts it in place.
  ''' </summary>
  Private files As List(Of MediaFile)
  ''' <summary>
  ''' True only between a DragStarting that found a non-empty path and the following DragDrop.
  ''' DragOver refuses every drop while it is False.
  ''' </summary>
  Private isDragInitiated As Boolean = False
  ''' <summary>
  ''' Tag value of the row the drag began on; DragOver accepts only target rows carrying the same
  ''' Tag.
  ''' </summary>
  Private dragSourceParentIndex As Integer
  Private dragSourceIndex As Integer
  ''' <summary>
  ''' True when the drag began in columns 0 to 3 (the kept-file side), False for columns 4 and 5
  ''' (the duplicate side).
  ''' </summary>
  Private isDragSourceLeftSide As Boolean
  Private sortingFields As FieldSortOrder()
  ''' <summary>
  ''' Area of the "Selected Tags" selector as drawn by OnPaint; OnMouseClick uses it to hit-test
  ''' clicks that open the tag menu.
  ''' </summary>
  Private tagsSelectorBounds As Rectangle

  Private ReadOnly checkedColumn As New ListView.ColumnHeader
  Private ReadOnly includedTrackColumn As New ListView.ColumnHeader
  Private ReadOnly includedPathColumn As New ListView.ColumnHeader
  Private ReadOnly includedAttribColumn As New ListView.ColumnHeader
  Private ReadOnly excludedPathColumn As New ListView.ColumnHeader
  Private ReadOnly excludedAttribColumn As New ListView.ColumnHeader

  Private ReadOnly markedCheckedColumn As New ListView.ColumnHeader
  Private ReadOnly markedExcludedTrackColumn As New ListView.ColumnHeader
  Private ReadOnly markedExcludedPathColumn As New ListView.ColumnHeader
  Private ReadOnly markedExcludedAttribColumn As New ListView.ColumnHeader

  Private Shared ReadOnly selectedTagsText As String = Localisation.GetTranslation("Main.menu.SeTa", "Selected Tags")
  ''' <summary>
  ''' Each item click goes to selectedTag_Click, which toggles the item and reruns the search.
  ''' </summary>
  Private ReadOnly selectedTagsMenu As New SelectedTagsContextMenu(True, AddressOf selectedTag_Click)

  Public Sub New(ByVal parent As DuplicatesManagerDialog)
    Me.parentDialog = parent
    SuspendLayout()

    InitializeComponent()

    checkedColumn.Width = 21%
    checkedColumn.MaximumWidth = 21%
    checkedColumn.MinimumWidth = 21%

    includedTrackColumn.Tag = "includedTrackColumn"
    includedTrackColumn.Text = "keep file"
    includedTrackColumn.Width = 163%

    includedPathColumn.Tag = "includedPathColumn"
    includedPathColumn.Text = "path"
    includedPathColumn.Width = 165%

    includedAttribColumn.Tag = "includedAttribColumn"
    includedAttribColumn.Text = "attributes"
    includedAttribColumn.Width = 88%

    excludedPathColumn.Tag = "excludedPathColumn"
    excludedPathColumn.Text = "duplicate file"
    excludedPathColumn.Width = 176%

    excludedAttribColumn.Tag = "excludedAttribColumn"
    excludedAttribColumn.Text = "attributes"
    excludedAttribColumn.Width = 88%

    trackList.Columns = New ListView.ColumnHeader() {checkedColumn, includedTrackColumn, includedPathColumn, includedAttribColumn, excludedPathColumn, excludedAttribColumn}

    markedCheckedColumn.Width = 21%
    markedCheckedColumn.MaximumWidth = 21%
    markedCheckedColumn.MinimumWidth = 21%

    markedExcludedTrackColumn.Tag = "markedExcludedTrackColumn"
    markedExcludedTrackColumn.Text = "duplicate file"
    markedExcludedTrackColumn.Width = 163%

    markedExcludedPathColumn.Tag = "markedExcludedPathColumn"
    markedExcludedPathColumn.Text = "path"
    markedExcludedPathColumn.Width = 429%

    markedExcludedAttribColumn.Tag = "markedExcludedAttribColumn"
    markedExcludedAttribColumn.Text = "attributes"
    markedExcludedAttribColumn.Width = 88%

    markedTracksList.Columns = New ListView.ColumnHeader() {markedCheckedColumn, markedExcludedTrackColumn, markedExcludedPathColumn, markedExcludedAttribColumn}

    Me.duplicatesInfoLabel.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
    Me.noDuplicatesLabel.Colors = Settings.CurrentTheme.Colors.FileListContent
    Me.noExistingDuplicatesLabel.Colors = Settings.CurrentTheme.Colors.FileListContent

    Localisation.SetTranslatedValues("Dup", Me.Controls)
    Me.ScaleToFont()

    ' Saved fields are restored with FileDuration always appended, so duration is part of the
    ' match whenever settings exist. Example: saved {Artist, Title} becomes {Artist, Title,
    ' FileDuration}. With no saved fields the default is Artist and Title only.
    If Settings.DialogWindowConfiguration.DuplicatesManager.Fields.Count > 0 Then
      duplicateFields = New List(Of TagCode)(Settings.DialogWindowConfiguration.DuplicatesManager.Fields)
      If Not duplicateFields.Contains(TagCode.FileDuration) Then duplicateFields.Add(TagCode.FileDuration)
    Else
      duplicateFields = New List(Of TagCode)(New TagCode() {TagCode.Artist, TagCode.Title})
    End If
    Me.TickSelectedTags()

    infoLabel3.Left = trackList.Right - infoLabel3.Width

    trackList.FitHeight(7, optionsPanel)
    trackList.FitColumns()
    selectAllCheck.Checked = True
    selectAllCheck.Location = New Point(trackList.Left + 5, trackList.Top + Display.DpiScaledPx(4))
    markedTracksList.FitHeight(7)
    markedTracksList.FitColumns()
    markedSelectAllCheck.Location = New Point(markedTracksList.Left + 5, markedTracksList.Top + Display.DpiScaledPx(4))

    hideDuplicates.Left = actionLabel.Right
    deleteDuplicates.Left = hideDuplicates.Right + 8
    substituteDuplicates.Left = deleteDuplicates.Right + 8
    saveToPlaylist.Left = substituteDuplicates.Right + 8
    duplicatesInfoLabel.Left = hideDuplicates.Left
    ' Each handler is attached before its Checked value is restored. The restored action therefore
    ' fires the handler and fills duplicatesInfoLabel with that option's description.
    ' saveToPlaylist is never restored from settings here.
    AddHandler hideDuplicates.CheckedChanged, AddressOf hideDuplicates_CheckedChanged
    hideDuplicates.Checked = Settings.DialogWindowConfiguration.DuplicatesManager.Action = DuplicatesAction.Hide
    AddHandler substituteDuplicates.CheckedChanged, AddressOf substituteDuplicates_CheckedChanged
    substituteDuplicates.Checked = Settings.DialogWindowConfiguration.DuplicatesManager.Action = DuplicatesAction.Subsititute
    AddHandler deleteDuplicates.CheckedChanged, AddressOf deleteDuplicates_CheckedChanged
    deleteDuplicates.Checked = Settings.DialogWindowConfiguration.DuplicatesManager.Action = DuplicatesAction.Delete
    AddHandler saveToPlaylist.CheckedChanged, AddressOf saveToPlaylist_CheckedChanged
    infoLabel3.Font = Fonts.Italic
    duplicatesInfoLabel.Font = Fonts.Italic
    unmarkButton.Left = markedDupesLabel.Right + 8
    unmarkButton.Font = Fonts.Small

    ResumeLayout()

    AddHandler trackList.DrawItem, AddressOf trackList_DrawItem
    AddHandler trackList.DragStarting, AddressOf trackList_DragStarting
    AddHandler trackList.DragOver, AddressOf trackList_DragOver
    AddHandler trackList.DragDrop, AddressOf trackList_DragDrop
    AddHandler selectAllCheck.Click, AddressOf selectAllCheck_Click
    AddHandler markedSelectAllCheck.Click, AddressOf markedSelectAllCheck_Click
    AddHandler markedTracksList.DrawItem, AddressOf markedTracksList_DrawItem
    AddHandler unmarkButton.Click, AddressOf unmarkButton_Click
    AddHandler actionButton.Click, AddressOf actionButton_Click
    AddHandler closeButton.Click, AddressOf closeButton_Click
  End Sub

  ''' <summary>
  ''' Rebuilds both lists from scratch, so it can be called again whenever duplicateFields changes.
  ''' The files are sorted by the selected fields so matching files sit next to each other. Each
  ''' file is compared with the stored values of its run's first file, not with its neighbour, so
  ''' tolerances cannot chain across a long run. Virtual files and .asx files are skipped both when
  ''' comparing and when collecting groups.
  ''' </summary>
  Public Shadows Sub Load(ByVal files As List(Of MediaFile))
    Me.files = files

    Dim tags(duplicateFields.Count - 1) As TagCode
    sortingFields = New FieldSortOrder(duplicateFields.Count - 1) {}
    For tagIndex As Integer = 0 To sortingFields.Length - 1
      tags(tagIndex) = duplicateFields(tagIndex)
      sortingFields(tagIndex) = New FieldSortOrder(duplicateFields(tagIndex), SortOrder.Ascending)
    Next

    ' The sort must come first. The scan below only finds duplicates that are adjacent, so without
    ' it matching files spread through the list would never be grouped.
    files.Sort(New MediaFileMultiFieldComparer(sortingFields))

    Dim fileComparer As New DuplicateComparer
    Dim duplicates As New List(Of List(Of MediaFile))
    Dim oldTagValues(sortingFields.Length - 1) As String
    Dim duplicateCount As Integer = 0
    Dim runStartIndex As Integer = 0
    For fileIndex As Integer = 0 To files.Count - 1
      Dim currentFile As MediaFile = files(fileIndex)
      If currentFile.IsVirtualFile OrElse String.Compare(currentFile.Url.FilenameExtension, ".asx", StringComparison.OrdinalIgnoreCase) = 0 Then Continue For
      Dim areEqual As Boolean = True

      ' duration and filesize hold the run's first file's values for the two numeric fields;
      ' oldTagValues holds the text of every other field.
      Dim duration As Integer
      Dim filesize As Long
      For i As Integer = 0 To tags.Length - 1
        Select Case tags(i)
          Case TagCode.FileDuration
            ' Durations count as equal while they differ by no more than 10000.
            If Math.Abs(currentFile.Duration.MilliSeconds - duration) > 10000 Then
              areEqual = False
              Exit For
            End If
          Case TagCode.FileSize
            ' Integer division truncates toward zero, so any size difference under 1024 bytes in
            ' either direction counts as equal. Example: 5,000,000 against 5,000,900 gives -900 \
            ' 1024 = 0, a match; a 2048-byte gap gives 2 and breaks the run.
            If (currentFile.FileSizeInBytes - filesize) \ 1024 <> 0 Then
              areEqual = False
              Exit For
            End If
          Case Else
            ' Text fields match case-insensitively with an ordinal comparison, so "ABBA" and
            ' "abba" are equal.
            If String.Compare(currentFile(tags(i)), oldTagValues(i), StringComparison.OrdinalIgnoreCase) <> 0 Then
              areEqual = False
              Exit For
            End If
        End Select
      Next

      ' A mismatch closes the current run, emitting it when at least one file matched its first
      ' file, and makes the current file the new reference. Only the fields in tags are refreshed.
      If Not areEqual Then
        If duplicateCount > 0 Then
          Dim duplicateGroup As New List(Of MediaFile)
          ' The group is the run's first file plus the duplicateCount files that matched it, from
          ' runStartIndex up to fileIndex. Skipped files in that range are left out.
          For index As Integer = runStartIndex To fileIndex - 1
            If files(index).IsVirtualFile OrElse String.Compare(files(index).Url.FilenameExtension, ".asx", StringComparison.OrdinalIgnoreCase) = 0 Then Continue For
            duplicateGroup.Add(files(index))
          Next
          ' The sort puts the group's preferred file at index 0, which becomes the kept file in
          ' the list.
          duplicateGroup.Sort(fileComparer)
          duplicates.Add(duplicateGroup)
        End If
        duplicateCount = 0
        runStartIndex = fileIndex
        For i As Integer = 0 To tags.Length - 1
          Select Case tags(i)
            Case TagCode.FileDuration
              duration = CInt(currentFile.Duration)
            Case TagCode.FileSize
              filesize = currentFile.FileSizeInBytes
            Case Else
              oldTagValues(i) = currentFile(tags(i))
          End Select
        Next
      Else
        duplicateCount += 1
      End If
    Next

    ' The loop ends without a final mismatch, so a run still open at the end of the list is
    ' emitted here, spanning to the last file.
    If duplicateCount > 0 Then
      Dim duplicateGroup As New List(Of MediaFile)
      For index As Integer = runStartIndex To files.Count - 1
        If files(index).IsVirtualFile OrElse String.Compare(files(index).Url.FilenameExtension, ".asx", StringComparison.OrdinalIgnoreCase) = 0 Then Continue For
        duplicateGroup.Add(files(index))
      Next
      duplicateGroup.Sort(fileComparer)
      duplicates.Add(duplicateGroup)
    End If

    ' Collects every URL shown in the duplicate list; the marked list below leaves those files out
    ' so a file never appears in both lists.
    Dim cachedFiles As HashSet(Of Url) = New HashSet(Of Url)(UrlComparer.OrdinalIgnoreCase)

    Dim listItems As New List(Of ListViewItemData)
    trackList.Clear()
    For Each tracks As List(Of MediaFile) In duplicates
      ' A group of n files yields n-1 rows, one per duplicate. Only the first row carries the kept
      ' file on the left; later rows leave columns 1 to 3 blank. Example: a group of three gives
      ' two rows, the second with an empty left side.
      For i As Integer = 1 To tracks.Count - 1
        Dim items(5) As String

        items(0) = ""

        If i > 1 Then
          items(1) = ""
          items(2) = ""
          items(3) = ""
        Else
          Dim keptFile As MediaFile = tracks(0)
          Dim keptUrl As Url = FileManager.GetFileUrl(keptFile)
          items(1) = Me.GetTrackTitle(keptFile)
          items(2) = keptUrl.ToString
          items(3) = Me.GetTrackAttributes(keptFile)
          If Not cachedFiles.Contains(keptUrl) Then cachedFiles.Add(keptUrl)
        End If

        Dim duplicateFile As MediaFile = tracks(i)
        Dim fileUrl As Url = FileManager.GetFileUrl(duplicateFile)
        items(4) = fileUrl.ToString
        items(5) = Me.GetTrackAttributes(duplicateFile)

        ' listItems.Count is the new row's own position in the list. The separator added after
        ' each group is built without it, and the draw, drag and action code treat a row whose Tag
        ' is Nothing as the group's end.
        listItems.Add(New ListViewItemData(items, listItems.Count, True))
        If Not cachedFiles.Contains(fileUrl) Then cachedFiles.Add(fileUrl)
      Next
      listItems.Add(New ListViewItemData(New String() {"", "", "", "", "", ""}))
    Next
    trackList.AddItems(listItems.ToArray())
    trackList.FitColumns()
    ' The action button, the select-all box and the "no duplicates" label follow whether any rows
    ' were produced. A non-empty duplicate list always contains at least one real row plus
    ' separators.
    actionButton.Enabled = trackList.ItemCount > 0
    selectAllCheck.Enabled = actionButton.Enabled
    noDuplicatesLabel.Visible = Not actionButton.Enabled

    markedTracksList.Clear()
    ' The cache is sorted with the same field order so previously flagged duplicates are listed in
    ' the same order as the search results.
    Dim mediaFiles As MediaFile() = FileManager.GetCachedFiles()
    listItems.Clear()
    Array.Sort(mediaFiles, New MediaFileMultiFieldComparer(sortingFields))
    For Each file As MediaFile In mediaFiles
      Dim fileUrl As Url = FileManager.GetFileUrl(file)
      If file.IsDuplicate AndAlso Not cachedFiles.Contains(fileUrl) Then
        listItems.Add(New ListViewItemData(New String() {"", Me.GetTrackTitle(file), fileUrl.ToString(), Me.GetTrackAttributes(file)}))
      End If
    Next
    markedTracksList.AddItems(listItems.ToArray())
    markedTracksList.FitColumns()
    unmarkButton.Enabled = markedTracksList.ItemCount > 0
    markedSelectAllCheck.Enabled = unmarkButton.Enabled
    noExistingDuplicatesLabel.Visible = Not unmarkButton.Enabled
  End Sub

  Private Function GetTrackTitle(file As MediaFile) As String
    ' With two fields or fewer only the artist-and-title text is shown. Otherwise every other
    ' field except FileDuration, Artist and Title is appended in brackets. Example: fields
    ' {Artist, Title, Album, Year} give otherTags ", AlbumValue, YearValue", and Substring(2)
    ' drops the leading ", " to show "(AlbumValue, YearValue)".
    If duplicateFields.Count <= 2 Then Return file(TagCode.ArtistAndTitle)

    Dim artistAndTitle As String = file(TagCode.ArtistAndTitle)

    Dim otherTags As String = ""
    For i As Integer = 0 To duplicateFields.Count - 1
      Select Case duplicateFields(i)
        Case TagCode.FileDuration, TagCode.Artist, TagCode.Title : Continue For
        Case Else : otherTags &= ", " & file(duplicateFields(i))
      End Select
    Next
    If otherTags.Length = 0 Then Return artistAndTitle

    Return artistAndTitle & " (" & otherTags.Substring(2) & ")"
  End Function

  ''' <summary>
  ''' Gives "Lossless, " plus the duration for lossless codecs, or "Lossy " plus the bitrate with
  ''' any " VBR" removed, then the duration.
  ''' </summary>
  Private Function GetTrackAttributes(track As MediaFile) As String
    If File.IsLosslessCodec(File.GetCodec(track)) Then
      Return "Lossless, " & track.Duration.ToString
    Else
      Return "Lossy " & track.Bitrate.ToString.Replace(" VBR", "") & ", " & track.Duration.ToString
    End If
  End Function

  ''' <summary>
  ''' Draws the clickable "Selected Tags" selector just after introLabel and stores its area for
  ''' OnMouseClick. It then draws "are duplicated" 3 scaled pixels to its right, so the two read as
  ''' one sentence.
  ''' </summary>
  Protected Overrides Sub OnPaint(e As PaintEventArgs)
    MyBase.OnPaint(e)

    Dim textBounds As New Rectangle(introLabel.Right - Display.DpiScaledPx(2), introLabel.Top - 1, Width, introLabel.Height)
    tagsSelectorBounds = ImageGenerator.DrawTextSelector(e.Graphics, textBounds, Display.GetDpiScaledSize(3, 1), selectedTagsText, Fonts.Bold, Settings.CurrentTheme.Colors.InputPanel.Default.ForeColor, True, False, SelectorPadding.Default, False)

    textBounds.X = tagsSelectorBounds.Right + Display.DpiScaledPx(3)
    Settings.CurrentTheme.Colors.InputPanel.Default.DrawText(e.Graphics, Localisation.GetTranslation("Dup.ctl.C0A52F5F", "are duplicated"), Fonts.Default, textBounds, ContentAlignment.MiddleLeft, TextPaddingStyle.Standard, TextTrimStyle.Clip, 1.0)
  End Sub

  Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
    MyBase.OnMouseClick(e)
    If e.Button <> MouseButtons.Left OrElse Not tagsSelectorBounds.Contains(e.Location) Then Return
    ' The menu opens just below the selector, aligned with its left edge.
    selectedTagsMenu.Show(Me, New Point(tagsSelectorBounds.X + Display.DpiScaledPx(3), tagsSelectorBounds.Bottom + Display.DpiScaledPx(4)))
  End Sub

  Protected Overrides Sub OnLayoutSizeChanged()
    ' A zero or negative stored height means no earlier layout has happened, so there is no delta
    ' to apply yet.
    If lastSize.Height <= 0 Then Return

    ' Horizontal growth widens both lists, the options panel and the separator, and moves the
    ' right-aligned buttons and infoLabel3 by the same amount.
    If Width <> lastSize.Width Then
      Dim deltaX As Integer = Width - lastSize.Width
      trackList.Width += deltaX
      infoLabel3.Left = trackList.Right - infoLabel3.Width
      optionsPanel.Width += deltaX
      actionButton.Left += deltaX
      closeButton.Left += deltaX
      seperatorLine1.Width += deltaX
      markedTracksList.Width += deltaX
    End If

    Dim deltaY As Integer = Height - lastSize.Height
    If deltaY = 0 Then Return

    Me.AdjustPanelHeight(deltaY)

    ' Converts the room between the track list and the options panel, minus a 12 pixel gap, into
    ' whole rows. Integer division truncates toward zero, so a negative remainder needs one extra
    ' row removed. Example: item height 20 and freeSpace 45 gives +2 rows; freeSpace -5 gives 0,
    ' then -1, shrinking the list by one row. A resize that would leave one row or fewer is
    ' ignored.
    Dim freeSpace As Integer = optionsPanel.Top - 12 - trackList.Bottom
    Dim itemCount As Integer = freeSpace \ trackList.ItemHeight
    If freeSpace < 0 Then itemCount -= 1
    If itemCount = 0 OrElse trackList.ItemsPerPage + itemCount <= 1 Then Return

    trackList.FitHeight(trackList.ItemsPerPage + itemCount)
  End Sub

  ''' <summary>
  ''' Shifts every control below the track list by the height change so the bottom section stays
  ''' anchored to the panel's bottom edge.
  ''' </summary>
  Private Sub AdjustPanelHeight(deltaY As Integer)
    optionsPanel.Top += deltaY
    seperatorLine1.Top += deltaY
    markedDupesLabel.Top += deltaY
    unmarkButton.Top += deltaY
    markedSelectAllCheck.Top += deltaY
    markedTracksList.Top += deltaY
    noExistingDuplicatesLabel.Top += deltaY
  End Sub

  ''' <summary>
  ''' Top-level menu items with a TagCode Tag are ticked when that field is selected. The menu's
  ''' last item is expected to hold further tags in its drop-down, each with a TagCode Tag, and
  ''' those are ticked the same way.
  ''' </summary>
  Private Sub TickSelectedTags()
    For Each tagMenuItem As CustomToolStripMenuItem In selectedTagsMenu.Items
      If tagMenuItem.Tag Is Nothing Then Continue For
      Dim selectedTag As TagCode = CType(tagMenuItem.Tag, TagCode)
      tagMenuItem.Checked = duplicateFields.Contains(selectedTag)
    Next

    For Each customTagMenuItem As CustomToolStripMenuItem In CType(selectedTagsMenu.Items(selectedTagsMenu.Items.Count - 1), CustomToolStripMenuItem).DropDownItems
      Dim selectedTag As TagCode = CType(customTagMenuItem.Tag, TagCode)
      customTagMenuItem.Checked = duplicateFields.Contains(selectedTag)
    Next
  End Sub

  ''' <summary>
  ''' Separator rows (no Tag) are drawn as a horizontal line across the middle of the row. A
  ''' checkbox is drawn only on rows whose Tag equals their own position. Rows inserted by a drag
  ''' carry another row's Tag and so get no checkbox of their own.
  ''' </summary>
  Private Sub trackList_DrawItem(sender As Object, e As ListViewDrawItemEventArgs)
    e.Colors.FillRectangle(e.Graphics, e.Bounds)
    Dim currentItem As ListView.ListViewItem = trackList(e.ItemIndex)
    If currentItem.Tag Is Nothing Then
      Using linePen As Pen = New Pen(e.Colors.BorderColor)
        e.Graphics.DrawLine(linePen, 3, e.Bounds.Y + (trackList.ItemHeight \ 2), trackList.Width - 6, e.Bounds.Y + (trackList.ItemHeight \ 2))
      End Using
      Return
    End If

    If CInt(currentItem.Tag) = e.ItemIndex Then trackList.DrawCheckBox(e.Graphics, currentItem(0).Bounds, e.ItemIndex)

    ' Path columns 2 and 4 use path ellipsis so the file name stays visible. A vertical border
    ' before column 4 separates the kept side from the duplicate side.
    For cellIndex As Integer = 1 To 5
      Dim trimStyle As TextTrimStyle
      Select Case cellIndex
        Case 2, 4 : trimStyle = TextTrimStyle.PathEllipsis
          If cellIndex = 4 Then
            Dim cellBounds As Rectangle = currentItem(cellIndex).Bounds
            Using borderPen As Pen = New Pen(e.Colors.BorderColor)
              e.Graphics.DrawLine(borderPen, cellBounds.X, cellBounds.Y, cellBounds.X, cellBounds.Y + trackList.ItemHeight)
            End Using
          End If
        Case Else : trimStyle = TextTrimStyle.EndEllipsis
      End Select
      e.Colors.DrawText(e.Graphics, currentItem(cellIndex).Text, Fonts.Default, currentItem(cellIndex).Bounds, ContentAlignment.MiddleLeft, TextPaddingStyle.LeftAndRight, trimStyle, 1.0)
    Next
  End Sub

  ''' <summary>
  ''' The drag is refused on empty space, separators, or a side whose path cell is empty. Otherwise
  ''' the path on the chosen side is offered as a file drop, and the source row and side are stored
  ''' for DragOver and DragDrop.
  ''' </summary>
  Private Sub trackList_DragStarting(sender As Object, e As DragStartingEventArgs)
    If e.ItemIndex = -1 OrElse e.ColumnIndex = -1 OrElse trackList(e.ItemIndex).Tag Is Nothing Then
      isDragInitiated = False
      Return
    End If

    Dim currentItem As ListView.ListViewItem = trackList(e.ItemIndex)
    dragSourceParentIndex = CInt(currentItem.Tag)
    dragSourceIndex = e.ItemIndex
    isDragSourceLeftSide = (e.ColumnIndex < 4)

    If currentItem(If(isDragSourceLeftSide, 2, 4)).Text.Length = 0 Then
      isDragInitiated = False
      Return
    End If

    isDragInitiated = True
    e.DragObject = New DataObject(DataFormats.FileDrop, New String() {currentItem(If(isDragSourceLeftSide, 2, 4)).Text})
  End Sub

  ''' <summary>
  ''' A move is allowed only while a drag started here is active and the pointer is over a real row
  ''' whose Tag matches the source row's Tag, which keeps paths inside one group.
  ''' </summary>
  Private Sub trackList_DragOver(sender As Object, e As DragEventArgs)
    Dim hitInfo As ListViewHitInfo = trackList.GetHitInformation(e)
    If Not isDragInitiated OrElse hitInfo.ItemIndex = -1 OrElse hitInfo.ColumnIndex = -1 OrElse hitInfo.Item.Tag Is Nothing Then
      e.Effect = DragDropEffects.None
      Return
    End If

    If CInt(hitInfo.Item.Tag) <> dragSourceParentIndex Then
      e.Effect = DragDropEffects.None
      Return
    End If

    e.Effect = DragDropEffects.Move
  End Sub

  ''' <summary>
  ''' Only cross-side drops change anything. A duplicate dropped on the left becomes a kept file; a
  ''' kept file dropped on the right becomes a duplicate. The file moved is taken from the source
  ''' row's cells, not from the dropped data. Same-side drops just end the drag.
  ''' </summary>
  Private Sub trackList_DragDrop(sender As Object, e As DragEventArgs)
    Dim hitInfo As ListViewHitInfo = trackList.GetHitInformation(e)
    If e.Data.GetDataPresent(DataFormats.FileDrop) Then

      Dim droppedFiles As List(Of Url) = DataHelper.ParseUrlsFromDataObject(e.Data, False)
      If hitInfo.ItemIndex <> -1 AndAlso hitInfo.ColumnIndex <> -1 AndAlso droppedFiles.Count > 0 Then

        Dim currentParentIndex As Integer = CType(hitInfo.Item.Tag, Integer)
        ' The search for a free slot runs from the row named by the target's Tag down to the
        ' group's separator row.
        Dim currentEndIndex As Integer = GetEndIndex(currentParentIndex)

        Dim sourceItem As ListView.ListViewItem = trackList(dragSourceIndex)

        If hitInfo.ColumnIndex < 4 AndAlso Not isDragSourceLeftSide Then
          Dim currentFile As MediaFile = FileManager.GetFileFromEncodedUrl(sourceItem(4).Text)

          Dim hasChanged As Boolean = False
          ' The first row in the group with an empty kept path receives the file. When none is
          ' empty, a new row is inserted just before the separator.
          For index As Integer = currentParentIndex To currentEndIndex - 1
            Dim currentItem As ListView.ListViewItem = trackList(index)
            If currentItem(2).Text.Length = 0 Then
              hasChanged = True
              currentItem(1).Text = Me.GetTrackTitle(currentFile)
              currentItem(2).Text = CStr(currentFile.Url)
              currentItem(3).Text = Me.GetTrackAttributes(currentFile)
              Exit For
            End If
          Next

          If Not hasChanged Then
            ' Every real row after the separator is about to move down one place, so its Tag is
            ' raised by one to keep matching its new position. The inserted row takes the source
            ' row's Tag and therefore stays inside the same group.
            For index As Integer = currentEndIndex + 1 To trackList.ItemCount - 1
              Dim currentItem As ListView.ListViewItem = trackList(index)
              If currentItem.Tag Is Nothing Then Continue For
              currentItem.Tag = CInt(currentItem.Tag) + 1
            Next
            trackList.Insert(currentEndIndex, New ListViewItemData(New String() {"", Me.GetTrackTitle(currentFile), currentFile.Url.ToString(), Me.GetTrackAttributes(currentFile), "", ""}, CInt(sourceItem.Tag)))
          End If

          ' Clearing the source cells completes the move; the source row stays in the list even if
          ' both sides become empty.
          sourceItem(4).Text = ""
          sourceItem(5).Text = ""
        ElseIf hitInfo.ColumnIndex >= 4 AndAlso isDragSourceLeftSide Then
          Dim currentFile As MediaFile = FileManager.GetFileFromEncodedUrl(sourceItem(2).Text)

          Dim hasChanged As Boolean = False
          ' Mirror of the branch above: fills the first row with an empty duplicate path, or
          ' inserts a new duplicate-only row before the separator and shifts later Tags.
          For index As Integer = currentParentIndex To currentEndIndex - 1
            Dim currentItem As ListView.ListViewItem = trackList(index)
            If currentItem(4).Text.Length = 0 Then
              hasChanged = True
              currentItem(4).Text = CStr(currentFile.Url)
              currentItem(5).Text = Me.GetTrackAttributes(currentFile)
              Exit For
            End If
          Next

          If Not hasChanged Then
            For index As Integer = currentEndIndex + 1 To trackList.ItemCount - 1
              Dim currentItem As ListView.ListViewItem = trackList(index)
              If currentItem.Tag Is Nothing Then Continue For
              currentItem.Tag = CInt(currentItem.Tag) + 1
            Next
            trackList.Insert(currentEndIndex, New ListViewItemData(New String() {"", "", "", "", currentFile.Url.ToString(), Me.GetTrackAttributes(currentFile)}, CInt(sourceItem.Tag)))
          End If

          sourceItem(1).Text = ""
          sourceItem(2).Text = ""
          sourceItem(3).Text = ""
        End If

        trackList.InvalidateGrid()
      End If
    End If
    ' Reset on every drop so a later external drag cannot act on stale source indexes.
    isDragInitiated = False
  End Sub

  ''' <summary>
  ''' Returns the index of the separator that closes the group containing topIndex. It relies on
  ''' Load appending a Tag-less row after every group.
  ''' </summary>
  Private Function GetEndIndex(topIndex As Integer) As Integer
    Dim currentEndIndex As Integer = topIndex + 1
    While Not trackList(currentEndIndex).Tag Is Nothing
      currentEndIndex += 1
    End While
    Return currentEndIndex
  End Function

  ''' <summary>
  ''' The clicked item is toggled first and duplicateFields is rebuilt from all ticked items in menu
  ''' order, drop-down tags last. If nothing is ticked it falls back to ArtistAndTitle plus
  ''' FileDuration. Load then reruns the search on the stored file list, so Load must have run
  ''' before the menu is used.
  ''' </summary>
  Private Sub selectedTag_Click(sender As Object, e As EventArgs)
    Dim tagMenuItem As CustomToolStripMenuItem = CType(sender, CustomToolStripMenuItem)
    tagMenuItem.Checked = Not tagMenuItem.Checked

    duplicateFields = New List(Of TagCode)
    For Each item As CustomToolStripMenuItem In selectedTagsMenu.Items
      If item.Tag Is Nothing OrElse Not item.Checked Then Continue For
      duplicateFields.Add(CType(item.Tag, TagCode))
    Next

    For Each customTagMenuItem As CustomToolStripMenuItem In CType(selectedTagsMenu.Items(selectedTagsMenu.Items.Count - 1), CustomToolStripMenuItem).DropDownItems
      If customTagMenuItem.Checked Then duplicateFields.Add(CType(customTagMenuItem.Tag, TagCode))
    Next

    If duplicateFields.Count = 0 Then
      duplicateFields.Add(TagCode.ArtistAndTitle)
      duplicateFields.Add(TagCode.FileDuration)
    End If

    Load(files)
  End Sub

  ''' <summary>
  ''' Sets every row, separators included, to the select-all state; only checkbox rows affect the
  ''' action.
  ''' </summary>
  Private Sub selectAllCheck_Click(sender As Object, e As EventArgs)
    For i As Integer = 0 To trackList.ItemCount - 1
      trackList.ItemChecked(i) = selectAllCheck.Checked
    Next
    trackList.InvalidateGrid()
  End Sub

  ''' <summary>
  ''' Unchecking the previous option also raises CheckedChanged, so each of these handlers acts only
  ''' when its own option becomes checked.
  ''' </summary>
  Private Sub hideDuplicates_CheckedChanged(sender As Object, e As EventArgs)
    If Not hideDuplicates.Checked Then Return
    duplicatesInfoLabel.Text = Localisation.GetTranslation("Dup.msg.Hdfstandiy", "Hide duplicate files so they are not displayed in your library.")
  End Sub

  Private Sub substituteDuplicates_CheckedChanged(sender As Object, e As EventArgs)
    If Not substituteDuplicates.Checked Then Return
    duplicatesInfoLabel.Text = Localisation.GetTranslation("Dup.msg.RdfwaAftrt", "Replace duplicate files with an ASX file that refers to the kept track (so only one file physically remains but your albums are complete).")
  End Sub

  Private Sub deleteDuplicates_CheckedChanged(sender As Object, e As EventArgs)
    If Not deleteDuplicates.Checked Then Return
    duplicatesInfoLabel.Text = Localisation.GetTranslation("Dup.msg.Pddfftc", "Permanently delete duplicate files from the computer.")
  End Sub

  Private Sub saveToPlaylist_CheckedChanged(sender As Object, e As EventArgs)
    If Not saveToPlaylist.Checked Then Return
    duplicatesInfoLabel.Text = Localisation.GetTranslation("Dup.msg.Sdftap", "Save duplicate files to a playlist.")
  End Sub

  ''' <summary>
  ''' Clears the duplicate flag of each ticked file, found by the path in column 2. It marks the
  ''' cache dirty so the change is saved, then closes the panel.
  ''' </summary>
  Private Sub unmarkButton_Click(sender As Object, e As EventArgs)
    For index As Integer = 0 To markedTracksList.ItemCount - 1
      Dim item As ListView.ListViewItem = markedTracksList(index)
      If item.Checked Then
        Dim currentFile As MediaFile = FileManager.GetFileFromEncodedUrl(item(2).Text)
        currentFile.IsDuplicate = False
      End If
    Next

    FileManager.SetCacheDirty(True)
    OnPanelClosing(DialogResult.OK)
  End Sub

  Private Sub markedSelectAllCheck_Click(sender As Object, e As EventArgs)
    For i As Integer = 0 To markedTracksList.ItemCount - 1
      markedTracksList.ItemChecked(i) = markedSelectAllCheck.Checked
    Next
    markedTracksList.InvalidateGrid()
  End Sub

  ''' <summary>
  ''' Every row here is a real file, so each gets a checkbox; only the path column uses path
  ''' ellipsis.
  ''' </summary>
  Private Sub markedTracksList_DrawItem(sender As Object, e As ListViewDrawItemEventArgs)
    With e.Colors
      .FillRectangle(e.Graphics, e.Bounds)

      Dim currentItem As ListView.ListViewItem = markedTracksList(e.ItemIndex)
      markedTracksList.DrawCheckBox(e.Graphics, currentItem(0).Bounds, e.ItemIndex)

      For cellIndex As Integer = 1 To 3
        Dim trimStyle As TextTrimStyle
        Select Case cellIndex
          Case 2 : trimStyle = TextTrimStyle.PathEllipsis
          Case Else : trimStyle = TextTrimStyle.EndEllipsis
        End Select
        .DrawText(e.Graphics, currentItem(cellIndex).Text, Fonts.Default, currentItem(cellIndex).Bounds, ContentAlignment.MiddleLeft, TextPaddingStyle.LeftAndRight, trimStyle, 1.0)
      Next
    End With
  End Sub

  ''' <summary>
  ''' Delete and substitute first count the files to be removed so the confirmation can state a
  ''' number. If counting throws, the prompt appears without the count because addition stays
  ''' Nothing. Cancelling returns before the panel closes, while Finally still restores the cursor.
  ''' Export runs directly and skips the saved action; hide needs no prompt.
  ''' </summary>
  Private Sub actionButton_Click(sender As Object, e As EventArgs)
    Cursor = Cursors.WaitCursor
    Try
      Dim addition As String = Nothing
      If deleteDuplicates.Checked OrElse substituteDuplicates.Checked Then
        Try
          Dim currentIndex As Integer = 0
          Dim deleteCount As Integer = 0
          ' Walks the list one group at a time. A row whose Tag equals its position sets the
          ' checked state, and later rows in the group reuse it. Each checked row with a duplicate
          ' path counts once. currentIndex then jumps past the separator.
          While currentIndex < trackList.ItemCount
            Dim index As Integer = currentIndex
            Dim checked As Boolean = False
            Do
              Dim item As ListView.ListViewItem = trackList(index)
              If item.Tag Is Nothing Then Exit Do
              If CInt(item.Tag) = item.Index Then checked = item.Checked
              If checked AndAlso item(4).Text.Length > 0 Then deleteCount += 1
              index += 1
            Loop While index < trackList.ItemCount
            currentIndex = index + 1
          End While
          addition = Environment.NewLine + Environment.NewLine + StringHelper.GetCountPrompt(ItemType.File, deleteCount) & " will be deleted"
        Catch ex As Exception
        End Try
      End If

      ' The selected fields are saved before the action runs, so a cancelled prompt still keeps
      ' them.
      Settings.DialogWindowConfiguration.DuplicatesManager.Fields = duplicateFields

      If deleteDuplicates.Checked Then
        If ConfirmationDialog.ShowPrompt(System.Windows.Forms.MessageBoxIcon.Question, Localisation.GetTranslation("Dup.msg.CPdtdf", "CONFIRMATION: Permanently delete the duplicate files?") & addition, MessageBoxButtons.OKCancel, DialogResult.OK) = DialogResult.Yes Then
          Settings.DialogWindowConfiguration.DuplicatesManager.Action = DuplicatesAction.Delete
        Else
          Return
        End If
      ElseIf substituteDuplicates.Checked Then
        If ConfirmationDialog.ShowPrompt(System.Windows.Forms.MessageBoxIcon.Question, Localisation.GetTranslation("Dup.msg.CPdtdfarwa", "CONFIRMATION: Permanently delete the duplicate files and replace with an ASX file that references the kept track?") & addition, MessageBoxButtons.OKCancel, DialogResult.OK) = DialogResult.Yes Then
          Settings.DialogWindowConfiguration.DuplicatesManager.Action = DuplicatesAction.Subsititute
        Else
          Return
        End If
      ElseIf saveToPlaylist.Checked Then
        ExecuteAction(DuplicatesAction.Export)
        Exit Try
      Else
        Settings.DialogWindowConfiguration.DuplicatesManager.Action = DuplicatesAction.Hide
      End If

      ExecuteAction(Settings.DialogWindowConfiguration.DuplicatesManager.Action)
    Finally
      Cursor = Cursors.Default
    End Try
    OnPanelClosing(DialogResult.OK)
  End Sub

  ''' <summary>
  ''' Uses the same group walk as the count in actionButton_Click, so the status message count
  ''' matches the number in the prompt. Checked kept paths are collected for substitute and export;
  ''' checked duplicate paths are hidden, deleted, collected for substitution, or exported.
  ''' </summary>
  Private Sub ExecuteAction(action As DuplicatesAction)
    Dim changed As Boolean = False
    Dim acceptedFiles, substituteFiles As New List(Of MediaFile)
    Dim exportFiles As New List(Of MediaFile)

    Dim currentStartIndex As Integer = 0
    Dim duplicateCount As Integer = 0
    While currentStartIndex < trackList.ItemCount
      ' The substitute lists are reset per group, so every duplicate is pointed at a kept file
      ' from its own group.
      If action = DuplicatesAction.Subsititute Then
        acceptedFiles.Clear()
        substituteFiles.Clear()
      End If

      Dim index As Integer = currentStartIndex
      Dim checked As Boolean = False
      Do
        Dim item As ListView.ListViewItem = trackList(index)
        If item.Tag Is Nothing Then Exit Do
        If CInt(item.Tag) = item.Index Then checked = item.Checked
        If checked Then
          If item(2).Text.Length > 0 Then
            Dim file As MediaFile = FileManager.GetFileFromEncodedUrl(item(2).Text)
            Select Case action
              Case DuplicatesAction.Subsititute
                acceptedFiles.Add(file)
              Case DuplicatesAction.Export
                exportFiles.Add(file)
            End Select
          End If

          If item(4).Text.Length > 0 Then
            duplicateCount += 1
            Dim file As MediaFile = FileManager.GetFileFromEncodedUrl(item(4).Text)
            Select Case action
              Case DuplicatesAction.Hide
                changed = True
                file.IsDuplicate = True
              Case DuplicatesAction.Delete
                FileManager.DeleteFile(file)
              Case DuplicatesAction.Subsititute
                substituteFiles.Add(file)
              Case DuplicatesAction.Export
                exportFiles.Add(file)
            End Select
          End If
        End If
        index += 1
      Loop While index < trackList.ItemCount

      ' Each duplicate still on storage is replaced by an .asx file at the same path with the
      ' extension changed. That file holds a copy of the duplicate's tags pointing at the group's
      ' first kept file, with Origin set to the kept file's URL. The original date added is kept
      ' and old-to-new URL pairs are collected. After the group, playlists referencing the old
      ' paths are renamed and emptied organised folders are cleaned.
      If action = DuplicatesAction.Subsititute AndAlso acceptedFiles.Count > 0 Then
        Dim keptFile As MediaFile = acceptedFiles(0)
        Dim changes As New List(Of KeyValuePair(Of Url, Url))
        For Each forDeletion As MediaFile In substituteFiles
          If Not StorageManager.FileExists(forDeletion.Url) Then Continue For

          Dim playlistUrl As Url = forDeletion.Url
          playlistUrl.FilenameExtension = ".asx"

          Dim playlist As PlaylistInfo = New PlaylistInfo(playlistUrl, True, PlaylistFormat.Asx)
          playlist.Format = PlaylistFormat.AsxFile

          Dim playlistFile As MediaFile = New MediaFile
          forDeletion.CopyTo(playlistFile)
          playlistFile.Url = keptFile.Url
          playlistFile(TagCode.Origin) = keptFile.Url.ToString
          playlistFile.RefreshFileProperties(True, False)
          Dim playlistFiles As New List(Of MediaFile)
          playlistFiles.Add(playlistFile)
          playlist.Save(playlistFiles)
          playlistFile.Url = playlist.Url

          ' Substituted files in these categories are moved into the library for their category.
          Select Case playlistFile.Category
            Case MediaCategory.Audiobook, MediaCategory.WebRadio, MediaCategory.Psp, MediaCategory.Ipod
              FileManager.MoveToLibrary(playlistFile.Category, playlistFile, False, Nothing)
          End Select

          playlistFile.DateAdded = forDeletion.DateAdded
          FileManager.UpdateSubstitutedFile(playlistFile)
          changes.Add(New KeyValuePair(Of Url, Url)(forDeletion.Url, playlist.Url))
          FileManager.DeleteFile(forDeletion)
        Next

        Library.Playlists.RenameFiles(changes)
        FileManager.CleanUpOrganisedFolders()
      End If

      currentStartIndex = index + 1
    End While

    ' Export hands kept and duplicate files together to the playlist save command and sets
    ' IsPlaylistExport first. The other actions only report a count.
    Select Case action
      Case DuplicatesAction.Hide : TaskManager.SetStatusMessage(StringHelper.GetCountPrompt(ItemType.DuplicateFile, duplicateCount) & " hidden")
      Case DuplicatesAction.Delete : TaskManager.SetStatusMessage(StringHelper.GetCountPrompt(ItemType.DuplicateFile, duplicateCount) & " deleted")
      Case DuplicatesAction.Subsititute : TaskManager.SetStatusMessage(StringHelper.GetCountPrompt(ItemType.DuplicateFile, duplicateCount) & " replaced with an ASX file")
      Case DuplicatesAction.Export : IsPlaylistExport = True : MusicBeeApplication.Commands.Invoke(ApplicationCommand.PlaylistSave, exportFiles, Nothing)
    End Select

    ' Only the hide action sets changed, since it alters the cached duplicate flags rather than
    ' files on storage.
    If changed Then FileManager.SetCacheDirty(True)
  End Sub

  Private Sub closeButton_Click(sender As Object, e As EventArgs)
    OnPanelClosing(DialogResult.Cancel)
  End Sub

  ''' <summary>
  ''' Orders the files of a group for Load so that the file placed at index 0 becomes the kept file.
  ''' </summary>
  Private NotInheritable Class DuplicateComparer
    Inherits Comparer(Of MediaFile)

    ''' <summary>
    ''' The arguments are swapped, reversing the order File.CompareFileQuality would give.
    ''' </summary>
    Public Overrides Function Compare(file1 As MediaFile, file2 As MediaFile) As Integer
      Return File.CompareFileQuality(file2, file1)
    End Function
  End Class
End Class
