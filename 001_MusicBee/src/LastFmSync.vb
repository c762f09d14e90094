' Runs last.fm play count and loved track syncs as background tasks, and merges downloaded play
' records into the library. Each Start method cancels the task stored in taskId, saves the
' caller's callback in a shared field and hands a query function and a completion handler to
' BackgroundRunner. The completion handler passes the results to that callback and then clears the
' shared fields. Play records are counted per normalized artist, title and album key, and each
' matching library audio track has its play count and last played date overwritten when they
' differ. Both kinds of sync share completionCallback and taskId, so starting one cancels
' whichever task was started last.
Imports System.Text
Imports System.Threading
Imports MusicBee.Media

Friend NotInheritable Class LastFmSync

#Region "Query last.fm for playcounts"

    Private Shared lastError As Exception
    ''' <summary>
    ''' Created by QueryPlayCounts and filled by MergePlayCounts only when collectChanged is True.
    ''' It is read and then set to Nothing by OnPlayCountSyncCompleted.
    ''' </summary>
    Private Shared changedTracks As List(Of MediaFile)
    Private Shared lovedTracks As List(Of MediaFile)
    Private Shared completionCallback As ParameterizedThreadStart
    ''' <summary>
    ''' Zero until the first start. It keeps the last id after completion, so each later start
    ''' passes that id to ajwj.
    ''' </summary>
    Private Shared taskId As Int32 = 0

    Public Shared Function PlayCountCacheExists() As Boolean
        Return FileServices.FileServices.FileService.ypv(TempFiles.ResolveFile(AppEnvironment.adin, "LastFmPlayCountCache.dat"))
    End Function

    Public Shared Sub StartPlayCountSync(ByVal callback As ParameterizedThreadStart)
        If taskId <> 0 Then BackgroundRunner.ajwj(taskId)

        completionCallback = callback
        lastError = Nothing
        ' QueryPlayCounts does the work, and its Boolean result becomes the succeeded argument of
        ' OnPlayCountSyncCompleted.
        taskId = BackgroundRunner.ajwh(New FilterHandler(AddressOf QueryPlayCounts), Nothing,
        New BoolChangedHandler(AddressOf OnPlayCountSyncCompleted), Nothing, Nothing, False, Program.GetActiveForm(), Nothing)
    End Sub

    Private Shared Function QueryPlayCounts(ByVal state As Object) As Boolean
        changedTracks = New List(Of MediaFile)
        Try
            BackgroundRunner.ajwm(Localiser.GetText("Main.msg.Qlftpcd", "Querying last.fm for track play count data"))
            ' The page progress handler is attached only while fea runs. The Finally block
            ' detaches it even when the download throws.
            ArtSearchService.MetadataLookup.fdq(New ArtSearchService.MetadataLookup.mx(AddressOf OnPageProgress))
            Dim playCounts As List(Of UnixTime)
            Try
                playCounts = ArtSearchService.MetadataLookup.fea()
            Finally
                ArtSearchService.MetadataLookup.fdr(New ArtSearchService.MetadataLookup.mx(AddressOf OnPageProgress))
            End Try
            BackgroundRunner.ajwm(Localiser.GetText("Main.msg.Supc", "Saving updated play counts"))
            ' The background sync both collects changed tracks for the callback and resets tracks
            ' whose album does not match.
            MergePlayCounts(playCounts, True, True)
            Return True
        Catch ex As ThreadAbortException
        Catch ex As Exception
            ErrorLog.WriteExceptionToLog(ex)
            ' Kept so the completion handler can hand the failure to the callback.
            lastError = ex
            Return False
        End Try
    End Function

    Private Shared Sub OnPageProgress(ByVal page As Int32, ByVal pageCount As Int32)
        BackgroundRunner.ajwn(String.Format(Localiser.GetText("Main.msg.Rpo", "Retrieving page {0} of {1}..."), page.ToString, pageCount.ToString))
    End Sub

    Public Shared Function MergeStoredPlayCounts() As Boolean
        ' hasNewItems is the negation of the same ypv check that PlayCountCacheExists uses,
        ' applied to the fdz() path. It decides whether unmatched tracks are reset.
        Dim hasNewItems = Not FileServices.FileServices.FileService.ypv(ArtSearchService.MetadataLookup.fdz())
        Return MergePlayCounts(ArtSearchService.MetadataLookup.fea(), False, hasNewItems)
    End Function

    Private Shared Function MergePlayCounts(playCounts As List(Of UnixTime), collectChanged As Boolean, resetUnmatched As Boolean) As Boolean
        Dim changed As Boolean = False
        ' Keys are compared ignoring case, and the capacity is the record count.
        Dim entries As New Dictionary(Of String, PlayCountEntry)(playCounts.Count, StringComparer.OrdinalIgnoreCase)
        Dim keyBuilder As New StringBuilder(256)
        Dim artistTitleKey As String
        Dim checkExcludedFolders As Boolean
        ' Each record counts as one play. For example, three records with the same key give one
        ' entry with PlayCount 3 and LastPlayed set to the newest of the three dates.
        For n As Int32 = 0 To playCounts.Count - 1
            Dim t = playCounts(n)
            keyBuilder.Length = 0
            keyBuilder.Append(TextUtilities.NormalizeForSort(t.Label))
            ' The zero character separates the parts, so "AB"+"C" and "A"+"BC" do not produce the
            ' same key.
            keyBuilder.Append(ChrW(0))
            keyBuilder.Append(TextUtilities.NormalizeForSort(t.Value))
            ' The artist and title key is taken before the album is appended. It is only needed
            ' when resetUnmatched is True.
            If resetUnmatched Then artistTitleKey = keyBuilder.ToString
            keyBuilder.Append(ChrW(0))
            keyBuilder.Append(TextUtilities.NormalizeForSort(t.Detail))
            Dim s = keyBuilder.ToString
            Dim q As PlayCountEntry
            If Not entries.TryGetValue(s, q) Then
                entries.Add(s, New PlayCountEntry(t))
            Else
                If t.ToDateTime() > q.LastPlayed Then q.LastPlayed = t.ToDateTime()
                q.PlayCount += 1US
            End If
            If resetUnmatched AndAlso Not entries.ContainsKey(artistTitleKey) Then entries.Add(artistTitleKey, Nothing)
        Next

        ' Excluded folders are honoured only on the stored merge path (collectChanged False). The
        ' background sync ignores them.
        checkExcludedFolders = AppSettings.WebLastFmSettings.ExcludeFolders.Count > 0 AndAlso Not collectChanged
        TrackLibrary.ForEachTrack(New TrackCollectionHandler(
            Sub(tracks As ICollection(Of MediaFile))
                For Each track As MediaFile In tracks
                    ' Only audio tracks whose duration value is above 30000 take part.
                    If track.HasAudioCategory() AndAlso track.GetDurationValue().afxg > 30000 Then
                        Dim entry As PlayCountEntry
                        If checkExcludedFolders Then
                            Dim excluded As Boolean = False
                            ' The folders are scanned from last to first, and the first folder
                            ' that contains the track excludes it.
                            For folderIndex As Integer = AppSettings.WebLastFmSettings.ExcludeFolders.Count - 1 To 0 Step -1
                                If AppSettings.WebLastFmSettings.ExcludeFolders(folderIndex).IsUnderPathString(track.Path) Then
                                    excluded = True
                                    Exit For
                                End If
                            Next
                            If excluded Then Continue For
                        End If
                        keyBuilder.Length = 0
                        keyBuilder.Append(TextUtilities.NormalizeForSort(track.GetTagValue(TagCode.Artist)))
                        keyBuilder.Append(ChrW(0))
                        keyBuilder.Append(TextUtilities.NormalizeForSort(track.GetTagValue(TagCode.Title)))
                        If resetUnmatched Then artistTitleKey = keyBuilder.ToString
                        keyBuilder.Append(ChrW(0))
                        keyBuilder.Append(TextUtilities.NormalizeForSort(track.GetTagValue(TagCode.Album)))
                        If entries.TryGetValue(keyBuilder.ToString, entry) Then
                            ' 36000000000 ticks is one hour. Integer division means the last.fm
                            ' date must be at least two whole hours newer: 2h30m later gives 2 and
                            ' triggers an update, while 1h59m gives 1 and does not. An older
                            ' last.fm date gives a negative value, so only a count difference
                            ' triggers the update.
                            If track.aedr <> entry.PlayCount OrElse (entry.LastPlayed.Ticks - track.aeds.Ticks) \ 36000000000L > 1L Then
                                changed = True
                                ' The date only ever moves forward, but the count is copied even
                                ' when it is lower than the track's current count.
                                If (entry.LastPlayed.Ticks - track.aeds.Ticks) \ 36000000000L > 1L Then
                                    track.aeds = entry.LastPlayed
                                End If
                                track.aedr = entry.PlayCount
                                ActivityLog.RecordTrack(track)
                                If collectChanged Then
                                    changedTracks.Add(track)
                                End If
                                TrackLibrary.SyncCueFields(track)
                            End If
                        ElseIf resetUnmatched AndAlso track.aedr > 0 AndAlso entries.ContainsKey(artistTitleKey) Then
                            ' The track has plays but no full-key match, and its artist and title
                            ' appear on last.fm under another album. For example, an album "X" in
                            ' the library against "Y" on last.fm has its count set to 0 and its
                            ' date cleared.
                            changed = True
                            track.aeds = Date.MinValue
                            track.aedr = 0
                            If collectChanged Then
                                changedTracks.Add(track)
                            End If
                            TrackLibrary.SyncCueFields(track)
                        End If
                    End If
                Next
            End Sub))
        Return changed
    End Function

    Private Shared Sub OnPlayCountSyncCompleted(ByVal state As Object, succeeded As Boolean)
        Try
            If completionCallback IsNot Nothing Then
                ' On failure, the callback gets an empty list plus lastError. On success it gets a
                ' copy of the list, because the Finally block clears changedTracks.
                If changedTracks Is Nothing OrElse Not succeeded Then
                    completionCallback.Invoke(New Object() {New List(Of MediaFile), lastError})
                Else
                    completionCallback.Invoke(New Object() {New List(Of MediaFile)(changedTracks), Nothing})
                End If
            End If
        Finally
            ' Runs even if the callback throws, so the next sync starts from clean state.
            changedTracks = Nothing
            completionCallback = Nothing
        End Try
    End Sub
#End Region

    Public Shared Sub StartLovedTracksSync(ByVal callback As ParameterizedThreadStart)
        If taskId <> 0 Then BackgroundRunner.ajwj(taskId)

        completionCallback = callback
        lastError = Nothing
        taskId = BackgroundRunner.ajwh(New FilterHandler(AddressOf QueryLovedTracks), Nothing,
        New BoolChangedHandler(AddressOf OnLovedTracksSyncCompleted), Nothing, Nothing, False, Program.GetActiveForm(), Nothing)
    End Sub

    ''' <summary>
    ''' Unlike QueryPlayCounts, this does not set lastError on failure, and the completion handler
    ''' does not report an error.
    ''' </summary>
    Private Shared Function QueryLovedTracks(ByVal state As Object) As Boolean
        Try
            BackgroundRunner.ajwm(Localiser.GetText("Main.msg.Qlflt", "Querying last.fm for loved tracks"))
            lovedTracks = ArtSearchService.ns.fje()

            If lovedTracks.Count > 0 Then
                ' The tracks from fje are passed to ApplyLoveRatings before the callback receives
                ' them.
                ApplyLoveRatings(lovedTracks)
            End If

            Return True
        Catch ex As ThreadAbortException
        Catch ex As Exception
            ErrorLog.WriteExceptionToLog(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sorts the given tracks into those with no love/ban tag and those tagged "B". Tracks with any
    ''' other value are left out.
    ''' </summary>
    Public Shared Sub ApplyLoveRatings(tracks As List(Of MediaFile))
        Dim bannedPaths As New List(Of FilePath2)
        Dim unratedPaths As New List(Of FilePath2)
        For Each track As MediaFile In tracks
            If Not track.HasTagValue(TagCode.RatingLoveBan) Then
                unratedPaths.Add(track.Path)
            ElseIf track.GetTagValue(TagCode.RatingLoveBan) = "B" Then
                bannedPaths.Add(track.Path)
            End If
        Next
        If bannedPaths.Count > 0 OrElse unratedPaths.Count > 0 Then
            ' The lists are captured by the lambda, and the UI call happens only when at least one
            ' list is non-empty.
            Program.InvokeOnUi(Sub()
                                   If bannedPaths.Count > 0 Then
                                       NowPlayingQueue.RemoveIndices(bannedPaths)
                                   End If
                                   If unratedPaths.Count > 0 Then
                                       NowPlayingQueue.RemoveOrdered(unratedPaths)
                                   End If
                               End Sub)
        End If
    End Sub

    Private Shared Sub OnLovedTracksSyncCompleted(ByVal state As Object, succeeded As Boolean)
        Try
            ' The callback gets the list itself. It is Nothing if fje threw. Unlike
            ' OnPlayCountSyncCompleted, there is no Nothing check on completionCallback.
            completionCallback.Invoke(lovedTracks)
        Finally
            lovedTracks = Nothing
            completionCallback = Nothing
        End Try
    End Sub

#Region "Inline types"
    ''' <summary>
    ''' One entry per normalized artist, title and album key. PlayCount is a UInt16, so it holds at
    ''' most 65535.
    ''' </summary>
    Private NotInheritable Class PlayCountEntry
        Public Artist As String
        Public Title As String
        Public Album As String
        Public LastPlayed As Date
        Public PlayCount As UInt16
        Public Sub New(t As UnixTime)
            Artist = t.Label
            Title = t.Value
            Album = t.Detail
            LastPlayed = t.ToDateTime()
            PlayCount = 1US
        End Sub
    End Class
#End Region

End Class
