' Settings panel that edits the album-and-tracks layout: a right-hand grouping header, a
' sub-grouping header, seven generic display lines, each with a field, font and contrast, plus
' switches for header display, track compression, a minimum track count for artwork and text
' placement. The constructor builds the per-line combo, font and contrast boxes in code and wires
' their handlers. InitialisePanelSettings copies an options object into the controls while
' isLoadCompleted is False, and SavePanelSettings writes the controls back, raising
' IsFileListRefreshNeeded for changes that alter the list layout. Handlers set IsDirty and keep
' dependent checkboxes consistent.
Partial Friend NotInheritable Class PanelLayoutAlbumAndTracks
	Inherits Controls.SettingsPanel

	Public Sub New()
		Me.InitializeComponent()
		' This runs before the code-built boxes below are added to Me.Controls, so it only reaches
		' the controls that exist at this point.
		Localisation.SetTranslatedValues("PLE", Me.Controls)
		'set the theme colors and fonts
		Me.albumTrackHeader.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
		Me.albumTrackTagsGroupingRightLabel.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
		Me.albumTrackTagsGroupingRightLabel.Font = Fonts.Small

		' Each font selector calls controlFont_Selected when a font is picked, which is how font
		' changes mark the panel dirty.
		Me.albumTrackHeaderFont.Configure(AddressOf Me.controlFont_Selected, Fonts.Big2Bold, False)
		Me.albumTrackHeaderFont.Colors = Settings.CurrentTheme.Colors.Controls.InputControl
		Me.albumTrackHeaderRightFont.Configure(AddressOf Me.controlFont_Selected, Fonts.Big2Bold, False)
		Me.albumTrackHeaderRightFont.Colors = Settings.CurrentTheme.Colors.Controls.InputControl
		Me.albumTrackSubHeaderFont.Configure(AddressOf Me.controlFont_Selected, Fonts.Italic, False)
		Me.albumTrackSubHeaderFont.Colors = Settings.CurrentTheme.Colors.Controls.InputControl

		' The header contrast boxes sit in the contrast column at y 46 and 65, and the sub-header
		' box sits on the sub-header row; they are created in code and added to the panel right
		' after.
		Me.albumTrackHeaderContrast = Media.FieldHelper.PopulateContrastBox( _
		  New Point(Me.albumTrackContrastLabel.Left, 46), 2, False)
		Me.albumTrackHeaderContrastRight = Media.FieldHelper.PopulateContrastBox( _
		  New Point(Me.albumTrackContrastLabel.Left, 65), 4, False)
		Me.albumTrackSubHeaderContrast = Media.FieldHelper.PopulateContrastBox( _
		  New Point(Me.albumTrackContrastLabel.Left, Me.albumTrackSubHeaderDisplayLine.Top), 6, False)
		Me.Controls.Add(Me.albumTrackSubHeaderContrast)
		Me.Controls.Add(Me.albumTrackHeaderContrastRight)
		Me.Controls.Add(Me.albumTrackHeaderContrast)

		' Scaling happens before the DPI shift and before displayLineTop is read, so the generated
		' rows start from the scaled and shifted position.
		Me.ScaleToFont()
		' move the controls apart when tallfonts
		If Display.DpiScale > 1 Then
			Dim labelShift As Integer = Display.DpiScaledPx(2)
			With Me.albumTrackTagsGroupingRightLabel
				.Top = .Top + labelShift
			End With
			With Me.albumTrackPadSubGrouping
				.Top = .Top + labelShift
			End With
			Dim controlTopLimit As Integer = Me.albumTracksPlaylistsHeader.Top
			' For example, if DpiScaledPx(4) returns 5, the shift is 7*5-14 = 21 px.
			Dim tallFontControlShift As Integer = 7 * Display.DpiScaledPx(4) - 14

			' Every control already on the panel at or below the playlists header moves down. The
			' code-built boxes are not in Me.Controls yet, so they are positioned later from
			' displayLineTop instead.
			For Each ctrl As Win32Control In Me.Controls
				If ctrl.Top >= controlTopLimit Then
					With ctrl
						.Top = .Top + tallFontControlShift
					End With
				End If
			Next ctrl

		End If

		' Rows stack DefaultHeight-1 apart so that adjacent borders overlap by one pixel; with a
		' top of 100 and a height of 20, row 3 lands at 100+3*19 = 157.
		Dim displayLineTop As Integer = Me.albumTrackDisplayLine0b.Top
		'initiate the album track display boxes & fonts & contrast
		For i As Integer = 0 To Me.albumTrackDisplayField.Length - 1
			Dim box As New Controls.ComboBox
			box.DropDownStyle = ComboBoxStyle.DropDownList
			box.MaxDropDownItems = 24
			' Field box 0 sits on the grouping header row at a fixed scaled rectangle rather than
			' in the stacked column, and its handler keeps the header caption in sync. Rows 1 to 6
			' get tab indexes 11, 13 and so on up to 21.
			If i = 0 Then
				box.Bounds = Display.GetFontScaledRectangle(New Rectangle(48, 46, 160, 19), MusicBee.Controls.TextBox.DefaultHeight)
				box.TabIndex = 1
				AddHandler box.SelectedIndexChanged, AddressOf Me.albumTrackDisplayLine0_SelectedIndexChanged
			Else
				box.Bounds = New Rectangle(Display.GetFontScaledWidth(48), _
				  displayLineTop + (i * (MusicBee.Controls.TextBox.DefaultHeight - 1)), _
				  Display.GetFontScaledWidth(160), MusicBee.Controls.TextBox.DefaultHeight)
				box.TabIndex = 9 + (i * 2)
			End If
			box.Initialise()
			Me.albumTrackDisplayField(i) = box
			' Font boxes start disabled; albumTrackFontOverride_CheckedChanged and
			' SetAlbumTrackFont0 enable them.
			Dim fbox As New Controls.FontSelectorBox
			fbox.Enabled = False
			fbox.Bounds = New Rectangle(Me.albumTrackFontOverride.Left, _
			  displayLineTop + (i * (MusicBee.Controls.TextBox.DefaultHeight - 1)), _
			  Display.GetFontScaledWidth(160), MusicBee.Controls.TextBox.DefaultHeight)
			fbox.Configure(AddressOf Me.controlFont_Selected, Fonts.Default, True)
			fbox.Initialise()
			Me.albumTrackFont(i) = fbox

			Me.albumTrackContrast(i) = Media.FieldHelper.PopulateContrastBox( _
			  New Point(Me.albumTrackContrastLabel.Left, displayLineTop + (i * (MusicBee.Controls.TextBox.DefaultHeight - 1))), _
			  10 + (i * 2), True)
		Next

		' All three arrays are added only after the loop has filled every slot.
		Me.Controls.AddRange(Me.albumTrackDisplayField)
		Me.Controls.AddRange(Me.albumTrackFont)
		Me.Controls.AddRange(Me.albumTrackContrast)

		' The base caption is kept so that albumTrackDisplayLine0_SelectedIndexChanged can append
		' a field name without text piling up.
		Me.showHeaderText = Me.albumTracksShowHeader.Text

		' The right header shares the line-0 handler because the line-0 label falls back to the
		' right header's text.
		AddHandler Me.albumTrackHeaderRightDisplayLine.SelectedIndexChanged, AddressOf Me.albumTrackDisplayLine0_SelectedIndexChanged
		AddHandler Me.albumTrackSubHeaderDisplayLine.SelectedIndexChanged, AddressOf albumTrackSubHeaderDisplayLine_SelectedIndexChanged
		AddHandler Me.albumTrackFontOverride.CheckedChanged, AddressOf Me.albumTrackFontOverride_CheckedChanged
		AddHandler Me.albumTrackCompress.CheckedChanged, AddressOf Me.albumTrackCompress_CheckedChanged
		AddHandler Me.albumTracksShowHeader.CheckedChanged, AddressOf Me.albumTracksShowHeader_CheckedChanged
	End Sub

#Region "  Properties and fields  "
	''' <summary>
	''' This class only ever sets the flag to True; clearing it is left to whoever reads it.
	''' </summary>
	Public IsFileListRefreshNeeded As Boolean = False
	''' <summary>
	''' While False, albumTrackSubHeaderDisplayLine_SelectedIndexChanged shows no warning, so
	''' filling the boxes during load stays silent.
	''' </summary>
	Private isLoadCompleted As Boolean = False
	Private showHeaderText As String
	Private albumTrackHeaderContrast As Controls.ComboBox
	Private albumTrackHeaderContrastRight As Controls.ComboBox
	Private albumTrackSubHeaderContrast As Controls.ComboBox
	''' <summary>
	''' All three arrays must have the same length, since every loop bounds them by
	''' albumTrackDisplayField.Length.
	''' </summary>
	Private albumTrackDisplayField(6) As Controls.ComboBox
	Private albumTrackFont(6) As Controls.FontSelectorBox
	Private albumTrackContrast(6) As Controls.ComboBox
	'The album tracks panel has 7 generic lines

#End Region

	Public Sub InitialisePanelSettings(ByVal config As Settings.AlbumAndTracksLayoutOptions)
		Me.isLoadCompleted = False

		' grouping line, right
		Media.FieldHelper.PopulateFieldBox(Me.albumTrackHeaderRightDisplayLine, config.HeaderField(0, 1), True, Nothing, Nothing)
		' Header arrays are indexed (level, side): (0,0) is the grouping line's left side, (0,1)
		' its right side and (1,0) the sub-grouping line.
		Me.albumTrackHeaderFont.Font = config.HeaderFont(0, 0)
		Media.FieldHelper.SetContrastBox(Me.albumTrackHeaderContrast, config.HeaderContrast(0, 0))
		Me.albumTrackHeaderRightFont.Font = config.HeaderFont(0, 1)
		Media.FieldHelper.SetContrastBox(Me.albumTrackHeaderContrastRight, config.HeaderContrast(0, 1))
		' sub-grouping line
		Media.FieldHelper.PopulateFieldBox(Me.albumTrackSubHeaderDisplayLine, config.HeaderField(1, 0), True, Nothing, Nothing)
		Me.albumTrackSubHeaderFont.Font = config.HeaderFont(1, 0)
		Media.FieldHelper.SetContrastBox(Me.albumTrackSubHeaderContrast, config.HeaderContrast(1, 0))
		' other lines
		For i As Integer = 0 To Me.albumTrackDisplayField.Length - 1
			Media.FieldHelper.PopulateFieldBox(Me.albumTrackDisplayField(i), config.Field(i), True, Nothing, Nothing)
			' Font(0) is skipped here because SetAlbumTrackFont0 loads it from the global layout
			' configuration.
			If i > 0 Then Me.albumTrackFont(i).Font = config.Font(i)
			Media.FieldHelper.SetContrastBox(Me.albumTrackContrast(i), config.Contrast(i))
		Next i

		' This places the header label so that its right edge ends 24 px past the left of the
		' second checkbox.
		Me.albumTracksPlaylistsHeader.Left = Me.albumTracksShowHeader2.Left - Me.albumTracksPlaylistsHeader.Width + 24
		' When this changes Checked, albumTrackFontOverride_CheckedChanged runs, which enables the
		' font boxes or clears every one of them.
		Me.albumTrackFontOverride.Checked = config.Font(0) IsNot Nothing

		' Box 1 is set first because its handler unchecks and disables box 2 when it is off.
		Me.albumTracksShowHeader.Checked = config.ShowHeaderDefault
		' Box 2 is checked when headers are on by default but off for playlists; SavePanelSettings
		' inverts this back as box1 AndAlso Not box2.
		Me.albumTracksShowHeader2.Checked = config.ShowHeaderDefault AndAlso Not config.ShowHeaderPlaylists

		Me.SetAlbumTrackFont0()

		Me.albumTrackCompress.Width = Me.albumTrackCompress2.Left - Me.albumTrackCompress.Left - 8
		Me.albumTrackCompress.Checked = config.CompressTracksDefault
		Me.albumTrackCompress2.Checked = config.CompressTracksDefault AndAlso Not config.CompressTracksPlaylists

		Me.albumTrackMinTracksCheck.Enabled = Me.albumTracksShowHeader.Checked
		' A value of 0 or less means the option is off, and the text box is then left blank.
		Me.albumTrackMinTracksCheck.Checked = config.MinTracksShowArtwork > 0
		Me.albumTrackMinTracks.Left = Me.albumTrackMinTracksCheck.Right
		Me.albumTrackMinTracks.Top = Me.albumTrackMinTracksCheck.Top - Display.DpiScaledPx(2)
		Me.albumTrackMinTracks2Label.Left = Me.albumTrackMinTracks.Right + Display.DpiScaledPx(6)
		Me.albumTrackMinTracks.Text = If(config.MinTracksShowArtwork <= 0, "", config.MinTracksShowArtwork.ToString)

		Me.albumTrackTextBelow.Left = Me.albumTrackTagsHeaderLabel.Right + 10
		Me.albumTrackTextRight.Left = Me.albumTrackTextBelow.Right + 14
		Me.albumTrackTextRight.Checked = config.TextOnRight
		Me.albumTrackTextBelow.Checked = Not config.TextOnRight
		Me.albumTrackPadSubGrouping.Checked = config.PadSubHeader

		' Only from this point on do the sub-header changes show their warning.
		Me.isLoadCompleted = True
	End Sub

	Public Overrides Sub UpdateConfiguration()
		Me.SavePanelSettings(Settings.LayoutConfiguration.AlbumAndTracksLayout)
	End Sub

	Public Sub SavePanelSettings(ByVal config As Settings.AlbumAndTracksLayoutOptions)
		' grouping line, right
		config.HeaderFont(0, 0) = If(Me.albumTrackFontOverride.Checked, Me.albumTrackHeaderFont.Font.Clone, Nothing)
		config.HeaderContrast(0, 0) = Media.FieldHelper.GetContrastValue(Me.albumTrackHeaderContrast)
		Dim code As Media.TagCode = CType(Me.albumTrackHeaderRightDisplayLine.SelectedItem, Media.Field).Code
		' A refresh is needed only when the right header switches between empty (code 0) and set.
		' Artist to Year needs none, but none to Year does.
		If (code = 0 AndAlso config.HeaderField(0, 1) <> 0) OrElse (code <> 0 AndAlso config.HeaderField(0, 1) = 0) Then
			' file list needs to be refreshed
			Me.IsFileListRefreshNeeded = True
		End If
		config.HeaderField(0, 1) = code
		' This reads the HeaderField(0,1) just written, so the right font is kept only when the
		' override is on and a field is chosen.
		config.HeaderFont(0, 1) = If(Me.albumTrackFontOverride.Checked AndAlso config.HeaderField(0, 1) <> 0, Me.albumTrackHeaderRightFont.Font.Clone, Nothing)
		config.HeaderContrast(0, 1) = Media.FieldHelper.GetContrastValue(Me.albumTrackHeaderContrastRight)
		' sub-grouping line
		code = CType(Me.albumTrackSubHeaderDisplayLine.SelectedItem, Media.Field).Code
		' Unlike the right header, any change to the sub-grouping field forces a refresh.
		If code <> config.HeaderField(1, 0) Then
			Me.IsFileListRefreshNeeded = True
			config.HeaderField(1, 0) = code
		End If
		config.HeaderFont(1, 0) = If(Me.albumTrackFontOverride.Checked AndAlso config.HeaderField(1, 0) <> 0, Me.albumTrackSubHeaderFont.Font.Clone, Nothing)
		config.HeaderContrast(1, 0) = Media.FieldHelper.GetContrastValue(Me.albumTrackSubHeaderContrast)
		' other lines
		For i As Integer = 0 To Me.albumTrackDisplayField.Length - 1
			code = CType(Me.albumTrackDisplayField(i).SelectedItem, Media.Field).Code
			' This test uses the already-updated HeaderField(0,1), so the right header must be
			' saved before this loop.
			If i = 0 AndAlso code = 0 AndAlso config.HeaderField(0, 1) = 0 Then
				code = Media.TagCode.AlbumArtist 'ensure album artist is always shown in first albumtrack line
			End If
			If config.Field(i) <> code Then
				Me.IsFileListRefreshNeeded = True
				config.Field(i) = code
			End If
			If Not Me.albumTrackFontOverride.Checked Then
				config.Font(i) = Nothing
			Else
				config.Font(i) = DirectCast(Me.albumTrackFont(i).Font.Clone, Font)
			End If
			config.Contrast(i) = Media.FieldHelper.GetContrastValue(Me.albumTrackContrast(i))
		Next

		' other settings
		Dim showHeaderPlaylists As Boolean = Me.albumTracksShowHeader.Checked AndAlso Not Me.albumTracksShowHeader2.Checked
		If config.ShowHeaderDefault <> Me.albumTracksShowHeader.Checked OrElse _
			config.ShowHeaderPlaylists <> showHeaderPlaylists Then
			Me.IsFileListRefreshNeeded = True
			config.ShowHeaderDefault = Me.albumTracksShowHeader.Checked
			config.ShowHeaderPlaylists = showHeaderPlaylists
		End If

		Dim compressPlaylists As Boolean = Me.albumTrackCompress.Checked AndAlso Not Me.albumTrackCompress2.Checked
		If config.CompressTracksDefault <> Me.albumTrackCompress.Checked OrElse _
			config.CompressTracksPlaylists <> compressPlaylists Then
			Me.IsFileListRefreshNeeded = True
			config.CompressTracksDefault = Me.albumTrackCompress.Checked
			config.CompressTracksPlaylists = compressPlaylists
		End If

		Dim minTracksShow As Integer
		' An unchecked box, blank text or non-numeric text all give 0, which disables the option.
		If Not (Me.albumTrackMinTracksCheck.Checked AndAlso Integer.TryParse(Me.albumTrackMinTracks.Text, minTracksShow)) Then
			minTracksShow = 0
		End If
		' Either change writes both values and flags a refresh.
		If minTracksShow <> config.MinTracksShowArtwork OrElse Me.albumTrackPadSubGrouping.Checked <> config.PadSubHeader Then
			Me.IsFileListRefreshNeeded = True
			config.PadSubHeader = Me.albumTrackPadSubGrouping.Checked
			config.MinTracksShowArtwork = minTracksShow
		End If

		If Me.albumTrackTextRight.Checked <> config.TextOnRight Then
			Me.IsFileListRefreshNeeded = True
			' Here the two values differ, so flipping the stored value makes it equal to the
			' checkbox.
			config.TextOnRight = Not config.TextOnRight
		End If

		' The panel stays dirty until a save completes.
		Me.IsDirty = False
	End Sub

	Private Sub controlFont_Selected()
		Me.IsDirty = True
	End Sub

	Private Sub albumTrackFontOverride_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
		Me.IsDirty = True
		' This reloads font 0 from the global configuration and matches its enabled state to the
		' override.
		Me.SetAlbumTrackFont0()
		Dim overrideEnabled As Boolean = Me.albumTrackFontOverride.Checked
		Me.albumTrackHeaderFont.Enabled = overrideEnabled
		Me.albumTrackHeaderRightFont.Enabled = overrideEnabled
		Me.albumTrackSubHeaderFont.Enabled = overrideEnabled
		For i As Integer = 0 To Me.albumTrackFont.Length - 1
			Me.albumTrackFont(i).Enabled = overrideEnabled
		Next
		' Turning the override off discards every chosen font, and turning it back on does not
		' restore them.
		If Not overrideEnabled Then
			Me.albumTrackHeaderFont.Font = Nothing
			Me.albumTrackHeaderRightFont.Font = Nothing
			Me.albumTrackSubHeaderFont.Font = Nothing
			For i As Integer = 0 To Me.albumTrackFont.Length - 1
				Me.albumTrackFont(i).Font = Nothing
			Next
		End If
	End Sub

	''' <summary>
	''' This reads the global Settings.LayoutConfiguration, not an options argument. Because it sets
	''' IsDirty, calling it from InitialisePanelSettings leaves the panel dirty after loading.
	''' </summary>
	Private Sub SetAlbumTrackFont0()
		Me.IsDirty = True
		Me.albumTrackFont(0).Font = Settings.LayoutConfiguration.AlbumAndTracksLayout.Font(0)
		Me.albumTrackFont(0).Enabled = Me.albumTrackFontOverride.Checked
	End Sub

	Private Sub albumTrackDisplayLine0_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
		Me.IsDirty = True
		Dim displayLineText As String = Me.albumTrackDisplayField(0).Text
		If displayLineText.Length = 0 Then
			displayLineText = Me.albumTrackHeaderRightDisplayLine.Text
		End If
		Me.albumTrackDisplayLine0b.Text = displayLineText
		Me.albumTracksShowHeader.Text = Me.showHeaderText & If(displayLineText.Length = 0, "", " (" & displayLineText & ")")
	End Sub

	Private Sub albumTrackSubHeaderDisplayLine_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
		Me.IsDirty = True
		' No selection or the first entry disables padding and clears it, so PadSubHeader saves as
		' False.
		If Me.albumTrackSubHeaderDisplayLine.SelectedIndex <= 0 Then
			Me.albumTrackPadSubGrouping.Enabled = False
			Me.albumTrackPadSubGrouping.Checked = False
		Else
			' The warning appears only for user changes after loading, and only while compression
			' is on.
			If Me.isLoadCompleted AndAlso Me.albumTrackCompress.Checked Then
				MusicBee.Controls.ConfirmationDialog.ShowInformation(Localisation.GetTranslation("PLE.msg.WTsigwdff", _
					"WARNING: This setting is ignored when ""display first few tracks only"" is enabled."))
			End If
			Me.albumTrackPadSubGrouping.Enabled = True
		End If
	End Sub

	Private Sub albumTracksShowHeader_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
		Me.IsDirty = True
		' Turning headers off clears box 2 and the minimum-tracks check, so SavePanelSettings
		' stores no playlist header and a minimum of 0.
		If Not Me.albumTracksShowHeader.Checked Then
			Me.albumTracksShowHeader2.Checked = False
		End If
		Me.albumTracksShowHeader2.Enabled = Me.albumTracksShowHeader.Checked
		Me.SetAlbumTrackFont0()
		If Not Me.albumTracksShowHeader.Checked Then
			Me.albumTrackMinTracksCheck.Checked = False
		End If
		Me.albumTrackMinTracksCheck.Enabled = Me.albumTracksShowHeader.Checked
	End Sub

	Private Sub albumTrackCompress_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
		Me.IsDirty = True
		' As with the header pair, box 2 only has meaning while box 1 is checked.
		If Not Me.albumTrackCompress.Checked Then
			Me.albumTrackCompress2.Checked = False
		End If
		Me.albumTrackCompress2.Enabled = Me.albumTrackCompress.Checked
	End Sub

End Class
