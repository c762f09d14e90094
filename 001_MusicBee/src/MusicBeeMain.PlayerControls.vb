Partial Friend NotInheritable Class MusicBeeMain

    Partial Private NotInheritable Class MainPlayerControlsPanel

        ''' <summary>
        ''' The panel element that shows each theme element (CurrentTheme.ControlElements, indexed
        ''' by SkinElementType); None for a theme element the panel does not show by itself (the
        ''' volume button is the volume slider's button).
        ''' </summary>
        Private Shared ReadOnly elementOfSkinElement As ElementType() = {
            ElementType.Background, ElementType.PreviousTrackButton, ElementType.PlayPauseButton, ElementType.NextTrackButton, ElementType.StopTrackButton,
            ElementType.SpeakerIcon, ElementType.VolumeSlider, ElementType.None, ElementType.InformationPanelMiddle, ElementType.Visualiser,
            ElementType.None, ElementType.PlayingTrackText, ElementType.TrackLove, ElementType.TrackRating, ElementType.TrackPositionOnly,
            ElementType.ProgressBar, ElementType.EqualiserButton, ElementType.ScrobbleButton, ElementType.RepeatButton, ElementType.ShuffleButton,
            ElementType.None, ElementType.WaveBar, ElementType.None}

        ''' <summary>
        ''' Builds the theme's player elements for the panel's height (CurrentTheme.SetPlayerPanelElements)
        ''' and gives the panel elements their images, the bars their parts and the texts their font.
        ''' </summary>
        Public Overrides Sub Initialise()
            trackDetailFont = If(PanelConfiguration.MainPlayer.TrackTextFont, Fonts.Default)
            trackPositionFont = Fonts.Default
            trackPositionFg = CurrentTheme.Colors.Player.Control.Default.ForeColor
            ' The compact player's panel draws the options of the compact player's layout editor;
            ' the standard layout, once made, is made again for the player it is now laid out for.
            CurrentTheme.CompactPlayerLayout = TypeOf parent.Parent Is CompactPlayer
            trackTextPanel.SetConfiguration(trackPositionFg, MusicBee.Controls.MarqueeBackgroundType.Brush, trackDetailFont)
            If CurrentTheme.IsStandardPlayerLayout Then CurrentTheme.ResetPlayerPanelElements(parent.ClientSize.Height - CurrentTheme.PlayerPanelHeight, Display.GetFontHeight(trackDetailFont))
            CurrentTheme.SetPlayerPanelElements(parent.ClientSize.Height - CurrentTheme.PlayerPanelHeight, Display.GetFontHeight(trackDetailFont))
            Dim themeElements As SkinElement() = CurrentTheme.ControlElements
            controls(ElementType.Background).FillBrush = New TextureBrush(themeElements(SkinElementType.Panel).Images(SkinElementState.Default))
            ' The background lies under every element: it takes no clicks.
            controls(ElementType.Background).Enabled = False
            Dim bar As SkinElement = themeElements(SkinElementType.ProgressBar)
            ' The progress bar's image sets are its body, its played part and its button.
            controls(ElementType.ProgressBar).FillBrush = New TextureBrush(bar.Images(0)(0))
            progressBar.LeftFillBrush = New TextureBrush(bar.Images(1)(0))
            progressBar.Button = bar.Images(2)(0)
            volumeSlider.Button = themeElements(SkinElementType.VolumeButton).Images(0)(0)
            speakerIcons = New Bitmap()() {themeElements(SkinElementType.Speaker).Images(0), themeElements(SkinElementType.Speaker).Images(1)}
            trackLoveIcons = New Bitmap()() {themeElements(SkinElementType.TrackLove).Images(0), themeElements(SkinElementType.TrackLove).Images(1), themeElements(SkinElementType.TrackLove).Images(2)}
            For Each control As VirtualPanelControl In controls
                control.Visible = False
            Next
            For id As Integer = 0 To elementOfSkinElement.Length - 1
                If elementOfSkinElement(id) = ElementType.None OrElse themeElements(id) Is Nothing Then Continue For
                Dim control As VirtualPanelControl = controls(elementOfSkinElement(id))
                Select Case elementOfSkinElement(id)
                    Case ElementType.Background, ElementType.ProgressBar, ElementType.PlayingTrackText, ElementType.TrackPositionOnly
                        control.Visible = True
                    Case ElementType.TrackRating
                        control.Visible = If(CurrentTheme.CompactPlayerLayout, PanelConfiguration.CompactPlayer.PlayerShowTrackRating, PanelConfiguration.MainPlayer.ShowRating)
                    Case ElementType.TrackLove
                        control.Visible = If(CurrentTheme.CompactPlayerLayout, PanelConfiguration.CompactPlayer.PlayerShowLoveRating, PanelConfiguration.MainPlayer.ShowLoveRating)
                    Case ElementType.Visualiser
                        control.Visible = IsSpectrumShown()
                    Case ElementType.WaveBar
                        control.Visible = False
                    Case Else
                        ' A button or picture shows when the theme gives it an image.
                        control.Visible = themeElements(id).Images(SkinElementState.Default) IsNot Nothing
                        If control.Visible Then control.SourceImages = themeElements(id).Images(0)
                End Select
            Next
            If trackLoveIcons(lastLoveImageIndex) IsNot Nothing Then controls(ElementType.TrackLove).SourceImages = trackLoveIcons(lastLoveImageIndex)
            controls(ElementType.SpeakerIcon).SourceImages = speakerIcons(If(Media.Player.VolumeMute, 1, 0))
            If parent.IsHandleCreated OrElse Not Bounds.IsEmpty Then RefitControls()
            SetPanelButtonsState()
            RefreshPlayerPanel()
        End Sub

        ''' <summary>
        ''' Places every panel element where its theme element's rules put it in the panel's
        ''' bounds, then refits the background, the bars and the track text to those places.
        ''' </summary>
        Protected Overrides Sub RefitControls()
            If CurrentTheme.ControlElements(SkinElementType.Panel) IsNot Nothing AndAlso controls(ElementType.Background).FillBrush IsNot Nothing Then
                Dim placed(CurrentTheme.ControlElements.Length - 1, 1) As Boolean
                For id As Integer = 1 To elementOfSkinElement.Length - 1
                    If elementOfSkinElement(id) = ElementType.None OrElse CurrentTheme.ControlElements(id) Is Nothing Then Continue For
                    PlaceThemeElement(id, placed)
                    controls(elementOfSkinElement(id)).Bounds = CurrentTheme.ControlElements(id).Bounds
                Next
                controls(ElementType.Background).Bounds = Bounds
                ' The track text runs up to the first element shown in its way (the rating, the
                ' speaker), as far from it as from the track position; in a strip too narrow for
                ' it, an element that reaches over its start leaves it no room.
                Dim text As VirtualPanelControl = controls(ElementType.PlayingTrackText)
                For Each control As VirtualPanelControl In controls
                    If control.Visible AndAlso control IsNot text AndAlso control.Id <> ElementType.Background AndAlso control.Id <> ElementType.ProgressBar AndAlso control.Bounds.Right > text.Left AndAlso control.Left < text.Bounds.Right Then
                        text.Bounds.Width = Math.Max(0, control.Left - Display.DpiScaledPx(20) - text.Left)
                    End If
                Next
            End If
            MyBase.RefitControls()
        End Sub

        ''' <summary>
        ''' Sets the edges of a theme element from its layout rules: an edge is the named edge of
        ''' the element (or the panel) it is relative to, plus the offset. A centred rule centres
        ''' the element in the one it names, below (or right of) the offset. An edge without a
        ''' rule follows from the element's image size: to the right of (below) an edge placed
        ''' with a positive offset, to the left of (above) one placed with a negative offset.
        ''' Each axis is placed on its own (onlyAxis), so an element placed from another's
        ''' horizontal edge never reads that element's vertical edges before they are placed.
        ''' </summary>
        Private Sub PlaceThemeElement(id As Integer, placed As Boolean(,), Optional onlyAxis As Integer = -1)
            Dim element As SkinElement = CurrentTheme.ControlElements(id)
            For axis As Integer = 0 To 1
                If placed(id, axis) OrElse onlyAxis = 1 - axis Then Continue For
                placed(id, axis) = True
                Dim nearRule As SkinElementLocationRule = element.LayoutRules(axis)
                Dim farRule As SkinElementLocationRule = element.LayoutRules(axis + 2)
                Dim size As Integer = element.DefaultSize(CType(axis, SkinElementAnchor))
                If size = 0 AndAlso axis = 1 AndAlso id = SkinElementType.TrackText Then size = Display.GetFontHeight(trackDetailFont)
                Dim nearEdge, farEdge As Integer
                If nearRule.Anchor = SkinElementAnchor.HorizontalCenter OrElse nearRule.Anchor = SkinElementAnchor.VerticalCenter Then
                    Dim low As Integer = GetThemeElementEdge(nearRule.RelativeTo, CType(axis, SkinElementAnchor), placed) + nearRule.Offset
                    Dim high As Integer = GetThemeElementEdge(nearRule.RelativeTo, CType(axis + 2, SkinElementAnchor), placed)
                    nearEdge = low + (high - low + 1 - size) \ 2
                    farEdge = nearEdge + size - 1
                Else
                    nearEdge = GetThemeElementEdge(nearRule.RelativeTo, nearRule.Anchor, placed) + nearRule.Offset
                    If nearRule.Offset >= 0 Then farEdge = nearEdge + size - 1 Else farEdge = nearEdge : nearEdge = farEdge - size + 1
                End If
                If farRule.RelativeTo <> SkinElementType.None AndAlso farRule.Anchor <> SkinElementAnchor.HorizontalCenter AndAlso farRule.Anchor <> SkinElementAnchor.VerticalCenter Then
                    farEdge = GetThemeElementEdge(farRule.RelativeTo, farRule.Anchor, placed) + farRule.Offset
                End If
                element.LayoutRules(axis).AbsoluteLocation = nearEdge
                element.LayoutRules(axis + 2).AbsoluteLocation = farEdge
            Next
        End Sub

        ''' <summary>
        ''' The given edge of a theme element, of the panel for Panel; a spectrum, love or rating
        ''' element that the player does not show stands at its replacement rule.
        ''' </summary>
        Private Function GetThemeElementEdge(id As SkinElementType, anchor As SkinElementAnchor, placed As Boolean(,)) As Integer
            Dim replaced As Boolean
            Dim replacement As SkinElementLocationRule
            Select Case id
                Case SkinElementType.Panel, SkinElementType.None
                    Select Case anchor
                        Case SkinElementAnchor.Left, SkinElementAnchor.HorizontalCenter : Return Bounds.Left
                        Case SkinElementAnchor.Top, SkinElementAnchor.VerticalCenter : Return Bounds.Top
                        Case SkinElementAnchor.Right : Return Bounds.Right - 1
                        Case Else : Return Bounds.Bottom - 1
                    End Select
                Case SkinElementType.Spectrum
                    replaced = Not IsSpectrumShown() : replacement = CurrentTheme.SpectrumReplacement
                Case SkinElementType.TrackLove
                    replaced = Not If(CurrentTheme.CompactPlayerLayout, PanelConfiguration.CompactPlayer.PlayerShowLoveRating, PanelConfiguration.MainPlayer.ShowLoveRating) : replacement = CurrentTheme.TrackLoveReplacement
                Case SkinElementType.TrackRating
                    replaced = Not If(CurrentTheme.CompactPlayerLayout, PanelConfiguration.CompactPlayer.PlayerShowTrackRating, PanelConfiguration.MainPlayer.ShowRating) : replacement = CurrentTheme.TrackRatingReplacement
            End Select
            If replaced AndAlso replacement.RelativeTo <> id Then
                Return GetThemeElementEdge(replacement.RelativeTo, replacement.Anchor, placed) + replacement.Offset
            End If
            PlaceThemeElement(id, placed, CInt(anchor) Mod 2)
            Dim element As SkinElement = CurrentTheme.ControlElements(id)
            Select Case anchor
                Case SkinElementAnchor.Left, SkinElementAnchor.HorizontalCenter : Return element.Left
                Case SkinElementAnchor.Top, SkinElementAnchor.VerticalCenter : Return element.Top
                Case SkinElementAnchor.Right : Return element.Right
                Case Else : Return element.Bottom
            End Select
        End Function

        ''' <summary>
        ''' The spectrum shows when the settings ask for it and the theme gives it a place (an
        ''' image); the standard layout gives it none and puts the replacement rule in its place.
        ''' </summary>
        Private Shared Function IsSpectrumShown() As Boolean
            Dim spectrum As SkinElement = CurrentTheme.ControlElements(SkinElementType.Spectrum)
            Return If(CurrentTheme.CompactPlayerLayout, PanelConfiguration.CompactPlayer.Layout.ShowVisualiser, PanelConfiguration.MainPlayer.ShowVisualiser) AndAlso spectrum IsNot Nothing AndAlso spectrum.Images(SkinElementState.Default) IsNot Nothing
        End Function

        ''' <summary>
        ''' Shows each toggle button's image set for the player's state: play or pause, the
        ''' repeat mode, shuffle (or Auto DJ), the equaliser on or off; and which of previous,
        ''' next and stop can be pressed.
        ''' </summary>
        Protected Overrides Sub SetPanelButtonsState()
            Dim themeElements As SkinElement() = CurrentTheme.ControlElements
            If themeElements(SkinElementType.PlayPauseButton) Is Nothing Then Return
            SetButtonImageSet(SkinElementType.PlayPauseButton, If(Media.Player.PlayState = Media.PlayState.Playing, 1, 0))
            SetButtonImageSet(SkinElementType.RepeatButton, CInt(Media.PlayManager.RepeatMode))
            SetButtonImageSet(SkinElementType.ShuffleButton, If(Media.PlayManager.AutoDj.Activated, 2, If(Media.PlayManager.ShuffleEnabled, 1, 0)))
            SetButtonImageSet(SkinElementType.EqualiserButton, If(Settings.PlayerSettings.Dsp.EqualiserEnabled, 1, 0))
            ' A new play state can come with another track: previous, next and stop follow it.
            SetPlayButtonsState()
            parent.Invalidate(Bounds)
        End Sub

        Friend contextMenu As PlayerContextMenuStrip

        ''' <summary>A right click opens the player's menu (play more, stop after current, shuffle settings, send to, search).</summary>
        Public Overrides Sub OnMouseDown(e As MouseEventArgs)
            If e.Button <> MouseButtons.Right Then MyBase.OnMouseDown(e) : Return
            If contextMenu Is Nothing Then contextMenu = New PlayerContextMenuStrip(Nothing, True, False, True, False)
            contextMenu.Show(parent, e.Location)
        End Sub

        Public Overrides Sub Dispose()
            If contextMenu IsNot Nothing Then contextMenu.Dispose()
            MyBase.Dispose()
        End Sub

        Private Sub SetButtonImageSet(id As SkinElementType, index As Integer)
            Dim element As SkinElement = CurrentTheme.ControlElements(id)
            If element Is Nothing OrElse index >= element.ImageSetCount OrElse element.Images(index) Is Nothing Then Return
            controls(elementOfSkinElement(id)).SourceImages = element.Images(index)
        End Sub
    End Class
End Class
