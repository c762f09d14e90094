' Represents a podcast episode as a media file that also carries its subscription link, feed
' identity and download state. Constructors build an episode empty, from a subscription, or by
' wrapping an existing file. Load re-reads tags from disk or the file cache but keeps earlier
' values the file lacks. SynchroniseEpisodeDateTags keeps the EpisodeDate field, the episode-date
' tag and, for .m4a files, the year tag in step. Three fields encode download state
' (DownloadInitiated, DownloadDeleted, DownloadUrl), and Reset and Delete point the episode back
' at its OriginUrl.
Namespace Media
Friend NotInheritable Class PodcastEpisode
    Inherits MediaFile

#Region " Fields "
    Public SubscriptionId As Integer
    Public Guid As String
    Public FileType As FileCodec = FileCodec.Unknown

    Public BrandNewEpisode As Boolean = False
    Public HasBeenPlayed As Boolean = False
    Public ExistsOnWebsite As Boolean = True
    Public DoNotDelete As Boolean = False

    Public OriginPage As Url = Url.Empty
    Public OriginUrl As Url = Url.Empty
    Public EpisodeDate As Date = Nothing

    Public DownloadInitiated As Boolean = False
    Public DownloadDeleted As Boolean = False
    Public DownloadUrl As Url = Url.Empty
#End Region

#Region " Constructor "
    Public Sub New()
        Category = MediaCategory.Podcast
    End Sub

    ''' <summary>
    ''' Links the episode to the subscription and records the subscription URL both as OriginPage
    ''' and as the Origin tag; no file data is copied.
    ''' </summary>
    Public Sub New(ByVal subscription As Subscription)
        Me.SubscriptionId = subscription.SubscriptionId
        Me.OriginPage = subscription.Url
        Me(TagCode.Origin) = subscription.Url.ToString
        Category = MediaCategory.Podcast
    End Sub

    ''' <summary>
    ''' Wraps a file that is already present, so the episode starts as downloaded: DownloadUrl
    ''' equals Url while DownloadInitiated is set, and the local Url doubles as the Guid.
    ''' </summary>
    Public Sub New(ByVal subscription As Subscription, ByVal file As MediaFile)
        file.CopyTo(Me)
        Me.SubscriptionId = subscription.SubscriptionId
        Me.OriginPage = subscription.Url
        Me.Guid = Me.Url
        Me.Status = MediaFileStatus.Opened
        Me.BrandNewEpisode = True
        Me.DoNotDelete = True
        Me.DownloadUrl = Me.Url
        Me.DownloadInitiated = True
        ' EpisodeDate is still Nothing unless file.CopyTo filled it, which the override below does
        ' only when the source file is itself a PodcastEpisode.
        If Me.EpisodeDate = Nothing Then SynchroniseEpisodeDateTags()
        Category = MediaCategory.Podcast
        If Me(TagCode.EpisodeDescription).Length = 0 Then Me(TagCode.EpisodeDescription) = Me(TagCode.Comment)
        Me(TagCode.RememberPlaybackPosition) = "0"
        Me(TagCode.Origin) = subscription.Url.ToString
    End Sub

    ''' <summary>
    ''' Tag values are captured before MyBase.Load replaces them, so values from the feed survive
    ''' when the file has none; loadCached picks the FileManager cache over a fresh read from Url.
    ''' </summary>
    Public Sub Load(ByVal loadCached As Boolean)
        Dim artist As String = Me(TagCode.Artist)
        Dim title As String = Me(TagCode.Title)
        Dim album As String = Me(TagCode.Album)
        Dim episodeDescription As String = Me(TagCode.EpisodeDescription)
        Dim origin As String = Me(TagCode.Origin)

        Dim file As MediaFile
        If Not loadCached Then
            file = New MediaFile(Me.Url)
        Else
            file = FileManager.GetFile(Me.Url)
        End If

        MyBase.Load(file)

        ' Each captured value is restored only when the reloaded file lacks that tag.
        If Not Me.TagHasValue(TagCode.Artist) Then Me(TagCode.Artist) = artist
        If Not Me.TagHasValue(TagCode.Title) Then Me(TagCode.Title) = title
        If Not Me.AlbumHasValue Then Me(TagCode.Album) = album
        If Me(TagCode.Origin).Length = 0 Then Me(TagCode.Origin) = origin
        SynchroniseEpisodeDateTags()

        ' The description falls back first to the earlier description, then to the comment. The
        ' comment then mirrors the description, so if either one had text, both end up non-empty.
        If Me(TagCode.EpisodeDescription).Length = 0 Then
            If episodeDescription.Length > 0 Then
                Me(TagCode.EpisodeDescription) = episodeDescription
            Else
                Me(TagCode.EpisodeDescription) = Me(TagCode.Comment)
            End If
        End If

        If Me(TagCode.Comment).Length = 0 Then Me(TagCode.Comment) = Me(TagCode.EpisodeDescription)
        Category = MediaCategory.Podcast
    End Sub
#End Region

#Region " Properties "
    Public Overrides ReadOnly Property Alert As MediaFileAlert
        Get
            ' Flags an opened episode that is downloaded but not yet played; every other case
            ' defers to the base alert.
            If Me.Status = MediaFileStatus.Opened AndAlso NewDownloaded Then Return MediaFileAlert.DownloadNewReady
            Return MyBase.Alert
        End Get
    End Property

    Public ReadOnly Property NewDownloaded As Boolean
        Get
            Return Not HasBeenPlayed AndAlso IsDownloaded
        End Get
    End Property

    Public ReadOnly Property IsDownloadInProgress As Boolean
        Get
            ' Started and not deleted, but DownloadUrl is still empty; IsDownloaded is the same
            ' test with DownloadUrl set. After Reset both are False.
            Return DownloadInitiated AndAlso Not DownloadDeleted AndAlso DownloadUrl.IsEmpty
        End Get
    End Property

    Public ReadOnly Property IsDownloaded As Boolean
        Get
            Return DownloadInitiated AndAlso Not DownloadDeleted AndAlso Not DownloadUrl.IsEmpty
        End Get
    End Property

    Public ReadOnly Property SubscriptionPictureUrl As Url
        Get
            Dim subscription As Subscription = SubscriptionManager.GetSubscription(Me)
            If Not subscription Is Nothing Then
                Return subscription.ArtworkUrl
            Else
                Return Url.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property SubscriptionPicture As Win32.SynchronisedBitmap
        Get
            ' Any exception while building the bitmap yields Nothing, the same as a missing
            ' subscription or an empty artwork URL.
            Try
                Dim url As Url = Me.SubscriptionPictureUrl
                If Not url.IsEmpty Then Return Win32.SynchronisedBitmap.CreateFromUrl(url)
            Catch ex As Exception
            End Try
            Return Nothing
        End Get
    End Property
#End Region

#Region " Methods: Public "
    Public Overrides Function Clone() As MediaFile
        Dim file As New PodcastEpisode
        ' Base fields are copied first, then the private overload adds every podcast-specific
        ' field.
        MyBase.CopyTo(file)
        Me.CopyTo(file)
        Return file
    End Function

    Public Overrides Function CloneAs(ByVal targetUrl As Url, Optional ByVal preservePlayCounters As Boolean = False) As MediaFile
        Dim file As New PodcastEpisode
        ' Location data is excluded and then replaced by targetUrl. Play counters are cleared
        ' unless preservePlayCounters is True.
        MyBase.CopyTo(file, True)
        Me.CopyTo(file)
        file.Url = targetUrl
        If Not preservePlayCounters Then
            file.PlayCount = 0
            file.SkipCount = 0
            file.DateLastPlayed = Nothing
        End If

        file.Category = MediaCategory.Podcast
        Return file
    End Function
    ''' <summary>
    ''' Copies every podcast field, unlike the public override, which adds only EpisodeDate to the
    ''' base copy.
    ''' </summary>
    Private Overloads Sub CopyTo(ByVal episode As PodcastEpisode)
        episode.SubscriptionId = Me.SubscriptionId
        episode.Guid = Me.Guid
        episode.Category = MediaCategory.Podcast
        episode.BrandNewEpisode = Me.BrandNewEpisode
        episode.HasBeenPlayed = Me.HasBeenPlayed
        episode.ExistsOnWebsite = Me.ExistsOnWebsite
        episode.DoNotDelete = Me.DoNotDelete
        episode.OriginPage = Me.OriginPage
        episode.OriginUrl = Me.OriginUrl
        episode.EpisodeDate = Me.EpisodeDate
        episode.DownloadInitiated = Me.DownloadInitiated
        episode.DownloadDeleted = Me.DownloadDeleted
        episode.DownloadUrl = Me.DownloadUrl
    End Sub


    Public Overrides Sub CopyTo(ByVal file As MediaFile, ByVal excludeLocationData As Boolean)
        MyBase.CopyTo(file, excludeLocationData)
        If TypeOf file Is PodcastEpisode Then
            DirectCast(file, PodcastEpisode).EpisodeDate = Me.EpisodeDate
        End If
    End Sub

    ''' <summary>
    ''' Points the episode back at its OriginUrl and marks it pending. Setting DownloadDeleted with
    ''' DownloadInitiated False makes IsDownloaded and IsDownloadInProgress both False.
    ''' </summary>
    Public Sub Reset()
        Me.Url = Me.OriginUrl
        Me.Status = MediaFileStatus.Pending
        Me.Category = MediaCategory.Podcast
        Me.BrandNewEpisode = False
        Me.DownloadInitiated = False
        Me.DownloadDeleted = True
        Me.DownloadUrl = Url.Empty
        Me.DoNotDelete = False
        Me.HasBeenPlayed = False
    End Sub

    Public Sub SynchroniseEpisodeDateTags(Optional ByVal loadFromExternalFile As Boolean = False)
        ' The extension comparison ignores case, so ".M4A" also counts as m4a.
        Dim is_m4a As Boolean = String.Compare(Me.Url.FilenameExtension, ".m4a", StringComparison.OrdinalIgnoreCase) = 0

        ' When loading from an external file, a parseable year tag on an m4a file wins and
        ' overwrites the episode-date tag.
        If loadFromExternalFile Then
            Dim yearTagDate As Date
            If is_m4a AndAlso Date.TryParse(Me(TagCode.Year), yearTagDate) Then
                Me.EpisodeDate = yearTagDate
                Me(TagCode.EpisodeDate) = Me(TagCode.Year)
                Exit Sub
            End If
        End If

        Dim parsedEpisodeDate As Date
        ' Priority order: a parseable episode-date tag, then the year tag or the file's UTC
        ' creation time when the field is unset. Otherwise, if the field is set but the tag is
        ' empty, the field is formatted into the tag.
        If Date.TryParse(Me(TagCode.EpisodeDate), parsedEpisodeDate) Then
            Me.EpisodeDate = parsedEpisodeDate
            ' For m4a files the year tag mirrors the episode-date tag.
            If is_m4a Then Me(TagCode.Year) = Me(TagCode.EpisodeDate)
        ElseIf Me.EpisodeDate = Nothing Then
            ' A failed TryParse leaves the field at its default, which the creation time then
            ' overwrites.
            If Date.TryParse(Me(TagCode.Year), Me.EpisodeDate) Then
                Me(TagCode.EpisodeDate) = Me(TagCode.Year)
            Else
                Me.EpisodeDate = Win32.NativeIO.File.GetCreationTimeUtc(Me.Url)
                Me(TagCode.EpisodeDate) = Me.EpisodeDate.ToString(Settings.EnvironmentSettings.DateTimeFormat)
                If is_m4a Then Me(TagCode.Year) = Me(TagCode.EpisodeDate)
            End If
        ElseIf Me(TagCode.EpisodeDate).Length = 0 Then
            Me(TagCode.EpisodeDate) = Me.EpisodeDate.ToString(Settings.EnvironmentSettings.DateTimeFormat)
            If is_m4a Then Me(TagCode.Year) = Me(TagCode.EpisodeDate)
        End If
    End Sub

    ''' <summary>
    ''' Returns True when the episode is dropped. That happens when there is no OriginUrl, or when
    ''' the OriginUrl is a local file that no longer exists.
    ''' </summary>
    Public Function [Delete]() As Boolean
        Dim dropEpisode As Boolean = OriginUrl.IsEmpty
        If Not dropEpisode AndAlso OriginUrl.Scheme = UrlScheme.File Then
            If Not StorageManager.FileExists(OriginUrl) Then dropEpisode = True
        End If

        If Not dropEpisode Then
            ' Reverts the episode to its OriginUrl as not downloaded, clears the status alert and
            ' stores the change in the cache.
            Me.Url = Me.OriginUrl
            Me.Status = MediaFileStatus.Opened
            Me.Tags(TagCode.StatusAlert) = ""
            Me.Category = MediaCategory.Podcast
            Me.DownloadDeleted = True
            Me.DownloadInitiated = False
            FileManager.UpdateCache(Me)
        Else
            ' The episode is unlinked from its subscription and removed from the cache before it
            ' is marked NotFound.
            SubscriptionManager.UnlinkFile(Me)
            FileManager.RemoveFromCache(Me)
            Me.Status = MediaFileStatus.NotFound
        End If
        Return dropEpisode
    End Function
#End Region

End Class
End Namespace
