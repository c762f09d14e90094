' Builds the list of root folder nodes for the folder browser and watches the configured library
' folders for file changes. GetRootFolderNodes joins a Computer node, the user's Music and
' Downloads folders, the Windows shell libraries, drives, mapped network drives, media servers and
' portable devices into one ordered list. Monitoring attaches a FileSystemWatcher to each
' monitored folder and queues every event it raises. A single background task drains that queue in
' batches, turns folder events into per-file events, updates the cache and library, then raises
' FolderChangesDetected and FileChangesDetected. ShellLibraryFolders reads the shell libraries and
' their member folders through COM interop, serving both the node list and the watcher setup.
Imports System.IO
Imports System.Threading
Imports System.Runtime.InteropServices

Namespace Media
Partial Friend Class FolderManager
    ''' <summary>
    ''' Shared lock that makes GetRootFolderNodes calls run one at a time, so two callers never
    ''' build node lists over each other.
    ''' </summary>
    Private Shared ReadOnly resourceLock As New Object

    ''' <summary>
    ''' The list is built in a fixed order: Computer, then Music and Downloads (Windows 7 and later
    ''' only), then shell libraries, then drive nodes, then mapped network drives, media servers,
    ''' and finally virtual USB drives and portable or plugin devices. Each call builds a new list,
    ''' so callers may keep or change it freely.
    ''' </summary>
    Public Shared Function GetRootFolderNodes() As List(Of FolderInfo)
        SyncLock resourceLock
            Dim nodes As New List(Of FolderInfo)
            ' The Computer node has no real path; its location is the "::Computer" marker, and it
            ' is always the first entry in the result.
            Dim computerNode As New FolderInfo(New ContentLocation(ContentType.ComputerFiles, "::Computer"), "Computer", FolderIcon.Computer, FolderType.RootFolder)
            Dim deviceNodes As New List(Of FolderInfo)
            Dim libraryNodes As New List(Of FolderInfo)
            Dim cdDrives As List(Of CdStorage)
            Dim cdIndex As Integer
            ' Shell libraries exist only from Windows 7 onwards. GetLibraries puts the library
            ' container itself first, followed by the libraries sorted by name, and that order
            ' carries through to the nodes.
            If MusicBee.Settings.EnvironmentSettings.OsVersion >= WindowsVersion.Win7 Then
                For Each shellLibrary As ShellLibraryFolder In ShellLibraryFolders.GetLibraries()
                    libraryNodes.Add(New ShellLibraryFolderInfo(shellLibrary.Name, shellLibrary.Url, shellLibrary.IconImage, shellLibrary.FolderPaths))
                Next
            End If
            ' CD drive descriptions are paired with CD-ROM drives purely by order. cdIndex moves
            ' forward once for each CD-ROM drive met below, so the nth CD-ROM drive gets the nth
            ' entry of cdDrives.
            cdDrives = StorageManager.GetCdDrives()
            cdIndex = 0
            ' Only the keys (drive paths) are used here; the Boolean state in each pair is
            ' ignored.
            For Each driveState As KeyValuePair(Of String, Boolean) In StorageManager.GetDrivesWithState(True)
                Dim drivePath As String = driveState.Key
                ' Only plain drive-letter roots of exactly three characters, such as "C:\", pass
                ' this test. Any other path from GetDrivesWithState is skipped.
                If drivePath.Length = 3 AndAlso drivePath.EndsWith(":\", StringComparison.Ordinal) Then
                    Dim drive As New DriveInfo(drivePath)
                    Try
                        Dim rootPath As String = drive.RootDirectory.FullName
                        Dim driveName As String
                        Dim appendLetter As Boolean = True
                        ' Picks a display name by drive type. Most branches append the drive
                        ' letter later, so a fixed disk whose volume label is empty is shown as
                        ' "Local Disk (C:)".
                        Select Case drive.DriveType
                            Case System.IO.DriveType.Fixed
                                driveName = Win32.NativeIO.Drive.GetVolumeName(rootPath)
                                If String.IsNullOrEmpty(driveName) Then driveName = "Local Disk"
                            Case System.IO.DriveType.CDRom
                                ' When there are more CD-ROM drives than entries in cdDrives, the
                                ' rest fall back to DriveInfo.Name, for example "E:\", with the
                                ' letter still appended.
                                If cdIndex >= cdDrives.Count Then
                                    driveName = drive.Name
                                Else
                                    driveName = cdDrives(cdIndex).DriveType & " Drive"
                                    cdIndex += 1
                                End If
                            Case System.IO.DriveType.Network
                                driveName = Win32.NativeIO.Drive.GetVolumeName(rootPath)
                                If String.IsNullOrEmpty(driveName) Then driveName = "Network Drive"
                            ' For other drive types with no volume label, the bare drive name such
                            ' as "F:\" is used, and appendLetter is cleared so the result is not
                            ' "F:\ (F:)".
                            Case Else
                                driveName = Win32.NativeIO.Drive.GetVolumeName(rootPath)
                                If String.IsNullOrEmpty(driveName) Then
                                    driveName = drive.Name
                                    appendLetter = False
                                End If
                        End Select
                        ' rootPath(0) is the drive letter. For example, a volume label "Backup" on
                        ' "D:\" becomes "Backup (D:)".
                        If appendLetter Then driveName = driveName & " (" & rootPath(0) & ":)"
                        Dim driveFolder As New FolderLocation(rootPath)
                        ' The Storage record decides whether the drive appears at all and which
                        ' label it gets. Virtual drives are left out here; the ActiveDevices loop
                        ' further down adds virtual USB drives.
                        Dim driveStorage As Storage = StorageManager.GetStorage(driveFolder)
                        If Not driveStorage.IsVirtualDrive Then
                            ' A removable drive is labelled from its device record
                            ' (NamedDeviceLabel) rather than from the volume name computed above.
                            If driveStorage.IsRemoveableDevice Then
                                Select Case driveStorage.PortableDeviceType
                                    ' A removable drive with no portable device type gets no node.
                                    Case PortableDeviceType.None
                                    ' Windows portable devices and plugin devices show only their
                                    ' device label, with no drive letter.
                                    Case PortableDeviceType.WindowsPortableDevice, PortableDeviceType.Plugin
                                        deviceNodes.Add(New FolderInfo(New ContentLocation(ContentType.ComputerFiles, driveFolder, driveStorage.Id), driveStorage.NamedDeviceLabel, FolderIcon.Storage, FolderType.RootFolder))
                                    ' Other removable types get the device label followed by the
                                    ' first character of the storage root path, for example "Phone
                                    ' (G:)".
                                    Case Else
                                        deviceNodes.Add(New FolderInfo(New ContentLocation(ContentType.ComputerFiles, driveFolder, driveStorage.Id), driveStorage.NamedDeviceLabel & " (" & driveStorage.RootFolderPath.Location(0) & ":)", FolderIcon.Storage, FolderType.RootFolder))
                                End Select
                            Else
                                ' A non-removable, non-virtual drive uses the name built above and
                                ' a location that carries no storage id.
                                deviceNodes.Add(New FolderInfo(New ContentLocation(ContentType.ComputerFiles, driveFolder), driveName, FolderIcon.Storage, FolderType.RootFolder))
                            End If
                        End If
                    Catch
                    End Try
                End If
            Next
            ' Any exception for one drive, such as a drive that is not ready, is swallowed by the
            ' empty Catch, and that drive is simply left out without stopping the loop.
            nodes.Add(computerNode)
            If MusicBee.Settings.EnvironmentSettings.OsVersion >= WindowsVersion.Win7 Then
                ' An empty special-folder result means there is no Music folder, and no node is
                ' added for it.
                Dim musicFolder As FolderLocation = FolderLocation.GetSpecialFolder(Environment.SpecialFolder.MyMusic)
                If Not musicFolder.IsEmpty Then
                    nodes.Add(New FolderInfo(New ContentLocation(ContentType.ComputerFiles, musicFolder), musicFolder.Name, FolderIcon.Music, FolderType.RootFolder))
                End If
                ' The Downloads path is built as UserProfile\Downloads and is added only if that
                ' directory exists on disk.
                Dim downloadsFolder As FolderLocation = FolderLocation.BuildPath(FolderLocation.GetSpecialFolder(Environment.SpecialFolder.UserProfile), "Downloads")
                If Win32.NativeIO.Directory.Exists(downloadsFolder) Then
                    nodes.Add(New FolderInfo(New ContentLocation(ContentType.ComputerFiles, downloadsFolder), "Downloads", FolderIcon.Downloads, FolderType.RootFolder))
                End If
            End If
            ' Libraries are placed before drives even though they were collected first; the order
            ' of these AddRange calls sets the order seen by the user.
            nodes.AddRange(libraryNodes)
            nodes.AddRange(deviceNodes)
            ' Each mapped network drive from the storage settings gets its own node, separate from
            ' any network drives found in the drive scan above.
            For Each networkDrive As FolderLocation In MusicBee.Settings.StorageSettings.NetworkDriveMappings
                ' The label drops the last character of the location, so a mapping stored as "Z:\"
                ' is shown as "Z:".
                nodes.Add(New FolderInfo(New ContentLocation(ContentType.ComputerFiles, networkDrive), networkDrive.Location.Substring(0, networkDrive.Location.Length - 1), FolderIcon.NetworkDrive, FolderType.RootFolder))
            Next
            ' Each media server Storage becomes a node through the FolderInfo(Storage)
            ' constructor.
            For Each server As Storage In StorageManager.MediaServers
                nodes.Add(New FolderInfo(server))
            Next
            ' From the active devices, USB drives are added only when virtual, because non-virtual
            ' USB drives were already covered by the drive scan. Portable and plugin devices are
            ' always added. All other device types are skipped.
            For Each device As Storage In StorageManager.ActiveDevices
                Select Case device.PortableDeviceType
                    Case PortableDeviceType.UsbDrive
                        If device.IsVirtualDrive Then nodes.Add(New FolderInfo(device))
                    Case PortableDeviceType.WindowsPortableDevice, PortableDeviceType.Plugin
                        nodes.Add(New FolderInfo(device))
                End Select
            Next
            ' The Return is inside the SyncLock, so the lock is released only after the whole list
            ' is built.
            Return nodes
        End SyncLock
    End Function

    ''' <summary>
    ''' Shared-only folder watcher. Initialise must run before any events arrive, Close stops it,
    ''' and SuspendMonitor/ResumeMonitor pause batch processing. Every watcher callback goes through
    ''' OnChangeDetected(FileSystemEvent). That method feeds pendingEvents and starts the worker
    ''' task when none is running.
    ''' </summary>
    Public Class Monitoring
        ''' <summary>
        ''' Raised on the background worker task, not the caller's thread. The lists are new for
        ''' each batch, deletedFiles holds only cached files that no longer exist, and
        ''' playlistsChanged receives the batch's playlistDeleted flag.
        ''' </summary>
        Public Shared Event FileChangesDetected(ByVal addedFiles As List(Of MediaFile), ByVal updatedFiles As List(Of MediaFile), ByVal deletedFiles As List(Of MediaFile), ByVal episodesChanged As Boolean, ByVal playlistsChanged As Boolean)
        ''' <summary>
        ''' Raised on the worker task once per batch, and only when at least one folder was created,
        ''' deleted or renamed; a renamed folder appears under deletedFolders by its old path.
        ''' </summary>
        Public Shared Event FolderChangesDetected(ByVal addedFolders As List(Of FolderLocation), ByVal deletedFolders As List(Of FolderLocation))

        ''' <summary>
        ''' Signature of the local lookup used during a batch: it returns a file added earlier in
        ''' the same batch, or else the cached MediaFile, or else Nothing.
        ''' </summary>
        Private Delegate Function GetFileDelegate(ByVal url As Url) As MediaFile

        ''' <summary>
        ''' Set by Close. Once True, no new worker is started, and a running worker exits at its
        ''' next check of the queue.
        ''' </summary>
        Private Shared isDisposing As Boolean = False
        ''' <summary>
        ''' True while a worker task owns the queue. It is read and written only under the
        ''' pendingEvents lock, except for the reset after a failed task start, and it guarantees at
        ''' most one worker at a time.
        ''' </summary>
        Private Shared isThreadActive As Boolean = False
        ''' <summary>
        ''' Every folder passed to AddWatcher, whether or not a watcher was actually created for it.
        ''' </summary>
        Private Shared ReadOnly monitoredPaths As New List(Of FolderLocation)
        ''' <summary>
        ''' Live watchers, kept so that Close can detach their handlers and dispose them.
        ''' </summary>
        Private Shared ReadOnly folderWatch As New List(Of FileSystemWatcher)
        ''' <summary>
        ''' Queue of raw events shared by the watcher callbacks and the worker. All access is under
        ''' SyncLock on this list.
        ''' </summary>
        Private Shared ReadOnly pendingEvents As New List(Of FileSystemEvent)
        ''' <summary>
        ''' Starts signalled, so the worker runs. Reset makes the worker wait at WaitOne before
        ''' taking its next batch, while events keep queueing.
        ''' </summary>
        Private Shared ReadOnly eventProcessorBlock As New ManualResetEvent(True)
        ''' <summary>
        ''' Private fields of the event-args classes, found by reflection. When present, their
        ''' values are read in place of the FullPath and OldFullPath properties; when absent, the
        ''' fields stay Nothing and the public properties are used.
        ''' </summary>
        Private Shared ReadOnly fullPathField As Reflection.FieldInfo
        Private Shared ReadOnly oldFullPathField As Reflection.FieldInfo

        ''' <summary>
        ''' GetField returns Nothing when a field does not exist, and any exception here is
        ''' swallowed, so a missing field only selects the fallback path in the handlers.
        ''' </summary>
        Shared Sub New()
            Try
                fullPathField = GetType(FileSystemEventArgs).GetField("fullPath", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.GetField)
                oldFullPathField = GetType(RenamedEventArgs).GetField("oldFullPath", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.GetField)
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Rebuilds monitoredPaths from the settings. Only monitoredPaths is cleared here; watchers
        ''' already in folderWatch stay until Close.
        ''' </summary>
        Public Shared Sub Initialise()
            monitoredPaths.Clear()
            For Each folder In Library.Settings.FolderMonitor.MonitoredFolders
                ' Locations starting with "::" are shell libraries rather than real folders. From
                ' Windows 7 on, they are expanded into their member folders, each of which is
                ' watched separately. On older versions they are skipped.
                If Not folder.Location.StartsWith("::", StringComparison.Ordinal) Then
                    AddWatcher(folder)
                ElseIf MusicBee.Settings.EnvironmentSettings.OsVersion >= WindowsVersion.Win7 Then
                    Dim paths As List(Of FolderLocation) = ShellLibraryFolders.GetLibraryFolderPaths(folder)
                    If paths IsNot Nothing Then
                        For Each path In paths
                            AddWatcher(path)
                        Next
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Records the path first, so MonitoredFolderPaths lists it even when continuous monitoring
        ''' is off, the folder does not exist, or creating the watcher fails.
        ''' </summary>
        Private Shared Sub AddWatcher(ByVal path As FolderLocation)
            monitoredPaths.Add(path)
            ' Without continuous monitoring no watcher is created; the path is only remembered.
            If Library.Settings.FolderMonitor.ContinuousMonitoring Then
                Try
                    If Win32.NativeIO.Directory.Exists(path) Then
                        ' Each watcher covers the whole subtree, reports file and directory names
                        ' plus last-write changes, and sends Created, Changed and Deleted events
                        ' to one handler and Renamed events to another.
                        Dim fsw As New FileSystemWatcher(path)
                        fsw.NotifyFilter = NotifyFilters.DirectoryName Or NotifyFilters.FileName Or NotifyFilters.LastWrite
                        fsw.EnableRaisingEvents = True
                        fsw.IncludeSubdirectories = True
                        AddHandler fsw.Created, AddressOf OnChangeDetected
                        AddHandler fsw.Renamed, AddressOf OnRenameDetected
                        AddHandler fsw.Changed, AddressOf OnChangeDetected
                        AddHandler fsw.Deleted, AddressOf OnChangeDetected
                        folderWatch.Add(fsw)
                    End If
                Catch ex As Exception
                    ErrorHandler.LogMessage(ex.Message)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Sets isDisposing before anything else, so a worker that is running stops at its next
        ''' queue check and no new worker starts. Handlers are then detached, watchers disposed and
        ''' the queue emptied. Any exception is swallowed.
        ''' </summary>
        Public Shared Sub Close()
            isDisposing = True
            Try
                ' Walks the list backwards, detaching all four handlers from each watcher before
                ' disposing it, and empties the list only after the loop.
                For i As Integer = folderWatch.Count - 1 To 0 Step -1
                    Dim watcher As FileSystemWatcher = CType(folderWatch.Item(i), FileSystemWatcher)
                    RemoveHandler watcher.Created, AddressOf OnChangeDetected
                    RemoveHandler watcher.Renamed, AddressOf OnRenameDetected
                    RemoveHandler watcher.Changed, AddressOf OnChangeDetected
                    RemoveHandler watcher.Deleted, AddressOf OnChangeDetected
                    watcher.Dispose()
                Next
                ' Queued events are dropped under the lock, so the worker sees an empty queue and
                ' ends.
                SyncLock pendingEvents
                    pendingEvents.Clear()
                End SyncLock
                folderWatch.Clear()
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Returns a copy as an array, so callers cannot change the internal list.
        ''' </summary>
        Public Shared ReadOnly Property MonitoredFolderPaths() As FolderLocation()
            Get
                Return monitoredPaths.ToArray
            End Get
        End Property

        ''' <summary>
        ''' Pauses the worker before its next batch. A batch already past WaitOne still finishes,
        ''' and events keep queueing while paused.
        ''' </summary>
        Public Shared Sub SuspendMonitor()
            eventProcessorBlock.Reset()
        End Sub

        ''' <summary>
        ''' Lets a paused worker continue. It then takes every event that queued while it was paused
        ''' as one batch.
        ''' </summary>
        Public Shared Sub ResumeMonitor()
            eventProcessorBlock.Set()
        End Sub

        ''' <summary>
        ''' Handles Created, Changed and Deleted. The path is read from the private field when it
        ''' was found, otherwise from the event args. Exceptions are logged so that the watcher
        ''' thread is not affected.
        ''' </summary>
        Private Shared Sub OnChangeDetected(ByVal source As Object, ByVal e As FileSystemEventArgs)
            Try
                If fullPathField Is Nothing Then
                    OnChangeDetected(New FileSystemEvent(e))
                Else
                    OnChangeDetected(New FileSystemEvent(e.ChangeType, CStr(fullPathField.GetValue(e))))
                End If
            Catch ex As Exception
                ErrorHandler.LogError(ex)
            End Try
        End Sub

        ''' <summary>
        ''' A rename carries both paths; the private fields are used only when both of them were
        ''' found.
        ''' </summary>
        Private Shared Sub OnRenameDetected(ByVal source As Object, ByVal e As RenamedEventArgs)
            Try
                If fullPathField Is Nothing OrElse oldFullPathField Is Nothing Then
                    OnChangeDetected(New FileSystemEvent(e))
                Else
                    OnChangeDetected(New FileSystemEvent(WatcherChangeTypes.Renamed, CStr(oldFullPathField.GetValue(e)), CStr(fullPathField.GetValue(e))))
                End If
            Catch ex As Exception
                ErrorHandler.LogError(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Common entry point for every watcher event, running on the watcher's thread. It drops
        ''' events when monitoring is disabled or when the path lies under an excluded folder, then
        ''' queues the event and starts a worker if none is active.
        ''' </summary>
        Private Shared Sub OnChangeDetected(ByVal e As FileSystemEvent)
            If Not Library.Settings.FolderMonitor.MonitoringEnabled Then Exit Sub
            ' The exclude folders are checked before the queue lock is taken, so excluded paths
            ' never reach pendingEvents.
            For i As Integer = Library.Settings.FolderMonitor.MonitoredExcludeFolders.Count - 1 To 0 Step -1
                If Library.Settings.FolderMonitor.MonitoredExcludeFolders(i).IsParentOf(e.Url) Then
                    Exit Sub
                End If
            Next

            ' Adding the event and testing isThreadActive happen under the same lock the worker
            ' uses when it decides to exit. An event added here is therefore either taken by the
            ' running worker or starts a new one; it is never left in the queue with no worker.
            SyncLock pendingEvents
                pendingEvents.Add(e)
                ' Only the first event that arrives while no worker is running starts a task.
                ' Later events just join the queue.
                If Not isThreadActive AndAlso Not isDisposing Then
                    isThreadActive = True
                    Try
                        ' Worker loop. Each pass waits, takes the whole queue as one batch,
                        ' expands folder events into file events, then applies file changes and
                        ' raises events. It ends when the queue is found empty or Close has been
                        ' called.
                        Task.Factory.StartNew(Sub()
                                                  While True
                                                      Try
                                                          ' The 500 ms pause lets related events pile up into
                                                          ' one batch. For example, a burst of Created and
                                                          ' Changed events for one copy is usually handled
                                                          ' together.
                                                          Thread.Sleep(500)
                                                          ' Blocks here while SuspendMonitor is in effect.
                                                          eventProcessorBlock.WaitOne()
                                                          Dim pndEvents As List(Of FileSystemEvent)
                                                          SyncLock pendingEvents
                                                              ' Exiting and clearing isThreadActive under the lock
                                                              ' means the next OnChangeDetected call will start a
                                                              ' fresh worker.
                                                              If isDisposing OrElse pendingEvents.Count = 0 Then
                                                                  isThreadActive = False
                                                                  Exit While
                                                              End If
                                                              ' The batch is copied and the queue emptied, so
                                                              ' events that arrive while the batch is processed
                                                              ' wait for the next pass.
                                                              pndEvents = New List(Of FileSystemEvent)(pendingEvents)
                                                              pendingEvents.Clear()
                                                          End SyncLock

                                                          Dim eventsToProcess As New List(Of FileSystemEvent)
                                                          Dim raiseEventAdded As New List(Of FolderLocation)
                                                          Dim raiseEventRemoved As New List(Of FolderLocation)
                                                          ' First pass: keeps media and playlist events, turns
                                                          ' renames to an audio name into creations, and
                                                          ' expands folder events into per-file events,
                                                          ' collecting folder additions and removals along the
                                                          ' way.
                                                          For i As Integer = 0 To pndEvents.Count - 1
                                                              Dim fsEvent As FileSystemEvent = pndEvents(i)
                                                              Dim url As Url = fsEvent.Url
                                                              ' The recycle bin folder sits at the root of the
                                                              ' event's drive, for example "D:\$RECYCLE.BIN".
                                                              ' Events inside it, and temporary files, are
                                                              ' ignored.
                                                              Dim recycleBinFolder As New FolderLocation(url.RootFolderPath & "$RECYCLE.BIN")
                                                              If FileLocation.IsTempUrl(url) OrElse recycleBinFolder.IsParentOf(url) Then Continue For

                                                              ' And binds tighter than Or, so this tests for an
                                                              ' audio file, or a video file when video is
                                                              ' included, or a playlist file.
                                                              If File.IsAudioFile(url) OrElse Library.Settings.FolderMonitor.IncludeVideoFiles AndAlso File.IsVideoFile(url) OrElse File.IsPlaylistFile(url) Then
                                                                  ' Changed events are kept only for audio files; for
                                                                  ' video and playlist files only Created, Deleted and
                                                                  ' Renamed pass.
                                                                  If Not fsEvent.ChangeType = System.IO.WatcherChangeTypes.Changed OrElse File.IsAudioFile(url) Then eventsToProcess.Add(fsEvent)
                                                              ElseIf fsEvent.ChangeType = System.IO.WatcherChangeTypes.Renamed AndAlso Not File.IsAudioFile(url) AndAlso File.IsAudioFile(fsEvent.ToUrl) Then
                                                                  fsEvent.ChangeType = WatcherChangeTypes.Created
                                                                  fsEvent.Url = fsEvent.ToUrl
                                                                  eventsToProcess.Add(fsEvent)
                                                              Else
                                                                  ' The remaining events are treated as folder events.
                                                                  ' Only Created, Deleted and Renamed are handled;
                                                                  ' anything else is dropped.
                                                                  Select Case fsEvent.ChangeType
                                                                      ' A new folder is scanned recursively on disk, and
                                                                      ' each media or playlist file in it becomes a
                                                                      ' Created event. If the path is not a directory, or
                                                                      ' the scan throws, nothing is added.
                                                                      Case System.IO.WatcherChangeTypes.Created
                                                                          Try
                                                                              If Win32.NativeIO.Directory.Exists(CType(url, FolderLocation)) Then
                                                                                  For Each fileUrl In Win32.NativeIO.Directory.EnumerateUrls(CType(url, FolderLocation), "*.*", Win32.DirectorySearchOption.AllDirectories, False)
                                                                                      If File.IsAudioFile(fileUrl) OrElse Library.Settings.FolderMonitor.IncludeVideoFiles AndAlso File.IsVideoFile(fileUrl) OrElse File.IsPlaylistFile(fileUrl) Then eventsToProcess.Add(New FileSystemEvent(WatcherChangeTypes.Created, fileUrl))
                                                                                  Next
                                                                                  raiseEventAdded.Add(New FolderLocation(url))
                                                                              End If
                                                                          Catch
                                                                          End Try
                                                                      ' A deleted folder can no longer be read on disk, so
                                                                      ' its contents come from the file cache. Each cached
                                                                      ' file under it becomes a Deleted event, and the
                                                                      ' folder is reported as removed. A deleted non-media
                                                                      ' file also takes this path and simply matches no
                                                                      ' cached files.
                                                                      Case System.IO.WatcherChangeTypes.Deleted
                                                                          Dim folder As New FolderLocation(url)
                                                                          Dim files As List(Of MediaFile) = FileManager.GetCachedFiles(folder)
                                                                          For Each file In files
                                                                              eventsToProcess.Add(New FileSystemEvent(WatcherChangeTypes.Deleted, file.Url))
                                                                          Next
                                                                          raiseEventRemoved.Add(folder)
                                                                      ' A folder rename is handled only if the new path is
                                                                      ' a directory. Each cached file under the old folder
                                                                      ' gets a Renamed event to a URL under the new
                                                                      ' folder, and the old folder is reported as removed.
                                                                      Case System.IO.WatcherChangeTypes.Renamed
                                                                          If Win32.NativeIO.Directory.Exists(CType(fsEvent.ToUrl, FolderLocation)) Then
                                                                              Dim oldFolderPath As New FolderLocation(url)
                                                                              Dim newFolderPath As New FolderLocation(fsEvent.ToUrl)
                                                                              Dim files As List(Of MediaFile) = FileManager.GetCachedFiles(oldFolderPath)
                                                                              For Each file In files
                                                                                  ' The new URL joins newFolderPath with the string
                                                                                  ' that file.Url(oldFolderPath) yields for each
                                                                                  ' cached file.
                                                                                  eventsToProcess.Add(New FileSystemEvent(WatcherChangeTypes.Renamed, file.Url, FileLocation.BuildUrl(newFolderPath, CStr(file.Url(oldFolderPath)))))
                                                                              Next
                                                                              raiseEventRemoved.Add(oldFolderPath)
                                                                          End If
                                                                  End Select
                                                              End If
                                                          Next

                                                          ' Folder changes are reported before the file
                                                          ' changes of the same batch.
                                                          If raiseEventAdded.Count > 0 OrElse raiseEventRemoved.Count > 0 Then RaiseEvent FolderChangesDetected(raiseEventAdded, raiseEventRemoved)

                                                          ' A further one-second wait before file events are
                                                          ' applied. Events that arrive during this wait go
                                                          ' into the next batch.
                                                          Thread.Sleep(1000)

                                                          Dim addedFiles As New List(Of MediaFile)
                                                          Dim changedFiles As New List(Of MediaFile)
                                                          Dim deletedFiles As New List(Of Url)
                                                          Dim renamedFiles As New List(Of KeyValuePair(Of Url, Url))
                                                          Dim playlistDeleted As Boolean = False

                                                          ' Looks at files added earlier in this batch first,
                                                          ' newest first, and then at the file cache, so a
                                                          ' rename or change that follows a creation in one
                                                          ' batch finds the new object.
                                                          Dim getFile = New GetFileDelegate(
                                                              Function(ByVal url As Url) As MediaFile
                                                                  For i As Integer = addedFiles.Count - 1 To 0 Step -1
                                                                      If addedFiles(i).Url = url Then Return addedFiles(i)
                                                                  Next
                                                                  Dim file As MediaFile = Nothing
                                                                  If FileManager.TryGetFile(url, file) Then Return file
                                                                  Return Nothing
                                                              End Function
                                                          )

                                                          Dim isPlaylistChange As Boolean
                                                          ' Second pass: applies each file event. A failure on
                                                          ' one event is logged with its type and URL, and the
                                                          ' loop goes on with the next event.
                                                          For Each pndEvent As FileSystemEvent In eventsToProcess
                                                              Dim url As Url = pndEvent.Url
                                                              Try
                                                                  ' A file counts as a playlist only when it is not
                                                                  ' also an audio file.
                                                                  isPlaylistChange = Not File.IsAudioFile(url) AndAlso File.IsPlaylistFile(url)
                                                                  Select Case pndEvent.ChangeType
                                                                      ' A created playlist under the playlists root sets
                                                                      ' the playlist flag. A created media file is
                                                                      ' imported unless it was already added in this batch
                                                                      ' or is already in the library.
                                                                      Case System.IO.WatcherChangeTypes.Created
                                                                          If isPlaylistChange Then
                                                                              If Library.Playlists.RootFolderPath.IsParentOf(url) Then playlistDeleted = True
                                                                          Else
                                                                              Dim alreadyAdded As Boolean = False
                                                                              For i As Integer = addedFiles.Count - 1 To 0 Step -1
                                                                                  If addedFiles(i).Url = url Then
                                                                                      alreadyAdded = True
                                                                                      Exit For
                                                                                  End If
                                                                              Next
                                                                              If Not alreadyAdded AndAlso Not Library.IsInLibrary(url) Then
                                                                                  ' Sizes are compared in whole KiB, rounded down. For
                                                                                  ' example, with a limit of 100, a 99,999-byte file
                                                                                  ' gives 97 and is skipped. Files ending in ".asx"
                                                                                  ' are never skipped for size.
                                                                                  If Library.Settings.FolderMonitor.IgnoreSmallFiles AndAlso Not url.Location.EndsWith(".asx", StringComparison.OrdinalIgnoreCase) AndAlso StorageManager.GetFileInfo(url).Length \ 1024 < Library.Settings.FolderMonitor.IgnoreSmallFileSize Then Continue For

                                                                                  ' Waits until the file can be opened for reading.
                                                                                  ' There are up to eleven attempts one second apart;
                                                                                  ' the eleventh failure rethrows and the event is
                                                                                  ' logged. A file that vanishes throws
                                                                                  ' FileNotFoundException right away.
                                                                                  Dim retryCount As Integer = 0
                                                                                  Do
                                                                                      If Not Win32.NativeIO.File.Exists(url) Then Throw New FileNotFoundException
                                                                                      Try
                                                                                          Using stream = Win32.NativeIO.File.OpenReadStream(url, FileShare.Read, FileOptions.SequentialScan, False)
                                                                                          End Using
                                                                                          Exit Do
                                                                                      Catch
                                                                                          If retryCount = 10 Then Throw
                                                                                      End Try
                                                                                      retryCount += 1

                                                                                      Thread.Sleep(1000)
                                                                                  Loop

                                                                                  ' A file already known through getFile is
                                                                                  ' synchronised again; otherwise a new MediaFile is
                                                                                  ' created from the URL. Either way it joins
                                                                                  ' addedFiles for AddNewFiles.
                                                                                  Dim file As MediaFile = getFile(url)
                                                                                  If file IsNot Nothing Then
                                                                                      FileManager.Synchronise(file, True)
                                                                                  Else
                                                                                      file = New MediaFile(url)
                                                                                  End If
                                                                                  addedFiles.Add(file)
                                                                              End If
                                                                          End If
                                                                      ' A change counts only for a known file that still
                                                                      ' exists and whose modification time on disk is
                                                                      ' newer than the stored one. Such a file is
                                                                      ' rescanned and listed as changed.
                                                                      Case System.IO.WatcherChangeTypes.Changed
                                                                          Dim file As MediaFile = getFile(url)
                                                                          If file IsNot Nothing Then
                                                                              Dim fileInfo As FileInfo = Win32.NativeIO.File.GetFileInformation(url)
                                                                              If fileInfo.Exists AndAlso file.DateModified < fileInfo.DateModified Then
                                                                                  changedFiles.Add(file)
                                                                                  FileManager.RescanFile(file)
                                                                              End If
                                                                          End If
                                                                      ' A deleted playlist sets the flag only if it is a
                                                                      ' known playlist. A deleted media file cancels any
                                                                      ' creation of the same URL earlier in this batch,
                                                                      ' and the URL is checked again later.
                                                                      Case System.IO.WatcherChangeTypes.Deleted
                                                                          If isPlaylistChange Then
                                                                              If Library.Playlists.GetPlaylist(url) IsNot Nothing Then playlistDeleted = True
                                                                          Else
                                                                              For i As Integer = addedFiles.Count - 1 To 0 Step -1
                                                                                  If addedFiles(i).Url = url Then addedFiles.RemoveAt(i)
                                                                              Next
                                                                              deletedFiles.Add(url)
                                                                          End If
                                                                      ' A renamed playlist under the playlists root sets
                                                                      ' the flag. For media files, pending additions move
                                                                      ' to the new URL, and the cache entry is replaced
                                                                      ' only when the new URL is not already cached.
                                                                      Case System.IO.WatcherChangeTypes.Renamed
                                                                          If isPlaylistChange Then
                                                                              If Library.Playlists.RootFolderPath.IsParentOf(url) Then playlistDeleted = True
                                                                          Else
                                                                              For i As Integer = addedFiles.Count - 1 To 0 Step -1
                                                                                  If addedFiles(i).Url = url Then addedFiles(i).Url = pndEvent.ToUrl
                                                                              Next
                                                                              If Not FileManager.IsCached(pndEvent.ToUrl) Then
                                                                                  Dim changedFile As MediaFile = FileManager.ReplaceInCache(url, pndEvent.ToUrl)
                                                                                  If changedFile IsNot Nothing Then changedFiles.Add(changedFile)
                                                                                  ' Only renames that replaced a cache entry are
                                                                                  ' passed on to the playlists, as old/new URL pairs.
                                                                                  renamedFiles.Add(New KeyValuePair(Of Url, Url)(url, pndEvent.ToUrl))
                                                                              End If
                                                                          End If
                                                                  End Select
                                                              Catch ex As Exception
                                                                  ErrorHandler.LogMessage("folder monitor " & pndEvent.ChangeType.ToString & ": " & url & ": " & ex.Message)
                                                              End Try
                                                          Next

                                                          Dim episodesChanged As Boolean = False
                                                          ' AddNewFiles may replace entries of addedFiles with
                                                          ' the objects it moves, and it sets episodesChanged
                                                          ' when files are linked to subscriptions.
                                                          If addedFiles.Count > 0 Then AddNewFiles(addedFiles, episodesChanged)

                                                          ' Playlists are updated with the renames after the
                                                          ' additions have been applied.
                                                          If renamedFiles.Count > 0 Then Library.Playlists.RenameFiles(renamedFiles)

                                                          Dim deletedMediaFiles As New List(Of MediaFile)
                                                          ' A deleted URL becomes a removal only if the file
                                                          ' is still missing now and is in the cache, so a
                                                          ' file that was deleted and then recreated before
                                                          ' this point is kept.
                                                          For i As Integer = 0 To deletedFiles.Count - 1
                                                              Dim deletedFile As MediaFile
                                                              If Not Win32.NativeIO.File.Exists(deletedFiles(i)) AndAlso FileManager.TryGetFile(deletedFiles(i), deletedFile) Then deletedMediaFiles.Add(deletedFile)
                                                          Next

                                                          If deletedMediaFiles.Count > 0 Then
                                                              For Each deletedFile As MediaFile In deletedMediaFiles
                                                                  ' Podcast episodes are deleted through FileHelper,
                                                                  ' which also sets the episodes flag. Other files
                                                                  ' only lose their library link. Each removal is
                                                                  ' logged.
                                                                  If Not TypeOf deletedFile Is PodcastEpisode Then
                                                                      FileManager.RemoveLink(deletedFile)
                                                                  Else
                                                                      episodesChanged = True
                                                                      FileHelper.DeleteFile(deletedFile, False, True)
                                                                  End If
                                                                  ErrorHandler.LogMessage("continuous monitor:: dead file link removed: " & deletedFile.Url)
                                                              Next
                                                          End If

                                                          ' The stats and cache are marked dirty only for
                                                          ' batches that have changes but no additions or
                                                          ' removals.
                                                          If changedFiles.Count > 0 AndAlso addedFiles.Count = 0 AndAlso deletedMediaFiles.Count = 0 Then
                                                              Library.Stats.IsDirty = True
                                                              FileManager.SetCacheDirty(True)
                                                          End If

                                                          ' One FileChangesDetected per batch, raised only
                                                          ' when something was added, changed, removed, or the
                                                          ' playlist flag was set.
                                                          If addedFiles.Count > 0 OrElse changedFiles.Count > 0 OrElse deletedMediaFiles.Count > 0 OrElse playlistDeleted Then RaiseEvent FileChangesDetected(addedFiles, changedFiles, deletedMediaFiles, episodesChanged, playlistDeleted)
                                                      Catch ex As Exception
                                                          ErrorHandler.LogError(ex)
                                                      End Try
                                                  End While
                                              End Sub)
                    Catch
                        ' If the task cannot be started, the flag is reset so that the next event
                        ' tries again. The event just queued stays in pendingEvents.
                        isThreadActive = False
                    End Try
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Applies the import rules to new files in order: artwork lookup, duplicate detection,
        ''' subscription linking, then the target chosen in the settings. Entries in files are
        ''' replaced in place by the returned objects, and renames from any step are committed in
        ''' Finally, even after an exception or an unknown target.
        ''' </summary>
        Public Shared Sub AddNewFiles(ByVal files As List(Of MediaFile), ByRef episodesChanged As Boolean)
            ' Artwork is linked before any move, using the files' current locations.
            AlbumArtworkManager.FindAndLinkArtworkNewFilesOnly(files)

            ' Collects old/new URL pairs from MoveToLibrary calls; they are committed only once,
            ' in Finally.
            Dim renamedFiles As New List(Of KeyValuePair(Of Url, Url))
            Try
                If Library.Settings.FolderMonitor.DetectDuplicates Then
                    ' The result is read as a flag array parallel to files, so index i marks
                    ' files(i). Duplicates are flagged and sent to the Inbox, and the later steps
                    ' skip them.
                    Dim duplicates() As Boolean = Library.GetDuplicates(files.ToArray)
                    If duplicates IsNot Nothing Then
                        For i As Integer = 0 To files.Count - 1
                            If duplicates(i) Then
                                Dim file As MediaFile = files(i)
                                file.IsDuplicate = True
                                files(i) = FileManager.MoveToLibrary(MediaCategory.Inbox, file, renamedFiles, False, Nothing)
                            End If
                        Next
                    End If
                End If

                ' The watched subscription paths are the subscriptions root plus any subscription
                ' save folder that is set and lies outside that root. Folders inside the root are
                ' already covered by it.
                Dim subscriptionPaths As New List(Of FolderLocation)
                Dim subscriptions As List(Of Subscription) = SubscriptionManager.GetSubscriptions
                If subscriptions.Count > 0 Then
                    subscriptionPaths.Add(Library.Settings.Subscriptions.RootFolderPath)
                    For Each subscription As Subscription In subscriptions
                        If Not subscription.SaveToFolder.IsEmpty AndAlso Not subscription.SaveToFolder.IsChildOf(Library.Settings.Subscriptions.RootFolderPath) Then subscriptionPaths.Add(subscription.SaveToFolder)
                    Next

                    Dim paths() As FolderLocation = subscriptionPaths.ToArray
                    For i As Integer = 0 To files.Count - 1
                        Dim file As MediaFile = files(i)
                        ' Each file that is in no library and is not a duplicate is linked to a
                        ' subscription at the first matching path, which also sets
                        ' episodesChanged. Linked files are then in a library and are skipped by
                        ' the target step.
                        If Not file.IsInAnyLibrary AndAlso Not file.IsDuplicate Then
                            For pathIndex As Integer = 0 To paths.Length - 1
                                If paths(pathIndex).IsParentOf(file.Url) Then
                                    episodesChanged = True
                                    files(i) = SubscriptionManager.LinkFile(file, Nothing, False)
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                End If

                ' Library moves each remaining file into the AudioBook, Video or Music category;
                ' Inbox moves them to the inbox; NowPlaying only updates the cache; any other
                ' value returns with only the renames committed.
                Select Case Library.Settings.FolderMonitor.NewFileTarget
                    Case FileMonitorTarget.Library
                        ' Files are copied into the media folder only when the library is kept
                        ' organised and copying source files is turned on.
                        Dim copyToMediaFolder As Boolean = Library.KeepOrganised AndAlso Library.Settings.CopySourceFiles
                        For i As Integer = 0 To files.Count - 1
                            Dim newFile As MediaFile = files(i)
                            Try
                                If Not newFile.IsInAnyLibrary AndAlso Not newFile.IsDuplicate Then
                                    ' Auto sweep moves the file on disk before it is added to the
                                    ' library. A failure is logged and rethrown, which stops this
                                    ' loop, but renames collected so far are still committed in
                                    ' Finally.
                                    If Library.Settings.FolderMonitor.AutoSweep Then
                                        Try
                                            MoveAutoSweepFile(newFile)
                                        Catch ex As ThreadAbortException
                                        Catch
                                            ErrorHandler.LogMessage("auto sweep failed")
                                            Throw
                                        End Try
                                    End If
                                    ' Audiobook takes precedence over video, and everything else
                                    ' is music. Only music files get their sort mapping updated,
                                    ' using the object as it was before the move.
                                    If File.IsAudioBookFile(newFile) Then
                                        files(i) = FileManager.MoveToLibrary(MediaCategory.AudioBook, newFile, renamedFiles, copyToMediaFolder, Nothing)
                                    ElseIf File.IsVideoFile(newFile.Url) Then
                                        files(i) = FileManager.MoveToLibrary(MediaCategory.Video, newFile, renamedFiles, copyToMediaFolder, Nothing)
                                    Else
                                        files(i) = FileManager.MoveToLibrary(MediaCategory.Music, newFile, renamedFiles, copyToMediaFolder, Nothing)
                                        MediaFileComparer.UpdateSortMapping(newFile, False, Nothing)
                                    End If
                                End If
                            Catch ex As ThreadAbortException
                            Catch
                                ' Other exceptions are logged with the file URL and rethrown, so
                                ' the files after this one are not processed.
                                ErrorHandler.LogMessage(newFile.Url & ": move to library failed")
                                Throw
                            End Try
                        Next
                        ' ReplayGain tags are applied to the whole list, including files that were
                        ' skipped, and the organised folders are tidied afterwards.
                        If MusicBee.Settings.TaggingSettings.MetaData.AutoSaveReplayGainTags Then File.ReplayGain.ApplyReplayGain(files, Nothing, False)
                        FileManager.CleanUpOrganisedFolders()
                    Case FileMonitorTarget.Inbox
                        For i As Integer = 0 To files.Count - 1
                            Dim file As MediaFile = files(i)
                            If Not file.IsInAnyLibrary AndAlso Not file.IsDuplicate Then
                                If Library.Settings.FolderMonitor.AutoSweep Then MoveAutoSweepFile(file)
                                files(i) = FileManager.MoveToLibrary(MediaCategory.Inbox, file, renamedFiles, False, Nothing)
                            End If
                        Next
                    ' NowPlaying leaves files where they are and only puts them into the cache.
                    Case FileMonitorTarget.NowPlaying
                        FileManager.UpdateCache(files)
                    Case Else
                        Exit Sub
                End Select
            Finally
                FileManager.CommitRenamedFiles(renamedFiles)
            End Try
        End Sub

        ''' <summary>
        ''' Moves a new file to the path built by the auto-sweep naming rules. It does nothing when
        ''' there are no rules, and it does not move a file whose destination is its current URL.
        ''' </summary>
        Private Shared Sub MoveAutoSweepFile(ByVal sweepFile As MediaFile)
            ' The last rule's text decides the file name. If it ends with "\" or ".", it names
            ' only a folder, so the original file name is kept.
            If Library.Settings.FolderMonitor.AutoSweepFileNaming.Rules.Length > 0 Then
                Dim destinationUrl As Url = Library.Settings.FolderMonitor.AutoSweepFileNaming.GetFormatedUrl(sweepFile, Nothing)
                Dim destinationFolder As String = Library.Settings.FolderMonitor.AutoSweepFileNaming.Rules(Library.Settings.FolderMonitor.AutoSweepFileNaming.Rules.Length - 1).Text
                If Not String.IsNullOrEmpty(destinationFolder) AndAlso (destinationFolder.EndsWith("\") OrElse destinationFolder.EndsWith(".")) Then destinationUrl.Filename = sweepFile.Url.Filename
                ' When new files go to an organised library, the organisation template decides the
                ' final URL, with the swept URL as its starting point. Here a video counts as a
                ' video only if it is not also an audio file.
                If Library.Settings.FolderMonitor.NewFileTarget = FileMonitorTarget.Library AndAlso Library.KeepOrganised Then
                    Dim category As MediaCategory
                    Dim organisedUrl As Url
                    If True = File.IsAudioBookFile(sweepFile) Then
                        category = MediaCategory.AudioBook
                    ElseIf True = (File.IsVideoFile(sweepFile) AndAlso Not File.IsAudioFile(sweepFile.Url)) Then
                        category = MediaCategory.Video
                    Else
                        category = MediaCategory.Music
                    End If
                    organisedUrl = Library.Organisation.GetFormatedUrl(sweepFile, destinationUrl, category, False)
                    If organisedUrl <> sweepFile.Url Then destinationUrl = organisedUrl
                End If
                ' The file is taken out of the cache before the move, and the destination goes
                ' through FileHelper.GetUniqueUrl first.
                If destinationUrl <> sweepFile.Url Then
                    FileManager.RemoveFromCache(sweepFile)
                    StorageManager.MoveFile(sweepFile, FileHelper.GetUniqueUrl(destinationUrl))
                End If
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Data holder for one shell library: display name, parsing URL, icon and member folders.
    ''' FolderPaths is filled in after construction. For the library container the Url is Url.Empty
    ''' and the list stays empty.
    ''' </summary>
    Private Class ShellLibraryFolder
        Public ReadOnly Name As String
        ''' <summary>
        ''' Not ReadOnly, unlike the other fields, so it can be reassigned after construction.
        ''' </summary>
        Public Url As Url
        Public ReadOnly IconImage As Bitmap
        ''' <summary>
        ''' Filled by GetLibraries with the member folders, without case-insensitive duplicates, in
        ''' the order of the default FolderLocationComparer.
        ''' </summary>
        Public ReadOnly FolderPaths As New List(Of FolderLocation)

        Public Sub New(ByVal name As String, ByVal url As Url, ByVal iconImage As Bitmap)
            Me.Name = name
            Me.Url = url
            Me.IconImage = iconImage
        End Sub
    End Class

    <Security.SuppressUnmanagedCodeSecurity()> _
    Partial Private Class ShellLibraryFolders
        ''' <summary>
        ''' SIGDN values choose which form of an item's name the shell returns: plain display text,
        ''' file-system path or desktop parsing name. The SHCONTF values are the enumeration flags
        ''' for folders and non-folders. Both sets are standard shell constants.
        ''' </summary>
        Private Const SIGDN_NORMALDISPLAY As UInteger = 0UI
        Private Const SIGDN_FILESYSPATH As UInteger = &H80058000UI
        Private Const SIGDN_DESKTOPABSOLUTEPARSING As UInteger = &H80028000UI
        ''' <summary>
        ''' Enumeration is asked for folders and non-folders together (32 Or 64), so no member of a
        ''' library is missed.
        ''' </summary>
        Private Const SHCONTF_FOLDERS As UShort = 32
        Private Const SHCONTF_NONFOLDERS As UShort = 64

        ''' <summary>
        ''' Matches the native SIZE layout of two 32-bit integers; GetImage takes it by value.
        ''' </summary>
        Private Structure SIZESTRUCT
            Public cx As Integer
            Public cy As Integer
            Public Sub New(ByVal width As Integer, ByVal height As Integer)
                cx = width : cy = height
            End Sub
        End Structure

        ''' <summary>
        ''' Field order and types form the native known-folder definition layout. Reordering or
        ''' resizing a field would change how it is marshalled.
        ''' </summary>
        Private Structure NativeFolderDefinition
            Public category As Integer
            Public name As IntPtr
            Public description As IntPtr
            Public parentId As Guid
            Public relativePath As IntPtr
            Public parsingName As IntPtr
            Public tooltip As IntPtr
            Public localizedName As IntPtr
            Public icon As IntPtr
            Public security As IntPtr
            Public attributes As UInt32
            Public definitionOptions As Integer
            Public folderTypeId As Guid
        End Structure

        ''' <summary>
        ''' In every ComImport interface here, the method order must match the native vtable. Calls
        ''' dispatch by slot, so reordering, removing or inserting a method calls the wrong
        ''' function. PreserveSig methods return the HRESULT instead of throwing.
        ''' </summary>
        <ComImport(), Guid("000214F2-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
        Private Interface IEnumIDList
            <PreserveSig()> _
            Function [Next](ByVal celt As UInt32, ByRef rgelt As IntPtr, ByRef pceltFetched As UInt32) As UInt32

            <PreserveSig()> _
            Function Skip(<[In]()> ByVal celt As UInt32) As UInt32

            <PreserveSig()> _
            Function Reset() As UInt32

            <PreserveSig()> _
            Function Clone(<MarshalAs(UnmanagedType.Interface)> ByRef ppenum As IEnumIDList) As UInt32
        End Interface

        ''' <summary>
        ''' Only GetShellItem is called, on the Libraries known folder; the other members exist to
        ''' keep the vtable slots in place.
        ''' </summary>
        <ComImport(), Guid("3AA7AF7E-9B36-420c-A8E3-F77D4674A488"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
        Private Interface IKnownFolderNative
            Function GetId() As Guid
            Function GetCategory() As Integer
            Sub GetShellItem(<[In]()> ByVal i As Integer, ByRef interfaceGuid As Guid, <Out(), MarshalAs(UnmanagedType.Interface)> ByRef shellItem As IShellItem2)
            Function GetPath(<[In]()> ByVal [option] As Integer) As <MarshalAs(UnmanagedType.LPWStr)> String
            Sub SetPath(<[In]()> ByVal i As Integer, <[In]()> ByVal path As String)
            Sub GetIDList(<[In]()> ByVal i As Integer, <Out()> ByRef itemIdentifierListPointer As IntPtr)
            Function GetFolderType() As Guid
            Function GetRedirectionCapabilities() As Integer
            Sub GetFolderDefinition(<Out(), MarshalAs(UnmanagedType.Struct)> ByRef definition As NativeFolderDefinition)
        End Interface

        ''' <summary>
        ''' The shell's known folder manager (a Windows COM class).
        ''' </summary>
        <ComImport(), Guid("4df0c730-df9d-4ae3-9153-aa6b82e9795a")> _
        Private Class KnownFolderManagerClass
        End Class

        ''' <summary>
        ''' Only GetFolder is used, and it is declared with PreserveSig so that a missing folder
        ''' gives a nonzero result instead of an exception.
        ''' </summary>
        <ComImport(), Guid("8BE2D872-86AA-4d47-B776-32CCA40C7018"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
        Private Interface IKnownFolderManager
            Sub FolderIdFromCsidl(ByVal csidl As Integer, <Out()> ByRef knownFolderID As Guid)
            Sub FolderIdToCsidl(<[In](), MarshalAs(UnmanagedType.LPStruct)> ByVal id As Guid, <Out()> ByRef csidl As Integer)
            Sub GetFolderIds(<Out()> ByRef folders As IntPtr, <Out()> ByRef count As UInteger)
            ''' <summary>
            ''' Only this method and FindFolderFromIDList carry PreserveSig; the other declared
            ''' members throw on a failure HRESULT.
            ''' </summary>
            <PreserveSig()> Function GetFolder(<[In](), MarshalAs(UnmanagedType.LPStruct)> ByVal id As Guid, <Out(), MarshalAs(UnmanagedType.Interface)> ByRef knownFolder As IKnownFolderNative) As UInt32
            Sub GetFolderByName(ByVal canonicalName As String, <Out(), MarshalAs(UnmanagedType.Interface)> ByRef knownFolder As IKnownFolderNative)
            Sub RegisterFolder(<[In](), MarshalAs(UnmanagedType.LPStruct)> ByVal knownFolderGuid As Guid, <[In]()> ByRef knownFolderDefinition As NativeFolderDefinition)
            Sub UnregisterFolder(<[In](), MarshalAs(UnmanagedType.LPStruct)> ByVal knownFolderGuid As Guid)
            Sub FindFolderFromPath(<[In](), MarshalAs(UnmanagedType.LPWStr)> ByVal path As String, <[In]()> ByVal mode As Integer, <Out(), MarshalAs(UnmanagedType.Interface)> ByRef knownFolder As IKnownFolderNative)
            <PreserveSig()> Function FindFolderFromIDList(ByVal pidl As IntPtr, <Out(), MarshalAs(UnmanagedType.Interface)> ByRef knownFolder As IKnownFolderNative) As UInt32
            Sub Redirect()
        End Interface


        ''' <summary>
        ''' The shell folder used to enumerate children. EnumObjects and BindToObject return
        ''' HRESULTs, while the other members throw on failure.
        ''' </summary>
        <ComImport(), Guid("000214E6-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), ComConversionLoss()> _
        Private Interface IShellFolder
            Sub ParseDisplayName(ByVal hwnd As IntPtr, <[In](), MarshalAs(UnmanagedType.Interface)> ByVal pbc As System.Runtime.InteropServices.ComTypes.IBindCtx, <[In](), MarshalAs(UnmanagedType.LPWStr)> ByVal pszDisplayName As String, <[In](), Out()> ByRef pchEaten As UInt32, ByRef ppidl As IntPtr, <[In](), Out()> ByRef pdwAttributes As UInt32)

            <PreserveSig()> _
            Function EnumObjects(<[In]()> ByVal hwnd As IntPtr, <[In]()> ByVal grfFlags As UShort, <MarshalAs(UnmanagedType.Interface)> ByRef ppenumIDList As IEnumIDList) As UInt32

            <PreserveSig()> _
            Function BindToObject(<[In]()> ByVal pidl As IntPtr, ByVal pbc As IntPtr, <[In]()> ByRef riid As Guid, <MarshalAs(UnmanagedType.Interface), Out()> ByRef ppv As IShellFolder) As UInt32

            Sub BindToStorage(<[In]()> ByRef pidl As IntPtr, <[In](), MarshalAs(UnmanagedType.Interface)> ByVal pbc As System.Runtime.InteropServices.ComTypes.IBindCtx, <[In]()> ByRef riid As Guid, ByRef ppv As IntPtr)
            Sub CompareIDs(<[In]()> ByVal lParam As IntPtr, <[In]()> ByRef pidl1 As IntPtr, <[In]()> ByRef pidl2 As IntPtr)
            Sub CreateViewObject(<[In]()> ByVal hwndOwner As IntPtr, <[In]()> ByRef riid As Guid, ByRef ppv As IntPtr)
            Sub GetAttributesOf(<[In]()> ByVal cidl As UInt32, <[In]()> ByVal apidl As IntPtr, <[In](), Out()> ByRef rgfInOut As UInt32)
            Sub GetUIObjectOf(<[In]()> ByVal hwndOwner As IntPtr, <[In]()> ByVal cidl As UInt32, <[In]()> ByVal apidl As IntPtr, <[In]()> ByRef riid As Guid, <[In](), Out()> ByRef rgfReserved As UInt32, ByRef ppv As IntPtr)
            Sub GetDisplayNameOf(<[In]()> ByRef pidl As IntPtr, <[In]()> ByVal uFlags As UInt32, ByRef pName As IntPtr)
            Sub SetNameOf(<[In]()> ByVal hwnd As IntPtr, <[In]()> ByRef pidl As IntPtr, <[In](), MarshalAs(UnmanagedType.LPWStr)> ByVal pszName As String, <[In]()> ByVal uFlags As UInt32, <Out()> ByVal ppidlOut As IntPtr)
        End Interface

        ''' <summary>
        ''' BindToHandler and GetDisplayName return HRESULTs, and GetDisplayName hands back a
        ''' CoTaskMem string that the caller must free.
        ''' </summary>
        <ComImport(), Guid("43826D1E-E718-42EE-BC55-A1E261C37BFE"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
        Private Interface IShellItem
            <PreserveSig()> Function BindToHandler(<[In]()> ByVal pbc As IntPtr, <[In]()> ByRef bhid As Guid, <[In]()> ByRef riid As Guid, <MarshalAs(UnmanagedType.Interface), Out()> ByRef ppv As ShellLibraryFolders.IShellFolder) As UInt32
            Sub GetParent(<MarshalAs(UnmanagedType.Interface)> ByRef ppsi As ShellLibraryFolders.IShellItem)
            <PreserveSig()> Function GetDisplayName(<[In]()> ByVal sigdnName As UInteger, ByRef ppszName As IntPtr) As UInt32
            Sub GetAttributes(<[In]()> ByVal sfgaoMask As UInt32, ByRef psfgaoAttribs As UInt32)
            <PreserveSig()> Function Compare(<[In](), MarshalAs(UnmanagedType.Interface)> ByVal psi As ShellLibraryFolders.IShellItem, <[In]()> ByVal hint As UInt32, ByRef piOrder As Integer) As UInt32
        End Interface

        ''' <summary>
        ''' Extended shell item; GetLibraries casts its items to this type before asking for names.
        ''' </summary>
        <ComImport(), Guid("7E9FB0D3-919F-4307-AB2E-9B1860310C93"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
        Private Interface IShellItem2 : Inherits IShellItem
            <PreserveSig()> Function GetPropertyStore(<[In]()> ByVal flags As UInt32, <[In]()> ByRef riid As Guid, <MarshalAs(UnmanagedType.Interface), Out()> ByRef ppv As Win32.IPropertyStore) As Integer
            Sub GetPropertyStoreWithCreateObject(<[In]()> ByVal flags As UInt32, <[In](), MarshalAs(UnmanagedType.IUnknown)> ByVal punkCreateObject As Object, <[In]()> ByRef riid As Guid, ByRef ppv As IntPtr)
            Sub GetPropertyStoreForKeys(<[In]()> ByRef rgKeys As Win32.PropertyKey, <[In]()> ByVal cKeys As UInteger, <[In]()> ByVal flags As UInteger, <[In]()> ByRef riid As Guid, <MarshalAs(UnmanagedType.IUnknown), Out()> ByRef ppv As Win32.IPropertyStore)
            Sub GetPropertyDescriptionList(<[In]()> ByRef keyType As Win32.PropertyKey, <[In]()> ByRef riid As Guid, ByRef ppv As IntPtr)
            Sub Update(<[In](), MarshalAs(UnmanagedType.Interface)> ByVal pbc As System.Runtime.InteropServices.ComTypes.IBindCtx)
            Sub GetProperty(<[In]()> ByRef key As Win32.PropertyKey, ByRef ppropvar As Win32.PropVariant)
            Sub GetCLSID(<[In]()> ByRef key As Win32.PropertyKey, ByRef pclsid As Guid)
            Sub GetFileTime(<[In]()> ByRef key As Win32.PropertyKey, ByRef pft As System.Runtime.InteropServices.ComTypes.FILETIME)
            Sub GetInt32(<[In]()> ByRef key As Win32.PropertyKey, ByRef pi As Integer)
            <PreserveSig()> Function GetString(<[In]()> ByRef key As Win32.PropertyKey, <MarshalAs(UnmanagedType.LPWStr)> ByRef ppsz As String) As UInt32
            Sub GetUInt32(<[In]()> ByRef key As Win32.PropertyKey, ByRef pui As UInt32)
            Sub GetUInt64(<[In]()> ByRef key As Win32.PropertyKey, ByRef pull As UInt64)
            Sub GetBool(<[In]()> ByRef key As Win32.PropertyKey, ByRef pf As Integer)
        End Interface

        ''' <summary>
        ''' Obtained by casting a shell item. GetImage returns an HBITMAP of the requested size.
        ''' </summary>
        <ComImport(), Guid("bcc18b79-ba16-442f-80c4-8a59c30c463b"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
        Private Interface IShellItemImageFactory
            <PreserveSig()> Function GetImage(<[In](), MarshalAs(UnmanagedType.Struct)> ByVal size As SIZESTRUCT, <[In]()> ByVal flags As Integer, <Out()> ByRef phbm As IntPtr) As UInt32
        End Interface

        ''' <summary>
        ''' Orders libraries by name with String.Compare, which is culture-sensitive and
        ''' case-sensitive.
        ''' </summary>
        Private Class ShellLibraryComparer : Implements IComparer(Of ShellLibraryFolder)
            Public Function Compare(ByVal library1 As ShellLibraryFolder, ByVal library2 As ShellLibraryFolder) As Integer Implements IComparer(Of ShellLibraryFolder).Compare
                Return String.Compare(library1.Name, library2.Name)
            End Function
        End Class

        ''' <summary>
        ''' Declare Unicode marshals strings as UTF-16. Only SHCreateShellItem is called here; it
        ''' builds a shell item from a parent folder and a child id list and returns an HRESULT.
        ''' </summary>
        Private Declare Unicode Function SHCreateItemFromParsingName Lib "shell32.dll" (<MarshalAs(UnmanagedType.LPWStr)> ByVal path As String, ByVal pbc As IntPtr, ByRef riid As Guid, <MarshalAs(UnmanagedType.Interface)> ByRef shellItem As IShellItem2) As Int32
        Private Declare Unicode Function SHCreateShellItem Lib "shell32.dll" (ByVal pidlParent As IntPtr, <[In](), MarshalAs(UnmanagedType.Interface)> ByVal psfParent As IShellFolder, ByVal pidl As IntPtr, <MarshalAs(UnmanagedType.Interface)> ByRef ppsi As IShellItem) As Int32

        ''' <summary>
        ''' Ids used with GetFolder, GetShellItem and BindToHandler; they must match the native
        ''' values exactly.
        ''' </summary>
        Private Shared librariesGuid As New Guid("1b3ea5dc-b587-4786-b4ef-bd1dc332aeae")
        Private Shared iShellItem2Guid As New Guid("7e9fb0d3-919f-4307-ab2e-9b1860310c93")
        Private Shared iShellFolderGuid As New Guid("000214e6-0000-0000-c000-000000000046")
        Private Shared folderHandlerGuid As New Guid("3981e224-f559-11d3-8e3a-00c04f6837d5")

        ''' <summary>
        ''' Returns the shell libraries as the library container first, then each library sorted by
        ''' name with its member folders. It returns an empty list before Windows 7 or when any
        ''' setup step fails, and a partial list if a later step throws, because the outer Catch
        ''' keeps whatever was already collected.
        ''' </summary>
        Public Shared Function GetLibraries() As List(Of ShellLibraryFolder)
            Dim shellLibraries As New List(Of ShellLibraryFolder)
            ' Before Windows 7 there are no libraries, and the empty list is returned without
            ' touching COM.
            If MusicBee.Settings.EnvironmentSettings.OsVersion < WindowsVersion.Win7 Then Return shellLibraries

            Try
                ' Creating the COM class and casting it to the interface makes the runtime
                ' QueryInterface the object.
                Dim knownFolderManagerClass As IKnownFolderManager = New KnownFolderManagerClass
                Dim knownFolder As IKnownFolderNative = Nothing
                ' A nonzero HRESULT means the Libraries known folder is not available.
                Dim hresult As UInt32 = knownFolderManagerClass.GetFolder(librariesGuid, knownFolder)
                If hresult <> 0 Then Return shellLibraries

                Dim item As IShellItem2 = Nothing
                ' Index 0 is passed as the flags argument, and the item is requested as
                ' IShellItem2.
                knownFolder.GetShellItem(0, iShellItem2Guid, item)
                If item Is Nothing Then Return shellLibraries

                Dim folderHandler As IShellFolder = Nothing
                ' Binding the Libraries item to its folder handler gives an IShellFolder whose
                ' children are the individual libraries.
                hresult = item.BindToHandler(IntPtr.Zero, folderHandlerGuid, iShellFolderGuid, folderHandler)
                If hresult <> 0 Then Return shellLibraries

                Dim enumObjects As IEnumIDList = Nothing
                hresult = folderHandler.EnumObjects(IntPtr.Zero, SHCONTF_FOLDERS Or SHCONTF_NONFOLDERS, enumObjects)
                If hresult <> 0 Then Return shellLibraries

                Dim childPidl As IntPtr
                Dim fetched As UInt32
                ' Takes children one at a time. A nonzero HRESULT or zero fetched items ends the
                ' loop.
                While True
                    hresult = enumObjects.Next(1, childPidl, fetched)
                    If hresult <> 0 OrElse fetched < 1 Then Exit While

                    Dim shellItem As IShellItem
                    ' The child id list is freed right after the shell item is built from it, so
                    ' it is released whether or not creation succeeded.
                    Dim childCreated As Boolean = SHCreateShellItem(IntPtr.Zero, folderHandler, childPidl, shellItem) = 0
                    Runtime.InteropServices.Marshal.FreeCoTaskMem(childPidl)
                    If childCreated Then
                        Try
                            Dim item2 As IShellItem2 = CType(shellItem, IShellItem2)
                            Dim buffer As IntPtr = IntPtr.Zero
                            ' The plain display name becomes the library name; if it cannot be
                            ' read, this library is skipped.
                            hresult = item2.GetDisplayName(SIGDN_NORMALDISPLAY, buffer)
                            If hresult <> 0 Then Continue While

                            Dim bufferUrl As IntPtr = IntPtr.Zero
                            ' The desktop parsing name becomes the library Url.
                            ' GetLibraryFolderPaths matches on this value, and it is what
                            ' "::"-prefixed monitored folders hold.
                            hresult = item2.GetDisplayName(SIGDN_DESKTOPABSOLUTEPARSING, bufferUrl)
                            If hresult <> 0 Then Continue While

                            ' Both names are copied into managed strings before their CoTaskMem
                            ' buffers are freed.
                            Dim shellLibrary As New ShellLibraryFolder(Runtime.InteropServices.Marshal.PtrToStringAuto(buffer), CType(Runtime.InteropServices.Marshal.PtrToStringAuto(bufferUrl), Url), GetShellIcon(item2))
                            Runtime.InteropServices.Marshal.FreeCoTaskMem(buffer)
                            Runtime.InteropServices.Marshal.FreeCoTaskMem(bufferUrl)

                            Dim foldersHandler As IShellFolder = Nothing
                            ' Binding the library item itself enumerates its member folders. If
                            ' the bind fails, the library is kept with no folders.
                            hresult = item2.BindToHandler(IntPtr.Zero, folderHandlerGuid, iShellFolderGuid, foldersHandler)
                            If hresult = 0 Then
                                Dim enumFolders As IEnumIDList = Nothing
                                hresult = foldersHandler.EnumObjects(IntPtr.Zero, SHCONTF_FOLDERS Or SHCONTF_NONFOLDERS, enumFolders)
                                If hresult = 0 Then

                                Dim iPidl As IntPtr
                                Dim iFetched As UInt32
                                ' A case-insensitive set, so the same folder listed twice with
                                ' different casing is kept once.
                                Dim libraryFolderPaths As New HashSet(Of FolderLocation)(FolderLocationComparer.OrdinalIgnoreCase)
                                While True
                                    hresult = enumFolders.Next(1, iPidl, iFetched)
                                    If hresult <> 0 OrElse iFetched < 1 Then Exit While

                                    Dim iShellItem As IShellItem
                                    Dim iCreated As Boolean = SHCreateShellItem(IntPtr.Zero, foldersHandler, iPidl, iShellItem) = 0
                                    Runtime.InteropServices.Marshal.FreeCoTaskMem(iPidl)
                                    If iCreated Then
                                        Dim iItem2 As IShellItem2 = CType(iShellItem, IShellItem2)
                                        Dim bufferPath As IntPtr = IntPtr.Zero
                                        ' Only members that have a file-system path are kept. The
                                        ' FolderPath of that path's Url is stored, and the buffer
                                        ' is freed after use.
                                        If iItem2.GetDisplayName(SIGDN_FILESYSPATH, bufferPath) = 0 Then
                                            Dim url As New Url(Runtime.InteropServices.Marshal.PtrToStringAuto(bufferPath))
                                            libraryFolderPaths.Add(url.FolderPath)
                                            Runtime.InteropServices.Marshal.FreeCoTaskMem(bufferPath)
                                        End If
                                    End If
                                End While
                                shellLibrary.FolderPaths.AddRange(libraryFolderPaths)
                                Runtime.InteropServices.Marshal.ReleaseComObject(enumFolders)
                                End If

                                ' The sort runs whenever the bind succeeded, even if enumeration
                                ' failed and the list is empty.
                                shellLibrary.FolderPaths.Sort(New FolderLocationComparer)
                            End If
                            shellLibraries.Add(shellLibrary)
                        Catch
                        End Try
                    End If
                End While
                Runtime.InteropServices.Marshal.ReleaseComObject(enumObjects)

                ' Libraries are sorted by name before the container is inserted, so the container
                ' always stays at index 0.
                shellLibraries.Sort(New ShellLibraryComparer)

                ' The container gets the Libraries item's own display name and icon and Url.Empty.
                ' It is added only if its name can be read.
                Dim name As IntPtr = IntPtr.Zero
                If item.GetDisplayName(SIGDN_NORMALDISPLAY, name) = 0 Then
                    shellLibraries.Insert(0, New ShellLibraryFolder(Runtime.InteropServices.Marshal.PtrToStringAuto(name), Url.Empty, GetShellIcon(item)))
                    Runtime.InteropServices.Marshal.FreeCoTaskMem(name)
                End If

            Catch
            End Try
            Return shellLibraries
        End Function

        ''' <summary>
        ''' Finds the member folders of the library whose parsing URL equals libraryUrl, or returns
        ''' Nothing. GetLibraries runs the full shell enumeration again on every call.
        ''' </summary>
        Public Shared Function GetLibraryFolderPaths(ByVal libraryUrl As Url) As List(Of FolderLocation)
            ' One trailing backslash is removed before comparing, so "name\" matches a library
            ' stored as "name".
            If libraryUrl.Location.EndsWith("\") Then libraryUrl.Location = libraryUrl.Location.Substring(0, libraryUrl.Location.Length - 1)

            ' The first library whose Url is equal wins; the container's Url.Empty never matches a
            ' URL that has a location.
            For Each library As ShellLibraryFolder In GetLibraries
                If library.Url = libraryUrl Then Return library.FolderPaths
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' When the image gallery overrides the folder icon, its image is used for every library.
        ''' Otherwise the shell draws the item at a square Display.IconSize, and Nothing is returned
        ''' on failure.
        ''' </summary>
        Private Shared Function GetShellIcon(ByVal shellItem As IShellItem2) As Bitmap
            If ImageGallery.FolderOverriden Then Return ImageGallery.Folder
            Dim hbitmap As IntPtr
            ' The constant 4 is passed as the GetImage flags.
            Dim hresult As UInt32 = CType(shellItem, IShellItemImageFactory).GetImage(New SIZESTRUCT(Display.IconSize, Display.IconSize), 4, hbitmap)
            If hresult <> 0 Then Return Nothing
            Return Win32.GetIconFromBitmap(hbitmap)
        End Function
    End Class

    ''' <summary>
    ''' One queued watcher event. Url is the affected path, or the old path for renames; ToUrl is
    ''' set only for renames. The fields stay mutable because the worker rewrites ChangeType and Url
    ''' when it turns a rename into a creation.
    ''' </summary>
    Private Class FileSystemEvent
        ''' <summary>
        ''' For a folder event this holds the folder path, which the worker converts to a
        ''' FolderLocation.
        ''' </summary>
        Public Url As Url
        Public ToUrl As Url
        Public ChangeType As WatcherChangeTypes

        ''' <summary>
        ''' Built from the public FullPath property; used when the private field was not found.
        ''' </summary>
        Public Sub New(ByVal e As FileSystemEventArgs)
            ChangeType = e.ChangeType
            Me.Url = New Url(e.FullPath)
        End Sub

        Public Sub New(ByVal changeType As WatcherChangeTypes, ByVal fullPath As String)
            Me.ChangeType = changeType
            Me.Url = New Url(fullPath)
        End Sub

        ''' <summary>
        ''' Rename from the public properties; the change type is fixed to Renamed whatever the args
        ''' report.
        ''' </summary>
        Public Sub New(ByVal e As RenamedEventArgs)
            Me.Url = New Url(e.OldFullPath)
            ToUrl = New Url(e.FullPath)
            ChangeType = WatcherChangeTypes.Renamed
        End Sub

        ''' <summary>
        ''' Rename built from paths read out of the private fields.
        ''' </summary>
        Public Sub New(ByVal changeType As WatcherChangeTypes, ByVal oldFullPath As String, ByVal fullPath As String)
            Me.ChangeType = changeType
            Me.Url = New Url(oldFullPath)
            ToUrl = New Url(fullPath)
        End Sub

        ''' <summary>
        ''' Used by the worker for synthetic per-file events made from folder scans or cached files.
        ''' </summary>
        Public Sub New(ByVal changeType As WatcherChangeTypes, ByVal url As Url)
            Me.Url = url
            Me.ChangeType = changeType
        End Sub

        Public Sub New(ByVal changeType As WatcherChangeTypes, ByVal url As Url, ByVal toUrl As Url)
            Me.ChangeType = changeType
            Me.Url = url
            Me.ToUrl = toUrl
        End Sub
    End Class


    ''' <summary>
    ''' Shared entry point to the shell library lookup. It passes the folder on as a Url and returns
    ''' its member folders, or Nothing when no library matches.
    ''' </summary>
    Public Shared Function GetShellLibraryFolderPaths(ByVal path As FolderLocation) As List(Of FolderLocation)
        Return ShellLibraryFolders.GetLibraryFolderPaths(path)
    End Function

End Class
End Namespace
