' Looks up album, track, picture and lyrics data on freedb, Flickr and Gracenote and turns the
' replies into values the tagger can use. Each provider's search function returns a list of
' RequestResponse candidates whose tags carry flattened per-track data. The matching
' GetReleaseInformation later expands one chosen candidate into an AlbumInformation. freedb
' results come from scanning the HTML of its search page as plain text, while Flickr and Gracenote
' replies are read as XML or cut out by tag markers. Every Gracenote request depends on one shared
' user id, which is registered once, cached in a shared field and also stored in a file, and
' QueryHeader places it in each query.
Imports MusicBee.Base
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Windows.Forms
Imports MusicBee.Objects
Imports System.Threading
Imports MusicBee.Audio
Imports MusicBee.Net
Imports System.Xml
Imports FileTransfer = MusicBee.CoreLogic.Audio.FileTransfer
Imports MusicBee.PodcastHelper
Imports MusicBee.Context
Imports MusicBee.Util
Imports MusicBee.Interfaces
Imports System.Net
Imports System.Globalization

Namespace Media
    Partial Class WebServices

        '---------------------------------------------------------------------------------

        'Download album information, including artwork and track listings, based on a given meta data provider

        '---------------------------------------------------------------------------------

        '---------------------------------------------------------------------------------
        Partial Private Class FreeDbWebApi

            '----------------------------------------------------------

            '----------------------------------------------------------

            Private Structure QueryResponse

                Public ResponseCode As String
                Public Results As List(Of String)

            End Structure

            '----------------------------------------------------------

            '----------------------------------------------------------
            Public Shared Function QueryMatchingReleases(ByVal artistName As String, ByVal albumName As String, ByVal discNo As Integer, ByVal trackCount As Integer) As List(Of RequestResponse)

                ' An empty album name returns the empty list at once, with no request sent,
                ' because the search text is built from the artist and album.
                Dim results As New List(Of RequestResponse)
                If String.IsNullOrEmpty(albumName) Then Return results

                ' The timeout is doubled when freedb is the only configured tag provider: 30000
                ' with exactly one provider, otherwise 15000.
                Dim httpRequest As New HttpSession With {.Timeout = CType(If(Settings.TaggingSettings.MetaData.TagProviders.Count() = 1, 30000, 15000), Duration)}

                ' The whole search page comes back as one string, and everything below finds
                ' releases by scanning it for text markers.
                Dim searchRelease = httpRequest.RequestString(New Url("http://www.freedb.org/freedb_search.php"), "page=1&words=" & [String].Concat(WebUtility.UrlEncode(artistName), "+", WebUtility.UrlEncode(albumName)) & "&allfields=NO&fields%5B%5D=artist&fields%5B%5D=title&allcats=YES&grouping=none")

                ' Each release on the page is found by searching for "Artist / Album"
                ' case-insensitively; for example, "beatles / abbey road" also matches "The
                ' Beatles / Abbey Road" in the page.
                Dim reference As String = [String].Concat(artistName, " / ", albumName)
                Dim pos As Integer = 0

                While True

                    ' These are reset on every pass, so a hit whose text does not split cleanly
                    ' falls back to the names the caller passed in.
                    Dim refArtistName As String = artistName
                    Dim refTitle As String = albumName

                    pos = searchRelease.IndexOf(reference, pos, StringComparison.OrdinalIgnoreCase)

                    If pos = -1 Then
                        Exit While
                    End If
                    ' The matched span has the same length as the reference, so splitting it on "
                    ' / " recovers the page's own capitalisation of the artist and title.
                    Dim matchedNames As String() = searchRelease.Substring(pos, reference.Length()).Split(New String() {" / "}, StringSplitOptions.None)
                    If matchedNames.Length = 2 Then
                        refArtistName = matchedNames(0)
                        refTitle = matchedNames(1)
                    End If

                    ' The track count is read from a fixed number of characters past the "Tracks:"
                    ' label up to the next tag. A missing label, a missing tag end or a
                    ' non-numeric count ends the whole scan, not just this release.
                    pos = searchRelease.IndexOf("Tracks:", pos)
                    Dim pos2 As Integer = searchRelease.IndexOf("<"c, pos + 11)
                    Dim listedTrackCount As Integer
                    If pos = -1 OrElse pos2 = -1 OrElse Not Integer.TryParse(searchRelease.Substring(pos + 11, pos2 - pos - 11), listedTrackCount) Then Exit While

                    ' The next result link marks where this release's block ends. It is also where
                    ' the scan resumes at the bottom of the loop.
                    pos2 = searchRelease.IndexOf("/freedb_search.php#", pos, StringComparison.OrdinalIgnoreCase)

                    ' A trackCount of -1 accepts any listed count. Otherwise releases with a
                    ' different number of tracks are skipped, but the scan still moves on to the
                    ' next link.
                    If trackCount <> -1 AndAlso listedTrackCount <> trackCount Then
                        'continue loop
                    Else
                        Dim prefetchInfo As String

                        ' When no further link exists, the block runs to the end of the page.
                        If pos2 = -1 Then
                            prefetchInfo = searchRelease.Substring(pos + 13)
                        Else
                            prefetchInfo = searchRelease.Substring(pos + 13, pos2 - pos - 13)
                        End If

                        Dim i As Int32 = 0
                        Dim yearNo As Int32
                        Dim epos As Int32

                        ' The year is read from a fixed offset after "Year:". If the text does not
                        ' parse, yearNo stays 0 and no Year tag is written.
                        Dim yearPos As Integer = prefetchInfo.IndexOf("Year:", i, StringComparison.OrdinalIgnoreCase)
                        If yearPos <> -1 Then
                            Int32.TryParse(prefetchInfo.Substring(yearPos + 9, 5), yearNo)
                        End If
                        Dim genreName As String = Nothing
                        Dim discIdPos As Integer = prefetchInfo.IndexOf("Disc-ID:", i, StringComparison.OrdinalIgnoreCase)
                        Dim discId As Url = Url.Empty
                        If discIdPos <> -1 Then
                            ' The href of the Disc-ID link becomes the release Id, which
                            ' GetReleaseInformation later fetches to read the genre.
                            discIdPos = prefetchInfo.IndexOf("href=""", discIdPos + 12, StringComparison.OrdinalIgnoreCase)
                            If discIdPos <> -1 Then
                                discIdPos += 6
                                Dim linkEnd = prefetchInfo.IndexOf(""">", discIdPos)
                                If linkEnd <> -1 Then
                                    discId = New Url(prefetchInfo.Substring(discIdPos, linkEnd - discIdPos))
                                End If
                            End If
                        End If
                        Dim release As New RequestResponse
                        With release
                            .Host = WebHost.FreeDb
                            .Id = discId
                            .Tags(TagCode.FileKind) = "Album Official"
                            .Tags(TagCode.Album) = refTitle
                            .Tags(TagCode.AlbumArtist) = refArtistName
                            .Tags(TagCode.TrackCount) = listedTrackCount.ToString()
                            If yearNo > 0 Then .Tags(TagCode.Year) = yearNo.ToString()
                            If Not String.IsNullOrEmpty(genreName) Then .Tags(TagCode.Genre) = StringHelper.Capitalise(genreName)

                            ' Track rows are located by their ">n.<" number cell. The title comes
                            ' from after the next "%\">" up to "</td>", and the duration from
                            ' after "nowrap>" up to the next tag. Any missing marker stops reading
                            ' further tracks.
                            For trackNo As Int32 = 1 To listedTrackCount
                                i = prefetchInfo.IndexOf([String].Concat(">", trackNo, ".<"))
                                If i = -1 Then Exit For

                                i = prefetchInfo.IndexOf("%"">", i)
                                If i = -1 Then Exit For

                                i += 3

                                epos = prefetchInfo.IndexOf("</td>", i, StringComparison.OrdinalIgnoreCase)
                                If epos = -1 Then Exit For

                                Dim prefetchTrackTitle = prefetchInfo.Substring(i, epos - i).Trim()

                                i = prefetchInfo.IndexOf("nowrap>", i, StringComparison.OrdinalIgnoreCase)
                                If i = -1 Then Exit For

                                i += 7

                                epos = prefetchInfo.IndexOf("<"c, i)
                                If epos = -1 Then Exit For

                                Dim trackDuration As String = prefetchInfo.Substring(i, epos - i)

                                ' Titles and durations are joined with NullChar in matching order,
                                ' for example "A\0B" and "3:10\0" plus "4:02". Rows with an empty
                                ' title are left out of both tags, so the two lists stay aligned
                                ' by index.
                                If prefetchTrackTitle.Length > 0 Then
                                    If .Tags(TagCode.Title).Length = 0 Then
                                        .Tags(TagCode.Title) = prefetchTrackTitle
                                        .Tags(TagCode.FileDuration) = trackDuration
                                    Else
                                        .Tags(TagCode.Title) &= ControlChars.NullChar & prefetchTrackTitle
                                        .Tags(TagCode.FileDuration) &= ControlChars.NullChar & trackDuration
                                    End If
                                End If
                            Next
                        End With
                        ' i and epos still hold the last row's values, so a release is kept only
                        ' if the track loop did not stop on a missing marker. With a listed count
                        ' of 0 the loop never runs and both stay 0, so such a release passes this
                        ' check.
                        If Not (i = -1 OrElse epos = -1) Then
                            Dim isDuplicate As Boolean = False
                            For j As Integer = 0 To results.Count() - 1

                                ' Two candidates count as the same release when their joined title
                                ' lists match case-insensitively and their joined durations match
                                ' exactly. Only the first one found is kept.
                                If [String].Compare(release.Tags(TagCode.Title), results(j).Tags(TagCode.Title), StringComparison.OrdinalIgnoreCase) = 0 AndAlso [String].Compare(release.Tags(TagCode.FileDuration), results(j).Tags(TagCode.FileDuration), StringComparison.Ordinal) = 0 Then
                                    isDuplicate = True
                                    Exit For
                                End If
                            Next

                            If Not isDuplicate Then results.Add(release)
                        End If
                    End If

                    ' Scanning resumes at the next result link; when there is none, the loop ends.
                    pos = pos2
                    If pos = -1 Then
                        Exit While
                    End If
                End While

                Return results
            End Function

            '----------------------------------------------------------

            '----------------------------------------------------------
            Public Shared Function GetReleaseInformation(ByVal cookie As RequestResponse) As AlbumInformation

                ' Album-level fields are copied straight from the tags that QueryMatchingReleases
                ' stored on the candidate.
                Dim albumInfo = New AlbumInformation()

                albumInfo.Artist = cookie.Tags(TagCode.AlbumArtist)
                albumInfo.Name = cookie.Tags(TagCode.Album)
                albumInfo.Year = cookie.Tags(TagCode.Year)
                albumInfo.Genre = cookie.Tags(TagCode.Genre)

                ' When the candidate has a disc link, that page is fetched. The text after
                ' "DGENRE=" up to the next line feed replaces the genre, and if no line feed
                ' follows, the stored genre is kept.
                If Not String.IsNullOrEmpty(cookie.Id) Then
                    Dim httpRequest = New HttpSession()
                    Dim info As String = httpRequest.RequestString(New Url(cookie.Id))

                    Dim pos As Integer = info.IndexOf("DGENRE=", StringComparison.Ordinal)
                    If pos <> -1 Then
                        pos += 7
                        Dim epos As Integer = info.IndexOf(vbLf, pos)
                        If epos <> -1 Then
                            albumInfo.Genre = info.Substring(pos, epos - pos)
                            'http://www.freedb.de/genres.html
                            'blues, classical, country, data, folk, jazz, newage, reggae, rock, soundtrack, misc
                        End If
                    End If
                End If

                ' Durations and titles were stored with NullChar separators in the same order, so
                ' the duration for each track is taken at the index equal to the number of tracks
                ' added so far.
                Dim durations As String() = cookie.Tags(TagCode.FileDuration).Split(ControlChars.NullChar)
                For Each title As String In cookie.Tags(TagCode.Title).Split(ControlChars.NullChar)
                    Dim track As AlbumTrack = New AlbumTrack()
                    ' A title written as "Artist / Title" gives the track its own artist.
                    ' Otherwise the track takes the album artist and the whole text is its title.
                    Dim separatorIndex As Integer = title.IndexOf(" / ")
                    If separatorIndex <> -1 Then
                        track.DisplayArtist = title.Substring(0, separatorIndex).Trim()
                        If track.DisplayArtist = "Various" Then

                            track.DisplayArtist = "Various Artists"
                        End If
                        track.Title = title.Substring(separatorIndex + 3).Trim()
                    Else
                        track.DisplayArtist = albumInfo.Artist
                        track.Title = title
                    End If
                    ' Track numbers follow list order, starting at 1, and are written both to the
                    ' property and to the TrackNo tag.
                    track.TrackNo = albumInfo.Tracks.Count + 1
                    track(TagCode.TrackNo) = track.TrackNo.ToString()
                    ' If the duration text fails to parse, the track's duration is left as
                    ' TryParse sets it.
                    Duration.TryParse(durations(albumInfo.Tracks.Count), track.Duration)

                    albumInfo.Tracks.Add(track)
                Next

                Return albumInfo
            End Function
        End Class


        '---------------------------------------------------------------------------------

        '---------------------------------------------------------------------------------
        Public Class FlickrApi

            '----------------------------------------------------------

            '----------------------------------------------------------
            Public Shared Function GetArtistPictureUrls(ByVal artistName As String, Optional ByVal pageLimit As Int32 = 50) As Url()

                ' The results collect photo URLs from up to two searches, a text search and then a
                ' tag search, in that order.
                Dim results As New List(Of Url)

                Dim request As New HttpSession(10000)
                Dim response As String
                ' Any failure in the first search, including network or XML errors, is ignored,
                ' and the method goes on with whatever URLs were collected.
                Try
                    response = request.RequestXml(New Url("https://api.flickr.com/services/rest?method=flickr.photos.search&text=" & Uri.EscapeDataString(artistName) & "&group_id=83934753@N00&sort=relevance&per_page=50&api_key=YOUR_FLICKR_API_KEY"))
                    Using reader = New XmlTextReader(response, XmlNodeType.Document, Nothing)
                        While reader.Read()
                            If reader.NodeType <> XmlNodeType.Element OrElse reader.Name <> "photo" Then
                                Continue While
                            End If
                            results.Add(New Url("https://farm" + reader.GetAttribute("farm") + ".staticflickr.com/" + reader.GetAttribute("server") + "/" + reader.GetAttribute("id") + "_" + reader.GetAttribute("secret") + ".jpg"))
                        End While
                    End Using
                Catch
                End Try

                ' The second search runs when the first found fewer than 16 photos or the caller
                ' asked for more than 50. It requests only the shortfall; for example, a pageLimit
                ' of 50 with 10 found requests 40. This request is not inside the Try, so its
                ' failures reach the caller.
                If results.Count() < 16 OrElse pageLimit > 50 Then

                    ' tag_mode=all asks only for photos tagged with both the artist name and
                    ' "music".
                    response = request.RequestXml(New Url("https://api.flickr.com/services/rest?method=flickr.photos.search&tags=" & Uri.EscapeDataString(artistName) & ",music&tag_mode=all&sort=relevance&per_page=" & (pageLimit - results.Count()) & "&api_key=YOUR_FLICKR_API_KEY"))
                    Using reader = New XmlTextReader(response, XmlNodeType.Document, Nothing)
                        While reader.Read()
                            If reader.NodeType <> XmlNodeType.Element OrElse reader.Name <> "photo" Then
                                Continue While
                            End If
                            results.Add(New Url("https://farm" + reader.GetAttribute("farm") + ".staticflickr.com/" + reader.GetAttribute("server") + "/" + reader.GetAttribute("id") + "_" + reader.GetAttribute("secret") + ".jpg"))
                        End While
                    End Using

                End If

                ' URLs from the text search come first, followed by those from the tag search.
                Return results.ToArray()
            End Function
        End Class


        '---------------------------------------------------------------------------------
        Partial Private Class GraceNoteWebApi

            '----------------------------------------------------------
            Private Shared sessionUserId As String = Nothing

            '----------------------------------------------------------
            Private Shared ReadOnly Property UserId() As String
                Get

                    ' The id is looked up once per process. It is first read from a file in the
                    ' application data folder, and the service is registered only if no id was
                    ' read.
                    If sessionUserId Is Nothing Then
                        'Register the MusicBee Web API client and retrieve a unique client
                        'ID, which must be stored and passed with each query sent to GraceNote
                        Dim userIdPath As Url = FileLocation.BuildUrl(Settings.EnvironmentSettings.ApplicationDataPath, "GraceNoteUserId.dat")
                        ' A missing or unreadable file is ignored, which leaves sessionUserId as
                        ' Nothing so that registration is tried next.
                        Try
                            Using fs = Win32.NativeIO.File.OpenReadStream(userIdPath, FileShare.Read, FileOptions.SequentialScan, True)
                                If fs IsNot Nothing Then
                                    Using sr = New StreamReader(fs)
                                        sessionUserId = sr.ReadLine()
                                    End Using
                                End If
                            End Using
                        Catch
                        End Try
                        ' Registration sends a REGISTER query and takes the text between <USER>
                        ' and </USER>. That id is saved to the file, replacing any old content, so
                        ' later runs reuse it.
                        If sessionUserId Is Nothing Then
                            Try
                                Dim request As New HttpSession()
                                Dim response As String = request.RequestString(New Url("https://YOUR_CLIENT_ID.web.cddbp.net/webapi/xml/1.0/"), "<QUERIES><QUERY CMD=""REGISTER""><CLIENT>YOUR_CLIENT_ID-YOUR_CLIENT_TAG</CLIENT></QUERY></QUERIES>")

                                Dim pos As Integer = response.IndexOf("<USER>", StringComparison.Ordinal)
                                If pos <> -1 Then
                                    pos += 6
                                    Dim epos As Integer = response.IndexOf("</USER>", pos, StringComparison.Ordinal)
                                    If epos <> -1 Then
                                        sessionUserId = response.Substring(pos, epos - pos)
                                        Using fs = Win32.NativeIO.File.OpenWriteStream(userIdPath, FileMode.Create, FileAccess.Write, FileShare.None, 4096, False)
                                            Using sw = New StreamWriter(fs)
                                                sw.WriteLine(sessionUserId)
                                            End Using
                                        End Using
                                    End If
                                End If
                            Catch
                            End Try
                        End If
                    End If

                    Return sessionUserId
                End Get
            End Property

            '----------------------------------------------------------
            Private Shared ReadOnly Property QueryHeader() As String
                Get
                    ' Every query opens with this authentication block and the current UI
                    ' culture's three-letter language code, for example "eng". Callers append
                    ' their QUERY element and the closing </QUERIES>.
                    Return "<QUERIES><AUTH><CLIENT>YOUR_CLIENT_ID-YOUR_CLIENT_TAG</CLIENT><USER>" & UserId & "</USER></AUTH><LANG>" & CultureInfo.CurrentCulture.ThreeLetterISOLanguageName & "</LANG>"
                End Get
            End Property

            '----------------------------------------------------------
            '----------------------------------------------------------
            Public Shared Function QueryMatchingReleases(ByVal discId As String) As List(Of RequestResponse)

                ' Looks up releases by a disc table of contents, where discId is the offsets
                ' string placed inside <OFFSETS>.
                Dim results As New List(Of RequestResponse)

                If UserId Is Nothing Then Return results

                Dim request As New HttpSession()
                Dim response As String = request.RequestString(New Url("https://YOUR_CLIENT_ID.web.cddbp.net/webapi/xml/1.0/"), QueryHeader & "<QUERY CMD=""ALBUM_TOC""><TOC><OFFSETS>" & discId & "</OFFSETS></TOC></QUERY></QUERIES>")
                Dim pos As Integer = 0
                While True
                    ' Each <ALBUM ...>...</ALBUM> block is cut out and parsed on its own. Adding
                    ' 8, the length of "</ALBUM>", keeps the closing tag in the slice and moves
                    ' the scan past it.
                    pos = response.IndexOf("<ALBUM ", pos, StringComparison.Ordinal)
                    If pos = -1 Then Exit While

                    Dim epos As Integer = response.IndexOf("</ALBUM>", pos, StringComparison.Ordinal)
                    If epos = -1 Then Exit While

                    epos += 8

                    Dim release = ParseRelease(response.Substring(pos, epos - pos), False)
                    ' Parsed blocks without an Id are dropped.
                    If release.Id IsNot Nothing Then
                        release.Tags(TagCode.OtherTags) = ControlChars.NullChar
                        release.Tags(TagCode.FileKind) = "Album Official"
                        results.Add(release)
                    End If
                    pos = epos
                End While
                Return results
            End Function

            Public Shared Function QueryMatchingTracks(ByVal artistName As String, ByVal trackTitle As String, ByVal albumName As String) As List(Of RequestResponse)
                ' Passing -1 for discNo and trackCount means no disc suffix is added to the album
                ' name.
                Return QueryMatchingReleases(artistName, albumName, trackTitle, -1, -1)
            End Function

            Public Shared Function QueryMatchingReleases(ByVal artistName As String, ByVal albumName As String, ByVal trackTitle As String, ByVal discNo As Integer, ByVal trackCount As Integer) As List(Of RequestResponse)

                Dim results As New List(Of RequestResponse)

                If UserId Is Nothing Then Return results

                'Grace note API blindly matches releases to tracks and sometimes yields incorrect results. 
                'Appending the disc no to the album search improves results in many cases.
                If discNo > 0 Then
                    Dim discSuffix As String = " [Disc " & discNo & "]"
                    If albumName.IndexOf(discSuffix, StringComparison.OrdinalIgnoreCase) = -1 Then albumName &= discSuffix
                End If

                Dim request As New HttpSession()
                Dim response As String
                ' With a track title the search includes it and ParseRelease is told a track was
                ' given. Without one the search asks for extended artist data and three-level
                ' genre detail.
                If Not String.IsNullOrEmpty(trackTitle) Then

                    response = request.RequestString(New Url("https://YOUR_CLIENT_ID.web.cddbp.net/webapi/xml/1.0/"), QueryHeader & "<QUERY CMD=""ALBUM_SEARCH""><MODE>SINGLE_BEST</MODE><TEXT TYPE=""ARTIST"">" & XmlParser.EscapeValue(artistName) & "</TEXT><TEXT TYPE=""TRACK_TITLE"">" & XmlParser.EscapeValue(trackTitle) & "</TEXT><TEXT TYPE=""ALBUM_TITLE"">" & XmlParser.EscapeValue(albumName) & "</TEXT></QUERY></QUERIES>")
                Else
                    response = request.RequestString(New Url("https://YOUR_CLIENT_ID.web.cddbp.net/webapi/xml/1.0/"), QueryHeader & "<QUERY CMD=""ALBUM_SEARCH""><MODE>SINGLE_BEST</MODE><OPTION><PARAMETER>SELECT_EXTENDED</PARAMETER><VALUE>ARTIST_OET</VALUE></OPTION><OPTION><PARAMETER>SELECT_DETAIL</PARAMETER><VALUE>GENRE:3LEVEL,ARTIST_TYPE:2LEVEL</VALUE></OPTION><TEXT TYPE=""ARTIST"">" & XmlParser.EscapeValue(artistName) & "</TEXT><TEXT TYPE=""ALBUM_TITLE"">" & XmlParser.EscapeValue(albumName) & "</TEXT></QUERY></QUERIES>")
                End If

                ' SINGLE_BEST mode means this path adds at most one release to the list.
                Dim release = ParseRelease(response, Not String.IsNullOrEmpty(trackTitle))
                If release.Id IsNot Nothing Then
                    release.Tags(TagCode.FileKind) = "Album Official"
                    results.Add(release)
                End If

                Return results
            End Function

            '----------------------------------------------------------
            Public Shared Function GetReleaseInformation(ByVal cookie As RequestResponse) As AlbumInformation

                'Release info may already have been populated by QueryMatchingTracks() 
                If cookie.Tags(TagCode.Custom1).Length <= 1 Then

                    'Otherwise retrieve detailed album info based on the release ID
                    Dim request As New HttpSession()
                    ' The fetched release replaces the local cookie, so the caller's TrackNo tag
                    ' is saved first and copied onto the new one.
                    Dim trackNoState As String = cookie.Tags(TagCode.TrackNo)
                    cookie = ParseRelease(request.RequestString(New Url("https://YOUR_CLIENT_ID.web.cddbp.net/webapi/xml/1.0/"), QueryHeader & "<QUERY CMD=""ALBUM_FETCH""><GN_ID>" & cookie.Id & "</GN_ID><OPTION><PARAMETER>SELECT_EXTENDED</PARAMETER><VALUE>ARTIST_OET</VALUE></OPTION><OPTION><PARAMETER>SELECT_DETAIL</PARAMETER><VALUE>GENRE:3LEVEL,ARTIST_TYPE:2LEVEL</VALUE></OPTION></QUERY></QUERIES>"), False)
                    cookie.Tags(TagCode.TrackNo) = trackNoState
                End If

                Dim albumInfo = New AlbumInformation()
                albumInfo.Name = cookie.Tags(TagCode.Album)
                albumInfo.Artist = cookie.Tags(TagCode.AlbumArtist)
                albumInfo.Year = cookie.Tags(TagCode.Year)
                albumInfo.Genre = cookie.Tags(TagCode.Genre)
                albumInfo.GenreSplits = cookie.Tags(TagCode.GenreSplits)
                Int32.TryParse(cookie.Tags(TagCode.DiscNo), albumInfo.DiscNo)
                ' Custom1 holds four NullChar-separated fields per track: display artist,
                ' pipe-separated artists, title, and a fourth field not read here. With fewer than
                ' four fields the album is returned with no tracks.
                Dim tracks As String() = cookie.Tags(TagCode.Custom1).Split(ControlChars.NullChar)
                If tracks.Length <= 3 Then Return albumInfo
                ' For example, 12 fields give i = 0, 4 and 8, which become tracks 1, 2 and 3.
                ' Leftover fields that do not make a full group of four are ignored.
                For i As Integer = 0 To tracks.Length - 4 Step 4
                    Dim track = New AlbumTrack()
                    track.TrackNo = i \ 4 + 1
                    track(TagCode.TrackNo) = track.TrackNo.ToString()
                    ' An empty display artist falls back to the album artist, unless the album
                    ' artist is "Various Artists", in which case it stays empty.
                    track.DisplayArtist = If(tracks(i).Length = 0 AndAlso [String].Compare(albumInfo.Artist, "Various Artists", StringComparison.OrdinalIgnoreCase) <> 0, albumInfo.Artist, tracks(i))
                    track.Artists = tracks(i + 1).Split("|"c)
                    track.Title = tracks(i + 2)
                    albumInfo.Tracks.Add(track)
                Next

                Return albumInfo
            End Function

            '----------------------------------------------------------
            Public Shared Function GetArtworkUrl(ByVal artistName As String, ByVal albumName As String) As Url

                If UserId Is Nothing Then
                    Return Url.Empty
                End If

                ' This request uses a shorter 7500 timeout. The artist text is left out when
                ' artistName is Nothing, so the search then runs on the album title alone.
                Dim request As New HttpSession(7500)
                Dim response = request.RequestString(New Url("https://YOUR_CLIENT_ID.web.cddbp.net/webapi/xml/1.0/"), QueryHeader + "<QUERY CMD=""ALBUM_SEARCH""><MODE>SINGLE_BEST</MODE><OPTION><PARAMETER>SELECT_EXTENDED</PARAMETER><VALUE>COVER</VALUE></OPTION><OPTION><PARAMETER>COVER_SIZE</PARAMETER><VALUE>LARGE</VALUE></OPTION>" & If(artistName Is Nothing, "", "<TEXT TYPE=""ARTIST"">" + XmlParser.EscapeValue(artistName) + "</TEXT>") & "<TEXT TYPE=""ALBUM_TITLE"">" + XmlParser.EscapeValue(albumName) + "</TEXT></QUERY></QUERIES>")

                Using reader As New XmlTextReader(response, XmlNodeType.Document, Nothing)

                    reader.WhitespaceHandling = WhitespaceHandling.None

                    While reader.Read()
                        ' The first URL element with TYPE="COVERART" gives the answer, and its
                        ' text is the large cover address. If none is found, the method returns
                        ' Url.Empty.
                        If reader.NodeType = XmlNodeType.Element AndAlso reader.Name = "URL" AndAlso reader.GetAttribute("TYPE") = "COVERART" Then
                            Select Case reader.Name
                                Case "RESPONSE"
                                    If reader.GetAttribute("STATUS") <> "OK" Then
                                        Return Url.Empty
                                    End If

                                Case "URL"
                                    If reader.GetAttribute("TYPE") = "COVERART" Then
                                        Return New Url(reader.ReadString())
                                    End If
                            End Select

                        End If
                    End While
                End Using

                Return Url.Empty
            End Function

            '----------------------------------------------------------
            Public Shared Function GetLyrics(ByVal artistName As String, ByVal trackTitle As String) As LyricsInformation

                ' Search for track
                If UserId Is Nothing Then Return Nothing
                Dim request As New HttpSession()
                ' Lyrics take two requests: a search that yields a lyrics GN_ID, then a fetch of
                ' that id.
                Dim response As String = request.RequestString(New Url("https://YOUR_CLIENT_ID.web.cddbp.net/webapi/xml/1.0/"), QueryHeader & "<QUERY CMD=""LYRIC_SEARCH""><MODE>SINGLE_BEST</MODE><TEXT TYPE=""ARTIST"">" & XmlParser.EscapeValue(artistName) & "</TEXT><TEXT TYPE=""TRACK_TITLE"">" & XmlParser.EscapeValue(trackTitle) & "</TEXT></QUERY></QUERIES>")
                Dim lyricsId As String = Nothing
                Dim resultCount As Integer
                Using reader As New XmlTextReader(response, XmlNodeType.Document, Nothing)

                    reader.WhitespaceHandling = WhitespaceHandling.None
                    Dim trackArtist As String = Nothing
                    Dim responseTrackTitle As String = Nothing

                    ' Reading stops at the first LINE element, so only fields that come before the
                    ' lyric text are captured. Later GN_ID, ARTIST or TITLE elements overwrite
                    ' earlier ones.
                    While reader.Read()
                        If reader.NodeType <> XmlNodeType.Element Then Continue While
                        Select Case reader.Name
                            Case "RESPONSE"
                                If reader.GetAttribute("STATUS") <> "OK" Then Return Nothing

                            Case "COUNT"
                                If Not Integer.TryParse(reader.ReadString(), resultCount) Then Return Nothing

                            Case "GN_ID"
                                lyricsId = reader.ReadString()

                            Case "ARTIST"
                                trackArtist = reader.ReadString()

                            Case "TITLE"
                                responseTrackTitle = reader.ReadString()

                            Case "LINE"
                                Exit While
                        End Select
                    End While

                    ' When the service reports more than one result, its best match is accepted
                    ' only if both its artist and title are similar to what was asked for. A
                    ' single result is accepted without that check.
                    If resultCount > 1 _
                        AndAlso (Not StringHelper.IsSimilar(trackArtist, artistName) _
                                OrElse Not StringHelper.IsSimilar(responseTrackTitle, trackTitle)) Then

                        Return Nothing
                    End If
                End Using

                ' With no id from the search, nothing is fetched and the result is Nothing.
                If lyricsId Is Nothing Then Return Nothing

                ' Retrieve lyrics for track based on returned lyric ID
                response = request.RequestString(New Url("https://YOUR_CLIENT_ID.web.cddbp.net/webapi/xml/1.0/"), QueryHeader & "<QUERY CMD=""LYRIC_FETCH""><GN_ID>" & lyricsId & "</GN_ID></QUERY></QUERIES>")

                Dim lyrics As New StringBuilder(4096)

                Using reader As New XmlTextReader(response, XmlNodeType.Document, Nothing)

                    While reader.Read()
                        If reader.NodeType <> XmlNodeType.Element Then Continue While

                        Select Case reader.Name
                            Case "RESPONSE"
                                If reader.GetAttribute("STATUS") <> "OK" Then Return Nothing

                            Case "BLOCK"
                                ' A line feed goes before each block and each line except the
                                ' first content, so blocks end up separated by a blank line. For
                                ' example, block 1 with lines A and B and block 2 with line C
                                ' gives "A\nB\n\nC".
                                If lyrics.Length > 0 Then lyrics.Append(ControlChars.Lf)

                            Case "LINE"
                                If lyrics.Length > 0 Then lyrics.Append(ControlChars.Lf)

                                lyrics.Append(reader.ReadString())
                        End Select

                    End While
                End Using

                ' A reply with no lyric lines returns Nothing instead of an empty lyrics object.
                Return If(lyrics.Length > 0, New LyricsInformation(WebHost.GraceNote, lyrics.ToString()), Nothing)
            End Function
        End Class

    End Class
End Namespace
