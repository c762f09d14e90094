' Exposes player settings, now-playing track data, the now-playing list and playlists to plugins
' as flat functions that return simple values, strings or arrays. The `_Unmanaged` variants only
' wrap the string from the matching `_Managed` function in unmanaged memory. Lyrics and artwork
' work in two steps: a getter clears a shared cache field and asks the manager, and a completion
' callback may later fill that field and raise a `Notify` event, which the caller answers by
' reading the downloaded value. Queries also work in two steps: `NowPlayingList_QueryFiles` or
' `Playlist_QueryPlaylists` stores a snapshot list and resets its cursor, and later calls walk or
' drain that snapshot and set it to Nothing when done. Changes to the now-playing list go through
' `MusicBeeApplication.Invoke` with a `MethodInvoker`.
Imports System.Runtime.InteropServices
Imports System.Text
Imports MusicBee.Media
Imports MusicBee.Settings

Partial Friend Class Plugin

#Region "Player"

#Region "Player: Get/Set properties"

    Private Function Player_GetScrobbleEnabled() As Boolean
        Return PlayerSettings.Scrobbling.ScrobbleEnabled
    End Function

    ''' <summary>
    ''' The command is invoked only when the requested state differs from the current setting, and
    ''' its result becomes the return value. A request that already matches is reported as success
    ''' without invoking anything.
    ''' </summary>
    Private Function Player_SetScrobbleEnabled(enabled As Boolean) As Boolean
        If enabled <> PlayerSettings.Scrobbling.ScrobbleEnabled Then Return InvokeCommand(ApplicationCommand.GeneralToggleScrobbling, enabled)
        Return True
    End Function

    Private Function Player_GetShowTimeRemaining() As Boolean
        Return GuiSettings.ShowRemainingPlayTime
    End Function

    Private Function Player_GetShowRatingTrack() As Boolean
        Return PanelConfiguration.MainPlayer.ShowRating
    End Function

    Private Function Player_GetShowRatingLove() As Boolean
        Return PanelConfiguration.MainPlayer.ShowLoveRating
    End Function

    ''' <summary>
    ''' Fires the equaliser view command and reports success without checking the outcome.
    ''' </summary>
    Private Function Player_ShowEqualiser() As Boolean
        MusicBeeApplication.Commands.Invoke(ApplicationCommand.ViewEqualiser, Nothing, Nothing)
        Return True
    End Function

    ''' <summary>
    ''' Reports True if Auto DJ is enabled in the settings or is currently activated by the play
    ''' manager, so it can be True while the setting is off.
    ''' </summary>
    Private Function Player_GetAutoDjEnabled() As Boolean
        Return PlayerSettings.AutoDj.Enabled OrElse PlayManager.AutoDj.Activated
    End Function

    Private Function Player_GetStopAfterCurrentEnabled() As Boolean
        Return Player.StopAfterCurrent
    End Function

    Private Function Player_GetCrossfade() As Boolean
        Return PlayerSettings.Dsp.CrossfadeEnabled
    End Function

    ''' <summary>
    ''' Writes the setting directly and always returns True.
    ''' </summary>
    Private Function Player_SetCrossfade(crossfade As Boolean) As Boolean
        PlayerSettings.Dsp.CrossfadeEnabled = crossfade
        Return True
    End Function

    ''' <summary>
    ''' Disabled replay gain maps to Off regardless of the stored type. Any gain type other than
    ''' Track or Album maps to Smart, which `Player_SetReplayGainMode` stores as `GainType.All`, so
    ''' the two functions round-trip.
    ''' </summary>
    Private Function Player_GetReplayGainMode() As ReplayGainMode
        If Not PlayerSettings.Dsp.ReplayGainEnabled Then Return ReplayGainMode.Off
        Select Case PlayerSettings.Dsp.ReplayGainType
            Case GainType.Track : Return ReplayGainMode.Track
            Case GainType.Album : Return ReplayGainMode.Album
            Case Else : Return ReplayGainMode.Smart
        End Select
    End Function

    ''' <summary>
    ''' Off clears only the enabled flag and leaves the stored gain type as it was. A value outside
    ''' the four cases changes nothing, yet still returns True.
    ''' </summary>
    Private Function Player_SetReplayGainMode(mode As ReplayGainMode) As Boolean
        Select Case mode
            Case ReplayGainMode.Off : PlayerSettings.Dsp.ReplayGainEnabled = False
            Case ReplayGainMode.Track
                PlayerSettings.Dsp.ReplayGainEnabled = True
                PlayerSettings.Dsp.ReplayGainType = GainType.Track
            Case ReplayGainMode.Album
                PlayerSettings.Dsp.ReplayGainEnabled = True
                PlayerSettings.Dsp.ReplayGainType = GainType.Album
            Case ReplayGainMode.Smart
                PlayerSettings.Dsp.ReplayGainEnabled = True
                PlayerSettings.Dsp.ReplayGainType = GainType.All
        End Select
        Return True
    End Function

#End Region

#Region "Player: Other methods"

    ''' <summary>
    ''' A null or empty URL returns 0 without opening anything. Otherwise the URL is resolved to a
    ''' media file, either directly or as a cue-sheet track, and handed to the player with the DSP
    ''' and gain options.
    ''' </summary>
    Private Function Player_OpenStreamHandle(fileUrl As String, useMusicBeeSettings As Boolean, enableDsp As Boolean, gainType As ReplayGainMode) As Integer
        If String.IsNullOrEmpty(fileUrl) Then Return 0
        Dim file As MediaFile
        ' A trailing "#" marks a cue-sheet track written as "base#track#". For example,
        ' "disc.ape#12#" has length 12; the backward search starts at index 10 and finds "#" at 8,
        ' so the track text is Substring(9, 2) = "12" and the base is "disc.ape". If the track
        ' text is not a number, TryParse leaves trackNo at 0.
        If Not fileUrl.EndsWith("#") Then
            file = GetFile(CType(fileUrl, Url)).Clone
        Else
            Dim ind As Integer = fileUrl.LastIndexOf("#"c, fileUrl.Length - 2)
            Dim trackNo As Integer
            Integer.TryParse(fileUrl.Substring(ind + 1, fileUrl.Length - ind - 2), trackNo)
            file = CueSheetManager.GetFile(GetFile(CType(fileUrl.Substring(0, ind), Url)), trackNo)
        End If
        Return Player.OpenStreamHandle(file, useMusicBeeSettings, enableDsp, gainType)
    End Function

    ''' <summary>
    ''' Resolves the URL the same way as `Player_OpenStreamHandle`. updateType 0 sends a now-playing
    ''' scrobble notice unless scrobbling is disabled, 1 updates the play counter, and 2 updates the
    ''' skip counter. Any other value does nothing but still returns True. Any exception, including
    ''' one from a null URL, gives False.
    ''' </summary>
    Private Function Player_UpdatePlayStatistics(fileUrl As String, updateType As Integer, disableScrobble As Boolean) As Boolean
        Try
            Dim file As MediaFile
            If Not fileUrl.EndsWith("#") Then
                file = GetFile(CType(fileUrl, Url))
            Else
                Dim ind As Integer = fileUrl.LastIndexOf("#"c, fileUrl.Length - 2)
                Dim trackNo As Integer
                Integer.TryParse(fileUrl.Substring(ind + 1, fileUrl.Length - ind - 2), trackNo)
                file = CueSheetManager.GetFile(GetFile(CType(fileUrl.Substring(0, ind), Url)), trackNo)
            End If
            Select Case updateType
                Case 0 : If Not disableScrobble Then PlayManager.Scrobbling.NotifyNowPlaying(file)
                Case 1 : PlayManager.UpdatePlayCounter(file, disableScrobble)
                Case 2 : PlayManager.UpdateSkipCounter(file)
            End Select
            Return True
        Catch
            Return False
        End Try
    End Function

#End Region

#End Region

#Region "Now Playing File"

    ''' <summary>
    ''' `Marshal.StringToHGlobalUni` allocates unmanaged memory that the caller must release with
    ''' `Marshal.FreeHGlobal`. A Nothing string yields `IntPtr.Zero`. The other `_Unmanaged`
    ''' functions below follow the same pattern.
    ''' </summary>
    Private Function NowPlaying_GetFileUrl_Unmanaged() As IntPtr
        Return Marshal.StringToHGlobalUni(NowPlaying_GetFileUrl_Managed())
    End Function

    Private Function NowPlaying_GetFileUrl_Managed() As String
        Dim file As MediaFile = Player.CurrentMedia
        If file Is Nothing Then Return Nothing
        Return file.Url.ToString()
    End Function

    Private Function NowPlaying_GetDuration() As Integer
        Dim file As MediaFile = Player.CurrentMedia
        If file Is Nothing Then Return 0
        ' The adjusted duration is truncated toward zero, not rounded. No current track gives 0.
        Return CInt(Math.Truncate(file.DurationAdjusted))
    End Function

    Private Function NowPlaying_GetFileTag_Unmanaged([field] As Integer) As IntPtr
        Return Marshal.StringToHGlobalUni(NowPlaying_GetFileTag_Managed([field]))
    End Function

    Private Function NowPlaying_GetFileTag_Managed([field] As Integer) As String
        Dim file As MediaFile = Player.CurrentMedia
        If file IsNot Nothing Then Return File_GetTag(file, [field])
        Return Nothing
    End Function

    ''' <summary>
    ''' results is reallocated to match fields index for index. An empty fields array gives an empty
    ''' results array and True. False means no track is playing, and results is then left untouched.
    ''' </summary>
    Private Function NowPlaying_GetFileTags_Managed(fields() As Integer, ByRef results() As String) As Boolean
        Dim file As MediaFile = Player.CurrentMedia
        If file Is Nothing Then Return False
        ReDim results(fields.Length - 1)
        For i As Integer = 0 To fields.Length - 1
            results(i) = File_GetTag(file, fields(i))
        Next
        Return True
    End Function

#End Region

#Region "Lyrics"

    Private Function NowPlaying_GetLyrics_Unmanaged() As IntPtr
        Return Marshal.StringToHGlobalUni(NowPlaying_GetLyrics_Managed())
    End Function

    ''' <summary>
    ''' Clears the cached download before asking the lyrics manager, so a result left from an
    ''' earlier track cannot be read back. Lyrics available at once are returned directly. Otherwise
    ''' Nothing is returned, and `NowPlaying_GetLyrics_RetrieveCompleted` may deliver them later.
    ''' Exceptions are swallowed and give Nothing.
    ''' </summary>
    Private Function NowPlaying_GetLyrics_Managed() As String
        lastDownloadedLyrics = Nothing
        If Player.CurrentMedia IsNot Nothing Then
            Try
                Dim lyrics As LyricsInformation = LyricsManager.NowPlaying.RetrieveLyrics(AddressOf NowPlaying_GetLyrics_RetrieveCompleted)
                Return If(lyrics Is Nothing, Nothing, lyrics.Text)
            Catch
            End Try
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Completion callback for the lyrics request. It caches the text and notifies plugins with the
    ''' file's URL. A Nothing result only clears the cache and raises no notification.
    ''' </summary>
    Private Sub NowPlaying_GetLyrics_RetrieveCompleted(file As MediaFile, lyricsInfo As LyricsInformation, downloadedFromWeb As Boolean)
        If lyricsInfo Is Nothing Then
            lastDownloadedLyrics = Nothing
            Return
        End If
        lastDownloadedLyrics = lyricsInfo.Text
        Notify(PluginNotifyType.NowPlayingLyricsReady, file.Url.ToString(), True)
    End Sub

    ''' <summary>
    ''' Returns an empty string rather than Nothing when no lyrics have been cached.
    ''' </summary>
    Private Function NowPlaying_GetDownloadedLyrics_Managed() As String
        If lastDownloadedLyrics IsNot Nothing Then Return lastDownloadedLyrics
        Return ""
    End Function

#End Region

#Region "Artwork"

    Private Function NowPlaying_GetArtwork_Unmanaged() As IntPtr
        Return Marshal.StringToHGlobalUni(NowPlaying_GetArtwork_Managed())
    End Function

    ''' <summary>
    ''' Resets the cached artwork link, then returns the artwork at once as Base64 of its bitmap
    ''' data if it is available. A later result is handled by
    ''' `NowPlaying_GetArtwork_RetrieveCompleted`.
    ''' </summary>
    Private Function NowPlaying_GetArtwork_Managed() As String
        lastDownloadedArtworkUrl = Url.Empty
        If Player.CurrentMedia IsNot Nothing Then
            Try
                Dim bitmap As Win32.SynchronisedBitmap = AlbumArtworkManager.NowPlaying.GetArtwork(CType(Nothing, MethodInvoker), AddressOf NowPlaying_GetArtwork_RetrieveCompleted)
                If bitmap IsNot Nothing Then Return Convert.ToBase64String(bitmap.GetData().ToArray())
            Catch
            End Try
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Completion callback shared by both artwork getters. It stores the picture link for index 0
    ''' and notifies plugins only when that link is not empty.
    ''' </summary>
    Private Sub NowPlaying_GetArtwork_RetrieveCompleted(file As MediaFile, picture As Win32.SynchronisedBitmap, downloadedFromWeb As Boolean)
        lastDownloadedArtworkUrl = AlbumArtworkManager.GetPictureFileLink(file, 0, picture)
        If lastDownloadedArtworkUrl.IsEmpty Then
            Return
        End If
        Notify(PluginNotifyType.NowPlayingArtworkReady, file.Url.ToString(), True)
    End Sub

    ''' <summary>
    ''' Same request as `NowPlaying_GetArtwork_Managed`, but an immediate bitmap is turned into a
    ''' picture link. The link is kept in `lastDownloadedArtworkUrl` as well as returned, so
    ''' `NowPlaying_GetDownloadedArtwork_Managed` can read it afterwards.
    ''' </summary>
    Private Function NowPlaying_GetArtworkUrl_Managed() As String
        lastDownloadedArtworkUrl = Url.Empty
        Dim file As MediaFile = Player.CurrentMedia
        If file IsNot Nothing Then
            Try
                Dim bitmap As Win32.SynchronisedBitmap = AlbumArtworkManager.NowPlaying.GetArtwork(CType(Nothing, MethodInvoker), AddressOf NowPlaying_GetArtwork_RetrieveCompleted)
                If bitmap IsNot Nothing Then
                    lastDownloadedArtworkUrl = AlbumArtworkManager.GetPictureFileLink(file, 0, bitmap)
                    Return CStr(lastDownloadedArtworkUrl)
                End If
            Catch
            End Try
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Loads the image data behind the cached link and encodes it as Base64. An empty link or any
    ''' failure while reading gives Nothing.
    ''' </summary>
    Private Function NowPlaying_GetDownloadedArtwork_Managed() As String
        If lastDownloadedArtworkUrl.IsEmpty Then Return Nothing
        Try
            Return Convert.ToBase64String(ImagingHelper.GetData(lastDownloadedArtworkUrl).ToArray)
        Catch e As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike `NowPlaying_GetDownloadedArtwork_Managed`, this does not check for an empty link
    ''' before converting it.
    ''' </summary>
    Private Function NowPlaying_GetDownloadedArtworkUrl_Managed() As String
        Return CStr(lastDownloadedArtworkUrl)
    End Function

#End Region

#Region "Artist Picture"

    ''' <summary>
    ''' Needs a current track with an artist tag. The search artist, the fade percentage and an
    ''' opaque mid-grey ARGB value are passed on to the library artist-picture function.
    ''' </summary>
    Private Function NowPlaying_GetArtistPicture_Managed(fadingPercent As Integer) As String
        Dim file As MediaFile = Player.CurrentMedia
        If file Is Nothing OrElse Not file.TagHasValue(TagCode.Artist) Then Return Nothing
        Return Library_GetArtistPicture_Managed(file.GetSearchArtist(), fadingPercent, Color.FromArgb(128, 128, 128).ToArgb())
    End Function

    ''' <summary>
    ''' Passes all split artist names of the current track, so tracks with several artists can
    ''' return pictures for each of them.
    ''' </summary>
    Private Function NowPlaying_GetArtistPictureUrls_Managed(localOnly As Boolean, ByRef urls() As String) As Boolean
        Dim file As MediaFile = Player.CurrentMedia
        If file IsNot Nothing Then Return GetArtistPictureUrls(file.GetSplitArtistNames(), localOnly, urls)
        Return False
    End Function

#End Region

#Region "Soundtrack Picture"

    Private Function NowPlaying_IsSoundtrack() As Boolean
        Dim file As MediaFile = Player.CurrentMedia
        If file IsNot Nothing Then Return SoundtrackPictureManager.IsSoundTrack(file)
        Return False
    End Function

    ''' <summary>
    ''' Starts with the saved picture URLs for the track. When localOnly is False, it appends any
    ''' URLs found under the track's soundtrack movie key. With localOnly and no saved pictures the
    ''' result is False. Without localOnly, finding nothing gives an empty array and True.
    ''' </summary>
    Private Function NowPlaying_GetSoundtrackPictureUrls_Managed(localOnly As Boolean, ByRef urls() As String) As Boolean
        Dim file As MediaFile = Player.CurrentMedia
        If file Is Nothing Then Return False
        Dim picUrls As List(Of NamedPictureUrl) = SoundtrackPictureManager.GetSavedPictureUrls(file)
        If picUrls.Count = 0 AndAlso localOnly Then Return False
        If Not localOnly Then
            Dim moviePicUrls As List(Of NamedPictureUrl) = SoundtrackPictureManager.GetPictureUrls(SoundtrackPictureManager.GetSoundTrackMovieKey(file))
            If moviePicUrls IsNot Nothing Then picUrls.AddRange(moviePicUrls)
        End If
        ReDim urls(picUrls.Count - 1)
        For i As Integer = 0 To picUrls.Count - 1
            urls(i) = CStr(picUrls(i).Url)
        Next
        Return True
    End Function

#End Region

#Region "Artist Thumb"

    Private Function NowPlaying_GetArtistPictureThumb_Managed() As String
        Dim file As MediaFile = Player.CurrentMedia
        If file Is Nothing OrElse Not file.TagHasValue(TagCode.Artist) Then Return Nothing
        Return Library_GetArtistPictureThumb_Managed(file.GetSearchArtist())
    End Function

#End Region

#Region "Sound Graph/Visualisation"

    ''' <summary>
    ''' When nothing is playing, the buffer is zero-filled and its full length returned, so callers
    ''' always get a filled buffer. Buffers of exactly 4096 entries use the centred spectrum call;
    ''' any other length uses the plain one.
    ''' </summary>
    Private Function NowPlaying_GetSprectrumData(fftData() As Single) As Integer
        If Player.PlayState <> PlayState.Playing Then
            Array.Clear(fftData, 0, fftData.Length)
            Return fftData.Length
        End If
        If fftData.Length <> 4096 Then Return Player.GetSpectrumData(fftData)
        Return Player.GetCenteredSpectrumData(fftData)
    End Function

    Private Function NowPlaying_GetGetSoundGraph(graph() As Single) As Boolean
        Dim file As MediaFile = Player.CurrentMedia
        If file Is Nothing Then Return False
        Return Player.GetSoundGraph(file, graph, Nothing)
    End Function

    ''' <summary>
    ''' Same as `NowPlaying_GetGetSoundGraph`, but also fills a peak array, which that function
    ''' passes as Nothing.
    ''' </summary>
    Private Function NowPlaying_GetGetSoundGraphEx(graph() As Single, peak() As Single) As Boolean
        Dim file As MediaFile = Player.CurrentMedia
        If file Is Nothing Then Return False
        Return Player.GetSoundGraph(file, graph, peak)
    End Function

#End Region

#Region "Now Playing List"

#Region "Now Playing List: Manipulation"

    ''' <summary>
    ''' Any exception raised while invoking the clear gives False.
    ''' </summary>
    Private Function NowPlayingList_Clear() As Boolean
        Try
            MusicBeeApplication.Invoke(New MethodInvoker(Sub() PlayManager.ClearPlaylist()))
            Return True
        Catch
            Return False
        End Try
    End Function


    Private Function NowPlayingList_GetCurrentIndex() As Integer
        Return PlayManager.CurrentIndex
    End Function

    ''' <summary>
    ''' `Integer.MaxValue` is a sentinel that returns the list count instead of an index from
    ''' `PlayManager.GetNextIndex`.
    ''' </summary>
    Private Function NowPlayingList_GetNextIndex(offset As Integer) As Integer
        If offset = Integer.MaxValue Then Return PlayManager.NowPlayingListCount
        Return PlayManager.GetNextIndex(offset)
    End Function

    ''' <summary>
    ''' Out-of-range indices, negative or at least Count, give Nothing, so the callers below turn a
    ''' bad index into Nothing or False.
    ''' </summary>
    Private Function NowPlayingList_GetFile(index As Integer) As MediaFile
        Dim files As List(Of MediaFile) = PlayManager.NowPlayingList
        If index < 0 OrElse index >= files.Count Then Return Nothing
        Return files(index)
    End Function

    Private Function NowPlayingList_GetFileUrl_Managed(index As Integer) As String
        Dim file As MediaFile = NowPlayingList_GetFile(index)
        If file Is Nothing Then Return Nothing
        Return file.Url.ToString()
    End Function

    ''' <summary>
    ''' Field code 78 is answered with the 1-based list position rather than a tag; for example,
    ''' index 4 gives "5".
    ''' </summary>
    Private Function NowPlayingList_GetFileTag_Managed(index As Integer, [field] As Integer) As String
        Dim file As MediaFile = NowPlayingList_GetFile(index)
        If file Is Nothing Then Return Nothing
        If [field] = 78 Then Return (index + 1).ToString()
        Return File_GetTag(file, [field])
    End Function

    ''' <summary>
    ''' Applies the same field-78 rule as `NowPlayingList_GetFileTag_Managed` to each requested
    ''' field. results is sized to match fields.
    ''' </summary>
    Private Function NowPlayingList_GetFileTags_Managed(index As Integer, fields() As Integer, ByRef results() As String) As Boolean
        Dim file As MediaFile = NowPlayingList_GetFile(index)
        If file Is Nothing Then Return False
        ReDim results(fields.Length - 1)
        For i As Integer = 0 To fields.Length - 1
            results(i) = If(fields(i) = 78, (index + 1).ToString(), File_GetTag(file, fields(i)))
        Next
        Return True
    End Function

    Private Function NowPlayingList_IsAnyPriorTracks() As Boolean
        Return PlayManager.IsAnyPriorSongs
    End Function

    Private Function NowPlayingList_IsAnyFollowingTracks() As Boolean
        Return PlayManager.IsAnyFollowingSongs
    End Function

#End Region

#Region "Now Playing List: Query"

    ''' <summary>
    ''' Fills the shared `nowPlayingFiles` snapshot and resets the cursor used by
    ''' `NowPlayingList_QueryGetNextFile_Managed`. An empty query copies the whole now-playing list.
    ''' Text starting with "&lt;" is parsed as a smart playlist. Anything else is a set of
    ''' "field=value" conditions, all applied to the now-playing list.
    ''' </summary>
    Private Function NowPlayingList_QueryFiles(query As String) As Boolean
        Dim conditionField As TagCode
        Try
            nowPlayingFileIndex = -1
            If String.IsNullOrEmpty(query) Then
                nowPlayingFiles = New List(Of MediaFile)(PlayManager.NowPlayingList)
            ElseIf query.StartsWith("<") Then
                Dim parser As New SmartPlaylist()
                parser.Parse(query)
                nowPlayingFiles = FileManager.GetFiles(parser.Query, PlayManager.NowPlayingList())
            Else
                Dim conditionList As New List(Of QueryCondition)()
                ' Conditions are separated by NUL characters, as in "Artist=X" & ChrW(0) &
                ' "Album=Y". Only the first "=" splits a condition, so a value may itself contain
                ' "=". A condition with no "=" or an unknown field name makes the whole query
                ' return False.
                For Each condition As String In query.Split({ChrW(0)})
                    Dim ind As Integer = condition.IndexOf("="c)
                    If ind = -1 OrElse Not Fields.TryParse(condition.Substring(0, ind), conditionField) Then Return False
                    ' Artist, composer and genre conditions are redirected to their people or
                    ' split variants, so a multi-valued tag can match on a single name.
                    If conditionField = TagCode.Artist Then conditionField = TagCode.ArtistPeople
                    If conditionField = TagCode.Composer Then conditionField = TagCode.ComposerPeople
                    If conditionField = TagCode.Genre Then conditionField = TagCode.GenreSplits
                    conditionList.Add(New QueryCondition(conditionField, condition.Substring(ind + 1)))
                Next
                nowPlayingFiles = FileManager.GetFiles(New Query(conditionList), PlayManager.NowPlayingList())
            End If
            Return True
        Catch
            Return False
        End Try
    End Function

    Private Function NowPlayingList_QueryGetNextFile_Unmanaged() As IntPtr
        Return Marshal.StringToHGlobalUni(NowPlayingList_QueryGetNextFile_Managed())
    End Function

    ''' <summary>
    ''' Each call moves the cursor one step. Past the end, the snapshot is set to Nothing and
    ''' Nothing is returned. Later calls then raise a swallowed exception and keep returning Nothing
    ''' until a new query is run.
    ''' </summary>
    Private Function NowPlayingList_QueryGetNextFile_Managed() As String
        Try
            nowPlayingFileIndex += 1
            If nowPlayingFileIndex >= nowPlayingFiles.Count Then
                nowPlayingFiles = Nothing
            Else
                Return nowPlayingFiles(nowPlayingFileIndex).Url.ToString()
            End If
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs the query and copies every matching URL at once, then discards the snapshot, so a
    ''' following cursor call returns Nothing. On failure files is left as it was.
    ''' </summary>
    Private Function NowPlayingList_QueryFilesEx_Managed(query As String, ByRef files() As String) As Boolean
        Dim success As Boolean = NowPlayingList_QueryFiles(query)
        If success Then
            ReDim files(nowPlayingFiles.Count - 1)
            For i As Integer = 0 To files.Length - 1
                files(i) = CStr(nowPlayingFiles(i).Url)
            Next
        End If
        nowPlayingFiles = Nothing
        Return success
    End Function

    Private Function NowPlayingList_QueryGetAllFiles_Unmanaged() As IntPtr
        Return Marshal.StringToHGlobalUni(NowPlayingList_QueryGetAllFiles_Managed())
    End Function

    ''' <summary>
    ''' Every URL is followed by a NUL character, including the last; for example, two files give
    ''' "a" &amp; Chr(0) &amp; "b" &amp; Chr(0). The snapshot is discarded afterwards. With no
    ''' snapshot present, the swallowed exception gives Nothing.
    ''' </summary>
    Private Function NowPlayingList_QueryGetAllFiles_Managed() As String
        Try
            Dim builder As New StringBuilder(65536)
            For i As Integer = 0 To nowPlayingFiles.Count - 1
                builder.Append(nowPlayingFiles(i).Url.ToString())
                builder.Append(Chr(0))
            Next
            nowPlayingFiles = Nothing
            Return builder.ToString()
        Catch
        End Try
        Return Nothing
    End Function

#End Region

#Region "Now Playing List: Playback"

    ''' <summary>
    ''' Plays the first now-playing entry whose URL matches the parsed URL. If none matches, it
    ''' loads the file and plays it directly. The lambda captures `file` and `index` by reference,
    ''' so whatever they hold when `Invoke` runs chooses the branch. An empty URL or any exception
    ''' gives False.
    ''' </summary>
    Private Function NowPlayingList_PlayNow(fileUrl As String) As Boolean
        Try
            If Not String.IsNullOrEmpty(fileUrl) Then
                Dim file As MediaFile = Nothing
                Dim index As Integer
                Dim invoker As New MethodInvoker(
                    Sub()
                        If file Is Nothing Then
                            PlayManager.PlayNow(index)
                        Else
                            PlayManager.PlayNow(file, True, False)
                        End If
                    End Sub)
                fileUrl = GetParsedUrlString(fileUrl)
                Dim files As List(Of MediaFile) = PlayManager.NowPlayingList()
                For i As Integer = 0 To files.Count - 1
                    If files(i).Url = fileUrl Then
                        index = i
                        MusicBeeApplication.Invoke(invoker)
                        Return True
                    End If
                Next
                file = FileManager.GetFile(CType(fileUrl, Url))
                MusicBeeApplication.Invoke(invoker)
                Return True
            End If
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Wraps the single URL in a one-element array for the batch function.
    ''' </summary>
    Private Function NowPlayingList_QueueNext(fileUrl As String) As Boolean
        Return NowPlayingList_QueueFilesNext_Managed({fileUrl})
    End Function

    ''' <summary>
    ''' Resolves every URL before the one `Invoke` call, so the files are queued together. A failure
    ''' while resolving any of them queues nothing and returns False.
    ''' </summary>
    Private Function NowPlayingList_QueueFilesNext_Managed(urls() As String) As Boolean
        Try
            Dim files As New List(Of MediaFile)
            For Each fileUrl As String In urls
                files.Add(FileManager.GetFile(CType(GetParsedUrlString(fileUrl), Url)))
            Next
            MusicBeeApplication.Invoke(New MethodInvoker(Sub() PlayManager.QueueNext(files)))
            Return True
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Wraps the single URL in a one-element array for the batch function.
    ''' </summary>
    Private Function NowPlayingList_QueueLast(fileUrl As String) As Boolean
        Return NowPlayingList_QueueFilesLast_Managed({fileUrl})
    End Function

    Private Function NowPlayingList_QueueFilesLast_Managed(urls() As String) As Boolean
        Try
            Dim files As New List(Of MediaFile)
            For Each fileUrl As String In urls
                files.Add(FileManager.GetFile(CType(GetParsedUrlString(fileUrl), Url)))
            Next
            MusicBeeApplication.Invoke(New MethodInvoker(Sub() PlayManager.QueueLast(files)))
            Return True
        Catch
        End Try
        Return False
    End Function

    Private Function NowPlayingList_PlayLibraryShuffled() As Boolean
        Try
            MusicBeeApplication.Invoke(New MethodInvoker(Sub() MusicBeeApplication.Commands.Invoke(ApplicationCommand.PlaybackPlayAllShuffled, Nothing, Nothing)))
            Return True
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Unlike the other list changes, this has no Try block, so an exception from `Invoke` reaches
    ''' the caller instead of becoming False.
    ''' </summary>
    Private Function NowPlayingList_MoveFiles(fromIndices() As Integer, toIndex As Integer) As Boolean
        MusicBeeApplication.Invoke(New MethodInvoker(Sub() PlayManager.MoveTracks(fromIndices, toIndex)))
        Return True
    End Function

    Private Function NowPlayingList_RemoveAt(index As Integer) As Boolean
        Try
            MusicBeeApplication.Invoke(New MethodInvoker(Sub() PlayManager.RemoveAt(index)))
            Return True
        Catch
            Return False
        End Try
    End Function

#End Region

#End Region

#Region "Auto Playlist"

    ''' <summary>
    ''' Snapshots the library playlists and resets the cursor.
    ''' `Playlist_QueryGetNextPlaylist_Managed` consumes the snapshot the same way the now-playing
    ''' file cursor does.
    ''' </summary>
    Private Function Playlist_QueryPlaylists() As Boolean
        Try
            playlistsIndex = -1
            playlists = New List(Of PlaylistInfo)(Library.Playlists.GetPlaylists())
            Return True
        Catch
            Return False
        End Try
    End Function

    Private Function Playlist_QueryGetNextPlaylist_Unmanaged() As IntPtr
        Return Marshal.StringToHGlobalUni(Playlist_QueryGetNextPlaylist_Managed())
    End Function

    Private Function Playlist_QueryGetNextPlaylist_Managed() As String
        Try
            playlistsIndex += 1
            If playlistsIndex >= playlists.Count Then
                playlists = Nothing
            Else
                Return CStr(playlists(playlistsIndex).Url)
            End If
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' A playlist outside the library's playlist root is named by its file name without extension.
    ''' Inside the root, the name is the string the URL indexer yields for the root, with everything
    ''' from its last dot removed; for example, "Rock\Fav.m3u" becomes "Rock\Fav". A name with no
    ''' dot is returned whole.
    ''' </summary>
    Private Function Playlist_GetName_Managed(playlistUrl As String) As String
        Dim location As New Url(playlistUrl)
        If location.IsEmpty Then Return Nothing
        If Not location.FolderPath.IsChildOf(Library.Playlists.RootFolderPath) Then Return location.FilenameWithoutExtension
        Dim name As String = location(Library.Playlists.RootFolderPath)
        Dim ind As Integer = name.LastIndexOf("."c)
        Return If(ind < 0, name, name.Substring(0, ind))
    End Function

    ''' <summary>
    ''' An empty URL, a playlist that is not found, or any exception gives `PlaylistFormat.Unknown`.
    ''' </summary>
    Private Function Playlist_GetType(playlistUrl As String) As PlaylistFormat
        Try
            If Not String.IsNullOrEmpty(playlistUrl) Then
                Dim playlist As PlaylistInfo = Library.Playlists.GetPlaylist(CType(playlistUrl, Url))
                If playlist IsNot Nothing Then Return playlist.Format
            End If
        Catch
        End Try
        Return PlaylistFormat.Unknown
    End Function

#End Region

End Class
