' Maps between client coordinates and slots in a scrolling grid of pictures, where each slot in
' headerFiles stands for a group of contiguous source files. The grid resolves selections into
' file lists for playback, selection and the status summary. Layout is built on
' GetPictureBoxLocation: row index times RowHeight, plus the header padding stored for that row,
' minus paintAutoScrollPosition. An active expanded panel pushes everything below it down by its
' own height. GetFileIndex, GetFieldIndexAtPoint and GetHeaderIndexAt reverse that mapping, so any
' change to the layout arithmetic must be mirrored in all of them. File resolution gives
' right-clicked files first priority, then the expanded panel, then the tracks panel or the grid
' selection.
Imports MusicBee.Controls
Imports System.Drawing.Drawing2D
Imports System.Runtime.CompilerServices
Partial Friend NotInheritable Class MusicBeeMain
	Inherits MusicBee.Controls.Form
	Implements MusicBeeParentWindow
	Implements MusicBeeMain.IHeaderPanel
	Implements IMessageFilter

	Partial Private Class MediaArtworkPanel
		Inherits Win32Control
		Implements MusicBeeMain.IMainMediaFilePanel
		Implements IMediaFileGrid
		Implements ISelectablePanel
		Implements IMessageFilter

		Partial Private Class PicturesDisplayPanel
			Inherits MusicBee.Controls.Panel
			Implements ISelectablePanel

#Region "Alignment"
			' should be called only while panel is active
			Private Sub GetPictureRealignmentSettings(ByRef alignIndex As Integer, ByRef alignAnchor As AnchorStyles, ByRef alignOffset As Integer)
				' The three outputs match EnsureVisible's parameters, so a caller can capture the
				' current view here and restore it with EnsureVisible after the layout changes.
				alignIndex = Me.SelectedItemIndex
				alignOffset = 0
				alignAnchor = System.Windows.Forms.AnchorStyles.None

				' The fallback below calls GetFileIndex, which divides by RowHeight, so a zero or
				' negative row height must stop here.
				If Me.RowHeight <= 0 Then Return

				If alignIndex <> -1 Then
					Dim alignIndexBounds As New Rectangle
					Dim row As Integer = alignIndex \ Me.columnCount
					' This gives the row's top in client pixels. For example, row 2 with RowHeight
					' 200, padding 40 and scroll 300 gives 40 + 400 - 300 = 140.
					alignIndexBounds.Y = Me.GetHeaderRowPadding(row) + (row * Me.RowHeight) - Me.VerticalScrollPosition
					alignIndexBounds.Height = Me.RowHeight
					' With the expanded panel open, the item's height includes the panel. If it
					' reaches the bottom, it is anchored to the bottom with the distance from its
					' top to the panel bottom. Otherwise it is anchored to the top with its
					' current Y, and EnsureVisible later puts the row back at the same pixel.
					If Me.expandedPanel.Active Then
						alignIndexBounds.Height += expandedPanel.Area.Height
						If alignIndexBounds.Bottom >= Me.Height Then
							alignAnchor = System.Windows.Forms.AnchorStyles.Bottom
							alignOffset = (Me.Height - alignIndexBounds.Y)
						ElseIf alignIndexBounds.Y < Me.Height Then
							alignOffset = alignIndexBounds.Y
							alignAnchor = System.Windows.Forms.AnchorStyles.Top
						End If
					End If
					' An item scrolled wholly out of view cannot be kept in place, so the first
					' visible item is used instead.
					If alignIndexBounds.Bottom < 0 OrElse alignIndexBounds.Top >= Me.Height Then
						alignIndex = -1
					End If
				End If
				If alignIndex = -1 Then
					alignAnchor = System.Windows.Forms.AnchorStyles.Top
					' The point half a row down at the left margin lands on the first item of the
					' topmost visible row, and Top with offset 0 keeps that row at the top.
					alignIndex = Me.GetFileIndex(New Point(Me.leftMargin, Me.RowHeight \ 2), MusicBeeMain.MediaArtworkPanel.PicturesDisplayPanel.AlbumSection.All)
				End If
			End Sub

#End Region

#Region "File / Header Properties"
			''' <summary>
			''' Returns the headerFiles index under a client point, or -1 when the point is on the
			''' expanded panel, beyond the loaded items, on an empty slot, or outside the requested
			''' part of the item.
			''' </summary>
			Private Function GetFileIndex(pt As Point, section As AlbumSection) As Integer
				' This converts from client coordinates to content coordinates.
				Dim y As Integer = (pt.Y + Me.paintAutoScrollPosition)
				' Points inside the expanded panel belong to no item. Points below it have the
				' panel height removed so they map as if the panel were closed.
				If Me.expandedPanel.Active AndAlso pt.Y > Me.expandedPanel.Area.Y Then
					If pt.Y <= Me.expandedPanel.Area.Bottom Then
						Return -1
					Else
						y -= Me.expandedPanel.Area.Height
					End If
				End If
				' The header padding above the point is removed, leaving a plain multiple of
				' RowHeight for the row division.
				y -= Me.GetHeaderPaddingAt(y, False)
				Dim rowIndex As Integer = y \ Me.RowHeight
				' Adding half the column padding splits the gap between pictures at its midpoint.
				' With margin 10, picture 150 and padding 20, x=165 gives 165\170=0 and x=172
				' gives 172\170=1.
				Dim columnIndex As Integer = If(pt.X < Me.leftMargin, 0, (pt.X - Me.leftMargin + (Me.pictureColumnPadding \ 2)) \ (Me.pictureSizePx + Me.pictureColumnPadding))
				' Points right of the last column clamp to that column and are then rejected by
				' the bounds checks for the specific sections.
				If columnIndex >= Me.columnCount Then columnIndex = (Me.columnCount - 1)
				Dim fileIndex As Integer = (rowIndex * Me.columnCount) + columnIndex
				Dim inSection As Boolean
				Dim ptYInItem As Integer
				If fileIndex < 0 OrElse fileIndex >= Me.headerFileCount OrElse fileIndex >= Me.headerFiles.Length OrElse Me.headerFiles(fileIndex).File Is Nothing Then
					Return -1
				Else
					' ptYInItem is the vertical offset inside the row, measured from below a 5 px
					' scaled top inset.
					ptYInItem = (y - (rowIndex * Me.RowHeight)) - Display.DpiScaledPx(5)
					Dim pictureSize As Integer = Me.pictureSizePx
					' When text is drawn over the picture, the text area starts higher by the
					' renderer's drawing height, so the effective picture height shrinks by that
					' amount.
					If Me.Settings.Layout.OverlayTextOnPicture Then
						pictureSize -= Me.renderer.DrawingSize.Height
					End If
					Select Case section
						Case MusicBeeMain.MediaArtworkPanel.PicturesDisplayPanel.AlbumSection.All
							inSection = True
						Case MusicBeeMain.MediaArtworkPanel.PicturesDisplayPanel.AlbumSection.Picture
							If Not Me.GetPictureBounds(fileIndex).Contains(pt) Then
								Return -1
							Else
								inSection = True
							End If
						Case MusicBeeMain.MediaArtworkPanel.PicturesDisplayPanel.AlbumSection.PictureAndText, MusicBeeMain.MediaArtworkPanel.PicturesDisplayPanel.AlbumSection.TextAndRating, MusicBeeMain.MediaArtworkPanel.PicturesDisplayPanel.AlbumSection.TextNotRating
							' rc covers the picture plus the gap down to the text. Points outside
							' its horizontal span are rejected for every text-based section.
							Dim rc As New Rectangle(Me.GetPictureLocation(fileIndex), New Size(Me.pictureSizePx, pictureSize + Me.textGapY))
							If pt.X < rc.X OrElse pt.X >= rc.Right Then
								Return -1
							Else
								' For PictureAndText, a hit on the picture is accepted at once.
								' Otherwise the point still has to fall within the text lines
								' below.
								If section = MusicBeeMain.MediaArtworkPanel.PicturesDisplayPanel.AlbumSection.PictureAndText Then
									If rc.Contains(pt) Then
										Return fileIndex
									End If
								End If
								' In Track grouping, the text block is the four renderer line
								' heights plus 2 px. TextNotRating also rejects a point that lies
								' on a template line bound to the album rating field.
								If Me.pictureGroupBy = PictureFileGrouping.Track Then
									If ptYInItem < (pictureSize + Me.textGapY) OrElse ptYInItem > (pictureSize + Me.textGapY + Me.renderer(0) + Me.renderer(1) + Me.renderer(2) + Me.renderer(3) + Display.DpiScaledPx(2)) OrElse (section = MusicBeeMain.MediaArtworkPanel.PicturesDisplayPanel.AlbumSection.TextNotRating AndAlso Me.GetFieldAtPoint(pt) = Media.TagCode.RatingAlbum) Then
										Return -1
									Else
										inSection = True
									End If
								ElseIf ptYInItem < (pictureSize + Me.textGapY) OrElse ptYInItem >= ((pictureSize + Me.textGapY) + If(Me.Settings.Layout.HideAlbumCount, 0, Display.SmallFontHeight) + Me.renderer(0)) Then
									Return -1
								Else
									inSection = True
								End If
							End If

						' The artist and album name hit areas come from stored offset rectangles
						' measured from the top of the text block.
						Case MusicBeeMain.MediaArtworkPanel.PicturesDisplayPanel.AlbumSection.ArtistName
							If ptYInItem < (pictureSize + Me.textGapY + Me.artistNameOffset.Y) OrElse ptYInItem > ((pictureSize + Me.textGapY) + Me.artistNameOffset.Bottom) Then
								Return -1
							Else
								inSection = True
							End If
						Case MusicBeeMain.MediaArtworkPanel.PicturesDisplayPanel.AlbumSection.AlbumName
							If ptYInItem < (pictureSize + Me.textGapY + Me.albumNameOffset.Y) OrElse ptYInItem > (pictureSize + Me.textGapY + Me.albumNameOffset.Bottom) Then
								Return -1
							Else
								inSection = True
							End If
					End Select
				End If
				If inSection Then
					Return fileIndex
				End If
				Return 0
			End Function

			''' <summary>
			''' Returns which template line (0 to 3) lies under the point, or -1. The y value is
			''' reduced step by step to an offset from the top of the text block under the picture.
			''' </summary>
			Private Function GetFieldIndexAtPoint(pt As Point) As Integer
				Dim y As Integer = pt.Y + Me.paintAutoScrollPosition
				' Like GetFileIndex, this removes the expanded panel's height for points below the
				' panel.
				If Me.expandedPanel.Active AndAlso pt.Y > Me.expandedPanel.Area.Y Then y -= Me.expandedPanel.Area.Height
				Dim index As Integer = y \ Me.RowHeight
				y -= Me.GetHeaderRowPadding(index) + index * Me.RowHeight + Me.pictureSizePx + Me.textGapY + Display.DpiScaledPx(5)
				If Me.Settings.Layout.OverlayTextOnPicture Then y -= Me.renderer.DrawingSize.Height
				Dim lineTop As Integer = Display.DpiScaledPx(2)
				' Template lines that are Nothing take no vertical space, so the lines after them
				' move up.
				For i As Integer = 0 To 3
					If Me.templateLines(i) IsNot Nothing Then
						If y >= lineTop AndAlso y < (lineTop + Me.renderer(i)) Then
							Return i
						End If
						lineTop += Me.renderer(i)
					End If
				Next
				Return -1
			End Function

			''' <summary>
			''' Only a template line with exactly one rule maps to a tag field. A line with several
			''' rules, or no rules, gives None.
			''' </summary>
			Private Function GetFieldAtPoint(pt As Point) As Media.TagCode
				Dim index As Integer = Me.GetFieldIndexAtPoint(pt)
				If index = -1 Then
					Return Media.TagCode.None
				ElseIf Me.templateLines(index).Rules.Length <> 1 Then
					Return Media.TagCode.None
				Else
					Return templateLines(index).Rules(0).Field
				End If
			End Function
#End Region

			''' <summary>
			''' Scrolls so the item at index is visible. With an anchor, the row is placed at a
			''' fixed pixel offset from the top or the bottom, which undoes the capture made by
			''' GetPictureRealignmentSettings.
			''' </summary>
			Public Sub EnsureVisible(index As Integer, Optional anchor As AnchorStyles = AnchorStyles.None, Optional offset As Integer = 0)
				' Out-of-range indices clamp to the first or last loaded item.
				If index < 0 Then
					index = 0
				ElseIf index >= Me.headerFileCount Then
					index = (Me.headerFileCount - 1)
				End If
				Dim row As Integer = index \ Me.columnCount
				Dim paddingHeightAtRow As Integer = Me.GetHeaderRowPadding(row)
				' With no anchor, the view scrolls only as far as needed: up when the item is
				' above the top, down when it runs past the bottom.
				If anchor = AnchorStyles.None Then
					Dim loc As Point = Me.GetPictureBoxLocation(index)
					loc.Y += offset
					If loc.Y < 0 Then
						' If a header band lies just above the row, the scroll position is reduced
						' by the header height so the header is revealed together with the row.
						If Me.GetHeaderIndexAt(New Point(0, loc.Y - Me.headerRowPaddingHeight)) <> -1 Then
							paddingHeightAtRow -= Me.headerRowPaddingHeight
						End If
						Me.VerticalScrollPosition = paddingHeightAtRow + (row * Me.RowHeight) + offset
					Else
						' An item counts as 3 px taller than its row, or, with the expanded panel
						' open, as tall as the panel's minimum visible height less the offset.
						Dim itemHeight As Integer = Me.RowHeight + (If(Not Me.expandedPanel.Active, 3, (Me.expandedPanel.MinimumDisplayHeight - offset)))
						If loc.Y + itemHeight >= Me.Height Then
							' This aligns the item's bottom with the panel's bottom, capped at the
							' panel height so a tall item keeps its top visible. For example, row
							' 3, RowHeight 200, Height 500 and itemHeight 203 give 600 - 500 + 203
							' = 303, which puts the item at 297 to 500.
							Me.VerticalScrollPosition = ((paddingHeightAtRow + (row * Me.RowHeight)) - Me.Height) + (If(itemHeight <= Me.Height, itemHeight, Me.Height)) + offset
						End If
					End If
				ElseIf anchor = AnchorStyles.Top Then
					' The row top lands offset pixels below the panel top.
					Me.VerticalScrollPosition = paddingHeightAtRow + (row * Me.RowHeight) - offset
				ElseIf anchor = AnchorStyles.Bottom Then
					' The row top lands offset pixels above the panel bottom, which matches the
					' Height - Y offset captured for the Bottom anchor.
					Me.VerticalScrollPosition = paddingHeightAtRow + (row * Me.RowHeight) - Me.Height + offset
				End If
			End Sub

#Region "Graphic Properties"
			Private Function GetSmallImageSize(scale As Double) As Integer
				' Scale 0 gives 75 px and scale 1 gives 225 px at 100% DPI.
				Return CInt((75.0 + (150.0 * scale)) * Display.DpiScale)
			End Function

			Public ReadOnly Property ColumnsPerRow As Integer
				Get
					Return Me.columnCount
				End Get
			End Property

			Public ReadOnly Property RowHeight As Integer
				Get
					' One row is a picture plus the padding below it. Text under the picture must
					' fit inside pictureRowPadding.
					Return Me.pictureSizePx + Me.pictureRowPadding
				End Get
			End Property

			Private ReadOnly Property PictureVerticalPadding As Integer
				Get
					Return Display.DpiScaledPx(If(Me.Settings.Layout.FitPicturesToPanel, 3, 5))
				End Get
			End Property

			''' <summary>
			''' Linear search through the header bounds. Bounds are stored in content coordinates,
			''' so they are shifted by the scroll position, and headers at or below the expanded
			''' panel's top are pushed down by its height.
			''' </summary>
			Private Function GetHeaderIndexAt(pt As Point) As Integer
				Dim i As Integer
				If Me.headerInfo IsNot Nothing Then
					Dim rc As Rectangle
					i = 0
					Do While i <= Me.headerInfo.Length - 1
						rc = Me.headerInfo(i).Bounds
						rc.Y -= Me.paintAutoScrollPosition
						If rc.Y >= Me.expandedPanel.Area.Y Then rc.Y += Me.expandedPanel.Area.Height
						If rc.Contains(pt) Then
							Return i
						End If
						i += 1
					Loop
				End If
				Return -1
			End Function

			''' <summary>
			''' headerRowPadding(i) holds the total header padding above row i. The walk advances
			''' while that row's bottom is above y. With roundUp False, it stops early when y lies
			''' in the header band just after a row, so that header's padding is not yet counted.
			''' </summary>
			Private Function GetHeaderPaddingAt(y As Integer, roundUp As Boolean) As Integer
				If Me.headerRowPadding Is Nothing OrElse Me.headerRowPadding.Length = 0 Then Return 0
				Dim itemBottom As Integer = Me.RowHeight
				Dim index As Integer = 0
				Do While index < Me.headerRowPadding.Length - 1 AndAlso Me.headerRowPadding(index) + itemBottom < y
					If Not roundUp AndAlso Me.headerRowPadding(index) + itemBottom >= y - Me.headerRowPaddingHeight Then Exit Do
					index += 1
					itemBottom += Me.RowHeight
				Loop
				Return Me.headerRowPadding(index)
			End Function

			Private Function GetHeaderRowPadding(rowIndex As Integer) As Integer
				If Me.headerRowPadding Is Nothing OrElse Me.headerRowPadding.Length = 0 Then
					Return 0
				Else
					' Rows past the end of the array reuse the last entry, because no further
					' headers add padding after it.
					Return Me.headerRowPadding(If(rowIndex < Me.headerRowPadding.Length, rowIndex, Me.headerRowPadding.Length - 1))
				End If
			End Function

			' this returns the image location including any header space above it
			Private Function GetPictureBoxLocation(index As Integer) As Point
				' This is the top-left of the item's slot, including the header space above it. X
				' is the margin plus whole column pitches, and Y is whole rows minus the scroll.
				Dim loc As New Point(Me.leftMargin + ((index Mod Me.columnCount) * (Me.pictureSizePx + Me.pictureColumnPadding)), ((index \ Me.columnCount) * Me.RowHeight) - Me.paintAutoScrollPosition)
				If Me.headerRowPadding IsNot Nothing AndAlso Me.headerRowPadding.Length > 0 Then
					Dim row As Integer = index \ Me.columnCount
					loc.Y += Me.headerRowPadding(If(row < Me.headerRowPadding.Length, row, Me.headerRowPadding.Length - 1))
				End If
				' Items below the top of the expanded panel are drawn beneath it.
				If Me.expandedPanel.Active AndAlso loc.Y > Me.expandedPanel.Area.Y Then loc.Y += Me.expandedPanel.Area.Height
				Return loc
			End Function

			Private Function GetPictureLocation(index As Integer) As Point
				Dim loc As Point = Me.GetPictureBoxLocation(index)
				' The picture itself sits a few scaled pixels below the slot top: 3 px when
				' pictures fit the panel, 5 px otherwise.
				loc.Y += Me.PictureVerticalPadding
				Return loc
			End Function

			Private Function GetPictureBounds(index As Integer) As Rectangle
				Return New Rectangle(Me.GetPictureLocation(index), New Size(Me.pictureSizePx, Me.pictureSizePx))
			End Function

			Private Function GetPictureAndTextBounds(index As Integer) As Rectangle
				Return New Rectangle(Me.GetPictureLocation(index), New Size(Me.pictureSizePx, Me.pictureAndTextHeight))
			End Function

			Private Function GetPictureTextBounds(index As Integer) As Rectangle
				Dim loc As Point = Me.GetPictureLocation(index)
				' The text area is what remains of pictureAndTextHeight below the square picture.
				Return New Rectangle(loc.X, loc.Y + Me.pictureSizePx, Me.pictureSizePx, Me.pictureAndTextHeight - Me.pictureSizePx)
			End Function
#End Region

#Region "Selection"
			''' <summary>
			''' Returns -1 when nothing is selected, otherwise the first entry of SelectedIndices.
			''' Setting it replaces the selection with that single item.
			''' </summary>
			Public Property SelectedItemIndex As Integer
				Get
					If Me.SelectedIndices.Count = 0 Then Return -1
					Return Me.SelectedIndices(0)
				End Get
				Set(value As Integer)
					Me.SelectPicture(value, False, MusicBeeMain.MediaArtworkPanel.PicturesDisplayPanel.SelectionType.One, False)
				End Set
			End Property

			Private ReadOnly Property SelectedFile As Media.MediaFile
				Get
					Dim files As List(Of Media.MediaFile) = Me.SelectedFiles
					Return (If(files.Count <> 0, files(0), Nothing))
				End Get
			End Property

			''' <summary>
			''' Resolution order: files captured by a right-click, then the expanded panel (its
			''' selected tracks, or else all its files, or the grid selection when the artist panel
			''' has no album clicked), then the grid selection.
			''' </summary>
			Public ReadOnly Property SelectedFiles As ItemList(Of Media.MediaFile)
				Get
					Dim files As ItemList(Of Media.MediaFile)
					If Me.rightClickedFiles IsNot Nothing Then
						files = New ItemList(Of Media.MediaFile)(Me.rightClickedFiles, 0)
					ElseIf Me.expandedPanel.Active Then
						files = New ItemList(Of Media.MediaFile)()
						If Me.expandedPanel.SelectedIndices.Count = 0 Then
							If Me.expandedPanel.ArtistPanelShown AndAlso Me.expandedPanel.ArtistPanelClickedAlbumIndex = -1 Then
								files.AddRange(SelectedPanelFiles)
							Else
								files.AddRange(Me.expandedPanel.Files)
							End If
						Else
							files.AddRange(Me.expandedPanel.SelectedFiles)
							' SelectedIndex 0 marks the first selected track as the start point
							' for the list's consumer.
							files.SelectedIndex = 0
						End If
					Else
						files = Me.SelectedPanelFiles
					End If
					Return files
				End Get
			End Property

			Public ReadOnly Property SelectedPictureFiles As List(Of Media.MediaFile)
				Get
					Dim files As New List(Of Media.MediaFile)()
					Dim i As Integer = 0
					Do While i <= Me.SelectedIndices.Count - 1
						files.AddRange(Me.GetFiles(Me.SelectedIndices(i)))
						i += 1
					Loop
					Return files
				End Get
			End Property

			Private ReadOnly Property SelectedPanelFiles As ItemList(Of Media.MediaFile)
				Get
					' A selection in the tracks panel takes precedence over the picture selection.
					If Me.parent.tracksPanel Is Nothing OrElse Me.parent.tracksPanel.SelectedIndex = -1 Then
						Dim files As New ItemList(Of Media.MediaFile)()
						If Me.SelectedIndices.Count <> 0 Then
							' When every item is selected in Track mode with no filter, the source
							' array already holds exactly those files, so the per-item gathering
							' is skipped.
							If Me.SelectedIndices.Count = Me.headerFileCount AndAlso Me.pictureGroupBy = PictureFileGrouping.Track AndAlso Me.parent.included Is Nothing Then
								files.AddRange(Me.sourceFiles)
							Else
								Dim i As Integer = 0
								Do While i <= Me.SelectedIndices.Count - 1
									files.AddRange(Me.GetFiles(Me.SelectedIndices(i)))
									i += 1
								Loop
							End If
						End If
						files.SelectedIndex = 0
						Return files
					Else
						Return Me.parent.tracksPanel.GetSelectedFiles()
					End If
				End Get
			End Property

			''' <summary>
			''' Unless the list reset action is None and the action is PlayNow, the plain selection
			''' is returned, falling back to the displayed files. Otherwise the result gives the
			''' context plus a start index, so playback begins at the chosen track within its album
			''' or within the displayed list.
			''' </summary>
			Public Function GetSelectedFilesForPlayback(action As Media.PlayAction) As ItemList(Of Media.MediaFile)
				Dim files As ItemList(Of Media.MediaFile)
				If MusicBee.Settings.PlayerSettings.List.ListResetAction <> Media.ListResetAction.None OrElse action <> Media.PlayAction.PlayNow Then
					files = SelectedFiles
					If files.Count > 0 Then
						Return files
					Else
						Return Me.parent.GetDisplayedFiles()
					End If
				End If
				Dim initialSelectedIndex As Integer
				Dim mediaFiles As Media.MediaFile()
				If Me.rightClickedFiles IsNot Nothing Then
					If (Me.expandedPanel.ArtistPanelShown AndAlso Me.expandedPanel.ArtistPanelClickedAlbumIndex <> -1) OrElse MusicBee.Settings.PlayerSettings.List.PlayClickedAlbumCoverOnly Then
						initialSelectedIndex = 0
						mediaFiles = Me.rightClickedFiles
					Else
						Dim displayedFiles As ItemList(Of Media.MediaFile) = Me.parent.GetDisplayedFiles()
						' The whole displayed list is played, starting at the first source file of
						' the right-clicked item.
						displayedFiles.SelectedIndex = Me.headerFiles(Me.rightClickedIndex).SourceIndex
						Return displayedFiles
					End If
				ElseIf Me.expandedPanel.Active Then
					If Me.expandedPanel.ArtistPanelShown AndAlso Me.expandedPanel.ArtistPanelClickedAlbumIndex <> -1 Then
						If Me.expandedPanel.SelectedIndices.Count = 0 Then
							initialSelectedIndex = 0
							mediaFiles = Me.expandedPanel.Files
						ElseIf Me.expandedPanel.SelectedIndices.Count = 1 Then
							' With one track selected, the album plays from that track.
							' GetTrackAtIndex turns the panel row into a position in Files.
							initialSelectedIndex = Me.expandedPanel.GetTrackAtIndex(Me.expandedPanel.SelectedIndices(0))
							mediaFiles = Me.expandedPanel.Files
						Else
							initialSelectedIndex = 0
							mediaFiles = SelectedFiles.ToArray()
						End If
					ElseIf Me.expandedPanel.SelectedIndices.Count = 0 Then
						Return Me.parent.GetDisplayedFiles()
					ElseIf Me.expandedPanel.SelectedIndices.Count = 1 Then
						initialSelectedIndex = Me.expandedPanel.GetTrackAtIndex(Me.expandedPanel.SelectedIndices(0))
						If Not Me.expandedPanel.ArtistPanelShown Then
							mediaFiles = Me.expandedPanel.Files
						Else
							mediaFiles = SelectedPanelFiles.ToArray()
						End If
					Else
						initialSelectedIndex = 0
						mediaFiles = SelectedFiles.ToArray()
					End If
				Else
					' Both branches fall back to the displayed files. PlayClickedAlbumCoverOnly
					' only lets a non-empty selection be returned first.
					If MusicBee.Settings.PlayerSettings.List.PlayClickedAlbumCoverOnly Then
						files = SelectedFiles
						If files.Count > 0 Then
							Return files
						Else
							Return Me.parent.GetDisplayedFiles()
						End If
					End If
					Return Me.parent.GetDisplayedFiles()
				End If
				Return New ItemList(Of Media.MediaFile)(mediaFiles, initialSelectedIndex)
			End Function

			' returns null if selection is not artist
			Public ReadOnly Property SelectedArtist As String
				Get
					' A right-click target takes precedence over the selection, for all grouping
					' modes except Track.
					If Me.rightClickedFiles IsNot Nothing Then
						If Me.pictureGroupBy <> PictureFileGrouping.Track Then Return Me.GetGroupId(Me.headerFiles, Me.rightClickedIndex, Me.pictureGroupBy)
					ElseIf Me.SelectedIndices.Count > 0 AndAlso (Me.pictureGroupBy <> PictureFileGrouping.Track AndAlso Me.pictureGroupBy <> PictureFileGrouping.File) Then
						Return Me.GetGroupId(Me.headerFiles, Me.SelectedIndices(0), Me.pictureGroupBy)
					End If
					Return Nothing
				End Get
			End Property

			''' <summary>
			''' When set is False, everything is deselected and the expanded panel is closed. When
			''' set is True with the expanded panel open, the request goes to the panel's tracks
			''' instead of the grid.
			''' </summary>
			Public Sub SelectAll([set] As Boolean)
				If Me.expandedPanel.Active Then
					If Not [set] Then
						If Me.expandedPanel.Active Then Me.CloseSelectedPicture()
						Me.SelectedIndices.Clear()
						Me.selectedIndexLookup.Clear()
						MyBase.Invalidate()
					Else
						Me.expandedPanel.SelectAll([set])
					End If
				Else
					' The cached album-rating hover state is reset because the selection it was
					' drawn for is being replaced.
					Me.snappedAlbumRating = -1
					Me.snappedAlbumRatingBounds = Rectangle.Empty
					Me.SelectedIndices.Clear()
					Me.selectedIndexLookup.Clear()
					If Not [set] Then
						MyBase.Invalidate()
					Else
						' Each selected frame is drawn directly instead of invalidating the whole
						' panel. Empty slots are skipped, so they are never selected.
						Using g As Graphics = Me.CreateGraphics()
							Dim hasFocus As Boolean = Me.Focused
							Me.lastActiveIndex = 0
							For i As Integer = 0 To Me.headerFileCount - 1
								If Me.headerFiles(i).File IsNot Nothing Then
									Me.SelectedIndices.Add(i)
									Me.selectedIndexLookup.Add(i)
									Me.DrawPictureSelectedFrame(g, i, True, hasFocus, Rectangle.Empty)
								End If
							Next
						End Using
						' This refreshes the tracks list when it is shown beside or below the
						' grid.
						If Me.showTracksLocation >= AlbumTracksDisplayLocation.Right Then Me.parent.PopulateSelectedTracksList(Nothing)
					End If
				End If
				Me.SetFileSummary()
			End Sub

			Public Sub SetFileSummary()
				SetStatusSummaryText(Me.GetFileSummary())
			End Sub

			''' <summary>
			''' Builds the status-bar text. Totals are taken over all source files, filtered by
			''' included in Track mode, and the selection counts over SelectedFiles. The two
			''' duration formats are joined with null characters.
			''' </summary>
			Private Function GetFileSummary() As String
				If Me.sourceFiles Is Nothing OrElse Me.sourceFiles.Length = 0 Then
					Return ""
				Else
					Dim fileCount As Integer = 0
					Dim fileSize As Double = 0
					Dim fileDuration As Long = 0
					Dim filter As BitArray = If(Me.pictureGroupBy = PictureFileGrouping.Track, Me.parent.included, Nothing)
					Dim f As Integer = 0
					Do While f <= Me.sourceFiles.Length - 1
						If filter Is Nothing OrElse filter(f) Then
							Dim file As Media.MediaFile = Me.sourceFiles(f)
							fileCount += 1
							' Continuous streams count as files but add no size or duration.
							If Not file.IsContinuousStream Then
								fileSize += file.FileSizeAdjusted
								fileDuration += file.DurationAdjusted.MilliSeconds
							End If
						End If
						f += 1
					Loop
					Dim selUnits As Integer = 0
					Dim selItems As Integer = 0
					' In Track and File groupings, each selected slot is one item. For albums or
					' artists, the albums in each selected group are added up, unless an
					' artist-panel entry is selected.
					If Me.pictureGroupBy = PictureFileGrouping.Track OrElse Me.pictureGroupBy = PictureFileGrouping.File Then
						selItems = Me.SelectedIndices.Count
					ElseIf Me.expandedPanel.Active AndAlso Me.expandedPanel.ArtistPanelShown AndAlso Me.expandedPanel.ArtistPanelSelectedIndex <> -1 Then
						selItems = 1
					Else
						For Each i As Integer In Me.SelectedIndices
							selItems += Me.GetAlbumCount(Me.headerFiles(i).GroupId)
						Next
					End If
					Dim selFiles As Integer = 0
					Dim selSize As Double = 0
					Dim selDuration As Long = 0
					For Each file As Media.MediaFile In Me.SelectedFiles
						selFiles += 1
						If Not file.IsContinuousStream Then
							selSize += file.FileSizeAdjusted
							selDuration += file.DurationAdjusted.MilliSeconds
						End If
					Next
					' With nothing selected, the summary counts the non-empty slots and shows the
					' filtered totals.
					If selItems = 0 Then
						Dim unfilteredSelItems As Integer = 0
						For i As Integer = Me.headerFiles.Length - 1 To 0 Step -1
							If Me.headerFiles(i).File IsNot Nothing Then unfilteredSelItems += 1
						Next
						Return StringHelper.GetCountPrompt(If(Me.pictureGroupBy = PictureFileGrouping.Track, ItemType.File, If(Me.pictureGroupBy = PictureFileGrouping.File, ItemType.File, ItemType.Item)), unfilteredSelItems) & Localisation.Separator & StringHelper.FileSizeToString(fileSize) & Localisation.Separator & vbNullChar & Duration.ToString(fileDuration, TimeFormatFlags.HoursFormat) & vbNullChar & Duration.ToString(fileDuration, TimeFormatFlags.Rounded)
					ElseIf selDuration = 0 Then
						Return Me.selectedPrompt & StringHelper.GetCountPrompt(ItemType.Album, selItems)
					Else
						Return Me.selectedPrompt & If(Me.expandedPanel.Active AndAlso Me.expandedPanel.SelectedIndices.Count > 0, StringHelper.GetCountPrompt(ItemType.File, selFiles), StringHelper.GetCountPrompt(ItemType.Album, selItems)) & Localisation.Separator & StringHelper.FileSizeToString(selSize) & Localisation.Separator & vbNullChar & Duration.ToString(selDuration, TimeFormatFlags.HoursFormat) & vbNullChar & Duration.ToString(selDuration, TimeFormatFlags.Rounded)
					End If
				End If
			End Function

			' returns all files for given group index
			Private Function GetAlbumFiles(index As Integer, sort As Boolean) As List(Of Media.MediaFile)
				Dim files As New List(Of Media.MediaFile)()
				If index >= Me.headerFileCount Then Return files
				' Each group covers a contiguous range of sourceFiles, from SourceIndex to
				' SourceIndex + Count - 1. Indices past headerFileCount give an empty list.
				Dim lastIndex As Integer = Me.headerFiles(index).SourceIndex + Me.headerFiles(index).Count - 1
				Dim i As Integer = Me.headerFiles(index).SourceIndex
				Do While i <= lastIndex
					files.Add(Me.sourceFiles(i))
					i += 1
				Loop
				If sort Then files.Sort(New Media.AlbumTrackComparer(files, New Media.TagCode() {Media.TagCode.Album, Media.TagCode.DiscAndTrackNo}))
				Return files
			End Function

			Private Function GetFiles(index As Integer) As List(Of Media.MediaFile)
				Dim fileCount As Integer = Me.headerFiles(index).Count
				Dim files As New List(Of Media.MediaFile)(fileCount)
				Dim filter As BitArray = Me.parent.included
				' Without a filter, or outside Track mode, the group's contiguous range is copied
				' directly.
				If filter Is Nothing OrElse Me.pictureGroupBy <> PictureFileGrouping.Track Then
					Dim lastIndex As Integer = Me.headerFiles(index).SourceIndex + fileCount - 1
					Dim i As Integer = Me.headerFiles(index).SourceIndex
					Do While i <= lastIndex
						files.Add(Me.sourceFiles(i))
						i += 1
					Loop
				Else
					' With a filter in Track mode, Count is the number of included files. The walk
					' skips excluded entries until that many are collected or the array runs out.
					Dim j As Integer = Me.headerFiles(index).SourceIndex
					Do While fileCount > 0
						If j >= Me.sourceFiles.Length Then Exit Do
						If filter(j) Then
							fileCount -= 1
							files.Add(Me.sourceFiles(j))
						End If
						j += 1
					Loop
				End If
				Return files
			End Function

#End Region

#Region "Methods"
			''' <summary>
			''' Plays the album, or drills down into it: the tab's group-by switches from Track to
			''' Album, or to the artist drill-down grouping, and the tab reloads with these files
			''' and the matching view.
			''' </summary>
			Private Sub ShowOrPlaySelectedAlbum(files As List(Of Media.MediaFile), forceShowAlbumTracks As Boolean)
				If Me.lastActiveIndex = -1 Then Return
				If Not forceShowAlbumTracks Then
					' Tracks shown beside or below the grid, or double-click-to-play settings,
					' lead to playback instead of a drill-down.
					If Me.showTracksLocation >= AlbumTracksDisplayLocation.Right OrElse (Me.pictureGroupBy = PictureFileGrouping.Track AndAlso MusicBee.Settings.PanelConfiguration.ArtworkPanel.DoubleClickPlayAlbum OrElse Me.Settings.CustomDoubleClick) Then
						Me.PlaySelectedAlbum()
						Return
					End If
				End If
				Dim panelConfig As ContentView
				If Me.pictureGroupBy = PictureFileGrouping.Track Then
					MusicBeeMain.currentTab.ArtworkPanelGroupBy(CInt(MusicBeeMain.currentTab.ContentLocation.Type)) = PictureFileGrouping.Album
					panelConfig = MusicBee.Settings.PanelConfiguration.ArtworkPanel.AlbumDrillDownView
				Else
					MusicBeeMain.currentTab.ArtworkPanelGroupBy(CInt(MusicBeeMain.currentTab.ContentLocation.Type)) = MusicBee.Settings.PanelConfiguration.ArtworkPanel.ArtistDrillDownPanelGroupBy
					panelConfig = MusicBee.Settings.PanelConfiguration.ArtworkPanel.ArtistDrillDownView
				End If
				' The parent grouping is only recorded on the first drill-down from the main
				' content, so going back returns to the original grouping.
				If Not MusicBeeMain.currentTab.IsDrillDownOfMainContent Then MusicBeeMain.currentTab.ArtworkPanelParentGroupBy = Me.pictureGroupBy
				MusicBeeMain.LoadCurrentTab(MusicBeeMain.currentTab.ParentContentLocation, True, MusicBeeMain.LoadAction.RetrieveContent, Nothing, True, panelConfig, files.ToArray(), True)
				DirectCast(MusicBeeMain.currentTab.MainPanel, Win32Control).Focus()
			End Sub

			''' <summary>
			''' PlayClickedAlbumCoverOnly, with no list reset and tracks not shown to the side,
			''' forces playing only the current selection.
			''' </summary>
			Private Sub PlaySelectedAlbum(Optional playSelectedFilesOnly As Boolean = False)
				' if not forced show tracks and playing draggedfiles only or clicked album only then just play current selection
				If MusicBee.Settings.PlayerSettings.List.ListResetAction = Media.ListResetAction.None AndAlso MusicBee.Settings.PlayerSettings.List.PlayClickedAlbumCoverOnly AndAlso Me.showTracksLocation < AlbumTracksDisplayLocation.Right Then playSelectedFilesOnly = True

				Dim files As IList(Of Media.MediaFile) = If(playSelectedFilesOnly, SelectedFiles, GetSelectedFilesForPlayback(Media.PlayAction.PlayNow))
				' When an artist is shown with no album clicked, the files are put into album
				' order before playing.
				If Me.expandedPanel.Active AndAlso Me.expandedPanel.ArtistPanelShown AndAlso Me.expandedPanel.ArtistPanelClickedAlbumIndex = -1 Then files = GetAlbumSortedFiles(files)
				Media.PlayManager.PlayFiles(files, Me.Settings.ContentLocation)
			End Sub

			Private Sub PlaySelectedFilesNow()
				' Uses the same selection resolution as PlayNow but sends the files to the
				' immediate-play call.
				Media.PlayManager.PlayFilesNow(Me.GetSelectedFilesForPlayback(Media.PlayAction.PlayNow), Me.Settings.ContentLocation)
			End Sub

#End Region

			''' <summary>
			''' While hidden, dialog keys are reported as handled so they do nothing.
			''' </summary>
			Protected Overrides Function ProcessDialogKey(keyData As Keys) As Boolean
				If Not Me.Visible Then Return True
				Return MyBase.ProcessDialogKey(keyData)
			End Function
		End Class

	End Class

End Class
