' Loads, reloads and text-filters a media file list, repaints as little as it can when tags
' change, checks and saves in-place cell edits, and manages the displayed field columns through a
' context menu and a field selector. Each load first calls CancelCurrentPanelLoad and starts a new
' panelLoadThread. That thread waits for the previous load to finish, then runs the sort, the
' filtered row build and the display on the list's own thread. Field columns live in
' Settings.Fields, and every insert, remove or move shifts SortColumns indices to match before
' OnFieldsConfigurationChanged reconfigures the list and raises FieldsConfigurationChanged.
Imports System.Threading
Imports MusicBee.Controls
Imports MusicBee.Media
Imports System.ComponentModel

Partial Friend Class MediaListView
  Inherits Controls.ListView
  Implements IMediaFileGrid

#Region "Events"
  ''' <summary>
  ''' Raised by OnFieldsConfigurationChanged after a column is inserted, removed or moved, once
  ''' UpdateConfiguration has already run.
  ''' </summary>
  Public Shadows Event FieldsConfigurationChanged As EventHandler
#End Region

#Region "Variables"

#End Region

#Region "Methods"
  ''' <summary>
  ''' Returns as soon as the worker thread starts, so the files are not yet shown. The completion
  ''' handler runs later, after ShowPanel, on the list's thread when the handle exists. Any load
  ''' still running is cancelled first.
  ''' </summary>
  Public Sub LoadFiles(ByVal sourceFiles As List(Of MediaFile), Optional ByVal sourceFilesFiltered As Boolean = False, Optional ByVal synchronousArtworkRetrieval As Boolean = False, Optional ByVal state As PanelState = Nothing, Optional ByVal completionHandler As MethodInvoker = Nothing)
    Me.CancelCurrentPanelLoad()
    Me.panelLoadThread = New Thread(Sub() Me.LoadFilesThread(sourceFiles, state, completionHandler, sourceFilesFiltered, synchronousArtworkRetrieval))
    Me.panelLoadThread.Start()
  End Sub
  ''' <summary>
  ''' Replaces the grid's source files on the caller's thread without sorting, filtering or
  ''' rebuilding rows, unlike LoadFiles.
  ''' </summary>
  Public Sub ResetSourceFiles(ByVal sourceFiles As List(Of MediaFile))
    mediaGrid.SetSourceFiles(sourceFiles.ToArray, False)
  End Sub
  ''' <summary>
  ''' Re-sorts and rebuilds the current source files in the background. The grid's state is read
  ''' only after the previous load has finished.
  ''' </summary>
  Public Sub ReloadPanel(Optional ByVal completionHandler As MethodInvoker = Nothing)
    Me.CancelCurrentPanelLoad()
    Me.panelLoadThread = New Thread(Sub() Me.ReloadPanelThread(completionHandler))
    Me.panelLoadThread.Start()
  End Sub
  ''' <summary>
  ''' Clears explicit sort columns so the override alone decides the order: Random when shuffling,
  ''' None otherwise. The configuration is updated before ReloadPanel so the reload's sort step sees
  ''' the new override.
  ''' </summary>
  Public Sub ShuffleFiles(ByVal shuffle As Boolean)
    Settings.SortColumns = New ColumnSortOrder() {}
    Settings.SortOverride = If(shuffle, DefinedSortOrder.Random, DefinedSortOrder.None)

    Me.UpdateConfiguration()
    Me.Invalidate()

    Me.ReloadPanel()
  End Sub
  ''' <summary>
  ''' With no replacement the file is replaced by itself, which refreshes its row in place.
  ''' </summary>
  Public Sub UpdateFile(ByVal sourceFile As MediaFile, Optional ByVal replacementFile As MediaFile = Nothing)
    mediaGrid.UpdateFile(sourceFile, If(replacementFile Is Nothing, sourceFile, replacementFile))
  End Sub
  ''' <summary>
  ''' Picks the cheapest repaint for a tag change. TagCode.None stands for any field, so both flags
  ''' start True. Example: a Rating change in a track detail list with a Rating column but no
  ''' Artwork column gives refreshGrid True and redrawPicture False, so only the grid is
  ''' invalidated.
  ''' </summary>
  Public Sub RefreshFiles(ByVal files As IList(Of MediaFile), ByVal updatedField As TagCode) Implements IMediaFileGrid.RefreshFiles
    Dim refreshGrid As Boolean = (updatedField = TagCode.None OrElse Me.GetColumnIndex(updatedField) <> -1)
    Dim redrawPicture As Boolean = (updatedField = TagCode.None OrElse updatedField = TagCode.Artwork)

    ' In track detail lists pictures sit in the Artwork column, so they are redrawn only when that
    ' column is shown.
    If Me.Settings.ListType = MediaListType.TrackDetail Then
      redrawPicture = (redrawPicture AndAlso Me.GetColumnIndex(TagCode.Artwork) <> -1)

    ElseIf Me.Settings.ListType = MediaListType.Thumbnail Then
      ' A thumbnail shows three fields on each side. A change to any of them repaints the grid,
      ' while redrawPicture keeps its earlier value.
      For i As Integer = 0 To 2
        If Me.Settings.ThumbListFieldsLeft(i) = updatedField OrElse Me.Settings.ThumbListFieldsRight(i) = updatedField Then
          refreshGrid = True
        End If
      Next

    ElseIf Me.Settings.ListType <> MediaListType.SmallAlbumAndTracks AndAlso _
    (Me.Settings.AlbumAndTracksLayout.Field(0) = updatedField OrElse Me.Settings.AlbumAndTracksLayout.HeaderField(0, 1) = updatedField) Then
      ' For album-and-tracks lists other than the small one, the first layout field and header
      ' field (0,1) are drawn in the rows, so the grid is repainted.
      refreshGrid = True

    Else
      ' Remaining cases: layout fields 1 to 6 are drawn beside the album picture, so a change
      ' there redraws pictures. With auto-calculated album ratings, a Rating change also alters a
      ' RatingAlbum field shown there, so the cached stats are reset first.
      Dim autoCalcAlbumRatings As Boolean = (updatedField = TagCode.Rating AndAlso MusicBee.Settings.TaggingSettings.MetaData.AutoCalcAlbumRatings)

      For i As Integer = 1 To 6
        If Me.Settings.AlbumAndTracksLayout.Field(i) = updatedField Then
          redrawPicture = True
          Exit For
        End If
        ' Checked after the direct match on the same index; the first hit ends the loop.
        If autoCalcAlbumRatings AndAlso Me.Settings.AlbumAndTracksLayout.Field(i) = TagCode.RatingAlbum Then
          redrawPicture = True
          Library.Stats.ResetAlbumRatings()
          Exit For
        End If
      Next
    End If

    ' A picture redraw takes the place of every invalidate branch below.
    If redrawPicture Then
      mediaGrid.RedrawPictures(files, True)
    Else
      ' The album rating column is derived from track ratings, so the stats are reset before the
      ' repaint picks up new values.
      If updatedField = TagCode.Rating AndAlso MusicBee.Settings.TaggingSettings.MetaData.AutoCalcAlbumRatings AndAlso _
      Me.GetColumnIndex(TagCode.RatingAlbum) <> -1 Then
        Library.Stats.ResetAlbumRatings()
        mediaGrid.Invalidate()

      ElseIf refreshGrid Then
        mediaGrid.Invalidate()

      ElseIf updatedField = TagCode.TrackNo AndAlso Me.GetColumnIndex(TagCode.DiscAndTrackNo) <> -1 Then
        ' The combined disc-and-track column shows the track number, so a TrackNo change repaints
        ' it even when no TrackNo column exists.
        mediaGrid.Invalidate()
      End If
    End If
  End Sub
  Public Sub EditClickedFileField()
    mediaGrid.EditClickedFileField()
  End Sub
  ''' <summary>
  ''' Uses the same cancel-and-restart pattern as LoadFiles. The new filter text is stored on the
  ''' worker thread only after the previous load has finished.
  ''' </summary>
  Public Sub ApplyTextSearchFilter(ByVal value As String)
    Me.CancelCurrentPanelLoad()
    Me.panelLoadThread = New Thread(Sub() Me.ApplyTextSearchFilterThread(value))
    Me.panelLoadThread.Start()
  End Sub
  ''' <summary>
  ''' The text the list is narrowed to (ApplyTextSearchFilter); Nothing or empty lists every
  ''' source file. Kept across loads and reloads.
  ''' </summary>
  Private textSearchFilter As String = Nothing

  ''' <summary>
  ''' The artwork flag and the source files are set after the wait, so a finishing load never sees
  ''' them change. A Nothing list becomes an empty array, which shows an empty panel.
  ''' </summary>
  Private Sub LoadFilesThread(ByVal sourceFiles As List(Of MediaFile), ByVal state As PanelState, ByVal completionHandler As MethodInvoker, ByVal sourceFilesFiltered As Boolean, ByVal synchronousArtworkRetrieval As Boolean)
    Me.WaitPreviousPanelLoadCompletion()
    Me.synchronousArtworkRetrieval = synchronousArtworkRetrieval
    mediaGrid.SetSourceFiles(If(sourceFiles Is Nothing, New MediaFile() {}, sourceFiles.ToArray()), sourceFilesFiltered)
    Me.BuildAndShowPanel(True, state, completionHandler)
  End Sub

  ''' <summary>
  ''' The grid state is captured after the wait, so the view restored is the one the previous load
  ''' left.
  ''' </summary>
  Private Sub ReloadPanelThread(ByVal completionHandler As MethodInvoker)
    Me.WaitPreviousPanelLoadCompletion()
    Me.BuildAndShowPanel(True, mediaGrid.GetState(), completionHandler)
  End Sub

  Private Sub ApplyTextSearchFilterThread(ByVal value As String)
    Me.WaitPreviousPanelLoadCompletion()
    Me.textSearchFilter = value
    ' The files are already sorted; only the rows change.
    Me.BuildAndShowPanel(False, Nothing, Nothing)
  End Sub

  ''' <summary>
  ''' Sorts the source files (when asked), builds the rows of those that pass the text filter
  ''' and shows them, all on the list's own thread (sorting and building clear the shown rows,
  ''' which the window may be painting), then calls the completion handler there.
  ''' </summary>
  Private Sub BuildAndShowPanel(ByVal sort As Boolean, ByVal state As PanelState, ByVal completionHandler As MethodInvoker)
    ' The order matters: sorting comes before the filtered row build so rows follow the new order,
    ' ShowPanel needs the built rows, and the completion handler runs last.
    Dim show As MethodInvoker = Sub()
                                  If sort Then mediaGrid.ApplySorting()
                                  mediaGrid.BuildTextFilteredPanel(Me.textSearchFilter)
                                  mediaGrid.ShowPanel(state)
                                  If completionHandler IsNot Nothing Then completionHandler.Invoke()
                                End Sub
    ' Invoke blocks until show returns, so the worker thread lives until the panel is shown. With
    ' no handle yet, or when already on the list's thread, show runs directly on the calling
    ' thread.
    If Me.IsHandleCreated AndAlso Me.InvokeRequired Then
      Me.Invoke(show)
    Else
      show.Invoke()
    End If
  End Sub

  Public Function GetFileSummary() As String
    Return mediaGrid.GetFileSummary(True)
  End Function
  Public Overridable Function Find(ByVal text As String, Optional ByVal startFromSelected As Boolean = False, Optional ByVal searchType As DataType = DataType.String) As Boolean Implements IMediaFileGrid.Find
    Return mediaGrid.Find(text, startFromSelected, searchType)
  End Function

  ''' <summary>
  ''' Mood and Occasion cells edit in a combo box and every other field in a text box. OnBeforeEdit
  ''' casts the input control to match.
  ''' </summary>
  Protected Overrides Sub OnQueryEditAllowed(ByVal e As Controls.CancelListViewSubItemEventArgs)
    Dim fieldCode As TagCode = Me.GetFieldCode(e.ColumnIndex)

    e.EditWithComboxBox = (fieldCode = TagCode.Mood OrElse fieldCode = TagCode.Occasion)
  End Sub
  ''' <summary>
  ''' Any editing needs an unlocked application, exactly one selected file and a selectable row.
  ''' Bookmark lists allow only Comment and the two playback times and skip the checks that follow.
  ''' </summary>
  Protected Overrides Sub OnBeforeEdit(ByVal e As Controls.EditEventArgs)
    Dim files As List(Of MediaFile) = mediaGrid.SelectedFiles
    Dim fieldCode As TagCode = Me.GetFieldCode(e.ColumnIndex)

    If MusicBee.Settings.EnvironmentSettings.ApplicationLocked OrElse Not files.Count = 1 OrElse Not mediaGrid.IsRowSelectable(e.ItemIndex) Then
      e.Cancel = True
      Return
    End If

    If Me.Settings.ContentLocation.Type = ContentType.Bookmarks Then
      e.Cancel = fieldCode <> TagCode.Comment AndAlso fieldCode <> TagCode.PlaybackStartTime AndAlso fieldCode <> TagCode.PlaybackEndTime
      Return
    End If

    ' AndAlso binds tighter than OrElse, so the write check applies only to files that exist. A
    ' missing file is not refused for lack of write access.
    If MusicBee.Settings.GuiSettings.DisableInPlaceEditing OrElse MusicBeeMain.IsTagEditorVisible OrElse Not (updateableFields.Contains(fieldCode)) OrElse
    files(0).IsVirtualFile OrElse files(0).Exists AndAlso Not files(0).IsFileWriteable OrElse
    MusicBeeApplication.DialogWindows.IsTagEditorOpen Then
      e.Cancel = True
      Return
    End If

    Dim selected As String

    ' The combo's current text is saved and put back because its items are cleared and refilled
    ' from the reference list for the field.
    If fieldCode = TagCode.Mood OrElse fieldCode = TagCode.Occasion Then
      Dim inputControl As ComboBox = DirectCast(e.InputControl, ComboBox)
      selected = inputControl.Text

      inputControl.BeginUpdate()
      inputControl.Clear()
      inputControl.AddItems(ReferenceData.List(fieldCode))
      inputControl.EndUpdate()

      inputControl.Text = selected

    Else
      Dim inputControl As TextBox = DirectCast(e.InputControl, TextBox)

      ' The genre cell starts with all of the file's genres combined, so a multi-genre file is
      ' edited as a whole list.
      If fieldCode = TagCode.Genre Then
        inputControl.Text = StringHelper.GetCombinedValue(files(0).GetTagValues(TagCode.Genres), True)
      End If

      ' Suggestions come from the library's distinct values for this field and allow several
      ' values in one cell.
      inputControl.AutoCompleteItems = Library.GetDistinctValues(fieldCode)
      inputControl.AutoCompleteMultiValue = True
      inputControl.AutoCompleteAutoClose = True
      inputControl.AutoCompleteMode = AutoCompleteMode.Suggest
      inputControl.AutoCompleteNames = (fieldCode = TagCode.Artist OrElse fieldCode = TagCode.AlbumArtist OrElse fieldCode = TagCode.Album)
    End If
  End Sub
  ''' <summary>
  ''' Base handling runs first. Nothing is saved when the edit was cancelled or unchanged, or when
  ''' no file is selected.
  ''' </summary>
  Protected Overrides Sub OnAfterEdit(ByVal e As EditEventArgs)
    MyBase.OnAfterEdit(e)

    Try
      Dim file As MediaFile = mediaGrid.SelectedFile

      If e.Cancel OrElse Not e.IsChanged OrElse file Is Nothing Then Return
      Dim fieldCode As TagCode = Me.GetFieldCode(e.ColumnIndex)

      ' Bookmark edits are stored through BookmarksManager rather than saved to the media file. An
      ' empty time clears the field, while text TimePoint cannot parse leaves it unchanged, yet
      ' the bookmark is still updated.
      If Me.Settings.ContentLocation.Type = ContentType.Bookmarks Then
        Select Case fieldCode
          Case TagCode.Comment
            file(TagCode.Comment) = e.TextAfter
          Case TagCode.PlaybackStartTime, TagCode.PlaybackEndTime
            If e.TextAfter.Length = 0 Then
              file(fieldCode) = ""
            Else
              Dim parsedTime As New TimePoint
              If TimePoint.TryParse(e.TextAfter, parsedTime) Then
                file(fieldCode) = CStr(parsedTime.MilliSeconds)
              End If
            End If
        End Select

        BookmarksManager.UpdateBookmark(file)
        Return
      End If

      ' The clone is edited and saved, so the listed file is not altered directly. The save info
      ' gets a batch id from TagUndoManager under "Edit".
      file = file.Clone
      Dim fileSaveInfo As New FileSaveInformation(file, TagUndoManager.GetNextBatchId("Edit"))

      ' Text that splits into one value or none goes into Genre as typed and clears GenreSplits.
      ' For three values, the first goes into Genre and all three, recombined, into GenreSplits.
      If fieldCode = TagCode.Genre OrElse fieldCode = TagCode.Genres Then
        Dim genres As String() = StringHelper.GetSplitValues(e.TextAfter)

        If genres.Length <= 1 Then
          file(TagCode.Genre) = e.TextAfter
          file(TagCode.GenreSplits) = ""
        Else
          file(TagCode.Genre) = genres(0)
          file(TagCode.GenreSplits) = StringHelper.GetCombinedValue(genres)
        End If
      Else
        file(fieldCode) = e.TextAfter
      End If

      ' After saving, the edited clone and field are announced to the application. Any exception
      ' is shown as an information message instead of escaping the edit.
      FileManager.SaveFile(fileSaveInfo, True)
      MusicBeeApplication.OnNotifyFilesUpdated(New MediaFile() {file}, fieldCode, False)

      Me.Focus()

    Catch ex As Exception
      ConfirmationDialog.ShowInformation(ex.Message)
    End Try
  End Sub
  Public Sub RemoveSelectedFilesFromQueue()
    mediaGrid.RemoveSelectedFilesFromQueue()
  End Sub
  Public Sub ToggleSelectedFilesSkip()
    mediaGrid.ToggleSelectedFilesSkip()
  End Sub

  ''' <summary>
  ''' Thumbnail lists have no columns, so the result there is always -1. Otherwise it is the first
  ''' column whose field matches.
  ''' </summary>
  Public Function GetColumnIndex(ByVal field As TagCode) As Integer
    If Me.Settings.ListType <> MediaListType.Thumbnail Then
      For i As Integer = 0 To Me.Settings.Fields.Length - 1
        If Me.Settings.Fields(i).Code = field Then Return i
      Next
    End If
    Return -1
  End Function
  ''' <summary>
  ''' The inverse of GetColumnIndex. An out-of-range index or a thumbnail list gives TagCode.None.
  ''' </summary>
  Protected Function GetFieldCode(ByVal columnIndex As Integer) As TagCode
    If Me.Settings.ListType <> MediaListType.Thumbnail AndAlso columnIndex >= 0 AndAlso columnIndex < Me.Settings.Fields.Length Then
      Return Me.Settings.Fields(columnIndex).Code
    End If
    Return TagCode.None
  End Function

  ''' <summary>
  ''' A left click with the default cursor on the Artwork column (large album-and-tracks with text
  ''' on the right) or the StatusAlert column (all other lists) toggles select-all. Focus moves to
  ''' the grid first.
  ''' </summary>
  Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
    MyBase.OnMouseDown(e)

    If e.Button = Windows.Forms.MouseButtons.Left AndAlso Cursor Is Cursors.Default Then
      Dim clickField As TagCode

      If Me.Settings.ListType = MediaListType.LargeAlbumAndTracks AndAlso Me.Settings.AlbumAndTracksLayout.TextOnRight Then
        clickField = TagCode.Artwork
      Else
        clickField = TagCode.StatusAlert
      End If

      If Me.GetFieldCode(Me.GetColumnAtPoint(e.Location, False)) = clickField Then
        grid.Focus()
        SelectAll(Not AllSelected)
      End If
    End If
  End Sub
  Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
    MyBase.OnMouseClick(e)
    ' The menu is built once, on first use, but its items are re-initialised before every showing.
    If e.Button = Windows.Forms.MouseButtons.Right AndAlso Me.AllowHeaderRightClick Then
      If contextMenu Is Nothing Then Me.CreateContextMenu()
      InitialiseContextMenu()
      contextMenu.Show(Me, e.Location)
    End If
  End Sub
  ''' <summary>
  ''' Subclasses may override this. ContextMenuCreated lets handlers add their own items to the new
  ''' menu.
  ''' </summary>
  Protected Overridable Sub CreateContextMenu()
    contextMenu = New CustomContextMenuStrip
    autoSizeContextMenuItem = New CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.ASAC", "Auto Size All Columns"), AddressOf Me.autoSizeContextMenuItem_Click)
    keepColumnsSizedMenuItem = New CustomToolStripMenuItem(Localisation.GetTranslation("Main.msg.KeCoSToPl", "Keep Columns Sized to Panel"), AddressOf Me.keepColumnsSizedMenuItem_Click)

    setFieldsMenuItem = New CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.DispFields", "Set Displayed Fields") & "...", AddressOf Me.setFieldsMenuItem_Click)

    contextMenu.Items.AddRange(New ToolStripItem() {Me.keepColumnsSizedMenuItem, Me.autoSizeContextMenuItem, New System.Windows.Forms.ToolStripSeparator(), setFieldsMenuItem})

    RaiseEvent ContextMenuCreated(contextMenu)
  End Sub
  ''' <summary>
  ''' AutoFitColumns is a global setting that can change elsewhere, so the tick is refreshed at each
  ''' showing.
  ''' </summary>
  Protected Overridable Sub InitialiseContextMenu()
    Me.keepColumnsSizedMenuItem.Checked = MusicBee.Settings.GuiSettings.AutoFitColumns
    RaiseEvent ContextMenuInitialising(contextMenu)
  End Sub
  ''' <summary>
  ''' Resets each field to its default width, then lets the grid fit them. Exceptions: a StatusAlert
  ''' column that holds the star rating (large album view, text on right) gets 160 scaled px, with a
  ''' minimum of the star size plus 42. Rank in the large album view and Artwork in the small one
  ''' are zeroed.
  ''' </summary>
  Private Sub autoSizeContextMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
    Dim highlightField As Field = Nothing

    For Each f As Field In Me.Settings.Fields

      If f.Code = TagCode.StatusAlert AndAlso Me.Settings.ListType = MediaListType.LargeAlbumAndTracks AndAlso Me.Settings.AlbumAndTracksLayout.TextOnRight Then
        f.Width = Display.GetDpiScaledWidth(160)
        f.MinimumWidth = StarRating.FixedSize.Width + Display.GetDpiScaledWidth(42)
        f.MaximumWidth = Integer.MaxValue

      ElseIf f.Code = TagCode.Highlight Then
        highlightField = f
        ' The Highlight minimum is 12 px, or icon size plus 4 when any active rule has an icon. It
        ' drops back to 7 px after fitting.
        f.MinimumWidth = Display.DpiScaledPx(12)
        For i As Integer = 0 To HighlightingRulesManager.ActiveFileRules.Length - 1
          If Not String.IsNullOrEmpty(HighlightingRulesManager.ActiveFileRules(i).IconFilename) Then
            f.MinimumWidth = Display.IconSize + Display.DpiScaledPx(4)
          End If
        Next

      ElseIf (f.Code = TagCode.Rank AndAlso Me.Settings.ListType = MediaListType.LargeAlbumAndTracks) OrElse _
      (f.Code = TagCode.Artwork AndAlso Me.Settings.ListType = MediaListType.SmallAlbumAndTracks) Then
        f.Width = 0

      Else
        f.Width = Fields.GetValue(f.Code).Width
      End If
    Next

    mediaGrid.AutoSizeToWidth(Me.Settings.Fields)

    If highlightField IsNot Nothing Then
      highlightField.MinimumWidth = Display.DpiScaledPx(7)
    End If

    ' The fitted widths are copied to the matching columns, both as shown width and unconstrained
    ' width.
    For i As Integer = 0 To Me.Settings.Fields.Length - 1
      Dim fieldWidth As Integer = Me.Settings.Fields(i).Width

      If Me.Columns(i).Width <> fieldWidth Then Me.Columns(i).Width = fieldWidth
      Me.Columns(i).UnconstrainedWidth = fieldWidth
    Next

    If Me.Settings.ListType = MediaListType.LargeAlbumAndTracks Then mediaGrid.RefitAlbumAndTracksArtwork()

    ' Without auto-fit the horizontal scroll bar is recalculated. With auto-fit, a scroll bar that
    ' is still visible gets a scroll width equal to the client width.
    If Not MusicBee.Settings.GuiSettings.AutoFitColumns Then
      Me.RefitHorizontalScrollBar()

    ElseIf grid.ScrollBarVisible(ScrollOrientation.HorizontalScroll) Then
      grid.AutoScrollSize = New Size(grid.ClientSize.Width, Me.ItemCount)
    End If

    Me.UpdateDefaultSettings()
    Me.Invalidate(True)
  End Sub
  ''' <summary>
  ''' menu starts as Nothing and is returned as it stands after ContextMenuBeforeCreate has been
  ''' raised with it.
  ''' </summary>
  Private Function OnGridContextMenuBeforeCreate() As Controls.CustomContextMenuStrip
    Dim menu As Controls.CustomContextMenuStrip = Nothing

    RaiseEvent ContextMenuBeforeCreate(menu)

    Return menu
  End Function
  ''' <summary>
  ''' An empty hook here, called after auto-sizing so subclasses can store the new widths.
  ''' </summary>
  Protected Overridable Sub UpdateDefaultSettings()
  End Sub
  ''' <summary>
  ''' Flips the global auto-fit setting, reconfigures and repaints this list, then tells the main
  ''' window.
  ''' </summary>
  Private Sub keepColumnsSizedMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
    MusicBee.Settings.GuiSettings.AutoFitColumns = Not MusicBee.Settings.GuiSettings.AutoFitColumns
    Me.UpdateConfiguration()

    Me.Invalidate(True)

    MusicBeeMain.OnColumnAutoSizeChanged()
  End Sub
  Protected Sub setFieldsMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
    ' Places the field selector 150 font-scaled px to the left of the mouse.
    SetDisplayedFields(Me.PointToClient(Control.MousePosition).X - Display.GetFontScaledWidth(150))
  End Sub
  ''' <summary>
  ''' Builds the selectable fields: the ticked flag only in the main window or now playing, and Rank
  ''' for playlists outside the large album view or in no container or the compact player, followed
  ''' by all display fields. The add, remove and move callbacks each return the refreshed ticked
  ''' list, along with a fixed set of eleven codes.
  ''' </summary>
  Protected Sub SetDisplayedFields(ByVal x As Integer)
    Dim fieldList As New List(Of Field)
    If (Me.containerId = PanelContainer.MainApplication OrElse Me.Settings.ContentLocation.Type = ContentType.NowPlaying) Then fieldList.Add(Fields.GetValue(TagCode.FileTickedFlag))

    Dim rank As Field = Fields.GetValue(TagCode.Rank)

    If Me.Settings.ContentIsPlaylist AndAlso Not Me.Settings.ListType = MediaListType.LargeAlbumAndTracks Then
      fieldList.Add(rank)
    ElseIf containerId = PanelContainer.None OrElse containerId = PanelContainer.CompactPlayer Then
      fieldList.Add(rank)
    End If

    fieldList.AddRange(Fields.GetValues(FieldOperations.Display, True))
    ' Two font heights plus 8 px below the header.
    Dim screenPoint As Point = PointToScreen(New Point(x, Me.HeaderHeight + Display.DefaultFontHeight * 2 + 8))

    FieldSelector.SelectFields(MusicBeeApplication.ActiveWindow, screenPoint, Localisation.GetTranslation("Main.menu.DispFields", "Set Displayed Fields"), fieldList, New TagCode() {TagCode.Album, TagCode.AlbumArtist, TagCode.Artist, TagCode.DiscAndTrackNo, TagCode.FileBitrate, TagCode.FileDuration, TagCode.FilePlayCount, TagCode.Genre, TagCode.Rating, TagCode.Title, TagCode.Year}, GetTickedFields, AddressOf Me.SelectFieldsAdd, AddressOf Me.SelectFieldsRemove, AddressOf Me.SelectFieldsMove, Nothing)
  End Sub
  ''' <summary>
  ''' Lists ticked fields in a fixed order: Artwork, plus Album when the large album view has text
  ''' on the right, then the ticked flag, then Rank, then the remaining columns in column order.
  ''' Codes already handled, plus None and StatusAlert, are skipped in the final loop.
  ''' </summary>
  Private Function GetTickedFields() As TagCode()
    Dim tickedFields As New List(Of TagCode)

    If Me.GetColumnIndex(TagCode.Artwork) <> -1 Then
      tickedFields.Add(TagCode.Artwork)

      If Me.Settings.ListType = MediaListType.LargeAlbumAndTracks AndAlso Me.Settings.AlbumAndTracksLayout.TextOnRight Then
        tickedFields.Add(TagCode.Album)
      End If
    End If

    If containerId = PanelContainer.MainApplication OrElse Me.Settings.ContentLocation.Type = ContentType.NowPlaying Then
      If Me.GetColumnIndex(TagCode.FileTickedFlag) <> -1 Then tickedFields.Add(TagCode.FileTickedFlag)
    End If

    Dim rankColumnIndex As Integer = Me.GetColumnIndex(TagCode.Rank)

    If Me.Settings.ContentIsPlaylist AndAlso Not Me.Settings.ListType = MediaListType.LargeAlbumAndTracks Then
      ' In no container, Rank is always ticked for playlists even without a Rank column. Every
      ' other case requires the column.
      Select Case containerId
        Case PanelContainer.None
          tickedFields.Add(TagCode.Rank)
        Case PanelContainer.NowPlayingAssistant
          If rankColumnIndex <> -1 Then tickedFields.Add(TagCode.Rank)
        Case PanelContainer.MainApplication
          If Me.Settings.ContentLocation.Type = ContentType.NowPlaying Then
            If rankColumnIndex <> -1 Then tickedFields.Add(TagCode.Rank)
          ElseIf Me.Settings.ContentView.CustomViewName IsNot Nothing OrElse _
          TypeOf Me.Settings.ContentSourceFolder Is PlaylistInfo AndAlso DirectCast(Me.Settings.ContentSourceFolder, PlaylistInfo).AllowCustomFields Then
            If rankColumnIndex <> -1 Then tickedFields.Add(TagCode.Rank)
          Else
            If rankColumnIndex <> -1 Then tickedFields.Add(TagCode.Rank)
          End If
      End Select
    ElseIf containerId = PanelContainer.None OrElse containerId = PanelContainer.CompactPlayer Then
      If rankColumnIndex <> -1 Then tickedFields.Add(TagCode.Rank)
    End If

    For i As Integer = 0 To Me.Settings.Fields.Length - 1
      Dim fieldCode As TagCode = Me.Settings.Fields(i).Code

      Select Case fieldCode
        Case TagCode.None, TagCode.StatusAlert, TagCode.Artwork, TagCode.Rank, TagCode.FileTickedFlag
          Continue For
        Case Else
          tickedFields.Add(fieldCode)
      End Select
    Next

    Return tickedFields.ToArray
  End Function
  ''' <summary>
  ''' Rank goes right after the ticked flag column, at 1 or 2. In the now playing assistant it is
  ''' sized rather than inserted. The ticked flag goes at 2 in the large album view and at 1
  ''' otherwise.
  ''' </summary>
  Private Function SelectFieldsAdd(ByVal addedField As TagCode, ByVal toIndex As Integer) As TagCode()
    Select Case addedField
      Case TagCode.Rank
        Dim filetickedColumnIndex As Integer = Me.GetColumnIndex(TagCode.FileTickedFlag)

        Select Case containerId
          Case PanelContainer.None
            Me.InsertColumn(1, TagCode.Rank)
          Case PanelContainer.NowPlayingAssistant
            Me.SetRankingColumnWidth(Me.ItemCount, True)
          Case PanelContainer.MainApplication
            Me.InsertColumn(If(filetickedColumnIndex = -1, 1, 2), TagCode.Rank)
            Me.SetRankingColumnWidth(Me.fileCount, True)
          Case Else
            Me.InsertColumn(If(filetickedColumnIndex = -1, 1, 2), TagCode.Rank)
            Me.SetRankingColumnWidth(Me.fileCount, True)
        End Select

      Case TagCode.FileTickedFlag
        Me.InsertColumn(If(Me.Settings.ListType = MediaListType.LargeAlbumAndTracks, 2, 1), TagCode.FileTickedFlag)

      Case Else
        ' -1 appends. In the large album view the target gains 1 if a Rank column exists, is
        ' raised above the minimum, then loses 1. Example: Rank present, minimum 2, target 1
        ' becomes 2, then 3, then 2.
        If toIndex = -1 Then
          toIndex = Me.Settings.Fields.Length
        ElseIf Me.Settings.ListType = MediaListType.LargeAlbumAndTracks Then
          If Me.GetColumnIndex(TagCode.Rank) <> -1 Then toIndex += 1
          If toIndex <= Me.GetMinimumColumnIndex() Then toIndex = Me.GetMinimumColumnIndex() + 1
          toIndex -= 1
        ElseIf toIndex < Me.GetMinimumColumnIndex() Then
          toIndex = Me.GetMinimumColumnIndex()
        End If

        Me.InsertColumn(toIndex, addedField)
    End Select

    ' Without auto-fit the list is simply repainted. With auto-fit, only the large album artwork
    ' is refitted.
    If Not Me.AutoFit Then
      Me.Invalidate(True)
    ElseIf Me.Settings.ListType = MediaListType.LargeAlbumAndTracks Then
      mediaGrid.RefitAlbumAndTracksArtwork()
    End If

    Return Me.GetTickedFields()
  End Function
  ''' <summary>
  ''' Does nothing if the field is already a column. Artwork always goes to index 0 and is skipped
  ''' when albums are consolidated. Sort indices at or after the insertion point move up by one, and
  ''' autoFitDone is cleared so the next fit recomputes.
  ''' </summary>
  Protected Sub InsertColumn(ByVal columnIndex As Integer, ByVal field As TagCode)
    If GetColumnIndex(field) <> -1 Then Return

    If field = TagCode.Artwork Then
      If Me.Settings.ConsolidateAlbums Then Return
      columnIndex = 0
    End If

    Array.Resize(Settings.Fields, Settings.Fields.Length + 1)

    For i As Integer = Settings.Fields.Length - 1 To columnIndex + 1 Step -1
      Settings.Fields(i) = Settings.Fields(i - 1)
    Next

    For i As Integer = 0 To Me.SortColumns.Length - 1
      If SortColumns(i).ColumnIndex >= columnIndex Then SortColumns(i).ColumnIndex += 1
    Next

    Settings.Fields(columnIndex) = Fields.GetValue(field)
    autoFitDone = False
    OnFieldsConfigurationChanged()
    If Not AutoFit Then RefitHorizontalScrollBar()
  End Sub
  ''' <summary>
  ''' In the now playing assistant Rank is hidden through its width (-1) instead of being removed.
  ''' </summary>
  Private Function SelectFieldsRemove(ByVal removedField As TagCode) As TagCode()
    Select Case removedField
      Case TagCode.Rank
        Select Case containerId
          Case PanelContainer.None
            Me.RemoveColumn(TagCode.Rank)
          Case PanelContainer.NowPlayingAssistant
            Me.SetRankingColumnWidth(-1, True)
          Case PanelContainer.MainApplication
            Me.RemoveColumn(TagCode.Rank)
          Case Else
            Me.RemoveColumn(TagCode.Rank)
        End Select
      Case Else
        Me.RemoveColumn(removedField)
    End Select

    If Not Me.AutoFit Then
      Me.Invalidate(True)
    ElseIf Me.Settings.ListType = MediaListType.LargeAlbumAndTracks Then
      mediaGrid.RefitAlbumAndTracksArtwork()
    End If

    Return Me.GetTickedFields()
  End Function
  ''' <summary>
  ''' Artwork cannot be removed from the large album view, and an absent field does nothing. With 5
  ''' fields, removing index 2 turns sort index 3 into 2 while sort index 2 stays at 2. Removing
  ''' index 4 turns sort index 4 into 3.
  ''' </summary>
  Protected Sub RemoveColumn(ByVal field As TagCode)
    If field = TagCode.Artwork AndAlso Me.Settings.ListType = MediaListType.LargeAlbumAndTracks Then
      ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Main.msg.YcrAftAaTv", "You cannot remove Artwork from the Album and Tracks view."))
      Return
    End If
    Dim columnIndex As Integer = Me.GetColumnIndex(field)
    If columnIndex = -1 Then Return

    For i As Integer = columnIndex To Settings.Fields.Length - 2
      Settings.Fields(i) = Settings.Fields(i + 1)
    Next

    For i As Integer = 0 To SortColumns.Length - 1
      If SortColumns(i).ColumnIndex = columnIndex Then
        If SortColumns(i).ColumnIndex = Settings.Fields.Length - 1 Then SortColumns(i).ColumnIndex -= 1
      ElseIf SortColumns(i).ColumnIndex > columnIndex Then
        SortColumns(i).ColumnIndex -= 1
      End If
    Next

    Array.Resize(Settings.Fields, Settings.Fields.Length - 1)
    autoFitDone = False
    OnFieldsConfigurationChanged()
    If Not AutoFit Then RefitHorizontalScrollBar()
  End Sub
  ''' <summary>
  ''' -1 means the last index. The large album view adjusts the target for text on the right and for
  ''' a Rank column. Only a move with both positions at or above the minimum is applied; otherwise
  ''' the list is just repainted.
  ''' </summary>
  Private Function SelectFieldsMove(ByVal movedField As TagCode, ByVal toIndex As Integer) As TagCode()
    If toIndex = -1 Then
      toIndex = Me.Settings.Fields.Length - 1
    Else
      If Me.Settings.ListType = MediaListType.LargeAlbumAndTracks Then
        If Me.Settings.AlbumAndTracksLayout.TextOnRight AndAlso toIndex >= 2 Then toIndex -= 1
        If Me.GetColumnIndex(TagCode.Rank) <> -1 Then toIndex += 1
      End If
    End If

    Dim columnIndex As Integer = Me.GetColumnIndex(movedField)
    Dim minColumnIndex As Integer = Me.GetMinimumColumnIndex()

    If columnIndex >= minColumnIndex AndAlso toIndex >= minColumnIndex Then
      ' Sort orders are captured by field before the shuffle. After it, each sort column's index
      ' is found again by its field.
      Dim sortOrders As List(Of FieldSortOrder) = Me.SortFields
      Dim movedFieldInfo As Field = Me.Settings.Fields(columnIndex)

      ' Shifting left then right places the field. For fields A,B,C,D, moving B from 1 to 3 gives
      ' A,C,D,D, then A,C,D,B.
      For i As Integer = columnIndex To Me.Settings.Fields.Length - 2
        Me.Settings.Fields(i) = Me.Settings.Fields(i + 1)
      Next

      For i As Integer = Me.Settings.Fields.Length - 1 To toIndex + 1 Step -1
        Me.Settings.Fields(i) = Me.Settings.Fields(i - 1)
      Next

      Me.Settings.Fields(toIndex) = movedFieldInfo

      For i As Integer = 0 To Me.SortColumns.Length - 1
        Me.SortColumns(i).ColumnIndex = Me.GetColumnIndex(sortOrders(i).Field)
      Next

      OnFieldsConfigurationChanged()
    End If

    Me.Invalidate(True)

    Return Me.GetTickedFields()
  End Function
  ''' <summary>
  ''' None removes the Artwork column. Small and Medium are stored in the global main-panel setting.
  ''' An existing column is reloaded to draw at the new size; otherwise Artwork is inserted at index
  ''' 0.
  ''' </summary>
  Protected Sub SetPictureSize(ByVal newPictureSize As PictureSize)
    Select Case newPictureSize
      Case PictureSize.None
        Me.RemoveColumn(TagCode.Artwork)
        Return
      Case PictureSize.Small
        MusicBee.Settings.PanelConfiguration.MainPanel.PictureSize = PictureSize.Small
      Case PictureSize.Medium
        MusicBee.Settings.PanelConfiguration.MainPanel.PictureSize = PictureSize.Medium
    End Select

    If Me.GetColumnIndex(TagCode.Artwork) <> -1 Then
      Me.UpdateConfiguration()
      Me.ReloadPanel()
    Else
      Me.InsertColumn(0, TagCode.Artwork)
    End If
  End Sub
  ''' <summary>
  ''' The configuration is updated before the event is raised, so handlers see the new column
  ''' layout.
  ''' </summary>
  Protected Overridable Sub OnFieldsConfigurationChanged()
    Me.UpdateConfiguration()
    RaiseEvent FieldsConfigurationChanged(Me, EventArgs.Empty)
  End Sub
#End Region

End Class
