' Recolors the shared skin bitmaps in ImageGallery to match the current theme colors, builds the
' color set for menu bar items, and switches player control layouts between the normal and
' wave-bar progress layouts. Image arrays use index 0 for the panel header variant and index 1 for
' the caption bar variant, and each index 1 image shown here is derived from its index 0 image.
' Calls to RemapColors that pass True ignore the return value, so they rely on it changing the
' given bitmap; calls that pass False store the bitmap it returns. The wave-bar switch keeps
' backups of layouts so that turning the wave bar off can restore them.
Namespace Settings
    Partial Friend Class CurrentTheme

#Region "Sets"
        ''' <summary>
        ''' Order matters here: the index 0 images are recolored first, and the caption variants are
        ''' then remapped from those already recolored bitmaps.
        ''' </summary>
        Private Shared Sub SetSkinnedImageColors()
            Dim clrHdrFnt As Color = Colors.Panel.HeaderButtonOverride.Default.ForeColor
            ' With no override color, the back, forward and download images keep their colors, but
            ' the header fore color still recolors the remaining header images below.
            If Not clrHdrFnt.IsEmpty Then
                ImagingHelper.RemapColors(ImageGallery.BrowseBackOn(0), clrHdrFnt, True)
                ImagingHelper.RemapColors(ImageGallery.BrowseForwardOn(0), clrHdrFnt, True)
                ImagingHelper.RemapColors(ImageGallery.DownloadButton(0), clrHdrFnt, True)
            Else
                clrHdrFnt = Colors.Panel.Header.Default.ForeColor
            End If
            ImagingHelper.RemapColors(ImageGallery.PanelLayout(0), clrHdrFnt, True)
            ' The notifications image uses the header color with a brightness adjustment of -0.075
            ' rather than the plain color.
            ImagingHelper.RemapColors(ImageGallery.Notifications(0), ColorElement.GetBrightnessAdjustedColor(clrHdrFnt, -0.075F), True)
            ImagingHelper.RemapColors(ImageGallery.DeviceReady(0), clrHdrFnt, True)
            Dim clrDisabled As Color
            ' The index 0 disabled images are built only the first time, when none exists yet, so
            ' later theme changes leave them unchanged.
            If ImageGallery.BrowseBackOff(0) Is Nothing Then
                If Not Colors.Panel.HeaderButtonOverride.Disabled.ForeColor.IsEmpty Then
                    clrDisabled = Colors.Panel.HeaderButtonOverride.Disabled.ForeColor
                Else
                    ' With no disabled override, the color blends a fixed light gray with the
                    ' header control background at a 0.85 weighting.
                    clrDisabled = ColorElement.GetMidColor(Color.FromArgb(200, 200, 200), Colors.Panel.HeaderControl.Default.BackColor, 0.85)
                End If
                ImageGallery.BrowseBackOff(0) = ImagingHelper.RemapColors(ImageGallery.BrowseBackOn(0), clrDisabled, False)
                ImageGallery.BrowseForwardOff(0) = ImagingHelper.RemapColors(ImageGallery.BrowseForwardOn(0), clrDisabled, False)
                ImageGallery.PanelLayoutDisabled(0) = ImagingHelper.RemapColors(ImageGallery.PanelLayout(0), clrDisabled, False)
            End If
            If ImageGallery.NotificationsInactive(0) Is Nothing Then ImageGallery.NotificationsInactive(0) = ImagingHelper.RemapColors(ImageGallery.Notifications(0), ColorElement.GetMidColor(clrHdrFnt, clrDisabled, 0.75), False)

            ' The caption bar variants take the glass colors when the menu sits in the glass
            ' caption bar, and the header-in-caption colors otherwise.
            If PanelConfiguration.MainForm.MenuInGlassCaptionBar Then
                clrHdrFnt = Colors.WindowsGlassDefaultControl.ForeColor
            Else
                clrHdrFnt = Colors.Panel.HeaderControlInCaption.Default.ForeColor
            End If
            ImageGallery.BrowseBackOn(1) = ImagingHelper.RemapColors(ImageGallery.BrowseBackOn(0), clrHdrFnt, False)
            ImageGallery.BrowseForwardOn(1) = ImagingHelper.RemapColors(ImageGallery.BrowseForwardOn(0), clrHdrFnt, False)
            ImageGallery.PanelLayout(1) = ImagingHelper.RemapColors(ImageGallery.PanelLayout(0), clrHdrFnt, False)
            ImageGallery.DownloadButton(1) = ImagingHelper.RemapColors(ImageGallery.DownloadButton(0), clrHdrFnt, False)
            ImageGallery.Notifications(1) = ImagingHelper.RemapColors(ImageGallery.Notifications(0), clrHdrFnt, False)
            ImageGallery.DeviceReady(1) = ImagingHelper.RemapColors(ImageGallery.DeviceReady(0), clrHdrFnt, False)
            If PanelConfiguration.MainForm.MenuInGlassCaptionBar Then
                clrDisabled = Colors.WindowsGlassDisabledControl.ForeColor
            Else
                clrDisabled = Colors.Panel.HeaderControlInCaption.Disabled.ForeColor
            End If
            ' Unlike index 0, the caption disabled images are rebuilt on every call.
            ImageGallery.BrowseBackOff(1) = ImagingHelper.RemapColors(ImageGallery.BrowseBackOn(0), clrDisabled, False)
            ImageGallery.BrowseForwardOff(1) = ImagingHelper.RemapColors(ImageGallery.BrowseForwardOn(0), clrDisabled, False)
            ImageGallery.PanelLayoutDisabled(1) = ImagingHelper.RemapColors(ImageGallery.PanelLayout(0), clrDisabled, False)
            ImageGallery.NotificationsInactive(1) = ImagingHelper.RemapColors(ImageGallery.Notifications(0), ColorElement.GetMidColor(clrHdrFnt, clrDisabled, 0.75), False)

            ' This is the same bitmap object as index 0, so the in-place remaps below change
            ' SearchMenuButton(0) directly.
            Dim bmpSearchMenuButtonDkBg As Bitmap = ImageGallery.SearchMenuButton(0)
            ' With native borders, the caption variant is drawn onto a new premultiplied ARGB
            ' bitmap filled with the glass text background. The source is first remapped to a
            ' fixed gray, and this happens before the header-bar recolor on the next step.
            If GuiSettings.EffectiveUseNativeWindowBorders Then
                ImageGallery.SearchMenuButton(1) = New Bitmap(bmpSearchMenuButtonDkBg.Width, bmpSearchMenuButtonDkBg.Height, Imaging.PixelFormat.Format32bppPArgb)
                Using g As Graphics = Graphics.FromImage(ImageGallery.SearchMenuButton(1))
                    g.Clear(Colors.WindowsGlassText.BackColor)
                    ImagingHelper.RemapColors(bmpSearchMenuButtonDkBg, Color.FromArgb(90, 90, 90), True)
                    g.DrawImage(bmpSearchMenuButtonDkBg, New Point(0, 0))
                End Using
            End If
            ImagingHelper.RemapColors(bmpSearchMenuButtonDkBg, Colors.Controls.SearchBoxHeaderBar.Lowlight.ForeColor, True)
            ' Without native borders, the caption variant shares the index 0 bitmap when no
            ' caption lowlight color is set. In that case, any in-place change to one affects
            ' both.
            If Not GuiSettings.EffectiveUseNativeWindowBorders Then
                If Colors.Controls.SearchBoxCaptionBar.Lowlight.ForeColor.IsEmpty Then
                    ImageGallery.SearchMenuButton(1) = bmpSearchMenuButtonDkBg
                Else
                    ImageGallery.SearchMenuButton(1) = ImagingHelper.RemapColors(bmpSearchMenuButtonDkBg, Colors.Controls.SearchBoxCaptionBar.Lowlight.ForeColor, False)
                End If
            End If
            ' The label selector uses the input panel prompt color, falling back to the input
            ' panel fore color when the prompt color is empty.
            ImagingHelper.RemapColors(ImageGallery.LabelSelector, If(Not Colors.InputPanelPrompt.IsEmpty, Colors.InputPanelPrompt, Colors.InputPanel.Default.ForeColor), True)
            ImagingHelper.RemapColors(ImageGallery.NavigatorFolderExpand, Colors.Panel.SectionHeader.Default.ForeColor, True)
            ImagingHelper.RemapColors(ImageGallery.NavigatorFolderCollapse, Colors.Panel.SectionHeader.Default.ForeColor, True)
            ImagingHelper.RemapColors(ImageGallery.Expand, Colors.Panel.Body.Default.ForeColor, True)
            ImagingHelper.RemapColors(ImageGallery.Collapse, Colors.Panel.Body.Default.ForeColor, True)

            ' The highlight images start as the same objects as the normal arrows. If only a
            ' default arrow color is set, the in-place recolor below also changes the highlights.
            ImageGallery.MoveUpHighlight = ImageGallery.MoveUp
            ImageGallery.MoveDownHighlight = ImageGallery.MoveDown
            If Not Colors.Controls.ArrowsDefaultColor.IsEmpty Then
                ImagingHelper.RemapColors(ImageGallery.MoveUp, Colors.Controls.ArrowsDefaultColor, True)
                ImagingHelper.RemapColors(ImageGallery.MoveDown, Colors.Controls.ArrowsDefaultColor, True)
                If Not Colors.Controls.ArrowsHighlightColor.IsEmpty Then
                    ImageGallery.MoveUpHighlight = ImagingHelper.RemapColors(ImageGallery.MoveUp, Colors.Controls.ArrowsHighlightColor, False)
                    ImageGallery.MoveDownHighlight = ImagingHelper.RemapColors(ImageGallery.MoveDown, Colors.Controls.ArrowsHighlightColor, False)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Inline menu colors apply only when the menu is inline and not in the glass caption bar.
        ''' Besides returning the item colors, the method writes the parent-item highlight and
        ''' pressed colors into the shared ToolStrip settings.
        ''' </summary>
        Public Shared Function SetMenuBarElementColors(isInlineMenu As Boolean) As ColorElement
            Dim clrs As Skin.MenuColorSet = If(isInlineMenu AndAlso Not PanelConfiguration.MainForm.MenuInGlassCaptionBar, Colors.InLineMenubar, Colors.Menubar)
            Dim menuItemColors As New ColorElement
            menuItemColors = clrs.MenuItem
            ' An inline menu drawn without native borders gets a transparent background. The next
            ' step copies it, so its border is transparent too.
            If Not GuiSettings.EffectiveUseNativeWindowBorders AndAlso isInlineMenu Then menuItemColors.BackColor = Color.Transparent
            menuItemColors.BorderColor = menuItemColors.BackColor
            Colors.ToolStrip.MenuParentHighlightBorder = clrs.ParentItemHighlight.BorderColor
            Colors.ToolStrip.MenuParentHighlightBackColor = clrs.ParentItemHighlight.BackColor
            Colors.ToolStrip.MenuParentHighlightForeColor = clrs.ParentItemHighlight.ForeColor
            Colors.ToolStrip.MenuParentPressedBackColor = clrs.ParentItemPressed.BackColor
            Colors.ToolStrip.MenuParentPressedForeColor = clrs.ParentItemPressed.ForeColor
            Return menuItemColors
        End Function

        Private Shared customSkinWaveBarAvailable As Boolean
        Public Shared ReadOnly Property IsCustomSkinWaveBarAvailable() As Boolean
            Get
                Return customSkinWaveBarAvailable
            End Get
        End Property
        ''' <summary>
        ''' Does nothing unless a custom wave bar is available. For indexes 21 and above, the
        ''' element is replaced outright by the wave bar element in wave mode and left as is
        ''' otherwise. For lower indexes, the existing element keeps its identity and only its
        ''' Parent and LayoutRules are swapped.
        ''' </summary>
        Public Shared Sub SetCustomSkinProgressBar()
            If customSkinWaveBarAvailable Then
                For i As Integer = 0 To ControlElements.Length - 1
                    If i >= 21 Then
                        If PanelConfiguration.MainPlayer.EffectiveProgressBarType = ProgressBarType.WaveBar Then ControlElements(i) = waveBarElements(i)
                    Else
                        If ControlElements(i) IsNot Nothing Then
                            If PanelConfiguration.MainPlayer.EffectiveProgressBarType = ProgressBarType.WaveBar Then
                                ' The backup is a new SkinElement that carries only the Id, Parent
                                ' and LayoutRules needed to restore the layout when the progress
                                ' bar type changes back.
                                backupControlElements(i) = New SkinElement(ControlElements(i).Id)
                                backupControlElements(i).Parent = ControlElements(i).Parent
                                backupControlElements(i).LayoutRules = ControlElements(i).LayoutRules
                                ' A wave bar element missing at this index leaves the current
                                ' layout in place, although the backup is still taken.
                                If waveBarElements(i) IsNot Nothing Then ControlElements(i).Parent = waveBarElements(i).Parent : ControlElements(i).LayoutRules = waveBarElements(i).LayoutRules
                            ElseIf backupControlElements(i) IsNot Nothing Then
                                ControlElements(i).Parent = backupControlElements(i).Parent
                                ControlElements(i).LayoutRules = backupControlElements(i).LayoutRules
                            End If
                        End If
                    End If
                Next
            End If
        End Sub
#End Region

        ''' <summary>
        ''' The scrobble button element keeps its instance and images. Every other element has its
        ''' images disposed and is cleared before SetPlayerElementLayout rebuilds slot i from the
        ''' height adjustments.
        ''' </summary>
        Public Shared Sub ResetPlayerPanelElements(panelHeightAdjustment As Integer, trackDetailFontHeight As Integer)
            For i As Integer = 0 To ControlElements.Length - 1
                Select Case ControlElements(i).Id
                    Case SkinElementType.ScrobbleButton
                    Case Else
                        ControlElements(i).DisposeImages()
                        ControlElements(i) = Nothing
                End Select
                SetPlayerElementLayout(i, panelHeightAdjustment, trackDetailFontHeight)
            Next
            ' Replacement rules are reapplied after all slots are rebuilt, because they act on the
            ' new elements.
            ResetElementReplacementRules(panelHeightAdjustment)
            ' Player colors are reapplied only when the flat player background defines a color.
            If Not Colors.PlayerFlat.Background.BackColor.IsEmpty Then SetMainPlayerColors(LayoutConfiguration.MainPlayerDock)
        End Sub

        ''' <summary>
        ''' The trackDetailFontHeight parameter of ResetPlayerPanelElements shadows this shared
        ''' field, so that method never reads or writes it.
        ''' </summary>
        Private Shared trackDetailFontHeight As Integer

    End Class
End Namespace
