' Renders the rows of a track list in its list, thumbnail, track-detail and album view modes: it
' picks artwork sizes, queues paint callbacks, draws tag text and star ratings beside or below the
' artwork, and draws per-row status icons. LoadTagLabels fills the shared AccentColor,
' ColorPalette and Glyphs state from matching sidebar items, and ApplyAccentColor later layers
' now-playing highlight colours over that accent. PrepareItem queues the album painter and then
' calls TryLoadArtwork, and HasArtwork uses the same size thresholds as TryLoadArtwork.
' DrawItemIcons is both the painter and, when given no Graphics, the test that HasIcon uses to ask
' whether a row has an icon. Badge bitmaps, tinted playing icons and the placeholder disc image
' are built on first use and kept in fields for later rows.
Imports System.Drawing.Imaging

Partial Class TrackListView
  Inherits GridControlBase
  Implements IGridSource

  Partial Protected Class AlbumTrackGrid
    Inherits GridControlBase.ListItemBase

    ''' <summary>
    ''' Looked up by row index in DrawItemIcons, where HasMultiple and IsExpanded choose between the
    ''' expanded and collapsed group icon.
    ''' </summary>
    Protected ReadOnly Groups As List(Of AlbumGroup)
    ''' <summary>
    ''' Artwork edge length in pixels. Text beside the artwork starts at location.X + ArtSize, and
    ''' the large album mode subtracts a scaled 18 from it.
    ''' </summary>
    Protected ArtSize As Integer
    ''' <summary>
    ''' One rating control shared by every rating line. Its Theme and location are set again before
    ''' each DrawRating call.
    ''' </summary>
    Protected ReadOnly Stars As RatingControl

    ''' <summary>
    ''' Walks the sidebar items whose filter matches the track. With ForceRepaint set, each match
    ''' adds either its image to Glyphs (when it has an IconName) or its colour to ColorPalette.
    ''' Without ForceRepaint, only HighlightRow items are looked at, and they can only set the
    ''' accent. The first matching HighlightRow item sets AccentColor.
    ''' </summary>
    Private Sub LoadTagLabels(ByVal track As MediaFile)
      If track Is Nothing Then Exit Sub
      AccentColor = Nothing
      ' The arrays and the accent are cleared before any early exit, so a row that is skipped
      ' keeps no entries from the row drawn before it.
      Array.Clear(ColorPalette, 0, ColorPalette.Length)
      Array.Clear(Glyphs, 0, Glyphs.Length)
      If Not ForceRepaint AndAlso Not ResourceHub._initialized Then Exit Sub
      ' Podcast entries whose FilePath is Nothing get no labels and no accent.
      If Context.SourceInfo.Kind = PlaylistKind.Podcast AndAlso TypeOf track Is PlaylistEntry AndAlso CType(track, PlaylistEntry).FilePath Is Nothing Then Exit Sub
      Dim item As SidebarItem
      Dim colorCount, iconCount As Integer
      For i As Integer = 0 To ResourceHub._secondaryItems.Length - 1
        item = ResourceHub._secondaryItems(i)
        If Not ForceRepaint AndAlso Not item.HighlightRow Then Continue For
        If Not item.Filter.Matches(track) Then Continue For
        If ForceRepaint Then
          If Not String.IsNullOrEmpty(item.IconName) Then
            Glyphs(iconCount) = item.GetImage()
            iconCount += 1
          Else
            ColorPalette(colorCount) = item.Colour
            colorCount += 1
          End If
        End If
        If item.HighlightRow AndAlso AccentColor.IsEmpty Then AccentColor = item.Colour
        ' Each pass adds to at most one counter, so an equality test is enough to stop once either
        ' the colours or the icons reach ResourceHub._counter. For example, with a limit of 3, the
        ' third icon ends the loop.
        If colorCount = ResourceHub._counter OrElse iconCount = ResourceHub._counter Then Exit For
      Next
    End Sub
    ''' <summary>
    ''' The row accent from LoadTagLabels is applied first. When useNowPlaying is set and playback
    ''' is active, a configured highlight colour then replaces it. A colour whose ToArgb is 0, which
    ''' includes Color.Empty, counts as not configured and leaves the accent as it was.
    ''' </summary>
    Private Function ApplyAccentColor(ByVal scheme As ColorScheme, ByVal useNowPlaying As Boolean) As ColorScheme
      If Not AccentColor.IsEmpty Then scheme.AccentColor = AccentColor
      If useNowPlaying AndAlso PlaybackService.IsActive() Then
        ' The now-playing list takes its colour from the form settings, and every other source
        ' takes it from the picture settings.
        If Context.SourceInfo.Kind = PlaylistKind.NowPlaying Then
          If SettingsHub.NowPlayingFormSettings.HighlightColour.ToArgb <> 0 Then scheme.AccentColor = SettingsHub.NowPlayingFormSettings.HighlightColour
        ElseIf SettingsHub.NowPlayingPictureSettings.HighlightColour.ToArgb <> 0 Then
          scheme.AccentColor = SettingsHub.NowPlayingPictureSettings.HighlightColour
        End If
      End If
      ApplyAccentColor = scheme
    End Function
    ''' <summary>
    ''' When alternate is set, holding Shift picks ShiftIcon. Otherwise "L" gives a focused or
    ''' unfocused icon only when the row is active and the overlay base image exists, "B" always
    ''' gives PlayingIcon, and any other kind gives Nothing for inactive rows.
    ''' </summary>
    Private Function SelectIcon(ByVal kind As String, ByVal active As Boolean, ByVal alternate As Boolean) As Bitmap
      If alternate Then
        Return If(Control.ModifierKeys = Keys.Shift, ShiftIcon, DefaultIcon)
      Else
        Select Case kind
          Case "L"
            ' If LastFmLoveOverlayBase is Nothing, StandardIcon is returned even for an active
            ' row.
            Return If(active AndAlso IconResources.LastFmLoveOverlayBase IsNot Nothing, If(Focused, FocusedIcon, UnfocusedIcon), StandardIcon)
          Case "B"
            Return PlayingIcon
          Case Else
            Return If(active, If(Focused, SelectedFocusedIcon, SelectedIcon), Nothing)
        End Select
      End If
    End Function
    ''' <summary>
    ''' Follows the same decision tree as SelectIcon, but takes each image from IconResources
    ''' instead of from the instance fields.
    ''' </summary>
    Private Function SelectIconFromResources(ByVal kind As String, ByVal active As Boolean, ByVal alternate As Boolean) As Bitmap
      If alternate Then
        Return If(Control.ModifierKeys = Keys.Shift, IconResources.GetLastFmNotBanBrightMirrored(), IconResources.GetLastFmLoveMirrored())
      Else
        Select Case kind
          Case "L"
            Return If(active AndAlso IconResources.LastFmLoveOverlayBase IsNot Nothing, If(Focused, IconResources.LastFmLoveOverlayBase, IconResources.GetLastFmLoveOverlay()), IconResources.LastFmLoveIcon)
          Case "B"
            Return IconResources.LastFmBanIcon
          Case Else
            Return If(active, If(Focused, IconResources.GetLastFmNotLoveLeft(), IconResources.GetLastFmNotLoveRight()), Nothing)
        End Select
      End If
    End Function
    ''' <summary>
    ''' Keeps the cell's left edge and height and narrows the width to a scaled 20. An invalid index
    ''' returns Rectangle.Empty.
    ''' </summary>
    Private Function GetRatingBounds(ByVal index As Integer) As Rectangle
      If IsValidIndex(index) Then
        Dim bounds As Rectangle = GetCellBounds(index)
        bounds.Width = DisplayScale.ScaleTable(20)
        Return bounds
      End If
      Return Rectangle.Empty
    End Function
    Private Function GetRatingRect(ByVal index As Integer) As Rectangle
      If IsValidIndex(index) Then
        Dim bounds As Rectangle = GetCellBounds(index)
        ' Moves X to the rating area at the right of the cell. For example, CellWidth 300,
        ' RatingColumnWidth 80, ColumnGap2 4 and scaled offsets of 10 and 5 shift X by 300 - 99 =
        ' 201.
        bounds.X += CellWidth - (RatingColumnWidth + ColumnGap2 + DisplayScale.ScaleTable(10) + DisplayScale.ScaleTable(5))
        bounds.Width = RatingControl.StarSize.Width
        ' The height is reduced by one before the stars are centred vertically. For example, a
        ' 21-pixel cell becomes 20, and a 16-pixel star gives Y += (20 - 16) \ 2 = 2.
        bounds.Height -= 1
        bounds.Y += (bounds.Height - RatingControl.StarSize.Height) \ 2
        bounds.Height = RatingControl.StarSize.Height
        Return bounds
      End If
      Return Rectangle.Empty
    End Function
    ''' <summary>
    ''' In overlay mode, uses the theme accent with a mid-grey hover. Otherwise the colours come
    ''' from HoverPalette for the renderer.
    ''' </summary>
    Private Function GetItemColors(ByVal renderer As ArtworkRenderer) As ColorScheme
      GetItemColors = Nothing
      If IsOverlayMode() Then
        GetItemColors.AccentColor = Theme.Normal.AccentColor
        GetItemColors.HoverColor = Color.FromArgb(128, 128, 128)
      Else
        GetItemColors = HoverPalette(renderer)
      End If
    End Function
    ''' <summary>
    ''' The tests run in order. An unselected row in overlay mode returns 0, and any mode other than
    ''' large album returns 0. The result is 2 when the theme has no tag lines, when not in compact
    ''' mode, or when the row exists and is not collapsed. Otherwise it is 1 with text beside the
    ''' artwork and 0 without.
    ''' </summary>
    Protected Overrides Function GetArtworkMode(ByVal index As Integer, ByVal selected As Boolean) As Integer
      If (Not selected AndAlso IsOverlayMode()) Then Return 0
      If ViewMode <> ThumbnailMode.LargeAlbumAndTracks Then Return 0
      ' When Rows is Nothing or the index is past its end, the row does not count as expanded.
      If Context.Theme.TagLineCount = 0 OrElse Not CompactMode OrElse (Rows IsNot Nothing AndAlso index < Rows.Length AndAlso Not Rows(index).IsCollapsed()) Then Return 2
      Return If(Context.Theme.TextBesideArtwork, 1, 0)
    End Function
    Protected Overrides Function IsItemHighlighted(ByVal index As Integer) As Boolean
      Select Case ViewMode
        ' List mode marks the odd rows 1, 3, 5 and so on, thumbnail mode marks none, and the album
        ' modes ask the row, after a bounds check.
        Case ThumbnailMode.List : Return index Mod 2 = 1
        Case ThumbnailMode.Thumbnail : Return False
        Case Else
          If Rows Is Nothing OrElse index >= Rows.Length Then Return False
          Return Rows(index).IsMarked()
      End Select
    End Function
    ''' <summary>
    ''' Without Rows, the image index is the row index itself. It is -1 for podcast entries that
    ''' have no FilePath, and -1 when a secondary tag is set and the item's Index is -1. With Rows,
    ''' the row's selected index is returned.
    ''' </summary>
    Protected Overrides Function GetItemImageIndex(ByVal index As Integer) As Integer
      If Rows Is Nothing Then
        If Context.SourceInfo.Kind = PlaylistKind.Podcast AndAlso TypeOf Items(index).Track Is PlaylistEntry AndAlso CType(Items(index).Track, PlaylistEntry).FilePath Is Nothing Then
          Return -1
        ElseIf Context.SecondaryTag <> 0 Then
          If Items(index).Index = -1 Then Return -1
        End If
        Return index
      Else
        Return Rows(index).GetSelectedIndex()
      End If
    End Function
    ''' <summary>
    ''' The grid album mode measures the album item against the client width. The other modes
    ''' measure the row track against ArtSize less a scaled 18. A missing track reports True.
    ''' </summary>
    Protected Overrides Function HasArtwork(ByVal index As Integer) As Boolean
      Dim track As MediaFile
      Dim width As Integer
      If ViewMode = ThumbnailMode.GridAlbumAndTracks Then
        track = GetAlbumItem(index)
        width = ClientSize.Width
      Else
        track = Items(index).Track
        width = ArtSize - DisplayScale.ScaleTable(18)
      End If
      If track Is Nothing Then Return True
      Dim artSizeKind As ArtworkSize
      ' Size buckets: a width up to ArtworkSmallSize is Small, up to ScaleValue(350) is Medium,
      ' and anything larger is Large. For example, with ArtworkSmallSize 100 and ScaleValue(350) =
      ' 350, a width of 200 is Medium. TryLoadArtwork uses the same thresholds.
      If width <= AppSettings2.ArtworkSmallSize Then
        artSizeKind = ArtworkSize.Small
      ElseIf width <= DisplayScale.ScaleValue(350) Then
        artSizeKind = ArtworkSize.Medium
      Else
        artSizeKind = ArtworkSize.Large
      End If
      Return ArtworkService2.ArtworkFileCache.HasThumbnail(track, artSizeKind)
    End Function
    Protected Overrides Function IsTextVisible(ByVal index As Integer, ByVal selected As Boolean) As Boolean
      ' Text is hidden only for unselected rows in overlay mode.
      Return selected OrElse Not IsOverlayMode()
    End Function
    ''' <summary>
    ''' Builds a painter for the row's track and records the first artwork path in list and
    ''' thumbnail modes. Outside overlay mode it queues the painter's PaintLargeAlbum. It then
    ''' returns EmptyRowResult when there is no track, False while the owner is not ready, and
    ''' otherwise the result of TryLoadArtwork.
    ''' </summary>
    Protected Overrides Function PrepareItem(ByVal index As Integer, ByVal context As ListItemBase.RowContext, ByVal column As Integer, ByVal row As Integer) As Boolean
      Dim painter As New LargeAlbumPainter()
      painter.Owner = Me
      If ViewMode = ThumbnailMode.GridAlbumAndTracks Then
        painter.Track = GetAlbumItem(index)
      Else
        painter.Track = Items(index).Track
      End If
      Select Case ViewMode
        Case ThumbnailMode.List, ThumbnailMode.Thumbnail
          context.ThumbnailPath = ArtworkService2.GetFirstPath(painter.Track)
      End Select
      If Not IsOverlayMode() Then
        ' The paint callback is queued before the null-track check, so empty rows also get it.
        context.PaintQueue.Add(New FileServices.PaintCallback(AddressOf painter.PaintLargeAlbum))
      End If
      If painter.Track Is Nothing Then Return EmptyRowResult
      If Not Owner._isReady Then Return False
      Return TryLoadArtwork(index, context)
    End Function
    ''' <summary>
    ''' Works out the artwork cell size for the view mode and the matching size bucket. It then
    ''' either queues DrawArtwork on the layout state or, when there is no layout state, asks the
    ''' thumbnail cache directly. Only the podcast-without-path case returns False.
    ''' </summary>
    Protected Overrides Function TryLoadArtwork(ByVal index As Integer, ByVal context As ListItemBase.RowContext) As Boolean
      Dim drawCtx As New ArtworkDrawContext()
      drawCtx.Owner = Me
      drawCtx.LayoutState = context
      If ViewMode = ThumbnailMode.GridAlbumAndTracks Then
        drawCtx.Track = GetAlbumItem(index)
      Else
        drawCtx.Track = Items(index).Track
      End If
      ' In thumbnail mode, when folder artwork is preferred and the track has more than one
      ' artwork link, an embedded first link becomes the only link. That change is made on the
      ' result of Clone, not on the object held by the row.
      If ViewMode = ThumbnailMode.Thumbnail AndAlso TagSettings.ArtworkSettings.PreferFolder AndAlso drawCtx.Track.Artwork.Count() > 1 Then
        Dim link As ArtworkLink
        If drawCtx.Track.Artwork(0).IsEmbeddedInFile() Then
          link = drawCtx.Track.Artwork(0)
          drawCtx.Track = drawCtx.Track.Clone()
          Dim artwork As New ArtworkCollection()
          artwork.Add(link)
          drawCtx.Track.Artwork = artwork
        End If
      End If
      Dim size As Integer
      Select Case ViewMode
        Case ThumbnailMode.SmallAlbumAndTracks
          size = ArtSize
        Case ThumbnailMode.LargeAlbumAndTracks
          size = ArtSize - DisplayScale.ScaleTable(18)
        Case ThumbnailMode.GridAlbumAndTracks
          size = ClientSize.Width
        Case ThumbnailMode.Thumbnail
          ' Thumbnail artwork is the row height less a scaled 2 when headers show, and a scaled 4
          ' when they don't.
          size = RowHeight - DisplayScale.ScaleTable(If(Context.ShowHeaders, 2, 4))
        Case Else
          If Context.SourceInfo.Kind = PlaylistKind.Podcast AndAlso TypeOf drawCtx.Track Is PlaylistEntry AndAlso CType(drawCtx.Track, PlaylistEntry).FilePath Is Nothing Then Return False
          ' This is the same non-radio, Tiny or Small picture test that GetItemOffset uses for
          ' track detail, so the smaller size pairs with the smaller offset.
          If Context.SourceInfo.Kind <> PlaylistKind.Radio AndAlso (SettingsHub.NowPlayingPictureSettings.PictureSize = ArtworkSize.Tiny OrElse SettingsHub.NowPlayingPictureSettings.PictureSize = ArtworkSize.Small) Then
            size = RowHeight - 1
          Else
            size = RowHeight - DisplayScale.ScaleTable(4)
          End If
      End Select
      drawCtx.CellSize = New Size(size, size)
      ' Same thresholds as HasArtwork, so the cache is asked for the same bucket that HasArtwork
      ' checks, as long as both start from the same width.
      If drawCtx.CellSize.Width <= AppSettings2.ArtworkSmallSize Then
        drawCtx.DisplaySize = ArtworkSize.Small
      ElseIf drawCtx.CellSize.Width <= DisplayScale.ScaleValue(350) Then
        drawCtx.DisplaySize = ArtworkSize.Medium
      Else
        drawCtx.DisplaySize = ArtworkSize.Large
      End If
      If drawCtx.LayoutState IsNot Nothing Then
        drawCtx.LayoutState.PaintQueue.Add(New FileServices.PaintCallback(AddressOf drawCtx.DrawArtwork))
      Else
        ArtworkService2.ArtworkFileCache.GetThumbnail(drawCtx.Track, drawCtx.DisplaySize)
      End If
      Return True
    End Function
    Protected Overrides Sub PaintItemOverlay(ByVal g As Graphics, ByVal location As Point, ByVal index As Integer, ByVal itemIndex As Integer, ByVal selected As Boolean, ByVal size As Size)
      ' Only selected rows in overlay large album mode get tags drawn over them. Passing
      ' -ScrollPosition.X as X makes the text follow horizontal scrolling.
      If selected AndAlso IsOverlayMode() AndAlso ViewMode = ThumbnailMode.LargeAlbumAndTracks Then
        Try
          NativeClipHelpers.SetClipRegion(g, GetItemBounds(index))
          DrawItemTags(g, Theme.Normal, Items(itemIndex).Track, size, New Point(-ScrollPosition.X, location.Y))
        Catch
        Finally
          ' This call with Rectangle.Empty runs even when drawing throws, and any exception from
          ' the drawing is swallowed by the empty Catch.
          NativeClipHelpers.SetClipRegion(g, Rectangle.Empty)
        End Try
      End If
    End Sub
    ''' <summary>
    ''' Draws up to seven header tag lines (i from 0 to 6), only in the small and large album modes.
    ''' Each line is either a star rating or a line of text, and textRect.Y advances by the height
    ''' of each line drawn. A highlight line may also draw a sidebar glyph.
    ''' </summary>
    Private Sub DrawItemTags(ByVal g As Graphics, ByVal scheme As ColorScheme, ByVal track As MediaFile, ByVal size As Size, ByVal location As Point)
      Select Case ViewMode
        Case ThumbnailMode.SmallAlbumAndTracks, ThumbnailMode.LargeAlbumAndTracks
          Dim alignment As ContentAlignment
          Dim top As Integer
          top = location.Y
          ' Non-compact large album rows get a scaled 2 pixels of top padding.
          If ViewMode <> ThumbnailMode.SmallAlbumAndTracks AndAlso Not CompactMode Then
            top += DisplayScale.ScaleTable(2)
          End If
          Dim isHighlight As Boolean
          Dim tagIndex, centerOffset As Integer
          Dim value As Double
          Dim tagValues As TagValue()
          Dim textRect As Rectangle, textSize As Size, ratingLocation As Point
          ' Beside-artwork layout puts left-aligned text to the right of the artwork. Small mode
          ' takes its width from the client width less the artwork and a scaled 12. Large mode
          ' takes it from the width of column 1.
          If ViewMode = ThumbnailMode.SmallAlbumAndTracks OrElse Context.Theme.TextBesideArtwork Then
            alignment = ContentAlignment.MiddleLeft
            textRect = New Rectangle(location.X + ArtSize, top, 0, 0)
            If ViewMode = ThumbnailMode.SmallAlbumAndTracks Then
              textRect.X += DisplayScale.ScaleTable(5)
              textSize = DirectCast(Me, ScrollHost).ClientSize()
              textRect.Width = textSize.Width - ArtSize - DisplayScale.ScaleTable(12)
            Else
              textRect.X += DisplayScale.ScaleTable(3)
              textRect.Width = Owner.Columns(1).Width - DisplayScale.ScaleTable(9) - DisplayScale.BaseUnit
            End If
            ratingLocation = New Point(textRect.X - DisplayScale.ScaleTable(2), textRect.Y + DisplayScale.ScaleTable(3))
          Else
            alignment = ContentAlignment.MiddleCenter
            ' Below-artwork layout centres the text under the artwork. After the next line, Y
            ' works out to top + size.Height + scaled 6. For example, with ArtSize 150, scale 1
            ' and size.Height 120, Y = top + 138 - 12 = top + 126.
            textRect = New Rectangle(DisplayScale.ScaleTable(4), top + ArtSize - DisplayScale.ScaleTable(18) + DisplayScale.ScaleTable(6), ArtSize - DisplayScale.ScaleTable(8), 0)
            textRect.Y -= ArtSize - DisplayScale.ScaleTable(18) - size.Height
            ' The stars are centred horizontally within the text rectangle.
            ratingLocation = New Point(textRect.X + (textRect.Width - Stars.GetBounds().Width) \ 2, textRect.Y + DisplayScale.ScaleTable(3))
          End If
          Dim startX As Integer = textRect.X
          For i As Integer = 0 To 6
            Dim textColor As Color
            Dim tag As MusicBee.Media.TagCode
            tag = GetHeaderTagCode(i)
            textRect.X = startX
            Dim tagTop As Integer = textRect.Y
            ' A line counts as a highlight when its own tag is Highlight or when the first value
            ' registered for its tag is Highlight.
            isHighlight = (tag = MusicBee.Media.TagCode.Highlight)
            tagIndex = TagReader.MediaCatalog.TagRegistry.FindTagIndex(tag)
            If tagIndex <> -1 Then
              tagValues = TagReader.MediaCatalog.TagRegistry.GetTagEntry(tagIndex).Values
              If tagValues.Length > 0 AndAlso tagValues(0).Tag = MusicBee.Media.TagCode.Highlight Then
                isHighlight = True
              End If
            End If
            Dim glyph As FileServices.ImageCodec = Nothing
            If isHighlight Then
              Dim item As SidebarItem
              ' The first matching sidebar item decides the glyph. If that item has no icon name,
              ' no glyph is drawn. In beside layout, the text moves right by the glyph width plus
              ' 5 unscaled pixels.
              For n As Integer = 0 To ResourceHub._secondaryItems.Length - 1
                item = ResourceHub._secondaryItems(n)
                If Not item.Filter.Matches(track) Then Continue For
                If String.IsNullOrEmpty(item.IconName) Then Exit For
                glyph = item.GetImage()
                If Context.Theme.TextBesideArtwork Then
                  textRect.X += item.GetImage().GetWidth() + 5
                End If
                Exit For
              Next
            End If
            ' LineOpacity is a percentage, and 0 means full strength. For example, 60 gives a
            ' blend factor of 0.6. AccentColor2 is used only when it is set and the background is
            ' not transparent. A transparent background blends against mid-grey instead.
            value = Context.Theme.LineOpacity(i)
            textColor = ColorScheme.Blend(If(AccentColor2.IsEmpty OrElse scheme.BackColor = Color.Transparent, scheme.AccentColor, AccentColor2), If(scheme.BackColor = Color.Transparent, Color.FromArgb(128, 128, 128), scheme.BackColor), If(value = 0, 1, value / 100))
            Dim font As Font = If(GetColumnFont(i), Fonts.BaseFont)
            If tag <> 0 Then
              If TagCache.GetDataType(tag) = MusicBee.DataType.Rating Then
                ' Text that can't be parsed becomes -1. An auto-calculated album rating with half
                ' ratings disabled is rounded to whole stars: 50 / 20 = 2.5 rounds away from zero
                ' to 3, which gives 60. Other ratings from 1 to 5 are scaled to 100, so 4 becomes
                ' 80 and is drawn as 80 / 20 = 4 stars.
                If Not Double.TryParse(track.GetTagValue(tag), value) Then value = -1
                If tag = MusicBee.Media.TagCode.RatingAlbum AndAlso TagSettings.TagWriteSettings.AutoCalcAlbumRatings Then
                  If value > 0 AndAlso TagSettings.TagWriteSettings.DisableHalfRatings Then value = Math.Round(value / 20, MidpointRounding.AwayFromZero) * 20
                Else
                  If value > 0 AndAlso value <= 5 Then value *= 20
                End If
                Dim ratingScheme As New ColorScheme()
                ratingScheme.BackColor = scheme.BackColor
                ' Overlay mode uses the text colour with a faint translucent hover. Otherwise the
                ' accent is first set to the text colour and then blended 0.85 toward the
                ' background, and the hover is blended 0.1.
                If IsOverlayMode() Then
                  ratingScheme.AccentColor = textColor
                  ratingScheme.HoverColor = Color.FromArgb(30, 128, 128, 128)
                Else
                  ratingScheme.AccentColor = textColor
                  ratingScheme.AccentColor = ratingScheme.BlendWithBack(0.85)
                  ratingScheme.HoverColor = ratingScheme.BlendWithBack(0.1)
                End If
                Stars.Theme = ratingScheme
                Stars.SetLocation(ratingLocation)
                Stars.DrawRating(g, value / 20, -1, True)
                ' A rating line always advances by RowHeight, whatever the font.
                textRect.Y += RowHeight
              Else
                If font Is Nothing Then font = Fonts.BaseFont
                ' Line height is the font height plus a scaled 1. In large beside layout the line
                ' is at least RowHeight, and a taller font adds its excess over LineHeight. For
                ' example, lineHeight 20, RowHeight 18 and LineHeight 16 give 22.
                Dim lineHeight As Integer = DisplayScale.GetFontHeight(font) + DisplayScale.ScaleTable(1)
                If ViewMode = ThumbnailMode.SmallAlbumAndTracks OrElse Not Context.Theme.TextBesideArtwork Then
                  textRect.Height = lineHeight
                Else
                  textRect.Height = If(lineHeight <= RowHeight, RowHeight, lineHeight + RowHeight - DisplayScale.LineHeight)
                End If
                Dim text As String = track.GetTagValueFormatted(tag, FormatMode.Display)
                ' Only an empty Album or AlbumArtist gets a localised placeholder. Other empty
                ' tags take no vertical space unless a glyph was found.
                If text.Length = 0 Then
                  If tag = MusicBee.Media.TagCode.Album Then
                    text = Localiser.GetText("Main.msg.UnAl", "Unknown Album")
                  ElseIf tag = MusicBee.Media.TagCode.AlbumArtist Then
                    text = Localiser.GetText("Main.msg.UnAr", "Unknown Artist")
                  End If
                End If
                If text.Length > 0 Then
                  ' In centred layout, if the free space on each side of the text is wider than
                  ' the glyph plus a scaled 5, the glyph moves to just left of the centred text.
                  ' Otherwise the text shifts right past the glyph and is left aligned. For
                  ' example, width 200 and text 120 give an offset of 40, and a 16-pixel glyph
                  ' with scaled 5 shifts startX by 19.
                  If glyph IsNot Nothing AndAlso Not Context.Theme.TextBesideArtwork Then
                    Dim availableWidth As Integer = textRect.Width
                    textSize = TextRenderer.MeasureText(g, text, font, textRect.Size, TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding)
                    centerOffset = (availableWidth - textSize.Width) \ 2
                    If centerOffset > glyph.GetWidth() + DisplayScale.ScaleTable(5) Then
                      startX += centerOffset - glyph.GetWidth() - DisplayScale.ScaleTable(5)
                      alignment = ContentAlignment.MiddleCenter
                    Else
                      textRect.X += glyph.GetWidth() + DisplayScale.ScaleTable(5)
                      alignment = ContentAlignment.MiddleLeft
                    End If
                  End If
                  TextRenderHelper.DrawFormattedText(g, text, font, textRect, textColor, scheme.BackColor, alignment, TextTrimming.Character, TextFlags.None, Context.Scale / 2, 100)
                  textRect.Y += textRect.Height
                ElseIf glyph IsNot Nothing Then
                  textRect.Y += textRect.Height
                End If
              End If
            End If
            If glyph IsNot Nothing Then
              ' The glyph is centred against the line height, measured from the top of this tag's
              ' line.
              glyph.Draw(g, New Point(startX, tagTop - 1 - (glyph.GetHeight() - textRect.Height) \ 2))
            End If
            ' The next rating is drawn a scaled 3 pixels below where the next line starts.
            ratingLocation.Y = textRect.Y + DisplayScale.ScaleTable(3)
          Next
      End Select
    End Sub
    ''' <summary>
    ''' Calls DrawItemIcons with no Graphics. Every drawing branch there returns True before drawing
    ''' when g is Nothing, so the result says whether the row would get an icon.
    ''' </summary>
    Private Function HasIcon(ByVal index As Integer) As Boolean
      Return DrawItemIcons(Nothing, Point.Empty, index, 0, False)
    End Function
    ''' <summary>
    ''' Priority order: playing row, search-result source, queue badge, LayoutMode marker, then
    ''' DrawRatingIcon status, web URL, and group expander. Returns False only when none of these
    ''' apply.
    ''' </summary>
    Private Function DrawItemIcons(ByVal g As Graphics, ByVal p As Point, ByVal index As Integer, ByVal column As Integer, ByVal selected As Boolean) As Boolean
      Dim track As MediaFile
      track = Items(index).Track
      If track Is Nothing Then Return False
      Dim entryIndex As Integer = Items(index).Index
      Dim queuePosition, queueMarker As Integer
      ' Passing column -1 suppresses the playing icon.
      Dim isPlayingRow As Boolean = index = PlayingIndex AndAlso PlaybackService.IsActive() AndAlso Not column = -1
      If isPlayingRow Then
        queueMarker = -1
        queuePosition = -1
      ElseIf Context.SourceInfo.Kind = PlaylistKind.NowPlaying AndAlso Not Context.Checkable Then
        If HasGroups Then
          queueMarker = NowPlayingQueue.GetQueueMarker(track)
          queuePosition = NowPlayingQueue.GetQueuePosition(track)
        Else
          queueMarker = NowPlayingQueue.GetQueueMarker(entryIndex)
          queuePosition = NowPlayingQueue.GetQueuePosition(entryIndex)
        End If
      Else
        queueMarker = -1
        queuePosition = -1
      End If
      Dim iconLocation As Point
      If ViewMode = ThumbnailMode.Thumbnail Then
        ' Thumbnail rows place the icon from the first column's font height, plus a scaled 4 or 7
        ' depending on whether the sidebar thumbnail size is Large.
        Dim fontHeight As Integer = If(Context.ColumnFonts(0) Is Nothing, DisplayScale.LineHeight, DisplayScale.GetFontHeight(Context.ColumnFonts(0)) + 2)
        iconLocation = New Point(p.X - 1, p.Y + (fontHeight - DisplayScale.BaseUnit) \ 2 + DisplayScale.ScaleTable(If(SettingsHub.NowPlayingFormSettings.NowPlayingSidebarSettings.ThumbSize <> ArtworkSize.Large, 4, 7)))
      Else
        ' Column 0 nudges the icon 2 pixels right with index numbering, and 1 pixel otherwise.
        iconLocation = New Point(p.X + If(column = 0, If(Owner.NumberingMode = NumberingStyle.ByIndex, 2, 1), 0), p.Y + (RowHeight - DisplayScale.BaseUnit) \ 2)
      End If
      If Context.SourceInfo.Kind = PlaylistKind.Podcast Then
        iconLocation.X += DisplayScale.ScaleTable(4)
      ElseIf ViewMode = ThumbnailMode.SmallAlbumAndTracks Then
        iconLocation.X += DisplayScale.ScaleTable(1)
      End If
      If DisplayScale.IsLargeScale() Then iconLocation.Y += DisplayScale.ScaleTable(1)
      If isPlayingRow Then
        If g Is Nothing Then Return True
        Dim playingLocation As PointF = iconLocation
        ' A PointF allows the fractional offsets used for the playing icon.
        If Not IconResources.UseLargeIcons Then
          playingLocation.Y += 0.33F
        ElseIf BarImageRenderer.DisplayConfig.LowerIcons AndAlso ViewMode <> ThumbnailMode.Thumbnail Then
          playingLocation.Y += 1
          If DisplayScale.IsLargeScale() Then playingLocation.Y -= DisplayScale.ScaleTable(1)
        End If
        If IsOverlayMode() Then
          ' The tinted pair is built once, when BackBuffer is Nothing, and reused after that. It
          ' keeps the accent colour the theme had at that moment.
          If BackBuffer Is Nothing Then
            BackBuffer = ImageLoader.Tint(IconResources.PlayingAlertIcon, Theme.Normal.AccentColor)
            FrontBuffer = ImageLoader.Tint(IconResources.PlayingAlertPausedIcon, Theme.Normal.AccentColor)
          End If
          g.DrawImage(If(PlaybackService.CurrentState = PlayState.Paused, FrontBuffer, BackBuffer), New PointF(playingLocation.X - DisplayScale.ScaleTable(2), playingLocation.Y))
        ElseIf Not selected OrElse Not Focused OrElse ViewMode = ThumbnailMode.LargeAlbumAndTracks Then
          g.DrawImage(If(PlaybackService.CurrentState = PlayState.Paused, IconResources.PlayingAlertPausedIcon, IconResources.PlayingAlertIcon), playingLocation)
        Else
          g.DrawImage(If(PlaybackService.CurrentState = PlayState.Paused, IconResources.PlayingAlertPausedIconMirrored, IconResources.PlayingAlertIconMirrored), playingLocation)
        End If
      ElseIf Context.SourceInfo.Kind = PlaylistKind.SearchResults Then
        If g Is Nothing Then Return True
        If column = 0 Then iconLocation.X -= 2
        Select Case track.Category
          Case MediaKind.Inbox : g.DrawImage(IconResources.InboxIcons(0), iconLocation)
          Case MediaKind.AudioBook : g.DrawImage(IconResources.AudioBooksIcons(0), iconLocation)
          Case Else : g.DrawImage(IconResources.MusicLibraryIcons(0), iconLocation)
        End Select
      ElseIf queuePosition <> -1 OrElse queueMarker <> -1 Then
        If g Is Nothing Then Return True
        ' The badge background is drawn once into Buffer. It uses the skin's QueueBadge colours
        ' when they are set, and otherwise the selected theme with a blended hover and border.
        ' RatingBarStyle is kept for the dash and the number drawn below.
        If Buffer Is Nothing Then
          Buffer = New Bitmap(DisplayScale.ScaleTable(13), DisplayScale.LineHeight, PixelFormat.Format32bppPArgb)
          If BarImageRenderer.SkinColors.QueueBadge.BackColor.IsEmpty Then
            RatingBarStyle = Theme.Selected
            RatingBarStyle.HoverColor = RatingBarStyle.BlendWithBack(0.5)
            RatingBarStyle.BorderColor = RatingBarStyle.BlendWithBack(0.8)
          Else
            RatingBarStyle = BarImageRenderer.SkinColors.QueueBadge
          End If
          Using bufferGraphics As Graphics = Graphics.FromImage(Buffer)
            bufferGraphics.Clear(RatingBarStyle.BackColor)
            Using borderPen = New Pen(RatingBarStyle.BorderColor)
              bufferGraphics.DrawRectangle(borderPen, New Rectangle(0, 0, Buffer.Width - 1, DisplayScale.LineHeight - 1))
            End Using
          End Using
        End If
        ' The badge is placed from p and centred in the row, not from iconLocation.
        p.X += DisplayScale.ScaleTable(If(ViewMode <> ThumbnailMode.SmallAlbumAndTracks, 1, 3))
        p.Y += (RowHeight - Buffer.Height - 1) \ 2
        g.DrawImage(Buffer, p)
        ' An entry with a marker but no position shows a horizontal dash. Otherwise the 1-based
        ' position is shown, so queuePosition 0 shows "1".
        If queuePosition = -1 Then
          Using linePen As New Pen(RatingBarStyle.HoverColor, DisplayScale.ScaleTable(2))
            g.DrawLine(linePen, p.X + 2.5F * DisplayScale.ScaleFactor, p.Y + Buffer.Height / 2.0F + 0.5F, CSng(p.X + DisplayScale.ScaleTable(10)), p.Y + Buffer.Height / 2.0F + 0.5F)
          End Using
        Else
          RatingBarStyle.DrawAlignedText(g, (queuePosition + 1).ToString, Fonts.TinyFont, New Rectangle(p.X + 1, p.Y + 1, DisplayScale.ScaleTable(11), Buffer.Height - 2), ContentAlignment.MiddleCenter, TextFlags.None, TextTrimming.None, 1)
        End If
      ElseIf LayoutMode IsNot Nothing AndAlso Not String.IsNullOrEmpty(LayoutMode(track)) Then
        If g Is Nothing Then Return True
        g.DrawImage(IconResources.MarkerIcon, iconLocation)
      Else
        ' DrawRatingIcon returns True when it drew a status icon, or would have drawn one when g
        ' is Nothing.
        If DrawRatingIcon(g, iconLocation, track) Then Return True
        ' URL tracks that are neither podcasts nor streams get the website icon or the iTunes
        ' icon, nudged 1 right and 2 down.
        If track.Path.GetKind() = FileKind2.Url AndAlso Not track.IsPodcast() AndAlso Not track.IsStream() Then
          If g Is Nothing Then Return True
          iconLocation.X += 1
          iconLocation.Y += 2
          g.DrawImage(If(Not DragDropUtil.IsITunesUrl(track.Path), IconResources.WebsiteIcon, IconResources.ITunesIcon), iconLocation)
        ElseIf Context.PrimaryTag <> 0 AndAlso Groups(index).HasMultiple() Then
          If g Is Nothing Then Return True
          g.DrawImage(If(Groups(index).IsExpanded, IconResources.ExpandedIcon, IconResources.CollapsedIcon), New Point(p.X + DisplayScale.ScaleTable(5), p.Y + (RowHeight - DisplayScale.ScaleTable(10)) \ 2))
        Else
          Return False
        End If
      End If
      Return True
    End Function
    ''' <summary>
    ''' Checked in order: an inbox duplicate gets the marker, invalid credentials get the warning
    ''' icon, then download states in a podcast source or when MarkedForDownload. Returns False when
    ''' none apply.
    ''' </summary>
    Private Function DrawRatingIcon(ByVal g As Graphics, ByVal p As Point, ByVal track As MediaFile) As Boolean
      If track.IsInbox() AndAlso track.IsDuplicate() Then
        If g Is Nothing Then Return True
        g.DrawImage(IconResources.MarkerIcon, p)
      ElseIf track.GetPlaybackStatus() = PlaybackState.ActiveInvalidCredentials Then
        If g Is Nothing Then Return True
        g.DrawImage(IconResources.WarningIcon, p)
      ElseIf track.GetPlaybackStatus() <> PlaybackState.None AndAlso (Context.SourceInfo.Kind = PlaylistKind.Podcast OrElse track.GetPlaybackStatus() = PlaybackState.MarkedForDownload) Then
        If g Is Nothing Then Return True
        Dim icon As Bitmap
        Select Case track.GetPlaybackStatus()
          Case PlaybackState.Wait
            icon = IconResources.DownloadWaitIcon
          Case PlaybackState.ReadyToPlay
            p.X += 1
            p.Y += 2
            icon = IconResources.WebsiteIcon
          Case Else
            ' Any other status shows the marker, unless the file is not accessible, in which case
            ' the missing-file icon is shown.
            If track.LoadState <> LoadState.NotAccessible Then
              icon = IconResources.MarkerIcon
            Else
              icon = IconResources.MissingFileIcon
            End If
        End Select
        g.DrawImage(icon, p)
      Else
        Return False
      End If
      Return True
    End Function
    ''' <summary>
    ''' Starts from the item's bounds and adds per-mode padding. In overlay mode, large album
    ''' replaces X with an absolute position less the horizontal scroll. Grid album fixes X at a
    ''' scaled 9.
    ''' </summary>
    Protected Overrides Function GetItemOffset(ByVal index As Integer, ByVal size As Size) As Point
      Dim offset As Point = GetItemBounds(index).Location
      Select Case ViewMode
        Case ThumbnailMode.Thumbnail : offset.X += DisplayScale.ScaleTable(4) : offset.Y += DisplayScale.ScaleTable(If(Context.ShowHeaders, 1, 3))
        Case ThumbnailMode.TrackDetail
          If Context.SourceInfo.Kind <> PlaylistKind.Radio AndAlso (SettingsHub.NowPlayingPictureSettings.PictureSize = ArtworkSize.Tiny OrElse SettingsHub.NowPlayingPictureSettings.PictureSize = ArtworkSize.Small) Then
            offset.X += DisplayScale.ScaleTable(3) : offset.Y += 1
          Else
            offset.X += DisplayScale.ScaleTable(4) : offset.Y += DisplayScale.ScaleTable(3)
          End If
        Case ThumbnailMode.SmallAlbumAndTracks : offset.X += DisplayScale.ScaleTable(4) : offset.Y += DisplayScale.ScaleTable(6)
        Case ThumbnailMode.LargeAlbumAndTracks
          If IsOverlayMode() Then
            If Context.Theme.TextBesideArtwork Then
              offset.X = DisplayScale.ScaleTable(9)
            Else
              ' Centres the artwork within ArtSize. For example, 150 and 132 give X = 9.
              offset.X = (ArtSize - size.Width) \ 2
            End If
            offset.X -= ScrollPosition.X
          End If
        Case ThumbnailMode.GridAlbumAndTracks : offset.X = DisplayScale.ScaleTable(9)
      End Select
      Return offset
    End Function
    ''' <summary>
    ''' A placeholder disc of RowHeight - 2 pixels is rendered once and cached in IconSet. It is
    ''' rebuilt when there is no handle or when the row height changes its size.
    ''' </summary>
    Private Sub DrawCachedThumbnail(ByVal g As Graphics, ByVal p As Point)
      Dim size As Integer = RowHeight - 2

      ' CacheLock keeps the size check, the rebuild and the draw together as one step.
      SyncLock CacheLock
        If IconSet.Handle = IntPtr.Zero OrElse IconSet.GetSize() <> size Then
          IconSet.Release()
          Using image As New Bitmap(size, size, PixelFormat.Format32bppPArgb)
            Using imageGraphics As Graphics = Graphics.FromImage(image)
              ArtworkIcons.DrawDiscPlaceholder(imageGraphics, New Rectangle(0, 0, size, size), Theme.Normal)
              IconSet = New FileServices.AlbumArtRenderer(image)
            End Using
          End Using
        End If
        IconSet.Draw(g, p)
      End SyncLock
    End Sub
  End Class

End Class
