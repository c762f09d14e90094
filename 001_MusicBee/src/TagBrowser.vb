' Shows a panel listing the distinct values of one tag (artists, albums, genres and so on) across
' a set of media files, with a count per value, optional group header rows, thumbnails and a play
' context menu. TagBrowser is a thin front that forwards calls to the nested TagBrowserList, which
' holds the files, the active filter and the built row array. Rows are built by RebuildRows,
' either directly through SetFilter or on a background thread through LoadItemsAsync and
' RefreshAsync, which then return to the UI thread through SetPendingRedraw. Painting and
' rebuilding share _rowsLock, and thumbnails load lazily while rows are painted. ApplyLayout must
' run before any rebuild, because it copies the tag settings that every other step reads.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Text
Imports System.Threading
Imports MusicBee.Media

''' <summary>
''' Front control that owns one TagBrowserList as its ListControl; every public call here forwards
''' to that list, and only ApplyLayout adds work of its own.
''' </summary>
Friend Class TagBrowser
	Inherits GridControlBase

	''' <summary>
	''' Raised from the list's right-click handler before the menu is shown; a handler can set
	''' Cancel to stop the menu, or clear it to allow one with no selection.
	''' </summary>
	Public Event ContextMenuOpening As ContextMenuOpeningHandler

	''' <summary>
	''' Settings copied down to the list on every ApplyLayout, so a change made here takes effect
	''' only after the next layout pass.
	''' </summary>
	Public _tagSelection As TagSettings2
	Public _isReady As Boolean = False
	Protected ReadOnly _displayMode As ViewKind
	''' <summary>
	''' Source of the files to drag; only the public constructor sets it, so instances made through
	''' the protected constructor offer no drag data (effects None).
	''' </summary>
	Protected ReadOnly _dragSource As IGridSource
	''' <summary>
	''' Same object as ListControl, cast once so the forwarding calls need no casts.
	''' </summary>
	Protected ReadOnly _tagList As TagBrowserList
	''' <summary>
	''' Appended after a separator when the context menu is first built; since the menu is built
	''' once, a change made after the first right-click is not picked up.
	''' </summary>
	Public _extraMenuItems As ToolStripItem()

	''' <summary>
	''' The base builds the list from the TagBrowserList type, so _tagList can be taken from
	''' ListControl straight away.
	''' </summary>
	Public Sub New(viewKind As ViewKind, Optional dragSource As IGridSource = Nothing)
		MyBase.New(GetType(TagBrowserList), PanelKind.ThumbnailBrowser)
		_displayMode = viewKind
		_dragSource = dragSource
		_tagList = DirectCast(ListControl, TagBrowserList)
		Initialise()
	End Sub

	''' <summary>
	''' For derived browsers that supply their own list type; that type must derive from
	''' TagBrowserList, or the DirectCast below throws.
	''' </summary>
	Protected Sub New(viewKind As ViewKind, listType As Type, Optional panelKind As PanelKind = PanelKind.Control)
		MyBase.New(listType, panelKind)
		_displayMode = viewKind
		_tagList = DirectCast(ListControl, TagBrowserList)
		Initialise()
	End Sub

	''' <summary>
	''' Sets a single owner-drawn column with no header, grid lines, resizing or reordering, and one
	''' selection at a time; only the column view gets compact mode.
	''' </summary>
	Private Sub Initialise()
		HeaderInfo.Indent = DisplayScale.ScaleTable(1)
		SetCompactMode(_displayMode = ViewKind.Column)
		' Integer division gives 8/5 of the system scroll lines, for example 3 * 8 \ 5 = 4 lines
		' per wheel notch; the list's own ApplyLayout later overrides this per mode.
		ListControl.WheelScrollLines = AppEnvironment.ScrollLineCount * 8 \ 5
		AutoSize = True
		ShowColumnHeaders = False
		SelectionMode = SelectionMode.One
		AllowDrop = False
		AllowColumnResize = False
		AllowColumnReorder = False
		ShowGridLines = False
		HotTracking = True
		ItemDrawMode = ItemDrawMode2.OwnerDraw
		IsLocked = False
		Columns = New ListColumn() {New ListColumn()}
	End Sub

	''' <summary>
	''' The base layout runs first, then the settings and theme are pushed down before the list lays
	''' itself out, because the list's ApplyLayout reads _selection at once.
	''' </summary>
	Public Overrides Sub ApplyLayout(Optional fullRefresh As Boolean = False)
		MyBase.ApplyLayout(fullRefresh)
		_tagList._selection = _tagSelection
		_tagList._colorTheme = ColorTheme
		_tagList.ApplyLayout(fullRefresh)
	End Sub

	''' <summary>
	''' Only replaces the file array; rows stay as they are until SetFilter, LoadItemsAsync or a
	''' refresh rebuilds them.
	''' </summary>
	Public Sub SetItems(files As MediaFile())
		_tagList.SetItems(files)
	End Sub

	''' <summary>
	''' Rebuilds the rows on the calling thread; each filter bit matches a file index, and Nothing
	''' keeps every file.
	''' </summary>
	Public Sub SetFilter(filter As BitArray)
		_tagList.RebuildRows(filter)
	End Sub

	''' <summary>
	''' Marks the browser ready and, if rows are built, pushes the row count to the owner and
	''' repaints; true asks the next paint to fetch thumbnails.
	''' </summary>
	Public Sub SetReadyState(pendingRedraw As Boolean)
		_isReady = True
		_tagList.SetPendingRedraw(pendingRedraw)
	End Sub

	''' <summary>
	''' The list is copied to an array so the caller may go on changing its list while the
	''' background load runs.
	''' </summary>
	Public Sub LoadItemsAsync(files As List(Of MediaFile), onComplete As MethodInvoker)
		_tagList.LoadItemsAsync(files.ToArray(), onComplete)
	End Sub

	Public Sub RefreshAsync()
		_tagList.RefreshAsync(False)
	End Sub

	''' <summary>
	''' Refreshes only when the change can alter the rows: tag 0 (any tag), the primary or group
	''' tag, or artwork while album thumbnails are shown; AndAlso binds tighter than OrElse, so the
	''' artwork test is one conjunction.
	''' </summary>
	Public Sub NotifyTagChanged(files As IList(Of MediaFile), tag As TagCode)
		If tag = 0 OrElse tag = _tagSelection.PrimaryTag OrElse tag = _tagSelection.GroupTag OrElse tag = TagCode.Artwork AndAlso _tagSelection.PrimaryTag = TagCode.Album AndAlso Not _tagSelection.ListMode Then
			_tagList.RefreshIfAffected(files)
		End If
	End Sub

	''' <summary>
	''' Gives the group tag when a group header row is selected, otherwise the primary tag.
	''' </summary>
	Public Function GetSelectedTagCode() As TagCode
		Return _tagList.GetEffectiveTagCode()
	End Function

	Public Function GetSelectedValue() As String
		Return _tagList.GetSelectedValue()
	End Function

	Public Sub SelectValue(value As String)
		_tagList.SelectValue(value)
	End Sub

	''' <summary>
	''' With selectNearest False only an exact match is selected; otherwise the first row sorting at
	''' or after the value is chosen.
	''' </summary>
	Public Sub SelectValueMatching(value As String, selectNearest As Boolean)
		_tagList.FindAndSelect(value, selectNearest)
	End Sub

	''' <summary>
	''' Called by the nested list so the event is raised from the owning control.
	''' </summary>
	Private Sub OnContextMenuOpening(menu As PlacedContextMenu, e As CancelEventArgs)
		RaiseEvent ContextMenuOpening(menu, e)
	End Sub

	''' <summary>
	''' Builds and draws the rows. Each row is a ZeroSeparatedString holding a key and a count;
	''' header rows carry count -1 (IsNegative), and keys may join a sort key and the shown value
	''' with a NUL character so that sorting and display can differ.
	''' </summary>
	Protected Class TagBrowserList
		Inherits GridControlBase.ListItemBase

		Public _selection As TagSettings2
		Public _colorTheme As ColorSchemeSet
		Private ReadOnly _owner As TagBrowser
		Private _contextMenu As PlacedContextMenu
		Private _fileSource As IGridSource
		Private _useAlternateRows As Boolean
		''' <summary>
		''' Circle-art state seen at the last ApplyLayout, so a switch can be detected and
		''' thumbnails redrawn.
		''' </summary>
		Private _lastCircleArt As Boolean = Settings.ArtistPicCircle AndAlso Not SettingsHub.ThumbPanelSettings.AlwaysShowAlbumCover
		''' <summary>
		''' Files being browsed; filter bits and the podcast or playlist rows index this array
		''' directly.
		''' </summary>
		Private _files As MediaFile()
		Private _filter As BitArray
		''' <summary>
		''' At most one loader is tracked: LoadItemsAsync aborts and waits for the previous one,
		''' while RefreshAsync does nothing while one is alive.
		''' </summary>
		Private _loadThread As Thread
		''' <summary>
		''' Index 0 is the All row unless HideAllItem is set. The whole array is replaced under
		''' locks, so readers such as GetThumbnail work on a local copy.
		''' </summary>
		Protected _rows As ZeroSeparatedString() = New ZeroSeparatedString() {}
		''' <summary>
		''' Maps album key text to the first file seen with that key; album rows store only the key,
		''' and this map supplies the title, artist, year and artwork.
		''' </summary>
		Private ReadOnly _albumFiles As New Dictionary(Of String, MediaFile)(1597, StringComparer.Ordinal)
		''' <summary>
		''' Primary tag, with DisplayArtist and DisplayArtists folded into Artist by ApplyLayout.
		''' </summary>
		Protected _groupingTag As TagCode
		''' <summary>
		''' True when an artist tag is shown with circular art; this makes thumbnails round and
		''' turns on the custom selection frame.
		''' </summary>
		Protected _hasArtistGroup As Boolean
		''' <summary>
		''' While true, painting a visible row fetches its thumbnail; TryLoadThumbnail clears it
		''' once painting passes the last visible row.
		''' </summary>
		Private _pendingRedraw As Boolean
		Private _thumbSize As Size
		''' <summary>
		''' Counts albums instead of tracks, the opposite of the CountTracks setting.
		''' </summary>
		Private _countAlbums As Boolean
		''' <summary>
		''' Number of running artist-image tasks, capped at two; it is changed only while
		''' _artistRequests is locked.
		''' </summary>
		Private _workerCount As Integer = 0
		''' <summary>
		''' Bumped by each rebuild; an artist task compares it with the value it started with and
		''' skips drawing rows from an older rebuild.
		''' </summary>
		Private _generation As Integer = 0
		''' <summary>
		''' Type-ahead text and the UTC ticks of the last key press; the text restarts after a 1.5
		''' second pause.
		''' </summary>
		Private _typedText As String
		Private _lastKeyTicks As Long
		Protected _playNowItem As CommandMenuItem
		Protected _playShuffledItem As CommandMenuItem
		Protected _playNextItem As CommandMenuItem
		Protected _playLastItem As CommandMenuItem
		Protected _customItemOne As SendToMenuItem
		Protected _customItemTwo As PlaylistMenuItem
		Protected _pasteImageItem As ScreenAwareMenuItem
		''' <summary>
		''' Queue of row index and artist name pairs waiting for an image fetch; cleared by every
		''' rebuild.
		''' </summary>
		Private ReadOnly _artistRequests As New List(Of KeyValuePair(Of Integer, String))
		''' <summary>
		''' Held for the whole of RebuildRows and during OnPaint, so a paint never sees a half-built
		''' row set.
		''' </summary>
		Private ReadOnly _rowsLock As New Object
		Private _genericPlaceholder As Bitmap
		Private _artistPlaceholder As Bitmap
		Private _albumPlaceholder As Bitmap
		''' <summary>
		''' Time the thumbnail file map was built, compared with _cacheInvalidatedTicks to decide
		''' whether a lookup miss is worth a rebuild.
		''' </summary>
		Private _cacheBuiltTicks As Long
		Private _cacheInvalidatedTicks As Long
		Private _cacheTag As TagCode = TagCode.None
		Private _cacheGroupTag As TagCode = TagCode.None
		''' <summary>
		''' Maps a tag value, prefixed by the group value when there is one, to a file whose artwork
		''' represents it.
		''' </summary>
		Private _thumbFiles As Dictionary(Of String, MediaFile)
		Private ReadOnly _thumbCacheLock As New Object

		Public Sub New(owner As TagBrowser)
			MyBase.New(owner)
			_owner = owner
			ArtworkOpacity = 1.0
			_themeSet = BarImageRenderer.SkinColors.Panels(0).Body.ColorSet
			_hoverDelay = Duration.HalfSecond
			FullWidthContent = True
			ScrollBarsMode = ScrollBars.Vertical
		End Sub

		''' <summary>
		''' The artist placeholder is disposed along with the generic one because ApplyLayout always
		''' creates the two together.
		''' </summary>
		Protected Overrides Sub Dispose(disposing As Boolean)
			If _contextMenu IsNot Nothing Then
				_contextMenu.Dispose()
			End If
			' A loader still running is aborted before the base disposal.
			If _loadThread IsNot Nothing AndAlso _loadThread.IsAlive Then
				_loadThread.Abort()
			End If
			If _genericPlaceholder IsNot Nothing Then
				_genericPlaceholder.Dispose()
				_artistPlaceholder.Dispose()
			End If
			If _albumPlaceholder IsNot Nothing Then
				_albumPlaceholder.Dispose()
			End If
			MyBase.Dispose(disposing)
		End Sub

		''' <summary>
		''' Recomputes spacing, row height, scroll step, thumbnail size and placeholders from the
		''' settings; the placeholders are rebuilt only when the thumbnail size or the circle state
		''' changes.
		''' </summary>
		Public Overrides Sub ApplyLayout(Optional fullRefresh As Boolean = False)
			MyBase.ApplyLayout(fullRefresh)
			_fileSource = _owner._dragSource
			' Striped rows only in the column view, and only when the skin defines a stripe
			' colour.
			_useAlternateRows = Not BarImageRenderer.SkinColors.RowStripes.ColorSet.Normal.BackColor.IsEmpty AndAlso _owner._displayMode = ViewKind.Column
			AllowDrop = _owner.AllowDrop
			_groupingTag = _selection.PrimaryTag
			Dim tag As TagCode
			Dim rowHeight As Integer
			Dim circleArt, isArtistTag, circleChanged As Boolean
			' Display-artist variants behave as Artist, so the artist cases below and the artist
			' thumbnails apply to them.
			Select Case _groupingTag
				Case TagCode.DisplayArtist, TagCode.DisplayArtists
					_groupingTag = TagCode.Artist
			End Select
			' Circle art needs the circle setting, album covers not forced, and no _origin set.
			circleArt = Settings.ArtistPicCircle AndAlso Not SettingsHub.ThumbPanelSettings.AlwaysShowAlbumCover AndAlso _origin Is Nothing
			tag = _groupingTag
			Select Case tag
				Case TagCode.AlbumArtist, TagCode.Artist, TagCode.Composer, TagCode.Artists, TagCode.ArtistsWithArtistRole, TagCode.ArtistsWithPerformerRole, TagCode.ArtistsWithGuestRole, TagCode.ArtistsWithRemixerRole, TagCode.SortComposer, TagCode.OriginalArtist
					isArtistTag = True
					_hasArtistGroup = circleArt
				Case Else
					_hasArtistGroup = False
					isArtistTag = False
			End Select
			' List mode packs rows with no gap, except podcast subscriptions, which get one scaled
			' unit; thumbnail mode uses two.
			If _selection.ListMode Then
				If _groupingTag <> TagCode.PodcastSubscription Then
					ItemSpacing = 0
				Else
					ItemSpacing = DisplayScale.ScaleTable(1)
				End If
			Else
				ItemSpacing = DisplayScale.ScaleTable(2)
			End If
			_countAlbums = Not _selection.CountTracks
			' Text-only rows: the line height plus 5 scaled units for podcasts and playlists, or 6
			' otherwise, then one or two more units for medium or high row spacing; no artwork is
			' laid out.
			If _selection.ListMode OrElse _groupingTag = TagCode.Playlists Then
				WheelScrollLines = AppEnvironment.ScrollLineCount * 3
				rowHeight = DisplayScale.LineHeight + DisplayScale.ScaleTable(If(_groupingTag = TagCode.PodcastSubscription OrElse _groupingTag = TagCode.Playlists, 5, 6))
				Select Case Settings.RowSpacing
					Case Priority2.Medium
						rowHeight += DisplayScale.ScaleTable(1)
					Case Priority2.High
						rowHeight += DisplayScale.ScaleTable(2)
				End Select
				Me.RowHeight = rowHeight
				SetArtworkLayout(False, False, Nothing)
				_thumbSize = Size.Empty
			Else
				WheelScrollLines = AppEnvironment.ScrollLineCount * 2
				' Only a change of thumbnail height, or a circle-state change on an artist tag,
				' rebuilds the sizes and placeholder bitmaps; otherwise this pass leaves them
				' alone.
				Dim sizeChanged As Boolean = Not (_thumbSize.Height = GetThumbSize())
				circleChanged = If(circleArt = _lastCircleArt, False, isArtistTag)
				If sizeChanged OrElse circleChanged Then
					_thumbSize = New Size(GetThumbSize(), GetThumbSize())
					Me.RowHeight = _thumbSize.Height + DisplayScale.ScaleTable(4)
					' Picture sizes numbered 4 and above put the caption under the thumbnail, so a
					' text line is added to the row; GetItemLocation and DrawItemContent switch at
					' the same point.
					If CInt(SettingsHub.ThumbPanelSettings.PictureSize) >= 4 Then
						Me.RowHeight += DisplayScale.LineHeight + DisplayScale.ScaleTable(4)
					End If
					SetArtworkLayout(True, False, _thumbSize)
					' Podcast rows draw feed covers, so no placeholders are built for them.
					If _groupingTag <> TagCode.PodcastSubscription Then
						' With no spare bitmap the album placeholder stays as it was, and
						' TryLoadThumbnail draws a disc placeholder when it is Nothing.
						If IconResources.SpareBitmapRn IsNot Nothing Then
							If _albumPlaceholder IsNot Nothing Then
								_albumPlaceholder.Dispose()
							End If
							_albumPlaceholder = CreatePlaceholder(IconResources.SpareBitmapRn, 0.15F, False, False)
						End If
						If _genericPlaceholder IsNot Nothing Then
							_genericPlaceholder.Dispose()
							_artistPlaceholder.Dispose()
						End If
						If IconResources.CustomTagIcon Is Nothing Then
							' The stock tag icon is recoloured only when the skin sets no
							' indicator icon colour; a custom icon is drawn as it is.
							_genericPlaceholder = CreatePlaceholder(IconResources.TagIconLarge, 0.15F, BarImageRenderer.SkinColors.Indicators.IconColor.IsEmpty, False)
						Else
							_genericPlaceholder = CreatePlaceholder(IconResources.CustomTagIcon, 0.15F, False, False)
						End If
						' The artist placeholder is round whenever circle art is on, so it matches
						' the fetched artist images.
						_artistPlaceholder = CreatePlaceholder(IconResources.ArtistIconLarge, 0.15F, Not IconResources.IsCompactLayout, circleArt)
					End If
					If fullRefresh Then
						UpdateBars()
					End If
					' After a circle switch, the thumbnails drawn so far are dropped and a redraw
					' that fetches them again is queued on the UI thread.
					If circleChanged Then
						ResetThumbnails()
						Program.InvokeOnUi(New MethodInvoker(Sub() SetPendingRedraw(True)))
					End If
				End If
			End If
			' Kept for the next call, so a circle change is seen only once.
			_lastCircleArt = circleArt
		End Sub

		Public Function HasNoItems() As Boolean
			Return _files Is Nothing
		End Function

		''' <summary>
		''' Drops thumbnails, filter and files; HasNoItems then reports True, while _rows is kept
		''' until the next rebuild.
		''' </summary>
		Public Sub ClearItems()
			ResetThumbnails()
			_filter = Nothing
			_files = Nothing
		End Sub

		''' <summary>
		''' Renders a thumbnail-sized icon tile. With recolour set and a dark theme (brightness 0.35
		''' or less) the icon is first tinted light grey so it stays visible; fade sets how far the
		''' fill blends with the background.
		''' </summary>
		Private Function CreatePlaceholder(source As Bitmap, fade As Single, recolour As Boolean, circle As Boolean) As Bitmap
			Dim placeholder As New Bitmap(GetThumbSize(), GetThumbSize(), PixelFormat.Format32bppPArgb)
			Using g As Graphics = Graphics.FromImage(placeholder)
				Dim borderColor As Color = If(circle, _themeSet.Normal.BackColor, _themeSet.Normal.BlendWithBack(0.1))
				Dim fillColor As Color = _themeSet.Normal.BlendWithBack(fade)
				Dim bounds As New Rectangle(0, 0, GetThumbSize(), GetThumbSize())
				If Not recolour OrElse _themeSet.Normal.BackColor.GetBrightness() > 0.35 Then
					ArtworkIcons.DrawArtwork(g, source, bounds, circle, borderColor, fillColor, _themeSet.Normal.BlendWithBack(0.1))
				Else
					' The tinted copy is needed only for this draw, because the placeholder keeps
					' the rendered pixels.
					Using tinted As Bitmap = ImageLoader.Recolour(source, Color.FromArgb(220, 220, 220))
						ArtworkIcons.DrawArtwork(g, tinted, bounds, circle, borderColor, fillColor, _themeSet.Normal.BlendWithBack(0.1))
					End Using
				End If
			End Using
			Return placeholder
		End Function

		''' <summary>
		''' Thumbnail edge in pixels: podcasts use three text lines plus 2, the small-artwork
		''' setting uses 40 scaled units, and otherwise the picture size setting picks 40, 53, 66,
		''' 150 or 175.
		''' </summary>
		Private Function GetThumbSize() As Integer
			Dim thumbSize As Integer
			If _groupingTag = TagCode.PodcastSubscription Then
				thumbSize = DisplayScale.LineHeight * 3 + 2
			ElseIf _selection.UseSmallArtwork Then
				thumbSize = DisplayScale.ScaleTable(40)
			Else
				Select Case SettingsHub.ThumbPanelSettings.PictureSize
					Case ArtworkSize.Small
						thumbSize = DisplayScale.ScaleTable(40)
					Case ArtworkSize.Large
						thumbSize = DisplayScale.ScaleTable(66)
					Case ArtworkSize.XLarge
						' The two largest sizes go through ScaleValue rather than ScaleTable.
						thumbSize = DisplayScale.ScaleValue(150)
					Case ArtworkSize.XXLarge
						thumbSize = DisplayScale.ScaleValue(175)
					Case Else
						thumbSize = DisplayScale.ScaleTable(53)
				End Select
			End If
			Return thumbSize
		End Function

		''' <summary>
		''' Returns the group tag only when grouping by tag and the selected row is a header
		''' (negative count), so a header click filters on the group value.
		''' </summary>
		Public Function GetEffectiveTagCode() As TagCode
			Dim tag As TagCode
			If _selection.GroupTag = 0 OrElse _rows.Length = 0 OrElse GetSelectedIndex() < 0 Then
				tag = _selection.PrimaryTag
			ElseIf Not _rows(GetSelectedIndex()).IsNegative() Then
				tag = _selection.PrimaryTag
			Else
				tag = _selection.GroupTag
			End If
			Return tag
		End Function

		''' <summary>
		''' Podcast and playlist rows are one per file, so the selected index reads the file
		''' directly; other tags return the row key, Nothing for no selection or the All row, and ""
		''' for the empty-value row.
		''' </summary>
		Public Function GetSelectedValue() As String
			Dim value As String
			If _groupingTag = TagCode.PodcastSubscription Then
				If GetSelectedIndex() < 0 OrElse _files Is Nothing Then
					value = Nothing
				Else
					value = _files(GetSelectedIndex()).GetTagValue(TagCode.PodcastSubscription)
				End If
			ElseIf _groupingTag = TagCode.Playlists Then
				If GetSelectedIndex() < 0 OrElse _files Is Nothing Then
					value = Nothing
				Else
					value = _files(GetSelectedIndex()).GetTagValue(TagCode.Playlists)
				End If
			ElseIf _selection.HideAllItem AndAlso GetSelectedIndex() < 0 OrElse Not _selection.HideAllItem AndAlso GetSelectedIndex() <= 0 Then
				value = Nothing
			ElseIf GetSelectedIndex() >= _rows.Length Then
				value = Nothing
			ElseIf (_selection.HideAllItem AndAlso GetSelectedIndex() = 0 OrElse Not _selection.HideAllItem AndAlso GetSelectedIndex() = 1) AndAlso _rows(GetSelectedIndex()).Value = Localiser.EmptyValueText Then
				value = ""
			Else
				value = _rows(GetSelectedIndex()).Value
			End If
			Return value
		End Function

		Public Sub SelectValue(value As String)
			FindAndSelect(value, True)
		End Sub

		''' <summary>
		''' Turns the value into the same sort key that RebuildRows used and scans the rows for it,
		''' then selects the result only if it differs from the current row.
		''' </summary>
		Public Sub FindAndSelect(value As String, selectNearest As Boolean)
			Dim found As Integer = -1
			Dim startIndex As Integer
			Dim key As String
			Dim current As Integer = GetSelectedIndex()
			If value IsNot Nothing Then
				Dim comparison As Integer
				Dim isComposer As Boolean = _selection.PrimaryTag = TagCode.Composer
				Dim isArtist As Boolean = TrackComparer.IsArtistTag(_selection.PrimaryTag)
				' Album, composer and artist tags have their own sort keys; every other tag uses
				' the generic sort key for the primary tag.
				key = If(_selection.PrimaryTag = TagCode.Album, TrackComparer.GetAlbumSortKey(value), If(isComposer, TrackComparer.GetComposerSortKey(value), If(isArtist, TrackComparer.GetArtistSortKey(value), TrackComparer.GetSortKey(_selection.PrimaryTag, value))))
				' Scanning starts after the All row when that row is shown.
				startIndex = If(Not _selection.HideAllItem, 1, 0)
				Select Case _selection.Grouping
					Case GroupingType.None
						' A leading empty-value row is skipped for a non-empty key; an empty key
						' searches for the empty-value text, so that row itself is matched.
						If startIndex < _rows.Length AndAlso _rows(startIndex).Value = Localiser.EmptyValueText Then
							If key.Length > 0 Then
								startIndex += 1
							Else
								key = Localiser.EmptyValueText
							End If
						End If
						' The rows are in sorted order here, so the first row at or after the key
						' is either the match or the nearest one; with selectNearest False a row
						' that is not equal ends the search with -1.
						For i As Integer = startIndex To _rows.Length - 1
							comparison = String.Compare(_rows(i).Value, key, StringComparison.CurrentCultureIgnoreCase)
							If comparison >= 0 Then
								If Not selectNearest AndAlso comparison <> 0 Then
									found = -1
									Exit For
								End If
								found = i
								Exit For
							End If
						Next
					' Year and track-count orders do not follow the key, so only an exact match is
					' accepted; any other grouping type leaves found at -1.
					Case GroupingType.TrackCount, GroupingType.YearDescending, GroupingType.YearAscending, GroupingType.OriginalYearDescending, GroupingType.OriginalYearAscending
						For i As Integer = startIndex To _rows.Length - 1
							If String.Compare(_rows(i).Value, key, StringComparison.CurrentCultureIgnoreCase) = 0 Then
								found = i
								Exit For
							End If
						Next
				End Select
			End If
			If found <> current Then
				' When the All row is selected and nothing matched, selectNearest is passed as
				' False instead of the caller's value.
				SelectIndex(found, False, If(current = 0 AndAlso found = -1 AndAlso Not _selection.HideAllItem, False, selectNearest))
			End If
		End Sub

		''' <summary>
		''' Resetting _cacheTag makes GetTagThumbnail rebuild its file map from the new files on the
		''' next lookup.
		''' </summary>
		Public Sub SetItems(files As MediaFile())
			_files = files
			_cacheTag = TagCode.None
		End Sub

		''' <summary>
		''' Tallies every distinct value over the filtered files into counts, keyed so that a plain
		''' sort gives the wanted order, then sorts those keys, inserts a header row at each group
		''' start, and publishes the new rows. A key reads group sort key [year key] "  " NUL group
		''' value "  " NUL, then sort key "  " NUL value; the group part appears only with a group
		''' tag.
		''' </summary>
		Public Sub RebuildRows(filter As BitArray)
			Dim albumKeyText As String = Nothing
			Dim albumKey As Long = 0
			Dim seenKeys As HashSet(Of String) = Nothing
			Dim albumName As String = Nothing
			Dim value As String
			Dim builder As StringBuilder = Nothing
			Dim counts As Dictionary(Of String, Integer)
			Dim file As MediaFile
			Dim keys As String()
			Dim lastIndex As Integer
			Dim groupPrefix As String = Nothing
			Dim rowIndex As Integer
			Dim values As String()
			Dim totalCount As Integer
			Dim sortByYear As Boolean
			Dim albumKeys As HashSet(Of Long)
			Dim groupStarts As List(Of Integer)
			Dim groupValue As String
			Dim sortKey As String
			Dim newRows As ZeroSeparatedString()
			Dim yearTag As TagCode
			Dim tally As Integer
			Dim emptyKey As String
			Dim position As Integer
			Dim rowCount As Integer
			Dim groupIndex As Integer
			Dim isArtistTag As Boolean
			SyncLock _rowsLock
				' The generation bump keeps artist tasks started before this rebuild from drawing
				' over the new rows.
				_generation += 1
				ResetThumbnails()
				ItemsReady = False
				_rows = New ZeroSeparatedString() {}
				_filter = filter
				counts = New Dictionary(Of String, Integer)(1103, StringComparer.OrdinalIgnoreCase)
				' Podcast and playlist browsers show one row per file titled by its Title tag,
				' with count 1 and no All row; the Return leaves both SyncLock blocks and releases
				' their locks.
				If _groupingTag = TagCode.Playlists OrElse _groupingTag = TagCode.PodcastSubscription Then
					SyncLock ItemsLock
						' With no files the rows stay empty and ItemsReady stays False, so
						' painting and thumbnail lookups do nothing.
						If _files Is Nothing Then
							Return
						End If
						Dim fileRows As ZeroSeparatedString() = New ZeroSeparatedString(_files.Length - 1) {}
						For i As Integer = 0 To _files.Length - 1
							fileRows(i) = New ZeroSeparatedString(_files(i).GetTagValue(TagCode.Title), 1)
						Next
						_rows = fileRows
						ItemsReady = True
						Return
					End SyncLock
				End If
				' Pending artist-image requests refer to old row indexes, so they are dropped.
				SyncLock _artistRequests
					_artistRequests.Clear()
				End SyncLock
				' Scratch buffer for the split values of one file, refilled for each file.
				values = New String(99) {}
				Dim isComposer As Boolean = _selection.PrimaryTag = TagCode.Composer
				isArtistTag = TrackComparer.IsArtistTag(_selection.PrimaryTag)
				Dim isSortedTag As Boolean = TrackComparer.IsSortedTag(_selection.PrimaryTag)
				' Year keys are prefixed for the four year groupings, and also when the primary
				' tag holds dates and no grouping is chosen.
				sortByYear = _selection.Grouping = GroupingType.YearDescending OrElse _selection.Grouping = GroupingType.YearAscending OrElse _selection.Grouping = GroupingType.OriginalYearDescending OrElse _selection.Grouping = GroupingType.OriginalYearAscending OrElse TagCache.GetDataType(_selection.PrimaryTag) = DataType.Date AndAlso _selection.Grouping = GroupingType.None
				Dim isAlbum As Boolean = _selection.PrimaryTag = TagCode.Album
				If _selection.Grouping = GroupingType.YearDescending OrElse _selection.Grouping = GroupingType.YearAscending Then
					yearTag = TagCode.YearOnly
				ElseIf _selection.Grouping = GroupingType.OriginalYearDescending OrElse _selection.Grouping = GroupingType.OriginalYearAscending Then
					yearTag = TagCode.OriginalYear
				Else
					yearTag = _selection.PrimaryTag
				End If
				' Year, original-year and decade group values get a year sort key; composers and
				' artists get their own sort keys.
				Dim groupIsYear As Boolean = _selection.GroupTag = TagCode.YearOnly OrElse _selection.GroupTag = TagCode.OriginalYear OrElse _selection.GroupTag = TagCode.Decade
				Dim groupIsComposer As Boolean = _selection.GroupTag = TagCode.Composer
				Dim groupIsArtist As Boolean = TrackComparer.IsArtistTag(_selection.GroupTag)
				albumKeys = Nothing
				' In album counting, seenKeys lets each album count once per value, and albumKeys
				' collects distinct albums for the All row; by operator precedence albumKeys is
				' used unless the primary tag is AlbumArtist or Album, and always when a group tag
				' is set.
				If _countAlbums Then
					seenKeys = New HashSet(Of String)(1597, StringComparer.OrdinalIgnoreCase)
					If _selection.PrimaryTag <> TagCode.AlbumArtist AndAlso _selection.PrimaryTag <> TagCode.Album OrElse _selection.GroupTag <> 0 Then
						albumKeys = New HashSet(Of Long)(1597)
					End If
				End If
				totalCount = 0
				If _files IsNot Nothing Then
					builder = New StringBuilder(256)
					' Key under which files with no value for the tag are tallied.
					emptyKey = vbNullChar & vbNullChar
					groupPrefix = ""
					For fileIndex As Integer = 0 To _files.Length - 1
						' Files whose filter bit is clear are skipped, and a Nothing filter keeps
						' all of them.
						If filter Is Nothing OrElse filter(fileIndex) Then
							file = _files(fileIndex)
							If _selection.GroupTag <> 0 Then
								groupValue = file.GetTagValue(_selection.GroupTag)
								If groupIsComposer Then
									groupPrefix = TrackComparer.GetComposerSortKey(groupValue)
								ElseIf groupIsYear Then
									groupPrefix = GetYearSortKey(groupValue)
								ElseIf Not groupIsArtist Then
									groupPrefix = TrackComparer.GetSortKey(_selection.GroupTag, groupValue)
								Else
									groupPrefix = TrackComparer.GetArtistSortKey(groupValue)
								End If
								builder.Length = 0
								builder.Append(groupPrefix)
								' When the group sort key is empty, two spaces take its place in
								' front of the year key.
								If sortByYear Then
									If groupPrefix.Length = 0 Then
										builder.Append("  ")
									End If
									builder.Append(GetYearSortKey(file.GetTagValue(yearTag)))
								End If
								builder.Append("  ")
								builder.Append(ChrW(0))
								builder.Append(groupValue)
								groupPrefix = builder.ToString()
							End If
							' Album browsing tallies one value per file, its album key as text; a
							' file without an album falls into the empty bucket.
							If _groupingTag = TagCode.Album Then
								If Not file.HasAlbum() Then
									lastIndex = -1
								Else
									albumKey = file.GetAlbumKey()
									albumKeyText = albumKey.ToString()
									albumName = file.GetTagValue(TagCode.Album)
									lastIndex = 0
									values(0) = albumKeyText
									' Only the first file seen for each album key is kept.
									If Not _albumFiles.ContainsKey(albumKeyText) Then
										_albumFiles.Add(albumKeyText, file)
									End If
								End If
							Else
								If _countAlbums Then
									albumKey = file.GetAlbumKey()
									albumKeyText = albumKey.ToString()
								End If
								' SplitTagValues returns the index of the last value it wrote, so
								' -1 means none; the Artist flag is set only when the primary tag
								' is Artist.
								Dim valueCount As Integer = file.SplitTagValues(_selection.PrimaryTag, _selection.PrimaryTag = TagCode.Artist, values)
								lastIndex = -1
								' Duplicates are dropped in place, case-insensitively: for example
								' "A", "a", "B" leaves "A", "B" with lastIndex 1.
								For i As Integer = 0 To valueCount
									value = values(i)
									Dim isDuplicate As Boolean = False
									For j As Integer = 0 To i - 1
										If String.Compare(values(j), value, StringComparison.OrdinalIgnoreCase) = 0 Then
											isDuplicate = True
											Exit For
										End If
									Next
									If Not isDuplicate Then
										lastIndex += 1
										values(lastIndex) = value
									End If
								Next
							End If
							' Distinct albums are gathered over all counted files, whatever their
							' values.
							If albumKeys IsNot Nothing AndAlso file.HasAlbum() Then
								albumKeys.Add(albumKey)
							End If
							' A file with no value is tallied under the empty key, once per album
							' when counting albums; files without an album are not added to the
							' total in that mode.
							If lastIndex = -1 Then
								If Not _countAlbums OrElse seenKeys.Add(albumKeyText) Then
									If Not _countAlbums OrElse file.HasAlbum() Then
										totalCount += 1
									End If
									If _selection.GroupTag = 0 Then
										' With no group tag the empty key may carry the year key
										' of "", which fails to parse and so gives the all-zero or
										' all-nine key.
										value = If(Not sortByYear, emptyKey, GetYearSortKey("") & emptyKey)
									Else
										value = groupPrefix & "  " & emptyKey
									End If
									If Not counts.TryGetValue(value, tally) Then
										counts.Add(value, 1)
									Else
										counts(value) = tally + 1
									End If
								End If
							Else
								For i As Integer = 0 To lastIndex
									value = values(i)
									' A combined sort-and-display key is built for artist or
									' sorted tags, or whenever a group tag is set; when the sort
									' key equals the value and there is no group, the plain value
									' is used.
									If isArtistTag OrElse isSortedTag OrElse _selection.GroupTag <> 0 Then
										If Not isArtistTag Then
											sortKey = TrackComparer.GetSortKey(_selection.PrimaryTag, value)
										Else
											sortKey = If(isAlbum, TrackComparer.GetAlbumSortKey(albumName), If(isComposer, TrackComparer.GetComposerSortKey(value), TrackComparer.GetArtistSortKey(value)))
										End If
										If _selection.GroupTag <> 0 Then
											builder.Length = 0
											builder.Append(groupPrefix)
											builder.Append("  ")
											builder.Append(ChrW(0))
											builder.Append(sortKey)
											sortKey = builder.ToString()
										End If
										' With a group tag the key always carries the value after
										' a NUL, so that the header and display parts can be read
										' back out of it.
										If _selection.GroupTag <> 0 OrElse String.Compare(value, sortKey, StringComparison.OrdinalIgnoreCase) <> 0 Then
											builder.Length = 0
											builder.Append(sortKey)
											builder.Append("  ")
											builder.Append(ChrW(0))
											builder.Append(value)
											value = builder.ToString()
										End If
									End If
									' With no group tag the 8-character year key goes in front of
									' the value; the row builder strips it again with
									' Substring(8).
									If _selection.GroupTag = 0 Then
										If sortByYear Then
											value = GetYearSortKey(file.GetTagValue(yearTag)) & value
										End If
									End If
									' In album counting each album and value pair counts once; a
									' value met only on files without an album still gets a row,
									' with count 0.
									If Not _countAlbums OrElse seenKeys.Add(albumKeyText & value) Then
										If _countAlbums AndAlso Not file.HasAlbum() Then
											If Not counts.ContainsKey(value) Then
												counts(value) = 0
											End If
										Else
											' The total counts each file once, on its first value
											' only, so multi-value files are not counted twice in
											' the All row.
											If i = 0 Then
												totalCount += 1
											End If
											If Not counts.TryGetValue(value, tally) Then
												counts(value) = 1
											Else
												counts(value) = tally + 1
											End If
										End If
									End If
								Next
							End If
						End If
					Next
				End If
				' For track-count order each key is prefixed with 999999 minus its count as six
				' digits, so an ascending sort puts large counts first: 42 gives "999957" and 7
				' gives "999992".
				keys = New String(counts.Count - 1) {}
				If _selection.Grouping = GroupingType.TrackCount Then
					position = 0
					For Each entry As KeyValuePair(Of String, Integer) In counts
						keys(position) = (999999 - entry.Value).ToString("000000") & entry.Key
						position += 1
					Next
				Else
					counts.Keys.CopyTo(keys, 0)
				End If
				' All keys are sorted with the shared comparer; the order above comes from how the
				' keys were built.
				ParallelSort.SortArray(keys, AppEnvironment.PathComparer)
				groupStarts = New List(Of Integer)
				If keys.Length > 0 Then
					' Letter grouping starts a group wherever the index key of the sorted key
					' changes; tag grouping starts one wherever the group part before the first
					' NUL changes.
					If _selection.GroupByLetter Then
						Dim lastLetter As String = Nothing
						For i As Integer = 0 To keys.Length - 1
							Dim letter As String = TextUtilities.GetIndexKey(keys(i), True)
							If AppEnvironment.PathComparer.Compare(letter, lastLetter) <> 0 Then
								lastLetter = letter
								groupStarts.Add(i)
							End If
						Next
					ElseIf _selection.GroupTag <> 0 Then
						Dim lastGroup As String = Nothing
						For i As Integer = 0 To keys.Length - 1
							' With year sorting, the 8-digit year key and its two spaces (10
							' characters) are cut off, so that years inside one group do not split
							' it.
							Dim groupName As String = keys(i).Substring(0, keys(i).IndexOf(ChrW(0)) - If(Not sortByYear, 0, 10))
							If String.Compare(groupName, lastGroup, StringComparison.OrdinalIgnoreCase) <> 0 Then
								lastGroup = groupName
								groupStarts.Add(i)
							End If
						Next
					End If
				End If
				' Sentinel that never equals a key index, so the header test below never reads
				' past the list.
				groupStarts.Add(Integer.MaxValue)
				SyncLock ItemsLock
					' Rows are the values plus one header per group start; a VB array bound of
					' rowCount makes rowCount + 1 slots, which leaves room for the All row. For
					' example, 5 values and 2 headers give bound 7 and 8 rows, or 7 rows with the
					' All row hidden.
					rowCount = counts.Count + (groupStarts.Count - 1)
					If _selection.HideAllItem Then
						rowCount -= 1
					End If
					newRows = New ZeroSeparatedString(rowCount) {}
					groupIndex = 0
					rowIndex = 0
					If Not _selection.HideAllItem Then
						' The All row counts distinct albums when albumKeys was gathered,
						' otherwise the running total.
						newRows(0) = New ZeroSeparatedString(CStr(Nothing), If(albumKeys IsNot Nothing, albumKeys.Count, totalCount))
						rowIndex = 1
					End If
					For keyIndex As Integer = 0 To keys.Length - 1
						value = keys(keyIndex)
						Dim countKey As String = value
						' Prefixes added only for sorting are stripped here; for track count the
						' stripped key is also the counts key, while the year-prefixed key is
						' still the counts key for year sorting.
						If sortByYear Then
							If _selection.GroupTag = 0 Then
								value = value.Substring(8)
							End If
						ElseIf _selection.Grouping = GroupingType.TrackCount Then
							value = value.Substring(6)
							countKey = value
						End If
						' Emits a header row, count -1, before the first key of each group.
						If keyIndex = groupStarts(groupIndex) Then
							Dim header As String
							If _selection.GroupByLetter Then
								header = TextUtilities.GetIndexKey(value, True)
							Else
								' Tag-group headers take the text between the first and second
								' NUL, trimmed: from "grp  " NUL "Rock  " NUL "..." the header is
								' "Rock".
								Dim valueStart As Integer = value.IndexOf(ChrW(0)) + 1
								header = value.Substring(0, value.IndexOf(ChrW(0), valueStart)).TrimEnd()
							End If
							newRows(rowIndex) = New ZeroSeparatedString(header, -1)
							rowIndex += 1
							groupIndex += 1
						End If
						' Album rows keep the album key as their value with count 0; the album
						' name is looked up through _albumFiles when drawn.
						If _groupingTag = TagCode.Album Then
							newRows(rowIndex) = New ZeroSeparatedString(If(keyIndex = 0 AndAlso value.Length = 0, "", value), 0)
						Else
							If Not counts.TryGetValue(countKey, tally) Then
								tally = 0
							End If
							' An empty first key is shown as the empty-value text.
							newRows(rowIndex) = New ZeroSeparatedString(If(keyIndex = 0 AndAlso value.Length = 0, Localiser.EmptyValueText, value), tally)
						End If
						rowIndex += 1
					Next
					' The new rows and the count are published together while ItemsLock is held.
					_rows = newRows
					ItemsReady = True
					ItemCount = _rows.Length
					Return
				End SyncLock
			End SyncLock
		End Sub

		''' <summary>
		''' Year text for an album subtitle: original-year groupings use OriginalYear (four
		''' characters as they are, otherwise the year of a parsed date, else ""), and all other
		''' cases use the file's year.
		''' </summary>
		Private Function GetYearText(file As MediaFile) As String
			Dim year As String
			If _selection.Grouping = GroupingType.OriginalYearAscending OrElse _selection.Grouping = GroupingType.OriginalYearDescending Then
				Dim originalYear As String = file.GetTagValue(TagCode.OriginalYear)
				If originalYear.Length = 4 Then
					year = originalYear
				Else
					Dim parsed As DateTime
					If Not DateTime.TryParse(originalYear, parsed) Then
						year = ""
					Else
						year = parsed.ToString("yyyy")
					End If
				End If
			Else
				year = file.GetYearOnly()
			End If
			Return year
		End Function

		''' <summary>
		''' Makes an 8-character key that sorts in the chosen direction. Ascending: "1969" gives
		''' "19690000", a date gives yyyyMMdd, and anything that does not parse gives "00000000",
		''' which sorts first. Any other grouping runs the descending branch.
		''' </summary>
		Private Function GetYearSortKey(value As String) As String
			' A five-character value is cut to its first four characters before parsing.
			If value.Length = 5 Then
				value = value.Substring(0, 4)
			End If
			Dim key As String
			Dim inverted As DateTime
			Dim year As UShort
			Dim parsed As DateTime
			If _selection.Grouping = GroupingType.YearAscending OrElse _selection.Grouping = GroupingType.OriginalYearAscending Then
				If value.Length = 4 Then
					If Not UShort.TryParse(value, year) Then
						key = "00000000"
					Else
						key = year.ToString("0000") & "0000"
					End If
				ElseIf Not DateTime.TryParse(value, parsed) Then
					key = "00000000"
				Else
					key = parsed.ToString("yyyyMMdd")
				End If
			ElseIf value.Length = 4 Then
				If Not UShort.TryParse(value, year) Then
					key = "99999999"
				Else
					Dim invertedYear As Integer = 9999 - year
					key = invertedYear.ToString("0000") & "9999"
				End If
			ElseIf Not DateTime.TryParse(value, parsed) Then
				key = "99999999"
			Else
				' Full dates are inverted by subtracting their ticks from DateTime.MaxValue, which
				' reverses their yyyyMMdd order.
				inverted = DateTime.MaxValue
				inverted = New DateTime(inverted.Ticks - parsed.Ticks)
				key = inverted.ToString("yyyyMMdd")
			End If
			Return key
		End Function

		''' <summary>
		''' Sets whether the next paint fetches thumbnails, and pushes the row count to the owner
		''' and repaints once rows exist.
		''' </summary>
		Public Sub SetPendingRedraw(pending As Boolean)
			_pendingRedraw = pending
			If ItemsReady Then
				_owner.SetItemCount(_rows.Length)
				Invalidate()
			End If
		End Sub

		''' <summary>
		''' Starts a background load that replaces the files and rebuilds with no filter, then on
		''' the UI thread repaints without fetching and calls onComplete.
		''' </summary>
		Public Sub LoadItemsAsync(files As MediaFile(), onComplete As MethodInvoker)
			Dim previousThread As Thread = Nothing
			If _loadThread IsNot Nothing AndAlso _loadThread.IsAlive Then
				_loadThread.Abort()
				previousThread = _loadThread
			End If
			' Errors are logged, and onComplete is not called after a failure.
			_loadThread = New Thread(Sub()
										 Try
											 ' Waiting for the aborted loader means two rebuilds
											 ' never run at once.
											 If previousThread IsNot Nothing Then
												 previousThread.Join()
											 End If
											 SetItems(files)
											 RebuildRows(Nothing)
											 ' Painting and the callback run on the UI thread.
											 Program.InvokeOnUi(New MethodInvoker(Sub()
																					  SetPendingRedraw(False)
																					  If onComplete IsNot Nothing Then
																						  onComplete.Invoke()
																					  End If
																				  End Sub))
										 Catch ex As Exception
											 ErrorLog.WriteExceptionToLog(ex)
										 End Try
									 End Sub) With {.IsBackground = True}
			_loadThread.Start()
		End Sub

		''' <summary>
		''' Rebuilds with the current filter in the background, then restores the selected value and
		''' scroll position; when a loader is already alive nothing happens.
		''' </summary>
		Public Sub RefreshAsync(showLoading As Boolean)
			' Scroll position and selection are read before the rebuild replaces the rows.
			Dim targetRow As Integer = GetScrollIndex()
			Dim targetValue As String = GetSelectedValue()
			If _loadThread Is Nothing OrElse Not _loadThread.IsAlive Then
				_loadThread = New Thread(Sub()
											 Try
												 RebuildRows(_filter)
												 Program.InvokeOnUi(New MethodInvoker(Sub()
																						  SetPendingRedraw(showLoading)
																						  SelectValue(targetValue)
																						  ' If the old value no longer exists and a different
																						  ' row is now selected, the owner gets an action
																						  ' event so dependent views follow the new selection.
																						  If String.Compare(GetSelectedValue(), targetValue, StringComparison.OrdinalIgnoreCase) <> 0 Then
																							  _owner.OnAction(New ActionEventArgs(False))
																						  End If
																						  ScrollToIndex(targetRow)
																					  End Sub))
											 Catch ex As Exception
												 ErrorLog.WriteExceptionToLog(ex)
											 End Try
										 End Sub) With {.IsBackground = True}
				_loadThread.Start()
			End If
		End Sub

		''' <summary>
		''' Starts a refresh when any changed file is among the current files, matched by
		''' GetSortKey; a Nothing list refreshes at once. Both paths stamp _cacheInvalidatedTicks so
		''' GetTagThumbnail will rebuild its map on a miss.
		''' </summary>
		Public Sub RefreshIfAffected(files As IList(Of MediaFile))
			If _files IsNot Nothing Then
				' A Nothing list means the changed files are not known, so a refresh is started
				' without checking.
				If files Is Nothing Then
					_cacheInvalidatedTicks = DateTime.UtcNow.Ticks
					RefreshAsync(True)
					Return
				End If
				' Building a set of the changed keys makes the scan over the current files a
				' single pass.
				Dim changedKeys As New HashSet(Of Long)(files.Count)
				For i As Integer = 0 To files.Count - 1
					changedKeys.Add(files(i).GetSortKey())
				Next
				' The first match is enough, so the scan stops there.
				For i As Integer = _files.Length - 1 To 0 Step -1
					If changedKeys.Contains(_files(i).GetSortKey()) Then
						_cacheInvalidatedTicks = DateTime.UtcNow.Ticks
						RefreshAsync(True)
						Return
					End If
				Next
			End If
		End Sub

		Protected Overrides Function MapIndex(index As Integer) As Integer
			Return index
		End Function

		''' <summary>
		''' Position of a row's thumbnail: picture sizes 3 and below place it near the top-left,
		''' larger sizes centre it when it fits with a margin of 4 scaled units on each side. For
		''' example, a 200-pixel row with a 150-pixel thumbnail moves it 25 pixels right.
		''' </summary>
		Protected Overrides ReadOnly Property GetItemLocation(index As Integer, itemSize As Size) As Point
			Get
				Dim bounds As Rectangle = GetItemBounds(index)
				Dim itemLocation As Point = bounds.Location
				If CInt(SettingsHub.ThumbPanelSettings.PictureSize) <= 3 Then
					itemLocation.X += DisplayScale.ScaleTable(4)
					itemLocation.Y += DisplayScale.ScaleTable(3)
				Else
					If GetThumbSize() + DisplayScale.ScaleTable(4) * 2 >= bounds.Width Then
						itemLocation.X += DisplayScale.ScaleTable(4)
					Else
						itemLocation.X += (bounds.Width - GetThumbSize()) \ 2
					End If
					itemLocation.Y += DisplayScale.ScaleTable(6)
				End If
				Return itemLocation
			End Get
		End Property

		''' <summary>
		''' With stripes off every row reports as alternate; with stripes on, odd indexes do.
		''' </summary>
		Protected Overrides Function IsAlternateRow(index As Integer) As Boolean
			Dim alternate As Boolean
			If Not _useAlternateRows Then
				alternate = True
			Else
				alternate = index Mod 2 = 1
			End If
			Return alternate
		End Function

		''' <summary>
		''' Headers are unselectable only under letter grouping; tag-group headers can be selected,
		''' which GetEffectiveTagCode relies on.
		''' </summary>
		Public Overrides Function IsItemSelectable(index As Integer) As Boolean
			Dim selectable As Boolean
			If index < 0 Then
				selectable = False
			ElseIf Not _selection.GroupByLetter Then
				selectable = True
			Else
				selectable = Not _rows(index).IsNegative()
			End If
			Return selectable
		End Function

		''' <summary>
		''' Painting takes _rowsLock, so it waits while a rebuild is in progress.
		''' </summary>
		Protected Overrides Sub OnPaint(e As PaintEventArgs)
			SyncLock _rowsLock
				MyBase.OnPaint(e)
			End SyncLock
		End Sub

		''' <summary>
		''' With no grouping a row is enabled when selected or when _origin is unset; with grouping,
		''' header rows are drawn disabled.
		''' </summary>
		Protected Overrides Function IsItemEnabled(index As Integer, selected As Boolean) As Boolean
			Dim enabled As Boolean
			If Not _selection.GroupByLetter AndAlso _selection.GroupTag = 0 Then
				enabled = selected OrElse _origin Is Nothing
			Else
				enabled = Not _rows(index).IsNegative()
			End If
			Return enabled
		End Function

		''' <summary>
		''' Decides whether to fetch this row's thumbnail now and queues a paint that draws the
		''' tag's placeholder, then any thumbnail over it. Fetching happens only while
		''' _pendingRedraw is set and the row is visible.
		''' </summary>
		Protected Overrides Function TryLoadThumbnail(index As Integer, row As RowContext, firstVisible As Integer, lastVisible As Integer) As Boolean
			Dim thumbnail As Bitmap = Nothing
			Dim hasThumbnail As Boolean
			' The first paint of a row past the visible range clears the flag, so later paints
			' draw placeholders only and rows no longer on screen do not fetch images.
			If Not _pendingRedraw OrElse index < firstVisible OrElse index > lastVisible Then
				thumbnail = Nothing
				hasThumbnail = False
				If index > lastVisible Then
					_pendingRedraw = False
				End If
			Else
				hasThumbnail = GetThumbnail(index, thumbnail)
			End If
			' The paint runs later on the row's canvas; thumbnail and hasThumbnail are captured as
			' they are now.
			row.Canvas.QueuePaint(Sub(g As Graphics)
									  Dim bounds As New Rectangle(New Point(0, 0), _thumbSize)
									  Select Case _groupingTag
										  Case TagCode.Album
											  If thumbnail Is Nothing Then
												  If _albumPlaceholder IsNot Nothing Then
													  SyncLock _albumPlaceholder
														  g.DrawImage(_albumPlaceholder, bounds.Location)
													  End SyncLock
												  Else
													  ArtworkIcons.DrawDiscPlaceholder(g, bounds, _themeSet.Normal)
												  End If
											  End If
										  Case TagCode.AlbumArtist, TagCode.Artist, TagCode.Composer, TagCode.Artists, TagCode.ArtistsWithArtistRole, TagCode.ArtistsWithPerformerRole, TagCode.ArtistsWithGuestRole, TagCode.ArtistsWithRemixerRole, TagCode.SortComposer, TagCode.OriginalArtist
											  If thumbnail Is Nothing Then
												  SyncLock _artistPlaceholder
													  g.DrawImage(_artistPlaceholder, bounds.Location)
												  End SyncLock
											  End If
										  Case TagCode.Genre, TagCode.GenreCategory, TagCode.Grouping
											  If thumbnail Is Nothing Then
												  SyncLock _genericPlaceholder
													  g.DrawImage(_genericPlaceholder, bounds.Location)
												  End SyncLock
											  End If
										  Case TagCode.PodcastSubscription
											  g.Clear(_colorTheme.Normal.BackColor)
										  Case TagCode.Playlists
										  Case Else
											  SyncLock _genericPlaceholder
												  g.DrawImage(_genericPlaceholder, bounds.Location)
											  End SyncLock
									  End Select
									  ' The thumbnail replaces the placeholder; DrawThumbnail
									  ' disposes it, except for podcast covers.
									  If thumbnail IsNot Nothing Then
										  g.Clear(_colorTheme.Normal.BackColor)
										  DrawThumbnail(g, thumbnail, bounds)
									  End If
									  ' The row is marked as having a thumbnail only when
									  ' GetThumbnail reported success.
									  If hasThumbnail Then
										  row.ThumbBounds.Size = _thumbSize
										  row.HasThumbnail = True
									  End If
								  End Sub)
			Return hasThumbnail
		End Function

		''' <summary>
		''' Loads and draws the thumbnail inside the queued paint, and always marks the row as
		''' having one, even when no image is found.
		''' </summary>
		Protected Overrides Function QueueThumbnailPaint(index As Integer, row As RowContext) As Boolean
			row.Canvas.QueuePaint(Sub(g As Graphics)
									  Dim bounds As New Rectangle(New Point(0, 0), _thumbSize)
									  Dim thumbnail As Bitmap = Nothing
									  If GetThumbnail(index, thumbnail) AndAlso thumbnail IsNot Nothing Then
										  g.Clear(_colorTheme.Normal.BackColor)
										  DrawThumbnail(g, thumbnail, bounds)
									  End If
									  row.ThumbBounds.Size = _thumbSize
									  row.HasThumbnail = True
								  End Sub)
			Return True
		End Function

		''' <summary>
		''' Returns False only when rows are not ready; otherwise True means handled, even when
		''' thumbnail is Nothing and the placeholder stays.
		''' </summary>
		Private Function GetThumbnail(index As Integer, ByRef thumbnail As Bitmap) As Boolean
			thumbnail = Nothing
			Dim rows As ZeroSeparatedString()
			Dim tag As TagCode
			If ItemsReady Then
				' A local copy keeps indexing the same array even if a rebuild swaps _rows during
				' the call.
				rows = _rows
				tag = _groupingTag
				Dim artistName As String
				Select Case tag
					Case TagCode.Playlists
					Case TagCode.Album
						Dim file As MediaFile = Nothing
						Dim key As String
						If index < rows.Length Then
							' Header rows have no artwork.
							If rows(index).IsNegative() Then
								Return True
							End If
							key = rows(index).GetLastPart()
							If key Is Nothing Then
								file = Nothing
							Else
								_albumFiles.TryGetValue(key, file)
							End If
							' Album rows are built with count 0, so a file without an album gets
							' no thumbnail here; otherwise the small cached album thumbnail is
							' loaded.
							If file Is Nothing OrElse Not file.HasAlbum() AndAlso rows(index).Count <> 1 Then
								thumbnail = Nothing
							Else
								thumbnail = ArtworkService2.ArtworkFileCache.LoadThumbnailBitmap(file, ArtworkSize.Small)
							End If
						End If
						Return True
					Case TagCode.AlbumArtist, TagCode.Artist, TagCode.Composer, TagCode.Artists, TagCode.ArtistsWithArtistRole, TagCode.ArtistsWithPerformerRole, TagCode.ArtistsWithGuestRole, TagCode.ArtistsWithRemixerRole, TagCode.SortComposer, TagCode.OriginalArtist
						If index < rows.Length Then
							If rows(index).IsNegative() Then
								Return True
							End If
							artistName = rows(index).GetLastPart()
							' When album covers are forced, artists show artwork from one of their
							' files instead of an artist image.
							If SettingsHub.ThumbPanelSettings.AlwaysShowAlbumCover Then
								thumbnail = GetTagThumbnail(If(_selection.GroupTag = 0, artistName, rows(index).GetCombinedParts()))
								Return thumbnail IsNot Nothing
							End If
							' No image is sought for an empty name, the empty-value text, or
							' Various Artists, unless Various Artists already has a cached entry.
							If artistName Is Nothing OrElse artistName = Localiser.EmptyValueText OrElse String.Compare(artistName, AlbumGroupingSettings.VariousArtistsText, StringComparison.OrdinalIgnoreCase) = 0 AndAlso Not ArtistData.ArtistThumbs.HasCachedEntry(AlbumGroupingSettings.VariousArtistsText) Then
								Return True
							End If
							' A cached artist image is used at once; a lookup that found no cache
							' entry means the image still needs fetching.
							Dim isCached As Boolean = ArtistData.ArtistThumbs.TryLoadThumbBitmap(artistName, thumbnail)
							If thumbnail IsNot Nothing Then
								Return True
							End If
							' File artwork is shown in the meantime while an artist image is
							' requested.
							thumbnail = GetTagThumbnail(If(_selection.GroupTag = 0, artistName, rows(index).GetCombinedParts()))
							' Requests are queued and drained by at most two tasks. Each task
							' takes the oldest request, fetches and renders the image, caches it
							' for the row, and draws it straight to screen; it leaves when the
							' queue is empty, decrementing the count under the same lock.
							If Not isCached Then
								SyncLock _artistRequests
									_artistRequests.Add(New KeyValuePair(Of Integer, String)(index, artistName))
									If _workerCount < 2 Then
										Interlocked.Increment(_workerCount)
										Task.Factory.StartNew(Sub()
																  ' The generation is read when the task starts, so
																  ' any rebuild after that blocks the task's screen
																  ' draws.
																  Dim generation As Integer = _generation
																  Do
																	  Try
																		  Dim rowIndex As Integer
																		  Dim requestedArtist As String
																		  SyncLock _artistRequests
																			  If _artistRequests.Count = 0 Then
																				  Interlocked.Decrement(_workerCount)
																				  Exit Do
																			  End If
																			  ' Taking the request out under the lock means no
																			  ' request is handled twice by the two tasks.
																			  rowIndex = _artistRequests(0).Key
																			  requestedArtist = _artistRequests(0).Value
																			  _artistRequests.RemoveAt(0)
																		  End SyncLock
																		  Dim artwork As ByteBuffer = ArtistData.ArtistThumbs.FetchThumbnail(requestedArtist, Nothing)
																		  ' An empty fetch result draws nothing, and the row
																		  ' keeps its interim image.
																		  If artwork.HasData() Then
																			  Dim canvas As New FileServices.AlbumArtRenderer(_thumbSize)
																			  Try
																				  canvas.Render(Sub(g As Graphics)
																									g.Clear(_colorTheme.Normal.BackColor)
																									DrawThumbnail(g, ImageLoader.LoadBitmap(artwork), New Rectangle(New Point(0, 0), _thumbSize))
																								End Sub)
																				  ' The rendered image is cached for the row whether
																				  ' or not it is drawn now.
																				  CacheThumbnail(rowIndex, canvas)
																				  Program.InvokeOnUi(New MethodInvoker(Sub()
																														   Dim bounds As New Rectangle(GetItemLocation(rowIndex, _thumbSize), _thumbSize)
																														   ' The direct draw happens only if the row is still
																														   ' on screen and no rebuild has happened since the
																														   ' task began.
																														   If bounds.Bottom > 0 AndAlso bounds.Top < CType(Me, ScrollHost).Height AndAlso generation = _generation Then
																															   Using g As Graphics = CreateGraphics()
																																   canvas.DrawTo(g, bounds.Location)
																															   End Using
																														   End If
																													   End Sub))
																			  Finally
																				  canvas.Release()
																			  End Try
																		  End If
																	  Catch ex As Exception
																	  End Try
																  Loop
															  End Sub)
									End If
								End SyncLock
							End If
							Return thumbnail IsNot Nothing
						End If
						Debugger.Break()
						Return True
					' Podcast rows index _files directly; a feed that is not found shows the RSS
					' icon. These images are not disposed after drawing.
					Case TagCode.PodcastSubscription
						Dim feed As PodcastFeed = SubscriptionManager.FindById(CInt(_files(index).GetTagValue(TagCode.PodcastSubscription)))
						If feed Is Nothing Then
							thumbnail = IconResources.RssFeedIcon
						Else
							thumbnail = feed.GetCoverImage()
						End If
						Return True
					Case Else
						' Index 0 is looked up only when it is a real value row rather than the
						' All row (value Nothing) or the empty-value row.
						If index > 0 OrElse rows(0).GetLastPart() IsNot Nothing AndAlso rows(0).GetLastPart() <> Localiser.EmptyValueText Then
							Try
								thumbnail = GetTagThumbnail(If(_selection.GroupTag = 0, rows(index).GetLastPart(), rows(index).GetCombinedParts()))
							Catch ex As Exception
							End Try
						End If
						Return True
				End Select
			End If
			Return False
		End Function

		''' <summary>
		''' Finds artwork for a tag value. Tags other than album and artist ones try the shared
		''' artwork cache first. Otherwise the value is looked up in a map from tag value to a
		''' representative file, built from the files on first use and rebuilt when the tag, group
		''' tag or file set changes.
		''' </summary>
		Private Function GetTagThumbnail(key As String) As Bitmap
			If key Is Nothing Then
				key = ""
			End If
			' Album and artist tags skip the shared cache and go straight to the file map.
			Select Case _groupingTag
				Case TagCode.Album, TagCode.AlbumArtist, TagCode.Artist, TagCode.Composer, TagCode.Artists, TagCode.ArtistsWithArtistRole, TagCode.ArtistsWithPerformerRole, TagCode.ArtistsWithGuestRole, TagCode.ArtistsWithRemixerRole, TagCode.SortAlbum, TagCode.SortComposer, TagCode.OriginalArtist
				Case Else
					Dim cached As Bitmap = ArtworkCache.GetThumbnail(key)
					If cached IsNot Nothing Then
						Return cached
					End If
			End Select
			Dim sizeKind As ArtworkSize
			Dim file As MediaFile = Nothing
			Dim image As FileServices.ImageCodec
			SyncLock _thumbCacheLock
				' SetItems sets _cacheTag to None, so new files also trigger a rebuild here.
				If _groupingTag <> _cacheTag OrElse _selection.GroupTag <> _cacheGroupTag Then
					_cacheTag = _groupingTag
					_cacheGroupTag = _selection.GroupTag
					_thumbFiles = New Dictionary(Of String, MediaFile)(1103, StringComparer.OrdinalIgnoreCase)
					Dim primaryTag As TagCode = _selection.PrimaryTag
					Dim otherFiles As New Dictionary(Of String, MediaFile)(1103, StringComparer.OrdinalIgnoreCase)
					Try
						Dim groupValue As String = Nothing
						Dim values As String() = New String(99) {}
						' Only files with an audio category and at least one picture, that are not
						' podcasts or radio, are candidates; an exception stops the scan and keeps
						' the entries gathered so far.
						For Each candidate As MediaFile In _files
							If candidate.IsNotPodcastOrRadio() AndAlso candidate.HasAudioCategory() AndAlso candidate.Artwork.GetPictureCount() > 0 Then
								Dim lastIndex As Integer = candidate.GetTagValues(primaryTag, values, True)
								If _selection.GroupTag <> 0 Then
									groupValue = candidate.GetTagValue(_selection.GroupTag)
								End If
								' Files with no value are filed under the empty-value text.
								If lastIndex = -1 OrElse lastIndex = 0 AndAlso values(0).Length = 0 Then
									If Not _thumbFiles.ContainsKey(Localiser.EmptyValueText) Then
										_thumbFiles.Add(Localiser.EmptyValueText, candidate)
									End If
								Else
									For i As Integer = 0 To lastIndex
										Dim existing As MediaFile = Nothing
										Dim value As String = values(i)
										If groupValue IsNot Nothing Then
											value = groupValue & value
										End If
										' A file's first value wins over values found in later
										' positions, which only fill gaps through otherFiles; in
										' both maps a track numbered 1 replaces a file that is not
										' track 1.
										If i = 0 Then
											If Not _thumbFiles.TryGetValue(value, existing) Then
												_thumbFiles.Add(value, candidate)
											ElseIf existing.GetTrackNumber() <> 1 AndAlso candidate.GetTrackNumber() = 1 Then
												_thumbFiles(value) = candidate
											End If
										ElseIf Not otherFiles.TryGetValue(value, existing) Then
											otherFiles.Add(value, candidate)
										ElseIf existing.GetTrackNumber() <> 1 AndAlso candidate.GetTrackNumber() = 1 Then
											otherFiles(value) = candidate
										End If
									Next
								End If
							End If
						Next
					Catch ex As Exception
					End Try
					' Values seen only in later positions are added where the first-value map has
					' no entry.
					For Each entry As KeyValuePair(Of String, MediaFile) In otherFiles
						If Not _thumbFiles.ContainsKey(entry.Key) Then
							_thumbFiles.Add(entry.Key, entry.Value)
						End If
					Next
					_cacheBuiltTicks = DateTime.UtcNow.Ticks
				End If
				sizeKind = CType(If(CInt(SettingsHub.ThumbPanelSettings.PictureSize) < 4, 1, 2), ArtworkSize)
				' On a miss with no invalidation since the map was built, Nothing is returned;
				' otherwise the map is rebuilt and the lookup retried once. Setting the
				' invalidation time to 0 keeps the retry from looping, and the lock is re-entrant
				' on the same thread.
				If Not _thumbFiles.TryGetValue(key, file) Then
					If _cacheInvalidatedTicks <= _cacheBuiltTicks Then
						Return Nothing
					End If
					_cacheTag = TagCode.None
					_cacheInvalidatedTicks = 0L
					Return GetTagThumbnail(key)
				End If
				' A stored thumbnail is preferred; otherwise the full artwork is decoded.
				If ArtworkService2.ArtworkFileCache.HasThumbnail(file, sizeKind) Then
					Return ArtworkService2.ArtworkFileCache.LoadThumbnailBitmap(file, sizeKind)
				End If
				image = ArtworkService2.GetArtworkData(file)
				Return If(image Is Nothing, Nothing, image.ToBitmap())
			End SyncLock
		End Function

		''' <summary>
		''' Draws the image scaled to the bounds width, round when circle art is active, and
		''' disposes it afterwards; podcast images are kept because they come from the feed or an
		''' icon resource.
		''' </summary>
		Private Sub DrawThumbnail(g As Graphics, image As Bitmap, bounds As Rectangle)
			Try
				bounds = New Rectangle(bounds.Location, ImageLoader.GetScaledSize(image, bounds.Width))
				ArtworkIcons.DrawArtwork(g, image, bounds, _hasArtistGroup, _themeSet.Normal.BackColor, Color.FromArgb(175, _themeSet.Normal.BlendWithBack(0.2)), Nothing)
				g.SmoothingMode = SmoothingMode.None
			Finally
				' The Finally disposes the bitmap even when drawing fails, so callers must not use
				' it after this call.
				If _groupingTag <> TagCode.PodcastSubscription Then
					image.Dispose()
				End If
			End Try
		End Sub

		''' <summary>
		''' Only in circle-art mode does the selected row get a round backing disc, pressed-coloured
		''' when unfocused; every other case draws no selection frame here.
		''' </summary>
		Protected Overrides Sub DrawSelectionFrame(g As Graphics, frameLocation As Point, index As Integer, column As Integer, selected As Boolean, frameSize As Size)
			If _hasArtistGroup AndAlso index = GetSelectedIndex() Then
				Dim scheme As ColorScheme
				If Not Focused Then
					scheme = _themeSet.Pressed
				Else
					scheme = _themeSet.Selected
				End If
				ArtworkIcons.DrawPlaceholderArt(g, frameLocation, _thumbSize, scheme.BackColor, scheme.GradientEndColor)
			End If
		End Sub

		Public Overrides ReadOnly Property GetItemText(index As Integer, column As Integer) As String
			Get
				Return GetDisplayText(index)
			End Get
		End Property

		''' <summary>
		''' Text for tooltips: "" for index 0 and out-of-range rows; album rows turn their key into
		''' the album name through _albumFiles.
		''' </summary>
		Private Function GetDisplayText(index As Integer) As String
			Dim displayText As String
			If index <= 0 Then
				displayText = ""
			ElseIf _groupingTag <> TagCode.Album Then
				displayText = If(index >= _rows.Length, "", _rows(index).GetLastPart())
			ElseIf index >= _rows.Length Then
				displayText = ""
			Else
				Dim file As MediaFile = Nothing
				' A key with no file in _albumFiles shows as "".
				If Not _albumFiles.TryGetValue(_rows(index).GetLastPart(), file) Then
					displayText = ""
				Else
					displayText = file.GetTagValue(TagCode.Album)
				End If
			End If
			Return displayText
		End Function

		''' <summary>
		''' Row key for type-ahead, with "" for the All row, out-of-range indexes and Nothing
		''' values.
		''' </summary>
		Private Function GetRowValue(index As Integer) As String
			If index > 0 AndAlso index < _rows.Length Then
				Dim value As String = _rows(index).Value
				If value IsNot Nothing Then
					Return value
				End If
			End If
			Return ""
		End Function

		''' <summary>
		''' Header rows under letter or tag grouping are drawn here in full: background by state,
		''' bold text aligned to the row's bottom, and a fading rule under it; every other row uses
		''' the base background.
		''' </summary>
		Protected Overrides Sub DrawItemBackground(g As Graphics, index As Integer, bounds As Rectangle, clipLeft As Integer, clipTop As Integer, backBrush As SolidBrush, state As ArtworkRenderer, finalBounds As Rectangle)
			If _selection.GroupByLetter OrElse _selection.GroupTag <> 0 Then
				If index < _rows.Length AndAlso _rows(index).IsNegative() Then
					Dim headerFont As Font = If(_selection.ListMode, Fonts.BoldFont, If(SettingsHub.ThumbPanelSettings.PictureSize = ArtworkSize.Small, Fonts.BoldPlus075Font, Fonts.BoldPlus15Font))
					Dim scheme As ColorScheme
					Dim fontHeight As Integer
					Dim headerText As String
					Select Case state
						Case ArtworkRenderer.Pressed
							scheme = _owner.ColorTheme.Pressed
						Case ArtworkRenderer.Selected
							scheme = _owner.ColorTheme.Selected
						Case Else
							scheme = If(Not IsAlternateRow(index), _owner.ColorTheme.Normal, _owner.AlternateColorTheme.Normal)
					End Select
					' The header background is filled only when _origin is unset.
					If _origin Is Nothing Then
						scheme.FillBackground(g, bounds)
					End If
					fontHeight = DisplayScale.GetFontHeight(headerFont)
					If _selection.ListMode AndAlso _selection.GroupTag <> 0 Then
						bounds.X += DisplayScale.ScaleTable(3)
						bounds.Width -= DisplayScale.ScaleTable(3)
					End If
					' The text sits a small margin above the row bottom, so tall thumbnail rows
					' keep headers near the items they label.
					bounds.Y = bounds.Bottom - fontHeight - DisplayScale.ScaleTable(If(_selection.ListMode, 2, If(SettingsHub.ThumbPanelSettings.PictureSize = ArtworkSize.Small, 5, 8)))
					bounds.Height = fontHeight
					headerText = _rows(index).GetLastPart()
					' An empty group value shows the unknown-tag message for the group tag.
					scheme.DrawAlignedText(g, If(headerText.Length = 0, TextUtilities.UnknownTagMessage(_selection.GroupTag), headerText), headerFont, bounds, ContentAlignment.MiddleLeft, TextFlags.SingleLine, TextTrimming.Ellipsis, 1.0)
					bounds.Y += fontHeight + 1
					ArtworkIcons.DrawFadingLine(g, New Point(bounds.X + DisplayScale.ScaleTable(3), bounds.Y), scheme.BlendWithBack(0.2), New Point(bounds.Right - 1, bounds.Y), scheme.BackColor)
					Return
				End If
			End If
			MyBase.DrawItemBackground(g, index, bounds, clipLeft, clipTop, backBrush, state, finalBounds)
		End Sub

		''' <summary>
		''' Draws the row text for each tag kind; any exception is swallowed, so a row that fails to
		''' draw stays blank instead of breaking the paint.
		''' </summary>
		Protected Overrides Sub DrawItemContent(g As Graphics, index As Integer, column As Integer, bounds As Rectangle, alignment As ContentAlignment, scheme As ColorScheme, state As ArtworkRenderer)
			Dim countBounds As Rectangle
			Try
				Dim title As String
				Dim feed As PodcastFeed
				Dim textAlignment As ContentAlignment = ContentAlignment.TopLeft
				Dim downloaded As Integer
				Dim subText As String
				Dim textBounds As Rectangle = bounds
				Select Case _groupingTag
					Case TagCode.Playlists
						scheme.DrawAlignedText(g, _files(index).GetTagValue(TagCode.Playlists), Fonts.BaseFont, bounds, ContentAlignment.MiddleLeft, TextFlags.EndEllipsis, TextTrimming.Ellipsis, 1.0)
					Case TagCode.PodcastSubscription
						' With subscription artwork shown the text sits right of the cover;
						' otherwise it is centred vertically with a small indent.
						If SettingsHub.SubscriptionsPanelSettings.ShowSubscriptionArtwork Then
							textBounds.X += _thumbSize.Width + DisplayScale.ScaleTable(9)
							textBounds.Width -= _thumbSize.Width + DisplayScale.ScaleTable(9)
						Else
							textAlignment = ContentAlignment.MiddleLeft
							textBounds.X += DisplayScale.ScaleTable(4)
							textBounds.Y -= DisplayScale.ScaleTable(1)
							textBounds.Width -= DisplayScale.ScaleTable(4)
						End If
						feed = SubscriptionManager.FindById(CInt(_files(index).GetTagValue(TagCode.PodcastSubscription)))
						' Feeds not found, or with InstanceId -1, show no download count.
						downloaded = If(feed Is Nothing OrElse feed.InstanceId = -1, 0, feed.CountDownloaded())
						textBounds.Y += 1 + DisplayScale.ScaleTable(2)
						' Badge width grows with digit count: below 100 it adds 6 scaled units to
						' the line height; above that, floor(log10) times 6 units, so 250 adds 12
						' and 1500 adds 18.
						countBounds.Size = New Size(DisplayScale.LineHeight + If(downloaded < 100, DisplayScale.ScaleTable(6), CInt(Math.Floor(Math.Log10(downloaded))) * DisplayScale.ScaleTable(6)), DisplayScale.LineHeight)
						Dim textArea As Rectangle
						countBounds.Location = New Point(CType(Me, ScrollHost).ClientSize().Width - countBounds.Width - DisplayScale.ScaleTable(3), textBounds.Y)
						textArea = New Rectangle(textBounds.X, textBounds.Y, CType(Me, ScrollHost).ClientSize().Width - If(downloaded = 0, 0, countBounds.Width + DisplayScale.ScaleTable(3)) - textBounds.X, DisplayScale.LineHeight)
						If downloaded > 0 Then
							Dim badge As ColorScheme = BarImageRenderer.SkinColors.Indicators.CountBadge
							' A skin without a badge colour gets the row's accent and a blended
							' background.
							If badge.BackColor.IsEmpty Then
								badge.AccentColor = scheme.AccentColor
								badge.BackColor = _themeSet.Normal.BlendWithBack(0.2)
							End If
							badge.FillBackground(g, countBounds)
							badge.DrawAlignedText(g, downloaded.ToString(), Fonts.BoldFont, countBounds, ContentAlignment.MiddleCenter, TextFlags.SingleLine, TextTrimming.None, 1.0)
						End If
						' Feeds marked hidden get a warning icon before the title, which pushes
						' the title right by one icon width.
						If feed IsNot Nothing AndAlso feed.IsHidden Then
							g.DrawImage(IconResources.WarningIcon, New Point(textArea.X, textArea.Y + (textArea.Height - DisplayScale.BaseUnit) \ 2))
							textArea.X += DisplayScale.BaseUnit
							textArea.Width -= DisplayScale.BaseUnit
						End If
						scheme.DrawAlignedText(g, If(feed Is Nothing, _files(index).GetTagValue(TagCode.Title), feed.Title), Fonts.BaseFont, textArea, ContentAlignment.MiddleLeft, TextFlags.SingleLine, TextTrimming.Ellipsis, 1.0)
						If SettingsHub.SubscriptionsPanelSettings.ShowSubscriptionArtwork Then
							If feed IsNot Nothing AndAlso feed.IsHidden Then
								textArea.X -= DisplayScale.BaseUnit
								textArea.Width += DisplayScale.BaseUnit
							End If
							textArea.X += DisplayScale.ScaleTable(1)
							textArea.Width = CType(Me, ScrollHost).ClientSize().Width - textBounds.X
							textArea.Y += DisplayScale.LineHeight
							textArea.Height = DisplayScale.SmallLineHeight * 2
							TextRenderHelper.DrawText(g, If(feed Is Nothing, "", feed.Description), Fonts.SmallFont, If(scheme.HoverColor.IsEmpty, scheme.BlendWithBack(If(Not scheme.IsDarkRole(ColorRole.Foreground), 0.45, 0.85)), scheme.HoverColor), textArea, ContentAlignment.TopLeft, TextFlags.SingleLine, TextTrimming.WordWrap)
						End If
					Case Else
						' Picture sizes 3 and below put the caption beside the thumbnail, centred
						' on the two text lines unless stats are hidden; larger sizes centre it
						' under the thumbnail.
						If CInt(SettingsHub.ThumbPanelSettings.PictureSize) <= 3 Then
							textBounds.X += _thumbSize.Width + DisplayScale.ScaleTable(9)
							textBounds.Width -= _thumbSize.Width + DisplayScale.ScaleTable(9)
							If _selection.ListMode OrElse SettingsHub.ThumbPanelSettings.HideAlbumStats Then
								textAlignment = ContentAlignment.MiddleLeft
							Else
								textBounds.Y += (_thumbSize.Height - DisplayScale.LineHeight - DisplayScale.SmallLineHeight) \ 2 - 1
							End If
						Else
							textBounds.Y += _thumbSize.Height + DisplayScale.ScaleTable(6)
							textBounds.Width = bounds.Width
							textAlignment = ContentAlignment.TopCenter
						End If
						Dim file As MediaFile = Nothing
						Dim year As String
						Dim subBounds As Rectangle = textBounds
						subBounds.X += DisplayScale.ScaleTable(1)
						subBounds.Y += DisplayScale.LineHeight
						subBounds.Height = DisplayScale.SmallLineHeight
						If ItemsReady Then
							' The All row shows a tag-specific "All ..." title with the album or
							' track count as its subtitle.
							If index = 0 AndAlso Not _selection.HideAllItem Then
								If _selection.ListMode AndAlso _selection.GroupTag <> 0 Then
									textBounds.X = DisplayScale.ScaleTable(3)
								End If
								subText = TextUtilities.FormatCount(If(_countAlbums, CountKind.Albums, CountKind.Tracks), _rows(0).Count)
								Select Case _groupingTag
									Case TagCode.AlbumArtist, TagCode.Artist, TagCode.Artists, TagCode.ArtistsWithArtistRole, TagCode.ArtistsWithPerformerRole, TagCode.ArtistsWithGuestRole, TagCode.ArtistsWithRemixerRole, TagCode.OriginalArtist
										title = Localiser.GetText("Main.msg.AllArtist", "All Artists")
									Case TagCode.Composer
										title = Localiser.GetText("Main.msg.AllComps", "All Composers")
									Case TagCode.Album
										title = Localiser.GetText("Main.msg.AllAlbum", "All Albums")
									Case TagCode.Genre, TagCode.GenreCategory
										title = Localiser.GetText("Main.msg.AllGenre", "All Genres")
									Case TagCode.Grouping
										title = Localiser.GetText("Main.msg.AllGroup", "All Groupings")
									Case Else
										' Tags without their own wording use the generic label
										' with its count placeholder removed.
										title = Localiser.GetText("Main.msg.Al({", "All  ({0})").Replace("({0})", "")
								End Select
							Else
								If _selection.ListMode AndAlso _selection.GroupTag <> 0 Then
									textBounds.X += DisplayScale.ScaleTable(5)
									textBounds.Width -= DisplayScale.ScaleTable(5)
								End If
								title = _rows(index).GetLastPart()
								' Album rows map their key to the first file of the album for
								' title, album artist and year; other rows show their value and
								' count.
								If _groupingTag = TagCode.Album Then
									If Not _albumFiles.TryGetValue(title, file) Then
										title = Localiser.EmptyValueText
										subText = ""
									Else
										title = file.GetTagValue(TagCode.Album)
										year = GetYearText(file)
										subText = file.GetTagValue(TagCode.AlbumArtist) & If(year.Length = 0, "", ", " & year)
									End If
								Else
									subText = TextUtilities.FormatCount(If(_countAlbums, CountKind.Albums, CountKind.Tracks), _rows(index).Count)
								End If
							End If
							' Empty titles show the unknown text in brackets.
							scheme.DrawAlignedText(g, If(title.Length = 0, "[" & Localiser.UnknownText & "]", title), Fonts.BaseFont, textBounds, textAlignment, TextFlags.SingleLine, TextTrimming.Ellipsis, 1.0)
							' Subtitles are drawn only in thumbnail mode, at picture sizes 3 and
							' below, with stats not hidden.
							If Not _selection.ListMode AndAlso CInt(SettingsHub.ThumbPanelSettings.PictureSize) <= 3 AndAlso Not SettingsHub.ThumbPanelSettings.HideAlbumStats Then
								TextRenderHelper.DrawText(g, subText, Fonts.SmallFont, If(scheme.HoverColor.IsEmpty, scheme.BlendWithBack(If(Not scheme.IsDarkRole(ColorRole.Foreground), 0.5, 0.65)), scheme.HoverColor), subBounds, textAlignment, TextFlags.SingleLine, TextTrimming.Ellipsis)
							End If
						End If
				End Select
			Catch ex As Exception
			End Try
		End Sub

		''' <summary>
		''' Supplies the selected files from the drag source as file paths; podcasts use the base
		''' behaviour, and a browser with no drag source cannot be dragged.
		''' </summary>
		Protected Overrides Sub GetDragData(index As Integer, column As Integer, ByRef data As Object, ByRef effects As DragDropEffects)
			If _groupingTag = TagCode.PodcastSubscription Then
				MyBase.GetDragData(index, column, data, effects)
				Return
			End If
			If _fileSource Is Nothing Then
				effects = DragDropEffects.None
				Return
			End If
			effects = DragDropEffects.Copy Or DragDropEffects.Move Or DragDropEffects.Link
			Dim paths As String() = DragDropUtil.GetFilePaths(_fileSource.GetSelectedFiles())
			' The shell drop object is used when supported and there are fewer than 1000 paths;
			' otherwise a standard FileDrop DataObject is used.
			If FileServices.FileDropDataObject.IsSupported AndAlso paths.Length < 1000 Then
				data = New FileServices.FileDropDataObject(paths)
				Return
			End If
			data = New DataObject(DataFormats.FileDrop, paths)
		End Sub

		''' <summary>
		''' Shell drop objects start a helper drag; anything else goes to the base.
		''' </summary>
		Protected Overrides Sub ProcessDrop(data As Object, effects As DragDropEffects)
			If Not TypeOf data Is FileServices.FileDropDataObject Then
				MyBase.ProcessDrop(data, effects)
				Return
			End If
			FileServices.DragDropHelper.StartDrag(Me, DirectCast(data, FileServices.FileDropDataObject), effects)
		End Sub

		Protected Overrides Sub OnGiveFeedback(e As GiveFeedbackEventArgs)
			MyBase.OnGiveFeedback(e)
			DragDropUtil.HandleGiveFeedback(Me, e)
		End Sub

		Protected Overrides Sub OnDragEnter(e As DragEventArgs)
			MyBase.OnDragEnter(e)
			FileServices.DragDropHelper.NotifyDragEnter(Me, e.Data, New Point(e.X, e.Y), e.Effect)
		End Sub

		Protected Overrides Sub OnDragOver(e As DragEventArgs)
			MyBase.OnDragOver(e)
			DragDropUtil.HandleDragOver(e.Data, New Point(e.X, e.Y), e.Effect)
		End Sub

		''' <summary>
		''' The drop target view is cleared before the base handler and the helper run.
		''' </summary>
		Protected Overrides Sub OnDragLeave(e As EventArgs)
			FileServices.DragDropHelper.DropTargetView = ViewKey.Empty
			MyBase.OnDragLeave(e)
			FileServices.DragDropHelper.NotifyDragLeave()
		End Sub

		Protected Overrides Sub OnDragDrop(e As DragEventArgs)
			MyBase.OnDragDrop(e)
			FileServices.DragDropHelper.NotifyDrop(e.Data, New Point(e.X, e.Y), e.Effect)
		End Sub

		''' <summary>
		''' Type-ahead: presses within 1.5 seconds build a prefix, and the first row whose key
		''' starts with it is selected; pressing the same single letter again steps to the next row
		''' when that row also matches.
		''' </summary>
		Protected Overrides Sub OnKeyPress(e As KeyPressEventArgs)
			' Every key press is marked handled, so the base does no type-ahead of its own.
			e.Handled = True
			Dim current As Integer
			Dim target As Integer = GetSelectedIndex()
			If ItemsReady AndAlso Not Char.IsControl(e.KeyChar) Then
				Dim rowTotal As Integer
				' Ticks are 100 ns, so dividing by 10000 gives milliseconds; over 1500 ms restarts
				' the prefix.
				If (DateTime.UtcNow.Ticks - _lastKeyTicks) \ 10000L > 1500L Then
					_typedText = CStr(e.KeyChar)
				Else
					_typedText &= CStr(e.KeyChar)
				End If
				current = GetSelectedIndex()
				rowTotal = _rows.Length
				' When the current row already starts with the single letter, only the next row is
				' checked; if it does not match the selection stays.
				If current > 0 AndAlso _typedText.Length = 1 AndAlso GetRowValue(current).StartsWith(_typedText, StringComparison.OrdinalIgnoreCase) Then
					If current < rowTotal - 1 AndAlso GetRowValue(current + 1).StartsWith(_typedText, StringComparison.OrdinalIgnoreCase) Then
						target = current + 1
						SetSelectedIndex(current + 1)
					End If
				Else
					' Searching from row 1 skips the All row.
					For i As Integer = 1 To rowTotal - 1
						If GetRowValue(i).StartsWith(_typedText, StringComparison.OrdinalIgnoreCase) Then
							target = i
							' Under letter grouping a single letter first finds the header row, so
							' the row after it is selected, while scrolling still targets the
							' header.
							If _selection.GroupByLetter AndAlso _typedText.Length = 1 Then
								i += 1
							End If
							SetSelectedIndex(i)
							Exit For
						End If
					Next
				End If
			End If
			' Scrolls even when nothing changed, as long as some row is selected or was found.
			If target <> -1 Then
				ScrollToIndex(target)
			End If
			_lastKeyTicks = DateTime.UtcNow.Ticks
		End Sub

		''' <summary>
		''' Right-click builds the menu once, lets the owner's event veto or allow it (vetoed by
		''' default when nothing is selected), then updates the play-last text and the paste-image
		''' item before showing it.
		''' </summary>
		Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
			MyBase.OnMouseClick(e)
			If e.Button = MouseButtons.Right AndAlso Not _selection.DisableContextMenu Then
				' The custom items are added only when a derived list has set them and the owner
				' gives no extra items; in that case the play items act on the panel selection.
				If _contextMenu Is Nothing Then
					_contextMenu = New PlacedContextMenu()
					_contextMenu.SuspendLayout()
					_playNowItem = New CommandMenuItem(Localiser.PlayNowMenuText, ApplicationCommand.PlaybackPlayNow)
					_playShuffledItem = New CommandMenuItem(Localiser.GetText("Main.menu.PlayShuf", "Play Shuffled"), ApplicationCommand.PlaybackPlayAllInPanelShuffled)
					_playNextItem = New CommandMenuItem(Localiser.QueueNextMenuText & "      ", ApplicationCommand.PlaybackPlayNext)
					_playLastItem = New CommandMenuItem("", ApplicationCommand.PlaybackPlayLast)
					_contextMenu.Items.AddRange(New ToolStripItem() {_playNowItem, _playShuffledItem, _playNextItem, _playLastItem})
					If _owner._extraMenuItems Is Nothing Then
						If _customItemOne IsNot Nothing Then
							_playNowItem.SelectionSource = MenuCommandFlags.PanelSelection
							_playShuffledItem.SelectionSource = MenuCommandFlags.PanelSelection
							_playNextItem.SelectionSource = MenuCommandFlags.PanelSelection
							_playLastItem.SelectionSource = MenuCommandFlags.PanelSelection
							_contextMenu.Items.AddRange(New ToolStripItem() {New ToolStripSeparator(), _customItemOne, _customItemTwo, _pasteImageItem})
						End If
					Else
						_contextMenu.Items.Add(New ToolStripSeparator())
						_contextMenu.Items.AddRange(_owner._extraMenuItems)
					End If
					_contextMenu.ResumeLayout()
				End If
				' Cancel starts True with no selection; handlers of the owner's event may change
				' it.
				Dim args As New CancelEventArgs() With {.Cancel = GetSelectedIndex() = -1}
				_owner.OnContextMenuOpening(_contextMenu, args)
				If Not args.Cancel Then
					' The play-last label follows the queue's shuffle state at the moment the menu
					' opens.
					_playLastItem.Text = If(NowPlayingQueue.IsShuffling(), Localiser.QueueRandomMenuText, Localiser.QueueLastMenuText)
					If _pasteImageItem IsNot Nothing Then
						Try
							Dim tag As TagCode = _groupingTag
							' Pasting an image is hidden for album tags and hidden in read-only
							' mode.
							If tag = TagCode.Album OrElse tag = TagCode.SortAlbum Then
								_pasteImageItem.Visible = False
							Else
								_pasteImageItem.Visible = Not AppEnvironment.IsReadOnlyMode
								Dim pasteEnabled As Boolean
								' Paste is enabled only for a real value row (not the All row, and
								' not an empty-value row 1) while the clipboard holds an image.
								If GetSelectedIndex() > 0 AndAlso (GetSelectedIndex() > 1 OrElse String.Compare(GetRow(1).GetCell(0).GetText(), Localiser.EmptyValueText, StringComparison.Ordinal) <> 0) AndAlso _groupingTag <> TagCode.Album Then
									pasteEnabled = Clipboard.ContainsImage()
								Else
									pasteEnabled = False
								End If
								_pasteImageItem.Enabled = pasteEnabled
							End If
						Catch ex As Exception
						End Try
					End If
					_contextMenu.Show(Me, e.Location)
				End If
			End If
		End Sub

		''' <summary>
		''' Double-click plays the panel selection in the current view, except in the podcast
		''' browser.
		''' </summary>
		Protected Overrides Sub OnMouseDoubleClick(e As MouseEventArgs)
			If _selection.PrimaryTag <> TagCode.PodcastSubscription Then
				NowPlayingQueue.PlayTracks(Program.GetSelectedTracks(ContentType.PanelSelection), StatusReporter.GetCurrentView())
			End If
		End Sub

		''' <summary>
		''' Shows the full text as a tooltip when the pointer is over the text part of a row and the
		''' text is wider than that area; a hidden podcast feed shows an update-failure message
		''' instead.
		''' </summary>
		Protected Overrides Sub ShowFullTextTip(e As MouseEventArgs)
			Try
				Dim offset As Integer
				Dim index As Integer = GetIndexAt(e.Location)
				If index > 0 Then
					Dim textFont As Font
					Dim isHeader As Boolean = index < _rows.Length AndAlso _rows(index).IsNegative()
					textFont = Me.Font
					Dim itemText As String
					Dim feed As PodcastFeed
					Dim bounds As Rectangle = GetItemBounds(index)
					offset = 0
					' The text offsets repeat those used when drawing, so the hit area matches the
					' drawn text.
					If Not _selection.ListMode Then
						If isHeader Then
							textFont = If(SettingsHub.ThumbPanelSettings.PictureSize = ArtworkSize.Small, Fonts.BoldPlus075Font, Fonts.BoldPlus15Font)
						Else
							offset = _thumbSize.Width + DisplayScale.ScaleTable(9)
						End If
					ElseIf isHeader Then
						textFont = Fonts.BoldFont
						offset = DisplayScale.ScaleTable(3)
					Else
						offset = DisplayScale.ScaleTable(9)
						If _selection.GroupTag <> 0 Then
							offset += DisplayScale.ScaleTable(5)
						End If
					End If
					bounds.X += offset
					bounds.Width -= offset
					' The pointer must be inside the shifted text bounds; a point over the
					' thumbnail shows no tip.
					If bounds.Contains(e.Location) Then
						If _groupingTag = TagCode.PodcastSubscription Then
							feed = SubscriptionManager.FindById(CInt(_files(index).GetTagValue(TagCode.PodcastSubscription)))
							If feed IsNot Nothing AndAlso feed.IsHidden Then
								ShowTooltip(Localiser.GetText("Main.msg.Subupfail", "Subscription update failed"), Nothing)
								Return
							End If
						End If
						itemText = GetDisplayText(index)
						' Measured in the font the row is drawn with, which is bold for headers.
						If TextRenderHelper.MeasureText(itemText, textFont).Width > bounds.Width Then
							ShowTooltip(itemText, Nothing)
						End If
					End If
				End If
			Catch ex As Exception
			End Try
		End Sub
	End Class

	''' <summary>
	''' Signature of ContextMenuOpening; e.Cancel set by a handler keeps the menu from showing.
	''' </summary>
	Public Delegate Sub ContextMenuOpeningHandler(menu As PlacedContextMenu, e As CancelEventArgs)
End Class
