' Queues tag and artwork changes for media files, decides for each request whether anything must
' be written to the file, and writes it either at once on the caller's thread or later on one
' background thread. SaveFiles sorts and merges each request, updates the caches, and then queues
' it in pendingUnsavedFiles(0) or writes it through SaveFile. SaveFilesInBackground drains that
' queue one entry at a time and moves entries whose file is playing to pendingUnsavedFiles(1).
' Lookup methods answer from the queued in-memory copy before going to disk. Renames and orphaned
' artwork found during saves are committed afterwards by FinaliseCommitedFiles. The
' pendingUnsavedFiles array is the lock for both queues and for the current-save fields, and
' fileSaveLock serialises disk writes against artwork reads.
Imports MusicBee.Forms
Imports System.Threading
Imports System.IO

Namespace Media
Partial Class FileManager

  Partial Private Class FileSaveManager

    ''' <summary>
    ''' Index 0 holds saves waiting for the background thread. Index 1 holds saves deferred because
    ''' their file was playing. The array instance is the lock object for both lists,
    ''' currentFileSaveUrl and currentSaveInfo.
    ''' </summary>
    Shared ReadOnly pendingUnsavedFiles(1) As List(Of FileSaveInformation)
    ''' <summary>
    ''' Organised-copy artwork that an immediate save stopped linking to. FinaliseCommitedFiles
    ''' deletes each one later, and only if nothing else still references it. It is guarded by the
    ''' unsavedFromTo lock.
    ''' </summary>
    Shared ReadOnly unsavedDereferencedArtworkList As New List(Of FileArtworkLink)
    ''' <summary>
    ''' Pairs of old and new URLs produced by moves during immediate saves, waiting for
    ''' CommitRenamedFiles. Its instance is the lock for this list and for the artwork list above.
    ''' </summary>
    Shared ReadOnly unsavedFromTo As New List(Of KeyValuePair(Of Url, Url))
    ''' <summary>
    ''' Incremented under the queue lock each time the background thread starts writing a file.
    ''' </summary>
    Shared currentFileSaveRunId As Integer = 0
    ''' <summary>
    ''' URL of the file the background thread is writing, or empty between writes. Lookups compare
    ''' against it to serve currentSaveInfo, which has already been taken off the queue.
    ''' </summary>
    Shared currentFileSaveUrl As Url = Url.Empty
    ''' <summary>
    ''' Held by SaveFile for the whole write. GetFileArtwork takes it before reading from disk, so
    ''' that read waits for any write in progress.
    ''' </summary>
    Shared ReadOnly fileSaveLock As New Object()
    ''' <summary>
    ''' Starts signalled. It is reset when a background save begins, and set again when that save
    ''' ends: done, aborted or thrown.
    ''' </summary>
    Shared ReadOnly fileSaveComplete As New ManualResetEvent(True)
    ''' <summary>
    ''' Serialises the rename commit and artwork cleanup across the timer thread, the background
    ''' thread and Close.
    ''' </summary>
    Shared ReadOnly fileCleanupLock As New Object()
    ''' <summary>
    ''' Built without a due time, so it does not fire until Change arms it. SaveFiles arms it as a
    ''' one-shot after immediate saves, and Close disarms it.
    ''' </summary>
    Shared ReadOnly fileCleanupDelayTimer As New Timer(AddressOf fileCleanupDelayTimer_Tick)
    ''' <summary>
    ''' When true, failure messages are logged instead of being shown in dialogs.
    ''' </summary>
    Shared disableUI As Boolean = False
    ''' <summary>
    ''' Set by Close so that immediate saves made during shutdown no longer re-arm the cleanup
    ''' timer.
    ''' </summary>
    Shared shutdownStarted As Boolean = False

    ''' <summary>
    ''' Creates both queues before any other member can lock them, and subscribes to stream-closed
    ''' events from the player.
    ''' </summary>
    Shared Sub New()
      pendingUnsavedFiles(0) = New List(Of FileSaveInformation)()
      pendingUnsavedFiles(1) = New List(Of FileSaveInformation)()
      AddHandler Player.StreamClosed, AddressOf MediaPlayManager_StreamClosed
    End Sub

    ''' <summary>
    ''' Entries still waiting in queue 0 are rolled back to their original state and never written.
    ''' Entries deferred in queue 1 are written synchronously, or rolled back when Windows is
    ''' shutting down. After that, pending renames and artwork cleanup are committed, and Close
    ''' waits for the background thread.
    ''' </summary>
    Shared Sub Close(ByVal shutdownReason As CloseReason)
      shutdownStarted = True

      ' Stops a pending timer tick; the cleanup it would run is done directly further down
      ' instead.
      fileCleanupDelayTimer.Change(Timeout.Infinite, Timeout.Infinite)

      Dim deferredFiles As List(Of FileSaveInformation) = Nothing

      SyncLock pendingUnsavedFiles
        With pendingUnsavedFiles(0)
          For i As Integer = 0 To .Count - 1
            .Item(i).File.Rollback(.Item(i).OriginalFile)
          Next
          .Clear()
        End With

        With pendingUnsavedFiles(1)
          If shutdownReason = CloseReason.WindowsShutDown Then
            For i As Integer = 0 To .Count - 1
              .Item(i).File.Rollback(.Item(i).OriginalFile)
            Next
          Else
            ' The entries are copied and the list cleared before SaveFiles is called. Otherwise
            ' SaveFiles would find each entry still queued, merge the request into it and write
            ' nothing.
            deferredFiles = New List(Of FileSaveInformation)(pendingUnsavedFiles(1))
            .Clear()
          End If
        End With
      End SyncLock

      ' Passing False writes these files on this thread before Close continues.
      If deferredFiles IsNot Nothing AndAlso deferredFiles.Count > 0 Then SaveFiles(deferredFiles, False)

      FinaliseCommitedFiles()

      ' Waits at most 10 seconds; if the thread is still busy after that, Close returns anyway.
      If fileSaveThread IsNot Nothing AndAlso fileSaveThread.IsAlive Then fileSaveThread.Join(10000)
    End Sub

    Public Shared ReadOnly Property PendingUnsavedFileCount As Integer
      Get
        SyncLock pendingUnsavedFiles
          ' Counts only queue 0; saves deferred for playing files are not included.
          Return pendingUnsavedFiles(0).Count
        End SyncLock
      End Get
    End Property

    ''' <summary>
    ''' Gets a file's artwork from memory if a pending unsaved version of that file exists in memory, otherwise loads it from disk.
    ''' </summary>
    Public Shared Function GetFileArtwork(ByVal url As Url) As List(Of Picture)
      SyncLock pendingUnsavedFiles
        ' For the file being written, its in-memory pictures are returned if present. Otherwise
        ' control falls through to the disk read below, which waits on fileSaveLock until the
        ' write finishes.
        If url = currentFileSaveUrl Then
          If currentSaveInfo.Pictures IsNot Nothing Then
            Return currentSaveInfo.Pictures
          End If
        Else
          ' Both queues are searched newest entry first. A queued entry with no pictures of its
          ' own still reads artwork from disk.
          For listIndex As Integer = 0 To pendingUnsavedFiles.Length - 1
            With pendingUnsavedFiles(listIndex)
              For i As Integer = .Count - 1 To 0 Step -1
                If .Item(i).File.Url = url Then
                  If .Item(i).Pictures IsNot Nothing Then
                    Return .Item(i).Pictures
                  End If
                  Return StorageManager.GetFileArtwork(url)
                End If
              Next
            End With
          Next
          Return StorageManager.GetFileArtwork(url)
        End If
      End SyncLock

      ' Reached only for the file currently being written when its request carries no pictures.
      SyncLock fileSaveLock
        Return StorageManager.GetFileArtwork(url)
      End SyncLock
    End Function

    Public Shared Function TryGetPendingUnsavedFile(ByVal url As Url, ByRef [file] As MediaFile) As Boolean
      Dim info As FileSaveInformation

      SyncLock pendingUnsavedFiles
        ' An empty URL is rejected first, because currentFileSaveUrl is also empty whenever no
        ' save is running and would otherwise match.
        If url.IsEmpty Then
          Return False
        ElseIf url = currentFileSaveUrl Then
          [file] = currentSaveInfo.File
          Return True
        ElseIf TryGetPendingUnsavedInfo(url, info) Then
          [file] = info.File
          Return True
        End If
      End SyncLock

      Return False
    End Function

    Public Shared Function TryGetPendingUnsavedFilePictures(ByVal [file] As MediaFile, ByRef pictures As List(Of Picture)) As Boolean
      Dim info As FileSaveInformation

      SyncLock pendingUnsavedFiles
        ' The result is True only when the pending request actually carries pictures; a pending
        ' save without pictures returns False.
        If [file].Url = currentFileSaveUrl Then
          pictures = currentSaveInfo.Pictures
          Return (pictures IsNot Nothing)
        ElseIf TryGetPendingUnsavedInfo([file].Url, info) Then
          pictures = info.Pictures
          Return (pictures IsNot Nothing)
        End If
      End SyncLock

      Return False
    End Function

    ''' <summary>
    ''' Callers must already hold the pendingUnsavedFiles lock. The search goes through queue 0 and
    ''' then queue 1, oldest first, and returns the first entry with this URL.
    ''' </summary>
    Private Shared Function TryGetPendingUnsavedInfo(ByVal fileUrl As Url, ByRef info As FileSaveInformation) As Boolean
      For listIndex As Integer = 0 To pendingUnsavedFiles.Length - 1
        With pendingUnsavedFiles(listIndex)
          For i As Integer = 0 To .Count - 1
            If .Item(i).File.Url = fileUrl Then
              info = .Item(i)
              Return True
            End If
          Next
        End With
      Next

      Return False
    End Function

    ''' <summary>
    ''' Saves the information given to disk. This should be the only method used to save information to disk, so any managed
    ''' changes made to remap affected local files can also be made.
    ''' </summary>
    ''' <param name="saveInfoList">The file save information to be saved</param>
    ''' <param name="backgroundSave">Indicates whether the files should be saved to disk immediately, or whether they should
    ''' be saved in the background when convenient</param>
    Public Shared Sub SaveFiles(ByVal saveInfoList As IList(Of FileSaveInformation), ByVal backgroundSave As Boolean)
      ' Counts requests that finish without a queued write, plus immediate writes that succeed,
      ' for the status text.
      Dim selectedFilesUpdatedCount As Integer = 0
      Dim immediateUnsavedFiles As New List(Of FileSaveInformation)

      SyncLock pendingUnsavedFiles
        For Each info As FileSaveInformation In saveInfoList
          Dim targetFile As MediaFile = info.File
          ' Requests for bookmarked files are skipped entirely: there is no cache update, no
          ' notification and no write.
          If targetFile.IsBookmarkedFile Then Continue For

          Dim saveArtworkOnly As Boolean = False
          Dim placeOnBackgroundSaveList As Boolean
          Dim potentiallyOverwriteOtherPendingSave As Boolean = False

          ' AndAlso binds tighter than OrElse, so this is true for a video that is not MP4 audio,
          ' for a web URL, or for a .aac file. These files are never written, but their caches are
          ' still updated below.
          If File.IsVideoFile(targetFile.Url) AndAlso Not File.IsMp4AudioFile(targetFile.Url) OrElse targetFile.Url.Scheme = UrlScheme.Web OrElse String.Compare(targetFile.Url.FilenameExtension, ".aac", StringComparison.OrdinalIgnoreCase) = 0 Then
            'video files and online files cannot be saved
            placeOnBackgroundSaveList = False
          ElseIf info.DisableFileUpdate OrElse Settings.TaggingSettings.MetaData.DisableFileUpdate Then
            'saving to file is disabled, so only save any pending artwork
            placeOnBackgroundSaveList = False
            ' With file updates disabled, only pictures that are not embedded can be written, and
            ' they go through the artwork-only path.
            If info.Pictures IsNot Nothing Then
              For Each pic As Picture In info.Pictures
                If Not pic.Properties.EmbedInFile Then saveArtworkOnly = True
              Next
            End If
          ElseIf info.UpdatedFields Is Nothing OrElse info.UpdatedTags IsNot Nothing Then
            'if updated fields is null, save all fields
            placeOnBackgroundSaveList = True
          Else
            'if updated fields is not null, may not need to save tags to file
            placeOnBackgroundSaveList = False

            'save any pending artwork
            If info.Pictures IsNot Nothing Then
              ' If the storage is not a mass storage device, any picture change queues a full save
              ' so that linked locations reach the database.
              If targetFile.Storage.IsMassStorageDevice = False Then
                'save local file locations to database if a file cannot hold unsupported art formats in metadata
                placeOnBackgroundSaveList = True
              Else
                For Each pic As Picture In info.Pictures
                  If pic.Properties.EmbedInFile Then
                    placeOnBackgroundSaveList = True
                  Else
                    saveArtworkOnly = True
                  End If
                Next
              End If
            End If

            ' Each changed field is checked. A rating forces a write only when ratings are stored
            ' in files and the file is not virtual. A custom tag forces one only when it is mapped
            ' to a real tag. Keywords and RatingLoveBan never force a write, and any other field
            ' does. Example: {Rating} with StoreRatings off writes nothing and only updates the
            ' cache.
            For i As Integer = 0 To info.UpdatedFields.Length - 1
              Dim tagField As TagCode = info.UpdatedFields(i)
              If tagField = TagCode.Rating Then
                If Settings.TaggingSettings.MetaData.StoreRatings AndAlso Not targetFile.IsVirtualFile Then
                  placeOnBackgroundSaveList = True
                End If
              ElseIf (tagField >= TagCode.Custom1 AndAlso tagField <= TagCode.Custom5) OrElse (tagField >= TagCode.Custom6 AndAlso tagField <= TagCode.Custom9) OrElse (tagField >= TagCode.Custom10 AndAlso tagField <= TagCode.Custom16) Then
                Dim customTag As Integer = File.Tagging.CustomTags.GetTagIndex(info.UpdatedFields(i))
                If File.Tagging.CustomTags.AssignedTagMapping(customTag) IsNot Nothing Then placeOnBackgroundSaveList = True
              ElseIf tagField <> TagCode.Keywords AndAlso tagField <> TagCode.RatingLoveBan Then
                placeOnBackgroundSaveList = True
              End If
            Next
          End If

          Dim isRatingChange As Boolean = info.IsRatingChange

          ' If the file is already queued, the new request replaces that entry in place and is not
          ' queued again. It keeps the older OriginalFile, so a rollback undoes both changes, and
          ' it inherits the older pictures if it has none. The file being written now was already
          ' removed from queue 0, so it never matches here.
          For listIndex As Integer = 0 To pendingUnsavedFiles.Length - 1
            For i As Integer = pendingUnsavedFiles(listIndex).Count - 1 To 0 Step -1
              Dim pendingSave As FileSaveInformation = pendingUnsavedFiles(listIndex)(i)
              If pendingSave.File.Url = targetFile.Url Then
                potentiallyOverwriteOtherPendingSave = True
                placeOnBackgroundSaveList = False
                saveArtworkOnly = False

                'merge info with other already pending unsaved file
                info.OriginalFile = pendingSave.OriginalFile
                If info.Pictures Is Nothing Then info.Pictures = pendingSave.Pictures
                ' The merged request keeps its own field list only when the older one was a
                ' rating-only save; otherwise it becomes a full save.
                If pendingSave.UpdatedFields Is Nothing OrElse pendingSave.UpdatedFields.Length <> 1 OrElse pendingSave.UpdatedFields(0) <> TagCode.Rating Then
                  info.UpdatedFields = Nothing
                End If
                pendingUnsavedFiles(listIndex)(i) = info

                Exit For
              End If
            Next
          Next

          ' An undo record is stored only when BatchId is not -1.
          If info.BatchId <> -1 Then TagUndoManager.SaveTags(info)

          'Update episode date tags
          If TypeOf targetFile Is PodcastEpisode Then
            CType(targetFile, PodcastEpisode).SynchroniseEpisodeDateTags(False)
          End If

          ' A merged request skips TagsChanging, because the queued request it joins already sent
          ' it.
          If potentiallyOverwriteOtherPendingSave = False Then
            Try
              PluginManager.Notify(targetFile, PluginNotifyType.TagsChanging, False)
            Catch ex As Exception
              ErrorHandler.LogError(ex)
            End Try
          End If

          ' Caches are updated at request time, before any disk write, so the library shows new
          ' values at once; temporary URLs are skipped. A rating-only change refreshes only the
          ' cached attributes and marks the statistics dirty.
          If FileLocation.IsTempUrl(targetFile.Url) = False Then
            If IsCachedLocally(targetFile.Url) OrElse targetFile.Storage.IsRemoveableDevice = False Then
              If isRatingChange = False Then
                UpdateCache(targetFile)
              Else
                Library.Stats.IsDirty = True
                UpdateCachedAttributes(targetFile, Not Settings.TaggingSettings.MetaData.StoreRatings)
              End If
            Else
              targetFile.Storage.UpdateCache(targetFile)
            End If
          End If

          If placeOnBackgroundSaveList OrElse saveArtworkOnly Then
            ' A request that reaches here without needing a tag write is marked so that SaveFile
            ' writes only its linked artwork.
            If placeOnBackgroundSaveList = False Then info.SaveArtworkOnly = True
            If backgroundSave Then
              pendingUnsavedFiles(0).Add(info)
            Else
              immediateUnsavedFiles.Add(info)
            End If
          Else
            ' Requests with no write, including merged ones, count as updated at once. TagsChanged
            ' is sent here only for unmerged requests; for written files SaveFile sends it.
            If info.ShowFilesUpdatedCount Then selectedFilesUpdatedCount += 1
            If potentiallyOverwriteOtherPendingSave = False Then PluginManager.Notify(targetFile, PluginNotifyType.TagsChanged, True)
          End If
        Next

        ' The thread is started only when queue 0 has work and no save thread is alive. A running
        ' thread picks up entries added later on its next pass.
        If pendingUnsavedFiles(0).Count > 0 AndAlso (fileSaveThread Is Nothing OrElse fileSaveThread.IsAlive = False) Then
          'start background save thread
          fileSaveThread = New Thread(AddressOf SaveFilesInBackground)
          fileSaveThread.IsBackground = True
          fileSaveThread.Start()
        End If
      End SyncLock

      If immediateUnsavedFiles.Count > 0 Then
        ' Stops the cleanup timer so it cannot commit renames while these saves may be moving
        ' files. It is re-armed below.
        fileCleanupDelayTimer.Change(Timeout.Infinite, Timeout.Infinite)

        Dim fromTo As New List(Of KeyValuePair(Of Url, Url))
        Dim dereferencedArtworkList As New List(Of FileArtworkLink)

        For c As Integer = 0 To immediateUnsavedFiles.Count - 1
          With immediateUnsavedFiles(c)
            ' Unlike the background path, which defers playing files, an immediate save stops
            ' playback of the file before writing it.
            If Player.IsFilePlaying(.File, True) Then PlayManager.StopNow(False)
            If .ShowFilesUpdatedCount Then MusicBeeMain.StatusActivityText = String.Format(Localisation.GetTranslation("Main.msg.SavFi01", "Saving file {0} of {1}..."), c + 1, immediateUnsavedFiles.Count)
            ' Retry saves the file again; only a save that went through counts as updated.
            Dim saveStatus As FileSaveStatus
            ' FailedRetry means the user chose Retry in the failure prompt. The loop ends on
            ' Success or FailedAbort.
            Do
              saveStatus = SaveFile(immediateUnsavedFiles(c), False, fromTo, dereferencedArtworkList)
            Loop While saveStatus = FileSaveStatus.FailedRetry
            If .ShowFilesUpdatedCount AndAlso saveStatus = FileSaveStatus.Success Then selectedFilesUpdatedCount += 1
            immediateUnsavedFiles(c) = Nothing ' release file and pictures to the garbage collector
          End With
        Next

        SyncLock unsavedFromTo
          unsavedFromTo.AddRange(fromTo)
          unsavedDereferencedArtworkList.AddRange(dereferencedArtworkList)

          ' A one-shot timer of 2 seconds. Each batch of immediate saves that produced renames
          ' restarts the delay.
          If unsavedFromTo.Count > 0 AndAlso shutdownStarted = False Then fileCleanupDelayTimer.Change(2000, Timeout.Infinite)
        End SyncLock
      End If

      If selectedFilesUpdatedCount > 0 Then MusicBeeMain.StatusActivityText = StringHelper.GetFilesUpdatedCount(selectedFilesUpdatedCount)
    End Sub

    Private Shared Sub SaveFilesInBackground()
      'this method is called on the background save thread when there are files to save, and will exit when no more files need to be saved
      Const uiUpdateCycleMilliSeconds As Integer = 1500

      ' Progress and completion are shown only once the run has lasted more than 1.5 seconds, so
      ' short runs leave the taskbar alone.
      Dim startTime As Long = DateTime.UtcNow.Ticks
      ' Running total of entries seen in this run. Each pass adds the queue length minus
      ' savedFilesCount, which is the length left after the previous removal. Example: a queue of
      ' 3 adds 3 and stores 2. A later queue of 4 (2 left plus 2 new) adds 2, making the total 5.
      Dim remainingUnsavedFilesCount As Integer = 0
      Dim successfulSaveCount As Integer = 0
      ' Zero-based position of the entry now being saved, used for the percentage. Example:
      ' position 1 of 4 gives 1*100\4 = 25.
      Dim selectedFilesUpdatedIdx As Integer = -1
      Dim savedFilesCount As Integer = 0
      Dim selectedFilesUpdatedCount As Integer = 0
      Dim abortDueToError As Boolean = False
      Dim selectedFilesUpdated As Boolean = False
      Dim fromTo As New List(Of KeyValuePair(Of Url, Url))
      Dim dereferencedArtworkList As New List(Of FileArtworkLink)
      Dim targetFile As MediaFile

      Do
        Try
          SyncLock pendingUnsavedFiles
            Dim updatedCount As Integer = pendingUnsavedFiles(0).Count

            ' The thread exits only while holding the queue lock, so an entry added to queue 0
            ' before this check is always processed in this run.
            If updatedCount = 0 Then
              'no more files to save
              FinaliseCommitedFiles(fromTo, dereferencedArtworkList)

              If remainingUnsavedFilesCount > 1 Then
                If (DateTime.UtcNow.Ticks - startTime) \ TimeSpan.TicksPerMillisecond > uiUpdateCycleMilliSeconds OrElse abortDueToError Then
                  TaskBar.SetActivityCompleted(Not abortDueToError, False)
                End If
              End If

              If selectedFilesUpdated Then
                ' The count shown is every entry seen, minus those whose save was abandoned.
                MusicBeeMain.StatusActivityText = StringHelper.GetFilesUpdatedCount(remainingUnsavedFilesCount - selectedFilesUpdatedCount)
              End If

              Exit Do
            End If

            remainingUnsavedFilesCount += updatedCount - savedFilesCount
            savedFilesCount = updatedCount - 1
            selectedFilesUpdatedIdx += 1

            currentSaveInfo = pendingUnsavedFiles(0).Item(0)
            pendingUnsavedFiles(0).RemoveAt(0)

            If currentSaveInfo.ShowFilesUpdatedCount Then
              selectedFilesUpdated = True
            End If

            targetFile = currentSaveInfo.File

            'defer saving the file until after playback completes
            If Player.IsFilePlaying(targetFile.Url, 250) Then
              ' A playing file moves to the deferred queue. It was already counted in
              ' savedFilesCount, so the totals stay correct.
              pendingUnsavedFiles(1).Add(currentSaveInfo)
              Continue Do
            End If

            ' Set under the lock so that, from this moment until the save ends, lookups serve
            ' currentSaveInfo and waiters block on fileSaveComplete.
            currentFileSaveRunId += 1
            currentFileSaveUrl = targetFile.Url
            fileSaveComplete.Reset()
          End SyncLock

          'update progress
          If remainingUnsavedFilesCount > 1 Then
            If (DateTime.UtcNow.Ticks - startTime) \ TimeSpan.TicksPerMillisecond > uiUpdateCycleMilliSeconds Then
              TaskBar.SetActivityProgress(selectedFilesUpdatedIdx * 100 \ remainingUnsavedFilesCount)
            End If

            If selectedFilesUpdated Then MusicBeeMain.StatusActivityText = String.Format(Localisation.GetTranslation("Main.msg.SavFi01", "Saving file {0} of {1}..."), selectedFilesUpdatedIdx + 1, remainingUnsavedFilesCount)
          End If

          'save the next file
          Select Case SaveFile(currentSaveInfo, True, fromTo, dereferencedArtworkList)

            Case FileSaveStatus.Success
              successfulSaveCount += 1

              ' The save is done: lookups go back to the disk, and WaitForFileSave returns.
              SyncLock pendingUnsavedFiles
                fileSaveComplete.Set()
                currentFileSaveUrl = Url.Empty
              End SyncLock

            Case FileSaveStatus.FailedRetry

              ' The run is marked as having an error, so the taskbar shows an error state and
              ' completion is reported even for short runs.
              abortDueToError = True

              SyncLock pendingUnsavedFiles
                ' The entry goes back to the head of the queue for the next pass. Incrementing
                ' savedFilesCount offsets the longer queue, so the retried entry is not counted
                ' twice. The current URL stays set until it is retried.
                savedFilesCount += 1
                pendingUnsavedFiles(0).Insert(0, currentSaveInfo)
              End SyncLock

            Case FileSaveStatus.FailedAbort

              abortDueToError = True

              SyncLock pendingUnsavedFiles
                ' Counts abandoned saves, which are subtracted from the final updated count.
                selectedFilesUpdatedCount += 1
                fileSaveComplete.Set()
                currentFileSaveUrl = Url.Empty
              End SyncLock
          End Select
        Catch ex As Exception

          ErrorHandler.LogError(ex)

          'it may be that a library path contains no correct path elements, and therefore cannot be mapped to an
          'absolute path. In this case, an exception will be thrown trying to open or save a local track
          SyncLock pendingUnsavedFiles
            ' Clears the current save so lookups return to disk and waiters are released. The
            ' failed entry is not requeued.
            fileSaveComplete.Set()
            currentFileSaveUrl = Url.Empty
          End SyncLock
        End Try
      Loop While True
    End Sub

    ''' <summary>
    ''' Saves a file to disk and notifies users of any failures.
    ''' </summary>
    Private Shared Function SaveFile(ByVal saveInfo As FileSaveInformation, ByVal backgroundSave As Boolean, ByVal fromTo As List(Of KeyValuePair(Of Url, Url)), ByVal dereferencedArtworkList As List(Of FileArtworkLink)) As FileSaveStatus
      ' Writes one request while holding fileSaveLock. It chooses an artwork-only, rating-only,
      ' synchronise or full save, then refreshes size, date and cache and notifies plugins. On
      ' failure it either returns FailedRetry after a Retry answer, or rolls the file back to
      ' OriginalFile and returns FailedAbort.
      Dim targetFile As MediaFile = saveInfo.File
      Dim errorMessage As String = Nothing
      Dim isReadOnly As Boolean = False
      Dim attributes As FileAttributes

      Try
        Dim pictures As List(Of Picture) = saveInfo.Pictures
        ' With no pictures in the request, the current pictures are loaded so that a full save
        ' writes the existing artwork back.
        If pictures Is Nothing Then pictures = targetFile.GetPictures()

        SyncLock fileSaveLock
          Dim oldLinkedFileUrl As Url = Url.Empty

          ' Records the organised-copy artwork URL before the save can change it. Iterating
          ' downwards means the lowest-index link found wins. Nothing is recorded when artwork
          ' lives in the database.
          For i As Integer = targetFile.Artwork.Count - 1 To 0 Step -1
            Dim pictureInfo As PictureInformation = targetFile.Artwork(i)
            If (pictureInfo.Locations And PictureLocations.LinkToOrganisedCopy) = PictureLocations.LinkToOrganisedCopy Then
              Dim linkedFileUrl As Url = pictureInfo.LinkedFileUrl

              If linkedFileUrl.IsEmpty = False AndAlso targetFile.Storage.IsFileTagsAndArtworkInDatabase = False Then
                oldLinkedFileUrl = pictureInfo.LinkedFileUrl
              End If
            End If
          Next

          Dim update As New MethodInvoker(AddressOf targetFile.NotifyTagsChanged)

          If saveInfo.SaveArtworkOnly Then
            targetFile.Storage.SaveLinkedArtwork(targetFile, pictures)
            update()
          ElseIf saveInfo.UpdatedFields IsNot Nothing AndAlso saveInfo.UpdatedFields.Length = 1 AndAlso saveInfo.UpdatedFields(0) = TagCode.Rating Then
            targetFile.Storage.SaveRating(targetFile)
            update()
          ElseIf saveInfo.UpdatedTags IsNot Nothing Then
            targetFile.Synchronise(saveInfo.UpdatedTags, saveInfo.UpdatedTagsFormat)
            update()
          Else
            ' Lyrics that belong in folder files are written there and cleared from the tag before
            ' the save, and the lyrics flags are updated to match.
            If targetFile.IsLyricsCached AndAlso targetFile.IsVirtualFile = False Then
              If targetFile.GetRawTag(TagCode.SynchronisedLyrics).Length > 0 AndAlso (LyricsManager.SynchronisedLyricsFileExists(targetFile) OrElse Settings.TaggingSettings.Lyrics.SaveToLocation = LyricsLocations.FolderFile) Then
                'some lyrics formats only support storage of synchronised lyrics in a file. As this can be slow, we only save it to file when requested and move the data to the
                'unsynchronised lyrics tag.
                LyricsManager.SaveSynchronisedLyricsToFolderFile(targetFile, targetFile.GetRawTag(TagCode.SynchronisedLyrics))
                targetFile.SetRawTag(TagCode.SynchronisedLyrics, "")
                targetFile.SetHasLyrics(targetFile.HasUnsynchedLyrics, True)
              End If

              If targetFile.GetRawTag(TagCode.Lyrics).Length > 0 AndAlso (LyricsManager.UnsynchronisedLyricsFileExists(targetFile) OrElse Settings.TaggingSettings.Lyrics.SaveToLocation = LyricsLocations.FolderFile) Then
                LyricsManager.SaveUnsynchronisedLyricsToFolderFile(targetFile, targetFile.GetRawTag(TagCode.Lyrics))
                targetFile.SetRawTag(TagCode.Lyrics, "")
                targetFile.SetHasLyrics(True, targetFile.HasSynchedLyrics)
              End If
            End If

            targetFile.Storage.SaveFile(targetFile, pictures)
            update()

            ' A successful write shows the format is usable, so an earlier invalid-format status
            ' is cleared.
            If targetFile.Status = MediaFileStatus.InvalidFormat Then targetFile.Status = MediaFileStatus.Opened

            'Move the file if its location has changed, unless the DisableAutoOrganise flag is set
            If saveInfo.DisableAutoOrganise = False AndAlso targetFile.IsInAnyLibrary AndAlso Library.IsInLibraryWithOrganisationRulesDefined(targetFile) AndAlso Library.IsRenameNeeded(targetFile, targetFile.Category) Then
              MoveFile(targetFile, Library.PrimaryRootFolder(targetFile, targetFile.Category), fromTo, targetFile.Category, Nothing)
            End If
          End If

          ' Read after any move, so the size and date come from the file at its current URL.
          Dim pathInfo As FileInfo = StorageManager.GetFileInfo(targetFile.Url)

          targetFile.FileSizeInBytes = pathInfo.Length

          If File.GetCodecFromUrl(targetFile.Url) = FileCodec.Mp3 Then
            targetFile.TagVersion = Settings.TaggingSettings.MetaData.SaveMp3AsFormat
          End If

          If Not Settings.TaggingSettings.PreserveTimestamp Then
            targetFile.DateModified = pathInfo.DateModified
          End If

          UpdateCache(targetFile)

          PluginManager.Notify(targetFile, PluginNotifyType.TagsChanged, True)
          If saveInfo.IsRatingChange Then PluginManager.Notify(targetFile, PluginNotifyType.RatingChanged, True)

          ' If the save changed the file's organised artwork link, the old URL is queued once for
          ' possible deletion.
          If oldLinkedFileUrl.IsEmpty = False AndAlso FileLocation.IsTempUrl(targetFile.Url) = False Then
            For Each pictureInfo As PictureInformation In targetFile.Artwork
              If (pictureInfo.Locations And PictureLocations.LinkToOrganisedCopy) = PictureLocations.LinkToOrganisedCopy Then
                If pictureInfo.LinkedFileUrl <> oldLinkedFileUrl Then
                  Dim deReferencedArtwork As Boolean = False

                  For i As Integer = dereferencedArtworkList.Count - 1 To 0 Step -1
                    If dereferencedArtworkList(i).OriginalPictureUrl = oldLinkedFileUrl Then
                      deReferencedArtwork = True
                      Exit For
                    End If
                  Next

                  If deReferencedArtwork = False Then dereferencedArtworkList.Add(New FileArtworkLink(targetFile, oldLinkedFileUrl))
                End If
              End If
            Next
          End If
        End SyncLock

        Return FileSaveStatus.Success
      Catch ex As FormatException
        errorMessage = Localisation.GetTranslation("Main.msg.Vfaatstf-t", "Validation failed after attempting to save the file - the changes have not been saved.")
      Catch ex As InvalidDataException
        errorMessage = Localisation.GetTranslation("Main.msg.Vfaatstf-t", "Validation failed after attempting to save the file - the changes have not been saved.")
      Catch ex As IO.IOException
        ' A missing file or folder only shows a message. errorMessage stays Nothing, so no retry
        ' is offered and the file is rolled back.
        If TypeOf ex Is IO.DirectoryNotFoundException OrElse TypeOf ex Is FileNotFoundException Then
          If saveInfo.PromptFailure Then
            If disableUI = False Then
              ShowMessage(Localisation.GetTranslation("Main.msg.Fnfael", "File not found at expected location") + ":" + Environment.NewLine + targetFile.Url.Filename)
            End If
          End If
        Else
          errorMessage = ex.Message
        End If
      Catch ex As UnauthorizedAccessException
        ' If the file really is read-only, the prompt asks whether to save anyway. Choosing Retry
        ' clears the flag below before the next attempt.
        attributes = Win32.NativeIO.File.GetAttributes(targetFile.Url, True)

        If (attributes And FileAttributes.ReadOnly) <> FileAttributes.ReadOnly Then
          errorMessage = ex.Message
        Else
          isReadOnly = True
          errorMessage = Localisation.GetTranslation("Tag.msg.Tfirodyws", "Read-only file detected - do you still want to save the changes and update the file")
        End If
      Catch ex As NotSupportedException
        If saveInfo.PromptFailure Then
          If disableUI = False Then
            ShowMessage(String.Format(Localisation.GetTranslation("Main.msg.0Fnsfwt", "{0} files are not supported for tag writing"), targetFile.Url.FilenameExtension.ToUpper()))
          End If
        End If
      Catch ex As Exception
        ErrorHandler.LogError(ex)

        If saveInfo.PromptFailure Then
          If disableUI = False Then
            ShowMessage(Localisation.GetTranslation("Main.msg.Utsf", "Unable to save file:") + Environment.NewLine + targetFile.Url.Filename + Environment.NewLine + ex.Message)
          End If
        End If
      End Try

      ' The last argument suppresses the dialog when the UI is disabled or PromptFailure is off.
      ' The prompt then counts as a No, and the file is rolled back.
      If errorMessage IsNot Nothing AndAlso ShowFileSavePrompt(targetFile, errorMessage, MessageBoxButtons.RetryCancel, DialogResult.Retry, disableUI OrElse Not saveInfo.PromptFailure) Then
        If isReadOnly Then Win32.NativeIO.File.SetAttributes(targetFile.Url, attributes And Not FileAttributes.ReadOnly, False)
        Return FileSaveStatus.FailedRetry
      End If

      Try
        ' Discards the in-memory changes and refreshes the cache so the library matches what is on
        ' disk. Plugins hear of the rollback on the UI thread.
        saveInfo.File.Rollback(saveInfo.OriginalFile)
        UpdateCache(saveInfo.File)

        MusicBeeApplication.Invoke(Sub()
                                     PluginManager.Notify(saveInfo.File, PluginNotifyType.TagsChanged, False)
                                     If saveInfo.IsRatingChange Then PluginManager.Notify(saveInfo.File, PluginNotifyType.RatingChanged, False)
                                   End Sub)
      Catch ex2 As Exception
        ' if the file has already been removed from the database (e.g archived),
        ' unable to rollback, notify plugin or update cache due to losing reference in the background thread
      End Try

      Return FileSaveStatus.FailedAbort
    End Function

    Private Shared Sub ShowMessage(ByVal message As String)
      ' During shutdown or with the UI disabled, messages are logged rather than shown.
      If MusicBeeApplication.State = ApplicationState.Shutdown OrElse disableUI Then
        ErrorHandler.LogMessage(message)
      Else
        MusicBeeApplication.Invoke(Sub() MessageBox.Show(message))
      End If
    End Sub

    Private Shared Function ShowFileSavePrompt(ByVal targetFile As MediaFile, ByVal prompt As String, ByVal buttons As MessageBoxButtons, ByVal defaultButtons As DialogResult, ByVal disableUI As Boolean) As Boolean
      Dim result As DialogResult

      ' A logged prompt gives No, so callers treat it as a refusal.
      If MusicBeeApplication.State = ApplicationState.Shutdown OrElse disableUI Then
        ErrorHandler.LogMessage(prompt)
        result = DialogResult.No
      Else
        ' The default button is Button2 for No, or for Cancel with a two-button layout; Button3
        ' for Cancel with YesNoCancel; otherwise Button1. Example: RetryCancel with Retry as
        ' default gives Button1.
        MusicBeeApplication.Invoke(Sub() result = MessageBox.Show(targetFile.Url.Filename + ":" + Environment.NewLine + prompt, "", buttons, MessageBoxIcon.Exclamation, If(defaultButtons = DialogResult.No OrElse (defaultButtons = DialogResult.Cancel AndAlso buttons <> MessageBoxButtons.YesNoCancel), MessageBoxDefaultButton.Button2, If(defaultButtons = DialogResult.Cancel, MessageBoxDefaultButton.Button3, MessageBoxDefaultButton.Button1))))
      End If

      Return result = DialogResult.Yes OrElse result = DialogResult.Retry
    End Function

    ''' <summary>
    ''' Runs on a thread-pool thread. An exception escaping a timer callback would end the process,
    ''' so all exceptions are discarded here.
    ''' </summary>
    Private Shared Sub fileCleanupDelayTimer_Tick(ByVal state As Object)
      Try
        FinaliseCommitedFiles()
      Catch ex As Exception

      End Try
    End Sub

    Private Shared Sub FinaliseCommitedFiles()
      Dim fromTo As List(Of KeyValuePair(Of Url, Url))
      Dim dereferencedArtworkList As List(Of FileArtworkLink)

      SyncLock unsavedFromTo
        ' Snapshots and clears both lists under the lock, then commits outside it so new saves can
        ' add entries meanwhile. The commit runs only when at least one rename is pending.
        fromTo = New List(Of KeyValuePair(Of Url, Url))(unsavedFromTo)
        unsavedFromTo.Clear()

        dereferencedArtworkList = New List(Of FileArtworkLink)(unsavedDereferencedArtworkList)
        unsavedDereferencedArtworkList.Clear()
      End SyncLock

      If fromTo.Count > 0 Then FinaliseCommitedFiles(fromTo, dereferencedArtworkList)
    End Sub

    ''' <summary>
    ''' Commits renames, deletes each old artwork file that no file references any more, and tidies
    ''' organised folders. fileCleanupLock keeps these steps from interleaving between threads, and
    ''' any exception is discarded.
    ''' </summary>
    Private Shared Sub FinaliseCommitedFiles(ByVal fromTo As List(Of KeyValuePair(Of Url, Url)), ByVal dereferencedArtworkList As List(Of FileArtworkLink))
      Try
        SyncLock fileCleanupLock
          CommitRenamedFiles(fromTo)

          'Now delete any dereferenced artwork
          For i As Integer = 0 To dereferencedArtworkList.Count - 1
            With dereferencedArtworkList.Item(i)
              If IsArtworkReferenced(.OriginalPictureUrl) = False Then
                StorageManager.DeleteFilePicture(.File, .OriginalPictureUrl, False)
              End If
            End With
          Next

          CleanUpOrganisedFolders()
        End SyncLock
      Catch
      End Try
    End Sub

    ''' <summary>
    ''' Pairs a saved file with the organised-copy artwork URL it no longer links to.
    ''' </summary>
    Private Class FileArtworkLink
      Public File As MediaFile
      Public OriginalPictureUrl As Url
      Public Sub New(ByVal targetFile As MediaFile, ByVal pictureUrl As Url)
        MyBase.New()
        Me.File = targetFile
        Me.OriginalPictureUrl = pictureUrl
      End Sub
    End Class

    ''' <summary>
    ''' Result of one SaveFile call. FailedRetry asks the caller to attempt the same save again;
    ''' FailedAbort means the changes were rolled back.
    ''' </summary>
    Private Enum FileSaveStatus
      Success
      FailedRetry
      FailedAbort
    End Enum
  End Class

End Class
End Namespace
