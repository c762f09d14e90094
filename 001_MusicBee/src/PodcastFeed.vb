' Keeps one podcast subscription: its channel details, its list of episode entries and cover
' bitmaps that are built on first use. FindSubscription downloads the feed text over HTTP and
' hands it to TryParseFeed, which builds a new, separate PodcastFeed from the RSS XML.
' RefreshFromFeed then merges that new copy into this instance: it updates episodes that match,
' adds new ones, drops ones that are gone, and reports the result as PodcastChanges flags. The two
' cached bitmaps depend on ImageUrl, so every path that assigns a new ImageUrl calls DisposeImages
' first, and the next GetCoverImage call redraws them.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Text
Imports System.Xml
Imports MusicBee.Media

''' <summary>
''' Holds one feed's state; RefreshFromFeed locks the instance while it merges, so two refreshes of
''' the same feed run one after the other.
''' </summary>
Friend NotInheritable Class PodcastFeed

    ''' <summary>
    ''' Set from the shared counter in the constructor, so instances are numbered 1, 2, 3 in
    ''' creation order. GetDefaultArtwork reads -1 and -2 as special entries with built-in icons,
    ''' and new episodes copy this value into TrackNumber.
    ''' </summary>
    Public InstanceId As Integer
    ''' <summary>
    ''' Address fetched by RefreshFromFeed; it is also written into the Origin tag of every episode
    ''' added by a refresh.
    ''' </summary>
    Public FeedUrl As FilePath2 = FilePath2.Empty
    ''' <summary>
    ''' First itunes:category text found in the feed; a refresh fills it only while it is empty.
    ''' </summary>
    Public Category As String
    Public WebsiteUrl As FilePath2 = FilePath2.Empty
    Public Title As String = ""
    Public Author As String = ""
    ''' <summary>
    ''' When True, a refresh writes Author into the Artist tag of every kept episode, and it does
    ''' not copy artist changes from the feed.
    ''' </summary>
    Public OverrideArtist As Boolean = False
    ''' <summary>
    ''' Every itunes:category text in document order, joined with "/ ".
    ''' </summary>
    Public Categories As String = ""
    Public Description As String = ""
    ''' <summary>
    ''' Either a web address taken from the feed or, after ResolveCoverImage, the path of a local
    ''' cached JPEG.
    ''' </summary>
    Public ImageUrl As FilePath2
    Public FeedKind As FolderPath = FolderPath.Empty
    Public IsFlagged As Boolean
    ''' <summary>
    ''' LookupName and LookupKey are passed to FindSubscription as the HTTP user name and password;
    ''' credentials are sent only when LookupName is not empty.
    ''' </summary>
    Public LookupName As String
    Public LookupKey As String
    ''' <summary>
    ''' Newest item publish date seen by TryParseFeed, or MinValue if no date parsed; a refresh
    ''' always overwrites it.
    ''' </summary>
    Public LatestPubDate As DateTime
    ''' <summary>
    ''' UTC time at which the feed was parsed; a refresh stamps it into DateModified on every
    ''' episode it changes or adds.
    ''' </summary>
    Public FetchTime As DateTime
    Public IsHidden As Boolean
    Public IsPaused As Boolean = False
    Public IsArchived As Boolean = False
    Public DownloadPolicy As DownloadPolicy = DownloadPolicy.DownloadMostRecent
    Public LibraryStrategy As EpisodeScope = EpisodeScope.AllEpisodes
    ''' <summary>
    ''' RefreshFromFeed replaces this list with a new object, so a caller still holding the list
    ''' returned by GetEpisodes(True) keeps the old contents.
    ''' </summary>
    Public Episodes As New List(Of PlaylistEntry)
    ''' <summary>
    ''' Full-size cover built by GetCoverImage(); it is disposed and cleared whenever ImageUrl
    ''' changes.
    ''' </summary>
    Private _artwork As Bitmap
    ''' <summary>
    ''' Cover for the sized overload; only one size is cached at a time.
    ''' </summary>
    Private _artworkResized As Bitmap
    ''' <summary>
    ''' Shared counter that supplies InstanceId; it only increases.
    ''' </summary>
    Private Shared _podcastIdSeed As Integer = 0
    ''' <summary>
    ''' Generic feed icon drawn for ordinary feeds that have no loadable image; one instance is
    ''' shared by all feeds.
    ''' </summary>
    Private Shared ReadOnly _defaultPodcastArtwork As FileServices.ImageCodec = FileServices.ImageCodec.FromBitmap(IconResources.RssFeedIcon)

    Sub New()
        ' Increment first, so the first feed gets 1 and no constructed feed gets 0 or a negative
        ' id.
        _podcastIdSeed += 1
        InstanceId = _podcastIdSeed
    End Sub

    ''' <summary>
    ''' Releases both cached bitmaps so the next GetCoverImage call builds them again from the
    ''' current ImageUrl.
    ''' </summary>
    Public Sub DisposeImages()
        If _artwork IsNot Nothing Then
            _artwork.Dispose()
            _artwork = Nothing
        End If
        If _artworkResized IsNot Nothing Then
            _artworkResized.Dispose()
            _artworkResized = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Builds the full-size cover once and then returns the same bitmap. The size is three line
    ''' heights plus 2 (a line height of 16 gives a 50×50 square), painted over the first panel's
    ''' header background colour.
    ''' </summary>
    Public Function GetCoverImage() As Bitmap
        If _artwork Is Nothing Then
            _artwork = GetDefaultArtwork(DisplayScale.LineHeight * 3 + 2, BarImageRenderer.SkinColors.Panels(0).Header.Style.Colors.BackColor)
        End If
        Return _artwork
    End Function

    ''' <summary>
    ''' Cached only by width: asking for a different size disposes the bitmap returned earlier, so
    ''' callers must not keep that earlier bitmap.
    ''' </summary>
    Public Function GetCoverImage(imageSize As Integer) As Bitmap
        If _artworkResized Is Nothing OrElse _artworkResized.Width <> imageSize Then
            If _artworkResized IsNot Nothing Then _artworkResized.Dispose()
            _artworkResized = GetDefaultArtwork(imageSize, Color.Transparent)
        End If

        Return _artworkResized
    End Function

    ''' <summary>
    ''' Returns a new square bitmap that the caller owns. It draws the feed image stretched to fill
    ''' the square; if that fails, it draws a built-in icon.
    ''' </summary>
    Private Function GetDefaultArtwork(imageSize As Integer, backColor As Color) As Bitmap
        Dim result = New Bitmap(imageSize, imageSize, PixelFormat.Format32bppPArgb)

        Using g = Graphics.FromImage(result)
            ' Half-pixel offset with bicubic interpolation gives smoother edges when the source
            ' image is scaled down to the square.
            g.PixelOffsetMode = PixelOffsetMode.Half
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            g.Clear(backColor)
            Dim isSet = False
            If Not ImageUrl.IsEmpty() Then
                ' Load or draw failures are ignored on purpose, so isSet stays False and the
                ' built-in icon is drawn instead.
                Try
                    Using artwork = ImageLoader.LoadBitmap(ImageUrl)
                        If artwork IsNot Nothing Then
                            ' Stretched to the full square whatever the source's aspect ratio.
                            g.DrawImage(artwork, New Rectangle(New Point(0, 0), result.Size))
                            isSet = True
                        End If
                    End Using
                Catch
                End Try
            End If
            If Not isSet Then
                Dim renderer As FileServices.ImageCodec
                ' Negative ids get a recoloured built-in icon on the header background instead of
                ' the generic feed icon: -2 gets the unlistened icon and -1 the recently-updated
                ' icon.
                If InstanceId < 0 Then
                    Dim icon As Bitmap = Nothing
                    If InstanceId = -2 Then
                        icon = IconResources.PodcastsAllUnlistenedIcon
                    ElseIf InstanceId = -1 Then
                        icon = IconResources.PodcastsRecentlyUpdatedIcon
                    End If
                    Dim scheme As ColorScheme = BarImageRenderer.SkinColors.Panels(0).Header.Style.Colors
                    ' Clears again with the header colour, so these icons also get an opaque
                    ' background when the sized overload asked for Transparent.
                    g.Clear(scheme.BackColor)
                    ' Tints the icon toward the header background by a factor of 0.63 so it sits
                    ' softly on the panel colour.
                    ImageLoader.Recolor(icon, scheme.BlendWithBack(0.63))
                    renderer = FileServices.ImageCodec.FromBitmap(icon)
                Else
                    renderer = _defaultPodcastArtwork
                End If
                renderer.Draw(g, New Rectangle(New Point(0, 0), result.Size))
            End If
        End Using

        Return result
    End Function

    ''' <summary>
    ''' In feed order this returns the live Episodes list itself; otherwise it returns a reversed
    ''' copy that holds the same entry objects.
    ''' </summary>
    Public Function GetEpisodes(inFeedOrder As Boolean) As List(Of PlaylistEntry)
        If inFeedOrder Then
            Return Episodes
        Else
            Dim reversed As New List(Of PlaylistEntry)(Episodes)
            reversed.Reverse()
            Return reversed
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing rather than throwing when the feed has no episodes.
    ''' </summary>
    Public Function GetFirstEpisode() As PlaylistEntry
        If Episodes.Count = 0 Then
            Return Nothing
        Else
            Return Episodes(0)
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing, not an empty list, when there are no episodes. count must be between 0 and
    ''' Episodes.Count, because the loop indexes without a bound check; count 0 gives an empty list.
    ''' </summary>
    Public Function TakeEpisodes(count As Integer) As List(Of PlaylistEntry)
        If Episodes.Count = 0 Then
            Return Nothing
        End If
        Dim taken As New List(Of PlaylistEntry)()
        For i As Integer = 0 To count - 1
            taken.Add(Episodes(i))
        Next
        Return taken
    End Function

    ''' <summary>
    ''' Stops at the first episode whose IsUnresolved is True; an empty list gives False.
    ''' </summary>
    Public Function HasAnyDownloaded() As Boolean
        For i As Integer = 0 To Episodes.Count - 1
            If Episodes(i).IsUnresolved() Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Counts the episodes whose IsReadyToLoad is True; an empty list gives 0.
    ''' </summary>
    Public Function CountDownloaded() As Integer
        Dim count As Integer = 0
        For i As Integer = 0 To Episodes.Count - 1
            If Episodes(i).IsReadyToLoad() Then count += 1
        Next
        Return count
    End Function

    ''' <summary>
    ''' Fetches the feed again, merges it into this instance and returns the union of the changes
    ''' made. If the fetch or parse fails, it returns PodcastChanges.None and leaves everything as
    ''' it was.
    ''' </summary>
    Public Function RefreshFromFeed() As PodcastChanges
        SyncLock Me
            Dim changes As PodcastChanges = PodcastChanges.None
            ' The network fetch happens while the instance lock is held, so a slow server delays
            ' any other refresh of this feed.
            Dim freshFeed = FindSubscription(FeedUrl, LookupName, LookupKey)
            If freshFeed IsNot Nothing Then
                If Not freshFeed.ImageUrl.IsEmpty() Then
                    ' Replaces the image only when none is set or the local file no longer exists.
                    ' ResolveCoverImage on the fresh copy first tries to turn its URL into a
                    ' cached local JPEG, and the old bitmaps are disposed before the assignment.
                    If ImageUrl.IsEmpty() OrElse Not FileServices.FileServices.FileService.Exists(ImageUrl) Then
                        freshFeed.ResolveCoverImage()
                        DisposeImages()
                        ImageUrl = freshFeed.ImageUrl
                    End If
                End If
                ' Keyed by FilePath (the guid, or the enclosure URL when there is no guid) and
                ' compared without case. It collects the kept existing entries and the new ones,
                ' and becomes the new Episodes list.
                Dim existingEpisodes As New Dictionary(Of String, PlaylistEntry)(131, StringComparer.OrdinalIgnoreCase)
                For Each episode In Episodes
                    ' IsMatched starts False for every existing entry; after both loops, entries
                    ' still unmatched become candidates for removal.
                    episode.IsMatched = False
                    ' An entry keyed by its own download URL takes the key of a fresh item with
                    ' the same title. For example, an entry keyed "…/ep1.mp3" whose title matches
                    ' a fresh item with guid "abc" is rekeyed to "abc", so the lookup below pairs
                    ' them.
                    If episode.FilePath = episode.Path AndAlso episode.IsPlayable() Then
                        For Each freshEpisode In freshFeed.Episodes
                            If freshEpisode.GetTagValue(TagCode.Title) = episode.GetTagValue(TagCode.Title) Then
                                episode.IsMatched = True
                                episode.FilePath = freshEpisode.FilePath
                                Exit For
                            End If
                        Next
                    End If
                    ' If two entries share a key, the first one wins; the later ones are left out
                    ' of the new list.
                    If Not existingEpisodes.ContainsKey(episode.FilePath) Then existingEpisodes.Add(episode.FilePath, episode)
                Next
                ' Dates are always taken from the fresh feed, but the text fields below are filled
                ' only when empty, so values already stored or set by the user are kept.
                LatestPubDate = freshFeed.LatestPubDate
                FetchTime = freshFeed.FetchTime
                If String.IsNullOrEmpty(Author) Then Author = freshFeed.Author
                If WebsiteUrl.IsEmpty() Then WebsiteUrl = freshFeed.WebsiteUrl
                If String.IsNullOrEmpty(Description) Then Description = freshFeed.Description
                If String.IsNullOrEmpty(Category) Then Category = freshFeed.Category
                If String.IsNullOrEmpty(Categories) Then Categories = freshFeed.Categories
                For Each freshEpisode In freshFeed.Episodes
                    Dim existingEpisode As PlaylistEntry = Nothing
                    If existingEpisodes.TryGetValue(freshEpisode.FilePath, existingEpisode) Then
                        existingEpisode.IsMatched = True
                        ' Holds the entry's own lock while its fields are compared and
                        ' overwritten.
                        SyncLock existingEpisode
                            ' Each branch that changes a field also stamps DateModified with
                            ' FetchTime and raises EpisodesMetadata.
                            If existingEpisode.RedirectLocation <> freshEpisode.RedirectLocation Then
                                existingEpisode.RedirectLocation = freshEpisode.RedirectLocation
                                existingEpisode.DateModified = FetchTime
                                changes = changes Or PodcastChanges.EpisodesMetadata
                            End If
                            ' For unresolved entries, only RedirectLocation is updated; the path,
                            ' date and tags stay as they are.
                            If Not existingEpisode.IsUnresolved() Then
                                If existingEpisode.Path <> freshEpisode.RedirectLocation Then
                                    existingEpisode.Path = freshEpisode.RedirectLocation
                                    existingEpisode.DateModified = FetchTime
                                    changes = changes Or PodcastChanges.EpisodesMetadata
                                End If
                                ' Compares calendar dates only. TryParseFeed adds a small tick
                                ' offset to each item's date, and comparing times too would report
                                ' a change on every refresh. A fresh MinValue (no date) never
                                ' overwrites.
                                If DateTime.Compare(existingEpisode.PublishedDate.Date, freshEpisode.PublishedDate.Date) <> 0 AndAlso DateTime.Compare(freshEpisode.PublishedDate, DateTime.MinValue) > 0 Then
                                    changes = changes Or PodcastChanges.EpisodesMetadata
                                    existingEpisode.DateModified = FetchTime
                                    existingEpisode.PublishedDate = freshEpisode.PublishedDate
                                    existingEpisode.SetTagValue(TagCode.EpisodeDate, freshEpisode.GetTagValue(TagCode.EpisodeDate))
                                End If
                                ' Tags are copied only when the fresh item is resolved as well.
                                If Not freshEpisode.IsUnresolved() Then
                                    existingEpisode.SetTagValue(TagCode.FileMimeType, freshEpisode.GetTagValue(TagCode.FileMimeType))
                                    ' The Album tag always follows the feed's current Title.
                                    If existingEpisode.GetTagValue(TagCode.Album) <> Me.Title Then
                                        changes = changes Or PodcastChanges.EpisodesMetadata
                                        existingEpisode.SetTagValue(TagCode.Album, Me.Title)
                                    End If
                                    ' A changed fresh value replaces the old one only when the
                                    ' fresh item really has that tag, so a missing tag never
                                    ' blanks a stored one.
                                    If existingEpisode.GetTagValue(TagCode.Title) <> freshEpisode.GetTagValue(TagCode.Title) AndAlso freshEpisode.HasTagValue(TagCode.Title) Then
                                        changes = changes Or PodcastChanges.EpisodesMetadata
                                        existingEpisode.DateModified = FetchTime
                                        existingEpisode.SetTagValue(TagCode.Title, freshEpisode.GetTagValue(TagCode.Title))
                                    End If
                                    ' An artist difference is still reported when OverrideArtist
                                    ' is set, but the stored artist is then left alone, because
                                    ' the rebuild below writes Author into it.
                                    If existingEpisode.GetTagValue(TagCode.Artist) <> freshEpisode.GetTagValue(TagCode.Artist) AndAlso freshEpisode.HasTagValue(TagCode.Artist) Then
                                        existingEpisode.DateModified = FetchTime
                                        changes = changes Or PodcastChanges.EpisodesMetadata
                                        If Not OverrideArtist Then
                                            existingEpisode.SetTagValue(TagCode.Artist, freshEpisode.GetTagValue(TagCode.Artist))
                                        End If
                                    End If
                                    If existingEpisode.GetTagValue(TagCode.EpisodeDescription) <> freshEpisode.GetTagValue(TagCode.EpisodeDescription) AndAlso freshEpisode.HasTagValue(TagCode.EpisodeDescription) Then
                                        changes = changes Or PodcastChanges.EpisodesMetadata
                                        existingEpisode.DateModified = FetchTime
                                        existingEpisode.SetTagValue(TagCode.EpisodeDescription, freshEpisode.GetTagValue(TagCode.EpisodeDescription))
                                    End If
                                    ' Compares the Milliseconds values and accepts only a positive
                                    ' fresh duration, so items that list no duration keep the
                                    ' length they have.
                                    If existingEpisode.Duration.Milliseconds <> freshEpisode.Duration.Milliseconds AndAlso freshEpisode.Duration.Milliseconds > 0 Then
                                        changes = changes Or PodcastChanges.EpisodesMetadata
                                        existingEpisode.DateModified = FetchTime
                                        existingEpisode.Duration = freshEpisode.Duration
                                    End If
                                End If
                            End If
                        End SyncLock
                    Else
                        ' Add a new episode
                        changes = changes Or PodcastChanges.EpisodesAdded
                        ' Stores the owning feed's InstanceId in TrackNumber.
                        freshEpisode.TrackNumber = InstanceId
                        If Not ImageUrl.IsEmpty() Then
                            ' Links the feed's current image as the episode's artwork.
                            freshEpisode.Artwork.Add(New ArtworkLink(PictureType.Other, Nothing, ArtworkSource2.Link, ImageUrl))
                        End If
                        ' Marks the new entry as loaded and stamps it with the feed URL and
                        ' FetchTime.
                        freshEpisode.IsLoaded = True
                        freshEpisode.SetTagValue(TagCode.Origin, CStr(FeedUrl))
                        freshEpisode.DateModified = FetchTime
                        ' Added under its own FilePath key, so it goes into the new Episodes list
                        ' below.
                        existingEpisodes.Add(freshEpisode.FilePath, freshEpisode)
                    End If
                Next
                ' Goes through the old list backwards. An entry that is unmatched, not unresolved
                ' and has no resolved date is disconnected from the track library before the list
                ' is replaced.
                For i = Episodes.Count - 1 To 0 Step -1
                    Dim existingEpisode = Episodes(i)
                    If Not existingEpisode.IsMatched AndAlso Not existingEpisode.IsUnresolved() AndAlso Not existingEpisode.HasResolvedDate() Then
                        TrackLibrary.DisconnectTrack(existingEpisode)
                        changes = changes Or PodcastChanges.EpisodesRemoved
                    End If
                Next
                ' From here the new list holds only the dictionary's entries: matched old entries,
                ' unmatched unresolved ones, and newly added items.
                Episodes = New List(Of PlaylistEntry)
                For Each existingEpisode In existingEpisodes.Values
                    ' Drops unmatched entries that are not unresolved, and any entry without a
                    ' path, reporting each as EpisodesRemoved. Each kept entry has its metadata
                    ' saved.
                    If (Not existingEpisode.IsMatched AndAlso Not existingEpisode.IsUnresolved()) OrElse existingEpisode.Path.IsEmpty() Then
                        changes = changes Or PodcastChanges.EpisodesRemoved
                    Else
                        If OverrideArtist Then
                            existingEpisode.SetTagValue(TagCode.Artist, Author)
                        End If
                        Episodes.Add(existingEpisode)
                        TrackLibrary.SaveMetadata(existingEpisode)
                    End If
                Next
                ' The final order comes from RecordComparer, not from the feed's document order.
                Episodes.Sort(New RecordComparer())
            End If
            Return changes
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns the parsed feed, or Nothing on any HTTP or parse exception or when the text is not a
    ''' feed. Credentials are set only when userName is not empty.
    ''' </summary>
    Public Shared Function FindSubscription(feedUrl As FilePath2, userName As String, password As String) As PodcastFeed
        Dim feed As PodcastFeed = Nothing
        Dim requester As New HttpRequester()
        If Not String.IsNullOrEmpty(userName) Then
            requester.UserName = userName
            requester.Password = password
        End If
        Try
            If TryParseFeed(requester.GetString2(feedUrl), feed) Then
                Return feed
            End If
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Releases only the full-size cover; the sized one stays cached.
    ''' </summary>
    Public Sub DisposeCoverImage()
        If _artwork IsNot Nothing Then
            _artwork.Dispose()
            _artwork = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Builds a new PodcastFeed from RSS text. feed is assigned only when an rss or item element
    ''' was seen; otherwise, and on any exception, it is left unchanged and False is returned.
    ''' </summary>
    Public Shared Function TryParseFeed(xml As String, ByRef feed As PodcastFeed) As Boolean
        Dim result As New PodcastFeed()
        Dim isFeed As Boolean = False
        result.FetchTime = DateTime.UtcNow
        result.LatestPubDate = DateTime.MinValue
        Try
            ' Turns "& " into "&amp; " so text with a bare ampersand, such as "Q & A", does not
            ' stop the XML parser; an ampersand followed by anything other than a space is left as
            ' it is.
            Using stringReader As New StringReader(xml.Trim().Replace("& ", "&amp; "))
                Using reader As New XmlTextReader(stringReader)
                    ' With no resolver, external DTDs or entities are not fetched while the feed
                    ' is read.
                    reader.XmlResolver = Nothing
                    reader.WhitespaceHandling = WhitespaceHandling.None
                    While reader.Read()
                        If reader.NodeType = XmlNodeType.Element Then
                            Select Case reader.Name.ToLower()
                                ' A root rss element, or any item, makes the text count as a feed.
                                Case "rss"
                                    isFeed = True
                                Case "channel"
                                    ' Only elements inside a channel are read; elements outside it
                                    ' are skipped.
                                    Using channelReader As XmlReader = reader.ReadSubtree()
                                        While channelReader.Read()
                                            If channelReader.NodeType = XmlNodeType.Element Then
                                                Select Case channelReader.Name.ToLower()
                                                    Case "title"
                                                        result.Title = channelReader.ReadString().Trim()
                                                    Case "description"
                                                        result.Description = TextUtilities.StripHtml(channelReader.ReadString().Trim())
                                                    Case "itunes:author", "author"
                                                        result.Author = channelReader.ReadString().Trim()
                                                    Case "link"
                                                        result.WebsiteUrl = CType(channelReader.ReadString().Trim(), FilePath2)
                                                        If Not (result.WebsiteUrl.GetRaw().StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse result.WebsiteUrl.GetRaw().StartsWith("https://", StringComparison.OrdinalIgnoreCase)) Then
                                                            result.WebsiteUrl = Nothing
                                                        End If
                                                    Case "pubdate"
                                                        If Not DateParser.TryParseYearOrDate(channelReader.ReadString().Trim(), result.LatestPubDate) Then
                                                            result.LatestPubDate = DateTime.MinValue
                                                        End If
                                                    Case "itunes:category"
                                                        ' With categories "Comedy" then "News", Category
                                                        ' becomes "Comedy" and Categories becomes "Comedy/
                                                        ' News".
                                                        Dim category As String = channelReader.GetAttribute("text")
                                                        If category IsNot Nothing Then
                                                            If String.IsNullOrEmpty(result.Category) Then
                                                                result.Category = category.Trim()
                                                            End If
                                                            If result.Categories.Length = 0 Then
                                                                result.Categories = category.Trim()
                                                            Else
                                                                result.Categories &= "/ " & category.Trim()
                                                            End If
                                                        End If
                                                    Case "itunes:image"
                                                        Dim href As String = channelReader.GetAttribute("href")
                                                        If href IsNot Nothing Then
                                                            ' Carriage returns and line feeds are removed from
                                                            ' image addresses, so a URL broken across lines
                                                            ' still forms one path.
                                                            result.ImageUrl = New FilePath2(href.Replace(vbCr, "").Replace(vbLf, "").Trim())
                                                        End If
                                                    Case "image"
                                                        Using imageReader As XmlReader = reader.ReadSubtree()
                                                            While imageReader.Read()
                                                                If imageReader.NodeType = XmlNodeType.Element Then
                                                                    Dim imageElement As String = imageReader.Name.ToLower()
                                                                    ' Inside the image element, the last url or href
                                                                    ' child wins.
                                                                    If imageElement = "url" OrElse imageElement = "href" Then
                                                                        result.ImageUrl = New FilePath2(imageReader.ReadString().Replace(vbCr, "").Replace(vbLf, "").Trim())
                                                                    End If
                                                                End If
                                                            End While
                                                            imageReader.Close()
                                                        End Using
                                                    Case "item"
                                                        isFeed = True
                                                        ' Each item gets its own entry, marked Pending, with
                                                        ' its added time set to now and its duration set to
                                                        ' zero before the child elements are read.
                                                        Dim entry As New PlaylistEntry(result)
                                                        Dim link As FilePath2 = FilePath2.Empty
                                                        Dim isSupported As Boolean = True
                                                        entry.LoadState = LoadState.Pending
                                                        entry.DateAdded = DateTime.UtcNow
                                                        entry.Duration = CType(0, Duration)
                                                        ' Defaults to the current time, so an item with no
                                                        ' date, or a date that does not parse, counts as
                                                        ' just published.
                                                        Dim pubDate As DateTime = DateTime.UtcNow
                                                        Using itemReader As XmlReader = reader.ReadSubtree()
                                                            While itemReader.Read()
                                                                If itemReader.NodeType = XmlNodeType.Element Then
                                                                    Select Case itemReader.Name.ToLower()
                                                                        Case "guid"
                                                                            entry.FilePath = itemReader.ReadString().Trim()
                                                                        Case "title"
                                                                            entry.SetTagValue(TagCode.Title, itemReader.ReadString().Trim())
                                                                        Case "pubdate"
                                                                            If DateParser.TryParseYearOrDate(itemReader.ReadString().Trim(), pubDate) Then
                                                                                ' Adds 100 ticks minus the number of episodes
                                                                                ' accepted so far, so items with the same timestamp
                                                                                ' keep their order: the first gets +100 and the
                                                                                ' second +99, making earlier items slightly newer.
                                                                                pubDate = New DateTime(pubDate.Ticks + 100L - result.Episodes.Count)
                                                                            Else
                                                                                pubDate = DateTime.UtcNow
                                                                            End If
                                                                        Case "enclosure", "ppg:enclosuresecure"
                                                                            Dim url As String = itemReader.GetAttribute("url")
                                                                            If url IsNot Nothing Then
                                                                                entry.Path = New FilePath2(url.Replace(vbCr, "").Replace(vbLf, "").Trim())
                                                                                entry.RedirectLocation = entry.Path
                                                                                ' length is used only when no size is set yet, for
                                                                                ' example by an earlier media:content; a value that
                                                                                ' does not parse stores 0.
                                                                                If entry.GetFileSizeValue() = 0L Then
                                                                                    Dim length As String = itemReader.GetAttribute("length")
                                                                                    If length IsNot Nothing Then
                                                                                        Dim fileSize As Long = entry.GetFileSizeValue()
                                                                                        Long.TryParse(length, fileSize)
                                                                                        entry.SetFileSizeValue(fileSize)
                                                                                    End If
                                                                                End If
                                                                                ' isSupported follows the latest enclosure; excluded
                                                                                ' paths keep the item out of Episodes.
                                                                                isSupported = Not TagReader.IsExcluded(entry.Path)
                                                                                entry.SetTagValue(TagCode.FileMimeType, itemReader.GetAttribute("type"))
                                                                            End If
                                                                        Case "link"
                                                                            link = New FilePath2(reader.ReadString().Replace(vbCr, "").Replace(vbLf, ""))
                                                                        Case "media:content"
                                                                            Dim sizeText As String = itemReader.GetAttribute("fileSize")
                                                                            If sizeText IsNot Nothing Then
                                                                                Dim fileSize As Long = entry.GetFileSizeValue()
                                                                                Long.TryParse(sizeText, fileSize)
                                                                                entry.SetFileSizeValue(fileSize)
                                                                            End If
                                                                        Case "description", "itunes:summary", "content:encoded"
                                                                            ' Plain line breaks become spaces, and paragraph and
                                                                            ' break tags become newlines, before HTML is
                                                                            ' stripped. The longest of description, summary and
                                                                            ' encoded content is kept.
                                                                            Dim text As New StringBuilder(itemReader.ReadString())
                                                                            text.Replace(Environment.NewLine, " ").Replace(ControlChars.Lf, " "c).Replace("<p>", "").Replace("</p>", Environment.NewLine).Replace("<br>", Environment.NewLine).Replace("<br/>", Environment.NewLine).Replace("<br />", Environment.NewLine)
                                                                            Dim summary As String = TextUtilities.StripHtml(text.ToString()).Trim()
                                                                            If summary.Length > entry.GetTagValue(TagCode.EpisodeDescription).Length Then
                                                                                entry.SetTagValue(TagCode.EpisodeDescription, summary)
                                                                            End If
                                                                        Case "itunes:author", "author"
                                                                            entry.SetTagValue(TagCode.Artist, itemReader.ReadString().Trim())
                                                                        Case "itunes:keywords", "keywords"
                                                                            entry.SetTagValue(TagCode.Keywords, itemReader.ReadString().Trim())
                                                                        Case "itunes:duration", "duration"
                                                                            ' A duration that does not parse leaves the value as
                                                                            ' it is.
                                                                            Duration.TryParse(itemReader.ReadString(), entry.Duration)
                                                                    End Select
                                                                End If
                                                            End While
                                                            itemReader.Close()
                                                            ' Without an enclosure, the link is used as the
                                                            ' media path only when TagReader accepts it as a
                                                            ' media URL.
                                                            If entry.Path.IsEmpty() AndAlso TagReader.IsMediaUrl(link) Then
                                                                entry.Path = link
                                                                isSupported = Not TagReader.IsExcluded(link)
                                                            End If
                                                        End Using
                                                        If DateTime.Compare(pubDate, result.LatestPubDate) > 0 Then
                                                            result.LatestPubDate = pubDate
                                                        End If
                                                        If Not entry.HasTagValue(TagCode.Artist) Then
                                                            ' With no item artist, DisplayArtist falls back to
                                                            ' the feed author, or to the feed title when there
                                                            ' is no author.
                                                            entry.SetTagValue(TagCode.DisplayArtist, If(Not String.IsNullOrEmpty(result.Author), result.Author, result.Title))
                                                        End If
                                                        entry.PublishedDate = pubDate
                                                        entry.SetTagValue(TagCode.EpisodeDate, pubDate.ToString(AppEnvironment.DateFormat))
                                                        ' Without a guid, the media path becomes the key
                                                        ' used for matching on refresh.
                                                        If String.IsNullOrEmpty(entry.FilePath) Then
                                                            entry.FilePath = CStr(entry.Path)
                                                        End If
                                                        ' An item is kept only if it is supported and has
                                                        ' both a key and a media path; the others are left
                                                        ' out.
                                                        If isSupported AndAlso entry.FilePath IsNot Nothing AndAlso entry.FilePath.Length > 0 AndAlso Not entry.Path.IsEmpty() Then
                                                            result.Episodes.Add(entry)
                                                        End If
                                                End Select
                                            End If
                                        End While
                                    End Using
                            End Select
                        End If
                    End While
                End Using
            End Using
            If isFeed Then
                feed = result
            End If
            Return isFeed
        Catch
            Return False
        End Try
    End Function

    Public Sub ResolveCoverImage()
        ' Points ImageUrl at a JPEG in the subscriptions cache, named after the sanitized Title.
        ' Any failure is ignored and ImageUrl keeps its value.
        Try
            Dim cacheFile As FilePath2 = TempFiles.ResolveFile(CacheFolders.GetSubscriptionsFolder(), TempFiles.SanitizeFileName(Title) & ".jpg")
            ' A rooted path with an existing cache file switches to the cache file, and the
            ' bitmaps are disposed only if the path actually changes.
            If ImageUrl.IsRooted() AndAlso FileServices.FileServices.FileService.Exists(cacheFile) Then
                If cacheFile <> ImageUrl Then
                    DisposeImages()
                    ImageUrl = cacheFile
                End If
            ElseIf ImageUrl.GetPathKind() <> FileKind2.WebUrl Then
                DisposeImages()
                ImageUrl = FilePath2.Empty
            Else
                ' A web image is downloaded, encoded as JPEG, written to the cache and then used
                ' as ImageUrl.
                ImageLoader.SaveImage(ImageLoader.EncodeImage(ImageLoader.LoadImage(ImageUrl), ImageFormat.Jpeg, Size.Empty), cacheFile)
                DisposeImages()
                ImageUrl = cacheFile
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns Title, so lists and debug views show the feed's name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Title
    End Function

End Class
