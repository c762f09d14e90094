' Shows the Auto-DJ options panel, loads its controls from AppSettings.AutoDjSettings, and writes
' them back before each preview or start. The constructor themes, lays out and fills every
' control, then sets _initialised so that change handlers stop ignoring programmatic changes.
' Preview and Start both call SaveSettings first and then hand off to NowPlayingQueue.AutoDj.
' Preview tracks arrive one at a time through a callback; they are gathered in _previewTracks,
' raised as TrackAdded, and later passed to the start call. Button captions double as state: the
' click handlers compare the text with the localised "Stop" to choose between starting and
' stopping.
Imports MusicBee.Media

Friend NotInheritable Class AutoDjPanel

    ''' <summary>
    ''' Raised by OnPreviewDone once a preview has finished or been stopped.
    ''' </summary>
    Public Delegate Sub FinishedHandler()
    ''' <summary>
    ''' Raised once for each track the preview run produces, in the order the tracks arrive.
    ''' </summary>
    Public Delegate Sub TrackAddedHandler(ByVal track As MediaFile)

    Public Event TrackAdded As TrackAddedHandler
    Public Event Finished As FinishedHandler

    ''' <summary>
    ''' Stays False for the whole constructor and is set only at its end. Until then, the ItemCheck
    ''' and ApplyFilter handlers skip their logic, so loading saved state does not trigger the
    ''' exclusion rules or open the filter dialog.
    ''' </summary>
    Private ReadOnly _initialised As Boolean = False
    ''' <summary>
    ''' Custom filter loaded from the recent queries. EditFilter replaces it and saves it, and the
    ''' tooltip shows it when it is not Nothing.
    ''' </summary>
    Private _filter As PlaylistCriteria
    ''' <summary>
    ''' Working folder list shown on btnSourceFolders. It is written to the settings only when
    ''' SaveSettings runs with optFolders checked.
    ''' </summary>
    Private _sourceFolders As List(Of FolderPath)
    ''' <summary>
    ''' Tracks gathered by the last preview. btnStart_Click hands them to the Auto-DJ and clears the
    ''' list, and each new preview clears it first.
    ''' </summary>
    Private ReadOnly _previewTracks As List(Of MediaFile) = New List(Of MediaFile)
    ''' <summary>
    ''' Number of auto-playlist rows in cboLibraries. Row 0 is the music library, rows
    ''' 1.._libraryCount are auto-playlists, and inbox and podcasts follow at _libraryCount+1 and
    ''' +2. With two auto-playlists, for example, inbox is row 3 and podcasts is row 4.
    ''' </summary>
    Private ReadOnly _libraryCount As Integer = 0
    ''' <summary>
    ''' Parallel to cboLibraries rows 1.._libraryCount: row i maps to _autoPlaylists(i - 1).
    ''' </summary>
    Private ReadOnly _autoPlaylists As List(Of SmartPlaylist2)

    Public Sub New()
        InitializeComponent()

        Localiser.ApplyControlTranslations("DJ", Nothing, Me.Controls)

        ' The hover style takes the theme's starting normal style, and only then is the normal
        ' style replaced by the skin's panel style, if the skin defines a back colour.
        Dim panelTheme As New Theme()
        panelTheme.HoverStyle = panelTheme.NormalStyle
        If Not BarImageRenderer.SkinColors.PanelStyle.BackColor.IsEmpty Then
            panelTheme.NormalStyle = BarImageRenderer.SkinColors.PanelStyle
        End If

        Dim delta As Integer
        ' The slider's fore colours are saved here and restored after the theming loop, so the
        ' panel style applied to every control does not overwrite them.
        Dim seekBarForeColor As Color = tbArtistBias._themeSet.NormalStyle.ForeColor
        Dim seekBarHoverForeColor As Color = tbArtistBias._themeSet.HoverStyle.ForeColor
        For Each control As TooltipControl In Me.Controls
            control.ApplyTheme(panelTheme.NormalStyle)
        Next
        tbArtistBias._themeSet.NormalStyle.ForeColor = seekBarForeColor
        tbArtistBias._themeSet.HoverStyle.ForeColor = seekBarHoverForeColor

        btnPreview.Text = Localiser.GetText("Main.btn.Preview", "Preview")
        UpdateStartButton()

        AddHandler btnPreview.Click, AddressOf btnPreview_Click
        AddHandler btnStart.Click, AddressOf btnStart_Click
        AddHandler optLibrary.CheckedChanged, AddressOf optLibrary_CheckedChanged
        AddHandler cboLibraries.ItemCheck, AddressOf cboLibraries_ItemCheck
        AddHandler optPlaylist.CheckedChanged, AddressOf optPlaylist_CheckedChanged
        AddHandler optFolders.CheckedChanged, AddressOf optFolders_CheckedChanged
        AddHandler btnSourceFolders.ButtonClick, AddressOf btnSourceFolders_Click
        AddHandler chkApplyFilter.CheckedChanged, AddressOf chkApplyFilter_CheckedChanged
        chkApplyFilter._hoverDelay = CType(750, Duration)
        AddHandler chkApplyFilter.ClickHandler, AddressOf chkApplyFilter_ShowToolTip
        AddHandler chkApplyFilter.MouseLeave, AddressOf chkApplyFilter_MouseLeave
        AddHandler btnEditFilter.Click, AddressOf btnEditFilter_Click
        AddHandler optRandom.CheckedChanged, AddressOf SelectionMode_CheckedChanged
        AddHandler optSimilarArtist.CheckedChanged, AddressOf optSimilarArtist_CheckedChanged
        AddHandler optHigherRating.CheckedChanged, AddressOf SelectionMode_CheckedChanged
        AddHandler optRecentlyAdded.CheckedChanged, AddressOf SelectionMode_CheckedChanged
        AddHandler chkSimilarity.CheckedChanged, AddressOf chkSimilarity_CheckedChanged
        AddHandler NowPlayingQueue.AutoDj.AutoDjStarted, AddressOf OnAutoDjStarted
        AddHandler NowPlayingQueue.AutoDj.AutoDjStopped, AddressOf OnAutoDjStopped

        tbArtistBias.ThumbSize = DisplayScale.ScaleSize(New Size(8, 11))
        ResizeAndTheme()

        ' At large display scale, every control at or below the mode header moves down by delta,
        ' and the panel grows by the same amount, so the header row gets extra room.
        If Not DisplayScale.IsLargeScale() Then
            Me.Height = DisplayScale.ScaleVertical(303)
        Else
            delta = 6 * DisplayScale.ScaleTable(2)
            Me.Height = DisplayScale.ScaleVertical(303) + delta
            Dim shiftTop As Integer = lblModeHeader.TopEdge
            For Each control As TooltipControl In Me.Controls
                If control.TopEdge >= shiftTop Then
                    control.TopEdge += delta
                End If
            Next
        End If

        ' Controls are chained left to right and top to bottom from each neighbour's edge, so
        ' localised captions of any length push the following controls along instead of
        ' overlapping them.
        cboPlaylist.TopEdge = cboLibraries.BottomEdge + 1
        btnSourceFolders.TopEdge = cboPlaylist.BottomEdge + 1
        CType(txtInitialSize, ScrollHost).LeftEdge = lblInitialSize.RightEdge + 3
        lblUpcoming.LeftEdge = CType(txtInitialSize, ScrollHost).RightEdge + 22
        CType(txtUpcoming, ScrollHost).LeftEdge = lblUpcoming.RightEdge + 3
        lblUpcomingSuffix.LeftEdge = CType(txtUpcoming, ScrollHost).RightEdge + 6
        tbArtistBias.LeftEdge = optSimilarArtist.RightEdge + 6
        lblDifferentArtist.LeftEdge = tbArtistBias.RightEdge + 14
        lblArtistGap._themeSet = panelTheme
        CType(txtArtistGap, ScrollHost).LeftEdge = lblArtistGap.RightEdge + 3
        cboSimilarityType.LeftEdge = chkSimilarity.RightEdge + 3
        lblMinSimilarity.LeftEdge = cboSimilarityType.RightEdge + 10
        CType(txtMinSimilarity, ScrollHost).LeftEdge = lblMinSimilarity.RightEdge + 3
        lblMinSimilarityPercent.LeftEdge = CType(txtMinSimilarity, ScrollHost).RightEdge + 8

        ' Widens Start to fit its caption plus 12 px of padding while keeping its right edge
        ' fixed. For example, a 100 px caption on an 80 px button gives delta 32: the width
        ' becomes 112, and both Start and Preview move 32 px left.
        Dim textSize As Size = TextRenderer.MeasureText(btnStart.Text, Fonts.BaseFont)
        delta = textSize.Width + 12 - btnStart.ItemWidth
        If delta > 0 Then
            btnStart.ItemWidth += delta
            btnStart.LeftEdge -= delta
            btnPreview.LeftEdge -= delta
        End If
        btnPreview.TopEdge = btnStart.BottomEdge + 1

        ' The rest of the constructor loads the saved settings into the controls. SaveSettings
        ' maps them back in the same way.
        txtInitialSize.Text = AppSettings.AutoDjSettings.ErrorInitialPlaylistSize.ToString()
        txtUpcoming.Text = AppSettings.AutoDjSettings.UpcomingTrackCount.ToString()
        _sourceFolders = AppSettings.AutoDjSettings.SourceFolders
        ' Folder and Playlist select their own option, and every other FileSource value, including
        ' library flag combinations and auto-playlist ids, selects the library option.
        Select Case AppSettings.AutoDjSettings.FileSource
            Case LibraryFilter.Folder
                optFolders.Checked = True
            Case LibraryFilter.Playlist
                optPlaylist.Checked = True
            Case Else
                optLibrary.Checked = True
        End Select

        cboLibraries.BeginUpdate()
        ' Row 0 is the plain music library, and auto-playlists are inserted before inbox and
        ' podcasts, which is what the _libraryCount offsets depend on.
        cboLibraries.AddItem(Localiser.GetText("Main.tree.MuLi", "music library"))
        Dim autoPlaylistSelected As Boolean = False
        _libraryCount = 0
        _autoPlaylists = New List(Of SmartPlaylist2)(AutoPlaylistStore.GetFilters())
        For Each autoPlaylist As SmartPlaylist2 In _autoPlaylists
            _libraryCount += 1
            cboLibraries.AddItem(Localiser.GetText("Main.tree.MuLi", "music library") & " (" & autoPlaylist.GetDisplayName() & ")")
            ' Saved library sources are stable ids derived from auto-playlist display names, so a
            ' renamed auto-playlist no longer matches and is left unchecked.
            If AppSettings.AutoDjSettings.LibrarySources.Contains(CInt(AutoPlaylistStore.GetStableId(autoPlaylist.GetDisplayName()))) Then
                autoPlaylistSelected = True
                cboLibraries.SetItemChecked(_libraryCount, True)
            End If
        Next
        cboLibraries.AddItems(New String() {Localiser.GetText("Main.tree.Inbox", "inbox"), Localiser.GetText("Main.tree.Podcasts", "podcasts")})
        ' The plain sources are restored from the FileSource flag bits only when no auto-playlist
        ' matched, because the two groups exclude each other.
        If Not autoPlaylistSelected Then
            cboLibraries.SetItemChecked(0, AppSettings.AutoDjSettings.FileSource > 0 AndAlso (AppSettings.AutoDjSettings.FileSource And LibraryFilter.MusicLibrary) = LibraryFilter.MusicLibrary)
            cboLibraries.SetItemChecked(_libraryCount + 1, AppSettings.AutoDjSettings.FileSource > 0 AndAlso (AppSettings.AutoDjSettings.FileSource And LibraryFilter.Inbox) = LibraryFilter.Inbox)
            cboLibraries.SetItemChecked(_libraryCount + 2, AppSettings.AutoDjSettings.FileSource > 0 AndAlso (AppSettings.AutoDjSettings.FileSource And LibraryFilter.Podcasts) = LibraryFilter.Podcasts)
            ' Guarantees at least one plain source is checked by falling back to the music
            ' library.
            If Not cboLibraries.GetItemChecked(0) AndAlso Not cboLibraries.GetItemChecked(_libraryCount + 1) AndAlso Not cboLibraries.GetItemChecked(_libraryCount + 2) Then
                cboLibraries.SetItemChecked(0, True)
            End If
        End If
        cboLibraries.EndUpdate()
        ' The drop-down shows at most 16 rows at once, or fewer when the list is shorter.
        cboLibraries.VisibleItemCount = If(cboLibraries.GetItemCount() < 16, cboLibraries.GetItemCount(), 16)

        cboPlaylist.BeginUpdate()
        For Each playlist As PlaylistFile In AppState.AppHost.GetPlaylists()
            cboPlaylist.AddItem(playlist)
        Next
        cboPlaylist.EndUpdate()
        cboPlaylist.VisibleItemCount = If(cboPlaylist.GetItemCount() < 16, cboPlaylist.GetItemCount(), 16)
        ' If the saved playlist can no longer be found, the panel falls back to the library option
        ' instead of showing an empty playlist choice.
        If optPlaylist.Checked Then
            Dim sourcePlaylist As PlaylistFile = AppState.AppHost.FindPlaylist(AppSettings.AutoDjSettings.SourcePlaylistUrl)
            If sourcePlaylist Is Nothing Then
                optLibrary.Checked = True
            Else
                cboPlaylist.Text = sourcePlaylist.ToString()
            End If
        End If
        If optFolders.Checked Then
            ShowSourceFolders(AppSettings.AutoDjSettings.SourceFolders)
        End If

        chkApplyFilter.Checked = AppSettings.AutoDjSettings.ApplyFilter
        CType(btnEditFilter, TooltipControl).Font = Fonts.SmallFont
        _filter = AppSettings.AutoDjSettings.LoadRecentQueries()
        txtArtistGap.Text = AppSettings.AutoDjSettings.MinimumArtistGap.ToString()
        chkSimilarity.Checked = AppSettings.AutoDjSettings.SimilarityEnabled
        optRandom.Text = optRandom.Text & " - " & Localiser.GetText("Main.menu.selby", "select by") & ":"
        optRandom.Checked = (AppSettings.AutoDjSettings.ShuffleMode = PlaybackOrder.Random)
        cboShuffleBy.LeftEdge = optRandom.RightEdge + 6

        ' Fixed shuffle-by entries occupy indices 0 to 4 (track, album, artist, work, grouping),
        ' and custom tags follow from index 5. Removing "1 " turns the translated count text into
        ' a plain word.
        Dim shuffleLabels As New List(Of String)(New String() {Localiser.GetText("Main.msg.Tracks1", "track").Replace("1 ", ""), Localiser.GetFieldLabel(TagCode.Album, "Album"), Localiser.GetFieldLabel(TagCode.Artist, "Artist"), Localiser.GetFieldLabel(TagCode.Work, "Work"), Localiser.GetFieldLabel(TagCode.Grouping, "Grouping")})
        For Each customTag As TagCode In TagReader.MediaCatalog.TagRegistry.CustomTagCodes
            shuffleLabels.Add(TagCache.GetTagName(customTag))
        Next
        If Localiser.LowerCaseLabels Then
            For index As Integer = 0 To shuffleLabels.Count - 1
                shuffleLabels(index) = shuffleLabels(index).ToLower()
            Next
        End If
        cboShuffleBy.AddItems(shuffleLabels.ToArray())
        ' TagGroup values from 15 up map to custom-tag rows. For example, ShuffleBy 17 gives index
        ' 5 + 17 - 15 = 7, and SaveSettings maps index 7 back to 15 + 7 - 5 = 17.
        Select Case AppSettings.AutoDjSettings.ShuffleBy
            Case TagGroup.Album
                cboShuffleBy.SelectedIndex = 1
            Case TagGroup.Artist
                cboShuffleBy.SelectedIndex = 2
            Case TagGroup.Work
                cboShuffleBy.SelectedIndex = 3
            Case TagGroup.Grouping
                cboShuffleBy.SelectedIndex = 4
            Case Is >= 15
                cboShuffleBy.SelectedIndex = 5 + CInt(AppSettings.AutoDjSettings.ShuffleBy) - 15
            Case Else
                cboShuffleBy.SelectedIndex = 0
        End Select

        optHigherRating.Checked = (AppSettings.AutoDjSettings.ShuffleMode = PlaybackOrder.HigherRating)
        optRecentlyAdded.Checked = (AppSettings.AutoDjSettings.ShuffleMode = PlaybackOrder.RecentAdded)
        ' Both the same-artist and different-artist modes are shown by one option. The direction
        ' is carried by the slider value.
        optSimilarArtist.Checked = (AppSettings.AutoDjSettings.ShuffleMode = PlaybackOrder.SameArtist OrElse AppSettings.AutoDjSettings.ShuffleMode = PlaybackOrder.DifferentArtist)
        ' Maps a bias in -1..1 onto a slider value in 1..0: bias 1 gives 0, bias 0 gives 0.5, and
        ' bias -1 gives 1. SaveSettings applies the inverse formula.
        tbArtistBias.Value = 0.5 - AppSettings.AutoDjSettings.SameArtistBias * 0.5
        cboSimilarityType.AddItem(Localiser.GetText("Dj.msg.trfrart", "tracks from artists"))
        cboSimilarityType.SelectedIndex = CInt(AppSettings.AutoDjSettings.SimilarityType)
        ' The rating is stored as a fraction and shown as a percentage, so 0.25 is displayed as
        ' 25.
        txtMinSimilarity.Text = (AppSettings.AutoDjSettings.MinimumArtistSimilarityRating * 100.0).ToString()
        _initialised = True
    End Sub

    Protected Overrides Sub OnResized()
        ' Start and Preview share one left edge, kept 10 px inside the right border. On a wide
        ' panel it is capped at 80 px past the Edit Filter button so the buttons stay near the
        ' other controls.
        Dim left As Integer = Me.Width - btnStart.ItemWidth - 10
        If left > btnEditFilter.RightEdge + 80 Then
            left = btnEditFilter.RightEdge + 80
        End If
        btnStart.LeftEdge = left
        btnPreview.LeftEdge = left
    End Sub

    Private Sub UpdateStartButton()
        ' While the Auto-DJ is running, Start reads "Stop" and Preview is disabled. btnStart_Click
        ' relies on this caption to decide what to do.
        If NowPlayingQueue.AutoDj.IsAutoDjActive Then
            btnStart.Text = Localiser.GetText("Main.btn.Stop", "Stop")
            btnPreview.EnabledFlag = False
            Return
        End If
        btnStart.Text = Localiser.GetText("DJ.btn.5FD00D9D", "Start DJ")
        btnPreview.EnabledFlag = True
    End Sub

    Private Sub SaveSettings()
        ' TryParse leaves 0 on unparsable text, so text such as "abc" or any value of 0 or less
        ' becomes the default of 15. Upcoming tracks falls back to 5 in the same way.
        Integer.TryParse(txtInitialSize.Text, AppSettings.AutoDjSettings.ErrorInitialPlaylistSize)
        If AppSettings.AutoDjSettings.ErrorInitialPlaylistSize <= 0 Then
            AppSettings.AutoDjSettings.ErrorInitialPlaylistSize = 15
        End If
        Integer.TryParse(txtUpcoming.Text, AppSettings.AutoDjSettings.UpcomingTrackCount)
        If AppSettings.AutoDjSettings.UpcomingTrackCount <= 0 Then
            AppSettings.AutoDjSettings.UpcomingTrackCount = 5
        End If
        AppSettings.AutoDjSettings.LibrarySources.Clear()

        Select Case True
            Case optLibrary.Checked
                AppSettings.AutoDjSettings.FileSource = LibraryFilter.None
                Dim autoPlaylistSelected As Boolean = False
                ' Rows 1.._libraryCount are auto-playlists. Each checked row adds its stable id,
                ' found through _autoPlaylists(index - 1).
                For index As Integer = 1 To _libraryCount
                    If cboLibraries.GetItemChecked(index) Then
                        autoPlaylistSelected = True
                        AppSettings.AutoDjSettings.LibrarySources.Add(CInt(AutoPlaylistStore.GetStableId(_autoPlaylists(index - 1).GetDisplayName())))
                    End If
                Next
                ' When an auto-playlist is chosen, FileSource holds the first selected
                ' auto-playlist's id cast to LibraryFilter instead of a combination of flags.
                If autoPlaylistSelected Then
                    AppSettings.AutoDjSettings.FileSource = CType(AppSettings.AutoDjSettings.LibrarySources(0), LibraryFilter)
                ElseIf AppSettings.AutoDjSettings.FileSource = LibraryFilter.None Then
                    If cboLibraries.GetItemChecked(0) Then
                        AppSettings.AutoDjSettings.FileSource = LibraryFilter.MusicLibrary
                    End If
                    If cboLibraries.GetItemChecked(_libraryCount + 1) Then
                        AppSettings.AutoDjSettings.FileSource = AppSettings.AutoDjSettings.FileSource Or LibraryFilter.Inbox
                    End If
                    If cboLibraries.GetItemChecked(_libraryCount + 2) Then
                        AppSettings.AutoDjSettings.FileSource = AppSettings.AutoDjSettings.FileSource Or LibraryFilter.Podcasts
                    End If
                End If
            Case optPlaylist.Checked
                ' With no playlist selected, the source falls back to the music library, and the
                ' saved playlist path is left unchanged.
                If cboPlaylist.SelectedItem Is Nothing Then
                    AppSettings.AutoDjSettings.FileSource = LibraryFilter.MusicLibrary
                Else
                    AppSettings.AutoDjSettings.FileSource = LibraryFilter.Playlist
                    AppSettings.AutoDjSettings.SourcePlaylistUrl = CType(cboPlaylist.SelectedItem, PlaylistFile).GetPath()
                End If
            Case optFolders.Checked
                AppSettings.AutoDjSettings.FileSource = LibraryFilter.Folder
                AppSettings.AutoDjSettings.SourceFolders = _sourceFolders
        End Select

        AppSettings.AutoDjSettings.ApplyFilter = chkApplyFilter.Checked
        ' Unlike the sizes above, the artist gap gets no default, so unparsable text saves 0.
        Integer.TryParse(txtArtistGap.Text, AppSettings.AutoDjSettings.MinimumArtistGap)
        AppSettings.AutoDjSettings.SimilarityType = CType(cboSimilarityType.SelectedIndex, Percentage)

        Select Case cboShuffleBy.SelectedIndex
            Case 1
                AppSettings.AutoDjSettings.ShuffleBy = TagGroup.Album
            Case 2
                AppSettings.AutoDjSettings.ShuffleBy = TagGroup.Artist
            Case 3
                AppSettings.AutoDjSettings.ShuffleBy = TagGroup.Work
            Case 4
                AppSettings.AutoDjSettings.ShuffleBy = TagGroup.Grouping
            Case Is >= 5
                AppSettings.AutoDjSettings.ShuffleBy = CType(15 + cboShuffleBy.SelectedIndex - 5, TagGroup)
            Case Else
                AppSettings.AutoDjSettings.ShuffleBy = TagGroup.Track
        End Select

        Select Case True
            Case optRandom.Checked
                AppSettings.AutoDjSettings.ShuffleMode = PlaybackOrder.Random
            Case optHigherRating.Checked
                AppSettings.AutoDjSettings.ShuffleMode = PlaybackOrder.HigherRating
            Case optRecentlyAdded.Checked
                AppSettings.AutoDjSettings.ShuffleMode = PlaybackOrder.RecentAdded
            Case optSimilarArtist.Checked
                ' Slider values below 0.5 mean same artist. Exactly 0.5, the zero bias, counts as
                ' different artist.
                AppSettings.AutoDjSettings.ShuffleMode = If(tbArtistBias.Value < 0.5, PlaybackOrder.SameArtist, PlaybackOrder.DifferentArtist)
        End Select

        AppSettings.AutoDjSettings.SimilarityEnabled = chkSimilarity.Checked
        AppSettings.AutoDjSettings.SameArtistBias = (0.5 - tbArtistBias.Value) * 2.0
        Dim minimumSimilarity As Double
        ' Unparsable text leaves 0. The entered percentage is divided by 100 to get the stored
        ' fraction, so "40" is saved as 0.4.
        Double.TryParse(txtMinSimilarity.Text, minimumSimilarity)
        minimumSimilarity /= 100.0
        ' The rating is written only when it differs from the stored value.
        If minimumSimilarity <> AppSettings.AutoDjSettings.MinimumArtistSimilarityRating Then
            AppSettings.AutoDjSettings.MinimumArtistSimilarityRating = minimumSimilarity
        End If
    End Sub

    Private Sub btnPreview_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The caption tells which state Preview is in: a button reading "Stop" ends a running
        ' preview.
        If btnPreview.Text = Localiser.GetText("Main.btn.Stop", "Stop") Then
            NowPlayingQueue.AutoDj.StopAutoDj(False)
            ' -1 marks a cancelled run. OnPreviewDone shows the "no tracks matched" message only
            ' when the count is exactly 0.
            OnPreviewDone(-1)
            Return
        End If
        Me.Cursor = Cursors.WaitCursor
        btnPreview.Cursor = Cursors.Default
        btnPreview.Text = Localiser.GetText("Main.btn.Stop", "Stop")
        _previewTracks.Clear()
        ' Settings are saved before filling, so the preview uses the options currently shown on
        ' screen.
        SaveSettings()
        ' The first callback runs once per generated track and the second once with the final
        ' count. The wait cursor and the "Stop" caption stay until OnPreviewDone resets them.
        NowPlayingQueue.AutoDj.FillAutoDj(Sub(track As MediaFile)
                                              _previewTracks.Add(track)
                                              RaiseEvent TrackAdded(track)
                                          End Sub, AddressOf OnPreviewDone)
    End Sub

    Private Sub OnPreviewDone(ByVal trackCount As Integer)
        Me.Cursor = Cursors.Default
        btnPreview.Text = Localiser.GetText("Main.btn.Preview", "Preview")
        ' A count of 0 means the criteria matched nothing. Any other count, including the -1 of a
        ' stopped preview, ends quietly.
        If trackCount = 0 Then
            MessageDialog.ShowInformation(Localiser.GetText("DJ.msg.Ntmtsc", "No tracks matched the selection criteria"))
        End If
        RaiseEvent Finished()
    End Sub

    Private Sub btnStart_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Settings are saved whether the Auto-DJ is being started or stopped.
        SaveSettings()
        If btnStart.Text = Localiser.GetText("Main.btn.Stop", "Stop") Then
            NowPlayingQueue.ToggleShuffling(False)
        Else
            Me.Cursor = Cursors.WaitCursor
            Try
                ' Previewed tracks are moved into a new list and the preview buffer is cleared.
                ' The second argument is True only when no preview tracks were waiting.
                Dim tracks As New IndexedList(Of MediaFile)()
                tracks.AddRange(_previewTracks)
                _previewTracks.Clear()
                NowPlayingQueue.AutoDj.StartAutoDjFromQueue(tracks, tracks.Count = 0)
            Finally
                ' Restoring the cursor in Finally keeps a failed start from leaving the wait
                ' cursor in place.
                Me.Cursor = Cursors.Default
            End Try
        End If
        UpdateStartButton()
    End Sub

    ''' <summary>
    ''' Both Auto-DJ events only refresh the button captions, so a start or stop from elsewhere in
    ''' the app is reflected here.
    ''' </summary>
    Private Sub OnAutoDjStarted()
        UpdateStartButton()
    End Sub

    Private Sub OnAutoDjStopped(ByVal e As PlayerEventArgs)
        UpdateStartButton()
    End Sub

    Private Sub optLibrary_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        cboLibraries.EnabledFlag = optLibrary.Checked
    End Sub

    ''' <summary>
    ''' Auto-playlist items and the plain sources (music library, inbox, podcasts) exclude each
    ''' other. Checking an auto-playlist clears every plain source, unchecking the last one is
    ''' refused, and touching a plain source clears every auto-playlist. The _initialised guard
    ''' keeps the constructor's own SetItemChecked calls out of this logic.
    ''' </summary>
    Private Sub cboLibraries_ItemCheck(ByVal sender As Object, ByVal e As ItemCheckEventArgs)
        If _initialised Then
            ' An auto-playlist row is being changed.
            If e.Index > 0 AndAlso e.Index <= _libraryCount Then
                If e.NewValue = CheckState.Checked Then
                    cboLibraries.SetItemChecked(0, False)
                    ' Clears inbox, podcasts and every later row, along with row 0 cleared above.
                    For index As Integer = _libraryCount + 1 To cboLibraries.GetItemCount() - 1
                        cboLibraries.SetItemChecked(index, False)
                    Next
                Else
                    Dim otherAutoPlaylistChecked As Boolean = False
                    For index As Integer = 1 To _libraryCount
                        If index <> e.Index AndAlso cboLibraries.GetItemChecked(index) Then
                            otherAutoPlaylistChecked = True
                        End If
                    Next
                    If Not otherAutoPlaylistChecked Then
                        ' Rewriting NewValue refuses to uncheck the only checked auto-playlist, so
                        ' a source always stays selected.
                        e.NewValue = CheckState.Checked
                    End If
                End If
            Else
                ' A plain source row was touched, so every auto-playlist is cleared.
                For index As Integer = 1 To _libraryCount
                    cboLibraries.SetItemChecked(index, False)
                Next
                If e.NewValue = CheckState.Unchecked Then
                    ' The row being changed is left out of each check because its pending state is
                    ' carried in e. If it was the last plain source checked, the uncheck is
                    ' reversed.
                    Dim libraryChecked As Boolean = e.Index <> 0 AndAlso cboLibraries.GetItemChecked(0)
                    Dim inboxChecked As Boolean = e.Index <> _libraryCount + 1 AndAlso cboLibraries.GetItemChecked(_libraryCount + 1)
                    Dim podcastsChecked As Boolean = e.Index <> _libraryCount + 2 AndAlso cboLibraries.GetItemChecked(_libraryCount + 2)
                    If Not libraryChecked AndAlso Not inboxChecked AndAlso Not podcastsChecked Then
                        e.NewValue = CheckState.Checked
                    End If
                End If
            End If
            ' Redraws the drop-down so the rows cleared during this event show their new state.
            cboLibraries.UpdateDisplay(True)
        End If
    End Sub

    Private Sub optPlaylist_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        cboPlaylist.EnabledFlag = optPlaylist.Checked
        ' Turning on the playlist option selects the first playlist when none is chosen and the
        ' list is not empty.
        If optPlaylist.Checked AndAlso cboPlaylist.SelectedIndex = -1 AndAlso cboPlaylist.GetItemCount() > 0 Then
            cboPlaylist.SelectedIndex = 0
        End If
    End Sub

    Private Sub optFolders_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        btnSourceFolders.EnabledFlag = optFolders.Checked
        ' An empty folder list gets the user's My Music folder, so the folder source never starts
        ' empty.
        If optFolders.Checked AndAlso _sourceFolders.Count = 0 Then
            _sourceFolders.Add(CType(FolderPath.GetSpecialFolderPath(Environment.SpecialFolder.MyMusic), FolderPath))
            ShowSourceFolders(_sourceFolders)
        End If
    End Sub

    ''' <summary>
    ''' Joins the folders with "; " into the button caption and copies the result to the tooltip, so
    ''' a long list that is cut off can still be read. An empty list gives an empty caption.
    ''' </summary>
    Private Sub ShowSourceFolders(ByVal folders As List(Of FolderPath))
        btnSourceFolders.Text = ""
        For Each folder As FolderPath In folders
            If btnSourceFolders.Text.Length = 0 Then
                btnSourceFolders.Text = folder.ToString()
            Else
                btnSourceFolders.Text &= "; " & folder.ToString()
            End If
        Next
        btnSourceFolders.TooltipText = btnSourceFolders.Text
    End Sub

    Private Sub btnSourceFolders_Click(ByVal sender As Object, ByVal e As EventArgs)
        Using dialog As New NetworkShareForm(Me.ParentForm, New Point(Program.DefaultLocation.X + 10, Program.DefaultLocation.Y + 30), Localiser.GetText("DJ.msg.AuSoFo", "Auto-DJ Source Folders"), Localiser.GetText("DJ.msg.Stftcmtywi", "Select the folders that contain music tracks you want included"))
            ' The dialog edits a new list. _sourceFolders is replaced only on OK, so Cancel leaves
            ' the current folders unchanged.
            Dim folders As New List(Of FolderPath)(_sourceFolders)
            Dim folderList As New SortedItemList(folders)
            dialog.LoadShares(folderList, DialogMode.SelectFolders)
            If dialog.ShowDialog() = DialogResult.OK Then
                ' Choosing folders also switches the source to folders.
                optFolders.Checked = True
                _sourceFolders = New List(Of FolderPath)()
                For Each folder As FolderPath In folderList
                    _sourceFolders.Add(folder)
                Next
                ShowSourceFolders(_sourceFolders)
            End If
        End Using
    End Sub

    Private Sub chkApplyFilter_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        btnEditFilter.EnabledFlag = chkApplyFilter.Checked
        ' The filter dialog opens only when the user checks the box, not when the constructor
        ' restores the saved state.
        If _initialised AndAlso chkApplyFilter.Checked Then
            EditFilter()
        End If
    End Sub

    Private Sub chkApplyFilter_ShowToolTip(ByVal sender As Object, ByVal e As EventArgs)
        If _filter IsNot Nothing Then
            ' Commas in the filter text become line breaks, so each condition appears on its own
            ' line below the "Filter:" heading.
            filterToolTip.Show(Localiser.GetText("DJ.help.Filter:", "Filter:") & Environment.NewLine & _filter.ToString().Replace(", ", Environment.NewLine), chkApplyFilter, New Point(18, 18), 60000)
        End If
    End Sub

    Private Sub chkApplyFilter_MouseLeave(ByVal sender As Object, ByVal e As EventArgs)
        filterToolTip.Hide(chkApplyFilter)
    End Sub

    Private Sub btnEditFilter_Click(ByVal sender As Object, ByVal e As EventArgs)
        EditFilter()
    End Sub

    Private Sub EditFilter()
        Using dialog As New SearchDialog(Program.DefaultLocation)
            ' With no filter yet, a new empty criteria object is edited. It is stored and saved to
            ' the recent queries only when the dialog is accepted.
            Dim filter As PlaylistCriteria = _filter
            If _filter Is Nothing Then
                filter = New PlaylistCriteria()
            End If
            dialog.EditCriteria(filter, Localiser.GetText("DJ.msg.AuCuFi", "AutoDJ Custom Filter"), Localiser.UpdateButtonText, True, FolderPath.Combine(AppEnvironment.DataFolder, "Filters"))
            If dialog.ShowModal(Me) = DialogOutcome.Accepted Then
                _filter = filter
                AppSettings.AutoDjSettings.SaveRecentQueries(filter)
            End If
        End Using
    End Sub

    Private Sub optSimilarArtist_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' The bias slider only takes effect in the similar-artist mode.
        tbArtistBias.EnabledFlag = optSimilarArtist.Checked
    End Sub

    Private Sub SelectionMode_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Shared by the random, higher-rating and recently-added options. The shuffle-by choice is
        ' enabled only in random mode.
        cboShuffleBy.EnabledFlag = optRandom.Checked
    End Sub

    Private Sub chkSimilarity_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' The similarity type and minimum percentage are editable only while similarity is
        ' enabled.
        cboSimilarityType.EnabledFlag = chkSimilarity.Checked
        txtMinSimilarity.EnabledFlag = chkSimilarity.Checked
    End Sub
End Class
