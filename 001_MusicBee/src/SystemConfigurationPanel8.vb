' Builds the tagging settings page, which covers MP3 tag format, ratings, timestamps, sixteen
' custom fields, album artwork and lyrics. The constructor lays out the controls, fills them from
' Settings.TaggingSettings and wires the handlers. UpdateConfiguration later writes the control
' state back, moves picture folders through MoveFolder, and rebuilds the artwork priority list.
' Handlers set IsDirty and show warnings, and isLoadCompleted keeps those warnings quiet while the
' constructor assigns initial values. Changes that need work elsewhere are reported through flags
' on the parent dialog: IsFilesReloadNeeded, IsCustomFieldsChanged and IsVirtualFieldsChanged.
Imports System.ComponentModel
Imports MusicBee.Controls

Partial Friend NotInheritable Class SystemConfigurationPanel8

    ''' <summary>
    ''' Owning dialog; it receives the change flags and supplies the screen position of the artwork
    ''' priority dialog.
    ''' </summary>
    Private ReadOnly parent As SystemConfigurationDialog
    ''' <summary>
    ''' An upper bound of 15 gives 16 boxes, one per custom field index 0 to 15; the same index is
    ''' used for CustomTagName and AssignedTagId.
    ''' </summary>
    Private ReadOnly tagsCustom(15) As TextBox
    ''' <summary>
    ''' Reused parser: UpdateConfiguration parses the template text into it and then stores a new
    ''' FileNamingConvention built from it.
    ''' </summary>
    Private ReadOnly namingTemplate As New Media.FileNamingConvention
    Private ReadOnly customTagsPanel As New Controls.Panel
    ''' <summary>
    ''' Paired by index with tagsCustom; item 0 of each combo is always the database-only entry.
    ''' </summary>
    Private tagsCustomSaveAs(15) As ComboBox
    ''' <summary>
    ''' Set only as the last step of the constructor, so handlers fired by initial value assignment
    ''' can tell they are not user edits.
    ''' </summary>
    Private isLoadCompleted As Boolean = False
    ''' <summary>
    ''' Limits the ID3v2.4 warning to once per panel instance.
    ''' </summary>
    Private id3v24WarningDisplayed As Boolean = False
    Private isTagFirstInitialised As Boolean = False
    ''' <summary>
    ''' Set when the template text is edited and cleared at the end of UpdateConfiguration; while it
    ''' is set, the priority dialog is refused.
    ''' </summary>
    Private isArtworkTemplateChanged As Boolean = False
    ''' <summary>
    ''' Resolved once at construction and used as item 0 of every save-as combo.
    ''' </summary>
    Private ReadOnly customTagsDefaultSaveTo As String = Localisation.GetTranslation("Sys.msg.stMdo", "Save to MusicBee database only")

    Public Sub New(ByVal parent As SystemConfigurationDialog)
        Me.parent = parent
        InitializeComponent()
        Localisation.SetTranslatedValues("Sys", Me.Controls)
        MyBase.ScaleToFont()
        Me.tagStorageHeader.Font = Fonts.Bold
        Me.customFieldsHeader.Font = Fonts.Bold
        Me.lyricsHeader.Font = Fonts.Bold
        Me.artworkHeader.Font = Fonts.Bold
        Me.tagStorageHeader.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        Me.lyricsHeader.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        Me.customFieldsHeader.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        Me.artworkHeader.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        ' register events
        AddHandler Me.tagsSaveMp3Tags.SelectedIndexChanged, AddressOf Me.tagsSaveMp3Tags_SelectedIndexChanged
        AddHandler Me.tagsSaveId3V1Tags.CheckedChanged, AddressOf Me.tagsSaveId3V1Tags_CheckedChanged
        AddHandler Me.tagsWavUtf8.CheckedChanged, AddressOf Me.tagsWavUtf8_CheckedChanged
        AddHandler Me.tagsPreserveTimestamp.Click, AddressOf Me.tagsPreserveTimestamp_Click
        AddHandler Me.tagsDefineButton.Click, AddressOf Me.tagsDefineButton_Click
        AddHandler Me.artworkPriorityButton.Click, AddressOf Me.artworkPriorityButton_Click
        AddHandler Me.artworkEmbeded.CheckedChanged, AddressOf Me.control_CheckChanged
        AddHandler Me.artworkCopyToFolder.Click, AddressOf Me.artworkCopyToFolder_Click
        AddHandler Me.artworkOrganisedLink2.CheckedChanged, AddressOf Me.artworkOrganisedLink_CheckedChanged
        AddHandler Me.artworkOrganisedLink.Click, AddressOf Me.artworkOrganisedLink_Click
        AddHandler Me.artworkNamingTemplate.TextChanged, AddressOf Me.artworkNamingTemplate_TextChanged

        ' Row pitch is the default text box height plus a 2 px gap; for example, a height of 20
        ' gives a pitch of 22, so 4 visible rows take 88 px and all 16 rows scroll over 352 px.
        Dim controlHeight As Integer = TextBox.DefaultHeight + 2
        Me.customTagsPanel.Bounds = New Rectangle(0, Me.tagCustomNameLabel.Bottom + 1, Me.Width - 16, 4 * controlHeight)
        Me.customTagsPanel.ShowBorders = False
        Me.customTagsPanel.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.customTagsPanel.AutoHideScrollBars = False
        Me.customTagsPanel.ScrollMouseWheelIncrement = controlHeight
        Me.customTagsPanel.TabStop = False
        Me.customTagsPanel.TabIndex = 100
        Me.Controls.Add(Me.customTagsPanel)
        Me.customTagsPanel.Initialise()
        ' The scroll height is set after Initialise and covers all 16 rows, while the panel itself
        ' shows only 4.
        Me.customTagsPanel.AutoScrollHeight = 16 * controlHeight
        ' Layout stays suspended while the 32 row controls are created, and resumes after both
        ' AddRange calls.
        Me.customTagsPanel.SuspendLayout()


        For i As Integer = 0 To 15
            Dim rowTop As Integer = i * controlHeight
            Dim customNameBox As New TextBox
            ' Row i sits at i times the pitch; the name box spans from the name label's left edge
            ' to 5 px short of the tag label column.
            customNameBox.Bounds = New Rectangle(Me.tagCustomNameLabel.Left, rowTop, Me.tagCustomTagLabel.Left - Me.tagCustomNameLabel.Left - 5, TextBox.DefaultHeight)
            ' Name boxes take even tab indexes and combos take the next odd one, so Tab moves
            ' across a row before moving down.
            customNameBox.TabIndex = i * 2
            customNameBox.Text = Settings.TaggingSettings.MetaData.CustomTagName(i)
            customNameBox.Initialise()
            Me.errorProvider.SetIconAlignment(customNameBox, ErrorIconAlignment.MiddleLeft)
            ' Validating keeps focus in a box whose text names a built-in field.
            AddHandler customNameBox.Validating, AddressOf Me.tagsCustomId_Validating
            Me.tagsCustom(i) = customNameBox

            Dim saveAsCombo As New ComboBox
            saveAsCombo.DropDownStyle = ComboBoxStyle.DropDownList
            saveAsCombo.MaxDropDownItems = 24
            saveAsCombo.MouseWheelMustBeFocused = True
            saveAsCombo.Bounds = New Rectangle(Me.tagCustomTagLabel.Left, rowTop, Display.GetFontScaledWidth(190), TextBox.DefaultHeight)
            saveAsCombo.TabIndex = customNameBox.TabIndex + 1
            saveAsCombo.Initialise()
            ' The selection is taken from the current AssignedTagId for this index.
            Me.PopulateCustomSaveAsControl(saveAsCombo, i)
            Me.tagsCustomSaveAs(i) = saveAsCombo
        Next
        Me.customTagsPanel.Controls.AddRange(Me.tagsCustom)
        Me.customTagsPanel.Controls.AddRange(Me.tagsCustomSaveAs)
        Me.customTagsPanel.ResumeLayout()
        ' The "custom N:" labels are not controls; they are drawn in Paint so they follow the
        ' scroll position.
        AddHandler Me.customTagsPanel.Paint, AddressOf Me.customTagsPanel_Paint


        ' artwork
        Me.artworkOrganisedLink.Colors = Settings.CurrentTheme.Colors.InputPanel
        ' The template box is placed 2 px up into the bottom of the link label.
        Me.artworkNamingTemplate.Top = Me.artworkOrganisedLink.Bottom - 2
        Me.artworkNamingTemplate.Initialise(NamingTemplateFlags.FileNamingTags)
        Me.artworkArtistPictureLocation.EnableSelectorButton(AddressOf Me.artworkArtistPictureLocation_Click)
        Me.artworkSoundtrackPictureLocation.EnableSelectorButton(AddressOf Me.artworkSoundtrackPictureLocation_Click)

        ' reposition controls as "save mp3 as" label is user translated
        Me.tagsSaveMp3Tags.Left = Me.tagsSaveMp3Label.Right + 6
        ' Both controls follow the translated label width, so the combo and the ID3v1 box move
        ' with it.
        Me.tagsSaveId3V1Tags.Left = Me.tagsSaveMp3Tags.Right + 8
        ' Item order is significant: indexes 0 to 3 are mapped to format and ASCII settings here
        ' and again in UpdateConfiguration.
        Me.tagsSaveMp3Tags.AddItems(New String() {"ID3v2.3", "ID3v2.3 (ascii only)", "ID3v2.4", "APEv2"})

        Me.tagsDefineButton.Font = Fonts.Small
        Me.tagsDefineButton.Top = Me.customTagsPanel.Bottom + Display.DpiScaledPx(3)

        ' reposition external file lyrics save - translation friendly
        Me.lyricsExternal.Left = Me.lyricsEmbeded.Right + 10
        ' If the external option would extend past the panel width, it wraps to a new line below
        ' the embedded option, one font height plus 3 px lower.
        If Me.lyricsExternal.Right > Me.Width Then
            Me.lyricsExternal.Location = New Point(Me.lyricsEmbeded.Left, Me.lyricsEmbeded.Top + Display.DefaultFontHeight + 3)
        End If

        ' Mapping: Ape2 selects 3, Id3V24 selects 2, and every other format selects 1 when
        ' ASCII-only is set, otherwise 0; the SelectedIndexChanged warning is not shown here
        ' because isLoadCompleted is still False.
        Select Case Settings.TaggingSettings.MetaData.SaveMp3AsFormat
            Case Media.TagFormat.Ape2
                Me.tagsSaveMp3Tags.SelectedIndex = 3
            Case Media.TagFormat.Id3V24
                Me.tagsSaveMp3Tags.SelectedIndex = 2
            Case Else
                If Settings.TaggingSettings.MetaData.SaveMp3AsAsciiOnly Then
                    Me.tagsSaveMp3Tags.SelectedIndex = 1
                Else
                    Me.tagsSaveMp3Tags.SelectedIndex = 0
                End If
        End Select


        Me.tagsSaveId3V1Tags.Checked = Settings.TaggingSettings.MetaData.SaveMp3AsId3v1
        ' Inverted setting: a checked box means the code page is not used for WAV tags.
        Me.tagsWavUtf8.Checked = Not Settings.TaggingSettings.MetaData.UseCodePageForWaveTags
        Me.tagsStoreRating.Checked = Settings.TaggingSettings.MetaData.StoreRatings
        Me.tagsCalcAlbumRating.Checked = Settings.TaggingSettings.MetaData.AutoCalcAlbumRatings
        Me.tagsCalcAlbumRatingExZero.Left = Me.tagsCalcAlbumRating.Right + 2
        Me.tagsCalcAlbumRatingExZero.Checked = Settings.TaggingSettings.MetaData.AutoCalcAlbumExZeroRating
        Me.tagsDisableHalfRatings.Checked = Settings.TaggingSettings.MetaData.DisableHalfRatings
        ' timestamp
        Me.tagsPreserveTimestamp.Checked = Settings.TaggingSettings.PreserveTimestamp

        ' Each artwork box mirrors one flag of the AlbumPictureLocations bitmask; for example,
        ' EmbedInFile Or FolderThumb checks the first two boxes and leaves the third clear.
        Me.artworkEmbeded.Checked = (Settings.TaggingSettings.Artwork.AlbumPictureLocations And Media.PictureLocations.EmbedInFile) = Media.PictureLocations.EmbedInFile
        Me.artworkCopyToFolder.Checked = (Settings.TaggingSettings.Artwork.AlbumPictureLocations And Media.PictureLocations.FolderThumb) = Media.PictureLocations.FolderThumb
        Me.artworkOrganisedLink2.Checked = (Settings.TaggingSettings.Artwork.AlbumPictureLocations And Media.PictureLocations.LinkToOrganisedCopy) = Media.PictureLocations.LinkToOrganisedCopy
        ' Sized for four rows of text, each one font height plus 2 scaled px, with 2 px extra.
        Me.artworkPriority.Height = (Display.DefaultFontHeight + Display.DpiScaledPx(2)) * 4 + 2
        Form.FitToPrompts(New Win32Control() {Me.artworkEmbeded, Me.artworkCopyToFolder}, New Win32Control() {Me.artworkPriorityLabel, Me.artworkPriority})
        ' The link label is indented 19 scaled px past its checkbox; clicking it toggles that
        ' checkbox.
        Me.artworkOrganisedLink.Left = Me.artworkOrganisedLink2.Left + Display.DpiScaledPx(19)
        Me.artworkNamingTemplate.Text = Settings.TaggingSettings.Artwork.NamingRules.ToString()
        Me.artworkArtistPictureLocation.Text = Settings.TaggingSettings.Artwork.ArtistPicturesLocation.ToString
        Me.artworkSoundtrackPictureLocation.Text = Settings.TaggingSettings.Artwork.SoundtrackPicturesLocation.ToString
        Me.PopulateArtworkPriorityList()
        Me.artworkPriorityButton.Font = Fonts.Small
        ' Right-aligned with the priority list and placed 4 scaled px below it.
        Me.artworkPriorityButton.Location = New Point(Me.artworkPriority.Right - Me.artworkPriorityButton.Width, Me.artworkPriority.Bottom + Display.DpiScaledPx(4))

        ' external file lyrics
        Select Case Settings.TaggingSettings.Lyrics.SaveToLocation
            ' Only FolderFile selects the external option; any other value selects embedded.
            Case LyricsLocations.FolderFile
                Me.lyricsExternal.Checked = True
            Case Else
                Me.lyricsEmbeded.Checked = True
        End Select

        ' From this point on, handlers treat changes as user edits.
        Me.isLoadCompleted = True
    End Sub

    ''' <summary>
    ''' Draws the "custom N:" label for each row, offset by the scroll position so it lines up with
    ''' the scrolled text boxes. The first row starts at minus the scroll offset plus 2 scaled px
    ''' plus 1, and each row adds the pitch. The loop stops once a row starts below the panel and
    ''' skips rows whose text would end above the top edge.
    ''' </summary>
    Private Sub customTagsPanel_Paint(sender As Object, e As PaintEventArgs)
        Dim rowTop As Integer = -Me.customTagsPanel.VerticalScrollPosition + Display.DpiScaledPx(2) + 1
        For i As Integer = 0 To 15
            If rowTop > Me.customTagsPanel.Height Then Exit For
            If rowTop + Display.DefaultFontHeight > 0 Then
                Settings.CurrentTheme.Colors.InputPanel.Default.DrawText(e.Graphics, Localisation.GetTranslation("Sys.msg.custom", "custom") + " " + CStr(i + 1) + ":", Fonts.Default, New Point(Display.GetFontScaledWidth(31), rowTop), TextPaddingStyle.Standard)
            End If
            rowTop += TextBox.DefaultHeight + 2
        Next i
    End Sub

    ''' <summary>
    ''' Copies every control back into Settings.TaggingSettings and raises the parent's flags where
    ''' other parts must react.
    ''' </summary>
    Public Overrides Sub UpdateConfiguration()
        Dim saveLyricsInTag As Boolean = True

        Settings.TaggingSettings.MetaData.SaveMp3AsId3v1 = Me.tagsSaveId3V1Tags.Checked
        ' Indexes 0 and 1 both store Id3v23 below; only this flag tells them apart.
        Settings.TaggingSettings.MetaData.SaveMp3AsAsciiOnly = Me.tagsSaveMp3Tags.SelectedIndex = 1
        Select Case tagsSaveMp3Tags.SelectedIndex
            Case 2
                Settings.TaggingSettings.MetaData.SaveMp3AsFormat = Media.TagFormat.Id3V24
            Case 3
                Settings.TaggingSettings.MetaData.SaveMp3AsFormat = Media.TagFormat.Ape2
            Case Else
                Settings.TaggingSettings.MetaData.SaveMp3AsFormat = Media.TagFormat.Id3v23
        End Select

        Settings.TaggingSettings.MetaData.UseCodePageForWaveTags = Not Me.tagsWavUtf8.Checked
        Settings.TaggingSettings.MetaData.StoreRatings = Me.tagsStoreRating.Checked
        ' The stored values are compared before they are overwritten, so the order inside this
        ' block matters. Either rating option changing asks for a file reload, but album ratings
        ' are reset only when the exclude-zero option changes.
        If Me.tagsCalcAlbumRating.Checked <> Settings.TaggingSettings.MetaData.AutoCalcAlbumRatings OrElse Me.tagsCalcAlbumRatingExZero.Checked <> Settings.TaggingSettings.MetaData.AutoCalcAlbumExZeroRating Then
            Me.parent.IsFilesReloadNeeded = True
            Settings.TaggingSettings.MetaData.AutoCalcAlbumRatings = Me.tagsCalcAlbumRating.Checked
            If Me.tagsCalcAlbumRatingExZero.Checked <> Settings.TaggingSettings.MetaData.AutoCalcAlbumExZeroRating Then
                Media.Library.Stats.ResetAlbumRatings()
                Settings.TaggingSettings.MetaData.AutoCalcAlbumExZeroRating = Me.tagsCalcAlbumRatingExZero.Checked
            End If
        End If
        Settings.TaggingSettings.MetaData.DisableHalfRatings = Me.tagsDisableHalfRatings.Checked

        ' timestamp
        Settings.TaggingSettings.PreserveTimestamp = Me.tagsPreserveTimestamp.Checked


        ' Display titles are pushed for all 16 fields on every save. CustomTagsVerison is
        ' incremented once if any name differs, so renaming three fields still adds only 1.
        Dim isNameChanged As Boolean = False
        For i As Integer = 0 To 15
            Media.Fields.SetCustomFieldDisplayTitle(i, Me.tagsCustom(i).Text)
            If Me.tagsCustom(i).Text <> Settings.TaggingSettings.MetaData.CustomTagName(i) Then
                isNameChanged = True
                Settings.TaggingSettings.MetaData.CustomTagName(i) = Me.tagsCustom(i).Text
            End If
            ' The save-as assignment is checked separately; only a real change in assignment
            ' raises IsCustomFieldsChanged.
            If Me.SaveCustomSaveAsControl(Me.tagsCustomSaveAs(i), i) Then Me.parent.IsCustomFieldsChanged = True
        Next
        If isNameChanged Then Media.File.Tagging.CustomTagsVerison += 1
        ' Runs after all 16 assignments are written, so it sees the complete set.
        Media.File.Tagging.CustomTags.ConfigureAssignedTags()

        ' Cleared and then rebuilt from the three boxes, so unchecking a box drops its flag.
        Settings.TaggingSettings.Artwork.AlbumPictureLocations = Media.PictureLocations.None
        If Me.artworkEmbeded.Checked Then Settings.TaggingSettings.Artwork.AlbumPictureLocations = Settings.TaggingSettings.Artwork.AlbumPictureLocations Or Media.PictureLocations.EmbedInFile
        If Me.artworkCopyToFolder.Checked Then Settings.TaggingSettings.Artwork.AlbumPictureLocations = Settings.TaggingSettings.Artwork.AlbumPictureLocations Or Media.PictureLocations.FolderThumb
        If Me.artworkOrganisedLink2.Checked Then Settings.TaggingSettings.Artwork.AlbumPictureLocations = Settings.TaggingSettings.Artwork.AlbumPictureLocations Or Media.PictureLocations.LinkToOrganisedCopy

        ' The old rule string is captured before it is replaced, so ScanFilter entries equal to it
        ' (ignoring case) can be rewritten to the new rule string; the priority list is then
        ' refreshed to show them.
        Dim oldRule As String = Settings.TaggingSettings.Artwork.NamingRules.ToString(True)
        Me.namingTemplate.Parse(Me.artworkNamingTemplate.Text)
        Settings.TaggingSettings.Artwork.NamingRules = New Media.FileNamingConvention(Me.namingTemplate, True)
        For i As Integer = 0 To Settings.TaggingSettings.Artwork.ScanFilter.Length - 1
            If String.Compare(Settings.TaggingSettings.Artwork.ScanFilter(i), oldRule, StringComparison.OrdinalIgnoreCase) = 0 Then
                Settings.TaggingSettings.Artwork.ScanFilter(i) = Settings.TaggingSettings.Artwork.NamingRules.ToString(True)
            End If
        Next
        Me.PopulateArtworkPriorityList()

        If String.Compare(Me.artworkArtistPictureLocation.Text, CStr(Settings.TaggingSettings.Artwork.ArtistPicturesLocation), StringComparison.OrdinalIgnoreCase) <> 0 Then
            ' The contents are moved and the cached thumb links reset before the new location is
            ' stored, which happens only once the old folder is gone.
            Me.MoveFolder(Settings.TaggingSettings.Artwork.ArtistPicturesLocation, Me.artworkArtistPictureLocation.Text)
            Media.ArtistManager.ThumbCache.ResetUserThumbLinks()
            If Not Win32.NativeIO.Directory.Exists(Settings.TaggingSettings.Artwork.ArtistPicturesLocation) Then
                Settings.TaggingSettings.Artwork.ArtistPicturesLocation = New FolderLocation(Me.artworkArtistPictureLocation.Text)
            End If
        End If
        ' Same move-then-store pattern as the artist location, without the thumb cache reset.
        If Me.artworkSoundtrackPictureLocation.Text <> Settings.TaggingSettings.Artwork.SoundtrackPicturesLocation Then
            Me.MoveFolder(Settings.TaggingSettings.Artwork.SoundtrackPicturesLocation, Me.artworkSoundtrackPictureLocation.Text)
            If Not Win32.NativeIO.Directory.Exists(Settings.TaggingSettings.Artwork.SoundtrackPicturesLocation) Then
                Settings.TaggingSettings.Artwork.SoundtrackPicturesLocation = New FolderLocation(Me.artworkSoundtrackPictureLocation.Text)
            End If
        End If

        ' With saveLyricsInTag fixed at True, this stores FolderFile exactly when the external
        ' option is checked.
        If saveLyricsInTag = Me.lyricsExternal.Checked Then
            Settings.TaggingSettings.Lyrics.SaveToLocation = LyricsLocations.FolderFile
        Else
            Settings.TaggingSettings.Lyrics.SaveToLocation = LyricsLocations.EmbedInFile
        End If

        ' Cleared after the template is saved, so the priority button works again.
        Me.isArtworkTemplateChanged = False
    End Sub

    ''' <summary>
    ''' Rebuilds the list as numbered entries such as "1. rule" from ScanFilter in order; an empty
    ''' filter array leaves the list empty.
    ''' </summary>
    Private Sub PopulateArtworkPriorityList()
        Me.artworkPriority.BeginUpdate()
        Me.artworkPriority.Clear()
        For i As Integer = 0 To Settings.TaggingSettings.Artwork.ScanFilter.Length - 1
            Me.artworkPriority.AddItem(CStr(i + 1) & ". " + Settings.TaggingSettings.Artwork.ScanFilter(i))
        Next i
        Me.artworkPriority.EndUpdate()
    End Sub

    ''' <summary>
    ''' Item 0 is the database-only entry, followed by each TagMapping in order. With no assigned
    ''' tag id the first item is selected; otherwise the selection is made by Text against the
    ''' items' display text.
    ''' </summary>
    Private Sub PopulateCustomSaveAsControl(ByVal customSaveAs As ComboBox, ByVal index As Integer)
        customSaveAs.BeginUpdate()
        customSaveAs.Clear()
        customSaveAs.AddItem(Me.customTagsDefaultSaveTo)
        For Each tag As Media.CustomTagMapping In Media.File.Tagging.CustomTags.TagMapping
            customSaveAs.AddItem(tag)
        Next
        customSaveAs.EndUpdate()

        If Media.File.Tagging.CustomTags.AssignedTagId(index) Is Nothing Then
            customSaveAs.SelectedIndex = 0
        Else
            customSaveAs.Text = Media.File.Tagging.CustomTags.AssignedTagId(index)
        End If
    End Sub

    ''' <summary>
    ''' Only the top level of the source is walked: files first, then whole subfolders, then the
    ''' source folder is removed. If the source does not exist, only the target is created. Any
    ''' exception is discarded, and the caller stores the new path only if the source is gone.
    ''' </summary>
    Private Sub MoveFolder(fromPath As FolderLocation, toPath As FolderLocation)
        Try
            If Not Win32.NativeIO.Directory.Exists(toPath) Then
                Win32.NativeIO.Directory.Create(toPath, False)
            End If
            If Win32.NativeIO.Directory.Exists(fromPath) Then
                ' Files keep their own names under the target folder; subfolders are then moved
                ' whole, and the source is deleted last.
                For Each file As Url In Win32.NativeIO.Directory.GetUrls(fromPath, "*.*", Win32.DirectorySearchOption.TopDirectoryOnly, True)
                    Win32.NativeIO.File.Move(file, FileLocation.BuildUrl(toPath, file.Filename), False)
                Next
                For Each folder As FolderLocation In Win32.NativeIO.Directory.GetDirectoryNames(fromPath, Nothing, Win32.DirectorySearchOption.TopDirectoryOnly, True)
                    Win32.NativeIO.Directory.Move(folder, FolderLocation.BuildPath(toPath, folder.Name), False)
                Next
                Win32.NativeIO.Directory.Delete(fromPath, False, False)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the stored assignment changes. For example, index 0 with an existing
    ''' id clears it and returns True; index 0 with none returns False; any other selection returns
    ''' False if it matches the current id, and otherwise stores the text and returns True.
    ''' </summary>
    Private Function SaveCustomSaveAsControl(ByVal customSaveAs As ComboBox, ByVal index As Integer) As Boolean
        Dim result As Boolean = False

        Dim currentTagId As String = Media.File.Tagging.CustomTags.AssignedTagId(index)

        If customSaveAs.SelectedIndex = 0 Then ' save to db only
            If currentTagId IsNot Nothing Then
                result = True
                Media.File.Tagging.CustomTags.AssignedTagId(index) = Nothing
            End If
        Else
            If currentTagId = customSaveAs.Text Then Return False
            result = True
            Media.File.Tagging.CustomTags.AssignedTagId(index) = customSaveAs.Text
        End If

        Return result
    End Function

    Private Sub tagsSaveMp3Tags_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.IsDirty = True
        ' The warning appears only for item 2 (ID3v2.4), only after loading, and at most once per
        ' panel.
        If Me.isLoadCompleted AndAlso Me.tagsSaveMp3Tags.SelectedIndex = 2 AndAlso Not Me.id3v24WarningDisplayed Then
            Me.id3v24WarningDisplayed = True
            ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Sys.msg.WNampsIt(W", "WARNING: Not all music players support ID3v2.4 tags (eg. Windows Media Player)"))
        End If
    End Sub
    Private Sub tagsSaveId3V1Tags_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.IsDirty = True
    End Sub
    Private Sub tagsWavUtf8_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.IsDirty = True
        ' Shown on every toggle after loading, because existing WAV entries keep their old tag
        ' reading until they are rescanned.
        If Me.isLoadCompleted Then ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Sys.msg.Ywntra.fal", "You will need to rescan any .WAV files already loaded into the library. In the computer section of the left navigator, right click/ Rescan Files"))
    End Sub
    Private Sub tagsPreserveTimestamp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.IsDirty = True
        ' The checkbox is compared with the stored setting, so the warning appears only when
        ' switching on an option that is currently off in settings.
        If Not Settings.TaggingSettings.PreserveTimestamp AndAlso Me.tagsPreserveTimestamp.Checked Then
            ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Sys.msg.WNriysymtw", "WARNING: Not recommended if you synchronise your music tracks with a device - preserving the file timestamp will interfere with the synchronisation process"))
        End If
    End Sub

    ''' <summary>
    ''' Clears any previous error first. Non-empty text that parses as a known field and is not one
    ''' of the custom tags (GetTagIndex returns -1) is rejected, and e.Cancel keeps focus in the
    ''' box. Empty or unparseable text is accepted.
    ''' </summary>
    Private Sub tagsCustomId_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        Dim ctrl As TextBox = DirectCast(sender, TextBox)
        Me.errorProvider.SetError(ctrl, "")
        Dim code As Media.TagCode = Nothing
        If ctrl.Text.Length > 0 AndAlso Media.Fields.TryParse(ctrl.Text, code) AndAlso Media.File.Tagging.CustomTags.GetTagIndex(code) = -1 Then
            e.Cancel = True
            Me.errorProvider.SetError(ctrl, Localisation.GetTranslation("cTag.msg.Ttniakctai", "That tag name is a known tag already implemented in MusicBee - please choose another name"))
        End If
    End Sub

    Private Sub tagsDefineButton_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' On OK, the names and combos for all 16 rows are reloaded from settings, which the editor
        ' may have changed; Cancel returns with nothing touched.
        Using dialog As New CustomTagEditor(New Point(Me.ParentForm.Left + 50, Me.ParentForm.Top + 100))
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return

            For i As Integer = 0 To 15
                Me.tagsCustom(i).Text = Settings.TaggingSettings.MetaData.CustomTagName(i)
                Me.PopulateCustomSaveAsControl(Me.tagsCustomSaveAs(i), i)
            Next

            If dialog.IsDirty Then Me.IsDirty = True
            ' These assignments replace the parent's flags with the editor's values rather than
            ' combining them.
            Me.parent.IsCustomFieldsChanged = dialog.IsCustomFieldsChanged
            Me.parent.IsVirtualFieldsChanged = dialog.IsVirtualFieldsChanged
        End Using
    End Sub

    Private Sub artworkPriorityButton_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' ScanFilter still holds the old template until UpdateConfiguration runs, so the priority
        ' dialog is refused while an edit is unsaved.
        If Me.isArtworkTemplateChanged Then
            ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Sys.msg.Cpsnsbfcc", "The preferences need to be saved first"))
            Return
        End If

        Using dialog As New ArtworkPriorityDialog(New Point(Me.parent.Left + 100, Me.parent.Top + 50))
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                Me.PopulateArtworkPriorityList()
            End If
        End Using
    End Sub

    Private Sub control_CheckChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.IsDirty = True
    End Sub

    Private Sub artworkCopyToFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.IsDirty = True
        If Me.artworkCopyToFolder.Checked Then
            ' Runs only when the box is being checked. If FolderThumb is not among the retrieval
            ' scan locations, the user is told the file will not be shown; otherwise the overwrite
            ' warning is shown.
            If Array.IndexOf(Media.AlbumArtworkManager.ScanLocation, Media.PictureLocations.FolderThumb) = -1 Then
                ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Sys.msg.Folwarn", "Folder.jpg has not been enabled in the artwork retrieval settings so will not be displayed"))
            Else
                ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Main.msg.WMPwarn", "WARNING: When using Windows Media Player, your folder.jpg files can be overwritten with low resolution artwork without notification"))
            End If
        End If
    End Sub

    Private Sub artworkOrganisedLink_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        Me.IsDirty = True
    End Sub

    Private Sub artworkOrganisedLink_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Toggling the checkbox raises its CheckedChanged handler, which marks the page dirty.
        Me.artworkOrganisedLink2.Checked = Not Me.artworkOrganisedLink2.Checked
    End Sub

    Private Sub artworkNamingTemplate_TextChanged(ByVal sender As Object, ByVal e As Controls.TextChangedEventArgs)
        ' The guard stops the constructor's initial Text assignment from marking the page dirty or
        ' blocking the priority dialog.
        If Me.isLoadCompleted Then
            Me.IsDirty = True
            Me.isArtworkTemplateChanged = True
        End If
    End Sub

    Private Sub artworkArtistPictureLocation_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' If a location is stored but missing, it is recreated along with a "Thumb" subfolder
        ' before the browser opens; an empty stored location is left alone.
        If Not Settings.TaggingSettings.Artwork.ArtistPicturesLocation.IsEmpty AndAlso Not Win32.NativeIO.Directory.Exists(Settings.TaggingSettings.Artwork.ArtistPicturesLocation) Then
            Win32.NativeIO.Directory.Create(FolderLocation.BuildPath(Settings.TaggingSettings.Artwork.ArtistPicturesLocation, "Thumb"), True)
        End If
        Using dialog As New System.Windows.Forms.FolderBrowserDialog
            dialog.Description = Localisation.GetTranslation("Sys.msg.Charploc", "Change artist picture location:")
            dialog.SelectedPath = Me.artworkArtistPictureLocation.Text
            dialog.ShowNewFolderButton = True
            ' Only OK changes the text and the dirty state; the folder itself is moved later, in
            ' UpdateConfiguration.
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                Me.IsDirty = True
                Me.artworkArtistPictureLocation.Text = dialog.SelectedPath
            End If
        End Using
    End Sub
    Private Sub artworkSoundtrackPictureLocation_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Same as the artist location, but without creating a subfolder.
        If Not Settings.TaggingSettings.Artwork.SoundtrackPicturesLocation.IsEmpty AndAlso Not Win32.NativeIO.Directory.Exists(Settings.TaggingSettings.Artwork.SoundtrackPicturesLocation) Then
            Win32.NativeIO.Directory.Create(Settings.TaggingSettings.Artwork.SoundtrackPicturesLocation, True)
        End If
        Using dialog As New System.Windows.Forms.FolderBrowserDialog
            dialog.Description = Localisation.GetTranslation("Sys.msg.Chstploc", "Change soundtrack pictures location:")
            dialog.SelectedPath = Me.artworkSoundtrackPictureLocation.Text
            dialog.ShowNewFolderButton = True
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                Me.IsDirty = True
                Me.artworkSoundtrackPictureLocation.Text = dialog.SelectedPath
            End If
        End Using
    End Sub
End Class
