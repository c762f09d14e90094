Imports System.Threading
Imports MusicBee.Settings

Namespace Media

    ''' <summary>
    ''' The now-playing list above Player: the list, play now / next / last, next and previous track
    ''' and album, shuffle and repeat, the queue and skip lists, Auto DJ, and the events that re-raise
    ''' the player's for the screens.
    ''' </summary>
    Friend NotInheritable Class PlayManager

        ''' <summary>
        ''' Raised from Player_PlayStarted only after the list has moved to the pending track, so
        ''' handlers that read CurrentIndex or GetUpcomingFiles already see the new current track.
        ''' </summary>
        Public Shared Event PlayStarted(ByVal file As MediaFile)
        Public Shared Event PlayStateChanged(ByVal oldState As PlayState, ByVal newState As PlayState)
        Public Shared Event PlayStopped(ByVal file As MediaFile, ByVal stopPosition As TimePoint, ByVal playFailed As Boolean)
        ''' <summary>
        ''' The argument is True from edits that keep the current track (inserts, removals, moves,
        ''' Auto DJ additions) and False from SetPlaylist and LoadNextTrack.
        ''' </summary>
        Public Shared Event PlaylistChanged(ByVal disableGotoPlayingTrack As Boolean)
        ''' <summary>
        ''' trackAddRemove is True only when InsertAfterCurrent queues new files; queue removals and
        ''' skip-list changes raise this event with False.
        ''' </summary>
        Public Shared Event PlaylistQueueChanged(ByVal trackAddRemove As Boolean)
        Public Shared Event PlaylistUpcomingTracksChanged()
        ''' <summary>
        ''' aborted is True only from Stop; the list running out and stop-after-current raise it
        ''' with False.
        ''' </summary>
        Public Shared Event PlaylistStopped(ByVal aborted As Boolean)
        Public Shared Event Ready()
        Public Shared Event RepeatModeChanged()
        Public Shared Event ShuffleEnabledChanged()
        Public Shared Event ScrobbleStatusChanged()
        ''' <summary>
        ''' buffering is True when the player's BufferingStart event caused it, and False for its
        ''' StreamMetadataChanging event.
        ''' </summary>
        Public Shared Event StreamMetadataChanging(ByVal file As MediaFile, ByVal buffering As Boolean)
        Public Shared Event StreamMetadataChanged(ByVal file As MediaFile)

        ''' <summary>
        ''' While True, UpdatePlayCounter and UpdateSkipCounter return at once and
        ''' Player_PlayStarted sends no now-playing notice.
        ''' </summary>
        Public Shared SuspendPlayCounters As Boolean
        ''' <summary>
        ''' Set by SetPlaylist, filled by PlayFilesNow only while it is empty, and written to the
        ''' settings by Close.
        ''' </summary>
        Public Shared PlaylistOrigin As ContentLocation

        ''' <summary>
        ''' Guards files, currentIndexValue, playOrder, orderPosition, queuedIndices, skipUrls and
        ''' pendingIndex; the list events are raised after the lock is released.
        ''' </summary>
        Private Shared ReadOnly listLock As New Object
        ''' <summary>
        ''' Replaced with a new list by SetPlaylist and SetPlaylistFilesRemoved, so callers get a
        ''' copy through NowPlayingList and not this instance.
        ''' </summary>
        Private Shared files As New List(Of MediaFile)
        ''' <summary>
        ''' Index into files of the current track, -1 for none; ShiftIndices and RemoveIndices keep
        ''' it pointing at the same file when entries are inserted or removed.
        ''' </summary>
        Private Shared currentIndexValue As Integer = -1
        ''' <summary>Play order: a permutation of the list's indices (the identity without shuffle).</summary>
        Private Shared playOrder As New List(Of Integer)
        ''' <summary>
        ''' Position of currentIndexValue inside playOrder, -1 for none; the next and previous
        ''' searches scan from here. Example: playOrder {2,0,1} with current index 0 gives position
        ''' 1, so the next track is index 1.
        ''' </summary>
        Private Shared orderPosition As Integer = -1
        ''' <summary>Indices queued to play next, in the order they play.</summary>
        Private Shared ReadOnly queuedIndices As New List(Of Integer)
        ''' <summary>Files to pass over when the list moves on.</summary>
        Private Shared ReadOnly skipUrls As New List(Of Url)
        ''' <summary>
        ''' Set when nothing follows the current track and read when the player reaches Stopped, so
        ''' that stop counts as the end of the list; every manual play or stop clears it first.
        ''' </summary>
        Private Shared stoppingAtEndOfList As Boolean
        Private Shared isReadyValue As Boolean
        Private Shared isInitialised As Boolean
        ''' <summary>
        ''' Consecutive play failures, reset when a track starts; Player_PlayFailed compares it with
        ''' the list length.
        ''' </summary>
        Private Shared failedInARow As Integer
        ''' <summary>The track handed to the player ahead of the end of the current one; -1 for none.</summary>
        Private Shared pendingIndex As Integer = -1
        ''' <summary>
        ''' One generator shared by the shuffle, the random placing in PlayFilesLast, PlayNextRandom
        ''' and QueueRandomTracks.
        ''' </summary>
        Private Shared ReadOnly randomGenerator As New Random()

#Region "Start and events from the player"
        ''' <summary>Hooks the player's events once; called by every member that starts playback.</summary>
        Private Shared Sub EnsureInitialised()
            ' The flag is set before the handlers are added, so repeated calls attach each handler
            ' once; each extra AddHandler would make every player event run its handler again.
            If isInitialised Then Return
            isInitialised = True
            AddHandler Player.NextTrackTrigger, AddressOf Player_NextTrackTrigger
            AddHandler Player.PlayStarted, AddressOf Player_PlayStarted
            AddHandler Player.PlayStateChanged, AddressOf Player_PlayStateChanged
            AddHandler Player.PlayStoppedAfterCurrent, AddressOf Player_PlayStoppedAfterCurrent
            AddHandler Player.StreamMetadataChanging, AddressOf Player_StreamMetadataChanging
            AddHandler Player.StreamMetadataChanged, AddressOf Player_StreamMetadataChanged
            AddHandler Player.BufferingStart, AddressOf Player_BufferingStart
        End Sub

        Public Shared ReadOnly Property IsReady As Boolean
            Get
                Return isReadyValue
            End Get
        End Property

        ''' <summary>
        ''' Initialise calls this last, after the saved list is back, so Ready handlers see the
        ''' restored list.
        ''' </summary>
        Public Shared Sub OnReady()
            EnsureInitialised()
            isReadyValue = True
            RaiseEvent Ready()
        End Sub

        ''' <summary>
        ''' Starts the player on the main window, brings back the now-playing list as it was left
        ''' (its file in the library folder, the current track, queue and skip list), unless the
        ''' list is cleared on restart, and tells the waiting play requests the player is ready.
        ''' </summary>
        Public Shared Sub Initialise(ByVal hWnd As IntPtr)
            ' Hooks the handlers before the saved track is loaded and resumed below, so the events
            ' that raises reach this class.
            EnsureInitialised()
            Player.Initialise(hWnd)
            ' A failed player start is only logged; the saved list is still brought back.
            If Player.InitialisationException IsNot Nothing Then ErrorHandler.LogError(Player.InitialisationException)
            Dim nowPlayingUrl As Url = FileLocation.BuildUrl(Library.RootFolderPath, "NowPlaying.mbp")
            If Not PlayerSettings.List.ClearListOnRestart AndAlso Not PlayerSettings.List.DontLoadNowPlayingList AndAlso Win32.NativeIO.File.Exists(nowPlayingUrl) Then
                Try
                    Dim saved As List(Of MediaFile) = New PlaylistInfo(nowPlayingUrl, PlaylistFormat.Mbp).GetFiles(SortOrder.None)
                    ' The saved index counts only while it still points at the saved URL;
                    ' otherwise the URL is searched for. Example: a saved index of 5 in a 4-entry
                    ' list falls back to FindIndex, and a URL no longer in the list gives -1, so
                    ' no track is loaded.
                    Dim index As Integer = PlayerSettings.List.SavedTrackIndex
                    If index < 0 OrElse index >= saved.Count OrElse saved(index).Url <> PlayerSettings.List.SavedTrackUrl Then index = saved.FindIndex(Function(f) f.Url = PlayerSettings.List.SavedTrackUrl)
                    ' SetPlaylist clears the queue, so the saved queue and skip list have to be
                    ' added after it.
                    SetPlaylist(saved, index, PlayerSettings.List.SavedTrackOriginFolder)
                    SyncLock listLock
                        ' Queue entries outside the list or equal to the current track are
                        ' dropped; the skip list was saved as list indices and is turned back into
                        ' URLs here.
                        If PlayerSettings.List.SavedQueue IsNot Nothing Then queuedIndices.AddRange(PlayerSettings.List.SavedQueue.Where(Function(i) i >= 0 AndAlso i < files.Count AndAlso i <> currentIndexValue))
                        If PlayerSettings.List.SavedSkipList IsNot Nothing Then skipUrls.AddRange(PlayerSettings.List.SavedSkipList.Where(Function(i) i >= 0 AndAlso i < files.Count).Select(Function(i) files(i).Url))
                    End SyncLock
                    ' Load places the track at its saved position without playing it; only the
                    ' resume check below starts it.
                    If index <> -1 Then Player.Load(saved(index), PlayerSettings.List.SavedTrackPosition)
                    ' Preferences > Player > on startup 'resume playback': a track playing at the last exit plays on.
                    If index <> -1 AndAlso PlayerSettings.StartupEffectiveResumeMode = PlaybackStartupMode.ResumePlayback AndAlso PlayerSettings.StartupResumePlayState = PlayState.Playing Then [Resume]()
                Catch ex As Exception
                    ' A saved list that cannot be read is logged, and start-up carries on with the
                    ' state reached so far.
                    ErrorHandler.LogError(ex)
                End Try
            End If
            ' Auto DJ left on at the last exit starts again (AutoDj.Stop(True) clears the setting), without playing.
            If PlayerSettings.AutoDj.Enabled Then AutoDj.Start(Nothing, False, False)
            MusicBeeApplication.PlayerReady.Set()
            OnReady()
        End Sub

        ''' <summary>Keeps the list and where it was (current track and position, queue, skip list) for the next start, and stops.</summary>
        Public Shared Sub Close()
            ' The list, indices and queue are saved under one lock so the saved indices match the
            ' saved list.
            SyncLock listLock
                PlayerSettings.List.SavedTrackIndex = currentIndexValue
                ' With no current track an empty URL is saved; Initialise then finds no match and
                ' loads nothing.
                PlayerSettings.List.SavedTrackUrl = If(currentIndexValue = -1, Url.Empty, files(currentIndexValue).Url)
                PlayerSettings.List.SavedTrackOriginFolder = PlaylistOrigin
                PlayerSettings.List.SavedQueue = New List(Of Integer)(queuedIndices)
                ' The skip list is saved as the list indices whose URL is skipped. Example:
                ' skipUrls {u2} over files {u1,u2,u2} saves {1,2}; a skipped URL no longer in the
                ' list is not saved.
                PlayerSettings.List.SavedSkipList = Enumerable.Range(0, files.Count).Where(Function(i) skipUrls.Contains(files(i).Url)).ToList()
                Library.Playlists.SaveNowPlayingList(files)
            End SyncLock
            ' Position and play state are read after the lock; Initialise uses the saved state to
            ' decide whether to resume.
            PlayerSettings.List.SavedTrackPosition = Player.Position
            PlayerSettings.StartupResumePlayState = Player.PlayState
            Player.StopAtEndOfTrack = False
            Scrobbling.Close()
        End Sub

        Private Shared Sub Player_PlayStarted(ByVal file As MediaFile)
            ' A track starting means the list has not run out and the failures in a row end.
            stoppingAtEndOfList = False
            failedInARow = 0
            Dim missingUpcoming As Integer
            SyncLock listLock
                ' The list moves only when the started file has the pending track's URL; a file
                ' played from outside the list leaves the current track where it was.
                If pendingIndex <> -1 AndAlso pendingIndex < files.Count AndAlso file IsNot Nothing AndAlso files(pendingIndex).Url = file.Url Then MoveTo(pendingIndex)
                pendingIndex = -1
                ' Example: with 10 upcoming tracks wanted and 7 in the list, 3 are missing; Auto
                ' DJ adds them after the lock is released, and AddTracks takes the lock itself.
                missingUpcoming = PlayerSettings.AutoDj.UpcomingTrackCount - GetUpcomingIndices().Count
            End SyncLock
            ' Auto DJ keeps its count of upcoming tracks after the new track.
            If AutoDj.Activated AndAlso missingUpcoming > 0 Then AutoDj.AddTracks(missingUpcoming)
            ' A new current track is ready: the views that show it and the previous and next
            ' buttons follow it.
            RaiseEvent Ready()
            RaiseEvent PlayStarted(file)
            ' Counters suspended also means no now-playing notice is sent.
            If Not SuspendPlayCounters Then Scrobbling.NotifyNowPlaying(file)
            Notification.ShowPopup(file, False)
        End Sub

        ''' <summary>
        ''' temporaryPause is not passed on; screens get only the old and new state.
        ''' </summary>
        Private Shared Sub Player_PlayStateChanged(ByVal oldState As PlayState, ByVal newState As PlayState, ByVal temporaryPause As Boolean)
            RaiseEvent PlayStateChanged(oldState, newState)
            ' The list ran out: the player stopped after its last track.
            If newState = PlayState.Stopped AndAlso stoppingAtEndOfList Then
                stoppingAtEndOfList = False
                RaiseEvent PlaylistStopped(False)
                ' An auto-shutdown set for the end of the list (or of the track) comes now.
                If EnvironmentConfiguration.AutoShutdown.Activated AndAlso EnvironmentConfiguration.AutoShutdown.ShutdownTrigger <> ShutdownTrigger.ElapsedDuration Then MusicBeeApplication.AutoShutdownHandler.ShutdownNow()
            End If
        End Sub

        ''' <summary>Stop after current was set: the list stays on the track that would have come next.</summary>
        Private Shared Sub Player_PlayStoppedAfterCurrent(ByVal pendingMusicFile As MediaFile)
            ' With no pending file there is no track for the list to move to.
            If pendingMusicFile Is Nothing Then Return
            SyncLock listLock
                ' The list moves to the track that would have played without playing it, so a
                ' later Resume starts from it.
                If pendingIndex <> -1 AndAlso pendingIndex < files.Count AndAlso files(pendingIndex).Url = pendingMusicFile.Url Then MoveTo(pendingIndex)
            End SyncLock
            RaiseEvent PlaylistStopped(False)
        End Sub

        Private Shared Sub Player_StreamMetadataChanging(ByVal file As MediaFile)
            RaiseEvent StreamMetadataChanging(file, False)
        End Sub

        Private Shared Sub Player_BufferingStart(ByVal file As MediaFile)
            RaiseEvent StreamMetadataChanging(file, True)
        End Sub

        Private Shared Sub Player_StreamMetadataChanged(ByVal file As MediaFile)
            RaiseEvent StreamMetadataChanged(file)
        End Sub

        ''' <summary>
        ''' The player asks for the track after the current one (near its end). The next track in
        ''' the list is handed over, or with none the player stops at the end of this one.
        ''' </summary>
        Private Shared Sub Player_NextTrackTrigger(ByVal timeListenedCountable As Boolean)
            ' The play count is taken here, near the end of the track, when the player says enough
            ' of it was heard.
            Dim playedFile As MediaFile = Player.CurrentMedia
            If timeListenedCountable AndAlso playedFile IsNot Nothing Then UpdatePlayCounter(playedFile, False)
            Dim nextFile As MediaFile = Nothing
            SyncLock listLock
                ' The list moves on when the next track starts (Player_PlayStarted), not while it
                ' is only being loaded ahead of the end of this one.
                ' With an auto-shutdown at the end of the track nothing follows it.
                pendingIndex = If(EnvironmentConfiguration.AutoShutdown.Activated AndAlso EnvironmentConfiguration.AutoShutdown.ShutdownTrigger = ShutdownTrigger.EndOfTrack, -1, FindNextIndex(True, True))
                If pendingIndex <> -1 Then nextFile = files(pendingIndex)
            End SyncLock
            If nextFile Is Nothing Then
                ' Nothing as the file asks the player to stop after this track with nothing following.
                stoppingAtEndOfList = True
                ' The cast picks the MediaFile overload of Play for the Nothing argument.
                Player.Play(CType(Nothing, MediaFile), AddressOf Player_PlayFailed)
            Else
                ' Handing the next file over now lets the player load it before the current one
                ' ends; failures come back through Player_PlayFailed.
                Player.Play(nextFile, AddressOf Player_PlayFailed)
                RaiseEvent PlaylistQueueChanged(False)
            End If
        End Sub

        ''' <summary>A track that fails to play is passed over: the list moves on to the next one.</summary>
        Private Shared Sub Player_PlayFailed(ByVal file As MediaFile)
            ' A failed track is reported as stopped at position zero with playFailed True.
            RaiseEvent PlayStopped(file, TimePoint.Zero, True)
            Dim nextFile As MediaFile = Nothing
            failedInARow += 1
            ' When every track of the list failed in turn, the list stops instead of going round.
            If failedInARow >= files.Count Then Return
            SyncLock listLock
                ' The list carries on after the track that failed.
                If pendingIndex <> -1 AndAlso pendingIndex < files.Count AndAlso file IsNot Nothing AndAlso files(pendingIndex).Url = file.Url Then MoveTo(pendingIndex)
                pendingIndex = -1
                ' automatic False stops Repeat One from retrying the same failing track, and Auto
                ' DJ is not asked for more.
                Dim nextIndex As Integer = FindNextIndex(True, False)
                ' The objects are compared by reference, so a single-track list under Repeat All
                ' does not try the failed track again.
                If nextIndex <> -1 AndAlso files(nextIndex) IsNot file Then
                    MoveTo(nextIndex)
                    nextFile = files(nextIndex)
                End If
            End SyncLock
            ' Played outside the lock; a further failure comes back into this method and raises
            ' failedInARow again.
            If nextFile IsNot Nothing Then Player.Play(nextFile, AddressOf Player_PlayFailed)
        End Sub
#End Region

#Region "The list"
        Public Shared ReadOnly Property NowPlayingList As List(Of MediaFile)
            Get
                SyncLock listLock
                    ' A copy is returned under the lock so callers can enumerate it while the list
                    ' changes.
                    Return New List(Of MediaFile)(files)
                End SyncLock
            End Get
        End Property

        Public Shared ReadOnly Property NowPlayingListCount As Integer
            Get
                Return files.Count
            End Get
        End Property

        Public Shared ReadOnly Property CurrentIndex As Integer
            Get
                Return currentIndexValue
            End Get
        End Property

        ''' <summary>Replaces the list; index is the track to become current (-1 for none). Nothing plays.</summary>
        Public Shared Sub SetPlaylist(ByVal newFiles As IEnumerable(Of MediaFile), ByVal index As Integer, ByVal location As ContentLocation)
            SyncLock listLock
                ' The files are copied, so later changes to the caller's collection do not reach
                ' the list.
                files = New List(Of MediaFile)(newFiles)
                ' Queued indices belong to the old list and are dropped; the skip list holds URLs
                ' and stays.
                queuedIndices.Clear()
                ' An index outside the new list gives no current track, for example 3 in a
                ' two-file list.
                currentIndexValue = If(index >= 0 AndAlso index < files.Count, index, -1)
                PlaylistOrigin = location
                ' The order is built after the current index is set, so with shuffle the current
                ' track comes first.
                BuildPlayOrder()
            End SyncLock
            RaiseEvent PlaylistChanged(False)
        End Sub

        Public Shared Sub ClearPlaylist()
            SetPlaylist(New MediaFile() {}, -1, ContentLocation.Empty)
        End Sub

        ''' <summary>Builds the play order: the list order, or with shuffle the current track first and the rest at random.</summary>
        Private Shared Sub BuildPlayOrder()
            ' The identity order first; without shuffle it stays as is, so a list index and its
            ' order position are equal.
            playOrder = Enumerable.Range(0, files.Count).ToList()
            If ShuffleEnabled Then
                ' A Fisher-Yates shuffle: each position from the end swaps with a random position
                ' at or before it. Example: for 4 files, i runs 3, 2, 1 with j drawn from 0..i.
                For i As Integer = playOrder.Count - 1 To 1 Step -1
                    Dim j As Integer = randomGenerator.Next(i + 1)
                    Dim t As Integer = playOrder(i)
                    playOrder(i) = playOrder(j)
                    playOrder(j) = t
                Next
                If ShuffleBy = ShuffleByMode.Album Then
                    ' Whole albums in random order, each album's tracks in list order.
                    playOrder = playOrder.GroupBy(Function(i) GetAlbumKey(files(i))).SelectMany(Function(g) g.OrderBy(Function(i) i)).ToList()
                End If
                ' The current track is moved to the front, so its position is 0 and every other
                ' track is upcoming.
                If currentIndexValue <> -1 Then
                    playOrder.Remove(currentIndexValue)
                    playOrder.Insert(0, currentIndexValue)
                End If
            End If
            ' Recomputed on every rebuild; without shuffle it equals currentIndexValue.
            orderPosition = If(currentIndexValue = -1, -1, playOrder.IndexOf(currentIndexValue))
        End Sub

        Private Shared Sub MoveTo(ByVal index As Integer)
            ' Callers hold listLock; moving on takes the track out of the queue and clears any
            ' pending hand-over.
            pendingIndex = -1
            queuedIndices.Remove(index)
            currentIndexValue = index
            ' An index missing from playOrder gives position -1, so the next search starts from
            ' the beginning of the order.
            orderPosition = playOrder.IndexOf(index)
        End Sub

        ''' <summary>
        ''' The index that follows the current track: a queued track first, then the play order,
        ''' passing over skipped files. Repeat One stays on the track when the list moves on by
        ''' itself; Repeat All starts the order again; with Auto DJ on, new tracks are added.
        ''' </summary>
        Private Shared Function FindNextIndex(ByVal automatic As Boolean, ByVal allowAutoDj As Boolean) As Integer
            ' The queue head is returned but not removed; MoveTo removes it when it becomes
            ' current. The queue comes before Repeat One.
            If queuedIndices.Count > 0 Then Return queuedIndices(0)
            ' Repeat One holds only when the list moves on by itself; the next button (automatic
            ' False) moves on.
            If automatic AndAlso RepeatMode = RepeatMode.One AndAlso currentIndexValue <> -1 Then Return currentIndexValue
            For position As Integer = orderPosition + 1 To playOrder.Count - 1
                If Not IsSkipped(playOrder(position)) Then Return playOrder(position)
            Next
            ' At most one Auto DJ addition per call: the new track is appended to playOrder, and
            ' the recursive call with allowAutoDj False finds it in the scan.
            If allowAutoDj AndAlso AutoDj.Activated Then
                Dim added As Integer = AutoDj.AddTracks(1)
                If added > 0 Then Return FindNextIndex(automatic, False)
            End If
            If RepeatMode = RepeatMode.All AndAlso playOrder.Count > 0 Then
                ' For a new round the order is rebuilt with no current track, so the old current
                ' track is not forced to the front; the current index is then restored and the
                ' position set to -1.
                If ShuffleEnabled Then
                    Dim current As Integer = currentIndexValue
                    currentIndexValue = -1
                    BuildPlayOrder()
                    currentIndexValue = current
                    orderPosition = -1
                End If
                ' The first track of the order that is not skipped; with every track skipped the
                ' result is -1.
                For position As Integer = 0 To playOrder.Count - 1
                    If Not IsSkipped(playOrder(position)) Then Return playOrder(position)
                Next
            End If
            Return -1
        End Function

        Private Shared Function FindPreviousIndex() As Integer
            ' With position -1 or 0 the loop does not run.
            For position As Integer = orderPosition - 1 To 0 Step -1
                If Not IsSkipped(playOrder(position)) Then Return playOrder(position)
            Next
            If RepeatMode = RepeatMode.All Then
                ' Repeat All wraps from the end of the order back towards the current position.
                ' Example: 5 positions with the current at 0 checks positions 4, 3, 2, 1.
                For position As Integer = playOrder.Count - 1 To orderPosition + 1 Step -1
                    If Not IsSkipped(playOrder(position)) Then Return playOrder(position)
                Next
            End If
            Return -1
        End Function

        Private Shared Function IsSkipped(ByVal index As Integer) As Boolean
            ' Matched by URL, so every entry of a skipped file is passed over; the Count test
            ' avoids a search when nothing is skipped.
            Return skipUrls.Count > 0 AndAlso skipUrls.Contains(files(index).Url)
        End Function

        Private Shared Function GetAlbumKey(ByVal file As MediaFile) As String
            ' The ChrW(0) separator keeps album artist "AB" with album "C" apart from album artist
            ' "A" with album "BC".
            Return file(TagCode.AlbumArtist) & ChrW(0) & file(TagCode.Album)
        End Function

        Public Shared ReadOnly Property IsAnyPriorSongs As Boolean
            Get
                SyncLock listLock
                    Return FindPreviousIndex() <> -1
                End SyncLock
            End Get
        End Property

        Public Shared ReadOnly Property IsAnyFollowingSongs As Boolean
            Get
                SyncLock listLock
                    ' Auto DJ on counts as a following track, but no track is added here; Repeat
                    ' One is not considered.
                    If queuedIndices.Count > 0 OrElse AutoDj.Activated Then Return True
                    For position As Integer = orderPosition + 1 To playOrder.Count - 1
                        If Not IsSkipped(playOrder(position)) Then Return True
                    Next
                    Return RepeatMode = RepeatMode.All AndAlso playOrder.Count > 0
                End SyncLock
            End Get
        End Property

        ''' <summary>The list index offset places ahead of the current track in play order (queue first), or -1.</summary>
        Public Shared Function GetNextIndex(ByVal offset As Integer) As Integer
            SyncLock listLock
                ' Offset 1 is the first upcoming track. Example: queue {5} and order {1,2} after
                ' the current track give 5 for offset 1, 1 for offset 2, and -1 for offset 4.
                If offset = 0 Then Return currentIndexValue
                Dim upcoming As List(Of Integer) = GetUpcomingIndices()
                Return If(offset > 0 AndAlso offset <= upcoming.Count, upcoming(offset - 1), -1)
            End SyncLock
        End Function

        ''' <summary>Queued tracks, then the rest of the play order, without skipped files.</summary>
        Private Shared Function GetUpcomingIndices() As List(Of Integer)
            ' Callers hold listLock. Queued indices come first and are not checked against the
            ' skip list; the Contains test keeps a queued track from showing twice. Example: queue
            ' {2} with order {1,2,3} after the current track gives {2,1,3}.
            Dim upcoming As New List(Of Integer)(queuedIndices)
            For position As Integer = orderPosition + 1 To playOrder.Count - 1
                Dim index As Integer = playOrder(position)
                If Not IsSkipped(index) AndAlso Not upcoming.Contains(index) Then upcoming.Add(index)
            Next
            Return upcoming
        End Function

        ''' <summary>The current track followed by the upcoming ones.</summary>
        Public Shared Function GetUpcomingFiles() As List(Of MediaFile)
            SyncLock listLock
                Dim result As New List(Of MediaFile)
                ' Entry 0 is the current track when there is one; GetUpcomingSourceFileIndex
                ' relies on this layout.
                If currentIndexValue <> -1 Then result.Add(files(currentIndexValue))
                For Each index In GetUpcomingIndices()
                    result.Add(files(index))
                Next
                Return result
            End SyncLock
        End Function

        ''' <summary>The list index of entry i of GetUpcomingFiles.</summary>
        Public Shared Function GetUpcomingSourceFileIndex(ByVal upcomingIndex As Integer) As Integer
            SyncLock listLock
                ' With a current track, entry 0 is that track and the rest shift down by one.
                ' Example: current 4 and upcoming {2,1,3}: entry 0 gives 4 and entry 2 gives 1.
                If currentIndexValue <> -1 Then
                    If upcomingIndex = 0 Then Return currentIndexValue
                    upcomingIndex -= 1
                End If
                Dim upcoming As List(Of Integer) = GetUpcomingIndices()
                Return If(upcomingIndex >= 0 AndAlso upcomingIndex < upcoming.Count, upcoming(upcomingIndex), -1)
            End SyncLock
        End Function

        Public Shared Function GetQueuedFiles() As List(Of MediaFile)
            SyncLock listLock
                ' Indices are resolved to files under the lock, so they match the list.
                Return queuedIndices.Select(Function(i) files(i)).ToList()
            End SyncLock
        End Function

        ''' <summary>Files that can be played: files that are there and not banned. The selection stays on the same file.</summary>
        Public Shared Function GetPlayableList(ByVal source As ItemList(Of MediaFile)) As ItemList(Of MediaFile)
            ' Sized to the source; entries that are Nothing or whose RatingLoveBan tag is "B" are
            ' dropped.
            Dim result As New ItemList(Of MediaFile)(source.Count)
            For i As Integer = 0 To source.Count - 1
                Dim file As MediaFile = source(i)
                If file Is Nothing OrElse file(TagCode.RatingLoveBan) = "B" Then Continue For
                ' The selection moves to the kept file's new place. Example: source [a, Nothing,
                ' b, c] with c selected gives [a, b, c] with index 2; a dropped selected entry
                ' leaves no selection set.
                If i = source.SelectedIndex Then result.SelectedIndex = result.Count
                result.Add(file)
            Next
            Return result
        End Function

        Public Shared Function GetTrackDisplayTitle(ByVal file As MediaFile) As String
            If file Is Nothing Then Return ""
            Dim title As String = file(TagCode.Title)
            ' An empty title falls back to the file name without extension; an empty artist leaves
            ' the title alone, otherwise "artist - title".
            If title.Length = 0 Then title = file.Url.FilenameWithoutExtension
            Dim artist As String = file(TagCode.Artist)
            Return If(artist.Length = 0, title, artist & " - " & title)
        End Function

        ''' <summary>True when file directly follows the previous track of the same album in the list.</summary>
        Public Shared Function IsNextTrackInAlbumSequence(ByVal file As MediaFile) As Boolean
            SyncLock listLock
                ' Found by reference first, then by URL for another object of the same file.
                Dim index As Integer = files.IndexOf(file)
                If index = -1 AndAlso file IsNot Nothing Then index = files.FindIndex(Function(f) f.Url = file.Url)
                ' The first entry, or a file not in the list, has no previous track to follow.
                If index <= 0 Then Return False
                Dim previous As MediaFile = files(index - 1)
                Dim trackNumber, previousNumber As Integer
                ' The same album key is needed; when either track number does not parse, that is
                ' enough. Example: previous "3" and this "4" gives True, "5" gives False.
                Return GetAlbumKey(previous) = GetAlbumKey(file) AndAlso
                    (Not Integer.TryParse(file(TagCode.TrackNo), trackNumber) OrElse Not Integer.TryParse(previous(TagCode.TrackNo), previousNumber) OrElse trackNumber = previousNumber + 1)
            End SyncLock
        End Function
#End Region

#Region "Play"
        Private Shared Sub PlayIndex(ByVal index As Integer)
            EnsureInitialised()
            Dim file As MediaFile
            SyncLock listLock
                ' An index outside the list returns with no play and no events.
                If index < 0 OrElse index >= files.Count Then Return
                ' The list moves before playback starts; when the list moves on by itself, it
                ' moves in Player_PlayStarted instead.
                MoveTo(index)
                file = files(index)
            End SyncLock
            ' A manual play cancels an end-of-list or end-of-track stop that was waiting.
            stoppingAtEndOfList = False
            Player.StopAtEndOfTrack = False
            ' A track playing (or a next one waiting to start) makes way, crossfading if set.
            If Player.PlayState = PlayState.Playing OrElse Player.PlayState = PlayState.Paused OrElse Player.IsNextTrackPending Then Player.Stop(True, True)
            ' Failures come back through Player_PlayFailed, which moves on to the next track.
            Player.Play(file, AddressOf Player_PlayFailed)
            RaiseEvent PlaylistQueueChanged(False)
        End Sub

        Public Shared Sub PlayAt(ByVal index As Integer, ByVal showUpcoming As Boolean)
            PlayIndex(index)
            If showUpcoming Then RaiseEvent PlaylistUpcomingTracksChanged()
        End Sub

        ''' <summary>Plays the first of the indices; the others are queued after it.</summary>
        Public Shared Sub PlayAt(ByVal indices As IEnumerable(Of Integer), ByVal showUpcoming As Boolean)
            Dim list As List(Of Integer) = indices.ToList()
            If list.Count = 0 Then Return
            SyncLock listLock
                ' Removing and inserting puts the chosen indices at the head of the queue, in the
                ' given order and without duplicates. Example: queue {7,3} with indices {3,5,6}
                ' becomes {5,6,7}, and 3 plays.
                queuedIndices.RemoveAll(Function(i) list.Contains(i))
                queuedIndices.InsertRange(0, list.Skip(1))
            End SyncLock
            PlayAt(list(0), showUpcoming)
        End Sub

        Public Shared Sub PlayNow(ByVal index As Integer)
            PlayIndex(index)
        End Sub

        ''' <summary>Plays file now: the list entry when it is in the list, else it is put after the current track.</summary>
        Public Shared Sub PlayNow(ByVal file As MediaFile, ByVal addToList As Boolean, ByVal showUpcoming As Boolean)
            Dim index As Integer
            SyncLock listLock
                ' Matched by URL, so another object for the same file plays its list entry.
                index = files.FindIndex(Function(f) f.Url = file.Url)
            End SyncLock
            If index = -1 Then
                If Not addToList Then
                    EnsureInitialised()
                    ' A file played outside the list leaves it as it is; when it starts, no
                    ' pending index matches, so the current track stays.
                    Player.Play(file, AddressOf Player_PlayFailed)
                    Return
                End If
                ' queue False inserts right after the current track, before any queued tracks.
                index = InsertAfterCurrent(New List(Of MediaFile) From {file}, False)
            End If
            PlayAt(index, showUpcoming)
        End Sub

        ''' <summary>Replaces the list with files and plays from the selected file (ItemList.SelectedIndex) or the first.</summary>
        Public Shared Sub PlayFiles(ByVal newFiles As IEnumerable(Of MediaFile), ByVal location As ContentLocation)
            If newFiles Is Nothing Then Return
            Dim startIndex As Integer = 0
            Dim itemList = TryCast(newFiles, ItemList(Of MediaFile))
            ' SelectedIndex counts only when above zero; 0 or -1 start at the first file.
            If itemList IsNot Nothing AndAlso itemList.SelectedIndex > 0 Then startIndex = itemList.SelectedIndex
            Dim list As New List(Of MediaFile)(newFiles)
            If list.Count = 0 Then Return
            SetPlaylist(list, startIndex, location)
            ' SetPlaylist made startIndex current, and with shuffle the current track is first in
            ' the order.
            PlayIndex(If(ShuffleEnabled AndAlso itemList Is Nothing, playOrder(0), startIndex))
        End Sub

        Public Shared Sub PlayFile(ByVal file As MediaFile, ByVal location As ContentLocation)
            PlayFiles(New MediaFile() {file}, location)
        End Sub

        Public Shared Sub PlayFilesShuffled(ByVal newFiles As IEnumerable(Of MediaFile), ByVal location As ContentLocation, ByVal firstFile As MediaFile, ByVal keepList As Boolean)
            ' Shuffle is turned on first so the play order built below, or the random placing in
            ' PlayFilesLast, is shuffled.
            If Not ShuffleEnabled Then ShuffleEnabled = True
            If keepList Then
                PlayFilesLast(newFiles)
                ' The appended files are spread at random through the upcoming order, and
                ' PlayNextTrack moves to the next one, counting a skip for a track cut short.
                PlayNextTrack()
            Else
                Dim list As New List(Of MediaFile)(newFiles)
                If list.Count = 0 Then Return
                ' firstFile is found by reference; when it is missing or Nothing, no track is
                ' current and play starts at a random first entry of the order.
                SetPlaylist(list, If(firstFile Is Nothing, -1, list.IndexOf(firstFile)), location)
                PlayIndex(If(currentIndexValue <> -1, currentIndexValue, playOrder(0)))
            End If
        End Sub

        ''' <summary>Puts files right after the current track and plays the selected one (ItemList.SelectedIndex) or the first of them.</summary>
        Public Shared Sub PlayFilesNow(ByVal newFiles As IEnumerable(Of MediaFile), ByVal location As ContentLocation)
            If newFiles Is Nothing Then Return
            Dim list As New List(Of MediaFile)(newFiles)
            If list.Count = 0 Then Return
            ' With an empty list, this plays the files as a new list.
            If files.Count = 0 Then
                PlayFiles(newFiles, location)
                Return
            End If
            ' The files go right after the current track, ahead of any queued tracks.
            Dim first As Integer = InsertAfterCurrent(list, False)
            If PlaylistOrigin.IsEmpty Then PlaylistOrigin = location
            Dim itemList = TryCast(newFiles, ItemList(Of MediaFile))
            ' Example: current 4 and three files with SelectedIndex 2 are inserted at 5..7 and
            ' index 7 plays.
            PlayIndex(first + If(itemList IsNot Nothing AndAlso itemList.SelectedIndex > 0, itemList.SelectedIndex, 0))
        End Sub

        ''' <summary>Queues files to play next, after what is already queued.</summary>
        Public Shared Sub PlayFilesNext(ByVal newFiles As IEnumerable(Of MediaFile))
            If newFiles Is Nothing Then Return
            Dim list As New List(Of MediaFile)(newFiles)
            If list.Count = 0 Then Return
            ' Inserted after the current track and after the last queued index, and added to the
            ' end of the queue.
            InsertAfterCurrent(list, True)
            ' Playback starts only with nothing playing or paused and no current track.
            If Player.PlayState <> PlayState.Playing AndAlso Player.PlayState <> PlayState.Paused AndAlso currentIndexValue = -1 Then PlayNextTrack()
        End Sub

        ''' <summary>Adds files at the end of the list (with shuffle they join the order at random places).</summary>
        Public Shared Sub PlayFilesLast(ByVal newFiles As IEnumerable(Of MediaFile))
            If newFiles Is Nothing Then Return
            Dim list As New List(Of MediaFile)(newFiles)
            If list.Count = 0 Then Return
            SyncLock listLock
                Dim first As Integer = files.Count
                files.AddRange(list)
                For i As Integer = first To files.Count - 1
                    ' With shuffle and upcoming tracks left, each new index goes to a random place
                    ' after the current position; the upper bound is exclusive, so the end is
                    ' included. Example: position 2 in a 6-entry order gives a place in 3..6.
                    If ShuffleEnabled AndAlso orderPosition + 1 < playOrder.Count Then
                        playOrder.Insert(randomGenerator.Next(orderPosition + 1, playOrder.Count + 1), i)
                    Else
                        playOrder.Add(i)
                    End If
                Next
            End SyncLock
            RaiseEvent PlaylistChanged(True)
            ' As in PlayFilesNext, playback starts only when nothing is playing or paused and no
            ' track is current.
            If Player.PlayState <> PlayState.Playing AndAlso Player.PlayState <> PlayState.Paused AndAlso currentIndexValue = -1 Then PlayNextTrack()
        End Sub

        Public Shared Sub QueueNext(ByVal newFiles As IEnumerable(Of MediaFile))
            PlayFilesNext(newFiles)
        End Sub

        Public Shared Sub QueueLast(ByVal newFiles As IEnumerable(Of MediaFile))
            PlayFilesLast(newFiles)
        End Sub

        ''' <summary>Inserts files after the current track (and after already queued ones), returning the first new index.</summary>
        Private Shared Function InsertAfterCurrent(ByVal newFiles As List(Of MediaFile), ByVal queue As Boolean) As Integer
            Dim insertAt As Integer
            SyncLock listLock
                ' Without queue the result is reset to just after the current track. Example:
                ' current 2 and queue {6,4} give 7 with queue, and 3 without.
                insertAt = currentIndexValue + 1
                For Each queued In queuedIndices
                    insertAt = Math.Max(insertAt, queued + 1)
                Next
                If Not queue Then insertAt = currentIndexValue + 1
                files.InsertRange(insertAt, newFiles)
                ' Existing indices at or past insertAt move up before the new indices are added,
                ' so the new indices are not shifted.
                ShiftIndices(insertAt, newFiles.Count)
                Dim newIndices = Enumerable.Range(insertAt, newFiles.Count).ToList()
                ' New indices come right after the current position, so they play next even with
                ' shuffle; with no current track they go to the front of the order.
                playOrder.InsertRange(orderPosition + 1, newIndices)
                If queue Then queuedIndices.AddRange(newIndices)
            End SyncLock
            RaiseEvent PlaylistChanged(True)
            If queue Then RaiseEvent PlaylistQueueChanged(True)
            Return insertAt
        End Function

        ''' <summary>Moves every stored index at or past from by count (negative for a removal).</summary>
        Private Shared Sub ShiftIndices(ByVal from As Integer, ByVal count As Integer)
            ' Example: inserting 2 entries at 3 turns current 5 into 7 and order entries 3 and 4
            ' into 5 and 6. Order positions and the URL skip list need no change.
            If currentIndexValue >= from Then currentIndexValue += count
            If pendingIndex >= from Then pendingIndex += count
            For i As Integer = 0 To playOrder.Count - 1
                If playOrder(i) >= from Then playOrder(i) += count
            Next
            For i As Integer = 0 To queuedIndices.Count - 1
                If queuedIndices(i) >= from Then queuedIndices(i) += count
            Next
        End Sub

        Public Shared Sub PlayLibraryFilesNow(ByVal filter As SmartPlaylist)
            ' With no filter, every music file of the library is used.
            Dim libraryFiles As List(Of MediaFile) = If(filter Is Nothing, Library.GetFiles(MediaCategory.Music, False), Library.GetMusicFiles(filter, False))
            If Not ShuffleEnabled Then ShuffleEnabled = True
            SetPlaylist(libraryFiles, -1, New ContentLocation(ContentType.Music))
            ' No track is current, so the whole order is random and its first entry plays.
            If playOrder.Count > 0 Then PlayIndex(playOrder(0))
        End Sub
#End Region

#Region "Transport"
        Public Shared Sub PlayPause(ByVal noStartWhenStopped As Boolean)
            EnsureInitialised()
            ' When stopped and noStartWhenStopped is True, nothing happens.
            Select Case Player.PlayState
                Case PlayState.Playing
                    Player.Pause()
                Case PlayState.Paused
                    Player.Resume()
                Case Else
                    If Not noStartWhenStopped Then [Resume]()
            End Select
        End Sub

        ''' <summary>Resumes a paused track, or starts the current (else the first) track of the list.</summary>
        Public Shared Sub [Resume]()
            If Player.PlayState = PlayState.Paused Then
                Player.Resume()
            ElseIf Player.PlayState <> PlayState.Playing Then
                ' A stopped current track starts again from the beginning through PlayIndex.
                Dim index As Integer = currentIndexValue
                If index = -1 Then
                    SyncLock listLock
                        ' With no current track, the first track of the order is searched for with
                        ' automatic False, so Repeat One does not apply and Auto DJ may add a
                        ' track.
                        index = FindNextIndex(False, True)
                    End SyncLock
                End If
                If index <> -1 Then PlayIndex(index)
            End If
        End Sub

        ''' <summary>Stops playback (rampDownDuration ms of fade, -1 for the setting's).</summary>
        Public Shared Sub [Stop](ByVal rampDownDuration As Integer)
            ' The file and position are taken before stopping so PlayStopped can report where
            ' playback was.
            Dim file As MediaFile = Player.CurrentMedia
            Dim position As TimePoint = Player.Position
            stoppingAtEndOfList = False
            Player.StopAtEndOfTrack = False
            Player.Stop(False, False, rampDownDuration)
            RaiseEvent PlayStopped(file, position, False)
            RaiseEvent PlaylistStopped(True)
        End Sub

        Public Shared Sub StopNow(ByVal terminate As Boolean)
            Dim file As MediaFile = Player.CurrentMedia
            Dim position As TimePoint = Player.Position
            stoppingAtEndOfList = False
            Player.StopAtEndOfTrack = False
            ' Unlike Stop, no PlaylistStopped event is raised.
            Player.StopNow(terminate)
            RaiseEvent PlayStopped(file, position, False)
        End Sub

        Public Shared Sub PlayNextTrack()
            Dim index As Integer
            Dim playing As MediaFile = Player.CurrentMedia
            ' A skip counts as Preferences > Now Playing sets it: less than SkipPercent % of the track or SkipSecs seconds listened.
            If playing IsNot Nothing AndAlso Player.PlayState = PlayState.Playing AndAlso (Player.TimeListened.MilliSeconds < PlayerSettings.PlayCountRules.SkipSecs * 1000 OrElse Player.TimeListened.MilliSeconds < playing.DurationAdjusted.MilliSeconds * PlayerSettings.PlayCountRules.SkipPercent \ 100) Then UpdateSkipCounter(playing)
            SyncLock listLock
                ' automatic False: Repeat One moves on, and Auto DJ may add a track.
                index = FindNextIndex(False, True)
            End SyncLock
            If index = -1 Then
                ' Nothing follows: playback stops with a ramp of -1, the setting's fade.
                [Stop](-1)
            Else
                PlayIndex(index)
            End If
        End Sub

        Public Shared Sub PlayPreviousTrack()
            ' More than a few seconds in, previous starts the track again.
            If Player.PlayState = PlayState.Playing AndAlso Player.Position.MilliSeconds > 4000 AndAlso currentIndexValue <> -1 Then
                PlayIndex(currentIndexValue)
                Return
            End If
            Dim index As Integer
            SyncLock listLock
                index = FindPreviousIndex()
            End SyncLock
            If index <> -1 Then PlayIndex(index)
        End Sub

        ''' <summary>The first track after the current one whose album differs.</summary>
        Public Shared Sub PlayNextAlbum()
            Dim index As Integer = -1
            SyncLock listLock
                If currentIndexValue = -1 Then Return
                Dim album As String = GetAlbumKey(files(currentIndexValue))
                ' Scans the play order, not the list order, stops at the first different album
                ' key, and does not wrap or pass over skipped files; with none found nothing
                ' plays.
                For position As Integer = orderPosition + 1 To playOrder.Count - 1
                    If GetAlbumKey(files(playOrder(position))) <> album Then
                        index = playOrder(position)
                        Exit For
                    End If
                Next
            End SyncLock
            If index <> -1 Then PlayIndex(index)
        End Sub

        ''' <summary>The first track of the album before the current one.</summary>
        Public Shared Sub PlayPreviousAlbum()
            Dim index As Integer = -1
            SyncLock listLock
                If currentIndexValue = -1 Then Return
                Dim position As Integer = orderPosition
                Dim album As String = GetAlbumKey(files(currentIndexValue))
                ' Walks back to the first track of the current album in the play order; when that
                ' is position 0 there is no previous album.
                While position > 0 AndAlso GetAlbumKey(files(playOrder(position - 1))) = album
                    position -= 1
                End While
                If position = 0 Then Return
                position -= 1
                Dim previousAlbum As String = GetAlbumKey(files(playOrder(position)))
                ' Walks back to the start of the previous album. Example: order albums A A B B C
                ' with C at position 4 plays position 2; with the current track at position 3 it
                ' plays position 0.
                While position > 0 AndAlso GetAlbumKey(files(playOrder(position - 1))) = previousAlbum
                    position -= 1
                End While
                index = playOrder(position)
            End SyncLock
            PlayIndex(index)
        End Sub

        Public Shared Sub PlayNextRandom()
            Dim index As Integer = -1
            SyncLock listLock
                If files.Count = 0 Then Return
                ' Any list index can come, including the current track and skipped files.
                index = randomGenerator.Next(files.Count)
            End SyncLock
            PlayIndex(index)
        End Sub

        ''' <summary>Called when the track after the current one is removed before play starts: the next one becomes current.</summary>
        Public Shared Sub LoadNextTrack()
            SyncLock listLock
                ' The list moves to the next track without playing it; Auto DJ may add one.
                Dim index As Integer = FindNextIndex(False, True)
                If index <> -1 Then MoveTo(index)
            End SyncLock
            RaiseEvent PlaylistChanged(False)
        End Sub
#End Region

#Region "Shuffle and repeat"
        Public Shared Property RepeatMode As RepeatMode
            Get
                Return PlayerSettings.List.RepeatMode
            End Get
            Set(ByVal value As RepeatMode)
                ' An unchanged value raises no events; the play order stays, as FindNextIndex
                ' reads the mode on each call.
                If value = PlayerSettings.List.RepeatMode Then Return
                PlayerSettings.List.RepeatMode = value
                RaiseEvent RepeatModeChanged()
                RaiseEvent PlaylistUpcomingTracksChanged()
            End Set
        End Property

        Public Shared Property ShuffleEnabled As Boolean
            Get
                Return PlayerSettings.List.ShuffleEnabled
            End Get
            Set(ByVal value As Boolean)
                If value = PlayerSettings.List.ShuffleEnabled Then Return
                PlayerSettings.List.ShuffleEnabled = value
                SyncLock listLock
                    ' Turning shuffle off restores list order with the position equal to the
                    ' current index; turning it on puts the current track first and shuffles the
                    ' rest.
                    BuildPlayOrder()
                End SyncLock
                RaiseEvent ShuffleEnabledChanged()
                RaiseEvent PlaylistUpcomingTracksChanged()
            End Set
        End Property

        ''' <summary>Shuffle on and off; with Auto DJ running, the button turns Auto DJ off instead.</summary>
        Public Shared Sub ToggleShuffle(ByVal includeAutoDj As Boolean)
            ' Auto DJ on (or set to start) is stopped and its setting cleared;
            ' ShuffleEnabledChanged is raised so the button redraws, though shuffle is unchanged.
            If AutoDj.Activated OrElse PlayerSettings.AutoDj.Enabled Then
                AutoDj.Stop(True)
                RaiseEvent ShuffleEnabledChanged()
            ElseIf includeAutoDj AndAlso ShuffleEnabled Then
                ShuffleEnabled = False
                PlayerSettings.AutoDj.Enabled = True
                AutoDj.Start(Nothing, False)
            Else
                ShuffleEnabled = Not ShuffleEnabled
            End If
        End Sub

        Public Shared Property ShuffleMode As ShuffleMode
            Get
                Return PlayerSettings.List.ShuffleMode
            End Get
            Set(ByVal value As ShuffleMode)
                ' Stored without an equality check, then the upcoming order is rebuilt when
                ' shuffle is on.
                PlayerSettings.List.ShuffleMode = value
                ReshuffleUpcoming()
            End Set
        End Property

        Public Shared Property ShuffleBy As ShuffleByMode
            Get
                Return PlayerSettings.List.ShuffleBy
            End Get
            Set(ByVal value As ShuffleByMode)
                ' Album grouping is applied in BuildPlayOrder, so the order is rebuilt at once.
                PlayerSettings.List.ShuffleBy = value
                ReshuffleUpcoming()
            End Set
        End Property

        Public Shared Property SameArtistBias As Double
            Get
                Return PlayerSettings.List.ShuffleSameArtistBias
            End Get
            Set(ByVal value As Double)
                PlayerSettings.List.ShuffleSameArtistBias = value
            End Set
        End Property

        Public Shared Property ShuffleInAlbum As Boolean
            Get
                Return PlayerSettings.List.ShuffleInAlbum
            End Get
            Set(ByVal value As Boolean)
                PlayerSettings.List.ShuffleInAlbum = value
            End Set
        End Property

        Private Shared Sub ReshuffleUpcoming()
            If Not ShuffleEnabled Then Return
            SyncLock listLock
                ' The rebuild puts the current track first, so tracks already played become
                ' upcoming again in the new order.
                BuildPlayOrder()
            End SyncLock
            RaiseEvent PlaylistUpcomingTracksChanged()
        End Sub
#End Region

#Region "Queue and skip lists"
        Public Shared Sub QueueAdd(ByVal indices As IEnumerable(Of Integer))
            SyncLock listLock
                For Each index In indices
                    ' Indices outside the list, the current track and indices already queued are
                    ' ignored; the rest go to the end of the queue.
                    If index >= 0 AndAlso index < files.Count AndAlso index <> currentIndexValue AndAlso Not queuedIndices.Contains(index) Then queuedIndices.Add(index)
                Next
            End SyncLock
            RaiseEvent PlaylistQueueChanged(False)
        End Sub

        ''' <summary>Queues upcoming tracks (indices in the upcoming view) to play next in that order.</summary>
        Public Shared Sub QueueAddUpomingTracks(ByVal upcomingIndices As IEnumerable(Of Integer))
            ' Every view position is mapped to a list index before any is queued, so queuing does
            ' not shift later positions.
            QueueAdd(upcomingIndices.Select(Function(i) GetUpcomingSourceFileIndex(i)).Where(Function(i) i <> -1).ToList())
        End Sub

        Public Shared Sub QueueRemove(ByVal index As Integer)
            SyncLock listLock
                ' Removes the first match, if any; an index not queued changes nothing.
                queuedIndices.Remove(index)
            End SyncLock
            RaiseEvent PlaylistQueueChanged(False)
        End Sub

        Public Shared Sub QueueRemoveAt(ByVal indices As IEnumerable(Of Integer))
            SyncLock listLock
                For Each index In indices
                    queuedIndices.Remove(index)
                Next
            End SyncLock
            RaiseEvent PlaylistQueueChanged(False)
        End Sub

        ''' <summary>Queues count random tracks of the library after the list; returns how many were added.</summary>
        Public Shared Function QueueRandomTracks(ByVal count As Integer) As Integer
            Dim candidates As List(Of MediaFile) = Library.GetFiles(MediaCategory.Music, False)
            Dim picked As New List(Of MediaFile)
            ' Draws without replacement; a count above the library size takes every file, and a
            ' count of zero or less takes none.
            While picked.Count < count AndAlso candidates.Count > 0
                Dim i As Integer = randomGenerator.Next(candidates.Count)
                picked.Add(candidates(i))
                candidates.RemoveAt(i)
            End While
            ' The picked files go after the current track and any queued tracks, and are queued.
            PlayFilesNext(picked)
            Return picked.Count
        End Function

        Public Shared Sub ClearUpcomingTracks()
            SyncLock listLock
                ' With no current track nothing is removed.
                If currentIndexValue = -1 Then Return
                Dim keep As Integer = currentIndexValue + 1
                ' Removes the entries after the current track in list order; earlier tracks stay.
                ' Example: 10 files with current 3 keep 0..3.
                If keep < files.Count Then files.RemoveRange(keep, files.Count - keep)
                ' With shuffle the kept earlier tracks become upcoming again in the rebuilt order.
                BuildPlayOrder()
                queuedIndices.Clear()
            End SyncLock
            RaiseEvent PlaylistChanged(True)
        End Sub

        Public Shared Function GetQueueIndexOf(ByVal index As Integer) As Integer
            SyncLock listLock
                Return queuedIndices.IndexOf(index)
            End SyncLock
        End Function

        Public Shared Function GetQueueIndexOf(ByVal file As MediaFile) As Integer
            SyncLock listLock
                ' Found by reference; a file not in the list gives -1, and no queued index is -1.
                Return GetQueueIndexOf(files.IndexOf(file))
            End SyncLock
        End Function

        Public Shared Function GetSkipIndexOf(ByVal index As Integer) As Integer
            SyncLock listLock
                If index < 0 OrElse index >= files.Count Then Return -1
                ' The result is a position in the skip list, or -1 when the file is not skipped.
                Return skipUrls.IndexOf(files(index).Url)
            End SyncLock
        End Function

        Public Shared Function GetSkipIndexOf(ByVal file As MediaFile) As Integer
            SyncLock listLock
                Return If(file Is Nothing, -1, skipUrls.IndexOf(file.Url))
            End SyncLock
        End Function

        Public Shared Sub SkipAdd(ByVal indices As IEnumerable(Of Integer))
            SkipAdd(IndicesToUrls(indices))
        End Sub

        Public Shared Sub SkipAdd(ByVal urls As IEnumerable(Of Url))
            SyncLock listLock
                For Each url In urls
                    ' A URL already skipped is not added twice.
                    If Not skipUrls.Contains(url) Then skipUrls.Add(url)
                Next
            End SyncLock
            RaiseEvent PlaylistQueueChanged(False)
        End Sub

        Public Shared Sub SkipRemove(ByVal indices As IEnumerable(Of Integer))
            SkipRemove(IndicesToUrls(indices))
        End Sub

        Public Shared Sub SkipRemove(ByVal urls As IEnumerable(Of Url))
            SyncLock listLock
                For Each url In urls
                    skipUrls.Remove(url)
                Next
            End SyncLock
            RaiseEvent PlaylistQueueChanged(False)
        End Sub

        Private Shared Function IndicesToUrls(ByVal indices As IEnumerable(Of Integer)) As List(Of Url)
            SyncLock listLock
                ' Indices become URLs so skip entries survive index shifts and apply to every
                ' entry of that file.
                Return indices.Where(Function(i) i >= 0 AndAlso i < files.Count).Select(Function(i) files(i).Url).ToList()
            End SyncLock
        End Function
#End Region

#Region "Editing the list"
        Public Shared Sub RemoveAt(ByVal index As Integer)
            RemoveIndices(New Integer() {index})
        End Sub

        ''' <summary>Returns True when the current track was removed.</summary>
        Public Shared Function RemoveFiles(ByVal removedFiles As IEnumerable(Of MediaFile)) As Boolean
            Dim indices As List(Of Integer)
            SyncLock listLock
                ' Found by reference, so only the first entry of each file object is removed.
                indices = removedFiles.Select(Function(f) files.IndexOf(f)).Where(Function(i) i <> -1).ToList()
            End SyncLock
            Return RemoveIndices(indices)
        End Function

        ''' <summary>Removes list entries; the current track stays current when it is kept. Returns True when it was removed.</summary>
        Private Shared Function RemoveIndices(ByVal indices As IEnumerable(Of Integer)) As Boolean
            Dim currentRemoved As Boolean = False
            SyncLock listLock
                ' Distinct removes each index once, and descending order keeps the lower indices
                ' still to come valid. Example: {1,3} removes 3 and then 1.
                For Each index In indices.Distinct().OrderByDescending(Function(i) i)
                    If index < 0 OrElse index >= files.Count Then Continue For
                    files.RemoveAt(index)
                    If index = currentIndexValue Then
                        currentRemoved = True
                        ' The track after it becomes the place the list carries on from.
                        currentIndexValue = If(index < files.Count, index, files.Count) - 1
                    End If
                    ' Queue and order entries of the removed index are dropped before the indices
                    ' above it move down by one.
                    queuedIndices.Remove(index)
                    playOrder.Remove(index)
                    ShiftIndices(index + 1, -1)
                Next
                ' The position is found again once, after every removal.
                orderPosition = If(currentIndexValue = -1, -1, playOrder.IndexOf(currentIndexValue))
            End SyncLock
            RaiseEvent PlaylistChanged(True)
            Return currentRemoved
        End Function

        ''' <summary>Upcoming-view removal: indices are positions in GetUpcomingFiles. Returns True when the playing track went.</summary>
        Public Shared Function SetUpcomingFilesRemoved(ByVal upcomingIndices As IEnumerable(Of Integer)) As Boolean
            ' Positions are mapped to list indices before anything is removed; they refer to the
            ' view as it was.
            Return RemoveIndices(upcomingIndices.Select(Function(i) GetUpcomingSourceFileIndex(i)).Where(Function(i) i <> -1).ToList())
        End Function

        ''' <summary>List-view removal: the view already holds remainingFiles; currentIndex is its current track after the removal.</summary>
        Public Shared Sub SetPlaylistFilesRemoved(ByVal remainingFiles As IEnumerable(Of MediaFile), ByVal removedIndices As IEnumerable(Of Integer), ByVal currentIndex As Integer)
            SyncLock listLock
                ' The list is replaced as a whole, so the queue built on the old indices is
                ' cleared and the order rebuilt.
                files = New List(Of MediaFile)(remainingFiles)
                currentIndexValue = If(currentIndex >= 0 AndAlso currentIndex < files.Count, currentIndex, -1)
                queuedIndices.Clear()
                BuildPlayOrder()
            End SyncLock
            RaiseEvent PlaylistChanged(True)
        End Sub

        ''' <summary>Moves the tracks at fromIndices (in order) to toIndex.</summary>
        Public Shared Sub MoveTracks(ByVal fromIndices As IEnumerable(Of Integer), ByVal toIndex As Integer)
            SyncLock listLock
                ' Invalid indices are dropped and duplicates kept once; the given order is the
                ' order the tracks land in.
                Dim ordered As List(Of Integer) = fromIndices.Where(Function(i) i >= 0 AndAlso i < files.Count).Distinct().ToList()
                Dim moving As List(Of MediaFile) = ordered.Select(Function(i) files(i)).ToList()
                ' The current and queued tracks are held as objects so their new indices can be
                ' found after the move.
                Dim current As MediaFile = If(currentIndexValue = -1, Nothing, files(currentIndexValue))
                Dim queued As List(Of MediaFile) = queuedIndices.Select(Function(i) files(i)).ToList()
                ' The target drops by the moved tracks that were before it. Example: moving {1,2}
                ' to 5 in 7 files gives 3, so they land at 3 and 4 of the 7.
                Dim target As Integer = toIndex - ordered.Where(Function(i) i < toIndex).Count()
                For Each index In ordered.OrderByDescending(Function(i) i)
                    files.RemoveAt(index)
                Next
                ' The target is clamped to the list after removal.
                files.InsertRange(Math.Max(0, Math.Min(target, files.Count)), moving)
                currentIndexValue = If(current Is Nothing, -1, files.IndexOf(current))
                queuedIndices.Clear()
                ' New indices are found by reference; several entries of the same object all map
                ' to its first index.
                queuedIndices.AddRange(queued.Select(Function(f) files.IndexOf(f)))
                ' With shuffle this draws a new order with the current track first.
                BuildPlayOrder()
            End SyncLock
            RaiseEvent PlaylistChanged(True)
        End Sub

        ''' <summary>Keeps at most PlayerSettings.List.RetainTrackCount played tracks before the current one.</summary>
        Public Shared Sub PruneNowPlayingList()
            Dim retain As Integer = PlayerSettings.List.RetainTrackCount
            ' Zero or less turns pruning off. Example: retain 5 and current 12 remove indices
            ' 0..6, so the current track becomes 5.
            If retain <= 0 OrElse currentIndexValue <= retain Then Return
            RemoveIndices(Enumerable.Range(0, currentIndexValue - retain).ToList())
        End Sub
#End Region

#Region "Play counts"
        Public Shared Sub UpdatePlayCounter(ByVal file As MediaFile, ByVal disableScrobble As Boolean)
            If SuspendPlayCounters OrElse file Is Nothing Then Return
            ' Locking the file object keeps two updates that lock it from losing an increment.
            SyncLock file
                file.PlayCount += 1
                file.DateLastPlayed = DateTime.Now
            End SyncLock
            ' After the counters change, the cached attributes, play history and scrobble follow
            ' outside the lock.
            FileManager.UpdateCachedAttributes(file)
            PlayHistoryManager.LogFilePlayed(file)
            If Not disableScrobble Then Scrobbling.Submit(file)
        End Sub

        Public Shared Sub UpdateSkipCounter(ByVal file As MediaFile)
            If SuspendPlayCounters OrElse file Is Nothing Then Return
            SyncLock file
                ' A skip updates the cached attributes only; no history entry or scrobble.
                file.SkipCount += 1
            End SyncLock
            FileManager.UpdateCachedAttributes(file)
        End Sub
#End Region

        ''' <summary>
        ''' Auto DJ keeps the list topped up from its sources (AutoDjPlayManager picks the tracks),
        ''' so play never runs out while it is on.
        ''' </summary>
        Public NotInheritable Class AutoDj
            Public Shared Event Starting()
            Public Shared Event Stopped(ByVal reason As AutoDjStopReason)

            ''' <summary>
            ''' Nothing while Auto DJ is off; AddTracks reads it into a local first.
            ''' </summary>
            Private Shared manager As AutoDjPlayManager
            Private Shared activatedValue As Boolean

            Public Shared ReadOnly Property Activated As Boolean
                Get
                    Return activatedValue
                End Get
            End Property

            ''' <summary>Starts Auto DJ with the seed files first; replaceList starts a new list, else it carries on after the current track.</summary>
            Public Shared Sub Start(ByVal seedFiles As IEnumerable(Of MediaFile), Optional ByVal replaceList As Boolean = False, Optional ByVal play As Boolean = True)
                ' Nothing as seeds gives an empty seed list.
                Dim seeds As List(Of MediaFile) = If(seedFiles Is Nothing, New List(Of MediaFile), New List(Of MediaFile)(seedFiles))
                manager = New AutoDjPlayManager()
                ' Auto DJ is set up from the last seed, or from the playing track when there are
                ' no seeds.
                manager.SetConfiguration(If(seeds.Count > 0, seeds(seeds.Count - 1), Player.CurrentMedia))
                activatedValue = True
                PlayerSettings.AutoDj.Enabled = True
                RaiseEvent Starting()
                If replaceList Then
                    ' A replaced list holds the seeds with no current track, so the first track of
                    ' the order plays below.
                    SetPlaylist(seeds, -1, New ContentLocation(ContentType.AutoDj))
                ElseIf seeds.Count > 0 Then
                    ' Without replacing, seeds are appended, and PlayFilesLast itself starts
                    ' playback when no track is current and nothing plays.
                    PlayFilesLast(seeds)
                End If
                ' Example: an initial size of 20 with 3 seeds asks for 17; 25 seeds still ask for
                ' 1.
                AddTracks(Math.Max(1, PlayerSettings.AutoDj.InitialPlaylistSize - seeds.Count))
                ' Playing tracks go on; a paused track stays paused unless the list was replaced.
                If play AndAlso Player.PlayState <> PlayState.Playing AndAlso (replaceList OrElse Player.PlayState <> PlayState.Paused) Then
                    ' A new list or no current track moves to the next track; otherwise the
                    ' current track is resumed.
                    If replaceList OrElse currentIndexValue = -1 Then PlayNextTrack() Else [Resume]()
                End If
            End Sub

            Public Shared Sub Activate(ByVal seedFile As MediaFile)
                ' A single seed, carrying on after the current track.
                Start(If(seedFile Is Nothing, Nothing, New MediaFile() {seedFile}), False)
            End Sub

            ''' <summary>The user turns Auto DJ off; disableSetting also clears the setting that starts it.</summary>
            Public Shared Sub [Stop](ByVal disableSetting As Boolean)
                If disableSetting Then PlayerSettings.AutoDj.Enabled = False
                StopWith(AutoDjStopReason.UserInitiated)
            End Sub

            Private Shared Sub StopWith(ByVal reason As AutoDjStopReason)
                ' Stopping twice raises Stopped once.
                If Not activatedValue Then Return
                activatedValue = False
                ' Without the manager, AddTracks returns 0 from now on.
                manager = Nothing
                RaiseEvent Stopped(reason)
            End Sub

            ''' <summary>Appends up to count tracks that Auto DJ picks; returns how many came.</summary>
            Friend Shared Function AddTracks(ByVal count As Integer) As Integer
                ' A local copy, so a stop that clears the field during this call does not affect
                ' the picking.
                Dim source As AutoDjPlayManager = manager
                If source Is Nothing Then Return 0
                Dim picked As New List(Of MediaFile)
                ' Picking stops at the first Nothing, so fewer than count may come; the picking
                ' runs outside the list lock.
                For i As Integer = 1 To count
                    Dim file As MediaFile = source.GetNextFile()
                    If file Is Nothing Then Exit For
                    picked.Add(file)
                Next
                If picked.Count = 0 Then
                    ' Nothing left to pick from: Auto DJ ends and the list plays out.
                    StopWith(AutoDjStopReason.SourceListExhausted)
                    Return 0
                End If
                SyncLock listLock
                    Dim first As Integer = files.Count
                    files.AddRange(picked)
                    ' New tracks go at the end of the play order, after every upcoming track, even
                    ' with shuffle.
                    playOrder.AddRange(Enumerable.Range(first, picked.Count))
                End SyncLock
                RaiseEvent PlaylistChanged(True)
                Return picked.Count
            End Function
        End Class

        ''' <summary>
        ''' The now-playing popup: the lines and fonts of PanelConfiguration.PopupNotification for the
        ''' track, at its place and opacity, for PlayerSettings.Notification.PopupDuration.
        ''' </summary>
        Public NotInheritable Class Notification
            ''' <summary>
            ''' At most one popup and its timer exist at a time; Show closes the old pair first.
            ''' </summary>
            Private Shared popup As Form
            Private Shared closeTimer As System.Windows.Forms.Timer

            ''' <summary>Shows file's popup; unless force, only with popups on (and, if so set, while no window of the player is active).</summary>
            Public Shared Sub ShowPopup(ByVal file As MediaFile, ByVal force As Boolean)
                If file Is Nothing Then Return
                ' force skips both checks; with PopupWhenInactiveOnly set, any active form of this
                ' process stops the popup.
                If Not force AndAlso (Not PlayerSettings.Notification.PopupEnabled OrElse (PlayerSettings.Notification.PopupWhenInactiveOnly AndAlso Form.ActiveForm IsNot Nothing)) Then Return
                ' The popup is built through the application's Invoke, as Windows Forms windows
                ' belong to the thread that creates them.
                MusicBeeApplication.Invoke(New MethodInvoker(Sub() Show(file)))
            End Sub

            ''' <summary>The popup for the playing track, asked for from the tray icon.</summary>
            Public Shared Sub ShowNotificationTrayPopup()
                ShowPopup(Player.CurrentMedia, True)
            End Sub

            ''' <summary>The layout settings changed: the next popup is built from them afresh.</summary>
            Public Shared Sub ResetConfiguration()
                ' Closes the open popup; the next Show reads the layout settings again.
                MusicBeeApplication.Invoke(New MethodInvoker(AddressOf ClosePopup))
            End Sub

            Private Shared Sub Show(ByVal file As MediaFile)
                ClosePopup()
                Dim layout As Rectangle = Settings.PanelConfiguration.PopupNotification.Bounds
                ' An unset width or height falls back to 300 DPI-scaled pixels and 96 pixels.
                If layout.Width <= 0 Then layout.Width = Display.GetDpiScaledWidth(300)
                If layout.Height <= 0 Then layout.Height = 96
                ' A location of (0,0) counts as unset: bottom right of the primary screen's
                ' working area, 8 px in. Example: area right 1920, bottom 1040 with a 300x96 popup
                ' gives (1612, 936).
                If layout.X = 0 AndAlso layout.Y = 0 Then
                    Dim area As Rectangle = Screen.PrimaryScreen.WorkingArea
                    layout.Location = New Point(area.Right - layout.Width - 8, area.Bottom - layout.Height - 8)
                End If
                popup = New Form With {.FormBorderStyle = FormBorderStyle.None, .ShowInTaskbar = False, .TopMost = True, .StartPosition = FormStartPosition.Manual, .Bounds = layout}
                ' An opacity of 0 or less keeps the form fully opaque.
                If Settings.PanelConfiguration.PopupNotification.Opacity > 0 Then popup.Opacity = Settings.PanelConfiguration.PopupNotification.Opacity
                Dim top As Integer = 4
                ' Lines(i) and Fonts(i) pair by index; unset codes and empty tags are skipped, so
                ' the lines stack from y = 4 without gaps.
                For i As Integer = 0 To Settings.PanelConfiguration.PopupNotification.Lines.Length - 1
                    Dim code As TagCode = Settings.PanelConfiguration.PopupNotification.Lines(i)
                    If code = TagCode.None Then Continue For
                    Dim text As String = file(code)
                    If String.IsNullOrEmpty(text) Then Continue For
                    Dim font As Font = Settings.PanelConfiguration.PopupNotification.Fonts(i)
                    Dim line As New Label With {.AutoSize = False, .AutoEllipsis = True, .Text = text, .Location = New Point(6, top), .Width = layout.Width - 12}
                    If font IsNot Nothing Then line.Font = font
                    ' The label gets the height its font needs, and the next line starts below it.
                    line.Height = line.PreferredHeight
                    top += line.Height
                    popup.Controls.Add(line)
                Next
                ' A click closes the popup before the timer does.
                AddHandler popup.Click, Sub() ClosePopup()
                popup.Show()
                ' At least 1000 ms, whatever the setting.
                closeTimer = New System.Windows.Forms.Timer With {.Interval = Math.Max(1000, PlayerSettings.Notification.PopupDuration.MilliSeconds)}
                AddHandler closeTimer.Tick, Sub() ClosePopup()
                closeTimer.Start()
            End Sub

            Private Shared Sub ClosePopup()
                If closeTimer IsNot Nothing Then
                    ' The timer is disposed first so no Tick comes for a popup already gone.
                    closeTimer.Dispose()
                    closeTimer = Nothing
                End If
                If popup IsNot Nothing Then
                    popup.Close()
                    popup.Dispose()
                    popup = Nothing
                End If
            End Sub
        End Class

        ''' <summary>Last.fm scrobbling of what plays, through WebServices.LastFm, as the settings allow.</summary>
        Public NotInheritable Class Scrobbling
            ''' <summary>
            ''' Pending until a login is tried in ToggleScrobbleStatus.
            ''' </summary>
            Private Shared loginStatusValue As WebServiceLoginStatus = WebServiceLoginStatus.Pending

            Public Shared ReadOnly Property LoginStatus As WebServiceLoginStatus
                Get
                    Return loginStatusValue
                End Get
            End Property

            ''' <summary>Turns scrobbling on or off; login asks for a login when it is turned on.</summary>
            Public Shared Sub ToggleScrobbleStatus(ByVal login As Boolean)
                ' The setting flips first; the login happens only when it was turned on and login
                ' is True.
                PlayerSettings.Scrobbling.ScrobbleEnabled = Not PlayerSettings.Scrobbling.ScrobbleEnabled
                If PlayerSettings.Scrobbling.ScrobbleEnabled AndAlso login AndAlso String.IsNullOrEmpty(WebServices.LastFm.Username) Then
                    ' With no account yet the user gives it, and it is kept once last.fm accepts it.
                    Dim username As String = InputBox("last.fm username:", "last.fm")
                    ' An empty username skips the password box and tries the login with both
                    ' empty.
                    Dim password As String = If(username.Length = 0, "", InputBox("last.fm password:", "last.fm"))
                    loginStatusValue = WebServices.LastFm.Login(username, password)
                    ' The details are saved only after a successful login.
                    If loginStatusValue = WebServiceLoginStatus.Success Then WebServices.LastFm.SaveConnectionDetails(username, password)
                ElseIf PlayerSettings.Scrobbling.ScrobbleEnabled AndAlso login Then
                    ' With a stored username the saved details are used.
                    loginStatusValue = WebServices.LastFm.Login()
                End If
                RaiseEvent ScrobbleStatusChanged()
            End Sub

            Private Shared Function IsScrobbled(ByVal file As MediaFile) As Boolean
                If Not PlayerSettings.Scrobbling.ScrobbleEnabled OrElse file Is Nothing Then Return False
                If PlayerSettings.Scrobbling.ExcludePodcasts AndAlso file.Category = MediaCategory.Podcast Then Return False
                For Each folder In PlayerSettings.Scrobbling.ExcludeFolders
                    ' Folder exclusion is a case-insensitive prefix test on the URL text. Example:
                    ' an excluded folder C:\Audiobooks excludes c:\audiobooks\a.mp3.
                    If CStr(file.Url).StartsWith(CStr(folder), StringComparison.OrdinalIgnoreCase) Then Return False
                Next
                Return True
            End Function

            Public Shared Sub NotifyNowPlaying(ByVal file As MediaFile)
                If IsScrobbled(file) Then WebServices.LastFm.NotifyNowPlaying(file)
            End Sub

            Public Shared Sub Submit(ByVal file As MediaFile)
                If IsScrobbled(file) Then WebServices.LastFm.Submit(file, False)
            End Sub

            Public Shared Sub Close()
                ' Called from PlayManager.Close when the list is saved at exit.
                WebServices.CloseLastFmScrobbler()
            End Sub
        End Class

    End Class

End Namespace
