' Loads, tints and caches the bitmaps and icons the user interface draws, and holds them in shared
' fields so callers read the same instances. The shared constructor runs once, on first use of the
' class, and fills most fields through one shared resource loader. It picks tinted, preferred or
' plain variants and chooses alternate images from the themed-icon setting and the skin colours.
' LoadLibraryIcons loads the library and playlist icons later and then releases that shared
' loader, so the splash, compact-control and mini-player loads each create and release their own
' loader. The Last.fm highlight variants are built on first request and cached in private fields.
Imports System.Drawing.Imaging

''' <summary>
''' Has only shared members, so it works as a static holder of images and is never instantiated for
''' its state.
''' </summary>
Friend NotInheritable Class IconResources

#Region "Properties"
    Public Shared SpareBitmapOt, SpareBitmapOu, SpareBitmapOv, SpareBitmapOw, SpareBitmapOx, SpareBitmapOy, SpareBitmapOz, SpareBitmapPa As Bitmap
    Public Shared FormMinimiseIcon, FormMinimiseHighlightIcon, FormMaximiseIcon, FormMaximiseHighlightIcon, FormRestoreIcon, FormRestoreHighlightIcon, FormCloseIcon, FormCloseHighlightIcon As Bitmap
    Public Shared AppIcon, AppIconSmall As Icon
    Public Shared AppBitmapSmall, SpareBitmapPm As Bitmap
    ''' <summary>
    ''' Each array here is declared with upper bound 1, which gives slots 0 and 1, and the code in
    ''' this class assigns only slot 0. ReadOnly fixes the array reference but not its elements, so
    ''' callers can still set either slot.
    ''' </summary>
    Public Shared ReadOnly BrowseBackIcons(1), SpareIconsPo(1), SpareIconsPp(1), BrowseForwardIcons(1), SpareIconsPr(1), SpareIconsPs(1), PanelLayoutIcons(1), SpareIconsPu(1), DownloadButtonIcons(1), NotificationsIcons(1), SpareIconsPx(1), DeviceReadyIcons(1) As Bitmap
    Public Shared DeviceReadySmallIcon As Bitmap
    Public Shared ReadOnly SearchMenuButtonIcons(1), SpareIconsQb(1), SpareIconsQc(1) As Bitmap

    Public Shared TabPinnedIcon As Bitmap
    Public Shared SpareBitmapQe As Bitmap

    ''' <summary>
    ''' LoadLibraryIcons fills slot 0 of these arrays on demand. MusicExplorerIcons,
    ''' SearchResultsIcons and PlaylistDirectoryIcons are the exceptions, because the constructor
    ''' sets them.
    ''' </summary>
    Public Shared ReadOnly MusicLibraryIcons(1), PodcastsIcons(1), AudioBooksIcons(1), VideoIcons(1), RadioIcons(1), InboxIcons(1), HistoryIcons(1), BookmarkIcons(1), SearchResultsIcons(1), PlaylistNowPlayingIcons(1), MusicExplorerIcons(1), PlaylistDirectoryIcons(1) As Bitmap
    Public Shared PlaylistDirectoryDarkIcon As Bitmap
    Public Shared LockIcon As Bitmap
    ''' <summary>
    ''' LoadLibraryIcons fills the four playlist arrays, while the constructor fills
    ''' UpcomingReleasesIcons(0) through the slim tinted loader.
    ''' </summary>
    Public Shared ReadOnly PlaylistAutoDjIcons(1), PlaylistIcons(1), PlaylistSmartIcons(1), PlaylistMixerIcons(1), UpcomingReleasesIcons(1) As Bitmap
    Public Shared SpareBitmapQy As Bitmap
    Public Shared SpareBitmapQz As Bitmap
    Public Shared ReadOnly VisualiserIcons(1) As Bitmap
    Public Shared SettingsIcon, FilterIcon As Bitmap
    Public Shared AlertIcon, SpareBitmapRe, DragIcon, RefreshIcon, WaitIndicatorSmallFrame0, WaitIndicatorSmallFrame30, WaitIndicatorSmallFrame60, WaitIndicatorLargeFrame0, WaitIndicatorLargeFrame30, WaitIndicatorLargeFrame60, SpareBitmapRn As Bitmap
    Public Shared SpareBitmapRo, ArtistIconLarge As Bitmap
    Public Shared IsCompactLayout As Boolean = False
    Public Shared UnknownVideoIcon, GenreIconLarge, SpareBitmapRt, SpareBitmapRu, PodcastsAllUnlistenedIcon, PodcastsRecentlyUpdatedIcon, RssFeedIcon As Bitmap
    Public Shared CompactNowPlayingIcon, CompactControlsBitmap As Bitmap
    Public Shared CompactShadowedControlsBitmap, CompactShadowedCloseHighlight, CompactShadowedRestoreHighlight, CompactShadowedMinimiseHighlight, QueueLastIcon As Bitmap
    ''' <summary>
    ''' The constructor sets this to True only when themed icons are in use, which is the same
    ''' condition under which the four playing-alert bitmaps below are loaded.
    ''' </summary>
    Public Shared IsPlayingAlertLoaded As Boolean = False
    Public Shared PlayingAlertIcon, PlayingAlertIconMirrored, PlayingAlertPausedIcon, PlayingAlertPausedIconMirrored As Bitmap
    Public Shared FileInfoAlertIcon As Bitmap
    Public Shared DeleteIcon As Bitmap
    Public Shared SpareFlagSm As Boolean
    Public Shared DownloadingIcon, DownloadNewReadyIcon, OpenMenuSmallIcon, LibraryExplorerAlbumIcon, LastFmOnIcon, LastFmOffIcon, LastFmLoginFailedIcon, LastFmLoveIcon, LastFmLoveOverlayBase, LastFmNotLoveIcon As Bitmap
    Public Shared IsFolderIconsLoaded As Boolean = False
    Public Shared LastFmBanIcon, LastFmNotBanIcon As Bitmap
    Public Shared LastFmNotBanBrightIcon As Bitmap
    Public Shared ExtraIcons() As Bitmap
    Public Shared PlayerToggleRightPanelIcon, PlayerSearchIcon As Bitmap
    Public Shared LastFmLoveAlias As Bitmap
    Public Shared LastFmNotLoveAlias As Bitmap
    Public Shared IsDarkLayout As Boolean = False
    Public Shared SaveButtonIcon, SpareBitmapTi, SpareBitmapTj, SpareBitmapTk, PdfIcon, ExternalWebsiteIcon, WebsiteIcon, SoundCloudIcon, SoundCloudDownloadIcon, ITunesIcon, ITunesLogo, LargeTickIcon, SpareBitmapTt, PanelLayoutIndicatorIcon, HomeIcon, StorageNetworkDriveIcon As Bitmap
    Public Shared ReadOnly FolderIcons(1) As Bitmap
    ''' <summary>
    ''' This is True only on the themed-icon path, where PlaylistDirectoryIcons(0) is the same
    ''' bitmap object as FolderIcons(0).
    ''' </summary>
    Public Shared UsesFolderForPlaylistDirectory As Boolean
    Public Shared DownloadsFolderIcon, StorageIcon, StoragePortableDeviceLargeIcon As Bitmap
    ''' <summary>
    ''' Cache for GetPortableDeviceIconSmall, built from StoragePortableDeviceLargeIcon on the first
    ''' call.
    ''' </summary>
    Private Shared PortableDeviceSmallCache As Bitmap
    Public Shared StorageUsbDriveIcon, StorageWpdDeviceIcon, StorageWpdDeviceLargeIcon, StorageOpticalDriveIcon, SelectorIcon, ExpandIcon, ExpandSolidIcon, CollapseIcon, ExpandIconAlt, CollapseIconAlt As Bitmap
    ''' <summary>
    ''' Shared field initializers run before the shared constructor body, so this square bitmap,
    ''' ScaleTable(20) on each side, exists before any resource loads. DisplayScale must therefore
    ''' be usable when the class is first touched.
    ''' </summary>
    Public Shared ReadOnly BlankIcon As New Bitmap(DisplayScale.ScaleTable(20), DisplayScale.ScaleTable(20))
    Public Shared MoveUpIcon, SpareBitmapUp, SpareBitmapUq, MoveDownIcon, SpareBitmapUs, SpareBitmapUt, CheckTickSmallIcon, CheckTickSmallDisabledIcon, CheckUnknownIcon, ZeroRatingIcon, Star12Icon, Star16Icon As Bitmap
    Public Shared MiniPlayerLastFmLoveIcon As Bitmap
    Public Shared IsMiniPlayerReady As Boolean = False
    Public Shared SpareBitmapVc, MiniPlayerLastFmNotLoveIcon, LastFmBanAlias, LastFmNotBanAlias, MiniPlayerMinimiseIcon, MiniPlayerMaximiseIcon, MiniPlayerCloseIcon As Bitmap
    ''' <summary>
    ''' These are Icon objects rather than bitmaps, and the constructor chooses the light or dark 24
    ''' set for all of them through one name suffix.
    ''' </summary>
    Public Shared PlayPrevTrackIcon, PlayIcon, PlayPauseIcon, PlayStopIcon, PlayNextTrackIcon, RatingPlusIcon, RatingMinusIcon, PlayVolumePlusIcon, PlayVolumeMinusIcon, PlayVolumeMuteOnIcon, PlayVolumeMuteOffIcon, LastFmLoveThemedIcon, LastFmNotLoveThemedIcon, PlayShuffleOnIcon, PlayShuffleOffIcon As Icon

    ''' <summary>
    ''' The constructor and LoadLibraryIcons both use this shared loader. LoadLibraryIcons releases
    ''' it and sets it to Nothing, and the other loading methods here create their own loader
    ''' instead.
    ''' </summary>
    Private Shared ResourceLoader As ImageResources
    Private Shared SplashScreenImage As Bitmap
    ''' <summary>
    ''' BuildLastFmIcons sets this at its start, so the three getters that test it build the derived
    ''' Last.fm bitmaps only once.
    ''' </summary>
    Private Shared LastFmIconsBuilt As Boolean = False
    Private Shared LastFmLoveOverlay As Bitmap = Nothing
    Private Shared LastFmLoveMirrored As Bitmap = Nothing
    Private Shared LastFmNotLoveLeft As Bitmap = Nothing
    Private Shared LastFmNotLoveRight As Bitmap = Nothing
    Private Shared LastFmNotBanBrightMirrored As Bitmap = Nothing
#End Region

    ''' <summary>
    ''' Runs once, on the first access to any shared member. Whichever caller touches the class
    ''' first therefore pays for loading nearly every image, and needs Settings, DisplayScale and
    ''' the BarImageRenderer skin colours to be ready.
    ''' </summary>
    Shared Sub New()
        ResourceLoader = New ImageResources()
        AppIcon = DirectCast(ResourceLoader.GetObject("MusicBee"), Icon)
        ' The small icon and the small bitmap are derived in turn from AppIcon, so AppIcon must
        ' load first. Both are squares of DisplayScale.BaseUnit.
        AppIconSmall = New Icon(AppIcon, DisplayScale.BaseUnit, DisplayScale.BaseUnit)
        AppBitmapSmall = ImageLoader.ResizeImage(AppIconSmall, New Size(DisplayScale.BaseUnit, DisplayScale.BaseUnit))
        ' The untinted splash loads eagerly only when it will be shown or setup is needed.
        ' Otherwise GetSplashScreen loads a tinted one on demand.
        If Settings.ShowSplashScreen OrElse SettingsLoader.NeedsSetup Then
            SetSplashScreen(ResourceLoader.GetPreferredBitmap("SplashScreen"))
        End If
        FormMinimiseIcon = ResourceLoader.GetPreferredBitmap("FormMinimiseSlim")
        FormMinimiseHighlightIcon = ResourceLoader.GetPreferredBitmap("FormMinimiseHighlightSlim")
        FormMaximiseIcon = ResourceLoader.GetPreferredBitmap("FormMaximiseSlim")
        FormMaximiseHighlightIcon = ResourceLoader.GetPreferredBitmap("FormMaximiseHighlightSlim")
        FormRestoreIcon = ResourceLoader.GetPreferredBitmap("FormRestoreSlim")
        FormRestoreHighlightIcon = ResourceLoader.GetPreferredBitmap("FormRestoreHighlightSlim")
        FormCloseIcon = ResourceLoader.GetPreferredBitmap("FormCloseSlim")
        FormCloseHighlightIcon = ResourceLoader.GetPreferredBitmap("FormCloseHighlightSlim")
        WaitIndicatorSmallFrame0 = ResourceLoader.GetBitmap("WaitIndicatorSmall0")
        WaitIndicatorSmallFrame30 = ResourceLoader.GetBitmap("WaitIndicatorSmall30")
        WaitIndicatorSmallFrame60 = ResourceLoader.GetBitmap("WaitIndicatorSmall60")
        WaitIndicatorLargeFrame0 = ResourceLoader.GetBitmap("WaitIndicatorLarge0")
        WaitIndicatorLargeFrame30 = ResourceLoader.GetBitmap("WaitIndicatorLarge30")
        WaitIndicatorLargeFrame60 = ResourceLoader.GetBitmap("WaitIndicatorLarge60")
        SelectorIcon = ResourceLoader.GetTintedBitmap("Selector")
        ExpandIcon = ResourceLoader.GetTintedBitmap("Expand")
        ExpandSolidIcon = ResourceLoader.GetTintedBitmap("ExpandSolid")
        ' The Alt variants are separate copies stamped with the display DPI as their resolution,
        ' so ExpandIcon and CollapseIcon keep the resolution the loader gave them.
        ExpandIconAlt = ImageLoader.CreateImageCopy(ExpandIcon)
        ExpandIconAlt.SetResolution(DisplayScale.Dpi, DisplayScale.Dpi)
        CollapseIcon = ResourceLoader.GetTintedBitmap("Collapse")
        CollapseIconAlt = ImageLoader.CreateImageCopy(CollapseIcon)
        CollapseIconAlt.SetResolution(DisplayScale.Dpi, DisplayScale.Dpi)
        MoveUpIcon = ResourceLoader.GetTintedBitmap("MoveUp")
        MoveDownIcon = ResourceLoader.GetTintedBitmap("MoveDown")
        CheckTickSmallIcon = ResourceLoader.GetTintedBitmap("SmallCheckTick")
        CheckTickSmallDisabledIcon = ResourceLoader.GetTintedBitmap("SmallCheckTickDisabled")
        CheckUnknownIcon = ResourceLoader.GetTintedBitmap("CheckUnknown")
        WebsiteIcon = ResourceLoader.GetPreferredBitmap("Website12x12")
        SoundCloudIcon = ResourceLoader.GetPreferredBitmap("SoundCloud12x12")
        SoundCloudDownloadIcon = ResourceLoader.GetPreferredBitmap("SoundCloudDL12x12")
        ITunesIcon = ResourceLoader.GetPreferredBitmap("iTunes12x12")
        ITunesLogo = ResourceLoader.GetPreferredBitmap("iTunesLogo")
        BrowseBackIcons(0) = ResourceLoader.GetTintedBitmap("BrowseBack")
        BrowseForwardIcons(0) = ResourceLoader.GetTintedBitmap("BrowseForward")
        PanelLayoutIcons(0) = ResourceLoader.GetTintedBitmap("PanelLayout")
        NotificationsIcons(0) = ResourceLoader.GetTintedBitmap("Notifications")
        DeviceReadyIcons(0) = ResourceLoader.GetTintedBitmap("DeviceReady")
        DeviceReadySmallIcon = ResourceLoader.GetTintedBitmap("DeviceReadySmall")
        DownloadButtonIcons(0) = ResourceLoader.GetTintedBitmap("DownloadButton")
        SearchMenuButtonIcons(0) = ResourceLoader.GetTintedBitmap("SearchMenuButton")
        SearchResultsIcons(0) = ResourceLoader.GetTintedBitmap("SearchResults")
        CompactNowPlayingIcon = ResourceLoader.GetTintedBitmap("CompactNowPlaying")
        If BarImageRenderer.DisplayConfig.UseThemedIcons Then
            IsPlayingAlertLoaded = True
            PlayingAlertIcon = ResourceLoader.GetTintedBitmap("PlayingAlert")
            PlayingAlertPausedIcon = ResourceLoader.GetTintedBitmap("PlayingAlertPaused")
            ' The mirrored fields first point at the same bitmaps as the normal ones, and they
            ' stay shared when the skin sets no playing-alert colour.
            PlayingAlertIconMirrored = PlayingAlertIcon
            PlayingAlertPausedIconMirrored = PlayingAlertPausedIcon
            If Not BarImageRenderer.SkinColors.PlayingAlert.Normal.ForeColor.IsEmpty Then
                ' TintImage recolours in place. The mirrored fields still refer to the same
                ' objects at this point, so the copies made two lines below start from the already
                ' tinted images and are then recoloured with the highlight fore colours. Only the
                ' PlayingAlert normal colour is tested, and the paused colours are used as they
                ' are.
                ImageLoader.TintImage(PlayingAlertIcon, BarImageRenderer.SkinColors.PlayingAlert.Normal.ForeColor)
                ImageLoader.TintImage(PlayingAlertPausedIcon, BarImageRenderer.SkinColors.PlayingAlertPaused.Normal.ForeColor)
                PlayingAlertIconMirrored = ImageLoader.CreateImageCopy(PlayingAlertIconMirrored, BarImageRenderer.SkinColors.PlayingAlert.Highlight.ForeColor)
                PlayingAlertPausedIconMirrored = ImageLoader.CreateImageCopy(PlayingAlertPausedIconMirrored, BarImageRenderer.SkinColors.PlayingAlertPaused.Highlight.ForeColor)
            End If
        End If
        GenreIconLarge = ResourceLoader.GetBitmap("GenreIconLarge")
        DragIcon = ResourceLoader.GetTintedBitmap("DragIcon")
        FileInfoAlertIcon = ResourceLoader.GetTintedBitmap("FileInfoAlert")
        DownloadingIcon = ResourceLoader.GetTintedBitmap("Downloading")
        DownloadNewReadyIcon = ResourceLoader.GetTintedBitmap("DownloadNewReady")
        OpenMenuSmallIcon = ResourceLoader.GetTintedBitmap("OpenMenuSmall")
        AlertIcon = ResourceLoader.GetPreferredBitmap("AlertIcon")
        SettingsIcon = ResourceLoader.GetTintedBitmap("Settings")
        FilterIcon = ResourceLoader.GetPreferredBitmap("Filter")
        ' Filter is loaded as the preferred, untinted bitmap and then tinted with the main-panel
        ' icon colour instead of going through GetTintedBitmap.
        ImageLoader.TintImage(FilterIcon, BarImageRenderer.SkinColors.MainPanel.Icons.Normal.ForeColor)
        PdfIcon = ResourceLoader.GetPreferredBitmap("PdfIcon")
        TabPinnedIcon = ResourceLoader.GetTintedBitmap("TabPinned")
        PlayerSearchIcon = ResourceLoader.GetTintedBitmap("PlayerSearch")
        PlayerToggleRightPanelIcon = ResourceLoader.GetTintedBitmap("PlayerToggleRightPanel")
        LastFmOnIcon = ResourceLoader.GetTintedBitmap("LastFmOn")
        LastFmOffIcon = ResourceLoader.GetTintedBitmap("LastFmOff")
        LastFmLoginFailedIcon = ResourceLoader.GetTintedBitmap("LastFmLoginFailed")
        LastFmLoveIcon = ResourceLoader.GetPreferredBitmap("LastFmLove")
        LastFmNotLoveIcon = ResourceLoader.GetTintedBitmap("LastFmNotLove")
        LastFmBanIcon = ResourceLoader.GetTintedBitmap("LastFmBan")
        LastFmNotBanIcon = ResourceLoader.GetTintedBitmap("LastFmNotBan")
        LastFmNotBanBrightIcon = ResourceLoader.GetTintedBitmap("LastFmNotBanBright")
        MusicExplorerIcons(0) = ResourceLoader.GetTintedBitmap("MusicExplorer")
        UpcomingReleasesIcons(0) = ResourceLoader.GetTintedSlimBitmap("UpcomingReleases")
        VisualiserIcons(0) = ResourceLoader.GetTintedBitmap("Visualiser")
        QueueLastIcon = ResourceLoader.GetPreferredBitmap("QueueLast")
        ' These aliases hold references to the very bitmaps just loaded, not copies, so tinting or
        ' disposing one affects the other.
        LastFmLoveAlias = LastFmLoveIcon
        LastFmNotLoveAlias = LastFmNotLoveIcon
        MiniPlayerLastFmLoveIcon = LastFmLoveIcon
        LastFmBanAlias = LastFmBanIcon
        LastFmNotBanAlias = LastFmNotBanIcon
        LibraryExplorerAlbumIcon = ResourceLoader.GetTintedBitmap("LibraryExplorerAlbum")
        LargeTickIcon = ResourceLoader.GetTintedBitmap("LargeTick")
        PanelLayoutIndicatorIcon = ResourceLoader.GetBitmap("PanelLayoutIndicator")
        HomeIcon = ResourceLoader.GetPreferredBitmap("Home")
        FolderIcons(0) = ResourceLoader.GetTintedBitmap("Folder")
        ' With themed icons the playlist directory reuses the tinted folder bitmap. Otherwise both
        ' playlist-directory images are loaded, and the folder icon is replaced by the shell icon
        ' of the default folder.
        If BarImageRenderer.DisplayConfig.UseThemedIcons Then
            UsesFolderForPlaylistDirectory = True
            PlaylistDirectoryIcons(0) = FolderIcons(0)
        Else
            PlaylistDirectoryIcons(0) = ResourceLoader.GetTintedBitmap("PlaylistDirectory")
            PlaylistDirectoryDarkIcon = ResourceLoader.GetTintedBitmap("PlaylistDirectoryDark")
            ' Any exception from GetFolderIcon is discarded, which leaves the tinted Folder
            ' resource in FolderIcons(0).
            Try
                FolderIcons(0) = FileServices.GetFolderIcon(AppEnvironment.DefaultFolder, True)
            Catch ex As Exception
            End Try
        End If
        DownloadsFolderIcon = ResourceLoader.GetTintedSlimBitmap("DownloadsFolder")
        StorageIcon = ResourceLoader.GetTintedSlimBitmap("Storage")
        StorageNetworkDriveIcon = ResourceLoader.GetTintedSlimBitmap("StorageNetworkDrive")
        StorageUsbDriveIcon = ResourceLoader.GetTintedSlimBitmap("StorageUsbDrive")
        StorageWpdDeviceIcon = ResourceLoader.GetTintedSlimBitmap("StorageWpdDevice")
        StorageOpticalDriveIcon = ResourceLoader.GetTintedSlimBitmap("StorageOpticalDrive")
        StorageWpdDeviceLargeIcon = ResourceLoader.GetPreferredBitmap("StorageWpdDeviceLarge")
        StoragePortableDeviceLargeIcon = ResourceLoader.GetPreferredBitmap("StoragePortableDeviceLarge")
        ZeroRatingIcon = ResourceLoader.GetTintedBitmap("ZeroRating")
        Star12Icon = ResourceLoader.GetTintedBitmap("Star12")
        Star16Icon = ResourceLoader.GetBitmap("Star16")
        UnknownVideoIcon = ResourceLoader.GetBitmap("UnknownVideo")
        ArtistIconLarge = ResourceLoader.GetBitmap("ArtistIconLarge")
        PodcastsAllUnlistenedIcon = ResourceLoader.GetBitmap("PodcastsAllUnlistened")
        PodcastsRecentlyUpdatedIcon = ResourceLoader.GetBitmap("PodcastsRecentlyUpdated")
        RssFeedIcon = ResourceLoader.GetBitmap("RssFeed")
        DeleteIcon = ResourceLoader.GetTintedBitmap("Delete")
        SaveButtonIcon = ResourceLoader.GetTintedBitmap("SaveButton")
        ExternalWebsiteIcon = ResourceLoader.GetTintedBitmap("ExternalWebsite")
        RefreshIcon = ResourceLoader.GetTintedBitmap("RefreshIcon")
        ' With light icons, for example, the play icon is loaded under the name Play_Light_24;
        ' otherwise it is Play_Dark_24.
        Dim suffix As String = If(AppEnvironment.UseLightIcons, "_Light_24", "_Dark_24")
        PlayPrevTrackIcon = ResourceLoader.GetIcon("PlayPrevTrack" & suffix)
        PlayIcon = ResourceLoader.GetIcon("Play" & suffix)
        PlayPauseIcon = ResourceLoader.GetIcon("PlayPause" & suffix)
        PlayStopIcon = ResourceLoader.GetIcon("PlayStop" & suffix)
        PlayNextTrackIcon = ResourceLoader.GetIcon("PlayNextTrack" & suffix)
        PlayVolumeMinusIcon = ResourceLoader.GetIcon("PlayVolumeMinus" & suffix)
        PlayVolumePlusIcon = ResourceLoader.GetIcon("PlayVolumePlus" & suffix)
        PlayVolumeMuteOnIcon = ResourceLoader.GetIcon("PlayVolumeMuteOn" & suffix)
        PlayVolumeMuteOffIcon = ResourceLoader.GetIcon("PlayVolumeMuteOff" & suffix)
        PlayShuffleOnIcon = ResourceLoader.GetIcon("PlayShuffleOn" & suffix)
        PlayShuffleOffIcon = ResourceLoader.GetIcon("PlayShuffleOff" & suffix)
        RatingMinusIcon = ResourceLoader.GetIcon("RatingMinus" & suffix)
        RatingPlusIcon = ResourceLoader.GetIcon("RatingPlus" & suffix)
        LastFmLoveThemedIcon = ResourceLoader.GetIcon("LastFmLove" & suffix)
        LastFmNotLoveThemedIcon = ResourceLoader.GetIcon("LastFmNotLove" & suffix)
    End Sub

#Region "Private access helpers"
    ''' <summary>
    ''' This uses its own loader and releases it straight away. The splash is tinted here,
    ''' while the constructor stores the preferred untinted bitmap when the splash is shown at
    ''' startup.
    ''' </summary>
    Public Shared Function GetSplashScreen() As Bitmap
        ' The splash is loaded once. After SetSplashScreen stores a bitmap, that bitmap is
        ' returned instead, and storing Nothing makes the next call reload it.
        If SplashScreenImage Is Nothing Then
            Dim loader As New ImageResources()
            SplashScreenImage = loader.GetTintedBitmap("SplashScreen")
            loader.ReleaseAllResources()
        End If
        Return SplashScreenImage
    End Function

    ''' <summary>
    ''' Replaces the cached splash reference without disposing the previous bitmap.
    ''' </summary>
    Public Shared Sub SetSplashScreen(ByVal img As Bitmap)
        SplashScreenImage = img
    End Sub

    ''' <summary>
    ''' Composes the three compact window buttons into one strip image, builds a matching shadowed
    ''' strip, and keeps three separate shadowed highlight images.
    ''' </summary>
    Public Shared Sub BuildCompactControlIcons()
        ' CompactControlsBitmap is the first field assigned below, so finding it set means the
        ' build has already started and the call returns at once.
        If CompactControlsBitmap IsNot Nothing Then Return
        Dim loader As New ImageResources
        ' The strip is ScaleTable(48) wide and ScaleTable(12) high, in premultiplied 32-bit ARGB.
        CompactControlsBitmap = New Bitmap(DisplayScale.ScaleTable(48), DisplayScale.ScaleTable(12), PixelFormat.Format32bppPArgb)
        Using g As Graphics = Graphics.FromImage(CompactControlsBitmap)
            Using controlsClose As Bitmap = loader.GetTintedBitmap("CompactControlsClose")
                Using controlsMinimise As Bitmap = loader.GetTintedBitmap("CompactControlsMinimise")
                    Using controlsRestore As Bitmap = loader.GetTintedBitmap("CompactControlsRestore")
                        ' Buttons go left to right at x offsets 0, ScaleTable(17) and
                        ' ScaleTable(17) + ScaleTable(20), which is 0, 17 and 37 in table units.
                        ' The Using blocks dispose each source piece once its pixels are drawn
                        ' into the strip.
                        g.DrawImage(controlsMinimise, New Point(0, 0))
                        Dim px As Integer = DisplayScale.ScaleTable(17)
                        g.DrawImage(controlsRestore, New Point(px, 0))
                        g.DrawImage(controlsClose, New Point(px + DisplayScale.ScaleTable(20), 0))
                    End Using
                End Using
            End Using
        End Using
        ' The shadowed strip uses the same size and offsets, drawn from the shadowed pieces.
        CompactShadowedControlsBitmap = New Bitmap(DisplayScale.ScaleTable(48), DisplayScale.ScaleTable(12), PixelFormat.Format32bppPArgb)
        Using g As Graphics = Graphics.FromImage(CompactShadowedControlsBitmap)
            Using controlsShadowedClose As Bitmap = loader.GetTintedBitmap("CompactShadowedControlsClose")
                Using controlsShadowedMinimise As Bitmap = loader.GetTintedBitmap("CompactShadowedControlsMinimise")
                    Using controlsShadowedRestore As Bitmap = loader.GetTintedBitmap("CompactShadowedControlsRestore")
                        g.DrawImage(controlsShadowedMinimise, New Point(0, 0))
                        Dim px As Integer = DisplayScale.ScaleTable(17)
                        g.DrawImage(controlsShadowedRestore, New Point(px, 0))
                        g.DrawImage(controlsShadowedClose, New Point(px + DisplayScale.ScaleTable(20), 0))
                    End Using
                End Using
            End Using
        End Using
        ' The highlight images are stored in shared fields, so they are kept instead of being
        ' disposed like the strip pieces.
        CompactShadowedRestoreHighlight = loader.GetTintedBitmap("CompactShadowedControlsRestoreHighlight")
        CompactShadowedMinimiseHighlight = loader.GetTintedBitmap("CompactShadowedControlsMinimiseHighlight")
        CompactShadowedCloseHighlight = loader.GetTintedBitmap("CompactShadowedControlsCloseHighlight")
        ' Releases the loader this method created for itself.
        loader.ReleaseAllResources()
    End Sub

    Public Shared Function GetPortableDeviceIconSmall() As Bitmap
        ' Resized once to a BaseUnit square from the large portable-device icon, which the
        ' constructor sets, and then reused.
        If PortableDeviceSmallCache Is Nothing Then PortableDeviceSmallCache = ImageLoader.ResizeImage(StoragePortableDeviceLargeIcon, New Size(DisplayScale.BaseUnit, DisplayScale.BaseUnit), False)
        Return PortableDeviceSmallCache
    End Function

    ''' <summary>
    ''' Each slot loads only while it is still Nothing, so images already placed are kept.
    ''' </summary>
    Public Shared Sub LoadLibraryIcons()
        If MusicLibraryIcons(0) Is Nothing Then MusicLibraryIcons(0) = ResourceLoader.GetTintedBitmap("MusicLibrary")
        If BookmarkIcons(0) Is Nothing Then BookmarkIcons(0) = ResourceLoader.GetTintedBitmap("Bookmark")
        If PodcastsIcons(0) Is Nothing Then PodcastsIcons(0) = ResourceLoader.GetTintedBitmap("Podcasts")
        If AudioBooksIcons(0) Is Nothing Then AudioBooksIcons(0) = ResourceLoader.GetTintedBitmap("AudioBooks")
        If VideoIcons(0) Is Nothing Then VideoIcons(0) = ResourceLoader.GetTintedBitmap("Video")
        If RadioIcons(0) Is Nothing Then RadioIcons(0) = ResourceLoader.GetTintedBitmap("Radio")
        If InboxIcons(0) Is Nothing Then InboxIcons(0) = ResourceLoader.GetTintedBitmap("Inbox")
        If HistoryIcons(0) Is Nothing Then HistoryIcons(0) = ResourceLoader.GetTintedBitmap("History")
        If PlaylistNowPlayingIcons(0) Is Nothing Then PlaylistNowPlayingIcons(0) = ResourceLoader.GetTintedBitmap("PlaylistNowPlaying")
        If PlaylistAutoDjIcons(0) Is Nothing Then PlaylistAutoDjIcons(0) = ResourceLoader.GetTintedBitmap("PlaylistAutoDj")
        If PlaylistIcons(0) Is Nothing Then PlaylistIcons(0) = ResourceLoader.GetTintedBitmap("Playlist")
        If PlaylistSmartIcons(0) Is Nothing Then PlaylistSmartIcons(0) = ResourceLoader.GetTintedBitmap("PlaylistSmart")
        If PlaylistMixerIcons(0) Is Nothing Then PlaylistMixerIcons(0) = ResourceLoader.GetTintedBitmap("PlaylistMixer")
        If LockIcon Is Nothing Then
            ' The loader tints Lock, and it is then tinted again with the main-panel icon colour.
            LockIcon = ResourceLoader.GetTintedBitmap("Lock")
            ImageLoader.TintImage(LockIcon, BarImageRenderer.SkinColors.MainPanel.Icons.Normal.ForeColor)
        End If
        ' The shared loader is released and cleared last. The Nothing check skips the release if
        ' it has already happened.
        If ResourceLoader IsNot Nothing Then
            ResourceLoader.ReleaseAllResources()
            ResourceLoader = Nothing
        End If
    End Sub
#End Region

#Region "Lazy access"
    ''' <summary>
    ''' Tests the cached bitmap itself instead of LastFmIconsBuilt. BuildLastFmIcons fills it along
    ''' with the other derived images.
    ''' </summary>
    Public Shared Function GetLastFmLoveMirrored() As Bitmap
        If LastFmLoveMirrored Is Nothing Then BuildLastFmIcons()
        Return LastFmLoveMirrored
    End Function

    Public Shared Function GetLastFmLoveOverlay() As Bitmap
        ' The flag is tested instead of the field because LastFmLoveOverlay can remain Nothing
        ' after a completed build.
        If Not LastFmIconsBuilt Then
            BuildLastFmIcons()
        End If
        Return LastFmLoveOverlay
    End Function

    Public Shared Function GetLastFmNotLoveLeft() As Bitmap
        If Not LastFmIconsBuilt Then
            BuildLastFmIcons()
        End If
        Return LastFmNotLoveLeft
    End Function

    Public Shared Function GetLastFmNotLoveRight() As Bitmap
        If Not LastFmIconsBuilt Then
            BuildLastFmIcons()
        End If
        Return LastFmNotLoveRight
    End Function

    ''' <summary>
    ''' Cached apart from BuildLastFmIcons. When the skin has no highlight fore colour, the cache
    ''' holds LastFmNotBanBrightIcon itself.
    ''' </summary>
    Public Shared Function GetLastFmNotBanBrightMirrored() As Bitmap
        If LastFmNotBanBrightMirrored Is Nothing Then
            LastFmNotBanBrightMirrored = ApplyHighlightColor(LastFmNotBanBrightIcon)
        End If
        Return LastFmNotBanBrightMirrored
    End Function

    Private Shared Sub BuildLastFmIcons()
        LastFmIconsBuilt = True
        ' Both not-love variants are copies of the same icon, recoloured with the alternate
        ' button's highlight and pressed back colours.
        LastFmNotLoveLeft = ImageLoader.CreateImageCopy(LastFmNotLoveIcon, BarImageRenderer.SkinColors.MainPanel.ButtonAlt.Highlight.BackColor)
        LastFmNotLoveRight = ImageLoader.CreateImageCopy(LastFmNotLoveIcon, BarImageRenderer.SkinColors.MainPanel.ButtonAlt.Pressed.BackColor)
        LastFmLoveMirrored = ApplyHighlightColor(LastFmLoveIcon)
        ' If no pressed fore colour is set, or no base overlay exists, the overlay is the base
        ' reference itself (possibly Nothing) instead of a recoloured copy.
        If BarImageRenderer.SkinColors.MainPanel.ButtonMain.Pressed.ForeColor.IsEmpty OrElse LastFmLoveOverlayBase Is Nothing Then
            LastFmLoveOverlay = LastFmLoveOverlayBase
        Else
            LastFmLoveOverlay = ImageLoader.CreateImageCopy(LastFmLoveOverlayBase, BarImageRenderer.SkinColors.MainPanel.ButtonMain.Pressed.ForeColor)
        End If
    End Sub

    ''' <summary>
    ''' Returns a copy recoloured with the alternate button's highlight fore colour, or the input
    ''' bitmap itself when that colour is empty. A caller therefore cannot assume it owns a separate
    ''' image.
    ''' </summary>
    Private Shared Function ApplyHighlightColor(ByVal image As Bitmap) As Bitmap
        If Not BarImageRenderer.SkinColors.MainPanel.ButtonAlt.Highlight.ForeColor.IsEmpty Then
            Return ImageLoader.CreateImageCopy(image, BarImageRenderer.SkinColors.MainPanel.ButtonAlt.Highlight.ForeColor)
        Else
            Return image
        End If
    End Function

    Public Shared Sub LoadMiniPlayerIcons()
        ' Uses its own short-lived loader, because LoadLibraryIcons may already have released the
        ' shared one.
        Dim loader As New ImageResources()
        ' The not-love icon loads only once. The close, minimise and maximise icons reload on
        ' every call and replace the previous references.
        If MiniPlayerLastFmNotLoveIcon Is Nothing Then MiniPlayerLastFmNotLoveIcon = loader.GetTintedBitmap("MiniPlayerLastFmNotLove")
        MiniPlayerCloseIcon = loader.GetTintedBitmap("MiniPlayerClose")
        MiniPlayerMinimiseIcon = loader.GetTintedBitmap("MiniPlayerMinimise")
        MiniPlayerMaximiseIcon = loader.GetTintedBitmap("MiniPlayerMaximise")
        loader.ReleaseAllResources()
    End Sub
#End Region

End Class
