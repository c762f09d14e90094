' Builds or refreshes the bitmaps that make up the player control bar and stores them in the
' shared LayoutPanels array: a background strip, transport buttons, a progress bar, separators,
' the headline and several toggle icons. When no usable background is loaded, CompactLayout is set
' and every image is drawn from skin colours; otherwise the loaded bitmaps are resized and scaled,
' and button icons are redrawn over frozen frames. Panel 0 is the background and the loop handles
' panels 1 upward by index. Afterwards it measures the headline's visible rows into BarBounds and,
' in compact layout, places the panels. The flags _hasLoadedBackground and _hasLoadedOverlay carry
' state from one call to the next.
Option Strict On
Option Explicit On

Imports System.Drawing.Imaging

Partial Friend NotInheritable Class BarImageRenderer

    'Images


    'Skin

    'Panels


    Public Shared Sub RenderBarImages(ByVal heightOffset As Integer, ByVal panelWidth As Integer, ByVal forceManualDraw As Boolean)

        ' Panel 0 holds the background strip; whether it has a Normal image decides which of the
        ' two drawing paths the rest of the method takes.
        Dim pan As ButtonImages = LayoutPanels(0)
        ' CompactLayout is only ever switched on here, never off, so once a call finds no
        ' background image, every later call keeps drawing from skin colours.
        If Not CompactLayout Then
            CompactLayout = pan Is Nothing OrElse pan.GetImage(ImageSlot.Normal) Is Nothing
        End If
        ' Manual drawing is honoured only in compact layout; with loaded images the request is
        ' dropped before anything uses it.
        forceManualDraw = forceManualDraw AndAlso CompactLayout

        ' The progress bar style chosen here decides the gradient colours below and the shape and
        ' height of the seek bar bitmaps in case 15.
        Dim ordinaryShapes = SettingsHub.PlayerControlSettings.GetProgressBarType()

        ' defColor1 paints normal icons and defColor3 paints pressed ones; defColor2 is the normal
        ' accent when DisplayConfig.Movable is set and the hover accent otherwise, and it is used
        ' for the "off" states of the dot, repeat, skip and scroll icons.
        Dim defColor1 = SkinColors.PanelStyle.ButtonStates.Normal.AccentColor
        Dim defColor2 = If(DisplayConfig.Movable, defColor1, SkinColors.PanelStyle.ButtonStates.Hover.AccentColor)
        Dim defColor3 = SkinColors.PanelStyle.ButtonStates.Pressed.AccentColor
        Dim gradientCol1 = New ColorScheme
        Dim gradientCol2 = New ColorScheme
        ' Gradients apply only to the WaveBar and SlimMiddle styles with UseGradient on.
        ' gradientCol1 goes to normal and hover icons and gradientCol2 to pressed icons.
        If (ordinaryShapes = VisualiserStyle.WaveBar OrElse ordinaryShapes = VisualiserStyle.SlimMiddle) AndAlso SettingsHub.PlayerControlSettings.UseGradient Then
            If SettingsHub.ContentLayoutSettings.PlayerControlDock = PanelPlacement.TopPane Then
                gradientCol1 = SkinColors.DialogStyle.GradientTop
                gradientCol2 = SkinColors.DialogStyle.GradientBottom
            End If

            ' When the chosen top gradient has neither a back nor a border colour, the inactive
            ' panel gradient replaces both. If that one also has no border, both gradients take
            ' the hover accent as their border so the icons still get an outline.
            If gradientCol1.BackColor.IsEmpty AndAlso gradientCol1.BorderColor.IsEmpty Then
                gradientCol1 = SkinColors.InactivePanelStyle.GradientTop
                gradientCol2 = SkinColors.InactivePanelStyle.GradientBottom
                If gradientCol1.BorderColor.IsEmpty Then
                    gradientCol1.BorderColor = SkinColors.PanelStyle.ButtonStates.Hover.AccentColor
                    gradientCol2.BorderColor = gradientCol1.BorderColor
                End If
            End If
        End If

        ' The progress fill colour falls back to a 0.85 blend of the normal and hover accents when
        ' the skin leaves it empty; it feeds the check bitmaps in case 5 and the separator
        ' fallback in case 7.
        Dim defColor4 = If(Not SkinColors.PanelStyle.ProgressFill.AccentColor.IsEmpty, SkinColors.PanelStyle.ProgressFill.AccentColor, ColorScheme.Blend(SkinColors.PanelStyle.ButtonStates.Normal.AccentColor, SkinColors.PanelStyle.ButtonStates.Hover.AccentColor, 0.85))
        ' The headline line colour falls back to a 0.5 blend of the hover accent with the panel
        ' background; case 6 uses it for the stripe and case 7 for the separator fallback.
        Dim defColor5 = If(Not SkinColors.PanelStyle.HeadlineLine.AccentColor.IsEmpty, SkinColors.PanelStyle.HeadlineLine.AccentColor, ColorScheme.Blend(SkinColors.PanelStyle.ButtonStates.Hover.AccentColor, SkinColors.PanelStyle.Background.BackColor, 0.5))

        'Init, if it isn't
        If CompactLayout Then
            'First shape
            If pan Is Nothing Then
                ' The placeholder panel gets four channel slots. Play/pause and next track are
                ' bound to the player panel, and the last two are left targeting nothing.
                Dim channels(3) As ChannelState
                channels(0) = New ChannelState(ChannelMode2.PlayPauseButton, 0, ControlId.PlayerPanel)
                channels(1) = New ChannelState(ChannelMode2.NextTrackButton, 0, ControlId.PlayerPanel)
                channels(2).Target = ControlId.None
                channels(3).Target = ControlId.None
                ' The frame table is one row of three empty bitmap slots, so GetImage(Normal)
                ' still returns Nothing and the code below creates the real background.
                pan = New ButtonImages(ControlId.PlayerPanel, channels, New Bitmap()() {New Bitmap(2) {}}, ControlId.PlayerPanel, False, 0, 0, False, False)
            End If

            ' The strip is 1 pixel wide and ash pixels tall, and it is stretched horizontally
            ' where it is used. For example, BaseOffset 40 with heightOffset 6 gives a 1×46
            ' bitmap.
            Dim ash = BaseOffset + heightOffset
            Dim bg = pan.GetImage(ImageSlot.Normal)
            ' An existing bitmap of the right height is reused and simply repainted. One of a
            ' different height is disposed before being replaced, so the old GDI handle is freed
            ' before the reference is overwritten.
            If bg Is Nothing Then
                bg = New Bitmap(1, ash, PixelFormat.Format32bppPArgb)
            ElseIf bg.Height <> ash Then
                bg.Dispose()
                bg = New Bitmap(1, ash, PixelFormat.Format32bppPArgb)
            End If
            Using g = Graphics.FromImage(bg)  'Background
                SkinColors.PanelStyle.Background.FillBackground(g, New Rectangle(0, 0, 1, ash))

                ' A one-pixel top border is drawn only when the bar is docked in the bottom pane
                ' and the skin defines a border colour. It uses the inactive panel style's middle
                ' line colour.
                If Not SkinColors.PanelStyle.Background.BorderColor.IsEmpty AndAlso SettingsHub.ContentLayoutSettings.PlayerControlDock = PanelPlacement.BottomPane Then SkinColors.InactivePanelStyle.Background.DrawLine(g, ColorRole.Middle, 0, 0, 1, 0)
            End Using
            ' The bitmap is written back and panel 0 is stored in the array, so a placeholder made
            ' above stays there for the next call.
            pan.SetImage(ImageSlot.Normal, bg)
            LayoutPanels(0) = pan
        Else
            ' With loaded images, the bitmaps are resized for the new height first and the scaled
            ' layout is applied afterwards, so the scaling works on bitmaps that already have the
            ' new size.
            ResizeBitmaps(heightOffset)
            ApplyScaledLayout()
        End If

        ' Every panel is rebuilt when the manual-draw mode differs from the one recorded at the
        ' end of the last compact call. For example, last call False and now True gives True, and
        ' BuildPanel then replaces panels 1 onward.
        Dim doManualDraw = (forceManualDraw <> _hasLoadedBackground)
        For i = 1 To LayoutPanels.Length - 1
            pan = LayoutPanels(i)
            ' Missing panels are always built. Existing panels are rebuilt only on a mode change,
            ' and otherwise keep the images they already have.
            If pan Is Nothing OrElse doManualDraw Then
                pan = BuildPanel(i, heightOffset, panelWidth, forceManualDraw)
            ElseIf Not CompactLayout AndAlso Not _hasLoadedOverlay Then
                Select Case pan.Kind
                    Case ControlId.TrackInfoPanel, ControlId.ProgressBar

                    Case Else
                        'Building image
                        If pan._isFrozen Then
                            ' The first scaled frame of a frozen panel serves as the base picture.
                            ' Each new frame copies it at full size and then has the icon drawn on
                            ' top.
                            Dim bm As Bitmap = pan._scaledFrames(0)(0)
                            Dim sz = bm.Size
                            Dim rect As New Rectangle(New Point(0, 0), sz)
                            Select Case pan.Kind
                                Case ControlId.PrevTrackButton
                                    ' The icon box is 20×20 before DisplayScale adjusts it; sz is
                                    ' the whole frame and sX is the area the icon is drawn into.
                                    Dim ai As Byte = 20
                                    Dim sX = DisplayScale.ScaleSize(ai, ai)   'Actual size of image
                                    ' Frame index 0 gets the normal colour, index 2 the hover
                                    ' accent and index 1 the pressed colour, and every button case
                                    ' below follows the same index-to-state order.
                                    pan.CreateFrames(1, sz)
                                    Using g = Graphics.FromImage(pan.GetFrame(0)(0))
                                        g.DrawImage(bm, rect)
                                        ArtworkIcons.DrawPlayIcon(g, sz, sX, defColor1, New ColorScheme())
                                    End Using
                                    Using g = Graphics.FromImage(pan.GetFrame(0)(2))
                                        g.DrawImage(bm, rect)
                                        ArtworkIcons.DrawPlayIcon(g, sz, sX, SkinColors.PanelStyle.ButtonStates.Hover.AccentColor, New ColorScheme())
                                    End Using
                                    Using g = Graphics.FromImage(pan.GetFrame(0)(1))
                                        g.DrawImage(bm, rect)
                                        ArtworkIcons.DrawPlayIcon(g, sz, sX, defColor3, New ColorScheme())
                                    End Using
                                Case ControlId.PlayPauseButton
                                    ' Play/pause needs two frame rows: row 0 holds the arrow for
                                    ' the paused state and row 1 the pause bars, each with its own
                                    ' three states.
                                    pan.CreateFrames(2, sz)
                                    Dim ai As Byte = 20
                                    Dim sX = DisplayScale.ScaleSize(ai, ai)   'Actual size of image
                                    Using g = Graphics.FromImage(pan.GetFrame(0)(0))
                                        g.DrawImage(bm, rect)
                                        ArtworkIcons.DrawArrow(g, sz, sX, defColor1, New ColorScheme(), True)
                                    End Using
                                    Using g = Graphics.FromImage(pan.GetFrame(0)(2))
                                        g.DrawImage(bm, rect)
                                        ArtworkIcons.DrawArrow(g, sz, sX, SkinColors.PanelStyle.ButtonStates.Hover.AccentColor, New ColorScheme(), True)
                                    End Using
                                    Using g = Graphics.FromImage(pan.GetFrame(0)(1))
                                        g.DrawImage(bm, rect)
                                        ArtworkIcons.DrawArrow(g, sz, sX, defColor3, New ColorScheme(), True)
                                    End Using

                                    Using g = Graphics.FromImage(pan.GetFrame(1)(0))
                                        g.DrawImage(bm, rect)
                                        ArtworkIcons.DrawPauseIcon(g, sz, sX, defColor1, New ColorScheme())
                                    End Using
                                    Using g = Graphics.FromImage(pan.GetFrame(1)(2))
                                        g.DrawImage(bm, rect)
                                        ArtworkIcons.DrawPauseIcon(g, sz, sX, SkinColors.PanelStyle.ButtonStates.Hover.AccentColor, New ColorScheme())
                                    End Using
                                    Using g = Graphics.FromImage(pan.GetFrame(1)(1))
                                        g.DrawImage(bm, rect)
                                        ArtworkIcons.DrawPauseIcon(g, sz, sX, defColor3, New ColorScheme())
                                    End Using

                                Case ControlId.NextTrackButton
                                    Dim ai As Byte = 20
                                    Dim sX = DisplayScale.ScaleSize(ai, ai)   'Actual size of image
                                    pan.CreateFrames(1, sz)
                                    Using g = Graphics.FromImage(pan.GetFrame(0)(0))
                                        g.DrawImage(bm, rect)
                                        ArtworkIcons.DrawRotatedPlayIcon(g, sz, sX, defColor1, New ColorScheme())
                                    End Using
                                    Using g = Graphics.FromImage(pan.GetFrame(0)(2))
                                        g.DrawImage(bm, rect)
                                        ArtworkIcons.DrawRotatedPlayIcon(g, sz, sX, SkinColors.PanelStyle.ButtonStates.Hover.AccentColor, New ColorScheme())
                                    End Using
                                    Using g = Graphics.FromImage(pan.GetFrame(0)(1))
                                        g.DrawImage(bm, rect)
                                        ArtworkIcons.DrawRotatedPlayIcon(g, sz, sX, defColor3, New ColorScheme())
                                    End Using
                                Case ControlId.StopTrackButton
                                    Dim ai As Byte = 20
                                    Dim sX = DisplayScale.ScaleSize(ai, ai)   'Actual size of image
                                    pan.CreateFrames(1, sz)
                                    Using g = Graphics.FromImage(pan.GetFrame(0)(0))
                                        g.DrawImage(bm, rect)
                                        ArtworkIcons.DrawSquareIcon(g, sz, sX, defColor1)
                                    End Using
                                    Using g = Graphics.FromImage(pan.GetFrame(0)(2))
                                        g.DrawImage(bm, rect)
                                        ArtworkIcons.DrawSquareIcon(g, sz, sX, SkinColors.PanelStyle.ButtonStates.Hover.AccentColor)
                                    End Using
                                    Using g = Graphics.FromImage(pan.GetFrame(0)(1))
                                        g.DrawImage(bm, rect)
                                        ArtworkIcons.DrawSquareIcon(g, sz, sX, defColor3)
                                    End Using

                            End Select
                        End If

                        ' Every panel in this branch except the volume button then has its frames
                        ' scaled, including frozen frames that were just redrawn.
                        If pan.Kind <> ControlId.VolumeButton AndAlso pan.Kind <> ControlId.ProgressBar Then pan.ScaleFrames()
                End Select
            End If

            ' In compact layout every indexed slot is redrawn on each call. With loaded images,
            ' only slots that still lack a Normal image are filled in.
            If CompactLayout OrElse pan.GetImage(ImageSlot.Normal) Is Nothing Then
                Select Case i
                    Case 1
                        'Previous track
                        Dim sz As Size = DisplayScale.ScaleSize(32, 28)    'Actual size of image
                        ' The icon area is smaller when DisplayConfig.Movable is set (11×14
                        ' against 20×20 before scaling), while the frame stays 32×28.
                        Dim sY = If(DisplayConfig.Movable, DisplayScale.ScaleSize(11, 14), DisplayScale.ScaleSize(20, 20))
                        ' A new panel gets a single frame row of size sz; an existing one has its
                        ' frames cleared so the icons can be redrawn onto the same bitmaps.
                        If pan.GetImage(ImageSlot.Normal) Is Nothing Then
                            pan.CreateFrames(1, sz)
                        Else
                            pan.ClearFrames()
                        End If

                        Using g = Graphics.FromImage(pan.GetImage(ImageSlot.Normal))
                            ArtworkIcons.DrawPlayIcon(g, sz, sY, defColor1, gradientCol1)
                        End Using
                        Using g = Graphics.FromImage(pan.GetImage(ImageSlot.Hover))
                            ArtworkIcons.DrawPlayIcon(g, sz, sY, SkinColors.PanelStyle.ButtonStates.Hover.AccentColor, gradientCol1)
                        End Using
                        ' Pressed images use gradientCol2 while normal and hover use gradientCol1,
                        ' so the gradient differs visibly when the button is pressed.
                        Using g = Graphics.FromImage(pan.GetImage(ImageSlot.Pressed))
                            ArtworkIcons.DrawPlayIcon(g, sz, sY, defColor3, gradientCol2)
                        End Using

                    Case 2
                        Dim sz As Size = DisplayScale.ScaleSize(35, 34)    'Actual size of image
                        Dim sY = If(DisplayConfig.Movable, DisplayScale.ScaleSize(18, 20), DisplayScale.ScaleSize(22, 22))
                        If pan.GetImage(ImageSlot.Normal) Is Nothing Then
                            pan.CreateFrames(2, sz)
                        Else
                            pan.ClearFrames()
                        End If

                        Using g = Graphics.FromImage(pan.GetImageAt(0, ImageSlot.Normal))
                            ' The last argument turns on the fuller arrow style unless
                            ' SimpleButtons is set.
                            ArtworkIcons.DrawArrow(g, sz, sY, defColor1, gradientCol1, Not SettingsHub.PlayerControlSettings.SimpleButtons)
                        End Using
                        Using g = Graphics.FromImage(pan.GetImageAt(0, ImageSlot.Hover))
                            ArtworkIcons.DrawArrow(g, sz, sY, SkinColors.PanelStyle.ButtonStates.Hover.AccentColor, gradientCol1, Not SettingsHub.PlayerControlSettings.SimpleButtons)
                        End Using
                        Using g = Graphics.FromImage(pan.GetImageAt(0, ImageSlot.Pressed))
                            ArtworkIcons.DrawArrow(g, sz, sY, defColor3, gradientCol2, Not SettingsHub.PlayerControlSettings.SimpleButtons)
                        End Using

                        ' The pause icon area is always 22×22 before scaling, whatever the Movable
                        ' setting, unlike the arrow drawn in row 0 just above.
                        Dim sY2 = DisplayScale.ScaleSize(22, 22)
                        Using g = Graphics.FromImage(pan.GetImageAt(1, ImageSlot.Normal))
                            ArtworkIcons.DrawPauseIcon(g, sz, sY2, defColor1, gradientCol1)
                        End Using
                        Using g = Graphics.FromImage(pan.GetImageAt(1, ImageSlot.Hover))
                            ArtworkIcons.DrawPauseIcon(g, sz, sY2, SkinColors.PanelStyle.ButtonStates.Hover.AccentColor, gradientCol1)
                        End Using
                        Using g = Graphics.FromImage(pan.GetImageAt(1, ImageSlot.Pressed))
                            ArtworkIcons.DrawPauseIcon(g, sz, sY2, defColor3, gradientCol2)
                        End Using

                    Case 3
                        'Next track
                        Dim sz As Size = DisplayScale.ScaleSize(32, 28)    'Actual size of image
                        Dim sY = If(DisplayConfig.Movable, DisplayScale.ScaleSize(11, 14), DisplayScale.ScaleSize(20, 20))
                        If pan.GetImage(ImageSlot.Normal) Is Nothing Then
                            pan.CreateFrames(1, sz)
                        Else
                            pan.ClearFrames()
                        End If

                        Using g = Graphics.FromImage(pan.GetImage(ImageSlot.Normal))
                            ArtworkIcons.DrawRotatedPlayIcon(g, sz, sY, defColor1, gradientCol1)
                        End Using
                        Using g = Graphics.FromImage(pan.GetImage(ImageSlot.Hover))
                            ArtworkIcons.DrawRotatedPlayIcon(g, sz, sY, SkinColors.PanelStyle.ButtonStates.Hover.AccentColor, gradientCol1)
                        End Using
                        Using g = Graphics.FromImage(pan.GetImage(ImageSlot.Pressed))
                            ArtworkIcons.DrawRotatedPlayIcon(g, sz, sY, defColor3, gradientCol2)
                        End Using

                    Case 4  'Stop track
                        ' Unlike slots 1–3, the stop button is drawn only when it has no image
                        ' yet; an existing stop image is neither cleared nor recoloured.
                        If pan.GetImage(ImageSlot.Normal) Is Nothing Then
                            Dim sz = DisplayScale.ScaleSize(32, 28)    'Actual size of image
                            Dim sY = DisplayScale.ScaleSize(20, 20)
                            pan.CreateFrames(1, sz)
                            Using g = Graphics.FromImage(pan.GetImage(ImageSlot.Normal))
                                ArtworkIcons.DrawSquareIcon(g, sz, sY, defColor1)
                            End Using
                            Using g = Graphics.FromImage(pan.GetImage(ImageSlot.Hover))
                                ArtworkIcons.DrawSquareIcon(g, sz, sY, SkinColors.PanelStyle.ButtonStates.Hover.AccentColor)
                            End Using
                            Using g = Graphics.FromImage(pan.GetImage(ImageSlot.Pressed))
                                ArtworkIcons.DrawSquareIcon(g, sz, sY, defColor3)
                            End Using
                        End If

                    Case 5 'Tracks progressbar
                        If pan.GetImage(ImageSlot.Normal) Is Nothing Then
                            ' Two frame rows hold the check bitmap with its second argument True
                            ' and then False, both in the progress fill colour.
                            pan.SetFrames(New Bitmap()() {New Bitmap() {ArtworkIcons.CreateCheckBitmap(defColor4, True, False)}, New Bitmap() {ArtworkIcons.CreateCheckBitmap(defColor4, False, False)}})
                        End If

                    Case 6   'Headline background
                        If pan.GetImage(ImageSlot.Normal) Is Nothing Then
                            ' At scale 1 this is 70×9 with row 4 filled when Movable, or 70×8 with
                            ' rows 3–4 filled otherwise. The rectangle is scaled by the same table
                            ' as the bitmap.
                            Dim backBm As New Bitmap(DisplayScale.ScaleTable(70), DisplayScale.ScaleTable(If(DisplayConfig.Movable, 9, 8)), PixelFormat.Format32bppPArgb)
                            Using g = Graphics.FromImage(backBm)
                                Using b = New SolidBrush(defColor5)
                                    g.FillRectangle(b, DisplayScale.ScaleRectangle(New Rectangle(0, If(DisplayConfig.Movable, 4, 3), 70, If(DisplayConfig.Movable, 1, 2))))
                                End Using
                            End Using
                            pan.SetFrame(0, New Bitmap() {backBm})
                        End If

                    Case 7
                        ' The separator has no Nothing check, so it is recreated on every pass
                        ' that reaches this slot. It is 4×9 when Movable and 5×8 otherwise before
                        ' scaling.
                        Dim backBm As New Bitmap(DisplayScale.ScaleTable(If(DisplayConfig.Movable, 4, 5)), DisplayScale.ScaleTable(If(DisplayConfig.Movable, 9, 8)), PixelFormat.Format32bppPArgb)
                        Using g = Graphics.FromImage(backBm)
                            ' The separator accent is preferred; otherwise a 0.9 blend of the
                            ' progress fill and headline line colours is used.
                            g.Clear(If(Not SkinColors.PanelStyle.Separator.AccentColor.IsEmpty, SkinColors.PanelStyle.Separator.AccentColor, ColorScheme.Blend(defColor4, defColor5, 0.9)))
                        End Using
                        pan.SetFrame(0, New Bitmap() {backBm})

                    Case 8
                        If pan.GetImage(ImageSlot.Normal) Is Nothing Then
                            'Empty. For displaying BackColor only.
                            Dim backBm As New Bitmap(1, 1, PixelFormat.Format32bppPArgb)
                            Dim backBmMouseOver As New Bitmap(1, 1, PixelFormat.Format32bppPArgb)
                            Dim backBmClicked As New Bitmap(1, 1, PixelFormat.Format32bppPArgb)
                            ' Each row repeats one 1×1 bitmap in all three state positions, so the
                            ' panel has frames to index without any visible content.
                            pan.SetFrames(New Bitmap()() {New Bitmap() {backBm, backBm, backBm},
                                                          New Bitmap() {backBmMouseOver, backBmMouseOver, backBmMouseOver},
                                                          New Bitmap() {backBmClicked, backBmClicked, backBmClicked}})
                        End If

                    Case 12 'Headline
                        ' In a dark layout the resource is copied unchanged. Otherwise it is
                        ' recoloured with the title accent, or with the active text accent when
                        ' the title accent is empty.
                        Dim backBm = If(IconResources.IsDarkLayout, ImageLoader.CopyImage(IconResources.LastFmNotLoveAlias), ImageLoader.CopyImage(IconResources.LastFmNotLoveAlias, If(Not SkinColors.PanelStyle.Title.AccentColor.IsEmpty, SkinColors.PanelStyle.Title.AccentColor, SkinColors.PanelStyle.TextStates.Active.AccentColor)))   'Title color
                        Dim headlineBetweenBackPic = ImageLoader.CopyImage(IconResources.LastFmLoveIcon)
                        Dim headlineHighlightBackPic = ImageLoader.CopyImage(headlineBetweenBackPic)
                        ImageLoader.CopyImage(IconResources.LastFmNotBanIcon, SkinColors.PanelStyle.ButtonStates.Hover.AccentColor).Dispose()
                        Dim headlineTextHoverBackPic = ImageLoader.CopyImage(IconResources.LastFmBanIcon)
                        ImageLoader.CopyImage(headlineTextHoverBackPic).Dispose()
                        ' The headline is rebuilt whenever it gets here. Row 0 uses the highlight
                        ' copy only in its middle position, and rows 1 and 2 repeat one bitmap
                        ' across all three positions.
                        LayoutPanels(i).SetFrames(New Bitmap()() {New Bitmap() {backBm, headlineHighlightBackPic, backBm},
                                                                  New Bitmap() {headlineBetweenBackPic, headlineBetweenBackPic, headlineBetweenBackPic},
                                                                  New Bitmap() {headlineTextHoverBackPic, headlineTextHoverBackPic, headlineTextHoverBackPic}})

                    Case 15
                        Dim fillColor As Color
                        ' Only the SlimMiddle style uses the slim seek bar colour; when that is
                        ' empty, it falls back to a 0.66 blend of the seek bar and track back
                        ' colours.
                        If ordinaryShapes <> VisualiserStyle.SlimMiddle Then
                            fillColor = SkinColors.PanelStyle.SeekBar.BackColor
                        ElseIf Not SkinColors.PanelStyle.SlimSeekBar.BackColor.IsEmpty Then
                            fillColor = SkinColors.PanelStyle.SlimSeekBar.BackColor
                        Else
                            fillColor = ColorScheme.Blend(SkinColors.PanelStyle.SeekBar.BackColor, SkinColors.PanelStyle.Track.BackColor, 0.66)
                        End If
                        Dim playedColor = SkinColors.PanelStyle.SeekBar.BorderColor
                        ' The bar is 5 scaled pixels tall unless ThickProgressBar is on and the
                        ' style is not Hidden, in which case it is 8. For example, a thick bar at
                        ' scale 1 gives bitmaps 8 pixels high.
                        Dim barHeight = If(Not SettingsHub.PlayerControlSettings.ThickProgressBar OrElse ordinaryShapes = VisualiserStyle.Hidden, DisplayScale.ScaleTable(5), DisplayScale.ScaleTable(8))
                        ' Fills start at barTop, which is 0 with simple buttons or a fixed layout,
                        ' otherwise 1, or 2 for SlimMiddle. The rectangles run past the bottom
                        ' edge, so everything from barTop down is painted.
                        Dim barTop = DisplayScale.ScaleTable(If(SettingsHub.PlayerControlSettings.SimpleButtons OrElse Not DisplayConfig.Movable, 0, If(ordinaryShapes <> VisualiserStyle.SlimMiddle, 1, 2)))
                        Using linePen = New Pen(If(SkinColors.PanelStyle.SeekBarLine.IsEmpty, SkinColors.PanelStyle.Background.BorderColor, SkinColors.PanelStyle.SeekBarLine))
                            ' The remaining and played pieces are 5 and 3 pixels wide before
                            ' scaling is applied to them; the thumb is 9 scaled pixels wide. The
                            ' three pieces become frame rows 0, 1 and 2 at the end of this case.
                            Dim remainingBm As New Bitmap(5, barHeight, PixelFormat.Format32bppArgb)
                            Dim playedBm As New Bitmap(3, barHeight, PixelFormat.Format32bppArgb)
                            Using g = Graphics.FromImage(playedBm)
                                Using b = New SolidBrush(playedColor)
                                    g.FillRectangle(b, New Rectangle(0, barTop, playedBm.Width, playedBm.Height))
                                End Using
                                If CInt(ordinaryShapes) = 0 Then g.DrawLine(linePen, 0, 0, 2, 0)
                            End Using
                            Dim thumbBm As New Bitmap(DisplayScale.ScaleTable(9), barHeight, PixelFormat.Format32bppArgb)
                            Using g = Graphics.FromImage(thumbBm)
                                ' The thumb uses its own accent when the skin has one, and the
                                ' played colour otherwise.
                                Using b = New SolidBrush(If(SkinColors.PanelStyle.SeekBarThumb.AccentColor.IsEmpty, playedColor, SkinColors.PanelStyle.SeekBarThumb.AccentColor))
                                    g.FillRectangle(b, New Rectangle(0, barTop, thumbBm.Width, thumbBm.Height))
                                End Using
                                If CInt(ordinaryShapes) = 0 Then g.DrawLine(linePen, 0, 0, DisplayScale.ScaleTable(9), 0)
                            End Using
                            Using g = Graphics.FromImage(remainingBm)
                                Using b = New SolidBrush(fillColor)
                                    g.FillRectangle(b, New Rectangle(0, barTop, remainingBm.Width, remainingBm.Height))
                                End Using
                                ' The remaining piece is drawn last because SlimAbove changes the
                                ' pen colour here. The played and thumb bitmaps have already used
                                ' the unblended colour by this point.
                                Select Case ordinaryShapes
                                    Case VisualiserStyle.SlimAbove
                                        linePen.Color = ColorScheme.Blend(linePen.Color, fillColor, 0.55)
                                        g.DrawLine(linePen, 0, 0, 5, 0)
                                    Case VisualiserStyle.SlimBelow
                                        g.DrawLine(linePen, 0, 0, 5, 0)
                                End Select
                            End Using
                            LayoutPanels(i).SetFrames(New Bitmap()() {New Bitmap() {remainingBm}, New Bitmap() {playedBm}, New Bitmap() {thumbBm}})
                        End Using

                    Case 16
                        If pan.GetImage(ImageSlot.Normal) Is Nothing Then
                            ' Row 0 holds the dots for the "off" state (defColor2 normal,
                            ' defColor3 pressed) and row 1 the "on" state (defColor1 normal,
                            ' defColor3 pressed).
                            pan.SetFrames(New Bitmap()() {New Bitmap() {ArtworkIcons.CreateDotsBitmap(False, defColor2), ArtworkIcons.CreateDotsBitmap(False, defColor3)},
                                                          New Bitmap() {ArtworkIcons.CreateDotsBitmap(True, defColor1), ArtworkIcons.CreateDotsBitmap(True, defColor3)}})
                        End If

                    Case 18
                        If pan.GetImage(ImageSlot.Normal) Is Nothing Then
                            ' Three rows follow the repeat modes Off, All and One. Each row has a
                            ' normal and a pressed bitmap, and Off uses defColor2 like the other
                            ' "off" icons.
                            pan.SetFrames(New Bitmap()() {New Bitmap() {ArtworkIcons.CreateIconBitmap(defColor2, RepeatMode.Off), ArtworkIcons.CreateIconBitmap(defColor3, RepeatMode.Off)},
                                                          New Bitmap() {ArtworkIcons.CreateIconBitmap(defColor1, RepeatMode.All), ArtworkIcons.CreateIconBitmap(defColor3, RepeatMode.All)},
                                                          New Bitmap() {ArtworkIcons.CreateIconBitmap(defColor1, RepeatMode.One), ArtworkIcons.CreateIconBitmap(defColor3, RepeatMode.One)}})
                        End If

                    Case 17
                        If pan.GetImage(ImageSlot.Normal) Is Nothing Then
                            ' Recolor is applied to the shared icon resource itself, and the
                            ' frames below refer to that resource directly; only the pressed arrow
                            ' is a recoloured copy.
                            ImageLoader.Recolor(IconResources.ScrollArrowIcon, defColor2)
                            If DisplayConfig.Movable Then ImageLoader.Recolor(IconResources.ScrollArrowAltIcon, defColor2)
                            pan.SetFrames(New Bitmap()() {New Bitmap() {IconResources.ScrollArrowIcon, ImageLoader.CopyImage(IconResources.ScrollArrowIcon, defColor3)},
                                                          New Bitmap() {IconResources.ScrollTrackIcon},
                                                          New Bitmap() {IconResources.ScrollArrowAltIcon}})
                        End If

                    Case 19   'Time
                        If pan.GetImage(ImageSlot.Normal) Is Nothing Then
                            ' Rows 0 and 1 are skip bitmaps for the False and True states, and row
                            ' 2 is the volume icon, each with a normal and a pressed colour.
                            pan.SetFrames(New Bitmap()() {New Bitmap() {ArtworkIcons.CreateSkipBitmap(False, defColor2), ArtworkIcons.CreateSkipBitmap(False, defColor3)},
                                                          New Bitmap() {ArtworkIcons.CreateSkipBitmap(True, defColor1), ArtworkIcons.CreateSkipBitmap(True, defColor3)},
                                                          New Bitmap() {ArtworkIcons.CreateVolumeBitmap(defColor1), ArtworkIcons.CreateVolumeBitmap(defColor3)}})

                        End If
                End Select
            End If
        Next

        'Perform the check, at what height headline does not shift
        pan = LayoutPanels(12)

        ' The scan finds the first and last rows of the headline's first frame that contain any
        ' non-transparent pixel. For example, in a 20-pixel image with ink on rows 3 to 16,
        ' BarBounds(0) is 3 and BarBounds(1) is 16.
        If Not CompactLayout Then
            With pan.GetFrame(0)(0)
                Dim test_y = 0, test_ex = 1
                Do While True
                    For x = 0 To .Width - 1
                        If .GetPixel(x, test_y).A <> 0 Then
                            If test_ex = 1 Then
                                BarBounds(0) = test_y
                                ' After the top edge is found, test_y jumps to Height and the step
                                ' becomes -1, so the next row tested is Height-1 and the scan
                                ' moves upward.
                                test_y = .Height
                                test_ex = -1
                                Exit For
                            ElseIf test_ex = -1 Then
                                BarBounds(1) = test_y
                                test_ex = 0
                                Exit For
                            End If

                        End If
                    Next
                    ' A step of 0 means both edges are found; otherwise the row moves by the
                    ' current step, which is +1 for the top search and -1 for the bottom search.
                    If test_ex = 0 Then Exit Do
                    test_y += test_ex
                Loop
            End With
        End If

        ' A headline with only two frame rows is extended to four, keeping the first two and
        ' adding rows built from the ban icons. Case 12 sets three rows, so panels drawn there
        ' skip this.
        If pan.GetFrameCount() = 2 Then
            Dim defHeadlineIcon = ImageLoader.CopyImage(IconResources.LastFmNotBanIcon)
            Dim headlineIcon = ImageLoader.CopyImage(IconResources.LastFmBanHoverIcon)

            Dim headlineHoverBackPic = ImageLoader.CopyImage(IconResources.LastFmBanIcon)

            pan.SetFrames(New Bitmap()() {pan.GetFrame(0), pan.GetFrame(1), New Bitmap() {defHeadlineIcon, headlineIcon, defHeadlineIcon}, New Bitmap() {headlineHoverBackPic, headlineHoverBackPic, headlineHoverBackPic}})
        End If

        'Manual drawing
        If CompactLayout Then
            ' The mode used now is recorded so that the comparison at the start of the loop can
            ' detect the next change. SetPanelPositions then places the freshly drawn compact
            ' panels for this height and mode.
            _hasLoadedBackground = forceManualDraw
            SetPanelPositions(heightOffset, forceManualDraw)
        End If

        ' While this flag stays set, later calls skip redrawing icons over frozen frames.
        _hasLoadedOverlay = True
    End Sub

End Class
