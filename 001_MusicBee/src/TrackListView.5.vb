' Paints one cell of the track grid, with a layout chosen by the view mode: album-and-tracks grid
' rows (album separators, artist header rows and rows of track cells across columns), large album
' rows, track detail rows, and a thumbnail list with three left/right tag slots per item. A
' CellPaintState carries the graphics, row, column, bounds, scheme and display mode through the
' call, and its DrawBar, DrawColorSwatches and DrawTag methods are reached through invokers. In
' thumbnail mode a TagTextDrawContext wraps that state, and its DrawTagContent draws each slot
' while HeaderBounds and FooterBounds record where each slot landed. An owner custom-paint handler
' runs first and can take over the cell. Any exception thrown while drawing is caught and
' discarded, leaving whatever was already painted.
Partial Friend Class TrackListView
 Inherits GridControlBase
#Region "Detailed List - Track Rendering"
 Partial Protected Class AlbumTrackGrid
  Inherits GridControlBase.ListItemBase

#Region "Rendering"
  ''' <summary>
  ''' rowIndex is the grid row and columnIndex the column; bounds, alignment and scheme describe the
  ''' text area, and displayMode says whether the cell is deselected or selected with or without
  ''' focus.
  ''' </summary>
  Protected Overrides Sub DrawCell(g As Graphics, rowIndex As Integer, columnIndex As Integer, _
                                   bounds As Rectangle, alignment As ContentAlignment, scheme As ColorScheme, _
                                   displayMode As ArtworkRenderer)
   Dim state As CellPaintState = Nothing
   Dim tagContext As TagTextDrawContext = Nothing
   ' The state is built from the Nothing just declared and then filled field by field, so every
   ' helper invoked later reads the same row, column, bounds, scheme and mode.
   state = New CellPaintState(state)
   state.Owner = Me
   state.Graphics = g
   state.ItemIndex = rowIndex
   ' Level starts as the column index, but the grid-row loops below reuse it as their column
   ' counter, so after them it no longer equals columnIndex.
   state.Level = columnIndex
   state.TextBounds = bounds
   state.TextAlignment = alignment
   state.TextStyle = scheme
   state.DisplayMode = displayMode
   Dim slot As Integer
   Dim spacing As Integer
   Dim area As Rectangle
   Dim rightTag As MusicBee.Media.TagCode
   Dim glyphIndex As Integer
   Dim itemIndex As Integer
   Dim colorIndex As Integer
   Dim title As String
   Dim tagSlot As Integer
   Dim cellScheme As ColorScheme
   Dim drawTag As MethodInvoker
   Dim headerFont As Font
   Dim shownCount As Integer
   Dim tagText As String
   Dim cellBounds As Rectangle
   Dim swatchBounds As Rectangle
   Dim titleWidth As Integer
   Dim iconOffset As Integer
   Dim headerText As String
   If Owner.HasCustomPaint Then
    ' The handler receives the same graphics, row, column, bounds, mode and scheme that default
    ' painting would use.
    Dim paintArgs As New ArtworkPaintEventArgs(state.Graphics, state.ItemIndex, state.Level, state.TextBounds, state.DisplayMode, state.TextStyle)
    Owner.OnCellPaint(paintArgs)
    ' Default painting continues only when the handler leaves Handled unset, so a handled
    ' custom-paint event leaves the cell to the handler alone.
    If paintArgs.Handled Then
     Return
    End If
   End If
   ' The column's field becomes the current tag. With no columns it is None, so Columns is never
   ' indexed when it is empty.
   state.CurrentTag = If(Context.Columns.Length = 0, MusicBee.Media.TagCode.None, Context.Columns(state.Level).Field)
   ' Only the two selected modes count as selected; Deselected and any other mode leave IsSelected
   ' false.
   state.IsSelected = state.DisplayMode = ArtworkRenderer.FocusedSelected OrElse state.DisplayMode = ArtworkRenderer.UnfocusedSelected
   If ViewMode <> ThumbnailMode.GridAlbumAndTracks Then
    If Not IsThemed() OrElse Owner.PanelStyle = ViewKind.List Then
     ' Outside the album-and-tracks grid, and only when unthemed or in a List panel, the playing
     ' row gets the accent-adjusted scheme unless it is selected.
     state.TextStyle = ApplyAccentColor(state.TextStyle, state.ItemIndex = PlayingIndex AndAlso Not state.IsSelected)
     If Not AccentColor.IsEmpty Then
      state.TextStyle.AccentColor = AccentColor
     End If
     ' While playback runs, an unselected playing row may take a configured highlight colour: the
     ' now-playing form setting for a NowPlaying playlist, the picture setting otherwise. An ARGB
     ' of zero (transparent black, which is also what Color.Empty gives) keeps the accent already
     ' chosen.
     If state.ItemIndex = PlayingIndex AndAlso PlaybackService.IsPlaying() AndAlso Not state.IsSelected Then
      If Context.Playlist.Kind = PlaylistKind.NowPlaying Then
       If SettingsHub.NowPlayingFormSettings.HighlightColour.ToArgb() <> 0 Then
        state.TextStyle.AccentColor = SettingsHub.NowPlayingFormSettings.HighlightColour
       End If
      ElseIf SettingsHub.NowPlayingPictureSettings.HighlightColour.ToArgb() <> 0 Then
       state.TextStyle.AccentColor = SettingsHub.NowPlayingPictureSettings.HighlightColour
      End If
     End If
    End If
   End If
   state.Progress = Context.TextFade
   state.TextColor = Color.Empty
   state.IsHighlighted = False
   ' These invokers are bound to methods of the state itself, so each call reads the state's
   ' fields as they stand at call time, such as ClickLocation and CurrentTag set just before it.
   state.RatingClickCallback = New MethodInvoker(AddressOf state.DrawBar)
   state.Alignment = LeftRightAlignment.Left
   state.HighlightCallback = New MethodInvoker(AddressOf state.DrawColorSwatches)
   drawTag = New MethodInvoker(AddressOf state.DrawTag)
   Try
    Dim rowKind As RowKind
    Dim albumText As String
    Dim headerScale As Integer
    Dim loveBanImage As Bitmap
    Dim iconLocation As Point
    Dim showArtist As Boolean
    Dim textArea As Rectangle
    Dim originY As Integer
    Dim drawContent As MethodInvoker
    Dim fontIndent As Integer
    Dim ratingValue As Double
    Dim glyphLocation As Point
    Dim artistText As String
    Dim lineArea As Rectangle
    Dim artistArea As Rectangle
    Dim rightArea As Rectangle
    Dim lineStart As Integer
    Dim rightFont As Font
    Dim footerY As Integer
    Select Case ViewMode
     Case ThumbnailMode.GridAlbumAndTracks
      ' Grid drawing starts from the grid's left edge rather than from the cell's own X.
      area = state.TextBounds
      area.X = GridLeft
      rowKind = Rows(state.ItemIndex).Kind
      Select Case rowKind
       ' A separator row draws the album header for the album item at this row.
       Case RowKind.Separator
        state.Track = GetAlbumItem(state.ItemIndex)
        area.X += BorderWidth
        area.Width = state.TextBounds.Width - area.X
        ' The area is moved up one pixel and made one pixel taller, so the header covers the row's
        ' top edge.
        area.Y -= 1
        area.Height += 1
        ' A header tag other than Album is always formatted. Album falls back to the localised
        ' Unknown Album text when the track has no album.
        If AlbumHeaderTag <> MusicBee.Media.TagCode.Album OrElse state.Track.HasAlbum() Then
         albumText = state.Track.GetTagValueFormatted(AlbumHeaderTag, FormatMode.Main)
        Else
         albumText = Localiser.GetText("Main.msg.UnAl", "Unknown Album")
        End If
        ' TitleFont wins when set. Otherwise a block header uses the large bold font aligned
        ' top-left, and an inline header uses the alternate header font centred vertically.
        TextRenderHelper.DrawFormattedText(state.Graphics, albumText, If(TitleFont, If(Not InlineHeader, Fonts.BoldPlus225Font, Fonts.AlternateHeaderFont)), area, state.TextStyle.AccentColor, state.TextStyle.BackColor, If(Not InlineHeader, ContentAlignment.TopLeft, ContentAlignment.MiddleLeft), TextTrimming.ConsiderEllipsis, TextFlags.MidLightSuffix, state.Progress, HeaderScale)
        Dim albumDuration As Duration
        If Not InlineHeader AndAlso state.Track.HasAlbum() AndAlso AlbumTotals.TryGetValue(state.Track.GetAlbumKey(), albumDuration) Then
         ' The width runs from area.X to the grid's right end plus two scaled units. With GridLeft
         ' 10, CellWidth 200, 3 columns and area.X 14, it is 610 - 14 = 596 plus that padding, so
         ' the right-aligned album total sits at the far right of the grid.
         area.Width = GridLeft + CellWidth * ColumnCount - area.X + DisplayScale.ScaleTable(2)
         area.Y += ColumnGap
         state.TextStyle.DrawAlignedText(state.Graphics, albumDuration.Format(TimeFormat.Medium), Fonts.SmallerFont, area, ContentAlignment.TopRight, TextFlags.MidLightSuffix, TextTrimming.None, 0.4)
        End If
       Case RowKind.Item, RowKind.ArtistHeader
        ' Item and artist header rows describe the row below, so their track comes from column 0
        ' of the next row.
        state.Track = Tracks(CellIndex(state.ItemIndex + 1, 0))
        lineArea = area
        If rowKind = RowKind.ArtistHeader Then
         area.X += BorderWidth + DisplayScale.ScaleTable(2)
         area.Width = state.TextBounds.Width - area.X
         area.Y += DisplayScale.ScaleTable(2)
         headerFont = If(ArtistHeaderFont, Fonts.SmallerFont)
         ' An unset artist header scale of 0 becomes 40, which the duration text below turns into
         ' a 0.4 weight.
         headerScale = If(ArtistHeaderScale = 0, 40, ArtistHeaderScale)
         shownCount = 0
         ' Up to four header tags are shown in order. Tags that are None or empty are skipped
         ' entirely, and a small square drawn at half the line height separates consecutive shown
         ' tags.
         For tagSlot = 0 To 3
          state.CurrentTag = Context.Layout.HeaderTags(tagSlot)
          If state.CurrentTag <> MusicBee.Media.TagCode.None Then
           tagText = state.Track.GetTagValueFormatted(state.CurrentTag, FormatMode.Main)
           If tagText.Length > 0 Then
            If shownCount > 0 Then
             Using brush As New SolidBrush(state.TextStyle.BlendWithBack(0.5))
              state.Graphics.FillRectangle(brush, New Rectangle(area.X, area.Y + DisplayScale.LargeLineHeight \ 2, DisplayScale.ScaleTable(2), DisplayScale.ScaleTable(2)))
             End Using
             area.X += DisplayScale.ScaleTable(3)
             area.Width = state.TextBounds.Width - area.X
            End If
            shownCount += 1
            ' Text tags advance area.X by their measured width plus one unit. Rating tags are
            ' drawn as stars by DrawBar at ClickLocation, in a half-blended colour, and advance by
            ' the star strip width plus six scaled units.
            If TagCache.GetDataType(state.CurrentTag) <> MusicBee.DataType.Rating Then
             TextRenderHelper.DrawFormattedText(state.Graphics, tagText, headerFont, area, state.TextStyle.AccentColor, state.TextStyle.BackColor, ContentAlignment.TopLeft, TextTrimming.ConsiderEllipsis, TextFlags.MidLightSuffix, state.Progress, headerScale)
             area.X += TextRenderHelper.MeasureFormattedText(state.Graphics, tagText, headerFont, Size.Empty, TextFlags.MidLightSuffix).Width + DisplayScale.ScaleTable(1)
            Else
             state.TextColor = state.TextStyle.BlendWithBack(0.5)
             state.ClickLocation = area.Location
             state.ClickLocation.X += DisplayScale.ScaleTable(3)
             state.RatingClickCallback.Invoke()
             area.X += RatingControl.StarSize.Width + DisplayScale.ScaleTable(3) * 2
            End If
           End If
          End If
         Next tagSlot
         Dim artistDuration As Duration
         ' The artist header repeats the album duration at the grid's right end, using the header
         ' font and the header scale divided by 100 as its weight.
         If state.Track.HasAlbum() AndAlso AlbumTotals.TryGetValue(state.Track.GetAlbumKey(), artistDuration) Then
          area.Width = GridLeft + CellWidth * ColumnCount - area.X + DisplayScale.ScaleTable(2)
          state.TextStyle.DrawAlignedText(state.Graphics, artistDuration.Format(TimeFormat.Medium), headerFont, area, ContentAlignment.TopRight, TextFlags.MidLightSuffix, TextTrimming.None, headerScale / 100)
         End If
        End If
        ' The row's underline starts 20 scaled units past the border and one pixel higher, so it
        ' ends on the row's bottom edge.
        lineArea.X += BorderWidth + DisplayScale.ScaleTable(20)
        lineArea.Y -= 1
        If Not _compactMode Then
         ' Themed views draw the line at alpha 175 of LineColor and unthemed views draw it opaque.
         Using pen As New Pen(Color.FromArgb(If(IsThemed(), 175, 255), LineColor))
          ' When an artwork row follows, one line spans all columns. Otherwise each column gets
          ' its own line, but only where the next row holds a cell, since CellIndex returns -1 for
          ' an empty one.
          If Rows(state.ItemIndex + 1).Kind = RowKind.Artwork Then
           lineArea.Width = CellWidth * ColumnCount
           state.Graphics.DrawLine(pen, lineArea.X, lineArea.Bottom, lineArea.Right - BorderWidth - DisplayScale.ScaleTable(23), lineArea.Bottom)
          Else
           lineArea.Width = CellWidth - BorderWidth - DisplayScale.ScaleTable(23)
           For state.Level = 0 To ColumnCount - 1
            If CellIndex(state.ItemIndex + 1, state.Level) <> -1 Then
             state.Graphics.DrawLine(pen, lineArea.X, lineArea.Bottom, lineArea.Right, lineArea.Bottom)
            End If
            lineArea.X += CellWidth
           Next
          End If
         End Using
        End If
       ' A thumbnail row draws each column's track cell left to right, and area.X carries on from
       ' where the previous cell finished.
       Case RowKind.Thumbnail
        area.Width = CellWidth
        area.Height -= 1
        For state.Level = 0 To ColumnCount - 1
         ' An empty cell only advances the area by one cell width.
         If CellIndex(state.ItemIndex, state.Level) = -1 Then
          area.X += CellWidth
         Else
          area.X += BorderWidth
          area.Width = CellWidth
          ' The flat item index is row times columns per row plus column. Row 4 with 3 columns at
          ' column 2 gives 14, which is the index SelectedCells and PlayingIndex are compared
          ' against.
          itemIndex = state.ItemIndex * DirectCast(Me, GridControlBase.GridLayoutInfo).ColumnsPerRow + state.Level
          state.IsSelected = SelectedCells.Contains(itemIndex)
          state.DisplayMode = If(Not state.IsSelected, ArtworkRenderer.Deselected, If(Focused, ArtworkRenderer.FocusedSelected, ArtworkRenderer.UnfocusedSelected))
          state.Track = Tracks(CellIndex(state.ItemIndex, state.Level))
          LoadTagLabels(state.Track)
          cellScheme = ApplyAccentColor(state.TextStyle, itemIndex = PlayingIndex AndAlso Not state.IsSelected)
          cellBounds = GetCellBounds(itemIndex)
          If state.IsSelected Then
           cellScheme = Owner.SelectionSchemes(state.DisplayMode)
           ' A selected cell whose cell above is not selected grows one pixel upward, so a run of
           ' selected cells reads as one block.
           If Not SelectedCells.Contains((state.ItemIndex - 1) * DirectCast(Me, GridControlBase.GridLayoutInfo).ColumnsPerRow + state.Level) Then
            cellBounds.Y -= 1
            cellBounds.Height += 1
           End If
           ' The two fills, one inset vertically and one inset horizontally, cover the cell except
           ' its four corner pixels, which gives rounded corners.
           cellScheme.FillBackground(state.Graphics, Rectangle.Inflate(cellBounds, 0, -1))
           cellScheme.FillBackground(state.Graphics, Rectangle.Inflate(cellBounds, -1, 0))
           ' When the cell below is also selected, a border-colour line along the bottom edge
           ' separates the two. It is skipped when the scheme has no border colour.
           If SelectedCells.Contains((state.ItemIndex + 1) * DirectCast(Me, GridControlBase.GridLayoutInfo).ColumnsPerRow + state.Level) AndAlso Not cellScheme.BorderColor.IsEmpty Then
            Using pen As New Pen(cellScheme.BorderColor)
             state.Graphics.DrawLine(pen, cellBounds.X + 1, cellBounds.Bottom - 1, cellBounds.Right - 2, cellBounds.Bottom - 1)
            End Using
           End If
          ElseIf _compactMode AndAlso IsItemHighlighted(state.ItemIndex) Then
           ' In compact mode an unselected, highlighted row gets the theme's list background.
           Owner.ActiveTheme.ListScheme.FillBackground(state.Graphics, cellBounds)
          End If
          If HoverEnabled Then
           ' The love/ban icon is picked from the track's love/ban value, the selection state, and
           ' whether this item's rating bounds equal LoveBanRect.
           loveBanImage = SelectIcon(state.Track.GetTagValue(MusicBee.Media.TagCode.RatingLoveBan), state.IsSelected, GetRatingBounds(itemIndex) = LoveBanRect)
           If loveBanImage IsNot Nothing Then
            state.Graphics.DrawImage(loveBanImage, New Point(area.X + DisplayScale.ScaleTable(4), area.Y + (area.Height - DisplayScale.ScaleTable(12)) \ 2))
           End If
          End If
          ' Without a forced repaint the text only indents, by 12 scaled units or by 20 when hover
          ' is on. With one, glyphs or colour swatches are drawn first.
          If Not ForceRepaint Then
           area.X += DisplayScale.ScaleTable(If(Not HoverEnabled, 12, 20))
          Else
           If HoverEnabled Then
            area.X += DisplayScale.ScaleTable(14)
           End If
           ' Glyphs are drawn only when the first one exists. Each one that is present is drawn at
           ' the running location and then moves it right by its width plus one pixel.
           If Glyphs(0) IsNot Nothing Then
            glyphLocation = New Point(area.Left + DisplayScale.ScaleTable(2), area.Y + (area.Height - DisplayScale.BaseUnit) \ 2)
            For glyphIndex = 0 To Glyphs.Length - 1
             If Glyphs(glyphIndex) IsNot Nothing Then
              Glyphs(glyphIndex).Draw(state.Graphics, glyphLocation)
              glyphLocation.X += Glyphs(glyphIndex).GetWidth() + 1
             End If
            Next glyphIndex
           ElseIf Not ColorPalette(0).IsEmpty Then
            ' Swatch width depends on ResourceHub._counter: 8 scaled units when it is 1, 4 when it
            ' is 2 or 3, and 3 otherwise. The height leaves four scaled units top and bottom.
            swatchBounds = New Rectangle(area.Left + DisplayScale.ScaleTable(6), area.Y + DisplayScale.ScaleTable(4), DisplayScale.ScaleTable(If(ResourceHub._counter = 1, 8, If(ResourceHub._counter <= 3, 4, 3))), area.Height - DisplayScale.ScaleTable(8))
            Using brush As New SolidBrush(Color.Empty)
             For colorIndex = 0 To ColorPalette.Length - 1
              If Not ColorPalette(colorIndex).IsEmpty Then
               brush.Color = ColorPalette(colorIndex)
               state.Graphics.FillRectangle(brush, swatchBounds)
               swatchBounds.X = swatchBounds.Right
               ' Swatches sit edge to edge, with a one-pixel gap added only while _counter is at
               ' most 4.
               If ResourceHub._counter <= 4 Then
                swatchBounds.X += 1
               End If
              End If
             Next colorIndex
            End Using
           End If
           ' After glyphs or swatches the text indents 16 scaled units when _counter is 1 and 20
           ' otherwise.
           area.X += DisplayScale.ScaleTable(If(ResourceHub._counter = 1, 16, 20))
          End If
          ' Only unselected cells get a bottom line, drawn in the list background colour in
          ' compact mode or in LineColor otherwise.
          If Not state.IsSelected Then
           If _compactMode Then
            Using pen As New Pen(Owner.ActiveTheme.ListScheme.BackColor)
             state.Graphics.DrawLine(pen, cellBounds.X, cellBounds.Bottom - 1, cellBounds.Right - 1, cellBounds.Bottom - 1)
            End Using
           Else
            Using pen As New Pen(Color.FromArgb(If(IsThemed(), 175, 255), LineColor))
             state.Graphics.DrawLine(pen, area.X + DisplayScale.ScaleTable(1), area.Bottom, area.Right - BorderWidth - DisplayScale.ScaleTable(22), area.Bottom)
            End Using
           End If
          End If
          area.Width = CountWidth
          ' The playing item shows a playing or paused icon in place of the track number.
          If itemIndex = PlayingIndex AndAlso PlaybackService.IsPlaying() Then
           iconLocation = area.Location
           iconLocation.X += DisplayScale.ScaleTable(1)
           iconLocation.Y += 1 + (area.Height - IconResources.PlayingAlertIcon.Height) \ 2
           If IsThemed() Then
            ' Themed icons are recoloured to the list accent once and then kept in BackBuffer
            ' (playing) and FrontBuffer (paused) while BackBuffer stays set.
            If BackBuffer Is Nothing Then
             BackBuffer = ImageLoader.Recolor(IconResources.PlayingAlertIcon, Theme.ListScheme.AccentColor)
             FrontBuffer = ImageLoader.Recolor(IconResources.PlayingAlertPausedIcon, Theme.ListScheme.AccentColor)
            End If
            state.Graphics.DrawImage(If(PlaybackService.PlayerState = PlayState.Paused, FrontBuffer, BackBuffer), New PointF(iconLocation.X - DisplayScale.ScaleTable(2), iconLocation.Y))
           ElseIf Not state.IsSelected OrElse Not Focused OrElse ViewMode = ThumbnailMode.LargeAlbumAndTracks Then
            state.Graphics.DrawImage(If(PlaybackService.PlayerState = PlayState.Paused, IconResources.PlayingAlertPausedIcon, IconResources.PlayingAlertIcon), iconLocation)
           Else
            ' Mirrored icons are used for a selected cell in a focused control when not themed.
            state.Graphics.DrawImage(If(PlaybackService.PlayerState = PlayState.Paused, IconResources.PlayingAlertPausedIconMirrored, IconResources.PlayingAlertIconMirrored), iconLocation)
           End If
          Else
           ' Every other item shows its track number at 0.55 weight.
           cellScheme.DrawAlignedText(state.Graphics, state.Track.GetTagValue(MusicBee.Media.TagCode.TrackNo), Fonts.BaseFont, area, ContentAlignment.MiddleLeft, TextFlags.MidLightSuffix, TextTrimming.None, 0.55)
          End If
          DrawRatingIcon(state.Graphics, New Point(area.Right - DisplayScale.ScaleTable(12), area.Y + (area.Height - IconResources.LoveIcon.Height) \ 2), state.Track)
          ' The title area is ScrollOffset wide. An unrated, unselected track gains the rating
          ' column's width, because the stars below are drawn only under the opposite condition.
          area.X = area.Right + DisplayScale.ScaleTable(2)
          area.Width = ScrollOffset
          If state.Track.GetRating() = -1 AndAlso Not state.IsSelected Then
           area.Width += RatingColumnWidth
          End If
          ' A layout title tag other than Title is drawn formatted in the control font. The
          ' default path draws the display title and may follow it with the artist.
          If Context.Layout.TitleTag <> MusicBee.Media.TagCode.Title Then
           TextRenderHelper.DrawFormattedText(state.Graphics, state.Track(Context.Layout.TitleTag, FormatMode.Playlist), DirectCast(Me, TooltipControl).Font, area, cellScheme.AccentColor, cellScheme.BackColor, state.TextAlignment, TextTrimming.ConsiderEllipsis, TextFlags.Semibold, state.Progress, 100)
          Else
           title = state.Track.GetTagValue(MusicBee.Media.TagCode.DisplayTitle)
           If title.Length = 0 Then
            title = Localiser.GetText("Main.msg.UnTi", "Unknown Title")
           End If
           ' The artist is added only when it is present and differs from the album artist
           ' ignoring case. Three spaces then pad the title.
           showArtist = String.Compare(state.Track.GetTagValue(MusicBee.Media.TagCode.Artist), state.Track.GetTagValue(MusicBee.Media.TagCode.AlbumArtist), StringComparison.OrdinalIgnoreCase) <> 0 AndAlso state.Track.HasTagValue(MusicBee.Media.TagCode.Artist)
           cellScheme.DrawAlignedText(state.Graphics, If(Not showArtist, title, title & "   "), Fonts.BaseFont, area, ContentAlignment.MiddleLeft, TextFlags.MidLightSuffix, TextTrimming.ConsiderEllipsis, 1)
           If showArtist Then
            titleWidth = TextRenderHelper.MeasureText(state.Graphics, title, Fonts.BaseFont, Size.Empty, TextFlags.MidLightSuffix, TextTrimming.None).Width
            ' The bracketed artist is drawn at 0.35 weight right after the measured title, and
            ' only when the whole title fits in the area.
            If titleWidth <= area.Width Then
             artistText = " [" & state.Track.GetTagValue(MusicBee.Media.TagCode.Artist) & "]"
             artistArea = area
             artistArea.X += titleWidth
             artistArea.Width -= titleWidth
             cellScheme.DrawAlignedText(state.Graphics, artistText, Fonts.BaseFont, artistArea, ContentAlignment.MiddleLeft, TextFlags.MidLightSuffix, TextTrimming.ConsiderEllipsis, 0.35)
            End If
           End If
          End If
          area.X = area.Right + DisplayScale.ScaleTable(10)
          ' Stars are drawn only when a rating column exists and the track is rated or the cell is
          ' selected. DrawBar reads ClickLocation, which is centred vertically on the star height.
          If RatingColumnWidth > 0 AndAlso (state.Track.GetRating() <> -1 OrElse state.IsSelected) Then
           state.CurrentTag = MusicBee.Media.TagCode.Rating
           area.Width = RatingControl.StarSize.Width
           state.ClickLocation = New Point(area.X, area.Y + (area.Height - RatingControl.StarSize.Height) \ 2)
           state.RatingClickCallback.Invoke()
           area.X = area.Right + DisplayScale.ScaleTable(10)
          End If
          area.Width = ColumnGap2
          ' The duration ends the cell, right-aligned in a ColumnGap2-wide box, and area.X moves
          ' to its right edge for the next column.
          cellScheme.DrawAlignedText(state.Graphics, state.Track.GetDurationValue().ToString(), Fonts.BaseFont, area, ContentAlignment.MiddleRight, TextFlags.MidLightSuffix, TextTrimming.None, 0.55)
          area.X = area.Right
         End If
        Next
      End Select
     Case ThumbnailMode.LargeAlbumAndTracks
      ' Large album mode draws only thumbnail rows whose item is valid.
      If Rows(state.ItemIndex).Kind = RowKind.Thumbnail AndAlso Items(state.ItemIndex).IsValid() Then
       state.Track = Items(state.ItemIndex).Track
       If state.Level = 0 OrElse (state.Level = 1 AndAlso Context.Layout.HasLeadingColumn) Then
        If Rows(state.ItemIndex).IsCollapsed() Then
         ' A collapsed row shows the album name in its first text column: column 0 with no leading
         ' column, or column 1 when there is one.
         If (state.Level = 0 AndAlso Not Context.Layout.HasLeadingColumn) OrElse (state.Level = 1 AndAlso Context.Layout.HasLeadingColumn) Then
          state.TextStyle.DrawAlignedText(state.Graphics, state.Track.GetTagValue(MusicBee.Media.TagCode.Album), DirectCast(Me, TooltipControl).Font, state.TextBounds, state.TextAlignment, TextFlags.Semibold, TextTrimming.ConsiderEllipsis, 1)
         End If
        End If
        If state.CurrentTag = MusicBee.Media.TagCode.StatusAlert Then
         ' The status alert column is narrowed to its rightmost BaseUnit before the tag is drawn.
         state.TextBounds.X = state.TextBounds.Right - DisplayScale.BaseUnit
         state.TextBounds.Width = DisplayScale.BaseUnit
         drawTag.Invoke()
        ElseIf state.Level = 0 AndAlso Rows IsNot Nothing AndAlso Rows(state.ItemIndex).IsCollapsed() Then
         DrawItemIcons(state.Graphics, New Point(state.TextBounds.Right - DisplayScale.BaseUnit, state.TextBounds.Top), state.ItemIndex, state.Level, state.IsSelected)
        End If
       Else
        ' Columns past the leading ones draw their tag normally through DrawTag.
        drawTag.Invoke()
       End If
      End If
     Case ThumbnailMode.TrackDetail, ThumbnailMode.SmallAlbumAndTracks
      state.Track = Items(state.ItemIndex).Track
      If state.Track IsNot Nothing Then
       ' In a row that can collapse, each listed per-track tag whose values differ across the
       ' group is drawn as "-" on a filled background, and painting ends there. The Highlight
       ' column is left blank, and every other tag falls through to DrawTag.
       If CanCollapse(state.ItemIndex) Then
        Select Case state.CurrentTag
         Case MusicBee.Media.TagCode.FileChannels, MusicBee.Media.TagCode.FileSampleRate, MusicBee.Media.TagCode.FileBitrate, MusicBee.Media.TagCode.BeatsPerMin, MusicBee.Media.TagCode.DiscNo, MusicBee.Media.TagCode.DiscAndTrackNo, MusicBee.Media.TagCode.DiscCount, MusicBee.Media.TagCode.Title, MusicBee.Media.TagCode.RatingLoveBan, MusicBee.Media.TagCode.TrackNo, MusicBee.Media.TagCode.TrackCount, MusicBee.Media.TagCode.ReplayGainTrack, MusicBee.Media.TagCode.DisplayTitle
          If Not AlbumGroups(state.ItemIndex).AllTagsEqual(state.CurrentTag) Then
           state.TextStyle.FillBackground(state.Graphics, state.TextBounds)
           TextRenderHelper.DrawFormattedText(state.Graphics, "-", DirectCast(Me, TooltipControl).Font, state.TextBounds, state.TextStyle.AccentColor, state.TextStyle.BackColor, ContentAlignment.MiddleLeft, TextTrimming.ConsiderEllipsis, TextFlags.Semibold, state.Progress, 100)
           Return
          End If
         Case MusicBee.Media.TagCode.Highlight
          Return
        End Select
       ElseIf Context.Playlist.Kind = PlaylistKind.Podcast AndAlso TypeOf CObj(state.Track) Is PlaylistEntry AndAlso DirectCast(CObj(state.Track), PlaylistEntry).FilePath Is Nothing Then
        ' A podcast entry with no file path is drawn in the first Title column from column 1
        ' onward, with Title as its tag.
        state.Level = 1
        While state.Level < Context.Columns.Length AndAlso Context.Columns(state.Level).Field <> MusicBee.Media.TagCode.Title
         state.Level += 1
        End While
        state.CurrentTag = MusicBee.Media.TagCode.Title
       End If
       drawTag.Invoke()
      End If
     Case ThumbnailMode.Thumbnail
      ' Thumbnail mode wraps the shared state in a tag context that holds the current slot's
      ' bounds, font, opacity and alignment.
      tagContext = New TagTextDrawContext(tagContext)
      tagContext.Context = state
      Dim origin As New Point(0, tagContext.Context.TextBounds.Y)
      tagContext.Context.Track = Items(tagContext.Context.ItemIndex).Track
      ' An item without a track is a group header and takes its text from the next item's track.
      ' It shows the raw tag value while the text fade is running and the formatted value
      ' otherwise.
      If tagContext.Context.Track Is Nothing Then
       tagContext.Context.Track = Items(tagContext.Context.ItemIndex + 1).Track
       tagContext.Bounds = New Rectangle(0, origin.Y, DirectCast(Me, ScrollHost).ClientSize().Width - DisplayScale.ScaleTable(3), DisplayScale.LineHeight)
       tagContext.Bounds.Y += DisplayScale.LineHeight * 4 \ 5
       If tagContext.Context.Progress > 0 Then
        headerText = tagContext.Context.Track.GetTagValue(Context.ThumbnailHeaderTag)
       Else
        headerText = tagContext.Context.Track.GetTagValueFormatted(Context.ThumbnailHeaderTag, FormatMode.Main)
       End If
       ' The measured header width is where the divider line starts, so the line runs from the end
       ' of the text to the right edge less three scaled units.
       lineStart = TextRenderHelper.MeasureText(tagContext.Context.Graphics, headerText, Fonts.BoldFont, tagContext.Bounds.Size, TextFlags.Semibold, TextTrimming.None).Width
       ' The line's Y offset comes from the bold font's glyph bounds. It is computed once, while
       ' _nextId is still 0, and reused afterwards.
       If _nextId = 0 Then
        _nextId = DisplayScale.GetGlyphBounds(Fonts.BoldFont)(1)
       End If
       Using pen As New Pen(Theme.ListScheme.BlendWithBack(0.1))
        tagContext.Context.Graphics.DrawLine(pen, lineStart, tagContext.Bounds.Y + _nextId, tagContext.Bounds.Right - DisplayScale.ScaleTable(3), tagContext.Bounds.Y + _nextId)
       End Using
       TextRenderHelper.DrawFormattedText(tagContext.Context.Graphics, headerText, Fonts.BoldFont, tagContext.Bounds, tagContext.Context.TextStyle.AccentColor, tagContext.Context.TextStyle.BackColor, ContentAlignment.MiddleLeft, TextTrimming.ConsiderEllipsis, TextFlags.Semibold, tagContext.Context.Progress, 100)
      Else
       textArea = New Rectangle()
       textArea.Width = DirectCast(Me, ScrollHost).ClientSize().Width - DisplayScale.ScaleTable(3)
       ' A thumb size of 0 keeps the text at the left edge. Otherwise the text moves right of the
       ' artwork, with a top pad of 2 scaled units for compact thumbnails, 4 for medium size and 7
       ' otherwise, lifted by 1 or 2 for medium or high line spacing.
       If CInt(SettingsHub.NowPlayingFormSettings.NowPlayingSidebarSettings.ThumbSize) = 0 Then
        textArea.Location = New Point(DisplayScale.ScaleTable(3), origin.Y + DisplayScale.ScaleTable(2))
       Else
        textArea.Width -= ArtworkWidth
        textArea.Location = New Point(ArtworkWidth + DisplayScale.ScaleTable(3), origin.Y + DisplayScale.ScaleTable(If(Context.CompactThumbnails, 2, If(SettingsHub.NowPlayingFormSettings.NowPlayingSidebarSettings.ThumbSize = ArtworkSize.Medium, 4, 7))))
        Select Case Settings.LineSpacing
         Case Priority2.Medium
          textArea.Y -= DisplayScale.ScaleTable(1)
         Case Priority2.High
          textArea.Y -= DisplayScale.ScaleTable(2)
        End Select
       End If
       originY = origin.Y
       iconOffset = 0
       ' When any item icons are drawn, the left text of each slot is indented by 13 scaled units.
       If DrawItemIcons(tagContext.Context.Graphics, New Point(textArea.X, textArea.Y - DisplayScale.ScaleTable(If(Not DisplayScale.IsLargeScale(), 2, 3))), tagContext.Context.ItemIndex, tagContext.Context.Level, tagContext.Context.IsSelected) Then
        iconOffset = DisplayScale.ScaleTable(13)
       End If
       ' rightArea follows the right-hand column's vertical position separately from textArea,
       ' which follows the left-hand one.
       rightArea = textArea
       drawContent = New MethodInvoker(AddressOf tagContext.DrawTagContent)
       For slot = 0 To 2
        tagContext.Context.CurrentTag = Context.LeftTags(slot)
        ' HeaderBounds is kept relative to the item's top by subtracting originY. A rating slot's
        ' width is only the star strip.
        HeaderBounds(slot) = textArea
        If TagCache.GetDataType(tagContext.Context.CurrentTag) = MusicBee.DataType.Rating Then
         HeaderBounds(slot).Width = RatingControl.StarSize.Width + DisplayScale.ScaleTable(3)
        End If
        HeaderBounds(slot).Y -= originY
        FooterBounds(slot) = Rectangle.Empty
        tagContext.Bounds = textArea
        tagContext.Bounds.X += iconOffset
        tagContext.Bounds.Width -= iconOffset
        rightTag = Context.RightTags(slot)
        ' get right element width
        If rightTag = MusicBee.Media.TagCode.None Then
         spacing = 0
        ElseIf rightTag = MusicBee.Media.TagCode.RatingLoveBan Then
         spacing = DisplayScale.BaseUnit + DisplayScale.ScaleTable(10)
         ' A love/ban slot also reserves star width when the next slot has a rating on the right
         ' and an empty left, because that rating is pulled up onto this line.
         If slot < 2 AndAlso TagCache.GetDataType(Context.RightTags(slot + 1)) = MusicBee.DataType.Rating AndAlso Context.LeftTags(slot + 1) = MusicBee.Media.TagCode.None Then
          spacing += RatingControl.StarSize.Width + DisplayScale.ScaleTable(3)
         End If
        ElseIf rightTag = MusicBee.Media.TagCode.Highlight Then
         spacing = DisplayScale.BaseUnit + DisplayScale.ScaleTable(10)
        ElseIf TagCache.GetDataType(rightTag) <> MusicBee.DataType.Rating Then
         rightFont = If(Context.RightFonts(slot), Fonts.BaseFont)
         spacing = TextRenderHelper.MeasureText(tagContext.Context.Graphics, tagContext.Context.Track.GetTagValue(rightTag), rightFont, Size.Empty, TextFlags.MidLightSuffix, TextTrimming.None).Width
         If spacing < RatingWidth Then
          spacing = RatingWidth
         End If
         spacing += DisplayScale.ScaleTable(20)
        Else
         spacing = RatingControl.StarSize.Width + DisplayScale.ScaleTable(3)
         ' Likewise, a rating slot also reserves love/ban width when the next slot has love/ban on
         ' the right and an empty left.
         If slot < 2 AndAlso Context.RightTags(slot + 1) = MusicBee.Media.TagCode.RatingLoveBan AndAlso Context.LeftTags(slot + 1) = MusicBee.Media.TagCode.None Then
          spacing += DisplayScale.BaseUnit + DisplayScale.ScaleTable(10)
         End If
        End If

        tagContext.Context.IsHighlighted = False
        tagContext.TextFont = Context.LeftFonts(slot)
        ' Love/ban indents 3 scaled units and the default font does not indent. Any other font
        ' indents by round((1 - its size / base size) * 6): a 7pt font against a 9pt base gives
        ' 1.33, rounded to 1.
        fontIndent = If(tagContext.Context.CurrentTag = MusicBee.Media.TagCode.RatingLoveBan, DisplayScale.ScaleTable(3), If(tagContext.TextFont Is Nothing, 0, CInt(Math.Round(CDbl((1 - tagContext.TextFont.SizeInPoints / Fonts.BaseFont.SizeInPoints) * 6), 0, MidpointRounding.AwayFromZero))))
        tagContext.Bounds.X += fontIndent
        tagContext.Bounds.Width -= fontIndent
        tagContext.Bounds.Width -= spacing
        ' The left text keeps at least 20 scaled units of width, however much the right element
        ' reserves.
        If tagContext.Bounds.Width < DisplayScale.ScaleTable(20) Then
         tagContext.Bounds.Width = DisplayScale.ScaleTable(20)
        End If
        tagContext.Opacity = Context.LeftOpacity(slot)
        tagContext.Alignment = ContentAlignment.MiddleLeft
        tagContext.TextFormat = TextFlags.Semibold
        tagContext.Context.Alignment = LeftRightAlignment.Left
        ' The height and Y read back from tagContext.Bounds after this call set the slot's header
        ' height and where the next slot's left text starts.
        drawContent.Invoke()
        HeaderBounds(slot).Height = tagContext.Bounds.Height
        textArea.Y = tagContext.Bounds.Y
        tagContext.TextFont = Context.RightFonts(slot)
        ' With no right tag, rightArea moves down by one font height, plus 2 or 5 scaled units for
        ' medium or high line spacing.
        If rightTag = MusicBee.Media.TagCode.None Then
         rightArea.Y += DisplayScale.GetFontHeight(If(tagContext.TextFont, Fonts.BaseFont))
         Select Case Settings.LineSpacing
          Case Priority2.Medium
           rightArea.Y += DisplayScale.ScaleTable(2)
          Case Priority2.High
           rightArea.Y += DisplayScale.ScaleTable(5)
         End Select
        Else
         tagContext.Context.CurrentTag = rightTag
         tagContext.Bounds = rightArea
         If rightTag = MusicBee.Media.TagCode.RatingLoveBan Then
          spacing = DisplayScale.BaseUnit + DisplayScale.ScaleTable(4)
          ' Love/ban is aligned with the bottom of the left text. It shifts left by the star width
          ' when the previous slot's rating shares its line, which matches the extra width
          ' reserved at the rating case.
          tagContext.Bounds.Y += HeaderBounds(slot).Height - DisplayScale.BaseUnit
          If slot > 0 AndAlso TagCache.GetDataType(Context.RightTags(slot - 1)) = MusicBee.DataType.Rating AndAlso Context.LeftTags(slot) = MusicBee.Media.TagCode.None Then
           tagContext.Bounds.X -= RatingControl.StarSize.Width + DisplayScale.ScaleTable(3)
          End If
         ElseIf tagContext.Context.CurrentTag = MusicBee.Media.TagCode.Highlight Then
          spacing = DisplayScale.ScaleTable(10)
         ElseIf TagCache.GetDataType(rightTag) = MusicBee.DataType.Rating Then
          ' The Rating tag uses the track's rating. Any other rating tag is parsed from its text,
          ' and a value that fails to parse becomes -1, which turns IsHighlighted off.
          If tagContext.Context.CurrentTag = MusicBee.Media.TagCode.Rating Then
           ratingValue = tagContext.Context.Track.GetRating()
          ElseIf Not Double.TryParse(tagContext.Context.Track.GetTagValue(tagContext.Context.CurrentTag), ratingValue) Then
           ratingValue = -1
          End If
          tagContext.Context.IsHighlighted = (ratingValue <> -1)
          tagContext.Bounds.Y += HeaderBounds(slot).Height - RatingControl.StarSize.Height - DisplayScale.ScaleTable(5)
          If slot > 0 AndAlso Context.RightTags(slot - 1) = MusicBee.Media.TagCode.RatingLoveBan AndAlso Context.LeftTags(slot) = MusicBee.Media.TagCode.None Then
           tagContext.Bounds.X -= DisplayScale.BaseUnit + DisplayScale.ScaleTable(4)
          End If
         End If
         ' The header loses the reserved width, and the right element is drawn in a box of exactly
         ' that width flush with the right edge of its bounds.
         HeaderBounds(slot).Width -= spacing
         footerY = tagContext.Bounds.Y - originY
         tagContext.Bounds.X = tagContext.Bounds.Right - spacing
         tagContext.Bounds.Width = spacing
         tagContext.Opacity = Context.RightOpacity(slot)
         tagContext.Alignment = ContentAlignment.MiddleRight
         tagContext.TextFormat = TextFlags.MidLightSuffix
         tagContext.Context.Alignment = LeftRightAlignment.Right
         drawContent.Invoke()
         ' FooterBounds stores that box with its Y made relative to the item's top, and rightArea
         ' moves to where the right text ended.
         FooterBounds(slot) = tagContext.Bounds
         FooterBounds(slot).Y = footerY
         rightArea.Y = tagContext.Bounds.Y
        End If
       Next slot
      End If
    End Select
   Catch ex As Exception
   End Try
  End Sub
#End Region

 End Class
#End Region

End Class
