' Last.fm (ws.audioscrobbler.com/2.0/), as the player calls it: sessions for the users of
' users.tsv (auth.getMobileSession, the call signed with the shared secret of keys.tsv), now
' playing, scrobbles, loves and bans kept per user in the state folder (lastfm/USER/*.tsv), the
' user's loved and recent tracks read back from there, and the artist, album, track and tag data of
' artists.tsv, albums.tsv and tracks.tsv with play counts from the kept scrobbles.
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Answers Last.fm API 2.0 calls from the local tables and per-user files under the state folder
''' instead of the live service. Answer checks the path and api_key first. The signed write methods
''' then pass through Signature, a session lookup in sessions.tsv and Keep. The read methods are
''' built from Catalogue rows, with listener and play counts taken only from the scrobbles kept
''' here. Every read or write of those state files happens under stateLock.
''' </summary>
Friend NotInheritable Class LastFm

    Private Shared ReadOnly stateLock As New Object
    Private Shared ReadOnly invariant As CultureInfo = CultureInfo.InvariantCulture

    Public Shared Function Answer(request As Request) As Reply
        If request.Path.TrimEnd("/"c) <> "/2.0" Then Return Reply.NotFound()
        If request.Value("api_key") <> Catalogue.Key("lastfm", "api_key") Then Return Failed(10, "Invalid API key", 403)
        Dim method As String = If(request.Value("method"), "").ToLowerInvariant()
        Select Case method
            Case "auth.getmobilesession", "track.updatenowplaying", "track.scrobble", "track.love", "track.unlove", "track.ban", "track.unban"
                If request.Value("api_sig") <> Signature(request) Then Return Failed(13, "Invalid method signature supplied", 403)
                If method = "auth.getmobilesession" Then Return Login(request.Value("username"), request.Value("password"))
                Dim user As String = SessionUser(request.Value("sk"))
                If user Is Nothing Then Return Failed(9, "Invalid session key - Please re-authenticate", 403)
                Dim answered As Reply = Reply.Xml(Ok(Keep(user, method, request)))
                answered.Note = method & " user=" & user
                Return answered
            Case "user.getlovedtracks" : Return LovedTracks(request.Value("user"), Number(request.Value("page"), 1), Number(request.Value("limit"), 50))
            Case "user.getrecenttracks" : Return RecentTracks(request.Value("user"), Number(request.Value("page"), 1), Number(request.Value("limit"), 50))
            Case "artist.getinfo", "artist.gettoptags", "artist.getsimilar"
                Dim artist = Catalogue.Find(Catalogue.Artists, "name", request.Value("artist"))
                If artist Is Nothing Then Return Failed(6, "The artist you supplied could not be found", 400)
                If method = "artist.getinfo" Then Return Reply.Xml(Ok(ArtistInfo(request, artist)))
                If method = "artist.gettoptags" Then Return Reply.Xml(Ok(<toptags artist=<%= artist("name") %>><%= Tags(artist("tags")) %></toptags>))
                Return Reply.Xml(Ok(<similarartists artist=<%= artist("name") %>>
                                        <%= From similar In Catalogue.Weighted(artist("similar")) Select
                                            <artist><name><%= similar.Key %></name><match><%= similar.Value.ToString(invariant) %></match><%= Images(request, ArtistPicture(similar.Key)) %></artist> %>
                                    </similarartists>))
            Case "album.getinfo", "album.gettoptags"
                Dim album = Catalogue.FindAlbum(request.Value("artist"), request.Value("album"))
                If album Is Nothing Then Return Failed(6, "Album not found", 400)
                If method = "album.gettoptags" Then Return Reply.Xml(Ok(<toptags artist=<%= album("artist") %> album=<%= album("album") %>><%= Tags(album("tags")) %></toptags>))
                Return Reply.Xml(Ok(<album>
                                        <name><%= album("album") %></name><artist><%= album("artist") %></artist><mbid><%= album("mbid") %></mbid>
                                        <releasedate><%= album("date") %></releasedate>
                                        <%= Images(request, album("cover")) %>
                                        <tracks><%= From track In Catalogue.AlbumTracks(album) Select
                                                    <track rank=<%= track("track") %>><name><%= track("title") %></name><duration><%= CInt(track("ms")) \ 1000 %></duration><artist><name><%= track("artist") %></name></artist></track> %></tracks>
                                        <toptags><%= Tags(album("tags")) %></toptags>
                                    </album>))
            Case "track.getinfo", "track.gettoptags", "track.getsimilar"
                Dim track = Catalogue.FindTrack(request.Value("artist"), request.Value("track"))
                If track Is Nothing Then Return Failed(6, "Track not found", 400)
                If method = "track.gettoptags" Then Return Reply.Xml(Ok(<toptags artist=<%= track("artist") %> track=<%= track("title") %>><%= Tags(track("tags")) %></toptags>))
                If method = "track.getsimilar" Then Return Reply.Xml(Ok(SimilarTracks(track)))
                Dim album = Catalogue.AlbumOf(track)
                Return Reply.Xml(Ok(<track>
                                        <name><%= track("title") %></name><mbid><%= track("recording") %></mbid><duration><%= track("ms") %></duration>
                                        <listeners><%= Listeners(track("artist"), track("title")) %></listeners><playcount><%= PlayCount(track("artist"), track("title")) %></playcount>
                                        <artist><name><%= track("artist") %></name></artist>
                                        <album position=<%= track("track") %>><artist><%= album("artist") %></artist><title><%= album("album") %></title><%= Images(request, album("cover")) %></album>
                                        <toptags><%= Tags(track("tags")) %></toptags>
                                    </track>))
            Case "tag.gettoptracks" : Return TopTracks(If(request.Value("tag"), ""), Number(request.Value("page"), 1), Number(request.Value("limit"), 50))
        End Select
        Return Failed(3, "Invalid Method - No method with that name in this package", 400)
    End Function

#Region "Sessions and what users send"
    ''' <summary>The MD5 of the parameters in name order, each name followed by its value, then the shared secret.</summary>
    Private Shared Function Signature(request As Request) As String
        Dim text As New StringBuilder()
        For Each name As String In request.Values.Keys.Where(Function(n) n <> "api_sig" AndAlso n <> "format" AndAlso n <> "callback").OrderBy(Function(n) n, StringComparer.Ordinal)
            text.Append(name).Append(request.Values(name))
        Next
        text.Append(Catalogue.Key("lastfm", "secret"))
        Using md5 As MD5 = MD5.Create()
            Return String.Concat(md5.ComputeHash(Encoding.UTF8.GetBytes(text.ToString())).Select(Function(b) b.ToString("x2")))
        End Using
    End Function

    Private Shared Function Login(username As String, password As String) As Reply
        Dim user = Catalogue.Find(Catalogue.Users, "user", username)
        If user Is Nothing OrElse user("password") <> password Then
            Dim refused As Reply = Failed(4, "Authentication Failed - You do not have permissions to access the service", 403)
            refused.Note &= " user=" & username
            Return refused
        End If
        Dim key As String = Guid.NewGuid().ToString("N")
        SyncLock stateLock
            AppendLine(Path.Combine(StateFolder("lastfm"), "sessions.tsv"), {key, user("user")})
        End SyncLock
        Dim answered As Reply = Reply.Xml(Ok(<session><name><%= user("user") %></name><key><%= key %></key><subscriber>0</subscriber></session>))
        answered.Note = "session for " & user("user")
        Return answered
    End Function

    Private Shared Function SessionUser(key As String) As String
        SyncLock stateLock
            For Each row In ReadLines(Path.Combine(StateFolder("lastfm"), "sessions.tsv"))
                If row(0) = key Then Return row(1)
            Next
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>Keeps a now playing, scrobble, love or ban of the user (and takes back an unlove or unban).</summary>
    Private Shared Function Keep(user As String, method As String, request As Request) As XElement
        Dim artist As String = request.Value("artist"), title As String = request.Value("track")
        Dim album As String = If(request.Value("album"), "")
        Dim folder As String = StateFolder("lastfm", user)
        SyncLock stateLock
            Select Case method
                Case "track.updatenowplaying"
                    File.WriteAllText(Path.Combine(folder, "nowplaying.tsv"), String.Join(ControlChars.Tab, {UnixNow(), artist, title, album, If(request.Value("duration"), "")}) & vbLf)
                    ' Names are echoed back unchanged with corrected="0", so no autocorrection is
                    ' ever reported, unlike Last.fm, which may correct artist, track and album
                    ' names.
                    Return <nowplaying><track corrected="0"><%= title %></track><artist corrected="0"><%= artist %></artist><album corrected="0"><%= album %></album><ignoredMessage code="0"/></nowplaying>
                Case "track.scrobble"
                    ' Only one scrobble is taken per call, from the plain artist, track, album and
                    ' timestamp parameters, and it is always reported as accepted. Last.fm takes
                    ' batches of up to 50 scrobbles as indexed parameters such as artist[0] and
                    ' timestamp[0], which this code never reads.
                    Dim timestamp As String = request.Value("timestamp")
                    AppendLine(Path.Combine(folder, "scrobbles.tsv"), {timestamp, artist, title, album, If(request.Value("duration"), "")})
                    Return <scrobbles accepted="1" ignored="0"><scrobble><track corrected="0"><%= title %></track><artist corrected="0"><%= artist %></artist><album corrected="0"><%= album %></album><timestamp><%= timestamp %></timestamp><ignoredMessage code="0"/></scrobble></scrobbles>
                Case Else
                    Dim listPath As String = Path.Combine(folder, If(method.EndsWith("love", StringComparison.Ordinal), "loved.tsv", "banned.tsv"))
                    Dim kept = ReadLines(listPath).Where(Function(row) Not (String.Equals(row(1), artist, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(row(2), title, StringComparison.OrdinalIgnoreCase))).ToList()
                    If Not method.StartsWith("track.un", StringComparison.Ordinal) Then kept.Insert(0, {UnixNow(), artist, title})
                    File.WriteAllLines(listPath, kept.Select(Function(row) String.Join(ControlChars.Tab, row)))
                    Return Nothing
            End Select
        End SyncLock
    End Function

    ''' <summary>The user's loved tracks, the last loved first.</summary>
    Private Shared Function LovedTracks(username As String, page As Integer, limit As Integer) As Reply
        Dim user = Catalogue.Find(Catalogue.Users, "user", username)
        If user Is Nothing Then Return Failed(6, "User not found", 400)
        Dim loved As List(Of String())
        SyncLock stateLock
            loved = ReadLines(Path.Combine(StateFolder("lastfm", user("user")), "loved.tsv"))
        End SyncLock
        Return Reply.Xml(Ok(<lovedtracks user=<%= user("user") %> page=<%= page %> perPage=<%= limit %> totalPages=<%= Pages(loved.Count, limit) %> total=<%= loved.Count %>>
                                <%= From row In loved.Skip((page - 1) * limit).Take(limit) Select
                                    <track><name><%= row(2) %></name><date uts=<%= row(0) %>><%= DateText(row(0)) %></date><artist><name><%= row(1) %></name></artist></track> %>
                            </lovedtracks>))
    End Function

    ''' <summary>The user's scrobbles, the latest first.</summary>
    Private Shared Function RecentTracks(username As String, page As Integer, limit As Integer) As Reply
        Dim user = Catalogue.Find(Catalogue.Users, "user", username)
        If user Is Nothing Then Return Failed(6, "User not found", 400)
        Dim played As List(Of String())
        SyncLock stateLock
            ' Last.fm puts the track now playing first, marked nowplaying="true", but this list
            ' holds only kept scrobbles, because nowplaying.tsv is written and never read back.
            played = ReadLines(Path.Combine(StateFolder("lastfm", user("user")), "scrobbles.tsv")).OrderByDescending(Function(row) CLng(row(0))).ToList()
        End SyncLock
        Return Reply.Xml(Ok(<recenttracks user=<%= user("user") %> page=<%= page %> perPage=<%= limit %> totalPages=<%= Pages(played.Count, limit) %> total=<%= played.Count %>>
                                <%= From row In played.Skip((page - 1) * limit).Take(limit) Select
                                    <track><artist><%= row(1) %></artist><name><%= row(2) %></name><album><%= row(3) %></album><date uts=<%= row(0) %>><%= DateText(row(0)) %></date></track> %>
                            </recenttracks>))
    End Function

    ''' <summary>Every user's scrobbles: (artist, title) of each.</summary>
    Private Shared Function AllScrobbles() As List(Of String())
        ' Counts come only from scrobbles kept for the users of users.tsv, not from all listeners
        ' as on Last.fm. A new state folder therefore gives zero for every artist and track.
        Dim result As New List(Of String())
        SyncLock stateLock
            For Each user In Catalogue.Users
                For Each row In ReadLines(Path.Combine(StateFolder("lastfm", user("user")), "scrobbles.tsv"))
                    result.Add({user("user"), row(1), row(2)})
                Next
            Next
        End SyncLock
        Return result
    End Function

    Private Shared Function PlayCount(artist As String, Optional title As String = Nothing) As Integer
        Return AllScrobbles().Where(Function(s) Matches(s, artist, title)).Count()
    End Function

    Private Shared Function Listeners(artist As String, Optional title As String = Nothing) As Integer
        Return AllScrobbles().Where(Function(s) Matches(s, artist, title)).Select(Function(s) s(0)).Distinct().Count()
    End Function

    Private Shared Function Matches(scrobble As String(), artist As String, title As String) As Boolean
        Return String.Equals(scrobble(1), artist, StringComparison.OrdinalIgnoreCase) AndAlso (title Is Nothing OrElse String.Equals(scrobble(2), title, StringComparison.OrdinalIgnoreCase))
    End Function
#End Region

#Region "Artists, tracks and tags"
    Private Shared Function ArtistInfo(request As Request, artist As Dictionary(Of String, String)) As XElement
        Dim bio As String = artist("bio")
        Dim firstSentence As Integer = bio.IndexOf(". ", StringComparison.Ordinal)
        Return <artist>
                   <name><%= artist("name") %></name><mbid><%= artist("mbid") %></mbid>
                   <%= Images(request, artist("thumb")) %>
                   <stats><listeners><%= Listeners(artist("name")) %></listeners><playcount><%= PlayCount(artist("name")) %></playcount></stats>
                   <similar><%= From similar In Catalogue.Weighted(artist("similar")) Select <artist><name><%= similar.Key %></name><%= Images(request, ArtistPicture(similar.Key)) %></artist> %></similar>
                   <tags><%= From tag In Catalogue.Weighted(artist("tags")) Select <tag><name><%= tag.Key %></name></tag> %></tags>
                   <bio><summary><%= If(firstSentence = -1, bio, bio.Substring(0, firstSentence + 1)) %></summary><content><%= bio %></content></bio>
               </artist>
    End Function

    Private Shared Function ArtistPicture(name As String) As String
        Dim artist = Catalogue.Find(Catalogue.Artists, "name", name)
        Return If(artist Is Nothing, "", artist("thumb"))
    End Function

    ''' <summary>The picture in each size (all the one picture of the data), or empty images when there is none.</summary>
    Private Shared Function Images(request As Request, picture As String) As IEnumerable(Of XElement)
        Dim pictureUrl As String = If(picture.Length = 0, "", Services.PictureUrl(request, picture))
        Return From size In {"small", "medium", "large", "extralarge", "mega"} Select <image size=<%= size %>><%= pictureUrl %></image>
    End Function

    Private Shared Function Tags(cell As String) As IEnumerable(Of XElement)
        Return From tag In Catalogue.Weighted(cell) Select <tag><name><%= tag.Key %></name><count><%= CInt(tag.Value) %></count></tag>
    End Function

    ''' <summary>The tracks of the similar artists, each weighted by its artist's match.</summary>
    Private Shared Function SimilarTracks(track As Dictionary(Of String, String)) As XElement
        Dim artist = Catalogue.Find(Catalogue.Artists, "name", track("artist"))
        Dim similar = From match In Catalogue.Weighted(artist("similar")), other In Catalogue.FindAll(Catalogue.Tracks, "artist", match.Key)
                      Order By match.Value Descending Select match, other
        Return <similartracks artist=<%= track("artist") %> track=<%= track("title") %>>
                   <%= From item In similar Select
                       <track><name><%= item.other("title") %></name><playcount><%= PlayCount(item.other("artist"), item.other("title")) %></playcount><match><%= item.match.Value.ToString(invariant) %></match><artist><name><%= item.other("artist") %></name></artist></track> %>
               </similartracks>
    End Function

    ''' <summary>The tracks of the artists that have the tag, the artists that carry it most first.</summary>
    Private Shared Function TopTracks(tag As String, page As Integer, limit As Integer) As Reply
        Dim tracks = (From artist In Catalogue.Artists
                      Let weight = Catalogue.Weighted(artist("tags")).Where(Function(t) String.Equals(t.Key, tag.Trim(), StringComparison.OrdinalIgnoreCase)).Select(Function(t) t.Value).DefaultIfEmpty(-1).First()
                      Where weight >= 0
                      From track In Catalogue.FindAll(Catalogue.Tracks, "artist", artist("name"))
                      Order By weight Descending Select track).ToList()
        Return Reply.Xml(Ok(<tracks tag=<%= tag %> page=<%= page %> perPage=<%= limit %> totalPages=<%= Pages(tracks.Count, limit) %> total=<%= tracks.Count %>>
                                <%= From track In tracks.Skip((page - 1) * limit).Take(limit) Select
                                    <track><name><%= track("title") %></name><duration><%= CInt(track("ms")) \ 1000 %></duration><artist><name><%= track("artist") %></name></artist></track> %>
                            </tracks>))
    End Function
#End Region

#Region "Common"
    Private Shared Function Ok(content As XElement) As XElement
        Return <lfm status="ok"><%= content %></lfm>
    End Function

    Private Shared Function Failed(code As Integer, message As String, status As Integer) As Reply
        Dim answered As Reply = Reply.Xml(<lfm status="failed"><error code=<%= code %>><%= message %></error></lfm>, status)
        answered.Note = "error " & code & ": " & message
        Return answered
    End Function

    Private Shared Function Number(text As String, fallback As Integer) As Integer
        Dim value As Integer
        Return If(Integer.TryParse(text, value) AndAlso value > 0, value, fallback)
    End Function

    Private Shared Function Pages(count As Integer, limit As Integer) As Integer
        Return (count + limit - 1) \ limit
    End Function

    Private Shared Function UnixNow() As String
        Return CStr(DateTimeOffset.UtcNow.ToUnixTimeSeconds())
    End Function

    Private Shared Function DateText(unixTime As String) As String
        Return DateTimeOffset.FromUnixTimeSeconds(CLng(unixTime)).ToString("dd MMM yyyy, HH:mm", invariant)
    End Function

    ''' <summary>The state folder's sub-folder, made when missing.</summary>
    Private Shared Function StateFolder(ParamArray names As String()) As String
        Dim folder As String = Path.Combine({Program.StateFolder}.Concat(names).ToArray())
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Private Shared Function ReadLines(filePath As String) As List(Of String())
        If Not File.Exists(filePath) Then Return New List(Of String())
        Return File.ReadAllLines(filePath).Where(Function(line) line.Length > 0).Select(Function(line) line.Split(ControlChars.Tab)).ToList()
    End Function

    Private Shared Sub AppendLine(filePath As String, cells As String())
        File.AppendAllText(filePath, String.Join(ControlChars.Tab, cells.Select(Function(cell) If(cell, "").Replace(ControlChars.Tab, " "c).Replace(vbLf, " "))) & vbLf)
    End Sub
#End Region

End Class
