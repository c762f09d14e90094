' Paints the media list's rows and cells in four layouts: track detail, small album-and-tracks,
' large album-and-tracks and thumbnail. It also fetches album artwork for picture rows and tells
' the base grid which rows are shaded and where a row's fill starts. Per row, OnDrawItem first
' resets the highlight fields and fills them from the first matching highlighting rule, before
' handing the row to the base drawing; OnDrawSubItem and DrawFieldCell read those fields per cell.
' Thumbnail rows are laid out line by line through DrawField, which moves a ByRef rectangle down
' after each line and stores row-relative left and right field bounds in two arrays. Artwork goes
' in two steps: OnTryRetrievePicture sets a small cached thumbnail at once, and OnRetrievePicture
' picks a Small, Medium or Large cache tier from the pixel size of the layout.
Partial Friend Class MediaListView
    Inherits Controls.ListView
    Implements IMediaFileGrid

    Partial Protected Class MediaListViewGrid
        Inherits MusicBee.Controls.ListView.VirtualListViewGrid

        ''' <summary>
        ''' Draws one cell, picking the drawing path from the list layout; rows or columns that show
        ''' nothing return before anything is painted.
        ''' </summary>
        Protected Overrides Sub OnDrawSubItem(ByVal g As System.Drawing.Graphics, ByVal rowIndex As Integer, ByVal colIndex As Integer,
         ByVal columnBounds As System.Drawing.Rectangle, ByVal alignment As System.Drawing.ContentAlignment,
         ByVal colors As ColorElement, ByVal state As ControlElementState)

            ' With no configured fields every cell gets TagCode.None; otherwise colIndex indexes
            ' Settings.Fields directly, so it must lie within that array.
            Dim tagCode As Media.TagCode = If(Me.Settings.Fields.Length = 0, Media.TagCode.None, Me.Settings.Fields(colIndex).Code)
            ' Highlight and LowLight both count as selected, so the playing-track colour below
            ' never replaces the selection's text colour.
            Dim isHighlightedOrSelected As Boolean = (state = ControlElementState.Highlight OrElse state = ControlElementState.LowLight)

            ' Text colour overrides apply only on an opaque background; on a transparent one the
            ' passed colours are kept.
            If Not Me.IsTransparentBackground Then
                ' A highlighting rule's text colour is applied first, so for the playing row the
                ' playing-track colour below wins. A colour whose ARGB value is 0 counts as no
                ' override.
                If Not Me.textColorHighlighting.IsEmpty AndAlso Me.textColorHighlighting.ToArgb <> 0 Then colors.ForeColor = Me.textColorHighlighting
                'highlight playing track field color
                If rowIndex = currentPlayingTrackIndex AndAlso Media.Player.PlayHasStarted AndAlso Not isHighlightedOrSelected Then
                    ' The now playing list takes its colour from the playing-tracks panel settings
                    ' and every other content type from the main panel settings; an ARGB of 0
                    ' leaves the colour unchanged.
                    If Settings.ContentLocation.Type = ContentType.NowPlaying Then
                        'playing track
                        If MusicBee.Settings.PanelConfiguration.PlayingTracks.PlayingTrackHighlightColor.ToArgb <> 0 Then
                            colors.ForeColor = MusicBee.Settings.PanelConfiguration.PlayingTracks.PlayingTrackHighlightColor
                        End If
                    Else
                        'main panel
                        If MusicBee.Settings.PanelConfiguration.MainPanel.PlayingTrackHighlightColor.ToArgb <> 0 Then
                            colors.ForeColor = MusicBee.Settings.PanelConfiguration.MainPanel.PlayingTrackHighlightColor
                        End If
                    End If
                End If
            End If

            ' Kept in a local so the thumbnail layout can switch the shadow off without touching
            ' the settings.
            Dim textShadowDepth As Double = Settings.TextShadowWeight
            ' File is Nothing for rows that carry no track; the thumbnail branch treats such a row
            ' as a grouping header.
            Dim file As Media.MediaFile = Me.backingFileList(rowIndex).File
            Dim useSnippet As Boolean = False
            ' VB lambdas capture the variables themselves, so later changes to colIndex, tagCode
            ' and columnBounds before Invoke (podcast redirect, status icon narrowing) are what
            ' DrawFieldCell receives.
            Dim mapper As MethodInvoker = Sub() Me.DrawFieldCell(g, rowIndex, colIndex, tagCode, columnBounds, alignment, colors, state, textShadowDepth)

            ' Track detail and small album layouts draw one cell through DrawFieldCell; the large
            ' album layout draws picture-side columns specially; the thumbnail layout draws the
            ' whole row text from column 0's call.
            Select Case Settings.ListType
                Case MediaListType.SmallAlbumAndTracks, MediaListType.TrackDetail
                    If file Is Nothing Then Return
                    ' A consolidated album row stands for several tracks: its Highlight cell stays
                    ' blank, and for the per-track fields listed below it shows a dash when the
                    ' tracks disagree.
                    If Me.IsConsolidatedAlbum(rowIndex) Then
                        If tagCode = Media.TagCode.Highlight Then Return
                        Select Case tagCode
                            Case Media.TagCode.DiscNo, Media.TagCode.RatingLoveBan, Media.TagCode.TrackNo, Media.TagCode.FileChannels, Media.TagCode.FileSampleRate, Media.TagCode.FileBitrate,
                                 Media.TagCode.BeatsPerMin, Media.TagCode.DisplayTitle, Media.TagCode.ReplayGainTrack, Media.TagCode.Title, Media.TagCode.DiscCount, Media.TagCode.TrackCount,
                                 Media.TagCode.DiscAndTrackNo
                                ' consolidatedAlbums is indexed by row, so it holds an entry for
                                ' every consolidated row.
                                Dim backingAlbum As AlbumFiles = Me.consolidatedAlbums(rowIndex)

                                ' When IsSame returns False the cell gets its background and a
                                ' single "-" instead of one track's value, then returns so the
                                ' normal text is not drawn over it.
                                If Not backingAlbum.IsSame(tagCode) Then
                                    colors.FillRectangle(g, columnBounds)
                                    TextRendering.DrawTextWithShadow(g, "-", MyBase.Font, columnBounds, colors.ForeColor, colors.BackColor,
                                     ContentAlignment.MiddleLeft, TextTrimStyle.EndEllipsis, TextPaddingStyle.LeftAndRight, textShadowDepth, Me.parent.OverlayOpactity, 100)
                                    Return
                                End If
                        End Select
                    Else
                        ' A podcast episode whose Guid is Nothing shows its title in the status
                        ' alert column: colIndex 2 and TagCode.Title replace the originals, and
                        ' DrawFieldCell then draws SubItemText for column 2 in this cell's bounds.
                        If tagCode = Media.TagCode.StatusAlert AndAlso Me.Settings.ContentLocation.Type = ContentType.Podcast AndAlso TypeOf file Is Media.PodcastEpisode AndAlso CType(file, Media.PodcastEpisode).Guid Is Nothing Then
                            colIndex = 2
                            tagCode = Media.TagCode.Title
                        End If
                    End If
                    mapper.Invoke()

                Case MediaListType.LargeAlbumAndTracks
                    ' Only rows of type File whose file is displayed have cells here; header and
                    ' other rows are left to the picture drawing.
                    If Me.backingRowList(rowIndex).RowType <> RowType.File OrElse Not Me.backingFileList(rowIndex).IsFileDisplayed Then Return

                    ' Column 0, or column 1 when text sits on the right, lies beside the artwork
                    ' and is not drawn as a normal cell.
                    If colIndex = 0 OrElse (colIndex = 1 AndAlso Me.Settings.AlbumAndTracksLayout.TextOnRight) Then
                        ' A row without a picture shows the album name in the text column: column
                        ' 0 when text is on the left, column 1 when it is on the right.
                        If Me.backingRowList(rowIndex).ExcludePicture Then
                            If (colIndex = 0 AndAlso Not Me.Settings.AlbumAndTracksLayout.TextOnRight) OrElse (colIndex = 1 AndAlso Me.Settings.AlbumAndTracksLayout.TextOnRight) Then
                                colors.DrawText(g, backingFileList(rowIndex).File(Media.TagCode.Album), Me.Font, columnBounds, alignment, TextPaddingStyle.LeftAndRight, TextTrimStyle.EndEllipsis, 1.0)
                            End If
                        End If
                        ' The status alert cell is narrowed to an icon-sized square at the
                        ' column's right edge; the captured columnBounds makes DrawFieldCell use
                        ' the narrowed square.
                        If tagCode = Media.TagCode.StatusAlert Then
                            columnBounds.X = columnBounds.Right - Display.IconSize
                            columnBounds.Width = Display.IconSize
                            mapper.Invoke()
                        ElseIf colIndex = 0 AndAlso Me.backingRowList IsNot Nothing AndAlso Me.backingRowList(rowIndex).ExcludePicture Then
                            DrawStatusAlertIcon(g, New Point(columnBounds.Right - Display.IconSize, columnBounds.Top), rowIndex, colIndex, isHighlightedOrSelected)
                        End If
                    Else
                        ' Columns away from the artwork draw like ordinary cells.
                        mapper.Invoke()
                    End If

                Case MediaListType.Thumbnail
                    ' Both constants are unscaled pixels and go through DpiScaledPx wherever they
                    ' are used.
                    Const thumbListHorizRowPadding As Integer = 3
                    Const thumbRightInset As Integer = 20

                    ' On a transparent background text has no shadow and blends against a fixed
                    ' grey instead of the row colour.
                    If Me.IsTransparentBackground Then
                        textShadowDepth = 0
                        colors.BackColor = Color.FromArgb(116, 116, 116)
                    End If

                    ' Only the Y of imageOffset is used, as the row's top.
                    Dim imageOffset As Point = New Point(0, columnBounds.Y)
                    Dim printBounds As Rectangle

                    'Draw Grouping Header
                    If file Is Nothing Then
                        ' A header row takes its grouping value from the next row's file, so a
                        ' header must be followed by a file row.
                        file = Me.backingFileList(rowIndex + 1).File
                        ' The header band spans the client width less the padding, one default
                        ' font height tall, moved down by four fifths of that height; with a 15 px
                        ' font it starts 12 px down (15 * 4 \ 5).
                        printBounds = New Rectangle(0, imageOffset.Y, MyBase.ClientSize.Width - Display.DpiScaledPx(thumbListHorizRowPadding), Display.DefaultFontHeight)
                        printBounds.Y += Display.DefaultFontHeight * 4 \ 5
                        Dim groupingHeader As String = file(Me.Settings.GroupingField)
                        ' The header text width sets where the separator line starts, so the line
                        ' begins right after the text.
                        Dim groupingHeaderWidth As Integer = TextRendering.MeasureText(g, groupingHeader, Fonts.Bold, printBounds.Size, TextPaddingStyle.LeftAndRight, TextTrimStyle.Clip).Width
                        ' The bold font's baseline offset is worked out once and cached in
                        ' boldTextBaseY while it is still 0.
                        If boldTextBaseY = 0 Then boldTextBaseY = Display.GetFontTopAndBase(Fonts.Bold)(1)
                        Using sepLinePen As Pen = New Pen(RowColors.Default(0.1))
                            ' The separator runs along the text baseline from the end of the
                            ' header text to 3 scaled px before the band's right edge.
                            g.DrawLine(sepLinePen, groupingHeaderWidth, printBounds.Y + boldTextBaseY, printBounds.Right - Display.DpiScaledPx(3), printBounds.Y + boldTextBaseY)
                        End Using
                        TextRendering.DrawTextWithShadow(g, groupingHeader, Fonts.Bold, printBounds, colors.ForeColor, colors.BackColor,
                         ContentAlignment.MiddleLeft, TextTrimStyle.EndEllipsis, TextPaddingStyle.LeftAndRight, textShadowDepth, Me.parent.OverlayOpactity, 100)
                        Return
                    End If

                    ' Text spans the client width less the padding. When thumbnails are shown it
                    ' loses ItemHeight of width and starts ItemHeight to the right, leaving a
                    ' square beside it that OnRetrievePicture also sizes from ItemHeight.
                    printBounds.Width = MyBase.ClientSize.Width - Display.DpiScaledPx(thumbListHorizRowPadding)
                    If MusicBee.Settings.PanelConfiguration.PlayingTracks.SideBar.ThumbSize = PictureSize.None Then
                        printBounds.Location = New Point(Display.DpiScaledPx(thumbListHorizRowPadding), imageOffset.Y + Display.DpiScaledPx(2))
                    Else
                        printBounds.Width -= MyBase.ItemHeight
                        ' The first line's top offset is 2 scaled px with compressed spacing, else
                        ' 4 for medium thumbnails and 7 for other sizes.
                        printBounds.Location = New Point(MyBase.ItemHeight + Display.DpiScaledPx(thumbListHorizRowPadding), imageOffset.Y + Display.DpiScaledPx(If(Settings.CompressVerticalSpacing, 2, If(MusicBee.Settings.PanelConfiguration.PlayingTracks.SideBar.ThumbSize = PictureSize.Medium, 4, 7))))
                    End If
                    ' rowTop is kept so that the recorded field bounds can be stored relative to
                    ' the row.
                    Dim rowTop As Integer = imageOffset.Y

                    ' When a status icon is drawn, the text area moves 13 scaled px right and
                    ' shrinks by the same amount.
                    If DrawStatusAlertIcon(g, New Point(printBounds.X, imageOffset.Y), rowIndex, colIndex, isHighlightedOrSelected) Then
                        printBounds.X += Display.DpiScaledPx(13)
                        printBounds.Width -= Display.DpiScaledPx(13)
                    End If
                    ' The right-hand fields keep their own vertical position, starting at the same
                    ' top as the left ones.
                    Dim rightTextBounds As Rectangle = printBounds
                    ' Each of three lines holds one left field and an optional right field. Both
                    ' bound entries are cleared first so a line with no right field ends with an
                    ' empty right rectangle.
                    For fieldIndex As Integer = 0 To 2
                        tagCode = Settings.ThumbListFieldsLeft(fieldIndex)
                        Dim fieldBounds As Rectangle = printBounds
                        leftThumbFieldBounds(fieldIndex) = Rectangle.Empty
                        rightThumbFieldBounds(fieldIndex) = Rectangle.Empty

                        'Determine Width of Right Text Field in Thumbnail View
                        Dim rightColWidth As Integer
                        ' Right width: 0 for no field; icon size plus 10 scaled px for love/ban;
                        ' star width plus padding for ratings. Text is measured, raised to
                        ' minRightTextWidth if narrower, then given the scaled 20 px inset, e.g.
                        ' 30 px text with a 40 minimum gives 40 + 20 = 60.
                        Select Case Settings.ThumbListFieldsRight(fieldIndex)
                            Case 0
                                rightColWidth = 0
                            Case Media.TagCode.RatingLoveBan
                                rightColWidth = Display.IconSize + Display.DpiScaledPx(thumbRightInset - 10)
                            Case Else
                                If Media.Fields.GetDataType(Settings.ThumbListFieldsRight(fieldIndex)) = DataType.Rating Then
                                    rightColWidth = StarRating.FixedSize.Width + Display.DpiScaledPx(thumbListHorizRowPadding)
                                Else : Dim rightFont As Font = Settings.ThumbListFontRight(fieldIndex) : If rightFont Is Nothing Then rightFont = Fonts.Default
                                    rightColWidth = TextRendering.MeasureText(g, file(Settings.ThumbListFieldsRight(fieldIndex)), rightFont, Size.Empty, TextPaddingStyle.Standard, TextTrimStyle.Clip).Width
                                    If rightColWidth < minRightTextWidth Then rightColWidth = minRightTextWidth
                                    rightColWidth += Display.DpiScaledPx(thumbRightInset)
                                End If
                        End Select
                        useSnippet = False

                        'Determine Width of Left Text Field in Thumbnail View
                        Dim textFont As Font = Settings.ThumbListFontLeft(fieldIndex)
                        ' Fonts smaller than the default shift the text right and larger ones
                        ' left, 6 px per whole size ratio. A 6 pt font against a 9 pt default
                        ' gives round((1 - 0.667) * 6) = 2 px right; 12 pt against 9 pt gives -2,
                        ' i.e. 2 px left and 2 px wider.
                        Dim textOffsetModifier As Integer = If(textFont Is Nothing, 0, CInt(Math.Round((1.0F - textFont.SizeInPoints / Fonts.Default.SizeInPoints) * 6, 0, MidpointRounding.AwayFromZero)))
                        fieldBounds.X += textOffsetModifier
                        fieldBounds.Width -= textOffsetModifier
                        fieldBounds.Width -= rightColWidth
                        ' However wide the right field, the left field keeps at least the scaled
                        ' 20 px inset.
                        If fieldBounds.Width < Display.DpiScaledPx(thumbRightInset) Then fieldBounds.Width = Display.DpiScaledPx(thumbRightInset)
                        leftThumbFieldBounds(fieldIndex) = fieldBounds
                        ' Stored bounds are row-relative, so the Y is taken before DrawField moves
                        ' fieldBounds and rowTop is subtracted.
                        leftThumbFieldBounds(fieldIndex).Y -= rowTop

                        ' DrawField moves fieldBounds by reference: on return Height is the drawn
                        ' line's height and Y is the top of the next line.
                        Me.DrawField(g, rowIndex, tagCode, Settings.ThumbListContrastLeft(fieldIndex), state, file, textFont, fieldBounds, ContentAlignment.MiddleLeft, TextPaddingStyle.LeftAndRight)
                        leftThumbFieldBounds(fieldIndex).Height = fieldBounds.Height
                        ' The next left line starts where DrawField left off.
                        printBounds.Y = fieldBounds.Y

                        'Draw Right Text Field in Thumbnail View
                        textFont = Settings.ThumbListFontRight(fieldIndex)
                        ' With no right field the right column still moves down one line of its
                        ' font, keeping right lines roughly level with the left ones.
                        If Settings.ThumbListFieldsRight(fieldIndex) = 0 Then
                            rightTextBounds.Y += Display.GetFontHeight(If(textFont, Fonts.Default))
                        Else
                            tagCode = Settings.ThumbListFieldsRight(fieldIndex)
                            fieldBounds = rightTextBounds
                            ' Love/ban icons and stars sit on the bottom of the left line just
                            ' drawn, moved down by the left height minus their own; an 18 px line
                            ' and a 16 px icon move the icon 2 px down. Love/ban then narrows to
                            ' icon size plus 4 scaled px.
                            If tagCode = Media.TagCode.RatingLoveBan Then
                                rightColWidth = Display.IconSize + Display.DpiScaledPx(4)
                                fieldBounds.Y += (leftThumbFieldBounds(fieldIndex).Height - Display.IconSize)
                            ElseIf Media.Fields.GetDataType(tagCode) = DataType.Rating Then
                                useSnippet = True
                                fieldBounds.Y += (leftThumbFieldBounds(fieldIndex).Height - StarRating.FixedSize.Height - Display.DpiScaledPx(5))
                            End If
                            ' Taken before DrawField moves fieldBounds, so it is the line's top
                            ' relative to the row.
                            Dim relativeVertPos As Integer = fieldBounds.Y - rowTop
                            ' The right field is right-aligned inside the text area, rightColWidth
                            ' wide.
                            fieldBounds.X = fieldBounds.Right - rightColWidth
                            fieldBounds.Width = rightColWidth
                            Me.DrawField(g, rowIndex, tagCode, Settings.ThumbListContrastRight(fieldIndex), state, file, textFont, fieldBounds, ContentAlignment.MiddleRight, TextPaddingStyle.Standard)
                            rightThumbFieldBounds(fieldIndex) = fieldBounds
                            rightThumbFieldBounds(fieldIndex).Y = relativeVertPos
                            ' The next right line starts where DrawField advanced this one.
                            rightTextBounds.Y = fieldBounds.Y
                        End If
                    Next

                ' Other list types draw no cells here.
                Case Else
                    Return

            End Select
        End Sub

        ''' <summary>
        ''' Draws one cell of a track row: the status alert icon, the love/ban icon, the stars of
        ''' a rating field, or else the cell's text.
        ''' </summary>
        Private Sub DrawFieldCell(ByVal g As Graphics, ByVal rowIndex As Integer, ByVal colIndex As Integer, ByVal tagCode As Media.TagCode,
                                  ByVal columnBounds As Rectangle, ByVal alignment As ContentAlignment, ByVal colors As ColorElement,
                                  ByVal state As ControlElementState, ByVal textShadowDepth As Double)
            ' The file is read again from the row, so header rows without a file draw nothing.
            Dim file As Media.MediaFile = Me.backingFileList(rowIndex).File
            If file Is Nothing Then Return
            If tagCode = Media.TagCode.StatusAlert Then
                ' The status icon is placed at the cell's top left corner.
                DrawStatusAlertIcon(g, columnBounds.Location, rowIndex, colIndex, state = ControlElementState.Highlight OrElse state = ControlElementState.LowLight)
            ElseIf tagCode = Media.TagCode.Highlight Then
                ' The matching rule's icon, else a block of its colour, inside the cell.
                If Me.blockIconHighlighting IsNot Nothing Then
                    ' The icon is centred in the cell, e.g. a 100 px wide cell and 16 px icon put
                    ' it at X + 42.
                    Me.blockIconHighlighting.Render(g, New Rectangle(columnBounds.X + (columnBounds.Width - Display.IconSize) \ 2, columnBounds.Y + (columnBounds.Height - Display.IconSize) \ 2, Display.IconSize, Display.IconSize))
                ElseIf Not Me.blockColorHighlighting.IsEmpty Then
                    Using brush As New SolidBrush(Me.blockColorHighlighting)
                        ' The colour block is inset by 2 scaled px on every side.
                        g.FillRectangle(brush, Rectangle.Inflate(columnBounds, -Display.DpiScaledPx(2), -Display.DpiScaledPx(2)))
                    End Using
                End If
            ElseIf tagCode = Media.TagCode.RatingLoveBan Then
                ' A row without love or ban shows the love icon only while the mouse previews it.
                Dim icon As Bitmap = Nothing
                Select Case file(Media.TagCode.RatingLoveBan)
                    Case "L" : icon = ImageGallery.LastFmLove
                    Case "B" : icon = ImageGallery.LastFmBan
                    Case Else : If Not Me.snappedTrackLoveBounds.IsEmpty AndAlso Me.snappedTrackLoveBounds.IntersectsWith(columnBounds) Then icon = ImageGallery.LastFmLove
                End Select
                ' The chosen icon is centred in the cell at its own pixel size.
                If icon IsNot Nothing Then g.DrawImage(icon, columnBounds.X + (columnBounds.Width - icon.Width) \ 2, columnBounds.Y + (columnBounds.Height - icon.Height) \ 2, icon.Width, icon.Height)
            ElseIf Media.Fields.GetDataType(tagCode) = DataType.Rating Then
                Me.ratingsHandler.Colors = Me.GetRatingsColors(state)
                ' Stars start 2 scaled px in from the left and 1 px plus ratingsYOffset down from
                ' the top.
                Me.ratingsHandler.Location = New Point(columnBounds.X + Display.DpiScaledPx(2), columnBounds.Y + 1 + Me.ratingsYOffset)
                ' The 0 to 100 rating divided by 20 gives the star count, e.g. 60 draws 3 stars.
                Me.ratingsHandler.DrawStars(g, GetRatingValue(file, tagCode) / 20.0, -1.0, True)
            Else
                ' SubItemText uses the captured colIndex, so a redirected podcast cell shows
                ' column 2's text.
                TextRendering.DrawTextWithShadow(g, Me.SubItemText(rowIndex, colIndex), MyBase.Font, columnBounds, colors.ForeColor, colors.BackColor,
                                                 alignment, TextTrimStyle.EndEllipsis, TextPaddingStyle.LeftAndRight, textShadowDepth, Me.parent.OverlayOpactity, 100)
            End If
        End Sub

        ''' <summary>
        ''' Draws one line of a thumbnail row at fieldBounds and moves fieldBounds below it: its
        ''' Height becomes the line's height and its Y the top of the next line. Contrast is a
        ''' percentage of the way from the background to the text colour (0 is full contrast).
        ''' </summary>
        Private Sub DrawField(ByVal g As Graphics, ByVal rowIndex As Integer, ByVal tagCode As Media.TagCode, ByVal contrast As Integer,
                              ByVal state As ControlElementState, ByVal file As Media.MediaFile, ByVal textFont As Font,
                              ByRef fieldBounds As Rectangle, ByVal alignment As ContentAlignment, ByVal padding As TextPaddingStyle)
            If textFont Is Nothing Then textFont = Fonts.Default
            Dim colors As ColorElement = Me.RowColors(state)
            ' A transparent background blends text against a fixed grey, as in OnDrawSubItem's
            ' thumbnail branch.
            Dim backColor As Color = If(Me.IsTransparentBackground, Color.FromArgb(116, 116, 116), colors.BackColor)
            ' A contrast of 0 means full contrast (1.0); otherwise the percentage becomes a
            ' fraction, e.g. 40 gives 0.4.
            Dim textColor As Color = ColorElement.GetMidColor(colors.ForeColor, backColor, If(contrast = 0, 1.0, contrast / 100.0))
            Dim lineHeight As Integer
            If tagCode = Media.TagCode.RatingLoveBan Then
                Dim icon As Bitmap = Nothing
                Select Case file(Media.TagCode.RatingLoveBan)
                    Case "L" : icon = ImageGallery.LastFmLove
                    Case "B" : icon = ImageGallery.LastFmBan
                End Select
                ' The icon sits at the field's right edge; a file with neither love nor ban draws
                ' nothing, yet the line still takes an icon's height.
                If icon IsNot Nothing Then g.DrawImage(icon, fieldBounds.Right - icon.Width, fieldBounds.Y, icon.Width, icon.Height)
                lineHeight = Display.IconSize
            ElseIf Media.Fields.GetDataType(tagCode) = DataType.Rating Then
                Me.ratingsHandler.Colors = Me.GetRatingsColors(state)
                ' Stars are right-aligned for right-hand fields and left-aligned otherwise.
                Me.ratingsHandler.Location = New Point(If(alignment = ContentAlignment.MiddleRight, fieldBounds.Right - StarRating.FixedSize.Width, fieldBounds.X), fieldBounds.Y)
                Me.ratingsHandler.DrawStars(g, GetRatingValue(file, tagCode) / 20.0, -1.0, True)
                lineHeight = StarRating.FixedSize.Height
            Else
                ' A text line is exactly one font height tall, drawn with end ellipsis when it
                ' doesn't fit.
                lineHeight = Display.GetFontHeight(textFont)
                Dim lineBounds As New Rectangle(fieldBounds.X, fieldBounds.Y, fieldBounds.Width, lineHeight)
                TextRendering.DrawTextWithShadow(g, file(tagCode), textFont, lineBounds, textColor, backColor, alignment, TextTrimStyle.EndEllipsis, padding,
                                                 If(Me.IsTransparentBackground, 0, Settings.TextShadowWeight), Me.parent.OverlayOpactity, 100)
            End If
            ' Advancing here is what lets OnDrawSubItem stack the three lines without measuring
            ' them itself.
            fieldBounds.Height = lineHeight
            fieldBounds.Y += lineHeight
        End Sub

        ''' <summary>
        ''' The rating of a rating field on the 0 to 100 scale, -1 when it has none. Values from
        ''' 1 to 5 are star counts and are scaled by 20.
        ''' </summary>
        Private Shared Function GetRatingValue(ByVal file As Media.MediaFile, ByVal tagCode As Media.TagCode) As Double
            Dim rating As Double
            ' An empty or non-numeric value gives -1.
            If Not Double.TryParse(file(tagCode), rating) Then Return -1
            ' Values in (0, 5] are taken as stars and scaled by 20, so "4" becomes 80, while "80"
            ' and "0" stay as they are. Auto-calculated album ratings are never scaled.
            If rating > 0 AndAlso rating <= 5 AndAlso Not (tagCode = Media.TagCode.RatingAlbum AndAlso MusicBee.Settings.TaggingSettings.MetaData.AutoCalcAlbumRatings) Then rating *= 20
            Return rating
        End Function

        ''' <summary>
        ''' On a transparent background the stars use the row's default text colour with a mid grey
        ''' as the second colour; otherwise the state's rating colours are used. The result is
        ''' returned through the function's name.
        ''' </summary>
        Private Function GetRatingsColors(ByVal state As ControlElementState) As ColorElement
            If Me.IsTransparentBackground Then
                GetRatingsColors.ForeColor = Me.RowColors.[Default].ForeColor
                GetRatingsColors.ForeColor2 = Color.FromArgb(128, 128, 128)
            Else : GetRatingsColors = Me.RatingsColors(state)
            End If
        End Function

        ''' <summary>
        ''' Returns 0 outside the large album layout. There, rows that show the picture, all rows
        ''' when artwork is off (MinTracksShowArtwork 0) or when grouping headers are hidden return
        ''' 2; picture-less rows return 1 with text on the right and 0 otherwise.
        ''' </summary>
        Protected Overloads Overrides Function ItemFillStartingColumn(ByVal rowIndex As Integer) As Integer
            If Me.Settings.ListType <> MediaListType.LargeAlbumAndTracks Then
                Return 0
            Else : Return If(Settings.AlbumAndTracksLayout.MinTracksShowArtwork = 0 OrElse Not Me.showGroupingHeader OrElse (Me.backingRowList IsNot Nothing AndAlso rowIndex < Me.backingRowList.Length AndAlso Not Me.backingRowList(rowIndex).ExcludePicture), 2, If(Me.Settings.AlbumAndTracksLayout.TextOnRight, 1, 0))
            End If
        End Function

        ''' <summary>
        ''' Small album rows alternate by index (odd rows shaded), thumbnail rows are never shaded,
        ''' and other layouts take the flag from the row list, giving False when there is no list or
        ''' the index is past its end.
        ''' </summary>
        Protected Overloads Overrides Function IsAlternateRow(ByVal rowIndex As Integer) As Boolean
            If Me.Settings.ListType = MediaListType.SmallAlbumAndTracks Then Return rowIndex Mod 2 = 1
            If Me.Settings.ListType = MediaListType.Thumbnail Then Return False
            If Me.backingRowList Is Nothing OrElse rowIndex >= Me.backingRowList.Length Then Return False
            Return Me.backingRowList(rowIndex).AlternateRow
        End Function

        ''' <summary>
        ''' Without a row list a row is its own picture top row, except that podcast episodes
        ''' without a Guid and, when grouping is on, rows whose SourceIndex is -1 have no picture
        ''' (-1). With a row list the precomputed index is used.
        ''' </summary>
        Protected Overloads Overrides Function GetPictureTopRowIndex(rowIndex As Integer) As Integer
            If Me.backingRowList Is Nothing Then
                If settings.ContentLocation.Type = ContentType.Podcast AndAlso TypeOf Me.backingFileList(rowIndex).File Is Media.PodcastEpisode AndAlso CType(Me.backingFileList(rowIndex).File, Media.PodcastEpisode).Guid Is Nothing Then Return -1
                If Me.Settings.GroupingField = Media.TagCode.None Then Return rowIndex
                Return If(Me.backingFileList(rowIndex).SourceIndex = -1, -1, rowIndex)
            End If
            Return Me.backingRowList(rowIndex).PictureTopRowIndex
        End Function

        Protected Overloads Overrides Function IsPictureCached(pictureTopRowIndex As Integer) As Boolean
            ' The large layout's image size (artwork column less 18 scaled px) picks the tier:
            ' Small up to 1.15 times the cached artwork size, Medium up to 1.1 times a scaled 350,
            ' Large above. With a 100 px cache size a 130 px column gives 112, which is Small.
            Dim imageSize As Integer = Me.artworkColumnWidth - Display.DpiScaledPx(18), artworkSize As PictureSize
            If imageSize <= MusicBee.Settings.EnvironmentConfiguration.CachedArtworkImageSize * 1.15 Then
                artworkSize = PictureSize.Small
            ElseIf imageSize <= Display.GetDpiScaledWidth(350) * 1.1 Then
                artworkSize = PictureSize.Medium
            Else : artworkSize = PictureSize.Large
            End If
            Return Media.AlbumArtworkManager.ThumbCache.IsPictureCached(Me.backingFileList(pictureTopRowIndex).File, artworkSize)
        End Function

        ''' <summary>
        ''' Sets a picture id in the small album and thumbnail layouts, then at once puts the small
        ''' cached thumbnail into the picture at the picture's size.
        ''' </summary>
        Protected Overloads Overrides Function OnTryRetrievePicture(pictureTopRowIndex As Integer, picture As CachedPicture, visibleStartIndex As Integer, visibleEndIndex As Integer) As Boolean
            Dim file As Media.MediaFile = Me.backingFileList(pictureTopRowIndex).File

            If Me.Settings.ListType = MediaListType.SmallAlbumAndTracks OrElse Me.Settings.ListType = MediaListType.Thumbnail Then
                picture.PictureId = Media.AlbumArtworkManager.GetPrimaryPictureId(file)
            End If

            picture.Image.SetImage(New Win32.BitmapGraphicHandler(Sub(g As Graphics) DrawArtwork(g, Media.AlbumArtworkManager.ThumbCache.GetPicture(file, PictureSize.Small), picture.Image.Size)))
            ' True when there is no file. Otherwise, with synchronous retrieval on, the full
            ' picture is produced at once by OnRetrievePicture; else False.
            If file Is Nothing Then
                Return True
            ElseIf Me.parent.synchronousArtworkRetrieval Then
                Return Me.OnRetrievePicture(pictureTopRowIndex, picture)
            End If
            Return False
        End Function

        Protected Overloads Overrides Function OnRetrievePicture(pictureTopRowIndex As Integer, picture As CachedPicture) As Boolean
            Dim file As Media.MediaFile = Me.backingFileList(pictureTopRowIndex).File

            ' The artwork's pixel size depends on the layout; e.g. a thumbnail row 40 px high
            ' without compressed spacing gives 36.
            Dim artworkSizePx As Integer
            Select Case Me.Settings.ListType
                Case MediaListType.SmallAlbumAndTracks
                    artworkSizePx = artworkColumnWidth
                Case MediaListType.LargeAlbumAndTracks
                    artworkSizePx = artworkColumnWidth - Display.DpiScaledPx(18)
                Case MediaListType.Thumbnail
                    artworkSizePx = MyBase.ItemHeight - Display.DpiScaledPx(If(Me.Settings.CompressVerticalSpacing, 2, 4))
                Case Else
                    ' In the remaining layouts a podcast episode without a Guid gets no picture
                    ' and the call returns False.
                    If Me.Settings.ContentLocation.Type = ContentType.Podcast AndAlso TypeOf file Is Media.PodcastEpisode AndAlso CType(file, Media.PodcastEpisode).Guid Is Nothing Then Return False
                    ' Outside radio content a small main-panel picture fills the row less 1 px;
                    ' otherwise it is 4 scaled px smaller than the row.
                    If Me.Settings.ContentLocation.Type <> ContentType.Radio AndAlso MusicBee.Settings.PanelConfiguration.MainPanel.PictureSize = PictureSize.Small Then
                        artworkSizePx = MyBase.ItemHeight - 1
                    Else : artworkSizePx = MyBase.ItemHeight - Display.DpiScaledPx(4)

                    End If
            End Select
            Dim artSize As Size = New Size(artworkSizePx, artworkSizePx), artworkSize As PictureSize
            ' Same tier thresholds as IsPictureCached, applied to this layout's size, so both use
            ' one rule for choosing the cache size.
            If artSize.Width <= MusicBee.Settings.EnvironmentConfiguration.CachedArtworkImageSize * 1.15 Then
                artworkSize = PictureSize.Small
            ElseIf artSize.Width <= Display.GetDpiScaledWidth(350) * 1.1 Then
                artworkSize = PictureSize.Medium
            Else : artworkSize = PictureSize.Large
            End If

            ' With a picture the handler draws from the chosen tier; with no picture only the
            ' cache is filled for that tier.
            If picture IsNot Nothing Then
                picture.Image.SetImage(New Win32.BitmapGraphicHandler(Sub(g As Graphics) DrawArtwork(g, Media.AlbumArtworkManager.ThumbCache.GetPicture(file, artworkSize), artSize)))
            Else
                Media.AlbumArtworkManager.ThumbCache.SavePicture(file, artworkSize)
            End If
            Return True
        End Function

        ''' <summary>
        ''' Paints the artwork from the cache into a cached picture, at its top left corner and
        ''' scaled to fit within size; a file without artwork gets the unknown album picture.
        ''' </summary>
        Private Sub DrawArtwork(ByVal g As Graphics, ByVal artwork As Bitmap, ByVal size As Size)
            If artwork Is Nothing Then
                ImageGenerator.DrawUnknownAlbumThumbIcon(g, New Rectangle(Point.Empty, size), Me.RowColors.Default)
            Else
                ' The smaller ratio keeps the aspect ratio inside size; a 200 x 100 image into 50
                ' x 50 scales by 0.25 and is drawn 50 x 25 at the top left.
                Dim scale As Double = Math.Min(size.Width / artwork.Width, size.Height / artwork.Height)
                g.DrawImage(artwork, 0, 0, CInt(artwork.Width * scale), CInt(artwork.Height * scale))
            End If
        End Sub

        ''' <summary>
        ''' In the small album layout an album's header rows show no cells: each draws its strip of
        ''' the album's picture and of the picture fields beside it.
        ''' </summary>
        Protected Overrides Sub OnDrawItem(ByVal g As Graphics, ByVal rowIndex As Integer, ByVal columnsBounds As Rectangle, ByVal columnStartIndex As Integer, ByVal columnEndIndex As Integer, ByVal fillBrush As SolidBrush, ByVal state As ControlElementState, ByVal rightPaddingBounds As Rectangle)
            ' The first active rule that the row's file matches gives the row its highlight: the
            ' colour block (or icon) of the Highlight column, and the text colour when the rule
            ' includes the text.
            Me.blockColorHighlighting = Color.Empty : Me.blockIconHighlighting = Nothing : Me.textColorHighlighting = Color.Empty
            ' Rows past the end of the file list get no file and thus no highlight.
            Dim file As Media.MediaFile = If(rowIndex < Me.backingFileList.Length, Me.backingFileList(rowIndex).File, Nothing)
            ' Rules are tested only when the Highlight column is shown or some rule colours text;
            ' otherwise all three highlight fields stay empty for this row.
            If file IsNot Nothing AndAlso (Me.isHighlightFieldDisplayed OrElse HighlightingRulesManager.AnyTextFileRules) Then
                For Each rule As HighlightingRule In HighlightingRulesManager.ActiveFileRules
                    If rule.Filter.Compare(file) Then
                        Me.blockColorHighlighting = rule.Color : Me.blockIconHighlighting = rule.Icon
                        If rule.IncludeText Then Me.textColorHighlighting = rule.Color
                        Exit For
                    End If
                Next
            End If
            ' Every row except a small-layout Header1 row goes to the base drawing.
            If Me.Settings.ListType <> MediaListType.SmallAlbumAndTracks OrElse Me.backingRowList Is Nothing OrElse rowIndex >= Me.backingRowList.Length OrElse Me.backingRowList(rowIndex).RowType <> RowType.Header1 Then
                MyBase.OnDrawItem(g, rowIndex, columnsBounds, columnStartIndex, columnEndIndex, fillBrush, state, rightPaddingBounds)
                Return
            End If
            ' A header row is filled across the full client width in the state's colour, then the
            ' album picture strip is drawn over it.
            Dim rowBounds As New Rectangle(0, columnsBounds.Y, MyBase.ClientSize.Width, columnsBounds.Height)
            Me.RowColors(state).FillRectangle(g, rowBounds)
            Me.OnDrawItemPicture(g, rowIndex, rowIndex, True)
            Dim clip As Region = g.Clip
            ' The clip is narrowed to this row so only the slice of the album's text that falls
            ' inside it is painted, and it is restored afterwards.
            g.SetClip(rowBounds, Drawing2D.CombineMode.Intersect)
            ' The text is positioned from the picture location of the album's top row, so every
            ' header row draws the same text block offset to where the album starts.
            Me.DrawPictureText(g, Me.RowColors(state), Me.backingFileList(rowIndex).File, Me.artworkColumnsSize, Me.PictureLocation(Me.backingRowList(rowIndex).PictureTopRowIndex))
            g.Clip = clip
        End Sub

        Private Sub DrawPictureText(g As Graphics, colors As ColorElement, file As Media.MediaFile, scaledImageSize As Size, Optional offset As Point = Nothing)
            ' Only the two album layouts have picture text.
            If Me.Settings.ListType <> MediaListType.SmallAlbumAndTracks AndAlso Me.Settings.ListType <> MediaListType.LargeAlbumAndTracks Then Return
            Dim statusAlertOffset As Integer = offset.Y
            ' In the large layout without grouping headers the text starts 2 scaled px lower.
            If Me.Settings.ListType <> MediaListType.SmallAlbumAndTracks AndAlso Not Me.showGroupingHeader Then statusAlertOffset += Display.DpiScaledPx(2)

            Dim fieldAlignment As ContentAlignment
            Dim statusAlertBounds As Rectangle
            Dim ratingsOffset As Point
            ' Text beside the picture (small layout, or large layout with text on the right) is
            ' left-aligned, starting past the artwork column. The small layout runs it to the
            ' client's right less margins; the large layout limits it to column 1's width less
            ' margins and an icon.
            If Me.Settings.ListType = MediaListType.SmallAlbumAndTracks OrElse Me.Settings.AlbumAndTracksLayout.TextOnRight Then
                fieldAlignment = ContentAlignment.MiddleLeft
                statusAlertBounds = New Rectangle(New Point(offset.X + Me.artworkColumnWidth, statusAlertOffset), Nothing)
                If Me.Settings.ListType = MediaListType.SmallAlbumAndTracks Then
                    statusAlertBounds.X += Display.DpiScaledPx(5)
                    statusAlertBounds.Width = MyBase.ClientSize.Width - Me.artworkColumnWidth - Display.DpiScaledPx(4 + 8)
                Else
                    statusAlertBounds.X += Display.DpiScaledPx(3)
                    statusAlertBounds.Width = Me.parent.Columns(1).Width - Display.DpiScaledPx(6 + 3) - Display.IconSize
                End If
                ratingsOffset = New Point(statusAlertBounds.X - Display.DpiScaledPx(2), statusAlertBounds.Y + Display.DpiScaledPx(3))
            Else
                fieldAlignment = ContentAlignment.MiddleCenter
                ' Text below the picture is centred and starts 6 scaled px under the artwork
                ' square, whose side is the artwork column less 18 scaled px.
                statusAlertBounds = New Rectangle(New Point(Display.DpiScaledPx(4), statusAlertOffset + Me.artworkColumnWidth - Display.DpiScaledPx(18) + Display.DpiScaledPx(6)), New Size(Me.artworkColumnWidth - Display.DpiScaledPx(8), Nothing))
                ' It then moves up by however much shorter the scaled image is than that square,
                ' e.g. a 132 px square holding a 100 px tall image moves it up 32 px.
                statusAlertBounds.Y -= (Me.artworkColumnWidth - Display.DpiScaledPx(18) - scaledImageSize.Height)
                ' Stars are centred horizontally under the picture.
                ratingsOffset = New Point(statusAlertBounds.X + (statusAlertBounds.Width - Me.ratingsHandler.Bounds.Width) \ 2, statusAlertBounds.Y + Display.DpiScaledPx(3))
            End If

            Dim statusAlertLeft As Integer = statusAlertBounds.X
            ' Seven picture fields are drawn as successive lines; statusAlertBounds.Y is the
            ' running line top.
            For fieldIndex As Integer = 0 To 6
                Dim tagCode As Media.TagCode = Me.GetPictureFieldCode(fieldIndex)
                statusAlertBounds.X = statusAlertLeft
                Dim statusAlertTop As Integer = statusAlertBounds.Y
                Dim isHighlight As Boolean = tagCode = Media.TagCode.Highlight

                ' A virtual tag whose first mapping rule reads the Highlight field is also treated
                ' as a highlight field.
                Dim tagIndex As Integer = Media.File.Tagging.VirtualTags.GetTagIndex(tagCode)
                If tagIndex <> -1 Then
                    With Media.File.Tagging.VirtualTags.TagMappingTemplate(tagIndex).Rules
                        If .Length > 0 AndAlso .First.Field = Media.TagCode.Highlight Then isHighlight = True
                    End With
                End If

                Dim statusAlert As Win32.SynchronisedBitmap = Nothing
                ' The first active rule the file matches supplies the icon when it names an icon
                ' file. With text on the right the text then moves right by the icon width plus 5
                ' px.
                If isHighlight Then
                    For i As Integer = 0 To HighlightingRulesManager.ActiveFileRules.Length - 1
                        With HighlightingRulesManager.ActiveFileRules(i)
                            If .Filter.Compare(file) Then
                                If Not String.IsNullOrEmpty(.IconFilename) Then statusAlert = .Icon
                                If statusAlert Is Nothing OrElse Not Me.Settings.AlbumAndTracksLayout.TextOnRight Then Exit For
                                statusAlertBounds.X += .Icon.Width + 5
                                Exit For
                            End If
                        End With
                    Next i
                End If

                Dim contrast As Double = Me.Settings.AlbumAndTracksLayout.Contrast(fieldIndex)
                ' The text colour comes from artworkTextOverrideColor unless that is empty or the
                ' background is transparent. It is blended against the back colour, or mid grey
                ' for a transparent one, by the field's contrast; 0 means full contrast and 70
                ' gives 0.7.
                Dim textColor As Color = ColorElement.GetMidColor(If(artworkTextOverrideColor.IsEmpty OrElse colors.BackColor = Color.Transparent, colors.ForeColor, artworkTextOverrideColor), If(colors.BackColor = Color.Transparent, Color.FromArgb(128, 128, 128), colors.BackColor), If(contrast = Nothing, 1.0, (contrast / 100.0)))

                Dim font As Font = Me.GetPictureFieldFont(fieldIndex) : If font Is Nothing Then font = Fonts.Default
                ' An empty field slot (code 0) draws no text, though a highlight icon found above
                ' is still rendered.
                If Not tagCode = Nothing Then
                    If Media.Fields.GetDataType(tagCode) = DataType.Rating Then
                        Dim rating As Double
                        ' Unparsable values give -1. Auto-calculated album ratings stay on 0 to
                        ' 100 but, with half ratings disabled, round to whole stars: 70 / 20 = 3.5
                        ' rounds away from zero to 4, giving 80. Other values from 1 to 5 are
                        ' scaled by 20.
                        If Not Double.TryParse(file(tagCode), rating) Then
                            rating = -1
                        ElseIf tagCode = Media.TagCode.RatingAlbum AndAlso MusicBee.Settings.TaggingSettings.MetaData.AutoCalcAlbumRatings Then
                            If rating > 0 AndAlso MusicBee.Settings.TaggingSettings.MetaData.DisableHalfRatings Then rating = Math.Round(rating / 20, MidpointRounding.AwayFromZero) * 20
                        ElseIf rating > 0 AndAlso rating <= 5 Then : rating *= 20
                        End If

                        Dim blendedRatingColors As ColorElement = New ColorElement() With {.BackColor = colors.BackColor}
                        If Me.IsTransparentBackground Then
                            blendedRatingColors.ForeColor = textColor
                            blendedRatingColors.ForeColor2 = Color.FromArgb(30, 128, 128, 128)
                        Else
                            ' ForeColor is first set to the text colour, and only then are the
                            ' indexer values at 0.85 and 0.1 read, replacing ForeColor and setting
                            ' ForeColor2.
                            With blendedRatingColors : .ForeColor = textColor : .ForeColor = blendedRatingColors(0.85) : .ForeColor2 = blendedRatingColors(0.1)
                            End With
                        End If

                        Me.ratingsHandler.Colors = blendedRatingColors
                        Me.ratingsHandler.Location = ratingsOffset
                        Me.ratingsHandler.DrawStars(g, rating / 20.0, -1.0, True)
                        ' A rating line always takes one full ItemHeight.
                        statusAlertBounds.Y += MyBase.ItemHeight

                    Else : If font Is Nothing Then font = Fonts.Default
                        ' Lines are one font height plus 1 scaled px. Text beside the picture in
                        ' the large layout is at least ItemHeight tall, growing past it by the
                        ' extra font height; ItemHeight 20, default font 15 and a 25 px line give
                        ' 30.
                        Dim lineHeight As Integer = Display.GetFontHeight(font) + Display.DpiScaledPx(1)
                        If Me.Settings.ListType = MediaListType.SmallAlbumAndTracks OrElse Not Me.Settings.AlbumAndTracksLayout.TextOnRight Then
                            statusAlertBounds.Height = lineHeight
                        Else : statusAlertBounds.Height = If(lineHeight <= ItemHeight, ItemHeight, lineHeight + ItemHeight - Display.DefaultFontHeight)
                        End If

                        Dim s As String = file(tagCode)
                        ' An empty album or album artist shows a translated placeholder; other
                        ' empty fields draw no text.
                        If s.Length = 0 Then
                            If tagCode = Media.TagCode.Album Then
                                s = Localisation.GetTranslation("Main.msg.UnAl", "Unknown Album")
                            ElseIf tagCode = Media.TagCode.AlbumArtist Then
                                s = Localisation.GetTranslation("Main.msg.UnAr", "Unknown Artist")
                            End If
                        End If

                        If s.Length > 0 Then
                            ' Below the picture, if half the spare width exceeds the icon plus 5
                            ' scaled px, the icon moves in beside the centred text. A 120 px line
                            ' with 60 px text leaves 30 per side, and a 16 px icon needs 21, so
                            ' the icon moves 9 px right. Otherwise the text shifts past the icon
                            ' and is left-aligned.
                            If statusAlert IsNot Nothing AndAlso Not Me.Settings.AlbumAndTracksLayout.TextOnRight Then
                                Dim otherWidth As Integer = statusAlertBounds.Width
                                Dim textWidth As Integer = System.Windows.Forms.TextRenderer.MeasureText(g, s, font, statusAlertBounds.Size, System.Windows.Forms.TextFormatFlags.NoPrefix Or System.Windows.Forms.TextFormatFlags.NoPadding).Width
                                Dim textOverflowHalf As Integer = (otherWidth - textWidth) \ 2
                                If textOverflowHalf > statusAlert.Width + Display.DpiScaledPx(5) Then
                                    statusAlertLeft += textOverflowHalf - statusAlert.Width - Display.DpiScaledPx(5)
                                    fieldAlignment = ContentAlignment.MiddleCenter
                                Else
                                    statusAlertBounds.X += statusAlert.Width + Display.DpiScaledPx(5)
                                    fieldAlignment = ContentAlignment.MiddleLeft
                                End If
                            End If
                            ' Picture text uses half the configured shadow weight and no padding.
                            TextRendering.DrawTextWithShadow(g, s, font, statusAlertBounds, textColor, colors.BackColor, fieldAlignment, TextTrimStyle.EndEllipsis, TextPaddingStyle.None, Me.Settings.TextShadowWeight / 2.0, Me.parent.OverlayOpactity, 100)
                            statusAlertBounds.Y += statusAlertBounds.Height
                        Else : If statusAlert IsNot Nothing Then statusAlertBounds.Y += statusAlertBounds.Height
                        End If

                    End If
                End If

                ' The icon is centred on its line: with a 16 px icon on a 20 px line, (16 - 20) \
                ' 2 is -2, so it is drawn 1 px below the line top.
                If statusAlert IsNot Nothing Then statusAlert.Render(g, New Point(statusAlertLeft, statusAlertTop - 1 - (statusAlert.Height - statusAlertBounds.Height) \ 2))
                ' Stars for a later rating field start 3 scaled px below the current line top.
                ratingsOffset.Y = statusAlertBounds.Y + Display.DpiScaledPx(3)
            Next
        End Sub

    End Class

End Class
