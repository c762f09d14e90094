''' <summary>
''' Edits the now-playing tab layout together with the visibility of the left sidebar, the right
''' sidebar and the status bar. The constructor localises the controls, builds one row of show/hide
''' checkboxes for each bar, loads the current values from SettingsHub, TagSettings and
''' StatusReporter, positions controls for the active LayoutStyle and wires handlers that keep the
''' choices consistent. __ndef1659a33fcc29f747628c3 must run before any save, because it captures
''' the parent NowPlayingLayoutForm that saving and layout customising notify.
''' __n65d06add8a1d88026296d23c writes every control back and resolves panel conflicts, and OnPaint
''' draws the row labels beside the checkbox rows.
''' </summary>
Friend NotInheritable Class SidebarOptionsPanel

#Region "Fields"
	''' <summary>
	''' Stays Nothing until __ndef1659a33fcc29f747628c3 assigns it from Parent; saving and the
	''' layout editor's change callback both call RaiseChanged on it.
	''' </summary>
	Private layoutForm As NowPlayingLayoutForm

	''' <summary>
	''' Width of the wider of the "left sidebar" and "right sidebar" texts, used to start the
	''' checkbox rows to the right of the labels that OnPaint draws.
	''' </summary>
	Private ReadOnly sidebarLabelWidth As Integer
	''' <summary>
	''' Holds its own change state and save step, which HasChanges and the save method fold into
	''' this panel's.
	''' </summary>
	Private ReadOnly rowPanel As New SettingsRowPanel(True)

	''' <summary>
	''' Index 0 is show, 1 is hide and 2 is hide with auto-open; the constructor disables the right
	''' sidebar's index 2.
	''' </summary>
	Private ReadOnly leftSidebarOptions(2) As CheckBoxControl ' left sidebar
	Private ReadOnly rightSidebarOptions(2) As CheckBoxControl ' right sidebar
	''' <summary>
	''' Only show (0) and hide (1), matching the shorter row the constructor builds for the status
	''' bar.
	''' </summary>
	Private ReadOnly statusBarOptions(1) As CheckBoxControl 'status bar

#End Region

#Region "Constructor"
	Public Sub New()
		Me.InitializeComponent()

		' Bulk translations run first, so the specific GetText assignments below take precedence
		' over them.
		Localiser.ApplyTranslations("CPL", Me.Controls)

		Me.lblOverrides.Text = Localiser.GetText("MBL.msg.setfcMto2", "Overrides for the current MusicBee tab:")
		' The colon is stripped so the radio reads, for example, "lyrics" rather than "lyrics:".
		Me.rbMiddleLyrics.Text = Localiser.GetText("Sys.ctl.F2A42B33", "lyrics:").Replace(":", "")
		Me.rbLeftLyrics.Text = Me.rbMiddleLyrics.Text
		Me.rbRightLyrics.Text = Me.rbMiddleLyrics.Text
		Me.chkWaveBar.Text = Localiser.GetText("PLE.ctl.4CEB2BE9", "show wave bar")
		Me.rbMiddleBio.Text = Localiser.GetText("MBL.msg.artistbio", "artist biography")
		Me.rbLeftBio.Text = Me.rbMiddleBio.Text
		Me.chkArtistBio.Text = Me.rbMiddleBio.Text
		Me.rbRightBio.Text = Me.rbMiddleBio.Text
		Me.chkArtistPicture.Text = Localiser.GetText("MBL.msg.artpict", "artist picture")
		Me.btnCustomiseLayout.Text = Localiser.GetText("Sys.msg.CustLayout", "Customise Layout...")
		Me.btnCustomiseLayout.Font = Fonts.SmallFont
		Me.chkAutoColour.Text = Localiser.GetText("EPS.msg.autopcol", "auto-pick panel colors")

		Me.ResizeAndTheme()

		Dim i, j, k As Integer
		Dim l As Integer
		Dim m As CheckBoxControl(), n As CheckBoxControl()()

		' The label column is as wide as the longer of the two sidebar texts; for widths 70 and 82
		' the rows start after 82 pixels plus 15 scaled.
		Dim el As Drawing.Size = TextRenderHelper.MeasureText(Localiser.GetText("MBL.msg.leftsid", "left sidebar"), Fonts.BaseFont)
		Me.sidebarLabelWidth = el.Width
		el = TextRenderHelper.MeasureText(Localiser.GetText("MBL.msg.righsid", "right sidebar"), Fonts.BaseFont)
		l = el.Width
		If l > Me.sidebarLabelWidth Then Me.sidebarLabelWidth = l
		' Origin of the first checkbox row, below lblOverrides; OnPaint starts its labels from the
		' same edge, so each label shares a row with its checkboxes.
		Dim tlp As New Drawing.Point(Me.lblOverrides.LeftEdge + Me.sidebarLabelWidth + DisplayScale.ScaleTable(15), Me.lblOverrides.BottomEdge + DisplayScale.ScaleTable(6))
		' Each row gets its own group index (100, 101, 102), so its checkboxes form one group,
		' while tab indexes run on from 30: 30–32 left, 33–35 right, 36–37 status bar.
		j = 100
		k = 30

		Dim position As Integer
		n = New CheckBoxControl()() {Me.leftSidebarOptions, Me.rightSidebarOptions, Me.statusBarOptions}
		For i = 0 To n.Length - 1
			m = n(i)
			l = tlp.X
			' The last index to fill: 1 for the status bar gives two boxes, and 2 for the sidebars
			' gives three, matching the array sizes.
			Dim tot As Integer = If(m Is Me.statusBarOptions, 1, 2)
			For position = 0 To tot
				Dim prb As New CheckBoxControl
				Select Case position
					Case 0
						prb.Text = Localiser.GetText("MBL.msg.show", "show")
					Case 1
						prb.Text = Localiser.GetText("MBL.msg.hide", "hide")
					Case 2
						prb.Text = Localiser.GetText("MBL.msg.hideau", "hide (auto-open)")
				End Select
				prb.GroupIndex = j
				prb.Position = New Drawing.Point(l, tlp.Y)
				prb.TabIndex = k
				prb.MarkSuppressed()
				m(position) = prb
				k += 1
				' Each checkbox starts 2 scaled pixels after the right edge of the one before it.
				l = prb.RightEdge + DisplayScale.ScaleTable(2)
			Next
			Me.Controls.AddRange(m)
			j += 1
			' Rows step down by RowSpacing, the same step OnPaint uses between labels.
			tlp.Y += TextBoxControl.RowSpacing
		Next

		' AutoHide selects the auto-open box and Hidden selects hide; any other stored state shows
		' as "show".
		Select Case StatusReporter.GetSidebarState(PanelSlot.LeftSidebar)
			Case ArtSlot.AutoHide
				Me.leftSidebarOptions(2).Selected = True
			Case ArtSlot.Hidden
				Me.leftSidebarOptions(1).Selected = True
			Case Else
				Me.leftSidebarOptions(0).Selected = True
		End Select

		' The right sidebar is only a boolean, so it maps to show or hide and its auto-open box is
		' disabled.
		Me.rightSidebarOptions(0).Selected = Not SettingsHub.NowPlayingSettings.HideRightSidebar
		Me.rightSidebarOptions(1).Selected = SettingsHub.NowPlayingSettings.HideRightSidebar
		Me.rightSidebarOptions(2).SetEnabled(False)

		Me.statusBarOptions(0).Selected = Not SettingsHub.NowPlayingSettings.HideStatusBar
		Me.statusBarOptions(1).Selected = SettingsHub.NowPlayingSettings.HideStatusBar

		' Bio radios sit 8 scaled pixels after the lyrics radios; chkArtistBio is then pushed
		' right to at least the wave bar's edge so the two columns line up.
		Me.rbLeftBio.LeftEdge = Me.rbLeftLyrics.RightEdge + DisplayScale.ScaleTable(8)
		Me.rbRightBio.LeftEdge = Me.rbRightLyrics.RightEdge + DisplayScale.ScaleTable(8)
		Me.chkArtistBio.LeftEdge = Me.chkArtistPicture.RightEdge + DisplayScale.ScaleTable(5)
		Me.chkWaveBar.LeftEdge = Me.chkShowBar.RightEdge + DisplayScale.ScaleTable(5)
		If Me.chkArtistBio.LeftEdge < Me.chkWaveBar.LeftEdge Then Me.chkArtistBio.LeftEdge = Me.chkWaveBar.LeftEdge
		Me.rbLayoutTrackDetail.LeftEdge = Me.lblLayout.RightEdge + DisplayScale.ScaleTable(5)
		Me.rbLayoutAlbumTracks.LeftEdge = Me.rbLayoutTrackDetail.LeftEdge
		Me.rbLayoutThumbnail.LeftEdge = Me.rbLayoutTrackDetail.LeftEdge
		' The customise button clears the wider of the album-tracks and thumbnail labels by 20
		' scaled pixels; the track-detail label is not measured.
		Dim maxWidth As Integer = Me.rbLayoutAlbumTracks.ItemWidth
		If Me.rbLayoutThumbnail.ItemWidth > maxWidth Then maxWidth = Me.rbLayoutThumbnail.ItemWidth
		Me.btnCustomiseLayout.LeftEdge = Me.rbLayoutTrackDetail.LeftEdge + maxWidth + DisplayScale.ScaleTable(20)
		' These handlers are attached before the stored values are loaded below, so any change
		' events those assignments raise already reach them.
		Me.chkLeftPanel.AddCheckedChanged(AddressOf Me.OnLeftPanelCheckedChanged)
		Me.chkRightPanel.AddCheckedChanged(AddressOf Me.OnRightPanelCheckedChanged)
		Me.rbMiddleLyrics.AddSelectedChanged(AddressOf Me.OnMiddleLyricsSelected)
		Me.rbMiddleBio.AddSelectedChanged(AddressOf Me.OnMiddleBioSelected)
		Me.chkArtistBio.AddCheckedChanged(AddressOf Me.OnArtistBioCheckedChanged)
		Me.chkArtistPicture.AddCheckedChanged(AddressOf Me.OnArtistPictureCheckedChanged)
		' Unticking resets the swatch to the default theme set; ticking opens a colour dialog
		' seeded with the active accent, where cancelling unticks the box again and OK stores the
		' colour in the swatch's theme set.
		AddHandler Me.chkPanelColour.Click, Sub(sender, e)
												If Not Me.chkPanelColour.Checked Then
													Me.chkPanelColour._themeSet = BarImageRenderer.Shell.DefaultSet
												Else
													Using cpc As New ColorDialog
														cpc.Color = BarImageRenderer.Shell.ActiveSet.PanelTheme.RenderHelper.AccentColour
														If cpc.ShowDialog(Me) <> DialogResult.OK Then
															Me.chkPanelColour.Checked = False
														Else
															Me.chkPanelColour._themeSet.RenderHelper.AccentColour = cpc.Color
														End If
													End Using
												End If
												Me.chkPanelColour.PrepareContent()
												Me.chkPanelColour.Invalidate()
											End Sub
		AddHandler Me.chkLyricsFont.Click, AddressOf Me.OnLyricsFontClick

		Me.rbLayoutTrackDetail.AddSelectedChanged(AddressOf Me.OnLayoutSelected)
		Me.rbLayoutAlbumTracks.AddSelectedChanged(AddressOf Me.OnLayoutSelected)
		Me.rbLayoutThumbnail.AddSelectedChanged(AddressOf Me.OnLayoutSelected)

		Me.chkRotateArtistPictures.Checked = TagSettings.ArtworkSettings.RotateArtistPictures
		Me.chkArtistSearch.Checked = TagSettings.ArtworkSettings.ArtistGoogleSearch
		' A side panel counts as on whenever its stored kind is anything other than Control; the
		' radios then choose between lyrics and biography.
		Me.chkLeftPanel.Checked = SettingsHub.NowPlayingSettings.TabLayout.LeftPanel <> PanelKind.Control
		Me.rbLeftLyrics.Selected = SettingsHub.NowPlayingSettings.TabLayout.LeftPanel = PanelKind.Lyrics
		Me.rbLeftBio.Selected = SettingsHub.NowPlayingSettings.TabLayout.LeftPanel = PanelKind.ArtistBiography
		Me.chkArtistPicture.Checked = SettingsHub.NowPlayingSettings.TabLayout.UpperPanel = PanelKind.ArtistPicture
		Me.chkArtistBio.Checked = SettingsHub.NowPlayingSettings.TabLayout.UpperPanel = PanelKind.ArtistBiography
		Me.chkRightPanel.Checked = SettingsHub.NowPlayingSettings.TabLayout.RightPanel <> PanelKind.Control
		Me.rbRightLyrics.Selected = SettingsHub.NowPlayingSettings.TabLayout.RightPanel = PanelKind.Lyrics
		Me.rbRightBio.Selected = SettingsHub.NowPlayingSettings.TabLayout.RightPanel = PanelKind.ArtistBiography
		Me.rbMiddleTracks.Selected = SettingsHub.NowPlayingSettings.TabLayout.MiddlePanel = PanelKind.PlayingTracks
		Me.rbMiddleLyrics.Selected = SettingsHub.NowPlayingSettings.TabLayout.MiddlePanel = PanelKind.Lyrics
		Me.rbMiddleBio.Selected = SettingsHub.NowPlayingSettings.TabLayout.MiddlePanel = PanelKind.ArtistBiography
		Me.chkAutoColour.Checked = SettingsHub.NowPlayingSettings.AutoColour
		' Auto colour can be changed only in the LargeAlbumCover view mode.
		Me.chkAutoColour.SetEnabled(SettingsHub.NowPlayingSettings.TabLayout.ViewMode = ViewMode3.LargeAlbumCover)
		' Wide artwork is shown ticked only when LayoutStyle is not 0, in line with
		' UpdateArtworkOptionAvailability.
		Me.chkWideArtwork.Checked = SettingsHub.NowPlayingSettings.TabLayout.WideArtwork AndAlso SettingsHub.NowPlayingSettings.LayoutStyle <> 0
		Me.chkPlayerDock.Checked = SettingsHub.NowPlayingSettings.SbPlayerDock <> PanelPlacement.None

		' Any TrackLayout other than the two named modes selects track detail.
		Select Case SettingsHub.NowPlayingSettings.TabLayout.TrackLayout
			Case ThumbnailMode.SmallAlbumAndTracks
				Me.rbLayoutAlbumTracks.Selected = True
			Case ThumbnailMode.Thumbnail
				Me.rbLayoutThumbnail.Selected = True
			Case Else
				Me.rbLayoutTrackDetail.Selected = True
		End Select

		' MarkLyricsFontChosen is handed to the picker as its callback and ticks chkLyricsFont.
		Me.fontPicker.Configure(AddressOf Me.MarkLyricsFontChosen, Fonts.BaseFont, False)

		Me.chkPanelColour._themeSet = BarImageRenderer.Shell.DefaultSet
		' An ARGB value of 0, which is what Color.Empty gives, means no custom lyrics panel
		' colour; saving stores Color.Empty when unticked, so the setting round-trips.
		If SettingsHub.LyricsPanelSettings.PanelColour.ToArgb() = 0 Then
			Me.chkPanelColour.Checked = False
		Else
			Me.chkPanelColour.Checked = True
			Me.chkPanelColour._themeSet.RenderHelper.AccentColour = SettingsHub.LyricsPanelSettings.PanelColour
		End If
		Me.chkPanelColour.PrepareContent()
		Me.fontPicker.LeftEdge = Me.chkLyricsFont.RightEdge + 5
		' The lyrics font box is ticked exactly when a lyrics font is stored.
		Me.chkLyricsFont.Checked = SettingsHub.LyricsPanelSettings.LyricsFont IsNot Nothing
		Me.fontPicker.Font = SettingsHub.LyricsPanelSettings.LyricsFont

		Me.chkShowBar.Checked = SettingsHub.NowPlayingSettings.TabLayout.ShowBar
		Me.chkWaveBar.Checked = SettingsHub.NowPlayingSettings.TabLayout.ShowWaveBar
		Me.chkCustomLayout.Checked = SettingsHub.NowPlayingSettings.TabLayout.UseCustomLayout

		Me.UpdateArtworkOptionAvailability()

		' The row panel sits indented 18 scaled pixels under chkCustomLayout and joins the tab
		' order at 101.
		Me.rowPanel.Location = New Drawing.Point(Me.chkCustomLayout.LeftEdge + DisplayScale.ScaleTable(18), Me.chkCustomLayout.BottomEdge + DisplayScale.ScaleTable(2))
		Me.rowPanel.TabIndex = 101
		Me.Controls.Add(Me.rowPanel)
		Me.rowPanel.LoadData(SettingsHub.NowPlayingSettings.TabLayout.RowSettings)

		' Style 2 disables the artist picture rotate and search options but enables the picture
		' and bio boxes; style 1 keeps everything enabled.
		If SettingsHub.NowPlayingSettings.LayoutStyle = 2 Then
			Me.chkRotateArtistPictures.SetEnabled(False)
			Me.chkArtistSearch.SetEnabled(False)
			Me.chkArtistPicture.SetEnabled(True)
			Me.chkArtistBio.SetEnabled(True)
		ElseIf SettingsHub.NowPlayingSettings.LayoutStyle <> 1 Then
			Me.chkRotateArtistPictures.SetEnabled(False)
			Me.chkArtistSearch.SetEnabled(False)

			Dim diff As Integer = Me.chkShowBar.TopEdge - Me.chkRotateArtistPictures.TopEdge
			Me.chkShowBar.TopEdge -= diff
			Me.chkWaveBar.TopEdge -= diff
			Me.chkRightPanel.TopEdge -= diff
			Me.rbRightLyrics.TopEdge -= diff
			Me.rbRightBio.TopEdge -= diff
		Else
			' In style 1 the same group moves down by one line height plus 6 scaled pixels.
			Dim ldiff As Integer = DisplayScale.LineHeight + DisplayScale.ScaleTable(6)
			Me.chkShowBar.TopEdge += ldiff
			Me.chkWaveBar.TopEdge += ldiff
			Me.chkRightPanel.TopEdge += ldiff
			Me.rbRightLyrics.TopEdge += ldiff
			Me.rbRightBio.TopEdge += ldiff
		End If

		Me.btnApply.ApplyButtonType(ArrangeMode.ApplyButton)
		Me.btnOK.ApplyButtonType(ArrangeMode.OkButton)
		Me.btnCancel.ApplyButtonType(ArrangeMode.CancelButton)

		Me.HookChangeHandlers()

		' These two are hooked only after the stored flags are loaded, so loading both as True
		' does not make one handler clear the other.
		Me.chkShowBar.AddCheckedChanged(AddressOf Me.OnShowBarCheckedChanged)
		Me.chkWaveBar.AddCheckedChanged(AddressOf Me.OnWaveBarCheckedChanged)

		AddHandler Me.btnCustomiseLayout.Click, AddressOf Me.OnCustomiseLayoutClick
		AddHandler Me.btnApply.Click, AddressOf Me.OnApplyClick
		AddHandler Me.btnOK.Click, AddressOf Me.OnOkClick
		AddHandler Me.btnCancel.Click, AddressOf Me.OnCancelClick

	End Sub 'New
#End Region

	Public Overrides Sub __ndef1659a33fcc29f747628c3()
		' DirectCast throws if the parent is not a NowPlayingLayoutForm, so this must run once the
		' panel is hosted in that form.
		Me.layoutForm = DirectCast(Me.Parent, NowPlayingLayoutForm)
		Me.layoutForm.AcceptButton = Me.btnOK
		Me.layoutForm.CancelButton = Me.btnCancel
		Me.chkLeftPanel.FocusControl()
	End Sub

	Public Overrides Function HasChanges() As Boolean
		' The panel counts as changed if either its own state or the row panel reports changes.
		Return MyBase.HasChanges() OrElse Me.rowPanel.HasChanges()
	End Function

	Public Overrides Sub SetDirty(ByVal value As Boolean)
		MyBase.SetDirty(value)
	End Sub

#Region "Save Settings"
	''' <summary>
	''' Writes each control back in sequence, so later steps can override earlier ones; as shown, it
	''' always returns True.
	''' </summary>
	Public Overrides Function __n65d06add8a1d88026296d23c() As Boolean
		' After a save, the cancel button is relabelled with the close caption.
		Me.btnCancel.Text = Localiser.CloseCaption

		TagSettings.ArtworkSettings.RotateArtistPictures = Me.chkRotateArtistPictures.Checked
		TagSettings.ArtworkSettings.ArtistGoogleSearch = Me.chkArtistSearch.Checked

		' ArtworkPanel is reset to the album cover on every save, and only the style-2 branch
		' below changes it.
		SettingsHub.NowPlayingSettings.TabLayout.LeftPanel = If(Not Me.chkLeftPanel.Checked, PanelKind.Control, If(Me.rbLeftBio.Selected, PanelKind.ArtistBiography, PanelKind.Lyrics))
		SettingsHub.NowPlayingSettings.TabLayout.ArtworkPanel = PanelKind.AlbumCoverPicture
		SettingsHub.NowPlayingSettings.AutoColour = Me.chkAutoColour.Checked

		' In style 2, a ticked bio puts the artist picture in the artwork slot and the bio in the
		' upper panel, and sets both side panels to Control; otherwise the upper panel gets the
		' picture or Control. Other styles leave UpperPanel untouched.
		If SettingsHub.NowPlayingSettings.LayoutStyle = 2 Then
			If Me.chkArtistBio.Checked Then
				SettingsHub.NowPlayingSettings.TabLayout.ArtworkPanel = PanelKind.ArtistPicture
				SettingsHub.NowPlayingSettings.TabLayout.LeftPanel = PanelKind.Control
				SettingsHub.NowPlayingSettings.TabLayout.UpperPanel = PanelKind.ArtistBiography
				SettingsHub.NowPlayingSettings.TabLayout.RightPanel = PanelKind.Control
			Else
				SettingsHub.NowPlayingSettings.TabLayout.UpperPanel = If(Me.chkArtistPicture.Checked, PanelKind.ArtistPicture, PanelKind.Control)
			End If
		End If

		' RightPanel is recomputed here after the style-2 branch; if it equals LeftPanel, for
		' example both Lyrics, it falls back to Control so one panel kind is never shown on both
		' sides.
		SettingsHub.NowPlayingSettings.TabLayout.RightPanel = If(Not Me.chkRightPanel.Checked, PanelKind.Control, If(Me.rbRightBio.Selected, PanelKind.ArtistBiography, PanelKind.Lyrics))
		If SettingsHub.NowPlayingSettings.TabLayout.RightPanel = SettingsHub.NowPlayingSettings.TabLayout.LeftPanel Then SettingsHub.NowPlayingSettings.TabLayout.RightPanel = PanelKind.Control

		' If lyrics are chosen for the middle but a side panel already shows them, the middle
		' falls back to PlayingTracks; biography follows the same rule.
		If Me.rbMiddleLyrics.Selected Then
			If SettingsHub.NowPlayingSettings.TabLayout.LeftPanel = PanelKind.Lyrics OrElse SettingsHub.NowPlayingSettings.TabLayout.RightPanel = PanelKind.Lyrics Then
				SettingsHub.NowPlayingSettings.TabLayout.MiddlePanel = PanelKind.PlayingTracks
			Else
				SettingsHub.NowPlayingSettings.TabLayout.MiddlePanel = PanelKind.Lyrics
			End If
		ElseIf Me.rbMiddleBio.Selected Then
			If SettingsHub.NowPlayingSettings.TabLayout.LeftPanel = PanelKind.ArtistBiography OrElse SettingsHub.NowPlayingSettings.TabLayout.RightPanel = PanelKind.ArtistBiography Then
				SettingsHub.NowPlayingSettings.TabLayout.MiddlePanel = PanelKind.PlayingTracks
			Else
				SettingsHub.NowPlayingSettings.TabLayout.MiddlePanel = PanelKind.ArtistBiography
			End If
		Else
			SettingsHub.NowPlayingSettings.TabLayout.MiddlePanel = PanelKind.PlayingTracks
		End If

		SettingsHub.NowPlayingSettings.TabLayout.WideArtwork = Me.chkWideArtwork.Checked
		SettingsHub.NowPlayingSettings.SbPlayerDock = If(Me.chkPlayerDock.Checked, PanelPlacement.Docked, PanelPlacement.None)

		If Me.rbLayoutAlbumTracks.Selected Then
			SettingsHub.NowPlayingSettings.TabLayout.TrackLayout = ThumbnailMode.SmallAlbumAndTracks
		ElseIf Me.rbLayoutThumbnail.Selected Then
			SettingsHub.NowPlayingSettings.TabLayout.TrackLayout = ThumbnailMode.Thumbnail
		Else
			SettingsHub.NowPlayingSettings.TabLayout.TrackLayout = ThumbnailMode.TrackDetail
		End If

		If Not Me.chkPanelColour.Checked Then
			' Color.Empty has ARGB 0, which the constructor reads back as "no panel colour".
			SettingsHub.LyricsPanelSettings.PanelColour = Drawing.Color.Empty
		Else
			SettingsHub.LyricsPanelSettings.PanelColour = Me.chkPanelColour._themeSet.RenderHelper.AccentColour
		End If

		If Not Me.chkLyricsFont.Checked Then
			SettingsHub.LyricsPanelSettings.LyricsFont = Nothing
			SettingsHub.LyricsPanelSettings.BoldLyricsFont = Nothing
		Else
			SettingsHub.LyricsPanelSettings.LyricsFont = Me.fontPicker.Font
			' The bold lyrics font is always derived from the chosen font rather than chosen
			' separately.
			SettingsHub.LyricsPanelSettings.BoldLyricsFont = New Drawing.Font(SettingsHub.LyricsPanelSettings.LyricsFont, Drawing.FontStyle.Bold)
		End If

		SettingsHub.NowPlayingSettings.TabLayout.ShowBar = Me.chkShowBar.Checked
		' The wave bar is stored only when the plain bar is off, so at most one of the two flags
		' is saved as True.
		SettingsHub.NowPlayingSettings.TabLayout.ShowWaveBar = Not SettingsHub.NowPlayingSettings.TabLayout.ShowBar AndAlso Me.chkWaveBar.Checked
		SettingsHub.NowPlayingSettings.TabLayout.UseCustomLayout = Me.chkCustomLayout.Checked

		Me.rowPanel.__n65d06add8a1d88026296d23c()

		SettingsHub.NowPlayingSettings.HideRightSidebar = Me.rightSidebarOptions(1).Selected
		' True when the status bar hide state changed; that alone forces the layout refresh below
		' even if the left sidebar state is unchanged.
		Dim tosl As Boolean = (Me.statusBarOptions(1).Selected <> SettingsHub.NowPlayingSettings.HideStatusBar)
		SettingsHub.NowPlayingSettings.HideStatusBar = Me.statusBarOptions(1).Selected

		' Show maps to Shown and hide to Hidden; anything else, meaning the auto-open box, maps to
		' AutoHide.
		Dim por As ArtSlot = If(Me.leftSidebarOptions(0).Selected, ArtSlot.Shown, If(Me.leftSidebarOptions(1).Selected, ArtSlot.Hidden, ArtSlot.AutoHide))
		' The sidebar state is written and the layout refreshed only on a left sidebar or status
		' bar change; a right sidebar change alone does not reach this refresh.
		If por <> StatusReporter.GetSidebarState(PanelSlot.LeftSidebar) OrElse tosl Then
			StatusReporter.SetSidebarState(PanelSlot.LeftSidebar, por)
			StatusReporter.RefreshLayout(False, True)
		End If

		Me.SetDirty(False)

		' Requires layoutForm, which __ndef1659a33fcc29f747628c3 assigns.
		Me.layoutForm.RaiseChanged()

		Return True
	End Function
	Private Sub UpdateArtworkOptionAvailability()
		' Wide artwork is enabled for every style except 0 and 4, and style 0 also forces it
		' unticked.
		Me.chkWideArtwork.EnabledFlag = SettingsHub.NowPlayingSettings.LayoutStyle <> 0 AndAlso Not (SettingsHub.NowPlayingSettings.LayoutStyle = 4)
		If SettingsHub.NowPlayingSettings.LayoutStyle = 0 Then
			Me.chkWideArtwork.Checked = False
		End If
	End Sub
#End Region

#Region "Behavior"
	Private Sub OnLeftPanelCheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
		' The side panel radios are usable only while their panel checkbox is ticked.
		Me.rbLeftLyrics.EnabledFlag = Me.chkLeftPanel.Checked
		Me.rbLeftBio.EnabledFlag = Me.chkLeftPanel.Checked
	End Sub
	Private Sub OnRightPanelCheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
		Me.rbRightLyrics.EnabledFlag = Me.chkRightPanel.Checked
		Me.rbRightBio.EnabledFlag = Me.chkRightPanel.Checked
	End Sub

	''' <summary>
	''' Choosing lyrics for the middle switches off any side panel that already shows lyrics,
	''' mirroring the conflict rule the save applies.
	''' </summary>
	Private Sub OnMiddleLyricsSelected(ByVal sender As Object, ByVal e As System.EventArgs)
		If Me.rbMiddleLyrics.Selected Then
			If Me.rbLeftLyrics.Selected Then Me.chkLeftPanel.Checked = False
			If Me.rbRightLyrics.Selected Then Me.chkRightPanel.Checked = False
		End If
	End Sub
	Private Sub OnMiddleBioSelected(ByVal sender As Object, ByVal e As System.EventArgs)
		If Me.rbMiddleBio.Selected Then
			If Me.rbLeftBio.Selected Then Me.chkLeftPanel.Checked = False
			If Me.rbRightBio.Selected Then Me.chkRightPanel.Checked = False
		End If
	End Sub

	''' <summary>
	''' Bio and picture exclude each other; ticking the bio also clears and locks both side panels,
	''' matching the style-2 save, which sets them to Control.
	''' </summary>
	Private Sub OnArtistBioCheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
		If Me.chkArtistBio.Checked Then
			Me.chkArtistPicture.Checked = False
			Me.chkLeftPanel.EnabledFlag = False
			Me.chkLeftPanel.Checked = False
			Me.chkRightPanel.EnabledFlag = False
			Me.chkRightPanel.Checked = False
		Else
			Me.chkLeftPanel.EnabledFlag = True
			Me.chkRightPanel.EnabledFlag = True
		End If

	End Sub
	''' <summary>
	''' Ticking the picture unlocks the side panels directly, without relying on the bio handler
	''' firing.
	''' </summary>
	Private Sub OnArtistPictureCheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
		If Me.chkArtistPicture.Checked Then
			Me.chkArtistBio.Checked = False
			Me.chkLeftPanel.EnabledFlag = True
			Me.chkRightPanel.EnabledFlag = True
		End If
	End Sub

	''' <summary>
	''' Ticking opens the font dialog; unticking clears the picker's font, so the save stores no
	''' lyrics font.
	''' </summary>
	Private Sub OnLyricsFontClick(ByVal sender As Object, ByVal e As System.EventArgs)
		If Me.chkLyricsFont.Checked Then
			Me.fontPicker.ShowFontDialog()
		Else
			Me.fontPicker.Font = Nothing
		End If
	End Sub
	Private Sub MarkLyricsFontChosen()
		Me.chkLyricsFont.Checked = True
	End Sub

	''' <summary>
	''' The plain bar and the wave bar exclude each other; the save enforces the same rule
	''' independently.
	''' </summary>
	Private Sub OnShowBarCheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
		If Me.chkShowBar.Checked Then Me.chkWaveBar.Checked = False
	End Sub
	Private Sub OnWaveBarCheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
		If Me.chkWaveBar.Checked Then Me.chkShowBar.Checked = False
	End Sub

	''' <summary>
	''' Layout customising is unavailable for track detail, and the button follows the selected
	''' radio's row, 2 scaled pixels higher.
	''' </summary>
	Private Sub OnLayoutSelected(ByVal sender As Object, ByVal e As System.EventArgs)
		Me.btnCustomiseLayout.EnabledFlag = Not Me.rbLayoutTrackDetail.Selected
		Dim lp As Integer
		If Me.rbLayoutThumbnail.Selected Then
			lp = Me.rbLayoutThumbnail.TopEdge
		ElseIf Me.rbLayoutAlbumTracks.Selected Then
			lp = Me.rbLayoutAlbumTracks.TopEdge
		Else
			lp = Me.rbLayoutTrackDetail.TopEdge
		End If
		Me.btnCustomiseLayout.TopEdge = lp - DisplayScale.ScaleTable(2)
	End Sub
	Private Sub OnCustomiseLayoutClick(ByVal sender As Object, ByVal e As System.EventArgs)
		' The thumbnail radio maps to the NowPlaying content layout; anything not thumbnail or
		' album-and-tracks edits the track-detail layout.
		Dim clm As MusicBee.ContentLayout
		If Me.rbLayoutThumbnail.Selected Then
			clm = MusicBee.ContentLayout.NowPlaying
		ElseIf Me.rbLayoutAlbumTracks.Selected Then
			clm = MusicBee.ContentLayout.AlbumAndTracks
		Else
			clm = MusicBee.ContentLayout.TrackDetail
		End If
		Using cuo As New LayoutEditorForm(Program.DefaultLocation, -1, New ContentLayoutKey(clm), True)
			' When the editor reports a change, TrackLayout is written straight to the settings
			' and the form is notified, without waiting for Apply or OK; clm is captured from the
			' selection made when the editor opened.
			cuo.AddChangedHandler(Sub(s, args)
									  Select Case clm
										  Case MusicBee.ContentLayout.AlbumAndTracks
											  SettingsHub.NowPlayingSettings.TabLayout.TrackLayout = ThumbnailMode.SmallAlbumAndTracks
										  Case MusicBee.ContentLayout.NowPlaying
											  SettingsHub.NowPlayingSettings.TabLayout.TrackLayout = ThumbnailMode.Thumbnail
										  Case Else
											  SettingsHub.NowPlayingSettings.TabLayout.TrackLayout = ThumbnailMode.TrackDetail
									  End Select
									  Me.layoutForm.RaiseChanged()
								  End Sub)
			cuo.ShowDialog(Me)
		End Using
	End Sub

	Private Sub OnApplyClick(ByVal sender As Object, ByVal e As System.EventArgs)
		Me.__n65d06add8a1d88026296d23c()
	End Sub
	Private Sub OnOkClick(ByVal sender As Object, ByVal e As System.EventArgs)
		' The dialog closes with OK only when the save reports success.
		If Me.__n65d06add8a1d88026296d23c() Then Me.RaiseDialogResult(DialogResult.OK)
	End Sub
	Private Sub OnCancelClick(ByVal sender As Object, ByVal e As System.EventArgs)
		Me.RaiseDialogResult(DialogResult.Cancel)
	End Sub

	Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
		' Labels start 1 scaled pixel right of lblOverrides and step by RowSpacing, one for each
		' checkbox row the constructor built.
		Dim tlp As New Drawing.Point(Me.lblOverrides.LeftEdge + DisplayScale.ScaleTable(1), Me.lblOverrides.BottomEdge + DisplayScale.ScaleTable(5))
		BarImageRenderer.Shell.DefaultSet.RenderHelper.DrawText(e.Graphics, Localiser.GetText("MBL.msg.leftsid", "left sidebar"), Fonts.BaseFont, tlp, TextFlags.None)
		tlp.Y += TextBoxControl.RowSpacing
		BarImageRenderer.Shell.DefaultSet.RenderHelper.DrawText(e.Graphics, Localiser.GetText("MBL.msg.righsid", "right sidebar"), Fonts.BaseFont, tlp, TextFlags.None)
		tlp.Y += TextBoxControl.RowSpacing
		BarImageRenderer.Shell.DefaultSet.RenderHelper.DrawText(e.Graphics, Localiser.GetText("MBL.msg.statusbar", "status bar"), Fonts.BaseFont, tlp, TextFlags.None)
	End Sub
#End Region

End Class 'SidebarOptionsPanel
