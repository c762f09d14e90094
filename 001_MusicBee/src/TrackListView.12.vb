' Handles dropping tracks onto an album-and-tracks grid, paints its hover and large-album areas,
' and holds the row, group and sort helpers the grid relies on. A drop goes through
' DragDropState.HandleDrop, which picks one path by state and playlist kind. It either retags
' dropped files to match an album row, reorders or inserts into the grid's track array and the
' now-playing queue, moves podcast episodes, or renumbers radio station ranks. GroupSortComparer
' wraps TrackComparer. TrackComparer.PrepareSortKeys must run before Compare, because it fills the
' sort keys, the per-column comparers and the per-tag value caches that Compare reads.
Imports MusicBee.Media

Partial Friend Class TrackListView
    Inherits GridControlBase

    Partial Protected Class AlbumTrackGrid
        Inherits GridControlBase.ListItemBase

        Partial Friend NotInheritable Class DragDropState
            ''' <summary>
            ''' When True, the drop targets the album row at ClickedRow and the dropped files are
            ''' retagged to match that album instead of being reordered.
            ''' </summary>
            Public IsActive As Boolean
            Public ClickedRow As GridRowInfo
            Public Model As ViewKey
            ''' <summary>
            ''' Control the drag started from; when it is the grid itself, the drop is an internal
            ''' move of selected rows rather than an insert of outside tracks.
            ''' </summary>
            Public Surface As Control
            Public Context As AlbumTrackGrid.DragEventState

            ''' <summary>
            ''' Only one of the top-level branches runs. At the end, newTracks is raised to the
            ''' owner through OnItemContext when it is set, but the now-playing paths return before
            ''' that point, and the podcast and radio paths never set newTracks.
            ''' </summary>
            Friend Sub HandleDrop(tracks As List(Of MediaFile))
                Dim movedIndices As Integer() = Nothing
                Dim newTracks As List(Of MediaFile) = Nothing
                Dim resultTracks As List(Of MediaFile) = Nothing
                Dim dropIndex As Integer
                Dim newValue As Integer
                If IsActive Then
                    Dim albumRow As AlbumTrackGrid.AlbumRow = Context.Owner.Rows(ClickedRow.RowIndex)
                    Dim albumTrack As MediaFile = Context.Owner.GetTrackForRow(albumRow)
                    If tracks.Count > 0 Then
                        ' Expands the dropped list first so that the count in the prompt and the
                        ' number of change records both match the files that are actually written.
                        tracks = DragDropUtil.ExpandTracks(tracks)
                        ' Tags are changed only when the dialog result equals Yes; any other
                        ' result leaves every file untouched.
                        If MessageDialog.ShowConfirmation(MessageBoxIcon.Question, String.Format(Localiser.GetPluralText("Main.msg.CStft0bdd", "CONFIRMATION: Set tags for the {0} being drag/dropped to {1} '{2}'?", tracks.Count, "{0}"), TextUtilities.FormatCount(CountKind.Track, tracks.Count), TagCache.GetTagName(TagCode.Album), albumTrack.GetTagValue(TagCode.Album)), MessageBoxButtons.OKCancel, DialogResult.Cancel) = DialogResult.Yes Then
                            Dim changes As TagChangeRecord() = New TagChangeRecord(tracks.Count - 1) {}
                            Dim selection As New TrackSelection("Update files")
                            Try
                                For index As Integer = 0 To tracks.Count - 1
                                    Dim track As MediaFile = tracks(index)
                                    ' The artist is overwritten only when the track has none, or
                                    ' when the album's artist matches its album artist ignoring
                                    ' case. A track artist on a compilation-style album therefore
                                    ' survives the drop.
                                    If Not track.HasTagValue(TagCode.Artist) OrElse String.Compare(albumTrack.GetTagValue(TagCode.Artist), albumTrack.GetTagValue(TagCode.AlbumArtistTagged), StringComparison.OrdinalIgnoreCase) = 0 Then
                                        track.SetTagValue(TagCode.Artist, albumTrack.GetTagValue(TagCode.Artist))
                                    End If
                                    track.SetTagValue(TagCode.AlbumArtistTagged, albumTrack.GetTagValue(TagCode.AlbumArtistTagged))
                                    track.SetTagValue(TagCode.Album, albumTrack.GetTagValue(TagCode.Album))
                                    track.SetTagValue(TagCode.Year, albumTrack.GetTagValue(TagCode.Year))
                                    track.SetTagValue(TagCode.Publisher, albumTrack.GetTagValue(TagCode.Publisher))
                                    track.SetTagValue(TagCode.Genre, albumTrack.GetTagValue(TagCode.Genre))
                                    track.SetTagValue(TagCode.GenreSplits, albumTrack.GetTagValue(TagCode.GenreSplits))
                                    track.SetTagValue(TagCode.TrackCount, albumTrack.GetTagValue(TagCode.TrackCount))
                                    track.SetTagValue(TagCode.DiscNo, albumTrack.GetTagValue(TagCode.DiscNo))
                                    track.SetTagValue(TagCode.DiscCount, albumTrack.GetTagValue(TagCode.DiscCount))
                                    track.Artwork = albumTrack.Artwork
                                    ' A category change returns the moved track, which replaces
                                    ' the loop variable, so the artwork reset and the change
                                    ' record both use the relocated file.
                                    If track.Category <> albumTrack.Category AndAlso albumTrack.Category <> MediaKind.None Then
                                        track = TrackLibrary.MoveTrack(selection, track, albumTrack.Category, False, Nothing)
                                    End If
                                    ArtworkService2.ResetTrackArtwork(track)
                                    changes(index) = New TagChangeRecord(track, albumTrack.GetArtworkList(), selection)
                                Next
                            Finally
                                ' Runs even if a tag update or move throws, so renames already
                                ' recorded in the selection are still reported. After an
                                ' exception, however, QueueTagWrites below is never reached.
                                TrackLibrary.NotifyRenamed(selection.Pairs)
                            End Try
                            TrackLibrary.QueueTagWrites(changes)
                            StatusReporter.NotifyViewChanged(Model)
                        End If
                    Else
                        ' An empty drop onto an album row only selects that album's tracks.
                        ' GetSelectedIndex gives the row's own index while the row is visible.
                        Context.Owner.SelectAlbumTracks(Context.Owner.Rows(albumRow.GetSelectedIndex()))
                    End If
                ElseIf Context.Owner.Context.CanReorder() Then
                    Context.Owner.Owner._isReady = True
                    ' Converts the raw drop position to the index of the track before it; -1 is
                    ' kept as a distinct value by the rank-reversal step further down.
                    dropIndex = Context.Owner.FindPreviousRowIndex(Context.DropIndex)
                    If Surface Is Context.Owner Then
                        newTracks = New List(Of MediaFile)
                        Dim indices As New List(Of Integer)
                        ' In the album-and-tracks grid, selection is held as cell numbers. Each
                        ' cell is split into row and column using CellsPerRow, then mapped through
                        ' CellIndex to a track index. For example, with 4 cells per row, cell 9
                        ' becomes row 2 and column 1. Cells beyond the table's rows or columns are
                        ' skipped.
                        If Context.Owner.ViewMode = ThumbnailMode.GridAlbumAndTracks Then
                            Dim sortedIndices As Integer() = Context.Owner.GetSortedIndices()
                            For Each cellNumber As Integer In sortedIndices
                                Dim rowNumber As Integer = cellNumber \ Context.Owner.CellsPerRow
                                Dim columnNumber As Integer = cellNumber Mod Context.Owner.CellsPerRow
                                If rowNumber <= Context.Owner.CellIndex.GetUpperBound(0) AndAlso columnNumber < Context.Owner.ColumnCount Then
                                    indices.Add(Context.Owner.CellIndex(rowNumber, columnNumber))
                                End If
                            Next
                        Else
                            For Each itemIndex As Integer In Context.Owner.SelectedIndices
                                If Context.Owner.Items(itemIndex).IsValid() Then
                                    indices.Add(Context.Owner.Items(itemIndex).Index)
                                End If
                            Next
                        End If
                        movedIndices = indices.ToArray()
                    Else
                        ' Dropping outside tracks onto the playing list while the grid itself is
                        ' not dragging always appends at the end.
                        If Model.Kind = PlaylistKind.NowPlaying AndAlso Not Context.Owner.IsDragging Then
                            dropIndex = Context.Owner.Tracks.Length
                        End If
                        Dim checkDuplicates As Boolean
                        Dim allowDuplicates As Boolean
                        ' Playlists and the playing list keep separate duplicate-check settings.
                        ' The same pair that is read here is written back after filtering.
                        If Model.Kind <> PlaylistKind.NowPlaying Then
                            checkDuplicates = Settings.Confirmations.CheckDuplicatesInPlaylist
                            allowDuplicates = Settings.Confirmations.AllowDuplicatesInPlaylist
                        Else
                            checkDuplicates = Settings.Confirmations.CheckDuplicatesInPlayingTracks
                            allowDuplicates = Settings.Confirmations.AllowDuplicatesInPlayingTracks
                        End If
                        newTracks = PlaylistCommands.FilterDuplicateTracks(Context.Owner.FindForm(), Context.Owner.Tracks, tracks, checkDuplicates, allowDuplicates)
                        If Model.Kind <> PlaylistKind.NowPlaying Then
                            Settings.Confirmations.CheckDuplicatesInPlaylist = checkDuplicates
                            Settings.Confirmations.AllowDuplicatesInPlaylist = allowDuplicates
                        Else
                            Settings.Confirmations.CheckDuplicatesInPlayingTracks = checkDuplicates
                            Settings.Confirmations.AllowDuplicatesInPlayingTracks = allowDuplicates
                        End If
                        ' Nothing from the filter means nothing is inserted, so the later move
                        ' step receives an empty index list.
                        If newTracks Is Nothing Then
                            movedIndices = New Integer() {}
                        Else
                            Context.Owner.BeginTrackUpdate()
                            ' Outside of the queue view, new tracks are first appended to the end
                            ' of the grid's array, and their positions become the moved indices.
                            ' The same move routine then carries them to the drop point. For
                            ' example, 5 existing tracks plus 2 new ones gives indices 5 and 6 in
                            ' an array of 7.
                            If Not Context.Owner.Context.IsQueueView Then
                                movedIndices = New Integer(newTracks.Count - 1) {}
                                Dim firstIndex As Integer = Context.Owner.Tracks.Length
                                Array.Resize(Context.Owner.Tracks, Context.Owner.Tracks.Length + newTracks.Count)
                                For index As Integer = 0 To newTracks.Count - 1
                                    Context.Owner.Tracks(firstIndex + index) = newTracks(index)
                                    movedIndices(index) = firstIndex + index
                                Next
                            End If
                        End If
                    End If
                    If Not Context.Owner.Context.IsQueueView Then
                        ' A grouped thumbnail view that appends to the end skips index moves. It
                        ' takes the source's full track list and adds the new tracks after it.
                        If Context.Owner.ViewMode = ThumbnailMode.Thumbnail AndAlso Context.Owner.Context.GroupBy <> 0 AndAlso Context.Owner.Context.AppendToEnd Then
                            resultTracks = AppState.AppHost.FindSource(Model.Source).GetTrackList(TriState.UseDefault)
                            If newTracks IsNot Nothing Then
                                resultTracks.AddRange(newTracks)
                            End If
                        Else
                            Dim sortColumns As ColumnSort() = Context.Owner.Owner.SortColumns
                            ' A single descending Rank column shows the array in reverse. Indices
                            ' are mirrored before the move and the result is reversed afterwards,
                            ' so the move works in ascending order. For example, with 10 tracks,
                            ' index 2 becomes 7 and a drop index of 3 becomes 6, while -1 stays
                            ' -1.
                            Dim reversed As Boolean = sortColumns.Length = 1 AndAlso Context.Owner.Owner.TagAt(sortColumns(0).Column) = TagCode.Rank AndAlso sortColumns(0).Order = SortOrder.Descending
                            If reversed Then
                                For index As Integer = 0 To movedIndices.Length - 1
                                    movedIndices(index) = Context.Owner.Tracks.Length - 1 - movedIndices(index)
                                Next
                                dropIndex = If(dropIndex = -1, -1, Context.Owner.Tracks.Length - 1 - dropIndex)
                            End If
                            resultTracks = PlaylistCommands.MoveTracksToIndex(Context.Owner.Tracks, movedIndices, dropIndex, Context.Owner.PlayingIndex)
                            If reversed Then
                                resultTracks.Reverse()
                            End If
                        End If
                    End If
                    ' The playing list is updated through the queue service and returns early, so
                    ' the final OnItemContext notification never fires for it.
                    If Model.Kind = PlaylistKind.NowPlaying Then
                        If Not Context.Owner.Context.IsQueueView Then
                            If Surface Is Context.Owner Then
                                ' The queue calls take the insertion point as dropIndex + 1, the
                                ' slot after the row the tracks were dropped below.
                                NowPlayingQueue.ReorderTracks(resultTracks, movedIndices, dropIndex + 1)
                                Return
                            End If
                            NowPlayingQueue.InsertTracks(resultTracks, movedIndices.Length, dropIndex + 1)
                            Return
                        End If
                        ' With nothing playing there is no current track ahead of the upcoming
                        ' list, so the drop position shifts by one.
                        If PlaybackService.GetPlayingTrack() Is Nothing Then
                            dropIndex += 1
                        End If
                        If Surface IsNot Context.Owner Then
                            NowPlayingQueue.InsertUpcoming(newTracks, dropIndex)
                            Return
                        End If
                        ' Index 0 in the queue view is the current track whenever something is
                        ' playing. It cannot be moved as an upcoming item, so it is taken out of
                        ' the moved set and re-inserted as a new upcoming entry at the drop point.
                        Dim movesPlayingTrack As Boolean = movedIndices(0) = 0 AndAlso PlaybackService.GetPlayingTrack() IsNot Nothing
                        If movesPlayingTrack Then
                            ' Shifts the remaining indices left by one and shrinks the array by
                            ' one, removing the first entry while keeping the order of the rest.
                            Array.Copy(movedIndices, 1, movedIndices, 0, movedIndices.Length - 1)
                            Array.Resize(movedIndices, movedIndices.Length - 1)
                            NowPlayingQueue.InsertUpcoming(New MediaFile() {PlaybackService.GetPlayingTrack()}, dropIndex)
                        End If
                        If movedIndices.Length > 0 Then
                            NowPlayingQueue.MoveUpcoming(movedIndices, dropIndex)
                        End If
                        ' Once the current track has been re-queued, playback moves on. When
                        ' paused, the next item is dequeued; when playing with nothing left, a
                        ' stop is prepared; otherwise the next track plays.
                        If movesPlayingTrack Then
                            If Not PlaybackService.IsPlaying() Then
                                NowPlayingQueue.DequeueNext()
                            ElseIf Not NowPlayingQueue.HasNext() Then
                                NowPlayingQueue.PrepareStop(False)
                            Else
                                NowPlayingQueue.PlayNext()
                            End If
                        End If
                        Return
                    End If
                ElseIf Model.Kind = PlaylistKind.Podcast Then
                    ' The episode under the clicked row is the target. Existing episodes take its
                    ' track number; other files are added to the feed it belongs to.
                    Dim targetEpisode As PlaylistEntry = DirectCast(Context.Owner.Items(ClickedRow.RowIndex).Track, PlaylistEntry)
                    For Each track As MediaFile In tracks
                        If TypeOf track Is PlaylistEntry Then
                            SubscriptionManager.MoveEpisode(DirectCast(track, PlaylistEntry), targetEpisode.TrackNumber)
                        Else
                            Dim feed As PodcastFeed
                            ' The owning feed is looked up by the episode when it has a local
                            ' file, and by its path as a feed address when it does not.
                            If targetEpisode.FilePath IsNot Nothing Then
                                feed = SubscriptionManager.FindByEpisode(targetEpisode)
                            Else
                                feed = SubscriptionManager.FindByUrl(targetEpisode.Path)
                            End If
                            SubscriptionManager.AddOrUpdateEpisode(track, feed)
                        End If
                    Next
                    SubscriptionManager.Save()
                    StatusReporter.NotifyKindChanged(PlaylistKind.Podcast)
                ElseIf Model.Kind = PlaylistKind.Radio Then
                    ' Only the first dropped station is re-ranked. The new rank is taken from the
                    ' row after the drop point, or from the track count plus 1 when dropping at or
                    ' past the end.
                    Dim oldRank As Integer = CInt(tracks(0).GetTagValue(TagCode.Rank))
                    Dim newRank As Integer = If(Context.DropIndex + 1 >= Context.Owner.Tracks.Length, Context.Owner.Tracks.Length + 1, CInt(Context.Owner.Tracks(Context.DropIndex + 1).GetTagValue(TagCode.Rank)))
                    ' Dropping a station right before its own slot or right after it (newRank
                    ' equal to oldRank or oldRank + 1) changes nothing, so the loop is skipped.
                    If newRank < oldRank OrElse newRank > oldRank + 1 Then
                        For Each station As MediaFile In TrackLibrary.GetTracks(MediaKind.Radio, False)
                            Dim rank As Integer = CInt(station.GetTagValue(TagCode.Rank))
                            ' Moving down, with oldRank 2 and newRank 5: the station becomes 4,
                            ' ranks 3 and 4 become 2 and 3, and rank 5 stays. Moving up, with
                            ' oldRank 5 and newRank 2: the station becomes 2 and ranks 2 to 4
                            ' become 3 to 5.
                            If rank = oldRank Then
                                newValue = If(newRank < oldRank, newRank, newRank - 1)
                                station.SetTagValue(TagCode.Rank, newValue.ToString())
                            ElseIf rank > oldRank AndAlso rank < newRank Then
                                newValue = rank - 1
                                station.SetTagValue(TagCode.Rank, newValue.ToString())
                            ElseIf rank < oldRank AndAlso rank >= newRank Then
                                newValue = rank + 1
                                station.SetTagValue(TagCode.Rank, newValue.ToString())
                            End If
                        Next
                        TrackLibrary.SetDirty(False)
                        ' The grid's array is re-sorted by the new ranks before the layout is
                        ' rebuilt and committed, so the rows show the new order at once.
                        Array.Sort(Context.Owner.Tracks, New Global.TrackComparer(TagCode.Rank, SortOrder.Ascending))
                        Context.Owner.RebuildLayout(Nothing, -1)
                        Context.Owner.CommitLayout(Nothing)
                    End If
                ElseIf Context.Owner.Owner.PanelStyle <> ViewKind.Browser Then
                    newTracks = tracks
                End If
                If newTracks IsNot Nothing Then
                    Context.Owner.Owner.OnItemContext(New FileDropEventArgs(Context.DragArgs, Model, newTracks, resultTracks))
                End If
            End Sub
        End Class

        ''' <summary>
        ''' Paints the large album area with the theme background. The album's tags are drawn only
        ''' in the large-album-and-tracks mode when the tag option is on.
        ''' </summary>
        Friend NotInheritable Class LargeAlbumPainter
            Public Track As MediaFile
            Public Owner As AlbumTrackGrid

            Friend Sub PaintLargeAlbum(g As Graphics)
                g.Clear(Owner.Theme.Palette.BackColor)
                If Owner.ViewMode = ThumbnailMode.LargeAlbumAndTracks AndAlso Owner.Context.LargeAlbumOptions.ShowTags Then
                    Owner.DrawItemTags(g, Owner.Theme.Palette, Track, Size.Empty, Nothing)
                End If
            End Sub
        End Class

        ''' <summary>
        ''' Holds one hovered item's bounds and row position, and paints its animated hover
        ''' highlight through the owning grid.
        ''' </summary>
        Friend NotInheritable Class HoverState
            Public IsFirstRow As Boolean
            Public Bounds As Rectangle
            Public Host As AlbumTrackGrid.MouseEventState

            ''' <summary>
            ''' Copies bounds and the first-row flag from an earlier state but never Host, so Host
            ''' must be assigned before painting. Passing Nothing leaves default values.
            ''' </summary>
            Public Sub New(other As HoverState)
                If other IsNot Nothing Then
                    IsFirstRow = other.IsFirstRow
                    Bounds = other.Bounds
                End If
            End Sub

            ''' <summary>
            ''' Sets the hover colours and stores the animation progress on the owner first, because
            ''' PaintContent reads that stored progress. The paint is then buffered and limited to
            ''' Bounds within the artwork area.
            ''' </summary>
            Friend Sub RenderToGraphics()
                Host.Owner.HoverAnimator.Colors = Host.Owner.GetItemColors(ArtworkRenderer.Hover)
                Host.Owner.AnimationProgress = Host.Owner.HoverAnimator.GetProgress(Host.MouseArgs.Location, IsFirstRow)
                Using g As Graphics = Host.Owner.CreateGraphics()
                    FileServices.PaintHelper.PaintBuffered(g, AddressOf PaintContent, Host.Owner.ArtworkBounds, Bounds)
                End Using
            End Sub

            ''' <summary>
            ''' Callback for the buffered paint. It draws the hover background and then the animated
            ''' overlay at the progress computed by RenderToGraphics.
            ''' </summary>
            Friend Sub PaintContent(g As Graphics)
                Host.Owner.DrawBackground(g, Bounds, ArtworkRenderer.Hover, Host.Owner.ViewMode <> ThumbnailMode.Thumbnail)
                Host.Owner.HoverAnimator.Draw(g, -1.0, Host.Owner.AnimationProgress, True)
            End Sub
        End Class

        ''' <summary>
        ''' A group of tracks shown together. IsGrouped marks a group already combined, which
        ''' HasMultipleUngrouped excludes.
        ''' </summary>
        Protected Structure AlbumGroup
            Public Tracks As List(Of MediaFile)
            Public IsGrouped As Boolean

            ''' <summary>
            ''' Leaves IsGrouped False.
            ''' </summary>
            Public Sub New(trackList As List(Of MediaFile))
                Tracks = trackList
            End Sub

            Public Sub New(trackList As List(Of MediaFile), grouped As Boolean)
                Tracks = trackList
                IsGrouped = grouped
            End Sub

            Public Function HasMultiple() As Boolean
                Return Tracks IsNot Nothing AndAlso Tracks.Count > 1
            End Function

            Public Function HasMultipleUngrouped() As Boolean
                Return Tracks IsNot Nothing AndAlso Tracks.Count > 1 AndAlso Not IsGrouped
            End Function

            ''' <summary>
            ''' Despite its name, this adds up each track's duration in milliseconds, starting from
            ''' a zero Duration. A Nothing list gives a zero result.
            ''' </summary>
            Public Function GetTotalSize() As Duration
                If Tracks Is Nothing Then
                    Return 0
                Else
                    Dim total As Duration = Duration.Zero()
                    For Each track As MediaFile In Tracks
                        total.Milliseconds += track.GetDurationValue().Milliseconds
                    Next
                    Return total
                End If
            End Function

            ''' <summary>
            ''' Despite its name, this sums each track's scaled file size as a Long. A Nothing list
            ''' gives 0.
            ''' </summary>
            Public Function GetTotalDuration() As Long
                If Tracks Is Nothing Then
                    Return 0
                Else
                    Dim total As Long = 0
                    For Each track As MediaFile In Tracks
                        total += track.GetScaledFileSize()
                    Next
                    Return total
                End If
            End Function

            ' returns the common rating, -1 when there are no tracks
            Public Function GetCommonRating() As Integer
                ' Only a Nothing list yields -1.
                If Tracks Is Nothing Then
                    Return -1
                ElseIf Tracks.Count = 1 Then
                    ' A single track uses its own rating. Larger groups use the album rating
                    ' looked up by the first track's album key, which assumes the whole group
                    ' shares that album.
                    Return Tracks(0).GetRating()
                Else
                    Return AppState.AggregateFunctions.GetAlbumRating(Tracks(0).GetAlbumKey())
                End If
            End Function

            ' returns true if all tracks share the same value
            Public Function AllTagsEqual(tag As TagCode) As Boolean
                ' A Nothing list counts as not equal. Values are compared to the first track's
                ' value with an ordinal case-insensitive check, so a one-track group is always
                ' equal.
                If Tracks Is Nothing Then
                    Return False
                End If
                Dim common As String = Tracks(0).GetTagValue(tag)
                For index As Integer = 1 To Tracks.Count - 1
                    If String.Compare(Tracks(index).GetTagValue(tag), common, StringComparison.OrdinalIgnoreCase) <> 0 Then
                        Return False
                    End If
                Next
                Return True
            End Function
        End Structure

        ''' <summary>
        ''' Sorts rows either through a prepared TrackComparer or, when that comparer declined to
        ''' build column comparers, by each row's original index.
        ''' </summary>
        Protected NotInheritable Class GroupSortComparer
            Inherits Comparer(Of TrackRow)

            Private ReadOnly TrackComparer As AlbumTrackGrid.TrackComparer
            Private ActiveSortTag As TagCode
            Private SortNeedsLookup As Boolean
            Private GroupOrder As SortOrder

            Public Sub New()
                TrackComparer = New AlbumTrackGrid.TrackComparer()
            End Sub

            ''' <summary>
            ''' Returns True only when the fallback applies in ascending order, which is the order
            ''' rows already have by index. GroupOrder is reassigned only in the fallback case,
            ''' taken from the first column's direction or Ascending when there are no columns.
            ''' </summary>
            Public Function Configure(tracks As MediaFile(), grouping As SortMode2, groupTag As TagCode, mode As SortMode, columns As List(Of SortColumn)) As Boolean
                SortNeedsLookup = Not TrackComparer.PrepareSortKeys(tracks, grouping, groupTag, mode, columns, False)
                ' The primary tag is None unless the first sort key is date-like.
                ActiveSortTag = TrackComparer.GetPrimarySortTag()
                If SortNeedsLookup Then
                    GroupOrder = If(columns.Count = 0, SortOrder.Ascending, columns(0).SortDirection)
                End If
                Return SortNeedsLookup AndAlso GroupOrder = SortOrder.Ascending
            End Function

            Public Function GetActiveSortTag() As TagCode
                Return ActiveSortTag
            End Function

            ''' <summary>
            ''' Index differences are safe as results here because row indices are non-negative.
            ''' </summary>
            Public Overrides Function Compare(x As TrackRow, y As TrackRow) As Integer
                If Not SortNeedsLookup Then
                    Return TrackComparer.Compare(x.Track, y.Track)
                ElseIf GroupOrder = SortOrder.Ascending Then
                    Return x.Index - y.Index
                Else
                    Return y.Index - x.Index
                End If
            End Function
        End Class

        ''' <summary>
        ''' Pairs a track with its row index. A Nothing track or index -1 marks the entry as
        ''' invalid.
        ''' </summary>
        Protected Structure TrackRow
            Public Index As Integer
            Public Track As MediaFile

            Public Sub New(rowIndex As Integer, rowTrack As MediaFile)
                Index = rowIndex
                Track = rowTrack
            End Sub

            Public Function IsValid() As Boolean
                Return Track IsNot Nothing AndAlso Not (Index = -1)
            End Function
        End Structure

        Partial Protected Structure AlbumRow
            Public ReadOnly Kind As RowKind
            Public ReadOnly RowIndex As Integer
            ''' <summary>
            ''' Bit set holding the marked, visible, collapsed and locked states, changed only
            ''' through the setters below.
            ''' </summary>
            Private StateFlags As RowFlags

            ''' <summary>
            ''' A row built with index -1 starts hidden; any other index starts visible.
            ''' </summary>
            Public Sub New(kindValue As RowKind, index As Integer)
                Kind = kindValue
                RowIndex = index
                SetVisible(Not (index = -1))
            End Sub

            Public Function IsMarked() As Boolean
                Return (StateFlags And RowFlags.Marked) <> 0
            End Function

            Public Sub SetMarked(value As Boolean)
                If value Then
                    StateFlags = StateFlags Or RowFlags.Marked
                Else
                    StateFlags = StateFlags And Not RowFlags.Marked
                End If
            End Sub

            Public Function IsVisible() As Boolean
                Return (StateFlags And RowFlags.Visible) <> 0
            End Function

            Public Sub SetVisible(value As Boolean)
                If value Then
                    StateFlags = StateFlags Or RowFlags.Visible
                Else
                    StateFlags = StateFlags And Not RowFlags.Visible
                End If
            End Sub

            Public Function IsCollapsed() As Boolean
                Return (StateFlags And RowFlags.Collapsed) <> 0
            End Function

            ''' <summary>
            ''' Collapsing also clears Visible. Expanding clears only the collapsed bit, so
            ''' visibility must be restored separately.
            ''' </summary>
            Public Sub SetCollapsed(value As Boolean)
                If value Then
                    StateFlags = (StateFlags Or RowFlags.Collapsed) And Not RowFlags.Visible
                Else
                    StateFlags = StateFlags And Not RowFlags.Collapsed
                End If
            End Sub

            Public Function IsLocked() As Boolean
                Return (StateFlags And RowFlags.Locked) <> 0
            End Function

            Public Sub SetLocked(value As Boolean)
                If value Then
                    StateFlags = StateFlags Or RowFlags.Locked
                Else
                    StateFlags = StateFlags And Not RowFlags.Locked
                End If
            End Sub

            ''' <summary>
            ''' True for Kind values 1 through 3 inclusive.
            ''' </summary>
            Public Function HasPlayableKind() As Boolean
                Return Kind >= 1 AndAlso Not Kind > 3
            End Function

            Public Function GetRowIndex() As Integer
                Return RowIndex
            End Function

            ''' <summary>
            ''' A hidden row reports -1 instead of its index.
            ''' </summary>
            Public Function GetSelectedIndex() As Integer
                If IsVisible() Then
                    Return RowIndex
                End If
                Return -1
            End Function
        End Structure

        ''' <summary>
        ''' Compares tracks column by column using a key list built from the view's sort mode,
        ''' grouping and columns. Some columns use values cached per track.
        ''' </summary>
        Protected NotInheritable Class TrackComparer
            Inherits Comparer(Of MediaFile)

            ''' <summary>
            ''' One cache slot per tag code, indexed directly by the TagCode value. Each slot maps a
            ''' track's sort key to its formatted sort text.
            ''' </summary>
            Private ReadOnly ValueCaches As Dictionary(Of Long, String)()
            Private SortKeys As SortColumn()
            Private Comparers As ColumnComparison()

            Public Sub New()
                ValueCaches = New Dictionary(Of Long, String)(218) {}
            End Sub

            ''' <summary>
            ''' Returns False without building comparers when grouping stays Manual, or when the
            ''' first key is Rank and forceCache is off. Compare cannot be used after such a call
            ''' unless an earlier call built the comparers.
            ''' </summary>
            Public Function PrepareSortKeys(tracks As MediaFile(), grouping As SortMode2, groupTag As TagCode, mode As SortMode, columns As List(Of SortColumn), forceCache As Boolean) As Boolean
                Dim sortColumns As List(Of SortColumn)
                ' A preset mode replaces the given columns with its own criteria. Otherwise the
                ' caller's columns are copied so the additions below leave the caller's list
                ' unchanged.
                If (mode And SortMode.PresetMask) = 0 Then
                    sortColumns = New List(Of SortColumn)(columns)
                Else
                    sortColumns = SortCriteria.BuildSortCriteria(mode, True)
                End If
                Select Case grouping
                    ' Album grouping keeps albums together. It adds the group tag unless an
                    ' album-equivalent column exists, adds album artist unless the settings
                    ' exclude it, fills in the default sort, and ends with disc and track number.
                    Case SortMode2.Album
                        If Not ContainsTag(sortColumns, TagCode.Album) AndAlso Not ContainsTag(sortColumns, groupTag) Then
                            sortColumns.Add(New SortColumn(groupTag, SortOrder.Ascending))
                        End If
                        If Not AlbumGroupingSettings.ExcludeArtistFromAlbumGrouping AndAlso Not AlbumGroupingSettings.GroupByAlbumOnly AndAlso Not ContainsTag(sortColumns, TagCode.AlbumArtist) AndAlso Not ContainsTag(sortColumns, TagCode.SortAlbumArtist) Then
                            sortColumns.Add(New SortColumn(TagCode.AlbumArtist, SortOrder.Ascending))
                        End If
                        For Each column As SortColumn In SortCriteria.GetDefaultSort(SortOrder.Ascending)
                            If Not ContainsTag(sortColumns, column.SortField) Then
                                sortColumns.Add(column)
                            End If
                        Next
                        sortColumns.Add(New SortColumn(TagCode.DiscAndTrackNo, SortOrder.Ascending))
                    ' Manual grouping adds only the group tag, and a None column when nothing else
                    ' exists, so a key list is never empty here.
                    Case SortMode2.Manual
                        If groupTag <> TagCode.None AndAlso Not ContainsTag(sortColumns, groupTag) Then
                            sortColumns.Add(New SortColumn(groupTag, SortCriteria.GetDirection(mode)))
                        End If
                        If sortColumns.Count = 0 Then
                            sortColumns.Add(New SortColumn(TagCode.None, SortOrder.Ascending))
                        End If
                    Case Else
                        If groupTag <> TagCode.None AndAlso Not ContainsTag(sortColumns, groupTag) Then
                            sortColumns.Add(New SortColumn(groupTag, SortCriteria.GetDirection(mode)))
                        End If
                        ' When disc and track number are already present, the list is left as is;
                        ' otherwise default columns and album artist are added only for non-preset
                        ' modes, followed by disc/track number and title as final tie-breakers.
                        If Not ContainsTag(sortColumns, TagCode.DiscAndTrackNo) Then
                            If (mode And SortMode.PresetMask) = 0 Then
                                For Each column As SortColumn In SortCriteria.GetDefaultSort(SortOrder.Ascending)
                                    If Not ContainsTag(sortColumns, column.SortField) Then
                                        sortColumns.Add(column)
                                    End If
                                Next
                                If Not AlbumGroupingSettings.ExcludeArtistFromAlbumGrouping AndAlso Not ContainsTag(sortColumns, TagCode.AlbumArtist) Then
                                    sortColumns.Add(New SortColumn(TagCode.AlbumArtist, SortOrder.Ascending))
                                End If
                            End If
                            sortColumns.Add(New SortColumn(TagCode.DiscAndTrackNo, SortOrder.Ascending))
                            sortColumns.Add(New SortColumn(TagCode.Title, SortOrder.Ascending))
                        End If
                End Select
                SortKeys = sortColumns.ToArray()
                ' Manual order counts only when the first key is Rank or None. Any other leading
                ' column, for example Artist, turns this into an ordinary sort that builds
                ' comparers.
                If grouping = SortMode2.Manual AndAlso SortKeys.Length > 0 AndAlso SortKeys(0).SortField <> TagCode.Rank AndAlso SortKeys(0).SortField <> TagCode.None Then
                    grouping = SortMode2.None
                End If
                If grouping = SortMode2.Manual Then
                    Return False
                ElseIf SortKeys.Length > 0 AndAlso SortKeys(0).SortField = TagCode.Rank AndAlso Not forceCache Then
                    Return False
                Else
                    Comparers = New ColumnComparison(SortKeys.Length - 1) {}
                    For index As Integer = 0 To Comparers.Length - 1
                        Dim tag As TagCode = SortKeys(index).SortField
                        ' Tags whose values need formatting are cached once per track before
                        ' sorting. Only tracks in this array can be compared afterwards, because
                        ' the cached comparers look up each track's sort key in the cache.
                        If TagReader.MediaCatalog.TagRegistry.NeedsCachedValue(tag) Then
                            Dim cache As New Dictionary(Of Long, String)(tracks.Length)
                            ValueCaches(tag) = cache
                            Dim fieldIndex As Integer = TagReader.MediaCatalog.TagRegistry.GetFieldIndex(tag)
                            For trackIndex As Integer = 0 To tracks.Length - 1
                                cache(tracks(trackIndex).GetSortKey()) = tracks(trackIndex).GetFormattedValue(fieldIndex, FormatMode.Sort)
                            Next
                            ' The comparison for a cached column follows the tag's data type:
                            ' dates, numbers, or text for everything else.
                            Select Case TagCache.GetDataType(tag)
                                Case MusicBee.DataType.Date
                                    Comparers(index) = New ColumnComparison(AddressOf CompareCachedDates)
                                Case MusicBee.DataType.Number
                                    Comparers(index) = New ColumnComparison(AddressOf CompareCachedNumbers)
                                Case Else
                                    Comparers(index) = New ColumnComparison(AddressOf CompareCachedText)
                            End Select
                        Else
                            Comparers(index) = Global.TrackComparer.GetComparison(tag)
                        End If
                    Next
                    Return True
                End If
            End Function

            ''' <summary>
            ''' Returns the first key's tag only when it is a date-typed tag, YearOnly or Decade.
            ''' Otherwise, including when there are no keys, it returns None.
            ''' </summary>
            Public Function GetPrimarySortTag() As TagCode
                If SortKeys.Length = 0 OrElse (TagCache.GetDataType(SortKeys(0).SortField) <> MusicBee.DataType.Date AndAlso SortKeys(0).SortField <> TagCode.YearOnly AndAlso SortKeys(0).SortField <> TagCode.Decade) Then
                    Return TagCode.None
                Else
                    Return SortKeys(0).SortField
                End If
            End Function

            ''' <summary>
            ''' A column matches when its field equals the tag or when the tag registry treats the
            ''' two as equivalent. This prevents adding, for example, a second album column.
            ''' </summary>
            Private Function ContainsTag(columns As List(Of SortColumn), tag As TagCode) As Boolean
                For Each column As SortColumn In columns
                    If column.SortField = tag Then
                        Return True
                    End If
                    If TagReader.MediaCatalog.TagRegistry.IsEquivalent(column.SortField, tag) Then
                        Return True
                    End If
                Next
                Return False
            End Function

            ''' <summary>
            ''' The first column that gives a non-zero result decides the order, negated when that
            ''' column is not ascending. Tracks equal on every column compare as 0.
            ''' </summary>
            Public Overrides Function Compare(x As MediaFile, y As MediaFile) As Integer
                For index As Integer = 0 To Comparers.Length - 1
                    Dim result As Integer = Comparers(index).Invoke(x, y, SortKeys(index).SortField)
                    If result <> 0 Then
                        Return If(SortKeys(index).SortDirection <> SortOrder.Ascending, -result, result)
                    End If
                Next
                Return 0
            End Function

            Private Function CompareCachedText(x As MediaFile, y As MediaFile, tag As TagCode) As Integer
                Return Global.TrackComparer.CompareText(ValueCaches(tag)(x.GetSortKey()), ValueCaches(tag)(y.GetSortKey()), tag)
            End Function

            Private Function CompareCachedNumbers(x As MediaFile, y As MediaFile, tag As TagCode) As Integer
                Return Global.TrackComparer.CompareNumbers(ValueCaches(tag)(x.GetSortKey()), ValueCaches(tag)(y.GetSortKey()))
            End Function

            Private Function CompareCachedDates(x As MediaFile, y As MediaFile, tag As TagCode) As Integer
                Return Global.TrackComparer.CompareDates(ValueCaches(tag)(x.GetSortKey()), ValueCaches(tag)(y.GetSortKey()))
            End Function
        End Class

        ''' <summary>
        ''' A run of rows starting at Row and covering Count rows.
        ''' </summary>
        Protected Structure CollapseSpan
            Public ReadOnly Row As Integer
            Public ReadOnly Count As Integer

            Public Sub New(firstRow As Integer, rowCount As Integer)
                Row = firstRow
                Count = rowCount
            End Sub
        End Structure

        ''' <summary>
        ''' Orders rows by album key and breaks ties by track order within the album, so each
        ''' album's tracks stay together in sequence.
        ''' </summary>
        Protected NotInheritable Class TrackIdComparer
            Inherits Comparer(Of TrackRow)

            Public Overrides Function Compare(x As TrackRow, y As TrackRow) As Integer
                If x.Track.GetAlbumKey() > y.Track.GetAlbumKey() Then
                    Return 1
                ElseIf x.Track.GetAlbumKey() < y.Track.GetAlbumKey() Then
                    Return -1
                Else
                    Return Global.TrackComparer.CompareByTrackOrder(x.Track, y.Track)
                End If
            End Function
        End Class

        Partial Protected MustInherit Class TrackContextMenuBase
            Inherits PlacedContextMenu

            ''' <summary>
            ''' Grid the menu acts on. Unlike the item fields, it is not read-only, so it can be set
            ''' after construction.
            ''' </summary>
            Protected Grid As AlbumTrackGrid
            Protected ReadOnly SortMenuItem As TrackContextMenu2
            Protected ReadOnly RemoveSeparator As ToolStripSeparator
            Protected ReadOnly MoveDownMenuItem As ScreenAwareMenuItem
            Protected ReadOnly MoveToEndItem As ScreenAwareMenuItem
            Protected ReadOnly ArchiveItem As ScreenAwareMenuItem
            Protected ReadOnly SettingsItem As ScreenAwareMenuItem
            Protected ReadOnly SearchItem As SearchMenuItem
            Protected ContextItems As ToolStripItem()
        End Class
    End Class
End Class
