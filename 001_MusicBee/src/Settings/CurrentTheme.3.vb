' Builds the images and placement rules for the player panel's controls from the current skin and
' colour settings, and stores them in the shared ControlElements array, which is indexed by
' SkinElementType. SetPlayerPanelElements works in fixed steps. It picks the progress bar type and
' the icon and metro-button colours, then builds or reuses the panel background in slot 0. Next it
' walks every later slot to create, recolour or scale each control. Last, for custom skins it
' measures the love icon's opaque rows, and for the standard layout it calls
' ResetElementReplacementRules, which sets replacement location rules for the spectrum, love and
' rating elements.
Imports System.Drawing.Imaging
Imports ObvaTo.Windows

Namespace Settings
    Partial Friend Class CurrentTheme
        ' for use by display

        ''' <summary>
        ''' The player panel last laid out is the compact player's: the layout takes the compact
        ''' player's progress bar type, rating and visualiser in place of the main player's.
        ''' </summary>
        Public Shared CompactPlayerLayout As Boolean

        ''' <summary>
        ''' Rebuilds every player control element for the current theme and can be called again on
        ''' each layout. panelHeightAdjustment is added to PlayerPanelHeight wherever the background
        ''' height or a position depends on it. Custom skin images are recoloured and scaled only
        ''' while customSkinScaled is False, and the method sets that flag at its end, so a later
        ''' call leaves already scaled skin images alone.
        ''' </summary>
        Public Shared Sub SetPlayerPanelElements(panelHeightAdjustment As Integer, trackDetailFontHeight As Integer)
            ' The font height is kept in the shared field so that other layout code in the class
            ' can read the value from the last call.
            CurrentTheme.trackDetailFontHeight = trackDetailFontHeight
            Dim e As SkinElement
            e = ControlElements(0)
            ' Slot 0 is the panel background. A skin without a default background image gets the
            ' standard, generated layout. The skin's own image is the source image: the generated
            ' strip below fills only the working image.
            IsStandardPlayerLayout =
                e Is Nothing OrElse e.SourceImages(0)(SkinElementState.Default) Is Nothing
            ' Uses the same choice as ResetElementReplacementRules: the compact player's bar type
            ' when CompactPlayerLayout is set, otherwise the main player's effective type.
            Dim barType = If(CompactPlayerLayout, PanelConfiguration.CompactPlayer.ProgressBarType, PanelConfiguration.MainPlayer.EffectiveProgressBarType)
            ' Icon colour for the "on" images of the toggle buttons. It falls back to the default
            ' control fore colour when no SettingActive colour is set.
            Dim iconColor As Color = Colors.Player.Control.Default.ForeColor
            If Not Colors.Player.SettingActive.IsEmpty Then iconColor = Colors.Player.SettingActive
            Dim disabledIconColor As Color = Colors.Player.Control.Disabled.ForeColor
            ' Both metro colours start as new, empty ColorElements. They stay empty unless the
            ' checks below fill them, and the drawing calls below receive them either way.
            Dim metroButtonDefault As New ColorElement
            Dim metroButtonHighlight As New ColorElement
            ' Metro button colours apply only to the WaveBar and SlimMiddle bar types, and only
            ' when UseMetroButtons is on.
            If barType = ProgressBarType.WaveBar OrElse barType = ProgressBarType.SlimMiddle Then
                If PanelConfiguration.MainPlayer.UseMetroButtons Then
                    ' When the player is docked in the top pane, the top-flat colours are tried
                    ' first. If those have neither a back nor a border colour, the plain flat
                    ' colours are used instead.
                    If LayoutConfiguration.MainPlayerDock = WindowDock.TopPane Then
                        metroButtonDefault = Colors.PlayerTopFlat.MetroButtonDefault
                        metroButtonHighlight = Colors.PlayerTopFlat.MetroButtonHighlight
                    End If
                    If metroButtonDefault.BackColor.IsEmpty AndAlso metroButtonDefault.BorderColor.IsEmpty Then
                        metroButtonDefault = Colors.PlayerFlat.MetroButtonDefault
                        metroButtonHighlight = Colors.PlayerFlat.MetroButtonHighlight
                        ' If the flat palette gives no border, the disabled fore colour becomes
                        ' the border for both default and highlight, so the two states keep the
                        ' same outline.
                        If metroButtonDefault.BorderColor.IsEmpty Then
                            metroButtonDefault.BorderColor = Colors.Player.Control.Disabled.ForeColor
                            metroButtonHighlight.BorderColor = metroButtonDefault.BorderColor
                        End If
                    End If
                End If
            End If
            ' The speaker colour falls back to a GetMidColor blend of the default and disabled
            ' control fore colours, weighted 0.85, when the theme sets no speaker colour.
            Dim speakerColor As Color = If(Not Colors.Player.Speaker.ForeColor.IsEmpty, Colors.Player.Speaker.ForeColor, ColorElement.GetMidColor(Colors.Player.Control.Default.ForeColor, Colors.Player.Control.Disabled.ForeColor, 0.85))
            ' The slide bar colour falls back to a GetMidColor blend of the disabled fore colour
            ' and the panel back colour, weighted 0.5. The volume button fallback below mixes this
            ' value with the speaker colour.
            Dim volumeSlideBarColor As Color = If(Not Colors.Player.VolumeSlideBar.ForeColor.IsEmpty, Colors.Player.VolumeSlideBar.ForeColor, ColorElement.GetMidColor(Colors.Player.Control.Disabled.ForeColor, Colors.Player.Background.BackColor, 0.5))
            If IsStandardPlayerLayout Then
                ' When the skin has no background element at all, a Panel element is made here. It
                ' is anchored left and top at offset 0 to the Panel and holds one image set whose
                ' three state slots start empty.
                If e Is Nothing Then
                    Dim rules(3) As SkinElementLocationRule
                    rules(0) = New SkinElementLocationRule(SkinElementAnchor.Left, 0, SkinElementType.Panel)
                    rules(1) = New SkinElementLocationRule(SkinElementAnchor.Top, 0, SkinElementType.Panel)
                    ' Only the first two of the four rules are real anchors. The last two are
                    ' given RelativeTo None.
                    rules(2).RelativeTo = SkinElementType.None
                    rules(3).RelativeTo = SkinElementType.None
                    e = New SkinElement(
                        SkinElementType.Panel,
                        rules,
                        New Bitmap()() {New Bitmap(2) {}},
                        SkinElementType.Panel, False, 0, 0, False, False)
                End If
                ' Worked example: with PlayerPanelHeight 80 and an adjustment of -6, h is 74, so
                ' the background is a 1 by 74 pixel strip that the panel stretches across its
                ' width.
                Dim h = PlayerPanelHeight + panelHeightAdjustment
                Dim img = e.Images(SkinElementState.Default)
                ' An existing strip is reused when its height already matches. Otherwise it is
                ' disposed and a new one is made at the new height, so repeated layouts don't pile
                ' up bitmaps.
                If img Is Nothing Then
                    img = New Bitmap(1, h, PixelFormat.Format32bppPArgb)
                Else
                    If img.Height <> h Then
                        img.Dispose()
                        img = New Bitmap(1, h, PixelFormat.Format32bppPArgb)
                    End If
                End If
                Using gx = Graphics.FromImage(img)
                    ' The whole strip is repainted on each call, even when the bitmap is reused,
                    ' so a colour change takes effect without a new bitmap.
                    Colors.Player.Background.FillRectangle(gx, New Rectangle(0, 0, 1, h))
                End Using
                e.Images(SkinElementState.Default) = img
                ' Writes the element back, because a newly made element exists only in the local
                ' variable until this line.
                ControlElements(0) = e
            Else
                ' For a custom skin the skin's own background and progress bar images are
                ' stretched instead of generating a strip.
                StretchCustomBackground(panelHeightAdjustment)
                StretchProgressBar()
            End If
            ' Slot 0, the background, was handled above. Each later index is also a
            ' SkinElementType value, which is why the Case labels below cast the types to Integer.
            For i = 1 To ControlElements.Length - 1
                e = ControlElements(i)
                ' An empty slot gets a generated element from SetPlayerElementLayout. Such an
                ' element then goes through the image generation below only if it has no default
                ' image or the layout is the standard one.
                If e Is Nothing Then
                    e = SetPlayerElementLayout(i, panelHeightAdjustment, trackDetailFontHeight)
                Else
                    ' Skin images are reworked only for a custom skin that hasn't been scaled yet.
                    ' The track info panel and progress bar are left exactly as the skin supplies
                    ' them.
                    If Not IsStandardPlayerLayout AndAlso Not customSkinScaled Then
                        Select Case e.Id
                            Case SkinElementType.TrackInfoPanel, SkinElementType.ProgressBar
                            Case Else
                                ' For buttons flagged to draw their icon, each state image is made
                                ' by copying the skin's first source image as a backdrop and
                                ' drawing the generated icon over it. The state indices used are 0
                                ' for default colour, 1 for highlight and 2 for disabled.
                                If e.DrawButtonIcon Then
                                    Dim imgSrc = e.SourceImages(0)(0)
                                    Dim imgRect = New Rectangle(New Point(0, 0), imgSrc.Size)
                                    Dim imgSize As Size
                                    Select Case e.Id
                                        Case SkinElementType.PrevTrackButton
                                            imgSize = New Size(20, 20)
                                            ' One image set holds previous. The play/pause button
                                            ' below creates two sets: set 0 is drawn as play and
                                            ' set 1 as pause.
                                            e.CreateImages(1, imgSrc.Size)
                                            Using dc = Graphics.FromImage(e.Images(0)(0))
                                                dc.DrawImage(imgSrc, imgRect)
                                                ImageGenerator.DrawPlayPreviousButton(dc, imgSrc.Size, imgSize, Colors.Player.Control.Default.ForeColor, Nothing)
                                            End Using
                                            Using dc = Graphics.FromImage(e.Images(0)(2))
                                                dc.DrawImage(imgSrc, imgRect)
                                                ImageGenerator.DrawPlayPreviousButton(dc, imgSrc.Size, imgSize, Colors.Player.Control.Disabled.ForeColor, Nothing)
                                            End Using
                                            Using dc = Graphics.FromImage(e.Images(0)(1))
                                                dc.DrawImage(imgSrc, imgRect)
                                                ImageGenerator.DrawPlayPreviousButton(dc, imgSrc.Size, imgSize, Colors.Player.Control.Highlight.ForeColor, Nothing)
                                            End Using
                                        Case SkinElementType.PlayPauseButton
                                            e.CreateImages(2, imgSrc.Size)
                                            imgSize = New Size(20, 20)
                                            Using dc = Graphics.FromImage(e.Images(0)(0))
                                                dc.DrawImage(imgSrc, imgRect)
                                                ImageGenerator.DrawPlayButton(dc, imgSrc.Size, imgSize, Colors.Player.Control.Default.ForeColor, Nothing)
                                            End Using
                                            Using dc = Graphics.FromImage(e.Images(0)(2))
                                                dc.DrawImage(imgSrc, imgRect)
                                                ImageGenerator.DrawPlayButton(dc, imgSrc.Size, imgSize, Colors.Player.Control.Disabled.ForeColor, Nothing)
                                            End Using
                                            Using dc = Graphics.FromImage(e.Images(0)(1))
                                                dc.DrawImage(imgSrc, imgRect)
                                                ImageGenerator.DrawPlayButton(dc, imgSrc.Size, imgSize, Colors.Player.Control.Highlight.ForeColor, Nothing)
                                            End Using
                                            Using dc = Graphics.FromImage(e.Images(1)(0))
                                                dc.DrawImage(imgSrc, imgRect)
                                                ImageGenerator.DrawPauseButton(dc, imgSrc.Size, imgSize, Colors.Player.Control.Default.ForeColor, Nothing)
                                            End Using
                                            Using dc = Graphics.FromImage(e.Images(1)(2))
                                                dc.DrawImage(imgSrc, imgRect)
                                                ImageGenerator.DrawPauseButton(dc, imgSrc.Size, imgSize, Colors.Player.Control.Disabled.ForeColor, Nothing)
                                            End Using
                                            Using dc = Graphics.FromImage(e.Images(1)(1))
                                                dc.DrawImage(imgSrc, imgRect)
                                                ImageGenerator.DrawPauseButton(dc, imgSrc.Size, imgSize, Colors.Player.Control.Highlight.ForeColor, Nothing)
                                            End Using
                                        Case SkinElementType.NextTrackButton
                                            imgSize = New Size(20, 20)
                                            e.CreateImages(1, imgSrc.Size)
                                            Using dc = Graphics.FromImage(e.Images(0)(0))
                                                dc.DrawImage(imgSrc, imgRect)
                                                ImageGenerator.DrawPlayNextButton(dc, imgSrc.Size, imgSize, Colors.Player.Control.Default.ForeColor, Nothing)
                                            End Using
                                            Using dc = Graphics.FromImage(e.Images(0)(2))
                                                dc.DrawImage(imgSrc, imgRect)
                                                ImageGenerator.DrawPlayNextButton(dc, imgSrc.Size, imgSize, Colors.Player.Control.Disabled.ForeColor, Nothing)
                                            End Using
                                            Using dc = Graphics.FromImage(e.Images(0)(1))
                                                dc.DrawImage(imgSrc, imgRect)
                                                ImageGenerator.DrawPlayNextButton(dc, imgSrc.Size, imgSize, Colors.Player.Control.Highlight.ForeColor, Nothing)
                                            End Using
                                        Case SkinElementType.StopTrackButton
                                            imgSize = New Size(20, 20)
                                            e.CreateImages(1, imgSrc.Size)
                                            Using dc = Graphics.FromImage(e.Images(0)(0))
                                                dc.DrawImage(imgSrc, imgRect)
                                                ImageGenerator.DrawPlayStopButton(dc, imgSrc.Size, imgSize, Colors.Player.Control.Default.ForeColor)
                                            End Using
                                            Using dc = Graphics.FromImage(e.Images(0)(2))
                                                dc.DrawImage(imgSrc, imgRect)
                                                ImageGenerator.DrawPlayStopButton(dc, imgSrc.Size, imgSize, Colors.Player.Control.Disabled.ForeColor)
                                            End Using
                                            Using dc = Graphics.FromImage(e.Images(0)(1))
                                                dc.DrawImage(imgSrc, imgRect)
                                                ImageGenerator.DrawPlayStopButton(dc, imgSrc.Size, imgSize, Colors.Player.Control.Highlight.ForeColor)
                                            End Using
                                    End Select
                                End If
                                ' Scaling is skipped for the volume button, whose size is set by
                                ' the slide bar drawing. The progress bar never reaches this line
                                ' because of the Case above.
                                If e.Id <> SkinElementType.VolumeButton AndAlso e.Id <> SkinElementType.ProgressBar Then e.ScaleImages()
                        End Select
                    End If
                End If
                ' Generated images are drawn for every control in the standard layout. In a custom
                ' layout they are drawn only for controls the skin left without a default image.
                If IsStandardPlayerLayout OrElse e.Images(SkinElementState.Default) Is Nothing Then
                    Select Case i
                        Case CType(SkinElementType.PrevTrackButton, Integer)
                            ' The previous button is 32 by 28 and its icon 20 by 20, both before
                            ' DPI scaling. Existing images are reset and drawn over rather than
                            ' recreated.
                            Dim imgSize = Display.GetDpiScaledSize(32, 28)
                            Dim iconSize = Display.GetDpiScaledSize(20, 20)
                            If e.Images(SkinElementState.Default) Is Nothing Then
                                e.CreateImages(1, imgSize)
                            Else
                                e.ResetImages()
                            End If
                            Using dc = Graphics.FromImage(e.Images(SkinElementState.Default))
                                ' Default and disabled states share the default metro colours.
                                ' Only the highlight state uses the highlight metro colours.
                                ImageGenerator.DrawPlayPreviousButton(dc, imgSize, iconSize, Colors.Player.Control.Default.ForeColor, metroButtonDefault)
                            End Using
                            Using dc = Graphics.FromImage(e.Images(SkinElementState.Disabled))
                                ImageGenerator.DrawPlayPreviousButton(dc, imgSize, iconSize, Colors.Player.Control.Disabled.ForeColor, metroButtonDefault)
                            End Using
                            Using dc = Graphics.FromImage(e.Images(SkinElementState.Highlight))
                                ImageGenerator.DrawPlayPreviousButton(dc, imgSize, iconSize, Colors.Player.Control.Highlight.ForeColor, metroButtonHighlight)
                            End Using
                        Case CType(SkinElementType.PlayPauseButton, Integer)
                            ' The play/pause button is larger than the other transport buttons, 35
                            ' by 34 with a 22 by 22 icon before scaling. Set 0 gets the play glyph
                            ' and set 1 the pause glyph, each in three states.
                            Dim imgSize = Display.GetDpiScaledSize(35, 34)
                            Dim iconSize = Display.GetDpiScaledSize(22, 22)
                            If e.Images(SkinElementState.Default) Is Nothing Then
                                e.CreateImages(2, imgSize)
                            Else
                                e.ResetImages()
                            End If
                            Using dc = Graphics.FromImage(e.Images(0, SkinElementState.Default))
                                ImageGenerator.DrawPlayButton(dc, imgSize, iconSize, Colors.Player.Control.Default.ForeColor, metroButtonDefault)
                            End Using
                            Using dc = Graphics.FromImage(e.Images(0, SkinElementState.Disabled))
                                ImageGenerator.DrawPlayButton(dc, imgSize, iconSize, Colors.Player.Control.Disabled.ForeColor, metroButtonDefault)
                            End Using
                            Using dc = Graphics.FromImage(e.Images(0, SkinElementState.Highlight))
                                ImageGenerator.DrawPlayButton(dc, imgSize, iconSize, Colors.Player.Control.Highlight.ForeColor, metroButtonHighlight)
                            End Using
                            iconSize = Display.GetDpiScaledSize(22, 22)
                            Using dc = Graphics.FromImage(e.Images(1, SkinElementState.Default))
                                ImageGenerator.DrawPauseButton(dc, imgSize, iconSize, Colors.Player.Control.Default.ForeColor, metroButtonDefault)
                            End Using
                            Using dc = Graphics.FromImage(e.Images(1, SkinElementState.Disabled))
                                ImageGenerator.DrawPauseButton(dc, imgSize, iconSize, Colors.Player.Control.Disabled.ForeColor, metroButtonDefault)
                            End Using
                            Using dc = Graphics.FromImage(e.Images(1, SkinElementState.Highlight))
                                ImageGenerator.DrawPauseButton(dc, imgSize, iconSize, Colors.Player.Control.Highlight.ForeColor, metroButtonHighlight)
                            End Using
                        Case CType(SkinElementType.NextTrackButton, Integer)
                            ' The next button uses the same sizes and state colours as the
                            ' previous button.
                            Dim imgSize = Display.GetDpiScaledSize(32, 28)
                            Dim iconSize = Display.GetDpiScaledSize(20, 20)
                            If e.Images(SkinElementState.Default) Is Nothing Then
                                e.CreateImages(1, imgSize)
                            Else
                                e.ResetImages()
                            End If
                            Using dc = Graphics.FromImage(e.Images(SkinElementState.Default))
                                ImageGenerator.DrawPlayNextButton(dc, imgSize, iconSize, Colors.Player.Control.Default.ForeColor, metroButtonDefault)
                            End Using
                            Using dc = Graphics.FromImage(e.Images(SkinElementState.Disabled))
                                ImageGenerator.DrawPlayNextButton(dc, imgSize, iconSize, Colors.Player.Control.Disabled.ForeColor, metroButtonDefault)
                            End Using
                            Using dc = Graphics.FromImage(e.Images(SkinElementState.Highlight))
                                ImageGenerator.DrawPlayNextButton(dc, imgSize, iconSize, Colors.Player.Control.Highlight.ForeColor, metroButtonHighlight)
                            End Using
                        Case CType(SkinElementType.StopTrackButton, Integer)
                            ' Unlike previous and next, a stop button that already has images
                            ' keeps them even in the standard layout. Stop icons are drawn without
                            ' metro colours.
                            If e.Images(SkinElementState.Default) IsNot Nothing Then Continue For
                            Dim imgSize = Display.GetDpiScaledSize(32, 28)
                            Dim iconSize = Display.GetDpiScaledSize(20, 20)
                            e.CreateImages(1, imgSize)
                            Using dc = Graphics.FromImage(e.Images(SkinElementState.Default))
                                ImageGenerator.DrawPlayStopButton(dc, imgSize, iconSize, Colors.Player.Control.Default.ForeColor)
                            End Using
                            Using dc = Graphics.FromImage(e.Images(SkinElementState.Disabled))
                                ImageGenerator.DrawPlayStopButton(dc, imgSize, iconSize, Colors.Player.Control.Disabled.ForeColor)
                            End Using
                            Using dc = Graphics.FromImage(e.Images(SkinElementState.Highlight))
                                ImageGenerator.DrawPlayStopButton(dc, imgSize, iconSize, Colors.Player.Control.Highlight.ForeColor)
                            End Using
                        ' The speaker gets two single-image sets, which differ only in the Boolean
                        ' passed to GetSpeakerIcon. The Continue For here and in the cases below
                        ' skips nothing further, since the Select is the last statement in the
                        ' loop.
                        Case CType(SkinElementType.Speaker, Integer)
                            If e.Images(SkinElementState.Default) Is Nothing Then _
                                e.SetImages(
                                    New Bitmap()() {
                                          New Bitmap() {
                                              ImageGenerator.GetSpeakerIcon(speakerColor, True, 1.33F)
                                          },
                                          New Bitmap() {
                                              ImageGenerator.GetSpeakerIcon(speakerColor, False, 1.33F)
                                          }
                                      })
                            Continue For
                        Case CType(SkinElementType.VolumeSlideBar, Integer)
                            ' The slide bar is 60 by 8 pixels before scaling. Only a 2 pixel band
                            ' starting at row 3 is filled, so the rest stays transparent around
                            ' the line.
                            If e.Images(SkinElementState.Default) Is Nothing Then
                                Dim img = New Bitmap(Display.DpiScaledPx(60), Display.DpiScaledPx(8), PixelFormat.Format32bppPArgb)
                                Using gx = Graphics.FromImage(img)
                                    Using b = New SolidBrush(volumeSlideBarColor)
                                        gx.FillRectangle(b, Display.GetDpiScaledRectangle(New Rectangle(0, 3, 60, 2)))
                                    End Using
                                End Using
                                e.SetImages(0, New Bitmap() {img})
                            End If
                            Continue For
                        ' The volume button is rebuilt on every pass through this branch, whether
                        ' or not it already has images. It is a solid 5 by 8 pixel block in the
                        ' theme colour, or else a 0.9 GetMidColor blend of the speaker and slide
                        ' bar colours.
                        Case CType(SkinElementType.VolumeButton, Integer)
                            Dim img = New Bitmap(Display.DpiScaledPx(5), Display.DpiScaledPx(8), PixelFormat.Format32bppPArgb)
                            Using gx = Graphics.FromImage(img)
                                gx.Clear(If(Not Colors.Player.VolumeButton.ForeColor.IsEmpty, Colors.Player.VolumeButton.ForeColor, ColorElement.GetMidColor(speakerColor, volumeSlideBarColor, 0.9)))
                            End Using
                            e.SetImages(0, New Bitmap() {img})
                            Continue For
                        Case CType(SkinElementType.CoverDisplayTrackPrevious, Integer)
                            ' Three 1 by 1 bitmaps fill the three sets, each bitmap shared by all
                            ' three states of its set, so the element has images in every state.
                            If e.Images(SkinElementState.Default) Is Nothing Then
                                Dim i1 = New Bitmap(1, 1, PixelFormat.Format32bppPArgb)
                                Dim i2 = New Bitmap(1, 1, PixelFormat.Format32bppPArgb)
                                Dim i3 = New Bitmap(1, 1, PixelFormat.Format32bppPArgb)
                                e.SetImages(
                                    New Bitmap()() {New Bitmap() {i1, i1, i1}, New Bitmap() {i2, i2, i2}, New Bitmap() {i3, i3, i3}})
                            End If
                            Continue For
                        Case CType(SkinElementType.TrackLove, Integer)
                            ' The "not loved" icon is cloned as-is when it is customised.
                            ' Otherwise it is recoloured to the love-rating colour, or to the star
                            ' rating lowlight colour when no love colour is set.
                            Dim loveOff = If(ImageGallery.PlayerLastFmNotLoveCustomised,
                                ImagingHelper.Clone(ImageGallery.PlayerLastFmNotLove),
                                ImagingHelper.RemapColors(ImageGallery.PlayerLastFmNotLove, If(Colors.Player.LoveRating.ForeColor.IsEmpty, Colors.Player.StarRating.Lowlight.ForeColor, Colors.Player.LoveRating.ForeColor), False))
                            Dim loveDefault = ImagingHelper.Clone(ImageGallery.PlayerLastFmLove)
                            Dim iconDisabled = ImagingHelper.Clone(loveDefault)
                            ImagingHelper.RemapColors(ImageGallery.LastFmNotBan, Colors.Player.Control.Disabled.ForeColor, False).Dispose()
                            Dim iconDeActive = ImagingHelper.Clone(ImageGallery.LastFmBan)
                            Dim iconActiveDisabled = ImagingHelper.Clone(iconDeActive)
                            ' The love element ends up with three sets. Set 0 is not loved (its
                            ' middle state is the loved icon clone), set 1 is loved in all states,
                            ' and set 2 is the ban icon in all states. The code writes to
                            ' ControlElements(i) directly, which is the same element as e here.
                            ControlElements(i).SetImages(
                                New Bitmap()() {New Bitmap() {loveOff, iconDisabled, loveOff}, New Bitmap() {loveDefault, loveDefault, loveDefault}, New Bitmap() {iconDeActive, iconDeActive, iconDeActive}})
                            Continue For
                        Case CType(SkinElementType.ProgressBar, Integer)
                            ' For SlimMiddle the body takes its own middle colour, or a 0.66
                            ' GetMidColor blend of the bar and display panel back colours. Every
                            ' other bar type uses the plain progress bar back colour.
                            Dim bodyColor = If(barType = ProgressBarType.SlimMiddle,
                                If(Not Colors.Player.ProgressBarMiddle.BackColor.IsEmpty, Colors.Player.ProgressBarMiddle.BackColor,
                                    ColorElement.GetMidColor(Colors.Player.ProgressBar.BackColor, Colors.Player.DisplayPanel.BackColor, 0.66)),
                                Colors.Player.ProgressBar.BackColor)
                            Dim borderColor = Colors.Player.ProgressBar.BorderColor
                            ' The bar is 8 pixels high (scaled) when EnlargeProgressBar is set and
                            ' 5 otherwise. All three pieces share this height.
                            Dim h = If(PanelConfiguration.MainPlayer.EnlargeProgressBar, Display.DpiScaledPx(8), Display.DpiScaledPx(5))
                            Using borderPen As New Pen(If(Colors.Player.ProgressBarBorder.IsEmpty, Colors.Player.Background.BorderColor, Colors.Player.ProgressBarBorder))
                                ' The body is a 5 pixel wide tile and the left cap is 3 wide, both
                                ' unscaled, while the button is 9 scaled pixels wide. For
                                ' SlimAbove each piece also gets a border-coloured line across its
                                ' top row.
                                Dim imageBody As New Bitmap(5, h, PixelFormat.Format32bppArgb)
                                Using g = Graphics.FromImage(imageBody)
                                    g.Clear(bodyColor)
                                    If barType = ProgressBarType.SlimAbove Then g.DrawLine(borderPen, 0, 0, 5, 0)
                                End Using
                                Dim imageLeft As New Bitmap(3, h, PixelFormat.Format32bppArgb)
                                Using g = Graphics.FromImage(imageLeft)
                                    g.Clear(borderColor)
                                    If barType = ProgressBarType.SlimAbove Then g.DrawLine(borderPen, 0, 0, 2, 0)
                                End Using
                                Dim imageBtn As New Bitmap(Display.DpiScaledPx(9), h, PixelFormat.Format32bppArgb)
                                Using g = Graphics.FromImage(imageBtn)
                                    g.Clear(If(Colors.Player.ProgressButton.ForeColor.IsEmpty, borderColor, Colors.Player.ProgressButton.ForeColor))
                                    If barType = ProgressBarType.SlimAbove Then g.DrawLine(borderPen, 0, 0, Display.DpiScaledPx(9), 0)
                                End Using
                                ' The set order body, left, button is the order in which the sets
                                ' are stored for the progress bar element.
                                ControlElements(i).SetImages(New Bitmap()() {New Bitmap() {imageBody}, New Bitmap() {imageLeft}, New Bitmap() {imageBtn}})
                            End Using
                            Continue For
                        Case CType(SkinElementType.EqualiserButton, Integer)
                            ' The equaliser has an off set in the disabled icon colour and an on
                            ' set in the active icon colour.
                            If e.Images(SkinElementState.Default) Is Nothing Then _
                                e.SetImages(
                                    New Bitmap()() {
                                          New Bitmap() {ImageGenerator.GetEqualiserButton(disabledIconColor)},
                                          New Bitmap() {ImageGenerator.GetEqualiserButton(iconColor)}
                                      })
                            Continue For
                        Case CType(SkinElementType.RepeatButton, Integer)
                            ' Repeat has three sets in mode order: None in the disabled colour,
                            ' then All and One in the icon colour.
                            If e.Images(SkinElementState.Default) Is Nothing Then _
                                e.SetImages(
                                    New Bitmap()() {
                                          New Bitmap() {ImageGenerator.GetRepeatButton(disabledIconColor, RepeatMode.None)},
                                          New Bitmap() {ImageGenerator.GetRepeatButton(iconColor, RepeatMode.All)},
                                          New Bitmap() {ImageGenerator.GetRepeatButton(iconColor, RepeatMode.One)}
                                      })
                            Continue For
                        Case CType(SkinElementType.LastFmAuthentication, Integer)
                            ' The login state sets are off, on and login failed, taken from the
                            ' image gallery after the off image is passed to RemapColors with the
                            ' disabled fore colour.
                            If e.Images(SkinElementState.Default) Is Nothing Then
                                ImagingHelper.RemapColors(ImageGallery.LastFmOff, Colors.Player.Control.Disabled.ForeColor, True)
                                e.SetImages(
                                    New Bitmap()() {New Bitmap() {ImageGallery.LastFmOff}, New Bitmap() {ImageGallery.LastFmOn}, New Bitmap() {ImageGallery.LastFmLoginFailed}})
                            End If
                            Continue For
                        Case CType(SkinElementType.ShuffleButton, Integer)
                            ' Shuffle's third set is the auto DJ icon, after the off and on
                            ' shuffle icons.
                            If e.Images(SkinElementState.Default) Is Nothing Then
                                e.SetImages(
                                    New Bitmap()() {
                                                  New Bitmap() {ImageGenerator.GetShuffleButton(disabledIconColor, False)},
                                                  New Bitmap() {ImageGenerator.GetShuffleButton(iconColor, True)},
                                                  New Bitmap() {ImageGenerator.GetAutoDjButton(iconColor)}
                                      })
                            End If
                    End Select
                End If
            Next
            ' Picks up the love element after the loop has given it images, for the two steps
            ' below.
            e = ControlElements(SkinElementType.TrackLove)
            ' For custom skins this finds the first and last rows of the love icon's first image
            ' that hold any non-transparent pixel, and stores them in TrackLoveTopBottom. The scan
            ' runs downward from row 0 until a hit, then jumps to Height-1 and runs upward.
            If Not IsStandardPlayerLayout Then
                Dim img = e.Images(0)(0)
                Dim lineIdx As Integer
                Dim arrayIdx = 0
                Dim incr = 1
                ' incr is 1 while searching for the top row, -1 while searching for the bottom
                ' row, and 0 once both rows are found. Example: a 16 row icon opaque on rows 2 to
                ' 13 gives TrackLoveTopBottom = {2, 13}.
                Do
                    For x = 0 To img.Width - 1
                        If img.GetPixel(x, lineIdx).A <> 0 Then
                            If incr = 1 Then
                                TrackLoveTopBottom(0) = lineIdx
                                ' Setting lineIdx to Height means the += incr at the end of this
                                ' pass moves it to Height-1, the bottom row, for the upward
                                ' search.
                                lineIdx = img.Height
                                incr = -1
                                Exit For
                            ElseIf incr <> 1 Then
                                TrackLoveTopBottom(1) = lineIdx
                                incr = 0
                                Exit For
                            End If
                        End If
                    Next
                    If incr = 0 Then Exit Do
                    lineIdx += incr
                Loop
            End If
            ' A love element with only two image sets is extended to four. Sets 0 and 1 are kept,
            ' and two sets are added, cut from the gallery's not-ban, bright not-ban and ban
            ' images, each cropped to a Display.IconSize square at the top-left.
            If e.ImageSetCount = 2 Then
                Dim disabledDefault = ImageGallery.LastFmNotBan.Clone(New Rectangle(0, 0, Display.IconSize, Display.IconSize), PixelFormat.Format32bppPArgb)
                Dim disabledLit = ImageGallery.LastFmNotBanBright.Clone(New Rectangle(0, 0, Display.IconSize, Display.IconSize), PixelFormat.Format32bppPArgb)
                Dim disabledBan = ImageGallery.LastFmBan.Clone(New Rectangle(0, 0, Display.IconSize, Display.IconSize), PixelFormat.Format32bppPArgb)
                e.SetImages(
                    New Bitmap()() {e.Images(0), e.Images(1), New Bitmap() {disabledDefault, disabledLit, disabledDefault}, New Bitmap() {disabledBan, disabledBan, disabledBan}})
            End If
            ' Replacement rules are computed only for the standard layout, after all elements
            ' exist, because the rules refer to other elements by type.
            If IsStandardPlayerLayout Then ResetElementReplacementRules(panelHeightAdjustment)
            customSkinScaled = True
        End Sub

        ''' <summary>
        ''' Sets shared location rules for the spectrum, love and rating elements according to the
        ''' bar type, which is chosen the same way as in SetPlayerPanelElements. The WaveBar case
        ''' and the default case chain love to rating, 60 scaled pixels apart. They differ in what
        ''' the rating sits against, the equaliser button or the speaker, and in the spectrum's
        ''' right inset, 9 scaled pixels or 0.
        ''' </summary>
        Private Shared Sub ResetElementReplacementRules(panelHeightAdjustment As Integer)
            Select Case If(CompactPlayerLayout, PanelConfiguration.CompactPlayer.ProgressBarType, PanelConfiguration.MainPlayer.EffectiveProgressBarType)
                Case ProgressBarType.SlimMiddle
                    SpectrumReplacement = New SkinElementLocationRule(SkinElementAnchor.Right, Display.DpiScaledPx(9), SkinElementType.Panel)
                    ' With SlimMiddle, love is placed from the left of the track info panel.
                    ' Example: if DpiScaledPx returns its input and GetFontScaledWidth(3) gives 3,
                    ' the offset is 20 + 3 - 22 = 1.
                    TrackLoveReplacement = New SkinElementLocationRule(
                        SkinElementAnchor.Left, Display.DpiScaledPx(2 + 18) + Display.GetFontScaledWidth(3) - Display.DpiScaledPx(22), SkinElementType.TrackInfoPanel)
                    ' With the album cover shown, the offset also moves past the cover, which is
                    ' as tall as the panel. With a panel height of 74 the offset from the example
                    ' above becomes 1 + 74 - 10 = 65.
                    If PanelConfiguration.MainPlayer.ShowAlbumCover Then TrackLoveReplacement.Offset += PlayerPanelHeight + panelHeightAdjustment - Display.DpiScaledPx(10)
                    ' In the SlimMiddle layout the rating follows love on its left, 10 scaled
                    ' pixels away, instead of being placed against another control on the right as
                    ' in the other cases.
                    TrackRatingReplacement = New SkinElementLocationRule(SkinElementAnchor.Left, Display.DpiScaledPx(10), SkinElementType.TrackLove)
                Case ProgressBarType.WaveBar
                    SpectrumReplacement = New SkinElementLocationRule(SkinElementAnchor.Right, Display.DpiScaledPx(9), SkinElementType.Panel)
                    TrackLoveReplacement = New SkinElementLocationRule(SkinElementAnchor.Right, -Display.DpiScaledPx(60), SkinElementType.TrackRating)
                    TrackRatingReplacement = New SkinElementLocationRule(SkinElementAnchor.Right, -Display.DpiScaledPx(60), SkinElementType.EqualiserButton)
                Case Else
                    SpectrumReplacement = New SkinElementLocationRule(SkinElementAnchor.Right, 0, SkinElementType.Panel)
                    TrackLoveReplacement = New SkinElementLocationRule(SkinElementAnchor.Right, -Display.DpiScaledPx(60), SkinElementType.TrackRating)
                    TrackRatingReplacement = New SkinElementLocationRule(SkinElementAnchor.Right, -Display.DpiScaledPx(60), SkinElementType.Speaker)
            End Select
        End Sub

    End Class
End Namespace
