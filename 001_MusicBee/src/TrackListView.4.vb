' Paints the rows of a track list grid in several view modes through one PaintItem override, which
' branches on subIndex and ViewMode. A subIndex of -1 draws the base item and then a bottom fade
' line. List and thumbnail modes draw either a group header (a row with no track, labelled from
' the next row's secondary tag) or a track row. The album modes use the AlbumRow kind to draw
' sub-group headings, a two-row artist header band, or ordinary track rows with separators and
' collapse labels. Colours come from the theme's Normal scheme unless a skin panel scheme has a
' non-empty accent colour, and in transparent mode clipping is set to the item rectangle and then
' reset to empty.
Partial Friend Class TrackListView
    Inherits GridControlBase

    Implements IGridSource

#Region "Classes, Enums & Variables"
    Partial Protected Class AlbumTrackGrid
        Inherits GridControlBase.ListItemBase

        ''' <summary>
        ''' When False, no collapse label is drawn in either the header band or a track row, and
        ''' AndAlso keeps TryGetCollapseLabel from being called at all.
        ''' </summary>
        Protected ShowCollapseLabels As Boolean
        Private Shared ReadOnly GridLineColor As Color

#End Region

#Region "Draw"
        ''' <summary>
        ''' Paints one item for the current view mode. The flags parameter may be changed to Dimmed,
        ''' which affects only this call. In the header band branch, row is reused as a cursor that
        ''' moves past the band.
        ''' </summary>
        Protected Overrides Sub PaintItem(ByVal g As Graphics, ByVal row As Integer, ByVal itemrect As Rectangle, ByVal col As Integer, ByVal subIndex As Integer, ByVal b As SolidBrush, ByVal flags As ArtworkRenderer, ByVal selrect As Rectangle)
            ' Passed to BackColorAt for every background fill below: 1 when no _origin is set, 0
            ' otherwise.
            Dim backPos As Double = If(_origin Is Nothing, 1, 0)

            ' The base paint runs first so that the fade line is drawn over it along the item's
            ' last pixel row.
            If subIndex = -1 Then
                MyBase.PaintItem(g, row, itemrect, col, subIndex, b, flags, selrect)
                Dim mode As ThumbnailMode = Me.ViewMode
                ' Only list and thumbnail modes with a non-empty bottom border accent get this
                ' line. It fades from AccentColor at the left to HoverColor at the right.
                If (mode = ThumbnailMode.List OrElse mode = ThumbnailMode.Thumbnail) AndAlso Not Me.BottomBorder.AccentColor.IsEmpty Then
                    ArtworkIcons.DrawFadingLine(g, New Point(itemrect.X, itemrect.Bottom - 1), Me.BottomBorder.AccentColor, New Point(itemrect.Right - 1, itemrect.Bottom - 1), Me.BottomBorder.HoverColor)
                End If
            ElseIf Me.ViewMode = ThumbnailMode.List OrElse Me.ViewMode = ThumbnailMode.Thumbnail Then
                Dim track As MediaFile = Me.Items(row).Track
                ' A row without a track is treated as a group header. The flag is kept on the
                ' instance, so it holds the result for the row painted most recently.
                Me.IsHeaderRow = (track Is Nothing)
                ' Header rows in Thumbnail mode skip this block and go on through the track path
                ' with a Nothing track.
                If Me.IsHeaderRow AndAlso Me.ViewMode = ThumbnailMode.List Then
                    If b IsNot Nothing Then
                        b.Color = Me.Theme.Normal.BackColorAt(backPos)
                        g.FillRectangle(b, itemrect)
                        If selrect.Width > 0 Then
                            g.FillRectangle(b, selrect)
                        End If
                    End If
                    ' The header spans the whole scrollable width. With ItemWidth 800 and a
                    ' horizontal scroll of 120, X becomes -120 and the width 920, so the right
                    ' edge stays at 800.
                    Dim availableWidth As Integer = DirectCast(Me, ScrollHost).ItemWidth
                    itemrect.Width = availableWidth + Me.ScrollPosition.X
                    itemrect.X = -Me.ScrollPosition.X
                    ' The bold font is used when no header font is set or when the owner is in
                    ' Mini panel style.
                    Dim fsGroupText As Font = If(Me.Context.Header.Font Is Nothing OrElse Me.Owner.PanelStyle = ViewKind.Mini, Fonts.BoldFont, Me.Context.Header.Font)
                    ' The label comes from the track on the following row, so a header row must
                    ' have a track row after it.
                    Dim groupText As String = Me.Items(row + 1).Track.GetTagValue(Me.Context.SecondaryTag)
                    If groupText.Length = 0 Then
                        ' An empty tag value becomes the localised "Unknown {0}" filled with the
                        ' tag's name, and AlbumAndYear is shown with the Album name.
                        groupText = String.Format(Localiser.GetText("Main.msg.Unkn{0", "Unknown {0}"), TagCache.GetTagName(If(Me.Context.SecondaryTag = MusicBee.Media.TagCode.AlbumAndYear, MusicBee.Media.TagCode.Album, Me.Context.SecondaryTag)))
                    End If
                    ' The measured text width sets where the fade line starts, so the line fills
                    ' the rest of the header. It ends 5 scaled pixels from the right and sits 3
                    ' scaled pixels above the bottom.
                    Dim txtw As Integer = TextRenderHelper.MeasureText(g, groupText, fsGroupText, Size.Empty, TextFlags.EndEllipsis, TextTrimming.None).Width
                    ArtworkIcons.DrawFadingLine(g, New Point(itemrect.X + txtw, itemrect.Bottom - DisplayScale.ScaleTable(3)), BarImageRenderer.SkinColors.Panels(0).LineColor1, New Point(itemrect.Right - DisplayScale.ScaleTable(5), itemrect.Bottom - DisplayScale.ScaleTable(3)), BarImageRenderer.SkinColors.Panels(0).LineColor2)
                    Dim headerScheme As ColorScheme = BarImageRenderer.SkinColors.Panels(0).TextScheme
                    ' The text uses the theme colour scaled by the header ColorPercent (60 gives
                    ' 0.6), unless the skin panel's text scheme has an accent colour, in which
                    ' case that scheme is scaled instead.
                    TextRenderHelper.DrawText(g, groupText, fsGroupText, If(headerScheme.AccentColor.IsEmpty, Me.Theme.Normal.ScaleColor(Me.Context.Header.ColorPercent / 100), headerScheme.ScaleColor(Me.Context.Header.ColorPercent / 100)), itemrect, ContentAlignment.BottomLeft, TextFlags.EndEllipsis, TextTrimming.Ellipsis)
                    ' Returning here skips the track painting below for list-mode headers.
                    Return
                End If
                ' Called before any base PaintItem call in this branch, whichever path is taken.
                Me.LoadTagLabels(track)
                ' A playlist entry whose file is missing but which still has a FilePath is drawn
                ' dimmed. Hovered and selected rows keep their own flags.
                If TypeOf CObj(track) Is PlaylistEntry AndAlso flags <> ArtworkRenderer.Hover AndAlso flags <> ArtworkRenderer.Selected AndAlso track.Path.GetFileKind() = FileKind2.Missing AndAlso DirectCast(CObj(track), PlaylistEntry).FilePath IsNot Nothing Then
                    flags = ArtworkRenderer.Dimmed
                End If
                ' A podcast playlist entry with no FilePath is painted with col and subIndex both
                ' forced to 1.
                If Me.Context.SourceInfo.Kind = PlaylistKind.Podcast AndAlso TypeOf CObj(track) Is PlaylistEntry AndAlso DirectCast(CObj(track), PlaylistEntry).FilePath Is Nothing Then
                    MyBase.PaintItem(g, row, itemrect, 1, 1, b, flags, selrect)
                Else
                    MyBase.PaintItem(g, row, itemrect, col, subIndex, b, flags, selrect)
                End If
                ' Hovered and selected rows get no bottom fade line, so the border does not cut
                ' across their highlight.
                If Not Me.BottomBorder.AccentColor.IsEmpty AndAlso flags <> ArtworkRenderer.Hover AndAlso flags <> ArtworkRenderer.Selected Then
                    ArtworkIcons.DrawFadingLine(g, New Point(itemrect.X, itemrect.Bottom - 1), Me.BottomBorder.AccentColor, New Point(itemrect.Right - 1, itemrect.Bottom - 1), Me.BottomBorder.HoverColor)
                End If
            Else
                ' In the album modes, the kind of the AlbumRow chooses between a sub-group
                ' heading, the artwork/header rows, and ordinary track rows.
                Dim entry As AlbumRow = Me.Rows(row)

                ' Full rows are sub-group headings, labelled with the SubGroupTag value of the
                ' track that follows them.
                If entry.Kind = RowKind.Full Then
                    If b IsNot Nothing Then
                        b.Color = Me.Theme.Normal.BackColorAt(backPos)
                        g.FillRectangle(b, itemrect)
                        If selrect.Width > 0 Then
                            g.FillRectangle(b, selrect)
                        End If
                    End If
                    Dim subScheme As ColorScheme = BarImageRenderer.SkinColors.Panels(1).SubHeaderScheme
                    Dim subColor As Color
                    If subScheme.AccentColor.IsEmpty Then
                        subColor = Me.Theme.Normal.ScaleColor(Me.Context.Theme.SubGroupColorPercent / 100)
                    Else
                        ' The scheme's back colour is set to the theme background before
                        ' ScaleColor is applied to it.
                        subScheme.BackColor = Me.Theme.Normal.BackColor
                        subColor = subScheme.ScaleColor(Me.Context.Theme.SubGroupColorPercent / 100)
                    End If
                    Dim subFont As Font = If(Me.Context.Theme.SubGroupFont, Fonts.ItalicFont)
                    Dim subTrack As MediaFile
                    Dim textLeft As Integer
                    If Me.ViewMode = ThumbnailMode.GridAlbumAndTracks Then
                        ' In grid mode, the heading takes its track from the first cell of this
                        ' row.
                        subTrack = Me.Tracks(Me.CellIndex(row, 0))
                        Dim cellRect As Rectangle = itemrect
                        ' Text starts after the artwork, the border and 20 scaled pixels. The cell
                        ' rectangle starts 1 scaled pixel further right, and the text start is
                        ' then moved 2 scaled pixels back left.
                        textLeft = Me.ArtworkWidth + BorderWidth + DisplayScale.ScaleTable(20)
                        cellRect.X = textLeft + DisplayScale.ScaleTable(1)
                        textLeft -= DisplayScale.ScaleTable(2)
                        ' Grid lines are drawn only outside compact mode. Each column gets a line
                        ' under its cell when the next row has a cell there (CellIndex is not -1),
                        ' with X stepping by CellWidth. The pen alpha is 175 when transparent and
                        ' 255 otherwise.
                        If Not Me._compactMode Then
                            cellRect.Width = Me.CellWidth - DisplayScale.ScaleTable(48)
                            cellRect.Y -= 1
                            Using gridPen As New Pen(Color.FromArgb(If(Me.IsTransparent(), 175, 255), GridLineColor))
                                For i As Integer = 0 To Me.ColumnCount - 1
                                    If Me.CellIndex(row + 1, i) <> -1 Then
                                        g.DrawLine(gridPen, cellRect.X, cellRect.Bottom, cellRect.Right, cellRect.Bottom)
                                    End If
                                    cellRect.X += Me.CellWidth
                                Next
                            End Using
                        End If
                    Else
                        ' Outside grid mode, the heading is labelled from the track on the next
                        ' row.
                        subTrack = Me.Items(row + 1).Track
                        ' A row counts as collapsed only when the collapse level is above 0,
                        ' compact mode is on, and the entry itself is collapsed.
                        Dim collapsed As Boolean = Me.Context.Theme.CollapseLevel > 0 AndAlso Me.CompactMode AndAlso entry.IsCollapsed()
                        ' The indent is 0 when collapsed without ExtendIndent, otherwise the first
                        ' column's width, less the horizontal scroll. For example, column widths
                        ' 40 and 30 with ExtendIndent and no scroll give 70.
                        textLeft = If(collapsed AndAlso Not Me.Context.Theme.ExtendIndent, 0, Me.Owner.Columns(0).Width) - Me.ScrollPosition.X
                        If Me.ViewMode = ThumbnailMode.SmallAlbumAndTracks Then
                            textLeft -= DisplayScale.ScaleTable(3)
                        ElseIf Me.Context.Theme.ExtendIndent AndAlso Not collapsed Then
                            textLeft += Me.Owner.Columns(1).Width
                        End If
                    End If
                    Dim subText As String = subTrack.GetTagValueFormatted(Me.Context.Theme.SubGroupTag, FormatMode.Display)
                    ' A non-empty disc-number value gets the localised field label put in front of
                    ' it (for example "Disc 2"). An empty value stays empty.
                    If Me.Context.Theme.SubGroupTag = MusicBee.Media.TagCode.DiscNo AndAlso subText.Length > 0 Then
                        subText = Localiser.GetFieldLabel(CType(52, MusicBee.Media.TagCode), "Disc") & " " & subText
                    End If
                    ' The text box runs from textLeft to the item width. Its background is
                    ' transparent when the control is transparent.
                    TextRenderHelper.DrawFormattedText(g, subText, subFont, New Rectangle(textLeft, itemrect.Y, DirectCast(Me, ScrollHost).ItemWidth - textLeft, Me.RowHeight), subColor, If(Me.IsTransparent(), Color.Transparent, Me.Theme.Normal.BackColor), ContentAlignment.MiddleLeft, TextTrimming.Ellipsis, TextFlags.EndEllipsis, Me.Context.Scale, 100)
                    Me.DrawRowMarkers(g, row, row, True)
                ElseIf entry.HasPlayableKind() Then
                    If Me.ViewMode = ThumbnailMode.SmallAlbumAndTracks Then
                        ' The artwork area starts at the row returned by GetSelectedIndex and is
                        ' AlbumMinRows rows tall, so it can reach past the row being painted.
                        Dim selectedIndex As Integer = entry.GetSelectedIndex()
                        Dim artRect As Rectangle = Me.GetRowBounds(selectedIndex)
                        artRect.Height = Me.AlbumMinRows * Me.RowHeight
                        If b IsNot Nothing Then
                            g.FillRectangle(b, artRect)
                            If selrect.Width > 0 Then
                                g.FillRectangle(b, selrect)
                            End If
                        End If
                        ' A separator is drawn across the top of the artwork area for every album
                        ' except one whose area starts at row 0.
                        If selectedIndex > 0 Then
                            Dim grabScheme As ColorScheme = BarImageRenderer.SkinColors.Panels(1).GrabScheme
                            Dim c1, c2 As Color
                            ' When the grab scheme has no back colour, both ends use the same
                            ' blended colour, so the line is solid.
                            If grabScheme.BackColor.IsEmpty Then
                                c1 = Me.Theme.Normal.BlendWithBack(0.1)
                                c2 = c1
                            Else
                                c1 = grabScheme.BackColor
                                c2 = grabScheme.GradientEndColor
                            End If
                            ArtworkIcons.DrawFadingLine(g, New Point(DisplayScale.ScaleTable(2), artRect.Y + DisplayScale.ScaleTable(2)), c1, New Point(artRect.Right - DisplayScale.ScaleTable(3), artRect.Y + DisplayScale.ScaleTable(2)), c2)
                        End If
                        Me.DrawRowMarkers(g, row, selectedIndex, False)
                        Dim artTrack As MediaFile = Me.Items(row).Track
                        ' In transparent mode, clipping limits the tag drawing, which starts at
                        ' the top of the artwork area, to this row. The clip is reset right after.
                        If Me.IsTransparent() Then
                            NativeClipHelpers.SetClipRegion(g, itemrect)
                        End If
                        Me.DrawItemTags(g, Me.Theme.Normal, artTrack, Size.Empty, New Point(DisplayScale.ScaleTable(4), artRect.Y + DisplayScale.ScaleTable(6)))
                        If Me.IsTransparent() Then
                            NativeClipHelpers.SetClipRegion(g, Rectangle.Empty)
                        End If
                    Else
                        ' The header band is two rows tall. A Left row starts the band, so row
                        ' moves ahead by 2. A Right row is the band's second row, so Y moves up
                        ' one row and row moves ahead by 1. For example, Left at 4 and Right at 5
                        ' both reach row 6 with prevIndex 4.
                        Dim areaForArtists As New Rectangle(0, itemrect.Y, DirectCast(Me, ScrollHost).ClientSize().Width, Me.RowHeight * 2)
                        Dim prevIndex As Integer = 0
                        Select Case entry.Kind
                            Case RowKind.Left
                                prevIndex = row
                                row += 2
                            Case RowKind.Right
                                prevIndex = row - 1
                                row += 1
                                areaForArtists.Y -= Me.RowHeight
                        End Select
                        If Me.IsTransparent() Then
                            NativeClipHelpers.SetClipRegion(g, itemrect)
                        End If
                        If b IsNot Nothing Then
                            b.Color = Me.Theme.Normal.BackColorAt(backPos)
                            g.FillRectangle(b, areaForArtists)
                            If selrect.Width > 0 Then
                                g.FillRectangle(b, selrect)
                            End If
                        End If

                        Dim groupTrack As MediaFile
                        If Me.ViewMode <> ThumbnailMode.GridAlbumAndTracks Then
                            ' If a Full sub-group heading comes right after the band, it is
                            ' skipped so that groupTrack is a real track row.
                            If Me.Rows(row).Kind = RowKind.Full Then
                                row += 1
                            End If
                            groupTrack = Me.Items(row).Track
                        Else
                            ' In grid mode, the track comes from the row three past the band's
                            ' start.
                            groupTrack = Me.GetTrackForRow(Me.Rows(prevIndex + 3))
                        End If

                        Dim normalScheme As ColorScheme = Me.Theme.Normal
                        Dim artistScheme As ColorScheme = BarImageRenderer.SkinColors.Panels(1).TextScheme
                        ' ystart is the text baseline: the band bottom less 7 scaled pixels, or 12
                        ' in grid mode.
                        Dim ystart As Integer = areaForArtists.Bottom - DisplayScale.ScaleTable(If(Me.ViewMode <> ThumbnailMode.GridAlbumAndTracks, 7, 12))
                        Dim artist1 As String
                        Dim artistFont As Font = Nothing
                        Dim artistColor As Color
                        Dim artistRC As Rectangle = Rectangle.Empty
                        ' A first header tag of 0 draws no first text. artist1 stays empty and
                        ' artistRC stays Empty, so the second text's position is worked out from X
                        ' 0.
                        If Me.Context.Theme.HeaderTags(0) = 0 Then
                            artist1 = ""
                        Else
                            artist1 = groupTrack.GetTagValueFormatted(Me.Context.Theme.HeaderTags(0), FormatMode.Display)
                            ' An empty value becomes "Unknown Artist" for AlbumArtist and the
                            ' generic unknown text for any other tag.
                            If artist1.Length = 0 Then
                                If Me.Context.Theme.HeaderTags(0) <> MusicBee.Media.TagCode.AlbumArtist Then
                                    artist1 = Localiser.UnknownText
                                Else
                                    artist1 = Localiser.GetText("Main.msg.UnAr", "Unknown Artist")
                                End If
                            End If
                            artistFont = If(Me.Context.Theme.HeaderFonts(0), If(Me.ViewMode <> ThumbnailMode.GridAlbumAndTracks, Fonts.BoldPlus15Font, Fonts.HeaderFont))
                            If Not artistScheme.AccentColor.IsEmpty Then
                                artistColor = artistScheme.ScaleColor(Me.Context.Theme.HeaderColorPercents(0) / 100)
                            Else
                                artistColor = normalScheme.ScaleColor(Me.Context.Theme.HeaderColorPercents(0) / 100)
                            End If
                            ' The box is one font height tall and ends at ystart. It is shifted
                            ' left by the horizontal scroll.
                            artistRC = New Rectangle(DisplayScale.ScaleTable(2) - Me.ScrollPosition.X, ystart - DisplayScale.GetFontHeight(artistFont), areaForArtists.Width, DisplayScale.GetFontHeight(artistFont))
                            TextRenderHelper.DrawFormattedText(g, artist1, artistFont, artistRC, artistColor, normalScheme.BackColor, ContentAlignment.MiddleLeft, TextTrimming.Ellipsis, TextFlags.SingleLine, 0, 100)
                        End If
                        Dim hasRow1 As Boolean = (Me.Context.Theme.HeaderSubTags(1) <> 0)
                        If hasRow1 Then
                            Dim artist2 As String = groupTrack.GetTagValueFormatted(Me.Context.Theme.HeaderSubTags(1), FormatMode.Display)
                            If artist2.Length > 0 Then
                                ' The second text starts 30 scaled pixels after the first text's
                                ' measured width and is right-aligned in the space left over. For
                                ' example, X 2 plus width 150 plus 30 gives 182.
                                Dim x2 As Integer = artistRC.X + TextRenderHelper.MeasureFormattedText(g, artist1, artistFont, Size.Empty, TextFlags.SingleLine).Width + DisplayScale.ScaleTable(30)
                                artistFont = If(Me.Context.Theme.HeaderFonts(1), If(Me.ViewMode <> ThumbnailMode.GridAlbumAndTracks, Fonts.BoldPlus15Font, Fonts.HeaderFont))
                                If Not artistScheme.AccentColor.IsEmpty Then
                                    artistColor = artistScheme.ScaleColor(Me.Context.Theme.HeaderColorPercents(1) / 100)
                                Else
                                    artistColor = normalScheme.ScaleColor(Me.Context.Theme.HeaderColorPercents(1) / 100)
                                End If
                                TextRenderHelper.DrawFormattedText(g, artist2, artistFont, New Rectangle(x2, ystart - DisplayScale.GetFontHeight(artistFont), areaForArtists.Width - x2, DisplayScale.GetFontHeight(artistFont)), artistColor, normalScheme.BackColor, ContentAlignment.MiddleRight, TextTrimming.Ellipsis, TextFlags.SingleLine, 0, 100)
                            End If
                        End If

                        ' The underline starts 5 scaled pixels in only when there is no horizontal
                        ' scroll, and it sits 1 scaled pixel below the baseline.
                        Dim pt1 As New Point(If(Me.ScrollPosition.X = 0, DisplayScale.ScaleTable(5), 0), ystart + DisplayScale.ScaleTable(1))
                        Dim pt2 As New Point(areaForArtists.Right - DisplayScale.ScaleTable(5), pt1.Y)
                        ' Grid mode draws a plain line in HeaderColor. Other modes draw a fading
                        ' line, using the alternate colours when a second header tag is
                        ' configured.
                        If Me.ViewMode = ThumbnailMode.GridAlbumAndTracks Then
                            Using gridBorderPen As New Pen(HeaderColor)
                                g.DrawLine(gridBorderPen, pt1, pt2)
                            End Using
                        ElseIf Not hasRow1 Then
                            ArtworkIcons.DrawFadingLine(g, pt1, BarImageRenderer.SkinColors.Panels(1).LineColor1, pt2, BarImageRenderer.SkinColors.Panels(1).LineColor2)
                        Else
                            ArtworkIcons.DrawFadingLine(g, pt1, BarImageRenderer.SkinColors.Panels(1).AltLineColor1, pt2, BarImageRenderer.SkinColors.Panels(1).AltLineColor2)
                        End If

                        ' Here row is the first row after the band, moved one further if a
                        ' sub-group heading was skipped. The collapse label for row - 2 is drawn
                        ' at the right of the band and is underlined when the band equals
                        ' ClickBounds.
                        If row > 2 Then
                            Dim collapseText As String = Nothing
                            If Me.ShowCollapseLabels AndAlso Me.TryGetCollapseLabel(row - 2, areaForArtists, collapseText) Then
                                Dim labelFont As Font = Fonts.SmallFont
                                If areaForArtists = Me.ClickBounds Then
                                    labelFont = Fonts.SmallUnderlineFont
                                End If
                                TextRenderHelper.DrawText(g, collapseText, labelFont, Me.Theme.Normal.AccentColor, If(Me.IsTransparent(), Color.Empty, Me.Theme.Normal.BackColor), areaForArtists, ContentAlignment.MiddleRight, TextFlags.SingleLine, TextTrimming.None)
                            End If
                            ' Markers are drawn from the band's starting row only when the band
                            ' does not start at row 0.
                            If prevIndex > 0 Then
                                Me.DrawRowMarkers(g, prevIndex, prevIndex - 1, True)
                            End If
                        End If
                    End If
                    ' Resets the clip set by either of the transparent-mode branches above.
                    If Me.IsTransparent() Then
                        NativeClipHelpers.SetClipRegion(g, Rectangle.Empty)
                    End If
                Else
                    ' In grid mode, other rows are left entirely to the base painting.
                    If Me.ViewMode = ThumbnailMode.GridAlbumAndTracks Then
                        MyBase.PaintItem(g, row, itemrect, col, subIndex, b, flags, selrect)
                        Return
                    End If
                    ' Track tag labels are loaded before the base paint, in the same order as in
                    ' the list-mode track path.
                    Me.LoadTagLabels(Me.Items(row).Track)
                    MyBase.PaintItem(g, row, itemrect, col, subIndex, b, flags, selrect)
                    Dim separator As ColorScheme = SeparatorBorder
                    ' A separator is drawn only under valid rows that are not hovered or selected,
                    ' and only when the separator border has an accent colour.
                    If Not separator.AccentColor.IsEmpty AndAlso Me.Items(row).IsValid() AndAlso flags <> ArtworkRenderer.Hover AndAlso flags <> ArtworkRenderer.Selected Then
                        Dim x As Integer
                        If Me.ViewMode = ThumbnailMode.SmallAlbumAndTracks Then
                            x = itemrect.X
                        Else
                            Dim collapsed As Boolean = Me.Context.Theme.CollapseLevel > 0 AndAlso Me.CompactMode AndAlso entry.IsCollapsed()
                            ' This repeats the heading indent, except that column 1's width is
                            ' added whenever the row is not collapsed, whatever ExtendIndent is
                            ' set to.
                            x = If(collapsed AndAlso Not Me.Context.Theme.ExtendIndent, 0, Me.Owner.Columns(0).Width) - Me.ScrollPosition.X
                            If Not collapsed Then
                                x += Me.Owner.Columns(1).Width
                            End If
                        End If
                        ArtworkIcons.DrawFadingLine(g, New Point(x, itemrect.Bottom - 1), SeparatorBorder.AccentColor, New Point(itemrect.Right - 1, itemrect.Bottom - 1), SeparatorBorder.HoverColor)
                    End If
                    ' Locked entries get markers spanning this row and the row above it.
                    If entry.IsLocked() Then
                        Me.DrawRowMarkers(g, row, row - 1, True)
                    End If
                    Dim nextRect As Rectangle = Rectangle.Empty
                    Dim nextText As String = Nothing
                    ' Track rows can carry a collapse label of their own. TryGetCollapseLabel
                    ' fills in its rectangle and text, and the label is underlined when the
                    ' rectangle equals ClickBounds.
                    If Me.ShowCollapseLabels AndAlso Me.TryGetCollapseLabel(row, nextRect, nextText) Then
                        Dim labelFont As Font = Fonts.SmallFont
                        If nextRect = Me.ClickBounds Then
                            labelFont = Fonts.SmallUnderlineFont
                        End If
                        Me.Theme.Normal.DrawAlignedText(g, nextText, labelFont, nextRect, ContentAlignment.MiddleRight, TextFlags.SingleLine, TextTrimming.None, 1.0)
                    End If
                End If
            End If
        End Sub

#End Region

    End Class
End Class
