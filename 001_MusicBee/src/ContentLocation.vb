' Identifies a place in the content tree by content type, an optional Url and an optional device
' id, and maps content types to media categories. A shared constructor fills a table indexed by
' ContentType value, and MediaCategory, GetMediaCategory and GetContentType read that table in
' both directions, with unmapped slots holding the default enum value. GetTreeSection and
' GetContentTypeFromFolderType turn a location, or a numeric folder type, into a tree section or a
' content type. The = and <> operators compare all three fields.
Imports MusicBee.Media

Structure ContentLocation
    Public Type As ContentType
    Public Url As Url
    Public DeviceId As String
    Public Shared ReadOnly Empty As New ContentLocation()
    ''' <summary>
    ''' Indexed by ContentType value, so every ContentType used with it must be at most 26; slots
    ''' not set in the shared constructor keep the MediaCategory default.
    ''' </summary>
    Private Shared ReadOnly mediaCategoryMapping(26) As Media.MediaCategory

    Shared Sub New()
        mediaCategoryMapping(ContentType.Music) = Media.MediaCategory.Music
        mediaCategoryMapping(ContentType.AudioBooks) = Media.MediaCategory.AudioBook
        mediaCategoryMapping(ContentType.Video) = Media.MediaCategory.Video
        mediaCategoryMapping(ContentType.Radio) = Media.MediaCategory.Radio
        mediaCategoryMapping(ContentType.Podcast) = Media.MediaCategory.Podcast
        mediaCategoryMapping(ContentType.Bookmarks) = Media.MediaCategory.Bookmark
        mediaCategoryMapping(ContentType.Inbox) = Media.MediaCategory.Inbox
        mediaCategoryMapping(ContentType.History) = Media.MediaCategory.History
        mediaCategoryMapping(ContentType.Playlist) = Media.MediaCategory.Playlist
    End Sub

    Public Sub New(ByVal type As ContentType) 
        Me.Type = type
    End Sub
    Public Sub New(ByVal type As ContentType, ByVal contentPath As Url)
        Me.Type = type
        Me.Url = contentPath
    End Sub
    Public Sub New(ByVal type As ContentType, ByVal contentPath As Url, ByVal deviceId As String)
        Me.Type = type
        Me.Url = contentPath
        Me.DeviceId = deviceId
    End Sub

    ''' <summary>
    ''' Only Type is checked, so a location with Url or DeviceId set but Type None still counts as
    ''' empty.
    ''' </summary>
    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return Type = ContentType.None
        End Get
    End Property

    Public ReadOnly Property IsPluginStorage As Boolean
        Get
            ' AndAlso skips the storage lookup when no device id is set, so such locations are
            ' never plugin storage.
            Return DeviceId IsNot Nothing AndAlso StorageManager.GetStorageByDeviceId(Me.DeviceId).PortableDeviceType = PortableDeviceType.Plugin
        End Get
    End Property

    Public ReadOnly Property MediaCategory As Media.MediaCategory
        Get
            ' Types without a mapping return the MediaCategory default value.
            Return mediaCategoryMapping(Me.Type)
        End Get
    End Property

    Public Shared Function GetContentType(ByVal type As Media.MediaCategory) As ContentType
        ' A Nothing (zero) category is rejected first, because every unmapped slot holds that
        ' value and would otherwise match.
        If Not type = Nothing Then
            ' The table is scanned in index order, so the lowest ContentType mapped to the
            ' category is returned.
            For i As Integer = 0 To mediaCategoryMapping.Length - 1
                If mediaCategoryMapping(i) = type Then Return CType(i, ContentType)
            Next
        End If

        Return ContentType.None
    End Function

    Public Shared Function GetMediaCategory(ByVal type As ContentType) As Media.MediaCategory
        Return mediaCategoryMapping(type)
    End Function

    Public Function GetTreeSection() As TreeSection
        ' A device id takes precedence over the type, so any device location goes to Devices.
        If DeviceId IsNot Nothing Then Return TreeSection.Devices
        Select Case Type
            Case ContentType.Music, ContentType.AudioBooks, ContentType.Video, ContentType.Radio, ContentType.Podcast, ContentType.Inbox, ContentType.History
                Return TreeSection.Library
            Case ContentType.NowPlaying, ContentType.Playlist
                Return TreeSection.Playlists
            Case ContentType.UpcomingConcerts, ContentType.UpcomingReleases, ContentType.TrackSearch, ContentType.MusicExplorer
                Return TreeSection.Services
            ' Any other type, including None and ComputerFiles, lands in Computer.
            Case Else
                Return TreeSection.Computer
        End Select
    End Function

    Public Shared Function GetContentTypeFromFolderType(ByVal folderType As Integer) As ContentType
        ' Codes not listed, such as 5, 7 or anything above 25, give None.
        Select Case folderType
            Case 1
                Return ContentType.Music
            Case 2
                Return ContentType.Podcast
            Case 3
                Return ContentType.AudioBooks
            Case 4
                Return ContentType.Radio
            Case 6
                Return ContentType.Inbox
            Case 8
                Return ContentType.NowPlaying
            Case 9
                Return ContentType.Playlist
            Case 12
                Return ContentType.ComputerFiles
            Case 14
                Return ContentType.AutoDj
            Case 15
                Return ContentType.History
            Case 16
                Return ContentType.UpcomingReleases
            Case 17
                Return ContentType.UpcomingConcerts
            Case 18
                Return ContentType.Bookmarks
            Case 19
                Return ContentType.Visualiser
            Case 20
                Return ContentType.ArtistInfo
            Case 21
                Return ContentType.Video
            Case 22
                Return ContentType.SearchResults
            Case 23
                Return ContentType.TrackSearch
            Case 25
                Return ContentType.Plugin
            Case Else
                Return ContentType.None
        End Select
    End Function

    Public Shared Operator =(location1 As ContentLocation, location2 As ContentLocation) As Boolean
        ' String = on DeviceId follows Visual Basic rules, under which Nothing and an empty string
        ' compare equal.
        Return location1.Type = location2.Type AndAlso location1.Url = location2.Url AndAlso location1.DeviceId = location2.DeviceId
    End Operator

    Public Shared Operator <>(location1 As ContentLocation, location2 As ContentLocation) As Boolean
        ' Written as the exact negation of =, so the two operators always disagree.
        Return location1.Type <> location2.Type OrElse location1.Url <> location2.Url OrElse location1.DeviceId <> location2.DeviceId
    End Operator
End Structure
