Imports System.Xml

Namespace Media
    Partial Class WebServices

        ''' <summary>
        ''' The keys of the (key, value) pairs that the web lookups return for a release, an artist
        ''' or a track.
        ''' </summary>
        Friend Enum Meta As Byte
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
                Dim result As New List(Of WeightedTag)
                Using xtr = RequestXml(New Net.HttpSession(10000), "https://ws.audioscrobbler.com/2.0/?method=artist.getsimilar&artist=" & Uri.EscapeDataString(artistName) & "&api_key=" & apiKey)
                    Dim current As WeightedTag = Nothing
                    While xtr.Read()
                        If xtr.NodeType <> XmlNodeType.Element Then Continue While
                        Select Case xtr.Name
                            Case "artist"
                                current = New WeightedTag
                                result.Add(current)
                            Case "name"
                                If current IsNot Nothing Then current.Name = xtr.ReadString()
                            Case "match"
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
                    Dim title As String = Nothing
                    Dim match As Integer = 0
                    Dim inArtist As Boolean = False
                    While xtr.Read()
                        If xtr.NodeType = XmlNodeType.EndElement AndAlso xtr.Name = "artist" Then inArtist = False
                        If xtr.NodeType <> XmlNodeType.Element Then Continue While
                        Select Case xtr.Name
                            Case "track"
                                title = Nothing
                                match = 0
                            Case "artist"
                                inArtist = True
                            Case "match"
                                match = GetMatchPercent(xtr.ReadString())
                            Case "name"
                                If inArtist Then
                                    result.Add(New WeightedTag(title & ControlChars.NullChar & xtr.ReadString(), match))
                                Else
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
                Dim artist As String = "&artist=" & Uri.EscapeDataString(artistName)
                Dim httpSession As New Net.HttpSession(10000)
                ThrottleRequest()
                Dim result As List(Of String)() = GetTagList(httpSession.RequestXml("https://ws.audioscrobbler.com/2.0/?method=track.gettoptags" & artist & "&track=" & Uri.EscapeDataString(trackTitle) & "&api_key=" & apiKey))
                If includeGenre AndAlso (result Is Nothing OrElse result(1).Count = 0) Then
                    Dim queries As New List(Of String)
                    If Not String.IsNullOrEmpty(albumName) Then queries.Add("album.gettoptags" & artist & "&album=" & Uri.EscapeDataString(albumName))
                    queries.Add("artist.gettoptags" & artist)
                    For Each query As String In queries
                        ThrottleRequest()
                        Dim fallback As List(Of String)() = GetTagList(httpSession.RequestXml("https://ws.audioscrobbler.com/2.0/?method=" & query & "&api_key=" & apiKey))
                        If fallback IsNot Nothing AndAlso fallback(1).Count > 0 Then
                            If result Is Nothing Then result = fallback Else result(1) = fallback(1)
                            Exit For
                        End If
                    Next
                End If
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
                Using xtr = RequestXml(New Net.HttpSession(10000), "https://ws.audioscrobbler.com/2.0/?method=tag.gettoptracks&tag=" & Uri.EscapeDataString(tag) & "&page=" & page & "&limit=" & limit & "&api_key=" & apiKey)
                    Dim title As String = Nothing
                    Dim inArtist As Boolean = False
                    While xtr.Read()
                        If xtr.NodeType = XmlNodeType.EndElement AndAlso xtr.Name = "artist" Then inArtist = False
                        If xtr.NodeType <> XmlNodeType.Element Then Continue While
                        Select Case xtr.Name
                            Case "track"
                                title = Nothing
                            Case "artist"
                                inArtist = True
                            Case "name"
                                If inArtist Then
                                    result.Add({New KeyValuePair(Of Byte, String)(Meta.Title, title), New KeyValuePair(Of Byte, String)(Meta.Artist, xtr.ReadString())})
                                Else
                                    title = xtr.ReadString()
                                End If
                        End Select
                    End While
                End Using
                Return result.ToArray()
            End Function

            ''' <summary>
            ''' A last.fm match (0 to 1) in percent.
            ''' </summary>
            Private Shared Function GetMatchPercent(match As String) As Integer
                Dim value As Double
                If Not Double.TryParse(match, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, value) Then Return 0
                Return CInt(Math.Round(value * 100))
            End Function

        End Class
    End Class
End Namespace
