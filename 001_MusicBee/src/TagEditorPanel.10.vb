' Positions every control of the tag editor's tabs (file info, two tag pages, sorting, artwork,
' lyrics and playback settings) for one of two dock modes, by setting bounds directly rather than
' through anchoring. The Floating branch starts from fixed pixel coordinates and adds widthDelta,
' a growth amount from display and font scaling. The ContentPane branch derives label and column
' widths from the panel's current width. Both branches walk a label cursor p and a field rectangle
' r down each column, one row step at a time. Layout is suspended on every tab before any bounds
' change and resumed afterwards, and the lyrics field's final bounds are stored in
' savedLyricsBounds.
Imports MusicBee.Controls

Friend Partial NotInheritable Class TagEditorPanel
    Inherits DesignerPanel

#Region "Control Layout"
    ''' <summary>
    ''' Only WindowDock.Floating and WindowDock.ContentPane have branches; any other value skips
    ''' straight to placing the lyrics toggles, resuming layout and storing the lyrics bounds.
    ''' </summary>
    Private Sub SetDockLayout(ByVal dock As WindowDock)
        ' Each SuspendLayout here is matched by a ResumeLayout near the end in reverse order, so
        ' none of the bounds set below trigger layout passes until all of them are in place.
        Me.mainTabs.SuspendLayout()
        Me.tags1Tab.SuspendLayout()
        Me.tags2Tab.SuspendLayout()
        Me.sortingTab.SuspendLayout()
        Me.artworkTab.SuspendLayout()
        Me.lyricsTab.SuspendLayout()
        Me.settingsTab.SuspendLayout()

        ' Only the Floating branch reads this; it sets the gap left of the track number field so
        ' the track and disc labels line up in one column.
        Dim labelWidth As Integer = Form.GetWidth(Me.trackNoLabel, Me.discNoLabel)
        ' The text width of startSilenceButton in the small font plus 12 padding is shared by both
        ' silence buttons in both layouts, so endSilenceButton gets this width whatever its own
        ' text is.
        Dim playSilenceButtonWidth As Integer = TextRenderer.MeasureText(startSilenceButton.Text, Fonts.Small).Width + 12

        Select Case dock

            Case WindowDock.Floating
                ' If both scaling calls return their argument unchanged, widthDelta = 576 + 150 -
                ' 711 = 15; larger scaled results widen every full-width field in the floating
                ' layout by the same amount.
                Dim widthDelta = Display.GetDpiScaledWidth(576) + Display.GetFontScaledWidth(150) - 711
                If Fonts.Default.SizeInPoints > 9 Then
                    ' Above 9 points extra width is added; at 10 points scaledFontWidth = 130 + 50
                    ' = 180, and widthDelta grows by GetFontScaledWidth(180) - 180. CInt rounds
                    ' fractional results, so 10.5 points gives 130 + 75 = 205.
                    Dim scaledFontWidth As Integer = 130 + CInt((Fonts.Default.SizeInPoints - 9) * 50)
                    widthDelta += Display.GetFontScaledWidth(scaledFontWidth) - scaledFontWidth
                End If

                Me.mainTabs.Bounds = New Rectangle(0, 0, Me.Width, Me.Height)
                Me.mainTabs.HeaderTabSize = New Size(Display.GetFontScaledWidth(70), Display.DefaultFontHeight + 5)
                ' The left text margin is DpiScaledPx(2) up to a 1.25 DPI scale and
                ' DpiScaledPx(10) above it; the top margin stays a fixed 5.
                Me.mainTabs.HeaderTextMargin = New Padding(Display.DpiScaledPx(If(Display.DpiScale <= 1.25, 2, 10)), 5, Display.DpiScaledPx(2), Display.DpiScaledPx(2))

                ' Labels start one pixel plus DpiScaledPx(2) below the field row top of 20, so
                ' label text sits level with the text inside the boxes.
                Dim p As Point = New Point(15, 21 + Display.DpiScaledPx(2))
                Dim r As Rectangle = New Rectangle(15 + Display.GetFontScaledWidth(93), 20, Display.GetFontScaledWidth(110), TextBox.DefaultHeight)
                ' Every row in the floating layout advances by the text box height plus a 3 pixel
                ' gap until the playback block changes it.
                Dim yStep As Integer = TextBox.DefaultHeight + 3

                ' labels and fields are parallel arrays: the label at each index belongs to the
                ' field at the same index, and both loops step by the same yStep to keep pairs
                ' level.
                Dim labels() As Win32Control = {Me.fileTypeLabel, Me.fileTagVersionLabel, Me.fileSizeLabel, Me.fileDurationLabel, Me.fileDateAddedLabel, Me.fileDateModifiedLabel, Me.lastPlayedLabel, Me.playCountLabel, Me.skippedCountLabel}
                Dim fields() As Win32Control = {Me.fileType, Me.fileTagVersion, Me.fileSize, Me.fileDuration, Me.fileDateAdded, Me.fileDateModified, Me.lastPlayed, Me.playCount, Me.skippedCount}

                For Each ctrl In labels
                    ctrl.Location = p
                    p.Y += yStep
                Next

                For Each ctrl In fields
                    ctrl.Bounds = r
                    r.Y += yStep
                Next
                ' fileDateModified is made visible here after being positioned with the rest of
                ' its column.
                Me.fileDateModified.Visible = True

                ' Form.FitToPrompts gets both arrays only after every position is set, so it works
                ' on the final rows of the first column.
                Form.FitToPrompts(labels, fields)

                ' After the loop p.Y sits one step below the last label, so subtracting yStep
                ' returns to that row's top; the separator is drawn GetFontScaledHeight(70) below
                ' it.
                Me.seperatorLine.Bounds = New Rectangle(14, p.Y - yStep + Display.GetFontScaledHeight(70), 535 + widthDelta, 1)

                ' The second info column starts 20 scaled pixels right of the first column's
                ' fields; r.X is unchanged by the loop, so r.Right is still that column's right
                ' edge.
                p = New Point(r.Right + Display.GetFontScaledWidth(20), 21 + Display.DpiScaledPx(2))
                r = New Rectangle(p.X + Display.GetFontScaledWidth(80), 20, Display.GetFontScaledWidth(180), TextBox.DefaultHeight)

                labels = {Me.encoderLabel, Me.fileChannelsLabel, Me.fileBitrateLabel, Me.fileSampleRateLabel, Me.fileLevelingCalculatedLabel}
                fields = {Me.encoderField, Me.fileChannels, Me.fileBitrate, Me.fileSampleRate, Me.fileLevelingCalculated}

                For Each ctrl In labels
                    ctrl.Location = p
                    p.Y += yStep
                Next

                For Each ctrl In fields
                    ctrl.Bounds = r
                    r.Y += yStep
                Next
                Form.FitToPrompts(labels, fields)

                ' If the encoder field reaches the separator's right edge, all five fields lose
                ' the overhang. Example: encoder right at 560 and separator right at 550 cuts
                ' r.Width by 10, and every field gets that width, replacing the width it had.
                If Me.encoderField.Right >= Me.seperatorLine.Right Then
                    r.Width = r.Width - (Me.encoderField.Right - Me.seperatorLine.Right)
                    For Each ctrl In fields
                        ctrl.Width = r.Width
                    Next
                End If

                ' The website and URL blocks stack label above field, starting 6 pixels under the
                ' separator.
                p = New Point(15, seperatorLine.Top + 6)

                Me.originWebsiteLabel.Location = p
                p.Y += Display.DefaultFontHeight + 2
                Me.originWebsiteField.Bounds = New Rectangle(p.X, p.Y, 533 + widthDelta, TextBox.DefaultHeight)
                p.Y += Display.DefaultFontHeight + 8
                Me.urlLabel.Location = p
                p.Y += Display.DefaultFontHeight + 2
                Me.urlField.Bounds = New Rectangle(p.X, p.Y, 533 + widthDelta, TextBox.DefaultHeight)

                Me.primaryPictureLabel.Location = New Point(11, 9)
                ' pictureSizeDelta is the extra width GetDpiScaledWidth adds to 135; it is also
                ' added to the 150 pixel single-file picture and to the x offsets of the tag
                ' columns beside it.
                Dim pictureSizeDelta As Integer = Display.GetDpiScaledWidth(135) - 135
                ' With several files the picture is 135 square and moved down by one font height
                ' so primaryPictureLabel fits above it; a single file gets a 150 square picture at
                ' the top.
                If Me.isMultiFile Then
                    Me.primaryPicture.Bounds = New Rectangle(11, 11 + Display.DefaultFontHeight, 135 + pictureSizeDelta, 135 + pictureSizeDelta)

                Else
                    Me.primaryPicture.Bounds = New Rectangle(11, 11, 150 + pictureSizeDelta, 150 + pictureSizeDelta)
                End If

                ' The rating block's y is fixed from the 135 pixel picture height plus label room,
                ' whichever picture size was chosen above.
                p = New Point(11, 12 + Display.DefaultFontHeight + 131 + pictureSizeDelta + 10)
                Me.trackRatingLabel.Location = p
                r = New Rectangle(11, trackRatingLabel.Bottom + 1, StarRating.FixedSize.Width + 10, TextBox.DefaultHeight)
                Me.trackRatingField.Bounds = r
                Me.trackRatingField.Colors = Settings.CurrentTheme.Colors.Controls.StarRating
                p.Y = r.Bottom + Display.DpiScaledPx(3)
                Me.albumRatingLabel.Location = p
                ' The ContentPane branch overwrites this label's text with "album:" or "/ ", so
                ' the floating text is set again on every call.
                Me.albumRatingLabel.Text = Localisation.GetTranslation("Tag.ctl.alra", "album rating:")
                Me.albumRatingField.Colors = Settings.CurrentTheme.Colors.Controls.StarRating
                r.Y = Me.albumRatingLabel.Bottom + 1
                Me.albumRatingField.Bounds = r
                Me.errorProvider.SetIconAlignment(Me.albumRatingField, ErrorIconAlignment.TopRight)

                p = New Point(192 + pictureSizeDelta, 21 + Display.DpiScaledPx(3))
                Dim labelWidthDelta As Integer = Display.GetFontScaledWidth(110) - 110
                ' Field X is 272 + pictureSizeDelta + labelWidthDelta and width is 276 +
                ' widthDelta - labelWidthDelta - pictureSizeDelta, so the right edge is always 548
                ' + widthDelta whatever the picture and label deltas are.
                r = New Rectangle(272 + pictureSizeDelta + labelWidthDelta, 20, 276 + widthDelta - labelWidthDelta - pictureSizeDelta, TextBox.DefaultHeight)

                ' p and r are not advanced here, so kindLabel and kindField share the title row's
                ' position.
                Me.kindLabel.Location = p
                Me.kindField.Bounds = r

                For Each ctrl In {Me.titleLabel, Me.artistLabel, Me.albumArtistLabel, Me.albumLabel}
                    ctrl.Location = p
                    p.Y += yStep
                Next

                For Each ctrl In {Me.titleField, Me.artistField, Me.albumArtistField, Me.albumField}
                    ctrl.Bounds = r
                    r.Y += yStep
                Next

                Me.seasonLabel.Location = albumLabel.Location
                ' Season and episode share the album row, each taking half of what is left after
                ' the episode label and a 5 pixel gap. Example: r.Width 300 and an episode label
                ' 50 wide give (300 - 50 - 5) \ 2 = 122, so the episode label starts at X + 127
                ' and the episode field at X + 178.
                Me.seasonField.Bounds = New Rectangle(Me.albumField.Location, New Size((r.Width - episodeLabel.Width - 5) \ 2, r.Height))
                Me.episodeLabel.Location = New Point(Me.seasonField.Right + 5, seasonLabel.Top)
                Me.episodeField.Bounds = New Rectangle(r.Right - Me.seasonField.Width, Me.albumField.Top, Me.seasonField.Width, r.Height)

                ' workLabel and workField take the artist row's exact position.
                Me.workLabel.Location = Me.artistLabel.Location
                Me.workField.Bounds = Me.artistField.Bounds

                ' Movement number, count and name share the album artist row; number and count
                ' boxes are pw wide, and the name field takes the rest of the row.
                Dim pw As Integer = Display.GetFontScaledWidth(30)
                Me.movementNoLabel.Location = Me.albumArtistLabel.Location
                Me.movementNoField.Bounds = New Rectangle(Me.albumArtistField.Location, New Size(pw, TextBox.DefaultHeight))

                Me.movementCountLabel.Location = New Point(Me.movementNoField.Right + Display.DpiScaledPx(3), Me.albumArtistLabel.Top)
                Me.movementCountField.Bounds = New Rectangle(Me.movementCountLabel.Right - Display.DpiScaledPx(1), Me.albumArtistField.Top, pw, TextBox.DefaultHeight)

                Me.movementNameLabel.Location = New Point(Me.movementCountField.Right + Display.DpiScaledPx(7), Me.albumArtistLabel.Top)
                ' Width is r.Width minus the offset of the name field's left edge from r.X, so its
                ' right edge lands exactly on r.Right.
                Me.movementNameField.Bounds = New Rectangle(Me.movementNameLabel.Right - 1, Me.albumArtistField.Top, r.Width - (Me.movementNameLabel.Right - 1 - r.X), TextBox.DefaultHeight)

                ' multiArtistLabel is laid over the artist label's right end, 5 pixels in and 2
                ' pixels up.
                Me.multiArtistLabel.Location = New Point(Me.artistLabel.Right - 5, Me.artistLabel.Top - 2)

                ' tw is the shared width of the track and disc number and count fields.
                Dim tw As Integer = Display.GetDpiScaledWidth(40)

                Me.yearLabel.Location = p
                Me.yearField.Bounds = New Rectangle(r.Location, New Size(Display.GetFontScaledWidth(75), TextBox.DefaultHeight))

                ' The year row is built from the right: track count flush to r.Right, its label
                ' one pixel overlapping it, then the track number field and its label further
                ' left, each with a DpiScaledPx(5) gap.
                Me.trackCountField.Bounds = New Rectangle(r.Right - tw, r.Y, tw, TextBox.DefaultHeight)
                Me.trackCountLabel.Location = New Point(Me.trackCountField.Left - trackCountLabel.Width + Display.DpiScaledPx(1), p.Y)
                Me.trackNoField.Bounds = New Rectangle(Me.trackCountLabel.Left - tw - Display.DpiScaledPx(5), r.Y, tw, TextBox.DefaultHeight)
                Me.trackNoLabel.Location = New Point(Me.trackNoField.Left - labelWidth - Display.DpiScaledPx(5), p.Y)
                ' The year field is narrowed to end DpiScaledPx(12) before the track number label.
                ' Example: year field left 300 with width 150 and trackNoLabel left at 420 gives a
                ' new width of 420 - 12 - 300 = 108.
                If Me.yearField.Right > Me.trackNoLabel.Left - Display.DpiScaledPx(12) Then Me.yearField.Width = Me.trackNoLabel.Left - Display.DpiScaledPx(12) - Me.yearField.Left

                ' The disc row reuses the track columns' x positions, so disc and track numbers
                ' line up vertically; nothing is placed on the left side of this row.
                p.Y += yStep
                r.Y += yStep
                Me.discNoLabel.Location = New Point(Me.trackNoLabel.Left, p.Y)
                Me.discNoField.Bounds = New Rectangle(Me.trackNoField.Left, r.Y, tw, TextBox.DefaultHeight)
                Me.discCountLabel.Location = New Point(Me.trackCountLabel.Left, p.Y)
                Me.discCountField.Bounds = New Rectangle(Me.trackCountField.Left, r.Y, tw, TextBox.DefaultHeight)

                ' This skips past the disc row so publisher starts on a fresh line.
                p.Y += yStep
                r.Y += yStep
                For Each ctrl In {Me.publisherLabel, Me.composerLabel, Me.conductorLabel, Me.genreLabel}
                    ctrl.Location = p
                    p.Y += yStep
                Next

                For Each ctrl In {Me.publisherField, Me.composerField, Me.conductorField, Me.genreField}
                    ctrl.Bounds = r
                    r.Y += yStep
                Next

                Me.commentLabel.Location = p
                ' The comment box is three font lines tall plus 6, so the next row advances by its
                ' real height plus 3 instead of yStep.
                Me.commentField.Bounds = New Rectangle(r.Location, New Size(r.Width, Display.DefaultFontHeight * 3 + 6))
                p.Y += Me.commentField.Height + 3
                r.Y += Me.commentField.Height + 3
                Me.groupingLabel.Location = p
                Me.groupingField.Bounds = r
                ' The cue sheet button sits at the left margin, level with the grouping row.
                Me.editCuesheetButton.Bounds = New Rectangle(11, r.Y, 80, 19)

                p = New Point(15, 21 + Display.DpiScaledPx(3))
                ' On the second tag page the fields end at 271 + widthDelta \ 2, leaving the right
                ' half for the extra custom fields.
                r = New Rectangle(101 + labelWidthDelta, 20, 170 + widthDelta \ 2 - labelWidthDelta, TextBox.DefaultHeight)

                For Each ctrl In {Me.originalArtistLabel, Me.originalAlbumLabel, Me.originalYearLabel, Me.qualityLabel, Me.tempoLabel, Me.beatsPerMinLabel, Me.moodLabel, Me.occasionLabel, Me.tagListLabel, Me.languageLabel}
                    ctrl.Location = p
                    p.Y += yStep
                Next

                For Each ctrl In {Me.originalArtistField, Me.originalAlbumField, Me.originalYearField, Me.qualityField, Me.tempoField, Me.beatsPerMinField, Me.moodField, Me.occasionField, Me.tagListField, Me.languageField}
                    ctrl.Bounds = r
                    r.Y += yStep
                Next
                ' BPM holds only a short number, so its field is narrowed after the shared loop
                ' gave it full width.
                Me.beatsPerMinField.Width = Display.GetFontScaledWidth(60)

                ' Custom fields 0 to 2 continue below language in the left column; 3 to 15 go into
                ' a second column.
                For n As Integer = 0 To 2
                    Me.customLabels(n).Location = p
                    Me.customFields(n).Bounds = r
                    p.Y += yStep
                    r.Y += yStep
                Next
                ' The right custom column keeps the left column's field width and sits 20 pixels
                ' in from the panel's right edge, with labels 88 scaled pixels further left.
                r = New Rectangle(Me.Width - 20 - r.Width, 20, r.Width, TextBox.DefaultHeight)
                p = New Point(r.X - Display.GetFontScaledWidth(88), 22)
                For n As Integer = 3 To 15
                    Me.customLabels(n).Location = p
                    Me.customFields(n).Bounds = r
                    p.Y += yStep
                    r.Y += yStep
                Next

                p = New Point(15, 21 + Display.DpiScaledPx(2))
                r = New Rectangle(101 + labelWidthDelta, 20, 300 + widthDelta - labelWidthDelta, TextBox.DefaultHeight)
                Dim i As Integer = 0
                ' Sorting rows come in original and sort-as pairs; after every second row an extra
                ' DpiScaledPx(9) gap separates one pair from the next.
                For Each ctrl In {Me.titleOriginalLabel, Me.titleSortAsLabel, Me.albumOriginalLabel, Me.albumSortAsLabel, Me.albumArtistOriginalLabel, Me.albumArtistSortAsLabel, Me.artistOriginalLabel, Me.artistSortAsLabel, Me.composerOriginalLabel, Me.composerSortAsLabel}
                    ctrl.Location = p
                    p.Y += yStep
                    i += 1
                    If i Mod 2 = 0 Then p.Y += Display.DpiScaledPx(9)
                Next

                ' individualsInfoLabel and its button go right under the last sorting pair, using
                ' p as the loop left it.
                Me.individualsInfoLabel.Location = p
                Me.editIndividualsButton.Bounds = New Rectangle(New Point(p.X, Me.individualsInfoLabel.Bottom + Display.DpiScaledPx(2)), Me.editIndividualsButton.Size)

                i = 0
                For Each ctrl In {Me.titleOriginalField, Me.titleSortAsField, Me.albumOriginalField, Me.albumSortAsField, Me.albumArtistOriginalField, Me.albumArtistSortAsField, Me.artistOriginalField, Me.artistSortAsField, Me.composerOriginalField, Me.composerSortAsField}
                    ctrl.Bounds = r
                    r.Y += yStep
                    i += 1
                    If i Mod 2 = 0 Then r.Y += Display.DpiScaledPx(9)
                Next

                ' The artwork and lyrics tabs are both sized to the panel height minus one font
                ' height and 12 for the tab header.
                Me.artworkTab.Bounds = New Rectangle(4, 23, 562 + widthDelta, Me.Height - Display.DefaultFontHeight - 12)
                Me.artworkPanel.Bounds = New Rectangle(1, 1, 560 + widthDelta, artworkTab.Height - 4)

                Me.lyricsTab.Bounds = New Rectangle(4, 23, 562 + widthDelta, Me.Height - Display.DefaultFontHeight - 12)
                Me.lyricistLabel.Location = New Point(15, 21 + Display.DpiScaledPx(2))
                Me.lyricistField.Bounds = New Rectangle(Me.lyricistLabel.Right + 2, 20, Display.GetFontScaledWidth(120), TextBox.DefaultHeight)
                ' The lyrics box fills the tab height after taking off GetFontScaledHeight(54),
                ' one text box height and 5, leaving room below for the no-lyrics mark and search
                ' button.
                Me.lyricsField.Bounds = New Rectangle(15, Me.lyricistField.Bottom + Display.DpiScaledPx(5), 533 + widthDelta, lyricsTab.Height - Display.GetFontScaledHeight(54) - TextBox.DefaultHeight - 5)
                Me.markNoLyrics.Location = New Point(15, Me.lyricsField.Bottom + Display.DpiScaledPx(4))
                ' The search button is right-aligned with the lyrics box, DpiScaledPx(3) below it.
                Me.lyricsSearchButton.Bounds = New Rectangle(Me.lyricsField.Right - Display.GetFontScaledWidth(90), Me.lyricsField.Bottom + Display.DpiScaledPx(3), Display.GetFontScaledWidth(90), Button.DefaultSmallHeight)

                ' The volume slider block uses fixed unscaled coordinates, with min, zero and max
                ' labels under its left, middle and right.
                Me.relativeVolumeAdjustmentLabel.Location = New Point(15, 19)
                Me.relativeVolumeAdjustmentField.Bounds = New Rectangle(108, 36, 370, 45)
                Me.minRelativeVolumeLabel.Location = New Point(111, 76)
                Me.noRelativeVolumeLabel.Location = New Point(281, 76)
                Me.maxRelativeVolumeLabel.Location = New Point(448, 76)

                p = New Point(15, 115 + Display.DpiScaledPx(3))
                Me.equaliserNameLabel.Location = p
                Me.equaliserNameField.Bounds = New Rectangle(Me.equaliserNameLabel.Right + 6, 114, 230, TextBox.DefaultHeight)
                p.Y += TextBox.DefaultHeight + Display.DpiScaledPx(15)

                Me.excludePlaybackLabel.Location = p
                ' Check-box rows are packed DpiScaledPx(2) tighter than text box rows.
                yStep -= Display.DpiScaledPx(2)
                p.Y += yStep
                Me.disableCrossfadeCheck.Location = p
                p.Y += yStep
                Me.compilationCheck.Location = p
                p.Y += yStep
                Me.playInSequenceCheck.Location = p
                p.Y += yStep
                Me.rememberPlaybackPos.Location = p

                p.Y += Display.GetFontScaledHeight(32)
                Me.playbackStartTimeLabel.Location = p

                ' The widest of the exclude label and three check boxes, plus 25, becomes the x
                ' for three option combos so they line up; playInSequenceOptions is placed right
                ' after its own check box instead.
                Dim actualLabelWidth = Form.GetWidth(Me.excludePlaybackLabel, Me.disableCrossfadeCheck, Me.compilationCheck, Me.rememberPlaybackPos) + 25
                ' The exclude combo's width is the gap from the exclude label's right edge to the
                ' equaliser field's right edge, less 6.
                Me.excludePlaybackField.Bounds = New Rectangle(0, Me.excludePlaybackLabel.Top - 2, Me.equaliserNameField.Right - Me.excludePlaybackLabel.Right - 6, ComboBox.DefaultHeight)
                Me.disableCrossfadeOptions.Bounds = New Rectangle(actualLabelWidth, Me.disableCrossfadeCheck.Top - 2, 70, ComboBox.DefaultHeight)
                Me.playInSequenceOptions.Bounds = New Rectangle(Me.playInSequenceCheck.Right + 5, Me.playInSequenceCheck.Top - 2, 70, ComboBox.DefaultHeight)
                Me.compilationOptions.Bounds = New Rectangle(actualLabelWidth, Me.compilationCheck.Top - 2, 70, ComboBox.DefaultHeight)
                Me.rememberPlaybackPosOptions.Bounds = New Rectangle(actualLabelWidth, Me.rememberPlaybackPos.Top - 2, 70, ComboBox.DefaultHeight)

                ' Start and end time fields share one x, the wider of their two labels plus 10, so
                ' both boxes line up.
                actualLabelWidth = p.X + Form.GetWidth(Me.playbackStartTimeLabel, Me.playbackEndTimeLabel) + 10
                r = New Rectangle(actualLabelWidth, p.Y - 2, 120, TextBox.DefaultHeight)
                Me.playbackStartTimeField.Bounds = r
                Me.startSilenceButton.Bounds = New Rectangle(r.Right + 5, r.Top, playSilenceButtonWidth, r.Height)
                ' The end-time row goes back to a text box step because it holds a text box, not a
                ' check box.
                yStep += 2
                p.Y += yStep
                r.Y += yStep
                Me.playbackEndTimeLabel.Location = p
                Me.playbackEndTimeField.Bounds = r
                Me.endSilenceButton.Bounds = New Rectangle(r.Right + 5, r.Top, playSilenceButtonWidth, r.Height)

            Case WindowDock.ContentPane
                Dim panelWidth As Integer = Me.Width
                ' Label width grows by one pixel per 10 pixels of panel width past 558, capped at
                ' 105 before font scaling. Example: width 800 gives 77 + 24 = 101; width 500 gives
                ' 77 + (-58 \ 10) = 72, since \ truncates toward zero.
                Dim labelSize As Integer = 77 + (panelWidth - 558) \ 10
                If labelSize > 105 Then labelSize = 105
                labelSize = Display.GetFontScaledWidth(labelSize)
                ' Each of the two columns gets half the panel minus margins and labels. Example
                ' with no scaling: width 800 and labelSize 101 give 400 - 10 - 101 - 8 = 281, and
                ' column 2 starts at 399.
                Dim columnWidth As Integer = panelWidth \ 2 - 10 - labelSize - Display.DpiScaledPx(8)
                Dim column2Start As Integer = panelWidth \ 2 - 1
                Dim rowStep As Integer = TextBox.DefaultHeight + 2

                ' The tab control extends 4 pixels past each side and the bottom of the panel.
                Me.mainTabs.Bounds = New Rectangle(-4, 0, Me.Width + 8, Me.Height + 4)
                Me.mainTabs.HeaderTabSize = New Size(Display.GetFontScaledWidth(70), Display.DefaultFontHeight + 3)
                Me.mainTabs.HeaderTextMargin = New Padding(Display.DpiScaledPx(If(Display.DpiScale <= 1.25, 6, 10)), 3, Display.DpiScaledPx(2), 3)

                Me.primaryPicture.Visible = False

                Dim p As Point = New Point(10, 16)
                Dim r As Rectangle = New Rectangle(10 + labelSize, 14, Display.GetFontScaledWidth(145), TextBox.DefaultHeight)

                ' If two 150-wide info columns plus labels and margins do not fit, each is set to
                ' half the room left. Example: width 500 and labelSize 72 make r.X 82, 82 + 300 +
                ' 72 + 68 = 522 exceeds 500, so the width becomes (500 - 10 - 72 - 58 - 82) \ 2 =
                ' 139.
                If r.X + Display.GetFontScaledWidth(150) * 2 + labelSize + 58 + 10 > panelWidth Then
                    r.Width = (panelWidth - 10 - labelSize - 58 - r.X) \ 2
                End If

                ' The third info column starts DpiScaledPx(15) right of the first column's fields
                ' and uses the same width.
                Dim col3Start As Integer = r.Right + Display.DpiScaledPx(15)
                Dim col3Width As Integer = r.Width
                For Each ctrl In {Me.fileTypeLabel, Me.fileSizeLabel, Me.fileDurationLabel, Me.fileDateModifiedLabel, Me.fileDateAddedLabel, Me.playCountLabel}
                    ctrl.Location = p
                    p.Y += rowStep
                Next


                For Each ctrl In {Me.fileType, Me.fileSize, Me.fileDuration, Me.fileDateModified, Me.fileDateAdded, Me.playCount}
                    ctrl.Bounds = r
                    r.Y += rowStep
                Next
                ' These controls have no place in the compact file-info page and are hidden; the
                ' floating branch sets only fileDateModified visible again.
                Me.fileTagVersionLabel.Visible = False
                Me.fileTagVersion.Visible = False
                Me.lastPlayedLabel.Visible = False
                Me.lastPlayed.Visible = False
                Me.seperatorLine.Visible = False

                ' Website and URL fields span the whole panel width less the label column.
                r.Width = Me.Width - 20 - labelSize + 1
                Me.originWebsiteLabel.Location = p
                Me.originWebsiteField.Bounds = r
                p.Y += rowStep
                r.Y += rowStep
                Me.urlLabel.Location = p
                Me.urlField.Bounds = r

                p = New Point(col3Start, 16)
                ' Fields in the third column are offset by labelSize + 44 from its label x.
                r = New Rectangle(col3Start + labelSize + 44, 14, col3Width, TextBox.DefaultHeight)
                For Each ctrl In {Me.encoderLabel, Me.fileChannelsLabel, Me.fileBitrateLabel, Me.fileSampleRateLabel, Me.fileLevelingCalculatedLabel, Me.skippedCountLabel}
                    ctrl.Location = p
                    p.Y += rowStep
                Next


                For Each ctrl In {Me.encoderField, Me.fileChannels, Me.fileBitrate, Me.fileSampleRate, Me.fileLevelingCalculated, Me.skippedCount}
                    ctrl.Bounds = r
                    r.Y += rowStep
                Next

                p = New Point(10, 15 + Display.DpiScaledPx(3))
                r = New Rectangle(10 + labelSize + 7, 14, columnWidth, TextBox.DefaultHeight)
                ' Kind shares the title row here as in the floating layout.
                Me.kindLabel.Location = p
                Me.kindField.Bounds = r
                For Each ctrl In {Me.titleLabel, Me.artistLabel, Me.albumArtistLabel, Me.albumLabel}
                    ctrl.Location = p
                    p.Y += rowStep
                Next

                For Each ctrl In {Me.titleField, Me.artistField, Me.albumArtistField, Me.albumField}
                    ctrl.Bounds = r
                    r.Y += rowStep
                Next

                Me.workLabel.Location = Me.artistLabel.Location
                Me.workField.Bounds = Me.artistField.Bounds

                Dim pw As Integer = Display.GetFontScaledWidth(30)
                Me.movementNoLabel.Location = Me.albumArtistLabel.Location
                Me.movementNoField.Bounds = New Rectangle(Me.albumArtistField.Location, New Size(pw, TextBox.DefaultHeight))

                Me.movementCountLabel.Location = New Point(Me.movementNoField.Right + Display.DpiScaledPx(3), Me.albumArtistLabel.Top)
                Me.movementCountField.Bounds = New Rectangle(Me.movementCountLabel.Right - Display.DpiScaledPx(1), Me.albumArtistField.Top, pw, TextBox.DefaultHeight)

                Me.movementNameLabel.Location = New Point(Me.movementCountField.Right + Display.DpiScaledPx(7), Me.albumArtistLabel.Top)
                Me.movementNameField.Bounds = New Rectangle(Me.movementNameLabel.Right - 1, Me.albumArtistField.Top, r.Width - (Me.movementNameLabel.Right - 1 - r.X), TextBox.DefaultHeight)

                Me.multiArtistLabel.Location = New Point(Me.artistLabel.Right - Display.DpiScaledPx(5), Me.artistLabel.Top - Display.DpiScaledPx(2))

                Me.seasonLabel.Location = albumLabel.Location
                Me.seasonField.Bounds = New Rectangle(Me.albumField.Location, New Size((r.Width - episodeLabel.Width - 5) \ 2, r.Height))
                Me.episodeLabel.Location = New Point(Me.seasonField.Right + 5, seasonLabel.Top)
                Me.episodeField.Bounds = New Rectangle(r.Right - Me.seasonField.Width, Me.albumField.Top, Me.seasonField.Width, r.Height)

                Dim w As Integer = Display.GetFontScaledWidth(60)
                ' The year box is right-aligned on the album row, its label DpiScaledPx(2) into
                ' the box's left edge.
                Me.yearField.Bounds = New Rectangle(r.Right - w, Me.albumField.Top, w, TextBox.DefaultHeight)
                Me.yearLabel.Location = New Point(Me.yearField.Left - yearLabel.Width + Display.DpiScaledPx(2), albumLabel.Top)
                ' This equals yearLabel.Left - r.X - DpiScaledPx(8), so the album field stops 8
                ' scaled pixels before the year label; season and episode were placed before this,
                ' so they keep the full width.
                Me.albumField.Width = r.Width - (r.Right - yearLabel.Left) - Display.DpiScaledPx(8)
                Me.trackNoLabel.Location = p
                Me.trackNoField.Bounds = New Rectangle(r.X, r.Y, Display.GetFontScaledWidth(30), TextBox.DefaultHeight)
                ' The right edge of the first column is handed to SetTrackAndDiscFieldLayout after
                ' the track number field's own bounds are set.
                SetTrackAndDiscFieldLayout(r.Right)

                p.Y += rowStep
                r.Y += rowStep

                Me.publisherLabel.Location = p
                Me.publisherField.Bounds = r

                ' Column 2 starts 10 pixels past column2Start, with fields at labelSize beyond
                ' that.
                p = New Point(column2Start + 10, 15 + Display.DpiScaledPx(2))
                r.Location = New Point(column2Start + 10 + labelSize, 14)
                For Each ctrl In {Me.composerLabel, Me.conductorLabel, Me.genreLabel, Me.groupingLabel}
                    ctrl.Location = p
                    p.Y += rowStep
                Next

                For Each ctrl In {Me.composerField, Me.conductorField, Me.genreField, Me.groupingField}
                    ctrl.Bounds = r
                    r.Y += rowStep
                Next
                ' Grouping is moved from below the comment into column 2, so its tab index is set
                ' after genre to keep keyboard order matching the new position; the two ratings
                ' follow it.
                Me.groupingField.TabIndex = Me.genreField.TabIndex + 1

                Me.trackRatingLabel.Location = p
                ' The track rating goes at the start of the row and the album rating flush to
                ' r.Right, each StarRating.FixedSize.Width plus DpiScaledPx(6) wide.
                Me.trackRatingField.Bounds = New Rectangle(r.X, r.Y, StarRating.FixedSize.Width + Display.DpiScaledPx(6), TextBox.DefaultHeight)
                Me.trackRatingField.TabIndex = Me.groupingField.TabIndex + 1
                Me.albumRatingField.Bounds = New Rectangle(r.Right - StarRating.FixedSize.Width - Display.DpiScaledPx(6), r.Y, StarRating.FixedSize.Width + Display.DpiScaledPx(6), TextBox.DefaultHeight)
                Me.albumRatingField.TabIndex = Me.groupingField.TabIndex + 2

                Me.albumRatingLabel.Text = Localisation.GetTranslation("Tag.ctl.album:", "album:")
                Me.albumRatingLabel.Location = New Point(Me.albumRatingField.Left - albumRatingLabel.Width, p.Y)
                ' If "album:" would end up within DpiScaledPx(10) of the track stars, the album
                ' label becomes "/ " and the track label takes the combined "track/ album:" text;
                ' otherwise each keeps its own label.
                If Me.albumRatingLabel.Left < Me.trackRatingField.Right + Display.DpiScaledPx(10) Then
                    Me.albumRatingLabel.Text = "/ "
                    Me.albumRatingLabel.Location = New Point(Me.albumRatingField.Left - albumRatingLabel.Width, p.Y)
                    Me.trackRatingLabel.Text = Localisation.GetTranslation("Tag.ctl.tral", "track/ album:")
                Else
                    Me.trackRatingLabel.Text = Localisation.GetTranslation("Tag.ctl.trra", "track rating:")
                End If
                ' The album label is shown only if it still starts more than DpiScaledPx(3) past
                ' the track stars, so on very narrow panels even "/ " is hidden.
                Me.albumRatingLabel.Visible = Me.albumRatingLabel.Left > Me.trackRatingField.Right + Display.DpiScaledPx(3)
                ' The floating layout sets this error icon to TopRight, so it is set on every
                ' switch.
                errorProvider.SetIconAlignment(Me.albumRatingField, ErrorIconAlignment.TopLeft)

                p.Y += rowStep
                r.Y += rowStep
                Me.commentLabel.Location = p
                Me.commentField.Bounds = New Rectangle(r.X, r.Y, columnWidth, Display.DefaultFontHeight * 3 + Display.DpiScaledPx(6))
                ' The cue sheet button sits in column 2 below the comment label, 5 pixels left of
                ' it.
                Me.editCuesheetButton.Bounds = New Rectangle(p.X - 5, p.Y + rowStep, Display.GetFontScaledWidth(80), TextBox.DefaultHeight)

                p = New Point(10, 15 + Display.DpiScaledPx(2))
                r.Location = New Point(10 + labelSize + Display.DpiScaledPx(7), 14)
                For Each ctrl In {Me.originalArtistLabel, Me.originalAlbumLabel, Me.originalYearLabel, Me.moodLabel, Me.occasionLabel, Me.tagListLabel, Me.languageLabel}
                    ctrl.Location = p
                    p.Y += rowStep
                Next
                For Each ctrl In {Me.originalArtistField, Me.originalAlbumField, Me.originalYearField, Me.moodField, Me.occasionField, Me.tagListField, Me.languageField}
                    ctrl.Bounds = r
                    r.Y += rowStep
                Next
                ' Quality and tempo are left out of this page's loops and are hidden instead.
                Me.qualityLabel.Visible = False
                Me.qualityField.Visible = False
                Me.tempoLabel.Visible = False
                Me.tempoField.Visible = False

                ' originalYearField is cut to DpiScaledPx(75) when the column is narrower than
                ' GetDpiScaledWidth(160), otherwise it gets that 160 width.
                Me.originalYearField.Size = New Size(If(columnWidth < Display.GetDpiScaledWidth(160), Display.DpiScaledPx(75), Display.GetDpiScaledWidth(160)), TextBox.DefaultHeight)
                ' BPM shares the original-year row, its field right-aligned with
                ' originalArtistField; its label is hidden if it would overlap the year field,
                ' while the field stays visible.
                Me.beatsPerMinField.Bounds = New Rectangle(Me.originalArtistField.Right - Display.DpiScaledPx(35), Me.originalYearField.Top, Display.DpiScaledPx(35), TextBox.DefaultHeight)
                Me.beatsPerMinLabel.Location = New Point(Me.beatsPerMinField.Left - beatsPerMinLabel.Width - Display.DpiScaledPx(2), originalYearLabel.Top)
                Me.beatsPerMinLabel.Visible = Me.beatsPerMinLabel.Left >= Me.originalYearField.Right
                Me.tagListField.Padding = New Padding(Display.DpiScaledPx(2), Display.DpiScaledPx(2), Display.DpiScaledPx(20), Display.DpiScaledPx(2))

                ' Custom fields lose the vertical scroll bar width less DpiScaledPx(6) so they fit
                ' beside the bar in customTagsPanel.
                r.Width = r.Width - (Settings.GuiSettings.VerticalScrollBarWidth - Display.DpiScaledPx(6))
                r.Location = New Point(column2Start + 10 + labelSize, 14)
                p = New Point(column2Start + 10, 16)
                ' customTagsPanel is tall enough for CustomTagsDisplayCount rows and extends a
                ' scroll bar width past the field edge.
                Me.customTagsPanel.Bounds = New Rectangle(column2Start, r.Top, r.Right - column2Start + Settings.GuiSettings.VerticalScrollBarWidth, CustomTagsDisplayCount * rowStep - 2)

                ' Custom rows start at y 0 with no separate column, so all 16 are stacked in
                ' order, unlike the two columns of the floating layout.
                p = New Point(10, Display.DpiScaledPx(3))
                r.Location = New Point(10 + labelSize, 0)

                For n As Integer = 0 To 15
                    Me.customLabels(n).Location = New Point(p.X, p.Y)
                    Me.customFields(n).Bounds = r
                    p.Y += rowStep
                    r.Y += rowStep
                Next
                p = New Point(10, 15 + Display.DpiScaledPx(3))
                r.Location = New Point(10 + labelSize + Display.DpiScaledPx(7), p.Y - Display.DpiScaledPx(2))

                Dim j As Integer = 0
                ' The first six sorting rows (three pairs) fill column 1; at j = 6 the cursor
                ' jumps to the top of column 2 for the remaining four. Pairs are separated by
                ' DpiScaledPx(5), skipped at the jump.
                For Each ctrl In {Me.albumArtistOriginalLabel, Me.albumArtistSortAsLabel, Me.artistOriginalLabel, Me.artistSortAsLabel, Me.composerOriginalLabel, Me.composerSortAsLabel, Me.albumOriginalLabel, Me.albumSortAsLabel, Me.titleOriginalLabel, Me.titleSortAsLabel}
                    ctrl.Location = p
                    p.Y += rowStep
                    j += 1
                    If j = 6 Then
                        p = New Point(column2Start + 10, 15 + Display.DpiScaledPx(3))
                    Else
                        If j Mod 2 = 0 Then p.Y += Display.DpiScaledPx(5)
                    End If
                Next
                j = 0
                For Each ctrl In {Me.albumArtistOriginalField, Me.albumArtistSortAsField, Me.artistOriginalField, Me.artistSortAsField, Me.composerOriginalField, Me.composerSortAsField, Me.albumOriginalField, Me.albumSortAsField, Me.titleOriginalField, Me.titleSortAsField}
                    ctrl.Bounds = r
                    r.Y += rowStep
                    j += 1
                    If j = 6 Then
                        ' The field rectangle jumps to column 2 at the same count; its y is the
                        ' label y less DpiScaledPx(2).
                        r.Location = New Point(column2Start + 10 + labelSize, 15 + Display.DpiScaledPx(3) - Display.DpiScaledPx(2))
                    Else
                        If j Mod 2 = 0 Then r.Y += Display.DpiScaledPx(5)
                    End If
                Next
                ' p is left below column 2's last pair, so the individuals block sits in column 2.
                Me.individualsInfoLabel.Location = p
                Me.editIndividualsButton.Bounds = New Rectangle(New Point(p.X, Me.individualsInfoLabel.Bottom + Display.DpiScaledPx(2)), Me.editIndividualsButton.Size)
                r.Width = r.Width + Settings.GuiSettings.VerticalScrollBarWidth - Display.DpiScaledPx(6)

                Me.artworkPanel.Bounds = New Rectangle(1, 1, Me.Width, Me.Height - 22 - Me.fontDeltaHeight)
                ' Each child of artworkPanel must contain a control named "pictureLine"; if one is
                ' missing Controls returns Nothing and the Width assignment throws.
                For Each ctrl As Control In Me.artworkPanel.Controls
                    ctrl.Width = Me.artworkPanel.Width - Settings.GuiSettings.VerticalScrollBarWidth
                    ctrl.Controls("pictureLine").Width = Me.Width - Display.DpiScaledPx(45)
                Next

                Me.lyricistLabel.Location = New Point(10, 15 + Display.DpiScaledPx(2))
                Me.lyricistField.Bounds = New Rectangle(Me.lyricistLabel.Right + Display.DpiScaledPx(5), 14, columnWidth - Display.DpiScaledPx(30), TextBox.DefaultHeight)
                ' Lyrics height is nine font lines plus 2 less one text box height, rather than
                ' filling the tab as in the floating layout.
                Me.lyricsField.Bounds = New Rectangle(10, 42 + Me.fontDeltaHeight, Me.Width - 20, 9 * Display.DefaultFontHeight + 2 - TextBox.DefaultHeight)
                Me.markNoLyrics.Location = New Point(10, Me.lyricsField.Bottom + Display.DpiScaledPx(2))
                Me.lyricsSearchButton.Bounds = New Rectangle(Me.lyricsField.Right - Display.GetFontScaledWidth(90), Me.lyricsField.Bottom + Display.DpiScaledPx(3), Display.GetFontScaledWidth(90), Button.DefaultSmallHeight)

                ' With AutoSize off and word breaking on, the volume label wraps inside the label
                ' column, labelSize - 3 wide and DpiScaledPx(45) high.
                Me.relativeVolumeAdjustmentLabel.AutoSize = False
                Me.relativeVolumeAdjustmentLabel.TextTrimStyle = TextTrimStyle.WordBreak
                Me.relativeVolumeAdjustmentLabel.Bounds = New Rectangle(10, 6, labelSize - 3, Display.DpiScaledPx(45))
                Me.relativeVolumeAdjustmentField.Bounds = New Rectangle(10 + labelSize, 9, columnWidth + Display.DpiScaledPx(40), Display.DpiScaledPx(45))
                Dim t As Integer = Display.GetFontScaledHeight(40)
                ' Min, zero and max labels go under the slider's left end, middle and right end;
                ' the middle label is columnWidth \ 2 + 7 from the start.
                Me.minRelativeVolumeLabel.Location = New Point(10 + labelSize, t)
                Me.noRelativeVolumeLabel.Location = New Point(10 + labelSize + columnWidth \ 2 + 7, t)
                Me.maxRelativeVolumeLabel.Location = New Point(10 + labelSize + columnWidth + 14, t)

                ' The equaliser block goes into column 2, its label DpiScaledPx(40) in from the
                ' column start, with the field shortened by the same amount.
                Me.equaliserNameLabel.Text = Localisation.GetTranslation("Tag.ctl.equaliser:", "equaliser:")
                Me.equaliserNameLabel.Location = New Point(column2Start + 10 + Display.DpiScaledPx(40), 13 + Display.DpiScaledPx(2))
                Me.equaliserNameField.Bounds = New Rectangle(column2Start + 10 + Display.DpiScaledPx(40) + labelSize, 12, columnWidth - Display.DpiScaledPx(40), ComboBox.DefaultHeight)

                ' From here rowStep measures check-box rows rather than text-box rows.
                rowStep = Display.DefaultFontHeight + Display.DpiScaledPx(5)
                ' Playback rows start one font height plus DpiScaledPx(12) below the volume
                ' labels.
                t += Display.DefaultFontHeight + Display.DpiScaledPx(12)
                Me.excludePlaybackLabel.Location = New Point(10, t)
                Me.disableCrossfadeCheck.Location = New Point(10, t + rowStep)
                Me.compilationCheck.Location = New Point(10, t + rowStep * 2)
                Me.playInSequenceCheck.Location = New Point(10, t + rowStep * 3)
                Me.rememberPlaybackPos.Location = New Point(10, t + rowStep * 4)
                ' The widest of the exclude label and three check boxes plus DpiScaledPx(15) gives
                ' the shared x for the option combos; playInSequenceOptions again follows its own
                ' check box.
                Dim actualLabelWidth = Form.GetWidth(Me.excludePlaybackLabel, Me.disableCrossfadeCheck, Me.compilationCheck, Me.rememberPlaybackPos) + Display.DpiScaledPx(15)

                ' yAdd lifts each combo or text box slightly above its check box or label row so
                ' their text lines up.
                Dim yAdd As Integer = 1 + Display.DpiScaledPx(2)
                ' The playback time block starts tw to the right, beside the check-box block
                ' rather than below it as in the floating layout.
                Dim tw As Integer = Display.GetFontScaledWidth(307)
                ' The exclude combo's right edge stops DpiScaledPx(31) before the time block.
                Me.excludePlaybackField.Bounds = New Rectangle(0, Me.excludePlaybackLabel.Top - yAdd, 10 + tw - Me.excludePlaybackLabel.Right - Display.DpiScaledPx(31), ComboBox.DefaultHeight)
                w = Display.GetFontScaledWidth(63)
                Me.disableCrossfadeOptions.Bounds = New Rectangle(actualLabelWidth, Me.disableCrossfadeCheck.Top - yAdd, w, ComboBox.DefaultHeight)
                Me.playInSequenceOptions.Bounds = New Rectangle(Me.playInSequenceCheck.Right + 5, Me.playInSequenceCheck.Top - yAdd, w, ComboBox.DefaultHeight)
                Me.compilationOptions.Bounds = New Rectangle(actualLabelWidth, Me.compilationCheck.Top - yAdd, w, ComboBox.DefaultHeight)
                Me.rememberPlaybackPosOptions.Bounds = New Rectangle(actualLabelWidth, Me.rememberPlaybackPos.Top - yAdd, w, ComboBox.DefaultHeight)

                actualLabelWidth = 10 + tw + Form.GetWidth(Me.playbackStartTimeLabel, Me.playbackEndTimeLabel) + Display.DpiScaledPx(5)

                Me.playbackStartTimeLabel.Location = New Point(10 + tw, t)
                Me.playbackStartTimeField.Bounds = New Rectangle(actualLabelWidth, t - yAdd, Display.GetFontScaledWidth(55), TextBox.DefaultHeight)
                Me.startSilenceButton.Bounds = New Rectangle(Me.playbackStartTimeField.Right + Display.DpiScaledPx(5), Me.playbackStartTimeField.Top, playSilenceButtonWidth, TextBox.DefaultHeight)
                ' The end-time label is one check row plus yAdd below the start label, and its
                ' field is lifted by yAdd from the label.
                Me.playbackEndTimeLabel.Location = New Point(10 + tw, t + yAdd + rowStep)
                Me.playbackEndTimeField.Bounds = New Rectangle(actualLabelWidth, Me.playbackEndTimeLabel.Top - yAdd, Display.GetFontScaledWidth(55), TextBox.DefaultHeight)
                Me.endSilenceButton.Bounds = New Rectangle(Me.playbackEndTimeField.Right + Display.DpiScaledPx(5), Me.playbackEndTimeField.Top, playSilenceButtonWidth, TextBox.DefaultHeight)

                ' If several files are open, isMultiFile is cleared before SetMultiFileView(True),
                ' so that call runs with the flag False and is asked to set the multi-file view.
                If Me.isMultiFile Then
                    Me.isMultiFile = False
                    Me.SetMultiFileView(True)
                End If
        End Select

        ' Both lyrics toggles are right-aligned to the lyrics box: the unsynchronised one starts
        ' far enough left for both widths and an 8 pixel gap, so the synchronised toggle's right
        ' edge equals lyricsField.Right.
        Me.showUnsynchronisedLyrics.Location = New Point(Me.lyricsField.Right - (Me.showSynchronisedLyrics.Width + Me.showUnsynchronisedLyrics.Width + 8), Me.lyricistLabel.Top)
        Me.showSynchronisedLyrics.Location = New Point(Me.showUnsynchronisedLyrics.Right + 8, Me.lyricistLabel.Top)

        Me.settingsTab.ResumeLayout()
        Me.lyricsTab.ResumeLayout()
        Me.artworkTab.ResumeLayout()
        Me.sortingTab.ResumeLayout()
        Me.tags2Tab.ResumeLayout()
        Me.tags1Tab.ResumeLayout()
        Me.mainTabs.ResumeLayout()

        ' Recorded after layout resumes, so it holds the lyrics bounds of the layout just applied
        ' for any dock value.
        Me.savedLyricsBounds = Me.lyricsField.Bounds
    End Sub
#End Region

End Class
