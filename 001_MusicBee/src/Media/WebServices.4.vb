' Queries two online music metadata services and turns their XML replies into RequestResponse tag
' sets or AlbumInformation objects. The GraceNote part parses a single album reply. The
' MusicBrainz part builds search URLs, fetches XML through RequestXml and converts releases
' through ParseReleases. GetFilteredMatches removes duplicate and off-target releases before the
' MusicBrainz lookups return them. Per-track details travel between these methods packed into the
' Custom1 tag as NUL-separated fields, and GetReleaseInformation unpacks them into AlbumTrack
' objects.
Imports System.Text
Imports System.Xml

Namespace Media
Partial Class WebServices
#Region "GraceNote Web API"
    Partial Private Class GraceNoteWebApi
        ''' <summary>
        ''' Reads forward through the reply and fills tags as elements appear, stopping at the first
        ''' closing ALBUM element, so only the first album in the reply is used. When
        ''' isTrackOriented is set, every TRACK overwrites the same Title, Artist and TrackNo tags,
        ''' so the last track read wins. Otherwise each track is appended to a NUL-delimited buffer
        ''' that ends up in Custom1.
        ''' </summary>
        Private Shared Function ParseRelease(xml As String, isTrackOriented As Boolean) As RequestResponse
            Dim album As New RequestResponse()
            ' Host is set before parsing so that even the early return on a failed status reports
            ' its source.
            album.Host = WebHost.GraceNote
            Using reader As New XmlTextReader(xml, XmlNodeType.Document, Nothing)
                reader.WhitespaceHandling = WhitespaceHandling.None
                Dim genres As New List(Of String)()
                Dim trackArtists As New StringBuilder(2048)
                While reader.Read()
                    If reader.NodeType = XmlNodeType.Element Then
                        Select Case reader.Name
                            Case "RESPONSE"
                                ' A status other than OK returns the response with only Host set
                                ' and no tags.
                                If reader.GetAttribute("STATUS") <> "OK" Then Return album
                            Case "GN_ID"
                                album.Id = reader.ReadString()
                            Case "TITLE"
                                Dim albumName As String = reader.ReadString()
                                ' Detects a trailing " [Disc N]" suffix, which is exactly 9
                                ' characters for a single-digit disc, for example "Name [Disc 2]"
                                ' gives DiscNo "2" and album "Name".
                                If albumName.EndsWith("]") AndAlso albumName.Length > 9 AndAlso albumName.Substring(albumName.Length - 9, 7) = " [Disc " Then
                                    album.Tags(TagCode.DiscNo) = albumName.Substring(albumName.Length - 2, 1)
                                    albumName = albumName.Substring(0, albumName.Length - 9).TrimEnd()
                                End If
                                album.Tags(TagCode.Album) = albumName
                            Case "ARTIST"
                                album.Tags(TagCode.AlbumArtist) = reader.ReadString()
                            Case "DATE"
                                album.Tags(TagCode.Year) = reader.ReadString()
                            Case "GENRE"
                                genres.Add(reader.ReadString())
                            Case "TRACK"
                                Dim trackNo As String = ""
                                Dim title As String = ""
                                Dim artistDesc As String = ""
                                Dim artists As String = ""
                                ' ReadSubtree confines the inner loop to this TRACK, so its TITLE
                                ' and ARTIST children do not reach the album-level cases above.
                                Using trackReader = reader.ReadSubtree()
                                    While trackReader.Read()
                                        If trackReader.NodeType = XmlNodeType.Element Then
                                            Select Case trackReader.Name
                                                Case "TRACK_NUM"
                                                    trackNo = trackReader.ReadString()
                                                Case "ARTIST"
                                                    artistDesc = trackReader.ReadString()
                                                Case "ARTIST_TYPE"
                                                    ' For mixed credits, "A Feat. B" becomes "A|B". Any
                                                    ' other number of parts leaves artists empty.
                                                    If trackReader.ReadString() = "Mixed" Then
                                                        Dim artistArray = artistDesc.Split({" Feat. "}, StringSplitOptions.RemoveEmptyEntries)
                                                        If artistArray.Length = 2 Then
                                                            artists = artistArray(0).TrimEnd() & "|" & artistArray(1).Trim()
                                                        End If
                                                    End If
                                                Case "TITLE"
                                                    title = trackReader.ReadString()
                                            End Select
                                        End If
                                    End While
                                End Using
                                If isTrackOriented Then
                                    album.Tags(TagCode.Title) = title
                                    ' Falls back to the album artist when the track has no artist
                                    ' of its own.
                                    album.Tags(TagCode.Artist) = If(String.IsNullOrEmpty(artistDesc), album.Tags(TagCode.AlbumArtist), artistDesc)
                                    album.Tags(TagCode.TrackNo) = trackNo
                                Else
                                    ' Each track adds four NUL-terminated fields: display artist,
                                    ' pipe-joined artists, title and an empty field.
                                    trackArtists.Append(artistDesc)
                                    trackArtists.Append(ChrW(0))
                                    trackArtists.Append(artists)
                                    trackArtists.Append(ChrW(0))
                                    trackArtists.Append(title)
                                    trackArtists.Append(ChrW(0))
                                    trackArtists.Append(ChrW(0))
                                End If
                        End Select
                    ElseIf reader.NodeType = XmlNodeType.EndElement AndAlso reader.Name = "ALBUM" Then
                        Exit While
                    End If
                End While
                ' The first genre becomes Genre. GenreSplits is only written when there are at
                ' least two distinct genres, joined with NUL.
                If genres.Count > 0 Then
                    album.Tags(TagCode.Genre) = genres(0)
                    If genres.Count > 1 Then
                        Dim uniqueGenres = StringHelper.GetUniqueValues(genres)
                        If uniqueGenres.Length > 1 Then album.Tags(TagCode.GenreSplits) = StringHelper.GetCombinedValue(uniqueGenres, ChrW(0))
                    End If
                End If
                ' In track mode Custom1 is set to a single space rather than left holding the
                ' track buffer.
                album.Tags(TagCode.Custom1) = If(isTrackOriented, " ", trackArtists.ToString())
            End Using
            Return album
        End Function
    End Class
#End Region

#Region "MusicBrainz Web API"
    Partial Friend Class MusicBrainzWebApi
        Shared lastRequestTime As Long = 0
        Public Shared Function GetMbArtistId(artistName As String) As String
            ' Asks for a single result and takes the first artist element. Its id is returned only
            ' when the match score is exactly "100", otherwise Nothing.
            Dim xml As String = RequestXml("artist/?query=artist:%22" & Uri.EscapeDataString(artistName) & "%22&limit=1", 5000)
            Using reader As New XmlTextReader(xml, XmlNodeType.Document, Nothing)
                Do While reader.Read()
                    If reader.NodeType = XmlNodeType.Element AndAlso reader.Name = "artist" Then
                        If reader.GetAttribute("ext:score") = "100" Then Return reader.GetAttribute("id")
                        Exit Do
                    End If
                Loop
            End Using
            Return Nothing
        End Function

        ''' <summary>
        ''' Searches recordings by artist and title. When releaseTypes is given, a release is kept
        ''' if its FileKind tag starts with any listed type. The inner Exit For stops a release from
        ''' being added twice when it matches more than one type. A Nothing releaseTypes returns
        ''' every parsed release.
        ''' </summary>
        Public Shared Function QueryMatchingTracks(artistName As String, trackTitle As String, albumName As String, releaseTypes As String()) As List(Of RequestResponse)
            Dim releases = ParseReleases(RequestXml("recording/?query=artist:%22" & Uri.EscapeDataString(artistName) & "%22+and+recording:%22" & Uri.EscapeDataString(trackTitle) & "%22&limit=30", 20000), -1, True, False)
            If Not releaseTypes Is Nothing Then
                Dim filteredReleases As New List(Of RequestResponse)
                For Each release In releases
                    For Each releaseType In releaseTypes
                        If release.Tags(TagCode.FileKind).StartsWith(releaseType) Then
                            filteredReleases.Add(release)
                            Exit For
                        End If
                    Next
                Next
                releases = filteredReleases
            End If
            Return releases
        End Function

        Public Shared Function GetReleaseId(artistName As String, albumName As String) As String
            Return GetMbId("release", artistName, albumName)
        End Function
        Public Shared Function GetReleaseGroupId(artistName As String, albumName As String) As String
            Return GetMbId("release-group", artistName, albumName)
        End Function
        ''' <summary>
        ''' idType is both the search path and the element name to look for. A Nothing artist drops
        ''' the artist clause, so only the release name is searched. As with the artist lookup, only
        ''' a score of exactly "100" yields an id.
        ''' </summary>
        Private Shared Function GetMbId(idType As String, artistName As String, albumName As String) As String
            Dim xml As String = RequestXml(idType & "/?query=" & If(artistName Is Nothing, "", "artist:%22" & Uri.EscapeDataString(artistName) & "%22+and+") & "release:%22" & Uri.EscapeDataString(albumName) & "%22&limit=1", 3500)
            Using reader As New XmlTextReader(xml, XmlNodeType.Document, Nothing)
                Do While reader.Read()
                    If reader.NodeType = XmlNodeType.Element AndAlso reader.Name = idType Then
                        If reader.GetAttribute("ext:score") = "100" Then Return reader.GetAttribute("id")
                        Exit Do
                    End If
                Loop
            End Using
            Return Nothing
        End Function

        Public Shared Function QueryMatchingReleases(musicBrainzId As String, discNo As Integer) As List(Of RequestResponse)
            Return GetMatchingReleases(musicBrainzId, Nothing, Nothing, Nothing, discNo, -1)
        End Function
        Public Shared Function QueryMatchingReleases(artistName As String, albumName As String, trackTitle As String, discNo As Integer, trackCount As Integer) As List(Of RequestResponse)
            Return GetMatchingReleases(Nothing, artistName, albumName, trackTitle, discNo, trackCount)
        End Function
        ''' <summary>
        ''' Looks up releases by disc id. For multi-disc releases it keeps only the entry whose disc
        ''' number matches the medium that actually carries this disc id. It walks the list
        ''' backwards so RemoveAt does not shift entries still to be visited.
        ''' </summary>
        Public Shared Function QueryMatchingReleases(discId As String) As List(Of RequestResponse)
            Dim releases = ParseReleases(RequestXml("discid/" & discId & "?inc=artist-credits+recordings", 20000), -1, False, False)
            ' Caches the medium position found per release id. A release listed once per disc then
            ' needs only one extra request when the disc id was found.
            Dim validatedDiscNoByReleaseId As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
            For k = releases.Count - 1 To 0 Step -1
                Dim release = releases(k)
                Dim id = release.Id
                ' Entries without an id cannot be checked against their release and are dropped.
                If String.IsNullOrEmpty(id) Then
                    releases.RemoveAt(k)
                Else
                    Dim totalDiscs As Integer
                    If Integer.TryParse(release.Tags(TagCode.DiscCount), totalDiscs) AndAlso totalDiscs > 1 Then
                        Dim discNo = 0
                        ' When the disc id is not found on any medium, nothing is cached. discNo
                        ' stays 0 and the release is fetched again for its next entry.
                        If Not validatedDiscNoByReleaseId.TryGetValue(id, discNo) Then
                            Dim xml As String = RequestXml("release/" & id & "/?inc=discids", 20000)
                            Using reader As New XmlTextReader(xml, XmlNodeType.Document, Nothing)
                                reader.WhitespaceHandling = WhitespaceHandling.None
                                While reader.Read()
                                    If reader.NodeType = XmlNodeType.Element AndAlso reader.Name = "medium" Then
                                        Using mediaReader = reader.ReadSubtree()
                                            Dim position = -1
                                            While mediaReader.Read()
                                                If mediaReader.NodeType = XmlNodeType.Element Then
                                                    If mediaReader.Name = "position" Then
                                                        ' position is remembered so that a later disc
                                                        ' element inside the same medium can be tied to it.
                                                        ' It stays -1 if no position element precedes the
                                                        ' disc.
                                                        Integer.TryParse(mediaReader.ReadString(), position)
                                                    ElseIf mediaReader.Name = "disc" AndAlso String.Compare(mediaReader.GetAttribute("id"), discId, StringComparison.Ordinal) = 0 AndAlso Not validatedDiscNoByReleaseId.ContainsKey(id) Then
                                                        discNo = position
                                                        validatedDiscNoByReleaseId.Add(id, discNo)
                                                    End If
                                                End If
                                            End While
                                            mediaReader.Close()
                                        End Using
                                    End If
                                End While
                            End Using
                        End If
                        ' Example: a two-disc release appears with DiscNo "1" and "2". If the disc
                        ' id sits on medium position 2, only the "2" entry survives.
                        If release.Tags(TagCode.DiscNo) <> discNo.ToString() Then releases.RemoveAt(k)
                    End If
                End If
            Next
            ' No album name and a track count of -1 mean only duplicate removal applies here.
            Return GetFilteredMatches(releases, Nothing, -1)
        End Function
        ''' <summary>
        ''' Chooses the query by what is supplied. A MusicBrainz id fetches that release directly.
        ''' Otherwise a track title searches recordings, and failing both it searches releases by
        ''' artist and album. discNo is passed through to ParseReleases in each case.
        ''' </summary>
        Private Shared Function GetMatchingReleases(musicBrainzId As String, artistName As String, albumName As String, trackTitle As String, discNo As Integer, trackCount As Integer) As List(Of RequestResponse)
            Dim releases As List(Of RequestResponse)
            If Not musicBrainzId Is Nothing Then
                releases = ParseReleases(RequestXml("release/" & musicBrainzId & "/?inc=artists+labels+recordings", 20000), discNo, False, False)
            ElseIf Not String.IsNullOrEmpty(trackTitle) Then
                releases = ParseReleases(RequestXml("recording/?query=artist:%22" & Uri.EscapeDataString(artistName) & "%22+and+recording:%22" & Uri.EscapeDataString(trackTitle) & "%22&limit=20", 20000), discNo, False, False)
                If Not String.IsNullOrEmpty(albumName) Then
                    ' check album name to ensure substring matching found the correct album
                    Dim matches = New List(Of RequestResponse)()
                    For Each release In releases
                        ' Recording search can match loosely, so results are narrowed to albums
                        ' similar to the requested name.
                        If StringHelper.IsSimilar(release.Tags(TagCode.Album), albumName) Then matches.Add(release)
                    Next
                    releases = matches
                End If
            Else
                releases = ParseReleases(RequestXml("release/?query=artist:%22" & Uri.EscapeDataString(artistName) & "%22+and+release:%22" & Uri.EscapeDataString(albumName) & "%22&limit=10", 20000), discNo, False, False)
            End If
            Return GetFilteredMatches(releases, albumName, trackCount)
        End Function

        ''' <summary> Eliminate duplicates (releases exactly or nearly identical) </summary>
        Private Shared Function GetFilteredMatches(list As List(Of RequestResponse), albumName As String, trackCount As Integer) As List(Of RequestResponse)
            Dim filteredList As New List(Of RequestResponse)(), orderedIndexList As New List(Of Integer)()
            For k = 0 To list.Count - 1
                Dim release = list(k)
                Dim releaseTrackCount As Integer
                If trackCount <= 0 OrElse Not Integer.TryParse(release.Tags(TagCode.TrackCount), releaseTrackCount) OrElse releaseTrackCount = trackCount Then
                    Dim found = False
                    For i = k + 1 To list.Count - 1
                        Dim second = list(i)
                        If release.Tags(TagCode.Year) = second.Tags(TagCode.Year) AndAlso String.Compare(release.Tags(TagCode.Album), second.Tags(TagCode.Album), StringComparison.OrdinalIgnoreCase) = 0 AndAlso release.Tags(TagCode.DiscNo) = second.Tags(TagCode.DiscNo) AndAlso String.Compare(release.Tags(TagCode.FileKind), second.Tags(TagCode.FileKind), StringComparison.OrdinalIgnoreCase) = 0 AndAlso
                           String.Compare(release.Tags(TagCode.Publisher), second.Tags(TagCode.Publisher), StringComparison.OrdinalIgnoreCase) = 0 AndAlso
                           String.Compare(release.Tags(TagCode.OtherTags), second.Tags(TagCode.OtherTags), StringComparison.OrdinalIgnoreCase) = 0 Then
                            found = True
                            Exit For
                        End If
                    Next
                    If Not found Then
                        If Not String.IsNullOrEmpty(albumName) AndAlso StringHelper.IsSimilar(release.Tags(TagCode.Album), albumName) Then
                            ' prefer releases whose album name is similar to the requested one
                            orderedIndexList.Add(filteredList.Count)
                        End If
                        filteredList.Add(release)
                    End If
                End If
            Next
            ' When some but not all releases are similar to the requested album, only the similar
            ' ones are returned. Example: 5 releases with 2 similar gives those 2. When none are
            ' similar, the whole filtered list is kept.
            If orderedIndexList.Count > 0 AndAlso orderedIndexList.Count < list.Count Then
                Dim similarReleases As New List(Of RequestResponse)()
                For Each i In orderedIndexList
                    similarReleases.Add(filteredList(i))
                Next
                filteredList = similarReleases
            End If
            Return filteredList
        End Function

        ''' <summary>
        ''' Pages through a release search for a date window from daysBeforeOffset days ago to
        ''' daysRange days ahead, 200 results per request. The total count is read from the first
        ''' page's release-list element. A missing or zero count returns Nothing. Any exception
        ''' stops paging, and notLoadedCount reports how many results were never fetched.
        ''' </summary>
        Public Shared Function QueryNewReleases(daysBeforeOffset As Integer, daysRange As Integer, artistName As String, ByRef notLoadedCount As Integer) As List(Of AlbumInformation)
            notLoadedCount = 0
            Dim releaseCount As Integer = 0, fetchedCount As Integer = 0, xml As String, releaseDate As Date, ri As AlbumInformation
            Dim minReleaseDate As Date = Date.UtcNow.AddDays(-daysBeforeOffset)
            Dim releaseInfos As New List(Of AlbumInformation)()
            Do
                Try
                    xml = RequestXml("release/?query=date:[%22" & minReleaseDate.ToString("yyyy-MM-dd") & "%22%20TO%20%22" & Date.UtcNow.AddDays(daysRange).ToString("yyyy-MM-dd") & "%22]" & If(String.IsNullOrEmpty(artistName), "", " AND artist:%22" & Uri.EscapeDataString(artistName) & "%22") & "&limit=200&offset=" & fetchedCount, 20000)
                    If releaseCount = 0 Then
                        Using reader As New XmlTextReader(xml, XmlNodeType.Document, Nothing)
                            reader.WhitespaceHandling = WhitespaceHandling.None
                            Do While reader.Read()
                                If reader.NodeType = XmlNodeType.Element AndAlso reader.Name = "release-list" Then
                                    ' The total is read only once. Later pages reuse the stored
                                    ' count and go straight to parsing.
                                    If Not Integer.TryParse(reader.GetAttribute("count"), releaseCount) Then Return Nothing
                                    Exit Do
                                End If
                            Loop
                        End Using
                        If releaseCount = 0 Then Return Nothing
                    End If
                    For Each releaseAlbum In ParseReleases(xml, -1, False, True)
                        Dim releaseDateTag = releaseAlbum.Tags(TagCode.EpisodeDate)
                        Dim valid = False
                        ' Release dates come in three shapes: a year, a year-month or a full date.
                        ' A year alone is treated as the first of January and is accepted only
                        ' when it is strictly later than the minimum date's year. Partial month
                        ' dates get "-01" appended before parsing. Any other length is skipped.
                        If releaseDateTag.Length = 4 Then
                            Dim year As Integer
                            If Integer.TryParse(releaseDateTag, year) AndAlso year > minReleaseDate.Year Then
                                valid = True
                                releaseDate = CDate(releaseDateTag & "-01-01")
                            End If
                        ElseIf releaseDateTag.Length = 7 Then
                            valid = DateTime.TryParse(releaseDateTag & "-01", releaseDate) AndAlso releaseDate.Date >= minReleaseDate.Date
                        ElseIf releaseDateTag.Length = 10 Then
                            valid = DateTime.TryParse(releaseDateTag, releaseDate) AndAlso releaseDate.Date >= minReleaseDate.Date
                        End If
                        If valid Then
                            ri = New AlbumInformation()
                            ri.Artist = releaseAlbum.Tags(TagCode.AlbumArtist)
                            Dim albumName As String = releaseAlbum.Tags(TagCode.Album)
                            Dim index As Integer = albumName.IndexOf("(disc ", StringComparison.OrdinalIgnoreCase)
                            ' Removes an 8-character "(disc N)" marker and a 12-character "(bonus
                            ' disc)" marker so discs of one album share a name.
                            If index <> -1 Then albumName = albumName.Remove(index, 8)
                            index = albumName.IndexOf("(bonus disc)", StringComparison.OrdinalIgnoreCase)
                            If index <> -1 Then albumName = albumName.Remove(index, 12)
                            ri.Name = albumName.TrimEnd()
                            ri.ReleaseDate = releaseDate
                            ri.Publisher = releaseAlbum.Tags(TagCode.Publisher)
                            ri.Country = releaseAlbum.Tags(TagCode.OtherTags)
                            ri.Format = releaseAlbum.Tags(TagCode.FileFormat)
                            releaseInfos.Add(ri)
                        End If
                    Next
                Catch ex As Exception
                    ' If the first request fails, releaseCount is still 0, so notLoadedCount is 0
                    ' and an empty list is returned.
                    notLoadedCount = releaseCount - fetchedCount
                    Exit Do
                End Try
                ' The step matches the limit of 200 in the query, so offsets advance one page at a
                ' time.
                fetchedCount += 200
            Loop While fetchedCount < releaseCount
            releaseInfos.Sort(New AlbumReleaseDateComparer())
            ' After sorting, adjacent entries with the same name, ignoring case, collapse to the
            ' earlier one. Scanning from the end keeps the indices valid during removal.
            ' Same-named entries that are not adjacent after sorting are both kept.
            For i = releaseInfos.Count - 2 To 0 Step -1
                If String.Compare(releaseInfos(i).Name, releaseInfos(i + 1).Name, StringComparison.OrdinalIgnoreCase) = 0 Then releaseInfos.RemoveAt(i + 1)
            Next
            Return releaseInfos
        End Function

        ''' <summary>
        ''' Fetches full details for the release in cookie, passing its disc number, or -1 when
        ''' DiscNo is not an integer. Only the first parsed release is used, and the name is cut at
        ''' any "(disc " marker.
        ''' </summary>
        Public Shared Function GetReleaseInformation(cookie As RequestResponse) As AlbumInformation
            Dim info As New AlbumInformation()
            Dim releaseId = cookie.Id, discNo As Integer
            If Not Integer.TryParse(cookie.Tags(TagCode.DiscNo), discNo) Then discNo = -1
            Dim releases As List(Of RequestResponse) = ParseReleases(RequestXml("release/" & releaseId & "/?inc=artist-credits+labels+recordings+release-groups+tags+artist-rels", 20000), discNo, False, False)
            If releases.Count > 0 Then
                Dim release As RequestResponse = releases(0)
                info.Name = release.Tags(TagCode.Album)
                Dim index As Integer = info.Name.IndexOf("(disc ", StringComparison.OrdinalIgnoreCase)
                If index <> -1 Then info.Name = info.Name.Substring(0, index).TrimEnd()
                info.Artist = release.Tags(TagCode.AlbumArtist)
                info.Year = release.Tags(TagCode.Year)
                info.Genre = release.Tags(TagCode.Genre)
                info.GenreSplits = release.Tags(TagCode.GenreSplits)
                info.Publisher = release.Tags(TagCode.Publisher)
                info.Composer = release.Tags(TagCode.Composer)
                info.Country = release.Tags(TagCode.OtherTags)
                Integer.TryParse(release.Tags(TagCode.DiscNo), info.DiscNo)
                Integer.TryParse(release.Tags(TagCode.DiscCount), info.TotalDiscs)
                ' Custom1 here holds five NUL-separated fields per track: display artist,
                ' pipe-joined artists, title, duration and pipe-joined composers.
                Dim artists = release.Tags(TagCode.Custom1).Split({ChrW(0)})
                If artists.Length > 2 Then
                    ' Stepping to Length-5 reads only complete five-field groups. Track numbers
                    ' follow group order, so i=0 gives track 1 and i=5 gives track 2.
                    For i = 0 To artists.Length - 5 Step 5
                        Dim track As New AlbumTrack()
                        track.TrackNo = i \ 5 + 1
                        track(TagCode.TrackNo) = track.TrackNo.ToString()
                        ' An empty track artist falls back to the album artist, except when the
                        ' album artist is "Various Artists".
                        track.DisplayArtist = If(artists(i).Length = 0 AndAlso String.Compare(info.Artist, "Various Artists", StringComparison.OrdinalIgnoreCase) <> 0, info.Artist, artists(i))
                        track.Artists = artists(i + 1).Split({"|"c})
                        track.Title = artists(i + 2)
                        Dim trackDuration As Integer
                        If Integer.TryParse(artists(i + 3), trackDuration) Then track.Duration = CType(trackDuration, Duration)
                        track.Composers = artists(i + 4).Split({"|"c})
                        info.Tracks.Add(track)
                    Next
                End If
            End If
            Return info
        End Function
        ''' <summary>
        ''' Looks up a recording by puid. Every title seen before the first name element overwrites
        ''' Title. The first name becomes Artist and the result is returned at once. If no name
        ''' element appears, Nothing is returned even when a title was read.
        ''' </summary>
        Public Shared Function GetMatchingRecording(puid As String) As RequestResponse
            Dim xml As String = RequestXml("puid/" & puid & "?inc=artists", 20000)
            Using reader As New XmlTextReader(xml, XmlNodeType.Document, Nothing)
                reader.WhitespaceHandling = WhitespaceHandling.None
                Dim result As New RequestResponse
                Do While reader.Read()
                    If reader.NodeType = XmlNodeType.Element Then
                        If reader.Name = "title" Then
                            result.Tags(TagCode.Title) = reader.ReadString()
                        ElseIf reader.Name = "name" AndAlso String.IsNullOrEmpty(result.Tags(TagCode.Artist)) Then
                            result.Tags(TagCode.Artist) = reader.ReadString()
                            Return result
                        End If
                    End If
                Loop
            End Using
            Return Nothing
        End Function
    End Class
#End Region
End Class
End Namespace
