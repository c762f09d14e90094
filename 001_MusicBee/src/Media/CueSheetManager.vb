' Keeps a shared cache of parsed cue sheets, keyed by the url of their parent file, and turns cue
' sheets into per-track MediaFile lists. GetFiles reads a .cue file from disk and points any .wav
' it names at an audio file with the same base name in that folder. It then builds either virtual
' tracks over one source file or one plain file per track. The lookup, add, update and remove
' methods all share the cache list under cacheLock and scan it from the end. Chapter methods read
' the FileCueSheet tag directly and never touch the cache.
Imports Win32
Namespace Media
Friend Class CueSheetManager
    ''' <summary>
    ''' A linear list of (parent url, sheet) pairs compared with Url "=". Each access takes
    ''' cacheLock, and a backward scan returns the most recently added match first.
    ''' </summary>
    Private Shared cache As	New List(Of KeyValuePair(Of Url, CueSheet))
    Private Shared cacheLock As New Object

    ''' <summary>
    ''' Returns Nothing when the .cue cannot be read or parsed. Single-file albums yield the sheet's
    ''' own track files, each with Origin set to the cue url. Otherwise it yields one untimed file
    ''' per track.
    ''' </summary>
    Public Shared Function GetFiles(ByVal cueSheetUrl As Url) As List(Of MediaFile)
        Dim sheet As CueSheet = GetCueSheetExternal(cueSheetUrl)
        If sheet Is Nothing Then Return Nothing
        Dim singleFileAlbum As Boolean = sheet.IsSingleFileAlbum

        ' Collects every .wav reference, at sheet level and track level. Only these references are
        ' candidates for redirection below.
        Dim wavSourceFiles As New HashSet(Of Url)(UrlComparer.OrdinalIgnoreCase)
        If String.Compare(sheet.SourceMusicFileUrl.FilenameExtension, ".wav", StringComparison.OrdinalIgnoreCase) = 0 Then wavSourceFiles.Add(sheet.SourceMusicFileUrl)
        For Each track As CueSheetTrack In sheet.Tracks
            If String.Compare(track.SourceMusicFileUrl.FilenameExtension, ".wav", StringComparison.OrdinalIgnoreCase) = 0 Then wavSourceFiles.Add(track.SourceMusicFileUrl)
        Next
        If wavSourceFiles.Count > 0 Then
            Dim urlSameFilename As New Dictionary(Of String, Url)(StringComparer.OrdinalIgnoreCase)
            ' A single-file album searches only names like "<source>.*" in the source folder,
            ' while other sheets search the whole folder. Neither search is recursive.
            For Each foundUrl As Url In If(singleFileAlbum, NativeIO.Directory.EnumerateUrls(sheet.SourceMusicFileUrl.FolderPath, String.Concat(sheet.SourceMusicFileUrl.FilenameWithoutExtension, ".*"), DirectorySearchOption.TopDirectoryOnly, False), NativeIO.Directory.EnumerateUrls(sheet.SourceMusicFileUrl.FolderPath, Nothing, DirectorySearchOption.TopDirectoryOnly, False))
                If File.IsAudioFile(foundUrl) Then
                    Dim filenameWithoutExt As String = foundUrl.FilenameWithoutExtension
                    ' The first audio file seen for a base name is kept unless a later one uses a
                    ' lossless codec, which replaces it. So if Album.mp3 is enumerated before a
                    ' lossless Album file, the lossless one wins, whatever the enumeration order
                    ' between lossless candidates.
                    If Not urlSameFilename.ContainsKey(filenameWithoutExt) Then
                        urlSameFilename.Add(filenameWithoutExt, foundUrl)
                    ElseIf File.IsLosslessCodec(File.GetCodecFromUrl(foundUrl)) Then
                        urlSameFilename(filenameWithoutExt) = foundUrl
                    End If
                End If
            Next
            For Each urlSourceFile As Url In wavSourceFiles
                Dim sourceFile As Url
                If urlSameFilename.TryGetValue(urlSourceFile.FilenameWithoutExtension, sourceFile) Then
                    ' A .wav with no same-named audio file is left unchanged.
                    If sheet.SourceMusicFileUrl = urlSourceFile Then sheet.SourceMusicFileUrl = sourceFile
                    For Each track As CueSheetTrack In sheet.Tracks
                        If track.SourceMusicFileUrl = urlSourceFile Then track.SourceMusicFileUrl = sourceFile
                    Next
                End If
            Next
        End If

        Dim files As New List(Of MediaFile)
        If singleFileAlbum Then
            ' One MediaFile spans the whole source file. It gets artwork and the cue text in
            ' FileCueSheet, and is written to the file cache before its per-track fields are
            ' cleared.
            Dim virtualFile As New MediaFile(sheet.SourceMusicFileUrl)
            AlbumArtworkManager.FindAndLinkArtwork({virtualFile}, False, Nothing)
            virtualFile(TagCode.FileCueSheet) = sheet.ToString
            FileManager.UpdateCache(virtualFile)
            ' These are cleared after UpdateCache, so only the copy handed to sheet.Load loses
            ' them.
            virtualFile(TagCode.Artist) = ""
            virtualFile(TagCode.Title) = ""
            virtualFile(TagCode.TrackNo) = ""
            virtualFile(TagCode.PlaybackStartTime) = ""
            virtualFile(TagCode.PlaybackEndTime) = ""
            ' The sheet's album artist and album only fill gaps left by the file's own tags.
            If virtualFile(TagCode.AlbumArtistTagged).Length = 0 Then virtualFile(TagCode.AlbumArtist) = sheet.AlbumArtist
            If Not virtualFile.AlbumHasValue Then virtualFile(TagCode.Album) = sheet.Album
            ' Sheet-level tags are applied last, so they override any value read from the file.
            For Each pair As TagCodeValuePair In sheet.Tags
                virtualFile(pair.Code) = pair.Value
            Next
            sheet.Load(virtualFile)
            Dim virtualFiles As MediaFile
            For i As Integer = 0 To sheet.Tracks.Count - 1
                virtualFiles = sheet.Tracks(i).File
                virtualFiles(TagCode.Origin) = cueSheetUrl.ToString
                files.Add(virtualFiles)
            Next
        Else
            ' A track's own source url takes precedence over the sheet-level one when it is set.
            Dim fileUrl As Url
            For i As Integer = 0 To sheet.Tracks.Count - 1
                fileUrl = sheet.SourceMusicFileUrl
                If Not sheet.Tracks(i).SourceMusicFileUrl.IsEmpty Then fileUrl = sheet.Tracks(i).SourceMusicFileUrl
                Dim virtualFile As New MediaFile(fileUrl)
                virtualFile(TagCode.Origin) = cueSheetUrl.ToString
                files.Add(virtualFile)
            Next
        End If
        Return files
    End Function


    ''' <summary>
    ''' Goes through GetCueSheet, so this may load and cache a sheet as a side effect.
    ''' </summary>
    Public Shared Function IsExternalCueSheet(ByVal parentFile As MediaFile) As Boolean
        Dim sheet As CueSheet = GetCueSheet(parentFile)
        Return sheet IsNot Nothing AndAlso sheet.Type = CueSheetType.External
    End Function

    ''' <summary>
    ''' Checks the cache only and never loads.
    ''' </summary>
    Public Shared Function IsCached(ByVal parentFile As MediaFile) As Boolean
        SyncLock cacheLock
            For i As Integer = cache.Count - 1 To 0 Step -1
                If cache(i).Key = parentFile.Url Then Return True
            Next
        End SyncLock
        Return False
    End Function
    ''' <summary>
    ''' Non-virtual files return Nothing without caching. Chapter sheets are loaded but neither
    ''' cached nor returned, so the next call loads them again.
    ''' </summary>
    Public Shared Function GetCueSheet(ByVal parentFile As MediaFile) As CueSheet
        Dim cueSheetUrl As Url = parentFile.Url
        SyncLock cacheLock
            For i As Integer = cache.Count - 1 To 0 Step -1
                If cache(i).Key = cueSheetUrl Then Return cache(i).Value
            Next
            If Not parentFile.IsVirtualFile Then Return Nothing

            Dim newCueSheet As New CueSheet
            newCueSheet.Load(parentFile)
            If newCueSheet.Type = CueSheetType.Chapter Then Return Nothing
            cache.Add(New KeyValuePair(Of Url, CueSheet)(cueSheetUrl, newCueSheet))
            Return newCueSheet
        End SyncLock
    End Function
    ''' <summary>
    ''' Any read or parse failure is swallowed and yields Nothing. Paths in the sheet resolve
    ''' against the .cue file's folder.
    ''' </summary>
    Public Shared Function GetCueSheetExternal(ByVal cueSheetUrl As Url) As CueSheet
        Try
            Dim content As String
            Using fs As IO.FileStream = NativeIO.File.OpenReadStream(cueSheetUrl, IO.FileShare.Read, IO.FileOptions.SequentialScan, False)
                content = StringHelper.GetTextFromStream(fs)
            End Using
            Dim sheet As New CueSheet With {.ExternalCueSheetUrl = cueSheetUrl}
            sheet.Parse(content, cueSheetUrl.FolderPath)
            sheet.Type = CueSheetType.External
            Return sheet
        Catch
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' This and the next three lookups never load. An uncached or non-virtual file gets the
    ''' default: 0, Unknown, 0 or Date.MinValue.
    ''' </summary>
    Public Shared Function GetCueSheetAudioTrackCount(ByVal parentFile As MediaFile) As Integer
        If parentFile.IsVirtualFile Then
            Dim cueSheetUrl As Url = parentFile.Url
            SyncLock cacheLock
                For i As Integer = cache.Count - 1 To 0 Step -1
                    If cache(i).Key = cueSheetUrl Then Return cache(i).Value.AudioTrackCount
                Next
            End SyncLock
        End If
        Return 0
    End Function
    Public Shared Function GetCueSheetAlbumPlayed(ByVal parentFile As MediaFile) As AlbumPlayedStatus
        If parentFile.IsVirtualFile Then
            Dim cueSheetUrl As Url = parentFile.Url
            SyncLock cacheLock
                For i As Integer = cache.Count - 1 To 0 Step -1
                    If cache(i).Key = cueSheetUrl Then Return cache(i).Value.AlbumPlayed
                Next
            End SyncLock
        End If
        Return AlbumPlayedStatus.Unknown
    End Function
    Public Shared Function GetCueSheetTotal(ByVal parentFile As MediaFile, ByVal field As TagCode) As Integer
        If parentFile.IsVirtualFile Then
            Dim cueSheetUrl As Url = parentFile.Url
            SyncLock cacheLock
                For i As Integer = cache.Count - 1 To 0 Step -1
                    ' The sheet's TagCode indexer supplies the per-field total.
                    If cache(i).Key = cueSheetUrl Then Return cache(i).Value(field)
                Next
            End SyncLock
        End If
        Return 0
    End Function
    Public Shared Function GetDateLastPlayed(ByVal parentFile As MediaFile) As Date
        If parentFile.IsVirtualFile Then
            Dim cueSheetUrl As Url = parentFile.Url
            SyncLock cacheLock
                For i As Integer = cache.Count - 1 To 0 Step -1
                    If cache(i).Key = cueSheetUrl Then Return cache(i).Value.DateLastPlayed
                Next
            End SyncLock
        End If
        Return Date.MinValue
    End Function

    ''' <summary>
    ''' Parses the file's own FileCueSheet tag. Replacing an existing entry carries ratings and play
    ''' counts over from the old sheet's tracks.
    ''' </summary>
    Public Shared Function AddCueSheetToCache(ByVal parentFile As MediaFile) As CueSheet
        Dim cueSheetUrl As Url = parentFile.Url
        Dim sheet As New CueSheet
        sheet.Parse(parentFile(TagCode.FileCueSheet), parentFile.Url.FolderPath)
        SyncLock cacheLock
            For i As Integer = cache.Count - 1 To 0 Step -1
                If cache(i).Key = cueSheetUrl Then
                    Dim oldCueSheet As CueSheet = cache(i).Value
                    sheet.RestoreRatingAndPlayCount(oldCueSheet.Tracks)
                    cache(i) = New KeyValuePair(Of Url, CueSheet)(cueSheetUrl, sheet)
                    Return sheet
                End If
            Next
            cache.Add(New KeyValuePair(Of Url, CueSheet)(cueSheetUrl, sheet))
        End SyncLock
        Return sheet
    End Function
    ''' <summary>
    ''' Opening the .cue is not guarded, so I/O errors reach the caller. The sheet is cached under
    ''' the audio file's url, not the cue url.
    ''' </summary>
    Public Shared Sub AddCueSheetToCache(ByVal parentFile As MediaFile, ByVal cueSheetUrl As Url)
        Dim audioTrackUrl As Url = parentFile.Url
        Dim cueSheetToText As String
        Using fs As IO.FileStream = NativeIO.File.OpenReadStream(cueSheetUrl, IO.FileShare.Read, IO.FileOptions.SequentialScan, False)
            cueSheetToText = StringHelper.GetTextFromStream(fs)
        End Using
        ' The raw .cue text is stored with a ChrW(2) prefix so that sheet.Load can read it from
        ' the tag.
        parentFile(TagCode.FileCueSheet) = ChrW(2) & cueSheetToText
        Dim sheet As New CueSheet() With {.ExternalCueSheetUrl = cueSheetUrl}
        ' A sheet that fails to load, or does not cover a single file, is rejected. Its tag is
        ' emptied so no half-applied cue text remains.
        If Not sheet.Load(parentFile) OrElse Not sheet.IsSingleFileAlbum Then
            parentFile(TagCode.FileCueSheet) = ""
            Return
        End If
        sheet.ExternalCueSheetUrl = cueSheetUrl
        sheet.Type = CueSheetType.External
        ' Re-set after Load so the tag persisted by UpdateCache holds exactly the prefixed .cue
        ' text.
        parentFile(TagCode.FileCueSheet) = ChrW(2) & cueSheetToText
        FileManager.UpdateCache(parentFile)

        SyncLock cacheLock
            For i As Integer = cache.Count - 1 To 0 Step -1
                If cache(i).Key = audioTrackUrl Then
                    sheet.RestoreRatingAndPlayCount(cache(i).Value.Tracks)
                    cache(i) = New KeyValuePair(Of Url, CueSheet)(audioTrackUrl, sheet)
                    Return
                End If
            Next
            cache.Add(New KeyValuePair(Of Url, CueSheet)(audioTrackUrl, sheet))
        End SyncLock
    End Sub
    ''' <summary>
    ''' Given fromUrl, the entry found under it is re-keyed to parentFile's url; otherwise lookup
    ''' uses parentFile's url. If nothing matches, a sheet is loaded from parentFile and cached.
    ''' </summary>
    Public Shared Sub UpdateCueSheet(ByVal parentFile As MediaFile, Optional ByVal fromUrl As Url = Nothing)
        Dim fromUrlIsSet As Boolean = Not fromUrl.IsEmpty
        If Not fromUrlIsSet Then fromUrl = parentFile.Url
        Dim sheet As CueSheet = Nothing
        SyncLock cacheLock
            For i As Integer = cache.Count - 1 To 0 Step -1
                If cache(i).Key = fromUrl Then
                    sheet = cache(i).Value
                    If Not fromUrlIsSet Then Exit For
                    cache(i) = New KeyValuePair(Of Url, CueSheet)(parentFile.Url, sheet)
                    Exit For
                End If
            Next
            If sheet Is Nothing Then
                sheet = New CueSheet()
                sheet.Load(parentFile)
                cache.Add(New KeyValuePair(Of Url, CueSheet)(parentFile.Url, sheet))
            End If
        End SyncLock
        ' Runs outside the lock on the shared cached sheet instance.
        sheet.Update(parentFile)
        ' Writing back happens only for external sheets when no fromUrl was given, and only if the
        ' .cue already exists. For example, Album.flac maps to Album.cue in the same folder.
        If sheet.Type = CueSheetType.External AndAlso Not fromUrlIsSet Then
            Dim cuesheetFileUrl As Url = FileLocation.BuildUrl(parentFile.Url.FolderPath, parentFile.Url.FilenameWithoutExtension & ".cue")
            If NativeIO.File.Exists(cuesheetFileUrl) Then
                Try
                    Using fs As IO.FileStream = NativeIO.File.OpenWriteStream(cuesheetFileUrl, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None, 4096, False)
                        Using sw As New IO.StreamWriter(fs)
                            ' Skips the first character of ToString, matching the one-character
                            ' prefix the FileCueSheet tag text carries. Write errors are logged,
                            ' not thrown.
                            sw.Write(sheet.ToString.Substring(1))
                        End Using
                    End Using
                Catch ex As Exception
                    ErrorHandler.LogError(ex)
                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' Removes only the last-added matching entry.
    ''' </summary>
    Public Shared Sub RemoveCueSheetFromCache(ByVal parentFile As MediaFile)
        SyncLock cacheLock
            Dim cueSheetUrl As Url = parentFile.Url
            For i As Integer = cache.Count - 1 To 0 Step -1
                If cache(i).Key = cueSheetUrl Then
                    cache.RemoveAt(i)
                    Exit For
                End If
            Next
        End SyncLock
    End Sub


    ''' <summary>
    ''' A leading ChrW(4) in the FileCueSheet tag marks chapters. An empty tag gives False.
    ''' </summary>
    Public Shared Function HasChapters(parentFile As MediaFile) As Boolean
        Dim value As String = parentFile(TagCode.FileCueSheet)
        Return value.Length > 0 AndAlso value(0) = ChrW(4)
    End Function
    ''' <summary>
    ''' Parse signals success by returning Nothing; any other result, or a tag without the chapter
    ''' marker, yields Nothing.
    ''' </summary>
    Public Shared Function GetChapters(parentFile As MediaFile) As ChapterInfo()
        Dim value As String = parentFile(TagCode.FileCueSheet)
        If value.Length > 0 AndAlso value(0) = ChrW(4) Then
            Dim sheet As New CueSheet
            If sheet.Parse(value, parentFile.Url.FolderPath) Is Nothing Then
                Dim tracks As List(Of CueSheetTrack) = sheet.Tracks
                Dim chapters(tracks.Count - 1) As ChapterInfo
                For i As Integer = 0 To tracks.Count - 1
                    Dim track As CueSheetTrack = tracks(i)
                    ' Each chapter lasts until the next one starts; the last runs to the file's
                    ' end. Starts at 0 and 90000 ms in a 200000 ms file give durations of 90000
                    ' and 110000.
                    chapters(i) = New ChapterInfo(track.StartTime, track.Title, New Duration(CInt(CType(If(i < tracks.Count - 1, tracks(i + 1).StartTime.MilliSeconds, parentFile.Duration.MilliSeconds), TimePoint) - track.StartTime)))
                Next
                Return chapters
            End If
        End If
        Return Nothing
    End Function

    ''' <param name="parentFile">Parent file of cue sheet</param>
    ''' <param name="cuesheetTrackIndex">1 based index</param>
    Public Shared Function GetFile(ByVal parentFile As MediaFile, ByVal cuesheetTrackIndex As Integer) As MediaFile
        Dim sheet As CueSheet = GetCueSheet(parentFile)
        If sheet Is Nothing Then Return parentFile
        ' Offsets the argument by the first track's number less one. With a first TrackNo of 3, an
        ' argument of 5 gives index 3. Indexes outside 0 to Count - 1 return parentFile itself.
        Dim index As Integer = cuesheetTrackIndex - (sheet.Tracks(0).TrackNo - 1)
        Return If(index < 0 OrElse index >= sheet.Tracks.Count, parentFile, sheet.Tracks(index).File)
    End Function
    Public Shared Function GetSplitFiles(ByVal parentFile As MediaFile) As List(Of MediaFile)
        Dim sheet As CueSheet = GetCueSheet(parentFile)
        ' Without a sheet, the parent file stands alone as a one-item list.
        If sheet IsNot Nothing Then Return sheet.GetFiles() Else Return New List(Of MediaFile)({parentFile})
    End Function
End Class
End Namespace
