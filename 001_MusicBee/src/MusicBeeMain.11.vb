' Lays out the expanded panel that opens under the selected picture in the artwork grid, and
' clears that layout again. LoadSelectedFiles reads the parent grid's selection and loads its
' tracks through SetTracks. When grouping is not by album and the artist has several albums, it
' builds a strip of album pictures. It then sizes the album part: the cover, the fonts, a
' multi-column track list and a blurred or solid background. Pointer bitmaps are drawn, and the
' method returns the rectangle the panel takes below the selected row. Reset,
' ResetArtistAlbumPanel and ResetFileArtwork undo that state; the artwork loader thread that
' LoadSelectedFiles may start is stopped before its thumbnails are freed.
Option Strict On
Option Explicit On
Partial Friend NotInheritable Class MusicBeeMain
    Inherits Controls.Form
    Implements MusicBeeParentWindow, MusicBeeMain.IHeaderPanel, IMessageFilter
    Partial Private Class MediaArtworkPanel
        Inherits Win32Control
        Implements MusicBeeMain.IMainMediaFilePanel, IMediaFileGrid, ISelectablePanel, IMessageFilter
        #Region "Picture Display Control"
        Partial Private Class PicturesDisplayPanel
            Inherits Controls.Panel
            Implements ISelectablePanel
            #Region "Expanded Album Panel"
            Partial Private Class ExpandedAlbumPanel
                ''' <summary>
                ''' Builds a new list on each call, in the order of SelectedIndices. Selected cells
                ''' whose File is Nothing are skipped, so the list can be shorter than
                ''' SelectedIndices.
                ''' </summary>
                Public ReadOnly Property SelectedFiles As List(Of Media.MediaFile)
                    Get
                        Dim result As New List(Of Media.MediaFile)()
                        For Each i As Integer In Me.SelectedIndices
                            If Me.Cells(i).File IsNot Nothing Then result.Add(Me.Cells(i).File)
                        Next
                        Return result
                    End Get
                End Property
                ''' <summary>
                ''' When ShowAllArtwork is off this is always 0, whatever fileArtworkSelectedIndex
                ''' holds, so callers then see the first picture.
                ''' </summary>
                Public ReadOnly Property SelectedPictureIndex As Integer
                    Get
                        If Not MusicBee.Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.ShowAllArtwork Then Return 0
                        Return Me.fileArtworkSelectedIndex
                    End Get
                End Property
                ''' <summary>
                ''' Clears the strip and album state, then the hover, anchor and selection state; -1
                ''' marks "no track" for the hover and anchor indexes.
                ''' </summary>
                Public Sub Reset()
                    Me.ResetArtistAlbumPanel()
                    Me.mouseOverTrackIndex = -1
                    Me.anchorIndex = -1
                    Me.SelectedIndices.Clear()
                End Sub
                ''' <summary>
                ''' Stops and clears the per-file artwork first, then the strip. An
                ''' artistPanelHeight of 0 means no strip height is reserved, and -1 means no strip
                ''' album is selected or clicked.
                ''' </summary>
                Private Sub ResetArtistAlbumPanel()
                    Me.ResetFileArtwork()
                    Me.artistPanelHeight = 0
                    Me.ArtistPanelSelectedIndex = -1
                    Me.ArtistPanelClickedAlbumIndex = -1
                    Me.artistPanelShowAlbum = False
                    ' Each cached strip picture is disposed before the list is cleared, because
                    ' Clear only drops the references.
                    For i As Integer = 0 To Me.artistPanelCachedPictures.Count - 1
                        Me.artistPanelCachedPictures(i).Dispose()
                    Next
                    Me.artistPanelCachedPictures.Clear()
                    Me.artistPanelScrollOffset = 0
                    Me.artistPanelScrollButtonHighlightIndex = -1
                End Sub
                ''' <summary>
                ''' Puts the artwork browser back on the first picture (index 0) with no thumbnails.
                ''' The empty arrow rectangles contain no point.
                ''' </summary>
                Public Sub ResetFileArtwork()
                    ' The loader is aborted, and waited for, before the thumbnails are disposed, so
                    ' it is not still running while they are freed.
                    If Me.fileArtworkLoader IsNot Nothing AndAlso Me.fileArtworkLoader.IsAlive Then
                        Me.fileArtworkLoader.Abort()
                        Me.fileArtworkLoader.Join()
                    End If
                    ' fileArtworkThumbs is Nothing when no loader has filled it, or when this
                    ' method already ran.
                    If Not Me.fileArtworkThumbs Is Nothing Then
                        For Each image As Win32.GdiBitmap In Me.fileArtworkThumbs
                            image.Dispose()
                        Next
                        ' Setting it to Nothing means a second call does not dispose the same
                        ' bitmaps again.
                        Me.fileArtworkThumbs = Nothing
                    End If
                    Me.fileArtworkThumbBounds = Nothing
                    Me.fileArtworkStartIndex = 0
                    Me.fileArtworkDisplayCount = 0
                    Me.fileArtworkSelectedIndex = 0
                    Me.fileArtworkArrowLeft = Rectangle.Empty
                    Me.fileArtworkArrowRight = Rectangle.Empty
                End Sub
                ''' <summary>
                ''' resetImages also recomputes colours and pointer bitmaps and stamps the open
                ''' time. ignoreArtistPanel skips redrawing the strip image. preserveAlbumPanel
                ''' keeps the strip state when the strip collapses to one album. The result starts
                ''' at x 0 just under the selected grid row and is availableWidth wide; its height
                ''' depends on which parts were laid out.
                ''' </summary>
                Public Function LoadSelectedFiles(ByVal resetImages As Boolean, Optional ByVal ignoreArtistPanel As Boolean = False, Optional ByVal preserveAlbumPanel As Boolean = False) As Rectangle
                    Dim dpiScale As Single
                    dpiScale = Display.DpiScale
                    Dim availableWidth As Integer
                    ' The panel width leaves out the vertical scroll bar so nothing is laid out
                    ' under it.
                    availableWidth = parent.Width - MusicBee.Settings.GuiSettings.VerticalScrollBarWidth
                    MyClass.windowWidth = availableWidth
                    ' lastFocusedTicks is stamped only on the change from unfocused to focused,
                    ' not on every call while focused.
                    If parent.Focused AndAlso Not MyClass.isFocused Then
                        MyClass.lastFocusedTicks = DateTime.UtcNow.Ticks
                    End If
                    MyClass.isFocused = parent.Focused
                    Dim index As Integer = parent.SelectedItemIndex
                    ' albumFile starts as the header file of the selected grid item. It is
                    ' replaced by the strip's selected album when an album is shown under the
                    ' strip.
                    MyClass.albumFile = parent.headerFiles(index).File
                    MyClass.albumArtist = MyClass.albumFile(Media.TagCode.AlbumArtist)
                    ' Any grouping other than by album asks for the artist strip; it may still be
                    ' dropped below when only one album exists.
                    MyClass.ArtistPanelShown = parent.Settings.PictureGroupBy <> PictureFileGrouping.Album
                    Dim layOutAlbumPanel As Boolean
                    ' layOutAlbumPanel starts true only when no artist strip
                    ' is used.
                    layOutAlbumPanel = Not MyClass.ArtistPanelShown
                    Media.Library.Stats.SynchroniseCounters()
                    ' Album artwork is also treated as disabled whenever the grid uses a fixed
                    ' picture gap.
                    MyClass.disableAlbumArtwork = MusicBee.Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.DisableArtwork OrElse parent.Settings.Layout.FixedPictureGap <> 0
                    ' Tracks are first set from the whole grid selection. Later steps may set them
                    ' again, for a single album or with layout turned on.
                    Me.SetTracks(parent.SelectedPanelFiles, layOutAlbumPanel)
                    ' These hit and drawing rectangles are cleared so a previous layout does not
                    ' leave stale areas. Only the parts laid out again get new values. The artwork
                    ' loader at the end starts only once albumPictureBounds is no longer empty.
                    MyClass.artistPanelScrollLeftRect = Rectangle.Empty
                    MyClass.artistPanelScrollRightRect = Rectangle.Empty
                    MyClass.albumPanelArea = Rectangle.Empty
                    MyClass.albumArtistRect = Rectangle.Empty
                    MyClass.albumNameRect = Rectangle.Empty
                    MyClass.artistNameRect = Rectangle.Empty
                    MyClass.albumPictureBounds = Rectangle.Empty
                    MyClass.arrowPointerMirrored = False
                    ' The same drawing callback draws every pointer bitmap. arrowPointer's colours
                    ' and mirrored flag are set just before each SetImage call that uses it.
                    Dim imageHandler As New Win32.BitmapGraphicHandler(AddressOf Me.DrawAlbumsPanel)
                    Dim trackListBottom As Integer
                    Dim selectedAlbumFiles As List(Of Media.MediaFile) = Nothing
                    If MyClass.ArtistPanelShown Then
                        ' Fills artistPanelHeaderFiles with the albums and selectedAlbumFiles with
                        ' the chosen album's tracks. If the stored index is past the new album
                        ' count, for example after moving to an artist with fewer albums, it is
                        ' clamped to the last album and the query is repeated.
                        Me.GetAlbumSelectedFiles(MyClass.ArtistPanelSelectedIndex, Me.Files, MyClass.artistPanelHeaderFiles, selectedAlbumFiles)
                        If MyClass.ArtistPanelSelectedIndex >= MyClass.artistPanelHeaderFiles.Count Then
                            MyClass.ArtistPanelSelectedIndex = MyClass.artistPanelHeaderFiles.Count - 1
                            Me.GetAlbumSelectedFiles(MyClass.ArtistPanelSelectedIndex, Me.Files, MyClass.artistPanelHeaderFiles, selectedAlbumFiles)
                        End If
                        ' With exactly one album the strip collapses: ArtistPanelShown becomes
                        ' False and the album panel is laid out directly from the whole selection.
                        layOutAlbumPanel = MyClass.artistPanelHeaderFiles.Count = 1
                        If layOutAlbumPanel Then
                            MyClass.ArtistPanelShown = False
                            layOutAlbumPanel = True
                            If Not preserveAlbumPanel Then Me.ResetArtistAlbumPanel()
                            Me.SetTracks(parent.SelectedPanelFiles, True)
                        Else
                            ' The strip fonts step down from default to small to tiny until they
                            ' are no taller than the grid's first line font. For example, a
                            ' default height of 17 against a line font of 15 selects the small
                            ' font; if that is 14 the search stops. One pixel of spacing is then
                            ' added.
                            Dim stripFont, stripSmallFont As Font
                            stripFont = Fonts.Default
                            stripSmallFont = Fonts.Small
                            Dim stripFontHeight As Integer
                            stripFontHeight = Display.DefaultFontHeight
                            If stripFontHeight > Display.GetFontHeight(parent.lineFont(0)) Then
                                stripSmallFont = Fonts.Tiny
                                stripFont = Fonts.Small
                                stripFontHeight = Display.SmallFontHeight
                                If stripFontHeight > Display.GetFontHeight(parent.lineFont(0)) Then
                                    stripSmallFont = Fonts.Tiny
                                    stripFont = Fonts.Tiny
                                    stripFontHeight = Display.GetFontHeight(stripFont)
                                End If
                            End If
                            stripFontHeight = stripFontHeight + 1
                            ' The strip's album titles and years are drawn with these (ExpandedCreate).
                            MyClass.artistPanelTrackFont = stripFont
                            MyClass.artistPanelTrackFontHeight = stripFontHeight
                            MyClass.artistPanelAlbumYearFont = stripSmallFont
                            Dim previousPictureSize As Integer
                            previousPictureSize = MyClass.artistPanelPictureSize
                            ' Strip pictures follow the grid picture size but are capped at 150
                            ' scaled pixels, for example 225 at 150% scale.
                            MyClass.artistPanelPictureSize = parent.pictureSizePx
                            If MyClass.artistPanelPictureSize > CInt(150.0F * dpiScale) Then MyClass.artistPanelPictureSize = CInt(150.0F * dpiScale)
                            ' The cached strip pictures were made at the old size, so they are
                            ' dropped and the strip scrolls back to its start whenever the size
                            ' changes.
                            If MyClass.artistPanelPictureSize <> previousPictureSize Then
                                For i As Integer = 0 To MyClass.artistPanelCachedPictures.Count - 1
                                    MyClass.artistPanelCachedPictures(i).Dispose()
                                Next
                                MyClass.artistPanelCachedPictures.Clear()
                                MyClass.artistPanelScrollOffset = 0
                                MyClass.artistPanelScrollButtonHighlightIndex = -1
                            End If
                            MyClass.artistPanelColumnSpacing = Display.DpiScaledPx(10)
                            MyClass.artistPanelLeftMargin = Display.DpiScaledPx(15)
                            Dim titleFontHeight As Integer
                            titleFontHeight = Display.GetFontHeight(Fonts.Big5Bold)
                            MyClass.artistNameSize = titleFontHeight
                            ' The pictures start below a title line in Big5Bold: topGap, then 7,
                            ' the title height and 5 scaled pixels.
                            MyClass.artistPanelTopMargin = MyClass.topGap + Display.DpiScaledPx(7) + titleFontHeight + Display.DpiScaledPx(5)
                            ' The close button is 20 by 20 scaled pixels, 28 from the right edge,
                            ' centred on the title line. For example, a title 30 high at 100%
                            ' gives y = topGap + 6 + 5.
                            MyClass.closeRect = New Rectangle(availableWidth - Display.DpiScaledPx(28), MyClass.topGap + Display.DpiScaledPx(6) + (titleFontHeight - Display.DpiScaledPx(20)) \ 2, Display.DpiScaledPx(20), Display.DpiScaledPx(20))
                            ' Strip height = top margin + picture + 4 + album title line + year
                            ' line + 8 + bottomMargin.
                            MyClass.lineHeight = MyClass.artistPanelTopMargin + MyClass.artistPanelPictureSize + Display.DpiScaledPx(4) + stripFontHeight + Display.GetFontHeight(stripSmallFont) + Display.DpiScaledPx(8) + MyClass.bottomMargin
                            ' The picture size minus 1 in the numerator rounds up, so a partly
                            ' visible picture still counts. For example, with availableWidth 1000, margin 15,
                            ' spacing 10 and size 150, the result is 1144 / 160 = 7.15.
                            MyClass.artistPanelMaxPictures = (availableWidth - MyClass.artistPanelLeftMargin + MyClass.artistPanelColumnSpacing + MyClass.artistPanelPictureSize - 1) / (MyClass.artistPanelPictureSize + MyClass.artistPanelColumnSpacing)
                            ' Scroll buttons appear when the album count reaches the whole number
                            ' of pictures that fit. With the 7.15 example this is 7, so 7 or more
                            ' albums get buttons. They sit 63 and 39 scaled pixels left of the
                            ' close button; otherwise they stay empty from the clearing above.
                            If MyClass.artistPanelHeaderFiles.Count >= Math.Truncate(MyClass.artistPanelMaxPictures) Then
                                MyClass.artistPanelScrollLeftRect = New Rectangle(MyClass.closeRect.X - Display.DpiScaledPx(63), MyClass.closeRect.Y, Display.DpiScaledPx(20), Display.DpiScaledPx(19))
                                MyClass.artistPanelScrollRightRect = New Rectangle(MyClass.closeRect.X - Display.DpiScaledPx(39), MyClass.closeRect.Y, Display.DpiScaledPx(20), Display.DpiScaledPx(19))
                            End If
                            ' SetColors(Nothing) first resets the colours. The strip takes the
                            ' theme's expanded-panel colours only when AutoColor is on and the
                            ' theme gives a back colour; otherwise it uses the current bg and fg.
                            If resetImages Then
                                Me.SetColors(Nothing)
                                If Not MusicBee.Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.AutoColor OrElse MusicBee.Settings.CurrentTheme.Colors.ExpandedPanel.Default.BackColor.IsEmpty Then
                                    MyClass.artistPanelBg = bg
                                    MyClass.artistPanelFg = fg
                                Else
                                    MyClass.artistPanelBg = MusicBee.Settings.CurrentTheme.Colors.ExpandedPanel.Default.BackColor
                                    MyClass.artistPanelFg = MusicBee.Settings.CurrentTheme.Colors.ExpandedPanel.Default.ForeColor
                                End If
                                ' A zero handle means the strip pointer bitmap has not been
                                ' created yet. Its size is 2 × 13 − 1 by 13 scaled pixels, 25 by
                                ' 13 at 100%.
                                If MyClass.artistPointer.Handle = IntPtr.Zero Then
                                    MyClass.artistPointer = New Win32.GdiBitmap(New Size(Display.DpiScaledPx(13) * 2 - 1, Display.DpiScaledPx(13)))
                                End If
                                MyClass.arrowPointer.ForeColor = MyClass.artistPanelBg
                                MyClass.arrowPointer.BackColor = parent.Colors.Default.BackColor
                                MyClass.arrowPointerMirrored = False
                                MyClass.artistPointer.SetImage(imageHandler)
                            End If
                            ' artistPanelHeight records the strip height so the album part can be
                            ' placed directly below it.
                            MyClass.artistPanel.SetDisplayArea(New Size(availableWidth, MyClass.lineHeight))
                            MyClass.artistPanelHeight = MyClass.lineHeight
                            If Not ignoreArtistPanel Then
                                MyClass.artistPanel.SetImage(New Win32.BitmapGraphicHandler(AddressOf Me.ExpandedCreate))
                            End If
                            ' Below the strip, an album part is laid out only after a strip album
                            ' has been chosen. The subtraction reduces to topGap + 2 scaled
                            ' pixels, because bottomMargin + (topGap − bottomMargin) = topGap. The
                            ' album then switches to the strip's selected one, and its tracks are
                            ' loaded when it has any.
                            layOutAlbumPanel = MyClass.artistPanelShowAlbum
                            If layOutAlbumPanel Then
                                MyClass.artistPanelHeight -= (MyClass.bottomMargin + (MyClass.topGap - MyClass.bottomMargin) + Display.DpiScaledPx(2))
                                MyClass.albumFile = MyClass.artistPanelHeaderFiles(MyClass.ArtistPanelSelectedIndex)
                                If selectedAlbumFiles.Count > 0 Then Me.SetTracks(selectedAlbumFiles, True)
                            End If
                        End If
                    End If
                    ' The album part is laid out here, either alone or below the strip.
                    If layOutAlbumPanel Then
                        Dim coverBitmap As Bitmap
                        ' The playing track and conditional highlights are refreshed before the
                        ' track rows are measured.
                        SetPlayingTrackIndex(Media.Player.CurrentMedia)
                        RefreshConditionalHighlightParameters()
                        ' No cover is used when artwork is disabled, AutoColor is off and the
                        ' strip is shown. Picture index 0 comes from the large thumbnail cache.
                        ' Any other index reads that embedded picture, and an index past the
                        ' picture list gives Nothing.
                        If MyClass.disableAlbumArtwork AndAlso Not MusicBee.Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.AutoColor AndAlso MyClass.ArtistPanelShown Then
                            coverBitmap = Nothing
                        ElseIf Me.fileArtworkSelectedIndex = 0 Then
                            coverBitmap = Media.AlbumArtworkManager.ThumbCache.GetPicture(Me.albumFile, PictureSize.Large)
                        Else
                            Dim pictures As List(Of Media.Picture)
                            pictures = Me.albumFile.GetPictures()
                            coverBitmap = If(Me.fileArtworkSelectedIndex >= pictures.Count, Nothing, ImagingHelper.GetBitmap(pictures(Me.fileArtworkSelectedIndex).Data))
                        End If
                        ' The artwork bitmap is disposed at End Using. Work that needs its pixels,
                        ' such as the background buffer, is done inside this block.
                        Using artwork As Bitmap = coverBitmap
                            MyClass.albumPicture = artwork
                            Dim maxCoverSize As Integer
                            ' The cover may be up to 225 scaled pixels, shrunk in proportion on
                            ' panels narrower than 850. For example, at 100% scale and availableWidth 680 this
                            ' gives 225 * 680 / 850 = 180.
                            maxCoverSize = CInt(225.0F * dpiScale)
                            If availableWidth < 850.0F * dpiScale Then
                                maxCoverSize = CInt(maxCoverSize * availableWidth / (850.0F * dpiScale))
                            End If
                            ' A solid background is used when there is no artwork, AutoColor is
                            ' off, gradients are disabled, or the OS is older than Vista. A very
                            ' tall panel also forces it further down.
                            MyClass.useSolidBg = (artwork Is Nothing OrElse Not MusicBee.Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.AutoColor) Or MusicBee.Settings.GuiSettings.DisableGradientColors OrElse MusicBee.Settings.EnvironmentSettings.OsVersion < EnvironmentSettings.OsVersion.Vista
                            ' Without a cover, its width, height and row height are 0, and
                            ' maxCoverSize becomes 0 so no cover column is reserved. The minimal
                            ' track height still remembers the size the cover would have had.
                            If artwork Is Nothing OrElse MyClass.disableAlbumArtwork Then
                                MyClass.albumCoverWidth = 0
                                MyClass.lineHeight = 0
                                MyClass.minimalAlbumTracksHeight = maxCoverSize
                                MyClass.albumCoverHeight = 0
                                maxCoverSize = 0
                            ElseIf artwork.Height >= artwork.Width Then
                                If artwork.Height * 2 >= maxCoverSize Then
                                    MyClass.lineHeight = maxCoverSize
                                Else
                                    MyClass.lineHeight = artwork.Height * 2
                                End If
                                MyClass.albumCoverWidth = CInt(MyClass.lineHeight * artwork.Width / artwork.Height)
                                MyClass.albumCoverHeight = MyClass.lineHeight
                                MyClass.minimalAlbumTracksHeight = MyClass.albumCoverHeight
                            Else
                                ' For landscape art the width is limited in the same way and the
                                ' height follows. For example, 500×250 art with a 180 limit gives
                                ' 180×90.
                                If artwork.Width * 2 >= maxCoverSize Then
                                    MyClass.albumCoverWidth = maxCoverSize
                                Else
                                    MyClass.albumCoverWidth = artwork.Width * 2
                                End If
                                MyClass.lineHeight = CInt(MyClass.albumCoverWidth * artwork.Height / artwork.Width)
                                MyClass.albumCoverHeight = MyClass.lineHeight
                                MyClass.minimalAlbumTracksHeight = MyClass.albumCoverHeight
                            End If
                            ' Each font comes from the expanded panel settings and falls back to a
                            ' built-in font when unset.
                            MyClass.albumNameFont = If(MusicBee.Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.AlbumTextFont Is Nothing, Fonts.Big5Bold, MusicBee.Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.AlbumTextFont)
                            MyClass.albumArtistFont = If(MusicBee.Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.AlbumArtistTextFont Is Nothing, Fonts.Big3, MusicBee.Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.AlbumArtistTextFont)
                            MyClass.subHeaderFont = If(MusicBee.Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.SubHeaderTextFont Is Nothing, Fonts.BigItalicBold, MusicBee.Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.SubHeaderTextFont)
                            MyClass.line1Font = If(MusicBee.Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.Line1TextFont Is Nothing, Fonts.Big, MusicBee.Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.Line1TextFont)
                            MyClass.line1FontHeight = Display.GetFontHeight(MyClass.line1Font)
                            MyClass.line2Font = If(MusicBee.Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.Line2TextFont Is Nothing, Fonts.Small2, MusicBee.Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.Line2TextFont)
                            MyClass.line2FontHeight = Display.GetFontHeight(MyClass.line2Font)
                            Dim coverMargin As Integer
                            ' The cover sits 6 scaled pixels in on a solid background and 8 on a
                            ' gradient, plus one pixel. Its top margin is 6 or 10, less one pixel.
                            coverMargin = If(MyClass.useSolidBg, 6, 10)
                            MyClass.albumPictureRect = New Rectangle(Display.DpiScaledPx(If(MyClass.useSolidBg, 6, 8)) + 1, MyClass.topGap + Display.DpiScaledPx(coverMargin) - 1, MyClass.albumCoverWidth, MyClass.lineHeight)
                            MyClass.flipImageSize = maxCoverSize
                            ' Text starts after maxCoverSize, the largest cover width, rather than the real
                            ' cover width. The track column then lines up whatever the cover's
                            ' aspect.
                            MyClass.albumTextRectX = If(MyClass.albumCoverWidth = 0, Display.DpiScaledPx(12), MyClass.albumPictureRect.X + maxCoverSize + Display.DpiScaledPx(30))
                            Dim coverBottom As Integer
                            coverBottom = MyClass.albumPictureRect.Bottom
                            ' A cover shorter than maxCoverSize still reserves maxCoverSize pixels. The track list may
                            ' then use that full height before another column is tried.
                            If MyClass.lineHeight > 0 AndAlso MyClass.lineHeight < maxCoverSize Then
                                coverBottom += maxCoverSize - MyClass.lineHeight
                                MyClass.lineHeight = maxCoverSize
                            End If
                            ' Row height becomes the reserved cover height plus topGap and
                            ' bottomMargin, less 2, plus the cover margin on both sides when there
                            ' is a cover. For example, 180 with margin 10 gives 180 + topGap +
                            ' bottomMargin − 2 + 20.
                            MyClass.lineHeight += MyClass.topGap + MyClass.bottomMargin - Display.DpiScaledPx(2)
                            If MyClass.albumCoverHeight > 0 Then MyClass.lineHeight += Display.DpiScaledPx(coverMargin) * 2
                            Dim trackListWidth As Integer
                            ' Without a cover the track list may use the full width; otherwise the
                            ' cover column and 32 scaled pixels are taken off.
                            trackListWidth = If(MyClass.albumCoverWidth = 0, availableWidth, availableWidth - maxCoverSize - Display.DpiScaledPx(32))
                            ' Tracks start below the album name and album artist lines: topGap +
                            ' 14, name height + 2, artist height + 12.
                            MyClass.albumTrackListY = MyClass.topGap + Display.DpiScaledPx(14) + Display.GetFontHeight(MyClass.albumNameFont) + 2 + Display.GetFontHeight(MyClass.albumArtistFont) + Display.DpiScaledPx(12)
                            MyClass.trackListColumns = 1
                            Dim rowCount As Integer
                            Dim minTrackColumnWidth As Integer
                            ' minTrackColumnWidth adds 23 for love or
                            ' rating, 30 more for rating, and 20 when artwork is disabled.
                            minTrackColumnWidth = Display.GetFontScaledWidth(310)
                            If MusicBee.Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.ShowTrackLove OrElse MusicBee.Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.ShowTrackRating Then
                                minTrackColumnWidth += Display.DpiScaledPx(23)
                            End If
                            If MusicBee.Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.ShowTrackRating Then
                                minTrackColumnWidth += Display.DpiScaledPx(30)
                            End If
                            If MyClass.disableAlbumArtwork Then
                                minTrackColumnWidth += Display.GetFontScaledWidth(20)
                            End If
                            ' One track showing its artist is enough to give every track group the
                            ' two-line height below.
                            Dim anyTrackShowsArtist As Boolean
                            anyTrackShowsArtist = False
                            For i As Integer = 0 To MyClass.cells.Length - 1
                                If MyClass.cells(i).ShowArtist Then
                                    anyTrackShowsArtist = True
                                    Exit For
                                End If
                            Next
                            ' Each run of consecutive Track cells, ended by any other cell or by
                            ' the end, becomes one group. The two parallel lists hold, per group,
                            ' its row height and whether it uses two lines. For example, Track,
                            ' Track, SubHeader, Track gives two groups.
                            MyClass.trackListColumnHeights = New List(Of Integer)()
                            MyClass.trackListColumnHasSubHeader = New List(Of Boolean)()
                            MyClass.trackListColumnLineCount = 0
                            ' Single-line rows are the line-1 font plus 6; two-line rows add 8 and
                            ' the line-2 font.
                            MyClass.smallLineHeight = MyClass.line1FontHeight + Display.DpiScaledPx(6)
                            Dim largeLineHeight As Integer
                            largeLineHeight = MyClass.line1FontHeight + Display.DpiScaledPx(8) + MyClass.line2FontHeight
                            Dim groupUsesTwoLines As Boolean
                            groupUsesTwoLines = False
                            For i As Integer = 0 To MyClass.cells.Length - 1
                                If MyClass.cells(i).CellType = ExpandedCellType.Track Then
                                    MyClass.trackListColumnLineCount += 1
                                    If anyTrackShowsArtist OrElse MyClass.cells(i).ShowExtraFields Then groupUsesTwoLines = True
                                Else
                                    If MyClass.trackListColumnLineCount > 0 Then
                                        MyClass.trackListColumnHasSubHeader.Add(groupUsesTwoLines)
                                        MyClass.trackListColumnHeights.Add(If(Not groupUsesTwoLines, MyClass.smallLineHeight, largeLineHeight))
                                    End If
                                    MyClass.trackListColumnLineCount = 0
                                    groupUsesTwoLines = False
                                End If
                            Next
                            If MyClass.trackListColumnLineCount > 0 Then
                                MyClass.trackListColumnHasSubHeader.Add(groupUsesTwoLines)
                                MyClass.trackListColumnHeights.Add(If(Not groupUsesTwoLines, MyClass.smallLineHeight, largeLineHeight))
                            End If
                            MyClass.trackListColumnLineCounts = New List(Of Integer)()
                            ' Try 1, 2, 3… columns until the track list ends above the cover
                            ' bottom, less padding. Stop earlier if one more column of at least
                            ' minTrackColumnWidth pixels would not fit in trackListWidth.
                            Do
                                MyClass.trackListColumnLineCounts.Clear()
                                MyClass.trackListColumnLineCount = 0
                                rowCount = 0
                                trackListBottom = MyClass.albumTrackListY
                                Dim trackRowHeight As Integer
                                ' Tracks fill the columns across, one row at a time, so a new row
                                ' starts when the count is a multiple of the column count. Five
                                ' tracks in 2 columns start rows at tracks 0, 2 and 4, which makes
                                ' 3 rows. A row takes its group's height, found by the number of
                                ' groups already closed.
                                For i As Integer = 0 To MyClass.cells.Length - 1
                                    If MyClass.cells(i).CellType = ExpandedCellType.Track Then
                                        If MyClass.trackListColumnLineCount Mod MyClass.trackListColumns = 0 Then
                                            rowCount += 1
                                            trackRowHeight = MyClass.trackListColumnHeights(MyClass.trackListColumnLineCounts.Count)
                                            ' In a single column, a track with neither artist nor
                                            ' extra fields uses the short row even inside a
                                            ' two-line group.
                                            If MyClass.trackListColumns = 1 AndAlso Not MyClass.cells(i).ShowArtistOrExtraFields Then trackRowHeight = MyClass.smallLineHeight
                                            trackListBottom += trackRowHeight
                                        End If
                                        MyClass.trackListColumnLineCount += 1
                                    Else
                                        ' Non-track cells are dropped from the selection, so after
                                        ' layout only track cells stay selected.
                                        If MyClass.SelectedIndices.Contains(i) Then MyClass.SelectedIndices.Remove(i)
                                        ' The gap after a heading depends on its kind. With
                                        ' smallLineHeight 24, a disc separator followed by a
                                        ' sub-header adds 2, another disc separator adds 19, and
                                        ' any other heading adds 26.
                                        If MyClass.cells(i).CellType = ExpandedCellType.DiscSeparator Then
                                            If MyClass.cells(i + 1).CellType = ExpandedCellType.SubHeader Then
                                                trackListBottom += MyClass.smallLineHeight \ 9
                                            Else
                                                trackListBottom += MyClass.smallLineHeight * 8 \ 10
                                            End If
                                        Else
                                            trackListBottom += MyClass.smallLineHeight * 10 \ 9
                                        End If
                                        If MyClass.trackListColumnLineCount > 0 Then
                                            ' A closed group's rows per column are rounded up, for
                                            ' example 5 tracks in 2 columns give 3.
                                            MyClass.trackListColumnLineCounts.Add((MyClass.trackListColumnLineCount + MyClass.trackListColumns - 1) \ MyClass.trackListColumns)
                                            rowCount += 1
                                        End If
                                        MyClass.trackListColumnLineCount = 0
                                    End If
                                Next
                                If MyClass.trackListColumnLineCount > 0 Then MyClass.trackListColumnLineCounts.Add((MyClass.trackListColumnLineCount + MyClass.trackListColumns - 1) \ MyClass.trackListColumns)
                                ' With the cover bottom at 250 and padding 10, the list must end
                                ' at 240 or above. The search also stops when one more column
                                ' would not fit: at width 700 with a 310 minimum, 3 columns need
                                ' 930, so it stops at 2 even if the list is still too tall.
                                If trackListBottom <= coverBottom - MyClass.trackListBottomPadding OrElse (MyClass.trackListColumns + 1) * minTrackColumnWidth > trackListWidth Then Exit Do
                                MyClass.trackListColumns += 1
                            Loop
                            ' Once more than one column is used and any track shows its artist,
                            ' every cell is set to show the artist.
                            If Not MyClass.trackListColumns = 1 Then
                                If anyTrackShowsArtist Then
                                    For i As Integer = 0 To MyClass.cells.Length - 1
                                        MyClass.cells(i).ShowArtist = True
                                    Next
                                End If
                            End If
                            ' With a single group, its line count grows to fill the space left
                            ' beside the cover. For example, 60 spare pixels with 24-pixel rows
                            ' adds 2 to the row count.
                            If MyClass.trackListColumnLineCounts.Count = 1 Then
                                Dim spareHeight As Integer
                                spareHeight = coverBottom - MyClass.trackListBottomPadding - trackListBottom
                                If spareHeight >= MyClass.trackListColumnHeights(0) Then MyClass.trackListColumnLineCounts(0) = rowCount + spareHeight \ MyClass.trackListColumnHeights(0)
                            End If
                            ' Columns share trackListWidth equally but are capped at 450 font-scaled pixels.
                            ' The cap is wider by 20 for love and 40 for rating.
                            MyClass.trackColumnWidth = trackListWidth \ MyClass.trackListColumns
                            Dim maxTrackColumnWidth As Integer
                            maxTrackColumnWidth = Display.GetFontScaledWidth(450)
                            If MusicBee.Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.ShowTrackLove Then maxTrackColumnWidth += Display.DpiScaledPx(20)
                            If MusicBee.Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.ShowTrackRating Then maxTrackColumnWidth += Display.DpiScaledPx(40)
                            If MyClass.trackColumnWidth > maxTrackColumnWidth Then MyClass.trackColumnWidth = maxTrackColumnWidth
                            ' The panel grows to fit the track list, its padding and the bottom
                            ' margin when the list runs below the cover area.
                            If trackListBottom + MyClass.trackListBottomPadding + MyClass.bottomMargin > MyClass.lineHeight Then MyClass.lineHeight = trackListBottom + MyClass.trackListBottomPadding + MyClass.bottomMargin
                            ' Panels taller than 60 short rows, over 1440 pixels when a row is 24,
                            ' always use a solid background.
                            If MyClass.lineHeight > 60 * MyClass.smallLineHeight Then MyClass.useSolidBg = True
                            ' Without artwork the parent's unknown-album image serves as the
                            ' cover.
                            MyClass.albumCover = Win32.SynchronisedBitmap.CreateFromImage(If(artwork Is Nothing, parent.UnknownAlbumImage, artwork))
                            If resetImages Then Me.SetColors(MyClass.albumCover)
                            If Not MyClass.useSolidBg Then
                                ' The background buffer is reused and only ever grows, each side
                                ' taking the larger of its old and needed size. For example, an
                                ' old 800×300 buffer with 1000×250 needed becomes 1000×300.
                                If MyClass.backgroundBuffer Is Nothing Then
                                    MyClass.backgroundBuffer = New Bitmap(availableWidth, MyClass.lineHeight, Imaging.PixelFormat.Format32bppPArgb)
                                ElseIf MyClass.backgroundBuffer.Width < availableWidth OrElse MyClass.backgroundBuffer.Height < MyClass.lineHeight Then
                                    Dim oldBufferSize As Size
                                    oldBufferSize = MyClass.backgroundBuffer.Size
                                    MyClass.backgroundBuffer.Dispose()
                                    MyClass.backgroundBuffer = New Bitmap(If(oldBufferSize.Width >= availableWidth, oldBufferSize.Width, availableWidth), If(oldBufferSize.Height >= MyClass.lineHeight, oldBufferSize.Height, MyClass.lineHeight), Imaging.PixelFormat.Format32bppPArgb)
                                End If
                                ' The artwork is stretched over the whole panel area, then blurred
                                ' with a gradient tinted by bg at alpha 180.
                                Using g As Graphics = Graphics.FromImage(MyClass.backgroundBuffer)
                                    g.DrawImage(artwork, New Rectangle(0, 0, availableWidth, MyClass.lineHeight), New Rectangle(0, 0, artwork.Width, artwork.Height), GraphicsUnit.Pixel)
                                    ImagingHelper.DrawLinearGradientBlurredImage(g, MyClass.backgroundBlurBuffer, MyClass.backgroundBuffer, New Size(availableWidth, MyClass.lineHeight), New Size(availableWidth + 2, MyClass.lineHeight), 130, Color.FromArgb(180, bg), False)
                                End Using
                            End If
                            If resetImages Then
                                ' Both album pointer bitmaps are created together the first time,
                                ' at the same size as the strip pointer.
                                If MyClass.albumPointer.Handle = IntPtr.Zero Then
                                    Dim size As New Size(Display.DpiScaledPx(13) * 2 - 1, Display.DpiScaledPx(13))
                                    MyClass.artistAlbumPointer = New Win32.GdiBitmap(size)
                                    MyClass.albumPointer = New Win32.GdiBitmap(size)
                                End If
                                ' On a gradient, the pointer colour is the buffer's top-row pixel
                                ' below the centre of the selected grid picture, or x 0 if that
                                ' lies past the buffer's width.
                                If MyClass.useSolidBg Then
                                    MyClass.arrowPointer.ForeColor = bg
                                Else
                                    Dim bounds As Rectangle
                                    bounds = parent.GetPictureBounds(parent.SelectedItemIndex)
                                    Dim sampleX As Integer
                                    sampleX = bounds.X + bounds.Width \ 2
                                    MyClass.arrowPointer.ForeColor = MyClass.backgroundBuffer.GetPixel(If(sampleX >= MyClass.backgroundBuffer.Width, 0, sampleX), 0)
                                End If
                                MyClass.arrowPointer.BackColor = parent.Colors.Default.BackColor
                                MyClass.arrowPointerMirrored = False
                                MyClass.albumPointer.SetImage(imageHandler)
                                ' With a strip present, a second pointer joins the chosen strip
                                ' album to the album part. It is drawn over the strip colour and
                                ' mirrored while the strip is shown.
                                If MyClass.artistPanelHeight > 0 Then
                                    If Not MyClass.useSolidBg Then
                                        Dim sampleX As Integer
                                        ' Here the sample is taken under the selected strip album,
                                        ' allowing for the strip scroll offset. It is clamped to
                                        ' the panel width, and taken at x = 0 when the selected
                                        ' album is scrolled off to the left.
                                        sampleX = MyClass.artistPanelLeftMargin + (MyClass.ArtistPanelSelectedIndex - MyClass.artistPanelScrollOffset) * (MyClass.artistPanelPictureSize + MyClass.artistPanelColumnSpacing) + MyClass.artistPanelPictureSize \ 2 + Display.DpiScaledPx(6)
                                        MyClass.arrowPointer.ForeColor = MyClass.backgroundBuffer.GetPixel(If(sampleX >= MyClass.backgroundBuffer.Width OrElse sampleX < 0, 0, If(sampleX < availableWidth, sampleX, availableWidth - 1)), 0)
                                    End If
                                    MyClass.arrowPointer.BackColor = MyClass.artistPanelBg
                                    MyClass.arrowPointerMirrored = MyClass.ArtistPanelShown
                                    MyClass.artistAlbumPointer.SetImage(imageHandler)
                                End If
                            End If
                            ' The album area starts directly below the strip, or at the top when
                            ' artistPanelHeight is 0.
                            MyClass.albumPanelArea = New Rectangle(0, MyClass.artistPanelHeight, availableWidth, MyClass.lineHeight)
                            MyClass.albumPanel.SetDisplayArea(New Size(availableWidth, MyClass.lineHeight))
                            MyClass.albumPanel.SetImage(New Win32.BitmapGraphicHandler(AddressOf Me.DrawExpandedAlbum))
                        End Using
                        ' The thread loading every embedded picture starts only when
                        ' ShowAllArtwork is on, the cover bounds are known, and the album has more
                        ' than one picture.
                        If MusicBee.Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.ShowAllArtwork AndAlso Not MyClass.albumPictureBounds.IsEmpty AndAlso MyClass.albumFile.Artwork.Count > 1 Then
                            If MyClass.fileArtworkLoader IsNot Nothing Then MyClass.fileArtworkLoader.Abort()
                            MyClass.fileArtworkLoader = New Threading.Thread(AddressOf LoadFileArtwork)
                            MyClass.fileArtworkLoader.Start()
                        End If
                    End If
                    If resetImages Then parent.lastExpandedPanelOpenedTicks = DateTime.UtcNow.Ticks
                    ' The selected item's row is its index divided by the column count, for
                    ' example index 13 with 5 columns gives row 2. Its top is the header padding
                    ' plus the rows above, less the scroll position.
                    Dim selectedRow As Integer = index \ parent.columnCount
                    Dim panelTop As Integer = parent.GetHeaderRowPadding(selectedRow) + selectedRow * parent.RowHeight - parent.paintAutoScrollPosition
                    ' Adding RowHeight − 1 places the panel at the bottom of that row. When
                    ' pictures are not fitted to the panel it is raised by the text padding less 6
                    ' scaled pixels.
                    panelTop += parent.RowHeight - 1
                    If Not parent.Settings.Layout.FitPicturesToPanel Then panelTop -= parent.textBottomPadding - Display.DpiScaledPx(6)
                    ' The height is the album part alone, the strip plus the album part, or the
                    ' strip alone when no album was laid out.
                    Return New Rectangle(0, panelTop, availableWidth, If(layOutAlbumPanel, If(Not MyClass.ArtistPanelShown, MyClass.lineHeight, MyClass.artistPanelHeight + MyClass.lineHeight), MyClass.artistPanelHeight))
                End Function


            End Class
            #End Region
        End Class
        #End Region
    End Class
End Class
