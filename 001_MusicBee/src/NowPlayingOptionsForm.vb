' Builds an options panel for the compact player. The constructor loads the compact player,
' artwork and lyrics settings into check boxes, radio groups, combos, a slider and a locked
' two-column field grid. It then wires handlers that enable and disable dependent controls as
' selections change. __n65d06add8a1d88026296d23c reads the controls back into the same settings
' objects, moves the active panel off any panel that has just been hidden, and asks an open
' compact player to reload. __ndef1659a33fcc29f747628c3 must run once the panel sits inside a
' CompactPlayerLayoutForm, because the accept and cancel buttons and the track information dialog
' position depend on that parent.
Partial Friend NotInheritable Class NowPlayingOptionsForm
    ''' <summary>
    ''' Set by __ndef1659a33fcc29f747628c3 and Nothing until then, so TrackInfoButton_Click relies
    ''' on that method having run first.
    ''' </summary>
    Private layoutForm As CompactPlayerLayoutForm
    ''' <summary>
    ''' Field grid for the compact player view; its column list is what the save copies into
    ''' DisplayColumns.
    ''' </summary>
    Private ReadOnly fieldsGrid As DisplayFieldsForm = New DisplayFieldsForm(ViewKind.CompactPlayer)

    Public Sub New(ByVal gridWidth As Integer)
        InitializeComponent()
        ' Translations are applied before the edge-based positioning below, so positions are
        ' computed from the translated controls.
        Localiser.ApplyTranslations("CPL", Controls)
        columnsLabel.Font = Fonts.SmallFont
        ResizeAndTheme()
        ' The grid sits one row height plus 4 scaled pixels above the columns label, spans the
        ' caller's gridWidth and is one row tall.
        DirectCast(fieldsGrid, TrackListView).LayoutBounds = New Rectangle(columnsLabel.LeftEdge, columnsLabel.TopEdge - GridControlBase.RowHeight - DisplayScale.ScaleTable(4), gridWidth, GridControlBase.RowHeight)
        fieldsGrid.IsLocked = True
        fieldsGrid.SetColumnCount(2)
        ' When no compact player columns are stored, they are seeded from the sidebar fields. The
        ' copy is a new list, so adding or removing columns in one list doesn't change the other.
        If SettingsHub.CompactPlayerSettings.DisplayColumns.Count = 0 Then
            SettingsHub.CompactPlayerSettings.DisplayColumns = New List(Of ColumnDefinition)(SettingsHub.NowPlayingFormSettings.NowPlayingSidebarSettings.SidebarFields)
        End If
        fieldsGrid.ApplyColumns(SettingsHub.CompactPlayerSettings.DisplayColumns)
        DirectCast(fieldsGrid, TrackListView).ApplyState(True)
        Controls.Add(fieldsGrid)
        ' Widens the form if needed so the grid keeps a 10 scaled pixel margin on the right; e.g.
        ' grid right edge 500, margin 10 and width 480 give a new width of 510.
        If fieldsGrid.RightEdge + DisplayScale.ScaleTable(10) > Width Then
            Width = fieldsGrid.RightEdge + DisplayScale.ScaleTable(10)
        End If
        columnsLabel._themeSet.TextStyle = BarImageRenderer.SkinColors.Headings.Caption
        ' Controls are chained left to right, each starting at its neighbour's right edge plus a
        ' scaled gap, so longer translated text pushes the following controls along.
        artistSearchCheckBox.LeftEdge = rotatePicturesCheckBox.RightEdge + DisplayScale.ScaleTable(5)
        trackDetailRadio.LeftEdge = thumbnailModeLabel.RightEdge + DisplayScale.ScaleTable(5)
        smallAlbumRadio.LeftEdge = trackDetailRadio.RightEdge + DisplayScale.ScaleTable(8)
        thumbnailRadio.LeftEdge = smallAlbumRadio.RightEdge + DisplayScale.ScaleTable(8)
        trackInfoButton.Text = Localiser.GetTextWithEllipsis("Main.msg.TrIn", "Track Information")

        ' Handlers are attached before the saved values are loaded below, so any change event
        ' those assignments raise goes through the same enabling rules as a user click.
        artistPictureRadio.AddSelectedChanged(AddressOf ArtistPictureRadio_Changed)
        colourMixRadio.AddSelectedChanged(AddressOf ColourMixRadio_Changed)
        largeCoverRadio.AddSelectedChanged(AddressOf LargeCoverRadio_Changed)
        theatreModeRadio.AddSelectedChanged(AddressOf TheatreModeRadio_Changed)
        hideTrackInfoCheckBox.AddCheckedChanged(AddressOf HideTrackInfo_Changed)
        autoColourCheckBox.AddCheckedChanged(AddressOf AutoColour_Changed)
        showArtworkCheckBox.AddCheckedChanged(AddressOf ShowArtwork_Changed)
        AddHandler lyricsColourCheckBox.Click, AddressOf LyricsColour_Click
        AddHandler lyricsFontCheckBox.Click, AddressOf LyricsFont_Click
        AddHandler trackInfoButton.Click, AddressOf TrackInfoButton_Click

        ' A radio is selected only when the stored view mode equals its value. A stored mode
        ' outside these five leaves all of them unselected, and saving then falls through to
        ' ArtistPicture.
        artistPictureRadio.Selected = SettingsHub.CompactPlayerSettings.Layout.ViewMode = ViewMode3.ArtistPicture
        largeCoverRadio.Selected = SettingsHub.CompactPlayerSettings.Layout.ViewMode = ViewMode3.LargeAlbumCover
        colourMixRadio.Selected = SettingsHub.CompactPlayerSettings.Layout.ViewMode = ViewMode3.AlbumColorMix
        playlistRadio.Selected = SettingsHub.CompactPlayerSettings.Layout.ViewMode = ViewMode3.Playlist
        theatreModeRadio.Selected = SettingsHub.CompactPlayerSettings.Layout.ViewMode = ViewMode3.TheatreMode
        theatreLayoutCombo.LeftEdge = theatreModeRadio.RightEdge + DisplayScale.ScaleTable(25)

        Dim selectedLayout As Integer = 0
        ' Theatre layouts are listed only when the theatre mode plugin is found by path.
        If PluginManager.FindPluginByPath("mb_TheaterModePlugin.dll") IsNot Nothing Then
            Try
                For Each layoutFile As FilePath2 In PluginManager.GetTheaterModeLayouts()
                    If String.Compare(layoutFile.GetNameWithoutExtension(), SettingsHub.CompactPlayerSettings.Layout.TheaterLayout, StringComparison.OrdinalIgnoreCase) = 0 Then
                        ' ItemCount read before AddItem is the index the matching item is about to
                        ' get. The match ignores case; with several matches the last one wins, and
                        ' with none index 0 is used.
                        selectedLayout = theatreLayoutCombo.ItemCount()
                    End If
                    theatreLayoutCombo.AddItem(layoutFile.GetNameWithoutExtension())
                Next
            Catch ex As Exception
            End Try
        End If
        ' With no layouts, theatre mode can't be chosen, so both the radio and its combo are
        ' disabled.
        If theatreLayoutCombo.ItemCount() = 0 Then
            theatreLayoutCombo.EnabledFlag = False
            theatreModeRadio.EnabledFlag = False
        Else
            theatreLayoutCombo.SelectedIndex = selectedLayout
        End If

        rotatePicturesCheckBox.Checked = TagSettings.ArtworkSettings.RotateArtistPictures
        artistSearchCheckBox.LeftEdge = rotatePicturesCheckBox.RightEdge + 2
        artistSearchCheckBox.Checked = TagSettings.ArtworkSettings.ArtistGoogleSearch
        ' A display size of 0 means artwork is hidden; any other size ticks the box.
        showArtworkCheckBox.Checked = CInt(SettingsHub.CompactPlayerSettings.Layout.ArtworkDisplaySize) <> 0
        artworkSizePanel.EnabledFlag = showArtworkCheckBox.Checked
        ' Hidden artwork and any unlisted size fall into Case Else. Medium is then preselected,
        ' and it is the size saved if the user later re-ticks artwork without picking one.
        Select Case SettingsHub.CompactPlayerSettings.Layout.ArtworkDisplaySize
            Case ArtworkSize.Small
                smallArtworkRadio.Selected = True
            Case ArtworkSize.Large
                largeArtworkRadio.Selected = True
            Case Else
                mediumArtworkRadio.Selected = True
        End Select
        ' Hide track info can't be on with the large cover view, so a stored True is ignored in
        ' that mode.
        hideTrackInfoCheckBox.Checked = SettingsHub.CompactPlayerSettings.Layout.HideTrackInfo AndAlso Not largeCoverRadio.Selected
        headerCheckBox.Checked = SettingsHub.CompactPlayerSettings.ShowHeader
        showNowPlayingCheckBox.Checked = SettingsHub.CompactPlayerSettings.ShowNowPlaying
        showLyricsCheckBox.Checked = SettingsHub.CompactPlayerSettings.ShowLyrics
        showArtistBioCheckBox.Checked = SettingsHub.CompactPlayerSettings.ShowArtistBio
        Select Case SettingsHub.CompactPlayerSettings.Layout.ThumbnailStyle
            Case ThumbnailMode.SmallAlbumAndTracks
                smallAlbumRadio.Selected = True
            Case ThumbnailMode.Thumbnail
                thumbnailRadio.Selected = True
            Case Else
                trackDetailRadio.Selected = True
        End Select

        ' Choosing a font in the picker calls LyricsFontChosen, which ticks the font check box.
        lyricsFontPicker.Configure(New MethodInvoker(AddressOf LyricsFontChosen), Fonts.BaseFont, False)
        lyricsColourCheckBox._themeSet = BarImageRenderer.SkinColors.DefaultTheme
        ' An ARGB of 0 (what Color.Empty gives, and what the save writes when the box is unticked)
        ' means no custom lyrics colour. Otherwise the box is ticked and shows the stored colour
        ' in its text style.
        If SettingsHub.LyricsPanelSettings.LyricsColour.ToArgb() = 0 Then
            lyricsColourCheckBox.Checked = False
        Else
            lyricsColourCheckBox.Checked = True
            lyricsColourCheckBox._themeSet.TextStyle.Colour = SettingsHub.LyricsPanelSettings.LyricsColour
        End If
        ' Rebuilds the check box content after its theme and colour have been set.
        lyricsColourCheckBox.PrepareContent()
        lyricsFontPicker.LeftEdge = lyricsFontCheckBox.RightEdge + 5
        ' A stored font that isn't Nothing means a custom lyrics font is on.
        lyricsFontCheckBox.Checked = SettingsHub.LyricsPanelSettings.LyricsFont IsNot Nothing
        lyricsFontPicker.Font = SettingsHub.LyricsPanelSettings.LyricsFont

        autoColourCheckBox.Text = Localiser.GetText("EPS.msg.autopcol", "auto-pick panel colors")
        autoColourCheckBox.Checked = SettingsHub.CompactPlayerSettings.PlayerAutoColour
        Select Case SettingsHub.CompactPlayerSettings.Visualiser
            Case VisualiserStyle.WaveBar
                waveBarRadio.Selected = True
            Case Else
                slimMiddleRadio.Selected = True
        End Select
        showControlsCheckBox.Checked = SettingsHub.CompactPlayerSettings.Layout.ShowControls
        showRatingCheckBox.LeftEdge = loveRatingCheckBox.RightEdge + 5
        loveRatingCheckBox.Checked = SettingsHub.CompactPlayerSettings.LoveRating
        showRatingCheckBox.Checked = SettingsHub.CompactPlayerSettings.ShowRating

        opacityMinLabel.Font = Fonts.SmallFont
        opacityMinLabel.LeftEdge = opacitySlider.LeftEdge
        opacityMaxLabel.Font = Fonts.SmallFont
        opacityMaxLabel.LeftEdge = opacitySlider.RightEdge + 6 - opacityMaxLabel.ItemWidth
        ' The slider shows opacity while the setting holds transparency on a half scale:
        ' Transparency 0.25 gives 1 − 0.5 = 0.5, and Transparency 0 gives 1.0. The save inverts
        ' this with (1 − Value) / 2.
        opacitySlider.Value = 1.0 - SettingsHub.CompactPlayerSettings.Transparency * 2.0

        minimiseTargetCombo.LeftEdge = minimiseToLabel.RightEdge + 5
        minimiseTargetCombo.SetItems(New String() {Localiser.GetText("Sys.ctl.FE76FD65", "Taskbar"), Localiser.GetText("Sys.ctl.5D418347", "Notification Tray")})
        ' Index 0 is Taskbar and index 1 is Notification Tray; any other stored target shows
        ' Taskbar. On save, index 0 maps to Taskbar and every other index maps to
        ' NotificationTray.
        Select Case SettingsHub.CompactPlayerSettings.MinimiseTarget
            Case TrayMinimiseTarget.NotificationTray
                minimiseTargetCombo.SelectedIndex = 1
            Case Else
                minimiseTargetCombo.SelectedIndex = 0
        End Select

        ' Runs after the view mode radios are set, so the hide track info box matches the loaded
        ' view mode.
        UpdateTrackInfoOption()

        applyButton.ApplyButtonType(ArrangeMode.Apply)
        okButton.ApplyButtonType(ArrangeMode.Ok)
        closeButton.ApplyButtonType(ArrangeMode.Cancel)

        ' Called only after every control holds its saved value, so whatever it hooks sees only
        ' changes made after loading.
        HookChangeHandlers()

        AddHandler applyButton.Click, AddressOf ApplyButton_Click
        AddHandler okButton.Click, AddressOf OkButton_Click
        AddHandler closeButton.Click, AddressOf CloseButton_Click
    End Sub

    Public Overrides Sub __ndef1659a33fcc29f747628c3()
        ' DirectCast throws if the parent isn't a CompactPlayerLayoutForm. The parent's accept and
        ' cancel buttons then become this panel's OK and Close buttons.
        layoutForm = DirectCast(Parent, CompactPlayerLayoutForm)
        layoutForm.AcceptButton = okButton
        layoutForm.CancelButton = closeButton
    End Sub

    Public Overrides Function __n65d06add8a1d88026296d23c() As Boolean
        ' After a save, the cancel button reads as Close, because the changes are already stored.
        closeButton.Text = Localiser.CloseText

        ' Select Case True takes the first selected radio in this order; with none selected,
        ' ArtistPicture is stored.
        Select Case True
            Case largeCoverRadio.Selected
                SettingsHub.CompactPlayerSettings.Layout.ViewMode = ViewMode3.LargeAlbumCover
            Case colourMixRadio.Selected
                SettingsHub.CompactPlayerSettings.Layout.ViewMode = ViewMode3.AlbumColorMix
            Case playlistRadio.Selected
                SettingsHub.CompactPlayerSettings.Layout.ViewMode = ViewMode3.Playlist
            Case theatreModeRadio.Selected
                SettingsHub.CompactPlayerSettings.Layout.ViewMode = ViewMode3.TheatreMode
            Case Else
                SettingsHub.CompactPlayerSettings.Layout.ViewMode = ViewMode3.ArtistPicture
        End Select

        TagSettings.ArtworkSettings.RotateArtistPictures = rotatePicturesCheckBox.Checked
        TagSettings.ArtworkSettings.ArtistGoogleSearch = artistSearchCheckBox.Checked

        ' An unticked show artwork box stores None, whichever size radio is selected.
        Select Case True
            Case Not showArtworkCheckBox.Checked
                SettingsHub.CompactPlayerSettings.Layout.ArtworkDisplaySize = ArtworkSize.None
            Case smallArtworkRadio.Selected
                SettingsHub.CompactPlayerSettings.Layout.ArtworkDisplaySize = ArtworkSize.Small
            Case largeArtworkRadio.Selected
                SettingsHub.CompactPlayerSettings.Layout.ArtworkDisplaySize = ArtworkSize.Large
            Case Else
                SettingsHub.CompactPlayerSettings.Layout.ArtworkDisplaySize = ArtworkSize.Medium
        End Select

        ' A theatre layout name is stored only in theatre mode with a combo selection; otherwise
        ' Nothing is stored.
        SettingsHub.CompactPlayerSettings.Layout.TheaterLayout = If(Not theatreModeRadio.Selected OrElse theatreLayoutCombo.SelectedIndex = -1, Nothing, theatreLayoutCombo.SelectedItem.ToString())
        SettingsHub.CompactPlayerSettings.Layout.HideTrackInfo = hideTrackInfoCheckBox.Checked
        SettingsHub.CompactPlayerSettings.ShowHeader = headerCheckBox.Checked
        ' Copied into a new list, so adding or removing grid columns later doesn't change the
        ' stored list.
        SettingsHub.CompactPlayerSettings.DisplayColumns = New List(Of ColumnDefinition)(fieldsGrid.ViewState.Columns)
        SettingsHub.CompactPlayerSettings.ShowNowPlaying = showNowPlayingCheckBox.Checked
        SettingsHub.CompactPlayerSettings.ShowLyrics = showLyricsCheckBox.Checked
        SettingsHub.CompactPlayerSettings.ShowArtistBio = showArtistBioCheckBox.Checked

        ' If the active panel was just hidden, the first still-visible panel among now playing,
        ' lyrics and artist bio becomes active, and Control is used when all are hidden. Example:
        ' active Lyrics, lyrics off, now playing off, bio on gives ArtistBiography. Only one
        ' branch can match because ActivePanel holds one value.
        If Not SettingsHub.CompactPlayerSettings.ShowNowPlaying AndAlso SettingsHub.CompactPlayerSettings.Layout.ActivePanel = PanelKind.PlayingTracks Then
            If SettingsHub.CompactPlayerSettings.ShowLyrics Then
                SettingsHub.CompactPlayerSettings.Layout.ActivePanel = PanelKind.Lyrics
            ElseIf SettingsHub.CompactPlayerSettings.ShowArtistBio Then
                SettingsHub.CompactPlayerSettings.Layout.ActivePanel = PanelKind.ArtistBiography
            Else
                SettingsHub.CompactPlayerSettings.Layout.ActivePanel = PanelKind.Control
            End If
        ElseIf Not SettingsHub.CompactPlayerSettings.ShowLyrics AndAlso SettingsHub.CompactPlayerSettings.Layout.ActivePanel = PanelKind.Lyrics Then
            If SettingsHub.CompactPlayerSettings.ShowNowPlaying Then
                SettingsHub.CompactPlayerSettings.Layout.ActivePanel = PanelKind.PlayingTracks
            ElseIf SettingsHub.CompactPlayerSettings.ShowArtistBio Then
                SettingsHub.CompactPlayerSettings.Layout.ActivePanel = PanelKind.ArtistBiography
            Else
                SettingsHub.CompactPlayerSettings.Layout.ActivePanel = PanelKind.Control
            End If
        ElseIf Not SettingsHub.CompactPlayerSettings.ShowArtistBio AndAlso SettingsHub.CompactPlayerSettings.Layout.ActivePanel = PanelKind.ArtistBiography Then
            If SettingsHub.CompactPlayerSettings.ShowNowPlaying Then
                SettingsHub.CompactPlayerSettings.Layout.ActivePanel = PanelKind.PlayingTracks
            ElseIf SettingsHub.CompactPlayerSettings.ShowLyrics Then
                SettingsHub.CompactPlayerSettings.Layout.ActivePanel = PanelKind.Lyrics
            Else
                SettingsHub.CompactPlayerSettings.Layout.ActivePanel = PanelKind.Control
            End If
        End If

        Select Case True
            Case smallAlbumRadio.Selected
                SettingsHub.CompactPlayerSettings.Layout.ThumbnailStyle = ThumbnailMode.SmallAlbumAndTracks
            Case thumbnailRadio.Selected
                SettingsHub.CompactPlayerSettings.Layout.ThumbnailStyle = ThumbnailMode.Thumbnail
            Case Else
                SettingsHub.CompactPlayerSettings.Layout.ThumbnailStyle = ThumbnailMode.TrackDetail
        End Select

        ' Unticked stores Color.Empty, which the constructor reads back as unticked because its
        ' ARGB is 0.
        If Not lyricsColourCheckBox.Checked Then
            SettingsHub.LyricsPanelSettings.LyricsColour = Color.Empty
        Else
            SettingsHub.LyricsPanelSettings.LyricsColour = lyricsColourCheckBox._themeSet.TextStyle.Colour
        End If

        ' The bold variant is rebuilt from the chosen font on each save, and both fonts are
        ' cleared together when the box is off.
        If Not lyricsFontCheckBox.Checked Then
            SettingsHub.LyricsPanelSettings.LyricsFont = Nothing
            SettingsHub.LyricsPanelSettings.BoldLyricsFont = Nothing
        Else
            SettingsHub.LyricsPanelSettings.LyricsFont = lyricsFontPicker.Font
            SettingsHub.LyricsPanelSettings.BoldLyricsFont = New Font(SettingsHub.LyricsPanelSettings.LyricsFont, FontStyle.Bold)
        End If

        SettingsHub.CompactPlayerSettings.PlayerAutoColour = autoColourCheckBox.Checked
        Select Case True
            Case waveBarRadio.Selected
                SettingsHub.CompactPlayerSettings.Visualiser = VisualiserStyle.WaveBar
            Case Else
                SettingsHub.CompactPlayerSettings.Visualiser = VisualiserStyle.SlimMiddle
        End Select
        SettingsHub.CompactPlayerSettings.Layout.ShowControls = showControlsCheckBox.Checked
        SettingsHub.CompactPlayerSettings.LoveRating = loveRatingCheckBox.Checked
        SettingsHub.CompactPlayerSettings.ShowRating = showRatingCheckBox.Checked
        ' Inverse of the constructor mapping: slider 0.5 gives (1 − 0.5) / 2 = 0.25.
        SettingsHub.CompactPlayerSettings.Transparency = (1.0 - opacitySlider.Value) / 2.0
        SettingsHub.CompactPlayerSettings.MinimiseTarget = If(minimiseTargetCombo.SelectedIndex = 0, TrayMinimiseTarget.Taskbar, TrayMinimiseTarget.NotificationTray)

        ' An open compact player reloads so the changes show at once. SetDirty(False) then marks
        ' the panel as saved.
        If Program.CompactPlayerForm IsNot Nothing Then
            Program.CompactPlayerForm.ReloadSettings()
        End If
        SetDirty(False)
        Return True
    End Function

    ''' <summary>
    ''' Rotate and search apply only to the artist picture view. Artwork options are allowed only in
    ''' artist picture or colour mix. The handler reads the current selections, not the event, so it
    ''' gives the same result whichever change raised it.
    ''' </summary>
    Private Sub ArtistPictureRadio_Changed(ByVal sender As Object, ByVal e As EventArgs)
        rotatePicturesCheckBox.EnabledFlag = artistPictureRadio.Selected
        artistSearchCheckBox.EnabledFlag = artistPictureRadio.Selected
        Dim artworkAllowed As Boolean = artistPictureRadio.Selected OrElse colourMixRadio.Selected
        showArtworkCheckBox.SetEnabled(artworkAllowed)
        artworkSizePanel.SetEnabled(artworkAllowed)
        If artistPictureRadio.Selected Then
            UpdateTrackInfoOption()
        End If
    End Sub

    ''' <summary>
    ''' Repeats the artwork rule from ArtistPictureRadio_Changed, so a change on either radio
    ''' updates it.
    ''' </summary>
    Private Sub ColourMixRadio_Changed(ByVal sender As Object, ByVal e As EventArgs)
        If colourMixRadio.Selected Then
            UpdateTrackInfoOption()
        End If
        Dim artworkAllowed As Boolean = artistPictureRadio.Selected OrElse colourMixRadio.Selected
        showArtworkCheckBox.SetEnabled(artworkAllowed)
        artworkSizePanel.SetEnabled(artworkAllowed)
    End Sub

    ''' <summary>
    ''' Hide track info and auto colour exclude each other: ticking this box unticks auto colour,
    ''' and AutoColour_Changed does the reverse. The track information button is disabled while
    ''' track info is hidden.
    ''' </summary>
    Private Sub HideTrackInfo_Changed(ByVal sender As Object, ByVal e As EventArgs)
        trackInfoButton.EnabledFlag = Not hideTrackInfoCheckBox.Checked
        If hideTrackInfoCheckBox.Checked Then
            autoColourCheckBox.Checked = False
        End If
    End Sub

    Private Sub AutoColour_Changed(ByVal sender As Object, ByVal e As EventArgs)
        If autoColourCheckBox.Checked Then
            hideTrackInfoCheckBox.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' Size choices are available only while artwork is shown.
    ''' </summary>
    Private Sub ShowArtwork_Changed(ByVal sender As Object, ByVal e As EventArgs)
        artworkSizePanel.EnabledFlag = showArtworkCheckBox.Checked
    End Sub

    ''' <summary>
    ''' Rechecks the hide track info rule when the large cover view is picked.
    ''' </summary>
    Private Sub LargeCoverRadio_Changed(ByVal sender As Object, ByVal e As EventArgs)
        If largeCoverRadio.Selected Then
            UpdateTrackInfoOption()
        End If
    End Sub

    ''' <summary>
    ''' Theatre mode disables nearly every other layout option. When it is left, each option is
    ''' re-enabled only if its own condition holds; e.g. artwork size needs show artwork ticked, and
    ''' hide track info needs a view other than large cover.
    ''' </summary>
    Private Sub TheatreModeRadio_Changed(ByVal sender As Object, ByVal e As EventArgs)
        Dim enabledState As Boolean = Not theatreModeRadio.Selected
        theatreLayoutCombo.EnabledFlag = Not enabledState
        showArtworkCheckBox.EnabledFlag = enabledState
        rotatePicturesCheckBox.EnabledFlag = enabledState AndAlso artistPictureRadio.Selected
        artistSearchCheckBox.EnabledFlag = enabledState AndAlso artistPictureRadio.Selected
        artworkSizePanel.EnabledFlag = enabledState AndAlso showArtworkCheckBox.Checked
        hideTrackInfoCheckBox.EnabledFlag = enabledState AndAlso Not largeCoverRadio.Selected
        headerCheckBox.EnabledFlag = enabledState
        showNowPlayingCheckBox.EnabledFlag = enabledState
        trackDetailRadio.EnabledFlag = enabledState
        smallAlbumRadio.EnabledFlag = enabledState
        thumbnailRadio.EnabledFlag = enabledState
        showLyricsCheckBox.EnabledFlag = enabledState
        lyricsColourCheckBox.EnabledFlag = enabledState
        lyricsFontCheckBox.EnabledFlag = enabledState
        DirectCast(lyricsFontPicker, AttachedButton).EnabledFlag = enabledState
        showArtistBioCheckBox.EnabledFlag = enabledState
        showControlsCheckBox.EnabledFlag = enabledState
    End Sub

    ''' <summary>
    ''' Hide track info is unavailable under large cover or theatre mode, and large cover also
    ''' forces it off.
    ''' </summary>
    Private Sub UpdateTrackInfoOption()
        hideTrackInfoCheckBox.EnabledFlag = Not largeCoverRadio.Selected AndAlso Not theatreModeRadio.Selected
        If largeCoverRadio.Selected Then
            hideTrackInfoCheckBox.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' Unticking resets the box to the default theme. Ticking opens a colour dialog seeded with the
    ''' skin's lyrics colour, and cancelling it unticks the box again, so no colour is saved.
    ''' </summary>
    Private Sub LyricsColour_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Not lyricsColourCheckBox.Checked Then
            lyricsColourCheckBox._themeSet = BarImageRenderer.SkinColors.DefaultTheme
        Else
            Using dialog As New ColorDialog()
                dialog.Color = BarImageRenderer.SkinColors.Panels.LyricsTheme.TextStyle.Colour
                If dialog.ShowDialog(Me) <> DialogResult.OK Then
                    lyricsColourCheckBox.Checked = False
                Else
                    lyricsColourCheckBox._themeSet.TextStyle.Colour = dialog.Color
                End If
            End Using
        End If
        ' Rebuilds and repaints the box so it shows the new colour or the default theme.
        lyricsColourCheckBox.PrepareContent()
        lyricsColourCheckBox.Invalidate()
    End Sub

    ''' <summary>
    ''' When ticked, the font dialog opens and any choice comes back through LyricsFontChosen; when
    ''' unticked, the picker's font is cleared.
    ''' </summary>
    Private Sub LyricsFont_Click(ByVal sender As Object, ByVal e As EventArgs)
        If lyricsFontCheckBox.Checked Then
            lyricsFontPicker.ShowFontDialog()
            Return
        End If
        lyricsFontPicker.Font = Nothing
    End Sub

    Private Sub LyricsFontChosen()
        lyricsFontCheckBox.Checked = True
    End Sub

    ''' <summary>
    ''' Opens the track information dialog 20 scaled pixels right of and 40 below layoutForm's
    ''' top-left corner.
    ''' </summary>
    Private Sub TrackInfoButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Using dialog As New PositionedDialog(New Point(layoutForm.Left + DisplayScale.ScaleTable(20), layoutForm.Top + DisplayScale.ScaleTable(40)))
            dialog.ShowModal(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Apply saves but leaves the panel open.
    ''' </summary>
    Private Sub ApplyButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        __n65d06add8a1d88026296d23c()
    End Sub

    ''' <summary>
    ''' OK closes the panel only when the save returns True.
    ''' </summary>
    Private Sub OkButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        If __n65d06add8a1d88026296d23c() Then
            RaiseDialogResult(DialogResult.OK)
        End If
    End Sub

    ''' <summary>
    ''' Close raises Cancel without saving, so changes not yet applied aren't written.
    ''' </summary>
    Private Sub CloseButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        RaiseDialogResult(DialogResult.Cancel)
    End Sub

    Partial Private NotInheritable Class PositionedDialog
        Inherits DialogFormBase
        ''' <summary>
        ''' Row whose save method the OK button runs.
        ''' </summary>
        Private ReadOnly settingsRow As SettingsRowPanel
        Private ReadOnly dialogOkButton As MessageButton
        Private ReadOnly dialogCancelButton As MessageButton

        ''' <summary>
        ''' Saves the row's settings, reloads an open compact player so the change shows, then sets
        ''' the result to OK.
        ''' </summary>
        Private Sub DialogOkButton_Click(ByVal sender As Object, ByVal e As EventArgs)
            settingsRow.__n65d06add8a1d88026296d23c()
            If Program.CompactPlayerForm IsNot Nothing Then
                Program.CompactPlayerForm.ReloadSettings()
            End If
            DialogResult = DialogResult.OK
        End Sub

        Private Sub DialogCancelButton_Click(ByVal sender As Object, ByVal e As EventArgs)
            DialogResult = DialogResult.Cancel
        End Sub
    End Class
End Class
