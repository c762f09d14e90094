''' <summary>
''' The kind of content a location, tab or panel shows. The values are stored in the settings
''' (NavigatorInitialTabs) and index arrays of 27 slots (ContentLocation, LayoutConfiguration), so
''' the first 27 members keep their numbers.
''' </summary>
Public Enum ContentType
    None = 0
    Music = 1
    Podcast = 2
    AudioBooks = 3
    Radio = 4
    Inbox = 5
    Video = 6
    NowPlaying = 7
    Playlist = 8
    ComputerFiles = 9
    AutoDj = 10
    History = 11
    UpcomingReleases = 12
    UpcomingConcerts = 13
    Bookmarks = 14
    Visualiser = 15
    ArtistInfo = 16
    SearchResults = 17
    TrackSearch = 18
    Plugin = 19
    MusicExplorer = 20
    MusicRecommendations = 21
    PlaylistDirectory = 23
    DeviceSummary = 24
    PlayQueue = 25
    AlbumRetag = 26
    ' Other names the callers use for the members above.
    Unknown = None
    ComputerFile = ComputerFiles
    AllFiles = Music
    ' The library's music view: the file scanner reloads it, and a drag onto it refuses files already in the library.
    Library = Music
End Enum

''' <summary>
''' The type of a tag's value. The low four bits (FunctionMask) hold the type; LiteralString is a
''' flag added to it for a literal value typed by the user.
''' </summary>
Public Enum DataType
    None = 0
    [String] = 1
    Number = 2
    [Date] = 3
    Time = 4
    Rating = 5
    [Enum] = 6
    [Boolean] = 7
    Url = 8
    [Double] = 9
    Comment = 10
    Chapter = 11
    FunctionMask = &HF
    LiteralString = &H10
End Enum

''' <summary>
''' The text encodings of ID3v2 frames; the values are the encoding byte of a frame.
''' </summary>
Friend Enum BitConverterEncoding As Byte
    Iso = 0
    Utf16 = 1
    Utf16be = 2
    Utf8 = 3
End Enum

''' <summary>
''' What the duplicates manager does with the duplicates it finds; stored as an Integer
''' (TagDuplicatesAction).
''' </summary>
Friend Enum DuplicatesAction
    Hide = 0
    Delete = 1
    Subsititute = 2
    Export = 3
End Enum

''' <summary>
''' How far the application lock goes; stored as an Integer (SystemLockMode). Modes from
''' ApplicationOnly up lock the application in full screen.
''' </summary>
Friend Enum ApplicationLockMode
    FileAndCommands = 0
    ApplicationOnly = 1
    FullScreen = 2
End Enum

''' <summary>
''' The unit of a DateSpan; each name starts with the letter that DateSpan.TryParse reads.
''' </summary>
Friend Enum DateSpanPeriod
    None = 0
    Hour = 1
    Day = 2
    Week = 3
    Month = 4
End Enum
