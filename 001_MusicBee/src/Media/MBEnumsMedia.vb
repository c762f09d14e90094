' Defines the media vocabulary: categories of files and media, codecs, tag and playlist formats,
' playback and shuffle modes, sort orders, artwork, naming functions, downloads and Auto DJ, plus
' one artwork structure and callback delegate signatures. Several enums are Flags bit sets
' combined with Or. Others fix explicit, gapped or negative numbers or give one value several
' names, so a stored number maps to a member only through these declarations. Declarations are
' split across repeated Namespace Media blocks with global enums between them, so enums outside
' those blocks are not in Media.
Namespace Media

    #Region "Media Type"
    ''' <summary>
    ''' Audio and Video are second names for Music (0) and Movie (2); Podcast is 6.
    ''' </summary>
    Friend Enum MediaType As UInteger

        Music
        Audiobook
        Movie
        MusicVideo
        Film
        TvShow

        Podcast
        Audio = Music
        Video = Movie
    End Enum
    #End Region

    #Region "Audio Files"
    Friend Enum DeviceOutputApi

        Undefined
        DirectSound
        Asio
        Wasapi
        WinampPlugin
        Upnp

    End Enum

    Friend Enum BitFormat

        [Default]
        Bits16
        Bits24
        Bits32

    End Enum

    Friend Enum IdType As Byte

        ''' <summary>
        ''' Min can name ArtistId before its declaration, so Min is 21 and Max is 27. The range Min
        ''' to Max covers the seven members from ArtistId to TrackLink, and a byte outside it is not
        ''' an IdType.
        ''' </summary>
        Min = ArtistId
        ArtistId = 21
        AlbumArtistId
        TrackId
        AlbumId
        ArtistLink
        AlbumLink
        TrackLink
        Max = TrackLink

    End Enum

    Friend Enum BitrateType As Byte

        Unknown
        Constant
        Variable
        Average
        Lossless

        ' Other names the callers use.
        None = Unknown
        ''' <summary>
        ''' The short names reuse the values of Constant 1, Variable 2 and Average 3, so a stored
        ''' value reads back under either name.
        ''' </summary>
        Cbr = Constant
        Vbr = Variable
        Avg = Average
    End Enum

    ''' <summary>
    ''' Each format is one bit, so a file carrying two kinds of tag combines them: Id3 Or Ape is
    ''' &amp;H3.
    ''' </summary>
    <Flags()>
    Friend Enum FileTagFormats
        None = &H0
        Id3 = &H1
        Ape = &H2
        VorbisComment = &H4
        Mpeg4 = &H8
        Wma = &H10
        Wave = &H20
        Aiff = &H40
    End Enum
    #End Region

    #Region "Audio Playback"
    ''' <summary>
    ''' The explicit numbers fill every value from Unknown 0 to NotInList 14 exactly once, so
    ''' NotInList is the highest and no value repeats.
    ''' </summary>
    Friend Enum PlaylistFormat

        Unknown
        M3u
        M3uAscii = 8
        M3u8 = 13
        M3uExtended = 11
        Xspf = 2
        Asx = 3
        Wpl = 4
        Pls = 5
        NativeDevice = 6
        Smart = 7
        AsxFile = 9
        Radio = 10
        Mbp = 12

        NotInList = 14
    End Enum

    Friend Enum PlaybackStartupMode

        None
        ResumePlayback
        ResumePosition

    End Enum

    Friend Enum CueSheetType
        None
        Embedded
        External
        Auto
        Chapter
        ''' <summary>
        ''' LastValidType equals Chapter (4), the highest member, so a check against it bounds a
        ''' stored value.
        ''' </summary>
        LastValidType = Chapter
    End Enum

    Friend Enum CueSheetTrackType As Byte
        Audio
        Data
    End Enum

    Friend Enum ListResetAction

        ''' <summary>
        ''' None is -1, so ClearListAndPlayAll is 0 and the following members run to 3.
        ''' </summary>
        None = -1
        ClearListAndPlayAll
        ClearListAndPlaySelected
        QueueSelectedNextPlayNow
        ClearListAndPlayAlbum

    End Enum

    Friend Enum PlayAction
        ''' <summary>
        ''' None is -1 here too, and PlayNow takes 0, which is also the default of an unassigned
        ''' field.
        ''' </summary>
        None = -1
        PlayNow
        QueueNext
        QueueLast
        Close
    End Enum

    Friend Delegate Sub MusicPlayerErrorHandler(file As MediaFile)
    #End Region

    #Region "Field Operations"
    ''' <summary>
    ''' Bits 1, 2, 8, 16 and 32 are used and &amp;H4 is not; FilterSearch Or Display is 9.
    ''' </summary>
    <Flags()>
    Friend Enum FieldOperations
        None = 0
        FilterSearch = 1
        TextSearch = 2
        Display = 8
        Update = 16
        FilterBrowse = 32
    End Enum
    #End Region

    #Region "Sort Order"
    Friend Enum DefinedSortOrder
        None
        ArtistAlbum
        GenreArtistAlbum
        YearArtistAlbum
        YearAlbum
        Album
        Custom1
        Custom2
        Custom3
        Custom4
        Rank
        Artist
        Custom5
        Title
        Custom6
        Custom7
        Custom8
        ArtistYearAlbum
        Random
        ' Other names the callers use for the presets above.
        AlbumDateDescending = Album
        AlbumArtistAlbum = ArtistAlbum
        Genre_AlbumArtist_Album = GenreArtistAlbum
        ArtistDateAlbum = Artist
        AlbumDate_Year = YearAlbum
        AlbumDate = YearArtistAlbum
        Date_AlbumArtist = ArtistYearAlbum
        'keep in this order
        Ascending = &H0
        Descending = &H80
    End Enum

    Friend Delegate Function CompareDelegate(file As MediaFile) As Boolean
    Friend Delegate Function MediaFileComparerDelegate(file1 As MediaFile, file2 As MediaFile, sortingField As TagCode) As Integer
    #End Region

    #Region "Artist Role"
    ''' <summary>
    ''' Remixer is 4 and None is 3, so the numbers do not follow declaration order.
    ''' </summary>
    Friend Enum ArtistRole As Byte
        Artist
        Guest
        Performer
        Remixer = 4
        None = 3
    End Enum
    #End Region

    #Region "LastFm"
    Friend Enum LastFmRating
        Love
        Ban
        Skip
    End Enum
    #End Region

    #Region "Metadata Update"
    Friend Enum FileNoUpdateReason
        SourceFileIsOnDevice
        UnableToCopyFromSource
        TargetFileIsDuplicate
        ''' <summary>
        ''' FileIsIdentical and TargetFileIsDuplicate are the same value, 2.
        ''' </summary>
        FileIsIdentical = TargetFileIsDuplicate
    End Enum
    #End Region

    #Region "Episode Management"

    Friend Enum FileMonitorTarget

        None
        Library
        Inbox
        NowPlaying

    End Enum

    #End Region

    #Region "Monitoring"
    <Flags()>
    Friend Enum FileSources

        None = &H0
        MusicLibrary = &H1
        Podcasts = &H2
        Inbox = &H4
        Folder = &H8
        Playlist = &H10
        AudioBooks = &H20
        Video = &H40

    End Enum
    #End Region

    #Region "Drives"
    <Flags()> Friend Enum DriveCategories

        FixedDrives = &H1
        RemovableDrives = &H2
        ''' <summary>
        ''' All (&amp;H3) is FixedDrives Or RemovableDrives; ExcludeShellLibrary is a separate bit,
        ''' so All Or ExcludeShellLibrary is &amp;HB.
        ''' </summary>
        All = &H3
        ExcludeShellLibrary = &H8

    End Enum

    Friend Enum FolderIcon

        Computer
        Storage
        Folder
        Music
        Downloads
        NetworkDrive

    End Enum

    ''' <summary>
    ''' The numbers are set by hand and are not bits: Folder 1, RootFolder 2, SubFolder 3, Drive 4,
    ''' ShellLibrary 11.
    ''' </summary>
    Friend Enum FolderType As Byte
        RootFolder = &H2
        ShellLibrary = &HB
        SubFolder = &H3
        Folder = &H1
        Drive = &H4
    End Enum

    Friend Enum CdFormat
        [None]
        Udf
        Cfds
    End Enum
    #End Region

    #Region "Media File"
    ''' <summary>
    ''' The implicit members run None 0 to Psp 12; every name after the comment reuses one of those
    ''' values, for example Undefined and Unknown are 0 and WebRadio is 6.
    ''' </summary>
    Friend Enum MediaCategory As Byte


        None
        Music
        Inbox
        Podcast
        AudioBook
        Video
        Radio
        Playlist
        Bookmark
        History
        File

        Ipod
        Psp
        ' Other names the callers use.
        Undefined = None
        Unknown = None
        Audio = Music
        MusicLibrary = Music
        Podcasts = Podcast
        PodcastLibrary = Podcast
        Audiobooks = AudioBook
        AudioBookLibrary = AudioBook
        VideoLibrary = Video
        WebRadio = Radio
    End Enum

    ''' <summary>
    ''' Pending 0 and Opened 1 are followed by NotFound at 4, so 2 and 3 lie below MaximumValue (8)
    ''' yet match no member.
    ''' </summary>
    Friend Enum MediaFileStatus As Byte

        Pending
        Opened
        [NotFound] = &H4
        InvalidFormat
        NotAccessible
        InvalidValue

        Unknown = Pending
        ''' <summary>
        ''' One past the highest status; a stored status from here on is not valid.
        ''' </summary>
        MaximumValue = 8
    End Enum

    Friend Enum MediaFileAlert As Byte

        None
        Information
        Downloading
        DownloadNewReady
        WebIndicator
        SoundCloudIndicator

    End Enum

    Friend Enum DeleteOption
        ''' <summary>
        ''' Cancel is -1, so LinkOnly is 0, the default of an unassigned field.
        ''' </summary>
        Cancel = -1
        LinkOnly
        LinkAndComputer
    End Enum

    Friend Delegate Sub FileContinuatonHandler(files As List(Of MediaFile))
    #End Region

    #Region "Artwork"
    ''' <summary>
    ''' Values are Unknown 0, AlbumCover 3 up to VideoScreenCapture 16, then Illustration 18 to
    ''' PublisherLogotype 20, so 1, 2 and 17 have no member. Members without a Description attribute
    ''' carry no description text. Because several names share 3 and 0, Enum.GetName may return any
    ''' of them for that value.
    ''' </summary>
    Friend Enum PictureCategory As Byte

        <ComponentModel.Description("")>
        Unknown = 0
        <ComponentModel.Description("Album Cover")>
        AlbumCover = 3
        <ComponentModel.Description("Album Cover (back)")>
        AlbumBackCover
        <ComponentModel.Description("Leaflet Page")>
        LeafletPage
        <ComponentModel.Description("Media Label")>
        MediaLabel
        <ComponentModel.Description("Lead Artist")>
        LeadArtist
        Artist
        Conductor
        Band
        Composer
        Lyricist
        <ComponentModel.Description("Recording Location")>
        RecordingLocation
        <ComponentModel.Description("During Recording")>
        DuringRecording
        <ComponentModel.Description("During Performance")>
        DuringPerformance
        <ComponentModel.Description("Video Screen Capture")>
        VideoScreenCapture
        Illustration = 18
        <ComponentModel.Description("Band Logotype")>
        BandLogotype
        <ComponentModel.Description("Publisher Logotype")>
        PublisherLogotype

        ' Other names the callers use; they carry the description of the member they stand for.
        <ComponentModel.Description("Album Cover")>
        FrontCover = AlbumCover
        <ComponentModel.Description("Album Cover")>
        CoverFront = AlbumCover
        <ComponentModel.Description("Album Cover")>
        Artwork = AlbumCover
        <ComponentModel.Description("")>
        Normal = Unknown
        <ComponentModel.Description("")>
        Special = Unknown
    End Enum

    ''' <summary>
    ''' Each location is a separate bit, so a picture found embedded and as a folder thumbnail is
    ''' EmbedInFile Or FolderThumb, &amp;H9.
    ''' </summary>
    <Flags()> Friend Enum PictureLocations As Byte

        None = &H0
        EmbedInFile = &H1
        LinkToOrganisedCopy = &H2
        LinkToSource = &H4
        FolderThumb = &H8
        PossibleEmbeddedInFile = &H10

    End Enum

    Friend Structure ArtworkLink
        Dim SourceUrl As Url
        Dim ThumbUrl As Url
        ''' <summary>
        ''' A new ArtworkLink has Size Empty, both dimensions 0.
        ''' </summary>
        Dim Size As System.Drawing.Size
    End Structure

    Friend Delegate Sub ArtworkNotificationDelegate(file As MediaFile, image As Win32.SynchronisedBitmap, downloadedFromWeb As Boolean)
    Friend Delegate Sub ArtistPictureCompletedDelegate(image As Win32.SynchronisedBitmap)
    Friend Delegate Sub ArtistPictureStartSearchDelegate(searchInitiated As Boolean)
    #End Region

    #Region "Lyrics"
    Friend Delegate Sub LyricsNotificationDelegate(file As MediaFile, lyricsInfo As LyricsInformation, downloadedFromWeb As Boolean)
    #End Region

    #Region "Filters"
    ''' <summary>
    ''' Members are numbered implicitly from Unknown -1, so inserting one shifts every later value:
    ''' a member added after Mp3 would move Aac from 2 to 3.
    ''' </summary>
    Friend Enum FileCodec               'keep in this order
        Unknown = -1
        Generic
        Mp3
        Aac
        Flac
        Ogg
        WavPack
        Wma
        Tak
        Mpc
        Wave
        Asx
        Alac
        Aiff
        Pcm
        Video
        Opus
        Spx
        Dsd
        AacNoContainer
    End Enum

    Friend Enum FileCodecProfile
        Standard
        WmaProfessional
    End Enum

    Friend Enum FileEncodingCategory
        [None]
        SmallSize
        Portable
        HighQuality
        Archiving
        Custom
    End Enum



    Friend Enum ChannelMode As Byte

        ''' <summary>
        ''' From Mono through Eight the value equals the channel count: Mono 1, Stereo 2, Three 3,
        ''' up to Eight 8. JointStereo 9 and Dual 10 sit above them, and Joint is a second name for
        ''' 9.
        ''' </summary>
        Unknown
        Mono
        Stereo = 2
        JointStereo = 9
        Dual = 10
        Three = 3
        Four
        Five
        Six
        Seven
        Eight
        Joint = JointStereo
    End Enum

    Friend Enum GainType
        Track
        Album
        All
        ''' <summary>
        ''' Smart and Both are second names for All (2).
        ''' </summary>
        Smart = All
        Both = All
    End Enum

    Friend Enum HdCdStatus

        ''' <summary>
        ''' Only NotDetected is negative, so a value of 0 or more means HDCD was detected.
        ''' </summary>
        NotDetected = -1
        DetectedNoPeakExtend = 0
        DetectedPeakExtend

    End Enum
    #End Region

    #Region "Online Services"

    Friend Enum DownloadTargetContentType As Integer

        Inbox
        Library
        Podcasts
        Folder

    End Enum

    Friend Enum DownloadSaveTo

        None
        Library
        Inbox
        LastFolder
        OrganisedFolder

    End Enum

    Friend Enum DownloadCategory

        WebDownload
        Subscription

        File
    End Enum
    #End Region

    #Region "Online Video"
    Friend Enum MovieIdType

        ImdbCode
        MovieId

    End Enum
    #End Region

    #Region "Naming Functions"

    ''' <summary>
    ''' Brackets let keywords such as If, Date, And and Or serve as member names. Numbering is
    ''' implicit from None 0 to Plugin 26, so the order sets each code.
    ''' </summary>
    Friend Enum NamingFunctionCode As Byte
        None
        [If]
        IsNull
        Left
        Pad
        Mid
        Group
        [Sort]
        First
        Right
        [Date]
        [And]
        [Or]
        Trim
        Length
        Replace
        Split
        Contains
        IsMatch
        RSplit
        Upper
        Lower
        RomanNumerals
        RxReplace
        RxSplit
        RemoveSortWords
        Plugin
    End Enum

    ''' <summary>
    ''' Every member except FormatFill (0) is negative: FormatNoFill follows Raw and so takes -1,
    ''' FormatEscapeData is -3 and None is -4.
    ''' </summary>
    Friend Enum NamingFieldFormat As Integer

        Raw = -2
        FormatNoFill
        FormatFill
        FormatEscapeData = -3

        None = -4
    End Enum
    #End Region

End Namespace

#Region "Playing"
Friend Enum RepeatMode
    None
    All
    One
End Enum

Friend Enum ShuffleMode

    ''' <summary>
    ''' None is -1 and RecentAdded is 6, so 5 matches no member.
    ''' </summary>
    None = -1
    [Default]
    Random
    HigherRating
    SameArtist
    DifferentArtist
    RecentAdded = 6

End Enum

Friend Enum ShuffleByMode
    Track
    Album
    Artist
End Enum

Friend Enum ReplayGainMode

    Off
    Track
    Album
    Smart

End Enum
#End Region

#Region "Volume"
Friend Enum VolumeAdjustmentMode

    None
    Undo
    CalculateOnly
    SetTrack
    SetAlbum

End Enum
#End Region

Namespace Media

    #Region "Play Order"
    Friend Enum PlayState

        ''' <summary>
        ''' The numbers are fixed and not bits: Playing 3, Paused 6, Stopped 7,
        ''' StoppedTrackFollowing 8.
        ''' </summary>
        Undefined = 0
        Playing = &H3
        Paused = &H6
        Stopped = &H7
        StoppedTrackFollowing = &H8

    End Enum
    #End Region

    #Region "Library"
    Friend Enum LibraryInitialiseStatus
        Normal
        LibraryRecovered
        RestoredFromBackup = LibraryRecovered
    End Enum
    #End Region

End Namespace

#Region "Shutdown"
Friend Enum ShutdownMode
    StopPlayback = -1
    Sleep
    TurnOffComputer
    ExitApplication
End Enum

Friend Enum ShutdownTrigger
    EndOfPlaylist
    ElapsedDuration
    EndOfTrack
End Enum
#End Region

#Region "Sync"
Friend Enum PluginSynchronisationCategory As Integer
    Music
    Audiobook
    Podcast
    Video
    ''' <summary>
    ''' Playlist is 10, so 4 to 9 have no member.
    ''' </summary>
    Playlist = 10
End Enum
#End Region

Namespace Media

    #Region "Audio Playback"
    Friend Enum CdMediaStatusChangeType
        CdInserted
        CdRemoved
    End Enum
    #End Region

End Namespace

#Region "Online"
Friend Enum UrlScheme
    Unknown
    File
    Web
End Enum
#End Region

Namespace Media

    #Region "DSP"
    Friend Enum DspCategory

        None
        StereoEnhancer
        DownmixMono
        HdCd
        WinAmp
        Plugin
        Tempo
        SkipSilence

    End Enum
    #End Region

End Namespace

#Region "Platforms"
Friend Enum VisualiserMode
    Off = -1
    Normal
    Fullscreen
    Desktop
    Panel
End Enum
#End Region

Namespace Media

    #Region "AutoDj"
    Friend Enum AutoDjStopReason
        UserInitiated
        [Error]
        SourceListExhausted
        AutoShutdown
    End Enum

    Friend Enum AutoDjTrackDiscoveryMode
        TagRadioStation
        ArtistStation
    End Enum

    Friend Enum AutoDjSimilarityDriftMode
        RestrictToCurrentTrack
        UseLastPlayedTrack
    End Enum
      
    ''' <summary>
    ''' There is no member for 0 or 1; both sources together are 6.
    ''' </summary>
    <Flags()> Friend Enum AutoDjTrackDiscoverySource
        Jamendo = 2
        SoundCloud = 4
    End Enum

    Friend Enum AutoDjSimilarityType
        None = -1
        Artist
        Track
    End Enum

    Friend Delegate Sub AutoDjAddFileHandler(file As MediaFile)
    Friend Delegate Sub AutoDjCompletedHandler(aborted As Boolean, trackCount As Integer, ex As Exception)

    #End Region

    #Region "AccurateRip"
    Friend Enum AccurateRipMatchStatus
        [Unknown]
        Accurate
        [Partial]
        NoMatch
        NoResults
    End Enum
    #End Region

End Namespace
