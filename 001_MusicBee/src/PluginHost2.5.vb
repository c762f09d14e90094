' Answers host queries and commands by reading the setting maps, reporting and changing playback,
' queue, audio-processing and scrobbling state, and exposing now-playing tags, lyrics, artwork and
' audio data, plus library and playlist queries. Most calls forward to PlaybackService,
' NowPlayingQueue and AppSettings. Calls that act on the queue UI pack their arguments into small
' state objects and run them through Program.InvokeOnUi. Pointer variants return strings from
' Marshal.StringToHGlobalUni, which must later be released with Marshal.FreeHGlobal. Query and
' playlist-name listing keep a cursor: TrySetLibraryQuery or TryLoadPlaylistNames must run first,
' then the Next functions step through the list until they return Nothing and drop it.
Partial Friend NotInheritable Class PluginHost2

#Region "Data Retrieval Functions"
    ''' <summary>
    ''' A Nothing field dumps a whole map, and _indexMap is dumped in preference to _groupedValues.
    ''' For a named field the order is reversed: _groupedValues is searched first and _indexMap only
    ''' when _groupedValues is Nothing. An unknown key or missing maps give Nothing.
    ''' </summary>
    Private Function ReadSetting(field As String) As String
        If (field Is Nothing) Then
            If (_indexMap IsNot Nothing) Then
                Dim sb As New System.Text.StringBuilder(4096)
                For Each pair As KeyValuePair(Of String, Integer) In _indexMap
                    ' The double-NUL separator goes before every entry except the first, so there
                    ' is no trailing separator. {"a"→1, "b"→2} gives "a␀1␀␀b␀2", and an empty map
                    ' gives "".
                    If (sb.Length > 0) Then
                        sb.Append(vbNullChar)
                        sb.Append(vbNullChar)
                    End If
                    sb.Append(pair.Key)
                    sb.Append(vbNullChar)
                    sb.Append(pair.Value.ToString)
                Next
                Return sb.ToString
            ElseIf (_groupedValues Is Nothing) Then
                Return Nothing
            Else
                Dim sb As New System.Text.StringBuilder(4096)
                For Each pair As KeyValuePair(Of String, String) In _groupedValues
                    If (sb.Length > 0) Then
                        sb.Append(vbNullChar)
                        sb.Append(vbNullChar)
                    End If
                    sb.Append(pair.Key)
                    sb.Append(vbNullChar)
                    sb.Append(pair.Value)
                Next
                Return sb.ToString
            End If
        ElseIf (_groupedValues IsNot Nothing) Then
            Dim text As String = Nothing
            ' The field is passed through TextUtilities.NormalizeForSort only while
            ' _hasPendingWork is True. Otherwise it must match a stored key exactly.
            If (_groupedValues.TryGetValue(If(Not _hasPendingWork, field, TextUtilities.NormalizeForSort(field)), text)) Then
                Return text
            End If
            Return Nothing
        ElseIf (_indexMap IsNot Nothing) Then
            Dim number As Integer
            If (_indexMap.TryGetValue(If(Not _hasPendingWork, field, TextUtilities.NormalizeForSort(field)), number)) Then
                ' The stored integer is returned as its decimal text, so callers of either map
                ' always get a String.
                Return number.ToString
            End If
            Return Nothing
        Else
            Return Nothing
        End If
    End Function

    Private Function GetPlaybackPosition() As Integer
        ' CInt narrows the reported position to Integer and raises OverflowException if it is out
        ' of range.
        Return CInt(PlaybackService.GetPosition())
    End Function

    Private Function SeekTo(position As Integer) As Boolean
        Try
            ' The third argument is True in every state except Paused. Any exception from the seek
            ' or the position refresh makes the function return False.
            PlaybackService.Seek(CLng(position), True, Not (PlaybackService.State = PlayState.Paused))
            PlaybackService.UpdatePosition()
            Return True
        Catch
        End Try
        Return False
    End Function

    Private Function GetPlayState() As PlayState
        ' Ended is folded into Stopped, so callers never see PlayState.Ended.
        If (PlaybackService.State <> PlayState.Ended) Then
            Return PlaybackService.State
        End If
        Return PlayState.Stopped
    End Function

    Private Function QueryPlayerFlag(arg As Integer) As Boolean
        Dim result As Boolean
        ' Selector 0 asks whether there is a previous entry, 1 whether anything can play (a
        ' current track, queued entries, or stop-after-current set), 2 whether there is a next
        ' entry, and 3 whether stop-after-current is set. Any other value returns False.
        Select Case (arg)
            Case 0
                result = NowPlayingQueue.HasPrevious()
            Case 1
                result = PlaybackService.GetCurrentTrack() IsNot Nothing OrElse NowPlayingQueue.GetQueueCount() > 0 OrElse PlaybackService.IsStopAfterCurrent()
            Case 2
                result = NowPlayingQueue.HasNext()
            Case 3
                result = PlaybackService.IsStopAfterCurrent()
        End Select
        Return result
    End Function

    Private Function RefreshLibrary() As Boolean
        ' This has no Try, so an exception from TogglePause reaches the caller instead of becoming
        ' False.
        NowPlayingQueue.TogglePause()
        Return True
    End Function

    Private Function TryClearPlaylist() As Boolean
        Try
            NowPlayingQueue.PrepareStop(False)
            Return (True)
        Catch
            Return (False)
        End Try
    End Function

    Private Function ToggleCrossfade() As Boolean
        ' Flips the playing flag by writing the opposite of the current IsPlaying value.
        PlaybackService.SetPlaying(Not PlaybackService.IsPlaying())
        Return (True)
    End Function

    Private Function TryPlayNextTrack() As Boolean
        ' This and the next three wrappers each make one NowPlayingQueue navigation call and turn
        ' any exception into False. A True result only means the call did not throw.
        Try
            NowPlayingQueue.PlayPrevious()
            Return True
        Catch
            Return False
        End Try
    End Function

    Private Function TryPlayPreviousTrack() As Boolean
        Try
            NowPlayingQueue.PlayNext()
            Return True
        Catch
            Return False
        End Try
    End Function

    Private Function TryPlayPause() As Boolean
        Try
            NowPlayingQueue.PlayPreviousDifferent()
            Return True
        Catch
            Return False
        End Try
    End Function

    Private Function TryStop2() As Boolean
        Try
            NowPlayingQueue.PlayNextDifferent()
            Return True
        Catch
            Return False
        End Try
    End Function

    Private Function InvokeForInt(arg As Integer) As Integer
        ' The argument travels in an IntInvokeState so that its Invoke can run on the UI thread.
        ' The boxed result is unboxed with DirectCast.
        Dim state As New IntInvokeState()
        state.Value = arg
        Try
            ' A failing UI call or a result that is not an Integer falls through to -1. That means
            ' -1 cannot be told apart from a real -1 result.
            Return DirectCast(Program.InvokeOnUi(New IntResultDelegate(AddressOf state.Invoke), New Object() {}), Integer)
        Catch
        End Try
        Return -1
    End Function

    Private Function TryRefreshNowPlayingList() As Boolean
        Try
            NowPlayingQueue.AutoDj.StartAutoDjThread(Nothing, True, False, Nothing)
            Return True
        Catch
            Return False
        End Try
    End Function

    Private Function TryResetPlayback() As Boolean
        Try
            ' Shuffling is switched off only when AutoDJ is enabled in settings or currently
            ' active. In every other case nothing happens, yet True is still returned.
            If (AppSettings.AutoDjSettings.Enabled OrElse NowPlayingQueue.AutoDj.IsAutoDjActive) Then
                NowPlayingQueue.ToggleShuffling(False)
            End If
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills paths with each queue entry's label in order. formerFile receives the label of the
    ''' selected entry; if several are selected the last one wins, and if none is selected it stays
    ''' Nothing.
    ''' </summary>
    Private Function GetQueueItems(ByRef paths() As String, ByRef formerFile As String) As Boolean
        Dim rg As List(Of IndexedName) = PlaybackService.GetQueueEntries()
        ' For an empty queue this becomes ReDim paths(-1), which yields a zero-length array rather
        ' than failing.
        ReDim paths(rg.Count - 1)
        formerFile = Nothing
        For index As Integer = 0 To paths.Length - 1
            Dim es As IndexedName = rg(index)
            paths(index) = es.Label
            If (es.IsSelected) Then
                formerFile = es.Label
            End If
        Next index
        Return True
    End Function

    ''' <summary>
    ''' Looks for the first queue entry whose label equals playlistUrl, ignoring case with an
    ''' ordinal comparison. That entry is then activated on the UI thread through
    ''' QueueSearchState.Activate.
    ''' </summary>
    Private Function TryActivateQueueItem(ByVal playlistUrl As String) As Boolean
        Dim state As New QueueSearchState(Nothing)
        Dim rowNodes As List(Of IndexedName) = PlaybackService.GetQueueEntries()
        Dim l As Boolean = False
        For j As Integer = 0 To rowNodes.Count - 1
            state.Item = rowNodes(j)
            ' state.Item is overwritten on every pass, so after a match it holds the matching row.
            ' When nothing matches, the function returns False before the item is ever used.
            If (String.Compare(playlistUrl, state.Item.Label, StringComparison.OrdinalIgnoreCase) = 0) Then
                l = True
                Exit For
            End If
        Next j
        If (Not l) Then
            Return False
        Else
            Try
                Program.InvokeOnUi(New MethodInvoker(AddressOf state.Activate))
                Return (True)
            Catch ex As Exception
                ' A UI-thread failure is logged and then reported as False.
                ErrorLog.WriteExceptionToLog(ex)
            End Try
            Return False
        End If
    End Function

    Private Function GetPlaybackSpeed() As Single
        ' Reads the volume as a Single, mirroring SetVolume, which sends a value back through the
        ' PlaybackVolumeGoto command as a Double.
        Return CSng(PlaybackService.GetVolume())
    End Function

    Private Function SetVolume(ByVal value As Single) As Boolean
        Return ExecuteCommand(MusicBee.ApplicationCommand.PlaybackVolumeGoto, CDbl(value))
    End Function

    Private Function IsMuted() As Boolean
        Return PlaybackService.IsMuted()
    End Function

    Private Function SetMuted(ByVal value As Boolean) As Boolean
        ' The mute command is only issued when the requested state differs from the current one. A
        ' request that already matches returns True without doing anything.
        If (value <> PlaybackService.IsMuted()) Then
            Return ExecuteCommand(MusicBee.ApplicationCommand.PlaybackVolumeMute)
        End If
        Return True
    End Function

    Private Function IsShuffleOn() As Boolean
        Return NowPlayingQueue.IsShuffling()
    End Function

    Private Function SetShuffle(ByVal value As Boolean) As Boolean
        ' The toggle is also sent while AutoDJ is enabled or active, even when value already
        ' matches IsShuffling.
        If (value <> NowPlayingQueue.IsShuffling() OrElse AppSettings.AutoDjSettings.Enabled OrElse NowPlayingQueue.AutoDj.IsAutoDjActive) Then
            Return ExecuteCommand(MusicBee.ApplicationCommand.GeneralToggleShuffle, True)
        End If
        Return True
    End Function

    Private Function GetRepeatMode() As RepeatMode
        Return NowPlayingQueue.GetRepeatMode()
    End Function

    Private Function SetRepeatMode(ByVal value As RepeatMode) As Boolean
        ' The requested mode is carried into RepeatModeState.Apply, which runs on the UI thread.
        ' Exceptions there are not caught.
        Dim state As New RepeatModeState()
        state.Mode = value
        Program.InvokeOnUi(New MethodInvoker(AddressOf state.Apply))
        Return True
    End Function

    Private Function IsEqualiserEnabled() As Boolean
        Return AppSettings.AudioProcessingSettings.EqualiserEnabled
    End Function

    Private Function SetEqualiserEnabled(ByVal value As Boolean) As Boolean
        ' As with mute, the toggle command runs only when the requested state differs from the
        ' current setting.
        If (value <> AppSettings.AudioProcessingSettings.EqualiserEnabled) Then
            Return ExecuteCommand(MusicBee.ApplicationCommand.GeneralToggleEqualiser)
        End If
        Return True
    End Function

    Private Function IsDspEnabled() As Boolean
        Return AppSettings.AudioProcessingSettings.HasActiveDsp()
    End Function

    Private Function SetDspEnabled(ByVal value As Boolean) As Boolean
        ' Whether DSP counts as enabled comes from HasActiveDsp. The toggle command is sent only
        ' when that result differs from value.
        If (value <> AppSettings.AudioProcessingSettings.HasActiveDsp()) Then
            Return ExecuteCommand(MusicBee.ApplicationCommand.GeneralToggleDsp)
        End If
        Return True
    End Function

    Private Function IsScrobblingEnabled() As Boolean
        Return AppSettings.WebLastFmSettings.Enabled
    End Function

    Private Function SetScrobblingEnabled(ByVal value As Boolean) As Boolean
        ' The requested value is passed along with the toggle command, which is issued only when
        ' it differs from the current setting.
        If (value <> AppSettings.WebLastFmSettings.Enabled) Then
            Return ExecuteCommand(MusicBee.ApplicationCommand.GeneralToggleScrobbling, value)
        End If
        Return True
    End Function

    Private Function IsLibraryReady() As Boolean
        ' These three functions return player display settings directly, with no check against the
        ' current track.
        Return (Settings.PlayerShowRemaining)
    End Function

    Private Function IsSidebarVisible() As Boolean
        Return SettingsHub.PlayerControlSettings.ShowRating
    End Function

    Private Function IsPlayerBarVisible() As Boolean
        Return SettingsHub.PlayerControlSettings.ShowLoveRating
    End Function

    Private Function ShowEqualiser() As Boolean
        Program.CommandRouter.ExecuteCommand(MusicBee.ApplicationCommand.ViewEqualiser, Nothing, Nothing)
        Return (True)
    End Function

    Private Function HasPendingChanges() As Boolean
        ' True when AutoDJ is switched on in settings or its process is currently active.
        Return AppSettings.AutoDjSettings.Enabled OrElse NowPlayingQueue.AutoDj.IsAutoDjActive
    End Function

    Private Function IsPlaying() As Boolean
        Return PlaybackService.IsPlaying()
    End Function

    Private Function IsAutoDjEnabled() As Boolean
        Return AppSettings.AudioProcessingSettings.AutoDjEnabled
    End Function

    Private Function SetAutoDjEnabled(ByVal value As Boolean) As Boolean
        ' Only the stored setting changes here. Nothing in this function applies it to playback.
        AppSettings.AudioProcessingSettings.AutoDjEnabled = value
        Return (True)
    End Function

    Private Function GetPlaylistMode() As PlaylistSetting
        Dim result As PlaylistSetting
        ' Maps the replay-gain settings to a PlaylistSetting. Inactive maps to None, Track to
        ' Track, and Album to Album. Any other type, such as SourceKind.All, maps to Smart.
        If (Not AppSettings.AudioProcessingSettings.ReplayGainActive) Then
            result = PlaylistSetting.None
        Else
            Select Case AppSettings.AudioProcessingSettings.ReplayGainType
                Case SourceKind.Track
                    result = PlaylistSetting.Track
                Case SourceKind.Album
                    result = PlaylistSetting.Album
                Case Else
                    result = PlaylistSetting.Smart
            End Select
        End If
        Return result
    End Function

    Private Function SetPlaylistMode(ByVal value As PlaylistSetting) As Boolean
        ' This is the inverse of GetPlaylistMode, with Smart stored as SourceKind.All. A value
        ' outside the four cases leaves the settings unchanged, but ApplyReplayGain still runs.
        Select Case (value)
            Case PlaylistSetting.None
                AppSettings.AudioProcessingSettings.ReplayGainActive = False
            Case PlaylistSetting.Track
                AppSettings.AudioProcessingSettings.ReplayGainActive = True
                AppSettings.AudioProcessingSettings.ReplayGainType = SourceKind.Track
            Case PlaylistSetting.Album
                AppSettings.AudioProcessingSettings.ReplayGainActive = True
                AppSettings.AudioProcessingSettings.ReplayGainType = SourceKind.Album
            Case PlaylistSetting.Smart
                AppSettings.AudioProcessingSettings.ReplayGainActive = True
                AppSettings.AudioProcessingSettings.ReplayGainType = SourceKind.All
        End Select
        PlaybackService.ApplyReplayGain()
        Return (True)
    End Function

    ''' <summary>
    ''' An empty or Nothing value adds nothing and returns 0. Otherwise the result is whatever
    ''' PlaybackService.AddToQueue returns.
    ''' </summary>
    Private Function AddTrackToQueue(ByVal value As String, ByVal firstTrackOnly As Boolean, ByVal autoCommit As Boolean, ByVal destination As PlaylistSetting) As Integer
        Dim result As Integer
        If (String.IsNullOrEmpty(value)) Then
            result = (0)
        Else
            Dim tk As MediaFile
            ' A value ending in "#" names a cue-sheet track in the form path#N#. For "C:\a.cue#3#"
            ' (length 11), the backward search from index 9 finds '#' at 8, the number is
            ' Substring(9, 1) = "3", and the path is "C:\a.cue".
            If (Not value.EndsWith("#")) Then
                ' A plain file is cloned before queuing. A cue track comes from
                ' CueSheetCache.GetCueTrackFile without a clone.
                tk = LoadTrack(CType(value, FilePath2)).Clone()
            Else
                Dim formerIndex As Integer = value.LastIndexOf("#"c, value.Length - 2)
                Dim formerInt As Integer
                ' If the track number does not parse, formerInt stays 0 and that value is passed
                ' on.
                Integer.TryParse(value.Substring(formerIndex + 1, value.Length - formerIndex - 2), formerInt)
                tk = CueSheetCache.GetCueTrackFile(LoadTrack(CType(value.Substring(0, formerIndex), FilePath2)), formerInt)
            End If
            result = PlaybackService.AddToQueue(tk, firstTrackOnly, autoCommit, destination)
        End If
        Return result
    End Function

    Private Function ApplyTrackAction(ByVal value As String, ByVal operation As Integer, ByVal noAnnounce As Boolean) As Boolean
        Try
            Dim index As Integer
            Dim file As MediaFile
            ' Uses the same path#N# parsing as AddTrackToQueue. Any exception, including one from
            ' a Nothing value, makes the function return False.
            If (Not (value.EndsWith("#"))) Then
                file = LoadTrack(CType(value, FilePath2))
            Else
                index = (value.LastIndexOf("#"c, (value.Length - 2)))
                Dim num2 As Integer
                Integer.TryParse((value.Substring((index + 1), ((value.Length - index) - 2))), num2)
                file = (CueSheetCache.GetCueTrackFile(LoadTrack(CType(value.Substring(0, index), FilePath2)), num2))
            End If
            ' Operation 0 submits a skip to the scrobble control unless noAnnounce is set.
            ' Operation 1 records a play and passes noAnnounce on. Operation 2 records a skip. Any
            ' other value does nothing but still returns True.
            Select Case (operation)
                Case 0
                    If (Not (noAnnounce)) Then
                        NowPlayingQueue.ScrobbleControl.SubmitSkip(file)
                    End If
                Case 1
                    NowPlayingQueue.RecordPlay(file, noAnnounce)
                Case 2
                    NowPlayingQueue.RecordSkip(file)
            End Select
            Return True
        Catch
            Return False
        End Try
    End Function

    Private Function GetNowPlayingTitlePointer() As IntPtr
        ' A Nothing title (nothing playing) makes StringToHGlobalUni return IntPtr.Zero.
        Return System.Runtime.InteropServices.Marshal.StringToHGlobalUni(GetNowPlayingTitle())
    End Function

    Private Function GetNowPlayingTitle() As String
        Dim tk As MediaFile = PlaybackService.GetCurrentTrack()
        If (tk Is Nothing) Then
            Return Nothing
        End If
        Return tk.Path.ToString
    End Function

    Private Function GetNowPlayingLength() As Integer
        Dim ts As MediaFile = PlaybackService.GetCurrentTrack()
        Dim steps As Integer
        If (ts Is Nothing) Then
            steps = 0
        Else
            ' Returns the current track's duration value narrowed by CInt, or 0 when nothing is
            ' playing.
            steps = CInt(ts.GetDurationValue())
        End If
        Return steps
    End Function

    Private Function GetNowPlayingTagPointer(ByVal tag As Integer) As IntPtr
        Return System.Runtime.InteropServices.Marshal.StringToHGlobalUni(GetNowPlayingTag(tag))
    End Function

    Private Function GetNowPlayingTag(ByVal tag As Integer) As String
        Dim tf As MediaFile = PlaybackService.GetCurrentTrack()
        If (tf IsNot Nothing) Then
            Return (FormatTagValue(tf, tag))
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' result lines up with tags, so result(i) holds the formatted value for tags(i). When nothing
    ''' is playing the function returns False and leaves result untouched.
    ''' </summary>
    Private Function GetNowPlayingTags(tags() As Integer, ByRef result() As String) As Boolean
        Dim tk As MediaFile = PlaybackService.GetCurrentTrack()
        If (tk Is Nothing) Then
            Return (False)
        End If
        ReDim result(tags.Length - 1)
        For i As Integer = 0 To tags.Length - 1
            result(i) = FormatTagValue(tk, tags(i))
        Next
        Return (True)
    End Function

    Private Function GetNowPlayingLyricsPointer() As IntPtr
        Return System.Runtime.InteropServices.Marshal.StringToHGlobalUni(GetNowPlayingLyrics())
    End Function

    ''' <summary>
    ''' Clears _lastError and then asks for lyrics with OnLyricsReady as the callback. If lyrics are
    ''' available at once, their raw text is returned. Otherwise the function returns Nothing, and
    ''' the callback later stores the text for GetLyricsText.
    ''' </summary>
    Private Function GetNowPlayingLyrics() As String
        _lastError = Nothing
        If (PlaybackService.GetCurrentTrack() IsNot Nothing) Then
            Try
                Dim lyrics As LyricsDocument = LyricsService.LyricsCoordinator.FetchNow(New TrackPlacementHandler(AddressOf OnLyricsReady))
                ' Exceptions from the lyrics fetch are swallowed, so a failure looks the same as
                ' having no lyrics.
                Return If(lyrics Is Nothing, Nothing, lyrics.GetRawText())
            Catch
            End Try
        End If
        Return (Nothing)
    End Function

    ''' <summary>
    ''' Runs whenever the lyrics request completes. It stores the raw text in _lastError and raises
    ''' NowPlayingLyricsReady with the track path. A Nothing document only clears the stored text
    ''' and raises no event.
    ''' </summary>
    Private Sub OnLyricsReady(ByVal track As MediaFile, ByVal lyrics As LyricsDocument, ByVal async As Boolean)
        If (lyrics Is Nothing) Then
            _lastError = Nothing
            Return
        End If

        _lastError = lyrics.GetRawText()
        SendEvent(FileEvent.NowPlayingLyricsReady, track.Path.ToString, True)
    End Sub

    Private Function GetLyricsText() As String
        ' Returns the last text stored by OnLyricsReady, or "" when none is stored.
        Return If(_lastError, "")
    End Function

    Private Function GetArtworkPointer() As IntPtr
        Return System.Runtime.InteropServices.Marshal.StringToHGlobalUni(GetArtworkBase64())
    End Function

    ''' <summary>
    ''' Resets _artworkUri and requests artwork with OnArtworkReady as the callback. An image
    ''' available at once is returned as base64 without setting _artworkUri. A later image arrives
    ''' through the callback instead.
    ''' </summary>
    Private Function GetArtworkBase64() As String
        _artworkUri = FilePath2.Empty
        If (PlaybackService.GetCurrentTrack() IsNot Nothing) Then
            Try
                Dim imageItem As FileServices.ImageCodec = ArtworkService2.ArtworkRetriever.GetArtworkAsync(Nothing, New TrackStateHandler(AddressOf OnArtworkReady))
                If (imageItem IsNot Nothing) Then
                    Return Convert.ToBase64String(imageItem.GetImageData().ToBytes())
                End If
            Catch
            End Try
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Resolves or creates a file path for the image. NowPlayingArtworkReady is raised only when
    ''' that path is not empty, and GetCurrentArtworkBase64 and GetArtworkUri then read the stored
    ''' path.
    ''' </summary>
    Private Sub OnArtworkReady(ByVal track As MediaFile, ByVal imageItem As FileServices.ImageCodec, ByVal async As Boolean)
        _artworkUri = ArtworkService2.GetArtworkPathOrCreate(track, 0, imageItem)
        If (Not _artworkUri.IsEmpty()) Then
            SendEvent(FileEvent.NowPlayingArtworkReady, track.Path.ToString, True)
        End If
    End Sub

    ''' <summary>
    ''' Unlike GetArtworkBase64, this stores the artwork path when the image is available at once
    ''' and returns that path as text. Otherwise it returns Nothing and leaves any later path to
    ''' OnArtworkReady.
    ''' </summary>
    Private Function FetchArtworkString() As String
        _artworkUri = FilePath2.Empty
        Dim tk As MediaFile = PlaybackService.GetCurrentTrack()
        If (tk IsNot Nothing) Then
            Try
                Dim imageItem As FileServices.ImageCodec = ArtworkService2.ArtworkRetriever.GetArtworkAsync(Nothing, New TrackStateHandler(AddressOf OnArtworkReady))
                If (imageItem IsNot Nothing) Then
                    _artworkUri = ArtworkService2.GetArtworkPathOrCreate(tk, 0, imageItem)
                    Return CStr(_artworkUri)
                End If
            Catch
            End Try
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Reloads the image from the stored path and encodes it as base64. An empty path or a load
    ''' error returns Nothing.
    ''' </summary>
    Private Function GetCurrentArtworkBase64() As String
        If (_artworkUri.IsEmpty()) Then
            Return Nothing
        End If
        Try
            Return Convert.ToBase64String(ImageLoader.Load(_artworkUri).ToBytes())
        Catch
            Return Nothing
        End Try
    End Function

    Private Function GetArtworkUri() As String
        Return CStr(_artworkUri)
    End Function

    Private Function GetArtistTagValue(ByVal index As Integer) As String
        Dim tk As MediaFile = PlaybackService.GetCurrentTrack()
        If (tk IsNot Nothing AndAlso tk.HasTagValue(MusicBee.Media.TagCode.Artist)) Then
            ' Passes the primary artist key, the caller's index and a mid-grey ARGB value.
            ' FromArgb(128, 128, 128) is opaque 0xFF808080, which ToArgb returns as -8355712.
            Return (ResizeCoverToTemp(tk.GetPrimaryArtistKey(), index, Color.FromArgb(128, 128, 128).ToArgb()))
        End If
        Return Nothing
    End Function

    Private Function GetArtistNames(ByVal allTags As Boolean, ByRef result() As String) As Boolean
        Dim tk As MediaFile = PlaybackService.GetCurrentTrack()
        If (tk IsNot Nothing) Then
            ' Returns False when nothing is playing. Otherwise the result and the array contents
            ' come from ResolveFilePaths.
            Return ResolveFilePaths(tk.GetArtistNameList(), allTags, result)
        End If
        Return False
    End Function

    Private Function HasMetaEntries() As Boolean
        Dim result As Boolean
        Dim ti As MediaFile = PlaybackService.GetCurrentTrack()
        If (ti IsNot Nothing) Then
            result = SoundtrackMappings.IsSoundtrack(ti)
        Else
            result = False
        End If
        Return result
    End Function

    ''' <summary>
    ''' With matchOnly True, only files matched to the track count, and no matches gives False. With
    ''' matchOnly False, the files stored under the track's mapping key are appended as well,
    ''' duplicates included. In that mode True is returned even when the list is empty.
    ''' </summary>
    Private Function GetMetaEntries(ByVal matchOnly As Boolean, ByRef result() As String) As Boolean
        Dim tk As MediaFile = PlaybackService.GetCurrentTrack()
        If (tk IsNot Nothing) Then
            Dim files As List(Of LocatedItem) = SoundtrackMappings.FindMatchingFiles(tk)
            If (files.Count > 0 OrElse Not matchOnly) Then
                If (Not matchOnly) Then
                    Dim extraFiles As List(Of LocatedItem) = SoundtrackMappings.GetFilesForKey(SoundtrackMappings.GetMappingKey(tk))
                    If (extraFiles IsNot Nothing) Then
                        files.AddRange(extraFiles)
                    End If
                End If
                ' For an empty list this is ReDim result(-1), which yields a zero-length array.
                ReDim result(files.Count - 1)
                For i As Integer = 0 To files.Count - 1
                    result(i) = CStr(files(i).Path)
                Next
                Return True
            End If
        End If
        Return False
    End Function

    Private Function GetArtistInfo() As String
        Dim tk As MediaFile = PlaybackService.GetCurrentTrack()
        If (tk IsNot Nothing AndAlso tk.HasTagValue(MusicBee.Media.TagCode.Artist)) Then
            Return (GetCachedValue(tk.GetPrimaryArtistKey()))
        End If
        Return Nothing
    End Function

    Private Function GetSpectrumData(ByVal data() As Single) As Integer
        ' While not Playing, the buffer is zeroed and its full length is reported. A 4096-element
        ' buffer is filled by GetSpectrumFull; any other length goes to GetSpectrum.
        If (PlaybackService.State <> PlayState.Playing) Then
            Array.Clear(data, 0, data.Length)
            Return data.Length
        ElseIf (data.Length <> 4096) Then
            Return PlaybackService.GetSpectrum(data)
        Else
            Return PlaybackService.GetSpectrumFull(data)
        End If
    End Function

    Private Function GetAudioSamples(ByVal samples() As Single) As Boolean
        Dim tk As MediaFile = PlaybackService.GetCurrentTrack()
        If (tk Is Nothing) Then
            Return False
        End If
        ' The buffer is wrapped as the only element of a jagged array, and Nothing is passed for
        ' the second channel. The stereo version below wraps one buffer per side.
        Return PlaybackService.GetSamples(tk, New Single()() {samples}, Nothing)
    End Function

    Private Function GetStereoAudioSamples(ByVal leftSamples() As Single, ByVal rightSamples() As Single) As Boolean
        Dim tk As MediaFile = PlaybackService.GetCurrentTrack()
        If (tk Is Nothing) Then
            Return False
        End If
        Return PlaybackService.GetSamples(tk, New Single()() {leftSamples}, New Single()() {rightSamples})
    End Function

    Private Sub FillAudioBuffer(ByVal buffer() As Single, ByVal mixed As Boolean)
        ' mixed selects ReadMixedBuffer; otherwise ReadBuffer fills the same caller-owned array.
        If (mixed) Then
            PlaybackService.ReadMixedBuffer(buffer)
            Return
        End If
        PlaybackService.ReadBuffer(buffer)
    End Sub

    Private Function TryShowMainWindow() As Boolean
        Try
            ' Runs NowPlayingQueue.ClearQueue on the UI thread. Only an exception raised through
            ' InvokeOnUi gives False.
            Program.InvokeOnUi(New MethodInvoker(Sub() NowPlayingQueue.ClearQueue()))
            Return (True)
        Catch
            Return (False)
        End Try
    End Function

    Private Function GetLibraryCount() As Integer
        Return NowPlayingQueue.GetCurrentIndex()
    End Function

    Private Function GetTrackCount(ByVal index As Integer) As Integer
        ' Integer.MaxValue is a sentinel that returns the queue length. Any other index is mapped
        ' through GetOrderIndex.
        If (index = Integer.MaxValue) Then
            Return NowPlayingQueue.GetQueueCount()
        End If
        Return NowPlayingQueue.GetOrderIndex(index)
    End Function

    Private Function GetTrackTitle(ByVal index As Integer) As String
        Dim tk As MediaFile = NowPlayingQueue.GetQueueTrack(index)
        If (tk Is Nothing) Then
            Return Nothing
        End If
        Return tk.Path.ToString
    End Function

    Private Function GetTrackTag(ByVal index As Integer, ByVal tag As Integer) As String
        Dim tk As MediaFile = NowPlayingQueue.GetQueueTrack(index)
        If (tk Is Nothing) Then
            Return Nothing
        ElseIf (tag = 78) Then
            Return (index + 1).ToString
        Else
            Return FormatTagValue(tk, tag)
        End If
    End Function

    ''' <summary>
    ''' Returns False for an index with no queue track. Otherwise result(i) holds the value for
    ''' tags(i).
    ''' </summary>
    Private Function GetTrackTags(ByVal index As Integer, tags() As Integer, ByRef result() As String) As Boolean
        Dim tk As MediaFile = NowPlayingQueue.GetQueueTrack(index)
        If (tk Is Nothing) Then
            Return (False)
        End If
        ReDim result(tags.Length - 1)
        For i As Integer = 0 To tags.Length - 1
            result(i) = If(tags(i) = 78, (index + 1).ToString, FormatTagValue(tk, tags(i)))
        Next
        Return (True)
    End Function

    Private Function HasPlaylists() As Boolean
        Return NowPlayingQueue.HasPrevious()
    End Function

    Private Function HasQueue() As Boolean
        Return NowPlayingQueue.HasNext()
    End Function
#End Region

#Region "Playlist Querying Functions"
    ''' <summary>
    ''' Sets the cursor to -1 so that the first GetNextQueryResult call returns element 0. An empty
    ''' query selects every queue track. A query starting with "&lt;" is loaded as a SmartPlaylist2.
    ''' Anything else is read as NUL-separated tag=value terms.
    ''' </summary>
    Private Function TrySetLibraryQuery(fq As String) As Boolean
        Dim key As MusicBee.Media.TagCode = Nothing
        Try
            _queuedCount = -1
            If (String.IsNullOrEmpty(fq)) Then
                _pendingTracks = NowPlayingQueue.GetQueueTracks()
            Else
                Dim ed As Integer
                Dim mediaType As String
                Dim fdr As Integer
                If (fq.StartsWith("<")) Then
                    Dim se As New SmartPlaylist2
                    se.LoadFromText(fq)
                    _pendingTracks = DragDropUtil.FilterTracks(NowPlayingQueue.GetQueueTracks(), se.GetQuery())
                Else
                    Dim constituents As New List(Of TagCondition)
                    ' New Char(0) {} is a one-element array holding the NUL character.
                    ' "Artist=X␀Genre=Rock" therefore becomes two terms, which are filtered as
                    ' ArtistPeople = X and GenreSplits = Rock.
                    Dim fields() As String = fq.Split(New Char(0) {})
                    For ed = 0 To fields.Length - 1
                        mediaType = fields(ed)
                        fdr = mediaType.IndexOf("="c)
                        ' A term without '=' or with an unknown tag name returns False. The cursor
                        ' has already been reset, but _pendingTracks keeps its previous list.
                        If (fdr = -1) Then
                            Return False
                        End If
                        If Not (TagCache.TryParseTag(mediaType.Substring(0, fdr), key)) Then
                            Return False
                        End If
                        ' Artist, Composer and Genre are widened to their people or split variants
                        ' before the condition is built. All other tags are used as parsed.
                        Select Case key
                            Case MusicBee.Media.TagCode.Artist
                                key = MusicBee.Media.TagCode.ArtistPeople
                            Case MusicBee.Media.TagCode.Composer
                                key = MusicBee.Media.TagCode.ComposerPeople
                            Case MusicBee.Media.TagCode.Genre
                                key = MusicBee.Media.TagCode.GenreSplits
                        End Select
                        constituents.Add(New TagCondition(key, mediaType.Substring(fdr + 1)))
                    Next ed
                    _pendingTracks = DragDropUtil.FilterTracks(NowPlayingQueue.GetQueueTracks(), New PlaylistCriteria(constituents))
                End If
            End If
            Return (True)
        Catch
            Return (False)
        End Try
    End Function

    Private Function GetQueryResultPointer() As IntPtr
        Return System.Runtime.InteropServices.Marshal.StringToHGlobalUni(GetNextQueryResult())
    End Function

    ''' <summary>
    ''' Moves the cursor forward and returns that track's path. At the end it drops the list and
    ''' returns Nothing. Later calls then fail on the Nothing list, and the Catch turns that into
    ''' Nothing as well.
    ''' </summary>
    Private Function GetNextQueryResult() As String
        Try
            _queuedCount += 1
            If (_queuedCount >= _pendingTracks.Count) Then
                _pendingTracks = Nothing
            Else
                Return (_pendingTracks(_queuedCount).Path.ToString)
            End If
        Catch
        End Try
        Return (Nothing)
    End Function

    ''' <summary>
    ''' Runs the query and copies every path at once, without using the cursor. The pending list is
    ''' cleared whether the query succeeds or fails.
    ''' </summary>
    Private Function RunLibraryQuery(ByVal boxedQuery As String, ByRef fdu() As String) As Boolean
        Dim result As Boolean = TrySetLibraryQuery(boxedQuery)
        If (result) Then
            ReDim fdu(_pendingTracks.Count - 1)
            For index As Integer = 0 To fdu.Length - 1
                fdu(index) = CStr(_pendingTracks(index).Path)
            Next index
        End If
        _pendingTracks = Nothing
        Return result
    End Function

    Private Function GetAllQueryResultsPointer() As IntPtr
        Return System.Runtime.InteropServices.Marshal.StringToHGlobalUni(GetAllQueryResults())
    End Function

    ''' <summary>
    ''' Each path is followed by a NUL, so the text ends with a NUL, and an empty result gives "".
    ''' With no pending query, the exception path returns Nothing.
    ''' </summary>
    Private Function GetAllQueryResults() As String
        Dim result As String
        Try
            Dim list As New System.Text.StringBuilder(65536)
            For i As Integer = 0 To _pendingTracks.Count - 1
                list.Append(_pendingTracks(i).Path.ToString)
                list.Append(vbNullChar)
            Next
            _pendingTracks = Nothing
            result = list.ToString
        Catch
            result = Nothing
        End Try
        Return result
    End Function

    ''' <summary>
    ''' If the decoded path matches a queue track, the first such index is stored. Otherwise the
    ''' track is loaded from the library. FileAddState.Play then runs on the UI thread. An empty
    ''' source or any exception gives False.
    ''' </summary>
    Private Function TryPlayFile(ByVal fileSource As String) As Boolean
        Dim state As FileAddState = Nothing
        Try
            If (Not String.IsNullOrEmpty(fileSource)) Then
                state = New FileAddState(state)
                state.Track = Nothing
                fileSource = DecodeFileOrUrl(fileSource)
                Dim list As List(Of MediaFile) = NowPlayingQueue.GetQueueTracks()
                Dim found As Boolean = False
                For trackIndex As Integer = 0 To list.Count - 1
                    If (list(trackIndex).Path = fileSource) Then
                        state.Index = trackIndex
                        found = True
                        Exit For
                    End If
                Next
                If (Not found) Then
                    state.Track = TrackLibrary.GetTrack(CType(fileSource, FilePath2))
                End If
                Program.InvokeOnUi(New MethodInvoker(AddressOf state.Play))
                Return (True)
            End If
        Catch
        End Try
        Return (False)
    End Function

    Private Function TryEnqueueFile(ByVal file As String) As Boolean
        Return TryEnqueueFiles(New String() {file})
    End Function

    ''' <summary>
    ''' Every file is decoded and resolved before the UI call. One failure therefore aborts the
    ''' whole batch with False, and nothing is enqueued.
    ''' </summary>
    Private Function TryEnqueueFiles(ByVal files() As String) As Boolean
        Dim state As FileQueueState = Nothing
        Try
            state = New FileQueueState(state)
            state.Tracks = New List(Of MediaFile)
            For Each file As String In files
                state.Tracks.Add(TrackLibrary.GetTrack(CType(DecodeFileOrUrl(file), FilePath2)))
            Next
            Program.InvokeOnUi(New MethodInvoker(AddressOf state.Enqueue))
            Return (True)
        Catch
            Return (False)
        End Try
    End Function

    Private Function TryQueueFileNext(ByVal file As String) As Boolean
        Return TryQueueFilesNext(New String() {file})
    End Function

    ''' <summary>
    ''' Follows the same all-or-nothing resolution as TryEnqueueFiles, but the UI step is
    ''' FileQueueNextState.QueueNext.
    ''' </summary>
    Private Function TryQueueFilesNext(ByVal files() As String) As Boolean
        Dim state As FileQueueNextState = Nothing
        Try
            state = New FileQueueNextState(state)
            state.Tracks = New List(Of MediaFile)
            For Each file As String In files
                state.Tracks.Add(TrackLibrary.GetTrack(CType(DecodeFileOrUrl(file), FilePath2)))
            Next
            Program.InvokeOnUi(New MethodInvoker(AddressOf state.QueueNext))
            Return (True)
        Catch
            Return (False)
        End Try
    End Function

    Private Function TryPlayAllShuffled() As Boolean
        Try
            Program.InvokeOnUi(New MethodInvoker(Sub() Program.CommandRouter.ExecuteCommand(MusicBee.ApplicationCommand.PlaybackPlayAllShuffled, Nothing, Nothing)))
            Return (True)
        Catch
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Unlike TrySetRating, this has no Try, so a UI-thread exception reaches the caller.
    ''' </summary>
    Private Function TrySetRatings(ByVal indices() As Integer, ByVal rating As Integer) As Boolean
        Dim state As New RatingState()
        state.Indices = indices
        state.Rating = rating
        Program.InvokeOnUi(New MethodInvoker(AddressOf state.Apply))
        Return (True)
    End Function

    Private Function TrySetRating(ByVal rating As Integer) As Boolean
        Dim state As New RatingSingleState()
        state.Rating = rating
        Try
            Program.InvokeOnUi(New MethodInvoker(AddressOf state.Apply))
            Return (True)
        Catch
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Copies the playlists into a new list and sets the cursor to -1. GetNextPlaylistName then
    ''' walks it the same way GetNextQueryResult walks tracks.
    ''' </summary>
    Private Function TryLoadPlaylistNames() As Boolean
        Try
            _listenerCount = -1
            _listeners = New List(Of PlaylistFile)(AppState.AppHost.GetPlaylists())
            Return (True)
        Catch
            Return (False)
        End Try
    End Function

    Private Function GetPlaylistNamePointer() As IntPtr
        Return System.Runtime.InteropServices.Marshal.StringToHGlobalUni(GetNextPlaylistName())
    End Function

    ''' <summary>
    ''' Returns each playlist path in turn. At the end it drops the list and returns Nothing, and
    ''' any later call also returns Nothing through the Catch.
    ''' </summary>
    Private Function GetNextPlaylistName() As String
        Try
            _listenerCount += 1
            If (_listenerCount >= _listeners.Count) Then
                _listeners = Nothing
            Else
                Return (CStr(_listeners(_listenerCount).GetPath()))
            End If
        Catch
        End Try
        Return (Nothing)
    End Function

    ''' <summary>
    ''' An empty path gives Nothing. A file outside the playlists folder gives its bare name without
    ''' extension. A file inside keeps its relative folders, so "Rock\Best.m3u" gives "Rock\Best".
    ''' </summary>
    Private Function GetFileDirectory(bhu As String) As String
        Dim field As New FilePath2(bhu)
        If (field.IsEmpty()) Then
            Return (Nothing)
        ElseIf (Not field.GetDirectory().IsWithin(AppState.AppHost.PlaylistsFolder)) Then
            Return (field.GetNameWithoutExtension())
        Else
            Dim relativeName As String = CStr(field.GetRelativeTo(AppState.AppHost.PlaylistsFolder))
            ' Only the text after the last '.' is removed. A relative name with no dot is returned
            ' unchanged.
            Dim num2 As Integer = relativeName.LastIndexOf("."c)
            Return (If(num2 < 0, relativeName, relativeName.Substring(0, num2)))
        End If
    End Function
#End Region

End Class
