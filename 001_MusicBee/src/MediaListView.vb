' A list control that shows media files as columns or as thumbnails, handing display, selection
' and navigation to an inner MediaListViewGrid that the base constructor creates.
' UpdateConfiguration turns the Settings object into column headers, row height, sort order and
' colours. It then hands Settings to the inner grid and asks that grid to reconfigure, so Settings
' must be assigned before the first call. The rank column's width follows the file count, read
' from a table of measured widths that is built once per process. A background panel-load thread
' is tracked so that it can be aborted on dispose and a later load can wait for it to end.
Imports System.ComponentModel

Imports MusicBee.Controls
Imports MusicBee.Media


Partial Friend Class MediaListView
	Inherits ListView
	Implements IMediaFileGrid
	
	Public Event FilesLoaded As FilesLoadedEventHandler
	Public Event FilesDeleted As FilesDeletedEventHandler
	Public Shadows Event DragDrop As DragDropEventHandler
	Public Event ContextMenuBeforeCreate As ContextMenuBeforeCreateEventHandler
	Public Event ContextMenuCreated As ContextMenuCreatedEventHandler
	Public Event ContextMenuInitialising As ContextMenuInitialisingEventHandler
	Public StatusAlertFieldHandler As StatusAlertFieldHanlderDelegate = Nothing
	
	Public Settings As MediaListViewSettings = Nothing
	Public OverlayOpactity As Double = 0.4
	''' <summary>
	''' If its default fore colour is still empty when UpdateConfiguration runs, the theme's
	''' star-rating colours replace it.
	''' </summary>
	Public RatingsColors As ColorSet
	Public DisableLayoutReload As Boolean = False
	Public DisableInPanelDrag As Boolean = False
	Public EnableDragSidebarPopup As Boolean = False
	''' <summary>
	''' -1 means no override; any other value replaces the count passed to SetRankingColumnWidth,
	''' unless the rank column is hidden.
	''' </summary>
	Public FileCountOverride As Integer = -1
	''' <summary>
	''' CancelCurrentPanelLoad aborts panelLoadThread and moves it to lastPanelLoadThread, so
	''' WaitPreviousPanelLoadCompletion can join it until the abort finishes.
	''' </summary>
	Private panelLoadThread As Threading.Thread = Nothing, lastPanelLoadThread As Threading.Thread = Nothing
	''' <summary>
	''' linkedPlaylistsLoaded is set from the return value of the linkage load and again by its
	''' completion callback; linkedPlaylistsInvalidate asks that callback to repaint the grid once
	''' loading ends.
	''' </summary>
	Private linkedPlaylistsLoaded As Boolean = False, linkedPlaylistsInvalidate As Boolean = False
	
	Protected ReadOnly containerId As PanelContainer
	Protected ReadOnly mediaGrid As MediaListViewGrid
	Protected columnSortHandler As ColumnSortHandlerDelegate = AddressOf OnColumnSortChanging
	Protected synchronousArtworkRetrieval As Boolean
	Protected fileCount As Integer
	''' <summary>
	''' AutoFit as it stood at the end of the previous UpdateConfiguration, used to detect auto-fit
	''' being switched off so that fitted widths can be kept.
	''' </summary>
	Protected lastAutoFitValue As Boolean = False
	Protected contextMenu As CustomContextMenuStrip = Nothing
	Protected autoSizeContextMenuItem As CustomToolStripMenuItem
	Protected keepColumnsSizedMenuItem As CustomToolStripMenuItem
	Protected setFieldsMenuItem As CustomToolStripMenuItem
	
	''' <summary>
	''' Five entries, indexed 0 to 4, one per digit band of the file count.
	''' </summary>
	Private Shared ReadOnly preferredWidths(4) As Integer
	Private Shared ReadOnly updateableFields As New List(Of TagCode)
	
	' Width options for rank column
	Shared Sub New()
		' The string gains one "9" before each measurement, so index 0 measures "99" and index 4
		' measures "999999", each less 2 scaled pixels.
		Dim ranks As String = "9"
		For i As Integer = 0 To 4
			ranks &= "9"
			preferredWidths(i) = TextRendering.MeasureText(ranks, Fonts.Default).Width - Display.DpiScaledPx(2)
		Next
		
		' Keeps every update-capable field except play count, love/ban, album rating and any field
		' whose data type is a rating.
		For Each fieldInfo As Field In Media.Fields.GetValues(FieldOperations.Update, True)
			Select Case fieldInfo.Code
				Case TagCode.FilePlayCount, TagCode.RatingLoveBan, TagCode.RatingAlbum : Continue For
				Case Else : If Fields.GetDataType(fieldInfo.Code) = DataType.Rating Then Continue For
			End Select
			updateableFields.Add(fieldInfo.Code)
		Next
	End Sub
	
	''' <summary>
	''' Uses MediaListViewGrid as the grid type; the protected overload lets subclasses pass another
	''' type, which must still cast to MediaListViewGrid or the DirectCast throws.
	''' </summary>
	Public Sub New(containerId As PanelContainer, Optional classId As ControlClassId = ControlClassId.Control)
		MyBase.New(GetType(MediaListViewGrid), classId)
		
		Me.containerId = containerId
		Me.mediaGrid = DirectCast(Me.grid, MediaListViewGrid)
		CompleteNewInitialisation()
	End Sub
	
	Protected Sub New(containerId As PanelContainer, gridType As Type, classId As ControlClassId)
		MyBase.New(gridType, classId)
		
		Me.containerId = containerId
		Me.mediaGrid = DirectCast(Me.grid, MediaListViewGrid)
		CompleteNewInitialisation()
	End Sub

	Private Sub CompleteNewInitialisation()
		Me.AutoSize = True
		Me.AutoHideScrollBars = False
		Me.ScrollBars = System.Windows.Forms.ScrollBars.Both
		Me.RowColors = Global.MusicBee.Settings.CurrentTheme.Colors.FileListContent
		Me.AlternateRowColors = Global.MusicBee.Settings.CurrentTheme.Colors.Content(0).Body.AlternateRow
		Me.ShowBorders = False
		Me.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
		
		' The menu strip is owned here and disposed in Dispose.
		MyBase.ContextMenuStrip = New CustomContextMenuStrip()
	End Sub
	
	Protected Overrides Sub Dispose(disposing As Boolean)
		' The background load is aborted before the menus are disposed.
		CancelCurrentPanelLoad()
		If contextMenu IsNot Nothing Then contextMenu.Dispose()
		If MyBase.ContextMenuStrip IsNot Nothing Then MyBase.ContextMenuStrip.Dispose()
		MyBase.Dispose(disposing)
	End Sub
	
	Public Overrides Sub UpdateConfiguration(Optional reset As Boolean = False)
		MyBase.UpdateConfiguration(reset)
		
		' When auto-fit is being switched on, clearing autoFitDone makes FitColumns run further
		' down in this method. The compact player always auto-fits.
		If Not Me.AutoFit AndAlso Global.MusicBee.Settings.GuiSettings.AutoFitColumns Then autoFitDone = False
		Me.AutoFit = Global.MusicBee.Settings.GuiSettings.AutoFitColumns OrElse containerId = PanelContainer.CompactPlayer
		If reset Then autoFitDone = False
		
		' Thumbnail mode uses one untitled column as wide as the client area, with no fields, no
		' sorting and ranking by position.
		If Me.Settings.ListType = MediaListType.Thumbnail Then
			dragColumnStartIndex = 0
			ShowHeader = False
			
			Header.BottomPadding = Display.DpiScaledPx(1)
			AutoFit = True
			Me.Settings.RankUsingPosition = True
			
			Me.Settings.Fields = New Field(-1) {}
			Me.Columns = New ColumnHeader() {New ColumnHeader(Fields.GetValue(TagCode.None))}
			Me.Columns(0).Width = ClientSize.Width
			Me.Settings.SortColumns = New ColumnSortOrder(-1) {}
			Me.SortColumns = New ColumnSortOrder(-1) {}
			
			ItemHeight = MediaListView.GetCalculatedThumbItemHeight(Settings.CompressVerticalSpacing)
			
		Else
			' Column dragging starts after the fixed leading columns counted by
			' GetMinimumColumnIndex.
			dragColumnStartIndex = GetMinimumColumnIndex()
			ShowHeader = Not Me.Settings.HideHeader
			Header.BottomPadding = 0
			
			' Album consolidation survives only in the small album-and-tracks layout. There, a
			' leading artwork field is removed by shifting left and truncating, so [Artwork,
			' Album, Title] becomes [Album, Title].
			If Settings.ListType <> MediaListType.SmallAlbumAndTracks Then
				Me.Settings.ConsolidateAlbums = False
			End If
			
			
			' Settings.Fields must hold at least one entry here, because index 0 is read
			' unconditionally.
			If Settings.Fields(0).Code = TagCode.Artwork AndAlso Settings.ConsolidateAlbums Then
				Array.Copy(Settings.Fields, 1, Settings.Fields, 0, Settings.Fields.Length - 1)
				Array.Resize(Settings.Fields, Settings.Fields.Length - 1)
			End If

			' When auto-fit has just been turned off and the column count still matches, the
			' fitted widths become the stored fixed widths.
			If lastAutoFitValue AndAlso Not Me.AutoFit AndAlso Settings.Fields.Length = Me.Columns.Length Then
				' Save autosized columns
				For i As Integer = 0 To Me.Columns.Length - 1
					Settings.Fields(i).Width = Me.Columns(i).Width
					Settings.Fields(i).UnconstrainedWidth = Me.Columns(i).Width
				Next
			End If

			Dim newColumns(Settings.Fields.Length - 1) As ColumnHeader
			
			For i As Integer = 0 To Settings.Fields.Length - 1
				' A Playlists column starts the asynchronous load of playlist-file links, so its
				' cells can be filled once the callback fires.
				If Settings.Fields(i).Code = TagCode.Playlists Then
					linkedPlaylistsInvalidate = False
					linkedPlaylistsLoaded = Library.Playlists.LoadPlaylistFileLinkages(True, AddressOf LoadPlaylistFileLinkagesCompleted)
				End If
				
				newColumns(i) = New ColumnHeader(Settings.Fields(i))
			Next
			
			' Example at 100% scaling with a font height of 15 and RowPadding 0: 15 + 4 + 0 = 19.
			Dim rowHeight As Integer = Display.DefaultFontHeight + Display.DpiScaledPx(4) + Settings.RowPadding
			
			' Podcast artwork must be a square of size [thumb size] + 1 (see added empty column further below). 
			If Settings.ContentLocation.Type = ContentType.Podcast Then
				' The index skips a leading artwork column, so the podcast picture column is
				' always locked at icon size + 2.
				Dim columnWidth As Integer = Display.IconSize + Display.DpiScaledPx(2)
				Dim index As Integer = If(Settings.Fields(0).Code = TagCode.Artwork, 1, 0)
				
				newColumns(index).Width = columnWidth
				newColumns(index).MinimumWidth = columnWidth
				newColumns(index).MaximumWidth = columnWidth
			End If
			
			If Settings.Fields(0).Code = TagCode.Artwork Then
				
				Select Case Settings.ListType
					' Small layout hides the artwork (width 0). Radio rows fit 3 text lines at
					' medium picture size, else 2, and the artwork is square: (15+2)*3+4 = 55.
					' Otherwise medium gives rowHeight 45 and width 48, and other sizes give 19 +
					' 3 = 22.
					Case MediaListType.SmallAlbumAndTracks, MediaListType.LargeAlbumAndTracks : Dim artworkWidth As Integer
						If Settings.ListType = MediaListType.SmallAlbumAndTracks Then
							artworkWidth = 0
						ElseIf Settings.ContentLocation.Type = ContentType.Radio Then
							rowHeight = (Display.DefaultFontHeight + Display.DpiScaledPx(2)) * If(Global.MusicBee.Settings.PanelConfiguration.MainPanel.PictureSize = PictureSize.Medium, 3, 2) + Display.DpiScaledPx(4)
							artworkWidth = rowHeight
						Else
							If Global.MusicBee.Settings.PanelConfiguration.MainPanel.PictureSize = PictureSize.Medium Then
								rowHeight = Display.DefaultFontHeight * 3
								artworkWidth = rowHeight + Display.DpiScaledPx(3)
							Else
								artworkWidth = rowHeight + Display.DpiScaledPx(3)
							End If
						End If
						
						newColumns(0).Text = ""
						newColumns(0).MinimumWidth = artworkWidth
						newColumns(0).MaximumWidth = artworkWidth
						newColumns(0).Width = artworkWidth
				End Select
				
				' When the first field is artwork, a second field must exist, since column 1 is
				' configured unconditionally.
				Me.SetArtworkTextColumnWidth(newColumns(1))
			End If
			
			Me.Columns = newColumns
			' No refit here; fitting is decided once, further below.
			Me.SetRankingColumnWidth(fileCount, False)
			
			Me.ItemHeight = rowHeight
		End If
		
		' Showing the upcoming queue disables and clears sorting. The comparison with the inner
		' grid's previous Settings re-enables sorting only when that mode has just been left,
		' which is why mediaGrid.Settings is replaced only at the end.
		If Settings.NowPlayingShowUpcoming Then
			AllowColumnSorting = False
			Settings.SortOverride = DefinedSortOrder.None
			Settings.SortColumns = New ColumnSortOrder(-1) {}
		ElseIf Settings.NowPlayingShowUpcoming <> mediaGrid.Settings.NowPlayingShowUpcoming Then
			AllowColumnSorting = True
		End If
		
		SortColumns = Settings.SortColumns
		
		If Not Me.AutoFit Then
			autoFitDone = False
		ElseIf Me.AutoFit AndAlso Not autoFitDone Then
			FitColumns()
		End If
		lastAutoFitValue = AutoFit
		
		mediaGrid.RowColors = RowColors
		mediaGrid.Colors = RowColors
		mediaGrid.ResetScrollBarColors(ScrollBarColors)
		' Secondary star colours, when the theme gives none, are derived from the row colours.
		If RatingsColors.Default.ForeColor.IsEmpty Then
			RatingsColors = Global.MusicBee.Settings.CurrentTheme.Colors.Panel.StarRating
			If RatingsColors.Default.ForeColor2.IsEmpty Then
				RatingsColors.Default.ForeColor2 = RowColors.Default(0.1)
				RatingsColors.Highlight.ForeColor2 = RowColors.Highlight(0.1)
				RatingsColors.Lowlight.ForeColor2 = RowColors.Lowlight(0.1)
			End If
		End If
		mediaGrid.RatingsColors = RatingsColors
		' The allowed external drag-drop effects depend on the content type.
		Settings.ExternalFileDragDropEffect = FileHelper.GetAllowedFileOperations(Settings.ContentLocation.Type, False)
		
		If Not Me.AutoFit Then RefitHorizontalScrollBar()
		
		' Assigned last so the grid reconfigures against the finished columns and row height.
		mediaGrid.Settings = Settings
		mediaGrid.UpdateConfiguration(False)
	End Sub
	
	''' <summary>
	''' Base padding is 6 px when compressed or when no thumbnail is shown, 25 for large thumbnails
	''' and 12 otherwise. Each of the three left thumb fields then adds star height + 6 for ratings,
	''' or its font height. Example: medium, one text field at height 15 and one rating with star
	''' height 16 gives 12 + 15 + 22 = 49.
	''' </summary>
	Public Shared Function GetCalculatedThumbItemHeight(compressVerticalSpacing As Boolean) As Integer
		Dim thumbItemHeight As Integer = If(compressVerticalSpacing, Display.DpiScaledPx(6),
		                           If(Global.MusicBee.Settings.PanelConfiguration.PlayingTracks.SideBar.ThumbSize = PictureSize.None, Display.DpiScaledPx(6),
		                              If(Global.MusicBee.Settings.PanelConfiguration.PlayingTracks.SideBar.ThumbSize = PictureSize.Large, Display.DpiScaledPx(25), Display.DpiScaledPx(12))))
		
		For i As Integer = 0 To 2
			Dim thumbField As TagCode = Global.MusicBee.Settings.PanelConfiguration.PlayingTracks.SideBar.LeftThumbFields(i)
			If Not thumbField.Equals(TagCode.None) Then
				If Fields.GetDataType(thumbField) = DataType.Rating Then
					thumbItemHeight += StarRating.FixedSize.Height + Display.DpiScaledPx(6)
				Else
					Dim thumbFont As Font = Global.MusicBee.Settings.PanelConfiguration.PlayingTracks.SideBar.LeftThumbFonts(i)
					thumbItemHeight += If(thumbFont Is Nothing, Display.DefaultFontHeight, Display.GetFontHeight(thumbFont))
				End If
			End If
		Next
		
		Return thumbItemHeight
	End Function
	
	''' <summary>
	''' Repaints only if a repaint was requested and a window handle exists, then clears the request
	''' so it happens once.
	''' </summary>
	Private Sub LoadPlaylistFileLinkagesCompleted()
		linkedPlaylistsLoaded = True
		If linkedPlaylistsInvalidate AndAlso IsHandleCreated Then InvalidateGrid() : linkedPlaylistsInvalidate = False
	End Sub
	
	''' <summary>
	''' A finished or absent thread only clears lastPanelLoadThread. A live one is aborted but kept,
	''' because the abort need not have completed on return.
	''' </summary>
	Private Sub CancelCurrentPanelLoad()
		If panelLoadThread Is Nothing OrElse Not panelLoadThread.IsAlive Then lastPanelLoadThread = Nothing : Exit Sub
		lastPanelLoadThread = panelLoadThread
		panelLoadThread.Abort()
	End Sub
	
	''' <summary>
	''' Blocks the caller until the previously aborted load has ended, then forgets it.
	''' </summary>
	Private Sub WaitPreviousPanelLoadCompletion()
		If lastPanelLoadThread Is Nothing OrElse Not lastPanelLoadThread.IsAlive Then Exit Sub
		lastPanelLoadThread.Join()
		lastPanelLoadThread = Nothing
	End Sub
	
	Public Overloads Sub Clear(includeSourceFiles As Boolean)
		MyBase.Clear()
		' Repaints only when sort indicators were actually shown.
		If SortColumns.Length > 0 Then SortColumns = New ColumnSortOrder(-1) {} : Invalidate()
		fileCount = 0
		If includeSourceFiles Then mediaGrid.SetSourceFiles(Nothing, False)
	End Sub
			
	<DefaultValue(True)>
	Public Property AllowHeaderRightClick As Boolean = True
	
	Public Overrides Property Bounds As Rectangle
		Get
			Return MyBase.Bounds
		End Get
		Set(value As Rectangle)
			MyBase.Bounds = value				
		End Set
	End Property
	
	Protected Overrides ReadOnly Property HeaderColumnPadding As Padding
		Get
			' The header text gets a 1 px bottom inset and a right inset of 2 scaled px, offset by
			' the text padding.
			Return New Padding(0, 0, Display.DpiScaledPx(2) - TextRendering.TextPadding, Display.DpiScaledPx(1))
		End Get
	End Property

	''' <summary>
	''' Copies fitted widths into Settings.Fields and assumes the field array is at least as long as
	''' Columns. The large album-and-tracks layout also updates its picture size after a fit.
	''' </summary>
	Protected Overrides Sub OnAutoFitCompleted()
		If Settings.Fields IsNot Nothing AndAlso Settings.Fields.Length > 0 Then
			For i As Integer = 0 To Me.Columns.Length - 1
				Settings.Fields(i).Width = Me.Columns(i).Width
			Next
			If mediaGrid.Settings.ListType = MediaListType.LargeAlbumAndTracks Then mediaGrid.UpdatePictureSize()
		End If
	End Sub		
	
	''' <summary>
	''' Counts fixed leading columns from 1, adding one for an artwork column, one for a ticked-flag
	''' column and one if the column at that running index is Rank. For example, artwork plus rank
	''' gives 3.
	''' </summary>
	Private Function GetMinimumColumnIndex() As Integer
		Dim index As Integer = 1
		If GetColumnIndex(TagCode.Artwork) <> -1 Then index += 1
		If GetColumnIndex(TagCode.FileTickedFlag) <> -1 Then index += 1
		If GetFieldCode(index) = TagCode.Rank Then index += 1
		Return index
	End Function
	
	''' <summary>
	''' In the large layout with text on the right, the column is titled Album and has no upper
	''' width limit; it is widened to 135 scaled px when below its minimum. Otherwise it is an
	''' untitled column about icon-sized.
	''' </summary>
	Private Sub SetArtworkTextColumnWidth(column As ColumnHeader)
		If Settings.ListType = MediaListType.LargeAlbumAndTracks AndAlso Settings.AlbumAndTracksLayout.TextOnRight Then
			column.Text = Fields.GetDisplayTitle(TagCode.Album)
			column.MinimumWidth = StarRating.FixedSize.Width + Display.DpiScaledPx(6) + Display.IconSize
			If column.Width < column.MinimumWidth Then column.Width = Display.GetDpiScaledWidth(135)
			column.MaximumWidth = Integer.MaxValue
		Else
			column.Text = ""
			column.MinimumWidth = Display.IconSize - 1
			column.Width = Display.IconSize - 1
			column.MaximumWidth = Display.IconSize
		End If
	End Sub
	
	
	Public ReadOnly Property IsRankSorted() As Boolean
		Get
			Return mediaGrid.IsRankSortedAscending
		End Get
	End Property
	
	Private ReadOnly Property IsRankingColumnHidden() As Boolean
		Get
			' Hidden when ranks come from position and the content is not a playlist, or when the
			' layout is large album-and-tracks.
			Return Settings.RankUsingPosition AndAlso (Not Settings.ContentIsPlaylist OrElse Settings.ListType = MediaListType.LargeAlbumAndTracks)
		End Get
	End Property
	
	''' <summary>
	''' Picks the width of the digit band. For example, 2500 files uses preferredWidths(2), the
	''' width of "9999", and a hidden column gets 0 with no padding. Only the first Rank field is
	''' handled. Settings are always updated, but the column is left alone when its minimum already
	''' equals the width, and a refit happens only when both AutoFit and applyAutoFit are true.
	''' </summary>
	Public Sub SetRankingColumnWidth(fileCount As Integer, Optional applyAutoFit As Boolean = True)
		If Not isInitialised OrElse Settings.ListType = MediaListType.Thumbnail Then Exit Sub
		If IsRankingColumnHidden Then
			fileCount = -1
		ElseIf FileCountOverride <> -1 Then
			fileCount = FileCountOverride
		End If
		
		For i As Integer = 0 To Settings.Fields.Length - 1
			If Not Settings.Fields(i).Code = TagCode.Rank Then Continue For
			
			Dim column As ColumnHeader = Me.Columns(i)
			Dim rankWidth As Integer
			
			Select Case fileCount
				Case -1
					rankWidth = 0
				Case Is < 100
					rankWidth = preferredWidths(0)
				Case 100 To 999
					rankWidth = preferredWidths(1)
				Case 1000 To 9999
					rankWidth = preferredWidths(2)
				Case 10000 To 99999
					rankWidth = preferredWidths(3)
				Case Is > 99999
					rankWidth = preferredWidths(4)
			End Select
			
			If Me.ColumnPadding = Global.MusicBee.ColumnPadding.LeftAndRight AndAlso fileCount <> -1 Then rankWidth += Display.DpiScaledPx(6)
			
			Settings.Fields(i).Width = rankWidth
			Settings.Fields(i).UnconstrainedWidth = 0
			Settings.Fields(i).MinimumWidth = rankWidth
			Settings.Fields(i).MaximumWidth = rankWidth
			
			If column.MinimumWidth = rankWidth Then Exit For
			
			column.Width = rankWidth
			column.UnconstrainedWidth = 0
			column.MinimumWidth = rankWidth
			column.MaximumWidth = rankWidth
			
			If Not (AutoFit AndAlso applyAutoFit) Then Exit For
			FitColumns()
			Exit Sub
		Next
	End Sub
	
	
	Public Overrides ReadOnly Property Focused() As Boolean
		Get
			' Also counts as focused while the inner grid has focus.
			Return MyBase.Focused OrElse mediaGrid.Focused
		End Get
	End Property
	
	Public Overrides Property Visible As Boolean
		Get
			Return MyBase.Visible
		End Get
		Set(value As Boolean)
			MyBase.Visible = value
			' Showing the control moves focus into the inner grid.
			If value Then mediaGrid.Focus()
		End Set
	End Property
	
			
	''' <summary>
	''' Maps each sort column to its field code and skips columns with no field. In the large layout
	''' with text on the right, a StatusAlert sort is reported as an Album sort.
	''' </summary>
	Public ReadOnly Property SortFields() As List(Of FieldSortOrder)
		Get				
			Dim result As New List(Of FieldSortOrder)
			
			If SortColumns IsNot Nothing Then
				For Each sortOrder As ColumnSortOrder In SortColumns
					Dim field As TagCode = GetFieldCode(sortOrder.ColumnIndex)
					If field = TagCode.None Then Continue For
					
					If field.Equals(TagCode.StatusAlert) AndAlso
					   Settings.ListType = MediaListType.LargeAlbumAndTracks AndAlso Settings.AlbumAndTracksLayout.TextOnRight Then field = TagCode.Album
					
					result.Add(New FieldSortOrder(field, sortOrder.SortOrder))
				Next
			End If
			
			Return result
		End Get
	End Property
	
	Public ReadOnly Property ContentOrigin As ContentLocation Implements IMediaFileGrid.ContentOrigin
		Get
			Return Settings.ContentLocation
		End Get
	End Property
	
	Public ReadOnly Property DisplayedFileCount() As Integer
		Get
			Return mediaGrid.DisplayedFileCount
		End Get
	End Property
	
	Private Function GetDisplayedFiles() As ItemList(Of MediaFile) Implements IMediaFileGrid.GetDisplayedFiles
		Return mediaGrid.DisplayedFiles
	End Function
	
	Public Function GetSelectedFiles() As ItemList(Of MediaFile) Implements IMediaFileGrid.GetSelectedFiles
		Return mediaGrid.SelectedFiles
	End Function
	
	Private Function GetSelectedFilesForEditing() As ItemList(Of MediaFile) Implements IMediaFileGrid.GetSelectedFilesForEditing
		Return mediaGrid.GetSelectedFilesForEditing()
	End Function
	
	Public Function GetSelectedFilesForPlayback(action As PlayAction) As ItemList(Of MediaFile) Implements IMediaFileGrid.GetSelectedFilesForPlayback
		Return mediaGrid.GetSelectedFilesForPlayback(action)
	End Function
	
	Public Function GetSelectedIndices(indexType As SelectedIndexType) As Integer() Implements IMediaFileGrid.GetSelectedIndices
		Return mediaGrid.GetSelectedIndices(indexType)
	End Function				
	
	Public Function GetSelectedFileCount() As Integer Implements IMediaFileGrid.GetSelectedFileCount
		Return mediaGrid.SelectedIndices.Count
	End Function
	
	Public Sub SelectAll(Optional [set] As Boolean = True) Implements IMediaFileGrid.SelectAll
		mediaGrid.SelectAll([set])
		' Selection changed on the grid is followed by the control's own selection-changed
		' handling, with empty arguments.
		OnGridSelectedIndexChanged(New Global.MusicBee.Controls.SelectedIndexChangedEventArgs())
	End Sub
	
	Public Sub GotoTop()
		mediaGrid.VerticalScrollPosition = 0
	End Sub
	
	Public Function GotoFile(file As MediaFile) As Boolean
		Return mediaGrid.GotoFile(file)
	End Function		
	
	Public Function GotoNextFile(delta As Integer) As Boolean Implements IMediaFileGrid.GotoNextFile
		Return mediaGrid.GotoNextFile(delta)
	End Function
	
	Public Sub GotoPlayingTrack()
		mediaGrid.GotoPlayingTrack()
	End Sub
	
	Public Sub EnsureSelectedItemVisible() Implements IMediaFileGrid.EnsureSelectedItemVisible
		' Scrolls so that the row at SelectedIndex is visible.
		EnsureVisible(SelectedIndex)
	End Sub
	
	Public Function GetState() As PanelState
		Return mediaGrid.GetState(False)
	End Function
	
	Public Sub AddFile(file As MediaFile)
		mediaGrid.AddFile(file)
	End Sub
	
End Class
