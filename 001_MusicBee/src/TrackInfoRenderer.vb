' Lays out and paints a track's details inside a rectangle of a parent control: artwork, the
' configured tag lines, a love/ban and star-rating row, file properties, the file URL and up to 13
' web links. It also answers mouse hover, move and click against what was last painted. One
' method, MeasureAndDrawTrackInformation, runs both the measuring pass and the drawing pass, so
' layout rules live in one place and the measured height matches the drawn one. The expected order
' is: set Bounds and Settings, call Load (or MeasureTrackInformation with a file), then
' MeasureTrackInformation, whose size is kept in drawingArea and reused by OnPaint. Each draw pass
' rebuilds the hit rectangles and the truncated-text list, so the mouse methods reflect the latest
' paint only. Artwork is cached in cachedPicture and may be replaced later by asynchronous artwork
' callbacks, which repaint only the artwork rectangle.
Imports System.ComponentModel
Imports System.Threading

Friend Class TrackInfoRenderer
    ''' <summary>
    ''' Records a single-row line whose text was cut off when drawn. OnMouseHover returns Text when
    ''' the pointer is inside Bounds, giving the full value as a tooltip. Every entry added in this
    ''' class sets IsTrimmed to True.
    ''' </summary>
    Private Structure TextInfo
        Public ReadOnly Bounds As Rectangle
        Public ReadOnly Text As String
        Public ReadOnly IsTrimmed As Boolean

        Public Sub New(bounds As Rectangle, text As String, isTrimmed As Boolean)
            Me.Bounds = bounds
            Me.Text = text
            Me.IsTrimmed = isTrimmed
        End Sub
    End Structure

    ''' <summary>
    ''' Read without a null check by OnPaint and the layout method, so it must be assigned before
    ''' the first measure or paint.
    ''' </summary>
    Public Settings As TrackInfoPanelSettings = Nothing

    ''' <summary>
    ''' Left gives left-aligned text, and any other value centres text lines. The rating stars and
    ''' the rating row are centred only for Center.
    ''' </summary>
    Public TextAlignment As HorizontalAlignment = HorizontalAlignment.Left

    ''' <summary>
    ''' Added to the start position only in the Draw pass, so the height returned by
    ''' MeasureTrackInformation does not include it.
    ''' </summary>
    Public TopMargin As Integer = 0

    ''' <summary>
    ''' Theme colours. Besides ForeColor and BackColor, it is indexed with a fraction, as in
    ''' Colors(0.4), for blended shades. ContrastColor(fraction) gives stronger shades, and both are
    ''' scaled by each line's contrast setting.
    ''' </summary>
    Public Colors As ColorElement

    Private ReadOnly parent As Control
    Private file As Media.MediaFile
    ''' <summary>
    ''' 0 selects the file's primary picture. A higher value indexes GetPictures(), and an index
    ''' past the end yields no image. It is ignored for now-playing artwork.
    ''' </summary>
    Private pictureIndex As Integer = 0
    ''' <summary>
    ''' These three arrays run in parallel over indices 0 to 12, which is 13 entries because VB
    ''' array bounds are inclusive. Indices 0 to 2 ignore WebLinkUrls and build fixed host queries
    ''' in GetWebLink.
    ''' </summary>
    Public WebLinkEnabled(12) As Boolean
    Public WebLinkUrls(12) As Url
    Public WebLinkNames(12) As String
    Private boundsValue As Rectangle
    ''' <summary>
    ''' When True, title-type lines are blanked if the Title tag is empty. The file URL is not drawn
    ''' either, though its row height is still kept.
    ''' </summary>
    Private multiFile As Boolean
    ''' <summary>
    ''' Size from the last measure. OnPaint passes it as panelSize, and the Bounds setter keeps its
    ''' width in step.
    ''' </summary>
    Private drawingArea As Size
    Private artworkHasImage As Boolean = False
    Private artworkSourcedFromWebValue As Boolean = False
    ''' <summary>
    ''' Reset by Load and set inside the invoked web-search callback. While it is set, drawPicture
    ''' leaves the unknown-album placeholder in place instead of clearing the artwork area.
    ''' </summary>
    Private webSearchStarted As Boolean

    ''' <summary>
    ''' Pointer position in parent client coordinates, captured at paint start and used to choose
    ''' underlined fonts for hovered links.
    ''' </summary>
    Private mousePos As Point
    ''' <summary>
    ''' Off-screen artwork, reused across paints while cachedPictureValid holds and the size is
    ''' unchanged. It is replaced only when a larger size is needed and is never shrunk.
    ''' </summary>
    Private cachedPicture As Win32.GdiBitmap
    Private cachedPictureValid As Boolean = False
    Private cachedPictureSize As Size
    Private webLinkBounds(12) As Rectangle
    Private truncatedTextList As New List(Of TextInfo)
    ''' <summary>
    ''' One rectangle per drawn artist value, in drawing order. OnMouseClick maps index i to the
    ''' i-th role-stripped artist value.
    ''' </summary>
    Private artistTextBounds As New List(Of Rectangle)
    ''' <summary>
    ''' The one region currently drawn underlined. It is set during paint, and the mouse handlers
    ''' invalidate it when the pointer leaves so the next paint redraws it plain.
    ''' </summary>
    Private albumTextBounds, artworkBounds, lastFmLoveBounds, trackRatingBounds, fileUrlBounds, lastUnderlineArea As Rectangle
    Private Shared lastFmNoLoveGap As Integer = Int32.MinValue
    ''' <summary>
    ''' Recoloured copy of the not-loved icon, rebuilt only when the wanted colour differs from its
    ''' centre pixel.
    ''' </summary>
    Private lastFmNotLove As Bitmap
    Private ReadOnly waitArtwork As New ManualResetEvent(False)

    ''' <summary>
    ''' Sentinel meaning no track; it is always compared by reference.
    ''' </summary>
    Private Shared ReadOnly emptyFile As New Media.MediaFile

	Public Sub New(parent As Control)
        Me.parent = parent
	End Sub

	''' <summary>
	''' The class does not implement IDisposable, so the owner must call this to release the cached
	''' artwork bitmap and the recoloured icon.
	''' </summary>
	Public Sub Dispose()
        cachedPicture.Dispose()
        If lastFmNotLove IsNot Nothing Then lastFmNotLove.Dispose()
	End Sub

    ''' <summary>
    ''' The setter copies the new width into drawingArea, so a paint before the next measure still
    ''' wraps at the new width. The measured height is left as it was.
    ''' </summary>
    Public Property Bounds As Rectangle
        Get
            Return boundsValue
        End Get
        Set(value As Rectangle)
            boundsValue = value
            drawingArea.Width = value.Width
        End Set
    End Property


    ''' <summary>
    ''' Moves the origin only. drawingArea and the hit rectangles keep their old values until the
    ''' next paint recomputes them.
    ''' </summary>
    Public Sub SetX(x As Integer)
        boundsValue.X = x
    End Sub

    Public Sub SetY(y As Integer)
        boundsValue.Y = y
    End Sub

    ''' <summary>
    ''' Artwork rectangle from the latest draw pass. OnPaint empties it first, so it stays empty
    ''' when no track is shown or the layout draws no artwork.
    ''' </summary>
    Public ReadOnly Property PictureBounds As Rectangle
        Get
            Return artworkBounds
        End Get
    End Property

    Public ReadOnly Property PictureSourcedFromWeb As Boolean
        Get
            Return artworkSourcedFromWebValue
        End Get
    End Property

    ''' <summary>
    ''' True when drawPicture obtained an image. Artwork that SearchCompleted reports as downloaded
    ''' leaves this False and sets PictureSourcedFromWeb instead.
    ''' </summary>
    Public ReadOnly Property HasImage As Boolean
        Get
            Return artworkHasImage
        End Get
    End Property

    ''' <summary>
    ''' Makes the next drawPicture call reload the artwork; it does not repaint by itself.
    ''' </summary>
    Public Sub ResetPicture()
        cachedPictureValid = False
    End Sub

    Public Sub InvalidateArtwork()
        parent.Invalidate(artworkBounds)
    End Sub

    ''' <summary>
    ''' Leaves cachedPictureValid untouched, so a new track's artwork appears only after
    ''' ResetPicture or an artwork size change. The caller also has to remeasure.
    ''' </summary>
    Public Sub Load(file As Media.MediaFile, Optional pictureIndex As Integer = 0, Optional multiFile As Boolean = False)
        webSearchStarted = False
        Me.file = file
        Me.pictureIndex = pictureIndex
        Me.multiFile = multiFile
    End Sub

    ''' <summary>
    ''' A file passed here replaces the current one and resets pictureIndex to 0 but keeps
    ''' multiFile. With no file at all, the empty sentinel is used, which later makes OnPaint show
    ''' the no-track message.
    ''' </summary>
    Public Function MeasureTrackInformation(action As TrackInfoRendererAction, Optional file As Media.MediaFile = Nothing) As Size
        If file IsNot Nothing Then
            Me.file = file
            pictureIndex = 0
        ElseIf Me.file Is Nothing Then
            Me.file = emptyFile
        End If
        ' Measuring the empty sentinel skips layout and reports height 0, so a panel with no track
        ' collapses to nothing.
        If Me.file Is emptyFile AndAlso action = TrackInfoRendererAction.CalculateRequiredHeight Then
            Me.drawingArea = New Size(Bounds.Width, 0)
        Else
            ' Passing Nothing for the Graphics makes the layout create and dispose its own only
            ' when a multi-row line must be measured.
            Me.drawingArea = MeasureAndDrawTrackInformation(action, Bounds.Size, Nothing, 0, Nothing)
        End If
        Return Me.drawingArea
    End Function

	''' <summary>
	''' Before anything is drawn, this clears the truncation list, the underline area and the
	''' artist, album and artwork regions, so an area that is no longer painted cannot be hit. The
	''' rating, love and URL regions are reset inside the layout method.
	''' </summary>
	Public Sub OnPaint(e As PaintEventArgs, Optional verticalScrollPosition As Integer = 0)
        ' Refreshed only when linking is on. Control.MousePosition is in screen coordinates, hence
        ' the conversion.
        If Not Me.Settings.DisableLinking Then mousePos = parent.PointToClient(Control.MousePosition)
        truncatedTextList.Clear()
        lastUnderlineArea = Rectangle.Empty
        artistTextBounds.Clear()
        artworkBounds = Rectangle.Empty
        albumTextBounds = Rectangle.Empty

        If Me.file Is Nothing OrElse Me.file Is TrackInfoRenderer.emptyFile Then
            Dim noTrackText As String
            ' The wording follows the display source: anything other than SelectedTracks counts as
            ' playback.
            If Me.Settings.DetailsSource <> TrackDisplaySource.SelectedTracks Then
                noTrackText = Localisation.GetTranslation("Main.msg.Notrpl", "No track playing")
            Else
                noTrackText = Localisation.GetTranslation("Main.msg.Notrse", "No track selected")
            End If
            TextRendering.DrawTextWithShadow(e.Graphics, noTrackText, Fonts.Default, New Rectangle(Bounds.X + Display.DpiScaledPx(5), Bounds.Y + Display.DpiScaledPx(12), Bounds.Width, Display.DefaultFontHeight), Colors.ForeColor, Colors.BackColor, ContentAlignment.MiddleLeft, TextTrimStyle.Clip, TextPaddingStyle.Standard, Settings.TextShadowWeight, Settings.OverlayOpacity, 100)
        Else
            ' Uses the measured drawingArea rather than Bounds.Size, so the draw pass lays out
            ' with the width and height that MeasureTrackInformation computed.
            MeasureAndDrawTrackInformation(TrackInfoRendererAction.Draw, drawingArea, e.Graphics, verticalScrollPosition, e.ClipRectangle)
        End If
    End Sub

	''' <summary>
	''' Runs the full layout for both actions. With CalculateRequiredHeight, tag lines only advance
	''' the position by their configured span, while Draw also paints every element and records the
	''' hit rectangles. The result is the width plus the height from Bounds.Y to the final position.
	''' Any exception is caught and discarded, and the function then returns the default Size of 0
	''' by 0.
	''' </summary>
	Private Function MeasureAndDrawTrackInformation(ByVal action As TrackInfoRendererAction,
                                                    ByVal panelSize As Size,
                                                    Optional ByVal g As Graphics = Nothing,
                                                    Optional ByVal verticalScrollPosition As Integer = 0, _
                                                    Optional ByVal clipRect As Rectangle = Nothing,
                                                    Optional ByVal sizeIsAdjustedForScrollBar As Boolean = False) As Size

        Dim lineRatingColors As ColorElement = Nothing
        Dim ratingColour As ColorElement

        Try
            ' Content starts 5 px in and 4 px down from Bounds, scaled for DPI.
            Dim point As New Point(Bounds.X + Display.DpiScaledPx(5), Bounds.Y + Display.DpiScaledPx(4))
            ' Only drawing applies TopMargin and the scroll offset; measuring works in unscrolled
            ' coordinates.
            If action = TrackInfoRendererAction.Draw Then
                point.Y += TopMargin
                point.Y -= verticalScrollPosition
            End If

            ' Kept to tell when text in the TextBeforeImage layout has moved below the artwork.
            Dim initialVertPos As Integer = point.Y
            Dim prompts As String() = Me.Settings.Details.Prompt
            Dim namings As Media.NamingRule()() = Me.Settings.Details.Line
            ' One string per configured line, plus two trailing entries. The tag loop stops before
            ' those two, and the second-to-last is later drawn as the file-properties row.
            Dim text As String() = Me.file.GetSummaryInformation(prompts, namings, False, Me.Settings.Details.SplitMultiValueTags)
            ' Usable text width leaves 5 px on each side.
            Dim width As Integer = panelSize.Width - Display.DpiScaledPx(10)
            ' An ArtworkSize of 0 means the artwork fills the panel width minus 8 px. For example,
            ' a 300 px panel gives 292 px at a scale where DpiScaledPx(n) is n.
            Dim artworkSize As Integer = If(Me.Settings.ArtworkSize <> 0, Me.Settings.ArtworkSize, panelSize.Width - Display.DpiScaledPx(8))
            Dim artworkLocation As New Point(Bounds.X + Display.DpiScaledPx(4), point.Y)

            ' Draws the artwork square at artworkLocation, reloading it into cachedPicture only
            ' when the cache is invalid or the size changed. The source depends on the display
            ' source: the now-playing manager (which may call back later), the primary picture, or
            ' the picture at pictureIndex.
            Dim drawPicture As New MethodInvoker(Sub()
                                                     Dim changed As Boolean = Not cachedPictureValid OrElse artworkSize <> cachedPictureSize.Width
                                                     cachedPictureSize = New Size(artworkSize, artworkSize)
                                                     artworkBounds = New Rectangle(artworkLocation, cachedPictureSize)
                                                     ' A smaller size keeps the existing larger bitmap;
                                                     ' only growth allocates a new one.
                                                     If (cachedPictureSize.Width > cachedPicture.Width) Then
                                                         cachedPicture.Dispose()
                                                         changed = True
                                                         cachedPicture = New Win32.GdiBitmap(cachedPictureSize)
                                                     End If
                                                     If changed Then
                                                         Dim img As Win32.SynchronisedBitmap = Nothing
                                                         artworkSourcedFromWebValue = False
                                                         Dim drawDefault As Boolean = True
                                                         If Me.Settings.DetailsSource = TrackDisplaySource.PlayingTracks Then
                                                             img = Media.AlbumArtworkManager.NowPlaying.GetArtworkAsync(New MethodInvoker(AddressOf AlbumArtworkManager_WebSearchStarted), New Media.ArtworkNotificationDelegate(AddressOf AlbumArtworkManager_SearchCompleted), drawDefault)
                                                         ElseIf Me.pictureIndex = 0 Then
                                                             img = Media.AlbumArtworkManager.FindPrimaryPicture(Me.file)
                                                         Else
                                                             Dim pics As List(Of Media.Picture) = Me.file.GetPictures()
                                                             If pictureIndex >= pics.Count Then
                                                                 img = Nothing
                                                             Else
                                                                 img = Win32.SynchronisedBitmap.CreateFromImage(ImagingHelper.GetBitmap(pics(pictureIndex).Data))
                                                             End If
                                                         End If
                                                         artworkHasImage = img IsNot Nothing
                                                         If img IsNot Nothing Then
                                                             Dim align As ContentAlignment = If(Me.Settings.ArtworkLocation = TextImageRelation.TextAboveImage, ContentAlignment.BottomCenter, ContentAlignment.TopCenter)
                                                             Try
                                                                 cachedPicture.SetImage(img, cachedPictureSize, Colors.BackColor, If(MusicBee.Settings.CurrentTheme.Settings.UseArtworkBorders AndAlso Not Me.Settings.DisableArtworkBorder, MusicBee.Settings.CurrentTheme.Colors.Controls.ArtworkFrame, Nothing), align)
                                                             Finally
                                                                 ' Only images loaded for SelectedTracks are disposed
                                                                 ' here. The now-playing image obtained from
                                                                 ' AlbumArtworkManager is not disposed by this
                                                                 ' method.
                                                                 If Me.Settings.DetailsSource = TrackDisplaySource.SelectedTracks Then img.Dispose()
                                                             End Try
                                                             cachedPictureValid = True
                                                         ElseIf drawDefault Then
                                                             If Not webSearchStarted Then cachedPicture.SetImage(Nothing, cachedPictureSize, Colors.BackColor, Nothing, ContentAlignment.TopLeft)
                                                         Else
                                                             SetUnknownAlbumImage()
                                                             cachedPictureValid = True
                                                         End If
                                                     End If
                                                     ' Runs on every draw pass, cached or not, since the
                                                     ' artwork is part of each paint.
                                                     cachedPicture.Render(g, artworkBounds)
                                                 End Sub)
            ' Only these three layouts place artwork before the text. TextAboveImage is handled
            ' after all text, and any other value draws no artwork.
            Select Case Me.Settings.ArtworkLocation
                Case TextImageRelation.ImageAboveText
                    If action = TrackInfoRendererAction.Draw Then drawPicture()
                    ' With artworkSize 150 and unscaled pixels, the first text line starts 155 px
                    ' below the artwork's top.
                    point.Y += artworkSize + Display.DpiScaledPx(5)

                Case TextImageRelation.ImageBeforeText
                    If action = TrackInfoRendererAction.Draw Then drawPicture()
                    ' Text moves right of the artwork by its size plus an 8 px gutter and loses
                    ' the same amount of width.
                    point.X += artworkSize + Display.DpiScaledPx(8)
                    width -= artworkSize + Display.DpiScaledPx(8)

                Case TextImageRelation.TextBeforeImage
                    If action = TrackInfoRendererAction.Draw Then
                        ' The artwork is right-aligned. In a 400 px panel with 150 px artwork,
                        ' width is 390 and X becomes 390 - 150 + 7 = 247, so its right edge sits
                        ' at 397.
                        artworkLocation.X = width - artworkSize + Display.DpiScaledPx(7)
                        drawPicture()
                    End If
                    ' Narrowed in both actions so measuring wraps text the same way drawing does.
                    width -= artworkSize + Display.DpiScaledPx(8)
            End Select

            ' Collects, during drawing only, the gap that empty lines would take. It is added
            ' before bottom artwork so the picture lands where measuring reserved room for those
            ' lines.
            Dim offset As Integer = 0
            Dim createdGraphics As Boolean = False
            Dim measureFont As Font = Nothing
            Dim lineHeight As Integer
            Dim lineGap As Integer
            ' Sets lineHeight from measureFont, and lineGap as that height plus padding for small
            ' fonts. With PadTextHeight, a font under 9 pt gets 2 extra px and one under 10 pt
            ' gets 1, so a 15 px, 8.25 pt line advances by 17 px.
            Dim setFonts As New MethodInvoker(Sub()
                                                  lineHeight = Display.GetFontHeight(measureFont)
                                                  lineGap = lineHeight
                                                  If Me.Settings.PadTextHeight Then
                                                      If measureFont.SizeInPoints < 9 Then
                                                          lineGap += Display.DpiScaledPx(2)
                                                      ElseIf measureFont.SizeInPoints < 10 Then
                                                          lineGap += Display.DpiScaledPx(1)
                                                      End If
                                                  End If
                                              End Sub)
            For i As Integer = 0 To text.Length - 3
                Dim rule As Media.NamingRule() = namings(i)
                ' Lines whose first rule is a title-type field are drawn bold. For a multi-file
                ' selection without a title they are blanked.
                Dim ignorePartialArtistAndTitle As Boolean = rule.Length > 0 AndAlso (rule(0).Field = Media.TagCode.Title OrElse rule(0).Field = Media.TagCode.DisplayTitle OrElse rule(0).Field = Media.TagCode.ArtistAndTitle)
                If ignorePartialArtistAndTitle AndAlso Me.file(Media.TagCode.Title).Length = 0 AndAlso Me.multiFile Then text(i) = ""
                ' A per-line font overrides the default, bold and underline fonts alike, so a
                ' customised line never gets bold or underlined variants.
                measureFont = If(Me.Settings.Details.LineFont(i), Me.Settings.Details.EffectiveDefaultFont)
                setFonts()
                Dim boldFont As Font = If(Me.Settings.Details.LineFont(i), Me.Settings.Details.EffectiveBoldFont)
                Dim underlineFont As Font = If(Me.Settings.Details.LineFont(i), Me.Settings.Details.EffectiveUnderlineFont)
                Dim rowSpan As Integer = If(Me.Settings.DisableRowSpan, 1, Me.Settings.Details.LineSpan(i))
                If action = TrackInfoRendererAction.CalculateRequiredHeight Then
                    ' Measuring reserves the full configured span: with lineHeight 15, lineGap 17
                    ' and rowSpan 2, the line takes 30 + 2 + 2 = 34 px. It does not split values
                    ' or shrink the span, so the drawn height can differ from this.
                    point.Y += rowSpan * lineHeight + lineGap - lineHeight + Display.DpiScaledPx(2)
                Else
                    ' An empty line does not advance the position when drawing; its gap goes into
                    ' offset instead.
                    If text(i).Length = 0 Then
                        offset += lineGap + Display.DpiScaledPx(2)
                    Else
                        Dim splitValues As String()
                        If Not Me.Settings.Details.SplitMultiValueTags Then
                            splitValues = {text(i)}
                        Else
                            ' Each split value gets its own row, so a multi-value line is never
                            ' wrapped.
                            splitValues = StringHelper.GetSplitValues(text(i))
                            If splitValues.Length > 1 Then rowSpan = 1
                        End If
                        Dim isArtist As Boolean = rule.Length > 0 AndAlso rule(0).Field = Media.TagCode.Artist AndAlso Me.file.TagHasValue(Media.TagCode.Artist)
                        Dim isAlbum As Boolean = rule.Length > 0 AndAlso rule(0).Field = Media.TagCode.Album AndAlso Me.file.AlbumHasValue AndAlso Not Me.file(Media.TagCode.Album).StartsWith("www.", StringComparison.Ordinal)
                        ' A line with a single rating-type rule is drawn as stars instead of text.
                        Dim isRating As Boolean = rule.Length = 1 AndAlso Media.Fields.GetDataType(rule(0).Field) = DataType.Rating
                        For j As Integer = 0 To splitValues.Length - 1
                            ' Successive split values are separated by 1 px.
                            If j > 0 Then point.Y += Display.DpiScaledPx(1)
                            ' Once text passes the artwork's bottom, lines widen back to almost
                            ' the full panel width.
                            If Me.Settings.ArtworkLocation = TextImageRelation.TextBeforeImage Then
                                If point.Y > initialVertPos + artworkSize Then
                                    width = panelSize.Width - Display.DpiScaledPx(8)
                                End If
                            End If
                            Dim measureText As String = splitValues(j)
                            ' Single rows end with an ellipsis; multi-row lines wrap at words.
                            Dim trimStyle As TextTrimStyle = If(rowSpan = 1, TextTrimStyle.EndEllipsis, TextTrimStyle.WordBreak)
                            ' The height covers rowSpan rows plus the small-font padding from
                            ' lineGap.
                            Dim measureBounds As New Rectangle(point.X, point.Y, width, lineHeight * rowSpan + lineGap - lineHeight)
                            Dim measureTextFont As Font
                            If Me.Settings.DisableLinking Then
                                measureTextFont = If(ignorePartialArtistAndTitle, boldFont, measureFont)
                            ElseIf isArtist Then
                                measureTextFont = measureFont
                            ElseIf isAlbum Then
                                ' The album rectangle is measured with the underline font in every
                                ' pass, so clicks work even if the pointer never hovered it. It is
                                ' drawn underlined only while hovered in a draw pass.
                                albumTextBounds = New Rectangle(point.X, point.Y, TextRendering.MeasureText(measureText, Fonts.Underline, measureBounds.Size).Width, measureBounds.Height)
                                If (action <> TrackInfoRendererAction.Draw OrElse Me.Settings.DisableLinking OrElse Not albumTextBounds.Contains(mousePos)) Then
                                    measureTextFont = measureFont
                                Else
                                    measureTextFont = underlineFont
                                    lastUnderlineArea = albumTextBounds
                                End If
                            ElseIf ignorePartialArtistAndTitle Then
                                measureTextFont = boldFont
                            Else
                                measureTextFont = measureFont
                            End If
                            ' A contrast of 0 means unset and is treated as 100.
                            Dim lineContrast As Integer = Me.Settings.Details.Contrast(i)
                            If lineContrast = 0 Then lineContrast = 100
                            ' A multi-row line is shrunk to the rows its text really needs, capped
                            ' by the configured span. With lineHeight 15, a wrapped height of 28
                            ' gives 28 \ 15 = 1 row and switches to Clip, while 45 gives 3, capped
                            ' to a span of 2. A Graphics is created when none was passed and
                            ' disposed after the loop.
                            If rowSpan > 1 Then
                                If g Is Nothing Then
                                    g = parent.CreateGraphics()
                                    createdGraphics = True
                                End If
                                rowSpan = TextRenderer.MeasureText(g, measureText, measureTextFont, measureBounds.Size, TextFormatFlags.HidePrefix Or TextFormatFlags.WordBreak Or TextFormatFlags.NoPadding).Height \ lineHeight
                                If rowSpan > Me.Settings.Details.LineSpan(i) Then rowSpan = Me.Settings.Details.LineSpan(i)
                                measureBounds.Height = lineHeight * rowSpan + lineGap - lineHeight
                                If rowSpan = 1 Then
                                    trimStyle = TextTrimStyle.Clip
                                End If
                            ElseIf trimStyle = TextTrimStyle.EndEllipsis AndAlso action = TrackInfoRendererAction.Draw AndAlso TextRenderer.MeasureText(g, measureText, measureTextFont, measureBounds.Size, TextFormatFlags.HidePrefix Or TextFormatFlags.NoPadding).Width > measureBounds.Width Then
                                truncatedTextList.Add(New TextInfo(measureBounds, measureText, True))
                            End If
                            ' Each artist value records its own link rectangle in both passes. The
                            ' underline is applied only when drawing and hovered.
                            If isArtist Then
                                Dim linkBounds As New Rectangle(point.X, point.Y, TextRendering.MeasureText(measureText, underlineFont, measureBounds.Size).Width, measureBounds.Height)
                                artistTextBounds.Add(linkBounds)
                                If (action = TrackInfoRendererAction.Draw AndAlso (Not Me.Settings.DisableLinking) AndAlso linkBounds.Contains(mousePos)) Then
                                    measureTextFont = underlineFont
                                    lastUnderlineArea = linkBounds
                                End If
                            End If
                            ' The prompt is drawn first and the stars follow it. valueX starts 3
                            ' px left of the line and moves right by the prompt's width less 4 px.
                            If isRating Then
                                Dim valueX As Integer = measureBounds.X - 3
                                If Not String.IsNullOrEmpty(prompts(i)) Then
                                    If action = TrackInfoRendererAction.Draw Then
                                        TextRendering.DrawTextWithShadow(g, prompts(i), measureTextFont, measureBounds, Colors.ForeColor, Colors.BackColor, ContentAlignment.TopLeft, trimStyle, TextPaddingStyle.None, Settings.TextShadowWeight, Settings.OverlayOpacity, lineContrast)
                                    End If
                                    valueX += TextRenderer.MeasureText(prompts(i), measureTextFont).Width - Display.DpiScaledPx(4)
                                End If
                                If action = TrackInfoRendererAction.Draw Then
                                    ' Stars are centred vertically in the line box, raised 1 px.
                                    Dim ratingLoc As New Point(valueX, measureBounds.Y + ((measureBounds.Height - StarRating.FixedSize.Height) \ 2) - 1)
                                    If Me.TextAlignment = HorizontalAlignment.Center Then
                                        ratingLoc.X += ((measureBounds.Width - StarRating.FixedSize.Width) \ 2)
                                    End If
                                    lineRatingColors.BackColor = Color.Transparent
                                    If Me.Settings.OverlayOnPicture Then
                                        lineRatingColors.ForeColor = Colors.ContrastColor(lineContrast / 130)
                                        lineRatingColors.ForeColor2 = Color.FromArgb(80, Colors(0.75 * lineContrast / 100))
                                    Else
                                        lineRatingColors.ForeColor = Colors.ContrastColor(lineContrast / 100)
                                        lineRatingColors.ForeColor2 = Colors(0.15 * lineContrast / 100)
                                    End If
                                    Dim rating As Double
                                    ' Ratings are on a 0–100 scale and drawn as rating / 20 stars.
                                    ' A value from 1 to 5 is taken as stars and scaled, so "4"
                                    ' becomes 80, while "80" is kept and unparseable text becomes
                                    ' -1. Auto-calculated album ratings skip that scaling; with
                                    ' half ratings disabled they round to a whole star, so 70 / 20
                                    ' = 3.5 rounds away from zero to 4, giving 80.
                                    If Not Double.TryParse(Me.file(rule(0).Field), rating) Then
                                        rating = -1
                                    ElseIf MusicBee.Settings.TaggingSettings.MetaData.AutoCalcAlbumRatings AndAlso rule(0).Field = Media.TagCode.RatingAlbum Then
                                        If rating > 0 AndAlso MusicBee.Settings.TaggingSettings.MetaData.DisableHalfRatings Then rating = Math.Round(rating / 20, MidpointRounding.AwayFromZero) * 20
                                    ElseIf rating > 0 AndAlso rating <= 5 Then
                                        rating *= 20
                                    End If
                                    StarRating.DrawStars(g, ratingLoc, lineRatingColors, rating / 20, -1, True)
                                End If
                            ElseIf measureBounds.IntersectsWith(clipRect) Then
                                TextRendering.DrawTextWithShadow(g, measureText, measureTextFont, measureBounds, Colors.ForeColor, Colors.BackColor, If(Me.TextAlignment = HorizontalAlignment.Left, ContentAlignment.TopLeft, ContentAlignment.TopCenter), trimStyle, TextPaddingStyle.None, Settings.TextShadowWeight, Settings.OverlayOpacity, lineContrast)
                            End If
                            ' The next value or line starts at the bottom of this box.
                            point.Y = measureBounds.Bottom
                        Next
                        point.Y += Display.DpiScaledPx(2)
                        ' The first line gets 3 px more when ExtraLinePadding is on.
                        If i = 0 AndAlso Me.Settings.Details.ExtraLinePadding Then point.Y += Display.DpiScaledPx(3)
                    End If
                End If
            Next
            ' Back to the default font, so the lineGap used for web-link spacing does not depend
            ' on the last line's font.
            measureFont = Me.Settings.Details.EffectiveDefaultFont
            setFonts()
            If createdGraphics Then
                g.Dispose()
                g = Nothing
            End If

            ' Cleared each pass so a row that is hidden leaves no clickable area behind.
            lastFmLoveBounds = Rectangle.Empty
            trackRatingBounds = Rectangle.Empty
            fileUrlBounds = Rectangle.Empty
            ' The row's height (3 px above, the star height and 4 px below) is reserved in both
            ' actions, though only drawing paints it.
            If Me.Settings.Details.ShowTrackRating OrElse Me.Settings.Details.ShowLastFmLove Then
                point.Y += Display.DpiScaledPx(3)
                If action = TrackInfoRendererAction.Draw Then
                    ' Contrast slots 7, 8 and 9 belong to the rating row, the file URL and the
                    ' file properties.
                    Dim ratingContrast As Integer = Me.Settings.Details.Contrast(7)
                    If ratingContrast = 0 Then ratingContrast = 100
                    Dim ratingRowX As Integer = point.X - Display.DpiScaledPx(2)
                    If Me.TextAlignment = HorizontalAlignment.Center Then
                        Dim ratingRowWidth As Integer = 0
                        ' For centring, the row's width is the icon plus a 4 px gap plus the star
                        ' strip.
                        If Me.Settings.Details.ShowLastFmLove Then ratingRowWidth = Display.IconSize + Display.DpiScaledPx(4)
                        If Me.Settings.Details.ShowTrackRating Then ratingRowWidth += StarRating.FixedSize.Width
                        ratingRowX = (panelSize.Width - ratingRowWidth) \ 2
                    End If
                    If Me.Settings.Details.ShowLastFmLove Then
                        ' lastFmNoLoveGap is shared across instances and computed once, with
                        ' Int32.MinValue meaning not yet computed. Placing the icon at point.Y
                        ' minus this gap puts row iconRowSpan(1) of the icon on the last row of the star
                        ' strip. If the stars are more than 2 px taller than the icon's iconRowSpan(0) to
                        ' iconRowSpan(1) span, the icon moves up 1 px more.
                        If lastFmNoLoveGap = Int32.MinValue Then
                            Dim iconRowSpan As Integer() = ImagingHelper.GetVerticalGap(ImageGallery.LastFmNotLove)
                            lastFmNoLoveGap = iconRowSpan(1) + 1 - StarRating.FixedSize.Height
                            If (StarRating.FixedSize.Height - (iconRowSpan(1) + 1 - iconRowSpan(0))) > Display.DpiScaledPx(2) Then lastFmNoLoveGap += Display.DpiScaledPx(1)
                        End If
                        lastFmLoveBounds = New Rectangle(ratingRowX, point.Y - lastFmNoLoveGap, Display.IconSize, Display.IconSize)
                        If lastFmLoveBounds.IntersectsWith(clipRect) Then
                            Dim img As Bitmap
                            ' "L" shows the loved icon and "B" the banned one. Otherwise, for the
                            ' playing track with only Shift held, the not-banned icon is shown. In
                            ' all other cases the outline icon is recoloured to the row's
                            ' contrast.
                            Select Case Me.file(Media.TagCode.RatingLoveBan)
                                Case "L"
                                    img = ImageGallery.LastFmLove
                                Case "B"
                                    img = ImageGallery.LastFmBan
                                Case Else
                                    If Me.Settings.DetailsSource = TrackDisplaySource.PlayingTracks AndAlso Control.ModifierKeys = Keys.Shift Then
                                        img = ImageGallery.LastFmNotBan
                                    Else
                                        Dim buttonColor As Color
                                        If Me.Settings.OverlayOnPicture Then
                                            buttonColor = Color.FromArgb(80, ColorElement.GetMidColor(Colors.ContrastColor(ratingContrast / 100), ColorElement.GetContrastColor(Colors.ContrastColor(ratingContrast / 100)), 0.4))
                                        Else
                                            buttonColor = Colors.ContrastColor(ratingContrast / 200)
                                        End If
                                        ' The recoloured copy is rebuilt only when its centre
                                        ' pixel no longer matches the wanted colour, so repaints
                                        ' at the same contrast reuse it.
                                        If lastFmNotLove Is Nothing OrElse buttonColor <> lastFmNotLove.GetPixel(Display.IconSize \ 2, Display.IconSize \ 2) Then
                                            lastFmNotLove?.Dispose()
                                            lastFmNotLove = ImagingHelper.RemapColors(ImageGallery.LastFmNotLove, buttonColor, False)
                                        End If
                                        img = lastFmNotLove
                                    End If
                            End Select
                            g.DrawImage(img, lastFmLoveBounds.Location)
                        End If
                        ' The stars follow the icon after a 4 px gap.
                        ratingRowX += Display.IconSize + Display.DpiScaledPx(4)
                    End If
                    If Me.Settings.Details.ShowTrackRating Then
                        trackRatingBounds = New Rectangle(New Point(ratingRowX, point.Y), StarRating.FixedSize)
                        If trackRatingBounds.IntersectsWith(clipRect) Then
                            ratingColour.BackColor = Color.Transparent
                            If Me.Settings.OverlayOnPicture Then
                                ratingColour.ForeColor = Colors.ContrastColor(ratingContrast / 130)
                                ratingColour.ForeColor2 = Color.FromArgb(80, Colors((0.75 * ratingContrast) / 100))
                            Else
                                ratingColour.ForeColor = Colors.ContrastColor(ratingContrast / 100)
                                ratingColour.ForeColor2 = Colors((0.25 * ratingContrast) / 100)
                            End If
                            ' Uses the same 0–100 scale as rating lines, drawn as rating / 20
                            ' stars.
                            StarRating.DrawStars(g, trackRatingBounds.Location, ratingColour, Me.file.Rating / 20, -1, True)
                        End If
                    End If
                End If
                point.Y += StarRating.FixedSize.Height + Display.DpiScaledPx(4)
            End If
            Dim smallFont As Font = Me.Settings.Details.EffectiveSmallFont
            Dim smallLineHeight As Integer = Display.GetFontHeight(smallFont)
            ' With side artwork, the rows after the tag lines normally restart below the picture
            ' at full width. The checks below cancel that when everything fits beside it.
            Dim resetTextPositionAfterPicture As Boolean = Not Me.Settings.DisableResetTextPositionAfterPicture
            Dim useSmallLineHeightforLeftMargin As Boolean = resetTextPositionAfterPicture
            Dim hasLink As Boolean = False
            ' Each web-link row is one text line plus 4 px.
            Dim webLinkGap As Integer = lineGap + Display.DpiScaledPx(4)
            Dim optionalTextY As Integer = -1
            Dim webLinksTotalHeight As Integer = 0
            ' Total height of the enabled links, used to decide whether they fit beside the
            ' artwork.
            If Not Me.Settings.DisableLinking Then
                For i As Integer = 0 To 12
                    If Me.WebLinkEnabled(i) Then
                        hasLink = True
                        webLinksTotalHeight += webLinkGap
                    End If
                Next
            End If
            Dim artworkBottomMargin As Integer = 0
            ' artworkBottomMargin estimates what still follows: 3 px, plus one small line and 1 px
            ' for each of properties and URL, plus 5 px if either is shown.
            If resetTextPositionAfterPicture AndAlso (Me.Settings.ArtworkLocation = TextImageRelation.ImageBeforeText OrElse Me.Settings.ArtworkLocation = TextImageRelation.TextBeforeImage) Then
                artworkBottomMargin = Display.DpiScaledPx(3)
                If Me.Settings.Details.ShowFileProperties OrElse Me.Settings.Details.ShowTrackUrl Then
                    If Me.Settings.Details.ShowFileProperties Then artworkBottomMargin += smallLineHeight + Display.DpiScaledPx(1)
                    If Me.Settings.Details.ShowTrackUrl Then artworkBottomMargin += smallLineHeight + Display.DpiScaledPx(1)
                    artworkBottomMargin += Display.DpiScaledPx(5)
                End If
                ' For example, if text ends at 100, the margin is 40 and the artwork bottom is
                ' 154, then 140 <= 154 and the following rows stay beside the picture.
                If (point.Y + artworkBottomMargin) <= artworkLocation.Y + artworkSize Then
                    resetTextPositionAfterPicture = False
                End If
                If Not Me.Settings.DisableLinking Then
                    ' If the links also fit beside the artwork, with their 17 px lead-in and 3 px,
                    ' they keep the text column. Otherwise, if the text still ends beside the
                    ' artwork, the links are moved to 10 px below it.
                    If (point.Y + artworkBottomMargin + Display.DpiScaledPx(17) + Display.DpiScaledPx(3) + webLinksTotalHeight) <= artworkLocation.Y + artworkSize Then
                        useSmallLineHeightforLeftMargin = False
                    ElseIf point.Y <= artworkLocation.Y + artworkSize Then
                        'try to put weblinks below artwork
                        optionalTextY = artworkLocation.Y + artworkSize + Display.DpiScaledPx(10)
                    End If
                End If
            End If
            If resetTextPositionAfterPicture Then
                point.X = Bounds.X + Display.DpiScaledPx(5)
                ' effectiveY adds the scroll offset back, so the comparison with the artwork
                ' height gives the same answer when measuring and drawing.
                Dim effectiveY As Integer = point.Y
                If action = TrackInfoRendererAction.Draw Then
                    effectiveY += verticalScrollPosition
                End If
                If Me.Settings.ArtworkLocation = TextImageRelation.ImageBeforeText OrElse Me.Settings.ArtworkLocation = TextImageRelation.TextBeforeImage Then
                    ' Text ending within the artwork height plus 15 px continues 5 px below the
                    ' picture. optionalTextY is then moved to follow the rows placed there.
                    If effectiveY < artworkSize + Display.DpiScaledPx(15) Then
                        point.Y = artworkLocation.Y + artworkSize + Display.DpiScaledPx(5) + (point.Y - effectiveY)
                        If optionalTextY <> -1 Then optionalTextY = point.Y + artworkBottomMargin + Display.DpiScaledPx(10)
                    End If
                End If
                width = panelSize.Width - Display.DpiScaledPx(10)
            End If
            If Me.Settings.Details.ShowFileProperties OrElse Me.Settings.Details.ShowTrackUrl Then
                point.Y += Display.DpiScaledPx(3)
                If Me.Settings.Details.ShowFileProperties Then
                    If action = TrackInfoRendererAction.Draw Then
                        Dim measureBounds As New Rectangle(point.X, point.Y, width, smallLineHeight)
                        ' The second-to-last summary entry is the properties string.
                        Dim boundProperty As String = text(text.Length - 2)
                        If Me.Settings.DetailsSource = TrackDisplaySource.PlayingTracks Then
                            ' For the playing track, a DSD rate replaces the first three
                            ' characters with DSD and the rate, so rate 64 gives a DSD64 prefix. A
                            ' bit depth other than 16, such as 24, is inserted after the first
                            ' word as the translated "24 bit".
                            Dim dsdRate As Integer = Media.Player.CurrentMediaDsdRate
                            If dsdRate > 0 Then
                                boundProperty = "DSD" & dsdRate & boundProperty.Substring(3)
                            End If
                            Dim bps As Integer = Media.Player.CurrentMediaBitsPerSample
                            If bps > 0 AndAlso bps <> 16 Then
                                Dim spaceIndex As Integer = boundProperty.IndexOf(" "c)
                                If spaceIndex <> -1 Then
                                    boundProperty = boundProperty.Substring(0, spaceIndex) & " " & String.Format(Localisation.GetTranslation("Main.msg.bit", "{0} bit"), bps) & boundProperty.Substring(spaceIndex)
                                End If
                            End If
                        End If
                        If TextRendering.MeasureText(boundProperty, smallFont, measureBounds.Size).Width > measureBounds.Width Then truncatedTextList.Add(New TextInfo(measureBounds, boundProperty, True))
                        If measureBounds.IntersectsWith(clipRect) Then
                            Dim propertiesContrast As Integer = Me.Settings.Details.Contrast(9)
                            If propertiesContrast = 0 Then propertiesContrast = 100
                            TextRendering.DrawTextWithShadow(g, boundProperty, smallFont, measureBounds, Colors.ForeColor, Colors.BackColor, If(Me.TextAlignment = HorizontalAlignment.Left, ContentAlignment.MiddleLeft, ContentAlignment.MiddleCenter), TextTrimStyle.EndEllipsis, TextPaddingStyle.None, Settings.TextShadowWeight, Settings.OverlayOpacity, propertiesContrast)
                        End If
                    End If
                    point.Y += smallLineHeight + Display.DpiScaledPx(1)
                End If
                If Me.Settings.Details.ShowTrackUrl Then
                    ' Not drawn for multi-file selections, though its row height is still added
                    ' below.
                    If action = TrackInfoRendererAction.Draw AndAlso (Not Me.multiFile) Then
                        fileUrlBounds = New Rectangle(point.X, point.Y + 1, width, smallLineHeight)
                        If action = TrackInfoRendererAction.Draw AndAlso fileUrlBounds.Contains(mousePos) Then
                            lastUnderlineArea = fileUrlBounds
                            smallFont = Me.Settings.Details.EffectiveSmallUnderlineFont
                        End If
                        If fileUrlBounds.IntersectsWith(clipRect) Then
                            Dim contrast As Integer = Me.Settings.Details.Contrast(8)
                            If contrast = 0 Then contrast = 100
                            ' PathEllipsis keeps both ends of a long path visible.
                            TextRendering.DrawTextWithShadow(g, Me.file.Url.ToString(), smallFont, fileUrlBounds, Colors.ForeColor, Colors.BackColor, If(Me.TextAlignment = HorizontalAlignment.Left, ContentAlignment.MiddleLeft, ContentAlignment.MiddleCenter), TextTrimStyle.PathEllipsis, TextPaddingStyle.None, Settings.TextShadowWeight, Settings.OverlayOpacity, contrast)
                        End If
                    End If
                    point.Y += smallLineHeight + Display.DpiScaledPx(1)
                End If
                point.Y += Display.DpiScaledPx(5)
            End If
            ' Depending on the fit check above, links either restart at the panel's left edge with
            ' full width or sit 1 px right of the current column.
            If hasLink Then
                If useSmallLineHeightforLeftMargin Then
                    width = panelSize.Width - Display.DpiScaledPx(10)
                    point.X = Bounds.X + Display.DpiScaledPx(6)
                Else
                    point.X += Display.DpiScaledPx(1)
                End If
                ' Links normally start 17 px below the previous row, or at optionalTextY when they
                ' were pushed under the artwork.
                If optionalTextY = -1 Then
                    point.Y += Display.DpiScaledPx(17)
                Else
                    point.Y = optionalTextY
                End If
                ' 24 px of the width is left for the icon column, and each name's box is one link
                ' row high.
                Dim textSize As New Size(width - Display.DpiScaledPx(24), webLinkGap)
                ' Centres the icon against the text row. With IconSize 16 and lineGap 17,
                ' iconAlign is (16 - 2 - 17) \ 2 = -1 and iconYOffset is (21 - 14 - 1) \ 2 = 3.
                Dim iconAlign As Integer = (Display.IconSize - Display.DpiScaledPx(2) - lineGap) \ 2
                Dim iconYOffset As Integer = (webLinkGap - (Display.IconSize - Display.DpiScaledPx(2)) + iconAlign) \ 2
                For i As Integer = 0 To 12
                    If Me.WebLinkEnabled(i) Then
                        If action = TrackInfoRendererAction.Draw Then
                            Dim iconBounds As New Rectangle(point.X, point.Y + iconYOffset, Display.IconSize, Display.IconSize)
                            If iconBounds.IntersectsWith(clipRect) Then
                                g.DrawImage(ImageGallery.ExternalWebsite, iconBounds.Location)
                            End If
                            Dim maxWidth As Integer = TextRendering.MeasureText(Me.WebLinkNames(i), Me.Settings.Details.EffectiveDefaultFont, textSize).Width
                            If maxWidth > textSize.Width Then maxWidth = textSize.Width
                            Me.webLinkBounds(i) = New Rectangle(point.X + Display.DpiScaledPx(20), point.Y + iconAlign, maxWidth, webLinkGap)
                            Dim linkFont As Font = Me.Settings.Details.EffectiveDefaultFont
                            Dim linkColor As Color = Colors.ForeColor
                            ' A link whose expanded URL is empty is dimmed and never underlined;
                            ' OnMouseMove ignores it as well.
                            If Me.GetWebLink(i).Length = 0 Then
                                linkColor = Colors(0.4)
                            ElseIf Me.webLinkBounds(i).Contains(mousePos) Then
                                lastUnderlineArea = Me.webLinkBounds(i)
                                linkFont = Me.Settings.Details.EffectiveUnderlineFont
                            End If
                            If Me.webLinkBounds(i).IntersectsWith(clipRect) Then
                                TextRendering.DrawTextWithShadow(g, Me.WebLinkNames(i), linkFont, Me.webLinkBounds(i), linkColor, Colors.BackColor, ContentAlignment.MiddleLeft, TextTrimStyle.EndEllipsis, TextPaddingStyle.None, Settings.TextShadowWeight, Settings.OverlayOpacity, 100)
                            End If
                        End If
                        ' The row is reserved in both actions, but bounds are recorded and drawing
                        ' happens only in the Draw pass.
                        point.Y += webLinkGap
                    End If
                Next
            End If
            ' TextAboveImage puts the artwork 10 px after everything else. offset adds back the
            ' empty-line gaps so the picture sits where measuring placed it.
            If Me.Settings.ArtworkLocation = TextImageRelation.TextAboveImage Then
                point.Y += Display.DpiScaledPx(10)
                If action = TrackInfoRendererAction.Draw Then
                    point.Y += offset
                    artworkLocation = New Point(Bounds.X + Display.DpiScaledPx(4), point.Y)
                    drawPicture()
                End If
                point.Y += artworkSize
            End If
			' Side artwork sets the minimum height, so a short text column still leaves the whole
			' picture visible.
			If Me.Settings.ArtworkLocation = TextImageRelation.ImageBeforeText Then
				If point.Y < Bounds.Y + artworkSize Then point.Y = Bounds.Y + artworkSize
			End If
            ' If the content overflows while measuring, the layout reruns once with the width
            ' reduced by the scroll bar and the height needed. That call is flagged, so it returns
            ' the size it was given unchanged, and the result is the narrower width with the
            ' height measured at full width. Drawing never reruns.
            If sizeIsAdjustedForScrollBar Then
                Return panelSize
            ElseIf point.Y <= panelSize.Height Then
                Return New Size(panelSize.Width, point.Y - Bounds.Y)
            ElseIf action <> TrackInfoRendererAction.Draw Then
                Return MeasureAndDrawTrackInformation(action, New Size(panelSize.Width - MusicBee.Settings.GuiSettings.VerticalScrollBarWidth, point.Y - Bounds.Y), g, verticalScrollPosition, clipRect, True)
            Else
                Return New Size(panelSize.Width, point.Y - Bounds.Y)
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Raised by the now-playing artwork manager when it starts a web search. The work goes through
    ''' MusicBeeApplication.Invoke: it marks the search as started and paints the unknown-album
    ''' image straight onto the parent over artworkBounds, without waiting for a repaint.
    ''' </summary>
    Private Sub AlbumArtworkManager_WebSearchStarted()
        If Not webSearchStarted Then
            MusicBeeApplication.Invoke(New MethodInvoker(Sub()
                                                             webSearchStarted = True
                                                             SetUnknownAlbumImage()
                                                             Using g As Graphics = parent.CreateGraphics()
                                                                 cachedPicture.Render(g, artworkBounds, New Point())
                                                             End Using
                                                         End Sub))
        End If
    End Sub

	''' <summary>
	''' Stores the search result in cachedPicture at the size of the last draw, or the unknown-album
	''' image when none was found. It then invalidates the artwork rectangle so the next paint shows
	''' it.
	''' </summary>
	Private Sub AlbumArtworkManager_SearchCompleted(file As Media.MediaFile, image As Win32.SynchronisedBitmap, downloadedFromWeb As Boolean)
        artworkHasImage = (image IsNot Nothing AndAlso Not downloadedFromWeb)
        artworkSourcedFromWebValue = downloadedFromWeb
		If image Is Nothing Then
			SetUnknownAlbumImage()
		Else
            cachedPicture.SetImage(image, cachedPictureSize, Colors.BackColor, If(MusicBee.Settings.CurrentTheme.Settings.UseArtworkBorders AndAlso Not Me.Settings.DisableArtworkBorder, MusicBee.Settings.CurrentTheme.Colors.Controls.ArtworkFrame, Nothing), If(Me.Settings.ArtworkLocation = TextImageRelation.TextAboveImage, ContentAlignment.BottomCenter, ContentAlignment.TopCenter))
		End If
		parent.Invalidate(artworkBounds)
	End Sub

	Private Sub SetUnknownAlbumImage()
		' The placeholder variant depends on whether the file's URL is a video file.
		ImageGenerator.DrawUnknownAlbumImage(cachedPicture, cachedPictureSize, Media.File.IsVideoFile(Me.file.Url), Display.DpiScaledPx(1))
	End Sub

	''' <summary>
	''' Returns the full text of the first truncated line under the pointer, an empty string over
	''' the artwork, and Nothing elsewhere, so the caller can tell the three cases apart.
	''' </summary>
	Public Function OnMouseHover(e As MouseEventArgs) As String
		For i As Integer = 0 To truncatedTextList.Count - 1
			If truncatedTextList(i).Bounds.Contains(e.Location) Then Return truncatedTextList(i).Text
		Next
		If artworkBounds.Contains(e.Location) Then Return ""
		Return Nothing
	End Function

    ''' <summary>
    ''' Checks, in order, artist values (last first), album, file URL and web links. On entering a
    ''' new region it invalidates both the previous underline area and the new one, and the next
    ''' paint recomputes the underline from the pointer. The cursor is switched only between Default
    ''' and Hand, so any other cursor the parent set is left alone.
    ''' </summary>
    Public Sub OnMouseMove(e As MouseEventArgs)
        For i As Integer = artistTextBounds.Count - 1 To 0 Step -1
            If artistTextBounds(i).Contains(e.Location) Then
                If artistTextBounds(i) <> lastUnderlineArea Then
                    If Not lastUnderlineArea.IsEmpty Then
                        parent.Invalidate(lastUnderlineArea)
                    End If
                    parent.Invalidate(artistTextBounds(i))
                End If
                If parent.Cursor = Cursors.Default Then
                    parent.Cursor = Cursors.Hand
                End If
                Return
            End If
		Next

		If albumTextBounds.Contains(e.Location) Then
			If albumTextBounds <> lastUnderlineArea Then
				If Not lastUnderlineArea.IsEmpty Then parent.Invalidate(lastUnderlineArea)
				parent.Invalidate(albumTextBounds)
			End If
			If parent.Cursor = Cursors.Default Then parent.Cursor = Cursors.Hand
		ElseIf fileUrlBounds.Contains(e.Location) Then
			If fileUrlBounds <> lastUnderlineArea Then
				If Not lastUnderlineArea.IsEmpty Then parent.Invalidate(lastUnderlineArea)
				parent.Invalidate(fileUrlBounds)
			End If
			If parent.Cursor = Cursors.Default Then parent.Cursor = Cursors.Hand
		Else
			For i As Integer = 0 To 12
				' A link counts only when it is enabled, hit, and has a non-empty expanded URL.
				If Me.WebLinkEnabled(i) AndAlso webLinkBounds(i).Contains(e.Location) AndAlso Me.GetWebLink(i).Length > 0 Then
					If Not lastUnderlineArea.IsEmpty Then parent.Invalidate(lastUnderlineArea)
                    parent.Invalidate(webLinkBounds(i))
                    If parent.Cursor = Cursors.Default Then parent.Cursor = Cursors.Hand
                    Return
                End If
            Next
            ' Outside every link region, the underline is removed and the hand cursor reset.
            If parent.Cursor = Cursors.Hand Then
                parent.Invalidate(lastUnderlineArea)
                parent.Cursor = Cursors.Default
            End If
        End If
    End Sub

	''' <summary>
	''' Clearing lastUnderlineArea and invalidating it lets the next paint draw the region plain,
	''' since the pointer is now outside.
	''' </summary>
	Public Sub OnMouseLeave(e As EventArgs)
		If Not lastUnderlineArea.IsEmpty Then
			parent.Invalidate(lastUnderlineArea)
			lastUnderlineArea = Rectangle.Empty
		End If
		If parent.Cursor = Cursors.Hand Then parent.Cursor = Cursors.Default
	End Sub

	''' <summary>
	''' Maps a click to the tag and value it stands for, checking artists, album, love/ban icon,
	''' stars, file URL and web links in that order. It returns Nothing when none is hit, and all
	''' rectangles come from the last paint.
	''' </summary>
	Public Function OnMouseClick(e As MouseEventArgs) As Media.TagCodeValuePair
		Dim artistTagsOpt As String() = Me.file.GetTagValuesWithRoleStripped(Media.TagCode.Artist)
		For i As Integer = 0 To artistTextBounds.Count - 1
			If artistTextBounds(i).Contains(e.Location) Then
                ' When there are more artist rectangles than role-stripped values, the whole
                ' artist tag is returned instead.
                Return New Media.TagCodeValuePair(Media.TagCode.Artist, If(i >= artistTagsOpt.Length, Me.file(Media.TagCode.Artist), artistTagsOpt(i)))
            End If
		Next
		If albumTextBounds.Contains(e.Location) Then
			Return New Media.TagCodeValuePair(Media.TagCode.Album, Me.file(Media.TagCode.Album))
		ElseIf lastFmLoveBounds.Contains(e.Location) Then
			Return New Media.TagCodeValuePair(Media.TagCode.RatingLoveBan, Me.file(Media.TagCode.RatingLoveBan))
		ElseIf Rectangle.Inflate(trackRatingBounds, Display.DpiScaledPx(3), Display.DpiScaledPx(2)).Contains(e.Location) Then
			Return New Media.TagCodeValuePair(Media.TagCode.Rating, StarRating.GetRatingAtPoint(trackRatingBounds.Location, e.Location, Me.file.Rating >= 0).ToString)
		ElseIf fileUrlBounds.Contains(e.Location) Then
			Return New Media.TagCodeValuePair(Media.TagCode.FileUrl, CStr(Me.file.Url))
		Else
			For i As Integer = 0 To 12
				If Me.WebLinkEnabled(i) AndAlso webLinkBounds(i).Contains(e.Location) Then
					' The value is the expanded link, which may be empty.
					Return New Media.TagCodeValuePair(Media.TagCode.Origin, Me.GetWebLink(i))
				End If
			Next
		End If
		Return Nothing
	End Function

    ''' <summary>
    ''' Indices 0 to 2 build query links on fixed hosts from the file's search artist. Any other
    ''' index expands the WebLinkUrls template with the file's tags using the FormatEscapeData
    ''' format.
    ''' </summary>
    Private Function GetWebLink(index As Integer) As String
		Select Case index
			Case 0
                Return CStr(Media.WebLinks.GetQueryWebLink(Media.WebHost.Wikipedia, {Me.file.GetSearchArtist()}))
			Case 1
                Return CStr(Media.WebLinks.GetQueryWebLink(Media.WebHost.GoogleNews, {Me.file.GetSearchArtist()}))
			Case 2
                Return CStr(Media.WebLinks.GetQueryWebLink(Media.WebHost.HypeMachine, {Me.file.GetSearchArtist()}))
            Case Else
                Return Media.NamingConvention.GetFormatedValue(CStr(Me.WebLinkUrls(index)), Me.file, Media.NamingFieldFormat.FormatEscapeData)
        End Select
    End Function
End Class
