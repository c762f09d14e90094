' Builds and paints the expanded album panel that opens under a picture in the artwork view.
' SetTracks turns a file list into an ordered array of cells with disc separators and sub-headers,
' and GetAlbumSelectedFiles splits a file list into one header file per album plus the files of
' one chosen album. SetColors fills the bg, fg, fg2 and selection color fields, which DrawPanel,
' DrawAlbumThumbs, DrawAlbumRating and the track drawing read, so it has to run before they paint.
' DrawPanel stacks the artist strip above the album area and draws their pointers, while
' RedrawTracks repaints only the track cells and pushes that image straight to the parent's
' surface.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports MusicBee.Media
Imports MusicBee.Settings

Partial Friend NotInheritable Class MusicBeeMain
    Inherits MusicBee.Controls.Form
    Implements MusicBeeParentWindow, IHeaderPanel, IMessageFilter

#Region "Classes"

    Partial Private Class MediaArtworkPanel
        Inherits Win32Control
        Implements IMainMediaFilePanel, IMediaFileGrid, ISelectablePanel, IMessageFilter

        Partial Private Class PicturesDisplayPanel
            Inherits MusicBee.Controls.Panel
            Implements ISelectablePanel

            Partial Private Class ExpandedAlbumPanel

                ''' <summary>
                ''' Orders Files as given, or through GetAlbumSortedFiles when the artist strip is
                ''' shown, then builds one cell per file with extra separator and sub-header cells
                ''' between them, and finally clamps the existing selection to the new cell count.
                ''' </summary>
                Private Sub SetTracks(ByVal tracks As List(Of MediaFile), ByVal albumOnly As Boolean)
                    If Not ArtistPanelShown Then
                        Files = tracks.ToArray
                    Else
                        Files = GetAlbumSortedFiles(tracks)
                    End If
                    If Not albumOnly Then
                        ' Only a full load records the array in parentFiles; an album-only load
                        ' leaves parentFiles on the earlier array and sorts the new Files in place
                        ' instead.
                        parentFiles = Files
                    Else
                        Array.Sort(Files, New AlbumTrackComparer(DirectCast(Files, IList(Of MediaFile)), New TagCode() {}))
                    End If

                    Dim newCells As New List(Of ExpandedPanelCell)
                    ' Starting at Nothing means the first file never gets a separator. A separator
                    ' goes before each file whose DiscNo differs from the file that opened the
                    ' current disc group, so discs 1,1,2,2 give file, file, separator, file, file.
                    Dim previousDiscGroupFile As MediaFile = Nothing
                    ' Nothing means no sub-header has been emitted yet, so leading files with an
                    ' empty value get no header. Values "", "A", "a", "" give no header, then "A",
                    ' then nothing (the match ignores case), then an empty header once a header
                    ' has been shown.
                    Dim previousSubHeaderValue As String = Nothing
                    Dim subHeaderTagCode As TagCode = PanelConfiguration.ArtworkPanel.ExpandedPanel.SubHeader
                    For i As Integer = 0 To Files.Length - 1
                        Dim file As MediaFile = Files(i)
                        If previousDiscGroupFile Is Nothing Then
                            previousDiscGroupFile = file
                        Else
                            If file.DiscNo <> previousDiscGroupFile.DiscNo Then
                                newCells.Add(New ExpandedPanelCell(Nothing, ExpandedCellType.DiscSeparator))
                                previousDiscGroupFile = file
                            End If
                        End If

                        If subHeaderTagCode <> TagCode.None Then
                            Dim subHeaderValue As String = file(subHeaderTagCode)
                            If subHeaderValue.Length > 0 OrElse previousSubHeaderValue IsNot Nothing Then
                                If String.Compare(subHeaderValue, previousSubHeaderValue, StringComparison.OrdinalIgnoreCase) <> 0 Then
                                    previousSubHeaderValue = subHeaderValue
                                    newCells.Add(New ExpandedPanelCell(subHeaderValue, ExpandedCellType.SubHeader))
                                End If
                            End If
                        End If

                        ' Every file gets exactly one cell, whatever separator or sub-header cells
                        ' were added before it.
                        newCells.Add(New ExpandedPanelCell(file, albumArtist))

                    Next

                    Me.Cells = newCells.ToArray

                    ' The clamp uses the Cells array as it stands now, after the new cells have
                    ' been assigned. Indices that clamp to the same value are kept
                    ' once.
                    If Me.SelectedIndices.Count > 0 Then
                        Dim newSelectedIndices As New List(Of Integer)
                        For Each selectedIndex As Integer In Me.SelectedIndices
                            ' With 5 cells and selected indices {2, 7, 9}, the result is {2, 4}:
                            ' both 7 and 9 clamp to 4, and the duplicate is dropped.
                            If selectedIndex >= Me.Cells.Length Then selectedIndex = Me.Cells.Length - 1
                            If Not newSelectedIndices.Contains(selectedIndex) Then _
                                newSelectedIndices.Add(selectedIndex)
                        Next
                        Me.SelectedIndices = newSelectedIndices
                    End If
                End Sub

                ''' <summary>
                ''' Walks sourceFiles in order and counts a new album each time AlbumUniqueId
                ''' differs from the previous file, with files that have no album value counted
                ''' under id 0. The first file of each run goes to artistPanelHeaderFiles, and every
                ''' file in the run whose zero-based ordinal equals albumIndex goes to
                ''' selectedAlbumFiles, so an album split into two runs is counted twice.
                ''' </summary>
                Private Sub GetAlbumSelectedFiles(ByVal albumIndex As Integer, ByVal sourceFiles() As MediaFile, _
                                                  ByRef artistPanelHeaderFiles As List(Of MediaFile), ByRef selectedAlbumFiles As List(Of MediaFile))
                    ' Long.MaxValue acts as a sentinel so that the first file starts album number
                    ' one.
                    Dim lastAlbumUniqueId As Long = Long.MaxValue
                    artistPanelHeaderFiles = New List(Of MediaFile)
                    selectedAlbumFiles = New List(Of MediaFile)
                    Dim albumCount As Integer = 0
                    For Each file As MediaFile In sourceFiles
                        Dim albumUniqueId As Long = If(file.AlbumHasValue, file.AlbumUniqueId, 0)
                        If albumUniqueId <> lastAlbumUniqueId Then
                            lastAlbumUniqueId = albumUniqueId
                            albumCount += 1
                            artistPanelHeaderFiles.Add(file)
                        End If
                        ' For ids 5,5,8,0,0 and albumIndex 1, the headers are files 0, 2 and 3,
                        ' and only file 2 is selected.
                        If albumCount - 1 = albumIndex Then selectedAlbumFiles.Add(file)
                    Next
                End Sub

                ''' <summary>
                ''' Picks a pair of colors, background first and secondary foreground second, from
                ''' one of three sources: the theme's expanded-panel colors when AutoColor is off
                ''' and the theme sets a back color; the parent's colors with a darkened background
                ''' when there is no image or no theme color; otherwise colors sampled from the
                ''' artwork.
                ''' </summary>
                Private Sub SetColors(ByVal sourceImage As Win32.SynchronisedBitmap)
                    Dim dominantColors() As Color
                    If sourceImage Is Nothing OrElse
                            Not PanelConfiguration.ArtworkPanel.ExpandedPanel.AutoColor Then
                        If Not PanelConfiguration.ArtworkPanel.ExpandedPanel.AutoColor AndAlso
                                Not CurrentTheme.Colors.ExpandedPanel.Default.BackColor.IsEmpty Then
                            dominantColors = New Color() {CurrentTheme.Colors.ExpandedPanel.Default.BackColor, _
                                                          CurrentTheme.Colors.ExpandedPanel.Default.ForeColor2}
                        Else
                            Me.bg = parent.Colors.Default.BackColor
                            ' Backgrounds brighter than 0.1 are darkened by 0.1, and darker ones
                            ' by 0.15. So a background with brightness 0.5 gets an adjustment of
                            ' -0.1.
                            dominantColors = New Color() {ColorElement.GetBrightnessAdjustedColor(Me.bg, Me.bg, If(Me.bg.GetBrightness > 0.1, -0.1F, -0.15F)), _
                                                          parent.Colors.Default.ForeColor}
                        End If
                    Else
                        ' Samples over the whole bitmap, passing the parent's default back color
                        ' along with the anchor flags.
                        dominantColors = ImagingHelper.GetDominantColors(sourceImage, _
                            New Rectangle(0, 0, sourceImage.Width, sourceImage.Height), _
                            AnchorStyles.Bottom Or AnchorStyles.Top Or AnchorStyles.Left, _
                            True, parent.Colors.Default.BackColor)
                    End If

                    ' Every branch above yields at least two entries: index 0 becomes the
                    ' background and index 1 becomes fg2.
                    Me.bg = dominantColors(0)
                    Dim contrastColor As Color = ColorElement.GetContrastColor(Me.bg)

                    ' The theme foreground is used only when AutoColor is off and the theme sets
                    ' one. Otherwise the contrast color of the background is brightened by 0.25.
                    If Not PanelConfiguration.ArtworkPanel.ExpandedPanel.AutoColor AndAlso
                            Not CurrentTheme.Colors.ExpandedPanel.Default.ForeColor.IsEmpty Then
                        Me.fg = CurrentTheme.Colors.ExpandedPanel.Default.ForeColor
                    Else
                        Me.fg = ColorElement.GetBrightnessAdjustedColor(contrastColor, contrastColor, 0.25F)
                    End If

                    Me.fg2 = dominantColors(1)

                    ' In auto mode, or when the theme has no highlight foreground, the selection
                    ' inverts fg2 and bg, and the lowlight background is a 0.4 mix between them.
                    ' Otherwise all four selection colors come from the theme.
                    If PanelConfiguration.ArtworkPanel.ExpandedPanel.AutoColor OrElse
                            CurrentTheme.Colors.ExpandedPanel.Highlight.ForeColor.IsEmpty Then
                        Me.selectedHighlightBg = Me.fg2
                        Me.selectedHighlightFg = Me.bg
                        Me.selectedLowlightBg = ColorElement.GetMidColor(Me.fg2, Me.bg, 0.4)
                        Me.selectedLowlightFg = Me.bg
                    Else
                        Me.selectedLowlightBg = CurrentTheme.Colors.ExpandedPanel.Lowlight.BackColor
                        Me.selectedLowlightFg = CurrentTheme.Colors.ExpandedPanel.Lowlight.ForeColor
                        Me.selectedHighlightBg = CurrentTheme.Colors.ExpandedPanel.Highlight.BackColor
                        Me.selectedHighlightFg = CurrentTheme.Colors.ExpandedPanel.Highlight.ForeColor
                    End If

                End Sub

                ''' <summary>
                ''' A clipRect left at its default Empty value draws every part. Otherwise each band
                ''' is rendered only if it meets the clip, and GetBufferArea limits the copy to the
                ''' overlap.
                ''' </summary>
                Sub DrawPanel(ByVal g As Graphics, Optional ByVal clipRect As Rectangle = Nothing)
                    Dim drawPt As Point = Me.Area.Location
                    If ArtistPanelShown Then
                        Dim rect As New Rectangle(drawPt, New Size(Me.Area.Width, Me.artistPanelHeight))
                        If clipRect.IsEmpty OrElse rect.IntersectsWith(clipRect) Then
                            Me.artistPanel.Render(g, rect.Location, GetBufferArea(rect, clipRect))
                            Me.DrawPicturePointer(g)
                        End If
                        ' Y advances even when the strip was skipped by the clip, so the album
                        ' area keeps the same position.
                        drawPt.Y += Me.artistPanelHeight
                    End If

                    ' The album area is drawn when there is no artist strip, or when the strip has
                    ' an album open.
                    If Not ArtistPanelShown OrElse Me.artistPanelShowAlbum Then
                        Dim rect As New Rectangle(drawPt, Me.albumPanelArea.Size)
                        If clipRect.IsEmpty OrElse rect.IntersectsWith(clipRect) Then

                            Me.albumPanel.Render(g, rect.Location, GetBufferArea(rect, clipRect))

                            If Me.fileArtworkThumbs IsNot Nothing Then Me.DrawAlbumThumbs(g, drawPt)

                            If Not Me.artistPanelShowAlbum Then
                                Me.DrawPicturePointer(g)
                            Else
                                ' Centres the pointer on the selected album's visible column. With
                                ' margin 10, selected index 5, scroll offset 3, picture size 100,
                                ' spacing 20 and DPI scale 1, the result is 10 + 2*120 + 50 - 13 =
                                ' 287.
                                drawPt.X = Me.artistPanelLeftMargin + _
                                    (Me.ArtistPanelSelectedIndex - Me.artistPanelScrollOffset) * _
                                    (Me.artistPanelPictureSize + Me.artistPanelColumnSpacing) + _
                                    Me.artistPanelPictureSize \ 2 - Display.DpiScaledPx(13)
                                drawPt.Y += 2
                                Me.artistAlbumPointer.Render(g, drawPt)
                            End If
                        End If
                    End If

                End Sub

                ''' <summary>
                ''' Lays thumbnails out right to left, starting 30 scaled px left of the close
                ''' button, from the last visible index down to fileArtworkStartIndex. It records
                ''' each bounds at slot i - fileArtworkStartIndex for hit testing. After the loop, x
                ''' is the leftmost thumb's position and anchors the left arrow, while xFirst
                ''' anchors the right arrow.
                ''' </summary>
                Private Sub DrawAlbumThumbs(ByVal g As Graphics, ByVal pt As Point)

                    Dim x As Integer = pt.X + Me.closeRect.X - Display.DpiScaledPx(30)
                    Dim y As Integer = pt.Y + Me.albumPictureBounds.Y
                    Dim xFirst As Integer = x - (Me.fileArtworkThumbSpan - Me.fileArtworkThumbSize)

                    ' With start 2, count 3 and span 60, index 4 lands at x0-60, index 3 at x0-120
                    ' and index 2 at x0-180.
                    For i As Integer = Me.fileArtworkStartIndex + Me.fileArtworkDisplayCount - 1 To Me.fileArtworkStartIndex Step -1
                        x -= Me.fileArtworkThumbSpan
                        Dim size As Size = Me.fileArtworkThumbs(i).Size
                        ' Thumbs are bottom-aligned: a thumb shorter than fileArtworkThumbSize is
                        ' pushed down by the difference.
                        Dim drawPoint As New Point(x, y + Me.fileArtworkThumbSize - size.Height)
                        Me.fileArtworkThumbs(i).Render(g, drawPoint)
                        Dim bounds As Rectangle = New Rectangle(drawPoint, size)
                        Me.fileArtworkThumbBounds(i - Me.fileArtworkStartIndex) = bounds

                        If i = Me.fileArtworkSelectedIndex Then
                            Using pen As New Pen(ColorElement.GetMidColor(Me.fg, Me.bg, 0.66))
                                g.DrawRectangle(pen, New Rectangle(bounds.X - 1, bounds.Y - 1, _
                                    bounds.Width + 1, bounds.Height + 1))
                            End Using
                        End If
                    Next

                    ' An arrow rectangle stays Empty when that direction cannot scroll, so hit
                    ' tests on it fail. The arrow is still drawn, in dimArrowColor.
                    Me.fileArtworkArrowLeft = Rectangle.Empty
                    Me.fileArtworkArrowRight = Rectangle.Empty
                    ' Arrows appear only when not every thumb fits. An arrow gets the brighter
                    ' color only when its direction has more thumbs to show.
                    If Me.fileArtworkDisplayCount < Me.fileArtworkThumbs.Count Then
                        Dim arrowColor As Color = ColorElement.GetMidColor(Me.fg, Me.bg, 0.66)
                        Dim dimArrowColor As Color = ColorElement.GetMidColor(Me.fg, Me.bg, 0.3)
                        Using pen As New Pen(If(Me.fileArtworkStartIndex = 0, dimArrowColor, arrowColor), Display.DpiScaledPx(2))
                            Dim arrowPoint As New Point(x - Display.DpiScaledPx(10), y + Me.fileArtworkThumbSize - Display.DpiScaledPx(13))
                            If Me.fileArtworkStartIndex > 0 Then _
                                Me.fileArtworkArrowLeft = New Rectangle(arrowPoint.X - Display.DpiScaledPx(8), arrowPoint.Y, Display.DpiScaledPx(16), Display.DpiScaledPx(16))
                            g.DrawLines(pen, New Point() {arrowPoint, New Point(arrowPoint.X - Display.DpiScaledPx(4), arrowPoint.Y + Display.DpiScaledPx(4)), New Point(arrowPoint.X, arrowPoint.Y + Display.DpiScaledPx(8))})
                            pen.Color = If(Me.fileArtworkStartIndex + Me.fileArtworkDisplayCount >= Me.fileArtworkThumbs.Count, dimArrowColor, arrowColor)
                            arrowPoint.X = xFirst + Display.DpiScaledPx(7)
                            If Me.fileArtworkStartIndex + Me.fileArtworkDisplayCount < Me.fileArtworkThumbs.Count Then _
                                Me.fileArtworkArrowRight = New Rectangle(arrowPoint.X, arrowPoint.Y, Display.DpiScaledPx(16), Display.DpiScaledPx(16))
                            g.DrawLines(pen, New Point() {arrowPoint, New Point(arrowPoint.X + Display.DpiScaledPx(4), arrowPoint.Y + Display.DpiScaledPx(4)), New Point(arrowPoint.X, arrowPoint.Y + Display.DpiScaledPx(8))})
                        End Using
                    End If

                End Sub

                ''' <summary>
                ''' Draws a 20x20 circle at alpha 200 with a cross in bg into the buffer at unscaled
                ''' size. The buffer is copied as-is at scale 1.0 and stretched into closeRect
                ''' otherwise, and g's previous interpolation mode is restored afterwards so later
                ''' drawing is unaffected.
                ''' </summary>
                Private Sub DrawClosePanelButton(ByVal g As Graphics, ByVal fg As Color, ByVal bg As Color)
                    'draw close button
                    Using bufferGraphics As Graphics = Graphics.FromImage(Me.closeButtonDrawingBuffer)
                        bufferGraphics.Clear(Color.Transparent)
                        bufferGraphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                        Using brush As New SolidBrush(Color.FromArgb(200, fg))
                            bufferGraphics.FillEllipse(brush, New Rectangle(0, 0, 20, 20))
                        End Using
                        Using crossPen As New Pen(bg, 2)
                            bufferGraphics.DrawLine(crossPen, 6, 6, 14, 14)
                            bufferGraphics.DrawLine(crossPen, 6, 14, 14, 6)
                        End Using
                    End Using
                    If Display.DpiScale = 1.0F Then
                        g.DrawImage(Me.closeButtonDrawingBuffer, Me.closeRect.Location)
                    Else
                        Dim interpolationMode As Drawing2D.InterpolationMode = g.InterpolationMode
                        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                        g.DrawImage(Me.closeButtonDrawingBuffer, Me.closeRect)
                        g.InterpolationMode = interpolationMode
                    End If
                End Sub

                Sub DrawPicturePointer(ByVal g As Graphics)

                    Dim picturePointerBitmap As Win32.GdiBitmap = If(ArtistPanelShown, Me.artistPointer, Me.albumPointer)
                    Dim itemArea As Rectangle = Me.parent.GetPictureBounds(Me.parent.SelectedItemIndex)
                    ' Centres the pointer horizontally under the parent's selected picture, 2 px
                    ' below the top of Area.
                    Dim pointerLocation As New Point(itemArea.X + itemArea.Width \ 2 - Display.DpiScaledPx(13), Me.Area.Y + 2)
                    picturePointerBitmap.Render(g, pointerLocation)

                End Sub

                ''' <summary>
                ''' When clear is True, first fills both scroll rectangles, shifted by yOffset, with
                ''' the strip background. The left arrow is dim at scroll offset 0. An arrow drops
                ''' to alpha 160 only when clear is True and artistPanelScrollButtonHighlightIndex
                ''' matches it (0 for left, 1 for right); every other case uses alpha 255.
                ''' </summary>
                Private Sub DrawArtistPanelScrollButtons(ByVal g As Graphics, ByVal clear As Boolean, ByVal yOffset As Integer)

                    Dim arrowColor As Color = ColorElement.GetMidColor(Me.artistPanelFg, Me.artistPanelBg, 0.9)
                    Dim dimArrowColor As Color = ColorElement.GetMidColor(Me.artistPanelFg, Me.artistPanelBg, 0.5)
                    If clear Then
                        Dim rect As Rectangle
                        Using brush As New SolidBrush(Me.artistPanelBg)
                            rect = Me.artistPanelScrollLeftRect
                            rect.Y += yOffset
                            g.FillRectangle(brush, rect)
                            rect = Me.artistPanelScrollRightRect
                            rect.Y += yOffset
                            g.FillRectangle(brush, rect)
                        End Using
                    End If
                    Using pen As New Pen(If(Me.artistPanelScrollOffset = 0, dimArrowColor, Color.FromArgb(If(Me.artistPanelScrollButtonHighlightIndex <> 0 OrElse Not clear, 255, 160), arrowColor)), Display.DpiScaledPx(4))
                        Dim rightMargin As Integer = Me.closeRect.X - Display.DpiScaledPx(10)
                        Dim baseY As Integer = Me.closeRect.Y + yOffset + Display.DpiScaledPx(4)
                        g.DrawLines(pen, New Point() {New Point(rightMargin - Display.DpiScaledPx(40), baseY), New Point(rightMargin - Display.DpiScaledPx(46), baseY + Display.DpiScaledPx(6)), New Point(rightMargin - Display.DpiScaledPx(40), baseY + Display.DpiScaledPx(12))})
                        ' The right arrow is dim when the offset plus the truncated maximum
                        ' picture count exceeds the number of header files. For example, offset 3
                        ' and maximum 4.7 give 3 + 4 = 7, which is more than 6 headers, so the
                        ' arrow is dim.
                        pen.Color = If(Me.artistPanelScrollOffset + Math.Truncate(Me.artistPanelMaxPictures) > Me.artistPanelHeaderFiles.Count, dimArrowColor, Color.FromArgb(If(Me.artistPanelScrollButtonHighlightIndex <> 1 OrElse Not clear, 255, 160), arrowColor))
                        g.DrawLines(pen, New Point() {New Point(rightMargin - Display.DpiScaledPx(24), baseY), New Point(rightMargin - Display.DpiScaledPx(18), baseY + Display.DpiScaledPx(6)), New Point(rightMargin - Display.DpiScaledPx(24), baseY + Display.DpiScaledPx(12))})
                    End Using

                End Sub

                Private Sub DrawAlbumRating(ByVal g As Graphics, ByVal file As MediaFile, _
                                            ByVal rect As Rectangle, ByVal showAllStars As Boolean)

                    Dim rating As Integer
                    ' An empty tag gives -1, which is passed as -0.05 stars. A value that fails to
                    ' parse leaves TryParse's 0. A stored 60 becomes 60 / 20 = 3 stars.
                    If file(TagCode.RatingAlbum).Length = 0 Then
                        rating = -1
                    Else
                        Integer.TryParse(file(TagCode.RatingAlbum), rating)
                    End If
                    Dim starColors As New ColorElement
                    starColors.ForeColor = Me.fg2
                    starColors.ForeColor2 = ColorElement.GetMidColor(ColorElement.GetBrightnessAdjustedColor(Me.fg2, 0.2F), Me.bg, 0.6)
                    StarRating.DrawStars(g, rect.Location, starColors, _
                        rating / 20, showAllStars)

                End Sub

                ''' <summary>
                ''' Refreshes the conditional parameters of every active file highlighting rule, but
                ''' only when FileLastPlayed is one of the expanded panel's extra fields.
                ''' </summary>
                Private Sub RefreshConditionalHighlightParameters()

                    If Array.IndexOf(PanelConfiguration.ArtworkPanel.ExpandedPanel.ExtraFields, TagCode.FileLastPlayed) <> -1 Then
                        For i As Integer = 0 To HighlightingRulesManager.ActiveFileRules.Length - 1
                            HighlightingRulesManager.ActiveFileRules(i).Filter.RefreshConditionalParameters()
                        Next
                    End If

                End Sub

                ''' <summary>
                ''' Does nothing unless the album area is visible. Each cell is drawn into
                ''' albumPanel's image, and the image is then rendered through a fresh Graphics on
                ''' the parent at Area.Location moved down by artistPanelHeight, limited to
                ''' tracksArea.
                ''' </summary>
                Sub RedrawTracks()
                    If Not ArtistPanelShown OrElse Me.artistPanelShowAlbum Then
                        Me.RefreshConditionalHighlightParameters()
                        ' lastFocusedTicks is stamped only on the change from unfocused to
                        ' focused, not on every redraw while focus is held.
                        If Me.parent.Focused AndAlso Not Me.isFocused Then lastFocusedTicks = DateTime.UtcNow.Ticks
                        Me.isFocused = Me.parent.Focused
                        Me.albumPanel.SetImage(
                            Sub(g)
                                For i As Integer = 0 To Me.Cells.Length - 1
                                    Me.DrawTrack(g, i, True)
                                Next
                            End Sub)
                        Dim pt As Point = Me.Area.Location
                        pt.Y += Me.artistPanelHeight
                        Using gr As Graphics = parent.CreateGraphics
                            Me.albumPanel.Render(gr, pt, tracksArea)
                        End Using
                    End If
                End Sub

            End Class

        End Class

    End Class

#End Region

End Class
