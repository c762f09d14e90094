' Routes file, folder, playlist and stream operations to a Storage object chosen by path root,
' device id or URL scheme. It also keeps the registry of those objects current as drives, CDs,
' iPods, portable devices, virtual folders and network shares appear and disappear. The shared
' constructor seeds the registry with web storage, network shares and non-removable drives,
' applies saved rip settings to CD drives, then signals that storage is loaded. StartListening
' creates a hidden window whose device-change messages either report CD insertion or removal
' directly or arm a timer that rescans drives through ExecuteRefresh. ActiveDevices is both the
' list of attached devices and the lock guarding it and its parallel id list, and
' DeviceStatusChange is raised after that lock is released.
Imports MusicBee.Api.Enums
Imports MusicBee.Api.Columns
Imports System.IO
Imports System.Runtime.InteropServices
Imports MusicBee.Objects
Imports MusicBee.Media.Device

Namespace Media


    Friend Class StorageManager

        ''' <summary>
        ''' Runs once before first use of the class. All storage discovery sits inside one Try, so a
        ''' failure partway through leaves the registry partly filled but still releases anyone
        ''' waiting on StorageLoaded. System folder collection runs afterwards, outside that Try,
        ''' and uses the recycle bin folders gathered by the drive scan.
        ''' </summary>
        Shared Sub New()
            Try
                Dim systemFolder = New FolderLocation(Environment.SpecialFolder.System)
                StorageManager.DesktopPath = New FolderLocation(Environment.SpecialFolder.DesktopDirectory)
                ' The user profile folder is taken as the parent of the desktop folder, so a
                ' desktop at C:\Users\name\Desktop gives C:\Users\name.
                StorageManager.UserFolderPath = StorageManager.DesktopPath.ParentPath
                StorageManager.SpecialFolders = New FolderLocation() {StorageManager.UserFolderPath, New FolderLocation(Environment.SpecialFolder.CommonMusic), New FolderLocation(Environment.SpecialFolder.CommonVideos), Settings.EnvironmentSettings.WindowsMusicFolder, New FolderLocation(Environment.SpecialFolder.MyVideos)}

                ' Network shares from settings are registered before the drive scan. The scan only
                ' adds non-removable entries whose keys are not yet present, so these share
                ' entries take precedence.
                StorageManager.RefreshNetworkShares()

                Dim webStorage = New WebStorage()
                StorageManager.storageByDeviceId.Add("http://", webStorage)
                StorageManager.storageByPath.Add(CType("http://", FolderLocation), webStorage)
                ' Initial scan with removable drives excluded, except the one holding the library
                ' root device. It also fills cdDrives and recycleBinFolders, and sets
                ' lastDetectedDrives for the first time.
                StorageManager.ScanDriveList(False)

                ' Saved rip settings are matched to CD drives by position: the n-th drive found in
                ' the scan takes the n-th entry of RipSettings.Drives. With two drives and one
                ' saved entry, drive 0 gets the saved values and drive 1 the defaults below.
                For dc As Integer = 0 To StorageManager.cdDrives.Count - 1
                    Dim cdStorage As CdStorage = StorageManager.cdDrives(dc)
                    If dc >= Settings.RipSettings.Drives.Count Then
                        ' Drives without saved settings start with read offset Integer.MinValue,
                        ' MaximumRipSpeed 0 and every verification option off. Jitter correction
                        ' is on only when the drive does not report accurate streaming.
                        cdStorage.DriveReadOffset = Integer.MinValue
                        cdStorage.MaximumRipSpeed = 0
                        cdStorage.ApplyJitterCorrection = Not cdStorage.IsAccurateStream
                        cdStorage.VerifyRip = False
                        cdStorage.ValidateAgainstAccurateRip = False
                        cdStorage.AlwaysShowAccurateRipResults = False
                        cdStorage.VerifyC2Errors = False
                    Else
                        Dim driveSettings = Settings.RipSettings.Drives(dc)
                        cdStorage.DriveReadOffset = driveSettings.DriveReadOffset
                        cdStorage.MaximumRipSpeed = driveSettings.MaximumRipSpeed
                        cdStorage.ApplyJitterCorrection = driveSettings.ApplyJitterCorrection
                        cdStorage.VerifyRip = driveSettings.VerifyRip
                        cdStorage.ValidateAgainstAccurateRip = driveSettings.ValidateAgainstAccurateRip
                        cdStorage.AlwaysShowAccurateRipResults = driveSettings.AlwaysShowAccurateRipResults
                        cdStorage.VerifyC2Errors = driveSettings.VerifyC2Errors
                    End If
                Next
            Catch ex As Exception
                ErrorHandler.LogError(ex)
            Finally
                ' The Finally runs even when discovery throws, so code blocked on StorageLoaded is
                ' released and the initialised flag is set whatever the outcome.
                MusicBeeApplication.StorageManagerInitialised = True
                MusicBeeApplication.StorageLoaded.Set()
            End Try

            Dim sysFolders = New List(Of FolderLocation)
            ' Recycle bin folders from fixed drives come first, so sysFolders(0) below is one of
            ' them whenever the scan found a fixed drive. Duplicates are skipped with Contains.
            sysFolders.AddRange(StorageManager.recycleBinFolders)
            Dim sysFolderSpecials() As Environment.SpecialFolder = New Environment.SpecialFolder() {Environment.SpecialFolder.Windows, Environment.SpecialFolder.ProgramFiles, Environment.SpecialFolder.ProgramFilesX86}
            For Each sysFolderSpecial As Environment.SpecialFolder In sysFolderSpecials
                Try
                    ' Each special folder is resolved in its own Try; one that fails or resolves
                    ' empty is left out.
                    Dim sysFolder = New FolderLocation(sysFolderSpecial)
                    If Not sysFolder.IsEmpty AndAlso Not sysFolders.Contains(sysFolder) Then sysFolders.Add(sysFolder)
                Catch
                End Try
            Next
            Dim sysFolderNames() As String = New String() {"Program Files", "ProgramData"}
            For Each sysFolderName As String In sysFolderNames
                ' The two names are appended to the root of the first entry. With C:\$RECYCLE.BIN
                ' first, they become C:\Program Files and C:\ProgramData.
                Dim sysFolder = New FolderLocation(sysFolders(0).RootFolderPath & sysFolderName)
                If Not sysFolders.Contains(sysFolder) Then sysFolders.Add(sysFolder)
            Next
            ' SystemFolders is assigned only here, after the main Try has finished.
            StorageManager.SystemFolders = sysFolders.ToArray
        End Sub

        ''' <summary>
        ''' Disposes every storage registered by device id, ignoring errors from each, then empties
        ''' that map. storageByPath, ActiveDevices and cdDrives keep their entries.
        ''' </summary>
        Public Shared Sub Flush()
            For Each deviceStorage As Storage In storageByDeviceId.Values
                Try
                    deviceStorage.Dispose()
                Catch
                End Try
            Next

            storageByDeviceId.Clear()
        End Sub

        ''' <summary>
        ''' The window is created inside a delegate passed to MusicBeeApplication.Invoke. A
        ''' NativeWindow receives its messages on the thread that created its handle, so that
        ''' thread's message loop must be running for device notifications to arrive.
        ''' </summary>
        Public Shared Sub StartListening()
            MusicBeeApplication.Invoke(New MethodInvoker(Sub()
                                                             notificationWindow = New DeviceChangeNotificationWindow()
                                                         End Sub))
        End Sub

        ''' <summary>
        ''' Hidden native window that turns Windows device broadcasts into storage updates. A volume
        ''' arrival or removal carrying the media flag is handled at once as a CD change. Every
        ''' other device-change message restarts a one-shot 2.5 second timer whose callback rescans
        ''' drives, so a burst of messages produces a single refresh.
        ''' </summary>
        Private NotInheritable Class DeviceChangeNotificationWindow
            Inherits NativeWindow

            Private Enum DeviceType As UInt32
                ''' oem-defined device type
                DBT_DEVTYP_OEM = &H0
                ''' devnode number
                DBT_DEVTYP_DEVNODE = &H1
                ''' logical volume
                DBT_DEVTYP_VOLUME = &H2
                ''' serial, parallel
                DBT_DEVTYP_PORT = &H3
                ''' network resource
                DBT_DEVTYP_NET = &H4
            End Enum

            ''' <summary>
            ''' WndProc treats only an exact DBTF_MEDIA value as a media change, so a volume flagged
            ''' as network is not reported as a CD event.
            ''' </summary>
            Private Enum VolumeChangeFlag As UShort
                DBTF_MEDIA = &H1
                DBTF_NET = &H2
            End Enum

            ''' Event structures sent from Windows
            <StructLayout(LayoutKind.Sequential)> _
            Private Structure DEV_BROADCAST_HDR
                ''' <summary>
                ''' Field order and sizes mirror the Windows broadcast header, so
                ''' Marshal.PtrToStructure can read it straight from the message's LParam. The
                ''' header is read first to learn the device type.
                ''' </summary>
                Public dbchSize As UInt32
                Public dbchDeviceType As DeviceType
                Private dbchReserved As UInt32
            End Structure

            ''' <summary>
            ''' Extends the header with the affected drive mask and flags. It is only marshalled
            ''' after the header reports a volume, because other device types carry different
            ''' layouts after the header.
            ''' </summary>
            <StructLayout(LayoutKind.Sequential)> _
            Private Structure DEV_BROADCAST_VOLUME
                ''' size of structure 
                Public dbcvSize As UInt32
                ''' devicetype specific
                Public dbcvDevicetype As DeviceType
                Private dbcvReserved As UInt32
                ''' bit mask of the drive(s) that are affected
                Private dbcvUnitmask As UInt32
                ''' flags
                Public dbcvFlags As VolumeChangeFlag

                ''' <summary>
                ''' Converts the unit mask into drive letters: bit 0 is A, bit 1 is B, and so on up
                ''' to bit 25 for Z. A mask of &amp;H14 has bits 2 and 4 set and yields C and E. The
                ''' mask is widened to Long before masking, so the shifted bit test is done in
                ''' 64-bit arithmetic.
                ''' </summary>
                Public Function GetDrives() As List(Of Char)
                    Dim drives As New List(Of Char)
                    Dim driveLetterCode As Integer = AscW("A"c)
                    Do
                        If (CLng(dbcvUnitmask) And (CLng(1) << (driveLetterCode - AscW("A"c)))) <> 0 Then
                            drives.Add(ChrW(driveLetterCode))
                        End If
                        driveLetterCode += 1
                    Loop While (driveLetterCode <= AscW("Z"c))
                    Return drives
                End Function
            End Structure

            ''' <summary>
            ''' Codes of the Windows device-change notification. Only arrival and remove-complete
            ''' are matched in WndProc, so the query and pending codes fall into Case Else like any
            ''' other device event.
            ''' </summary>
            Private Const WM_DEVICECHANGE As Integer = &H219
            Private Const DBT_DEVICEARRIVAL As Integer = &H8000
            Private Const DBT_DEVICEQUERYREMOVE As Integer = &H8001
            Private Const DBT_DEVICEQUERYREMOVEFAILED As Integer = &H8002
            Private Const DBT_DEVICEREMOVEPENDING As Integer = &H8003
            Private Const DBT_DEVICEREMOVECOMPLETE As Integer = &H8004

            ''' <summary>
            ''' Created disarmed, with a due time and period of -1. WndProc re-arms it as a one-shot
            ''' with Change(2500, -1), and each further message resets the countdown, so the
            ''' callback runs 2.5 seconds after the last message.
            ''' </summary>
            Private timer As New Threading.Timer(AddressOf timer_Tick, Nothing, -1, -1)
            ''' <summary>
            ''' Serialises timer callbacks, which run on thread-pool threads. A later callback,
            ''' armed by new messages during a long readiness wait, blocks here until the first one
            ''' finishes.
            ''' </summary>
            Private ReadOnly resourceLock As New Object

            ''' <summary>
            ''' Creates the handle without showing the window; its only role here is to receive
            ''' broadcast device-change messages.
            ''' </summary>
            Public Sub New()
                Dim cp As New CreateParams()
                cp.Style = &H80000000
                cp.ExStyle = &H80
                ' An empty title: Mono's X11 window layer can't take a window without one.
                cp.Caption = String.Empty
                Me.CreateHandle(cp)
            End Sub

            ''' <summary>
            ''' Arrival and removal are reported per drive letter, each in its own Try. One failing
            ''' handler therefore neither stops the remaining letters nor escapes the window
            ''' procedure. Every message, handled or not, is still passed to MyBase.WndProc for
            ''' default processing.
            ''' </summary>
            Protected Overrides Sub WndProc(ByRef m As Message)
                If (m.Msg = WM_DEVICECHANGE) Then
                    Select Case m.WParam.ToInt32()
                        Case DBT_DEVICEARRIVAL
                            ' The volume structure starts with the same header fields, so LParam
                            ' is read a second time as DEV_BROADCAST_VOLUME only once the type is
                            ' known to be a volume.
                            Dim broadcastHeader As DEV_BROADCAST_HDR = CType(System.Runtime.InteropServices.Marshal.PtrToStructure(m.LParam, GetType(DEV_BROADCAST_HDR)), DEV_BROADCAST_HDR)
                            If broadcastHeader.dbchDeviceType = DeviceType.DBT_DEVTYP_VOLUME Then
                                Dim broadcastVolume As DEV_BROADCAST_VOLUME = CType(System.Runtime.InteropServices.Marshal.PtrToStructure(m.LParam, GetType(DEV_BROADCAST_VOLUME)), DEV_BROADCAST_VOLUME)
                                If broadcastVolume.dbcvFlags = VolumeChangeFlag.DBTF_MEDIA Then
                                    For Each driveLetter As Char In broadcastVolume.GetDrives
                                        Try
                                            OnCdMediaStatusChange(driveLetter, CdMediaStatusChangeType.CdInserted)
                                        Catch ex As Exception
                                        End Try
                                    Next
                                End If
                            End If
                        Case DBT_DEVICEREMOVECOMPLETE
                            Dim broadcastHeader As DEV_BROADCAST_HDR = CType(System.Runtime.InteropServices.Marshal.PtrToStructure(m.LParam, GetType(DEV_BROADCAST_HDR)), DEV_BROADCAST_HDR)
                            If broadcastHeader.dbchDeviceType = DeviceType.DBT_DEVTYP_VOLUME Then
                                Dim broadcastVolume As DEV_BROADCAST_VOLUME = CType(System.Runtime.InteropServices.Marshal.PtrToStructure(m.LParam, GetType(DEV_BROADCAST_VOLUME)), DEV_BROADCAST_VOLUME)
                                If broadcastVolume.dbcvFlags = VolumeChangeFlag.DBTF_MEDIA Then
                                    For Each driveLetter As Char In broadcastVolume.GetDrives
                                        Try
                                            OnCdMediaStatusChange(driveLetter, CdMediaStatusChangeType.CdRemoved)
                                        Catch ex As Exception
                                        End Try
                                    Next
                                End If
                            End If
                        Case Else
                            ' Any other device-change code, including the query and pending codes
                            ' declared above, only schedules a rescan rather than acting
                            ' immediately.
                            timer.Change(2500, -1)
                    End Select
                End If

                MyBase.WndProc(m)
            End Sub

            ''' <summary>
            ''' Disarms the timer first, then works under resourceLock. It finds removable drives
            ''' absent from the previous list and waits up to 60 seconds for each to become ready,
            ''' polling once a second, so the refresh that follows can read a newly plugged device.
            ''' The new drive list is stored before OnDeviceStatusChange runs ExecuteRefresh.
            ''' Exceptions are swallowed so none escapes the thread-pool callback.
            ''' </summary>
            Private Sub timer_Tick(ByVal state As Object)
                Try
                    timer.Change(-1, -1)
                    SyncLock Me.resourceLock
                        Dim drives As String() = Directory.GetLogicalDrives()
                        For Each drive As String In drives
                            Dim di = New DriveInfo(drive)
                            ' lastDetectedDrives holds the list set by GetDrives during the
                            ' initial scan or by the previous tick. Only drives missing from it
                            ' are waited for.
                            If di.DriveType = DriveType.Removable AndAlso Array.IndexOf(lastDetectedDrives, drive) = -1 Then
                                For attempt As Integer = 1 To 60
                                    If Win32.NativeIO.Drive.IsReady(drive) Then Exit For
                                    Threading.Thread.Sleep(1000)
                                Next attempt
                            End If
                        Next
                        lastDetectedDrives = drives
                        OnDeviceStatusChange()
                    End SyncLock
                Catch ex As Exception
                End Try
            End Sub
        End Class

        ''' <summary>
        ''' Registers a device in both maps and appends it and its id at the same index of
        ''' ActiveDevices and activeDeviceIds, which index-based lookups depend on. Existing map
        ''' entries with the same id or path are replaced. The lock is re-entrant, so ExecuteRefresh
        ''' can call this while already holding it. With raiseNotification, saved settings are
        ''' merged and DeviceStatusChange is raised after the lock is released.
        ''' </summary>
        Public Shared Sub AddActiveDevice(ByVal device As Storage, ByVal raiseNotification As Boolean)
            SyncLock ActiveDevices
                Dim deviceId = device.Id
                activeDeviceIds.Add(deviceId)
                ActiveDevices.Add(device)
                storageByDeviceId(deviceId) = device
                storageByPath(device.DevicePath) = device
            End SyncLock

            If raiseNotification Then
                SynchroniseSettingsWithActiveDevices(device)
                RaiseEvent DeviceStatusChange(New Storage() {device}, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Media servers are registered in both maps so GetStorage finds them by path or id. They
        ''' are kept apart from ActiveDevices and are added without taking the ActiveDevices lock.
        ''' </summary>
        Public Shared Sub AddMediaServer(ByVal storage As Storage)
            MediaServers.Add(storage)
            storageByPath(storage.DevicePath) = storage
            storageByDeviceId(storage.Id) = storage
            RaiseEvent MediaServerStatusChange(New Storage() {storage}, Nothing)
        End Sub

        ''' <summary>
        ''' Uses driveState as a per-root cache, such as the dictionary GetDrivesWithState builds. A
        ''' known root returns its stored state. An unknown network root (starting with \\) is
        ''' resolved through GetStorage, and its readiness is computed once and stored in
        ''' driveState. Any other unknown root counts as ready only for web URLs, so X:\song.mp3
        ''' with no X:\ entry returns False.
        ''' </summary>
        Public Shared Function IsDriveReady(ByVal url As Url, ByVal driveState As Dictionary(Of String, Boolean)) As Boolean
            Dim driveIsReady As Boolean
            If driveState.TryGetValue(url.RootFolderPath, driveIsReady) Then
                Return driveIsReady
            ElseIf url.Location.StartsWith("\\", StringComparison.Ordinal) Then
                driveIsReady = GetStorage(url).IsReady
                driveState(url.RootFolderPath) = driveIsReady
                Return driveIsReady
            Else : Return url.Scheme = UrlScheme.Web
            End If
        End Function

        ''' <summary>
        ''' Unregistered local roots resolve to unknownStorage, so the answer then comes from that
        ''' fallback's IsMassStorageDevice.
        ''' </summary>
        Public Shared Function IsMassStorage(ByVal url As Url) As Boolean
            Return GetStorage(url).IsMassStorageDevice
        End Function

        ''' <summary>
        ''' Searches from the end and returns Nothing, not unknownStorage, when no active device has
        ''' the id.
        ''' </summary>
        Public Shared Function GetActiveDevice(ByVal deviceId As String) As Storage
            SyncLock ActiveDevices
                For deviceIndex As Integer = ActiveDevices.Count - 1 To 0 Step -1
                    If ActiveDevices(deviceIndex).Id = deviceId Then Return ActiveDevices(deviceIndex)
                Next
            End SyncLock
            Return Nothing
        End Function

        ''' <summary>
        ''' Builds a case-insensitive map of root path to readiness from storageByPath. Local roots
        ''' are reported True without a check, and web storage is left out. Network roots are
        ''' checked with IsReady, and are omitted entirely when assignedDrivesOnly is True.
        ''' </summary>
        Public Shared Function GetDrivesWithState(Optional ByVal assignedDrivesOnly As Boolean = False) As Dictionary(Of String, Boolean)
            Dim result = New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)

            For Each deviceStorage As Storage In storageByPath.Values
                Dim rootPath = CStr(deviceStorage.RootFolderPath)
                If Not rootPath.StartsWith("\\") Then
                    If TypeOf deviceStorage Is WebStorage Then Continue For
                    result(rootPath) = True
                ElseIf Not assignedDrivesOnly Then
                    result(rootPath) = deviceStorage.IsReady
                End If
            Next

            Return result
        End Function

        Public Shared Function GetPlaylists(ByVal path As FolderLocation) As List(Of PlaylistInfo)
            Return GetStorage(path).GetPlaylists(path)
        End Function

        ''' <summary>
        ''' Resolves the storage from the path's root. An unregistered network root gets a new
        ''' UncStorage that is cached for later calls. Any other unregistered root falls back to the
        ''' shared unknownStorage, so callers get that object rather than Nothing.
        ''' </summary>
        Public Shared Function GetStorage(ByVal path As FolderLocation) As Storage
            Dim foundStorage As Storage
            If storageByPath.TryGetValue(path.RootFolderPath, foundStorage) Then
                Return foundStorage
            ElseIf path.Location.StartsWith("\\", StringComparison.Ordinal) Then
                foundStorage = New UncStorage(path.RootFolderPath)
                storageByPath(path.RootFolderPath) = foundStorage
                Return foundStorage
            Else : Return unknownStorage
            End If
        End Function

        Public Shared Function GetStorage(ByVal url As Url) As Storage
            If url.IsEmpty Then Return unknownStorage
            ' A web address (http or https) has no root folder: it is the web storage's.
            If url.Scheme = UrlScheme.Web Then Return GetStorageByDeviceId("http://")

            Dim foundStorage As Storage
            If storageByPath.TryGetValue(url.RootFolderPath, foundStorage) Then
                Return foundStorage
            ElseIf url.Location.StartsWith("\\", StringComparison.Ordinal) Then
                foundStorage = New UncStorage(url.RootFolderPath)
                storageByPath(url.RootFolderPath) = foundStorage
                Return foundStorage
            Else : Return unknownStorage
            End If
        End Function

        ''' <summary>
        ''' Exact, case-sensitive match, because the map uses ordinal comparison; a missing id gives
        ''' unknownStorage.
        ''' </summary>
        Public Shared Function GetStorageByDeviceId(ByVal deviceId As String) As Storage
            Dim foundStorage As Storage
            If StorageManager.storageByDeviceId.TryGetValue(deviceId, foundStorage) Then
                Return foundStorage
            Else : Return StorageManager.unknownStorage
            End If
        End Function

        ''' <summary>
        ''' Lists the drives to register. Every non-removable drive is included, as is the removable
        ''' drive whose root equals the library's root device path (compared case-insensitively).
        ''' Other removable drives are included only when includeRemoveableDrives is True and the
        ''' drive reports ready. lastDetectedDrives is filled only on the first call, giving the
        ''' timer its starting list; timer_Tick makes later updates.
        ''' </summary>
        Private Shared Function GetDrives(ByVal includeRemoveableDrives As Boolean) As List(Of DriveInfo)
            Dim result As New List(Of DriveInfo)
            Dim libraryRootDevicePath As FolderLocation = Library.RootDevicePath
            Dim drives() As String = Directory.GetLogicalDrives()

            For Each drive As String In drives
                Dim di As DriveInfo = New DriveInfo(drive)
                If di.DriveType <> DriveType.Removable OrElse
                    String.Compare(di.RootDirectory.FullName, CStr(libraryRootDevicePath), StringComparison.OrdinalIgnoreCase) = 0 Then

                    result.Add(di)

                ElseIf includeRemoveableDrives AndAlso Win32.NativeIO.Drive.IsReady(drive) Then
                    result.Add(di)
                End If
            Next

            If StorageManager.lastDetectedDrives Is Nothing Then StorageManager.lastDetectedDrives = drives
            Return result
        End Function

        ''' <summary>
        ''' Turns the drive list into storage objects and registers them. It returns only removable
        ''' devices created in this pass; CD and fixed drives are registered but not returned. Each
        ''' drive is handled in its own Try, so a failing drive is logged and the rest are still
        ''' scanned.
        ''' </summary>
        Private Shared Function ScanDriveList(ByVal includeRemovableDrives As Boolean) As List(Of Storage)
            Dim newStorage As New List(Of Storage)
            For Each di As DriveInfo In GetDrives(includeRemovableDrives)
                Try
                    Dim rootPath = di.RootDirectory.FullName

                    ' Folders configured as virtual devices are managed by ExecuteRefresh as
                    ' VirtualStorage, so a drive root in that list is not registered here.
                    If Settings.StorageSettings.VirtualDeviceFolders.Contains(New FolderLocation(rootPath)) Then Continue For

                    Dim driveStorage As Storage
                    ' activeDeviceIds holds removable drives by root path, at the same index as
                    ' their storage in ActiveDevices. An already-active drive is therefore reused
                    ' rather than recreated.
                    Dim deviceIndex As Integer = activeDeviceIds.IndexOf(rootPath)
                    If deviceIndex <> -1 Then
                        driveStorage = ActiveDevices(deviceIndex)
                    Else
                        Select Case di.DriveType
                            Case DriveType.Removable
                                Dim ipod As Global.MusicBeeIPod.IPod = Nothing
                                Try
                                    ' A drive with an iPod_Control folder is opened as an iPod.
                                    ' The two library messages matched below raise the Error event
                                    ' with guidance. Any other failure is ignored, and the drive
                                    ' is then treated as plain mass storage.
                                    If Win32.NativeIO.Directory.Exists(FolderLocation.BuildPath(rootPath, "iPod_Control")) Then
                                        ipod = Global.MusicBeeIPod.IPod.GetiPodByDrive(rootPath, Global.MusicBeeIPod.IPodLoadAction.DBandSYSINFO)
                                    End If
                                Catch ex As Global.MusicBeeIPod.Exceptions.BaseSharePodLibException
                                    If ex.Message.StartsWith("Could not acess", StringComparison.Ordinal) OrElse ex.Message.StartsWith("The first time", StringComparison.Ordinal) Then
                                        RaiseEvent [Error](String.Format("Unable to access the iPod on '{0}' - the first time you use an iPod with MusicBee, you need to run MusicBee as an administrator (right click the MusicBee icon in Windows Explorer > Run as Administrator)", rootPath))
                                    End If
                                Catch
                                End Try

                                If ipod Is Nothing Then
                                    driveStorage = New MassStorage(di)
                                Else
                                    driveStorage = New IpodDevice(ipod, di)
                                End If
                                ActiveDevices.Add(driveStorage)
                                activeDeviceIds.Add(rootPath)
                                newStorage.Add(driveStorage)
                            Case DriveType.CDRom
                                ' CD drives stay in cdDrives and are matched by upper-case drive
                                ' letter. Each rescan therefore reuses the existing CdStorage,
                                ' with its rip settings, instead of replacing it.
                                Dim driveIdentifier As Char = Char.ToUpper(rootPath.Chars(0))
                                Dim foundDrive As Boolean = False
                                For dc As Integer = 0 To cdDrives.Count - 1
                                    If cdDrives(dc).DriveIdentifier = driveIdentifier Then
                                        foundDrive = True
                                        driveStorage = cdDrives(dc)
                                        Exit For
                                    End If
                                Next
                                If Not foundDrive Then
                                    driveStorage = New CdStorage(di)
                                    cdDrives.Add(DirectCast(driveStorage, CdStorage))
                                End If
                            Case Else
                                ' Recycle bin folders are collected only on the initial scan, when
                                ' removable drives are excluded, and only from fixed drives; they
                                ' feed SystemFolders.
                                If Not includeRemovableDrives AndAlso di.DriveType = DriveType.Fixed Then _
                                    recycleBinFolders.Add(New FolderLocation(rootPath & "$RECYCLE.BIN"))
                                driveStorage = New MassStorage(di)
                        End Select
                    End If

                    ' Removable devices overwrite map entries, so a reinserted device replaces the
                    ' old object. Other drives are added only if absent, so the first object for a
                    ' fixed drive or CD stays registered even though Case Else builds a new
                    ' MassStorage on every scan.
                    If driveStorage.IsRemoveableDevice Then
                        storageByDeviceId(driveStorage.Id) = driveStorage
                        storageByPath(driveStorage.DevicePath) = driveStorage
                    Else
                        If Not storageByDeviceId.ContainsKey(driveStorage.Id) Then storageByDeviceId.Add(driveStorage.Id, driveStorage)
                        If Not storageByPath.ContainsKey(driveStorage.DevicePath) Then storageByPath.Add(driveStorage.DevicePath, driveStorage)
                    End If
                Catch ex As Exception
                    ErrorHandler.LogError(ex)
                End Try
            Next
            Return newStorage
        End Function

        ''' <summary>
        ''' Registers a UncStorage for each configured network mapping not yet in storageByPath. The
        ''' id is the mapping text and the path key is the storage's root. A mapping that fails to
        ''' construct is skipped.
        ''' </summary>
        Private Shared Sub RefreshNetworkShares()
            For Each networkDrive As FolderLocation In Settings.StorageSettings.NetworkDriveMappings
                Try
                    If Not storageByPath.ContainsKey(networkDrive) Then
                        Dim networkStorage As UncStorage = New UncStorage(CStr(networkDrive))
                        storageByDeviceId(CStr(networkDrive)) = networkStorage
                        storageByPath(networkStorage.RootFolderPath) = networkStorage
                    End If
                Catch
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Public entry for a rescan. ExecuteRefresh runs under the ActiveDevices lock, and
        ''' DeviceStatusChange is raised afterwards, outside the lock, only when notifyChanges is
        ''' set and something was added or removed.
        ''' </summary>
        Public Shared Sub Refresh(ByVal notifyChanges As Boolean)
            Dim addedDevices As New List(Of Storage)
            Dim removedDevices As New List(Of Storage)

            SyncLock ActiveDevices
                ExecuteRefresh(addedDevices, removedDevices)
            End SyncLock

            If notifyChanges Then
                If addedDevices.Count > 0 OrElse removedDevices.Count > 0 Then RaiseEvent DeviceStatusChange(addedDevices, removedDevices)
            End If
        End Sub

        ''' <summary>
        ''' The caller must hold the ActiveDevices lock. Steps run in order: drop devices that are
        ''' no longer ready and virtual folders no longer configured, rescan drives including
        ''' removable ones, add newly configured virtual folders, register network shares, detect
        ''' portable devices, then merge saved settings into every active device. The two lists are
        ''' filled for the caller to report.
        ''' </summary>
        Private Shared Sub ExecuteRefresh(ByVal addedDevices As List(Of Storage), ByVal removedDevices As List(Of Storage))
            ' Runs backwards so RemoveAt does not shift entries not yet visited. ActiveDevices and
            ' activeDeviceIds are removed at the same index to keep them aligned.
            For deviceIndex As Integer = ActiveDevices.Count - 1 To 0 Step -1
                Dim device As Storage = ActiveDevices(deviceIndex)
                If Not device.IsReady OrElse
                    (device.IsVirtualDrive AndAlso Not Settings.StorageSettings.VirtualDeviceFolders.Contains(device.RootFolderPath)) Then
                    ' The device leaves both maps before Close, so later lookups for its id or
                    ' path fall back to other storage or unknownStorage.
                    StorageManager.storageByDeviceId.Remove(device.Id)
                    StorageManager.storageByPath.Remove(device.DevicePath)
                    removedDevices.Add(device)
                    device.Close()
                    ActiveDevices.RemoveAt(deviceIndex)
                    activeDeviceIds.RemoveAt(deviceIndex)
                End If
            Next

            ' The scan returns only removable devices it newly created; reused devices are not
            ' added again.
            addedDevices.AddRange(StorageManager.ScanDriveList(True))

            For Each virtualDeviceFolder As FolderLocation In Settings.StorageSettings.VirtualDeviceFolders
                Dim virtualDevice As New VirtualStorage(virtualDeviceFolder)
                ' A VirtualStorage is built for every configured folder but kept only when its id
                ' is not already active.
                If activeDeviceIds.Contains(virtualDevice.Id) Then Continue For
                ActiveDevices.Add(virtualDevice)
                StorageManager.activeDeviceIds.Add(virtualDevice.Id)
                addedDevices.Add(virtualDevice)
                Storage.RefreshSmallDeviceIcon(virtualDevice.Id)
                storageByDeviceId(virtualDevice.Id) = virtualDevice
                storageByPath(virtualDevice.DevicePath) = virtualDevice
            Next

            RefreshNetworkShares()

            ' Portable devices are queried only when enabled, and a device that is already active
            ' is skipped. A device that is also a mass storage drive is not added. Instead, its
            ' name, maker, model, firmware and serial are copied onto the storage found under the
            ' same device path, or only the firmware for an iPod. Other devices are added when
            ' they expose storage folders and at least one audio format. A failure for one device
            ' is logged and the loop continues.
            If Settings.StorageSettings.EnableMtpDevice Then
                Dim deviceIds() As String
                Try
                    deviceIds = WindowsPortableDevice.GetDeviceIds()
                Catch ex As Exception
                    deviceIds = Nothing
                    ErrorHandler.LogMessage("MTP device detection failed=" & ex.Message)
                End Try
                If deviceIds IsNot Nothing Then
                    For deviceIndex As Integer = 0 To deviceIds.Length - 1
                        Dim deviceId As String = deviceIds(deviceIndex)
                        Try
                            If StorageManager.activeDeviceIds.IndexOf(deviceId) = -1 Then
                                Dim winPortableStorage = New WindowsPortableDevice(deviceId)
                                If winPortableStorage.IsMassStorageDevice Then
                                    Dim existingStorage As Storage
                                    If StorageManager.storageByPath.TryGetValue(winPortableStorage.DevicePath, existingStorage) Then
                                        If TypeOf existingStorage Is IpodDevice Then
                                            existingStorage.FirmwareVersion = winPortableStorage.FirmwareVersion
                                        Else
                                            Dim drive As MassStorage = CType(existingStorage, MassStorage)
                                            drive.DeviceName = winPortableStorage.DeviceName
                                            drive.Manufacturer = winPortableStorage.Manufacturer
                                            drive.Model = winPortableStorage.Model
                                            drive.FirmwareVersion = winPortableStorage.FirmwareVersion
                                            drive.SerialNumber = winPortableStorage.SerialNumber
                                        End If
                                    End If
                                ElseIf winPortableStorage.HasStorageFolders AndAlso winPortableStorage.SupportedAudioFormats.Count > 0 Then
                                    ' Added without notification; the device is reported through
                                    ' addedDevices instead.
                                    AddActiveDevice(winPortableStorage, False)
                                    addedDevices.Add(winPortableStorage)
                                    Storage.RefreshSmallDeviceIcon(winPortableStorage.Id)
                                End If
                            End If
                        Catch ex As Exception
                            ErrorHandler.LogMessage("Unable to initialise device=" & ex.Message)
                        End Try
                    Next
                End If
            End If

            ' Settings sync failures are logged, so they do not undo the device changes already
            ' made.
            Try
                SynchroniseSettingsWithActiveDevices()
            Catch ex As Exception
                ErrorHandler.LogError(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Walks active devices in reverse under the lock, merging each with its saved
        ''' configuration.
        ''' </summary>
        Private Shared Sub SynchroniseSettingsWithActiveDevices()
            SyncLock ActiveDevices
                For deviceIndex As Integer = ActiveDevices.Count - 1 To 0 Step -1
                    SynchroniseSettingsWithActiveDevices(ActiveDevices(deviceIndex))
                Next
            End SyncLock
        End Sub

        ''' <summary>
        ''' Looks for the saved configuration with the same id. On a match, the saved sync settings
        ''' are applied to the live device and a non-empty saved root storage path overrides its
        ''' root folder; the saved entry then takes the live name and root back. With no match, the
        ''' live device object itself is appended to DeviceConfiguration. In both cases the device
        ''' then saves its synchronisation parameters.
        ''' </summary>
        Private Shared Sub SynchroniseSettingsWithActiveDevices(ByVal activeDevice As Storage)
            For Each deviceSettings As Storage In Settings.StorageSettings.DeviceConfiguration
                If deviceSettings.Id = activeDevice.Id Then
                    activeDevice.SyncSettings = deviceSettings.SyncSettings
                    If Not deviceSettings.SyncSettings.RootStoragePath.IsEmpty Then _
                        activeDevice.RootFolderPath = deviceSettings.SyncSettings.RootStoragePath
                    deviceSettings.DeviceName = activeDevice.DeviceName
                    deviceSettings.RootFolderPath = activeDevice.RootFolderPath
                    activeDevice.SaveSynchronisationParameters()
                    Return
                End If
            Next

            Settings.StorageSettings.DeviceConfiguration.Add(activeDevice)
            activeDevice.SaveSynchronisationParameters()
        End Sub

        ''' <summary>
        ''' Both ends must be mass storage, otherwise NotSupportedException is thrown with the
        ''' destination path. The copy is performed by the source storage.
        ''' </summary>
        Public Shared Sub CopyFolder(ByVal fromPath As FolderLocation, ByVal toPath As FolderLocation)
            Dim targetStorage As Storage = GetStorage(fromPath)
            Dim destinationStorage = GetStorage(toPath)
            If Not targetStorage.IsMassStorageDevice OrElse Not destinationStorage.IsMassStorageDevice Then Throw New NotSupportedException(CStr(toPath))
            targetStorage.CopyFolder(fromPath, toPath)
        End Sub

        ''' <summary>
        ''' Deletes folders from path upwards, stopping at the first DeleteFolder call that returns
        ''' False. It returns at once if path lies under application data, contains the downloads or
        ''' rip staging folder, or contains a monitored folder. On removable storage it also stops
        ''' at any folder containing one of the sync target folders. Every exception is swallowed.
        ''' </summary>
        Public Shared Sub CleanUpFolders(ByVal path As FolderLocation)
            Try
                Dim pathStorage As Storage = GetStorage(path)
                Dim isRemoveable As Boolean = pathStorage.IsRemoveableDevice
                Dim downloadFolderPath = FolderLocation.BuildPath(Library.RootFolderPath, "Downloads")
                Dim ripStagingFolderPath = Settings.RipSettings.EffectiveTargetFolderPath
                If path.IsChildOf(Settings.EnvironmentSettings.ApplicationDataPath) _
                    OrElse path.IsParentOf(downloadFolderPath) _
                    OrElse path.IsParentOf(ripStagingFolderPath) Then Return
                If Library.Settings.FolderMonitor.MonitoredFolders IsNot Nothing Then
                    For Each monitoredFolder In Library.Settings.FolderMonitor.MonitoredFolders
                        If monitoredFolder.IsChildOf(path) Then Return
                    Next
                End If
                ' The stop test runs on the parent after each deletion. With path E:\A\B, B is
                ' deleted and path becomes E:\A. E:\A is then deleted only if it is not a root,
                ' not a parent of a library folder, and does not contain the downloads or rip
                ' staging folder.
                Do
                    If ((isRemoveable AndAlso (path.IsParentOf(pathStorage.SyncToMusicFolderPath) OrElse
                                               path.IsParentOf(pathStorage.SyncToPodcastFolderPath) OrElse
                                               path.IsParentOf(pathStorage.SyncToAudioBookFolderPath) OrElse
                                               path.IsParentOf(pathStorage.SyncToVideoFolderPath) OrElse
                                               path.IsParentOf(pathStorage.SyncToPlaylistFolderPath))) OrElse
                        Not StorageManager.DeleteFolder(path)) Then Return
                    path = path.ParentPath
                Loop Until (path.IsRootFolder OrElse Library.IsParentOfLibraryFolder(path) OrElse path.IsParentOf(downloadFolderPath) OrElse path.IsParentOf(ripStagingFolderPath))
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Creates the destination folder if needed, then lets the destination storage copy the
        ''' file without preserving play counters and without passing pictures.
        ''' </summary>
        Public Shared Function CopyFile(ByVal file As MediaFile, ByVal toUrl As Url) As MediaFile
            If Not StorageManager.FolderExists(toUrl.FolderPath) Then StorageManager.CreateFolder(toUrl.FolderPath)
            Return StorageManager.GetStorage(toUrl).CopyFile(file, toUrl, False, Nothing)
        End Function

        Public Shared Function CopyFile(ByVal file As MediaFile, ByVal toUrl As Url, ByVal preservePlayCounters As Boolean, ByVal removeReadOnlyFlag As Boolean, Optional ByVal pictures As List(Of Picture) = Nothing) As MediaFile
            If Not StorageManager.FolderExists(toUrl.FolderPath) Then StorageManager.CreateFolder(toUrl.FolderPath)
            Dim newFile As MediaFile = StorageManager.GetStorage(toUrl).CopyFile(file, toUrl, preservePlayCounters, pictures)
            ' When requested, only the read-only bit is cleared on the copied file; the other
            ' attributes are written back unchanged.
            If removeReadOnlyFlag Then
                Dim attributes As FileAttributes = Win32.NativeIO.File.GetAttributes(toUrl, False)
                If (attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                    Win32.NativeIO.File.SetAttributes(toUrl, attributes And Not FileAttributes.ReadOnly, False)
                End If
            End If
            Return newFile
        End Function

        Public Shared Sub CreateFolder(ByVal path As FolderLocation)
            StorageManager.GetStorage(path).CreateFolder(path)
        End Sub

        Public Shared Sub CreateFile(ByVal url As Url)
            StorageManager.GetStorage(url).CreateFile(url)
        End Sub

        Public Shared Sub DeleteFile(ByVal file As MediaFile, ByVal permanentErase As Boolean)
            GetStorage(file.Url).DeleteFile(file, permanentErase, True)
        End Sub

        Public Shared Sub DeleteFile(ByVal url As Url, ByVal permanentErase As Boolean)
            GetStorage(url).DeleteFile(url, permanentErase)
        End Sub

        ''' <summary>
        ''' The When filter catches only when suppressErrors is True; otherwise the exception
        ''' propagates unchanged.
        ''' </summary>
        Public Shared Sub DeleteFile(ByVal url As Url, ByVal permanentErase As Boolean, ByVal suppressErrors As Boolean)
            Try
                GetStorage(url).DeleteFile(url, permanentErase)
            Catch When suppressErrors
            End Try
        End Sub

        Public Shared Sub DeleteFilePicture(ByVal file As MediaFile, ByVal pictureUrl As Url, ByVal permanentErase As Boolean)
            GetStorage(file.Url).DeleteFilePicture(file, pictureUrl, permanentErase)
        End Sub

        ''' <summary>
        ''' CleanUpFolders stops climbing when this returns False.
        ''' </summary>
        Public Shared Function DeleteFolder(ByVal path As FolderLocation) As Boolean
            Return GetStorage(path).DeleteFolder(path)
        End Function

        Public Shared Sub DeletePlaylist(ByVal playlist As PlaylistInfo)
            StorageManager.GetStorage(playlist.Url).DeletePlaylist(playlist)
        End Sub

        Public Shared Function FolderExists(ByVal path As FolderLocation) As Boolean
            Return GetStorage(path).FolderExists(path)
        End Function

        Public Shared Function GetFile(ByVal url As Url) As MediaFile
            Return GetStorage(url).GetFile(url)
        End Function

        Public Shared Function GetFileArtwork(ByVal url As Url) As List(Of Picture)
            Return GetStorage(url).GetFileArtwork(url)
        End Function

        Public Shared Function GetFileInfo(ByVal url As Url) As FileInfo
            Return GetStorage(url).GetFileInfo(url)
        End Function

        Public Shared Function GetFileModificationDate(ByVal url As Url) As Date
            Return GetStorage(url).GetFileModificationDate(url)
        End Function

        Public Shared Function GetFolderFiles(ByVal category As MediaCategory, ByVal path As FolderLocation, ByVal includeSubFolders As Boolean) As List(Of MediaFile)
            Return StorageManager.GetStorage(path).GetFolderFiles(category, path, includeSubFolders)
        End Function

        Public Shared Function GetPlaylistFiles(ByVal url As Url) As List(Of MediaFile)
            Return StorageManager.GetStorage(url).GetPlaylistFiles(url)
        End Function

        Public Shared Function GetFolders(ByVal path As FolderLocation) As List(Of FolderLocation)
            Return StorageManager.GetStorage(path).GetFolders(path)
        End Function

        Public Shared Function GetPicture(ByVal url As Url) As BufferedData
            Return StorageManager.GetStorage(url).GetPicture(url)
        End Function

        ''' <summary>
        ''' Mass storage replaces the target directly from fromUrl. Elsewhere the source must exist.
        ''' In that case the existing target is deleted (not permanently), and then a clone of file
        ''' pointing at fromUrl is moved onto the target URL. Both steps run inside the Finally
        ''' block.
        ''' </summary>
        Public Shared Sub ReplaceFile(ByVal file As MediaFile, ByVal fromUrl As Url)
            If file.Storage.StorageType = StorageType.MassStorage Then
                MassStorage.ReplaceFile(fromUrl, file.Url, False)
            ElseIf Not StorageManager.FileExists(fromUrl) Then
                Throw New FileNotFoundException()
            Else
                Dim tempFile = file.Clone()
                tempFile.Url = fromUrl
                Try
                Finally
                    If StorageManager.FileExists(file.Url) Then StorageManager.DeleteFile(file.Url, False)
                    StorageManager.MoveFile(tempFile, file.Url)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Creates the destination folder first. Same storage, or two mass storage devices, use a
        ''' direct move. Otherwise the file is copied with play counters preserved and the original
        ''' is deleted permanently. The caller's file object is then updated in place with the new
        ''' URL, plus the copy's modification date and artwork.
        ''' </summary>
        Public Shared Sub MoveFile(ByVal file As MediaFile, ByVal toUrl As Url)
            Dim targetStorage As Storage = GetStorage(file.Url)
            Dim newStorage As Storage = GetStorage(toUrl)

            If Not newStorage.FolderExists(toUrl.FolderPath) Then newStorage.CreateFolder(toUrl.FolderPath)

            If targetStorage Is newStorage OrElse (targetStorage.IsMassStorageDevice AndAlso _
                newStorage.IsMassStorageDevice) Then
                targetStorage.MoveFile(file, toUrl)
                Return
            End If

            Dim newFile As MediaFile = newStorage.CopyFile(file, toUrl, True, Nothing)
            targetStorage.DeleteFile(file.Url, True)
            file.Url = toUrl
            file.DateModified = newFile.DateModified
            file.Artwork = newFile.Artwork
        End Sub

        ''' <summary>
        ''' Folder moves work only within one storage, otherwise NotSupportedException is thrown.
        ''' The returned pairs of old and new URLs match the parameter type of UpdateLinks.
        ''' </summary>
        Public Shared Function MoveFolder(ByVal fromPath As FolderLocation, ByVal toPath As FolderLocation) As List(Of KeyValuePair(Of Url, Url))
            Dim srcStorage As Storage = GetStorage(fromPath)
            If GetStorage(toPath) IsNot srcStorage Then Throw New NotSupportedException(CStr(toPath))

            MoveFolder = srcStorage.MoveFolder(fromPath, toPath)
        End Function

        ''' <summary>
        ''' Playlists move only within one storage; otherwise NotSupportedException is thrown with
        ''' the source URL.
        ''' </summary>
        Public Shared Sub MovePlaylist(ByVal playlist As PlaylistInfo, ByVal toUrl As Url)
            Dim fromStorage As Storage = StorageManager.GetStorage(playlist.Url)
            Dim toStorage As Storage = StorageManager.GetStorage(toUrl)
            If fromStorage IsNot toStorage Then Throw New NotSupportedException(CStr(playlist.Url))
            fromStorage.MovePlaylist(playlist, toUrl)
        End Sub

        ''' <summary>
        ''' Finds the CdStorage by drive letter; GetDrives yields upper-case letters, matching the
        ''' identifiers set in ScanDriveList. On insertion the media type is detected before
        ''' CdMediaStatusChange is raised, so handlers see the new disc. Letters with no known CD
        ''' drive are ignored.
        ''' </summary>
        Private Shared Sub OnCdMediaStatusChange(ByVal driveLetter As Char, ByVal eventType As CdMediaStatusChangeType)
            For dc As Integer = 0 To cdDrives.Count - 1
                Dim drive As CdStorage = cdDrives(dc)
                If drive.DriveIdentifier = driveLetter Then
                    If eventType = CdMediaStatusChangeType.CdInserted Then drive.DetectMediaType()
                    RaiseEvent CdMediaStatusChange(New CdMediaStatusChangeEventArgs(drive, eventType))
                    Exit For
                End If
            Next
        End Sub

        ''' <summary>
        ''' Timer-driven counterpart of Refresh(True). It raises DeviceStatusChange on the timer's
        ''' thread-pool thread after the lock is released.
        ''' </summary>
        Private Shared Sub OnDeviceStatusChange()
            Dim addedDevices As New List(Of Storage)
            Dim removedDevices As New List(Of Storage)
            SyncLock ActiveDevices
                ExecuteRefresh(addedDevices, removedDevices)
            End SyncLock
            If addedDevices.Count > 0 OrElse removedDevices.Count > 0 Then RaiseEvent DeviceStatusChange(addedDevices, removedDevices)
        End Sub

        ''' <summary>
        ''' Stream opening is delegated to the storage for the URL, so an unregistered local root
        ''' goes to unknownStorage.
        ''' </summary>
        Public Shared Function OpenReadStream(ByVal url As Url, ByVal options As FileOptions) As Stream
            Return StorageManager.GetStorage(url).OpenReadStream(url, options)
        End Function

        Public Shared Function OpenReadWriteStream(ByVal url As Url) As Stream
            Return StorageManager.GetStorage(url).OpenReadWriteStream(url)
        End Function

        Public Shared Function OpenWriteStream(ByVal url As Url, ByVal mode As FileMode, ByVal bufferSize As Integer) As Stream
            Return StorageManager.GetStorage(url).OpenWriteStream(url, mode, bufferSize)
        End Function

        Public Shared Function OpenWriteStream(ByVal file As MediaFile, ByVal mode As FileMode, ByVal bufferSize As Integer) As Stream
            Return StorageManager.GetStorage(file.Url).OpenWriteStream(file, mode, bufferSize)
        End Function

        ''' <summary>
        ''' Removes the first active device with the id from both maps and from both parallel lists
        ''' at the same index, then closes it. The forward loop is fine because it exits right after
        ''' RemoveAt. DeviceStatusChange is raised outside the lock, and an unknown id changes
        ''' nothing and raises no event.
        ''' </summary>
        Public Shared Sub RemoveActiveDevice(ByVal deviceId As String)
            Dim removedDevices = New List(Of Storage)
            SyncLock ActiveDevices
                For deviceIndex As Integer = 0 To ActiveDevices.Count - 1
                    Dim activeDevice As Storage = ActiveDevices(deviceIndex)
                    If activeDevice.Id = deviceId Then
                        StorageManager.storageByDeviceId.Remove(deviceId)
                        StorageManager.storageByPath.Remove(activeDevice.DevicePath)
                        ActiveDevices.RemoveAt(deviceIndex)
                        activeDeviceIds.RemoveAt(deviceIndex)
                        activeDevice.Close()
                        removedDevices.Add(activeDevice)
                        Exit For
                    End If
                Next
            End SyncLock

            If removedDevices.Count > 0 Then RaiseEvent DeviceStatusChange(Nothing, removedDevices)
        End Sub

        Public Shared Sub SetFileInfo(ByVal url As Url, ByVal fileInfo As FileInfo)
            StorageManager.GetStorage(url).SetFileInfo(url, fileInfo)
        End Sub

        ''' <summary>
        ''' Issues a file existence check on mass storage and ignores its result; other storage
        ''' types are skipped.
        ''' </summary>
        Public Shared Sub SpinDisk(ByVal url As Url)
            Dim urlStorage As Storage = StorageManager.GetStorage(url)
            If Not urlStorage.IsMassStorageDevice Then Return
            Win32.NativeIO.File.Exists(url)
        End Sub

        ''' <summary>
        ''' Applies the moved URL pairs to every configured device, active or not.
        ''' </summary>
        Public Shared Sub UpdateLinks(ByVal fromTo As List(Of KeyValuePair(Of Url, Url)))
            For Each device As Storage In Settings.StorageSettings.DeviceConfiguration
                device.UpdateLinks(fromTo)
            Next
        End Sub

        Public Shared Sub UpdatePlaylist(ByVal playlist As PlaylistInfo, ByVal files As IList(Of MediaFile))
            GetStorage(playlist.Url).UpdatePlaylist(playlist, files)
        End Sub

        ''' <summary>
        ''' Returns a copy, so callers cannot change the internal list.
        ''' </summary>
        Public Shared Function GetCdDrives() As List(Of CdStorage)
            Return New List(Of CdStorage)(StorageManager.cdDrives)
        End Function

        Public Shared Function IsFileWriteProtected(ByVal url As Url) As Boolean
            Return GetStorage(url).IsFileWriteProtected(url)
        End Function

        Public Shared Function FileExists(ByVal url As Url) As Boolean
            Return GetStorage(url).FileExists(url)
        End Function

        Public Shared Function FileExists(ByVal path As FolderLocation, ByVal file As MediaFile) As Boolean
            Return StorageManager.GetStorage(path).FileExists(path, file)
        End Function

        ''' <summary>
        ''' Case-insensitive name match over the playlists that the path's storage lists.
        ''' </summary>
        Public Shared Function PlaylistExists(ByVal path As FolderLocation, ByVal name As String) As Boolean
            For Each playlist As PlaylistInfo In GetPlaylists(path)
                If String.Compare(playlist.Name, name, StringComparison.OrdinalIgnoreCase) = 0 Then Return True
            Next
            Return False
        End Function

#Region "Private Storage"

        ''' <summary>
        ''' ActiveDevices is also the lock object for itself and for activeDeviceIds.
        ''' </summary>
        Public Shared ReadOnly ActiveDevices As New List(Of Storage)
        Public Shared ReadOnly MediaServers As New List(Of Storage)
        ''' <summary>
        ''' Drive roots seen at the last scan, used to spot newly attached removable drives.
        ''' GetDrives sets it once, and timer_Tick sets it afterwards.
        ''' </summary>
        Private Shared lastDetectedDrives() As String
        Private Shared ReadOnly activeDeviceIds As New List(Of String) ' this exists just to have an index link to storage in ActiveDevices
        ''' <summary>
        ''' Device ids compare case-sensitively, while paths in storageByPath compare
        ''' case-insensitively, so C:\ and c:\ share one entry.
        ''' </summary>
        Private Shared ReadOnly storageByDeviceId As New Dictionary(Of String, Storage)(StringComparer.Ordinal)
        Private Shared ReadOnly storageByPath As New Dictionary(Of FolderLocation, Storage)(FolderLocationComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Fallback returned for empty URLs and unregistered local roots, built with no drive.
        ''' </summary>
        Private Shared ReadOnly unknownStorage As New MassStorage(Nothing)
        ''' <summary>
        ''' Only grows; neither Flush nor a refresh clears it. Its order decides which saved rip
        ''' settings each drive gets.
        ''' </summary>
        Private Shared ReadOnly cdDrives As New List(Of CdStorage)
        ''' <summary>
        ''' Filled by the initial drive scan and read once by the shared constructor to build
        ''' SystemFolders.
        ''' </summary>
        Private Shared ReadOnly recycleBinFolders As New List(Of FolderLocation)
        ''' <summary>
        ''' Keeps a reference to the listening window after StartListening.
        ''' </summary>
        Private Shared notificationWindow As DeviceChangeNotificationWindow
        Public Shared ReadOnly SpecialFolders() As FolderLocation
        Public Shared ReadOnly SystemFolders() As FolderLocation
        Public Shared UserFolderPath, DesktopPath As FolderLocation

        Public Shared Event CdMediaStatusChange(ByVal e As CdMediaStatusChangeEventArgs)
        Public Shared Event DeviceStatusChange(ByVal addedDevices As IList(Of Storage), ByVal removedDevices As IList(Of Storage))
        Public Shared Event MediaServerStatusChange(ByVal addedDevices As IList(Of Storage), ByVal removedDevices As IList(Of Storage))
        ''' <summary>
        ''' Carries user-facing text; raised here only for iPod access failures during a drive scan.
        ''' </summary>
        Public Shared Event [Error](ByVal message As String)

#End Region

    End Class
End Namespace
