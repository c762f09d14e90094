' Groups library tracks whose chosen comparison tags match, lets the user choose which file in
' each group to keep, and then hides, deletes, replaces with ASX playlists, or saves to a playlist
' the remaining files. BuildGroups sorts the tracks by the comparison tags and then by path, cuts
' runs of matching neighbours into groups ordered by TrackSortComparer, and fills listInclude with
' one row per duplicate, closing each group with a blank untagged row; listExclude lists tracks
' already flagged as duplicates that belong to no group. Every grouped row's tag holds the row
' index of its group's first row, and the painter, the drag handlers, btnNext_Click and
' ApplyDuplicateAction all use it to find group bounds and the group checkbox. The comparison menu
' rewrites the tag list and reruns BuildGroups on sourceTracks, so BuildGroups must have run once
' before the menu is used.
Imports MusicBee.Media

''' <summary>
''' The form itself only fills and reads the two grids; the file operations happen in
''' ApplyDuplicateAction, after btnNext_Click has confirmed the action.
''' </summary>
Friend NotInheritable Class DuplicateFilesForm

    ''' <summary>
    ''' Tags that decide when two tracks count as duplicates, kept in user order. The constructor
    ''' loads it from settings, and the menu handler rebuilds it and writes it back.
    ''' </summary>
    Private scannerComparisonTags As List(Of TagCode)
    ''' <summary>
    ''' Copy of the track list from the last BuildGroups call, so that the comparison menu can
    ''' regroup without being handed the tracks again.
    ''' </summary>
    Private sourceTracks As List(Of MediaFile)
    ''' <summary>
    ''' Set by listInclude_DragStart and cleared after every drop, so that DragOver refuses drags
    ''' that did not start on a usable cell of this grid.
    ''' </summary>
    Private dragValid As Boolean = False
    ''' <summary>
    ''' Tag of the dragged row, which is the index of its group's first row; DragOver only accepts
    ''' targets whose tag is the same, so files move only within their own group.
    ''' </summary>
    Private dragGroupId As Integer
    ''' <summary>
    ''' Row index the drag started on; the drop handler reads the source cells from this row rather
    ''' than from the dropped data.
    ''' </summary>
    Private dragRowIndex As Integer
    ''' <summary>
    ''' True when the drag started in the kept-file columns (below 4); it decides which half of a
    ''' row the drop fills and which half it clears.
    ''' </summary>
    Private dragFromKept As Boolean
    ''' <summary>
    ''' Built by BuildGroups as the comparison tags followed by FileUrl, and reused to sort the
    ''' excluded list in the same order.
    ''' </summary>
    Private sortColumns As SortColumn()
    ''' <summary>
    ''' Area of the form that opens the comparison tag menu when left-clicked (see OnMouseClick).
    ''' </summary>
    Private comparisonTypesBounds As Rectangle
    ''' <summary>
    ''' Columns 0-3 of listInclude hold the check box, the kept file's description, its path and its
    ''' attributes; columns 4-5 hold one duplicate's path and attributes.
    ''' </summary>
    Private ReadOnly includeCheckColumn As New GridControlBase.ListColumn()
    Private ReadOnly includeTrackColumn As New GridControlBase.ListColumn()
    Private ReadOnly includePathColumn As New GridControlBase.ListColumn()
    Private ReadOnly includeAttribColumn As New GridControlBase.ListColumn()
    Private ReadOnly excludedPathColumn As New GridControlBase.ListColumn()
    Private ReadOnly excludedAttribColumn As New GridControlBase.ListColumn()
    ''' <summary>
    ''' Columns of listExclude: check box, description, path (cell 2, which btnUnexclude_Click uses
    ''' to find the track) and attributes.
    ''' </summary>
    Private ReadOnly markedExcludedCheckColumn As New GridControlBase.ListColumn()
    Private ReadOnly markedExcludedTrackColumn As New GridControlBase.ListColumn()
    Private ReadOnly markedExcludedPathColumn As New GridControlBase.ListColumn()
    Private ReadOnly markedExcludedAttribColumn As New GridControlBase.ListColumn()
    ''' <summary>
    ''' Tag selection menu. ComparisonTagMenuItem_Click and UpdateComparisonMenu both rely on its
    ''' layout: tag items first, a submenu of further tags third from the end, and an
    ''' ignore-apostrophes toggle as the last item.
    ''' </summary>
    Private ReadOnly menuComparisonTags As New TagFieldMenu(True, AddressOf ComparisonTagMenuItem_Click)
    Private Shared ReadOnly scanTypesText As String = Localiser.GetText("Main.menu.SeTa", "Selected Tags")

    ''' <summary>
    ''' Lays out and themes the controls, loads the saved comparison tags and action, and wires
    ''' every handler; the grids stay empty until BuildGroups is called.
    ''' </summary>
    Public Sub New(ByVal dialog As DuplicateDialog)
        InitializeComponent()
        '
        'listInclude
        '
        includeCheckColumn.SetFixedWidth(CheckBoxControl2.TextInset)
        ' Fixed pixel widths for the keep-file side of listInclude; the path columns use
        ' path-style ellipsis when painted.
        includeTrackColumn.Id = "includedTrackColumn"
        includeTrackColumn.Name = "keep file"
        includeTrackColumn.Width = 163
        includePathColumn.Id = "includedPathColumn"
        includePathColumn.Name = "path"
        includePathColumn.Width = 165
        includeAttribColumn.Id = "includedAttribColumn"
        includeAttribColumn.Name = "attributes"
        includeAttribColumn.Width = 88
        excludedPathColumn.Id = "excludedPathColumn"
        excludedPathColumn.Name = "duplicate file"
        excludedPathColumn.Width = 176
        excludedAttribColumn.Id = "excludedAttribColumn"
        excludedAttribColumn.Name = "attributes"
        excludedAttribColumn.Width = 88
        ' Column order fixes the cell indices (0 to 5) that the painter, the drag handlers and
        ' ApplyDuplicateAction read and write.
        listInclude.Columns = New GridControlBase.ListColumn() {includeCheckColumn, includeTrackColumn, includePathColumn, includeAttribColumn, excludedPathColumn, excludedAttribColumn}
        '
        'listExclude
        '
        markedExcludedCheckColumn.SetFixedWidth(CheckBoxControl2.TextInset)
        markedExcludedTrackColumn.Id = "markedExcludedTrackColumn"
        markedExcludedTrackColumn.Name = "duplicate file"
        markedExcludedTrackColumn.Width = 163
        markedExcludedPathColumn.Id = "markedExcludedPathColumn"
        markedExcludedPathColumn.Name = "path"
        markedExcludedPathColumn.Width = 429
        markedExcludedAttribColumn.Id = "markedExcludedAttribColumn"
        markedExcludedAttribColumn.Name = "attributes"
        markedExcludedAttribColumn.Width = 88
        ' listExclude keeps its four cells in this order; the path is cell 2.
        listExclude.Columns = New GridControlBase.ListColumn() {markedExcludedCheckColumn, markedExcludedTrackColumn, markedExcludedPathColumn, markedExcludedAttribColumn}

        lbText._themeSet.TextColor = BarImageRenderer.SkinColors.DialogTheme.MutedText
        lbNoDuplicates._themeSet = BarImageRenderer.SkinColors.EmptyListTheme
        lbNoExcluded._themeSet = BarImageRenderer.SkinColors.EmptyListTheme

        ' Translations are applied before layout, so the measurements below use the translated
        ' text widths.
        Localiser.ApplyTranslations("Dup", Controls)
        ResizeAndTheme()

        ' With no saved fields, grouping falls back to Artist plus Title, the same default the
        ' menu handler uses when every tag is unticked.
        If SettingsStore.DuplicateSettings.Fields.Count = 0 Then
            scannerComparisonTags = New List(Of TagCode)(New TagCode() {TagCode.Artist, TagCode.Title})
        Else
            scannerComparisonTags = New List(Of TagCode)(SettingsStore.DuplicateSettings.Fields)
        End If
        ' Menu ticks are synced to the loaded tags before the menu is ever shown.
        UpdateComparisonMenu()

        ' Right-aligns the hint label with the right edge of listInclude; OnResized repeats this
        ' when the width changes.
        lbIncludeHint.LeftEdge = listInclude.RightEdge - lbIncludeHint.ItemWidth
        listInclude.SetLayoutOptions(64, pnlOptions)
        listInclude.UpdateLayout()
        cbCheckAllIncluded.Checked = True
        ' The select-all box sits over the check column header, offset by a display-scaled 4 so
        ' that it keeps its place at any DPI.
        cbCheckAllIncluded.Position = New Point(listInclude.LeftEdge + 5, listInclude.TopEdge + DisplayScale.ScaleTable(4))
        listExclude.SetLayoutOptions(6)
        listExclude.UpdateLayout()
        cbCheckAllExcluded.Position = New Point(listExclude.LeftEdge + 5, listExclude.TopEdge + DisplayScale.ScaleTable(4))

        ' The four action check boxes are placed left to right, each 8 pixels after the previous
        ' one, starting at the action label.
        cbHideDups.LeftEdge = lbDupsAction.RightEdge
        cbDeleteDups.LeftEdge = cbHideDups.RightEdge + 8
        cbArwa.LeftEdge = cbDeleteDups.RightEdge + 8
        cbSaveDupsToPlaylist.LeftEdge = cbArwa.RightEdge + 8

        ' Each action box shows its own description in lbText when it becomes checked; unchecking
        ' leaves the text as it was.
        cbHideDups.AddCheckedChangedHandler(Sub(sender As Object, e As EventArgs)
                                                If cbHideDups.Checked Then
                                                    lbText.Text = Localiser.GetText("Dup.msg.Hdfstandiy", "Hide duplicate files so they are not displayed in your library.")
                                                End If
                                            End Sub)
        ' Handlers are attached before Checked is set from the saved action, so the description of
        ' the restored action can appear at startup.
        cbHideDups.Checked = SettingsStore.DuplicateSettings.Action = DuplicateAction.Hide
        cbArwa.AddCheckedChangedHandler(AddressOf cbArwa_CheckedChanged)
        cbArwa.Checked = SettingsStore.DuplicateSettings.Action = DuplicateAction.ReplaceWithAsx
        cbDeleteDups.AddCheckedChangedHandler(AddressOf cbDeleteDups_CheckedChanged)
        cbDeleteDups.Checked = SettingsStore.DuplicateSettings.Action = DuplicateAction.Delete
        cbSaveDupsToPlaylist.AddCheckedChangedHandler(AddressOf cbSaveDupsToPlaylist_CheckedChanged)
        cbSaveDupsToPlaylist.Checked = SettingsStore.DuplicateSettings.Action = DuplicateAction.SaveToPlaylist

        lbIncludeHint.Font = Fonts.ItalicFont
        lbText.Font = Fonts.ItalicFont

        ' Places the unexclude button just right of the excluded list title.
        btnUnexclude.LeftEdge = excludeTitle.RightEdge + 8
        btnUnexclude.Font = Fonts.SmallFont

        btnNext.ApplyButtonType(ArrangeMode.Proceed)
        btnCancel.ApplyButtonType(ArrangeMode.Cancel)
        ' Enter runs btnNext_Click and Escape runs btnCancel_Click through the host dialog.
        dialog.AcceptButton = btnNext
        dialog.CancelButton = btnCancel

        listInclude.SetCellPaintHandler(AddressOf listInclude_PaintCell)
        listInclude.SetDragStartHandler(AddressOf listInclude_DragStart)
        ' Decides the drop effect while dragging over listInclude: a move is offered only for a
        ' valid drag that is over a real cell of a grouped row.
        listInclude.SetDragOverHandler(Sub(sender As Object, e As DragEventArgs)
                                           Dim info As GridRowInfo = listInclude.HitTest(e)
                                           ' Separator rows have no tag, so they and empty space
                                           ' reject the drop.
                                           If Not dragValid OrElse info.RowIndex = -1 OrElse info.ColumnIndex = -1 OrElse info.Row.GetTag() Is Nothing Then
                                               e.Effect = DragDropEffects.None
                                               Return
                                           End If
                                           ' A row from another group has a different first-row
                                           ' index as its tag, so it is rejected; this keeps kept
                                           ' and duplicate files inside their group.
                                           If DirectCast(info.Row.GetTag(), Integer) <> dragGroupId Then
                                               e.Effect = DragDropEffects.None
                                               Return
                                           End If
                                           e.Effect = DragDropEffects.Move
                                       End Sub)
        listInclude.SetDragDropHandler(AddressOf listInclude_DragDrop)

        AddHandler cbCheckAllIncluded.Click, AddressOf cbCheckAllIncluded_Click
        ' Sets every excluded row to the select-all box's new state, then repaints once.
        AddHandler cbCheckAllExcluded.Click, Sub(sender As Object, e As EventArgs)
                                                 For index As Integer = 0 To listExclude.GetRowCount() - 1
                                                     listExclude.SetRowChecked(index, cbCheckAllExcluded.Checked)
                                                 Next
                                                 listExclude.RefreshRows()
                                             End Sub
        ' Paints one excluded row: the check box in cell 0, then cells 1 to 3 on one line each,
        ' with the path (cell 2) trimmed in the middle and the others at the end.
        listExclude.SetCellPaintHandler(Sub(sender As Object, e As ArtworkPaintEventArgs)
                                            Dim row As GridControlBase.GridRow = listExclude.GetRow(e.RowIndex)
                                            listExclude.DrawCheckBox(e.Graphics, row.GetCell(0).GetBounds(), e.RowIndex)
                                            Dim column As Integer = 1
                                            Dim trimming As TextTrimming
                                            Do
                                                If column <> 2 Then
                                                    trimming = TextTrimming.EllipsisCharacter
                                                Else
                                                    trimming = TextTrimming.EllipsisPath
                                                End If
                                                e.Renderer.DrawText(e.Graphics, row.GetCell(column).GetText(), Fonts.BaseFont, row.GetCell(column).GetBounds(), ContentAlignment.MiddleLeft, TextFlags.SingleLine, trimming, 1.0)
                                                column += 1
                                            Loop While column <= 3
                                        End Sub)

        AddHandler btnUnexclude.Click, AddressOf btnUnexclude_Click
        AddHandler btnNext.Click, AddressOf btnNext_Click
        AddHandler btnCancel.Click, AddressOf btnCancel_Click
    End Sub

    ''' <summary>
    ''' Handles a click on any comparison menu item by rebuilding the whole tag list from the menu's
    ''' ticks, saving it, and regrouping.
    ''' </summary>
    Private Sub ComparisonTagMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim clicked As ScreenAwareMenuItem = DirectCast(sender, ScreenAwareMenuItem)
        ' The tick is flipped by hand before the items are read, so the rebuilt list includes the
        ' item just clicked.
        clicked.Checked = Not clicked.Checked
        scannerComparisonTags = New List(Of TagCode)
        Dim item As ScreenAwareMenuItem
        ' Reads the tag items up to the submenu (Count - 3); items without a Tag are skipped, and
        ' the item at Count - 2 is never read.
        For index As Integer = 0 To menuComparisonTags.Items.Count - 3
            item = DirectCast(menuComparisonTags.Items(index), ScreenAwareMenuItem)
            If item.Tag IsNot Nothing AndAlso item.Checked Then
                scannerComparisonTags.Add(DirectCast(item.Tag, TagCode))
            End If
        Next
        ' The last item is the ignore-apostrophes toggle; its tick goes straight into settings,
        ' where BuildGroups reads it.
        item = DirectCast(menuComparisonTags.Items(menuComparisonTags.Items.Count - 1), ScreenAwareMenuItem)
        SettingsStore.DuplicateSettings.IgnoreApostrophes = item.Checked
        ' Tags ticked in the submenu come after the top-level tags in the list.
        For Each subItem As ScreenAwareMenuItem In DirectCast(menuComparisonTags.Items(menuComparisonTags.Items.Count - 3), ScreenAwareMenuItem).DropDownItems
            If subItem.Checked Then
                scannerComparisonTags.Add(DirectCast(subItem.Tag, TagCode))
            End If
        Next
        ' An empty selection would give no grouping key, so it falls back to Artist and Title.
        If scannerComparisonTags.Count = 0 Then
            scannerComparisonTags.Add(TagCode.Artist)
            scannerComparisonTags.Add(TagCode.Title)
        End If
        SettingsStore.DuplicateSettings.Fields = scannerComparisonTags
        ' Regroups from the stored copy; sourceTracks is Nothing until BuildGroups has run once.
        BuildGroups(sourceTracks)
    End Sub

    ''' <summary>
    ''' Finds duplicate groups in tracks and refills both grids. The passed list is sorted in place,
    ''' and a copy of it is kept in sourceTracks for later regrouping.
    ''' </summary>
    Public Sub BuildGroups(ByVal tracks As List(Of MediaFile))
        Dim lastDuration As Integer
        Dim lastFileSize As Long
        sourceTracks = DragDropUtil.CopyTracks(tracks)
        Dim duplicateCount As Integer
        Dim cellTexts As String()
        ' compareTags holds one entry per comparison tag; sortColumns has one extra slot for the
        ' final FileUrl tiebreak.
        Dim compareTags As TagCode() = New TagCode(scannerComparisonTags.Count - 1) {}
        sortColumns = New SortColumn(scannerComparisonTags.Count) {}
        Dim rows As List(Of LabelSet)
        Dim file As MediaFile
        Dim isMatch As Boolean
        Dim groups As List(Of List(Of MediaFile))
        Dim listedPaths As HashSet(Of FilePath2)
        Dim value As String
        Dim listedFile As MediaFile
        Dim listedPath As FilePath2
        Dim tag As TagCode
        Dim lastValues As String()
        Dim group As List(Of MediaFile)
        Dim hasDuration As Boolean = False
        Dim tagCount As Integer = 0
        Dim qualityComparer As TrackSortComparer

        ' Non-duration tags are copied in user order, and FileDuration, if chosen, is moved to the
        ' end. Example: Title, FileDuration, Artist gives compare order Title, Artist,
        ' FileDuration and sort order Title, Artist, FileDuration, FileUrl.
        For index As Integer = 0 To scannerComparisonTags.Count - 1
            tag = scannerComparisonTags(index)
            If tag = TagCode.FileDuration Then
                hasDuration = True
            Else
                compareTags(tagCount) = tag
                sortColumns(tagCount) = New SortColumn(tag, SortOrder.Ascending)
                tagCount += 1
            End If
        Next
        If hasDuration Then
            compareTags(tagCount) = TagCode.FileDuration
            sortColumns(tagCount) = New SortColumn(TagCode.FileDuration, SortOrder.Ascending)
        End If
        ' Without FileDuration this overwrites the unused slot at index tagCount; with it, the
        ' slot after the duration. In both cases FileUrl ends up last, so ties sort by path.
        sortColumns(sortColumns.Length - 1) = New SortColumn(TagCode.FileUrl, SortOrder.Ascending)
        ' Sorting on the compare keys puts matching tracks next to each other, so one linear pass
        ' can find every group.
        tracks.Sort(New ColumnSortComparer(sortColumns))

        qualityComparer = New TrackSortComparer()
        groups = New List(Of List(Of MediaFile))
        ' lastValues holds the string keys of the first track of the current run. Size and
        ' duration keys are kept in lastFileSize and lastDuration instead.
        lastValues = New String(sortColumns.Length - 1) {}
        duplicateCount = 0
        ' Each track is compared with the first track of the current run. A mismatch closes the
        ' run, if it had matches, and starts a new run at this track.
        For index As Integer = 0 To tracks.Count - 1
            file = tracks(index)
            isMatch = True
            For tagIndex As Integer = 0 To compareTags.Length - 1
                value = file.GetTagValue(compareTags(tagIndex))
                ' With the option on, a right single quotation mark (U+2019) is turned into a
                ' plain apostrophe, so that the two spellings compare equal.
                If SettingsStore.DuplicateSettings.IgnoreApostrophes Then
                    value = value.Replace(ChrW(&H2019), "'"c)
                End If
                Select Case compareTags(tagIndex)
                    Case TagCode.FileDuration
                        ' Duration matches when it differs from the stored duration by no more
                        ' than 10000.
                        If Math.Abs(file.Duration.Milliseconds - lastDuration) > 10000 Then
                            isMatch = False
                            Exit For
                        End If
                    Case TagCode.FileSize
                        ' Size matches only when the byte difference is under 1024 either way,
                        ' because of the integer division. Example: 6100 vs 5000 gives 1100 \ 1024
                        ' = 1, a mismatch; 5500 vs 5000 gives 0, a match.
                        If (file.GetFileSizeValue() - lastFileSize) \ 1024L <> 0L Then
                            isMatch = False
                            Exit For
                        End If
                    Case TagCode.Title
                        ' String keys match case-insensitively with ordinal comparison; Title is
                        ' handled the same way as the other string tags.
                        If String.Compare(value, lastValues(tagIndex), StringComparison.OrdinalIgnoreCase) <> 0 Then
                            isMatch = False
                            Exit For
                        End If
                    Case Else
                        If String.Compare(value, lastValues(tagIndex), StringComparison.OrdinalIgnoreCase) <> 0 Then
                            isMatch = False
                            Exit For
                        End If
                End Select
            Next
            If Not isMatch Then
                If duplicateCount > 0 Then
                    group = New List(Of MediaFile)
                    ' The run started one track before its duplicateCount matches. Example: A, A,
                    ' A, B: at index 3 duplicateCount is 2, so startIndex = 3 - 2 - 1 = 0 and the
                    ' group is tracks 0 to 2.
                    Dim startIndex As Integer = If(duplicateCount = index, 0, index - duplicateCount - 1)
                    For groupIndex As Integer = startIndex To index - 1
                        group.Add(tracks(groupIndex))
                    Next
                    ' Each group is ordered so that the file TrackSortComparer ranks first becomes
                    ' the kept file (element 0).
                    group.Sort(qualityComparer)
                    groups.Add(group)
                End If
                duplicateCount = 0
                ' Stores this track's keys as the new run's reference values.
                For tagIndex As Integer = 0 To compareTags.Length - 1
                    value = file.GetTagValue(compareTags(tagIndex))
                    If SettingsStore.DuplicateSettings.IgnoreApostrophes Then
                        value = value.Replace(ChrW(&H2019), "'"c)
                    End If
                    Select Case compareTags(tagIndex)
                        Case TagCode.FileSize
                            lastFileSize = file.GetFileSizeValue()
                        Case TagCode.FileDuration
                            lastDuration = CInt(file.Duration)
                        Case Else
                            lastValues(tagIndex) = value
                    End Select
                Next
            Else
                duplicateCount += 1
            End If
        Next
        ' A run still open at the end of the list is closed the same way, using tracks.Count as
        ' the end index.
        If duplicateCount > 0 Then
            group = New List(Of MediaFile)(duplicateCount)
            Dim startIndex As Integer = If(duplicateCount = tracks.Count, 0, tracks.Count - duplicateCount - 1)
            For groupIndex As Integer = startIndex To tracks.Count - 1
                group.Add(tracks(groupIndex))
            Next
            group.Sort(qualityComparer)
            groups.Add(group)
        End If

        ' Collects the path of every file placed in a group (kept or duplicate), so that
        ' listExclude can leave those tracks out.
        listedPaths = New HashSet(Of FilePath2)(groups.Count, PathComparer2.Instance)
        rows = New List(Of LabelSet)
        listInclude.ClearRows()
        For Each duplicateGroup As List(Of MediaFile) In groups
            ' A group of n files gives n - 1 rows, one per duplicate in cells 4-5; only the first
            ' row also shows the kept file in cells 1-3.
            For rowIndex As Integer = 1 To duplicateGroup.Count - 1
                cellTexts = New String(5) {}
                cellTexts(0) = ""
                If rowIndex > 1 Then
                    cellTexts(1) = ""
                    cellTexts(2) = ""
                    cellTexts(3) = ""
                Else
                    listedFile = duplicateGroup(0)
                    listedPath = DragDropUtil.GetTrackPath(listedFile)
                    cellTexts(1) = GetTrackDescription(listedFile)
                    cellTexts(2) = listedPath.ToString()
                    cellTexts(3) = GetAttributes(listedFile)
                    If Not listedPaths.Contains(listedPath) Then
                        listedPaths.Add(listedPath)
                    End If
                End If
                listedFile = duplicateGroup(rowIndex)
                listedPath = DragDropUtil.GetTrackPath(listedFile)
                cellTexts(4) = listedPath.ToString()
                cellTexts(5) = GetAttributes(listedFile)
                ' The tag is the index of the group's first row. Example: if a group's first row
                ' is added at rows.Count = 10, rowIndex 1 gives 10 - 1 + 1 = 10, and the next row
                ' (rows.Count = 11, rowIndex 2) also gives 10.
                rows.Add(New LabelSet(cellTexts, rows.Count - rowIndex + 1, True))
                listedPaths.Add(listedPath)
            Next
            ' A tagless blank row closes each group; the painter draws it as a line, and the group
            ' walks in btnNext_Click and ApplyDuplicateAction stop on it.
            rows.Add(New LabelSet(New String() {"", "", "", "", "", ""}))
        Next
        listInclude.SetRows(rows.ToArray())
        listInclude.UpdateLayout()
        ' Next and select-all are only enabled when at least one group was found; otherwise the
        ' empty-list label is shown.
        btnNext.EnabledFlag = listInclude.GetRowCount() > 0
        cbCheckAllIncluded.EnabledFlag = btnNext.EnabledFlag
        lbNoDuplicates.SetEnabled(Not btnNext.EnabledFlag)

        listExclude.ClearRows()
        ' The excluded list is built from the whole library, not from tracks, and sorted with the
        ' same key columns.
        Dim allTracks As MediaFile() = TrackLibrary.GetAllTracks()
        rows.Clear()
        Array.Sort(allTracks, New ColumnSortComparer(sortColumns))
        For Each track As MediaFile In allTracks
            Dim trackPath As FilePath2 = DragDropUtil.GetTrackPath(track)
            ' Lists tracks already flagged as duplicates whose path does not appear in any current
            ' group.
            If track.IsDuplicate() AndAlso Not listedPaths.Contains(trackPath) Then
                rows.Add(New LabelSet(New String() {"", GetTrackDescription(track), trackPath.ToString(), GetAttributes(track)}))
            End If
        Next
        listExclude.SetRows(rows.ToArray())
        listExclude.UpdateLayout()
        ' Unexclude and its select-all box are enabled only when there are excluded rows.
        btnUnexclude.EnabledFlag = listExclude.GetRowCount() > 0
        cbCheckAllExcluded.EnabledFlag = btnUnexclude.EnabledFlag
        lbNoExcluded.SetEnabled(Not btnUnexclude.EnabledFlag)
    End Sub

    ''' <summary>
    ''' Builds the text for the description column: artist and title, plus the values of any other
    ''' chosen tags when more than two are chosen.
    ''' </summary>
    Private Function GetTrackDescription(ByVal file As MediaFile) As String
        Dim tag As TagCode
        Dim extra As String
        Dim description As String
        ' With two or fewer tags only artist and title are shown, whichever tags were chosen.
        If scannerComparisonTags.Count <= 2 Then
            description = file.GetTagValue(TagCode.ArtistAndTitle)
        Else
            Dim artistAndTitle As String = file.GetTagValue(TagCode.ArtistAndTitle)
            extra = ""
            For index As Integer = 0 To scannerComparisonTags.Count - 1
                tag = scannerComparisonTags(index)
                Select Case tag
                    ' Bitrate, duration, artist and title add nothing here (artist and title are
                    ' already in the text, and duration is in the attributes column).
                    Case TagCode.FileBitrate, TagCode.FileDuration, TagCode.Artist, TagCode.Title
                    Case Else
                        extra = extra & ", " & file.GetTagValue(scannerComparisonTags(index))
                End Select
            Next
            If extra.Length = 0 Then
                description = artistAndTitle
            Else
                ' Each extra value was added with a leading ", ", so Substring(2) drops the first
                ' one. Example: Album and Year give artist and title followed by " (AlbumValue,
                ' YearValue)".
                description = artistAndTitle & " (" & extra.Substring(2) & ")"
            End If
        End If
        Return description
    End Function

    ''' <summary>
    ''' Attributes text is "Lossless, " plus the duration for lossless files, or "Lossy " plus the
    ''' bitrate without " VBR", then the duration.
    ''' </summary>
    Private Function GetAttributes(ByVal file As MediaFile) As String
        Dim text As String
        If TagReader.IsLossless(file) Then
            text = "Lossless, " & file.Duration.ToString()
        Else
            text = "Lossy " & file.Bitrate.ToString().Replace(" VBR", "") & ", " & file.Duration.ToString()
        End If
        Return text
    End Function

    Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
        MyBase.OnMouseClick(e)
        ' A left click inside comparisonTypesBounds opens the tag menu just below that area,
        ' offset by display-scaled amounts.
        If e.Button = MouseButtons.Left AndAlso comparisonTypesBounds.Contains(e.Location) Then
            menuComparisonTags.Show(Me, New Point(comparisonTypesBounds.X + DisplayScale.ScaleTable(3), comparisonTypesBounds.Bottom + DisplayScale.ScaleTable(4)))
        End If
    End Sub

    ''' <summary>
    ''' Keeps the layout in step with the form size by applying the change since _lastSize to widths
    ''' and positions.
    ''' </summary>
    Protected Overrides Sub OnResized()
        ' A zero previous height means no earlier size to measure from, so nothing moves.
        If _lastSize.Height > 0 Then
            Dim widthChange As Integer
            Dim heightChange As Integer
            ' A width change widens the lists, the options panel and the separator, and shifts the
            ' right-aligned buttons and the hint label by the same amount.
            If Width <> _lastSize.Width Then
                widthChange = Width - _lastSize.Width
                listInclude.ItemWidth += widthChange
                lbIncludeHint.LeftEdge = listInclude.RightEdge - lbIncludeHint.ItemWidth
                pnlOptions.ItemWidth += widthChange
                btnNext.LeftEdge += widthChange
                btnCancel.LeftEdge += widthChange
                lineSeparator.ItemWidth += widthChange
                listExclude.ItemWidth += widthChange
            End If
            ' A height change moves everything below listInclude down or up by the difference.
            heightChange = Height - _lastSize.Height
            If heightChange <> 0 Then
                MoveLowerControls(heightChange)
            End If
            listInclude.SetLayoutOptions(64, pnlOptions)
        End If
    End Sub

    ''' <summary>
    ''' Moves every control of the lower (excluded) section by the same offset, keeping their
    ''' spacing.
    ''' </summary>
    Private Sub MoveLowerControls(ByVal offset As Integer)
        pnlOptions.TopEdge += offset
        lineSeparator.TopEdge += offset
        excludeTitle.TopEdge += offset
        btnUnexclude.TopEdge += offset
        cbCheckAllExcluded.TopEdge += offset
        listExclude.TopEdge += offset
        lbNoExcluded.TopEdge += offset
    End Sub

    ''' <summary>
    ''' Sets the menu ticks from scannerComparisonTags and the ignore-apostrophes setting, using the
    ''' same item layout that ComparisonTagMenuItem_Click reads.
    ''' </summary>
    Private Sub UpdateComparisonMenu()
        Dim item As ScreenAwareMenuItem
        For index As Integer = 0 To menuComparisonTags.Items.Count - 3
            item = DirectCast(menuComparisonTags.Items(index), ScreenAwareMenuItem)
            If item.Tag IsNot Nothing Then
                item.Checked = scannerComparisonTags.Contains(DirectCast(item.Tag, TagCode))
            End If
        Next
        For Each subItem As ScreenAwareMenuItem In DirectCast(menuComparisonTags.Items(menuComparisonTags.Items.Count - 3), ScreenAwareMenuItem).DropDownItems
            Dim tag As TagCode = DirectCast(subItem.Tag, TagCode)
            subItem.Checked = scannerComparisonTags.Contains(tag)
        Next
        DirectCast(menuComparisonTags.Items(menuComparisonTags.Items.Count - 1), ScreenAwareMenuItem).Checked = SettingsStore.DuplicateSettings.IgnoreApostrophes
    End Sub

    ''' <summary>
    ''' Paints one listInclude row: a separator row is drawn as a horizontal line across its middle;
    ''' a grouped row gets its text cells and a vertical line before the duplicate columns.
    ''' </summary>
    Private Sub listInclude_PaintCell(ByVal sender As Object, ByVal e As ArtworkPaintEventArgs)
        Dim column As Integer
        Dim trimming As TextTrimming
        Dim row As GridControlBase.GridRow = listInclude.GetRow(e.RowIndex)
        If row.GetTag() Is Nothing Then
            Using pen As New Pen(e.Renderer.GridLineColor)
                e.Graphics.DrawLine(pen, 3, e.Bounds.Y + listInclude.RowHeight \ 2, listInclude.ItemWidth - 6, e.Bounds.Y + listInclude.RowHeight \ 2)
            End Using
        Else
            ' Only the first row of a group (the one whose tag equals its own index) gets a check
            ' box; the whole group follows that one box.
            If DirectCast(row.GetTag(), Integer) = e.RowIndex Then
                listInclude.DrawCheckBox(e.Graphics, row.GetCell(0).GetBounds(), e.RowIndex)
            End If
            column = 1
            Do
                ' The path columns (2 and 4) use path ellipsis. Column 4 also gets a vertical line
                ' at its left edge, dividing the kept side from the duplicate side.
                Select Case column
                    Case 2, 4
                        trimming = TextTrimming.EllipsisPath
                        If column = 4 Then
                            Dim cellBounds As Rectangle = row.GetCell(column).GetBounds()
                            Using linePen As New Pen(e.Renderer.GridLineColor)
                                e.Graphics.DrawLine(linePen, cellBounds.X, cellBounds.Y, cellBounds.X, cellBounds.Y + listInclude.RowHeight)
                            End Using
                        End If
                    Case Else
                        trimming = TextTrimming.EllipsisCharacter
                End Select
                e.Renderer.DrawText(e.Graphics, row.GetCell(column).GetText(), Fonts.BaseFont, row.GetCell(column).GetBounds(), ContentAlignment.MiddleLeft, TextFlags.SingleLine, trimming, 1.0)
                column += 1
            Loop While column <= 5
        End If
    End Sub

    ''' <summary>
    ''' Starts dragging a file path from a grouped row, recording the group, the row and the side
    ''' for DragOver and DragDrop.
    ''' </summary>
    Private Sub listInclude_DragStart(ByVal sender As Object, ByVal e As DragOperationArgs)
        Dim row As GridControlBase.GridRow
        ' A start outside any row or cell makes the drag invalid, so DragOver refuses every
        ' target.
        If e.StartIndex = -1 OrElse e.EndIndex = -1 Then
            dragValid = False
            Return
        End If
        row = listInclude.GetRow(e.StartIndex)
        If row.GetTag() Is Nothing Then
            dragValid = False
            Return
        End If
        Dim sourceRow As GridControlBase.GridRow = listInclude.GetRow(e.StartIndex)
        dragGroupId = DirectCast(sourceRow.GetTag(), Integer)
        dragRowIndex = e.StartIndex
        ' EndIndex is compared with the column split at 4: below it the drag came from the kept
        ' side (cell 2 path), otherwise from the duplicate side (cell 4 path).
        dragFromKept = e.EndIndex < 4
        ' A side whose path cell is empty has no file to move, so the drag is marked invalid.
        If sourceRow.GetCell(If(dragFromKept, 2, 4)).GetText().Length = 0 Then
            dragValid = False
            Return
        End If
        dragValid = True
        ' Carries the path as a standard file drop, so the drop handler can check for the FileDrop
        ' format.
        e.Data = New DataObject(DataFormats.FileDrop, New String() {sourceRow.GetCell(If(dragFromKept, 2, 4)).GetText()})
    End Sub

    ''' <summary>
    ''' Moves a file across sides within its group: a duplicate dropped on the kept side becomes a
    ''' kept file, and a kept file dropped on the duplicate side becomes a duplicate. The source
    ''' half-row is then cleared.
    ''' </summary>
    Private Sub listInclude_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs)
        Dim endRow As Integer
        Dim droppedFile As MediaFile
        Dim info As GridRowInfo = listInclude.HitTest(e)
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim keptFile As MediaFile
            Dim groupStart As Integer
            Dim placed As Boolean
            Dim paths As List(Of FilePath2) = DragDropHelper.ReadDroppedPaths(e.Data)
            ' The dropped paths are only checked for being present; the moved file is taken from
            ' the source row.
            If info.RowIndex <> -1 AndAlso info.ColumnIndex <> -1 AndAlso paths.Count > 0 Then
                ' DragOver only allowed rows of the dragged group, so the target's tag is that
                ' group's first row.
                groupStart = DirectCast(info.Row.GetTag(), Integer)
                ' Walks forward to the tagless separator, so endRow ends up as the separator's
                ' index, one past the group's last row.
                endRow = groupStart + 1
                While listInclude.GetRow(endRow).GetTag() IsNot Nothing
                    endRow += 1
                End While
                Dim sourceRow As GridControlBase.GridRow = listInclude.GetRow(dragRowIndex)
                ' Only a drop onto the opposite side moves anything; a drop onto the same side
                ' changes nothing but the repaint.
                If info.ColumnIndex < 4 AndAlso Not dragFromKept Then
                    droppedFile = DragDropUtil.FindTrack(sourceRow.GetCell(4).GetText())
                    placed = False
                    ' Reuses the first row in the group whose kept path is empty; the first row
                    ' normally holds the kept file, so this finds a row emptied by an earlier
                    ' move.
                    For index As Integer = groupStart To endRow - 1
                        Dim row As GridControlBase.GridRow = listInclude.GetRow(index)
                        If row.GetCell(2).GetText().Length = 0 Then
                            placed = True
                            row.GetCell(1).SetText(GetTrackDescription(droppedFile))
                            row.GetCell(2).SetText(CStr(droppedFile.Path))
                            row.GetCell(3).SetText(GetAttributes(droppedFile))
                            Exit For
                        End If
                    Next
                    ' With no free kept slot, a new row goes in at endRow, just before the
                    ' separator. Rows after the separator shift down one, so their first-row tags
                    ' are raised by one to stay correct.
                    If Not placed Then
                        For index As Integer = endRow + 1 To listInclude.GetRowCount() - 1
                            Dim row As GridControlBase.GridRow = listInclude.GetRow(index)
                            If row.GetTag() IsNot Nothing Then
                                row.SetTag(DirectCast(row.GetTag(), Integer) + 1)
                            End If
                        Next
                        ' The new row keeps the group's first-row index as its tag, so it stays
                        ' part of the group.
                        listInclude.InsertRow(endRow, New LabelSet(New String() {"", GetTrackDescription(droppedFile), droppedFile.Path.ToString(), GetAttributes(droppedFile), "", ""}, DirectCast(sourceRow.GetTag(), Integer)))
                    End If
                    ' Clears the source duplicate cells; the row stays, and a row with both sides
                    ' empty is skipped later because its path cells are empty.
                    sourceRow.GetCell(4).SetText("")
                    sourceRow.GetCell(5).SetText("")
                ElseIf info.ColumnIndex >= 4 AndAlso dragFromKept Then
                    keptFile = DragDropUtil.FindTrack(sourceRow.GetCell(2).GetText())
                    placed = False
                    For index As Integer = groupStart To endRow - 1
                        Dim row As GridControlBase.GridRow = listInclude.GetRow(index)
                        If row.GetCell(4).GetText().Length = 0 Then
                            placed = True
                            row.GetCell(4).SetText(CStr(keptFile.Path))
                            row.GetCell(5).SetText(GetAttributes(keptFile))
                            Exit For
                        End If
                    Next
                    If Not placed Then
                        For index As Integer = endRow + 1 To listInclude.GetRowCount() - 1
                            Dim row As GridControlBase.GridRow = listInclude.GetRow(index)
                            If row.GetTag() IsNot Nothing Then
                                row.SetTag(DirectCast(row.GetTag(), Integer) + 1)
                            End If
                        Next
                        listInclude.InsertRow(endRow, New LabelSet(New String() {"", "", "", "", keptFile.Path.ToString(), GetAttributes(keptFile)}, DirectCast(sourceRow.GetTag(), Integer)))
                    End If
                    ' Empties the kept cells of the source row, so this file will no longer be
                    ' kept.
                    sourceRow.GetCell(1).SetText("")
                    sourceRow.GetCell(2).SetText("")
                    sourceRow.GetCell(3).SetText("")
                End If
                ' One repaint after the cell changes; the drag state is then reset whatever the
                ' outcome.
                listInclude.RefreshRows()
            End If
        End If
        dragValid = False
    End Sub

    ''' <summary>
    ''' Sets every row's check to the select-all box, though only group first rows show a box and
    ''' decide the group.
    ''' </summary>
    Private Sub cbCheckAllIncluded_Click(ByVal sender As Object, ByVal e As EventArgs)
        For index As Integer = 0 To listInclude.GetRowCount() - 1
            listInclude.SetRowChecked(index, cbCheckAllIncluded.Checked)
        Next
        listInclude.RefreshRows()
    End Sub

    Private Sub cbArwa_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        If cbArwa.Checked Then
            lbText.Text = Localiser.GetText("Dup.msg.RdfwaAftrt", "Replace duplicate files with an ASX file that refers to the kept track (so only one file physically remains but your albums are complete).")
        End If
    End Sub

    Private Sub cbDeleteDups_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        If cbDeleteDups.Checked Then
            lbText.Text = Localiser.GetText("Dup.msg.Pddfftc", "Permanently delete duplicate files from the computer.")
        End If
    End Sub

    Private Sub cbSaveDupsToPlaylist_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        If cbSaveDupsToPlaylist.Checked Then
            lbText.Text = Localiser.GetText("Dup.msg.Sdftap", "Save duplicate files to a playlist.")
        End If
    End Sub

    ''' <summary>
    ''' Clears the duplicate flag on each checked excluded track (found by the path in cell 2),
    ''' marks the library changed, and closes the dialog with OK.
    ''' </summary>
    Private Sub btnUnexclude_Click(ByVal sender As Object, ByVal e As EventArgs)
        For index As Integer = 0 To listExclude.GetRowCount() - 1
            Dim row As GridControlBase.GridRow = listExclude.GetRow(index)
            If row.IsChecked() Then
                DragDropUtil.FindTrack(row.GetCell(2).GetText()).SetDuplicate(False)
            End If
        Next
        TrackLibrary.SetDirty(True)
        RaiseDialogResult(DialogResult.OK)
    End Sub

    ''' <summary>
    ''' Works out the chosen action, asks for confirmation on the destructive ones, saves the
    ''' action, applies it, and closes with OK. A declined confirmation returns before closing.
    ''' </summary>
    Private Sub btnNext_Click(ByVal sender As Object, ByVal e As EventArgs)
        Cursor = Cursors.WaitCursor
        Try
            Dim countText As String = Nothing
            Dim rowIndex, deleteCount, index As Integer
            Dim groupChecked As Boolean
            Dim row As GridControlBase.GridRow
            ' The count of files to delete is only built for delete and replace-with-ASX, where it
            ' is added to the confirmation text.
            If cbDeleteDups.Checked OrElse cbArwa.Checked Then
                Try
                    rowIndex = 0
                    deleteCount = 0
                    ' Walks group by group. The first row's check sets groupChecked for the rows
                    ' after it, and each checked row with a duplicate path adds one.
                    While rowIndex < listInclude.GetRowCount()
                        index = rowIndex
                        groupChecked = False
                        Do
                            row = listInclude.GetRow(index)
                            If row.GetTag() Is Nothing Then
                                Exit Do
                            End If
                            If DirectCast(row.GetTag(), Integer) = row.Index Then
                                groupChecked = row.IsChecked()
                            End If
                            If groupChecked AndAlso row.GetCell(4).GetText().Length > 0 Then
                                deleteCount += 1
                            End If
                            index += 1
                        Loop While index < listInclude.GetRowCount()
                        ' Skips the separator that ended the inner loop and starts at the next
                        ' group's first row.
                        rowIndex = index + 1
                    End While
                    ' If counting throws, countText stays Nothing and the confirmation appears
                    ' without the count.
                    countText = Environment.NewLine & Environment.NewLine & String.Format(Localiser.GetText("Dup.msg.wbdel", "{0} will be deleted"), TextUtilities.FormatCount(CountKind.Files, deleteCount))
                Catch ex As Exception
                End Try
            End If
            ' Select Case True takes the first checked box in the order delete, replace-with-ASX,
            ' playlist, and falls back to hide.
            Select Case True
                Case cbDeleteDups.Checked
                    ' Unless the confirmation returns Yes, the handler returns before saving or
                    ' applying anything; Finally still restores the cursor.
                    If MessageDialog.ShowConfirmation(MessageBoxIcon.Question, Localiser.GetText("Dup.msg.CPdtdf", "CONFIRMATION: Permanently delete the duplicate files?") & countText, MessageBoxButtons.OKCancel, DialogResult.OK) <> DialogResult.Yes Then
                        Return
                    End If
                    SettingsStore.DuplicateSettings.Action = DuplicateAction.Delete
                Case cbArwa.Checked
                    If MessageDialog.ShowConfirmation(MessageBoxIcon.Question, Localiser.GetText("Dup.msg.CPdtdfarwa", "CONFIRMATION: Permanently delete the duplicate files and replace with an ASX file that references the kept track?") & countText, MessageBoxButtons.OKCancel, DialogResult.OK) <> DialogResult.Yes Then
                        Return
                    End If
                    SettingsStore.DuplicateSettings.Action = DuplicateAction.ReplaceWithAsx
                Case cbSaveDupsToPlaylist.Checked
                    SettingsStore.DuplicateSettings.Action = DuplicateAction.SaveToPlaylist
                Case Else
                    SettingsStore.DuplicateSettings.Action = DuplicateAction.Hide
            End Select
            ' The action is saved to settings before it runs, so the constructor restores it next
            ' time.
            ApplyDuplicateAction(SettingsStore.DuplicateSettings.Action)
        Finally
            Cursor = Cursors.Default
        End Try
        RaiseDialogResult(DialogResult.OK)
    End Sub

    ''' <summary>
    ''' Applies the action to every checked group in listInclude: kept files come from cell 2,
    ''' duplicates from cell 4. Replace-with-ASX is done one group at a time.
    ''' </summary>
    Private Sub ApplyDuplicateAction(ByVal action As DuplicateAction)
        Dim asxFile As MediaFile
        Dim duplicateCount, index As Integer
        Dim keptFiles As List(Of MediaFile)
        Dim replacedFile, keptFile As MediaFile
        Dim replaceFiles, playlistFiles As List(Of MediaFile)
        Dim rowIndex As Integer
        Dim file As MediaFile
        Dim asxPath As FilePath2
        Dim libraryChanged As Boolean = False
        keptFiles = New List(Of MediaFile)
        ' keptPaths is never cleared between groups, so a file kept in any earlier group is never
        ' replaced by an ASX file.
        Dim keptPaths As New HashSet(Of FilePath2)(PathComparer2.Instance)
        replaceFiles = New List(Of MediaFile)
        playlistFiles = New List(Of MediaFile)
        rowIndex = 0
        duplicateCount = 0
        Dim groupChecked As Boolean
        Dim movedPaths As List(Of KeyValuePair(Of FilePath2, FilePath2))
        Dim kind As MediaKind
        Dim row As GridControlBase.GridRow
        Dim singleFile As List(Of MediaFile)
        Dim playlist As PlaylistFile
        ' Same group walk as btnNext_Click: the first row's check decides the whole group, and
        ' rowIndex jumps past each separator.
        While rowIndex < listInclude.GetRowCount()
            ' For ASX the kept and duplicate lists are per group, because each group's duplicates
            ' point at that group's first kept file.
            If action = DuplicateAction.ReplaceWithAsx Then
                keptFiles.Clear()
                replaceFiles.Clear()
            End If
            index = rowIndex
            groupChecked = False
            Do
                row = listInclude.GetRow(index)
                If row.GetTag() Is Nothing Then
                    Exit Do
                End If
                ' Only a group's first row has its own index as tag; its check is carried to the
                ' following rows.
                If DirectCast(row.GetTag(), Integer) = row.Index Then
                    groupChecked = row.IsChecked()
                End If
                ' Rows emptied by drag moves have blank path cells and are skipped on that side.
                If groupChecked Then
                    If row.GetCell(2).GetText().Length > 0 Then
                        file = DragDropUtil.FindTrack(row.GetCell(2).GetText())
                        Select Case action
                            Case DuplicateAction.ReplaceWithAsx
                                keptFiles.Add(file)
                                keptPaths.Add(file.Path)
                            Case DuplicateAction.SaveToPlaylist
                                playlistFiles.Add(file)
                        End Select
                    End If
                    ' duplicateCount counts every duplicate cell in a checked group, whatever the
                    ' action, and feeds the status message.
                    If row.GetCell(4).GetText().Length > 0 Then
                        duplicateCount += 1
                        replacedFile = DragDropUtil.FindTrack(row.GetCell(4).GetText())
                        Select Case action
                            Case DuplicateAction.Hide
                                libraryChanged = True
                                replacedFile.SetDuplicate(True)
                            Case DuplicateAction.Delete
                                TrackLibrary.DeleteTrack(replacedFile)
                            Case DuplicateAction.ReplaceWithAsx
                                replaceFiles.Add(replacedFile)
                            Case DuplicateAction.SaveToPlaylist
                                playlistFiles.Add(replacedFile)
                        End Select
                    End If
                End If
                index += 1
            Loop While index < listInclude.GetRowCount()
            ' A group with no kept file left gets no ASX replacements.
            If action = DuplicateAction.ReplaceWithAsx AndAlso keptFiles.Count > 0 Then
                ' When the user kept several files, the first one in row order is the ASX target.
                keptFile = keptFiles(0)
                movedPaths = New List(Of KeyValuePair(Of FilePath2, FilePath2))
                For Each duplicateFile As MediaFile In replaceFiles
                    ' A duplicate that is also a kept path is not replaced, and a path must pass
                    ' DeviceRegistry.IsDirectory before it is handled.
                    If Not keptPaths.Contains(duplicateFile.Path) AndAlso DeviceRegistry.IsDirectory(duplicateFile.Path) Then
                        ' The new entry copies the duplicate's tags but points at the kept file's
                        ' path, with the kept path also stored in the Origin tag.
                        asxFile = New MediaFile()
                        duplicateFile.CopyTo(asxFile)
                        asxFile.Path = keptFile.Path
                        asxFile.SetTagValue(TagCode.Origin, keptFile.Path.ToString())
                        asxFile.SetChanged(True, False)
                        ' Replay gain comes from the kept file, because playback goes to that
                        ' file; without it the copied gain values are cleared.
                        If Not keptFile.HasReplayGain() Then
                            asxFile.ClearReplayGain()
                        Else
                            asxFile.SetReplayGainSet(TagReader.ReadReplayGainSet(keptFile.Path))
                        End If
                        asxFile.TagFormat = TagFormats.None
                        singleFile = New List(Of MediaFile) From {asxFile}
                        ' The ASX file takes the duplicate's path with an .asx extension and holds
                        ' a single entry for the kept file.
                        asxPath = duplicateFile.Path
                        asxPath.SetExtension(".asx")
                        playlist = New PlaylistFile(asxPath, PlaylistFormat.Asx, singleFile)
                        asxFile.Path = asxPath
                        ' Only music, audiobook, podcast and video entries are moved to the ASX
                        ' path in the library.
                        kind = asxFile.Category
                        Select Case kind
                            Case MediaKind.Music, MediaKind.Audiobook, MediaKind.Podcast, MediaKind.Video
                                TrackLibrary.MoveTrack(asxFile, asxFile.Category, asxPath)
                        End Select
                        ' Keeps the duplicate's date added, so the replacement sorts where the old
                        ' file did.
                        asxFile.DateAdded = duplicateFile.DateAdded
                        TrackLibrary.RecordOrigin(asxFile)
                        TrackLibrary.SaveMetadata(asxFile)
                        ' Records old path to playlist path, so that references to the deleted
                        ' duplicate can be redirected once the group is done.
                        movedPaths.Add(New KeyValuePair(Of FilePath2, FilePath2)(duplicateFile.Path, playlist.GetPath()))
                        TrackLibrary.DeleteTrack(duplicateFile)
                    End If
                Next
                ' Redirects references and flushes library moves once per group, after all its
                ' duplicates are replaced.
                AppState.AppHost.ReplaceFileReferences(movedPaths)
                TrackLibrary.FlushPendingMoves()
            End If
            ' Continues after the separator at the next group.
            rowIndex = index + 1
        End While
        Select Case action
            Case DuplicateAction.Hide
                BackgroundRunner.SetStatusMessage(TextUtilities.FormatCount(CountKind.Tracks, duplicateCount) & " hidden")
            Case DuplicateAction.Delete
                BackgroundRunner.SetStatusMessage(TextUtilities.FormatCount(CountKind.Tracks, duplicateCount) & " deleted")
            Case DuplicateAction.ReplaceWithAsx
                BackgroundRunner.SetStatusMessage(TextUtilities.FormatCount(CountKind.Tracks, duplicateCount) & " replaced with an ASX file")
            Case DuplicateAction.SaveToPlaylist
                ' Saving to a playlist passes every kept and duplicate file of the checked groups,
                ' in row order, to the playlist save command.
                Program.CommandRouter.ExecuteCommand(MusicBee.ApplicationCommand.PlaylistSave, playlistFiles, Nothing)
        End Select
        ' Only hiding sets libraryChanged; the other actions go through library calls of their
        ' own.
        If libraryChanged Then
            TrackLibrary.SetDirty(True)
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs)
        RaiseDialogResult(DialogResult.Cancel)
    End Sub

    ''' <summary>
    ''' Orders a group's files by TagReader.CompareQuality with the arguments swapped, reversing its
    ''' order so that the file it ranks highest comes first and is kept.
    ''' </summary>
    Private NotInheritable Class TrackSortComparer
        Inherits Comparer(Of MediaFile)

        Public Overrides Function Compare(ByVal x As MediaFile, ByVal y As MediaFile) As Integer
            Return TagReader.CompareQuality(y, x)
        End Function
    End Class
End Class
