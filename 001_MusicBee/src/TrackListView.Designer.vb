Partial Friend Class TrackListView
    Inherits GridControlBase
    Implements IGridSource

    Partial Protected Class AlbumTrackGrid
        Inherits GridControlBase.ListItemBase

        Public Context As ListLayout
        Public GroupTag As MusicBee.Media.TagCode
        Protected ReadOnly Owner As TrackListView
        Protected HeaderColumns() As TrackRow
        Protected ChangeCount As Integer
        Protected ViewMode As ThumbnailMode


        Public Sub Resort()

            SyncLock _syncLock
                InitialVersion += 1
                ResetState()
                GroupTag = MusicBee.Media.TagCode.None
                Dim order = Context.Padding
                Dim sortColumns = Owner.GetDisplayedTags
                Dim groupMode = If(Context.Style = ThumbnailMode.LargeAlbumAndTracks, SortMode2.GroupByAlbum, SortMode2.Standard)
                Dim sortTag = GetSortTag()
                Dim sortedByRank As Boolean
                Dim tagKeys As String()
                If Context.IsNowPlayingOrPlaylist Then
                    sortedByRank = IsSortedByRank()
                    If sortedByRank Then
                        sortColumns.Clear()
                    End If
                    If sortColumns.Count = 0 Then
                        If order = SortMode.None OrElse order = SortMode.Rank Then
                            If TypeOf (Context.Grouping) Is SmartPlaylist2 Then
                                Dim playlist = DirectCast(Context.Grouping, SmartPlaylist2)
                                If playlist.IsShuffled Then
                                    sortTag = MusicBee.Media.TagCode.None
                                    groupMode = SortMode2.Unsorted
                                End If
                            ElseIf sortedByRank OrElse Context.SourceInfo.Kind = PlaylistKind.NowPlaying Then
                                sortTag = MusicBee.Media.TagCode.None
                                groupMode = SortMode2.Unsorted
                            End If
                        End If
                    End If
                End If

                Dim buildRows As New MethodInvoker(Sub()
                                                       If HeaderColumns Is Nothing Then
                                                           If Tracks Is Nothing Then
                                                               ReDim HeaderColumns(-1)
                                                           Else
                                                               ReDim HeaderColumns(Tracks.Length - 1)
                                                               For i = 0 To Tracks.Length - 1
                                                                   HeaderColumns(i) = New TrackRow(i, Tracks(i))
                                                               Next
                                                           End If
                                                       End If
                                                   End Sub)

                If Context.SourceInfo.Kind = PlaylistKind.Podcast Then Return
                If order = SortMode.Random Then
                    Dim copies As New List(Of MediaFile)(Tracks.Length)
                    For i = 0 To Tracks.Length - 1
                        Dim layer = Tracks(i).Clone()
                        layer.InstanceId = i
                        copies.Add(layer)
                    Next
                    Dim shuffled As List(Of MediaFile) = TrackQueue.ShuffleTracks(copies)
                    copies = Nothing
                    If HeaderColumns Is Nothing Then ReDim HeaderColumns(Tracks.Length - 1)
                    Dim originals = DirectCast(Tracks.Clone(), MediaFile())
                    For i = 0 To shuffled.Count - 1
                        Dim layer = originals(shuffled(i).InstanceId)
                        Tracks(i) = layer
                        HeaderColumns(i) = New TrackRow(shuffled(i).InstanceId, layer)
                    Next
                ElseIf sortColumns.Count = 1 AndAlso sortColumns(0).SortField = MusicBee.Media.TagCode.Highlight AndAlso Not Context.IsNowPlayingOrPlaylist Then
                    tagKeys = New String(Tracks.Length - 1) {}
                    Dim keyBuilder As New System.Text.StringBuilder(256)
                    For i = 0 To Tracks.Length - 1
                        Dim layer = Tracks(i)
                        Dim marker As Char = "X"c
                        For j = 0 To ResourceHub._secondaryItems.Length - 1
                            If ResourceHub._secondaryItems(j).Filter.IsMatch(layer) Then
                                marker = " "c
                                Exit For
                            End If
                        Next
                        keyBuilder.Length = 0
                        keyBuilder.Append(marker)
                        keyBuilder.Append(layer.GetTagValue(MusicBee.Media.TagCode.Album))
                        keyBuilder.Append(layer.GetAlbumKey.ToString())
                        keyBuilder.Append(layer.GetTagValue(MusicBee.Media.TagCode.DiscAndTrackNo))
                        tagKeys(i) = keyBuilder.ToString
                    Next
                    Array.Sort(Of String, MediaFile)(tagKeys, Tracks, StringComparer.Ordinal)
                    If sortColumns(0).SortDirection = System.Windows.Forms.SortOrder.Descending Then
                        Array.Reverse(Tracks)
                    End If
                ElseIf Context.IsNowPlayingOrPlaylist = False Then
                    Dim trackSorter As New TrackComparer()
                    If trackSorter.PrepareSortKeys(Tracks, groupMode, sortTag, order, sortColumns, False) Then
                        GroupTag = trackSorter.GetPrimarySortTag
                        ParallelSort.SortArray(Of MediaFile)(Tracks, trackSorter)
                        Return
                    End If
                Else
                    Dim groupSorter As New GroupSortComparer()
                    If groupSorter.Configure(Tracks, groupMode, sortTag, order, sortColumns) AndAlso HeaderColumns Is Nothing Then Return
                    GroupTag = groupSorter.GetActiveSortTag
                    buildRows.Invoke()
                    ParallelSort.SortArray(Of TrackRow)(HeaderColumns, groupSorter)
                    If Context.SourceInfo.Kind <> PlaylistKind.NowPlaying Then
                        For i = 0 To HeaderColumns.Length - 1
                            Tracks(i) = HeaderColumns(i).Track
                        Next
                    End If
                End If
            End SyncLock
        End Sub

        Private Function GetSortTag() As MusicBee.Media.TagCode
            Select Case Context.Style
                Case ThumbnailMode.SmallAlbumAndTracks
                    Return MusicBee.Media.TagCode.None
                Case ThumbnailMode.LargeAlbumAndTracks
                    If Context.IsNowPlayingOrPlaylist AndAlso ViewMode <> ThumbnailMode.GridAlbumAndTracks AndAlso Not Context.Theme.AlwaysGroup Then
                        Return MusicBee.Media.TagCode.None
                    Else
                        Return If(CByte(Context.Theme.HeaderTags(0)) = CByte(0), Context.Theme.DetailTags(1), Context.Theme.HeaderTags(0))
                    End If
                Case Else
                    Return Context.SecondaryTag
            End Select
        End Function

        Public Sub BeginChange()
            ChangeCount += 1
            ResetState()
        End Sub


        Public Sub ReplaceTrack(ByVal oldTrack As MediaFile, ByVal newTrack As MediaFile)
            Dim rows = Items
            Dim sortKey = oldTrack.GetSortKey
            For i = rows.Length - 1 To 0 Step -1
                If rows(i).IsValid AndAlso rows(i).Track.GetSortKey = sortKey Then
                    rows(i).Track = newTrack
                    Invalidate(GetRowBounds(i))
                End If
            Next
        End Sub


        Public Sub AddTrack(ByVal track As MediaFile)
            ChangeCount += 1
            If Tracks Is Nothing Then
                ReDim Tracks(0), Items(0)
            Else
                ReDim Preserve Tracks(Tracks.Length), Items(Items.Length)
            End If
            Tracks(Tracks.Length - 1) = track
            Items(Items.Length - 1) = New TrackRow(Tracks.Length - 1, track)
            Owner.AdjustItemCount(1)
            NeedsRefresh = True
        End Sub

    End Class

End Class
