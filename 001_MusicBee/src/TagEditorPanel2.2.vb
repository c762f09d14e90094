' Loads a selection of media files into the tag editor. For several tracks, it folds them into one
' clone whose differing values are blanked, and it totals their size, duration, plays and skips.
' BeginLoad then resets the view, fills the fields and, depending on placement and the selected
' tab, starts a thread. That thread either works out the artwork all tracks share
' (LoadTracksWorker) or only runs the update check (LoadTracksInBackground). The artwork pass
' shares _loadedNodes, _artworkMixed, _emptyPictureCount and _firstPicture with the panel and
' signals through _artworkLoaded, which RunLoad waits on. The public members flush or save edits
' before the panel moves on.
Imports MusicBee.Media

Partial Friend NotInheritable Class TagEditorPanel2
    Inherits ThemedUserControl

    ''' <summary>
    ''' Clone of the first selected track with the other tracks' differences folded in; Nothing when
    ''' the selection is empty.
    ''' </summary>
    Private _mergedTrack As MediaFile
    Private _suppressFormat As Boolean
    Private _trackKey As Integer
    Private _hasPendingPaths As Boolean
    Private _firstPicture As PictureInfo
    ''' <summary>
    ''' Manual-reset event set once the shared artwork list is final; BeginLoad resets it for each
    ''' load, and LoadTracksWorker also locks on it.
    ''' </summary>
    Private ReadOnly _artworkLoaded As Threading.ManualResetEvent
    Private _artworkMixed As Boolean
    Private _needsCommit As Boolean
    ''' <summary>
    ''' Passed to the artwork worker as the version of the load it belongs to.
    ''' </summary>
    Private _loadVersion As Integer
    ''' <summary>
    ''' Count of shared pictures dropped from the list because their data was empty.
    ''' </summary>
    Private _emptyPictureCount As Integer
    Private _mixedFileKinds As Boolean
    Private _hasReplayGain As Boolean
    Private _accumulatedPlays As Integer
    Private _totalFileSize As Long
    Private _totalDuration As Long
    Private ReadOnly _tabControl As StyledTabControl
    Private ReadOnly _artworkBox As ImageBox
    Private ReadOnly _titleCheck As CheckBoxControl2
    Private ReadOnly _artistCheck As CheckBoxControl2
    Private ReadOnly _artistText As TextBoxControl
    Private ReadOnly _albumCheck As CheckBoxControl2
    Private ReadOnly _albumArtistText As TextBoxControl
    Private ReadOnly _genreCheck As CheckBoxControl2
    Private ReadOnly _genreText As TextBoxControl
    Private ReadOnly _yearCheck As CheckBoxControl2
    Private ReadOnly _yearText As TextBoxControl
    Private ReadOnly _trackCheck As CheckBoxControl2
    Private ReadOnly _trackText As TextBoxControl
    Private ReadOnly _discCheck As CheckBoxControl2
    Private ReadOnly _discText As TextBoxControl
    Private ReadOnly _groupingCheck As CheckBoxControl2
    Private ReadOnly _groupingText As TextBoxControl
    Private ReadOnly _composerCheck As CheckBoxControl2
    Private ReadOnly _commentCheck As CheckBoxControl2
    Private ReadOnly _commentText As TextBoxControl
    Private ReadOnly _scrollHost As ScrollHost
    Private _lyricsEdited As Boolean

    ''' <summary>
    ''' Clears all per-selection state first, so nothing from the previous selection leaks into
    ''' totals or flags. Then it branches on the count. For example, two tracks with 3 and 5 plays
    ''' leave _accumulatedPlays at 8.
    ''' </summary>
    Private Sub LoadSelection(ByVal tracks As IList(Of MediaFile), ByVal skipCheck As Boolean)
        _explicitTags.Clear()
        _changedTags.Clear()
        _needsCommit = False
        _hasMixedSource = False
        _pendingPaths.Clear()
        _hasPendingPaths = False
        _lyricsEdited = False
        _lyricsLoaded = False
        _loadedNodes.Clear()
        _mixedFileKinds = False
        _hasReplayGain = False
        _totalDuration = 0
        _totalFileSize = 0
        _accumulatedPlays = 0
        _accumulatedSkips = 0
        Select Case tracks.Count
            Case 0
                SetMultipleMode(False)
                Clear()
                _isAlbumFile = False
                _firstTrack = Nothing
                _selectedTracks = Nothing
                _firstFormat = Nothing
                _mergedTrack = Nothing
                UpdateFieldVisibility()
            Case 1
                SetMultipleMode(False)
                _firstTrack = tracks(0)
                _selectedTracks = tracks
                _trackKey = _firstTrack.GetLibraryIndex()
                ' A track counts as an album file when it is cue-backed but its cue sheet is not
                ' embedded.
                _isAlbumFile = _firstTrack.IsCueBacked() AndAlso Not CueSheetCache.HasEmbeddedCue(_firstTrack)
                _mergedTrack = _firstTrack.Clone()
                _firstFormat = _mergedTrack.GetFileIdentity()
                _totalFileSize = _mergedTrack.GetScaledFileSize()
                _totalDuration = CInt(_mergedTrack.GetDurationValue())
                _accumulatedPlays = _mergedTrack.PlayCount
                _accumulatedSkips = _mergedTrack.SkipCount
                BeginLoad(skipCheck)
            Case Else
                SetMultipleMode(True)
                _firstTrack = tracks(0)
                _selectedTracks = tracks
                _firstFormat = _firstTrack.GetFileIdentity()
                _isAlbumFile = _firstTrack.IsCueBacked() AndAlso Not CueSheetCache.HasEmbeddedCue(_firstTrack)
                Dim firstPath As FilePath2 = _firstTrack.Path
                _mergedTrack = _firstTrack.Clone()
                _hasReplayGain = _mergedTrack.GetReplayGainSet().Count > 0
                ' Cleared for any multi-track selection and restored only in the album-file case
                ' below.
                _mergedTrack.DateModified = Date.MinValue
                _totalFileSize = _mergedTrack.GetScaledFileSize()
                _totalDuration = CInt(_mergedTrack.GetDurationValue())
                _accumulatedPlays = _mergedTrack.PlayCount
                _accumulatedSkips = _mergedTrack.SkipCount
                ' Starts at 1 because track 0 is already the merged clone.
                For index As Integer = 1 To tracks.Count - 1
                    Dim track As MediaFile = tracks(index)
                    If track.GetTagValue(TagCode.FileKind) <> _mergedTrack.GetTagValue(TagCode.FileKind) Then _mixedFileKinds = True
                    If track.TagFormat <> _mergedTrack.TagFormat Then _mergedTrack.TagFormat = TagFormats.None
                    _accumulatedPlays += track.PlayCount
                    _accumulatedSkips += track.SkipCount
                    If Date.Compare(track.LastPlayed, _mergedTrack.LastPlayed) > 0 Then _mergedTrack.LastPlayed = track.LastPlayed
                    ' Dividing ticks by 600,000,000 (60 seconds of 100 ns ticks) compares at
                    ' minute precision. For example, 10:15:05 and 10:15:50 keep the first value,
                    ' while a different minute sets MinValue. Every later track then also differs
                    ' from MinValue, so the date stays cleared.
                    If track.DateAdded.Ticks \ 600000000L <> _mergedTrack.DateAdded.Ticks \ 600000000L Then _mergedTrack.DateAdded = Date.MinValue
                    _totalDuration += track.GetDurationValue().Value
                    _totalFileSize += track.GetScaledFileSize()
                    ' Zero channel mode, zero sample rate and a Nothing bitrate mark these values
                    ' as mixed.
                    If track.GetChannelCount() <> _mergedTrack.GetChannelCount() Then _mergedTrack.SetChannelMode(0)
                    If track.GetSampleRate() <> _mergedTrack.GetSampleRate() Then _mergedTrack.SetSampleRate(0)
                    If track.Bitrate <> _mergedTrack.Bitrate Then _mergedTrack.Bitrate = Nothing
                    Dim trackGain As ReplayGainList = track.GetReplayGainSet()
                    Dim mergedGain As ReplayGainList = _mergedTrack.GetReplayGainSet()
                    ' A missing gain is read as 0.0, so a track with gain 0 and a track without
                    ' gain count as equal; any other mismatch drops that gain from the merged set.
                    If If(trackGain(SourceKind.Track) Is Nothing, 0.0R, trackGain(SourceKind.Track).GetGain()) <> If(mergedGain(SourceKind.Track) Is Nothing, 0.0R, mergedGain(SourceKind.Track).GetGain()) Then mergedGain.RemoveGain(SourceKind.Track)
                    If If(trackGain(SourceKind.Album) Is Nothing, 0.0R, trackGain(SourceKind.Album).GetGain()) <> If(mergedGain(SourceKind.Album) Is Nothing, 0.0R, mergedGain(SourceKind.Album).GetGain()) Then mergedGain.RemoveGain(SourceKind.Album)
                    _mergedTrack.SetReplayGainSet(mergedGain)
                    ' Any track from another file ends album-file mode; from that track on,
                    ' differences are folded into the merged clone.
                    If track.Path <> firstPath Then _isAlbumFile = False
                    If Not _isAlbumFile Then _mergedTrack.ApplyDifferences(track, _explicitTags)
                Next
                ' All tracks came from one cue-backed file, so title, track number, artist and
                ' modified date come from the library entry for that file's path.
                If _isAlbumFile Then ' for similar tracks in one folder, use earliest info
                    Dim albumTrack As MediaFile = TrackLibrary.GetTrack(firstPath)
                    _mergedTrack.DateModified = albumTrack.DateModified
                    _mergedTrack.SetTagValue(TagCode.Title, albumTrack.GetTagValue(TagCode.Title))
                    _mergedTrack.SetTagValue(TagCode.TrackNo, albumTrack.GetTagValue(TagCode.TrackNo))
                    _mergedTrack.SetTagValue(TagCode.Artist, albumTrack.GetTagValue(TagCode.Artist))
                ElseIf _explicitTags.Contains(TagCode.MediaType) Then
                    _explicitTags.Add(TagCode.FileUrl)
                End If
                BeginLoad(skipCheck)
        End Select
    End Sub

    ''' <summary>
    ''' Artwork state and the event are cleared before any thread starts, so a new worker begins
    ''' with an empty list and an unset event. _suppressFormat forces the lyrics mode to Unknown.
    ''' </summary>
    Private Sub BeginLoad(ByVal skipCheck As Boolean)
        _needsCommit = False
        ResetState()
        _lyricsMode = If(_suppressFormat, FileType.Unknown, TagReader.GetFileType(_firstTrack.Path))
        _artworkBox.Text = ""
        _artworkBox.UseWaitCursor = True
        _artworkBox.EnabledFlag = False
        UpdateHeader()
        LoadTagValues()
        LoadFieldValues()
        ClearSortOverrides()
        _scrollHost.VerticalScrollHeight = 0
        _emptyPictureCount = 0
        RefreshArtworkStore()
        _artworkLoaded.Reset()
        _loadedNodes.Clear()
        _artworkMixed = False
        _firstPicture = Nothing
        ' In the same-tab layout, lyrics load at once and no artwork worker starts here; RunLoad
        ' computes artwork on demand.
        If _placement = PanelPlacement.SameTab Then
            LoadLyrics()
            _errorProvider.Clear()
            If Not skipCheck Then
                _workerThread = New Threading.Thread(New Threading.ThreadStart(AddressOf LoadTracksInBackground))
                _workerThread.Start()
            End If
        Else
            ' Artwork is computed on a background thread only when it can be seen (floating panel
            ' or artwork tab). That thread then runs the update check itself unless skipCheck is
            ' set.
            If _placement = PanelPlacement.Floating OrElse _tabControl.SelectedTab Is _artworkGroup Then
                _workerThread = New Threading.Thread(New Threading.ParameterizedThreadStart(AddressOf LoadTracksWorker)) With {.IsBackground = True}
                _workerThread.Start(New Object() {_loadVersion, skipCheck})
            ElseIf Not skipCheck Then
                _workerThread = New Threading.Thread(New Threading.ThreadStart(AddressOf LoadTracksInBackground))
                _workerThread.Start()
            End If
            If _tabControl.SelectedTab Is _lyricsTab Then LoadLyrics()
            LoadSettings()
        End If
    End Sub

    ''' <summary>
    ''' Check mode 1 is used for the same-tab layout and 256 otherwise; any exception is swallowed
    ''' so the thread ends quietly.
    ''' </summary>
    Private Sub LoadTracksInBackground()
        Try
            Dim checkMode As Integer = If(_placement = PanelPlacement.SameTab, 1, 256)
            _updateChecker.StartCheck(_selectedTracks, New LyricsHandler(AddressOf OnTracksChecked), checkMode)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The state is an Object array of {load version, skipCheck}, as built in BeginLoad and
    ''' RunLoad.
    ''' </summary>
    Private Sub LoadTracksWorker(ByVal state As Object)
        Dim context As New LoadContext(Nothing)
        context._owner = Me
        Dim args As Object() = DirectCast(state, Object())
        context._expectedVersion = DirectCast(args(0), Integer)
        Dim skipCheck As Boolean = DirectCast(args(1), Boolean)
        Try
            ' Only one load at a time fills the artwork list. A load that starts after the list is
            ' final leaves it as it is.
            SyncLock _artworkLoaded
            ' WaitOne(0) tests the event without blocking; doing this inside the lock stops two
            ' loads from building the list together.
            If Not _artworkLoaded.WaitOne(0) Then
            ' The first track's artwork is taken unless its file identity is cancelled, but it is
            ' always taken for a single selection.
            If Not _firstFormat._isCancelled OrElse _selectedTracks.Count = 1 Then _loadedNodes.AddRange(_firstTrack.GetArtworkList())
            ' Length of the picture prefix that every track checked so far shares.
            Dim commonCount As Integer = _loadedNodes.Count
            For index As Integer = 1 To _selectedTracks.Count - 1
                If commonCount = 0 Then Exit For
                Dim track As MediaFile = _selectedTracks(index)
                ' Tracks in the same file as the first have the same pictures, so they are
                ' skipped.
                If track.Path <> _firstTrack.Path Then
                    Dim pictures As List(Of PictureInfo) = If(track.GetFileIdentity()._isCancelled, New List(Of PictureInfo), track.GetArtworkList())
                    ' A shorter list truncates the shared prefix. For example, 3 shared pictures
                    ' against a track with 1 removes indexes 2 and 1 and leaves commonCount at 1.
                    If pictures.Count < commonCount Then
                        _artworkMixed = True
                        For index2 As Integer = commonCount - 1 To pictures.Count Step -1
                            _loadedNodes.RemoveAt(index2)
                        Next
                        commonCount = pictures.Count
                    End If
                    For index2 As Integer = 0 To pictures.Count - 1
                        If index2 >= commonCount Then Exit For
                        ' The first unequal picture cuts the prefix at that index. For example,
                        ' [A,B,C] against [A,X,C] keeps only A.
                        If Not PictureInfo.AreEqual(_loadedNodes(index2), pictures(index2)) Then
                            _artworkMixed = True
                            For index3 As Integer = commonCount - 1 To index2 Step -1
                                _loadedNodes.RemoveAt(index3)
                            Next
                            commonCount = index2
                            Exit For
                        End If
                    Next
                End If
            Next
            _emptyPictureCount = 0
            ' Walks backwards so RemoveAt does not shift indexes still to be visited.
            For index As Integer = _loadedNodes.Count - 1 To 0 Step -1
                If _loadedNodes(index).Data.IsEmpty() Then
                    _emptyPictureCount += 1
                    _loadedNodes.RemoveAt(index)
                End If
            Next
            _firstPicture = If(_loadedNodes.Count = 0, Nothing, _loadedNodes(0))
            RefreshArtworkStore()
            ' Signalled only after the store is refreshed, so waiters see the final list.
            _artworkLoaded.Set()
            End If
            End SyncLock
            ' Completion is marshalled to the UI thread through the load context, which was given
            ' this load's version.
            Program.InvokeOnUi(New MethodInvoker(AddressOf context.CompleteIfCurrent))
            If Not skipCheck Then LoadTracksInBackground()
        Catch
            ' On failure the event is still set, so RunLoad and later loads do not wait on it.
            Try
                _artworkLoaded.Set()
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Same-tab computes artwork synchronously on the caller's thread, without an update check.
    ''' Content-pane does so only if no load has finished. Otherwise it waits up to 1000 ms for the
    ''' background worker; on timeout it stops background work and sets the event so later calls do
    ''' not wait again.
    ''' </summary>
    Private Sub RunLoad()
        If _placement = PanelPlacement.SameTab Then
            LoadTracksWorker(New Object() {_loadVersion, True})
        ElseIf _placement = PanelPlacement.ContentPane Then
            If Not _artworkLoaded.WaitOne(0) Then LoadTracksWorker(New Object() {_loadVersion, True})
        Else
            If Not _artworkLoaded.WaitOne(1000) Then
                StopBackgroundWork()
                _artworkLoaded.Set()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs once per selection, because LoadSelection clears _lyricsLoaded. Lyrics are always read
    ''' from _firstTrack but written into the given track.
    ''' </summary>
    Private Sub LoadLyrics(ByVal track As MediaFile)
        If Not _lyricsLoaded Then
            If _lyricsMode <> FileType.Mp3 Then
                track.SetTagValue(TagCode.Lyrics, LyricsService.GetLyricsText(_firstTrack))
            Else
                ' One folder cache is shared by the plain and synced lookups below.
                Dim folders As Dictionary(Of FolderPath, FilePath2()) = New Dictionary(Of FolderPath, FilePath2())(PathComparer.Instance)
                Dim document As LyricsDocument = LyricsService.GetPlainLyrics(_firstTrack, folders)
                ' Timed lyrics go to the synchronised field, and the plain field is emptied;
                ' otherwise the plain and synced text fill two separate fields, with "" when none
                ' is found.
                If document IsNot Nothing AndAlso document.TimedLines IsNot Nothing Then
                    track.SetTagValue(TagCode.Lyrics, "")
                    track.SetTagValue(TagCode.SynchronisedLyrics, document.GetRawText())
                Else
                    track.SetTagValue(TagCode.USERTEXTLyrics, If(document Is Nothing, "", document.GetRawText()))
                    document = LyricsService.GetSyncedLyrics(_firstTrack, folders)
                    track.SetTagValue(TagCode.COMMLyrics, If(document Is Nothing, "", document.GetRawText()))
                End If
            End If
            _lyricsLoaded = True
        End If
    End Sub

    ''' <summary>
    ''' Does nothing unless _needsCommit is set. Each track is resolved back through the library,
    ''' the files are shown again, and listeners get either the whole list or, for one track, the
    ''' merged clone.
    ''' </summary>
    Public Sub CommitChanges()
        If _needsCommit Then
            For index As Integer = 0 To _selectedTracks.Count - 1
                Dim track As MediaFile = _selectedTracks(index)
                TrackLibrary.ResolveCueTrack(track)
                _selectedTracks(index) = track
            Next
            ShowFiles(_selectedTracks, False, True)
            If _changeNotifier IsNot Nothing Then
                If _selectedTracks.Count > 1 Then
                    _changeNotifier.AddTracks(_selectedTracks)
                Else
                    _changeNotifier.AddTrack(_mergedTrack)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Acts only when there are no unsaved edits. A Nothing list flushes at once; otherwise it
    ''' flushes when any incoming path is also in the current selection, compared with
    ''' PathComparer2.
    ''' </summary>
    Public Sub RefreshIfOverlapping(ByVal tracks As IList(Of MediaFile))
        If Not HasChanges() Then
            If tracks Is Nothing Then CommitChanges() : Return 'flush changes 
            If _selectedTracks Is Nothing Then Return
            Dim paths As HashSet(Of FilePath2) = New HashSet(Of FilePath2)(_selectedTracks.Count, PathComparer2.Instance)
            For Each track As MediaFile In _selectedTracks
                paths.Add(track.Path)
            Next
            For Each track As MediaFile In tracks
                If paths.Contains(track.Path) Then CommitChanges() : Return 'flush changes 
            Next
        End If
    End Sub

    ''' <summary>
    ''' Moves the field rows vertically by offset. Text boxes are cast to ScrollHost to reach
    ''' TopEdge, and the comment and composer rows move only in the floating layout.
    ''' </summary>
    Private Sub OffsetControls(ByVal offset As Integer)
        _titleCheck.TopEdge += offset
        DirectCast(_storedTitle, ScrollHost).TopEdge += offset
        _artistCheck.TopEdge += offset
        DirectCast(_artistText, ScrollHost).TopEdge += offset
        _albumArtistLabel.TopEdge += offset
        _albumCheck.TopEdge += offset
        DirectCast(_storedAlbum, ScrollHost).TopEdge += offset
        _albumEditor.TopEdge += offset
        DirectCast(_albumArtistText, ScrollHost).TopEdge += offset
        _groupingCheck.TopEdge += offset
        DirectCast(_groupingText, ScrollHost).TopEdge += offset
        _discCheck.TopEdge += offset
        DirectCast(_discText, ScrollHost).TopEdge += offset
        _trackCheck.TopEdge += offset
        DirectCast(_trackText, ScrollHost).TopEdge += offset
        _yearCheck.TopEdge += offset
        DirectCast(_yearText, ScrollHost).TopEdge += offset
        _genreCheck.TopEdge += offset
        DirectCast(_genreText, ScrollHost).TopEdge += offset
        If _placement = PanelPlacement.Floating Then
            _commentCheck.TopEdge += offset
            DirectCast(_commentText, ScrollHost).TopEdge += offset
            _composerCheck.TopEdge += offset
            DirectCast(_composerLabel, ScrollHost).TopEdge += offset
        End If
    End Sub

    ''' <summary>
    ''' Returns False while a child editor is still open, True when there is nothing to save, and
    ''' otherwise whatever SaveTags returns.
    ''' </summary>
    Public Function TryActivate() As Boolean
        If Not CloseChildPanels() Then Return False
        If Not HasChanges() Then Return True
        Return SaveTags(False, False)
    End Function

    Public Function CloseChildPanels() As Boolean
        ' An open artist editor is told to save, and False tells the caller that the panel is not
        ' ready yet.
        If _artistEditor IsNot Nothing Then
            _artistEditor.SaveTags()
            Return False
        End If
        If _placement = PanelPlacement.SameTab Then
            ' Calls FocusControl on every tooltip control except checkboxes.
            For Each child As Control In Me.Controls
                If TypeOf child Is TooltipControl AndAlso Not TypeOf child Is CheckBoxControl2 Then CType(child, TooltipControl).FocusControl()
            Next
        Else
            _tabControl.Focus()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Shadows the base Refresh. It saves and reloads only when a track is loaded and there are
    ''' unsaved changes.
    ''' </summary>
    Public Shadows Sub Refresh()
        If _mergedTrack IsNot Nothing Then
            CloseChildPanels()
            If HasChanges() Then
                SaveTags(True, False)
                RefreshAll()
            End If
        End If
    End Sub

End Class
