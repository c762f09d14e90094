Imports System.Threading
Imports MusicBee.Controls
Imports MusicBee.Media

''' <summary>
''' The state of the artwork panel and its nested parts that the other partial files share:
''' the grouped files, the header menu, the picture metrics, the expanded album panel's layout,
''' buffers, timers and colours.
''' </summary>
Partial Friend NotInheritable Class MusicBeeMain
    Inherits MusicBee.Controls.Form
    Implements MusicBeeParentWindow, IHeaderPanel, IMessageFilter

    ''' <summary>
    ''' What the artwork panel shows and how: the tab's location and view, the artwork layout and
    ''' grouping, and the behaviour an embedding control (the music explorer) overrides.
    ''' </summary>
    Friend NotInheritable Class ArtworkPanelSettings
        Public ContentLocation As ContentLocation
        Public ContentSourceFolder As FolderInfo
        Public ContentView As ContentView
        Public Layout As ArtworkLayoutOptions
        Public PictureGroupBy As PictureFileGrouping
        Public IsMusicExplorerDrillDown As Boolean
        Public LinkArtistText As Boolean
        Public CustomDoubleClick As Boolean
        Public ArtworkSizeOverride As Integer
        Public ExternalContextMenu As ContextMenuStrip
        Public ExternalFileDragDropEffect As DragDropEffects = DragDropEffects.None
    End Class

    ''' <summary>
    ''' Menu items for choosing one field (the group-by field of the artwork panel). Each item's
    ''' Tag is its TagCode.
    ''' </summary>
    Friend NotInheritable Class FieldsContextMenu
        ''' <summary>
        ''' Builds one menu item per entry of fields, in the order given, and skips any entry also
        ''' found in excludedFields. Duplicates in fields give duplicate items. excludedFields must
        ''' not be Nothing, because Array.IndexOf throws on a null array; pass an empty array to
        ''' exclude none.
        ''' </summary>
        Public Shared Function GetMenuItems(fields As TagCode(), excludedFields As TagCode(), clickHandler As EventHandler) As ToolStripItem()
            Dim items As New List(Of ToolStripItem)
            For Each field As TagCode In fields
                If Array.IndexOf(excludedFields, field) <> -1 Then Continue For
                items.Add(New CustomToolStripMenuItem(Media.Fields.GetDisplayTitle(field), clickHandler, field))
            Next
            Return items.ToArray()
        End Function

        ''' <summary>
        ''' Ticks the single item whose Tag equals field and unticks every other menu item.
        ''' Separators and labels fail the TryCast and are left alone. Each ToolStripMenuItem in
        ''' items must carry a TagCode in its Tag, because the CType unboxes it. GetMenuItems builds
        ''' items that meet this.
        ''' </summary>
        Public Shared Sub SetMenuItemTickState(items As ToolStripItem(), field As TagCode)
            For Each item As ToolStripItem In items
                Dim menuItem = TryCast(item, ToolStripMenuItem)
                ' Comparing each item in turn means a second call with another field moves the
                ' tick instead of adding one. For a field that no item carries, every item ends up
                ' unticked.
                If menuItem IsNot Nothing Then menuItem.CheckState = If(CType(menuItem.Tag, TagCode) = field, CheckState.Checked, CheckState.Unchecked)
            Next
        End Sub
    End Class

    Partial Private Class MediaArtworkPanel
        Inherits Win32Control
        Implements IMainMediaFilePanel, IMediaFileGrid, ISelectablePanel, IMessageFilter

        ''' <summary>
        ''' Both arrays start empty rather than Nothing, so loops and Length checks over them work
        ''' before any files are loaded.
        ''' </summary>
        Private sourceFiles As MediaFile() = {}
        Private originalSourceFiles As MediaFile() = {}
        Private included As BitArray
        Private contentGroupByFirstLetter As Boolean
        Private headerRowPaddingHeight As Integer
        Private headerMenu As MainPanelHeaderMenu
        Private toggleHeaderMenuItem As TogglePanelHeaderMenuItem
        Private toggleHeaderSeparator As ToolStripSeparator
        Private groupByMenuItem As CustomToolStripMenuItem
        Private albumGroupByMenuItem As CustomToolStripMenuItem
        Private albumGroupByFirstLetterMenuItem As CustomToolStripMenuItem
        Private artistGroupByFirstLetterMenuItem As CustomToolStripMenuItem
        Private fieldsMenuItems As ToolStripItem()
        Private trackDetailsMenuItem As CustomToolStripMenuItem
        Private albumAndTracksMenuItem As CustomToolStripMenuItem
        Private thumbGridMenuItem As CustomToolStripMenuItem
        Private pictureSizingLabel As ToolStripLabel
        Private picturePaddingLabel1 As ToolStripLabel
        Private picturePaddingLabel2 As ToolStripLabel
        Private pictureSizeMenuItem As PictureSizingMenuItem

        Partial Private NotInheritable Class ArtworkTrackDetailsGrid
            Inherits MainMediaListView
            ''' <summary>True while the grid lists the tracks of one album (the album's own sort applies).</summary>
            Public ShowSingleAlbum As Boolean
            Public AlbumSortColumns As ColumnSortOrder()
            Public AlbumSortOverride As DefinedSortOrder
            Public PictureGroupBy As PictureFileGrouping
        End Class

        ''' <summary>Shows the panel with settings; the window calls it before loading files.</summary>
        Public Sub LoadSettings(settings As ArtworkPanelSettings)
            ' Settings is stored before UpdateConfiguration runs, so the configuration step that
            ' follows works with the new settings object and not the previous one.
            Me.Settings = settings
            UpdateConfiguration()
        End Sub

        Partial Private Class PicturesDisplayPanel
            Inherits MusicBee.Controls.Panel
            Implements ISelectablePanel

            ''' <summary>How a click changes the selection of pictures or tracks.</summary>
            Friend Enum SelectionType
                One
                Range
                MultiSelectInclusive
                MultiSelectToggle
            End Enum

            ''' <summary>The part of a picture cell a point falls on.</summary>
            Friend Enum AlbumSection
                All
                Picture
                PictureAndText
                TextAndRating
                TextNotRating
                AlbumName
                ArtistName
            End Enum

            Private ReadOnly parent As MediaArtworkPanel
            Public Settings As ArtworkPanelSettings
            Private expandedPanel As ExpandedAlbumPanel
            Private sourceFiles As MediaFile() = {}
            Private headerFiles As GroupedFile() = {}
            Private headerFileCount As Integer
            Private headerInfo As GroupHeaderInfo()
            Private headerRowPadding As Integer()
            Private headerRowPaddingHeight As Integer
            Private albumCount As Dictionary(Of String, Integer)
            Private pictureGroupBy As PictureFileGrouping
            Private albumContentGroupBy As TagCode
            Private albumContentGroupByArtist As Boolean
            Private contentGroupingEnabled As Boolean
            Private contentGroupByFirstLetter As Boolean
            Private showTracksLocation As AlbumTracksDisplayLocation
            Private pictureType As PictureCategory
            Private cropToCircle As Boolean
            Private pictureSizePx As Integer
            Private pictureColumnPadding As Integer
            Private pictureRowPadding As Integer
            Private pictureAndTextHeight As Integer
            Private textGapY As Integer
            Private textBottomPadding As Integer
            Private albumNameOffset As Rectangle
            Private artistNameOffset As Rectangle
            Private groupingHeaderColor As Color
            Private unknownAlbum As Bitmap
            Private unknownArtist As Bitmap
            Private Shared albumPlayButton As Bitmap
            Private Shared albumPauseButton As Bitmap
            Private Shared albumStopButton As Bitmap
            Private clickedMousePosition As Point
            ''' <summary>
            ''' -1 marks that no picture is currently clicked. Valid picture indices start at 0.
            ''' </summary>
            Private clickedFileIndex As Integer = -1
            Private clickedExpandedAlbumArea As Boolean
            ''' <summary>
            ''' As with clickedFileIndex, -1 means no album in the expanded area has been clicked.
            ''' </summary>
            Private clickedExpandedAlbumIndex As Integer = -1
            Private isDoubleClick As Boolean
            Private lastMouseDoubleClickPos As Point
            Private lastExpandedPanelOpenedTicks As Long
            Private dragStartMousePos As Point
            Private rightClickedFiles As MediaFile()
            Private rightClickedIndex As Integer = -1
            ''' <summary>
            ''' -1 means no rating to show. RenderStarRating clamps it to 0, so nothing is filled in
            ''' that case.
            ''' </summary>
            Private displayRating As Double = -1
            Private textSearchValue As String = ""
            Private textSearchLastKeyPressTime As Long
            ''' <summary>Serialises the panel version check of a drop against the panel's rebuild.</summary>
            Private Shared ReadOnly syncParentUpdate As New Object

            ''' <summary>
            ''' Paints the grid (DrawGridPanel's painter): the cached pictures first to last that
            ''' clipRect touches (all with an empty clipRect), their text, the selection frames and
            ''' the expanded album panel.
            ''' </summary>
            Private Sub PaintGrid(g As Graphics, first As Integer, last As Integer, clipRect As Rectangle)
                ' The whole surface is cleared first. A cell whose picture is not yet in the cache
                ' therefore shows plain background instead of whatever was drawn there before.
                g.Clear(Colors.Default.BackColor)
                Dim panelFocused As Boolean = Focused
                ' The upper bound is clamped to the number of grouped entries, so callers may pass
                ' a last index past the end. With first 0, last 20 and headerFileCount 12, cells 0
                ' to 11 are painted. With headerFileCount 0 the loop does not run.
                For i As Integer = first To Math.Min(last, headerFileCount - 1)
                    Dim bounds As Rectangle = GetPictureAndTextBounds(i)
                    ' With a non-empty clipRect only the cells it touches are drawn. An empty
                    ' clipRect redraws every cell from first to the clamped last.
                    If Not clipRect.IsEmpty AndAlso Not bounds.IntersectsWith(clipRect) Then Continue For
                    Dim picture As CachedPicture = Nothing
                    ' The lookup holds the pictureCache lock, so it cannot overlap other code that
                    ' locks the same dictionary while it adds or removes entries. A missing entry
                    ' leaves picture as Nothing.
                    SyncLock pictureCache
                        pictureCache.TryGetValue(i, picture)
                    End SyncLock
                    If picture IsNot Nothing Then
                        ' An empty clipRect draws the whole cached bitmap. Otherwise the clipped
                        ' overload is used, so only the covered part is copied.
                        If clipRect.IsEmpty Then picture.DrawImage(g, bounds.Location) Else picture.DrawImage(g, bounds.Location, clipRect)
                    End If
                    ' Text is drawn separately only when it is not overlaid on the picture, and
                    ' only for entries that have a File. Entries without one get no text line.
                    If headerFiles(i).File IsNot Nothing AndAlso Not Settings.Layout.OverlayTextOnPicture Then
                        DrawAlbumText(g, headerFiles(i), bounds.Location, False)
                    End If
                    ' The selection frame is drawn after the picture and its text, so it sits on
                    ' top of both. The focus state is read once, before the loop, and the same
                    ' value is used for every selected cell.
                    If selectedIndexLookup.Contains(i) Then DrawPictureSelectedFrame(g, i, True, panelFocused, clipRect)
                Next
                ' The expanded album panel is painted last, so it covers any cells beneath it.
                If expandedPanel.Active Then expandedPanel.DrawPanel(g, clipRect)
            End Sub

            ''' <summary>
            ''' Paints the picture of the group at pictureIndex into its cache entry: the artwork
            ''' (or the unknown album image) scaled into the square, bottom aligned, centred when
            ''' the text is centred. ArtworkBounds keeps where it landed for the selection frame.
            ''' </summary>
            Private Sub PaintPicture(g As Graphics, pictureIndex As Integer, picture As CachedPicture)
                g.Clear(Colors.Default.BackColor)
                ' When the manager returns no bitmap, the unknown-album image takes its place. If
                ' that is also Nothing, the method returns early: the cell stays cleared and Ready
                ' stays False.
                Dim artwork As Bitmap = pictureCacheManager.GetPicture(pictureIndex, pictureSizePx, Settings.Layout.FitPicturesToPanel)
                If artwork Is Nothing Then artwork = UnknownAlbumImage
                If artwork Is Nothing Then Return
                Dim width As Integer = pictureSizePx, height As Integer = pictureSizePx
                ' The picture is fitted into the square while its aspect ratio is kept. The longer
                ' side fills pictureSizePx and the other side is scaled, with integer division.
                ' With pictureSizePx 200 and a 400x300 image, height = 300*200\400 = 150 and width
                ' stays 200. A square image takes the Else branch and stays 200x200.
                If artwork.Width > artwork.Height Then height = artwork.Height * pictureSizePx \ artwork.Width Else width = artwork.Width * pictureSizePx \ artwork.Height
                ' The horizontal offset is half the spare width only when the panel's text is
                ' centred; otherwise the picture sits at the left edge. A width of 150 in a 200
                ' square gives x = 25.
                Dim x As Integer = If(MusicBee.Settings.PanelConfiguration.ArtworkPanel.PictureTextAlign = ContentAlignment.MiddleCenter, (pictureSizePx - width) \ 2, 0)
                ' The top is pictureSizePx minus the height, so shorter pictures sit on the bottom
                ' edge. A height of 150 in a 200 square gives y = 50. These bounds are relative to
                ' the cell, and the selection frame reads them later.
                picture.ArtworkBounds = New Rectangle(x, pictureSizePx - height, width, height)
                g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                g.DrawImage(artwork, picture.ArtworkBounds)
                ' Ready is set only after the drawing is complete. A picture that returned early
                ' above stays not ready.
                picture.Ready = True
            End Sub

            ''' <summary>Draws the album rating under the mouse (snapped) or the displayed rating.</summary>
            Private Sub RenderStarRating(g As Graphics)
                g.Clear(Colors.Default.BackColor)
                ' A snapped album rating (anything other than -1) takes priority over
                ' displayRating and is divided by 20 to get the value the star drawing takes. A
                ' snapped value of 70 gives 3.5.
                Dim rating As Double = If(snappedAlbumRating <> -1, snappedAlbumRating / 20, displayRating)
                ' Math.Max turns the -1 "no rating" value into 0. The last argument is True only
                ' while a snapped rating is shown.
                StarRating.DrawStars(g, Point.Empty, MusicBee.Settings.CurrentTheme.Colors.Panel.StarRating.Default, Math.Max(rating, 0), snappedAlbumRating <> -1)
            End Sub

            Partial Private Class ExpandedAlbumPanel
                Private ReadOnly parent As PicturesDisplayPanel
                Public Area As Rectangle
                Public Active As Boolean
                Public Allowed As Boolean
                Public Cells As ExpandedPanelCell() = {}
                Public Files As MediaFile() = {}
                ''' <summary>
                ''' Holds indices into Files (the expanded panel's track list), not into the picture
                ''' grid's entries.
                ''' </summary>
                Public SelectedIndices As New List(Of Integer)
                ''' <summary>
                ''' As with the other index fields of this class, -1 means no entry.
                ''' </summary>
                Public LastActiveIndex As Integer = -1
                Public ArtistPanelShown As Boolean
                Public ArtistPanelSelectedIndex As Integer = -1
                Public ArtistPanelClickedAlbumIndex As Integer = -1
                Private anchorIndex As Integer = -1
                Private parentFiles As MediaFile() = {}
                Private albumFile As MediaFile
                Private albumArtist As String
                Private currentPlayingIndex As Integer = -1
                Private mouseOverTrackIndex As Integer = -1
                Private lastClickedTrackIndex As Integer = -1
                Private mouseHoverLastTrackIndex As Integer = -1
                Private mouseHoverLastPos As Point
                Private isDoubleClick As Boolean
                Private isFocused As Boolean
                Private lastFocusedTicks As Long
                Private albumRatingActive As Boolean
                Private useSolidBg As Boolean
                Private disableAlbumArtwork As Boolean
                ' layout
                Private windowWidth As Integer
                Private topGap As Integer
                Private bottomMargin As Integer
                Private lineHeight As Integer
                Private smallLineHeight As Integer
                ''' <summary>
                ''' Starts at 1, so sizes multiplied by it are left unchanged until a scale is set.
                ''' </summary>
                Private scaleFactor As Double = 1
                Private minimalAlbumTracksHeight As Integer
                Private tracksArea As Rectangle
                Private trackRowIndex As Integer
                Private trackColumnWidth As Integer
                ''' <summary>
                ''' Starts at one column, so the track list has at least one column before any
                ''' layout has been measured.
                ''' </summary>
                Private trackListColumns As Integer = 1
                Private trackListColumnLineCount As Integer
                Private trackListColumnLineCounts As New List(Of Integer)
                Private trackListColumnHeights As New List(Of Integer)
                Private trackListColumnHasSubHeader As New List(Of Boolean)
                Private trackListBottomPadding As Integer
                Private albumTrackListY As Integer
                Private albumTextRectX As Integer
                Private albumPanelArea As Rectangle
                Private albumCover As Win32.SynchronisedBitmap
                Private albumCoverWidth As Integer
                Private albumCoverHeight As Integer
                Private albumPicture As Bitmap
                Private albumPictureRect As Rectangle
                Private albumPictureBounds As Rectangle
                Private albumNameRect As Rectangle
                Private albumArtistRect As Rectangle
                Private artistNameRect As Rectangle
                Private artistNameSize As Integer
                Private albumRatingRect As Rectangle
                Private albumPlayRect As Rectangle
                Private closeRect As Rectangle
                ' fonts
                Private albumNameFont As Font
                Private albumArtistFont As Font
                Private subHeaderFont As Font
                Private line1Font As Font
                Private line1FontHeight As Integer
                Private line2Font As Font
                Private line2FontHeight As Integer
                Private artistPanelTrackFont As Font
                Private artistPanelTrackFontHeight As Integer
                Private artistPanelAlbumYearFont As Font
                ' colours
                Private bg As Color
                Private fg As Color
                Private fg2 As Color
                Private selectedHighlightBg As Color
                Private selectedHighlightFg As Color
                Private selectedLowlightBg As Color
                Private selectedLowlightFg As Color
                Private artistPanelBg As Color
                Private artistPanelFg As Color
                Private arrowPointer As ColorElement
                Private arrowPointerMirrored As Boolean
                ' buffers and images
                Private albumPanel As Win32.GdiBuffer
                Private artistPanel As Win32.GdiBuffer
                Private albumPointer As Win32.GdiBitmap
                Private artistPointer As Win32.GdiBitmap
                Private artistAlbumPointer As Win32.GdiBitmap
                Private backgroundBuffer As Bitmap
                Private backgroundBlurBuffer As Bitmap
                Private Shared closeButtonDrawingBuffer As Bitmap
                Private Shared speakerDrawingBuffer As Bitmap
                Private Shared flipImage As Bitmap
                Private flipImageSize As Integer
                Private Shared loveImage As Bitmap
                Private Shared banImage As Bitmap
                ' artist panel (the artist's albums above the tracks)
                Private artistPanelHeaderFiles As New List(Of MediaFile)
                Private artistPanelCachedPictures As New List(Of Win32.GdiBitmap)
                Private artistPanelPictureSize As Integer
                Private artistPanelPictureSizeChanged As Boolean
                Private artistPanelColumnSpacing As Integer
                Private artistPanelLeftMargin As Integer
                Private artistPanelTopMargin As Integer
                Private artistPanelHeight As Integer
                Private artistPanelMaxPictures As Double
                Private artistPanelScrollOffset As Integer
                Private artistPanelScrollButtonHighlightIndex As Integer = -1
                Private artistPanelScrollLeftRect As Rectangle
                Private artistPanelScrollRightRect As Rectangle
                Private artistPanelShowAlbum As Boolean
                ' the file's own artwork (all pictures of the album)
                Private fileArtwork As Bitmap
                Private fileArtworkSize As Size
                Private fileArtworkThumbs As List(Of Win32.GdiBitmap)
                Private loadedArtworkThumbs As List(Of Win32.GdiBitmap)
                Private fileArtworkThumbBounds As Rectangle()
                Private fileArtworkThumbSize As Integer
                Private fileArtworkThumbSpan As Integer
                Private fileArtworkStartIndex As Integer
                Private fileArtworkDisplayCount As Integer
                Private fileArtworkSelectedIndex As Integer
                Private fileArtworkArrowLeft As Rectangle
                Private fileArtworkArrowRight As Rectangle
                ''' <summary>
                ''' The thread that runs LoadFileArtwork. That method hands its results back through
                ''' loadedArtworkThumbs and a BeginInvoke onto the control's thread.
                ''' </summary>
                Private fileArtworkLoader As Thread
                ' input and timers
                Private userInputControl As MusicBee.Controls.TextBox
                Private hoverToolTip As ToolTip
                Private mouseHoverTimer As System.Windows.Forms.Timer
                Private mouseClickTimer As System.Windows.Forms.Timer
                Private artistPanelCloseDelay As System.Windows.Forms.Timer
                Private artistPanelMouseRepeatTimer As System.Windows.Forms.Timer

                ''' <summary>
                ''' Draws the pointer from the selected picture to the panel: a triangle in
                ''' arrowPointer's fore colour on its back colour, pointing up.
                ''' </summary>
                Private Sub DrawAlbumsPanel(g As Graphics)
                    ' The triangle is sized from the visible clip bounds, so it fills whatever
                    ' area the caller clipped to. For bounds (0,0,20,10) the points are (0,10),
                    ' (10,0) and (20,10).
                    Dim bounds As Rectangle = Rectangle.Truncate(g.VisibleClipBounds)
                    ' Clearing to the back colour first fills the two corners outside the
                    ' triangle. Anti-aliasing then blends the diagonal edges into that colour.
                    g.Clear(arrowPointer.BackColor)
                    g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                    Dim points As Point() = {New Point(bounds.Left, bounds.Bottom), New Point(bounds.Left + bounds.Width \ 2, bounds.Top), New Point(bounds.Right, bounds.Bottom)}
                    Using brush As New SolidBrush(arrowPointer.ForeColor)
                        g.FillPolygon(brush, points)
                    End Using
                End Sub

                ''' <summary>
                ''' Runs on fileArtworkLoader: makes thumbnails of all pictures of the album file
                ''' and shows them when done.
                ''' </summary>
                Private Sub LoadFileArtwork()
                    Try
                        Dim thumbs As New List(Of Win32.GdiBitmap)
                        ' albumFile is copied into a local once, so the whole loop works on one
                        ' file even if the field is reassigned on the control's thread meanwhile.
                        Dim file As MediaFile = albumFile
                        ' With no album file the method returns before queuing
                        ' ShowFileArtworkThumbs, and loadedArtworkThumbs keeps its previous value.
                        If file Is Nothing Then Return
                        For Each picture As Picture In file.GetPictures()
                            ' The picture bytes are copied into a new MemoryStream. The image read
                            ' from it is used only inside this Using block, where it is drawn into
                            ' the thumbnail, and then the image and the stream are disposed
                            ' together.
                            Using stream As New IO.MemoryStream(picture.Data.ToArray()), image As Image = Image.FromStream(stream)
                                ' Every thumbnail is a square of fileArtworkThumbSize, and the
                                ' DrawImage call below stretches the picture to fill it without
                                ' keeping its aspect ratio.
                                Dim thumb As New Win32.GdiBitmap(New Size(fileArtworkThumbSize, fileArtworkThumbSize))
                                thumb.SetImage(Sub(tg As Graphics) tg.DrawImage(image, New Rectangle(0, 0, fileArtworkThumbSize, fileArtworkThumbSize)))
                                thumbs.Add(thumb)
                            End Using
                        Next
                        ' The list is published only once every picture has been processed, so
                        ' ShowFileArtworkThumbs never sees a partly filled list.
                        loadedArtworkThumbs = thumbs
                        ' BeginInvoke queues ShowFileArtworkThumbs on the control's thread and
                        ' returns at once. This worker thread therefore never touches the UI
                        ' directly.
                        parent.BeginInvoke(New MethodInvoker(AddressOf ShowFileArtworkThumbs))
                    Catch ex As ThreadAbortException
                    Catch ex As Exception
                        ErrorHandler.LogError(ex)
                    End Try
                End Sub

                ''' <summary>
                ''' The part of a buffer drawn at rect that clipRect (empty: all) covers, in the
                ''' buffer's own coordinates.
                ''' </summary>
                Private Shared Function GetBufferArea(rect As Rectangle, clipRect As Rectangle) As Rectangle
                    ' An empty clipRect stands for "everything", so the whole rect is used;
                    ' otherwise only its overlap with the clip. For rect (100,50,200,80) and
                    ' clipRect (150,60,40,40), the overlap is (150,60,40,40).
                    Dim area As Rectangle = If(clipRect.IsEmpty, rect, Rectangle.Intersect(rect, clipRect))
                    ' Shifting by the rect's origin turns panel coordinates into buffer
                    ' coordinates. The example overlap becomes (50,10,40,40), and an empty clip
                    ' gives (0,0,200,80). A clip that misses the rect gives a zero-sized area.
                    area.Offset(-rect.X, -rect.Y)
                    Return area
                End Function

            End Class

            Partial Private Class PicturesCacheManager
                Private parent As PicturesDisplayPanel
                Public Settings As ArtworkPanelSettings
                Public PictureGrouping As PictureFileGrouping
                Public PictureType As PictureCategory
                ''' <summary>
                ''' The cache manager keeps its own file arrays, separate from the display panel's.
                ''' They start empty for the same reason as the panel's fields.
                ''' </summary>
                Private sourceFiles As MediaFile() = {}
                Private originalSourceFiles As MediaFile() = {}
                Private headerFiles As GroupedFile() = {}
                Private cacheBuilderThread As Thread
                Private rescanArtworkThread As Thread
            End Class

            Partial Private Class CachedPicture
                ''' <summary>
                ''' The bitmap that PaintPicture draws into and that PaintGrid copies to the screen
                ''' for this picture's cell.
                ''' </summary>
                Public Image As Win32.SynchronisedGdiBitmap
                ''' <summary>
                ''' Set True by PaintPicture only after the artwork, or the unknown-album image, has
                ''' been drawn.
                ''' </summary>
                Public Ready As Boolean
                ''' <summary>
                ''' Relative to the cell's top-left corner and always inside the pictureSizePx
                ''' square. It records where the scaled artwork landed, for the selection frame.
                ''' </summary>
                Public ArtworkBounds As Rectangle
            End Class

            Partial Private Structure ExpandedPanelCell
                Public File As MediaFile
                Public Header As String
                Public Bounds As Rectangle
                Public TextBounds As Rectangle
                Private data As Integer
            End Structure

            Partial Private Class TemplateRenderer
                Public TextColors As ColorElement
                Public OutlineTextColors As ColorElement
                Public StarRatingColors As ColorElement
                Public LowlightTextColor As Color
            End Class
        End Class
    End Class

End Class
