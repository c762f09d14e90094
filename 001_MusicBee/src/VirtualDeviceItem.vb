''' <summary>
''' Presents a folder as a virtual sync device whose name and id are "Virtual Device (…)", built
''' from that folder. Readiness and free space are queried for the target folder. ShouldSkipSync
''' removes the folder from the configured virtual-device list, refreshes the registry and always
''' returns True.
''' </summary>
Friend NotInheritable Class VirtualDeviceItem
    Inherits DriveMediaSource

    Public Sub New(ByVal folder As FolderPath)
        ApplyDefaults()
        _isSyncing = True
        ' A drive root such as "D:\" (length 3) gives "(D:)"; any other folder uses its own name.
        _rootPath = Localiser.GetText("Main.msg.ViDi", "Virtual Device") & " (" & (If(folder.Path.Length = 3, folder.Path.Substring(0, 2), folder.GetFileName())) & ")"
        _deviceId = _rootPath
        _targetFolder = folder
        _rootFolder = New FolderPath(_rootPath)
        afps = True
        _deviceKind = DeviceKind.VirtualDevice
        _nameFilter = _deviceId
        _preserveFolders = True
        _syncOptions = New OrganiserSettings(Me)
        _bytesFree = FileServices.FileServices.bgp.ypt(_targetFolder)
    End Sub

    Public Overrides Function IsDeviceReady() As Boolean
        Return FileServices.FileServices.bgp.ypr(CType(_targetFolder, FilePath2))
    End Function

    Public Overrides Function GetFreeSpace() As ULong
        Return FileServices.FileServices.bgp.ypu(_targetFolder)
    End Function

    Public Overrides Function ShouldSkipSync() As Boolean
        OnSyncStarting()
        DeviceConfiguration.VirtualDeviceFolders.Remove(_targetFolder)
        DeviceRegistry.RefreshItems(True)
        Return True
    End Function
End Class
