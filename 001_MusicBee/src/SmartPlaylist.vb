''' <summary>
''' Builds a playlist on demand from a set of rule files stored beside its own file as name_0,
''' name_1 and so on, plus an optional name_global filter. EnsureLoaded reads those files lazily and
''' takes the playlist-wide settings from the first rule. Save writes the settings back into every
''' rule, rewrites the files and forces a reload on next access. GetTracks3 walks the rules in
''' order, drawing tracks from per-rule queues that persist between calls, skipping anything already
''' handed out and keeping recent artists apart, then optionally shuffles the whole result. All
''' generation state is guarded by the addedPaths lock and is reset by ClearRuntimeState, which Save
''' also calls.
''' </summary>
Friend NotInheritable Class SmartPlaylist
    Inherits PlaylistFile

    ''' <summary>
    ''' Number of most recently picked artists that a new track's artist must differ from; zero or
    ''' less turns the check off.
    ''' </summary>
    Public ArtistSpacing As Integer
    ''' <summary>
    ''' When set, each rule hands out tracks straight from its queue with no artist check, and the
    ''' combined result is shuffled and then spaced by artist afterwards.
    ''' </summary>
    Public Shuffle As Boolean
    ''' <summary>
    ''' Optional filter loaded from the name_global file; its query is applied to every rule's
    ''' freshly fetched candidates.
    ''' </summary>
    Public GlobalRule As ShuffleMixSettings
    ''' <summary>
    ''' One rule per numbered file, in the order the file names sort; the list index also decides
    ''' each rule's file suffix on save.
    ''' </summary>
    Public ReadOnly Rules As New List(Of ShuffleMixSettings)
    ''' <summary>
    ''' Cleared by Save so that the next accessor rereads the rule files.
    ''' </summary>
    Private loaded As Boolean = False
    ''' <summary>
    ''' Paths already placed in a generated list. They are kept across calls so later calls do not
    ''' repeat them until a rule's queue is refilled or ClearRuntimeState runs. This set is also the
    ''' lock object for all generation state.
    ''' </summary>
    Private ReadOnly addedPaths As New HashSet(Of FilePath2)(521, PathComparer2.Instance)
    ''' <summary>
    ''' Artist keys in pick order, most recent last; only ClearRuntimeState empties it, so spacing
    ''' carries over between calls.
    ''' </summary>
    Private ReadOnly recentArtists As New List(Of String)

    Sub New()
        Format = CType(10, PlaylistFormat)
    End Sub

    ''' <summary>
    ''' Places the playlist file in playlistFolder as the sanitised name plus .xradiopf; its rule
    ''' files later sit beside it as that file name plus _0, _1 and so on.
    ''' </summary>
    Sub New(ByVal playlistFolder As FolderPath, ByVal playlistName As String)
        Location = New ViewKey(PlaylistKind.Playlist, TempFiles.ResolveFile(playlistFolder, TempFiles.SanitizeFileName(playlistName & ".xradiopf")))
        _displayName = playlistName
        AppState.AppHost.hyv(Me, Nothing)
        Format = CType(10, PlaylistFormat)
        Mode = CType(3, ItemType)
    End Sub

    ''' <summary>
    ''' Wraps an existing playlist file; its rules are not read until EnsureLoaded runs.
    ''' </summary>
    Sub New(ByVal playlistPath As FilePath2)
        Location = New ViewKey(PlaylistKind.Playlist, playlistPath)
        _displayName = playlistPath.GetNameWithoutExtension()
        Format = CType(10, PlaylistFormat)
        Mode = CType(3, ItemType)
    End Sub

    Public Overrides Function HasGroupedTracks() As Boolean
        Return False
    End Function

    Public Overrides Function CanGroupTracks() As Boolean
        Return False
    End Function

    Public Overrides Function GetTitle() As String
        Return ""
    End Function

    Public Overrides Sub SetTitle(ByVal value As String)
    End Sub

    Public Overrides Function IsRemote() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Each settings accessor loads first, so a value set before loading is not later overwritten
    ''' by the copy read from the first rule.
    ''' </summary>
    Public Overrides Function GetRefreshSetting() As TriState
        EnsureLoaded()
        Return RefreshSetting
    End Function

    ''' <summary>
    ''' Only this setter saves at once, and only on a real change; highlight colour, layout and
    ''' group-by wait for the next Save. Saving here also resets all generation state.
    ''' </summary>
    Public Overrides Sub SetRefreshSetting(ByVal value As TriState)
        EnsureLoaded()
        If value <> RefreshSetting Then
            RefreshSetting = value
            Save()
        End If
    End Sub

    Public Overrides Function GetHighlightColor() As Color
        EnsureLoaded()
        Return HighlightColor
    End Function

    Public Overrides Sub SetHighlightColor(ByVal value As Color)
        EnsureLoaded()
        HighlightColor = value
    End Sub

    ''' <summary>
    ''' Backup, export path, groups, sort, main tag and hidden state are fixed for this playlist
    ''' type; the matching setters discard their values.
    ''' </summary>
    Public Overrides Function GetKeepBackup() As Boolean
        Return False
    End Function

    Public Overrides Sub SetKeepBackup(ByVal value As Boolean)
    End Sub

    Public Overrides Function GetExportPath() As FilePath2
        Return FilePath2.Empty
    End Function

    Public Overrides Sub SetExportPath(ByVal value As FilePath2)
    End Sub

    Public Overrides Function GetGroups() As List(Of KeyValuePair(Of String, List(Of ColumnDefinition)))
        Return Nothing
    End Function

    Public Overrides Sub SetGroups(ByVal value As List(Of KeyValuePair(Of String, List(Of ColumnDefinition))))
    End Sub

    Public Overrides Function GetSortMode() As SortMode
        Return SortMode.None
    End Function

    Public Overrides Sub SetSortMode(ByVal value As SortMode)
    End Sub

    Public Overrides Function GetSortColumns() As SortColumn()
        Return Nothing
    End Function

    Public Overrides Sub SetSortColumns(ByVal value As SortColumn())
    End Sub

    Public Overrides Function GetMainTag() As MusicBee.Media.TagCode
        Return MusicBee.Media.TagCode.None
    End Function

    Public Overrides Sub SetMainTag(ByVal value As MusicBee.Media.TagCode)
    End Sub

    Public Overrides Function GetIsHidden() As Boolean
        Return False
    End Function

    Public Overrides Sub SetIsHidden(ByVal value As Boolean)
    End Sub

    Public Overrides Function GetLayout() As ContentLayoutKey
        EnsureLoaded()
        Return Layout
    End Function

    Public Overrides Sub SetLayout(ByVal value As ContentLayoutKey)
        EnsureLoaded()
        Layout = value
    End Sub

    Public Overrides Function GetGroupBy() As AlbumSortKey
        EnsureLoaded()
        Return GroupBy
    End Function

    Public Overrides Sub SetGroupBy(ByVal value As AlbumSortKey)
        EnsureLoaded()
        GroupBy = value
    End Sub

    Public Overrides Function IsRemovable() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Nothing to do here; the rule files are read on demand by EnsureLoaded.
    ''' </summary>
    Public Overrides Sub Load()
    End Sub

    Public Overrides Function GetChildren() As List(Of MediaNode2)
        Return New List(Of MediaNode2)
    End Function

    ''' <summary>
    ''' Always refuses tracks; the contents come only from the rules in GetTracks3.
    ''' </summary>
    Public Overrides Function CanContainTrack(ByVal file As MediaFile) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Runs a full generation through GetTracks3, so each call advances the rule queues and
    ''' consecutive calls need not return the same tracks.
    ''' </summary>
    Public Overrides Function GetTrackPaths() As List(Of FilePath2)
        Dim tracks As List(Of MediaFile) = GetTracks3(TriState.UseDefault)
        Dim paths As New List(Of FilePath2)(tracks.Count)
        For Each track As MediaFile In tracks
            paths.Add(DragDropUtil.alns(track))
        Next
        Return paths
    End Function

    Public Overrides Function GetPathArray() As FilePath2()
        Return GetTrackPaths().ToArray()
    End Function

    ''' <summary>
    ''' Works under the addedPaths lock. For each rule, SecondaryItems is a queue of candidates not
    ''' yet taken, stored reversed so that the next track in rule order sits at the end and RemoveAt
    ''' stays cheap; PrimaryItems keeps the last fetched candidate list. Exceptions are logged and
    ''' the tracks gathered so far are returned.
    ''' </summary>
    Public Overrides Function GetTracks3(Optional ByVal forceUseAudioFirst As TriState = TriState.UseDefault) As List(Of MediaFile)
        Dim result As New List(Of MediaFile)
        SyncLock addedPaths
            Try
                EnsureLoaded()
                Dim refills As Integer
                Dim passes As Integer
                Dim albumKey As Long
                Dim originalCount As Integer
                For ruleIndex As Integer = 0 To Rules.Count - 1
                    Dim rule As ShuffleMixSettings = Rules(ruleIndex)
                    ' Keeps the rule's location matching its index, the same naming that Save
                    ' uses.
                    rule.Location.Source = Location.Source & "_" & ruleIndex
                    Dim query As PlaylistCriteria = rule.GetQuery()
                    Dim candidates As List(Of MediaFile) = rule.PrimaryItems
                    Dim pending As List(Of MediaFile) = rule.SecondaryItems
                    Dim remaining As Integer
                    ' A count limit is used as is. A percentage is taken of the candidate list
                    ' with integer division, so 10 percent of 257 candidates gives 25. With no
                    ' candidates cached yet, 1 only gets the loop going, and the real figure is
                    ' set after the first fetch.
                    If query.LimitType <> MusicBee.Media.QueryLimitType.Percent Then
                        remaining = query.LimitCount
                    ElseIf candidates Is Nothing Then
                        remaining = 1
                    Else
                        remaining = candidates.Count * query.LimitCount \ 100
                    End If
                    refills = 0
                    While remaining > 0
                        ' An empty or missing queue is refilled from the rule's current matches,
                        ' filtered by the global rule when there is one.
                        If pending Is Nothing OrElse pending.Count = 0 Then
                            candidates = rule.GetTracks3(TriState.UseDefault)
                            If GlobalRule IsNot Nothing Then
                                candidates = DragDropUtil.alnp(candidates, GlobalRule.GetQuery())
                            End If
                            If candidates.Count = 0 Then
                                Exit While
                            End If
                            rule.PrimaryItems = candidates
                            ' The percentage is worked out again from the fresh list, replacing
                            ' whatever was still remaining before.
                            If query.LimitType = MusicBee.Media.QueryLimitType.Percent Then
                                remaining = candidates.Count * query.LimitCount \ 100
                            End If
                            ' A non-null queue here means this rule ran dry, so its tracks are
                            ' released from addedPaths and may be handed out again. On a first
                            ' fill the set is left alone, so tracks from other rules and earlier
                            ' calls stay excluded.
                            If pending IsNot Nothing Then
                                For Each file As MediaFile In candidates
                                    addedPaths.Remove(DragDropUtil.alns(file))
                                Next
                            End If
                            ' Copied and reversed so that taking from the end returns the
                            ' candidates in their original order.
                            pending = New List(Of MediaFile)(candidates)
                            pending.Reverse()
                            rule.SecondaryItems = pending
                        End If
                        Dim index As Integer = pending.Count - 1
                        Dim track As MediaFile
                        Dim path As FilePath2
                        ' Shuffle mode takes the next track and drops it from the queue whether or
                        ' not it was new; only new paths count against the limit.
                        If Shuffle Then
                            track = pending(index)
                            path = DragDropUtil.alns(track)
                            If addedPaths.Add(path) Then
                                remaining -= 1
                                result.Add(track)
                            End If
                            pending.RemoveAt(index)
                        Else
                            Dim artist As String
                            passes = 0
                            ' Scans from the queue end towards its front for a track whose artist
                            ' is not among the last ArtistSpacing picks. For example, with
                            ' ArtistSpacing 2 and recent artists A then B, tracks by B or A are
                            ' stepped over and the first track by any other artist is taken.
                            Do
                                ' When the scan first runs off the front, it restarts from the
                                ' end. When it runs off a second time, it refetches this rule's
                                ' queue once (tracked by refills), and after that it gives up on
                                ' the rule.
                                If index < 0 Then
                                    If passes = 1 Then
                                        If refills = 1 Then
                                            Exit While
                                        End If
                                        ' Setting the queue to Nothing makes the refill keep
                                        ' addedPaths as it is.
                                        pending = Nothing
                                        refills = 1
                                        Continue While
                                    End If
                                    passes = 1
                                    index = pending.Count - 1
                                End If
                                track = pending(index)
                                If CInt(query.MediaKind) = 0 Then
                                    artist = track.GetPrimaryArtistKey()
                                Else
                                    artist = track.GetTagValue(MusicBee.Media.TagCode.AlbumArtist)
                                End If
                                ' No spacing, or an empty artist, accepts the track at index.
                                If ArtistSpacing <= 0 OrElse artist.Length <= 0 Then
                                    Exit Do
                                End If
                                For gap As Integer = 1 To ArtistSpacing
                                    ' Fewer recorded artists than gap means every recorded one was
                                    ' checked without a match, so the track is accepted.
                                    If recentArtists.Count - gap < 0 Then
                                        Exit Do
                                    End If
                                    If String.Compare(artist, recentArtists(recentArtists.Count - gap), StringComparison.OrdinalIgnoreCase) = 0 Then
                                        index -= 1
                                        Continue Do
                                    End If
                                Next
                                Exit Do
                            Loop
                            path = DragDropUtil.alns(track)
                            ' A track already handed out is only removed from the queue; its
                            ' artist is not recorded and nothing is counted.
                            If addedPaths.Contains(path) Then
                                pending.RemoveAt(index)
                            Else
                                If artist.Length > 0 Then
                                    recentArtists.Add(artist)
                                End If
                                ' With MediaKind 0 or no album, the single track is taken;
                                ' otherwise every track of its album is taken.
                                If CInt(query.MediaKind) = 0 OrElse Not track.HasAlbum() Then
                                    result.Add(track)
                                    remaining -= 1
                                    pending.RemoveAt(index)
                                    addedPaths.Add(path)
                                Else
                                    ' Every candidate with this album key not yet handed out is added and counted, so
                                    ' remaining can drop below zero and a limit can be overshot by
                                    ' an album.
                                    albumKey = track.GetAlbumKey()
                                    For i As Integer = 0 To candidates.Count - 1
                                        track = candidates(i)
                                        If track.GetAlbumKey() = albumKey AndAlso addedPaths.Add(DragDropUtil.alns(track)) Then
                                            result.Add(track)
                                            remaining -= 1
                                        End If
                                    Next
                                    ' Walks backwards so that removals do not shift the items
                                    ' still to be checked.
                                    For i As Integer = pending.Count - 1 To 0 Step -1
                                        track = pending(i)
                                        If track.GetAlbumKey() = albumKey Then
                                            pending.RemoveAt(i)
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End While
                Next
                ' The collected list is reordered with PlaybackOrder.Random; with ArtistSpacing 0
                ' that reordered list is the result.
                If Shuffle Then
                    Dim shuffled As List(Of MediaFile) = TrackComparer.aldt(result, PlaybackOrder.Random, False)
                    If ArtistSpacing = 0 Then
                        Return shuffled
                    End If
                    originalCount = shuffled.Count
                    result = New List(Of MediaFile)(originalCount)
                    Dim position As Integer = 0
                    ' The list shuffled grows while it is walked. A track whose artist is too
                    ' close is appended to the end to be retried, but only while position is below
                    ' originalCount, so a retried track is never appended again. If it is still
                    ' too close on the retry, it is left out, and the result can then be shorter
                    ' than the collected list.
                    Do While position < shuffled.Count
                        Dim track As MediaFile = shuffled(position)
                        Dim artistKey As String = track.GetPrimaryArtistKey()
                        Dim tooClose As Boolean = False
                        If artistKey.Length > 0 Then
                            For gap As Integer = 1 To ArtistSpacing
                                If recentArtists.Count - gap < 0 Then
                                    Exit For
                                End If
                                If String.Compare(artistKey, recentArtists(recentArtists.Count - gap), StringComparison.OrdinalIgnoreCase) = 0 Then
                                    If position < originalCount Then
                                        shuffled.Add(track)
                                    End If
                                    tooClose = True
                                    Exit For
                                End If
                            Next
                            If Not tooClose Then
                                recentArtists.Add(artistKey)
                            End If
                        End If
                        If Not tooClose Then
                            result.Add(track)
                        End If
                        position += 1
                    Loop
                End If
            Catch ex As Exception
                ' The partial result built before the failure is still returned.
                ErrorLog.WriteExceptionToLog(ex)
            End Try
        End SyncLock
        Return result
    End Function

    ''' <summary>
    ''' Despite the name, this regenerates through GetTracks3, as GetTracks2 and GetTrackPaths do.
    ''' </summary>
    Public Overrides Function GetCachedTracks() As List(Of MediaFile)
        Return GetTracks3(TriState.UseDefault)
    End Function

    ''' <summary>
    ''' Rule files are found as the playlist file name followed by _ and anything. The file ending
    ''' in .xradiopf_global becomes GlobalRule, and the rest become Rules in sorted order.
    ''' Playlist-wide settings are read from the first rule, which Save keeps in step with the
    ''' others; with no rules, only Layout is reset, to ContentLayout value 0.
    ''' </summary>
    Public Sub EnsureLoaded()
        Dim files As List(Of FilePath2)
        If Not loaded Then
            Rules.Clear()
            files = New List(Of FilePath2)(FileServices.FileServices.FileSearch.yrf(Location.Source.GetDirectory(), Location.Source.GetFileName() & "_*", CType(0, FileServices.SearchOption)))
            files.Sort(New PathComparer())
            For Each rulePath As FilePath2 In files
                If rulePath.GetExtension() <> ".xradiopf_global" Then
                    Rules.Add(New ShuffleMixSettings(rulePath))
                Else
                    GlobalRule = New ShuffleMixSettings(rulePath)
                End If
            Next
            If Rules.Count = 0 Then
                Layout = New ContentLayoutKey(CType(0, MusicBee.ContentLayout))
            Else
                Dim firstRule As ShuffleMixSettings = Rules(0)
                Layout = firstRule.GetLayout()
                GroupBy = firstRule.GetGroupBy()
                RefreshSetting = firstRule.GetRefreshSetting()
                HighlightColor = firstRule.GetHighlightColor()
                ArtistSpacing = firstRule.MinimumArtistGap
                Shuffle = firstRule.ShuffleEntireMix
            End If
            loaded = True
        End If
    End Sub

    Public Overrides Function GetTracks2(ByVal searchOption As FileServices.SearchOption) As List(Of MediaFile)
        Return GetTracks3(TriState.UseDefault)
    End Function

    ''' <summary>
    ''' Drops every rule's cached candidates and queue, the artist history and the handed-out set,
    ''' so the next GetTracks3 starts from scratch; the shared lock keeps this from running in the
    ''' middle of a generation.
    ''' </summary>
    Public Sub ClearRuntimeState()
        SyncLock addedPaths
            For i As Integer = 0 To Rules.Count - 1
                Dim rule As ShuffleMixSettings = Rules(i)
                rule.PrimaryItems = Nothing
                rule.SecondaryItems = Nothing
            Next
            recentArtists.Clear()
            addedPaths.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Copies the playlist-wide settings into every rule, so EnsureLoaded can read them back from
    ''' whichever rule ends up first, and renumbers the rule files from _0 by list position. Each
    ''' existing file matching name_* is first passed to FileService.yqe. loaded is cleared at the
    ''' end so that the next access rereads the files.
    ''' </summary>
    Public Overrides Sub Save()
        ClearRuntimeState()
        DeviceRegistry.DeletePath(Location.Source)
        For Each oldPath As FilePath2 In FileServices.FileServices.FileSearch.yrf(Location.Source.GetDirectory(), Location.Source.GetFileName() & "_*", CType(0, FileServices.SearchOption))
            FileServices.FileServices.FileService.yqe(oldPath, True)
        Next
        For i As Integer = 0 To Rules.Count - 1
            Dim rule As ShuffleMixSettings = Rules(i)
            rule.Location.Source = Location.Source & "_" & i
            rule.SetLayout(Layout)
            rule.SetRefreshSetting(RefreshSetting)
            rule.SetHighlightColor(HighlightColor)
            rule.SetGroupBy(GroupBy)
            rule.MinimumArtistGap = ArtistSpacing
            rule.ShuffleEntireMix = Shuffle
            rule.Save()
        Next
        If GlobalRule IsNot Nothing Then
            GlobalRule.Location.Source = Location.Source & "_global"
            GlobalRule.Save()
        End If
        loaded = False
        AppState.AppHost.hyz(Me)
    End Sub

    ''' <summary>
    ''' The track list is ignored; the contents come only from the rules.
    ''' </summary>
    Public Overrides Sub Save(ByVal files As List(Of MediaFile))
        Save()
    End Sub

    ''' <summary>
    ''' Each rule file keeps its suffix: Mix.xradiopf_0 becomes NewName.xradiopf_0, since the
    ''' extension is everything from the last dot. The search uses the current Location.Source name,
    ''' so this runs ahead of MyBase.Rename.
    ''' </summary>
    Public Overrides Sub Rename(ByVal newName As String)
        For Each oldPath As FilePath2 In FileServices.FileServices.FileSearch.yrf(Location.Source.GetDirectory(), Location.Source.GetFileName() & "_*", CType(0, FileServices.SearchOption))
            Dim newPath As FilePath2 = oldPath
            newPath.SetFileName(newName & newPath.GetExtension())
            FileServices.FileServices.FileService.yqh(oldPath, newPath, False)
        Next
        MyBase.Rename(newName)
    End Sub

    Public Overrides Sub ReplaceRoot(ByVal oldRoot As FolderPath, ByVal newRoot As FolderPath)
    End Sub

    Public Overrides Function RemapPaths(ByVal pathMap As Dictionary(Of FilePath2, FilePath2)) As Boolean
        Return False
    End Function

    Public Overrides Sub RemoveTracks(ByVal files As MediaFile())
    End Sub

    Public Overrides Sub ReorderTracks(ByVal indices As IList(Of Integer))
    End Sub

    ''' <summary>
    ''' Orders rule file paths by handing their string forms to FileServices.yem.
    ''' </summary>
    Private NotInheritable Class PathComparer
        Implements IComparer(Of FilePath2)

        Public Shared comparerInstance As New Global.PathComparer()

        Public Sub New()
        End Sub

        Public Function Compare(ByVal x As FilePath2, ByVal y As FilePath2) As Integer Implements IComparer(Of FilePath2).Compare
            Return FileServices.yem(CStr(x), CStr(y))
        End Function
    End Class
End Class
