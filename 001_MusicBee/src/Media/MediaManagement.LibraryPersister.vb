' Opens the library's binary cache at startup, recovering from its backup when the cache is
' corrupt, and later writes the cache, lyrics and exports back out. Initialise sets up path
' mapping and derives the backup, pending and lyrics file names from the library url. It then
' reads the cache through the inherited ReadCache, adds unsaved entries and starts a 20-second
' timer. FlushAndExport, reached from Close, chooses what to write from the dirty flags while
' holding flushLock, and LockFlush keeps a counter under its own lock.
Imports System.IO
Imports MusicBee.Settings

Namespace Media
Partial Class FileManager

    Partial Private NotInheritable Class LibraryCacheManager
        Inherits FileCacheManager

        ''' <summary>
        ''' Cleared by the export action in FlushAndExport just before it exports.
        ''' </summary>
        Private exportPlaylistsIsDirty As Boolean = False

        ''' <summary>
        ''' Changed only by LockFlush, so calls must come in pairs: each False subtracts one, with
        ''' no lower bound.
        ''' </summary>
        Private cacheFlushLockCount As Integer = 0
        Private cacheLastFlushedTicks As Long = Long.MaxValue

        Private ReadOnly flushLock As New Object
        Private ReadOnly flushDatabaseTimer As New System.Windows.Forms.Timer
        Private ReadOnly flushDatabaseLock As New Object
        Private Shared previousCommit As Boolean = False

        Public Sub New()

            ' The argument is only the dictionary's initial capacity.
            MyBase.New(30293)

            ' 20000 ms, so the timer ticks every 20 seconds once started.
            Me.flushDatabaseTimer.Interval = 20000
            AddHandler Me.flushDatabaseTimer.Tick, AddressOf Me.flushDatabaseTimer_Tick
        End Sub

        Public Function Initialise(ByVal libraryUrl As Url) As LibraryInitialiseStatus

            Me.CacheLastUpdatedTime = 0
            ' The last character is dropped, e.g. "E:\" becomes "E:", so prefixing "\Music\a.mp3"
            ' in GetAbsolutePath gives a single backslash.
            Me.musicDriveRootPath = Library.PrimaryRootFolder(MediaCategory.Music).RootDevicePath
            If Me.musicDriveRootPath.Length > 0 Then _
                Me.musicDriveRootPath = Me.musicDriveRootPath.Substring(0, Me.musicDriveRootPath.Length - 1)

            ' In portable mode with the library in a new location, paths read from the cache are
            ' re-rooted from the original path to the current one.
            If EnvironmentSettings.PortableMode AndAlso Library.RootFolderPath <> Library.OriginalPath Then
                Library.IsLocationChanged = True
                Library.OriginalPathRemapped = True

                Library.UrlFromResolver = New RelativeUrlResolver(Library.OriginalPath, Nothing)
                Library.UrlToResolver = New RelativeUrlResolver(Library.RootFolderPath, Nothing)

                Me.applyRelativeUrl = True
                Me.urlFromResolver = Library.UrlFromResolver
                Me.urlToResolver = Library.UrlToResolver
            End If

            cacheFileUrl = libraryUrl
            ' The backup and pending files share the library's name but carry .bak and .upd
            ' extensions.
            backupFileUrl = libraryUrl : backupFileUrl.FilenameExtension = ".bak"
            pendingCacheUrl = cacheFileUrl : pendingCacheUrl.FilenameExtension = ".upd"

            LibraryCacheManager.Lyrics.CacheUrl = cacheFileUrl : LibraryCacheManager.Lyrics.CacheUrl.FilenameExtension = ".lyrics"
            LibraryCacheManager.Lyrics.IsDirty = False : LibraryCacheManager.Lyrics.CacheLoaded = False

            ' Attempt 1 reads the cache. If it is corrupt, it is set aside and the backup is moved
            ' into its place, then attempt 2 reads that. The flush timer starts after a
            ' successful read, or when neither cache nor backup exists.
            For attempt As Integer = 1 To 2
                ' Clearing first keeps a failed attempt's partial records out of the next one.
                Me.Cache.Clear()
                Try
                    Using stream As FileStream = Win32.NativeIO.File.OpenReadStream(cacheFileUrl, FileShare.Read, FileOptions.SequentialScan, False)
                        Me.ReadCache(stream)
                    End Using

                    'Get files updated timestamp
                    Me.CacheLastUpdatedTime = Win32.NativeIO.File.GetLastWriteTimeUtc(cacheFileUrl).Ticks

                    'Add unsaved library
                    Me.LoadUnsavedCache()

                    Me.flushDatabaseTimer.Start()
                    Return If(attempt = 1, LibraryInitialiseStatus.Normal, LibraryInitialiseStatus.LibraryRecovered)
                Catch ex1 As Threading.ThreadAbortException
                Catch ex2 As Exception
                    ' When the cache is missing but a backup exists, nothing is returned here, and
                    ' the backup is moved into place below.
                    If Not Win32.NativeIO.File.Exists(cacheFileUrl) Then
                        If Not Win32.NativeIO.File.Exists(backupFileUrl) Then
                            Me.flushDatabaseTimer.Start()
                            Return LibraryInitialiseStatus.Normal
                        End If
                    Else
                        ' A corrupt cache is fatal on the second attempt or when there is no
                        ' backup to fall back on.
                        ErrorHandler.LogError(ex2)

                        If attempt > 1 OrElse Not Win32.NativeIO.File.Exists(backupFileUrl) Then _
                            Throw New InvalidDataException("Files cache '" & cacheFileUrl.ToString() & "' is corrupted. " &
                                                           "Suggested action is to delete this file and the .bak file, " &
                                                           "then restart the application", ex2)

                        ' The corrupt file is kept beside the cache as "<name>_corrupted_<UTC
                        ' yyyyMMddHHmmss>.mbl".
                        Win32.NativeIO.File.Move(cacheFileUrl, _
                                                 FileLocation.BuildUrl(cacheFileUrl.FolderPath, _
                                                                       cacheFileUrl.FilenameWithoutExtension & "_corrupted_" & _
                                                                       Date.UtcNow.ToString("yyyyMMddHHmmss") & ".mbl"), False)
                    End If
                End Try
                Win32.NativeIO.File.Move(backupFileUrl, cacheFileUrl, False)
                ' Marks the restored cache dirty so it is written out at the next flush.
                MyBase.cacheIsDirty = True
            Next
            ' Reached only when the second attempt neither returns nor throws.
            Return LibraryInitialiseStatus.Normal
        End Function

        Public Sub Close()

            ' The timer is stopped before the last flush, so no further tick follows it.
            Me.flushDatabaseTimer.Stop()
            Me.FlushAndExport()
        End Sub

        Private Sub FlushAndExport()

            ' flushLock lets only one flush run at a time.
            SyncLock Me.flushLock
                Dim exportPlaylistAction As New System.Windows.Forms.MethodInvoker(Sub()
                                                                                       ' The flag is cleared before exporting, so a change
                                                                                       ' made during the export marks it dirty again.
                                                                                       Me.exportPlaylistsIsDirty = False
                                                                                       ExportPlaylists(True)

                                                                                       If Library.Settings.ExportTagData Then _
                                                                                          Library.Export.SaveItunesXmlFile()
                                                                                   End Sub)
                ' A dirty cache, or one with no file on disk, triggers a full pass: metadata,
                ' lyrics and every export, with no dirty check.
                If MyBase.IsDirty OrElse Not Win32.NativeIO.File.Exists(cacheFileUrl) Then
                    Me.SaveMetaData()

                    LibraryCacheManager.Lyrics.SaveCache()
                    exportPlaylistAction.Invoke()
                    Exit Sub
                End If

                ' Without cache changes, lyrics are saved only when they are dirty.
                If LibraryCacheManager.Lyrics.IsDirty Then _
                    LibraryCacheManager.Lyrics.SaveCache()

                If Me.exportPlaylistsIsDirty Then
                    exportPlaylistAction.Invoke()
                    Exit Sub
                End If

                ' With nothing else to do, the iTunes XML file is written only if the setting is
                ' on and the file does not exist yet.
                If Library.Settings.ExportTagData AndAlso _
                   Not StorageManager.FileExists(FileLocation.BuildUrl(Library.RootFolderPath, "iTunes Music Library.xml")) Then _
                    Library.Export.SaveItunesXmlFile()
            End SyncLock
        End Sub

        Public Sub LockFlush(Byval lock As Boolean)

            SyncLock Me.flushDatabaseLock
                If Not lock Then
                    Me.cacheFlushLockCount -= 1
                    Exit Sub
                End If
                Me.cacheFlushLockCount += 1
            End SyncLock
        End Sub

    End Class

End Class
End Namespace
