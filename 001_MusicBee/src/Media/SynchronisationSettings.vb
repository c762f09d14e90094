Namespace Media

    ''' <summary>
    ''' How the player synchronises with one device: what it copies, how it names and converts the
    ''' files, and which playlists, podcasts and artwork go along. Settings.StorageSettings loads and
    ''' saves one for each configured device.
    ''' </summary>
    Friend NotInheritable Class SynchronisationSettings

        Public AutoSynchronise As Boolean
        Public Codec As FileCodec
        Public EncodingCategory As FileEncodingCategory
        Public ConvertUnsupportedFormatsOnly As Boolean
        Public ConvertLosslessFormatsOnly As Boolean
        Public ConvertExceptEnabled As Boolean
        Public ConvertExceptMinBitrate As Integer = 160
        Public DisableCueSheetSplit As Boolean
        Public ForceId3V23 As Boolean
        Public LevelVolume As Boolean
        Public LevelVolumeType As GainType
        Public ReplaceArtistWith As TagCode
        Public ArtworkLocation As PictureLocations
        Public ArtworkForceEmbed As Boolean
        Public ArtworkNamingRules As New FileNamingConvention(New NamingRule() {}, False)
        Public ArtworkSize As Size
        Public DeleteUnmatchedTargetFiles As Boolean
        Public ConfirmDeletion As Boolean
        Public FillDeviceWithShuffledTracks As Boolean
        Public SyncPlayCount2Way As Boolean = True
        Public SyncRating2Way As Boolean
        Public SyncPlaylists2Way As Boolean
        Public SyncToDatabase As Boolean
        ''' <summary>
        ''' Where the device's storage is, when not at the device's own root folder.
        ''' </summary>
        Public RootStoragePath As FolderLocation
        Public PreserveFilenames As Boolean
        Public MusicFolderPath As FolderLocation
        Public MusicNamingRules As New FileNamingConvention(New NamingRule() {}, False)
        Public PodcastFolderPath As FolderLocation
        ''' <summary>
        ''' Nothing when no podcast rules are set.
        ''' </summary>
        Public PodcastNamingRules As FileNamingConvention
        Public AudioBookRootFolderPath As FolderLocation
        Public AudioBookNamingRules As New FileNamingConvention(New NamingRule() {}, False)
        Public VideoRootFolderPath As FolderLocation
        Public VideoNamingRules As New FileNamingConvention(New NamingRule() {}, False)
        Public FileSource As FileSources
        Public SourceLibraryFilters As New List(Of String)
        Public SourceFolders As New FolderLocationCollection()
        Public PlaylistsSyncAll As Boolean
        Public SourcePlaylists As New FolderLocationCollection()
        Public PodcastsSyncAll As Boolean
        Public PodcastSubscriptions As New List(Of Url)
        Public UnplayedPodcastsOnly As Boolean
        Public MarkPodcastsAsListened As Boolean
        Public PlaylistCreateFolders As Boolean
        Public PlaylistFormat As PlaylistFormat
        Public PlaylistsRootFolderPath As FolderLocation
        Public PlaylistRelativePath As Boolean
        Public PlaylistTrackPathPrefix As String = ""

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The settings of a newly found device: a portable device keeps playlists in its own format.
        ''' </summary>
        Public Sub New(storage As Storage)
            If storage.PortableDeviceType = PortableDeviceType.WindowsPortableDevice Then PlaylistFormat = PlaylistFormat.NativeDevice
        End Sub

        ''' <summary>
        ''' The encoding profile the codec uses for the chosen category, for files converted on the
        ''' way to the device.
        ''' </summary>
        Public ReadOnly Property EncodingProfile As EncodingProfile
            Get
                Return Media.File.GetProfile(Codec).GetEncodingProfile(EncodingCategory)
            End Get
        End Property

        ''' <summary>
        ''' A copy to edit: the lists and naming rules are copied too, so the copy's changes don't
        ''' reach the device until it is assigned back.
        ''' </summary>
        Public Function Clone() As SynchronisationSettings
            Dim copy As SynchronisationSettings = DirectCast(MemberwiseClone(), SynchronisationSettings)
            copy.ArtworkNamingRules = New FileNamingConvention(ArtworkNamingRules, False)
            copy.MusicNamingRules = New FileNamingConvention(MusicNamingRules, False)
            If PodcastNamingRules IsNot Nothing Then copy.PodcastNamingRules = New FileNamingConvention(PodcastNamingRules, False)
            copy.AudioBookNamingRules = New FileNamingConvention(AudioBookNamingRules, False)
            copy.VideoNamingRules = New FileNamingConvention(VideoNamingRules, False)
            copy.SourceLibraryFilters = New List(Of String)(SourceLibraryFilters)
            copy.SourceFolders = New FolderLocationCollection(SourceFolders.GetValues())
            copy.SourcePlaylists = New FolderLocationCollection(SourcePlaylists.GetValues())
            copy.PodcastSubscriptions = New List(Of Url)(PodcastSubscriptions)
            Return copy
        End Function

    End Class

End Namespace
