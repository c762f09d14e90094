' Queries the iTunes search and lookup service, TheMovieDb and IMDb, and turns their JSON or XML
' replies into tag fields or picture URLs. The cached iTunes lookups all follow the same path.
' Each one checks a shared dictionary under a lock on that dictionary, sends one HTTP request, and
' walks the reply's JsonParser element nodes. It groups the fields into one KeyValuePair(Of Byte,
' String) array per result and stores those arrays back in the dictionary. Every field is keyed by
' a Meta tag code, so callers read values by tag rather than by JSON name. The movie lookups run
' the IMDb and TheMovieDb searches in parallel and match results by a similarity test on the title
' before asking TheMovieDb for wide images.
Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Xml

Imports MusicBee.PlugInCore
Imports MusicBee.Audio.Tags
Imports MusicBee.ExtendedTypes

Namespace Media
Partial Friend Class WebServices

#Region "iTunes"

    Partial Public Class iTunesStore

        ''' <summary>
        ''' Returns the fields of the first artist the search finds for the name, or Nothing. A
        ''' search that finds nothing is cached as well: Nothing is stored under the name, so
        ''' TryGetValue succeeds on later calls and they return Nothing without a new request. Any
        ''' exception from the request or the parsing is swallowed and leaves the cache unchanged.
        ''' </summary>
        Public Shared Function GetArtist(artistName As String) As KeyValuePair(Of Byte, String)()
            Dim storedFields As KeyValuePair(Of Byte, String)() = Nothing
            Try
                ' The lock covers only the dictionary access and is not held across the network
                ' call.
                SyncLock artistLookup
                    If artistLookup.TryGetValue(artistName, storedFields) Then Return storedFields
                End SyncLock
                Dim httpRequest As New Net.HttpSession(10000)
                Dim artists = GetArtists(httpRequest.RequestString("https://itunes.apple.com/search?term=" & Uri.EscapeDataString(artistName) & _
                     "&entity=musicArtist&country=" & countryCode & "&attribute=artistTerm&limit=1&at=YOUR_AFFILIATE_TOKEN"))
                ' The request asks for one result, but GetArtists can still return none, leaving
                ' storedFields as Nothing.
                If artists.Count > 0 Then storedFields = artists(0)
                SyncLock artistLookup
                    artistLookup.Item(artistName) = storedFields
                End SyncLock
            Catch
            End Try
            Return storedFields
        End Function

        ''' <summary>
        ''' Returns up to limit artist results for a term. They are cached by term only, so a later
        ''' call with the same term but a different limit gets the first cached array. There is no
        ''' Try block, so request and parse failures reach the caller and nothing is cached.
        ''' </summary>
        Public Shared Function FindArtists(searchFor As String, Optional limit As Integer = 8) As KeyValuePair(Of Byte, String)()()
            SyncLock artistSearchResultsLookup
                Dim storedFields As KeyValuePair(Of Byte, String)()() = Nothing
                If artistSearchResultsLookup.TryGetValue(searchFor, storedFields) Then Return storedFields
            End SyncLock
            Dim httpRequest As New Net.HttpSession(10000)
            Dim searchResults = GetArtists(httpRequest.RequestString("https://itunes.apple.com/search?term=" & Uri.EscapeDataString(searchFor) & _
                "&entity=musicArtist&country=" & countryCode & "&attribute=artistTerm&limit=" & limit & "&at=YOUR_AFFILIATE_TOKEN")).ToArray()
            SyncLock artistSearchResultsLookup
                artistSearchResultsLookup.Item(searchFor) = searchResults
            End SyncLock
            Return searchResults
        End Function

        ''' <summary>
        ''' Each wrapperType element starts a new search result. The fields gathered since the
        ''' previous wrapperType are flushed as a finished artist before the list is reset, and the
        ''' final artist is flushed after the loop. An artist whose name was already seen, compared
        ''' case-insensitively, is dropped whole through discard, so only the first result with a
        ''' given name survives.
        ''' </summary>
        Private Shared Function GetArtists(json As String) As List(Of KeyValuePair(Of Byte, String)())
            Dim artists As New List(Of KeyValuePair(Of Byte, String)())()
            Dim artist As New List(Of KeyValuePair(Of Byte, String))()
            Dim lookup As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim discard = False
            Using reader As New JsonParser(json)
                While reader.Read()
                    If reader.NodeType = XmlNodeType.Element Then
                        Select Case reader.Name
                            Case "wrapperType"
                                If artist.Count > 0 AndAlso Not discard Then
                                    artists.Add(artist.ToArray())
                                End If
                                discard = False
                                artist = New List(Of KeyValuePair(Of Byte, String))()
                            Case "artistId"
                                ' Inserted at index 0 so the ID is the first field of the artist,
                                ' wherever artistId appears in the result.
                                artist.Insert(0, New KeyValuePair(Of Byte, String)(Meta.AppleArtistPersistentID, reader.ReadString()))
                            Case "artistName"
                                Dim name As String = reader.ReadString()
                                If Not lookup.Add(name) Then
                                    discard = True
                                Else
                                    artist.Add(New KeyValuePair(Of Byte, String)(Meta.Artist, name))
                                End If
                            Case "artistLinkUrl"
                                artist.Add(New KeyValuePair(Of Byte, String)(Meta.AppleStoreArtistUrl, reader.ReadString()))
                        End Select
                    End If
                End While
                ' Flushes the last artist with the same rule as the wrapperType branch.
                If artist.Count > 0 AndAlso Not discard Then
                    artists.Add(artist.ToArray())
                End If
            End Using
            Return artists
        End Function

        ''' <summary>
        ''' Looks up an artist's albums and caches them under the artist ID, sort and limit
        ''' concatenated as one string. Results whose wrapperType is not collection are skipped.
        ''' Results with the same title and release year are dropped after the first. With
        ''' QuerySort.Recent the albums are also re-sorted here, newest first. Exceptions are not
        ''' caught.
        ''' </summary>
        Public Shared Function GetArtistAlbums(artistId As String, Optional limit As Integer = 50, Optional sort As QuerySort = QuerySort.Top) As KeyValuePair(Of Byte, String)()()
            SyncLock artistAlbumLookup
                Dim storedFields As KeyValuePair(Of Byte, String)()() = Nothing
                If artistAlbumLookup.TryGetValue(artistId & CInt(sort) & limit, storedFields) Then Return storedFields
            End SyncLock
            Dim albums As New List(Of KeyValuePair(Of Byte, String)())()
            Dim httpRequest As New Net.HttpSession(10000)
            ' The limit sent is capped at 200, but the cache key keeps the uncapped value, so
            ' limits of 200 and 300 send the same request under separate keys.
            Dim reader As New JsonParser(httpRequest.RequestString("https://itunes.apple.com/lookup?id=" & artistId & "&entity=album" & _
                                                                  "&country=" & countryCode & "&limit=" & (If(limit >= 200, 200, limit)) & _
                                                                  If(sort = QuerySort.Top, "&sort=popular", "&sort=recent&at=YOUR_AFFILIATE_TOKEN")))
            Dim album As New List(Of KeyValuePair(Of Byte, String))()
            Dim resultKind As String = Nothing
            Dim lookup As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Using reader
                While reader.Read()
                    If reader.NodeType = XmlNodeType.Element Then
                        ' key stays 0 for JSON names not mapped below, and a key of 0 means the
                        ' value is neither read nor stored.
                        Dim key As Byte = 0
                        Select Case reader.Name
                            Case "wrapperType" '-> "collection"
                                ' The previous album is flushed only if its kind was collection.
                                ' Its dedup key joins the album title and the release year in
                                ' field order; for example, title Blue released in 2001 gives
                                ' Blue2001. A date that fails to parse contributes year 1.
                                If album.Count > 0 AndAlso resultKind = "collection" Then
                                    Dim name = ""
                                    For i = 0 To album.Count - 1
                                        Select Case album(i).Key
                                            Case Meta.Album
                                                name &= album(i).Value
                                            Case Meta.YearReleased
                                                Dim releaseDate As Date
                                                Date.TryParse(album(i).Value, releaseDate)
                                                name &= releaseDate.Year.ToString()
                                        End Select
                                    Next
                                    ' HashSet.Add returns False for a key already present, so only
                                    ' the first album with that title and year is kept.
                                    If lookup.Add(name) Then
                                        albums.Add(album.ToArray())
                                    End If
                                End If
                                ' The wrapperType value read here decides whether the record
                                ' collected next is kept when it is flushed.
                                resultKind = reader.ReadString()
                                album = New List(Of KeyValuePair(Of Byte, String))()
                            Case "collectionId"
                                key = Meta.AppleAlbumID
                            Case "collectionName"
                                key = Meta.Album
                            Case "artworkUrl100"
                                key = Meta.AppleArtworkUrl
                            Case "artistId"
                                key = Meta.AppleArtistPersistentID
                            Case "artistName"
                                key = Meta.AlbumArtist
                            Case "trackCount"
                                key = Meta.TrackCount
                            Case "releaseDate"
                                key = Meta.YearReleased
                            Case "primaryGenreName"
                                key = Meta.Genre
                            Case "artistViewUrl"
                                key = Meta.AppleStoreArtistUrl
                            Case "collectionViewUrl"
                                key = Meta.AppleStoreAlbumUrl
                        End Select
                        If key <> 0 Then
                            Dim value = reader.ReadString()
                            If key = Meta.AppleArtworkUrl Then
                                ' Rewrites the 100-pixel artwork URL so it asks for the 500x500
                                ' size.
                                value = value.Replace("100x100", "500x500")
                            ElseIf key = Meta.Album AndAlso value.EndsWith(" - Single", StringComparison.Ordinal) Then
                                ' A collection whose title ends in " - Single" is relabelled as a
                                ' track, so the flush check skips it.
                                resultKind = "track"
                            End If
                            album.Add(New KeyValuePair(Of Byte, String)(key, value))
                        End If
                    End If
                End While
                ' Flushes the last album with the same rules as the wrapperType branch.
                If album.Count > 0 AndAlso resultKind = "collection" Then
                    Dim name = ""
                    For i = 0 To album.Count - 1
                        Select Case album(i).Key
                            Case Meta.Album
                                name &= album(i).Value
                            Case Meta.YearReleased
                                Dim releaseDate As Date
                                Date.TryParse(album(i).Value, releaseDate)
                                name &= releaseDate.Year.ToString()
                        End Select
                    Next
                    If lookup.Add(name) Then
                        albums.Add(album.ToArray())
                    End If
                End If
            End Using
            Dim albumsArray = albums.ToArray()
            If sort = QuerySort.Recent Then
                ' The sort keys are inverted dates: subtracting each release's ticks from
                ' Date.MaxValue lets the ascending Array.Sort put the newest release first. For
                ' example, releases in 2020 and 2010 give the 2020 album the smaller key. An album
                ' with no date that parses keeps 0 ticks, so its key is Date.MaxValue and it sorts
                ' last.
                Dim releaseDate(albumsArray.Length - 1) As Date
                For y = 0 To albumsArray.Length - 1
                    Dim albumFields = albumsArray(y)
                    Dim releasedOn As Date = Nothing
                    For i = 0 To albumFields.Length - 1
                        If albumFields(i).Key = Meta.YearReleased Then
                            Date.TryParse(albumFields(i).Value, releasedOn)
                            Exit For
                        End If
                    Next
                    releaseDate(y) = New Date(Date.MaxValue.Ticks - releasedOn.Ticks)
                Next
                ' Sorts the keys and reorders albumsArray in step with them.
                Array.Sort(releaseDate, albumsArray)
            End If
            SyncLock artistAlbumLookup
                artistAlbumLookup.Item(artistId & CInt(sort) & limit) = albumsArray
            End SyncLock
            Return albumsArray
        End Function

        ''' <summary>
        ''' Orders pairs by descending Value. CInt rounds the difference, so two values that differ
        ''' by 0.5 or less compare as equal.
        ''' </summary>
        Private NotInheritable Class ReleaseDateComparer
            Inherits Comparer(Of KeyValuePair(Of String, Double))

            Public Overrides Function Compare(item1 As KeyValuePair(Of String, Double), item2 As KeyValuePair(Of String, Double)) As Integer
                Return CInt(item2.Value - item1.Value)
            End Function

        End Class

        ''' <summary>
        ''' Follows the same cache-then-request flow as GetArtistAlbums, keyed by artist ID, sort
        ''' and limit, and leaves the parsing to GetTracks. Top sends no sort parameter and Recent
        ''' sends sort=recent. The reply's order is kept as is, and exceptions are not caught.
        ''' </summary>
        Public Shared Function GetArtistTracks(artistId As String, Optional limit As Integer = 50, Optional sort As QuerySort = QuerySort.Top) As KeyValuePair(Of Byte, String)()()
            SyncLock artistTrackLookup
                Dim storedFields As KeyValuePair(Of Byte, String)()() = Nothing
                If artistTrackLookup.TryGetValue(artistId & CInt(sort) & limit, storedFields) Then Return storedFields
            End SyncLock
            Dim httpRequest As New Net.HttpSession(10000)
            Dim tracks = GetTracks(httpRequest.RequestString("https://itunes.apple.com/lookup?id=" & artistId & "&entity=song" & _
                                                                  "&country=" & countryCode & "&limit=" & (If(limit >= 200, 200, limit)) & _
                                                                  If(sort = QuerySort.Top, "", "&sort=recent") & "&at=YOUR_AFFILIATE_TOKEN"))
            SyncLock artistTrackLookup
                artistTrackLookup.Item(artistId & CInt(sort) & limit) = tracks
            End SyncLock
            Return tracks
        End Function

        ''' <summary>
        ''' Returns the tracks of one album, always requesting up to 200 songs and caching them by
        ''' album ID alone.
        ''' </summary>
        Public Shared Function GetAlbum(albumId As String) As KeyValuePair(Of Byte, String)()()
            Dim httpRequest As New Net.HttpSession(10000)
            SyncLock albumTrackLookup
                Dim storedFields As KeyValuePair(Of Byte, String)()() = Nothing
                If albumTrackLookup.TryGetValue(albumId, storedFields) Then Return storedFields
            End SyncLock
            Dim tracks = GetTracks(httpRequest.RequestString("https://itunes.apple.com/lookup?id=" & albumId & "&entity=song" & _
                                                                  "&country=" & countryCode & "&limit=200&at=YOUR_AFFILIATE_TOKEN"))
            SyncLock albumTrackLookup
                albumTrackLookup.Item(albumId) = tracks
            End SyncLock
            Return tracks
        End Function

        ''' <summary>
        ''' Groups fields like GetArtists does: each wrapperType starts a new result. Only results
        ''' whose wrapperType is track are kept, so collection or artist entries in the same reply
        ''' are left out. Unlike the artist parser, it removes no duplicates.
        ''' </summary>
        Private Shared Function GetTracks(json As String) As KeyValuePair(Of Byte, String)()()
            Dim tracks As New List(Of KeyValuePair(Of Byte, String)())
            Dim track As New List(Of KeyValuePair(Of Byte, String))
            Dim resultKind As String = Nothing
            Using reader As New JsonParser(json)
                While reader.Read()
                    If reader.NodeType = XmlNodeType.Element Then
                        Dim key As Byte = 0
                        Select Case reader.Name
                            Case "wrapperType" '-> "track"
                                If track.Count > 0 AndAlso resultKind = "track" Then
                                    tracks.Add(track.ToArray())
                                End If
                                resultKind = reader.ReadString()
                                track = New List(Of KeyValuePair(Of Byte, String))()
                            Case "trackId"
                                key = Meta.AppleTrackID
                            Case "trackName"
                                key = Meta.Title
                            Case "collectionId"
                                key = Meta.AppleAlbumID
                            Case "collectionName"
                                key = Meta.Album
                            Case "collectionArtistId"
                                key = Meta.AppleAlbumArtistID
                            Case "collectionArtistName"
                                key = Meta.AlbumArtist
                            Case "collectionViewUrl"
                                key = Meta.AppleStoreAlbumUrl
                            Case "artistId"
                                key = Meta.AppleArtistPersistentID
                            Case "artistName"
                                key = Meta.Artist
                            Case "artistViewUrl"
                                key = Meta.AppleStoreArtistUrl
                            Case "artworkUrl100"
                                key = Meta.AppleArtworkUrl
                            Case "releaseDate"
                                key = Meta.YearReleased
                            Case "trackTimeMillis"
                                key = Meta.AppleTrackDurationMilliseconds
                            Case "discCount"
                                key = Meta.DiscCount
                            Case "discNumber"
                                key = Meta.Disc
                            Case "trackNumber"
                                key = Meta.Track
                            Case "trackCount"
                                key = Meta.TrackCount
                            ' isStreamable is matched but leaves key at 0, so its value is neither
                            ' read nor stored.
                            Case "isStreamable"
                            Case "previewUrl"
                                key = Meta.PreviewUrl
                        End Select
                        If key <> 0 Then
                            Dim value = reader.ReadString()
                            If key = Meta.AppleArtworkUrl Then
                                ' Asks for the 500x500 artwork size instead of the 100-pixel one.
                                value = value.Replace("100x100", "500x500")
                            End If
                            track.Add(New KeyValuePair(Of Byte, String)(key, value))
                        End If
                    End If
                End While
                If track.Count > 0 AndAlso resultKind = "track" Then
                    tracks.Add(track.ToArray())
                End If
            End Using
            Return tracks.ToArray()
        End Function

        ''' <summary>
        ''' Searches for an album and probes larger sizes of the artwork found: 1200 pixels if the
        ''' settings allow it, otherwise 600. It returns the first probe the server reports as
        ''' image/jpeg, and Url.Empty otherwise. Nothing is cached and exceptions are not caught
        ''' here.
        ''' </summary>
        Public Shared Function GetArtworkUrl(artistName As String, albumName As String) As Url
            Dim httpRequest As New Net.HttpSession(7500)
            ' The artist and the album are each wrapped in double quotes; for example, artist X
            ' and album Y give the term "X" "Y", and with no artist only "Y" is searched.
            Dim json As String = httpRequest.RequestString("http://ax.phobos.apple.com.edgesuite.net/WebObjects/MZStoreServices.woa/wa/wsSearch?media=music&entity=album&term=" & _
                                                           Uri.EscapeDataString("""" & If(artistName Is Nothing, "", artistName & """ """) & albumName & """"))
            Using reader As New JsonParser(json)
                While reader.Read()
                    If reader.NodeType = XmlNodeType.Element AndAlso String.Compare(reader.Name, "artworkUrl100", StringComparison.OrdinalIgnoreCase) = 0 Then
                        Dim artworkUrl = reader.ReadString()
                        ' Only the first artworkUrl100 ending in 100x100bb.jpg is probed, since
                        ' every path from here returns or leaves the loop. Other artwork URLs are
                        ' passed over.
                        If artworkUrl.EndsWith("100x100bb.jpg", StringComparison.OrdinalIgnoreCase) Then
                            ' The size probes use a shorter timeout than the search itself.
                            httpRequest.Timeout = 3500
                            ' A MaxPictureSize of 0 is handled the same as one of 1200 or more.
                            If Settings.TaggingSettings.Artwork.MaxPictureSize = 0 OrElse Settings.TaggingSettings.Artwork.MaxPictureSize >= 1200 Then
                                ' Cuts off the 13-character suffix 100x100bb.jpg; for example, a
                                ' URL ending in /abc/100x100bb.jpg becomes one ending in
                                ' /abc/1200x1200.jpg.
                                Dim artworkUrl1200 = artworkUrl.Substring(0, artworkUrl.Length - 13) & "1200x1200.jpg"
                                ' Only the reported content type is checked, so a size that does
                                ' not come back as JPEG is never returned.
                                If String.Compare(httpRequest.RequestMimeType(artworkUrl1200), "image/jpeg", StringComparison.OrdinalIgnoreCase) = 0 Then
                                    Return New Url(artworkUrl1200)
                                End If
                            End If
                            ' With a minimum above 600 and a maximum above 600, the smaller 600
                            ' version is not offered. Nothing is returned instead.
                            If Settings.TaggingSettings.Artwork.MinPictureSize > 600 AndAlso Settings.TaggingSettings.Artwork.MaxPictureSize > 600 Then
                                Exit While
                            End If
                            ' The same 13-character suffix is replaced with the 600-pixel file
                            ' name.
                            Dim artworkUrl600 = artworkUrl.Substring(0, artworkUrl.Length - 13) & "600x600.jpg"
                            If String.Compare(httpRequest.RequestMimeType(artworkUrl600), "image/jpeg", StringComparison.OrdinalIgnoreCase) = 0 Then
                                Return New Url(artworkUrl600)
                            End If
                            Exit While
                        End If
                    End If
                End While
            End Using
            Return Url.Empty
        End Function

    End Class

#End Region

#Region "TheMovieDb"

    Public Class TheMovieDb

        ''' <summary>
        ''' Runs the IMDb and TheMovieDb searches on two background threads and waits for both to
        ''' finish. Returns Nothing only when both searches fail. Otherwise it returns an array with
        ''' the IMDb code at index 0 and the TheMovieDb code at index 1, either of which may be
        ''' Nothing.
        ''' </summary>
        Public Shared Function GetMovieCodes(title As String) As String()
            Dim imdbCode As String = Nothing
            Dim movieCode As String = Nothing
            Dim imdbLookup As New ThreadStart(Sub()
                                          imdbCode = GetImdbCode(title)
                                      End Sub)
            Dim movieCodeLookup As New ThreadStart(Sub()
                                          movieCode = GetMovieCode(title)
                                      End Sub)
            Dim lookups() As ThreadStart = New ThreadStart() {imdbLookup, movieCodeLookup}
            Dim lookupThreads(1) As Thread
            For i As Integer = 0 To 1
                lookupThreads(i) = New Thread(lookups(i))
                ' Background threads do not keep the process alive if the application exits during
                ' a lookup.
                lookupThreads(i).IsBackground = True
                lookupThreads(i).Priority = ThreadPriority.Lowest
                lookupThreads(i).Start()
            Next
            ' If the wait is interrupted, both workers are aborted before the partial results are
            ' read.
            Try
                lookupThreads(0).Join()
                lookupThreads(1).Join()
            Catch
                lookupThreads(0).Abort()
                lookupThreads(1).Abort()
            End Try
            If imdbCode Is Nothing AndAlso movieCode Is Nothing Then Return Nothing
            Return {imdbCode, movieCode}
        End Function

        ''' <summary>
        ''' Returns the ID of the first search result whose title or original_title is similar to
        ''' the requested title. movieId holds the last id read, so this relies on each result's id
        ''' coming before its titles. A failed request or parse returns Nothing.
        ''' </summary>
        Public Shared Function GetMovieCode(title As String) As String ' https://developers.themoviedb.org/3
            Try
                Dim httpRequest As New Net.HttpSession(3000)
                Dim tmdbJson = httpRequest.RequestString("https://api.themoviedb.org/3/search/movie?api_key=YOUR_TMDB_API_KEY&" & _
                                                           "query=" & Uri.EscapeDataString(title))
                Using reader As New JsonParser(tmdbJson)
                    Dim movieId As String = Nothing
                    While reader.Read()
                        If reader.NodeType = XmlNodeType.Element Then
                            If String.Compare(reader.Name, "id", StringComparison.Ordinal) = 0 Then
                                movieId = reader.ReadString()
                            ElseIf String.Compare(reader.Name, "title", StringComparison.Ordinal) = 0 OrElse _
                                    String.Compare(reader.Name, "original_title", StringComparison.Ordinal) = 0 Then
                                Dim resultTitle = reader.ReadString()
                                If StringHelper.IsSimilar(resultTitle, title) Then
                                    Return movieId
                                End If
                            End If
                        End If
                    End While
                End Using
            Catch
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the id attribute of the first ImdbEntity whose text is similar to the title. It
        ''' returns Nothing when no entity matches or the request or parse fails.
        ''' </summary>
        Public Shared Function GetImdbCode(title As String) As String
            Try
                Dim httpRequest As New Net.HttpSession(3000)
                Dim imdbXml = httpRequest.RequestXml("http://www.imdb.com/xml/find?xml=1&nr=1&tt=on&q=" & Uri.EscapeDataString(title))
                Using reader As New XmlTextReader(imdbXml, XmlNodeType.Document, Nothing)
                    ' No external resources are resolved while the reply is parsed.
                    reader.XmlResolver = Nothing
                    reader.WhitespaceHandling = WhitespaceHandling.None
                    While reader.Read()
                        If reader.NodeType = XmlNodeType.Element AndAlso String.Compare(reader.Name, "ImdbEntity", StringComparison.Ordinal) = 0 Then
                            ' The attribute is read before ReadString moves the reader on from the
                            ' element's start tag.
                            Dim movieId = reader.GetAttribute("id")
                            Dim resultTitle = reader.ReadString()
                            If StringHelper.IsSimilar(resultTitle, title) Then
                                Return movieId
                            End If
                        End If
                    End While
                End Using
            Catch
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Collects original-size URLs for the movie's images whose aspect ratio is above 1,
        ''' meaning wider than tall. A failure stops the collecting and returns whatever URLs were
        ''' gathered before it.
        ''' </summary>
        Public Shared Function GetSoundTrackPictureUrls(movieId As String) As List(Of Url)
            Dim urls As New List(Of Url)()

            Dim httpRequest As New Net.HttpSession(7500)
            Dim json As String
            Dim aspectRatio As Double
            Try
                json = httpRequest.RequestString("https://api.themoviedb.org/3/movie/" & movieId & "/images?" & _
                                                            "api_key=YOUR_TMDB_API_KEY")
                Using reader As New JsonParser(json)
                    While reader.Read()
                        If reader.NodeType = XmlNodeType.Element Then
                            If String.Compare(reader.Name, "file_path", StringComparison.Ordinal) = 0 Then
                                ' Uses the most recently read aspect_ratio, so this relies on
                                ' aspect_ratio coming before file_path in each image entry. A
                                ' file_path seen before any aspect ratio finds 0 and is skipped.
                                If aspectRatio > 1 Then
                                    urls.Add(New Url("https://image.tmdb.org/t/p/original" & reader.ReadString()))
                                End If
                            ElseIf String.Compare(reader.Name, "aspect_ratio", StringComparison.Ordinal) = 0 Then
                                ' A value that does not parse sets aspectRatio to 0, so the next
                                ' image is skipped instead of taking the previous image's ratio.
                                If Not DataHelper.TryParseDouble(reader.ReadString(), aspectRatio) Then aspectRatio = Nothing
                            End If
                        End If
                    End While
                End Using
            Catch
            End Try
            Return urls
        End Function

    End Class

#End Region

#Region "FanArtWebApi"

    Partial Private Class FanArtWebApi
    End Class

#End Region

End Class
End Namespace
