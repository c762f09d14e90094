' Loads the tagging, lyrics, artwork and auto-tag settings into the panel's controls in the
' constructor, and writes them back from those controls in UpdateConfiguration. Between those two
' points the event handlers set IsDirty, enable or disable dependent inputs, or open editor
' dialogs whose results either refresh provider lists on the panel or are saved straight into
' TaggingSettings. The constructor must run InitializeComponent before any control is touched, and
' it lays out several rows by chaining each control's Left to the previous control's Right.
Imports MusicBee.Media

Partial Friend NotInheritable Class SystemConfigurationPanel9
    Inherits Controls.SettingsPanel

#Region "Private Data"
  ''' <summary>
  ''' Used only to position the fields layout editor relative to the configuration dialog.
  ''' </summary>
  Private ReadOnly parent As SystemConfigurationDialog
  ''' <summary>
  ''' Kept for the panel's lifetime; UpdateConfiguration re-parses the clipboard template text into
  ''' it and builds the saved NamingConvention from its Rules.
  ''' </summary>
  Private ReadOnly namingTemplate As FileNamingConvention = New FileNamingConvention()
#End Region

#Region "Constructors"
  Public Sub New(ByVal parent As SystemConfigurationDialog)
    Me.parent = parent
    InitializeComponent()
    Localisation.SetTranslatedValues("Sys", Controls)
    ScaleToFont()

    autoTagHeader.Colors.Default = MusicBee.Settings.CurrentTheme.Colors.Controls.MessageHighlight
    tagsHandlingHeader.Colors.Default = MusicBee.Settings.CurrentTheme.Colors.Controls.MessageHighlight
    autoTagHeader.Font = Fonts.Bold
    tagsHandlingHeader.Font = Fonts.Bold

    tagsFieldsButton.Font = Fonts.Small
    tagsFieldsLabel.Text = Localisation.GetTranslation("NPL.ctl.774682F2", "fields:")
    tagsFieldsButton.Text = Localisation.GetTranslation("Sys.btn.71F78508", "Configure Fields") + "..."
    tagsCategoriseGenresButton.Font = Fonts.Small
    tagsHighlightingButton.Font = Fonts.Small

    ' Add event handlers
    AddHandler tagsDiacritcSearch.Click, New EventHandler(AddressOf tagsDiacritcSearch_Click)
    AddHandler tagsFieldsButton.Click, New EventHandler(AddressOf tagsFieldsButton_Click)
    AddHandler tagsCategoriseGenresButton.Click, New EventHandler(AddressOf tagsCategoriseGenresButton_Click)
    AddHandler tagsHighlightingButton.Click, New EventHandler(AddressOf tagsHighlightingButton_Click)
    AddHandler tagsClipboardLine1.TextChanged, New Controls.TextBox.TextChangedEventHandler(AddressOf tags_TextChanged)

    ' Add event handlers
    AddHandler artworkAutoDownload.CheckedChanged, New EventHandler(AddressOf control_CheckChanged)
    AddHandler artworkAutoSave.CheckedChanged, New EventHandler(AddressOf control_CheckChanged)
    AddHandler artworkMinSizeCheck.CheckedChanged, New EventHandler(AddressOf artworkMinSizeCheck_CheckedChanged)
    AddHandler lyricsAutoDownload.CheckedChanged, New EventHandler(AddressOf control_CheckChanged)
    AddHandler lyricsAutoSave.CheckedChanged, New EventHandler(AddressOf control_CheckChanged)
    AddHandler autoTagGenresCheck.CheckedChanged, New EventHandler(AddressOf autoTagGenresCheck_CheckedChanged)
    AddHandler autoTagGenreButton.Click, New EventHandler(AddressOf autoTagGenreButton_Click)
    AddHandler autoTagFreeDbServer.TextChanged, New Controls.TextBox.TextChangedEventHandler(AddressOf tags_TextChanged)

    ' The Small font for both buttons is assigned above, before this call, so the fitting works
    ' with the buttons' final font.
    MusicBee.Controls.Form.FitToPrompts(New Win32Control() {tagsGroupGenresLabel, tagsHighlightingLabel}, New Win32Control() {tagsCategoriseGenresButton, tagsHighlightingButton})

    ' Each provider box gets a selector button whose handler opens the matching configuration
    ' dialog and, on OK, reloads the box text from the same helper used to fill it below.
    autoTagArtworkProviders.EnableSelectorButton(AddressOf autoTagArtworkProvidersButton_Click)
    autoTagLyricsProviders.EnableSelectorButton(AddressOf autoTagLyricProvidersButton_Click)
    autoTagMetadataProviders.EnableSelectorButton(AddressOf autoTagMetadataProvidersButton_Click)

    tagsClipboardLine1.Initialise(MusicBee.Controls.NamingTemplateFlags.AllTags)
    MusicBee.Controls.Form.FitToPrompts(New Win32Control() {tagsClipboardLine1Label}, New Win32Control() {tagsClipboardLine1})

    ' Chains the genre row left to right. For example, with the check box Right at 120 the count
    ' box starts at 121, and each following control starts 6 px past the previous one's Right.
    autoTagGenreCount.Left = autoTagGenresCheck.Right + 1
    autoTagGenresLabel.Left = autoTagGenreCount.Right + 6
    autoTagGenreButton.Left = autoTagGenresLabel.Right + 6
    autoTagGenreButton.Font = Fonts.Small
    ' When the ReplayGain check box reaches more than 20 px past the FreeDb server box, it becomes
    ' a wrapped two-line control. For example, a font height of 15 gives a height of 15*2+2 = 32.
    If autoTagReplayGain.Right > autoTagFreeDbServer.Right + 20 Then
      autoTagReplayGain.AutoSize = False
      autoTagReplayGain.TextTrimStyle = TextTrimStyle.WordBreak
      autoTagReplayGain.Height = Display.DefaultFontHeight * 2 + 2
    End If

    ' Initialise controls
    tagsEnableTagEditing.Checked = Not GuiSettings.DisableInPlaceEditing
    tagsEnableDropRetag.Checked = GuiSettings.ReTagFilesOnDrop
    tagsDiacritcSearch.Checked = GuiSettings.Search.IgnoreDiacriticMarks
    tagsClipboardLine1Label.Text = Localisation.GetTranslation("Sys.ctl.BB6C2FFE", "'send to clipboard' tags:")
    ' Repeated because the label text has just been replaced with its translation, so the fit uses
    ' the new caption.
    MusicBee.Controls.Form.FitToPrompts(New Win32Control() {tagsClipboardLine1Label}, New Win32Control() {tagsClipboardLine1})
    ' The stored template is shown as text and is parsed back into a NamingConvention in
    ' UpdateConfiguration.
    tagsClipboardLine1.Text = EnvironmentConfiguration.ClipboardTrackInfoLine.ToString()

    autoTagLyricsProviders.Text = MetadataHelper.GetLyricsProviderList()
    lyricsAutoDownload.Checked = TaggingSettings.Lyrics.AutoDownload
    lyricsAutoSave.Checked = TaggingSettings.Lyrics.AutoSaveDownloaded

    autoTagArtworkProviders.Text = ArtworkHelper.GetArtworkProviderList()
    artworkAutoDownload.Checked = TaggingSettings.Artwork.AutoDownloadCovers
    artworkAutoSave.Checked = TaggingSettings.Artwork.AutoSaveDownloadedCovers
    artworkMinSize.Left = artworkMinSizeCheck.Right + 1
    artworkSizeToLabel.Left = artworkMinSize.Right + 6
    artworkMaxSize.Left = artworkSizeToLabel.Right
    artworkMinSizeLabel.Left = artworkMaxSize.Right + 5
    ' A size of zero or less means no limit. The box is ticked if either bound is set, and an
    ' unset bound shows as a blank field.
    artworkMinSizeCheck.Checked = TaggingSettings.Artwork.MinPictureSize > 0 OrElse TaggingSettings.Artwork.MaxPictureSize > 0
    artworkMinSize.Text = If(TaggingSettings.Artwork.MinPictureSize <= 0, "", TaggingSettings.Artwork.MinPictureSize.ToString())
    artworkMaxSize.Text = If(TaggingSettings.Artwork.MaxPictureSize <= 0, "", TaggingSettings.Artwork.MaxPictureSize.ToString())

    autoTagMetadataProviders.Text = MetadataHelper.GetMetadataProviderList()
    autoTagGenresArtistOnly.Checked = TaggingSettings.AutoTag.ArtistGenresOnly
    autoTagGenresCheck.Checked = TaggingSettings.AutoTag.MultiGenreCount > 1
    ' A count of 1 or less means multi-genre tagging is off. The count box then shows 3, so
    ' ticking the box offers that value instead of 1.
    autoTagGenreCount.Text = If(TaggingSettings.AutoTag.MultiGenreCount <= 1, "3", TaggingSettings.AutoTag.MultiGenreCount.ToString())
    autoTagFreeDbServer.Text = EnvironmentConfiguration.Internet.FreeDbServer
    autoTagReplayGain.Checked = TaggingSettings.MetaData.AutoSaveReplayGainTags
  End Sub

#End Region

#Region "Public Methods"
  ''' <summary>
  ''' Reads only control state. Lyric, artwork and metadata provider lists and the genre filter are
  ''' saved by their own dialogs, not here.
  ''' </summary>
  Public Overrides Sub UpdateConfiguration()
    GuiSettings.DisableInPlaceEditing = Not tagsEnableTagEditing.Checked
    GuiSettings.ReTagFilesOnDrop = tagsEnableDropRetag.Checked
    GuiSettings.Search.IgnoreDiacriticMarks = tagsDiacritcSearch.Checked

    TaggingSettings.Lyrics.AutoDownload = lyricsAutoDownload.Checked
    TaggingSettings.Lyrics.AutoSaveDownloaded = lyricsAutoSave.Checked
    TaggingSettings.Artwork.AutoDownloadCovers = artworkAutoDownload.Checked
    TaggingSettings.Artwork.AutoSaveDownloadedCovers = artworkAutoSave.Checked
    ' Both bounds are cleared first, so an unticked box saves no limits. Int32.TryParse also
    ' writes 0 when the text does not parse, so a blank field also saves 0.
    TaggingSettings.Artwork.MinPictureSize = 0
    TaggingSettings.Artwork.MaxPictureSize = 0
    If artworkMinSizeCheck.Checked Then
      Int32.TryParse(artworkMinSize.Text, TaggingSettings.Artwork.MinPictureSize)
      Int32.TryParse(artworkMaxSize.Text, TaggingSettings.Artwork.MaxPictureSize)
    End If
    TaggingSettings.AutoTag.ArtistGenresOnly = autoTagGenresArtistOnly.Checked
    ' Short-circuits to 1 (off) when the box is unticked, when the text does not parse, or when
    ' the parsed value is 2 or less than 2. For example, "5" saves 5, while "1" or "abc" save 1.
    If Not autoTagGenresCheck.Checked OrElse Not Int32.TryParse(autoTagGenreCount.Text, TaggingSettings.AutoTag.MultiGenreCount) OrElse TaggingSettings.AutoTag.MultiGenreCount <= 1 Then
      TaggingSettings.AutoTag.MultiGenreCount = 1
    End If
    EnvironmentConfiguration.Internet.FreeDbServer = autoTagFreeDbServer.Text
    TaggingSettings.MetaData.AutoSaveReplayGainTags = autoTagReplayGain.Checked

    ' Parse must run before the next line, because the new NamingConvention is built from the
    ' rules this call produces.
    namingTemplate.Parse(tagsClipboardLine1.Text)
    EnvironmentConfiguration.ClipboardTrackInfoLine = New NamingConvention(namingTemplate.Rules)
  End Sub
#End Region

#Region "Event Handlers"
  Private Sub tagsDiacritcSearch_Click(ByVal sender As Object, ByVal e As EventArgs)
    IsDirty = True
  End Sub

  Private Sub tagsFieldsButton_Click(ByVal sender As Object, ByVal e As EventArgs)
    ' Opens 20 by 30 DPI-scaled pixels from the configuration dialog's top-left corner. On OK, the
    ' grid, list and tree content tabs are all reloaded so the new field layout takes effect in
    ' each view.
    Using dialog As FieldsLayoutEditor = New FieldsLayoutEditor(New Point(parent.Left + Display.DpiScaledPx(20), parent.Top + Display.DpiScaledPx(30)))
      If dialog.ShowDialog(Me) = DialogResult.OK Then
        MusicBeeMain.ReloadContentTabs(New ContentView(ContentLayout.Grid), True)
        MusicBeeMain.ReloadContentTabs(New ContentView(ContentLayout.List), True)
        MusicBeeMain.ReloadContentTabs(New ContentView(ContentLayout.Tree), True)
      End If
    End Using
  End Sub

  Private Sub tagsCategoriseGenresButton_Click(ByVal sender As Object, ByVal e As EventArgs)
    ' Positioned at a fixed, unscaled offset of 50 by 100 pixels from the owning form; the
    ' editor's result is not inspected here.
    Using dialog As GenreMappingEditor = New GenreMappingEditor(New Point(ParentForm.Left + 50, ParentForm.Top + 100))
      dialog.ShowDialog(Me)
    End Using
  End Sub

  Private Sub tagsHighlightingButton_Click(ByVal sender As Object, ByVal e As EventArgs)
    Using dialog As HighlightingRulesEditor = New HighlightingRulesEditor(New Point(ParentForm.Left + 50, ParentForm.Top + 100), True)
      dialog.ShowDialog(Me)
    End Using
  End Sub

  Private Sub autoTagLyricProvidersButton_Click(ByVal sender As Object, ByVal e As EventArgs)
    ' Marks the panel dirty and refreshes the shown list only when the provider dialog returns OK.
    If MetadataHelper.ConfigureLyricProviderList(ParentForm) = DialogResult.OK Then
      IsDirty = True
      autoTagLyricsProviders.Text = MetadataHelper.GetLyricsProviderList()
    End If
  End Sub

  Private Sub autoTagArtworkProvidersButton_Click(ByVal sender As Object, ByVal e As EventArgs)
    If ArtworkHelper.ConfigureArtworkProviderList(ParentForm) = DialogResult.OK Then
      autoTagArtworkProviders.Text = ArtworkHelper.GetArtworkProviderList()
    End If
  End Sub

  Private Sub artworkMinSizeCheck_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
    IsDirty = True
    ' Both size fields follow the single check box; their text is kept while disabled but ignored
    ' on save.
    artworkMinSize.Enabled = artworkMinSizeCheck.Checked
    artworkMaxSize.Enabled = artworkMinSizeCheck.Checked
  End Sub

  Private Sub autoTagMetadataProvidersButton_Click(ByVal sender As Object, ByVal e As EventArgs)
    If MetadataHelper.ConfigureMetadataProviderList(ParentForm) = DialogResult.OK Then
      autoTagMetadataProviders.Text = MetadataHelper.GetMetadataProviderList()
    End If
  End Sub

  Private Sub autoTagGenresCheck_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
    IsDirty = True
    autoTagGenreCount.Enabled = autoTagGenresCheck.Checked
  End Sub

  Private Sub autoTagGenreButton_Click(ByVal sender As Object, ByVal e As EventArgs)
    ' Opens at the mouse position, pre-filled with the current filter split on semicolons, with
    ' empty segments dropped.
    Using dialog As New ListSelector(MousePosition)
      dialog.Load(Localisation.GetTranslation("Sys.msg.GeIn", "Genre Inclusions"),
                Localisation.GetTranslation("Sys.msg.ealovtatbi", "enter a list of values that are to be included when retrieving genres from last.fm:"),
                False, TaggingSettings.AutoTag.GenreFilter.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries),
                -1, True, 0)
      If dialog.ShowDialog(Me) = DialogResult.OK Then
        ' Rebuilds the filter with a leading semicolon and a semicolon after every genre. For
        ' example, Rock and Jazz give ";Rock;Jazz;", and an empty list gives ";". The 8192 is only
        ' the initial capacity.
        Dim filterText As New System.Text.StringBuilder(";", 8192)
        For Each genre As String In dialog.Items
          filterText.Append(genre)
          filterText.Append(";"c)
        Next
        TaggingSettings.AutoTag.GenreFilter = filterText.ToString()
      End If
    End Using
  End Sub

  ''' <summary>
  ''' Shared by the lyrics and artwork download and save check boxes.
  ''' </summary>
  Private Sub control_CheckChanged(ByVal sender As Object, ByVal e As EventArgs)
    IsDirty = True
  End Sub

  ''' <summary>
  ''' Shared by the clipboard template box and the FreeDb server box; any text edit marks the panel
  ''' dirty.
  ''' </summary>
  Private Sub tags_TextChanged(ByVal sender As Object, ByVal e As Controls.TextChangedEventArgs)
    IsDirty = True
  End Sub
#End Region
End Class
