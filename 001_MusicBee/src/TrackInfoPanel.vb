' Lays out and paints one track's tag lines, album art, rating and love/ban controls, file format
' and path, and a set of lookup link rows inside a rectangle of an owning control, and answers
' mouse hit-tests against what it drew. Callers choose the track with SetTrack or MeasureHeight
' and size the area with SetBounds and MeasureHeight, then call Paint from the control's paint
' handler; every pass goes through LayoutAndPaint, which runs as a Measure, Estimate or Paint pass
' and only draws in Paint. Each Paint pass refills the tooltip, link and rating rectangles that
' GetTooltipAt, UpdateHover and GetActionAt later test against the mouse. Album art is rendered
' into an offscreen buffer held by an art renderer; it may arrive later from a background task or
' an artwork service callback, which re-renders the buffer and invalidates the art rectangle so a
' later paint shows it.
Imports System.Threading
Imports MusicBee.Media

Friend NotInheritable Class TrackInfoPanel
    ''' <summary>
    ''' Read on every pass; Options.Layout is dereferenced throughout LayoutAndPaint, so it has to
    ''' be set before MeasureHeight or Paint is called with a real track.
    ''' </summary>
    Public Options As ViewOptions
    ''' <summary>
    ''' Only Left and Center are tested: any value other than Center reserves scrollbar width in
    ''' SetBounds, and any value other than Left centres text, links and rating controls.
    ''' </summary>
    Public Alignment As HorizontalAlignment = HorizontalAlignment.Left
    ''' <summary>
    ''' Added to the starting Y only in Paint passes, so measured heights never include it.
    ''' </summary>
    Public VerticalOffset As Integer = 0
    Public Theme As ColorScheme
    ''' <summary>
    ''' Fifteen entries, indexes 0 to 14, one per lookup link row; a True entry adds one row of
    ''' linkRowHeight to the layout and, when painted, an icon plus the label at the same index in
    ''' RowLabels. The index is also handed to BuildLookupUrl and packed into the row's hit-test
    ''' key.
    ''' </summary>
    Public ReadOnly RowFlags As Boolean() = New Boolean(14) {}
    Public ReadOnly RowItems As FilePath2() = New FilePath2(14) {}
    Public ReadOnly RowLabels As String() = New String(14) {}

    ''' <summary>
    ''' Set by SetTrack; when True, a title line with no Title tag is blanked and the file path row
    ''' is not drawn or made clickable.
    ''' </summary>
    Private isTemporaryTrack As Boolean
    ''' <summary>
    ''' Set when artwork was rendered, or by OnArtworkLoaded only for art that did not come from
    ''' cache; HasArt reports it.
    ''' </summary>
    Private artAvailable As Boolean = False
    Private artFromCache As Boolean = False
    ''' <summary>
    ''' Cleared by SetTrack, so the UI-thread placeholder draw runs at most once per track, and a
    ''' blank render is skipped once a placeholder is up.
    ''' </summary>
    Private placeholderDrawn As Boolean
    Private ReadOnly _playerPanel As Control
    Private trackData As MediaFile
    ''' <summary>
    ''' -1 means no hover. UpdateHover stores the star value under the mouse, DrawStars receives it
    ''' as the hover value, and ClearHover or leaving the area resets it to -1.
    ''' </summary>
    Private ratingHoverValue As Double = -1.0R
    Private rowRatingHoverValue As Double = -1.0R
    ''' <summary>
    ''' Zero takes the mode-dependent default art path in renderArt; a positive value fetches that
    ''' embedded artwork from the track and the codec is disposed after rendering.
    ''' </summary>
    Private artworkIndex As Integer = 0
    ''' <summary>
    ''' Outer rectangle in owner coordinates; layout starts from its top-left, and both
    ''' SetBoundsLeft and SetBoundsTop move it without resizing.
    ''' </summary>
    Private boxBounds As Rectangle
    ''' <summary>
    ''' Width available for layout, and after MeasureHeight the measured size; Paint lays out
    ''' against this size, so a width narrowed by the scrollbar retry carries into painting.
    ''' </summary>
    Private infoBoxSize As Size
    Private mouseLocation As Point
    Private artRenderer As FileServices.AlbumArtRenderer
    ''' <summary>
    ''' When False, or when the art size differs from the buffer, renderArt re-renders the buffer;
    ''' otherwise the buffer is reused and only blitted. SetArtIndex clears it so the next paint
    ''' reloads the art.
    ''' </summary>
    Private artworkDrawn As Boolean = False
    Private artBufferSize As Size
    ''' <summary>
    ''' Rebuilt on every Paint: each single-row line or format row whose text is wider than its box
    ''' adds its rectangle and full text here.
    ''' </summary>
    Private ReadOnly tooltipRegions As New List(Of TooltipRegion)()
    ''' <summary>
    ''' Clickable regions in layout order, keyed by a TagCode that GetActionAt maps to an action;
    ''' the order matters because artist regions are counted to pick which artist value a click
    ''' means.
    ''' </summary>
    Private ReadOnly urlBounds As New List(Of KeyValuePair(Of TagCode, Rectangle))()
    Private artBounds As Rectangle
    ''' <summary>
    ''' Part of the buffer actually covered by the image, relative to artBounds; used to clip
    ''' drawing when ClipToArt is set, and a non-empty value lets a background load keep the old art
    ''' visible.
    ''' </summary>
    Private artImageBounds As Rectangle
    Private loveBanBounds As Rectangle
    Private ratingBounds As Rectangle
    ''' <summary>
    ''' Tag and star rectangle of the rating line laid out in the last Paint; when several rating
    ''' lines exist each overwrites these, so the last one painted is the one that reacts to the
    ''' mouse.
    ''' </summary>
    Private rowRatingTag As TagCode
    Private rowRatingBounds As Rectangle
    ''' <summary>
    ''' Rectangle of the link currently drawn in hover style; UpdateHover and ClearHover invalidate
    ''' it so the normal style is restored.
    ''' </summary>
    Private hotLinkBounds As Rectangle
    ''' <summary>
    ''' Recoloured neutral love/ban icon, kept between paints and rebuilt only when the wanted
    ''' colour changes; disposed in ReleaseResources.
    ''' </summary>
    Private imgLoveBanCache As Bitmap
    ''' <summary>
    ''' Incremented at the start of every LayoutAndPaint call; a background art load started in one
    ''' pass only applies its result if no later pass has started since.
    ''' </summary>
    Private renderUniqueId As Integer = 0
    Private contextMenuFileCueSheet As ContextMenuStrip
    ''' <summary>
    ''' Reset when renderArt starts and set when it finishes, so a background art load waits until
    ''' the synchronous render of the same pass has released the buffer before it re-renders.
    ''' </summary>
    Private ReadOnly renderingComplete As New ManualResetEvent(False)

    ''' <summary>
    ''' Shared by all instances; Integer.MinValue means not yet computed, and the first Paint that
    ''' shows the love/ban icon derives it from the icon's opaque rows.
    ''' </summary>
    Private Shared loveBanTopMargin As Integer = Integer.MinValue
    ''' <summary>
    ''' Sentinel compared by reference: MeasureHeight substitutes it when no track has been set, and
    ''' Paint shows the "no track" message instead of laying out.
    ''' </summary>
    Private Shared ReadOnly EmptyTrack As New MediaFile()

    Public Sub New(ByVal owner As Control)
        Me._playerPanel = owner
        ' A new delegate to the same instance and method compares equal, which is what lets
        ' ReleaseResources remove this handler with a freshly built delegate.
        NonMediaLinkCache.AddChangedHandler(New NonMediaLinkCache.FilesChangedHandler(AddressOf Me.OnLinkedFilesChanged))
    End Sub

    Public Sub ReleaseResources()
        ' Undoes the subscription made in the constructor, then frees the art buffer, the cached
        ' icon and the linked-file menu.
        NonMediaLinkCache.RemoveChangedHandler(New NonMediaLinkCache.FilesChangedHandler(AddressOf Me.OnLinkedFilesChanged))
        Me.artRenderer.ReleaseBuffer()
        If Me.imgLoveBanCache IsNot Nothing Then
            Me.imgLoveBanCache.Dispose()
        End If
        If Me.contextMenuFileCueSheet IsNot Nothing Then
            Me.contextMenuFileCueSheet.Dispose()
        End If
    End Sub

    Public Function GetBounds() As Rectangle
        Return Me.boxBounds
    End Function

    ''' <summary>
    ''' infoBoxSize width is kept in step with the new bounds; for non-centred layouts the vertical
    ''' scrollbar width is subtracted, e.g. 300 wide with a 17 pixel scrollbar leaves 283 for
    ''' layout.
    ''' </summary>
    Public Sub SetBounds(ByVal bounds As Rectangle)
        Me.boxBounds = bounds
        Me.infoBoxSize.Width = bounds.Width
        If Me.Alignment <> HorizontalAlignment.Center Then
            Me.infoBoxSize.Width -= Settings.SkinSettings.ScaledVerticalScrollBarWidth()
        End If
    End Sub

    Public Sub SetBoundsLeft(ByVal x As Integer)
        Me.boxBounds.X = x
    End Sub

    Public Sub SetBoundsTop(ByVal y As Integer)
        Me.boxBounds.Y = y
    End Sub

    Public Function GetArtBounds() As Rectangle
        Return Me.artBounds
    End Function

    Public Function IsArtFromCacheValue() As Boolean
        Return Me.artFromCache
    End Function

    Public Function HasArt() As Boolean
        Return Me.artAvailable
    End Function

    ''' <summary>
    ''' Clearing artworkDrawn forces renderArt to reload and re-render the chosen artwork on the
    ''' next Paint.
    ''' </summary>
    Public Sub SetArtIndex(ByVal index As Integer)
        Me.artworkDrawn = False
        Me.artworkIndex = index
    End Sub

    Public Sub InvalidateArt()
        Me._playerPanel.Invalidate(Me.artBounds)
    End Sub

    Private Sub OnLinkedFilesChanged(ByVal files As IList(Of FilePath2))
        ' The changed files are not matched against the current track; any change repaints the
        ' whole box when linked files are shown.
        If Me.Options.Layout IsNot Nothing AndAlso Me.Options.Layout.ShowLinkedFiles Then
            Me._playerPanel.Invalidate(Me.GetBounds())
        End If
    End Sub

    Public Sub SetTrack(ByVal track As MediaFile, ByVal artIndex As Integer, ByVal isTemporary As Boolean)
        ' Only state is replaced here; nothing is invalidated and artworkDrawn is left as is, so
        ' the caller decides when to repaint and whether to force new art through SetArtIndex.
        Me.placeholderDrawn = False
        Me.trackData = track
        Me.artworkIndex = artIndex
        Me.isTemporaryTrack = isTemporary
    End Sub

    ''' <summary>
    ''' A non-null track replaces the current one and resets the art index to 0; a null track keeps
    ''' the current track, falling back to EmptyTrack when none was ever set.
    ''' </summary>
    Public Function MeasureHeight(ByVal pass As LayoutPass, ByVal track As MediaFile) As Size
        If track IsNot Nothing Then
            Me.trackData = track
            Me.artworkIndex = 0
        ElseIf Me.trackData Is Nothing Then
            Me.trackData = EmptyTrack
        End If

        ' An empty track in a Measure pass short-circuits to a zero height at full width; every
        ' other case runs a full non-painting layout with no graphics, no scroll offset and an
        ' empty clip rectangle.
        If Me.trackData Is EmptyTrack AndAlso pass = LayoutPass.Measure Then
            Me.infoBoxSize = New Size(Me.GetBounds().Width, 0)
        Else
            Me.infoBoxSize = Me.LayoutAndPaint(pass, Me.GetBounds().Size, Nothing, 0, New Rectangle(), False)
        End If
        Return Me.infoBoxSize
    End Function

    Public Sub Paint(ByVal e As PaintEventArgs, ByVal scrollOffset As Integer)
        ' The mouse position is only refreshed when links are enabled; the hover-style decisions
        ' below compare against this stored point.
        If Not Me.Options.LinksDisabled Then
            Me.mouseLocation = Me._playerPanel.PointToClient(Control.MousePosition)
        End If
        ' Hit-test lists and rectangles are cleared before layout so that the pass about to run
        ' refills them with the current geometry only.
        Me.tooltipRegions.Clear()
        Me.hotLinkBounds = Rectangle.Empty
        Me.urlBounds.Clear()
        Me.artBounds = Rectangle.Empty
        If Me.trackData Is Nothing OrElse Me.trackData Is EmptyTrack Then
            Dim message As String
            ' Any mode other than Selection shows the "playing" wording.
            If Me.Options.Mode <> ViewMode.Selection Then
                message = Localiser.GetText("Main.msg.Notrpl", "No track playing")
            Else
                message = Localiser.GetText("Main.msg.Notrse", "No track selected")
            End If
            TextRenderHelper.DrawFormattedText(e.Graphics, message, Fonts.BaseFont, New Rectangle(Me.GetBounds().X + DisplayScale.ScaleTable(5), Me.GetBounds().Y + DisplayScale.ScaleTable(12), Me.GetBounds().Width, DisplayScale.LineHeight), Me.Theme.AccentColor, Me.Theme.BackColor, ContentAlignment.MiddleLeft, TextTrimming.None, TextFlags.Status, Me.Options.TextContrast, 100)
            Return
        End If
        ' Lays out against the size from the last MeasureHeight rather than the bounds, so a width
        ' narrowed for the scrollbar is kept.
        Me.LayoutAndPaint(LayoutPass.Paint, Me.infoBoxSize, e.Graphics, scrollOffset, e.ClipRectangle, False)
    End Sub

    ''' <summary>
    ''' Shared engine for every pass. It walks the layout top to bottom, advancing position through
    ''' art, tag lines, rating controls, format and path rows, link rows and, for TextAboveImage,
    ''' the art again. Only Paint draws and records hover state; the other passes compute geometry.
    ''' It returns the available width and the used height, with one retry at a narrower width when
    ''' a non-paint layout overflows. Any exception is swallowed and result is returned as it
    ''' stands, which is an empty Size.
    ''' </summary>
    Private Function LayoutAndPaint(ByVal pass As LayoutPass, ByVal availableSize As Size, ByVal g As Graphics, ByVal scrollOffset As Integer, ByVal clipRect As Rectangle, ByVal isRetry As Boolean) As Size
        Dim result As Size
        ' Each call, retries included, gets a new id that background art loads compare against
        ' before applying their result.
        Dim uniqueId As Integer = Interlocked.Increment(Me.renderUniqueId)
        Try
            Dim artSize As Integer
            Dim artLocation As Point
            Dim textHeight As Integer
            Dim currentFont As Font
            Dim linePadding As Integer
            Dim measured As Size
            Dim ratingValue As Double
            Dim starColors As ColorScheme
            Dim ratingColors As ColorScheme

            ' The row rating target is cleared up front and only set again when a rating line is
            ' painted.
            Me.rowRatingTag = TagCode.None
            Me.rowRatingBounds = Rectangle.Empty

            ' Content starts 5 scaled units right of and 4 below the bounds' corner, 3 more down
            ' with ExtraSpacing; in Paint the vertical offset is added and the scroll offset
            ' subtracted, so the layout scrolls while measured heights stay unscrolled.
            Dim position As Point = New Point(Me.GetBounds().X + DisplayScale.ScaleTable(5), Me.GetBounds().Y + DisplayScale.ScaleTable(4))
            If Me.Options.ExtraSpacing Then
                position.Y += DisplayScale.ScaleTable(3)
            End If
            If pass = LayoutPass.Paint Then
                position.Y += Me.VerticalOffset
                position.Y -= scrollOffset
            End If
            Dim startY As Integer = position.Y
            Dim templates As String() = Me.Options.Layout.LineTemplates
            Dim lineFields As TagValue()() = Me.Options.Layout.LineFields
            Dim multiLine As Boolean() = Me.Options.Layout.MultiLine
            ' Every line is formatted in Display mode; the array must match lineFields in length
            ' for FormatLines.
            Dim formatModes As FormatMode() = New FormatMode(lineFields.Length - 1) {}
            For index As Integer = 0 To lineFields.Length - 1
                formatModes(index) = FormatMode.Display
            Next
            ' One string per layout line; the last two entries are not part of the line loop
            ' below, and the second-to-last is used as the file format text.
            Dim lines As String() = Me.trackData.FormatLines(templates, lineFields, multiLine, formatModes)

            ' Example with a 300 wide box at unit scale: text gets 290, and with no configured art
            ' size the art square is 292.
            Dim textWidth As Integer = availableSize.Width - DisplayScale.ScaleTable(10)
            artSize = If(Me.Options.ArtSize <> 0, Me.Options.ArtSize, availableSize.Width - DisplayScale.ScaleTable(8))

            ' Renders the art into the buffer if needed and blits it. It is a closure so it can
            ' run at different points of the layout and pick up artLocation, artSize and uniqueId
            ' as they stand when invoked.
            Dim renderArt As New MethodInvoker(
                Sub()
                    Me.renderingComplete.Reset()
                    Try
                        ' Redraw when the art has not been drawn for this track or index, or when
                        ' the square size changed since the last render.
                        Dim redraw As Boolean = Not Me.artworkDrawn OrElse Not (artSize = Me.artBufferSize.Width)
                        Me.artBufferSize = New Size(artSize, artSize)
                        Me.artBounds = New Rectangle(artLocation, Me.artBufferSize)
                        ' The renderer is only replaced when the needed square exceeds its
                        ' capacity; the old buffer is released first, and a new renderer always
                        ' needs a full redraw.
                        If Me.artRenderer Is Nothing OrElse Me.artBufferSize.Width > Me.artRenderer.GetCapacity() Then
                            If Me.artRenderer IsNot Nothing Then Me.artRenderer.ReleaseBuffer()
                            redraw = True
                            Me.artRenderer = New FileServices.AlbumArtRenderer(Me.artBufferSize)
                        End If
                        Dim drawBounds As Rectangle
                        If redraw Then
                            Dim artwork As FileServices.ImageCodec = Nothing
                            Me.artFromCache = False
                            Dim pending As Boolean = True
                            Dim keepCurrentArt As Boolean = False
                            ' Three sources: an explicit artwork index, the artwork service with
                            ' callbacks in NowPlaying mode, or a background task for the other
                            ' modes.
                            If Me.artworkIndex > 0 Then
                                artwork = Me.trackData.GetArtworkAt(Me.artworkIndex)
                            ElseIf Me.Options.Mode = ViewMode.NowPlaying Then
                                ' The first delegate is a placeholder request and OnArtworkLoaded
                                ' receives the art when it arrives; pending is passed along and
                                ' decides below whether a blank render or the placeholder is used
                                ' when no artwork is returned now.
                                artwork = ArtworkService2.ArtworkRetriever.TryGetArtwork(New MethodInvoker(
                                    Sub()
                                        If Not Me.placeholderDrawn Then
                                            ' The placeholder is drawn on the UI thread and
                                            ' blitted straight to the owner's surface at
                                            ' artBounds, without waiting for a repaint.
                                            Program.InvokeOnUi(New MethodInvoker(
                                                Sub()
                                                    Me.placeholderDrawn = True
                                                    Me.DrawPlaceholder()
                                                    Using placeholderGraphics As Graphics = Me._playerPanel.CreateGraphics()
                                                        Me.artRenderer.DrawTo(placeholderGraphics, Me.artBounds, New Point())
                                                    End Using
                                                End Sub))
                                        End If
                                    End Sub), New TrackStateHandler(AddressOf Me.OnArtworkLoaded), pending)
                            Else
                                ' Loads art off the UI thread. The result is applied only after
                                ' renderArt has finished for this pass and only if no newer pass
                                ' has started, so a slow load cannot overwrite art laid out for a
                                ' later track or size. Errors are dropped and the loaded codec is
                                ' always disposed.
                                Task.Factory.StartNew(
                                    Sub()
                                        Dim loaded As FileServices.ImageCodec = Nothing
                                        Try
                                            loaded = ArtworkService2.GetArtworkData(Me.trackData)
                                            Me.renderingComplete.WaitOne()
                                            Thread.MemoryBarrier()
                                            If Me.renderUniqueId = uniqueId Then
                                                Me.artworkDrawn = True
                                                Me.OnArtworkLoaded(Me.trackData, loaded, False)
                                            End If
                                        Catch
                                        Finally
                                            If loaded IsNot Nothing Then
                                                loaded.Dispose()
                                            End If
                                        End Try
                                    End Sub)
                                ' With art already in the buffer, the old image stays on screen
                                ' until the background load replaces it; otherwise artwork is
                                ' Nothing and the pending branch below clears the buffer.
                                keepCurrentArt = Not Me.artImageBounds.IsEmpty
                            End If
                            If Not keepCurrentArt Then
                                Me.artAvailable = artwork IsNot Nothing
                                If artwork IsNot Nothing Then
                                    ' Art sits at the top of its square normally and at the bottom
                                    ' when text is above it, so it stays next to the text.
                                    Dim artAlignment As ContentAlignment = If(Me.Options.ArtPosition <> TextImageRelation.TextAboveImage, ContentAlignment.TopCenter, ContentAlignment.BottomCenter)
                                    Try
                                        Dim background As Color
                                        ' Uses the skin's art panel colour as background only when
                                        ' the skin enables it and the view does not opt out;
                                        ' otherwise a default Color is passed.
                                        If BarImageRenderer.DisplayConfig.UseSkinArtBackground AndAlso Not Me.Options.NoArtBackground Then
                                            background = BarImageRenderer.SkinColors.ArtPanel.BackColor
                                        Else
                                            background = New Color()
                                        End If
                                        Me.artImageBounds = Me.artRenderer.RenderImage(artwork, Me.artBufferSize, Me.Theme.BackColor, background, artAlignment)
                                    Finally
                                        ' The codec is disposed here in Selection mode or when
                                        ' it came from a non-zero artwork index. Otherwise it is
                                        ' left alone after rendering.
                                        If Me.Options.Mode = ViewMode.Selection OrElse Me.artworkIndex > 0 Then
                                            artwork.Dispose()
                                        End If
                                    End Try
                                    ' Marked drawn so later paints reuse the buffer instead of
                                    ' reloading the same art.
                                    Me.artworkDrawn = True
                                ElseIf pending Then
                                    ' While art is still pending, a default-index render with no
                                    ' image clears the buffer, unless the placeholder is already
                                    ' showing.
                                    If Me.artworkIndex = 0 AndAlso Not Me.placeholderDrawn Then
                                        Me.artImageBounds = Me.artRenderer.RenderImage(CType(Nothing, FileServices.ImageCodec), Me.artBufferSize, Me.Theme.BackColor, New Color(), ContentAlignment.TopLeft)
                                    End If
                                Else
                                    ' Reached only when there is no artwork and pending is False:
                                    ' the placeholder is queued and the art counted as drawn.
                                    Me.DrawPlaceholder()
                                    Me.artworkDrawn = True
                                End If
                            End If
                        End If
                        ' With ClipToArt the blit is limited to the part of the clip rectangle
                        ' covered by the image itself, converted from buffer to owner coordinates
                        ' by adding artBounds' corner.
                        If Not Me.Options.ClipToArt Then
                            drawBounds = clipRect
                        Else
                            drawBounds = Rectangle.Intersect(clipRect, New Rectangle(Me.artBounds.X + Me.artImageBounds.X, Me.artBounds.Y + Me.artImageBounds.Y, Me.artImageBounds.Width, Me.artImageBounds.Height))
                        End If
                        Me.artRenderer.DrawTo(g, Me.artBounds, drawBounds)
                    Finally
                        Try
                            ' Set in a finally so a waiting background load is never left blocked
                            ' when rendering throws; the inner catch keeps a failure here from
                            ' masking the original exception.
                            Me.renderingComplete.Set()
                        Catch
                        End Try
                    End Try
                End Sub)

            ' Default art position is the bounds' left plus 4 scaled units, at the current top;
            ' TextAboveImage recomputes it after the text.
            artLocation = New Point(Me.GetBounds().X + DisplayScale.ScaleTable(4), position.Y)
            ' Art is only drawn in Paint, but the space it takes is applied in every pass so
            ' measured and painted layouts agree; TextAboveImage is handled after the text.
            Select Case Me.Options.ArtPosition
                Case TextImageRelation.ImageAboveText
                    If pass = LayoutPass.Paint Then
                        renderArt.Invoke()
                    End If
                    position.Y += artSize + DisplayScale.ScaleTable(5)
                Case TextImageRelation.ImageBeforeText
                    If pass = LayoutPass.Paint Then
                        renderArt.Invoke()
                    End If
                    position.X += artSize + DisplayScale.ScaleTable(8)
                    textWidth -= artSize + DisplayScale.ScaleTable(8)
                Case TextImageRelation.TextBeforeImage
                    If pass = LayoutPass.Paint Then
                        ' Places the art on the right: e.g. textWidth 290 and art 100 at unit
                        ' scale puts it at x 197, the text width then shrinks by 108 to leave a
                        ' gap.
                        artLocation.X = textWidth - artSize + DisplayScale.ScaleTable(7)
                        renderArt.Invoke()
                    End If
                    textWidth -= artSize + DisplayScale.ScaleTable(8)
            End Select

            Dim createdGraphics As Boolean = False
            ' Recomputes the text height and line pitch for currentFont; line padding is the font
            ' height plus extra pixels for ExtraSpacing or, with AdjustSmallFonts, for fonts under
            ' 10 points.
            Dim updateLineMetrics As New MethodInvoker(
                Sub()
                    textHeight = DisplayScale.GetFontHeight(currentFont)
                    linePadding = textHeight
                    If Me.Options.ExtraSpacing Then
                        linePadding += DisplayScale.ScaleTable(2)
                    ElseIf Me.Options.AdjustSmallFonts Then
                        ' Example: an 8 point font with FontScaling 0 gets 2 scaled units of extra
                        ' pitch, a 9.5 point font 1; non-zero font scaling adds one more in each
                        ' case.
                        If currentFont.SizeInPoints < 9.0F Then
                            linePadding += DisplayScale.ScaleTable(If(CInt(Settings.FontScaling) = 0, 2, 3))
                        ElseIf currentFont.SizeInPoints < 10.0F Then
                            linePadding += DisplayScale.ScaleTable(If(CInt(Settings.FontScaling) = 0, 1, 2))
                        End If
                    End If
                End Sub)
            ' Counts height of empty lines skipped in Measure and Paint passes; TextAboveImage
            ' adds it in Paint so the art lands where an Estimate pass, which never skips lines,
            ' would put it when the skipped lines have one row.
            Dim skippedHeight As Integer = 2

            ' Lines after the last two entries' worth are excluded; those two are not tag lines.
            For lineIndex As Integer = 0 To lines.Length - 3
                Dim fields As TagValue() = lineFields(lineIndex)
                Dim lineTag As TagCode = TagCode.None
                ' The first field with a non-zero tag decides how the line behaves: title styling,
                ' rating stars, artist, album or URL link.
                For fieldIndex As Integer = 0 To fields.Length - 1
                    If fields(fieldIndex).Tag <> 0 Then
                        lineTag = fields(fieldIndex).Tag
                        Exit For
                    End If
                Next
                Dim isTitle As Boolean = lineTag = TagCode.Title OrElse lineTag = TagCode.DisplayTitle OrElse lineTag = TagCode.ArtistAndTitle
                ' A temporary track with no Title tag shows no title line rather than whatever the
                ' template produced.
                If isTitle AndAlso Not Me.trackData.HasTagValue(TagCode.Title) AndAlso Me.isTemporaryTrack Then
                    lines(lineIndex) = ""
                End If
                ' A rating line must consist of exactly one field; it is drawn even when its text
                ' is empty.
                Dim isRating As Boolean = fields.Length = 1 AndAlso TagCache.GetDataType(lineTag) = MusicBee.DataType.Rating
                Dim lineFont As Font = Me.Options.Layout.LineFonts(lineIndex)
                ' A per-line font overrides the layout's text, title and link fonts alike.
                currentFont = If(lineFont, Me.Options.Layout.GetTextFont())
                updateLineMetrics.Invoke()
                Dim titleFont As Font = If(lineFont, Me.Options.Layout.GetTitleFont())
                Dim linkFont As Font = If(lineFont, Me.Options.Layout.GetLinkFont())
                ' SingleRowLines forces one row; otherwise the configured row count is the upper
                ' bound for the line.
                Dim rowCount As Integer = If(Me.Options.SingleRowLines, 1, Me.Options.Layout.LineRowCounts(lineIndex))
                If pass = LayoutPass.Estimate Then
                    ' Estimate adds each line's full height without measuring or drawing, e.g.
                    ' text height 15, pitch 17, 2 rows gives 30 + 2 + 2 = 34.
                    position.Y += rowCount * textHeight + linePadding - textHeight + DisplayScale.ScaleTable(2)
                ElseIf lines(lineIndex).Length = 0 AndAlso Not isRating Then
                    ' An empty non-rating line takes no space in Measure or Paint, but its height
                    ' is tracked for the TextAboveImage adjustment.
                    skippedHeight += linePadding + DisplayScale.ScaleTable(2)
                Else
                    Dim textRows As String()
                    If Not Me.Options.Layout.MultiLine(lineIndex) Then
                        textRows = New String() {lines(lineIndex)}
                    Else
                        ' Multi-value lines split into one row per value, kept to at most the
                        ' configured row count; each value then gets a single row.
                        textRows = TextUtilities.SplitList(lines(lineIndex))
                        If textRows.Length > 1 AndAlso rowCount < textRows.Length Then
                            Array.Resize(Of String)(textRows, rowCount)
                        End If
                        rowCount = 1
                    End If
                    Dim isArtistLink As Boolean
                    Select Case lineTag
                        Case TagCode.Artist
                            isArtistLink = Me.trackData.HasTagValue(TagCode.Artist)
                        Case TagCode.ArtistsWithArtistRole, TagCode.Artists
                            ' Artist list lines are only clickable when each value has its own row
                            ' or the value has no separator, so a click maps to one artist.
                            isArtistLink = (Me.Options.Layout.MultiLine(lineIndex) OrElse lines(lineIndex).IndexOf(";"c) = -1) AndAlso Me.trackData.HasTagValue(TagCode.Artist)
                        Case Else
                            isArtistLink = lineTag = TagCode.AlbumArtist
                    End Select
                    ' Album text is a link only when the track has an album.
                    Dim isAlbumLink As Boolean = lineTag = TagCode.Album AndAlso Me.trackData.HasAlbum()
                    Dim isUrl As Boolean = fields.Length = 1 AndAlso TagCache.GetDataType(lineTag) = MusicBee.DataType.Url
                    For rowIndex As Integer = 0 To textRows.Length - 1
                        If rowIndex > 0 Then
                            position.Y += DisplayScale.ScaleTable(1)
                        End If
                        ' For art on the right, once text has moved below the art square the full
                        ' width is used again.
                        If Me.Options.ArtPosition = TextImageRelation.TextBeforeImage AndAlso position.Y > startY + artSize Then
                            textWidth = availableSize.Width - DisplayScale.ScaleTable(8)
                        End If
                        Dim text As String = textRows(rowIndex)
                        Dim trimming As TextTrimming
                        ' Single-row text ends in an ellipsis; multi-row text is broken at word
                        ' boundaries.
                        If rowCount = 1 Then
                            trimming = TextTrimming.EndEllipsis
                        Else
                            trimming = TextTrimming.WordEllipsis
                        End If
                        ' Box height is the font height per row plus the extra line pitch once,
                        ' e.g. 2 rows of 15 with pitch 17 gives 32.
                        Dim textBounds As Rectangle = New Rectangle(position.X, position.Y, textWidth, textHeight * rowCount + linePadding - textHeight)
                        Dim drawFont As Font
                        ' With links disabled only titles get their own font; otherwise album and
                        ' URL text switch to the link font when hovered during Paint.
                        If Me.Options.LinksDisabled Then
                            drawFont = If(isTitle, titleFont, currentFont)
                        ElseIf isArtistLink Then
                            drawFont = currentFont
                        ElseIf isAlbumLink OrElse isUrl Then
                            If g Is Nothing Then
                                ' A graphics object is created for measuring when no caller
                                ' graphics exist, and disposed after the line loop.
                                g = Me._playerPanel.CreateGraphics()
                                createdGraphics = True
                            End If
                            Dim linkSize As Size = TextRenderer.MeasureText(g, text, Fonts.UnderlineFont, textBounds.Size, TextFormatFlags.NoPrefix Or TextFormatFlags.WordBreak Or TextFormatFlags.NoPadding)
                            ' The link rectangle is the measured underlined text, centred within
                            ' the text width for non-left alignment and no taller than the text
                            ' box.
                            Dim linkBounds As Rectangle = New Rectangle(If(Me.Alignment = HorizontalAlignment.Left, position.X, position.X + (textWidth - linkSize.Width) \ 2), position.Y, linkSize.Width, If(linkSize.Height > textBounds.Height, textBounds.Height, linkSize.Height))
                            ' Hover style only applies when painting with the mouse inside; the
                            ' region is recorded in every pass that reaches here.
                            If pass <> LayoutPass.Paint OrElse Not linkBounds.Contains(Me.mouseLocation) Then
                                drawFont = currentFont
                            Else
                                drawFont = linkFont
                                Me.hotLinkBounds = linkBounds
                            End If
                            Me.urlBounds.Add(New KeyValuePair(Of TagCode, Rectangle)(lineTag, linkBounds))
                        ElseIf isTitle Then
                            drawFont = titleFont
                        Else
                            drawFont = currentFont
                        End If
                        ' Opacity 0 in the layout means full opacity.
                        Dim opacity As Integer = Me.Options.Layout.LineOpacity(lineIndex)
                        If opacity = 0 Then
                            opacity = 100
                        End If
                        If rowCount > 1 Then
                            If g Is Nothing Then
                                g = Me._playerPanel.CreateGraphics()
                                createdGraphics = True
                            End If
                            measured = TextRenderer.MeasureText(g, text, drawFont, textBounds.Size, TextFormatFlags.NoPrefix Or TextFormatFlags.WordBreak Or TextFormatFlags.WordEllipsis Or TextFormatFlags.NoPadding)
                            ' Multi-row text is measured to find how many rows it really needs,
                            ' e.g. measured height 45 with text height 15 gives 3, capped at the
                            ' configured count; a single resulting row needs no trimming.
                            rowCount = measured.Height \ textHeight
                            If rowCount > Me.Options.Layout.LineRowCounts(lineIndex) Then
                                rowCount = Me.Options.Layout.LineRowCounts(lineIndex)
                            End If
                            textBounds.Height = textHeight * rowCount + linePadding - textHeight
                            If rowCount = 1 Then
                                trimming = TextTrimming.None
                            End If
                        ElseIf trimming = TextTrimming.EndEllipsis AndAlso pass = LayoutPass.Paint Then
                            measured = TextRenderHelper.MeasureFormattedText(g, text, drawFont, textBounds.Size, TextFlags.None)
                            If measured.Width > textBounds.Width Then
                                Me.tooltipRegions.Add(New TooltipRegion(textBounds, TextUtilities.StripControlDelimiters(text), True))
                            End If
                        End If
                        If isArtistLink Then
                            Dim linkX As Integer = position.X
                            Dim linkY As Integer = position.Y
                            ' Artist region width comes from measuring in the link font; the key
                            ' is normalised to Artist unless the line is AlbumArtist, which
                            ' GetActionAt relies on.
                            measured = TextRenderHelper.MeasureText(text, linkFont, textBounds.Size)
                            Dim artistBounds As Rectangle = New Rectangle(linkX, linkY, measured.Width, textBounds.Height)
                            Me.urlBounds.Add(New KeyValuePair(Of TagCode, Rectangle)(If(lineTag = TagCode.AlbumArtist, TagCode.AlbumArtist, TagCode.Artist), artistBounds))
                            If pass = LayoutPass.Paint AndAlso Not Me.Options.LinksDisabled AndAlso artistBounds.Contains(Me.mouseLocation) Then
                                drawFont = linkFont
                                Me.hotLinkBounds = artistBounds
                            End If
                        End If
                        If isRating Then
                            ' A rating line draws its template text as a label and places the
                            ' stars after it, overlapping by 4 scaled units; without a template
                            ' the stars start 2 units left of the text.
                            Dim starsLeft As Integer = textBounds.X - DisplayScale.ScaleTable(2)
                            If Not String.IsNullOrEmpty(templates(lineIndex)) Then
                                If pass = LayoutPass.Paint Then
                                    TextRenderHelper.DrawFormattedText(g, templates(lineIndex), drawFont, textBounds, Me.Theme.AccentColor, Me.Theme.BackColor, ContentAlignment.TopLeft, trimming, TextFlags.None, Me.Options.TextContrast, opacity)
                                End If
                                measured = TextRenderer.MeasureText(templates(lineIndex), drawFont)
                                starsLeft = starsLeft + (measured.Width - DisplayScale.ScaleTable(4))
                            End If
                            If pass = LayoutPass.Paint Then
                                ' Stars are vertically centred in the text box, one pixel higher,
                                ' and horizontally centred for centred alignment.
                                Dim starLocation As Point = New Point(starsLeft, textBounds.Y + (textBounds.Height - RatingControl.StarSize.Height) \ 2 - 1)
                                If Me.Alignment = HorizontalAlignment.Center Then
                                    starLocation.X = starLocation.X + (textBounds.Width - RatingControl.StarSize.Width) \ 2
                                End If
                                Me.rowRatingBounds = New Rectangle(starLocation, RatingControl.StarSize)
                                Me.rowRatingTag = fields(0).Tag
                                starColors.BackColor = Color.Transparent
                                ' Star colours follow the line's opacity: the accent is scaled by
                                ' it and the hover colour is a quarter blend scaled the same way.
                                starColors.AccentColor = Me.Theme.ScaleColor(opacity / 100.0R)
                                starColors.HoverColor = Me.Theme.BlendWithBack(0.25R * opacity / 100.0R)
                                ' Unparsable values show no rating. Auto-calculated album ratings
                                ' stay on the 0 to 100 scale, rounded to whole stars when half
                                ' ratings are off, e.g. 70 becomes 80. Other values from 0 to 5
                                ' are scaled by 20, so 4 becomes 80.
                                If Not Double.TryParse(Me.trackData.GetTagValue(fields(0).Tag), ratingValue) Then
                                    ratingValue = -1.0R
                                ElseIf TagSettings.TagWriteSettings.AutoCalcAlbumRatings AndAlso fields(0).Tag = TagCode.RatingAlbum Then
                                    If ratingValue > 0.0R AndAlso TagSettings.TagWriteSettings.DisableHalfRatings Then
                                        ratingValue = Math.Round(ratingValue / 20.0R, MidpointRounding.AwayFromZero) * 20.0R
                                    End If
                                ElseIf ratingValue > 0.0R AndAlso ratingValue <= 5.0R Then
                                    ratingValue *= 20.0R
                                End If
                                ' The 0 to 100 value is divided by 20 to get stars, e.g. 80 draws
                                ' four.
                                RatingControl.DrawStars(g, starLocation, starColors, ratingValue / 20.0R, Me.rowRatingHoverValue, True)
                            End If
                        ElseIf textBounds.IntersectsWith(clipRect) Then
                            ' Text is only drawn where it meets the clip rectangle; in non-paint
                            ' passes the clip rectangle is empty, so nothing is drawn.
                            TextRenderHelper.DrawFormattedText(g, text, drawFont, textBounds, Me.Theme.AccentColor, Me.Theme.BackColor, If(Me.Alignment = HorizontalAlignment.Left, ContentAlignment.TopLeft, ContentAlignment.TopCenter), trimming, TextFlags.None, Me.Options.TextContrast, opacity)
                        End If
                        ' Rows stack directly; the next row or line starts at this box's bottom.
                        position.Y = textBounds.Bottom
                    Next
                    position.Y += DisplayScale.ScaleTable(2)
                    ' The first line can have an extra gap below it when the layout asks for one.
                    If lineIndex = 0 AndAlso Me.Options.Layout.ShowFirstLineGap Then
                        position.Y += DisplayScale.ScaleTable(3)
                    End If
                End If
            Next

            ' Metrics go back to the default text font, because the link rows below size
            ' themselves from this line pitch.
            currentFont = Me.Options.Layout.GetTextFont()
            updateLineMetrics.Invoke()
            ' Only graphics created here for measuring are disposed; graphics passed in by the
            ' caller are left open.
            If createdGraphics Then
                g.Dispose()
                g = Nothing
            End If

            Me.loveBanBounds = Rectangle.Empty
            Me.ratingBounds = Rectangle.Empty
            ' Rating controls take space in every pass, but their rectangles are only set and
            ' drawn in Paint.
            If Me.Options.Layout.ShowRating OrElse Me.Options.Layout.ShowLoveBan Then
                position.Y += DisplayScale.ScaleTable(3)
                If pass = LayoutPass.Paint Then
                    ' Index 7 of the layout's opacity table applies to the rating controls; 0
                    ' means full opacity.
                    Dim ratingOpacity As Integer = Me.Options.Layout.LineOpacity(7)
                    If ratingOpacity = 0 Then
                        ratingOpacity = 100
                    End If
                    Dim controlsLeft As Integer = position.X - DisplayScale.ScaleTable(2)
                    If Me.Alignment = HorizontalAlignment.Center Then
                        Dim controlsWidth As Integer = 0
                        If Me.Options.Layout.ShowLoveBan Then
                            controlsWidth = DisplayScale.BaseUnit + DisplayScale.ScaleTable(4)
                        End If
                        If Me.Options.Layout.ShowRating Then
                            controlsWidth = controlsWidth + RatingControl.StarSize.Width
                        End If
                        ' Centred controls are placed by their total width, e.g. 200 wide with a
                        ' 16 icon, 4 gap and 80 of stars gives a left edge of 50.
                        controlsLeft = (availableSize.Width - controlsWidth) \ 2
                    End If
                    If Me.Options.Layout.ShowLoveBan Then
                        ' Computed once for all instances: the icon is raised so its last opaque
                        ' row lines up with the star bottom, with one more unit of offset when its
                        ' opaque height is more than 2 units shorter than the stars.
                        If loveBanTopMargin = Integer.MinValue Then
                            Dim opaqueRows As Integer() = ImageLoader.GetOpaqueRowRange(IconResources.LoveBanIcon)
                            loveBanTopMargin = opaqueRows(1) + 1 - RatingControl.StarSize.Height
                            If RatingControl.StarSize.Height - (opaqueRows(1) + 1 - opaqueRows(0)) > DisplayScale.ScaleTable(2) Then
                                loveBanTopMargin += DisplayScale.ScaleTable(1)
                            End If
                        End If
                        ' The love/ban icon is a BaseUnit square placed before the stars and
                        ' shifted up by the shared margin.
                        Me.loveBanBounds = New Rectangle(controlsLeft, position.Y - loveBanTopMargin, DisplayScale.BaseUnit, DisplayScale.BaseUnit)
                        If Me.loveBanBounds.IntersectsWith(clipRect) Then
                            Dim loveBanState As String = Me.trackData.GetTagValue(TagCode.RatingLoveBan)
                            Dim loveBanIcon As Bitmap
                            ' State "L" and "B" use fixed icons; Shift in NowPlaying shows an
                            ' alternate icon; otherwise the neutral icon is recoloured at half the
                            ' rating opacity.
                            If loveBanState = "L" Then
                                loveBanIcon = IconResources.LovedIcon
                            ElseIf loveBanState = "B" Then
                                loveBanIcon = IconResources.BannedIcon
                            ElseIf Me.Options.Mode = ViewMode.NowPlaying AndAlso Control.ModifierKeys = Keys.Shift Then
                                loveBanIcon = IconResources.LastFmNotBanIcon
                            Else
                                Dim iconColor As Color = Me.Theme.ScaleColor(ratingOpacity / 200.0R)
                                ' The cached icon's centre pixel is compared with the wanted
                                ' colour, and a mismatch rebuilds the cache.
                                If Me.imgLoveBanCache Is Nothing OrElse iconColor <> Me.imgLoveBanCache.GetPixel(DisplayScale.BaseUnit \ 2, DisplayScale.BaseUnit \ 2) Then
                                    If Me.imgLoveBanCache IsNot Nothing Then
                                        Me.imgLoveBanCache.Dispose()
                                    End If
                                    Me.imgLoveBanCache = ImageLoader.Recolor(IconResources.LoveBanIcon, iconColor)
                                End If
                                loveBanIcon = Me.imgLoveBanCache
                            End If
                            g.DrawImage(loveBanIcon, Me.loveBanBounds.Location)
                        End If
                        ' Stars start after the icon and a 4 unit gap.
                        controlsLeft += DisplayScale.BaseUnit + DisplayScale.ScaleTable(4)
                    End If
                    If Me.Options.Layout.ShowRating Then
                        Me.ratingBounds = New Rectangle(New Point(controlsLeft, position.Y), RatingControl.StarSize)
                        If Me.ratingBounds.IntersectsWith(clipRect) Then
                            ratingColors.BackColor = Color.Transparent
                            ratingColors.AccentColor = Me.Theme.ScaleColor(ratingOpacity / 100.0R)
                            ratingColors.HoverColor = Me.Theme.BlendWithBack(0.25R * ratingOpacity / 100.0R)
                            RatingControl.DrawStars(g, Me.ratingBounds.Location, ratingColors, Me.trackData.GetRating() / 20.0R, Me.ratingHoverValue, True)
                        End If
                    End If
                End If
                ' Row height is added whether or not anything was painted, keeping measure and
                ' paint in step.
                position.Y = position.Y + (RatingControl.StarSize.Height + DisplayScale.ScaleTable(4))
            End If

            Dim smallFont As Font = Me.Options.Layout.GetSmallFont()
            Dim smallHeight As Integer = DisplayScale.GetFontHeight(smallFont)
            ' Decides whether the format, path and link rows stay beside art on the left or right
            ' or wrap below it; without KeepTextBesideArt they wrap unless they fit beside the
            ' art.
            Dim wrapBelowArt As Boolean = Not Me.Options.KeepTextBesideArt
            Dim linksBelowArt As Boolean = wrapBelowArt
            Dim hasLinkRows As Boolean = False
            Dim linkRowHeight As Integer = linePadding + DisplayScale.ScaleTable(4)
            Dim linkRowsTop As Integer = -1
            Dim linkRowsHeight As Integer = 0
            If Not Me.Options.LinksDisabled Then
                ' Link rows only count when links are enabled; each flagged row adds one
                ' linkRowHeight.
                For flagIndex As Integer = 0 To 14
                    If Me.RowFlags(flagIndex) Then
                        hasLinkRows = True
                        linkRowsHeight += linkRowHeight
                    End If
                Next
            End If
            Dim infoHeight As Integer = 0
            If wrapBelowArt Then
                ' Only side-by-side layouts can keep rows beside the art; infoHeight estimates the
                ' format and path block, 3 units plus one small line and 1 unit per shown row,
                ' plus 5.
                If Me.Options.ArtPosition = TextImageRelation.ImageBeforeText OrElse Me.Options.ArtPosition = TextImageRelation.TextBeforeImage Then
                    infoHeight = DisplayScale.ScaleTable(3)
                    If Me.Options.Layout.ShowFileFormat OrElse Me.Options.Layout.ShowFilePath Then
                        If Me.Options.Layout.ShowFileFormat Then
                            infoHeight += smallHeight + DisplayScale.ScaleTable(1)
                        End If
                        If Me.Options.Layout.ShowFilePath Then
                            infoHeight += smallHeight + DisplayScale.ScaleTable(1)
                        End If
                        infoHeight += DisplayScale.ScaleTable(5)
                    End If
                    ' If text plus that block ends above the art's bottom, the block stays beside
                    ' the art.
                    If position.Y + infoHeight <= artLocation.Y + artSize Then
                        wrapBelowArt = False
                    End If
                    If Not Me.Options.LinksDisabled Then
                        ' Link rows stay beside the art only if they fit too, with their 17 plus 3
                        ' unit gap; otherwise, while text is still beside the art, they start 10
                        ' units below it.
                        If position.Y + infoHeight + DisplayScale.ScaleTable(17) + DisplayScale.ScaleTable(3) + linkRowsHeight <= artLocation.Y + artSize Then
                            linksBelowArt = False
                        ElseIf position.Y <= artLocation.Y + artSize Then
                            linkRowsTop = artLocation.Y + artSize + DisplayScale.ScaleTable(10)
                        End If
                    End If
                End If
            End If
            ' Wrapped content returns to the left edge and full width; in Paint, contentTop adds
            ' the scroll offset back so the test uses unscrolled coordinates.
            If wrapBelowArt Then
                position.X = Me.GetBounds().X + DisplayScale.ScaleTable(5)
                Dim contentTop As Integer = position.Y
                If pass = LayoutPass.Paint Then
                    contentTop += scrollOffset
                End If
                If Me.Options.ArtPosition = TextImageRelation.ImageBeforeText OrElse Me.Options.ArtPosition = TextImageRelation.TextBeforeImage Then
                    ' Content that would start within the art's height moves to just below the
                    ' art, keeping the scroll shift; the link row start is recomputed from there.
                    If contentTop < artSize + DisplayScale.ScaleTable(15) Then
                        position.Y = artLocation.Y + artSize + DisplayScale.ScaleTable(5) + (position.Y - contentTop)
                        If linkRowsTop <> -1 Then
                            linkRowsTop = position.Y + infoHeight + DisplayScale.ScaleTable(10)
                        End If
                    End If
                End If
                textWidth = availableSize.Width - DisplayScale.ScaleTable(10)
            End If

            ' Format, linked-file icon and path share one block with 3 units above and 5 below.
            If Me.Options.Layout.ShowFileFormat OrElse Me.Options.Layout.ShowFilePath OrElse Me.Options.Layout.ShowLinkedFiles Then
                position.Y += DisplayScale.ScaleTable(3)
                If Me.Options.Layout.ShowFileFormat OrElse Me.Options.Layout.ShowLinkedFiles Then
                    If pass = LayoutPass.Paint Then
                        Dim formatBounds As Rectangle = New Rectangle(position.X, position.Y, textWidth, smallHeight)
                        If Me.Options.Layout.ShowFileFormat Then
                            Dim formatText As String = lines(lines.Length - 2)
                            If Me.Options.Mode = ViewMode.NowPlaying Then
                                Dim dsdRate As Integer = PlaybackService.GetDsdRate()
                                If dsdRate > 0 Then
                                    ' During DSD playback in NowPlaying the first three characters
                                    ' of the format text are replaced, e.g. a rate of 64 gives
                                    ' "DSD64" followed by the rest.
                                    formatText = "DSD" & CStr(dsdRate) & formatText.Substring(3)
                                End If
                            End If
                            measured = TextRenderHelper.MeasureText(formatText, smallFont, formatBounds.Size)
                            ' The format text gets a tooltip with its full text when it is wider
                            ' than its row.
                            If measured.Width > formatBounds.Width Then
                                Me.tooltipRegions.Add(New TooltipRegion(formatBounds, formatText, True))
                            End If
                            If formatBounds.IntersectsWith(clipRect) Then
                                TextRenderHelper.DrawFormattedText(g, formatText, smallFont, formatBounds, Me.Theme.AccentColor, Me.Theme.BackColor, If(Me.Alignment = HorizontalAlignment.Left, ContentAlignment.MiddleLeft, ContentAlignment.MiddleCenter), TextTrimming.EndEllipsis, TextFlags.None, Me.Options.TextContrast, Me.Options.Layout.LineOpacity(9))
                            End If
                        End If
                        ' The linked-file icon is shown only for left alignment when the track has
                        ' linked files; it sits at the right end of the format row when format is
                        ' shown, otherwise at its start, aligned to the row's bottom.
                        If Me.Options.Layout.ShowLinkedFiles AndAlso Me.Alignment = HorizontalAlignment.Left AndAlso NonMediaLinkCache.HasLinkedFiles(Me.trackData) Then
                            Dim linkIconBounds As Rectangle = New Rectangle(If(Me.Options.Layout.ShowFileFormat, formatBounds.Right - IconResources.PdfIcon.Width, formatBounds.X), formatBounds.Bottom - IconResources.PdfIcon.Height + DisplayScale.ScaleTable(1), IconResources.PdfIcon.Width, IconResources.PdfIcon.Height)
                            Me.urlBounds.Add(New KeyValuePair(Of TagCode, Rectangle)(CType(18, TagCode), linkIconBounds))
                            If linkIconBounds.IntersectsWith(clipRect) Then
                                g.DrawImage(IconResources.PdfIcon, linkIconBounds.Location)
                            End If
                        End If
                    End If
                    position.Y = position.Y + (smallHeight + DisplayScale.ScaleTable(1))
                End If
                If Me.Options.Layout.ShowFilePath Then
                    ' The path is drawn and made clickable only in Paint and only for
                    ' non-temporary tracks, but its row height is added in every pass.
                    If pass = LayoutPass.Paint AndAlso Not Me.isTemporaryTrack Then
                        Dim pathBounds As Rectangle = New Rectangle(position.X, position.Y + 1, textWidth, smallHeight)
                        If pass = LayoutPass.Paint AndAlso pathBounds.Contains(Me.mouseLocation) Then
                            Me.hotLinkBounds = pathBounds
                            smallFont = Me.Options.Layout.GetSmallLinkFont()
                        End If
                        If pathBounds.IntersectsWith(clipRect) Then
                            TextRenderHelper.DrawFormattedText(g, Me.trackData.Path.ToString(), smallFont, pathBounds, Me.Theme.AccentColor, Me.Theme.BackColor, If(Me.Alignment = HorizontalAlignment.Left, ContentAlignment.MiddleLeft, ContentAlignment.MiddleCenter), TextTrimming.PathEllipsis, TextFlags.None, Me.Options.TextContrast, Me.Options.Layout.LineOpacity(8))
                        End If
                        Me.urlBounds.Add(New KeyValuePair(Of TagCode, Rectangle)(CType(2, TagCode), pathBounds))
                    End If
                    position.Y = position.Y + (smallHeight + DisplayScale.ScaleTable(1))
                End If
                position.Y += DisplayScale.ScaleTable(5)
            End If

            ' Link rows start at the left edge when below the art, otherwise one unit in from the
            ' current text column.
            If hasLinkRows Then
                If linksBelowArt Then
                    textWidth = availableSize.Width - DisplayScale.ScaleTable(10)
                    position.X = Me.GetBounds().X + DisplayScale.ScaleTable(6)
                Else
                    position.X += DisplayScale.ScaleTable(1)
                End If
                If linkRowsTop <> -1 Then
                    position.Y = linkRowsTop
                ElseIf position.Y - Me.GetBounds().Y > DisplayScale.ScaleTable(4) + DisplayScale.ScaleTable(3) Then
                    position.Y += DisplayScale.ScaleTable(17)
                End If
                ' Labels leave 24 units for the icon and gap; the offsets centre label and icon
                ' vertically in the row, both derived from BaseUnit and the line pitch.
                Dim labelSize As Size = New Size(textWidth - DisplayScale.ScaleTable(24), linkRowHeight)
                Dim labelOffset As Integer = (DisplayScale.BaseUnit - DisplayScale.ScaleTable(2) - linePadding) \ 2
                Dim iconOffset As Integer = (linkRowHeight - (DisplayScale.BaseUnit - DisplayScale.ScaleTable(2)) + labelOffset) \ 2
                For rowIndex As Integer = 0 To 14
                    If Me.RowFlags(rowIndex) Then
                        If pass = LayoutPass.Paint Then
                            Dim iconBounds As Rectangle = New Rectangle(position.X, position.Y + iconOffset, DisplayScale.BaseUnit, DisplayScale.BaseUnit)
                            If iconBounds.IntersectsWith(clipRect) Then
                                g.DrawImage(IconResources.ExternalWebsiteIcon, iconBounds.Location)
                            End If
                            measured = TextRenderHelper.MeasureText(Me.RowLabels(rowIndex), Me.Options.Layout.GetTextFont(), labelSize)
                            Dim labelWidth As Integer = measured.Width
                            If labelWidth > labelSize.Width Then
                                labelWidth = labelSize.Width
                            End If
                            Dim labelBounds As Rectangle = New Rectangle(position.X + DisplayScale.ScaleTable(20), position.Y + labelOffset, labelWidth, linkRowHeight)
                            Dim labelFont As Font = Me.Options.Layout.GetTextFont()
                            Dim labelColor As Color = Me.Theme.AccentColor
                            ' A row with no lookup URL for this track is dimmed and never
                            ' hover-styled.
                            If AppSettings2.NetworkSettings.BuildLookupUrl(Me.trackData, rowIndex).Length = 0 Then
                                labelColor = Me.Theme.BlendWithBack(0.4R)
                            ElseIf labelBounds.Contains(Me.mouseLocation) Then
                                Me.hotLinkBounds = labelBounds
                                labelFont = Me.Options.Layout.GetLinkFont()
                            End If
                            If labelBounds.IntersectsWith(clipRect) Then
                                TextRenderHelper.DrawFormattedText(g, Me.RowLabels(rowIndex), labelFont, labelBounds, labelColor, Me.Theme.BackColor, ContentAlignment.MiddleLeft, TextTrimming.EndEllipsis, TextFlags.None, Me.Options.TextContrast, 100)
                            End If
                            ' The key is 230 plus the row index; GetActionAt subtracts 230 to get
                            ' the row back.
                            Me.urlBounds.Add(New KeyValuePair(Of TagCode, Rectangle)(CType(230 + rowIndex, TagCode), labelBounds))
                        End If
                        position.Y += linkRowHeight
                    End If
                Next
            End If

            ' Art below the text is placed after the link rows, shifted by skippedHeight in Paint,
            ' with its size counted in every pass.
            If Me.Options.ArtPosition = TextImageRelation.TextAboveImage Then
                position.Y += DisplayScale.ScaleTable(10)
                If pass = LayoutPass.Paint Then
                    position.Y += skippedHeight
                    artLocation = New Point(Me.GetBounds().X + DisplayScale.ScaleTable(4), position.Y)
                    renderArt.Invoke()
                End If
                position.Y += artSize
            End If
            ' With art on the left the height is at least the art's bottom.
            If Me.Options.ArtPosition = TextImageRelation.ImageBeforeText AndAlso position.Y < artLocation.Y + artSize Then
                position.Y = artLocation.Y + artSize
            End If
            Dim contentHeight As Integer = position.Y - Me.GetBounds().Y
            ' Retry once at a narrower width when a non-paint layout overflows the height, making
            ' room for a scrollbar; Paint and a retry accept the height as is.
            If isRetry OrElse contentHeight <= availableSize.Height OrElse pass = LayoutPass.Paint Then
                result = New Size(availableSize.Width, contentHeight)
            Else
                result = Me.LayoutAndPaint(pass, New Size(availableSize.Width - Settings.SkinSettings.ScaledVerticalScrollBarWidth(), contentHeight), g, scrollOffset, clipRect, True)
            End If
        Catch
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Same placeholder draw as the NowPlaying callback in renderArt: once per track, on the UI
    ''' thread, drawn into the buffer and blitted straight to the owner at artBounds.
    ''' </summary>
    Private Sub RequestPlaceholder()
        If Not Me.placeholderDrawn Then
            Program.InvokeOnUi(New MethodInvoker(
                Sub()
                    Me.placeholderDrawn = True
                    Me.DrawPlaceholder()
                    Using artGraphics As Graphics = Me._playerPanel.CreateGraphics()
                        Me.artRenderer.DrawTo(artGraphics, Me.artBounds, New Point())
                    End Using
                End Sub))
        End If
    End Sub

    ''' <summary>
    ''' Callback for late art from the background task or the artwork service. Cached art draws but
    ''' does not count as available; no art falls back to the placeholder. The art area is always
    ''' invalidated so the next paint shows the buffer.
    ''' </summary>
    Private Sub OnArtworkLoaded(ByVal track As MediaFile, ByVal artwork As FileServices.ImageCodec, ByVal fromCache As Boolean)
        Me.artAvailable = artwork IsNot Nothing AndAlso Not fromCache
        Me.artFromCache = fromCache
        If artwork Is Nothing Then
            Me.DrawPlaceholder()
        Else
            Dim background As Color
            If BarImageRenderer.DisplayConfig.UseSkinArtBackground AndAlso Not Me.Options.NoArtBackground Then
                background = BarImageRenderer.SkinColors.ArtPanel.BackColor
            Else
                background = New Color()
            End If
            Me.artImageBounds = Me.artRenderer.RenderImage(artwork, Me.artBufferSize, Me.Theme.BackColor, background, If(Me.Options.ArtPosition <> TextImageRelation.TextAboveImage, ContentAlignment.TopCenter, ContentAlignment.BottomCenter))
        End If
        Me._playerPanel.Invalidate(Me.artBounds)
    End Sub

    ''' <summary>
    ''' Marks the whole buffer as image area and queues a video or audio icon into the renderer; the
    ''' icon only appears after a later blit.
    ''' </summary>
    Private Sub DrawPlaceholder()
        Me.artImageBounds = New Rectangle(0, 0, Me.artBufferSize.Width, Me.artBufferSize.Height)
        ArtworkIcons.QueuePaint(Me.artRenderer, Me.artBufferSize, TagReader.IsVideoFile(Me.trackData.Path), DisplayScale.ScaleTable(1))
    End Sub

    ''' <summary>
    ''' The first tooltip region containing the point wins; over the art it returns an empty string,
    ''' elsewhere Nothing, so callers can tell the two apart.
    ''' </summary>
    Public Function GetTooltipAt(ByVal e As MouseEventArgs) As String
        For index As Integer = 0 To Me.tooltipRegions.Count - 1
            If Me.tooltipRegions(index).Bounds.Contains(e.Location) Then
                Return Me.tooltipRegions(index).Text
            End If
        Next
        If Me.artBounds.Contains(e.Location) Then
            Return ""
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Link regions take priority: entering one invalidates the old and new hot rectangles and
    ''' shows the hand cursor. Otherwise the rating rectangles, inflated by 3 by 2 units, update
    ''' their hover value and repaint only when it changes. Outside all of these the cursor and
    ''' hover values are reset.
    ''' </summary>
    Public Sub UpdateHover(ByVal e As MouseEventArgs)
        Me.artBounds.Contains(e.Location)
        For index As Integer = 0 To Me.urlBounds.Count - 1
            If Me.urlBounds(index).Value.Contains(e.Location) Then
                If Me.urlBounds(index).Value <> Me.hotLinkBounds Then
                    If Not Me.hotLinkBounds.IsEmpty Then
                        Me._playerPanel.Invalidate(Me.hotLinkBounds)
                    End If
                    Me._playerPanel.Invalidate(Me.urlBounds(index).Value)
                End If
                If Me._playerPanel.Cursor = Cursors.Default Then
                    Me._playerPanel.Cursor = Cursors.Hand
                End If
                Return
            End If
        Next
        If Rectangle.Inflate(Me.ratingBounds, DisplayScale.ScaleTable(3), DisplayScale.ScaleTable(2)).Contains(e.Location) Then
            Dim previous As Double = Me.ratingHoverValue
            Me.ratingHoverValue = RatingControl.GetRatingAt(Me.ratingBounds.Location, e.Location, Me.trackData.GetRating() >= 0)
            If Me.ratingHoverValue <> previous Then
                Me._playerPanel.Invalidate(Me.ratingBounds)
            End If
        ElseIf Rectangle.Inflate(Me.rowRatingBounds, DisplayScale.ScaleTable(3), DisplayScale.ScaleTable(2)).Contains(e.Location) Then
            Dim previous As Double = Me.rowRatingHoverValue
            Dim currentValue As Double
            ' The hover mode follows whether the row's tag holds a parsable non-negative value;
            ' unparsable values count as -1.
            If Not Double.TryParse(Me.trackData.GetTagValue(Me.rowRatingTag), currentValue) Then
                currentValue = -1.0R
            End If
            Me.rowRatingHoverValue = RatingControl.GetRatingAt(Me.rowRatingBounds.Location, e.Location, currentValue >= 0.0R)
            If Me.rowRatingHoverValue <> previous Then
                Me._playerPanel.Invalidate(Me.rowRatingBounds)
            End If
        Else
            If Me._playerPanel.Cursor = Cursors.Hand Then
                Me._playerPanel.Invalidate(Me.hotLinkBounds)
                Me._playerPanel.Cursor = Cursors.Default
            End If
            If Me.ratingHoverValue <> -1.0R Then
                Me.ratingHoverValue = -1.0R
                Me._playerPanel.Invalidate(Me.ratingBounds)
            End If
            If Me.rowRatingHoverValue <> -1.0R Then
                Me.rowRatingHoverValue = -1.0R
                Me._playerPanel.Invalidate(Me.rowRatingBounds)
            End If
        End If
    End Sub

    Public Sub ClearHover()
        If Not Me.hotLinkBounds.IsEmpty Then
            Me._playerPanel.Invalidate(Me.hotLinkBounds)
            Me.hotLinkBounds = Rectangle.Empty
        End If
        If Me.ratingHoverValue <> -1.0R Then
            Me.ratingHoverValue = -1.0R
            Me._playerPanel.Invalidate(Me.ratingBounds)
        End If
        If Me.rowRatingHoverValue <> -1.0R Then
            Me.rowRatingHoverValue = -1.0R
            Me._playerPanel.Invalidate(Me.rowRatingBounds)
        End If
        If Me._playerPanel.Cursor = Cursors.Hand Then
            Me._playerPanel.Cursor = Cursors.Default
        End If
    End Sub

    ''' <summary>
    ''' Maps a click to an action by testing recorded regions in layout order, then the love/ban
    ''' icon, then the inflated rating rectangles; returns Nothing when nothing applies or the
    ''' action was handled here.
    ''' </summary>
    Public Function GetActionAt(ByVal e As MouseEventArgs) As TagValue2
        Dim artists As String() = Me.trackData.GetTagValues(CType(32, TagCode), True)
        Dim albumArtists As String() = TextUtilities.SplitList(Me.trackData.GetTagValue(TagCode.AlbumArtist))
        Dim artistIndex As Integer = 0
        ' Regions are tested in the order they were laid out.
        For index As Integer = 0 To Me.urlBounds.Count - 1
            Dim region As KeyValuePair(Of TagCode, Rectangle) = Me.urlBounds(index)
            Dim regionTag As TagCode = region.Key
            If region.Value.Contains(e.Location) Then
                Select Case regionTag
                    Case TagCode.Artist
                        ' For artist links the count of earlier artist regions picks the matching
                        ' split value, e.g. a click on the third row gives index 2; past the end
                        ' the whole tag value is used.
                        Return New TagValue2(CType(32, TagCode), If(artistIndex >= artists.Length, Me.trackData.GetTagValue(TagCode.Artist), artists(artistIndex)))
                    Case TagCode.AlbumArtist
                        Return New TagValue2(CType(31, TagCode), If(artistIndex >= albumArtists.Length, Me.trackData.GetTagValue(TagCode.AlbumArtist), albumArtists(artistIndex)))
                    Case TagCode.Album
                        Return New TagValue2(CType(30, TagCode), Me.trackData.GetTagValue(TagCode.Album))
                    Case TagCode.FileCueSheet
                        ' One linked file is opened directly; several show a menu whose items
                        ' carry their file. Nothing is returned either way, so the caller takes no
                        ' tag action.
                        Dim linkedFiles As FilePath2() = NonMediaLinkCache.GetLinkedFiles(Me.trackData)
                        If linkedFiles IsNot Nothing Then
                            If linkedFiles.Length = 1 Then
                                Try
                                    Process.Start(CStr(linkedFiles(0)))
                                Catch
                                End Try
                            Else
                                ' The menu is created once and refilled on later clicks, then
                                ' disposed in ReleaseResources.
                                If Me.contextMenuFileCueSheet Is Nothing Then
                                    Me.contextMenuFileCueSheet = New ContextMenuStrip()
                                Else
                                    Me.contextMenuFileCueSheet.Items.Clear()
                                End If
                                For Each linkedFile As FilePath2 In linkedFiles
                                    Me.contextMenuFileCueSheet.Items.Add(New ScreenAwareMenuItem(linkedFile.GetFileName(), New EventHandler(AddressOf Me.LinkedFileMenuItem_Click), linkedFile))
                                Next
                                Me.contextMenuFileCueSheet.Show(Control.MousePosition)
                            End If
                        End If
                        Return Nothing
                    Case TagCode.FileUrl
                        Return New TagValue2(CType(2, TagCode), CStr(Me.trackData.Path))
                    Case Is >= CType(230, TagCode)
                        ' Keys from 230 upwards are link rows; subtracting 230 restores the row
                        ' index for the lookup URL.
                        Dim rowIndex As Integer = CInt(regionTag) - 230
                        Return New TagValue2(CType(67, TagCode), AppSettings2.NetworkSettings.BuildLookupUrl(Me.trackData, rowIndex))
                    Case Else
                        Return New TagValue2(regionTag, Me.trackData.GetTagValue(regionTag))
                End Select
            Else
                ' Only artist and album-artist regions the click missed advance the shared counter
                ' used above.
                If regionTag = TagCode.Artist OrElse regionTag = TagCode.AlbumArtist Then
                    artistIndex += 1
                End If
            End If
        Next
        If Me.loveBanBounds.Contains(e.Location) Then
            Return New TagValue2(CType(76, TagCode), Me.trackData.GetTagValue(TagCode.RatingLoveBan))
        End If
        If Rectangle.Inflate(Me.ratingBounds, DisplayScale.ScaleTable(3), DisplayScale.ScaleTable(2)).Contains(e.Location) Then
            Return New TagValue2(CType(75, TagCode), RatingControl.GetRatingAt(Me.ratingBounds.Location, e.Location, Me.trackData.GetRating() >= 0).ToString())
        End If
        If Rectangle.Inflate(Me.rowRatingBounds, DisplayScale.ScaleTable(3), DisplayScale.ScaleTable(2)).Contains(e.Location) Then
            ' Auto-calculated album ratings cannot be set by clicking; other row ratings convert
            ' the star value to 0 to 100, e.g. 3.5 stars gives "70".
            If Me.rowRatingTag <> TagCode.RatingAlbum OrElse Not TagSettings.TagWriteSettings.AutoCalcAlbumRatings Then
                Return New TagValue2(Me.rowRatingTag, CInt(RatingControl.GetRatingAt(Me.rowRatingBounds.Location, e.Location, True) * 20.0R).ToString())
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Opens the file stored on the clicked menu item; failures to start it are ignored.
    ''' </summary>
    Private Sub LinkedFileMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Process.Start(CStr(CType(CType(sender, ScreenAwareMenuItem).Tag, FilePath2)))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' A rectangle and the text GetTooltipAt returns when the mouse is inside it; the first
    ''' matching region in the list wins.
    ''' </summary>
    Private Structure TooltipRegion
        Public ReadOnly Bounds As Rectangle
        Public ReadOnly Text As String
        Public ReadOnly IsClipped As Boolean

        Public Sub New(ByVal regionBounds As Rectangle, ByVal regionText As String, ByVal clipped As Boolean)
            Me.Bounds = regionBounds
            Me.Text = regionText
            Me.IsClipped = clipped
        End Sub
    End Structure
End Class
