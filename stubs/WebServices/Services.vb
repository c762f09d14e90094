' The services the stand-in answers, by host: Last.fm (LastFm.vb); lyrics from ChartLyrics and
' LoloLyrics (LyricWiki finds none); iTunes artist, album, track and podcast searches and lookups;
' fanart.tv and Flickr pictures; MusicBrainz artist, release, release-group and recording searches
' and release lookups; AcoustID fingerprint lookups; Songkick events and its location list;
' Shoutcast genre search and tune-in playlists. Pictures named in the answers (PATH /pictures/NAME
' on any host) come from WebServicesData/pictures, other files as they are from WebServicesData/files/HOST/PATH; anything
' else is "not found".
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports <xmlns:ext="http://musicbrainz.org/ns/ext#-2.0">

Friend NotInheritable Class Services

    Private Shared ReadOnly invariant As CultureInfo = CultureInfo.InvariantCulture

    Public Shared Function Answer(request As Request) As Reply
        If request.Path.StartsWith("/pictures/", StringComparison.Ordinal) Then Return Picture(request.Path.Substring(10))
        Select Case request.Host
            Case "ws.audioscrobbler.com" : Return LastFm.Answer(request)
            Case "api.chartlyrics.com" : If request.Path = "/apiv1.asmx/SearchLyricDirect" Then Return ChartLyrics(request)
            Case "api.lololyrics.com" : If request.Path = "/0.5/getLyric" Then Return LoloLyrics(request)
            Case "lyrics.wikia.com"
                If request.Path = "/api.php" Then Return Reply.Xml(<api><query><pages><page ns="0" title=<%= request.Value("titles") %> missing=""/></pages></query></api>)
            Case "itunes.apple.com" : Return Itunes(request)
            Case "ax.phobos.apple.com.edgesuite.net" : If request.Path.EndsWith("/wsSearch", StringComparison.Ordinal) Then Return ItunesAlbumSearch(request)
            Case "webservice.fanart.tv" : Return FanArt(request)
            Case "api.flickr.com" : If request.Value("method") = "flickr.photos.search" Then Return Flickr(request)
            Case "musicbrainz.org" : If request.Path.StartsWith("/ws/2/", StringComparison.Ordinal) Then Return MusicBrainz(request)
            Case "api.acoustid.org" : If request.Path = "/v2/lookup" Then Return AcoustId(request)
            Case "api.songkick.com" : If request.Path = "/api/3.0/events.xml" Then Return Songkick(request)
            Case "updates.example" : If request.Path = "/padfiles/songkick.dat" Then Return SongkickLocations()
            Case "api.shoutcast.com" : If request.Path = "/legacy/genresearch" Then Return ShoutcastSearch(request)
            Case "yp.shoutcast.com" : If request.Path = "/sbin/tunein-station.pls" Then Return ShoutcastTuneIn(request)
        End Select
        Dim served As String = Catalogue.ServedFilePath(request.Host, request.Path)
        If served IsNot Nothing Then Return New Reply With {.ContentType = ContentType(served), .Body = File.ReadAllBytes(served), .LastModified = File.GetLastWriteTimeUtc(served), .Live = Catalogue.Stations.Any(Function(s) s("url") = request.Url)}
        Return Reply.NotFound()
    End Function

#Region "Pictures and files"
    ''' <summary>The url of a picture of WebServicesData/pictures on the host that names it.</summary>
    Public Shared Function PictureUrl(request As Request, name As String, Optional suffix As String = ".jpg") As String
        Return request.Scheme & "://" & request.Host & "/pictures/" & name & suffix
    End Function

    ''' <summary>NAME.jpg, NAME/SIZE.jpg or NAME_SECRET.jpg: the picture NAME.</summary>
    Private Shared Function Picture(rest As String) As Reply
        Dim name As String = rest.Split("/"c, "_"c, "."c)(0)
        Dim picturePath As String = Catalogue.PicturePath(name)
        If picturePath Is Nothing Then Return Reply.NotFound("no picture " & name)
        Return New Reply With {.ContentType = "image/jpeg", .Body = File.ReadAllBytes(picturePath), .Note = "picture " & name}
    End Function

    Private Shared Function ContentType(filePath As String) As String
        Select Case Path.GetExtension(filePath).ToLowerInvariant()
            Case ".wav" : Return "audio/wav"
            Case ".jpg" : Return "image/jpeg"
            Case ".xml" : Return "application/rss+xml"
            Case ".pls" : Return "audio/x-scpls"
            Case Else : Return "text/plain"
        End Select
    End Function
#End Region

#Region "Lyrics"
    Private Shared Function ChartLyrics(request As Request) As Reply
        Dim track = Catalogue.FindTrack(request.Value("artist"), request.Value("song"))
        Dim lyrics As String = If(track Is Nothing, Nothing, Catalogue.Lyrics(track("artist"), track("title")))
        Dim answered As Reply
        If lyrics Is Nothing Then
            answered = Reply.Xml(<GetLyricResult><LyricSong/><LyricArtist/><Lyric/></GetLyricResult>)
        Else
            answered = Reply.Xml(<GetLyricResult><TrackId><%= track("recording") %></TrackId><LyricSong><%= track("title") %></LyricSong><LyricArtist><%= track("artist") %></LyricArtist><Lyric><%= lyrics %></Lyric></GetLyricResult>)
        End If
        answered.Note = If(lyrics Is Nothing, "no lyrics", "lyrics")
        Return answered
    End Function

    Private Shared Function LoloLyrics(request As Request) As Reply
        Dim lyrics As String = Catalogue.Lyrics(request.Value("artist"), request.Value("track"))
        Dim answered As Reply = Reply.Xml(<result><status><%= If(lyrics Is Nothing, "ERROR", "OK") %></status><response><%= If(lyrics, "Lyric not found") %></response></result>)
        answered.Note = If(lyrics Is Nothing, "no lyrics", "lyrics")
        Return answered
    End Function
#End Region

#Region "iTunes"
    Private Shared Function Itunes(request As Request) As Reply
        Dim results As New List(Of Object)
        If request.Path = "/search" Then
            Dim term As String = If(request.Value("term"), "")
            Dim limit As Integer = If(request.Value("limit") Is Nothing, 50, CInt(request.Value("limit")))
            If request.Value("media") = "podcast" Then
                For Each podcast In Catalogue.Podcasts.Where(Function(p) HasWords(p("name") & " " & p("author") & " " & p("genre"), term)).Take(limit)
                    results.Add(JsonObject("wrapperType", "track", "kind", "podcast", "collectionId", CLng(podcast("id")), "trackId", CLng(podcast("id")),
                                           "artistName", podcast("author"), "collectionName", podcast("name"), "trackName", podcast("name"), "feedUrl", podcast("feed"),
                                           "artworkUrl100", PictureUrl(request, podcast("artwork"), "/100x100bb.jpg"), "artworkUrl600", PictureUrl(request, podcast("artwork"), "/600x600bb.jpg"),
                                           "primaryGenreName", podcast("genre")))
                Next
            ElseIf request.Value("entity") = "musicArtist" Then
                For Each artist In Catalogue.Artists.Where(Function(a) HasWords(a("name"), term)).Take(limit)
                    results.Add(ItunesArtist(artist))
                Next
            Else
                ' Searches that ask for neither podcasts nor musicArtist get 404 here. The iTunes
                ' Search API answers them with results of its other media and entities, such as
                ' songs when no entity is named.
                Return Reply.NotFound()
            End If
        ElseIf request.Path = "/lookup" Then
            Dim id As String = If(request.Value("id"), "")
            Dim artist = Catalogue.Find(Catalogue.Artists, "itunes", id)
            Dim album = Catalogue.Find(Catalogue.Albums, "itunes", id)
            If artist IsNot Nothing Then
                results.Add(ItunesArtist(artist))
                For Each artistAlbum In Catalogue.FindAll(Catalogue.Albums, "artist", artist("name"))
                    If request.Value("entity") = "album" Then
                        results.Add(ItunesAlbum(request, artistAlbum))
                    ElseIf request.Value("entity") = "song" Then
                        results.AddRange(Catalogue.AlbumTracks(artistAlbum).Select(Function(track) ItunesTrack(request, artistAlbum, track)))
                    End If
                Next
            ElseIf album IsNot Nothing Then
                results.Add(ItunesAlbum(request, album))
                If request.Value("entity") = "song" Then results.AddRange(Catalogue.AlbumTracks(album).Select(Function(track) ItunesTrack(request, album, track)))
            End If
        Else
            Return Reply.NotFound()
        End If
        Dim answered As Reply = Reply.Text(Json(JsonObject("resultCount", results.Count, "results", results)), "text/javascript")
        answered.Note = results.Count & " results"
        Return answered
    End Function

    ''' <summary>The album search of the artwork lookup: the term holds "artist" "album" (or only "album").</summary>
    Private Shared Function ItunesAlbumSearch(request As Request) As Reply
        Dim phrases As String() = Regex.Matches(If(request.Value("term"), ""), """([^""]*)""").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToArray()
        Dim album = If(phrases.Length = 0, Nothing, Catalogue.FindAlbum(If(phrases.Length > 1, phrases(0), Nothing), phrases(phrases.Length - 1)))
        Dim results As New List(Of Object)
        If album IsNot Nothing Then results.Add(ItunesAlbum(request, album))
        Return Reply.Text(Json(JsonObject("resultCount", results.Count, "results", results)), "text/javascript")
    End Function

    Private Shared Function ItunesArtist(artist As Dictionary(Of String, String)) As Dictionary(Of String, Object)
        Return JsonObject("wrapperType", "artist", "artistType", "Artist", "artistName", artist("name"), "artistLinkUrl", "https://itunes.apple.com/artist/" & artist("itunes"),
                          "artistId", CLng(artist("itunes")), "primaryGenreName", Catalogue.Weighted(artist("tags")).Select(Function(t) t.Key).FirstOrDefault())
    End Function

    Private Shared Function ItunesAlbum(request As Request, album As Dictionary(Of String, String)) As Dictionary(Of String, Object)
        Dim artist = Catalogue.Find(Catalogue.Artists, "name", album("artist"))
        Return JsonObject("wrapperType", "collection", "collectionType", "Album", "artistId", CLng(artist("itunes")), "collectionId", CLng(album("itunes")),
                          "artistName", album("artist"), "collectionName", album("album"), "artistViewUrl", "https://itunes.apple.com/artist/" & artist("itunes"),
                          "collectionViewUrl", "https://itunes.apple.com/album/" & album("itunes"), "artworkUrl100", PictureUrl(request, album("cover"), "/100x100bb.jpg"),
                          "trackCount", Catalogue.AlbumTracks(album).Count, "releaseDate", album("date") & "T07:00:00Z", "primaryGenreName", album("genre"))
    End Function

    ''' <summary>A track's id is its album's with its track number.</summary>
    Private Shared Function ItunesTrack(request As Request, album As Dictionary(Of String, String), track As Dictionary(Of String, String)) As Dictionary(Of String, Object)
        Dim artist = Catalogue.Find(Catalogue.Artists, "name", track("artist"))
        Return JsonObject("wrapperType", "track", "kind", "song", "artistId", CLng(artist("itunes")), "collectionId", CLng(album("itunes")), "trackId", CLng(album("itunes")) * 100 + CInt(track("track")),
                          "artistName", track("artist"), "collectionName", album("album"), "trackName", track("title"), "collectionArtistName", album("artist"),
                          "artistViewUrl", "https://itunes.apple.com/artist/" & artist("itunes"), "collectionViewUrl", "https://itunes.apple.com/album/" & album("itunes"),
                          "artworkUrl100", PictureUrl(request, album("cover"), "/100x100bb.jpg"), "releaseDate", album("date") & "T07:00:00Z",
                          "discCount", Catalogue.AlbumTracks(album).Max(Function(t) CInt(t("disc"))), "discNumber", CInt(track("disc")),
                          "trackCount", Catalogue.AlbumTracks(album).Count, "trackNumber", CInt(track("track")), "trackTimeMillis", CInt(track("ms")), "primaryGenreName", album("genre"))
    End Function
#End Region

#Region "fanart.tv and Flickr"
    ''' <summary>An artist's thumbnails and backgrounds (with the covers of its albums) by its MusicBrainz id, or an album's covers by its release group id.</summary>
    Private Shared Function FanArt(request As Request) As Reply
        If request.Value("api_key") <> Catalogue.Key("fanart", "api_key") Then Return Reply.Text(Json(JsonObject("status", "error", "error message", "Not authorized")), "application/json", 401)
        Dim parts As String() = request.Path.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
        Dim pictures = Function(names As IEnumerable(Of String)) names.Select(Function(name, i) JsonObject("id", CStr(i + 1), "url", PictureUrl(request, name), "likes", "0")).ToList()
        Dim covers = Function(albums As IEnumerable(Of Dictionary(Of String, String))) albums.ToDictionary(Function(a) a("releasegroup"), Function(a) CObj(JsonObject("albumcover", pictures({a("cover")}))))
        Dim answer As Dictionary(Of String, Object) = Nothing
        If parts.Length = 4 AndAlso parts(1) = "music" AndAlso parts(2) = "albums" Then
            Dim album = Catalogue.Find(Catalogue.Albums, "releasegroup", parts(3))
            If album IsNot Nothing Then answer = JsonObject("name", album("artist"), "mbid_id", Catalogue.Find(Catalogue.Artists, "name", album("artist"))("mbid"), "albums", covers({album}))
        ElseIf parts.Length = 3 AndAlso parts(1) = "music" Then
            Dim artist = Catalogue.Find(Catalogue.Artists, "mbid", parts(2))
            If artist IsNot Nothing Then answer = JsonObject("name", artist("name"), "mbid_id", artist("mbid"), "artistthumb", pictures({artist("thumb")}),
                                                            "artistbackground", pictures(Catalogue.List(artist("backgrounds"))), "albums", covers(Catalogue.FindAll(Catalogue.Albums, "artist", artist("name"))))
        End If
        If answer Is Nothing Then Return Reply.Text(Json(JsonObject("status", "error", "error message", "Not found")), "application/json", 404)
        Return Reply.Text(Json(answer), "application/json")
    End Function

    ''' <summary>Photos tagged with an artist and "music": the artist's pictures. The stand-in keeps no group pools, so a search in a group finds none.</summary>
    Private Shared Function Flickr(request As Request) As Reply
        If request.Value("api_key") <> Catalogue.Key("flickr", "api_key") Then Return Reply.Xml(<rsp stat="fail"><err code="100" msg="Invalid API Key (Key has invalid format)"/></rsp>)
        Dim photos As New List(Of XElement)
        Dim tags As String() = Catalogue.List(If(request.Value("tags"), "")).Select(Function(t) t.ToLowerInvariant()).ToArray()
        If request.Value("group_id") Is Nothing AndAlso tags.Contains("music") Then
            For Each artist In Catalogue.Artists.Where(Function(a) tags.Contains(a("name").ToLowerInvariant()))
                For Each name In {artist("thumb")}.Concat(Catalogue.List(artist("backgrounds")))
                    ' The secret is only the hex sum of the name's characters. Picture keeps the
                    ' part of the url before the first '_', '/' or '.', so a photo url built with
                    ' any secret or size still finds the picture, where Flickr needs the photo's
                    ' own secret.
                    photos.Add(<photo id=<%= name %> owner="stand-in" secret=<%= name.Sum(Function(c) AscW(c)).ToString("x4") %> server="pictures" farm="1" title=<%= artist("name") %> ispublic="1" isfriend="0" isfamily="0"/>)
                Next
            Next
        End If
        ' The page value is ignored: the answer always claims page 1 of 1 and holds only the first
        ' per_page photos. Flickr divides the total into pages of per_page and serves the page
        ' that is asked for.
        Dim perPage As Integer = If(request.Value("per_page") Is Nothing, 100, CInt(request.Value("per_page")))
        Dim answered As Reply = Reply.Xml(<rsp stat="ok"><photos page="1" pages="1" perpage=<%= perPage %> total=<%= photos.Count %>><%= photos.Take(perPage) %></photos></rsp>)
        answered.Note = photos.Count & " photos"
        Return answered
    End Function
#End Region

#Region "MusicBrainz and AcoustID"
    ''' <summary>Searches (artist, release, release-group, recording: fields of a query such as artist:"A" and release:"B", scored 100 when every field is equal, 70 when it only holds the value) and release lookups by id.</summary>
    Private Shared Function MusicBrainz(request As Request) As Reply
        Dim parts As String() = request.Path.Substring(6).Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
        If parts.Length = 0 Then Return Reply.NotFound()
        Dim mmd As XNamespace = "http://musicbrainz.org/ns/mmd-2.0#"
        Dim content As XElement
        If parts.Length = 2 AndAlso parts(0) = "release" Then
            Dim album = Catalogue.Find(Catalogue.Albums, "mbid", parts(1))
            If album Is Nothing Then Return Reply.Xml(<error><text>Not Found</text></error>, 404)
            ' The lookup ignores any inc value and always gives the artist credit, label, release
            ' group with tags and every medium with its tracks. MusicBrainz adds those parts to a
            ' release lookup only when inc names them.
            content = MbRelease(album, Nothing)
        Else
            Dim query As String = If(request.Value("query"), "")
            Dim fields As Dictionary(Of String, String) = Regex.Matches(query, "([\w-]+):""([^""]*)""").Cast(Of Match)().ToDictionary(Function(m) m.Groups(1).Value.ToLowerInvariant(), Function(m) m.Groups(2).Value)
            Dim dates As Match = Regex.Match(query, "date:\[""([^""]*)"" TO ""([^""]*)""\]")
            Dim limit As Integer = If(request.Value("limit") Is Nothing, 25, CInt(request.Value("limit")))
            Dim offset As Integer = If(request.Value("offset") Is Nothing, 0, CInt(request.Value("offset")))
            Dim found As New List(Of KeyValuePair(Of Integer, XElement))
            Select Case parts(0)
                Case "artist"
                    For Each artist In Catalogue.Artists
                        Dim score As Integer = MbScore(fields, "artist", artist("name"))
                        ' Every artist found is typed Group, where MusicBrainz gives each artist
                        ' its own type, such as Person.
                        If score > 0 Then found.Add(New KeyValuePair(Of Integer, XElement)(score, <artist id=<%= artist("mbid") %> type="Group" ext:score=<%= score %>><name><%= artist("name") %></name><sort-name><%= artist("name") %></sort-name></artist>))
                    Next
                Case "release", "release-group"
                    For Each album In Catalogue.Albums
                        Dim score As Integer = Math.Min(MbScore(fields, "artist", album("artist")), MbScore(fields, "release", album("album")))
                        If dates.Success AndAlso (String.CompareOrdinal(album("date"), dates.Groups(1).Value) < 0 OrElse String.CompareOrdinal(album("date"), dates.Groups(2).Value) > 0) Then score = 0
                        If score = 0 Then Continue For
                        found.Add(New KeyValuePair(Of Integer, XElement)(score, If(parts(0) = "release", MbRelease(album, Nothing, score),
                            <release-group id=<%= album("releasegroup") %> type="Album" ext:score=<%= score %>><title><%= album("album") %></title><%= MbCredit(album("artist")) %></release-group>)))
                    Next
                Case "recording"
                    For Each track In Catalogue.Tracks
                        Dim score As Integer = Math.Min(MbScore(fields, "artist", track("artist")), MbScore(fields, "recording", track("title")))
                        If score > 0 Then found.Add(New KeyValuePair(Of Integer, XElement)(score,
                            <recording id=<%= track("recording") %> ext:score=<%= score %>><title><%= track("title") %></title><length><%= track("ms") %></length><%= MbCredit(track("artist")) %>
                                <release-list><%= MbRelease(Catalogue.AlbumOf(track), track) %></release-list>
                            </recording>))
                    Next
                Case Else
                    Return Reply.NotFound()
            End Select
            Dim listName As String = parts(0) & "-list"
            content = New XElement(listName, New XAttribute("count", found.Count), New XAttribute("offset", offset),
                                   found.OrderByDescending(Function(f) f.Key).Skip(offset).Take(limit).Select(Function(f) f.Value))
        End If
        Dim answered As Reply = Reply.Xml(SetNamespace(<metadata><%= content %></metadata>, mmd))
        answered.Note = If(content.Name.LocalName.EndsWith("-list", StringComparison.Ordinal), content.Attribute("count").Value & " found", "release")
        Return answered
    End Function

    Private Shared Function MbScore(fields As Dictionary(Of String, String), field As String, value As String) As Integer
        Dim wanted As String = Nothing
        If Not fields.TryGetValue(field, wanted) Then Return 100
        If String.Equals(wanted.Trim(), value, StringComparison.OrdinalIgnoreCase) Then Return 100
        Return If(wanted.Trim().Length > 0 AndAlso value.IndexOf(wanted.Trim(), StringComparison.OrdinalIgnoreCase) <> -1, 70, 0)
    End Function

    Private Shared Function MbCredit(artistName As String) As XElement
        Dim artist = Catalogue.Find(Catalogue.Artists, "name", artistName)
        Return <artist-credit><name-credit><artist id=<%= If(artist Is Nothing, "", artist("mbid")) %>><name><%= artistName %></name><sort-name><%= artistName %></sort-name></artist></name-credit></artist-credit>
    End Function

    ''' <summary>A release with its media and tracks (only the one track when a recording's release list names it).</summary>
    Private Shared Function MbRelease(album As Dictionary(Of String, String), onlyTrack As Dictionary(Of String, String), Optional score As Integer = -1) As XElement
        Dim tracks = Catalogue.AlbumTracks(album)
        Dim discs = tracks.GroupBy(Function(t) CInt(t("disc"))).ToList()
        ' Every release is marked Official with CD as each medium's format and a single label,
        ' whatever the album, where MusicBrainz records these per release.
        Dim release = <release id=<%= album("mbid") %>>
                          <title><%= album("album") %></title><status>Official</status><%= MbCredit(album("artist")) %>
                          <date><%= album("date") %></date><country><%= album("country") %></country>
                          <release-group id=<%= album("releasegroup") %> type="Album"><title><%= album("album") %></title>
                              <tag-list><%= From tag In Catalogue.Weighted(album("tags")) Select <tag count=<%= CInt(tag.Value) %>><name><%= tag.Key %></name></tag> %></tag-list>
                          </release-group>
                          <label-info-list><label-info><catalog-number><%= album("catalog") %></catalog-number><label><name><%= album("label") %></name></label></label-info></label-info-list>
                          <medium-list count=<%= discs.Count %>>
                              <%= From disc In discs Where onlyTrack Is Nothing OrElse disc.Key = CInt(onlyTrack("disc")) Select
                                  <medium><position><%= disc.Key %></position><format>CD</format>
                                      <track-list count=<%= disc.Count() %> offset=<%= If(onlyTrack Is Nothing, 0, CInt(onlyTrack("track")) - 1) %>>
                                          <%= From track In disc Where onlyTrack Is Nothing OrElse track Is onlyTrack Select
                                              <track><position><%= track("track") %></position><number><%= track("track") %></number><length><%= track("ms") %></length>
                                                  <recording id=<%= track("recording") %>><title><%= track("title") %></title><length><%= track("ms") %></length><%= MbCredit(track("artist")) %></recording>
                                              </track> %>
                                      </track-list>
                                  </medium> %>
                          </medium-list>
                      </release>
        If score <> -1 Then release.Add(New XAttribute(GetXmlNamespace(ext) + "score", score))
        Return release
    End Function

    Private Shared Function SetNamespace(element As XElement, ns As XNamespace) As XElement
        For Each item In element.DescendantsAndSelf()
            item.Name = ns + item.Name.LocalName
        Next
        Return element
    End Function

    ''' <summary>The recordings whose fingerprint (fingerprints.tsv, as the fpcalc stand-in prints them) is near the one sent, at the same length, the nearest first.</summary>
    Private Shared Function AcoustId(request As Request) As Reply
        If request.Value("client") <> Catalogue.Key("acoustid", "client") Then Return Reply.Xml(<response><status>error</status><error><code>4</code><message>invalid API key</message></error></response>, 400)
        Dim duration As Integer = CInt(If(request.Value("duration"), "0"))
        Dim fingerprint As String = If(request.Value("fingerprint"), "")
        Dim matches = (From known In Catalogue.Fingerprints Where Math.Abs(CInt(known("seconds")) - duration) <= 2
                       Let score = Similarity(fingerprint, known("fingerprint")) Where score >= 0.9
                       Let track = Catalogue.Find(Catalogue.Tracks, "recording", known("recording")) Where track IsNot Nothing
                       Order By score Descending Select track, score).ToList()
        Dim answered As Reply = Reply.Xml(<response><status>ok</status><results>
                                              <%= From match In matches Select
                                                  <result><id><%= match.track("recording") %></id><score><%= match.score.ToString("0.00", invariant) %></score>
                                                      <recordings><recording><id><%= match.track("recording") %></id><title><%= match.track("title") %></title><duration><%= CInt(match.track("ms")) \ 1000 %></duration>
                                                          <artists><artist><name><%= match.track("artist") %></name></artist></artists></recording></recordings>
                                                  </result> %>
                                          </results></response>)
        answered.Note = matches.Count & " matches"
        Return answered
    End Function

    ''' <summary>The share of the fingerprints' blocks (two hex digits each) that differ by one step at most.</summary>
    Private Shared Function Similarity(first As String, second As String) As Double
        Dim blocks As Integer = Math.Max(first.Length, second.Length) \ 2
        If blocks = 0 Then Return 0
        Dim alike As Integer = 0
        For i As Integer = 0 To Math.Min(first.Length, second.Length) \ 2 - 1
            Dim a, b As Integer
            If Integer.TryParse(first.Substring(i * 2, 2), NumberStyles.HexNumber, invariant, a) AndAlso Integer.TryParse(second.Substring(i * 2, 2), NumberStyles.HexNumber, invariant, b) AndAlso Math.Abs(a - b) <= 1 Then alike += 1
        Next
        Return alike / blocks
    End Function
#End Region

#Region "Songkick and Shoutcast"
    ''' <summary>The location's events from today on (events.tsv gives each in days from today), 50 a page.</summary>
    Private Shared Function Songkick(request As Request) As Reply
        If request.Value("apikey") <> Catalogue.Key("songkick", "apikey") Then Return Reply.Xml(<resultsPage status="error"><error><message>Invalid or missing apikey</message></error></resultsPage>, 403)
        Dim locationId As String = If(request.Value("location"), "").Replace("sk:", "")
        Dim location = Catalogue.Find(Catalogue.Locations, "id", locationId)
        Dim perPage As Integer = If(request.Value("per_page") Is Nothing, 50, CInt(request.Value("per_page")))
        Dim page As Integer = If(request.Value("page") Is Nothing, 1, CInt(request.Value("page")))
        Dim events = Catalogue.FindAll(Catalogue.Events, "location", locationId).OrderBy(Function(e) CInt(e("in_days"))).ToList()
        Dim answered As Reply = Reply.Xml(<resultsPage status="ok" totalEntries=<%= events.Count %> perPage=<%= perPage %> page=<%= page %>><results>
                                           <%= From e In events.Skip((page - 1) * perPage).Take(perPage) Let day = Date.UtcNow.Date.AddDays(CInt(e("in_days"))) Select
                                               <event id=<%= e("id") %> type="Concert" displayName=<%= e("name") & " at " & e("venue") & " (" & day.ToString("MMMM d, yyyy", invariant) & ")" %> uri=<%= "https://events.example/concerts/" & e("id") %>>
                                                   <start date=<%= day.ToString("yyyy-MM-dd") %> time="20:00:00"/>
                                                   <%= From artist In Catalogue.List(e("artists")) Select
                                                       <performance billing=<%= If(artist = Catalogue.List(e("artists"))(0), "headline", "support") %> displayName=<%= artist %>><artist displayName=<%= artist %> uri=<%= "/artists/" & Uri.EscapeDataString(artist) & "?utm_source=stand-in&utm_medium=partner" %>/></performance> %>
                                                   <venue displayName=<%= e("venue") %> uri=<%= "https://events.example/venues/" & Uri.EscapeDataString(e("venue")) %>><metroArea displayName=<%= If(location Is Nothing, "", location("name")) %> id=<%= locationId %>/></venue>
                                               </event> %>
                                       </results></resultsPage>)
        answered.Note = events.Count & " events"
        Return answered
    End Function

    ''' <summary>The location list the player polls: "ID-SLUG;NAME;COUNTRY" a line, dated by locations.tsv.</summary>
    Private Shared Function SongkickLocations() As Reply
        Dim answered As Reply = Reply.Text(String.Join(vbLf, Catalogue.Locations.Select(Function(l) l("id") & "-" & l("slug") & ";" & l("name") & ";" & l("country"))) & vbLf, "text/plain")
        answered.LastModified = Catalogue.TableDate("locations")
        Return answered
    End Function

    Private Shared Function ShoutcastSearch(request As Request) As Reply
        If request.Value("k") <> Catalogue.Key("shoutcast", "k") Then Return Reply.Text("Invalid devId", "text/plain", 403)
        Dim stations = Catalogue.FindAll(Catalogue.Stations, "genre", request.Value("genre")).Where(Function(s) request.Value("mt") Is Nothing OrElse s("type") = request.Value("mt")).ToList()
        Dim answered As Reply = Reply.Xml(<stationlist><tunein base="/sbin/tunein-station.pls"/>
                                           <%= From s In stations Select <station name=<%= s("name") %> mt=<%= s("type") %> id=<%= s("id") %> genre=<%= s("genre") %>/> %>
                                       </stationlist>)
        answered.Note = stations.Count & " stations"
        Return answered
    End Function

    Private Shared Function ShoutcastTuneIn(request As Request) As Reply
        Dim station = Catalogue.Find(Catalogue.Stations, "id", request.Value("id"))
        If station Is Nothing Then Return Reply.NotFound("no station " & request.Value("id"))
        Return Reply.Text("[playlist]" & vbLf & "numberofentries=1" & vbLf & "File1=" & station("url") & vbLf & "Title1=" & station("name") & vbLf & "Length1=-1" & vbLf & "Version=2" & vbLf, "audio/x-scpls")
    End Function
#End Region

#Region "JSON"
    ''' <summary>An object of name, value, name, value ..., its members in that order.</summary>
    Private Shared Function JsonObject(ParamArray members As Object()) As Dictionary(Of String, Object)
        Dim result As New Dictionary(Of String, Object)
        For i As Integer = 0 To members.Length - 2 Step 2
            result.Add(CStr(members(i)), members(i + 1))
        Next
        Return result
    End Function

    Private Shared Function Json(value As Object) As String
        If value Is Nothing Then Return "null"
        If TypeOf value Is String Then
            Dim text As New StringBuilder("""")
            For Each c As Char In DirectCast(value, String)
                If c = """"c OrElse c = "\"c Then
                    text.Append("\"c).Append(c)
                ElseIf c < " "c Then
                    text.Append("\u").Append(AscW(c).ToString("x4"))
                Else
                    text.Append(c)
                End If
            Next
            Return text.Append(""""c).ToString()
        End If
        If TypeOf value Is Dictionary(Of String, Object) Then
            Dim members = From entry In DirectCast(value, Dictionary(Of String, Object)) Select Json(entry.Key) & ":" & Json(entry.Value)
            Return "{" & String.Join(",", members) & "}"
        End If
        If TypeOf value Is IEnumerable Then Return "[" & String.Join(",", DirectCast(value, IEnumerable).Cast(Of Object)().Select(AddressOf Json)) & "]"
        Return Convert.ToString(value, invariant)
    End Function

    ''' <summary>Every word of the term (ignoring case) is in the text.</summary>
    Private Shared Function HasWords(text As String, term As String) As Boolean
        Dim words As String() = term.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        Return words.Length > 0 AndAlso words.All(Function(w) text.IndexOf(w, StringComparison.OrdinalIgnoreCase) <> -1)
    End Function
#End Region

End Class
