' An options page for tag, lyrics, artwork and replaygain settings. The constructor themes and
' lays out its controls, loads values from Settings, TagSettings and AppSettings2, and wires
' buttons that open dialogs positioned relative to the editor form. Execute writes the control
' values back; checked boxes decide whether their text boxes are read, and unparsable numbers fall
' back to defaults. CheckedChanged handlers are attached before the values are loaded, so loading
' a True state also updates the controls that depend on it.
Partial Friend NotInheritable Class OptionsPage2

    Private ReadOnly _editorForm As TagEditorForm
    ''' <summary>
    ''' Reused by each Execute call to parse the clipboard tag text.
    ''' </summary>
    Private ReadOnly _clipboardPattern As New PathPattern()

    Public Sub New(editorForm As TagEditorForm)
        Me._editorForm = editorForm
        InitializeComponent()

        ' Translated texts are in place before ResizeAndTheme and before the LeftEdge chains
        ' below, which build on the controls' right edges.
        Localiser.ApplyTranslations("Sys", Me.Controls)
        ResizeAndTheme()

        Me.lblHeading1._themeSet.Normal = BarImageRenderer.SkinColors.xtr.xue
        Me.lblHeading2._themeSet.Normal = BarImageRenderer.SkinColors.xtr.xue
        Me.lblHeading1.Font = Fonts.BoldFont
        Me.lblHeading2.Font = Fonts.BoldFont
        Me.btnConfigureFields.Font = Fonts.SmallFont
        Me.lblPictureSizeUnits._themeSet.Normal.gyt = BarImageRenderer.SkinColors.xtk.Normal.gyt
        Me.lblPictureSizeSeparator._themeSet.Normal.gyt = BarImageRenderer.SkinColors.xtk.Normal.gyt
        Me.lblGenreCountSuffix._themeSet.Normal.gyt = BarImageRenderer.SkinColors.xtk.Normal.gyt
        Me.lblReplayGainUnits._themeSet.Normal.gyt = BarImageRenderer.SkinColors.xtk.Normal.gyt

        Me.lblFields.Text = Localiser.GetText("NPL.ctl.774682F2", "fields:")
        Me.btnConfigureFields.Text = Localiser.GetTextWithEllipsis("Sys.btn.71F78508", "Configure Fields")

        Me.chkAdjustReplayGain.Text = Localiser.GetText("Vol.ctl.3E353466", "adjust calculated replaygain values:")

        Me.btnGenreMapping.Font = Fonts.SmallFont
        Me.btnConfigureHighlighting.Font = Fonts.SmallFont
        AddHandler btnConfigureFields.Click, AddressOf btnConfigureFields_Click
        AddHandler btnGenreMapping.Click, Sub(sender As Object, e As EventArgs)
                                               Using f As New GenreMappingDialog(New Point(Me._editorForm.Left + 50, Me._editorForm.Top + 100))
                                                   f.ShowModal(Me)
                                               End Using
                                           End Sub
        AddHandler btnConfigureHighlighting.Click, AddressOf btnConfigureHighlighting_Click

        ' Attached before the Checked values are loaded below, so a loaded True enables the size
        ' and genre-count boxes, and a changed replaygain save state runs its handler.
        chkLimitPictureSize.AddCheckedChanged(AddressOf chkLimitPictureSize_CheckedChanged)
        chkMultipleGenres.AddCheckedChanged(AddressOf chkMultipleGenres_CheckedChanged)
        chkSaveReplayGain.AddCheckedChanged(AddressOf chkSaveReplayGain_CheckedChanged)

        FormBase.amof(New TooltipControl() {Me.lblGenreMapping, Me.lblHighlighting}, New TooltipControl() {Me.btnGenreMapping, Me.btnConfigureHighlighting})

        btnArtworkProviders.gdd(AddressOf btnArtworkProviders_Click)
        btnLyricsProviders.gdd(AddressOf btnLyricsProviders_Click)
        btnTagProviders.gdd(Sub(sender As Object, e As EventArgs)
                                ' The summary is refreshed only when the dialog returns
                                ' DialogOutcome value 2.
                                If ProviderDialogs.ShowTagProviderDialog(Me._editorForm) = CType(2, DialogOutcome) Then
                                    Me.btnTagProviders.Text = ProviderDialogs.GetTagProvidersSummary()
                                End If
                            End Sub)

        Me.txtClipboardTags.SetCommandKind(CType(27, CommandKind))
        FormBase.amof(New TooltipControl() {Me.lblClipboardTags}, New TooltipControl() {Me.txtClipboardTags})

        ' Each box or label starts just right of the control before it: the genre count box sits
        ' one pixel after the check box, and its suffix six pixels after the box.
        Me.txtGenreCount.LeftEdge = Me.chkMultipleGenres.RightEdge + 1
        Me.lblGenreCountSuffix.LeftEdge = Me.txtGenreCount.RightEdge + 6

        Me.chkInPlaceEditing.Checked = Not Settings.DisableInPlaceEditing
        Me.chkRetagOnDrop.Checked = Settings.RetagOnDrop

        Me.lblClipboardTags.Text = Localiser.GetText("Sys.ctl.BB6C2FFE", "'send to clipboard' tags:")
        FormBase.amof(New TooltipControl() {Me.lblClipboardTags}, New TooltipControl() {Me.txtClipboardTags})
        Me.txtClipboardTags.Text = AppSettings2.ClipboardNamingRule.ToString()

        Me.btnLyricsProviders.Text = ProviderDialogs.GetLyricsProvidersSummary()
        Me.chkAutoDownloadLyrics.Checked = TagSettings.LyricsSettings.AutoDownload
        Me.chkAutoSaveLyrics.Checked = TagSettings.LyricsSettings.AutoSaveDownloaded

        Me.btnArtworkProviders.Text = ArtworkService.GetArtworkFolderName()
        Me.chkDisableArtworkDownload.Checked = TagSettings.ArtworkSettings.AutoDownloadDisabled
        Me.chkAutoSaveArtwork.Checked = TagSettings.ArtworkSettings.AutoSaveDownloaded

        Me.txtMinPictureSize.LeftEdge = Me.chkLimitPictureSize.RightEdge + 1
        Me.lblPictureSizeSeparator.LeftEdge = Me.txtMinPictureSize.RightEdge + 6
        Me.txtMaxPictureSize.LeftEdge = Me.lblPictureSizeSeparator.RightEdge
        Me.lblPictureSizeUnits.LeftEdge = Me.txtMaxPictureSize.RightEdge + 5
        ' The limit counts as on when either bound is above 0; a bound of 0 or less shows as an
        ' empty box.
        Me.chkLimitPictureSize.Checked = TagSettings.ArtworkSettings.MinPictureSize > 0 OrElse TagSettings.ArtworkSettings.MaxPictureSize > 0
        Me.txtMinPictureSize.Text = If(TagSettings.ArtworkSettings.MinPictureSize <= 0, "", TagSettings.ArtworkSettings.MinPictureSize.ToString())
        Me.txtMaxPictureSize.Text = If(TagSettings.ArtworkSettings.MaxPictureSize <= 0, "", TagSettings.ArtworkSettings.MaxPictureSize.ToString())

        Me.btnTagProviders.Text = ProviderDialogs.GetTagProvidersSummary()

        Me.txtReplayGainAdjustment.LeftEdge = Me.chkAdjustReplayGain.RightEdge
        Me.lblReplayGainUnits.LeftEdge = Me.txtReplayGainAdjustment.RightEdge + 6

        Me.chkArtistGenreOnly.Checked = TagSettings.AutoTagSettings.ArtistGenreOnly
        ' A count above 1 turns the option on. Otherwise the box shows 3, which Execute saves only
        ' if the option is then checked; left unchecked, it saves 1.
        Me.chkMultipleGenres.Checked = TagSettings.AutoTagSettings.MultiGenreCount > 1
        If TagSettings.AutoTagSettings.MultiGenreCount <= 1 Then
            Me.txtGenreCount.Text = "3"
        Else
            Me.txtGenreCount.Text = TagSettings.AutoTagSettings.MultiGenreCount.ToString()
        End If

        Me.txtFreeDbServer.Text = AppSettings2.NetworkSettings.FreeDbServer

        ' Set before the adjustment box and its text, so anything its handler clears is
        ' overwritten by the two loads that follow.
        Me.chkSaveReplayGain.Checked = TagSettings.TagWriteSettings.SaveReplayGainTags
        Me.chkAdjustReplayGain.Checked = Not (TagSettings.TagWriteSettings.ReplayGainAdjustment = 0.0F)
        ' The format gives a sign for non-zero values and up to two decimals: 1.5 shows as +1.5,
        ' -2.25 as -2.25, 1.234 as +1.23 and 0 as 0.
        Me.txtReplayGainAdjustment.Text = TagSettings.TagWriteSettings.ReplayGainAdjustment.ToString("+0.0#;-0.0#;0")

        HookChangeHandlers()
    End Sub

    Public Overrides Sub Execute()
        Settings.DisableInPlaceEditing = Not Me.chkInPlaceEditing.Checked
        Settings.RetagOnDrop = Me.chkRetagOnDrop.Checked

        TagSettings.LyricsSettings.AutoDownload = Me.chkAutoDownloadLyrics.Checked
        TagSettings.LyricsSettings.AutoSaveDownloaded = Me.chkAutoSaveLyrics.Checked

        TagSettings.ArtworkSettings.AutoDownloadDisabled = Me.chkDisableArtworkDownload.Checked
        TagSettings.ArtworkSettings.AutoSaveDownloaded = Me.chkAutoSaveArtwork.Checked
        ' Both bounds are reset to 0 first, so an unchecked limit saves 0; TryParse also leaves 0
        ' when the text is not a whole number.
        TagSettings.ArtworkSettings.MinPictureSize = 0
        TagSettings.ArtworkSettings.MaxPictureSize = 0
        If Me.chkLimitPictureSize.Checked Then
            Integer.TryParse(Me.txtMinPictureSize.Text, TagSettings.ArtworkSettings.MinPictureSize)
            Integer.TryParse(Me.txtMaxPictureSize.Text, TagSettings.ArtworkSettings.MaxPictureSize)
        End If

        TagSettings.AutoTagSettings.ArtistGenreOnly = Me.chkArtistGenreOnly.Checked
        ' OrElse short-circuits, so the text is parsed only when the box is checked. Unchecked,
        ' unparsable, or 1 or less all save 1; for example, 5 saves 5 and 0 saves 1.
        If Not Me.chkMultipleGenres.Checked OrElse Not Integer.TryParse(Me.txtGenreCount.Text, TagSettings.AutoTagSettings.MultiGenreCount) OrElse TagSettings.AutoTagSettings.MultiGenreCount <= 1 Then
            TagSettings.AutoTagSettings.MultiGenreCount = 1
        End If

        TagSettings.TagWriteSettings.SaveReplayGainTags = Me.chkSaveReplayGain.Checked
        ' An unchecked box, or text that is not a number, saves 0; otherwise the parsed value,
        ' such as +1.5, is kept.
        If Not Me.chkAdjustReplayGain.Checked OrElse Not Single.TryParse(Me.txtReplayGainAdjustment.Text, TagSettings.TagWriteSettings.ReplayGainAdjustment) Then
            TagSettings.TagWriteSettings.ReplayGainAdjustment = 0.0F
        End If

        AppSettings2.NetworkSettings.FreeDbServer = Me.txtFreeDbServer.Text
        ' Parsing fills the pattern's Nodes, and the new naming rule is built from them.
        Me._clipboardPattern.Parse(Me.txtClipboardTags.Text)
        AppSettings2.ClipboardNamingRule = New NamingTemplate(Me._clipboardPattern.Nodes)
    End Sub

    Private Sub btnConfigureFields_Click(sender As Object, e As EventArgs)
        Using f As New TagFieldsDialog(New Point(Me._editorForm.Left + 20, Me._editorForm.Top + 30))
            ' Only DialogOutcome value 2 triggers the four irx calls, for layout values 2, 5, 1
            ' and 0 in that order.
            If f.ShowModal(Me) = CType(2, DialogOutcome) Then
                StatusReporter.irx(New ContentLayoutKey(CType(2, MusicBee.ContentLayout)), True)
                StatusReporter.irx(New ContentLayoutKey(CType(5, MusicBee.ContentLayout)), True)
                StatusReporter.irx(New ContentLayoutKey(CType(1, MusicBee.ContentLayout)), True)
                StatusReporter.irx(New ContentLayoutKey(CType(0, MusicBee.ContentLayout)), True)
            End If
        End Using
    End Sub

    Private Sub btnGenreMapping_Click(sender As Object, e As EventArgs)
        Using f As New GenreMappingDialog(New Point(Me._editorForm.Left + 50, Me._editorForm.Top + 100))
            f.ShowModal(Me)
        End Using
    End Sub

    Private Sub btnConfigureHighlighting_Click(sender As Object, e As EventArgs)
        Using f As New HighlightRulesForm(New Point(Me._editorForm.Left + 50, Me._editorForm.Top + 100), True)
            f.ShowModal(Me)
        End Using
    End Sub

    Private Sub btnLyricsProviders_Click(sender As Object, e As EventArgs)
        If ProviderDialogs.ShowLyricsProviderDialog(Me._editorForm) = CType(2, DialogOutcome) Then
            ' Of the provider dialogs, only the lyrics one marks the page dirty; the artwork and
            ' tag results only refresh their button text.
            SetDirty(True)
            Me.btnLyricsProviders.Text = ProviderDialogs.GetLyricsProvidersSummary()
        End If
    End Sub

    Private Sub btnArtworkProviders_Click(sender As Object, e As EventArgs)
        If ArtworkService.ShowArtworkProviders(Me._editorForm) = CType(2, DialogOutcome) Then
            ' The button shows ArtworkService.GetArtworkFolderName, refreshed only after a value-2
            ' outcome.
            Me.btnArtworkProviders.Text = ArtworkService.GetArtworkFolderName()
        End If
    End Sub

    Private Sub chkLimitPictureSize_CheckedChanged(sender As Object, e As EventArgs)
        ' Both bounds are enabled or disabled together with the check box.
        Me.txtMinPictureSize.EnabledFlag = Me.chkLimitPictureSize.Checked
        Me.txtMaxPictureSize.EnabledFlag = Me.chkLimitPictureSize.Checked
    End Sub

    Private Sub btnTagProviders_Click(sender As Object, e As EventArgs)
        If ProviderDialogs.ShowTagProviderDialog(Me._editorForm) = CType(2, DialogOutcome) Then
            Me.btnTagProviders.Text = ProviderDialogs.GetTagProvidersSummary()
        End If
    End Sub

    Private Sub chkMultipleGenres_CheckedChanged(sender As Object, e As EventArgs)
        Me.txtGenreCount.EnabledFlag = Me.chkMultipleGenres.Checked
    End Sub

    Private Sub chkSaveReplayGain_CheckedChanged(sender As Object, e As EventArgs)
        ' Turning saving off unchecks the adjustment box and resets its text to 0, so Execute then
        ' stores an adjustment of 0. Turning saving on changes nothing else.
        If Not Me.chkSaveReplayGain.Checked Then
            Me.chkAdjustReplayGain.Checked = False
            Me.txtReplayGainAdjustment.Text = "0"
        End If
    End Sub

End Class
