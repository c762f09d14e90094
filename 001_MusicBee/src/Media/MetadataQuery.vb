' Dispatches metadata lookups to the matching web service and merges answers from several
' providers. Release searches start one background thread per configured tag provider; each
' appends into one shared list under a lock, and all share a 60-second limit. Detail lookups route
' on the cookie's Host, with hosts numbered 1000 and above going to plugin delegates. Most other
' calls forward straight to MusicBrainz or Last.fm helpers, and progress from loading Last.fm play
' history is re-raised as the shared ProgressChanged event.
Imports System.Globalization
Imports MusicBee.Settings

Namespace Media
Partial Friend Class WebServices
    Partial Public Class MetadataQuery

        ''' <summary>
        ''' Plugin callbacks for hosts numbered 1000 and above. A Nothing delegate makes those hosts
        ''' add no releases or return Nothing for details.
        ''' </summary>
        Public Shared QueryReleasesPlugin As QueryReleasesDelegate
        Public Shared GetReleaseInformationPlugin As GetReleaseInformationDelegate

        ' ----------------------------------------------------------------------------------------------------
        ' ProgressChanged
        ' ----------------------------------------------------------------------------------------------------

        Public Delegate Sub ProgressChangedHandler(index As Integer, total As Integer)

        ''' <summary>
        ''' Raised from OnProgressChanged while GetPlayedTracks runs. Being Shared, its handlers
        ''' stay attached across calls until removed.
        ''' </summary>
        Public Shared Event ProgressChanged As ProgressChangedHandler

        ' ----------------------------------------------------------------------------------------------------
        ' QueryMatchingTracks
        ' ----------------------------------------------------------------------------------------------------

        Public Shared Function QueryMatchingTracks(host As WebHost, artistName As String, trackTitle As String, albumName As String, releaseTypes As String()) As List(Of RequestResponse)()
            ' Returns a two-element array: index 0 holds matches whose album is similar to
            ' albumName, and index 1 holds all matches. GraceNote gives Nothing, and every other
            ' host is answered from MusicBrainz.
            If host = WebHost.GraceNote Then Return Nothing

            Dim allMatchingTracks = MusicBrainzWebApi.QueryMatchingTracks(artistName, trackTitle, albumName, releaseTypes)
            ' Without an album name there is nothing to filter, so both slots reference the same
            ' list.
            If String.IsNullOrEmpty(albumName) Then Return {allMatchingTracks, allMatchingTracks}

            Dim albumMatchingTracks As New List(Of RequestResponse)()
            For Each result In allMatchingTracks
                If StringHelper.IsSimilar(result.Tags(TagCode.Album), albumName) Then
                    albumMatchingTracks.Add(result)
                End If
            Next

            Return {albumMatchingTracks, allMatchingTracks}
        End Function

        ' ----------------------------------------------------------------------------------------------------
        ' QueryMatchingReleases
        ' ----------------------------------------------------------------------------------------------------

        Public Shared Function QueryMatchingReleases(artistName As String, albumName As String, trackTitle As String, discNo As Integer, trackCount As Integer) As List(Of RequestResponse)
            Dim results As New List(Of RequestResponse)()

            Try
                If Not String.IsNullOrEmpty(albumName) Then
                    ' An album name made of five dash-separated hexadecimal groups is treated as a
                    ' disc id and sent only to MusicBrainz's disc lookup. Example:
                    ' 'a1-b2-c3-d4-e5' qualifies, while 'Greatest Hits' splits into one segment
                    ' and does not.
                    Dim segments As String() = albumName.Split("-"c)
                    Dim discId As Long

                    ' discId is overwritten by each parse; the parses only check that every
                    ' segment is hexadecimal.
                    If segments.Length = 5 AndAlso _
                        Long.TryParse(segments(0), NumberStyles.AllowHexSpecifier, Nothing, discId) AndAlso _
                        Long.TryParse(segments(1), NumberStyles.AllowHexSpecifier, Nothing, discId) AndAlso _
                        Long.TryParse(segments(2), NumberStyles.AllowHexSpecifier, Nothing, discId) AndAlso _
                        Long.TryParse(segments(3), NumberStyles.AllowHexSpecifier, Nothing, discId) AndAlso _
                        Long.TryParse(segments(4), NumberStyles.AllowHexSpecifier, Nothing, discId) Then

                        Return MusicBrainzWebApi.QueryMatchingReleases(albumName, discNo)
                    End If
                End If

                ' One background thread per tag provider. All of them receive the same results
                ' list, which ExecuteQueryReleases fills under SyncLock.
                Dim queryThreads As Threading.Thread() = New Threading.Thread(TaggingSettings.MetaData.TagProviders.Count - 1) {}
                For i As Integer = 0 To TaggingSettings.MetaData.TagProviders.Count - 1
                    Dim t As New Threading.Thread(AddressOf ExecuteQueryReleases)
                    t.IsBackground = True
                    t.Start(New Object() {TaggingSettings.MetaData.TagProviders(i), artistName, albumName, trackTitle, discNo, trackCount, results})
                    queryThreads(i) = t
                Next

                ' All threads share one 60-second budget measured from here. Each thread still
                ' alive is joined for the remaining time, and once more than 55 seconds have
                ' passed it is aborted without waiting. Example: at 20 s elapsed the next Join
                ' waits at most 40000 ms.
                Dim startTicks As Long = DateTime.UtcNow.Ticks
                For i As Integer = queryThreads.Length - 1 To 0 Step -1
                    If queryThreads(i).IsAlive Then
                        Dim elapsed As Long = (DateTime.UtcNow.Ticks - startTicks) \ TimeSpan.TicksPerMillisecond
                        If elapsed > 55000 OrElse Not queryThreads(i).Join(60000 - CInt(elapsed)) Then
                            queryThreads(i).Abort()
                        End If
                    End If
                Next

            Catch
            End Try

            ' Exceptions during dispatch are swallowed, so the caller gets whatever the finished
            ' providers added, possibly an empty list.
            Return results
        End Function

        Private Shared Sub ExecuteQueryReleases(parameters As Object)
            ' Worker for one provider; the argument order must match the array built in
            ' QueryMatchingReleases. Unknown hosts, a missing plugin delegate and a Nothing result
            ' add nothing. Any exception is swallowed so one failing provider cannot disturb the
            ' others.
            Try
                Dim arguments = DirectCast(parameters, Object())
                Dim host As WebHost = DirectCast(arguments(0), WebHost)
                Dim artistName As String = DirectCast(arguments(1), String)
                Dim albumName As String = DirectCast(arguments(2), String)
                Dim trackTitle As String = DirectCast(arguments(3), String)
                Dim discNo As Integer = DirectCast(arguments(4), Integer)
                Dim trackCount As Integer = DirectCast(arguments(5), Integer)
                Dim aggregateResults As List(Of RequestResponse) = DirectCast(arguments(6), List(Of RequestResponse))
                Dim hostResults As List(Of RequestResponse) = Nothing

                ' The first matching Case wins. FreeDb's search is the only one called without the
                ' track title.
                Select Case host
                    Case WebHost.MusicBrainz
                        hostResults = MusicBrainzWebApi.QueryMatchingReleases(artistName, albumName, trackTitle, discNo, trackCount)
                    Case WebHost.GraceNote
                        hostResults = GraceNoteWebApi.QueryMatchingReleases(artistName, albumName, trackTitle, discNo, trackCount)
                    Case WebHost.FreeDb
                        hostResults = FreeDbWebApi.QueryMatchingReleases(artistName, albumName, discNo, trackCount)
                    Case Is >= 1000
                        If QueryReleasesPlugin Is Nothing Then Return
                        ' The plugin receives the host as its provider name string from
                        ' MetadataProvider.ToString.
                        hostResults = QueryReleasesPlugin(artistName, albumName, trackTitle, discNo, trackCount, MetadataProvider.ToString(host))
                    Case Else
                        Return
                End Select

                If (hostResults Is Nothing) Then Return
                ' The lock serialises AddRange calls from concurrent provider threads on the
                ' shared list.
                SyncLock aggregateResults
                    aggregateResults.AddRange(hostResults)
                End SyncLock

            Catch
            End Try
        End Sub

        ' ----------------------------------------------------------------------------------------------------
        ' QueryNewReleases
        ' ----------------------------------------------------------------------------------------------------

        Public Shared Function QueryNewReleases(daysBeforeOffset As Integer, daysRange As Integer, ByRef notLoadedCount As Integer) As List(Of AlbumInformation)
            ' Passes Nothing as the third argument and hands notLoadedCount on to the MusicBrainz
            ' call.
            Return MusicBrainzWebApi.QueryNewReleases(daysBeforeOffset, daysRange, Nothing, notLoadedCount)
        End Function

        ' ----------------------------------------------------------------------------------------------------
        ' GetReleaseInformation
        ' ----------------------------------------------------------------------------------------------------

        Public Shared Function GetReleaseInformation(cookie As RequestResponse) As AlbumInformation
            ' Routes on the Host recorded in the cookie, so a cookie goes back to the service that
            ' produced it. Case Else sends every remaining host, MusicBrainz included, to
            ' MusicBrainz.
            Select Case cookie.Host
                Case WebHost.GraceNote
                    Return GraceNoteWebApi.GetReleaseInformation(cookie)
                Case WebHost.FreeDb
                    Return FreeDbWebApi.GetReleaseInformation(cookie)
                Case Is >= 1000
                    If GetReleaseInformationPlugin Is Nothing Then Return Nothing
                    ' Plugins receive only the cookie's Id and the provider name.
                    Return GetReleaseInformationPlugin(cookie.Id, MetadataProvider.ToString(cookie.Host))
                Case Else
                    Return MusicBrainzWebApi.GetReleaseInformation(cookie)
            End Select
        End Function

        ' ----------------------------------------------------------------------------------------------------
        ' GetSimilarArtists
        ' ----------------------------------------------------------------------------------------------------

        Public Shared Function GetSimilarArtists(artistName As String) As List(Of WeightedTag)
            Return LastFmWebApi.GetSimilarArtists(artistName)
        End Function

        ' ----------------------------------------------------------------------------------------------------
        ' GetSimilarTracks
        ' ----------------------------------------------------------------------------------------------------

        Public Shared Function GetSimilarTracks(artistName As String, trackTitle As String) As List(Of WeightedTag)
            Return LastFmWebApi.GetSimilarTracks(artistName, trackTitle)
        End Function

        ' ----------------------------------------------------------------------------------------------------
        ' GetTrackTags
        ' ----------------------------------------------------------------------------------------------------

        Public Shared Function GetTrackTags(artistName As String, trackTitle As String, albumName As String, includeGenre As Boolean, includeOtherTags As Boolean) As List(Of String)()
            Return LastFmWebApi.GetTrackTags(artistName, trackTitle, albumName, includeGenre, includeOtherTags)
        End Function

        ' ----------------------------------------------------------------------------------------------------
        ' GetTopTags
        ' ----------------------------------------------------------------------------------------------------

        Public Shared Function GetTopTags() As String()
            ' A fixed list of tag names, split on '|' into a new array on every call.
            Return "rock|alternative|indie|electronic|pop|metal|female vocalists|classic rock|alternative rock|jazz|punk|indie rock|folk|ambient|singer-songwriter|experimental|hard rock|hip-hop|80s|dance|hardcore|black metal|chillout|progressive rock|death metal|instrumental|heavy metal|british|punk rock|soundtrack|industrial|soul|blues|classical|emo|rap|90s|thrash metal|metalcore|trance|japanese|reggae|acoustic|country|progressive metal|trip-hop|power metal|funk|psychedelic|melodic death metal|new wave|post-rock|electro|house|indie pop|techno|german|love|70s|rnb|britpop|american|gothic metal|downtempo|piano|60s|00s|grunge|post-punk|beautiful|ska|gothic|screamo|mellow|chill|doom metal|french|guitar|oldies|idm|swedish|male vocalists|j-rock|nu metal|symphonic metal|finnish|lounge|polish|grindcore|progressive|folk metal|canadian|post-hardcore|world|drum and bass|synthpop|j-pop|new age|minimal|ebm|russian|pop rock|cover|pop punk|latin|darkwave|female|dark ambient|noise|industrial metal|avant-garde|psychedelic rock|brutal death metal|dub|disco|gothic rock|celtic|sexy|easy listening|alternative metal|anime|christian|blues rock|cool|classic|shoegaze|folk rock|stoner rock|comedy|psytrance|christmas|sad|atmospheric|melancholy|fun|deathcore|jpop|deutsch|romantic|viking metal|fusion|female fronted metal|irish|uk|visual kei|spanish|relax|hardcore punk|acid jazz|relaxing|alt-country|covers|italian|lo-fi|garage rock|happy|melancholic|rockabilly|live|swing|ethereal|dark|norwegian|emocore|ballad|glam rock|australian|brazilian|party|soft rock|synth pop|political|melodic metal|sludge|jrock|epic|rock n roll|technical death metal|usa|vocal".Split("|"c)
        End Function

        ' ----------------------------------------------------------------------------------------------------
        ' GetTopTracks
        ' ----------------------------------------------------------------------------------------------------

        Public Shared Function GetTopTracks(tag As String, page As Integer, Optional limit As Integer = 100) As KeyValuePair(Of Byte, String)()()
            ' page is zero-based here and shifted by one for Last.fm, so page 0 requests page 1.
            Return LastFmWebApi.GetTopTracks(tag, page + 1, limit)
        End Function

        ' ----------------------------------------------------------------------------------------------------
        ' GetGenres
        ' ----------------------------------------------------------------------------------------------------

        Public Shared Function GetGenres(artistName As String, albumName As String, trackTitle As String) As String()
            ' Integer.MaxValue as the limit means the list is never trimmed.
            Return GetGenres(artistName, albumName, trackTitle, Integer.MaxValue)
        End Function

        Public Shared Function GetGenres(artistName As String, albumName As String, trackTitle As String, limit As Integer) As String()
            ' The genre provider list only switches the lookup on or off. Genres always come from
            ' Last.fm, looked up by artist and album.
            If TaggingSettings.MetaData.GenreProviders.Count > 0 Then
                Try
                    Dim genres As String() = LastFmWebApi.GetGenres(artistName, albumName)
                    If genres IsNot Nothing AndAlso genres.Length > 0 Then
                        ' Example: with limit 3, five genres are cut to the first three. A Nothing
                        ' or empty list, or any exception, falls through to Nothing.
                        If genres.Length > limit Then Array.Resize(genres, limit)
                        Return genres
                    End If
                Catch
                End Try
            End If

            Return Nothing
        End Function

        ' ----------------------------------------------------------------------------------------------------
        ' GetPlayCountsCacheUrl
        ' ----------------------------------------------------------------------------------------------------

        Public Shared Function GetPlayCountsCacheUrl() As Url
            ' The play-count cache file sits directly under the resource cache root folder.
            Return FileLocation.BuildUrl(ResourceCacheManager.CacheRootFolder, "LastFmPlayCountCache.dat")
        End Function

        ' ----------------------------------------------------------------------------------------------------
        ' GetPlayedTracks
        ' ----------------------------------------------------------------------------------------------------

        Public Shared Function GetPlayedTracks(username As String) As List(Of PlayedTrack)
            ' OnProgressChanged is handed to Last.fm as the progress callback, so each report
            ' surfaces as the ProgressChanged event.
            Return LastFmWebApi.GetPlayedTracks(username, AddressOf OnProgressChanged)
        End Function

        Private Shared Sub OnProgressChanged(index As Integer, total As Integer)
            ' RaiseEvent does nothing when no handler is attached.
            RaiseEvent ProgressChanged(index, total)
        End Sub

    End Class
End Class
End Namespace
