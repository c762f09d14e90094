' Presents a fixed or removable drive as a sync device backed by the ordinary file system,
' handling folder browsing, media scanning, moving and deleting track files, playlists and artwork
' files. The constructor reads the drive type once and sets _isRemovable, and most later methods
' branch on it. Removable drives record each created, moved or updated file in the folder cache
' from GetFolderCache and use the device's sync settings. Fixed drives instead save metadata
' through TrackLibrary or return old/new path pairs. _visitedPaths gathers paths written for
' DevicesOnly selections and is read back by CanWriteTo, and OnSyncStarting closes the folder
' cache before a sync.
Imports System.IO

Friend Class DriveMediaSource
	Inherits SyncDevice

#Region "Fields"
	''' <summary>
	''' Drive this source wraps; Nothing when constructed without a drive, which GetIcon and
	''' GetFreeSpace check for.
	''' </summary>
	Protected ReadOnly _drive As DriveInfo
	''' <summary>
	''' 96x96 icon built lazily by GetDefaultIcon and kept for the object's lifetime once set.
	''' </summary>
	Protected _largeIcon As Bitmap = Nothing
#End Region

#Region "Constructor"

	''' <summary>
	''' Order matters: LoadDriveDetails sets _isRemovable and _rootPath before _rootFolder is built
	''' from _rootPath, and ApplyDefaults must run after it because _preserveFolders copies
	''' _isRemovable. The sync options are created last, once every default is in place. With a
	''' Nothing drive, _targetFolder and _rootFolder are left unset.
	''' </summary>
	Public Sub New(drive As DriveInfo)

		_drive = drive
		If drive Is Nothing Then
			_deviceKind = DeviceKind.LocalDisk
			_isRemovable = True
		Else
			LoadDriveDetails(drive.DriveType)
			_targetFolder = New FolderPath(drive.RootDirectory.FullName)
			_rootFolder = New FolderPath(_rootPath)
		End If

		ApplyDefaults()
		_syncOptions = New OrganiserSettings(Me)
	End Sub

	''' <summary>
	''' Sets only the device kind; ApplyDefaults and the sync options are not run on this path.
	''' </summary>
	Public Sub New()
		_deviceKind = DeviceKind.Removable
	End Sub

#End Region

#Region "Private/protected methods"

	''' <summary>
	''' Baseline flags shared by every drive source; _pendingWork is later passed as the buffer
	''' size, in bytes, for sidecar write streams.
	''' </summary>
	Protected Sub ApplyDefaults()

		_connectionKind = FolderKind.Local
		_isFileSystem = True
		_verifyCopies = True
		_preserveFolders = _isRemovable
		_autoRefresh = True
		_ignoreErrors = True
		_allowDuplicates = True
		_resumePartial = True
		_showProgress = False
		_isCancelled = False
		_refreshAfterSync = True
		_queuedWork = 4096
		_pendingWork = 65536
	End Sub

	''' <summary>
	''' Works out the identity shown for the drive. A fixed drive uses its root, for example "C:\".
	''' A removable drive uses its volume label when one exists. Otherwise it uses the localised
	''' "Removable Disk" text plus the first character of the root, so a drive at "E:\" with no
	''' label becomes "Removable DiskE".
	''' </summary>
	Private Sub LoadDriveDetails(kind As DriveType)

		_isRemovable = (kind = DriveType.Removable)
		_deviceKind = If(_isRemovable, DeviceKind.Removable, DeviceKind.LocalDisk)
		_deviceId = _drive.RootDirectory.FullName

		If Not _isRemovable Then
			_rootPath = _deviceId
		Else
			Dim label = FileServices.FileServices.VolumeService.GetVolumeLabel(_deviceId)
			If Not String.IsNullOrEmpty(label) Then
				_rootPath = label
				_deviceId = _rootPath
			Else
				_rootPath = Localiser.GetText("Main.msg.ReDi", "Removable Disk")
				_deviceId = _rootPath & _deviceId(0)
			End If
			' Records the drive's total size in _bytesFree; this runs for removable drives only.
			_bytesFree = CULng(_drive.TotalSize)
		End If

		' Only removable drives get a name filter, equal to the final device id.
		_nameFilter = If(_isRemovable, _deviceId, Nothing)
	End Sub

	''' <summary>
	''' Clears per-sync state and closes any open folder cache before a new sync begins.
	''' </summary>
	Public NotOverridable Overrides Sub OnSyncStarting()
		ResetSyncState()

		If _folderCache IsNot Nothing Then _folderCache.Close()
		_folderCache = Nothing
	End Sub

	''' <summary>
	''' Fixed drives are never skipped. For a removable drive, the state is reset and the drive is
	''' ejected using the first character of the target path ("E:\" gives 'E'). The method returns
	''' True only if the eject tool reports success.
	''' </summary>
	Public Overrides Function ShouldSkipSync() As Boolean
		If Not _isRemovable Then Return False
		OnSyncStarting()

		Return EjectDriveLetter(_targetFolder.Path(0))
	End Function

	''' <summary>
	''' Runs RemoveDrive.exe with an argument such as "E:" and no window, blocking until it exits;
	''' exit code 0 counts as success. Process.Start throws if the executable cannot be found.
	''' </summary>
	Public Shared Function EjectDriveLetter(driveLetter As Char) As Boolean

		Using process = New Process

			process.StartInfo.FileName = "RemoveDrive.exe"
			process.StartInfo.CreateNoWindow = True
			process.StartInfo.UseShellExecute = False
			process.StartInfo.Arguments = driveLetter & ":"

			process.Start()
			process.WaitForExit()

			Return process.ExitCode = 0
		End Using

	End Function

	Public Overrides Function IsDeviceReady() As Boolean
		Return FileServices.FileServices.VolumeService.IsVolumeReady(CStr(_targetFolder))
	End Function

	''' <summary>
	''' When there is no drive or no root directory, the built-in fixed icon is preferred, falling
	''' back to the removable one. When built-in icons exist, the choice follows the drive type.
	''' Otherwise the shell folder icon is used, and any failure yields Nothing.
	''' </summary>
	Protected NotOverridable Overrides Function GetIcon() As Bitmap

		If _drive Is Nothing OrElse _drive.DriveType = DriveType.NoRootDirectory Then
			Return If(IconResources.FixedDriveIcon IsNot Nothing, IconResources.FixedDriveIcon, IconResources.RemovableDriveIcon)
		End If

		If IconResources.FixedDriveIcon IsNot Nothing Then
			Return If(_drive.DriveType <> DriveType.Removable, IconResources.FixedDriveIcon, IconResources.RemovableDriveIcon)
		End If

		Try
			Return FileServices.GetFolderIcon(_targetFolder, False)
		Catch
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Errors from the shell lookup are swallowed so the built-in large drive icon can be used
	''' instead.
	''' </summary>
	Public Overrides Function GetDefaultIcon() As Bitmap

		If _largeIcon IsNot Nothing Then Return _largeIcon

		Try
			_largeIcon = FileServices.GetFolderIcon(_targetFolder, New Size(96, 96), False)
		Catch
		End Try
		If _largeIcon Is Nothing Then _largeIcon = IconResources.LargeDriveIcon
		Return _largeIcon
	End Function

	''' <summary>
	''' Reports 0 rather than throwing when no drive is attached.
	''' </summary>
	Public Overrides Function GetFreeSpace() As ULong
		Return If(_drive Is Nothing, 0UL, CULng(_drive.AvailableFreeSpace))
	End Function
#End Region

#Region "Overridden methods"

	Public NotOverridable Overrides Function IsFolderUsable(folder As FolderPath) As Boolean
		Return FileServices.FileServices.FileSearch.FolderExists(folder)
	End Function

	''' <summary>
	''' An empty folder means "top level", whose only child is the drive's target folder. If
	''' enumeration throws, whatever was already collected is returned unsorted.
	''' </summary>
	Public NotOverridable Overrides Function GetSubFolders(folder As FolderPath) As List(Of FolderPath)
		Dim folders = New List(Of FolderPath)

		If folder.IsEmpty() Then
			folders.Add(_targetFolder)
		Else
			Try
				For Each entry In FileServices.FileServices.FileSearch.EnumerateFolders(folder)
					folders.Add(New FolderPath(entry.Location.ToString()))
				Next
				folders.Sort(PathComparer.Default)
			Catch
			End Try
		End If
		Return folders
	End Function

	''' <summary>
	''' Scans the folder and filters the results by media kind; files with an unset id are always
	''' dropped. Only MediaKind.None reaches the cue handling after the Select, where cue-backed
	''' files are expanded into their individual tracks. The other kinds add the scanned file as it
	''' is.
	''' </summary>
	Public NotOverridable Overrides Function GetItems(folder As FolderPath, kind As MediaKind, options As FileServices.SearchOption) As List(Of MediaFile)

		Dim file As MediaFile
		Dim results, scanned As List(Of MediaFile)
		Dim filePath As FilePath2
		Dim podcastFolder As FolderPath
		Dim audiobookFolder As FolderPath

		' The podcast and audiobook folders are only read for removable drives, and only removable
		' drives use them in the Music filter, so they are never read unassigned. Removable drives
		' also bypass the scan cache.
		If _isRemovable Then
			audiobookFolder = GetAudiobookFolder()
			podcastFolder = GetPodcastFolder()
			options = options Or FileServices.SearchOption.NoCache
		End If

		RaiseFolderChanged(folder)

		scanned = ScanService.ScanPath(folder, options, New ImportProgressCallback(AddressOf RaiseProgressCount)).Files

		' When TrackFiles is requested, every scanned path is remembered so CanWriteTo can later
		' refuse folders holding them.
		If (options And FileServices.SearchOption.TrackFiles) = FileServices.SearchOption.TrackFiles Then
			_visitedPaths.UnionWith(DragDropUtil.GetFilePaths(scanned))
		End If

		results = New List(Of MediaFile)

		For Each file In scanned
			If file.IsUnsetId() Then Continue For
			filePath = file.Path

			Select Case kind
				Case MediaKind.Music
					' AndAlso binds tighter than OrElse. Music therefore drops podcasts and videos
					' on any drive, and on removable drives it also drops files whose raw path
					' starts with the podcast or audiobook folder.
					If file.IsPodcast() OrElse TagReader.IsVideoFile(filePath) OrElse _isRemovable AndAlso (filePath.GetRaw().StartsWith(CStr(podcastFolder)) OrElse filePath.GetRaw().StartsWith(CStr(audiobookFolder))) Then Continue For
					results.Add(file)
					Continue For
				Case MediaKind.Podcast
					results.Add(file)
					Continue For
				Case MediaKind.AudioBook
					If file.IsPodcast() OrElse TagReader.IsVideoFile(filePath) Then Continue For
					results.Add(file)
					Continue For
				Case MediaKind.Video
					If file.IsPodcast() OrElse TagReader.IsVideoFile(filePath) = False Then Continue For
					results.Add(file)
					Continue For
				' An empty Case does not fall through in VB, so None leaves the Select and
				' continues to the cue expansion, while Case Else skips the file.
				Case MediaKind.None
				Case Else
					Continue For
			End Select

			If file.IsCueBacked() = False Then
				results.Add(file)
			Else
				results.AddRange(CueSheetCache.GetCueTrackList(file))
			End If
		Next

		Return results
	End Function

	Public NotOverridable Overrides Sub OnFolderCreated(folder As FolderPath)
		FileServices.FileServices.FileSearch.CreateFolder(folder, False)
	End Sub

	''' <summary>
	''' Items are read before the folder moves, because their source paths stop existing afterwards.
	''' MediaKind.None expands cue sheets, so one file can appear several times; the HashSet keeps
	''' one entry per path. Removable drives update the cache and return an empty list. Fixed drives
	''' return old/new pairs and save metadata only when an embedded artwork link was repointed.
	''' </summary>
	Public NotOverridable Overrides Function BuildRenameMap(source As FolderPath, target As FolderPath) As List(Of KeyValuePair(Of FilePath2, FilePath2))
		Dim files As List(Of MediaFile)
		Dim oldPath, newPath As FilePath2

		Dim renames = New List(Of KeyValuePair(Of FilePath2, FilePath2))
		files = GetItems(source, MediaKind.None, FileServices.SearchOption.Recursive)
		FileServices.FileServices.FileSearch.MoveFolder(source, target, False)

		Dim seen = New HashSet(Of FilePath2)(files.Count, PathComparer2.Instance)

		For Each file In files
			oldPath = file.Path
			If seen.Add(oldPath) = False Then Continue For

			Dim artworkMoved = False

			For i = 0 To file.Artwork.GetCount() - 1
				Dim link = file.Artwork(i)
				' Only artwork links with embedding whose file lies inside the moved folder are
				' repointed, keeping their position relative to the source.
				If link.HasEmbedding() AndAlso source.IsUnderPathString(link.GetPath()) Then
					artworkMoved = True
					link.SetPath(TempFiles.ResolveFile(target, CStr(link.GetPath().GetRelativeTo(source))))
					file.Artwork.SetAt(i, link)
				End If
			Next

			newPath = TempFiles.ResolveFile(target, CStr(oldPath.GetRelativeTo(source)))

			If _isRemovable Then
				file.Path = newPath
				GetFolderCache().Remove(oldPath)
				GetFolderCache().Add(file)
			Else
				If artworkMoved Then TrackLibrary.SaveMetadata(file)
				renames.Add(New KeyValuePair(Of FilePath2, FilePath2)(oldPath, newPath))
			End If
		Next

		Return renames
	End Function

	''' <summary>
	''' Moves every file except Thumbs.db from source to the matching relative path under target.
	''' Each media file is then rebuilt from a fresh scan of its new location. Its artwork links are
	''' repointed, and its size and modified time come from the moved file. The rebuilt entry goes
	''' to the folder cache on removable drives or is saved to the library on fixed ones.
	''' </summary>
	Public Sub ReindexThumbnails(source As FolderPath, target As FolderPath, isMove As Boolean)

		Dim file As MediaFile
		Dim sourceFile As FilePath2
		Dim sourceFiles = FileServices.FileServices.FileSearch.GetFiles(source, "*.*", FileServices.SearchOption.Recursive)

		For i = 0 To sourceFiles.Count - 1
			sourceFile = sourceFiles(i)
			If String.Compare(sourceFile.GetFileName(), "Thumbs.db", StringComparison.OrdinalIgnoreCase) = 0 Then Continue For

			Dim targetFile = TempFiles.ResolveFile(target, CStr(sourceFile.GetRelativeTo(source)))
			MoveFileWithAttributes(sourceFile, targetFile)

			If TagReader.IsMediaFile(sourceFile) Then
				Dim track = ScanService.GetTrackForFile(targetFile)

				file = New MediaFile

				track.CopyTagsTo(file, Not isMove)
				file.Path = targetFile

				For j = 0 To file.Artwork.GetCount() - 1
					Dim link = file.Artwork(j)
					If link.HasEmbedding() AndAlso source.IsUnderPathString(link.GetPath()) Then
						link.SetPath(TempFiles.ResolveFile(target, CStr(link.GetPath().GetRelativeTo(source))))
						file.Artwork.SetAt(j, link)
					End If
				Next

				Dim stamp = GetFileStamp(targetFile)

				file.SetFileSizeValue(stamp.Length)
				file.DateModified = stamp.Modified

				If _isRemovable Then
					GetFolderCache().Add(file)
				Else
					TrackLibrary.SaveMetadata(file)
				End If
			End If
		Next
	End Sub

	''' <summary>
	''' True only when a folder that exists and is not root-like holds nothing that would block
	''' writing. For DevicesOnly selections, the check is whether any remembered media path lies
	''' under it. Otherwise the check is the folder's direct entries.
	''' </summary>
	Public NotOverridable Overrides Function CanWriteTo(selection As TrackSelection, folder As FolderPath) As Boolean

		If folder.IsRootLike() OrElse FileServices.FileServices.FileSearch.FolderExists(folder) = False Then Return False

		If selection IsNot Nothing AndAlso selection.Source = ContextKind.DevicesOnly Then

			For Each visited In _visitedPaths
				If folder.IsUnderPathString(visited) AndAlso TagReader.IsMediaFile(visited) Then Return False
			Next

			Return True
		End If

		For Each entry In FileServices.FileServices.FileSearch.EnumerateEntries(folder)

			If (entry.Attributes And FileAttributes.Directory) = FileAttributes.Directory Then

				Dim subFolder As New FolderPath(entry.Location.ToString())

				' VB evaluates this as (selection lists the subfolder) OrElse (the subfolder has
				' no content). Any other subfolder makes the folder unwritable.
				If selection IsNot Nothing AndAlso selection.Categories.Contains(subFolder) OrElse Not HasContent(subFolder) Then Continue For
				Return False

			ElseIf Not IsIgnoredFile(entry.Location.GetFileName()) AndAlso (_isRemovable = False OrElse TagReader.IsMediaFile(entry.Location) OrElse TagReader.IsPlaylistFile(entry.Location)) Then
				Return False
			End If
		Next

		Return True
	End Function

	''' <summary>
	''' Depth-first search that returns True at the first file anywhere below the folder that
	''' IsIgnoredFile does not match. A tree holding only such artwork or Thumbs.db files counts as
	''' empty.
	''' </summary>
	Private Function HasContent(folder As FolderPath) As Boolean
		For Each entry In FileServices.FileServices.FileSearch.EnumerateEntries(folder)
			If (entry.Attributes And FileAttributes.Directory) <> FileAttributes.Directory Then
				If Not IsIgnoredFile(entry.Location.GetFileName()) Then Return True
				Continue For
			End If
			If Not HasContent(New FolderPath(entry.Location.ToString())) Then Continue For
			Return True
		Next

		Return False
	End Function

	''' <summary>
	''' Case-insensitive match on the listed names plus any name of the form AlbumArt_{...}.jpg, so
	''' "albumart_{x}_Large.JPG" is ignored too.
	''' </summary>
	Private Function IsIgnoredFile(fileName As String) As Boolean

		Return (String.Compare(fileName, "AlbumArtSmall.jpg", StringComparison.OrdinalIgnoreCase) = 0 OrElse String.Compare(fileName, "Thumbs.db", StringComparison.OrdinalIgnoreCase) = 0 OrElse String.Compare(fileName, "folder.jpg", StringComparison.OrdinalIgnoreCase) = 0 OrElse (fileName.StartsWith("AlbumArt_{", StringComparison.OrdinalIgnoreCase) AndAlso fileName.EndsWith(".jpg", StringComparison.OrdinalIgnoreCase)))
	End Function

	Public NotOverridable Overrides Sub RemoveFolders(folders As IEnumerable(Of FolderPath))

		For Each folder In folders
			FileServices.FileServices.FileSearch.DeleteFolder(folder, True)
		Next
	End Sub

	''' <summary>
	''' The SortedList keyed with PathComparer2 returns the playlists in path order. A duplicate
	''' key, or a playlist whose construction throws, is skipped by the empty Catch. Playlists on
	''' removable drives carry the device id in their key.
	''' </summary>
	Public NotOverridable Overrides Function GetPlaylists(folder As FolderPath) As List(Of PlaylistFile)

		Dim playlists = New SortedList(Of FilePath2, PlaylistFile)(PathComparer2.Instance)
		For Each path In FileServices.FileServices.FileSearch.FindFiles(folder, Nothing, FileServices.SearchOption.None, False)

			Try
				If Not TagReader.IsPlaylistFile(path) Then Continue For
				If TagReader.IsAutoPlaylistFile(path) Then
					playlists.Add(path, New SmartPlaylist2(path))
				Else
					playlists.Add(path, New PlaylistFile(New ViewKey(PlaylistKind.Playlist, path, If(_isRemovable = False, Nothing, _deviceId))))
				End If
			Catch
			End Try
		Next
		Return New List(Of PlaylistFile)(playlists.Values)
	End Function

	''' <summary>
	''' Always throws; this source has no child items under a file.
	''' </summary>
	Public NotOverridable Overrides Function GetChildItems(path As FilePath2) As List(Of MediaFile)
		Throw New InvalidOperationException
	End Function

	''' <summary>
	''' Removable drives use the sync settings' playlist format and fixed drives use the host
	''' default. An empty file is written first so the playlist exists on disk before the
	''' PlaylistFile for it is returned.
	''' </summary>
	Public NotOverridable Overrides Function CreatePlaylist(folder As FolderPath, name As String) As PlaylistFile

		Dim format As PlaylistFormat
		If _isRemovable Then
			format = _syncOptions.PlaylistFormat
		Else
			format = AppState.AppHost.DefaultPlaylistFormat
		End If

		Dim path = TempFiles.ResolveFile(folder, name & TagReader.GetPlaylistExtension(format))

		WriteSidecarFile(New TrackSelection, path, Nothing)

		Dim playlist = New PlaylistFile(New ViewKey(PlaylistKind.Playlist, path, If(_isRemovable = False, Nothing, _deviceId))) With {
			.Format = format
		}
		Return playlist
	End Function

	Public NotOverridable Overrides Sub SetPlaylistItems(playlist As PlaylistFile, items As List(Of MediaFile))

		playlist.Save(items)
	End Sub

	''' <summary>
	''' Moves the playlist's file to the given path, then renames the playlist and points its
	''' location at that path.
	''' </summary>
	Public NotOverridable Overrides Sub AddPlaylistEntry(playlist As PlaylistFile, path As FilePath2)

		FileServices.FileServices.FileService.MoveFile(playlist.GetPath(), path, False)
		playlist.SetName(path.GetNameWithoutExtension())
		playlist.Location.Source = path
	End Sub

	Public NotOverridable Overrides Sub DeletePlaylist(playlist As PlaylistFile)
		If FileServices.FileServices.FileService.FileExists(playlist.GetPath()) Then FileServices.FileServices.FileService.DeleteFile(playlist.GetPath(), False)
	End Sub

	Public NotOverridable Overrides Function CanRemoveFile(path As FilePath2) As Boolean
		Return FileServices.FileServices.FileService.FileExists(path)
	End Function

	''' <summary>
	''' True when the file carries the ReadOnly or System attribute.
	''' </summary>
	Public NotOverridable Overrides Function IsProtectedFile(path As FilePath2) As Boolean
		Dim attributes = FileServices.FileServices.FileService.GetAttributes(path, True)
		Return (attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly OrElse (attributes And FileAttributes.System) = FileAttributes.System
	End Function

	Public NotOverridable Overrides Function GetFileStamp(path As FilePath2) As FileStamp
		Return FileServices.FileServices.FileService.GetFileStamp(path)
	End Function

	Public NotOverridable Overrides Function GetLastModified(path As FilePath2) As Date
		Return FileServices.FileServices.FileService.GetLastWriteTime(path)
	End Function

	Public NotOverridable Overrides Sub SetFileStamp(path As FilePath2, stamp As FileStamp)
		FileServices.FileServices.FileService.SetFileStamp(path, stamp, False)
	End Sub

	''' <summary>
	''' Fixed drives always get a new MediaFile. Removable drives return the cached item, creating
	''' and caching one on a miss, so repeated calls for a path share one object.
	''' </summary>
	Public NotOverridable Overrides Function GetExistingItem(path As FilePath2) As MediaFile
		Dim file As MediaFile
		If _isRemovable = False Then Return New MediaFile(path)

		If GetFolderCache().TryGetItem(path, file) = False Then
			file = New MediaFile(path)
			GetFolderCache().Add(file)
		End If
		Return file
	End Function

	''' <summary>
	''' A missing file yields an empty list rather than an exception.
	''' </summary>
	Public NotOverridable Overrides Function GetArtwork(path As FilePath2) As List(Of PictureInfo)
		Dim pictures As List(Of PictureInfo)
		If FileServices.FileServices.FileService.FileExists(path) = False Then
			pictures = New List(Of PictureInfo)
		Else
			pictures = TagReader.ReadPictures(path)
		End If
		Return pictures
	End Function

	''' <summary>
	''' For a folder.jpg path, returns the items in that directory with a FolderThumb artwork link.
	''' For any other path, returns the cache's linked files plus items whose artwork link points at
	''' exactly that path. Each item is added at most once per loop through the inner Exit For.
	''' </summary>
	Public NotOverridable Overrides Function ListFiles(path As FilePath2) As List(Of FilePath2)

		Dim files As New List(Of FilePath2)
		If String.Compare(path.GetFileName(), "folder.jpg", StringComparison.OrdinalIgnoreCase) = 0 Then
			For Each item As MediaFile In GetItems(path.GetDirectory(), MediaKind.None, FileServices.SearchOption.None)
				For Each link In item.Artwork
					If (link.EmbedMode And ArtworkSource2.FolderThumb) = ArtworkSource2.FolderThumb Then
						files.Add(item.Path)
						Exit For
					End If
				Next
			Next
		Else
			files.AddRange(GetFolderCache().GetLinkedFiles(path))
			For Each item As MediaFile In GetItems(path.GetDirectory(), MediaKind.None, FileServices.SearchOption.None)
				For Each link In item.Artwork
					If link.GetPath() = path Then
						files.Add(item.Path)
						Exit For
					End If
				Next
			Next
		End If

		Return files
	End Function

	Public NotOverridable Overrides Function GetFileInfo(path As FilePath2) As ByteBuffer
		Return New ByteBuffer(FileServices.FileServices.FileService.ReadAllBytes(path))
	End Function

	''' <summary>
	''' DevicesOnly writes are remembered for CanWriteTo. With no data an empty file is created;
	''' otherwise the file is created or truncated and written using the _pendingWork buffer size.
	''' </summary>
	Public NotOverridable Overrides Sub WriteSidecarFile(selection As TrackSelection, path As FilePath2, Optional data As Byte() = Nothing)
		If selection IsNot Nothing AndAlso selection.Source = ContextKind.DevicesOnly Then _visitedPaths.Add(path)

		If data Is Nothing Then
			FileServices.FileServices.FileService.CreateEmptyFile(path, False)
		Else
			Using stream = OpenWriteStream(path, FileMode.Create, _pendingWork)
				stream.Write(data, 0, data.Length)
			End Using
		End If
	End Sub

	''' <summary>
	''' Moves a track to newPath and carries its artwork and same-named sidecar files with it. An
	''' ordinally identical path is a no-op. When the destination belongs to a Portable device, the
	''' whole operation is handed to that device.
	''' </summary>
	Public NotOverridable Overrides Sub ReplaceItem(selection As TrackSelection, file As MediaFile, newPath As FilePath2)

		Dim updated As MediaFile
		Dim picture As PictureInfo

		Dim oldPath = file.Path
		If String.Compare(oldPath.GetRaw(), newPath.GetRaw(), StringComparison.Ordinal) = 0 Then Return

		Dim device = DeviceRegistry.GetItemForPath(newPath)

		If device._connectionKind = FolderKind.Portable Then
			device.ReplaceItem(selection, file, newPath)
			Return
		End If

		Dim pictures As List(Of PictureInfo) = Nothing

		' Artwork is captured only when the directory changes and at least one link has embedding;
		' a same-folder rename keeps its links untouched.
		If newPath.GetDirectory() <> oldPath.GetDirectory() Then

			For Each link As ArtworkLink In file.Artwork
				If link.HasEmbedding() Then
					pictures = file.GetArtworkList()
					Exit For
				End If
			Next
		End If

		FileServices.FileServices.FileService.MoveFile(oldPath, newPath, False)

		If pictures IsNot Nothing Then

			updated = file.Clone()

			updated.Path = newPath

			' Links beyond the captured picture list are kept unchanged. Organised copies are
			' re-exported and repointed, and folder thumbs are written again. Linked source images
			' are copied to the same relative spot beside the new path, and the old locations are
			' queued for refresh.
			For i = 0 To updated.Artwork.GetCount() - 1
				Dim link = updated.Artwork(i)
				If i < pictures.Count Then
					picture = pictures(i)
					If link.MatchesLink(oldPath, ArtworkSource2.LinkToOrganisedCopy) Then
						TrackLibrary.QueueFolderRefresh(link.GetPath())
						link.SetPath(SaveArtworkFile(selection, updated, picture, False))
					Else
						If link.MatchesLink(oldPath, ArtworkSource2.FolderThumb) Then
							TrackLibrary.QueueFolderRefresh(TempFiles.GetFolderImage(file))
							SaveArtworkFile(selection, updated, picture, False)
						End If
						If link.MatchesLink(oldPath, ArtworkSource2.LinkToSource) Then
							Dim newFolder = newPath.GetDirectory(), linkPath = link.GetPath()
							Dim copyPath = TempFiles.ResolveFile(newFolder, CStr(linkPath.GetRelativeTo(oldPath.GetDirectory())))

							If picture.Data.IsEmpty() = False Then
								' The copy is written only when there is no selection or the
								' selection's TryAddUnique returns False for that path, and no
								' file already exists there.
								If selection Is Nothing OrElse selection.TryAddUnique(copyPath) = False Then
									If FileServices.FileServices.FileService.FileExists(copyPath) = False Then ImageLoader.SaveImage(picture.Data, copyPath)
								End If
							End If
							TrackLibrary.QueueFolderRefresh(link.GetPath())
							link.SetPath(copyPath)
						End If
					End If
				End If
				updated.Artwork.SetAt(i, link)
			Next
			file.Artwork = updated.Artwork
		End If

		file.Path = newPath
		' The wildcard also matches names with extra dots, so the base-name comparison excludes
		' them. For old path "track.mp3", "track.lrc" moves but "track.live.lrc" stays. Media
		' files are never treated as sidecars.
		For Each sidecar In FileServices.FileServices.FileSearch.GetFiles(oldPath.GetDirectory(), oldPath.GetNameWithoutExtension() & ".*", FileServices.SearchOption.None)
			If String.Compare(sidecar.GetNameWithoutExtension(), oldPath.GetNameWithoutExtension(), StringComparison.OrdinalIgnoreCase) <> 0 OrElse TagReader.IsMediaFile(sidecar) Then Continue For

			Dim sidecarPath = newPath
			sidecarPath.SetExtension(sidecar.GetExtension())
			FileServices.FileServices.FileService.MoveFile(sidecar, sidecarPath, True)
		Next

		file.DateModified = FileServices.FileServices.FileService.GetLastWriteTime(newPath)

		If _isRemovable Then
			GetFolderCache().Remove(oldPath)
			GetFolderCache().Add(file)
		End If
	End Sub

	''' <summary>
	''' Only targets on a Local device are accepted; anything else throws. File-system sources are
	''' cloned and their file moved to the target, while other sources build the item themselves.
	''' Artwork is then rewritten as in ReplaceItem, except linked source images keep only their
	''' file name in the target directory.
	''' </summary>
	Public NotOverridable Overrides Function CreateItem(selection As TrackSelection, source As MediaFile, target As FilePath2, preserveStats As Boolean, Optional pictures As List(Of PictureInfo) = Nothing) As MediaFile

		If DeviceRegistry.GetItemForPath(target)._connectionKind = FolderKind.Local Then
			If selection IsNot Nothing AndAlso selection.Source = ContextKind.DevicesOnly Then _visitedPaths.Add(target)

			Dim created As MediaFile
			If source.GetFileIdentity()._isFileSystem Then
				created = source.CloneForPlayback(target, preserveStats)

				Try
				Finally
					MoveFileWithAttributes(source.Path, target)
				End Try
			Else
				created = source.GetFileIdentity().CreateItem(selection, source, target, preserveStats, Nothing)
			End If

			Dim sourcePath = source.Path

			' When no pictures are passed, they are taken from the source only if one of its links
			' has embedding.
			If pictures Is Nothing Then
				For Each link In source.Artwork
					If link.HasEmbedding() Then
						pictures = source.GetArtworkList()
						Exit For
					End If
				Next
			End If

			Dim hasEmbedded = False

			If pictures IsNot Nothing Then
				For i As Integer = 0 To pictures.Count - 1
					If pictures(i).Descriptor.HasEmbedding() Then
						hasEmbedded = True
						Exit For
					End If
				Next
			End If

			If hasEmbedded Then

				For i = 0 To created.Artwork.GetCount() - 1
					Dim link As ArtworkLink = created.Artwork(i)
					' Links with no matching picture lose their embed mode rather than keeping a
					' path into the source location.
					If i >= pictures.Count Then
						link.EmbedMode = ArtworkSource2.None
					Else
						Dim picture = pictures(i)
						If link.MatchesLink(sourcePath, ArtworkSource2.LinkToOrganisedCopy) Then
							link.SetPath(SaveArtworkFile(selection, created, picture, False))
						Else
							If link.MatchesLink(sourcePath, ArtworkSource2.FolderThumb) Then SaveArtworkFile(selection, created, picture, False)
							If link.MatchesLink(sourcePath, ArtworkSource2.LinkToSource) Then
								Dim copyPath = TempFiles.ResolveFile(target.GetDirectory(), link.GetPath().GetFileName())

								If picture.Data.IsEmpty() = False Then
									If selection Is Nothing OrElse selection.TryAddUnique(copyPath) = False Then
										If FileServices.FileServices.FileService.FileExists(copyPath) = False Then ImageLoader.SaveImage(picture.Data, copyPath)
									End If
								End If

								link.SetPath(copyPath)
							End If
						End If
					End If
					created.Artwork.SetAt(i, link)
				Next

			End If

			If _isRemovable Then
				GetFolderCache().Add(created)
			End If
			Return created
		Else
			Throw New InvalidOperationException
		End If
	End Function

	''' <summary>
	''' Artwork files are saved before the pictures are written into the file's tags, and removable
	''' drives refresh the cached entry afterwards.
	''' </summary>
	Public NotOverridable Overrides Sub ApplyArtwork(selection As TrackSelection, file As MediaFile, pictures As List(Of PictureInfo))

		UpdateArtwork(selection, file, pictures)
		TagReader.WritePictures(file, pictures)
		If _isRemovable Then
			GetFolderCache().Add(file)
		End If
	End Sub

	''' <summary>
	''' Strips the embedded pictures from the file's tags; removable drives then re-record the file
	''' in the cache.
	''' </summary>
	Public NotOverridable Overrides Sub OnItemDeleted(file As MediaFile)

		TagReader.RemovePictures(file)

		If _isRemovable Then
			GetFolderCache().Add(file)
		End If
	End Sub

	''' <summary>
	''' The loop sits in Finally, so it always runs. A picture flagged as an organised copy goes
	''' only through SaveArtworkFile, which also handles its FolderThumb flag. A linked source image
	''' is rewritten only when its path is rooted, it has data, and the file is missing or its
	''' content differs.
	''' </summary>
	Public Overrides Sub UpdateArtwork(selection As TrackSelection, file As MediaFile, pictures As List(Of PictureInfo))
		Try

		Finally
			For i = 0 To pictures.Count - 1
				Dim picture = pictures(i)
				If (picture.Descriptor.EmbedMode And ArtworkSource2.LinkToOrganisedCopy) = ArtworkSource2.LinkToOrganisedCopy Then
					picture.Descriptor.SetPath(SaveArtworkFile(selection, file, picture, True))

					file.Artwork.SetAt(i, picture.Descriptor)
				Else
					If (picture.Descriptor.EmbedMode And ArtworkSource2.LinkToSource) = ArtworkSource2.LinkToSource Then
						Dim linkPath = picture.Descriptor.GetPath()
						If selection Is Nothing OrElse selection.TryAddUnique(linkPath) = False Then
							If picture.Data.HasData() AndAlso picture.Descriptor.GetPath().IsRooted() Then
								If FileServices.FileServices.FileService.FileExists(linkPath) = False OrElse PictureInfo.AreEqual(picture.Data, ImageLoader.LoadImage(linkPath)) = False Then
									ImageLoader.SaveImage(picture.Data, picture.Descriptor.GetPath())
								End If
							End If

						End If
					End If

					If (picture.Descriptor.EmbedMode And ArtworkSource2.FolderThumb) = ArtworkSource2.FolderThumb Then SaveArtworkFile(selection, file, picture, True)
				End If
			Next

		End Try

	End Sub

	''' <summary>
	''' Returns the organised-copy path, or FilePath2.Empty when that flag is not set; a folder
	''' thumb is written but its path is not returned.
	''' </summary>
	Private Function SaveArtworkFile(selection As TrackSelection, file As MediaFile, picture As PictureInfo, replaceExisting As Boolean) As FilePath2

		Dim result = FilePath2.Empty

		If picture IsNot Nothing Then

			Dim artworkPath As FilePath2
			' The lambda reads artworkPath when invoked, so artworkPath must be assigned before
			' each Invoke. When an existing file differs and replaceExisting is set, the artwork
			' cache key is invalidated first. An access-denied error, such as a read-only file,
			' clears the attributes to Normal and retries once.
			Dim updateFileOnDisk As MethodInvoker =
				Sub()
					If picture.Data.IsEmpty() = False AndAlso (selection Is Nothing OrElse selection.TryAddUnique(artworkPath) = False) Then
						If FileServices.FileServices.FileService.FileExists(artworkPath) = False Then
							If selection IsNot Nothing AndAlso selection.Source = ContextKind.DevicesOnly Then
								_visitedPaths.Add(artworkPath)
							End If
							ImageLoader.SaveImage(picture.Data, artworkPath)
						ElseIf replaceExisting AndAlso PictureInfo.AreEqual(picture.Data, ImageLoader.LoadImage(artworkPath)) = False Then
							Try
								ArtworkService2.ArtworkRetriever.InvalidateKey(artworkPath)
								ImageLoader.SaveImage(picture.Data, artworkPath)
							Catch ex As UnauthorizedAccessException
								FileServices.FileServices.FileService.SetAttributes(artworkPath, FileAttributes.Normal, False)
								ImageLoader.SaveImage(picture.Data, artworkPath)
							End Try
						End If
					End If
				End Sub

			If (picture.Descriptor.EmbedMode And ArtworkSource2.LinkToOrganisedCopy) = ArtworkSource2.LinkToOrganisedCopy Then
				' Removable drives use the sync settings' naming rules for items without an audio
				' category; every other case uses the global artwork naming rules.
				artworkPath = ArtworkService.ExportArtworkFile(file, picture, If(_isRemovable AndAlso file.HasAudioCategory() = False, _syncOptions.ArtworkNamingRules, TagSettings.ArtworkSettings.NamingRules))
				updateFileOnDisk.Invoke()
				result = artworkPath
			End If

			If (picture.Descriptor.EmbedMode And ArtworkSource2.FolderThumb) = ArtworkSource2.FolderThumb Then
				artworkPath = ArtworkService.ExtractArtworkFile(file, picture)
				updateFileOnDisk.Invoke()
			End If
		End If

		Return result
	End Function

	Public NotOverridable Overrides Sub OnItemUpdated(file As MediaFile)
		If _isRemovable Then GetFolderCache().Add(file)
	End Sub

	Public NotOverridable Overrides Sub MarkItemRemoved(file As MediaFile, recycle As Boolean)
		MarkItemRemoved(file.Path, recycle)
	End Sub

	''' <summary>
	''' After deleting or recycling, the path is dropped from _visitedPaths and, on removable
	''' drives, from the cache so later lookups don't find it.
	''' </summary>
	Public NotOverridable Overrides Sub MarkItemRemoved(path As FilePath2, recycle As Boolean)

		If recycle Then
			FileServices.FileServices.FileService.RecycleFile(path, False)
		Else
			FileServices.FileServices.FileService.DeleteFile(path, False)
		End If
		_visitedPaths.Remove(path)
		If _isRemovable Then GetFolderCache().Remove(path)
	End Sub

	''' <summary>
	''' Clears any existing file at the path, invalidating the track's cached artwork and forgetting
	''' the path first; nothing happens when no file is there.
	''' </summary>
	Public NotOverridable Overrides Sub SetItemPath(file As MediaFile, path As FilePath2)

		If FileServices.FileServices.FileService.FileExists(path) Then
			ArtworkService2.ArtworkRetriever.InvalidateTrack(file, False)
			_visitedPaths.Remove(path)
			FileServices.FileServices.FileService.DeleteFile(path, False)
		End If
	End Sub

	''' <summary>
	''' Other readers may open the file at the same time, but writers are refused.
	''' </summary>
	Public NotOverridable Overrides Function OpenSharedReadStream(path As FilePath2, options As FileOptions) As Stream
		Return FileServices.FileServices.FileService.OpenRead(path, FileShare.Read, options, False)
	End Function

	''' <summary>
	''' Despite the name, opens for read and write with no sharing, so the file is exclusively held
	''' until the stream is disposed.
	''' </summary>
	Public NotOverridable Overrides Function OpenReadStream(path As FilePath2) As Stream
		Return FileServices.FileServices.FileService.OpenFile(path, FileMode.Open, FileAccess.ReadWrite, FileShare.None, 4096, False)
	End Function

	Public NotOverridable Overrides Function OpenItemStream(file As MediaFile, mode As FileMode, bufferSize As Integer) As Stream
		Return FileServices.FileServices.FileService.OpenFile(file.Path, mode, FileAccess.Write, FileShare.None, bufferSize, False)
	End Function

	Public NotOverridable Overrides Function OpenWriteStream(path As FilePath2, mode As FileMode, bufferSize As Integer) As Stream
		Return FileServices.FileServices.FileService.OpenFile(path, mode, FileAccess.Write, FileShare.None, bufferSize, False)
	End Function

	''' <summary>
	''' Shared helper for exclusive write streams with a 65536-byte buffer.
	''' </summary>
	Public Shared Function CreateWriteStream(path As FilePath2, mode As FileMode) As FileStream
		Return FileServices.FileServices.FileService.OpenFile(path, mode, FileAccess.Write, FileShare.None, 65536, False)
	End Function

	''' <summary>
	''' Fixed drives always report False. Removable drives consult only the folder cache, not the
	''' disk.
	''' </summary>
	Public NotOverridable Overrides Function DirectoryExists(path As FilePath2) As Boolean
		Return If(_isRemovable = False, False, GetFolderCache().ContainsFolder(path))
	End Function

	''' <summary>
	''' Removable drives record the item in the cache when it begins and remove it by path in
	''' EndItem, so these calls are expected in pairs.
	''' </summary>
	Public NotOverridable Overrides Sub BeginItem(file As MediaFile)
		If _isRemovable Then GetFolderCache().Add(file)
	End Sub

	Public NotOverridable Overrides Sub EndItem(file As MediaFile)
		If _isRemovable Then GetFolderCache().Remove(file.Path)
	End Sub
#End Region

End Class
