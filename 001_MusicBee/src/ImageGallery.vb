' Holds the application's shared bitmaps and icons as Shared fields, loading most of them once in
' the shared constructor from a shared ImageResourceManager and leaving the rest to on-demand
' loaders. CloseReader loads any tree-node images still missing, then releases and clears that
' shared manager, so it must come after every other use of it. The lazy properties and the compact
' and mini player loaders each create, use and release their own manager instead. Several player
' and mini player fields point at the same Bitmap objects as the Last.fm fields, and the Last.fm
' selected and mouse-over variants are recoloured from the current theme the first time they are
' read.
Imports System.Drawing.Imaging

''' <summary>
''' Only shared members are declared, so the class is used without instances; the language runs its
''' shared constructor once, before the first access to any shared member.
''' </summary>
Friend Class ImageGallery

#Region "Application Window Borders"

    'Form Borders
    Public Shared FormTopLeftBorder As Bitmap
    Public Shared FormTopBorderBase As Bitmap
    Public Shared FormTopRightBorder As Bitmap
    Public Shared FormLeftBorderBase As Bitmap
    Public Shared FormRightBorderBase As Bitmap
    Public Shared FormBottomLeftBorder As Bitmap
    Public Shared FormBottomBorderBase As Bitmap
    Public Shared FormBottomRightBorder As Bitmap

    'Form Buttons
    Public Shared FormMinimiseButton As Bitmap
    Public Shared FormMinimiseHighlightButton As Bitmap
    Public Shared FormMaximiseButton As Bitmap
    Public Shared FormMaximiseHighlightButton As Bitmap
    Public Shared FormRestoreButton As Bitmap
    Public Shared FormRestoreHighlightButton As Bitmap
    Public Shared FormCloseButton As Bitmap
    Public Shared FormCloseHighlightButton As Bitmap

#End Region 'Application Window Borders

    ''' <summary>
    ''' The large icon is read straight from the resources, and the small icon and
    ''' ApplicationIconImage are derived from it in the constructor, in that order.
    ''' </summary>
    Public Shared ApplicationIconLarge As Icon
    Public Shared ApplicationIconSmall As Icon
    Public Shared ApplicationIconImage As Bitmap
    Public Shared CaptionBarIcon As Bitmap
    ''' <summary>
    ''' Arrays declared with upper bound 1 hold two elements, indices 0 and 1. The constructor fills
    ''' only index 0 of BrowseBackOn, BrowseForwardOn, PanelLayout, Notifications, DeviceReady,
    ''' DownloadButton and SearchMenuButton. No element of BrowseBackOff, BrowseForwardOff,
    ''' PanelLayoutDisabled, NotificationsInactive, CloseSearch or AddTabButton is set in this
    ''' class.
    ''' </summary>
    Public Shared BrowseBackOn(1) As Bitmap
    Public Shared BrowseBackOff(1) As Bitmap
    Public Shared BrowseForwardOn(1) As Bitmap
    Public Shared BrowseForwardOff(1) As Bitmap
    Public Shared PanelLayout(1) As Bitmap
    Public Shared PanelLayoutDisabled(1) As Bitmap
    Public Shared DownloadButton(1) As Bitmap
    Public Shared Notifications(1) As Bitmap
    Public Shared NotificationsInactive(1) As Bitmap
    Public Shared DeviceReady(1) As Bitmap
    Public Shared DeviceReadySmall As Bitmap
    Public Shared SearchMenuButton(1) As Bitmap
    Public Shared CloseSearch(1) As Bitmap
    Public Shared AddTabButton(1) As Bitmap
    Public Shared TabPinned As Bitmap
    Public Shared ConsolidateButtonsIcon As Bitmap

#Region "Tree Images"

    ''' <summary>
    ''' After the constructor, only SearchResultsNode, PlaylistDirectoryNode,
    ''' PlaylistDirectoryDarkNode, TrackSearchNode, MusicExplorerNode, UpcomingConcertsNode and
    ''' VisualiserNode hold images. CloseReader fills the other node fields except PlaylistFolder,
    ''' WebBrowserPluginNode and LastFmPluginNode, which nothing here assigns.
    ''' </summary>
    Public Shared MusicLibraryNode As Bitmap
    Public Shared PodcastsNode As Bitmap
    Public Shared AudioBooksNode As Bitmap
    Public Shared VideoNode As Bitmap
    Public Shared RadioNode As Bitmap
    Public Shared InboxNode As Bitmap
    Public Shared HistoryNode As Bitmap
    Public Shared BookmarkNode As Bitmap
    Public Shared SearchResultsNode As Bitmap
    Public Shared NowPlayingNode As Bitmap
    Public Shared MusicExplorerNode As Bitmap
    Public Shared PlaylistDirectoryNode As Bitmap
    Public Shared PlaylistDirectoryDarkNode As Bitmap
    Public Shared PlaylistAutoDjNode As Bitmap
    Public Shared PlaylistNode As Bitmap
    Public Shared PlaylistSmartNode As Bitmap
    Public Shared PlaylistMixerNode As Bitmap
    Public Shared PlaylistFolder As Bitmap
    Public Shared TrackSearchNode As Bitmap
    Public Shared UpcomingReleasesNode As Bitmap
    Public Shared UpcomingConcertsNode As Bitmap
    Public Shared WebBrowserPluginNode As Bitmap
    Public Shared LastFmPluginNode As Bitmap
    Public Shared VisualiserNode As Bitmap

#End Region 'Tree Images

    Public Shared SettingsIcon As Bitmap
    Public Shared AlertIcon As Bitmap
    Public Shared DragIcon As Bitmap
    ''' <summary>
    ''' The six wait-indicator frames come in a small and a large set suffixed 0, 30 and 60, and are
    ''' loaded with GetImage rather than GetScaledImage.
    ''' </summary>
    Public Shared WaitIndicatorSmall0 As Bitmap
    Public Shared WaitIndicatorSmall30 As Bitmap
    Public Shared WaitIndicatorSmall60 As Bitmap
    Public Shared WaitIndicatorLarge0 As Bitmap
    Public Shared WaitIndicatorLarge30 As Bitmap
    Public Shared WaitIndicatorLarge60 As Bitmap

#Region "Album Images"

    ''' <summary>
    ''' Nothing in this class assigns UnknownAlbumImageOverride, and UnknownArtistImageOverride is
    ''' never changed here from its initial False.
    ''' </summary>
    Public Shared UnknownAlbumImageOverride As Bitmap
    Public Shared ArtistIconLarge As Bitmap
    Public Shared UnknownArtistImageOverride As Boolean = False
    Public Shared UnknownVideoImageLarge As Bitmap

#End Region 'Album Images

    Public Shared RssAllUnlistened As Bitmap
    Public Shared RssRecentlyAdded As Bitmap
    Public Shared RssFeed As Bitmap
    Public Shared CloseWindowHighlighted As Bitmap

#Region "Compact Player Images"

    Public Shared CompactNowPlaying As Bitmap
    Public Shared CompactControlsBox As Bitmap
    Public Shared ShadowedControlsBoxIcons As Bitmap
    Public Shared ShadowedCloseBrightIcon As Bitmap
    Public Shared ShadowedRestoreBrightIcon As Bitmap
    Public Shared ShadowedMinimiseBrightIcon As Bitmap
    ''' <summary>
    ''' The override and customised Booleans in this class are only declared; without an initializer
    ''' a VB Boolean starts as False, and no code here sets any of them.
    ''' </summary>
    Public Shared PlayingAlertOverriden As Boolean = False
    Public Shared PlayingAlert As Bitmap
    Public Shared PlayingAlertHighlighted As Bitmap
    Public Shared PlayingAlertPaused As Bitmap
    Public Shared PlayingAlertHighlightedPaused As Bitmap
    Public Shared FileInfoAlert As Bitmap
    Public Shared CancelIcon As Bitmap
    Public Shared CancelIconCustomised As Boolean
    Public Shared Downloading As Bitmap
    Public Shared DownloadNewReady As Bitmap
    Public Shared OpenMenuSmall As Bitmap
    Public Shared OpenMenuHighlighted As Bitmap
    Public Shared LibraryExplorerAlbum As Bitmap

#End Region 'Compact Player Images

#Region "LastFM Images"

    Public Shared LastFmOn As Bitmap
    Public Shared LastFmOff As Bitmap
    Public Shared LastFmLoginFailed As Bitmap
    Public Shared LastFmLove As Bitmap
    Public Shared LastFmLoveSelectedActive As Bitmap
    Public Shared LastFmNotLove As Bitmap
    Public Shared LastFmNotLoveCustomised As Boolean = False
    Public Shared LastFmBan As Bitmap
    Public Shared LastFmNotBan As Bitmap
    Public Shared LastFmNotBanBright As Bitmap

#End Region 'LastFM Images

#Region "Songkick Images"

    Public Shared SongKickTickets As Bitmap
    ''' <summary>
    ''' Backing field for SongKickLink; Nothing means the image has not been loaded yet.
    ''' </summary>
    Private Shared songKickLinkProperty As Bitmap = Nothing

#End Region 'Songkick Images

#Region "Player Images"

    Public Shared PlayerSearch As Bitmap
    Public Shared PlayerLastFmLove As Bitmap
    Public Shared PlayerLastFmNotLove As Bitmap
    Public Shared PlayerLastFmNotLoveCustomised As Boolean = False
    Public Shared EditSave As Bitmap

#End Region 'Player Images

    Public Shared PlayingTrack As Bitmap
    Public Shared ExternalWebsite As Bitmap
    Public Shared Website12x12 As Bitmap
    Public Shared Itunes12x12 As Bitmap
    Public Shared GetOnItunes As Bitmap
    Public Shared SoundCloud12x12 As Bitmap
    Public Shared SoundCloud12x12Download As Bitmap
    Public Shared GenreIconLarge As Bitmap
    Public Shared LargeTick As Bitmap
    Public Shared LargeTickOverride As Bitmap
    Public Shared PanelLayoutIndicator As Bitmap

#Region "File Browser Images"

    Public Shared Home As Bitmap
    Public Shared NetworkDrive As Bitmap
    Public Shared Folder As Bitmap
    Public Shared FolderOverriden As Boolean
    Public Shared DownloadsFolder As Bitmap
    Public Shared GenericPortableDevice As Bitmap
    ''' <summary>
    ''' Cache for GenericPortableDeviceIcon, built from GenericPortableDevice on first read.
    ''' </summary>
    Private Shared genericIcon As Bitmap
    Public Shared GenericUsbStorage As Bitmap

#End Region 'File Browser Images

    Public Shared LabelSelector As Bitmap

#Region "Arrow Images"

    Public Shared Expand As Bitmap
    Public Shared ExpandSolid As Bitmap
    Public Shared Collapse As Bitmap
    Public Shared NavigatorFolderExpand As Bitmap
    Public Shared NavigatorFolderCollapse As Bitmap
    ''' <summary>
    ''' A blank bitmap, 20 by 20 before Display.DpiScaledPx is applied, created by the field
    ''' initializer during type initialisation; being ReadOnly, the field always refers to this same
    ''' Bitmap object.
    ''' </summary>
    Public Shared ReadOnly MoveUpDownNull As New Bitmap(Display.DpiScaledPx(20), Display.DpiScaledPx(20))
    Public Shared MoveUp As Bitmap
    Public Shared MoveUpHighlight As Bitmap
    Public Shared MoveDown As Bitmap
    Public Shared MoveDownHighlight As Bitmap

#End Region 'Arrow Images

    Public Shared SmallCheckTick As Bitmap
    Public Shared SmallCheckTickDisabled As Bitmap
    Public Shared CheckUnknown As Bitmap
    Public Shared ZeroRating As Bitmap
    Public Shared Star12 As Bitmap
    Public Shared Star16 As Bitmap
    Public Shared Computer As Bitmap

#Region "Mini Player"

    Public Shared MiniPlayerLastFmLove As Bitmap
    Public Shared MiniPlayerLastFmNotLoveCustomised As Boolean = False
    Public Shared MiniPlayerLastFmLoveBright As Bitmap
    Public Shared MiniPlayerLastFmNotLove As Bitmap
    Public Shared MiniPlayerLastFmBan As Bitmap
    Public Shared MiniPlayerLastFmNotBan As Bitmap
    Public Shared MiniPlayerSettings As Bitmap
    Public Shared MiniPlayerSearch As Bitmap
    Public Shared MiniPlayerMaximise As Bitmap
    Public Shared MiniPlayerClose As Bitmap

#End Region 'Mini Player

#Region "Icons"

    Public Shared PrevTrackIcon As Icon
    Public Shared PlayTrackIcon As Icon
    Public Shared PauseTrackIcon As Icon
    Public Shared StopTrackIcon As Icon
    Public Shared NextTrackIcon As Icon
    Public Shared RatingPlusIcon As Icon
    Public Shared RatingMinusIcon As Icon
    Public Shared VolumePlusIcon As Icon
    Public Shared VolumeMinusIcon As Icon
    Public Shared VolumeMuteOnIcon As Icon
    Public Shared VolumeMuteOffIcon As Icon
    Public Shared LastFmLoveIcon As Icon
    Public Shared LastFmNotLoveIcon As Icon
    Public Shared ShuffleOnIcon As Icon
    Public Shared ShuffleOffIcon As Icon

#End Region 'Icons

    ''' <summary>
    ''' Created by its field initializer before the shared constructor body runs, because that body
    ''' depends on it. CloseReader releases it and sets it to Nothing, so any use after that call
    ''' would find no manager.
    ''' </summary>
    Private Shared resourceManager As New ImageResourceManager
    ''' <summary>
    ''' Backing field for SplashScreenBackground; it is filled by the constructor only when the
    ''' splash screen is needed.
    ''' </summary>
    Private Shared splashScreenBackgroundValue As Bitmap

    ''' <summary>
    ''' Loads every image used from startup onward in a single pass over the shared manager. Images
    ''' needed only by the tree, the compact player, the mini player or the Last.fm variants are
    ''' left to the other members.
    ''' </summary>
    Shared Sub New()
        ApplicationIconLarge = DirectCast(resourceManager.GetObject("MusicBee"), Icon)
        ' Built from the large icon at Display.IconSize square; ApplicationIconImage is then made
        ' from this small icon, so these two lines must stay in this order.
        ApplicationIconSmall = New Icon(ApplicationIconLarge, Display.IconSize, Display.IconSize)
        ApplicationIconImage = ImagingHelper.GetBitmap(ApplicationIconSmall, New Size(Display.IconSize, Display.IconSize))
        ' The splash image is loaded up front only when the splash screen is enabled or on first
        ' initialisation; otherwise the property getter loads it if it is ever read.
        If Settings.GuiSettings.ShowSplashScreen OrElse Settings.UserConfiguration.IsFirstInitialisation Then
            SplashScreenBackground = resourceManager.GetScaledImage("SplashScreen")
        End If
        WaitIndicatorSmall0 = resourceManager.GetImage("WaitIndicatorSmall0")
        WaitIndicatorSmall30 = resourceManager.GetImage("WaitIndicatorSmall30")
        WaitIndicatorSmall60 = resourceManager.GetImage("WaitIndicatorSmall60")
        WaitIndicatorLarge0 = resourceManager.GetImage("WaitIndicatorLarge0")
        WaitIndicatorLarge30 = resourceManager.GetImage("WaitIndicatorLarge30")
        WaitIndicatorLarge60 = resourceManager.GetImage("WaitIndicatorLarge60")
        LabelSelector = resourceManager.GetImage("Selector")
        Expand = resourceManager.GetScaledImage("Expand")
        ExpandSolid = resourceManager.GetScaledImage("ExpandSolid")
        ' NavigatorFolderExpand is produced from Expand by ImagingHelper.Clone and then given the
        ' display DPI as its resolution. SetResolution is called only on the result, not on
        ' Expand, and the same pattern follows for Collapse.
        NavigatorFolderExpand = ImagingHelper.Clone(Expand)
        NavigatorFolderExpand.SetResolution(Display.Dpi, Display.Dpi)
        Collapse = resourceManager.GetScaledImage("Collapse")
        NavigatorFolderCollapse = ImagingHelper.Clone(Collapse)
        NavigatorFolderCollapse.SetResolution(Display.Dpi, Display.Dpi)
        MoveUp = resourceManager.GetScaledImage("MoveUp")
        MoveDown = resourceManager.GetScaledImage("MoveDown")
        SmallCheckTick = resourceManager.GetScaledImage("SmallCheckTick")
        SmallCheckTickDisabled = resourceManager.GetScaledImage("SmallCheckTickDisabled")
        CheckUnknown = resourceManager.GetScaledImage("CheckUnknown")
        Website12x12 = resourceManager.GetScaledImage("Website12x12")
        Itunes12x12 = resourceManager.GetScaledImage("iTunes12x12")
        GetOnItunes = resourceManager.GetScaledImage("iTunesLogo")
        SoundCloud12x12 = resourceManager.GetScaledImage("SoundCloud12x12")
        SoundCloud12x12Download = resourceManager.GetScaledImage("SoundCloudDL12x12")
        ' Only element 0 of each two-element button array is loaded here.
        BrowseBackOn(0) = resourceManager.GetScaledImage("BrowseBack")
        BrowseForwardOn(0) = resourceManager.GetScaledImage("BrowseForward")
        PanelLayout(0) = resourceManager.GetScaledImage("PanelLayout")
        Notifications(0) = resourceManager.GetScaledImage("Notifications")
        DeviceReady(0) = resourceManager.GetScaledImage("DeviceReady")
        DeviceReadySmall = resourceManager.GetScaledImage("DeviceReadySmall")
        DownloadButton(0) = resourceManager.GetScaledImage("DownloadButton")
        SearchMenuButton(0) = resourceManager.GetScaledImage("SearchMenuButton")
        SearchResultsNode = resourceManager.GetScaledImage("SearchResults")
        CompactNowPlaying = resourceManager.GetScaledImage("CompactNowPlaying")
        ' A few large or fixed-size images such as this one use GetImage instead of
        ' GetScaledImage.
        GenreIconLarge = resourceManager.GetImage("GenreIconLarge")
        DragIcon = resourceManager.GetScaledImage("DragIcon")
        PlaylistDirectoryNode = resourceManager.GetScaledImage("PlaylistDirectory")
        PlaylistDirectoryDarkNode = resourceManager.GetScaledImage("PlaylistDirectoryDark")
        FileInfoAlert = resourceManager.GetScaledImage("FileInfoAlert")
        Downloading = resourceManager.GetScaledImage("Downloading")
        DownloadNewReady = resourceManager.GetScaledImage("DownloadNewReady")
        OpenMenuSmall = resourceManager.GetImage("OpenMenuSmall")
        OpenMenuHighlighted = resourceManager.GetImage("OpenMenuHighlight")
        AlertIcon = resourceManager.GetScaledImage("AlertIcon")
        SettingsIcon = resourceManager.GetScaledImage("Settings")
        TabPinned = resourceManager.GetScaledImage("TabPinned")
        PlayerSearch = resourceManager.GetScaledImage("PlayerSearch")
        LastFmOn = resourceManager.GetScaledImage("LastFmOn")
        LastFmOff = resourceManager.GetScaledImage("LastFmOff")
        LastFmLoginFailed = resourceManager.GetScaledImage("LastFmLoginFailed")
        LastFmLove = resourceManager.GetScaledImage("LastFmLove")
        LastFmNotLove = resourceManager.GetScaledImage("LastFmNotLove")
        LastFmBan = resourceManager.GetScaledImage("LastFmBan")
        LastFmNotBan = resourceManager.GetScaledImage("LastFmNotBan")
        LastFmNotBanBright = resourceManager.GetScaledImage("LastFmNotBanBright")
        TrackSearchNode = resourceManager.GetScaledImage("TrackSearch")
        MusicExplorerNode = resourceManager.GetScaledImage("MusicExplorer")
        UpcomingConcertsNode = resourceManager.GetScaledImage("SongKick")
        SongKickTickets = resourceManager.GetScaledImage("SongKickTickets")
        VisualiserNode = resourceManager.GetScaledImage("Visualiser")
        ' These assignments copy references, not pixels. The player and mini player fields point
        ' at the same Bitmap objects as LastFmLove, LastFmNotLove, LastFmBan and LastFmNotBan, so
        ' disposing one disposes the image behind all of them. Reassigning one field leaves the
        ' others unchanged.
        PlayerLastFmLove = LastFmLove
        PlayerLastFmNotLove = LastFmNotLove
        MiniPlayerLastFmLove = LastFmLove
        MiniPlayerLastFmBan = LastFmBan
        MiniPlayerLastFmNotBan = LastFmNotBan
        LibraryExplorerAlbum = resourceManager.GetScaledImage("LibraryExplorerAlbum")
        LargeTick = resourceManager.GetScaledImage("LargeTick")
        PanelLayoutIndicator = resourceManager.GetImage("PanelLayoutIndicator")
        Home = resourceManager.GetScaledImage("Home")
        NetworkDrive = resourceManager.GetScaledImage("NetworkDrive")
        ' The folder image is first taken from Win32.GetFolderIcon for the startup path, with any
        ' exception swallowed. If that throws or yields Nothing, the bundled "Folder" image below
        ' is used instead.
        Try
            Folder = Win32.GetFolderIcon(CType(Settings.EnvironmentSettings.StartupPath, FolderLocation), True)
        Catch
        End Try
        If Folder Is Nothing Then
            Folder = resourceManager.GetScaledImage("Folder")
        End If
        DownloadsFolder = resourceManager.GetScaledImage("DownloadsFolder")
        GenericUsbStorage = resourceManager.GetScaledImage("GenericUsbStorage")
        GenericPortableDevice = resourceManager.GetScaledImage("GenericPortableDevice")
        ZeroRating = resourceManager.GetScaledImage("ZeroRating")
        Star12 = resourceManager.GetScaledImage("Star12")
        Star16 = resourceManager.GetImage("Star16")
        UnknownVideoImageLarge = resourceManager.GetImage("UnknownVideo")
        ArtistIconLarge = resourceManager.GetImage("ArtistIconLarge")
        RssAllUnlistened = resourceManager.GetImage("PodcastsAllUnlistened")
        RssRecentlyAdded = resourceManager.GetImage("PodcastsRecentlyUpdated")
        RssFeed = resourceManager.GetImage("RssFeed")
        CancelIcon = resourceManager.GetScaledImage("Delete")
        EditSave = resourceManager.GetScaledImage("EditSave")
        ExternalWebsite = resourceManager.GetScaledImage("ExternalWebsite")
        Computer = resourceManager.GetScaledImage("Computer")
        ' "Not OsVersion < Vista" means Vista or later. On earlier versions all fifteen Icon
        ' fields below stay Nothing, so callers must handle Nothing there.
        If Not Settings.EnvironmentSettings.OsVersion < WindowsVersion.Vista Then
            PrevTrackIcon = resourceManager.GetIcon("PrevTrack")
            PlayTrackIcon = resourceManager.GetIcon("PlayTrack")
            PauseTrackIcon = resourceManager.GetIcon("PauseTrack")
            StopTrackIcon = resourceManager.GetIcon("StopTrack")
            NextTrackIcon = resourceManager.GetIcon("NextTrack")
            RatingMinusIcon = resourceManager.GetIcon("RatingMinus")
            RatingPlusIcon = resourceManager.GetIcon("RatingPlus")
            VolumeMinusIcon = resourceManager.GetIcon("VolumeMinus")
            VolumePlusIcon = resourceManager.GetIcon("VolumePlus")
            VolumeMuteOnIcon = resourceManager.GetIcon("VolumeMuteOn")
            VolumeMuteOffIcon = resourceManager.GetIcon("VolumeMuteOff")
            LastFmLoveIcon = resourceManager.GetIcon("LastFmLoveIcon")
            LastFmNotLoveIcon = resourceManager.GetIcon("LastFmNotLoveIcon")
            ShuffleOnIcon = resourceManager.GetIcon("ShuffleOn")
            ShuffleOffIcon = resourceManager.GetIcon("ShuffleOff")
        End If
    End Sub

    ''' <summary>
    ''' The getter loads the image on demand when the constructor skipped it. It uses its own
    ''' manager and releases it straight after the load.
    ''' </summary>
    Public Shared Property SplashScreenBackground() As Bitmap
        Get
            ' A value already set by the constructor or the setter is returned unchanged;
            ' assigning Nothing through the setter makes the next read load the image again.
            If splashScreenBackgroundValue Is Nothing Then
                Dim resource As New ImageResourceManager()
                splashScreenBackgroundValue = resource.GetScaledImage("SplashScreen")
                resource.ReleaseAllResources()
            End If
            Return splashScreenBackgroundValue
        End Get
        Set(ByVal value As Bitmap)
            splashScreenBackgroundValue = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the compact player's control strips once. CompactControlsBox Is Nothing serves as the
    ''' "not yet built" marker, so later calls do nothing. The three source icons are disposed by
    ''' the Using blocks as soon as they have been drawn, leaving only the composite strips.
    ''' </summary>
    Public Shared Sub InitialiseCompactPlayerControls()
        If CompactControlsBox Is Nothing Then
            Dim resources As New ImageResourceManager
            ' Example: if Display.DpiScaledPx returned its input unchanged, the strip would be 48
            ' by 12 pixels. Minimise would be drawn at x 0, restore at 17, and close at 17 + 20 =
            ' 37, leaving 11 pixels of width for the close icon. Close is placed relative to
            ' restore, so moving restore also moves close.
            CompactControlsBox = New Bitmap(Display.DpiScaledPx(48), Display.DpiScaledPx(12), PixelFormat.Format32bppPArgb)
            Using g As Graphics = Graphics.FromImage(CompactControlsBox)
                Using closeIcon As Bitmap = resources.GetScaledImage("CompactControlsClose")
                    Using minimiseIcon As Bitmap = resources.GetScaledImage("CompactControlsMinimise")
                        Using restoreIcon As Bitmap = resources.GetScaledImage("CompactControlsRestore")
                            g.DrawImage(minimiseIcon, New Point(0, 0))
                            Dim restoreIconStartPoint As Integer = Display.DpiScaledPx(17)
                            g.DrawImage(restoreIcon, New Point(restoreIconStartPoint, 0))
                            Dim closeIconStartPoint As Integer = restoreIconStartPoint + Display.DpiScaledPx(20)
                            g.DrawImage(closeIcon, New Point(closeIconStartPoint, 0))
                        End Using
                    End Using
                End Using
            End Using
            ' Second strip with the same size and offsets as CompactControlsBox, drawn from the
            ' shadowed icon set.
            ShadowedControlsBoxIcons = New Bitmap(Display.DpiScaledPx(48), Display.DpiScaledPx(12), PixelFormat.Format32bppPArgb)
            Using g As Graphics = Graphics.FromImage(ShadowedControlsBoxIcons)
                Using closeIcon As Bitmap = resources.GetScaledImage("CompactShadowedControlsClose")
                    Using minimiseIcon As Bitmap = resources.GetScaledImage("CompactShadowedControlsMinimise")
                        Using restoreIcon As Bitmap = resources.GetScaledImage("CompactShadowedControlsRestore")
                            g.DrawImage(minimiseIcon, New Point(0, 0))
                            Dim restoreIconStartPoint As Integer = Display.DpiScaledPx(17)
                            g.DrawImage(restoreIcon, New Point(restoreIconStartPoint, 0))
                            Dim closeIconStartPoint As Integer = restoreIconStartPoint + Display.DpiScaledPx(20)
                            g.DrawImage(closeIcon, New Point(closeIconStartPoint, 0))
                        End Using
                    End Using
                End Using
            End Using
            ' The highlighted shadowed icons are kept as separate bitmaps, not drawn into the
            ' strip, so each button can show its own highlight.
            ShadowedRestoreBrightIcon = resources.GetScaledImage("CompactShadowedControlsRestoreHighlight")
            ShadowedMinimiseBrightIcon = resources.GetScaledImage("CompactShadowedControlsMinimiseHighlight")
            ShadowedCloseBrightIcon = resources.GetScaledImage("CompactShadowedControlsCloseHighlight")
            ' Releases this method's own manager; the shared resourceManager is not used here.
            resources.ReleaseAllResources()
        End If
    End Sub

    ''' <summary>
    ''' Reading this property triggers the shared constructor if it has not yet run, so
    ''' GenericPortableDevice is already loaded when it is resized to Display.IconSize square. The
    ''' result is cached in genericIcon and built only once unless it comes back Nothing.
    ''' </summary>
    Public Shared ReadOnly Property GenericPortableDeviceIcon() As Bitmap
        Get
            If genericIcon Is Nothing Then
                genericIcon = ImagingHelper.GetBitmap(GenericPortableDevice, New Size(Display.IconSize, Display.IconSize), False)
            End If
            Return genericIcon
        End Get
    End Property

    ''' <summary>
    ''' Loads each tree-node image that is still Nothing from the shared manager, then releases that
    ''' manager and sets it to Nothing. Every image that needs the shared manager must be loaded
    ''' before this call. If all nodes were loaded on the first call, a second call finds nothing to
    ''' load, and the final guard skips the release.
    ''' </summary>
    Public Shared Sub CloseReader()

#Region "Tree Icons"

        If MusicLibraryNode Is Nothing Then
            MusicLibraryNode = resourceManager.GetScaledImage("MusicLibrary")
        End If
        If BookmarkNode Is Nothing Then
            BookmarkNode = resourceManager.GetScaledImage("Bookmark")
        End If
        If PodcastsNode Is Nothing Then
            PodcastsNode = resourceManager.GetScaledImage("Podcasts")
        End If
        If AudioBooksNode Is Nothing Then
            AudioBooksNode = resourceManager.GetScaledImage("AudioBooks")
        End If
        If VideoNode Is Nothing Then
            VideoNode = resourceManager.GetScaledImage("Video")
        End If
        If RadioNode Is Nothing Then
            RadioNode = resourceManager.GetScaledImage("Radio")
        End If
        If InboxNode Is Nothing Then
            InboxNode = resourceManager.GetScaledImage("Inbox")
        End If
        If HistoryNode Is Nothing Then
            HistoryNode = resourceManager.GetScaledImage("History")
        End If
        If NowPlayingNode Is Nothing Then
            NowPlayingNode = resourceManager.GetScaledImage("PlaylistNowPlaying")
        End If
        If PlaylistAutoDjNode Is Nothing Then
            PlaylistAutoDjNode = resourceManager.GetScaledImage("PlaylistAutoDj")
        End If
        If PlaylistNode Is Nothing Then
            PlaylistNode = resourceManager.GetScaledImage("Playlist")
        End If
        If PlaylistSmartNode Is Nothing Then
            PlaylistSmartNode = resourceManager.GetScaledImage("PlaylistSmart")
        End If
        If PlaylistMixerNode Is Nothing Then
            PlaylistMixerNode = resourceManager.GetScaledImage("PlaylistMixer")
        End If
        ' TrackSearchNode is already set by the constructor, so this load runs only if that
        ' earlier load returned Nothing.
        If TrackSearchNode Is Nothing Then
            TrackSearchNode = resourceManager.GetScaledImage("TrackSearch")
        End If
        If UpcomingReleasesNode Is Nothing Then
            UpcomingReleasesNode = resourceManager.GetScaledImage("UpcomingReleases")
        End If

#End Region 'Tree Icons

        ' Once cleared, the shared manager is gone for the rest of the run; the lazy loaders that
        ' come after this point create their own managers.
        If resourceManager IsNot Nothing Then
            resourceManager.ReleaseAllResources()
            resourceManager = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Loaded on first read with a short-lived manager and cached in songKickLinkProperty; it does
    ''' not depend on the shared manager, so it still works after CloseReader.
    ''' </summary>
    Public Shared ReadOnly Property SongKickLink() As Bitmap
        Get
            If songKickLinkProperty Is Nothing Then
                Dim resource As New ImageResourceManager()
                songKickLinkProperty = resource.GetScaledImage("SongKickLink")
                resource.ReleaseAllResources()
            End If
            Return songKickLinkProperty
        End Get
    End Property

    ''' <summary>
    ''' Set True at the very start of InitialiseLastFmLoveSelectedBitmaps. Three of the
    ''' recoloured-image properties test this flag, which guarantees that the initialiser runs only
    ''' once for them.
    ''' </summary>
    Private Shared lastFmImagesInitialised As Boolean
    Private Shared lastFmLoveSelectedInactiveBitmap As Bitmap
    Private Shared lastFmLoveMouseOverBitmap As Bitmap
    Private Shared lastFmNotLoveSelectedActiveBitmap As Bitmap
    Private Shared lastFmNotLoveSelectedInactiveBitmap As Bitmap
    Private Shared lastFmBanMouseOverBitmap As Bitmap

    ''' <summary>
    ''' This property tests its bitmap rather than the flag. If the bitmap is still Nothing after
    ''' initialising, each read calls the initialiser again and rebuilds all four recoloured images.
    ''' </summary>
    Public Shared ReadOnly Property LastFmLoveMouseOver() As Bitmap
        Get
            If lastFmLoveMouseOverBitmap Is Nothing Then
                InitialiseLastFmLoveSelectedBitmaps()
            End If
            Return lastFmLoveMouseOverBitmap
        End Get
    End Property

    ''' <summary>
    ''' The first read of any of these properties builds all four love and not-love variants
    ''' together from the current theme colours.
    ''' </summary>
    Public Shared ReadOnly Property LastFmLoveSelectedInactive() As Bitmap
        Get
            If Not lastFmImagesInitialised Then
                InitialiseLastFmLoveSelectedBitmaps()
            End If
            Return lastFmLoveSelectedInactiveBitmap
        End Get
    End Property

    Public Shared ReadOnly Property LastFmNotLoveSelectedActive() As Bitmap
        Get
            If Not lastFmImagesInitialised Then
                InitialiseLastFmLoveSelectedBitmaps()
            End If
            Return lastFmNotLoveSelectedActiveBitmap
        End Get
    End Property

    Public Shared ReadOnly Property LastFmNotLoveSelectedInactive() As Bitmap
        Get
            If Not lastFmImagesInitialised Then
                InitialiseLastFmLoveSelectedBitmaps()
            End If
            Return lastFmNotLoveSelectedInactiveBitmap
        End Get
    End Property

    ''' <summary>
    ''' Built on its own from LastFmNotBanBright, independent of lastFmImagesInitialised and the
    ''' love initialiser.
    ''' </summary>
    Public Shared ReadOnly Property LastFmBanMouseOver() As Bitmap
        Get
            If lastFmBanMouseOverBitmap Is Nothing Then
                lastFmBanMouseOverBitmap = GetLastFmMouseOverBitmap(LastFmNotBanBright)
            End If
            Return lastFmBanMouseOverBitmap
        End Get
    End Property

    ''' <summary>
    ''' The theme colours are read once, when this runs; changing the theme afterwards does not
    ''' update the cached bitmaps. The not-love variants use ForeColor2 from the NotLovedIcon
    ''' highlight and lowlight. The love mouse-over image uses the shared mouse-over helper.
    ''' </summary>
    Private Shared Sub InitialiseLastFmLoveSelectedBitmaps()
        lastFmImagesInitialised = True
        lastFmNotLoveSelectedActiveBitmap = ImagingHelper.RemapColors(LastFmNotLove, Settings.CurrentTheme.Colors.Panel.NotLovedIcon.Highlight.ForeColor2, False)
        lastFmNotLoveSelectedInactiveBitmap = ImagingHelper.RemapColors(LastFmNotLove, Settings.CurrentTheme.Colors.Panel.NotLovedIcon.Lowlight.ForeColor2, False)
        lastFmLoveMouseOverBitmap = GetLastFmMouseOverBitmap(LastFmLove)
        ' If the LovedIcon lowlight colour is empty, or LastFmLoveSelectedActive is Nothing, the
        ' inactive image is the same object as LastFmLoveSelectedActive, which can itself be
        ' Nothing. Otherwise it is that image remapped to the lowlight colour.
        If Settings.CurrentTheme.Colors.Panel.LovedIcon.Lowlight.ForeColor.IsEmpty OrElse LastFmLoveSelectedActive Is Nothing Then
            lastFmLoveSelectedInactiveBitmap = LastFmLoveSelectedActive
        Else
            lastFmLoveSelectedInactiveBitmap = ImagingHelper.RemapColors(LastFmLoveSelectedActive, Settings.CurrentTheme.Colors.Panel.LovedIcon.Lowlight.ForeColor, False)
        End If
    End Sub

    ''' <summary>
    ''' Both the love and the ban mouse-over images use the NotLovedIcon highlight colour. When that
    ''' colour is empty, the input Bitmap itself is returned, not a new image, so the result and the
    ''' input are the same object.
    ''' </summary>
    Private Shared Function GetLastFmMouseOverBitmap(ByVal brightImage As Bitmap) As Bitmap
        Dim mouseOverBitmap As Bitmap
        If Settings.CurrentTheme.Colors.Panel.NotLovedIcon.Highlight.ForeColor.IsEmpty Then
            mouseOverBitmap = brightImage
        Else
            mouseOverBitmap = ImagingHelper.RemapColors(brightImage, Settings.CurrentTheme.Colors.Panel.NotLovedIcon.Highlight.ForeColor, False)
        End If
        Return mouseOverBitmap
    End Function

    ''' <summary>
    ''' MiniPlayerClose Is Nothing is the "not yet loaded" marker, so the load happens once. The
    ''' method uses its own manager and releases it afterwards, which keeps it usable after
    ''' CloseReader.
    ''' </summary>
    Public Shared Sub LoadMiniPlayerImages()
        If MiniPlayerClose Is Nothing Then
            Dim resource As New ImageResourceManager
            ' A MiniPlayerLastFmNotLove that already has a value is kept, and only a missing one
            ' is loaded from the resources.
            If MiniPlayerLastFmNotLove Is Nothing Then
                MiniPlayerLastFmNotLove = resource.GetScaledImage("MiniPlayerLastFmNotLove")
            End If
            MiniPlayerSettings = resource.GetScaledImage("MiniPlayerSettings")
            MiniPlayerSearch = resource.GetScaledImage("MiniPlayerSearch")
            MiniPlayerClose = resource.GetScaledImage("MiniPlayerClose")
            MiniPlayerMaximise = resource.GetScaledImage("MiniPlayerMaximise")
            resource.ReleaseAllResources()
        End If
    End Sub

End Class
