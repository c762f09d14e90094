' Lets the user edit the compact player's settings and, from a nested dialog, its track
' information fields. The constructor builds the controls and copies the current settings into
' them. It attaches the CheckedChanged handlers before setting any Checked values, so loading the
' settings already runs the enable and visibility rules. Save writes every control back into
' Settings.PanelConfiguration and refreshes the running compact player. The apply, save and close
' buttons differ only in whether Save runs and which DialogResult is passed to OnPanelClosing.
Imports MusicBee.Media

Partial Class CompactPlayerSettingsPanel

    ''' <summary>
    ''' The owning editor, used only to place the track information dialog relative to its top-left
    ''' corner.
    ''' </summary>
    Private ReadOnly settingsEditor As CompactPlayerSettingsEditor
    ''' <summary>
    ''' The field column list shown above the now playing label; Save copies its Fields into the
    ''' compact player settings.
    ''' </summary>
    Private ReadOnly trackDetailFields As New FieldsListView(PanelContainer.CompactPlayer)

    ''' <summary>
    ''' Modal dialog that edits the compact player's track details layout through a
    ''' TrackInformationFieldsPanel. Only the save button writes anything back.
    ''' </summary>
    Private Class TrackInfoSettingsEditor
        Inherits Controls.Form

        Private ReadOnly mainPanel As New Controls.DesignerPanel
        Private ReadOnly trackFieldsPanel As New TrackInformationFieldsPanel(True)
        Private ReadOnly closeButton As New Controls.Button
        Private ReadOnly actionButton As New Controls.Button

        ''' <summary>
        ''' pt is the requested top-left position for the dialog; the caller passes a point offset
        ''' from the settings editor.
        ''' </summary>
        Public Sub New(ByVal pt As Point)
            Text = Localisation.GetTranslation("Main.msg.TrIn", "Track Information")

            ' Sizes the panel around the fields panel, leaving 25 scaled pixels of margin on the
            ' left and top and room below for the buttons.
            mainPanel.Size = New Size(trackFieldsPanel.Width + Display.DpiScaledPx(35), trackFieldsPanel.Height + Display.DpiScaledPx(100))
            mainPanel.Location = SetClientSize(mainPanel.Size)

            trackFieldsPanel.Location = New Point(Display.DpiScaledPx(25), Display.DpiScaledPx(25))

            Dim buttonWidth As Integer = Display.GetFontScaledWidth(75)
            closeButton.Text = Localisation.CloseValue
            ' Anchors the close button to the bottom-right corner of the panel, 18 scaled pixels
            ' in from the right and 8 up from the bottom.
            closeButton.Bounds = New Rectangle(mainPanel.Width - buttonWidth - Display.DpiScaledPx(18), mainPanel.Height - MusicBee.Controls.Button.DefaultHeight - Display.DpiScaledPx(8), buttonWidth, MusicBee.Controls.Button.DefaultHeight)
            actionButton.Text = Localisation.SaveValue
            ' Puts the save button immediately left of the close button, with a 10 scaled pixel
            ' gap, on the same row.
            actionButton.Bounds = New Rectangle(closeButton.Left - buttonWidth - Display.DpiScaledPx(10), closeButton.Top, buttonWidth, MusicBee.Controls.Button.DefaultHeight)

            mainPanel.Controls.AddRange(New Control() {actionButton, closeButton, trackFieldsPanel})

            closeButton.Initialise()
            actionButton.Initialise()

            Controls.Add(mainPanel)
            SetBoundedLocation(Me, pt, True)

            ' Loads the fields from the stored compact player layout; trackFieldsPanel.Save in
            ' actionButton_Click writes them back.
            trackFieldsPanel.Load(Settings.PanelConfiguration.CompactPlayer.Layout.TrackDetails)
            ' Starts as Cancel, so a dialog shut by any path other than the save button reports
            ' Cancel.
            DialogResult = DialogResult.Cancel

            AddHandler actionButton.Click, AddressOf actionButton_Click
            AddHandler closeButton.Click, AddressOf closeButton_Click
        End Sub

        ''' <summary>
        ''' Saves the panel's fields, then refreshes the compact player if one exists so it shows
        ''' the new layout at once.
        ''' </summary>
        Private Sub actionButton_Click(ByVal sender As Object, ByVal e As EventArgs)
            trackFieldsPanel.Save()
            If MusicBeeApplication.CompactPlayer IsNot Nothing Then
                MusicBeeApplication.CompactPlayer.UpdateConfiguration()
            End If
            DialogResult = DialogResult.OK
            Close()
        End Sub

        Private Sub closeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
            DialogResult = DialogResult.Cancel
            Close()
        End Sub
    End Class

    ''' <summary>
    ''' rightSidebarWidth sets the width of the track detail field list.
    ''' </summary>
    Public Sub New(ByVal parent As CompactPlayerSettingsEditor, ByVal rightSidebarWidth As Integer)
        Me.settingsEditor = parent

        ' Layout is suspended while controls are created, scaled and moved, then resumed once at
        ' ResumeLayout.
        SuspendLayout()

        InitializeComponent()

        Localisation.SetTranslatedValues("CPL", Controls)

        nowPlayingInfoLabel.Font = Fonts.Small

        ScaleToFont()

        ' Places the field list directly above nowPlayingInfoLabel, one column header high plus a
        ' 4 scaled pixel gap, so only its headers show.
        trackDetailFields.Bounds = New Rectangle(nowPlayingInfoLabel.Left, nowPlayingInfoLabel.Top - MusicBee.Controls.ListView.ColumnsHeaderHeight - Display.DpiScaledPx(4), rightSidebarWidth, MusicBee.Controls.ListView.ColumnsHeaderHeight)
        trackDetailFields.ShowBorders = True
        trackDetailFields.MinimumColumnIndex = 2
        ' If the compact player has no fields of its own, it starts from a new list holding the
        ' playing tracks sidebar's fields. Being a separate list, later edits here do not change
        ' the sidebar's list.
        If Settings.PanelConfiguration.CompactPlayer.TrackDetailFields.Count = 0 Then Settings.PanelConfiguration.CompactPlayer.TrackDetailFields = New List(Of Field)(Settings.PanelConfiguration.PlayingTracks.SideBar.TrackDetailFields)
        trackDetailFields.SetColumns(Settings.PanelConfiguration.CompactPlayer.TrackDetailFields)
        trackDetailFields.UpdateConfiguration(True)
        Controls.Add(trackDetailFields)

        nowPlayingInfoLabel.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight

        fromFlickr.Left = artistPicturesFromWeb.Right + Display.DpiScaledPx(5)
        nowPlayingTrackDetails.Left = nowPlayingLayoutLabel.Right + Display.DpiScaledPx(5)
        nowPlayingAlbumAndTracks.Left = nowPlayingTrackDetails.Right + Display.DpiScaledPx(8)
        nowPlayingThumbAndDetail.Left = nowPlayingAlbumAndTracks.Right + Display.DpiScaledPx(8)

        trackInfoButton.Text = Localisation.GetTranslation("Main.msg.TrIn", "Track Information") + "..."

        ResumeLayout()

        ' The handlers are attached before the Checked values below are loaded. Each load that
        ' changes a value therefore runs its handler and sets the dependent controls' enabled and
        ' visible state.
        AddHandler backgroundArtist.CheckedChanged, AddressOf backgroundArtist_CheckedChanged
        AddHandler backgroundColourMix.CheckedChanged, AddressOf backgroundColorMix_CheckedChanged
        AddHandler backgroundAlbumCover.CheckedChanged, AddressOf backgroundAlbumCover_CheckedChanged
        AddHandler backgroundTheatreSkin.CheckedChanged, AddressOf backgroundTheatreSkin_CheckedChanged
        AddHandler overlayPanels.CheckedChanged, AddressOf overlayPanels_CheckedChanged
        AddHandler showAlbumCover.CheckedChanged, AddressOf showAlbumCover_CheckedChanged
        AddHandler lyricsCustomColour.Click, AddressOf lyricsCustomColour_Click
        AddHandler overrideLyricsFont.Click, AddressOf overrideLyricsFont_Click
        AddHandler trackInfoButton.Click, AddressOf trackInfoButton_Click

        backgroundArtist.Checked = Settings.PanelConfiguration.CompactPlayer.Layout.Feature = NowPlayingFeatureType.ArtistPicture
        backgroundAlbumCover.Checked = Settings.PanelConfiguration.CompactPlayer.Layout.Feature = NowPlayingFeatureType.AlbumPictureOnly
        backgroundColourMix.Checked = Settings.PanelConfiguration.CompactPlayer.Layout.Feature = NowPlayingFeatureType.AlbumColorMix
        backgroundPlaylist.Checked = Settings.PanelConfiguration.CompactPlayer.Layout.Feature = NowPlayingFeatureType.Playlist
        backgroundTheatreSkin.Checked = Settings.PanelConfiguration.CompactPlayer.Layout.Feature = NowPlayingFeatureType.TheatreMode
        theaterSkin.Left = backgroundTheatreSkin.Right + Display.DpiScaledPx(25)
        ' Index of the skin to preselect; stays 0, the first skin, when no name matches the stored
        ' theatre mode.
        Dim selectedSkin As Integer = 0
        ' Skins are listed only when the theatre mode plugin is loaded.
        If PluginManager.GetPlugin("mb_TheaterModePlugin.dll") IsNot Nothing Then
            Try
                For Each skinUrl As Url In PluginManager.GetEmbededTheatreModeUrls()
                    ' Names are compared case-insensitively by file name without extension, the
                    ' same string Save stores from the selected item.
                    If String.Compare(skinUrl.FilenameWithoutExtension, Settings.PanelConfiguration.CompactPlayer.Layout.TheatreMode, StringComparison.OrdinalIgnoreCase) = 0 Then
                        ' ItemCount is read before AddItem, so it is the index the matching item
                        ' is about to get. For example, a match on the third URL gives index 2.
                        selectedSkin = theaterSkin.ItemCount
                    End If
                    theaterSkin.AddItem(skinUrl.FilenameWithoutExtension)
                Next
            Catch
            End Try
        End If
        ' With no skins, both the theatre background option and the skin list are disabled rather
        ' than left pointing at an empty list.
        If theaterSkin.ItemCount = 0 Then
            theaterSkin.Enabled = False
            backgroundTheatreSkin.Enabled = False
        Else
            theaterSkin.SelectedIndex = selectedSkin
        End If

        artistPicturesFromWeb.Checked = Settings.PanelConfiguration.NowPlayingPanel.RetrieveWebArtistPictures

        ' Places fromFlickr 2 pixels right of artistPicturesFromWeb, replacing the offset set
        ' earlier in this constructor.
        fromFlickr.Left = artistPicturesFromWeb.Right + 2
        fromFlickr.Checked = Settings.PanelConfiguration.NowPlayingPanel.IncludeFlickrArtistPictures

        ' Any stored size other than None ticks showAlbumCover; None falls to the Case Else below
        ' and selects medium, so re-enabling the cover offers medium.
        showAlbumCover.Checked = Settings.PanelConfiguration.CompactPlayer.Layout.AlbumCoverSize <> PictureSize.None
        albumCoverSizePanel.Enabled = showAlbumCover.Checked
        Select Case Settings.PanelConfiguration.CompactPlayer.Layout.AlbumCoverSize
            Case PictureSize.Small : smallAlbumCover.Checked = True
            Case PictureSize.Large : largeAlbumCover.Checked = True
            Case Else : mediumAlbumCover.Checked = True
        End Select

        ' Overlay is only shown ticked when the album cover background is not selected, matching
        ' SetOverlayPanelsToSelectedBackground.
        overlayPanels.Checked = Settings.PanelConfiguration.CompactPlayer.Layout.OverlayControlsOnPicture AndAlso Not backgroundAlbumCover.Checked

        hideWindowsCaptionBar.Checked = Settings.PanelConfiguration.CompactPlayer.HideCaptionBar
        showNowPlayingList.Checked = Settings.PanelConfiguration.CompactPlayer.RightPanelPlayingTracksEnabled
        showLyrics.Checked = Settings.PanelConfiguration.CompactPlayer.RightPanelLyricsEnabled
        showArtistBio.Checked = Settings.PanelConfiguration.CompactPlayer.RightPanelArtistBioEnabled
        Select Case Settings.PanelConfiguration.CompactPlayer.Layout.ListType
            Case MediaListType.SmallAlbumAndTracks : nowPlayingAlbumAndTracks.Checked = True
            Case MediaListType.Thumbnail : nowPlayingThumbAndDetail.Checked = True
            Case Else : nowPlayingTrackDetails.Checked = True
        End Select

        lyricsFont.Configure(AddressOf lyricsFontButton_Selected, Fonts.Default, False)
        lyricsCustomColour.Colors = Settings.CurrentTheme.Colors.InputPanel
        ' A colour whose ARGB value is zero means no custom lyrics colour. Save writes Color.Empty
        ' when the box is unticked, which reads back here as unticked.
        If Settings.PanelConfiguration.LyricsPanel.CustomColor.ToArgb = 0 Then
            lyricsCustomColour.Checked = False
        Else
            lyricsCustomColour.Checked = True
            lyricsCustomColour.Colors.Default.ForeColor = Settings.PanelConfiguration.LyricsPanel.CustomColor
        End If
        lyricsCustomColour.UpdateColors()
        lyricsFont.Left = overrideLyricsFont.Right + 5
        ' A stored default font means the override is on; a missing one leaves it off and the font
        ' button empty.
        overrideLyricsFont.Checked = Settings.PanelConfiguration.LyricsPanel.DefaultFont IsNot Nothing
        lyricsFont.Font = Settings.PanelConfiguration.LyricsPanel.DefaultFont

        Select Case Settings.PanelConfiguration.CompactPlayer.ProgressBarType
            Case ProgressBarType.WaveBar : showWaveBar.Checked = True
            Case Else : progressBarMiddle.Checked = True
        End Select

        showVisualiser.Checked = Settings.PanelConfiguration.CompactPlayer.Layout.ShowVisualiser

        showTrackRating.Left = showLastFmLove.Right + 5
        showLastFmLove.Checked = Settings.PanelConfiguration.CompactPlayer.PlayerShowLoveRating
        showTrackRating.Checked = Settings.PanelConfiguration.CompactPlayer.PlayerShowTrackRating

        applicationTransparentLabel.Font = Fonts.Small
        applicationTransparentLabel.Left = applicationOpacity.Left
        applicationOpaqueLabel.Font = Fonts.Small
        applicationOpaqueLabel.Left = applicationOpacity.Right + 6 - applicationOpaqueLabel.Width
        ' The slider value is 1 minus twice the stored opacity; Save applies the inverse. For
        ' example, a stored 0.25 gives a slider value of 0.5, and 0.5 on the slider saves back as
        ' 0.25.
        applicationOpacity.Value = 1 - (Settings.PanelConfiguration.CompactPlayer.ApplicationOpacity * 2)

        applicationMinimiseTo.Left = applicationMinimiseToLabel.Right + 5
        ' Item 0 is Taskbar and item 1 Notification Tray; the Select below and the If in Save both
        ' rely on that order.
        applicationMinimiseTo.AddItems(New String() {Localisation.GetTranslation("Sys.ctl.FE76FD65", "Taskbar"), Localisation.GetTranslation("Sys.ctl.5D418347", "Notification Tray")})
        Select Case Settings.PanelConfiguration.CompactPlayer.ApplicationMinimiseTo
            Case ApplicationWindowType.NotificationTray : applicationMinimiseTo.SelectedIndex = 1
            Case Else : applicationMinimiseTo.SelectedIndex = 0
        End Select

        ' Applies the overlay rules once more after every background option has been loaded.
        SetOverlayPanelsToSelectedBackground()

        AddHandler applyButton.Click, AddressOf applyButton_Click
        AddHandler actionButton.Click, AddressOf actionButton_Click
        AddHandler closeButton.Click, AddressOf closeButton_Click
    End Sub

    ''' <summary>
    ''' Copies every control into Settings.PanelConfiguration, then refreshes the running compact
    ''' player. As written it always returns True.
    ''' </summary>
    Private Function Save() As Boolean
        Dim userOpacity As Boolean = True
        closeButton.Text = Localisation.CloseValue

        ' Select Case True takes the first ticked background in this order. Artist picture is the
        ' fallback when none of the others is ticked.
        Select Case True
            Case backgroundAlbumCover.Checked : Settings.PanelConfiguration.CompactPlayer.Layout.Feature = NowPlayingFeatureType.AlbumPictureOnly
            Case backgroundColourMix.Checked : Settings.PanelConfiguration.CompactPlayer.Layout.Feature = NowPlayingFeatureType.AlbumColorMix
            Case backgroundPlaylist.Checked : Settings.PanelConfiguration.CompactPlayer.Layout.Feature = NowPlayingFeatureType.Playlist
            Case backgroundTheatreSkin.Checked : Settings.PanelConfiguration.CompactPlayer.Layout.Feature = NowPlayingFeatureType.TheatreMode
            Case Else : Settings.PanelConfiguration.CompactPlayer.Layout.Feature = NowPlayingFeatureType.ArtistPicture
        End Select

        Settings.PanelConfiguration.NowPlayingPanel.RetrieveWebArtistPictures = artistPicturesFromWeb.Checked
        Settings.PanelConfiguration.NowPlayingPanel.IncludeFlickrArtistPictures = fromFlickr.Checked

        ' An unticked showAlbumCover overrides any size choice and stores None.
        Select Case True
            Case Not showAlbumCover.Checked : Settings.PanelConfiguration.CompactPlayer.Layout.AlbumCoverSize = PictureSize.None
            Case smallAlbumCover.Checked : Settings.PanelConfiguration.CompactPlayer.Layout.AlbumCoverSize = PictureSize.Small
            Case largeAlbumCover.Checked : Settings.PanelConfiguration.CompactPlayer.Layout.AlbumCoverSize = PictureSize.Large
            Case Else : Settings.PanelConfiguration.CompactPlayer.Layout.AlbumCoverSize = PictureSize.Medium
        End Select

        ' The skin name is stored only when the theatre background is chosen and a skin is
        ' selected; otherwise it is Nothing.
        Settings.PanelConfiguration.CompactPlayer.Layout.TheatreMode = If(backgroundTheatreSkin.Checked AndAlso Not theaterSkin.SelectedIndex = -1, theaterSkin.SelectedItem.ToString, Nothing)
        Settings.PanelConfiguration.CompactPlayer.Layout.OverlayControlsOnPicture = overlayPanels.Checked

        Settings.PanelConfiguration.CompactPlayer.HideCaptionBar = hideWindowsCaptionBar.Checked
        Settings.PanelConfiguration.CompactPlayer.TrackDetailFields = New List(Of Field)(trackDetailFields.Settings.Fields)
        Settings.PanelConfiguration.CompactPlayer.RightPanelPlayingTracksEnabled = showNowPlayingList.Checked
        Settings.PanelConfiguration.CompactPlayer.RightPanelLyricsEnabled = showLyrics.Checked
        Settings.PanelConfiguration.CompactPlayer.RightPanelArtistBioEnabled = showArtistBio.Checked

        ' If the sidebar element currently shown has just been turned off, another enabled one
        ' takes its place, tried in the order playing tracks, lyrics, artist biography.
        ' ControlClassId.Control is used when none is enabled. For example, with playing tracks
        ' shown and then disabled, lyrics off and biography on, the sidebar switches to
        ' ArtistBiography. Only one branch can match, since the element holds a single value.
        If Not Settings.PanelConfiguration.CompactPlayer.RightPanelPlayingTracksEnabled AndAlso Settings.PanelConfiguration.CompactPlayer.Layout.RightSidebarElement = ControlClassId.PlayingTracks Then
            If Settings.PanelConfiguration.CompactPlayer.RightPanelLyricsEnabled Then
                Settings.PanelConfiguration.CompactPlayer.Layout.RightSidebarElement = ControlClassId.Lyrics
            ElseIf Settings.PanelConfiguration.CompactPlayer.RightPanelArtistBioEnabled Then
                Settings.PanelConfiguration.CompactPlayer.Layout.RightSidebarElement = ControlClassId.ArtistBiography
            Else
                Settings.PanelConfiguration.CompactPlayer.Layout.RightSidebarElement = ControlClassId.Control
            End If
        ElseIf Not Settings.PanelConfiguration.CompactPlayer.RightPanelLyricsEnabled AndAlso Settings.PanelConfiguration.CompactPlayer.Layout.RightSidebarElement = ControlClassId.Lyrics Then
            If Settings.PanelConfiguration.CompactPlayer.RightPanelPlayingTracksEnabled Then
                Settings.PanelConfiguration.CompactPlayer.Layout.RightSidebarElement = ControlClassId.PlayingTracks
            ElseIf Settings.PanelConfiguration.CompactPlayer.RightPanelArtistBioEnabled Then
                Settings.PanelConfiguration.CompactPlayer.Layout.RightSidebarElement = ControlClassId.ArtistBiography
            Else
                Settings.PanelConfiguration.CompactPlayer.Layout.RightSidebarElement = ControlClassId.Control
            End If
        ElseIf Not Settings.PanelConfiguration.CompactPlayer.RightPanelArtistBioEnabled AndAlso Settings.PanelConfiguration.CompactPlayer.Layout.RightSidebarElement = ControlClassId.ArtistBiography Then
            If Settings.PanelConfiguration.CompactPlayer.RightPanelPlayingTracksEnabled Then
                Settings.PanelConfiguration.CompactPlayer.Layout.RightSidebarElement = ControlClassId.PlayingTracks
            ElseIf Settings.PanelConfiguration.CompactPlayer.RightPanelLyricsEnabled Then
                Settings.PanelConfiguration.CompactPlayer.Layout.RightSidebarElement = ControlClassId.Lyrics
            Else
                Settings.PanelConfiguration.CompactPlayer.Layout.RightSidebarElement = ControlClassId.Control
            End If
        End If

        Select Case True
            Case nowPlayingAlbumAndTracks.Checked : Settings.PanelConfiguration.CompactPlayer.Layout.ListType = MediaListType.SmallAlbumAndTracks
            Case nowPlayingThumbAndDetail.Checked : Settings.PanelConfiguration.CompactPlayer.Layout.ListType = MediaListType.Thumbnail
            Case Else : Settings.PanelConfiguration.CompactPlayer.Layout.ListType = MediaListType.TrackDetail
        End Select

        ' An unticked colour is stored as Color.Empty, which the constructor reads back as no
        ' custom colour.
        If lyricsCustomColour.Checked = False Then
            Settings.PanelConfiguration.LyricsPanel.CustomColor = Drawing.Color.Empty
        Else
            Settings.PanelConfiguration.LyricsPanel.CustomColor = lyricsCustomColour.Colors.Default.ForeColor
        End If

        If overrideLyricsFont.Checked = False Then
            Settings.PanelConfiguration.LyricsPanel.DefaultFont = Nothing
            Settings.PanelConfiguration.LyricsPanel.BoldFont = Nothing
        Else
            Settings.PanelConfiguration.LyricsPanel.DefaultFont = lyricsFont.Font
            ' The bold lyrics font is always derived from the chosen default font, so the two stay
            ' the same family and size.
            Settings.PanelConfiguration.LyricsPanel.BoldFont = New Drawing.Font(Settings.PanelConfiguration.LyricsPanel.DefaultFont, Drawing.FontStyle.Bold)
        End If

        ' userOpacity is always True here, so the wave bar is stored exactly when showWaveBar is
        ' ticked; otherwise the slim middle bar is stored.
        If userOpacity = showWaveBar.Checked Then
            Settings.PanelConfiguration.CompactPlayer.ProgressBarType = ProgressBarType.WaveBar
        Else
            Settings.PanelConfiguration.CompactPlayer.ProgressBarType = ProgressBarType.SlimMiddle
        End If

        Settings.PanelConfiguration.CompactPlayer.Layout.ShowVisualiser = showVisualiser.Checked

        Settings.PanelConfiguration.CompactPlayer.PlayerShowLoveRating = showLastFmLove.Checked
        Settings.PanelConfiguration.CompactPlayer.PlayerShowTrackRating = showTrackRating.Checked

        Settings.PanelConfiguration.CompactPlayer.ApplicationOpacity = (1 - applicationOpacity.Value) / 2
        ' Index 0 maps to Taskbar; any other index, including -1, maps to NotificationTray.
        Settings.PanelConfiguration.CompactPlayer.ApplicationMinimiseTo = If(applicationMinimiseTo.SelectedIndex = 0, ApplicationWindowType.Taskbar, ApplicationWindowType.NotificationTray)

        If MusicBeeApplication.CompactPlayer IsNot Nothing Then
            MusicBeeApplication.CompactPlayer.UpdateConfiguration()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Runs on both ticking and unticking. Web and Flickr picture options apply only to the artist
    ''' background, and the album cover options are visible only for the artist or colour mix
    ''' backgrounds.
    ''' </summary>
    Private Sub backgroundArtist_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        artistPicturesFromWeb.Enabled = backgroundArtist.Checked
        fromFlickr.Enabled = backgroundArtist.Checked
        Dim usesAlbumCover As Boolean = backgroundArtist.Checked OrElse backgroundColourMix.Checked
        showAlbumCover.Visible = usesAlbumCover
        albumCoverSizePanel.Visible = usesAlbumCover
        If backgroundArtist.Checked Then SetOverlayPanelsToSelectedBackground()
    End Sub

    Private Sub backgroundColorMix_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        If backgroundColourMix.Checked Then
            SetOverlayPanelsToSelectedBackground()
        End If

        Dim usesAlbumCover As Boolean = backgroundArtist.Checked OrElse backgroundColourMix.Checked
        showAlbumCover.Visible = usesAlbumCover
        albumCoverSizePanel.Visible = usesAlbumCover
    End Sub

    ''' <summary>
    ''' The track information dialog is offered only when controls are not overlaid on the picture.
    ''' </summary>
    Private Sub overlayPanels_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        trackInfoButton.Enabled = Not overlayPanels.Checked
    End Sub

    Private Sub showAlbumCover_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        albumCoverSizePanel.Enabled = showAlbumCover.Checked
    End Sub

    Private Sub backgroundAlbumCover_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        If backgroundAlbumCover.Checked Then
            SetOverlayPanelsToSelectedBackground()
        End If
    End Sub

    ''' <summary>
    ''' userSettings is True when the theatre skin background is not selected. Choosing a theatre
    ''' skin disables the skin-independent layout options; leaving it re-enables them, but only
    ''' where their own conditions still hold.
    ''' </summary>
    Private Sub backgroundTheatreSkin_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim userSettings As Boolean = Not backgroundTheatreSkin.Checked

        theaterSkin.Enabled = Not userSettings

        showAlbumCover.Enabled = userSettings

        artistPicturesFromWeb.Enabled = userSettings AndAlso backgroundArtist.Checked
        fromFlickr.Enabled = userSettings AndAlso backgroundArtist.Checked
        albumCoverSizePanel.Enabled = userSettings AndAlso showAlbumCover.Checked
        ' Applies the same rule as SetOverlayPanelsToSelectedBackground: overlay cannot be used
        ' with the album cover background.
        overlayPanels.Enabled = userSettings AndAlso Not backgroundAlbumCover.Checked
        hideWindowsCaptionBar.Enabled = userSettings
        showNowPlayingList.Enabled = userSettings
        nowPlayingTrackDetails.Enabled = userSettings
        nowPlayingAlbumAndTracks.Enabled = userSettings
        nowPlayingThumbAndDetail.Enabled = userSettings
        showLyrics.Enabled = userSettings
        lyricsCustomColour.Enabled = userSettings
        overrideLyricsFont.Enabled = userSettings
        lyricsFont.Enabled = userSettings
        showArtistBio.Enabled = userSettings
        showVisualiser.Enabled = userSettings
    End Sub

    ''' <summary>
    ''' Overlay is unavailable for the album cover and theatre backgrounds. The album cover
    ''' background also forces it off, so Save cannot store an overlay with that background.
    ''' </summary>
    Private Sub SetOverlayPanelsToSelectedBackground()
        overlayPanels.Enabled = Not backgroundAlbumCover.Checked AndAlso Not backgroundTheatreSkin.Checked
        If backgroundAlbumCover.Checked Then overlayPanels.Checked = False
    End Sub

    ''' <summary>
    ''' Unticking restores the theme's input panel colours. Ticking opens a colour dialog seeded
    ''' with the theme's lyrics body colour; cancelling the dialog unticks the box again, so a
    ''' ticked box always carries a chosen colour.
    ''' </summary>
    Private Sub lyricsCustomColour_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Not lyricsCustomColour.Checked Then
            lyricsCustomColour.Colors = Settings.CurrentTheme.Colors.InputPanel
        Else
            Using dialog As New System.Windows.Forms.ColorDialog
                dialog.Color = Settings.CurrentTheme.Colors.LyricsPanel.Body.Default.ForeColor
                If dialog.ShowDialog(Me) <> System.Windows.Forms.DialogResult.OK Then
                    lyricsCustomColour.Checked = False
                Else
                    lyricsCustomColour.Colors.Default.ForeColor = dialog.Color
                End If
            End Using
        End If
        ' Recomputes and repaints the button so its text shows the current colour choice.
        lyricsCustomColour.UpdateColors()
        lyricsCustomColour.Invalidate()
    End Sub

    ''' <summary>
    ''' Ticking the override calls lyricsFont.SetFont; unticking clears the font, which Save stores
    ''' as no lyrics font override.
    ''' </summary>
    Private Sub overrideLyricsFont_Click(ByVal sender As Object, ByVal e As EventArgs)
        If overrideLyricsFont.Checked Then
            lyricsFont.SetFont()
        Else
            lyricsFont.Font = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Callback given to lyricsFont.Configure; choosing a font ticks the override so the font is
    ''' saved.
    ''' </summary>
    Private Sub lyricsFontButton_Selected()
        overrideLyricsFont.Checked = True
    End Sub

    Private Sub trackInfoButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Opens the track information dialog modally, 20 and 40 scaled pixels in from the settings
        ' editor's top-left corner. The Using block disposes it when it closes.
        Using editor As New TrackInfoSettingsEditor(New Point(settingsEditor.Left + Display.DpiScaledPx(20), settingsEditor.Top + Display.DpiScaledPx(40)))
            editor.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Saves without closing the panel.
    ''' </summary>
    Private Sub applyButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Save()
    End Sub

    ''' <summary>
    ''' Saves, then closes the panel with OK; since Save returns True as written, the close always
    ''' follows.
    ''' </summary>
    Private Sub actionButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Save() Then OnPanelClosing(DialogResult.OK)
    End Sub

    ''' <summary>
    ''' Closes with Cancel without saving; anything already written by the apply button stays in
    ''' Settings.
    ''' </summary>
    Private Sub closeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        OnPanelClosing(DialogResult.Cancel)
    End Sub

End Class
