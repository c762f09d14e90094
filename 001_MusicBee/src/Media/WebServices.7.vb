' Talks to the Last.fm web service (ws.audioscrobbler.com) for auto-tagging, genres, loved-track
' sync, play history and artwork URLs, and declares the result types and delegates that the wider
' web-services class shares. Every outgoing request first passes through ThrottleRequest, which
' uses one shared timestamp to keep calls at least 200 ms apart. The paged user queries go through
' RequestXml, which retries up to three times and strips characters that XML does not allow before
' handing back a reader. GetPlayedTracks keeps a binary cache file so that later runs fetch only
' plays newer than the cached total. The other lookups read the response text directly and scan it
' element by element.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Xml

Namespace Media
    Partial Class WebServices

        Private Partial Class LastFmWebApi

#Region "Structures"
            ''' <summary>
            ''' Exception that carries a StatusOk flag alongside its message.
            ''' </summary>
            Private Class LastFmXmlException
                Inherits Exception

                Public StatusOk As Boolean

                Public Sub New(statusOk As Boolean, message As String)
                    MyBase.New(message)
                    Me.StatusOk = statusOk
                End Sub
            End Class

            ''' <summary>
            ''' Exception that carries the service's error code string alongside its message.
            ''' </summary>
            Private Class LastFmException
                Inherits Exception

                Public ErrorCode As String

                Public Sub New(errorCode As String, message As String)
                    MyBase.New(message)
                    Me.ErrorCode = errorCode
                End Sub
            End Class

            ''' <summary>
            ''' Bit flags that can be combined, e.g. ApiSignature Or SessionKey gives 5.
            ''' </summary>
            <Flags()> Private Enum AuthenticationFlags
                None = 0
                ApiSignature = 1
                SessionKey = 4
            End Enum
#End Region

#Region "Private Methods"
            ''' <summary>
            ''' Parses a top-tags response into seven lists in a fixed order: general, genre,
            ''' occasion, mood, grouping, custom 1 and custom 2. A tag that matches any configured
            ''' filter goes into that filter's list and always into the general list. Any other tag
            ''' can only reach the general list, and only after passing word-count, size, weight and
            ''' exception checks.
            ''' </summary>
            Private Shared Function GetTagList(xml As String) As List(Of String)()
                Dim weightAvg, weightSum As Integer
                Dim tags As New List(Of WeightedTag)()
                Using xtr = New XmlTextReader(xml, XmlNodeType.Document, Nothing)
                    Dim currentTag = New WeightedTag()
                    While xtr.Read()
                        If xtr.NodeType = XmlNodeType.Element Then
                            ' Each name element starts a new tag with weight 0. A count element
                            ' that follows it is parsed into that current tag and added to the
                            ' running sum.
                            If String.Compare(xtr.Name, "name", StringComparison.OrdinalIgnoreCase) = 0
                                currentTag = New WeightedTag(StringHelper.Capitalise(xtr.ReadString()), 0)
                                tags.Add(currentTag)
                            ElseIf String.Compare(xtr.Name, "count", StringComparison.OrdinalIgnoreCase) = 0 AndAlso Integer.TryParse(xtr.ReadString(), currentTag.Weight)
                                weightSum += currentTag.Weight
                            End If
                        End If
                    End While
                    xtr.Close()
                End Using

                If tags.Count > 0
                    ' KeywordExceptions is set to an empty string when it is Nothing, so the
                    ' IndexOf lookups below can run.
                    If Settings.TaggingSettings.AutoTag.KeywordExceptions Is Nothing
                        Settings.TaggingSettings.AutoTag.KeywordExceptions = ""
                    End If
                    Dim generalTags = New List(Of String)()
                    Dim genreTags = New List(Of String)()
                    Dim occasionTags = New List(Of String)()
                    Dim moodTags = New List(Of String)()
                    Dim groupingTags = New List(Of String)()
                    Dim moodCustom1Tags = New List(Of String)()
                    Dim moodCustom2Tags = New List(Of String)()
                    ' The cut-off is half the mean count, using integer division. For example,
                    ' counts 100, 50, 10 and 0 give 160 \ 4 \ 2 = 20.
                    weightAvg = weightSum \ tags.Count \ 2
                    For Each tag In tags
                        Dim added = False
                        ' The filters are semicolon-separated lists. Wrapping the name in
                        ' semicolons means only whole entries match, so "rock" does not hit ";hard
                        ' rock;". An entry matches only when a semicolon sits on both sides of it
                        ' in the filter string.
                        Dim paddedTag = ";" & tag.Name & ";"
                        If Settings.TaggingSettings.AutoTag.GenreFilter.IndexOf(paddedTag, StringComparison.OrdinalIgnoreCase) <> -1
                            added = True
                            genreTags.Add(tag.Name)
                        End If
                        If Settings.TaggingSettings.AutoTag.OccasionFilter.IndexOf(paddedTag, StringComparison.OrdinalIgnoreCase) <> -1
                            added = True
                            occasionTags.Add(tag.Name)
                        End If
                        If Settings.TaggingSettings.AutoTag.MoodFilter.IndexOf(paddedTag, StringComparison.OrdinalIgnoreCase) <> -1
                            added = True
                            moodTags.Add(tag.Name)
                        End If
                        If Settings.TaggingSettings.AutoTag.GroupingFilter.IndexOf(paddedTag, StringComparison.OrdinalIgnoreCase) <> -1
                            added = True
                            groupingTags.Add(tag.Name)
                        End If
                        If Settings.TaggingSettings.AutoTag.Custom1Filter.IndexOf(paddedTag, StringComparison.OrdinalIgnoreCase) <> -1
                            added = True
                            moodCustom1Tags.Add(tag.Name)
                        End If
                        If Settings.TaggingSettings.AutoTag.Custom2Filter.IndexOf(paddedTag, StringComparison.OrdinalIgnoreCase) <> -1
                            added = True
                            moodCustom2Tags.Add(tag.Name)
                        End If
                        ' Filtered tags skip the limits below, so the general list can grow past
                        ' 40 through them.
                        If added
                            generalTags.Add(tag.Name)
                        ElseIf tag.Name.IndexOf(" "c) = -1 OrElse tag.Name.Split(" "c).Length <= 2
                            ' Unfiltered tags stop being taken once the general list holds 40
                            ' entries.
                            If generalTags.Count >= 40
                                Continue For
                            End If
                            ' Tags at or below the cut-off are still taken until the general list
                            ' has 5 entries, so a few low-weight tags can fill it.
                            If tag.Weight <= weightAvg AndAlso generalTags.Count >= 5
                                Continue For
                            End If
                            If Settings.TaggingSettings.AutoTag.KeywordExceptions.IndexOf(paddedTag, StringComparison.OrdinalIgnoreCase) <> -1
                                Continue For
                            End If
                            generalTags.Add(tag.Name)
                        End If
                    Next
                    ' Callers rely on this position order to tell the lists apart.
                    Return {generalTags, genreTags, occasionTags, moodTags, groupingTags, moodCustom1Tags, moodCustom2Tags}
                Else
                    ' Nothing, rather than empty lists, tells the caller that the response
                    ' contained no name elements.
                    Return Nothing
                End If
            End Function
#End Region

#Region "Artist profile"
            Private Const apiKey As String = "YOUR_LASTFM_API_KEY"
            ''' <summary>
            ''' Tick count of the most recent request, shared by every call in this class so that
            ''' ThrottleRequest can space requests out.
            ''' </summary>
            Shared lastRequestTime As Long

            ''' <summary>
            ''' Returns the distinct genre names that Last.fm lists for the artist, or for the album
            ''' when ArtistGenresOnly is off. Only names found in GenreFilter are kept.
            ''' </summary>
            Public Shared Function GetGenres(artistName As String, albumName As String) As String()
                ThrottleRequest()
                Dim result = New List(Of String)()
                Dim httpSession = New Net.HttpSession(5000)
                Dim xml As String
                If Settings.TaggingSettings.AutoTag.ArtistGenresOnly
                    xml = httpSession.RequestXml("https://ws.audioscrobbler.com/2.0/?method=artist.gettoptags&artist=" & Uri.EscapeDataString(artistName) & "&api_key=" & apiKey)
                Else
                    xml = httpSession.RequestXml("https://ws.audioscrobbler.com/2.0/?method=album.gettoptags&artist=" & Uri.EscapeDataString(artistName) & "&album=" & Uri.EscapeDataString(albumName) & "&api_key=" & apiKey)
                End If
                Using xtr = New XmlTextReader(xml, XmlNodeType.Document, Nothing)
                    While xtr.Read()
                        If xtr.NodeType = XmlNodeType.Element AndAlso String.Compare(xtr.Name, "name", StringComparison.OrdinalIgnoreCase) = 0
                            Dim tag = xtr.ReadString()
                            ' Empty names are ignored, and the same semicolon-wrapped whole-entry
                            ' match as in GetTagList decides what counts as a genre.
                            If Not String.IsNullOrEmpty(tag) AndAlso Settings.TaggingSettings.AutoTag.GenreFilter.IndexOf(";" & tag & ";", StringComparison.OrdinalIgnoreCase) <> -1
                                result.Add(StringHelper.Capitalise(tag))
                            End If
                        End If
                    End While
                    xtr.Close()
                End Using
                ' Names can repeat across tag elements, so duplicates are removed before
                ' returning.
                Return StringHelper.GetUniqueValues(result)
            End Function
#End Region

#Region "User-specific data"
            ''' <summary>
            ''' Makes each cached file's love state match the user's Last.fm loved list and returns
            ''' the files whose value changed.
            ''' </summary>
            Public Shared Function SynchroniseLovedTracks(username As String) As List(Of MediaFile)
                Dim lovedTracks As New HashSet(Of String)(StringComparer.Ordinal)
                For Each item In GetRatedTracks(username)
                    lovedTracks.Add(item.SimilarKey)
                Next
                Dim changedTracks As New List(Of MediaFile)()
                FileManager.ProcessCachedFiles(Sub(files As IEnumerable(Of MediaFile))
                                                   For Each file In files
                                                       Dim ratingLoveBan = file(TagCode.RatingLoveBan)
                                                       ' The NUL separator keeps artist and title apart
                                                       ' inside the key. A file is found only if this key
                                                       ' has the same form as the SimilarKey values
                                                       ' collected above.
                                                       Dim currentKey = StringHelper.GetSimilarComparableString(file(TagCode.Artist) & ChrW(0) & file(TagCode.Title))
                                                       If lovedTracks.Contains(currentKey)
                                                           ' Files already marked "L" are left alone, so the
                                                           ' same file is not reported again on every run.
                                                           If ratingLoveBan <> "L"
                                                               changedTracks.Add(file)
                                                               file(TagCode.RatingLoveBan) = "L"
                                                           End If
                                                       ElseIf ratingLoveBan.Length > 0
                                                           changedTracks.Add(file)
                                                           file(TagCode.RatingLoveBan) = ""
                                                       End If
                                                   Next
                                               End Sub)
                ' The cache is flagged for saving only when at least one file changed.
                If changedTracks.Count > 0
                    FileManager.SetCacheDirty(True)
                End If
                Return changedTracks
            End Function

            ''' <summary>
            ''' Walks the loved-tracks pages, 100 tracks per page, and collects artist and title
            ''' pairs.
            ''' </summary>
            Private Shared Function GetRatedTracks(username As String) As List(Of ArtistAndTitle)
                Dim tracks = New List(Of ArtistAndTitle)()
                Dim httpSession = New Net.HttpSession(90000)
                Dim pageNo As Integer = 1
                Dim totalPages As Integer = 1
                Dim readingTitle As Boolean = True
                Dim currentItem = New ArtistAndTitle()
                Do
                    Using xtr = RequestXml(httpSession, "https://ws.audioscrobbler.com/2.0/?method=user.getLovedTracks&user=" & Uri.EscapeDataString(username) & "&limit=100&page=" & pageNo & "&api_key=" & apiKey)
                        While xtr.Read()
                            If xtr.NodeType = XmlNodeType.Element
                                If String.Compare(xtr.Name, "lovedtracks", StringComparison.OrdinalIgnoreCase) = 0
                                    ' If totalPages is missing or cannot be parsed, TryParse sets
                                    ' it to 0, and the loop then ends after page 1.
                                    Integer.TryParse(xtr.GetAttribute("totalPages"), totalPages)
                                    Continue While
                                End If
                                If String.Compare(xtr.Name, "track", StringComparison.OrdinalIgnoreCase) = 0
                                    ' Each track element resets the pair. A name element read
                                    ' before the track's artist element is the title.
                                    readingTitle = True
                                    currentItem = New ArtistAndTitle()
                                    Continue While
                                End If
                                If String.Compare(xtr.Name, "artist", StringComparison.OrdinalIgnoreCase) = 0
                                    readingTitle = False
                                    Continue While
                                End If
                                If String.Compare(xtr.Name, "name", StringComparison.OrdinalIgnoreCase) = 0
                                    ' Once an artist element has been seen, the next name element
                                    ' belongs to the artist.
                                    If readingTitle
                                        currentItem.Title = xtr.ReadString()
                                    Else
                                        currentItem.Artist = xtr.ReadString()
                                    End If
                                End If
                            Else If xtr.NodeType = XmlNodeType.EndElement AndAlso String.Compare(xtr.Name, "track", StringComparison.OrdinalIgnoreCase) = 0
                                ' A pair is stored only at the closing track tag, after both of
                                ' its names have been read.
                                tracks.Add(currentItem)
                            End If
                        End While
                    End Using
                    ' Pages are numbered from 1, so page N is requested while N <= totalPages.
                    pageNo += 1
                Loop While pageNo <= totalPages
                Return tracks
            End Function

            ''' <summary>
            ''' Returns the user's play history: the cached plays plus any new ones from
            ''' user.getRecentTracks. It stops fetching as soon as the number of plays added equals
            ''' the rise in the server's play total since the cache was written, and then rewrites
            ''' the cache.
            ''' </summary>
            Public Shared Function GetPlayedTracks(username As String, progressChangedHandler As MetadataQuery.ProgressChangedHandler) As List(Of PlayedTrack)
                Dim httpSession = New Net.HttpSession(90000)
                Dim newItems = New HashSet(Of Long)()
                Dim recentTracks = New List(Of PlayedTrack)()
                Dim newestTimestamp As Long = 0
                Dim totalPlays As Integer = 0

                ' updating tracks played since last time
                Dim pageNo As Integer = 1
                Dim totalPages As Integer = 0
                Dim cacheFile = MetadataQuery.GetPlayCountsCacheUrl()
                Dim cacheExists = Win32.NativeIO.File.Exists(cacheFile)
                If cacheExists
                    Try
                        ' Cache layout: Int32 play total, Int64 newest timestamp, Int32 item
                        ' count, and then for each item an Int64 timestamp followed by artist,
                        ' title and album strings. The write block below uses the same order.
                        Using fs = Win32.NativeIO.File.OpenReadStream(cacheFile, FileShare.Read, FileOptions.SequentialScan, False)
                            Using bw = New BinaryReader(fs)
                                totalPlays = bw.ReadInt32()
                                newestTimestamp = bw.ReadInt64()
                                Dim totalItems = bw.ReadInt32()
                                For i = 1 To totalItems
                                    Dim currentItem = New PlayedTrack()
                                    currentItem.Uts = bw.ReadInt64()
                                    currentItem.Artist = bw.ReadString()
                                    currentItem.Title = bw.ReadString()
                                    currentItem.Album = bw.ReadString()
                                    recentTracks.Add(currentItem)
                                    newItems.Add(currentItem.Uts)
                                Next
                            End Using
                        End Using
                    Catch ex As ThreadAbortException
                    Catch
                        ' If the cache cannot be read, everything is reset so the run continues as
                        ' if no cache existed.
                        cacheExists = False
                        newestTimestamp = 0
                        totalPlays = 0
                        recentTracks.Clear()
                        newItems.Clear()
                    End Try
                End If

                Dim totalNewItems As Integer
                Dim totalChecked As Integer
                Dim newTotalPlays As Integer = totalPlays
                pageNo = 1
                totalPages = 0
                ' prevTimestamp ends up holding the largest timestamp seen, and that value is
                ' written back as the newest timestamp.
                Dim prevTimestamp As Long = newestTimestamp
                Dim retryCount As Integer = 0
                Dim currentTimestamp As Long = 0
                Dim currentArtist As String = Nothing
                Dim currentTitle As String = Nothing
                Dim currentAlbum As String = Nothing
                Do
                    Dim query = "https://ws.audioscrobbler.com/2.0/?method=user.getRecentTracks&user=" & Uri.EscapeDataString(username) & "&page=" & pageNo & "&limit=200&api_key="
                    Try
                        Using xtr = RequestXml(httpSession, query & apiKey)
                            While xtr.Read()
                                If xtr.NodeType = XmlNodeType.Element
                                    Select Case xtr.Name
                                        Case "recenttracks"
                                            Integer.TryParse(xtr.GetAttribute("totalPages"), totalPages)
                                            ' Only page 1 decides how many new plays to look for.
                                            ' For example, a cache total of 1000 and a server
                                            ' total of 1050 means 50.
                                            If pageNo = 1
                                                Integer.TryParse(xtr.GetAttribute("total"), newTotalPlays)
                                                totalNewItems = newTotalPlays - totalPlays
                                                ' With no new plays, reading stops right away.
                                                ' Because totalChecked then equals 0, the loop below
                                                ' exits without saving.
                                                If totalNewItems = 0
                                                    Exit While
                                                End If
                                                ' If the server total is smaller than the cached
                                                ' one, the whole server total becomes the target.
                                                If totalNewItems < 0
                                                    totalNewItems = newTotalPlays
                                                End If
                                            End If
                                            ' Progress is reported per page only on a full
                                            ' download without a cache.
                                            If Not cacheExists
                                                progressChangedHandler(pageNo, totalPages)
                                            End If
                                        Case "artist"
                                            currentArtist = xtr.ReadString()
                                        Case "name"
                                            currentTitle = xtr.ReadString()
                                        Case "album"
                                            currentAlbum = xtr.ReadString()
                                        Case "date"
                                            Long.TryParse(xtr.GetAttribute("uts"), currentTimestamp)
                                    End Select
                                ElseIf xtr.NodeType = XmlNodeType.EndElement AndAlso xtr.Name = "track"
                                    ' A track with no date element keeps a timestamp of 0, because
                                    ' the timestamp is reset after every track.
                                    If currentTimestamp > prevTimestamp
                                        prevTimestamp = currentTimestamp
                                    End If
                                    Dim newItem = New PlayedTrack()
                                    newItem.Uts = currentTimestamp
                                    newItem.Artist = currentArtist
                                    newItem.Title = currentTitle
                                    newItem.Album = currentAlbum
                                    ' Plays are unique by timestamp. A play already in the cache,
                                    ' or read again when a page is retried, is neither added nor
                                    ' counted.
                                    If newItems.Add(currentTimestamp)
                                        recentTracks.Add(newItem)
                                        totalChecked += 1
                                        ' Reading stops partway through a page once the target is
                                        ' reached.
                                        If totalChecked = totalNewItems
                                            Exit While
                                        End If
                                    End If
                                    currentTimestamp = 0
                                End If
                            End While
                        End Using
                        ' The retry counter counts failures of the current page only, so it is
                        ' reset after each page succeeds.
                        retryCount = 0
                        ' The loop ends after the last page or once the target is reached. A
                        ' missing totalPages parses as 0 and so also ends the loop after page 1.
                        If pageNo >= totalPages OrElse totalChecked = totalNewItems
                            Exit Do
                        End If
                        pageNo += 1
                    Catch ex As Exception
                        ' A page is tried at most three times in all, with 500 ms between tries.
                        ' The third failure is logged with the query and thrown again. Each try
                        ' also goes through RequestXml's own three attempts.
                        If retryCount = 2
                            ErrorHandler.LogMessage(query & ": " & ex.Message)
                            Throw
                        End If
                        retryCount += 1
                        Thread.Sleep(500)
                    End Try
                Loop

                ' writing to cache file
                If totalChecked > 0
                    Try
                    Finally
                        ' FileMode.Create replaces the whole file, writing back the cached plays
                        ' together with the new ones.
                        Using fw = Win32.NativeIO.File.OpenWriteStream(cacheFile, FileMode.Create, FileAccess.Write, FileShare.None, 4096, False)
                            Using bw = New BinaryWriter(fw)
                                bw.Write(newTotalPlays)
                                ' The largest timestamp seen is stored as the newest timestamp for
                                ' the next run.
                                bw.Write(prevTimestamp)
                                bw.Write(recentTracks.Count)
                                For Each item In recentTracks
                                    bw.Write(item.Uts)
                                    bw.Write(item.Artist)
                                    bw.Write(item.Title)
                                    bw.Write(item.Album)
                                Next
                            End Using
                        End Using
                    End Try
                End If

                ' The returned list holds the cached plays first, followed by the new ones in the
                ' order they were read.
                Return recentTracks
            End Function
#End Region

#Region "Common"
            ''' <summary>
            ''' Fetches a response with up to three throttled attempts, one second apart, and
            ''' returns a reader over the text. The third failure throws the last exception seen. A
            ''' 403 response is replaced by a translated message about the account's privacy
            ''' settings.
            ''' </summary>
            Private Shared Function RequestXml(session As Net.HttpSession, query As String) As XmlTextReader
                Dim ex As Exception
                For i = 1 To 3
                    Try
                        ThrottleRequest()
                        Dim xml = session.RequestXml(query)
                        ' Scanning from the end means each Remove only shifts characters that have
                        ' already been checked.
                        For pos = xml.Length - 1 To 0 Step -1
                            Dim ch = AscW(xml.Chars(pos))
                            ' AndAlso binds more tightly than OrElse. Removed: control characters
                            ' below 0x20 except tab, LF and CR (so 0x0B goes and 0x09 stays),
                            ' UTF-16 code units from 0xD800 to 0xDFFF, and 0xFFFE and 0xFFFF.
                            If ch < &H20 AndAlso Not (ch = &H9 OrElse ch = &HA OrElse ch = &HD) OrElse ch > &HD7FF AndAlso ch < &HE000 OrElse ch > &HFFFD
                                xml = xml.Remove(pos, 1)
                            End If
                        Next
                        Return New XmlTextReader(xml, XmlNodeType.Document, Nothing)
                    Catch ex1 As WebException
                        ex = ex1
                        Try
                            ' If the response is missing or is not an HttpWebResponse, this check
                            ' throws, and the empty Catch keeps the original WebException.
                            If CType(ex1.Response, HttpWebResponse).StatusCode = HttpStatusCode.Forbidden
                                ex = New Exception(Localisation.GetTranslation("Main.msg.Lhratdfya", "Last.fm has refused access to data from your account - check your last.fm library settings to ensure you have not made data private."))
                            End If
                        Catch
                        End Try
                    Catch ex2 As Exception
                        ex = ex2
                    End Try
                    ' No sleep follows the final attempt, because its exception is thrown first.
                    If i = 3 Then
                        Throw ex
                    End If
                    Thread.Sleep(1000)
                Next
                Return Nothing
            End Function

            ''' <summary>
            ''' Looks up album artwork with album.getInfo. A 404 or 400 reply means there is no
            ''' artwork and gives Url.Empty. Any other web error, or one with no response at all, is
            ''' thrown again.
            ''' </summary>
            Public Shared Function GetArtworkUrl(artistName As String, albumName As String) As Url
                ThrottleRequest()
                Dim xml As String
                Dim httpSession = New Net.HttpSession(7500)
                Try
                    xml = httpSession.RequestXml("https://ws.audioscrobbler.com/2.0/?method=album.getInfo&artist=" & Uri.EscapeDataString(artistName) & "&album=" & Uri.EscapeDataString(albumName) & "&api_key=" & apiKey)
                Catch ex As WebException
                    ' The AndAlso pair is grouped on its own, so the exception is thrown again
                    ' unless the status is exactly 404 or 400.
                    If ex.Response Is Nothing OrElse CType(ex.Response, HttpWebResponse).StatusCode <> HttpStatusCode.NotFound AndAlso CType(ex.Response, HttpWebResponse).StatusCode <> HttpStatusCode.BadRequest
                        Throw
                    End If
                    xml = Nothing
                End Try
                Return GetImageUrlFromXml(xml)
            End Function

            ''' <summary>
            ''' Looks up track artwork with track.getInfo. Any web error simply means there is no
            ''' image.
            ''' </summary>
            Public Shared Function GetArtworkUrl(artistName As String, trackTitle As String, allowArtistPicture As Boolean) As Url
                ThrottleRequest()
                Dim httpSession = New Net.HttpSession(7500)
                Dim xml As String
                Try
                    xml = httpSession.RequestXml("https://ws.audioscrobbler.com/2.0/?method=track.getInfo&artist=" & Uri.EscapeDataString(artistName) & "&track=" & Uri.EscapeDataString(trackTitle) & "&api_key=" & apiKey)
                Catch ex As WebException
                    xml = Nothing
                End Try
                Dim imageUrl = GetImageUrlFromXml(xml)
                ' artist.getInfo is asked only when the track gave no image and an artist picture
                ' is allowed. The same session is reused, and that request is not throttled.
                If Not imageUrl.IsEmpty OrElse Not allowArtistPicture
                    Return imageUrl
                Else
                    Try
                        xml = httpSession.RequestXml("https://ws.audioscrobbler.com/2.0/?method=artist.getInfo&artist=" & Uri.EscapeDataString(artistName) & "&api_key=" & apiKey)
                    Catch ex As WebException
                        xml = Nothing
                    End Try
                    Return GetImageUrlFromXml(xml)
                End If
            End Function

            ''' <summary>
            ''' Returns the URL of the last image element whose size is large, extralarge or mega,
            ''' or Url.Empty when the text is empty or has no such element.
            ''' </summary>
            Private Shared Function GetImageUrlFromXml(xml As String) As Url
                Dim imageUrl = Url.Empty
                If Not String.IsNullOrEmpty(xml) Then
                    Using xtr = New XmlTextReader(xml, XmlNodeType.Document, Nothing)
                        Dim size As String
                        While xtr.Read()
                            If xtr.NodeType = XmlNodeType.Element AndAlso String.Compare(xtr.Name, "image", StringComparison.OrdinalIgnoreCase) = 0
                                size = xtr.GetAttribute("size").ToLower()
                                ' Later matches overwrite earlier ones, so document order decides
                                ' the result. If large is followed by extralarge, the extralarge
                                ' URL is kept.
                                If size = "large" OrElse size = "extralarge" OrElse size = "mega"
                                    imageUrl = New Url(xtr.ReadString())
                                End If
                            End If
                        End While
                    End Using
                End If
                Return imageUrl
            End Function

            ''' <summary>
            ''' Sleeps just long enough to keep 200 ms between requests. For example, if the last
            ''' request was 150 ms ago, it sleeps 50 ms. The first call finds lastRequestTime at 0
            ''' and does not wait.
            ''' </summary>
            Private Shared Sub ThrottleRequest()
                ' ensure min 200ms spacing between requests
                Dim elapsedMs = (DateTime.UtcNow.Ticks - lastRequestTime) \ TimeSpan.TicksPerMillisecond
                If elapsedMs < 200
                    Thread.Sleep(200 - CInt(elapsedMs))
                End If
                ' The time is recorded after any sleep, so the next gap is measured from when this
                ' request was actually released.
                lastRequestTime = DateTime.UtcNow.Ticks
            End Sub
#End Region

        End Class

        ''' <summary>
        ''' One candidate release returned by a release query. Its tags hold the values shown to the
        ''' user and used when the release is picked.
        ''' </summary>
        Public Class RequestResponse
            Public Host As WebHost
            Public Id As String
            Public ReadOnly Tags As New TagDictionary()
            Public Source As Object
            Public IsSuggestedMatch As Boolean = False
            Public Status As String = ""

            ''' <summary>
            ''' Builds the list text. With no Country tag, or an empty one, the result is "Artist/
            ''' Album". Otherwise it is "AlbumArtist/ Album (Country - Year)", for example "X/ Y (UK
            ''' - 1999)". A Country of vbNullChar shows just "(Year)".
            ''' </summary>
            Public NotOverridable Overrides Function ToString() As String
                Dim text As String
                Dim releaseInfo As String = Nothing
                If Not Tags.TryGetValue(TagCode.Country, releaseInfo) OrElse String.IsNullOrEmpty(releaseInfo)
                    text = Tags(TagCode.Artist) & "/ " & Tags(TagCode.Album)
                Else
                    text = Tags(TagCode.AlbumArtist) & "/ " & Tags(TagCode.Album) & " (" & If(releaseInfo = vbNullChar, Tags(TagCode.Year), releaseInfo & " - " & Tags(TagCode.Year)) & ")"
                End If
                Return text
            End Function
        End Class

        ''' <summary>
        ''' Bit flags that can be combined, e.g. Picture Or PlayCount gives 9.
        ''' </summary>
        <Flags()> Public Enum ArtistProfileAttributes
            Picture = 1
            BiographySummary = 2
            BiographyFull = 4
            PlayCount = 8
        End Enum

        ''' <summary>
        ''' One act on a concert bill: its name, whether it is the headliner, and its website.
        ''' </summary>
        Public Structure ConcertPerformance
            Public ArtistName As String
            Public IsHeadlineBilling As Boolean
            Public WebsiteUrl As Url
        End Structure

        ''' <summary>
        ''' Lookup signatures that each take a provider string as the last argument, after the
        ''' search values.
        ''' </summary>
        Public Delegate Function GetArtworkDelegate(artistName As String, albumName As String, provider As String) As Url
        Public Delegate Function GetLyricsDelegate(artistName As String, albumName As String, trackTitle As String, provider As String) As String
        Public Delegate Function GetReleaseInformationDelegate(id As String, provider As String) As AlbumInformation
        Public Delegate Function QueryReleasesDelegate(searchArtist As String, searchAlbum As String, searchTitle As String, searchDiscNo As Integer, searchTrackCount As Integer, provider As String) As List(Of RequestResponse)

        ''' <summary>
        ''' Sort order for queries, with Top as the default value 0.
        ''' </summary>
        Public Enum QuerySort
            Top = 0
            Recent = 1
        End Enum

    End Class

    ''' <summary>
    ''' Exception raised when the radio cannot start.
    ''' </summary>
    Friend Class RadioInitException
        Inherits Exception

        Public Sub New(message As String)
            ' The message is the translated "Unable to start the radio station" line, followed by
            ' the given details on the next line.
            MyBase.New(Localisation.GetTranslation("Main.msg.Utrls", "Unable to start the radio station") & Environment.NewLine & message)
        End Sub

    End Class

End Namespace
