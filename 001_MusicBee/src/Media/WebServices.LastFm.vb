Imports System.Net
Imports System.Xml

Namespace Media
    Partial Class WebServices

        ''' <summary>
        ''' The keys of the (key, value) pairs that the web lookups return for a release, an artist
        ''' or a track.
        ''' </summary>
        Friend Enum Meta As Byte
            ''' <summary>
            ''' Values count up from 1 in the order listed, so Title is 2, Album 3 and
            ''' AppleStoreAlbumUrl 19, and 0 is no key. GetTopTracks sends these values out as Byte
            ''' keys, so inserting or reordering members changes the key that each member gives.
            ''' </summary>
            Artist = 1
            Title
            Album
            AlbumArtist
            Genre
            YearReleased
            Track
            TrackCount
            Disc
            DiscCount
            PreviewUrl
            AppleArtistPersistentID
            AppleAlbumArtistID
            AppleAlbumID
            AppleTrackID
            AppleTrackDurationMilliseconds
            AppleArtworkUrl
            AppleStoreArtistUrl
            AppleStoreAlbumUrl
        End Enum

        Partial Private Class LastFmWebApi

            ''' <summary>
            ''' Artists similar to the artist, each weighted by its match in percent (0 to 100).
            ''' </summary>
            Public Shared Function GetSimilarArtists(artistName As String) As List(Of WeightedTag)
                ' Filled in the order the artists appear in the answer. The list is empty when the
                ' answer holds no artist element.
                Dim result As New List(Of WeightedTag)
                ' RequestXml gives a reader over the answer. The artist name is escaped so that
                ' spaces and ampersands don't break the query.
                Using xtr = RequestXml(New Net.HttpSession(10000), "https://ws.audioscrobbler.com/2.0/?method=artist.getsimilar&artist=" & Uri.EscapeDataString(artistName) & "&api_key=" & apiKey)
                    ' The entry being filled. Each artist element starts one, and name and match
                    ' elements go to it until the next artist element.
                    Dim current As WeightedTag = Nothing
                    While xtr.Read()
                        If xtr.NodeType <> XmlNodeType.Element Then Continue While
                        Select Case xtr.Name
                            Case "artist"
                                current = New WeightedTag
                                result.Add(current)
                            Case "name"
                                ' A name before the first artist element has no entry and is
                                ' dropped. A later name within the same artist replaces the
                                ' earlier one.
                                If current IsNot Nothing Then current.Name = xtr.ReadString()
                            Case "match"
                                ' GetMatchPercent turns the 0 to 1 match into a whole percent, so
                                ' 0.734 gives 73.
                                If current IsNot Nothing Then current.Weight = GetMatchPercent(xtr.ReadString())
                        End Select
                    End While
                End Using
                Return result
            End Function

            ''' <summary>
            ''' Tracks similar to the track, each named by its title, a NUL and its artist, and
            ''' weighted by its match in percent (0 to 100).
            ''' </summary>
            Public Shared Function GetSimilarTracks(artistName As String, trackTitle As String) As List(Of WeightedTag)
                Dim result As New List(Of WeightedTag)
                Using xtr = RequestXml(New Net.HttpSession(10000), "https://ws.audioscrobbler.com/2.0/?method=track.getsimilar&artist=" & Uri.EscapeDataString(artistName) & "&track=" & Uri.EscapeDataString(trackTitle) & "&api_key=" & apiKey)
                    ' State for one track: the title and match read so far. Both are reset at each
                    ' track element, so one track's values don't reach the next.
                    Dim title As String = Nothing
                    Dim match As Integer = 0
                    ' True between an artist start element and its end element, which tells the
                    ' artist's name apart from the track's own name.
                    Dim inArtist As Boolean = False
                    While xtr.Read()
                        ' Checked before the element filter below, because that filter skips end
                        ' elements.
                        If xtr.NodeType = XmlNodeType.EndElement AndAlso xtr.Name = "artist" Then inArtist = False
                        If xtr.NodeType <> XmlNodeType.Element Then Continue While
                        Select Case xtr.Name
                            Case "track"
                                title = Nothing
                                match = 0
                            Case "artist"
                                inArtist = True
                            Case "match"
                                ' The entry takes the match read before the artist's name in the
                                ' same track, or 0 when none came first.
                                match = GetMatchPercent(xtr.ReadString())
                            Case "name"
                                If inArtist Then
                                    ' Example: title "Song", artist "Band" and match 0.8 give the
                                    ' name "Song" & NUL & "Band" and the weight 80.
                                    result.Add(New WeightedTag(title & ControlChars.NullChar & xtr.ReadString(), match))
                                Else
                                    ' A name outside an artist is the track's title. It is kept
                                    ' until the artist's name completes the entry.
                                    title = xtr.ReadString()
                                End If
                        End Select
                    End While
                End Using
                Return result
            End Function

            ''' <summary>
            ''' The track's tags sorted into the lists of GetTagList (general, genre, occasion, mood,
            ''' grouping, custom 1, custom 2). When a genre is asked for and the track's tags hold
            ''' none, the album's and then the artist's tags give it. Without other tags asked for,
            ''' only the genre list is filled. Nothing when no tags were found.
            ''' </summary>
            Public Shared Function GetTrackTags(artistName As String, trackTitle As String, albumName As String, includeGenre As Boolean, includeOtherTags As Boolean) As List(Of String)()
                ' The escaped artist part is shared by the track, album and artist queries below.
                Dim artist As String = "&artist=" & Uri.EscapeDataString(artistName)
                ' One session serves every request of this call, and ThrottleRequest runs before
                ' each of them, up to three per call.
                Dim httpSession As New Net.HttpSession(10000)
                ThrottleRequest()
                ' GetTagList gives the lists indexed as in the summary, so index 1 is the genre
                ' list. Nothing stands for no tags found.
                Dim result As List(Of String)() = GetTagList(httpSession.RequestXml("https://ws.audioscrobbler.com/2.0/?method=track.gettoptags" & artist & "&track=" & Uri.EscapeDataString(trackTitle) & "&api_key=" & apiKey))
                ' The fallback runs only when genres are wanted and the track gave either no
                ' result or an empty genre list.
                If includeGenre AndAlso (result Is Nothing OrElse result(1).Count = 0) Then
                    Dim queries As New List(Of String)
                    ' The album is asked first, and only when it has a name. The artist is always
                    ' asked last.
                    If Not String.IsNullOrEmpty(albumName) Then queries.Add("album.gettoptags" & artist & "&album=" & Uri.EscapeDataString(albumName))
                    queries.Add("artist.gettoptags" & artist)
                    For Each query As String In queries
                        ThrottleRequest()
                        Dim fallback As List(Of String)() = GetTagList(httpSession.RequestXml("https://ws.audioscrobbler.com/2.0/?method=" & query & "&api_key=" & apiKey))
                        ' The first fallback with genres ends the search. With no track result it
                        ' becomes the whole result; otherwise only its genre list replaces the
                        ' track's, and the track's other lists stay. Example: a track with only
                        ' mood tags and an album tagged rock and pop give the track's moods and
                        ' the album's rock and pop.
                        If fallback IsNot Nothing AndAlso fallback(1).Count > 0 Then
                            If result Is Nothing Then result = fallback Else result(1) = fallback(1)
                            Exit For
                        End If
                    Next
                End If
                ' Without other tags, every list except index 1 is emptied, and the array keeps
                ' its length. A Nothing result stays Nothing.
                If result IsNot Nothing AndAlso Not includeOtherTags Then
                    For i As Integer = 0 To result.Length - 1
                        If i <> 1 Then result(i).Clear()
                    Next
                End If
                Return result
            End Function

            ''' <summary>
            ''' One page of the most played tracks with the tag: each track as its (key, value) pairs
            ''' of title and artist.
            ''' </summary>
            Public Shared Function GetTopTracks(tag As String, page As Integer, limit As Integer) As KeyValuePair(Of Byte, String)()()
                Dim result As New List(Of KeyValuePair(Of Byte, String)())
                ' page and limit are written into the query as they are. Their range is not
                ' checked here.
                Using xtr = RequestXml(New Net.HttpSession(10000), "https://ws.audioscrobbler.com/2.0/?method=tag.gettoptracks&tag=" & Uri.EscapeDataString(tag) & "&page=" & page & "&limit=" & limit & "&api_key=" & apiKey)
                    ' The title of the current track, cleared at each track element.
                    Dim title As String = Nothing
                    Dim inArtist As Boolean = False
                    While xtr.Read()
                        ' As in GetSimilarTracks, the end of an artist is caught before end
                        ' elements are skipped.
                        If xtr.NodeType = XmlNodeType.EndElement AndAlso xtr.Name = "artist" Then inArtist = False
                        If xtr.NodeType <> XmlNodeType.Element Then Continue While
                        Select Case xtr.Name
                            Case "track"
                                title = Nothing
                            Case "artist"
                                inArtist = True
                            Case "name"
                                If inArtist Then
                                    ' Each track becomes a two-pair array, title first and artist
                                    ' second. The title is Nothing when no name came before the
                                    ' artist's name.
                                    result.Add({New KeyValuePair(Of Byte, String)(Meta.Title, title), New KeyValuePair(Of Byte, String)(Meta.Artist, xtr.ReadString())})
                                Else
                                    title = xtr.ReadString()
                                End If
                        End Select
                    End While
                End Using
                Return result.ToArray()
            End Function


#Region "Scrobbling"
            ''' <summary>
            ''' The shared secret that signs authenticated calls, issued with the api key.
            ''' </summary>
            Private Const apiSecret As String = "YOUR_LASTFM_API_SECRET"
            ''' <summary>
            ''' Nothing until a login succeeds. EnsureSession logs in again whenever it is Nothing,
            ''' and SaveConnectionDetails clears it.
            ''' </summary>
            Private Shared sessionKey As String
            ''' <summary>
            ''' Whether the last pending send failed to reach last.fm. It makes the down and resumed
            ''' events fire only when this state changes.
            ''' </summary>
            Private Shared isServiceDown As Boolean
            ''' <summary>
            ''' Held while the scrobble log is appended to, or read and rewritten. This keeps an
            ''' append from falling between a read and a rewrite and being lost.
            ''' </summary>
            Private Shared ReadOnly scrobbleLock As New Object

            ''' <summary>
            ''' Set by a successful Login and used by EnsureSession to log in again.
            ''' </summary>
            Public Shared Property Username As String
            Public Shared Property Password As String

            ''' <summary>
            ''' New credentials: the session of the old ones is dropped, so the next call logs in
            ''' again.
            ''' </summary>
            Public Shared Sub SaveConnectionDetails()
                ' Only the session is cleared. The current Username and Password are used at the
                ' next EnsureSession.
                sessionKey = Nothing
            End Sub

            ''' <summary>
            ''' Opens a session for the user. On success the credentials are kept for the later
            ''' calls.
            ''' </summary>
            Public Shared Function Login(username As String, password As String, silent As Boolean) As WebServiceLoginStatus
                ' Empty credentials fail at once, with no request.
                If String.IsNullOrEmpty(username) OrElse String.IsNullOrEmpty(password) Then Return WebServiceLoginStatus.InvalidUsernamePassword
                Try
                    ' The login call is signed but carries no session key.
                    Dim response As String = CallSigned(New SortedDictionary(Of String, String)(StringComparer.Ordinal) From {
                        {"method", "auth.getMobileSession"}, {"username", username}, {"password", password}}, False)
                    ' The first key element of the answer is the session key. An answer without
                    ' one counts as failed.
                    Dim key As String = GetElementText(response, "key")
                    If String.IsNullOrEmpty(key) Then Return WebServiceLoginStatus.Failed
                    ' The session and credentials are stored only on success, so a failed login
                    ' leaves the earlier ones in place.
                    sessionKey = key
                    LastFmWebApi.Username = username
                    LastFmWebApi.Password = password
                    Return WebServiceLoginStatus.Success
                Catch ex As WebException
                    ' A WebException with a response means the server answered with an error,
                    ' which is taken as wrong credentials. One without a response means no answer
                    ' came.
                    If ex.Response IsNot Nothing Then Return WebServiceLoginStatus.InvalidUsernamePassword
                    If Not silent Then ErrorHandler.LogError(ex)
                    ' With no answer, the connection state decides between UnableToConnect and
                    ' Offline. Exceptions other than WebException leave this method.
                    Return If(Net.ConnectionManager.IsInternetConnected(), WebServiceLoginStatus.UnableToConnect, WebServiceLoginStatus.Offline)
                End Try
            End Function

            ''' <summary>
            ''' Tells last.fm what is playing now. It runs in the background; a failure is only
            ''' logged.
            ''' </summary>
            Public Shared Sub NotifyNowPlaying(file As MediaFile)
                ' Tags are read here on the calling thread, before the task starts. The duration
                ' is divided by 1000 with integer division, so 215,400 gives 215. No timestamp is
                ' sent for now playing.
                Dim parameters As SortedDictionary(Of String, String) = GetTrackParameters("track.updateNowPlaying", file(TagCode.Artist), file(TagCode.Title), file(TagCode.Album), CLng(file.Duration) \ 1000, Nothing)
                Task.Factory.StartNew(
                    Sub()
                        Try
                            ' The session is checked inside the task, so a login doesn't block the
                            ' caller. Without a session nothing is sent.
                            If EnsureSession() Then CallSigned(parameters, True)
                        Catch ex As Exception
                            ErrorHandler.LogError(ex)
                        End Try
                    End Sub)
            End Sub

            ''' <summary>
            ''' Scrobbles a play that ends now. A delayed play, or one that can't be sent, waits in the
            ''' scrobble log and goes with the next play sent.
            ''' </summary>
            Public Shared Sub Submit(file As MediaFile, delayed As Boolean)
                ' One tab-separated log line: the Unix seconds now, artist, title, album and the
                ' duration in whole seconds. SubmitPendingScrobbles reads the fields back in this
                ' order.
                Dim play As String = String.Join(ControlChars.Tab, {CStr(DateTimeOffset.UtcNow.ToUnixTimeSeconds()), file(TagCode.Artist), file(TagCode.Title), file(TagCode.Album), CStr(CLng(file.Duration) \ 1000)})
                SyncLock scrobbleLock
                    ' Appended under the lock so it can't fall between the read and the rewrite in
                    ' SubmitPendingScrobbles.
                    IO.File.AppendAllLines(CStr(LastFm.ScrobbleLogUrl), {play})
                End SyncLock
                ' A play that isn't delayed starts a background send of the whole log, including
                ' this play. A delayed play waits for the next such send or for CloseScrobbler.
                If Not delayed Then Task.Factory.StartNew(AddressOf SubmitPendingScrobbles)
            End Sub

            ''' <summary>
            ''' Sends the plays of the scrobble log, oldest first, and empties it. When last.fm can't
            ''' be reached the plays stay, and the service is reported down until a later send works.
            ''' </summary>
            Friend Shared Sub SubmitPendingScrobbles()
                ' The whole send runs under the lock, so only one send touches the log at a time.
                SyncLock scrobbleLock
                    Dim logPath As String = CStr(LastFm.ScrobbleLogUrl)
                    ' No log file means no plays are waiting.
                    If Not IO.File.Exists(logPath) Then Return
                    Dim pending As New List(Of String)(IO.File.ReadAllLines(logPath))
                    Try
                        ' Without a session nothing is sent, and Finally still writes the lines
                        ' back unchanged.
                        If Not EnsureSession() Then Return
                        Do While pending.Count > 0
                            ' Fields: 0 timestamp, 1 artist, 2 title, 3 album, 4 duration, as
                            ' Submit writes them.
                            Dim play As String() = pending(0).Split(ControlChars.Tab)
                            ' A line with fewer than five fields is dropped without a request.
                            If play.Length >= 5 Then CallSigned(GetTrackParameters("track.scrobble", play(1), play(2), play(3), CLng(play(4)), play(0)), True)
                            ' The oldest line is removed only after its call returns. On a
                            ' failure, that line and all later lines stay for the next send.
                            pending.RemoveAt(0)
                        Loop
                        ' Reached only when every line went out. The resumed event fires once,
                        ' after a down period.
                        If isServiceDown Then isServiceDown = False : LastFm.OnScrobbleServiceResumed()
                    Catch ex As WebException
                        ' Only a WebException marks the service down, and the event fires once.
                        ' Other exceptions pass on after Finally has run.
                        If Not isServiceDown Then isServiceDown = True : LastFm.OnScrobbleServiceDown()
                    Finally
                        ' Runs on every exit, including the Return above. An emptied log is
                        ' deleted; otherwise the unsent lines replace its contents.
                        If pending.Count = 0 Then IO.File.Delete(logPath) Else IO.File.WriteAllLines(logPath, pending)
                    End Try
                End SyncLock
            End Sub

            ''' <summary>
            ''' On closing, the plays still waiting are sent once more.
            ''' </summary>
            Public Shared Sub CloseScrobbler()
                Try
                    ' Exceptions are only logged, so closing goes on when the final send fails.
                    SubmitPendingScrobbles()
                Catch ex As Exception
                    ErrorHandler.LogError(ex)
                End Try
            End Sub

            ''' <summary>
            ''' Loves or bans a track on last.fm, or withdraws the love or ban when reset.
            ''' </summary>
            Public Shared Sub SetRating(artistName As String, trackTitle As String, rating As LastFmRating, reset As Boolean)
                Dim method As String
                ' Only Love and Ban have a call. Any other rating returns with no request.
                Select Case rating
                    Case LastFmRating.Love : method = If(reset, "track.unlove", "track.love")
                    Case LastFmRating.Ban : method = If(reset, "track.unban", "track.ban")
                    Case Else : Return
                End Select
                ' Without a session no request is made. A WebException from the call itself
                ' reaches the caller.
                If Not EnsureSession() Then Return
                CallSigned(New SortedDictionary(Of String, String)(StringComparer.Ordinal) From {{"method", method}, {"artist", artistName}, {"track", trackTitle}}, True)
            End Sub

            Private Shared Function EnsureSession() As Boolean
                ' The login is silent and its status is not used; success shows only as a set
                ' session key. With empty saved credentials, Login fails without a request.
                If sessionKey Is Nothing Then Login(Username, Password, True)
                Return sessionKey IsNot Nothing
            End Function

            Private Shared Function GetTrackParameters(method As String, artistName As String, trackTitle As String, albumName As String, durationSeconds As Long, timestamp As String) As SortedDictionary(Of String, String)
                ' The ordinal comparer keeps the names in the order in which CallSigned signs
                ' them.
                Dim parameters As New SortedDictionary(Of String, String)(StringComparer.Ordinal) From {{"method", method}, {"artist", artistName}, {"track", trackTitle}}
                ' An empty album, a duration of 0 or less and a Nothing timestamp are all left out
                ' of the call.
                If Not String.IsNullOrEmpty(albumName) Then parameters.Add("album", albumName)
                If durationSeconds > 0 Then parameters.Add("duration", CStr(durationSeconds))
                If timestamp IsNot Nothing Then parameters.Add("timestamp", timestamp)
                Return parameters
            End Function

            ''' <summary>
            ''' Posts a signed call: the api signature is the MD5 of the parameters in name order,
            ''' each name followed by its value, then the shared secret.
            ''' </summary>
            Private Shared Function CallSigned(parameters As SortedDictionary(Of String, String), withSession As Boolean) As String
                ' The key and session are added to the caller's dictionary, so they are signed and
                ' posted along with the rest.
                parameters("api_key") = apiKey
                If withSession Then parameters("sk") = sessionKey
                Dim signature As New Text.StringBuilder()
                Dim postData As New Text.StringBuilder()
                ' Both strings come from one pass in ordinal name order. The signature takes the
                ' raw values and the post data takes escaped ones. Example: method track.love,
                ' artist A and track T with a session sort as api_key, artist, method, sk, track.
                ' The signature text is then "api_key" and its value, "artistA",
                ' "methodtrack.love", "sk" and its value, "trackT", then the secret.
                For Each parameter As KeyValuePair(Of String, String) In parameters
                    signature.Append(parameter.Key).Append(parameter.Value)
                    postData.Append(parameter.Key).Append("="c).Append(Uri.EscapeDataString(parameter.Value)).Append("&"c)
                Next
                signature.Append(apiSecret)
                ' api_sig ends the post data and is not itself part of the signature.
                postData.Append("api_sig=").Append(GetMd5(signature.ToString()))
                ThrottleRequest()
                Return New Net.HttpSession(10000).RequestXml(New Url("https://ws.audioscrobbler.com/2.0/"), postData.ToString())
            End Function

            Private Shared Function GetMd5(value As String) As String
                Using md5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
                    ' The hash is taken over the UTF-8 bytes of the text. Each byte of the hash
                    ' becomes two lowercase hex digits, giving 32 characters.
                    Dim hash As Byte() = md5.ComputeHash(Text.Encoding.UTF8.GetBytes(value))
                    Return String.Concat(Array.ConvertAll(hash, Function(b) b.ToString("x2")))
                End Using
            End Function

            Private Shared Function GetElementText(xml As String, elementName As String) As String
                ' XmlNodeType.Document makes the reader parse the string as a whole document.
                Using xtr As New XmlTextReader(xml, XmlNodeType.Document, Nothing)
                    While xtr.Read()
                        ' The first element with that name, at any depth, wins, and ReadString
                        ' gives its text. The result is Nothing when the name never appears.
                        If xtr.NodeType = XmlNodeType.Element AndAlso xtr.Name = elementName Then Return xtr.ReadString()
                    End While
                End Using
                Return Nothing
            End Function
#End Region

#Region "Artist profile and pictures"
            ''' <summary>
            ''' The artist's profile as last.fm has it: the biography (the summary or the full text,
            ''' as asked), the play count and the picture url.
            ''' </summary>
            Public Shared Function GetArtistBiography(artistName As String, loadFlags As ArtistProfileAttributes) As ItemMetadata
                ' PictureUrl starts empty, so a profile without a matching image still has an
                ' empty url rather than Nothing.
                Dim result As New ItemMetadata With {.Name = artistName, .PictureUrl = Url.Empty}
                Dim xml As String = New Net.HttpSession(10000).RequestXml("https://ws.audioscrobbler.com/2.0/?method=artist.getinfo&artist=" & Uri.EscapeDataString(artistName) & "&api_key=" & apiKey)
                Dim summary As String = Nothing, content As String = Nothing
                Using xtr As New XmlTextReader(xml, XmlNodeType.Document, Nothing)
                    ' True inside the similar element, whose artists carry their own play counts
                    ' and images. Everything in it is skipped.
                    Dim inSimilar As Boolean = False
                    While xtr.Read()
                        ' The end of similar is caught before the filter below, because that
                        ' filter skips end elements.
                        If xtr.NodeType = XmlNodeType.EndElement AndAlso xtr.Name = "similar" Then inSimilar = False
                        If xtr.NodeType <> XmlNodeType.Element OrElse inSimilar Then Continue While
                        Select Case xtr.Name
                            Case "similar" : inSimilar = True
                            ' TryParse leaves 0 when the text isn't a number.
                            Case "playcount" : Integer.TryParse(xtr.ReadString(), result.PlayCount)
                            Case "summary" : summary = xtr.ReadString()
                            Case "content" : content = xtr.ReadString()
                            Case "image"
                                If (loadFlags And ArtistProfileAttributes.Picture) <> 0 Then
                                    ' The size attribute is read before ReadString, because
                                    ' ReadString moves the reader past the element.
                                    Dim size As String = xtr.GetAttribute("size")
                                    Dim imageUrl As String = xtr.ReadString()
                                    ' Only the extralarge and mega sizes are taken. When both
                                    ' appear, the one listed last wins.
                                    If imageUrl.Length > 0 AndAlso (size = "extralarge" OrElse size = "mega") Then result.PictureUrl = New Url(imageUrl)
                                End If
                        End Select
                    End While
                End Using
                ' The full text is used only when it is asked for and present. When it is asked
                ' for but empty, the summary below is used instead.
                If (loadFlags And ArtistProfileAttributes.BiographyFull) <> 0 AndAlso Not String.IsNullOrEmpty(content) Then
                    result.WikiText = content.Trim()
                    result.WikiTextIsSummary = False
                ElseIf (loadFlags And (ArtistProfileAttributes.BiographyFull Or ArtistProfileAttributes.BiographySummary)) <> 0 Then
                    result.WikiText = If(summary, "").Trim()
                    result.WikiTextIsSummary = True
                End If
                Return result
            End Function

            ''' <summary>
            ''' The artist's pictures that last.fm lists: its largest picture (there is one page).
            ''' </summary>
            Public Shared Function GetArtistPictureUrls(artistName As String, page As Integer, maximumSize As Size) As Url()
                ' There is only one page: any page above 1 is empty, and a page of 0 or below is
                ' treated as the first.
                If page > 1 Then Return New Url() {}
                Dim pictureUrl As Url = GetArtistThumbPictureUrl(artistName, True)
                Return If(pictureUrl.IsEmpty, New Url() {}, New Url() {pictureUrl})
            End Function

            ''' <summary>
            ''' The url of the artist's picture: the largest size, or the large one.
            ''' </summary>
            Public Shared Function GetArtistThumbPictureUrl(artistName As String, largest As Boolean) As Url
                Dim xml As String = New Net.HttpSession(10000).RequestXml("https://ws.audioscrobbler.com/2.0/?method=artist.getinfo&artist=" & Uri.EscapeDataString(artistName) & "&api_key=" & apiKey)
                Dim result As Url = Url.Empty
                Using xtr As New XmlTextReader(xml, XmlNodeType.Document, Nothing)
                    While xtr.Read()
                        ' Reading stops at the similar element, so images of similar artists never
                        ' count.
                        If xtr.NodeType = XmlNodeType.Element AndAlso xtr.Name = "similar" Then Exit While
                        If xtr.NodeType = XmlNodeType.Element AndAlso xtr.Name = "image" Then
                            Dim size As String = xtr.GetAttribute("size")
                            Dim imageUrl As String = xtr.ReadString()
                            ' With largest false, only a large image counts. With largest true,
                            ' large, extralarge and mega all count and the last one listed wins;
                            ' large, extralarge and mega in that order give mega.
                            If imageUrl.Length > 0 AndAlso (size = "large" OrElse (largest AndAlso (size = "extralarge" OrElse size = "mega"))) Then result = New Url(imageUrl)
                        End If
                    End While
                End Using
                Return result
            End Function

            ''' <summary>
            ''' The downloaded data when it holds a picture; an empty answer or a page of text from
            ''' the image server gives Nothing.
            ''' </summary>
            Public Shared Function CleanImageData(data As BufferedData) As BufferedData
                ' Missing or empty data gives Nothing before any decoding.
                If data.Value Is Nothing OrElse data.Length = 0 Then Return Nothing
                Try
                    ' The stream spans only the first Length bytes of the buffer. Image.FromStream
                    ' throws ArgumentException when the bytes are not an image it can read, such
                    ' as a page of text.
                    Using stream As New IO.MemoryStream(data.Value, 0, data.Length), picture As Image = Image.FromStream(stream)
                        ' A picture that decodes with no width or no height is treated as no
                        ' picture.
                        If picture.Width = 0 OrElse picture.Height = 0 Then Return Nothing
                    End Using
                Catch ex As ArgumentException
                    Return Nothing
                End Try
                ' The same data is returned; decoding the image served only as a check.
                Return data
            End Function
#End Region

            ''' <summary>
            ''' A last.fm match (0 to 1) in percent.
            ''' </summary>
            Private Shared Function GetMatchPercent(match As String) As Integer
                Dim value As Double
                ' Parsing uses the invariant culture, so the decimal sign is a point on any
                ' system. Text that doesn't parse gives 0.
                If Not Double.TryParse(match, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, value) Then Return 0
                ' Math.Round rounds halves to even, so 0.125 gives 12 and 0.734 gives 73. The
                ' value is not clamped, so a match above 1 gives more than 100.
                Return CInt(Math.Round(value * 100))
            End Function

        End Class
    End Class
End Namespace
