' Forwards host requests to a loaded plugin, either through reflected methods invoked on
' _lockObject when _isLooping is set, or otherwise through delegate fields such as
' _seekController, _bitrateTracker and _channelMap. Many calls are gated by CacheEnabled, which
' Initialise sets and ReleaseResources and Uninstall clear, so after teardown those calls return
' False, Nothing or an empty value instead of reaching the plugin. Initialise has to run first: it
' enables the gate, then either fetches provider names or, for DSP plugins, records their names in
' the DSP settings. Provider names are cached in _pathList, which GetProviders fills and
' RegisterProviders, UnregisterProviders and RetrieveLyrics read. The storage calls also require
' _sourceInfo to be SourceInfo.Storage.
Imports System.IO
Imports System.Runtime.InteropServices
Imports MusicBee.Media

Partial Friend NotInheritable Class PluginHost2

    Public Event NotificationReceived As AqgStringEvent

    ''' <summary>
    ''' Lets the plugin persist its settings. Any exception from the plugin is logged and never
    ''' reaches the caller.
    ''' </summary>
    Public Sub SaveSettings()
        Try
            If _isLooping Then
                If _reflectedMethod01 IsNot Nothing Then
                    _reflectedMethod01.Invoke(_lockObject, Nothing)
                End If
            ElseIf _seekController IsNot Nothing Then
                _seekController.Invoke()
            End If
        Catch ex As Exception
            ErrorLog.WriteExceptionToLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Notifies the plugin that it is closing, then cleans up on the host side. The plugin call is
    ''' in its own Try with an empty Catch, so a failing plugin cannot stop the temporary file from
    ''' being deleted or the tag reader from being unregistered.
    ''' </summary>
    Public Sub Close(ByVal reason As EventName)
        Try
            If _isLooping Then
                If _reflectedMethod02 IsNot Nothing Then
                    _reflectedMethod02.Invoke(_lockObject, New Object() {reason})
                    ' On MusicBeeClosing the reflected close method is dropped, so a later Close
                    ' only does the host-side cleanup and does not notify the plugin a second
                    ' time.
                    If reason = EventName.MusicBeeClosing Then
                        _reflectedMethod02 = Nothing
                    End If
                End If
            ElseIf _bufferPool IsNot Nothing Then
                _bufferPool.Invoke(reason)
            End If
        Catch ex As Exception
        End Try
        ' _nextTrack is only deleted when it holds a path.
        If Not _nextTrack.IsEmpty() Then
            FileServices.FileServices.FileService.DeleteFile(_nextTrack, True)
        End If
        ' The tag reader is unregistered only when the user disables the plugin. Other close
        ' reasons keep its registration.
        If reason = EventName.UserDisabled AndAlso _tagReader IsNot Nothing Then
            StatusReporter.Unregister(_tagReader)
        End If
    End Sub

    ''' <summary>
    ''' Starts the plugin and stores the handler in _mixer. CacheEnabled is set first because
    ''' GetProviders returns nothing while it is False. Startup events are queued in a fixed order:
    ''' PluginStartup before the per-kind setup and MusicBeeStarted after it.
    ''' </summary>
    Public Sub Initialise(ByVal handler As ShowHandler)
        CacheEnabled = True
        ' A plugin file ending in \mb_ProcessBar.dll forces the theme from Compact back to Normal.
        ' Any other file name or theme mode is left as it is.
        If _currentTrack.GetRaw().EndsWith("\mb_ProcessBar.dll", StringComparison.OrdinalIgnoreCase) AndAlso AppEnvironment.ThemeMode = ThemeModeKind.Compact Then
            AppEnvironment.ThemeMode = ThemeModeKind.Normal
        End If
        _mixer = handler
        QueueEvent(FileEvent.PluginStartup, Nothing)
        Select Case _sourceInfo
            ' For retrieval plugins, each provider name goes into _warnings and is registered with
            ' ProviderEntry. If GetProviders returned Nothing, this loop would throw.
            Case SourceInfo.LyricsRetrieval, SourceInfo.ArtworkRetrieval, SourceInfo.TagRetrieval, SourceInfo.TagOrArtworkRetrieval
                _warnings = New List(Of String)
                For Each providerName As String In GetProviders()
                    _warnings.Add(providerName)
                    ProviderEntry.RegisterProviderName(providerName)
                Next
            Case SourceInfo.Dsp
                ' Blocks until ShutdownEvent is signalled and the plugin registry is loaded. Only
                ' then does it ask the plugin for its DSP names.
                Program.ShutdownEvent.WaitOne()
                PluginRegistry.EnsureLoaded()
                Dim names As String() = DirectCast(_reflectedMethod11.Invoke(_lockObject, Nothing), String())
                For nameIndex As Integer = 0 To names.Length - 1
                    Dim name As String = names(nameIndex)
                    PluginRegistry.RegisterPlugin(name, Me)
                    Dim found As Boolean = False
                    ' Compares names without regard to case. For example, a stored "Reverb"
                    ' matches a plugin name "REVERB", so no second entry is added.
                    For stateIndex As Integer = AppSettings.AudioProcessingSettings.DspStates.Count - 1 To 0 Step -1
                        If String.Compare(AppSettings.AudioProcessingSettings.DspStates(stateIndex).Name, name, StringComparison.OrdinalIgnoreCase) = 0 Then
                            found = True
                            Exit For
                        End If
                    Next
                    If Not found Then
                        ' A DSP name not yet in the settings is added with its flag False. Names
                        ' already present keep their saved flag.
                        AppSettings.AudioProcessingSettings.DspStates.Add(New FlaggedName(name, False))
                    End If
                Next
        End Select
        QueueEvent(FileEvent.MusicBeeStarted, Nothing)
    End Sub

    ''' <summary>
    ''' Undoes the host-side wiring. If _isDisposed is set, it is cleared and every player and queue
    ''' handler is removed; the player-state handler is only removed when _reflectedMethod10 exists.
    ''' Afterwards the worker thread, the wake signal, pending work and the native module are
    ''' released.
    ''' </summary>
    Public Sub ReleaseResources()
        Try
            If _isDisposed Then
                _isDisposed = False
                If _reflectedMethod10 IsNot Nothing Then
                    ' Each removal passes a new delegate built from the same method on this
                    ' instance.
                    PlaybackService.RemovePlayerStateHandler(New PlaybackService.PlayerStateHandler(AddressOf SetState))
                End If
                NowPlayingQueue.RemoveScrobbledHandler(New NowPlayingQueue.ScrobbledHandler(AddressOf RaiseTrackChanging))
                NowPlayingQueue.RemoveTrackSelectedHandler(New NowPlayingQueue.TrackSelectedHandler(AddressOf RaiseTrackChanged))
                NowPlayingQueue.RemoveTrackPlayedHandler(New NowPlayingQueue.TrackPlayedHandler(AddressOf RaiseTrackChanged))
                NowPlayingQueue.RemovePlayStateHandler(New NowPlayingQueue.PlayStateHandler(AddressOf RaisePlayStateChanged))
                NowPlayingQueue.AutoDj.RemoveAutoDjStarted(New NowPlayingQueue.AutoDj.AutoDjStartedHandler(AddressOf RaiseAutoDjStarted))
                NowPlayingQueue.AutoDj.RemoveAutoDjStopped(New NowPlayingQueue.AutoDj.AutoDjStoppedHandler(AddressOf RaiseAutoDjStopped))
                PlaybackService.RemoveMuteChangedHandler(New PlaybackService.MuteChangedHandler(AddressOf RaiseVolumeMuteChanged))
                PlaybackService.RemoveVolumeChangedHandler(New PlaybackService.VolumeChangedHandler(AddressOf RaiseVolumeLevelChanged))
                NowPlayingQueue.RemoveProgressHandler(New NowPlayingQueue.ProgressHandler(AddressOf RaiseNowPlayingListChanged))
                NowPlayingQueue.RemoveListChangedHandler(New NowPlayingQueue.ListChangedHandler(AddressOf RaisePlayingTracksQueueChanged))
                NowPlayingQueue.RemoveQueueChangedHandler(New NowPlayingQueue.QueueChangedHandler(AddressOf RaisePlayingTracksQueueChanged))
                NowPlayingQueue.RemoveQueueEndHandler(New NowPlayingQueue.QueueEndHandler(AddressOf RaiseNowPlayingListEnded))
            End If
            If _isSeekable Then
                DownloadManager.RemoveStateChangedHandler(New DownloadManager.DownloadStateHandler(AddressOf RaiseDownloadCompleted))
            End If
            ' The thread is only aborted while it is still running.
            If _workerThread.IsAlive Then
                _workerThread.Abort()
            End If
            _wakeSignal.Dispose()
            FlushPending()
            ' The handle is reset to IntPtr.Zero after it is freed, so a second call does not free
            ' the module again.
            If _streamHandle <> IntPtr.Zero Then
                FileServices.FreeModule(_streamHandle)
                _streamHandle = IntPtr.Zero
            End If
        Catch ex As Exception
        Finally
            ' Runs on success and on failure alike. Once it has run, every CacheEnabled-gated call
            ' returns its default value.
            CacheEnabled = False
        End Try
    End Sub

    ''' <summary>
    ''' Runs the plugin's uninstall hook, releases resources and deletes the plugin file
    ''' (_currentTrack). CacheEnabled is cleared before anything else, so gated calls stop reaching
    ''' the plugin during removal. Failures in the hook are shown as startup errors, and removal
    ''' still goes on.
    ''' </summary>
    Public Sub Uninstall()
        Try
            CacheEnabled = False
            If _isLooping Then
                If _reflectedMethod07 IsNot Nothing Then
                    Try
                        _reflectedMethod07.Invoke(_lockObject, Nothing)
                    Catch ex As Exception
                        ErrorLog.ShowStartupError(ex, Nothing)
                    End Try
                End If
            ElseIf _dspChain IsNot Nothing Then
                Try
                    _dspChain.Invoke()
                Catch ex As Exception
                    ErrorLog.ShowStartupError(ex, Nothing)
                End Try
            End If
            ReleaseResources()
            FileServices.FileServices.FileService.DeleteFile(_currentTrack, True)
        Catch ex As Exception
            ErrorLog.ShowStartupError(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the plugin to show its configuration in the given panel. If the plugin has no configure
    ''' entry, or declines while _trackIndex is 0, an information box is shown instead.
    ''' </summary>
    Public Sub Configure(ByVal panelHandle As IntPtr)
        Try
            Dim showAbout As Boolean
            If _isLooping Then
                If _reflectedMethod04 Is Nothing Then
                    showAbout = True
                Else
                    ' A False return from the plugin means it did not handle configuration. The
                    ' status fields are then refreshed when the status method exists.
                    showAbout = Not DirectCast(_reflectedMethod04.Invoke(_lockObject, New Object() {panelHandle}), Boolean) AndAlso _trackIndex = 0
                    If _reflectedMethod27 IsNot Nothing Then
                        RefreshStatus()
                    End If
                End If
            ElseIf _gainControl Is Nothing Then
                showAbout = True
            Else
                ' For the delegate path, a return of 0 plays the role of False in the reflected
                ' path.
                showAbout = _gainControl.Invoke(panelHandle) = 0 AndAlso _trackIndex = 0
            End If
            If showAbout Then
                ' Builds the box text from the file path, an optional "  (title)" suffix, an
                ' optional album line and _displayName. For example, a path P with title T and an
                ' empty album gives "P  (T)", a newline, then the display name.
                MessageDialog.ShowInformation(_filePath & If(String.IsNullOrEmpty(_title), "", "  (" & _title & ")") & Environment.NewLine & If(String.IsNullOrEmpty(_album), "", _album & Environment.NewLine) & _displayName)
            End If
        Catch ex As Exception
            ErrorLog.ShowStartupError(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Removes this plugin's providers from the lyrics, metadata or artwork provider lists that
    ''' match _sourceInfo. GetProviders is called only to fill _pathList. If CacheEnabled is False
    ''' and the list was never fetched, _pathList stays Nothing and nothing is removed.
    ''' </summary>
    Public Sub UnregisterProviders()
        Dim provider As ArtworkSourceKind
        If _sourceInfo = SourceInfo.LyricsRetrieval OrElse _sourceInfo = SourceInfo.ArtworkRetrieval OrElse _sourceInfo = SourceInfo.TagRetrieval OrElse _sourceInfo = SourceInfo.TagOrArtworkRetrieval Then
            GetProviders()
            If _pathList IsNot Nothing Then
                For Each providerName As String In _pathList
                    provider = ProviderEntry.ParseProvider(providerName)
                    Select Case _sourceInfo
                        Case SourceInfo.LyricsRetrieval
                            TagSettings.LyricsSettings.LyricsProviders.Remove(provider)
                        Case SourceInfo.TagRetrieval
                            TagSettings.TagWriteSettings.MetadataProviders.Remove(provider)
                        Case SourceInfo.ArtworkRetrieval
                            TagSettings.ArtworkSettings.Providers.Remove(provider)
                        ' A plugin that supplies both tags and artwork is removed from both lists.
                        Case SourceInfo.TagOrArtworkRetrieval
                            TagSettings.ArtworkSettings.Providers.Remove(provider)
                            TagSettings.TagWriteSettings.MetadataProviders.Remove(provider)
                    End Select
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds the plugin's providers to the list that matches _sourceInfo. The Contains checks keep
    ''' repeated calls from creating duplicate entries.
    ''' </summary>
    Public Sub RegisterProviders()
        Dim provider As ArtworkSourceKind
        If _sourceInfo = SourceInfo.LyricsRetrieval OrElse _sourceInfo = SourceInfo.ArtworkRetrieval OrElse _sourceInfo = SourceInfo.TagRetrieval OrElse _sourceInfo = SourceInfo.TagOrArtworkRetrieval Then
            For Each providerName As String In GetProviders()
                provider = ProviderEntry.ParseProvider(providerName)
                Select Case _sourceInfo
                    Case SourceInfo.LyricsRetrieval
                        If Not TagSettings.LyricsSettings.LyricsProviders.Contains(provider) Then
                            TagSettings.LyricsSettings.LyricsProviders.Add(provider)
                        End If
                    Case SourceInfo.TagRetrieval
                        If Not TagSettings.TagWriteSettings.MetadataProviders.Contains(provider) Then
                            TagSettings.TagWriteSettings.MetadataProviders.Add(provider)
                        End If
                    Case SourceInfo.ArtworkRetrieval
                        If Not TagSettings.ArtworkSettings.Providers.Contains(provider) Then
                            TagSettings.ArtworkSettings.Providers.Add(provider)
                        End If
                    Case SourceInfo.TagOrArtworkRetrieval
                        If Not TagSettings.TagWriteSettings.MetadataProviders.Contains(provider) Then
                            TagSettings.TagWriteSettings.MetadataProviders.Add(provider)
                        End If
                        If Not TagSettings.ArtworkSettings.Providers.Contains(provider) Then
                            TagSettings.ArtworkSettings.Providers.Add(provider)
                        End If
                End Select
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when the plugin exposes no panel method.
    ''' </summary>
    Public Function CreatePanel(ByVal bounds As Rectangle, ByVal panelName As String) As Control
        If _reflectedMethod05 IsNot Nothing Then
            Return DirectCast(_reflectedMethod05.Invoke(_lockObject, New Object() {bounds, panelName}), Control)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Any exception while the panel closes is swallowed.
    ''' </summary>
    Public Sub ClosePanel()
        If _reflectedMethod06 IsNot Nothing Then
            Try
                _reflectedMethod06.Invoke(_lockObject, Nothing)
            Catch ex As Exception
            End Try
        End If
    End Sub

    Public Function GetTagReaderImage() As Bitmap
        If _tagReader IsNot Nothing Then
            Return _tagReader.GetBitmap()
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Passes the single file path as a one-element string array. Returns False when the method is
    ''' missing or CacheEnabled is off.
    ''' </summary>
    Public Function SendFile(ByVal file As MediaFile) As Boolean
        If _reflectedMethod20 Is Nothing OrElse Not CacheEnabled Then
            Return False
        End If
        Return DirectCast(_reflectedMethod20.Invoke(_lockObject, New Object() {New String() {file.Path.ToString()}}), Boolean)
    End Function

    Public Function GetCommands() As String()
        If CacheEnabled AndAlso _reflectedMethod24 IsNot Nothing Then
            Return DirectCast(_reflectedMethod24.Invoke(_lockObject, Nothing), String())
        End If
        ' Returns an empty array, not Nothing, so callers can loop over the result without a null
        ' check.
        Return New String(-1) {}
    End Function

    Public Sub RefreshCommands()
        If _reflectedMethod25 IsNot Nothing Then
            _reflectedMethod25.Invoke(_lockObject, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the plugin accepts the command, after the status fields have been
    ''' refreshed.
    ''' </summary>
    Public Function ExecuteCommand(ByVal command As String) As Boolean
        If CacheEnabled AndAlso DirectCast(_reflectedMethod26.Invoke(_lockObject, New Object() {command}), Boolean) Then
            RefreshStatus()
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Expects at least four integers from the plugin. A nonzero first value sets _isCancelled; the
    ''' next three are copied to the counters in order.
    ''' </summary>
    Public Sub RefreshStatus()
        Dim status As Integer() = DirectCast(_reflectedMethod27.Invoke(_lockObject, Nothing), Integer())
        _isCancelled = status(0) <> 0
        _bufferedCount = status(1)
        _frameCount = status(2)
        _retryCount = status(3)
    End Sub

    Public Function SetFileValue(ByVal file As FilePath2, ByVal value As Integer) As Boolean
        If CacheEnabled Then
            Return DirectCast(_reflectedMethod28.Invoke(_lockObject, New Object() {file.ToString(), value}), Boolean)
        End If
        Return False
    End Function

    Public Function CheckFile(ByVal file As FilePath2) As Boolean
        If CacheEnabled Then
            Return DirectCast(_reflectedMethod29.Invoke(_lockObject, New Object() {file.ToString()}), Boolean)
        End If
        Return False
    End Function

    ''' <summary>
    ''' The plugin's integer position becomes a PlaybackTime. While CacheEnabled is off, zero is
    ''' returned.
    ''' </summary>
    Public Function GetPosition() As PlaybackTime
        If CacheEnabled Then
            Return New PlaybackTime(DirectCast(_reflectedMethod30.Invoke(_lockObject, Nothing), Integer))
        End If
        Return PlaybackTime.Zero()
    End Function

    Public Sub SetPosition(ByVal position As Integer)
        If CacheEnabled Then
            _reflectedMethod31.Invoke(_lockObject, New Object() {position})
        End If
    End Sub

    ''' <summary>
    ''' Fetches provider names once and caches them in _pathList. Later calls return the cached
    ''' array without asking the plugin again. Outside the four retrieval kinds, or while
    ''' CacheEnabled is off, it returns whatever _pathList already holds, which may be Nothing.
    ''' </summary>
    Public Function GetProviders() As String()
        If CacheEnabled Then
            If _sourceInfo = SourceInfo.LyricsRetrieval OrElse _sourceInfo = SourceInfo.ArtworkRetrieval OrElse _sourceInfo = SourceInfo.TagRetrieval OrElse _sourceInfo = SourceInfo.TagOrArtworkRetrieval Then
                If _pathList Is Nothing Then
                    Try
                        If _isLooping Then
                            If _reflectedMethod32 IsNot Nothing Then
                                _pathList = DirectCast(_reflectedMethod32.Invoke(_lockObject, Nothing), String())
                            End If
                        ElseIf _bitrateTracker IsNot Nothing Then
                            Dim pointer As IntPtr = _bitrateTracker.Invoke()
                            Dim names As New List(Of String)
                            ' Native provider names arrive as a pointer walk, and the loop runs
                            ' until the string pointer read from the array is zero. Any exception
                            ' leaves _pathList as Nothing, so a later call tries again.
                            Do While pointer <> IntPtr.Zero AndAlso Marshal.ReadIntPtr(pointer) <> IntPtr.Zero
                                names.Add(Marshal.PtrToStringUni(Marshal.ReadIntPtr(pointer)))
                                ' Steps to the next slot by the size of one pointer, so the walk
                                ' works for both 32-bit and 64-bit processes.
                                pointer = New IntPtr(pointer.ToInt64() + IntPtr.Size)
                            Loop
                            _pathList = names.ToArray()
                        End If
                    Catch ex As Exception
                    End Try
                End If
            End If
        End If
        Return _pathList
    End Function

    ''' <summary>
    ''' Only queries the plugin when provider is one of its cached names. A missing _pathList makes
    ''' Array.IndexOf throw, and the empty Catch turns that, like any other failure, into a Nothing
    ''' result.
    ''' </summary>
    Public Function RetrieveLyrics(ByVal file As FilePath2, ByVal artist As String, ByVal album As String, ByVal title As String, ByVal provider As String) As String
        Try
            If Array.IndexOf(_pathList, provider) >= 0 Then
                If _isLooping Then
                    Return DirectCast(_reflectedMethod35.Invoke(_lockObject, New Object() {file.ToString(), artist, title, album, True, provider}), String)
                End If
                ' The native result is read as a UTF-16 string from the returned pointer.
                Return Marshal.PtrToStringUni(_decoderState.Invoke(file.ToString(), artist, title, album, True, provider))
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing when the gate is off, the method is missing, the plugin returns no array or
    ''' the call throws.
    ''' </summary>
    Public Function SearchFiles(ByVal query As String, ByVal includeAll As Boolean) As List(Of FilePath2)
        If CacheEnabled AndAlso _reflectedMethod33 IsNot Nothing Then
            Try
                Dim files As String() = DirectCast(_reflectedMethod33.Invoke(_lockObject, New Object() {query, includeAll}), String())
                If files IsNot Nothing Then
                    Return DragDropUtil.ToFilePaths(files)
                End If
            Catch ex As Exception
            End Try
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' An empty string is passed as the first argument, so the lookup relies on artist and album
    ''' only. Any failure returns Nothing.
    ''' </summary>
    Public Function RetrieveArtwork(ByVal artist As String, ByVal album As String, ByVal provider As String) As FilePath2
        Try
            If _isLooping Then
                Return New FilePath2(DirectCast(_reflectedMethod34.Invoke(_lockObject, New Object() {"", artist, album, provider}), String))
            End If
            Return New FilePath2(Marshal.PtrToStringUni(_channelMap.Invoke("", artist, album, provider)))
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Public Function GetLookupValues(ByVal includeAll As Boolean) As String()
        If _reflectedMethod38 Is Nothing Then
            Return Nothing
        End If
        Return DirectCast(_reflectedMethod38.Invoke(_lockObject, New Object() {includeAll}), String())
    End Function

    ''' <summary>
    ''' Each album arrives as an array of tag pairs. FileTempId goes to FileId, other codes go into
    ''' Tags, and each result is marked "Loaded" under the parsed provider. It returns Nothing when
    ''' the method is missing or returns nothing, and an empty list when no albums come back.
    ''' </summary>
    Public Function SearchAlbums(ByVal artist As String, ByVal album As String, ByVal title As String, ByVal minimumSize As Integer, ByVal maximumSize As Integer, ByVal provider As String) As List(Of ArtSearchService.AlbumSearchResult)
        Dim tags As KeyValuePair(Of Byte, String)()
        Dim result As ArtSearchService.AlbumSearchResult
        If _reflectedMethod36 IsNot Nothing Then
            Dim albums As KeyValuePair(Of Byte, String)()() = DirectCast(_reflectedMethod36.Invoke(_lockObject, New Object() {artist, album, title, minimumSize, maximumSize, provider}), KeyValuePair(Of Byte, String)()())
            If albums IsNot Nothing Then
                Dim results As New List(Of ArtSearchService.AlbumSearchResult)
                For albumIndex As Integer = 0 To albums.Length - 1
                    tags = albums(albumIndex)
                    result = New ArtSearchService.AlbumSearchResult() With {.Provider = ProviderEntry.ParseProvider(provider)}
                    For tagIndex As Integer = 0 To tags.Length - 1
                        Dim code As TagCode = CType(tags(tagIndex).Key, TagCode)
                        If code = TagCode.FileTempId Then
                            result.FileId = tags(tagIndex).Value
                        Else
                            result.Tags(code) = tags(tagIndex).Value
                        End If
                    Next
                    result.Status = "Loaded"
                    results.Add(result)
                Next
                Return results
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds an album from one flat tag array. Per-track lists arrive as single values split on
    ''' the null character (New Char(0) {} is a one-element array holding Chr(0)). The track at
    ''' index i takes its title, artist and duration from index i of those lists.
    ''' </summary>
    Public Function GetAlbumTracks(ByVal albumId As String, ByVal provider As String) As TrackEntry2
        Dim track As TrackEntry
        Dim albumEntry As TrackEntry2
        Dim code As Byte
        Dim parts As String()
        Dim trackNumbers As String()
        Dim tags As KeyValuePair(Of Byte, String)()
        Dim artists As String() = Nothing, titles As String() = Nothing, durations As String() = Nothing
        If _reflectedMethod37 IsNot Nothing Then
            tags = DirectCast(_reflectedMethod37.Invoke(_lockObject, New Object() {albumId, provider}), KeyValuePair(Of Byte, String)())
            albumEntry = New TrackEntry2()
            trackNumbers = Nothing
            ' Each numeric key is copied into the matching album field or split into a per-track
            ' list. Keys with no case are ignored.
            For tagIndex As Integer = 0 To tags.Length - 1
                Dim tag As KeyValuePair(Of Byte, String) = tags(tagIndex)
                code = tag.Key
                Select Case code
                    Case 31
                        albumEntry.Artist = tag.Value
                    Case 30
                        albumEntry.Title = tag.Value
                    Case 88
                        albumEntry.Album = tag.Value
                    Case 73
                        albumEntry.Genre = tag.Value
                    Case 59
                        albumEntry.Comment = tag.Value
                    Case 83
                        albumEntry.Notes = tag.Value
                    Case 86
                        trackNumbers = tag.Value.Split(New Char(0) {})
                    Case 52
                        Integer.TryParse(tag.Value, albumEntry.TrackNumber)
                    Case 54
                        Integer.TryParse(tag.Value, albumEntry.DiscNumber)
                    Case 32
                        artists = tag.Value.Split(New Char(0) {})
                    Case 65
                        titles = tag.Value.Split(New Char(0) {})
                    Case 16
                        durations = tag.Value.Split(New Char(0) {})
                End Select
            Next
            For trackIndex As Integer = 0 To titles.Length - 1
                track = New TrackEntry() With {.Title = titles(trackIndex).Trim()}
                ' An empty per-track artist falls back to the album artist.
                If String.IsNullOrEmpty(artists(trackIndex)) Then
                    track.Artist = albumEntry.Artist
                Else
                    track.Artist = artists(trackIndex).Trim()
                End If
                Duration.TryParse(durations(trackIndex), track.Duration)
                ' Without track numbers, tracks are numbered 1, 2, 3 in list order.
                If trackNumbers Is Nothing Then
                    track.TrackNumber = trackIndex + 1
                    track.SetTagValue(TagCode.TrackNo, track.TrackNumber.ToString())
                Else
                    ' An entry such as "2-5" gives disc 2 and track 5, and the album's DiscNumber
                    ' is raised to 2 if it was lower. An entry such as "7" gives track 7 and
                    ' leaves the disc unset.
                    parts = trackNumbers(trackIndex).Split(New Char() {"-"c})
                    If parts.Length = 1 Then
                        track.SetTagValue(TagCode.TrackNo, parts(0))
                        Integer.TryParse(parts(0), track.TrackNumber)
                    Else
                        track.SetTagValue(TagCode.DiscNo, parts(0))
                        If Integer.TryParse(parts(0), track.DiscNumber) AndAlso track.DiscNumber > albumEntry.DiscNumber Then
                            albumEntry.DiscNumber = track.DiscNumber
                        End If
                        track.SetTagValue(TagCode.TrackNo, parts(1))
                        Integer.TryParse(parts(1), track.TrackNumber)
                    End If
                End If
                albumEntry.Entries.Add(track)
            Next
            Return albumEntry
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns True when the plugin call completes. A thrown exception, or CacheEnabled being off,
    ''' gives False.
    ''' </summary>
    Public Function RemoveFile(ByVal file As FilePath2) As Boolean
        If CacheEnabled Then
            Try
                _reflectedMethod23.Invoke(_lockObject, New Object() {file.ToString()})
                Return True
            Catch ex As Exception
            End Try
        End If
        Return False
    End Function

    ''' <summary>
    ''' QueryText, LookupText, TranslateText, IsSupported and SetOption call the plugin even while
    ''' CacheEnabled is off.
    ''' </summary>
    Public Function QueryText(ByVal text As String) As String
        Return DirectCast(_reflectedMethod12.Invoke(_lockObject, New Object() {text}), String)
    End Function

    Public Function LookupText(ByVal text As String) As String
        Return DirectCast(_reflectedMethod13.Invoke(_lockObject, New Object() {text}), String)
    End Function

    Public Function TranslateText(ByVal text As String) As String
        Return DirectCast(_reflectedMethod14.Invoke(_lockObject, New Object() {text}), String)
    End Function

    Public Function CanHandle(ByVal url As String) As Boolean
        If CacheEnabled Then
            Return DirectCast(_reflectedMethod15.Invoke(_lockObject, New Object() {url}), Boolean)
        End If
        Return False
    End Function

    Public Function IsSupported(ByVal url As String) As Boolean
        Return DirectCast(_reflectedMethod16.Invoke(_lockObject, New Object() {url}), Boolean)
    End Function

    Public Function OpenLocation(ByVal url As String) As Boolean
        If CacheEnabled Then
            Return DirectCast(_reflectedMethod17.Invoke(_lockObject, New Object() {url}), Boolean)
        End If
        Return False
    End Function

    Public Function PlayRange(ByVal url As String, ByVal startPosition As Integer, ByVal endPosition As Integer) As Boolean
        If CacheEnabled Then
            Return DirectCast(_reflectedMethod18.Invoke(_lockObject, New Object() {url, startPosition, endPosition}), Boolean)
        End If
        Return False
    End Function

    Public Function SetOption(ByVal name As String, ByVal value As Integer) As Boolean
        Return DirectCast(_reflectedMethod19.Invoke(_lockObject, New Object() {name, value}), Boolean)
    End Function

    Public Sub RefreshStorage()
        ' The storage calls below need both CacheEnabled and a Storage source. Otherwise they
        ' return False or Nothing, or do nothing.
        If CacheEnabled AndAlso _sourceInfo = SourceInfo.Storage Then
            _reflectedMethod46.Invoke(_lockObject, Nothing)
        End If
    End Sub

    Public Function IsStorageReady() As Boolean
        If CacheEnabled AndAlso _sourceInfo = SourceInfo.Storage Then
            Return DirectCast(_reflectedMethod47.Invoke(_lockObject, Nothing), Boolean)
        End If
        Return False
    End Function

    Public Function GetStorageIcon() As Bitmap
        If CacheEnabled AndAlso _sourceInfo = SourceInfo.Storage Then
            Return DirectCast(_reflectedMethod48.Invoke(_lockObject, Nothing), Bitmap)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Gated on _resultKind and the method being present rather than on _sourceInfo.
    ''' </summary>
    Public Function IsStorageAvailable() As Boolean
        If CacheEnabled AndAlso _resultKind IsNot Nothing AndAlso _reflectedMethod45 IsNot Nothing Then
            Return DirectCast(_reflectedMethod45.Invoke(_lockObject, Nothing), Boolean)
        End If
        Return False
    End Function

    Public Function FolderExists(ByVal folder As FolderPath) As Boolean
        If CacheEnabled AndAlso _sourceInfo = SourceInfo.Storage Then
            Return DirectCast(_reflectedMethod49.Invoke(_lockObject, New Object() {folder.ToString()}), Boolean)
        End If
        Return False
    End Function

    Public Function GetFolders(ByVal folder As FolderPath) As String()
        If CacheEnabled AndAlso _sourceInfo = SourceInfo.Storage Then
            Return DirectCast(_reflectedMethod50.Invoke(_lockObject, New Object() {folder.ToString()}), String())
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the richer method when it exists, passing the media kind as an integer and True only
    ''' when the AllDirectories bit is set in options. Otherwise it falls back to a folder-only
    ''' call.
    ''' </summary>
    Public Function GetFiles(ByVal kind As MediaKind, ByVal folder As FolderPath, ByVal options As FileServices.SearchOption) As KeyValuePair(Of Byte, String)()()
        If CacheEnabled AndAlso _sourceInfo = SourceInfo.Storage Then
            If _reflectedMethod52 Is Nothing Then
                Return DirectCast(_reflectedMethod51.Invoke(_lockObject, New Object() {folder.ToString()}), KeyValuePair(Of Byte, String)()())
            End If
            Return DirectCast(_reflectedMethod52.Invoke(_lockObject, New Object() {CInt(kind), folder.ToString(), (options And FileServices.SearchOption.AllDirectories) <> 0}), KeyValuePair(Of Byte, String)()())
        End If
        Return Nothing
    End Function

    Public Function FileExists(ByVal file As FilePath2) As Boolean
        If CacheEnabled AndAlso _sourceInfo = SourceInfo.Storage Then
            Return DirectCast(_reflectedMethod53.Invoke(_lockObject, New Object() {file.ToString()}), Boolean)
        End If
        Return False
    End Function

    Public Function GetFileTags(ByVal file As FilePath2) As KeyValuePair(Of Byte, String)()
        If CacheEnabled AndAlso _sourceInfo = SourceInfo.Storage Then
            Return DirectCast(_reflectedMethod54.Invoke(_lockObject, New Object() {file.ToString()}), KeyValuePair(Of Byte, String)())
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The plugin's byte array is wrapped in a ByteBuffer.
    ''' </summary>
    Public Function GetFileArtwork(ByVal file As FilePath2) As ByteBuffer
        If CacheEnabled AndAlso _sourceInfo = SourceInfo.Storage Then
            Return New ByteBuffer(DirectCast(_reflectedMethod55.Invoke(_lockObject, New Object() {file.ToString()}), Byte()))
        End If
        Return Nothing
    End Function

    Public Sub RefreshFolder(ByVal folder As FolderPath)
        If CacheEnabled AndAlso _sourceInfo = SourceInfo.Storage Then
            _reflectedMethod56.Invoke(_lockObject, New Object() {folder.ToString()})
        End If
    End Sub

    Public Sub NotifyFileChanged(ByVal file As FilePath2)
        If CacheEnabled AndAlso _sourceInfo = SourceInfo.Storage Then
            _reflectedMethod57.Invoke(_lockObject, New Object() {file.ToString()})
        End If
    End Sub

    ''' <summary>
    ''' The second argument is always False here.
    ''' </summary>
    Public Sub NotifyFileRemoved(ByVal file As FilePath2)
        If CacheEnabled AndAlso _sourceInfo = SourceInfo.Storage Then
            _reflectedMethod58.Invoke(_lockObject, New Object() {file.ToString(), False})
        End If
    End Sub

    Public Function GetPlaylists() As KeyValuePair(Of String, String)()
        If CacheEnabled AndAlso _sourceInfo = SourceInfo.Storage Then
            Return DirectCast(_reflectedMethod59.Invoke(_lockObject, Nothing), KeyValuePair(Of String, String)())
        End If
        Return Nothing
    End Function

    Public Function GetPlaylistFiles(ByVal playlist As FilePath2) As KeyValuePair(Of Byte, String)()()
        If CacheEnabled AndAlso _sourceInfo = SourceInfo.Storage Then
            Return DirectCast(_reflectedMethod60.Invoke(_lockObject, New Object() {playlist.ToString()}), KeyValuePair(Of Byte, String)()())
        End If
        Return Nothing
    End Function

    Public Function GetStream(ByVal url As String) As Stream
        If CacheEnabled AndAlso _sourceInfo = SourceInfo.Storage Then
            Return DirectCast(_reflectedMethod61.Invoke(_lockObject, New Object() {url.ToString()}), Stream)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the plugin's Long array as is, or Nothing when the gate is off or the method is
    ''' missing.
    ''' </summary>
    Public Function GetStorageCapacity() As Long()
        If CacheEnabled AndAlso _reflectedMethod40 IsNot Nothing Then
            Return DirectCast(_reflectedMethod40.Invoke(_lockObject, Nothing), Long())
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Not gated by CacheEnabled, so values are passed on even after ReleaseResources or Uninstall.
    ''' </summary>
    Public Sub SetStorageValues(ByVal fields As String(), ByVal values As Object())
        If _sourceInfo = SourceInfo.Storage AndAlso _reflectedMethod41 IsNot Nothing Then
            _reflectedMethod41.Invoke(_lockObject, New Object() {fields, values})
        End If
    End Sub

End Class
