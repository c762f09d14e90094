' Renders and hit-tests the track rows of the expanded album panel and tracks which row is
' playing, hovered or clipped. Cells holds the rows in order, and each is either a header (no
' File) or a track. Cell bounds are stored relative to the track area, and GetAdjustedBounds
' shifts them by Area.Y plus artistPanelHeight into parent coordinates for hit tests and
' invalidation. parentFiles is split into albums by runs of equal album id, and the artist strip's
' picture columns are counted the same way. DrawTrack sets each cell's Clipped flag, and
' OnMouseMove reads it to arm the hover tooltip timer.
Imports System.Drawing.Drawing2D
Imports MusicBee.Settings

Partial Friend NotInheritable Class MusicBeeMain
    Inherits Controls.Form
    Implements MusicBeeParentWindow, IHeaderPanel, IMessageFilter

    Partial Private Class MediaArtworkPanel
        Inherits Win32Control
        Implements IMediaFileGrid, ISelectablePanel, IMainMediaFilePanel, IMessageFilter

        Partial Private Class PicturesDisplayPanel
            Inherits Controls.Panel
            Implements ISelectablePanel

            Partial Private Class ExpandedAlbumPanel

                ''' <summary>
                ''' Draws one cell. A header cell gets only its text and returns a zero-size
                ''' rectangle at the cell origin. A track row is laid out left to right: number or
                ''' speaker icon, title with an optional genre icon or colour block, an optional
                ''' second line, stars, love/ban icon and duration. It returns the full title
                ''' rectangle. The clear flag forces a background repaint, and selected rows always
                ''' repaint.
                ''' </summary>
                Private Function DrawTrack(g As Graphics, index As Integer, Optional clear As Boolean = False) As Rectangle
                    Dim fgColor = Me.fg
                    Dim bgColor = Me.bg
                    Dim rect = Cells(index).Bounds
                    ' Keeps 15 scaled pixels free on the right, so every later width taken from
                    ' rect.Right stays clear of that strip.
                    rect.Width -= Display.DpiScaledPx(15)
                    ' Above 110 percent scaling, text is drawn one pixel higher through y; icons
                    ' and stars keep using rect.Y.
                    Dim raiseOnePixel = (Display.DpiScale > 1.1)
                    Dim y = If(raiseOnePixel, rect.Y - 1, rect.Y)

                    '*** draw background

                    Dim selected = SelectedIndices.Contains(index)
                    Dim clearBg = clear

                    ' A selected row takes the highlight colours when the parent has focus and the
                    ' lowlight colours otherwise, and its background is always repainted.
                    If selected Then
                        If Not parent.Focused Then
                            bgColor = selectedLowlightBg
                            fgColor = selectedLowlightFg
                        Else
                            bgColor = selectedHighlightBg
                            fgColor = selectedHighlightFg
                        End If
                        clearBg = True
                    End If

                    Dim trackLeft As Integer 'The start of the track name
                    If clearBg Then
                        'clean area
                        Dim clearRect = New Rectangle(rect.X - Display.DpiScaledPx(5), rect.Y - 2, rect.Width - Display.DpiScaledPx(27), rect.Height - 2)
                        ' With sub headers, rows are indented by a font-scaled 10, so the cleared
                        ' area moves right by that much while its right edge stays put.
                        If PanelConfiguration.ArtworkPanel.ExpandedPanel.SubHeader Then
                            clearRect.X += Display.GetFontScaledWidth(10)
                            clearRect.Width -= Display.GetFontScaledWidth(10)
                        End If
                        If useSolidBg OrElse selected Then
                            Using brush = New SolidBrush(bgColor)
                                ' One fill is widened a pixel sideways and one a pixel vertically,
                                ' so together they cover the row except the four outer corner
                                ' pixels, giving slightly cut corners.
                                g.FillRectangle(brush, Rectangle.Inflate(clearRect, 1, 0))
                                g.FillRectangle(brush, Rectangle.Inflate(clearRect, 0, 1))
                            End Using
                        Else
                            ' Without a solid background, the matching strip of backgroundBuffer
                            ' is copied back over the row. The source is 32 scaled px wider than
                            ' the clear area and inflated by one pixel. Without a sub header, the
                            ' destination point equals that source rectangle's corner, so the
                            ' backdrop lands in place.
                            Dim backdropRect = clearRect
                            backdropRect.Width += Display.DpiScaledPx(32)
                            g.DrawImage(backgroundBuffer, rect.X - Display.DpiScaledPx(5) - 1, rect.Y - 3, Rectangle.Inflate(backdropRect, 1, 1), GraphicsUnit.Pixel)
                        End If

                    End If

                    Dim file = Cells(index).File
                    ' A cell with no file is a header; it draws its text if it has any and returns
                    ' an empty-sized rectangle, so callers get no title area.
                    If file Is Nothing Then
                        If Cells(index).Header IsNot Nothing Then
                            ' The header box starts 8 scaled px left and 3 px down. Its height
                            ' shrinks by the gap between the sub header font and the BigItalicBold
                            ' font, plus 3 px.
                            TextRenderer.DrawText(g, Cells(index).Header, subHeaderFont,
                                                  New Rectangle(rect.X - Display.DpiScaledPx(8), rect.Y + Display.DpiScaledPx(3), rect.Width - Display.DpiScaledPx(45), rect.Height - (Display.GetFontHeight(subHeaderFont) - Display.GetFontHeight(Fonts.BigItalicBold)) - Display.DpiScaledPx(3)),
                                                  fgColor, TextFormatFlags.NoPrefix Or TextFormatFlags.EndEllipsis)
                        End If

                        Return New Rectangle(rect.X, rect.Y, 0, 0)
                    End If

                    ' Rows with a second line lift the first line one more scaled pixel.
                    If Cells(index).ExtraRowDisplayed Then y -= Display.DpiScaledPx(1)

                    '*** End drawing background

                    Dim showIcon = Array.IndexOf(MusicBee.Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.ExtraFields, Media.TagCode.Genre) <> -1

                    ' check for a genre color
                    '*** get genre color
                    Dim iconColor = Color.Empty
                    Dim iconBitmap As Win32.SynchronisedBitmap = Nothing
                    ' Genre marking applies only when Genre is among the extra fields. The first
                    ' active rule whose filter matches decides alone: its icon if it names an icon
                    ' file, otherwise its colour, which may be empty.
                    If showIcon Then
                        For i = 0 To HighlightingRulesManager.ActiveFileRules.Length - 1
                            Dim rule = HighlightingRulesManager.ActiveFileRules(i)

                            If rule.Filter.Compare(file) Then
                                If Not String.IsNullOrEmpty(rule.IconFilename) Then
                                    iconBitmap = rule.Icon
                                    Exit For
                                End If

                                iconColor = rule.Color
                                Exit For
                            End If
                        Next
                    End If

                    '*** draw track no
                    trackLeft = rect.X
                    ' The number column starts at the cell's left edge, indented by a font-scaled
                    ' 10 under sub headers.
                    If PanelConfiguration.ArtworkPanel.ExpandedPanel.SubHeader Then
                        trackLeft += Display.GetFontScaledWidth(10)
                    End If
                    Dim trackNoWidth = Display.GetFontScaledWidth(23)
                    ' The speaker icon is vertically centred within the first-line font height.
                    Dim playIconLocation = New Point(trackLeft + Display.DpiScaledPx(2), rect.Y + 1 + (line1FontHeight - Display.IconSize) \ 2)
                    ' The playing row shows a speaker icon instead of its number, in the same
                    ' colour its text would use. The icon is drawn into speakerDrawingBuffer,
                    ' cleared to transparent first so no earlier icon remains. Its state depends
                    ' on whether playback is paused.
                    If index = currentPlayingIndex Then
                        Dim playIconColor As Color
                        If Not SelectedIndices.Contains(index) Then
                            playIconColor = fgColor
                        Else
                            playIconColor = If(parent.Focused, selectedHighlightFg, selectedLowlightFg)
                        End If
                        Using bufferGraphics = Graphics.FromImage(speakerDrawingBuffer)
                            bufferGraphics.Clear(Color.Transparent)
                            ImageGenerator.DrawSpeakerIcon(bufferGraphics, New Point(0, 0), playIconColor, Media.Player.PlayState <> Media.PlayState.Paused, 1.33F)
                        End Using
                        g.DrawImage(speakerDrawingBuffer, playIconLocation)
                    Else
                        ' The number box is 8 font-scaled px wider than the column, so a long
                        ' number can run into the gap that follows.
                        TextRenderer.DrawText(g, file(Media.TagCode.TrackNo), line1Font, New Rectangle(trackLeft, y, trackNoWidth + Display.GetFontScaledWidth(8), rect.Height), fgColor, TextFormatFlags.NoPrefix Or TextFormatFlags.EndEllipsis)
                    End If
                    ' The title starts after the number column plus a 4 scaled px gap.
                    trackLeft += trackNoWidth + Display.DpiScaledPx(4)

                    '*** end draw track no

                    Dim loveWidth = 0
                    Dim ratingWidth = 0
                    If PanelConfiguration.ArtworkPanel.ExpandedPanel.ShowTrackLove Then
                        ' The 23 scaled px love column is dropped only when the track has no
                        ' love/ban value, is unselected, has no genre colour and ratings are
                        ' hidden. A rule that supplies an icon leaves iconColor empty.
                        loveWidth = If(file(Media.TagCode.RatingLoveBan).Length = 0 AndAlso Not selected AndAlso iconColor.IsEmpty AndAlso Not PanelConfiguration.ArtworkPanel.ExpandedPanel.ShowTrackRating, 0, Display.DpiScaledPx(23))
                    End If
                    If PanelConfiguration.ArtworkPanel.ExpandedPanel.ShowTrackRating Then
                        ' The rating column is StarRating.FixedSize.Width plus 10 scaled px. It is
                        ' dropped only for an unrated (negative) track that is unselected and has
                        ' no genre colour.
                        ratingWidth = If(file.Rating < 0 AndAlso Not selected AndAlso iconColor.IsEmpty, 0, StarRating.FixedSize.Width + Display.DpiScaledPx(10))
                    End If

                    'what size do we assign to the track name?
                    Dim unusedWidth = rect.Right - trackLeft - ratingWidth - loveWidth - Display.DpiScaledPx(98)
                    Dim defaultFontWidth = CInt(160.0F * Display.DpiScale)
                    Dim adjustedFontWidth = unusedWidth * defaultFontWidth \ defaultFontWidth
                    ' The title width is what remains after the rating and love columns and 98
                    ' scaled px for the duration. At scale 1 with rect.Right 600, trackLeft 40,
                    ' rating 90 and love 23, it is 600-40-90-23-98 = 349.
                    Dim titleRect = New Rectangle(trackLeft, y, adjustedFontWidth, line1FontHeight)

                    'genre block width
                    Dim line1Rect = titleRect
                    ' Only the drawn title box shrinks, by IconSize plus 6 for an icon or 16
                    ' scaled px for a colour block. titleRect keeps its full width and is what is
                    ' returned.
                    If iconBitmap IsNot Nothing Then
                        line1Rect.Width -= Display.IconSize + Display.DpiScaledPx(6)
                    ElseIf Not iconColor.IsEmpty Then
                        line1Rect.Width -= Display.DpiScaledPx(16)
                    End If

                    ' Uses the configured title field and falls back to DerivedTitle when it is
                    ' empty.
                    Dim text = file(MusicBee.Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.TitleField)
                    If text.Length = 0 Then text = file.DerivedTitle
                    Dim textWidth = TextRenderer.MeasureText(g, text, line1Font, line1Rect.Size, TextFormatFlags.NoPrefix).Width
                    ' Clipped records whether the measured title is wider than its box.
                    ' OnMouseMove uses it to decide whether a hover tooltip is needed.
                    Cells(index).Clipped = textWidth > line1Rect.Width
                    TextRenderer.DrawText(g, text, line1Font, line1Rect, fgColor, TextFormatFlags.NoPrefix Or TextFormatFlags.EndEllipsis)

                    'genre block
                    If iconBitmap IsNot Nothing Then
                        ' The icon sits 3 scaled px right of the title box, vertically centred on
                        ' it.
                        iconBitmap.Render(g, New Rectangle(line1Rect.Right + Display.DpiScaledPx(3), line1Rect.Y + (line1Rect.Height - Display.IconSize) \ 2, Display.IconSize, Display.IconSize))
                    ElseIf Not iconColor.IsEmpty Then
                        ' The colour block is 8 scaled px wide and inset 2 scaled px top and
                        ' bottom.
                        Dim genreRect = New Rectangle(line1Rect.Right + 3, line1Rect.Y + Display.DpiScaledPx(2), Display.DpiScaledPx(8), line1Rect.Height - Display.DpiScaledPx(4))
                        Using brush = New SolidBrush(iconColor)
                            g.FillRectangle(brush, genreRect)
                        End Using
                        ' Offset and antialiasing are switched off so the one-pixel outline lands
                        ' on whole pixels; width and height lose one because DrawRectangle covers
                        ' one extra pixel. Afterwards they are set to Half and AntiAlias, whatever
                        ' they were before.
                        g.PixelOffsetMode = PixelOffsetMode.None
                        g.SmoothingMode = SmoothingMode.None
                        Using p = New Pen(ColorElement.GetMidColor(iconColor, fgColor, 0.66))
                            g.DrawRectangle(p, New Rectangle(genreRect.X, genreRect.Y, genreRect.Width - 1, genreRect.Height - 1))
                        End Using
                        g.PixelOffsetMode = PixelOffsetMode.Half
                        g.SmoothingMode = SmoothingMode.AntiAlias
                    End If

                    ' The second line is the artist, if ShowArtist is set, followed by each
                    ' non-empty extra field joined with ";  ". For example, artist "A", genre
                    ' "Rock" and an empty year give "A;  Rock". An all-empty line is not drawn.
                    If Cells(index).ExtraRowDisplayed Then
                        Dim line2Text = If(Cells(index).ShowArtist, file(Media.TagCode.Artist), "")
                        For i = 0 To MusicBee.Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.ExtraFields.Length - 1
                            Dim extraField = MusicBee.Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.ExtraFields(i)
                            Dim fieldValue = file(extraField)
                            If fieldValue.Length > 0 Then
                                If line2Text.Length > 0 Then line2Text &= ";  "
                                line2Text &= fieldValue
                            End If
                        Next
                        If line2Text.Length > 0 Then
                            ' It sits two pixels below the first line and runs to 65 scaled px
                            ' short of the right edge, in a colour halfway between foreground and
                            ' background.
                            TextRenderer.DrawText(g, line2Text, line2Font, New Rectangle(trackLeft + 1, y + line1FontHeight + 2, rect.Right - trackLeft - 1 - Display.DpiScaledPx(65), line2FontHeight), ColorElement.GetMidColor(fgColor, bgColor, 0.5), TextFormatFlags.NoPrefix Or TextFormatFlags.EndEllipsis)
                        End If
                    End If

                    ' Skips the whole title area, so the extras start at rect.Right minus the
                    ' rating and love columns minus 98 on every row, keeping the columns aligned.
                    trackLeft += unusedWidth

                    '*** draw extras

                    '[rating]
                    Dim offsetFromCenter = Display.DpiScaledPx(3) - If(line1FontHeight >= Display.IconSize, 1, 4)
                    ' Stars are centred on the first line with a small offset that depends on
                    ' whether the font is at least icon height. The rating is divided by 20 for
                    ' the star count, so 60 gives 3.0.
                    If ratingWidth > 0 Then
                        Dim ratingColor As New ColorElement()
                        ' The star colours are two mixes of foreground and background at different
                        ' ratios.
                        ratingColor.ForeColor = ColorElement.GetMidColor(fgColor, bgColor, 0.9)
                        ratingColor.ForeColor2 = ColorElement.GetMidColor(fgColor, bgColor, 0.3)
                        StarRating.DrawStars(g, New Point(trackLeft, rect.Y + (line1FontHeight - StarRating.FixedSize.Height + offsetFromCenter) \ 2), ratingColor, file.Rating / 20.0, selected)
                        trackLeft += ratingWidth
                    End If

                    '[love]
                    If loveWidth > 0 Then
                        Dim icon As Bitmap
                        Dim loveMask As Color
                        ' "L" draws the love icon, tinted toward the text colour. "B" draws the
                        ' ban icon, more faded on selected rows. No value draws a faded love icon
                        ' only on selected rows; unselected rows get an empty mask and draw
                        ' nothing.
                        Select Case file(Media.TagCode.RatingLoveBan)
                            Case "L"
                                icon = loveImage
                                loveMask = If(Not selected, ColorElement.GetMidColor(fgColor, bgColor, 0.8), (If(parent.Focused, selectedHighlightFg, selectedLowlightFg)))
                            Case "B"
                                icon = banImage
                                loveMask = If(Not selected, ColorElement.GetMidColor(fgColor, bgColor, 0.8), (If(parent.Focused, ColorElement.GetMidColor(selectedHighlightFg, selectedHighlightBg, 0.33), ColorElement.GetMidColor(selectedLowlightFg, selectedLowlightBg, 0.33))))
                            Case Else 'none
                                icon = loveImage
                                loveMask = If(Not selected, Color.Empty, (If(parent.Focused, ColorElement.GetMidColor(selectedHighlightFg, selectedHighlightBg, 0.33), ColorElement.GetMidColor(selectedLowlightFg, selectedLowlightBg, 0.33))))
                        End Select
                        If Not loveMask.IsEmpty Then
                            ' The shared bitmap is recoloured before every draw, so each row
                            ' applies its own tint rather than the previous row's.
                            ImagingHelper.RemapColors(icon, loveMask, True)
                            g.DrawImage(icon, New Point(trackLeft + Display.DpiScaledPx(3), rect.Y + (line1FontHeight - Display.IconSize + offsetFromCenter) \ 2))
                        End If

                        ' The column is skipped even when nothing was drawn, so the duration stays
                        ' aligned.
                        trackLeft += loveWidth
                    End If

                    '[time]
                    TextRenderer.DrawText(g, file.DurationAdjusted.ToString(), line1Font, New Rectangle(trackLeft, y, Display.DpiScaledPx(65), rect.Height), fgColor, TextFormatFlags.NoPrefix Or TextFormatFlags.EndEllipsis Or TextFormatFlags.Right)

                    '*** end draw extras

                    Return titleRect
                End Function

                ''' <summary>
                ''' Only selected rows look different with and without focus, so nothing is redrawn
                ''' when nothing is selected.
                ''' </summary>
                Public Sub DrawFocusChanged()
                    If SelectedIndices.Count > 0 Then RedrawTracks()
                End Sub

                ''' <summary>
                ''' Finds the playing row again. With gotoTrack and a row found, it selects that
                ''' row; otherwise it redraws only if the playing row moved or forceRepaint is set.
                ''' </summary>
                Public Sub SetPlayingTrack(file As Media.MediaFile, forceRepaint As Boolean, gotoTrack As Boolean)
                    Dim oldIndex = currentPlayingIndex
                    SetPlayingTrackIndex(file)
                    If gotoTrack AndAlso currentPlayingIndex <> -1 Then
                        SelectTrack(currentPlayingIndex, SelectionType.One, True)
                    ElseIf currentPlayingIndex <> oldIndex OrElse forceRepaint Then
                        RedrawTracks()
                    End If
                End Sub

                ''' <summary>
                ''' Resets to -1 first, so a null file or playback that has not started clears the
                ''' marker. The first track cell matching both FileId and TrackNo wins, and header
                ''' cells are skipped.
                ''' </summary>
                Private Sub SetPlayingTrackIndex(file As Media.MediaFile)
                    currentPlayingIndex = -1
                    If file Is Nothing OrElse Not Media.Player.PlayHasStarted Then Return
                    Dim fileId = file.FileId
                    Dim trackNo = file.TrackNo
                    For i = 0 To Cells.Length - 1
                        Dim cellFile As Media.MediaFile = Cells(i).File
                        If cellFile IsNot Nothing AndAlso cellFile.FileId = fileId AndAlso cellFile.TrackNo = trackNo Then
                            currentPlayingIndex = i
                            Exit For
                        End If
                    Next
                End Sub

                ''' <summary>
                ''' Sets the button bounds only when the pointer is over an album picture and the
                ''' click-to-play setting is on; otherwise the caller's bounds stay as they were.
                ''' The picture column is albumIndex minus the scroll offset. With margin 10, size
                ''' 100, spacing 8, albumIndex 3 and offset 1, x = 10 + 2*108 = 226. The button sits
                ''' in the picture's bottom-right corner, inset 6 scaled px.
                ''' </summary>
                Public Sub SetAlbumPlayButtonState(pt As Point, ByRef albumPlayButtonBounds As Rectangle, ByRef playButtonIsCurrent As Boolean)
                    playButtonIsCurrent = False
                    Dim albumIndex = GetAlbumPictureAtPoint(pt)
                    If albumIndex <> -1 AndAlso PlayerSettings.ShowClickToPlayButton Then
                        Dim r = New Rectangle(artistPanelLeftMargin + (albumIndex - artistPanelScrollOffset) * (artistPanelPictureSize + artistPanelColumnSpacing), Area.Y + artistPanelTopMargin, artistPanelPictureSize, artistPanelPictureSize)
                        albumPlayButtonBounds = New Rectangle(r.Right - albumPlayButton.Width - Display.DpiScaledPx(6), r.Bottom - albumPlayButton.Height - Display.DpiScaledPx(6), albumPlayButton.Width, albumPlayButton.Height)

                        ' The button counts as current only when the album's first file shares its
                        ' AlbumUniqueId with the playing media.
                        If Media.Player.CurrentMedia Is Nothing Then Return
                        Dim index = GetFirstAlbumFileIndex(albumIndex)
                        If index <> -1 AndAlso parentFiles(index).AlbumUniqueId = Media.Player.CurrentMedia.AlbumUniqueId Then
                            playButtonIsCurrent = True
                        End If
                    End If
                End Sub

                ''' <summary>
                ''' Counts runs of equal album id through parentFiles in order. Files without an
                ''' album get id 0, so a run of them forms one group. Long.MaxValue as the start
                ''' makes the first file always open group 1. For ids A,A,B,0,0, albumIndex 2
                ''' returns 3. Fewer groups return -1.
                ''' </summary>
                Private Function GetFirstAlbumFileIndex(albumIndex As Integer) As Integer
                    If albumIndex = -1 Then Return -1
                    Dim lastAlbumId = Long.MaxValue
                    Dim currentGroup = 0
                    For i As Integer = 0 To parentFiles.Length - 1
                        Dim file = parentFiles(i)
                        Dim currentAlbumId = (If(Not file.AlbumHasValue, 0L, file.AlbumUniqueId))
                        If currentAlbumId <> lastAlbumId Then
                            lastAlbumId = currentAlbumId
                            currentGroup += 1
                        End If
                        If currentGroup - 1 = albumIndex Then
                            Return i
                        End If
                    Next
                    Return -1
                End Function

                ''' <summary>
                ''' The selection is cleared even when the click then returns early on a miss or on
                ''' the album already clicked.
                ''' </summary>
                Public Sub SelectAlbumAtPoint(pt As Point)
                    SelectedIndices.Clear()
                    Dim albumIndex = GetAlbumPictureAtPoint(pt)
                    If albumIndex = -1 OrElse albumIndex = ArtistPanelClickedAlbumIndex Then Return
                    ArtistPanelClickedAlbumIndex = albumIndex
                    Dim list = New List(Of Media.MediaFile)()
                    Dim firstFileIndex = GetFirstAlbumFileIndex(albumIndex)
                    ' Collects the contiguous run that starts at the album's first file while
                    ' AlbumUniqueId matches. If the album is not found, Files becomes empty.
                    If firstFileIndex <> -1 Then
                        Dim file = parentFiles(firstFileIndex)
                        Dim albumUniqueId = file.AlbumUniqueId
                        list.Add(file)
                        For i As Integer = (firstFileIndex + 1) To parentFiles.Length - 1
                            file = parentFiles(i)
                            If file.AlbumUniqueId <> albumUniqueId Then Exit For
                            list.Add(file)
                        Next
                    End If
                    Files = list.ToArray()
                End Sub

                ''' <summary>
                ''' Rectangle is a structure passed by value, so only the local copy moves into
                ''' parent coordinates.
                ''' </summary>
                Private Function GetAdjustedBounds(rect As Rectangle) As Rectangle
                    rect.Y += Area.Y + artistPanelHeight
                    Return rect
                End Function

                ''' <summary>
                ''' The first cell containing the point decides: its index if it is a header, -1 if
                ''' it is a track.
                ''' </summary>
                Public Function GetHeaderIndexAtPoint(pt As Point) As Integer
                    If Cells Is Nothing Then Return -1
                    For i = 0 To Cells.Length - 1
                        If GetAdjustedBounds(Cells(i).Bounds).Contains(pt) Then
                            Return If(Cells(i).Header Is Nothing, -1, i)
                        End If
                    Next
                    Return -1
                End Function

                ''' <summary>
                ''' Mirrors GetHeaderIndexAtPoint but returns the index only for track cells.
                ''' </summary>
                Public Function GetTrackIndexAtPoint(pt As Point) As Integer
                    If Cells Is Nothing Then Return -1
                    For i = 0 To Cells.Length - 1
                        If GetAdjustedBounds(Cells(i).Bounds).Contains(pt) Then
                            Return If(Cells(i).File Is Nothing, -1, i)
                        End If
                    Next
                    Return -1
                End Function

                ''' <summary>
                ''' Converts a cell index to a position in Files by subtracting the headers up to
                ''' and including it. For cells H,T,T,H,T, index 4 gives 4-2 = 2. Equal counts mean
                ''' there are no headers, and an index past the cells gives -1.
                ''' </summary>
                Public Function GetTrackAtIndex(index As Integer) As Integer
                    If Cells.Length = Files.Length Then Return index

                    Dim numHeaders = 0
                    For i = 0 To Cells.Length - 1
                        If Cells(i).File Is Nothing Then numHeaders += 1
                        If i = index Then Return index - numHeaders
                    Next

                    Return -1
                End Function

                Public ReadOnly Property ArtistPanelAlbumsArea As Rectangle
                    Get
                        ' Empty while the artist panel is hidden, so every album hit test misses.
                        ' Otherwise it is one picture high and runs from the left margin to the
                        ' area's right edge.
                        Return If(ArtistPanelShown, New Rectangle(artistPanelLeftMargin, Area.Y + artistPanelTopMargin, Area.Width - artistPanelLeftMargin, artistPanelPictureSize), Rectangle.Empty)
                    End Get
                End Property

                Public Function GetAlbumPictureAtPoint(pt As Point) As Integer
                    If ArtistPanelAlbumsArea.Contains(pt) Then
                        ' The column is the x offset divided by the picture-plus-spacing pitch,
                        ' plus the scroll offset. With margin 10, size 100 and spacing 8, x = 230
                        ' gives column 2 with remainder 4, a hit, while x = 330 leaves remainder
                        ' 104, inside the gap, so it misses.
                        Dim index = artistPanelScrollOffset + (pt.X - artistPanelLeftMargin) \ (artistPanelPictureSize + artistPanelColumnSpacing)
                        If (pt.X - artistPanelLeftMargin) Mod (artistPanelPictureSize + artistPanelColumnSpacing) < artistPanelPictureSize Then
                            ' Columns past the last album picture also miss.
                            If index < artistPanelHeaderFiles.Count Then Return index
                        End If
                    End If
                    Return -1
                End Function

                Public Sub OnMouseMove(e As MouseEventArgs)
                    'artist scroll buttons
                    If ArtistPanelShown Then
                        ' Scroll button rectangles are stored relative to the area. The buttons
                        ' are redrawn only when the hovered button changes: 0 left, 1 right, -1
                        ' none.
                        Dim scrollButtonHighlightIndex As Integer = -1
                        Dim r = artistPanelScrollLeftRect
                        r.Y += Area.Y
                        If r.Contains(e.Location) Then
                            scrollButtonHighlightIndex = 0
                        Else
                            r = artistPanelScrollRightRect
                            r.Y += Area.Y
                            If r.Contains(e.Location) Then scrollButtonHighlightIndex = 1
                        End If
                        If scrollButtonHighlightIndex <> artistPanelScrollButtonHighlightIndex Then
                            artistPanelScrollButtonHighlightIndex = scrollButtonHighlightIndex
                            Using g = parent.CreateGraphics()
                                DrawArtistPanelScrollButtons(g, True, Area.Y)
                            End Using
                        End If
                    End If

                    'offset for the artist panel
                    If Not ArtistPanelShown OrElse artistPanelShowAlbum Then

                        'album rating
                        Dim rect = GetAdjustedBounds(albumRatingRect)

                        ' The album rating reacts only when track ratings are shown and album
                        ' ratings are not auto-calculated. Its hover zone extends 8 px on every
                        ' side.
                        If PanelConfiguration.ArtworkPanel.ExpandedPanel.ShowTrackRating AndAlso Not TaggingSettings.MetaData.AutoCalcAlbumRatings Then
                            If Rectangle.Inflate(rect, 8, 8).Contains(e.Location) OrElse albumRatingActive Then

                                Using g = parent.CreateGraphics()
                                    Dim action = New MethodInvoker(Sub()
                                                                       DrawAlbumRating(g, albumFile, rect, albumRatingActive)
                                                                   End Sub)

                                    'mouse enter
                                    If Rectangle.Inflate(rect, 8, 8).Contains(e.Location) Then
                                        ' Redraws once on entering and once on leaving, not on
                                        ' every move. The lambda reads albumRatingActive when
                                        ' called, after the flag has changed.
                                        If Not albumRatingActive Then
                                            albumRatingActive = True
                                            action()
                                        End If

                                        'mouse leave
                                    ElseIf albumRatingActive Then
                                        albumRatingActive = False
                                        action()
                                    End If
                                End Using
                            End If
                        End If
                    End If

                    'cleanup for tooltip (if already visible)
                    If hoverToolTip.Tag IsNot Nothing AndAlso Control.MousePosition <> mouseHoverLastPos Then
                        ' A visible tooltip is hidden once the cursor leaves the screen position
                        ' where the timer was armed.
                        hoverToolTip.Tag = Nothing
                        hoverToolTip.Hide(parent)
                    End If

                    'tooltip for clipped tracks
                    mouseHoverTimer.Stop()
                    Dim i = GetTrackIndexAtPoint(e.Location)
                    If i <> -1 AndAlso Cells(i).File Is Nothing Then i = -1

                    ' The old and new hovered rows are both invalidated, so each repaints with or
                    ' without the hover look.
                    If i <> mouseOverTrackIndex Then
                        If mouseOverTrackIndex <> -1 Then
                            parent.Invalidate(GetAdjustedBounds(Cells(mouseOverTrackIndex).Bounds))
                        End If

                        mouseOverTrackIndex = i
                        If mouseOverTrackIndex <> -1 Then
                            parent.Invalidate(GetAdjustedBounds(Cells(mouseOverTrackIndex).Bounds))
                        End If
                    End If

                    ' Only a clipped title arms the timer, and stopping it above makes every move
                    ' restart the wait. The index and screen position are stored for the tooltip.
                    If i <> -1 AndAlso Cells(i).Clipped Then
                        mouseHoverLastTrackIndex = i
                        mouseHoverLastPos = Control.MousePosition
                        mouseHoverTimer.Start()
                    End If

                    'album artist link
                    Dim albumArtistBounds = albumArtistRect
                    ' The cursor is switched only between Default and Hand, so any other cursor
                    ' set elsewhere is left unchanged.
                    albumArtistBounds.Y += Area.Y
                    If albumArtistBounds.Contains(e.Location) Then
                        'link cursor
                        If parent.Cursor Is Cursors.Default Then parent.Cursor = Cursors.Hand
                    Else
                        If parent.Cursor Is Cursors.Hand Then parent.Cursor = Cursors.Default
                    End If

                End Sub

            End Class

        End Class

    End Class


End Class
