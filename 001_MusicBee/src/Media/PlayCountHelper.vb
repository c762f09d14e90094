' Brings library play counts and last-played dates into line with last.fm play history, and runs a
' loved-tracks sync. Either job can run on a task thread with a completion callback, and play
' counts can also be synced synchronously. Both background jobs share one task-thread slot and the
' completedHandler field, so starting either aborts any task thread still stored. The play-count
' job aggregates played tracks by artist, title and album, then walks the cached files, rewriting
' counts and recording changed files. Its callback gets an object array of changed files and any
' exception; the loved-tracks callback gets the task's Parameters.
Imports System.Threading

Namespace Media
Class PlayCountHelper

    'PLAY COUNT SYNCHRONISATION
    Private Class TrackPlayCount
        Public Artist As String
        Public Title As String
        Public Album As String
        Public LastPlayed As Date
        Public PlayCount As UInt16
        Sub New(ByVal sourceTrack As PlayedTrack)
            Me.Artist = sourceTrack.Artist
            Me.Title = sourceTrack.Title
            Me.Album = sourceTrack.Album
            Me.LastPlayed = sourceTrack.PlayedDate
            Me.PlayCount = 1
        End Sub
    End Class
    Private Shared taskThread As TaskManager.TaskThread = Nothing
    ''' <summary>
    ''' Set by a failed play-count run and passed to the callback; it is reset only when a
    ''' play-count sync starts.
    ''' </summary>
    Private Shared failureReason As Exception
    ''' <summary>
    ''' Files changed by the asynchronous play-count run, filled only when logUpdatedFiles is True.
    ''' </summary>
    Private Shared updatedItems As List(Of MediaFile)
    Private Shared completedHandler As Threading.ParameterizedThreadStart
    Public Shared Function CacheExists() As Boolean
        Dim tracksUrl As Url = FileLocation.BuildUrl(Settings.EnvironmentSettings.ApplicationDataPath, "LastFmPlayCountCache.dat")
        Return Win32.NativeIO.File.Exists(tracksUrl)
    End Function
    ''' <summary>
    ''' completedHandler is stored before Enqueue so that the completion callback finds it.
    ''' </summary>
    Public Shared Sub SyncPlayCount(ByVal completionHandler As ParameterizedThreadStart)
        If Not taskThread Is Nothing Then taskThread.Abort()
        failureReason = Nothing
        taskThread = TaskManager.CreateTaskThread(MusicBeeApplication.ActiveWindow, AddressOf OnSyncPlayCountCompleted, 1)
        completedHandler = completionHandler
        taskThread.Enqueue(AddressOf ExecuteSyncPlayCount, Nothing)
    End Sub
    Private Shared Sub ExecuteSyncPlayCount(ByVal parameters As Object)
        Dim p As TaskManager.TaskParameters = DirectCast(parameters, TaskManager.TaskParameters)
        updatedItems = New List(Of MediaFile)
        Dim index As Integer
        Try
            index = taskThread.LogNewTaskItem(Localisation.GetTranslation("Main.msg.Qlftpcd", "Querying last.fm for track play count data"))
            ' Attached only for the fetch and removed in Finally even on failure, so later
            ' progress events do not update this task's status.
            AddHandler WebServices.MetadataQuery.ProgressChanged, AddressOf SyncPlayCount_GetPlayCounts
            Dim playedTracks As List(Of PlayedTrack)
            Try
                playedTracks = WebServices.MetadataQuery.GetPlayedTracks(WebServices.LastFm.Username)
            Finally
                RemoveHandler WebServices.MetadataQuery.ProgressChanged, AddressOf SyncPlayCount_GetPlayCounts
            End Try
            taskThread.SetStatusMessage(Localisation.GetTranslation("Main.msg.Supc", "Saving updated play counts"))
            ' The asynchronous run both records changed files and resets copies played only under
            ' other albums.
            SyncPlayCount(playedTracks, True, True)
            taskThread.LogTaskStatus(index, TaskManager.TaskItemStatus.Completed, True)
        Catch ex As ThreadAbortException
        Catch ex As Exception
            ErrorHandler.LogError(ex)
            ' Kept for OnSyncPlayCountCompleted, which hands it to the caller; an abort is not
            ' recorded as a failure.
            failureReason = ex
            taskThread.LogTaskException(index, ex)
        End Try
    End Sub
    Private Shared Sub SyncPlayCount_GetPlayCounts(ByVal index As Integer, ByVal total As Integer)
        taskThread.SetStatusMessage(String.Format(Localisation.GetTranslation("Main.msg.Rpo", "Retrieving page {0} of {1}..."), index.ToString, total.ToString))
    End Sub
    ''' <summary>
    ''' Synchronous variant: no files are recorded, and copies under other albums are reset only
    ''' when the play-counts cache file does not exist yet.
    ''' </summary>
    Public Shared Function SyncPlayCount() As Boolean
        Dim isInitialisation As Boolean = Not Win32.NativeIO.File.Exists(WebServices.MetadataQuery.GetPlayCountsCacheUrl)
        Return SyncPlayCount(WebServices.MetadataQuery.GetPlayedTracks(WebServices.LastFm.Username), False, isInitialisation)
    End Function
    ''' <summary>
    ''' Returns True when any file's count or date was changed.
    ''' </summary>
    Private Shared Function SyncPlayCount(ByVal playedTracks As List(Of PlayedTrack), ByVal logUpdatedFiles As Boolean, ByVal clearAllOtherArtistTracks As Boolean) As Boolean
        Dim syncedCachedPlayCounts As Dictionary(Of String, TrackPlayCount) = New Dictionary(Of String, TrackPlayCount)(StringComparer.OrdinalIgnoreCase)
        ' The key is artist, title and album after GetSimilarComparableString, separated by NUL
        ' characters so that different splits between fields cannot give the same key.
        Dim key As New Text.StringBuilder(256)
        Dim otherArtistKey As String = Nothing
        For i As Integer = 0 To playedTracks.Count - 1
            Dim track As PlayedTrack = playedTracks(i)
            key.Length = 0
            key.Append(StringHelper.GetSimilarComparableString(track.Artist))
            key.Append(ChrW(0))
            key.Append(StringHelper.GetSimilarComparableString(track.Title))
            ' The artist-and-title prefix is captured before the album is appended, for the
            ' other-album check below.
            If clearAllOtherArtistTracks Then
                otherArtistKey = key.ToString
            End If
            key.Append(ChrW(0))
            key.Append(StringHelper.GetSimilarComparableString(track.Album))
            Dim fullKey As String = key.ToString
            Dim existingTrack As TrackPlayCount
            If Not syncedCachedPlayCounts.TryGetValue(fullKey, existingTrack) Then
                syncedCachedPlayCounts.Add(fullKey, New TrackPlayCount(track))
            Else
                ' Repeat plays of one key add one to the count and keep the later date, so three
                ' plays give PlayCount 3 and the newest date.
                If Date.Compare(track.PlayedDate, existingTrack.LastPlayed) > 0 Then
                    existingTrack.LastPlayed = track.PlayedDate
                End If
                existingTrack.PlayCount += 1US
            End If
            ' A marker entry with no value, meaning this artist and title appear in the history
            ' under some album; it cannot equal a full key, which holds two NUL separators.
            If clearAllOtherArtistTracks AndAlso Not syncedCachedPlayCounts.ContainsKey(otherArtistKey) Then
                syncedCachedPlayCounts.Add(otherArtistKey, Nothing)
            End If
        Next i
        ' When excluded folders are configured and changes are not being recorded, files under any
        ' excluded folder are skipped below.
        Dim compareOnlyExcludedFolders As Boolean = (Settings.PlayerSettings.Scrobbling.ExcludeFolders.Count > 0) AndAlso Not logUpdatedFiles
        Dim updatedPlayCount As Boolean = False
        FileManager.ProcessCachedFiles(
            Sub(files As IEnumerable(Of MediaFile))
                For Each mFile As MediaFile In files
                    ' Only library files longer than 30 seconds are considered.
                    If mFile.IsInAnyLibrary AndAlso mFile.DurationAdjusted.MilliSeconds > 30000 Then
                        Dim cachedTrack As TrackPlayCount
                        If compareOnlyExcludedFolders Then
                            Dim excluded As Boolean = False
                            For folderIndex As Integer = Settings.PlayerSettings.Scrobbling.ExcludeFolders.Count - 1 To 0 Step -1
                                If Settings.PlayerSettings.Scrobbling.ExcludeFolders(folderIndex).IsParentOf(mFile.Url) Then
                                    excluded = True
                                    Exit For
                                End If
                            Next folderIndex
                            If excluded Then Continue For
                        End If
                        key.Length = 0
                        key.Append(StringHelper.GetSimilarComparableString(mFile(TagCode.Artist)))
                        key.Append(ChrW(0))
                        key.Append(StringHelper.GetSimilarComparableString(mFile(TagCode.Title)))
                        If clearAllOtherArtistTracks Then
                            otherArtistKey = key.ToString
                        End If
                        key.Append(ChrW(0))
                        key.Append(StringHelper.GetSimilarComparableString(mFile(TagCode.Album)))
                        If syncedCachedPlayCounts.TryGetValue(key.ToString, cachedTrack) Then
                            ' ticks \ 36000000000 gives whole hours, so the date counts as stale
                            ' only when last.fm's play is at least two whole hours later; 1 h 59
                            ' min gives 1 and is ignored, while 2 h gives 2. The date is never
                            ' moved backwards.
                            If mFile.PlayCount <> cachedTrack.PlayCount OrElse (cachedTrack.LastPlayed.Ticks - mFile.DateLastPlayed.Ticks) \ 36000000000L > 1L Then
                                updatedPlayCount = True
                                If (cachedTrack.LastPlayed.Ticks - mFile.DateLastPlayed.Ticks) \ 36000000000L > 1L Then
                                    mFile.DateLastPlayed = cachedTrack.LastPlayed
                                End If
                                ' Overwritten with the history count even when the library count
                                ' was higher.
                                mFile.PlayCount = cachedTrack.PlayCount
                                PlayHistoryManager.LogFilePlayed(mFile)
                                If logUpdatedFiles Then
                                    updatedItems.Add(mFile)
                                End If
                                FileManager.UpdateCachedAttributes(mFile, True)
                            End If
                        ElseIf clearAllOtherArtistTracks AndAlso mFile.PlayCount > 0 AndAlso syncedCachedPlayCounts.ContainsKey(otherArtistKey) Then
                            ' The exact key is absent, but the same artist and title were played
                            ' under another album; such a file is reset to 0 plays and
                            ' Date.MinValue. Example: the history has Song only on Album1, so a
                            ' compilation copy with 5 plays drops to 0.
                            updatedPlayCount = True
                            mFile.DateLastPlayed = Date.MinValue
                            mFile.PlayCount = 0
                            If logUpdatedFiles Then
                                updatedItems.Add(mFile)
                            End If
                            FileManager.UpdateCachedAttributes(mFile, True)
                        End If
                    End If
                Next mFile
            End Sub)
        Return updatedPlayCount
    End Function
    ''' <summary>
    ''' The caller always gets a fresh list, so clearing updatedItems in Finally cannot change it;
    ''' on abort or failure it gets an empty list with failureReason, which may be Nothing.
    ''' </summary>
    Private Shared Sub OnSyncPlayCountCompleted(ByVal sender As TaskManager.TaskThread, ByVal normalCompletion As Boolean)
        Try
            If completedHandler Is Nothing Then Exit Sub
            If updatedItems Is Nothing OrElse Not normalCompletion Then
                completedHandler(New Object() {New List(Of MediaFile), failureReason})
            Else
                completedHandler(New Object() {New List(Of MediaFile)(updatedItems), Nothing})
            End If
        Finally
            updatedItems = Nothing
            completedHandler = Nothing
        End Try
    End Sub

    'LOVE SONG
    Public Shared Sub SyncLovedTracks(ByVal completionHandler As ParameterizedThreadStart)
        ' Uses the same task-thread slot as the play-count sync, so each aborts the other;
        ' failureReason is not reset here.
        If Not taskThread Is Nothing Then taskThread.Abort()
        taskThread = TaskManager.CreateTaskThread(MusicBeeApplication.ActiveWindow, AddressOf OnSyncLovedTracksCompleted, 1)
        completedHandler = completionHandler
        taskThread.Enqueue(AddressOf ExecuteSyncLovedTracks, Nothing)
    End Sub
    Private Shared Sub ExecuteSyncLovedTracks(ByVal parameters As Object)
        Dim p As TaskManager.TaskParameters = DirectCast(parameters, TaskManager.TaskParameters)
        Dim index As Integer
        Try
            index = taskThread.LogNewTaskItem(Localisation.GetTranslation("Main.msg.Qlflt", "Querying last.fm for loved tracks"))
            Dim changedFiles As List(Of MediaFile) = WebServices.LastFm.SynchroniseLovedTracks(WebServices.LastFm.Username)
            If changedFiles.Count > 0 Then UpdateNowPlayingList(changedFiles)
            ' The changed files reach OnSyncLovedTracksCompleted through the task's Parameters.
            taskThread.Parameters = changedFiles
            taskThread.LogTaskStatus(index, TaskManager.TaskItemStatus.Completed, True)
        Catch ex As ThreadAbortException
        Catch ex As Exception
            ErrorHandler.LogError(ex)
            taskThread.LogTaskException(index, ex)
        End Try
    End Sub
    Private Shared Sub OnSyncLovedTracksCompleted(ByVal sender As TaskManager.TaskThread, ByVal normalCompletion As Boolean)
        Try
            ' Passes sender.Parameters, which holds the changed files after a successful run, and
            ' then clears the handler.
            completedHandler(sender.Parameters)
        Finally
            completedHandler = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Files with an empty RatingLoveBan go to PlayManager.SkipRemove and those with "B" go to
    ''' SkipAdd, while other values are ignored. Both calls go through MusicBeeApplication.Invoke,
    ''' which is skipped when both lists are empty.
    ''' </summary>
    Public Shared Sub UpdateNowPlayingList(ByVal changedFiles As List(Of MediaFile))
        Dim loveFiles As List(Of Url) = New List(Of Url)
        Dim unloveFiles As List(Of Url) = New List(Of Url)
        For Each changedFile As MediaFile In changedFiles
            If changedFile(TagCode.RatingLoveBan).Length = 0 Then
                unloveFiles.Add(changedFile.Url)
            ElseIf changedFile(TagCode.RatingLoveBan) = "B" Then
                loveFiles.Add(changedFile.Url)
            End If
        Next changedFile
        If loveFiles.Count > 0 OrElse unloveFiles.Count > 0 Then
            MusicBeeApplication.Invoke(Sub()
                                           If loveFiles.Count > 0 Then PlayManager.SkipAdd(loveFiles)
                                           If unloveFiles.Count > 0 Then PlayManager.SkipRemove(unloveFiles)
                                       End Sub)
        End If
    End Sub

End Class
End Namespace
