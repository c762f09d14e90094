' Keeps a process-wide, lock-guarded list of CueSheet objects keyed by media file path, and
' provides the operations that load, attach, save, rekey and drop those entries. GetOrLoadCue is
' the loading path: it checks the list first, then builds a sheet from the media item and caches
' it only when it passes its validity checks. The Get... helpers go through GetCachedCue instead
' and return fallback values when nothing is cached yet. AttachCueSheet, LoadCueFromFile and
' SaveCueSheet replace or add entries, and when an earlier entry exists they carry its track data
' across with CopyTrackData. ListCueSourceFiles and ReadCueFile work on standalone .cue files and
' never touch the list.
Imports System.IO
Imports MusicBee.Media

Friend NotInheritable Class CueSheetCache

   ''' <summary>
   ''' Entries are appended and searched from the end, so when a path appears more than once the
   ''' latest entry wins. Every read or write of this list happens inside SyncLock _cacheLock.
   ''' </summary>
   Private Shared ReadOnly _cache As New List(Of KeyValuePair(Of FilePath2, CueSheet))
   Private Shared ReadOnly _cacheLock As New Object

   ''' <summary>
   ''' Returns the audio files a cue file points at, in track order, after swapping each .wav
   ''' reference for a same-named file found beside the track file. Unreadable or unclean sheets
   ''' raise InvalidDataException rather than returning an empty list.
   ''' </summary>
   Public Shared Function ListCueSourceFiles( _
            ByVal cueFile As FilePath2) _
         As List(Of FilePath2)
      Dim zFiles As New List(Of FilePath2)
      Dim zCue As CueSheet = ReadCueFile(cueFile)

      If zCue Is Nothing OrElse Not zCue.IsClean Then
         Throw New InvalidDataException()
      End If

      ' A shared sheet yields one file, TrackFile. Otherwise each track names its own file in
      ' Folder.
      Dim isShared As Boolean = zCue.HasSharedFile
      ' The set uses PathComparer2, so a .wav named by several tracks is handled once.
      Dim wavFiles As New HashSet(Of FilePath2)(PathComparer2.Instance)

      If String.Compare(zCue.TrackFile.GetExtension, ".wav", StringComparison.OrdinalIgnoreCase) = 0 Then
         wavFiles.Add(zCue.TrackFile)
      End If
      For Each cueTrack As TrackRange In zCue.Tracks
         If String.Compare(cueTrack.Folder.GetExtension, ".wav", StringComparison.OrdinalIgnoreCase) = 0 Then
            wavFiles.Add(cueTrack.Folder)
         End If
      Next

      ' .wav references are matched again by base name only. For example, a sheet naming 01.wav
      ' picks up a file named 01 with another extension in that folder, as long as TagReader.gfb
      ' accepts it.
      If wavFiles.Count > 0 Then
         Dim filesByName As New Dictionary(Of String, FilePath2)(17, StringComparer.OrdinalIgnoreCase)

         ' A shared sheet only needs candidates named like TrackFile with any extension. Otherwise
         ' every file in the top level of TrackFile's folder is scanned, because each track may
         ' name a different file.
         For Each zFound As FilePath2 In If(isShared, _
               FileServices.FileServices.FileSearch.yrh(zCue.TrackFile.GetDirectory, zCue.TrackFile.GetNameWithoutExtension & ".*", FileServices.SearchOption.TopDirectoryOnly, False), _
               FileServices.FileServices.FileSearch.yrh(zCue.TrackFile.GetDirectory, Nothing, FileServices.SearchOption.TopDirectoryOnly, False))
            If TagReader.gfb(zFound) Then
               Dim zName As String = zFound.GetNameWithoutExtension
               ' Keys compare case-insensitively. The first accepted file for each base name is
               ' kept, unless a later one passes TagReader.gfw(TagReader.ggf(...)), in which case
               ' the later one replaces it.
               If Not filesByName.ContainsKey(zName) Then
                  filesByName.Add(zName, zFound)
               ElseIf TagReader.gfw(TagReader.ggf(zFound)) Then
                  filesByName.Item(zName) = zFound
               End If
            End If
         Next

         Dim zReplacement As FilePath2
         For Each zWavFile As FilePath2 In wavFiles
            If filesByName.TryGetValue(zWavFile.GetNameWithoutExtension, zReplacement) Then
               ' Replacement is by equality with the original .wav path and applies to TrackFile
               ' and to every track's Folder. It changes only this freshly read sheet.
               If zCue.TrackFile = zWavFile Then
                  zCue.TrackFile = zReplacement
               End If
               For Each zTrack As TrackRange In zCue.Tracks
                  If zTrack.Folder = zWavFile Then
                     zTrack.Folder = zReplacement
                  End If
               Next
            End If
         Next
      End If

      If isShared Then
         zFiles.Add(zCue.TrackFile)

      Else
         ' Tracks with an empty Folder fall back to TrackFile, but only the first of them adds it.
         ' For example, Folders [empty, b.flac, empty] give [TrackFile, b.flac].
         Dim HasRootTrack As Boolean = False
         For i As Integer = 0 To zCue.Tracks.Count - 1
            Dim zFile As FilePath2 = zCue.Tracks(i).Folder
            If zFile.IsEmpty Then
               If Not HasRootTrack Then
                  HasRootTrack = True
                  zFile = zCue.TrackFile
               Else
                  Continue For
               End If
            End If
            zFiles.Add(zFile)
         Next
      End If

      Return zFiles
   End Function

   ''' <summary>
   ''' Loads the sheet if needed and returns True only when one is obtained and its SheetMode is
   ''' CueMode.aejx, the mode that ReadCueFile and LoadCueFromFile assign.
   ''' </summary>
   Public Shared Function HasCueSheet( _
            ByVal mediaItem As MediaFile) As Boolean
      Dim zLayer As CueSheet = GetOrLoadCue(mediaItem)
      Return zLayer IsNot Nothing AndAlso zLayer.SheetMode = CueMode.aejx
   End Function

   ''' <summary>
   ''' A cache hit returns at once, before the IsCueBacked check. On a miss, a sheet that comes out
   ''' Invalid or fails the duration check returns Nothing without being cached, so it is rebuilt on
   ''' every call. Building runs while the lock is held.
   ''' </summary>
   Public Shared Function GetOrLoadCue( _
            ByVal mediaItem As MediaFile) _
         As CueSheet
      Dim zFile As FilePath2 = mediaItem.Path

      SyncLock _cacheLock
         For i As Integer = _cache.Count - 1 To 0 Step -1
            If _cache(i).Key = zFile Then
               Return _cache(i).Value
            End If
         Next

         If Not mediaItem.IsCueBacked Then
            Return Nothing
         End If

         Dim zLayer As New CueSheet
         zLayer.ApplyToMediaItems(mediaItem)
         If zLayer.SheetMode = CueMode.Invalid Then
            Return Nothing
         End If

         ' A shared-file sheet is rejected when its last track ends more than 10000 past
         ' mediaItem.Duration.Milliseconds. For example, a duration of 300000 allows a last end
         ' time up to 310000, and 310001 fails.
         If zLayer.HasSharedFile AndAlso zLayer.Tracks(zLayer.Tracks.Count - 1).GetEndTime._milliseconds > mediaItem.Duration.Milliseconds + 10000 Then
            Return Nothing
         End If

         _cache.Add(New KeyValuePair(Of FilePath2, CueSheet)(zFile, zLayer))
         Return zLayer
      End SyncLock
   End Function

   ''' <summary>
   ''' Any failure while opening, reading or parsing returns Nothing instead of throwing. A
   ''' successful read gets AlbumFile set to the cue file and mode CueMode.aejx, and the cue file's
   ''' folder is passed to ParseCueText as its base directory.
   ''' </summary>
   Public Shared Function ReadCueFile( _
            ByVal cueFile As FilePath2) _
         As CueSheet
      Try
         Dim cueText As String
         Using fs As FileStream = FileServices.FileServices.FileService.yqj(cueFile, FileShare.Read, FileOptions.SequentialScan, False)
            cueText = TextUtilities.ReadTextStream(fs)
         End Using

         Dim cue As New CueSheet With {
            .AlbumFile = cueFile
         }

         cue.ParseCueText(cueText, cueFile.GetDirectory)
         cue.SheetMode = CueMode.aejx
         Return cue

      Catch
         Return Nothing
      End Try
   End Function

   ''' <summary>
   ''' Lookup only: this never loads or caches anything. It returns Nothing for items that are not
   ''' cue-backed, even when an entry exists for their path.
   ''' </summary>
   Private Shared Function GetCachedCue( _
            ByVal mediaItem As MediaFile) _
         As CueSheet
      If mediaItem.IsCueBacked Then
         Dim zFile As FilePath2 = mediaItem.Path

         SyncLock _cacheLock
            For i As Integer = _cache.Count - 1 To 0 Step -1
               If _cache(i).Key = zFile Then
                  Return _cache(i).Value
               End If
            Next
         End SyncLock
      End If

      Return Nothing
   End Function

   ''' <summary>
   ''' Returns 0 when nothing is cached. A cached sheet whose mode is Invalid reports 1 instead of
   ''' its TrackTotal.
   ''' </summary>
   Public Shared Function GetCueTrackTotal( _
            ByVal mediaItem As MediaFile) _
         As Integer
      Dim zLayer As CueSheet = GetCachedCue(mediaItem)

      If zLayer IsNot Nothing Then
         Return If(zLayer.SheetMode <> CueMode.Invalid, zLayer.TrackTotal, 1)
      End If
      Return 0
   End Function

   ''' <summary>
   ''' Falls back to PlayedState.Album when nothing is cached.
   ''' </summary>
   Public Shared Function GetCueFormat( _
            ByVal mediaItem As MediaFile) _
         As PlayedState

      Dim zLayer As CueSheet = GetCachedCue(mediaItem)
      Return If(zLayer IsNot Nothing, zLayer.ClassifyLayout,
                PlayedState.Album)
   End Function

   ''' <summary>
   ''' Sums the tag over the sheet's tracks through SumTagAcrossTracks, or returns 0 when nothing is
   ''' cached.
   ''' </summary>
   Public Shared Function GetCueTag( _
            ByVal mediaItem As MediaFile,
            ByVal tag As TagCode) _
         As Integer
      Dim zLayer As CueSheet = GetCachedCue(mediaItem)

      Return If(zLayer IsNot Nothing, zLayer.SumTagAcrossTracks(tag), 0)
   End Function

   ''' <summary>
   ''' Yields the default Date value when nothing is cached.
   ''' </summary>
   Public Shared Function GetCueLastWriteTime( _
            ByVal mediaItem As MediaFile) _
         As Date
      Dim zLayer As CueSheet = GetCachedCue(mediaItem)

      Return If(zLayer IsNot Nothing, zLayer.GetLatestDate, Nothing)
   End Function

   ''' <summary>
   ''' Converts the item's 1-based track number to a zero-based index, so track 3 passes 2. Without
   ''' a cached sheet the position comes back unchanged.
   ''' </summary>
   Public Shared Function GetCueTrackIndexOr( _
            ByVal mediaItem As MediaFile,
            ByVal position As Integer) _
         As Integer
      Dim zLayer As CueSheet = GetCachedCue(mediaItem)

      Return If(zLayer IsNot Nothing, zLayer.GetAbsoluteFrame(mediaItem.GetTrackNumber - 1, position), position)
   End Function

   ''' <summary>
   ''' Uses the same index conversion as GetCueTrackIndexOr but asks the sheet for the position
   ''' within the track.
   ''' </summary>
   Public Shared Function GetCueTrackValueOr( _
            ByVal mediaItem As MediaFile,
            ByVal position As Integer) _
         As Integer
      Dim zLayer As CueSheet = GetCachedCue(mediaItem)

      Return If(zLayer IsNot Nothing, zLayer.GetPositionInTrack(mediaItem.GetTrackNumber - 1, position), position)
   End Function

   ''' <summary>
   ''' Passes trackIndex through as given. A result of -1 signals that no sheet is cached.
   ''' </summary>
   Public Shared Function LocateCueTrack( _
            ByVal mediaItem As MediaFile,
            ByVal trackIndex As Integer,
            ByVal position As Integer) _
         As Integer
      Dim zLayer As CueSheet = GetCachedCue(mediaItem)

      Return If(zLayer IsNot Nothing, zLayer.GetPositionPercent(trackIndex, position), -1)
   End Function

   ''' <summary>
   ''' Builds a new sheet from the FileCueSheet tag text, parsing it outside the lock, and swaps it
   ''' in for this path. When an entry already exists, its tracks are copied into the new sheet
   ''' first so their data survives the re-parse.
   ''' </summary>
   Public Shared Function AttachCueSheet( _
            ByVal mediaItem As MediaFile) As CueSheet
      Dim zFile As FilePath2 = mediaItem.Path
      Dim zNewLayer As New CueSheet
      Dim zCueSheet As String = mediaItem.GetTagValue(TagCode.FileCueSheet)

      zNewLayer.ParseCueText(zCueSheet, zFile.GetDirectory)

      SyncLock _cacheLock
         For i As Integer = _cache.Count - 1 To 0 Step -1
            If _cache(i).Key = zFile Then
               With _cache(i).Value
                  zNewLayer.CopyTrackData(.Tracks)
                  _cache(i) = New KeyValuePair(Of FilePath2, CueSheet)(zFile, zNewLayer)
                  Return zNewLayer
               End With
            End If
         Next

         _cache.Add(New KeyValuePair(Of FilePath2, CueSheet)(zFile, zNewLayer))
         Return zNewLayer
      End SyncLock
   End Function

   ''' <summary>
   ''' Stores the cue file's text on the media item with a ChrW(2) prefix and keeps it only if the
   ''' item then yields a valid shared-file sheet. Otherwise the tag is blanked and nothing is saved
   ''' or cached. Errors opening the file are not caught here.
   ''' </summary>
   Public Shared Sub LoadCueFromFile( _
            ByVal mediaItem As MediaFile,
            ByVal cueFile As FilePath2)
      Dim zFile As FilePath2 = mediaItem.Path
      Dim cueText As String
      Using fs As FileStream = FileServices.FileServices.FileService.yqj(cueFile, FileShare.Read, FileOptions.SequentialScan, False)
         cueText = TextUtilities.ReadTextStream(fs)
      End Using

      mediaItem.SetTagValue(TagCode.FileCueSheet, ChrW(2) & cueText)

      Dim zNewLayer As New CueSheet With {
         .AlbumFile = cueFile
      }
      ' The tag is written before ApplyToMediaItems runs, and it is cleared again when that call
      ' fails or the sheet does not use a shared file.
      If Not zNewLayer.ApplyToMediaItems(mediaItem) OrElse Not zNewLayer.HasSharedFile Then
         mediaItem.SetTagValue(TagCode.FileCueSheet, "")
         Return
      End If

      zNewLayer.SheetMode = CueMode.aejx
      zNewLayer.AlbumFile = cueFile

      ' Metadata is saved only on the accepted path, and before the cache entry is updated.
      TrackLibrary.SaveMetadata(mediaItem)

      SyncLock _cacheLock
         For i As Integer = _cache.Count - 1 To 0 Step -1
            If _cache(i).Key = zFile Then
               ' Track data from the previous entry is carried into the new sheet before the new
               ' sheet replaces that entry.
               zNewLayer.CopyTrackData(_cache(i).Value.Tracks)
               _cache(i) = New KeyValuePair(Of FilePath2, CueSheet)(zFile, zNewLayer)
               Return
            End If
         Next

         _cache.Add(New KeyValuePair(Of FilePath2, CueSheet)(zFile, zNewLayer))
      End SyncLock
   End Sub

   ''' <summary>
   ''' With an empty sourceFile, the sheet cached for mediaItem's own path is used. With a
   ''' sourceFile, the entry cached under that path moves to mediaItem.Path, and a shared-file sheet
   ''' also repoints TrackFile and each of its media items there. A missing entry is built from
   ''' mediaItem and cached unless it is Invalid. For an aejx sheet, the sourceFile case only
   ''' updates AlbumFile to the .cue path beside the media file; the other case writes that file
   ''' when FileService.ypv returns True.
   ''' </summary>
   Public Shared Sub SaveCueSheet( _
            ByVal mediaItem As MediaFile,
            ByVal sourceFile As FilePath2)
      Dim zLayer As CueSheet = Nothing
      Dim ProjectAll As Boolean = Not sourceFile.IsEmpty

      If Not ProjectAll Then
         sourceFile = mediaItem.Path
      End If

      SyncLock _cacheLock
         For i As Integer = _cache.Count - 1 To 0 Step -1
            If _cache(i).Key = sourceFile Then
               zLayer = _cache(i).Value

               If ProjectAll Then
                  If zLayer.HasSharedFile Then
                     zLayer.TrackFile = mediaItem.Path
                     For Each zItem As MediaFile In zLayer.GetMediaItems
                        zItem.Path = mediaItem.Path
                     Next
                  End If
                  ' The entry is rekeyed even when the sheet has no shared file, so later lookups
                  ' by the new path find it.
                  _cache(i) = New KeyValuePair(Of FilePath2, CueSheet)(mediaItem.Path, zLayer)
               End If
               Exit For
            End If
         Next

         If zLayer Is Nothing Then
            zLayer = New CueSheet
            zLayer.ApplyToMediaItems(mediaItem)
            If zLayer.SheetMode <> CueMode.Invalid Then
               _cache.Add(New KeyValuePair(Of FilePath2, CueSheet)(mediaItem.Path, zLayer))
            End If
         End If
      End SyncLock

      ' Runs outside the lock on whichever sheet was found or built, including one left uncached
      ' because it was Invalid.
      zLayer.ApplyToMedia(mediaItem)

      If zLayer.SheetMode = CueMode.aejx Then
         Dim zCueSheetFile As FilePath2 = TempFiles.ResolveFile(mediaItem.Path.GetDirectory, mediaItem.Path.GetNameWithoutExtension & ".cue")

         If ProjectAll Then
            zLayer.AlbumFile = zCueSheetFile
            Return
         End If
         If FileServices.FileServices.FileService.ypv(zCueSheetFile) Then
            Try
               Using fs As FileStream = FileServices.FileServices.FileService.yqk(zCueSheetFile, FileMode.Create, FileAccess.Write, FileShare.None, 4096, False)
                  Using sw As New StreamWriter(fs)
                     ' The serialized sheet is written without its first character. Write errors
                     ' are logged and not rethrown.
                     sw.Write(zLayer.ToString.Substring(1))
                  End Using
               End Using
            Catch ex As Exception
               ErrorLog.WriteExceptionToLog(ex)
            End Try
         End If
      End If
   End Sub

   ''' <summary>
   ''' Loads the sheet if needed and applies it to the media item. It does nothing when no sheet is
   ''' available.
   ''' </summary>
   Public Shared Sub RefreshCueSheet(ByVal mediaItem As MediaFile)
      Dim zLayer As CueSheet = GetOrLoadCue(mediaItem)

      If zLayer IsNot Nothing Then
         zLayer.ApplyToMedia(mediaItem)
      End If
   End Sub

   ''' <summary>
   ''' Moves each cached entry whose key lies under oldFolder to the same relative place under
   ''' newFolder, so oldFolder\Disc1\a.flac becomes newFolder\Disc1\a.flac. The sheet's AlbumFile
   ''' and TrackFile move too, as do the paths of its media items that lie under oldFolder. The
   ''' sheet objects are kept and only the key pair is replaced.
   ''' </summary>
   Public Shared Sub RebaseCachedPaths( _
            ByVal oldFolder As FolderPath,
            ByVal newFolder As FolderPath)
      SyncLock _cacheLock
         For i As Integer = _cache.Count - 1 To 0 Step -1
            Dim zFile As FilePath2 = _cache(i).Key
            If oldFolder.IsUnderPathString(zFile) Then
               With _cache(i).Value
                  If Not .AlbumFile.IsEmpty Then
                     .AlbumFile = TempFiles.ResolveFile(newFolder, .AlbumFile.GetRelativeTo(oldFolder))
                  End If
                  If Not .TrackFile.IsEmpty Then
                     .TrackFile = TempFiles.ResolveFile(newFolder, .TrackFile.GetRelativeTo(oldFolder))
                  End If
                  For Each zItem As MediaFile In .GetMediaItems
                     If oldFolder.IsUnderPathString(zItem.Path) Then
                        zItem.Path = TempFiles.ResolveFile(newFolder, zItem.Path.GetRelativeTo(oldFolder))
                     End If
                  Next

                  _cache(i) = New KeyValuePair(Of FilePath2, CueSheet)(TempFiles.ResolveFile(newFolder, zFile.GetRelativeTo(oldFolder)), _cache(i).Value)
               End With
            End If
         Next
      End SyncLock
   End Sub

   ''' <summary>
   ''' Drops the cached sheet first, then blanks the cue sheet text and both playback time tags on
   ''' the item.
   ''' </summary>
   Public Shared Sub ClearCueSheet( _
            ByVal mediaItem As MediaFile)
      RemoveCachedCue(mediaItem)
      mediaItem.SetTagValue(TagCode.FileCueSheet, "")
      mediaItem.SetTagValue(TagCode.PlaybackStartTime, "")
      mediaItem.SetTagValue(TagCode.PlaybackEndTime, "")
   End Sub

   ''' <summary>
   ''' Removes at most one entry: the most recently added one for this path.
   ''' </summary>
   Public Shared Sub RemoveCachedCue(ByVal mediaItem As MediaFile)
      Dim zFile As FilePath2 = mediaItem.Path

      SyncLock _cacheLock
         For i As Integer = _cache.Count - 1 To 0 Step -1
            If _cache(i).Key = zFile Then
               _cache.RemoveAt(i)
               Exit For
            End If
         Next
      End SyncLock
   End Sub

   ''' <summary>
   ''' True only for a non-empty FileCueSheet tag whose first character is ChrW(4). A tag starting
   ''' with the ChrW(2) prefix that LoadCueFromFile writes does not count.
   ''' </summary>
   Public Shared Function HasEmbeddedCue(ByVal mediaItem As MediaFile) As Boolean
      Dim zCueSheet As String = mediaItem.GetTagValue(TagCode.FileCueSheet)

      Return zCueSheet.Length > 0 AndAlso zCueSheet.Chars(0) = ChrW(4)
   End Function

   ''' <summary>
   ''' Turns an embedded sheet, detected by the same ChrW(4) test as HasEmbeddedCue, into one
   ''' Segment per track that starts at the track's GetEndTime and carries its Artist. Returns
   ''' Nothing when the tag is not embedded or ParseCueText fails.
   ''' </summary>
   Public Shared Function BuildCueTracks( _
            ByVal mediaItem As MediaFile) _
         As Segment()
      Dim zCueSheet As String = mediaItem.GetTagValue(TagCode.FileCueSheet)

      If zCueSheet.Length > 0 AndAlso zCueSheet.Chars(0) = ChrW(4) Then
         Dim cue As New CueSheet
         If cue.ParseCueText(zCueSheet, mediaItem.Path.GetDirectory) Then
            Dim tracks As List(Of TrackRange) = cue.Tracks
            Dim zBounds(tracks.Count - 1) As Segment
            For i As Integer = 0 To tracks.Count - 1
               Dim track As TrackRange = tracks(i)

               ' Each length runs up to the next track's GetEndTime, and the last one runs to the
               ' media duration. For example, times 0, 180, 400 with a duration of 500 give
               ' lengths 180, 220 and 100, so consecutive segments abut.
               zBounds(i) = New Segment(track.GetEndTime(), track.Artist,
                  New Duration(CInt(CType(If(i < tracks.Count - 1, tracks(i + 1).GetEndTime._milliseconds, mediaItem.Duration.Milliseconds), PlaybackTime) - track.GetEndTime())))
            Next

            Return zBounds
         End If
      End If

      Return Nothing
   End Function

   ''' <summary>
   ''' Falls back to mediaItem itself when no sheet loads, when the sheet has no tracks, or when an
   ''' aejv sheet meets an item that already carries a TrackNo tag.
   ''' </summary>
   Public Shared Function GetCueTrackFile( _
            ByVal mediaItem As MediaFile,
            ByVal trackNumber As Integer) _
         As MediaFile
      Dim zLayer As CueSheet = GetOrLoadCue(mediaItem)

      If zLayer Is Nothing OrElse zLayer.TrackTotal = 0 OrElse (zLayer.SheetMode = CueMode.aejv AndAlso mediaItem.HasTagValue(TagCode.TrackNo)) Then
         Return mediaItem
      Else
         ' Offsets trackNumber by the first track's Position minus one, so a first Position of 5
         ' and a trackNumber of 7 give i = 3. An index outside the track list also returns
         ' mediaItem.
         Dim i As Integer = trackNumber - (zLayer.Tracks(0).Position - 1)

         Return If(i < 0 OrElse i >= zLayer.Tracks.Count,
                   mediaItem, zLayer.Tracks(i).aesk)
      End If
   End Function

   ''' <summary>
   ''' Uses the same fallback rules as GetCueTrackFile and returns a one-item list holding mediaItem
   ''' in that case.
   ''' </summary>
   Public Shared Function GetCueTrackList( _
            ByVal mediaItem As MediaFile) _
         As List(Of MediaFile)
      Dim zLayer As CueSheet = GetOrLoadCue(mediaItem)

      If zLayer IsNot Nothing AndAlso zLayer.TrackTotal > 0 AndAlso
         (zLayer.SheetMode <> CueMode.aejv OrElse Not mediaItem.HasTagValue(TagCode.TrackNo)) Then

         Return zLayer.GetMediaItems
      Else
         Return New List(Of MediaFile) From {
            mediaItem
         }
      End If
   End Function
End Class
