Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System.IO
Imports Win32
Imports MusicBee.Settings
Imports MusicBee.Controls


Namespace Media
   Partial Friend Class FileManager

#Region "Delegates"
      Private Delegate Sub UpdatePendingFileSaveDelegate(pendingFile As MediaFile)
      Public Delegate Sub FileAddedToLibraryEventHandler(category As MediaCategory)
      Public Delegate Sub ScanStartedEventHandler(url As Url, count As Integer, total As Integer)
#End Region

      ''' <summary>
      ''' Caches files on a device
      ''' </summary>
      Partial Public Class DeviceCache

#Region "Private Classes"
         Private NotInheritable Class DeviceCacheManager : Inherits FileCacheManager

#Region "Contructors"
            Public Sub New()
               MyBase.New(1)
            End Sub
            Public Sub New(deviceDriveRootPath As String)
               MyBase.New(3371)
               musicDriveRootPath = deviceDriveRootPath
               updatesSupported = False
            End Sub
#End Region

#Region "Protected Methods"
            Protected Overrides Function GetAbsolutePath(location As String) As Url
               If String.IsNullOrEmpty(location) Then Return Url.Empty
               ' A drive letter at index 1 or a UNC prefix means the location is already absolute.
               ' GetRelativePath stores such locations unchanged when they fall outside the device
               ' root.
               If location.Length > 1 AndAlso (location.Chars(1) = ":"c OrElse location.StartsWith("\\", StringComparison.Ordinal)) Then Return New Url(location)
               ' No separator is inserted, so "Music\a.mp3" under root "E:\" gives
               ' "E:\Music\a.mp3".
               Return New Url(musicDriveRootPath + location)
            End Function
            Protected Overrides Function GetRelativePath(url As Url) As String
               If url.IsEmpty Then Return ""
               ' Prefix matching ignores case; paths outside the root keep their full location.
               If Not url.Location.StartsWith(musicDriveRootPath, StringComparison.OrdinalIgnoreCase) Then Return url.Location
               Return url.Location.Substring(musicDriveRootPath.Length)
            End Function
#End Region

         End Class
#End Region

#Region "Constructors"
         ''' <summary>
         ''' Initialises a new instance of a <see cref="DeviceCache"/> object
         ''' </summary>
         ''' <param name="device"></param>
         Public Sub New(device As Storage)
            ' Without a ready device there is no root path or cache file, so the cache stays empty
            ' and in memory only.
            If Not device.IsReady Then
               cacheManager = New DeviceCacheManager()
               cacheFileUrl = Url.Empty
               Return
            End If
            cacheManager = New DeviceCacheManager(CStr(device.RootFolderPath))
            ' The working copy lives in application data, named from the device id, not on the
            ' device itself.
            cacheFileUrl = FileLocation.BuildUrl(EnvironmentSettings.ApplicationDataPath, FileLocation.GetLocalFilename(device.Id, True) & ".mbl")
            Try
               ' Seeds the local cache from the copy kept on the device. A failed copy is ignored
               ' and a new cache file is created below instead.
               If Not NativeIO.File.Exists(cacheFileUrl) AndAlso device.FileExists(device.MusicCacheUrl) Then
                  Try
                     device.CopyFile(device.MusicCacheUrl, cacheFileUrl)
                  Catch
                  End Try
               End If
               If Not NativeIO.File.Exists(cacheFileUrl) Then
                  ' Flush writes nothing unless the manager reports dirty; this is the same call
                  ' made after every cache change.
                  cacheManager.SetDirty(False)
                  Flush()
               Else
                  Using fs = NativeIO.File.OpenReadStream(cacheFileUrl, FileShare.Read, FileOptions.SequentialScan, False)
                     cacheManager.ReadCache(fs)
                  End Using
               End If
            Catch ex As Exception
               ' A cache that cannot be read is logged and flagged the same way, so the next Flush
               ' rewrites the file.
               ErrorHandler.LogError(ex)
               cacheManager.SetDirty(False)
            End Try
         End Sub
#End Region

#Region "Member Variables"
#End Region

#Region "Public Methods"
         ''' <summary>
         ''' Gets all the tracks referencing an embedded artwork
         ''' </summary>
         ''' <param name="pictureUrl">Url of the embedded artwork</param>
         Public Function GetFilesReferencingArtwork(pictureUrl As Url) As List(Of Url)
            SyncLock cacheManager.Cache
               Dim list = New List(Of Url)()
               For Each file In cacheManager.Cache.Values
                  For Each pictureInfo In file.Artwork
                     If pictureInfo.LinkToFile AndAlso pictureInfo.LinkedFileUrl = pictureUrl Then
                        list.Add(file.Url)
                        ' Stops at the first matching link, so a track appears once however many
                        ' of its pictures point to the same file.
                        Exit For
                     End If
                  Next
               Next
               Return list
            End SyncLock
         End Function
         ''' <summary>
         ''' Adds or updates <paramref name="file"/> to the cache
         ''' </summary>
         ''' <param name="file"></param>
         Public Sub UpdateCache([file] As MediaFile)
            cacheManager.SetDirty(False)
            SyncLock cacheManager.Cache
               ' Stores the given instance itself, so later changes to it are seen through the
               ' cache.
               cacheManager.Cache(file.Url) = file
            End SyncLock
         End Sub
         ''' <summary>
         ''' Removes <paramref name="url"/> from the cache
         ''' </summary>
         ''' <param name="url"></param>
         Public Sub RemoveFromCache(url As Url)
            SyncLock cacheManager.Cache
               If cacheManager.Cache.Remove(url) Then cacheManager.SetDirty(False)
            End SyncLock
         End Sub
         ''' <summary>
         ''' Determines whether <paramref name="url"/> is cached
         ''' </summary>
         ''' <param name="url"></param>
         Public Function IsCached(url As Url) As Boolean
            SyncLock cacheManager.Cache
               Return cacheManager.Cache.ContainsKey(url)
            End SyncLock
         End Function
         ''' <summary>
         ''' Gets <paramref name="file"/> from the cache
         ''' </summary>
         ''' <param name="url">Url of the file to get</param>
         ''' <param name="file">Variable to receive the file</param>
         ''' <returns>Returns false if the file is not cached; otherwise true</returns>
         Public Function TryGetValue(url As Url, ByRef [file] As MediaFile) As Boolean
            Dim cachedFile As MediaFile
            SyncLock cacheManager.Cache
               If Not cacheManager.Cache.TryGetValue(url, cachedFile) Then Return False
            End SyncLock
            ' Callers get a new MediaFile filled by CopyTo, never the cached instance. The copy is
            ' made after the lock is released.
            [file] = New MediaFile()
            [file].Url = url
            cachedFile.CopyTo(file)
            Return True
         End Function
         ''' <summary>
         ''' Commits any changes since the last flush
         ''' </summary>
         Public Sub Flush()
            ' A device that was not ready has an empty cache file url, so Flush never writes for
            ' it.
            If Not cacheManager.IsDirty OrElse cacheFileUrl.IsEmpty Then Return
            Dim targetStorage = StorageManager.GetStorage(cacheFileUrl)
            If Not targetStorage.FileExists(cacheFileUrl) Then
               ' full save
               Using fs = NativeIO.File.OpenWriteStream(cacheFileUrl, FileMode.Create, FileAccess.Write, FileShare.None, 65536, False)
                  ' Preallocates the new file from free space rounded to whole GiB: 192000 bytes
                  ' per GiB plus 64000. With 10 GiB free that is 1984000 bytes, and from 21 GiB
                  ' free it reaches the 4096000 cap.
                  Dim preallocatedLength = CLng(targetStorage.FreeSpace / (1 << 30)) * 192000L + 64000L
                  If preallocatedLength > 4096000L Then preallocatedLength = 4096000L
                  If fs.CanSeek Then fs.SetLength(preallocatedLength)
                  cacheManager.RewriteCache(fs)
               End Using
            Else
               ' just rewrite the cache with the updated values
               Using fs = NativeIO.File.OpenWriteStream(cacheFileUrl, FileMode.Open, FileAccess.Write, FileShare.None, 65536, False)
                  cacheManager.RewriteCache(fs)
               End Using
            End If
         End Sub
#End Region

      End Class

   End Class

   '''<summary>
   ''' Contains list of file tag changes: undo info
   '''</summary>
   Friend Class TagUndoBatch
      
#Region "Constructors"
      ''' <summary>
      ''' Initialises a new instance of a <see cref="TagUndoBatch"/> object
      ''' </summary>
      ''' <param name="action">Action</param>
      Public Sub New(action As String)
         Me.Action = action
      End Sub
#End Region

#Region "Member Variables"
      Public ReadOnly Action As String
      ''' <summary>
      ''' Each entry pairs a file with the byte offset in the undo log where its saved tags begin.
      ''' </summary>
      Public ReadOnly Items As New List(Of KeyValuePair(Of Url, Long))
#End Region


   End Class
   ''' <summary>
   ''' Manages file tag changes and provides functionality to undo the last changes
   ''' </summary>
   Friend Class TagUndoManager

#Region "Classes"
      Private NotInheritable Class FileTagStore : Inherits FileManager.FileCacheManager

#Region "Constructors"
         Public Sub New()
            MyBase.New(0)
            metadataOnly = False
         End Sub
#End Region

      End Class
#End Region

#Region "Class Constructors"

      ''' <summary>
      ''' List of tag undo batches
      ''' </summary>
      Public Shared ReadOnly UndoList As New List(Of TagUndoBatch)()
#End Region

#Region "Member Variables"
      ''' <summary>
      ''' Temporary file holding all the file tag information
      ''' </summary>
      Private Shared undoLogUrl As Url = FileLocation.GetTempUrl(".tmp")
      ''' <summary>
      ''' Saves files' tags to file for undoing.
      ''' </summary>
      Private Shared ReadOnly tagStore As New FileTagStore()

      ''' <summary>
      ''' Descriptions of the tag changes being made in a specific batch
      ''' </summary>
      Private Shared ReadOnly batchDescription As New List(Of String)()
#End Region

      ''' <summary>
      ''' Returns the last undoable action
      ''' </summary>
      ''' <returns></returns>
      Public Shared Function GetLastAction() As KeyValuePair(Of Integer, String)

         SyncLock UndoList
            ' get latest undo operations
            For i = UndoList.Count - 1 To 0 Step -1
               With UndoList(i)
                  ' Batches with no entries are skipped, so a batch still waiting for its
                  ' background saves is not offered for undo.
                  If .Items.Count = 0 Then Continue For
                  Dim action As String = .Action
                  Return New KeyValuePair(Of Integer, String)(i, If(String.IsNullOrEmpty(action), "", action & " - ") & StringHelper.GetCountPrompt(ItemType.File, .Items.Count))
               End With
            Next
         End SyncLock
         ' no undo actions
         Return New KeyValuePair(Of Integer, String)(-1, Nothing)
      End Function
      ''' <summary>
      ''' Adds another batch to the list of undoable tag changes
      ''' </summary>
      ''' <returns>Returns the id of the batch</returns>
      Public Shared Function GetNextBatchId(action As String) As Integer
         SyncLock UndoList
            UndoList.Add(New TagUndoBatch(action))
            ' The id is the batch's index in UndoList. UndoChanges removes batches from that index
            ' onward.
            Return UndoList.Count - 1
         End SyncLock
      End Function
      ''' <summary>
      ''' Saves tags to disk which are stored for undoing
      ''' </summary>
      ''' <param name="saveInfo">The file to save</param>
      Public Shared Sub SaveTags(saveInfo As FileSaveInformation)
         ' Undo information is only recorded for files on mass storage devices.
         If saveInfo.File.Storage.IsMassStorageDevice Then
            Try
               Dim cleanTags As MediaFile
               With saveInfo
                  ' get the clean tags of the file
                  If .OriginalFile IsNot Nothing Then
                     cleanTags = .OriginalFile
                  Else
                     ' The cached instance is cloned unless it is the very object being saved,
                     ' which already carries the new tags. In that case an empty file for the url
                     ' is used.
                     If FileManager.TryGetFile(.File.Url, cleanTags) AndAlso cleanTags IsNot .File Then
                        cleanTags = cleanTags.Clone
                     Else
                        cleanTags = New MediaFile(.File.Url)
                     End If
                  End If
                  ' The rating is copied into the tag values so it is written to the log;
                  ' UndoChanges reads it back from there.
                  cleanTags([TagCode].Rating) = cleanTags.Rating.ToString
               End With

               ' get pictures
               Dim pictures = cleanTags.GetPictures

               ' The log is written in the background, so entries reach the batch some time after
               ' the save is queued. Any failure is swallowed and that file is left out of the
               ' batch.
               Task.Factory.StartNew(Sub()
                                        Try
                                           ' save the tags to disk
                                           cleanTags.GetTagList(False)
                                           ' Holding the UndoList lock serialises appends, so each
                                           ' captured position is the start of the entry written
                                           ' after it.
                                           SyncLock UndoList
                                              Try
                                              Finally
                                                 Using nfs As FileStream = NativeIO.File.OpenWriteStream(undoLogUrl, FileMode.Append, FileAccess.Write, FileShare.None, 4096, False)
                                                    Using writer = New BinaryWriter(nfs)
                                                       Dim position = nfs.Position
                                                       tagStore.WriteFileTags(writer, cleanTags, pictures)
                                                       UndoList(saveInfo.BatchId).Items.Add(New KeyValuePair(Of Url, Long)(cleanTags.Url, position))
                                                    End Using
                                                 End Using
                                              End Try

                                           End SyncLock
                                        Catch
                                        End Try
                                     End Sub)


            Catch ex As Exception

            End Try

         End If
      End Sub
      ''' <summary>
      ''' Undoes the previous change
      ''' </summary>
      Public Shared Sub UndoLastChanges()
         Dim lastAction = GetLastAction()
         Dim actionId As Integer = lastAction.Key

         If actionId <> -1 Then
            ' The prompt defaults to No; only an explicit Yes undoes the changes.
            If ConfirmationDialog.ShowPrompt(MessageBoxIcon.Warning, String.Format(Localisation.GetTranslation("Main.msg.CUndoTag", "CONFIRMATION: Undo tag changes: {0}"), lastAction.Value), MessageBoxButtons.YesNo, DialogResult.No) <> DialogResult.Yes Then Return
            UndoChanges(actionId)
         End If
      End Sub
      ''' <summary>
      ''' Undoes the tag changes of a batch and all later batches
      ''' </summary>
      ''' <param name="batchId"></param>
      Public Shared Sub UndoChanges(batchId As Integer)
         Dim files As New List(Of MediaFile)()
         SyncLock UndoList
            Dim undoEntries As List(Of KeyValuePair(Of Url, Long)) = UndoList(batchId).Items
            If undoEntries.Count > 0 Then
               ' load file tags
               Try
                  ' read files to undo
                  Dim saveInfos = New List(Of FileSaveInformation)()
                  Using fs = NativeIO.File.OpenReadStream(undoLogUrl, FileShare.Read, FileOptions.SequentialScan, False)
                     Using reader = New BinaryReader(fs)
                        For i = 0 To undoEntries.Count - 1
                           ' Tags are rolled back on a clone of the current library file, which is
                           ' then saved.
                           Dim currentFile = FileManager.GetFile(undoEntries(i).Key).Clone
                           files.Add(currentFile)

                           Dim newFile As New MediaFile ' placeholder for undo information

                           Dim pictures As New List(Of Picture)  ' placeholder for embedded artwork
                           ' Each entry is read from its own recorded offset, so the order of
                           ' entries in the log does not matter.
                           fs.Seek(undoEntries(i).Value, SeekOrigin.Begin)
                           tagStore.ReadFileTags(reader, newFile, pictures)
                           ' Restores the numeric rating from the tag value stored when the entry
                           ' was written.
                           newFile.Rating = CInt(newFile(TagCode.Rating))
                           currentFile.Rollback(newFile)
                           saveInfos.Add(New FileSaveInformation(currentFile, pictures, -1, False))
                        Next
                     End Using
                  End Using
                  ' restore file tags
                  FileManager.SaveFiles(saveInfos, True)

                  ' truncate the undo log
                  Using stream = NativeIO.File.OpenWriteStream(undoLogUrl, FileMode.Open, FileAccess.Write, FileShare.None, 4096, False)
                     ' Cuts the log at this batch's first entry, dropping it and everything
                     ' appended after it.
                     stream.SetLength(undoEntries(0).Value)
                  End Using

                  ' truncate the list
                  UndoList.RemoveRange(batchId, UndoList.Count - batchId)
               Catch ex As Exception
                  files.Clear()
                  ErrorHandler.ReportError(ex, Nothing)
               End Try
            End If
         End SyncLock
         ' Runs even after a failure or an empty batch, which report no files.
         MusicBeeApplication.OnNotifyFilesUpdated(files, TagCode.None, False)
         ' display activity
         MusicBeeMain.StatusActivityText = StringHelper.GetFilesUpdatedCount(files.Count)
      End Sub
   End Class

   ''' <summary>
   ''' Task affecting a file
   ''' </summary>
   Friend Class ReorganisationAction


#Region "Constructors"
      ''' <summary>
      ''' Initialises a new instace of a <see cref="ReorganisationAction"/> object
      ''' </summary>
      Public Sub New()
      End Sub
      ''' <summary>
      ''' Initialises a new instace of a <see cref="ReorganisationAction"/> object
      ''' </summary>
      ''' <param name="file">File to be organised</param>
      Public Sub New(file As MediaFile)
         Me.File = file
         ' The source location is captured at construction, with no action, target or issues set
         ' yet.
         SourceUrl = file.Url
         Action = ReorganisationActions.None
         TargetUrl = Url.Empty
         Issues = ReorganisationIssues.None
      End Sub
#End Region

#Region "Member Variables"
      ''' <summary>
      ''' File to be organised
      ''' </summary>
      Public [File] As MediaFile
      Public SourceUrl As Url
      Public Action As ReorganisationActions
      Public TemplateUsed As FileNamingConvention
      Public TargetUrl As Url
      Public Issues As ReorganisationIssues
      Public IssuesMessage As String
#End Region

   End Class


End Namespace
