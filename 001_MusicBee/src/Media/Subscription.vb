' Represents one podcast feed subscription: its channel details, download settings, episode list
' and cached artwork bitmaps. RetrieveSubscription downloads the feed XML and TryParse turns it
' into a new, temporary Subscription. Refresh then merges that copy into this instance by episode
' GUID, updating, adding and dropping episodes, and returns flags describing what changed. Artwork
' is drawn from ArtworkUrl, or from built-in feed icons when that fails, and is cached until
' Dispose or ResetArtwork clears it. Refresh locks the instance, and each matched episode, while
' it merges.
Namespace Media
Friend Class Subscription
    ''' <summary>
    ''' Set from the shared counter in the constructor. GetImage treats negative values specially:
    ''' -2 and -1 pick built-in list icons.
    ''' </summary>
    Public SubscriptionId As Integer
    ''' <summary>
    ''' Address of the feed. Refresh fetches it again and writes it into the Origin tag of each new
    ''' episode.
    ''' </summary>
    Public Url As Url = Url.Empty
    Public FolderGrouping As String
    Public HomePage As Url = Url.Empty
    Public IsActive As Boolean = False
    Public Name As String = ""
    Public Author As String = ""
    ''' <summary>
    ''' When True, Refresh does not copy feed artists into episodes and instead sets every kept
    ''' episode's Artist tag to Author.
    ''' </summary>
    Public OverrideEpisodeAuthor As Boolean = False
    Public Genre As String = ""
    Public Description As String = ""
    ''' <summary>
    ''' Either a local cache file or a web address for the channel image. Code that changes it calls
    ''' Dispose first, as Refresh and SynchroniseArtwork do, so the cached bitmaps are redrawn from
    ''' the new address.
    ''' </summary>
    Public ArtworkUrl As Url
    Public SaveToFolder As FolderLocation = FolderLocation.Empty
    Public Username As String
    Public Password As String
    ''' <summary>
    ''' Latest pubDate seen in the channel or its items; DateTime.MinValue when no date parsed.
    ''' </summary>
    Public LastPublished As DateTime
    Public LastChecked As DateTime
    Public IsCustomisedPolicy As Boolean = False
    Public NewDownloadPolicy As SubscriptionDownloadPolicy = SubscriptionDownloadPolicy.DownloadMostRecent
    Public Keep As SubscriptionKeepOption = SubscriptionKeepOption.AllEpisodes

    ''' <summary>
    ''' After Refresh this is sorted most recent first with EpisodeComparer(False), and
    ''' MostRecentEpisode, MostRecentEpisodes and EpisodesSorted depend on that order. Refresh
    ''' assigns a new list object, so a reference to the old list keeps its old contents.
    ''' </summary>
    Public Episodes As New List(Of PodcastEpisode)

    Public Sub New()
        ' The counter starts at 0, so the first instance gets 1 and counted ids stay positive.
        ' Every construction uses up an id, including the temporary copies built by TryParse.
        nextSubscriptionId += 1
        SubscriptionId = nextSubscriptionId
    End Sub

#Region "Image Handling and Cache"
    ''' <summary>
    ''' cachedImage backs the theme-sized Artwork property. cachedDisposableImage backs the sized
    ''' overload and is replaced whenever a different size is requested.
    ''' </summary>
    Private cachedImage, cachedDisposableImage As Bitmap

    ''' <summary>
    ''' Frees both cached bitmaps and clears the fields, so the next Artwork read draws them again
    ''' from the current ArtworkUrl.
    ''' </summary>
    Public Sub Dispose()
        If cachedImage IsNot Nothing Then
            cachedImage.Dispose()
            cachedImage = Nothing
        End If
        If cachedDisposableImage IsNot Nothing Then
            cachedDisposableImage.Dispose()
            cachedDisposableImage = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Shared fallback icon for ordinary subscriptions, created once for all instances.
    ''' </summary>
    Private Shared ReadOnly rssfeedImage As Win32.SynchronisedBitmap = Win32.SynchronisedBitmap.CreateFromImage(ImageGallery.RssFeed)
    Public ReadOnly Property Artwork() As Bitmap
        Get
            ' The side is three font heights plus 2; a 16-pixel font gives a 50x50 bitmap on the
            ' theme's alternate-row back colour. It is built once and kept until ResetArtwork or
            ' Dispose, even if the theme changes.
            If cachedImage Is Nothing Then cachedImage = GetImage(Display.DefaultFontHeight * 3 + 2, Settings.CurrentTheme.Colors.Content(0).Body.AlternateRow.Default.BackColor)
            Return cachedImage
        End Get
    End Property
    Public ReadOnly Property Artwork(ByVal pictureSize As Integer) As Bitmap
        Get
            ' Only one sized bitmap is kept. Asking for 64 and then 32 disposes the 64-pixel
            ' bitmap, so a caller must not keep using a bitmap after requesting another size.
            If cachedDisposableImage Is Nothing OrElse cachedDisposableImage.Width <> pictureSize Then
                If cachedDisposableImage IsNot Nothing Then cachedDisposableImage.Dispose()
                cachedDisposableImage = GetImage(pictureSize, Color.Transparent)
            End If
            Return cachedDisposableImage
        End Get
    End Property
    ''' <summary>
    ''' Draws a square bitmap of the given side. The artwork file is scaled to fill it, and if
    ''' loading throws or returns Nothing the fallback icon is rendered instead.
    ''' </summary>
    Private Function GetImage(pictureSize As Integer, fillColor As Color) As Bitmap
        Dim image As New Bitmap(pictureSize, pictureSize, Imaging.PixelFormat.Format32bppPArgb)

        Dim imageOk As Boolean
        Dim sourceBitmap As Bitmap
        Dim renderBitmap As Win32.SynchronisedBitmap

        Using imgGr As Graphics = Graphics.FromImage(image)
            imgGr.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
            imgGr.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            ' The fill colour is cleared first, so transparent parts of the artwork show over it.
            imgGr.Clear(fillColor)

            imageOk = False
            If Not ArtworkUrl.IsEmpty Then
                Try
                    Using artSource As Bitmap = ImagingHelper.CreateBitmapFromFile(ArtworkUrl)
                        If artSource IsNot Nothing Then
                            imgGr.DrawImage(artSource, New Rectangle(New Point(0, 0), image.Size))
                            imageOk = True
                        End If
                    End Using
                Catch ex As Exception
                End Try
            End If
            If Not imageOk Then
                ' Special negative ids use list icons recoloured from the theme's alternate-row
                ' colours. In that case the background is reset to the theme back colour, whatever
                ' fillColor was.
                If SubscriptionId < 0 Then
                    Select Case SubscriptionId
                        Case -2 : sourceBitmap = ImageGallery.RssAllUnlistened
                        Case -1 : sourceBitmap = ImageGallery.RssRecentlyAdded
                    End Select
                    Dim colors As ColorElement = Settings.CurrentTheme.Colors.Content(0).Body.AlternateRow.Default
                    imgGr.Clear(colors.BackColor)
                    ImagingHelper.RemapColors(sourceBitmap, colors(0.63), True)
                    renderBitmap = Win32.SynchronisedBitmap.CreateFromImage(sourceBitmap)
                Else
                    ' Every positive id falls back to the shared RSS icon.
                    renderBitmap = Subscription.rssfeedImage
                End If
                renderBitmap.Render(imgGr, New Rectangle(New Point(0, 0), image.Size))
            End If
        End Using

        Return image
    End Function
#End Region

    Private Shared nextSubscriptionId As Integer = 0


    ''' <summary>
    ''' With mostRecentFirst True the live list itself is returned, not a copy. With False a
    ''' reversed copy is returned, oldest first.
    ''' </summary>
    Public ReadOnly Property EpisodesSorted(ByVal mostRecentFirst As Boolean) As List(Of PodcastEpisode)
        Get
            If mostRecentFirst Then Return Episodes
            Dim rev_list As New List(Of PodcastEpisode)(Episodes)
            rev_list.Reverse()
            Return rev_list
        End Get
    End Property
    Public ReadOnly Property MostRecentEpisode As PodcastEpisode
        Get
            If Episodes.Count = 0 Then Return Nothing
            Return Episodes.Item(0)
        End Get
    End Property
    ''' <summary>
    ''' Returns Nothing, not an empty list, when there are no episodes. The count is clipped: 10
    ''' requested with 3 episodes yields 3. Zero or a negative count yields an empty list.
    ''' </summary>
    Public ReadOnly Property MostRecentEpisodes(ByVal count As Integer) As List(Of PodcastEpisode)
        Get
            If Episodes.Count = 0 Then Return Nothing
            Dim most_recent_episodes As New List(Of PodcastEpisode)
            For i As Integer = 0 To Math.Min(count, Episodes.Count) - 1
                most_recent_episodes.Add(Episodes.Item(i))
            Next
            Return most_recent_episodes
        End Get
    End Property

    ''' <summary>
    ''' Stops at the first downloaded episode found.
    ''' </summary>
    Public ReadOnly Property AnyDownloadedEpisodes() As Boolean
        Get
            For i As Integer = 0 To Episodes.Count - 1
                If Episodes.Item(i).IsDownloaded Then Return True
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Counts episodes whose NewDownloaded flag is set.
    ''' </summary>
    Public ReadOnly Property NewDownloadedCount() As Integer
        Get
            Dim count As Integer = 0
            For i As Integer = 0 To Episodes.Count - 1
                If Episodes.Item(i).NewDownloaded Then count += 1
            Next
            Return count
        End Get
    End Property


    ''' <summary>
    ''' The result can combine NoChange, UpdatedEpisodes, NewEpisodes and DeletedEpisodes with Or. A
    ''' feed that can't be fetched or parsed returns NoChange and leaves the episodes untouched.
    ''' </summary>
    Public Function Refresh() As SubscriptionEpisodeChanges
        SyncLock Me
            Dim changes As SubscriptionEpisodeChanges = SubscriptionEpisodeChanges.NoChange
            ' The network fetch happens inside the lock, so a second Refresh on the same instance
            ' waits for the first to finish.
            Dim subscription As Subscription = RetrieveSubscription(Me.Url, Me.Username, Me.Password)
            Dim isAvailable As Boolean = subscription IsNot Nothing

            ' Artwork from the feed is adopted only when this subscription has none. The temporary
            ' copy first caches the image locally through SynchroniseArtwork, then Dispose drops
            ' any bitmaps drawn without it.
            If isAvailable AndAlso ArtworkUrl.IsEmpty AndAlso Not subscription.ArtworkUrl.IsEmpty Then
                subscription.SynchroniseArtwork()
                Dispose()
                ArtworkUrl = subscription.ArtworkUrl
            End If

            If Not isAvailable Then Return SubscriptionEpisodeChanges.NoChange

            ' Keyed by GUID. When two stored episodes share a GUID only the first is kept here, so
            ' the later one is not carried into the rebuilt list.
            Dim existingEpisodesByGuid As New Dictionary(Of String, PodcastEpisode)
            For Each episode As PodcastEpisode In Episodes
                ' Every stored episode starts as absent. A match below sets the flag back to True,
                ' and episodes still absent become candidates for removal.
                episode.ExistsOnWebsite = False
                ' An episode whose GUID equals its own local file address is matched to a feed
                ' item by exact title. It takes that item's GUID so that the GUID lookup below can
                ' find it.
                If episode.Guid = episode.Url AndAlso episode.Url.Scheme = UrlScheme.File Then
                    For Each new_episode As PodcastEpisode In subscription.Episodes
                        If new_episode.Tags(TagCode.Title) = episode.Tags(TagCode.Title) Then
                            episode.ExistsOnWebsite = True
                            episode.Guid = new_episode.Guid
                            Exit For
                        End If
                    Next
                End If
                If Not existingEpisodesByGuid.ContainsKey(episode.Guid) Then existingEpisodesByGuid.Add(episode.Guid, episode)
            Next

            ' Publication and check times always come from the fresh copy. The other channel
            ' fields only fill blanks, so values already set here are kept.
            Me.LastPublished = subscription.LastPublished
            Me.LastChecked = subscription.LastChecked
            If String.IsNullOrEmpty(Me.Author) Then Me.Author = subscription.Author
            If Me.HomePage.IsEmpty Then Me.HomePage = subscription.HomePage
            If String.IsNullOrEmpty(Me.Description) Then Me.Description = subscription.Description
            If String.IsNullOrEmpty(Me.FolderGrouping) Then Me.FolderGrouping = subscription.FolderGrouping
            If String.IsNullOrEmpty(Me.Genre) Then Me.Genre = subscription.Genre

            For Each new_episode As PodcastEpisode In subscription.Episodes
                Dim existingEpisode As PodcastEpisode = Nothing
                If existingEpisodesByGuid.TryGetValue(new_episode.Guid, existingEpisode) Then
                    existingEpisode.ExistsOnWebsite = True
                    SyncLock existingEpisode
                        ' The origin address is tracked for every matched episode, downloaded or
                        ' not, and stamped with LastChecked when it changes.
                        If existingEpisode.OriginUrl <> new_episode.OriginUrl Then
                            existingEpisode.OriginUrl = new_episode.OriginUrl
                            existingEpisode.DateModified = LastChecked
                            changes = changes Or SubscriptionEpisodeChanges.UpdatedEpisodes
                        End If
                        ' A downloaded episode keeps its local Url, date and tags; only episodes
                        ' not yet downloaded take the feed's values.
                        If Not existingEpisode.IsDownloaded Then
                            If existingEpisode.Url <> new_episode.OriginUrl Then
                                existingEpisode.Url = new_episode.OriginUrl
                                existingEpisode.DateModified = LastChecked
                                changes = changes Or SubscriptionEpisodeChanges.UpdatedEpisodes
                            End If
                            ' Dates are compared by calendar day, so the tick offset added in
                            ' TryParse alone never counts as a change. Items whose date is
                            ' MinValue are ignored.
                            If existingEpisode.EpisodeDate.Date <> new_episode.EpisodeDate.Date AndAlso new_episode.EpisodeDate > DateTime.MinValue Then
                                changes = changes Or SubscriptionEpisodeChanges.UpdatedEpisodes
                                existingEpisode.DateModified = LastChecked
                                existingEpisode.EpisodeDate = new_episode.EpisodeDate
                                existingEpisode.Tags(TagCode.EpisodeDate) = new_episode.Tags(TagCode.EpisodeDate)
                            End If

                            If Not new_episode.IsDownloaded Then
                                existingEpisode.Tags(TagCode.FileMimeType) = new_episode.Tags(TagCode.FileMimeType)
                                ' The Album tag is forced to the subscription name.
                                If existingEpisode.Tags(TagCode.Album) <> Name Then
                                    changes = changes Or SubscriptionEpisodeChanges.UpdatedEpisodes
                                    existingEpisode.Tags(TagCode.Album) = Name
                                End If
                                ' An empty value in the feed never clears an existing title,
                                ' artist or description.
                                If existingEpisode.Tags(TagCode.Title) <> new_episode.Tags(TagCode.Title) AndAlso new_episode.Tags(TagCode.Title).Length > 0 Then
                                    changes = changes Or SubscriptionEpisodeChanges.UpdatedEpisodes
                                    existingEpisode.DateModified = LastChecked
                                    existingEpisode.Tags(TagCode.Title) = new_episode.Tags(TagCode.Title)
                                End If
                                If existingEpisode.Tags(TagCode.Artist) <> new_episode.Tags(TagCode.Artist) AndAlso new_episode.Tags(TagCode.Artist).Length > 0 Then
                                    existingEpisode.DateModified = LastChecked
                                    changes = changes Or SubscriptionEpisodeChanges.UpdatedEpisodes
                                    ' With OverrideEpisodeAuthor set, the change is still flagged
                                    ' and timestamped but the Artist tag is left alone; the
                                    ' rebuild loop below then sets it to Author.
                                    If Not OverrideEpisodeAuthor Then existingEpisode.Tags(TagCode.Artist) = new_episode.Tags(TagCode.Artist)
                                End If
                                If existingEpisode.Tags(TagCode.EpisodeDescription) <> new_episode.Tags(TagCode.EpisodeDescription) AndAlso new_episode.Tags(TagCode.EpisodeDescription).Length > 0 Then
                                    changes = changes Or SubscriptionEpisodeChanges.UpdatedEpisodes
                                    existingEpisode.DateModified = LastChecked
                                    existingEpisode.Tags(TagCode.EpisodeDescription) = new_episode.Tags(TagCode.EpisodeDescription)
                                End If
                                If existingEpisode.Duration.MilliSeconds <> new_episode.Duration.MilliSeconds AndAlso new_episode.Duration.MilliSeconds > 0 Then
                                    changes = changes Or SubscriptionEpisodeChanges.UpdatedEpisodes
                                    existingEpisode.DateModified = LastChecked
                                    existingEpisode.Duration = new_episode.Duration
                                End If
                            End If
                        End If

                    End SyncLock
                Else
                    ' The item was not matched, so it is a new episode. It takes this
                    ' subscription's id instead of the temporary copy's and links the channel
                    ' artwork. Adding it to the dictionary puts it in the rebuilt list, and a
                    ' repeated GUID later in the feed then matches it as an existing episode.
                    changes = changes Or SubscriptionEpisodeChanges.NewEpisodes
                    new_episode.SubscriptionId = Me.SubscriptionId
                    If Not ArtworkUrl.IsEmpty Then new_episode.Artwork.Add(New PictureInformation(PictureCategory.AlbumCover, Nothing, PictureLocations.LinkToSource, ArtworkUrl, Nothing))
                    new_episode.BrandNewEpisode = True
                    new_episode.Tags(TagCode.Origin) = CStr(Me.Url)
                    new_episode.DateModified = LastChecked
                    existingEpisodesByGuid.Add(new_episode.Guid, new_episode)
                End If
            Next

            ' Episodes missing from the feed that are neither downloaded nor downloading are
            ' removed from the file cache. The list itself is rebuilt below rather than edited
            ' here.
            For i As Integer = Me.Episodes.Count - 1 To 0 Step -1
                Dim episode As PodcastEpisode = Me.Episodes.Item(i)
                If Not episode.ExistsOnWebsite AndAlso Not episode.IsDownloaded AndAlso Not episode.IsDownloadInProgress Then
                    FileManager.RemoveFromCache(episode)
                    changes = changes Or SubscriptionEpisodeChanges.DeletedEpisodes
                End If
            Next
            Me.Episodes = New List(Of PodcastEpisode)
            For Each episode As PodcastEpisode In existingEpisodesByGuid.Values
                ' The list is rebuilt from the dictionary. An entry is dropped when it is both
                ' missing from the feed and not downloaded, or when its Url is empty.
                If (Not episode.ExistsOnWebsite AndAlso Not episode.IsDownloaded) OrElse episode.Url.IsEmpty Then
                    changes = changes Or SubscriptionEpisodeChanges.DeletedEpisodes
                    Continue For
                End If
                If OverrideEpisodeAuthor Then episode.Tags(TagCode.Artist) = Author
                Episodes.Add(episode)
                FileManager.UpdateCache(episode)
            Next

            ' Dictionary order is not meaningful, so sorting restores the most-recent-first order
            ' that other members depend on.
            Me.Episodes.Sort(New EpisodeComparer(False))

            Return changes
        End SyncLock
    End Function


    ''' <summary>
    ''' Credentials are set only when a username is given. Returns Nothing when TryParse rejects the
    ''' response.
    ''' </summary>
    Public Shared Function RetrieveSubscription(url As Url, ByVal username As String, ByVal password As String) As Subscription
        Dim httpsession As New Net.HttpSession
        If Not String.IsNullOrEmpty(username) Then
            httpsession.Username = username
            httpsession.Password = password
        End If
        Dim newsubscription As Subscription = Nothing
        If Subscription.TryParse(httpsession.RequestXml(url), newsubscription) = False Then Return Nothing
        Return newsubscription
    End Function

    ''' <summary>
    ''' Clears only the theme-sized bitmap, for example so it is redrawn with new theme colours; the
    ''' sized bitmap is kept.
    ''' </summary>
    Public Sub ResetArtwork()
        If cachedImage IsNot Nothing Then
            cachedImage.Dispose()
            cachedImage = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Builds a fresh Subscription and assigns the ByRef argument only on success. The feed is
    ''' valid if an rss element or any item element is seen. Any exception returns False and leaves
    ''' the argument unchanged.
    ''' </summary>
    Public Shared Function TryParse(ByVal xmlString As String, ByRef subscription As Subscription) As Boolean
        Dim newsubscription As New Subscription
        Dim validRSS As Boolean = False
        newsubscription.IsActive = True
        newsubscription.LastChecked = DateTime.UtcNow
        newsubscription.LastPublished = DateTime.MinValue
        Try
            Using textreader As New IO.StringReader(xmlString.Trim)
                Using xmlreader As New Xml.XmlTextReader(textreader)
                    ' With no resolver, external DTDs and entities are not fetched.
                    xmlreader.XmlResolver = Nothing
                    xmlreader.WhitespaceHandling = Xml.WhitespaceHandling.None
                    While xmlreader.Read
                        If xmlreader.NodeType = Xml.XmlNodeType.Element Then
                            ' Element names are compared in lower case, with any prefix included
                            ' literally, such as "itunes:author".
                            Select Case xmlreader.Name.ToLower
                                Case "rss" : validRSS = True
                                Case "channel"
                                    Using channelreader As Xml.XmlReader = xmlreader.ReadSubtree
                                        While channelreader.Read
                                            If channelreader.NodeType = Xml.XmlNodeType.Element Then
                                                Select Case channelreader.Name.ToLower
                                                    Case "title" : newsubscription.Name = channelreader.ReadString.Trim()
                                                    Case "description" : newsubscription.Description = StringHelper.DecodeHtml(channelreader.ReadString.Trim())
                                                    Case "itunes:author", "author" : newsubscription.Author = channelreader.ReadString.Trim()
                                                    Case "link" : newsubscription.HomePage = channelreader.ReadString.Trim()
                                                    Case "pubdate" : If Not DateTimeHelper.TryParse(channelreader.ReadString.Trim(), newsubscription.LastPublished) Then newsubscription.LastPublished = DateTime.MinValue
                                                    Case "itunes:category"
                                                        Dim text = channelreader.GetAttribute("text")
                                                        If text IsNot Nothing Then
                                                            ' The first category becomes FolderGrouping. Genres
                                                            ' are joined with "/ ", so "Arts" then "Comedy"
                                                            ' gives "Arts/ Comedy". Nested category elements are
                                                            ' read too, because they are descendants of the
                                                            ' channel.
                                                            If String.IsNullOrEmpty(newsubscription.FolderGrouping) Then newsubscription.FolderGrouping = text.Trim
                                                            If newsubscription.Genre.Length = 0 Then
                                                                newsubscription.Genre = text.Trim
                                                            Else
                                                                newsubscription.Genre &= "/ " & text.Trim
                                                            End If
                                                        End If
                                                        Continue While
                                                    Case "itunes:image"
                                                        Dim href = channelreader.GetAttribute("href")
                                                        ' Line breaks are stripped from addresses before
                                                        ' they are wrapped in Url.
                                                        If href IsNot Nothing Then newsubscription.ArtworkUrl = New Url(href.Replace(vbCr, "").Replace(vbLf, "").Trim)
                                                        Continue While
                                                    Case "image"
                                                        ' Reads the children of the image element. The last
                                                        ' url or href found wins over any itunes:image seen
                                                        ' earlier.
                                                        Using imageReader As Xml.XmlReader = xmlreader.ReadSubtree
                                                            While imageReader.Read
                                                                If imageReader.NodeType = Xml.XmlNodeType.Element Then
                                                                    Select Case imageReader.Name.ToLower
                                                                        Case "url", "href" : newsubscription.ArtworkUrl = New Url(imageReader.ReadString.Replace(vbCr, "").Replace(vbLf, "").Trim)
                                                                    End Select
                                                                End If
                                                            End While
                                                            imageReader.Close()
                                                        End Using
                                                        Continue While
                                                    Case "item"
                                                        ' An item also marks the feed valid when there is no
                                                        ' rss element.
                                                        validRSS = True

                                                        Dim episode As New PodcastEpisode(newsubscription)
                                                        Dim linkUrl As Url = Url.Empty
                                                        Dim validEpisodeUrl As Boolean = True

                                                        episode.Status = MediaFileStatus.Pending
                                                        episode.DateAdded = DateTime.UtcNow
                                                        episode.Duration = 0

                                                        ' An item without a parseable pubDate is dated now,
                                                        ' which sorts it as the newest.
                                                        Dim episodeDate As DateTime = DateTime.UtcNow
                                                        Using itemReader As Xml.XmlReader = xmlreader.ReadSubtree
                                                            While itemReader.Read
                                                                If itemReader.NodeType = Xml.XmlNodeType.Element Then
                                                                    Select Case itemReader.Name.ToLower
                                                                        Case "guid" : episode.Guid = itemReader.ReadString.Trim
                                                                        Case "title" : episode.Tags(TagCode.Title) = itemReader.ReadString.Trim
                                                                        Case "pubdate"
                                                                            If Not DateTimeHelper.TryParse(itemReader.ReadString.Trim(), episodeDate) Then
                                                                                episodeDate = DateTime.UtcNow
                                                                            Else
                                                                                ' Gives same-date items descending offsets so the
                                                                                ' descending sort keeps feed order. Three items with
                                                                                ' one date get +100, +99 and +98 ticks, because
                                                                                ' Count counts only the episodes already accepted.
                                                                                episodeDate = New DateTime(episodeDate.Ticks + 100 - newsubscription.Episodes.Count) ' adding a little hack here to ensure episodes with the same publication date show in the original order in the RSS feed
                                                                            End If
                                                                        Case "enclosure"
                                                                            Dim enclosureUrl = itemReader.GetAttribute("url")
                                                                            If enclosureUrl IsNot Nothing Then
                                                                                episode.Url = New Url(enclosureUrl.Replace(vbCr, "").Replace(vbLf, "").Trim)
                                                                                episode.OriginUrl = episode.Url

                                                                                ' The enclosure length is used only if an earlier
                                                                                ' media:content element did not already set the
                                                                                ' size.
                                                                                If episode.FileSizeInBytes = 0 Then
                                                                                    Dim fileSize As String = itemReader.GetAttribute("length")
                                                                                    If fileSize IsNot Nothing Then Long.TryParse(fileSize, episode.FileSizeInBytes)
                                                                                End If

                                                                                ' An enclosure that points to a picture makes the
                                                                                ' item invalid, so it is not added.
                                                                                validEpisodeUrl = Not ImagingHelper.IsPictureUrl(episode.Url)
                                                                                episode.Tags(TagCode.FileMimeType) = itemReader.GetAttribute("type")
                                                                            End If
                                                                        Case "link" : linkUrl = New Url(xmlreader.ReadString.Replace(vbCr, "").Replace(vbLf, ""))
                                                                        Case "media:content"
                                                                            Dim fileSize As String = itemReader.GetAttribute("fileSize")
                                                                            If fileSize IsNot Nothing Then Long.TryParse(fileSize, episode.FileSizeInBytes)
                                                                        Case "description", "itunes:summary", "content:encoded"
                                                                            ' Raw newlines become spaces, paragraph and break
                                                                            ' tags become newlines, and the text is then
                                                                            ' HTML-decoded. Of description, summary and content,
                                                                            ' the longest result is kept.
                                                                            Dim sb As New System.Text.StringBuilder(itemReader.ReadString())
                                                                            sb.Replace(Environment.NewLine, " ").Replace(vbLf, " ").Replace("<p>", "").Replace("</p>", Environment.NewLine).Replace("<br>", Environment.NewLine).Replace("<br/>", Environment.NewLine).Replace("<br />", Environment.NewLine)
                                                                            Dim description As String = StringHelper.DecodeHtml(sb.ToString).Trim()
                                                                            If description.Length > episode.Tags(TagCode.EpisodeDescription).Length Then episode.Tags(TagCode.EpisodeDescription) = description
                                                                        Case "itunes:author", "author" : episode.Tags(TagCode.Artist) = itemReader.ReadString.Trim
                                                                        Case "itunes:keywords", "keywords" : episode.Tags(TagCode.Keywords) = itemReader.ReadString.Trim()
                                                                        ' If parsing fails, Duration stays at the 0 set
                                                                        ' above.
                                                                        Case "itunes:duration", "duration" : Duration.TryParse(itemReader.ReadString(), episode.Duration)
                                                                    End Select
                                                                End If
                                                            End While
                                                            itemReader.Close()

                                                            ' With no enclosure, the item's link is used when it
                                                            ' points to an audio file.
                                                            If episode.Url.IsEmpty AndAlso File.IsAudioFile(linkUrl) Then
                                                                episode.Url = linkUrl
                                                                episode.OriginUrl = linkUrl
                                                                validEpisodeUrl = Not ImagingHelper.IsPictureUrl(linkUrl)
                                                            End If
                                                        End Using

                                                        If episodeDate > newsubscription.LastPublished Then newsubscription.LastPublished = episodeDate
                                                        ' A missing artist falls back to the channel author,
                                                        ' then to the channel name. Only channel values that
                                                        ' appear before the item in the XML are available at
                                                        ' this point.
                                                        If episode.Tags(TagCode.Artist).Length = 0 Then episode.Tags(TagCode.Artist) = If(Not String.IsNullOrEmpty(newsubscription.Author), newsubscription.Author, newsubscription.Name)
                                                        episode.EpisodeDate = episodeDate
                                                        ' The date tag text uses the application's
                                                        ' configured date format.
                                                        episode.Tags(TagCode.EpisodeDate) = episodeDate.ToString(Settings.EnvironmentSettings.DateTimeFormat)

                                                        ' With no guid, the episode address becomes the
                                                        ' GUID. Refresh relies on this when it matches
                                                        ' local-file episodes by title.
                                                        If String.IsNullOrEmpty(episode.Guid) Then episode.Guid = CStr(episode.Url)
                                                        ' An item is kept only if it has a non-picture Url
                                                        ' and a non-empty GUID.
                                                        If validEpisodeUrl AndAlso Not (episode.Guid Is Nothing) AndAlso episode.Guid.Length > 0 AndAlso Not episode.Url.IsEmpty Then newsubscription.Episodes.Add(episode)
                                                End Select
                                            End If
                                        End While
                                        channelreader.Close()
                                    End Using
                            End Select
                        End If
                    End While

                End Using
            End Using
            If validRSS Then subscription = newsubscription
            Return validRSS
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Points ArtworkUrl at a local JPEG named after the subscription in the image cache folder.
    ''' Any exception is swallowed, and ArtworkUrl changes only if the step that sets it was
    ''' reached.
    ''' </summary>
    Public Sub SynchroniseArtwork()
        Try
            Dim cacheUrl As Url = FileLocation.BuildUrl(ResourceCacheManager.SubscriptionImagesCachePath, FileLocation.GetLocalFilename(Name) & ".jpg")
            ' A local artwork file is switched to the cache copy when that copy exists.
            If ArtworkUrl.Scheme = UrlScheme.File AndAlso Win32.NativeIO.File.Exists(cacheUrl) Then
                If cacheUrl <> ArtworkUrl Then
                    Dispose()
                    ArtworkUrl = cacheUrl
                End If
            ElseIf ArtworkUrl.Scheme <> UrlScheme.Web Then
                Dispose()
                ArtworkUrl = Url.Empty
            Else
                ' Web artwork is downloaded, re-encoded as JPEG and saved to the cache path before
                ' ArtworkUrl is switched to it.
                ImagingHelper.Save(ImagingHelper.GetImageData(ImagingHelper.GetData(ArtworkUrl), Imaging.ImageFormat.Jpeg, Size.Empty), cacheUrl)
                Dispose()
                ArtworkUrl = cacheUrl
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the subscription name for display and lists.
    ''' </summary>
    Public NotOverridable Overrides Function ToString() As String
        Return Name
    End Function
End Class
End Namespace
