' Watches for track changes while two lyrics plugins are both active and, for each playable track
' that could have lyrics, starts a low-priority background thread that polls for them. The thread
' looks for .lrc or .txt files, first at the default location and then in a configured search
' path, and for lyrics tags in .mp3 files. Once lyrics turn up, it invokes the subscribed handlers
' with the track on the UI thread. The handler list and the current fetch thread are shared static
' state. CheckPluginsAndSubscribe must run before any fetching happens, and UnsubscribeAndStop
' undoes it.
Imports System.Threading
Imports MusicBee.Media

Friend NotInheritable Class LyricsAutoFetcher

    Public Delegate Sub TrackAction(ByVal track As MediaFile)

    ''' <summary>
    ''' Multicast list of subscribers told when lyrics are found; it is Nothing when empty and only
    ''' changes through the compare-and-swap loops below.
    ''' </summary>
    Private Shared _trackFetched As TrackAction
    ''' <summary>
    ''' Cached answer of IsHelperPluginInstalled, meaningful only once _helperChecked is True.
    ''' </summary>
    Private Shared _helperInstalled As Boolean
    Private Shared _helperChecked As Boolean = False
    Private Shared _fetchThread As Thread = Nothing

    Public Shared Sub AddTrackHandler(ByVal handler As TrackAction)
        Dim current As TrackAction = _trackFetched
        Dim expected As TrackAction
        ' Builds a combined delegate from a snapshot and publishes it only if _trackFetched still
        ' holds that snapshot; otherwise CompareExchange returns the newer value and the loop
        ' retries with it, so concurrent adds and removes are not lost. Adding the same handler
        ' twice lists it twice.
        Do
            expected = current
            Dim combined As TrackAction = CType([Delegate].Combine(expected, handler), TrackAction)
            current = Interlocked.CompareExchange(Of TrackAction)(_trackFetched, combined, expected)
        Loop While current IsNot expected
    End Sub

    Public Shared Sub RemoveTrackHandler(ByVal handler As TrackAction)
        Dim current As TrackAction = _trackFetched
        Dim expected As TrackAction
        ' Same retry loop; Delegate.Remove drops the last occurrence, leaves the list unchanged if
        ' the handler is absent, and yields Nothing when the last handler goes.
        Do
            expected = current
            Dim remaining As TrackAction = CType([Delegate].Remove(expected, handler), TrackAction)
            current = Interlocked.CompareExchange(Of TrackAction)(_trackFetched, remaining, expected)
        Loop While current IsNot expected
    End Sub

    Public Shared Sub CheckPluginsAndSubscribe()
        Dim minilyrics_plugin As Boolean = False
        Dim minilyrics_helper_plugin As Boolean = False
        ' File names are lowered on both sides, so the match ignores case.
        For Each pluginInfo As PluginHost2 In PluginManager._activePlugins
            Select Case pluginInfo._currentTrack.GetFileName().ToLowerInvariant
                Case "MB_MiniLyrics.dll".ToLowerInvariant
                    minilyrics_plugin = True
                Case "mb_MiniLyricsHelper.dll".ToLowerInvariant
                    minilyrics_helper_plugin = True
            End Select
        Next
        ' Subscribes only when both the plugin and its helper are active.
        If minilyrics_helper_plugin Then
            If minilyrics_plugin Then
                PlaybackService.AddTrackChangedHandler(New PlaybackService.TrackChangedHandler(AddressOf MiniLyrics_TrackChanged))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removal works with a fresh delegate because delegates compare equal by target and method.
    ''' </summary>
    Public Shared Sub UnsubscribeAndStop()
        'Plugin MiniLyrics support
        PlaybackService.RemoveTrackChangedHandler(New PlaybackService.TrackChangedHandler(AddressOf MiniLyrics_TrackChanged))
        ' Aborts any fetch still polling.
        If _fetchThread IsNot Nothing AndAlso _fetchThread.IsAlive Then _fetchThread.Abort()
    End Sub

    Public Shared Function IsHelperPluginInstalled() As Boolean
        ' Plugin folders are scanned only on the first call; later calls return the cached result.
        If Not _helperChecked Then
            For Each pluginFolder As FolderPath In AppEnvironment.GetFolders("Plugins")
                If FileServices.FileServices.FileService.FileExists(TempFiles.ResolveFile(pluginFolder, "mb_MiniLyricsHelper.dll")) Then
                    _helperInstalled = True
                    Exit For
                End If
            Next
            _helperChecked = True
        End If
        Return _helperInstalled
    End Function

    Private Shared Sub MiniLyrics_TrackChanged(ByVal args As MediaFile)
        If Not args.IsPlayable() Then
            Return
        End If
        ' A fetch is started only if a search can succeed: downloaded files, or embedded tags on a
        ' file whose extension is .mp3 in any case.
        If (PluginSettings.MiniLyricsSettings.SearchDownloaded OrElse (PluginSettings.MiniLyricsSettings.SearchEmbedded AndAlso String.Compare(args.Path.GetExtension(), ".mp3", StringComparison.OrdinalIgnoreCase) = 0)) Then
            ' Aborts the previous poll, so a fetch never outlives the next qualifying track
            ' change.
            If _fetchThread IsNot Nothing AndAlso _fetchThread.IsAlive Then _fetchThread.Abort()
            _fetchThread = New Thread(New ParameterizedThreadStart(AddressOf MiniLyrics_TrackChanged_Thread)) With {.IsBackground = True, .Priority = ThreadPriority.Lowest}
            _fetchThread.Start(args)
        End If
    End Sub

    Private Shared Sub MiniLyrics_TrackChanged_Thread(ByVal args As Object)
        Try
            Dim track As MediaFile = DirectCast(args, MediaFile)
            Thread.Sleep(500)
            Dim fetched As Boolean = False
            ' Attempt counter, running 1 to 10.
            Dim i As Integer = 1
            While True
                Try
                    If PluginSettings.MiniLyricsSettings.SearchDownloaded Then
                        Dim sldb As FilePath2 = LyricsService.GetLyricsFilePath(track, ".lrc", False)
                        Dim ldb As FilePath2 = LyricsService.GetLyricsFilePath(track, ".txt", False)
                        If FileServices.FileServices.FileService.FileExists(sldb) OrElse FileServices.FileServices.FileService.FileExists(ldb) Then
                            fetched = True
                            Exit While
                        ElseIf Not PluginSettings.MiniLyricsSettings.SearchPath.IsEmpty() Then
                            sldb = LyricsService.GetLyricsFilePath(track, ".lrc", True)
                            ldb = LyricsService.GetLyricsFilePath(track, ".txt", True)
                            If FileServices.FileServices.FileService.FileExists(sldb) OrElse FileServices.FileServices.FileService.FileExists(ldb) Then
                                fetched = True
                                Exit While
                            End If
                        End If
                    End If
                    ' With downloaded-file search on, tags are read only on even attempts (2, 4, …
                    ' 10); with it off, on every attempt.
                    If (i Mod 2 = 0) OrElse Not PluginSettings.MiniLyricsSettings.SearchDownloaded Then
                        If PluginSettings.MiniLyricsSettings.SearchEmbedded AndAlso String.Compare(track.Path.GetExtension(), ".mp3", StringComparison.OrdinalIgnoreCase) = 0 Then
                            ' Reopens the file to read its current tags instead of the library's
                            ' copy.
                            Dim f As New MediaFile(track.Path)
                            If f.HasTagValue(TagCode.Lyrics) OrElse f.HasTagValue(TagCode.SynchronisedLyrics) Then
                                track.DateModified = f.DateModified
                                Dim ulyrics As Boolean = False
                                Dim slyrics As Boolean = f.HasTagValue(TagCode.SynchronisedLyrics)
                                ' LRC-formatted text in the plain lyrics tag counts as
                                ' synchronised; other text counts as unsynchronised.
                                If LrcParser.IsLrc(f.GetTagValue(TagCode.Lyrics)) Then
                                    slyrics = True
                                ElseIf f.HasTagValue(TagCode.Lyrics) Then
                                    ulyrics = True
                                End If
                                track.SetLyricsFlags(ulyrics, slyrics)
                                TrackLibrary.SaveMetadata(track)
                                fetched = True
                                Exit While
                            End If
                        End If
                    End If
                    ' The wait shrinks by 50 ms per attempt, from 950 ms after attempt 1 to 500 ms
                    ' after attempt 10. That is 7250 ms in total, plus the initial 500 ms.
                    Thread.Sleep(1000 - i * 50)
                Catch
                    ' A failed attempt waits the same interval and tries again.
                    Thread.Sleep(1000 - i * 50)
                End Try
                i = i + 1
                If i > 10 Then
                    Exit While
                End If
            End While
            If fetched Then
                ' Handlers run on the UI thread against a single snapshot of the list.
                Program.InvokeOnUi(New MethodInvoker(Sub()
                                                         Dim handlers As TrackAction = _trackFetched
                                                         If handlers IsNot Nothing Then
                                                             handlers.Invoke(track)
                                                         End If
                                                     End Sub))
            End If
        Catch
        End Try
    End Sub
End Class
