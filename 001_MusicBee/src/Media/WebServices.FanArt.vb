Imports System.Xml

Namespace Media
    Partial Class WebServices

        ''' <summary>
        ''' Pictures from fanart.tv: artist backgrounds and thumbnails and album covers, found by
        ''' their MusicBrainz ids, and movie pictures found by the IMDb code.
        ''' </summary>
        Partial Private Class FanArtWebApi

            Private Const apiKey As String = "YOUR_FANART_API_KEY"

            Public Shared Function GetArtistPictureUrls(artistName As String) As Url()
                Dim artistId As String = MusicBrainzWebApi.GetMbArtistId(artistName)
                If String.IsNullOrEmpty(artistId) Then Return New Url() {}
                Return GetPictureUrls("music/" & artistId, "artistbackground").ToArray()
            End Function

            ''' <summary>
            ''' The first thumbnail of the artist of the file, or an empty url.
            ''' </summary>
            Public Shared Function GetArtistThumbPictureUrl(artistName As String, sourceFile As MediaFile) As Url
                Dim artistId As String = MusicBrainzWebApi.GetMbArtistId(artistName)
                If String.IsNullOrEmpty(artistId) Then Return Url.Empty
                Dim thumbs As List(Of Url) = GetPictureUrls("music/" & artistId, "artistthumb")
                Return If(thumbs.Count = 0, Url.Empty, thumbs(0))
            End Function

            ''' <summary>
            ''' The first cover of the album, or an empty url.
            ''' </summary>
            Public Shared Function GetArtworkUrl(artistName As String, albumName As String) As Url
                Dim releaseGroupId As String = MusicBrainzWebApi.GetReleaseGroupId(artistName, albumName)
                If String.IsNullOrEmpty(releaseGroupId) Then Return Url.Empty
                Dim covers As List(Of Url) = GetPictureUrls("music/albums/" & releaseGroupId, "albumcover")
                Return If(covers.Count = 0, Url.Empty, covers(0))
            End Function

            ''' <summary>
            ''' The backgrounds and posters of the movie.
            ''' </summary>
            Public Shared Function GetSoundTrackPictureUrls(imdbCode As String) As List(Of Url)
                If String.IsNullOrEmpty(imdbCode) Then Return New List(Of Url)
                Dim result As List(Of Url) = GetPictureUrls("movies/" & imdbCode, "moviebackground")
                result.AddRange(GetPictureUrls("movies/" & imdbCode, "movieposter"))
                Return result
            End Function

            ''' <summary>
            ''' The "url" values inside the named picture list of the answer.
            ''' </summary>
            Private Shared Function GetPictureUrls(path As String, listName As String) As List(Of Url)
                Dim result As New List(Of Url)
                Dim json As String = New Net.HttpSession(10000).RequestString("https://webservice.fanart.tv/v3/" & path & "?api_key=" & apiKey)
                Using reader As New JsonParser(json)
                    While reader.Read()
                        If reader.NodeType = XmlNodeType.Element AndAlso reader.Name = listName Then
                            Using list As JsonParser = reader.ReadSubTree()
                                While list.Read()
                                    If list.NodeType = XmlNodeType.Element AndAlso list.Name = "url" Then result.Add(New Url(list.ReadString()))
                                End While
                            End Using
                        End If
                    End While
                End Using
                Return result
            End Function

        End Class
    End Class
End Namespace
