' Builds and serves thumbnail pictures for a grid of grouped media files, and defines small helper
' types for the expanded album view. SetFiles swaps the file arrays under a lock, and GetPicture
' reads a snapshot of them to return a scaled bitmap for one header: an artist or group picture, a
' single cover, or a stack of up to five covers. BuildCache and RebuildCache start a
' lowest-priority background thread that walks headers or source files to fill the thumbnail
' caches. That thread pauses on SuspendLookup, which a one-shot timer armed by OnRetrieveCompleted
' releases; OnRetrieveCompleted also starts a second thread that regenerates pictures GetPicture
' queued as oversized. During a rebuild, the IsRebuildDone overloads record which items were
' handled so that each is redone once, and ExpandedPanelCell packs a cell kind and display flags
' into one field.
Imports MusicBee.Controls
Imports MusicBee.Media
Imports MusicBee.Settings

Partial Friend NotInheritable Class MusicBeeMain : Inherits Controls.Form : Implements MusicBeeParentWindow, IHeaderPanel, IMessageFilter

    Partial Private Class MediaArtworkPanel : Inherits Win32Control : Implements IMainMediaFilePanel, ISelectablePanel, IMediaFileGrid, IMessageFilter

        Partial Private Class PicturesDisplayPanel : Inherits MusicBee.Controls.Panel : Implements ISelectablePanel
            Partial Private Class PicturesCacheManager
                ''' <summary>
                ''' Assigns all three arrays together under filesLock, so GetPicture's snapshot
                ''' never pairs a new header array with an old source array.
                ''' </summary>
                Public Sub SetFiles(originalSourceFiles As MediaFile(), sourceFiles As MediaFile(), headerFiles As GroupedFile())
                    SyncLock filesLock
                        Me.originalSourceFiles = originalSourceFiles
                        Me.sourceFiles = sourceFiles
                        Me.headerFiles = headerFiles
                    End SyncLock
                End Sub
                ''' <summary>
                ''' Returns a bitmap for header index sized to pictureSizePx. It returns Nothing
                ''' when there is no header array, when index is past its end, when no picture is
                ''' found, or when any exception is raised. The bitmap fetched from a cache is
                ''' disposed once it has been scaled.
                ''' </summary>
                Public Function GetPicture(index As Integer, pictureSizePx As Integer, fitToWidth As Boolean) As Bitmap
                    Dim sourceBitmap As Bitmap = Nothing
                    Dim groupId, defaultImageKey As String
                    Dim circular As Boolean
                    Try
                        Dim sourceFiles As MediaFile(), headerFiles As GroupedFile()
                        ' Copies the references under the lock so the rest of the method works on
                        ' a consistent pair even if SetFiles runs at the same time.
                        SyncLock filesLock
                            sourceFiles = Me.sourceFiles
                            headerFiles = Me.headerFiles
                        End SyncLock
                        If headerFiles Is Nothing OrElse index >= headerFiles.Length Then Return Nothing
                        Dim file As MediaFile = headerFiles(index).File
                        ' For artist-type pictures the group id keys the artist thumbnail cache
                        ' and, through defaultImageKey, the oversized queue; for album covers both
                        ' stay Nothing.
                        If PictureType <> PictureCategory.AlbumCover Then
                            groupId = GetGroupId(headerFiles, index, PictureGrouping)
                        End If
                        If PictureType <> PictureCategory.AlbumCover Then
                            circular = GuiSettings.DrawCircularArtistPicture
                            defaultImageKey = groupId
                            sourceBitmap = ArtistManager.ThumbCache.GetPicture(groupId)
                            ' Falls back to the file's own small album thumbnail only when the
                            ' artist cache returned no bitmap although a picture is recorded for
                            ' the group and the file carries artwork.
                            If sourceBitmap Is Nothing AndAlso ArtistManager.ThumbCache.PictureExists(groupId) AndAlso file.Artwork.Count > 0 Then
                                'last.fm is primary source, override with user picture when file contains embedded picture
                                sourceBitmap = AlbumArtworkManager.ThumbCache.GetPicture(file, PictureSize.Small)
                            End If
                        Else
                            ' Track and File groupings show the cover of the header's own file;
                            ' every other grouping composes a stack from the distinct albums in
                            ' the header's range.
                            If PictureGrouping = PictureFileGrouping.Track OrElse PictureGrouping = PictureFileGrouping.File Then
                                sourceBitmap = AlbumArtworkManager.ThumbCache.GetPicture(file, PictureSize.Small)
                            Else
                                Dim groupAlbumFiles As New List(Of MediaFile)
                                ' The Long.MaxValue sentinel guarantees that the first file is
                                ' taken. Only runs of adjacent equal AlbumUniqueId values
                                ' collapse, so ids 7,7,9,7 give three entries.
                                Dim previousAlbumUniqueId As Long = Long.MaxValue
                                For i = headerFiles(index).SourceIndex To headerFiles(index).EndIndex
                                    Dim curFile As MediaFile = sourceFiles(i)
                                    Dim albumUniqueId As Long = curFile.AlbumUniqueId
                                    If albumUniqueId <> previousAlbumUniqueId Then
                                        groupAlbumFiles.Add(curFile)
                                        previousAlbumUniqueId = albumUniqueId
                                    End If
                                Next
                                ' Keeps at most five real thumbnails and counts the missing ones
                                ' before the limit is hit, then pads with Nothing up to five. For
                                ' example, 2 found and 4 missing gives the 2 bitmaps followed by 3
                                ' Nothing entries.
                                Dim bitmaps As New List(Of Bitmap)
                                Dim nullCount As Integer = 0
                                For Each groupAlbumFile In GetAlbumSortedFiles(groupAlbumFiles)
                                    Dim thumb As Bitmap = AlbumArtworkManager.ThumbCache.GetPicture(groupAlbumFile, PictureSize.Small)
                                    If thumb Is Nothing Then
                                        nullCount += 1
                                    Else
                                        bitmaps.Add(thumb)
                                    End If
                                    If bitmaps.Count = 5 Then Exit For
                                Next
                                For i = 1 To nullCount
                                    If bitmaps.Count = 5 Then Exit For
                                    bitmaps.Add(Nothing)
                                Next
                                ' The stacked composite is returned directly and skips the
                                ' exact-size, oversized and interpolation steps below.
                                Return GetStackedImages(bitmaps, pictureSizePx, parent.Colors.Default.BackColor, CurrentTheme.Colors.Controls.ArtworkFrame)
                            End If
                        End If
                        ' With no source bitmap, control falls through to the final Return
                        ' Nothing.
                        If sourceBitmap IsNot Nothing Then
                            Dim bitmapSize As Size = sourceBitmap.Size
                            ' An already exact bitmap is returned as is unless a circular crop is
                            ' needed. That means a width equal to the target with the height
                            ' fitting, or, when not fitting to width, a height equal to the target
                            ' with the width fitting. For example, a target of 100 returns a
                            ' 100x80 bitmap unchanged.
                            If (bitmapSize.Width = pictureSizePx AndAlso bitmapSize.Height <= pictureSizePx) OrElse (Not fitToWidth AndAlso bitmapSize.Height = pictureSizePx AndAlso bitmapSize.Width <= pictureSizePx) Then
                                If Not circular Then
                                    Return sourceBitmap
                                End If
                            End If
                            ' Queues the picture for regeneration when it matches the cached
                            ' artwork size on neither axis, that is, neither width equal with
                            ' height within it, nor height equal with width within it.
                            If bitmapSize.Width <> EnvironmentConfiguration.CachedArtworkImageSize OrElse bitmapSize.Height > EnvironmentConfiguration.CachedArtworkImageSize Then
                                If bitmapSize.Height <> EnvironmentConfiguration.CachedArtworkImageSize OrElse bitmapSize.Width > EnvironmentConfiguration.CachedArtworkImageSize Then
                                    ' AndAlso binds tighter than OrElse, so album covers are
                                    ' always queued, while artist pictures are queued only when
                                    ' the group has a saved user picture.
                                    If PictureType = PictureCategory.AlbumCover OrElse groupId IsNot Nothing AndAlso ArtistManager.ThumbCache.IsUserPictureSaved(groupId) Then
                                        SyncLock oversizedPictures
                                            ' OnRetrieveCompleted drains this list on its rescan
                                            ' thread, using the key to re-save artist pictures and
                                            ' the file to update album thumbnails.
                                            oversizedPictures.Add(New KeyValuePair(Of String, MediaFile)(defaultImageKey, file))
                                        End SyncLock
                                    End If
                                End If
                            End If
                            ' The longest side of the source decides the interpolation mode.
                            Dim imageSize As Integer = If(bitmapSize.Width >= bitmapSize.Height, bitmapSize.Width, bitmapSize.Height)
                            Dim scalingMode As Drawing2D.InterpolationMode
                            ' Targets strictly between 66% and 110% of the longest side use
                            ' cheaper bilinear scaling, and larger reductions or enlargements use
                            ' high-quality bicubic. For a 200 px source, 150 gives bilinear and
                            ' 100 gives bicubic.
                            If pictureSizePx > imageSize * 0.66 AndAlso pictureSizePx < imageSize * 1.1 Then
                                scalingMode = Drawing2D.InterpolationMode.Bilinear
                            Else
                                scalingMode = Drawing2D.InterpolationMode.HighQualityBicubic
                            End If
                            Using sourceBitmap
                                ' The width component is 0 for circular pictures. The height
                                ' component is 0 when fitting to width a non-circular picture
                                ' whose width exceeds 90% of its height, so a 100x100 source with
                                ' fitToWidth passes Size(pictureSizePx, 0).
                                Return ImagingHelper.GetBitmap(sourceBitmap, New Size(If(circular, 0, pictureSizePx), If(fitToWidth AndAlso Not circular AndAlso bitmapSize.Width > bitmapSize.Height * 0.9, 0, pictureSizePx)), scalingMode)
                            End Using
                        End If
                    Catch ex As Exception
                        ' Disposes whatever bitmap was obtained before the failure; the exception
                        ' is swallowed and the method returns Nothing.
                        sourceBitmap?.Dispose()
                    End Try
                    Return Nothing
                End Function
                ''' <summary>
                ''' Does nothing while a rebuild is pending, which leaves the rebuild thread as the
                ''' one filling the caches.
                ''' </summary>
                Public Sub BuildCache()
                    If Not rebuildExistingCache Then InitiateCacheBuild()
                End Sub
                ''' <summary>
                ''' Calls Abort, marks a rebuild and empties both completion records, so that every
                ''' file and artist becomes eligible to be redone once by the new builder thread.
                ''' </summary>
                Public Sub RebuildCache()
                    Abort()
                    rebuildExistingCache = True
                    SyncLock rebuildCompletedFiles
                        rebuildCompletedFiles.Clear()
                    End SyncLock
                    SyncLock rebuildCompletedArtists
                        rebuildCompletedArtists.Clear()
                    End SyncLock
                    InitiateCacheBuild()
                End Sub
                Private Sub InitiateCacheBuild()
                    ' Closes the gate so the builder threads block at SuspendLookup.WaitOne until
                    ' suspendLookupDelay_Tick sets it again.
                    SuspendLookup.Reset()
                    ' Artist or group pictures are cached per header; album covers, or any layout
                    ' that always shows albums, take the per-album path below.
                    If PictureType <> PictureCategory.AlbumCover AndAlso Not Settings.Layout.AlwaysShowAlbums Then
                        ArtistManager.ThumbCache.LoadUserPictureLinks()
                        cacheBuilderThread = New Threading.Thread(
                            Sub()
                                ' The thread works on the arrays and the rebuild flag as they were
                                ' when it started, so later SetFiles calls do not affect this
                                ' pass.
                                Dim headerFiles As GroupedFile() = Me.headerFiles
                                Dim rebuildExistingCache As Boolean = Me.rebuildExistingCache
                                Try
                                    RefreshCachedUserArtistPictures()
                                    ' A rebuild waits 1.5 seconds before it starts processing.
                                    If rebuildExistingCache Then Threading.Thread.Sleep(1500)
                                    For i = 0 To headerFiles.Length - 1
                                        ' Each header waits at the gate, so the walk pauses
                                        ' whenever InitiateCacheBuild resets SuspendLookup.
                                        SuspendLookup.WaitOne()
                                        ' Errors from a single header are swallowed so that one
                                        ' bad entry does not stop the loop.
                                        Try
                                            Dim file As MediaFile = headerFiles(i).File
                                            If file IsNot Nothing Then
                                                Dim groupId As String = GetGroupId(headerFiles, i, PictureGrouping)
                                                ' Empty group ids and the compilation value,
                                                ' compared without regard to case, are never cached.
                                                If groupId.Length > 0 AndAlso String.Compare(groupId, AlbumGroupingOptions.CompilationValue, StringComparison.OrdinalIgnoreCase) <> 0 Then
                                                    Dim needCache As Boolean = False
                                                    ' A rebuild redoes a group once if it has a saved
                                                    ' user picture or no picture yet; a normal build
                                                    ' only fills groups that have no picture.
                                                    If rebuildExistingCache Then
                                                        If Not IsRebuildDone(groupId) AndAlso (ArtistManager.ThumbCache.IsUserPictureSaved(groupId) OrElse Not ArtistManager.ThumbCache.PictureExists(groupId)) Then
                                                            needCache = True
                                                        End If
                                                    Else
                                                        If Not ArtistManager.ThumbCache.PictureExists(groupId) Then
                                                            needCache = True
                                                        End If
                                                    End If
                                                    If needCache Then
                                                        ' The parent is told to repaint header i only when
                                                        ' SavePicture reports a value.
                                                        If ArtistManager.ThumbCache.SavePicture(groupId, file).HasValue Then
                                                            parent.OnArtistPictureUpdated(i)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Catch ex As Exception
                                        End Try
                                    Next
                                    ' After a rebuild, clears the flag, passes the artist names
                                    ' handled in this pass to ResetCache, and then clears the
                                    ' album thumbnail cache.
                                    If rebuildExistingCache Then
                                        Me.rebuildExistingCache = False
                                        Dim rebuildCompletedArtistsCopy As List(Of String)
                                        SyncLock rebuildCompletedArtists
                                            rebuildCompletedArtistsCopy = New List(Of String)(rebuildCompletedArtists)
                                            rebuildCompletedArtists.Clear()
                                        End SyncLock
                                        ArtistManager.ThumbCache.ResetCache(rebuildCompletedArtistsCopy)
                                        AlbumArtworkManager.ThumbCache.ClearCache(True, False)
                                    End If
                                Catch ex As Exception
                                End Try
                            End Sub)
                    Else
                        cacheBuilderThread = New Threading.Thread(
                            Sub()
                                ' These sets exist only in the per-file mode and let each album,
                                ' or each album-less file by URL, be handled once.
                                Dim consideredAlbumIds As HashSet(Of Long) = Nothing
                                Dim consideredUrls As HashSet(Of Url) = Nothing
                                Dim file As MediaFile = Nothing
                                Dim sourceFiles As MediaFile() = Me.sourceFiles
                                Dim headerFiles As GroupedFile() = Me.headerFiles
                                Dim rebuildExistingCache As Boolean = Me.rebuildExistingCache
                                ' When albums are always shown under a grouping other than Track
                                ' or File, the thread walks each header's range and takes one file
                                ' per run of equal album ids; otherwise it walks every source
                                ' file.
                                Dim iteratePanelHeaders As Boolean = PictureGrouping <> PictureFileGrouping.Track AndAlso PictureGrouping <> PictureFileGrouping.File AndAlso Settings.Layout.AlwaysShowAlbums
                                If Not iteratePanelHeaders Then
                                    consideredAlbumIds = New HashSet(Of Long)
                                    consideredUrls = New HashSet(Of Url)(UrlComparer.OrdinalIgnoreCase)
                                End If
                                Dim getPicture As MethodInvoker =
                                    Sub()
                                    End Sub
                                If rebuildExistingCache Then Threading.Thread.Sleep(1500)
                                Try
                                    ' The upper bound follows the mode: the header count when
                                    ' walking headers, the source file count otherwise.
                                    For i = 0 To If(iteratePanelHeaders, headerFiles.Length - 1, sourceFiles.Length - 1)
                                        If Not iteratePanelHeaders Then
                                            file = sourceFiles(i)
                                            If file.AlbumHasValue Then
                                                ' HashSet.Add returns False for an album id already
                                                ' seen, which skips the file; files without an album
                                                ' are deduplicated by URL instead, ignoring case.
                                                If Not consideredAlbumIds.Add(file.AlbumUniqueId) Then Continue For
                                            Else
                                                If Not consideredUrls.Add(file.Url) Then Continue For
                                            End If
                                            getPicture()
                                        Else
                                            ' The Long.MaxValue sentinel makes the first file of
                                            ' each header count as a new album.
                                            Dim groupId As Long = Long.MaxValue
                                            For j = headerFiles(i).SourceIndex To headerFiles(i).EndIndex
                                                Dim curAlbumId As Long = sourceFiles(j).AlbumUniqueId
                                                If curAlbumId <> groupId Then
                                                    file = sourceFiles(j)
                                                    getPicture()
                                                    groupId = curAlbumId
                                                End If
                                            Next
                                        End If
                                    Next
                                    ' After a rebuild, clears the flag, clears the album
                                    ' thumbnails of the files recorded as done, and refreshes user
                                    ' artist pictures.
                                    If rebuildExistingCache Then
                                        Me.rebuildExistingCache = False
                                        Dim rebuildCompletedFilesCopy As List(Of MediaFile)
                                        SyncLock rebuildCompletedFiles
                                            rebuildCompletedFilesCopy = New List(Of MediaFile)(rebuildCompletedFiles.Values)
                                            rebuildCompletedFiles.Clear()
                                        End SyncLock
                                        AlbumArtworkManager.ThumbCache.ClearCache(rebuildCompletedFilesCopy)
                                        ArtistManager.ThumbCache.RefreshUserPictures(True)
                                    End If
                                Catch ex As Exception
                                End Try
                            End Sub)
                    End If
                    ' As a background thread it does not keep the process alive, and its lowest
                    ' priority keeps it behind UI work.
                    cacheBuilderThread.IsBackground = True
                    cacheBuilderThread.Priority = System.Threading.ThreadPriority.Lowest
                    cacheBuilderThread.Start()
                End Sub
                Public Sub OnRetrieveCompleted()
                    ' Arms the one-shot timer for 250 ms normally or 1000 ms during a rebuild,
                    ' after which the waiting threads are released.
                    suspendLookupDelay.Change(If(Not rebuildExistingCache, 250, 1000), Threading.Timeout.Infinite)
                    SyncLock oversizedPictures
                        ' Only one rescan thread runs at a time; a live thread picks up new
                        ' entries because it loops until the list is empty.
                        If oversizedPictures.Count = 0 Then Return
                        If rescanArtworkThread IsNot Nothing AndAlso rescanArtworkThread.IsAlive Then Return
                        rescanArtworkThread = New Threading.Thread(
                            Sub()
                                ' Drains the list in batches: it copies and clears under the lock,
                                ' processes outside it, and repeats, so entries added during a
                                ' batch are handled in the next pass.
                                Do
                                    Dim items As KeyValuePair(Of String, MediaFile)()
                                    SyncLock oversizedPictures
                                        If oversizedPictures.Count = 0 Then Exit Do
                                        items = oversizedPictures.ToArray
                                        oversizedPictures.Clear()
                                    End SyncLock
                                    For i = 0 To items.Length - 1
                                        Try
                                            SuspendLookup.WaitOne()
                                            Dim file As MediaFile = items(i).Value
                                            ' During a rebuild, files already recorded are skipped
                                            ' and new ones are recorded. Grouped layouts re-save
                                            ' the artist picture under the queued key, while Track
                                            ' and File layouts update the small album thumbnail.
                                            If rebuildExistingCache AndAlso IsRebuildDone(file) Then
                                            ElseIf PictureGrouping <> PictureFileGrouping.Track AndAlso PictureGrouping <> PictureFileGrouping.File Then
                                                ArtistManager.ThumbCache.SavePicture(items(i).Key, file)
                                            Else
                                                AlbumArtworkManager.ThumbCache.UpdatePicture(file, PictureSize.Small, False)
                                            End If
                                        Catch ex As Exception
                                        End Try
                                    Next
                                Loop
                            End Sub)
                        rescanArtworkThread.IsBackground = True
                        rescanArtworkThread.Priority = System.Threading.ThreadPriority.Lowest
                        rescanArtworkThread.Start()
                    End SyncLock
                End Sub
                ''' <summary>
                ''' The timer callback reopens the gate for both the cache builder and the rescan
                ''' thread.
                ''' </summary>
                Private Sub suspendLookupDelay_Tick(state As Object)
                    SuspendLookup.Set()
                End Sub

                ''' <summary>
                ''' Runs the user-picture refresh at most once per instance; the flag is tested and
                ''' set under a lock, so concurrent callers cannot both run it.
                ''' </summary>
                Public Sub RefreshCachedUserArtistPictures()
                    SyncLock artistThumbRefreshLock
                        If artistThumbCacheRefreshed Then Return
                        artistThumbCacheRefreshed = True
                        ArtistManager.ThumbCache.RefreshUserPictures(False)
                    End SyncLock
                End Sub
                ''' <summary>
                ''' Tests and records in one step under the lock, keyed by Url. The first call for a
                ''' file returns False and records it; later calls return True.
                ''' </summary>
                Private Function IsRebuildDone(file As MediaFile) As Boolean
                    SyncLock rebuildCompletedFiles
                        If rebuildCompletedFiles.ContainsKey(file.Url) Then Return True
                        rebuildCompletedFiles.Add(file.Url, file)
                    End SyncLock
                    Return False
                End Function
                ''' <summary>
                ''' The same test-and-record as the file overload, keyed by the group name.
                ''' </summary>
                Private Function IsRebuildDone(artistName As String) As Boolean
                    SyncLock rebuildCompletedArtists
                        If rebuildCompletedArtists.Contains(artistName) Then Return True
                        rebuildCompletedArtists.Add(artistName)
                    End SyncLock
                    Return False
                End Function
            End Class
            Partial Private Class CachedPicture
                ''' <summary>
                ''' A new cached picture starts as not ready.
                ''' </summary>
                Public Sub New(picture As Win32.SynchronisedGdiBitmap)
                    Ready = False
                    Me.Image = picture
                End Sub
                Public Sub DrawImage(g As Graphics, pt As Point)
                    Image.Render(g, pt)
                End Sub
                ''' <summary>
                ''' Saves the graphics state before clipping and restores it afterwards, so the clip
                ''' does not leak into later drawing on g.
                ''' </summary>
                Public Sub DrawImage(g As Graphics, pt As Point, clipRect As Rectangle)
                    Dim state As Drawing2D.GraphicsState = g.Save()
                    g.SetClip(clipRect)
                    Image.Render(g, pt)
                    g.Restore(state)
                End Sub
            End Class
            Partial Private Structure ExpandedPanelCell
                ''' <summary>
                ''' A header cell stores its kind directly in data; CellType keeps only the &amp;HF0
                ''' bits, so a kind value is expected to live in that high nibble.
                ''' </summary>
                Public Sub New(headerText As String, cellKind As ExpandedCellType)
                    Me.Header = headerText
                    data = cellKind
                End Sub
                Public Sub New(mediaFile As MediaFile)
                    Me.File = mediaFile
                    data = ExpandedCellType.Track
                End Sub
                ''' <summary>
                ''' Sets ShowArtist when the track artist differs from the album artist, ignoring
                ''' case. Bit 1 is set when at least one configured extra field is non-empty.
                ''' </summary>
                Public Sub New(mediaFile As MediaFile, albumArtist As String)
                    Me.File = mediaFile
                    data = ExpandedCellType.Track
                    ShowArtist = String.Compare(mediaFile(TagCode.Artist), albumArtist, StringComparison.OrdinalIgnoreCase) <> 0
                    For i = 0 To PanelConfiguration.ArtworkPanel.ExpandedPanel.ExtraFields.Length - 1
                        If mediaFile(PanelConfiguration.ArtworkPanel.ExpandedPanel.ExtraFields(i)).Length > 0 Then
                            data = data Or 1
                            Exit For
                        End If
                    Next
                End Sub
                ''' <summary>
                ''' data packs the state: bits &amp;HF0 hold the cell type, 1 marks extra fields, 2
                ''' shows the artist, 4 marks the extra row as displayed and 8 marks clipping.
                ''' </summary>
                Public ReadOnly Property CellType As ExpandedCellType
                    Get
                        Return CType(data And &HF0, ExpandedCellType)
                    End Get
                End Property
                Public ReadOnly Property ShowExtraFields As Boolean
                    Get
                        Return (data And 1) = 1
                    End Get
                End Property
                Public Property ShowArtist As Boolean
                    Get
                        Return (data And 2) = 2
                    End Get
                    Set
                        If Value Then
                            data = data Or 2
                        Else
                            data = data And Not 2
                        End If
                    End Set
                End Property
                ''' <summary>
                ''' True when either the extra-fields bit or the artist bit is set.
                ''' </summary>
                Public ReadOnly Property ShowArtistOrExtraFields As Boolean
                    Get
                        Return (data And 3) <> 0
                    End Get
                End Property
                Public Property ExtraRowDisplayed As Boolean
                    Get
                        Return (data And 4) = 4
                    End Get
                    Set
                        If Value Then
                            data = data Or 4
                        Else
                            data = data And Not 4
                        End If
                    End Set
                End Property
                Public Property Clipped As Boolean
                    Get
                        Return (data And 8) = 8
                    End Get
                    Set
                        If Value Then
                            data = data Or 8
                        Else
                            data = data And Not 8
                        End If
                    End Set
                End Property
            End Structure
            Partial Private Class ExpandedAlbumPanel
                ''' <summary>
                ''' The drawing buffers and the cloned love and ban images are created once and
                ''' shared by every instance.
                ''' </summary>
                Shared Sub New()
                    flipImage = Nothing
                    speakerDrawingBuffer = New Bitmap(Display.IconSize, Display.IconSize, Drawing.Imaging.PixelFormat.Format32bppPArgb)
                    closeButtonDrawingBuffer = New Bitmap(21, 21, Drawing.Imaging.PixelFormat.Format32bppPArgb)
                    loveImage = ImagingHelper.Clone(ImageGallery.LastFmLove)
                    banImage = ImagingHelper.Clone(ImageGallery.LastFmBan)
                End Sub
                ''' <summary>
                ''' Sizes are scaled to DPI, and -1 marks no anchor, hovered track or playing track.
                ''' The click timer uses the system double-click time, and the hover timer fires
                ''' after 600 ms.
                ''' </summary>
                Public Sub New(parent As PicturesDisplayPanel)
                    albumPanel = New Win32.GdiBuffer()
                    anchorIndex = -1
                    mouseOverTrackIndex = -1
                    fileArtworkThumbSize = Display.DpiScaledPx(46)
                    fileArtworkThumbSpan = Display.DpiScaledPx(54)
                    mouseClickTimer = New System.Windows.Forms.Timer()
                    mouseHoverTimer = New System.Windows.Forms.Timer()
                    hoverToolTip = New System.Windows.Forms.ToolTip()
                    artistPanel = New Win32.GdiBuffer()
                    artistPanelCachedPictures = New List(Of Win32.GdiBitmap)
                    artistPanelScrollButtonHighlightIndex = -1
                    topGap = Display.DpiScaledPx(13) + 1
                    trackListBottomPadding = Display.DpiScaledPx(15)
                    bottomMargin = Display.DpiScaledPx(5)
                    Me.parent = parent
                    SelectedIndices = New List(Of Integer)
                    mouseClickTimer.Interval = SystemInformation.DoubleClickTime
                    AddHandler mouseClickTimer.Tick, AddressOf mouseClickTimer_Tick
                    mouseHoverTimer.Interval = 600
                    AddHandler mouseHoverTimer.Tick, AddressOf mouseHoverTimer_Tick
                    currentPlayingIndex = -1
                End Sub
                ''' <summary>
                ''' Disposes optional timers and controls only if they were created, then resets the
                ''' artist album panel before releasing the GDI buffers and pointers.
                ''' </summary>
                Public Sub Dispose()
                    If mouseClickTimer IsNot Nothing Then mouseClickTimer.Dispose()
                    If mouseHoverTimer IsNot Nothing Then mouseHoverTimer.Dispose()
                    If hoverToolTip IsNot Nothing Then hoverToolTip.Dispose()
                    If artistPanelMouseRepeatTimer IsNot Nothing Then artistPanelMouseRepeatTimer.Dispose()
                    If artistPanelCloseDelay IsNot Nothing Then artistPanelCloseDelay.Dispose()
                    If userInputControl IsNot Nothing Then userInputControl.Dispose()
                    ResetArtistAlbumPanel()
                    artistPanel.Dispose()
                    artistPointer.Dispose()
                    albumPanel.Dispose()
                    artistAlbumPointer.Dispose()
                    If backgroundBuffer IsNot Nothing Then backgroundBuffer.Dispose()
                    If backgroundBlurBuffer IsNot Nothing Then backgroundBlurBuffer.Dispose()
                    albumPointer.Dispose()
                End Sub
                ''' <summary>
                ''' Returns the artist panel height plus the minimal track height plus a 17 px
                ''' DPI-scaled gap when the artist panel shows an album and that sum is smaller than
                ''' Area. For example, 200 + 100 + 17 = 317 against an area of 500 gives 317;
                ''' otherwise it returns the full area height.
                ''' </summary>
                Public ReadOnly Property MinimumDisplayHeight As Integer
                    Get
                        If ArtistPanelShown AndAlso artistPanelShowAlbum AndAlso artistPanelHeight + minimalAlbumTracksHeight + Display.DpiScaledPx(17) < Area.Height Then
                            Return artistPanelHeight + minimalAlbumTracksHeight + Display.DpiScaledPx(17)
                        Else
                            Return Area.Height
                        End If
                    End Get
                End Property

            End Class
        End Class
    End Class
End Class
