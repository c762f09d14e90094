' Keeps the album and track grid in step with playback and moves it to a given track. A track
' change resets the progress percent and scrolls to the playing row, or to the start of its group.
' A periodic position update saves resume points for audiobooks and podcasts and repaints only the
' playing row. A stop clears PlayingIndex. SelectTrackRow and ScrollToPlayingTrack each work out a
' target row, step back over heading rows so the album heading stays in view, and then scroll.
' PlayingIndex and LastPlaybackPercent are the state these handlers share.
Imports MusicBee.Media

Partial Friend Class TrackListView
    Inherits GridControlBase

    Partial Protected Class AlbumTrackGrid
        Inherits GridControlBase.ListItemBase

        ''' <summary>
        ''' Parallel to GroupTracks: entry g is the row where group g begins.
        ''' </summary>
        Protected GroupStartRows As Integer()
        Protected IsGrouped As Boolean

        Private Sub HandleTrackChanged(track As MediaFile)
            UpdateFocusIndex(track)
            LastPlaybackPercent = 0
            ' Now-playing lists scroll whenever a playing row is known; other lists scroll only
            ' when both follow flags are set.
            If (Context.SourceInfo.Kind = PlaylistKind.NowPlaying OrElse (SettingsHub.NowPlayingPictureSettings.Follow AndAlso FollowPlayback)) AndAlso PlayingIndex <> -1 Then
                ScrollToPlayingTrack()
            ElseIf IsGrouped AndAlso SettingsHub.NowPlayingPictureSettings.Follow AndAlso FollowPlayback Then
                ' Reached when follow is on but PlayingIndex is -1, so the track is found by
                ' InstanceId within the groups and its group's first row is brought into view.
                Dim id As Integer = track.InstanceId
                For groupIndex As Integer = 0 To GroupTracks.Length - 1
                    Dim tracks As MediaFile() = GroupTracks(groupIndex)
                    For trackIndex As Integer = 0 To tracks.Length - 1
                        If tracks(trackIndex).InstanceId = id Then
                            ScrollRowIntoView(GroupStartRows(groupIndex), 1)
                        End If
                    Next
                Next
            End If
            ' A disabled grid is not repainted.
            If GetEnabled() Then
                Invalidate()
            End If
        End Sub

        Private Sub UpdatePlaybackPosition()
            Dim kind As PlaylistKind = Context.SourceInfo.Kind
            ' Positions are kept only for audiobook and podcast sources, and only for tracks that
            ' already carry the resume tag.
            If kind = PlaylistKind.AudioBooks OrElse kind = PlaylistKind.Podcast Then
                Dim track As MediaFile = PlaybackService.GetCurrentTrack()
                If track IsNot Nothing AndAlso track.HasTagValue(TagCode.RememberPlaybackPosition) Then
                    Dim position As Integer = PlaybackService.GetPosition()._milliseconds
                    Dim duration As Integer = track.GetDurationValue().Milliseconds
                    ' The Long multiply avoids overflow. For example, 90,000 ms of 600,000 ms
                    ' gives 9,000,000 \ 600,000 = 15. A zero or negative duration yields 0 instead
                    ' of dividing by zero.
                    Dim percent As Long = If(duration <= 0, 0, CLng(position) * 100 \ duration)
                    ' Saving and repainting happen once per whole-percent change, not on every
                    ' call.
                    If percent <> LastPlaybackPercent Then
                        LastPlaybackPercent = percent
                        ' A position of 0 is never written, so the start of playback does not
                        ' replace a stored resume point.
                        If position > 0 Then
                            TrackLibrary.TryGetTrack(track.Path, track)
                            track.SetTagValue(TagCode.RememberPlaybackPosition, position.ToString())
                        End If
                        ' Only the playing row's bounds are repainted, and only when that row lies
                        ' in the visible range.
                        If PlayingIndex >= FirstVisibleIndex() AndAlso PlayingIndex < FirstVisibleIndex() + VisibleItemCount() Then
                            Invalidate(GetItemBounds(PlayingIndex))
                        End If
                    End If
                End If
            End If
        End Sub

        Private Sub HandlePlaybackStopped(track As MediaFile, position As PlaybackTime, stopped As Boolean)
            If stopped Then
                ' -1 means no playing row; a call with stopped False leaves the index untouched.
                PlayingIndex = -1
                Invalidate()
            End If
        End Sub

        Public Function SelectTrackRow(track As MediaFile) As Boolean
            Dim row As Integer
            ' A negative index means no match, so the function returns False with selection and
            ' scroll unchanged.
            Dim index As Integer = FindMatchingIndex(track)
            Dim attempts As Integer
            Dim remaining As Integer
            Dim selected As Boolean
            If index >= 0 Then
                SelectItem(index)
                If ViewMode = ThumbnailMode.GridAlbumAndTracks Then
                    ' Items fill ColumnCount per row, so index 7 with 3 columns is row 2. The
                    ' target then moves up to the album heading.
                    row = index \ ColumnCount
                    If row > 0 Then
                        Dim previousKind As RowKind = Rows(row - 1).Kind
                        If previousKind = RowKind.GroupFooter Then
                            ' Directly after a group footer, the target moves above that footer
                            ' and the heading rows.
                            row -= 2 + HeaderRowCount
                        Else
                            ' The walk climbs upward. It stops on an AlbumHeader, moves one more
                            ' row from a subheader, and moves two rows from a GroupHeader when an
                            ' album header sits there. After 8 plain rows it gives up where it
                            ' stands.
                            attempts = 1
                            Do
                                row -= 1
                                Select Case Rows(row).Kind
                                    Case RowKind.AlbumHeader
                                        Exit Do
                                    Case RowKind.AlbumSubheader
                                        row -= 1
                                        Exit Do
                                    Case RowKind.GroupHeader
                                        ' A group header in row 0 or 1 clamps the target to the
                                        ' top.
                                        If row <= 1 Then
                                            row = 0
                                            Exit Do
                                        End If
                                        If Rows(row - 2).Kind <> RowKind.AlbumHeader Then
                                            row -= 1
                                            Exit Do
                                        End If
                                        row -= 2
                                        Exit Do
                                    Case Else
                                        attempts += 1
                                        If attempts > 8 Then
                                            Exit Do
                                        End If
                                End Select
                            Loop
                        End If
                    End If
                ElseIf ViewMode <> ThumbnailMode.LargeAlbumAndTracks Then
                    If Context.SecondaryTag = 0 Then
                        row = index
                    Else
                        row = index - 1
                    End If
                Else
                    If Rows IsNot Nothing Then
                        ' The upward search for AlbumHeader or AlbumStart is limited to
                        ' DisplayRowCount() - 3 steps, so 20 display rows allow up to 17 steps.
                        remaining = DisplayRowCount() - 3
                        Do While remaining > 0 AndAlso index > 0 AndAlso Rows(index).Kind <> RowKind.AlbumHeader AndAlso Rows(index).Kind <> RowKind.AlbumStart
                            index -= 1
                            remaining -= 1
                        Loop
                    End If
                    row = index
                End If
                ' Scrolling happens only when the row is above the top or in the lower third. With
                ' first row 10 and 30 display rows, rows 10 to 29 stay put and row 30 scrolls.
                If row < FirstVisibleIndex() Then
                    ScrollToRow(row)
                ElseIf row >= FirstVisibleIndex() + DisplayRowCount() * 2 \ 3 Then
                    ScrollToRow(row)
                End If
                FocusControl()
                selected = True
            Else
                selected = False
            End If
            Return selected
        End Function

        Public Function GetPlayingIndex() As Integer
            Return PlayingIndex
        End Function

        Public Sub ScrollToPlayingTrack()
            Dim leadRows As Integer
            Dim scanRow As Integer
            Dim row As Integer
            Dim steps As Integer
            Dim follow As Boolean
            ' Outside now playing, nothing moves while an edit session is open or the status
            ' reporter is busy. Each source kind reads its own follow setting.
            If Context.SourceInfo.Kind <> PlaylistKind.NowPlaying Then
                If Program.WindowManager.IsEditSessionOpen() OrElse StatusReporter.IsBusy() Then
                    Return
                End If
                follow = SettingsHub.NowPlayingPictureSettings.Follow
            Else
                follow = SettingsHub.NowPlayingFormSettings.FollowPlaying
            End If
            If PlayingIndex <> -1 Then
                row = PlayingIndex \ ColumnCount
                If follow Then
                    ' Checkable now-playing lists drop any other selection, so only the playing
                    ' item remains selected.
                    If Context.SourceInfo.Kind = PlaylistKind.NowPlaying AndAlso Context.Checkable Then
                        Selection.ClearSelection()
                    End If
                    SelectItem(PlayingIndex)
                End If
                If Not Context.IsAlbumAndTracksLayout() OrElse Rows Is Nothing Then
                    leadRows = 1
                Else
                    scanRow = row
                    ' The lead count starts at AlbumMinRows - 1 and adds one per row scanned back
                    ' to the album start, at most 9 rows. A group header adds 3 and stops. With
                    ' AlbumMinRows 3 and AlbumStart two rows above, the result is 4.
                    leadRows = AlbumMinRows - 1
                    steps = 0
                    Do While scanRow > 0 AndAlso steps < 9
                        Dim kind As RowKind = Rows(scanRow).Kind
                        If kind = RowKind.AlbumStart OrElse kind = RowKind.AlbumHeader Then
                            Exit Do
                        End If
                        If kind = RowKind.GroupHeader Then
                            leadRows += 3
                            Exit Do
                        End If
                        steps += 1
                        leadRows += 1
                        scanRow -= 1
                    Loop
                    ' The cap keeps the playing row on screen, so 10 display rows limit the lead
                    ' to 7.
                    If leadRows >= DisplayRowCount() - 2 Then
                        leadRows = DisplayRowCount() - 3
                    End If
                End If
                ' An unfocused now-playing list is repositioned even when the row is already
                ' visible.
                If Not IsRowVisible(row) OrElse (Context.SourceInfo.Kind = PlaylistKind.NowPlaying AndAlso Not Focused) Then
                    ScrollRowIntoView(row, leadRows)
                End If
            End If
        End Sub

    End Class
End Class
