' Declares the shared value types used across the player: enums for panel placement, media kinds,
' tag and audio formats, filters, artwork sources and similar choices; field-only structures for
' layouts and settings; delegate signatures for callbacks; and a few host interfaces. None of
' these carry behaviour, so their meaning comes from the code that stores and compares them.
' Several enums are bit sets combined with Or and tested with And. Others are plain choices whose
' numbers do not follow declared order, so the numbers rather than the positions identify members.
Imports System.ComponentModel
Imports MusicBee.Media

''' <summary>
''' NotDisplayed is 0, so a default-initialised value means the panel is not shown. SameTab is the
''' value TagEditorPanel2 checks to show lyrics errors in place rather than raising Saving.
''' </summary>
Friend Enum PanelPlacement As Integer
    NotDisplayed = 0
    ContentPane = 1
    BottomPane = 2
    LeftSidebar = 3
    RightSidebar = 4
    Floating = 5
    SameTab = 6
    SeparateTab = 7
    RightSidebarTop = 8
    RightSidebarBottom = 9
    TopPane = 10
End Enum

''' <summary>
''' Two panel paths plus the size of the split between them.
''' </summary>
Friend Structure PanelLayout
    Public _leftPanel As FilePath2
    Public _rightPanel As FilePath2
    Public _splitSize As Size
End Structure

''' <summary>
''' Stored as a Byte, and None (0) is the value of a fresh variable.
''' </summary>
Friend Enum MediaKind As Byte
    None = 0
    Music = 1
    Inbox = 2
    Podcast = 3
    AudioBook = 4
    Video = 5
    Radio = 6
    Playlist = 7
    Bookmark = 8
    History = 9
    File = 10
End Enum

''' <summary>
''' Every setting is a Get/Set method pair rather than a property. Size and Rectangle are structures
''' passed by value, so changing a returned size has no effect until it is handed back through the
''' Set method.
''' </summary>
Friend Interface IPanelHost
    Sub DisposeItemImages()
    Function GetCategory() As Integer
    Function GetBaseSize() As Size
    Sub SetBaseSize(value As Size)
    Function GetPreferredSize() As Size
    Sub SetPreferredSize(value As Size)
    Function GetMaximumSize() As Size
    Sub SetMaximumSize(value As Size)
    Function GetBounds() As Rectangle
    Sub SetBounds(value As Rectangle)
    Function GetEnabled() As Boolean
    Sub SetEnabled(value As Boolean)
    Function GetIsInitialized() As Boolean
    Sub SetIsInitialized(value As Boolean)
    Sub ApplyState(value As Boolean)
    Sub RefreshLayout()
    Sub Reset()
End Interface

''' <summary>
''' Hidden is 5 rather than 0, so a zeroed value selects SlimBelow.
''' </summary>
Friend Enum VisualiserStyle As Integer
    SlimBelow = 0
    SlimMiddle = 1
    SlimAbove = 2
    WaveBar = 3
    Custom = 4
    Hidden = 5
End Enum

Friend Delegate Sub ValueChangedHandler(value As Double, state As Object)
Friend Delegate Sub ItemEventHandler(sender As Object, e As ItemEventArgs)
Friend Delegate Sub IndexedEventHandler(index As Integer, state As Object)

''' <summary>
''' Tiny is declared second but has value 8, so comparing or ordering by number puts it after
''' XXLarge (5).
''' </summary>
Friend Enum ArtworkSize As Integer
    None = 0
    Tiny = 8
    Small = 1
    Medium = 2
    Large = 3
    XLarge = 4
    XXLarge = 5
End Enum

Friend Delegate Function FilterHandler(item As Object) As Boolean
Friend Delegate Sub ErrorHandler(ex As Exception)

''' <summary>
''' Marked Flags, but most values are not single bits. Id3V2 and Id3v22 share 2, and Id3v1 Or Id3V2
''' gives 3, the number of Id3v23, so a value is read as one whole format rather than as separate
''' bits. All values fit a Byte, the largest being VorbisComments at 200.
''' </summary>
<Flags>
Friend Enum TagFormats As Byte
    None = 0
    Id3v1 = 1
    Id3V2 = 2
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

Friend Delegate Sub TrackCollectionHandler(tracks As ICollection(Of MediaFile))
Friend Delegate Sub WindowHandleHandler(handle As IntPtr)

''' <summary>
''' True bit flags: EmbedInFile Or FolderFile is 3, meaning both.
''' </summary>
<Flags>
Friend Enum TagStorage As Byte
    None = 0
    EmbedInFile = 1
    FolderFile = 2
End Enum

Friend Delegate Sub ItemHandler(buffer As ByteBuffer)

Friend Delegate Function IndexPredicate(index As Integer) As Boolean

''' <summary>
''' Ignore (-2) and None (-1) sit below the zero-based control numbers, so they never equal a real
''' control.
''' </summary>
Friend Enum ControlId As Integer
    Ignore = -2
    None = -1
    PlayerPanel = 0
    PrevTrackButton = 1
    PlayPauseButton = 2
    NextTrackButton = 3
    StopTrackButton = 4
    Speaker = 5
    VolumeSlidebar = 6
    VolumeButton = 7
    TrackInfoPanel = 8
    Spectrum = 9
    TrackInfoButton = 10
    TrackText = 11
    TrackLove = 12
    TrackRating = 13
    TrackPosition = 14
    ProgressBar = 15
    EqualiserButton = 16
    ScrobbleButton = 17
    RepeatButton = 18
    ShuffleButton = 19
    PanelMinusProgressBar = 20
    WaveBar = 21
End Enum

''' <summary>
''' PlayShuffled is declared second but numbered 4, after Close (3).
''' </summary>
Friend Enum QueueAction As Integer
    None = -1
    PlayNow = 0
    PlayShuffled = 4
    QueueNext = 1
    QueueLast = 2
    Close = 3
End Enum

''' <summary>
''' Numbers 2 and 3 have no member.
''' </summary>
Friend Enum LoadState As Byte
    Pending = 0
    Opened = 1
    NotFound = 4
    NotLoaded = 5
    NotAccessible = 6
    InvalidValue = 7
End Enum

Friend Structure FeedEntry
    Public Title As String
    Public Location As FilePath2
End Structure

''' <summary>
''' VirtualTag is 15, apart from the consecutive groups 0 to 4.
''' </summary>
Friend Enum TagGroup As Integer
    Track = 0
    Album = 1
    Artist = 2
    Grouping = 3
    Work = 4
    VirtualTag = 15
End Enum

Friend Delegate Sub TrackTextHandler(track As MediaFile, text As String)
Friend Delegate Sub BoolChangedHandler(sender As Object, value As Boolean)
Friend Delegate Sub TrackStateHandler(track As MediaFile, codec As FileServices.ImageCodec, value As Boolean)
Friend Delegate Function RangeTextHandler(first As Integer, last As Integer) As String
Friend Delegate Sub SessionEventHandler(sender As Object, e As TagEditEventArgs)
Friend Delegate Sub ObjectHandler(value As Object)

''' <summary>
''' Cancel is the only negative value.
''' </summary>
Friend Enum ExportResult As Integer
    Cancel = -1
    LinkOnly = 0
    Computer = 1
End Enum

Friend Delegate Function TextTransform(text As String) As String

''' <summary>
''' Numbers do not follow declared order: SortAlbumArtist is 3 and Composer is 2.
''' </summary>
Friend Enum AlbumSortKey As Integer
    Album = 0
    AlbumArtist = 1
    SortAlbumArtist = 3
    Composer = 2
    SortComposer = 4
    Video = 5
    Artist = 6
    SortArtist = 7
    Card = 8
End Enum

Friend Enum SortOrder2 As Integer
    Title = 0
    YearDesc = 1
    YearAsc = 2
    OrigYearDesc = 3
    OrigYearAsc = 4
End Enum

''' <summary>
''' Each source is one bit, so sets combine with Or. For example, MusicLibrary Or Podcasts is 3, and
''' (filter And Inbox) &lt;&gt; 0 tests for the inbox.
''' </summary>
<Flags>
Friend Enum LibraryFilter As Integer
    None = 0
    MusicLibrary = 1
    Podcasts = 2
    Inbox = 4
    Folder = 8
    Playlist = 16
    AudioBooks = 32
    Video = 64
End Enum

''' <summary>
''' One bit per source, so EmbedInFile Or FolderThumb is 9.
''' </summary>
<Flags>
Friend Enum ArtworkSource2 As Byte
    None = 0
    EmbedInFile = 1
    LinkToOrganisedCopy = 2
    LinkToSource = 4
    FolderThumb = 8
    PossibleEmbeddedInFile = 16
End Enum


Friend Delegate Function HitTestHandler(bounds As Rectangle, index As Integer) As Boolean
Friend Delegate Function TrackTextSelector(track As MediaFile) As String

Friend Enum Priority2 As Integer
    Low = 0
    Medium = 1
    High = 2
End Enum

''' <summary>
''' Same shape as TagEditorPanel2.OnLyricsSearchError, which can be bound to it with AddressOf.
''' </summary>
Friend Delegate Sub LyricsHandler(files As List(Of FileSnapshot), text As String)
Friend Delegate Sub ShowHandler(host As PluginHost2)

''' <summary>
''' Value 1 has no member.
''' </summary>
Friend Enum WindowMode As Integer
    None = 0
    SeparateTab = 2
    Desktop = 3
    FullScreen = 4
    FullScreen1 = 5
    FullScreen2 = 6
    Embeded = 7
End Enum

Friend Structure ViewOptions
    Public ViewMode As ViewMode
    Public Font As FontSettings
    Public ItemHeight As Integer
    Public TextImageRelation As TextImageRelation
    Public ShowHeader As Boolean
    Public ShowIcons As Boolean
    Public ShowText As Boolean
    Public Scale As Double
    Public AutoSize As Boolean
    Public WrapText As Boolean
    Public ShowBorder As Boolean
    Public Compact As Boolean
End Structure

''' <summary>
''' Not marked Flags, but laid out in bit fields. The low byte (BaseTypeFlags, 255) holds the base
''' kind. Bits 8 to 11 (ArtistTypeFlags, 3840) hold the artist sub-types, and bits 12 to 15
''' (GroupingTypeFlags, 61440) hold the genre-category and grouping sub-types. AllSubTypes (65280)
''' is both sub-type masks together. Example: Artist Or Composer is 513; And BaseTypeFlags gives 1
''' (Artist), and And ArtistTypeFlags gives 512 (Composer). Playlist, Podcast and Disabled are
''' single higher bits.
''' </summary>
Friend Enum BrowseFilter As Integer
    None = 0
    Artist = 1
    Album = 2
    Genre = 3
    BaseTypeFlags = 255
    AlbumArtist = 256
    Composer = 512
    ArtistTypeFlags = 3840
    GenreCategory = 4096
    Grouping = 8192
    GroupingTypeFlags = 61440
    AllSubTypes = 65280
    Playlist = 65536
    Podcast = 131072
    Disabled = 134217728
End Enum

''' <summary>
''' Each of the values 16 to 19 carries a Description holding its bit-depth label.
''' </summary>
Friend Enum Glyph As Integer
    <Description("16 bit")>
    Bits16 = 16
    <Description("24 bit")>
    Bits24 = 17
    <Description("32 bit")>
    Bits32 = 18
    <Description("float")>
    BitsFloat = 19
End Enum

''' <summary>
''' Same signature as RangeTextHandler, but a separate delegate type.
''' </summary>
Friend Delegate Function RangeLabelHandler(first As Integer, last As Integer) As String

Friend Enum UpdateInterval As Integer
    Manually = 0
    OnStartup = 1
    EveryHour = 2
    EveryDay = 3
    EveryWeek = 4
End Enum

''' <summary>
''' Undefined is 0, so a zeroed value selects no output mode.
''' </summary>
Friend Enum AudioOutputMode As Integer
    Undefined = 0
    WasapiShared = 1
    Asio = 2
    WasapiExclusive = 3
    WinampPlugin = 4
    Upnp = 5
End Enum

''' <summary>
''' Description attributes give readable labels for multi-word names, and the label for Unknown is
''' empty. Numbers 1, 2 and 17 have no member.
''' </summary>
Friend Enum PictureType As Byte
    <Description("")>
    Unknown = 0
    <Description("Album Cover")>
    AlbumCover = 3
    <Description("Album Cover (back)")>
    AlbumBackCover = 4
    <Description("Leaflet Page")>
    LeafletPage = 5
    <Description("Media Label")>
    MediaLabel = 6
    <Description("Lead Artist")>
    LeadArtist = 7
    Artist = 8
    Conductor = 9
    Band = 10
    Composer = 11
    Lyricist = 12
    <Description("Recording Location")>
    RecordingLocation = 13
    <Description("During Recording")>
    DuringRecording = 14
    <Description("During Performance")>
    DuringPerformance = 15
    <Description("Video Screen Capture")>
    VideoScreenCapture = 16
    Illustration = 18
    <Description("Band Logotype")>
    BandLogotype = 19
    <Description("Publisher Logotype")>
    PublisherLogotype = 20
End Enum

Friend Enum ArtworkKind As Integer
    Review = 0
    Background = 1
End Enum

Friend Enum LinkPlacement As Integer
    Inline = 1
    Button = 2
    Below = 3
End Enum

Friend Delegate Sub ControlErrorHandler(path As FilePath2, ex As Exception)

Friend Structure LyricsStyle
    Public FontSize As Double
    Public LineSpacing As Integer
    Public Centred As Boolean
End Structure

Friend Structure TagColumnStyle
    Public Tag As TagCode
    Public Width As Double
    Public Order As Integer
    Public Visible As Boolean
End Structure

Friend Delegate Sub TrackResultHandler(codec As FileServices.ImageCodec)

Friend Enum EncodingPreset As Integer
    None = 0
    SmallSize = 1
    Portable = 2
    HighQuality = 3
    Archiving = 4
    Custom = 5
End Enum

''' <summary>
''' Unknown is -1, kept apart from Generic (0), which is the zeroed value.
''' </summary>
Friend Enum AudioFormat As Integer
    Unknown = -1
    Generic = 0
    Mp3 = 1
    Aac = 2
    Flac = 3
    Ogg = 4
    WavPack = 5
    Wma = 6
    Tak = 7
    Mpc = 8
    Wave = 9
    Asx = 10
    Alac = 11
    Aiff = 12
    Pcm = 13
    Video = 14
    Opus = 15
    Spx = 16
    Dsd = 17
End Enum

Friend Delegate Sub BoolObjectHandler(value As Boolean, state As Object)

Friend Interface IPanelState
    Function GetState() As ViewMode
    Sub SetState(value As ViewMode)
End Interface

Friend Enum SyncAction As Byte
    AutoSynchronisation = 0
    SynchronisedFileCopy = 1
    SynchronisedPlaylistCopy = 2
    EncodeFiles = 3
    CopyFiles = 4
    CopyFolder = 5
    MoveFiles = 6
    MoveFolder = 7
    RenameFiles = 8
    DeleteFiles = 9
    CleanUp = 10
End Enum

''' <summary>
''' Mono through Eight use 1 to 8 in channel-count order. JointStereo and Dual follow at 9 and 10,
''' so for those two the number is not a channel count.
''' </summary>
Friend Enum ChannelMode As Byte
    Unknown = 0
    Mono = 1
    Stereo = 2
    JointStereo = 9
    Dual = 10
    Three = 3
    Four = 4
    Five = 5
    Six = 6
    Seven = 7
    Eight = 8
End Enum

''' <summary>
''' TagMapper2 has the same signature, but the two are distinct delegate types. An instance of one
''' is not assignable to the other without wrapping its Invoke method.
''' </summary>
Friend Delegate Function TagMapper(code As TagCode, index As Integer) As TagCode()

''' <summary>
''' Numbers do not follow declared order: Thumbnail is 3, SmallAlbumAndTracks is 1 and None is -1.
''' </summary>
Friend Enum ThumbnailMode As Integer
    None = -1
    TrackDetail = 0
    Thumbnail = 3
    SmallAlbumAndTracks = 1
    LargeAlbumAndTracks = 4
    GridAlbumAndTracks = 5
End Enum

Friend Delegate Sub TrackListHandler(tracks As List(Of MediaFile))

Friend Enum SpectrumMode As Integer
    Averaged = 0
    Centered = 1
    Logarithmic = 2
End Enum


Friend Delegate Sub ControlHandler2(path As FilePath2)

Friend Enum PlayAction As Integer
    None = -1
    ClearListAndPlayAll = 0
    ClearListAndPlaySelected = 1
    QueueSelectedNextPlayNow = 2
    ClearListAndPlayAlbum = 3
End Enum

Friend Delegate Sub NavigationHandler(device As SyncDevice, batch As TransferBatch)
Friend Delegate Sub IndexedBoolHandler(index As Integer, value As Boolean)

Friend Structure ListViewLayout
    Public Columns As ColumnDefinition()
    Public Sorts As ColumnSort()
    Public SortMode As SortMode
    Public ThumbnailMode As ThumbnailMode
    Public AlternateThumbnailMode As ThumbnailMode
    Public GroupBy As TagCode
    Public SecondaryGroupBy As TagCode
    Public ShowGroups As Boolean
End Structure

Friend Structure NamedTemplate
    Public Name As String
    Public Template As NamingTemplate
End Structure

Friend Enum TimeSpan2 As Integer
    Hour = 0
    Day = 1
    Week = 2
    Month = 3
End Enum

Friend Delegate Sub TrackHandler(track As MediaFile)
Friend Delegate Sub TrackPlacementHandler(track As MediaFile, lyrics As LyricsDocument, value As Boolean)
Friend Delegate Sub ModelChangedHandler(sender As Object, e As SelectionEventArgs)

''' <summary>
''' All and Smart share 2, so a stored 2 matches both names and ToString may return either.
''' </summary>
Friend Enum SourceKind As Integer
    Track = 0
    Album = 1
    All = 2
    Smart = 2
End Enum

Friend Structure TagSettings2
    Public Enabled As Boolean
    Public PrimaryTag As TagCode
    Public Grouping As GroupingType
    Public SecondaryTag As TagCode
    Public ShowPrimary As Boolean
    Public ShowSecondary As Boolean
    Public ShowCount As Boolean
    Public Sorted As Boolean
    Public Compact As Boolean
End Structure

''' <summary>
''' TryGetContent returns a Boolean and hands back the source, view key and track list through ByRef
''' arguments.
''' </summary>
Friend Interface IQueryHandler
    Function TryGetContent(type As ContentType, ByRef source As IGridSource, ByRef key As ViewKey, ByRef tracks As IndexedList(Of MediaFile)) As Boolean
    Function GetInsertPositions(mode As InsertMode) As Integer()
    Sub ExecuteCommand(command As ApplicationCommand, parameter As Object, tracks As IndexedList(Of MediaFile))
End Interface

Friend Enum AddMode As Integer
    Append = 0
    Prepend = 1
    Remove = 2
End Enum

Friend Delegate Function TagMapper2(code As TagCode, index As Integer) As TagCode()

''' <summary>
''' Error is bracketed because it is a Visual Basic keyword. The structure pairs a track with the
''' exception raised for it.
''' </summary>
Friend Structure TrackError
    Public Track As MediaFile
    Public [Error] As Exception
End Structure
