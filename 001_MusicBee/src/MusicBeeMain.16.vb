' Draws an expanded album view inside the artwork panel: an optional artist strip of album tiles,
' the album header, the track list, a faded reflection under the album picture, and the file
' artwork. ExpandedCreate paints the artist strip and caches each tile bitmap by album index, so
' later paints can reuse it. DrawExpandedAlbum sets each cell's Bounds and stores the hit
' rectangles (albumNameRect, albumPlayRect, albumArtistRect, albumRatingRect, tracksArea,
' closeRect). ShowFileArtworkThumbs reads those rectangles to size the thumbnail strip, so it
' depends on values left by the last DrawExpandedAlbum. Both paint methods end by repainting the
' top gap and bottom margin bands and their separator lines over anything drawn into them.
Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports System.IO.IsolatedStorage
Imports System.Runtime.InteropServices
Imports MusicBee.Controls
Imports MusicBee.Api
Imports MusicBee.Api.CustomUI
Imports MusicBee.Media
Imports MusicBee.Utilities
Imports MusicBee.Localisation
Imports MusicBee.DialogParent
Imports MusicBee.Integration
Imports Microsoft.VisualBasic.CompilerServices

Partial Friend NotInheritable Class MusicBeeMain
    Inherits MusicBee.Controls.Form
    Implements IHeaderPanel, MusicBeeParentWindow, IMessageFilter
    Partial Private Class MediaArtworkPanel
        Inherits Win32Control
        Implements IMainMediaFilePanel, IMediaFileGrid, ISelectablePanel, IMessageFilter


        Partial Private Class PicturesDisplayPanel
            Inherits MusicBee.Controls.Panel
            Implements ISelectablePanel


            Partial Private Class ExpandedAlbumPanel
                ''' <summary>
                ''' Paints the artist strip on a cleared artistPanelBg background: a group title,
                ''' scroll buttons when present, and a row of album tiles from
                ''' artistPanelScrollOffset. A tile is rebuilt only when its index is past the end
                ''' of the cache or artistPanelPictureSizeChanged is set. Otherwise the cached
                ''' bitmap is blitted as it is.
                ''' </summary>
                Public Sub ExpandedCreate(g As Graphics)
                    g.InterpolationMode = InterpolationMode.HighQualityBicubic
                    g.CompositingQuality = CompositingQuality.AssumeLinear
                    g.Clear(Me.artistPanelBg)
                    Me.DrawClosePanelButton(g, Me.artistPanelFg, Me.artistPanelBg)
                    ' The title is the GroupId of the parent's header file at SelectedItemIndex.
                    Dim groupId As String = Me.parent.headerFiles(Me.parent.SelectedItemIndex).GroupId
                    Dim artistRenderingRect As Rectangle = New Rectangle(Me.artistPanelLeftMargin - Display.DpiScaledPx(4), Me.topGap + Display.DpiScaledPx(7), Me.windowWidth - Me.artistPanelLeftMargin - Display.DpiScaledPx(60), Me.artistNameSize)
                    TextRenderer.DrawText(g, groupId, Fonts.Big5Bold, artistRenderingRect, Me.artistPanelFg, Me.artistPanelBg, TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix)
                    ' The rectangle is narrowed to the measured text width, so artistNameRect
                    ' covers only the drawn name and not the whole space that was available to it.
                    artistRenderingRect.Width = TextRenderer.MeasureText(g, groupId, Fonts.Big5Bold, artistRenderingRect.Size, TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix).Width
                    Me.artistNameRect = artistRenderingRect
                    ' Scroll buttons are drawn only once a left scroll rectangle has been
                    ' assigned.
                    If Not Me.artistPanelScrollLeftRect.IsEmpty Then
                        Me.DrawArtistPanelScrollButtons(g, False, 0)
                    End If
                    g.SmoothingMode = SmoothingMode.None
                    Dim pictureRect As Point = New Point(Me.artistPanelLeftMargin, Me.artistPanelTopMargin)
                    For n As Integer = Me.artistPanelScrollOffset To Me.artistPanelHeaderFiles.Count - 1
                        ' The exit test uses n minus the offset, so up to artistPanelMaxPictures +
                        ' 1 tiles are drawn. Example: offset 4 and max 6 draw indices 4 through
                        ' 10, if they exist.
                        If n - Me.artistPanelScrollOffset > Me.artistPanelMaxPictures Then Exit For
                        Dim file As MediaFile = Me.artistPanelHeaderFiles(n)
                        Dim tileSize As Size
                        Dim tileColor As Color = Color.Empty
                        Dim tileIcon As Win32.SynchronisedBitmap = Nothing
                        ' The first active album rule whose filter matches decides the marker. A
                        ' rule with an icon filename supplies its icon; otherwise it supplies its
                        ' colour. At most one of tileIcon and tileColor ends up set.
                        If Me.parent.Settings.Layout.IncludeHighlighting Then
                            For Each rule As HighlightingRule In HighlightingRulesManager.ActiveAlbumRules
                                If rule.Filter.Compare(file) Then
                                    If Not String.IsNullOrEmpty(rule.IconFilename) Then
                                        tileIcon = rule.Icon
                                        Exit For
                                    Else
                                        tileColor = rule.Color
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                        Dim tileBitmap As Win32.GdiBitmap
                        tileSize = New Size(Me.artistPanelPictureSize, Me.artistPanelPictureSize)
                        ' A new bitmap is appended when the index is past the cache. An existing
                        ' cached bitmap is repainted in place when the picture size has changed.
                        If n >= Me.artistPanelCachedPictures.Count OrElse Me.artistPanelPictureSizeChanged Then
                            If n >= Me.artistPanelCachedPictures.Count Then
                                tileBitmap = New Win32.GdiBitmap(tileSize)
                                Me.artistPanelCachedPictures.Add(tileBitmap)
                            Else
                                tileBitmap = Me.artistPanelCachedPictures(n)
                            End If
                            Try
                                ' The small cached thumbnail is used, or the parent's
                                ' UnknownAlbumImage when none is returned. Any exception while
                                ' building the tile is swallowed, so the tile keeps whatever it
                                ' held before.
                                Using bitmap As Bitmap = AlbumArtworkManager.ThumbCache.GetPicture(file, PictureSize.Small)
                                    tileBitmap.SetImage((If(bitmap Is Nothing, Win32.SynchronisedBitmap.CreateFromImage(Me.parent.UnknownAlbumImage), Win32.SynchronisedBitmap.CreateFromImage(bitmap))), tileSize, Me.artistPanelBg, Color.FromArgb(180, ColorElement.GetMidColor(Me.artistPanelFg, Me.artistPanelBg, 0.25)), ContentAlignment.BottomLeft)
                                End Using
                                If Not tileColor.IsEmpty OrElse tileIcon IsNot Nothing Then
                                    ' A second SetImage pass draws the highlight marker over the
                                    ' artwork. A colour gives a filled corner triangle; an icon is
                                    ' rendered IconSize square, 1 px in from the top and right
                                    ' edges.
                                    tileBitmap.SetImage(New Win32.BitmapGraphicHandler(Sub(tileGraphics As Graphics)
                                                                                  Dim rect As Rectangle = New Rectangle(New Point(0, 0), tileSize)
                                                                                  If Not tileColor.IsEmpty Then
                                                                                      rect.X = rect.Right - Display.IconSize
                                                                                      rect.Size = New Size(Display.IconSize, Display.IconSize)
                                                                                      Using brush As SolidBrush = New SolidBrush(tileColor)
                                                                                          ' The three points are the top-left, top-right and
                                                                                          ' bottom-right of the IconSize corner square. They
                                                                                          ' fill its upper-right half.
                                                                                          tileGraphics.FillPolygon(brush, New Point() {rect.Location, New Point(rect.Right, rect.Y), New Point(rect.Right, rect.Bottom)})
                                                                                      End Using
                                                                                  Else
                                                                                      rect.X = rect.Right - Display.IconSize - 1
                                                                                      rect.Y = rect.Y + 1
                                                                                      rect.Size = New Size(Display.IconSize, Display.IconSize)
                                                                                      tileIcon.Render(tileGraphics, rect)
                                                                                  End If
                                                                              End Sub))
                                End If
                            Catch ex As Exception
                            End Try
                        Else
                            tileBitmap = Me.artistPanelCachedPictures(n)
                        End If
                        ' Cached and rebuilt tiles are rendered the same way. The album title sits
                        ' 3 scaled px below the tile, and the year line sits under it, shifted 1
                        ' px right.
                        tileBitmap.Render(g, pictureRect)
                        Dim titleRect As Rectangle = New Rectangle(pictureRect.X, pictureRect.Y, tileSize.Width, tileSize.Height)
                        titleRect.Y = titleRect.Bottom + Display.DpiScaledPx(3)
                        titleRect.Height = Me.artistPanelTrackFontHeight
                        TextRenderer.DrawText(g, If(file.AlbumHasValue, file(TagCode.Album), Localisation.GetTranslation("Main.msg.UnAl", "Unknown Album")), Me.artistPanelTrackFont, titleRect, Me.artistPanelFg, Me.artistPanelBg, TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix)
                        titleRect.X = titleRect.X + 1
                        titleRect.Y = titleRect.Y + (titleRect.Height)
                        titleRect.Height = Display.GetFontHeight(Me.artistPanelAlbumYearFont)
                        TextRenderer.DrawText(g, file(TagCode.YearOnly), Me.artistPanelAlbumYearFont, titleRect, Me.artistPanelFg, Me.artistPanelBg, TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix)
                        ' Tiles run in a single horizontal row, each one advanced by the picture
                        ' size plus the column spacing.
                        pictureRect.X = pictureRect.X + (Me.artistPanelPictureSize + Me.artistPanelColumnSpacing)
                    Next
                    ' After the tiles, the top gap and bottom margin bands are filled with the
                    ' default back colour to hide any overflow. Faint lines at alpha 35 then mark
                    ' their edges.
                    g.PixelOffsetMode = PixelOffsetMode.None
                    g.CompositingQuality = CompositingQuality.AssumeLinear
                    g.SmoothingMode = SmoothingMode.None
                    Using br As SolidBrush = New SolidBrush(Me.parent.Colors.Default.BackColor)
                        g.FillRectangle(br, New Rectangle(0, 0, Me.windowWidth, Me.topGap))
                        g.FillRectangle(br, New Rectangle(0, Me.lineHeight - Me.bottomMargin, Me.windowWidth, Me.bottomMargin))
                    End Using
                    Using pen As Pen = New Pen(Color.FromArgb(35, Me.parent.Colors.Default.ForeColor))
                        g.DrawLine(pen, 0, Me.topGap, Me.windowWidth, Me.topGap)
                        g.DrawLine(pen, 0, Me.lineHeight - Me.bottomMargin - 1, Me.windowWidth, Me.lineHeight - Me.bottomMargin - 1)
                    End Using
                End Sub

                ''' <summary>
                ''' Paints the album view over a solid bg, or over the same rectangle copied from
                ''' backgroundBuffer. It lays out and draws each cell and records the rectangles
                ''' used later by other members.
                ''' </summary>
                Public Sub DrawExpandedAlbum(g As Graphics)
                    If Me.useSolidBg Then
                        g.Clear(Me.bg)
                    Else
                        g.DrawImage(Me.backgroundBuffer, New Rectangle(0, 0, Me.windowWidth, Me.lineHeight), New Rectangle(0, 0, Me.windowWidth, Me.lineHeight), GraphicsUnit.Pixel)
                    End If
                    g.InterpolationMode = InterpolationMode.HighQualityBicubic
                    g.PixelOffsetMode = PixelOffsetMode.Half
                    g.CompositingQuality = CompositingQuality.AssumeLinear
                    g.SmoothingMode = SmoothingMode.HighQuality
                    If Not Me.ArtistPanelShown Then
                        ' closeRect is repositioned only when the artist panel is hidden.
                        ' Otherwise its earlier value stays, and textWidth below is still computed
                        ' from it.
                        Me.closeRect = New Rectangle(Me.windowWidth - Display.DpiScaledPx(28), Display.DpiScaledPx(20), Display.DpiScaledPx(20), Display.DpiScaledPx(20))
                        Me.DrawClosePanelButton(g, Me.fg, Me.bg)
                    End If
                    Dim rect As Rectangle
                    Dim location As Point = New Point(Me.albumTextRectX + Display.DpiScaledPx(9), Me.topGap + Display.DpiScaledPx(14))
                    Dim textLeft As Integer = Me.albumTextRectX
                    ' A 48 scaled px thumbnail is drawn beside the name only when all of these
                    ' hold: expanded artwork is disabled, there is no fixed picture gap, grouping
                    ' is not by album, the artist panel is hidden, AlwaysShowAlbums is off and a
                    ' picture exists.
                    If MusicBee.Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.DisableArtwork AndAlso Me.parent.Settings.Layout.FixedPictureGap = 0 AndAlso Me.parent.pictureGroupBy <> PictureFileGrouping.Album AndAlso Not Me.ArtistPanelShown AndAlso Not Me.parent.Settings.Layout.AlwaysShowAlbums AndAlso Me.albumPicture IsNot Nothing Then
                        rect = New Rectangle(location.X, location.Y, Display.DpiScaledPx(48), Display.DpiScaledPx(48))
                        ' The thumbnail is fitted by aspect ratio with integer division. Example:
                        ' a 300x200 picture gives 48x32, and a 200x300 picture gives 32x48.
                        If Me.albumPicture.Width >= Me.albumPicture.Height Then
                            rect.Size = New Size(rect.Width, Me.albumPicture.Height * rect.Width \ Me.albumPicture.Width)
                        Else
                            rect.Size = New Size(Me.albumPicture.Width * rect.Height \ Me.albumPicture.Height, rect.Height)
                        End If
                        g.DrawImage(Me.albumPicture, rect)
                        If MusicBee.Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.AutoColor Then
                            g.SmoothingMode = SmoothingMode.None
                            ' The outline is drawn only with AutoColor, at alpha 66 on a dark
                            ' background and 40 otherwise. Half-pixel offsets keep it just outside
                            ' the thumbnail.
                            Using pen As Pen = New Pen(Color.FromArgb(If(ColorElement.IsColorDark(Me.bg), 66, 40), Me.fg))
                                g.DrawRectangle(pen, rect.X - 0.5F, rect.Y - 0.5F, CSng(rect.Width + 1), CSng(rect.Height + 1))
                            End Using
                            g.SmoothingMode = SmoothingMode.HighQuality
                        End If
                        ' The text column starts 66 scaled px further right so that it clears the
                        ' thumbnail.
                        textLeft += Display.DpiScaledPx(66)
                    End If
                    Dim albumName As String = If(Me.albumFile.AlbumHasValue, Me.albumFile(TagCode.Album), Localisation.GetTranslation("Main.msg.UnAl", "Unknown Album"))
                    ' The text width runs from textLeft to 40 scaled px short of the close
                    ' button's left edge.
                    Dim textWidth As Integer = Me.closeRect.Left - textLeft - Display.DpiScaledPx(40)
                    Dim nameRect As Rectangle = New Rectangle(textLeft, location.Y, textWidth, Display.GetFontHeight(Me.albumNameFont))
                    ' When all artwork is shown and there is more than one image, the name is
                    ' shortened to leave room for the thumbnail strip.
                    If MusicBee.Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.ShowAllArtwork AndAlso Me.albumFile.Artwork.Count > 1 Then
                        nameRect.Width = nameRect.Width - (Me.fileArtworkThumbSpan + Display.DpiScaledPx(40))
                    End If
                    TextRenderer.DrawText(g, albumName, Me.albumNameFont, nameRect, Me.fg, TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix)
                    ' Storing the measured width lets albumNameRect and the play arrow follow the
                    ' visible name. The arrow sits 10 scaled px after the name.
                    nameRect.Width = TextRenderer.MeasureText(g, albumName, Me.albumNameFont, nameRect.Size, TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix).Width
                    Me.albumNameRect = nameRect
                    Me.albumPlayRect = New Rectangle(nameRect.Right + Display.DpiScaledPx(10), location.Y + (nameRect.Height - Display.DpiScaledPx(16)) \ 2, Display.DpiScaledPx(18), Display.DpiScaledPx(18))
                    ' The arrow colour is a blend of fg and bg: factor 0.6 when fg brightness is
                    ' below 0.3, otherwise 0.75.
                    ImageGenerator.DrawArrow(g, Me.albumPlayRect, Display.DpiScaledPx(7), 0, True, ColorElement.GetMidColor(Me.fg, Me.bg, If(Me.fg.GetBrightness() < 0.3, 0.6, 0.75)))
                    location.Y = location.Y + (Display.GetFontHeight(Me.albumNameFont) + Display.DpiScaledPx(2))
                    ' Example: artist "Band" with year 1999 gives "Band (1999)". An empty year
                    ' gives just the artist.
                    Dim artistText As String = Me.albumArtist & If(Me.albumFile.YearOnly.Length = 0, "", " (" & Me.albumFile.YearOnly & ")")
                    ' The artist line is narrowed by the star rating width plus 10 scaled px, so
                    ' the rating always fits after it.
                    rect = New Rectangle(textLeft, location.Y, textWidth - StarRating.FixedSize.Width - Display.DpiScaledPx(10), Display.GetFontHeight(Me.albumArtistFont))
                    TextRenderer.DrawText(g, artistText, Me.albumArtistFont, rect, Me.fg2, TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix)
                    Dim artistWidth As Integer = TextRenderer.MeasureText(g, artistText, Me.albumArtistFont, rect.Size, TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix).Width
                    Me.albumArtistRect = rect
                    Me.albumArtistRect.Width = artistWidth
                    ' Each redraw resets the rating active flag and forgets the last clicked
                    ' track.
                    Me.albumRatingActive = False
                    Me.lastClickedTrackIndex = -1
                    If Not MusicBee.Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.ShowTrackRating Then
                        Me.albumRatingRect = Rectangle.Empty
                    Else
                        ' The rating is placed 10 scaled px after the measured artist text and
                        ' centred vertically on that line. When ratings are off, albumRatingRect
                        ' is empty.
                        Me.albumRatingRect = New Rectangle(rect.X + artistWidth + Display.DpiScaledPx(10), rect.Y + (rect.Height - StarRating.FixedSize.Height) \ 2, StarRating.FixedSize.Width, StarRating.FixedSize.Height)
                        Me.DrawAlbumRating(g, Me.albumFile, Me.albumRatingRect, False)
                    End If
                    location.Y = Me.albumTrackListY
                    location.X = Me.albumTextRectX + Display.DpiScaledPx(11)
                    Dim columnLeft As Integer = location.X
                    Dim columnTop As Integer = location.Y
                    Dim column As Integer = 0
                    Me.trackRowIndex = 0
                    Dim tracksBottom As Integer = 0
                    Dim columnBottom As Integer = 0
                    ' Header cells span from columnLeft. Track cells fill vertical sub-columns of
                    ' trackListColumnLineCounts(column) rows and wrap right, back to columnTop.
                    ' Example: with 10 lines per sub-column, 25 tracks fill rows 1-10, 11-20 and
                    ' 21-25 across three sub-columns.
                    For n As Integer = 0 To Me.Cells.Length - 1
                        If Me.Cells(n).CellType <> ExpandedCellType.Track Then
                            location.X = columnLeft
                            ' A header cell after tracks closes the current group. It starts below
                            ' the deepest sub-column and moves on to the next entry of
                            ' trackListColumnLineCounts, trackListColumnHasSubHeader and trackListColumnHeights.
                            If Me.trackRowIndex > 0 Then
                                Me.trackRowIndex = 0
                                location.Y = columnBottom
                                column += 1
                            End If
                            columnBottom = 0
                            Dim cellHeight As Integer
                            If Me.Cells(n).CellType = ExpandedCellType.DiscSeparator Then
                                ' This reads the next cell, so a disc separator must never be the
                                ' last cell. With smallLineHeight 27, a separator before a sub-header is
                                ' 3 px, other separators are 21 px, and other header cells are 30
                                ' px.
                                If Me.Cells(n + 1).CellType = ExpandedCellType.SubHeader Then
                                    cellHeight = Me.smallLineHeight \ 9
                                Else
                                    cellHeight = Me.smallLineHeight * 8 \ 10
                                End If
                            Else
                                cellHeight = Me.smallLineHeight * 10 \ 9
                            End If
                            Me.Cells(n).Bounds = New Rectangle(location, New Size(Me.trackColumnWidth, cellHeight))
                            location.Y = location.Y + cellHeight
                        Else
                            If Me.trackRowIndex = 0 Then
                                columnTop = location.Y
                            ElseIf Me.trackRowIndex Mod Me.trackListColumnLineCounts(column) = 0 Then
                                location.Y = columnTop
                                location.X = location.X + Me.trackColumnWidth
                            End If
                            Me.trackRowIndex += 1
                            Dim extraRow As Boolean = Me.trackListColumnHasSubHeader(column)
                            Dim trackHeight As Integer = Me.trackListColumnHeights(column)
                            ' In a single-column layout, a row with no artist or extra fields uses
                            ' the plain smallLineHeight and no extra row.
                            If Me.trackListColumns = 1 AndAlso Not Me.Cells(n).ShowArtistOrExtraFields Then
                                extraRow = False
                                trackHeight = Me.smallLineHeight
                            End If
                            Me.Cells(n).Bounds = New Rectangle(location, New Size(Me.trackColumnWidth, trackHeight))
                            location.Y = location.Y + trackHeight
                            ' columnBottom holds the deepest sub-column of the current group. The
                            ' next header cell starts there.
                            If location.Y > columnBottom Then
                                columnBottom = location.Y
                            End If
                            Me.Cells(n).ExtraRowDisplayed = extraRow
                        End If
                        ' Each cell is drawn right after its bounds are set, and DrawTrack's
                        ' returned text bounds are kept on the cell. tracksBottom tracks the
                        ' lowest point over all cells for tracksArea.
                        Me.Cells(n).TextBounds = Me.DrawTrack(g, n, False)
                        If location.Y > tracksBottom Then
                            tracksBottom = location.Y
                        End If
                    Next
                    ' The track hit area reaches 3 px above albumTrackListY and 6 px below the lowest
                    ' row. Its width is all columns plus 3.25 scaled pixels.
                    Me.tracksArea = New Rectangle(Me.albumTextRectX, Me.albumTrackListY - Display.DpiScaledPx(3), Me.trackColumnWidth * Me.trackListColumns + CInt(3.25 * Me.scaleFactor), tracksBottom - (Me.albumTrackListY - Display.DpiScaledPx(3)) + Display.DpiScaledPx(6))
                    If Me.albumPicture IsNot Nothing Then
                        Try
                            ' The source is inset 3 px on every side, which crops the picture's
                            ' outer border. If drawing throws, albumPictureBounds keeps its
                            ' previous value.
                            g.DrawImage(Me.albumPicture, Me.albumPictureRect, New Rectangle(3, 3, Me.albumPicture.Width - 6, Me.albumPicture.Height - 6), GraphicsUnit.Pixel)
                            Me.albumPictureBounds = Me.albumPictureRect
                        Catch
                        End Try
                        ' The space below the picture (overlapping it by 2 scaled px, less 5
                        ' scaled px) is capped at the picture height minus 4. A reflection is
                        ' drawn only if more than 35 scaled px remain. Example at scale 1:
                        ' lineHeight 600 and picture bottom 400 give 197.
                        Dim reflectionHeight As Integer = Me.lineHeight - (Me.albumPictureRect.Bottom - Display.DpiScaledPx(2)) - Display.DpiScaledPx(5)
                        If reflectionHeight > Me.albumPictureRect.Height - Display.DpiScaledPx(4) Then
                            reflectionHeight = Me.albumPictureRect.Height - Display.DpiScaledPx(4)
                        End If
                        If reflectionHeight > Display.DpiScaledPx(35) Then
                            ' flipImage is reused between paints and reallocated only when
                            ' flipImageSize outgrows it. The old bitmap is disposed first.
                            If flipImage Is Nothing OrElse Me.flipImageSize > flipImage.Width Then
                                If flipImage IsNot Nothing Then
                                    flipImage.Dispose()
                                End If
                                flipImage = New Bitmap(Me.flipImageSize, Me.flipImageSize, PixelFormat.Format32bppArgb)
                            End If
                            Using flipGraphics As Graphics = Graphics.FromImage(flipImage)
                                flipGraphics.InterpolationMode = InterpolationMode.NearestNeighbor
                                ' The picture is drawn against the buffer's bottom edge.
                                ' Rotate180FlipX then flips it vertically, so the picture's bottom
                                ' row becomes buffer row 0.
                                flipGraphics.DrawImage(Me.albumPicture, New Rectangle(0, flipImage.Height - Me.albumPictureRect.Height, Me.albumPictureRect.Width, Me.albumPictureRect.Height), New Rectangle(3, 3, Me.albumPicture.Width - 6, Me.albumPicture.Height - 6), GraphicsUnit.Pixel)
                            End Using
                            flipImage.RotateFlip(RotateFlipType.Rotate180FlipX)
                            ' Each locked row is copied into a managed array, its alpha bytes are
                            ' rewritten, and the row is copied back. Only the alpha channel
                            ' changes.
                            Dim data As BitmapData = flipImage.LockBits(New Rectangle(0, 0, flipImage.Width, flipImage.Height), ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb)
                            Dim row As Byte() = New Byte(data.Stride - 1) {}
                            Dim pictureBottom As Integer = Me.albumPictureRect.Bottom
                            ' reflectionHeight is reset to the full buffer height here. The
                            ' earlier value served only as the threshold for drawing a reflection
                            ' at all.
                            reflectionHeight = flipImage.Height - 1
                            If pictureBottom + reflectionHeight > Me.lineHeight Then
                                ' If the whole buffer would pass the window bottom, keep the rows
                                ' that fit plus a third of the overflow. Example: pictureBottom
                                ' 500, 299 rows, lineHeight 700 gives 200 + 99 \ 3 = 233.
                                reflectionHeight = Me.lineHeight - pictureBottom + (pictureBottom + reflectionHeight - Me.lineHeight) \ 3
                            End If
                            For y As Integer = 0 To reflectionHeight
                                Marshal.Copy(IntPtr.Add(data.Scan0, y * data.Stride), row, 0, row.Length)
                                ' Only rows within the top third of the picture height get new
                                ' alpha. Later rows are copied back unchanged, and only that top
                                ' third is drawn below.
                                If y <= Me.albumPictureRect.Height \ 3 Then
                                    ' Worked row 0: fade 0.6, fadeRange 0.4, baseOpacity 0.6^5 +
                                    ' 0.8 ≈ 0.878. At x = 0 the alpha is 255 × 0.122 ≈ 31. At
                                    ' mid-width about 0.2 is subtracted, giving alpha ≈ 82. Lower
                                    ' rows raise fade and clamp toward alpha 0.
                                    Dim fade As Double = 0.6 + y / reflectionHeight * 0.7
                                    Dim fadeRange As Double = 1.0 - fade
                                    Dim baseOpacity As Double = Math.Pow(fade, 5.0) + 0.8
                                    Dim halfWidth As Integer = Me.albumPictureRect.Width \ 2
                                    For x As Integer = 0 To Me.albumPictureRect.Width - 1
                                        Dim offset As Integer = x * 4
                                        Dim opacity As Double = baseOpacity - If(x < halfWidth, x, Me.albumPictureRect.Width - x) / Me.albumPictureRect.Width * fadeRange
                                        If opacity > 1.0 Then
                                            opacity = 1.0
                                        End If
                                        ' The value computed as opacity is subtracted from 1 to
                                        ' form alpha, so higher values make the pixel more
                                        ' transparent.
                                        row(offset + 3) = CByte(255.0 * (1.0 - opacity))
                                    Next
                                End If
                                Marshal.Copy(row, 0, IntPtr.Add(data.Scan0, y * data.Stride), row.Length)
                            Next
                            flipImage.UnlockBits(data)
                            ' albumPictureRect.Y is moved to the picture's bottom, so the
                            ' reflection sits directly below it. The field stays shifted after
                            ' this call, while albumPictureBounds keeps the unshifted rectangle.
                            Me.albumPictureRect.Y = Me.albumPictureRect.Bottom
                            g.CompositingQuality = CompositingQuality.GammaCorrected
                            ' Only a third of the picture height is taken from the buffer, using
                            ' gamma-corrected compositing.
                            g.DrawImage(flipImage, Me.albumPictureRect.X, Me.albumPictureRect.Y, New Rectangle(0, 0, Me.albumPictureRect.Width, Me.albumPictureRect.Height \ 3), GraphicsUnit.Pixel)
                        End If
                    End If
                    g.PixelOffsetMode = PixelOffsetMode.None
                    g.CompositingQuality = CompositingQuality.AssumeLinear
                    g.SmoothingMode = SmoothingMode.None
                    ' The top band takes artistPanelBg when an artist panel has height, so it
                    ' matches that panel. The bottom band always takes the default back colour.
                    Using br As SolidBrush = New SolidBrush(If(Me.artistPanelHeight > 0, Me.artistPanelBg, Me.parent.Colors.Default.BackColor))
                        g.FillRectangle(br, New Rectangle(0, 0, Me.windowWidth, Me.topGap))
                        br.Color = Me.parent.Colors.Default.BackColor
                        g.FillRectangle(br, New Rectangle(0, Me.lineHeight - Me.bottomMargin, Me.windowWidth, Me.bottomMargin))
                    End Using
                    ' The separator lines are slightly stronger (alpha 50) while the artist panel
                    ' is shown, and alpha 35 otherwise.
                    Using pen As Pen = New Pen(Color.FromArgb(If(Me.ArtistPanelShown, 50, 35), Me.parent.Colors.Default.ForeColor))
                        g.DrawLine(pen, 0, Me.topGap, Me.windowWidth, Me.topGap)
                        g.DrawLine(pen, 0, Me.lineHeight - Me.bottomMargin - 1, Me.windowWidth, Me.lineHeight - Me.bottomMargin - 1)
                    End Using
                End Sub

                ''' <summary>
                ''' Scales the whole fileArtwork into a rectangle of fileArtworkSize at the origin,
                ''' with bilinear filtering.
                ''' </summary>
                Public Sub DrawFileArtwork(g As Graphics)
                    g.InterpolationMode = InterpolationMode.HighQualityBilinear
                    g.PixelOffsetMode = PixelOffsetMode.Half
                    g.DrawImage(Me.fileArtwork, New Rectangle(New Point(0, 0), Me.fileArtworkSize))
                End Sub

                ''' <summary>
                ''' Takes the loaded thumbnails and sizes the strip to the space between the
                ''' rightmost of the play, artist and rating rectangles and the close button. It
                ''' then repaints the panel at once.
                ''' </summary>
                Public Sub ShowFileArtworkThumbs()
                    Me.fileArtworkThumbs = Me.loadedArtworkThumbs
                    Dim rightEdge As Integer = Me.albumPlayRect.Right
                    If Me.albumArtistRect.Right > rightEdge Then
                        rightEdge = Me.albumArtistRect.Right
                    End If
                    If Me.albumRatingRect.Right > rightEdge Then
                        rightEdge = Me.albumRatingRect.Right
                    End If
                    ' Example at scale 1: closeRect.X 900, right edge 500 and span 60 give (900 -
                    ' 30 - 500 - 140) \ 60 = 3 thumbnails.
                    Me.fileArtworkDisplayCount = (Me.closeRect.X - Display.DpiScaledPx(30) - rightEdge - Display.GetDpiScaledWidth(140)) \ Me.fileArtworkThumbSpan
                    ' The count is raised to at least 1 and then capped at the number of
                    ' thumbnails. With no thumbnails it ends at 0, and the bounds array below is
                    ' empty.
                    If Me.fileArtworkDisplayCount < 1 Then
                        Me.fileArtworkDisplayCount = 1
                    End If
                    If Me.fileArtworkDisplayCount > Me.fileArtworkThumbs.Count Then
                        Me.fileArtworkDisplayCount = Me.fileArtworkThumbs.Count
                    End If
                    ' The start index is pulled back so the visible window stays inside the list.
                    ' Example: 5 thumbnails, count 3 and start 4 give start 2.
                    If Me.fileArtworkStartIndex + Me.fileArtworkDisplayCount > Me.fileArtworkThumbs.Count Then
                        Me.fileArtworkStartIndex = Me.fileArtworkThumbs.Count - Me.fileArtworkDisplayCount
                    End If
                    Me.fileArtworkThumbBounds = New Rectangle(Me.fileArtworkDisplayCount - 1) {}
                    ' A Graphics is created from the parent, used to repaint the whole panel
                    ' immediately, and disposed afterwards.
                    Using panelGraphics As Graphics = Me.parent.CreateGraphics()
                        Me.DrawPanel(panelGraphics, Nothing)
                    End Using
                End Sub

            End Class
        End Class
    End Class
End Class
