' Lays out, sizes and restores state for a scrolling grid of picture tiles nested inside the
' artwork panel. The constructor wires timers and static play-state and keyboard events, which
' Dispose unhooks. UpdateConfiguration copies grouping and colour settings from the parent,
' chooses the picture category, then calls SetLayout and RefitControls, which turn the picture
' scale and panel width into tile size, padding, column count, margins and scroll height.
' ShowPanel copies the parent's file and header arrays, hands them to the picture cache manager,
' restores selection and scroll through SetState, and starts a cache build at most once per
' picture kind and content location, a table shared by every instance. Clear and GetState/SetState
' reset, capture and restore the same selection and scroll fields.
Partial Friend NotInheritable Class MusicBeeMain
	Inherits Controls.Form
	Implements MusicBeeParentWindow, IHeaderPanel, IMessageFilter

#Region "Subclasses"
	Partial Private Class MediaArtworkPanel
		Inherits Win32Control
		Implements IMainMediaFilePanel, IMediaFileGrid, ISelectablePanel, IMessageFilter

#Region "PicturesDisplayPanel"
		Partial Private Class PicturesDisplayPanel
			Inherits Controls.Panel
			Implements ISelectablePanel

			''' <summary>
			''' Shared by every instance and created once in the shared constructor, sized to
			''' StarRating.FixedSize.
			''' </summary>
			Private Shared starRatingBuffer As Win32.GdiBitmap
			''' <summary>
			''' Indexed as (0 for album art or 1 for other pictures, content location type cast to
			''' Integer); the shared constructor sizes it 2 by 27. ShowPanel sets an entry before
			''' building, so a build runs at most once per combination across all instances.
			''' </summary>
			Private Shared buildCacheDone(,) As Boolean
			Private Shared headerFontHeight As Integer
			Private Shared selectedPrompt As String

			''' <summary>
			''' Holds header indices, not source file indices; every method here that changes it
			''' also rewrites selectedIndexLookup, so the two must stay in step.
			''' </summary>
			Public SelectedIndices As New List(Of Integer)
			''' <summary>
			''' False from Clear until the end of ShowPanel, after selection and scroll have been
			''' restored.
			''' </summary>
			Private panelReady As Boolean = False
			Private leftMargin As Integer = 5
			''' <summary>
			''' Stays 0 until RefitControls runs, which then forces it to at least 1;
			''' SetAutoScrollHeight divides by it.
			''' </summary>
			Private columnCount As Integer = 0
			Private paintAutoScrollPosition As Integer = 0
			Private retrievePicturesAlive As Boolean = False
			''' <summary>
			''' -1 means no active picture; SetState sets it to the first restored selection and
			''' Clear resets it.
			''' </summary>
			Private lastActiveIndex As Integer = -1
			Private anchorIndex As Integer = -1
			Private lastMouseDownTicks As Long = 0
			Private lastClickedHeaderIndex As Integer = -1
			Private lastMouseDoubleClickTicks As Long = 0
			Private lastMouseOverArtistIndex As Integer = -1
			''' <summary>
			''' RefitControls empties these bounds when nothing is selected and recomputes them for
			''' the selected item when they are non-empty.
			''' </summary>
			Private snappedAlbumRatingBounds As Rectangle = Rectangle.Empty
			Private snappedAlbumRating As Integer = -1
			Private snappedAlbumRatingInvalidated As Boolean = False
			''' <summary>
			''' SetLayout replaces this with the last layout field whose data type is Rating; if no
			''' field is a rating it keeps its previous value.
			''' </summary>
			Private albumRatingField As Media.TagCode = Media.TagCode.RatingAlbum
			Private showStopButton As Boolean = False
			Private itemDragIndex As Integer = -1
			Private delayPanelDraw As Boolean = False
			''' <summary>
			''' Set by ResizePictures when the cache size changes before any headers are loaded;
			''' ShowPanel consumes it and runs RebuildCache instead of BuildCache.
			''' </summary>
			Private cacheRebuildRequired As Boolean = False
			Private albumTracksContextMenu As ContextMenuStrip = Nothing
			Private invalidatePictureIndex As Integer = -1
			Private lastUnderlinePictureIndex As Integer = -1
			Private dragStartTimer As Timer = Nothing
			Private albumPlayButtonBounds As Rectangle = Rectangle.Empty
			Private albumPlayButtonIsCurrent As Boolean = False
			Private albumPlayButtonHoverPosition As New Point(-32768, -32768)
			Private albumContextMenu As ContextMenuStrip = Nothing
			''' <summary>
			''' Guarded by SyncLock in ClearPictureCache; each cached image is released back to
			''' pictureList before the dictionary is emptied.
			''' </summary>
			Private pictureCache As New Dictionary(Of Integer, CachedPicture)
			Private retrievePicturesList As New List(Of Integer)
			Private pictureList As New ImageList()
			Private pictureCacheManager As New PicturesCacheManager(Me)
			''' <summary>
			''' One naming template per text line under a picture; a Nothing entry means that line
			''' is not drawn and SetLayout fills these before RefitControls hands them to the
			''' renderer.
			''' </summary>
			Private templateLines(3) As Media.NamingConvention
			''' <summary>
			''' Either the shared Fonts.Bold/Fonts.Default, the layout's own fonts, or fonts created
			''' here when lineFontScaled is True; only the created ones are disposed.
			''' </summary>
			Private lineFont(3) As Font
			Private lineFontScaled As Boolean = False
			Private renderer As New TemplateRenderer()
			''' <summary>
			''' Both timers are registered with this container, so disposing it in Dispose also
			''' disposes them.
			''' </summary>
			Private components As New System.ComponentModel.Container()
			Private playButtonHoverTimer As New Timer(components)
			Private doubleClickDelayTimer As New Timer(components)
			Private unknownPictureLock As Object = New Object()
			Private selectedIndexLookup As New HashSet(Of Integer)

			''' <summary>
			''' The handlers added here are on static events, so Dispose must remove the same three
			''' or the events keep referencing this panel after it is gone.
			''' </summary>
			Public Sub New(parent As MediaArtworkPanel)
				MyBase.New(ControlClassId.Control)
				MyBase.SetStyle(ControlStyles.ContainerControl, False)
				MyBase.ScrollBars = ScrollBars.Vertical
				MyBase.AutoHideScrollBars = False
				MyBase.AllowDrop = True
				Me.HoverTimeout = CType(550, Duration)
				Me.parent = parent
				Me.expandedPanel = New ExpandedAlbumPanel(Me)
				' 350 ms for the double-click delay and 60 ms for play-button hover polling.
				Me.doubleClickDelayTimer.Interval = 350
				Me.playButtonHoverTimer.Interval = 60
				AddHandler Me.doubleClickDelayTimer.Tick, AddressOf doubleClickDelayTimer_Tick
				AddHandler Me.playButtonHoverTimer.Tick, AddressOf playButtonHoverTimer_Tick
				AddHandler Media.PlayManager.PlayStateChanged, AddressOf PlayManager_PlayStateChanged
				AddHandler Media.PlayManager.PlayStarted, AddressOf PlayManager_TrackChanged
				AddHandler KeyboardHandler.ShiftKeyChanged, AddressOf KeyboardHandler_ShiftKeyChanged
			End Sub
			''' <summary>
			''' Unhooks the static event handlers before disposing owned parts; the album context
			''' menu is only disposed if it was ever created.
			''' </summary>
			Protected Overrides Sub Dispose(disposing As Boolean)
				RemoveHandler Media.PlayManager.PlayStateChanged, AddressOf PlayManager_PlayStateChanged
				RemoveHandler Media.PlayManager.PlayStarted, AddressOf PlayManager_TrackChanged
				RemoveHandler KeyboardHandler.ShiftKeyChanged, AddressOf KeyboardHandler_ShiftKeyChanged
				Me.expandedPanel.Dispose()
				Me.pictureCacheManager.Dispose()
				Me.components.Dispose()
				If Not Me.albumContextMenu Is Nothing Then Me.albumContextMenu.Dispose()
				MyBase.Dispose(disposing)
			End Sub
			Public Sub Abort()
				Me.pictureCacheManager.Abort()
			End Sub
			''' <summary>
			''' The first call (before initialisation) sets colours and play buttons and runs
			''' Initialise; every call then resyncs grouping, picture category, colours and layout
			''' from the parent and settings.
			''' </summary>
			Public Overrides Sub UpdateConfiguration(Optional reset As Boolean = False)
				If Not MyBase.isInitialised Then
					Me.SetAlbumPlayPauseButtons()
					MyBase.Colors = Me.parent.Colors
					Me.groupingHeaderColor = MediaArtworkPanel.artworkPanelColors.GroupingHeader.ForeColor
					If Me.groupingHeaderColor.IsEmpty Then Me.groupingHeaderColor = MyBase.Colors.Default.ForeColor
					MyBase.ScrollBarColors = Me.parent.ScrollBarColors
					Me.Initialise()
				End If
				Me.pictureCacheManager.Settings = Me.Settings
				Me.showTracksLocation = Me.parent.showTracksLocation
				Me.pictureGroupBy = Me.parent.pictureGroupBy
				Me.contentGroupingEnabled = Me.parent.EffectiveContentGroupingEnabled
				Me.albumContentGroupBy = Me.parent.contentGroupBy
				Me.albumContentGroupByArtist = Me.parent.albumContentGroupByArtist
				' AlwaysShowAlbums wins over grouping; otherwise artist-style groupings show
				' artist pictures, composer groupings composer pictures and anything else album
				' covers, e.g. SortComposer gives Composer.
				If Me.Settings.Layout.AlwaysShowAlbums Then
					Me.pictureType = Media.PictureCategory.AlbumCover
				Else
					Select Case Me.pictureGroupBy
						Case PictureFileGrouping.Artist, PictureFileGrouping.SortArtist, PictureFileGrouping.AlbumArtist, PictureFileGrouping.SortAlbumArtist
							Me.pictureType = Media.PictureCategory.Artist
						Case PictureFileGrouping.Composer, PictureFileGrouping.SortComposer
							Me.pictureType = Media.PictureCategory.Composer
						Case Else
							Me.pictureType = Media.PictureCategory.AlbumCover
					End Select
				End If
				Me.pictureCacheManager.PictureType = Me.pictureType
				Me.pictureCacheManager.PictureGrouping = Me.pictureGroupBy

				' Circular cropping applies only to artist or composer pictures, never to album
				' covers.
				Me.cropToCircle = Me.pictureType <> Media.PictureCategory.AlbumCover AndAlso MusicBee.Settings.GuiSettings.DrawCircularArtistPicture

				' Tracks only expand inside the grid when the tracks location is InPlace; the last
				' expanded index is reset on every reconfiguration.
				Me.expandedPanel.Allowed = Me.showTracksLocation = AlbumTracksDisplayLocation.InPlace
				Me.expandedPanel.LastActiveIndex = -1
				Me.renderer.StarRatingColors = MusicBee.Settings.CurrentTheme.Colors.Panel.StarRating.Default
				Me.renderer.OutlineTextColors = MyBase.Colors.Default
				Me.renderer.LowlightTextColor = Color.Empty
				' Three colour schemes: without fit-to-panel the panel defaults are used; with fit
				' and overlay, white text on a transparent background with grey empty stars; with
				' fit and no overlay, either panel defaults, colours derived from the default, or
				' the theme's artwork text colours.
				If Not Me.Settings.Layout.FitPicturesToPanel Then
					Me.renderer.TextColors = MyBase.Colors.Default
					Me.renderer.StarRatingColors.BackColor = MyBase.Colors.Default.BackColor
				ElseIf Me.Settings.Layout.OverlayTextOnPicture Then
					Me.renderer.TextColors.ForeColor = Color.White
					Me.renderer.TextColors.BackColor = Color.Transparent
					Me.renderer.StarRatingColors.ForeColor = Color.White
					Me.renderer.StarRatingColors.ForeColor2 = Color.FromArgb(90, 90, 90)
					Me.renderer.StarRatingColors.BackColor = Me.renderer.TextColors.BackColor
				Else
					If Me.Settings.Layout.TextTransparentBg Then
						Me.renderer.TextColors = MyBase.Colors.Default
					ElseIf MusicBee.Settings.CurrentTheme.Colors.Content(2).ArtworkText.BackColor.IsEmpty Then
						Me.renderer.TextColors.ForeColor = MyBase.Colors.Default(0.85)
						' A dark background (R and G under 60, B under 30), e.g. (40, 40, 20),
						' passes 0.1 to Colors.Default; any other background passes 0.25.
						Me.renderer.TextColors.BackColor = MyBase.Colors.Default(If(MyBase.Colors.Default.BackColor.R < 60 AndAlso MyBase.Colors.Default.BackColor.G < 60 AndAlso MyBase.Colors.Default.BackColor.B < 30, 0.1, 0.25))
					Else
						Me.renderer.TextColors = MusicBee.Settings.CurrentTheme.Colors.Content(2).ArtworkText
						' A separate lowlight colour is only used when the theme gives a second
						' foreground different from the first.
						If Me.renderer.TextColors.ForeColor2 <> Me.renderer.TextColors.ForeColor Then Me.renderer.LowlightTextColor = Me.renderer.TextColors.ForeColor2
					End If
					Me.renderer.StarRatingColors.BackColor = Me.renderer.TextColors.BackColor
				End If
				' Guarantees the empty-star colour differs from the filled-star colour by deriving
				' it from StarRatingColors(0.1) when missing or equal.
				If Me.renderer.StarRatingColors.ForeColor2.IsEmpty OrElse (Me.renderer.StarRatingColors.ForeColor2 = Me.renderer.StarRatingColors.ForeColor) Then Me.renderer.StarRatingColors.ForeColor2 = Me.renderer.StarRatingColors(0.1)
				' SetLayout must run first because RefitControls passes templateLines and lineFont
				' to the renderer, and smallIncrement needs the row height RefitControls computes.
				Me.SetLayout(True)
				Me.RefitControls()
				Me.smallIncrement = Me.RowHeight
				MyBase.Invalidate()
			End Sub
			''' <summary>
			''' When the expanded panel's area changes size every row below it moves, so the whole
			''' control is invalidated; otherwise only the area is repainted.
			''' </summary>
			Public Sub UpdateExpandedPanelSettings()
				Me.Focus()
				If Me.expandedPanel.Active Then
					Me.expandedPanel.ResetFileArtwork()
					Dim oldArea As Rectangle = Me.expandedPanel.Area
					Me.expandedPanel.Area = Me.expandedPanel.LoadSelectedFiles(True, True, False)
					If Me.expandedPanel.Area <> oldArea Then
						MyBase.Invalidate()
					Else
						MyBase.Invalidate(Me.expandedPanel.Area)
					End If
				End If
			End Sub
			''' <summary>
			''' Gives focus and ensures a selection: the first track of an open expanded panel,
			''' otherwise the first picture when none is selected.
			''' </summary>
			Private Sub ActivatePanel() Implements ISelectablePanel.ActivatePanel
				Me.Focus()
				If Me.expandedPanel.Active Then
					If Me.expandedPanel.SelectedIndices.Count = 0 Then
						Me.expandedPanel.SelectTrack(0, SelectionType.One, True)
					End If
				ElseIf Me.SelectedItemIndex = -1 Then
					Me.SelectedItemIndex = 0
				End If
			End Sub
			Private Function GetPanels() As ISelectablePanel() Implements ISelectablePanel.GetPanels
				Return Nothing
			End Function
			Private Sub SetAlbumPlayPauseButtons()
				' Play button size steps with picture scale: below 0.2 gives 20, below 0.4 gives
				' 26, otherwise 32, each passed through Display.DpiScaledPx; e.g. scale 0.3 gives
				' 26.
				ImageGenerator.DrawAlbumPlayButtons(Display.DpiScaledPx(If(MusicBee.Settings.PanelConfiguration.ArtworkPanel.PictureScale < 0.2, 20, If(MusicBee.Settings.PanelConfiguration.ArtworkPanel.PictureScale < 0.4, 26, 32))), Me.albumPlayButton, Me.albumPauseButton, Me.albumStopButton)
			End Sub
			''' <summary>
			''' Artist and composer groupings get one name line plus an album-count line unless
			''' HideAlbumCount, File grouping shows only the file name, and other groupings take up
			''' to four lines from the layout fields.
			''' </summary>
			Private Sub SetLayout(resetScale As Boolean)
				Select Case Me.pictureGroupBy
					Case PictureFileGrouping.Artist, PictureFileGrouping.SortArtist, PictureFileGrouping.AlbumArtist, PictureFileGrouping.SortAlbumArtist, PictureFileGrouping.Composer, PictureFileGrouping.SortComposer
						Me.templateLines(0) = New Media.NamingConvention({New Media.NamingRule(Media.TagCode.None)})
						Me.templateLines(1) = If(Me.Settings.Layout.HideAlbumCount, Nothing, New Media.NamingConvention({New Media.NamingRule(Media.TagCode.None)}))
						Me.templateLines(2) = Nothing
						Me.templateLines(3) = Nothing
					Case PictureFileGrouping.File
						Me.templateLines(0) = New Media.NamingConvention({New Media.NamingRule(Media.TagCode.FileName)})
						Me.templateLines(1) = Nothing
						Me.templateLines(2) = Nothing
						Me.templateLines(3) = Nothing
					Case Else
						For i As Integer = 0 To 3
							If Me.Settings.Layout.Field(i) = Media.TagCode.None Then
								Me.templateLines(i) = Nothing
							Else
								Me.templateLines(i) = New Media.NamingConvention()
								Me.templateLines(i).SetRules({New Media.NamingRule(Me.Settings.Layout.Field(i))})
								If Media.Fields.GetDataType(Me.Settings.Layout.Field(i)) = DataType.Rating Then Me.albumRatingField = Me.Settings.Layout.Field(i)
							End If
						Next
				End Select
				' With no custom layout font, resetScale rebuilds the defaults; fonts from an
				' earlier scaled build are disposed only when lineFont(0) is not the shared
				' Fonts.Bold.
				If Me.Settings.Layout.Font(0) Is Nothing Then
					If resetScale Then
						If Me.lineFont(0) IsNot Nothing AndAlso Me.lineFont(0) IsNot Fonts.Bold Then
							For i As Integer = 0 To 3
								Me.lineFont(i).Dispose()
							Next
						End If
						Me.lineFont(0) = Fonts.Bold
						Me.lineFont(1) = Fonts.Default
						Me.lineFont(2) = Fonts.Default
						Me.lineFont(3) = Fonts.Default
						Me.lineFontScaled = False
						' Below scale 0.33 fonts shrink by 0.75 + scale / 2, e.g. scale 0.2 gives
						' 0.85, so a 10 pt bold font becomes 8.5 pt; these fonts are owned and
						' flagged by lineFontScaled.
						If MusicBee.Settings.PanelConfiguration.ArtworkPanel.PictureScale < 0.33 Then
							Me.lineFontScaled = True
							Me.lineFont(0) = New Font(Fonts.Bold.FontFamily, CSng(Fonts.Bold.SizeInPoints * (0.75 + CDbl(MusicBee.Settings.PanelConfiguration.ArtworkPanel.PictureScale) / 2)), FontStyle.Bold, GraphicsUnit.Point, Fonts.Bold.GdiCharSet)
							For i As Integer = 1 To 3
								Me.lineFont(i) = New Font(Fonts.Default.FontFamily, CSng(Fonts.Default.SizeInPoints * (0.75 + CDbl(MusicBee.Settings.PanelConfiguration.ArtworkPanel.PictureScale) / 2)), FontStyle.Regular, GraphicsUnit.Point, Fonts.Default.GdiCharSet)
							Next
						End If
					End If
				Else
					' Scaled fonts created earlier are owned here and disposed before the layout's
					' fonts, which are not owned, take their place.
					If Me.lineFontScaled Then
						For i As Integer = 0 To 3
							Me.lineFont(i).Dispose()
						Next
						Me.lineFontScaled = False
					End If
					For i As Integer = 0 To 3
						Me.lineFont(i) = Me.Settings.Layout.Font(i)
					Next
				End If
			End Sub
			''' <summary>
			''' Stores the scroll offset both in pixels and as a fraction of the scroll height, e.g.
			''' 300 of 1200 gives 0.25.
			''' </summary>
			Public Function GetState() As PanelState
				Return New PanelState(Me.VerticalScrollPosition, Me.VerticalScrollPosition / Me.AutoScrollHeight, False, Me.SelectedIndices.ToArray, Me.SelectedFiles.ToArray) With {.ExpandedPanelActive = Me.expandedPanel.Active}
			End Function
			''' <summary>
			''' Also records the header shown at the panel's top-left point and its pixel Y, so
			''' SetState can scroll that same file back to the same offset even if the list or
			''' layout changed.
			''' </summary>
			Public Function GetStateWithTopFile() As PanelState
				Dim state As New PanelState(Me.VerticalScrollPosition, Me.VerticalScrollPosition / Me.AutoScrollHeight, False, Me.SelectedIndices.ToArray, Me.SelectedFiles.ToArray)
				Dim index As Integer = Me.GetFileIndex(New Point(0, 0), AlbumSection.All)
				If index <> -1 Then
					state.GotoFileUniqueId = headerFiles(index).File.UniqueIdentifier
					state.GotoPxOffset = Me.GetPictureBoxLocation(index).Y
				End If
				state.ExpandedPanelActive = Me.expandedPanel.Active
				Return state
			End Function
			''' <summary>
			''' Maps saved files back to headers by unique identifier; a header counts as selected
			''' when any source file in its SourceIndex to EndIndex range was selected, and is added
			''' once.
			''' </summary>
			Public Sub SetState(state As PanelState)
				Dim newSelectedIndices As New List(Of Integer)
				If state.SelectedFiles IsNot Nothing Then
					Dim selectedFileIds As New HashSet(Of Long)
					For Each file As Media.MediaFile In state.SelectedFiles
						selectedFileIds.Add(file.UniqueIdentifier)
					Next
					For i As Integer = 0 To Me.headerFileCount - 1
						Dim header As GroupedFile = headerFiles(i)
						If header.File Is Nothing Then Continue For
						For j As Integer = header.SourceIndex To header.EndIndex
							If selectedFileIds.Contains(sourceFiles(j).UniqueIdentifier) Then
								newSelectedIndices.Add(i)
								If Me.lastActiveIndex = -1 Then
									Me.lastActiveIndex = i
									Exit For
								Else
									Exit For
								End If
							End If
						Next
					Next
				End If
				' Falls back to the saved raw indices when no files were saved or none matched,
				' keeping only indices below headerFileCount whose header has a file.
				If state.SelectedFiles Is Nothing OrElse newSelectedIndices.Count = 0 Then
					For Each i As Integer In state.SelectedIndices
						If i < Me.headerFileCount AndAlso Me.headerFiles(i).File IsNot Nothing Then newSelectedIndices.Add(i)
					Next
				End If
				Me.SelectedIndices.Clear()
				Me.SelectedIndices.AddRange(newSelectedIndices)
				Me.selectedIndexLookup.Clear()
				For Each idx As Integer In newSelectedIndices
					Me.selectedIndexLookup.Add(idx)
				Next
				If Me.SelectedIndices.Count = 0 Then
					Me.lastActiveIndex = -1
				Else
					Me.lastActiveIndex = Me.SelectedIndices(0)
				End If
				' Reopens the expanded panel for the restored selection before scrolling, so
				' scroll positions account for its height.
				If state.ExpandedPanelActive Then
					Me.SelectPicture(Me.SelectedItemIndex, True, SelectionType.One, False)
				End If
				' Scroll priority: the saved top file, then the first selection, then the pixel
				' position, then the fraction, e.g. 0.25 of a 2000 px scroll height gives 500.
				If state.GotoFileUniqueId <> -1 Then
					For i As Integer = 0 To Me.headerFiles.Length - 1
						If Me.headerFiles(i).File IsNot Nothing AndAlso Me.headerFiles(i).File.UniqueIdentifier = state.GotoFileUniqueId Then
							Me.EnsureVisible(i, AnchorStyles.Top, state.GotoPxOffset)
							Return
						End If
					Next
					' Reached only when the saved top file no longer exists; the first selected
					' picture is shown instead.
					If Me.SelectedIndices.Count > 0 Then Me.EnsureVisible(Me.SelectedIndices(0), AnchorStyles.None, 0)
				ElseIf state.GotoSelectedIndex Then
					If Me.SelectedIndices.Count > 0 Then Me.EnsureVisible(Me.SelectedIndices(0), AnchorStyles.None, 0)
				Else
					If state.TopIndex <> -1 Then
						Me.VerticalScrollPosition = state.TopIndex
					ElseIf state.TopIndexAsPercentage >= 0 Then
						Me.VerticalScrollPosition = CInt(state.TopIndexAsPercentage * Me.AutoScrollHeight)
					End If
				End If
			End Sub
			''' <summary>
			''' clearSourceFiles leaves both arrays Nothing, otherwise they become empty arrays;
			''' resetScrollbar collapses the scroll height to 1.
			''' </summary>
			Public Sub Clear(clearSourceFiles As Boolean, resetScrollbar As Boolean)
				Me.panelReady = False
				If clearSourceFiles Then
					Me.sourceFiles = Nothing
					Me.headerFiles = Nothing
				Else
					Me.sourceFiles = New Media.MediaFile() {}
					Me.headerFiles = New GroupedFile() {}
				End If
				Me.headerFileCount = 0
				Me.albumCount = Nothing
				Me.pictureCacheManager.SetFiles(Nothing, Nothing, Nothing)
				If resetScrollbar Then Me.AutoScrollHeight = 1
				Me.paintAutoScrollPosition = 0
				Me.albumPlayButtonIsCurrent = False
				Me.albumPlayButtonBounds = Rectangle.Empty
				Me.lastActiveIndex = -1
				Me.anchorIndex = -1
				' The cursor is only reset when the pointer was over an artist entry, tracked by
				' lastMouseOverArtistIndex.
				If Me.lastMouseOverArtistIndex <> -1 Then
					MyBase.Cursor = Cursors.Default
					Me.lastMouseOverArtistIndex = -1
				End If
				Me.expandedPanel.Active = False
				Me.expandedPanel.SelectedIndices.Clear()
				Me.expandedPanel.Area = Rectangle.Empty
				Me.SelectedIndices.Clear()
				Me.selectedIndexLookup.Clear()
				Me.ClearPictureCache()
			End Sub
			''' <summary>
			''' Locks the cache so no other access through the same lock sees images after they are
			''' released.
			''' </summary>
			Public Sub ClearPictureCache()
				SyncLock Me.pictureCache
					For Each cachedPic As CachedPicture In Me.pictureCache.Values
						Me.pictureList.Release(cachedPic.Image)
					Next
					Me.pictureCache.Clear()
				End SyncLock
			End Sub
			''' <summary>
			''' Invalidates only when something was actually selected, avoiding a repaint for an
			''' empty selection.
			''' </summary>
			Public Sub ClearSelectedIndices()
				If Me.SelectedIndices.Count > 0 Then
					Me.SelectedIndices.Clear()
					Me.selectedIndexLookup.Clear()
					MyBase.Invalidate()
				End If
			End Sub
			''' <summary>
			''' Copies the parent's header arrays with ToArray, so later changes to the parent's
			''' lists do not alter this grid; header info and padding are only copied when content
			''' grouping is on.
			''' </summary>
			Public Sub ShowPanel(state As PanelState)
				Me.sourceFiles = Me.parent.sourceFiles
				Me.headerFiles = Me.parent.headerFiles.ToArray
				Me.headerFileCount = Me.headerFiles.Length
				Me.contentGroupingEnabled = Me.parent.EffectiveContentGroupingEnabled
				If Not Me.contentGroupingEnabled Then
					Me.headerRowPaddingHeight = 0
					Me.headerInfo = Nothing
					Me.headerRowPadding = Nothing
				Else
					Me.headerRowPaddingHeight = Me.parent.headerRowPaddingHeight
					Me.headerInfo = Me.parent.headerInfo.ToArray
					Me.headerRowPadding = Me.parent.headerRowPadding.ToArray
				End If
				Me.contentGroupByFirstLetter = Me.parent.contentGroupByFirstLetter
				Me.pictureGroupBy = Me.parent.pictureGroupBy
				Me.albumCount = Me.parent.albumCount
				Me.pictureCacheManager.SetFiles(Me.parent.originalSourceFiles, Me.parent.sourceFiles, Me.headerFiles)
				Me.SetAutoScrollHeight()
				If state IsNot Nothing Then
					Me.SetState(state)
				ElseIf MusicBee.Settings.PanelConfiguration.MainPanel.HighlightPlayingTrack AndAlso Media.Player.CurrentMedia IsNot Nothing AndAlso Not Me.Settings.IsMusicExplorerDrillDown AndAlso Me.parent.tracksPanel Is Nothing Then
					Me.GotoItem(Media.Player.CurrentMedia, False, True, True)
				End If
				Me.panelReady = True
				Dim isAlbumArt As Boolean = Me.pictureType = Media.PictureCategory.AlbumCover OrElse Me.Settings.Layout.AlwaysShowAlbums
				Dim cacheIndex As Integer = If(isAlbumArt, 0, 1)
				' A pending rebuild always runs and marks the table only for album art; otherwise
				' a first build runs for album or file grouping, or when the parent has no
				' included list.
				If Me.cacheRebuildRequired Then
					Me.cacheRebuildRequired = False
					If isAlbumArt Then Me.buildCacheDone(cacheIndex, CInt(Me.Settings.ContentLocation.Type)) = True
					Me.pictureCacheManager.RebuildCache()
				ElseIf Not Me.buildCacheDone(cacheIndex, CInt(Me.Settings.ContentLocation.Type)) AndAlso (Me.pictureGroupBy = PictureFileGrouping.Album OrElse Me.pictureGroupBy = PictureFileGrouping.File OrElse Me.parent.included Is Nothing) Then
					Me.buildCacheDone(cacheIndex, CInt(Me.Settings.ContentLocation.Type)) = True
					Me.pictureCacheManager.BuildCache()
				End If
				MyBase.Invalidate()
				Me.SetFileSummary()
			End Sub
			Protected Overrides Sub OnLayoutSizeChanged()
				MyBase.OnLayoutSizeChanged()
				If MyBase.isInitialised Then
					Me.RefitControls()
					MyBase.Invalidate()
				End If
			End Sub
			''' <summary>
			''' Returns True when the picture cell size changed, which also clears the picture
			''' cache; does nothing before initialisation.
			''' </summary>
			Public Function RefitControls(Optional rebuildCache As Boolean = False) As Boolean
				Dim pictureSizeChanged As Boolean = False
				If MyBase.isInitialised Then
					Dim columnWidth As Integer = MyBase.Width - MusicBee.Settings.GuiSettings.VerticalScrollBarWidth - Display.DpiScaledPx(If(Me.Settings.Layout.FitPicturesToPanel, 3, 16))
					Dim item, overflow As Integer
					Dim align As AnchorStyles
					' Captures which item to keep in view before sizes change, so EnsureVisible
					' can restore it after the new layout is computed.
					Me.GetPictureRealignmentSettings(item, align, overflow)
					' The cached artwork size may be recomputed only when forced or when no cache
					' size has been recorded yet.
					Me.ResizePictures(Me.GetSmallImageSize(MusicBee.Settings.PanelConfiguration.ArtworkPanel.PictureScale), rebuildCache OrElse MusicBee.Settings.EnvironmentConfiguration.CachedArtworkImageSize = 0)
					Me.renderer.Initialise(Me.templateLines, Me.lineFont, Me.Settings.Layout.Contrast, Me.pictureSizePx, Me.Settings.Layout.MergeFields, If(MusicBee.Settings.PanelConfiguration.ArtworkPanel.PictureScale < 0.21, TextTrimStyle.EndEllipsis, TextTrimStyle.WordEllipsis), Me.Settings.Layout.FitPicturesToPanel)
					If Me.Settings.Layout.FitPicturesToPanel Then
						Me.pictureColumnPadding = Display.DpiScaledPx(3)
						Me.pictureRowPadding = Display.DpiScaledPx(3) + If(Me.Settings.Layout.OverlayTextOnPicture, 0, Me.renderer.DrawingSize.Height)
						Me.pictureAndTextHeight = Me.pictureSizePx + Me.pictureRowPadding
						Me.textGapY = 0
						Me.textBottomPadding = 0
					ElseIf Me.Settings.Layout.FixedPictureGap > 0 Then
						Me.pictureColumnPadding = Me.Settings.Layout.FixedPictureGap
						Me.textGapY = Display.DpiScaledPx(4)
						Me.pictureAndTextHeight = Me.pictureSizePx + Me.textGapY + Me.renderer.DrawingSize.Height
						Me.textBottomPadding = Me.Settings.Layout.FixedPictureGap
						Me.pictureRowPadding = Me.textGapY + Me.renderer.DrawingSize.Height + Me.textBottomPadding
					ElseIf MusicBee.Settings.PanelConfiguration.ArtworkPanel.PictureScale < 0.5 Then
						Dim scaleFactor As Double = 0.5 + MusicBee.Settings.PanelConfiguration.ArtworkPanel.PictureScale
						Me.textGapY = CInt(Display.DpiScaledPx(10) * scaleFactor)
						Me.pictureColumnPadding = Display.DpiScaledPx(5) + CInt(Display.DpiScaledPx(8) * scaleFactor)
						Me.pictureAndTextHeight = Me.pictureSizePx + Me.textGapY + Me.renderer.DrawingSize.Height
						Me.textBottomPadding = CInt(Display.DpiScaledPx(20) * scaleFactor)
						Me.pictureRowPadding = Me.textGapY + Me.renderer.DrawingSize.Height + Me.textBottomPadding
					Else
						Me.textGapY = Display.DpiScaledPx(10)
						Me.pictureColumnPadding = Display.DpiScaledPx(5) + CInt(Display.DpiScaledPx(8) * (0.5 + MusicBee.Settings.PanelConfiguration.ArtworkPanel.PictureScale))
						Me.pictureAndTextHeight = Me.pictureSizePx + Me.textGapY + Me.renderer.DrawingSize.Height
						Me.textBottomPadding = Display.DpiScaledPx(20)
						Me.pictureRowPadding = Me.textGapY + Me.renderer.DrawingSize.Height + Display.DpiScaledPx(20)
					End If
					' Columns fit when n pictures plus n-1 gaps fit, e.g. width 800, picture 150,
					' padding 20 gives 820 \ 170 = 4, spacing 800 - 510 - 150 = 140; without
					' fit-to-panel padding grows by 140 \ 4 = 35 to 55, leaving 35 and a margin of
					' 8 scaled px + 17.
					Me.columnCount = (columnWidth + Me.pictureColumnPadding) \ (Me.pictureSizePx + Me.pictureColumnPadding)
					If Me.columnCount <= 0 Then Me.columnCount = 1
					Dim columnSpacing As Integer = columnWidth - ((Me.columnCount - 1) * (Me.pictureSizePx + Me.pictureColumnPadding)) - Me.pictureSizePx
					If Me.Settings.Layout.FitPicturesToPanel Then
						Me.leftMargin = Display.DpiScaledPx(3) + ((columnSpacing + 1 - Display.DpiScaledPx(3)) \ 2)
					Else
						If Me.columnCount > 1 Then
							Me.pictureColumnPadding += columnSpacing \ Me.columnCount
							columnSpacing = columnWidth - ((Me.columnCount - 1) * (Me.pictureSizePx + Me.pictureColumnPadding)) - Me.pictureSizePx
						End If
						Me.leftMargin = Display.DpiScaledPx(8) + (columnSpacing \ 2)
					End If
					Me.ResizeExpandedPanel()
					Dim newPictureSize As New Size(Me.pictureSizePx, Me.pictureAndTextHeight)
					' Cached images were built for the old cell size, so they are dropped before
					' the new size is applied.
					If newPictureSize <> Me.pictureList.PictureSize Then
						pictureSizeChanged = True
						Me.ClearPictureCache()
						Me.pictureList.PictureSize = newPictureSize
					End If
					If Me.headerFiles IsNot Nothing Then SetAutoScrollHeight()
					If item <> -1 Then Me.EnsureVisible(item, align, overflow)
					If Me.SelectedItemIndex = -1 Then
						Me.snappedAlbumRatingBounds = Rectangle.Empty
					ElseIf Not Me.snappedAlbumRatingBounds.IsEmpty Then
						Me.SetAlbumRatingBounds(Me.SelectedItemIndex)
					End If
				End If
				Return pictureSizeChanged
			End Function
			''' <summary>
			''' Rows are the header count divided by columns rounded up, e.g. 10 headers in 4
			''' columns gives 3 rows; the expanded panel's height and the final header padding are
			''' then added.
			''' </summary>
			Private Sub SetAutoScrollHeight()
				Dim scrollHeight As Integer
				If Me.headerFileCount = 0 Then
					scrollHeight = 0
				Else
					scrollHeight = (((Me.headerFileCount + Me.columnCount - 1) \ Me.columnCount) * Me.RowHeight)
					If Me.Settings.Layout.FitPicturesToPanel Then scrollHeight += Display.DpiScaledPx(3)
					If Me.expandedPanel.Active Then scrollHeight += Me.expandedPanel.Area.Height
					' Only the last headerRowPadding entry is added to the scrollHeight.
					If Me.headerRowPadding IsNot Nothing AndAlso Me.headerRowPadding.Length > 0 Then scrollHeight += Me.headerRowPadding(Me.headerRowPadding.Length - 1)
				End If
				MyBase.AutoScrollHeight = scrollHeight
			End Sub
			''' <summary>
			''' Returns whether pictures must be reloaded; the circular mask is cleared first so it
			''' is regenerated at the new size.
			''' </summary>
			Public Function OnPictureScalerChanged() As Boolean
				If Me.cropToCircle Then ImageGenerator.ClearCropToCircleMask()
				Me.SetAlbumPlayPauseButtons()
				Me.delayPanelDraw = True
				Me.SetLayout(True)
				Dim reloadPictures As Boolean = Me.RefitControls(True)
				MyBase.Invalidate()
				Return reloadPictures
			End Function
			''' <summary>
			''' An explicit artwork size override wins; otherwise the size is fitted or taken as
			''' proposed, and the cached image size is set to 1.25 times the proposal, e.g. 160
			''' gives 200.
			''' </summary>
			Private Sub ResizePictures(resizeTo As Integer, allowRebuildCache As Boolean)
				' resizeTo is only a rough figure calculated by preference
				' let's figure out how many to fit in & rescale precisely before drawing
				Dim newSize As Integer
				If Me.Settings.ArtworkSizeOverride <> 0 Then
					newSize = Me.Settings.ArtworkSizeOverride
				Else
					If Me.Settings.Layout.FitPicturesToPanel Then
						newSize = Me.FitPictureSizeToPanel(resizeTo)
					Else
						newSize = resizeTo
					End If
					If allowRebuildCache Then
						Dim idealSize As Integer = CInt(resizeTo * 1.25)
						If idealSize <> MusicBee.Settings.EnvironmentConfiguration.CachedArtworkImageSize Then
							MusicBee.Settings.EnvironmentConfiguration.CachedArtworkImageSize = idealSize
							' With no headers loaded the rebuild is deferred to ShowPanel through
							' cacheRebuildRequired.
							If Me.headerFiles Is Nothing Then
								Me.cacheRebuildRequired = True
							Else
								Me.pictureCacheManager.RebuildCache()
							End If
						End If
					End If
				End If
				' The placeholder pictures are disposed on any size change so they are redrawn at
				' the new size.
				If newSize <> Me.pictureSizePx Then
					Me.pictureSizePx = newSize
					If Me.unknownAlbum IsNot Nothing Then
						Me.unknownAlbum.Dispose()
						Me.unknownAlbum = Nothing
					End If
					If Me.unknownArtist IsNot Nothing Then
						Me.unknownArtist.Dispose()
						Me.unknownArtist = Nothing
					End If
				End If
			End Sub
			Private Sub ResizeExpandedPanel()
				If Me.expandedPanel.Active Then Me.expandedPanel.Area = Me.expandedPanel.LoadSelectedFiles(True, False, False)
			End Sub
			''' <summary>
			''' Taking Display.DpiScaledPx(3) as 3 and a usable width of 800, a proposal of 150
			''' gives 800 \ 153 = 5 columns and (800 - 15) \ 5 = 157 px pictures.
			''' </summary>
			Private Function FitPictureSizeToPanel(proposedSize As Integer) As Integer
				Dim rowWidth As Integer = MyBase.Width - MusicBee.Settings.GuiSettings.VerticalScrollBarWidth - Display.DpiScaledPx(3)
				Dim columnCount As Integer = rowWidth \ (proposedSize + Display.DpiScaledPx(3))
				If columnCount <= 0 Then columnCount = 1
				Return (rowWidth - (columnCount * Display.DpiScaledPx(3))) \ columnCount
			End Function
			''' <summary>
			''' Upper bounds 1 and 26 give the 2 by 27 table described for buildCacheDone; the
			''' header font height and translated prompt are computed once for all instances.
			''' </summary>
			Shared Sub New()
				PicturesDisplayPanel.starRatingBuffer = New Win32.GdiBitmap(StarRating.FixedSize)
				PicturesDisplayPanel.buildCacheDone = New Boolean(1, 26) {}
				PicturesDisplayPanel.headerFontHeight = Display.GetFontHeight(Fonts.Big5Bold)
				PicturesDisplayPanel.selectedPrompt = Localisation.GetTranslation("Main.msg.selected:", "selected: ")
			End Sub
		End Class
#End Region
	End Class
#End Region

End Class
