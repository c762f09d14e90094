' Settings panel inside the system configuration dialog covering library organisation, podcast
' subscriptions, monitored folders and playlists. The constructor lays out and translates the
' controls, wires their handlers, then copies the current Library settings into them.
' UpdateConfiguration writes the control values back and triggers side effects such as relocating
' playlists or re-exporting them. Most handlers only set IsDirty, but some open modal dialogs that
' act at once: the file organiser, the folder selectors, and the exclude-folder selector, which
' writes its result straight into the settings. Results meant for the parent dialog are passed
' through parentDialog flags, and the two "Opened" fields make the organiser open by itself at
' most once per panel.
Imports MusicBee.Controls
Imports MusicBee.Media

Friend NotInheritable Class SystemConfigurationPanel7
    Inherits MusicBee.Controls.SettingsPanel

    ''' <summary>
    ''' Shown in the podcast folder text when no naming template is saved: the translated Origin and
    ''' Title tag names, each in angle brackets, joined by a backslash.
    ''' </summary>
    Private Shared ReadOnly defaultPodcastNamingText As String = "<" & Localisation.GetTranslation(TagCode.Origin, "Origin") & ">\<" & Localisation.GetTranslation(TagCode.Title, "Title") & ">"
    ''' <summary>
    ''' Owner dialog that receives this panel's outcomes: MoveLibraryTo, IsFilesMoved and
    ''' IsPlaylistsReloadNeeded.
    ''' </summary>
    Private ReadOnly parentDialog As SystemConfigurationDialog
    ''' <summary>
    ''' Each flag starts as the saved on/off value and becomes True once its organiser dialog has
    ''' been opened. A tick then opens the dialog automatically only when the setting was off at
    ''' load and the dialog has not been shown yet.
    ''' </summary>
    Private fileOrganiserOpened, fileSweeperOpened As Boolean
    Private ReadOnly checkColumn As New MusicBee.Controls.ListView.ColumnHeader
    ''' <summary>
    ''' Two-column layout for the monitored folder list: a narrow tick column and a folder path
    ''' column that fills the remaining width.
    ''' </summary>
    Private ReadOnly folderColumn As New MusicBee.Controls.ListView.ColumnHeader

    Public Sub New(ByVal parent As SystemConfigurationDialog)
        Me.parentDialog = parent
        InitializeComponent()
        ' Translation and font scaling run before the layout code below, which positions many
        ' controls from the Right edges of others.
        Localisation.SetTranslatedValues("Sys", Me.Controls)
        ScaleToFont()

        Me.musicLibraryHeader.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        Me.musicLibraryFiltersInfo.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        Me.monitoredFoldersInfo.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight

        Me.monitoredFoldersHeader.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        Me.podcastsHeader.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        Me.playlistsHeader.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight

        Me.musicLibraryHeader.Font = Fonts.Bold
        Me.monitoredFoldersHeader.Font = Fonts.Bold
        Me.podcastsHeader.Font = Fonts.Bold
        Me.playlistsHeader.Font = Fonts.Bold

        Me.musicLibraryMoveButton.Font = Fonts.Small

        Me.checkColumn.Width = Display.DpiScaledPx(21)
        ' The path column gets whatever the tick column and a vertical scroll bar leave, so a
        ' scroll bar never forces horizontal scrolling. Example: a 400 px list with a 21 px tick
        ' column and a 17 px scroll bar gives 400 - 21 - 17 = 362 px.
        Me.folderColumn.Width = Me.monitoredFolderList.Width - Me.checkColumn.Width - SystemInformation.VerticalScrollBarWidth
        Me.monitoredFolderList.Columns = New MusicBee.Controls.ListView.ColumnHeader() {Me.checkColumn, Me.folderColumn}

        Me.playlistsFolder.EnableSelectorButton(AddressOf playlistsFolderSelector_Click)
        Me.playlistsExportTo.EnableSelectorButton(AddressOf playlistsExportToSelector_Click)

        Me.musicLibraryReOrganiseButton.Font = Fonts.Small
        ' Places the re-organise button 3 px to the right of the auto-organise checkbox.
        Me.musicLibraryReOrganiseButton.Left = Me.musicLibraryAutoOrganise.Right + 3

        ' The error provider icon on this checkbox carries the auto-move warning text set in
        ' musicLibraryAutoOrganise_CheckedChanged.
        errorProvider.SetIconAlignment(Me.musicLibraryAutoOrganise, ErrorIconAlignment.MiddleLeft)
        ' Handlers are attached before the saved values are loaded below. Assigning Checked or
        ' SelectedIndex further down can therefore run these handlers during construction.
        AddHandler Me.musicLibraryMoveButton.Click, AddressOf musicLibraryMoveButton_Click
        AddHandler Me.musicLibraryAutoOrganise.CheckedChanged, AddressOf musicLibraryAutoOrganise_CheckedChanged
        AddHandler Me.musicLibraryReOrganiseButton.Click, AddressOf musicLibraryReOrganiseButton_Click
        AddHandler Me.musicLibraryCheckUpdated.Click, AddressOf musicLibraryCheckStatus_Click
        AddHandler Me.musicLibraryFiltersButton.Click, AddressOf musicLibraryFiltersButton_Click

        AddHandler Me.podcastCheckUpdates.SelectedIndexChanged, AddressOf podcast_SelectedIndexChanged
        AddHandler Me.podcastNewEpisodesRule.SelectedIndexChanged, AddressOf podcast_SelectedIndexChanged
        AddHandler Me.podcastKeepEpisodesRule.SelectedIndexChanged, AddressOf podcast_SelectedIndexChanged

        AddHandler Me.monitoredFoldersStartupScan.Click, AddressOf monitoredFoldersStartup_Click
        AddHandler Me.monitoredFoldersLiveScan.Click, AddressOf monitoredFoldersStartup_Click
        AddHandler Me.monitoredFoldersSelector.Click, AddressOf monitoredFoldersSelector_Click
        AddHandler Me.monitoredExcludeButton.Click, AddressOf monitoredExcludeButton_Click
        AddHandler Me.monitoredFoldersIgnoreCheck.CheckedChanged, AddressOf monitoredFoldersIgnoreCheck_CheckedChanged
        AddHandler Me.monitoredFoldersIgnoreKb.TextChanged, AddressOf monitoredFoldersIgnoreKb_TextChanged
        AddHandler Me.monitoredFoldersAddToLibrary.Click, AddressOf monitoredFoldersAddToLibrary_Click
        AddHandler Me.monitoredFoldersSweepToEnabled.CheckedChanged, AddressOf monitoredFoldersSweepToEnabled_CheckedChanged
        AddHandler Me.monitoredFoldersSweepButton.Click, AddressOf monitoredFoldersSweepButton_Click

        AddHandler Me.playlistsFolder.TextChanged, AddressOf playlistsFolder_TextChanged
        AddHandler Me.playlistsFolder.Validating, AddressOf playlistsFolder_Validating
        AddHandler Me.playlistsRelativePath.CheckedChanged, AddressOf playlistsRelativePath_CheckedChanged
        AddHandler Me.playlistsFormat.SelectedIndexChanged, AddressOf playlistsFormat_SelectedIndexChanged

        'files
        Me.fileOrganiserOpened = Library.KeepOrganised
        ' fileOrganiserOpened is assigned first so that, if setting Checked raises
        ' musicLibraryAutoOrganise_CheckedChanged, the handler sees the flag as True and does not
        ' open the organiser for a setting that is already on.
        Me.musicLibraryAutoOrganise.Checked = Me.fileOrganiserOpened
        Me.musicLibraryExportTags.Checked = Library.Settings.ExportTagData
        Me.musicLibraryFiltersButton.Font = Fonts.Small

        Me.musicLibraryFiltersInfo.Font = Fonts.Italic
        ' Reserves two lines of default font height for the italic filter info text.
        Me.musicLibraryFiltersInfo.Height = Display.DefaultFontHeight * 2

        'podcasts
        Me.podcastNamingLabel.Text = Localisation.GetTranslation("Org.ctl.8B31E112", "naming template:")
        ' Shows the podcast root folder, resolved against the library root, followed by the saved
        ' naming template rendered as text, or the default Origin\Title pattern when the template
        ' string is empty.
        Me.podcastFolder.Text = Library.Settings.Subscriptions.RootFolderPath(Library.RootFolderPath) & If(Library.Settings.Subscriptions.NamingTemplate.Length = 0, defaultPodcastNamingText, NamingConvention.ToString(NamingConvention.GetRules(Library.Settings.Subscriptions.NamingTemplate), True, False, False))
        ' The ellipsis marks that the button opens another dialog.
        Me.podcastReorganiseButton.Text &= "..."
        Me.podcastReorganiseButton.Font = Fonts.Small
        AddHandler Me.podcastReorganiseButton.Click, AddressOf podcastReorganiseButton_Click

        Me.podcastCheckUpdates.BeginUpdate()
        ' Item order must match the SubscriptionRefreshPeriod values. The selected index is set
        ' with CInt here and read back with CType in UpdateConfiguration, so a period stored as 2
        ' selects "Every hour".
        Me.podcastCheckUpdates.AddItems({Localisation.GetTranslation("Sub.msg.Manually", "Manually"), Localisation.GetTranslation("Sub.msg.Onst", "On startup"), Localisation.GetTranslation("Sub.msg.Evho", "Every hour"), Localisation.GetTranslation("Sub.msg.Evda", "Every day"), Localisation.GetTranslation("Sub.msg.Evwe", "Every week")})
        Me.podcastCheckUpdates.EndUpdate()
        Me.podcastCheckUpdates.SelectedIndex = CInt(Library.Settings.Subscriptions.RefreshInterval)

        Me.podcastNewEpisodesRule.BeginUpdate()
        ' These three items must stay in the order of SubscriptionDownloadPolicy, because the
        ' index and the enum value are converted directly in both directions.
        Me.podcastNewEpisodesRule.AddItems({Localisation.GetTranslation("Sub.msg.Dtmro", "Download the most recent one"), Localisation.GetTranslation("Sub.msg.Donodo", "Do not download"), Localisation.GetTranslation("Sub.msg.Dane", "Download all new episodes")})
        Me.podcastNewEpisodesRule.EndUpdate()
        Me.podcastNewEpisodesRule.SelectedIndex = CInt(Library.Settings.Subscriptions.DownloadPolicy)

        Me.podcastKeepEpisodesRule.BeginUpdate()
        ' These eight items must follow the order of SubscriptionKeepOption. For example, index 3
        ' ("Last 2 episodes") is saved as the option whose value is 3.
        Me.podcastKeepEpisodesRule.AddItems({Localisation.GetTranslation("Sub.msg.Alep", "All episodes"), Localisation.GetTranslation("Sub.msg.Alunep", "All unplayed episodes"), Localisation.GetTranslation("Sub.msg.Moreep", "Most recent episode"), Localisation.GetTranslation("Sub.msg.La2ep", "Last 2 episodes"), Localisation.GetTranslation("Sub.msg.La3ep", "Last 3 episodes"), Localisation.GetTranslation("Sub.msg.La4ep", "Last 4 episodes"), Localisation.GetTranslation("Sub.msg.La5ep", "Last 5 episodes"), Localisation.GetTranslation("Sub.msg.La10ep", "Last 10 episodes")})
        Me.podcastKeepEpisodesRule.EndUpdate()
        Me.podcastKeepEpisodesRule.SelectedIndex = CInt(Library.Settings.Subscriptions.KeepPolicy)


        'monitored folders
        Me.monitoredFoldersInfo.Font = Fonts.Bold
        ' Places the error icon to the left of the info label. It carries the "until the next
        ' restart" notices set by the monitoring handlers.
        errorProvider.SetIconAlignment(Me.monitoredFoldersInfo, ErrorIconAlignment.MiddleLeft)

        ' Exactly one of the two scan-mode radio buttons is ticked. UpdateConfiguration saves only
        ' whether live scanning is checked.
        If Library.Settings.FolderMonitor.ContinuousMonitoring Then
            Me.monitoredFoldersLiveScan.Checked = True
        Else
            Me.monitoredFoldersStartupScan.Checked = True
        End If
        ' Lays the live-scan option and the info label out in a row after the startup-scan option,
        ' using fixed pixel gaps.
        Me.monitoredFoldersLiveScan.Left = Me.monitoredFoldersStartupScan.Right + 15
        Me.monitoredFoldersInfo.Left = Me.monitoredFoldersLiveScan.Right + 20

        Me.monitoredFoldersIgnoreKb.Left = Me.monitoredFoldersIgnoreCheck.Right
        Me.monitoredFoldersIgnoreLabel.Left = Me.monitoredFoldersIgnoreKb.Right + 7

        ' Any target other than Library or NowPlaying, Inbox included, is shown as "add to inbox".
        Select Case Library.Settings.FolderMonitor.NewFileTarget
            Case FileMonitorTarget.Library
                Me.monitoredFoldersAddToLibrary.Checked = True
            Case FileMonitorTarget.NowPlaying
                Me.monitoredFoldersAddToNowPlaying.Checked = True
            Case Else
                Me.monitoredFoldersAddToInbox.Checked = True
        End Select
        ' If translated label text pushes the label past the first radio button, that button moves
        ' to the label's right edge. The sweep checkbox moves with it so the two stay in one
        ' column.
        If Me.monitoredFoldersAddToLibrary.Left < Me.monitoredFoldersNewFileActionLabel.Right Then
            Me.monitoredFoldersAddToLibrary.Left = Me.monitoredFoldersNewFileActionLabel.Right
            Me.monitoredFoldersSweepToEnabled.Left = Me.monitoredFoldersAddToLibrary.Left
        End If
        Me.monitoredFoldersAddToInbox.Left = Me.monitoredFoldersAddToLibrary.Right + 5

        ' The now-playing option is hidden whenever a localisation is active, but it is still
        ' positioned after the inbox option.
        Me.monitoredFoldersAddToNowPlaying.Visible = Not Localisation.IsLocalised
        Me.monitoredFoldersAddToNowPlaying.Left = Me.monitoredFoldersAddToInbox.Right + 5

        Me.monitoredFolderList.FitHeight(2)
        ' Saved monitored folders are loaded as ticked rows, deduplicated and sorted by
        ' GetCheckedFolders.
        Me.PopulateFolderList(GetCheckedFolders(Library.Settings.FolderMonitor.MonitoredFolders))

        ' moveConstant is the vertical shift that puts the folder selector 3 scaled pixels below
        ' the list's new bottom. Example: a list bottom of 200 and a selector top of 190 at 100%
        ' scaling give 200 + 3 - 190 = 13, and the selector and the controls under it all move
        ' down 13 px.
        Dim moveConstant As Integer = Me.monitoredFolderList.Bottom + Display.DpiScaledPx(3) - Me.monitoredFoldersSelector.Top
        Me.monitoredFoldersSelector.Top += moveConstant
        Me.monitoredFoldersSelector.Font = Fonts.Small

        Me.monitoredExcludeButton.Top = Me.monitoredFoldersSelector.Top
        Me.monitoredExcludeButton.Font = Fonts.Small

        Me.monitoredFoldersIncludeVideoFiles.Top += moveConstant
        Me.monitoredFoldersIgnoreCheck.Top += moveConstant
        Me.monitoredFoldersIgnoreKb.Top += moveConstant
        Me.monitoredFoldersIgnoreLabel.Top += moveConstant

        Me.musicLibraryCheckUpdated.Checked = Library.Settings.FolderMonitor.CheckFileStatus
        Me.monitoredFoldersIncludeVideoFiles.Checked = Library.Settings.FolderMonitor.IncludeVideoFiles
        Me.monitoredFoldersIgnoreCheck.Checked = Library.Settings.FolderMonitor.IgnoreSmallFiles
        ' Shown as plain integer text. UpdateConfiguration parses it back with Integer.TryParse.
        Me.monitoredFoldersIgnoreKb.Text = Library.Settings.FolderMonitor.IgnoreSmallFileSize.ToString
        Me.monitoredFoldersDuplicates.Checked = Library.Settings.FolderMonitor.DetectDuplicates

        ' Same ordering as the auto-organise flag above, so loading a sweep setting that is
        ' already on does not open the sweep organiser.
        Me.fileSweeperOpened = Library.Settings.FolderMonitor.AutoSweep
        Me.monitoredFoldersSweepToEnabled.Checked = Me.fileSweeperOpened
        Me.monitoredFoldersSweepButton.Font = Fonts.Small
        ' If the sweep checkbox would overlap the sweep button, it is pulled left so its right
        ' edge meets the button's left edge.
        If Me.monitoredFoldersSweepToEnabled.Right >= Me.monitoredFoldersSweepButton.Left Then Me.monitoredFoldersSweepToEnabled.Left = Me.monitoredFoldersSweepButton.Left - Me.monitoredFoldersSweepToEnabled.Width

        'playlists
        Me.playlistsFolder.Text = CStr(Library.Playlists.RootFolderPath(Library.RootFolderPath))
        ' With no saved playlists folder, the relative default "Playlists\" is shown and the panel
        ' is marked dirty so that UpdateConfiguration saves it. GetPlaylistsFolder resolves the
        ' default under the library root.
        If Me.playlistsFolder.Text.Length = 0 Then
            Me.IsDirty = True
            Me.playlistsFolder.Text = "Playlists\"
        End If
        MusicBee.Controls.Form.FitToPrompts({Me.playlistsLibraryLabel, Me.playlistsExportToLabel}, {Me.playlistsFolder, Me.playlistsExportTo})

        Me.playlistsFormat.AddItems({"MBP", "M3U"})
        ' Only M3u selects the second item. Any other stored format is shown as MBP.
        Me.playlistsFormat.SelectedIndex = If(Library.Playlists.Format = PlaylistFormat.M3u, 1, 0)

        ' The export format uses its own eight-item list, mapped by InitialisePlaylistControl and
        ' GetPlaylistFormat.
        InitialisePlaylistControl(Me.playlistsExportToFormat, Library.Playlists.ExportAsFormat)
        Me.playlistsExportTo.Text = CStr(Library.Playlists.ExportFolderPath(Library.RootFolderPath))
        Me.playlistsExportPathFromLabel.Left = Me.playlistsRelativePath.Left + 20
        ' The relative-path option counts as ticked only when a non-empty "from" base path is
        ' stored. This matches UpdateConfiguration, which clears both base paths when the option
        ' is unticked.
        Me.playlistsRelativePath.Checked = Not String.IsNullOrEmpty(Library.Playlists.ExportBaseFilePathFrom)
        Me.playlistsExportRelativePath.Checked = Library.Playlists.ExportRelativeFilePaths
        Me.playlistsExportUnix.Checked = Library.Playlists.ExportUnixConvention
        Me.playlistsExportBaseFilePathFrom.Text = Library.Playlists.ExportBaseFilePathFrom
        Me.playlistsExportBaseFilePathTo.Text = Library.Playlists.ExportBaseFilePathTo

    End Sub

    ''' <summary>
    ''' Copies every control back into the Library settings. Playlist folder, format and export
    ''' changes also take effect here: they relocate playlists, change the storage format, or
    ''' re-export, and set the parent's reload flag where needed.
    ''' </summary>
    Public Overrides Sub UpdateConfiguration()

        'library
        Library.KeepOrganised = Me.musicLibraryAutoOrganise.Checked
        Library.Settings.ExportTagData = Me.musicLibraryExportTags.Checked

        'podcasts
        Library.Settings.Subscriptions.RefreshInterval = CType(Me.podcastCheckUpdates.SelectedIndex, SubscriptionRefreshPeriod)
        Library.Settings.Subscriptions.DownloadPolicy = CType(Me.podcastNewEpisodesRule.SelectedIndex, SubscriptionDownloadPolicy)
        Library.Settings.Subscriptions.KeepPolicy = CType(Me.podcastKeepEpisodesRule.SelectedIndex, SubscriptionKeepOption)

        'monitored folders
        Library.Settings.FolderMonitor.ContinuousMonitoring = Me.monitoredFoldersLiveScan.Checked
        ' Library wins if it is ticked. Otherwise NowPlaying is used if ticked, and Inbox in every
        ' other case.
        Select Case Me.monitoredFoldersAddToLibrary.Checked
            Case True
                Library.Settings.FolderMonitor.NewFileTarget = FileMonitorTarget.Library
            Case Else
                If Me.monitoredFoldersAddToNowPlaying.Checked Then
                    Library.Settings.FolderMonitor.NewFileTarget = FileMonitorTarget.NowPlaying
                Else
                    Library.Settings.FolderMonitor.NewFileTarget = FileMonitorTarget.Inbox
                End If
        End Select
        Library.Settings.FolderMonitor.IncludeVideoFiles = Me.monitoredFoldersIncludeVideoFiles.Checked
        Library.Settings.FolderMonitor.IgnoreSmallFiles = Me.monitoredFoldersIgnoreCheck.Checked
        ' The parsed value goes straight into the setting. If the text is not a valid integer, for
        ' example "12a", TryParse produces 0 and 0 is stored.
        Integer.TryParse(Me.monitoredFoldersIgnoreKb.Text, Library.Settings.FolderMonitor.IgnoreSmallFileSize)
        Library.Settings.FolderMonitor.CheckFileStatus = Me.musicLibraryCheckUpdated.Checked
        Library.Settings.FolderMonitor.DetectDuplicates = Me.monitoredFoldersDuplicates.Checked
        Library.Settings.FolderMonitor.AutoSweep = Me.monitoredFoldersSweepToEnabled.Checked
        ' The list is rebuilt from ticked rows only, so unticked folders are dropped from the
        ' monitored set; monitoring is on while a folder is ticked.
        Library.Settings.FolderMonitor.MonitoredFolders = New List(Of FolderLocation)
        For i As Integer = 0 To Me.monitoredFolderList.ItemCount - 1
            Dim lvi As ListView.ListViewItem = Me.monitoredFolderList(i)
            If lvi.Checked Then Library.Settings.FolderMonitor.MonitoredFolders.Add(DirectCast(lvi.Tag, FolderLocation))
        Next i
        Library.Settings.FolderMonitor.MonitoringEnabled = Library.Settings.FolderMonitor.MonitoredFolders.Count > 0

        'playlists
        Dim playlistsFolder As FolderLocation = GetPlaylistsFolder(Me.playlistsFolder)
        If playlistsFolder <> Library.Playlists.RootFolderPath Then
            Me.parentDialog.IsPlaylistsReloadNeeded = True
            Try
                ' If relocation throws, the error is logged and shown to the user.
                ' IsPlaylistsReloadNeeded stays set.
                Library.Playlists.SetPlaylistsPath(playlistsFolder)
            Catch ex As Exception
                ErrorHandler.LogError(ex)
                ConfirmationDialog.ShowError(String.Format(Localisation.GetTranslation("Sys.msg.Utrp-e.2", "Unable to relocate playlists - error: {0}"), ex.Message))
            End Try
        End If
        ' Index 1 means M3U. Any other index, including no selection, means MBP.
        Dim playlistsFormat As PlaylistFormat = If(Me.playlistsFormat.SelectedIndex = 1, PlaylistFormat.M3u, PlaylistFormat.Mbp)
        If playlistsFormat <> Library.Playlists.Format Then
            Me.parentDialog.IsPlaylistsReloadNeeded = True
            Library.Playlists.SetPlaylistsFormat(playlistsFormat)
        End If

        Dim playlistsExportToFormat As PlaylistFormat = Me.GetPlaylistFormat(Me.playlistsExportToFormat)
        Dim playlistsExportUnix As Boolean = Me.playlistsExportUnix.Checked
        Dim playlistsExportRelativePath As Boolean = Me.playlistsExportRelativePath.Checked
        Dim playlistsExportBaseFilePathFrom As String
        Dim playlistsExportBaseFilePathTo As String
        ' When the relative-path option is unticked, both base paths are saved as empty, so the
        ' option loads unticked next time.
        If Not Me.playlistsRelativePath.Checked Then
            playlistsExportBaseFilePathFrom = ""
            playlistsExportBaseFilePathTo = ""
        Else
            playlistsExportBaseFilePathFrom = Me.playlistsExportBaseFilePathFrom.Text
            playlistsExportBaseFilePathTo = Me.playlistsExportBaseFilePathTo.Text
        End If

        Dim playlistsExportTo As FolderLocation = Me.GetPlaylistsFolder(Me.playlistsExportTo)
        ' Export runs only if at least one of the six export values differs from what is stored.
        ' All six are then written before ExportPlaylists is called.
        If Library.Playlists.ExportAsFormat <> playlistsExportToFormat OrElse Library.Playlists.ExportUnixConvention <> playlistsExportUnix OrElse Library.Playlists.ExportRelativeFilePaths <> playlistsExportRelativePath OrElse Library.Playlists.ExportBaseFilePathFrom <> playlistsExportBaseFilePathFrom OrElse Library.Playlists.ExportBaseFilePathTo <> playlistsExportBaseFilePathTo OrElse Library.Playlists.ExportFolderPath <> playlistsExportTo Then
            Library.Playlists.ExportAsFormat = playlistsExportToFormat
            Library.Playlists.ExportRelativeFilePaths = playlistsExportRelativePath
            Library.Playlists.ExportUnixConvention = playlistsExportUnix
            Library.Playlists.ExportBaseFilePathFrom = playlistsExportBaseFilePathFrom
            Library.Playlists.ExportBaseFilePathTo = playlistsExportBaseFilePathTo
            Library.Playlists.ExportFolderPath = playlistsExportTo
            FileManager.ExportPlaylists()
        End If

    End Sub

    ''' <summary>
    ''' Fills an export format combo and selects the item for the given format. The index mapping
    ''' must mirror GetPlaylistFormat exactly. M3u and any format not listed select index 0.
    ''' </summary>
    Private Sub InitialisePlaylistControl(ByVal control As ComboBox, ByVal format As PlaylistFormat)
        control.AddItems({"M3U", "M3U(ascii)", "M3U(#EXT)", "M3U8", "ASX", "PLS", "WPL", "XSPF"})
        Select Case format
            Case PlaylistFormat.M3uAscii
                control.SelectedIndex = 1
            Case PlaylistFormat.M3uExtended
                control.SelectedIndex = 2
            Case PlaylistFormat.M3u8
                control.SelectedIndex = 3
            Case PlaylistFormat.Asx
                control.SelectedIndex = 4
            Case PlaylistFormat.Pls
                control.SelectedIndex = 5
            Case PlaylistFormat.Wpl
                control.SelectedIndex = 6
            Case PlaylistFormat.Xspf
                control.SelectedIndex = 7
            Case Else 'M3U
                control.SelectedIndex = 0
        End Select
    End Sub

    ''' <summary>
    ''' Inverse of InitialisePlaylistControl. Index 0 and any index outside 1 to 7, such as -1 for
    ''' no selection, give M3u.
    ''' </summary>
    Private Function GetPlaylistFormat(ByVal control As Controls.ComboBox) As PlaylistFormat
        Select Case control.SelectedIndex
            Case 1
                Return PlaylistFormat.M3uAscii
            Case 2
                Return PlaylistFormat.M3uExtended
            Case 3
                Return PlaylistFormat.M3u8
            Case 4
                Return PlaylistFormat.Asx
            Case 5
                Return PlaylistFormat.Pls
            Case 6
                Return PlaylistFormat.Wpl
            Case 7
                Return PlaylistFormat.Xspf
            Case Else 'case 0 - M3u
                Return PlaylistFormat.M3u
        End Select
    End Function

    '################################ MUSIC LIBRARY

    Private Sub musicLibraryMoveButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Starts empty, and is only read after the loop exits through a confirmed choice.
        ' Cancelling, or picking the current root, returns early.
        Dim newFolder As New FolderLocation
        Using dialog As New FolderBrowserDialog
            dialog.Description = Localisation.GetTranslation("Sys.msg.Clfl12", "Select the new location for the MusicBee database, podcast subscriptions and any music sub-folders. Files not located in a library sub-folder will not be moved.")
            ' The dialog works with system path strings, so the library root is converted for
            ' display and the chosen path is converted back when it is read.
            dialog.SelectedPath = Win32.NativeIO.ToSystemPath(CStr(Library.RootFolderPath))
            dialog.ShowNewFolderButton = True
            ' The browser reopens until the user confirms a valid choice or cancels. A child of
            ' the current root and an existing non-empty folder are both rejected with an error.
            ' Only DialogResult.Yes from the confirmation leaves the loop, and its default button
            ' is No.
            Do
                If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
                newFolder = New FolderLocation(Win32.NativeIO.FromSystemPath(dialog.SelectedPath))
                If newFolder = Library.RootFolderPath Then Return

                If newFolder.IsChildOf(Library.RootFolderPath) Then
                    ConfirmationDialog.ShowError(Localisation.GetTranslation("Sys.msg.Tnlcbacfoc", "The new location cannot be a child folder of the current library"))
                ElseIf Win32.NativeIO.Directory.Exists(newFolder) AndAlso Not Win32.NativeIO.Directory.IsEmpty(newFolder, False) Then
                    ConfirmationDialog.ShowError(Localisation.GetTranslation("Sys.msg.Tnlmbanf", "The new location must be a new or empty folder"))
                ElseIf ConfirmationDialog.ShowPrompt(MessageBoxIcon.Question, Localisation.GetTranslation("Sys.msg.CCmliblt", "CONFIRMATION: Change the location of the MusicBee database, podcast subscriptions and any music sub-folders to:") & Environment.NewLine & newFolder, MessageBoxButtons.OKCancel, DialogResult.No) = DialogResult.Yes Then
                    Exit Do
                End If
            Loop
        End Using
        ' The move itself is handed to the parent dialog. The panel then closes with OK.
        Me.parentDialog.MoveLibraryTo = newFolder
        Me.OnPanelClosing(DialogResult.OK)
    End Sub

    ''' <summary>
    ''' Setting Checked to the stored value undoes the user's click while an import is running.
    ''' </summary>
    Private Sub musicLibraryAutoOrganise_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        If Library.IsImportInProgress Then
            Me.musicLibraryAutoOrganise.Checked = Library.KeepOrganised       ' temp until we invalidate appropriately
            ConfirmationDialog.ShowInformation("Setting cannot be changed while library tracks are being imported")
            Exit Sub
        End If
        Me.IsDirty = True
        Me.musicLibraryReOrganiseButton.Enabled = Me.musicLibraryAutoOrganise.Checked
        ' The error provider shows the auto-move warning only while the box is ticked. An empty
        ' string clears it.
        Me.errorProvider.SetError(Me.musicLibraryAutoOrganise, If(Not Me.musicLibraryAutoOrganise.Checked, "", String.Format(Localisation.GetTranslation("Sys.msg.WFcbmwattl", "WARNING: This setting allows MusicBee to automatically move files without prompting you.{0}Files can be moved when added to the library and when editing tags.{1}MusicBee will name a file using the naming rules you define and the file tag values."), Environment.NewLine & Environment.NewLine, Environment.NewLine & Environment.NewLine)))
        ' Opens the organiser on the first tick only. It passes True for showWarningIfCancelled,
        ' so cancelling reminds the user that auto-organise is still ticked.
        If Me.musicLibraryAutoOrganise.Checked AndAlso Not Me.fileOrganiserOpened Then
            OpenFileOrganiser(FileManager.GetLibraryOrganisableFiles, FileOrganisationType.LibraryAutoOrganise, Not Me.fileOrganiserOpened)
            Me.fileOrganiserOpened = True
        End If
    End Sub

    ''' <summary>
    ''' Unlike the checkbox, this button opens the organiser every time and shows no reminder if the
    ''' dialog is cancelled.
    ''' </summary>
    Private Sub musicLibraryReOrganiseButton_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If Library.IsImportInProgress Then
            ConfirmationDialog.ShowInformation("Setting cannot be changed while library tracks are being imported")
            Exit Sub
        End If
        Me.fileOrganiserOpened = True
        OpenFileOrganiser(FileManager.GetLibraryOrganisableFiles, FileOrganisationType.LibraryAutoOrganise, False)
    End Sub

    ''' <summary>
    ''' Runs the modal file organiser for the given files and organisation type. OK tells the parent
    ''' that files were moved. On cancel, either the reminder is shown or, for a sweep with no sweep
    ''' root folder yet, the sweep checkbox is unticked. Unticking runs its CheckedChanged handler,
    ''' which marks the panel dirty and disables the sweep button.
    ''' </summary>
    Private Sub OpenFileOrganiser(ByVal files As List(Of MediaFile), ByVal organisationType As FileOrganisationType, ByVal showWarningIfCancelled As Boolean)
        Using f As New FileOrganiserDialog(New Point(Me.ParentForm.Left + 30, Me.ParentForm.Top + 30), organisationType)
            f.Load(files, False)
            If f.ShowDialog(Me) = DialogResult.OK Then
                Me.parentDialog.IsFilesMoved = True
            ElseIf showWarningIfCancelled Then
                ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Sys.msg.WAOiseanu", "WARNING: Auto-organise is still enabled and needs to be unticked if you do not want MusicBee to automatically organise your files"))
            ElseIf organisationType = FileOrganisationType.LibraryAutoSweep AndAlso Library.Settings.FolderMonitor.AutoSweepFileNaming.RootFolderPath.IsEmpty Then
                Me.monitoredFoldersSweepToEnabled.Checked = False
            End If
        End Using
    End Sub

    Private Sub musicLibraryCheckStatus_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Only marks the panel dirty. UpdateConfiguration reads the checkbox later.
        Me.IsDirty = True
    End Sub

    Private Sub musicLibraryFiltersButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Filters are edited in their own dialog. The panel is not marked dirty, and
        ' UpdateConfiguration does not touch filter settings.
        Using f As New LibraryFiltersEditor(New Point(Me.Left + 30, Me.Top + 30))
            f.ShowDialog(Me)
        End Using
    End Sub

    '################################ PODCASTS

    Private Sub podcastReorganiseButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Collects every downloaded episode across all subscriptions. Episodes that are not
        ' downloaded are not passed to the organiser.
        Dim files As New List(Of MediaFile)
        For Each podcastSubscription As Subscription In SubscriptionManager.GetSubscriptions
            For Each podcast As PodcastEpisode In podcastSubscription.Episodes
                If podcast.IsDownloaded Then files.Add(podcast)
            Next podcast
        Next podcastSubscription
        Using f As New FileOrganiserDialog(New Point(Me.parentDialog.Left - 60, Me.parentDialog.Top + 60), FileOrganisationType.Podcast)
            f.Load(files, False)
            f.ShowDialog(Me)
        End Using
        ' Rebuilt after the dialog closes, whatever its result, so the shown folder and template
        ' reflect anything the organiser changed. This uses the same expression as the
        ' constructor.
        Me.podcastFolder.Text = Library.Settings.Subscriptions.RootFolderPath(Library.RootFolderPath) & If(Library.Settings.Subscriptions.NamingTemplate.Length = 0, defaultPodcastNamingText, NamingConvention.ToString(NamingConvention.GetRules(Library.Settings.Subscriptions.NamingTemplate), True, False, False))
    End Sub

    Private Sub podcast_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Shared by all three podcast combos. Their values are only read in UpdateConfiguration.
        Me.IsDirty = True
    End Sub

    '################################ MONITORED FOLDERS

    Private Sub monitoredFoldersStartup_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Shared by both scan-mode radio buttons. Changes only apply after a restart, so the
        ' notice is attached to the info label and the label is shown.
        Me.IsDirty = True
        Me.errorProvider.SetError(Me.monitoredFoldersInfo, Localisation.GetTranslation("Sys.help.Mswnbautnr", "Monitoring settings will not be activated until the next restart"))
        Me.monitoredFoldersInfo.Visible = True
    End Sub

    ''' <summary>
    ''' Unlike most of this panel, exclusions are written to Library.Settings as soon as the
    ''' selector returns OK, not in UpdateConfiguration. Afterwards, cached files under any excluded
    ''' folder can be removed from the library once the user confirms.
    ''' </summary>
    Private Sub monitoredExcludeButton_Click(sender As Object, e As EventArgs)
        Using f As New FolderSelector(Me.FindForm, New Point(Me.Left + 10, Me.Top + 20), Localisation.GetTranslation("Sys.msg.ChFo", "Choose Folders..."), Localisation.GetTranslation("Sys.msg.SftbmexM", "Select folders to be excluded from monitoring"))
            ' The selector edits this collection. Settings are replaced with its values only when
            ' the result is OK.
            Dim excludedFolders As New FolderLocationCollection(Library.Settings.FolderMonitor.MonitoredExcludeFolders)
            f.Load(excludedFolders, DriveCategories.FixedDrives)

            If f.ShowDialog() = DialogResult.OK Then
                Me.IsDirty = True
                Library.Settings.FolderMonitor.MonitoredExcludeFolders = excludedFolders.GetValues
                Dim folders() As FolderLocation = Library.Settings.FolderMonitor.MonitoredExcludeFolders.ToArray
                Dim files As New List(Of MediaFile)
                For Each file As MediaFile In FileManager.GetCachedFiles
                    ' A file is collected once, at the first excluded folder that contains its
                    ' Url. Exit For stops it being added again for another folder.
                    For i As Integer = 0 To folders.Length - 1
                        If folders(i).IsParentOf(file.Url) Then
                            files.Add(file)
                            Exit For
                        End If
                    Next i
                Next file
                ' The prompt only appears when at least one file matched. Its default answer is
                ' Yes. Each matched file is unlinked and dropped from the cache.
                If files.Count > 0 AndAlso ConfirmationDialog.ShowPrompt(MessageBoxIcon.Question, Localisation.GetTranslation("Sys.msg.Rflieflib", "CONFIRMATION: Remove files located in the excluded folders from the library?"), MessageBoxButtons.OKCancel, DialogResult.Yes) = DialogResult.Yes Then
                    For Each file As MediaFile In files
                        FileManager.RemoveLink(file)
                        FileManager.RemoveFromCache(file)
                    Next file
                End If
            End If
        End Using
    End Sub

    Private Sub monitoredFoldersSelector_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The selector starts with the ticked rows only. On OK, the list is rebuilt from the
        ' selector's result with every row ticked, so rows that were unticked before are
        ' discarded.
        Using f As New FolderSelector(Me.FindForm, New Point(Me.Left + 10, Me.Top + 20), Localisation.GetTranslation("Sys.msg.ChFo", "Choose Folders..."), Localisation.GetTranslation("Sys.msg.Sftbm", "Select folders to be monitored"))
            Dim monitoredFolders As New FolderLocationCollection
            For i As Integer = 0 To Me.monitoredFolderList.ItemCount - 1
                Dim lvi As ListView.ListViewItem = Me.monitoredFolderList(i)
                If lvi.Checked Then monitoredFolders.Add(DirectCast(lvi.Tag, FolderLocation))
            Next i

            f.Load(monitoredFolders, DriveCategories.FixedDrives)

            If f.ShowDialog() = DialogResult.OK Then
                Me.monitoredFoldersInfo.Visible = True
                Me.errorProvider.SetError(Me.monitoredFoldersInfo, Localisation.GetTranslation("Sys.help.Nmfwnbsutn", "New monitored folders will not be scanned until the next restart"))
                Me.IsDirty = True
                Me.PopulateFolderList(GetCheckedFolders(monitoredFolders.GetValues))
                Me.ValidateMonitoredFolders()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Warns when files would be auto-organised into the library while the rules for a monitored
    ''' folder are missing. This check applies only if auto-organise is ticked, source files are not
    ''' copied, and new files go to the library.
    ''' </summary>
    Private Sub ValidateMonitoredFolders()
        ' A Static local in an instance method keeps one value per panel instance, so the warning
        ' is shown at most once for this panel.
        Static stMonitoredFolderWarning As Boolean
        If Me.musicLibraryAutoOrganise.Checked AndAlso Not Library.Settings.CopySourceFiles AndAlso Me.monitoredFoldersAddToLibrary.Checked AndAlso Not stMonitoredFolderWarning Then
            Dim checkedFolders As New FolderLocationCollection
            For i As Integer = 0 To Me.monitoredFolderList.ItemCount - 1
                Dim lvi As ListView.ListViewItem = Me.monitoredFolderList(i)
                If lvi.Checked Then
                    Dim fl As FolderLocation = DirectCast(lvi.Tag, FolderLocation)
                    ' Stops at the first ticked folder with no music organisation rules for its
                    ' drive. Later folders are not reported.
                    If Not Library.IsOrganisationRulesDefined(fl, MediaCategory.Music) Then
                        stMonitoredFolderWarning = True
                        ConfirmationDialog.ShowInformation(String.Format(Localisation.GetTranslation("Sys.msg.Noorgrhbd", "No organisation rules have been defined for files on drive: {0} and will NOT be automatically re-organised."), fl.RootFolderPath))
                        Exit Sub
                    End If
                End If
            Next i
        End If
    End Sub

    ''' <summary>
    ''' Turns a folder list into ticked rows, sorted and deduplicated with a case-insensitive
    ''' ordinal comparer. Example: "C:\Music" and "c:\music" become one row, keeping the first one
    ''' seen.
    ''' </summary>
    Private Function GetCheckedFolders(ByVal tickedFolders As List(Of FolderLocation)) As List(Of CheckedFolder)
        Dim folders As New SortedList(Of FolderLocation, CheckedFolder)(FolderLocationComparer.OrdinalIgnoreCase)
        For Each fl In tickedFolders
            If Not folders.ContainsKey(fl) Then folders.Add(fl, New CheckedFolder(fl, True))
        Next fl
        Return New List(Of CheckedFolder)(folders.Values)
    End Function

    ''' <summary>
    ''' Replaces every row of the monitored folder list. The first column gets empty text, because
    ''' it only shows the tick box, and the second shows the path. The FolderLocation is passed as
    ''' item data; the other methods read each row's Tag back as a FolderLocation.
    ''' </summary>
    Private Sub PopulateFolderList(ByVal folders As List(Of CheckedFolder))
        Me.monitoredFolderList.Clear()
        Dim items As New List(Of MusicBee.Controls.ListViewItemData)
        For Each fl In folders
            items.Add(New ListViewItemData(New String() {"", fl.Path.ToString}, fl.Path, fl.Checked))
        Next
        Me.monitoredFolderList.AddItems(items.ToArray)
        Me.monitoredFolderList.InvalidateGrid()
    End Sub

    Private Sub monitoredFoldersIgnoreCheck_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.IsDirty = True
        ' The size box is only editable while "ignore small files" is ticked.
        Me.monitoredFoldersIgnoreKb.Enabled = Me.monitoredFoldersIgnoreCheck.Checked
    End Sub

    Private Sub monitoredFoldersIgnoreKb_TextChanged(ByVal sender As Object, ByVal e As MusicBee.Controls.TextChangedEventArgs)
        Me.IsDirty = True
    End Sub

    Private Sub monitoredFoldersSweepToEnabled_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Same import guard as auto-organise. Resetting to the stored AutoSweep value undoes the
        ' click.
        If Library.IsImportInProgress Then
            Me.monitoredFoldersSweepToEnabled.Checked = Library.Settings.FolderMonitor.AutoSweep  ' temp until we invalidate appropriately
            ConfirmationDialog.ShowInformation("Setting cannot be changed while library tracks are being imported")
            Exit Sub
        End If
        Me.IsDirty = True
        Me.monitoredFoldersSweepButton.Enabled = Me.monitoredFoldersSweepToEnabled.Checked
        ' The sweep organiser opens by itself only on the first tick. Files are passed as Nothing
        ' because a sweep is set up with no file list.
        If Me.monitoredFoldersSweepToEnabled.Checked AndAlso Not Me.fileSweeperOpened Then
            Me.fileSweeperOpened = True
            OpenFileOrganiser(Nothing, FileOrganisationType.LibraryAutoSweep, False)
        End If
    End Sub

    Private Sub monitoredFoldersSweepButton_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If Library.IsImportInProgress Then
            ConfirmationDialog.ShowInformation("Setting cannot be changed while library tracks are being imported")
            Exit Sub
        End If
        ' Opens the sweep organiser on every click, provided no import is running. A cancel can
        ' untick the sweep checkbox through OpenFileOrganiser.
        OpenFileOrganiser(Nothing, FileOrganisationType.LibraryAutoSweep, False)
    End Sub

    Private Sub monitoredFoldersAddToLibrary_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.IsDirty = True
        ' Choosing "add to library" is one of the conditions ValidateMonitoredFolders checks, so
        ' the rules warning is re-evaluated.
        Me.ValidateMonitoredFolders()
    End Sub

    '################################ PLAYLISTS

    Private Sub playlistsFolder_TextChanged(ByVal sender As System.Object, ByVal e As MusicBee.Controls.TextChangedEventArgs)
        ' Only marks the panel dirty. The text is resolved and checked in
        ' playlistsFolder_Validating and UpdateConfiguration.
        Me.IsDirty = True
    End Sub

    ''' <summary>
    ''' Resolves a playlist folder text box to a location. Trailing whitespace is trimmed. An empty
    ''' or rooted path is returned as is, and a relative one is joined to the library root, so
    ''' "Playlists\" ends up under the library folder.
    ''' </summary>
    Private Function GetPlaylistsFolder(ByVal control As Controls.TextBox) As FolderLocation
        Dim path As New FolderLocation(control.Text.TrimEnd())
        If path.IsEmpty OrElse path.IsPathRooted Then Return path
        Return FolderLocation.BuildPath(Library.RootFolderPath, CStr(path))
    End Function

    Private Sub playlistsFolder_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        Dim folder As FolderLocation = Me.GetPlaylistsFolder(Me.playlistsFolder)
        ' An empty entry falls back to the stored playlists root, and the text box is rewritten in
        ' the same form the constructor uses.
        If folder.IsEmpty Then
            folder = Library.Playlists.RootFolderPath
            Me.playlistsFolder.Text = CStr(folder(Library.RootFolderPath))
        End If
        Dim folderStorage As Storage = StorageManager.GetStorage(folder)
        ' Storage that is not a mass-storage device cancels validation, so focus stays in the box
        ' until the entry changes.
        If Not folderStorage.IsMassStorageDevice Then
            e.Cancel = True
            Me.errorProvider.SetError(Me.playlistsFolder, Localisation.GetTranslation("Sys.msg.Fmbloyc", "Folder must be located on your computer"))
            Exit Sub
        End If
        ' A missing folder only shows an error and does not cancel validation, so the user can
        ' still move on.
        If Not folderStorage.FolderExists(folder) Then
            Me.errorProvider.SetError(Me.playlistsFolder, Localisation.GetTranslation("Sys.msg.Fonofo", "Folder not found"))
            Return
        End If
        Me.errorProvider.SetError(Me.playlistsFolder, "")
    End Sub

    Private Sub playlistsFolderSelector_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Using folderselector As New MusicBee.Controls.FolderBrowser()
            ' The browser opens at the resolved location, so a relative entry starts under the
            ' library root.
            folderselector.SelectedPath = Me.GetPlaylistsFolder(Me.playlistsFolder)
            folderselector.Description = Localisation.GetTranslation("Sys.msg.Strffp", "Select the root folder for playlists:")
            If folderselector.ShowDialog(Me) = DialogResult.OK Then
                Me.IsDirty = True
                Dim selectedPath As New FolderLocation(folderselector.SelectedPath)
                Me.playlistsFolder.Text = CStr(selectedPath(Library.RootFolderPath))
                ' Focusing the box means its Validating handler runs when the user next moves
                ' away.
                Me.playlistsFolder.Focus()
            End If
        End Using
    End Sub

    Private Sub playlistsExportToSelector_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Using folderselector As New MusicBee.Controls.FolderBrowser()
            ' Same flow as the playlists folder selector, for the export folder box.
            folderselector.SelectedPath = Me.GetPlaylistsFolder(Me.playlistsExportTo)
            folderselector.Description = Localisation.GetTranslation("Sys.msg.Strffep", "Select the root folder for exported playlists:")
            If folderselector.ShowDialog(Me) = DialogResult.OK Then
                Me.IsDirty = True
                Dim selectedPath As New FolderLocation(folderselector.SelectedPath)
                Me.playlistsExportTo.Text = CStr(selectedPath(Library.RootFolderPath))
                Me.playlistsExportTo.Focus()
            End If
        End Using
    End Sub

    Private Sub playlistsRelativePath_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Both base path boxes follow the relative-path option. When it is unticked,
        ' UpdateConfiguration saves them as empty anyway.
        Me.playlistsExportBaseFilePathFrom.Enabled = Me.playlistsRelativePath.Checked
        Me.playlistsExportBaseFilePathTo.Enabled = Me.playlistsRelativePath.Checked
    End Sub

    Private Sub playlistsFormat_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The warning is shown only for a switch from a stored MBP format to M3U, not when M3U was
        ' already the saved format.
        If Library.Playlists.Format = PlaylistFormat.Mbp AndAlso Me.playlistsFormat.SelectedIndex = 1 Then ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Main.msg.M3Upcscf", "WARNING: M3U playlists have restricted functionality and cannot store custom fields or include virtual files."))
    End Sub


End Class
