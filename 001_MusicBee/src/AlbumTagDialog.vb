' Auto-tags a selection of files from an online album lookup. LoadTracks merges the selected
' files' tags into editedFile and starts an album search on a background thread. Picking a
' candidate starts a track-list fetch and, when needed, an artwork fetch, each on its own
' background thread, and their results come back to the UI through Program.InvokeOnUi. Track rows
' pair fetched entries with files held in matchedFiles, which SwapRows keeps in step with the grid
' during reordering. The OK button is enabled only once both tracksLoaded and artworkReady are
' set, and OnOkClick then writes the checked fields, disc data and artwork and queues the tag
' writes.
Imports System.Net
Imports System.Threading
Imports MusicBee.Media

Partial Friend NotInheritable Class AlbumTagDialog
    Inherits ThemedUserControl

#Region "Fields"

    Private ReadOnly ownerForm As ArtworkForm
    ''' <summary>
    ''' Set by LoadTracks. It is True when at least one file is cue-backed and every cue-backed file
    ''' has the same path as the first one found. Files that are not cue-backed do not affect it,
    ''' and once False it stays False for that load.
    ''' </summary>
    Private isSingleCueSheet As Boolean
    ''' <summary>
    ''' A clone of the first track, merged with every selected track through ApplyDifferences, with
    ''' its artwork cleared. OnArtworkSearchCompleted and OnAddArtworkClick add artwork to it.
    ''' </summary>
    Private editedFile As MediaFile
    'artwork shared by all selected files
    Private ReadOnly commonArtwork As List(Of PictureInfo)
    ''' <summary>
    ''' The list passed to LoadTracks. OnCandidateSelected matches its files against the fetched
    ''' entries.
    ''' </summary>
    Private sourceFiles As IList(Of MediaFile)
    ''' <summary>
    ''' Indexed by track-grid row position. Slot i holds the file paired with fetched entry i, or
    ''' Nothing when no file is paired. Its length is the larger of the file count and the entry
    ''' count.
    ''' </summary>
    Private matchedFiles As MediaFile()
    ''' <summary>
    ''' Runs SearchAlbums. StopThreads aborts it only when asked to.
    ''' </summary>
    Private searchThread As Thread
    ''' <summary>
    ''' Fetches the track list of the chosen candidate in OnCandidateSelected.
    ''' </summary>
    Private trackThread As Thread
    ''' <summary>
    ''' Fetches web artwork for the chosen candidate. OnArtworkDropped also aborts it so that a
    ''' dropped picture is kept.
    ''' </summary>
    Private artworkThread As Thread
    ''' <summary>
    ''' Set in the track callback even when the fetch failed, and reset by ClearAlbumFields.
    ''' ShowWebArtwork enables OK only when this is True.
    ''' </summary>
    Private tracksLoaded As Boolean
    ''' <summary>
    ''' Picture bytes from the last web result. OnOkClick falls back to them when selectedArtwork is
    ''' Nothing.
    ''' </summary>
    Private webArtworkData As ByteBuffer
    Private ReadOnly trackContextMenu As TrackContextMenu
    ''' <summary>
    ''' Set once artwork is settled (local, web result or dropped). The track callback enables OK
    ''' only when this is True.
    ''' </summary>
    Private artworkReady As Boolean
    ''' <summary>
    ''' The picture written by OnOkClick when artworkCheck is ticked. It takes priority over
    ''' webArtworkData.
    ''' </summary>
    Private selectedArtwork As PictureInfo
    ''' <summary>
    ''' True when the picture has already been added through ArtworkService. OnOkClick calls
    ''' TryAddArtworkQuietly only when this is False.
    ''' </summary>
    Private artworkSaved As Boolean
    ''' <summary>
    ''' Genres offered by OnSuggestGenresClick. The track worker fills it from the artist lookup or
    ''' from the entry notes split on the null character.
    ''' </summary>
    Private suggestedGenres As String()
    ''' <summary>
    ''' The context last shown by ShowWebArtwork. It enables artworkAddLabel, and
    ''' OnCandidateSelected reuses it when the same artist and album are chosen again.
    ''' </summary>
    Private webArtworkContext As QueryContext
    ''' <summary>
    ''' Parallel to discTrackCounts. There is one item per run of consecutive fetched entries that
    ''' share a disc number, in entry order.
    ''' </summary>
    Private ReadOnly discNumbers As List(Of String)
    ''' <summary>
    ''' The number of entries in each run recorded in discNumbers. OnOkClick uses it to work out
    ''' which disc a row belongs to and its track count.
    ''' </summary>
    Private ReadOnly discTrackCounts As List(Of Integer)
    ''' <summary>
    ''' True when the first fetched entry has a disc number. In that case discNoBox is left blank.
    ''' </summary>
    Private hasDiscNumbers As Boolean
    ''' <summary>
    ''' A snapshot of the merged tag values taken at load. ShowOriginalValue compares the boxes
    ''' against it.
    ''' </summary>
    Private originalValues As MediaFile
    ''' <summary>
    ''' Together with lastArtworkAlbum, records the last web artwork query so that an identical
    ''' query can reuse previousContext. The artwork thread reads both fields.
    ''' </summary>
    Private lastArtworkArtist As String
    Private lastArtworkAlbum As String
    ''' <summary>
    ''' Started by LoadTracks. OnOkClick goes ahead only when ConfirmUpdate returns True.
    ''' </summary>
    Private ReadOnly updateChecker As FileUpdateChecker
    Private ReadOnly column1 As GridControlBase.ListColumn
    Private ReadOnly column2 As GridControlBase.ListColumn
    Private ReadOnly column3 As GridControlBase.ListColumn
    Private ReadOnly column4 As GridControlBase.ListColumn
    Private ReadOnly column5 As GridControlBase.ListColumn
    Private ReadOnly column6 As GridControlBase.ListColumn
    Private ReadOnly column7 As GridControlBase.ListColumn
    Private ReadOnly column8 As GridControlBase.ListColumn
    Private ReadOnly column9 As GridControlBase.ListColumn
    Private ReadOnly column10 As GridControlBase.ListColumn
    Private ReadOnly column11 As GridControlBase.ListColumn
    Private ReadOnly column12 As GridControlBase.ListColumn
    Private ReadOnly column13 As GridControlBase.ListColumn
    Private ReadOnly column14 As GridControlBase.ListColumn
    Private ReadOnly column15 As GridControlBase.ListColumn

#End Region
#Region "Methods"

    ''' <summary>
    ''' Only moves focus to the artist search box; the box text is not changed.
    ''' </summary>
    Public Sub ResetAlbumArtist()
        searchArtistBox.FocusControl()
    End Sub

    ''' <summary>
    ''' StartAlbumSearch passes True, which stops all three threads. OnCandidateSelected passes
    ''' False, so a running album search survives. Each aborted field is set to Nothing so later
    ''' IsAlive checks skip it.
    ''' </summary>
    Private Sub StopThreads(abortSearch As Boolean)
        If abortSearch AndAlso searchThread IsNot Nothing AndAlso searchThread.IsAlive Then
            searchThread.Abort()
            searchThread = Nothing
        End If
        If trackThread IsNot Nothing AndAlso trackThread.IsAlive Then
            trackThread.Abort()
            trackThread = Nothing
        End If
        If artworkThread IsNot Nothing AndAlso artworkThread.IsAlive Then
            artworkThread.Abort()
            artworkThread = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Requires at least one track, because tracks(0) is read. It fills the dialog from the
    ''' selection and starts a search straight away when both the artist and album search boxes are
    ''' filled.
    ''' </summary>
    Public Sub LoadTracks(tracks As List(Of MediaFile))
        sourceFiles = tracks
        Dim track, firstTrack, cueTrack As MediaFile
        Dim cuePath As FilePath2 = FilePath2.Empty
        isSingleCueSheet = False
        Dim allMusic, isFirstArtwork As Boolean
        Dim artwork As PictureInfo
        Dim changedTags As HashSet(Of TagCode)
        ' Works out whether the cue-backed files all come from one cue sheet. The first cue path
        ' found becomes the reference, and any other cue path turns the flag off.
        For Each cueTrack In tracks
            If cueTrack.IsCueBacked() Then
                If cuePath.IsEmpty() Then
                    isSingleCueSheet = True
                    cuePath = cueTrack.Path
                ElseIf cueTrack.Path <> cuePath Then
                    isSingleCueSheet = False
                End If
            End If
        Next
        ' The clone starts without artwork so that only artwork added in this dialog ends up on
        ' editedFile.
        editedFile = tracks(0).Clone()
        editedFile.Artwork = Nothing
        allMusic = True
        addToLibraryCheck.Checked = True
        isFirstArtwork = True
        changedTags = New HashSet(Of TagCode)()
        ' Every track, the first one included, is merged into editedFile. The same changedTags set
        ' is passed to each call.
        For Each track In tracks
            editedFile.ApplyDifferences(track, changedTags)
            ' Only a track's first picture takes part. The first picture found is stored, and a
            ' later picture with different data empties commonArtwork for good, because the Count
            ' > 0 check then fails.
            If track.Artwork.Count() > 0 Then
                artwork = New PictureInfo(track.Artwork(0), track.GetFirstArtworkInfo())
                If isFirstArtwork Then
                    commonArtwork.Add(artwork)
                    isFirstArtwork = False
                ElseIf commonArtwork.Count > 0 AndAlso Not PictureInfo.AreEqual(commonArtwork(0).Data, artwork.Data) Then
                    commonArtwork.Clear()
                End If
            End If
            ' If any file is not music, the add-to-library box takes the saved setting instead of
            ' True.
            If Not track.IsMusic() Then
                allMusic = False
                addToLibraryCheck.Checked = SettingsStore.AutoTagSettings.AddToLibrary
            End If
        Next
        ' When every file is music, the box stays checked and is disabled. OnOkClick then leaves
        ' the saved setting unchanged.
        addToLibraryCheck.EnabledFlag = Not allMusic
        ' Taken after the merge, so ShowOriginalValue compares against the combined values rather
        ' than only the first file.
        originalValues = editedFile.Clone()
        firstTrack = tracks(0)
        searchArtistBox.Text = firstTrack.GetTagValue(TagCode.AlbumArtist)
        searchAlbumBox.Text = firstTrack.GetTagValue(TagCode.Album)
        ' A single file supplies its title for title matching. For several files, trackCountBox is
        ' filled only when the first file's TrackCount tag parses and equals the selection size.
        ' For example, 12 files tagged "12" give "12", while a tag of "13" leaves the box as it
        ' was.
        If tracks.Count = 1 Then
            titleBox.Text = firstTrack.GetTagValue(TagCode.Title)
            searchParamBox.Text = ""
            trackCountBox.Text = ""
        Else
            searchParamBox.Text = ""
            Dim trackCount As Integer
            If Integer.TryParse(firstTrack.GetTagValue(TagCode.TrackCount), trackCount) AndAlso tracks.Count = trackCount Then
                trackCountBox.Text = tracks.Count.ToString()
            End If
        End If
        ' Both the artist and the album are needed for an automatic search. Otherwise the user
        ' starts it with the search button.
        If searchArtistBox.Text.Length > 0 AndAlso searchAlbumBox.Text.Length > 0 Then
            StartAlbumSearch()
        End If
        ' 1024 is passed through to the checker unchanged.
        updateChecker.StartCheck(tracks, fieldErrorProvider, okButton, 1024)
    End Sub

    ''' <summary>
    ''' The artwork query is built from the fetched album artist and album boxes, not from the
    ''' search boxes. selectedArtwork is cleared so a new result replaces any earlier choice.
    ''' </summary>
    Private Sub OnArtworkSearchStarting(sender As Object, e As TagEditEventArgs)
        Me.Update()
        selectedArtwork = Nothing
        e.Fields = ArtSearchService.ArtworkSearchApi.BuildQuery(albumArtistBox.Text, albumBox.Text)
        artworkBox.Cursor = Cursors.WaitCursor
        artworkBox.Text = Localiser.GetText("aTag.msg.sein", "searching internet...")
    End Sub

    ''' <summary>
    ''' Skips all UI work once the control is disposed. When ArtworkService accepts the picture, the
    ''' box shows the stored data and the picture counts as already saved.
    ''' </summary>
    Private Sub OnArtworkSearchCompleted(sender As Object, e As ItemEventArgs)
        Try
            If Not Me.IsDisposed Then
                artworkBox.Cursor = Cursors.Default
                artworkBox.Text = Localiser.GetText("aTag.msg.dahorctp", "drag artwork here or right click to paste")
                If e.Source IsNot Nothing Then
                    Dim added As PictureInfo = ArtworkService.AddArtwork(Me, editedFile, e.Source, TriState.UseDefault, 0)
                    If added IsNot Nothing Then
                        ' Swaps the source for the data that was actually added, so the box
                        ' displays the stored version.
                        e.Source.Source = added.Data
                        selectedArtwork = added
                        artworkSaved = True
                        ShowArtworkInfo(added)
                        artworkBox.SetImageSource(e.Source)
                    End If
                End If
            End If
        Catch ex As Exception
            ErrorLog.ShowStartupError(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Nothing clears the tooltip. Otherwise the tooltip shows the size and MIME type, for example
    ''' "600x600  [image/jpeg]".
    ''' </summary>
    Private Sub ShowArtworkInfo(picture As PictureInfo)
        If picture Is Nothing Then
            artworkBox.TooltipText = ""
            Return
        End If
        Dim imageSize As Size = picture.GetSize()
        artworkBox.TooltipText = CStr(imageSize.Width) & "x" & CStr(imageSize.Height) & "  [" & picture.GetMimeType() & "]"
    End Sub

    ''' <summary>
    ''' While typing in a search box, Enter runs the search.
    ''' </summary>
    Private Sub OnSearchBoxEnter(sender As Object, e As EventArgs)
        ownerForm.AcceptButton = searchButton
    End Sub

    ''' <summary>
    ''' Once a candidate changes, Enter confirms the dialog instead.
    ''' </summary>
    Private Sub OnCandidateChanged(sender As Object, e As TrackChangedEventArgs)
        ownerForm.AcceptButton = okButton
    End Sub

    Private Sub OnSearchButtonClick(sender As Object, e As EventArgs)
        StartAlbumSearch()
    End Sub

    ''' <summary>
    ''' Runs on the UI thread. Earlier threads are stopped before the grids and fields are cleared.
    ''' OK is disabled until a candidate's tracks and artwork both arrive.
    ''' </summary>
    Private Sub StartAlbumSearch()
        Me.Cursor = Cursors.WaitCursor
        okButton.EnabledFlag = False
        cancelButton.Text = Localiser.CancelText
        DirectCast(cancelButton, TooltipControl).Cursor = Cursors.Default
        candidateErrorLabel.Text = ""
        StopThreads(True)
        candidateGrid.ClearRows()
        candidateGrid.RefreshRows()
        candidateErrorLabel.SetEnabled(False)
        ClearAlbumFields()
        candidateSearchingLabel.SetEnabled(True)
        trackLoadingLabel.SetEnabled(False)
        ' Repaints now so the "searching" label shows before the search thread starts.
        Me.Update()
        searchThread = New Thread(New ParameterizedThreadStart(AddressOf SearchAlbums)) With {.IsBackground = True}
        ' The five box values are read here on the UI thread and passed as an array. SearchAlbums
        ' reads them by position: artist, album, title, search parameter, track count.
        searchThread.Start(New String() {searchArtistBox.Text, searchAlbumBox.Text, titleBox.Text, searchParamBox.Text, trackCountBox.Text})
    End Sub

    ''' <summary>
    ''' Resets every album box, checkbox, error hint, artwork field and the track grid. It also
    ''' clears artworkReady and tracksLoaded, so OK stays disabled until both new results have
    ''' arrived.
    ''' </summary>
    Private Sub ClearAlbumFields()
        artworkReady = False
        webArtworkData = Nothing
        artworkCheck.Checked = False
        selectedArtwork = Nothing
        artworkBox.Text = ""
        ShowArtworkInfo(Nothing)
        artworkBox.Clear()
        artworkAddLabel.EnabledFlag = False
        checkAllCheck.EnabledFlag = False
        webArtworkContext = Nothing
        tracksLoaded = False
        albumArtistCheck.Checked = False
        albumArtistBox.Text = ""
        fieldErrorProvider.SetError(albumArtistBox, "")
        composerCheck.Checked = False
        composerBox.Text = ""
        fieldErrorProvider.SetError(composerBox, "")
        albumCheck.Checked = False
        albumBox.Text = ""
        fieldErrorProvider.SetError(albumBox, "")
        publisherCheck.Checked = False
        publisherBox.Text = ""
        fieldErrorProvider.SetError(publisherBox, "")
        discCheck.Checked = False
        discNoBox.Text = ""
        discCountBox.Text = ""
        fieldErrorProvider.SetError(discCountBox, "")
        yearCheck.Checked = False
        yearBox.Text = ""
        fieldErrorProvider.SetError(yearBox, "")
        genreCheck.Checked = False
        genreBox.Text = ""
        fieldErrorProvider.SetError(genreBox, "")
        genreBox.DropDownButton.EnabledFlag = False
        trackErrorLabel.SetEnabled(False)
        trackGrid.ClearRows()
        trackGrid.RefreshRows()
    End Sub

    ''' <summary>
    ''' Runs on searchThread. The lookup runs off the UI thread and any exception is kept rather
    ''' than thrown. All control updates are then made inside one InvokeOnUi call.
    ''' </summary>
    Private Sub SearchAlbums(state As Object)
        Try
            Dim values As String() = DirectCast(state, String())
            Dim lookupError As Exception = Nothing
            Dim lookupResults As List(Of ArtSearchService.AlbumSearchResult) = Nothing
            Try
                Dim searchParam As Integer
                ' A blank or non-numeric search parameter becomes -1; for example "" gives -1. The
                ' track count below follows the same rule.
                If Not Integer.TryParse(values(3), searchParam) Then
                    searchParam = -1
                End If
                Dim trackCount As Integer
                If Not Integer.TryParse(values(4), trackCount) Then
                    trackCount = -1
                End If
                lookupResults = ArtSearchService.MetadataLookup.SearchAlbums(values(0), values(1), values(2), searchParam, trackCount)
                ' Sorted by AlbumComparer, so results are grouped by provider order before album
                ' details.
                lookupResults.Sort(New AlbumComparer())
            Catch ex As Exception
                lookupError = ex
            End Try
            Program.InvokeOnUi(New MethodInvoker(
                Sub()
                    candidateSearchingLabel.SetEnabled(False)
                    Me.Cursor = Cursors.Default
                    If lookupError IsNot Nothing Then
                        candidateErrorLabel.SetEnabled(True)
                        ' A WebException timeout gets its own message and any other WebException a
                        ' generic one. Only exceptions that are not WebException are also passed
                        ' to ShowStartupError.
                        If TypeOf lookupError Is WebException Then
                            If DirectCast(lookupError, WebException).Status = WebExceptionStatus.Timeout Then
                                candidateErrorLabel.Text = Localiser.GetText("aTag.msg.Wsto", "Web service timed out")
                            Else
                                candidateErrorLabel.Text = Localiser.GetText("aTag.msg.Wsrae", "Web service returned an error")
                            End If
                        Else
                            candidateErrorLabel.Text = Localiser.GetText("aTag.msg.Fwue", "Failed with unexpected error")
                            ErrorLog.ShowStartupError(lookupError, Nothing)
                        End If
                    Else
                        candidateErrorLabel.Text = ""
                        For Each result As ArtSearchService.AlbumSearchResult In lookupResults
                            ' The columns are kind, other tags, year, title, album artist,
                            ' publisher and provider. " (Disc n)" is added only when both
                            ' DiscCount and DiscNo are filled, and a bracketed format when
                            ' FileFormat is filled. For example, album "X", disc "1" of "2",
                            ' format "CD" gives "X (Disc 1)  [CD]". The result object is stored as
                            ' the row tag for OnCandidateSelected.
                            candidateGrid.AddRow(New LabelSet(New String() {result.Tags(TagCode.FileKind), result.Tags(TagCode.OtherTags), result.Tags(TagCode.Year), result.Tags(TagCode.Album) & If(result.Tags(TagCode.DiscCount).Length = 0 OrElse result.Tags(TagCode.DiscNo).Length = 0, "", " (Disc " & result.Tags(TagCode.DiscNo) & ")") & If(result.Tags(TagCode.FileFormat).Length = 0, "", "  [" & result.Tags(TagCode.FileFormat) & "]"), result.Tags(TagCode.AlbumArtist), If(result.Tags(TagCode.Publisher).Length = 0, "", result.Tags(TagCode.Publisher)), ProviderEntry.GetProviderDisplayName(result.Provider)}, result))
                        Next
                        If lookupResults.Count = 0 Then
                            candidateErrorLabel.Text = Localiser.GetText("aTag.msg.Nomafo", "No matches found")
                            candidateErrorLabel.SetEnabled(True)
                        Else
                            ' Selects the first candidate, which is the highest in AlbumComparer
                            ' order.
                            candidateGrid.SelectedIndex = 0
                        End If
                    End If
                    candidateGrid.RefreshRows()
                End Sub))
        Catch ex As Exception
            ErrorLog.WriteExceptionToLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fetches the track list on trackThread and settles artwork on the UI thread meanwhile, from
    ''' the shared local picture, a reused context or a new web fetch on artworkThread. The two
    ''' paths meet in the OK state: the track callback needs artworkReady and ShowWebArtwork needs
    ''' tracksLoaded.
    ''' </summary>
    Private Sub OnCandidateSelected(sender As Object, e As EventArgs)
        Dim sourceAlbum As ArtSearchService.AlbumSearchResult
        StopThreads(False)
        Me.Cursor = Cursors.WaitCursor
        okButton.EnabledFlag = False
        Dim picture As PictureInfo
        ' Captured before ClearAlbumFields sets webArtworkContext to Nothing, so the previous web
        ' result can be reused below.
        Dim previousContext As QueryContext = webArtworkContext
        ClearAlbumFields()
        artworkBox.Text = Localiser.GetText("aTag.msg.searching...", "searching...")
        trackErrorLabel.SetEnabled(False)
        trackLoadingLabel.SetEnabled(True)
        Me.Update()
        ' Read on the UI thread before the worker starts, so the worker does not touch the grid.
        sourceAlbum = DirectCast(candidateGrid.GetSelectedRow().GetTag(), ArtSearchService.AlbumSearchResult)
        trackThread = New Thread(New ThreadStart(
            Sub()
                Try
                    Dim fetchError As Exception = Nothing
                    Dim fetchedInfo As TrackEntry2 = Nothing
                    Try
                        fetchedInfo = ArtSearchService.MetadataLookup.GetAlbumTracks(sourceAlbum)
                        ' If the album has no genre, the album artist's genres are looked up and
                        ' the first one is used. If the album has a genre but no notes, there are
                        ' no suggestions. Otherwise the notes are split on the single null
                        ' character in the one-element array.
                        If String.IsNullOrEmpty(fetchedInfo.Comment) Then
                            suggestedGenres = ArtSearchService.MetadataLookup.GetArtistGenres(sourceAlbum.Tags(TagCode.AlbumArtist))
                            If suggestedGenres IsNot Nothing AndAlso suggestedGenres.Length > 0 Then
                                fetchedInfo.Comment = suggestedGenres(0)
                            End If
                        ElseIf String.IsNullOrEmpty(fetchedInfo.Notes) Then
                            suggestedGenres = Nothing
                        Else
                            suggestedGenres = fetchedInfo.Notes.Split(New Char(0) {})
                        End If
                        ' Sorted before the callback counts disc runs, because that count only
                        ' looks at consecutive entries.
                        fetchedInfo.Entries.Sort(New ItemComparer(Nothing, New TagCode() {}))
                    Catch ex As Exception
                        fetchError = ex
                    End Try
                    Program.InvokeOnUi(New MethodInvoker(
                        Sub()
                            ' Set even when the fetch failed, so a later ShowWebArtwork still ends
                            ' the waiting state. OK itself is disabled on error.
                            tracksLoaded = True
                            trackLoadingLabel.SetEnabled(False)
                            If fetchError IsNot Nothing Then
                                If TypeOf fetchError Is WebException Then
                                    If DirectCast(fetchError, WebException).Status = WebExceptionStatus.Timeout Then
                                        trackErrorLabel.Text = Localiser.GetText("aTag.msg.Wsto", "Web service timed out")
                                    Else
                                        trackErrorLabel.Text = String.Format(Localiser.GetText("aTag.msg.Wsre", "Web service returned error: {0}"), DirectCast(fetchError, WebException).Status.ToString())
                                    End If
                                Else
                                    trackErrorLabel.Text = String.Concat(Localiser.GetText("aTag.msg.Fwue", "Failed with unexpected error"), ": ", fetchError.Message)
                                End If
                                trackErrorLabel.SetEnabled(True)
                                okButton.EnabledFlag = False
                                Me.Cursor = Cursors.Default
                                Return
                            End If
                            Dim entry As TrackEntry
                            Dim slot As Integer
                            Dim remaining As List(Of MediaFile)
                            Dim fileIndex As Integer
                            Dim discNo As String
                            Dim discTrackCount, matchIndex, discChanges, entryIndex, remainingCount, freeSlot, index As Integer
                            Dim title As String
                            Dim fileCursor As Integer
                            Dim unmatchedEntries As List(Of Integer)
                            Dim candidate As Integer
                            Dim row As LabelSet
                            Dim isMatched As Boolean
                            Dim fileTitle, fileName, fileDuration As String
                            ' Publisher and year come from the row selected at callback time,
                            ' while the other album values come from fetchedInfo.
                            Dim album As ArtSearchService.AlbumSearchResult = DirectCast(candidateGrid.GetSelectedRow().GetTag(), ArtSearchService.AlbumSearchResult)
                            albumArtistBox.Text = fetchedInfo.Artist
                            ' Each ShowOriginalValue call sets the error hint that compares the
                            ' fetched value with the original tag value.
                            ShowOriginalValue(albumArtistBox, TagCode.AlbumArtist)
                            composerCheck.Checked = SettingsStore.AutoTagSettings.AlbumFields.Contains(TagCode.ComposerField)
                            composerBox.Text = fetchedInfo.Composer
                            ShowOriginalValue(composerBox, TagCode.Composer)
                            albumCheck.Checked = SettingsStore.AutoTagSettings.AlbumFields.Contains(TagCode.AlbumField)
                            albumBox.Text = fetchedInfo.Title
                            ShowOriginalValue(albumBox, TagCode.Album)
                            publisherCheck.Checked = SettingsStore.AutoTagSettings.AlbumFields.Contains(TagCode.PublisherField)
                            publisherBox.Text = album.Tags(TagCode.Publisher)
                            ShowOriginalValue(publisherBox, TagCode.Publisher)
                            discCheck.Checked = SettingsStore.AutoTagSettings.AlbumFields.Contains(TagCode.DiscNoField)
                            discChanges = 0
                            discNumbers.Clear()
                            discTrackCounts.Clear()
                            ' The run counting below reads Entries(0) directly, so it assumes at
                            ' least one fetched entry.
                            entry = fetchedInfo.Entries(0)
                            discNo = entry.GetTagValue(TagCode.DiscNo)
                            hasDiscNumbers = discNo.Length > 0
                            discTrackCount = 1
                            ' Counts runs of equal disc numbers. For example, discs
                            ' "1","1","1","2","2" give discNumbers ["1","2"], discTrackCounts
                            ' [3,2] and discChanges 1. The last run is added after the loop.
                            For entryIndex = 1 To fetchedInfo.Entries.Count - 1
                                entry = fetchedInfo.Entries(entryIndex)
                                If entry.GetTagValue(TagCode.DiscNo) <> discNo Then
                                    discNumbers.Add(discNo)
                                    discTrackCounts.Add(discTrackCount)
                                    discTrackCount = 0
                                    discChanges += 1
                                    discNo = entry.GetTagValue(TagCode.DiscNo)
                                End If
                                discTrackCount += 1
                            Next
                            discNumbers.Add(discNo)
                            discTrackCounts.Add(discTrackCount)
                            ' fetchedInfo.TrackNumber goes into the disc box only when the entries
                            ' carry no disc numbers and the value is not zero.
                            If hasDiscNumbers OrElse fetchedInfo.TrackNumber = 0 Then
                                discNoBox.Text = ""
                            Else
                                discNoBox.Text = fetchedInfo.TrackNumber.ToString()
                            End If
                            ' A non-zero DiscNumber is used as the disc count. Otherwise the count
                            ' is the number of runs when there is more than one: one change gives
                            ' "2". With no change the box is blank.
                            If fetchedInfo.DiscNumber = 0 Then
                                If discChanges = 0 Then
                                    discCountBox.Text = ""
                                Else
                                    discCountBox.Text = (discChanges + 1).ToString()
                                End If
                            Else
                                discCountBox.Text = fetchedInfo.DiscNumber.ToString()
                            End If
                            ShowOriginalValue(discCountBox, TagCode.DiscCount)
                            yearCheck.Checked = SettingsStore.AutoTagSettings.AlbumFields.Contains(TagCode.YearField)
                            yearBox.Text = album.Tags(TagCode.Year)
                            ShowOriginalValue(yearBox, TagCode.Year)
                            genreCheck.Checked = SettingsStore.AutoTagSettings.AlbumFields.Contains(TagCode.GenreField)
                            genreBox.Text = fetchedInfo.Comment
                            ' The drop-down is enabled only when there is more than one
                            ' suggestion. With MultiGenreCount above 1, up to that many
                            ' suggestions are joined into the box.
                            genreBox.DropDownButton.EnabledFlag = suggestedGenres IsNot Nothing AndAlso suggestedGenres.Length > 1
                            If genreBox.DropDownButton.EnabledFlag AndAlso TagSettings.AutoTagSettings.MultiGenreCount > 1 Then
                                genreBox.Text = TextUtilities.JoinUpTo(suggestedGenres, TagSettings.AutoTagSettings.MultiGenreCount)
                            End If
                            ShowOriginalValue(genreBox, TagCode.Genres)
                            checkAllCheck.EnabledFlag = True
                            Try
                                ' Sized to the larger count, so every file and every entry gets a
                                ' row.
                                If sourceFiles.Count >= fetchedInfo.Entries.Count Then
                                    matchedFiles = New MediaFile(sourceFiles.Count - 1) {}
                                Else
                                    matchedFiles = New MediaFile(fetchedInfo.Entries.Count - 1) {}
                                End If
                                ' Working copies: files not yet matched, and entry indexes not yet
                                ' claimed.
                                remaining = New List(Of MediaFile)(sourceFiles)
                                unmatchedEntries = New List(Of Integer)()
                                For index = 0 To fetchedInfo.Entries.Count - 1
                                    unmatchedEntries.Add(index)
                                Next
                                remainingCount = remaining.Count
                                fileIndex = 0
                                ' fileIndex moves on only when there is no match. After RemoveAt,
                                ' the next file shifts into the same index. Each file takes the
                                ' first unclaimed entry, in entry order, whose title is equal
                                ' ignoring articles or where either title starts with the other,
                                ' ignoring case. For example, file "Intro" claims entry "Intro
                                ' (Live)". An empty title never matches.
                                While fileIndex < remainingCount
                                    ' With a single file and a title typed in, the typed title is
                                    ' used instead of the file's tag.
                                    title = If(sourceFiles.Count = 1 AndAlso titleBox.Text.Length > 0, titleBox.Text, remaining(fileIndex).GetTagValue(TagCode.Title))
                                    matchIndex = -1
                                    If title.Length > 0 Then
                                        For Each candidate In unmatchedEntries
                                            entry = fetchedInfo.Entries(candidate)
                                            If TextUtilities.EqualsIgnoringArticles(entry.Title, title) Then
                                                matchIndex = candidate
                                                Exit For
                                            End If
                                            If title.StartsWith(entry.Title, StringComparison.OrdinalIgnoreCase) OrElse entry.Title.StartsWith(title, StringComparison.OrdinalIgnoreCase) Then
                                                matchIndex = candidate
                                                Exit For
                                            End If
                                        Next
                                    End If
                                    If matchIndex = -1 Then
                                        fileIndex += 1
                                    Else
                                        matchedFiles(matchIndex) = remaining(fileIndex)
                                        remaining.RemoveAt(fileIndex)
                                        unmatchedEntries.Remove(matchIndex)
                                        remainingCount -= 1
                                    End If
                                End While
                                ' Files left unmatched fill the empty slots in order. freeSlot is
                                ' not reset between files, and since the array is at least as long
                                ' as the file list, a free slot is always found.
                                freeSlot = 0
                                For fileCursor = 0 To remaining.Count - 1
                                    While matchedFiles(freeSlot) IsNot Nothing
                                        freeSlot += 1
                                    End While
                                    matchedFiles(freeSlot) = remaining(fileCursor)
                                Next
                                ' Starts as ticked for a single cue sheet when the setting allows.
                                ' Any entry whose artist differs from the album artist also ticks
                                ' it when the setting allows.
                                albumArtistCheck.Checked = isSingleCueSheet AndAlso SettingsStore.AutoTagSettings.AlbumFields.Contains(TagCode.AlbumArtistField)
                                ' Row columns are the check column, disc and track, artist, title,
                                ' duration, file title, file duration and file name. Slots past
                                ' the last entry show dashes on the fetched side. Slots without a
                                ' file show dashes on the file side and are not marked matched.
                                For slot = 0 To matchedFiles.Length - 1
                                    If matchedFiles(slot) Is Nothing Then
                                        isMatched = False
                                        fileTitle = "-"
                                        fileName = "-"
                                        fileDuration = "-"
                                    Else
                                        isMatched = True
                                        fileTitle = matchedFiles(slot).GetTagValue(TagCode.Title)
                                        fileName = matchedFiles(slot).Path.GetFileName()
                                        fileDuration = matchedFiles(slot).GetDurationValue().ToString()
                                    End If
                                    If slot >= fetchedInfo.Entries.Count Then
                                        isMatched = False
                                        row = New LabelSet(New String() {Nothing, "-", "-", "-", "-", fileTitle, fileDuration, fileName})
                                    Else
                                        entry = fetchedInfo.Entries(slot)
                                        ' The entry's duration shows as a dash when its
                                        ' Milliseconds value is zero.
                                        row = New LabelSet(New String() {Nothing, entry.GetTagValue(TagCode.DiscAndTrackNo), entry.Artist, entry.Title, If(entry.Duration.Milliseconds = 0, "-   ", entry.Duration.ToString()), fileTitle, fileDuration, fileName}, entry, isMatched)
                                        If String.Compare(row.Labels(2), albumArtistBox.Text, StringComparison.OrdinalIgnoreCase) <> 0 Then
                                            albumArtistCheck.Checked = SettingsStore.AutoTagSettings.AlbumFields.Contains(TagCode.AlbumArtistField)
                                        End If
                                    End If
                                    trackGrid.AddRow(row)
                                Next
                                ' No row is selected after loading, so the move buttons start from
                                ' the -1 state.
                                trackGrid.SelectedIndex = -1
                            Finally
                                ' Runs even if building the rows threw. OK is enabled only if
                                ' artwork has already been settled.
                                trackGrid.RefreshRows()
                                okButton.EnabledFlag = artworkReady
                                Me.Cursor = Cursors.Default
                            End Try
                        End Sub))
                Catch ex As Exception
                    ErrorLog.WriteExceptionToLog(ex)
                End Try
            End Sub)) With {.IsBackground = True}
        trackThread.Start()
        ' Runs on the UI thread while the track worker is still fetching.
        picture = If(commonArtwork.Count = 0, Nothing, commonArtwork(0))
        Dim data As ByteBuffer
        ' The shared local picture is used without a web lookup when it has data, or when artwork
        ' is not among the auto-tag fields. In both cases the checkbox ends unticked, so OnOkClick
        ' leaves the files' artwork alone.
        If (picture IsNot Nothing AndAlso picture.Data.HasData()) OrElse Not SettingsStore.AutoTagSettings.AlbumFields.Contains(TagCode.ArtworkField) Then
            artworkReady = True
            If picture Is Nothing Then
                selectedArtwork = Nothing
                data = Nothing
            Else
                data = picture.Data
                selectedArtwork = picture.Clone()
                artworkSaved = True
            End If
            ShowWebArtwork(New QueryContext(ArtworkSourceKind.Local, data, New List(Of ArtworkSourceKind)()), Nothing)
            artworkCheck.Checked = False
            Return
        End If
        ' The same artist and album (ignoring case) as the last web query, with a previous result
        ' available, reuse that result instead of fetching again.
        If String.Compare(sourceAlbum.Tags(TagCode.AlbumArtist), lastArtworkArtist, StringComparison.OrdinalIgnoreCase) = 0 AndAlso String.Compare(sourceAlbum.Tags(TagCode.Album), lastArtworkAlbum, StringComparison.OrdinalIgnoreCase) = 0 AndAlso previousContext IsNot Nothing Then
            ShowWebArtwork(previousContext, Nothing)
            Return
        End If
        ' Stored before the thread starts because the thread builds its query from these fields.
        lastArtworkAlbum = sourceAlbum.Tags(TagCode.Album)
        lastArtworkArtist = sourceAlbum.Tags(TagCode.AlbumArtist)
        artworkThread = New Thread(New ThreadStart(
            Sub()
                Try
                    Dim context As QueryContext = Nothing
                    Dim lookupError As Exception = Nothing
                    Try
                        context = ArtSearchService.ArtworkSearchApi.FetchArtwork(ArtSearchService.ArtworkSearchApi.BuildQuery(lastArtworkArtist, lastArtworkAlbum))
                    Catch ex As Exception
                        lookupError = ex
                    End Try
                    ' Hands the context and any error to ShowWebArtwork on the UI thread through
                    ' the LookupCallback delegate.
                    Program.InvokeOnUi(New LookupCallback(AddressOf ShowWebArtwork), New Object() {context, lookupError})
                Catch ex As Exception
                    ErrorLog.WriteExceptionToLog(ex)
                End Try
            End Sub)) With {.IsBackground = True}
        artworkThread.Start()
    End Sub

    ''' <summary>
    ''' The fetched album artist and album are copied onto editedFile first, so AddArtwork sees
    ''' them. On success the picture counts as already saved and the artwork box is ticked.
    ''' </summary>
    Private Sub OnAddArtworkClick(sender As Object, e As EventArgs)
        editedFile.SetTagValue(TagCode.AlbumArtist, albumArtistBox.Text)
        editedFile.SetTagValue(TagCode.Album, albumBox.Text)
        Dim added As PictureInfo = ArtworkService.AddArtwork(Me, editedFile, webArtworkContext, TriState.True, 0)
        If added IsNot Nothing Then
            artworkCheck.Checked = True
            selectedArtwork = added
            artworkSaved = True
            ShowArtworkInfo(added)
            artworkBox.SetImageSnapshot(added)
        End If
    End Sub

    ''' <summary>
    ''' Stops a pending web fetch so a late ShowWebArtwork cannot replace the dropped picture. An
    ''' existing selectedArtwork keeps its type and saved flag but takes the new data. A new one is
    ''' created as a front cover that is not yet saved, so OnOkClick adds it.
    ''' </summary>
    Private Sub OnArtworkDropped(sender As Object, e As ArtworkDropEventArgs)
        If artworkThread IsNot Nothing AndAlso artworkThread.IsAlive Then
            artworkThread.Abort()
            artworkThread = Nothing
        End If
        artworkCheck.Checked = True
        artworkReady = True
        If selectedArtwork Is Nothing Then
            artworkSaved = False
            selectedArtwork = New PictureInfo(PictureType.FrontCover, If(e.Context IsNot Nothing, e.Context.Source, Nothing))
        End If
        selectedArtwork.Data = e.Context.Source
    End Sub

    ''' <summary>
    ''' Opens a picker 150 pixels above the mouse. The chosen value arrives through OnGenreChosen.
    ''' </summary>
    Private Sub OnSuggestGenresClick(sender As Object, e As EventArgs)
        If suggestedGenres Is Nothing OrElse suggestedGenres.Length = 0 Then
            MessageDialog.ShowInformation("No genres have been suggested")
            Return
        End If
        Using picker As New ListEditorDialog(New Point(Control.MousePosition.X, Control.MousePosition.Y - 150))
            picker.Setup(Localiser.GetText("aTag.msg.SuGe", "Suggested Genres"), Localiser.GetText("aTag.msg.sootfg", "select one of the following genres:"), False, suggestedGenres, -1, False, 0)
            picker.AddResultHandler(New ListEditorDialog.ResultHandler(AddressOf OnGenreChosen))
            picker.ShowPopup(Me, False)
        End Using
    End Sub

    ''' <summary>
    ''' Picking a genre ticks the genre box and refreshes its original-value hint.
    ''' </summary>
    Private Sub OnGenreChosen(sender As Object, value As Object)
        genreCheck.Checked = True
        genreBox.Text = value.ToString()
        ShowOriginalValue(genreBox, TagCode.Genre)
    End Sub

    ''' <summary>
    ''' Sets one of four hints. It is empty when the box matches the original value (compared with
    ''' the current culture), and otherwise says the original is blank, varies across files (stored
    ''' as vbNullChar), or states the original value.
    ''' </summary>
    Private Sub ShowOriginalValue(box As Control, code As TagCode)
        If String.Compare(box.Text, originalValues.GetTagValue(code), StringComparison.CurrentCulture) = 0 Then
            fieldErrorProvider.SetError(box, "")
            Return
        End If
        If originalValues.GetTagValue(code).Length = 0 Then
            fieldErrorProvider.SetError(box, Localiser.GetText("aTag.help.tfibftsf", "this field is blank for the selected files"))
            Return
        End If
        If originalValues.GetTagValue(code) = vbNullChar Then
            fieldErrorProvider.SetError(box, Localiser.GetText("aTag.help.tsfhvvftf", "the selected files have various values for this field"))
            Return
        End If
        ' The ampersand is doubled so it shows literally. For example, "Rock & Roll" becomes
        ' "original value is 'Rock && Roll'".
        fieldErrorProvider.SetError(box, String.Format(Localiser.GetText("aTag.help.ovi", "original value is '{0}'"), originalValues.GetTagValue(code).Replace("&", "&&")))
    End Sub

    ''' <summary>
    ''' Always marks artwork as settled and enables OK only if the tracks are loaded. An error
    ''' clears the picture and context. A Nothing context shows "no picture". A context shows its
    ''' image and ticks the artwork box. The add label follows whether a context is kept.
    ''' </summary>
    Private Sub ShowWebArtwork(context As QueryContext, lookupError As Exception)
        artworkReady = True
        okButton.EnabledFlag = tracksLoaded
        If lookupError IsNot Nothing Then
            webArtworkData = Nothing
            artworkBox.Text = Localiser.GetText("aTag.msg.wefa", "web-service failed")
            artworkBox.Clear()
            artworkCheck.Checked = False
            webArtworkContext = Nothing
        Else
            artworkBox.Text = Localiser.GetText("aTag.msg.nopi", "no picture")
            If context Is Nothing Then
                webArtworkData = Nothing
                ShowArtworkInfo(Nothing)
                artworkBox.Clear()
                artworkCheck.Checked = False
            Else
                webArtworkData = context.Source
                artworkBox.SetImageData(context.Source)
                ShowArtworkInfo(artworkBox.CreateSnapshot())
                artworkCheck.Checked = True
            End If
            webArtworkContext = context
        End If
        artworkAddLabel.EnabledFlag = webArtworkContext IsNot Nothing
    End Sub

    ''' <summary>
    ''' Draws columns 1 to 7 over the row background. On rows that are not selected, the file title
    ''' and file duration take the match colour when they equal the fetched title and duration
    ''' (ignoring case), and the highlight colour otherwise. The file name always takes the match
    ''' colour. colors is reset from e.Colors before each column.
    ''' </summary>
    Private Sub OnTrackRowPaint(sender As Object, e As ArtworkPaintEventArgs)
        Dim row As GridControlBase.GridRow = trackGrid.GetRow(e.RowIndex)
        trackGrid.DrawRowBackground(e.Graphics, row.GetCell(0).GetBounds(), e.RowIndex)
        Dim matchColor As Color = ColorScheme.Blend(BarImageRenderer.SkinColors.Panel.List.Foreground.AccentColor, BarImageRenderer.SkinColors.Panel.List.Background.AccentColor, 0.8)
        Dim colors As ColorScheme
        For column As Integer = 1 To 7
            colors = e.Colors
            If e.RowIndex <> trackGrid.SelectedIndex Then
                Select Case column
                    Case 5
                        If String.Compare(row.GetCell(5).GetText(), row.GetCell(3).GetText(), StringComparison.CurrentCultureIgnoreCase) = 0 Then
                            colors.AccentColor = matchColor
                        Else
                            colors.AccentColor = BarImageRenderer.SkinColors.Panel.List.Highlight.AccentColor
                        End If
                    Case 6
                        If String.Compare(row.GetCell(6).GetText(), row.GetCell(4).GetText(), StringComparison.CurrentCultureIgnoreCase) = 0 Then
                            colors.AccentColor = matchColor
                        Else
                            colors.AccentColor = BarImageRenderer.SkinColors.Panel.List.Highlight.AccentColor
                        End If
                    Case 7
                        colors.AccentColor = matchColor
                End Select
            End If
            colors.DrawAlignedText(e.Graphics, row.GetCell(column).GetText(), Fonts.BaseFont, row.GetCell(column).GetBounds(), ContentAlignment.MiddleLeft, TextFlags.NoPrefix, TextTrimming.Ellipsis, 1.0)
        Next
    End Sub

    ''' <summary>
    ''' Index 0 disables Up, and the last index disables Down. Any other index, including -1,
    ''' enables both; the move handlers check bounds themselves.
    ''' </summary>
    Private Sub OnTrackSelectionChanged(sender As Object, e As EventArgs)
        If trackGrid.SelectedIndex = 0 Then
            moveUpButton.Enabled = False
            moveDownButton.Enabled = trackGrid.RowCount() > 1
            Return
        End If
        If trackGrid.SelectedIndex = trackGrid.RowCount() - 1 Then
            moveUpButton.Enabled = True
            moveDownButton.Enabled = False
            Return
        End If
        moveUpButton.Enabled = True
        moveDownButton.Enabled = True
    End Sub

    ''' <summary>
    ''' A row with no paired file cannot be checked.
    ''' </summary>
    Private Sub OnTrackItemCheck(sender As Object, e As ItemCheckEventArgs)
        If matchedFiles(e.Index) Is Nothing Then
            e.NewValue = CheckState.Unchecked
        End If
    End Sub

    ''' <summary>
    ''' Carries the dragged row's index as text. OnTrackDragOver and OnTrackDragDrop parse it back.
    ''' </summary>
    Private Sub OnTrackDragStart(sender As Object, e As DragOperationArgs)
        If trackGrid.SelectedIndex <> -1 Then
            e.Data = New DataObject(DataFormats.Text, trackGrid.SelectedIndex.ToString())
        End If
    End Sub

    Private Sub OnTrackDragEnter(sender As Object, e As ExtendedDragEventArgs2)
        e.DropItem = DropResult.Accepted
    End Sub

    ''' <summary>
    ''' Only text that parses as an index is handled. Dropping on the header is refused. A drop
    ''' below the rows targets the last row, and a drop in the top half of a row targets the row
    ''' above.
    ''' </summary>
    Private Sub OnTrackDragOver(sender As Object, e As DragEventArgs)
        Dim sourceIndex As Integer
        If e.Data.GetDataPresent(DataFormats.Text) AndAlso Integer.TryParse(e.Data.GetData(DataFormats.Text).ToString(), sourceIndex) Then
            Dim target As GridRowInfo = trackGrid.GetDropTarget(e)
            If target.Area = GridRowInfo.HitArea.Header Then
                e.Effect = DragDropEffects.None
            Else
                e.Effect = DragDropEffects.Move
                If target.Area = GridRowInfo.HitArea.Row Then
                    If target.RowIndex = -1 Then
                        target.RowIndex = trackGrid.RowCount() - 1
                    ElseIf target.Location.Y < 1 + DisplayScale.LineHeight \ 2 Then
                        target.RowIndex -= 1
                    End If
                End If
            End If
        End If
        If e.Effect <> DragDropEffects.None Then
            MyBase.OnDragOver(e)
        End If
    End Sub

    ''' <summary>
    ''' Moves the row with adjacent swaps so the rows in between shift by one. For example, source 1
    ''' and target 4 swap (1,2), (2,3), (3,4). Moving backwards stops one below the target, and a
    ''' target of -1 moves nothing.
    ''' </summary>
    Private Sub OnTrackDragDrop(sender As Object, e As DragEventArgs)
        Dim targetIndex, forwardIndex, backwardIndex, sourceIndex As Integer
        If e.Data.GetDataPresent(DataFormats.Text) AndAlso Integer.TryParse(e.Data.GetData(DataFormats.Text).ToString(), sourceIndex) Then
            targetIndex = trackGrid.GetDropTarget(e).RowIndex
            If sourceIndex < targetIndex Then
                For forwardIndex = sourceIndex To targetIndex - 1
                    SwapRows(forwardIndex, forwardIndex + 1)
                Next
            ElseIf targetIndex <> -1 Then
                For backwardIndex = sourceIndex To targetIndex + 1 Step -1
                    SwapRows(backwardIndex, backwardIndex - 1)
                Next
            End If
            trackGrid.SelectedIndex = targetIndex
            trackGrid.RefreshRows()
        End If
        trackGrid.FocusControl()
    End Sub

    ''' <summary>
    ''' Only columns 1 to 3 (disc and track, artist, title) can be edited. OnOkClick reads these
    ''' cells back.
    ''' </summary>
    Private Sub OnCellEditStarting(sender As Object, e As FileScanEventArgs)
        e.Cancel = e.ColumnIndex = 0 OrElse e.ColumnIndex > 3
    End Sub

    ''' <summary>
    ''' Applies the check-all box state to every row, including rows without a file.
    ''' </summary>
    Private Sub OnCheckAllClick(sender As Object, e As EventArgs)
        For rowIndex As Integer = 0 To trackGrid.RowCount() - 1
            trackGrid.SetRowChecked(rowIndex, checkAllCheck.Checked)
        Next
        trackGrid.RefreshRows()
    End Sub

    ''' <summary>
    ''' The selector opens 10 and 30 pixels in from the owner's corner. After OK, the artwork and
    ''' album-artist boxes are only unticked when their field was removed, never ticked. The other
    ''' boxes follow the settings exactly.
    ''' </summary>
    Private Sub OnFieldSettingsClick(sender As Object, e As EventArgs)
        Using selector As New TagSelectionForm(New Point(ownerForm.Left + 10, ownerForm.Top + 30))
            selector.SetSelectedTags(SettingsStore.AutoTagSettings.AlbumFields, False)
            If selector.ShowDialog(Me) = DialogResult.OK Then
                If Not SettingsStore.AutoTagSettings.AlbumFields.Contains(TagCode.ArtworkField) Then
                    artworkCheck.Checked = False
                End If
                If Not SettingsStore.AutoTagSettings.AlbumFields.Contains(TagCode.AlbumArtistField) Then
                    albumArtistCheck.Checked = False
                End If
                albumCheck.Checked = SettingsStore.AutoTagSettings.AlbumFields.Contains(TagCode.AlbumField)
                composerCheck.Checked = SettingsStore.AutoTagSettings.AlbumFields.Contains(TagCode.ComposerField)
                publisherCheck.Checked = SettingsStore.AutoTagSettings.AlbumFields.Contains(TagCode.PublisherField)
                discCheck.Checked = SettingsStore.AutoTagSettings.AlbumFields.Contains(TagCode.DiscNoField)
                yearCheck.Checked = SettingsStore.AutoTagSettings.AlbumFields.Contains(TagCode.YearField)
                genreCheck.Checked = SettingsStore.AutoTagSettings.AlbumFields.Contains(TagCode.GenreField)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Swaps with the row above and keeps the moved row selected and focused.
    ''' </summary>
    Private Sub OnMoveUpClick(sender As Object, e As EventArgs)
        Dim index As Integer = trackGrid.SelectedIndex
        If index > 0 Then
            SwapRows(index - 1, index)
            trackGrid.SelectedIndex = index - 1
            trackGrid.RefreshRows()
            trackGrid.FocusControl()
        End If
    End Sub

    ''' <summary>
    ''' Needs a selection that is not the last row. The argument order does not matter to SwapRows.
    ''' </summary>
    Private Sub OnMoveDownClick(sender As Object, e As EventArgs)
        Dim index As Integer = trackGrid.SelectedIndex
        If index >= 0 AndAlso index < trackGrid.RowCount() - 1 Then
            SwapRows(index + 1, index)
            trackGrid.SelectedIndex = index + 1
            trackGrid.RefreshRows()
            trackGrid.FocusControl()
        End If
    End Sub

    ''' <summary>
    ''' Swaps the paired files, the check states and the file-side cells 5 to 7. The fetched cells
    ''' and row tags stay in place, so this re-pairs files with entries while matchedFiles stays
    ''' indexed by row position.
    ''' </summary>
    Private Sub SwapRows(first As Integer, second As Integer)
        Dim file As MediaFile = matchedFiles(first)
        matchedFiles(first) = matchedFiles(second)
        matchedFiles(second) = file
        Dim firstChecked As Boolean = trackGrid.GetRow(first).IsChecked()
        trackGrid.SetRowChecked(first, trackGrid.GetRow(second).IsChecked())
        trackGrid.SetRowChecked(second, firstChecked)
        For column As Integer = 5 To 7
            Dim cellText As String = trackGrid.GetRow(first).GetCell(column).GetText()
            trackGrid.GetRow(first).GetCell(column).SetText(trackGrid.GetRow(second).GetCell(column).GetText())
            trackGrid.GetRow(second).GetCell(column).SetText(cellText)
        Next
    End Sub

    ''' <summary>
    ''' Closes without writing anything.
    ''' </summary>
    Private Sub OnCancelClick(sender As Object, e As EventArgs)
        RaiseDialogResult(DialogResult.Cancel)
    End Sub

    ''' <summary>
    ''' Writes only when ConfirmUpdate agrees. Checked rows with a file get the album fields, disc
    ''' and track data, artist and title. Then each target gets cue sheet saves, library moves and
    ''' artwork, and all changes are queued. On failure the control is re-enabled and the error
    ''' shown.
    ''' </summary>
    Private Sub OnOkClick(sender As Object, e As EventArgs)
        Dim file, target As MediaFile
        Dim discIndex As Integer
        Dim picture As PictureInfo
        Dim pictures As List(Of PictureInfo)
        Dim selection As TrackSelection
        Dim rowIndex As Integer
        Dim sheet As CueSheet
        Dim trackInDisc As Integer
        Dim entry As TrackEntry
        Dim removeIndex As Integer
        Dim updatedFiles As List(Of MediaFile)
        Dim change As TagChangeRecord
        Dim changes As List(Of TagChangeRecord)
        Dim addedToLibrary As Boolean
        Dim targets As List(Of MediaFile)
        Dim row As GridControlBase.GridRow
        If updateChecker.ConfirmUpdate() Then
            Me.Cursor = Cursors.WaitCursor
            Try
                ' The setting is saved only when the box was enabled, that is when some file was
                ' not music.
                If addToLibraryCheck.EnabledFlag Then
                    SettingsStore.AutoTagSettings.AddToLibrary = addToLibraryCheck.Checked
                End If
                Me.Enabled = False
                updatedFiles = New List(Of MediaFile)()
                sheet = Nothing
                ' The cue sheet is loaded once from the first file's library track, and rows map
                ' onto its tracks by grid position.
                If isSingleCueSheet Then
                    sheet = CueSheetCache.GetOrLoadCue(TrackLibrary.GetTrack(sourceFiles(0).Path))
                End If
                discIndex = 0
                trackInDisc = 0
                ' trackInDisc counts every row, checked or not, and moves to the next disc run
                ' once the current run's count is exceeded. With counts [3,2], rows 0-2 are disc 0
                ' and rows 3-4 are disc 1. Any extra rows stay on the last run.
                For rowIndex = 0 To trackGrid.RowCount() - 1
                    row = trackGrid.GetRow(rowIndex)
                    trackInDisc += 1
                    If trackInDisc > discTrackCounts(discIndex) AndAlso discIndex < discTrackCounts.Count - 1 Then
                        discIndex += 1
                        trackInDisc = 1
                    End If
                    ' A file title of "-" marks a slot with no paired file.
                    If row.IsChecked() AndAlso row.GetCell(5).GetText() <> "-" Then
                        file = matchedFiles(row.SourceIndex)
                        If file IsNot Nothing Then
                            ApplyAlbumFields(file)
                            ' The disc number is written only when the run has one.
                            If discNumbers(discIndex).Length > 0 Then
                                file.SetTagValue(TagCode.DiscNoField, If(discIndex >= discNumbers.Count, "", discNumbers(discIndex)))
                            End If
                            ' Cue-backed files do not get the row's track number or the run's
                            ' track count.
                            If Not file.IsCueBacked() Then
                                file.SetTagValue(TagCode.TrackNo, row.GetCell(1).GetText())
                                file.SetTagValue(TagCode.TrackCountField, If(discIndex >= discTrackCounts.Count, "", discTrackCounts(discIndex).ToString()))
                            End If
                            ' The artist is written only when filled and when the artist field is
                            ' enabled. ArtistPeople is cleared unless the entry lists more than
                            ' one artist, in which case it holds them joined by the null
                            ' character.
                            If row.GetCell(2).GetText().Length > 0 AndAlso SettingsStore.AutoTagSettings.AlbumFields.Contains(TagCode.ArtistField) Then
                                file.SetTagValue(TagCode.Artist, row.GetCell(2).GetText())
                                entry = DirectCast(row.GetTag(), TrackEntry)
                                If entry Is Nothing OrElse entry.Artists Is Nothing OrElse entry.Artists.Length <= 1 Then
                                    file.SetTagValue(TagCode.ArtistPeople, "")
                                Else
                                    file.SetTagValue(TagCode.ArtistPeople, TextUtilities.JoinWithChar(entry.Artists, ChrW(0)))
                                End If
                            End If
                            If SettingsStore.AutoTagSettings.AlbumFields.Contains(TagCode.TitleField) Then
                                file.SetTagValue(TagCode.Title, row.GetCell(3).GetText())
                            End If
                            ' Keeps the cue sheet track at this row's position in step with the
                            ' file's new artist and title.
                            If isSingleCueSheet AndAlso sheet IsNot Nothing Then
                                Dim range As TrackRange = sheet.Tracks(rowIndex)
                                range.Artist = file.GetTagValue(TagCode.Artist)
                                range.Title = file.GetTagValue(TagCode.Title)
                            End If
                            updatedFiles.Add(file)
                        End If
                    End If
                Next
                ' The write loop runs over the list this call returns for the updated files, not
                ' over updatedFiles directly.
                targets = DragDropUtil.GetSourceFiles(updatedFiles)
                changes = New List(Of TagChangeRecord)()
                addedToLibrary = False
                selection = New TrackSelection(Localiser.GetText("Main.menu.AubyAl", "Auto-Tag by Album"))
                Try
                    For Each target In targets
                        ' Cue-backed targets get the album fields again. With a single cue sheet,
                        ' the rebuilt sheet text is stored on the target and saved.
                        If target.IsCueBacked() Then
                            ApplyAlbumFields(target)
                            If isSingleCueSheet Then
                                target.SetTagValue(TagCode.FileCueSheet, sheet.BuildSheetText())
                                CueSheetCache.SaveCueSheet(target, Nothing)
                            End If
                        End If
                        ' Files that are not music are moved into the music library when the
                        ' setting allows, and the final update is told so.
                        If SettingsStore.AutoTagSettings.AddToLibrary AndAlso Not target.IsMusic() Then
                            addedToLibrary = True
                            TrackLibrary.MoveTrack(selection, target, MediaKind.Music, False, Nothing)
                        End If
                        ' With the artwork box unticked, the change record carries no pictures.
                        ' Otherwise the track artwork is reset and the picture chosen is
                        ' selectedArtwork or, failing that, the web data, which is then treated as
                        ' not yet saved.
                        If Not artworkCheck.Checked Then
                            change = New TagChangeRecord(target, selection)
                        Else
                            ArtworkService2.ResetTrackArtwork(target)
                            If selectedArtwork IsNot Nothing Then
                                picture = selectedArtwork
                            Else
                                If Not webArtworkData.HasData() Then
                                    picture = Nothing
                                Else
                                    picture = New PictureInfo(PictureType.FrontCover, webArtworkData)
                                End If
                                artworkSaved = False
                            End If
                            If picture Is Nothing Then
                                change = New TagChangeRecord(target, selection)
                            Else
                                If Not artworkSaved Then
                                    ArtworkService.TryAddArtworkQuietly(target, picture)
                                End If
                                ' The list ends up holding only the chosen picture: it is added to
                                ' an empty list, or replaces the first item while the rest are
                                ' removed from the end. For example, three pictures become one.
                                pictures = target.GetArtworkList()
                                If pictures.Count = 0 Then
                                    pictures.Add(picture)
                                Else
                                    pictures(0) = picture
                                    For removeIndex = pictures.Count - 1 To 1 Step -1
                                        pictures.RemoveAt(removeIndex)
                                    Next
                                End If
                                target.Artwork.ReplaceFirst(picture.Descriptor)
                                change = New TagChangeRecord(target, pictures, selection)
                            End If
                        End If
                        changes.Add(change)
                    Next
                Finally
                    ' Reports the library moves collected in the selection even if the loop threw.
                    TrackLibrary.NotifyRenamed(selection.Pairs)
                End Try
                ' After the changes are queued, aggregates are marked dirty, the updated files are
                ' refreshed and the dialog closes with OK.
                TrackLibrary.QueueTagWrites(changes)
                AppState.AggregateFunctions.IsDirty = True
                Program.UpdateTracks(updatedFiles, TagCode.None, addedToLibrary)
                RaiseDialogResult(DialogResult.OK)
            Catch ex As Exception
                ' Re-enables the control and restores the cursor so the user can try again after
                ' the error is shown.
                Me.Enabled = True
                Me.Cursor = Cursors.Default
                ErrorLog.ShowStartupError(ex, Nothing)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Copies each ticked album box onto the file. An unticked album-artist box clears the tag when
    ''' the field is enabled and the files are not a single cue sheet. Composer clears
    ''' ComposerPeople before setting Composer. Genre text that SplitList turns into several items
    ''' stores the first as Genre and all of them, joined by the null character, as GenreSplits.
    ''' Otherwise the text goes into Genre and GenreSplits is cleared.
    ''' </summary>
    Private Sub ApplyAlbumFields(file As MediaFile)
        If Not albumArtistCheck.Checked Then
            If SettingsStore.AutoTagSettings.AlbumFields.Contains(TagCode.AlbumArtistField) AndAlso Not isSingleCueSheet Then
                file.SetTagValue(TagCode.AlbumArtist, "")
            End If
        Else
            file.SetTagValue(TagCode.AlbumArtist, albumArtistBox.Text)
        End If
        If composerCheck.Checked Then
            file.SetTagValue(TagCode.ComposerPeople, "")
            file.SetTagValue(TagCode.Composer, composerBox.Text)
        End If
        If albumCheck.Checked Then
            file.SetTagValue(TagCode.Album, albumBox.Text)
        End If
        If publisherCheck.Checked Then
            file.SetTagValue(TagCode.Publisher, publisherBox.Text)
        End If
        If discCheck.Checked Then
            file.SetTagValue(TagCode.DiscNo, discNoBox.Text)
            file.SetTagValue(TagCode.DiscCount, discCountBox.Text)
        End If
        If yearCheck.Checked Then
            file.SetTagValue(TagCode.Year, yearBox.Text)
        End If
        If genreCheck.Checked Then
            Dim genres As String() = TextUtilities.SplitList(genreBox.Text)
            If genres.Length <= 1 Then
                file.SetTagValue(TagCode.Genre, genreBox.Text)
                file.SetTagValue(TagCode.GenreSplits, "")
                Return
            End If
            file.SetTagValue(TagCode.Genre, genres(0))
            file.SetTagValue(TagCode.GenreSplits, TextUtilities.JoinWithChar(genres, ChrW(0)))
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Orders search results by provider position in MetadataProviders, then album artist, other
    ''' tags, year, kind, publisher, album and disc number. Text keys ignore case. A year that does
    ''' not parse sorts last as MaxValue, and a disc that does not parse counts as 0.
    ''' </summary>
    Private NotInheritable Class AlbumComparer
        Implements IComparer(Of ArtSearchService.AlbumSearchResult)

        Public Function Compare(first As ArtSearchService.AlbumSearchResult, second As ArtSearchService.AlbumSearchResult) As Integer Implements IComparer(Of ArtSearchService.AlbumSearchResult).Compare
            Dim result As Integer
            If first.Provider <> second.Provider Then
                ' The result is the difference of the two list positions. For example, providers
                ' at positions 0 and 2 give -2, so the first sorts earlier.
                result = TagSettings.TagWriteSettings.MetadataProviders.IndexOf(first.Provider) - TagSettings.TagWriteSettings.MetadataProviders.IndexOf(second.Provider)
            Else
                Dim comparison As Integer = String.Compare(first.Tags(TagCode.AlbumArtist), second.Tags(TagCode.AlbumArtist), StringComparison.OrdinalIgnoreCase)
                If comparison <> 0 Then
                    result = comparison
                Else
                    comparison = String.Compare(first.Tags(TagCode.OtherTags), second.Tags(TagCode.OtherTags), StringComparison.OrdinalIgnoreCase)
                    If comparison <> 0 Then
                        result = comparison
                    Else
                        Dim firstYear As Integer
                        If Not Integer.TryParse(first.Tags(TagCode.Year), firstYear) Then
                            firstYear = Integer.MaxValue
                        End If
                        Dim secondYear As Integer
                        If Not Integer.TryParse(second.Tags(TagCode.Year), secondYear) Then
                            secondYear = Integer.MaxValue
                        End If
                        If firstYear <> secondYear Then
                            ' For example, "1999" against a blank year gives 1999 minus MaxValue,
                            ' a negative value, so 1999 sorts first.
                            result = firstYear - secondYear
                        Else
                            comparison = String.Compare(first.Tags(TagCode.FileKind), second.Tags(TagCode.FileKind), StringComparison.OrdinalIgnoreCase)
                            If comparison <> 0 Then
                                result = comparison
                            Else
                                comparison = String.Compare(first.Tags(TagCode.Publisher), second.Tags(TagCode.Publisher), StringComparison.OrdinalIgnoreCase)
                                If comparison <> 0 Then
                                    result = comparison
                                Else
                                    comparison = String.Compare(first.Tags(TagCode.Album), second.Tags(TagCode.Album), StringComparison.OrdinalIgnoreCase)
                                    If comparison <> 0 Then
                                        result = comparison
                                    Else
                                        Dim firstDisc As Integer
                                        Integer.TryParse(first.Tags(TagCode.DiscNo), firstDisc)
                                        Dim secondDisc As Integer
                                        Integer.TryParse(second.Tags(TagCode.DiscNo), secondDisc)
                                        result = firstDisc - secondDisc
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            Return result
        End Function
    End Class

    ''' <summary>
    ''' Matches ShowWebArtwork so the artwork thread can pass the context and the error through
    ''' InvokeOnUi as an object array.
    ''' </summary>
    Private Delegate Sub LookupCallback(context As QueryContext, lookupError As Exception)
End Class
