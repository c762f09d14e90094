Namespace Net
  ''' <summary>
  ''' The caller-supplied object comes back untyped as callerParameters, so a handler must cast it
  ''' to whatever type the caller passed.
  ''' </summary>
  Delegate Sub ProgressChangeDelegate(ByVal percentComplete As Double, ByVal callerParameters As Object)
End Namespace

Namespace Media
  Delegate Sub ProcessCachedFileHandler(ByVal files As IEnumerable(Of MediaFile))

  Delegate Sub ReplayGainAnalyseHandler(ByVal file As MediaFile)

  Delegate Sub SplitVirtualFileDelegate(ByVal fileUrl As Url)

  ''' <summary>
  ''' The values run from 0 (None) to 11 (RenameFile) in declaration order, so reordering or
  ''' inserting members changes any number already stored.
  ''' </summary>
  Enum ReorganisationActions As Byte
    None
    MoveToMusic
    MoveToVideo
    MoveToPodcasts
    MoveToAudiobooks
    MoveToInbox
    MoveToFolder
    AddPlaylist
    Rescan
    UpdateRatingOnly
    MoveToOrganisedFolder
    RenameFile
  End Enum

  ''' <summary>
  ''' Each member is a separate bit, so issues combine: MissingTag Or LongFilename = 4 + 64 = 68.
  ''' NotReorganised = 128 uses the last free bit of the Byte.
  ''' </summary>
  <Flags()> Enum ReorganisationIssues As Byte
    None = 0
    NotLocated = 1
    WebFile = 2
    MissingTag = 4
    Duplicate = 8
    NoTemplate = 16
    EmptyTemplate = 32
    LongFilename = 64
    NotReorganised = 128
  End Enum

  ''' <summary>
  ''' With None at -1, Video becomes 0, so an unassigned VideoKind holds Video rather than None.
  ''' </summary>
  Enum VideoKind
    None = -1
    Video
    MusicVideo
    Film
    TVShow
  End Enum

  <Flags()> Enum TagFormat As Byte
    None = 0
    Id3v1 = 1
    Id3V2 = 2
    ''' <summary>
    ''' Id3V2 and Id3v22 are both 2, so a stored 2 matches either name.
    ''' </summary>
    Id3v22 = 2
    Id3v23 = 3
    Id3V24 = 4
    Wma = 10
    Wave = 11
    Aiff = 12
    Ape2 = 100
    VorbisComments = 200
    MpegAlac = 110
    MpegAac = 111
  End Enum

  ''' <summary>
  ''' The bits combine, so Copy Or Encode = 2 + 64 = 66. SetVolume = 128 fills the Byte's top bit.
  ''' </summary>
  <Flags()> Enum SynchronisationActions As Byte
    None = 0
    IgnoreDuplicate = 1
    Copy = 2
    RenameTarget = 4
    UpdateTarget = 8
    UpdateSource = 16
    Delete = 32
    Encode = 64
    SetVolume = 128
  End Enum

  ''' <summary>
  ''' Members without a value continue from the previous number. For example, Google is 9, LyrDb 17,
  ''' YouTube 31, BeatPort 37 and Local 58. The Description attribute gives display text where the
  ''' member name differs from it.
  ''' </summary>
  Enum WebHost
    None
    <ComponentModel.Description("Last.fm")> LastFm
    Wikipedia
    CoverArtArchive
    FreeDb
    Discogs = 8
    Google
    <ComponentModel.Description("Google News")> GoogleNews
    <ComponentModel.Description("Hype Machine")> HypeMachine
    LrcDb = 16
    <ComponentModel.Description("LRYDB")> LyrDb
    ChartLyrics = 19
    GoogleArtwork
    Facebook = 27
    WikipediaEnglish = 30
    YouTube
    LoloLyrics = 33
    Plugin
    MusicBrainz = 36
    BeatPort
    Flickr
    FanArt
    TheMovieDb = 41
    LyricWiki
    GraceNote
    ItunesArtwork
    Custom1
    ''' <summary>
    ''' Custom1 is 45, so Custom1 through Custom10 span 45 to 54, and the values 46 to 53 have no
    ''' names.
    ''' </summary>
    Custom10 = 54
    MusicDns
    MiniLyrics
    Songfacts
    Local
    PluginBase = 1000
  End Enum

  ''' <summary>
  ''' An unassigned status is 0, which is Success (also named LoggedIn), not Pending.
  ''' </summary>
  Enum WebServiceLoginStatus
    Pending = -1
    Success = 0
    InvalidUsernamePassword = 4
    Offline = 11
    UnableToConnect = 1
    Failed = 2
    LoggedIn = Success
  End Enum

  Enum RipMode
    Review
    Background
  End Enum

  Enum StorageType
    MassStorage
    CdStorage
    PortableDevice
    WebStorage
    PluginStorage
    NullStorage
    ''' <summary>
    ''' Null equals NullStorage (5). Disk, DiskStorage and File all equal MassStorage (0), so
    ''' converting these values to text gives only one of the names.
    ''' </summary>
    Null = NullStorage
    Disk = MassStorage
    DiskStorage = MassStorage
    File = MassStorage
  End Enum

  Enum PortableDeviceType
    None
    WindowsPortableDevice
    Ipod
    UsbDrive
    Plugin
  End Enum

  ''' <summary>
  ''' As a structure, assigning it copies both fields, so changing a copy leaves the original's
  ''' fields unchanged.
  ''' </summary>
  Structure VirtualTagMapping
    Dim Id As String
    Dim Template As NamingConvention
  End Structure

  Enum PreGapHandling
    Append
    Prepend
    Remove
    DontRemove
  End Enum

  Enum SubscriptionRefreshPeriod
    Manually
    OnStartup
    EveryHour
    EveryDay
    EveryWeek
  End Enum

  Enum SubscriptionDownloadPolicy
    DownloadMostRecent
    DoNothing
    DownloadAllNew
  End Enum

  ''' <summary>
  ''' The numbers are positions, not episode counts. Last10Episodes is 7.
  ''' </summary>
  Enum SubscriptionKeepOption
    AllEpisodes
    AllUnplayedEpisodes
    MostRecentEpisode
    Last2Episodes
    Last3Episodes
    Last4Episodes
    Last5Episodes
    Last10Episodes
  End Enum

  ''' <summary>
  ''' Changes combine as bits, so new plus deleted episodes gives 1 + 4 = 5.
  ''' </summary>
  <Flags()> Enum SubscriptionEpisodeChanges
    NoChange = 0
    NewEpisodes = 1
    UpdatedEpisodes = 2
    DeletedEpisodes = 4
  End Enum

  Structure SubscriptionFolderItem
    Dim Name As String
    Dim Url As Url
  End Structure

  Enum WebServiceRequestCategory
    None
    Artist
    Album
    Track
    Release
    Master
  End Enum

  Enum SampleBitFormat
    ''' <summary>
    ''' Only Bits16 has an explicit number. Bits24, Bits32 and BitsFloat are 17, 18 and 19, not
    ''' their bit depths.
    ''' </summary>
    <ComponentModel.Description("16 bit")> Bits16 = 16
    <ComponentModel.Description("24 bit")> Bits24
    <ComponentModel.Description("32 bit")> Bits32
    <ComponentModel.Description("float")> BitsFloat
  End Enum

  Enum SpeakerLocation
    None
    LeftFront
    RightFront
    Center
    LFE
    LeftRear
    RightRear
    LeftRearCenter
    RightRearCenter
  End Enum

End Namespace

Namespace Settings
  Enum WindowsVersion
    XP
    Vista
    Win7
    Win8
    Win10
  End Enum

  Enum SkinElementType
    ''' <summary>
    ''' Ignore and None take negative values, so Panel is 0 and is the default.
    ''' </summary>
    Ignore = -2
    None = -1
    Panel
    PrevTrackButton
    PlayPauseButton
    NextTrackButton
    StopTrackButton
    Speaker
    VolumeSlidebar
    VolumeButton
    TrackInfoPanel
    Spectrum
    TrackInfoButton
    TrackText
    TrackLove
    TrackRating
    TrackPosition
    ProgressBar
    EqualiserButton
    ScrobbleButton
    RepeatButton
    ShuffleButton
    PanelMinusProgressBar
    WaveBar
    AlbumCover
    Player
    PlayingTrack
    VolumeText
    LastFmAuthentication
    CoverDisplayTrackPrevious
  End Enum

  Enum SkinElementState
    [Default]
    Highlight
    Disabled
  End Enum

  Enum SkinElementAnchor
    ''' <summary>
    ''' Left is 0, so an unassigned anchor is Left, not None.
    ''' </summary>
    None = -1
    Left
    Top
    Right
    Bottom
    HorizontalCenter
    VerticalCenter
  End Enum
End Namespace
