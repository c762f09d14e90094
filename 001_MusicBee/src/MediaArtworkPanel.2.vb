' Draws and navigates a scrollable grid of artwork pictures, and keeps a cache of rendered
' pictures in step with the rows that are on screen. Each paint works out a window of picture
' indices around the visible rows. It evicts cached pictures outside that window, gives new
' indices a blank placeholder and queues them in retrievePicturesList. RetrievePictures runs on
' background tasks, drains that queue, renders each picture and invalidates the panel. Code that
' holds both retrievePicturesList and pictureCache always locks retrievePicturesList first.
' SelectPicture keeps SelectedIndices and selectedIndexLookup in step, draws frames directly and
' opens or closes the in-place expanded track panel, which moves the rows below it.
Partial Friend NotInheritable Class MusicBeeMain
    Inherits MusicBee.Controls.Form
    Implements MusicBeeParentWindow, IHeaderPanel, IMessageFilter

    Partial Private Class MediaArtworkPanel
        Inherits Win32Control
        Implements IMainMediaFilePanel, IMediaFileGrid, ISelectablePanel, IMessageFilter

        Partial Private Class PicturesDisplayPanel
            Inherits MusicBee.Controls.Panel
            Implements ISelectablePanel

#Region "Drawing"

#Region "Panel Area Drawing"

            ''' <summary>
            ''' Works out the clickable star-rating area for the picture at index. A rating that is
            ''' missing or not a whole number becomes -1. The bounds are set only when one of the
            ''' four template lines holds a single rule for the album rating field, and not when
            ''' album ratings are auto-calculated for the RatingAlbum field. If no line matches,
            ''' snappedAlbumRatingBounds keeps its earlier value.
            ''' </summary>
            Private Sub SetAlbumRatingBounds(ByVal index As Integer)

                Dim pt As Point = GetPictureLocation(index)

                If Not Integer.TryParse(headerFiles(index).File(albumRatingField), snappedAlbumRating) Then snappedAlbumRating = -1
                Dim textTop As Integer = pt.Y + pictureSizePx + textGapY
                ' When pictures fit the panel, text sits 3 scaled pixels lower. With overlaid text
                ' it moves up over the picture by the template height, less those 3 pixels.
                If Settings.Layout.FitPicturesToPanel Then
                    If Not Settings.Layout.OverlayTextOnPicture Then
                        textTop += Display.DpiScaledPx(3)
                    Else
                        textTop -= (renderer.DrawingSize.Height - Display.DpiScaledPx(3))
                    End If
                End If
                For i As Integer = 0 To 3
                    If templateLines(i) IsNot Nothing AndAlso templateLines(i).Rules.Length = 1 Then
                        If Not (MusicBee.Settings.TaggingSettings.MetaData.AutoCalcAlbumRatings AndAlso albumRatingField = Media.TagCode.RatingAlbum) Then
                            If templateLines(i).Rules(0).Field = albumRatingField Then
                                ' Integer division binds tighter than addition, so only half of
                                ' the 3-pixel pad is added to the top. At a DPI scale of 1 this is
                                ' 3 \ 2 = 1 pixel. The Y value also includes
                                ' paintAutoScrollPosition.
                                snappedAlbumRatingBounds = New Rectangle(pt.X, textTop + paintAutoScrollPosition + Display.DpiScaledPx(3) \ 2, renderer.DrawingSize.Width, StarRating.FixedSize.Height + Display.DpiScaledPx(3))
                            End If
                        End If
                    End If
                    ' Moves past line i by the height that renderer(i) gives, so each line's top
                    ' comes after the lines above it.
                    textTop += renderer(i)
                Next
            End Sub

            ''' <summary>
            ''' Changing the expanded area changes the content height, so the scroll range is
            ''' recalculated before the repaint. When ensureParentVisible is set, SelectedIndices
            ''' must hold at least one entry.
            ''' </summary>
            Private Sub SetExpandedPanelArea(ByVal rect As Rectangle, ByVal ensureParentVisible As Boolean)

                expandedPanel.Area = rect
                SetAutoScrollHeight()
                Invalidate()
                If ensureParentVisible Then EnsureVisible(SelectedIndices(0), AnchorStyles.None, RowHeight)
            End Sub

            Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)

                ' With no files loaded, the background is cleared only in music explorer
                ' drill-down mode; otherwise nothing is painted.
                If headerFiles Is Nothing Then
                    If Settings.IsMusicExplorerDrillDown Then e.Graphics.Clear(Colors.Default.BackColor)
                    Return
                End If
                DrawGridPanel(e.Graphics, e.ClipRectangle)
            End Sub

            ''' <summary>
            ''' With dc set to Nothing, the grid is rendered only into the shared drawing buffer,
            ''' which OnScroll then copies on screen itself. A non-null dc is painted through the
            ''' buffer, clipped to clipRect.
            ''' </summary>
            Private Sub DrawGridPanel(ByVal dc As Graphics, ByVal clipRect As Rectangle)

                Dim autoScrollPos As Integer = paintAutoScrollPosition
                ' Records the scroll position this paint uses, which SetAlbumRatingBounds and
                ' SelectPicture also read.
                paintAutoScrollPosition = VerticalScrollPosition
                ' Takes 5 scaled pixels off the scroll top, plus the part of the expanded panel
                ' that sits above the viewport. For example, Y=-100 and Height=300 span the top
                ' edge, so 100 more is taken off. Y=-400 and Height=300 lie wholly above it, so
                ' the full 300 is taken off.
                Dim gridScrollTop As Integer = paintAutoScrollPosition - If(expandedPanel.Area.Y < 0, Display.DpiScaledPx(5) + If(expandedPanel.Area.Y + expandedPanel.Area.Height > 0, -expandedPanel.Area.Y, expandedPanel.Area.Height), Display.DpiScaledPx(5))
                Dim first As Integer
                If headerRowPadding Is Nothing Then
                    ' Starts one row above the first visible row. For example, gridScrollTop=450,
                    ' RowHeight=200 and columnCount=4 give (2-1)*4=4, and a negative result is
                    ' clamped to 0.
                    first = (gridScrollTop \ RowHeight - 1) * columnCount
                    If first < 0 Then first = 0
                Else
                    Dim row As Integer
                    If headerRowPadding.Length = 0 Then
                        first = 0
                    Else
                        row = 0
                        gridScrollTop -= RowHeight
                        ' Walks down the rows until a row's top, its padding plus row * RowHeight,
                        ' reaches the scroll top less one row. The walk stops at the last padding
                        ' entry.
                        Do While headerRowPadding(row) + row * RowHeight < gridScrollTop
                            If row = headerRowPadding.Length - 1 Then Exit Do
                            row += 1
                        Loop
                        ' Starts one row before the row found; rows 0 and 1 both start at index 0.
                        first = If(row > 1, (row - 1) * columnCount, 0)
                    End If
                End If
                ' Covers the visible rows plus four spare rows. For example, Height=601 and
                ' RowHeight=200 give 600 \ 200 + 4 = 7 rows, which is 28 indices when
                ' columnCount=4. The value can pass headerFileCount; RetrievePicture returns False
                ' for those indices.
                Dim last As Integer = first + ((Height - 1) \ RowHeight + 4) * columnCount - 1
                ' Takes a snapshot of the pending queue and rebuilds it, so only indices inside
                ' first..last stay queued, in ascending order.
                SyncLock retrievePicturesList
                    Dim currentPictures As New HashSet(Of Integer)
                    Dim cancellation As Integer
                    For cancellation = 0 To (retrievePicturesList.Count - 1)
                        currentPictures.Add(retrievePicturesList(cancellation))
                    Next
                    retrievePicturesList.Clear()
                    Dim newList As New List(Of Integer)
                    SyncLock pictureCache
                        Dim elements As New List(Of Integer)
                        For Each element As KeyValuePair(Of Integer, CachedPicture) In pictureCache
                            cancellation = element.Key
                            ' Cached pictures outside the window give their image back to
                            ' pictureList. Their keys are collected first and removed after the
                            ' loop, because the dictionary cannot be changed while it is being
                            ' enumerated.
                            If cancellation < first OrElse cancellation > last Then
                                pictureList.Release(element.Value.Image)
                                elements.Add(cancellation)
                            End If
                        Next
                        For Each element As Integer In elements
                            pictureCache.Remove(element)
                        Next
                        For cancellation = first To last
                            Dim item As CachedPicture
                            ' An index that is not cached gets a placeholder and is queued. A
                            ' cached index is queued again only if it was still waiting; otherwise
                            ' its picture is already rendered.
                            If Not pictureCache.ContainsKey(cancellation) Then
                                newList.Add(cancellation)
                                item = New CachedPicture(pictureList.Allocate())
                                OnBeforeRetrievePicture(cancellation, item)
                                pictureCache.Add(cancellation, item)
                            ElseIf currentPictures.Contains(cancellation) Then
                                newList.Add(cancellation)
                            End If
                        Next
                    End SyncLock
                    retrievePicturesList.AddRange(newList)
                End SyncLock
                Dim gridBitmap As New Win32.BitmapGraphicHandler(Sub(g As Graphics) PaintGrid(g, first, last, clipRect))
                ' While delayPanelDraw is set, the grid is not drawn at all. RetrievePictures
                ' clears the flag and invalidates once the queue is empty.
                If Not delayPanelDraw Then
                    If dc Is Nothing Then
                        Win32.drawingBuffer.SetImage(gridBitmap, ClientRectangle)
                    Else
                        Win32.drawingBuffer.Render(dc, gridBitmap, ClientRectangle, clipRect)
                    End If
                End If
                SyncLock retrievePicturesList
                    ' Starts a worker only when none is marked alive. A second worker shares the
                    ' queue when more than three pictures are waiting. The check is made under the
                    ' queue lock, the same lock under which a worker clears retrievePicturesAlive,
                    ' so newly queued work is never left without a worker.
                    If retrievePicturesAlive = False AndAlso retrievePicturesList.Count > 0 Then
                        retrievePicturesAlive = True
                        Task.Factory.StartNew(AddressOf RetrievePictures)
                        If retrievePicturesList.Count > 3 Then Task.Factory.StartNew(AddressOf RetrievePictures)
                    End If
                End SyncLock
            End Sub

#End Region

#Region "Picture Drawing"

            ''' <summary>
            ''' Fills the placeholder with the background colour, so a picture not yet loaded shows
            ''' as blank.
            ''' </summary>
            Private Sub OnBeforeRetrievePicture(ByVal pictureIndex As Integer, ByVal picture As CachedPicture)

                picture.Image.SetImage(New Win32.BitmapGraphicHandler(Sub(g As Graphics) g.Clear(Colors.Default.BackColor)))
            End Sub

            ''' <summary>
            ''' Worker loop: takes indices off the front of the queue, renders them and repaints the
            ''' panel, and ends when the queue is empty.
            ''' </summary>
            Private Sub RetrievePictures()

                Try
                    pictureCacheManager.SuspendLookup.Reset()
                    ' Groupings other than album and file refresh the cached user artist pictures
                    ' before any picture is rendered.
                    If pictureGroupBy <> PictureFileGrouping.Album AndAlso pictureGroupBy <> PictureFileGrouping.File Then pictureCacheManager.RefreshCachedUserArtistPictures()
                    Do
                        Dim requestIndex As Integer
                        Dim foundPicture As CachedPicture
                        Try
                            SyncLock retrievePicturesList
                                ' When the queue is empty, a delayed panel gets its one full
                                ' repaint. Errors from the completion callback are ignored. The
                                ' alive flag is cleared while the lock is still held.
                                If retrievePicturesList.Count = 0 Then
                                    If delayPanelDraw Then
                                        Invalidate()
                                        delayPanelDraw = False
                                    End If
                                    Try
                                        pictureCacheManager.OnRetrieveCompleted()
                                    Catch
                                    End Try
                                    retrievePicturesAlive = False
                                    Exit Sub
                                End If
                                requestIndex = retrievePicturesList(0)
                                retrievePicturesList.RemoveAt(0)
                                SyncLock pictureCache
                                    ' An index evicted after it was queued has no cache entry and
                                    ' is skipped; Continue Do also leaves both locks.
                                    If Not pictureCache.TryGetValue(requestIndex, foundPicture) Then Continue Do
                                End SyncLock
                            End SyncLock
                            ' Rendering runs outside the locks. The repaint is marshalled through
                            ' MusicBeeApplication.Invoke because this runs on a worker thread.
                            If RetrievePicture(requestIndex, foundPicture) AndAlso delayPanelDraw = False Then
                                MusicBeeApplication.Invoke(New MethodInvoker(Sub() Invalidate()))
                            End If
                        Catch
                        End Try
                    Loop
                Catch ex As Exception
                    ' If the loop fails in an unexpected way, the flag is cleared so the next
                    ' paint can start a worker again.
                    retrievePicturesAlive = False
                End Try
            End Sub

            Private Function RetrievePicture(ByVal pictureIndex As Integer, ByVal picture As CachedPicture) As Boolean

                ' Indices past the end of the file list, or entries with no file, are not rendered
                ' and cause no repaint.
                If pictureIndex >= headerFileCount Then Return False
                If headerFiles(pictureIndex).File Is Nothing Then Return False
                picture.Image.SetImage(New Win32.BitmapGraphicHandler(Sub(g As Graphics) PaintPicture(g, pictureIndex, picture)))
                Return True
            End Function

            Protected Overrides Sub OnScroll(ByVal e As MusicBee.Controls.PanelScrollEventArgs)

                ' Any scroll turns off the delayed draw, so the exposed area is painted at once.
                delayPanelDraw = False

                ' Keeps the expanded panel under its selected row, which is why its Y must follow
                ' the scroll. For example, row=2, RowHeight=200 and scroll=150 give 400 - 150 +
                ' 200 - 1 = 449, plus that row's padding. The padding index is clamped to the last
                ' entry.
                If expandedPanel.Active Then
                    Dim row As Integer = SelectedIndices(0) \ columnCount
                    expandedPanel.Area.Y = row * RowHeight - VerticalScrollPosition + RowHeight - 1
                    If headerRowPadding IsNot Nothing Then
                        expandedPanel.Area.Y += headerRowPadding(If(row < headerRowPadding.Length, row, headerRowPadding.Length - 1))
                    End If
                    If Settings.Layout.FitPicturesToPanel = False Then
                        expandedPanel.Area.Y -= (textBottomPadding - Display.DpiScaledPx(6))
                    End If
                End If

                If invalidatePending Then
                    Invalidate(ClientRectangle)
                    Update()
                    Exit Sub
                End If

                ' The amount is positive when the content moves down, which happens when scrolling
                ' up.
                Dim scrollAmount As Integer = e.OldValue - e.NewValue
                If scrollAmount = 0 Then Exit Sub
                ' Vertical scroll values count items, so they are turned into pixels here.
                If e.ScrollOrientation = ScrollOrientation.VerticalScroll Then scrollAmount *= verticalScrollItemHeight
                Dim clientRect As Rectangle = ClientRectangle
                ' When the shift is within one row of the full height, a full repaint is used
                ' instead of blitting.
                If Math.Abs(scrollAmount) >= clientRect.Height - RowHeight Then
                    Invalidate(clientRect)
                    Update()
                    Exit Sub
                End If

                Dim updateRect As Rectangle
                ' The strip that needs drawing is at the top when the amount is positive and at
                ' the bottom otherwise. For example, Height=600 and scrollAmount=-50 give
                ' Rectangle(0, 550, Width, 50).
                updateRect = If(scrollAmount > 0, New Rectangle(0, 0, clientRect.Width, scrollAmount), New Rectangle(0, clientRect.Height + scrollAmount, clientRect.Width, -scrollAmount))
                ' Grown by 3 scaled pixels up and down, so selection frames that reach past a row
                ' edge are redrawn too.
                Dim redraw As Rectangle = Rectangle.Inflate(updateRect, 0, Display.DpiScaledPx(3))
                ' The strip is rendered into the buffer first. ScrollWindow then moves the pixels
                ' already on screen, and only after that is the strip copied from the buffer. This
                ' order is needed so the new strip is not moved along with the old pixels.
                DrawGridPanel(Nothing, redraw)
                Win32.ScrollWindow(Handle, clientRect, 0, scrollAmount, 0)
                Using dc As Graphics = CreateGraphics() : Win32.drawingBuffer.Render(dc, clientRect.Location, redraw)
                End Using
            End Sub

            ''' <summary>
            ''' Draws or erases a picture's selection frame straight onto g. Pictures that are not
            ''' in the cache are skipped.
            ''' </summary>
            Private Sub DrawPictureSelectedFrame(ByVal g As Graphics, ByVal pictureIndex As Integer, ByVal selected As Boolean, ByVal isPanelFocused As Boolean, Optional ByVal clipRect As Rectangle = Nothing)

                Dim outputPicture As CachedPicture = Nothing
                SyncLock pictureCache
                    pictureCache.TryGetValue(pictureIndex, outputPicture)
                End SyncLock
                If outputPicture Is Nothing Then Exit Sub
                Dim outputRect As Rectangle = GetPictureBounds(pictureIndex)
                Dim imageBounds As Rectangle = outputPicture.ArtworkBounds
                ' The frame hugs the artwork, which is aligned to the bottom of the picture square
                ' and can be shorter than that square.
                outputRect.Y += pictureSizePx - imageBounds.Height
                outputRect.Height = imageBounds.Height
                If Settings.Layout.FitPicturesToPanel = False Then
                    ' Without fit-to-panel, the frame narrows to the artwork's width and is
                    ' centred when the picture text is aligned MiddleCenter.
                    If MusicBee.Settings.PanelConfiguration.ArtworkPanel.PictureTextAlign = System.Drawing.ContentAlignment.MiddleCenter Then outputRect.X += (pictureSizePx - imageBounds.Width) \ 2
                    outputRect.Width = imageBounds.Width
                End If
                ' With fit-to-panel and text below the picture, the frame also surrounds the text
                ' block.
                If Settings.Layout.FitPicturesToPanel AndAlso Not Settings.Layout.OverlayTextOnPicture Then outputRect.Height += renderer.DrawingSize.Height
                If outputRect.Bottom > 0 AndAlso outputRect.Top - Display.DpiScaledPx(3) < Height Then
                    ' An empty clipRect, which is the default, means the frame is always drawn.
                    If clipRect.IsEmpty OrElse outputRect.IntersectsWith(clipRect) Then
                        Dim frameColor As ColorElement
                        ' An unselected picture is framed in the default background colour, which
                        ' erases any earlier frame.
                        If selected = False Then
                            frameColor = Colors.Default
                        ElseIf isPanelFocused = False Then
                            frameColor = Colors.Lowlight
                        Else
                            frameColor = Colors.Highlight
                        End If
                        Using framePen As New Pen(frameColor.BackColor, Display.DpiScaledPx(3))
                            ' The 3-pixel pen is placed 2 scaled pixels outside the artwork, so it
                            ' does not cover the picture.
                            g.DrawRectangle(framePen, outputRect.X - Display.DpiScaledPx(2), outputRect.Y - Display.DpiScaledPx(2), outputRect.Width + Display.DpiScaledPx(3), outputRect.Height + Display.DpiScaledPx(3))
                        End Using
                    End If
                End If
            End Sub

            Private Sub DrawAlbumText(ByVal g As Graphics, ByVal groupedFile As GroupedFile, ByVal pt As Point, ByVal underline As Boolean)

                ' Puts the text below the picture, with textGapY added only when pictures do not
                ' fit the panel. Nothing is drawn when text is overlaid on the picture.
                If Not Settings.Layout.OverlayTextOnPicture Then DrawAlbumText(g, groupedFile, New Point(pt.X, pt.Y + If(Settings.Layout.FitPicturesToPanel, pictureSizePx, pictureSizePx + textGapY)), underline, False)
            End Sub

            Private Sub DrawAlbumText(ByVal g As Graphics, ByVal groupedFile As GroupedFile, ByVal pt As Point, ByVal underline As Boolean, ByVal outlineOnly As Boolean)

                Media.Library.Stats.SynchroniseCounters()
                ' Album and file groupings draw the file's template. Other groupings draw the
                ' group ID with a prompt giving that group's album count.
                If pictureGroupBy = PictureFileGrouping.Album OrElse pictureGroupBy = PictureFileGrouping.File Then
                    renderer.DrawTemplate(g, pt, groupedFile.File, outlineOnly)
                Else
                    renderer.DrawTemplate(g, pt, groupedFile.GroupId, StringHelper.GetCountPrompt(ItemType.Album, GetAlbumCount(groupedFile.GroupId)), underline, outlineOnly)
                End If
            End Sub

            Private ReadOnly Property UnknownAlbumImage() As Bitmap
                Get
                    ' Created once at pictureSizePx and then reused. The first file decides
                    ' whether the video or the audio image is used, so headerFiles(0).File must be
                    ' set.
                    If unknownAlbum Is Nothing Then unknownAlbum = ImageGenerator.GetUnknownAlbum(pictureSizePx, Media.File.IsVideoFile(headerFiles(0).File.Url))
                    Return unknownAlbum
                End Get
            End Property

            Private ReadOnly Property UnknownArtistImage() As Bitmap
                Get
                    If unknownArtist Is Nothing Then unknownArtist = ImageGenerator.GetUnknownArtist(pictureSizePx, Colors.Default.BackColor)
                    Return unknownArtist
                End Get
            End Property

            Private Function GetAlbumCount(ByVal artist As String) As Integer

                Dim count As Integer
                ' A null or empty key, or a key not in albumCount, gives 0.
                If String.IsNullOrEmpty(artist) OrElse Not albumCount.TryGetValue(artist, count) Then Return 0
                Return count
            End Function

            Private Shared Function GetAlbumSortedFiles(ByVal tracks As List(Of Media.MediaFile)) As Media.MediaFile()

                ' Sorts a copy of the list. Year descending and year ascending are explicit
                ' settings; any other setting sorts by album name.
                Dim sortedTracks As Media.MediaFile() = tracks.ToArray()
                Select Case MusicBee.Settings.PanelConfiguration.ArtworkPanel.ArtistAlbumSort
                    Case ArtistAlbumSort.YearDesc
                        Array.Sort(Of Media.MediaFile)(sortedTracks, New Media.AlbumTrackComparer(sortedTracks, New Media.FieldSortOrder() {New Media.FieldSortOrder(Media.TagCode.Year, SortOrder.Descending)}))
                    Case ArtistAlbumSort.YearAsc
                        Array.Sort(Of Media.MediaFile)(sortedTracks, New Media.AlbumTrackComparer(sortedTracks, New Media.FieldSortOrder() {New Media.FieldSortOrder(Media.TagCode.Year, SortOrder.Ascending)}))
                    Case Else
                        Array.Sort(Of Media.MediaFile)(sortedTracks, New Media.AlbumTrackComparer(sortedTracks, New Media.FieldSortOrder() {New Media.FieldSortOrder(Media.TagCode.Album, SortOrder.Ascending)}))
                End Select
                Return sortedTracks
            End Function

            ''' <summary>
            ''' Builds a stacked preview in which each picture is offset from the one behind it.
            ''' Ownership of the bitmaps passes here: each one that is drawn or dropped is disposed.
            ''' </summary>
            Private Shared Function GetStackedImages(ByVal pictures As List(Of Bitmap), ByVal pictureSize As Integer, ByVal background As Color, ByVal frameColor As Color) As Bitmap

                ' The offset is 2 scaled pixels for small pictures (under 80 scaled pixels) and 3
                ' otherwise, plus 1.
                Dim offset As Integer = (If(pictureSize < Display.DpiScaledPx(80), Display.DpiScaledPx(2), Display.DpiScaledPx(3)) + 1)
                Dim lastPicture As Integer = pictures.Count - 1
                Dim smallestPicture As Integer
                ' Drops pictures from the back until the smallest one is larger than 6/7 of the
                ' full size, keeping at least one. For example, size 140, offset 4 and 6 pictures:
                ' 5 gives 120, which is not above 120, so it tries 4, which gives 124.
                Do
                    smallestPicture = pictureSize - lastPicture * offset
                    If smallestPicture > pictureSize * 6 \ 7 Then Exit Do
                    lastPicture -= 1
                    If lastPicture = 0 Then Exit Do
                Loop
                Dim i As Integer
                For i = lastPicture + 1 To pictures.Count - 1
                    If pictures(i) IsNot Nothing Then pictures(i).Dispose()
                Next
                Dim albumPicture As New Bitmap(pictureSize, pictureSize, Imaging.PixelFormat.Format32bppPArgb)
                Dim minBounds As Rectangle
                Using g As Graphics = Graphics.FromImage(albumPicture)
                    g.CompositingMode = Drawing2D.CompositingMode.SourceOver
                    g.CompositingQuality = Drawing2D.CompositingQuality.AssumeLinear
                    g.SmoothingMode = Drawing2D.SmoothingMode.None
                    g.PixelOffsetMode = Drawing2D.PixelOffsetMode.None
                    g.Clear(background)
                    ' Drawing starts with the rearmost picture at the top right. Each picture
                    ' after it moves left and down by one offset, so picture 0 ends at the bottom
                    ' left, in front.
                    minBounds = New Rectangle(lastPicture * offset, 0, smallestPicture, smallestPicture)
                    Using frame As New Pen(frameColor)
                        For i = lastPicture To 0 Step -1
                            ' Only the front picture gets high-quality scaling. The ones behind
                            ' are mostly covered, so they use the cheaper mode.
                            g.InterpolationMode = If(i = 0, Drawing2D.InterpolationMode.HighQualityBicubic, Drawing2D.InterpolationMode.NearestNeighbor)
                            Dim album As Bitmap = pictures(i)
                            If album Is Nothing Then
                                ImageGenerator.DrawUnknownAlbumImage(g, minBounds, False, 0, False)
                            Else
                                Using album
                                    g.DrawImage(album, minBounds)
                                End Using
                            End If
                            If i > 0 Then
                                ' Pictures further back are faded more. With lastPicture=4,
                                ' picture 4 gets an alpha of 255 * 4 \ 5 = 204 and picture 1 gets
                                ' 51.
                                Using fadeBrush As New SolidBrush(Color.FromArgb(255 * i \ (lastPicture + 1), background))
                                    g.FillRectangle(fadeBrush, minBounds)
                                End Using
                            End If
                            g.DrawRectangle(frame, minBounds.X, minBounds.Y, minBounds.Width - 1, minBounds.Height - 1)
                            minBounds.Location = New Point(minBounds.Left - offset, minBounds.Top + offset)
                        Next
                    End Using
                End Using
                Return albumPicture
            End Function

#End Region

#End Region

#Region "Navigation"

            Private Sub ExecutePanelMouseClick(ByVal pt As Point)

                Focus()
                Dim selectMode As SelectionType
                ' Only Shift alone or Control alone count. Any other combination of keys is
                ' treated as a single selection.
                Select Case ModifierKeys
                    Case Keys.Shift
                        selectMode = SelectionType.MultiSelectInclusive
                    Case Keys.Control
                        selectMode = SelectionType.MultiSelectToggle
                    Case Else
                        selectMode = SelectionType.One
                End Select
                SelectPicture(GetFileIndex(pt, AlbumSection.All), True, selectMode)
            End Sub

            ''' <summary>
            ''' Collects the indices to unselect and the indices to add, then applies both lists and
            ''' draws the frames that changed. An index past the end is clamped to the last picture.
            ''' </summary>
            Private Sub SelectPicture(ByVal index As Integer, ByVal allowExpand As Boolean, ByVal selectionMode As SelectionType, Optional ByVal preserveAlignment As Boolean = False)

                rightClickedFiles = Nothing
                rightClickedIndex = -1
                Dim previousSelection As New List(Of Integer)(SelectedIndices)
                Dim unselectedIndices As New List(Of Integer)
                Dim addedIndices As New List(Of Integer)
                If index >= headerFileCount Then index = headerFileCount - 1
                ' Clicking the picture that is already expanded unselects it, which closes the
                ' expanded panel.
                If expandedPanel.Active AndAlso index = SelectedItemIndex Then
                    unselectedIndices.Add(index)
                    lastActiveIndex = index
                Else
                    Select Case selectionMode
                        ' Range select from anchorIndex to index, undoing the range that ran to
                        ' the old lastActiveIndex. For example, with anchor=5, lastActive=2 and
                        ' index=7, the code unselects 2 to 4 and adds 6 to 7. The anchor itself
                        ' stays selected from the earlier click.
                        Case SelectionType.MultiSelectInclusive
                            If index >= anchorIndex Then
                                For i As Integer = lastActiveIndex To anchorIndex - 1
                                    unselectedIndices.Add(i)
                                Next
                                For i As Integer = anchorIndex + 1 To index
                                    addedIndices.Add(i)
                                Next
                                For i As Integer = index + 1 To lastActiveIndex
                                    unselectedIndices.Add(i)
                                Next
                            ElseIf index < anchorIndex AndAlso index <> -1 Then
                                For i As Integer = lastActiveIndex To anchorIndex + 1 Step -1
                                    unselectedIndices.Add(i)
                                Next
                                For i As Integer = anchorIndex - 1 To index Step -1
                                    addedIndices.Add(i)
                                Next
                                For i As Integer = index - 1 To lastActiveIndex Step -1
                                    unselectedIndices.Add(i)
                                Next
                            End If
                            If index <> -1 Then lastActiveIndex = index
                            Exit Select
                        Case SelectionType.MultiSelectToggle
                            If index <> -1 Then
                                If selectedIndexLookup.Contains(index) = False Then
                                    addedIndices.Add(index)
                                Else
                                    unselectedIndices.Add(index)
                                End If
                                lastActiveIndex = index
                            End If
                            Exit Select
                        ' A single select clears everything, and the clicked index becomes the new
                        ' anchor, even when it is -1.
                        Case Else
                            unselectedIndices.AddRange(Me.SelectedIndices)
                            Me.SelectedIndices.Clear()
                            selectedIndexLookup.Clear()
                            If index <> -1 Then
                                addedIndices.Add(index)
                                lastActiveIndex = index
                            End If
                            anchorIndex = index
                            Exit Select
                    End Select
                End If
                Dim panelHeightChanged As Boolean = False
                Dim clearIndex As Boolean = False
                Dim panelFocused As Boolean = Me.Focused
                Using g As Graphics = CreateGraphics()
                    g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
                    For Each index In unselectedIndices
                        ' Indices that are in both lists stay selected.
                        If addedIndices.Contains(index) Then Continue For
                        If selectedIndexLookup.Contains(index) Then
                            Me.SelectedIndices.Remove(index)
                            selectedIndexLookup.Remove(index)
                        End If
                        ' Frames are erased only when no panel is expanded, and only for pictures
                        ' that were selected before.
                        If expandedPanel.Active = False AndAlso previousSelection.Contains(index) Then DrawPictureSelectedFrame(g, index, False, panelFocused)
                    Next
                    For Each index In addedIndices
                        ' Entries with no file cannot be selected. HashSet.Add returns False for
                        ' an index already there, which keeps the list free of duplicates.
                        If headerFiles(index).File Is Nothing Then Continue For
                        If selectedIndexLookup.Add(index) Then Me.SelectedIndices.Add(index)
                    Next
                    ' When nothing is left selected but expansion is allowed, lastActiveIndex is
                    ' selected again. clearIndex then stops it from expanding or being scrolled
                    ' into view.
                    If Me.SelectedIndices.Count = 0 AndAlso expandedPanel.Allowed AndAlso lastActiveIndex <> -1 Then
                        If headerFiles(lastActiveIndex).File IsNot Nothing Then
                            Me.SelectedIndices.Add(lastActiveIndex)
                            selectedIndexLookup.Add(lastActiveIndex)
                        End If
                        clearIndex = True
                    End If
                    If Me.SelectedIndices.Count = 1 OrElse expandedPanel.Active = False Then
                        For Each index In Me.SelectedIndices
                            DrawPictureSelectedFrame(g, index, True, panelFocused)
                        Next
                    End If
                    ' The rating hit area exists only when one album was added under album
                    ' grouping; any other case clears it.
                    If addedIndices.Count <> 1 OrElse pictureGroupBy <> PictureFileGrouping.Album Then
                        snappedAlbumRating = -1
                        snappedAlbumRatingBounds = Rectangle.Empty
                    Else
                        SetAlbumRatingBounds(addedIndices(0))
                    End If
                    If showTracksLocation = AlbumTracksDisplayLocation.InPlace Then
                        expandedPanel.Allowed = True
                        ' The panel expands only for a single selection made with allowExpand, and
                        ' not in the clearIndex case.
                        expandedPanel.Active = Me.SelectedIndices.Count = 1 AndAlso allowExpand AndAlso Not clearIndex
                        If expandedPanel.Active = False Then
                            If expandedPanel.Area.Height > 0 Then panelHeightChanged = True
                            expandedPanel.Reset()
                            expandedPanel.Area = Rectangle.Empty
                        Else
                            If Not preserveAlignment Then expandedPanel.Reset()
                            paintAutoScrollPosition = VerticalScrollPosition
                            Dim tracksBounds As Rectangle = expandedPanel.LoadSelectedFiles(True, False, False)
                            ' When the track area keeps the same bounds, the panel is redrawn in
                            ' place instead of invalidating the whole grid.
                            panelHeightChanged = tracksBounds <> expandedPanel.Area
                            If panelHeightChanged Then
                                expandedPanel.Area = tracksBounds
                            Else
                                ' The expanded picture's frame is drawn in the unselected colour,
                                ' which removes the frame under the expanded panel.
                                DrawPictureSelectedFrame(g, SelectedItemIndex, False, True)
                                expandedPanel.DrawPanel(g, Nothing)
                            End If
                        End If
                        SetAutoScrollHeight()
                    Else
                        expandedPanel.Allowed = False
                        expandedPanel.Active = False
                    End If
                End Using
                If panelHeightChanged Then Invalidate()
                If Me.SelectedIndices.Count = 1 Then
                    ' With preserveAlignment, the scroll target and margin come from
                    ' GetPictureRealignmentSettings, not from the selected picture.
                    If Not preserveAlignment Then
                        If Not clearIndex Then EnsureVisible(Me.SelectedIndices(0), AnchorStyles.None, 0)
                    Else
                        Dim align As Integer
                        Dim direction As AnchorStyles
                        Dim alignMargin As Integer
                        GetPictureRealignmentSettings(align, direction, alignMargin)
                        EnsureVisible(align, direction, alignMargin)
                    End If
                End If
                SetAlbumPlayButtonState(False)
                If selectedIndexLookup.Contains(index) = False Then SetFileSummary()
                OnSelectedIndexChanged()
            End Sub

            Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)

                ' Focus changes the frame colour between Highlight and Lowlight, so frames or
                ' tracks are redrawn.
                If expandedPanel.Active Then
                    expandedPanel.RedrawTracks()
                Else
                    PaintSelectedFrames()
                End If
            End Sub

            Protected Overrides Sub OnLostFocus(ByVal e As EventArgs)

                ' The control is skipped while it is being disposed, so drawing is not tried on a
                ' control that is going away.
                If Me.Disposing Then Exit Sub
                If expandedPanel.Active Then
                    expandedPanel.RedrawTracks()
                Else
                    PaintSelectedFrames()
                End If
            End Sub

            Private Sub PaintSelectedFrames()

                If selectedIndexLookup.Count = 0 Then Exit Sub
                ' Errors while drawing, for example from CreateGraphics, are ignored.
                Try
                    Using g As Graphics = CreateGraphics()
                        For Each index In selectedIndexLookup
                            DrawPictureSelectedFrame(g, index, True, Me.Focused)
                        Next
                    End Using
                Catch ex As Exception
                End Try
            End Sub

            Public Sub CloseSelectedPicture()

                If headerFiles Is Nothing Then Exit Sub
                Dim index As Integer = SelectedItemIndex
                ' Selecting the current picture with allowExpand False closes any expanded panel.
                ' The index is then added back in case that call dropped it, and is scrolled into
                ' view only if its top is above the viewport.
                SelectPicture(SelectedItemIndex, False, SelectionType.One, False)
                If index <> -1 Then
                    If selectedIndexLookup.Add(index) Then Me.SelectedIndices.Add(index)
                    If GetPictureBoxLocation(index).Y < 0 Then EnsureVisible(index, AnchorStyles.None, 0)
                End If
            End Sub

            ''' <summary>
            ''' Recalculates the file summary when asked, then tells the parent panel that the
            ''' selection changed.
            ''' </summary>
            Private Sub OnSelectedIndexChanged(Optional ByVal recalculateFileSummary As Boolean = True)

                If recalculateFileSummary Then SetFileSummary()
                parent.OnSelectedIndexChanged()
            End Sub

#End Region

        End Class
    End Class
End Class
