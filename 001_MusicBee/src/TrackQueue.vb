' Keeps the play order for a list of tracks in either linear or shuffled mode, and stores every
' queue position as an index into Tracks. Linear play follows _playOrderPosition through Tracks,
' takes UpNext entries first and skips BannedIndices. Shuffled play walks _history via
' _shufflePosition, then NextIndices, then draws from _shuffleOrder, which RandomizeShuffle builds
' and _shuffleSequencePosition consumes. Changing shuffle or playback order goes through
' PrepareShufflePlayOrder, which rebuilds these lists. Because every list holds indices, each edit
' to Tracks shifts or remaps them in the same call, through RemapIndices, RemoveTrackAt or the
' insert methods.
Imports MusicBee.Media

Friend NotInheritable Class TrackQueue

#Region "Fields & Properties"

    ''' <summary>
    ''' The list that every index field below points into. SetTracks, ReplaceRange, MoveTracks and
    ''' RemoveTracks replace it with a fresh copy, while InsertTracksAfter, EnqueueTracks,
    ''' AppendTracks, SetCurrentTrack and RemoveTrackAt change it in place.
    ''' </summary>
    Public Tracks As List(Of MediaFile)
    ''' <summary>
    ''' Read only by the artist-walk branch of RandomizeShuffle, where the chance of switching
    ''' artist is (ShuffleBias + 1) / 2: -1 gives 0, 0 gives 0.5 and 1 gives 1.
    ''' PrepareShufflePlayOrder forces it to 0 for every order except SameArtist and
    ''' DifferentArtist.
    ''' </summary>
    Public ShuffleBias As Double = 0
    ''' <summary>
    ''' Chooses how GetLinkKey groups tracks and is also compared as a number. Zero means only
    ''' tracks carrying the KeepTracksInSequence tag are linked, and values of 15 or more select
    ''' custom tag Grouping - 15.
    ''' </summary>
    Public Grouping As TagGroup = TagGroup.Track
    ''' <summary>
    ''' When Grouping is nonzero and this is set, each linked group is emitted in random order
    ''' within itself; otherwise groups are emitted in ItemComparer order.
    ''' </summary>
    Public KeepGroupsTogether As Boolean = False
    ''' <summary>
    ''' Read by HasNext, by FindNextIndex to wrap to the start and by SelectNextIndex to rebuild the
    ''' shuffle once it runs out; several checks compare it with 0 rather than with a named member.
    ''' </summary>
    Public RepeatMode As RepeatMode = RepeatMode.None
    ''' <summary>
    ''' Track indices the user queued to play before the normal order. In shuffle mode each entry is
    ''' mirrored in _history just after the current entry, so edits here come paired with edits
    ''' there.
    ''' </summary>
    Public ReadOnly UpNext As New List(Of Integer)
    ''' <summary>
    ''' Track indices skipped by FindNextIndex, FindPreviousIndex, PickRandomTrack and shuffle
    ''' selection. Banned entries stay in _shuffleOrder, and SelectNextIndex tests this list when it
    ''' reaches them.
    ''' </summary>
    Public ReadOnly BannedIndices As New List(Of Integer)
    ''' <summary>
    ''' Preview of upcoming indices. In shuffle mode PreloadShuffle fills it and SelectNextIndex
    ''' consumes it before drawing from _shuffleOrder; in linear mode GetUpcomingTracks rebuilds it
    ''' for display only, and SelectNextIndex does not read it.
    ''' </summary>
    Public ReadOnly NextIndices As New List(Of Integer)

    ''' <summary>
    ''' After construction it changes only through SetShuffle, which also rebuilds the order.
    ''' </summary>
    Private _shuffle As Boolean = False
    Private _shuffleMode As PlaybackOrder = PlaybackOrder.Random
    ''' <summary>
    ''' Size of the window of recent artist strings that RandomizeShuffle keeps apart; 0 turns the
    ''' window off. It is fixed at construction.
    ''' </summary>
    Private ReadOnly _shuffleRepeatBreak As Integer
    ''' <summary>
    ''' Position in _history of the current shuffled track; -1 means there is no current track.
    ''' </summary>
    Private _shufflePosition As Integer = -1
    ''' <summary>
    ''' Shuffle timeline: played tracks up to _shufflePosition, then entries already committed to
    ''' come next, with the UpNext copies at the tail. PreloadShuffle appends to it only for the
    ''' length of its call.
    ''' </summary>
    Private ReadOnly _history As New List(Of Integer)
    ''' <summary>
    ''' Current index in linear mode, -1 for none. When shuffle is turned on it is also the starting
    ''' point handed to the shuffle.
    ''' </summary>
    Private _playOrderPosition As Integer = 0
    ''' <summary>
    ''' Number of tracks EnqueueTracks has placed after the current track since the last navigation,
    ''' so consecutive enqueues line up one after another; navigation resets it to 0.
    ''' </summary>
    Private _insertOffset As Integer = 0
    ''' <summary>
    ''' Cached sum of the durations still to come, refreshed only by RecalculateRemainingLength.
    ''' </summary>
    Private _remainingLength As Long
    ''' <summary>
    ''' Linear-mode record of played indices, which PickRandomTrack uses to avoid repeats.
    ''' </summary>
    Private ReadOnly _playedIndices As New List(Of Integer)
    ''' <summary>
    ''' Precomputed shuffled sequence; entries before _shuffleSequencePosition have already been
    ''' used. It is not ReadOnly because RemapIndices may swap in a rebuilt list.
    ''' </summary>
    Private _shuffleOrder As New List(Of Integer)
    Private _shuffleSequencePosition As Integer
    ''' <summary>
    ''' One generator shared by every instance.
    ''' </summary>
    Private Shared ReadOnly randomGen As New Random

#End Region

#Region "Constructor"

    ''' <summary>
    ''' The settings fields are assigned before SetTracks runs. SetTracks calls SetCurrentIndex,
    ''' which in shuffle mode calls RandomizeShuffle, and that reads the grouping, bias, order and
    ''' repeat break. SetTracks then replaces Tracks with a copy of items. When items is Nothing the
    ''' queue stays empty and no shuffle order is built.
    ''' </summary>
    Public Sub New(items As List(Of MediaFile), shuffle As Boolean, order As PlaybackOrder, bias As Double, groupMode As TagGroup, keepTogether As Boolean, repeat As RepeatMode, Optional shuffleRepeatBreak As Integer = 0)
        If items IsNot Nothing Then
            Tracks = items
        Else
            Tracks = New List(Of MediaFile)
        End If
        _shuffle = shuffle
        If shuffle Then
            ' Marks that there is no current linear position. This value only lasts when items is
            ' Nothing, because SetTracks resets it as well.
            _playOrderPosition = -1
        End If
        ShuffleBias = bias
        Grouping = groupMode
        KeepGroupsTogether = keepTogether
        RepeatMode = repeat
        _shuffleMode = order
        _shuffleRepeatBreak = shuffleRepeatBreak
        If items IsNot Nothing Then
            SetTracks(items, -1)
        End If
    End Sub

    ''' <summary>
    ''' Returns a shuffled copy of items using the saved now-playing settings. Repeat is off, so
    ''' ToTrackList stops once the shuffle order is drained instead of rebuilding it. The bias
    ''' setting is negated, so a setting s gives a switch chance of (1 - s) / 2: s = 1 gives 0, and
    ''' the walk then stays with one artist until that artist runs out.
    ''' </summary>
    Public Shared Function ShuffleTracks(items As List(Of MediaFile)) As List(Of MediaFile)
        Dim playq As New TrackQueue(items, True, AppSettings.NowPlayingSettings.ShuffleOrder, -AppSettings.NowPlayingSettings.ShuffleSameArtistBias, AppSettings.NowPlayingSettings.ShuffleGrouping, AppSettings.NowPlayingSettings.ShuffleInAlbum, RepeatMode.None, 0)
        Return playq.ToTrackList()
    End Function

#End Region

#Region "State"

    ''' <summary>
    ''' Rebuilds the play state after shuffle or playback order changes. Leaving shuffle carries the
    ''' current history entry back to _playOrderPosition, or 0 when there is none. Entering shuffle
    ''' clears the history, seeds it with the current linear track when PlaybackService reports one,
    ''' and calls RandomizeShuffle around that track. In both cases the UpNext entries are appended
    ''' to _history last.
    ''' </summary>
    Private Sub PrepareShufflePlayOrder()
        NextIndices.Clear()
        _shuffleOrder.Clear()
        If Not IsShuffleEnabled() Then
            If _shufflePosition < 0 OrElse _shufflePosition >= _history.Count Then
                _playOrderPosition = 0
            Else
                _playOrderPosition = _history(_shufflePosition)
            End If
            _shufflePosition = -1
            _history.Clear()
        Else
            Select Case GetPlaybackOrder()
                Case PlaybackOrder.HigherRating, PlaybackOrder.RecentAdded
                    ' Rating and date orders keep only Grouping values up to 1 and ignore the
                    ' bias; the artist orders always reset Grouping to Track.
                    If Grouping > 1 Then
                        Grouping = TagGroup.Track
                    End If
                    ShuffleBias = 0
                Case PlaybackOrder.SameArtist, PlaybackOrder.DifferentArtist
                    Grouping = TagGroup.Track
                Case Else
                    ShuffleBias = 0
            End Select
            _history.Clear()
            Dim shufflePlayOrderPosition As Integer
            ' With nothing playing the shuffle has no anchor, so every accessible track becomes a
            ' candidate and no group is continued first.
            If Not PlaybackService.HasCurrentTrack() Then
                _shufflePosition = -1
                shufflePlayOrderPosition = -1
            Else
                ' The current linear track becomes history entry 0; RandomizeShuffle leaves it out
                ' and may place the rest of its linked group first.
                shufflePlayOrderPosition = _playOrderPosition
                _shufflePosition = 0
                _history.Add(_playOrderPosition)
            End If
            NextIndices.Clear()
            RandomizeShuffle(shufflePlayOrderPosition, Nothing)
        End If
        ' UpNext entries follow the current entry, so they play before anything from
        ' _shuffleOrder.
        _history.AddRange(UpNext)
    End Sub

    ''' <summary>
    ''' Rebuilds _shuffleOrder from scratch in four stages: collect candidates, continue the current
    ''' track's linked group, order the candidates by the playback order, then emit them while
    ''' keeping the artist window and expanding each linked representative into its whole group.
    ''' shufflePlayOrderPosition is the current track index or -1. When filter is given it limits
    ''' which indices are considered; ReplaceRange passes the new and unused tracks. Consumption
    ''' restarts at position 0.
    ''' </summary>
    Private Sub RandomizeShuffle(shufflePlayOrderPosition As Integer, filter As BitArray)
        Dim linkedTracks As List(Of Integer) = Nothing
        Dim linkTagCode As TagCode
        Dim diversityQueue As List(Of String) = Nothing
        Dim groupKey As String = Nothing
        Dim ratingComparer As Comparer(Of Integer) = Nothing
        Dim queued As BitArray = Nothing
        _shuffleOrder.Clear()
        _shuffleSequencePosition = 0
        ' User-queued indices are left out because they already sit in _history.
        Dim upNextSet As New HashSet(Of Integer)(UpNext)
        Dim candidates As New List(Of Integer)(Tracks.Count)
        Dim linkGroups As New Dictionary(Of String, List(Of Integer))(StringComparer.Ordinal)
        ' linkTagCode keeps its default for Track and Album grouping, which GetLinkKey handles
        ' without it. Values from 15 up map to custom tag Grouping - 15, so 17 gives custom tag 2.
        Dim groupMode As TagGroup = Grouping
        If groupMode = TagGroup.Artist Then
            linkTagCode = TagCode.AlbumArtist
        ElseIf groupMode = TagGroup.Grouping Then
            linkTagCode = TagCode.Grouping
        ElseIf groupMode = TagGroup.Work Then
            linkTagCode = TagCode.Work
        ElseIf groupMode >= 15 Then
            linkTagCode = TagReader.MediaCatalog.TagRegistry.GetCustomTag(Grouping - 15)
        End If
        Dim shufflePositionLinkKey As String
        ' The current track's group is continued only when there is a valid current track, that
        ' track follows links, and UpNext is empty.
        If shufflePlayOrderPosition < 0 OrElse shufflePlayOrderPosition >= Tracks.Count OrElse upNextSet.Count > 0 Then
            shufflePositionLinkKey = Nothing
        Else
            Dim shufflePositionTrack As MediaFile = Tracks(shufflePlayOrderPosition)
            If Not GetShoudlFollowLink(shufflePositionTrack) Then
                shufflePositionLinkKey = Nothing
            Else
                shufflePositionLinkKey = GetLinkKey(shufflePositionTrack, linkTagCode)
            End If
        End If
        ' Each candidate is an accessible, unqueued index other than the current one. Linked
        ' tracks are gathered per link key, and only the first index seen for a key becomes a
        ' candidate, which later stands for the whole group; since the scan ascends, that is the
        ' lowest index. A key equal to the current track's key gets no representative, so that
        ' group appears only at the front.
        For index As Integer = 0 To Tracks.Count - 1
            If filter Is Nothing OrElse filter(index) Then
                Dim track As MediaFile = Tracks(index)
                If track.IsAccessible() AndAlso Not upNextSet.Contains(index) AndAlso index <> shufflePlayOrderPosition Then
                    If Not GetShoudlFollowLink(track) Then
                        candidates.Add(index)
                    Else
                        Dim linkKey As String = GetLinkKey(track, linkTagCode)
                        If Not linkGroups.TryGetValue(linkKey, linkedTracks) Then
                            linkedTracks = New List(Of Integer)
                            linkGroups(linkKey) = linkedTracks
                            If String.Compare(linkKey, shufflePositionLinkKey, StringComparison.Ordinal) <> 0 Then
                                candidates.Add(index)
                            End If
                        End If
                        linkedTracks.Add(index)
                    End If
                End If
            End If
        Next
        ' Puts the rest of the current track's group at the front of the order.
        If shufflePositionLinkKey IsNot Nothing AndAlso linkGroups.TryGetValue(shufflePositionLinkKey, linkedTracks) Then
            If Grouping <> 0 AndAlso KeepGroupsTogether Then
                linkedTracks.Remove(shufflePlayOrderPosition)
                ' Draws a random remaining member and removes it, once per member, which gives a
                ' uniform shuffle: 3 members call Next(3), Next(2) and Next(1).
                For remaining As Integer = linkedTracks.Count To 1 Step -1
                    Dim rnd As Integer = randomGen.Next(remaining)
                    _shuffleOrder.Add(linkedTracks(rnd))
                    linkedTracks.RemoveAt(rnd)
                Next
            Else
                ' Without kept groups, only members after the current index continue, sorted with
                ' ItemComparer; earlier members are left out of this shuffle. Array.Sort with two
                ' arrays reorders remainingTracks by the same permutation as the MediaFile keys.
                For i As Integer = linkedTracks.Count - 1 To 0 Step -1
                    If linkedTracks(i) <= shufflePlayOrderPosition Then
                        linkedTracks.RemoveAt(i)
                    End If
                Next
                Dim remainingTracks As Integer() = linkedTracks.ToArray()
                Dim remainingTracksArray As MediaFile() = New MediaFile(remainingTracks.Length - 1) {}
                For j As Integer = 0 To remainingTracks.Length - 1
                    remainingTracksArray(j) = Tracks(remainingTracks(j))
                Next
                Array.Sort(remainingTracksArray, remainingTracks, New ItemComparer(remainingTracksArray, Nothing))
                _shuffleOrder.AddRange(remainingTracks)
            End If
        End If
        ' The two branches below fill every slot, one slot per candidate.
        Dim tracksInSimilaritySequence As WeightedIndex() = New WeightedIndex(candidates.Count - 1) {}
        Dim order As PlaybackOrder = GetPlaybackOrder()
        ' Weighted random order: each candidate gets key n * U, with U uniform in [0, 1). For
        ' Random, groupingOffset is Integer.MaxValue, so n is 1 for every candidate and the result
        ' is a plain shuffle. For rating and date orders the candidates are first sorted best
        ' first and cut into at most 15 bands. Band n has keys in [0, n), so better bands tend to
        ' sort earlier but can still mix with later ones.
        If order = PlaybackOrder.Random OrElse order = PlaybackOrder.HigherRating OrElse order = PlaybackOrder.RecentAdded Then
            Dim groupingOffset As Integer
            If GetPlaybackOrder() = PlaybackOrder.Random Then
                groupingOffset = Integer.MaxValue
            Else
                Select Case GetPlaybackOrder()
                    Case PlaybackOrder.HigherRating
                        If Grouping = 0 Then
                            ratingComparer = New RatingComparer(Tracks)
                        Else
                            ratingComparer = New AlbumRatingComparer(Tracks)
                        End If
                    Case PlaybackOrder.RecentAdded
                        If Grouping = 0 Then
                            ratingComparer = New DateAddedComparer(Tracks)
                        Else
                            ratingComparer = New AlbumDateAddedComparer(Tracks)
                        End If
                End Select
                candidates.Sort(ratingComparer)
                ' Band size rounds up: 30 candidates give (30 + 14) \ 15 = 2, so candidates 0 and
                ' 1 get n = 1 and candidates 28 and 29 get n = 15. With no candidates the result
                ' is 0, but the loop below then never runs, so Mod by zero is never reached.
                groupingOffset = (tracksInSimilaritySequence.Length + 14) \ 15
            End If
            Dim n As Integer = 0
            For j As Integer = 0 To tracksInSimilaritySequence.Length - 1
                ' n increases at the start of each band, including j = 0, so the first band has n
                ' = 1.
                If j Mod groupingOffset = 0 Then
                    n += 1
                End If
                tracksInSimilaritySequence(j) = New WeightedIndex(candidates(j), n * randomGen.NextDouble())
            Next
            ' Sorts ascending by the random keys.
            Array.Sort(tracksInSimilaritySequence, New WeightedIndexComparer())
        Else
            ' Artist walk for the remaining orders. Candidates are grouped by primary artist key,
            ' ignoring case, and artistKeys keeps the keys in first-seen order for random picking.
            Dim artistGroups As New Dictionary(Of String, List(Of Integer))(StringComparer.OrdinalIgnoreCase)
            Dim artistKeys As New List(Of String)
            For i As Integer = 0 To candidates.Count - 1
                Dim trackIndex As Integer = candidates(i)
                Dim k As String = Tracks(trackIndex).GetPrimaryArtistKey()
                If Not artistGroups.TryGetValue(k, linkedTracks) Then
                    artistKeys.Add(k)
                    linkedTracks = New List(Of Integer)
                    artistGroups.Add(k, linkedTracks)
                End If
                linkedTracks.Add(trackIndex)
            Next
            Dim currentKeyIndex As Integer
            ' The walk starts on the current track's artist when that artist still has candidates,
            ' so the first slot may continue it; otherwise the first slot draws a random artist.
            If shufflePlayOrderPosition < 0 OrElse shufflePlayOrderPosition >= Tracks.Count Then
                currentKeyIndex = -1
            Else
                groupKey = Tracks(shufflePlayOrderPosition).GetPrimaryArtistKey()
                currentKeyIndex = -1
                If artistGroups.TryGetValue(groupKey, linkedTracks) Then
                    For j As Integer = 0 To artistKeys.Count - 1
                        If String.Compare(artistKeys(j), groupKey, StringComparison.OrdinalIgnoreCase) = 0 Then
                            currentKeyIndex = j
                            Exit For
                        End If
                    Next
                End If
            End If
            ' Chance per slot of jumping to a randomly drawn artist, which may be the same one:
            ' bias 0.5 gives 0.75.
            Dim switchProbability As Double = (ShuffleBias + 1) / 2
            For i As Integer = 0 To tracksInSimilaritySequence.Length - 1
                ' A fresh artist is also drawn when none is selected, which happens at the start
                ' or after an artist runs out.
                If currentKeyIndex = -1 OrElse randomGen.NextDouble() <= switchProbability Then
                    currentKeyIndex = randomGen.Next(artistKeys.Count)
                    groupKey = artistKeys(currentKeyIndex)
                    linkedTracks = artistGroups(groupKey)
                End If
                ' Taking an artist's last track removes that artist and forces a new draw. There
                ' are as many slots as candidates and each slot takes exactly one candidate, so
                ' the walk never runs out of artists before the array is full.
                If linkedTracks.Count = 1 Then
                    ' SortKey stays 0, because this branch does not sort the array.
                    tracksInSimilaritySequence(i) = New WeightedIndex(linkedTracks(0))
                    artistKeys.RemoveAt(currentKeyIndex)
                    currentKeyIndex = -1
                    artistGroups.Remove(groupKey)
                Else
                    Dim j As Integer = randomGen.Next(linkedTracks.Count)
                    tracksInSimilaritySequence(i) = New WeightedIndex(linkedTracks(j))
                    linkedTracks.RemoveAt(j)
                End If
            Next
        End If
        ' Positions in tracksInSimilaritySequence held back because their artist string was still
        ' in the window.
        Dim deferred As New List(Of Integer)
        ' queued and diversityQueue are created only when there is a window, and the loop below
        ' touches them only in that case.
        If _shuffleRepeatBreak <> 0 Then
            queued = New BitArray(Tracks.Count)
            diversityQueue = New List(Of String)(_shuffleRepeatBreak)
        End If
        Dim i_s As Integer = 0
        Dim dequeued As Boolean = False
        ' Runs until every entry has been emitted and no deferred entry remains. Without a window,
        ' entries go out in order. Once the entries are exhausted, deferred ones go out in random
        ' order regardless of the window. Otherwise the first candidate whose artist string is not
        ' in the window is emitted.
        While i_s < tracksInSimilaritySequence.Length OrElse deferred.Count > 0
            Dim trackIndex As Integer
            If _shuffleRepeatBreak = 0 Then
                trackIndex = tracksInSimilaritySequence(i_s).TrackIndex
                i_s += 1
            ElseIf i_s >= tracksInSimilaritySequence.Length Then
                Dim pick As Integer = randomGen.Next(deferred.Count)
                trackIndex = tracksInSimilaritySequence(deferred(pick)).TrackIndex
                deferred.RemoveAt(pick)
            Else
                ' Skips an entry already emitted as part of an expanded group.
                If queued(tracksInSimilaritySequence(i_s).TrackIndex) Then
                    i_s += 1
                    Continue While
                End If
                Dim candidateCount As Integer
                ' Deferred entries are retried only right after the window dropped its oldest
                ' string. Without a drop the window has only grown, so entries that failed before
                ' would fail again.
                If Not dequeued Then
                    candidateCount = 0
                Else
                    dequeued = False
                    candidateCount = deferred.Count
                End If
                Dim found As Boolean = False
                ' k runs one past the deferred list: k below candidateCount tries deferred(k), and
                ' k = candidateCount tries the current entry i_s.
                For k As Integer = 0 To candidateCount
                    trackIndex = tracksInSimilaritySequence(If(k < candidateCount, deferred(k), i_s)).TrackIndex
                    Dim candidate As MediaFile = Tracks(trackIndex)
                    ' The window compares primary artist keys when Grouping is 0 and the
                    ' AlbumArtist tag otherwise, ignoring case in both cases.
                    Dim str As String = If(Grouping = 0, candidate.GetPrimaryArtistKey(), candidate.GetTagValue(TagCode.AlbumArtist))
                    Dim recent As Boolean = False
                    For j As Integer = diversityQueue.Count - 1 To 0 Step -1
                        If String.Compare(diversityQueue(j), str, StringComparison.OrdinalIgnoreCase) = 0 Then
                            recent = True
                            Exit For
                        End If
                    Next
                    If Not recent Then
                        If k = candidateCount Then
                            i_s += 1
                        Else
                            deferred.RemoveAt(k)
                        End If
                        ' The window is a first-in first-out list of at most _shuffleRepeatBreak
                        ' strings. With size 2 and window [A, B], emitting C drops A, gives [B, C]
                        ' and flags the drop for the next round.
                        If diversityQueue.Count >= _shuffleRepeatBreak Then
                            dequeued = True
                            diversityQueue.RemoveAt(0)
                        End If
                        diversityQueue.Add(str)
                        found = True
                        Exit For
                    End If
                Next
                ' No candidate fit the window, so the current entry waits in deferred.
                If Not found Then
                    deferred.Add(i_s)
                    i_s += 1
                    Continue While
                End If
            End If
            ' An unlinked track is emitted alone. A linked representative is replaced by its whole
            ' group, itself included, in random order when groups are kept together and in
            ' ItemComparer order otherwise.
            Dim returnValue As MediaFile = Tracks(trackIndex)
            If Not GetShoudlFollowLink(returnValue) Then
                _shuffleOrder.Add(trackIndex)
            Else
                Dim dequeuedLinkKey As String = GetLinkKey(returnValue, linkTagCode)
                If linkGroups.TryGetValue(dequeuedLinkKey, linkedTracks) Then
                    ' Marks every group member, so a later entry for any of them is skipped.
                    If _shuffleRepeatBreak > 0 Then
                        For Each linkedIndex As Integer In linkedTracks
                            queued(linkedIndex) = True
                        Next
                    End If
                    If Grouping <> 0 AndAlso KeepGroupsTogether Then
                        For remaining As Integer = linkedTracks.Count To 1 Step -1
                            Dim rnd As Integer = randomGen.Next(remaining)
                            _shuffleOrder.Add(linkedTracks(rnd))
                            linkedTracks.RemoveAt(rnd)
                        Next
                    Else
                        Dim remainingTracks As Integer() = linkedTracks.ToArray()
                        Dim remainingTracksArray As MediaFile() = New MediaFile(remainingTracks.Length - 1) {}
                        For j As Integer = 0 To remainingTracks.Length - 1
                            remainingTracksArray(j) = Tracks(remainingTracks(j))
                        Next
                        Array.Sort(remainingTracksArray, remainingTracks, New ItemComparer(remainingTracksArray, Nothing))
                        _shuffleOrder.AddRange(remainingTracks)
                    End If
                End If
            End If
        End While
    End Sub

    ''' <summary>
    ''' A track takes part in linking only if it has an album and either Grouping is nonzero or the
    ''' track carries the KeepTracksInSequence tag.
    ''' </summary>
    Private Function GetShoudlFollowLink(track As MediaFile) As Boolean
        Return track.HasAlbum() AndAlso (Grouping <> 0 OrElse track.HasTagValue(TagCode.KeepTracksInSequence))
    End Function

    ''' <summary>
    ''' Builds the string that decides which tracks form one group. Track grouping joins the album
    ''' key and the KeepTracksInSequence value with a NUL separator, so album key 12 with value 3
    ''' stays apart from album key 1 with value 23. Album grouping uses the album key alone. Other
    ''' groupings use the tag value, formatted with FormatMode.Grouping for multi-value tags, and
    ''' Work adds the album key so the same work on two albums forms two groups.
    ''' </summary>
    Private Function GetLinkKey(track As MediaFile, linkTagCode As TagCode) As String
        Dim returnValue As String
        Select Case Grouping
            Case TagGroup.Track
                returnValue = CStr(track.GetAlbumKey()) & vbNullChar & track.GetTagValue(TagCode.KeepTracksInSequence)
            Case TagGroup.Album
                Dim albumKey As Long = track.GetAlbumKey()
                returnValue = albumKey.ToString()
            Case Else
                Dim value As String
                If Not TagReader.MediaCatalog.TagRegistry.IsMultiValueTag(linkTagCode) Then
                    value = track.GetTagValue(linkTagCode)
                    If linkTagCode = TagCode.Work Then
                        value = value & vbNullChar & CStr(track.GetAlbumKey())
                    End If
                Else
                    value = track(linkTagCode, FormatMode.Grouping)
                End If
                returnValue = value
        End Select
        Return returnValue
    End Function

#End Region

#Region "Information"

    Public Function IsShuffleEnabled() As Boolean
        Return _shuffle
    End Function

    ''' <summary>
    ''' Rebuilds only on a real change, so setting the same value keeps the current shuffle order.
    ''' </summary>
    Public Sub SetShuffle(value As Boolean)
        If value <> _shuffle Then
            _shuffle = value
            PrepareShufflePlayOrder()
        End If
    End Sub

    Public Function GetPlaybackOrder() As PlaybackOrder
        Return _shuffleMode
    End Function

    ''' <summary>
    ''' Same rule as SetShuffle: an unchanged value leaves the order intact.
    ''' </summary>
    Public Sub SetPlaybackOrder(value As PlaybackOrder)
        If value <> _shuffleMode Then
            _shuffleMode = value
            PrepareShufflePlayOrder()
        End If
    End Sub

    ''' <summary>
    ''' Returns -1 for an empty list or when shuffle has no valid current entry; in linear mode it
    ''' returns _playOrderPosition, which may itself be -1.
    ''' </summary>
    Public Function GetCurrentIndex() As Integer
        Dim returnValue As Integer
        If Tracks.Count = 0 Then
            returnValue = -1
        ElseIf Not IsShuffleEnabled() Then
            returnValue = _playOrderPosition
        ElseIf _shufflePosition < 0 OrElse _shufflePosition >= _history.Count Then
            returnValue = -1
        Else
            returnValue = _history(_shufflePosition)
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Range-checks both the history position and the stored index, returning Nothing in place of
    ''' an out-of-range read.
    ''' </summary>
    Public Function GetCurrentTrack() As MediaFile
        Dim returnValue As MediaFile
        If Not IsShuffleEnabled() Then
            If _playOrderPosition < 0 OrElse _playOrderPosition >= Tracks.Count Then
                returnValue = Nothing
            Else
                returnValue = Tracks(_playOrderPosition)
            End If
        ElseIf _shufflePosition < 0 OrElse _shufflePosition >= _history.Count Then
            returnValue = Nothing
        Else
            Dim tracksIndex As Integer = _history(_shufflePosition)
            If tracksIndex < 0 OrElse tracksIndex >= Tracks.Count Then
                returnValue = Nothing
            Else
                returnValue = Tracks(tracksIndex)
            End If
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Looks at position only; PreviousTrack then decides which earlier track, if any, is playable.
    ''' </summary>
    Public Function HasPrevious() As Boolean
        Dim returnValue As Boolean
        If Not IsShuffleEnabled() Then
            returnValue = _playOrderPosition > 0
        Else
            returnValue = _shufflePosition > 0
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' RepeatMode.All needs any track, and One always returns True. With no repeat, shuffle needs
    ''' preview entries, unused shuffle order or history ahead of the current entry, while linear
    ''' needs a later position or queued UpNext entries. Values outside these three return False.
    ''' </summary>
    Public Function HasNext() As Boolean
        Dim returnValue As Boolean = False
        Select Case RepeatMode
            Case RepeatMode.All
                returnValue = Tracks.Count > 0
            Case RepeatMode.None
                If Tracks.Count = 0 Then
                    returnValue = False
                ElseIf IsShuffleEnabled() Then
                    returnValue = NextIndices.Count > 0 OrElse _shuffleSequencePosition < _shuffleOrder.Count OrElse _shufflePosition < _history.Count - 1
                Else
                    returnValue = _playOrderPosition < Tracks.Count - 1 OrElse UpNext.Count > 0
                End If
            Case RepeatMode.One
                returnValue = True
        End Select
        Return returnValue
    End Function

    ''' <summary>
    ''' Looks ahead steps places without moving the current position: 0 gives the current index and
    ''' negative values give -1. Linear order reads UpNext, then NextIndices, then current + steps
    ''' while skipping banned indices. Shuffle reads the history ahead of the current entry, then
    ''' NextIndices, preloading more when needed. Example: shuffle history [5, 9, 2] at position 0
    ''' with steps 3 finds two entries ahead, so it returns NextIndices(0) if that exists.
    ''' </summary>
    Public Function GetIndexAt(steps As Integer) As Integer
        Dim returnValue As Integer
        If steps < 0 Then
            returnValue = -1
        ElseIf steps = 0 Then
            returnValue = GetCurrentIndex()
        Else
            If Not IsShuffleEnabled() Then
                If steps <= UpNext.Count Then
                    Return UpNext(steps - 1)
                End If
                steps -= UpNext.Count
            Else
                Dim pos As Integer = _history.Count - 1 - _shufflePosition
                If pos > 0 Then
                    If steps <= pos Then
                        Return _history(_shufflePosition + steps)
                    End If
                    steps -= pos
                    If steps = 0 Then
                        Return GetCurrentIndex()
                    End If
                End If
            End If
            If steps <= NextIndices.Count Then
                returnValue = NextIndices(steps - 1)
            ElseIf Not IsShuffleEnabled() Then
                Dim playlog As Integer = GetCurrentIndex()
                ' Each banned index in the way pushes the target one further: current 4, steps 1
                ' and banned {5, 6} give 7, or -1 once past the end.
                While BannedIndices.Contains(playlog + steps)
                    steps += 1
                End While
                playlog += steps
                returnValue = If(playlog >= Tracks.Count, -1, playlog)
            Else
                ' Preloads just the shortfall into NextIndices, then reads the entry if the
                ' shuffle could supply enough.
                PreloadShuffle(steps - NextIndices.Count)
                If steps <= NextIndices.Count Then
                    returnValue = NextIndices(steps - 1)
                Else
                    returnValue = -1
                End If
            End If
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Matches by sort key and returns the position within UpNext, not a track index; -1 when
    ''' absent.
    ''' </summary>
    Public Function FindUpNextIndex(track As MediaFile) As Integer
        Dim trackId As Long = track.GetSortKey()
        For i As Integer = 0 To UpNext.Count - 1
            If Tracks(UpNext(i)).GetSortKey() = trackId Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Same search over BannedIndices.
    ''' </summary>
    Public Function FindBannedIndex(track As MediaFile) As Integer
        Dim trackId As Long = track.GetSortKey()
        For i As Integer = 0 To BannedIndices.Count - 1
            If Tracks(BannedIndices(i)).GetSortKey() = trackId Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Linear mode sums every track after _playOrderPosition, ignoring UpNext and bans. Shuffle
    ''' mode sums NextIndices plus the unused part of _shuffleOrder and leaves out history entries
    ''' ahead of the current one.
    ''' </summary>
    Public Sub RecalculateRemainingLength()
        _remainingLength = 0
        If Not IsShuffleEnabled() Then
            For i As Integer = _playOrderPosition + 1 To Tracks.Count - 1
                _remainingLength += Tracks(i).GetDurationValue().Value
            Next
            Return
        End If
        For Each index As Integer In NextIndices
            _remainingLength += Tracks(index).GetDurationValue().Value
        Next
        For i As Integer = _shuffleSequencePosition To _shuffleOrder.Count - 1
            Dim index As Integer = _shuffleOrder(i)
            _remainingLength += Tracks(index).GetDurationValue().Value
        Next
    End Sub

    ''' <summary>
    ''' Adds the current track's remaining time to the cached sum, so the result is current only if
    ''' RecalculateRemainingLength ran after the last queue change.
    ''' </summary>
    Public Function GetRemainingTime() As Long
        Return PlaybackService.ToDisplayTime(_remainingLength + PlaybackService.GetCurrentRemaining().Value)
    End Function

#End Region

#Region "Editing"

    ''' <summary>
    ''' Indices at or beyond Tracks.Count are skipped. In shuffle mode the given indices leave the
    ''' unused shuffle order so they do not play twice, and only the newly added UpNext entries are
    ''' mirrored onto _history.
    ''' </summary>
    Public Sub AddToUpNext(range As List(Of Integer))
        Dim firstNew As Integer = UpNext.Count
        For Each item As Integer In range
            If item < Tracks.Count Then
                UpNext.Add(item)
            End If
        Next
        If IsShuffleEnabled() Then
            Dim hashSet As New HashSet(Of Integer)(range)
            For i As Integer = _shuffleOrder.Count - 1 To _shuffleSequencePosition Step -1
                If hashSet.Contains(_shuffleOrder(i)) Then
                    _shuffleOrder.RemoveAt(i)
                End If
            Next
            _history.AddRange(UpNext.GetRange(firstNew, UpNext.Count - firstNew))
        End If
    End Sub

    ''' <summary>
    ''' Bans without creating duplicates. The shuffle order is left as is because SelectNextIndex
    ''' checks bans when it reaches each entry.
    ''' </summary>
    Public Sub ExcludeIndices(range As List(Of Integer))
        For Each item As Integer In range
            If item < Tracks.Count AndAlso Not BannedIndices.Contains(item) Then
                BannedIndices.Add(item)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clears every position and index list, so nothing points into Tracks; Tracks and the settings
    ''' are kept. _playOrderPosition and _shufflePosition both become -1.
    ''' </summary>
    Public Sub Reset()
        NextIndices.Clear()
        _shuffleOrder.Clear()
        _shuffleSequencePosition = 0
        UpNext.Clear()
        BannedIndices.Clear()
        _history.Clear()
        _shufflePosition = -1
        _playedIndices.Clear()
        _playOrderPosition = -1
        _insertOffset = 0
    End Sub

    ''' <summary>
    ''' Touches UpNext only; in shuffle mode the mirrored entries in _history remain.
    ''' </summary>
    Public Sub ClearUpNext()
        UpNext.Clear()
    End Sub

    ''' <summary>
    ''' Drops matching tracks, by sort key, from the unused part of the shuffle order only. The scan
    ''' runs backwards so each RemoveAt leaves the unvisited positions unchanged.
    ''' </summary>
    Public Sub RemoveFromShuffleQueue(items As List(Of MediaFile))
        Dim trackDatabaseIds As New HashSet(Of Long)(items.Count)
        For Each item As MediaFile In items
            trackDatabaseIds.Add(item.GetSortKey())
        Next
        For j As Integer = _shuffleOrder.Count - 1 To _shuffleSequencePosition Step -1
            Dim index As Integer = _shuffleOrder(j)
            If trackDatabaseIds.Contains(Tracks(index).GetSortKey()) Then
                _shuffleOrder.RemoveAt(j)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reset comes first so no old index survives into the new list. Tracks whose RatingLoveBan is
    ''' B are banned, and SetCurrentIndex then sets the start; in shuffle mode that builds a fresh
    ''' order that leaves out startIndex.
    ''' </summary>
    Public Sub SetTracks(items As IList(Of MediaFile), startIndex As Integer)
        Reset()
        If items Is Nothing Then
            Tracks = New List(Of MediaFile)
        Else
            Tracks = New List(Of MediaFile)(items)
        End If
        If Tracks.Count > 0 Then
            CheckAndEnqueueDeferredTracks(Tracks, 0)
            SetCurrentIndex(startIndex, Nothing, False)
        End If
    End Sub

    ''' <summary>
    ''' Bans each track whose RatingLoveBan tag is B, adding indexOffset so the stored index matches
    ''' the track's place in Tracks.
    ''' </summary>
    Private Sub CheckAndEnqueueDeferredTracks(items As IList(Of MediaFile), indexOffset As Integer)
        For index As Integer = 0 To items.Count - 1
            Dim track As MediaFile = items(index)
            If track.HasTagValue(TagCode.RatingLoveBan) AndAlso track.GetTagValue(TagCode.RatingLoveBan) = "B" Then
                BannedIndices.Add(indexOffset + index)
            End If
        Next
    End Sub

    ''' <summary>
    ''' items is the full new list, with insertCount new tracks starting at insertIndex. Existing
    ''' indices are remapped first, and only the new tracks are checked for B bans. In shuffle mode
    ''' the order is rebuilt over the new tracks plus the unused shuffle entries, so played tracks
    ''' are not drawn again. Example: five tracks with two inserted at 3 keep indices 0 to 2, and 3
    ''' and 4 move to 5 and 6.
    ''' </summary>
    Public Sub ReplaceRange(items As IList(Of MediaFile), insertCount As Integer, insertIndex As Integer)
        RemapIndices(items, insertCount, New Integer() {}, New HashSet(Of Integer), insertIndex)
        For index As Integer = insertIndex To insertIndex + insertCount - 1
            Dim track As MediaFile = items(index)
            If track.HasTagValue(TagCode.RatingLoveBan) AndAlso track.GetTagValue(TagCode.RatingLoveBan) = "B" Then
                BannedIndices.Add(index)
            End If
        Next
        Tracks = New List(Of MediaFile)(items)
        If IsShuffleEnabled() Then
            Dim filter As New BitArray(items.Count)
            For index As Integer = insertIndex To insertIndex + insertCount - 1
                filter(index) = True
            Next
            For i As Integer = _shuffleSequencePosition To _shuffleOrder.Count - 1
                filter(_shuffleOrder(i)) = True
            Next
            ' Passing a filter makes SetCurrentIndex reshuffle even when order remains, and
            ' keepNext False clears the preview.
            SetCurrentIndex(GetCurrentIndex(), filter, False)
        End If
    End Sub

    ''' <summary>
    ''' items is the list after the move, and targetIndex is the insertion point in the old
    ''' numbering. Sorting movedIndices lets RemapIndices match them in one ascending pass.
    ''' </summary>
    Public Sub MoveTracks(items As IList(Of MediaFile), movedIndices As Integer(), targetIndex As Integer)
        Array.Sort(movedIndices)
        RemapIndices(items, 0, movedIndices, New HashSet(Of Integer), targetIndex)
        Tracks = New List(Of MediaFile)(items)
    End Sub

    ''' <summary>
    ''' items is the list after removal; an empty result resets all positions.
    ''' </summary>
    Public Sub RemoveTracks(items As IList(Of MediaFile), removedIndices As Integer())
        Array.Sort(removedIndices)
        RemapIndices(items, 0, New Integer() {}, New HashSet(Of Integer)(removedIndices), -1)
        Tracks = New List(Of MediaFile)(items)
        If items.Count = 0 Then
            Reset()
        End If
    End Sub

    ''' <summary>
    ''' Builds newIndices, which maps each old index to its new one after an insert, a move or a
    ''' removal, then rewrites every index list with it and drops removed entries. The array covers
    ''' items.Count plus the removed count, which is at least the old count.
    ''' </summary>
    Private Sub RemapIndices(items As IList(Of MediaFile), insertCount As Integer, movedIndices As Integer(), removedIndices As HashSet(Of Integer), insertIndex As Integer)
        Dim movedPosition As Integer = 0
        Dim shift As Integer = 0
        Dim newIndices As Integer() = New Integer(items.Count + removedIndices.Count - 1) {}
        Dim moveCount As Integer = 0
        Dim targetIndex As Integer = insertIndex
        ' Each moved row above the target frees a slot, so the target moves up: moving rows 1 and
        ' 2 to 5 gives 3.
        For i As Integer = 0 To movedIndices.Length - 1
            If movedIndices(i) < insertIndex Then
                targetIndex -= 1
            End If
        Next
        ' shift is the running offset. It grows by insertCount plus the moved count at insertIndex
        ' and drops by one after each moved or removed row. Moving rows 1 and 2 of six to 5 maps
        ' 0, 1, 2, 3, 4, 5 to 0, 3, 4, 1, 2, 5. Removing row 1 of five maps 2, 3, 4 to 1, 2, 3.
        For i As Integer = 0 To newIndices.Length - 1
            If i = insertIndex Then
                shift += insertCount + movedIndices.Length
            End If
            If movedPosition < movedIndices.Length AndAlso i = movedIndices(movedPosition) Then
                movedPosition += 1
                shift -= 1
                newIndices(i) = targetIndex + moveCount
                moveCount += 1
            Else
                If removedIndices.Contains(i) Then
                    shift -= 1
                End If
                newIndices(i) = i + shift
            End If
        Next
        ' In shuffle mode the current track lives in _history, which is remapped below.
        If Not IsShuffleEnabled() AndAlso _playOrderPosition >= 0 AndAlso _playOrderPosition < newIndices.Length Then
            _playOrderPosition = newIndices(_playOrderPosition)
        End If
        ' Removing an entry at or before the current one moves _shufflePosition back, so removing
        ' the current entry makes the previous one current.
        For i As Integer = _history.Count - 1 To 0 Step -1
            Dim index As Integer = _history(i)
            If removedIndices.Contains(index) Then
                _history.RemoveAt(i)
                If _shufflePosition >= i Then
                    _shufflePosition -= 1
                End If
            ElseIf index < newIndices.Length Then
                _history(i) = newIndices(index)
            End If
        Next
        ' Without removals the shuffle order is remapped in place. With removals it is rebuilt,
        ' and each removed entry that was already used lowers _shuffleSequencePosition so the same
        ' unused entries stay ahead.
        If removedIndices.Count = 0 Then
            For i As Integer = _shuffleOrder.Count - 1 To 0 Step -1
                Dim index As Integer = _shuffleOrder(i)
                If index < newIndices.Length Then
                    _shuffleOrder(i) = newIndices(index)
                End If
            Next
        Else
            Dim remaining As New List(Of Integer)(_shuffleOrder.Count)
            For i As Integer = 0 To _shuffleOrder.Count - 1
                Dim index As Integer = _shuffleOrder(i)
                If removedIndices.Contains(index) Then
                    If _shuffleSequencePosition > i Then
                        _shuffleSequencePosition -= 1
                    End If
                ElseIf index < newIndices.Length Then
                    remaining.Add(newIndices(index))
                End If
            Next
            _shuffleOrder = remaining
        End If
        For i As Integer = NextIndices.Count - 1 To 0 Step -1
            Dim index As Integer = NextIndices(i)
            If removedIndices.Contains(index) Then
                NextIndices.RemoveAt(i)
            ElseIf index < newIndices.Length Then
                NextIndices(i) = newIndices(index)
            End If
        Next
        For i As Integer = UpNext.Count - 1 To 0 Step -1
            Dim index As Integer = UpNext(i)
            If removedIndices.Contains(index) Then
                UpNext.RemoveAt(i)
            ElseIf index < newIndices.Length Then
                UpNext(i) = newIndices(index)
            End If
        Next
        For i As Integer = BannedIndices.Count - 1 To 0 Step -1
            Dim index As Integer = BannedIndices(i)
            If removedIndices.Contains(index) Then
                BannedIndices.RemoveAt(i)
            ElseIf index < newIndices.Length Then
                BannedIndices(i) = newIndices(index)
            End If
        Next
        For i As Integer = _playedIndices.Count - 1 To 0 Step -1
            Dim index As Integer = _playedIndices(i)
            If removedIndices.Contains(index) Then
                _playedIndices.RemoveAt(i)
            ElseIf index < newIndices.Length Then
                _playedIndices(i) = newIndices(index)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds items to play after upNextPosition queued places. Linear mode inserts them into Tracks
    ''' right after that spot and shifts UpNext, BannedIndices and NextIndices before adding the new
    ''' entries, so the new entries are not shifted themselves. Shuffle mode appends to Tracks, so
    ''' no index changes. The new indices go into UpNext if the spot falls within it, and otherwise
    ''' into NextIndices at the remaining offset, clamped to its end.
    ''' </summary>
    Public Sub InsertTracksAfter(items As IList(Of MediaFile), upNextPosition As Integer)
        Dim addCount As Integer = Tracks.Count
        Dim newIndices As Integer() = New Integer(items.Count - 1) {}
        If Not IsShuffleEnabled() Then
            Dim insertIndex As Integer = _playOrderPosition + upNextPosition + 1
            Tracks.InsertRange(insertIndex, items)
            For index As Integer = 0 To items.Count - 1
                newIndices(index) = insertIndex + index
            Next
            For i As Integer = 0 To UpNext.Count - 1
                If UpNext(i) >= insertIndex Then
                    UpNext(i) += items.Count
                End If
            Next
            For i As Integer = 0 To BannedIndices.Count - 1
                If BannedIndices(i) >= insertIndex Then
                    BannedIndices(i) += items.Count
                End If
            Next
            For i As Integer = 0 To NextIndices.Count - 1
                If NextIndices(i) >= insertIndex Then
                    NextIndices(i) += items.Count
                End If
            Next
        Else
            Tracks.AddRange(items)
            For index As Integer = 0 To items.Count - 1
                newIndices(index) = addCount + index
            Next
        End If
        If upNextPosition < 0 Then
            upNextPosition = 0
        End If
        ' Example: with two UpNext entries, position 5 becomes NextIndices position 3, clamped to
        ' NextIndices.Count.
        If upNextPosition < UpNext.Count Then
            UpNext.InsertRange(upNextPosition, newIndices)
            Return
        End If
        upNextPosition -= UpNext.Count
        If upNextPosition > NextIndices.Count Then
            upNextPosition = NextIndices.Count
        End If
        NextIndices.InsertRange(upNextPosition, newIndices)
    End Sub

    ''' <summary>
    ''' Moves display rows to targetRow. Rows count UpNext first and then NextIndices, after a
    ''' leading row for the now-playing track when one exists. tmp_h chooses the destination: UpNext
    ''' when targetRow lies inside it, or when targetRow equals UpNext.Count and some moved row came
    ''' from UpNext; otherwise NextIndices.
    ''' </summary>
    Public Sub RelocateIndices(rowIndices As Integer(), targetRow As Integer)
        Dim tmp_n As Integer() = New Integer(rowIndices.Length - 1) {}
        Dim playorder As Integer = targetRow
        Dim tmp_head As Integer = UpNext.Count
        Dim has As Boolean = PlaybackService.GetNowPlayingTrack() IsNot Nothing
        Dim tmp_i As New HashSet(Of Integer)(rowIndices.Length)
        Dim tmp_b As Boolean = False
        For i As Integer = 0 To rowIndices.Length - 1
            Dim tmp_tx As Integer = rowIndices(i)
            If has Then
                tmp_tx -= 1
            End If
            If tmp_tx = -1 Then
                tmp_n(i) = 0
            Else
                tmp_i.Add(tmp_tx)
                If tmp_tx < tmp_head Then
                    tmp_b = True
                    tmp_n(i) = UpNext(tmp_tx)
                Else
                    tmp_n(i) = NextIndices(tmp_tx - tmp_head)
                End If
            End If
        Next
        Dim tmp_h As Boolean = targetRow < tmp_head OrElse (tmp_b AndAlso Not (targetRow > tmp_head))
        ' Rows are removed from the end so earlier positions stay valid, and each removed row
        ' before the target in the destination list lowers the insert point by one.
        For n As Integer = tmp_head - 1 To 0 Step -1
            If tmp_i.Contains(n) Then
                If tmp_h AndAlso n < targetRow Then
                    playorder -= 1
                End If
                UpNext.RemoveAt(n)
            End If
        Next
        For n As Integer = NextIndices.Count - 1 To 0 Step -1
            Dim nx As Integer = tmp_head + n
            If tmp_i.Contains(nx) Then
                If Not tmp_h AndAlso nx < targetRow Then
                    playorder -= 1
                End If
                NextIndices.RemoveAt(n)
            End If
        Next
        ' playorder is clamped to UpNext, or for NextIndices turned into a position within that
        ' list.
        If tmp_h Then
            If playorder > UpNext.Count Then
                playorder = UpNext.Count
            End If
            UpNext.InsertRange(playorder, tmp_n)
        Else
            playorder -= tmp_head
            NextIndices.InsertRange(playorder, tmp_n)
        End If
        ' Shuffle mode rebuilds the history ahead of the current entry from the new UpNext order.
        If IsShuffleEnabled() Then
            For n As Integer = _history.Count - 1 To _shufflePosition + 1 Step -1
                _history.RemoveAt(n)
            Next
            _history.AddRange(UpNext)
            Return
        End If
        ' Linear playback reads UpNext but not NextIndices, so when rows land in NextIndices every
        ' entry up to and including them moves into UpNext; the moved rows then play in the shown
        ' order.
        If Not tmp_h Then
            For n As Integer = 0 To playorder + tmp_n.Length - 1
                UpNext.Add(NextIndices(n))
            Next
            NextIndices.RemoveRange(0, playorder + tmp_n.Length)
        End If
    End Sub

    ''' <summary>
    ''' Removes display rows, numbered as in RelocateIndices, and returns True if the now-playing
    ''' row was among them; this method does not change that row. Rows are processed from the
    ''' highest down so lower rows keep their positions. Linear mode bans each removed track so
    ''' FindNextIndex skips it. Shuffle mode removes the entry from the history ahead of the current
    ''' entry or from NextIndices.
    ''' </summary>
    Public Function RemoveTracksByIndex(rowIndices As Integer()) As Boolean
        Dim empty As Boolean = False
        Array.Sort(rowIndices)
        Dim has As Boolean = PlaybackService.GetNowPlayingTrack() IsNot Nothing
        For index As Integer = rowIndices.Length - 1 To 0 Step -1
            Dim rowIndex As Integer = rowIndices(index)
            If has Then
                rowIndex -= 1
            End If
            If rowIndex = -1 Then
                empty = True
            ElseIf rowIndex < UpNext.Count Then
                Dim identifier As Integer = UpNext(rowIndex)
                If Not IsShuffleEnabled() Then
                    BannedIndices.Add(identifier)
                End If
                RemoveFromUpNext(New Integer() {identifier})
            Else
                rowIndex -= UpNext.Count
                If Not IsShuffleEnabled() Then
                    BannedIndices.Add(NextIndices(rowIndex))
                Else
                    Dim historyAhead As Integer = _history.Count - 1 - _shufflePosition
                    If historyAhead > 0 Then
                        If rowIndex < historyAhead Then
                            _history.RemoveAt(_shufflePosition + rowIndex)
                        Else
                            NextIndices.RemoveAt(rowIndex - historyAhead)
                        End If
                    Else
                        NextIndices.RemoveAt(rowIndex)
                    End If
                End If
            End If
        Next
        Return empty
    End Function

    ''' <summary>
    ''' Linear mode sets the position, removes the index from UpNext and the bans, and records it as
    ''' played; a negative index only clears the position. Shuffle mode rebuilds the order when it
    ''' is used up or a filter is given, keeping NextIndices when keepNext is set, then restarts
    ''' history as the given index followed by UpNext. Index -1 leaves no current entry.
    ''' </summary>
    Public Sub SetCurrentIndex(index As Integer, filter As BitArray, keepNext As Boolean)
        If Not IsShuffleEnabled() Then
            _insertOffset = 0
            If index < 0 Then
                _playOrderPosition = -1
                Return
            End If
            _playOrderPosition = index
            UpNext.Remove(_playOrderPosition)
            BannedIndices.Remove(_playOrderPosition)
            _playedIndices.Add(_playOrderPosition)
            Return
        End If
        If _shuffleSequencePosition >= _shuffleOrder.Count OrElse filter IsNot Nothing Then
            If Not keepNext Then
                NextIndices.Clear()
            End If
            RandomizeShuffle(index, filter)
        End If
        _shufflePosition = -1
        _history.Clear()
        If index <> -1 Then
            BannedIndices.Remove(index)
            UpNext.Remove(index)
            NextIndices.Remove(index)
            _shufflePosition = 0
            _history.Add(index)
        End If
        _history.AddRange(UpNext)
    End Sub

    ''' <summary>
    ''' Makes display row rowIndex the current track and drops every queued row before it; rows are
    ''' numbered as in RelocateIndices. Example in linear mode while playing, with UpNext [7, 8, 9]
    ''' and row 3: the row becomes 2, 7 and 8 are removed as skipped, 9 becomes current and leaves
    ''' UpNext, and no NextIndices row is taken. Choosing the now-playing row takes the current
    ''' history entry.
    ''' </summary>
    Public Sub RemoveAtPosition(rowIndex As Integer)
        Dim newIndex As Integer = -1
        If PlaybackService.GetNowPlayingTrack() IsNot Nothing Then
            rowIndex -= 1
        End If
        If rowIndex < 0 Then
            If _history.Count > 0 AndAlso _shufflePosition >= 0 Then
                newIndex = _history(_shufflePosition)
            End If
        Else
            ' Queued rows strictly before the chosen one are skipped; when rowIndex is 0,
            ' lastSkipped is -1 and the array is empty.
            Dim lastSkipped As Integer = If(rowIndex - 1 < UpNext.Count, rowIndex - 1, UpNext.Count - 1)
            Dim skipped As Integer() = New Integer(lastSkipped) {}
            For i As Integer = 0 To lastSkipped
                skipped(i) = UpNext(i)
            Next
            RemoveFromUpNext(skipped)
            ' If UpNext still has entries, the chosen row is now its head, which is removed;
            ' linear mode plays that entry directly.
            If UpNext.Count > 0 Then
                If Not IsShuffleEnabled() Then
                    rowIndex -= 1
                    newIndex = UpNext(0)
                End If
                UpNext.RemoveAt(0)
            End If
            rowIndex -= skipped.Length
            _insertOffset = 0
            If rowIndex >= 0 Then
                If IsShuffleEnabled() Then
                    Dim historyAhead As Integer = _history.Count - 1 - _shufflePosition
                    If historyAhead > 0 Then
                        rowIndex -= historyAhead
                    End If
                End If
                If rowIndex >= 0 AndAlso rowIndex < NextIndices.Count Then
                    newIndex = NextIndices(rowIndex)
                    NextIndices.RemoveAt(rowIndex)
                End If
            End If
            ' The current entry is removed from history before the new one is written in.
            If _shufflePosition >= 0 AndAlso _shufflePosition < _history.Count Then
                _history.RemoveAt(_shufflePosition)
            End If
        End If
        If newIndex <> -1 Then
            If Not IsShuffleEnabled() Then
                _playOrderPosition = newIndex
                _playedIndices.Add(newIndex)
                Return
            End If
            ' With no current entry the new index goes to the front; otherwise it replaces the
            ' entry at _shufflePosition.
            If _shufflePosition < 0 Then
                _history.Insert(0, newIndex)
                Return
            End If
            If _shufflePosition < _history.Count Then
                _history.RemoveAt(_shufflePosition)
            End If
            _history.Insert(_shufflePosition, newIndex)
        End If
    End Sub

    ''' <summary>
    ''' Queues indices to play next. Unbanning comes first because in shuffle mode UnbanIndices
    ''' re-adds them to the shuffle order, and RemoveFromShuffleSequence then takes them out again
    ''' together with any preview copies. The history copy goes after the current entry and the
    ''' existing UpNext entries: position 2 with one queued entry inserts at 4, clamped to the end
    ''' of the history.
    ''' </summary>
    Public Sub EnqueueIndices(indices As IList(Of Integer))
        If indices.Count > 0 Then
            UnbanIndices(indices)
            If Not IsShuffleEnabled() Then
                _insertOffset = 0
            Else
                Dim indexLost As New HashSet(Of Integer)(indices)
                RemoveFromShuffleSequence(indexLost)
                Dim insertAt As Integer = _shufflePosition + UpNext.Count + 1
                If insertAt > _history.Count Then
                    insertAt = _history.Count
                End If
                _history.InsertRange(insertAt, indices)
            End If
        End If
        UpNext.AddRange(indices)
    End Sub

    ''' <summary>
    ''' Shuffle mode treats the values as track indices; linear mode passes them to RelocateIndices
    ''' as display rows moved to the end of UpNext.
    ''' </summary>
    Public Sub AddToQueue(indices As Integer())
        If IsShuffleEnabled() Then
            EnqueueIndices(indices)
            Return
        End If
        RelocateIndices(indices, UpNext.Count)
    End Sub

    ''' <summary>
    ''' Removes the first occurrence of each index from UpNext and returns True if any was removed.
    ''' In shuffle mode, matching history entries ahead of the current one are removed too, and the
    ''' index is appended to the shuffle order so it can still be drawn later.
    ''' </summary>
    Public Function RemoveFromUpNext(indices As IList(Of Integer)) As Boolean
        Dim returnValue As Boolean = False
        For Each item As Integer In indices
            If UpNext.Remove(item) Then
                returnValue = True
                If IsShuffleEnabled() Then
                    For i As Integer = _history.Count - 1 To _shufflePosition + 1 Step -1
                        If i >= 0 AndAlso _history(i) = item Then
                            _history.RemoveAt(i)
                        End If
                    Next
                    _shuffleOrder.Add(item)
                End If
            End If
        Next
        Return returnValue
    End Function

    ''' <summary>
    ''' Positions are handled from last to first, so they must be ascending for the earlier ones to
    ''' stay valid. Removed entries are then handled as in RemoveFromUpNext.
    ''' </summary>
    Public Sub RemoveUpNextAt(positions As IList(Of Integer))
        For p As Integer = positions.Count - 1 To 0 Step -1
            Dim position As Integer = positions(p)
            Dim item As Integer = UpNext(position)
            UpNext.RemoveAt(position)
            If IsShuffleEnabled() Then
                For i As Integer = _history.Count - 1 To _shufflePosition + 1 Step -1
                    If i >= 0 AndAlso _history(i) = item Then
                        _history.RemoveAt(i)
                    End If
                Next
                _shuffleOrder.Add(item)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Moves the UpNext entries at ascending positions to indexAfterAdd, counted before removal,
    ''' and keeps their relative order. Example: [a, b, c, d] with positions 0 and 2 and target 4:
    ''' removing c and a lowers the target to 2, and [a, c] goes into [b, d] to give [b, d, a, c].
    ''' </summary>
    Public Sub MoveUpNextItems(positions As IList(Of Integer), indexAfterAdd As Integer)
        Dim tmp_t As New List(Of Integer)
        For i As Integer = positions.Count - 1 To 0 Step -1
            Dim tmp_i As Integer = positions(i)
            tmp_t.Add(UpNext(tmp_i))
            UpNext.RemoveAt(tmp_i)
            If tmp_i < indexAfterAdd Then
                indexAfterAdd -= 1
            End If
        Next
        tmp_t.Reverse()
        UpNext.InsertRange(indexAfterAdd, tmp_t)
    End Sub

    ''' <summary>
    ''' Bans indices after taking them out of UpNext. In shuffle mode they also leave the preview
    ''' and the unused order. If RemoveFromUpNext shortened no history, the entries between the
    ''' current one and the UpNext copies at the tail are dropped.
    ''' </summary>
    Public Sub BanIndices(indices As IList(Of Integer))
        Dim playlog As Integer = _history.Count
        RemoveFromUpNext(indices)
        If Not IsShuffleEnabled() Then
            _insertOffset = 0
        Else
            Dim indexLost As New HashSet(Of Integer)(indices)
            RemoveFromShuffleSequence(indexLost)
            If _history.Count = playlog AndAlso _shufflePosition < _history.Count - 1 - UpNext.Count Then
                _history.RemoveRange(_shufflePosition + 1, _history.Count - _shufflePosition - 1 - UpNext.Count)
            End If
        End If
        BannedIndices.AddRange(indices)
    End Sub

    ''' <summary>
    ''' Collects tracks that match a path and are not yet banned, scanning Tracks from the end, and
    ''' bans them; returns whether any matched.
    ''' </summary>
    Public Function BanIndices(paths As IList(Of FilePath2)) As Boolean
        Dim t As New List(Of Integer)
        For i As Integer = Tracks.Count - 1 To 0 Step -1
            For j As Integer = paths.Count - 1 To 0 Step -1
                If paths(j) = Tracks(i).Path Then
                    If BannedIndices.Contains(i) Then
                        Exit For
                    End If
                    t.Add(i)
                    Exit For
                End If
            Next
        Next
        If t.Count > 0 Then
            BanIndices(t)
        End If
        Return t.Count > 0
    End Function

    ''' <summary>
    ''' Returns True if any index was banned. In shuffle mode, unbanned indices are appended to the
    ''' shuffle order so they can be drawn again.
    ''' </summary>
    Public Function UnbanIndices(indices As IList(Of Integer)) As Boolean
        Dim returnValue As Boolean = False
        For Each item As Integer In indices
            If BannedIndices.Remove(item) Then
                returnValue = True
                If IsShuffleEnabled() Then
                    _shuffleOrder.Add(item)
                End If
            End If
        Next
        Return returnValue
    End Function

    ''' <summary>
    ''' Collects only tracks that match a path and are currently banned.
    ''' </summary>
    Public Function UnbanIndices(paths As IList(Of FilePath2)) As Boolean
        Dim t As New List(Of Integer)
        For i As Integer = Tracks.Count - 1 To 0 Step -1
            For j As Integer = paths.Count - 1 To 0 Step -1
                If paths(j) = Tracks(i).Path Then
                    If Not BannedIndices.Contains(i) Then
                        Exit For
                    End If
                    t.Add(i)
                    Exit For
                End If
            Next
        Next
        If t.Count > 0 Then
            UnbanIndices(t)
        End If
        Return t.Count > 0
    End Function

    ''' <summary>
    ''' Inserts new tracks into Tracks and queues them to play next. Linear mode places them right
    ''' after the current track; on a first insert with afterAlbum set they go after the rest of its
    ''' album, and when _insertOffset is nonzero they go after earlier inserts. Shuffle mode places
    ''' them in Tracks after the track of the last queued history entry. Example: current 10, tracks
    ''' 11 to 13 on the same album and afterAlbum set give position 14.
    ''' </summary>
    Public Sub EnqueueTracks(items As IList(Of MediaFile), afterAlbum As Boolean)
        Dim addPosition As Integer
        If Tracks.Count = 0 Then
            addPosition = 0
        ElseIf Not IsShuffleEnabled() Then
            addPosition = _playOrderPosition + 1
            If _insertOffset = 0 Then
                If afterAlbum Then
                    Dim currentTrack As MediaFile = GetCurrentTrack()
                    If currentTrack IsNot Nothing Then
                        Dim albumKey As Long = currentTrack.GetAlbumKey()
                        Dim index As Integer = _playOrderPosition + 1
                        Dim albumCount As Integer = 0
                        While index < Tracks.Count AndAlso Tracks(index).GetAlbumKey() = albumKey
                            index += 1
                            albumCount += 1
                        End While
                        addPosition += albumCount
                    End If
                End If
            ElseIf addPosition + _insertOffset >= Tracks.Count Then
                addPosition = Tracks.Count
            Else
                addPosition += _insertOffset
            End If
        ElseIf _shufflePosition = -1 OrElse _history.Count = 0 Then
            ' Without a current entry the last queued entry is history(UpNext.Count - 1); if it is
            ' missing, the tracks go to the front.
            If UpNext.Count = 0 OrElse UpNext.Count > _history.Count Then
                addPosition = 0
            Else
                addPosition = _history(UpNext.Count - 1) + 1
            End If
        Else
            Dim lastPosition As Integer = _shufflePosition + UpNext.Count
            addPosition = _history(If(lastPosition < _history.Count, lastPosition, _history.Count - 1)) + 1
        End If
        ' Past the end means append, which leaves every existing index below addPosition.
        If addPosition >= Tracks.Count Then
            addPosition = Tracks.Count
            Tracks.AddRange(items)
        Else
            Tracks.InsertRange(addPosition, items)
        End If
        ' Every stored index at or after the insert point moves up by the number of new tracks.
        ' _playOrderPosition needs no shift because addPosition lies past it in linear mode.
        For i As Integer = _history.Count - 1 To 0 Step -1
            If _history(i) >= addPosition Then
                _history(i) += items.Count
            End If
        Next
        For i As Integer = UpNext.Count - 1 To 0 Step -1
            If UpNext(i) >= addPosition Then
                UpNext(i) += items.Count
            End If
        Next
        For i As Integer = BannedIndices.Count - 1 To 0 Step -1
            If BannedIndices(i) >= addPosition Then
                BannedIndices(i) += items.Count
            End If
        Next
        CheckAndEnqueueDeferredTracks(items, addPosition)
        If Not IsShuffleEnabled() Then
            ' Linear playback takes UpNext first. While UpNext holds more entries than earlier
            ' inserts, the new indices go into UpNext at _insertOffset, so they play right after
            ' those inserts and not after every queued entry.
            If _insertOffset < UpNext.Count Then
                Dim newIndices As Integer() = New Integer(items.Count - 1) {}
                For index As Integer = 0 To newIndices.Length - 1
                    newIndices(index) = addPosition + index
                Next
                UpNext.InsertRange(_insertOffset, newIndices)
            End If
            _insertOffset += items.Count
            Return
        End If
        ' In shuffle mode, history entries ahead of the current one that are not UpNext copies are
        ' dropped. The new indices then join both _history and UpNext, and the preview and unused
        ' shuffle order are shifted like the other lists.
        If _shufflePosition < _history.Count - 1 - UpNext.Count Then
            _history.RemoveRange(_shufflePosition + 1, _history.Count - _shufflePosition - 1 - UpNext.Count)
        End If
        Dim shuffleNewIndices As Integer() = New Integer(items.Count - 1) {}
        For index As Integer = 0 To shuffleNewIndices.Length - 1
            shuffleNewIndices(index) = addPosition + index
        Next
        _history.AddRange(shuffleNewIndices)
        UpNext.AddRange(shuffleNewIndices)
        If NextIndices.Count > 0 Then
            For i As Integer = 0 To NextIndices.Count - 1
                If NextIndices(i) >= addPosition Then
                    NextIndices(i) += items.Count
                End If
            Next
        End If
        For i As Integer = _shuffleSequencePosition To _shuffleOrder.Count - 1
            If _shuffleOrder(i) >= addPosition Then
                _shuffleOrder(i) += items.Count
            End If
        Next
    End Sub

    ''' <summary>
    ''' Appends at the end, so no stored index shifts. In shuffle mode the new indices join the end
    ''' of the shuffle order in list order, unshuffled.
    ''' </summary>
    Public Sub AppendTracks(items As IList(Of MediaFile))
        Dim addPosition As Integer = Tracks.Count
        Tracks.AddRange(items)
        CheckAndEnqueueDeferredTracks(items, addPosition)
        If Not IsShuffleEnabled() Then
            _insertOffset = 0
            Return
        End If
        For i As Integer = 0 To items.Count - 1
            _shuffleOrder.Add(addPosition + i)
        Next
    End Sub

    ''' <summary>
    ''' Makes track current, matching it by sort key or appending it if absent, and returns True
    ''' when Tracks grew. The track is removed from UpNext, and in shuffle mode from the preview and
    ''' the unused order; it is then inserted into history at _shufflePosition, so the previous
    ''' current entry moves one step ahead.
    ''' </summary>
    Public Function SetCurrentTrack(track As MediaFile) As Boolean
        Dim trackKey As Long = track.GetSortKey()
        Dim tmp_changed As Boolean = False
        Dim tmp_tx As Integer = -1
        For i As Integer = 0 To Tracks.Count - 1
            If Tracks(i).GetSortKey() = trackKey Then
                tmp_tx = i
                Exit For
            End If
        Next
        If tmp_tx = -1 Then
            tmp_tx = Tracks.Count
            Tracks.Add(track)
            tmp_changed = True
        End If
        For i As Integer = UpNext.Count - 1 To 0 Step -1
            If UpNext(i) = tmp_tx Then
                UpNext.RemoveAt(i)
            End If
        Next
        If Not IsShuffleEnabled() Then
            _playOrderPosition = tmp_tx
        Else
            For i As Integer = NextIndices.Count - 1 To 0 Step -1
                If NextIndices(i) = tmp_tx Then
                    NextIndices.RemoveAt(i)
                    Exit For
                End If
            Next
            For i As Integer = _shuffleOrder.Count - 1 To _shuffleSequencePosition Step -1
                If _shuffleOrder(i) = tmp_tx Then
                    _shuffleOrder.RemoveAt(i)
                    Exit For
                End If
            Next
            If _shufflePosition < 0 OrElse _history.Count = 0 Then
                _shufflePosition = 0
            End If
            _history.Insert(_shufflePosition, tmp_tx)
        End If
        Return tmp_changed
    End Function

    ''' <summary>
    ''' Removes tracks from the front of the played part until fewer than count precede the current
    ''' one, and returns whether any were removed. Each RemoveTrackAt lowers the current position by
    ''' one. Example in linear mode: position 12 and count 10 remove three tracks and stop at
    ''' position 9. A count of 0 or less removes nothing.
    ''' </summary>
    Public Function TrimHistory(count As Integer) As Boolean
        Dim returnValue As Boolean = False
        If count > 0 Then
            If IsShuffleEnabled() Then
                While _shufflePosition >= count
                    returnValue = True
                    RemoveTrackAt(_history(0))
                End While
            Else
                While GetCurrentIndex() >= count
                    returnValue = True
                    RemoveTrackAt(0)
                End While
            End If
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Removes one track and renumbers every stored index above it. In shuffle mode, removing the
    ''' current entry or one before it moves _shufflePosition back by one. In linear mode the
    ''' position shifts when it lies after the track; otherwise _insertOffset shrinks when the track
    ''' lies among the inserted ones after the current track.
    ''' </summary>
    Public Sub RemoveTrackAt(index As Integer)
        RemoveIndex(UpNext, 0, index)
        RemoveIndex(BannedIndices, 0, index)
        RemoveIndex(_playedIndices, 0, index)
        If IsShuffleEnabled() Then
            For i As Integer = _history.Count - 1 To 0 Step -1
                If _history(i) = index Then
                    _history.RemoveAt(i)
                    If i = _shufflePosition Then
                        _shufflePosition -= 1
                    ElseIf i < _shufflePosition Then
                        _shufflePosition -= 1
                    End If
                ElseIf _history(i) > index Then
                    _history(i) -= 1
                End If
            Next
            RemoveIndex(NextIndices, 0, index)
            RemoveIndex(_shuffleOrder, _shuffleSequencePosition, index)
        ElseIf _playOrderPosition > index Then
            _playOrderPosition -= 1
        ElseIf _playOrderPosition + _insertOffset > index Then
            _insertOffset -= 1
        End If
        Tracks.RemoveAt(index)
    End Sub

    ''' <summary>
    ''' Scans from the end down to startPosition, removing entries equal to index and lowering
    ''' larger ones; entries before startPosition, such as used shuffle entries, stay as they are.
    ''' </summary>
    Private Sub RemoveIndex(list As List(Of Integer), startPosition As Integer, index As Integer)
        For i As Integer = list.Count - 1 To startPosition Step -1
            If list(i) = index Then
                list.RemoveAt(i)
            ElseIf list(i) > index Then
                list(i) -= 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Takes the indices out of the preview and the unused part of the shuffle order.
    ''' </summary>
    Private Sub RemoveFromShuffleSequence(indexLost As HashSet(Of Integer))
        For i As Integer = NextIndices.Count - 1 To 0 Step -1
            If indexLost.Contains(NextIndices(i)) Then
                NextIndices.RemoveAt(i)
            End If
        Next
        For i As Integer = _shuffleOrder.Count - 1 To _shuffleSequencePosition Step -1
            If indexLost.Contains(_shuffleOrder(i)) Then
                _shuffleOrder.RemoveAt(i)
            End If
        Next
    End Sub

#End Region

#Region "Retrieval"

    ''' <summary>
    ''' Clears history, then drains NextTrack into a list until it returns Nothing. ShuffleTracks
    ''' uses RepeatMode.None so the order is used only once and the loop ends.
    ''' </summary>
    Public Function ToTrackList() As List(Of MediaFile)
        Dim returnValue As New List(Of MediaFile)(Tracks.Count)
        _history.Clear()
        Do
            Dim track As MediaFile = NextTrack(Nothing)
            If track Is Nothing Then
                Exit Do
            End If
            returnValue.Add(track)
        Loop
        Return returnValue
    End Function

    ''' <summary>
    ''' Linear mode steps to the previous playable, unbanned track and leaves the position at -1,
    ''' with no result, when there is none. Shuffle mode steps back one history entry; while UpNext
    ''' has entries, the entry being left is removed from history first.
    ''' </summary>
    Public Function PreviousTrack() As MediaFile
        Dim returnValue As MediaFile
        If Not IsShuffleEnabled() Then
            _insertOffset = 0
            _playOrderPosition = FindPreviousIndex(_playOrderPosition)
            If _playOrderPosition = -1 Then
                returnValue = Nothing
            Else
                returnValue = Tracks(_playOrderPosition)
            End If
        ElseIf _shufflePosition <> -1 Then
            If UpNext.Count > 0 Then
                _history.RemoveAt(_shufflePosition)
            End If
            _shufflePosition -= 1
            If _shufflePosition < 0 Then
                returnValue = Nothing
            Else
                returnValue = Tracks(_history(_shufflePosition))
            End If
        Else
            returnValue = Nothing
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Walks backwards from startIndex, clamping it into range first, and returns -1 on reaching
    ''' the start; it does not wrap in any repeat mode.
    ''' </summary>
    Private Function FindPreviousIndex(startIndex As Integer) As Integer
        Dim index As Integer = startIndex
        Do
            index -= 1
            If index >= Tracks.Count Then
                index = Tracks.Count - 1
            End If
            If index < 0 Then
                Return -1
            End If
        Loop While Not Tracks(index).IsAccessible() OrElse BannedIndices.Contains(index)
        Return index
    End Function

    ''' <summary>
    ''' Shuffle mode just advances. Linear mode clears UpNext and tries up to 100 random indices,
    ''' avoiding inaccessible, banned and already played ones; after 100 tries the last draw is used
    ''' regardless. The played list is cleared once it has as many entries as Tracks.
    ''' </summary>
    Public Function PickRandomTrack() As MediaFile
        Dim returnValue As MediaFile
        If IsShuffleEnabled() Then
            returnValue = NextTrack(Nothing)
        ElseIf Tracks.Count <= 1 Then
            returnValue = Nothing
        Else
            _insertOffset = 0
            UpNext.Clear()
            If _playedIndices.Count >= Tracks.Count Then
                _playedIndices.Clear()
            End If
            Dim index As Integer
            Dim attempts As Integer = 0
            Do
                index = randomGen.Next(Tracks.Count)
                attempts += 1
            Loop While attempts <> 100 AndAlso (Not Tracks(index).IsAccessible() OrElse (BannedIndices.Contains(index) OrElse _playedIndices.Contains(index)))
            _playedIndices.Add(index)
            _playOrderPosition = index
            returnValue = Tracks(_playOrderPosition)
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Advances and returns the new current track, or Nothing at the end. excludedPaths only
    ''' affects draws from the shuffle order.
    ''' </summary>
    Public Function NextTrack(excludedPaths As HashSet(Of FilePath2)) As MediaFile
        Dim returnValue As MediaFile
        Dim index As Integer = SelectNextIndex(True, excludedPaths, False)
        If index < 0 OrElse index >= Tracks.Count Then
            returnValue = Nothing
        Else
            returnValue = Tracks(index)
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Advances and returns the next index, or -1. Linear mode takes the head of UpNext, or else
    ''' the next playable index. Shuffle mode, unless previewing, first moves forward in history and
    ''' drops the head of UpNext, whose copy is being entered, then takes the head of the preview.
    ''' Otherwise it draws from the shuffle order. A preview call from PreloadShuffle skips the
    ''' history and preview steps and leaves its draws in history for the caller to move.
    ''' </summary>
    Private Function SelectNextIndex(allowRestart As Boolean, excludedPaths As HashSet(Of FilePath2), preview As Boolean) As Integer
        Dim savedHistory As List(Of Integer) = Nothing
        Dim savedPosition As Integer = 0
        Dim returnValue As Integer
        If Tracks Is Nothing OrElse Tracks.Count = 0 Then
            _playOrderPosition = -1
            _insertOffset = 0
            returnValue = -1
        ElseIf Not IsShuffleEnabled() Then
            _insertOffset = 0
            If UpNext.Count > 0 Then
                _playOrderPosition = UpNext(0)
                UpNext.RemoveAt(0)
                _playedIndices.Add(_playOrderPosition)
                returnValue = _playOrderPosition
            Else
                Dim nextIndex As Integer = FindNextIndex(_playOrderPosition)
                If nextIndex <> -1 Then
                    _playOrderPosition = nextIndex
                    _playedIndices.Add(_playOrderPosition)
                End If
                returnValue = nextIndex
            End If
        Else
            If Not preview Then
                If _shufflePosition + 1 < _history.Count Then
                    If UpNext.Count > 0 Then
                        UpNext.RemoveAt(0)
                    End If
                    If _shufflePosition < 0 Then
                        _shufflePosition = 0
                    Else
                        _shufflePosition += 1
                    End If
                    Dim historyIndex As Integer = _history(_shufflePosition)
                    If historyIndex >= Tracks.Count Then
                        Return -1
                    End If
                    Return historyIndex
                End If
                If NextIndices.Count > 0 Then
                    Dim queuedIndex As Integer = NextIndices(0)
                    NextIndices.RemoveAt(0)
                    _shufflePosition = _history.Count
                    _history.Add(queuedIndex)
                    Return queuedIndex
                End If
            End If
            Dim restarted As Boolean = False
            Dim selected As Integer
            Do
                selected = -1
                ' Each entry visited advances the sequence position, even when it is excluded,
                ' banned or tagged SkipWhenShuffling, so skipped entries are not retried until a
                ' rebuild.
                While _shuffleSequencePosition < _shuffleOrder.Count
                    Dim candidateIndex As Integer = _shuffleOrder(_shuffleSequencePosition)
                    _shuffleSequencePosition += 1
                    Dim candidate As MediaFile = Tracks(candidateIndex)
                    If excludedPaths Is Nothing OrElse Not excludedPaths.Contains(candidate.Path) Then
                        If Not BannedIndices.Contains(candidateIndex) AndAlso Not candidate.HasTagValue(TagCode.SkipWhenShuffling) Then
                            selected = candidateIndex
                            Exit While
                        End If
                    End If
                End While
                If selected <> -1 Then
                    _shufflePosition = _history.Count
                    _history.Add(selected)
                    Return selected
                End If
                ' When the order runs dry it is rebuilt at most once per call, and only if repeat
                ' is on and a restart is allowed.
                If restarted OrElse RepeatMode = 0 OrElse Not allowRestart Then
                    Return -1
                End If
                ' Passing -1 rebuilds the whole order and clears history. In preview mode the
                ' history and position are saved and restored so a look-ahead does not disturb
                ' playback, and keepNext keeps the preview already loaded; a rebuild that yields
                ' no order ends the loop with -1.
                If preview Then
                    savedPosition = _shufflePosition
                    savedHistory = New List(Of Integer)(_history)
                End If
                restarted = True
                SetCurrentIndex(-1, Nothing, preview)
                If preview Then
                    _history.Clear()
                    _history.AddRange(savedHistory)
                    _shufflePosition = savedPosition
                End If
            Loop While _shuffleOrder.Count <> 0
            returnValue = -1
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Returns the history tracks with Marker at the current entry, lowered for each invalid entry
    ''' skipped before it so it still points at the same track.
    ''' </summary>
    Public Function GetQueueSnapshot() As IndexedList(Of MediaFile)
        Dim marker As Integer = _shufflePosition
        Dim returnValue As New IndexedList(Of MediaFile)
        For i As Integer = 0 To _history.Count - 1
            Dim index As Integer = _history(i)
            If index >= 0 AndAlso index < Tracks.Count Then
                returnValue.Add(Tracks(index))
            ElseIf i < _shufflePosition Then
                marker -= 1
            End If
        Next
        returnValue.Marker = marker
        Return returnValue
    End Function

    ''' <summary>
    ''' Builds the display list. Linear mode lists the now-playing track and UpNext, then
    ''' regenerates NextIndices from after the last UpNext index, or after the current one when
    ''' UpNext is empty, skipping queued and banned indices until UpNext plus NextIndices reach 100.
    ''' Shuffle mode lists history from the current entry and preloads enough to fill about 100.
    ''' NextIndices is appended in both modes.
    ''' </summary>
    Public Function GetUpcomingTracks() As List(Of MediaFile)
        Dim returnValue As New List(Of MediaFile)(100)
        If Not IsShuffleEnabled() Then
            If PlaybackService.GetNowPlayingTrack() IsNot Nothing Then
                returnValue.Add(PlaybackService.GetNowPlayingTrack())
            End If
            For Each index As Integer In UpNext
                If index <> -1 AndAlso index < Tracks.Count Then
                    returnValue.Add(Tracks(index))
                End If
            Next
            NextIndices.Clear()
            If returnValue.Count < 100 Then
                Dim upNextCount As Integer = UpNext.Count
                Dim queued As New HashSet(Of Integer)(upNextCount)
                Dim lastIndex As Integer = _playOrderPosition
                For Each index As Integer In UpNext
                    lastIndex = index
                    queued.Add(index)
                Next
                For i As Integer = lastIndex + 1 To Tracks.Count - 1
                    If Not queued.Contains(i) AndAlso Not BannedIndices.Contains(i) Then
                        NextIndices.Add(i)
                        If upNextCount + NextIndices.Count >= 100 Then
                            Exit For
                        End If
                    End If
                Next
            End If
        Else
            If _shufflePosition >= 0 Then
                For i As Integer = _shufflePosition To _history.Count - 1
                    Dim index As Integer = _history(i)
                    If index >= 0 AndAlso index < Tracks.Count Then
                        returnValue.Add(Tracks(index))
                    End If
                Next
            End If
            PreloadShuffle(100 - (returnValue.Count + NextIndices.Count))
        End If
        For Each index As Integer In NextIndices
            If index < Tracks.Count Then
                returnValue.Add(Tracks(index))
            End If
        Next
        Return returnValue
    End Function

    ''' <summary>
    ''' Looks ahead up to count shuffle draws. Each draw is made in preview mode and lands in
    ''' history; the Finally block moves everything added onto NextIndices and restores the
    ''' position, so history ends unchanged even on an early return. It stops early once the shuffle
    ''' can supply no more. Callers in this class ignore the result, and a count of 0 or less draws
    ''' nothing.
    ''' </summary>
    Public Function PreloadShuffle(count As Integer) As Integer
        If IsShuffleEnabled() Then
            Dim savedPosition As Integer = _shufflePosition
            Dim historyCount As Integer = _history.Count
            Try
                For i As Integer = 0 To count - 1
                    If SelectNextIndex(True, Nothing, True) = -1 OrElse _history.Count - historyCount >= count Then
                        Return i
                    End If
                Next
            Finally
                For i As Integer = historyCount To _history.Count - 1
                    NextIndices.Add(_history(i))
                Next
                _history.RemoveRange(historyCount, _history.Count - historyCount)
                _shufflePosition = savedPosition
            End Try
        End If
        Return count
    End Function

    ''' <summary>
    ''' Reads offset places into UpNext and then NextIndices without loading more; returns -1 past
    ''' the end or for a negative offset.
    ''' </summary>
    Public Function GetIndexAtOffset(offset As Integer) As Integer
        Dim returnValue As Integer
        If offset < 0 Then
            returnValue = -1
        ElseIf offset < UpNext.Count Then
            returnValue = UpNext(offset)
        Else
            offset -= UpNext.Count
            If offset < NextIndices.Count Then
                returnValue = NextIndices(offset)
            Else
                returnValue = -1
            End If
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Walks forward from startIndex, clamped into range, skipping inaccessible and banned tracks.
    ''' At the end it wraps to 0 only when repeat is on and there was a start; otherwise it returns
    ''' -1. Example: three tracks, start 2, repeat on and track 0 banned give 1. If the walk comes
    ''' back round to startIndex under repeat, that index is returned as is.
    ''' </summary>
    Private Function FindNextIndex(startIndex As Integer) As Integer
        If startIndex >= Tracks.Count Then
            startIndex = Tracks.Count - 1
        End If
        Dim index As Integer = startIndex
        Do
            index += 1
            If index >= Tracks.Count Then
                If RepeatMode = 0 OrElse startIndex = -1 Then
                    Return -1
                End If
                index = 0
            End If
            If Tracks(index).IsAccessible() AndAlso Not BannedIndices.Contains(index) Then
                Exit Do
            End If
        Loop While index <> startIndex
        If index = startIndex AndAlso RepeatMode = 0 Then
            Return -1
        End If
        Return index
    End Function

    ''' <summary>
    ''' True when the adjacent track in either direction shares the album.
    ''' </summary>
    Public Function HasSameAlbumNeighbor(track As MediaFile) As Boolean
        Return IsSameAlbumInDirection(track, 1) OrElse IsSameAlbumInDirection(track, -1)
    End Function

    ''' <summary>
    ''' Returns False while AutoDj is enabled, and for the forward direction when UpNext has
    ''' entries, because the next track then comes from UpNext. Shuffle mode answers only from
    ''' whether Grouping is Album; linear mode compares album keys with the neighbouring playable
    ''' index.
    ''' </summary>
    Private Function IsSameAlbumInDirection(track As MediaFile, direction As Integer) As Boolean
        Dim returnValue As Boolean
        If AppSettings.AutoDjSettings.Enabled OrElse (direction = 1 AndAlso UpNext.Count > 0) Then
            returnValue = False
        ElseIf IsShuffleEnabled() Then
            returnValue = Grouping = TagGroup.Album
        Else
            Dim neighbour As Integer = If(direction = -1, FindPreviousIndex(_playOrderPosition), FindNextIndex(_playOrderPosition))
            If neighbour = -1 OrElse neighbour = _playOrderPosition Then
                returnValue = False
            Else
                returnValue = track.GetAlbumKey() = Tracks(neighbour).GetAlbumKey()
            End If
        End If
        Return returnValue
    End Function

#End Region

#Region "Classes"

    ''' <summary>
    ''' Orders track indices by rating, highest first, with a RatingLoveBan value of L counted as
    ''' 100, so such a track sorts before one rated 80.
    ''' </summary>
    Private NotInheritable Class RatingComparer
        Inherits Comparer(Of Integer)

        Private ReadOnly _tracks As List(Of MediaFile)

        Public Sub New(trackList As List(Of MediaFile))
            _tracks = trackList
        End Sub

        Public Overrides Function Compare(x As Integer, y As Integer) As Integer
            Dim tv1 As Integer
            Dim t As MediaFile = _tracks(x)
            tv1 = If(t.GetTagValue(TagCode.RatingLoveBan) = "L", 100, t.GetRating())
            t = _tracks(y)
            Return If(t.GetTagValue(TagCode.RatingLoveBan) = "L", 100, t.GetRating()) - tv1
        End Function
    End Class

    ''' <summary>
    ''' Pairs a track index with a random sort key; the one-argument constructor leaves SortKey at
    ''' 0.
    ''' </summary>
    Private Structure WeightedIndex

        Public TrackIndex As Integer
        Public SortKey As Double

        Public Sub New(index As Integer)
            TrackIndex = index
        End Sub

        Public Sub New(index As Integer, key As Double)
            TrackIndex = index
            SortKey = key
        End Sub
    End Structure

    ''' <summary>
    ''' Sorts by SortKey ascending, comparing the doubles directly rather than subtracting them.
    ''' </summary>
    Private NotInheritable Class WeightedIndexComparer
        Inherits Comparer(Of WeightedIndex)

        Public Sub New()
        End Sub

        Public Overrides Function Compare(x As WeightedIndex, y As WeightedIndex) As Integer
            Dim returnValue As Integer
            If x.SortKey = y.SortKey Then
                returnValue = 0
            ElseIf x.SortKey < y.SortKey Then
                returnValue = -1
            Else
                returnValue = 1
            End If
            Return returnValue
        End Function
    End Class

    ''' <summary>
    ''' Orders by the RatingAlbum tag parsed as an integer, highest first; a value that does not
    ''' parse counts as 0.
    ''' </summary>
    Private NotInheritable Class AlbumRatingComparer
        Inherits Comparer(Of Integer)

        Private ReadOnly _tracks As List(Of MediaFile)

        Public Sub New(trackList As List(Of MediaFile))
            _tracks = trackList
        End Sub

        Public Overrides Function Compare(x As Integer, y As Integer) As Integer
            Dim val1 As Integer
            Integer.TryParse(_tracks(x).GetTagValue(TagCode.RatingAlbum), val1)
            Dim val2 As Integer
            Integer.TryParse(_tracks(y).GetTagValue(TagCode.RatingAlbum), val2)
            Return val2 - val1
        End Function
    End Class

    ''' <summary>
    ''' Orders by DateAdded, newest first.
    ''' </summary>
    Private NotInheritable Class DateAddedComparer
        Inherits Comparer(Of Integer)

        Private ReadOnly _tracks As List(Of MediaFile)

        Public Sub New(trackList As List(Of MediaFile))
            _tracks = trackList
        End Sub

        Public Overrides Function Compare(x As Integer, y As Integer) As Integer
            Dim returnValue As Integer
            If DateTime.Compare(_tracks(x).DateAdded, _tracks(y).DateAdded) = 0 Then
                returnValue = 0
            ElseIf DateTime.Compare(_tracks(x).DateAdded, _tracks(y).DateAdded) < 0 Then
                returnValue = 1
            Else
                returnValue = -1
            End If
            Return returnValue
        End Function
    End Class

    ''' <summary>
    ''' Orders by the AlbumDateAdded tag, newest first; an unparsable date becomes DateTime.MinValue
    ''' and sorts last.
    ''' </summary>
    Private NotInheritable Class AlbumDateAddedComparer
        Inherits Comparer(Of Integer)

        Private ReadOnly _tracks As List(Of MediaFile)

        Public Sub New(trackList As List(Of MediaFile))
            _tracks = trackList
        End Sub

        Public Overrides Function Compare(x As Integer, y As Integer) As Integer
            Dim returnValue As Integer
            Dim date1 As DateTime
            DateTime.TryParse(_tracks(x).GetTagValue(TagCode.AlbumDateAdded), date1)
            Dim date2 As DateTime
            DateTime.TryParse(_tracks(y).GetTagValue(TagCode.AlbumDateAdded), date2)
            If DateTime.Compare(date1, date2) = 0 Then
                returnValue = 0
            ElseIf DateTime.Compare(date1, date2) < 0 Then
                returnValue = 1
            Else
                returnValue = -1
            End If
            Return returnValue
        End Function
    End Class

#End Region

End Class
