' Keeps the shared registry of sync devices and storage locations, and routes the path-based file,
' folder and playlist operations below to the device that owns each path. Devices come from fixed
' and removable drives, CD drives, configured virtual and network folders, and MTP devices. They
' are held in Items with a parallel key list and indexed in two dictionaries, one by key and one
' by base folder. The static constructor does the first load; StartDriveWatcher then opens a
' hidden window whose device-change messages either notify CD-drive listeners directly or schedule
' a full refresh through LoadAndRefreshItems. Listeners are registered through lock-free add and
' remove methods, and after a refresh they receive lists of the devices added and removed.
Imports System.Runtime.InteropServices

Friend NotInheritable Class DeviceRegistry

    ''' <summary>
    ''' Invocation lists for the three listener kinds. They are replaced only through
    ''' Interlocked.CompareExchange in the Add and Remove methods, and readers copy the field to a
    ''' local before invoking, so a concurrent removal cannot leave them calling Nothing.
    ''' </summary>
    Private Shared _listChangedHandler As ItemsChangedHandler
    Private Shared _deviceEventHandler As DeviceEventHandler
    Private Shared _itemsAddedHandler As ItemsAddedHandler

    ''' <summary>
    ''' Registered devices, locked on the list itself while read or changed. Each index matches the
    ''' same index of _itemKeys, so every insertion or removal must touch both lists together.
    ''' </summary>
    Public Shared ReadOnly Items As New List(Of SyncDevice)
    ''' <summary>
    ''' Starts as an empty array and is replaced whole on each refresh rather than edited, so an
    ''' enumeration in progress keeps the old array.
    ''' </summary>
    Public Shared VirtualDevices() As SyncDevice = New SyncDevice(-1) {}
    ''' <summary>
    ''' Filled by RegisterItem with devices that are indexed but never placed in Items.
    ''' </summary>
    Public Shared ReadOnly AddedItems As New List(Of SyncDevice)

    ''' <summary>
    ''' Snapshot of logical drive root strings. It is set by the first GetLogicalDrives call and
    ''' replaced by the drive-change timer, which treats removable drives absent from it as newly
    ''' inserted.
    ''' </summary>
    Private Shared _knownDrives As String()
    Private Shared _driveWindow As DriveChangeWindow
    ''' <summary>
    ''' Device ids of Items in the same order. LoadDrives and the MTP pass search it with IndexOf to
    ''' decide whether a device is already known.
    ''' </summary>
    Private Shared ReadOnly _itemKeys As New List(Of String)
    ''' <summary>
    ''' Guards writes to _byKey and _byPath. Where both locks are held it is taken inside SyncLock
    ''' Items, and no code in this class takes Items inside it, so the lock order stays fixed.
    ''' </summary>
    Private Shared ReadOnly _lock As New Object()
    ''' <summary>
    ''' Device lookup by id with ordinal, case-sensitive comparison and an initial capacity of 11.
    ''' </summary>
    Private Shared ReadOnly _byKey As New Dictionary(Of String, SyncDevice)(11, StringComparer.Ordinal)
    ''' <summary>
    ''' Device lookup by base folder using PathComparer.sql. GetItemForPath also caches UNC folders
    ''' here without adding them to _byKey.
    ''' </summary>
    Private Shared ReadOnly _byPath As New Dictionary(Of FolderPath, SyncDevice)(11, PathComparer.sql)
    ''' <summary>
    ''' One entry per CD drive letter seen. Entries are added by LoadDrives and never removed, so
    ''' drive settings and disc state survive refreshes.
    ''' </summary>
    Private Shared ReadOnly _cdDrives As New List(Of CdDrive)
    ''' <summary>
    ''' Fallback device, built with no DriveInfo, returned when a path or key belongs to no
    ''' registered device.
    ''' </summary>
    Private Shared ReadOnly _nullSource As New DriveMediaSource(CType(Nothing, IO.DriveInfo))

    Shared Sub New()
        Try
            LoadNetworkFolders()
            Dim drive As CdDrive
            Dim options As LayoutOptions
            Dim i As Integer
            Dim httpSource As New NullMediaSource()
            _byKey.Add("http://", httpSource)
            _byPath.Add(CType("http://", FolderPath), httpSource)

            ' Passing False keeps GetLogicalDrives from probing removable drives, so at start-up
            ' only non-removable drives and the removable drive whose root equals AppState.hsd()
            ' are loaded.
            LoadDrives(False)

            For i = 0 To _cdDrives.Count - 1
                drive = _cdDrives(i)
                ' Options are matched to CD drives by list index. With two saved option sets and
                ' three drives, drive index 2 falls here and gets defaults: ReadOffset
                ' Integer.MinValue, and recovery enabled only when the drive is not a data track.
                If i >= RipSettings.DriveOptions.Count Then
                    drive.ReadOffset = Integer.MinValue
                    drive.ReadLimit = 0
                    drive.IsRecovering = Not drive.IsDataTrack
                    drive.SecureRead = False
                    drive.IsSearching = False
                    drive.IsLoaded = False
                    drive.UseReadCache = False
                Else
                    options = RipSettings.DriveOptions(i)
                    ' Saved option fields are reused as drive settings by position: Height holds
                    ' the read offset, Margin the read limit, and the Show flags the boolean
                    ' modes.
                    drive.ReadOffset = options.Height
                    drive.ReadLimit = options.Margin
                    drive.IsRecovering = options.ShowHeader
                    drive.SecureRead = options.ShowFooter
                    drive.IsSearching = options.ShowBorder
                    drive.IsLoaded = options.ShowGrid
                    drive.UseReadCache = options.ShowScrollbar
                End If
            Next
        Catch ex As Exception
            ErrorLog.WriteExceptionToLog(ex)
        Finally
            ' Finally runs even when loading fails, so code waiting on PlayerReadyEvent is
            ' released and IsStarted is set whatever happened above.
            Program.IsStarted = True
            Program.PlayerReadyEvent.Set()
        End Try
    End Sub

#Region " Public Database Interface "

    ''' <summary>
    ''' Adds a listener without a lock. It builds a combined delegate from the value last read and
    ''' publishes it only if the field still holds that value. If another thread changed the field
    ''' meanwhile, CompareExchange returns the newer value and the loop retries with it.
    ''' </summary>
    Public Shared Sub AddListChangedHandler(ByVal handler As ItemsChangedHandler)
        Dim lastValue As ItemsChangedHandler
        Dim currentValue, desiredValue As ItemsChangedHandler

        currentValue = _listChangedHandler
        Do
            lastValue = currentValue
            desiredValue = CType([System].Delegate.Combine(lastValue, handler), ItemsChangedHandler)
            currentValue = Threading.Interlocked.CompareExchange(_listChangedHandler, desiredValue, lastValue)
        Loop While (currentValue IsNot lastValue)
    End Sub

    ''' <summary>
    ''' Uses the same compare-and-swap retry as the add method. Removing a handler that is not in
    ''' the list leaves the delegate unchanged.
    ''' </summary>
    Public Shared Sub RemoveListChangedHandler(ByVal handler As ItemsChangedHandler)
        Dim lastValue As ItemsChangedHandler
        Dim currentValue, desiredValue As ItemsChangedHandler

        currentValue = _listChangedHandler
        Do
            lastValue = currentValue
            desiredValue = CType([System].Delegate.Remove(lastValue, handler), ItemsChangedHandler)
            currentValue = Threading.Interlocked.CompareExchange(_listChangedHandler, desiredValue, lastValue)
        Loop While (currentValue IsNot lastValue)
    End Sub

    ''' <summary>
    ''' Same lock-free combine-and-retry pattern, applied to device event listeners.
    ''' </summary>
    Public Shared Sub AddDeviceEventHandler(ByVal handler As DeviceEventHandler)
        Dim lastValue As DeviceEventHandler
        Dim currentValue, desiredValue As DeviceEventHandler

        currentValue = _deviceEventHandler
        Do
            lastValue = currentValue
            desiredValue = CType([System].Delegate.Combine(lastValue, handler), DeviceEventHandler)
            currentValue = Threading.Interlocked.CompareExchange(_deviceEventHandler, desiredValue, lastValue)
        Loop While (currentValue IsNot lastValue)
    End Sub

    ''' <summary>
    ''' Same lock-free retry, removing a device event listener.
    ''' </summary>
    Public Shared Sub RemoveDeviceEventHandler(ByVal handler As DeviceEventHandler)
        Dim lastValue As DeviceEventHandler
        Dim currentValue, desiredValue As DeviceEventHandler

        currentValue = _deviceEventHandler
        Do
            lastValue = currentValue
            desiredValue = CType([System].Delegate.Remove(lastValue, handler), DeviceEventHandler)
            currentValue = Threading.Interlocked.CompareExchange(_deviceEventHandler, desiredValue, lastValue)
        Loop While (currentValue IsNot lastValue)
    End Sub

    ''' <summary>
    ''' Same lock-free combine-and-retry pattern, applied to items-added listeners.
    ''' </summary>
    Public Shared Sub AddItemsAddedHandler(ByVal handler As ItemsAddedHandler)
        Dim lastValue As ItemsAddedHandler
        Dim currentValue, desiredValue As ItemsAddedHandler

        currentValue = _itemsAddedHandler
        Do
            lastValue = currentValue
            desiredValue = CType([System].Delegate.Combine(lastValue, handler), ItemsAddedHandler)
            currentValue = Threading.Interlocked.CompareExchange(_itemsAddedHandler, desiredValue, lastValue)
        Loop While (currentValue IsNot lastValue)
    End Sub

    ''' <summary>
    ''' Same lock-free retry, removing an items-added listener.
    ''' </summary>
    Public Shared Sub RemoveItemsAddedHandler(ByVal handler As ItemsAddedHandler)
        Dim lastValue As ItemsAddedHandler
        Dim currentValue, desiredValue As ItemsAddedHandler

        currentValue = _itemsAddedHandler
        Do
            lastValue = currentValue
            desiredValue = CType([System].Delegate.Remove(lastValue, handler), ItemsAddedHandler)
            currentValue = Threading.Interlocked.CompareExchange(_itemsAddedHandler, desiredValue, lastValue)
        Loop While (currentValue IsNot lastValue)
    End Sub

    ''' <summary>
    ''' Stops the Wi-Fi listener, then calls OnSyncStarting on every device in _byKey, ignoring
    ''' failures so one device cannot stop the rest. Finally it empties the key map; Items and
    ''' _byPath are left as they are.
    ''' </summary>
    Public Shared Sub DisposeAll()
        WifiSyncServer.StopListener()
        For Each db As SyncDevice In _byKey.Values
            Try
                db.OnSyncStarting()
            Catch
            End Try
        Next

        _byKey.Clear()
    End Sub

    Public Shared Sub StartDriveWatcher()
        ' The hidden message window is created through Program.InvokeOnUi so its handle belongs to
        ' the UI thread, whose message loop delivers the device-change messages.
        Program.InvokeOnUi(Sub() _driveWindow = New DriveChangeWindow())
        WifiSyncServer.StartListener()
    End Sub

    ''' <summary>
    ''' Returns the drives to load: every non-removable drive, plus the removable drive whose root
    ''' matches AppState.hsd() ignoring case. Other removable drives are included only when
    ''' refreshIfNecessary__ is True and bgp.ypq returns True for them.
    ''' </summary>
    Private Shared Function GetLogicalDrives(ByVal refreshIfNecessary__ As Boolean) As List(Of IO.DriveInfo)
        Dim drive__ As IO.DriveInfo
        Dim drives As New List(Of IO.DriveInfo)
        Dim root As FolderPath = AppState.hsd()
        Dim nativeDrives As String() = IO.Directory.GetLogicalDrives()
        For Each logicalDrive As String In nativeDrives
            drive__ = New IO.DriveInfo(logicalDrive)
            If drive__.DriveType <> IO.DriveType.Removable OrElse String.Compare(drive__.RootDirectory.FullName, CStr(root), StringComparison.OrdinalIgnoreCase) = 0 Then
                drives.Add(drive__)
            ElseIf refreshIfNecessary__ Then
                If FileServices.FileServices.bgp.ypq(logicalDrive) Then
                    drives.Add(drive__)
                End If
            End If
        Next
        ' Only the first call seeds _knownDrives. Later updates come from the drive-change timer,
        ' so it can still spot newly inserted drives.
        If _knownDrives Is Nothing Then
            _knownDrives = nativeDrives
        End If
        Return drives
    End Function

    ''' <summary>
    ''' Maps each logical drive root to True when bgp.ypq accepts it. Drives that fail are left out
    ''' rather than stored as False, and lookups ignore case.
    ''' </summary>
    Public Shared Function GetDriveReadiness() As Dictionary(Of String, Boolean)
        Dim result As New Dictionary(Of String, Boolean)(11, StringComparer.OrdinalIgnoreCase)
        Dim nativeDrives = IO.Directory.GetLogicalDrives()
        For Each drive As String In nativeDrives
            If FileServices.FileServices.bgp.ypq(drive) Then
                result(drive) = True
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Answers from the readiness map when the normalized path is a key. A UNC path not yet in the
    ''' map asks its device and stores the answer in the caller's map, so the same normalized path
    ''' is answered from the map next time. Any other path counts as ready only when its path kind
    ''' is FileKind2.DriveError.
    ''' </summary>
    Public Shared Function IsPathReachable(ByVal path As FilePath2, ByVal driveReady As Dictionary(Of String, Boolean)) As Boolean
        Dim ready As Boolean
        Dim isReady As Boolean
        If driveReady.TryGetValue(path.GetNormalized(), isReady) Then
            ready = isReady
        ElseIf path.GetRaw().StartsWith("\\", StringComparison.Ordinal) Then
            isReady = GetItemForPath(path).IsDeviceReady()
            driveReady(path.GetNormalized()) = isReady
            ready = isReady
        Else
            ready = path.GetPathKind() = FileKind2.DriveError
        End If
        Return ready
    End Function

    ''' <summary>
    ''' Searches from the end, so if an id appears twice the later entry wins. Returns Nothing, not
    ''' _nullSource, when the id is absent.
    ''' </summary>
    Public Shared Function FindItemByKey(ByVal key As String) As SyncDevice
        SyncLock Items
            For i As Integer = Items.Count - 1 To 0 Step -1
                If Items(i)._deviceId = key Then
                    Return Items(i)
                End If
            Next
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>
    ''' Refreshes under the Items lock and reports changes only after releasing it, so listeners may
    ''' call back into the registry. applySettings is the inverse of notify: when notify is False,
    ''' new MTP devices go through AddItem with settings merging, which raises the list-changed
    ''' event for each of them itself.
    ''' </summary>
    Public Shared Sub RefreshItems(ByVal notify As Boolean)
        Dim added As New List(Of SyncDevice)
        Dim removed As New List(Of SyncDevice)
        SyncLock Items
            LoadAndRefreshItems(added, removed, Not notify)
        End SyncLock
        If notify Then
            If added.Count > 0 OrElse removed.Count > 0 Then
                Dim handler As ItemsChangedHandler = _listChangedHandler
                If handler IsNot Nothing Then
                    handler.Invoke(added, removed)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Callers hold the Items lock. The method drops devices that are no longer ready, loads
    ''' drives, and rebuilds virtual folder devices, network folders and MTP devices. It fills added
    ''' and removed for the caller to report, and applies stored settings to all Items at the end.
    ''' </summary>
    Private Shared Sub LoadAndRefreshItems(ByVal added As List(Of SyncDevice), ByVal removed As List(Of SyncDevice), ByVal applySettings As Boolean)
        Dim mtpDevice As MtpDeviceSource
        Dim virtualItem As VirtualDeviceItem
        Dim database As SyncDevice
        Dim i As Integer
        Dim deviceNames As String()
        Dim j As Integer
        Dim virtualItems As SyncDevice()
        Dim deviceName As String
        Dim existing As SyncDevice = Nothing

        ' Walks backwards so RemoveAt does not shift items not yet visited. AndAlso binds tighter
        ' than OrElse, so a device is dropped when it is not ready, or when it is syncing and its
        ' target folder is not a virtual device folder.
        For i = Items.Count - 1 To 0 Step -1
            database = Items(i)
            If Not database.IsDeviceReady() OrElse database._isSyncing AndAlso Not DeviceConfiguration.VirtualDeviceFolders.Contains(database._targetFolder) Then
                SyncLock _lock
                    _byKey.Remove(database._deviceId)
                    _byPath.Remove(database.GetBaseFolder())
                End SyncLock
                ' OnSyncStarting is called on each removed device, as DisposeAll and RemoveItem
                ' also do.
                removed.Add(database)
                database.OnSyncStarting()
                Items.RemoveAt(i)
                _itemKeys.RemoveAt(i)
            End If
        Next

        ' True lets GetLogicalDrives probe removable drives, so drives inserted since the last
        ' pass are found here.
        added.AddRange(LoadDrives(True))

        ' A fresh VirtualDeviceItem is built for every configured folder, but Items receives one
        ' only when its id is new. For existing ids, the array and Items therefore hold different
        ' instances.
        virtualItems = New SyncDevice(DeviceConfiguration.VirtualDeviceFolders.Count - 1) {}
        i = 0
        For Each base As FolderPath In DeviceConfiguration.VirtualDeviceFolders
            virtualItem = New VirtualDeviceItem(base)
            virtualItems(i) = virtualItem
            i += 1

            If Not _itemKeys.Contains(virtualItem._deviceId) Then
                Items.Add(virtualItem)
                _itemKeys.Add(virtualItem._deviceId)
                added.Add(virtualItem)
                SyncDevice.PreloadIcon(virtualItem._deviceId)
                SyncLock _lock
                    _byKey(virtualItem._deviceId) = virtualItem
                    _byPath(virtualItem.GetBaseFolder()) = virtualItem
                End SyncLock
            End If
        Next
        ' Published after the loop so readers never see a half-filled array.
        VirtualDevices = virtualItems

        ' Picks up drive mappings added to the configuration since the last call; existing base
        ' folders are left alone.
        LoadNetworkFolders()

        'mtp-detected devices
        Try
            ' A failure to list MTP devices is logged and skips only the MTP step; the rest of the
            ' refresh still runs.
            deviceNames = MtpDeviceSource.GetDeviceIds()
        Catch ex As Exception
            deviceNames = Nothing
            ErrorLog.LogWithTimestamp("MTP device detection failed=" & ex.Message)
        End Try
        If deviceNames IsNot Nothing Then
            For j = 0 To deviceNames.Length - 1
                deviceName = deviceNames(j)
                Try
                    If _itemKeys.IndexOf(deviceName) = -1 Then
                        mtpDevice = New MtpDeviceSource(deviceName)
                        ' When afpr is True and a device is already indexed under the same base
                        ' folder, the MTP details are copied onto that device instead of
                        ' registering a second one; an IPodDevice takes only afpe. Otherwise the
                        ' MTP device is added only if it is active with at least one supported
                        ' format.
                        If mtpDevice.afpr Then
                            If _byPath.TryGetValue(mtpDevice.GetBaseFolder(), existing) Then
                                If TypeOf existing Is IPodDevice Then
                                    existing.afpe = mtpDevice.afpe
                                Else
                                    With CType(existing, DriveMediaSource)
                                        ._rootPath = mtpDevice._rootPath
                                        ._friendlyName = mtpDevice._friendlyName
                                        ._manufacturer = mtpDevice._manufacturer
                                        .afpe = mtpDevice.afpe
                                        ._volumeLabel = mtpDevice._volumeLabel
                                    End With
                                End If
                            End If
                        ElseIf mtpDevice._isActive AndAlso mtpDevice._supportedFormats.Count > 0 Then
                            AddItem(mtpDevice, applySettings)
                            added.Add(mtpDevice)
                            SyncDevice.PreloadIcon(mtpDevice._deviceId)
                        End If
                    End If
                Catch ex As Exception
                    ' Errors for one device id are logged and the loop moves on, so other ids are
                    ' still tried.
                    ErrorLog.LogWithTimestamp("Unable to initialise device=" & ex.Message)
                End Try
            Next
        End If

        Try
            ' Settings errors are logged rather than thrown, so a refresh still hands back its
            ' added and removed lists.
            ApplyDeviceSettings()
        Catch ex As Exception
            ErrorLog.WriteExceptionToLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds or reuses a device for each drive from GetLogicalDrives and indexes it. Only newly
    ''' found removable drives are put into Items and returned. CD drives live in _cdDrives, and
    ''' other drive types are only indexed in the maps, getting a new DriveMediaSource on each call.
    ''' </summary>
    Private Shared Function LoadDrives(ByVal allowPrompts As Boolean) As List(Of SyncDevice)
        Dim db As SyncDevice = Nothing
        Dim added As New List(Of SyncDevice)
        For Each driveInfo As IO.DriveInfo In GetLogicalDrives(allowPrompts)
            Try
                Dim drive__ As String = driveInfo.RootDirectory.FullName
                ' Drives configured as virtual device folders are skipped here; the virtual device
                ' pass in LoadAndRefreshItems covers them.
                If DeviceConfiguration.VirtualDeviceFolders.Contains(New FolderPath(drive__)) Then
                    Continue For
                End If
                Dim i As Integer = _itemKeys.IndexOf(drive__)
                If i <> -1 Then
                    db = Items(i)
                Else
                    Select Case driveInfo.DriveType
                        Case IO.DriveType.CDRom
                            ' CD drives are matched by upper-cased letter, so a drive seen before
                            ' keeps its CdDrive object and settings.
                            Dim l As Char = Char.ToUpper(drive__.Chars(0))
                            Dim anySupported As Boolean = False
                            For j As Integer = 0 To _cdDrives.Count - 1
                                If _cdDrives(j).DriveLetter = l Then
                                    anySupported = True
                                    db = _cdDrives(j)
                                    Exit For
                                End If
                            Next
                            If Not anySupported Then
                                db = New CdDrive(driveInfo)
                                _cdDrives.Add(CType(db, CdDrive))
                            End If
                        Case IO.DriveType.Removable
                            Dim found As MusicBeeIPod.IPod = Nothing
                            Try
                                ' A removable drive with an iPod_Control folder is tried as an
                                ' iPod. Any failure while loading it is swallowed and the drive
                                ' falls back to a plain DriveMediaSource.
                                If FileServices.FileServices.FileSearch.yqw(FolderPath.acpw(drive__, "iPod_Control")) Then
                                    found = MusicBeeIPod.IPod.GetiPodByDrive(drive__, CType(1, MusicBeeIPod.IPodLoadAction))
                                End If
                            Catch
                            End Try
                            If found Is Nothing Then
                                db = New DriveMediaSource(driveInfo)
                            Else
                                db = New IPodDevice(found, driveInfo)
                            End If
                            Items.Add(db)
                            _itemKeys.Add(drive__)
                            added.Add(db)
                        Case Else
                            db = New DriveMediaSource(driveInfo)
                    End Select
                End If
                SyncLock _lock
                    ' When afps is True, the device replaces whatever is indexed under its id and
                    ' base folder. Otherwise it only fills empty slots, so a device registered
                    ' earlier under the same id or folder is kept.
                    If db.afps Then
                        _byKey(db._deviceId) = db
                        _byPath(db.GetBaseFolder()) = db
                    Else
                        If Not _byKey.ContainsKey(db._deviceId) Then
                            _byKey(db._deviceId) = db
                        End If
                        If Not _byPath.ContainsKey(db.GetBaseFolder()) Then
                            _byPath(db.GetBaseFolder()) = db
                        End If
                    End If
                End SyncLock
            Catch ex As Exception
                ' A failing drive is logged and skipped so the remaining drives still load.
                ErrorLog.WriteExceptionToLog(ex)
            End Try
        Next

        Return added
    End Function

    ''' <summary>
    ''' Creates a DirectoryItem for each configured drive mapping whose base folder is not yet
    ''' indexed, keyed by the mapping's string. These devices are indexed only and never put into
    ''' Items.
    ''' </summary>
    Private Shared Sub LoadNetworkFolders()
        Dim baseUrl As FolderPath
        Dim db As DirectoryItem
        SyncLock _lock
            For Each baseUrl In DeviceConfiguration.DriveMappings
                If Not _byPath.ContainsKey(baseUrl) Then
                    db = New DirectoryItem(CStr(baseUrl))
                    _byKey(CStr(baseUrl)) = db
                    _byPath(db._targetFolder) = db
                End If
            Next
        End SyncLock
    End Sub

    Private Shared Sub ApplyDeviceSettings()
        ' Walks Items in reverse under their lock and merges stored settings into each.
        SyncLock Items
            For i As Integer = Items.Count - 1 To 0 Step -1
                ApplyDeviceSettings(Items(i))
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Looks for a stored configuration with the same id. On a match it copies the sync options;
    ''' for shared devices it also copies the target folder, rebases the live device's root and
    ''' writes that root back to the stored entry. With no match the device itself is appended to
    ''' DeviceConfiguration.Devices, so later refreshes find it. OnDisconnected is called on both
    ''' paths.
    ''' </summary>
    Private Shared Sub ApplyDeviceSettings(ByVal db As SyncDevice)
        For Each newDb As SyncDevice In DeviceConfiguration.Devices
            If newDb._deviceId = db._deviceId Then
                db._syncOptions = newDb._syncOptions
                If db._deviceKind = DeviceKind.[Shared] Then
                    db._targetFolder = newDb._targetFolder
                    db.RebaseRootPath(True)
                    newDb._rootPath = db._rootPath
                    newDb.RebaseRootPath(False)
                End If
                db.OnDisconnected()
                Return
            End If
        Next

        DeviceConfiguration.Devices.Add(db)

        db.OnDisconnected()
    End Sub

    ''' <summary>
    ''' Indexes a device without putting it into Items, so refreshes neither remove nor list it.
    ''' Items-added listeners get a one-element added list and Nothing for removed.
    ''' </summary>
    Public Shared Sub RegisterItem(ByVal newDevice As SyncDevice)
        AddedItems.Add(newDevice)
        SyncLock _lock
            _byPath(newDevice.GetBaseFolder()) = newDevice
            _byKey(newDevice._deviceId) = newDevice
        End SyncLock
        Dim handler As ItemsAddedHandler = _itemsAddedHandler
        If handler IsNot Nothing Then
            handler.Invoke(New SyncDevice() {newDevice}, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Adds to Items and _itemKeys together to keep their indexes aligned. With mergeIfNecessary__
    ''' True, stored settings are applied and list-changed listeners get a one-element added list
    ''' outside the Items lock; with False nothing is announced.
    ''' </summary>
    Public Shared Sub AddItem(ByVal newdevice As SyncDevice, ByVal mergeIfNecessary__ As Boolean)
        SyncLock Items
            _itemKeys.Add(newdevice._deviceId)
            Items.Add(newdevice)
            SyncLock _lock
                _byKey(newdevice._deviceId) = newdevice
                _byPath(newdevice.GetBaseFolder()) = newdevice
            End SyncLock
        End SyncLock
        If mergeIfNecessary__ Then
            ApplyDeviceSettings(newdevice)
            Dim handler As ItemsChangedHandler = _listChangedHandler
            If handler IsNot Nothing Then
                handler.Invoke(New SyncDevice() {newdevice}, Nothing)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Removes the first device whose id matches exactly. Listeners are told only if one was found,
    ''' and they receive Nothing as the added list.
    ''' </summary>
    Public Shared Sub RemoveItem(ByVal alias_ As String)
        Dim i As Integer
        Dim database As SyncDevice
        Dim removed As New List(Of SyncDevice)
        SyncLock Items
            For i = 0 To Items.Count - 1
                database = Items(i)
                If database._deviceId = alias_ Then
                    SyncLock _lock
                        _byKey.Remove(alias_)
                        _byPath.Remove(database.GetBaseFolder())
                    End SyncLock
                    Items.RemoveAt(i)
                    _itemKeys.RemoveAt(i)
                    database.OnSyncStarting()
                    removed.Add(database)
                    Exit For
                End If
            Next
        End SyncLock
        If removed.Count > 0 Then
            Dim handler As ItemsChangedHandler = _listChangedHandler
            If handler IsNot Nothing Then
                handler.Invoke(Nothing, removed)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Virtual devices are checked first, so a path inside a virtual folder resolves to one even
    ''' when a drive is indexed for the same location. An empty path gives _nullSource. An unindexed
    ''' UNC path gets a DirectoryItem cached in _byPath so later calls reuse it; any other unknown
    ''' path gives _nullSource.
    ''' </summary>
    Public Shared Function GetItemForPath(ByVal file As FilePath2) As SyncDevice
        For Each virtualDevice As SyncDevice In VirtualDevices
            If virtualDevice._targetFolder.IsUnderPathString(file) Then
                Return virtualDevice
            End If
        Next
        If file.IsEmpty() Then
            Return _nullSource
        End If
        Dim db As SyncDevice = Nothing
        If Not _byPath.TryGetValue(CType(file.GetNormalized(), FolderPath), db) Then
            If file.GetRaw().StartsWith("\\", StringComparison.Ordinal) Then
                db = New DirectoryItem(file.GetNormalized())
                SyncLock _lock
                    _byPath(CType(file.GetNormalized(), FolderPath)) = db
                End SyncLock
            Else
                db = _nullSource
            End If
        End If
        Return db
    End Function

    ''' <summary>
    ''' Same resolution for folders, keyed by GetCanonicalPath, without the empty-path check of the
    ''' file overload.
    ''' </summary>
    Public Shared Function GetItemForPath(ByVal file As FolderPath) As SyncDevice
        For Each virtualDevice As SyncDevice In VirtualDevices
            If virtualDevice._targetFolder.IsUnderPathString(file) Then
                Return virtualDevice
            End If
        Next
        Dim db As SyncDevice = Nothing
        If Not _byPath.TryGetValue(CType(file.GetCanonicalPath(), FolderPath), db) Then
            If file.Path.StartsWith("\\", StringComparison.Ordinal) Then
                db = New DirectoryItem(file.GetCanonicalPath())
                SyncLock _lock
                    _byPath(CType(file.GetCanonicalPath(), FolderPath)) = db
                End SyncLock
            Else
                db = _nullSource
            End If
        End If
        Return db
    End Function

    ''' <summary>
    ''' Unknown keys give _nullSource rather than Nothing, so callers can use the result without a
    ''' null check.
    ''' </summary>
    Public Shared Function GetItemByName(ByVal dbBase As String) As SyncDevice
        Dim ret As SyncDevice = Nothing
        If _byKey.TryGetValue(dbBase, ret) Then
            Return ret
        End If
        Return _nullSource
    End Function

    ''' <summary>
    ''' Returns a copy so callers can enumerate or change it without affecting the registry's own
    ''' list.
    ''' </summary>
    Public Shared Function GetDriveSlots() As List(Of CdDrive)
        Return New List(Of CdDrive)(_cdDrives)
    End Function

    ''' <summary>
    ''' Acts only when the owning device reports afpr; paths on other devices are left untouched.
    ''' </summary>
    Public Shared Sub Unmount(ByVal file__ As FilePath2)
        If GetItemForPath(file__).afpr Then
            FileServices.FileServices.FileService.ypv(file__)
        End If
    End Sub

#Region " Database Media File Methods "

    ''' <summary>
    ''' Each method in this region resolves the owning device with GetItemForPath and forwards to
    ''' it. Unknown local paths therefore go to _nullSource and unknown UNC paths to a
    ''' DirectoryItem.
    ''' </summary>
    Public Shared Function PathExists(ByVal baseUrl As FolderPath) As Boolean
        Return GetItemForPath(baseUrl).IsFolderUsable(baseUrl)
    End Function

    Public Shared Function GetChildPaths(ByVal containerUrl As FolderPath) As List(Of FolderPath)
        Return GetItemForPath(containerUrl).GetSubFolders(containerUrl)
    End Function

    Public Shared Function EnumerateItems(ByVal folder As FolderPath, ByVal kind As MediaKind, ByVal cancel As FileServices.SearchOption) As List(Of MediaFile)
        Return GetItemForPath(folder).GetItems(folder, kind, cancel)
    End Function

    Public Shared Sub CreateDirectory(ByVal newFolder As FolderPath)
        GetItemForPath(newFolder).OnFolderCreated(newFolder)
    End Sub

    ''' <summary>
    ''' Within one device, the device builds the old-to-new path map. Across devices the source must
    ''' be a DriveMediaSource and the target must report afpr, or NotSupportedException is thrown.
    ''' Thumbnails are then reindexed, FileSearch.yra is called on the old folder, and an empty list
    ''' is returned.
    ''' </summary>
    Public Shared Function MoveItems(ByVal containerUrl As FolderPath, ByVal newContainerUrl As FolderPath) As List(Of KeyValuePair(Of FilePath2, FilePath2))
        Dim db As SyncDevice = GetItemForPath(containerUrl)
        Dim newDb As SyncDevice = GetItemForPath(newContainerUrl)
        If Not newDb Is db Then
            Dim driveDb As DriveMediaSource = TryCast(db, DriveMediaSource)
            If driveDb Is Nothing OrElse Not newDb.afpr Then
                Throw New NotSupportedException()
            End If
            Dim results As New List(Of KeyValuePair(Of FilePath2, FilePath2))
            driveDb.ReindexThumbnails(containerUrl, newContainerUrl, True)
            FileServices.FileServices.FileSearch.yra(containerUrl, False)
            Return results
        End If
        Return db.BuildRenameMap(containerUrl, newContainerUrl)
    End Function

    ''' <summary>
    ''' Unlike MoveItems there is no same-device shortcut: the source must always be a
    ''' DriveMediaSource and the target must report afpr.
    ''' </summary>
    Public Shared Sub RenameItem(ByVal containerUrl As FolderPath, ByVal newContainerUrl As FolderPath)
        Dim db As SyncDevice = GetItemForPath(containerUrl)
        Dim newDb As SyncDevice = GetItemForPath(newContainerUrl)
        Dim driveDb As DriveMediaSource = TryCast(db, DriveMediaSource)
        If driveDb Is Nothing OrElse Not newDb.afpr Then
            Throw New NotSupportedException()
        End If
        driveDb.ReindexThumbnails(containerUrl, newContainerUrl, False)
    End Sub

    Public Shared Sub DeleteItem(ByVal containerUrl As FolderPath)
        ' A fresh selection with an empty category set is passed to CanWriteTo. When the device
        ' refuses, the call returns without deleting anything.
        Dim skipXmlAndBitmapDelete As New TrackSelection With {.Categories = New HashSet(Of FolderPath)(PathComparer.sql)}
        Dim db As SyncDevice = GetItemForPath(containerUrl)
        If Not db.CanWriteTo(skipXmlAndBitmapDelete, containerUrl) Then
            Return
        End If
        db.RemoveFolders(New FolderPath() {containerUrl})
    End Sub

    ''' <summary>
    ''' Collects folders to remove, grouped per device, then calls RemoveFolders once per device.
    ''' Each provided folder and each of its ancestors is collected until the device refuses one, a
    ''' stop folder is reached or the root is hit. Accepted folders are also recorded in
    ''' context.Categories, which is first replaced with a new set.
    ''' </summary>
    Public Shared Sub IndexPaths(ByVal context As TrackSelection, ByVal provided__ As IEnumerable(Of FolderPath), ByVal db As SyncDevice)
        Dim containerDb As SyncDevice
        Dim dir As FolderPath
        Dim fileUrls As List(Of FolderPath) = Nothing
        Dim i As Integer
        Dim results As Dictionary(Of SyncDevice, List(Of FolderPath))
        Dim bin As FolderPath = FolderPath.acpw(AppState.hrf, "Downloads")
        Dim coverArtDataFolder As FolderPath = RipSettings.GetFolderPathOrDefault()
        results = New Dictionary(Of SyncDevice, List(Of FolderPath))
        context.Categories = New HashSet(Of FolderPath)(PathComparer.sql)
        Dim checkManagedFolders As Boolean
        For Each dir In provided__
            Try
                ' Folders under AppEnvironment.adin, the Downloads folder under AppState.hrf, or
                ' the folder from RipSettings.GetFolderPathOrDefault are never collected.
                If dir.IsUnder(AppEnvironment.adin) OrElse dir.IsUnderPathString(bin) OrElse dir.IsUnderPathString(coverArtDataFolder) Then
                    Continue For
                End If
                ' A provided folder that contains any folder listed by AppState.ServiceHub.wh.hwg
                ' is skipped whole.
                If AppState.ServiceHub.wh.hwg IsNot Nothing Then
                    For Each importDir As FolderPath In AppState.ServiceHub.wh.hwg
                        If importDir.IsUnder(dir) Then
                            GoTo Continue_Loop
                        End If
                    Next
                End If
                ' An explicit db overrides the per-folder lookup, so every folder is sent to that
                ' device.
                containerDb = If(db, GetItemForPath(dir))
                checkManagedFolders = containerDb.afps
                Do
                    If checkManagedFolders Then
                        ' For devices with afps set, folders within the device's music, podcast,
                        ' audiobook, video or playlist folders are left out, along with their
                        ' ancestors.
                        If dir.IsUnderPathString(containerDb.GetMusicFolder()) OrElse dir.IsUnderPathString(containerDb.GetPodcastFolder()) OrElse dir.IsUnderPathString(containerDb.GetAudiobookFolder()) OrElse dir.IsUnderPathString(containerDb.GetVideoFolder()) OrElse dir.IsUnderPathString(containerDb.GetPlaylistFolder()) Then
                            GoTo Continue_Loop
                        End If
                    End If
                    If Not containerDb.CanWriteTo(context, dir) Then
                        GoTo Continue_Loop
                    End If
                    context.Categories.Add(dir)
                    If Not results.TryGetValue(containerDb, fileUrls) Then
                        fileUrls = New List(Of FolderPath)
                        results(containerDb) = fileUrls
                    Else
                        ' Before dir is appended, entries already in this device's list for which
                        ' dir.IsUnderPathString holds are dropped, so the list does not keep both.
                        For i = fileUrls.Count - 1 To 0 Step -1
                            If dir.IsUnderPathString(fileUrls(i)) Then
                                fileUrls.RemoveAt(i)
                            End If
                        Next
                    End If
                    fileUrls.Add(dir)
                    ' Moves one level up. The loop ends at a root-like folder, at a folder for
                    ' which AppState.hsh returns True, or inside the Downloads or
                    ' GetFolderPathOrDefault folders.
                    dir = dir.GetParent()
                Loop While Not dir.IsRootLike() AndAlso Not AppState.hsh(dir) AndAlso Not dir.IsUnderPathString(bin) AndAlso Not dir.IsUnderPathString(coverArtDataFolder)
            Catch
            End Try
' Jump target for skipping a folder. Errors for one folder are swallowed so the others are still
' processed.
Continue_Loop:
        Next
        Dim resultFiles As List(Of FolderPath)
        ' A removal error on one device does not stop the others.
        For Each result As KeyValuePair(Of SyncDevice, List(Of FolderPath)) In results
            Try
                Dim resultDb As SyncDevice
                resultDb = result.Key
                resultFiles = result.Value
                resultDb.RemoveFolders(resultFiles)
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Matches playlist display names ignoring case and stops at the first match.
    ''' </summary>
    Public Shared Function ContainsEntryNamed(ByVal folder As FolderPath, ByVal fileType As String) As Boolean
        For Each base As PlaylistFile In GetEntries(folder)
            If String.Compare(base.GetDisplayName(), fileType, StringComparison.OrdinalIgnoreCase) = 0 Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Shared Function GetEntries(ByVal folder As FolderPath) As List(Of PlaylistFile)
        Return GetItemForPath(folder).GetPlaylists(folder)
    End Function

    Public Shared Function GetItemsAt(ByVal file As FilePath2) As List(Of MediaFile)
        Return GetItemForPath(file).GetChildItems(file)
    End Function

    Public Shared Sub SaveEntry(ByVal file As PlaylistFile, ByVal newlyEmbeddedImages As List(Of MediaFile))
        GetItemForPath(file.GetPath()).SetPlaylistItems(file, newlyEmbeddedImages)
    End Sub

    ''' <summary>
    ''' Playlists can only move within one device. A target on another device throws
    ''' NotSupportedException with the source path as its message.
    ''' </summary>
    Public Shared Sub MoveEntry(ByVal tagFileUrl As PlaylistFile, ByVal newTagFileUrl As FilePath2)
        Dim tagFileDb As SyncDevice = GetItemForPath(tagFileUrl.GetPath())
        Dim newTagFileDb As SyncDevice = GetItemForPath(newTagFileUrl)
        If Not tagFileDb Is newTagFileDb Then
            Throw New NotSupportedException(CStr(tagFileUrl.GetPath()))
        End If

        tagFileDb.AddPlaylistEntry(tagFileUrl, newTagFileUrl)
    End Sub

    Public Shared Sub DeleteEntry(ByVal tagFileUrl As PlaylistFile)
        GetItemForPath(tagFileUrl.GetPath()).DeletePlaylist(tagFileUrl)
    End Sub

    Public Shared Function IsDirectory(ByVal file As FilePath2) As Boolean
        Return GetItemForPath(file).CanRemoveFile(file)
    End Function

    Public Shared Function IsFile(ByVal containerUrl As FilePath2) As Boolean
        Return GetItemForPath(containerUrl).__n8d7f9feb243f72d1b923dbbe(containerUrl)
    End Function

    Public Shared Function GetProperties(ByVal file As FilePath2) As FileStamp
        Return GetItemForPath(file).GetFileStamp(file)
    End Function

    Public Shared Function GetLastWriteTime(ByVal file As FilePath2) As Date
        Return GetItemForPath(file).GetLastModified(file)
    End Function

    Public Shared Sub SetProperties(ByVal file As FilePath2, ByVal value As FileStamp)
        GetItemForPath(file).SetFileStamp(file, value)
    End Sub

    Public Shared Function GetFileItem(ByVal file As FilePath2) As MediaFile
        Return GetItemForPath(file).GetExistingItem(file)
    End Function

    Public Shared Function GetMetadata(ByVal file As FilePath2) As List(Of PictureInfo)
        Return GetItemForPath(file).GetArtwork(file)
    End Function

    Public Shared Function GetRecord(ByVal file As FilePath2) As ByteBuffer
        Return GetItemForPath(file).GetFileInfo(file)
    End Function

    Public Shared Sub DeletePath(ByVal file As FilePath2)
        GetItemForPath(file).WriteSidecarFile(New TrackSelection, file, Nothing)
    End Sub

    ''' <summary>
    ''' A move within one device, or between two devices that both report afpr, uses the device's
    ''' own replace. Otherwise the destination folder is created if unusable, the file is copied
    ''' with overwrite, and the source is marked removed. url is then updated in place with the new
    ''' path, modified date and artwork, so callers holding it see the moved file.
    ''' </summary>
    Public Shared Sub MoveItem(ByVal context As TrackSelection, ByVal url As MediaFile, ByVal dt As FilePath2)
        Dim dbFrom As SyncDevice = GetItemForPath(url.Path)
        Dim dbTo As SyncDevice = GetItemForPath(dt)
        If dbFrom Is dbTo OrElse (dbFrom.afpr AndAlso dbTo.afpr) Then
            dbFrom.ReplaceItem(context, url, dt)
        Else
            If Not dbTo.IsFolderUsable(dt.GetDirectory()) Then
                dbTo.OnFolderCreated(dt.GetDirectory())
            End If
            Dim newUrl As MediaFile = dbTo.CreateItem(context, url, dt, True, Nothing)
            dbFrom.MarkItemRemoved(url, False)
            url.Path = dt
            url.DateModified = newUrl.DateModified
            url.Artwork = newUrl.Artwork
        End If
    End Sub

    ''' <summary>
    ''' Copies without overwriting an existing destination.
    ''' </summary>
    Public Shared Function CopyItem(ByVal context As TrackSelection, ByVal url As MediaFile, ByVal dt As FilePath2) As MediaFile
        Return GetItemForPath(dt).CreateItem(context, url, dt, False, Nothing)
    End Function

    Public Shared Function CopyItem(ByVal context As TrackSelection, ByVal url As MediaFile, ByVal dt As FilePath2, ByVal overwriteDestinationIfPresent__ As Boolean) As MediaFile
        Dim ret As MediaFile = GetItemForPath(dt).CreateItem(context, url, dt, overwriteDestinationIfPresent__, Nothing)
        ' After copying, a read-only flag on the destination is cleared while other attributes
        ' stay: ReadOnly plus Archive (1 + 32 = 33) becomes 32.
        Dim attr As System.IO.FileAttributes = FileServices.FileServices.FileService.ypw(dt, False)
        If (attr And System.IO.FileAttributes.ReadOnly) = System.IO.FileAttributes.ReadOnly Then
            FileServices.FileServices.FileService.ypx(dt, attr And Not System.IO.FileAttributes.ReadOnly, False)
        End If
        Return ret
    End Function

    Public Shared Sub DeleteItemAt(ByVal file As FilePath2)
        GetItemForPath(file).MarkItemRemoved(file, False)
    End Sub

    Public Shared Function DeleteItemAt(ByVal url As MediaFile) As Boolean
        GetItemForPath(url.Path).MarkItemRemoved(url, False)
    End Function

    Public Shared Sub RenameEntry(ByVal file As MediaFile, ByVal dt As FilePath2)
        GetItemForPath(file.Path).SetItemPath(file, dt)
    End Sub

    Public Shared Function OpenFile(ByVal file As FilePath2, ByVal options__ As IO.FileOptions) As IO.Stream
        Return GetItemForPath(file).__n1b1cbfe0d0b49dbdcc203e36(file, options__)
    End Function

    Public Shared Function OpenRead(ByVal file As FilePath2) As IO.Stream
        Return GetItemForPath(file).OpenReadStream(file)
    End Function

    Public Shared Function OpenWithMode(ByVal file As FilePath2, ByVal accessMode As IO.FileMode, ByVal bufferSize As Integer) As IO.Stream
        Return GetItemForPath(file).OpenWriteStream(file, accessMode, bufferSize)
    End Function

    Public Shared Function OpenWithMode(ByVal file As MediaFile, ByVal accessMode As IO.FileMode, ByVal bufferSize As Integer) As IO.Stream
        Return GetItemForPath(file.Path).OpenItemStream(file, accessMode, bufferSize)
    End Function
#End Region

#End Region

    ''' <summary>
    ''' Called by the drive-change timer. It refreshes with settings applied, and notifies
    ''' list-changed listeners outside the Items lock only when something was added or removed.
    ''' </summary>
    Private Shared Sub RefreshAfterDriveChange()
        Dim toLoad As New List(Of SyncDevice)
        Dim toUnload As New List(Of SyncDevice)
        SyncLock Items
            LoadAndRefreshItems(toLoad, toUnload, True)
        End SyncLock
        If toLoad.Count > 0 OrElse toUnload.Count > 0 Then
            Dim handler As ItemsChangedHandler = _listChangedHandler
            If handler IsNot Nothing Then
                handler.Invoke(toLoad, toUnload)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles arrival and removal for CD drives only; letters with no CdDrive are ignored. On
    ''' arrival the disc state is refreshed before listeners hear about it, and only the first
    ''' matching drive is reported.
    ''' </summary>
    Private Shared Sub OnDriveEvent(ByVal letter As Char, ByVal action As DeviceAction)
        For Each drive As CdDrive In _cdDrives
            If drive.DriveLetter = letter Then
                If action = DeviceAction.Arrived Then
                    drive.RefreshDiscState()
                End If
                Dim handler As DeviceEventHandler = _deviceEventHandler
                If handler IsNot Nothing Then
                    handler.Invoke(New LibraryProfilePair(drive, action))
                End If
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Hidden native window that receives device-change broadcasts. Volume media arrivals and
    ''' removals go straight to OnDriveEvent, while other device-change messages restart a one-shot
    ''' timer that rescans drives and refreshes the registry.
    ''' </summary>
    Private NotInheritable Class DriveChangeWindow
        Inherits NativeWindow

        Private ReadOnly _timer As Threading.Timer
        Private ReadOnly _sync As Object

        Public Sub New()
            ' The timer is created stopped, with due time -1, and is armed only from WndProc.
            _timer = New Threading.Timer(
                Sub(state As Object)
                    Try
                        ' _sync serializes timer callbacks, so two rescans never overlap and
                        ' _knownDrives is replaced by one of them at a time.
                        SyncLock _sync
                            Dim drives As String() = IO.Directory.GetLogicalDrives()
                            For Each drive As String In drives
                                Dim info As New IO.DriveInfo(drive)
                                ' A removable drive missing from the last snapshot is treated as
                                ' new and polled up to 60 times, one second apart. This gives it
                                ' up to about a minute to become ready before the refresh, while
                                ' the callback thread blocks.
                                If info.DriveType = IO.DriveType.Removable AndAlso Array.IndexOf(_knownDrives, drive) = -1 Then
                                    For attempt As Integer = 1 To 60
                                        If FileServices.FileServices.bgp.ypq(drive) Then
                                            Exit For
                                        End If
                                        Threading.Thread.Sleep(1000)
                                    Next
                                End If
                            Next
                            ' The new snapshot is stored before refreshing, so the next rescan
                            ' waits only on drives inserted after this one.
                            _knownDrives = drives
                            RefreshAfterDriveChange()
                        End SyncLock
                    Catch
                    End Try
                End Sub, Nothing, -1, -1)
            ' The timer cannot fire before _sync is set, because it is armed only from WndProc,
            ' which needs the handle created below.
            _sync = New Object()
            Dim cp As New CreateParams() With {.Style = Integer.MinValue, .ExStyle = 128}
            CreateHandle(cp)
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Message)
            ' WM_DEVICECHANGE
            If m.Msg = 537 Then
                ' The header is marshalled first, and the full volume structure only when the
                ' device type is Volume. Only broadcasts whose flags equal Media exactly are
                ' dispatched, one call per drive letter in the unit mask, with each call's errors
                ' swallowed.
                Select Case m.WParam.ToInt32()
                    Case 32768
                        If CType(Marshal.PtrToStructure(m.LParam, GetType(DeviceBroadcastHeader)), DeviceBroadcastHeader)._deviceType = BroadcastDeviceType.Volume Then
                            Dim volume As VolumeBroadcast = CType(Marshal.PtrToStructure(m.LParam, GetType(VolumeBroadcast)), VolumeBroadcast)
                            If volume._flags = VolumeFlags.Media Then
                                For Each letter As Char In volume.GetDriveLetters()
                                    Try
                                        OnDriveEvent(letter, DeviceAction.Arrived)
                                    Catch
                                    End Try
                                Next
                            End If
                        End If
                    Case 32772
                        If CType(Marshal.PtrToStructure(m.LParam, GetType(DeviceBroadcastHeader)), DeviceBroadcastHeader)._deviceType = BroadcastDeviceType.Volume Then
                            Dim volume As VolumeBroadcast = CType(Marshal.PtrToStructure(m.LParam, GetType(VolumeBroadcast)), VolumeBroadcast)
                            If volume._flags = VolumeFlags.Media Then
                                For Each letter As Char In volume.GetDriveLetters()
                                    Try
                                        OnDriveEvent(letter, DeviceAction.Removed)
                                    Catch
                                    End Try
                                Next
                            End If
                        End If
                    ' Any other device-change code restarts the timer at 2.5 seconds. A burst of
                    ' messages keeps pushing it back, so one rescan runs after the burst settles.
                    Case Else
                        _timer.Change(2500, -1)
                End Select
            End If
            ' Every message, handled or not, is passed on to default processing.
            MyBase.WndProc(m)
        End Sub

        ''' <summary>
        ''' Device type values compared against the broadcast header; only Volume is acted on.
        ''' </summary>
        Friend Enum BroadcastDeviceType As UInteger
            Oem = 0
            DeviceNode = 1
            Volume = 2
        End Enum

        ''' <summary>
        ''' Flag values of the volume broadcast; the window acts only when the field equals Media.
        ''' </summary>
        Friend Enum VolumeFlags As UShort
            Media = 1
            Network = 2
        End Enum

        ''' <summary>
        ''' Sequential layout lets Marshal.PtrToStructure read fields in declared order from the
        ''' broadcast memory; the first three fields match DeviceBroadcastHeader.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Friend Structure VolumeBroadcast
            Public _size As UInteger
            Public _deviceType As BroadcastDeviceType
            Public _reserved As UInteger
            Public _unitMask As UInteger
            Public _flags As VolumeFlags

            ''' <summary>
            ''' Bit n of the unit mask stands for the letter A plus n, so a mask of 20 (binary
            ''' 10100) gives C and E.
            ''' </summary>
            Public Function GetDriveLetters() As List(Of Char)
                Dim result As New List(Of Char)
                For i As Integer = AscW("A"c) To AscW("Z"c)
                    If (CLng(Me._unitMask) And (1 << (i - 65))) <> 0 Then
                        result.Add(ChrW(i))
                    End If
                Next
                Return result
            End Function
        End Structure

        ''' <summary>
        ''' Leading fields of a broadcast, read first to learn the device type before the larger
        ''' volume structure is read.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Friend Structure DeviceBroadcastHeader
            Public _size As UInteger
            Public _deviceType As BroadcastDeviceType
            Public _reserved As UInteger
        End Structure
    End Class

    ''' <summary>
    ''' Listener signatures. ItemsAddedHandler is invoked by RegisterItem with Nothing as removed,
    ''' and ItemsChangedHandler may receive Nothing for either list.
    ''' </summary>
    Public Delegate Sub DeviceEventHandler(ByVal args As LibraryProfilePair)
    Public Delegate Sub ItemsChangedHandler(ByVal added As IList(Of SyncDevice), ByVal removed As IList(Of SyncDevice))
    Public Delegate Sub ItemsAddedHandler(ByVal added As IList(Of SyncDevice), ByVal removed As IList(Of SyncDevice))
End Class
