' AlbumTrackGrid, nested in TrackListView, turns mouse, keyboard and search input into selections,
' caret moves, track lists for queue actions, and drag data. It works in two index spaces: in
' GridAlbumAndTracks view a flat cell index is row * GridColumns + column and is mapped to a track
' through CellIndex, while other views index Items directly and skip rows whose IsValid is false.
' IsValidIndex is the shared test behind range selection, caret navigation and hit testing.
' FindMatchingItem caches its group tag, sort sign and search tag list while _initialized is set,
' then clears the flag. Later calls reuse that cache until other code sets the flag again.
Partial Friend Class TrackListView
  Inherits GridControlBase

  Protected Partial Class AlbumTrackGrid
    Inherits GridControlBase.ListItemBase

    ''' <summary>
    ''' When set in grid view, FindMatchingItem tests ArtistTile rows, reads the track from the row
    ''' below, and selects that lower row.
    ''' </summary>
    Protected groupBoxAtLeft As Boolean
    ''' <summary>
    ''' Extra rows added to the two-row margin above a grid match when FindMatchingItem scrolls to
    ''' it.
    ''' </summary>
    Protected pageHistoryIndex As Integer
    ''' <summary>
    ''' Album groups searched by FindMatchingIndex after a direct row search fails; a hit there
    ''' returns the group's position in this list, not a row index.
    ''' </summary>
    Protected ReadOnly albumsByArtworkSmallPanes As List(Of AlbumGroup)
#Region "Albums"
    ''' <summary>
    ''' ModifierKeys is compared for equality, so Ctrl+Shift together matches neither branch and
    ''' falls through to a plain replace. The Shift branch reads indices(0), so it needs a non-empty
    ''' list.
    ''' </summary>
    Private Sub ApplySelectionModifiers(ByVal indices As List(Of Integer))
      If Control.ModifierKeys = Keys.Control Then
        ' Ctrl toggles the clicked set as a whole: if every index is already selected they are all
        ' removed, otherwise only the missing ones are added.
        Dim allSelected As Boolean = True
        For Each i As Integer In indices
          If Not Me.Selection.IsSelected(i) Then
            allSelected = False
            Exit For
          End If
        Next
        For Each i As Integer In indices
          If allSelected Then
            Me.Selection.Remove(i)
          ElseIf Not Me.Selection.IsSelected(i) Then
            Me.Selection.Add(i)
          End If
        Next
        Me.Invalidate()
      ElseIf (Control.ModifierKeys = Keys.Shift) AndAlso (Me.Selection.GetCount() > 0) Then
        ' New range starts before the anchor: fill from the first clicked index up to the anchor,
        ' then drop anything past the anchor. Example: anchor 5, indices {2,3} adds 2..5 and
        ' removes 6 and up; selected indices below 2 are kept.
        If indices(0) < Me.Selection.GetAnchor() Then
          Dim firstSelectedIndex As Integer = indices(0)
          Dim anchor As Integer = Me.Selection.GetAnchor()
          For i As Integer = firstSelectedIndex To anchor
            If Not Me.Selection.IsSelected(i) Then
              ' Range fills skip cells IsValidIndex rejects, such as empty grid cells or invalid
              ' rows.
              If Me.IsValidIndex(i) Then
                Me.Selection.Add(i)
              End If
            End If
          Next
          For Each i As Integer In Me.Selection.GetIndices()
            If i > anchor Then
              Me.Selection.Remove(i)
            End If
          Next
        Else
          ' Range runs forward from the anchor to the last clicked index. Example: anchor 5,
          ' indices {8,9} adds 5..9 and removes everything above 9.
          Dim anchor As Integer = Me.Selection.GetAnchor()
          Dim lastSelectedIndex As Integer = indices(indices.Count - 1)
          For i As Integer = anchor To lastSelectedIndex
            If Not Me.Selection.IsSelected(i) Then
              If Me.IsValidIndex(i) Then
                Me.Selection.Add(i)
              End If
            End If
          Next
          For Each i As Integer In Me.Selection.GetIndices()
            If i > lastSelectedIndex Then
              Me.Selection.Remove(i)
            End If
          Next
        End If
        Me.Invalidate()
      Else
        Me.SelectIndices(indices)
      End If
    End Sub

#End Region

#Region "Cells"
    ''' <summary>
    ''' Selects every valid row whose track's ticked-off state equals the argument. The result is
    ''' False only for exactly one match. Zero matches still calls SelectIndices with an empty list
    ''' and returns True.
    ''' </summary>
    Public Overridable Function SelectMatchingRows(ByVal tickedOff As Boolean) As Boolean
      Dim matches As New List(Of Integer)
      For i As Integer = 0 To Me.Items.Length - 1
        Dim row As TrackRow = Me.Items(i)
        If row.IsValid() AndAlso row.Track.IsTickedOff() = tickedOff Then
          matches.Add(i)
        End If
      Next
      If matches.Count = 1 Then
        Me.SelectIndices(matches)
        Return False
      ElseIf matches.Count = Me.Selection.GetCount() Then
        For Each i As Integer In Me.Selection
          If Not matches.Contains(i) Then
            Exit For
          End If
        Next
      End If
      Me.SelectIndices(matches)
      Return True
    End Function

    ''' <summary>
    ''' Applies the action to the current selection.
    ''' </summary>
    Public Function ResolveTracks(ByVal action As QueueAction) As IndexedList(Of MediaFile)
      Return Me.ResolveTracks(action, Me.GetSelectedTracks())
    End Function

    ''' <summary>
    ''' Chooses the files an action works on. A single podcast episode can expand to its whole feed,
    ''' and an empty selection falls back to the visible tracks. Radio sources pass their files
    ''' through unchanged.
    ''' </summary>
    Private Function ResolveTracks(ByVal action As QueueAction, ByVal files As IndexedList(Of MediaFile)) As IndexedList(Of MediaFile)
      If (Me.Context.SourceInfo.Kind = PlaylistKind.Podcast) AndAlso (files.Count = 1) AndAlso (TypeOf files(0) Is PlaylistEntry) Then
        ' Feed expansion happens only under PlayNow, or under ClearListAndPlaySelected when the
        ' entry has no FilePath.
        If (AppSettings.NowPlayingSettings.DefaultPlayAction = PlayAction.PlayNow) OrElse ((AppSettings.NowPlayingSettings.DefaultPlayAction = PlayAction.ClearListAndPlaySelected) AndAlso (DirectCast(files(0), PlaylistEntry).FilePath Is Nothing)) Then
          Dim file As MediaFile = files(0)
          ' The entry's TrackNumber is used as the feed id. If no feed is found, only the clicked
          ' file is filtered and returned.
          Dim feed As PodcastFeed = SubscriptionManager.FindById(DirectCast(file, PlaylistEntry).TrackNumber)
          If feed Is Nothing Then Return NowPlayingQueue.FilterPlayable(files)
          ' The episode list is copied before Reverse, so the feed's own list keeps its order.
          Dim entries As New List(Of PlaylistEntry)(feed.Episodes)
          entries.Reverse()
          Dim startIndex As Integer = -1
          For i As Integer = 0 To entries.Count - 1
            Dim entry As PlaylistEntry = entries(i)
            ' Inaccessible episodes are cloned before being changed, so the feed's entry objects
            ' stay untouched. The clone is marked Opened and its Path is set to the redirect
            ' target.
            If entry.LoadState = LoadState.NotAccessible Then
              entry = DirectCast(entry.Clone(), PlaylistEntry)
              entries(i) = entry
              entry.LoadState = LoadState.Opened
              entry.Path = entry.RedirectLocation
            End If
            ' The entry with the clicked file's InstanceId always becomes the start. Until then,
            ' the first ready-to-load entry is used. Example: entry 1 is ready and entry 3
            ' matches, so startIndex goes 1 then 3. With neither, it stays -1.
            If entry.InstanceId = file.InstanceId Then
              startIndex = i
            ElseIf (startIndex = -1) AndAlso entry.IsReadyToLoad() Then
              startIndex = i
            End If
          Next
          files = NowPlayingQueue.FilterPlayable(New IndexedList(Of MediaFile)(entries, startIndex))
          Return files
        End If
      End If
      If Me.Context.SourceInfo.Kind <> PlaylistKind.Radio Then
        ' PlayNow with nothing selected plays all visible tracks. With one selected track and
        ' PlayNow as the default action, GetTracksAtLeast(2) is used instead. Only the PlayNow
        ' path is passed through FilterPlayable.
        If action = QueueAction.PlayNow Then
          If files.Count = 0 Then
            files = Me.GetVisibleTracks()
          ElseIf (AppSettings.NowPlayingSettings.DefaultPlayAction = PlayAction.PlayNow) AndAlso (files.Count = 1) Then
            files = Me.GetTracksAtLeast(2)
          End If
          files = NowPlayingQueue.FilterPlayable(files)
        ElseIf files.Count = 0 Then
          files = Me.GetVisibleTracks()
        End If
      End If
      Return files
    End Function

    ''' <summary>
    ''' Grid view starts from GetSortedIndices (cell indices); other views use raw selection
    ''' indices. The array is converted in place to the form the insert mode needs.
    ''' </summary>
    Public Function GetSelectedItemIndices(ByVal mode As InsertMode) As Integer()
      Dim indices() As Integer = If(Me.ViewMode = ThumbnailMode.GridAlbumAndTracks, Me.GetSortedIndices(), Me.Selection.GetIndices())
      If mode = InsertMode.Tracks Then
        For i As Integer = 0 To indices.Length - 1
          Dim index As Integer = indices(i)
          If Me.ViewMode = ThumbnailMode.GridAlbumAndTracks Then
            ' Cell to track: GridColumns 4 and cell 9 give row 2, column 1, and then
            ' CellIndex(2,1).
            Dim row As Integer = index \ Me.GridColumns
            Dim column As Integer = index Mod Me.GridColumns
            indices(i) = Me.CellIndex(row, column)
          ElseIf Not Me.Context.Checkable Then
            indices(i) = Me.Items(index).Index
          Else
            If Me.ViewMode = ThumbnailMode.SmallAlbumAndTracks Then
              index = Me.CountVisibleBefore(index)
            End If
            indices(i) = NowPlayingQueue.GetOrderIndex(index)
          End If
        Next
      ElseIf Me.Context.Checkable AndAlso (Me.ViewMode = ThumbnailMode.SmallAlbumAndTracks) Then
        ' In non-Tracks modes, only checkable small album view converts, turning row indices into
        ' positions among valid rows.
        For i As Integer = 0 To indices.Length - 1
          indices(i) = Me.CountVisibleBefore(indices(i))
        Next
      End If
      Return indices
    End Function

    ''' <summary>
    ''' Counts valid rows strictly before the index. Example: valid, invalid, valid, valid with
    ''' index 3 gives 2; index 0 gives 0.
    ''' </summary>
    Private Function CountVisibleBefore(ByVal originalTrackIndex As Integer) As Integer
      Dim n As Integer = 0
      For i As Integer = 0 To originalTrackIndex - 1
        If Me.Items(i).IsValid() Then
          n += 1
        End If
      Next
      Return n
    End Function

    Public Function GetSelectedCount() As Integer
      Return Me.Selection.GetCount()
    End Function

    ''' <summary>
    ''' Selects the first cell of a grid row: row 3 with GridColumns 5 selects cell 15.
    ''' </summary>
    Public Function SelectRowByIndex(ByVal index As Integer) As Boolean
      Return Me.SelectCell(index * Me.GridColumns, Keys.None, True)
    End Function

    ''' <summary>
    ''' Caret movement in grid view; other views use the base behaviour and an empty grid returns 0.
    ''' Each search loop is capped at 512 tries and then leaves the caret where it was.
    ''' </summary>
    Protected Overrides Function FindNextIndex(ByVal step_ As Integer, ByVal largeStep As Boolean) As Integer
      If Me.RowCount = 0 Then
        Return 0
      End If
      If Me.ViewMode <> ThumbnailMode.GridAlbumAndTracks Then
        Return MyBase.FindNextIndex(step_, largeStep)
      End If
      Dim i As Integer, j As Integer
      ' Single-cell step: take caret + step if valid. Otherwise keep stepping over empty or
      ' non-track cells, reversing direction at either end of the grid, so a move past the edge
      ' walks back to the nearest valid cell.
      If (largeStep = False) AndAlso (Math.Abs(step_) = 1) Then
        i = Me.CaretIndex + step_
        If Me.IsValidIndex(i) Then
          Return i
        End If
        Dim count As Integer = 0
        Do While count < 512
          count += 1
          If i < 0 Then
            If step_ < -Me.GridColumns Then
              step_ = 1
              i = 0
            Else
              step_ = -step_
            End If
          ElseIf i >= Me.RowCount * Me.GridColumns Then
            If step_ > Me.GridColumns Then
              step_ = -1
              i = Me.RowCount * Me.GridColumns
            Else
              step_ = -step_
            End If
          End If
          If Me.IsValidIndex(i) Then
            Return i
          End If
          i += step_
        Loop
      Else
        ' Row or page step: a target before the start restarts forward from cell 0. A valid target
        ' is returned at once. An invalid one is steered column-wise as below.
        j = Me.CaretIndex + step_
        Dim count As Integer = 0
        Do While count < 512
          count += 1
          If j < 0 Then
            step_ = 1
            j = 0
          ElseIf Me.IsValidIndex(j) Then
            Return j
          ElseIf step_ >= 0 Then
            ' Moving forward in a column that is not the last: climb to the top of the valid run
            ' in this column, then move one column right.
            If j Mod Me.GridColumns < Me.ColumnCount - 1 Then
              Do While Me.IsValidIndex(j - Me.GridColumns)
                j -= Me.GridColumns
              Loop
              j += 1
            Else
              ' In the last column: go to the row start, skip down past valid rows, then past
              ' invalid rows. Running off the bottom switches to backward search.
              j = (j \ Me.GridColumns) * Me.GridColumns
              Do While Me.IsValidIndex(j)
                j += Me.GridColumns
              Loop
              If j \ Me.GridColumns >= Me.RowCount Then
                step_ = -1
                Continue Do
              End If
              Do While (j \ Me.GridColumns < Me.RowCount) AndAlso Not Me.IsValidIndex(j)
                j += Me.GridColumns
              Loop
            End If
          Else
            Dim column As Integer = j Mod Me.GridColumns
            ' Moving backward into column 0: go up to a valid cell, up to the top of that run,
            ' right to the last valid cell, then down to the bottom of that column.
            If column = 0 Then
              Do While (j >= 0) AndAlso Not Me.IsValidIndex(j)
                j -= Me.GridColumns
              Loop
              Do While Me.IsValidIndex(j - Me.GridColumns)
                j -= Me.GridColumns
              Loop
              Do While Me.IsValidIndex(j + 1)
                j += 1
              Loop
              Do While Me.IsValidIndex(j + Me.GridColumns)
                j += Me.GridColumns
              Loop
            Else
              ' Moving backward elsewhere: find the lowest valid row in the block and aim at the
              ' previous column in that row.
              Dim rowStart As Integer = (j \ Me.GridColumns) * Me.GridColumns
              Do While Me.IsValidIndex(rowStart + Me.GridColumns)
                rowStart += Me.GridColumns
              Loop
              j = rowStart + column - 1
            End If
          End If
        Loop
      End If
      Return Me.CaretIndex
    End Function

    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
      MyBase.OnKeyDown(e)
      ' Delete is consumed whenever the grid can select, even if nothing is removed. Nothing
      ' happens while busy, with an empty selection, or when the grouping is a playlist marked
      ' read-only.
      If e.KeyCode = Keys.Delete And Me.CanSelect() Then
        e.SuppressKeyPress = True
        e.Handled = True
        Dim playlist As PlaylistFile = TryCast(Me.Owner.ViewState.Grouping, PlaylistFile)
        If (Me.Selection.GetCount() > 0) AndAlso (AppEnvironment.IsBusy = False) Then
          If (playlist Is Nothing) OrElse (playlist.IsMarkedReadOnly() = False) Then
            ' Shift or a ComputerFiles source maps to Computer. Otherwise Alt maps to LibraryOnly
            ' and no modifier to None, so Shift wins over Alt.
            Me.ExecuteTrackAction(Me.GetSelectedTracks(), If(e.Shift OrElse Me.Context.SourceInfo.Kind = PlaylistKind.ComputerFiles, PlaybackState2.Computer, If(e.Alt, PlaybackState2.LibraryOnly, PlaybackState2.None)))
          End If
        End If
      End If
    End Sub

    ''' <summary>
    ''' Overridable hook; by default the owner receives the files and the chosen state.
    ''' </summary>
    Protected Overridable Sub ExecuteTrackAction(ByVal files As List(Of MediaFile), ByVal state As PlaybackState2)
      Me.Owner.NotifyTracksChanged(files, state)
    End Sub

    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
      MyBase.OnKeyPress(e)
      If Char.IsControl(e.KeyChar) = False Then
        ' Ticks are 100 ns, so dividing by 10000 gives milliseconds. A pause over 1.5 s starts a
        ' new search string, otherwise the key is appended: "b" then "e" 400 ms later searches
        ' "be". Control characters leave the text alone but still update the timestamp.
        If ((DateTime.UtcNow.Ticks - Me.LastKeyPressTicks) \ 10000) > 1500 Then
          Me.StatusText = CStr(e.KeyChar)
        Else
          Me.StatusText &= CStr(e.KeyChar)
        End If
        Me.FindMatchingItem(Me.StatusText, ActionKind.TextStartsWith, MusicBee.DataType.String)
      End If
      e.Handled = True
      Me.LastKeyPressTicks = DateTime.UtcNow.Ticks
    End Sub

    ''' <summary>
    ''' Type-to-find. Returns True after selecting and scrolling to the first matching row, and
    ''' False for no data, empty text or no match.
    ''' </summary>
    Public Function FindMatchingItem(ByVal value As String, ByVal valueType As ActionKind, ByVal sqlQueryType As MusicBee.DataType) As Boolean
      If (Me.HasData = False) OrElse (value.Length = 0) Then
        Return False
      End If
      Dim s As String = value
      ' With TextStartsWith, "#" is compared as a space in the ordered tests. The all-tags and
      ' prefix tests still use the original value.
      If (valueType = ActionKind.TextStartsWith) AndAlso (value = "#") Then
        s = " "
      End If
      ' If the typed text starts with a non-letter/digit, an occurrence anywhere counts. Otherwise
      ' it must start a word.
      Dim tempIsPunctuation As Boolean = Char.IsLetterOrDigit(value.Chars(0)) = False
      ' One-time setup: _groupTag is the first sort tag, and _columnCount holds the sort sign, -1
      ' when descending and 1 otherwise. It multiplies every ordered comparison below.
      If Me._initialized Then
        Me._groupTag = MusicBee.Media.TagCode.None
        Me._columnCount = 1
        Dim sortPath As List(Of SortColumn)
        If Me.Context.Padding = 0 Then
          sortPath = Me.Owner.GetDisplayedTags()
        Else
          sortPath = SortCriteria.BuildSortCriteria(Me.Context.Padding, True)
        End If
        ' Details view with no sort path falls back to the secondary tag, ascending.
        If (sortPath.Count = 0) AndAlso (Me.Context.SecondaryTag <> MusicBee.Media.TagCode.None) AndAlso (Me.ViewMode = ThumbnailMode.Details) Then
          sortPath.Add(New SortColumn(Me.Context.SecondaryTag, SortOrder.Ascending))
        End If
        If sortPath.Count > 0 Then
          Me._groupTag = sortPath(0).SortField
          Me._columnCount = If(sortPath(0).SortDirection = SortOrder.Descending, -1, 1)
          ' Artwork sorting is searched by AlbumArtist text.
          If Me._groupTag = MusicBee.Media.TagCode.Artwork Then
            Me._groupTag = MusicBee.Media.TagCode.AlbumArtist
          End If
        ElseIf Me.Context.Style = ThumbnailMode.LargeAlbumAndTracks Then
          Me._groupTag = Me.GetSortTag()
        End If
        ' _sortTags lists the tags scanned in all-tags mode. Thumbnail view uses searchable column
        ' tags plus Album and the secondary tag when ShowGrid is set. List views use searchable
        ' columns from last down to 1, skipping column 0. Grid view uses a fixed five.
        If Me.ViewMode = ThumbnailMode.Thumbnail Then
          Dim thumbnailTagCodes As New List(Of MusicBee.Media.TagCode)
          For i As Integer = 0 To Me.Context.ColumnTags.Length - 1
            Dim tc As MusicBee.Media.TagCode = Me.Context.ColumnTags(i)
            If TagCache.IsSearchable(tc) Then
              thumbnailTagCodes.Add(tc)
            End If
          Next
          If Me.Context.ShowGrid Then
            thumbnailTagCodes.Add(MusicBee.Media.TagCode.Album)
            If (Me.Context.SecondaryTag <> MusicBee.Media.TagCode.None) AndAlso (thumbnailTagCodes.Contains(Me.Context.SecondaryTag) = False) Then
              thumbnailTagCodes.Add(Me.Context.SecondaryTag)
            End If
          End If
          Me._sortTags = thumbnailTagCodes.ToArray
        ElseIf Me.ViewMode <> ThumbnailMode.GridAlbumAndTracks Then
          Dim supportedTagCodes As New List(Of MusicBee.Media.TagCode)
          For k As Integer = Me.Context.Columns.Length - 1 To 1 Step -1
            Dim code As MusicBee.Media.TagCode = Me.Context.Columns(k).Tag
            If TagCache.IsSearchable(code) Then
              supportedTagCodes.Add(code)
            End If
          Next
          Me._sortTags = supportedTagCodes.ToArray
        Else
          Me._sortTags = New MusicBee.Media.TagCode() {MusicBee.Media.TagCode.AlbumArtist, MusicBee.Media.TagCode.Album, MusicBee.Media.TagCode.Year, MusicBee.Media.TagCode.Artist, MusicBee.Media.TagCode.Title}
        End If
        Me._initialized = False
      End If
      Dim requireSupportedTagCode As Boolean = False
      Dim searchAllTags As Boolean
      ' Thumbnail view, non-prefix actions, and None or Rank grouping scan every tag for a
      ' substring. Otherwise rows are compared in order against the group tag.
      If (Me.ViewMode = ThumbnailMode.Thumbnail) OrElse (valueType <> ActionKind.TextStartsWith) Then
        searchAllTags = True
      Else
        Select Case Me._groupTag
          Case MusicBee.Media.TagCode.None, MusicBee.Media.TagCode.Rank
            searchAllTags = True
          Case Else
            searchAllTags = False
            requireSupportedTagCode = Global.TrackComparer.UsesSortableValue(Me._groupTag)
            If (Me._columnCount = -1) Then
              ' In descending order, U+FFFF is appended to the probe, and the sign of -1 turns the
              ' test into value <= probe.
              s &= ChrW(&HFFFF)
            End If
        End Select
      End If
      Me.SelectionStartLast = -1
      Me.SelectionEndLast = -1
      Dim start As Integer
      ' ActionKind values up to TextStartsWith, or no selection, search from row 0. TextContinue
      ' starts after the selected row. Other kinds start at the selected row itself.
      If (valueType <= ActionKind.TextStartsWith) OrElse (Me.GetSelectedIndex() = -1) Then
        start = -1
      ElseIf valueType = ActionKind.TextContinue Then
        start = Me.GetSelectedIndex()
      Else
        start = Me.GetSelectedIndex() - 1
      End If
      Dim count As Integer
      ' count caps the loop at one pass over all rows; start wraps to 0 at the end.
      If Me.ViewMode = ThumbnailMode.GridAlbumAndTracks Then
        count = Me.Rows.Length
      Else
        count = Me.Items.Length
      End If
      Dim found As Boolean
      Dim file As MediaFile
      Dim i2 As Integer, j2 As Integer, k2 As Integer
      Do
        count -= 1
        If count < 0 Then
          GoTo notFound
        End If
        start += 1
        ' In grid view only Track rows are tested, or ArtistTile rows when groupBoxAtLeft is set,
        ' using the first cell of the row below.
        If Me.ViewMode = ThumbnailMode.GridAlbumAndTracks Then
          If start >= Me.Rows.Length Then
            start = 0
          End If
          Dim kind As RowKind = Me.Rows(start).Kind
          If Not Me.groupBoxAtLeft Then
            If kind <> RowKind.Track Then
              Continue Do
            End If
            file = Me.Tracks(Me.CellIndex(start, 0))
          Else
            If kind <> RowKind.ArtistTile Then
              Continue Do
            End If
            file = Me.Tracks(Me.CellIndex(start + 1, 0))
          End If
        Else
          If start >= Me.Items.Length Then
            start = 0
          End If
          If Not Me.Items(start).IsValid() Then
            Continue Do
          End If
          file = Me.Items(start).Track
        End If
        found = False
        ' Substring test per tag, ordinal and case-insensitive. Example: "love" matches "Lovely"
        ' at 0. In "Glove" it sits after a letter and is rejected, unless the typed text began
        ' with punctuation. Empty tag values never match.
        If searchAllTags Then
          For j2 = 0 To Me._sortTags.Length - 1
            Dim s1 As String = file.GetTagValue(Me._sortTags(j2))
            k2 = 0
            Do
              i2 = s1.IndexOf(value, k2, StringComparison.OrdinalIgnoreCase)
              If i2 < 0 Then
                found = False
                Exit Do
              ElseIf i2 = 0 Then
                found = True
                Exit Do
              Else
                found = tempIsPunctuation OrElse (Char.IsLetterOrDigit(s1.Chars(i2 - 1)) = False)
                If found Then
                  Exit Do
                End If
              End If
              k2 = i2 + 1
            Loop While k2 < s1.Length
            If found Then
              Exit For
            End If
          Next
        ElseIf sqlQueryType = MusicBee.DataType.Date Then
          Select Case Me._groupTag
            Case MusicBee.Media.TagCode.YearOnly, MusicBee.Media.TagCode.Year, MusicBee.Media.TagCode.Decade
              found = (String.Compare(file.GetTagValue(MusicBee.Media.TagCode.YearOnly), s, StringComparison.CurrentCultureIgnoreCase) * Me._columnCount >= 0)
            Case Else
              Dim s4 As String = file.GetTagValue(Me._groupTag)
              If s4.Length = 4 Then
                Dim y As UInt16
                If UInt16.TryParse(s4, y) Then
                  found = String.Compare(s4, s, StringComparison.CurrentCultureIgnoreCase) * Me._columnCount >= 0
                End If
              Else
                Dim parsedDate As DateTime
                If DateTime.TryParse(s4, parsedDate) AndAlso (parsedDate.Year > 999) AndAlso (parsedDate.Year < 2100) Then
                  Dim yyyy As Integer = parsedDate.Year
                  s4 = yyyy.ToString()
                  found = String.Compare(s4, s, StringComparison.CurrentCultureIgnoreCase) * Me._columnCount >= 0
                End If
              End If
          End Select
        Else
          ' Ordered search matches the first row whose value sorts at or after the probe.
          ' Ascending, typing "be" skips "Abba" and stops on "Beatles". Empty values never match,
          ' and titles use CompareTitles.
          Dim s2 As String = If(requireSupportedTagCode, file.GetSortableValue(Me._groupTag), file.GetTagValue(Me._groupTag))
          If (s2.Length = 0) Then
            found = False
          ElseIf valueType <> ActionKind.TextStartsWith Then
            found = s2.StartsWith(value, StringComparison.CurrentCultureIgnoreCase)
          ElseIf Me._groupTag = MusicBee.Media.TagCode.Title Then
            found = FileServices.CompareTitles(s2, s) * Me._columnCount >= 0
          Else
            found = (String.Compare(s2, s, StringComparison.CurrentCultureIgnoreCase) * Me._columnCount >= 0)
          End If
        End If
        If found Then
          Exit Do
        End If
      Loop
      If Me.ViewMode = ThumbnailMode.GridAlbumAndTracks Then
        ' Selects column 0 of the track row that was tested: the matched row itself, or the row
        ' after a matched ArtistTile row. Scrolling starts 2 + pageHistoryIndex
        ' rows above the match.
        Dim row As Integer = If(Me.groupBoxAtLeft, start + 1, start)
        Dim column As Integer = 0
        Me.SetSelection(row * Me.GridColumns + column)
        Me.ScrollToEnsureVisible(start - (2 + Me.pageHistoryIndex), Integer.MaxValue)
      Else
        ' Outside grid view the match is selected, and scrolling happens only if the row is off
        ' screen. LargeAlbumAndTracks keeps two rows above it.
        Me.SetSelection(start)
        If Not Me.IsRowVisible(start) Then
          Me.ScrollToEnsureVisible(If(Me.ViewMode <> ThumbnailMode.LargeAlbumAndTracks, start, start - 2), Integer.MaxValue)
        End If
      End If
      Return True
notFound:
      ' No match in a prefix search scrolls to the last item, where text beyond every value would
      ' sort, and leaves the selection unchanged.
      If valueType <= ActionKind.TextStartsWith Then
        start = Me.Items.Length - 1
        Me.ScrollToEnsureVisible(start, Integer.MaxValue)
      End If
      Return False
    End Function

    ''' <summary>
    ''' Grid view: the index splits into row and column, which must lie inside Rows and CellIndex,
    ''' be a Track row and not hold -1. GridColumns 4 and index 10 check row 2, column 2. Other
    ''' views need an in-range, valid row.
    ''' </summary>
    Public Overrides Function IsValidIndex(ByVal index As Integer) As Boolean
      If Me.HasData = False Then
        Return False
      ElseIf Me.ViewMode = ThumbnailMode.GridAlbumAndTracks Then
        If index >= 0 Then
          Dim i As Integer = index \ Me.GridColumns
          Dim j As Integer = index Mod Me.GridColumns
          If (i < Me.Rows.Length AndAlso i <= Me.CellIndex.GetUpperBound(0)) AndAlso (j <= Me.CellIndex.GetUpperBound(1)) Then
            Return (Me.Rows(i).Kind = RowKind.Track) AndAlso Not (Me.CellIndex(i, j) = -1)
          End If
        End If
        Return False
      Else
        Return (index >= 0) AndAlso (index < Me.Items.Length) AndAlso Me.Items(index).IsValid()
      End If
    End Function

    ''' <summary>
    ''' Maps selected rows to track indices, repaints each row, and removes them all in one call.
    ''' </summary>
    Public Sub RemoveSelectedTracks()
      Dim tempA As New List(Of Integer)
      For Each i As Integer In Me.Selection
        tempA.Add(Me.Items(i).Index)
        Me.Invalidate(Me.GetRowBounds(i))
      Next
      NowPlayingQueue.RemoveFromOrder(tempA)
    End Sub

    ''' <summary>
    ''' The first selected row decides the direction. If it has no selection order (-1), every
    ''' unordered row is collected for RemoveIndices. Otherwise every ordered row is collected for
    ''' RemoveOrdered. An empty selection calls RemoveOrdered with an empty list.
    ''' </summary>
    Public Sub ToggleAllSelected()
      Dim tempA As New List(Of Integer)
      Dim index As Integer
      Dim first As Boolean = True, allTrackFilesSelected As Boolean
      For Each i As Integer In Me.Selection
        index = Me.Items(i).Index
        If first Then
          first = False
          allTrackFilesSelected = NowPlayingQueue.GetSelectionOrder(index) = -1
          tempA.Add(index)
          Me.Invalidate(Me.GetRowBounds(i))
          Continue For
        ElseIf allTrackFilesSelected Then
          If NowPlayingQueue.GetSelectionOrder(index) = -1 Then
            tempA.Add(index)
            Me.Invalidate(Me.GetRowBounds(i))
          End If
        ElseIf NowPlayingQueue.GetSelectionOrder(index) <> -1 Then
          tempA.Add(index)
          Me.Invalidate(Me.GetRowBounds(i))
        End If
      Next
      If allTrackFilesSelected Then
        NowPlayingQueue.RemoveIndices(tempA)
      Else
        NowPlayingQueue.RemoveOrdered(tempA)
      End If
    End Sub

    Public Function FindIndexById(ByVal trackIndex As Integer) As Integer
      ' Now Playing shown flat, ungrouped and sorted by rank displays tracks in their own order,
      ' so the id is already the display index.
      If (Me.Context.SourceInfo.Kind = PlaylistKind.NowPlaying) AndAlso Not Me.Context.IsAlbumAndTracksLayout() AndAlso (Me.HasGroups = False) AndAlso Me.IsSortedByRank() Then
        Return trackIndex
      ElseIf Me.HasData = False Then
        Return -1
      Else
        If Me.ViewMode = ThumbnailMode.GridAlbumAndTracks Then
          ' Grid view scans CellIndex and returns the flat cell index row * GridColumns + column;
          ' -1 if the id is absent.
          Dim cells(,) As Integer = Me.CellIndex
          For i As Integer = 0 To cells.GetUpperBound(0)
            For j As Integer = 0 To Me.ColumnCount - 1
              If cells(i, j) = trackIndex Then
                Return i * Me.GridColumns + j
              End If
            Next
          Next
        Else
          Dim trackRows() As TrackRow = Me.Items
          For i As Integer = 0 To trackRows.Length - 1
            If trackRows(i).Index = trackIndex Then
              Return i
            End If
          Next
        End If
        Return -1
      End If
    End Function

    ''' <summary>
    ''' Grid view reads the track index straight from CellIndex. Other views count valid rows up to
    ''' and including the given row, minus one: valid, invalid, valid with index 2 gives 1.
    ''' </summary>
    Public Function GetVisibleIndex(ByVal cellsIndex As Integer) As Integer
      If Me.HasData = False Then
        Return -1
      Else
        If Me.ViewMode = ThumbnailMode.GridAlbumAndTracks Then
          Dim row As Integer = cellsIndex \ Me.GridColumns
          Dim column As Integer = cellsIndex Mod Me.GridColumns
          Return Me.CellIndex(row, column)
        Else
          Dim trackIndex As Integer = -1
          Dim trackRows() As TrackRow = Me.Items
          For i As Integer = 0 To cellsIndex
            If trackRows(i).IsValid() Then
              trackIndex += 1
            End If
          Next
          Return trackIndex
        End If
      End If
    End Function

    ''' <summary>
    ''' Finds a list row with the same path and the same numeric FileTempId tag. Grid view and a
    ''' non-numeric id give -1.
    ''' </summary>
    Private Function FindIndexByTempId(ByVal track As MediaFile) As Integer
      Dim trackFileID As Integer
      If Me.ViewMode = ThumbnailMode.GridAlbumAndTracks Then
        Return -1
      ElseIf Integer.TryParse(track.GetTagValue(MusicBee.Media.TagCode.FileTempId), trackFileID) = False Then
        Return -1
      Else
        For i As Integer = 0 To Me.Items.Length - 1
          Dim temp As Integer
          If (Me.Items(i).Track.Path = track.Path) AndAlso Integer.TryParse(Me.Items(i).Track.GetTagValue(MusicBee.Media.TagCode.FileTempId), temp) AndAlso (temp = trackFileID) Then
            Return i
          End If
        Next
      End If
      Return -1
    End Function

    ''' <summary>
    ''' Matches on InstanceId, and also on track number when the file is cue-backed, since several
    ''' tracks share one instance there. Grid view returns a cell index, list views a row index, and
    ''' the album-group fallback a group position.
    ''' </summary>
    Private Function FindMatchingIndex(ByVal track As MediaFile) As Integer
      Dim instanceId As Integer = track.InstanceId
      Dim trackNumber As Integer = If(track.IsCueBacked(), track.GetTrackNumber(), -1)
      Dim i As Integer
      Dim j As Integer
      If Me.HasData = False Then
        Return -1
      ElseIf Me.ViewMode = ThumbnailMode.GridAlbumAndTracks Then
        If Me.Rows IsNot Nothing Then
          For i = 0 To Me.Rows.Length - 1
            If Me.Rows(i).Kind = RowKind.Track Then
              For j = 0 To Me.ColumnCount - 1
                If Me.CellIndex(i, j) <> -1 Then
                  With Me.Tracks(Me.CellIndex(i, j))
                    If (.InstanceId = instanceId) AndAlso ((trackNumber = -1) OrElse (.GetTrackNumber() = trackNumber)) Then
                      Return i * Me.GridColumns + j
                    End If
                  End With
                End If
              Next
            End If
          Next
        End If
      Else
        For i = 0 To Me.Items.Length - 1
          With Me.Items(i).Track
            If Me.Items(i).IsValid() AndAlso (.InstanceId = instanceId) AndAlso ((trackNumber = -1) OrElse (.GetTrackNumber() = trackNumber)) Then
              Return i
            End If
          End With
        Next
        If Me.Context.PrimaryTag <> MusicBee.Media.TagCode.None Then
          For i = 0 To Me.albumsByArtworkSmallPanes.Count - 1
            Dim group As AlbumGroup = Me.albumsByArtworkSmallPanes(i)
            If group.HasMultipleUngrouped() Then
              For Each file As MediaFile In group.Tracks
                If (file.InstanceId = instanceId) AndAlso ((trackNumber = -1) OrElse (file.GetTrackNumber() = trackNumber)) Then
                  Return i
                End If
              Next
            End If
          Next
        End If
      End If
      Return -1
    End Function
#End Region
#Region "Context Menu"
    ''' <summary>
    ''' The context menu is taken from the owner each time this runs.
    ''' </summary>
    Protected Overridable Sub RefreshRenderer()
      Me.ContextMenu = Me.Owner.GetContextMenu()
    End Sub
#End Region
#Region "Tooltips"
    ''' <summary>
    ''' Grid view refines the base hit test. Rows past the end give itemRow -1. A valid cell under
    ''' the point sets itemColumn. Otherwise the first cell whose right edge is past the point, or
    ''' the last column, sets nearestColumn.
    ''' </summary>
    Protected Overrides Function GetHitTestInfo(ByVal location As Point) As GridRowInfo
      Dim h As GridRowInfo = MyBase.GetHitTestInfo(location)
      If Me.ViewMode = ThumbnailMode.GridAlbumAndTracks Then
        h.itemColumn = -1
        If (Me.Rows Is Nothing) OrElse (h.itemRow >= Me.Rows.Length) Then
          h.itemRow = -1
        ElseIf (h.itemRow <> -1) Then
          For c As Integer = 0 To Me.ColumnCount - 1
            Dim index As Integer = h.itemRow * Me.GridColumns + c
            Dim p1 As Rectangle = Me.GetCellRectangle(index)
            If p1.Contains(location) AndAlso Me.IsValidIndex(index) Then
              h.itemColumn = c
              Exit For
            ElseIf (location.X < p1.Right) OrElse (c = Me.ColumnCount - 1) Then
              h.nearestColumn = c
              Exit For
            End If
          Next
        End If
      End If
      Return h
    End Function
#End Region
#Region "Drag"
    ''' <summary>
    ''' Builds drag data for the selection, or leaves data unset when nothing is selected.
    ''' </summary>
    Protected Overrides Sub CreateDragData(ByVal x As Integer, ByVal y As Integer, ByRef data As Object, ByRef effects As System.Windows.Forms.DragDropEffects)
      effects = DragDropEffects.Copy Or DragDropEffects.Move Or DragDropEffects.Link
      Dim urls As List(Of String)
      Dim paths() As String
      Dim files As List(Of MediaFile) = Me.GetSelectedTracks()
      If files.Count > 0 Then
        urls = Nothing
        ' Podcast episodes with web paths are dragged as their feed URLs, one per episode. Once
        ' any are found, only those URLs are dragged. Each selected file is cast to PlaylistEntry
        ' here.
        If Me.Context.SourceInfo.Kind = PlaylistKind.Podcast Then
          For Each entry As PlaylistEntry In files
            If entry.Path.IsWebUrl() Then
              Dim feed As PodcastFeed = SubscriptionManager.FindById(entry.TrackNumber)
              If feed IsNot Nothing Then
                If urls Is Nothing Then
                  urls = New List(Of String)
                End If
                urls.Add(CStr(feed.FeedUrl))
              End If
            End If
          Next
        End If
        If urls IsNot Nothing Then
          paths = urls.ToArray()
        Else
          paths = DragDropUtil.GetFilePaths(files)
        End If
        ' The shell drop object is used when supported and there are fewer than 1000 paths;
        ' otherwise a plain FileDrop DataObject is used.
        If FileServices.FileDropDataObject.IsSupported AndAlso (paths.Length < 1000) Then
          data = New FileServices.FileDropDataObject(paths)
          Return
        End If
        data = New DataObject(DataFormats.FileDrop, paths)
      End If
    End Sub

    ''' <summary>
    ''' Clicks are ignored while the owner is refreshing, so no selection or drag starts
    ''' mid-rebuild.
    ''' </summary>
    Protected Overrides Sub HandleMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
      If Not Me.Owner._isRefreshing Then
        MyBase.HandleMouseDown(e)
      End If
    End Sub

    ''' <summary>
    ''' ViewSource marks where the drag came from for the duration of the drag and is cleared once
    ''' it returns.
    ''' </summary>
    Protected Overrides Sub StartDrag(ByVal data As Object, ByVal effects As System.Windows.Forms.DragDropEffects)
      Program.ViewSource = Me.Owner.GetSourceType()
      If Not (TypeOf data Is FileServices.FileDropDataObject) Then
        Me.DoDragDrop(data, effects)
      Else
        FileServices.DragDropHelper.DoDragDrop(Me, DirectCast(data, FileServices.FileDropDataObject), effects)
      End If
      Program.ViewSource = Nothing
    End Sub

    Protected Overrides Sub OnGiveFeedback(ByVal e As System.Windows.Forms.GiveFeedbackEventArgs)
      MyBase.OnGiveFeedback(e)
      ' Cursor feedback is handed to the shared drag helper.
      DragDropUtil.HandleGiveFeedback(Me, e)
    End Sub

    Protected Overrides Sub OnDragEnter(ByVal e As System.Windows.Forms.DragEventArgs)
      MyBase.OnDragEnter(e)
      ' Starts auto-scroll for drags entering the grid.
      FileServices.DragDropHelper.BeginAutoScroll(Me, e.Data, New Point(e.X, e.Y), e.Effect)
    End Sub

    Protected Overrides Sub OnDragOver(ByVal e As System.Windows.Forms.DragEventArgs)
      MyBase.OnDragOver(e)
      ' Drag-over position and effect are passed to the shared helper.
      DragDropUtil.HandleDragOver(e.Data, New Point(e.X, e.Y), e.Effect)
    End Sub
#End Region
  End Class
End Class
