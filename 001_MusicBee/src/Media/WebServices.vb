' Wraps several public music web services: Last.fm scrobbling, login and artist pictures; a
' SoundCloud track search; Songfacts and Google Images lookups; and Songkick concert listings. The
' Last.fm members forward to LastFmWebApi and raise shared events when scrobbling stops or
' resumes. SoundCloud parses a JSON response into MediaFile objects, while the Songfacts and
' Google lookups search the returned page text by index. Concerts keeps its events in a daily
' cache file and shares a lock and two flags among RefreshCache, ChangeLocation and GetEvents.
' This means only one rebuild runs at a time, and other callers wait for it instead of reading a
' half-written file.
Imports System.IO
Imports System.Xml
Imports MusicBee.Net
Imports MusicBee.Settings
Imports Win32
Imports Duration = MusicBee.Net.Duration

Namespace Media
Partial Friend Class WebServices

    ''' <summary>
    ''' Holds no state of its own; the scrobbler is owned by LastFmWebApi.
    ''' </summary>
    Public Shared Sub CloseLastFmScrobbler()
        LastFmWebApi.CloseScrobbler()
    End Sub

    ''' <summary>
    ''' Shared facade over LastFmWebApi; apart from the scrobble status events and the picture
    ''' download, every member passes straight through.
    ''' </summary>
    Public Class LastFm

        ''' <summary>
        ''' Built once, the first time the class is used, from the application data folder at that
        ''' moment.
        ''' </summary>
        Public Shared ScrobbleLogUrl As Url = FileLocation.BuildUrl(EnvironmentSettings.ApplicationDataPath,
                                                                    "LastFmScrobble.log")

        ''' <summary>
        ''' These events can only be raised through OnScrobbleServiceResumed and
        ''' OnScrobbleServiceDown below, which give outside code a way to signal a status change.
        ''' </summary>
        Public Shared Event ScrobbleServiceResumed()
        Public Shared Event ScrobbleServiceDown()

        ''' <summary>
        ''' Credentials are not stored in this class; both properties read and write LastFmWebApi
        ''' directly.
        ''' </summary>
        Public Shared Property Username() As String
            Get
                Return LastFmWebApi.Username
            End Get
            Set(ByVal value As String)
                LastFmWebApi.Username = value
            End Set
        End Property

        Public Shared Property Password() As String
            Get
                Return LastFmWebApi.Password
            End Get
            Set(ByVal value As String)
                LastFmWebApi.Password = value
            End Set
        End Property

        ''' <summary>
        ''' Both credentials are assigned first because LastFmWebApi.SaveConnectionDetails takes no
        ''' arguments and saves whatever values are set at that moment.
        ''' </summary>
        Public Shared Sub SaveConnectionDetails(ByVal username As String, ByVal password As String)
            LastFmWebApi.Username = username
            LastFmWebApi.Password = password
            LastFmWebApi.SaveConnectionDetails()
        End Sub

        ''' <summary>
        ''' Uses the credentials currently held by LastFmWebApi, passing the same False third
        ''' argument as the overload below.
        ''' </summary>
        Public Shared Function Login() As WebServiceLoginStatus
            Return LastFmWebApi.Login(LastFmWebApi.Username, LastFmWebApi.Password, False)
        End Function

        ''' <summary>
        ''' Logs in with the given credentials without assigning them to Username or Password.
        ''' </summary>
        Public Shared Function Login(ByVal username As String, ByVal password As String) As WebServiceLoginStatus
            Return LastFmWebApi.Login(username, password, False)
        End Function

        Public Shared Sub NotifyNowPlaying(ByVal file As MediaFile)
            LastFmWebApi.NotifyNowPlaying(file)
        End Sub

        Public Shared Sub Submit(ByVal file As MediaFile, ByVal delayed As Boolean)
            LastFmWebApi.Submit(file, delayed)
        End Sub

        Public Shared Sub SetRating(ByVal artistName As String, ByVal trackTitle As String,
                                    ByVal rating As LastFmRating, ByVal reset As Boolean)
            LastFmWebApi.SetRating(artistName, trackTitle, rating, reset)
        End Sub

        Public Shared Function SynchroniseLovedTracks(ByVal username As String) As List(Of MediaFile)
            Return LastFmWebApi.SynchroniseLovedTracks(username)
        End Function

        ''' <summary>
        ''' Exposed so code outside the class can raise the shared event.
        ''' </summary>
        Public Shared Sub OnScrobbleServiceDown()
            RaiseEvent ScrobbleServiceDown()
        End Sub

        Public Shared Sub OnScrobbleServiceResumed()
            RaiseEvent ScrobbleServiceResumed()
        End Sub

        ''' <summary>
        ''' Looks up the artist's thumbnail URL, downloads and cleans the image, saves it to
        ''' targetUrl and returns the data. Returns Nothing in three cases: when no URL is found,
        ''' when cleaning leaves no Value, or when any step throws, because the empty Catch swallows
        ''' the error. Callers must check for Nothing.
        ''' </summary>
        Public Shared Function SaveArtistThumbPicture(ByVal artistName As String, ByVal targetUrl As Url,
                                                      ByVal largest As Boolean) As BufferedData
            Dim picUrl As Url = LastFmWebApi.GetArtistThumbPictureUrl(artistName, largest)

            If Not picUrl.IsEmpty Then
                Try
                    Dim pictureData As BufferedData = LastFmWebApi.CleanImageData(DownloadManager.DownloadData(picUrl))

                    ' The file is saved only when cleaning produced image bytes, so no empty file
                    ' is written.
                    If pictureData.Value IsNot Nothing Then
                        ImagingHelper.Save(pictureData, targetUrl)
                        Return pictureData
                    End If
                Catch
                End Try
            End If

            Return Nothing
        End Function

    End Class

    ''' <summary>
    ''' Turns SoundCloud search results into playable MediaFile entries.
    ''' </summary>
    Public Class SoundCloud

        ''' <summary>
        ''' A single track object is filled field by field as JSON element names arrive. An end
        ''' element with no name marks the end of one track object. At that point the track is kept
        ''' only if a stream URL was seen, and a new MediaFile is started. The result is sorted so
        ''' the most-liked tracks come first.
        ''' </summary>
        Public Shared Function Search(ByVal query As String) As List(Of MediaFile)
            Dim session As HttpSession = New HttpSession(20000)
            Dim mediaFiles As List(Of MediaFile) = New List(Of MediaFile)()
            ' The query is escaped so that spaces, ampersands and similar characters cannot break
            ' the query string; at most 100 results are requested.
            Dim source As String = session.RequestString("http://api.soundcloud.com/tracks?q=" +
                                                         Uri.EscapeDataString(query) +
                                                         "&limit=100&client_id=YOUR_SOUNDCLOUD_CLIENT_ID")
            Dim track As MediaFile = New MediaFile()
            ' Declared outside the loop because the user name is read later, when the track object
            ' closes, rather than where it is parsed.
            Dim mediaUrl As String = Nothing
            Dim userName As String = Nothing

            Using parser As JsonParser = New JsonParser(source)

                While parser.Read()

                    If parser.NodeType = XmlNodeType.Element Then

                        Select Case parser.Name
                            ' Sets a default origin that a later permalink_url in the same object
                            ' overwrites.
                            Case "kind"
                                track(TagCode.Origin) = "http://soundcloud.com/"
                                Exit Select
                            ' The client id is appended so the stream URL can be requested on its
                            ' own later.
                            Case "stream_url"
                                track.Url =
                                    New Url(parser.ReadString() + "?client_id=YOUR_SOUNDCLOUD_CLIENT_ID")
                                Exit Select
                            Case "title"
                                track(TagCode.Title) = parser.ReadString()
                                Exit Select
                            Case "description"
                                track(TagCode.Comment) = parser.ReadString()
                                Exit Select
                            Case "genre"
                                track(TagCode.Genre) = parser.ReadString()
                                Exit Select
                            Case "label_name"
                                track(TagCode.Publisher) = parser.ReadString()
                                Exit Select
                            Case "created_at"
                                ' If the text cannot be parsed, DateModified becomes
                                ' DateTime.MinValue rather than throwing.
                                DateTime.TryParse(parser.ReadString(), track.DateModified)
                                Exit Select
                            Case "user"

                                ' The nested user object is read with its own sub-tree parser, so
                                ' its fields cannot overwrite the track's fields; only username is
                                ' used, as the artist.
                                Using jsonSubParser As JsonParser = parser.ReadSubTree()

                                    While jsonSubParser.Read()
                                        If jsonSubParser.NodeType = XmlNodeType.Element AndAlso
                                           jsonSubParser.Name = "username" Then
                                            userName = jsonSubParser.ReadString()
                                            track(TagCode.Artist) = userName
                                        End If
                                    End While
                                End Using

                                Exit Select
                            Case "duration"
                                ' An unparsable duration becomes 0.
                                Integer.TryParse(parser.ReadString(), track.Duration)
                                Exit Select
                            Case "likes_count"
                                Dim likesCount As Integer

                                ' The count is zero-padded to six digits so a text sort matches
                                ' numeric order: 42 becomes "000042" and 1500 becomes "001500", so
                                ' 1500 sorts above 42.
                                If Integer.TryParse(parser.ReadString(), likesCount) Then
                                    track(TagCode.Rank) = likesCount.ToString("000000")
                                End If

                                Exit Select
                            Case "permalink_url"

                                mediaUrl = parser.ReadString()
                                track(TagCode.Origin) = mediaUrl
                                Exit Select
                            Case "download_url"
                                Dim downloadUrl As String = parser.ReadString()

                                ' A JSON null arrives here as the literal text "null"; such tracks
                                ' get no download URL.
                                If downloadUrl <> "null" Then
                                    track(TagCode.FileDownloadUrl) = downloadUrl +
                                                                     "?client_id=YOUR_SOUNDCLOUD_CLIENT_ID"
                                End If

                                Exit Select
                            Case "artwork_url"

                                ' Replaces the "-large.jpg" suffix with "-t200x200.jpg" to link a
                                ' larger cover. The picture is a link to its source, not embedded
                                ' data, and its size is left empty.
                                track.Artwork.Add(
                                    New PictureInformation(PictureCategory.FrontCover, "",
                                                           PictureLocations.LinkToSource,
                                                           New Url(parser.ReadString().Replace("-large.jpg",
                                                                                               "-t200x200.jpg")),
                                                           New Size()))
                                Exit Select
                            Case "original_format"
                                track(TagCode.FileFormat) = parser.ReadString()
                                Exit Select
                            Case Else
                                Exit Select
                        End Select
                    ElseIf parser.NodeType = XmlNodeType.EndElement AndAlso
                           parser.Name Is Nothing Then

                        ' The response is not read for audio properties, so kept tracks are given
                        ' fixed values: 128 kbps average, stereo, 44100 Hz.
                        If Not track.Url.IsEmpty Then
                            track.Bitrate = New Bitrate(BitrateType.Avg, 128)
                            track.ChannelCount = 2
                            track.SampleRate = 44100
                            track(TagCode.EpisodeDescription) = String.Format("uploaded by {0}", userName)
                            mediaFiles.Add(track)
                        End If

                        ' A new MediaFile is started after every closed object, including
                        ' discarded ones, so no fields leak into the next track.
                        track = New MediaFile()
                    End If
                End While
            End Using

            ' Sorts on the padded Rank text, descending, so tracks with no likes count (no Rank)
            ' end up apart from the ranked ones.
            mediaFiles.Sort(New MediaFileComparer(TagCode.Rank, SortOrder.Descending))
            Return mediaFiles
        End Function

    End Class

    ''' <summary>
    ''' Finds a Songfacts page for a song, or falls back to a search link.
    ''' </summary>
    Public Class SongFacts

        ''' <summary>
        ''' Fetches the artist's page and checks each detail link in order, returning the first link
        ''' whose text StringHelper.IsSimilar matches trackTitle. The search URL is returned instead
        ''' when the title is empty, when nothing matches, or when any exception occurs, for example
        ''' a Nothing artist or a network failure.
        ''' </summary>
        Public Shared Function GetWebLink(ByVal artist As String, ByVal trackTitle As String) As Url

            Try

                If Not String.IsNullOrEmpty(trackTitle) Then
                    Dim session As HttpSession = New HttpSession(5000)
                    ' The artist name is lowercased, "&" is replaced with "^", the result is
                    ' escaped, and any apostrophe left unescaped is written as %27.
                    Dim source As String =
                        session.RequestString(
                            "http://www.songfacts.com/artist-" + Uri.EscapeDataString(artist.ToLower().Replace("&"c, "^"c)).Replace("'", "%27") + ".php")
                    Dim startIndex As Integer = 0

                    While True
                        startIndex = source.IndexOf("<a href=""/detail.php?id=", startIndex, StringComparison.Ordinal)

                        If startIndex = -1 Then
                            Exit While
                        End If

                        ' The link text is the span between the tag's closing '>' and the next
                        ' '<'.
                        Dim tagEndIndex As Integer = source.IndexOf(">"c, startIndex)

                        If tagEndIndex = -1 Then
                            Exit While
                        End If

                        Dim textStartIndex As Integer = tagEndIndex + 1
                        Dim textEndIndex As Integer = source.IndexOf("<"c, textStartIndex)

                        If textEndIndex = -1 Then
                            Exit While
                        End If

                        If StringHelper.IsSimilar(source.Substring(textStartIndex, textEndIndex - textStartIndex), trackTitle) Then
                            startIndex += 9
                            Dim quoteIndex As Integer = source.IndexOf(""""c, startIndex)

                            If quoteIndex = -1 Then
                                Exit While
                            End If

                            Return New Url("http://www.songfacts.com" + source.Substring(startIndex, quoteIndex - startIndex))
                        End If

                        ' The search resumes after this link's text so the same anchor is never
                        ' matched twice.
                        startIndex = textEndIndex
                    End While
                End If
            Catch
            End Try

            ' If(trackTitle, "") keeps EscapeDataString from receiving Nothing on this fallback
            ' path.
            Return New Url("http://www.songfacts.com/search.php?" + Uri.EscapeDataString(If(trackTitle, "")))
        End Function

    End Class

    ''' <summary>
    ''' Reads artwork candidates from the Google Images result page by searching for quoted keys in
    ''' its embedded data.
    ''' </summary>
    Public Class Google

        ''' <summary>
        ''' Returns the first "ou" URL only if a MIME-type request for it reports image/; otherwise
        ''' returns Url.Empty. A Nothing artistName drops the artist term so only the album is
        ''' searched. A MinPictureSize below 750 asks for medium images ("m"); 750 or more asks for
        ''' large ones ("l").
        ''' </summary>
        Public Shared Function GetArtworkUrl(ByVal artistName As String, ByVal albumName As String) As Url
            Dim session As HttpSession = New HttpSession(5000)
            Dim source As String =
                session.RequestString(
                    "https://www.google.com/images?q=%22" + ((If(artistName Is Nothing, "", (Uri.EscapeDataString(artistName) + "%22+%22")))) +
                    Uri.EscapeDataString(albumName) + "%22&tbs=isz:" + ((If(TaggingSettings.Artwork.MinPictureSize < 750, "m", "l"))) +
                    ",ift:jpg&gbv=2")
            Dim startIndex As Integer = source.IndexOf("""ou"":", StringComparison.Ordinal)

            If startIndex <> -1 Then
                ' Adding 6 skips the six characters of "ou":" so the value starts after its
                ' opening quote; the next "," (a quote followed by a comma) ends it.
                startIndex += 6
                Dim endIndex As Integer = source.IndexOf(""",", startIndex, StringComparison.Ordinal)

                If endIndex <> -1 Then
                    ' Each "%252520" sequence in the URL is turned into a plain space.
                    Dim artworkUrl As Url = New Url(source.Substring(startIndex, endIndex - startIndex).Replace("%252520", " "))
                    Dim mimeType As String = HttpSession.RequestMimeType(artworkUrl, 2500)

                    If mimeType.StartsWith("image/", StringComparison.Ordinal) Then
                        Return artworkUrl
                    End If
                End If
            End If

            Return Url.Empty
        End Function

        ''' <summary>
        ''' Each result is read by finding the keys in a fixed order: "oh" for height, "ou" for the
        ''' source URL, "ow" for width and "tu" for the thumbnail. Every search starts where the
        ''' previous one ended, so the values come from the same result. If any key or terminator is
        ''' missing, the loop stops and returns the links completed so far. Unlike GetArtworkUrl,
        ''' artistName must not be Nothing here, because Uri.EscapeDataString rejects it.
        ''' </summary>
        Public Shared Function GetArtworkList(ByVal artistName As String, ByVal albumName As String) _
            As List(Of ArtworkLink)
            Dim artworkLinkList As List(Of ArtworkLink) = New List(Of ArtworkLink)()
            Dim session As HttpSession = New HttpSession(5000)
            Dim source As String = session.RequestString(
                "https://www.google.com/images?q=%22" + Uri.EscapeDataString(artistName) + "%22+%22" +
                Uri.EscapeDataString(albumName) + "%22&tbs=isz:" + ((If(TaggingSettings.Artwork.MinPictureSize < 750, "m", "l"))) +
                ",ift:jpg&gbv=2")
            Dim startIndex As Integer = source.IndexOf("""oh"":", StringComparison.Ordinal)

            While startIndex <> -1
                ' Adding 5 skips "oh": whose numeric value is unquoted and ends at the next comma.
                startIndex += 5
                Dim endIndex As Integer = source.IndexOf(","c, startIndex)

                If endIndex = -1 Then
                    Exit While
                End If

                Dim link As ArtworkLink = New ArtworkLink()
                ' TryParse means a malformed height cannot throw.
                Integer.TryParse(source.Substring(startIndex, endIndex - startIndex), link.Size.Height)
                startIndex = source.IndexOf("""ou"":", endIndex, StringComparison.Ordinal)

                If startIndex = -1 Then
                    Exit While
                End If

                startIndex += 6
                endIndex = source.IndexOf(""",", startIndex, StringComparison.Ordinal)

                If endIndex = -1 Then
                    Exit While
                End If

                link.SourceUrl = New Url(source.Substring(startIndex, endIndex - startIndex).Replace("%252520", " "))
                ' Width, like height, is an unquoted number that ends at a comma, so the offset is
                ' 5 rather than 6.
                startIndex = source.IndexOf("""ow"":", endIndex, StringComparison.Ordinal)

                If startIndex = -1 Then
                    Exit While
                End If

                startIndex += 5
                endIndex = source.IndexOf(",", startIndex, StringComparison.Ordinal)

                If endIndex = -1 Then
                    Exit While
                End If

                Integer.TryParse(source.Substring(startIndex, endIndex - startIndex), link.Size.Width)
                startIndex = source.IndexOf("""tu"":", endIndex, StringComparison.Ordinal)

                If startIndex = -1 Then
                    Exit While
                End If

                startIndex += 6
                endIndex = source.IndexOf(""",", startIndex, StringComparison.Ordinal)

                If endIndex = -1 Then
                    Exit While
                End If

                link.ThumbUrl = New Url(source.Substring(startIndex, endIndex - startIndex).Replace("?q\u003d", "?q="))
                ' A link is added only after all four keys have been read.
                artworkLinkList.Add(link)
                ' The next result's search starts after this thumbnail value.
                startIndex = source.IndexOf("""oh"":", endIndex, StringComparison.Ordinal)
            End While

            Return artworkLinkList
        End Function

    End Class

    Partial Public Class Concerts

        ''' <summary>
        ''' Raised through OnProgressChanged with an index, a total and the events gathered so far.
        ''' </summary>
        Public Shared Event ProgressChanged As ProgressChangedEventHandler

        ''' <summary>
        ''' True while a rebuild holds resourceLock. Callers check it to decide whether to wait by
        ''' briefly entering the lock.
        ''' </summary>
        Private Shared isCacheRebuilding As Boolean = False
        ''' <summary>
        ''' Set by ChangeLocation only while it waits for a running rebuild, then cleared.
        ''' </summary>
        Private Shared abortCacheRebuild As Boolean = False
        ''' <summary>
        ''' Ensures only one cache rebuild runs at a time and gives other callers something to wait
        ''' on.
        ''' </summary>
        Private Shared resourceLock As Object = New Object()
        ''' <summary>
        ''' Venue list loaded once per process by GetLocations and then reused.
        ''' </summary>
        Private Shared venues As List(Of ConcertVenue) = Nothing

        ''' <summary>
        ''' The daily event cache is stored in this file, separate from the venue list file.
        ''' </summary>
        Private Shared Function GetCacheUrl() As Url
            Return FileLocation.BuildUrl(EnvironmentSettings.ApplicationDataPath, "SongkickCache.dat")
        End Function

        ''' <summary>
        ''' Reuses the local venue file unless the server copy was modified after the local file was
        ''' last written; otherwise it downloads the list and overwrites the file. If the date check
        ''' throws, the local file is still used. Each non-empty line, split at newline characters,
        ''' is read as name;second;third, and only the text before the first '-' is kept as the
        ''' name. For example, "London-UK;a;b" becomes ConcertVenue("London", "a", "b"). A line with
        ''' fewer than three fields throws.
        ''' </summary>
        Public Shared Function GetLocations() As List(Of ConcertVenue)
            If venues Is Nothing Then

                Dim session As HttpSession = New HttpSession(5000)
                Dim locationUrl As Url = FileLocation.BuildUrl(EnvironmentSettings.ApplicationDataPath, "Songkick.dat")

                Dim isLocationCacheValid As Boolean = NativeIO.File.Exists(locationUrl)

                If isLocationCacheValid Then
                    Try
                        ' The cache counts as valid only if the server date is not later than the
                        ' local file's UTC write time.
                        isLocationCacheValid =
                            HttpSession.RequestDateModified("https://updates.example/padfiles/songkick.dat", 1000) <=
                            NativeIO.File.GetLastWriteTimeUtc(locationUrl)
                    Catch
                    End Try
                End If

                Dim values As String = Nothing

                If isLocationCacheValid Then

                    Using stream As FileStream = NativeIO.File.OpenReadStream(
                        locationUrl, FileShare.Read, FileOptions.SequentialScan, False)

                        Using reader As StreamReader = New StreamReader(stream)
                            values = reader.ReadToEnd()
                        End Using
                    End Using
                Else
                    values = session.RequestString("https://updates.example/padfiles/songkick.dat")

                    Using stream As FileStream = NativeIO.File.OpenWriteStream(
                        locationUrl, FileMode.Create, FileAccess.Write, FileShare.None, 4096, False)

                        Using writer As StreamWriter = New StreamWriter(stream)
                            writer.Write(values)
                        End Using
                    End Using
                End If

                venues = New List(Of ConcertVenue)()

                For Each value As String In values.Split(New Char() {ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)
                    Dim splittedValue As String() = value.Split(New Char() {";"c})
                    Dim splittedName As String() = splittedValue(0).Split(New Char() {"-"c})
                    venues.Add(New ConcertVenue(splittedName(0), splittedValue(1), splittedValue(2)))
                Next
            End If

            Return venues
        End Function

        ''' <summary>
        ''' Does nothing when the location differs only in letter case. The cached events belong to
        ''' the old location, so the file is deleted before the new location is stored. If a rebuild
        ''' is running, this first waits for it to finish, so the rebuild cannot write the file
        ''' again after the deletion.
        ''' </summary>
        Public Shared Sub ChangeLocation(ByVal newLocation As String)
            If String.Compare(newLocation, ServicesConfiguration.Concerts.Location,
                              StringComparison.OrdinalIgnoreCase) = 0 Then
                Return
            End If

            If isCacheRebuilding Then
                abortCacheRebuild = True

                ' The empty SyncLock blocks until the rebuilding thread releases the lock; it
                ' serves purely as a wait.
                SyncLock resourceLock
                End SyncLock

                abortCacheRebuild = False
            End If

            Dim castUrl As Url = GetCacheUrl()

            If NativeIO.File.Exists(castUrl) Then
                StorageManager.DeleteFile(castUrl, True, True)
            End If

            ServicesConfiguration.Concerts.Location = newLocation
        End Sub

        ''' <summary>
        ''' Returns at once if a rebuild is already flagged. Otherwise it rebuilds only when the
        ''' cache file is missing or was not written on the current UTC day; any return value from
        ''' SongKickWebApi.GetEvents is not used here.
        ''' </summary>
        Public Shared Sub RefreshCache()
            If isCacheRebuilding Then
                Return
            End If

            ' The flag is set before the lock is taken, so GetEvents and ChangeLocation see the
            ' rebuild immediately and wait.
            isCacheRebuilding = True

            SyncLock resourceLock

                Try
                    Dim castUrl As Url = GetCacheUrl()

                    Dim isCacheValid As Boolean = NativeIO.File.Exists(castUrl)

                    ' Dates are compared in UTC by day. For example, a file written at 23:50 UTC
                    ' yesterday is stale at 00:10 UTC today.
                    If Not isCacheValid OrElse
                       NativeIO.File.GetLastWriteTimeUtc(castUrl).Date <> Date.UtcNow.Date Then

                        If isCacheValid Then
                            StorageManager.DeleteFile(castUrl, True, True)
                        End If

                        SongKickWebApi.GetEvents(ServicesConfiguration.Concerts.Location)
                    End If
                Catch
                    ' don't bother the user with these exceptions
                Finally
                    ' Reset in Finally so a failure cannot leave the flag stuck on and block later
                    ' refreshes.
                    isCacheRebuilding = False
                End Try

            End SyncLock
        End Sub

        Partial Private Class SongKickWebApi


        End Class

        ''' <summary>
        ''' Waits for any running rebuild, then returns an empty list if no location is set. If
        ''' today's cache file exists, events are read from it. Otherwise the method takes the lock
        ''' and asks SongKickWebApi for the events. The file layout is a skipped Int32, then an
        ''' event count, then for each event: name, type, URL, date ticks, venue name, venue
        ''' location, venue URL and a performance count. Each performance then holds an artist name,
        ''' a headline flag and a URL.
        ''' </summary>
        Public Shared Function GetEvents() As List(Of ConcertEvent)
            Dim castUrl As Url = GetCacheUrl()

            If isCacheRebuilding Then

                ' wait for the cache to be rebuilt
                SyncLock resourceLock
                End SyncLock
            End If

            If String.IsNullOrEmpty(ServicesConfiguration.Concerts.Location) Then
                Return New List(Of ConcertEvent)()
            End If

            Dim isCacheValid As Boolean = NativeIO.File.Exists(castUrl)

            If isCacheValid AndAlso
               NativeIO.File.GetLastWriteTimeUtc(castUrl).Date = Date.UtcNow.Date Then

                Dim eventList As List(Of ConcertEvent) = New List(Of ConcertEvent)()

                Using stream As FileStream =
                    NativeIO.File.OpenReadStream(castUrl, FileShare.Read, FileOptions.SequentialScan, False)
                    Using reader As BinaryReader = New BinaryReader(stream)
                        ' The first Int32 is read only to move past it; its value is not used.
                        reader.ReadInt32()
                        Dim eventCount As Integer = reader.ReadInt32()

                        For eventIndex As Integer = 1 To eventCount

                            Dim concertItem As ConcertEvent = New ConcertEvent()
                            concertItem.Name = reader.ReadString()
                            concertItem.Type = reader.ReadString()
                            concertItem.WebsiteUrl = New Url(reader.ReadString())
                            ' The date is rebuilt from stored ticks, so its Kind is Unspecified.
                            concertItem.Date = New Date(reader.ReadInt64())
                            concertItem.Venue.Name = reader.ReadString()
                            concertItem.Venue.Location = reader.ReadString()
                            concertItem.Venue.WebsiteUrl = New Url(reader.ReadString())

                            ' The performance count is read once, as the loop's upper bound,
                            ' before that event's performances are read.
                            For performanceIndex As Integer = 1 To reader.ReadInt32()
                                Dim performance As ConcertPerformance = New ConcertPerformance()
                                performance.ArtistName = reader.ReadString()
                                performance.IsHeadlineBilling = reader.ReadBoolean()
                                performance.WebsiteUrl = New Url(reader.ReadString())
                                concertItem.Performances.Add(performance)
                            Next
                            eventList.Add(concertItem)
                        Next

                        reader.Close()
                    End Using
                End Using
                Return eventList
            End If

            ' Taking the lock makes concurrent callers queue behind a single fetch.
            SyncLock resourceLock
                ' Another caller may have written today's cache while this one waited.
                If NativeIO.File.Exists(castUrl) AndAlso
                   NativeIO.File.GetLastWriteTimeUtc(castUrl).Date = Date.UtcNow.Date Then
                    ' The cache is now current, so this recursive call takes the read path.
                    ' SyncLock is re-entrant, so holding the lock does not block the same thread.
                    Return GetEvents()
                End If

                ' Flagging the rebuild makes other GetEvents callers and ChangeLocation wait on
                ' the lock instead of reading the file.
                isCacheRebuilding = True

                Try
                    Return SongKickWebApi.GetEvents(ServicesConfiguration.Concerts.Location)
                Finally
                    ' Cleared in Finally so a failed fetch does not leave later callers waiting.
                    isCacheRebuilding = False
                End Try
            End SyncLock
        End Function

        ''' <summary>
        ''' Relays progress from index out of total, along with the events gathered so far, to
        ''' ProgressChanged subscribers.
        ''' </summary>
        Private Shared Sub OnProgressChanged(ByVal index As Integer, ByVal total As Integer,
                                             ByVal events As List(Of ConcertEvent))
            RaiseEvent ProgressChanged(index, total, events)
        End Sub

    End Class

End Class
End Namespace
