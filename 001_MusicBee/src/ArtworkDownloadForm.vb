' Lets the user fetch artwork for the given tracks in one of three modes: artist thumbnails, album
' covers, or movie artwork for soundtracks. LoadTracks sets the mode and calls FillList, which
' builds a deduplicated, sorted _entries array; the grid reads that array through callbacks.
' Searches run on background threads (SearchAll through BackgroundRunner, or SearchEntry per row),
' and each one calls QueryEntry to fill _results and _selectedIndex under a lock. Image downloads
' are cached as temp files named from the sanitized entry name plus the source kind, and the save
' methods read them back. _entries, _results, _selectedIndex and _included are parallel arrays
' indexed by grid row, and every UI change from a worker thread goes through Program.InvokeOnUi.
Imports MusicBee.Media

Partial Friend NotInheritable Class ArtworkDownloadForm

    ''' <summary>
    ''' Set back to False by StopSearch and SearchCompleted; while it is True, HandleFormClosing
    ''' asks the user before closing.
    ''' </summary>
    Public Retrieving As Boolean = False ' flag that image retrieval is in progress
    ''' <summary>
    ''' Loaded from the saved category in the constructor, then replaced by LoadTracks and
    ''' Mode_Click; it decides the branch taken in FillList, QueryEntry, ShowImages and the save
    ''' paths.
    ''' </summary>
    Public Source As ArtworkSource ' number 0-2 identifying which radiobutton is selected
    ''' <summary>
    ''' Reset before each save loop and increased by SaveArtistImage, SaveAlbumImage and each movie
    ''' match in QueryEntry; the final value goes to the status bar.
    ''' </summary>
    Public UpdatedCount As Integer = 0

    ''' <summary>
    ''' The containing form; it receives the accept and cancel buttons, is hidden during Apply_Click
    ''' and is shown again after a movie search leaves unmatched titles.
    ''' </summary>
    Private ReadOnly _host As ArtworkDownloadForm2

    ''' <summary>
    ''' When False, UpdateControls leaves executeButton.Text alone.
    ''' </summary>
    Private _updateButtonText As Boolean = True ' flag that the execute button text needs changing depending on whether other controls are visible
    ''' <summary>
    ''' When True, selecting a row shows its candidate images, QueryEntry stops before downloading,
    ''' and rows with no chosen image cannot be checked.
    ''' </summary>
    Private _singleFile As Boolean = False ' flag that this is a single file getting processed
    ''' <summary>
    ''' Read only by SearchAll, which skips rows whose flag is False.
    ''' </summary>
    Private _included() As Boolean ' flag that this file is included in the search
    Private _files As IList(Of MediaFile) ' the selected files
    ''' <summary>
    ''' Per row, an array of (source kind, location) pairs, or Nothing until QueryEntry stores it;
    ''' slot k feeds image box k + 1, and an empty location means no match. Reads and writes are
    ''' wrapped in SyncLock _results.
    ''' </summary>
    Private _results As KeyValuePair(Of ArtworkSourceKind, FilePath2)()() ' the artwork found
    ''' <summary>
    ''' Rows for which ShowImages has already started a SearchEntry thread, so selecting a row again
    ''' does not start another one.
    ''' </summary>
    Private ReadOnly _searchedIndexes As New List(Of Integer)
    ''' <summary>
    ''' Rows that had a picture dropped onto box 0; ShowImages then loads that row's "_0.dat" temp
    ''' file instead of the current artwork.
    ''' </summary>
    Private ReadOnly _pastedIndexes As New HashSet(Of Integer)
    ''' <summary>
    ''' -1 means nothing chosen and the row is skipped when saving, 0 means the pasted picture in
    ''' box 0, and n of 1 or more means image box n, that is _results(row)(n - 1).
    ''' </summary>
    Private _selectedIndex() As Integer ' the user's selected index for each file
    ''' <summary>
    ''' Rebuilt in album mode by FillList. The key is the "Album - AlbumArtist" string, matched
    ''' without regard to case, which is also the entry's Name, so any entry can look up its tracks;
    ''' tracks(0) stands for the album in queries, display and saving.
    ''' </summary>
    Private _albumTracks As Dictionary(Of String, List(Of MediaFile)) ' mapping of album-albumartist name to tracks
    ''' <summary>
    ''' Used as the total in SearchAll's "n of total" progress text.
    ''' </summary>
    Private _totalCount As Integer ' the total number of files
    Private ReadOnly _tempFolder As FolderPath = FolderPath.acpw(AppEnvironment.adin, "TempDownloadedArtwork") ' the directory where downloaded images will be temporarily stored
    ''' <summary>
    ''' Maps the chosen box index k to the source kind used in SaveArtistImage's temp file name;
    ''' album mode uses TagSettings.ArtworkSettings.Providers instead.
    ''' </summary>
    Private ReadOnly _artworkKinds() As ArtworkSourceKind = New ArtworkSourceKind() {ArtworkSourceKind.FanArt}
    ''' <summary>
    ''' Keyed by movie title; SecondaryText holds the substitute id and TertiaryText the user's
    ''' custom search text. StoreMappings writes these back.
    ''' </summary>
    Private ReadOnly _mappings As Dictionary(Of String, StringTriplet)
    ''' <summary>
    ''' After a movie search these entries become the new _entries, so the user can edit their
    ''' search text and search again.
    ''' </summary>
    Private ReadOnly _noResults As New List(Of ImageEntry) ' files that got no results, to display when complete
    Private _listMoved As Boolean = False ' whether the listview has already been moved up into place (and buttons renamed)
    Private _soundtracksOnly As Boolean = True
    ''' <summary>
    ''' The row whose movie cell editTextBox currently covers; CommitEdit writes into this row.
    ''' </summary>
    Private _editIndex As Integer = 0 ' the index of the item currently being edited
    Private _imageBoxes() As ImageBox ' the image boxes
    Private _imageLabels() As TextLabel ' descriptions of the above
    Private _sizeLabels() As TextLabel ' dimensions of the above
    ''' <summary>
    ''' Row i of resultsList is _entries(i); the array is replaced wholesale by FillList and by
    ''' SearchCompleted.
    ''' </summary>
    Private _entries() As ImageEntry ' data per queried path
    Private _downloadThreads() As Threading.Thread ' threads to download the artworks
    ''' <summary>
    ''' Passed to BackgroundRunner.ajwj by StopSearch to cancel the running job.
    ''' </summary>
    Private _searchId As Integer = 0 ' the ID associated with the current search
    ''' <summary>
    ''' Columns 0 to 3 in this order; GetCellText and List_MouseClick depend on those numbers (1
    ''' name, 2 movie, 3 status).
    ''' </summary>
    Private ReadOnly _checkColumn As New GridControlBase.ListColumn()
    Private ReadOnly _nameColumn As New GridControlBase.ListColumn()
    Private ReadOnly _movieColumn As New GridControlBase.ListColumn()
    Private ReadOnly _messageColumn As New GridControlBase.ListColumn()

    ''' <summary>
    ''' Controls must exist (InitializeComponent) before the saved settings, columns and themes are
    ''' applied, and layout is suspended so the many position changes are applied once at
    ''' ResumeLayout.
    ''' </summary>
    Public Sub New(ByVal host As ArtworkDownloadForm2)
        _host = host
        SuspendLayout()
        InitializeComponent()

        ' Get previously stored mappings from settings file
        _mappings = SoundtrackMappings.GetMappings()

        Source = CType(SettingsStore.ArtworkDownloaderSettings.Category, ArtworkSource)
        previewCheckBox.Checked = SettingsStore.ArtworkDownloaderSettings.Preview
        _checkColumn.rcl = ""
        _checkColumn.rct(CheckBoxControl2.TextInset)
        _nameColumn.rco = "nameColumn"
        _movieColumn.rco = "movieColumn"
        _movieColumn.rcl = "movie"
        _messageColumn.rco = "messageColumn"
        _messageColumn.rcl = "status"
        ' The column order fixed here is the column numbering GetCellText switches on.
        resultsList.qnn = New GridControlBase.ListColumn() {_checkColumn, _nameColumn, _movieColumn, _messageColumn}
        ' The grid pulls text and check state from _entries on demand, so refilling the list only
        ' needs a new row count (qus).
        resultsList.SetCallbacks(AddressOf GetCellText, AddressOf IsEntryChecked, AddressOf SetEntryChecked)
        Localiser.ApplyTranslations("ArtA", Me.Controls)

        instructionsLabel.Font = Fonts.SmallFont ' font for instructions / resize therefore needed
        ResizeAndTheme()

        ' colors
        editHintLabel._themeSet.hac = BarImageRenderer.SkinColors.xtr.xue
        sourceLabel._themeSet.hac = BarImageRenderer.SkinColors.xtr.xue
        artistTypesLabel._themeSet.hac = BarImageRenderer.SkinColors.xtr.xue

        ' ArtistTypes is a bitmask: 1 artists, 2 album artist, 4 record company. A stored 0 would
        ' collect no names in FillList, so it falls back to artists only.
        If SettingsStore.ArtworkDownloaderSettings.ArtistTypes = 0 Then SettingsStore.ArtworkDownloaderSettings.ArtistTypes = &H1

        ' Lays the three type check boxes out in a row after artistRadio, with 10 and then 5
        ' scaled pixels between them.
        artistCheckBox.LeftEdge = artistRadio.RightEdge + DisplayScale.ScaleTable(10)
        albumArtistCheckBox.LeftEdge = artistCheckBox.RightEdge + DisplayScale.ScaleTable(5)
        recordLabelCheckBox.LeftEdge = albumArtistCheckBox.RightEdge + DisplayScale.ScaleTable(5)
        ' Unpacks the mask; for example, ArtistTypes = 5 checks the artist and record-label boxes
        ' and leaves album artist unchecked.
        artistCheckBox.Checked = (SettingsStore.ArtworkDownloaderSettings.ArtistTypes And &H1) = &H1
        albumArtistCheckBox.Checked = (SettingsStore.ArtworkDownloaderSettings.ArtistTypes And 2) = 2
        recordLabelCheckBox.Checked = (SettingsStore.ArtworkDownloaderSettings.ArtistTypes And 4) = 4
        selectAllCheckBox.Checked = True ' select all
        selectAllCheckBox.LeftEdge = resultsList.LeftEdge + 5

        resultsList.qvd(7)

        ' theme
        selectionMarker._themeSet.hac.gyq = BarImageRenderer.SkinColors.xtk.hac.gza(0.5)
        applyButton.ApplyButtonLayout(ArrangeMode.Secondary)
        executeButton.ApplyButtonType(ArrangeMode.Accept)
        cancelButton.ApplyButtonType(ArrangeMode.Cancel)

        ResumeLayout()

        ' Makes Enter run Execute_Click and Escape trigger cancelButton on the host.
        host.AcceptButton = executeButton
        host.CancelButton = cancelButton
        AddHandler selectAllCheckBox.Click, AddressOf SelectAll_Click
        AddHandler albumRadio.Click, AddressOf Mode_Click
        AddHandler artistRadio.Click, AddressOf Mode_Click
        ' The artist-type check boxes share Mode_Click, so changing them refills the list, and
        ' FillList then saves the new mask.
        AddHandler artistCheckBox.Click, AddressOf Mode_Click
        AddHandler albumArtistCheckBox.Click, AddressOf Mode_Click
        AddHandler recordLabelCheckBox.Click, AddressOf Mode_Click
        AddHandler movieRadio.Click, AddressOf Mode_Click
        ' Refilling makes movie mode re-apply its genre filter with the new setting.
        AddHandler soundtracksOnlyCheckBox.Click, Sub(sender As Object, e As EventArgs)
                                                      _soundtracksOnly = soundtracksOnlyCheckBox.Checked
                                                      FillList()
                                                  End Sub
        resultsList.qpx(AddressOf List_ItemCheck)
        resultsList.qqf(AddressOf List_Scroll)
        resultsList.qrh(AddressOf List_MouseClick)
        resultsList.qpp(AddressOf List_SelectionChanged)
        ' Up and Down move the editor one row, clamped to 0 and qth() - 1. Return moves down, and
        ' on the last row it commits and closes the editor instead. Moving goes through BeginEdit,
        ' which commits the current row first because the index changes.
        AddHandler editTextBox.KeyDown, Sub(sender As Object, e As KeyEventArgs)
                                            Dim index = _editIndex
                                            Dim original = index
                                            If e.KeyCode = Keys.Up Then
                                                If index > 0 Then index -= 1
                                            ElseIf e.KeyCode = Keys.Down Then
                                                If index < resultsList.qth() - 1 Then index += 1
                                            ElseIf e.KeyCode = Keys.Return Then
                                                If index < resultsList.qth() - 1 Then
                                                    index += 1
                                                Else
                                                    CommitEdit()
                                                    editTextBox.SetEnabled(False)
                                                End If
                                            End If
                                            If index <> original Then BeginEdit(index)
                                        End Sub
        ' Tab moves the editor to the next row; any other key delivered through this handler moves
        ' it to the previous row, if there is one.
        editTextBox.ajyo(Sub(sender As Object, e As KeyCancelEventArgs)
                             If e.Key = Keys.Tab Then
                                 If _editIndex < resultsList.qth() - 1 Then BeginEdit(_editIndex + 1)
                             ElseIf _editIndex > 0 Then
                                 BeginEdit(_editIndex - 1)
                             End If
                         End Sub)
        previewCheckBox.AddCheckedChanged(AddressOf Preview_CheckedChanged)
        AddHandler cancelButton.Click, AddressOf Cancel_Click
        AddHandler executeButton.Click, AddressOf Execute_Click
        AddHandler applyButton.Click, AddressOf Apply_Click
    End Sub

    ''' <summary>
    ''' Cancels the background job first, then any image download threads.
    ''' </summary>
    Private Sub StopSearch()
        If Retrieving Then
            BackgroundRunner.ajwj(_searchId)
            Retrieving = False
        End If
        AbortDownloads()
    End Sub

    ''' <summary>
    ''' Only live threads are aborted and their slots cleared; finished threads stay in the array
    ''' until the next ShowImages overwrites them.
    ''' </summary>
    Private Sub AbortDownloads()
        ' Kill any downloading threads
        If _downloadThreads Is Nothing Then Return
        For i = 0 To _downloadThreads.Length - 1
            If _downloadThreads(i) IsNot Nothing AndAlso _downloadThreads(i).IsAlive Then
                _downloadThreads(i).Abort()
                _downloadThreads(i) = Nothing
            End If
        Next
    End Sub

    ''' <summary>
    ''' The checks run in order. Escape with the editor open only closes the editor. Then, while
    ''' retrieving, a user or owner close asks to abort. If the close survives, the search is
    ''' stopped and unsaved artist or album choices may be saved.
    ''' </summary>
    Public Sub HandleFormClosing(e As FormClosingEventArgs)
        If editTextBox.GetEnabled() AndAlso FileServices.yfc(Keys.Escape) Then
            e.Cancel = True
            editTextBox.SetEnabled(False) ' close edit box
            Return
        End If
        If Retrieving Then
            If e.CloseReason = CloseReason.UserClosing OrElse e.CloseReason = CloseReason.FormOwnerClosing Then
                ' The default answer is No, and any answer other than Yes keeps the form open.
                If MessageDialog.ShowConfirmation(MessageBoxIcon.Exclamation, Localiser.GetText("ArtA.msg.Iasbret", "Images are still being retrieved - do you want to abort the process?"), MessageBoxButtons.YesNo, DialogResult.No) <> DialogResult.Yes Then e.Cancel = True
            End If
        End If
        If e.Cancel Then Return
        ' Background work is stopped before saving, so the saves read temp files with no search or
        ' download threads still running.
        StopSearch()
        If HasChanges() Then
            Dim result = MessageDialog.ShowConfirmation(MessageBoxIcon.Question, Localiser.GetText("NPL.msg.Oomvhbc-dy", "One or more values has been changed - do you want to save the changes?"), MessageBoxButtons.YesNoCancel, DialogResult.Cancel)
            If result = DialogResult.Cancel Then
                e.Cancel = True
            ElseIf result = DialogResult.Yes Then
                ' Only artist and album choices are saved here; movie artwork is saved as it is
                ' matched, during QueryEntry.
                If Source = ArtworkSource.Artist Then
                    SaveArtistImages()
                ElseIf Source = ArtworkSource.Album Then
                    SaveAlbumImages()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' A mode of -1 keeps the Source loaded from settings. The mode radio is checked before
    ''' UpdateControls so the dependent controls are enabled to match.
    ''' </summary>
    Public Sub LoadTracks(files As IList(Of MediaFile), mode As ArtworkSource)
        _files = files
        If mode <> CType(-1, ArtworkSource) Then Source = mode
        Select Case Source
            Case ArtworkSource.Artist
                artistRadio.aoju = True
                Me.ActiveControl = artistRadio
            Case ArtworkSource.Album
                albumRadio.aoju = True
                Me.ActiveControl = albumRadio
            Case ArtworkSource.Movie
                movieRadio.aoju = True
                Me.ActiveControl = movieRadio
        End Select

        UpdateControls()

        ' The soundtracks-only filter starts on only if at least one track has a Soundtrack or
        ' Musical genre; otherwise every album would be filtered out, so it starts off. FillList's
        ' filter also accepts OST, but this check does not.
        _soundtracksOnly = False
        For i = 0 To files.Count - 1
            Dim genres = files(i).aejs(TagCode.Genre)
            If TextUtilities.ContainsWithin(genres, "Soundtrack", Integer.MaxValue) OrElse TextUtilities.ContainsWithin(genres, "Musical", Integer.MaxValue) Then
                _soundtracksOnly = True
                Exit For
            End If
        Next
        soundtracksOnlyCheckBox.Checked = _soundtracksOnly

        FillList()
    End Sub

    ''' <summary>
    ''' Rebuilds _entries for the current Source from _files, removing duplicates
    ''' case-insensitively, deciding each entry's initial check and status, and sorting with
    ''' ImageEntryComparer before telling the grid the new row count.
    ''' </summary>
    Private Sub FillList()
        resultsList.aohb = -1
        resultsList.__nfaa4735e26e9f2f6504cc52d()

        _nameColumn.rcs = 0
        _movieColumn.rcs = 0
        _messageColumn.rcs = 0

        Select Case Source
            Case ArtworkSource.Artist
                SaveArtistTypes()

                _nameColumn.rcp = 323
                _movieColumn.rcp = 0
                _messageColumn.rcp = 230
                resultsList.qve()
                ' Column headers follow the mode: the artist tag name in artist mode, the album
                ' tag name otherwise.
                _nameColumn.rcl = TagCache.GetTagName(TagCode.Artist)

            Case ArtworkSource.Album
                _nameColumn.rcp = 323
                _movieColumn.rcp = 0
                _messageColumn.rcp = 230
                resultsList.qve()
                _nameColumn.rcl = TagCache.GetTagName(TagCode.Album)

            Case ArtworkSource.Movie
                _nameColumn.rcp = 220
                _movieColumn.rcp = 210
                _messageColumn.rcp = 160

                resultsList.qve()
                _nameColumn.rcl = TagCache.GetTagName(TagCode.Album)

        End Select

        ' When Localiser.agbl is set, the name header is lowercased like the fixed "movie" and
        ' "status" headers.
        If Localiser.agbl Then
            _nameColumn.rcl = _nameColumn.rcl.ToLower()
        End If

        resultsList.Refresh()
        resultsList.Cursor = Cursors.WaitCursor

        Dim entries As New List(Of ImageEntry)
        ' Case-insensitive, so "Abba" and "ABBA" produce one entry, named by whichever spelling
        ' comes first.
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim cached As HashSet(Of String) = Nothing
        Dim lowQuality As HashSet(Of String) = Nothing

        Select Case Source
            Case ArtworkSource.Artist
                ' cached and lowQuality hold sanitized names. A cached artist starts unchecked as
                ' AlreadyDownloaded; an uncached one that still has a non-empty thumb is marked
                ' LowQualityCached.
                cached = ArtistData.ArtistThumbs.GetCachedNames()
                lowQuality = ArtistData.ArtistThumbs.GetNonEmptyThumbNames()
            Case ArtworkSource.Album
                _albumTracks = New Dictionary(Of String, List(Of MediaFile))(StringComparer.OrdinalIgnoreCase)
            Case ArtworkSource.Movie
                cached = SoundtrackMappings.GetLibraryFolderNames()
        End Select

        Dim entry As ImageEntry

        For Each track As MediaFile In _files

            Select Case Source

                Case ArtworkSource.Artist
                    Dim names As New List(Of String)
                    ' Collects names by mask bit; for example, ArtistTypes = 3 gathers every
                    ' artist on the track plus its album artist.
                    If (SettingsStore.ArtworkDownloaderSettings.ArtistTypes And &H1) = &H1 Then names.AddRange(track.aejt(TagCode.Artists, True))
                    If (SettingsStore.ArtworkDownloaderSettings.ArtistTypes And 2) = 2 Then names.Add(track.GetTagValue(TagCode.AlbumArtist))
                    If (SettingsStore.ArtworkDownloaderSettings.ArtistTypes And 4) = 4 Then names.AddRange(track.aejs(TagCode.RecordCompany))

                    For Each artistName In names
                        If String.IsNullOrEmpty(artistName) OrElse Not seen.Add(artistName) Then Continue For
                        Dim key = TempFiles.SanitizeFileName(artistName)
                        entry = New ImageEntry(Not cached.Contains(key), artistName)
                        If entry.Selected AndAlso lowQuality.Contains(key) Then entry.Status = EntryStatus.LowQualityCached
                        entries.Add(entry)
                    Next

                Case ArtworkSource.Album

                    ' Tracks without an album are skipped. The first track of each album decides
                    ' the initial check (unchecked if it already has artwork), and every track of
                    ' the album is collected for saving.
                    Dim albumKey = track.GetTagValue(TagCode.Album) & " - " & track.GetTagValue(TagCode.AlbumArtist)
                    If track.HasAlbum() Then
                        If seen.Add(albumKey) Then entries.Add(New ImageEntry(Not ArtworkService2.HasArtwork(track), albumKey))
                        Dim tracks As List(Of MediaFile) = Nothing
                        If Not _albumTracks.TryGetValue(albumKey, tracks) Then
                            tracks = New List(Of MediaFile)
                            _albumTracks.Add(albumKey, tracks)
                        End If
                        tracks.Add(track)
                    End If

                Case ArtworkSource.Movie
                    ' When Artist equals AlbumArtist, ignoring case, the title is just the album.
                    ' Otherwise it is "Album--Title", so a track by "X" on album "Hits" by
                    ' "Various", titled "Song", becomes "Hits--Song".
                    Dim title = If(String.Compare(track.GetTagValue(TagCode.Artist), track.GetTagValue(TagCode.AlbumArtist), StringComparison.OrdinalIgnoreCase) = 0, track.GetTagValue(TagCode.Album), track.GetTagValue(TagCode.Album) & "--" & track.GetTagValue(TagCode.Title))
                    Dim genres = track.aejs(TagCode.Genre)
                    If track.HasAlbum() AndAlso (Not _soundtracksOnly OrElse TextUtilities.ContainsWithin(genres, "Soundtrack", Integer.MaxValue) OrElse TextUtilities.ContainsWithin(genres, "Musical", Integer.MaxValue) OrElse TextUtilities.ContainsWithin(genres, "OST", Integer.MaxValue)) AndAlso seen.Add(title) Then
                        entry = New ImageEntry(Not cached.Contains(TempFiles.SanitizeFileName(title)), title)
                        ' Titles whose sanitized name is already in the library folder list start
                        ' unchecked and locked, so checking and select-all cannot include them.
                        entry.Locked = Not entry.Selected
                        Dim mapping As StringTriplet = Nothing
                        ' A stored mapping restores the substitute id and custom text. A checked
                        ' title with no stored id becomes Pending; one with any stored id,
                        ' including "null", is unchecked with NoMatch status.
                        If _mappings.TryGetValue(title, mapping) Then
                            entry.SubstituteId = mapping.SecondaryText
                            entry.CustomText = mapping.TertiaryText
                            If entry.Selected Then
                                If String.IsNullOrEmpty(mapping.SecondaryText) Then
                                    entry.Status = EntryStatus.Pending
                                Else
                                    entry.Selected = False
                                    entry.Status = EntryStatus.NoMatch
                                End If
                            End If
                        End If
                        entries.Add(entry)
                    End If

            End Select
        Next

        ' After sorting, checked rows come first, then rows by status, then by name, and row
        ' numbers refer to this order from here on.
        entries.Sort(New ImageEntryComparer())
        _entries = entries.ToArray()
        resultsList.qus(entries.Count)
        resultsList.qvh()
        resultsList.Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' Rebuilds the mask from the three check boxes, falling back to 1 when none is checked, so
    ''' FillList never reads an empty mask.
    ''' </summary>
    Private Sub SaveArtistTypes()
        SettingsStore.ArtworkDownloaderSettings.ArtistTypes = 0
        If artistCheckBox.Checked Then SettingsStore.ArtworkDownloaderSettings.ArtistTypes = SettingsStore.ArtworkDownloaderSettings.ArtistTypes Or &H1
        If albumArtistCheckBox.Checked Then SettingsStore.ArtworkDownloaderSettings.ArtistTypes = SettingsStore.ArtworkDownloaderSettings.ArtistTypes Or &H2
        If recordLabelCheckBox.Checked Then SettingsStore.ArtworkDownloaderSettings.ArtistTypes = SettingsStore.ArtworkDownloaderSettings.ArtistTypes Or &H4
        If SettingsStore.ArtworkDownloaderSettings.ArtistTypes = 0 Then SettingsStore.ArtworkDownloaderSettings.ArtistTypes = 1
    End Sub

    ''' <summary>
    ''' Locked rows keep their current state.
    ''' </summary>
    Private Sub SelectAll_Click(sender As Object, e As EventArgs)
        ' Toggle the selection of all non-restricted files
        For i = 0 To _entries.Length - 1
            If _entries(i).Locked Then Continue For
            _entries(i).Selected = selectAllCheckBox.Checked
        Next
        resultsList.Refresh()
    End Sub

    ''' <summary>
    ''' Column 2 shows CustomText, or the name for locked rows without custom text. Column 3 text
    ''' depends on status: Pending, and column 0, yield "".
    ''' </summary>
    Private Function GetCellText(row As Integer, column As Integer) As String
        Dim entry = _entries(row)
        Select Case column
            Case 1 : Return entry.Name
            Case 2 : Return If(entry.Locked AndAlso entry.CustomText Is Nothing, entry.Name, entry.CustomText)
            Case 3
                Select Case entry.Status
                    Case EntryStatus.Message : Return entry.Message
                    Case EntryStatus.LowQualityCached : Return Localiser.GetText("ArtA.msg.Lqicach", "Low quality image cached")
                    Case EntryStatus.NoMatch : Return Localiser.NoMatchText
                    Case EntryStatus.AlreadyDownloaded : Return Localiser.GetText("ArtA.msg.Aadownl", "Image already downloaded")
                End Select
        End Select
        Return ""
    End Function

    Private Function IsEntryChecked(row As Integer) As Boolean
        Return _entries(row).Selected
    End Function

    Private Sub SetEntryChecked(row As Integer, value As Boolean)
        _entries(row).Selected = value
    End Sub

    ''' <summary>
    ''' Locked rows, and rows in single-file mode with no chosen image (-1), are forced back to
    ''' unchecked before the value is stored.
    ''' </summary>
    Private Sub List_ItemCheck(sender As Object, e As ItemCheckEventArgs)
        If _entries(e.Index).Locked OrElse (_singleFile AndAlso _selectedIndex(e.Index) = -1) Then e.NewValue = CheckState.Unchecked
        _entries(e.Index).Selected = e.NewValue = CheckState.Checked
    End Sub

    Private Sub List_Scroll(sender As Object, e As ScrollEventArgs)
        If editTextBox.GetEnabled() Then
            CommitEdit()
            editTextBox.SetEnabled(False)
        End If
    End Sub

    ''' <summary>
    ''' A click in column 1 toggles the check, except in single-file mode or on locked rows. In
    ''' movie mode, a click in column 2, or in column 0 on a checked row, opens the editor; AndAlso
    ''' binds tighter than OrElse, so the check-state test applies only to column 0.
    ''' </summary>
    Private Sub List_MouseClick(sender As Object, e As MouseEventArgs)
        Dim hitInfo = resultsList.quk(e)
        If hitInfo.agoo = -1 Then Return
        If hitInfo.agoq = 1 AndAlso hitInfo.agoo <> -1 AndAlso Not _singleFile AndAlso Not _entries(hitInfo.agoo).Locked Then
            _entries(hitInfo.agoo).Selected = Not _entries(hitInfo.agoo).Selected
            resultsList.Refresh()
        ElseIf Source = ArtworkSource.Movie Then
            If hitInfo.agoq = 2 OrElse hitInfo.agoq = 0 AndAlso _entries(hitInfo.agoo).Selected Then
                BeginEdit(hitInfo.agoo)
                editTextBox.SetEnabled(True)
                DirectCast(editTextBox, ScrollHost).BringForward()
                editTextBox.ajzt()
            End If
        End If
    End Sub

    ''' <summary>
    ''' In single-file mode the image boxes follow the grid's selected row.
    ''' </summary>
    Private Sub List_SelectionChanged(sender As Object, e As EventArgs)
        If _singleFile AndAlso resultsList.aohb <> -1 Then
            ShowImages(resultsList.aohb)
        End If
    End Sub

    ''' <summary>
    ''' Source follows whichever radio is on, with movie as the fallback, and the list is rebuilt
    ''' for the new mode.
    ''' </summary>
    Private Sub Mode_Click(sender As Object, e As EventArgs)
        If artistRadio.aoju Then
            Source = ArtworkSource.Artist
        ElseIf albumRadio.aoju Then
            Source = ArtworkSource.Album
        Else
            Source = ArtworkSource.Movie
        End If
        UpdateControls()
        FillList()
    End Sub

    Private Sub Preview_CheckedChanged(sender As Object, e As EventArgs)
        UpdateControls()
    End Sub

    ''' <summary>
    ''' The artist-type boxes work only in artist mode and the soundtracks box only in movie mode.
    ''' Execute reads "Preview" only outside movie mode with preview checked.
    ''' </summary>
    Private Sub UpdateControls()
        artistCheckBox.EnabledFlag = artistRadio.aoju
        albumArtistCheckBox.EnabledFlag = artistRadio.aoju
        recordLabelCheckBox.EnabledFlag = artistRadio.aoju

        previewCheckBox.SetEnabled(Source <> ArtworkSource.Movie)

        soundtracksOnlyCheckBox.EnabledFlag = movieRadio.aoju
        If _updateButtonText Then executeButton.Text = If(Not movieRadio.aoju AndAlso previewCheckBox.Checked, Localiser.GetText("Main.btn.Preview", "Preview"), Localiser.GetText("Main.btn.Execute", "Execute"))
    End Sub

    ''' <summary>
    ''' Unchanged text does nothing. Non-empty text checks the row. Clearing SubstituteId makes the
    ''' next QueryEntry look the id up again from the new text rather than reuse the old match.
    ''' </summary>
    Private Sub CommitEdit()
        editTextBox.ajyy()
        Dim entry = _entries(_editIndex)
        If String.Compare(editTextBox.Text, entry.CustomText, StringComparison.Ordinal) = 0 Then Return
        If editTextBox.Text.Length > 0 Then entry.Selected = True
        entry.SubstituteId = Nothing
        entry.CustomText = editTextBox.Text
        resultsList.Refresh()
        cancelButton.Text = Localiser.agbr
    End Sub

    ''' <summary>
    ''' The scroll handler is removed while aoha is adjusted, so the editor's own scrolling does not
    ''' commit and close it; it is added back at the end.
    ''' </summary>
    Private Sub BeginEdit(index As Integer)
        resultsList.qqg(AddressOf List_Scroll)
        ' Keeps index - aoha between 0 and 3; for example, with aoha 10 and index 15, aoha becomes
        ' 12.
        If index - resultsList.aoha < 0 Then
            resultsList.aoha = index
        ElseIf index - resultsList.aoha > 3 Then
            resultsList.aoha = index - 3
        End If
        ' The previous row is committed before the editor is loaded with the new row's custom
        ' text, or its name when the text is empty.
        If index <> _editIndex AndAlso editTextBox.GetEnabled() Then CommitEdit()
        editTextBox.Text = _entries(index).CustomText
        If editTextBox.Text.Length = 0 Then editTextBox.Text = _entries(index).Name
        _editIndex = index
        ' The editor is placed over the row's column-2 cell, shifted by the grid's position on the
        ' form.
        Dim bounds = resultsList.qtg(index).qyb(2).qxt()
        bounds.X += (resultsList.LeftEdge + 2)
        bounds.Y += (resultsList.TopEdge + resultsList.__ne7073c8496c965cbe54ee07c())
        DirectCast(editTextBox, ScrollHost).aohh = bounds
        resultsList.qqf(AddressOf List_Scroll)
    End Sub

    ''' <summary>
    ''' The box Tag is its index. In album mode, boxes past the provider count are ignored. Box 0 is
    ''' always accepted; other boxes need a stored non-empty result.
    ''' </summary>
    Private Sub ImageBox_Click(sender As Object, e As EventArgs)
        DirectCast(resultsList, GridControlBase).FocusControl()
        Dim row = resultsList.aohb
        Dim boxIndex = CInt(DirectCast(sender, Control).Tag)
        If Source = ArtworkSource.Album AndAlso boxIndex > TagSettings.ArtworkSettings.Providers.Count Then Return
        If row = -1 Then Exit Sub
        If boxIndex <> 0 AndAlso (_results(row) Is Nothing OrElse _results(row)(boxIndex - 1).Value.IsEmpty()) Then Exit Sub ' ignore clicks on 'no match' items
        SelectImage(boxIndex)

    End Sub

    ''' <summary>
    ''' Resets every label to the normal font, then applies the choice. Box 0 selects the pasted
    ''' picture if the row has one; otherwise it unchecks the row with -1, keeping its existing
    ''' artwork. Any other box marks the row dirty, checks it and records the box.
    ''' </summary>
    Private Sub SelectImage(boxIndex As Integer)
        Dim row = resultsList.aohb

        For i = 0 To _imageBoxes.Length - 1
            _imageLabels(i).Font = Fonts.BaseFont
            If i <> boxIndex Then Continue For
            If i = 0 Then
                If _pastedIndexes.Contains(row) Then
                    selectionMarker.LeftEdge = _imageBoxes(0).LeftEdge
                    selectionMarker.SetEnabled(True)
                    _entries(row).Selected = True
                    _imageLabels(0).Font = Fonts.BoldFont
                    _selectedIndex(row) = 0
                Else
                    selectionMarker.SetEnabled(False)
                    _entries(row).Selected = False
                    _selectedIndex(row) = -1
                End If
            Else
                selectionMarker.LeftEdge = _imageBoxes(i).LeftEdge
                selectionMarker.SetEnabled(True)
                _imageLabels(i).Font = Fonts.BoldFont
                SetDirty(True)
                _entries(row).Selected = True
                _selectedIndex(row) = i
            End If
        Next

        resultsList.Refresh()
    End Sub

    ''' <summary>
    ''' The dropped picture is written to the row's "_0.dat" temp file, the same file ShowImages
    ''' reloads for pasted rows. Any failure is swallowed, leaving the row unchanged.
    ''' </summary>
    Private Sub ImageBox_Drop(sender As Object, e As ArtworkDropEventArgs)
        Try
            Dim row = resultsList.aohb
            Dim path = TempFiles.ResolveFile(_tempFolder, TempFiles.SanitizeFileName(_entries(row).Name) & "_0.dat")
            ImageLoader.ezv(e.rcw.epy, path)
            _pastedIndexes.Add(row)
            _imageLabels(0).Text = Localiser.GetText("ArtA.msg.pastpic", "pasted picture")
            SelectImage(0)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns the box's label and a snapshot of its picture through the ByRef parameters.
    ''' </summary>
    Private Sub GetImageLabel(sender As Object, ByRef picture As PictureInfo, ByRef text As String)
        Dim box = DirectCast(sender, ImageBox)
        text = _imageLabels(CInt(box.Tag)).Text
        picture = box.CreateSnapshot()
    End Sub

    ''' <summary>
    ''' Artist mode searches the quoted artist name. Other modes quote the album and album artist of
    ''' the row's first track, and do nothing if the row is not in _albumTracks.
    ''' </summary>
    Private Sub SearchWeb_Click(sender As Object, e As EventArgs)
        If Source = ArtworkSource.Artist Then
            Browser.pyy(CType("http://www.google.com/search?q=""" & Uri.EscapeDataString(_entries(resultsList.aohb).Name) & """&btnG=Search&gbv=1&tbm=isch", FilePath2), False)
        Else
            Dim tracks As List(Of MediaFile) = Nothing
            If Not _albumTracks.TryGetValue(_entries(resultsList.aohb).Name, tracks) Then Return
            Dim track = tracks(0)
            Browser.pyy(CType("http://www.google.com/search?q=""" & Uri.EscapeDataString(track.GetTagValue(TagCode.Album)) & """+""" & Uri.EscapeDataString(track.GetTagValue(TagCode.AlbumArtist)) & """&btnG=Search&gbv=1&tbm=isch", FilePath2), False)
        End If
    End Sub

    ''' <summary>
    ''' In movie mode, edited ids and search texts are kept even on cancel.
    ''' </summary>
    Private Sub Cancel_Click(sender As Object, e As EventArgs)
        If Source = ArtworkSource.Movie Then
            StoreMappings()
            If UpdatedCount > 0 Then ClearStatus()
        End If
        RaiseDialogResult(DialogResult.Cancel)
    End Sub

    ''' <summary>
    ''' Hides the host, counts the checked rows that have a chosen image so progress can read "n of
    ''' total", then saves each one. A failed save is skipped but still counted as processed.
    ''' </summary>
    Private Sub Apply_Click(sender As Object, e As EventArgs)
        SetDirty(False)
        _host.Visible = False
        Program.GetActiveForm().Activate()

        AbortDownloads()

        ' run through the checked items
        Dim total = 0
        For i = 0 To _entries.Length - 1
            If _selectedIndex(i) <> -1 AndAlso _entries(i).Selected Then total += 1
        Next
        Dim processed = 0
        UpdatedCount = 0
        For i = 0 To resultsList.qth() - 1
            If _selectedIndex(i) <> -1 AndAlso _entries(i).Selected Then
                Try
                    processed += 1
                    StatusReporter.ikk(String.Format(Localiser.GetText("ArtA.msg.Proc0of1", "Processing {0} of {1}..."), processed, total))
                    If Source = ArtworkSource.Artist Then SaveArtistImage(i) Else SaveAlbumImage(i)
                Catch
                End Try
            End If
        Next

        If Source = ArtworkSource.Artist Then ReportArtistsUpdated(UpdatedCount) Else ReportAlbumsUpdated(UpdatedCount)
        RaiseDialogResult(DialogResult.OK)
    End Sub

    Private Sub ReportArtistsUpdated(count As Integer)
        StatusReporter.ikj(TextUtilities.FormatCount(CountKind.Artists, count))
    End Sub

    Private Sub ReportAlbumsUpdated(count As Integer)
        StatusReporter.ikj(TextUtilities.FormatCount(CountKind.Albums, count))
    End Sub

    Private Sub ClearStatus()
        StatusReporter.ikj("")
    End Sub

    ''' <summary>
    ''' Runs on a background thread. Each row's errors are swallowed so one failure does not stop
    ''' the batch. A thread abort is caught on its own and not logged; other errors are logged.
    ''' </summary>
    Private Function SearchAll(state As Object) As Boolean ' Run on background thread
        Try
            Dim count = 0
            For i = 0 To _entries.Length - 1
                If _included(i) Then
                    Try
                        count += 1
                        BackgroundRunner.ajwn(String.Format(Localiser.GetText("Main.msg.Proc0of1", "Processing... {0} of {1}"), count, _totalCount))
                        ' Status redraws only in movie mode or when several files are processed.
                        SetStatus(i, Localiser.GetText("tTag.msg.Searching...", "Searching..."), Source = ArtworkSource.Movie OrElse Not _singleFile)
                        QueryEntry(i, True)
                    Catch
                    End Try
                End If
            Next
        Catch ex As Threading.ThreadAbortException
        Catch ex As Exception
            ErrorLog.WriteExceptionToLog(ex)
        End Try
    End Function

    ''' <summary>
    ''' A per-row worker started by ShowImages. It queries only if no results are stored yet, and
    ''' redraws images only if that row is still selected once the query ends.
    ''' </summary>
    Private Sub SearchEntry(state As Object) ' thread method
        Dim index = DirectCast(state, Integer)
        Try
            If _results(index) Is Nothing Then
                QueryEntry(index, False)
                Program.InvokeOnUi(Sub() If index = resultsList.aohb Then ShowImages(index))
            End If
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' For artist and album modes, it stores the results and preselects a candidate, then, when
    ''' display is True and several files are processed, downloads and saves that candidate at once.
    ''' For movie mode, it resolves an id, fetches images, saves the first one and records the
    ''' outcome.
    ''' </summary>
    Private Sub QueryEntry(index As Integer, display As Boolean)

        ' Perform query
        Dim found As Boolean
        Dim entry = _entries(index)
        Dim count As Integer

        Select Case Source

            Case ArtworkSource.Artist, ArtworkSource.Album

                Dim results As KeyValuePair(Of ArtworkSourceKind, FilePath2)()
                If Source = ArtworkSource.Artist Then
                    results = ArtSearchService.ArtworkApi.ffd(entry.Name)
                Else
                    Dim tracks As List(Of MediaFile) = Nothing
                    results = If(_albumTracks.TryGetValue(entry.Name, tracks), ArtSearchService.ArtworkSearchApi.fjs(tracks(0).GetCoreTagEntries()), New KeyValuePair(Of ArtworkSourceKind, FilePath2)() {})
                End If

                ' found means artwork already exists (a cached or file thumb for artists, embedded
                ' art for albums); no candidate is preselected in that case.
                If Source = ArtworkSource.Artist Then
                    found = ArtistData.ArtistThumbs.HasCachedEntry(entry.Name) OrElse ArtistData.ArtistThumbs.HasThumbFile(entry.Name)
                Else
                    Dim tracks As List(Of MediaFile) = Nothing
                    If Source = ArtworkSource.Album AndAlso _albumTracks.TryGetValue(entry.Name, tracks) Then found = ArtworkService2.HasArtwork(tracks(0))
                End If

                ' Enter array into the proper slot
                count = 0
                ' Preselects the first non-empty result only when nothing exists. For example,
                ' results [empty, a, b] and no artwork give _selectedIndex = 2 and count = 2.
                SyncLock _results
                    _results(index) = results
                    For i = 0 To results.Length - 1
                        If results(i).Value.IsEmpty() Then Continue For
                        count += 1
                        If count = 1 AndAlso Not found Then _selectedIndex(index) = i + 1
                    Next
                End SyncLock

                ' SearchEntry passes display = False, so on-demand queries only store results and
                ' leave status and downloads to ShowImages.
                If Not display Then Return
                If _singleFile Then
                    SetStatus(index, If(count = 0, Localiser.NoMatchText, TextUtilities.FormatCount(CountKind.Images, count)), False)
                    Return ' single files don't need to download until ready to save
                End If

                If _selectedIndex(index) <> -1 Then
                    Try
                        Dim k = _selectedIndex(index) - 1
                        ' Uses the same "<name>_<kind>.dat" name as DownloadImage, so a file
                        ' already fetched for display is reused instead of downloaded again.
                        Dim path = TempFiles.ResolveFile(_tempFolder, String.Concat(TempFiles.SanitizeFileName(entry.Name), "_", CStr(CInt(_results(index)(k).Key)), ".dat"))
                        If Not FileServices.FileServices.FileService.ypv(path) Then
                            Dim data = DownloadManager.FetchData(_results(index)(k).Value)
                            If data.HasData() Then ImageLoader.ezv(data, path)
                        End If

                        If Source = ArtworkSource.Artist Then SaveArtistImage(index) Else SaveAlbumImage(index)

                    Catch
                        ' A failed download or save turns the status into no match.
                        count = 0
                    End Try
                End If

                SetStatus(index, If(count = 0, Localiser.NoMatchText, Localiser.GetText("Org.msg.Done", "Done")), True)
                Return

            Case ArtworkSource.Movie

                ' Custom text, when set, replaces the title as the search text. A stored id other
                ' than "null" skips the id lookup.
                Dim searchText = If(entry.CustomText, entry.Name)
                Dim ids As String()
                If Not String.IsNullOrEmpty(entry.SubstituteId) AndAlso entry.SubstituteId <> "null" Then
                    ids = New String(1) {}
                    ids(0) = entry.SubstituteId
                Else
                    ids = ArtSearchService.od.fke(searchText)
                End If
                Dim matched As Integer = 0
                Dim images As List(Of FilePath2)
                If ids Is Nothing Then
                    entry.SubstituteId = "null" ' do not try again this session
                    images = Nothing
                ElseIf String.IsNullOrEmpty(ids(0)) Then
                    entry.SubstituteId = "null"
                    ' An empty first id still allows a text-based image search, but "null" is
                    ' stored so the id lookup is not repeated.
                    images = ArtSearchService.nq.fhm(searchText, ids)
                Else
                    entry.SubstituteId = ids(0)
                    images = ArtSearchService.nq.fhm(searchText, ids)
                End If
                If images IsNot Nothing AndAlso images.Count > 0 Then
                    Try
                        ' A match counts even when movie downloads are disabled in settings; only
                        ' the save is skipped.
                        If Not TagSettings.ArtworkSettings.MovieDownloadDisabled Then SoundtrackMappings.SaveArtwork(entry.Name, DownloadManager.FetchData(images(0)))
                        matched += 1
                    Catch
                    End Try
                End If

                ' No match: don't save after all
                If matched = 0 Then
                    entry.Selected = False
                    _noResults.Add(entry)
                    SetStatus(index, Localiser.NoMatchText, False)
                    Return
                End If

                UpdatedCount += 1
                SetStatus(index, Localiser.GetText("ArtA.msg.Matched", "Matched"), False)

        End Select

    End Sub

    ''' <summary>
    ''' Runs on the UI thread after SearchAll. It brings back the foreground window if it is not
    ''' this form, then either re-enables the buttons (single file), closes or lists unmatched
    ''' titles (movie), or reports the count and closes.
    ''' </summary>
    Private Sub SearchCompleted(state As Object, success As Boolean) ' on main thread
        Retrieving = False
        If FileServices.ydn() <> Me.Handle Then FileServices.ygm(Program.GetActiveForm().Handle)
        If _singleFile Then
            applyButton.EnabledFlag = True
            executeButton.EnabledFlag = True
        ElseIf Source = ArtworkSource.Movie Then
            StoreMappings()
            Me.Cursor = Cursors.Default

            ' If every title matched, the dialog closes with OK.
            If _noResults.Count = 0 Then
                ClearStatus()
                RaiseDialogResult(DialogResult.OK)
                Return
            End If
            If _host.Disposing Then Return
            executeButton.EnabledFlag = True
            resultsList.__nfaa4735e26e9f2f6504cc52d()
            resultsList.aoha = 0
            ' The list is moved down 40 and the buttons relabelled only on the first pass, so
            ' "Redo Search" can repeat without shifting the list again.
            If Not _listMoved Then
                cancelButton.Text = Localiser.agbr
                executeButton.Text = Localiser.GetText("Main.menu.ReSe", "Redo Search")
                editHintLabel.SetEnabled(True)
                resultsList.TopEdge += 40
                resultsList.qvd(6)
                resultsList.Invalidate()
            End If
            ' The unmatched entries replace the list and the queue is cleared for the next search;
            ' the editor opens on row 0.
            _entries = _noResults.ToArray()
            _noResults.Clear()
            resultsList.qus(_entries.Length)
            resultsList.qvh()
            BeginEdit(0)
            editTextBox.SetEnabled(True)
            DirectCast(editTextBox, ScrollHost).BringForward()
            editTextBox.ajzt()
            _listMoved = True
            _host.Visible = True
        Else
            If Source = ArtworkSource.Artist Then ReportArtistsUpdated(UpdatedCount)
            If Source = ArtworkSource.Album Then ReportAlbumsUpdated(UpdatedCount)
            RaiseDialogResult(DialogResult.OK)
        End If
    End Sub

    ''' <summary>
    ''' Called from worker threads, so the update is marshalled to the UI thread. It stores the
    ''' message as a Message status, redraws the row, and in single-file mode refreshes the images
    ''' if the row is selected.
    ''' </summary>
    Private Sub SetStatus(index As Integer, message As String, redraw As Boolean)
        Program.InvokeOnUi(Sub()
                               If redraw Then resultsList.qvc(index)
                               _entries(index).Status = EntryStatus.Message
                               _entries(index).Message = message
                               resultsList.qvi(index)
                               If _singleFile AndAlso index = resultsList.aohb Then ShowImages(index)
                           End Sub)
    End Sub

    ''' <summary>
    ''' Aborts the previous row's downloads, then copies the row's results and choice under the
    ''' lock, since search threads may be writing them.
    ''' </summary>
    Private Sub ShowImages(index As Integer)
        AbortDownloads()

        Dim results As KeyValuePair(Of ArtworkSourceKind, FilePath2)()
        Dim selectedBox As Integer
        SyncLock _results
            results = _results(index)
            selectedBox = _selectedIndex(index)
        End SyncLock

        ' A candidate chosen by QueryEntry (box 1 or above) checks the row.
        If selectedBox > 0 Then
            _entries(index).Selected = True
            resultsList.qvh()
        End If

        Dim entry = _entries(index)

        selectionMarker.SetEnabled(False)
        _imageLabels(0).Text = If(_pastedIndexes.Contains(index), Localiser.GetText("ArtA.msg.pastpic", "pasted picture"), Localiser.GetText("ArtA.msg.currpic", "current picture"))

        ' clear images
        Dim data As ByteBuffer
        For i = 0 To _imageBoxes.Length - 1
            _imageLabels(i).Font = Fonts.BaseFont
            _imageBoxes(i).Clear()
            _sizeLabels(i).Text = ""
        Next

        ' No results yet: checked rows show "searching...", unchecked rows get at most one
        ' SearchEntry thread, and the other boxes stay empty.
        If results Is Nothing Then
            ' Items needing to be downloaded get a 'waiting' text
            For i = 1 To _imageBoxes.Length - 1
                If Source = ArtworkSource.Album AndAlso i > TagSettings.ArtworkSettings.Providers.Count Then Exit For
                _imageBoxes(i).Text = If(Not _entries(index).Selected, "", Localiser.GetText("aTag.msg.searching...", "searching..."))
            Next

            If Not entry.Selected AndAlso Not _searchedIndexes.Contains(index) Then
                _searchedIndexes.Add(index)
                Dim searchThread As New Threading.Thread(AddressOf SearchEntry) With {.IsBackground = True}
                searchThread.Start(index)
            End If
        Else
            ' Each non-empty result gets its own DownloadImage thread in _downloadThreads(k), and
            ' the chosen box is highlighted.
            For i = 1 To _imageBoxes.Length - 1
                Dim k = i - 1
                If Source = ArtworkSource.Album AndAlso i > TagSettings.ArtworkSettings.Providers.Count Then Exit For
                If results(k).Value.IsEmpty() Then
                    _imageBoxes(i).Text = Localiser.GetText("Art.msg.noma", "no match")
                Else
                    If i = selectedBox Then
                        selectionMarker.LeftEdge = _imageBoxes(i).LeftEdge
                        selectionMarker.SetEnabled(True)
                        _imageLabels(i).Font = Fonts.BoldFont
                    End If

                    _imageBoxes(i).Text = Localiser.GetText("Main.msg.downloadin", "downloading...")
                    _downloadThreads(k) = New Threading.Thread(AddressOf DownloadImage) With {.IsBackground = True}
                    _downloadThreads(k).Start(New Object() {entry, i, results(k)})
                End If
            Next
        End If
        If selectedBox = 0 Then
            selectionMarker.LeftEdge = _imageBoxes(0).LeftEdge
            selectionMarker.SetEnabled(True)
            _imageLabels(0).Font = Fonts.BoldFont
        End If

        ' Box 0 shows the pasted file, else the cached artist thumb, else the first track's album
        ' artwork. A load error leaves it empty.
        Try
            If _pastedIndexes.Contains(index) Then
                data = ImageLoader.fab(TempFiles.ResolveFile(_tempFolder, TempFiles.SanitizeFileName(entry.Name) & "_0.dat"))
            ElseIf Source = ArtworkSource.Artist Then
                ' Check for a cached artwork
                Dim path = FilePath2.Empty
                If ArtistData.ArtistThumbs.HasCachedEntry(entry.Name) Then
                    path = ArtistData.ArtistThumbs.GetThumbPath(entry.Name)
                ElseIf ArtistData.ArtistThumbs.HasThumbFile(entry.Name) Then
                    path = ArtistData.ArtistThumbs.GetThumbFile(entry.Name)
                End If
                data = If(path.IsEmpty(), New ByteBuffer(), ImageLoader.fab(path))
            Else
                Dim tracks As List(Of MediaFile) = Nothing
                If _albumTracks.TryGetValue(entry.Name, tracks) Then
                    Dim picture = ArtworkService2.GetArtworkImage(tracks(0), True)
                    If picture IsNot Nothing Then data = picture.Data
                End If
            End If
            If data.HasData() Then
                _imageBoxes(0).SetImageData(data)
                Dim size = ImageLoader.fad(data, True)
                _sizeLabels(0).Text = size.Width & " x " & size.Height
            End If
        Catch
            data = New ByteBuffer()
        End Try

        ' Or nothing in which case they have to search
        If data.IsEmpty() Then
            _imageBoxes(0).Text = Localiser.GetText("ArtA.msg.selapic", "select a picture or right click to paste a picture")
            _imageBoxes(0).Clear()
            _imageBoxes(0).Invalidate()
            _sizeLabels(0).Text = ""
        End If

    End Sub

    ''' <summary>
    ''' Worker thread: args holds (entry, box index, result pair). It reuses the temp file if
    ''' present, else fetches and caches it. Any failure gives empty data, which the UI shows as no
    ''' match.
    ''' </summary>
    Private Sub DownloadImage(state As Object) ' thread method
        Dim args = DirectCast(state, Object())
        Dim entry = DirectCast(args(0), ImageEntry)
        Dim boxIndex = DirectCast(args(1), Integer)
        Dim result = DirectCast(args(2), KeyValuePair(Of ArtworkSourceKind, FilePath2))

        Try
            ' Download
            Dim data As ByteBuffer
            Dim path = TempFiles.ResolveFile(_tempFolder, TempFiles.SanitizeFileName(entry.Name) & "_" & CInt(result.Key) & ".dat") ' keep raw files for artwork plugins to access
            Try
                If Not FileServices.FileServices.FileService.ypv(path) Then
                    data = DownloadManager.FetchData(result.Value)
                    If data.HasData() Then ImageLoader.ezv(data, path)
                Else
                    data = ImageLoader.fab(path)
                End If
            Catch
                data = New ByteBuffer()
            End Try

            ' Update UI
            Program.InvokeOnUi(Sub()
                                   If data.IsEmpty() Then
                                       _sizeLabels(boxIndex).Text = ""
                                       _imageBoxes(boxIndex).Text = Localiser.GetText("Art.msg.noma", "no match")
                                       _imageBoxes(boxIndex).Invalidate()
                                       Return
                                   End If
                                   _imageBoxes(boxIndex).SetImageData(data)
                                   Dim size = ImageLoader.fad(data, True)
                                   _sizeLabels(boxIndex).Text = size.Width & " x " & size.Height
                               End Sub)
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' An existing mapping for a title is updated in place. A new one is added only when the entry
    ''' has custom text or an id; otherwise the filled-in triplet is discarded. A "null" id is
    ''' stored too, so the next FillList starts that title unchecked as NoMatch.
    ''' </summary>
    Private Sub StoreMappings()
        Dim mapping As StringTriplet = Nothing
        For i = 0 To _entries.Length - 1
            Dim entry = _entries(i)
            If Not _mappings.TryGetValue(entry.Name, mapping) Then
                mapping = New StringTriplet()
                If Not String.IsNullOrEmpty(entry.CustomText) OrElse Not String.IsNullOrEmpty(entry.SubstituteId) Then
                    mapping.PrimaryText = entry.Name
                    _mappings.Add(mapping.PrimaryText, mapping)
                End If
            End If
            mapping.SecondaryText = entry.SubstituteId
            mapping.TertiaryText = entry.CustomText
        Next
        SoundtrackMappings.SaveMappings()
    End Sub

    ''' <summary>
    ''' The close-time save for artist mode; it checks the same conditions as Apply_Click.
    ''' </summary>
    Private Sub SaveArtistImages()
        AbortDownloads()
        UpdatedCount = 0
        For i = 0 To resultsList.qth() - 1
            If _selectedIndex(i) <> -1 AndAlso _entries(i).Selected Then SaveArtistImage(i)
        Next
        ReportArtistsUpdated(UpdatedCount)
    End Sub

    ''' <summary>
    ''' For _selectedIndex 0 (pasted), k is -1 and the file name uses ArtworkSourceKind.None;
    ''' otherwise it uses _artworkKinds(k). The temp file is used if present; otherwise the chosen
    ''' result is fetched again.
    ''' </summary>
    Private Sub SaveArtistImage(index As Integer)
        Try
            Dim artistName = _entries(index).Name
            Dim k = _selectedIndex(index) - 1
            Dim path = TempFiles.ResolveFile(_tempFolder, TempFiles.SanitizeFileName(artistName) & "_" & CInt(If(k = -1, ArtworkSourceKind.None, _artworkKinds(k))) & ".dat") 'First try to find a predownloaded raw artwork
            If FileServices.FileServices.FileService.ypv(path) Then
                Dim data = ImageLoader.fab(path)
                ArtistData.ArtistThumbs.SaveThumb(artistName, data)
            ElseIf k >= 0 Then
                ArtistData.ArtistThumbs.SaveThumb(artistName, DownloadManager.FetchData(_results(index)(k).Value)) ' otherwise from the downloaded artwork
            End If
            UpdatedCount += 1
        Catch
        End Try
    End Sub

    Private Sub SaveAlbumImages()
        AbortDownloads()
        UpdatedCount = 0
        For i = 0 To resultsList.qth() - 1
            If _selectedIndex(i) <> -1 AndAlso _entries(i).Selected Then SaveAlbumImage(i)
        Next
        ReportAlbumsUpdated(UpdatedCount)
    End Sub

    ''' <summary>
    ''' The file name uses the kind Providers(k), or None for a pasted picture. Without that file or
    ''' the album's tracks it returns without counting. The image is saved as the front cover,
    ''' applied to every album track only if the first track accepts it, and their cached artwork
    ''' info is then removed.
    ''' </summary>
    Private Sub SaveAlbumImage(index As Integer)
        Try
            Dim k = _selectedIndex(index) - 1
            Dim albumName = _entries(index).Name
            Dim path = TempFiles.ResolveFile(_tempFolder, TempFiles.SanitizeFileName(albumName) & "_" & CInt(If(k = -1, ArtworkSourceKind.None, TagSettings.ArtworkSettings.Providers(k))) & ".dat")
            Dim tracks As List(Of MediaFile) = Nothing
            If Not FileServices.FileServices.FileService.ypv(path) OrElse Not _albumTracks.TryGetValue(albumName, tracks) Then Return
            Dim picture = New PictureInfo(PictureType.CoverFront, ImageLoader.fab(path))
            If ArtworkService.TryAddArtworkQuietly(tracks(0), picture) Then
                ArtworkService.ApplyArtworkToTracks(tracks, picture, 0)
                ArtworkService2.ArtworkInfoStore.RemoveArtworkInfo(tracks)
                UpdatedCount += 1
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Orders checked entries first, then by Status value ascending, then by TrackComparer.albv on
    ''' the names.
    ''' </summary>
    Private NotInheritable Class ImageEntryComparer
        Inherits Comparer(Of ImageEntry)

        Public Overrides Function Compare(x As ImageEntry, y As ImageEntry) As Integer
            If x.Selected <> y.Selected Then Return If(x.Selected, -1, 1)
            Dim difference = CInt(x.Status) - CInt(y.Status)
            If difference <> 0 Then Return difference
            Return TrackComparer.albv(x.Name, y.Name, False)
        End Function
    End Class

    ''' <summary>
    ''' One grid row. Name is the artist, the "Album - AlbumArtist" key or the movie title,
    ''' depending on mode.
    ''' </summary>
    Private NotInheritable Class ImageEntry
        Public Selected As Boolean
        Public Locked As Boolean
        ''' <summary>
        ''' Movie mode only: Nothing means look the id up, "null" means the lookup failed this
        ''' session, and any other value is reused directly.
        ''' </summary>
        Public SubstituteId As String
        Public Name As String
        ''' <summary>
        ''' Movie mode search text typed by the user; it replaces Name when querying.
        ''' </summary>
        Public CustomText As String
        Public Status As EntryStatus
        Public Message As String

        ''' <summary>
        ''' New entries are Pending when checked and AlreadyDownloaded when not; FillList may change
        ''' either afterwards.
        ''' </summary>
        Public Sub New(isSelected As Boolean, entryName As String)
            Selected = isSelected
            Name = entryName
            Status = If(isSelected, EntryStatus.Pending, EntryStatus.AlreadyDownloaded)
        End Sub
    End Class

End Class
