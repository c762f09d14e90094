' Declares the user interface's shared vocabulary: interfaces implemented by a parent window, file
' grids and panels, enums naming modes and states, settings structures, and delegate signatures
' for callbacks. None of these declarations has a body, so their contract is their signatures and
' enum numbers. The parent window and each file grid both answer GetSelectedIndices with a
' SelectedIndexType, so both report a selection in the same two index kinds. TryGetFiles takes a
' FileSelectMode and returns a Boolean plus three ByRef values: a grid, its ContentLocation and a
' file list. Several enums fix numbers explicitly or give two names one value, and stored or
' compared values depend on those numbers staying put.
#Region "MusicBee Parent Window"
Friend Interface MusicBeeParentWindow
    ''' <summary>
    ''' parentControl, origin and files are ByRef, so an implementation hands all three back through
    ''' the caller's variables alongside the Boolean result.
    ''' </summary>
    Function TryGetFiles(mode As FileSelectMode, ByRef parentControl As IMediaFileGrid, ByRef origin As ContentLocation, ByRef files As ItemList(Of Media.MediaFile)) As Boolean
    Function GetSelectedIndices(indexType As SelectedIndexType) As Integer()
    Sub InvokeCommand(commandId As ApplicationCommand, parameters As Object, Optional files As ItemList(Of Media.MediaFile) = Nothing)
End Interface
#End Region

#Region "IMediaFileGrid"
Friend Interface IMediaFileGrid
    Function GetDisplayedFiles() As ItemList(Of Media.MediaFile)
    Function GetSelectedFiles() As ItemList(Of Media.MediaFile)
    Function GetSelectedFilesForEditing() As ItemList(Of Media.MediaFile)
    Function GetSelectedFilesForPlayback(action As Media.PlayAction) As ItemList(Of Media.MediaFile)
    Function GetSelectedIndices(indexType As SelectedIndexType) As Integer()
    Function GetSelectedFileCount() As Integer
    ReadOnly Property ContentOrigin As ContentLocation
    Function GotoNextFile(delta As Integer) As Boolean
    Function Find(text As String, Optional startFromSelected As Boolean = False, Optional searchType As DataType = DataType.String) As Boolean
    Sub SelectAll(Optional [set] As Boolean = True)
    Sub EnsureSelectedItemVisible()
    ''' <summary>
    ''' files is typed as IList, so a caller may pass an ItemList, a List or an array of MediaFile.
    ''' </summary>
    Sub RefreshFiles(files As IList(Of Media.MediaFile), updatedField As Media.TagCode)
End Interface

Friend Enum FileSelectMode
    SelectedFiles
    SelectedOrDisplayedFiles
    SelectedFilesEditing
    SelectedFilesPlayNow
    DisplayedFiles
End Enum

Friend Enum SelectedIndexType
    ListIndex
    SourceFileIndex
End Enum
#End Region

#Region "Panel Interfaces"
Friend Interface IMusicBeeControl
    ''' <summary>
    ''' Dispose is declared here rather than inherited from IDisposable, so a Using block cannot
    ''' take a variable typed as IMusicBeeControl; holders of the interface call Dispose themselves.
    ''' </summary>
    Sub Dispose()
    ReadOnly Property ClassId As Integer
    Property DisplaySize As Size
    Property ConfiguredSize As Size
    Property MinimumSize As Size
    Property Bounds As Rectangle
    Property Visible As Boolean
    Property HeaderVisible As Boolean
    Sub UpdateConfiguration(Optional reset As Boolean = False)
    Sub Reactivate()
    Sub Deactivate()
    Function GetMenuItems(side As Side, filter As MenuItemFilter, activeControl As Boolean) As List(Of ToolStripItem)
End Interface

Friend Interface ISelectablePanel
    Function GetPanels() As ISelectablePanel()
    Sub ActivatePanel()
End Interface

Friend Interface IConfigurableTrackSourcePanel
    Property TrackDisplaySource As TrackDisplaySource
    Sub SetPlayingFile(file As Media.MediaFile)
    Sub SetSelectedFiles(selectedFiles As List(Of Media.MediaFile))
End Interface
#End Region

#Region "File Transfer"
Friend Enum FileTransferReplaceFile
    No
    Prompt
    Yes
End Enum

Friend Enum FileTransferStatus As Byte
    ''' <summary>
    ''' Not transferred yet, the value of a new entry.
    ''' </summary>
    None
    Started
    Failed
    Completed
End Enum

Friend Enum FileTransferType As Byte
    AutoSynchronisation
    SynchronisedFileCopy
    SynchronisedPlaylistCopy
    EncodeFiles
    CopyFiles
    CopyFolder
    MoveFiles
    MoveFolder
    RenameFiles
    DeleteFiles
End Enum

Friend Delegate Sub TransferFileCompletionHandler(sender As Media.Storage, e As TransferFileCompletedArgs)
Friend Delegate Function PromptFileDeleteDelegate(files As List(Of Media.MediaFile)) As Boolean
Friend Delegate Function StartFileSynchronisationDelegate(filename As String) As String
#End Region

#Region "Tasks"
Friend Delegate Sub TaskCompletionHandler(sender As TaskManager.TaskThread, normalCompletion As Boolean)
Friend Delegate Sub TaskOwnerCreateHandler(sender As TaskManager.TaskThread)
#End Region

#Region "Image Encoding"
''' <summary>
''' Unknown (0) is the value of an unset field, and Invalid (5) is a separate member, so a field
''' that was never assigned never reads as Invalid.
''' </summary>
Friend Enum ImageEncoding As Byte
    Unknown
    Png
    Jpeg
    Bmp
    Gif
    Invalid
End Enum
#End Region

#Region "Artwork"
''' <summary>
''' Explicit numbers reorder the early members: Album 0, AlbumArtist 1, Composer 2, SortAlbumArtist
''' 3, SortComposer 4. Implicit numbering then continues from SortComposer, so File is 5, Artist 6,
''' SortArtist 7, Track 8, None 9, All 10, AllFiles 11 and SortFolder 12.
''' </summary>
Friend Enum PictureFileGrouping
    Album
    AlbumArtist
    SortAlbumArtist = 3
    Composer = 2
    SortComposer = 4
    File
    Artist
    SortArtist
    ''' <summary>All files of the content as one group.</summary>
    Track
    None
    All
    AllFiles
    SortFolder
End Enum

Friend Enum PictureSize
    None
    Small
    Medium
    Large
End Enum
#End Region

#Region "Dispatcher"
''' <summary>
''' Members take implicit numbers from File 0 to Year 13, so inserting or moving one inside the
''' marked block shifts the value of every member after it.
''' </summary>
Friend Enum ItemType
    'do not change
    File
    SelectedFile
    DuplicateFile
    NewFile
    Item
    Album
    AlbumCoverUpdated
    Track
    Play
    Subscription
    Artist
    ArtistUpdated
    Genre
    Year
    'end
    MoreFile

    ''' <summary>
    ''' Count equals MoreFile, 14, which is the number of members from File through Year.
    ''' RadioStation follows Count and so takes 15.
    ''' </summary>
    Count = MoreFile
    RadioStation
    ''' <summary>
    ''' These aliases add no values: Albums is 5, Tracks and AllTracks are both 7, and AllFiles is
    ''' 0.
    ''' </summary>
    Albums = Album
    Tracks = Track
    AllTracks = Track
    AllFiles = File
End Enum
#End Region

#Region "Panel"
Friend Enum PanelDisplayState
   Show
   HideAutoOpen
   Hide
   ''' <summary>
   ''' Stored only: loads as Show with auto-open on.
   ''' </summary>
   UserConfigurable
End Enum

Friend Enum PanelContainer
    None
    MainApplication
    NowPlayingAssistant
    NowPlayingBar
    NowPlayingPopup
    NowPlayingWindow
    NowPlayingPanel
    CompactPlayer
End Enum

Friend Enum PanelSizingMode
    Fixed
    Resizable
    ResizableAutoFill
    CenterControl
End Enum

Friend Enum PanelLoadStatus
    NoFile
    Loading
    NotFound
    NotFoundCantSearch
    Found
    Disabled
End Enum

Friend Enum SelectorPadding
    [Default]
    None
    Narrow
End Enum

''' <summary>
''' Show and FlashIfOpen are second names for Activate (2) and NotActive (3), so a Select Case
''' cannot list both names of a pair as separate cases.
''' </summary>
Friend Enum ShowState
    None
    Modal
    Activate
    NotActive
    Show = Activate
    FlashIfOpen = NotActive
End Enum
#End Region

#Region "Now Playing"
Friend Enum NowPlayingContainer
    MainPanel
    ModernCompactPlayer
    Popup
    FloatingWindow
    NowPlayingSidebar
End Enum

''' <summary>
''' The numbering runs 0, 1, 2, then TheatreMode 4, ArtistBiography 5, Playlist 6, Plugin 20 and
''' NotDefined 22, so values 3, 7 to 19 and 21 match no member.
''' </summary>
Friend Enum NowPlayingFeatureType
    AlbumPictureOnly
    ArtistPicture
    AlbumColorMix
    TheatreMode = 4
    ArtistBiography
    Playlist
    Plugin = 20
    NotDefined = 22
End Enum
#End Region

#Region "Menu Dock"
''' <summary>
''' Inline starts at 1, so the zero value of an unassigned MenuDock field matches no member.
''' </summary>
Friend Enum MenuDock
    Inline = 1
    Button
    Below
    MenuCaptionBar
End Enum
#End Region

#Region "Icon State"
Friend Enum IconState
    [On]
    Off
    Highlight
End Enum

Friend Enum NotificationState
    None
    Active
    Inactive
End Enum
#End Region

#Region "Menu Content"
Friend Enum MenuItemFilter
    HeaderParentItem
    HeaderChildItems
    HeaderShowHidePlusChildItems
    HeaderParentAndChildItems
    PanelConfigParentItem
    PanelConfigChildItems
    All
End Enum

Friend Enum Side
    Left
    Centre
    Right
    All
    ''' <summary>
    ''' None shares value 3 with All, so a stored 3 reads back as either name. LeftMain and
    ''' RightMain then take 4 and 5.
    ''' </summary>
    None = 3
    LeftMain = 4
    RightMain = 5
End Enum
#End Region

#Region "Media List Type"
''' <summary>
''' Values are None -1, TrackDetail 0, SmallAlbumAndTracks 1, Thumbnail 3 and LargeAlbumAndTracks 4,
''' so 2 matches no member.
''' </summary>
Friend Enum MediaListType
    None = -1
    TrackDetail
    Thumbnail = 3
    SmallAlbumAndTracks = 1
    LargeAlbumAndTracks = 4
End Enum

Friend Enum SortMethod
    [Default]
    Numeric
End Enum

Friend Delegate Function StatusAlertFieldHanlderDelegate(file As Media.MediaFile) As String
#End Region

#Region "Tab Control"
Namespace Controls
    Friend Enum FormWindowBorderType
        None
        SinglePx
        ''' <summary>
        ''' Wide is 4, so values 2 and 3 fall between SinglePx (1) and Wide without a name.
        ''' </summary>
        Wide = 4
    End Enum
End Namespace

Friend Enum TabPinType

    None
    IconOnly
    IconAndText

End Enum

Friend Enum TabOrientation

    ''' <summary>
    ''' None is -1, so the implicit members run Horizontal 0, Vertical 1, HorizontalCaptionBar 2 and
    ''' HorizontalInline 3.
    ''' </summary>
    None = -1
    Horizontal
    Vertical
    HorizontalCaptionBar

    HorizontalInline
End Enum

Namespace Controls
    ''' <summary>
    ''' Boxed is the only member and has value 0, so every TabStyle field, assigned or not, reads
    ''' Boxed.
    ''' </summary>
    Friend Enum TabStyle


        Boxed

    End Enum
End Namespace

Friend Enum TabLockState

    None
    PartialLock
    FullLock

End Enum
#End Region

#Region "Thumb Browser"
''' <summary>
''' Dim fields in a Structure are Public, and a new instance starts with every Boolean False and
''' both TagCode fields at value 0, so all the Disable options begin switched off.
''' </summary>
Friend Structure ThumbBrowserSettings

    Dim ForceSmallThumb As Boolean
    Dim DisplayField As Media.TagCode
    Dim SortByCount As Boolean
    Dim GroupByField As Media.TagCode
    Dim GroupByFirstCharacter As Boolean
    Dim DisableContextMenu As Boolean
    Dim DisableAllItemsRow As Boolean
    Dim DisableShowAlbumCount As Boolean
    Dim DisableArtwork As Boolean
    Dim SortUnlistenedSubscriptionsLast As Boolean
End Structure

''' <summary>
''' The enum packs several parts into one Integer: the low byte (BaseTypeFlags) holds the base type,
''' &amp;HF00 the artist sub type, &amp;HF000 the grouping sub type, and higher bits mark Playlist,
''' Podcast and Disabled. For example, Album Or AlbumArtist is &amp;H102; And BaseTypeFlags gives
''' &amp;H2 (Album) and And ArtistTypeFlags gives &amp;H100.
''' </summary>
Friend Enum ThumbType
    None = &H0
    Artist = &H1
    Album = &H2
    ''' <summary>
    ''' Genre (3) equals Artist Or Album, so the base type is found by masking with BaseTypeFlags
    ''' and comparing the whole result; testing a single bit with And Artist would also match Genre.
    ''' </summary>
    Genre = &H3
    BaseTypeFlags = &HFF
    AlbumArtist = &H100
    Composer = &H200
    ArtistTypeFlags = &HF00
    GenreCategory = &H1000
    Grouping = &H2000
    GroupingTypeFlags = &HF000
    ''' <summary>
    ''' AllSubTypes (&amp;HFF00) is ArtistTypeFlags Or GroupingTypeFlags, so one mask clears or
    ''' keeps both sub types together.
    ''' </summary>
    AllSubTypes = &HFF00
    Playlist = &H10000
    Podcast = &H20000
    Disabled = &H8000000
End Enum
#End Region

#Region "Taskbar Progress"
Friend Enum TaskbarProgressSupport

    None
    WhenNotPlaying
    Always

End Enum
#End Region

#Region "Plugins"
Friend Enum PluginPanelDock

    ApplicationWindow
    NowPlaying
    Services
    TextBox
    ComboBox
    MainPanel

End Enum

''' <summary>
''' Numbering starts at MusicBeeClosing 1, so a zero value names no reason.
''' </summary>
Friend Enum PluginCloseReason
    MusicBeeClosing = 1
    UserDisabled
    StopNoUnload
    Uninstall
End Enum

Friend Enum PluginDataType
    [String]
    Number
    DateTime
    Rating
End Enum

Friend Enum PluginType
    Unknown
    General
    LyricsRetrieval
    ArtworkRetrieval
    PanelView
    DataStream
    InstantMessenger
    Storage
    VideoPlayer
    DSP
    TagRetrieval
    TagOrArtworkRetrieval
    Upnp
    WebBrowser
End Enum

Friend Delegate Sub PluginLoadErrorHandler(ex As Exception)
Friend Delegate Sub PluginStartupCompletedDelegate(plugin As Plugin)
#End Region

#Region "Track Information"
''' <summary>
''' A new instance has DetailsSource PlayingTracks (0), ArtworkSize 0, OverlayOpacity and
''' TextShadowWeight 0.0, and ArtworkLocation 0, which is TextImageRelation.Overlay.
''' </summary>
Friend Structure TrackInfoPanelSettings

    Dim DetailsSource As TrackDisplaySource
    Dim Details As Settings.TrackDetailOptions
    Dim ArtworkSize As Integer
    Dim ArtworkLocation As TextImageRelation
    Dim DisableLinking As Boolean
    Dim DisableRowSpan As Boolean
    Dim DisableResetTextPositionAfterPicture As Boolean
    Dim OverlayOnPicture As Boolean
    Dim OverlayOpacity As Double
    Dim TextShadowWeight As Double
    Dim PadTextHeight As Boolean
    Dim DisableArtworkBorder As Boolean

End Structure

Friend Enum TrackInfoRendererAction

    CalculateMaximumSize
    CalculateRequiredHeight
    Draw
End Enum

Friend Enum TrackDisplaySource

    PlayingTracks
    SelectedTracks

End Enum
#End Region

#Region "Time Format"
''' <summary>
''' The members are single bits meant to be combined: ShowFraction Or PadTo2Digits is &amp;H9, and
''' And-ing with one flag tests it alone.
''' </summary>
<Flags()> Friend Enum TimeFormatFlags
    None = 0
    ShowFraction = &H1
    HoursFormat = &H2
    AlwaysShowHours = &H4
    PadTo2Digits = &H8
    Rounded = &H10
End Enum
#End Region

#Region "Spectrum Analyser"
Friend Enum SpectrumVisualiserType

    Averaged
    Centered
    Logarithmic
    ''' <summary>
    ''' Full is a second name for Averaged (0), not a separate mode.
    ''' </summary>
    Full = Averaged
End Enum
#End Region

#Region "Tree Control"
Friend Enum TreeSection As Byte

    None
    Library
    Playlists
    Services
    Computer
    Devices
    ''' <summary>
    ''' Maximum equals Devices (5), so a loop from None to Maximum visits all six sections.
    ''' </summary>
    Maximum = Devices
End Enum
#End Region

#Region "Progress Bar"
Friend Enum ProgressBarType

    ''' <summary>
    ''' None is -1, so SlimBelow is 0 and the implicit members run on to Top at 5.
    ''' </summary>
    None = -1
    SlimBelow
    SlimMiddle
    SlimAbove
    WaveBar
    Custom
    Top
End Enum

Namespace Controls
    Friend Enum BarState
        Unknown
        Hidden
        NotEnabled
        Enabled
    End Enum

    Friend Enum ButtonState
        Normal
        MouseOver
    End Enum
End Namespace
#End Region

#Region "Text Box"
Namespace Controls
    Friend Enum TextChangeSource

        Unknown
        User
        Assignment

    End Enum

    Friend Enum StandardEditMask

        [String]
        [Date]
        Time
        [Integer]
        [Double]
        [FilePath]
        [FileName]
        FileNamingTemplate
        Password

    End Enum

    <Flags()> Friend Enum NamingTemplateFlags
        StandardTags = &H1
        FilenameTag = &H2
        FileNamingTags = &H8
        VirtualTags = &H10
        ''' <summary>
        ''' AllTags works out to &amp;H1B (27); bit &amp;H4 has no member, and because there is no
        ''' zero member, an empty set has no name.
        ''' </summary>
        AllTags = StandardTags Or FilenameTag Or FileNamingTags Or VirtualTags
    End Enum
End Namespace
#End Region

#Region "Tracker"
Namespace Controls
    Friend Enum TrackerMode
        BarSlideNoFill
        BarSlideLeftFill
        BarSlideFatNoFill
        NoSlide
        Popup
        TextOnly
        LevelFramedWithLabel
    End Enum
End Namespace
#End Region

#Region "Text Formatting"
Friend Enum TextPaddingStyle

    None
    Standard
    LeftAndRight

    Small
End Enum

Friend Enum TextTrimStyle
    Clip
    EndEllipsis
    WordEllipsis
    PathEllipsis
    WordBreak
    ''' <summary>
    ''' TrimCharacter and TrimWord reuse EndEllipsis (1) and WordEllipsis (2), so formatting code
    ''' sees only those two values.
    ''' </summary>
    TrimCharacter = EndEllipsis
    TrimWord = WordEllipsis
End Enum
#End Region

#Region "ContentPanel"
Friend Enum WindowDock
    NotDisplayed
    ContentPane
    BottomPane
    LeftSidebar
    RightSidebar
    Floating
    SameTab
    SeparateTab
    RightSidebarTop
    RightSidebarBottom
    TopPane
    ''' <summary>
    ''' Right is a second name for RightSidebar (4).
    ''' </summary>
    Right = RightSidebar
End Enum
#End Region

#Region "Scroll Bar"
Namespace Controls
    Friend Enum ScrollSourceType
        Application
        UserMouseDrag
        UserMouseWheel
    End Enum
End Namespace
#End Region

#Region "Visualisation Panel"
''' <summary>
''' Numbers are fixed per member, descending from BassBox 3 down to Sonique 0; ScreenSaver follows
''' ArtistBackdrop and so takes 5.
''' </summary>
Friend Enum VisualPluginType As Integer
    Unknown = -1
    BassBox = 3
    WindowsMediaPlayer = 2
    WinAmp = 1
    Sonique = 0
    ArtistBackdrop = 4
    ScreenSaver
End Enum

Friend Enum VisualiserDock

    None
    ''' <summary>
    ''' SeparateTab is 2, so value 1 has no member, and the members after it run Desktop 3 through
    ''' Embeded 7.
    ''' </summary>
    SeparateTab = 2
    Desktop
    FullScreen
    FullScreen1
    FullScreen2
    Embeded
End Enum

Friend Enum ListGrouping
    None
    Album
    Subscription
    NaturalOrder
End Enum

Namespace Controls
    Friend Enum MarqueeBackgroundType
        Brush
        Parent
        Custom
    End Enum
End Namespace
#End Region

#Region "Lyrics Panel"
''' <summary>
''' The implicit numbers happen to be bits, None 0, EmbedInFile 1 and FolderFile 2, so both
''' locations together are 3; a member appended after FolderFile would take 3 and overlap them.
''' </summary>
<Flags()>
Friend Enum LyricsLocations As Byte

    None
    EmbedInFile
    FolderFile

End Enum

''' <summary>
''' A new instance has every number at 0 and DisableStatusMessage False.
''' </summary>
Friend Structure LyricsPanelSettings

    Dim TextShadowWeight As Double
    Dim SliderAlpha As Integer
    Dim OverlayOpactity As Double
    Dim DisableStatusMessage As Boolean

End Structure
#End Region

#Region "Volume Level"
Friend Enum VolumeVisualiserType

    Peak
    VU
End Enum
#End Region

#Region "Xml"
Friend Enum XmlElementType As Byte
    Element
    ClosingElement
    Comment
    CdataSection
    ProcessingInstruction
    Declaration
    [Error]
    ''' <summary>
    ''' The input ended inside a tag.
    ''' </summary>
    Empty
    ''' <summary>
    ''' The playlist readers' name for Element: a start tag.
    ''' </summary>
    OpeningElement = Element
End Enum
#End Region

Namespace Controls

    #Region "Image List Selection"
    Friend Delegate Function GetArtworkHandler() As BufferedData
    Friend Delegate Sub SaveArtworkHandler(imageData As BufferedData)
    #End Region

    #Region "Picture Search"
    Friend Delegate Sub SearchBeginEventHandler(sender As Object, e As PictureSearchBeginEventArgs)
    Friend Delegate Sub SearchCompleteEventHandler(sender As Object, e As PictureSearchCompleteEventArgs)
    #End Region

    #Region "Tag Editing"
    Friend Delegate Sub EditEventHandler(sender As Object, e As EditEventArgs)
    #End Region

    #Region "Music Tree"
    Friend Delegate Sub LoadNodesHandlerDelegate(e As TreeNodeEventArgs)
    #End Region

    #Region "Virtual Listview"
    Friend Delegate Function VirtualListViewGetItemCheckedDelegate(itemIndex As Integer) As Boolean
    Friend Delegate Sub VirtualListViewSetItemCheckedDelegate(itemIndex As Integer, value As Boolean)
    Friend Delegate Function VirtualListViewGetSubItemTextDelegate(itemIndex As Integer, colIndex As Integer) As String
    Friend Delegate Function CustomHoverTextDelegate(rowIndex As Integer, columnIndex As Integer) As String
    #End Region

    #Region "Toolstrip"
    Friend Delegate Sub CustomToolStripMenuItemRenderDelegate(e As System.Windows.Forms.ToolStripItemTextRenderEventArgs)
    #End Region

    #Region "Drag and drop"
    Friend Delegate Sub DragEndedHandler(completed As Boolean)
    Friend Delegate Function DragMoveHandler(cursorBounds As Rectangle, delta As Integer) As Boolean
    #End Region

    #Region "Splitter"
    Friend Delegate Sub SplitterCompletionHandler(delta As Integer, context As Object)
    #End Region

    #Region "Draw Text"
    Friend Delegate Sub DrawTextHandler(g As Graphics, text As String, tickCount As Integer, textAlignment As ContentAlignment)
    #End Region

    #Region "Field Selector"
    Friend Delegate Function FieldSelectorAddDelegate([field] As Media.TagCode, toIndex As Integer) As Media.TagCode()
    Friend Delegate Function FieldSelectorMoveDelegate([field] As Media.TagCode, toIndex As Integer) As Media.TagCode()
    Friend Delegate Function FieldSelectorRemoveDelegate([field] As Media.TagCode) As Media.TagCode()
    #End Region

End Namespace
