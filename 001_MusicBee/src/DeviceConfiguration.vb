' Loads and saves the shared device synchronisation settings. Load reads the global flags, the
' virtual device folders, the drive mappings and one settings list per configured device. For each
' device it builds a SyncDevice subclass and attaches an OrganiserSettings filled from that
' device's keys. Save walks Devices and writes the same keys back through an XmlSettingsWriter,
' mostly from the same fields, so a key added on one side needs its partner on the other. Both
' methods share the Shared fields, and Save enumerates Devices without a null check, so Load must
' run first.
Imports MusicBee.Media


Friend NotInheritable Class DeviceConfiguration
    ''' <summary>
    ''' Replaced with a new list on every Load, so a reference taken before a later Load still holds
    ''' the old devices.
    ''' </summary>
    Public Shared Devices As List(Of SyncDevice)
    Public Shared WifiTransferEnabled As Boolean = False
    ''' <summary>
    ''' Membership uses PathComparer.sql, so two paths that comparer treats as equal count once;
    ''' Load checks this set when choosing whether a device becomes a VirtualDeviceItem.
    ''' </summary>
    Public Shared ReadOnly VirtualDeviceFolders As New HashSet(Of FolderPath)(PathComparer.sql)
    Public Shared ReadOnly DriveMappings As New List(Of FolderPath)

    ''' <summary>
    ''' Rebuilds all shared state from configReader; both collections are cleared first so a
    ''' repeated Load replaces their contents instead of appending to them.
    ''' </summary>
    Public Shared Sub Load(ByVal configReader As SettingsReader)
        WifiTransferEnabled = configReader.zny("DevWifiTransfer")

        VirtualDeviceFolders.Clear()
        For Each folder As String In configReader.zok("VirtualDeviceFolders.string")
            VirtualDeviceFolders.Add(New FolderPath(folder))
        Next

        DriveMappings.Clear()
        For Each mapping As String In configReader.zok("DriveMappings.string")
            ' Blank entries are dropped, so DriveMappings never holds an empty path read from
            ' settings.
            If Not String.IsNullOrEmpty(mapping) Then DriveMappings.Add(New FolderPath(mapping))
        Next

        Devices = New List(Of SyncDevice)
        ' Each iteration receives the key/value list for one device, and every per-device read
        ' below looks its key up in that list.
        For Each deviceSettingsEntries As List(Of StringPair) In configReader.znv("Devices.DeviceSettings")
            Dim deviceName As String = configReader.znw("Devices.DeviceSettings.Name", deviceSettingsEntries)
            Dim deviceId As String = configReader.znw("Devices.DeviceSettings.DeviceId", deviceSettingsEntries)
            Dim rootPath As New FolderPath(configReader.znw("Devices.DeviceSettings.RootPath", deviceSettingsEntries))

            Dim device As SyncDevice
            Dim deviceType As Integer = configReader.zob("Devices.DeviceSettings.DeviceType", deviceSettingsEntries)
            ' DeviceType 1 picks the MTP class and 2 the iPod class; any other number gives a
            ' drive or virtual device. The device is virtual only when the root path is non-empty
            ' and either appears in VirtualDeviceFolders or the entry's VirtualDevice flag is set.
            ' For example, type 0 with an empty RootPath always yields DriveMediaSource.
            Select Case deviceType
                Case 1 : device = New MtpDeviceSource
                Case 2 : device = New IPodDevice
                Case Else
                    If rootPath.IsEmpty() OrElse (Not VirtualDeviceFolders.Contains(rootPath) AndAlso Not configReader.zny("Devices.DeviceSettings.VirtualDevice", deviceSettingsEntries)) Then
                        device = New DriveMediaSource
                    Else
                        device = New VirtualDeviceItem(rootPath)
                    End If
            End Select
            ' _targetFolder starts as RootPath and may be replaced by RootStoragePath further
            ' down; the device name goes both to _rootPath, which Save writes back as Name, and to
            ' _rootFolder.
            device._targetFolder = rootPath
            device._deviceId = deviceId
            device._rootPath = deviceName
            device._rootFolder = New FolderPath(deviceName)
            Dim properties As New OrganiserSettings()
            ' Several keys land in fields with unrelated names, such as AutoSynchronise into
            ' IncludeArtwork, DeleteUnmatchedTargetFiles into ShowPreview and UnplayedPodcastsOnly
            ' into IsDirty. Save writes each key from the same field, so any change must be made
            ' on both sides.
            properties.IncludeArtwork = configReader.zny("Devices.DeviceSettings.AutoSynchronise", deviceSettingsEntries)
            properties.SourceKind = configReader.zob("Devices.DeviceSettings.Codec", deviceSettingsEntries)
            properties.StorageKind = configReader.zob("Devices.DeviceSettings.EncodingCategory", deviceSettingsEntries)
            properties.CopyFiles = configReader.zny("Devices.DeviceSettings.ConvertUnsupportedFormatsOnly", deviceSettingsEntries)
            properties.OverwriteExisting = configReader.zny("Devices.DeviceSettings.ConvertLosslessFormatsOnly", deviceSettingsEntries)
            properties.DeleteSource = configReader.zny("Devices.DeviceSettings.ConvertExceptEnabled", deviceSettingsEntries)
            properties.abky = configReader.zob("Devices.DeviceSettings.ConvertExceptMinBitrate", deviceSettingsEntries)
            properties.IsFolderLocked = configReader.zny("Devices.DeviceSettings.DisableCueSheetSplit", deviceSettingsEntries)
            properties.abla = configReader.zny("Devices.DeviceSettings.ForceId3V23", deviceSettingsEntries)
            properties.ablb = configReader.zny("Devices.DeviceSettings.LevelVolume", deviceSettingsEntries)
            properties.ablc = configReader.zob("Devices.DeviceSettings.LevelVolumeType", deviceSettingsEntries)
            ' When ReplaceArtistWithSortArtist is set it wins and abld becomes TagCode.SortArtist;
            ' otherwise ReplaceArtistWith is read with 0 as its fallback. Save writes only
            ' ReplaceArtistWith, so the flag is folded into that value on the next save.
            properties.abld = If(configReader.zny("Devices.DeviceSettings.ReplaceArtistWithSortArtist", deviceSettingsEntries), TagCode.SortArtist, configReader.zoa("Devices.DeviceSettings.ReplaceArtistWith", deviceSettingsEntries, 0))
            properties.able = configReader.zoa("Devices.DeviceSettings.ReplaceGenreWith", deviceSettingsEntries, 0)
            properties.ablf = configReader.znz("Devices.DeviceSettings.ArtworkLocation", deviceSettingsEntries, 0)
            properties.ablg = configReader.zny("Devices.DeviceSettings.ArtworkForceEmbed", deviceSettingsEntries)
            properties.ablh = New PathPattern(configReader.zop("Devices.DeviceSettings.ArtworkNamingRules.NamingRule", deviceSettingsEntries), False)
            properties.abli = New Size(configReader.zob("Devices.DeviceSettings.ArtworkSize.Width", deviceSettingsEntries), configReader.zob("Devices.DeviceSettings.ArtworkSize.Height", deviceSettingsEntries))
            properties.ablj = configReader.zob("Devices.DeviceSettings.LyricsLocation", deviceSettingsEntries)
            properties.ShowPreview = configReader.zny("Devices.DeviceSettings.DeleteUnmatchedTargetFiles", deviceSettingsEntries)
            properties.abks = configReader.zny("Devices.DeviceSettings.ConfirmDeletion", deviceSettingsEntries)
            properties.ablk = configReader.zny("Devices.DeviceSettings.Shuffle", deviceSettingsEntries)
            properties.abll = configReader.zny("Devices.DeviceSettings.SyncToDatabase", deviceSettingsEntries)
            properties.ablu = configReader.zny("Devices.DeviceSettings.PreserveFilenames", deviceSettingsEntries)
            properties.ablm = New FolderPath(configReader.znw("Devices.DeviceSettings.RootFolderPath", deviceSettingsEntries))
            properties.abln = New PathPattern(configReader.zop("Devices.DeviceSettings.FolderAndFileNamingRules.NamingRule", deviceSettingsEntries), False)
            properties.ablo = New FolderPath(configReader.znw("Devices.DeviceSettings.PodcastsFolderPath", deviceSettingsEntries))
            properties.ablp = New PathPattern(configReader.zop("Devices.DeviceSettings.PodcastNamingRules.NamingRule", deviceSettingsEntries), False)
            properties.ablq = New FolderPath(configReader.znw("Devices.DeviceSettings.ABFolderPath", deviceSettingsEntries))
            properties.ablr = New PathPattern(configReader.zop("Devices.DeviceSettings.ABNamingRules.NamingRule", deviceSettingsEntries), False)
            properties.abls = New FolderPath(configReader.znw("Devices.DeviceSettings.VFolderPath", deviceSettingsEntries))
            properties.ablt = New PathPattern(configReader.zop("Devices.DeviceSettings.VNamingRules.NamingRule", deviceSettingsEntries), False)
            properties.ablv = configReader.zob("Devices.DeviceSettings.MusicSources", deviceSettingsEntries)
            properties.ablx = New SortedItemList(configReader.zor("Devices.DeviceSettings.MusicSourceFolders.string", deviceSettingsEntries))
            properties.ably = configReader.zny("Devices.DeviceSettings.PlaylistsSyncAll", deviceSettingsEntries)
            properties.ablz = configReader.zos("Devices.DeviceSettings.PlaylistSourceFolders.string", deviceSettingsEntries)
            properties.abma = configReader.zny("Devices.DeviceSettings.PodcastsSyncAll", deviceSettingsEntries)
            properties.IsDirty = configReader.zny("Devices.DeviceSettings.UnplayedPodcastsOnly", deviceSettingsEntries)
            properties.abmd = configReader.zny("Devices.DeviceSettings.MarkPodcastsAsListened", deviceSettingsEntries)
            properties.abme = configReader.zny("Devices.DeviceSettings.PlaylistPreserveFolders", deviceSettingsEntries)
            properties.CreateFolders = configReader.zny("Devices.DeviceSettings.PlaylistCreateFolders", deviceSettingsEntries)
            properties.abmg = configReader.zob("Devices.DeviceSettings.PlaylistFormat", deviceSettingsEntries)
            properties.PlaylistFolder = CType(configReader.znw("Devices.DeviceSettings.PlaylistsRootFolderPath", deviceSettingsEntries), FolderPath)
            properties.abmi = configReader.zny("Devices.DeviceSettings.PlaylistRelative", deviceSettingsEntries)
            properties.PathSeparator = configReader.znw("Devices.DeviceSettings.PlaylistTrackPathPrefix", deviceSettingsEntries)

            ' One-time conversion for MTP devices: until PrefixUpgraded is present, backslashes in
            ' the playlist track prefix become forward slashes, so a prefix of \Music\ becomes
            ' /Music/. Save always writes PrefixUpgraded as True, so the conversion is not
            ' repeated after a save.
            If TypeOf device Is MtpDeviceSource AndAlso properties.PathSeparator IsNot Nothing AndAlso Not configReader.znu("Devices.DeviceSettings.PrefixUpgraded", deviceSettingsEntries) Then
                properties.PathSeparator = properties.PathSeparator.Replace("\"c, "/"c)
            End If

            Dim rootStoragePath As New FolderPath(configReader.znw("Devices.DeviceSettings.RootStoragePath", deviceSettingsEntries))
            ' A non-empty RootStoragePath overrides the RootPath value set earlier. Save writes
            ' _targetFolder under RootPath, so after a save this value is the one stored there.
            If rootStoragePath.IsEmpty() = False Then device._targetFolder = rootStoragePath

            ' An empty podcast pattern is stored as Nothing rather than as an empty PathPattern.
            ' Save skips PodcastNamingRules in that case, so code reading ablp must handle
            ' Nothing.
            If properties.ablp.Nodes.Length = 0 Then
                properties.ablp = Nothing
            End If

            ' Empty ablr and ablt patterns are filled with fixed default parts instead, so both
            ' always have nodes after Load and Save writes those defaults back.
            If properties.ablr.Nodes.Length = 0 Then properties.ablr.SetParts(New TagValue() {New TagValue(TagCode.Album, " - "), New TagValue(TagCode.AlbumArtist, "\"), New TagValue(TagCode.AlbumSize, " "), New TagValue(TagCode.AlbumSize2)}, False)
            If properties.ablt.Nodes.Length = 0 Then properties.ablt.SetParts(New TagValue() {New TagValue(TagCode.Album, "\"), New TagValue(TagCode.AlbumSize2)}, False)

            ' The filter is stored as one pipe-separated string: "a|b" yields the entries a and b,
            ' and an empty segment such as the middle of "a||b" is kept as an empty entry. Save
            ' rebuilds the string in the same form.
            Dim musicFilter As String = configReader.znw("Devices.DeviceSettings.MusicFilter", deviceSettingsEntries)
            If musicFilter IsNot Nothing Then
                For Each filter As String In musicFilter.Split("|"c)
                    properties.ablw.Add(filter)
                Next
            End If

            ' A fresh list is built for every device, and each stored entry is converted to
            ' FilePath2 through the loop variable's type.
            properties.abmb = New List(Of FilePath2)
            For Each item As FilePath2 In configReader.zok("Devices.DeviceSettings.PodcastSubscriptions.string", deviceSettingsEntries)
                properties.abmb.Add(item)
            Next

            ' A missing or non-positive ConvertExceptMinBitrate value is replaced by 160, so abky
            ' is never zero or negative after Load.
            If properties.abky <= 0 Then properties.abky = 160

            device._syncOptions = properties
            Devices.Add(device)
        Next
    End Sub

    ''' <summary>
    ''' Writes one Devices element containing a DeviceSettings element per device; the start and end
    ''' calls must stay paired or the XML nesting breaks.
    ''' </summary>
    Public Shared Sub Save(ByVal configWriter As XmlSettingsWriter)
        configWriter.WriteElement("DevWifiTransfer", WifiTransferEnabled)
        ' The set is copied into a List for the writer, so the saved order is whatever order the
        ' HashSet enumerates.
        configWriter.WriteElement("VirtualDeviceFolders", New List(Of FolderPath)(VirtualDeviceFolders))
        configWriter.WriteElement("DriveMappings", DriveMappings)
        configWriter.WriteStartElement("Devices")
        For Each device As SyncDevice In Devices
            Dim prop As OrganiserSettings = device._syncOptions
            ' Devices without sync options are skipped entirely, so they are not written and will
            ' be absent after the next Load.
            If prop IsNot Nothing Then
                configWriter.WriteStartElement("DeviceSettings")
                configWriter.WriteElement("DeviceId", device._deviceId)
                configWriter.WriteElement("Name", device._rootPath)
                configWriter.WriteElement("RootPath", CStr(device._targetFolder))
                configWriter.WriteElement("DeviceType", device._deviceKind)
                ' Written only when _isSyncing is True; Load reads it in the virtual-device test
                ' for types other than 1 and 2.
                If device._isSyncing Then configWriter.WriteElement("VirtualDevice", True)
                configWriter.WriteElement("AutoSynchronise", prop.IncludeArtwork)
                configWriter.WriteElement("Codec", prop.SourceKind)
                configWriter.WriteElement("EncodingCategory", prop.StorageKind)
                configWriter.WriteElement("ConvertUnsupportedFormatsOnly", prop.CopyFiles)
                configWriter.WriteElement("ConvertLosslessFormatsOnly", prop.OverwriteExisting)
                configWriter.WriteElement("ConvertExceptEnabled", prop.DeleteSource)
                configWriter.WriteElement("ConvertExceptMinBitrate", prop.abky)
                configWriter.WriteElement("DisableCueSheetSplit", prop.IsFolderLocked)
                configWriter.WriteElement("ForceId3V23", prop.abla)
                configWriter.WriteElement("ReplaceArtistWith", prop.abld)
                configWriter.WriteElement("ReplaceGenreWith", prop.able)
                configWriter.WriteElement("ArtworkLocation", prop.ablf)
                configWriter.WriteElement("ArtworkForceEmbed", prop.ablg)
                configWriter.WriteElement("LyricsLocation", prop.ablj)
                configWriter.WriteElement("LevelVolume", prop.ablb)
                configWriter.WriteElement("LevelVolumeType", prop.ablc)
                ' Naming patterns are saved as their Nodes and Load wraps each list back into a
                ' PathPattern, so ablh, abln, ablr and ablt must not be Nothing here.
                configWriter.WriteElement("ArtworkNamingRules", prop.ablh.Nodes)
                configWriter.WriteElement("ArtworkSize", prop.abli)
                configWriter.WriteElement("DeleteUnmatchedTargetFiles", prop.ShowPreview)
                configWriter.WriteElement("ConfirmDeletion", prop.abks)
                configWriter.WriteElement("Shuffle", prop.ablk)
                configWriter.WriteElement("SyncToDatabase", prop.abll)
                configWriter.WriteElement("PreserveFilenames", prop.ablu)
                configWriter.WriteElement("RootFolderPath", CStr(prop.ablm))
                configWriter.WriteElement("FolderAndFileNamingRules", prop.abln.Nodes)
                configWriter.WriteElement("PodcastsFolderPath", CStr(prop.ablo))
                If prop.ablp IsNot Nothing Then configWriter.WriteElement("PodcastNamingRules", prop.ablp.Nodes)
                configWriter.WriteElement("ABFolderPath", CStr(prop.ablq))
                configWriter.WriteElement("ABNamingRules", prop.ablr.Nodes)
                configWriter.WriteElement("VFolderPath", CStr(prop.abls))
                configWriter.WriteElement("VNamingRules", prop.ablt.Nodes)
                configWriter.WriteElement("MusicSources", prop.ablv)
                ' A pipe is placed before every entry and the first character is then dropped, so
                ' the entries a and b give "|a|b" and then "a|b". Nothing is written when the list
                ' is empty.
                If prop.ablw.Count > 0 Then
                    Dim filterString As String = ""
                    For Each filter As String In prop.ablw
                        filterString &= "|" & filter
                    Next
                    configWriter.WriteElement("MusicFilter", filterString.Substring(1))
                End If
                configWriter.WriteOptionalValues("MusicSourceFolders", prop.ablx.AsList())
                configWriter.WriteElement("PlaylistsSyncAll", prop.ably)
                configWriter.WritePathList("PlaylistSourceFolders", prop.ablz)
                configWriter.WriteElement("PodcastsSyncAll", prop.abma)
                configWriter.WriteElement("PodcastSubscriptions", prop.abmb)
                configWriter.WriteElement("UnplayedPodcastsOnly", prop.IsDirty)
                configWriter.WriteElement("MarkPodcastsAsListened", prop.abmd)
                configWriter.WriteElement("PlaylistPreserveFolders", prop.abme)
                configWriter.WriteElement("PlaylistCreateFolders", prop.CreateFolders)
                configWriter.WriteElement("PlaylistFormat", prop.abmg)
                If prop.abmi Then configWriter.WriteElement("PlaylistRelative", True)
                configWriter.WriteElement("PlaylistsRootFolderPath", CStr(prop.PlaylistFolder))
                ' Marks the playlist prefix as already converted to forward slashes, which stops
                ' Load converting it again for MTP devices.
                configWriter.WriteElement("PrefixUpgraded", True)
                configWriter.WriteElement("PlaylistTrackPathPrefix", prop.PathSeparator)
                configWriter.WriteEndElement()
            End If
        Next
        configWriter.WriteEndElement()
    End Sub
End Class
