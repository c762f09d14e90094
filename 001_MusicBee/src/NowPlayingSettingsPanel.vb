' Edits the now playing view's settings in a panel hosted by a NowPlayingSettingsEditor. The
' constructor loads the controls from Settings.PanelConfiguration (the NowPlayingPanel and
' LyricsPanel sections) and from the left sidebar's live display state. It builds the two sidebar
' radio rows in code, and OnPaint draws their row labels. CheckedChanged handlers keep the choices
' for main panels and sidebar from showing the same element twice. Save writes everything back and
' notifies the parent editor: Apply saves and stays open, the action button saves and then closes
' with OK, and Close closes with Cancel without saving.
Imports MusicBee.Controls

Friend NotInheritable Class NowPlayingSettingsPanel
    Inherits DesignerPanel

    ''' <summary>
    ''' Layout is suspended while captions are set and positions are computed from control edges,
    ''' then resumed once. The radio rows must exist before any Checked value is loaded into them.
    ''' </summary>
    Public Sub New(parent As NowPlayingSettingsEditor)
        Me.settingsEditor = parent
        SuspendLayout()
        InitializeComponent()
        ' Designer-created captions are translated as a group first, so the individual captions
        ' set below replace those translations.
        Localisation.SetTranslatedValues("CPL", Me.Controls)

        currentTabOveridesLabel.Text = Localisation.GetTranslation("MBL.msg.setfcMto2", "Overrides for the current MusicBee tab:")
        ' The translated lyrics caption has its colons removed, and the result is reused for the
        ' left and right main panel variants, as is the artist biography caption.
        showLyrics.Text = Localisation.GetTranslation("Sys.ctl.F2A42B33", "lyrics:").Replace(":", "")
        showLyricsLeft.Text = showLyrics.Text
        showLyricsRight.Text = showLyrics.Text
        showArtistBio.Text = Localisation.GetTranslation("MBL.msg.artistbio", "artist biography")
        showArtistBioLeft.Text = showArtistBio.Text
        showArtistBioRight.Text = showArtistBio.Text
        playingTracksLayoutButton.Text = Localisation.GetTranslation("Sys.msg.CustLayout", "Customise Layout")
        playingTracksLayoutButton.Font = Fonts.Small

        ' This runs before any Left, Right or Bottom below is read, so positions are computed from
        ' the controls' final sizes.
        ScaleToFont()

        ' The rows start past the wider of the two labels that OnPaint draws. For example, with
        ' labels 70 and 85 px wide, buttons start 85 px plus 15 scaled px right of the overrides
        ' label's left edge.
        leftPromptWidth = TextRendering.MeasureText(Localisation.GetTranslation("MBL.msg.leftsid", "left sidebar"), Fonts.Default).Width
        Dim rightPromptWidth = TextRendering.MeasureText(Localisation.GetTranslation("MBL.msg.righsid", "right sidebar"), Fonts.Default).Width
        If rightPromptWidth > leftPromptWidth Then leftPromptWidth = rightPromptWidth
        ' The rows start 5 scaled px below the overrides label, and OnPaint draws its labels from
        ' 4 scaled px below it, so each label lines up with its row.
        Dim rbPos = New Point(currentTabOveridesLabel.Left + leftPromptWidth + Display.DpiScaledPx(15), currentTabOveridesLabel.Bottom + Display.DpiScaledPx(5))
        Dim iGroupId = 0
        ' Builds one row of three buttons (show, hide, hide auto-open) for each sidebar. Each row
        ' gets its own GroupId (0 for left, 1 for right), so checking a button in one row does not
        ' clear the other row. Each button is placed 2 scaled px after the previous button's
        ' Right, which is read after Initialise. The next row moves down by TextBox.DefaultHeight,
        ' the same step OnPaint uses.
        For Each rbList In {showLeftSidebarOption, showRightSidebarOption}
            Dim buttonX As Integer = rbPos.X
            For j = 0 To 2
                Dim rb As New RadioButton
                Select Case j
                    Case 0
                        rb.Text = Localisation.GetTranslation("MBL.msg.show", "show")
                    Case 1
                        rb.Text = Localisation.GetTranslation("MBL.msg.hide", "hide")
                    Case Else
                        rb.Text = Localisation.GetTranslation("MBL.msg.hideau", "hide (auto-open)")
                End Select
                rb.GroupId = iGroupId
                rb.ShowFocusCues = False
                rb.Location = New Point(buttonX, rbPos.Y)
                rb.Initialise()
                rbList(j) = rb
                buttonX = rb.Right + Display.DpiScaledPx(2)
            Next
            ' The whole filled row is added to the panel at once.
            Me.Controls.AddRange(CType(rbList, System.Windows.Forms.Control()))
            iGroupId += 1
            rbPos.Y += TextBox.DefaultHeight
        Next

        ' The left row mirrors the sidebar's current state. Any state other than Hide or
        ' HideAutoOpen selects show.
        Select Case MusicBeeMain.CurrentPanelState(ApplicationPanelId.LeftSidebar)
            Case PanelDisplayState.HideAutoOpen
                showLeftSidebarOption(2).Checked = True
            Case PanelDisplayState.Hide
                showLeftSidebarOption(1).Checked = True
            Case Else
                showLeftSidebarOption(0).Checked = True
        End Select
        ' The right sidebar setting is only a boolean, so just show and hide apply and the third
        ' button is hidden. Save reads the hide button (index 1) back into HideRightSidebar.
        showRightSidebarOption(0).Checked = Not Settings.PanelConfiguration.NowPlayingPanel.HideRightSidebar
        showRightSidebarOption(1).Checked = Settings.PanelConfiguration.NowPlayingPanel.HideRightSidebar
        showRightSidebarOption(2).Visible = False

        artistPicturesFromWeb.Checked = Settings.PanelConfiguration.NowPlayingPanel.RetrieveWebArtistPictures
        fromFlickr.Left = artistPicturesFromWeb.Right + Display.DpiScaledPx(5)
        ' Each artist biography option sits 8 scaled px right of the lyrics option on the same
        ' side.
        showArtistBioLeft.Left = showLyricsLeft.Right + Display.DpiScaledPx(8)
        showArtistBioRight.Left = showLyricsRight.Right + Display.DpiScaledPx(8)
        ' All three list layout options share one x. The layout button is placed 20 scaled px past
        ' the wider of the album-and-tracks and thumbnail options.
        nowPlayingTrackDetails.Left = nowPlayingLayoutLabel.Right + Display.DpiScaledPx(5)
        nowPlayingAlbumAndTracks.Left = nowPlayingTrackDetails.Left
        nowPlayingThumbAndDetail.Left = nowPlayingTrackDetails.Left
        Dim maxLayoutOptionsWidth = nowPlayingAlbumAndTracks.Width
        If nowPlayingThumbAndDetail.Width > maxLayoutOptionsWidth Then maxLayoutOptionsWidth = nowPlayingThumbAndDetail.Width
        playingTracksLayoutButton.Left = nowPlayingTrackDetails.Left + maxLayoutOptionsWidth + Display.DpiScaledPx(20)

        ' These handlers are attached before the stored values are loaded below. Any load that
        ' changes a Checked value therefore runs them, which sets the dependent enabled states and
        ' the layout button's position.
        AddHandler showLeftPanel.CheckedChanged, AddressOf showLeftPanel_CheckedChanged
        AddHandler showRightPanel.CheckedChanged, AddressOf showRightPanel_CheckedChanged
        AddHandler showLyrics.CheckedChanged, AddressOf showLyrics_CheckedChanged
        AddHandler showArtistBio.CheckedChanged, AddressOf showArtistBio_CheckedChanged
        AddHandler lyricsCustomColour.Click, AddressOf lyricsCustomColor_Click
        AddHandler overrideLyricsFont.Click, AddressOf overrideLyricsFont_Click
        AddHandler nowPlayingTrackDetails.CheckedChanged, AddressOf nowPlayingLayout_CheckedChanged
        AddHandler nowPlayingAlbumAndTracks.CheckedChanged, AddressOf nowPlayingLayout_CheckedChanged
        AddHandler nowPlayingThumbAndDetail.CheckedChanged, AddressOf nowPlayingLayout_CheckedChanged

        fromFlickr.Left = artistPicturesFromWeb.Right + Display.DpiScaledPx(2)
        fromFlickr.Checked = Settings.PanelConfiguration.NowPlayingPanel.IncludeFlickrArtistPictures

        ' A main panel with no element holds the default value (Nothing). The lyrics option is
        ' checked for every element except ArtistBiography, including when no panel is shown, so
        ' exactly one option of each pair is checked.
        showLeftPanel.Checked = Settings.PanelConfiguration.NowPlayingPanel.Layout.LeftMainPanelElement <> Nothing
        showLyricsLeft.Checked = Settings.PanelConfiguration.NowPlayingPanel.Layout.LeftMainPanelElement <> ControlClassId.ArtistBiography
        showArtistBioLeft.Checked = Settings.PanelConfiguration.NowPlayingPanel.Layout.LeftMainPanelElement = ControlClassId.ArtistBiography
        showRightPanel.Checked = Settings.PanelConfiguration.NowPlayingPanel.Layout.RightMainPanelElement <> Nothing
        showLyricsRight.Checked = Settings.PanelConfiguration.NowPlayingPanel.Layout.RightMainPanelElement <> ControlClassId.ArtistBiography
        showArtistBioRight.Checked = Settings.PanelConfiguration.NowPlayingPanel.Layout.RightMainPanelElement = ControlClassId.ArtistBiography
        ' Each sidebar option is checked only when it matches the stored element. Any other
        ' element leaves all three unchecked, and Save then treats that as PlayingTracks.
        showNowPlayingList.Checked = Settings.PanelConfiguration.NowPlayingPanel.Layout.RightSidebarElement = ControlClassId.PlayingTracks
        showLyrics.Checked = Settings.PanelConfiguration.NowPlayingPanel.Layout.RightSidebarElement = ControlClassId.Lyrics
        showArtistBio.Checked = Settings.PanelConfiguration.NowPlayingPanel.Layout.RightSidebarElement = ControlClassId.ArtistBiography

        ' When Feature is 0, only one main panel checkbox is kept. It is forced on, disabled and
        ' given the right panel's caption, and all right-side controls are hidden. Save still
        ' reads the hidden right checkbox as loaded.
        If Settings.PanelConfiguration.NowPlayingPanel.Layout.Feature = 0 Then
            showLeftPanel.Enabled = False
            showLeftPanel.Checked = True
            showLeftPanel.Text = showRightPanel.Text
            showRightPanel.Visible = False
            showArtistBioRight.Visible = False
            showLyricsRight.Visible = False
        End If
        ' Overlay is shown as checked only when it is stored and DefaultTab is not 0.
        ' SetOverlayPanelsToSelectedBackground below also handles tab 4.
        overlayRightSidebar.Checked = Settings.PanelConfiguration.NowPlayingPanel.Layout.OverlayControlsOnPicture AndAlso Settings.PanelConfiguration.NowPlayingPanel.DefaultTab <> 0
        ' The sidebar player counts as on for any dock other than the default. Save writes back
        ' either Right or Nothing.
        showSidebarPlayer.Checked = Settings.PanelConfiguration.NowPlayingPanel.SidebarPlayerDock <> Nothing
        ' List types other than the two named ones select the track details option.
        Select Case Settings.PanelConfiguration.NowPlayingPanel.Layout.ListType
            Case MediaListType.SmallAlbumAndTracks
                nowPlayingAlbumAndTracks.Checked = True
            Case MediaListType.Thumbnail
                nowPlayingThumbAndDetail.Checked = True
            Case Else
                nowPlayingTrackDetails.Checked = True
        End Select
        lyricsFont.Configure(AddressOf lyricsFont_Click, Fonts.Default, False)
        lyricsCustomColour.Colors = Settings.CurrentTheme.Colors.InputPanel
        ' Save stores Color.Empty when no custom colour is chosen, and Color.Empty has an ARGB
        ' value of 0, so 0 is read as "no custom colour".
        If Settings.PanelConfiguration.LyricsPanel.CustomColor.ToArgb() = 0 Then
            lyricsCustomColour.Checked = False
        Else
            lyricsCustomColour.Checked = True
            ' The saved colour becomes the button's foreground so that the button itself shows it.
            ' UpdateColors below applies it in both branches.
            lyricsCustomColour.Colors.Default.ForeColor = Settings.PanelConfiguration.LyricsPanel.CustomColor
        End If
        lyricsCustomColour.UpdateColors()
        lyricsFont.Left = overrideLyricsFont.Right + 5
        ' The override is on exactly when a default lyrics font is stored. Otherwise the font
        ' control gets Nothing.
        overrideLyricsFont.Checked = (Settings.PanelConfiguration.LyricsPanel.DefaultFont IsNot Nothing)
        lyricsFont.Font = Settings.PanelConfiguration.LyricsPanel.DefaultFont

        showVisualiser.Checked = Settings.PanelConfiguration.NowPlayingPanel.Layout.ShowVisualiser
        showTrackInfo.Checked = Settings.PanelConfiguration.NowPlayingPanel.Layout.ShowTrackDetails
        SetOverlayPanelsToSelectedBackground()

        ' The track fields panel sits 18 scaled px indented and 2 scaled px below the track info
        ' checkbox. It loads the stored TrackDetails, and Save calls its own Save.
        trackFieldsPanel.Location = New Point(showTrackInfo.Left + Display.DpiScaledPx(18), showTrackInfo.Bottom + Display.DpiScaledPx(2))
        Me.Controls.Add(trackFieldsPanel)
        trackFieldsPanel.Load(Settings.PanelConfiguration.NowPlayingPanel.Layout.TrackDetails)

        ' Web artist picture options only apply when DefaultTab is 1. Otherwise they are hidden
        ' and the controls below move up by the freed space. For example, with pictures at Top 100
        ' and visualiser at Top 125, the gap is 25 and the visualiser moves to 100.
        If Settings.PanelConfiguration.NowPlayingPanel.DefaultTab <> 1 Then
            artistPicturesFromWeb.Visible = False
            fromFlickr.Visible = False
            Dim gap = showVisualiser.Top - artistPicturesFromWeb.Top
            showVisualiser.Top -= gap
            showRightPanel.Top -= gap
            showLyricsRight.Top -= gap
            showArtistBioRight.Top -= gap
        End If
        ResumeLayout()

        ' The button handlers are attached last, after the layout has resumed.
        AddHandler playingTracksLayoutButton.Click, AddressOf nowPlayingLayoutButton_Click
        AddHandler applyButton.Click, AddressOf applyButton_Click
        AddHandler actionButton.Click, AddressOf actionButton_Click
        AddHandler closeButton.Click, AddressOf closeButton_Click
    End Sub

    ''' <summary>
    ''' Writes every control back into the settings and then notifies the parent editor. The
    ''' function always returns True, so the action button always closes afterwards. The close
    ''' button's caption is switched to the localised close text.
    ''' </summary>
    Private Function Save() As Boolean
        closeButton.Text = Localisation.CloseValue
        Settings.PanelConfiguration.NowPlayingPanel.RetrieveWebArtistPictures = artistPicturesFromWeb.Checked
        Settings.PanelConfiguration.NowPlayingPanel.IncludeFlickrArtistPictures = fromFlickr.Checked
        ' An unchecked main panel stores Nothing. A checked one stores ArtistBiography or Lyrics,
        ' depending on which option is selected.
        Settings.PanelConfiguration.NowPlayingPanel.Layout.LeftMainPanelElement = If(Not showLeftPanel.Checked, Nothing, If(showArtistBioLeft.Checked, ControlClassId.ArtistBiography, ControlClassId.Lyrics))
        Settings.PanelConfiguration.NowPlayingPanel.Layout.RightMainPanelElement = If(Not showRightPanel.Checked, Nothing, If(showArtistBioRight.Checked, ControlClassId.ArtistBiography, ControlClassId.Lyrics))
        ' Two main panels holding the same element are not kept. The right one becomes Control
        ' instead. This also happens when both panels are unchecked, because both then hold
        ' Nothing.
        If Settings.PanelConfiguration.NowPlayingPanel.Layout.RightMainPanelElement = Settings.PanelConfiguration.NowPlayingPanel.Layout.LeftMainPanelElement Then
            Settings.PanelConfiguration.NowPlayingPanel.Layout.RightMainPanelElement = ControlClassId.Control
        End If
        ' The first checked sidebar option wins. If the chosen element already fills a main panel,
        ' the sidebar falls back to PlayingTracks. For example, lyrics in both the sidebar and the
        ' left panel gives a PlayingTracks sidebar.
        Select Case True
            Case showLyrics.Checked
                Settings.PanelConfiguration.NowPlayingPanel.Layout.RightSidebarElement = If(Settings.PanelConfiguration.NowPlayingPanel.Layout.LeftMainPanelElement = ControlClassId.Lyrics OrElse Settings.PanelConfiguration.NowPlayingPanel.Layout.RightMainPanelElement = ControlClassId.Lyrics, ControlClassId.PlayingTracks, ControlClassId.Lyrics)
            Case showArtistBio.Checked
                Settings.PanelConfiguration.NowPlayingPanel.Layout.RightSidebarElement = If(Settings.PanelConfiguration.NowPlayingPanel.Layout.LeftMainPanelElement = ControlClassId.ArtistBiography OrElse Settings.PanelConfiguration.NowPlayingPanel.Layout.RightMainPanelElement = ControlClassId.ArtistBiography, ControlClassId.PlayingTracks, ControlClassId.ArtistBiography)
            Case Else
                Settings.PanelConfiguration.NowPlayingPanel.Layout.RightSidebarElement = ControlClassId.PlayingTracks
        End Select
        Settings.PanelConfiguration.NowPlayingPanel.Layout.OverlayControlsOnPicture = overlayRightSidebar.Checked
        Settings.PanelConfiguration.NowPlayingPanel.SidebarPlayerDock = If(showSidebarPlayer.Checked, WindowDock.Right, Nothing)
        Select Case True
            Case nowPlayingAlbumAndTracks.Checked
                Settings.PanelConfiguration.NowPlayingPanel.Layout.ListType = MediaListType.SmallAlbumAndTracks
            Case nowPlayingThumbAndDetail.Checked
                Settings.PanelConfiguration.NowPlayingPanel.Layout.ListType = MediaListType.Thumbnail
            Case Else
                Settings.PanelConfiguration.NowPlayingPanel.Layout.ListType = MediaListType.TrackDetail
        End Select
        ' Color.Empty is the "no custom colour" marker that the constructor tests through ToArgb.
        If Not lyricsCustomColour.Checked Then
            Settings.PanelConfiguration.LyricsPanel.CustomColor = Color.Empty
        Else
            Settings.PanelConfiguration.LyricsPanel.CustomColor = lyricsCustomColour.Colors.Default.ForeColor
        End If
        ' The bold lyrics font is always derived from the default one with a bold style, and both
        ' are cleared together.
        If Not overrideLyricsFont.Checked Then
            Settings.PanelConfiguration.LyricsPanel.DefaultFont = Nothing
            Settings.PanelConfiguration.LyricsPanel.BoldFont = Nothing
        Else
            Settings.PanelConfiguration.LyricsPanel.DefaultFont = lyricsFont.Font
            Settings.PanelConfiguration.LyricsPanel.BoldFont = New Font(Settings.PanelConfiguration.LyricsPanel.DefaultFont, FontStyle.Bold)
        End If
        Settings.PanelConfiguration.NowPlayingPanel.Layout.ShowVisualiser = showVisualiser.Checked
        Settings.PanelConfiguration.NowPlayingPanel.Layout.ShowTrackDetails = showTrackInfo.Checked
        trackFieldsPanel.Save()
        ' The right sidebar is hidden exactly when its hide button is selected.
        Settings.PanelConfiguration.NowPlayingPanel.HideRightSidebar = showRightSidebarOption(1).Checked

        ' A left sidebar with neither show nor hide selected is treated as auto-open. The live
        ' state and the main window are updated only when this value differs from the current
        ' state.
        Dim leftSidebarState = If(showLeftSidebarOption(0).Checked, PanelDisplayState.Show, If(showLeftSidebarOption(1).Checked, PanelDisplayState.Hide, PanelDisplayState.HideAutoOpen))
        If leftSidebarState <> MusicBeeMain.CurrentPanelState(ApplicationPanelId.LeftSidebar) Then
            MusicBeeMain.CurrentPanelState(ApplicationPanelId.LeftSidebar) = leftSidebarState
            ' Painting of the main window is suspended while the panels are reconfigured. The
            ' Finally block makes sure painting resumes and the window repaints even if the
            ' reconfiguration throws.
            Win32.SuspendPaint(MusicBeeApplication.MainWindow)
            Try
                MusicBeeMain.OnPanelConfigurationChanged(False)
            Finally
                Win32.ResumePaint(MusicBeeApplication.MainWindow, True)
            End Try
        End If
        ' The parent editor is notified only after all settings have been written.
        settingsEditor.OnApplyChanges()
        Return True
    End Function

    Private Sub SetBackgroundFeatureElementsEnabled(enabled As Boolean)
        artistPicturesFromWeb.Enabled = enabled AndAlso Settings.PanelConfiguration.NowPlayingPanel.DefaultTab = 1
        fromFlickr.Enabled = enabled AndAlso Settings.PanelConfiguration.NowPlayingPanel.DefaultTab = 1
        overlayRightSidebar.Enabled = enabled AndAlso Settings.PanelConfiguration.NowPlayingPanel.DefaultTab <> 0
        showSidebarPlayer.Enabled = enabled
        showNowPlayingList.Enabled = enabled
        nowPlayingTrackDetails.Enabled = enabled
        nowPlayingAlbumAndTracks.Enabled = enabled
        nowPlayingThumbAndDetail.Enabled = enabled
        showLyrics.Enabled = enabled
        lyricsCustomColour.Enabled = enabled
        overrideLyricsFont.Enabled = enabled
        lyricsFont.Enabled = enabled
        showArtistBio.Enabled = enabled
        showVisualiser.Enabled = enabled
    End Sub

    ''' <summary>
    ''' Overlay applies only when DefaultTab is neither 0 nor 4. For tab 0 it is also unchecked, so
    ''' Save stores False.
    ''' </summary>
    Private Sub SetOverlayPanelsToSelectedBackground()
        overlayRightSidebar.Enabled = Settings.PanelConfiguration.NowPlayingPanel.DefaultTab <> 0 AndAlso Settings.PanelConfiguration.NowPlayingPanel.DefaultTab <> 4
        If Settings.PanelConfiguration.NowPlayingPanel.DefaultTab = 0 Then overlayRightSidebar.Checked = False
    End Sub

    ''' <summary>
    ''' A side's element choices are usable only while that side's main panel is shown.
    ''' </summary>
    Private Sub showLeftPanel_CheckedChanged(sender As Object, e As EventArgs)
        showLyricsLeft.Enabled = showLeftPanel.Checked
        showArtistBioLeft.Enabled = showLeftPanel.Checked
    End Sub

    Private Sub showRightPanel_CheckedChanged(sender As Object, e As EventArgs)
        showLyricsRight.Enabled = showRightPanel.Checked
        showArtistBioRight.Enabled = showRightPanel.Checked
    End Sub

    ''' <summary>
    ''' Choosing lyrics for the sidebar turns off any main panel currently set to lyrics, so lyrics
    ''' is not shown twice. The artist biography handler below does the same for the biography.
    ''' </summary>
    Private Sub showLyrics_CheckedChanged(sender As Object, e As EventArgs)
        If showLyrics.Checked Then
            If showLyricsLeft.Checked Then showLeftPanel.Checked = False
            If showLyricsRight.Checked Then showRightPanel.Checked = False
        End If
    End Sub

    Private Sub showArtistBio_CheckedChanged(sender As Object, e As EventArgs)
        If showArtistBio.Checked Then
            If showArtistBioLeft.Checked Then showLeftPanel.Checked = False
            If showArtistBioRight.Checked Then showRightPanel.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' Acts on the checkbox's state after the click. Unchecking restores the theme's input panel
    ''' colours. Checking opens a colour dialog preset to the theme's lyrics text colour, and
    ''' cancelling that dialog unchecks the box again.
    ''' </summary>
    Private Sub lyricsCustomColor_Click(sender As Object, e As EventArgs)
        If Not lyricsCustomColour.Checked Then
            lyricsCustomColour.Colors = Settings.CurrentTheme.Colors.InputPanel
        Else
            Using cd As New ColorDialog
                cd.Color = Settings.CurrentTheme.Colors.LyricsPanel.Body.Default.ForeColor
                If cd.ShowDialog(Me) <> DialogResult.OK Then
                    lyricsCustomColour.Checked = False
                Else
                    lyricsCustomColour.Colors.Default.ForeColor = cd.Color
                End If
            End Using
        End If
        ' Either branch changes Colors, so the colours are reapplied and the control is repainted.
        lyricsCustomColour.UpdateColors()
        lyricsCustomColour.Invalidate()
    End Sub

    ''' <summary>
    ''' Turning the override on lets the user pick a font right away. Turning it off clears the
    ''' font, which Save then stores as Nothing.
    ''' </summary>
    Private Sub overrideLyricsFont_Click(sender As Object, e As EventArgs)
        If overrideLyricsFont.Checked Then
            lyricsFont.SetFont()
        Else
            lyricsFont.Font = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The constructor passes this as the font control's click callback, so picking a font there
    ''' also turns on the override.
    ''' </summary>
    Private Sub lyricsFont_Click()
        overrideLyricsFont.Checked = True
    End Sub

    ''' <summary>
    ''' The layout button is disabled for the track details list. It moves to 2 scaled px above
    ''' whichever layout option is checked, so it stays beside the current choice.
    ''' </summary>
    Private Sub nowPlayingLayout_CheckedChanged(sender As Object, e As EventArgs)
        playingTracksLayoutButton.Enabled = Not nowPlayingTrackDetails.Checked
        Dim y As Integer
        Select Case True
            Case nowPlayingThumbAndDetail.Checked
                y = nowPlayingThumbAndDetail.Top
            Case nowPlayingAlbumAndTracks.Checked
                y = nowPlayingAlbumAndTracks.Top
            Case Else
                y = nowPlayingTrackDetails.Top
        End Select
        playingTracksLayoutButton.Top = y - Display.DpiScaledPx(2)
    End Sub

    ''' <summary>
    ''' Opens the layout editor for the content layout that matches the checked list option. When
    ''' the editor applies changes, the matching ListType is written at once and the parent editor
    ''' is notified, even if this panel is never saved. The lambda uses selectedLayout as it was
    ''' when the editor opened, and the editor is disposed once its modal dialog closes.
    ''' </summary>
    Private Sub nowPlayingLayoutButton_Click(sender As Object, e As EventArgs)
        Dim selectedLayout As ContentLayout
        Select Case True
            Case nowPlayingThumbAndDetail.Checked
                selectedLayout = ContentLayout.NowPlaying
            Case nowPlayingAlbumAndTracks.Checked
                selectedLayout = ContentLayout.AlbumAndTracks
            Case Else
                selectedLayout = ContentLayout.TrackDetail
        End Select
        Using editor As New PanelLayoutEditor(MusicBeeApplication.DefaultWindowLocation, -1, New ContentView(selectedLayout), True)
            AddHandler editor.ApplyChanges, Sub(sender2, e2)
                                                Select Case selectedLayout
                                                    Case ContentLayout.AlbumAndTracks
                                                        Settings.PanelConfiguration.NowPlayingPanel.Layout.ListType = MediaListType.SmallAlbumAndTracks
                                                    Case ContentLayout.NowPlaying
                                                        Settings.PanelConfiguration.NowPlayingPanel.Layout.ListType = MediaListType.Thumbnail
                                                    Case Else
                                                        Settings.PanelConfiguration.NowPlayingPanel.Layout.ListType = MediaListType.TrackDetail
                                                End Select
                                                settingsEditor.OnApplyChanges()
                                            End Sub
            editor.ShowDialog(Me)
        End Using
    End Sub

    Private Sub applyButton_Click(sender As Object, e As EventArgs)
        Save()
    End Sub

    ''' <summary>
    ''' Closes with OK only when Save reports success.
    ''' </summary>
    Private Sub actionButton_Click(sender As Object, e As EventArgs)
        If Save() Then OnPanelClosing(DialogResult.OK)
    End Sub

    Private Sub closeButton_Click(sender As Object, e As EventArgs)
        OnPanelClosing(DialogResult.Cancel)
    End Sub

    ''' <summary>
    ''' Draws the two sidebar row labels, which are not controls, at 4 scaled px below the overrides
    ''' label. The second label is drawn TextBox.DefaultHeight lower, the same spacing the
    ''' constructor uses between the radio rows.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim colPos = New Point(currentTabOveridesLabel.Left, currentTabOveridesLabel.Bottom + Display.DpiScaledPx(4))
        Settings.CurrentTheme.Colors.InputPanel.Default.DrawText(e.Graphics, Localisation.GetTranslation("MBL.msg.leftsid", "left sidebar"), Fonts.Default, colPos, TextPaddingStyle.None)
        colPos.Y += TextBox.DefaultHeight
        Settings.CurrentTheme.Colors.InputPanel.Default.DrawText(e.Graphics, Localisation.GetTranslation("MBL.msg.righsid", "right sidebar"), Fonts.Default, colPos, TextPaddingStyle.None)
    End Sub

    ''' <summary>
    ''' This is the parent editor, notified after Save and after the layout editor applies changes.
    ''' </summary>
    Private ReadOnly settingsEditor As NowPlayingSettingsEditor
    Private ReadOnly trackFieldsPanel As New TrackInformationFieldsPanel(True)
    ''' <summary>
    ''' Each array holds three buttons (upper bound 2) in the order show, hide, hide auto-open. The
    ''' constructor fills them, and Save reads them by index.
    ''' </summary>
    Private ReadOnly showLeftSidebarOption As RadioButton() = New RadioButton(2) {}
    Private ReadOnly showRightSidebarOption As RadioButton() = New RadioButton(2) {}
    ''' <summary>
    ''' This is the wider of the two sidebar label widths, measured once in the constructor in the
    ''' default font.
    ''' </summary>
    Private ReadOnly leftPromptWidth As Integer
    Private ReadOnly restartText As String = Localisation.GetTranslation("Sys.btn.Restart", "Restart")
End Class
