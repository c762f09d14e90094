' Loads and saves the device settings: the MTP switch, folders treated as virtual devices, network
' drive mappings, and one Storage object with its SynchronisationSettings for each configured
' device. Load first pairs each drive letter marked as a virtual device with its volume name. For
' each stored device group, it then matches the stored id against those names, picks the Storage
' subclass from the stored type and the virtual-folder set, and fills a new settings object key by
' key. VirtualDeviceFolders must be filled before the device loop runs, because the subclass
' choice consults it. Save writes the same keys back for each device, and writes some of them only
' when they apply.
Imports System.ComponentModel
Imports MusicBee.Media

Namespace Settings
Class StorageSettings
  Public Shared EnableMtpDevice As Boolean = True
  ''' <summary>
  ''' Entries are compared with the given comparer, and HashSet.Add silently ignores an entry the
  ''' set already holds.
  ''' </summary>
  Public Shared ReadOnly VirtualDeviceFolders As New HashSet(Of FolderLocation)(FolderLocationComparer.OrdinalIgnoreCase)
  Public Shared ReadOnly NetworkDriveMappings As New List(Of FolderLocation)
  ''' <summary>
  ''' Load replaces this with a new list, unlike the two ReadOnly collections, which are cleared in
  ''' place. Save iterates it, so Load must have run before Save.
  ''' </summary>
  Public Shared DeviceConfiguration As List(Of Storage)

  Public Shared Sub Load(appSettings As ApplicationSettings)
    StorageSettings.EnableMtpDevice = appSettings.GetBoolean("SystemEnableMtpDevice")

    ' Local pairs of drive root and display id. They are used only to match stored device ids
    ' against currently marked virtual drives.
    Dim virtualDevices As New List(Of KeyValuePair(Of FolderLocation, String))
    VirtualDeviceFolders.Clear()
    For Each d As Char In appSettings.GetCharList("VirtualDevices.char")
      ' A stored character such as 'f' becomes the root "f:\". The fallback name below uses the
      ' upper-case letter, giving "... F".
      Dim devicePath As New FolderLocation(d & ":\")
      StorageSettings.VirtualDeviceFolders.Add(devicePath)
      Dim deviceId As String = Win32.NativeIO.Drive.GetVolumeName(CStr(devicePath))
      ' The translated "Virtual Device" label plus the letter is used only when the volume name
      ' comes back null or empty.
      If String.IsNullOrEmpty(deviceId) Then deviceId = Localisation.GetTranslation("Main.msg.ViDi", "Virtual Device") & " " & Char.ToUpper(d)
      virtualDevices.Add(New KeyValuePair(Of FolderLocation, String)(devicePath, deviceId))
    Next

    ' These folders join the virtual-folder set but not virtualDevices, so no stored device id is
    ' ever matched against them.
    For Each d As String In appSettings.GetStringList("VirtualDeviceFolders.string")
      StorageSettings.VirtualDeviceFolders.Add(New FolderLocation(d))
    Next

    NetworkDriveMappings.Clear()
    For Each d As String In appSettings.GetStringList("DriveMappings.string")
      ' Blank mapping entries are skipped rather than stored as empty locations.
      If String.IsNullOrEmpty(d) Then Continue For
      NetworkDriveMappings.Add(New FolderLocation(d))
    Next

    DeviceConfiguration = New List(Of Storage)
    For Each settings As List(Of XmlField) In appSettings.GetFilteredGroup("Devices.DeviceSettings")
      Dim name As String = appSettings.GetString("Devices.DeviceSettings.Name", settings)
      Dim deviceId As String = appSettings.GetString("Devices.DeviceSettings.DeviceId", settings)
      Dim rootPath As FolderLocation = New FolderLocation(appSettings.GetString("Devices.DeviceSettings.RootPath", settings))
      ' The stored DeviceId is compared with each virtual drive's name, ignoring case. On a match,
      ' the root, id and name of a fresh VirtualStorage over that drive replace the stored ones.
      ' For example, a stored id "Virtual Device F" matches drive f when f has no volume name. The
      ' loop does not stop at a match, so the last matching drive wins.
      For i As Integer = 0 To virtualDevices.Count - 1
        Dim virtualDevice = virtualDevices(i)
        If String.Compare(virtualDevice.Value, deviceId, StringComparison.OrdinalIgnoreCase) <> 0 Then Continue For

        With New VirtualStorage(virtualDevice.Key)
          rootPath = .RootFolderPath
          deviceId = .Id
          name = .DeviceName
        End With
      Next

      ' Type 1 selects a portable device and type 2 an iPod. Any other value gives MassStorage
      ' when the root is empty, or when the root is neither in VirtualDeviceFolders nor flagged
      ' VirtualDevice; otherwise it gives VirtualStorage. So a root "G:\" flagged VirtualDevice
      ' becomes VirtualStorage even if G is not listed.
      Dim deviceType As Integer = appSettings.GetInteger("Devices.DeviceSettings.DeviceType", settings)
      Dim d As Storage
      Select Case deviceType
        Case 1
          d = New WindowsPortableDevice
        Case 2
          d = New IpodDevice
        Case Else
          If rootPath.IsEmpty OrElse (Not VirtualDeviceFolders.Contains(rootPath) AndAlso Not appSettings.GetBoolean("Devices.DeviceSettings.VirtualDevice", settings)) Then
            d = New MassStorage
          Else
            d = New VirtualStorage(rootPath)
          End If
      End Select
      ' Assigned after construction, so the matched or stored values override whatever the
      ' constructor set.
      d.RootFolderPath = rootPath
      d.Id = deviceId
      d.DeviceName = name

      Dim ds = New SynchronisationSettings
      ds.AutoSynchronise = appSettings.GetBoolean("Devices.DeviceSettings.AutoSynchronise", settings)
      ds.Codec = CType(appSettings.GetInteger("Devices.DeviceSettings.Codec", settings), FileCodec)
      ds.EncodingCategory = CType(appSettings.GetInteger("Devices.DeviceSettings.EncodingCategory", settings), FileEncodingCategory)
      ds.ConvertUnsupportedFormatsOnly = appSettings.GetBoolean("Devices.DeviceSettings.ConvertUnsupportedFormatsOnly", settings)
      ds.ConvertLosslessFormatsOnly = appSettings.GetBoolean("Devices.DeviceSettings.ConvertLosslessFormatsOnly", settings)
      ds.ConvertExceptEnabled = appSettings.GetBoolean("Devices.DeviceSettings.ConvertExceptEnabled", settings)
      ds.ConvertExceptMinBitrate = appSettings.GetInteger("Devices.DeviceSettings.ConvertExceptMinBitrate", settings)
      ' A zero or negative stored bitrate is replaced by 160.
      If ds.ConvertExceptMinBitrate <= 0 Then ds.ConvertExceptMinBitrate = 160
      ds.DisableCueSheetSplit = appSettings.GetBoolean("Devices.DeviceSettings.DisableCueSheetSplit", settings)
      ds.ForceId3V23 = appSettings.GetBoolean("Devices.DeviceSettings.ForceId3V23", settings)
      ds.LevelVolume = appSettings.GetBoolean("Devices.DeviceSettings.LevelVolume", settings)
      ds.LevelVolumeType = CType(appSettings.GetInteger("Devices.DeviceSettings.LevelVolumeType", settings), GainType)
      ' When the sort-artist flag is set, it overrides the stored tag code. Save writes only the
      ' tag code, never this flag.
      ds.ReplaceArtistWith = If(appSettings.GetBoolean("Devices.DeviceSettings.ReplaceArtistWithSortArtist", settings), TagCode.SortArtist, appSettings.GetTagCode("Devices.DeviceSettings.ReplaceArtistWith", settings, 0))
      ds.ArtworkLocation = CType(appSettings.GetByte("Devices.DeviceSettings.ArtworkLocation", settings, 0), PictureLocations)
      ds.ArtworkForceEmbed = appSettings.GetBoolean("Devices.DeviceSettings.ArtworkForceEmbed", settings)
      ds.ArtworkNamingRules = New FileNamingConvention(appSettings.GetNamingRules("Devices.DeviceSettings.ArtworkNamingRules.NamingRule", settings), False)
      ds.ArtworkSize = New Size(appSettings.GetInteger("Devices.DeviceSettings.ArtworkSize.Width", settings), appSettings.GetInteger("Devices.DeviceSettings.ArtworkSize.Height", settings))
      ds.DeleteUnmatchedTargetFiles = appSettings.GetBoolean("Devices.DeviceSettings.DeleteUnmatchedTargetFiles", settings)
      ds.ConfirmDeletion = appSettings.GetBoolean("Devices.DeviceSettings.ConfirmDeletion", settings)
      ds.FillDeviceWithShuffledTracks = appSettings.GetBoolean("Devices.DeviceSettings.Shuffle", settings)
      ' The stored key is the negated "disable" form; Load and Save both invert it.
      ds.SyncPlayCount2Way = Not appSettings.GetBoolean("Devices.DeviceSettings.SyncDisablePlayCount2Way", settings)
      ds.SyncRating2Way = appSettings.GetBoolean("Devices.DeviceSettings.SyncRating2Way", settings)
      ds.SyncPlaylists2Way = appSettings.GetBoolean("Devices.DeviceSettings.SyncPlaylists2Way", settings)
      ds.SyncToDatabase = appSettings.GetBoolean("Devices.DeviceSettings.SyncToDatabase", settings)
      ds.RootStoragePath = New FolderLocation(appSettings.GetString("Devices.DeviceSettings.RootStoragePath", settings))
      ds.PreserveFilenames = appSettings.GetBoolean("Devices.DeviceSettings.PreserveFilenames", settings)
      ds.MusicFolderPath = New FolderLocation(appSettings.GetString("Devices.DeviceSettings.RootFolderPath", settings))
      ds.MusicNamingRules = New FileNamingConvention(appSettings.GetNamingRules("Devices.DeviceSettings.FolderAndFileNamingRules.NamingRule", settings), False)
      ds.PodcastFolderPath = New FolderLocation(appSettings.GetString("Devices.DeviceSettings.PodcastsFolderPath", settings))
      ds.PodcastNamingRules = New FileNamingConvention(appSettings.GetNamingRules("Devices.DeviceSettings.PodcastNamingRules.NamingRule", settings), False)
      ' An empty podcast rule list becomes Nothing, which Save checks before writing. Audiobook
      ' and video rules instead get defaults below.
      If ds.PodcastNamingRules.Rules.Length = 0 Then ds.PodcastNamingRules = Nothing
      ds.AudioBookRootFolderPath = New FolderLocation(appSettings.GetString("Devices.DeviceSettings.ABFolderPath", settings))
      ds.AudioBookNamingRules = New FileNamingConvention(appSettings.GetNamingRules("Devices.DeviceSettings.ABNamingRules.NamingRule", settings), False)
      ' The audiobook default is album, " - ", artist, "\", track number, a space, then title.
      If ds.AudioBookNamingRules.Rules.Length = 0 Then ds.AudioBookNamingRules.SetRules(New NamingRule() {New NamingRule(TagCode.Album, " - "), New NamingRule(TagCode.Artist, "\"), New NamingRule(TagCode.TrackNo, " "), New NamingRule(TagCode.Title)}, False)
      ds.VideoRootFolderPath = New FolderLocation(appSettings.GetString("Devices.DeviceSettings.VFolderPath", settings))
      ds.VideoNamingRules = New FileNamingConvention(appSettings.GetNamingRules("Devices.DeviceSettings.VNamingRules.NamingRule", settings), False)
      If ds.VideoNamingRules.Rules.Length = 0 Then ds.VideoNamingRules.SetRules(New NamingRule() {New NamingRule(TagCode.Album, "\"), New NamingRule(TagCode.Title)}, False)
      ' Advanced Section
      ds.FileSource = CType(appSettings.GetInteger("Devices.DeviceSettings.MusicSources", settings), FileSources)
      ' The filters are one "|"-joined string. With filters A and B, Save writes "A|B" and this
      ' Split restores A and B. Empty pieces are kept as empty filters.
      Dim musicFilter = appSettings.GetString("Devices.DeviceSettings.MusicFilter", settings)
      If musicFilter IsNot Nothing Then
        For Each f As String In musicFilter.Split(New Char() {"|"c})
          ds.SourceLibraryFilters.Add(f)
        Next
      End If

      ds.SourceFolders = New FolderLocationCollection(appSettings.GetFolderLocationList("Devices.DeviceSettings.MusicSourceFolders.string", settings))
      ds.PlaylistsSyncAll = appSettings.GetBoolean("Devices.DeviceSettings.PlaylistsSyncAll", settings)
      ds.SourcePlaylists = New FolderLocationCollection(appSettings.GetUrlList("Devices.DeviceSettings.PlaylistSourceFolders.string", settings))
      ds.PodcastsSyncAll = appSettings.GetBoolean("Devices.DeviceSettings.PodcastsSyncAll", settings)
      ds.PodcastSubscriptions = New List(Of Url)
      ' Each stored string is converted to Url as it is assigned to the typed loop variable.
      For Each s As Url In appSettings.GetStringList("Devices.DeviceSettings.PodcastSubscriptions.string", settings)
        ds.PodcastSubscriptions.Add(s)
      Next
      ds.UnplayedPodcastsOnly = appSettings.GetBoolean("Devices.DeviceSettings.UnplayedPodcastsOnly", settings)
      ds.MarkPodcastsAsListened = appSettings.GetBoolean("Devices.DeviceSettings.MarkPodcastsAsListened", settings)
      ds.PlaylistCreateFolders = appSettings.GetBoolean("Devices.DeviceSettings.PlaylistCreateFolders", settings)
      ds.PlaylistFormat = CType(appSettings.GetInteger("Devices.DeviceSettings.PlaylistFormat", settings), PlaylistFormat)
      ' A portable device saved without the PlaylistSettings marker gets the native playlist
      ' format whatever format was stored. Save always writes that marker for such devices, so
      ' after one save the stored format is honoured.
      If d.PortableDeviceType = PortableDeviceType.WindowsPortableDevice AndAlso Not appSettings.ValueExists("Devices.DeviceSettings.PlaylistSettings", settings) Then ds.PlaylistFormat = PlaylistFormat.NativeDevice
      ds.PlaylistsRootFolderPath = appSettings.GetString("Devices.DeviceSettings.PlaylistsRootFolderPath", settings)
      ds.PlaylistRelativePath = appSettings.GetBoolean("Devices.DeviceSettings.PlaylistRelative", settings)
      ds.PlaylistTrackPathPrefix = appSettings.GetString("Devices.DeviceSettings.PlaylistTrackPathPrefix", settings)
      d.SyncSettings = ds
      DeviceConfiguration.Add(d)
    Next
  End Sub

  ''' <summary>
  ''' Writes the keys Load reads, per device inside one Devices element. That element is written
  ''' even when there are no devices, unlike RipDrives.
  ''' </summary>
  Public Shared Sub Save(writer As XmlStreamWriter)
    writer.WriteValue("SystemEnableMtpDevice", StorageSettings.EnableMtpDevice)
    ' Drive-letter roots that Load added from VirtualDevices.char are written here among the
    ' folders, so the next Load reads them back through VirtualDeviceFolders.string. The set's
    ' enumeration order decides the list order.
    writer.WriteValue("VirtualDeviceFolders", New List(Of FolderLocation)(StorageSettings.VirtualDeviceFolders))
    writer.WriteValue("DriveMappings", StorageSettings.NetworkDriveMappings)

    writer.WriteStartElement("Devices")
    For Each d As Storage In DeviceConfiguration
      writer.WriteStartElement("DeviceSettings")
      writer.WriteValue("DeviceId", d.Id)
      writer.WriteValue("Name", d.DeviceName)
      writer.WriteValue("RootPath", CStr(d.RootFolderPath))
      ' Load maps this integer back to a subclass: 1 and 2 select the portable-device and iPod
      ' types, and any other value selects mass or virtual storage.
      writer.WriteValue("DeviceType", CInt(d.PortableDeviceType))
      ' Written only when true. Together with RootPath, it lets Load rebuild a VirtualStorage for
      ' a root that is not in VirtualDeviceFolders.
      If d.IsVirtualDrive Then writer.WriteValue("VirtualDevice", True)
      Dim ds = d.SyncSettings
      writer.WriteValue("AutoSynchronise", ds.AutoSynchronise)
      writer.WriteValue("Codec", CInt(ds.Codec))
      writer.WriteValue("EncodingCategory", CInt(ds.EncodingCategory))
      writer.WriteValue("ConvertUnsupportedFormatsOnly", ds.ConvertUnsupportedFormatsOnly)
      writer.WriteValue("ConvertLosslessFormatsOnly", ds.ConvertLosslessFormatsOnly)
      writer.WriteValue("ConvertExceptEnabled", ds.ConvertExceptEnabled)
      writer.WriteValue("ConvertExceptMinBitrate", ds.ConvertExceptMinBitrate)
      writer.WriteValue("DisableCueSheetSplit", ds.DisableCueSheetSplit)
      writer.WriteValue("ForceId3V23", ds.ForceId3V23)
      ' Stored as a byte and read back by GetTagCode, so the sort-artist flag Load also accepts is
      ' never produced here.
      writer.WriteValue("ReplaceArtistWith", CByte(ds.ReplaceArtistWith))
      writer.WriteValue("ArtworkLocation", CByte(ds.ArtworkLocation))
      writer.WriteValue("ArtworkForceEmbed", ds.ArtworkForceEmbed)
      writer.WriteValue("LevelVolume", ds.LevelVolume)
      writer.WriteValue("LevelVolumeType", CInt(ds.LevelVolumeType))
      writer.WriteValue("ArtworkNamingRules", ds.ArtworkNamingRules.Rules)
      writer.WriteValue("ArtworkSize", ds.ArtworkSize)
      writer.WriteValue("DeleteUnmatchedTargetFiles", ds.DeleteUnmatchedTargetFiles)
      writer.WriteValue("ConfirmDeletion", ds.ConfirmDeletion)
      writer.WriteValue("SyncDisablePlayCount2Way", Not ds.SyncPlayCount2Way)
      writer.WriteValue("SyncRating2Way", ds.SyncRating2Way)
      writer.WriteValue("SyncPlaylists2Way", ds.SyncPlaylists2Way)
      writer.WriteValue("Shuffle", ds.FillDeviceWithShuffledTracks)
      writer.WriteValue("SyncToDatabase", ds.SyncToDatabase)
      writer.WriteValue("RootStoragePath", CStr(ds.RootStoragePath))
      writer.WriteValue("PreserveFilenames", ds.PreserveFilenames)
      writer.WriteValue("RootFolderPath", CStr(ds.MusicFolderPath))
      writer.WriteValue("FolderAndFileNamingRules", ds.MusicNamingRules.Rules)
      writer.WriteValue("PodcastsFolderPath", CStr(ds.PodcastFolderPath))
      ' Omitted when Nothing, and Load turns an empty rule list back into Nothing, so the absence
      ' survives a round trip.
      If ds.PodcastNamingRules IsNot Nothing Then writer.WriteValue("PodcastNamingRules", ds.PodcastNamingRules.Rules)
      writer.WriteValue("ABFolderPath", CStr(ds.AudioBookRootFolderPath))
      writer.WriteValue("ABNamingRules", ds.AudioBookNamingRules.Rules)
      writer.WriteValue("VFolderPath", CStr(ds.VideoRootFolderPath))
      writer.WriteValue("VNamingRules", ds.VideoNamingRules.Rules)
      writer.WriteValue("MusicSources", CInt(ds.FileSource))

      If ds.SourceLibraryFilters.Count > 0 Then
        ' Each filter is prefixed with "|", and Substring(1) drops the leading one. This runs only
        ' when there is at least one filter, so the string is never empty here.
        Dim musicFilter As String = ""
        For Each f As String In ds.SourceLibraryFilters
          musicFilter &= ("|" & f)
        Next
        writer.WriteValue("MusicFilter", musicFilter.Substring(1))
      End If

      writer.WriteFolderLocationList("MusicSourceFolders", ds.SourceFolders.GetValues())
      writer.WriteValue("PlaylistsSyncAll", ds.PlaylistsSyncAll)
      writer.WriteUrlList("PlaylistSourceFolders", ds.SourcePlaylists.GetValues())
      writer.WriteValue("PodcastsSyncAll", ds.PodcastsSyncAll)
      writer.WriteValue("PodcastSubscriptions", ds.PodcastSubscriptions)
      writer.WriteValue("UnplayedPodcastsOnly", ds.UnplayedPodcastsOnly)
      writer.WriteValue("MarkPodcastsAsListened", ds.MarkPodcastsAsListened)
      writer.WriteValue("PlaylistCreateFolders", ds.PlaylistCreateFolders)
      ' Marker that tells Load the stored PlaylistFormat is honoured for portable devices rather
      ' than forced to the native format.
      If d.PortableDeviceType = PortableDeviceType.WindowsPortableDevice Then writer.WriteValue("PlaylistSettings", True)
      writer.WriteValue("PlaylistFormat", CInt(ds.PlaylistFormat))
      ' Written only when true.
      If ds.PlaylistRelativePath Then writer.WriteValue("PlaylistRelative", True)
      writer.WriteValue("PlaylistsRootFolderPath", CStr(ds.PlaylistsRootFolderPath))
      writer.WriteValue("PlaylistTrackPathPrefix", ds.PlaylistTrackPathPrefix)
      writer.WriteEndElement()
    Next
    writer.WriteEndElement()
  End Sub

End Class
End Namespace
