' Edits the sync options of one device. LoadControls copies an OrganiserSettings object into the
' controls, and the change handlers write each control back into that same _settings object as the
' user edits. SaveSettingsFromControls finalises the artwork and selection values and, when asked,
' hands _settings to the device and to its registry entry. Two background threads read _settings:
' RefreshSourceCount totals what the chosen sources would sync, and StartPreview asks the device
' for its pending transfers; both pass their results to the UI thread through Program.InvokeOnUi.
' A tab list switches between five option pages and a sixth slot that shows either the preview
' grid or the transfer status panel.
Imports System.Threading

Partial Class DeviceSyncPanel

    ''' <summary>
    ''' Raised on the UI thread when a preview run has filled PreviewGrid, so listeners can read the
    ''' new totals.
    ''' </summary>
    Public Event Changed As EventHandler

    ''' <summary>
    ''' Stays False while LoadControls fills the controls and becomes True at its end.
    ''' RefreshSourceCount, TargetFolderCombo_TextChanged, PathsRadio_CheckedChanged,
    ''' LibraryFilterCombo_ItemCheck, the PLA warning and the sync-state reset in
    ''' MusicPathText_Validated all check it, so the handlers fired during loading have no side
    ''' effects.
    ''' </summary>
    Private _isLoaded As Boolean
    ''' <summary>
    ''' Copies of PlaylistsCheck and PodcastsCheck, taken on the UI thread just before a count
    ''' thread starts, so the worker never reads those controls.
    ''' </summary>
    Private _countPlaylists As Boolean
    Private _countPodcasts As Boolean
    ''' <summary>
    ''' The device whose options are edited. Music, audiobook and video folders come from it, while
    ''' the podcast folder and the managed-device target folder come from _sourceDevice;
    ''' TargetFolderCombo_TextChanged updates the target folder of both together.
    ''' </summary>
    Private _device As SyncDevice
    Private _sourceDevice As SyncDevice
    ''' <summary>
    ''' Shared state: the UI handlers write it and the count and preview threads read it.
    ''' </summary>
    Private _settings As OrganiserSettings
    ''' <summary>
    ''' Kept so a status panel created later by TabList_SelectedIndexChanged can still be shown the
    ''' request passed to ShowSyncStatus.
    ''' </summary>
    Private _syncRequest As TrackEditRequest
    Private _lastTabIndex As Integer
    Private ReadOnly _tabList As ObjectListControl
    ''' <summary>
    ''' Option pages indexed by tab positions 0 to 4; position 5 is never looked up here because it
    ''' holds the preview or status view.
    ''' </summary>
    Private ReadOnly _tabPages As ScrollHost()
    Private ReadOnly _statusLabel As TextLabel
    Private ReadOnly _excludedLabel As TextLabel
    Private _transferPanel As TransferPanel
    Private ReadOnly _titleColumn As GridControlBase.ListColumn
    Private ReadOnly _pathColumn As GridControlBase.ListColumn
    Private ReadOnly _actionColumn As GridControlBase.ListColumn
    Private ReadOnly _sizeColumn As GridControlBase.ListColumn
    Private ReadOnly _bytesColumn As GridControlBase.ListColumn
    Private _isManagedDevice As Boolean
    Private _supportsPla As Boolean
    ''' <summary>
    ''' Set whenever FormatCombo gets a selection; UpdateFormatLabels and
    ''' ConvertAllRadio_CheckedChanged read its Codec only while PresetCombo is enabled.
    ''' </summary>
    Private _selectedFormat As TrackInfo
    ''' <summary>
    ''' Position in FormatCombo of the saved codec (or of MP3 when the saved codec is Unknown).
    ''' ConvertFormatCheck_CheckedChanged restores this selection when conversion is turned back on.
    ''' </summary>
    Private _formatIndex As Integer
    ''' <summary>
    ''' Position in PresetCombo of the preset matching _settings.StorageKind, or -1 when none
    ''' matches.
    ''' </summary>
    Private _presetIndex As Integer
    Private _countThread As Thread
    Private _previewThread As Thread
    ''' <summary>
    ''' Reset to 0 by StartPreview and then passed to TransferEntry.BuildEntries; SummaryPanel_Paint
    ''' shows it as the transfer size.
    ''' </summary>
    Private _transferBytes As Long
    Private _freeSpace As Long
    ''' <summary>
    ''' Long.MinValue means unknown: StartPreview sets it before the worker runs, and it stays that
    ''' way if the worker fails first. A positive value is space the sync uses, and a negative value
    ''' is space it frees.
    ''' </summary>
    Private _requiredBytes As Long
    ''' <summary>
    ''' Decides whether tab 5 shows the preview grid (True) or the transfer status panel (False).
    ''' </summary>
    Private _showingPreview As Boolean
    ''' <summary>
    ''' Path texts remembered by LoadControls so PathsRadio_CheckedChanged can restore them when the
    ''' user switches back to custom paths.
    ''' </summary>
    Private _musicPathText As String
    Private _audiobookPathText As String
    Private _videoPathText As String
    Private _podcastPathText As String
    Private ReadOnly _separatorColor As Color
    ''' <summary>
    ''' Default podcast naming pattern. LoadControls uses it when _settings.PodcastPattern is
    ''' Nothing, and PodcastPathText_Validated compares against it to decide whether to store
    ''' Nothing.
    ''' </summary>
    Private ReadOnly _podcastPattern As String
    ''' <summary>
    ''' SelectAllButton_Click compares the button text with this to know which way to toggle, so the
    ''' button must only ever show these two strings.
    ''' </summary>
    Private Shared ReadOnly SelectAllText As String = Localiser.GetText("Sys.btn.85BA4697", "Select All")
    Private Shared ReadOnly SelectNoneText As String = Localiser.GetText("Sys.btn.8FB0A6DC", "Select None")

    ''' <summary>
    ''' Does nothing until tab 5 has created the status panel.
    ''' </summary>
    Public Sub ReleaseTransferSession()
        If _transferPanel IsNot Nothing Then
            _transferPanel.ReleaseSession()
        End If
    End Sub

    Private Sub LoadControls()
        ' Values are pushed into the controls before _isLoaded becomes True, so the handlers this
        ' triggers do not start counts, reset sync state or show warnings.
        IncludeArtworkCheck.Checked = _settings.IncludeArtwork
        ' Only MTP devices get the PLA playlist format, which changes the order of
        ' PlaylistFormatCombo below.
        _supportsPla = _device._deviceKind = DeviceKind.Mtp
        ' For drive-based iPod sync, the artwork check stays enabled only if the drive supports at
        ' least one of folder, embedded or linked art, and both preview checks are disabled when
        ' the drive has no preview support.
        If _device.IsIPodSync() AndAlso _device._deviceKind = DeviceKind.Drive Then
            Dim driveSettings As PluginHost2.ResultKind = DirectCast(CObj(_device), DriveFileSource).Settings
            IncludeArtworkCheck.EnabledFlag = driveSettings.SupportsFolderArt OrElse driveSettings.SupportsEmbeddedArt OrElse driveSettings.SupportsLinkedArt
            If Not driveSettings.SupportsPreview Then
                ShowPreviewCheck.SetEnabled(False)
                PreviewDetailsCheck.SetEnabled(False)
            End If
        End If
        ShowPreviewCheck.Checked = _settings.ShowPreview
        PreviewDetailsCheck.Checked = _settings.ShowPreviewDetails
        ' Preview details only make sense with the preview itself on, so the details check follows
        ' the preview check here and in ShowPreviewCheck_CheckedChanged.
        PreviewDetailsCheck.EnabledFlag = ShowPreviewCheck.Checked
        ErrorProvider1.SetIconAlignment(PlaylistFolderText, ErrorIconAlignment.MiddleLeft)
        ErrorProvider1.SetIconAlignment(ArtworkSizeLabel, ErrorIconAlignment.MiddleRight)
        OptionsScrollHost._themeSet.RenderHelper.BorderColor = BarImageRenderer.SkinColors.PanelTheme.RenderHelper.BorderColor
        OptionsScrollHost._themeSet.RenderHelper.BackColor = TargetFolderLabel._themeSet.RenderHelper.BackColor
        OptionsScrollHost.Colors.ScrollBarScheme = BarImageRenderer.SkinColors.ContentTheme.TextTheme.RenderHelper
        ' One scheme object is shared by all five section headers, so they share the same back and
        ' accent colors.
        Dim headerScheme As New ColorScheme()
        headerScheme.BackColor = OptionsScrollHost._themeSet.RenderHelper.BackColor
        headerScheme.AccentColor = BarImageRenderer.SkinColors.PanelTheme.HighlightScheme.AccentColor
        SourcesHeaderLabel._themeSet.RenderHelper = headerScheme
        SourcesHeaderLabel.Font = Fonts.BoldFont
        FormatHeaderLabel._themeSet.RenderHelper = headerScheme
        FormatHeaderLabel.Font = Fonts.BoldFont
        PlaylistsHeaderLabel._themeSet.RenderHelper = headerScheme
        PlaylistsHeaderLabel.Font = Fonts.BoldFont
        ArtworkHeaderLabel._themeSet.RenderHelper = headerScheme
        ArtworkHeaderLabel.Font = Fonts.BoldFont
        LyricsHeaderLabel._themeSet.RenderHelper = headerScheme
        LyricsHeaderLabel.Font = Fonts.BoldFont
        FormBase.AlignControls(New TooltipControl() {ArtworkPathLabel}, New TooltipControl() {ArtworkPathText})
        ' Lists only wave-compatible formats, plus any format whose codec matches the saved one.
        ' _formatIndex ends on the last match for the saved codec, or on MP3 when the saved codec
        ' is Unknown. For example, with Unknown saved and MP3 added as the third item,
        ' _formatIndex is 2. If nothing matches, it keeps its earlier value.
        FormatCombo.BeginUpdate()
        FormatCombo.ClearItems()
        Dim sourceFormat As AudioFormat = _settings.SourceKind
        For Each trackFormat As TrackInfo In TagReader.Formats
            If trackFormat.IsWaveCompatible() OrElse trackFormat.Codec = sourceFormat Then
                FormatCombo.AddItem(trackFormat)
                If trackFormat.Codec = sourceFormat OrElse (sourceFormat = AudioFormat.Unknown AndAlso trackFormat.Codec = AudioFormat.Mp3) Then
                    _formatIndex = FormatCombo.ItemCount() - 1
                End If
            End If
        Next
        FormatCombo.EndUpdate()
        ' Unknown means no conversion, so the check is cleared and nothing is selected. Otherwise
        ' the stored position is selected, and the combo's selection handler then fills
        ' PresetCombo.
        If sourceFormat = AudioFormat.Unknown Then
            ConvertFormatCheck.Checked = False
            FormatCombo.SelectedIndex = -1
        Else
            ConvertFormatCheck.Checked = True
            FormatCombo.SelectedIndex = _formatIndex
        End If
        ' The order here is what the Select Case further down and
        ' PlaylistFormatCombo_SelectedIndexChanged rely on. With PLA the items are M3U, M3U8,
        ' M3U(#EXT), PLA, WPL, Don't Save (0 to 5). Without PLA they are M3U, M3U8, M3U(#EXT),
        ' M3U(ascii), ASX, WPL, Don't Save (0 to 6).
        PlaylistFormatCombo.BeginUpdate()
        PlaylistFormatCombo.AddItem("M3U")
        PlaylistFormatCombo.AddItem("M3U8")
        PlaylistFormatCombo.AddItem("M3U(#EXT)")
        If _supportsPla Then
            PlaylistFormatCombo.AddItem("PLA")
            PlaylistFolderText.Button.EnabledFlag = False
            PathSeparatorLabel.SetEnabled(False)
            PathSeparatorText.SetEnabled(False)
        Else
            PlaylistFormatCombo.AddItem("M3U(ascii)")
            PlaylistFormatCombo.AddItem("ASX")
        End If
        PlaylistFormatCombo.AddItem("WPL")
        PlaylistFormatCombo.AddItem(Localiser.GetText("Sys.msg.DontSave", "Don't Save"))
        PlaylistFormatCombo.EndUpdate()
        RefreshSourceCount()
        ' Lays the two grouping radios out in a row to the right of GroupBySourceCheck, with
        ' 5-pixel gaps.
        TrackSourceRadio.LeftEdge = GroupBySourceCheck.RightEdge + 5
        AlbumSourceRadio.LeftEdge = TrackSourceRadio.RightEdge + 5
        FormBase.AlignControls(New TooltipControl() {TargetFolderLabel, MusicPathLabel, AudiobookPathLabel, VideoPathLabel, PodcastPathLabel}, New TooltipControl() {TargetFolderCombo, MusicPathText, AudiobookPathText, VideoPathText, PodcastPathText})
        UpdateFormatLabels()
        ' Three radios come from two flags: OverwriteExisting takes priority over CopyFiles, and
        ' with neither set the convert-all radio is chosen.
        If _settings.OverwriteExisting Then
            OverwriteRadio.Selected = True
        ElseIf _settings.CopyFiles Then
            CopyFilesRadio.Selected = True
        Else
            ConvertAllRadio.Selected = True
        End If
        ExceptFilesCheck.Checked = _settings.DeleteSource
        BitrateText.Text = _settings.ExceptBitrate.ToString()
        AllowFolderChangesCheck.Checked = Not _settings.IsFolderLocked
        UpdateTagsCheck.Checked = _settings.UpdateTags
        ' A tag code of 0 turns artist sorting off. Only the Artist code selects ArtistTagRadio;
        ' any other code, 0 included, leaves the sort-artist radio selected, though with the check
        ' cleared it is disabled.
        Dim artistTag As MusicBee.Media.TagCode = _settings.ArtistTagSource
        ArtistSortCheck.Checked = artistTag <> 0
        SortArtistTagRadio.Selected = Not (artistTag = MusicBee.Media.TagCode.Artist)
        ArtistTagRadio.Selected = artistTag = MusicBee.Media.TagCode.Artist
        GenreCategoryCheck.Checked = _settings.GenreTagSource <> 0
        GroupBySourceCheck.Checked = _settings.GroupBySource
        TrackSourceRadio.Selected = _settings.SourceLevel = SourceKind.Track
        AlbumSourceRadio.Selected = _settings.SourceLevel = SourceKind.Album
        NoArtworkRadio.Selected = _settings.ArtworkMode = ArtworkSource2.None
        EmbedArtworkRadio.Selected = _settings.ArtworkMode = ArtworkSource2.EmbedInFile
        FolderThumbRadio.Selected = _settings.ArtworkMode = ArtworkSource2.FolderThumb
        LinkArtworkRadio.Selected = _settings.ArtworkMode = ArtworkSource2.LinkToOrganisedCopy
        DirectCast(ArtworkPathText, TextBoxControl).Text = CType(_settings.ArtworkPathPattern, NamingTemplate).ToString()
        ' An empty size means no resizing; the text box still gets 200 so a default is ready if
        ' resizing is turned on. Only the width is shown because SaveSettingsFromControls always
        ' stores square sizes.
        If _settings.ArtworkSize.IsEmpty Then
            ResizeArtworkCheck.Checked = False
            ArtworkSizeText.Text = "200"
        Else
            ResizeArtworkCheck.Checked = True
            ArtworkSizeText.Text = _settings.ArtworkSize.Width.ToString()
        End If
        KeepArtworkCheck.Checked = _settings.KeepArtwork
        Select Case _settings.LyricsLocation
            Case LyricsLocation.Embedded
                LyricsEmbedRadio.Selected = True
            Case LyricsLocation.SeparateFile
                LyricsFileRadio.Selected = True
            Case Else
                LyricsDefaultRadio.Selected = True
        End Select
        PlaylistFolderText.Text = CStr(_settings.PlaylistFolder)
        OverwritePlaylistsCheck.Checked = _settings.OverwritePlaylists
        CreateFoldersCheck.Checked = _settings.CreateFolders
        ' Maps the saved format to its position in the list built above. WPL is item 4 when PLA is
        ' in the list and item 5 when it is not. None always maps to the last item, which is Don't
        ' Save in both layouts.
        Select Case _settings.PlaylistFileFormat
            Case PlaylistFormat.M3uExtended
                PlaylistFormatCombo.SelectedIndex = 2
            Case PlaylistFormat.M3uAscii
                PlaylistFormatCombo.SelectedIndex = 3
            Case PlaylistFormat.Asx
                PlaylistFormatCombo.SelectedIndex = 4
            Case PlaylistFormat.Pla
                PlaylistFormatCombo.SelectedIndex = 3
            Case PlaylistFormat.Wpl
                PlaylistFormatCombo.SelectedIndex = If(_supportsPla, 4, 5)
            Case PlaylistFormat.None
                PlaylistFormatCombo.SelectedIndex = PlaylistFormatCombo.ItemCount() - 1
            Case PlaylistFormat.M3u8
                PlaylistFormatCombo.SelectedIndex = 1
            Case Else
                PlaylistFormatCombo.SelectedIndex = 0
        End Select
        PathSeparatorText.Text = _settings.PathSeparator
        RelativePathsCheck.Text = Localiser.GetText("Sys.ctl.3446BE8D", "use relative file paths")
        RelativePathsCheck.Checked = _settings.UseRelativePaths
        DefaultPathsRadio.Selected = _settings.UseDefaultPaths
        CustomPathsRadio.Selected = Not _settings.UseDefaultPaths
        ' Managed devices keep only the target folder, format and preview options. The path,
        ' grouping, tag, artwork, playlist and lyrics controls end up disabled; the path text
        ' boxes and artwork path are enabled first and then disabled again further down. The
        ' format section moves up 75 pixels and the artwork and lyrics headers move into the
        ' playlist section's place.
        If _isManagedDevice Then
            DirectCast(ArtworkPathText, TextBoxControl).EnabledFlag = False
            ArtworkPathText.Button.EnabledFlag = False
            EmbedArtworkRadio.EnabledFlag = False
            DirectCast(MusicPathText, TextBoxControl).EnabledFlag = True
            MusicPathText.Button.EnabledFlag = True
            DirectCast(ArtworkPathText, TextBoxControl).EnabledFlag = True
            ArtworkPathText.Button.EnabledFlag = True
            ' The only target folder offered is the source device's, and it is selected at
            ' TargetFolderCombo.SelectedIndex = 0.
            TargetFolderCombo.AddItem(_sourceDevice._targetFolder)
            MusicPathLabel.SetEnabled(False)
            MusicPathText.SetEnabled(False)
            AudiobookPathLabel.SetEnabled(False)
            AudiobookPathText.SetEnabled(False)
            VideoPathLabel.SetEnabled(False)
            VideoPathText.SetEnabled(False)
            PodcastPathLabel.SetEnabled(False)
            PodcastPathText.SetEnabled(False)
            GroupBySourceCheck.SetEnabled(False)
            TrackSourceRadio.SetEnabled(False)
            AlbumSourceRadio.SetEnabled(False)
            ArtistSortCheck.SetEnabled(False)
            GenreCategoryCheck.SetEnabled(False)
            AllowFolderChangesCheck.SetEnabled(False)
            UpdateTagsCheck.SetEnabled(False)
            ArtistTagRadio.SetEnabled(False)
            SortArtistTagRadio.SetEnabled(False)
            ArtworkHeaderLabel.SetEnabled(False)
            ArtworkPanel.SetEnabled(False)
            FormatHeaderLabel.TopEdge -= 75
            ConvertFormatCheck.TopEdge -= 75
            FormatLabel.TopEdge -= 75
            FormatCombo.TopEdge -= 75
            PresetCombo.TopEdge -= 75
            FormatOptionsPanel.TopEdge -= 75
            TargetFolderCombo.SelectedIndex = 0
            DirectCast(MusicPathText, TextBoxControl).EnabledFlag = False
            MusicPathText.Button.EnabledFlag = False
            DirectCast(PodcastPathText, TextBoxControl).EnabledFlag = False
            PodcastPathText.Button.EnabledFlag = False
            DirectCast(AudiobookPathText, TextBoxControl).EnabledFlag = False
            AudiobookPathText.Button.EnabledFlag = False
            DirectCast(VideoPathText, TextBoxControl).EnabledFlag = False
            VideoPathText.Button.EnabledFlag = False
            AllowFolderChangesCheck.EnabledFlag = False
            PlaylistsHeaderLabel.SetEnabled(False)
            PlaylistFolderLabel.SetEnabled(False)
            PlaylistFolderText.SetEnabled(False)
            PlaylistFolderText.Button.SetEnabled(False)
            RelativePathsCheck.SetEnabled(False)
            OverwritePlaylistsCheck.SetEnabled(False)
            CreateFoldersCheck.SetEnabled(False)
            PlaylistFormatLabel.SetEnabled(False)
            PlaylistFormatCombo.SetEnabled(False)
            PathSeparatorLabel.SetEnabled(False)
            PathSeparatorText.SetEnabled(False)
            ArtworkHeaderLabel.TopEdge = PlaylistsHeaderLabel.TopEdge
            ArtworkPanel.TopEdge = ArtworkHeaderLabel.BottomEdge + 6
            LyricsHeaderLabel.SetEnabled(False)
            LyricsPanel.SetEnabled(False)
            LyricsHeaderLabel.TopEdge = ArtworkPanel.TopEdge
            LyricsPanel.TopEdge = LyricsHeaderLabel.BottomEdge + 16
        Else
            ' MTP devices get an editable target folder, which TargetFolderCombo_TextChanged
            ' applies as the user types. Drive devices lose the playlist format options and
            ' lyrics, and the artwork section moves up to 25 pixels below the playlist folder box.
            Select Case _device._deviceKind
                Case DeviceKind.Mtp
                    TargetFolderCombo.DropDownStyle = ComboBoxStyle.DropDown
                    TargetFolderCombo.ApplyDropDownStyle()
                Case DeviceKind.Drive
                    OverwritePlaylistsCheck.SetEnabled(False)
                    CreateFoldersCheck.SetEnabled(False)
                    PlaylistFormatLabel.SetEnabled(False)
                    PlaylistFormatCombo.SetEnabled(False)
                    PathSeparatorLabel.SetEnabled(False)
                    PathSeparatorText.SetEnabled(False)
                    RelativePathsCheck.SetEnabled(False)
                    ArtworkHeaderLabel.TopEdge = DirectCast(PlaylistFolderText, ScrollHost).BottomEdge + 25
                    ArtworkPanel.TopEdge = ArtworkHeaderLabel.BottomEdge + 6
                    LyricsHeaderLabel.SetEnabled(False)
                    LyricsPanel.SetEnabled(False)
                    LyricsHeaderLabel.TopEdge = ArtworkPanel.TopEdge
                    LyricsPanel.TopEdge = LyricsHeaderLabel.BottomEdge + 16
            End Select
            ' The current target folder is added first if it is not one of the available folders,
            ' so the list always contains the text set at TargetFolderCombo.Text =
            ' targetFolder.ToString().
            Dim targetFolder As FolderPath = _device._targetFolder
            If Not _device._availableFolders.Contains(targetFolder) Then
                TargetFolderCombo.AddItem(targetFolder)
            End If
            For Each availableFolder As FolderPath In _device._availableFolders
                TargetFolderCombo.AddItem(availableFolder)
            Next
            TargetFolderCombo.Text = targetFolder.ToString()
            ' Each path text is the device's media folder relative to the target folder, followed
            ' by "*" when default paths are used or by the saved naming template otherwise. For
            ' example, a relative music folder of "Music\" with default paths gives "Music\*", the
            ' same text PathsRadio_CheckedChanged writes.
            DirectCast(MusicPathText, TextBoxControl).Text = _device.GetMusicFolder().GetRelativeTo(targetFolder) & If(_settings.UseDefaultPaths, "*", CType(_settings.MusicPattern, NamingTemplate).ToString())
            ' A saved podcast pattern of Nothing means the default pattern is shown. A leading
            ' backslash from the relative folder is removed for the podcast and audiobook texts.
            DirectCast(PodcastPathText, TextBoxControl).Text = _sourceDevice.GetPodcastFolder().GetRelativeTo(targetFolder) & If(_settings.UseDefaultPaths, "*", If(_settings.PodcastPattern Is Nothing, _podcastPattern, CType(_settings.PodcastPattern, NamingTemplate).ToString()))
            If DirectCast(PodcastPathText, TextBoxControl).Text.StartsWith("\") Then
                DirectCast(PodcastPathText, TextBoxControl).Text = DirectCast(PodcastPathText, TextBoxControl).Text.Substring(1)
            End If
            DirectCast(AudiobookPathText, TextBoxControl).Text = _device.GetAudiobookFolder().GetRelativeTo(targetFolder) & If(_settings.UseDefaultPaths, "*", CType(_settings.AudiobookPattern, NamingTemplate).ToString())
            If DirectCast(AudiobookPathText, TextBoxControl).Text.StartsWith("\") Then
                DirectCast(AudiobookPathText, TextBoxControl).Text = DirectCast(AudiobookPathText, TextBoxControl).Text.Substring(1)
            End If
            DirectCast(VideoPathText, TextBoxControl).Text = _device.GetVideoFolder().GetRelativeTo(targetFolder) & If(_settings.UseDefaultPaths, "*", CType(_settings.VideoPattern, NamingTemplate).ToString())
            LinkArtworkRadio.Text = Localiser.GetText("Dev.msg.cttsfatmf", "copy to the same folder as the music file")
        End If
        ' With custom paths, the texts just shown are remembered. With default paths, full custom
        ' templates are built from angle-bracketed tag names, so switching to custom shows a
        ' complete pattern and not "*".
        If Not _settings.UseDefaultPaths Then
            _musicPathText = DirectCast(MusicPathText, TextBoxControl).Text
            _audiobookPathText = DirectCast(AudiobookPathText, TextBoxControl).Text
            _videoPathText = DirectCast(VideoPathText, TextBoxControl).Text
            _podcastPathText = DirectCast(PodcastPathText, TextBoxControl).Text
        Else
            _musicPathText = "Music\<" & TagCache.GetTagName(MusicBee.Media.TagCode.AlbumArtist) & ">\<" & TagCache.GetTagName(MusicBee.Media.TagCode.Album) & ">\<" & TagCache.GetTagName(MusicBee.Media.TagCode.DiscAndTrackNo) & "> - <" & TagCache.GetTagName(MusicBee.Media.TagCode.Title) & ">"
            _audiobookPathText = "Audiobooks\<" & TagCache.GetTagName(MusicBee.Media.TagCode.Album) & "> - <" & TagCache.GetTagName(MusicBee.Media.TagCode.Artist) & ">\<" & TagCache.GetTagName(MusicBee.Media.TagCode.DiscAndTrackNo) & "> - <" & TagCache.GetTagName(MusicBee.Media.TagCode.Title) & ">"
            _videoPathText = "Video\<" & TagCache.GetTagName(MusicBee.Media.TagCode.Album) & ">\<" & TagCache.GetTagName(MusicBee.Media.TagCode.Title) & ">"
            _podcastPathText = "Podcasts\" & _podcastPattern
        End If
        ' Placed after the custom radio, with an 8-pixel gap.
        DefaultPathsRadio.LeftEdge = CustomPathsRadio.RightEdge + 8
        ' _isLoaded must be True before this call, because RefreshSourceCount does nothing while
        ' it is False; the earlier call in this method therefore has no effect.
        _isLoaded = True
        RefreshSourceCount()
    End Sub

    ''' <summary>
    ''' Saves the controls and pushes the result to the device and its registry entry, and always
    ''' reports True.
    ''' </summary>
    Public Overrides Function __n65d06add8a1d88026296d23c() As Boolean
        SaveSettingsFromControls(True)
        Return True
    End Function

    ''' <summary>
    ''' Called with False by ShowSyncStatus and StartPreview so the settings are current for the
    ''' worker and status view, and with True when the settings should also reach the device. It
    ''' marks the panel clean in both cases.
    ''' </summary>
    Public Sub SaveSettingsFromControls(saveToDevice As Boolean)
        Dim playlistIndex As Integer
        Dim podcastIndex As Integer
        Dim pattern As New PathPattern()
        ' Round-tripping through PathPattern writes the artwork path back in its parsed form.
        pattern.SetPath(ArtworkPathText.Text, False)
        _settings.ArtworkPathPattern = pattern
        ArtworkPathText.Text = _settings.ArtworkPathPattern.ToString()
        ' Stores a square size. Text that does not parse falls back to 200 by 200; for example
        ' "150" becomes 150 by 150.
        If Not ResizeArtworkCheck.Checked Then
            _settings.ArtworkSize = System.Drawing.Size.Empty
        Else
            Dim dimension As Integer
            If Not Integer.TryParse(ArtworkSizeText.Text, dimension) Then
                _settings.ArtworkSize = New System.Drawing.Size(200, 200)
            Else
                _settings.ArtworkSize = New System.Drawing.Size(dimension, dimension)
            End If
        End If
        ' When playlists are off or "all" is chosen, a per-item selection no longer applies, so
        ' the ticks and the saved list are both cleared. Podcasts are handled the same way below.
        If Not PlaylistsCheck.Checked OrElse AllPlaylistsRadio.Selected Then
            For playlistIndex = 0 To PlaylistsList.ItemCount() - 1
                PlaylistsList.SetItemChecked(playlistIndex, False)
            Next
            _settings.SelectedPlaylists.Clear()
        End If
        If Not PodcastsCheck.Checked OrElse AllPodcastsRadio.Selected Then
            For podcastIndex = 0 To PodcastsList.ItemCount() - 1
                PodcastsList.SetItemChecked(podcastIndex, False)
            Next
            _settings.SelectedPodcasts.Clear()
        End If
        ' Both the panel's device and the registry entry with the same id get _settings, so a
        ' later lookup through DeviceRegistry sees these options too.
        If saveToDevice Then
            _device._syncOptions = _settings
            Dim registeredDevice As SyncDevice = DeviceRegistry.FindItemByKey(_device._deviceId)
            If registeredDevice IsNot Nothing Then
                registeredDevice._syncOptions = _settings
            End If
        End If
        SetDirty(False)
    End Sub

    ''' <summary>
    ''' Saves without pushing to the device, then creates or renames the sixth tab as Sync Status
    ''' and selects it with _showingPreview False, so TabList_SelectedIndexChanged shows the status
    ''' panel.
    ''' </summary>
    Public Sub ShowSyncStatus(request As TrackEditRequest)
        StopPreview()
        _showingPreview = False
        SaveSettingsFromControls(False)
        ' Five items means only the option tabs exist yet; otherwise item 5 is reused from an
        ' earlier preview or status view.
        If _tabList.ItemCount() = 5 Then
            _tabList.AddItem(Localiser.GetText("Dev.msg.SyncStat", "Sync Status"))
        Else
            _tabList.SetItem(5, Localiser.GetText("Dev.msg.SyncStat", "Sync Status"))
        End If
        _syncRequest = request
        If _transferPanel IsNot Nothing Then
            _transferPanel.ShowJob(request)
        End If
        ' Clearing the selection first makes sure the assignment to 5 below raises a selection
        ' change even when tab 5 is already selected.
        If _tabList.SelectedIndex = 5 Then
            _tabList.SelectedIndex = -1
        End If
        _tabList.SelectedIndex = 5
    End Sub

    Public Function GetAnchorTop() As Integer
        Return ContentPanel.LeftEdge
    End Function

    Public Function GetAnchorBottom() As Integer
        Return ContentPanel.LeftEdge + PlaylistsList.RightEdge - 2
    End Function

    ''' <summary>
    ''' True only once the status panel has been created and reports an active job.
    ''' </summary>
    Public Function HasStatusView() As Boolean
        Return _transferPanel IsNot Nothing AndAlso _transferPanel.HasActiveJob()
    End Function

    ''' <summary>
    ''' Rebuilds the filter from scratch on each call: it starts at None, adds MusicLibrary with the
    ''' ticked filter names when the library is checked, then ORs in each other checked source. For
    ''' example, Library and Video checked with filter items 2 and 3 ticked gives MusicLibrary Or
    ''' Video with two names.
    ''' </summary>
    Private Sub UpdateSourceFilter()
        _settings.SourceFilter = LibraryFilter.None
        _settings.LibraryFilterNames.Clear()
        If LibraryCheck.Checked Then
            _settings.SourceFilter = LibraryFilter.MusicLibrary
            ' Starts at 1 because item 0 of LibraryFilterCombo is the entry that
            ' LibraryFilterCombo_ItemCheck keeps ticked when no real filter is chosen.
            For index As Integer = 1 To LibraryFilterCombo.ItemCount() - 1
                If LibraryFilterCombo.IsItemChecked(index) Then
                    _settings.LibraryFilterNames.Add(LibraryFilterCombo(index).ToString())
                End If
            Next
        End If
        If AudiobooksCheck.Checked Then
            _settings.SourceFilter = _settings.SourceFilter Or LibraryFilter.AudioBooks
        End If
        If VideoCheck.Checked Then
            _settings.SourceFilter = _settings.SourceFilter Or LibraryFilter.Video
        End If
        If FoldersCheck.Checked Then
            _settings.SourceFilter = _settings.SourceFilter Or LibraryFilter.Folder
        End If
    End Sub

    ''' <summary>
    ''' Any count still running is aborted so only the latest settings reach the labels. The worker
    ''' walks the sources in order (library, audiobooks, video, folders, playlists, podcasts) and
    ''' uses one path set so a file reached through several sources is counted once. An exception
    ''' inside the worker, including the abort, ends it without touching the labels.
    ''' </summary>
    Private Sub RefreshSourceCount()
        If _isLoaded Then
            If _countThread IsNot Nothing AndAlso _countThread.IsAlive Then
                _countThread.Abort()
            End If
            ' The check states are read here on the UI thread; the worker only reads these copies.
            _countPlaylists = PlaylistsCheck.Checked
            _countPodcasts = PodcastsCheck.Checked
            _countThread = New Thread(Sub()
                                          Try
                                              Dim statusText As String
                                              Dim excludedCount As Integer
                                              Dim totalDuration As Long = 0
                                              Dim totalSize As Double = 0
                                              Dim trackCount As Integer = 0
                                              excludedCount = 0
                                              ' Paths are compared with PathComparer2.Instance, so
                                              ' two paths that comparer treats as equal count as
                                              ' one file.
                                              Dim seen As New HashSet(Of FilePath2)(PathComparer2.Instance)
                                              If (_settings.SourceFilter And LibraryFilter.MusicLibrary) = LibraryFilter.MusicLibrary Then
                                                  Dim filterNames As New List(Of String)
                                                  ' With no filter names, one Nothing entry is added
                                                  ' so the loop runs once with a Nothing filter name
                                                  ' instead of not at all.
                                                  If _settings.LibraryFilterNames.Count = 0 Then
                                                      filterNames.Add(Nothing)
                                                  Else
                                                      filterNames.AddRange(_settings.LibraryFilterNames)
                                                  End If
                                                  For Each filterName As String In filterNames
                                                      For Each file As MediaFile In AppState.GetFilterFiles(AutoPlaylistStore.FindFilterByName(filterName), True)
                                                          ' The IsTickedOff test runs only for a path seen for
                                                          ' the first time. Files where it returns False go
                                                          ' into excludedCount, and the rest add to the track
                                                          ' count, the summed size and the duration in
                                                          ' milliseconds.
                                                          If seen.Add(file.Path) Then
                                                              If Not file.IsTickedOff() Then
                                                                  excludedCount += 1
                                                              Else
                                                                  trackCount += 1
                                                                  totalSize += file.GetScaledFileSize()
                                                                  totalDuration += file.GetDurationValue().Milliseconds
                                                              End If
                                                          End If
                                                      Next
                                                  Next
                                              End If
                                              If (_settings.SourceFilter And LibraryFilter.AudioBooks) = LibraryFilter.AudioBooks Then
                                                  ' Audiobook and video files are counted without the
                                                  ' seen test, but their paths are still added to the
                                                  ' set, so later folder, playlist and podcast passes
                                                  ' skip them.
                                                  For Each file As MediaFile In AppState.GetFilesByKind(MediaKind.Audiobook, False)
                                                      If Not file.IsTickedOff() Then
                                                          excludedCount += 1
                                                      Else
                                                          totalSize += file.GetScaledFileSize()
                                                          totalDuration += file.GetDurationValue().Milliseconds
                                                          trackCount += 1
                                                      End If
                                                      seen.Add(file.Path)
                                                  Next
                                              End If
                                              If (_settings.SourceFilter And LibraryFilter.Video) = LibraryFilter.Video Then
                                                  For Each file As MediaFile In AppState.GetFilesByKind(MediaKind.Video, False)
                                                      If Not file.IsTickedOff() Then
                                                          excludedCount += 1
                                                      Else
                                                          totalSize += file.GetScaledFileSize()
                                                          totalDuration += file.GetDurationValue().Milliseconds
                                                          trackCount += 1
                                                      End If
                                                      seen.Add(file.Path)
                                                  Next
                                              End If
                                              If (_settings.SourceFilter And LibraryFilter.Folder) = LibraryFilter.Folder Then
                                                  For Each sourceFolder As FolderPath In _settings.SourceFolders
                                                      ' Each source folder is searched recursively for
                                                      ' music files, and each new path is counted as in
                                                      ' the library pass.
                                                      For Each file As MediaFile In DeviceRegistry.EnumerateItems(sourceFolder, MediaKind.Music, FileServices.SearchOption.Recursive)
                                                          If seen.Add(file.Path) Then
                                                              If Not file.IsTickedOff() Then
                                                                  excludedCount += 1
                                                              Else
                                                                  trackCount += 1
                                                                  totalDuration += file.GetDurationValue().Milliseconds
                                                                  totalSize += file.GetScaledFileSize()
                                                              End If
                                                          End If
                                                      Next
                                                  Next
                                              End If
                                              If _countPlaylists Then
                                                  Dim playlists As List(Of PlaylistFile)
                                                  ' Selected playlists that can no longer be found are
                                                  ' left out without error.
                                                  If _settings.AllPlaylists Then
                                                      playlists = AppState.AppHost.GetAllPlaylists()
                                                  Else
                                                      playlists = New List(Of PlaylistFile)
                                                      For Each playlistPath As FilePath2 In _settings.SelectedPlaylists
                                                          Dim foundPlaylist As PlaylistFile = AppState.AppHost.FindPlaylist(playlistPath)
                                                          If foundPlaylist IsNot Nothing Then
                                                              playlists.Add(foundPlaylist)
                                                          End If
                                                      Next
                                                  End If
                                                  For Each playlist As PlaylistFile In playlists
                                                      For Each file As MediaFile In playlist.GetCachedTracks()
                                                          If seen.Add(file.Path) Then
                                                              If Not file.IsTickedOff() Then
                                                                  excludedCount += 1
                                                              Else
                                                                  trackCount += 1
                                                                  totalDuration += file.GetDurationValue().Milliseconds
                                                                  totalSize += file.GetScaledFileSize()
                                                              End If
                                                          End If
                                                      Next
                                                  Next
                                              End If
                                              If _countPodcasts Then
                                                  Dim feeds As List(Of PodcastFeed)
                                                  If _settings.AllPodcasts Then
                                                      feeds = SubscriptionManager.GetSubscriptionsSnapshot()
                                                  Else
                                                      feeds = New List(Of PodcastFeed)
                                                      For Each feedUrl As FilePath2 In _settings.SelectedPodcasts
                                                          Dim foundFeed As PodcastFeed = SubscriptionManager.FindByUrl(feedUrl)
                                                          If foundFeed IsNot Nothing Then
                                                              feeds.Add(foundFeed)
                                                          End If
                                                      Next
                                                  End If
                                                  For Each feed As PodcastFeed In feeds
                                                      For Each episode As PlaylistEntry In feed.Episodes
                                                          ' Only episodes for which IsUnresolved returns True
                                                          ' are considered. Played episodes are skipped only
                                                          ' while _settings.IsDirty is True, which
                                                          ' PodcastOptions_CheckedChanged sets from
                                                          ' ExcludePlayedCheck. Podcasts never add to
                                                          ' excludedCount.
                                                          If episode.IsUnresolved() Then
                                                              If Not episode.IsPlayed OrElse Not _settings.IsDirty Then
                                                                  If seen.Add(episode.Path) Then
                                                                      trackCount += 1
                                                                      totalDuration += episode.GetDurationValue().Milliseconds
                                                                      totalSize += episode.GetScaledFileSize()
                                                                  End If
                                                              End If
                                                          End If
                                                      Next
                                                  Next
                                              End If
                                              ' The duration and size are appended only when at
                                              ' least one track was counted, so an empty selection
                                              ' shows just the formatted zero count.
                                              statusText = TextUtilities.FormatCount(CountKind.Tracks, trackCount)
                                              If trackCount > 0 Then
                                                  statusText = statusText & ", " & Duration.Format(totalDuration, TimeFormat.Standard) & ", " & TextUtilities.FormatFileSize(totalSize)
                                              End If
                                              ' The labels belong to the UI thread, so the texts
                                              ' built by the worker are applied there.
                                              Program.InvokeOnUi(New MethodInvoker(Sub()
                                                                                       _statusLabel.Text = statusText
                                                                                       If excludedCount = 0 Then
                                                                                           _excludedLabel.SetEnabled(False)
                                                                                       Else
                                                                                           _excludedLabel.SetEnabled(True)
                                                                                           _excludedLabel.Text = Localiser.GetText("Dev.msg.exclud", "excluded:") & " " & TextUtilities.FormatCount(CountKind.Tracks, excludedCount) & " " & Localiser.GetText("Dev.msg.nottick", "(tracks not ticked)")
                                                                                       End If
                                                                                   End Sub))
                                          Catch ex As Exception
                                          End Try
                                      End Sub) With {.IsBackground = True}
            _countThread.Start()
        End If
    End Sub

    Private Sub OptionsScrollHost_MouseWheel(sender As Object, e As MouseEventArgs)
        ' Each wheel event moves by one line height, whatever the size of the wheel delta.
        If e.Delta > 0 Then
            OptionsScrollHost.VerticalScrollPosition -= DisplayScale.LineHeight
        Else
            OptionsScrollHost.VerticalScrollPosition += DisplayScale.LineHeight
        End If
    End Sub

    ''' <summary>
    ''' Draws a separator half a line height above the bottom edge of each section header, from x 6
    ''' to the width left after the scroll bar and an 8-pixel margin. The Sources and Format lines
    ''' are always drawn; the others only while their header is enabled, so sections LoadControls
    ''' disabled get no line.
    ''' </summary>
    Private Sub OptionsScrollHost_Paint(sender As Object, e As PaintEventArgs)
        Using separatorPen As New Pen(_separatorColor)
            Dim lineY As Integer = SourcesHeaderLabel.BottomEdge - DisplayScale.LineHeight \ 2
            e.Graphics.DrawLine(separatorPen, 6, lineY, OptionsScrollHost.ItemWidth - Settings.SkinSettings.ScaledVerticalScrollBarWidth() - 8, lineY)
            lineY = FormatHeaderLabel.BottomEdge - DisplayScale.LineHeight \ 2
            e.Graphics.DrawLine(separatorPen, 6, lineY, OptionsScrollHost.ItemWidth - Settings.SkinSettings.ScaledVerticalScrollBarWidth() - 8, lineY)
            If PlaylistsHeaderLabel.GetEnabled() Then
                lineY = PlaylistsHeaderLabel.BottomEdge - DisplayScale.LineHeight \ 2
                e.Graphics.DrawLine(separatorPen, 6, lineY, OptionsScrollHost.ItemWidth - Settings.SkinSettings.ScaledVerticalScrollBarWidth() - 8, lineY)
            End If
            If ArtworkHeaderLabel.GetEnabled() Then
                lineY = ArtworkHeaderLabel.BottomEdge - DisplayScale.LineHeight \ 2
                e.Graphics.DrawLine(separatorPen, 6, lineY, OptionsScrollHost.ItemWidth - Settings.SkinSettings.ScaledVerticalScrollBarWidth() - 8, lineY)
            End If
            If LyricsHeaderLabel.GetEnabled() Then
                lineY = LyricsHeaderLabel.BottomEdge - DisplayScale.LineHeight \ 2
                e.Graphics.DrawLine(separatorPen, 6, lineY, OptionsScrollHost.ItemWidth - Settings.SkinSettings.ScaledVerticalScrollBarWidth() - 8, lineY)
            End If
        End Using
    End Sub

    Private Sub LibraryCheck_CheckedChanged(sender As Object, e As EventArgs)
        LibraryAllRadio.EnabledFlag = LibraryCheck.Checked
        LibraryFilterRadio.EnabledFlag = LibraryCheck.Checked
        LibraryFilterCombo.EnabledFlag = LibraryCheck.Checked
    End Sub

    ''' <summary>
    ''' FilterLibrary is True only when the library source is on and the filter radio, rather than
    ''' the all radio, is chosen.
    ''' </summary>
    Private Sub LibraryOption_Changed(sender As Object, e As EventArgs)
        UpdateSourceFilter()
        _settings.FilterLibrary = LibraryCheck.Checked AndAlso LibraryFilterRadio.Selected
        RefreshSourceCount()
    End Sub

    Private Sub LibraryFilterRadio_CheckedChanged(sender As Object, e As EventArgs)
        _settings.FilterLibrary = LibraryCheck.Checked AndAlso LibraryFilterRadio.Selected
        RefreshSourceCount()
    End Sub

    Private Sub AudiobooksCheck_CheckedChanged(sender As Object, e As EventArgs)
        UpdateSourceFilter()
        RefreshSourceCount()
    End Sub

    Private Sub VideoCheck_CheckedChanged(sender As Object, e As EventArgs)
        UpdateSourceFilter()
        RefreshSourceCount()
    End Sub

    ''' <summary>
    ''' Unchecking drops every source folder. Checking with no folders adds the default library
    ''' folder, so the folder source never starts empty.
    ''' </summary>
    Private Sub FoldersCheck_CheckedChanged(sender As Object, e As EventArgs)
        If Not FoldersCheck.Checked Then
            _settings.SourceFolders.ClearAll()
        ElseIf _settings.SourceFolders.GetFolderCount() = 0 Then
            Dim defaultFolder As New FolderPath(CStr(AppState.GetDefaultFolder(MediaKind.Library)))
            FoldersText.Text = defaultFolder.ToString()
            _settings.SourceFolders.AddFolder(defaultFolder)
        End If
        FoldersText.EnabledFlag = FoldersCheck.Checked
        FoldersText.Button.EnabledFlag = FoldersCheck.Checked
        UpdateSourceFilter()
        RefreshSourceCount()
    End Sub

    ''' <summary>
    ''' Ticks FoldersCheck first, so its handler has already put in the default folder when none was
    ''' set. The dialog opens 402 pixels left of the panel's right edge and 100 pixels below its
    ''' top.
    ''' </summary>
    Private Sub FoldersText_ButtonClick(sender As Object, e As EventArgs)
        FoldersCheck.Checked = True
        Using folderDialog As New NetworkShareForm(Program.MainWindow, New Point(Me.Left + Me.Width - 382 - 20, Me.Top + 100), Localiser.GetText("Dev.msg.ChFo", "Choose Folders..."), Localiser.GetText("Dev.msg.Sfcmftbs", "Select folders containing music files to be synchronised"))
            folderDialog.LoadShares(_settings.SourceFolders, DialogMode.Folders)
            If folderDialog.ShowDialog() = DialogResult.OK Then
                SetDirty(True)
                FoldersText.Text = _settings.SourceFolders.ToString()
                ' If the user removed every folder, the panel falls back to the library alone: the
                ' library check is set, the folder button is disabled and the filter is reset to
                ' MusicLibrary.
                If _settings.SourceFolders.GetFolderCount() = 0 Then
                    LibraryCheck.Checked = True
                    FoldersText.Button.EnabledFlag = False
                    _settings.SourceFilter = LibraryFilter.MusicLibrary
                End If
                RefreshSourceCount()
            End If
        End Using
    End Sub

    Private Sub PlaylistsCheck_CheckedChanged(sender As Object, e As EventArgs)
        AllPlaylistsRadio.EnabledFlag = PlaylistsCheck.Checked
        SelectedPlaylistsRadio.EnabledFlag = PlaylistsCheck.Checked
        PlaylistsList.EnabledFlag = PlaylistsCheck.Checked
        ' The list items can be ticked only while playlists are on and the selected-playlists
        ' radio is chosen.
        PlaylistsList.ItemsEnabled = PlaylistsCheck.Checked AndAlso SelectedPlaylistsRadio.Selected
        PlaylistsList.RowHeight = DisplayScale.LineHeight + 4
        PlaylistsList.Invalidate(True)
    End Sub

    Private Sub AllPlaylistsRadio_CheckedChanged(sender As Object, e As EventArgs)
        _settings.AllPlaylists = PlaylistsCheck.Checked AndAlso AllPlaylistsRadio.Selected
        ' Select All only applies to the per-playlist list, so it is disabled while all playlists
        ' are synced.
        SelectAllButton.EnabledFlag = Not _settings.AllPlaylists
        RefreshSourceCount()
    End Sub

    ''' <summary>
    ''' e.NewValue is the state the item is moving to, so the playlist path is added when it becomes
    ''' checked and removed when it becomes unchecked.
    ''' </summary>
    Private Sub PlaylistsList_ItemCheck(sender As Object, e As ItemCheckEventArgs)
        Dim playlistPath As FilePath2 = DirectCast(PlaylistsList.GetItem(e.Index), PlaylistFile).GetPath()
        If e.NewValue <> CheckState.Unchecked Then
            _settings.SelectedPlaylists.Add(playlistPath)
        Else
            _settings.SelectedPlaylists.Remove(playlistPath)
        End If
        SetDirty(True)
        RefreshSourceCount()
    End Sub

    ''' <summary>
    ''' Toggles on the button text: when it reads Select All, every item is ticked and the saved
    ''' list becomes every playlist path, and the text changes to Select None; otherwise every item
    ''' is unticked and the list stays empty.
    ''' </summary>
    Private Sub SelectAllButton_Click(sender As Object, e As EventArgs)
        Dim selectAll As Boolean = SelectAllButton.Text = SelectAllText
        If Not selectAll Then
            SelectAllButton.Text = SelectAllText
        Else
            SelectAllButton.Text = SelectNoneText
        End If
        _settings.SelectedPlaylists.Clear()
        Dim selectedPaths As New List(Of FilePath2)
        For index As Integer = 0 To PlaylistsList.ItemCount() - 1
            PlaylistsList.SetItemChecked(index, selectAll)
            If selectAll Then
                selectedPaths.Add(DirectCast(PlaylistsList.GetItem(index), PlaylistFile).GetPath())
            End If
        Next
        If selectAll Then
            _settings.SelectedPlaylists = selectedPaths
        End If
        PlaylistsList.RefreshList()
        RefreshSourceCount()
    End Sub

    ''' <summary>
    ''' The exclude-played choice is stored in IsDirty, which the count thread reads when deciding
    ''' whether to skip played episodes.
    ''' </summary>
    Private Sub PodcastOptions_CheckedChanged(sender As Object, e As EventArgs)
        _settings.IsDirty = ExcludePlayedCheck.Checked
        _settings.DeletePlayed = DeletePlayedCheck.Checked
        RefreshSourceCount()
    End Sub

    Private Sub PodcastsCheck_CheckedChanged(sender As Object, e As EventArgs)
        AllPodcastsRadio.EnabledFlag = PodcastsCheck.Checked
        SelectedPodcastsRadio.EnabledFlag = PodcastsCheck.Checked
        PodcastsList.EnabledFlag = PodcastsCheck.Checked
        PodcastsList.ItemsEnabled = PodcastsCheck.Checked AndAlso SelectedPodcastsRadio.Selected
        PodcastsList.RowHeight = DisplayScale.LineHeight + 4
        PodcastsList.Invalidate(True)
    End Sub

    Private Sub AllPodcastsRadio_CheckedChanged(sender As Object, e As EventArgs)
        _settings.AllPodcasts = PodcastsCheck.Checked AndAlso AllPodcastsRadio.Selected
        RefreshSourceCount()
    End Sub

    Private Sub PodcastsList_ItemCheck(sender As Object, e As ItemCheckEventArgs)
        SetDirty(True)
        If e.NewValue = CheckState.Unchecked Then
            _settings.SelectedPodcasts.Remove(DirectCast(PodcastsList.GetItem(e.Index), PodcastFeed).FeedUrl)
        Else
            _settings.SelectedPodcasts.Add(DirectCast(PodcastsList.GetItem(e.Index), PodcastFeed).FeedUrl)
        End If
        RefreshSourceCount()
    End Sub

    Private Sub IncludeArtworkCheck_CheckedChanged(sender As Object, e As EventArgs)
        _settings.IncludeArtwork = IncludeArtworkCheck.Checked
    End Sub

    Private Sub ShowPreviewCheck_CheckedChanged(sender As Object, e As EventArgs)
        PreviewDetailsCheck.EnabledFlag = ShowPreviewCheck.Checked
        _settings.ShowPreview = ShowPreviewCheck.Checked
    End Sub

    Private Sub PreviewDetailsCheck_CheckedChanged(sender As Object, e As EventArgs)
        _settings.ShowPreviewDetails = PreviewDetailsCheck.Checked
    End Sub

    ''' <summary>
    ''' Only MTP devices take a typed target folder. The change applies to both device objects, and
    ''' an empty text is ignored so a half-cleared box does not set an empty folder.
    ''' </summary>
    Private Sub TargetFolderCombo_TextChanged(sender As Object, e As EventArgs)
        If _isLoaded AndAlso _device._deviceKind = DeviceKind.Mtp AndAlso TargetFolderCombo.Text.Length > 0 Then
            Dim targetFolder As New FolderPath(TargetFolderCombo.Text)
            _device._targetFolder = targetFolder
            _sourceDevice._targetFolder = targetFolder
        End If
    End Sub

    ''' <summary>
    ''' After loading, switching to default paths shows the "\*" placeholders, and switching to
    ''' custom restores the texts LoadControls remembered. Either way the device's sync state is
    ''' reset because its target paths have changed.
    ''' </summary>
    Private Sub PathsRadio_CheckedChanged(sender As Object, e As EventArgs)
        _settings.UseDefaultPaths = DefaultPathsRadio.Selected
        MusicPathText.Button.EnabledFlag = CustomPathsRadio.Selected
        AudiobookPathText.Button.EnabledFlag = CustomPathsRadio.Selected
        VideoPathText.Button.EnabledFlag = CustomPathsRadio.Selected
        PodcastPathText.Button.EnabledFlag = CustomPathsRadio.Selected
        If _isLoaded Then
            If DefaultPathsRadio.Selected Then
                MusicPathText.Text = "Music\*"
                AudiobookPathText.Text = "Audiobooks\*"
                VideoPathText.Text = "Video\*"
                PodcastPathText.Text = "Podcasts\*"
            ElseIf CustomPathsRadio.Selected Then
                MusicPathText.Text = _musicPathText
                AudiobookPathText.Text = _audiobookPathText
                VideoPathText.Text = _videoPathText
                PodcastPathText.Text = _podcastPathText
            End If
            _device.ResetSyncState()
        End If
    End Sub

    ''' <summary>
    ''' Item 0 stands for "no filter". It cannot be unticked directly because its new state is
    ''' forced to True, and ticking it unticks every other item. Changing any other item makes item
    ''' 0 ticked exactly when no other item remains ticked; for example, unticking item 1 while item
    ''' 2 is still ticked leaves item 0 unticked.
    ''' </summary>
    Private Sub LibraryFilterCombo_ItemCheck(sender As Object, e As ItemCheckEventArgs)
        If _isLoaded Then
            LibraryFilterCombo.SetItemChecked(e.Index, e.NewValue = CheckState.Checked OrElse e.Index = 0)
            Dim clearIndex As Integer
            Dim checkIndex As Integer
            Dim anyChecked As Boolean
            If e.Index = 0 Then
                For clearIndex = 1 To LibraryFilterCombo.ItemCount() - 1
                    LibraryFilterCombo.SetItemChecked(clearIndex, False)
                Next
            Else
                anyChecked = False
                For checkIndex = 1 To LibraryFilterCombo.ItemCount() - 1
                    If LibraryFilterCombo.IsItemChecked(checkIndex) Then
                        anyChecked = True
                    End If
                Next
                LibraryFilterCombo.SetItemChecked(0, Not anyChecked)
            End If
            LibraryFilterCombo.Redraw(True)
            SetDirty(True)
            UpdateSourceFilter()
            RefreshSourceCount()
        End If
    End Sub

    ''' <summary>
    ''' With default paths, the trailing "\*" (two characters) is cut off before parsing, so
    ''' "Music\*" parses as "Music". The folder is always stored, but the naming pattern is stored
    ''' only for custom paths; default paths get an empty pattern. Managed devices ignore these
    ''' edits.
    ''' </summary>
    Private Sub MusicPathText_Validated(sender As Object, e As TrackChangedEventArgs)
        If Not _isManagedDevice Then
            Dim pattern As New PathPattern()
            If Not DefaultPathsRadio.Selected OrElse Not MusicPathText.Text.EndsWith("\*") Then
                pattern.SetPath("", MusicPathText.Text, False)
            Else
                pattern.SetPath("", MusicPathText.Text.Substring(0, MusicPathText.Text.Length - 2), False)
            End If
            pattern.StripLeadingEmptyParts()
            _settings.MusicFolder = pattern.Folder
            If DefaultPathsRadio.Selected Then
                _settings.MusicPattern = New PathPattern()
            Else
                _settings.MusicPattern = pattern
            End If
            If _isLoaded Then
                _device.ResetSyncState()
            End If
        End If
    End Sub

    Private Sub PodcastPathText_Validated(sender As Object, e As TrackChangedEventArgs)
        If Not _isManagedDevice Then
            Dim pattern As New PathPattern()
            If Not DefaultPathsRadio.Selected OrElse Not PodcastPathText.Text.EndsWith("\*") Then
                pattern.SetPath("", PodcastPathText.Text, False)
            Else
                pattern.SetPath("", PodcastPathText.Text.Substring(0, PodcastPathText.Text.Length - 2), False)
            End If
            pattern.StripLeadingEmptyParts()
            ' The podcast folder is stored relative to the music folder when it starts with it,
            ' and otherwise rooted at "\". For example, with MusicFolder "Music" and a pattern
            ' folder of "Music\Podcasts", the stored folder is "\Podcasts".
            If Not pattern.Folder.Path.StartsWith(CStr(_settings.MusicFolder), StringComparison.OrdinalIgnoreCase) Then
                _settings.PodcastFolder = FolderPath.Combine("\", CStr(pattern.Folder))
            Else
                _settings.PodcastFolder = CType(pattern.Folder.Path.Substring(_settings.MusicFolder.Path.Length), FolderPath)
            End If
            If DefaultPathsRadio.Selected Then
                _settings.PodcastPattern = New PathPattern()
            ElseIf PodcastPathText.Text.EndsWith(_podcastPattern, StringComparison.OrdinalIgnoreCase) AndAlso PodcastPathText.Text.LastIndexOf(">"c, PodcastPathText.Text.Length - _podcastPattern.Length) = -1 Then
                _settings.PodcastPattern = Nothing
            Else
                _settings.PodcastPattern = pattern
            End If
        End If
    End Sub

    Private Sub AudiobookPathText_Validated(sender As Object, e As TrackChangedEventArgs)
        If Not _isManagedDevice Then
            Dim pattern As New PathPattern()
            If Not DefaultPathsRadio.Selected OrElse Not AudiobookPathText.Text.EndsWith("\*") Then
                pattern.SetPath("", AudiobookPathText.Text, False)
            Else
                pattern.SetPath("", AudiobookPathText.Text.Substring(0, AudiobookPathText.Text.Length - 2), False)
            End If
            pattern.StripLeadingEmptyParts()
            ' Uses the same relative-to-music-folder rule as the podcast folder.
            If Not pattern.Folder.Path.StartsWith(CStr(_settings.MusicFolder), StringComparison.OrdinalIgnoreCase) Then
                _settings.AudiobookFolder = FolderPath.Combine("\", CStr(pattern.Folder))
            Else
                _settings.AudiobookFolder = CType(pattern.Folder.Path.Substring(_settings.MusicFolder.Path.Length), FolderPath)
            End If
            If DefaultPathsRadio.Selected Then
                _settings.AudiobookPattern = New PathPattern()
            Else
                _settings.AudiobookPattern = pattern
            End If
        End If
    End Sub

    Private Sub VideoPathText_Validated(sender As Object, e As TrackChangedEventArgs)
        If Not _isManagedDevice Then
            Dim pattern As New PathPattern()
            If Not DefaultPathsRadio.Selected OrElse Not VideoPathText.Text.EndsWith("\*") Then
                pattern.SetPath("", VideoPathText.Text, False)
            Else
                pattern.SetPath("", VideoPathText.Text.Substring(0, VideoPathText.Text.Length - 2), False)
            End If
            pattern.StripLeadingEmptyParts()
            ' Unlike the podcast and audiobook folders, the video folder is stored as parsed, not
            ' made relative to the music folder.
            _settings.VideoFolder = pattern.Folder
            If DefaultPathsRadio.Selected Then
                _settings.VideoPattern = New PathPattern()
            Else
                _settings.VideoPattern = pattern
            End If
        End If
    End Sub

    Private Sub ConvertFormatCheck_CheckedChanged(sender As Object, e As EventArgs)
        ' Clearing the selection makes FormatCombo_SelectedIndexChanged set SourceKind back to
        ' Unknown, which is how "no conversion" is saved. Turning it back on reselects
        ' _formatIndex.
        If Not ConvertFormatCheck.Checked Then
            FormatCombo.EnabledFlag = False
            PresetCombo.EnabledFlag = False
            ExceptFilesCheck.EnabledFlag = False
            BitrateText.EnabledFlag = False
            BitrateLabel.EnabledFlag = False
            FormatCombo.SelectedIndex = -1
            FormatOptionsPanel.EnabledFlag = False
        Else
            FormatCombo.EnabledFlag = True
            PresetCombo.EnabledFlag = True
            ' The except-files and bitrate controls only apply when every file is converted.
            ExceptFilesCheck.EnabledFlag = ConvertAllRadio.Selected
            BitrateText.EnabledFlag = ConvertAllRadio.Selected AndAlso ExceptFilesCheck.Checked
            BitrateLabel.EnabledFlag = BitrateText.EnabledFlag
            FormatOptionsPanel.EnabledFlag = True
            FormatCombo.SelectedIndex = _formatIndex
        End If
    End Sub

    ''' <summary>
    ''' Refills PresetCombo from the chosen format's presets and selects the one matching the saved
    ''' StorageKind. If none matches, it selects the last Portable preset, or item 0 when there is
    ''' none. For example, presets [A, Portable, B] with no match select item 1.
    ''' </summary>
    Private Sub FormatCombo_SelectedIndexChanged(sender As Object, e As EventArgs)
        If FormatCombo.SelectedIndex = -1 Then
            PresetCombo.ClearItems()
            _settings.SourceKind = AudioFormat.Unknown
        Else
            _selectedFormat = DirectCast(FormatCombo.SelectedItem, TrackInfo)
            _presetIndex = -1
            Dim portableIndex As Integer = 0
            PresetCombo.BeginUpdate()
            PresetCombo.ClearItems()
            For index As Integer = 0 To _selectedFormat.Tags.Count - 1
                Dim item As AlbumTrack = _selectedFormat.Tags(index)
                PresetCombo.AddItem(item)
                If item.Preset = EncodingPreset.Portable Then
                    portableIndex = index
                End If
                If item.Preset = _settings.StorageKind Then
                    _presetIndex = index
                End If
            Next
            If _presetIndex = -1 Then
                PresetCombo.SelectedIndex = portableIndex
            Else
                PresetCombo.SelectedIndex = _presetIndex
            End If
            PresetCombo.EndUpdate()
            _settings.SourceKind = _selectedFormat.Codec
        End If
        UpdateFormatLabels()
    End Sub

    Private Sub PresetCombo_SelectedIndexChanged(sender As Object, e As EventArgs)
        _settings.StorageKind = DirectCast(PresetCombo.SelectedItem, AlbumTrack).Preset
    End Sub

    ''' <summary>
    ''' Uses "MP3" while PresetCombo is disabled, that is while conversion is off, and the chosen
    ''' codec name in upper case otherwise. Each control is then placed after the previous one, so
    ''' the layout follows the new text width.
    ''' </summary>
    Private Sub UpdateFormatLabels()
        Dim formatName As String
        If Not PresetCombo.EnabledFlag Then
            formatName = "MP3"
        Else
            formatName = _selectedFormat.Codec.ToString().ToUpper()
        End If
        ExceptFilesCheck.LeftEdge = ConvertAllRadio.RightEdge + 3
        ExceptFilesCheck.Text = String.Format(Localiser.GetText("Dev.msg.efw", "except {0} files with"), formatName)
        DirectCast(BitrateText, ScrollHost).LeftEdge = ExceptFilesCheck.RightEdge - 2
        BitrateLabel.LeftEdge = DirectCast(BitrateText, ScrollHost).RightEdge + 3
        If _device._deviceKind = DeviceKind.Converter Then
            CopyFilesRadio.Text = String.Format(Localiser.GetText("Dev.msg.ocfnafa", "only convert files not already formatted as {0}"), formatName)
        End If
    End Sub

    ''' <summary>
    ''' Selecting convert-all clears both the copy and overwrite flags. A re-encoding warning is
    ''' shown when conversion is on and files already in the target format are not excepted
    ''' (DeleteSource holds the except-files choice).
    ''' </summary>
    Private Sub ConvertAllRadio_CheckedChanged(sender As Object, e As EventArgs)
        If ConvertAllRadio.Selected Then
            _settings.CopyFiles = False
            _settings.OverwriteExisting = False
            Dim formatName As String
            If Not PresetCombo.EnabledFlag Then
                formatName = "MP3"
            Else
                formatName = _selectedFormat.Codec.ToString().ToUpper()
            End If
            If _settings.DeleteSource OrElse Not ConvertFormatCheck.Checked Then
                ErrorProvider1.SetError(ConvertAllRadio, "")
            Else
                ErrorProvider1.SetError(ConvertAllRadio, String.Format(Localiser.GetText("Dev.msg.Wywlsqbrf", "WARNING: you will loose sound quality by re-encoding {0} files - this option is intended only to minimise the size of a file"), formatName))
            End If
        Else
            ErrorProvider1.SetError(ConvertAllRadio, "")
        End If
        ExceptFilesCheck.EnabledFlag = ConvertAllRadio.Selected
        BitrateText.EnabledFlag = ConvertAllRadio.Selected AndAlso ExceptFilesCheck.Checked
        BitrateLabel.EnabledFlag = BitrateText.EnabledFlag
    End Sub

    ''' <summary>
    ''' Excepting files already in the target format removes the reason for the re-encoding warning,
    ''' so it is cleared here.
    ''' </summary>
    Private Sub ExceptFilesCheck_CheckedChanged(sender As Object, e As EventArgs)
        _settings.DeleteSource = ExceptFilesCheck.Checked
        If Not _settings.DeleteSource Then
            BitrateLabel.EnabledFlag = False
            BitrateText.EnabledFlag = False
        Else
            BitrateText.EnabledFlag = True
            BitrateLabel.EnabledFlag = True
            ErrorProvider1.SetError(ConvertAllRadio, "")
        End If
    End Sub

    Private Sub BitrateText_Validated(sender As Object, e As TrackChangedEventArgs)
        ' Only runs on a changed value. A parsed value is stored directly; text that does not
        ' parse stores 160.
        If e.IsChanged() AndAlso Not Integer.TryParse(BitrateText.Text, _settings.ExceptBitrate) Then
            _settings.ExceptBitrate = 160
        End If
    End Sub

    ''' <summary>
    ''' Each of the three radios sets both flags when it becomes selected and ignores being
    ''' deselected, because the newly selected radio writes both flags itself.
    ''' </summary>
    Private Sub CopyFilesRadio_CheckedChanged(sender As Object, e As EventArgs)
        If CopyFilesRadio.Selected Then
            _settings.CopyFiles = True
            _settings.OverwriteExisting = False
        End If
    End Sub

    Private Sub OverwriteRadio_CheckedChanged(sender As Object, e As EventArgs)
        If OverwriteRadio.Selected Then
            _settings.CopyFiles = False
            _settings.OverwriteExisting = True
        End If
    End Sub

    Private Sub AllowFolderChangesCheck_CheckedChanged(sender As Object, e As EventArgs)
        _settings.IsFolderLocked = Not AllowFolderChangesCheck.Checked
    End Sub

    Private Sub UpdateTagsCheck_CheckedChanged(sender As Object, e As EventArgs)
        _settings.UpdateTags = UpdateTagsCheck.Checked
    End Sub

    Private Sub ArtistSortOptions_CheckedChanged(sender As Object, e As EventArgs)
        ' Unchecked stores no tag; checked stores the sort-artist or artist tag according to the
        ' radio.
        _settings.ArtistTagSource = If(Not ArtistSortCheck.Checked, MusicBee.Media.TagCode.None, If(SortArtistTagRadio.Selected, MusicBee.Media.TagCode.SortArtist, MusicBee.Media.TagCode.Artist))
        SortArtistTagRadio.EnabledFlag = ArtistSortCheck.Checked
        ArtistTagRadio.EnabledFlag = ArtistSortCheck.Checked
    End Sub

    Private Sub GenreCategoryCheck_CheckedChanged(sender As Object, e As EventArgs)
        _settings.GenreTagSource = If(Not GenreCategoryCheck.Checked, MusicBee.Media.TagCode.None, MusicBee.Media.TagCode.GenreCategory)
    End Sub

    Private Sub GroupBySourceCheck_CheckedChanged(sender As Object, e As EventArgs)
        _settings.GroupBySource = GroupBySourceCheck.Checked
        AlbumSourceRadio.EnabledFlag = _settings.GroupBySource
        TrackSourceRadio.EnabledFlag = _settings.GroupBySource
    End Sub

    Private Sub TrackSourceRadio_CheckedChanged(sender As Object, e As EventArgs)
        If TrackSourceRadio.Selected Then
            _settings.SourceLevel = SourceKind.Track
        End If
    End Sub

    Private Sub AlbumSourceRadio_CheckedChanged(sender As Object, e As EventArgs)
        If AlbumSourceRadio.Selected Then
            _settings.SourceLevel = SourceKind.Album
        End If
    End Sub

    ''' <summary>
    ''' Shows a note when the combined folder is not usable on a registered device, telling the user
    ''' it will be created at the first sync. Validation is never cancelled, so focus can always
    ''' leave.
    ''' </summary>
    Private Sub PlaylistFolderText_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs)
        Dim playlistFolder As FolderPath = FolderPath.Combine(_device._targetFolder, PlaylistFolderText.Text.Trim())
        If playlistFolder.IsEmpty() OrElse Not _device.IsRegistered() Then
            ErrorProvider1.SetError(PlaylistFolderText, "")
        ElseIf Not _device.IsFolderUsable(playlistFolder) Then
            ErrorProvider1.SetError(PlaylistFolderText, Localiser.GetText("Dev.msg.Tfdneotdaw", "This folder does not exist on the device and will be created on the first synchronisation"))
        Else
            ErrorProvider1.SetError(PlaylistFolderText, "")
        End If
    End Sub

    Private Sub PlaylistFolderText_Validated(sender As Object, e As TrackChangedEventArgs)
        ' Stores the trimmed text as typed, relative to the target folder, not combined with it.
        _settings.PlaylistFolder = New FolderPath(PlaylistFolderText.Text.Trim())
    End Sub

    ''' <summary>
    ''' Opens at the current playlist folder, or at the target folder when that path does not exist.
    ''' It repeats until the user cancels, which changes nothing, or picks a folder whose owning
    ''' device's _nameFilter equals this device's id. The target folder prefix is then cut off by
    ''' length, so "X:\Sync\Playlists" under target "X:\Sync" becomes "\Playlists".
    ''' </summary>
    Private Sub PlaylistFolderText_ButtonClick(sender As Object, e As EventArgs)
        Using folderBrowser As New SpecialFolderBrowser()
            folderBrowser.SelectedFolder = CType(TempFiles.ResolveFile(_device._targetFolder, PlaylistFolderText.Text), FolderPath)
            If Not DeviceRegistry.PathExists(folderBrowser.SelectedFolder) Then
                folderBrowser.SelectedFolder = _device._targetFolder
            End If
            Dim selectedFolder As FolderPath
            Do
                If folderBrowser.ShowDialog(Me) <> DialogResult.OK Then
                    Return
                End If
                selectedFolder = New FolderPath(CStr(folderBrowser.SelectedFolder))
                Dim owningDevice As SyncDevice = DeviceRegistry.GetItemForPath(selectedFolder)
                If owningDevice IsNot Nothing AndAlso owningDevice._nameFilter = _device._deviceId Then
                    Exit Do
                End If
                MessageDialog.ShowError(Localiser.GetText("Dev.msg.Tsdfmblotd", "The selected destination folder must be located on the device"))
            Loop
            selectedFolder = CType(selectedFolder.Path.Substring(_device._targetFolder.Path.Length), FolderPath)
            _settings.PlaylistFolder = selectedFolder
            PlaylistFolderText.Text = selectedFolder.ToString()
            PlaylistFolderText.SelectionStart = PlaylistFolderText.Text.Length
            PlaylistFolderText.FocusControl()
        End Using
    End Sub

    Private Sub OverwritePlaylistsCheck_CheckedChanged(sender As Object, e As EventArgs)
        _settings.OverwritePlaylists = OverwritePlaylistsCheck.Checked
    End Sub

    Private Sub CreateFoldersCheck_CheckedChanged(sender As Object, e As EventArgs)
        _settings.CreateFolders = CreateFoldersCheck.Checked
    End Sub

    Private Sub PathSeparatorText_Validated(sender As Object, e As TrackChangedEventArgs)
        _settings.PathSeparator = PathSeparatorText.Text
    End Sub

    Private Sub RelativePathsCheck_CheckedChanged(sender As Object, e As EventArgs)
        _settings.UseRelativePaths = RelativePathsCheck.Checked
    End Sub

    ''' <summary>
    ''' Managed devices always use PLA. Otherwise the index is read against the two list layouts
    ''' built in LoadControls; items 3, 4 and 5 mean different formats depending on whether PLA is
    ''' offered.
    ''' </summary>
    Private Sub PlaylistFormatCombo_SelectedIndexChanged(sender As Object, e As EventArgs)
        If _isManagedDevice Then
            _settings.PlaylistFileFormat = PlaylistFormat.Pla
        Else
            Select Case PlaylistFormatCombo.SelectedIndex
                Case 1
                    _settings.PlaylistFileFormat = PlaylistFormat.M3u8
                Case 2
                    _settings.PlaylistFileFormat = PlaylistFormat.M3uExtended
                Case 3
                    If Not _supportsPla Then
                        _settings.PlaylistFileFormat = PlaylistFormat.M3uAscii
                    Else
                        ' The PLA warning is skipped during loading and for devices whose
                        ' _deleteAfterSync is set.
                        If _isLoaded AndAlso Not _device._deleteAfterSync Then
                            MessageDialog.ShowInformation(Localiser.GetText("Dev.msg.WTddnsPp", "WARNING: The device may not support PLA playlists"))
                        End If
                        _settings.PlaylistFileFormat = PlaylistFormat.Pla
                    End If
                Case 4
                    _settings.PlaylistFileFormat = If(_supportsPla, PlaylistFormat.Wpl, PlaylistFormat.Asx)
                Case 5
                    _settings.PlaylistFileFormat = If(_supportsPla, PlaylistFormat.None, PlaylistFormat.Wpl)
                Case 6
                    _settings.PlaylistFileFormat = PlaylistFormat.None
                Case Else
                    _settings.PlaylistFileFormat = PlaylistFormat.M3u
            End Select
        End If
        ' PLA playlists cannot use relative paths here, so the option is disabled and cleared.
        RelativePathsCheck.EnabledFlag = Not (_settings.PlaylistFileFormat = PlaylistFormat.Pla)
        If Not RelativePathsCheck.EnabledFlag Then
            RelativePathsCheck.Checked = False
        End If
    End Sub

    Private Sub NoArtworkRadio_CheckedChanged(sender As Object, e As EventArgs)
        If NoArtworkRadio.Selected Then
            _settings.ArtworkMode = ArtworkSource2.None
        End If
        ' Resize options only matter when some artwork is written, so they are disabled with
        ' no-artwork selected.
        Dim hasArtwork As Boolean = Not NoArtworkRadio.Selected
        ResizeArtworkCheck.EnabledFlag = hasArtwork
        ArtworkSizeText.EnabledFlag = hasArtwork
        ArtworkSizeLabel.EnabledFlag = hasArtwork
    End Sub

    Private Sub EmbedArtworkRadio_CheckedChanged(sender As Object, e As EventArgs)
        If EmbedArtworkRadio.Selected Then
            ' Embedded and folder-thumb artwork take no path, so the artwork path box and its
            ' button are disabled; only the linked mode enables them.
            DirectCast(ArtworkPathText, TextBoxControl).EnabledFlag = False
            ArtworkPathText.Button.EnabledFlag = False
            _settings.ArtworkMode = ArtworkSource2.EmbedInFile
        End If
    End Sub

    Private Sub FolderThumbRadio_CheckedChanged(sender As Object, e As EventArgs)
        If FolderThumbRadio.Selected Then
            DirectCast(ArtworkPathText, TextBoxControl).EnabledFlag = False
            ArtworkPathText.Button.EnabledFlag = False
            _settings.ArtworkMode = ArtworkSource2.FolderThumb
        End If
    End Sub

    Private Sub LinkArtworkRadio_CheckedChanged(sender As Object, e As EventArgs)
        If LinkArtworkRadio.Selected Then
            DirectCast(ArtworkPathText, TextBoxControl).EnabledFlag = True
            ArtworkPathText.Button.EnabledFlag = True
            _settings.ArtworkMode = ArtworkSource2.LinkToOrganisedCopy
        End If
    End Sub

    ''' <summary>
    ''' Swallows typed backslashes in every text box sharing this handler.
    ''' </summary>
    Private Sub PathText_KeyPress(sender As Object, e As KeyPressEventArgs)
        If e.KeyChar = "\"c Then
            e.Handled = True
        End If
    End Sub

    Private Sub ResizeArtworkCheck_CheckedChanged(sender As Object, e As EventArgs)
        ArtworkSizeText.EnabledFlag = ResizeArtworkCheck.Checked AndAlso Not NoArtworkRadio.Selected
        ArtworkSizeLabel.EnabledFlag = ArtworkSizeText.EnabledFlag
    End Sub

    ''' <summary>
    ''' Text that is not a number cancels validation and shows an error. Registered managed devices
    ''' also require an exact square match with one of _device._imageSizes; for example 300 is
    ''' accepted only if a 300 by 300 size is listed. Other devices accept any number.
    ''' </summary>
    Private Sub ArtworkSizeText_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs)
        Dim sizeFound As Boolean
        Dim dimension As Integer
        If Not Integer.TryParse(ArtworkSizeText.Text, dimension) Then
            e.Cancel = True
            ErrorProvider1.SetError(ArtworkSizeLabel, Localiser.GetText("Dev.msg.Sntban", "Size needs to be a number"))
            Return
        End If
        Dim requestedSize As New System.Drawing.Size(dimension, dimension)
        If _isManagedDevice AndAlso _device.IsRegistered() Then
            sizeFound = False
            For Each availableSize As System.Drawing.Size In _device._imageSizes
                If requestedSize = availableSize Then
                    sizeFound = True
                    Exit For
                End If
            Next
            If sizeFound Then
                ErrorProvider1.SetError(ArtworkSizeLabel, "")
            Else
                e.Cancel = True
                ErrorProvider1.SetError(ArtworkSizeLabel, String.Format(Localiser.GetText("Dev.msg.Sntboo", "Size needs to be one of: {0}"), _device.GetImageSizesText()))
            End If
        End If
    End Sub

    Private Sub KeepArtworkCheck_CheckedChanged(sender As Object, e As EventArgs)
        _settings.KeepArtwork = KeepArtworkCheck.Checked
    End Sub

    Private Sub LyricsRadio_CheckedChanged(sender As Object, e As EventArgs)
        ' Select Case True takes the first selected radio, and the default location is used when
        ' neither the embed nor the file radio is selected.
        Select Case True
            Case LyricsEmbedRadio.Selected
                _settings.LyricsLocation = LyricsLocation.Embedded
            Case LyricsFileRadio.Selected
                _settings.LyricsLocation = LyricsLocation.SeparateFile
            Case Else
                _settings.LyricsLocation = LyricsLocation.Default
        End Select
    End Sub

    ''' <summary>
    ''' Shows "unknown" for both figures while _requiredBytes is Long.MinValue. Otherwise space
    ''' after sync is free minus required, with the change in brackets: for example 1000 MB free and
    ''' 300 MB required show 700 MB (-300 MB), while -200 MB required shows 1200 MB (+200 MB). A
    ''' zero value shows "0 MB", or "no change" for the bracketed part.
    ''' </summary>
    Private Sub SummaryPanel_Paint(sender As Object, e As PaintEventArgs)
        Dim textColor As Color = BarImageRenderer.SkinColors.ContentTheme.TextTheme.RenderHelper.BlendWithBack(0.5)
        TextRenderer.DrawText(e.Graphics, If(_requiredBytes = Long.MinValue, Localiser.UnknownText, If(_transferBytes = 0, "0 " & Localiser.GetText("Main.msg.MB", "MB"), TextUtilities.FormatFileSize(_transferBytes))), Fonts.BaseFont, New Point(FileSizeLabel.RightEdge + 3, FileSizeLabel.TopEdge + 1), textColor)
        Dim spaceDifference As Long = If(_requiredBytes = Long.MinValue, 0, _freeSpace - _requiredBytes)
        TextRenderer.DrawText(e.Graphics, If(_requiredBytes = Long.MinValue, Localiser.UnknownText, If(spaceDifference = 0, "0 " & Localiser.GetText("Main.msg.MB", "MB"), If(spaceDifference > 0, "", "-") & TextUtilities.FormatFileSize(Math.Abs(spaceDifference))) & "   (" & If(_requiredBytes = 0, Localiser.GetText("Dev.msg.nochange", "no change") & ")", If(_requiredBytes > 0, "-", "+") & TextUtilities.FormatFileSize(Math.Abs(_requiredBytes)) & ")")), Fonts.BaseFont, New Point(SpaceAfterSyncLabel.RightEdge + 3, SpaceAfterSyncLabel.TopEdge + 1), textColor)
    End Sub

    ''' <summary>
    ''' Stops any earlier preview, saves the controls without pushing them to the device, marks the
    ''' figures unknown and selects tab 5 as Sync Preview before a worker thread asks the device for
    ''' its pending transfers. The grid, summary and Changed event are updated back on the UI
    ''' thread.
    ''' </summary>
    Public Sub StartPreview()
        StopPreview()
        SaveSettingsFromControls(False)
        PreviewPage.Cursor = Cursors.WaitCursor
        _requiredBytes = Long.MinValue
        _transferBytes = 0
        PreviewGrid.ClearRows()
        If _tabList.ItemCount() = 5 Then
            _tabList.AddItem(Localiser.GetText("Dev.msg.SyncPrev", "Sync Preview"))
        Else
            _tabList.SetItem(5, Localiser.GetText("Dev.msg.SyncPrev", "Sync Preview"))
            ' Clearing an existing tab 5 selection makes the assignment to 5 below raise a
            ' selection change again.
            If _tabList.SelectedIndex = 5 Then
                _tabList.SelectedIndex = -1
            End If
        End If
        _showingPreview = True
        _tabList.SelectedIndex = 5
        PreviewPage.Invalidate()
        _previewThread = New Thread(Sub()
                                        Dim rows As New List(Of LabelSet)
                                        Dim pendingTransfers As List(Of FileTagRequest)
                                        Dim requiredBytes As Long
                                        Try
                                            pendingTransfers = _device.GetPendingTransfers(SyncMode.Preview)
                                            requiredBytes = 0
                                            ' No pending transfer list means the device fills
                                            ' itself with a random selection, so one placeholder
                                            ' row is shown in place of a file list.
                                            If pendingTransfers Is Nothing Then
                                                rows.Add(New LabelSet(New String() {"N/A", Localiser.GetText("Dev.ctl.1BEF3262", "fill device with random selection"), "N/A", "N/A"}))
                                            Else
                                                For Each entry As TransferEntry In TransferEntry.BuildEntries(_device, pendingTransfers, _settings.StorageKind, _transferBytes, requiredBytes)
                                                    rows.Add(New LabelSet(New String() {entry.Title, entry.Path, entry.Action, entry.SizeText, entry.SizeBytes.ToString()}))
                                                Next
                                            End If
                                            ' Free space and the required total are read only
                                            ' after the entries are built; if anything fails
                                            ' earlier, _requiredBytes keeps Long.MinValue and the
                                            ' summary shows unknown.
                                            _freeSpace = CLng(_device.GetFreeSpace())
                                            _requiredBytes = requiredBytes
                                        Catch ex As Exception
                                        End Try
                                        Try
                                            Program.InvokeOnUi(New MethodInvoker(Sub()
                                                                                     PreviewGrid.SetRows(rows.ToArray())
                                                                                     PreviewGrid.RefreshList()
                                                                                     PreviewPage.Invalidate()
                                                                                     RaiseEvent Changed(Me, EventArgs.Empty)
                                                                                     PreviewPage.Cursor = Cursors.Default
                                                                                 End Sub))
                                        Catch ex As Exception
                                        End Try
                                    End Sub) With {.IsBackground = True}
        _previewThread.Start()
    End Sub

    ''' <summary>
    ''' Only a preview thread that is still running is aborted.
    ''' </summary>
    Public Sub StopPreview()
        If _previewThread IsNot Nothing AndAlso _previewThread.IsAlive Then
            _previewThread.Abort()
        End If
    End Sub

    Private Sub TabList_PaintItem(sender As Object, e As ArtworkPaintEventArgs)
        Dim scheme As ColorScheme = e.Scheme
        ' Draws each tab title centred on one line, cut with an ellipsis when too long, with a
        ' border line along its bottom.
        scheme.DrawAlignedText(e.Graphics, DirectCast(_tabList.GetItem(e.Index), String), Fonts.BaseFont, e.Bounds, ContentAlignment.MiddleCenter, TextFlags.SingleLine, TextTrimming.EllipsisCharacter, 1.0)
        scheme = e.Scheme
        scheme.DrawLine(e.Graphics, ColorRole.Border, 0, e.Bounds.Bottom - 1, e.Bounds.Width, e.Bounds.Bottom - 1)
    End Sub

    ''' <summary>
    ''' A selection of -1 comes from the reset step in ShowSyncStatus and StartPreview and is
    ''' ignored. Positions 0 to 4 bring their option page forward. Position 5 shows the preview
    ''' (restarted when HasChanges reports changes) or the status panel, which is created on first
    ''' use with the stored _syncRequest.
    ''' </summary>
    Private Sub TabList_SelectedIndexChanged(sender As Object, e As EventArgs)
        If _tabList.SelectedIndex <> -1 Then
            If _tabList.SelectedIndex < 5 Then
                _tabPages(_tabList.SelectedIndex).SetEnabled(True)
                _tabPages(_tabList.SelectedIndex).BringForward()
            ElseIf _showingPreview Then
                If HasChanges() Then
                    StartPreview()
                End If
                PreviewPage.SetEnabled(True)
                PreviewPage.BringForward()
            Else
                If _transferPanel Is Nothing Then
                    _transferPanel = New TransferPanel(Nothing) With {.Bounds = ContentPanel.ContentBounds}
                    _transferPanel.ShowJob(_syncRequest)
                    Me.Controls.Add(_transferPanel)
                End If
                _transferPanel.Visible = True
                _transferPanel.BringToFront()
            End If
            ' The options page gets its scroll height once, the first time tab 4 is shown with a
            ' height of 1 or less, set to the bottom of the lyrics panel plus one line.
            If _tabList.SelectedIndex = 4 AndAlso OptionsScrollHost.VerticalScrollHeight <= 1 Then
                OptionsScrollHost.VerticalScrollHeight = LyricsPanel.BottomEdge + DisplayScale.LineHeight
            End If
            ' The source count and excluded labels are shown only on tabs 0 to 3.
            If _tabList.SelectedIndex < 4 Then
                _statusLabel.SetEnabled(True)
                _statusLabel.BringForward()
                _excludedLabel.SetEnabled(True)
                _excludedLabel.BringForward()
            Else
                _statusLabel.SetEnabled(False)
                _excludedLabel.SetEnabled(False)
            End If
            DirectCast(_tabList, GridControlBase).FocusControl()
        End If
    End Sub

    ''' <summary>
    ''' Rows in state 3 are switched to state 4 and highlighted; PreviewGrid_Leave switches every
    ''' state-4 row back to 3.
    ''' </summary>
    Private Sub PreviewGrid_IndexCancel(sender As Object, e As IndexCancelEventArgs)
        For index As Integer = 0 To PreviewGrid.Rows.Length - 1
            If PreviewGrid.Rows(index).State = 3 Then
                PreviewGrid.Rows(index).State = 4
                PreviewGrid.Rows(index).Style = RowStyle.Highlighted
            End If
        Next
    End Sub

    Private Sub PreviewGrid_Leave(sender As Object, e As EventArgs)
        For index As Integer = 0 To PreviewGrid.Rows.Length - 1
            If PreviewGrid.Rows(index).State = 4 Then
                PreviewGrid.Rows(index).State = 3
            End If
        Next
    End Sub

End Class
