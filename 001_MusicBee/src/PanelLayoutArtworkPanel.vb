' A settings page for the artwork panel's layout: it shows those options in controls, loads them
' from a layout-options object plus shared Settings, and writes them back. The constructor builds
' four rows, each with a field combo, a font selector and a contrast combo, held in three parallel
' four-element arrays. InitialisePanelSettings must run after construction, because it fills those
' arrays' controls and wires the change handlers. The handlers mark the page dirty and keep
' dependent controls consistent. SavePanelSettings reads everything back and clears IsDirty, and
' UpdateConfiguration directs it at Settings.LayoutConfiguration.ArtworkLayout.
Imports MusicBee.Media

Partial Friend NotInheritable Class PanelLayoutArtworkPanel : Inherits MusicBee.Controls.SettingsPanel

	Public Sub New()
		Me.InitializeComponent()

		' Translates all designer controls under the "PLE" key first, so the button text set next
		' replaces whatever translation the rules button received.
		Localisation.SetTranslatedValues("PLE", Me.Controls)

		'manual text settings
		Me.highlightRulesButton.Text = Localisation.GetTranslation("Sys.btn.F23B3EC2", "Define Rules...")
		Me.highlightRulesButton.Font = Fonts.Small
		Me.expandedPanelConfigButton.Font = Fonts.Small
		 
		Me.albumCoversHeader.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight

		' Runs before the manual layout below, which positions buttons from the Right and Top
		' values of other controls.
		Me.ScaleToFont()

		'manual layout settings
		Me.highlightRulesButton.Left = Me.includeHighlight.Right + Display.DpiScaledPx(10)
        Me.expandedPanelConfigButton.Left = Me.albumCoversShowTracksInPlace.Right + Display.DpiScaledPx(15)

        If Display.DpiScale > 1 Then 'shift down the controls from the highlight rules row downwards
            Dim startY As Integer = Me.highlightRulesButton.Top
            ' Worked example: if DpiScaledPx(4) returns 6, the shift is 4 * 6 - 8 = 16 px.
            Dim shift As Integer = 4 * Display.DpiScaledPx(4) - 8
            For Each ctrl As Win32Control In Me.Controls
                ' The comparison uses >=, so the rules button itself moves too. The row controls
                ' built in the loop below are not yet in Controls and are not shifted here, but
                ' they are placed from the header label, which may have moved.
                If ctrl.Top >= startY Then
                    ctrl.Top += shift
                End If
            Next
        End If

        For i As Integer = 0 To 3
            Dim cmbBox As New MusicBee.Controls.ComboBox()
            cmbBox.DropDownStyle = ComboBoxStyle.DropDownList
            ' Row i sits DpiScaledPx(2) below the header plus i * (DefaultHeight - 1), so adjacent
            ' rows overlap by one pixel; with a height of 22, row 2 starts 42 px down.
            cmbBox.Bounds = New Rectangle(Me.albumCoversTagsHeaderLabel.Left, Me.albumCoversTagsHeaderLabel.Bottom + Display.DpiScaledPx(2) + i * (MusicBee.Controls.TextBox.DefaultHeight - 1), Display.GetFontScaledWidth(160), MusicBee.Controls.TextBox.DefaultHeight)
            cmbBox.MaxDropDownItems = 24
            ' The combos take tab indexes 2 to 5 in row order.
            cmbBox.TabIndex = 2 + i
            cmbBox.Initialise()
            Me.albumCoversDisplayLine(i) = cmbBox

            Dim fontButton As New MusicBee.Controls.FontSelectorBox
            fontButton.Enabled = False
            fontButton.Bounds = New Rectangle(Me.albumCoversFontOverride.Left, cmbBox.Top, Display.GetFontScaledWidth(165), MusicBee.Controls.TextBox.DefaultHeight)
            ' Row 0 defaults to the bold font and the other rows to the regular one. The click
            ' callback only marks the page dirty.
            fontButton.Configure(AddressOf controlFont_Click, If(i = 0, Fonts.Bold, Fonts.Default), False)
            fontButton.Initialise()
            Me.albumCoversFont(i) = fontButton

            ' The second argument runs 2, 4, 6, 8 across the rows.
            Me.albumCoversContrast(i) = FieldHelper.PopulateContrastBox(New Point(albumCoversContrastLabel.Left, cmbBox.Top), 2 + i * 2, True)
        Next
        ' The controls are added only after the loop has filled every array slot.
        Me.Controls.AddRange(Me.albumCoversContrast)
        Me.Controls.AddRange(Me.albumCoversFont)
        Me.Controls.AddRange(Me.albumCoversDisplayLine)
    End Sub

    ''' <summary>
    ''' Guards the font-override handler so it is attached on the first load only.
    ''' </summary>
    Private isLoadCompleted As Boolean = False
    ''' <summary>
    ''' Upper bound 3 gives four slots, one per display line, all filled by the constructor.
    ''' </summary>
    Private albumCoversDisplayLine(3) As MusicBee.Controls.ComboBox
    Private albumCoversFont(3) As MusicBee.Controls.FontSelectorBox
    Private albumCoversContrast(3) As MusicBee.Controls.ComboBox

    Public Sub InitialisePanelSettings(ByVal config As Settings.ArtworkLayoutOptions)
        ' The handler is attached before the checkbox is set below, so a change of value runs it
        ' and syncs the font selectors.
        If Not isLoadCompleted Then AddHandler albumCoversFontOverride.CheckedChanged, AddressOf albumCoversFontOverride_CheckedChanged
        Me.isLoadCompleted = False

        For i As Integer = 0 To 3
            FieldHelper.PopulateFieldBox(Me.albumCoversDisplayLine(i), config.Field(i), True, Nothing, Nothing)
            Me.albumCoversFont(i).Font = config.Font(i)
            FieldHelper.SetContrastBox(Me.albumCoversContrast(i), config.Contrast(i))
        Next
        Me.includeHighlight.Checked = config.IncludeHighlighting

        ' The override counts as on whenever the first line has a stored font.
        Me.albumCoversFontOverride.Checked = (Not config.Font(0) Is Nothing)
        Me.albumCoversMergeFields.Checked = config.MergeFields
        ' The stored flag is the inverse of the checkbox.
        Me.albumCoversDoubleClickShowTracks.Checked = Not Settings.PanelConfiguration.ArtworkPanel.DoubleClickPlayAlbum

        Me.albumCoversShowAlbum.Left = Me.albumCoversShowArtist.Right + Display.DpiScaledPx(12)
        Me.albumCoversShowAlbum.Checked = config.AlwaysShowAlbums
        Me.albumCoversShowArtist.Checked = Not config.AlwaysShowAlbums
        Me.albumCoversShowCount.Checked = Not config.HideAlbumCount
        Me.albumCoversTextBlock.Left = Me.albumCoversTextBelow.Right

        ' These handlers are attached before the values are set, so loading fit-to-panel also
        ' updates the fields panel and the text-below and text-block boxes.
        AddHandler albumCoversFitToPanel.CheckedChanged, AddressOf albumCoversFitToPanel_CheckedChanged
        AddHandler albumCoversTextBelow.CheckedChanged, AddressOf albumCoversTextBelow_CheckedChanged
        Me.albumCoversFitToPanel.Checked = config.FitPicturesToPanel
        ' Without fit-to-panel, text-below is forced on and the overlay and text-block states are
        ' left untouched.
        If Not config.FitPicturesToPanel Then
            Me.albumCoversTextBelow.Checked = True
        Else
            Me.albumCoversOverlayText.Checked = config.OverlayTextOnPicture
            Me.albumCoversTextBelow.Checked = Not config.OverlayTextOnPicture
            Me.albumCoversTextBlock.Checked = Not config.TextTransparentBg
        End If

        Me.albumCoversTextLeft.Checked = Settings.PanelConfiguration.ArtworkPanel.PictureTextAlign = ContentAlignment.MiddleLeft

        AddHandler albumCoversShowTracks.CheckedChanged, AddressOf albumCoversShowTracks_CheckedChanged
        AddHandler albumCoversShowTracksInPlace.CheckedChanged, AddressOf albumCoversShowTracksInPlace_CheckedChanged
        AddHandler albumCoversShowTracksRight.CheckedChanged, AddressOf albumCoversShowTrackList_CheckedChanged
        AddHandler albumCoversShowTracksBottom.CheckedChanged, AddressOf albumCoversShowTrackList_CheckedChanged

        ' The in-place box is checked for any location that compares below Bottom.
        Me.albumCoversShowTracks.Checked = (Settings.PanelConfiguration.ArtworkPanel.TracksList.PanelLocation <> AlbumTracksDisplayLocation.Disabled)
        Me.albumCoversShowTracksInPlace.Checked = (Settings.PanelConfiguration.ArtworkPanel.TracksList.PanelLocation < AlbumTracksDisplayLocation.Bottom)
        Me.albumCoversShowTracksRight.Checked = (Settings.PanelConfiguration.ArtworkPanel.TracksList.PanelLocation = AlbumTracksDisplayLocation.Right)
        Me.albumCoversShowTracksBottom.Checked = (Settings.PanelConfiguration.ArtworkPanel.TracksList.PanelLocation = AlbumTracksDisplayLocation.Bottom)

        AddHandler highlightRulesButton.Click, AddressOf highlightRulesButton_Click
        AddHandler expandedPanelConfigButton.Click, AddressOf expandedPanelConfigButton_Click

        Me.showClickToPlayButton.Checked = Settings.PlayerSettings.ShowClickToPlayButton

        Me.isLoadCompleted = True
    End Sub

    Public Overrides Sub UpdateConfiguration()
        SavePanelSettings(Settings.LayoutConfiguration.ArtworkLayout)
    End Sub

    Public Sub SavePanelSettings(ByVal config As Settings.ArtworkLayoutOptions)
        For i As Integer = 0 To 3
            If Not Me.albumCoversFontOverride.Checked Then
                config.Font(i) = Nothing
            Else
                ' The font is cloned so the config does not hold the same Font object the selector
                ' control uses.
                config.Font(i) = DirectCast(Me.albumCoversFont(i).Font.Clone(), System.Drawing.Font)
            End If
            ' Assumes every combo has a selected Field; the stored value is its Code.
            config.Field(i) = DirectCast(Me.albumCoversDisplayLine(i).SelectedItem, Field).Code
            config.Contrast(i) = FieldHelper.GetContrastValue(Me.albumCoversContrast(i))
        Next
        config.IncludeHighlighting = Me.includeHighlight.Checked
        config.MergeFields = Me.albumCoversMergeFields.Checked
        Settings.PanelConfiguration.ArtworkPanel.DoubleClickPlayAlbum = Not Me.albumCoversDoubleClickShowTracks.Checked
        ' Precedence: unchecked show-tracks gives Disabled, then in-place wins over Right, and
        ' Bottom is the fallback.
        Settings.PanelConfiguration.ArtworkPanel.TracksList.PanelLocation = If(Not Me.albumCoversShowTracks.Checked, AlbumTracksDisplayLocation.Disabled, If(Me.albumCoversShowTracksInPlace.Checked, AlbumTracksDisplayLocation.InPlace, If(Me.albumCoversShowTracksRight.Checked, AlbumTracksDisplayLocation.Right, AlbumTracksDisplayLocation.Bottom)))
        config.AlwaysShowAlbums = Me.albumCoversShowAlbum.Checked
        config.HideAlbumCount = Not Me.albumCoversShowCount.Checked
        config.FitPicturesToPanel = Me.albumCoversFitToPanel.Checked
        ' Overlay and transparent background are saved as False whenever pictures are not fitted
        ' to the panel, whatever their boxes show.
        config.OverlayTextOnPicture = config.FitPicturesToPanel AndAlso Me.albumCoversOverlayText.Checked
        config.TextTransparentBg = config.FitPicturesToPanel AndAlso Not Me.albumCoversTextBlock.Checked
		Settings.PanelConfiguration.ArtworkPanel.PictureTextAlign = If(Me.albumCoversTextLeft.Checked, ContentAlignment.MiddleLeft, ContentAlignment.MiddleCenter)

		Settings.PlayerSettings.ShowClickToPlayButton = showClickToPlayButton.Checked
		' Cleared here so only edits made after a save count as unsaved.
		Me.IsDirty = False
	End Sub

    Private Sub albumCoversFontOverride_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        Me.IsDirty = True
        For i As Integer = 0 To 3
            Me.albumCoversFont(i).Enabled = Me.albumCoversFontOverride.Checked
            ' Turning the override off also clears the selectors' fonts, and SavePanelSettings
            ' then stores Nothing for every line.
            If Not Me.albumCoversFontOverride.Checked Then Me.albumCoversFont(i).Font = Nothing
        Next
    End Sub
    Private Sub controlFont_Click()
        Me.IsDirty = True
    End Sub
    Private Sub albumCoversShowTracks_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        Me.IsDirty = True
        Dim show As Boolean = Me.albumCoversShowTracks.Checked
        ' Showing the tracks list unchecks and hides the double-click option, and shows the track
        ' location choices instead.
        If show Then Me.albumCoversDoubleClickShowTracks.Checked = False
        Me.albumCoversShowTracksPanel.Visible = show
        Me.albumCoversDoubleClickShowTracks.Visible = Not show
    End Sub
    Private Sub albumCoversShowTracksInPlace_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        Me.IsDirty = True
    End Sub
    Private Sub albumCoversShowTrackList_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        Me.IsDirty = True
    End Sub
    Private Sub albumCoversFitToPanel_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        Me.IsDirty = True
        ' Text fields only apply to fitted pictures. Turning fitting off resets the text choices
        ' to below the picture without a block.
        Me.albumCoversFieldsPanel.Enabled = Me.albumCoversFitToPanel.Checked
        If Not Me.albumCoversFitToPanel.Checked Then
            Me.albumCoversTextBelow.Checked = True
            Me.albumCoversTextBlock.Checked = False
        End If
    End Sub
    Private Sub albumCoversTextBelow_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        Me.IsDirty = True
        ' The block option applies only to text below the picture, so it is cleared whenever that
        ' choice is turned off.
        Me.albumCoversTextBlock.Enabled = Me.albumCoversTextBelow.Checked
        If Not Me.albumCoversTextBelow.Checked Then Me.albumCoversTextBlock.Checked = False
    End Sub

    Private Sub highlightRulesButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The modal editor opens 50 px right and 100 px down from the settings form's corner and
        ' is disposed when it closes.
        Using rulesEditor As HighlightingRulesEditor = New HighlightingRulesEditor(New Point(Me.ParentForm.Left + 50, Me.ParentForm.Top + 100), False)
            rulesEditor.ShowDialog(Me)
        End Using
    End Sub
    Private Sub expandedPanelConfigButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' Near-zero opacity hides the settings form while the editor is open, and Finally
            ' restores it even if the editor throws.
            Me.ParentForm.Opacity = 0.0001

            Using editor As New ExpandedPanelSettingsEditor
                ' ApplyChanges can fire while the dialog is still open, and each time it pushes
                ' the expanded panel configuration to the main window.
                AddHandler editor.ApplyChanges, AddressOf expandedPanelConfigEditor_ApplyChanges
                editor.ShowDialog(Me)
            End Using

        Finally
            Me.ParentForm.Opacity = 1
        End Try
    End Sub
    Private Sub expandedPanelConfigEditor_ApplyChanges(ByVal sender As Object, ByVal e As EventArgs)
        MusicBeeMain.UpdateExpandedPanelConfiguration()
    End Sub
End Class
