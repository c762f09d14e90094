' Extends MediaFile with podcast episode state: a feed id, a local file path, load and cache
' flags, feed and redirect locations and a published date. Constructors build an entry empty, from
' a feed, or from a feed plus an existing file. FillTags and ResolveDate keep tags and
' PublishedDate consistent after loading. Clone, CloneForPlayback and the copy override carry the
' added fields across, and most state changes set Category back to Podcast.
Imports MusicBee.Media

Friend NotInheritable Class PlaylistEntry
    Inherits MediaFile

    Public TrackNumber As Integer
    Public FilePath As String
    Public StreamFormat As AudioFormat = AudioFormat.Unknown
    Public IsLoaded As Boolean = False
    Public IsDeferred As Boolean = False
    Public IsNew As Boolean = True
    Public IsCached As Boolean = False
    Public OriginalLocation As FilePath2 = FilePath2.Empty
    Public RedirectLocation As FilePath2 = FilePath2.Empty
    Public PublishedDate As Date = Date.MinValue
    ''' <summary>
    ''' HasDate, IsInvalidated and DateSource combine in HasResolvedDate and IsUnresolved. Both need
    ''' HasDate set and IsInvalidated clear, and they differ only on whether DateSource is empty.
    ''' </summary>
    Public HasDate As Boolean = False
    Public IsInvalidated As Boolean = False
    Public DateSource As FilePath2 = FilePath2.Empty

    ''' <summary>
    ''' Only Category is set here, so PublishedDate starts at Date.MinValue.
    ''' </summary>
    Public Sub New()
        Category = MediaKind.Podcast
    End Sub

    Public Sub New(ByVal feed As PodcastFeed)
        TrackNumber = feed.InstanceId
        OriginalLocation = feed.FeedUrl
        SetTagValue(TagCode.Origin, feed.FeedUrl.ToString())
        Category = MediaKind.Podcast
    End Sub

    ''' <summary>
    ''' The existing file is copied in first, so the lines after it override what the copy set. The
    ''' entry is treated as loaded and cached, with DateSource pointing at its own path.
    ''' </summary>
    Public Sub New(ByVal feed As PodcastFeed, ByVal source As MediaFile)
        source.__n9c99d82d6f764ad1bf2982d5(Me)
        TrackNumber = feed.InstanceId
        OriginalLocation = feed.FeedUrl
        FilePath = CStr(Path)
        LoadState = LoadState.Opened
        IsLoaded = True
        IsCached = True
        DateSource = Path
        HasDate = True
        ' ResolveDate runs only when the copy left no published date.
        If PublishedDate = Date.MinValue Then
            ResolveDate(False)
        End If
        Category = MediaKind.Podcast
        If Not HasTagValue(TagCode.EpisodeDescription) Then
            SetTagValue(TagCode.EpisodeDescription, GetTagValue(TagCode.Comment))
        End If
        ' RememberPlaybackPosition is reset to "0" and Origin is set to the feed URL, whatever the
        ' source held.
        SetTagValue(TagCode.RememberPlaybackPosition, "0")
        SetTagValue(TagCode.Origin, feed.FeedUrl.ToString())
    End Sub

    ''' <summary>
    ''' Reloads tags from a new MediaFile for Path, or the library's track when fromLibrary is True,
    ''' through aefd. It then refills Artist, Title, Album and Origin from values captured
    ''' beforehand wherever they are now missing.
    ''' </summary>
    Public Sub FillTags(ByVal fromLibrary As Boolean)
        Dim description As String
        Dim sourceFile As MediaFile
        Dim artist As String = GetTagValue(TagCode.Artist)
        Dim title As String = GetTagValue(TagCode.Title)
        Dim album As String = GetTagValue(TagCode.Album)
        description = GetTagValue(TagCode.EpisodeDescription)
        Dim origin As String = GetTagValue(TagCode.Origin)
        If Not fromLibrary Then
            sourceFile = New MediaFile(Path)
        Else
            sourceFile = TrackLibrary.GetTrack(Path)
        End If
        aefd(sourceFile)
        If Not HasTagValue(TagCode.Artist) Then
            SetTagValue(TagCode.Artist, artist)
        End If
        If Not HasTagValue(TagCode.Title) Then
            SetTagValue(TagCode.Title, title)
        End If
        If Not HasAlbum() Then
            SetTagValue(TagCode.Album, album)
        End If
        If Not HasTagValue(TagCode.Origin) Then
            SetTagValue(TagCode.Origin, origin)
        End If
        ResolveDate(False)
        ' Description falls back to the captured value, then to Comment. Comment is then filled
        ' from the description, so each ends up set when either one was.
        If Not HasTagValue(TagCode.EpisodeDescription) Then
            If description.Length > 0 Then
                SetTagValue(TagCode.EpisodeDescription, description)
            Else
                SetTagValue(TagCode.EpisodeDescription, GetTagValue(TagCode.Comment))
            End If
        End If
        If Not HasTagValue(TagCode.Comment) Then
            SetTagValue(TagCode.Comment, GetTagValue(TagCode.EpisodeDescription))
        End If
        Category = MediaKind.Podcast
    End Sub

    ''' <summary>
    ''' Reports Downloading when the entry is Opened and IsReadyToLoad holds; otherwise it uses the
    ''' base status.
    ''' </summary>
    Public Overrides Function GetPlaybackStatus() As PlaybackState
        Dim status As PlaybackState
        If LoadState = LoadState.Opened AndAlso IsReadyToLoad() Then
            status = PlaybackState.Downloading
        Else
            status = MyBase.GetPlaybackStatus()
        End If
        Return status
    End Function

    ''' <summary>
    ''' True only when the entry is not deferred and IsUnresolved holds.
    ''' </summary>
    Public Function IsReadyToLoad() As Boolean
        Return Not IsDeferred AndAlso IsUnresolved()
    End Function

    Public Function HasResolvedDate() As Boolean
        Return HasDate AndAlso Not IsInvalidated AndAlso DateSource.IsEmpty()
    End Function

    Public Function IsUnresolved() As Boolean
        Return HasDate AndAlso Not IsInvalidated AndAlso Not DateSource.IsEmpty()
    End Function

    ''' <summary>
    ''' Returns the owning feed's ImageUrl, or Empty when no feed is found for this episode.
    ''' </summary>
    Public Function GetAssignedDate() As FilePath2
        Dim imageUrl As FilePath2
        Dim feed As PodcastFeed = SubscriptionManager.FindByEpisode(Me)
        If feed IsNot Nothing Then
            imageUrl = feed.ImageUrl
        Else
            imageUrl = FilePath2.Empty
        End If
        Return imageUrl
    End Function

    ''' <summary>
    ''' Loads the feed image through ImageCodec.ykn. An empty URL or any exception yields Nothing.
    ''' </summary>
    Public Function TryGetDate() As FileServices.ImageCodec
        Try
            Dim imageUrl As FilePath2 = GetAssignedDate()
            If Not imageUrl.IsEmpty() Then
                Return FileServices.ImageCodec.ykn(imageUrl)
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Public Overrides Function Clone() As MediaFile
        ' Base data goes through the one-argument copy call, then the fields this class adds are
        ' copied.
        Dim copy As New PlaylistEntry()
        MyBase.__n9c99d82d6f764ad1bf2982d5(copy)
        CopyFieldsTo(copy)
        Return copy
    End Function

    ''' <summary>
    ''' Passes True to the base copy and swaps in newPath. Unless keepStatistics is set, it clears
    ''' aedr, SkipCount and aeds.
    ''' </summary>
    Public Overrides Function CloneForPlayback(ByVal newPath As FilePath2, Optional ByVal keepStatistics As Boolean = False) As MediaFile
        Dim copy As New PlaylistEntry()
        MyBase.__n9c99d82d6f764ad1bf2982d5(copy, True)
        CopyFieldsTo(copy)
        copy.Path = newPath
        If Not keepStatistics Then
            copy.aedr = 0
            copy.SkipCount = 0
            copy.aeds = Date.MinValue
        End If
        copy.Category = MediaKind.Podcast
        Return copy
    End Function

    ''' <summary>
    ''' Category is forced to Podcast rather than copied.
    ''' </summary>
    Private Sub CopyFieldsTo(ByVal target As PlaylistEntry)
        target.TrackNumber = TrackNumber
        target.FilePath = FilePath
        target.Category = MediaKind.Podcast
        target.IsLoaded = IsLoaded
        target.IsDeferred = IsDeferred
        target.IsNew = IsNew
        target.IsCached = IsCached
        target.OriginalLocation = OriginalLocation
        target.RedirectLocation = RedirectLocation
        target.PublishedDate = PublishedDate
        target.HasDate = HasDate
        target.IsInvalidated = IsInvalidated
        target.DateSource = DateSource
    End Sub

    ''' <summary>
    ''' Adds PublishedDate to the base copy only when the target is also a PlaylistEntry.
    ''' </summary>
    Public Overrides Sub __n9c99d82d6f764ad1bf2982d5(ByVal target As MediaFile, ByVal keepStatistics As Boolean)
        MyBase.__n9c99d82d6f764ad1bf2982d5(target, keepStatistics)
        If TypeOf target Is PlaylistEntry Then
            DirectCast(target, PlaylistEntry).PublishedDate = PublishedDate
        End If
    End Sub

    ''' <summary>
    ''' Chooses PublishedDate in priority order and writes it back to tags, keeping EpisodeDate and
    ''' Year equal for .m4a files. With preferYear, a parseable Year on an .m4a wins. Otherwise a
    ''' parseable EpisodeDate wins. Failing that, while no date is set, Year is tried and then
    ''' FileService.ypy for the path, formatted with AppEnvironment.adiw.
    ''' </summary>
    Public Sub ResolveDate(ByVal preferYear As Boolean)
        Dim isM4a As Boolean = String.Compare(Path.GetExtension(), ".m4a", StringComparison.OrdinalIgnoreCase) = 0
        Dim parsedDate As Date
        If preferYear Then
            If isM4a AndAlso Date.TryParse(GetTagValue(TagCode.Year), parsedDate) Then
                PublishedDate = parsedDate
                SetTagValue(TagCode.EpisodeDate, GetTagValue(TagCode.Year))
                Return
            End If
        End If
        If Date.TryParse(GetTagValue(TagCode.EpisodeDate), parsedDate) Then
            PublishedDate = parsedDate
            If isM4a Then
                SetTagValue(TagCode.Year, GetTagValue(TagCode.EpisodeDate))
                Return
            End If
        ElseIf PublishedDate = Date.MinValue Then
            ' TryParse writes straight into PublishedDate; on failure it leaves Date.MinValue,
            ' which the field already held in this branch.
            If Date.TryParse(GetTagValue(TagCode.Year), PublishedDate) Then
                SetTagValue(TagCode.EpisodeDate, GetTagValue(TagCode.Year))
                Return
            End If
            PublishedDate = FileServices.FileServices.FileService.ypy(Path)
            SetTagValue(TagCode.EpisodeDate, PublishedDate.ToString(AppEnvironment.adiw))
            If isM4a Then
                SetTagValue(TagCode.Year, GetTagValue(TagCode.EpisodeDate))
                Return
            End If
        ElseIf Not HasTagValue(TagCode.EpisodeDate) Then
            SetTagValue(TagCode.EpisodeDate, PublishedDate.ToString(AppEnvironment.adiw))
            If isM4a Then
                SetTagValue(TagCode.Year, GetTagValue(TagCode.EpisodeDate))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True when the redirect cannot be used: a rooted RedirectLocation that fails
    ''' DeviceRegistry.IsDirectory, or an empty one. On success the old path is disconnected, and
    ''' the entry moves to the new location with alert and date state cleared, then is saved. On
    ''' failure the episode is removed from subscriptions and the library and marked NotFound.
    ''' </summary>
    Public Function TryRedirect() As Boolean
        Dim failed As Boolean
        If RedirectLocation.IsRooted() AndAlso Not DeviceRegistry.IsDirectory(RedirectLocation) Then
            failed = True
        Else
            failed = RedirectLocation.IsEmpty()
        End If
        If Not failed Then
            TrackLibrary.DisconnectTrack(Path)
            Path = RedirectLocation
            LoadState = LoadState.Opened
            SetTagValue(TagCode.StatusAlert, "")
            Category = MediaKind.Podcast
            IsInvalidated = True
            HasDate = False
            TrackLibrary.SaveMetadata(Me)
        Else
            SubscriptionManager.RemoveEpisodes(Me)
            TrackLibrary.DisconnectTrack(Me)
            LoadState = LoadState.NotFound
        End If
        Return failed
    End Function

    ''' <summary>
    ''' Clears load, cache, defer and date state. With HasDate False, both IsUnresolved and
    ''' HasResolvedDate return False until the flags are set again.
    ''' </summary>
    Public Sub MarkPending()
        LoadState = LoadState.Pending
        Category = MediaKind.Podcast
        IsLoaded = False
        HasDate = False
        IsInvalidated = True
        DateSource = FilePath2.Empty
        IsCached = False
        IsDeferred = False
    End Sub

End Class
