' Handles in-place cell editing, column management and header and shortcut-menu behaviour for a
' track grid whose rules change with `_layoutMode`. An edit passes through `OnQueryDropDown`
' (whether a drop-down is offered), then `ValidateEdit` (veto or prepare the editor), then
' `CommitEdit` (write the value to every selected file and queue tag writes). The visible column
' set lives in `ViewState.Columns`. `InsertColumn`, `DeleteColumn` and `MoveColumn` edit that
' array in place and keep `SortColumns` indices pointing at the same fields, then call
' `OnColumnsChanged`, which applies the state and raises `ColumnsChanged`. The field picker is
' seeded by `CurrentTags` and calls back into `ToggleColumn`, `HideColumn` and `MoveColumn`, and
' each of these returns the refreshed tag list. In `GridAlbumAndTracks` layout the array is
' bypassed: visibility is held in theme flags and every cell maps to Title.
Imports System.Threading
Imports MusicBee.Media

Partial Friend Class TrackListView
    Inherits GridControlBase
    Implements IGridSource

#Region "Variables"

    Public Event ColumnsChanged As EventHandler
    Public Event ColumnsSaving As ColumnChangedHandler
    Public Event ItemContextRequested As ActionEventHandler
    Public Event MenuBuilderFunc As ArtworkChangedHandler
    Public Event MenuCreated As ItemActionHandler
    Public Event MenuChecked As ItemHandler

    ''' <summary>
    ''' Chooses which layout-specific branch runs in nearly every method below. `Thumbnail` and
    ''' `GridAlbumAndTracks` make `FindColumnIndex` report every tag as absent, and they give
    ''' `TagAt` fixed answers.
    ''' </summary>
    Private _layoutMode As ThumbnailMode

#End Region

#Region "In-place editing"

    ''' <summary>
    ''' Decides whether the edited field offers a drop-down list
    ''' </summary>
    Protected Overrides Sub OnQueryDropDown(e As FileScanEventArgs)
        ' Setting `e.Handled` to True here means the field gets a drop-down. Mood and Occasion
        ' always get one, custom tags get one only when their data type is Enum, and every other
        ' tag is edited as plain text.
        Dim tag As TagCode = TagAt(e.ColumnIndex)
        Select Case tag
            Case TagCode.Mood, TagCode.Occasion
                e.Handled = True
            Case Else
                If TagReader.MediaCatalog.CustomTags.IsCustomTag(tag) Then
                    e.Handled = TagCache.GetDataType(tag) = DataType.[Enum]
                Else
                    e.Handled = False
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Checks whether the cell can be edited and prepares the editing control
    ''' </summary>
    Protected Overrides Sub ValidateEdit(e As SelectionEventArgs)
        Dim tag As TagCode
        Dim textBox As TextBoxControl
        ' The selection is read before any check because an empty selection vetoes the edit, and
        ' `files(0)` is used further down for Genre.
        Dim files As List(Of MediaFile) = ColumnHost.GetSelectedTracks()
        tag = TagAt(e._targetIndex)

        ' Setting `e._isHandled` to True cancels the edit. Any one of a read-only environment, no
        ' selected tracks or a row index the host rejects is enough.
        If AppEnvironment.IsReadOnly OrElse files.Count = 0 OrElse Not ColumnHost.IsValidIndex(e._rowIndex) Then
            e._isHandled = True
            Return
        End If

        ' Bookmark rows return here and skip every later check, including the disable-editing
        ' setting and `AllowedTags`. `CommitEdit` stores their values through `BookmarkStore`
        ' rather than as tag writes.
        If ViewState.SourceInfo.Kind = PlaylistKind.Bookmarks Then
            Select Case tag
                Case TagCode.Comment, TagCode.PlaybackStartTime, TagCode.PlaybackEndTime
                    ' comment and start and end times can be updated directly in bookmarks
                    e._isHandled = False
                Case Else
                    e._isHandled = True
            End Select
            Return
        End If

        ' Outside bookmarks, the edit is refused while in-place editing is switched off, a status
        ' operation is busy, the tag is not in `AllowedTags`, or an edit session window is open.
        If Settings.DisableInPlaceEditing OrElse StatusReporter.IsBusy() OrElse Not AllowedTags.Contains(tag) OrElse Program.WindowManager.IsEditSessionOpen() Then
            e._isHandled = True
            Return
        End If

        ' In the grid album layout `TagAt` maps every column to Title, so editing is only allowed
        ' when the theme's primary field really is Title.
        If _layoutMode = ThumbnailMode.GridAlbumAndTracks AndAlso ViewState.Theme.PrimaryField <> TagCode.Title Then
            e._isHandled = True
            Return
        End If

        If TypeOf e._sourceControl Is ComboBoxControl Then
            Dim combo As ComboBoxControl = DirectCast(e._sourceControl, ComboBoxControl)
            Dim values As String()

            ' need to store original text as it is later changed to something else
            Dim txt As String = combo.Text

            ' Autocomplete is suspended while the list is cleared and refilled, so it does not
            ' react to the intermediate contents.
            combo.SuspendAutoComplete()
            combo.ClearList()
            ' Mood and Occasion take their fixed vocabulary, which matches the drop-down granted
            ' to them in `OnQueryDropDown`. Every other tag uses the values collected for
            ' autocomplete.
            If tag = TagCode.Mood OrElse tag = TagCode.Occasion Then
                values = TagVocabulary.GetTagValues()(tag)
            Else
                values = AppState.GetAutoCompleteValues(tag)
            End If
            combo.SetList(values)
            combo.ResumeAutoComplete()

            ' reinstantiate original text
            combo.Text = txt
            Return
        End If

        ' Any editor that is not a combo box is assumed to be a `TextBoxControl`; `DirectCast`
        ' throws for any other control type.
        textBox = DirectCast(e._sourceControl, TextBoxControl)
        ' Genre text is replaced with all genres of the first selected file, joined by semicolons,
        ' so multi-genre values are edited as one string. `CommitEdit` splits them again.
        If tag = TagCode.Genre Then
            ' set text to the genres of the first selected file
            textBox.Text = TextUtilities.JoinSemicolon(files(0).GetValues(TagCode.Genre))
        End If

        ' add autocomplete
        textBox.AutoCompleteValues = AppState.GetAutoCompleteValues(tag)
        textBox.AutoCompleteEnabled = True
        textBox.AutoCompleteStyle = AutoCompleteMode.Suggest
        ' Leading articles are ignored when matching suggestions only for Artist, AlbumArtist and
        ' Album.
        textBox.IgnoreArticles = tag = TagCode.Artist OrElse tag = TagCode.AlbumArtist OrElse tag = TagCode.Album
    End Sub

    ''' <summary>
    ''' Writes the edited value to the selected files
    ''' </summary>
    Protected Overrides Sub CommitEdit(e As SelectionEventArgs)
        Dim file As MediaFile
        Dim tag As TagCode
        Dim files As List(Of MediaFile)
        Dim values As String()
        Dim changes As List(Of TagChangeRecord)
        Dim selection As TrackSelection
        Dim record As TagChangeRecord
        Dim time As PlaybackTime
        Try
            files = ColumnHost.GetSelectedTracks()
            ' The value is committed only when the edit was not cancelled, the `_isChecked` flag
            ' is set and something is selected. The new text always comes from `e._secondaryText`.
            If Not e._isHandled AndAlso e._isChecked AndAlso files.Count > 0 Then
                tag = TagAt(e._targetIndex)
                ' One `TrackSelection` is shared by every change record in this commit, so all
                ' records belong to the same "Edit" selection.
                selection = New TrackSelection("Edit")
                changes = New List(Of TagChangeRecord)
                For Each file In files
                    ' Bookmark files are saved straight to `BookmarkStore` and add no
                    ' `TagChangeRecord`, so `changes` stays empty for them.
                    If ViewState.SourceInfo.Kind = PlaylistKind.Bookmarks Then
                        If tag <> TagCode.Comment Then
                            If tag = TagCode.PlaybackStartTime OrElse tag = TagCode.PlaybackEndTime Then
                                ' Empty text clears the start or end time. Text that
                                ' `PlaybackTime.TryParse` accepts is stored as its millisecond
                                ' count in string form. Text it rejects leaves the old value
                                ' untouched.
                                If e._secondaryText.Length = 0 Then
                                    file.SetTagValue(tag, "")
                                ElseIf PlaybackTime.TryParse(e._secondaryText, time) Then
                                    file.SetTagValue(tag, time._milliseconds.ToString())
                                End If
                            End If
                        Else
                            file.SetTagValue(TagCode.Comment, e._secondaryText)
                        End If
                        ' Runs for each bookmark file. `ValidateEdit` lets only Comment and the
                        ' two playback times reach this point for bookmarks.
                        BookmarkStore.Update(file)
                    Else
                        ' The record is created before the file's value is changed and is added to
                        ' `changes` after the change.
                        record = New TagChangeRecord(file, selection)
                        Select Case tag
                            Case TagCode.FilePlayCount
                                ' The property is passed ByRef, so the result is copied back into
                                ' it. Non-numeric text, negative numbers or values above 65535
                                ' make `TryParse` yield 0, and that 0 becomes the new count. The
                                ' same rule applies to `SkipCount` below.
                                UShort.TryParse(e._secondaryText, file.PlayCount)
                            Case TagCode.FileSkipCount
                                UShort.TryParse(e._secondaryText, file.SkipCount)
                            Case TagCode.Genre, TagCode.Genres
                                ' With a single value, the text is stored as typed and GenreSplits
                                ' is cleared. With several values, the first goes to Genre and the
                                ' whole list, joined with null characters, goes to GenreSplits.
                                ' For example, values {"Rock","Pop"} give Genre "Rock" and
                                ' GenreSplits "Rock" & ChrW(0) & "Pop".
                                values = TextUtilities.SplitList(e._secondaryText)
                                If values.Length <= 1 Then
                                    file.SetTagValue(TagCode.Genre, e._secondaryText)
                                    file.SetTagValue(TagCode.GenreSplits, "")
                                Else
                                    file.SetTagValue(TagCode.Genre, values(0))
                                    file.SetTagValue(TagCode.GenreSplits, TextUtilities.JoinWithChar(values, ChrW(0)))
                                End If
                            Case Else
                                file.SetTagValue(tag, e._secondaryText)
                        End Select
                        changes.Add(record)
                    End If
                Next
                ' Library files are queued for tag writing as one batch. The grid is then
                ' refreshed for the edited tag, and focus is returned to the control.
                TrackLibrary.QueueTagWrites(changes)
                Program.UpdateTracks(files, tag, False)
                FocusControl()
            End If
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Get/Set Columns"

    Public Sub LockColumns()
        ColumnHost.RemoveSelectedTracks()
    End Sub

    Public Sub UnlockColumns()
        ColumnHost.ToggleAllSelected()
    End Sub

    ''' <summary>
    ''' Linear search that returns the first column whose code matches. It returns -1 in `Thumbnail`
    ''' and grid album layouts, and callers throughout treat -1 as "column not shown".
    ''' </summary>
    Public Function FindColumnIndex(tag As TagCode) As Integer
        Dim i As Integer
        If _layoutMode <> ThumbnailMode.Thumbnail AndAlso _layoutMode <> ThumbnailMode.GridAlbumAndTracks Then
            For i = 0 To ViewState.Columns.Length - 1
                If ViewState.Columns(i).Code = tag Then
                    Return i
                End If
            Next i
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Maps a column position to its tag. In the grid album layout, any non-negative position is
    ''' Title. In `Thumbnail` layout, or for a negative or out-of-range index, the result is None.
    ''' For example, with columns {Artwork, Title, Artist}, position 2 gives Artist and position 3
    ''' gives None.
    ''' </summary>
    Protected Function TagAt(position As Integer) As TagCode
        If _layoutMode = ThumbnailMode.GridAlbumAndTracks Then
            If position < 0 Then
                Return TagCode.None
            End If
            Return TagCode.Title
        ElseIf _layoutMode = ThumbnailMode.Thumbnail OrElse position < 0 OrElse position >= ViewState.Columns.Length Then
            Return TagCode.None
        Else
            Return ViewState.Columns(position).Code
        End If
    End Function

    ''' <summary>
    ''' Mouse down event
    ''' </summary>
    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' Only a left click made with the default cursor counts. Clicking in the toggle column
        ' flips the collapsed state: the toggle column is Artwork in the large album layout when
        ' artwork is shown, and StatusAlert otherwise.
        If e.Button = MouseButtons.Left AndAlso Cursor Is Cursors.Default Then
            Dim column As TagCode
            If _layoutMode <> ThumbnailMode.LargeAlbumAndTracks Then
                column = TagCode.StatusAlert
            ElseIf ViewState.Theme.ShowArtwork Then
                column = TagCode.Artwork
            Else
                column = TagCode.StatusAlert
            End If

            If TagAt(ColumnIndexAt(e.Location, False)) = column Then
                ScrollPanel.FocusControl()
                OnCollapsedChanged(Not IsCollapsed())
            End If
        End If
    End Sub

    ''' <summary>
    ''' Right-click shortcut menu
    ''' </summary>
    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        MyBase.OnMouseClick(e)

        ' The shortcut menu is offered only while column headers are visible.
        If e.Button = MouseButtons.Right AndAlso ShowColumnHeaders Then

            ' dynamically build shortcut menu on first use
            If _contextMenu2 Is Nothing Then
                BuildContextMenu()
            End If

            UpdateMenuChecks()
            _contextMenu2.Show(Me, e.Location)
        End If
    End Sub

    ''' <summary>
    ''' Creates the three standard items and a separator. `MenuCreated` then lets subscribers add
    ''' their own items to the same menu.
    ''' </summary>
    Protected Overridable Sub BuildContextMenu()
        _contextMenu2 = New PlacedContextMenu()

        _autoSizeItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.ASAC", "Auto Size All Columns"), New EventHandler(AddressOf ResizeAllColumns))
        _keepSizedItem = New ScreenAwareMenuItem(Localiser.GetText("Main.msg.KeCoSToPl", "Keep Columns Sized to Panel"), New EventHandler(AddressOf ToggleKeepSized))
        _bottomPanel = New ScreenAwareMenuItem(Localiser.GetTextWithEllipsis("Main.menu.DispFields", "Set Displayed Fields"), New EventHandler(AddressOf OnSetFieldsClick))
        _contextMenu2.Items.AddRange(New ToolStripItem() {_keepSizedItem, _autoSizeItem, New ToolStripSeparator(), _bottomPanel})

        RaiseEvent MenuCreated(_contextMenu2)
    End Sub

    ''' <summary>
    ''' Re-synced on every show because `AutoFitColumns` can change elsewhere. `MenuChecked` lets
    ''' subscribers update the items they added.
    ''' </summary>
    Protected Overridable Sub UpdateMenuChecks()
        _keepSizedItem.Checked = Settings.AutoFitColumns

        RaiseEvent MenuChecked(_contextMenu2)
    End Sub

    ''' <summary>
    ''' Puts a target width into each column's `MinWidth`, lets `ColumnHost.LayoutColumns` work from
    ''' those values, and then copies each resulting `MinWidth` into the matching header column.
    ''' </summary>
    Private Sub ResizeAllColumns(sender As Object, e As EventArgs)
        ' recalculate all columns at autosize
        Dim column As ColumnDefinition
        Dim i, k As Integer
        Dim highlightColumn As ColumnDefinition = Nothing
        Dim newWidth As Integer

        For Each column In ViewState.Columns
            ' In the large album layout with artwork, the StatusAlert column gets a scaled minimum
            ' of 160, a position of star width plus scaled 42, and no maximum width.
            If column.Code = TagCode.StatusAlert AndAlso _layoutMode = ThumbnailMode.LargeAlbumAndTracks AndAlso ViewState.Theme.ShowArtwork Then
                column.MinWidth = DisplayScale.ScaleValue(160)
                column.Position = RatingControl.StarSize.Width + DisplayScale.ScaleValue(42)
                column.MaxWidth = Integer.MaxValue
            ElseIf column.Code = TagCode.Highlight Then
                highlightColumn = column
                column.Position = DisplayScale.ScaleTable(12)
                For k = 0 To ResourceHub._secondaryItems.Length - 1
                    If Not String.IsNullOrEmpty(ResourceHub._secondaryItems(k).Symbol) Then
                        column.Position = DisplayScale.BaseUnit + DisplayScale.ScaleTable(4)
                    End If
                Next
            ElseIf column.Code = TagCode.Rank AndAlso _layoutMode = ThumbnailMode.LargeAlbumAndTracks OrElse column.Code = TagCode.Artwork AndAlso _layoutMode = ThumbnailMode.SmallAlbumAndTracks Then
                column.MinWidth = 0
            Else
                ' Every remaining column falls back to the minimum width registered for its tag.
                column.MinWidth = TagCache.GetTagInfo(column.Code).MinWidth
            End If
        Next

        ColumnHost.LayoutColumns(ViewState.Columns)

        If highlightColumn IsNot Nothing Then
            highlightColumn.Position = DisplayScale.ScaleTable(7)
        End If

        ' Header columns are indexed in step with `ViewState.Columns`. `SavedWidth` is updated
        ' even when the width itself is unchanged.
        For i = 0 To ViewState.Columns.Length - 1
            ' resize only if different
            newWidth = ViewState.Columns(i).MinWidth
            If HeaderColumns(i).Width <> newWidth Then
                HeaderColumns(i).Width = newWidth
            End If
            HeaderColumns(i).SavedWidth = newWidth
        Next i

        If _layoutMode = ThumbnailMode.LargeAlbumAndTracks Then
            ColumnHost.RefreshLayout()
        End If

        ' Without keep-sized, `AutoSizeColumns` redistributes widths. With keep-sized and a
        ' horizontal bar showing, the scrollable width is cut to the client width.
        If Not Settings.AutoFitColumns Then
            AutoSizeColumns()
        ElseIf ScrollPanel.IsBarVisible(ScrollOrientation.HorizontalScroll) Then
            ScrollPanel.ScrollableSize = New Size(DirectCast(ScrollPanel, ScrollHost).ClientSize().Width, GetContentHeight())
        End If

        ' Overridable hook for subclasses, called after every auto-size and before the full
        ' repaint.
        OnColumnsLaidOut()

        Invalidate(True)
    End Sub

    Private Function GetContextMenu() As PlacedContextMenu
        Dim menu As PlacedContextMenu = Nothing
        RaiseEvent MenuBuilderFunc(menu)
        Return menu
    End Function

    Protected Overridable Sub OnColumnsLaidOut()
    End Sub

    ''' <summary>
    ''' Flips keep-sized, repaints, and marks the status reporter dirty.
    ''' </summary>
    Private Sub ToggleKeepSized(sender As Object, e As EventArgs)
        Settings.AutoFitColumns = Not Settings.AutoFitColumns
        Invalidate(True)
        StatusReporter.MarkDirty()
    End Sub

    Protected Sub OnSetFieldsClick(sender As Object, e As EventArgs)
        ' Opens the picker with its left edge at the mouse position minus a scaled 150 in client
        ' coordinates.
        ShowFieldsPicker(PointToClient(MousePosition).X - DisplayScale.ScaleHorizontal(150))
    End Sub

    Protected Sub ShowFieldsPicker(x As Integer)
        ' The picker's top is placed below the header plus two text lines and 8 pixels, converted
        ' to screen coordinates.
        Dim screenPoint As Point = PointToScreen(New Point(x, GetHeaderHeight() + DisplayScale.LineHeight * 2 + 8))

        Dim list As New List(Of ColumnDefinition)
        ' The grid album layout offers a fixed set of six fields. Visibility of these fields is
        ' handled through theme flags in `ToggleColumn` and `HideColumn`.
        If _layoutMode = ThumbnailMode.GridAlbumAndTracks Then
            list.Add(TagCache.GetTagInfo(TagCode.Rating))
            list.Add(TagCache.GetTagInfo(TagCode.RatingLoveBan))
            list.Add(TagCache.GetTagInfo(TagCode.Highlight))
            list.Add(TagCache.GetTagInfo(TagCode.TrackNo))
            list.Add(TagCache.GetTagInfo(TagCode.Title))
            list.Add(TagCache.GetTagInfo(TagCode.Duration))
            FieldPickerPopup.Show(Program.GetActiveForm(), screenPoint, Localiser.GetText("Main.menu.DispFields", "Set Displayed Fields"), list,
                                  New TagCode() {TagCode.RatingLoveBan, TagCode.Highlight, TagCode.Rating},
                                  CurrentTags(), New TagMapper(AddressOf ToggleColumn), New ColumnDeselectHandler(AddressOf HideColumn), If(_layoutMode = ThumbnailMode.GridAlbumAndTracks, Nothing, New TagMapper2(AddressOf MoveColumn)), Nothing)
            Return
        End If

        ' Other layouts list source-specific fields first: the ticked flag for playlists and now
        ' playing, then Rank, then playback position for audiobooks and podcasts or URL for radio.
        ' All displayable tags follow.
        If PanelStyle = ViewKind.Playlist OrElse ViewState.SourceInfo.Kind = PlaylistKind.NowPlaying Then
            list.Add(TagCache.GetTagInfo(TagCode.FileTickedFlag))
        End If

        Dim rankDef As ColumnDefinition = TagCache.GetTagInfo(TagCode.Rank)
        If ViewState.IsNowPlayingOrPlaylist() AndAlso ViewState.Style <> ThumbnailMode.LargeAlbumAndTracks Then
            list.Add(rankDef)
        ElseIf PanelStyle = ViewKind.Library OrElse PanelStyle = ViewKind.Filtered Then
            list.Add(rankDef)
        End If

        Select Case ViewState.SourceInfo.Kind
            Case PlaylistKind.AudioBooks, PlaylistKind.Podcast
                list.Add(TagCache.GetTagInfo(TagCode.PlaybackPosition))
            Case PlaylistKind.Radio
                list.Add(TagCache.GetTagInfo(TagCode.Url))
        End Select

        list.AddRange(TagCache.GetTagList(TagFlags.Displayable, True))

        FieldPickerPopup.Show(Program.GetActiveForm(), screenPoint, Localiser.GetText("Main.menu.DispFields", "Set Displayed Fields"), list,
                              New TagCode() {TagCode.Album, TagCode.AlbumArtist, TagCode.Artist, TagCode.DiscAndTrackNo, TagCode.FileDuration, TagCode.FilePlayCount, TagCode.Genre, TagCode.RatingLoveBan, TagCode.Rating, TagCode.Title, TagCode.YearOnly},
                              CurrentTags(), New TagMapper(AddressOf ToggleColumn), New ColumnDeselectHandler(AddressOf HideColumn), New TagMapper2(AddressOf MoveColumn), Nothing)
    End Sub

    ''' <summary>
    ''' Lists the shown tags in the order the picker expects. For the grid album layout the list is
    ''' built from theme flags. Otherwise the special leading columns come first (Artwork,
    ''' LargeArtwork, ticked flag, Rank), followed by the remaining columns in array order.
    ''' </summary>
    Private Function CurrentTags() As TagCode()
        Dim columns As New List(Of TagCode)
        If _layoutMode = ThumbnailMode.GridAlbumAndTracks Then
            If ViewState.Theme.ShowLoveBan Then
                columns.Add(TagCode.RatingLoveBan)
            End If
            If ViewState.Theme.ShowHighlight Then
                columns.Add(TagCode.Highlight)
            End If
            columns.AddRange(New TagCode() {TagCode.TrackNo, TagCode.Title})
            If ViewState.Theme.ShowRating Then
                columns.Add(TagCode.Rating)
            End If
            columns.Add(TagCode.Duration)
        Else
            ' LargeArtwork is never a column of its own. It is reported whenever the Artwork
            ' column exists and the large album layout is showing artwork.
            If FindColumnIndex(TagCode.Artwork) <> -1 Then
                columns.Add(TagCode.Artwork)
                If _layoutMode = ThumbnailMode.LargeAlbumAndTracks AndAlso ViewState.Theme.ShowArtwork Then
                    columns.Add(TagCode.LargeArtwork)
                End If
            End If

            If PanelStyle = ViewKind.Playlist OrElse ViewState.SourceInfo.Kind = PlaylistKind.NowPlaying Then
                If FindColumnIndex(TagCode.FileTickedFlag) <> -1 Then
                    columns.Add(TagCode.FileTickedFlag)
                End If
            End If

            Dim field As TagCode
            Dim columnPosition As Integer = FindColumnIndex(TagCode.Rank)
            ' Rank is listed only when its column exists, except for a Library panel in a
            ' now-playing or playlist state, where it is listed regardless.
            If ViewState.IsNowPlayingOrPlaylist() AndAlso ViewState.Style <> ThumbnailMode.LargeAlbumAndTracks Then
                Select Case PanelStyle
                    Case ViewKind.Library
                        columns.Add(TagCode.Rank)
                    Case ViewKind.Ranked
                        If columnPosition <> -1 Then
                            columns.Add(TagCode.Rank)
                        End If
                    Case ViewKind.Playlist
                        If ViewState.SourceInfo.Kind = PlaylistKind.NowPlaying Then
                            If columnPosition <> -1 Then
                                columns.Add(TagCode.Rank)
                            End If
                        ElseIf ViewState.Filter.Criteria IsNot Nothing OrElse TypeOf ViewState.Grouping Is PlaylistFile AndAlso DirectCast(ViewState.Grouping, PlaylistFile).HasGroupedTracks() Then
                            If columnPosition <> -1 Then
                                columns.Add(TagCode.Rank)
                            End If
                        Else
                            If columnPosition <> -1 Then
                                columns.Add(TagCode.Rank)
                            End If
                        End If
                End Select
            ElseIf PanelStyle = ViewKind.Library OrElse PanelStyle = ViewKind.Filtered Then
                If columnPosition <> -1 Then
                    columns.Add(TagCode.Rank)
                End If
            End If

            For i = 0 To ViewState.Columns.Length - 1
                field = ViewState.Columns(i).Code
                Select Case field
                    ' None and StatusAlert are never reported. Artwork, Rank and the ticked flag
                    ' are skipped here because they were already added above.
                    Case TagCode.None, TagCode.StatusAlert, TagCode.Artwork, TagCode.Rank, TagCode.FileTickedFlag
                    Case Else
                        columns.Add(field)
                End Select
            Next i
        End If
        Return columns.ToArray()
    End Function

    ''' <summary>
    ''' Shows a column chosen in the field picker.
    ''' </summary>
    Private Function ToggleColumn(tagCodeId As TagCode, swop As Integer) As TagCode()
        ' In the grid album layout a theme flag is switched on and the state reapplied. In other
        ' layouts the field is inserted at a position computed from the layout and the panel
        ' style.
        Dim columnPosition As Integer
        If _layoutMode = ThumbnailMode.GridAlbumAndTracks Then
            Select Case tagCodeId
                Case TagCode.Highlight
                    ViewState.Theme.ShowHighlight = True
                Case TagCode.Rating
                    ViewState.Theme.ShowRating = True
                Case TagCode.RatingLoveBan
                    ViewState.Theme.ShowLoveBan = True
            End Select
            OnColumnsChanged()
            ' The row height is captured before `ApplyState` so a change can be detected. Only a
            ' Rating change rebuilds the columns; other fields just repaint.
            Dim oldRowHeight As Integer = RowHeight
            ColumnHost.ApplyState(False)
            If tagCodeId <> TagCode.Rating Then
                ColumnHost.Invalidate()
            Else
                ColumnHost.RebuildColumns(Not (RowHeight = oldRowHeight))
            End If
        Else
            Select Case tagCodeId
                Case TagCode.Rank
                    Select Case PanelStyle
                        Case ViewKind.Library
                            InsertColumn(1, TagCode.Rank)
                        Case ViewKind.Ranked
                            SetRankPosition(GetContentHeight(), True)
                        Case Else
                            ' Rank goes after column 0, then one further right for each of the
                            ' ticked flag and Artwork that is present. With both present, it is
                            ' inserted at 3.
                            columnPosition = If(FindColumnIndex(TagCode.FileTickedFlag) = -1, 1, 2)
                            If FindColumnIndex(TagCode.Artwork) <> -1 Then
                                columnPosition += 1
                            End If
                            InsertColumn(columnPosition, TagCode.Rank)
                            SetRankPosition(RankInsertIndex, True)
                    End Select
                Case TagCode.FileTickedFlag
                    InsertColumn(If(_layoutMode <> ThumbnailMode.LargeAlbumAndTracks, 1, 2), TagCode.FileTickedFlag)
                Case Else
                    ' A `swop` of -1 appends the field at the end. Otherwise the position is
                    ' clamped to at least `ComputeHeaderRowCount()`. In the large album layout it
                    ' is also moved one right when Rank exists and one left when artwork is shown.
                    ' For example, with `swop` 2, Rank present, a count of 3 and artwork shown: 2
                    ' becomes 3, stays 3, then becomes 2.
                    If swop = -1 Then
                        swop = ViewState.Columns.Length
                    ElseIf _layoutMode = ThumbnailMode.LargeAlbumAndTracks Then
                        If FindColumnIndex(TagCode.Rank) <> -1 Then
                            swop += 1
                        End If
                        If swop < ComputeHeaderRowCount() Then
                            swop = ComputeHeaderRowCount()
                        End If
                        If ViewState.Theme.ShowArtwork Then
                            swop -= 1
                        End If
                    ElseIf swop < ComputeHeaderRowCount() Then
                        swop = ComputeHeaderRowCount()
                    End If
                    InsertColumn(swop, tagCodeId)
            End Select

            ' Repaints immediately unless a layout is pending. While one is pending, the large
            ' album layout refreshes the host layout instead.
            If Not LayoutPending Then
                Invalidate(True)
            ElseIf _layoutMode = ThumbnailMode.LargeAlbumAndTracks Then
                ColumnHost.RefreshLayout()
            End If
        End If
        Return CurrentTags()
    End Function

    ''' <summary>
    ''' Adds a column if it doesn't already exist.
    ''' </summary>
    ''' <param name="column">The column position.</param>
    ''' <param name="tag">The tag code.</param>
    Protected Sub InsertColumn(column As Integer, tag As TagCode)
        ' Does nothing when the tag is already shown. Artwork is refused while
        ' `ViewState.PrimaryTag` is set, and is otherwise forced to position 0.
        If FindColumnIndex(tag) = -1 Then
            If tag = TagCode.Artwork Then
                If ViewState.PrimaryTag <> TagCode.None Then
                    Return
                End If
                ' artwork must be first
                column = 0
            End If

            ' The array grows by one, then entries shift right from the end down to `column + 1`.
            ' For example, inserting X at 1 into {A,B,C} goes {A,B,C,C}, then {A,B,B,C}, then
            ' {A,X,B,C}.
            Array.Resize(ViewState.Columns, ViewState.Columns.Length + 1)

            For i = ViewState.Columns.Length - 1 To column + 1 Step -1
                ViewState.Columns(i) = ViewState.Columns(i - 1)
            Next i

            ' Sort indices at or after the insertion point move right by one, so they still refer
            ' to the same fields.
            For i = 0 To SortColumns.Length - 1
                If SortColumns(i).Column >= column Then
                    SortColumns(i).Column += 1
                End If
            Next i

            ViewState.Columns(column) = TagCache.GetTagInfo(tag)
            ' Clearing `ColumnsMeasured` forces widths to be measured again. Auto-sizing waits
            ' while a layout is pending.
            ColumnsMeasured = False
            OnColumnsChanged()
            If Not LayoutPending Then
                AutoSizeColumns()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Hides a column deselected in the field picker.
    ''' </summary>
    Private Function HideColumn(tagCodeId As TagCode) As TagCode()
        ' Mirrors `ToggleColumn`. The grid album layout clears theme flags; other layouts remove
        ' the column.
        If _layoutMode = ThumbnailMode.GridAlbumAndTracks Then
            Dim oldRowHeight As Integer
            Select Case tagCodeId
                Case TagCode.Highlight
                    ViewState.Theme.ShowHighlight = False
                Case TagCode.Rating
                    ViewState.Theme.ShowRating = False
                Case TagCode.RatingLoveBan
                    ViewState.Theme.ShowLoveBan = False
            End Select
            oldRowHeight = RowHeight
            ColumnHost.ApplyState(False)
            If tagCodeId <> TagCode.Rating Then
                ColumnHost.Invalidate()
            Else
                ColumnHost.RebuildColumns(Not (RowHeight = oldRowHeight))
            End If
        Else
            If tagCodeId = TagCode.Rank Then
                Select Case PanelStyle
                    Case ViewKind.Library
                        DeleteColumn(TagCode.Rank)
                    Case ViewKind.Ranked
                        ' A Ranked panel hides rank through `SetRankPosition(-1)` rather than
                        ' deleting a column.
                        SetRankPosition(-1, True)
                    Case ViewKind.Playlist
                        DeleteColumn(TagCode.Rank)
                    Case Else
                        DeleteColumn(TagCode.Rank)
                End Select
            Else
                DeleteColumn(tagCodeId)
            End If

            If Not LayoutPending Then
                Invalidate(True)
            ElseIf _layoutMode = ThumbnailMode.LargeAlbumAndTracks Then
                ColumnHost.RefreshLayout()
            End If
        End If
        Return CurrentTags()
    End Function

    Protected Sub DeleteColumn(tagCodeId As TagCode)
        ' Artwork cannot be removed in the large album layout; a message is shown instead. A tag
        ' that is not shown is ignored.
        If tagCodeId = TagCode.Artwork AndAlso _layoutMode = ThumbnailMode.LargeAlbumAndTracks Then
            MessageDialog.ShowInformation(Localiser.GetText("Main.msg.YcrAftAaTv", "You cannot remove Artwork from the Album and Tracks view."))
            Return
        End If
        Dim i, j As Integer
        Dim columnPosition As Integer = FindColumnIndex(tagCodeId)
        If columnPosition <> -1 Then
            ' Entries after the removed one shift left. The array is only shrunk after the sort
            ' indices are fixed. For example, removing index 1 from {A,X,B,C} gives {A,B,C,C},
            ' which is then resized to {A,B,C}.
            For j = columnPosition To ViewState.Columns.Length - 2
                ViewState.Columns(j) = ViewState.Columns(j + 1)
            Next

            ' fix sort columns
            For i = 0 To SortColumns.Length - 1
                ' The array still has its old length here. A sort on the removed last column moves
                ' to the new last column: with 4 columns and removal at 3, the index becomes 2. A
                ' sort on any other removed column keeps its index and so lands on the column that
                ' slid into that place.
                If SortColumns(i).Column = columnPosition Then
                    If SortColumns(i).Column = ViewState.Columns.Length - 1 Then
                        SortColumns(i).Column -= 1
                    End If
                ElseIf SortColumns(i).Column > columnPosition Then
                    SortColumns(i).Column -= 1
                End If
            Next i

            Array.Resize(ViewState.Columns, ViewState.Columns.Length - 1)
            ColumnsMeasured = False
            OnColumnsChanged()
            If Not LayoutPending Then
                AutoSizeColumns()
            End If
        End If
    End Sub

    Private Function MoveColumn(field As TagCode, newPosition As Integer) As TagCode()
        ' -1 means the field goes to the last index. In the large album layout, a target of 2 or
        ' more moves left by one when artwork is shown and right by one when Rank exists.
        If newPosition = -1 Then
            ' if added from "Add Field"
            newPosition = ViewState.Columns.Length - 1
        ElseIf _layoutMode = ThumbnailMode.LargeAlbumAndTracks Then
            If ViewState.Theme.ShowArtwork AndAlso newPosition >= 2 Then
                newPosition -= 1
            End If
            If FindColumnIndex(TagCode.Rank) <> -1 Then
                newPosition += 1
            End If
        End If

        Dim i, j, k As Integer
        Dim oldPosition As Integer = FindColumnIndex(field)
        Dim minPosition As Integer = ComputeHeaderRowCount()

        ' Nothing moves unless both positions are at or beyond `ComputeHeaderRowCount()`. This
        ' keeps the leading fixed columns in place and rejects a field that is not shown (-1). The
        ' repaint and the returned list happen either way.
        If oldPosition >= minPosition AndAlso newPosition >= minPosition Then
            ' The sort fields are captured by tag before the move so their indices can be looked
            ' up again afterwards. `sortTags(k)` is read for each entry of `SortColumns`.
            Dim sortTags As List(Of SortColumn) = GetDisplayedTags()
            Dim moved As ColumnDefinition = ViewState.Columns(oldPosition)

            ' shuffle all fields following down
            For i = oldPosition To ViewState.Columns.Length - 2
                ViewState.Columns(i) = ViewState.Columns(i + 1)
            Next

            ' open a gap at newPosition
            For j = ViewState.Columns.Length - 1 To newPosition + 1 Step -1
                ViewState.Columns(j) = ViewState.Columns(j - 1)
            Next

            ViewState.Columns(newPosition) = moved

            ' recalc sort column positions from their tags
            For k = 0 To SortColumns.Length - 1
                SortColumns(k).Column = FindColumnIndex(sortTags(k).SortField)
            Next k

            OnColumnsChanged()
        End If
        Invalidate(True)
        Return CurrentTags()
    End Function

    Protected Sub SetArtworkPosition(size As ArtworkSize)
        ' A size of None removes the Artwork column. Any other size is stored in the picture
        ' settings, and the column is either inserted at 0 or, if already shown, refreshed in
        ' place.
        If size = ArtworkSize.None Then
            DeleteColumn(TagCode.Artwork)
            Invalidate(True)
            Return
        End If

        SettingsHub.NowPlayingPictureSettings.PictureSize = size
        If FindColumnIndex(TagCode.Artwork) = -1 Then
            InsertColumn(0, TagCode.Artwork)
        Else
            ApplyState(False)
            RefreshArtwork(Nothing)
        End If
        Invalidate(True)
    End Sub

    Protected Overridable Sub OnColumnsChanged()
        ' State is applied before the event is raised, so subscribers see the new columns already
        ' in effect.
        ApplyState(False)
        RaiseEvent ColumnsChanged(Me, EventArgs.Empty)
    End Sub

#End Region

#Region "GridControlBase overrides"

    Protected Overrides Function MeasureCellWidth(g As Graphics, row As Integer, column As Integer) As Integer
        ' Rating columns are always measured as the width of the star strip, whatever the row's
        ' text.
        If TagCache.GetDataType(HeaderColumns(column).Field) = DataType.Rating Then
            Return RatingControl.StarSize.Width
        End If
        Return MyBase.MeasureCellWidth(g, row, column)
    End Function

    ''' <summary>
    ''' Column sizing event
    ''' </summary>
    Protected Overrides Sub OnHeaderClicking(e As CancelIndexEventArgs)
        ' When Artwork is first or the layout is large album, index 0 is refused with a hint
        ' outside that layout, and in that layout `NewIndex` is held at a scaled 55 or more. Index
        ' 1 is refused unless the large album layout shows artwork. In every other case, index 0
        ' is always refused.
        If _layoutMode = ThumbnailMode.LargeAlbumAndTracks OrElse ViewState.Columns(0).Code = TagCode.Artwork Then
            If e.OldIndex = 0 Then
                If _layoutMode <> ThumbnailMode.LargeAlbumAndTracks Then
                    e.Cancel = True
                    MessageDialog.ShowInformation(Localiser.GetText("Main.msg.UAaTltslac", "Use the ""Album and Tracks"" layout to show tracks grouped by album with a large album cover"))
                ElseIf e.NewIndex < DisplayScale.ScaleValue(55) Then
                    e.NewIndex = DisplayScale.ScaleValue(55)
                End If
            ElseIf e.OldIndex = 1 Then
                e.Cancel = _layoutMode <> ThumbnailMode.LargeAlbumAndTracks OrElse Not ViewState.Theme.ShowArtwork
            End If
        ElseIf e.OldIndex = 0 Then
            e.Cancel = True
        End If
        MyBase.OnHeaderClicking(e)
    End Sub

    ''' <summary>
    ''' Column width changed event
    ''' </summary>
    Protected Overrides Sub OnColumnWidthChanged(e As ColumnWidthChangedEventArgs)
        ' Each header width is copied into the matching column's `MinWidth` and `SavedWidth`, so
        ' later auto-sizing and saving start from the user's widths.
        For i = HeaderColumns.Length - 1 To 0 Step -1
            ViewState.Columns(i).MinWidth = HeaderColumns(i).Width
            HeaderColumns(i).SavedWidth = HeaderColumns(i).Width
        Next

        ColumnHost.HandleColumnWidthChanged(e)
        MyBase.OnColumnWidthChanged(e)
    End Sub

    ''' <summary>
    ''' Stores the current columns and sort order in the layout
    ''' </summary>
    Protected Overrides Sub OnSaveLayout(e As IndexRangeEventArgs)
        ' Rebuilds `ViewState.Columns` from the header columns, using fresh definitions with the
        ' current widths. Saved column order therefore follows header order, and the sort columns
        ' are stored in `Items`.
        Dim columns As New List(Of ColumnDefinition)
        For i = 0 To HeaderColumns.Length - 1
            Dim column As ColumnDefinition = TagCache.GetTagInfo(HeaderColumns(i).Field)
            column.MinWidth = HeaderColumns(i).Width
            columns.Add(column)
        Next
        ViewState.Columns = columns.ToArray()
        ViewState.Items = SortColumns

        MyBase.OnSaveLayout(e)
    End Sub

    ''' <summary>
    ''' Column header click event
    ''' </summary>
    Protected Overrides Sub OnColumnHeaderClick(e As IndexCancelEventArgs)
        ' While sorting is locked, the base class alone handles the click.
        If SortLocked Then
            MyBase.OnColumnHeaderClick(e)
            Return
        End If
        ' Clicks on the fixed leading columns are cancelled. Which index counts as fixed depends
        ' on the layout and on whether artwork is shown.
        If _layoutMode <> ThumbnailMode.LargeAlbumAndTracks AndAlso e.Index = 0 Then
            e.Cancel = True
            Return
        End If
        If _layoutMode = ThumbnailMode.Details AndAlso HeaderColumns(0).Field = TagCode.Artwork AndAlso e.Index = 1 Then
            e.Cancel = True
            Return
        End If
        If _layoutMode = ThumbnailMode.LargeAlbumAndTracks AndAlso ViewState.Theme.ShowArtwork AndAlso e.Index = 0 Then
            e.Cancel = True
            Return
        End If
        If _layoutMode = ThumbnailMode.LargeAlbumAndTracks AndAlso Not ViewState.Theme.ShowArtwork AndAlso e.Index = 1 Then
            e.Cancel = True
            Return
        End If
        ' `ViewState.Padding` is reset to `SortMode.None`. In the large album layout with artwork,
        ' a click on index 1 also clears the sort columns when exactly one is set. The view then
        ' reloads.
        ViewState.Padding = SortMode.None
        If _layoutMode = ThumbnailMode.LargeAlbumAndTracks AndAlso ViewState.Theme.ShowArtwork AndAlso e.Index = 1 AndAlso SortColumns.Length = 1 Then
            SortColumns = New ColumnSort() {}
        End If
        ReloadAction.Invoke()
    End Sub

    Private Sub StartRefreshThread()
        ' Any running worker is aborted before the new one starts. The sort order handed to the
        ' worker is flagged `IsAsync`, and the thread is kept in `_refreshThread` so the next call
        ' can stop it.
        Dim worker As New RefreshWorker()
        worker.Owner = Me
        AbortWorkerThread()
        worker.Tracks = GetSortOrder()
        worker.Tracks.IsAsync = True
        _refreshThread = New Thread(AddressOf worker.Run)
        _refreshThread.Start()
    End Sub

    Protected Overrides Sub OnHandleCreated()
        MyBase.OnHandleCreated()
        ' Once the handle exists, the large album layout refreshes its host layout and the grid
        ' album layout rebuilds its columns. Other layouts do nothing extra.
        If IsHandleCreated Then
            If _layoutMode = ThumbnailMode.LargeAlbumAndTracks Then
                ColumnHost.RefreshLayout()
                Return
            End If
            If _layoutMode = ThumbnailMode.GridAlbumAndTracks Then
                ColumnHost.RebuildColumns(False)
            End If
        End If
    End Sub

    Protected Overridable Sub OnItemContext(e As FileDropEventArgs)
        RaiseEvent ItemContextRequested(Me, e)
    End Sub

    Protected Sub NotifyTracksChanged(tracks As List(Of MediaFile), state As PlaybackState2)
        ' Passes the tracks and playback state on unchanged to `ColumnsSaving` subscribers.
        RaiseEvent ColumnsSaving(tracks, state)
    End Sub

#End Region

    Public Shared Function TryGetParentHost(control As Control, ByRef parent As Control) As Boolean
        ' Returns False and leaves `parent` untouched for anything other than an `AlbumTrackGrid`.
        ' Otherwise `parent` receives that grid's Parent, which can be Nothing when the control is
        ' not placed in a container.
        If Not (TypeOf control Is AlbumTrackGrid) Then
            Return False
        End If

        parent = DirectCast(control, AlbumTrackGrid).Parent
        Return True
    End Function

End Class
