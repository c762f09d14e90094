' Chooses the next track for an automatic DJ mode. SetConfiguration copies the AutoDj settings,
' builds the candidate list through GetSourceFiles and hands it to a PlayingListManager. It also
' keeps a parallel list of artist hashes when similarity matching is on. GetNextFile either takes
' the manager's next shuffled track or picks a library track whose artist or title is similar to a
' seed, then applies the minimum artist gap. Refresh rebuilds the candidates when a tag change
' affects the filter, and SetSeed changes the seed and bumps a version counter so a GetNextFile
' call already running does not overwrite the new state.
Imports System.Windows.Forms
Imports MusicBee.DB
Imports MusicBee.Settings

Namespace Media
    Friend Class AutoDjPlayManager
        Public Event AutoDjStarting()
        Public Event AutoDjStopped()

        Public SourceRadioStation As MediaFile = Nothing
        Private source As FileSources
        ''' <summary>
        ''' Library filter source codes, filled only when the configured source is negative, meaning
        ''' "use these library filters".
        ''' </summary>
        Private sourceLibraryFilters As New List(Of Integer)()
        ''' <summary>
        ''' Boundary in playingListManager.SourceFiles: entries before this index have not been
        ''' picked by the similar-artist search yet, and entries from it onward have been moved to
        ''' the end after being picked.
        ''' </summary>
        Private remainingFileCount As Integer
        Private playlistUrl As Url
        Private folders As List(Of FolderLocation)
        Private playingListManager As PlayingListManager
        Private minimumArtistGap As Integer
        Private similarityRestrction As AutoDjSimilarityType
        Private minimumSimilarityRating As Integer
        Private similarityDriftMode As AutoDjSimilarityDriftMode
        ''' <summary>
        ''' Incremented by SetSeed whenever a seed changes; GetNextFile compares it before writing
        ''' its working copies back, so a seed change made during that call wins.
        ''' </summary>
        Private cacheVersion As Integer = 0
        Private cachedSimilarArtistSeed As String
        Private cachedSimilarTrackSeed As String
        Private cachedSimilarArtists As List(Of String) = Nothing
        Private cachedSimilarTracks As List(Of MediaFile) = Nothing
        Private cachedStreamTracks As List(Of MediaFile) = Nothing
        Private cachedXboxTracks As List(Of KeyValuePair(Of Byte, String)()) = Nothing
        Private xboxRequestPage As Integer = 0
        Private xboxLastRequestTime As Long = 0L
        ''' <summary>
        ''' Hash of each source file's comparable artist string, kept at the same index as
        ''' playingListManager.SourceFiles; Nothing when similarity matching is off.
        ''' </summary>
        Private sourceFileArtistHashValue As List(Of Integer) = Nothing
        Private filter As Query = Nothing
        Private sourceTrackUrls As HashSet(Of Url) = Nothing
        Private cachedMusicIpTracks As List(Of MediaFile) = Nothing
        ''' <summary>
        ''' Artists in play order, each kept once with the most recent last; used for the artist gap
        ''' and as fallback seeds.
        ''' </summary>
        Private recentArtistHistory As New List(Of String)()
        Private recentTrackHistory As New List(Of MediaFile)()
        Private Shared ReadOnly randomGenerator As New Random()

        Public Sub SetConfiguration(ByVal seedTrack As MediaFile)
            Me.SourceRadioStation = Nothing
            Me.source = PlayerSettings.AutoDj.FileSource

            ' Cleared on every call so filters from an earlier configuration cannot leak into a
            ' non-filter source.
            Me.sourceLibraryFilters.Clear()
            If PlayerSettings.AutoDj.FileSource < 0 Then
                Me.sourceLibraryFilters.AddRange(PlayerSettings.AutoDj.SourceLibraryFilters)
            End If

            Me.playlistUrl = PlayerSettings.AutoDj.SourcePlaylistUrl
            Me.folders = PlayerSettings.AutoDj.SourceFolders

            ' With a gap of 0 the gap loops in GetNextFile and FindLocalFileWithSimilarArtist run
            ' zero times, so same-artist runs are allowed.
            If PlayerSettings.AutoDj.ShuffleMode = ShuffleMode.SameArtist Then
                Me.minimumArtistGap = 0
            Else
                Me.minimumArtistGap = PlayerSettings.AutoDj.MinimumArtistGap
            End If

            Me.similarityRestrction = If(PlayerSettings.AutoDj.SimilarityEnabled, PlayerSettings.AutoDj.SimilarityType, AutoDjSimilarityType.None)
            Me.similarityDriftMode = AutoDjSimilarityDriftMode.UseLastPlayedTrack
            ' Stored as a whole percentage, e.g. a setting of 0.35 becomes 35; GetSimilarArtists
            ' divides it back by 100.
            Me.minimumSimilarityRating = CInt(PlayerSettings.AutoDj.MinimumSimilarityRating * 100)

            Me.filter = PlayerSettings.AutoDj.AppliedFilter

            Me.cachedStreamTracks = Nothing
            Me.cachedXboxTracks = Nothing
            Me.xboxRequestPage = 0
            Me.sourceTrackUrls = Nothing
            Me.cachedMusicIpTracks = Nothing
            Me.recentTrackHistory.Clear()
            Me.recentArtistHistory.Clear()

            ' Must run before GetSourceFiles and the manager creation so the seed fields are set
            ' for the first GetNextFile call.
            Me.SetSeed(seedTrack)
            Dim sourceFiles = Me.GetSourceFiles()
            Me.remainingFileCount = sourceFiles.Count

            ' Repeat mode All keeps the manager supplying tracks indefinitely; the ShuffleBy
            ' setting is only honoured in Random shuffle mode, otherwise tracks are shuffled
            ' individually.
            Me.playingListManager = New PlayingListManager(sourceFiles, True, PlayerSettings.AutoDj.ShuffleMode, PlayerSettings.AutoDj.SameArtistBias, If(PlayerSettings.AutoDj.ShuffleMode = ShuffleMode.Random, PlayerSettings.AutoDj.ShuffleBy, ShuffleByMode.Track), RepeatMode.All)
            If Me.similarityRestrction = AutoDjSimilarityType.None Then
                Me.sourceFileArtistHashValue = Nothing
            Else
                ' Built in the same order as sourceFiles so index j of this list describes
                ' SourceFiles(j); FindLocalFileWithSimilarArtist relies on that alignment.
                Me.sourceFileArtistHashValue = New List(Of Integer)()
                For Each file In sourceFiles
                    Me.sourceFileArtistHashValue.Add(StringComparer.Ordinal.GetHashCode(StringHelper.GetSimilarComparableString(file(TagCode.Artist))))
                Next
            End If
        End Sub

        ''' <summary>
        ''' Compares the new artist and title with the cached ones case-insensitively; a missing
        ''' track or empty tag counts as Nothing. Only a changed value resets its cache and history.
        ''' </summary>
        Public Sub SetSeed(ByVal seedTrack As MediaFile)
            Dim isModified As Boolean = False

            Dim similarArtistSeed As String = If(seedTrack Is Nothing OrElse seedTrack(TagCode.Artist).Length = 0, Nothing, seedTrack(TagCode.Artist))
            If String.Compare(similarArtistSeed, Me.cachedSimilarArtistSeed, StringComparison.OrdinalIgnoreCase) <> 0 Then
                isModified = True
                Me.cachedSimilarArtistSeed = similarArtistSeed
                ' The new seed artist becomes the only history entry, so GetNextFile has nothing
                ' earlier to fall back to until more tracks are played.
                Me.recentArtistHistory.Clear()
                If Not String.IsNullOrEmpty(similarArtistSeed) Then
                    Me.recentArtistHistory.Add(similarArtistSeed)
                End If

                Me.cachedSimilarArtists = Nothing
                Me.cachedStreamTracks = Nothing
            End If

            Dim similarTrackSeed As String = If(seedTrack Is Nothing OrElse seedTrack(TagCode.Title).Length = 0, Nothing, seedTrack(TagCode.Title))
            If String.Compare(similarTrackSeed, Me.cachedSimilarTrackSeed, StringComparison.OrdinalIgnoreCase) <> 0 Then
                isModified = True
                Me.cachedSimilarTrackSeed = similarTrackSeed
                Me.recentTrackHistory.Clear()

                Me.cachedSimilarTracks = Nothing
            End If

            If isModified Then
                ' Signals any GetNextFile call that took its snapshot before this point to discard
                ' its results.
                Me.cacheVersion += 1
            End If
        End Sub

        ''' <summary>
        ''' Builds the candidate track list for the configured source, applies the optional query
        ''' filter, expands virtual cue-sheet entries into their split tracks, and drops tracks
        ''' marked skip-when-shuffling, banned or unticked. Any failure while gathering yields an
        ''' empty list rather than an exception.
        ''' </summary>
        Private Function GetSourceFiles() As List(Of MediaFile)
            Dim sourceFiles As List(Of MediaFile) = Nothing
            Try
                Select Case Me.source
                    Case FileSources.Playlist
                        Dim playlist = Library.Playlists.GetPlaylist(Me.playlistUrl)
                        If playlist Is Nothing Then
                            sourceFiles = New List(Of MediaFile)()
                        Else
                            sourceFiles = playlist.GetFiles(SortOrder.None)
                        End If
                    Case FileSources.Folder
                        sourceFiles = New List(Of MediaFile)()
                        For Each folderLoc In Me.folders
                            If StorageManager.FolderExists(folderLoc) Then
                                sourceFiles.AddRange(New FolderInfo(folderLoc).GetFiles(True))
                            End If
                        Next
                    Case Else
                        ' Positive values are combined flags: for example MusicLibrary plus
                        ' Podcasts returns the music library with podcasts appended. Zero and
                        ' negative values fall to the library-filter branch.
                        If Me.source > 0 Then
                            If Me.source And FileSources.MusicLibrary Then
                                sourceFiles = Library.GetFiles(MediaCategory.Music, False)
                            Else
                                sourceFiles = New List(Of MediaFile)()
                            End If

                            If Me.source And FileSources.Inbox Then
                                sourceFiles.AddRange(Library.GetFiles(MediaCategory.Inbox, False))
                            End If

                            If Me.source And FileSources.Podcasts Then
                                sourceFiles.AddRange(Library.GetFiles(MediaCategory.Podcast, False))
                            End If
                        Else
                            ' Union of every active library filter selected in
                            ' sourceLibraryFilters, deduplicated by unique identifier so a track
                            ' matched by two filters appears once.
                            sourceFiles = New List(Of MediaFile)()
                            Dim fileIdLookup As New HashSet(Of Long)()

                            Dim hasEnabledFilter As Boolean = False
                            For Each libraryFilter In LibraryFilterManager.ActiveFilters
                                If Me.sourceLibraryFilters.Contains(LibraryFilterManager.GetFilterSourceCode(libraryFilter.Name)) Then
                                    hasEnabledFilter = True

                                    For Each file In Library.GetMusicFiles(libraryFilter, False)
                                        If fileIdLookup.Add(file.UniqueIdentifier) Then
                                            sourceFiles.Add(file)
                                        End If
                                    Next
                                End If
                            Next

                            ' No selected filter is active, as always happens for a source of 0
                            ' because sourceLibraryFilters stays empty, so the whole music library
                            ' is used.
                            If Not hasEnabledFilter Then
                                sourceFiles = Library.GetFiles(MediaCategory.Music, False)
                            End If
                        End If
                End Select

                If Me.filter IsNot Nothing Then
                    sourceFiles = FileManager.GetFiles(Me.filter, sourceFiles)
                End If

                ' Walks backwards so the split tracks inserted at i are not revisited and the
                ' indices still to be checked do not shift.
                For i = sourceFiles.Count - 1 To 0 Step -1
                    If sourceFiles(i).IsVirtualFile Then
                        Dim splitFile = sourceFiles(i)
                        sourceFiles.RemoveAt(i)
                        sourceFiles.InsertRange(i, CueSheetManager.GetSplitFiles(splitFile))
                    End If
                Next
            Catch
                sourceFiles = New List(Of MediaFile)()
            End Try

            ' Runs outside the Try so the exclusions also apply to the empty fallback list.
            For i = sourceFiles.Count - 1 To 0 Step -1
                Dim file = sourceFiles(i)
                If file.TagHasValue(TagCode.SkipWhenShuffling) OrElse file(TagCode.RatingLoveBan) = "B" OrElse Not file.IsTicked Then
                    sourceFiles.RemoveAt(i)
                End If
            Next

            Return sourceFiles
        End Function

        ''' <summary>
        ''' Reloads the candidates when the changed tag can alter the applied filter or the smart
        ''' playlist source. Tracks already picked keep their place after the remaining ones, and
        ''' the artist hash list is rebuilt to match the new order.
        ''' </summary>
        Public Sub Refresh(ByVal conditionalDependentTag As TagCode)
            Dim conditionalDependent As Boolean
            If Me.filter Is Nothing Then
                conditionalDependent = False
            Else
                conditionalDependent = Me.filter.IsConditionalDependency(conditionalDependentTag)
            End If

            ' Only .xautopf playlists are treated as smart playlists whose contents depend on tag
            ' conditions.
            If Not conditionalDependent AndAlso Me.source = FileSources.Playlist AndAlso String.Compare(Me.playlistUrl.FilenameExtension, ".xautopf", StringComparison.OrdinalIgnoreCase) = 0 Then
                Dim playlist = Library.Playlists.GetPlaylist(Me.playlistUrl)
                conditionalDependent = playlist IsNot Nothing AndAlso DirectCast(playlist, SmartPlaylist).IsConditionalDependency(conditionalDependentTag)
            End If

            If conditionalDependent Then
                Try
                    Dim oldQueue As List(Of MediaFile) = Me.playingListManager.SourceFiles
                    Dim playedFileIds As New HashSet(Of Integer)()
                    ' Entries from remainingFileCount to the end are the ones already moved there
                    ' by FindLocalFileWithSimilarArtist.
                    For i = Me.remainingFileCount To oldQueue.Count - 1
                        playedFileIds.Add(oldQueue(i).FileId)
                    Next

                    Library.Playlists.InvalidateLookupCache()
                    Dim sourceFiles = Me.GetSourceFiles()

                    Me.remainingFileCount = sourceFiles.Count
                    If playedFileIds.Count = 0 Then
                        Me.playingListManager.ResetAutoDjSourceFiles(sourceFiles)
                    Else
                        ' Unpicked files fill the array from the front and previously picked ones
                        ' from the back. For example, sources A,B,C,D with B picked give A,C,D,B
                        ' and remainingFileCount 3.
                        Dim remainingFiles(Me.remainingFileCount - 1) As MediaFile
                        Dim playedFileIndex As Integer = 0
                        For i = 0 To sourceFiles.Count - 1
                            If playedFileIds.Contains(sourceFiles(i).FileId) Then
                                Me.remainingFileCount -= 1
                                remainingFiles(Me.remainingFileCount) = sourceFiles(i)
                            Else
                                remainingFiles(playedFileIndex) = sourceFiles(i)
                                playedFileIndex += 1
                            End If
                        Next
                        ' Reassigned so the hash rebuild below walks the reordered list and stays
                        ' index-aligned with the manager's files.
                        sourceFiles = New List(Of MediaFile)(remainingFiles)
                        Me.playingListManager.ResetAutoDjSourceFiles(remainingFiles)
                    End If

                    If Me.sourceFileArtistHashValue IsNot Nothing Then
                        Me.sourceFileArtistHashValue = New List(Of Integer)()
                        For Each file In sourceFiles
                            Me.sourceFileArtistHashValue.Add(StringComparer.Ordinal.GetHashCode(StringHelper.GetSimilarComparableString(file(TagCode.Artist))))
                        Next
                    End If
                Catch
                End Try
            End If
        End Sub

        ''' <summary>
        ''' True until SetConfiguration has created the playing list manager.
        ''' </summary>
        Public ReadOnly Property IsRadioDj() As Boolean
            Get
                Return Me.playingListManager Is Nothing
            End Get
        End Property

        ''' <summary>
        ''' Returns the next track, or Nothing when the similarity search runs out of seeds, three
        ''' errors occur, or the source yields nothing. It retries while the choice breaks the
        ''' artist gap, fails, or is not playable.
        ''' </summary>
        Public Function GetNextFile() As MediaFile
            Dim nextFile As MediaFile = Nothing
            Dim errorCount As Integer = 0
            Dim sameArtistFile As Boolean
            Dim sameArtistCount As Integer = 0

            'thread safety
            Dim threadCacheVersion = Me.cacheVersion
            ' Works on local copies and writes them back in Finally only if cacheVersion is
            ' unchanged. The artist history is copied, while the track history local refers to the
            ' same list as the field.
            Dim threadCachedSimilarArtistSeed = Me.cachedSimilarArtistSeed
            Dim threadCachedSimilarArtists = Me.cachedSimilarArtists
            Dim threadRecentArtistHistory = New List(Of String)(Me.recentArtistHistory)
            Dim threadRecentArtistHistoryTail = threadRecentArtistHistory.Count - 1
            Dim threadCachedSimilarTrackSeed = Me.cachedSimilarTrackSeed
            Dim threadRecentTrackHistory = Me.recentTrackHistory
            Dim threadRecentTrackHistoryTail = threadRecentTrackHistory.Count - 1
            Dim threadCachedSimilarTracks = Me.cachedSimilarTracks
            Dim threadCachedStreamTracks = Me.cachedStreamTracks

            Do
                sameArtistFile = False
                Try
                    Select Case Me.similarityRestrction
                        Case AutoDjSimilarityType.Artist
                            ' With no seed the manager's pick is played, and its artist becomes
                            ' the seed for the next call through the Finally write-back.
                            If threadCachedSimilarArtistSeed Is Nothing Then
                                nextFile = Me.playingListManager.GetNextFile()
                                If nextFile.TagHasValue(TagCode.Artist) Then
                                    threadCachedSimilarArtistSeed = nextFile(TagCode.Artist)
                                End If
                            Else
                                Do
                                    If threadCachedSimilarArtists Is Nothing Then
                                        threadCachedSimilarArtists = Me.GetSimilarArtists(threadCachedSimilarArtistSeed, Me.minimumSimilarityRating)
                                    End If

                                    nextFile = Me.FindLocalFileWithSimilarArtist(threadCachedSimilarArtists)
                                    If nextFile IsNot Nothing Then
                                        Exit Do
                                    End If

                                    ' No playable match for this seed, so step back through the
                                    ' history. With history X,Y,Z the next seeds are Y, then X,
                                    ' then Nothing is returned.
                                    threadCachedSimilarArtists = Nothing
                                    If threadRecentArtistHistoryTail <= 0 Then
                                        Return Nothing
                                    End If

                                    threadRecentArtistHistoryTail -= 1
                                    threadCachedSimilarArtistSeed = threadRecentArtistHistory(threadRecentArtistHistoryTail)
                                Loop
                            End If
                        Case AutoDjSimilarityType.Track
                            ' Track similarity needs both an artist and a title seed; if either is
                            ' missing, a plain shuffled pick supplies them.
                            If threadCachedSimilarArtistSeed Is Nothing OrElse threadCachedSimilarTrackSeed Is Nothing Then
                                nextFile = Me.playingListManager.GetNextFile()
                                If nextFile.TagHasValue(TagCode.Artist) AndAlso nextFile.TagHasValue(TagCode.Title) Then
                                    threadCachedSimilarTrackSeed = nextFile(TagCode.Title)
                                    threadCachedSimilarArtistSeed = nextFile(TagCode.Artist)
                                End If
                            Else
                                Do
                                    If threadCachedSimilarTracks Is Nothing Then
                                        threadCachedSimilarTracks = Me.GetSimilarTracks(threadCachedSimilarArtistSeed, threadCachedSimilarTrackSeed, Me.minimumSimilarityRating)
                                    End If

                                    nextFile = Me.FindLocalFileWithSimilarTrack(threadCachedSimilarTracks)
                                    If nextFile IsNot Nothing Then
                                        Me.recentTrackHistory.Add(nextFile)
                                        Exit Do
                                    End If

                                    threadCachedSimilarTracks = Nothing
                                    If threadRecentTrackHistoryTail <= 0 Then
                                        Return Nothing
                                    End If

                                    threadRecentTrackHistoryTail -= 1
                                    threadCachedSimilarTrackSeed = threadRecentTrackHistory(threadRecentTrackHistoryTail)(TagCode.Title)
                                    threadCachedSimilarArtistSeed = threadRecentTrackHistory(threadRecentTrackHistoryTail)(TagCode.Artist)
                                Loop
                            End If
                        Case Else
                            nextFile = Me.playingListManager.GetNextFile()
                    End Select

                    If nextFile Is Nothing Then
                        Return Nothing
                    End If

                    If nextFile.TagHasValue(TagCode.Artist) Then
                        Dim nextFileArtist = nextFile(TagCode.Artist)
                        If Not nextFile.TagHasValue(TagCode.KeepTracksInSequence) Then
                            ' Compares the artist with the last minimumArtistGap history entries;
                            ' tracks marked to stay in sequence skip this check.
                            For i = 1 To Me.minimumArtistGap
                                If threadRecentArtistHistory.Count - i < 0 Then
                                    Exit For
                                End If

                                If String.Compare(nextFileArtist, threadRecentArtistHistory(threadRecentArtistHistory.Count - i), StringComparison.OrdinalIgnoreCase) = 0 Then
                                    'skip track
                                    sameArtistCount += 1
                                    ' After 16 rejections the For loop exits with sameArtistFile
                                    ' still False, so the track is accepted rather than looping
                                    ' indefinitely.
                                    If sameArtistCount >= 16 Then
                                        Exit For
                                    End If
                                    sameArtistFile = True
                                    ' Continue Do still runs Finally, then the loop condition sees
                                    ' sameArtistFile and picks again.
                                    Continue Do
                                End If
                            Next
                        End If

                        ' Removes every earlier occurrence case-insensitively before appending, so
                        ' each artist appears once and the latest is last.
                        For i = threadRecentArtistHistory.Count - 1 To 0 Step -1
                            If String.Compare(threadRecentArtistHistory(i), nextFileArtist, StringComparison.OrdinalIgnoreCase) = 0 Then
                                threadRecentArtistHistory.RemoveAt(i)
                            End If
                        Next
                        threadRecentArtistHistory.Add(nextFileArtist)
                    End If
                Catch ex As Threading.ThreadAbortException
                Catch ex As RadioInitException
                    ' Radio initialisation failures are passed to the caller instead of being
                    ' retried.
                    Throw
                Catch ex As Exception
                    'catch unhandled exceptions while choosing the next file or querying similar artists and tracks
                    errorCount += 1
                    If errorCount = 3 Then
                        Return Nothing
                    End If
                    ' Forces another attempt, and because OrElse short-circuits, IsPlayable is not
                    ' evaluated on a nextFile that may be Nothing after the error.
                    sameArtistFile = True
                    Continue Do
                Finally
                    'thread safety
                    If threadCacheVersion = Me.cacheVersion Then
                        Me.cachedSimilarArtistSeed = threadCachedSimilarArtistSeed
                        Me.cachedSimilarArtists = threadCachedSimilarArtists
                        Me.recentArtistHistory = New List(Of String)(threadRecentArtistHistory)
                        Me.cachedSimilarTracks = threadCachedSimilarTracks
                        Me.cachedSimilarTrackSeed = threadCachedSimilarTrackSeed
                        Me.recentTrackHistory = threadRecentTrackHistory
                        Me.cachedStreamTracks = threadCachedStreamTracks
                    End If
                End Try
            Loop While sameArtistFile OrElse Not nextFile.IsPlayable

            Return nextFile
        End Function

        ''' <summary>
        ''' Returns a new list because FindLocalFileWithSimilarArtist reorders and removes entries
        ''' from it; the rating is converted back to a fraction, e.g. 35 becomes 0.35.
        ''' </summary>
        Private Function GetSimilarArtists(ByVal artist As String, ByVal minimumSimilarityRating As Integer) As List(Of String)
            Return New List(Of String)(ArtistManager.Recommendations.GetSimilarArtists(artist, minimumSimilarityRating / 100))
        End Function

        Private Function GetSimilarTracks(ByVal artist As String, ByVal trackTitle As String, ByVal minimumSimilarityRating As Integer) As List(Of MediaFile)
            Return GetSimilarTracks(Me.playingListManager.SourceFiles, artist, trackTitle, minimumSimilarityRating)
        End Function

        ''' <summary>
        ''' Maps similar-track results to local files. A result counts when its weight is at least
        ''' the given rating, compared without scaling, and its comparable name matches a local
        ''' title-and-artist key. The local lookup is built only once a qualifying result appears,
        ''' and any error returns the matches found so far.
        ''' </summary>
        Public Shared Function GetSimilarTracks(ByVal sourceFiles As List(Of MediaFile), ByVal artist As String, ByVal trackTitle As String, ByVal minimumSimilarityRating As Integer) As List(Of MediaFile)
            Dim similarTracks As New List(Of MediaFile)()

            Try
                Dim libraryItemLookup As Dictionary(Of String, MediaFile) = Nothing
                For Each weightedtrack In WebServices.MetadataQuery.GetSimilarTracks(artist, trackTitle)
                    If weightedtrack.Weight >= minimumSimilarityRating Then
                        If libraryItemLookup Is Nothing Then
                            libraryItemLookup = New Dictionary(Of String, MediaFile)(StringComparer.OrdinalIgnoreCase)
                            Dim titleAndArtist As New Text.StringBuilder(256)
                            For Each sourceFile In sourceFiles
                                titleAndArtist.Length = 0
                                titleAndArtist.Append(sourceFile(TagCode.Title))
                                ' A null character separates title and artist so the two parts
                                ' cannot run together into a different key.
                                titleAndArtist.Append(ControlChars.NullChar)
                                titleAndArtist.Append(sourceFile(TagCode.Artist))

                                Dim titleAndArtistKey As String = StringHelper.GetSimilarComparableString(titleAndArtist.ToString())

                                Dim existingItem As MediaFile = Nothing
                                If Not libraryItemLookup.TryGetValue(titleAndArtistKey, existingItem) Then
                                    libraryItemLookup.Add(titleAndArtistKey, sourceFile)
                                ElseIf File.CompareFileQuality(sourceFile, existingItem) > 0 Then
                                    libraryItemLookup(titleAndArtistKey) = sourceFile
                                End If
                            Next
                        End If

                        Dim similarFile As MediaFile = Nothing
                        If libraryItemLookup.TryGetValue(StringHelper.GetSimilarComparableString(weightedtrack.Name), similarFile) Then
                            similarTracks.Add(similarFile)
                        End If
                    End If
                Next
            Catch
            End Try

            Return similarTracks
        End Function

        ''' <summary>
        ''' Tries artists from the list until one has an unpicked local file outside the artist gap.
        ''' That file is moved to the end of the source lists, so it falls behind
        ''' remainingFileCount, and Nothing is returned if no artist qualifies.
        ''' </summary>
        Private Function FindLocalFileWithSimilarArtist(ByVal artistList As List(Of String)) As MediaFile
            For i = artistList.Count - 1 To 0 Step -1
                Dim sameArtistFile As Boolean = False

                'pick a gently weighted random artist in the list
                Dim internalIndex As Integer = randomGenerator.Next(CInt(randomGenerator.NextDouble() * randomGenerator.NextDouble() * i))
                Dim similarArtist = artistList(internalIndex)

                ' Checks against the shared history field, not GetNextFile's working copy.
                For j = 1 To Me.minimumArtistGap
                    If Me.recentArtistHistory.Count - j < 0 Then
                        Exit For
                    End If

                    If String.Compare(similarArtist, Me.recentArtistHistory(Me.recentArtistHistory.Count - j), StringComparison.OrdinalIgnoreCase) = 0 Then
                        sameArtistFile = True

                        'put this unplayed artist at the end of the list
                        artistList.RemoveAt(internalIndex)
                        artistList.Add(similarArtist)
                        Exit For
                    End If
                Next

                If sameArtistFile = False Then
                    Dim similarArtistHash = StringComparer.Ordinal.GetHashCode(StringHelper.GetSimilarComparableString(similarArtist))

                    Dim similarArtistFileIndexes As New List(Of Integer)()

                    'find all remaining tracks by this artist
                    For j = Me.remainingFileCount - 1 To 0 Step -1
                        If Me.sourceFileArtistHashValue(j) = similarArtistHash Then
                            similarArtistFileIndexes.Add(j)
                        End If
                    Next

                    'then remove it
                    artistList.RemoveAt(internalIndex)

                    If similarArtistFileIndexes.Count > 0 Then
                        'put this artist at the end of the list, in case it needs to be played again soon
                        artistList.Add(similarArtist)

                        'randomly pick one of the files by similar artist
                        Dim fileIndex = similarArtistFileIndexes(randomGenerator.Next(similarArtistFileIndexes.Count))
                        Dim nextFile = Me.playingListManager.SourceFiles(fileIndex)

                        'move it to the end of the list
                        Me.playingListManager.SourceFiles.RemoveAt(fileIndex)
                        Me.sourceFileArtistHashValue.RemoveAt(fileIndex)
                        Me.remainingFileCount -= 1
                        Me.playingListManager.SourceFiles.Add(nextFile)
                        Me.sourceFileArtistHashValue.Add(similarArtistHash)

                        Return nextFile
                    End If
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Picks from the similar tracks with the same weighting as the artist search. The chosen
        ''' track is moved to the end instead of being removed, so it can be picked again, and an
        ''' empty list returns Nothing.
        ''' </summary>
        Private Function FindLocalFileWithSimilarTrack(ByVal trackList As List(Of MediaFile)) As MediaFile
            If trackList.Count = 0 Then
                Return Nothing
            End If

            'pick a gently weighted random file in the list
            Dim internalIndex As Integer = randomGenerator.Next(CInt(randomGenerator.NextDouble() * randomGenerator.NextDouble() * trackList.Count))
            Dim similarFile = trackList(internalIndex)

            'put this unplayed track at the end of the list, in case it needs to be played again soon
            trackList.RemoveAt(internalIndex)
            trackList.Add(similarFile)

            Return similarFile
        End Function
    End Class
End Namespace
