''' <summary>
''' A dialog for editing how the artwork, album-and-tracks, track-detail and saved custom content
''' views are laid out. The list on the left picks a slot in panels, and ShowPanel swaps the visible
''' settings panel and loads the nested override section with the hide-panel flags for that layout.
''' Before the selection moves, pending checkbox edits are written back, either into the global
''' layout's HidePanels or into the loaded custom view. SaveSettings then pushes panel edits into
''' configuration, reloads the affected content tabs and raises ApplyChanges. While a custom view is
''' loaded, lastCustomSettings is non-null and every save path writes to that view instead of the
''' global layouts. With initialTabIndex -1 the dialog runs in fixed mode, showing one panel for
''' fixedView with a list that does not switch panels.
''' </summary>
Friend NotInheritable Class PanelLayoutEditor

    ''' <summary>
    ''' Raised only at the end of a SaveSettings call that completed without an exception.
    ''' </summary>
    Public Event ApplyChanges As EventHandler

    ''' <summary>
    ''' Index into panels of the panel now shown, or -1 before the first ShowPanel; it is used to
    ''' hide the previous panel and to pick which global layout receives the override flags.
    ''' </summary>
    Private lastPanelIndex As Integer = -1
    ''' <summary>
    ''' Non-null while a custom view is loaded; it redirects SaveSettings and the selection handlers
    ''' to SaveCustomView, and ShowPanel reads its hide flags instead of the global ones.
    ''' </summary>
    Private lastCustomSettings As ContentViewConfiguration
    ''' <summary>
    ''' True when the constructor got initialTabIndex -1; panels(1) and panels(2) are then Nothing
    ''' and fixedView decides the layout.
    ''' </summary>
    Private fixedTab As Boolean
    ''' <summary>
    ''' When set, ShowPanel hides the override section and the global hide flags are never written.
    ''' </summary>
    Private disableViewOverride As Boolean
    ''' <summary>
    ''' Records whether the override section is currently shifted for the track-detail panel, so
    ''' ShowPanel applies the shift once per change instead of on every call.
    ''' </summary>
    Private showTrackDetailsSettings As Boolean = False

    ''' <summary>
    ''' The order matches panel slots 0 to 2 and the first three list positions; a "Custom Views"
    ''' entry, when present, becomes list index 3.
    ''' </summary>
    Private ReadOnly options() As String = {
        Localisation.GetTranslation("Main.menu.Artwork", "Artwork"),
        Localisation.GetTranslation("Main.menu.AlanTr", "Album and Tracks"),
        Localisation.GetTranslation("Main.menu.TrDe", "Track Details")}

    ''' <summary>
    ''' One settings panel per list slot; in fixed mode only slot 0 is filled, with the panel for
    ''' the fixed layout.
    ''' </summary>
    Private ReadOnly panels(2) As Controls.SettingsPanel
    ''' <summary>
    ''' Set to True for a slot the first time ShowPanel displays it.
    ''' </summary>
    Private ReadOnly panelsViewed(2) As Boolean
    ''' <summary>
    ''' Per layout, whether the override flags changed; SaveSettings passes the value to
    ''' ReloadContentTabs to choose how each layout's tabs are reloaded.
    ''' </summary>
    Private ReadOnly panelsUpdateLayout(2) As Boolean
    Private ReadOnly fixedView As ContentView
    ''' <summary>
    ''' Vertical position of the divider drawn in OnPaint; the constructor shrinks it by the same
    ''' heightReduction as the form, and the options list ends 5 px above it.
    ''' </summary>
    Private ReadOnly separatorLineY As Integer = Display.GetFontScaledHeight(545)

    ''' <summary>
    ''' Collapsible section with six checkboxes that map onto positions of a layout's hide-panel
    ''' array; clicking the header row expands or collapses it, but only while no box is checked.
    ''' </summary>
    Private Class LayoutOverridePanel
        Inherits Win32Control

        ''' <summary>
        ''' Shared, so both icons are recoloured to the theme's input-panel foreground once for the
        ''' type, not once per instance.
        ''' </summary>
        Private Shared ReadOnly expandIcon As Bitmap = ImagingHelper.RemapColors(ImageGallery.ExpandSolid, Settings.CurrentTheme.Colors.InputPanel.Default.ForeColor, True)
        Private Shared ReadOnly collapseIcon As Bitmap = ImagingHelper.RemapColors(ImageGallery.Collapse, Settings.CurrentTheme.Colors.InputPanel.Default.ForeColor, False)

        ''' <summary>
        ''' True when at least one checkbox is ticked; OnMouseDown refuses to collapse the section
        ''' while this holds.
        ''' </summary>
        Private overridesActive As Boolean
        ''' <summary>
        ''' Whether the checkboxes and info label are visible; it also picks the header text and
        ''' icon.
        ''' </summary>
        Private showOverrides As Boolean
        Private overridesHeaderText As String

        Private ReadOnly layoutOverrideInfo As New Controls.Label
        Private ReadOnly hideColumnBrowser As New Controls.CheckBox
        Private ReadOnly hideThumbnailBrowser As New Controls.CheckBox
        Private ReadOnly hideLeftMainPanel As New Controls.CheckBox
        Private ReadOnly hideLeftSidebar As New Controls.CheckBox
        Private ReadOnly hideRightMainPanel As New Controls.CheckBox
        Private ReadOnly hideRightSidebar As New Controls.CheckBox

        Private ReadOnly separatorLineY As Integer = Display.GetFontScaledHeight(545)

        ''' <summary>
        ''' Positions are in unscaled units; ScaleToFont, which the editor's constructor calls on
        ''' this panel, scales every child afterwards.
        ''' </summary>
        Public Sub New()
            layoutOverrideInfo.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
            layoutOverrideInfo.AutoSize = False
            layoutOverrideInfo.Text = Localisation.GetTranslation("PLE.msg.Otcplwtvu", "Override the configured panel layout when the view is used:")
            layoutOverrideInfo.Bounds = New Rectangle(26, 18, 408, 15)

            hideColumnBrowser.Location = New Point(26, 39)
            hideColumnBrowser.Text = Localisation.GetTranslation("PLE.msg.hidcolbr", "hide column browser")

            hideThumbnailBrowser.Location = New Point(179, 39)
            hideThumbnailBrowser.Text = Localisation.GetTranslation("PLE.msg.hidthumbbr", "hide thumbnail browser")

            hideLeftSidebar.Location = New Point(26, 56)
            hideLeftSidebar.Text = Localisation.GetTranslation("PLE.msg.hidlefsid", "hide left sidebar")

            hideRightSidebar.Location = New Point(179, 56)
            hideRightSidebar.Text = Localisation.GetTranslation("PLE.msg.hidrigsid", "hide right sidebar")

            hideLeftMainPanel.Location = New Point(26, 74)
            hideLeftMainPanel.Text = Localisation.GetTranslation("PLE.msg.hidlefmp", "hide left main panel")

            hideRightMainPanel.Location = New Point(179, 74)
            hideRightMainPanel.Text = Localisation.GetTranslation("PLE.msg.hidrigmp", "hide right main panel")

            Me.Controls.AddRange(New Win32Control() {layoutOverrideInfo, hideThumbnailBrowser, hideColumnBrowser, hideRightMainPanel, hideRightSidebar, hideLeftMainPanel, hideLeftSidebar})

            ' All six boxes share one handler, since a click only needs to recompute whether any
            ' override is active.
            AddHandler hideColumnBrowser.Click, AddressOf hidePanel_Click
            AddHandler hideThumbnailBrowser.Click, AddressOf hidePanel_Click
            AddHandler hideLeftSidebar.Click, AddressOf hidePanel_Click
            AddHandler hideLeftMainPanel.Click, AddressOf hidePanel_Click
            AddHandler hideRightMainPanel.Click, AddressOf hidePanel_Click
            AddHandler hideRightSidebar.Click, AddressOf hidePanel_Click
        End Sub

        Public Overrides Sub ScaleToFont()
            For Each childControl As Win32Control In Me.Controls
                childControl.ScaleToFont()
            Next
        End Sub

        ''' <summary>
        ''' Ticking a box forces showOverrides on, but visibility is not refreshed here; unticking
        ''' the last box leaves the section open and only re-enables collapsing by header click.
        ''' </summary>
        Private Sub hidePanel_Click(ByVal sender As Object, ByVal e As EventArgs)
            SetOverridesDisplayState()
        End Sub

        ''' <summary>
        ''' Array positions: 0 column browser, 1 left sidebar, 2 left main panel, 4 right main
        ''' panel, 5 right sidebar, 6 thumbnail browser; index 3 is neither read nor written, and
        ''' the array needs at least seven elements. Resetting showOverrides before
        ''' SetOverridesDisplayState means the section opens expanded exactly when some override is
        ''' already set.
        ''' </summary>
        Public Sub InitialisePanelSettings(ByVal hidePanels() As Boolean)
            hideColumnBrowser.Checked = hidePanels(0)
            hideThumbnailBrowser.Checked = hidePanels(6)
            hideLeftSidebar.Checked = hidePanels(1)
            hideLeftMainPanel.Checked = hidePanels(2)
            hideRightMainPanel.Checked = hidePanels(4)
            hideRightSidebar.Checked = hidePanels(5)

            showOverrides = False
            SetOverridesDisplayState()
            SetOverridesVisibility()

            ' Only the header row is repainted, because its text and icon depend on showOverrides
            ' while the children redraw themselves.
            Me.Invalidate(New Rectangle(0, 0, Me.Width, Display.DefaultFontHeight))
        End Sub

        ''' <summary>
        ''' Writes the checkbox states into the caller's array in place, and only when at least one
        ''' of the six positions differs; it returns True in that case. Example: stored flags all
        ''' False, the user ticks hide left sidebar, position 1 differs, all six are copied and the
        ''' result is True. Because the array is changed in place, the caller's settings object is
        ''' updated with no further assignment.
        ''' </summary>
        Public Function UpdateHidePanelSettings(ByVal hidePanel() As Boolean) As Boolean
            If hidePanel(0) <> hideColumnBrowser.Checked OrElse
                hidePanel(6) <> hideThumbnailBrowser.Checked OrElse
                hidePanel(1) <> hideLeftSidebar.Checked OrElse
                hidePanel(2) <> hideLeftMainPanel.Checked OrElse
                hidePanel(4) <> hideRightMainPanel.Checked OrElse
                hidePanel(5) <> hideRightSidebar.Checked Then

                hidePanel(0) = hideColumnBrowser.Checked
                hidePanel(6) = hideThumbnailBrowser.Checked
                hidePanel(1) = hideLeftSidebar.Checked
                hidePanel(2) = hideLeftMainPanel.Checked
                hidePanel(4) = hideRightMainPanel.Checked
                hidePanel(5) = hideRightSidebar.Checked

                Return True
            End If

            Return False
        End Function

        Private Sub SetOverridesDisplayState()
            overridesActive = (hideLeftSidebar.Checked OrElse hideLeftMainPanel.Checked OrElse hideRightMainPanel.Checked OrElse hideRightSidebar.Checked OrElse
                hideColumnBrowser.Checked OrElse hideThumbnailBrowser.Checked)

            ' This only ever turns showOverrides on; collapsing happens only through a header
            ' click.
            If overridesActive Then showOverrides = True
        End Sub

        Private Sub SetOverridesVisibility()
            If showOverrides Then
                overridesHeaderText = Localisation.GetTranslation("PLE.msg.panlayove", "panel layout overrides")
            Else
                overridesHeaderText = Localisation.GetTranslation("PLE.msg.cltsoftcp", "click to set overrides for the configured MusicBee layout")
            End If

            layoutOverrideInfo.Visible = showOverrides
            hideLeftSidebar.Visible = showOverrides
            hideLeftMainPanel.Visible = showOverrides
            hideRightMainPanel.Visible = showOverrides
            hideRightSidebar.Visible = showOverrides
            hideColumnBrowser.Visible = showOverrides
            hideThumbnailBrowser.Visible = showOverrides
        End Sub

        ''' <summary>
        ''' The header row is one default font line high across the full width; a click there
        ''' toggles the section only when no override is ticked.
        ''' </summary>
        Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
            MyBase.OnMouseDown(e)

            Dim headerRect As New Rectangle(0, 0, Me.Width, Display.DefaultFontHeight)

            If headerRect.Contains(e.Location) AndAlso Not overridesActive Then
                showOverrides = Not showOverrides
                SetOverridesVisibility()
                Me.Invalidate()
            End If
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
            MyBase.OnPaint(e)

            ' The clip rectangle is filled first so the icon and header text are drawn over the
            ' theme background.
            Settings.CurrentTheme.Colors.InputPanel.Default.FillRectangle(e.Graphics, e.ClipRectangle)

            Dim xmargin As Integer = Display.GetFontScaledWidth(23)

            If showOverrides Then
                ' The icon sits left of the text margin and is centred vertically in the header
                ' row; the two icons use different nudges (12 px left and 2 px down versus 9 px
                ' left and 1 px down) to line up visually.
                e.Graphics.DrawImage(collapseIcon, New Point(xmargin - Display.DpiScaledPx(12), Display.DpiScaledPx(2) + (Display.DefaultFontHeight - collapseIcon.Height) \ 2))
            Else
                e.Graphics.DrawImage(expandIcon, New Point(xmargin - Display.DpiScaledPx(9), Display.DpiScaledPx(1) + (Display.DefaultFontHeight - expandIcon.Height) \ 2))
            End If

            Settings.CurrentTheme.Colors.InputPanel.Default.DrawText(e.Graphics, overridesHeaderText, Fonts.Default, New Rectangle(xmargin, 0, Me.Width - xmargin, Display.DefaultFontHeight), ContentAlignment.MiddleLeft, TextPaddingStyle.Standard, TextTrimStyle.Clip, 1.0)
        End Sub
    End Class


    ''' <summary>
    ''' initialTabIndex picks the list entry to select, or -1 for fixed mode, in which case
    ''' fixedView must be supplied; disableViewOverride suppresses the override section.
    ''' </summary>
    Public Sub New(ByVal location As Point, Optional ByVal initialTabIndex As Integer = 0, Optional ByVal fixedView As ContentView = Nothing, Optional ByVal disableViewOverride As Boolean = False)
        Me.fixedView = fixedView
        Me.disableViewOverride = disableViewOverride
        Me.Text = Localisation.GetTranslation("PLE.frm.20E26BC8", "Views Configuration")
        Me.BackColor = Settings.CurrentTheme.Colors.InputPanel.Default.BackColor

        Dim workingArea As Rectangle = Screen.GetWorkingArea(location)
        Dim formSize As Size = Display.GetFontScaledSize(New Size(574, 584))
        ' If the scaled form is taller than the screen's working area, the excess is turned back
        ' into unscaled units for the layout coordinates below. Example: scale 1.5, scaled height
        ' 876, working area 800, excess 76, 76 / 1.5 = 50.67, and CInt gives 51.
        Dim heightReduction As Integer = If(formSize.Height <= workingArea.Height, 0, CInt((formSize.Height - workingArea.Height) / Display.VerticalFontScale))

        formSize.Height -= heightReduction
        ' The divider moves up with the shortened form so it stays above the bottom buttons.
        separatorLineY -= heightReduction

        ' All three panels start from the current global layouts; in fixed mode slot 0 is replaced
        ' further down.
        panels(0) = artworkSettingsPanel
        artworkSettingsPanel.InitialisePanelSettings(Settings.LayoutConfiguration.ArtworkLayout)
        panels(1) = albumAndTracksSettingsPanel
        albumAndTracksSettingsPanel.InitialisePanelSettings(Settings.LayoutConfiguration.AlbumAndTracksLayout)
        panels(2) = trackDetailSettingsPanel
        trackDetailSettingsPanel.InitialisePanelSettings(Settings.LayoutConfiguration.TrackDetailLayout)

        ' The bounds below are unscaled; the loop after AddRange scales each control and offsets
        ' it by the client origin.
        optionsSelector.Bounds = New Rectangle(4, 3, 111, 532 - heightReduction)
        optionsSelector.RowColors = Settings.CurrentTheme.Colors.Controls.SystemPreferencesMenu
        optionsSelector.AlternateRowColors = optionsSelector.RowColors
        optionsSelector.OwnerDraw = True
        optionsSelector.ShowBorders = False
        ' One font line plus 9 DPI-scaled pixels of padding per entry.
        optionsSelector.ItemHeight = Display.DefaultFontHeight + Display.DpiScaledPx(9)

        customViewsSelector.DropDownStyle = ComboBoxStyle.DropDownList
        customViewsSelector.Bounds = New Rectangle(141, 6, 410, 19)
        customViewsSelector.MaxDropDownItems = 16
        customViewsSelector.TabIndex = 0
        ' Shown only when the Custom Views entry is selected or a fixed custom view is loaded.
        customViewsSelector.Visible = False

        configureFieldsButton.Bounds = New Rectangle(5, 559 - heightReduction, 105, 21)
        configureFieldsButton.Text = Localisation.GetTranslation("Sys.btn.71F78508", "Configure Fields")

        applyButton.Bounds = New Rectangle(321, 559 - heightReduction, 75, 21)
        applyButton.Text = Localisation.ApplyValue
        actionButton.Bounds = New Rectangle(406, 559 - heightReduction, 75, 21)
        actionButton.Text = Localisation.SaveValue

        closeButton.DialogResult = DialogResult.Cancel
        closeButton.Bounds = New Rectangle(491, 559 - heightReduction, 75, 21)
        closeButton.Text = Localisation.CloseValue

        ' Only these controls go through the scaling loop; the settings panels get bounds already
        ' computed from scaled values, so they are added separately afterwards.
        Dim customControls() As Win32Control = {customViewsSelector, optionsSelector, layoutOverrides, configureFieldsButton, applyButton, actionButton, closeButton}
        Me.Controls.AddRange(customControls)

        Dim clientRect As Rectangle = Me.ClientRectangle
        For Each customControl As Win32Control In customControls
            customControl.ScaleToFont()
            customControl.Location = New Point(clientRect.X + customControl.Left, clientRect.Y + customControl.Top)
        Next

        SetClientSize(formSize)

        ' Every settings panel fills the area right of the list, from its top down to the scaled
        ' 438 mark; the override section is placed just below at 449, 96 units high.
        For i As Integer = 0 To 2
            panels(i).Bounds = New Rectangle(optionsSelector.Right, optionsSelector.Top, Me.ClientSize.Width - optionsSelector.Right, clientRect.Y + Display.GetFontScaledHeight(438) - optionsSelector.Top)
        Next

        Me.Controls.AddRange(New Control() {artworkSettingsPanel, albumAndTracksSettingsPanel, trackDetailSettingsPanel})
        layoutOverrides.Bounds = New Rectangle(optionsSelector.Right, clientRect.Y + Display.GetFontScaledHeight(449), Me.ClientSize.Width - optionsSelector.Right, Display.GetFontScaledHeight(96))

        ' The value is empty when no position was stored by OnLocationChanged, and then the
        ' caller's location is used.
        Dim savedBounds As Rectangle = Settings.DialogStateSettings.GetValue(Of Rectangle)("PLE.Bounds")

        If Not savedBounds.IsEmpty Then location = savedBounds.Location
        MusicBee.Controls.Form.SetBoundedLocation(Me, location, True)

        ' This overrides the height set earlier, so the list ends 5 px above the divider whatever
        ' heightReduction was.
        optionsSelector.Height = separatorLineY - 5
        fixedTab = (initialTabIndex = -1)

        ' Fixed mode puts the panel for fixedView.Layout into slot 0; for NowPlaying a thumbnail
        ' panel is created with the artwork panel's bounds and added to the form, since none of
        ' the three panels covers that layout.
        If fixedTab Then
            Select Case fixedView.Layout
                Case ContentLayout.Artwork
                    panels(0) = artworkSettingsPanel
                Case ContentLayout.AlbumAndTracks
                    panels(0) = albumAndTracksSettingsPanel
                Case ContentLayout.TrackDetail
                    panels(0) = trackDetailSettingsPanel
                Case ContentLayout.NowPlaying
                    Dim thumbnailPanel As New PanelLayoutThumbnailPanel
                    thumbnailPanel.Bounds = artworkSettingsPanel.Bounds

                    thumbnailPanel.Initialise()
                    thumbnailPanel.InitialisePanelSettings()

                    panels(0) = thumbnailPanel
                    Me.Controls.Add(thumbnailPanel)
            End Select

            ' Clearing these slots makes the dirty check and SaveSettings skip them, and makes
            ' LoadCustomView fall back to slot 0.
            panels(1) = Nothing
            panels(2) = Nothing

            ' For a fixed custom view the list holds one entry and the view-name selector is shown
            ' but disabled, so the user can't switch views; LoadCustomView sets
            ' lastCustomSettings, so saves go to that view.
            If fixedView.CustomViewName IsNot Nothing Then
                optionsSelector.AddItem(Localisation.GetTranslation("Main.menu.SaView", "Custom Views"))
                customViewsSelector.AddItem(fixedView.CustomViewName)
                customViewsSelector.SelectedIndex = 0
                LoadCustomView(fixedView.CustomViewName)
                customViewsSelector.Visible = True
                customViewsSelector.BringToFront()
                customViewsSelector.Enabled = False
            Else
                Select Case fixedView.Layout
                    Case ContentLayout.Artwork
                        optionsSelector.AddItem(options(0))
                    Case ContentLayout.AlbumAndTracks
                        optionsSelector.AddItem(options(1))
                    Case ContentLayout.TrackDetail
                        optionsSelector.AddItem(options(2))
                    Case ContentLayout.NowPlaying
                        optionsSelector.AddItem(Localisation.GetTranslation("Main.menu.TrWithThu", "Track with Thumbnail"))
                End Select

                ' Called directly because no SelectedIndexChanged handler is attached in fixed
                ' mode.
                ShowPanel(0)
            End If

            ' Fixed mode has a single list entry, so the final selection below is always 0.
            initialTabIndex = 0
        Else
            ' In normal mode the fourth entry (index 3) is added only when saved views exist, and
            ' the first saved view is preselected for it.
            optionsSelector.AddItems(options)

            Dim savedViews() As String = Settings.LayoutConfiguration.CustomViews.GetSavedViewNames()
            If savedViews.Length > 0 Then
                customViewsSelector.AddItems(savedViews)
                customViewsSelector.SelectedIndex = 0

                optionsSelector.AddItem(Localisation.GetTranslation("Main.menu.SaView", "Custom Views"))
            End If

            ' These handlers are attached only in normal mode, so in fixed mode selecting the one
            ' entry does not swap panels.
            AddHandler optionsSelector.SelectedIndexChanged, AddressOf optionsSelector_SelectedIndexChanged
            AddHandler optionsSelector.KeyDown, AddressOf optionsSelector_KeyDown
            AddHandler customViewsSelector.SelectedIndexChanged, AddressOf customViewsSelector_SelectedIndexChanged
        End If

        AddHandler optionsSelector.DrawItem, AddressOf optionsSelector_DrawItem
        AddHandler configureFieldsButton.Click, AddressOf configureFieldsButton_Click

        AddHandler closeButton.Click, AddressOf closeButton_Click
        AddHandler applyButton.Click, AddressOf applyButton_Click
        AddHandler actionButton.Click, AddressOf actionButton_Click

        ' In normal mode, changing the selection runs optionsSelector_SelectedIndexChanged, which
        ' shows the initial panel.
        optionsSelector.SelectedIndex = initialTabIndex
    End Sub

    ''' <summary>
    ''' Only user-initiated closes are checked. Any dirty panel triggers a Yes/No/Cancel prompt:
    ''' Cancel keeps the dialog open, Yes saves and keeps it open if the save fails, and No closes
    ''' with the edits discarded. SaveSettings clears IsDirty, so closing after a successful save
    ''' shows no prompt.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        If e.CloseReason = CloseReason.UserClosing Then
            Dim isDirty As Boolean = False

            For i As Integer = 0 To panels.Length - 1
                If panels(i) IsNot Nothing AndAlso panels(i).IsDirty Then
                    isDirty = True
                    Exit For
                End If
            Next

            If isDirty Then
                Select Case MusicBee.Controls.ConfirmationDialog.ShowPrompt(MessageBoxIcon.Question, Localisation.GetTranslation("Sys.msg.Oomvhba-dy", "One or more values have been amended - do you want to save the changes?"), MessageBoxButtons.YesNoCancel, DialogResult.Yes)
                    Case DialogResult.Cancel
                        e.Cancel = True
                    Case DialogResult.Yes
                        If Not SaveSettings() Then
                            e.Cancel = True
                        End If
                End Select
            End If

            If Not e.Cancel Then Owner.Activate()
        End If
    End Sub

    ''' <summary>
    ''' The bounds are persisted on every move, but not before the handle exists or while minimized,
    ''' so a minimized position is never stored.
    ''' </summary>
    Protected Overrides Sub OnLocationChanged(ByVal e As EventArgs)
        MyBase.OnLocationChanged(e)

        If Me.IsHandleCreated AndAlso Me.WindowState <> FormWindowState.Minimized Then
            Settings.DialogStateSettings.SetValue("PLE.Bounds", Me.Bounds)
        End If
    End Sub

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        ' Focus goes to the list so Ctrl+Tab cycling works at once.
        optionsSelector.Focus()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)

        Dim clientRect As Rectangle = Me.ClientRectangle

        Using pen As New Pen(Settings.CurrentTheme.Colors.InputPanel.Default(0.2))
            ' The divider spans the full client width at separatorLineY.
            e.Graphics.DrawLine(pen, clientRect.Left, clientRect.Top + separatorLineY, clientRect.Right - 1, clientRect.Top + separatorLineY)
        End Using
    End Sub

    Private Sub optionsSelector_DrawItem(ByVal sender As Object, ByVal e As Controls.ListViewDrawItemEventArgs)
        ' Each entry is filled, its text centred with ellipsis trimming, and a border-coloured
        ' line is drawn along its bottom edge to separate it from the next.
        e.Colors.FillRectangle(e.Graphics, e.Bounds)
        e.Colors.DrawText(e.Graphics, CType(Me.optionsSelector(e.ItemIndex), String), Fonts.Default, e.Bounds, ContentAlignment.MiddleCenter, TextPaddingStyle.LeftAndRight, TextTrimStyle.EndEllipsis)
        Settings.CurrentTheme.Colors.Controls.SystemPreferencesMenu.Default.DrawLine(e.Graphics, ColorComponent.Border, 0, e.Bounds.Bottom - 1, e.Bounds.Width, e.Bounds.Bottom - 1)
    End Sub

    ''' <summary>
    ''' Ctrl+Tab and Ctrl+Shift+Tab step through the list with wraparound, and suppressing the key
    ''' keeps focus from leaving the list. Example: four entries with index 3 selected; Ctrl+Tab
    ''' goes to 0, and Ctrl+Shift+Tab from 0 goes to 3.
    ''' </summary>
    Private Sub optionsSelector_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.Control Then
            If e.Shift AndAlso e.KeyCode = Keys.Tab Then
                e.Handled = True
                e.SuppressKeyPress = True

                If optionsSelector.SelectedIndex = 0 Then
                    optionsSelector.SelectedIndex = optionsSelector.ItemCount - 1
                Else
                    optionsSelector.SelectedIndex -= 1
                End If
            ElseIf e.KeyCode = Keys.Tab Then
                e.Handled = True
                e.SuppressKeyPress = True

                If optionsSelector.SelectedIndex = optionsSelector.ItemCount - 1 Then
                    optionsSelector.SelectedIndex = 0
                Else
                    optionsSelector.SelectedIndex += 1
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Edits for the entry being left are committed first. A loaded custom view is saved, then the
    ''' three panels are reloaded from the global layouts because LoadCustomView had filled them
    ''' with the view's settings. Otherwise only the override flags of the last panel are copied
    ''' into its global layout.
    ''' </summary>
    Private Sub optionsSelector_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        If lastCustomSettings IsNot Nothing Then
            SaveCustomView()
            lastCustomSettings = Nothing
            artworkSettingsPanel.InitialisePanelSettings(Settings.LayoutConfiguration.ArtworkLayout)
            albumAndTracksSettingsPanel.InitialisePanelSettings(Settings.LayoutConfiguration.AlbumAndTracksLayout)
            trackDetailSettingsPanel.InitialisePanelSettings(Settings.LayoutConfiguration.TrackDetailLayout)
        Else
            UpdateHidePanelSettings()
        End If

        Select Case optionsSelector.SelectedIndex
            Case 3 'custom views
                ' Global edits are saved before the panels are refilled with a custom view's
                ' settings; if the save fails, the handler stops and nothing is loaded.
                If Not SaveSettings() Then
                    Return
                End If

                LoadCustomView(customViewsSelector.SelectedItem.ToString())
                customViewsSelector.Visible = True
                customViewsSelector.BringToFront()

            ' -1 means no selection, so no panel is shown.
            Case -1

            Case Else
                customViewsSelector.Visible = False
                ShowPanel(optionsSelector.SelectedIndex)
        End Select

        optionsSelector.Focus()
    End Sub

    ''' <summary>
    ''' Hides the previous panel, then shows the requested one. The hide flags for the override
    ''' section come from the loaded custom view's layout, from the fixed view's layout, or from the
    ''' global layout matching panelIndex, in that order of preference. A layout with no case here,
    ''' such as NowPlaying, leaves hidePanels Nothing.
    ''' </summary>
    Private Sub ShowPanel(ByVal panelIndex As Integer)
        If lastPanelIndex <> -1 Then panels(lastPanelIndex).Visible = False

        lastPanelIndex = panelIndex
        Dim panel As Controls.SettingsPanel = panels(panelIndex)
        panel.Visible = True
        panel.BringToFront()

        panelsViewed(panelIndex) = True

        Dim trackDetailsSettings As Boolean = False
        Dim hidePanels() As Boolean = Nothing

        If lastCustomSettings IsNot Nothing Then
            Select Case lastCustomSettings.ContentView.Layout
                Case ContentLayout.TrackDetail
                    trackDetailsSettings = True
                    hidePanels = lastCustomSettings.CustomTrackDetailLayout.HidePanels

                Case ContentLayout.AlbumAndTracks
                    hidePanels = lastCustomSettings.CustomAlbumAndTracksLayout.HidePanels

                Case ContentLayout.Artwork
                    hidePanels = lastCustomSettings.CustomArtworkLayout.HidePanels
            End Select
        ElseIf fixedTab Then
            Select Case fixedView.Layout
                Case ContentLayout.TrackDetail
                    trackDetailsSettings = True
                    hidePanels = Settings.LayoutConfiguration.TrackDetailLayout.HidePanels

                Case ContentLayout.AlbumAndTracks
                    hidePanels = Settings.LayoutConfiguration.AlbumAndTracksLayout.HidePanels

                Case ContentLayout.Artwork
                    hidePanels = Settings.LayoutConfiguration.ArtworkLayout.HidePanels
            End Select
        Else
            Select Case panelIndex
                Case 0
                    hidePanels = Settings.LayoutConfiguration.ArtworkLayout.HidePanels
                Case 1
                    hidePanels = Settings.LayoutConfiguration.AlbumAndTracksLayout.HidePanels
                Case 2
                    trackDetailsSettings = True
                    hidePanels = Settings.LayoutConfiguration.TrackDetailLayout.HidePanels
            End Select
        End If

        ' Only the track-detail layout moves the override section, up by the panel height minus a
        ' scaled 120. Example: at scale 1 with a zero client origin, the panel is 438 - 3 = 435
        ' high, the offset is 315, and the section's top goes from 449 to 134, then back when
        ' another layout is shown.
        If trackDetailsSettings <> showTrackDetailsSettings Then
            showTrackDetailsSettings = trackDetailsSettings

            Dim offset As Integer = (trackDetailSettingsPanel.Height - Display.GetFontScaledHeight(120))

            If showTrackDetailsSettings Then
                layoutOverrides.Top -= offset
            Else
                layoutOverrides.Top += offset
            End If
        End If

        ' When no flags apply or overrides are disabled the section is hidden; otherwise it is
        ' raised and loaded with the flags just chosen.
        If hidePanels Is Nothing OrElse disableViewOverride Then
            layoutOverrides.Visible = False
        Else
            layoutOverrides.BringToFront()
            layoutOverrides.InitialisePanelSettings(hidePanels)
        End If

        ' Raising the buttons last keeps them above the panel and override section that were just
        ' brought to front.
        configureFieldsButton.BringToFront()
        applyButton.BringToFront()
        actionButton.BringToFront()
        closeButton.BringToFront()
    End Sub

    ''' <summary>
    ''' The outgoing custom view is saved before the chosen one replaces the panel contents. In
    ''' normal mode the constructor preselects the first view before this handler is attached, so
    ''' that does not trigger a load.
    ''' </summary>
    Private Sub customViewsSelector_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        If lastCustomSettings IsNot Nothing Then
            SaveCustomView()
        End If

        LoadCustomView(customViewsSelector.SelectedItem.ToString())
        customViewsSelector.Visible = True
        customViewsSelector.BringToFront()
    End Sub

    ''' <summary>
    ''' When GetConfiguration returns Nothing, lastCustomSettings becomes Nothing and nothing is
    ''' shown. ShowPanel runs first so it can pick the view's hide flags; the panel is then refilled
    ''' with the custom layout. In fixed mode slots 1 and 2 are Nothing, so slot 0, which already
    ''' holds the matching panel, is used.
    ''' </summary>
    Private Sub LoadCustomView(ByVal name As String)
        lastCustomSettings = Settings.LayoutConfiguration.CustomViews.GetConfiguration(name)

        If lastCustomSettings IsNot Nothing Then
            Select Case lastCustomSettings.ContentView.Layout
                Case ContentLayout.Artwork
                    ShowPanel(0)
                    artworkSettingsPanel.InitialisePanelSettings(lastCustomSettings.CustomArtworkLayout)

                Case ContentLayout.AlbumAndTracks
                    ShowPanel(If(panels(1) Is Nothing, 0, 1))
                    albumAndTracksSettingsPanel.InitialisePanelSettings(lastCustomSettings.CustomAlbumAndTracksLayout)

                Case ContentLayout.TrackDetail
                    ShowPanel(If(panels(2) Is Nothing, 0, 2))
                    trackDetailSettingsPanel.InitialisePanelSettings(lastCustomSettings.CustomTrackDetailLayout)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' lastCustomSettings must be non-null. The checkbox flags go into the view's own HidePanels
    ''' and the panel's settings into its layout object, then the whole configuration is stored
    ''' under the view's name and its tabs are reloaded. The result is always True.
    ''' </summary>
    Private Function SaveCustomView() As Boolean
        Dim updateLayout As Boolean = False

        Select Case Me.lastCustomSettings.ContentView.Layout
            Case ContentLayout.Artwork
                updateLayout = layoutOverrides.UpdateHidePanelSettings(lastCustomSettings.CustomArtworkLayout.HidePanels)
                artworkSettingsPanel.SavePanelSettings(lastCustomSettings.CustomArtworkLayout)

            Case ContentLayout.AlbumAndTracks
                updateLayout = layoutOverrides.UpdateHidePanelSettings(lastCustomSettings.CustomAlbumAndTracksLayout.HidePanels)
                albumAndTracksSettingsPanel.SavePanelSettings(lastCustomSettings.CustomAlbumAndTracksLayout)

            Case ContentLayout.TrackDetail
                updateLayout = layoutOverrides.UpdateHidePanelSettings(lastCustomSettings.CustomTrackDetailLayout.HidePanels)
                trackDetailSettingsPanel.SavePanelSettings(lastCustomSettings.CustomTrackDetailLayout)
        End Select

        Settings.LayoutConfiguration.CustomViews.SaveConfiguration(lastCustomSettings.ContentView.CustomViewName, lastCustomSettings)
        ReloadContentTabs(lastCustomSettings.ContentView, updateLayout)
        Return True
    End Function

    ''' <summary>
    ''' Copies the checkbox flags into the global layout of the active panel and records in
    ''' panelsUpdateLayout whether anything changed. It does nothing while a custom view is loaded,
    ''' because those flags belong to the view, or when overrides are disabled.
    ''' </summary>
    Private Sub UpdateHidePanelSettings()
        If lastCustomSettings IsNot Nothing OrElse disableViewOverride Then
            Return
        ElseIf fixedTab Then
            Select Case fixedView.Layout
                Case ContentLayout.Artwork
                    panelsUpdateLayout(0) = layoutOverrides.UpdateHidePanelSettings(Settings.LayoutConfiguration.ArtworkLayout.HidePanels)
                Case ContentLayout.AlbumAndTracks
                    panelsUpdateLayout(1) = layoutOverrides.UpdateHidePanelSettings(Settings.LayoutConfiguration.AlbumAndTracksLayout.HidePanels)
                Case ContentLayout.TrackDetail
                    panelsUpdateLayout(2) = layoutOverrides.UpdateHidePanelSettings(Settings.LayoutConfiguration.TrackDetailLayout.HidePanels)
            End Select
        Else
            Select Case lastPanelIndex
                Case 0
                    panelsUpdateLayout(0) = layoutOverrides.UpdateHidePanelSettings(Settings.LayoutConfiguration.ArtworkLayout.HidePanels)
                Case 1
                    panelsUpdateLayout(1) = layoutOverrides.UpdateHidePanelSettings(Settings.LayoutConfiguration.AlbumAndTracksLayout.HidePanels)
                Case 2
                    panelsUpdateLayout(2) = layoutOverrides.UpdateHidePanelSettings(Settings.LayoutConfiguration.TrackDetailLayout.HidePanels)
            End Select
        End If
    End Sub


    ''' <summary>
    ''' The flag passed on is True only when no hide flags changed; for album and tracks it also
    ''' requires that the panel reports no file-list refresh is needed. Other layouts, such as
    ''' NowPlaying, reload nothing here.
    ''' </summary>
    Private Sub ReloadContentTabs(ByVal view As ContentView, ByVal updateLayout As Boolean)
        Select Case view.Layout
            Case ContentLayout.Artwork
                MusicBeeMain.ReloadContentTabs(view, Not updateLayout)
            Case ContentLayout.AlbumAndTracks
                MusicBeeMain.ReloadContentTabs(view, Not updateLayout AndAlso Not albumAndTracksSettingsPanel.IsFileListRefreshNeeded)
            Case ContentLayout.TrackDetail
                MusicBeeMain.ReloadContentTabs(view, Not updateLayout)
        End Select
    End Sub


    ''' <summary>
    ''' Update processes pending repaints so the dialog is drawn before the save work runs. Any
    ''' exception is reported and False is returned, which makes the callers keep the dialog open or
    ''' stay on the current entry.
    ''' </summary>
    Private Function SaveSettings() As Boolean
        Me.Update()

        Try
            If fixedTab Then
                If lastCustomSettings IsNot Nothing Then
                    SaveCustomView()

                Else
                    Dim updateLayout As Boolean = False

                    If Not disableViewOverride Then
                        Select Case fixedView.Layout
                            Case ContentLayout.Artwork
                                updateLayout = layoutOverrides.UpdateHidePanelSettings(Settings.LayoutConfiguration.ArtworkLayout.HidePanels)
                            Case ContentLayout.AlbumAndTracks
                                updateLayout = layoutOverrides.UpdateHidePanelSettings(Settings.LayoutConfiguration.AlbumAndTracksLayout.HidePanels)
                            Case ContentLayout.TrackDetail
                                updateLayout = layoutOverrides.UpdateHidePanelSettings(Settings.LayoutConfiguration.TrackDetailLayout.HidePanels)
                        End Select
                    End If

                    ' The fixed panel's edits go into configuration; NowPlaying tabs are not
                    ' reloaded by this dialog.
                    panels(0).UpdateConfiguration()
                    If fixedView.Layout <> ContentLayout.NowPlaying Then ReloadContentTabs(fixedView, updateLayout)
                End If

                ' Cleared on both fixed-mode paths, so the close prompt does not repeat.
                panels(0).IsDirty = False

            Else
                If lastCustomSettings IsNot Nothing Then
                    SaveCustomView()
                Else
                    Select Case lastPanelIndex
                        Case 0
                            panelsUpdateLayout(0) = layoutOverrides.UpdateHidePanelSettings(Settings.LayoutConfiguration.ArtworkLayout.HidePanels)
                        Case 1
                            panelsUpdateLayout(1) = layoutOverrides.UpdateHidePanelSettings(Settings.LayoutConfiguration.AlbumAndTracksLayout.HidePanels)
                        Case 2
                            panelsUpdateLayout(2) = layoutOverrides.UpdateHidePanelSettings(Settings.LayoutConfiguration.TrackDetailLayout.HidePanels)
                    End Select
                End If

                ' Every non-null panel pushes its edits and is marked clean, then each of the
                ' three layouts is reloaded using the change flag recorded for it.
                For i As Integer = 0 To panels.Length - 1
                    If panels(i) IsNot Nothing Then
                        panels(i).UpdateConfiguration()
                        panels(i).IsDirty = False
                    End If
                Next

                ReloadContentTabs(New ContentView(ContentLayout.Artwork), panelsUpdateLayout(0))
                ReloadContentTabs(New ContentView(ContentLayout.AlbumAndTracks), panelsUpdateLayout(1))
                ReloadContentTabs(New ContentView(ContentLayout.TrackDetail), panelsUpdateLayout(2))
            End If

            RaiseEvent ApplyChanges(Me, EventArgs.Empty)
            Return True

        Catch ex As Exception
            ErrorHandler.ReportError(ex, Nothing)
            Return False
        End Try
    End Function

    Private Sub configureFieldsButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The fields editor opens offset 20 and 30 DPI-scaled pixels from this dialog's corner; on
        ' OK all three layouts are reloaded with no hide-flag change.
        Using fieldsEditor As New FieldsLayoutEditor(New Point(Me.Left + Display.DpiScaledPx(20), Me.Top + Display.DpiScaledPx(30)))
            If fieldsEditor.ShowDialog(Me) = DialogResult.OK Then
                ReloadContentTabs(New ContentView(ContentLayout.Artwork), False)
                ReloadContentTabs(New ContentView(ContentLayout.AlbumAndTracks), False)
                ReloadContentTabs(New ContentView(ContentLayout.TrackDetail), False)
            End If
        End Using
    End Sub


    Private Sub applyButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Saves but keeps the dialog open; a failure has already been reported by SaveSettings.
        SaveSettings()
    End Sub

    Private Sub actionButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The dialog closes with OK only after a successful save; otherwise it stays open with the
        ' edits intact.
        If Not SaveSettings() Then
            Return
        End If

        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub closeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Closing still goes through OnFormClosing, which may prompt about unsaved edits and
        ' cancel the close.
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
End Class
