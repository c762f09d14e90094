' Builds the list of computer locations shown for browsing, and watches the configured folders so
' that file system changes reach the track library. GetComputerItems merges shell library entries,
' drive letters, device registry entries and drive mappings into one ordered list of MediaNode2
' items. ShellNative walks the shell's library folders through COM, and StartWatching reuses it to
' expand "::"-prefixed monitored folders. FolderWatcher turns FileSystemWatcher events into
' ChangeRecord objects in a shared pending list. A one-shot timer debounces that list, and
' ProcessChanges drains it in batches, updates the library and then notifies the registered
' delegates.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Threading

''' <summary>
''' Has only shared members and nested types; ChangeRecord and ShellEntry are private helpers for
''' FolderWatcher and ShellNative.
''' </summary>
Friend NotInheritable Class ShellFolders
    ''' <summary>
    ''' Serializes GetComputerItems, so concurrent callers never interleave shell enumeration with
    ''' device registry reads; no other member takes this lock.
    ''' </summary>
    Private Shared ReadOnly syncObject As Object = New Object

    ''' <summary>
    ''' Returns nodes in a fixed order: the Computer root, My Music if it resolves, Downloads if it
    ''' exists, shell library entries, drive letters, drive mappings, AddedItems devices, then the
    ''' registered iPod, MTP and syncing cloud devices. Library and drive nodes are first gathered
    ''' into side lists, so they are appended after the special folders whatever order they were
    ''' found in.
    ''' </summary>
    Public Shared Function GetComputerItems() As List(Of MediaNode2)
        SyncLock syncObject
            Dim driveFolders As New List(Of MediaNode2)
            ' The root uses the "::Computer" key, a pseudo path in the same "::" form that
            ' StartWatching treats as a shell location rather than a disk folder.
            Dim rootFolder As New MediaNode2(New ViewKey(PlaylistKind.ComputerFiles, CType("::Computer", FilePath2)), "Computer", ItemFlags.Computer, ItemType.Location)
            Dim fixedDriveFolders As New List(Of MediaNode2)
            Dim removableFolders As New List(Of MediaNode2)
            ' Each shell entry becomes a node that carries its child folder list. This includes
            ' the empty-path root entry that LoadShellEntries inserts first when it can read the
            ' library name. A failed shell walk yields an empty list, so nothing is added.
            For Each entry As ShellEntry In ShellNative.LoadShellEntries()
                removableFolders.Add(New MediaNode(entry.Name, entry.Path, entry.Icon, entry.Children))
            Next
            ' Optical drive slots are matched to CD-ROM drive letters by position. The first
            ' CD-ROM letter met in the readiness enumeration takes slot 0, the next takes slot 1,
            ' and cdIndex tracks the next unused slot.
            Dim deviceDrives As List(Of CdDrive) = DeviceRegistry.GetDriveSlots()
            Dim cdIndex As Integer = 0
            ' The readiness value is not read; every key is considered and then filtered to plain
            ' drive roots.
            For Each driveLetter As KeyValuePair(Of String, Boolean) In DeviceRegistry.GetDriveReadiness()
                Dim driveLetterString As String = driveLetter.Key
                ' Accepts only keys of the form "X:\" (length 3, ending in ":\"), such as "D:\";
                ' any other key is ignored.
                If driveLetterString.Length = 3 AndAlso driveLetterString.EndsWith(":\", StringComparison.Ordinal) Then
                    Dim drive As New DriveInfo(driveLetterString)
                    ' Any exception while querying this drive, from DriveInfo or from the device
                    ' lookup, skips only this drive, and the loop goes on.
                    Try
                        Dim driveRoot As String = drive.RootDirectory.FullName
                        ' nameFound decides whether the " (X:)" suffix is appended. Only the
                        ' fallback for unrecognized drive types clears it, because drive.Name
                        ' already holds the root such as "G:\".
                        Dim nameFound As Boolean = True
                        Dim volumeLabel As String
                        Select Case drive.DriveType
                            Case DriveType.Fixed
                                volumeLabel = FileServices.FileServices.VolumeInfo.GetVolumeLabel(driveRoot)
                                ' A fixed drive with an empty label ends up as "Local Disk (C:)"
                                ' after the suffix step.
                                If String.IsNullOrEmpty(volumeLabel) Then volumeLabel = "Local Disk"
                            Case DriveType.CDRom
                                ' When there are more CD-ROM letters than slots, the extra ones
                                ' fall back to drive.Name. nameFound stays True here, so root E:\
                                ' yields "E:\ (E:)".
                                If cdIndex < deviceDrives.Count Then
                                    ' A slot whose disc title is "X" yields "X Drive (D:)" for
                                    ' root D:\.
                                    volumeLabel = deviceDrives(cdIndex).DiscTitle & " Drive"
                                    cdIndex += 1
                                Else
                                    volumeLabel = drive.Name
                                End If
                            Case DriveType.Network
                                volumeLabel = FileServices.FileServices.VolumeInfo.GetVolumeLabel(driveRoot)
                                If String.IsNullOrEmpty(volumeLabel) Then volumeLabel = "Network Drive"
                            Case Else
                                volumeLabel = FileServices.FileServices.VolumeInfo.GetVolumeLabel(driveRoot)
                                If String.IsNullOrEmpty(volumeLabel) Then
                                    volumeLabel = drive.Name
                                    nameFound = False
                                End If
                        End Select
                        ' driveRoot(0) is the drive letter, so label "Music" on root "F:\" becomes
                        ' "Music (F:)".
                        If nameFound Then volumeLabel &= " (" & driveRoot(0) & ":)"
                        Dim folderPath As New FolderPath(driveRoot)
                        ' The SyncDevice flags decide whether the drive is listed as a device,
                        ' listed with its volume label, or left out.
                        Dim device As SyncDevice = DeviceRegistry.GetItemForPath(folderPath)
                        ' Drives whose device is currently syncing are left out of the list
                        ' entirely.
                        If Not device._isSyncing Then
                            If device._isKnown Then
                                ' Known LocalDrive devices add no node here. iPod and MTP devices
                                ' show their root path text, and other known kinds add their
                                ' target folder's drive letter in parentheses. Each of these nodes
                                ' keeps the device id in its ViewKey, which ties it back to the
                                ' registry entry.
                                Select Case device._deviceKind
                                    Case DeviceKind.LocalDrive
                                    Case DeviceKind.IPod, DeviceKind.Mtp
                                        fixedDriveFolders.Add(New MediaNode2(New ViewKey(PlaylistKind.ComputerFiles, CType(folderPath, FilePath2), device._deviceId), device.GetRootPath(), ItemFlags.None, ItemType.Device))
                                    Case Else
                                        fixedDriveFolders.Add(New MediaNode2(New ViewKey(PlaylistKind.ComputerFiles, CType(folderPath, FilePath2), device._deviceId), device.GetRootPath() & " (" & device._targetFolder.Path(0) & ":)", ItemFlags.None, ItemType.Device))
                                End Select
                            Else
                                ' Unknown drives use the volume label worked out above.
                                fixedDriveFolders.Add(New MediaNode2(New ViewKey(PlaylistKind.ComputerFiles, CType(folderPath, FilePath2)), volumeLabel, ItemFlags.None, ItemType.Device))
                            End If
                        End If
                    Catch
                    End Try
                End If
            Next
            ' The root is added after the drive scan but still comes first, because driveFolders
            ' was empty until now.
            driveFolders.Add(rootFolder)
            Dim myMusicFolder As FolderPath = CType(FolderPath.GetSpecialFolderPath(Environment.SpecialFolder.MyMusic), FolderPath)
            ' My Music is skipped when the special folder resolves to an empty path; its node is
            ' named after the folder's last path part.
            If Not myMusicFolder.IsEmpty() Then driveFolders.Add(New MediaNode2(New ViewKey(PlaylistKind.ComputerFiles, CType(myMusicFolder, FilePath2)), myMusicFolder.GetFileName(), ItemFlags.MyMusic, ItemType.Location))

            ' Downloads is derived as UserProfile plus "Downloads" rather than requested directly,
            ' and it appears only if that folder exists.
            Dim downloadsFolder As FolderPath = FolderPath.Combine(FolderPath.GetSpecialFolderPath(Environment.SpecialFolder.UserProfile), "Downloads")
            If FileServices.FileServices.FileSearch.FolderExists(downloadsFolder) Then driveFolders.Add(New MediaNode2(New ViewKey(PlaylistKind.ComputerFiles, CType(downloadsFolder, FilePath2)), "Downloads", ItemFlags.Downloads, ItemType.Location))

            driveFolders.AddRange(removableFolders)
            driveFolders.AddRange(fixedDriveFolders)
            ' Each mapping's display name is its path minus the last character, so "Z:\" is shown
            ' as "Z:".
            For Each mappedFolder As FolderPath In DeviceConfiguration.DriveMappings
                driveFolders.Add(New MediaNode2(New ViewKey(PlaylistKind.ComputerFiles, CType(mappedFolder, FilePath2)), mappedFolder.Path.Substring(0, mappedFolder.Path.Length - 1), ItemFlags.MappedDrive, ItemType.Device))
            Next
            ' Every AddedItems device is listed whatever its kind. Among the registered devices,
            ' only syncing cloud devices and all iPod and MTP devices are listed.
            For Each addedDevice As SyncDevice In DeviceRegistry.AddedItems
                driveFolders.Add(New MediaNode2(addedDevice))
            Next
            For Each registeredDevice As SyncDevice In DeviceRegistry.Items
                Select Case registeredDevice._deviceKind
                    Case DeviceKind.Cloud
                        If registeredDevice._isSyncing Then driveFolders.Add(New MediaNode2(registeredDevice))
                    Case DeviceKind.IPod, DeviceKind.Mtp
                        driveFolders.Add(New MediaNode2(registeredDevice))
                End Select
            Next
            Return driveFolders
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns the child folders of a shell library path, or Nothing when no library entry matches.
    ''' Each call re-walks the shell.
    ''' </summary>
    Public Shared Function GetFolderContents(folder As FolderPath) As List(Of FolderPath)
        Return ShellNative.FindItemsForPath(CType(folder, FilePath2))
    End Function

    ''' <summary>
    ''' One queued file system event in path form. Source is the affected path (the old path for
    ''' renames), and Destination is set only for renames.
    ''' </summary>
    Private NotInheritable Class ChangeRecord
        Public Source As FilePath2
        Public Destination As FilePath2
        Public ChangeType As WatcherChangeTypes

        ''' <summary>
        ''' Used when the private path field could not be found by reflection; reads the public
        ''' FullPath.
        ''' </summary>
        Sub New(fileEvent As FileSystemEventArgs)
            ChangeType = fileEvent.ChangeType
            Source = New FilePath2(fileEvent.FullPath)
        End Sub

        ''' <summary>
        ''' Built from the path string that was read straight from the event's private field.
        ''' </summary>
        Sub New(kind As WatcherChangeTypes, fullPath As String)
            ChangeType = kind
            Source = New FilePath2(fullPath)
        End Sub

        ''' <summary>
        ''' Public-property fallback for renames, used when either private path field is missing.
        ''' </summary>
        Sub New(renameEvent As RenamedEventArgs)
            Source = New FilePath2(renameEvent.OldFullPath)
            Destination = New FilePath2(renameEvent.FullPath)
            ChangeType = WatcherChangeTypes.Renamed
        End Sub

        Sub New(kind As WatcherChangeTypes, fullPath As String, newFullPath As String)
            ChangeType = kind
            Source = New FilePath2(fullPath)
            Destination = New FilePath2(newFullPath)
        End Sub

        Sub New(kind As WatcherChangeTypes, fullPath As FilePath2)
            Source = fullPath : ChangeType = kind
        End Sub

        Sub New(kind As WatcherChangeTypes, fullPath As FilePath2, newFullPath As FilePath2)
            ChangeType = kind : Source = fullPath : Destination = newFullPath
        End Sub
    End Class

    <SuppressUnmanagedCodeSecurity>
    Partial Private NotInheritable Class ShellNative
        ''' <summary>
        ''' P/Invoke wrapper returning an HRESULT, where 0 means success. On success, item holds a
        ''' shell item for the child pidl relative to parentFolder.
        ''' </summary>
        <DllImport("shell32.dll", EntryPoint:="SHCreateShellItem", CharSet:=CharSet.Unicode, SetLastError:=True)>
        Private Shared Function CreateShellItem(parentPidl As IntPtr, <[In], MarshalAs(UnmanagedType.Interface)> parentFolder As IShellFolderNative, pidl As IntPtr, <MarshalAs(UnmanagedType.Interface)> ByRef item As IShellItemBase) As Integer
        End Function

        ''' <summary>
        ''' Identifiers passed to the folder manager, BindToHandler and the interface requests
        ''' below. ShellFolderNativeId and ShellItemExtendedId equal the GUIDs on the
        ''' IShellFolderNative and IShellItemExtended declarations, so the returned objects can be
        ''' used through those interfaces.
        ''' </summary>
        Private Shared LibrariesFolderId As New Guid("1b3ea5dc-b587-4786-b4ef-bd1dc332aeae")
        Private Shared BindFolderHandlerId As New Guid("3981e224-f559-11d3-8e3a-00c04f6837d5")
        Private Shared ShellItemExtendedId As New Guid("7e9fb0d3-919f-4307-ab2e-9b1860310c93")
        Private Shared ShellFolderNativeId As New Guid("000214e6-0000-0000-c000-000000000046")

        ''' <summary>
        ''' Walks the first item of the collection returned for LibrariesFolderId. Each child
        ''' becomes a ShellEntry with a display name, a path-form name, an icon, and a sorted,
        ''' deduplicated list of directories taken from the child's own items. Each early Return
        ''' hands back the list as built so far, which is empty on setup failures. An exception in
        ''' the outer Try likewise returns whatever was collected.
        ''' </summary>
        Public Shared Function LoadShellEntries() As List(Of ShellEntry)
            Dim enumerator As IEnumIdList = Nothing
            Dim fetched As UInteger = 0
            Dim pidl As IntPtr = IntPtr.Zero
            Dim shellItem As IShellItemBase = Nothing
            Dim subFetched As UInteger = 0
            Dim subPidl As IntPtr = IntPtr.Zero
            Dim subShellItem As IShellItemBase = Nothing
            Dim folderList As New List(Of ShellEntry)
            Try
                Dim volumeFolder As IShellItemExtended
                Dim libraryItem As IShellItemExtended = Nothing
                Dim rootNamePtr As IntPtr
                Dim entry As ShellEntry
                Dim pszName, pszDisplayName As IntPtr
                Dim subFolder As IShellFolderNative
                Dim subEnumerator As IEnumIdList
                Dim tempHashTable As HashSet(Of FolderPath)
                Dim pszPath As IntPtr
                Dim libraryFolder As IShellFolderNative = Nothing
                Dim library As IShellItemCollection = Nothing
                ' A nonzero HRESULT from the folder manager ends the walk with an empty list.
                If CType(New FolderManagerClass(), IKnownFolders).GetFolderManager(LibrariesFolderId, library) <> 0 Then Return folderList
                ' GetItemAt is not PreserveSig, so a failing HRESULT throws and is caught by the
                ' outer Catch. The Nothing check covers a call that succeeds without returning an
                ' item.
                library.GetItemAt(0, ShellItemExtendedId, libraryItem)
                If libraryItem Is Nothing Then Return folderList
                If libraryItem.BindToHandler(IntPtr.Zero, BindFolderHandlerId, ShellFolderNativeId, libraryFolder) <> 0 Then Return folderList
                If libraryFolder.EnumObjects(IntPtr.Zero, 96, enumerator) <> 0 Then Return folderList
                Do
                    ' NextItems is asked for one pidl at a time; the loop ends on a nonzero
                    ' HRESULT or when nothing was fetched.
                    If enumerator.NextItems(1, pidl, fetched) <> 0 OrElse fetched < 1 Then Exit Do
                    ' The pidl buffer is freed right after the attempt, whether or not it
                    ' succeeded, so each pass holds at most one pidl.
                    Dim created As Boolean = CreateShellItem(IntPtr.Zero, libraryFolder, pidl, shellItem) = 0
                    Marshal.FreeCoTaskMem(pidl)
                    If created Then
                        Try
                            volumeFolder = CType(shellItem, IShellItemExtended)
                            pszName = IntPtr.Zero
                            pszDisplayName = IntPtr.Zero
                            ' Two display-name kinds are read: the first becomes the entry's Name
                            ' and the second its Path. A failure on either skips this child
                            ' without adding an entry.
                            If volumeFolder.GetDisplayName(0, pszName) <> 0 OrElse volumeFolder.GetDisplayName(&H80028000UI, pszDisplayName) <> 0 Then Continue Do
                            ' Both names are copied into managed strings before their COM buffers
                            ' are freed on the next lines.
                            entry = New ShellEntry(Marshal.PtrToStringAuto(pszName), CType(Marshal.PtrToStringAuto(pszDisplayName), FilePath2), GetItemIcon(volumeFolder))
                            Marshal.FreeCoTaskMem(pszName)
                            Marshal.FreeCoTaskMem(pszDisplayName)
                            subFolder = Nothing
                            ' A child that cannot be bound as a folder is still added, with no
                            ' children. A child that binds but cannot be enumerated is dropped by
                            ' Continue Do.
                            If volumeFolder.BindToHandler(IntPtr.Zero, BindFolderHandlerId, ShellFolderNativeId, subFolder) = 0 Then
                                subEnumerator = Nothing
                                If subFolder.EnumObjects(IntPtr.Zero, 96, subEnumerator) <> 0 Then Continue Do
                                ' The set uses PathComparer, so items whose directories compare
                                ' equal add one child between them.
                                tempHashTable = New HashSet(Of FolderPath)(PathComparer.Instance)
                                Do
                                    If subEnumerator.NextItems(1, subPidl, subFetched) <> 0 OrElse subFetched < 1 Then Exit Do
                                    Dim subCreated As Boolean = CreateShellItem(IntPtr.Zero, subFolder, subPidl, subShellItem) = 0
                                    Marshal.FreeCoTaskMem(subPidl)
                                    If subCreated Then
                                        Dim subElement As IShellItemExtended = CType(subShellItem, IShellItemExtended)
                                        pszPath = IntPtr.Zero
                                        If subElement.GetDisplayName(&H80058000UI, pszPath) = 0 Then
                                            Dim itemPath As New FilePath2(Marshal.PtrToStringAuto(pszPath))
                                            tempHashTable.Add(itemPath.GetDirectory())
                                            Marshal.FreeCoTaskMem(pszPath)
                                        End If
                                    End If
                                Loop
                                ' Children are sorted with PathComparer after the set is copied
                                ' in, because HashSet order is unspecified.
                                entry.Children.AddRange(tempHashTable)
                                Marshal.ReleaseComObject(subEnumerator)
                                entry.Children.Sort(New PathComparer)
                            End If
                            ' Reached only after both names were read. An exception for this child
                            ' is swallowed, and the loop moves on to the next pidl.
                            folderList.Add(entry)
                        Catch
                        End Try
                    End If
                Loop
                Marshal.ReleaseComObject(enumerator)
                ' Entries are sorted by Name before the root is inserted, so the root stays at
                ' index 0.
                folderList.Sort(New NameComparer)
                rootNamePtr = IntPtr.Zero
                ' The root entry has an empty path and no children, and is added only if the
                ' library item's own name can be read.
                If libraryItem.GetDisplayName(0, rootNamePtr) = 0 Then
                    folderList.Insert(0, New ShellEntry(Marshal.PtrToStringAuto(rootNamePtr), FilePath2.Empty, GetItemIcon(libraryItem)))
                    Marshal.FreeCoTaskMem(rootNamePtr)
                End If
            Catch
            End Try
            Return folderList
        End Function

        ''' <summary>
        ''' Drops one trailing backslash before matching, so "C:\Lib\" is compared as "C:\Lib".
        ''' Returns the matching entry's Children list itself, or Nothing when no entry path is
        ''' equal.
        ''' </summary>
        Public Shared Function FindItemsForPath(location As FilePath2) As List(Of FolderPath)
            If location.GetRaw().EndsWith("\") Then location = New FilePath2(location.GetRaw().Substring(0, location.GetRaw().Length - 1))
            ' LoadShellEntries runs again on every call, so the result reflects the shell at call
            ' time and each lookup costs a full walk.
            For Each volFolder As ShellEntry In LoadShellEntries()
                If volFolder.Path = location Then Return volFolder.Children
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the first shared folder icon when UseFolderIcons is set. Otherwise it asks the
        ''' shell for a square image of side DisplayScale.BaseUnit and converts the returned handle.
        ''' If GetImage fails, the result is never assigned, and the function returns Nothing.
        ''' </summary>
        Private Shared Function GetItemIcon(volumeFolder As IShellItemExtended) As Bitmap
            If IconResources.UseFolderIcons Then Return IconResources.FolderIcons(0)
            Dim iconHandle As IntPtr
            If CType(volumeFolder, IShellItemImage).GetImage(New FileServices.ImageSize(DisplayScale.BaseUnit, DisplayScale.BaseUnit), 4, iconHandle) = 0 Then GetItemIcon = FileServices.GetBitmapFromHandle(iconHandle)
        End Function

        Friend NotInheritable Class NameComparer
            Implements IComparer(Of ShellEntry)

            ''' <summary>
            ''' String.Compare uses a culture-sensitive ordering, and a Nothing name sorts before
            ''' any string.
            ''' </summary>
            Public Function Compare(x As ShellEntry, y As ShellEntry) As Integer Implements IComparer(Of ShellEntry).Compare
                Return String.Compare(x.Name, y.Name)
            End Function
        End Class

        ''' <summary>
        ''' COM interop declarations list members in vtable order, so their sequence must not
        ''' change, even for members that are never called. PreserveSig members return the raw
        ''' HRESULT for the caller to test against 0; the other members throw a COMException on a
        ''' failing HRESULT.
        ''' </summary>
        <ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("43826D1E-E718-42EE-BC55-A1E261C37BFE")>
        Friend Interface IShellItemBase
            <PreserveSig>
            Function BindToHandler(<[In]> bindContext As IntPtr, <[In]> ByRef handlerId As Guid, <[In]> ByRef interfaceId As Guid, <MarshalAs(UnmanagedType.Interface)> <Out> ByRef folder As IShellFolderNative) As UInteger
            Sub Detach(<MarshalAs(UnmanagedType.Interface)> ByRef parent As IShellItemBase)
            <PreserveSig>
            Function GetDisplayName(<[In]> nameKind As UInteger, ByRef name As IntPtr) As UInteger
            Sub GetAttributeFlags(<[In]> mask As UInteger, ByRef attributes As UInteger)
            <PreserveSig>
            Function CompareItems(<[In], MarshalAs(UnmanagedType.Interface)> other As IShellItemBase, <[In]> hint As UInteger, ByRef order As Integer) As UInteger
        End Interface

        <ComImport, Guid("bcc18b79-ba16-442f-80c4-8a59c30c463b"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
        Friend Interface IShellItemImage
            <PreserveSig>
            Function GetImage(<[In], MarshalAs(UnmanagedType.Struct)> size As FileServices.ImageSize, <[In]> flags As Integer, <Out> ByRef bitmapHandle As IntPtr) As UInteger
        End Interface

        ''' <summary>
        ''' Its GUID matches ShellFolderNativeId, the interface BindToHandler requests in
        ''' LoadShellEntries.
        ''' </summary>
        <ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("000214E6-0000-0000-C000-000000000046"), ComConversionLoss>
        Friend Interface IShellFolderNative
            Sub ParseDisplayName(windowHandle As IntPtr, <[In], MarshalAs(UnmanagedType.Interface)> bindContext As ComTypes.IBindCtx, <[In], MarshalAs(UnmanagedType.LPWStr)> displayName As String, <[In], Out> ByRef eaten As UInteger, ByRef pidl As IntPtr, <[In], Out> ByRef attributes As UInteger)
            <PreserveSig>
            Function EnumObjects(<[In]> windowHandle As IntPtr, <[In]> flags As UShort, <MarshalAs(UnmanagedType.Interface)> ByRef enumerator As IEnumIdList) As UInteger
            <PreserveSig>
            Function BindToFolder(<[In]> pidl As IntPtr, bindContext As IntPtr, <[In]> ByRef interfaceId As Guid, <MarshalAs(UnmanagedType.Interface)> <Out> ByRef folder As IShellFolderNative) As UInteger
            Sub CompareIds(<[In]> ByRef pidl As IntPtr, <[In], MarshalAs(UnmanagedType.Interface)> bindContext As ComTypes.IBindCtx, <[In]> ByRef interfaceId As Guid, ByRef result As IntPtr)
            Sub CreateViewObject(<[In]> windowHandle As IntPtr, <[In]> ByRef interfaceId As IntPtr, <[In]> ByRef result As IntPtr)
            Sub GetAttributesOf(<[In]> count As IntPtr, <[In]> ByRef interfaceId As Guid, ByRef result As IntPtr)
            Sub GetNameOf(<[In]> count As UInteger, <[In]> pidls As IntPtr, <[In], Out> ByRef attributes As UInteger)
            Sub GetUIObject(<[In]> windowHandle As IntPtr, <[In]> count As UInteger, <[In]> pidls As IntPtr, <[In]> ByRef interfaceId As Guid, <[In], Out> ByRef reserved As UInteger, ByRef result As IntPtr)
            Sub GetItemName(<[In]> ByRef pidl As IntPtr, <[In]> flags As UInteger, ByRef name As IntPtr)
            Sub GetDisplayNameOf(<[In]> windowHandle As IntPtr, <[In]> ByRef pidl As IntPtr, <[In], MarshalAs(UnmanagedType.LPWStr)> name As String, <[In]> flags As UInteger, <Out> newPidl As IntPtr)
        End Interface

        ''' <summary>
        ''' Inherits IShellItemBase, so its own members follow the five base members in the vtable;
        ''' LoadShellEntries casts created shell items to it.
        ''' </summary>
        <ComImport, Guid("7E9FB0D3-919F-4307-AB2E-9B1860310C93"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
        Friend Interface IShellItemExtended
            Inherits IShellItemBase
            <PreserveSig>
            Function GetPropertyStore(<[In]> flags As UInteger, <[In]> ByRef interfaceId As Guid, <MarshalAs(UnmanagedType.Interface)> <Out> ByRef store As FileServices.IPropertyStore) As Integer
            Sub GetPropertyStoreWithKey(<[In]> flags As UInteger, <[In], MarshalAs(UnmanagedType.IUnknown)> createObject As Object, <[In]> ByRef interfaceId As Guid, ByRef store As IntPtr)
            Sub GetPropertyDescriptionList(<[In]> ByRef key As FileServices.PropertyKey, <[In]> flags As UInteger, <[In]> count As UInteger, <[In]> ByRef interfaceId As Guid, <MarshalAs(UnmanagedType.IUnknown)> <Out> ByRef store As FileServices.IPropertyStore)
            Sub Update(<[In]> ByRef key As FileServices.PropertyKey, <[In]> ByRef interfaceId As Guid, ByRef result As IntPtr)
            Sub Commit(<[In], MarshalAs(UnmanagedType.Interface)> bindContext As ComTypes.IBindCtx)
            Sub GetProperty(<[In]> ByRef key As FileServices.PropertyKey, ByRef value As FileServices.PropVariant)
            Sub GetClassId(<[In]> ByRef key As FileServices.PropertyKey, ByRef value As Guid)
            Sub GetFileTime(<[In]> ByRef key As FileServices.PropertyKey, ByRef value As ComTypes.FILETIME)
            Sub GetItemAttributes(<[In]> ByRef key As FileServices.PropertyKey, ByRef value As Integer)
            <PreserveSig>
            Function GetDisplayNameText(<[In]> ByRef key As FileServices.PropertyKey, <MarshalAs(UnmanagedType.LPWStr)> ByRef value As String) As UInteger
            Sub GetItemFlags(<[In]> ByRef key As FileServices.PropertyKey, ByRef value As UInteger)
            Sub GetSize(<[In]> ByRef key As FileServices.PropertyKey, ByRef value As ULong)
            Sub GetState(<[In]> ByRef key As FileServices.PropertyKey, ByRef value As Integer)
        End Interface

        ''' <summary>
        ''' Obtained from IKnownFolders.GetFolderManager; LoadShellEntries uses only GetItemAt.
        ''' </summary>
        <ComImport, Guid("3AA7AF7E-9B36-420c-A8E3-F77D4674A488"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
        Friend Interface IShellItemCollection
            Function GetClassIdList() As Guid
            Function GetCategory() As Integer
            Sub GetItemAt(<[In]> flags As Integer, ByRef interfaceId As Guid, <MarshalAs(UnmanagedType.Interface)> <Out> ByRef item As IShellItemExtended)
            Function GetNameAt(<[In]> index As Integer) As <MarshalAs(UnmanagedType.LPWStr)> String
            Sub SetNameAt(<[In]> index As Integer, <[In]> value As String)
            Sub GetPathAt(<[In]> index As Integer, <Out> ByRef value As IntPtr)
            Function GetGuidList() As Guid
            Function GetSortCount() As Integer
            Sub ReleaseCollection(<Out> value As IntPtr)
        End Interface

        ''' <summary>
        ''' Each pidl returned by NextItems belongs to the caller, which frees it with
        ''' Marshal.FreeCoTaskMem.
        ''' </summary>
        <ComImport, Guid("000214F2-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
        Friend Interface IEnumIdList
            <PreserveSig>
            Function NextItems(count As UInteger, ByRef pidl As IntPtr, ByRef fetched As UInteger) As UInteger
            <PreserveSig>
            Function SkipItems(<[In]> count As UInteger) As UInteger
            <PreserveSig>
            Function ResetEnum() As UInteger
            <PreserveSig>
            Function CloneEnum(<MarshalAs(UnmanagedType.Interface)> ByRef enumerator As IEnumIdList) As UInteger
        End Interface

        ''' <summary>
        ''' Reached by casting a new FolderManagerClass; only GetFolderManager is called here.
        ''' </summary>
        <ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("8BE2D872-86AA-4d47-B776-32CCA40C7018")>
        Friend Interface IKnownFolders
            Sub GetFolderIdAt(index As Integer, <Out> ByRef folderId As Guid)
            Sub GetFolderCount(<[In], MarshalAs(UnmanagedType.LPStruct)> folderId As Guid, <Out> ByRef count As Integer)
            Sub GetFolderPath(<Out> ByRef folderIds As IntPtr, <Out> ByRef count As UInteger)
            <PreserveSig>
            Function GetFolderManager(<[In], MarshalAs(UnmanagedType.LPStruct)> folderId As Guid, <MarshalAs(UnmanagedType.Interface)> <Out> ByRef folder As IShellItemCollection) As UInteger
            Sub GetFolderByName(name As String, <MarshalAs(UnmanagedType.Interface)> <Out> ByRef folder As IShellItemCollection)
            Sub RegisterFolder(<[In], MarshalAs(UnmanagedType.LPStruct)> folderId As Guid, <[In]> definition As IntPtr)
            Sub UnregisterFolder(<[In], MarshalAs(UnmanagedType.LPStruct)> folderId As Guid)
            Sub CreateFolder(<[In], MarshalAs(UnmanagedType.LPWStr)> location As String, <[In]> mode As Integer, <MarshalAs(UnmanagedType.Interface)> <Out> ByRef folder As IShellItemCollection)
            <PreserveSig>
            Function GetFolderByItem(item As IntPtr, <MarshalAs(UnmanagedType.Interface)> <Out> ByRef folder As IShellItemCollection) As UInteger
            Sub RefreshFolders()
        End Interface
    End Class

    ''' <summary>
    ''' Result of the shell walk. Name and Icon are fixed at construction, while Children starts
    ''' empty and LoadShellEntries fills it after the entry is created.
    ''' </summary>
    Private NotInheritable Class ShellEntry
        Public ReadOnly Name As String
        Public Path As FilePath2
        Public ReadOnly Icon As Bitmap
        Public ReadOnly Children As New List(Of FolderPath)

        Public Sub New(entryName As String, entryPath As FilePath2, entryIcon As Bitmap)
            Name = entryName
            Path = entryPath
            Icon = entryIcon
        End Sub
    End Class

    ''' <summary>
    ''' All state is shared: one set of watchers, one pending queue and one debounce timer for the
    ''' whole process. Watcher callbacks only enqueue, and ProcessChanges, run from the timer, is
    ''' where this class touches the library.
    ''' </summary>
    Public NotInheritable Class FolderWatcher
        ''' <summary>
        ''' Delegate chains changed lock-free by the Add and Remove methods; readers copy the field
        ''' to a local before invoking it.
        ''' </summary>
        Private Shared itemsChangedHandlers As ItemsChangedHandler
        Private Shared idleChangedHandlers As IdleChangedHandler
        ''' <summary>
        ''' Set by StopWatching and cleared by StartWatching. While it is set, QueueChange drops
        ''' events and ProcessChanges stops collecting.
        ''' </summary>
        Private Shared isStopped As Boolean
        ''' <summary>
        ''' Every folder passed to WatchFolder, including those left unwatched because watching is
        ''' disabled or the folder is missing.
        ''' </summary>
        Private Shared ReadOnly watchedFolders As New List(Of FolderPath)
        Private Shared ReadOnly watchers As New List(Of FileSystemWatcher)
        ''' <summary>
        ''' Queue shared by watcher callbacks, ProcessChanges and StopWatching; each access locks on
        ''' the list itself.
        ''' </summary>
        Private Shared ReadOnly pendingChanges As New List(Of ChangeRecord)
        ''' <summary>
        ''' Starts signaled. PauseWatching resets it, so ProcessChanges blocks at WaitOne until
        ''' ResumeWatching or a restarting StartWatching sets it.
        ''' </summary>
        Private Shared ReadOnly resumeSignal As New ManualResetEvent(True)
        ''' <summary>
        ''' Private fields of the event args classes, looked up once. When a lookup finds nothing,
        ''' the field stays Nothing and the handlers fall back to the public properties.
        ''' </summary>
        Private Shared ReadOnly fullPathField As FieldInfo
        Private Shared ReadOnly oldFullPathField As FieldInfo
        ''' <summary>
        ''' Created with an infinite due time, so it fires only after QueueChange schedules it.
        ''' </summary>
        Private Shared ReadOnly changeTimer As New System.Threading.Timer(AddressOf ProcessChanges)
        ''' <summary>
        ''' Counts ProcessChanges callbacks currently running; only the callback that raises it from
        ''' 0 to 1 does any work.
        ''' </summary>
        Private Shared activeCount As Integer = 0

        ''' <summary>
        ''' Reflection failures are swallowed so the type still initializes; the handlers then use
        ''' the public-property constructors.
        ''' </summary>
        Shared Sub New()
            Try
                fullPathField = GetType(FileSystemEventArgs).GetField("fullPath", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.GetField)
                oldFullPathField = GetType(RenamedEventArgs).GetField("oldFullPath", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.GetField)
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Compare-and-swap retry: if another thread changed the field between the read and the
        ''' exchange, CompareExchange returns that newer chain, and the combine is retried on it.
        ''' Concurrent adds and removes are therefore not lost.
        ''' </summary>
        Public Shared Sub AddItemsChangedHandler(handler As ItemsChangedHandler)
            Dim current As ItemsChangedHandler = itemsChangedHandlers
            Dim previous As ItemsChangedHandler
            Do
                previous = current
                Dim combined As ItemsChangedHandler = CType([Delegate].Combine(previous, handler), ItemsChangedHandler)
                current = Interlocked.CompareExchange(itemsChangedHandlers, combined, previous)
            Loop While current IsNot previous
        End Sub

        ''' <summary>
        ''' Same retry pattern using Delegate.Remove; removing a handler that is not in the chain
        ''' leaves the chain unchanged.
        ''' </summary>
        Public Shared Sub RemoveItemsChangedHandler(handler As ItemsChangedHandler)
            Dim current As ItemsChangedHandler = itemsChangedHandlers
            Dim previous As ItemsChangedHandler
            Do
                previous = current
                Dim remaining As ItemsChangedHandler = CType([Delegate].Remove(previous, handler), ItemsChangedHandler)
                current = Interlocked.CompareExchange(itemsChangedHandlers, remaining, previous)
            Loop While current IsNot previous
        End Sub

        ''' <summary>
        ''' Same lock-free combine as AddItemsChangedHandler, applied to the idle chain.
        ''' </summary>
        Public Shared Sub AddIdleChangedHandler(handler As IdleChangedHandler)
            Dim current As IdleChangedHandler = idleChangedHandlers
            Dim previous As IdleChangedHandler
            Do
                previous = current
                Dim combined As IdleChangedHandler = CType([Delegate].Combine(previous, handler), IdleChangedHandler)
                current = Interlocked.CompareExchange(idleChangedHandlers, combined, previous)
            Loop While current IsNot previous
        End Sub

        ''' <summary>
        ''' Same lock-free remove as RemoveItemsChangedHandler, applied to the idle chain.
        ''' </summary>
        Public Shared Sub RemoveIdleChangedHandler(handler As IdleChangedHandler)
            Dim current As IdleChangedHandler = idleChangedHandlers
            Dim previous As IdleChangedHandler
            Do
                previous = current
                Dim remaining As IdleChangedHandler = CType([Delegate].Remove(previous, handler), IdleChangedHandler)
                current = Interlocked.CompareExchange(idleChangedHandlers, remaining, previous)
            Loop While current IsNot previous
        End Sub

        ''' <summary>
        ''' Rebuilds the watcher set from settings. When folders were already recorded, the old set
        ''' is torn down and the pause signal is released, so an earlier PauseWatching does not
        ''' survive the restart. Folders starting with "::" are library keys expanded to their child
        ''' folders through ShellNative, and a key with no matching library adds nothing.
        ''' </summary>
        Public Shared Sub StartWatching()
            If watchedFolders.Count > 0 Then
                StopWatching()
                resumeSignal.Set()
            End If
            ' Cleared after StopWatching has set it, so events start queuing again for the new
            ' watchers.
            isStopped = False
            Dim libraryFolders As List(Of FolderPath)
            For Each folder As FolderPath In AppState.ServiceHub.Settings.MonitoredFolders
                If Not folder.Path.StartsWith("::", StringComparison.Ordinal) Then
                    WatchFolder(folder)
                Else
                    libraryFolders = ShellNative.FindItemsForPath(CType(folder, FilePath2))
                    If libraryFolders IsNot Nothing Then
                        For Each libraryFolder As FolderPath In libraryFolders
                            WatchFolder(libraryFolder)
                        Next
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' The folder is recorded first, so GetWatchedFolders reports it even when no watcher is
        ''' made. A watcher is created only when watching is enabled and the folder exists; it
        ''' covers subdirectories and reports file name, directory name and last-write changes.
        ''' Creation errors are logged, and the folder stays recorded without a watcher.
        ''' </summary>
        Private Shared Sub WatchFolder(folder As FolderPath)
            watchedFolders.Add(folder)
            If AppState.ServiceHub.Settings.WatchFoldersEnabled Then
                Try
                    If FileServices.FileServices.FileSearch.FolderExists(folder) Then
                        Dim watcher As New FileSystemWatcher(CType(folder, String)) With {.NotifyFilter = NotifyFilters.FileName Or NotifyFilters.DirectoryName Or NotifyFilters.LastWrite, .EnableRaisingEvents = True, .IncludeSubdirectories = True}
                        ' Created, Changed and Deleted all go through OnFileChanged, and the
                        ' event's ChangeType tells them apart later.
                        AddHandler watcher.Created, AddressOf OnFileChanged
                        AddHandler watcher.Renamed, AddressOf OnFileRenamed
                        AddHandler watcher.Changed, AddressOf OnFileChanged
                        AddHandler watcher.Deleted, AddressOf OnFileChanged
                        watchers.Add(watcher)
                    End If
                Catch ex As Exception
                    ErrorLog.LogWithTimestamp(ex.Message)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' isStopped is set first, so QueueChange rejects new events and a running ProcessChanges
        ''' stops collecting before the watchers are disposed. Each watcher is unhooked and disposed
        ''' inside its own Try, so one failure does not stop the rest. Pending events are then
        ''' discarded under the queue lock.
        ''' </summary>
        Public Shared Sub StopWatching()
            isStopped = True
            For index As Integer = watchers.Count - 1 To 0 Step -1
                Try
                    Dim watcher As FileSystemWatcher = watchers(index)
                    RemoveHandler watcher.Created, AddressOf OnFileChanged
                    RemoveHandler watcher.Renamed, AddressOf OnFileRenamed
                    RemoveHandler watcher.Changed, AddressOf OnFileChanged
                    RemoveHandler watcher.Deleted, AddressOf OnFileChanged
                    watcher.Dispose()
                Catch
                End Try
            Next
            SyncLock pendingChanges
                pendingChanges.Clear()
            End SyncLock
            watchers.Clear()
            watchedFolders.Clear()
        End Sub

        ''' <summary>
        ''' Returns a copy, so callers cannot change the recorded list.
        ''' </summary>
        Public Shared Function GetWatchedFolders() As FolderPath()
            Return watchedFolders.ToArray()
        End Function

        ''' <summary>
        ''' Events keep queuing while paused; only batch processing waits.
        ''' </summary>
        Public Shared Sub PauseWatching()
            resumeSignal.Reset()
        End Sub

        Public Shared Sub ResumeWatching()
            resumeSignal.Set()
        End Sub

        ''' <summary>
        ''' Runs on a watcher thread. It only builds and queues a ChangeRecord, and logs any
        ''' exception instead of letting it escape into the watcher.
        ''' </summary>
        Private Shared Sub OnFileChanged(sender As Object, e As FileSystemEventArgs)
            Try
                If fullPathField Is Nothing Then
                    QueueChange(New ChangeRecord(e))
                Else
                    ' Reads the path straight from the private fullPath field instead of the
                    ' public FullPath property.
                    QueueChange(New ChangeRecord(e.ChangeType, DirectCast(fullPathField.GetValue(e), String)))
                End If
            Catch ex As Exception
                ErrorLog.WriteExceptionToLog(ex)
            End Try
        End Sub

        Private Shared Sub OnFileRenamed(sender As Object, e As RenamedEventArgs)
            Try
                ' Rename events without an old name are ignored.
                If e.OldName IsNot Nothing Then
                    If fullPathField Is Nothing OrElse oldFullPathField Is Nothing Then
                        QueueChange(New ChangeRecord(e))
                    Else
                        ' Old and new paths come from the private fields, as in OnFileChanged.
                        QueueChange(New ChangeRecord(WatcherChangeTypes.Renamed, DirectCast(oldFullPathField.GetValue(e), String), DirectCast(fullPathField.GetValue(e), String)))
                    End If
                End If
            Catch ex As Exception
                ErrorLog.WriteExceptionToLog(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Dropped entirely when change processing is disabled or watching is stopped. Otherwise
        ''' each call restarts the one-shot timer at 500 ms with no period, so a burst is coalesced:
        ''' events at 0, 200 and 400 ms lead to one ProcessChanges call at about 900 ms.
        ''' </summary>
        Private Shared Sub QueueChange(change As ChangeRecord)
            If AppState.ServiceHub.Settings.ProcessChangesEnabled AndAlso Not isStopped Then
                SyncLock pendingChanges
                    pendingChanges.Add(change)
                    changeTimer.Change(500, -1)
                End SyncLock
            End If
        End Sub

        ''' <summary>
        ''' Timer callback that drains the queue in batches and applies each batch to the library. A
        ''' batch grows while events keep arriving: after each drain it sleeps 500 ms and drains
        ''' again, and it closes only when a drain finds the queue empty. Records are sorted into
        ''' new, changed, deleted and renamed files plus created and removed folders. Each batch is
        ''' then rescanned, added, moved and deleted in that order, and subscribers are notified
        ''' once.
        ''' </summary>
        Private Shared Sub ProcessChanges(state As Object)
            Dim filePath As FilePath2
            Dim kind As WatcherChangeTypes
            Dim newFiles As List(Of FilePath2)
            Dim newPath As FilePath2
            Dim deletedFiles As List(Of FilePath2)
            Dim addedTracks As List(Of MediaFile)
            Dim folder As FolderPath
            Dim addFolder As FolderPath
            Dim deadTracks As List(Of MediaFile)
            Dim changedFiles As List(Of FilePath2)
            Dim renamedFiles As List(Of KeyValuePair(Of FilePath2, FilePath2))
            Dim updatedTracks As List(Of MediaFile)
            Dim changes As List(Of ChangeRecord)
            Dim drained As List(Of ChangeRecord)
            Dim removedFolders As List(Of FolderPath)
            Dim playlistsChanged As Boolean
            Dim movedFiles As List(Of KeyValuePair(Of FilePath2, FilePath2))
            Dim createdFolders As List(Of FolderPath)
            Dim renamedFolder As FolderPath
            Dim idleHandler As IdleChangedHandler
            Dim track As MediaFile
            Dim targetPath As FilePath2
            Dim movedTrack As MediaFile
            Dim itemsHandler As ItemsChangedHandler
            Dim oldPath As FilePath2
            Dim deadTrack As MediaFile = Nothing
            Dim existingTrack As MediaFile = Nothing
            Dim knownTrack As MediaFile = Nothing
            Try
                ' Overlapping timer callbacks see a count above 1 and fall straight to the
                ' Finally, so only one thread processes changes; the Finally decrements in every
                ' case.
                If Interlocked.Increment(activeCount) = 1 Then
                    ' One pass per batch. It ends only through a Return: when the queue and the
                    ' batch are both empty, or when watching was stopped.
                    Do
                        changes = New List(Of ChangeRecord)
                        createdFolders = New List(Of FolderPath)
                        removedFolders = New List(Of FolderPath)
                        playlistsChanged = False
                        newFiles = New List(Of FilePath2)
                        changedFiles = New List(Of FilePath2)
                        deletedFiles = New List(Of FilePath2)
                        renamedFiles = New List(Of KeyValuePair(Of FilePath2, FilePath2))
                        ' Collects one batch. Stopping ends it, and the isStopped check after the
                        ' loop then discards the batch.
                        Do While Not isStopped
                            Try
                                ' Blocks here while paused; queued events pile up meanwhile.
                                resumeSignal.WaitOne()
                                SyncLock pendingChanges
                                    ' An empty queue closes a non-empty batch for processing; with
                                    ' an empty batch, the callback returns.
                                    If pendingChanges.Count = 0 Then
                                        If changes.Count > 0 Then Exit Do
                                        Return
                                    End If
                                    ' drained holds just this round's records and is processed
                                    ' outside the lock, so watcher threads are not held up.
                                    ' changes only tracks whether the batch has any records.
                                    drained = New List(Of ChangeRecord)(pendingChanges)
                                    changes.AddRange(pendingChanges)
                                    pendingChanges.Clear()
                                End SyncLock
                                For Each change As ChangeRecord In drained
                                    kind = change.ChangeType
                                    filePath = change.Source
                                    ' A path under any excluded folder is blanked, so the checks
                                    ' below skip it.
                                    For excludedIndex As Integer = AppState.ServiceHub.Settings.ExcludedFolders.Count - 1 To 0 Step -1
                                        folder = AppState.ServiceHub.Settings.ExcludedFolders(excludedIndex)
                                        If folder.IsUnderPathString(filePath) Then filePath = FilePath2.Empty : Exit For
                                    Next
                                    newPath = change.Destination
                                    ' Blanked paths and temp files are ignored.
                                    If Not filePath.IsEmpty() AndAlso Not TempFiles.IsTempFile(filePath) Then
                                        folder = New FolderPath(filePath.GetNormalized() & "$RECYCLE.BIN")
                                        If Not folder.IsUnderPathString(filePath) Then
                                            ' A delete cancels any earlier creation of the same
                                            ' path in this batch, so a file created and deleted
                                            ' within one quiet interval is never scanned.
                                            If kind = WatcherChangeTypes.Deleted Then
                                                For removeIndex As Integer = newFiles.Count - 1 To 0 Step -1
                                                    If newFiles(removeIndex) = filePath Then newFiles.RemoveAt(removeIndex)
                                                Next
                                                ' Cached web entries go straight to deletedFiles. A
                                                ' path with no extension is taken to be a folder:
                                                ' every library track under it is queued for
                                                ' deletion, and the folder is reported as removed.
                                                ' Other deleted paths add nothing here.
                                                If TrackLibrary.IsCachedWeb(filePath) Then
                                                    deletedFiles.Add(filePath)
                                                ElseIf filePath.GetExtension().Length = 0 Then
                                                    deletedFiles.AddRange(DragDropUtil.GetFilePaths(TrackLibrary.GetTracksInFolder(New FolderPath(CType(filePath, String)))))
                                                    removedFolders.Add(New FolderPath(filePath.GetRaw()))
                                                End If
                                            Else
                                                ' For renames the new path is tested, because the
                                                ' old one has moved; the directory check chooses
                                                ' between folder and file handling.
                                                If (FileServices.FileServices.FileService.GetAttributes(If(kind = WatcherChangeTypes.Renamed, newPath, filePath), True) And FileAttributes.Directory) = FileAttributes.Directory Then
                                                    addFolder = New FolderPath(filePath.GetRaw())
                                                    Select Case kind
                                                        ' A new folder is scanned recursively. Audio files,
                                                        ' and video files when enabled, are treated as new
                                                        ' unless the library already holds the path with an
                                                        ' audio category, in which case they are rescanned
                                                        ' as changed.
                                                        Case WatcherChangeTypes.Created
                                                            ' The loop reuses filePath as its variable, and the
                                                            ' Continue For below ends this record, so the
                                                            ' overwritten value is not read again.
                                                            For Each filePath In FileServices.FileServices.FileSearch.EnumerateFiles(addFolder, Nothing, FileServices.SearchOption.AllDirectories, False)
                                                                If TagReader.IsAudioFile(filePath) OrElse (AppState.ServiceHub.Settings.IncludeVideoFiles AndAlso TagReader.IsVideoFile(filePath)) Then
                                                                    If Not TrackLibrary.TryGetTrack(filePath, existingTrack) OrElse Not existingTrack.HasAudioCategory() Then
                                                                        newFiles.Add(filePath)
                                                                    Else
                                                                        changedFiles.Add(filePath)
                                                                    End If
                                                                End If
                                                            Next
                                                            createdFolders.Add(addFolder)
                                                            Continue For
                                                        ' A renamed folder maps each library track under the
                                                        ' old folder to the same relative path under the new
                                                        ' one, so D:\Old\a\x.mp3 becomes D:\New\a\x.mp3.
                                                        ' This is skipped if the new folder is missing, but
                                                        ' the old folder is reported as removed either way.
                                                        Case WatcherChangeTypes.Renamed
                                                            renamedFolder = New FolderPath(newPath.GetRaw())
                                                            If FileServices.FileServices.FileSearch.FolderExists(renamedFolder) Then
                                                                For Each folderTrack As MediaFile In TrackLibrary.GetTracksInFolder(addFolder)
                                                                    renamedFiles.Add(New KeyValuePair(Of FilePath2, FilePath2)(folderTrack.Path, TempFiles.ResolveFile(renamedFolder, CType(folderTrack.Path.GetRelativeTo(addFolder), String))))
                                                                Next
                                                            End If
                                                            removedFolders.Add(addFolder)
                                                            Continue For
                                                        ' Other events on directories, such as Changed, are
                                                        ' ignored.
                                                        Case Else
                                                            Continue For
                                                    End Select
                                                End If
                                                ' Supported files that are neither audio nor enabled
                                                ' video are dropped.
                                                If TagReader.IsSupportedFile(filePath) Then
                                                    If Not (TagReader.IsAudioFile(filePath) OrElse (AppState.ServiceHub.Settings.IncludeVideoFiles AndAlso TagReader.IsVideoFile(filePath))) Then Continue For
                                                    Select Case kind
                                                        Case WatcherChangeTypes.Created
                                                            If Not TrackLibrary.TryGetTrack(filePath, knownTrack) OrElse Not knownTrack.HasAudioCategory() Then
                                                                newFiles.Add(filePath)
                                                            Else
                                                                changedFiles.Add(filePath)
                                                            End If
                                                            FileServices.FileServices.FileService.WaitForAccess(filePath, 90)
                                                            Continue For
                                                        Case WatcherChangeTypes.Changed
                                                            ' Changed events apply only to audio files. They are
                                                            ' skipped when the file is already new in this
                                                            ' batch, so a freshly created file is not rescanned
                                                            ' as well.
                                                            If Not TagReader.IsAudioFile(filePath) OrElse newFiles.Contains(filePath) Then Continue For
                                                            changedFiles.Add(filePath)
                                                            FileServices.FileServices.FileService.WaitForAccess(filePath, 90)
                                                            Continue For
                                                        Case WatcherChangeTypes.Renamed
                                                            ' A rename to a name TagReader does not support is
                                                            ' handled as a deletion of the old path; otherwise
                                                            ' the pair is queued as a move.
                                                            If Not TagReader.IsSupportedFile(newPath) Then
                                                                deletedFiles.Add(filePath)
                                                                Continue For
                                                            End If
                                                            renamedFiles.Add(New KeyValuePair(Of FilePath2, FilePath2)(filePath, newPath))
                                                            Continue For
                                                        Case Else
                                                            Continue For
                                                    End Select
                                                End If
                                                ' Playlist files only set playlistsChanged: on any
                                                ' non-Changed event under the playlists folder, or
                                                ' on a rename whose new path lands there.
                                                If TagReader.IsPlaylistFile(filePath) Then
                                                    If (kind <> WatcherChangeTypes.Changed AndAlso AppState.AppHost.PlaylistsFolder.IsUnderPathString(filePath)) OrElse (kind = WatcherChangeTypes.Renamed AndAlso AppState.AppHost.PlaylistsFolder.IsUnderPathString(newPath)) Then
                                                        playlistsChanged = True
                                                    End If
                                                Else
                                                    ' A rename from a path TagReader does not support to
                                                    ' an audio or enabled video path counts as a new
                                                    ' file, unless that path is ignored.
                                                    If kind = WatcherChangeTypes.Renamed Then
                                                        If TagReader.IsAudioFile(newPath) OrElse (AppState.ServiceHub.Settings.IncludeVideoFiles AndAlso TagReader.IsVideoFile(newPath)) Then
                                                            If Not AppState.IsIgnoredFile(newPath) Then
                                                                newFiles.Add(newPath)
                                                                Continue For
                                                            End If
                                                        End If
                                                    End If
                                                    ' Cue sheets: creation adds them as new, and a
                                                    ' rename is split into deleting the old path and
                                                    ' adding the new one.
                                                    If String.Compare(filePath.GetExtension(), ".cue", StringComparison.OrdinalIgnoreCase) = 0 Then
                                                        Select Case kind
                                                            Case WatcherChangeTypes.Created
                                                                newFiles.Add(filePath)
                                                            Case WatcherChangeTypes.Renamed
                                                                deletedFiles.Add(filePath)
                                                                newFiles.Add(newPath)
                                                        End Select
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            Catch ex As Exception
                                ' Errors in one drain are logged, and the batch keeps collecting.
                                ErrorLog.LogWithTimestamp("folder monitor failed: " & ex.Message)
                            End Try
                            ' The 500 ms pause between drains lets later events of the same burst
                            ' join this batch.
                            Thread.Sleep(500)
                        Loop
                        ' A stop during collection discards the batch without touching the
                        ' library.
                        If isStopped Then Return
                        ' The idle handler fires before any import when folders appeared or
                        ' disappeared in the batch.
                        If createdFolders.Count > 0 OrElse removedFolders.Count > 0 Then
                            idleHandler = idleChangedHandlers
                            If idleHandler IsNot Nothing Then idleHandler.Invoke()
                        End If
                        deadTracks = New List(Of MediaFile)
                        Try
                            ' Each step has its own Try, so a failure in one still lets the later
                            ' steps run; a failed step contributes an empty list.
                            updatedTracks = ScanService.ImportFiles(changedFiles, ScanReason.Changed, Nothing).Files
                        Catch ex As Exception
                            updatedTracks = New List(Of MediaFile)
                            ErrorLog.LogWithTimestamp("folder monitor failed rescanning files: " & ex.Message)
                        End Try
                        Try
                            addedTracks = ScanService.ScanFiles(newFiles, False, Nothing).Files
                            ' Small new files are dropped before being added. Size is converted to
                            ' whole KB by integer division: 900,000 bytes is 878 KB and is removed
                            ' when the minimum is 1000. Paths ending in .asx are exempt.
                            If AppState.ServiceHub.Settings.SkipSmallFiles Then
                                For index As Integer = addedTracks.Count - 1 To 0 Step -1
                                    track = addedTracks(index)
                                    If track.GetFileSizeValue() \ 1024L < AppState.ServiceHub.Settings.MinimumFileSizeKb AndAlso Not track.Path.GetRaw().EndsWith(".asx", StringComparison.OrdinalIgnoreCase) Then
                                        addedTracks.RemoveAt(index)
                                    End If
                                Next
                            End If
                            ' New tracks go to the library or to the inbox, according to
                            ' AddDestination.
                            TrackLibrary.MoveTracks(addedTracks, If(AppState.ServiceHub.Settings.AddDestination = DestinationKind.Library, MediaKind.None, MediaKind.Inbox), False, AppState.ServiceHub.Settings.OrganiseFiles)
                        Catch ex As Exception
                            addedTracks = New List(Of MediaFile)
                            ErrorLog.LogWithTimestamp("folder monitor failed adding files: " & ex.Message)
                        End Try
                        Try
                            ' Moves skip cached web targets. Each track returned by MoveTrackPath
                            ' is reported as updated, and all non-web pairs go to UpdateMovedFiles
                            ' in one call.
                            If renamedFiles.Count > 0 Then
                                movedFiles = New List(Of KeyValuePair(Of FilePath2, FilePath2))
                                For Each rename As KeyValuePair(Of FilePath2, FilePath2) In renamedFiles
                                    oldPath = rename.Key
                                    targetPath = rename.Value
                                    If Not TrackLibrary.IsCachedWeb(targetPath) Then
                                        movedTrack = TrackLibrary.MoveTrackPath(oldPath, targetPath)
                                        If movedTrack IsNot Nothing Then updatedTracks.Add(movedTrack)
                                        movedFiles.Add(rename)
                                    End If
                                Next
                                If movedFiles.Count > 0 Then AppState.AppHost.UpdateMovedFiles(movedFiles)
                            End If
                            For index As Integer = 0 To deletedFiles.Count - 1
                                ' A deleted path removes its track only if the library still has
                                ' it and the file is really gone, so a file deleted and recreated
                                ' within the batch is kept.
                                If TrackLibrary.TryGetTrack(deletedFiles(index), deadTrack) AndAlso Not FileServices.FileServices.FileService.FileExists(deletedFiles(index)) Then
                                    deadTracks.Add(deadTrack)
                                    ErrorLog.LogWithTimestamp("continuous monitor:: dead file link removed: " & deadTrack.Path)
                                End If
                            Next
                            If deadTracks.Count > 0 Then TrackLibrary.DeleteTracks(deadTracks)
                            ' Subscribers are called once per batch and only when something
                            ' changed. The chain is copied to a local first, so a concurrent
                            ' removal cannot empty it between the check and the call.
                            If addedTracks.Count > 0 OrElse updatedTracks.Count > 0 OrElse deadTracks.Count > 0 OrElse playlistsChanged Then
                                itemsHandler = itemsChangedHandlers
                                If itemsHandler IsNot Nothing Then itemsHandler.Invoke(addedTracks, updatedTracks, deadTracks, playlistsChanged)
                            End If
                        Catch ex As Exception
                            ErrorLog.LogWithTimestamp("folder monitor failed rescanning files: " & ex.Message)
                        End Try
                    Loop
                End If
            Finally
                Interlocked.Decrement(activeCount)
            End Try
        End Sub

        ''' <summary>
        ''' Receives the tracks added, updated (rescanned or moved) and removed in one batch, plus
        ''' whether playlist files under the playlists folder changed.
        ''' </summary>
        Public Delegate Sub ItemsChangedHandler(addedFiles As List(Of MediaFile), updatedFiles As List(Of MediaFile), removedFiles As List(Of MediaFile), playlistsUpdated As Boolean)
        ''' <summary>
        ''' Raised when a batch created or removed folders, before the library is updated.
        ''' </summary>
        Public Delegate Sub IdleChangedHandler()
    End Class
End Class
