' The small shared names of the settings, theme and controls: panel slots and the element kinds
' placed in them (the values are stored in the settings file), content layouts and control states.

Friend Enum ApplicationPanelId As Integer
    None = -1
    TopPanel = 0
    LeftSidebar = 1
    LeftMainPanel = 2
    MainPanel = 3
    RightMainPanel = 4
    RightSidebar = 5
    BottomPanel = 6
    HeaderBar = 7
    Floating = 8
    CompactPlayer = 9
    NowPlayingSideBar = 10
    NowPlayingMainPanel = 11
    ''' <summary>
    ''' Maximum aliases the last real slot, so iterating from 0 through Maximum inclusive visits all
    ''' 12 slots. None (-1) lies outside that range.
    ''' </summary>
    Maximum = 11
End Enum

Friend Enum ControlClassId As Integer
    Control = 0
    Menu = 1
    NavigationHeaderBar = 2
    CommandButtons = 3
    PanelsHeaderBar = 4
    Navigator = 5
    ThumbnailBrowser = 6
    LibraryExplorer = 7
    ArtistPicture = 8
    AlbumCoverPicture = 9
    Lyrics = 10
    AzJumpBar = 11
    ColumnBrowser = 12
    MainContent = 13
    TagManager = 14
    NowPlayingBar = 15
    PlayerSideBar = 16
    PlayingTracks = 17
    TrackInformation = 18
    ArtistBiography = 19
    SpectrumVisualiser = 20
    WaveBar = 21
    PlayerMain = 22
    StatusBar = 23
    Spacer1 = 24
    Spacer2 = 25
    Spacer3 = 26
    Spacer4 = 27
    Spacer5 = 28
    Spacer6 = 29
    Spacer7 = 30
    Spacer8 = 31
    Spacer9 = 32
    Spacer10 = 33
    GraphicVisualiser = 34
    VolumeVisualiser = 35
    PlaylistManager = 36
    ArtworkPanelSideBar = 37
    FolderBrowser = 38
    VerticalTagEditor = 39
    TrackInformation2 = 40
    TagHierarchyExplorer = 41
    TempoControl = 42
    PitchControl = 43
    SampleRateControl = 44
    ArtistPageArtworkTrackDetailsList = 45
    ArtworkTrackDetailsBottom = 46
    ArtworkTrackDetailsRight = 47
    ''' <summary>
    ''' Unlike ApplicationPanelId.Maximum, this is one past the last kind, so 48 equals the number of kinds,
    ''' 0 through 47.
    ''' </summary>
    Maximum = 48
End Enum

''' <summary>
''' The layout of a content view. The values are stored as a byte in the settings file: 0 is the
''' default (track detail) layout and 1 the by-album layout. The alias names are the ones callers
''' use for the same layout.
''' </summary>
Friend Enum ContentLayout As Integer
    None = -1
    TrackDetail = 0
    AlbumAndTracks = 1
    Artwork = 2
    Jukebox = 3
    NowPlaying = 4
    VariableHeightArtwork = Artwork
    ThumbList = 6
    AlbumArtist = 7
    Source = 8
    Large = 9
    ''' <summary>
    ''' One past the last layout; a stored value at or above it is not a layout.
    ''' </summary>
    NextLayout = 10
    Tracks = TrackDetail
    Track = TrackDetail
    Columns = TrackDetail
    Details = TrackDetail
    Grid = TrackDetail
    FourColumns = TrackDetail
    AlbumsTracks = AlbumAndTracks
    Thumbnails = AlbumAndTracks
    List = AlbumAndTracks
    FileTags = AlbumAndTracks
    Albums = Artwork
    Tree = Artwork
    TwoColumns = Artwork
End Enum

''' <summary>
''' The state a control element is drawn in. The first three follow Settings.SkinElementState.
''' </summary>
Friend Enum ControlElementState As Integer
    [Default] = 0
    Highlight = 1
    Disabled = 2
    Modified = 3
    LowLight = 4
    Active = 5
End Enum

''' <summary>
''' One colour of a ColorElement.
''' </summary>
Friend Enum ColorComponent As Integer
    Border = 0
    Background = 1
    Background2 = 2
    Foreground = 3
    Foreground2 = 4
End Enum

''' <summary>
''' How a ColorElement blends BackColor into BackColor2; None (0) is a solid fill.
''' </summary>
Friend Enum ColorBlendStyle As Integer
    None = 0
    Vertical = 1
    Horizontal = 2
    ForwardDiagonal = 3
End Enum

''' <summary>
''' The window the player starts in, minimises to or switches to. Stored as an integer.
''' </summary>
Friend Enum ApplicationWindowType As Integer
    None = 0
    Taskbar = 1
    NotificationTray = 2
    MiniPlayer = 3
    CompactPlayer = 4
End Enum

''' <summary>
''' Options of a tree walk or search.
''' </summary>
<Flags>
Friend Enum TreeFlags As Integer
    None = 0
    WrapInGroup = 1
    IncludeDisabled = 2
    IncludeCollapsed = 4
    MatchAnywhere = 8
    PartialMatch = 16
End Enum

''' <summary>
''' Where an artwork panel shows the tracks of the selected album. Only Bottom and Right are at or
''' above Bottom; Disabled (the stored "don't show") is None.
''' </summary>
Friend Enum AlbumTracksDisplayLocation As Integer
    None = 0
    InPlace = 1
    Bottom = 2
    Right = 3
    Disabled = None
End Enum

Namespace Controls
    ''' <summary>
    ''' Index of a panel's scroll bar in its state arrays: the Win32 SB_HORZ and SB_VERT codes.
    ''' </summary>
    Friend Enum BarOrientation As Integer
        Horizontal = 0
        Vertical = 1
    End Enum
End Namespace

''' <summary>
''' The text padding of a list's cells: both sides, or the left side only.
''' </summary>
Friend Enum ColumnPadding As Integer
    LeftAndRight = 0
    Left = 1
End Enum

''' <summary>
''' Where the main window shows the command buttons. Stored as an integer.
''' </summary>
Friend Enum CommandButtonsDock As Integer
    HeaderBarRight = 0
    MainPanel = 1
    CaptionBar = 2
    Separate = 3
End Enum

''' <summary>
''' The order of an artist's albums in the artwork and music explorer views. Stored as an integer.
''' </summary>
Friend Enum ArtistAlbumSort As Integer
    Title = 0
    YearAsc = 1
    YearDesc = 2
End Enum

''' <summary>
''' How the column browser lays out its columns.
''' </summary>
Friend Enum ColumnBrowserOrientation As Integer
    Horizontal = 0
    VerticalStacked = 1
    VerticalSideBySide = 2
End Enum

''' <summary>
''' Whether a control belongs to the basic or the advanced options of a settings page.
''' </summary>
Friend Enum ControlCategory As Integer
    None = 0
    Advanced = 1
End Enum

''' <summary>
''' The kind of a formatting tag in a text template; the value is also the tag's control
''' character.
''' </summary>
Friend Enum FormatTagKind As Integer
    ForeColor = 2
    DefaultColor = 3
    ChangeFont = 4
    DefaultFont = 5
    Contrast = 6
    DefaultContrast = 7
    TabStop = 8
End Enum
