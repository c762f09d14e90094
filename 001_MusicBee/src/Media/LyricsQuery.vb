' Fetches lyrics by querying all configured providers at once on background threads while still
' honouring their priority order. GetLyrics cleans the title, starts one RetrieveLyrics thread per
' host with a packed argument array, and waits on per-host ManualResetEvents. Each worker stores
' an accepted result in the shared lyrics array, marks its slot in done and signals its event. The
' first host in list order that has lyrics wins once no earlier host is still running, and later
' hosts are aborted.
Imports System.Threading
Imports MusicBee.Settings

Namespace Media
Partial Friend Class WebServices
    Public Class LyricsQuery

        ''' <summary>
        ''' Callback for plugin providers, whose host values are 1000 and above. While it is
        ''' Nothing, those hosts yield no lyrics.
        ''' </summary>
        Public Shared GetLyricsPlugin As GetLyricsDelegate

        ' -------------------------------------------------------------------------------------------------------------
        ' GetLyrics
        ' -------------------------------------------------------------------------------------------------------------

        Public Shared Function GetLyrics([file] As MediaFile) As LyricsInformation
            Return GetLyrics([file], Nothing)
        End Function

        Public Shared Function GetLyrics([file] As MediaFile, hosts As List(Of WebHost)) As LyricsInformation
            ' A Nothing host list means the provider list from the lyrics settings, in that order.
            If hosts Is Nothing Then hosts = TaggingSettings.Lyrics.Providers
            Dim artistName As String = [file].GetSearchArtist()

            Dim trackTitle As String = [file](TagCode.Title)
            ' Only the last bracketed group is removed, and only if a closing bracket follows it.
            ' Example: 'Song (Live) [Remix]' becomes 'Song (Live)'.
            Dim lastIndex As Integer = trackTitle.LastIndexOfAny({"("c, "["c})
            If lastIndex <> -1 Then
                Dim endIndex As Integer = trackTitle.IndexOfAny({")"c, "]"c}, lastIndex + 1)
                If endIndex <> -1 Then
                    trackTitle = String.Concat(trackTitle.Substring(0, lastIndex), trackTitle.Substring(endIndex + 1)).TrimEnd()
                End If
            End If

            Dim albumName As String = [file](TagCode.Album)

            ' An empty host list returns Nothing before any thread or event is created.
            If hosts.Count = 0 Then Return Nothing
            Dim threads As Thread() = New Thread(hosts.Count - 1) {}
            Dim events As ManualResetEvent() = New ManualResetEvent(hosts.Count - 1) {}
            Dim lyrics As LyricsInformation() = New LyricsInformation(hosts.Count - 1) {}
            Dim done As Boolean() = New Boolean(hosts.Count - 1) {}

            Try
                For i As Integer = 0 To hosts.Count - 1
                    events(i) = New ManualResetEvent(False)

                    Dim t As New Thread(AddressOf RetrieveLyrics)
                    threads(i) = t
                    t.IsBackground = True
                    t.Priority = ThreadPriority.Lowest
                    ' The array's order must match the unpacking in RetrieveLyrics. done and
                    ' lyrics are passed as the same array objects, so workers report back through
                    ' them.
                    t.Start(New Object() {i, hosts(i), artistName, trackTitle, albumName, events(i), done, lyrics})
                Next

                Dim waitEvents As ManualResetEvent() = events
                ' ManualResetEvents stay signalled. After each wake-up the wait set is rebuilt
                ' from hosts still running, otherwise WaitAny would keep returning at once.
                While True
                    WaitHandle.WaitAny(waitEvents)
                    Dim pendingEvents As New List(Of ManualResetEvent)()

                    ' Hosts are scanned in priority order. A host with lyrics aborts every later
                    ' running host. It is returned only if no earlier host is still pending;
                    ' otherwise the loop waits for those earlier hosts first.
                    For i As Integer = 0 To hosts.Count - 1
                        If lyrics(i) IsNot Nothing Then
                            For j As Integer = i + 1 To hosts.Count - 1
                                If Not done(j) Then
                                    done(j) = True
                                    threads(j).Abort()
                                End If
                            Next

                            If pendingEvents.Count > 0 Then Exit For
                            Return lyrics(i)
                        ElseIf Not done(i) OrElse lyrics(i) IsNot Nothing Then
                            pendingEvents.Add(events(i))
                        End If
                    Next

                    ' With no host pending and none holding lyrics, every provider has finished
                    ' without a result, so the method falls through to return Nothing.
                    If pendingEvents.Count = 0 Then Exit While
                    waitEvents = pendingEvents.ToArray()
                End While

            Finally
                ' Runs on every exit path, including the Return inside the loop: it aborts threads
                ' not yet done and disposes every event.
                For i As Integer = 0 To hosts.Count - 1
                    If threads(i) IsNot Nothing AndAlso Not done(i) Then threads(i).Abort()
                    If events(i) IsNot Nothing Then events(i).Dispose()
                Next
            End Try

            Return Nothing
        End Function

        Private Shared Sub RetrieveLyrics(state As Object)
            ' Worker for one host. It unpacks the arguments, calls that host's API, and reports
            ' through the shared arrays and its event.
            Dim arguments = DirectCast(state, Object())
            Dim index As Integer = DirectCast(arguments(0), Integer)
            Dim host As WebHost = DirectCast(arguments(1), WebHost)
            Dim artistName As String = DirectCast(arguments(2), String)
            Dim trackTitle As String = DirectCast(arguments(3), String)
            Dim albumName As String = DirectCast(arguments(4), String)
            Dim completedEvent As ManualResetEvent = DirectCast(arguments(5), ManualResetEvent)
            Dim done As Boolean() = DirectCast(arguments(6), Boolean())
            Dim lyrics As LyricsInformation() = DirectCast(arguments(7), LyricsInformation())

            Try
                Dim result As LyricsInformation = Nothing

                Select Case host
                    Case WebHost.GraceNote
                        result = GraceNoteWebApi.GetLyrics(artistName, trackTitle)
                    Case WebHost.LyricWiki
                        result = LyricWikiApi.GetLyrics(artistName, trackTitle)
                    Case WebHost.ChartLyrics
                        result = ChartLyricsApi.GetLyrics(artistName, trackTitle)
                    Case WebHost.LoloLyrics
                        result = LoloLyricsApi.GetLyrics(artistName, trackTitle)
                    Case Is >= 1000
                        If GetLyricsPlugin IsNot Nothing Then
                            Dim text As String = GetLyricsPlugin(artistName, albumName, trackTitle, MetadataProvider.ToString(host))
                            If Not String.IsNullOrEmpty(text) Then result = New LyricsInformation(WebHost.Plugin, text)
                        End If
                End Select

                ' A result must have more than five pieces when split on line feeds. Example: text
                ' with four line feeds splits into five pieces and is rejected.
                If result IsNot Nothing AndAlso result.Text IsNot Nothing AndAlso result.Text.Split(New Char() {ChrW(10)}).Length > 5 Then lyrics(index) = result
            Catch ex As ThreadAbortException
                ' An aborted thread clears its event reference, so the Finally block marks it done
                ' without signalling.
                completedEvent = Nothing
            Catch
            Finally
                Try
                    ' done is set before the event is signalled, so the waiting loop sees this
                    ' slot finished when it wakes.
                    done(index) = True
                    If completedEvent IsNot Nothing Then completedEvent.[Set]()
                Catch
                End Try
            End Try
        End Sub

    End Class
End Class
End Namespace
