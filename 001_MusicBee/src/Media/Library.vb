' Manages the lifecycle of an on-disk media library through shared state: opening it from a folder
' (settings, file cache, folder monitoring, subscriptions), saving and closing it, and moving its
' whole folder tree to a new location. A background status-check thread refreshes the library
' against disk and syncs external data. When a reload is needed, it calls the stored completion
' handler through MusicBeeApplication.Invoke. SaveLibrary and MoveLibrary stop that thread with
' AbortStatusCheck before tearing components down. Import scans run on a TaskManager task thread
' and report progress through the AssessingFile event. The remaining members answer
' organisation-rule questions from the shared KeepOrganised and Organisation fields, or forward
' queries to FileManager.
Imports System.IO
Imports System.Threading
Imports MusicBee.Api
Imports MusicBee.Controls
Imports MusicBee.Settings

Namespace Media

    Friend Partial Class Library

        'The latest version number of Library.cfg
        Public Const LatestVersionNumber As Integer = 9

        ''' <summary>
        ''' A full sync sets this False when it starts, and the status thread sets it True as soon
        ''' as FileManager.RefreshLibrary returns. A partial sync leaves it unchanged until its own
        ''' refresh ends.
        ''' </summary>
        Public Shared LibraryRefreshCompleted As Boolean = False
        ''' <summary>
        ''' Filled by FileManager.RefreshLibrary on the status thread. Its count decides whether the
        ''' status text can read "No changes". Nothing here clears it between checks.
        ''' </summary>
        Public Shared ReadOnly StartupMissingFiles As New List(Of MediaFile)
        ''' <summary>
        ''' Read inside the thread body instead of being captured as an argument. A later
        ''' InitiateStatusCheck call therefore changes what an earlier, still-running thread
        ''' reports.
        ''' </summary>
        Private Shared libraryRefreshFullSync As Boolean = True

        Public Shared VersionNumber As Integer
        Public Shared Organisation As New LibraryOrganisation
        Public Shared OriginalPath As FolderLocation
        Public Shared OriginalPathRemapped As Boolean = False
        Public Shared ForceStatusRescan As Boolean = False
        Public Shared IsLocationChanged As Boolean = False
        Public Shared IsImportInProgress As Boolean = False
        Public Shared KeepOrganised As Boolean
        Public Shared RootFolderPath As FolderLocation
        Public Shared SubscriptionsLastUpdated As DateTime
        Public Shared SubscriptionsFailedUpdate As Integer

        ''' <summary>
        ''' Holds only the most recently started thread, so AbortStatusCheck can stop just that one.
        ''' </summary>
        Private Shared statusCheckThread As Thread
        ''' <summary>
        ''' Guards the one-off work after the first refresh (play-count and loved-track sync,
        ''' touring artists, web history). That work repeats on each check until one pass reaches
        ''' its end. A full sync resets the flag so the work runs again.
        ''' </summary>
        Private Shared statusCheckCompleted As Boolean = False
        ''' <summary>
        ''' Only the overload that takes a handler sets this. The Boolean-only overload keeps
        ''' whatever handler was stored before.
        ''' </summary>
        Private Shared statusCheckCompletionHandler As MethodInvoker = Nothing

        Public Shared UrlFromResolver As RelativeUrlResolver = Nothing
        Public Shared UrlToResolver As RelativeUrlResolver = Nothing

        Public Shared Event AssessingFile As AssessingFileEventHandler
        Public Shared Event AssessmentFailed As AssessmentFailedEventHandler

        '******************************************************************************
        'Opens the library at the path specified by the environment settings.  If the
        'library can't be accessed, the user is prompted to retry
        '******************************************************************************
        Public Shared Function OpenLibrary(ByVal path As FolderLocation) As LibraryInitialiseStatus
            ' The startup path and root are recorded before the settings load, so they already
            ' name the requested folder if loading fails.
            EnvironmentConfiguration.StartupLibraryPath = path
            RootFolderPath = path
' Target of the retry jump when the user chooses to try accessing the library again.
restart:
            'Load the settings from the config files
            Try
                Settings.Load(path)
            Catch ex As Exception
                ' Only IO and access-denied errors lead to the prompt; any other exception
                ' propagates at once.
                If Not (TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException) Then Throw
                If ConfirmationDialog.ShowPrompt(MessageBoxIcon.Error, Localisation.GetTranslation("Main.msg.UtatMlp", "Unable to access the MusicBee library path:") & Environment.NewLine & path, MessageBoxButtons.RetryCancel, DialogResult.Retry) = DialogResult.Yes Then GoTo restart
                ' When the prompt does not jump back to restart, the original exception is
                ' rethrown to the caller.
                Throw
            End Try

            'Initialise the file manager
            Dim result As LibraryInitialiseStatus = FileManager.LoadCache()
            ' The monitored folders are read from the settings just loaded, for the status check.
            FolderManager.Monitoring.Initialise()
            ' The library chooser lists every library opened, not only those created or located there.
            Manager.AddLibrary(path)

            'Upgrade the Custom Sort data (mini-upgrade) if not done yet
            If Not Settings.CustomSortTagsUpgraded Then
                ' The flag is set first and persisted by the Save below together with the moved
                ' data, so the upgrade runs once per library. If the move throws, Save is skipped
                ' and nothing is persisted.
                Settings.CustomSortTagsUpgraded = True
                File.Tagging.CustomTags.MoveUpgradedCustomTagData()
                Settings.Save()
            End If

            'Reset counters.  This is to fix counters in the field.
            Stats.ResetCounters()

            'Load subscription data
            If MusicBeeApplication.State = ApplicationState.Displayed Then
                ' Subscriptions load only once the main window is displayed; at earlier
                ' application states this step is skipped.
                SubscriptionManager.LoadSubscriptions()
            End If

            'Return the output of the file manager
            Return result
        End Function

        '******************************************************************************
        'Saves an opened library
        '******************************************************************************
        Public Shared Sub SaveLibrary()
            ' The status thread is stopped first so it cannot touch the cache while settings are
            ' saved and components close.
            AbortStatusCheck()

            'Save library settings
            Settings.Save()

            'Close down the library components
            Library.Close()
            ' Subscriptions and folder monitoring are closed after the library itself has been
            ' flushed.
            SubscriptionManager.Close()
            FolderManager.Monitoring.Close()
        End Sub

        '******************************************************************************
        'Creates a new library using config and opens it
        '******************************************************************************
        Public Shared Sub CreateLibrary(ByVal config As LibraryConfigurationParameters)
            ' Opening first loads whatever settings already exist at the path; the Save then
            ' writes the new configuration over them. The status returned by OpenLibrary is
            ' discarded.
            OpenLibrary(config.LibraryPath)
            Settings.Save(config)
        End Sub

        ''' <summary>
        ''' Moves every top-level file and folder of the library to toPath, then rewrites cache
        ''' entries, linked artwork, playlists, subscriptions and path settings before removing the
        ''' old copies. Returns False for an unchanged path, or after showing an error when a step
        ''' throws. Top-level files are copied, and their originals are deleted only after the cache
        ''' is written to toPath.
        ''' </summary>
        Public Shared Function MoveLibrary(ByVal toPath As FolderLocation) As Boolean
            Dim fromPath As FolderLocation = RootFolderPath
            If toPath = fromPath Then Return False

            ' Collects every source folder that held a file, plus the monitored folders, so they
            ' can be emptied deepest first at the end. The case-insensitive comparer keeps
            ' differently cased spellings of one folder from being counted twice.
            Dim moveFolders As New HashSet(Of FolderLocation)(FolderLocationComparer.OrdinalIgnoreCase)

            'Clean up
            AbortStatusCheck()
            ' Playback is stopped and the file manager is closed and flushed before anything
            ' moves, so no library file is held open and the on-disk cache matches the state
            ' before the move.
            Player.StopNow(True)
            DownloadManager.Save(fromPath, toPath)
            FileManager.Close(CloseReason.ApplicationExitCall)
            FileManager.CleanUpOrganisedFolders()
            FileManager.FlushCache()

            'Get Monitored Folders
            Dim monitoredFolders As New List(Of FolderLocation)(Settings.FolderMonitor.MonitoredFolders)
            'Turn off folder monitoring so it won't fire when moving files
            For Each item In monitoredFolders
                ' Monitored folders are added to the clean-up set so they are also removed from
                ' the old location.
                moveFolders.Add(item)
            Next
            ' Monitoring is closed and the list emptied so file moves raise no change events. The
            ' local copy is put back after the move, or in the Catch on failure.
            FolderManager.Monitoring.Close()
            Settings.FolderMonitor.MonitoredFolders.Clear()

            ' renamedFiles collects files whose move failed and that are still at the old path;
            ' these are handed to Playlists.RenameFolder. movedFiles lists the copied top-level
            ' files to delete afterwards.
            Dim renamedFiles As New List(Of Url)
            Dim movedFiles As New List(Of Url)

            Try
                'Move library files
                For Each file As Url In Win32.NativeIO.Directory.GetUrls(fromPath, Nothing, Win32.DirectorySearchOption.TopDirectoryOnly, True)
                    Dim toFile As Url = FileLocation.BuildUrl(toPath, file.Filename)
                    movedFiles.Add(file)
                    ' Top-level files are copied rather than moved, so the old library folder
                    ' keeps its config until the new one is saved.
                    Win32.NativeIO.File.Copy(file, toFile, False, False)
                Next

                Dim oldSubsPath As FolderLocation = FolderLocation.Empty
                ' The subscriptions folder is relocated when it lies inside the old library folder,
                ' also before it exists, so that the subscriptions are saved at the new one.
                If Settings.Subscriptions.RootFolderPath.IsChildOf(fromPath) Then
                    oldSubsPath = Settings.Subscriptions.RootFolderPath
                    ' The path is rebuilt relative to the library root; for example, a
                    ' subscriptions folder at fromPath\Podcasts becomes toPath\Podcasts.
                    SubscriptionManager.SetSubscriptionsRootPath(FolderLocation.BuildPath(toPath, CStr(Settings.Subscriptions.RootFolderPath.RelativePath(fromPath))))
                End If

                ' The primary roots (from the organisation rules; for podcasts, which have none, the
                ' old subscriptions folder) are cleaned up after every other folder.
                Dim rootFolders As New List(Of FolderLocation)
                ' These roots are appended after the sorted folder list during clean-up, so they
                ' are processed last.
                rootFolders.Add(PrimaryRootFolder(MediaCategory.Music))
                rootFolders.Add(oldSubsPath)
                rootFolders.Add(PrimaryRootFolder(MediaCategory.AudioBook))

                'Move folders
                For Each fromDir As FolderLocation In Win32.NativeIO.Directory.GetDirectoryNames(fromPath, Nothing, Win32.DirectorySearchOption.TopDirectoryOnly, True)
                    ' Each top-level subfolder keeps its name under toPath.
                    Dim toDir As FolderLocation = FolderLocation.BuildPath(toPath, fromDir.Name)

                    For Each file As Url In Win32.NativeIO.Directory.GetUrls(fromDir, "*.*", Win32.DirectorySearchOption.AllDirectories, True)
                        Dim folder As FolderLocation = file.FolderPath
                        ' Walks from the file's folder up towards fromPath, recording each folder.
                        ' It stops at the first folder already recorded, because that folder's
                        ' ancestors were added when it was recorded. Example: for
                        ' fromPath\A\B\x.mp3 with nothing recorded, A\B and then A are added, and
                        ' the loop ends when the walk reaches fromPath.
                        If Not moveFolders.Contains(folder) Then
                            Do
                                moveFolders.Add(folder)
                                folder = folder.ParentPath
                            Loop While Not moveFolders.Contains(folder) AndAlso folder <> fromPath
                            ' The parent of the file's folder is added even when the walk above
                            ' stopped early.
                            If Not moveFolders.Contains(file.FolderPath.ParentPath) Then moveFolders.Add(file.FolderPath.ParentPath)
                        End If

                        ' The file keeps its path relative to its top-level folder:
                        ' fromDir\Sub\x.mp3 goes to toDir\Sub\x.mp3.
                        Dim toFile As Url = FileLocation.BuildUrl(toDir, CStr(file.RelativeUrl(fromDir)))
                        Try
                            Win32.NativeIO.File.Move(file, toFile, False)
                            ' The cache entry is rekeyed to the new location. When the call
                            ' returns Nothing, no artwork links are updated.
                            Dim cachedFile As MediaFile = FileManager.ReplaceInCache(file, toFile)
                            If cachedFile IsNot Nothing Then
                                For Each picInfo As PictureInformation In cachedFile.Artwork
                                    ' Only artwork stored as a link to a separate file is rebased.
                                    ' SetPath is applied to a local copy of the link, which is
                                    ' then written back to the picture information.
                                    If picInfo.LinkToFile Then
                                        Dim linkUrl As Url = picInfo.LinkedFileUrl
                                        If Not linkUrl.IsEmpty Then
                                            linkUrl = picInfo.LinkedFileUrl
                                            FileHelper.SetPath(linkUrl, fromPath, toPath)
                                            picInfo.LinkedFileUrl = linkUrl
                                        End If
                                    End If
                                Next

                            End If
                        Catch
                            ' A failed move leaves the file where it was. The file is recorded for
                            ' the playlist rename, and the loop goes on with the next file.
                            renamedFiles.Add(file)
                        End Try
                    Next
                Next

                'Remove old subscriptions folder
                If Not oldSubsPath.IsEmpty AndAlso Win32.NativeIO.Directory.Exists(oldSubsPath) Then
                    Try
                        For Each dir As FolderLocation In Win32.NativeIO.Directory.GetDirectoryNames(oldSubsPath, Nothing, Win32.DirectorySearchOption.TopDirectoryOnly, True)
                            StorageManager.DeleteFolder(dir)
                        Next
                        StorageManager.DeleteFolder(oldSubsPath)
                    Catch ex As Exception
                        ErrorHandler.LogError(ex)
                    End Try
                End If

                ' Sorted with the same case-insensitive ordering used for the folder set before
                ' the list is passed to Playlists.RenameFolder.
                renamedFiles.Sort(UrlComparer.OrdinalIgnoreCase)

                'Move playlists
                If Playlists.RootFolderPath.IsChildOf(fromPath) Then
                    ' The playlist cache is invalidated before the playlist root changes, so no
                    ' cached entry refers to the old root.
                    Playlists.InvalidateCache()
                    Playlists.RootFolderPath = FolderLocation.BuildPath(toPath, CStr(Playlists.RootFolderPath.RelativePath(fromPath)))
                End If

                ' Playlists are rewritten from fromPath to toPath; renamedFiles lists the files
                ' that stayed at their old paths.
                Playlists.RenameFolder(fromPath, toPath, renamedFiles)

                'Update file manager cached folder references
                FileManager.MoveFolderReferences(fromPath, toPath)


                'Write the config file etc
                FileManager.SaveCacheTo(toPath)

                ' Each entry equal to fromPath is replaced in place, so the order of the
                ' known-library list is kept.
                For i As Integer = 0 To EnvironmentConfiguration.KnownLibraryPaths.Count - 1
                    If EnvironmentConfiguration.KnownLibraryPaths(i) = fromPath Then
                        EnvironmentConfiguration.KnownLibraryPaths(i) = toPath
                    End If
                Next
                ' The open library is the moved one from here on, so that the saves until the restart
                ' (settings, Now Playing) go to it and the next start sees no remapped library.
                EnvironmentConfiguration.StartupLibraryPath = toPath
                ' OriginalPath is also set to the new root, so the moved library does not look
                ' remapped.
                RootFolderPath = toPath
                OriginalPath = toPath


                ' The monitored folders are restored from the local copy before the path-dependent
                ' settings are updated.
                Settings.FolderMonitor.MonitoredFolders.AddRange(monitoredFolders)

                UserConfiguration.UpdatePathDependentSettings(fromPath, toPath)
                Settings.UpdatePathDependentSettings(fromPath, toPath)

                ' Failures in this final clean-up phase are swallowed. The move still returns
                ' True, because the library has already been written to toPath.
                Try
                    'Move playing files to nowplaying
                    Playlists.SaveNowPlayingList(PlayManager.NowPlayingList)

                    For Each file As Url In movedFiles
                        ' The copied top-level originals are deleted now that the new location
                        ' holds the config.
                        If Win32.NativeIO.File.Exists(file) Then StorageManager.DeleteFile(file, False, True)
                    Next

                    'Remove old library folders
                    Settings.FolderMonitor.MonitoredFolders.Clear()
                    ' Sorting and then reversing puts children before their parents. For example,
                    ' A, A\B becomes A\B, A, so each folder is emptied before its parent is
                    ' cleaned up. The primary roots follow last.
                    Dim cleanupFolders As New List(Of FolderLocation)(moveFolders)
                    cleanupFolders.Sort(FolderLocationComparer.OrdinalIgnoreCase)
                    cleanupFolders.Reverse()
                    cleanupFolders.AddRange(rootFolders)
                    For Each fromDir As FolderLocation In cleanupFolders
                        Try
                            ' Each folder is cleaned up on its own; an error on one does not stop
                            ' the rest.
                            If Win32.NativeIO.Directory.Exists(fromDir) Then StorageManager.CleanUpFolders(fromDir)
                        Catch
                        End Try
                    Next
                    Settings.FolderMonitor.MonitoredFolders.AddRange(monitoredFolders)
                Catch
                End Try

                Return True
            Catch ex As Exception
                ' On failure the monitored folders are restored and the error is shown. Steps that
                ' already ran, such as files already moved, are not undone.
                Settings.FolderMonitor.MonitoredFolders.Clear()
                Settings.FolderMonitor.MonitoredFolders.AddRange(monitoredFolders)
                ErrorHandler.LogError(ex)
                ConfirmationDialog.ShowError(String.Format(Localisation.GetTranslation("Main.msg.Untomolib", "Unable to move the library to: {0}"), toPath))
            End Try

            Return False
        End Function

#Region "Status check methods"

        '******************************************************************************
        'Stops the initial status check
        '******************************************************************************
        Public Shared Sub AbortStatusCheck()
            ' Nothing happens when no thread was started or it has already finished. Thread.Abort
            ' raises ThreadAbortException inside the thread body, which catches it silently. The
            ' runtime re-raises that exception at the end of the Catch, so
            ' SubscriptionManager.Activate is not reached.
            If statusCheckThread Is Nothing OrElse Not statusCheckThread.IsAlive Then Exit Sub
            statusCheckThread.Abort()
            statusCheckThread = Nothing
        End Sub

        '******************************************************************************
        'Initiates the status check
        '******************************************************************************
        Public Shared Sub InitiateStatusCheck(ByVal completionHandler As MethodInvoker, Optional ByVal fullSync As Boolean = True)
            ' Stores the handler for later use by the thread, including by checks started with the
            ' Boolean-only overload.
            statusCheckCompletionHandler = completionHandler
            InitiateStatusCheck(fullSync)
        End Sub

        Public Shared Sub InitiateStatusCheck(ByVal fullSync As Boolean)
            ' A full sync resets both completion flags, so the one-off work runs again. A partial
            ' sync only shows a scanning message in the status bar.
            libraryRefreshFullSync = fullSync

            If fullSync Then
                statusCheckCompleted = False
                LibraryRefreshCompleted = False
            Else
                MusicBeeMain.StatusActivityText = Localisation.GetTranslation("Scan.msg.Scanning...", "Scanning...")
            End If


            'checks the status of each folder, then starts the monitor checker/daemon
            statusCheckThread = New Thread(
                Sub()
                    Try
                        Dim newCount As Integer = 0
                        Dim modifiedCount As Integer = 0
                        Dim removedCount As Integer = 0
                        ' The counts are filled by reference, and the return value says whether
                        ' the UI must reload. Missing files are added to StartupMissingFiles.
                        Dim needsForceReload As Boolean = FileManager.RefreshLibrary(newCount, modifiedCount, removedCount, StartupMissingFiles)
                        LibraryRefreshCompleted = True

                        Dim changes As String = StringHelper.GetFileChangesCount(newCount, modifiedCount, 0)

                        ' Example traces: a full sync with no changes shows nothing. A partial
                        ' sync with no changes and no missing files shows "No changes". A full
                        ' sync with changes shows "Monitored folders: " followed by the counts,
                        ' and a partial sync with changes shows just the counts.
                        If (Not libraryRefreshFullSync) OrElse changes.Length > 0 Then
                            MusicBeeMain.StatusActivityText = If(changes.Length = 0 AndAlso StartupMissingFiles.Count = 0, Localisation.GetTranslation("tTag.msg.Noch", "No changes"), If(Not libraryRefreshFullSync, "", (Localisation.GetTranslation("Sys.ctl.E62AE712", "Monitored folders").Trim & ": "))) & changes
                        End If

                        ' Playlist link refresh can also require a reload.
                        If Playlists.RefreshPlaylistFileLinkages() Then needsForceReload = True

                        If needsForceReload Then
                            ' The UI is reloaded right after the refresh, before the slower web
                            ' syncs below run.
                            MusicBeeApplication.Invoke(statusCheckCompletionHandler)
                        End If

                        If Not statusCheckCompleted Then
                            ' Reset so that the handler below fires only for changes made by this
                            ' second group of steps.
                            needsForceReload = False

                            If ServicesConfiguration.LastFm.SyncLovedTracks OrElse ServicesConfiguration.LastFm.SyncPlayCount Then
                                ' Syncing needs a user name and scrobbling enabled. Any error in
                                ' the sync is ignored so the remaining steps still run.
                                If Not String.IsNullOrEmpty(WebServices.LastFm.Username) AndAlso PlayerSettings.Scrobbling.ScrobbleEnabled Then
                                    Try
                                        If ServicesConfiguration.LastFm.SyncPlayCount AndAlso PlayCountHelper.SyncPlayCount() Then needsForceReload = True

                                        If ServicesConfiguration.LastFm.SyncLovedTracks Then
                                            Dim lfmFiles As List(Of MediaFile) = WebServices.LastFm.SynchroniseLovedTracks(WebServices.LastFm.Username)
                                            If lfmFiles.Count > 0 Then
                                                needsForceReload = True
                                                ' Loved-track changes are also applied to the Now
                                                ' Playing list.
                                                PlayCountHelper.UpdateNowPlayingList(lfmFiles)
                                            End If
                                        End If
                                    Catch
                                    End Try
                                End If
                            End If


                            ' Touring-artist data can trigger a reload as well.
                            If ConcertsHelper.SetTouringArtists Then needsForceReload = True

                            If needsForceReload Then
                                MusicBeeApplication.Invoke(statusCheckCompletionHandler)
                            End If

                            FileManager.WebHistory.Refresh()

                            ' Set only after every one-off step has finished, so a pass that
                            ' throws repeats them on the next check.
                            statusCheckCompleted = True
                        End If
                    Catch ex As ThreadAbortException
                    Catch ex As Exception
                        ' Other errors are logged and shown in the status bar, and the thread goes
                        ' on to activate subscriptions.
                        ErrorHandler.LogMessage("refresh library failed: " & ex.Message)
                        MusicBeeMain.StatusActivityText = "Folder monitoring failed - check the error log"
                    End Try

                    Try
                        ' Subscriptions are activated after every status check that is not
                        ' aborted, whether the refresh succeeded or not.
                        SubscriptionManager.Activate()
                    Catch ex As Exception
                        ErrorHandler.LogError(ex)
                    End Try
                End Sub)
            ' As a background thread it does not keep the process alive on exit, and its lower
            ' priority keeps the UI responsive.
            statusCheckThread.IsBackground = True
            statusCheckThread.Priority = ThreadPriority.BelowNormal
            statusCheckThread.Start()
        End Sub

#End Region

#Region "Import methods"

        ''' <summary>
        ''' Any running task is aborted first, so only one scan runs at a time. The worker receives
        ''' the folder list wrapped in TaskManager.TaskParameters.
        ''' </summary>
        Public Shared Sub ScanNewLibraryFolders(ByVal sourceFolders As List(Of FolderLocation), ByVal completionHandler As TaskCompletionHandler)
            'Abort any file scanning task that may already be running
            TaskManager.Abort()
            'Create a new thread to handle the task
            TaskManager.CreateTaskThread(Nothing, completionHandler).Enqueue(AddressOf ExecuteScanNewLibraryFolders, sourceFolders)
        End Sub

        Private Shared Sub ExecuteScanNewLibraryFolders(ByVal parameters As Object)
            Dim taskParameters As TaskManager.TaskParameters = CType(parameters, TaskManager.TaskParameters)
            Dim sourceFolders As List(Of FolderLocation) = CType(taskParameters.Parameters, List(Of FolderLocation))
            ' The log item opened here is marked completed or failed in the code below.
            Dim importLogItem As Integer = taskParameters.Task.LogNewTaskItem("Scanning files")
            Dim actionQueue As List(Of ReorganisationAction)
            Try
                'Add a handler to update progress information
                AddHandler AssessingFile, AddressOf LibraryOrganisation_AssessingFile
                Try
                    actionQueue = New List(Of ReorganisationAction)(Library.Import.GetAssessment(sourceFolders, OrganisationSettings.ImportPlaylists, OrganisationSettings.ImportVideoFiles, False, Nothing, True, Nothing))
                Finally
                    RemoveHandler AssessingFile, AddressOf LibraryOrganisation_AssessingFile
                End Try

                TaskManager.SetStatusMessage(Localisation.GetTranslation("Scan.msg.Imnefi", "Importing new files..."))

                ' The actions produced by the assessment are applied only after the whole scan has
                ' finished.
                Library.Import.ImportFiles(actionQueue)

                'Mark the task items as completed
                taskParameters.Task.LogTaskStatus(importLogItem, TaskManager.TaskItemStatus.Completed, True)
            Catch ex As ThreadAbortException
            Catch ex As Exception
                ' A ThreadAbortException from TaskManager.Abort is ignored; any other error is
                ' logged and attached to the task item.
                ErrorHandler.LogError(ex)
                taskParameters.Task.LogTaskException(importLogItem, ex)
            End Try
        End Sub

        Private Shared Sub LibraryOrganisation_AssessingFile(ByVal url As Url, ByVal scannedCount As Integer, ByVal totalCount As Integer, ByVal newCount As Integer)
            TaskManager.SetStatusMessage(String.Format(Localisation.Scanning, scannedCount.ToString("#,##0"), totalCount.ToString("#,##0")))
            ' Percent by integer division: 250 scanned of 1,000 gives 25.
            TaskBar.SetActivityProgress(scannedCount * 100 \ totalCount)
        End Sub

#End Region

        Public Shared ReadOnly Property RootDevicePath() As FolderLocation
            Get 'Root device path refers to whatever computer that contains the corresponding location. For instance on Windows, c:\ and d:\ are considered root device paths means that the library can be located in for instance d:\Music. However h:\ cannot be a library location since that is probably an external USB harddisk that could potentially be plugged in to other computers.
                ' Before a library is opened, the root of the startup path is used instead.
                Return If(RootFolderPath.IsEmpty, EnvironmentConfiguration.StartupLibraryPath.RootFolderPath, RootFolderPath.RootFolderPath)
            End Get
        End Property

        Public Shared ReadOnly Property PrimaryRootFolder(ByVal category As MediaCategory) As FolderLocation
            Get
                ' Asks for the primary root without a specific file.
                Return PrimaryRootFolder(Nothing, category)
            End Get
        End Property

        Public Shared ReadOnly Property PrimaryRootFolder(ByVal file As MediaFile, ByVal category As MediaCategory) As FolderLocation
            Get
                ' When keeping organised, the organisation may choose a root by the file's
                ' grouping. An empty result falls back to the first rule.
                If KeepOrganised Then 'return library folder depending on grouping field
                    Dim folderLoc As FolderLocation = Organisation(file, category)
                    If Not folderLoc.IsEmpty Then Return folderLoc
                End If
                ' This relies on GetRules returning at least one rule for the category.
                Return Organisation.GetRules(category)(0).FileNaming.RootFolderPath 'the first rule is the primary rule
            End Get
        End Property

        '******************************************************************************
        'Closes the current library
        '******************************************************************************
        Public Shared Sub Close()
            Playlists.Close()
            FileManager.FlushCache()
        End Sub

        '******************************************************************************
        'Determines if the specified url is in an Organised folder
        Public Shared Function IsInOrganisedFolder(ByVal url As Url, ByVal category As MediaCategory) As Boolean
            ' With KeepOrganised off, no location counts as organised. Otherwise only enabled
            ' rules are checked, by their target root.
            If KeepOrganised Then
                Dim rules As FileOrganisation() = Organisation.GetRules(category)
                For i As Integer = 0 To rules.Length - 1
                    If rules(i).Enabled Then
                        If rules(i).FileNaming.RootFolderPath.IsParentOf(url) Then Return True
                    End If
                Next
            End If
            Return False
        End Function

        '******************************************************************************
        'Determines if the target destination Url is in an Organised folder
        '******************************************************************************
        Public Shared Function IsTargetInOrganisedFolder(ByVal file As MediaFile, ByVal toUrl As Url, ByVal toCategory As MediaCategory) As Boolean
            ' A target counts only if it lies in an organised folder and one of these holds: the
            ' category is unchanged, the target is Music, or the category has its own primary
            ' root. Example: moving a podcast to AudioBook, where AudioBook shares Music's primary
            ' root, returns False.
            Return IsInOrganisedFolder(toUrl, toCategory) AndAlso (file.Category = toCategory OrElse toCategory = MediaCategory.Music OrElse PrimaryRootFolder(file, toCategory) <> PrimaryRootFolder(file, MediaCategory.Music))
        End Function

        '******************************************************************************
        'Determines if the specified folder path is a parent path of any of the 
        'library folders                                                            
        '******************************************************************************
        Public Shared Function IsParentOfLibraryFolder(ByVal path As FolderLocation) As Boolean
            Return IsParentOfLibraryFolder(path, MediaCategory.Music) OrElse IsParentOfLibraryFolder(path, MediaCategory.Podcast) OrElse IsParentOfLibraryFolder(path, MediaCategory.AudioBook)
        End Function

        Private Shared Function IsParentOfLibraryFolder(ByVal path As FolderLocation, ByVal category As MediaCategory) As Boolean
            Dim rules As FileOrganisation() = Organisation.GetRules(category)
            ' With KeepOrganised off, only the first rule's target root is checked, whether or not
            ' that rule is enabled.
            If Not KeepOrganised Then Return path.IsParentOf(rules(0).FileNaming.RootFolderPath)
            For i As Integer = 0 To rules.Length - 1
                If rules(i).Enabled Then
                    If path.IsParentOf(rules(i).FileNaming.RootFolderPath) Then Return True
                End If
            Next
            Return False
        End Function

        '******************************************************************************
        'Determines if the specified file is in a library folder that has an
        'enabled organisation rule assigned to it
        '******************************************************************************
        Public Shared Function IsInLibraryWithOrganisationRulesDefined(ByVal file As MediaFile) As Boolean
            ' This checks the rules' source roots (FromRootFolderPath), unlike
            ' IsInOrganisedFolder, which checks their target roots.
            If Not KeepOrganised Then Return False
            Return IsOrganisationRulesDefined(file.Url, file.Category)
        End Function

        Public Shared Function IsOrganisationRulesDefined(ByVal url As Url, ByVal category As MediaCategory) As Boolean
            Dim rules As FileOrganisation() = Organisation.GetRules(category)
            For i As Integer = 0 To rules.Length - 1
                If rules(i).Enabled Then
                    If rules(i).FromRootFolderPath.IsParentOf(url) Then Return True
                End If
            Next
            Return False
        End Function

        '******************************************************************************
        'Determines if the specified file has a valid organisation rule that specifies
        'that it needs organising
        '******************************************************************************
        Public Shared Function IsRenameNeeded(ByVal file As MediaFile, ByVal category As MediaCategory) As Boolean
            ' With KeepOrganised off, no file needs renaming.
            If Not KeepOrganised Then Return False
            Return Organisation.IsRenameNeeded(file, category)
        End Function

        '******************************************************************************
        'Returns a unique rename URL for the given file based on the type of file 
        '(music or video) the appropriate organisation rule                         
        '******************************************************************************
        Public Shared Function GetFormatedUrl(ByVal file As MediaFile, ByVal category As MediaCategory, ByVal ensureUnique As Boolean) As Url
            Return Organisation.GetFormatedUrl(file, category, ensureUnique)
        End Function

        '******************************************************************************
        'Returns a unique rename URL for the given file based on the given target 
        'path and category 
        '******************************************************************************
        Public Shared Function GetFormatedUrl(ByVal file As MediaFile, ByVal targetUrl As Url, ByVal category As MediaCategory, ByVal ensureUnique As Boolean) As Url
            Return Organisation.GetFormatedUrl(file, targetUrl, category, ensureUnique)
        End Function

        Public Shared Function GetFiles(ByVal splitVirtualFiles As Boolean) As List(Of MediaFile)
            Return FileManager.GetLibraryFiles(splitVirtualFiles)
        End Function

        Public Shared Function GetFiles(ByVal query As Query, ByVal splitVirtualFiles As Boolean) As List(Of MediaFile)
            Return FileManager.GetLibraryFiles(query, splitVirtualFiles)
        End Function

        Public Shared Function GetFiles(ByVal category As MediaCategory, ByVal splitVirtualFiles As Boolean) As List(Of MediaFile)
            Return FileManager.GetLibraryFiles(category, splitVirtualFiles)
        End Function

        Public Shared Function GetMusicFiles(ByVal libraryFilter As SmartPlaylist, ByVal splitVirtualFiles As Boolean) As List(Of MediaFile)
            ' A missing filter means every music file is returned.
            If libraryFilter Is Nothing Then Return FileManager.GetLibraryFiles(MediaCategory.Music, splitVirtualFiles)
            Return FileManager.GetLibraryFiles(MediaCategory.Music, libraryFilter.Query, splitVirtualFiles)
        End Function

        Public Shared Function GetInboxFileCount() As Integer
            Return FileManager.GetInboxFileCount()
        End Function

        Public Shared Function GetDuplicates(ByVal files As MediaFile()) As Boolean()
            ' Each key joins five tags separated by ChrW(0), so fields cannot run together.
            ' Without the separator, title "AB" with artist "C" would match title "A" with artist
            ' "BC". The set compares keys case-insensitively.
            Dim key As New Text.StringBuilder(512)
            Dim existingFiles As New HashSet(Of String)(EnvironmentSettings.StringComparerCaseInsensitive)
            For Each existingFile As MediaFile In FileManager.GetLibraryFiles(CType(Nothing, Query), False)
                key.Length = 0
                key.Append(existingFile(TagCode.Title))
                key.Append(ChrW(0))
                key.Append(existingFile(TagCode.Artist))
                key.Append(ChrW(0))
                key.Append(existingFile(TagCode.Album))
                key.Append(ChrW(0))
                key.Append(existingFile(TagCode.Year))
                key.Append(ChrW(0))
                key.Append(existingFile(TagCode.TrackNo))
                existingFiles.Add(key.ToString())
            Next

            Dim duplicates(files.Length - 1) As Boolean
            Dim hasDuplicates As Boolean = False
            For i As Integer = 0 To files.Length - 1
                Dim importFile As MediaFile = files(i)
                ' Files already in a library are skipped and stay False.
                If importFile.IsInAnyLibrary Then Continue For
                key.Length = 0
                key.Append(importFile(TagCode.Title))
                key.Append(ChrW(0))
                key.Append(importFile(TagCode.Artist))
                key.Append(ChrW(0))
                key.Append(importFile(TagCode.Album))
                key.Append(ChrW(0))
                key.Append(importFile(TagCode.Year))
                key.Append(ChrW(0))
                key.Append(importFile(TagCode.TrackNo))
                ' Adding each import key to the same set also flags the second of two identical
                ' files within the import itself.
                If existingFiles.Add(key.ToString()) Then
                    duplicates(i) = False
                Else
                    hasDuplicates = True
                    duplicates(i) = True
                End If
            Next
            ' Returns Nothing when nothing is a duplicate, including for an empty array, so
            ' callers must test for Nothing rather than for an all-False array.
            If hasDuplicates Then
                Return duplicates
            Else
                Return Nothing
            End If
        End Function

        Public Shared Function GetDistinctValues(ByVal key As TagCode) As String()
            ' MediaCategory.None is passed, so distinct values are not limited to one category.
            Return FileManager.GetDistinctValues(key, MediaCategory.None)
        End Function

        Public Shared Function IsInLibrary(ByVal url As Url) As Boolean
            Dim file As MediaFile = Nothing
            If Not FileManager.TryGetFile(url, file) Then Return False
            ' A file that is cached but not in any library returns False.
            Return file.IsInAnyLibrary
        End Function

        Public Shared Function IsInLibrary(ByVal category As MediaCategory, ByVal url As Url) As Boolean
            Dim file As MediaFile = Nothing
            If Not FileManager.TryGetFile(url, file) Then Return False
            ' Here only the category is compared; IsInAnyLibrary is not checked.
            Return file.Category = category
        End Function

        Partial Public Class Import
            ''' <summary>
            ''' Event declared on the nested Import class and raised by code outside this file.
            ''' </summary>
            Public Shared Event ReadFile As ReadFileEventHandler
        End Class

    End Class

End Namespace
