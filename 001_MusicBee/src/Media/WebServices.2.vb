' Fetches concert listings for a location page by page and caches them in a binary file. Also
' routes CD lookups, artist-picture, album-artwork and soundtrack-picture requests to the web host
' chosen by the caller or by settings. Several queries start one background thread per host. Each
' thread writes into its own slot of a shared array or into its own list, and the caller joins or
' waits on the threads and picks results in a fixed host order. Artwork candidates are tried in
' provider order, and Last.fm image data is cleaned before use. Errors from a single host are
' caught and become empty results rather than failures.
Imports MusicBee.Net
Imports System.IO
Imports System.Threading
Imports System.Xml


Namespace Media
Partial Class WebServices

    Partial Public Class Concerts

        Partial Private Class SongKickWebApi

            ''' <summary>
            ''' Pages through the event listing for the location, 50 per page, and builds one
            ''' ConcertEvent per event element while reporting progress per page. It then rewrites
            ''' the cache file from the full list and returns the list. It returns Nothing if a
            ''' rebuild abort is signalled while parsing.
            ''' </summary>
            Public Shared Function GetEvents(ByVal location As String) As List(Of ConcertEvent)
                ' Holds the billing of the most recent performance element. It is declared outside
                ' the event loop, so each artist element takes the billing of the performance read
                ' just before it.
                Dim isHeadline As Boolean
                Dim session As New HttpSession(30000)
                Dim result As New List(Of ConcertEvent)
                Dim currentPage As Integer = 1
                Dim numTotalEvents As Integer
                Dim numCurrentPage As Integer
                ' Stays 0 until the first resultsPage element yields a valid totalEntries; while
                ' it is 0, the Do loop fetches only the first page.
                Dim numValidatedPages As Integer

                Do
                    Dim xmlText As String = session.RequestXml("http://api.songkick.com/api/3.0/events.xml?location=sk:" & location & "&page=" & currentPage & "&per_page=50&apikey=YOUR_SONGKICK_API_KEY")
                    Using reader As New XmlTextReader(xmlText, XmlNodeType.Document, Nothing)
                        reader.WhitespaceHandling = WhitespaceHandling.None
                        'Parser's loop
                        While reader.Read
                            ' Checked on every node, so an abort stops mid-page, returns Nothing
                            ' and leaves the existing cache file untouched.
                            If abortCacheRebuild Then Return Nothing
                            If reader.NodeType = XmlNodeType.Element Then
                                If String.Compare(reader.Name, "resultsPage", StringComparison.OrdinalIgnoreCase) = 0 Then
                                    ' The page count is computed once, from the first page; later
                                    ' resultsPage elements only advance the counter.
                                    If numValidatedPages = 0 Then
                                        ' If totalEntries is missing or not a number, parsing of
                                        ' this page stops. Because the page count stays 0, no
                                        ' further pages are requested.
                                        If Not Integer.TryParse(reader.GetAttribute("totalEntries"), numTotalEvents) Then
                                            Exit While
                                        End If
                                        ' Ceiling division by the page size. 120 entries gives 1 +
                                        ' 119 \ 50 = 3 pages and 100 gives 2. 0 gives 1 + (-1) \
                                        ' 50 = 1, because \ truncates toward zero.
                                        numValidatedPages = 1 + (numTotalEvents - 1) \ 50
                                    End If
                                    ' Counts the resultsPage elements seen, so progress reads 1 of
                                    ' 3, 2 of 3 and so on, together with the events collected so
                                    ' far.
                                    numCurrentPage += 1
                                    OnProgressChanged(numCurrentPage, numValidatedPages, result)
                                ElseIf String.Compare(reader.Name, "event", StringComparison.OrdinalIgnoreCase) = 0 Then
                                    Dim conc As New ConcertEvent
                                    conc.Name = reader.GetAttribute("displayName")
                                    conc.WebsiteUrl = New Url(reader.GetAttribute("uri"))
                                    conc.Type = reader.GetAttribute("type")
                                    ' The venue fields default to the unknown text and are
                                    ' overwritten only if the event has venue or metroArea
                                    ' elements.
                                    conc.Venue.Name = Localisation.UnknownValue
                                    conc.Venue.Location = Localisation.UnknownValue
                                    ' ReadSubtree confines the inner loop to this event's
                                    ' descendants. Once it is disposed, the outer reader sits at
                                    ' the end of the event and carries on with the next sibling.
                                    Using subreader As XmlReader = reader.ReadSubtree
                                        While subreader.Read
                                            If subreader.NodeType = XmlNodeType.Element Then
                                                If String.Compare(subreader.Name, "venue", StringComparison.OrdinalIgnoreCase) = 0 Then
                                                    conc.Venue.Name = subreader.GetAttribute("displayName")
                                                    conc.Venue.WebsiteUrl = subreader.GetAttribute("uri")
                                                ElseIf String.Compare(subreader.Name, "metroArea", StringComparison.OrdinalIgnoreCase) = 0 Then
                                                    conc.Venue.Location = subreader.GetAttribute("displayName")
                                                ElseIf String.Compare(subreader.Name, "start", StringComparison.OrdinalIgnoreCase) = 0 Then
                                                    ' On a missing or unparseable date, TryParse leaves
                                                    ' conc.Date at Date.MinValue.
                                                    Date.TryParse(subreader.GetAttribute("date"), conc.Date)
                                                ElseIf String.Compare(subreader.Name, "performance", StringComparison.OrdinalIgnoreCase) = 0 Then
                                                    isHeadline = String.Compare(subreader.GetAttribute("billing"), "Headline", StringComparison.OrdinalIgnoreCase) = 0
                                                ElseIf String.Compare(subreader.Name, "artist", StringComparison.OrdinalIgnoreCase) = 0 Then
                                                    Dim perf As New ConcertPerformance
                                                    perf.ArtistName = subreader.GetAttribute("displayName")
                                                    perf.IsHeadlineBilling = isHeadline
                                                    perf.WebsiteUrl = New Url(subreader.GetAttribute("uri"))
                                                    ' Relative artist links, those starting with "/",
                                                    ' are made absolute by prefixing the site's host.
                                                    If Not perf.WebsiteUrl.IsEmpty AndAlso perf.WebsiteUrl.Location.StartsWith("/") Then
                                                        perf.WebsiteUrl.Location = "http://www.songkick.com" & perf.WebsiteUrl.Location
                                                    End If
                                                    conc.Performances.Add(perf)
                                                End If
                                            End If
                                        End While
                                    End Using
                                    result.Add(conc)
                                End If
                            End If
                        End While
                    End Using
                    ' The loop condition is checked after the increment. With 3 pages, pages 1, 2
                    ' and 3 are fetched; with a count of 0, only page 1 is.
                    currentPage += 1
                Loop While currentPage <= numValidatedPages

                'Rebuild content
                Dim cachedFileUrl As Url = GetCacheUrl()
                ' The new cache is written to a side file with sharing denied, so the existing
                ' cache stays intact until the write has finished.
                Using fs As FileStream = Win32.NativeIO.File.OpenWriteStream(cachedFileUrl & ".tmp", FileMode.Create, FileAccess.Write, FileShare.None, 4096, False)
                    Using bw As New BinaryWriter(fs)
                        ' The layout is version, then event count. Each event follows as name,
                        ' type, URL, date, venue name, venue location, venue URL and performance
                        ' count. Each performance follows as artist, headline flag and URL. Any
                        ' reader of the cache must follow this exact order.
                        bw.Write(1) 'Version
                        bw.Write(result.Count)
                        For Each concertEvent As ConcertEvent In result
                            bw.Write(concertEvent.Name)
                            bw.Write(concertEvent.Type)
                            bw.Write(concertEvent.WebsiteUrl.ToString)
                            ' ToBinary keeps the Date's Kind along with its ticks, so the value
                            ' round-trips through Date.FromBinary.
                            bw.Write(concertEvent.Date.ToBinary)
                            bw.Write(concertEvent.Venue.Name)
                            bw.Write(concertEvent.Venue.Location)
                            bw.Write(concertEvent.Venue.WebsiteUrl.ToString)
                            bw.Write(concertEvent.Performances.Count)
                            For Each perf As ConcertPerformance In concertEvent.Performances
                                bw.Write(perf.ArtistName)
                                bw.Write(perf.IsHeadlineBilling)
                                bw.Write(perf.WebsiteUrl.ToString)
                            Next
                        Next
                    End Using
                End Using
                ' Replaces the old cache with the new file. Any failure here is swallowed, and the
                ' fetched list is still returned.
                Try
                    If Win32.NativeIO.File.Exists(cachedFileUrl) Then StorageManager.DeleteFile(cachedFileUrl, True, True)
                    MassStorage.MoveFile(cachedFileUrl & ".tmp", cachedFileUrl)
                Catch
                End Try

                Return result
            End Function

        End Class

        ''' <summary>
        ''' The parameters match the call in GetEvents: pages seen so far, total pages, and the
        ''' events gathered so far.
        ''' </summary>
        Public Delegate Sub ProgressChangedEventHandler(ByVal index As Integer, ByVal total As Integer, ByVal events As List(Of ConcertEvent))

    End Class

    ''' <summary>
    ''' One event as parsed by GetEvents. Venue is a structure held by value in this field, so its
    ''' members are assigned in place.
    ''' </summary>
    Public Class ConcertEvent
        Public Name As String
        Public WebsiteUrl As Url
        Public Venue As ConcertVenue
        Public Type As String
        Public [Date] As Date
        ''' <summary>
        ''' Created together with the object, so parsers can add performances without a null check.
        ''' </summary>
        Public Performances As New List(Of ConcertPerformance)
    End Class

    Public Structure ConcertVenue
        Public Name As String
        Public Location As String
        ''' <summary>
        ''' Not filled in by GetEvents, but ToString relies on it.
        ''' </summary>
        Public Country As String
        Public WebsiteUrl As Url

        Public Sub New(ByVal location As String, ByVal name As String, ByVal country As String)
            Me.Location = location
            Me.Name = name
            Me.Country = country
        End Sub

        ''' <summary>
        ''' Strips the trailing country from Name, which is expected to end in the country text
        ''' preceded by a separator. With Name "Leeds, UK" and Country "UK", index 9 - 2 - 2 = 5
        ''' holds the comma, so "Leeds" is returned. With "Leeds UK", index 4 is not a comma, so 8 -
        ''' 2 - 1 = 5 characters are kept, again "Leeds".
        ''' </summary>
        Public Overrides Function ToString() As String
            If Me.Name(Me.Name.Length - Me.Country.Length - 2) = ","c Then Return Me.Name.Substring(0, Me.Name.Length - Me.Country.Length - 2)
            Return Me.Name.Substring(0, Me.Name.Length - Me.Country.Length - 1)
        End Function
    End Structure

    Public Class CdTrackDataQuery

        ''' <summary>
        ''' Hosts other than FreeDb and GraceNote, including any new WebHost value, fall through to
        ''' MusicBrainz.
        ''' </summary>
        Public Shared Function QueryMatchingDiscs(ByVal host As WebHost, ByVal discId As String) As List(Of WebServices.RequestResponse)
            Select Case host
                Case WebHost.FreeDb : Return WebServices.FreeDbWebApi.QueryMatchingDiscs(discId)
                Case WebHost.GraceNote : Return WebServices.GraceNoteWebApi.QueryMatchingReleases(discId)
                Case Else : Return WebServices.MusicBrainzWebApi.QueryMatchingReleases(discId)
            End Select
        End Function

        ''' <summary>
        ''' Routes by the host stored in the response, so details come from the same service whose
        ''' query produced it.
        ''' </summary>
        Public Shared Function RetrieveDiscInformation(ByVal cookie As WebServices.RequestResponse) As AlbumInformation
            Select Case cookie.Host
                Case WebHost.FreeDb : Return WebServices.FreeDbWebApi.RetrieveDiscInformation(cookie)
                Case WebHost.GraceNote : Return WebServices.GraceNoteWebApi.GetReleaseInformation(cookie)
                Case Else : Return WebServices.MusicBrainzWebApi.GetReleaseInformation(cookie)
            End Select
        End Function

    End Class

    Public Class ArtistProfileQuery

        Private Shared ReadOnly rand As New Random

        Public Shared Function GetArtistBiography(ByVal artistName As String, ByVal loadFlags As ArtistProfileAttributes) As ItemMetadata
            Return LastFmWebApi.GetArtistBiography(artistName, loadFlags)
        End Function
        Public Shared Function GetArtistPictureUrls(ByVal artistName As String, ByVal page As Integer) As Url()
            Return LastFmWebApi.GetArtistPictureUrls(artistName, page, Nothing)
        End Function

        ''' <summary>
        ''' Hosts without a picture source yield an empty array rather than Nothing.
        ''' </summary>
        Public Shared Function GetArtistPictureUrls(ByVal host As WebHost, ByVal artistName As String) As Url()
            Select Case host
                Case WebHost.LastFm : Return WebServices.LastFmWebApi.GetArtistPictureUrls(artistName, 1, New System.Drawing.Size(350, 500))
                Case WebHost.Flickr : Return WebServices.FlickrApi.GetArtistPictureUrls(artistName, 50)
                Case WebHost.FanArt : Return WebServices.FanArtWebApi.GetArtistPictureUrls(artistName)
                Case Else : Return New Url() {}
            End Select
        End Function

        ''' <summary>
        ''' Races the FanArt and Last.fm thumbnail lookups on background threads. The first FanArt
        ''' URL that downloads is returned at once, while a Last.fm URL is used only after every
        ''' other source has finished. Returns a default pair when nothing could be downloaded.
        ''' </summary>
        Public Shared Function GetArtistThumbPicture(ByVal artistName As String, Optional ByVal sourceFile As MediaFile = Nothing) As KeyValuePair(Of WebHost, BufferedData)
            ' The slot of Last.fm in hosts, which marks the fallback source.
            Const lastfmIndex As Integer = 1
            Dim hosts As WebHost() = {WebHost.FanArt, WebHost.LastFm}
            Dim threads(1) As Thread
            Dim pictureUrls(1) As Url
            ' Each worker sets its event when done. A ManualResetEvent stays signalled, which is
            ' why finished slots are dropped from the wait set below.
            Dim eventHandles(1) As ManualResetEvent
            Dim scanned(1) As Boolean
            Try
                Dim waitHandles As ManualResetEvent()
                For i As Integer = 0 To hosts.Length - 1
                    eventHandles(i) = New ManualResetEvent(False)
                    scanned(i) = False
                    threads(i) = New Thread(AddressOf GetArtistThumbPictureUrl)
                    threads(i).Priority = ThreadPriority.Lowest
                    threads(i).IsBackground = True
                    ' The worker gets the shared scanned and pictureUrls arrays plus its own index
                    ' and event, and writes only to its own slot.
                    threads(i).Start(New Object() {hosts(i), artistName, sourceFile, i, eventHandles(i), scanned, pictureUrls})
                Next
                waitHandles = eventHandles
                Do
                    ' Wakes when any remaining worker finishes, then rescans every slot.
                    WaitHandle.WaitAny(waitHandles)
                    Dim remainingHandles As New List(Of ManualResetEvent)
                    For i As Integer = 0 To pictureUrls.Length - 1
                        If Not pictureUrls(i).IsEmpty AndAlso i <> lastfmIndex Then
                            Try
                                ' Returning here runs the Finally block, which aborts the other
                                ' worker.
                                Return New KeyValuePair(Of WebHost, BufferedData)(hosts(i), DownloadManager.DownloadData(pictureUrls(i)))
                            Catch
                                ' A failed download skips the wait-set check. That slot is
                                ' therefore not waited on, and its download is tried again on the
                                ' next pass.
                                Continue For
                            End Try
                        End If
                        ' A finished slot with no URL, or the Last.fm slot once finished, needs no
                        ' more waiting; unfinished slots stay in the wait set.
                        If scanned(i) AndAlso (pictureUrls(i).IsEmpty OrElse i = lastfmIndex) Then Continue For
                        remainingHandles.Add(eventHandles(i))
                    Next
                    ' Every source has finished without a usable non-Last.fm download, so the code
                    ' falls back to Last.fm.
                    If remainingHandles.Count = 0 Then Exit Do
                    waitHandles = remainingHandles.ToArray
                Loop
            Finally
                For i As Integer = 0 To hosts.Length - 1
                    ' Stops a worker that is still running, for example after a FanArt result
                    ' returned early. The events are disposed afterwards, which is why workers
                    ' guard their Set call.
                    If threads(i) IsNot Nothing AndAlso threads(i).IsAlive Then threads(i).Abort()
                    If eventHandles(i) IsNot Nothing Then eventHandles(i).Dispose()
                Next
            End Try
            If Not pictureUrls(lastfmIndex).IsEmpty Then
                Try
                    ' Last.fm image data goes through CleanImageData before use, as in
                    ' GetImageData.
                    Return New KeyValuePair(Of WebHost, BufferedData)(WebHost.LastFm, WebServices.LastFmWebApi.CleanImageData(DownloadManager.DownloadData(pictureUrls(lastfmIndex))))
                Catch

                End Try
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Runs both lookups in parallel and waits for both. Returns one pair per host in the order
        ''' FanArt, Last.fm, holding whatever URL each worker stored.
        ''' </summary>
        Public Shared Function GetArtistThumbPictureUrls(ByVal artistName As String) As KeyValuePair(Of WebHost, Url)()
            Dim hosts As WebHost() = {WebHost.FanArt, WebHost.LastFm}
            Dim threads(1) As Thread
            Dim pictureUrls(1) As Url
            Try
                For i As Integer = 0 To hosts.Length - 1
                    threads(i) = New Thread(AddressOf GetArtistThumbPictureUrl)
                    threads(i).Priority = ThreadPriority.Lowest
                    threads(i).IsBackground = True
                    ' Passing Nothing for the event and the scanned array tells the worker not to
                    ' signal; completion is detected by Join instead.
                    threads(i).Start(New Object() {hosts(i), artistName, Nothing, i, Nothing, Nothing, pictureUrls})
                Next
                For i As Integer = 0 To hosts.Length - 1
                    threads(i).Join()
                Next
            Finally
                For i As Integer = 0 To hosts.Length - 1
                    If threads(i) IsNot Nothing AndAlso threads(i).IsAlive Then threads(i).Abort()
                Next
            End Try
            Dim result(1) As KeyValuePair(Of WebHost, Url)
            For i As Integer = 0 To pictureUrls.Length - 1
                result(i) = New KeyValuePair(Of WebHost, Url)(hosts(i), pictureUrls(i))
            Next
            Return result
        End Function

        ''' <summary>
        ''' Worker body that unpacks the argument array in the fixed order used by both callers. It
        ''' stores the host's URL in its slot, then marks the slot scanned and signals.
        ''' </summary>
        Private Shared Sub GetArtistThumbPictureUrl(ByVal parameters As Object)
            With DirectCast(parameters, Object())
                Dim host As WebHost = DirectCast(.GetValue(0), WebHost)
                Dim artistName As String = DirectCast(.GetValue(1), String)
                Dim sourceFile As MediaFile = DirectCast(.GetValue(2), MediaFile)
                Dim index As Integer = DirectCast(.GetValue(3), Integer)
                Dim syncEvent As ManualResetEvent = DirectCast(.GetValue(4), ManualResetEvent)
                Dim handshake As Boolean() = DirectCast(.GetValue(5), Boolean())
                Dim pictureUrls As Url() = DirectCast(.GetValue(6), Url())
                Try
                    Select Case host
                        Case WebHost.LastFm : pictureUrls(index) = WebServices.LastFmWebApi.GetArtistThumbPictureUrl(artistName, True)
                        Case WebHost.FanArt : pictureUrls(index) = WebServices.FanArtWebApi.GetArtistThumbPictureUrl(artistName, sourceFile)
                    End Select
                Catch ex As ThreadAbortException
                    ' On abort the event is not signalled, because the waiting side has given up
                    ' and may already have disposed it.
                    syncEvent = Nothing
                Catch
                Finally
                    ' The slot is marked scanned even after a failed lookup, so the waiting loop
                    ' can tell "finished with nothing" from "still running".
                    If handshake IsNot Nothing Then
                        Try
                            handshake(index) = True
                            ' Setting a disposed event raises an exception here; the catch keeps
                            ' it from escaping the worker thread.
                            If syncEvent IsNot Nothing Then syncEvent.Set()
                        Catch

                        End Try
                    End If
                End Try
            End With
        End Sub

    End Class

    Public Class ArtworkQuery

        ''' <summary>
        ''' Hook for plugin-provided artwork hosts. GetArtworkUrl calls it only for hosts at or
        ''' above PluginBase and only when the artist is not Nothing.
        ''' </summary>
        Public Shared GetArtworkPlugin As GetArtworkDelegate

        ''' <summary>
        ''' Looks up artwork by the file's album artist, album and title tags.
        ''' </summary>
        Public Shared Function GetArtwork(ByVal file As MediaFile, ByVal applyPictureFilter As Boolean, ByVal progressChangeHandler As ProgressChangeDelegate, ByVal callerParameters As Object) As ArtworkInformation
            Return GetArtwork(file(TagCode.AlbumArtist), file(TagCode.Album), file(TagCode.Title), applyPictureFilter, progressChangeHandler, callerParameters)
        End Function

        ''' <summary>
        ''' Tries each provider's URL in provider order and returns the first image that downloads
        ''' and passes the filter. loadedHosts lists the hosts tried before the winner, including
        ''' those that had no URL. Returns Nothing when none succeed.
        ''' </summary>
        Public Shared Function GetArtwork(ByVal artistName As String, ByVal albumName As String, ByVal title As String, ByVal applyPictureFilter As Boolean, ByVal progressChangeHandler As ProgressChangeDelegate, ByVal callerParameters As Object) As ArtworkInformation
            ' Without the picture filter, the first non-empty URL is enough. With it, every
            ' provider's URL is gathered, because an image may be rejected for its size.
            Dim artworkUrls As KeyValuePair(Of WebHost, Url)() = GetArtworkUrls(artistName, albumName, title, Not applyPictureFilter)
            Dim loadedHosts As New List(Of WebHost)
            For i As Integer = 0 To artworkUrls.Length - 1
                Dim host As WebHost = artworkUrls(i).Key
                Dim artworkUrl As Url = artworkUrls(i).Value
                If Not artworkUrl.IsEmpty Then
                    Dim artwork As BufferedData = GetImageData(host, artworkUrl, applyPictureFilter, progressChangeHandler, callerParameters)
                    If artwork.Value IsNot Nothing Then Return New ArtworkInformation(host, artistName, albumName, title, artwork, loadedHosts)
                End If
                loadedHosts.Add(host)
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Starts one lookup thread per configured provider, then collects results in provider
        ''' order, so the array reflects priority rather than finish time. An empty artist gives an
        ''' empty array.
        ''' </summary>
        Public Shared Function GetArtworkUrls(ByVal artistName As String, ByVal albumName As String, ByVal title As String, ByVal firstOnly As Boolean) As KeyValuePair(Of WebHost, Url)()
            Dim result As New List(Of KeyValuePair(Of WebHost, Url))
            If Not String.IsNullOrEmpty(artistName) Then
                Dim threads(Settings.TaggingSettings.Artwork.Providers.Count - 1) As System.Threading.Thread
                Dim urls(Settings.TaggingSettings.Artwork.Providers.Count - 1) As Url
                For i As Integer = 0 To threads.Length - 1
                    threads(i) = New System.Threading.Thread(AddressOf ExecuteGetArtworkUrl)
                    threads(i).IsBackground = True
                    threads(i).Priority = ThreadPriority.Lowest
                    threads(i).Start(New Object() {i, Settings.TaggingSettings.Artwork.Providers(i), artistName, albumName, title, urls})
                Next i
                Try
                    For i As Integer = 0 To threads.Length - 1
                        ' Joining in provider order means a fast lower-priority provider waits
                        ' behind slower higher-priority ones.
                        threads(i).Join()
                        result.Add(New KeyValuePair(Of WebHost, Url)(Settings.TaggingSettings.Artwork.Providers(i), urls(i)))
                        ' In first-only mode the loop stops at the first provider with a URL, and
                        ' the Finally block then aborts lookups still running for the rest.
                        If firstOnly AndAlso Not urls(i).IsEmpty Then Exit For
                    Next
                Finally
                    For i As Integer = 0 To threads.Length - 1
                        If threads(i).IsAlive Then threads(i).Abort()
                    Next
                End Try
            End If
            Return result.ToArray
        End Function

        ''' <summary>
        ''' Worker that asks its host for a URL and, if none comes back, retries once with the
        ''' swapped form of the artist name. Exceptions leave the slot as it was.
        ''' </summary>
        Private Shared Sub ExecuteGetArtworkUrl(ByVal parameters As Object)
            With DirectCast(parameters, Object())
                Dim index As Integer = DirectCast(.GetValue(0), Integer)
                Dim host As WebHost = DirectCast(.GetValue(1), WebHost)
                Dim artistName As String = DirectCast(.GetValue(2), String)
                Dim albumName As String = DirectCast(.GetValue(3), String)
                Dim title As String = DirectCast(.GetValue(4), String)
                Dim buffers As Url() = DirectCast(.GetValue(5), Url())
                Try
                    buffers(index) = GetArtworkUrl(host, artistName, albumName, title)
                    If buffers(index).IsEmpty Then
                        Dim swapped As String = StringHelper.GetSwappedTitle(artistName)
                        If swapped IsNot Nothing Then buffers(index) = GetArtworkUrl(host, swapped, albumName, title)
                    End If
                Catch

                End Try
            End With
        End Sub

        ''' <summary>
        ''' Single-host fetch that resolves the URL for the given host and downloads it with the
        ''' same cleaning and filtering as the multi-host path.
        ''' </summary>
        Public Shared Function GetArtwork(ByVal artistName As String, ByVal albumName As String, ByVal title As String, ByVal applyPictureFilter As Boolean, ByVal host As WebHost, ByVal progressChangeHandler As ProgressChangeDelegate, ByVal callerParameters As Object) As BufferedData
            Return GetImageData(host, GetArtworkUrl(host, artistName, albumName, title), applyPictureFilter, progressChangeHandler, callerParameters)
        End Function

        ''' <summary>
        ''' Normalises the search terms for the host, then asks it for an artwork URL. Any failure
        ''' or unsupported host gives Url.Empty.
        ''' </summary>
        Private Shared Function GetArtworkUrl(ByVal host As WebHost, ByVal artistName As String, ByVal albumName As String, ByVal title As String) As Url
            Dim hasAlbum As Boolean = Not String.IsNullOrEmpty(albumName)
            If hasAlbum Then
                ' Strips a bracketed disc marker. In "Greatest Hits (Disc 2)", "Disc " is at 15
                ' after "(" at 14, and ")" is at 21. So 21 - 15 + 2 = 8 characters are removed
                ' from index 14, and TrimEnd leaves "Greatest Hits". A marker at index 0 or
                ' without a preceding bracket is left alone.
                Dim discIndex As Integer = albumName.IndexOf("Disc ", StringComparison.OrdinalIgnoreCase)
                If discIndex > 0 AndAlso (albumName(discIndex - 1) = "("c OrElse albumName(discIndex - 1) = "["c) Then
                    Dim closedBracket As Integer = albumName.IndexOfAny(New Char() {")"c, "]"c}, discIndex)
                    If closedBracket <> -1 Then albumName = albumName.Remove(discIndex - 1, closedBracket - discIndex + 2).TrimEnd()
                End If
                Select Case host
                    Case WebHost.GoogleArtwork, WebHost.FanArt, WebHost.ItunesArtwork, WebHost.GraceNote
                        ' For these hosts, a compilation or "Various Artists" artist is cleared so
                        ' the search uses the album alone.
                        If String.Compare(artistName, Settings.AlbumGroupingOptions.CompilationValue, StringComparison.OrdinalIgnoreCase) = 0 OrElse String.Compare(artistName, "Various Artists", StringComparison.OrdinalIgnoreCase) = 0 Then
                            artistName = Nothing
                        End If
                End Select
            ElseIf Not String.IsNullOrEmpty(title) Then
                ' With no album, the track title is used as the album search term, while hasAlbum
                ' stays False.
                albumName = title
            End If
            Try
                Select Case host
                    Case WebHost.FanArt : Return WebServices.FanArtWebApi.GetArtworkUrl(artistName, albumName)
                    Case WebHost.GraceNote : Return WebServices.GraceNoteWebApi.GetArtworkUrl(artistName, albumName)
                    Case WebHost.GoogleArtwork : Return WebServices.Google.GetArtworkUrl(artistName, albumName)
                    Case WebHost.ItunesArtwork : Return WebServices.iTunesStore.GetArtworkUrl(artistName, albumName)
                    ' Last.fm is asked only when a real album name was given; otherwise the Select
                    ' ends and Url.Empty is returned.
                    Case WebHost.LastFm : If hasAlbum Then Return WebServices.LastFmWebApi.GetArtworkUrl(artistName, albumName)
                    Case Else
                        ' Host values at or above PluginBase are treated as plugin hosts, and
                        ' their name is passed to the plugin hook.
                        If host >= WebHost.PluginBase AndAlso GetArtworkPlugin IsNot Nothing AndAlso artistName IsNot Nothing Then
                            Return GetArtworkPlugin.Invoke(artistName, albumName, MetadataProvider.ToString(host))
                        End If
                End Select
            Catch

            End Try
            Return Url.Empty
        End Function

        ''' <summary>
        ''' Downloads the image and cleans Last.fm data. With the filter on, it drops images outside
        ''' the configured size range. Returns Nothing on an empty URL or on any download or
        ''' size-reading error.
        ''' </summary>
        Private Shared Function GetImageData(ByVal host As WebHost, ByVal imageUrl As Url, ByVal applyPictureFilter As Boolean, ByVal progressChangeHandler As ProgressChangeDelegate, ByVal callerParameters As Object) As BufferedData
            If Not imageUrl.IsEmpty Then
                Try
                    Dim artwork As BufferedData = DownloadManager.DownloadData(imageUrl, progressChangeHandler, callerParameters)
                    If host = WebHost.LastFm Then artwork = WebServices.LastFmWebApi.CleanImageData(artwork)
                    If applyPictureFilter AndAlso artwork.Value IsNot Nothing Then
                        Dim size As System.Drawing.Size = ImagingHelper.GetImageSize(artwork, True)
                        ' An image is rejected only when both sides are below the minimum, or both
                        ' are above a nonzero maximum. With a minimum of 300, a 250x400 image is
                        ' kept and a 250x280 image is dropped. A maximum of 0 disables the upper
                        ' check.
                        If (size.Width < Settings.TaggingSettings.Artwork.MinPictureSize AndAlso size.Height < Settings.TaggingSettings.Artwork.MinPictureSize) OrElse (Settings.TaggingSettings.Artwork.MaxPictureSize > 0 AndAlso size.Width > Settings.TaggingSettings.Artwork.MaxPictureSize AndAlso size.Height > Settings.TaggingSettings.Artwork.MaxPictureSize) Then
                            artwork = Nothing
                        End If
                    End If
                    Return artwork
                Catch

                End Try
            End If
            Return Nothing
        End Function


        ''' <summary>
        ''' Last.fm-only lookup by artist and track title, with allowArtistPicture passed on to that
        ''' service's URL lookup. Returns Nothing when no URL is found or the download fails.
        ''' </summary>
        Public Shared Function GetArtwork(ByVal artistName As String, ByVal trackTitle As String, ByVal allowArtistPicture As Boolean) As BufferedData
            Try
                Dim artworkUrl As Url = WebServices.LastFmWebApi.GetArtworkUrl(artistName, trackTitle, allowArtistPicture)
                If Not artworkUrl.IsEmpty Then Return WebServices.LastFmWebApi.CleanImageData(DownloadManager.DownloadData(artworkUrl))
            Catch

            End Try
            Return Nothing
        End Function

    End Class

    Public Class SoundTrackQuery

        ''' <summary>
        ''' Queries TheMovieDb and FanArt in parallel and returns TheMovieDb's URLs followed by
        ''' FanArt's.
        ''' </summary>
        Public Shared Function GetSoundTrackPictureUrls(ByVal title As String, ByVal movieCodes As String()) As List(Of Url)
            Dim items As String() = title.Split(":"c)
            ' A title with exactly one colon, whose second part contains " soundtrack ", is cut to
            ' the first part. "Heat: The Original Soundtrack Album" is searched as "Heat".
            If items.Length = 2 AndAlso items(1).IndexOf(" soundtrack ", StringComparison.OrdinalIgnoreCase) <> -1 Then title = items(0).TrimEnd()
            Dim hosts As WebHost() = {WebHost.TheMovieDb, WebHost.FanArt}
            Dim threads(1) As Thread
            Dim results(1) As List(Of Url)
            For i As Integer = 0 To 1
                results(i) = New List(Of Url)
                threads(i) = New Thread(AddressOf ExecuteGetSoundTrackPictureUrls)
                threads(i).Priority = ThreadPriority.Lowest
                threads(i).IsBackground = True
                ' Each worker appends to its own list, so the two threads never share a list.
                threads(i).Start(New Object() {hosts(i), title, movieCodes, results(i)})
            Next i
            Try
                threads(0).Join()
                threads(1).Join()
            Catch
                ' If a Join is interrupted, both lookups are aborted, and whatever each list holds
                ' is still returned.
                threads(0).Abort()
                threads(1).Abort()
            End Try
            ' The first host's list is reused as the result, and the second host's list is
            ' appended to it.
            Dim pictureUrls As List(Of Url) = results(0)
            pictureUrls.AddRange(results(1))
            Return pictureUrls
        End Function

        ''' <summary>
        ''' Worker that expects movieCodes to hold the IMDb code at index 0 and the TMDb code at
        ''' index 1. A missing array leads to looking the code up by title. Exceptions are
        ''' swallowed, keeping any URLs already added.
        ''' </summary>
        Private Shared Sub ExecuteGetSoundTrackPictureUrls(ByVal parameters As Object)
            With DirectCast(parameters, Object())
                Dim host As WebHost = DirectCast(.GetValue(0), WebHost)
                Dim title As String = DirectCast(.GetValue(1), String)
                Dim codes As String() = DirectCast(.GetValue(2), String())
                Dim pictureUrls As List(Of Url) = DirectCast(.GetValue(3), List(Of Url))
                Try
                    Select Case host
                        Case WebHost.TheMovieDb
                            Dim optionalTMDbReference As String = If(codes Is Nothing, Nothing, codes(1))
                            ' No code was supplied, so the title is resolved to a TMDb code; if
                            ' that also fails, nothing is added.
                            If optionalTMDbReference Is Nothing Then optionalTMDbReference = WebServices.TheMovieDb.GetMovieCode(title)
                            If optionalTMDbReference IsNot Nothing Then pictureUrls.AddRange(WebServices.TheMovieDb.GetSoundTrackPictureUrls(optionalTMDbReference))
                        Case WebHost.FanArt
                            Dim optionalImdbReference As String = If(codes Is Nothing, Nothing, codes(0))
                            If optionalImdbReference Is Nothing Then optionalImdbReference = WebServices.TheMovieDb.GetImdbCode(title)
                            ' Called even when no IMDb code was found.
                            pictureUrls.AddRange(WebServices.FanArtWebApi.GetSoundTrackPictureUrls(optionalImdbReference))
                    End Select
                Catch
                End Try
            End With
        End Sub

    End Class

End Class
End Namespace
