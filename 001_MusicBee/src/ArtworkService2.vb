''' <summary>
''' Finds, links, caches and shows artwork for media tracks. BuildFilePatterns turns the artwork
''' scan filter into three parallel arrays: link types, literal file names and tag patterns. It must
''' run before FindMatchingFiles, GetArtworkImage or LinkArtworkForTrack read those arrays. Nested
''' ArtworkFileCache keeps resized thumbnails on disk under hashed names and shares one lock with
''' its in-memory pending images, while ArtworkInfoStore and AlbumCoverHashStore keep per-image data
''' in files written on Save. ArtworkRetriever prepares the playing track's artwork on background
''' threads, drops stale results by comparing a generation counter, and deletes the temp files that
''' GetArtworkPathOrCreate registers.
''' </summary>
Friend NotInheritable Class ArtworkService2

	''' <summary>
	''' Index i lines up with _fileNames(i) and _filePatterns(i). BuildFilePatterns replaces all
	''' three arrays together, so any code that adds entries must keep them the same length.
	''' </summary>
	Public Shared LinkTypes() As ArtworkSource2 ' link type per entry in _fileNames / _filePatterns
	''' <summary>
	''' True only when the scan filter holds "folder.jpg", ignoring case. When a track has no links,
	''' HasArtwork, GetArtworkImage and the thumbnail cache use this flag to fall back to the folder
	''' image.
	''' </summary>
	Public Shared _hasFolderThumb As Boolean
	Private Shared _embeddedFirst As Boolean ' embedded artwork is searched first
	Private Shared _fileNames() As String ' file names in the same folder
	Private Shared _filePatterns() As PathPattern ' tag patterns that define the file name

	''' <summary>
	''' Number of _tempFiles entries left after the last cleanup in PrepareArtworkThread. That
	''' cleanup deletes only indices below this count, so files registered since then survive until
	''' the next finished track change.
	''' </summary>
	Private Shared _tempFileCount As Integer = 0
	''' <summary>
	''' Temp image files handed out by GetArtworkPathOrCreate. An entry leaves the list only after
	''' FileService.yqe returns True for it, so a failed delete is tried again at a later cleanup.
	''' </summary>
	Private Shared ReadOnly _tempFiles As New List(Of FilePath2)
	''' <summary>
	''' Guards both _tempFiles and _tempFileCount. PrepareArtworkThread also takes this lock from
	''' the nested retriever class.
	''' </summary>
	Private Shared ReadOnly _tempFilesLock As New Object

	''' <summary>
	''' Flushes the cover-hash store, shuts down the retriever (unhooks its play-state handler,
	''' aborts its workers and stops its timer) and saves the artwork info cache, in that order.
	''' </summary>
	Public Shared Sub InitializeCaches()
		AlbumCoverHashStore.Save()
		ArtworkRetriever.Shutdown()
		ArtworkInfoStore.Shutdown()
	End Sub

	''' <summary>
	''' Rebuilds the link-type, file-name and pattern arrays from the scan filter, in filter order,
	''' so earlier filter entries win in FindMatchingFiles. Also sets _embeddedFirst and
	''' _hasFolderThumb. Must be called again whenever the scan filter, naming rule or picture
	''' locations change.
	''' </summary>
	Public Shared Sub BuildFilePatterns()
		Dim i As Integer
		Dim baseName As String
		Dim names() As String
		Dim prefix As String
		Dim n As Integer, m As Integer
		Dim linkTypeList As New List(Of ArtworkSource2)
		Dim fileNameList As New List(Of String)
		Dim patternList As New List(Of PathPattern)

		' _embeddedFirst is set only when the "Embedded" entry is at position 0, so it has to be
		' cleared before every rebuild.
		_embeddedFirst = False

		Dim dotIndex As Integer
		Dim isOrganisedName As Boolean
		Dim linkType As ArtworkSource2
		Dim hasFolderThumb As Boolean = False

		' The naming rule loses its extension only when the dot is among the last five characters.
		' "cover.jpeg" (dot at 5, length 10) becomes "cover", while "my.album cover" (dot at 2,
		' length 14) is kept whole.
		baseName = TagSettings.ArtworkSettings.NamingRules.ToString()
		dotIndex = baseName.LastIndexOf("."c)
		If dotIndex <> -1 AndAlso dotIndex >= baseName.Length - 5 Then
			baseName = baseName.Substring(0, dotIndex)
		End If

		Dim extIndex As Integer
		For i = 0 To TagSettings.ArtworkSettings.GetScanFilter().Length - 1
			If Not TextUtilities.ContainsWithin(TagSettings.ArtworkSettings.GetScanFilter(), TagSettings.ArtworkSettings.GetScanFilter()(i), i - 1) Then

				' A trailing "*" expands into four image extensions. "cover.*" gives the prefix
				' "cover." and the names cover.jpg, cover.jpeg, cover.png and cover.gif, each of
				' which becomes its own entry.
				If Not TagSettings.ArtworkSettings.GetScanFilter()(i).EndsWith("*") Then
					names = New String() {TagSettings.ArtworkSettings.GetScanFilter()(i)}
				Else
					prefix = TagSettings.ArtworkSettings.GetScanFilter()(i).Substring(0, TagSettings.ArtworkSettings.GetScanFilter()(i).Length - 1)
					names = New String() {prefix & "jpg", prefix & "jpeg", prefix & "png", prefix & "gif"}
				End If

				' An entry counts as an organised-copy name only when it has a dot,
				' PictureLocations includes LinkToOrganisedCopy, and its part before the last dot
				' equals baseName ignoring case. Naming rule "Cover.jpg" with filter "cover.png"
				' compares "cover" to "Cover" and matches.
				extIndex = TagSettings.ArtworkSettings.GetScanFilter()(i).LastIndexOf("."c)
				If extIndex = -1 Then
					isOrganisedName = False
				Else
					isOrganisedName = (TagSettings.ArtworkSettings.PictureLocations And ArtworkSource2.LinkToOrganisedCopy) = ArtworkSource2.LinkToOrganisedCopy AndAlso String.Compare(TagSettings.ArtworkSettings.GetScanFilter()(i).Substring(0, extIndex), baseName, StringComparison.OrdinalIgnoreCase) = 0
				End If

				' Entries without "<" are literal names matched as they are. Entries with "<"
				' become PathPattern objects that FindMatchingFiles resolves for each track.
				If TagSettings.ArtworkSettings.GetScanFilter()(i).IndexOf("<"c) = -1 Then

					' file name without <tag>
					If String.Compare(TagSettings.ArtworkSettings.GetScanFilter()(i), "folder.jpg", StringComparison.OrdinalIgnoreCase) = 0 Then
						' A "folder.jpg" entry gets the FolderThumb link type, and its single name
						' is added like any other literal.
						hasFolderThumb = True
						linkType = ArtworkSource2.FolderThumb
					ElseIf String.Compare(TagSettings.ArtworkSettings.GetScanFilter()(i), Localiser.GetText("Art.msg.embinfile", "Embedded"), StringComparison.OrdinalIgnoreCase) = 0 Then
						' The localised "Embedded" entry adds no file entry at all. Only at
						' position 0 does it make LinkArtworkForTrack keep embedded artwork ahead
						' of file links.
						If i = 0 Then
							_embeddedFirst = True
						End If
						Continue For
					ElseIf Not isOrganisedName Then
						linkType = ArtworkSource2.LinkToSource
					Else
						linkType = ArtworkSource2.LinkToOrganisedCopy
					End If

					' Every expanded name gets the same link type and a Nothing pattern, which
					' keeps the three lists index-aligned.
					For n = 0 To names.Length - 1
						linkTypeList.Add(linkType)
						patternList.Add(Nothing)
						fileNameList.Add(names(n))
					Next

				Else

					' file name with <tag>
					For m = 0 To names.Length - 1
						' Pattern entries store Nothing as the file name. FindMatchingFiles treats
						' a non-Nothing pattern as the signal to build the name from the track's
						' tags.
						linkTypeList.Add(If(isOrganisedName, ArtworkSource2.LinkToOrganisedCopy, ArtworkSource2.LinkToSource))
						fileNameList.Add(Nothing)
						patternList.Add(New PathPattern(names(m), True))
					Next

				End If

			End If
		Next

		' The results are published only after the loop, all from local lists, so a failed filter
		' entry cannot leave the arrays partly rebuilt.
		_hasFolderThumb = hasFolderThumb
		LinkTypes = linkTypeList.ToArray()
		_fileNames = fileNameList.ToArray()
		_filePatterns = patternList.ToArray()
	End Sub

	''' <summary>
	''' True whenever the track has any artwork link (alxw() above zero). Otherwise only playable
	''' tracks are checked, and only against the folder image on disk when folder.jpg is in the scan
	''' filter.
	''' </summary>
	Public Shared Function HasArtwork(ByVal _track As MediaFile) As Boolean
		If _track.Artwork.alxw() > 0 Then
			Return True
		ElseIf Not _track.IsPlayable() OrElse Not _hasFolderThumb Then
			Return False
		Else
			Return FileServices.FileServices.FileService.ypv(TempFiles.GetFolderImage(_track))
		End If
	End Function

	''' <summary>
	''' Takes the track's own first artwork when there is one. Otherwise it either searches image
	''' files (when _searchFiles is set) or checks the folder image. Any exception yields Nothing,
	''' and so does a Nothing or unplayable track.
	''' </summary>
	Public Shared Function GetArtworkImage(ByVal _track As MediaFile, ByVal _searchFiles As Boolean) As PictureInfo
		Try
			If _track IsNot Nothing AndAlso _track.IsPlayable() Then
				Dim _picture As PictureInfo = _track.GetFirstArtwork()
				If _picture Is Nothing AndAlso _track.IsPlayable() Then
					If _searchFiles Then
						Dim _found As SourcePair = Nothing
						' With _firstOnly set, GetCandidateFileSets returns either a single set or
						' Nothing, so index 0 is the only set to search. FindMatchingFiles with
						' True stops at the first hit.
						Dim _fileSets As FilePath2()() = GetCandidateFileSets(_track, Nothing, True)
						If _fileSets IsNot Nothing Then
							Dim _matches As List(Of SourcePair) = FindMatchingFiles(_track, _fileSets(0), True)
							If _matches.Count > 0 Then
								_found = _matches(0)
							End If
						End If
						' The match's csv becomes the new picture's EmbedMode, and the image bytes
						' are loaded from the matched path through ImageLoader.fab.
						If _found.csv <> 0 Then
							_picture = New PictureInfo(PictureType.AlbumFrontCover)
							_picture.Descriptor.EmbedMode = _found.csv
							_picture.Descriptor.SetPath(_found.Path)
							_picture.Data = ImageLoader.fab(_found.Path)
						End If
					ElseIf _hasFolderThumb Then
						' Used only when the file search is off: the folder image is loaded
						' directly and marked FolderThumb.
						Dim _folderImage As FilePath2 = TempFiles.GetFolderImage(_track)
						If FileServices.FileServices.FileService.ypv(_folderImage) Then
							_picture = New PictureInfo(PictureType.AlbumFrontCover, ImageLoader.fab(_folderImage))
							_picture.Descriptor.EmbedMode = ArtworkSource2.FolderThumb
						End If
					End If
				End If
				Return _picture
			End If
		Catch
		End Try
		Return Nothing
	End Function

	''' <summary>
	''' Thin public wrapper that drops TryGetTrackArtwork's success flag and returns only the image,
	''' or Nothing.
	''' </summary>
	Public Shared Function GetArtworkData(ByVal _track As MediaFile) As FileServices.ImageCodec
		If _track Is Nothing Then
			Return Nothing
		End If
		Dim _image As FileServices.ImageCodec = Nothing
		TryGetTrackArtwork(_track, _image)
		Return _image
	End Function

	''' <summary>
	''' Sources are tried in a fixed order: a playlist entry's own image, then pictures TrackLibrary
	''' holds as pending, then the track's stored artwork. Exceptions are swallowed and reported as
	''' False with _image left as it was set.
	''' </summary>
	Private Shared Function TryGetTrackArtwork(ByVal _track As MediaFile, ByRef _image As FileServices.ImageCodec) As Boolean
		Dim _pictures As List(Of PictureInfo) = Nothing
		_image = Nothing
		Try
			' A track that is neither playable nor a playlist entry continues only when its first
			' link has a rooted path. Without links it returns False at once.
			If Not _track.IsPlayable() AndAlso Not TypeOf CObj(_track) Is PlaylistEntry Then
				If _track.Artwork.alxw() <= 0 Then
					Return False
				End If
				Dim _link As ArtworkLink = _track.Artwork(0)
				Dim _linkPath As FilePath2 = _link.GetPath()
				If Not _linkPath.IsRooted() Then
					Return False
				End If
			End If
			If TypeOf CObj(_track) Is PlaylistEntry Then
				_image = DirectCast(CObj(_track), PlaylistEntry).TryGetDate()
				If _image IsNot Nothing Then
					Return True
				End If
			End If
			' Pending pictures take precedence over stored artwork. An empty pending list returns
			' False even when the track still has links, so unsaved removals are respected.
			If TrackLibrary.TryGetPendingPictures(_track, _pictures) Then
				If _pictures.Count <= 0 Then
					Return False
				End If
				_image = FileServices.ImageCodec.yko(_pictures(0).Data, False)
				Return True
			End If
			' Reached only when no pending list exists; stored artwork is read only when the track
			' has at least one link.
			If _track.Artwork.alxw() > 0 AndAlso _track.TryGetArtwork(_image) Then
				Return True
			End If
		Catch
		End Try
		Return False
	End Function

	''' <summary>
	''' First resolves one expected file name per filter entry for this track, then looks for those
	''' names among _files. Matches come out in filter order. Exceptions are swallowed and whatever
	''' matched so far is returned.
	''' </summary>
	Private Shared Function FindMatchingFiles(ByVal _track As MediaFile, ByVal _files() As FilePath2, ByVal _firstOnly As Boolean) As List(Of SourcePair)
		Dim _matches As New List(Of SourcePair)
		Try
			' Sized from _fileNames, so _filePatterns must have at least as many entries, which
			' BuildFilePatterns ensures.
			Dim _names(_fileNames.Length - 1) As String
			Dim _found As Boolean
			For i As Integer = 0 To _fileNames.Length - 1
				Dim _pattern As PathPattern = _filePatterns(i)
				If _pattern Is Nothing Then
					_names(i) = _fileNames(i)
				ElseIf _pattern.Nodes.Length = 1 AndAlso _pattern.Nodes(0).abzw = MusicBee.Media.TagCode.FileName Then
					_names(i) = _track.Path.GetNameWithoutExtension() & _pattern.Nodes(0).abzx
				Else
					' Any other pattern is built against the track's folder, and only the
					' file-name part is kept for matching.
					_names(i) = _pattern.BuildFilePath(_track.Path.GetDirectory(), _track, "", 0).GetFileName()
				End If
			Next
			For n As Integer = 0 To _names.Length - 1
				Dim _name As String = _names(n)
				' A leading "*" switches to suffix matching against the whole raw path.
				' "*_cover.jpg" matches "C:\Music\A\front_cover.jpg". Such matches are always
				' LinkToSource, whatever the entry's link type.
				If _name.StartsWith("*", StringComparison.Ordinal) Then
					_name = _name.Substring(1)
					For k As Integer = 0 To _files.Length - 1
						If _files(k).GetRaw().EndsWith(_name, StringComparison.OrdinalIgnoreCase) Then
							_found = False
							' Linear scan to skip a file that an earlier suffix name already
							' added, so one file is never linked twice.
							For j As Integer = 0 To _matches.Count - 1
								If _matches(j).Path = _files(k) Then
									_found = True
									Exit For
								End If
							Next
							If Not _found Then
								_matches.Add(New SourcePair(ArtworkSource2.LinkToSource, _files(k)))
								If _firstOnly Then
									Return _matches
								End If
							End If
						End If
					Next
				Else
					' Exact names are compared on the file name only, ignoring case. The folder
					' therefore decides the link type: a file in the track's own folder keeps the
					' entry's type, one found in a subfolder or custom folder becomes
					' LinkToSource.
					For k As Integer = 0 To _files.Length - 1
						If String.Compare(_files(k).GetFileName(), _name, StringComparison.OrdinalIgnoreCase) = 0 Then
							If _files(k).GetDirectory() = _track.Path.GetDirectory() Then
								_matches.Add(New SourcePair(LinkTypes(n), _files(k)))
							Else
								_matches.Add(New SourcePair(ArtworkSource2.LinkToSource, _files(k)))
							End If
							' When collecting all matches, only the first file per name is taken
							' before moving to the next name. With _firstOnly the first hit is
							' returned at once.
							If Not _firstOnly Then
								Exit For
							End If
							Return _matches
						End If
					Next
				End If
			Next
		Catch
		End Try
		Return _matches
	End Function

	''' <summary>
	''' Returns the image files to search, with the track's folder first and then each custom folder
	''' resolved relative to it. _folderCache, when given, is shared across tracks so each folder is
	''' listed once per batch.
	''' </summary>
	Private Shared Function GetCandidateFileSets(ByVal _track As MediaFile, ByVal _folderCache As Dictionary(Of FolderPath, FilePath2()), ByVal _firstOnly As Boolean) As FilePath2()()
		Dim _fileSets As List(Of FilePath2()) = Nothing
		Dim _files() As FilePath2 = Nothing
		Dim _folder As FolderPath = _track.Path.GetDirectory()
		If _folderCache Is Nothing OrElse Not _folderCache.TryGetValue(_folder, _files) Then
			' Subfolders are included only when ScanFolders is on and the folder is not root-like,
			' which avoids walking a whole drive.
			_files = GetImageFilesInFolder(_folder, If(Not TagSettings.ArtworkSettings.ScanFolders OrElse _folder.IsRootLike(), FileServices.SearchOption.TopDirectoryOnly, FileServices.SearchOption.SubDirectories))
			If _folderCache IsNot Nothing Then
				_folderCache.Add(_folder, _files)
			End If
		End If
		' AndAlso binds tighter than OrElse, so the track folder alone is returned when there are
		' no custom folders, when (_firstOnly and it has images), or when the track is a temp
		' file.
		If TagSettings.ArtworkSettings.CustomFolders Is Nothing OrElse (_firstOnly AndAlso _files.Length > 0 OrElse TempFiles.IsTempFile(_track.Path)) Then
			Return New FilePath2()() {_files}
		End If
		Dim _resolver As New PathResolver2
		' In collect-all mode the list always starts with the track-folder set, even when it is
		' empty. LinkArtworkForTrack relies on this order to treat its first set specially.
		If Not _firstOnly Then
			_fileSets = New List(Of FilePath2())(New FilePath2()() {_files})
		End If
		For i As Integer = 0 To TagSettings.ArtworkSettings.CustomFolders.Length - 1
			' Each custom folder string is resolved against the track's folder through
			' PathResolver2, so relative entries differ per track.
			_folder = New FolderPath(_resolver.ResolvePath(CStr(_track.Path.GetDirectory()), CStr(TagSettings.ArtworkSettings.CustomFolders(i))))
			If _folderCache Is Nothing OrElse Not _folderCache.TryGetValue(_folder, _files) Then
				_files = GetImageFilesInFolder(_folder, FileServices.SearchOption.TopDirectoryOnly)
				If _folderCache IsNot Nothing Then
					_folderCache.Add(_folder, _files)
				End If
			End If
			' Empty custom folders are skipped. In first-only mode the first non-empty one is
			' returned on its own.
			If _files.Length > 0 Then
				If _firstOnly Then
					Return New FilePath2()() {_files}
				End If
				_fileSets.AddRange(New FilePath2()() {_files})
			End If
		Next
		' First-only mode reaches this line only when no folder had images. GetArtworkImage checks
		' for Nothing before indexing.
		If _firstOnly Then
			Return Nothing
		End If
		Return _fileSets.ToArray()
	End Function

	''' <summary>
	''' Lists every file below _folder at the requested depth and keeps those for which
	''' TagReader.gey returns True.
	''' </summary>
	Private Shared Function GetImageFilesInFolder(ByVal _folder As FolderPath, ByVal _option As FileServices.SearchOption) As FilePath2()
		Dim _files As New List(Of FilePath2)
		For Each _file As FilePath2 In FileServices.FileServices.FileSearch.yrh(_folder, "*.*", _option, False)
			If TagReader.gey(_file) Then
				_files.Add(_file)
			End If
		Next
		Return _files.ToArray()
	End Function

	''' <summary>
	''' Shares one folder-cache dictionary (capacity 521, PathComparer.sql) across all tracks, so
	''' folders shared by an album are listed once. The progress handler gets the list index only
	''' for tracks that are processed, and metadata is saved only when links changed.
	''' </summary>
	Public Shared Sub LinkArtworkForAll(ByVal _tracks As IList(Of MediaFile), ByVal _reorder As Boolean, ByVal _progress As ProgressHandler)
		Dim _folderCache As New Dictionary(Of FolderPath, FilePath2())(521, PathComparer.sql)
		For i As Integer = 0 To _tracks.Count - 1
			Dim _track As MediaFile = _tracks(i)
			' Unreadable, unplayable tracks and tracks for which TagReader.gfi returns True are
			' skipped without a progress report.
			If _track.IsReadable() AndAlso _track.IsPlayable() AndAlso Not TagReader.gfi(_track.Path) Then
				If _progress IsNot Nothing Then
					_progress.Invoke(i)
				End If
				If LinkArtworkForTrack(_track, _folderCache, _reorder) Then
					TrackLibrary.SaveMetadata(_track)
				End If
			End If
		Next
	End Sub

	''' <summary>
	''' Runs in three passes: drops links whose files are gone, optionally moves embedded links to
	''' the front, then inserts links for matching files at _firstIndex. Returns True when anything
	''' changed. The removal pass reads _folderCache directly, so callers must pass a dictionary.
	''' </summary>
	Public Shared Function LinkArtworkForTrack(ByVal _track As MediaFile, ByVal _folderCache As Dictionary(Of FolderPath, FilePath2()), ByVal _reorder As Boolean) As Boolean
		Dim _firstIndex As Integer
		Dim _link As ArtworkLink
		Dim _match As SourcePair
		Dim _changed As Boolean = False
		' Tracks in the Asx format and unplayable tracks are left untouched and report no change.
		If TagReader.gge(_track) <> AudioFormat.Asx AndAlso _track.IsPlayable() Then
			Try
				Dim _folder As FolderPath = _track.Path.GetDirectory()
				Dim _removed As Boolean
				Dim _linkPath As FilePath2
				Dim _firstRun As Boolean
				Dim _files() As FilePath2 = Nothing
				' Must match the depth rule in GetCandidateFileSets, because a link in an
				' immediate subfolder is judged against the same listing.
				Dim _scanSubFolders As Boolean = TagSettings.ArtworkSettings.ScanFolders AndAlso Not _folder.IsRootLike()
				' Has to run before the removal pass: it fills _folderCache with the track
				' folder's listing that the existence checks read.
				Dim _fileSets As FilePath2()() = GetCandidateFileSets(_track, _folderCache, False)

				' remove links to files that no longer exist
				For i As Integer = _track.Artwork.alxw() - 1 To 0 Step -1
					' Walks backwards because alye removes entries, and removal must not shift
					' indices that are still to be visited.
					_removed = False
					_link = _track.Artwork(i)
					' The folder-thumb flag is cleared when the folder image is not in the cached
					' listing. Any other flags on the same link are kept.
					If (_link.EmbedMode And ArtworkSource2.FolderThumb) = ArtworkSource2.FolderThumb Then
						_linkPath = TempFiles.GetFolderImage(_track)
						If Not _folderCache.TryGetValue(_folder, _files) OrElse Array.IndexOf(_files, _linkPath) = -1 Then
							_removed = True
							_link.EmbedMode = _link.EmbedMode And Not ArtworkSource2.FolderThumb
						End If
					End If
					' A path link with an empty path loses both link flags at once.
					If (_link.EmbedMode And (ArtworkSource2.LinkToOrganisedCopy Or ArtworkSource2.LinkToSource)) <> 0 Then
						_linkPath = _link.GetPath()
						If _linkPath.IsEmpty() Then
							_removed = True
							_link.EmbedMode = _link.EmbedMode And Not (ArtworkSource2.LinkToOrganisedCopy Or ArtworkSource2.LinkToSource)
						Else
							Dim _linkFolder As FolderPath = _linkPath.GetDirectory()
							' Only links to an organised copy, in the track folder, or (with
							' subfolder scanning) in an immediate subfolder are checked. Links
							' elsewhere are kept as they are, since their folder was never listed.
							If (_link.EmbedMode And ArtworkSource2.LinkToOrganisedCopy) = ArtworkSource2.LinkToOrganisedCopy OrElse _linkFolder = _folder OrElse _scanSubFolders AndAlso _linkFolder.GetParent() = _folder Then
								If Not _folderCache.TryGetValue(_folder, _files) OrElse Array.IndexOf(_files, _linkPath) = -1 Then
									_removed = True
									_link.EmbedMode = _link.EmbedMode And Not (ArtworkSource2.LinkToOrganisedCopy Or ArtworkSource2.LinkToSource)
									_link.SetPath(FilePath2.Empty)
								End If
							End If
						End If
					End If
					' A link left with EmbedMode 0 is deleted through alye; one that still has
					' flags is written back through alyc.
					If _removed Then
						_changed = True
						If _link.EmbedMode = 0 Then
							_track.Artwork.alye(i)
						Else
							_track.Artwork.alyc(i, _link)
						End If
					End If
				Next

				' _firstIndex is where the next matched link goes. _firstRun marks the
				' track-folder set, which is always processed first.
				_firstRun = True
				_firstIndex = 0
				' Without _reorder, leading embedded links are just skipped past. With _reorder,
				' every embedded link found later is moved to _firstIndex through alyd, so all
				' embedded links end up before file links.
				If _embeddedFirst Then
					If Not _reorder Then
						While _firstIndex < _track.Artwork.alxw() AndAlso _track.Artwork(_firstIndex).IsEmbeddedInFile()
							_firstIndex += 1
						End While
					Else
						For j As Integer = 0 To _track.Artwork.alxw() - 1
							If _track.Artwork(j).IsEmbeddedInFile() Then
								If j > _firstIndex Then
									_changed = True
									_track.Artwork.alyd(j, _firstIndex)
								End If
								_firstIndex += 1
							End If
						Next
					End If
				End If

				' add links to the matching files
				For Each _fileSet As FilePath2() In _fileSets
					' Collect-all mode returns every match in this set, in scan-filter order.
					Dim _matches As List(Of SourcePair) = FindMatchingFiles(_track, _fileSet, False)
					For m As Integer = 0 To _matches.Count - 1
						_match = _matches(m)
						' Folder-thumb matches count only in the track's own folder, and an
						' organised-copy match from a custom folder is relinked as LinkToSource.
						If Not _firstRun Then
							If _match.csv = ArtworkSource2.FolderThumb Then
								Continue For
							End If
							If _match.csv = ArtworkSource2.LinkToOrganisedCopy Then
								_match.csv = ArtworkSource2.LinkToSource
							End If
						End If
						' A link counts as already present when its path equals the match path, or
						' when both are folder-thumb links (which have no path). AndAlso binds
						' tighter than OrElse in the test.
						Dim _existing As Integer = -1
						For k As Integer = 0 To _track.Artwork.alxw() - 1
							Dim _current As ArtworkLink = _track.Artwork(k)
							If _current.HasEmbedding() AndAlso _match.Path = _current.GetPath() OrElse _match.csv = ArtworkSource2.FolderThumb AndAlso (_current.EmbedMode And ArtworkSource2.FolderThumb) = ArtworkSource2.FolderThumb Then
								_existing = k
								Exit For
							End If
						Next
						' An existing link at or after _firstIndex either moves the insertion
						' point just past it (no reorder) or is moved up to _firstIndex (reorder).
						' Links before _firstIndex stay where they are.
						If _existing >= 0 Then
							If _existing >= _firstIndex Then
								If Not _reorder Then
									_firstIndex = _existing
								ElseIf _existing > _firstIndex Then
									_changed = True
									_track.Artwork.alyd(_existing, _firstIndex)
								End If
								_firstIndex += 1
							End If
						Else
							' New links default to front cover. A file named "Back" (any
							' extension, any case) becomes a back cover. Folder-thumb links store
							' no path.
							Dim _newLink As New ArtworkLink(PictureType.AlbumFrontCover)
							_newLink.EmbedMode = _match.csv
							If _match.csv <> ArtworkSource2.FolderThumb Then
								_newLink.SetPath(_match.Path)
								If String.Compare(_match.Path.GetNameWithoutExtension(), "Back", StringComparison.OrdinalIgnoreCase) = 0 Then
									_newLink.Holder = PictureType.AlbumBackCover
								End If
							End If
							' Inserting at _firstIndex and then advancing it keeps new links in
							' the same order as the matches.
							_track.Artwork.alya(_firstIndex, _newLink)
							_firstIndex += 1
							_changed = True
						End If
					Next
					_firstRun = False
				Next
			Catch ex As Exception
				' Errors are only logged, and _changed is still returned, so earlier edits to the
				' track's links are saved by LinkArtworkForAll.
				ErrorLog.LogWithTimestamp("findandlinkartwork: " & _track.Path & ": " & ex.Message)
			End Try
		End If
		Return _changed
	End Function

	''' <summary>
	''' Builds a string that identifies the artwork source. The retriever compares it to notice a
	''' track change, and the cover-hash store uses it as a key, so tracks sharing one image share
	''' one key.
	''' </summary>
	Public Shared Function GetTrackKey(ByVal _track As MediaFile) As String
		If _track Is Nothing Then
			Return Nothing
		ElseIf _track.IsRadio() OrElse _track.IsStream() Then
			' Radio and streams use artist, title and path, so each new song on the same stream
			' counts as a change.
			Return _track.GetTagValue(MusicBee.Media.TagCode.Artist) & _track.GetTagValue(MusicBee.Media.TagCode.Title) & _track.Path
		ElseIf _track.Artwork.alxw() > 0 Then
			' The first link decides the key: its resolved path when HasEmbedding is true,
			' otherwise the track's own path.
			Dim _link As ArtworkLink = _track.Artwork(0)
			If _link.HasEmbedding() Then
				Return CStr(_link.GetPathFor(_track))
			Else
				Return CStr(_track.Path)
			End If
		ElseIf AlbumGroupingSettings.aima Then
			' With no links and AlbumGroupingSettings.aima set, every track in a folder shares a
			' key. Otherwise tracks without an album key on their own path.
			Return _track.Path.GetDirectory().ToString()
		ElseIf Not _track.HasAlbum() Then
			Return CStr(_track.Path)
		Else
			Return _track.GetAlbumKey().ToString()
		End If
	End Function

	''' <summary>
	''' Same first-link rule as GetTrackKey, but returns Nothing instead of falling back to folder
	''' or album keys.
	''' </summary>
	Public Shared Function GetFirstPath(ByVal _track As MediaFile) As String
		If _track Is Nothing OrElse _track.Artwork.alxw() = 0 Then
			Return Nothing
		End If
		Dim _link As ArtworkLink = _track.Artwork(0)
		If _link.HasEmbedding() Then
			Return CStr(_link.GetPathFor(_track))
		Else
			Return CStr(_track.Path)
		End If
	End Function

	''' <summary>
	''' Same as GetArtworkPathOrCreate, without any fallback image data.
	''' </summary>
	Public Shared Function GetArtworkPath(ByVal _track As MediaFile, ByVal _ind As Integer) As FilePath2
		Return GetArtworkPathOrCreate(_track, _ind, Nothing)
	End Function

	' a temp file that is returned is deleted later by the artwork retriever
	Public Shared Function GetArtworkPathOrCreate(ByVal _track As MediaFile, ByVal _ind As Integer, ByVal _tempData As FileServices.ImageCodec) As FilePath2
		' Returns a file holding image _ind. Linked files are returned in place, index 0 may reuse
		' the thumbnail cache file, and other images are written to a registered temp file.
		' _tempData is used when nothing else gave a file.
		Dim arbxToSave As FilePath2

		If _ind < _track.Artwork.alxw() Then
			Dim _data As ByteBuffer = Nothing
			Dim _link As ArtworkLink = _track.Artwork(_ind)
			If _link.HasEmbedding() Then
				' A linked image with a rooted path needs no copy, so its resolved path is
				' returned as is.
				If _link.GetPath().IsRooted() Then
					Return _link.GetPathFor(_track)
				End If
			End If
			' For the first image, the cache file is returned when yqb's stamp has amfy set and a
			' non-zero Length. When amfy is not set, the first artwork data is loaded instead.
			If _ind = 0 Then
				Dim _cacheFile As FilePath2 = ArtworkFileCache.GetThumbnailFilePathForTrack(_track)
				If Not _cacheFile.IsEmpty() Then
					Dim _stamp As FileStamp = FileServices.FileServices.FileService.yqb(_cacheFile)
					If _stamp.amfy Then
						If _stamp.Length > 0 Then
							Return _cacheFile
						End If
					Else
						_data = _track.GetFirstArtworkInfo()
					End If
				End If
			Else
				_data = _track.GetArtworkInfo(_ind)
			End If

			' extract it and cache in file system
			If _data.HasData() Then
				' Each temp file is registered under _tempFilesLock so the retriever thread
				' deletes it later. Write failures fall through to the _tempData step.
				Try
					arbxToSave = TempFiles.CreateTempFile(".tmp")
					ImageLoader.ezv(_data, arbxToSave)
					SyncLock _tempFilesLock
						_tempFiles.Add(arbxToSave)
					End SyncLock
					Return arbxToSave
				Catch
				End Try
			End If
		End If

		' _tempData is always saved as JPEG, whatever its source format.
		If _tempData IsNot Nothing Then
			Try
				arbxToSave = TempFiles.CreateTempFile(".tmp")
				_tempData.ykw(arbxToSave, System.Drawing.Imaging.ImageFormat.Jpeg)
				SyncLock _tempFilesLock
					_tempFiles.Add(arbxToSave)
				End SyncLock
				Return arbxToSave
			Catch
			End Try
		End If

		' Nothing could be produced, including when _ind is past the track's links and no
		' _tempData was given.
		Return FilePath2.Empty
	End Function

	''' <summary>
	''' _ind is not range-checked, so it must be a valid link index for the track.
	''' </summary>
	Public Shared Function GetArtworkDescription(ByVal _track As MediaFile, ByVal _ind As Integer) As String
		If _track Is Nothing Then
			Return ""
		End If
		Dim _data As ByteBuffer = _track.GetArtworkInfo(_ind)
		Return BuildArtworkDescription(_track, _track.Artwork(_ind), _data, Nothing)
	End Function

	''' <summary>
	''' Builds multi-line text: picture type, size and format, size in KB, an embedded marker, the
	''' link path and the link's file name. Example: a 600x600 PNG of 150,000 bytes gives "600x600
	''' [image/png]" and "146 KB" (150000 \ 1024).
	''' </summary>
	Public Shared Function BuildArtworkDescription(ByVal _track As MediaFile, ByVal _link As ArtworkLink, ByVal _data As ByteBuffer, ByVal _image As FileServices.ImageCodec) As String
		If _track Is Nothing Then
			Return ""
		End If
		Dim _format As ArtworkFormat
		Dim _imageSize As Size
		Dim _length As Integer
		' When an image is passed, its own format, size and length are used and _data is ignored.
		If _image Is Nothing Then
			_format = ImageLoader.fac(_data)
			_imageSize = ImageLoader.fad(_data, False)
			_length = _data.Length
		Else
			_format = _image.ykh
			_imageSize = _image.ykg
			_length = _image.yki
		End If
		Dim _description As String = PictureInfo.GetPictureTypeName(_link.Holder)
		If Not _imageSize.IsEmpty Then
			If _description.Length > 0 Then
				_description &= Environment.NewLine
			End If
			_description = _description & _imageSize.Width & "x" & _imageSize.Height & "  "
			' Any format other than PNG, GIF or BMP is shown as JPEG.
			Select Case _format
				Case ArtworkFormat.Png
					_description &= "[image/png]"
				Case ArtworkFormat.Gif
					_description &= "[image/gif]"
				Case ArtworkFormat.Bmp
					_description &= "[image/bmp]"
				Case Else
					_description &= "[image/jpeg]"
			End Select
		End If
		' Integer division rounds down, so an image below 1024 bytes shows "0 KB".
		If _length > 0 Then
			_description = _description & Environment.NewLine & (_length \ 1024).ToString() & " KB"
		End If
		If _link.IsEmbeddedInFile() Then
			_description = _description & Environment.NewLine & Localiser.GetText("TM.msg.embedded", "Embedded")
		End If
		Dim _linkPath As FilePath2 = _link.GetPathFor(_track)
		' The path is shown relative to the track's folder. It follows the "Embedded" marker after
		' a comma, or otherwise starts a new line.
		If Not _linkPath.IsEmpty() Then
			If _link.IsEmbeddedInFile() Then
				_description &= ", "
			Else
				_description &= Environment.NewLine
			End If
			_description = _description & _linkPath.GetRelativeTo(_track.Path.GetDirectory())
		End If
		' The link's file name is set off by an empty line.
		If Not String.IsNullOrEmpty(_link.FileName) Then
			_description = _description & Environment.NewLine & Environment.NewLine & _link.FileName
		End If
		Return _description
	End Function

	''' <summary>
	''' Forgets the cached colours for the track's key and deletes its thumbnail files, so both are
	''' rebuilt from the current artwork.
	''' </summary>
	Public Shared Sub ResetTrackArtwork(ByVal _track As MediaFile)
		AlbumCoverHashStore.RemoveEntry(_track)
		ArtworkFileCache.RefreshThumbnails(_track, False)
	End Sub

	''' <summary>
	''' Keeps one entry per image source in "ArtworkInfo.dat". The cache object is created only by
	''' UpdateArtworkInfo; Shutdown and RemoveArtworkInfo do nothing before that.
	''' </summary>
	Public NotInheritable Class ArtworkInfoStore

		''' <summary>
		''' Stays Nothing until the first UpdateArtworkInfo call, so TryGetArtworkInfo must not be
		''' called before it.
		''' </summary>
		Private Shared _cache As ArtworkCache2

		Public Shared Sub Shutdown()
			If _cache IsNot Nothing Then
				_cache.Save()
			End If
		End Sub

		''' <summary>
		''' Refreshes entries for the given tracks. A linked file is keyed by its path and refreshed
		''' when its modified time is newer than the stored timestamp. Other artwork is keyed by the
		''' track path plus "#0#" and refreshed when the track's DateModified is newer.
		''' </summary>
		Public Shared Sub UpdateArtworkInfo(ByVal _tracks() As MediaFile)

			' ensure cache initialised
			If _cache Is Nothing Then
				_cache = New ArtworkCache2(TempFiles.ResolveFile(AppEnvironment.adin, "ArtworkInfo.dat"))
			End If

			Dim _currFileName As FilePath2
			Dim _track As MediaFile
			Dim i As Integer
			Dim _fileStamp As FileStamp
			Dim _trackArtwork As List(Of PictureInfo)
			Dim _tracksAddedTicks As Long = Date.UtcNow.Ticks
			Dim _cacheEntry As WindowSizeRecord = Nothing
			Dim _processed As New HashSet(Of FilePath2)(PathComparer2.Instance)

			For i = 0 To _tracks.Length - 1
				_track = _tracks(i)
				If _track.IsPlayable() AndAlso _track.Artwork.alxw() <> 0 Then

					' Ticks are 100 ns, so 1,500,000 ticks limits status updates to one every 150
					' ms.
					If Date.UtcNow.Ticks - _tracksAddedTicks > 1500000L Then
						StatusReporter.ikj(String.Format(Localiser.GetText("ArtA.msg.Proc0of1", "Processing {0} of {1}..."), i + 1, _tracks.Length))
						_tracksAddedTicks = Date.UtcNow.Ticks
					End If

					If _track.Artwork.alxw() > 0 Then
						Dim _link As ArtworkLink = _track.Artwork(0)
						If _link.HasEmbedding() Then

							_currFileName = _link.GetPathFor(_track)
							' _processed lets each linked file be read at most once per call, even
							' when a whole album points to it.
							If _processed.Add(_currFileName) Then
								_fileStamp = FileServices.FileServices.FileService.yqb(_currFileName)
								If Not _cache.TryGetEntry(_currFileName, _cacheEntry) Then
									Try
										_cache.UpdateEntry(_currFileName, ImageLoader.fab(_currFileName), _fileStamp.Modified)
									Catch ex As IO.IOException
										' A file that cannot be read is stored with Date.MinValue,
										' so a later call sees any real modified time as newer and
										' reads it again.
										_cache.UpdateEntry(_currFileName, Nothing, Date.MinValue)
									End Try
								ElseIf _fileStamp.Modified > _cacheEntry.Timestamp Then
									_cache.UpdateEntry(_currFileName, ImageLoader.fab(_currFileName), _fileStamp.Modified)
								End If
							End If

						Else

							' The "#0#" suffix marks the entry as the track's own first picture
							' and matches getArtKey.
							_currFileName = CType(_track.Path & "#0#", FilePath2)
							If Not _cache.TryGetEntry(_currFileName, _cacheEntry) OrElse _track.DateModified > _cacheEntry.Timestamp Then
								Try
									_trackArtwork = _track.GetArtworkList()
								Catch ex As IO.IOException
									_trackArtwork = New List(Of PictureInfo)
								End Try
								' A track whose artwork list turned out empty has its entry
								' removed instead of storing an empty image.
								If _trackArtwork.Count = 0 Then
									_cache.Remove(_currFileName)
								Else
									_cache.UpdateEntry(_currFileName, _trackArtwork(0).Data, _track.DateModified)
								End If
							End If

						End If
					End If
				End If
			Next

			' flush cached artwork file
			_cache.Save()

			' Clears the "Processing ..." text shown during the loop.
			StatusReporter.ikj("")

		End Sub

		''' <summary>
		''' Passing Nothing clears the whole cache. Only tracks with links have an entry to remove.
		''' </summary>
		Public Shared Sub RemoveArtworkInfo(ByVal _tracks As IList(Of MediaFile))
			If _cache IsNot Nothing Then
				If _tracks Is Nothing Then
					_cache.Clear()
					Exit Sub
				End If
				For Each _track As MediaFile In _tracks
					If _track.Artwork.alxw() > 0 Then
						_cache.Remove(getArtKey(_track))
					End If
				Next
			End If
		End Sub

		''' <summary>
		''' Uses the same key rule as UpdateArtworkInfo. The track needs at least one link because
		''' getArtKey reads index 0.
		''' </summary>
		Public Shared Function TryGetArtworkInfo(ByVal _track As MediaFile, ByRef _info As WindowSizeRecord) As Boolean
			Return _cache.TryGetEntry(getArtKey(_track), _info)
		End Function

		''' <summary>
		''' Must produce exactly the keys UpdateArtworkInfo writes, or lookups and removals miss.
		''' </summary>
		Private Shared Function getArtKey(ByVal _track As MediaFile) As FilePath2
			Dim _link As ArtworkLink = _track.Artwork(0)
			If Not _link.HasEmbedding() Then
				Return CType(_track.Path & "#0#", FilePath2)
			Else
				Return _link.GetPathFor(_track)
			End If
		End Function

	End Class

	''' <summary>
	''' Keeps thumbnails under the album covers folder, named by GetCacheFile: ".dat" holds the full
	''' image, ".png" the small size and ".jpg" the medium size. The lock on _cachedFiles also
	''' guards _cacheLoaded and _pendingImages; _filesInProgress has its own lock.
	''' </summary>
	Public NotInheritable Class ArtworkFileCache

		''' <summary>
		''' False means _cachedFiles has to be reloaded from disk on the next lookup.
		''' </summary>
		Private Shared _cacheLoaded As Boolean = False
		''' <summary>
		''' Images being built, keyed by their cache path, so other threads can use them before they
		''' reach disk. Each entry is removed by the CreateThumbnail call that added it.
		''' </summary>
		Private Shared ReadOnly _pendingImages As New Dictionary(Of FilePath2, ByteBuffer)(17, PathComparer2.Instance)

		' images currently being written to cache
		Private Shared ReadOnly _filesInProgress As New HashSet(Of FilePath2)(17, PathComparer2.Instance)

		' files currently in cache on disk
		Private Shared ReadOnly _cachedFiles As New HashSet(Of FilePath2)(1597, PathComparer2.Instance)

		''' <summary>
		''' With _pngOnly, only the small .png files are deleted and the file list is reloaded.
		''' Otherwise the whole folder is removed, and the list reloads lazily on the next lookup.
		''' </summary>
		Public Shared Sub ClearThumbnailCache(ByVal _pngOnly As Boolean)
			Try
				SyncLock _cachedFiles
					_cacheLoaded = False
					_cachedFiles.Clear()
					If _pngOnly Then
						For Each _file As FilePath2 In FileServices.FileServices.FileSearch.yrf(CacheFolders.GetAlbumCoversFolder(), "*.png", FileServices.SearchOption.AllDirectories)
							FileServices.FileServices.FileService.yqe(_file, True)
						Next
						LoadCachedFileList()
					Else
						FileServices.FileServices.FileSearch.yra(CacheFolders.GetAlbumCoversFolder(), True)
					End If
				End SyncLock
			Catch
			End Try
		End Sub

		''' <summary>
		''' Builds the set of .png names the given tracks would use and deletes every other .png in
		''' the cache. .dat and .jpg files are left alone.
		''' </summary>
		Public Shared Sub DeleteOrphanThumbnails(ByVal _tracks As List(Of MediaFile))
			Dim _pngFiles As New HashSet(Of FilePath2)(_tracks.Count, PathComparer2.Instance)
			Dim _file, _sourceFile, _cacheFilePng As FilePath2
			For Each _track As MediaFile In _tracks
				_sourceFile = GetSourceFile(_track)
				If Not _sourceFile.IsEmpty() Then
					_cacheFilePng = GetCacheFile(_sourceFile)
					_cacheFilePng.SetExtension(".png")
					_pngFiles.Add(_cacheFilePng)
				End If
			Next
			For Each _file In FileServices.FileServices.FileSearch.yrf(CacheFolders.GetAlbumCoversFolder(), "*.png", FileServices.SearchOption.AllDirectories)
				If Not _pngFiles.Contains(_file) Then
					FileServices.FileServices.FileService.yqe(_file, True)
				End If
			Next
			SyncLock _cachedFiles
				_cacheLoaded = False
				_cachedFiles.Clear()
				LoadCachedFileList()
			End SyncLock
		End Sub

		''' <summary>
		''' Callers must hold the _cachedFiles lock. The flag is set before the scan, so a failing
		''' scan is not repeated until something clears it.
		''' </summary>
		Private Shared Sub LoadCachedFileList()
			If Not _cacheLoaded Then
				_cacheLoaded = True
				For Each _file As FilePath2 In FileServices.FileServices.FileSearch.yrh(CacheFolders.GetAlbumCoversFolder(), "*.*", FileServices.SearchOption.AllDirectories, False)
					_cachedFiles.Add(_file)
				Next
			End If
		End Sub

		Private Shared Function IsCached(ByVal _key As FilePath2) As Boolean
			SyncLock _cachedFiles
				LoadCachedFileList()
				Return _cachedFiles.Contains(_key)
			End SyncLock
		End Function

		''' <summary>
		''' Uses the _cachedFiles lock, which also guards _pendingImages.
		''' </summary>
		Private Shared Function TryGetPending(ByVal _key As FilePath2, ByRef _value As ByteBuffer) As Boolean
			SyncLock _cachedFiles
				If _pendingImages.TryGetValue(_key, _value) Then
					Return True
				End If
			End SyncLock
			Return False
		End Function

		''' <summary>
		''' Large size keeps the ".dat" name from GetCacheFile; Small checks ".png" and Medium
		''' checks ".jpg".
		''' </summary>
		Public Shared Function HasThumbnail(ByVal _track As MediaFile, ByVal _res As ArtworkSize) As Boolean
			Dim _file As FilePath2 = GetSourceFile(_track)
			If Not _file.IsEmpty() Then
				Dim _cacheFile As FilePath2 = GetCacheFile(_file)
				Select Case _res
					Case ArtworkSize.Small
						_cacheFile.SetExtension(".png")
					Case ArtworkSize.Medium
						_cacheFile.SetExtension(".jpg")
				End Select
				Return IsCached(_cacheFile)
			End If
			Return False
		End Function

		''' <summary>
		''' Tries a temp-file source read directly, then a pending in-memory image, then the cached
		''' file. It builds a new thumbnail only when the track is opened. Failures return Nothing.
		''' </summary>
		Public Shared Function LoadThumbnailBitmap(ByVal _track As MediaFile, ByVal _res As ArtworkSize) As Bitmap
			Dim _saved As ByteBuffer = Nothing
			Try
				Dim _file As FilePath2 = GetSourceFile(_track)
				If Not _file.IsEmpty() Then
					If TempFiles.IsTempFile(_file) Then
						Return ImageLoader.ezm(_file)
					End If
					Dim _cacheFile As FilePath2 = GetCacheFile(_file)
					Dim _sizedFile As FilePath2 = _cacheFile
					Select Case _res
						Case ArtworkSize.Small
							_sizedFile.SetExtension(".png")
						Case ArtworkSize.Medium
							_sizedFile.SetExtension(".jpg")
					End Select
					If TryGetPending(_sizedFile, _saved) Then
						Return ImageLoader.ezo(_saved)
					End If
					If IsCached(_sizedFile) Then
						Return ImageLoader.ezm(_sizedFile)
					End If
					If _track.LoadState = LoadState.Opened Then
						' Passes the ".dat" path; CreateThumbnail derives the .png and .jpg names
						' from it.
						Return ImageLoader.ezo(CreateThumbnail(_track, _cacheFile, _res))
					End If
				End If
			Catch
			End Try
			Return Nothing
		End Function

		''' <summary>
		''' Always goes through CreateThumbnail, which reuses a cached .dat as its source. When that
		''' throws an IOException, the .dat file is read directly as a fallback.
		''' </summary>
		Public Shared Function GetThumbnail(ByVal _track As MediaFile, ByVal _res As ArtworkSize) As ByteBuffer
			Try
				Dim _file As FilePath2 = GetSourceFile(_track)
				If Not _file.IsEmpty() Then
					Dim _cacheFile As FilePath2 = GetCacheFile(_file)
					Try
						Return CreateThumbnail(_track, _cacheFile, _res)
					Catch ex As IO.IOException
						If IsCached(_cacheFile) Then
							Return ImageLoader.fab(_cacheFile)
						End If
					End Try
				End If
			Catch
			End Try
			Return Nothing
		End Function

		' if the image file doesn't already exist, then it is retrieved from the tags (or folder file) and placed in cache
		Private Shared Function CreateThumbnail(ByVal _track As MediaFile, ByVal _file As FilePath2, ByVal _res As ArtworkSize) As ByteBuffer
			' _file is the ".dat" cache path. The small and medium files share its folder and base
			' name.
			Dim _imageFiles As List(Of PictureInfo) = Nothing
			Dim _cacheFilePng As FilePath2 = TempFiles.ResolveFile(_file.GetDirectory(), _file.GetNameWithoutExtension() & ".png")
			Dim _cacheFileJpg As FilePath2 = TempFiles.ResolveFile(_file.GetDirectory(), _file.GetNameWithoutExtension() & ".jpg")
			Dim _imagePng As ByteBuffer = Nothing
			Dim _imageJpg As ByteBuffer = Nothing
			Dim _image As ByteBuffer = Nothing
			Dim _addedorig As Boolean, _addedpng As Boolean, _addedjpg As Boolean
			Dim _cacheCheckedPng As Boolean
			Dim _cacheCheckedJpg As Boolean
			Dim _cacheChecked As Boolean
			' Takes a snapshot of pending images under the lock, so a thread building the same
			' image is reused rather than repeated.
			SyncLock _cachedFiles
				LoadCachedFileList()
				_cacheCheckedPng = _pendingImages.TryGetValue(_cacheFilePng, _imagePng)
				_cacheCheckedJpg = _pendingImages.TryGetValue(_cacheFileJpg, _imageJpg)
				_cacheChecked = _pendingImages.TryGetValue(_file, _image)
			End SyncLock
			_addedpng = False
			_addedjpg = False
			_addedorig = False
			Try
				' Source order: pictures TrackLibrary holds as pending (with PreferFolder, the
				' first one with HasEmbedding), then the cached .dat, then the track's first
				' artwork.
				If Not _cacheChecked Then
					If Not TrackLibrary.TryGetPendingPictures(_track, _imageFiles) Then
						If Not IsCached(_file) Then
							_image = _track.GetFirstArtworkInfo()
						Else
							_image = ImageLoader.fab(_file)
						End If
					ElseIf _imageFiles.Count > 0 Then
						Dim k As Integer = 0
						If TagSettings.ArtworkSettings.PreferFolder Then
							For i As Integer = 0 To _imageFiles.Count - 1
								If _imageFiles(i).Descriptor.HasEmbedding() Then
									k = i
									Exit For
								End If
							Next
						End If
						_image = _imageFiles(k).Data
					End If
					' The original is published only when no other thread already did. _addedorig
					' records ownership, so only this call removes it in Finally.
					SyncLock _cachedFiles
						If Not _pendingImages.ContainsKey(_file) Then
							_addedorig = True
							_pendingImages.Add(_file, _image)
						End If
					End SyncLock
					' The full image is written only for Large requests. TryBeginWrite stops two
					' threads writing one file, and the file joins _cachedFiles only after the
					' write.
					If _res = ArtworkSize.Large AndAlso TryBeginWrite(_file) Then
						Try
							ImageLoader.ezv(_image, _file)
							SyncLock _cachedFiles
								_cachedFiles.Add(_file)
							End SyncLock
						Finally
							EndWrite(_file)
						End Try
					End If
				End If
				' When another thread already had this size pending, its bytes are returned
				' without re-encoding.
				If _res = ArtworkSize.Small AndAlso Not _cacheCheckedPng Then
					' Small thumbnails are PNG in a square of AppSettings2.ArtworkSmallSize on
					' each side.
					_imagePng = ImageLoader.ezu(_image, System.Drawing.Imaging.ImageFormat.Png, New Size(AppSettings2.ArtworkSmallSize, AppSettings2.ArtworkSmallSize))
					SyncLock _cachedFiles
						If Not _pendingImages.ContainsKey(_cacheFilePng) Then
							_addedpng = True
							_pendingImages.Add(_cacheFilePng, _imagePng)
						End If
					End SyncLock
					If TryBeginWrite(_cacheFilePng) Then
						Try
							ImageLoader.ezv(_imagePng, _cacheFilePng)
							SyncLock _cachedFiles
								_cachedFiles.Add(_cacheFilePng)
							End SyncLock
						Finally
							EndWrite(_cacheFilePng)
						End Try
					End If
				ElseIf _res = ArtworkSize.Medium AndAlso Not _cacheCheckedJpg Then
					' Medium thumbnails are JPEG within 350x350, scaled by DisplayScale.
					_imageJpg = ImageLoader.ezu(_image, System.Drawing.Imaging.ImageFormat.Jpeg, DisplayScale.ScaleSize(350, 350))
					SyncLock _cachedFiles
						If Not _pendingImages.ContainsKey(_cacheFileJpg) Then
							_addedjpg = True
							_pendingImages.Add(_cacheFileJpg, _imageJpg)
						End If
					End SyncLock
					If TryBeginWrite(_cacheFileJpg) Then
						Try
							ImageLoader.ezv(_imageJpg, _cacheFileJpg)
							SyncLock _cachedFiles
								_cachedFiles.Add(_cacheFileJpg)
							End SyncLock
						Finally
							EndWrite(_cacheFileJpg)
						End Try
					End If
				End If
				' Returns the image for the requested size; sizes other than Small and Medium get
				' the full image.
				Select Case _res
					Case ArtworkSize.Small
						Return _imagePng
					Case ArtworkSize.Medium
						Return _imageJpg
					Case Else
						Return _image
				End Select
			Finally
				' remove the pending images, also when the thread was aborted
				If _addedpng OrElse _addedjpg OrElse _addedorig Then
					' Only entries this call added are removed. Later readers then find the
					' written file through _cachedFiles.
					SyncLock _cachedFiles
						If _addedpng Then
							_pendingImages.Remove(_cacheFilePng)
						End If
						If _addedjpg Then
							_pendingImages.Remove(_cacheFileJpg)
						End If
						If _addedorig Then
							_pendingImages.Remove(_file)
						End If
					End SyncLock
				End If
			End Try
		End Function

		''' <summary>
		''' Does nothing unless the track is opened. With _checkExists, an existing file of the
		''' requested size is kept; without it the thumbnail is always rebuilt. Errors are
		''' swallowed.
		''' </summary>
		Public Shared Sub EnsureThumbnail(ByVal _track As MediaFile, ByVal _res As ArtworkSize, ByVal _checkExists As Boolean)
			If _track.LoadState = LoadState.Opened Then
				Try
					Dim _file As FilePath2 = GetSourceFile(_track)
					If Not _file.IsEmpty() Then
						Dim _cacheFile As FilePath2 = GetCacheFile(_file)
						If Not _checkExists Then
							CreateThumbnail(_track, _cacheFile, _res)
						Else
							Dim _sizedFile As FilePath2 = _cacheFile
							Select Case _res
								Case ArtworkSize.Small
									_sizedFile.SetExtension(".png")
								Case ArtworkSize.Medium
									_sizedFile.SetExtension(".jpg")
							End Select
							If Not IsCached(_sizedFile) Then
								CreateThumbnail(_track, _cacheFile, _res)
							End If
						End If
					End If
				Catch
				End Try
			End If
		End Sub

		''' <summary>
		''' Returns False when another thread is already writing this file, so the caller skips the
		''' write.
		''' </summary>
		Private Shared Function TryBeginWrite(ByVal _key As FilePath2) As Boolean
			SyncLock _filesInProgress
				Return _filesInProgress.Add(_key)
			End SyncLock
		End Function

		Private Shared Sub EndWrite(ByVal _key As FilePath2)
			SyncLock _filesInProgress
				_filesInProgress.Remove(_key)
			End SyncLock
		End Sub

		''' <summary>
		''' Deletes the cache files of whatever source GetSourceFile picks for the track. Errors are
		''' swallowed.
		''' </summary>
		Public Shared Sub RefreshThumbnails(ByVal _track As MediaFile, ByVal _pngOnly As Boolean)
			Try
				Dim _file As FilePath2 = GetSourceFile(_track)
				If Not _file.IsEmpty() Then
					DeleteCacheFiles(GetCacheFile(_file), _pngOnly)
				End If
			Catch
			End Try
		End Sub

		''' <summary>
		''' The lambda captures _cacheFile itself, so each SetExtension changes which file the next
		''' Invoke deletes: .dat, then .jpg, then .png, or only .png with _pngOnly. A file is
		''' deleted only when _cachedFiles listed it.
		''' </summary>
		Private Shared Sub DeleteCacheFiles(ByVal _cacheFile As FilePath2, ByVal _pngOnly As Boolean)
			Dim _tempDeleteMethod As New MethodInvoker(Sub()
														   SyncLock _cachedFiles
															   LoadCachedFileList()
															   If _cachedFiles.Remove(_cacheFile) Then
																   FileServices.FileServices.FileService.yqe(_cacheFile, True)
															   End If
														   End SyncLock
													   End Sub)
			If Not _pngOnly Then
				_tempDeleteMethod.Invoke()
				_cacheFile.SetExtension(".jpg")
				_tempDeleteMethod.Invoke()
			End If
			_cacheFile.SetExtension(".png")
			_tempDeleteMethod.Invoke()
		End Sub

		' moves the cache files of _file to the cache files of the track
		Public Shared Sub MoveEmbeddedThumbnail(ByVal _track As MediaFile, ByVal _file As FilePath2)
			' Runs only when the track's first source is its own file, which is when cache files
			' are named after the track path.
			If GetSourceKind(_track) = ArtworkSource2.EmbedInFile Then

				Dim _cacheFileFrom As FilePath2 = GetCacheFile(_file)
				Dim _cacheFileTo As FilePath2 = GetCacheFile(_track.Path)
				Dim ext() As String = {".dat", ".png", ".jpg"}

				For Each e As String In ext
					Try
						_cacheFileFrom.SetExtension(e)
						If IsCached(_cacheFileFrom) Then

							_cacheFileTo.SetExtension(e)

							' The in-memory list is updated before the disk move. An existing
							' target is deleted first, and the move is asked to overwrite.
							SyncLock _cachedFiles
								LoadCachedFileList()
								_cachedFiles.Remove(_cacheFileFrom)
								_cachedFiles.Add(_cacheFileTo)
							End SyncLock

							If FileServices.FileServices.FileService.ypv(_cacheFileTo) Then
								FileServices.FileServices.FileService.yqe(_cacheFileTo, True)
							End If
							FileServices.FileServices.FileService.yqh(_cacheFileFrom, _cacheFileTo, True)

						End If
					Catch
					End Try
				Next

			End If
		End Sub

		' gets the art file associated with this track
		Private Shared Function GetSourceFile(ByVal _track As MediaFile) As FilePath2
			' Decides which file names the cache entry. Tracks linked to one image share
			' thumbnails, while tracks without links use their own path or, when folder.jpg is
			' scanned, the folder image.
			If _track Is Nothing Then
				Return FilePath2.Empty
			End If
			If _track.Artwork.alxw() = 0 Then
				If ArtworkService2._hasFolderThumb AndAlso _track.Path.IsValidPath() Then
					Return TempFiles.GetFolderImage(_track)
				End If
				Return _track.Path
			End If
			Dim _index As Integer = 0
			' With PreferFolder, the first link with HasEmbedding wins over index 0. GetSourceKind
			' does not apply this rule.
			If TagSettings.ArtworkSettings.PreferFolder Then
				For c As Integer = 0 To _track.Artwork.alxw() - 1
					If _track.Artwork(c).HasEmbedding() Then
						_index = c
						Exit For
					End If
				Next
			End If
			Dim _link As ArtworkLink = _track.Artwork(_index)
			If _link.HasEmbedding() Then
				If Not _link.GetPath().IsEmpty() Then
					Return _link.GetPath()
				End If
			End If
			' A folder-thumb link without a path maps to the folder image; everything else falls
			' back to the track's path.
			If (_link.EmbedMode And ArtworkSource2.FolderThumb) = ArtworkSource2.FolderThumb Then
				Return TempFiles.GetFolderImage(_track)
			End If
			Return _track.Path
		End Function

		''' <summary>
		''' Same rules as GetSourceFile, but it always reads link 0 and returns the kind instead of
		''' the path.
		''' </summary>
		Private Shared Function GetSourceKind(ByVal _track As MediaFile) As ArtworkSource2
			If _track.Artwork.alxw() = 0 Then
				If ArtworkService2._hasFolderThumb AndAlso _track.Path.IsValidPath() Then
					Return ArtworkSource2.FolderThumb
				End If
				Return ArtworkSource2.EmbedInFile
			End If
			Dim _link As ArtworkLink = _track.Artwork(0)
			If _link.HasEmbedding() Then
				If Not _link.GetPath().IsEmpty() Then
					Return ArtworkSource2.LinkToSource
				End If
			End If
			If (_link.EmbedMode And ArtworkSource2.FolderThumb) = ArtworkSource2.FolderThumb Then
				Return ArtworkSource2.FolderThumb
			End If
			Return ArtworkSource2.EmbedInFile
		End Function

		''' <summary>
		''' Hashes the source folder and file name, ignoring case, into
		''' "&lt;digit&gt;\&lt;folderhash&gt;_&lt;namehash&gt;.dat". The part up to the first "\"
		''' (such as a drive) is dropped before hashing, so the same folder on another drive letter
		''' gives the same name.
		''' </summary>
		Private Shared Function GetCacheFile(ByVal _file As FilePath2) As FilePath2
			Dim _folder As String
			Dim _hashCode As Integer
			If _file.GetPathKind() = FileKind2.Url Then
				Dim _idx As Integer = _file.GetRaw().LastIndexOf("/"c)
				If _idx = -1 Then
					_folder = _file.GetRaw()
				Else
					_folder = _file.GetRaw().Substring(0, _idx)
				End If
				_hashCode = StringComparer.OrdinalIgnoreCase.GetHashCode(_folder.Substring(_folder.IndexOf("/"c) + 1))
			Else
				_folder = CStr(_file.GetDirectory())
				_hashCode = StringComparer.OrdinalIgnoreCase.GetHashCode(_folder.Substring(_folder.IndexOf("\"c) + 1))
			End If
			' The subfolder is the absolute value of hash Mod 10, spreading files over ten
			' folders. A hash of -23 gives -3, so subfolder "3", and Hex(-23) gives "FFFFFFE9".
			Return TempFiles.ResolveFile(CacheFolders.GetAlbumCoversFolder(), Math.Abs(_hashCode Mod 10).ToString() & "\" & Hex(_hashCode) & "_" & Hex(StringComparer.OrdinalIgnoreCase.GetHashCode(_file.GetFileName())) & ".dat")
		End Function

		''' <summary>
		''' Returns the ".dat" path; callers change the extension for other sizes.
		''' </summary>
		Public Shared Function GetThumbnailFilePathForTrack(ByVal _track As MediaFile) As FilePath2
			Dim _file As FilePath2 = GetSourceFile(_track)
			If Not _file.IsEmpty() Then
				Return GetCacheFile(_file)
			Else
				Return FilePath2.Empty
			End If
		End Function

	End Class

	''' <summary>
	''' Holds one SyncState for the current artwork key. _generation goes up on every track change
	''' or reset, each state stores it in _retryCount, and a worker calls back only when the two
	''' still match.
	''' </summary>
	Public NotInheritable Class ArtworkRetriever

		Public Shared Event ArtworkChanged As ArtworkChangedHandler

		''' <summary>
		''' Last key from GetTrackKey; a differing key means the track changed.
		''' </summary>
		Private Shared _currentKey As String
		Private Shared _currentIndex As Integer = 0
		Private Shared _state As Global.SyncState
		''' <summary>
		''' Read by workers after a memory barrier, so results for an older track are dropped.
		''' </summary>
		Private Shared _generation As Integer = 0

		' threading
		Private Shared ReadOnly _lock As New Object
		''' <summary>
		''' Replaced with a new list on each track change; the old list is passed to the new worker.
		''' </summary>
		Private Shared _workerThreads As New List(Of Threading.Thread)
		''' <summary>
		''' The single-argument Timer constructor starts the timer stopped, until Change gives it a
		''' due time.
		''' </summary>
		Private Shared ReadOnly _slideshowTimer As New Threading.Timer(AddressOf OnSlideshowTick)

		''' <summary>
		''' Hooks play-state changes the first time the class is used; Shutdown unhooks it.
		''' </summary>
		Shared Sub New()
			NowPlayingQueue.afby(New NowPlayingQueue.PlayStateHandler(AddressOf OnPlayStateChanged))
		End Sub

		''' <summary>
		''' Aborts every live worker, releases the current state's handle and stops the slideshow
		''' timer.
		''' </summary>
		Public Shared Sub Shutdown()
			NowPlayingQueue.afbz(New NowPlayingQueue.PlayStateHandler(AddressOf OnPlayStateChanged))
			For i As Integer = _workerThreads.Count - 1 To 0 Step -1
				If _workerThreads(i).IsAlive Then
					_workerThreads(i).Abort()
				End If
			Next
			If _state IsNot Nothing Then
				_state.ReleaseHandle()
			End If
			_slideshowTimer.Change(-1, -1)
		End Sub

		' stop the threads and processing and clear the track
		Public Shared Sub ResetState()
			' Does nothing when there is no state. Raising _generation first means a worker that
			' survives the abort skips its callback.
			If _state IsNot Nothing Then
				_generation += 1
				For i As Integer = _workerThreads.Count - 1 To 0 Step -1
					If _workerThreads(i).IsAlive Then
						_workerThreads(i).Abort()
					End If
				Next
				_workerThreads.Clear()
				_currentKey = Nothing
				If _state IsNot Nothing Then
					_state.ReleaseHandle()
					_state = Nothing
				End If
			End If
		End Sub

		' start automatic slideshow (or stop it)
		Public Shared Sub SetRefreshInterval(ByVal _on As Boolean)
			' Slideshow steps every 30,000 ms while a state exists. Turning it off also rewinds to
			' the first image.
			If _on AndAlso _state IsNot Nothing Then
				_slideshowTimer.Change(30000, 30000)
			Else
				_slideshowTimer.Change(-1, -1)
				ShowNextArtwork(True)
			End If
		End Sub

		' change to particular index
		' assumes there are multiple images
		Public Shared Sub SetCurrentIndex(ByVal _index As Integer)
			' Stores _index - 1 because ShowNextArtwork(False) adds one before loading: index 2
			' becomes 1, then 2 is shown. The timer restarts so the chosen image stays a full
			' period. The nested SyncLock on _lock is safe because Monitor locks re-enter on the
			' same thread.
			SyncLock _lock
				If _state IsNot Nothing Then
					Dim _track As MediaFile = _state._currentTrack
					If _track IsNot Nothing AndAlso _track.Artwork.alxw() > 1 AndAlso _index < _track.Artwork.alxw() Then
						_currentIndex = _index - 1
						ShowNextArtwork(False)
						_slideshowTimer.Change(30000, 30000)
					End If
				End If
			End SyncLock
		End Sub

		''' <summary>
		''' Requests artwork for the given track without callbacks, starting a worker if the key
		''' changed.
		''' </summary>
		Public Shared Sub RefreshTrackArtwork(ByVal _track As MediaFile)
			PrepareArtwork(_track, Nothing, Nothing, False, False, False)
		End Sub

		''' <summary>
		''' Synchronous attempt for the playing track. It returns a local image at once, or Nothing
		''' while a worker is needed.
		''' </summary>
		Public Shared Function GetArtwork() As FileServices.ImageCodec
			Return PrepareArtwork(PlaybackService.ajhh(), Nothing, Nothing, False, True, False)
		End Function

		Public Shared Function GetArtworkAsync(ByVal _callbackUi As MethodInvoker, ByVal _callback As TrackStateHandler) As FileServices.ImageCodec
			Return PrepareArtwork(PlaybackService.ajhh(), _callbackUi, _callback, False, False, False)
		End Function

		Public Shared Function TryGetArtwork(ByVal _callbackUi As MethodInvoker, ByVal _callback As TrackStateHandler, ByRef _callInitiated As Boolean) As FileServices.ImageCodec
			Return PrepareArtwork(PlaybackService.ajhh(), _callbackUi, _callback, False, False, _callInitiated)
		End Function

		''' <summary>
		''' _callbackAlways is set, so the callback fires even on early returns with no image.
		''' </summary>
		Public Shared Sub RequestArtwork(ByVal _callbackUi As MethodInvoker, ByVal _callback As TrackStateHandler)
			PrepareArtwork(PlaybackService.ajhh(), _callbackUi, _callback, True, False, False)
		End Sub

		' determines if the artwork should be prepared in a new thread or not
		Private Shared Function PrepareArtwork(ByVal _track As MediaFile, ByVal _callbackUi As MethodInvoker, ByVal _callback As TrackStateHandler, ByVal _callbackAlways As Boolean, ByVal _runNow As Boolean, ByRef _callbackInitiated As Boolean) As FileServices.ImageCodec
			' Decides among stopping, reusing a finished result, returning synchronously, or
			' starting a worker. Returns an image only on the synchronous and finished-result
			' paths; other paths return Nothing.
			Dim _overlay As FileServices.ImageCodec = Nothing
			' Tracks without links first get ResolveAsxOrigin, before their key is computed.
			If _track IsNot Nothing AndAlso _track.Artwork.alxw() = 0 Then
				TrackLibrary.ResolveAsxOrigin(_track)
			End If
			SyncLock _lock
				' Slot 3 stays Nothing unless the track changed, and slot 4 is replaced with the
				' new state below.
				Dim _parameters() As Object = {_track, _callbackUi, _callback, Nothing, _state}
				_callbackInitiated = False
				' Early-return paths call back only for RequestArtwork-style calls, never when
				' _runNow is set.
				Dim _callbackAvailable As Boolean = _callback IsNot Nothing AndAlso _callbackAlways AndAlso Not _runNow
				Dim _fn As String = ArtworkService2.GetTrackKey(_track)
				If _track Is Nothing Then

					' track no longer there, stop the current processing
					_slideshowTimer.Change(-1, -1)
					' With no track, the slideshow stops and all state is cleared.
					ResetState()
					If _callbackAvailable Then
						_callback.Invoke(_track, Nothing, False)
					End If
					Return Nothing

				ElseIf String.Compare(_fn, _currentKey, StringComparison.OrdinalIgnoreCase) <> 0 Then

					' track has changed
					_slideshowTimer.Change(-1, -1)
					' A new key releases the old image, starts a new generation at index 0, and
					' hands the old thread list to the worker created below.
					If _state IsNot Nothing Then
						_state.ReleaseHandle()
					End If
					_generation += 1
					_currentIndex = 0
					_state = New Global.SyncState With {._retryCount = _generation, ._currentTrack = _track}
					_currentKey = _fn
					_parameters(3) = _workerThreads
					_parameters(4) = _state
					_workerThreads = New List(Of Threading.Thread)
					' With _runNow, local artwork found on this thread is stored at once. Setting
					' _isCancelled marks the state as holding a finished result, which later calls
					' return directly.
					If _runNow AndAlso ArtworkService2.TryGetTrackArtwork(_track, _overlay) Then
						_state.SetHandle(_overlay)
						_state._isCancelled = True
						_state._isDone = False
						If Settings.CoverArtEnabled Then
							_slideshowTimer.Change(30000, 30000)
						End If
						Return _state.GetHandle()
					End If

				ElseIf _state Is Nothing Then

					' State was reset for this key, so nothing is pending and no worker is
					' started.
					If _callbackAvailable Then
						_callback.Invoke(_track, Nothing, False)
					End If
					Return Nothing

				ElseIf _state._isCancelled Then

					' A finished result for the same key is returned directly, with its _isDone
					' flag passed on.
					_state._currentTrack = _track
					If _callbackAvailable Then
						_callback.Invoke(_track, _state.GetHandle(), _state._isDone)
					End If
					Return _state.GetHandle()

				ElseIf _runNow AndAlso _callback Is Nothing Then

					' A synchronous call without a callback never starts a worker.
					Return Nothing

				End If

				' Every other path starts a background worker and returns Nothing, with
				' _callbackInitiated telling the caller to expect the callback.
				_callbackInitiated = True
				Dim _worker As New Threading.Thread(AddressOf PrepareArtworkThread) With {.IsBackground = True}
				_workerThreads.Add(_worker)
				_worker.Start(_parameters)
			End SyncLock
			Return Nothing
		End Function

		''' <summary>
		''' Worker: aborts older workers, finds local artwork, tries a web search when needed,
		''' stores the result on the state, and then calls back if the generation still matches. All
		''' errors are swallowed.
		''' </summary>
		Private Shared Sub PrepareArtworkThread(ByVal state As Object)
			Try
				Dim _arguments() As Object = CType(state, Object())
				Dim _track As MediaFile = CType(_arguments(0), MediaFile)
				Dim _callbackUi As MethodInvoker = CType(_arguments(1), MethodInvoker)
				Dim _callback As TrackStateHandler = CType(_arguments(2), TrackStateHandler)
				Dim _threads As List(Of Threading.Thread) = CType(_arguments(3), List(Of Threading.Thread))
				Dim _info As Global.SyncState = CType(_arguments(4), Global.SyncState)
				Dim _overlay As FileServices.ImageCodec
				' A worker started for a new track aborts the older workers from index Count-1
				' down to 1.
				If _threads IsNot Nothing Then
					For x As Integer = _threads.Count - 1 To 1 Step -1
						If _threads(x).IsAlive Then
							_threads(x).Abort()
						End If
					Next
				ElseIf _info._isBusy AndAlso _callbackUi IsNot Nothing Then
					' A repeat request while a web search runs gets the UI callback at once.
					_callbackUi.Invoke()
				End If
				Dim _pendingTracks As List(Of MediaFile) = Nothing
				Dim _firstRun As Boolean

				' only 1 thread at a time is allowed to change the info
				SyncLock _info._syncLock
					' A second worker for the same state waits on the lock, then sees _isCancelled
					' set and skips the lookup.
					_firstRun = Not _info._isCancelled
					If _firstRun Then

						' determine image available from tags, then file
						_overlay = Nothing
						Try
							ArtworkService2.TryGetTrackArtwork(_track, _overlay)
							' For URL tracks without local data, the first link's path is loaded
							' through ImageCodec.ykn.
							If _overlay Is Nothing AndAlso _track.Artwork.alxw() > 0 AndAlso _track.Path.GetPathKind() = FileKind2.Url Then
								If Not _track.Artwork(0).GetPath().IsEmpty() Then
									_overlay = FileServices.ImageCodec.ykn(_track.Artwork(0).GetPath())
								End If
							End If
						Catch
							_overlay = Nothing
						End Try

						' A web search is tried only when no local image was found, or always for
						' radio. It also requires auto-download to be enabled, a non-empty
						' album artist, and an album or a title.
						_info._isBusy = If(_overlay Is Nothing OrElse _track.IsRadio(), Not TagSettings.ArtworkSettings.AutoDownloadDisabled AndAlso _track.GetTagValue(MusicBee.Media.TagCode.AlbumArtist).Length > 0 AndAlso (_track.HasAlbum() OrElse _track.HasTagValue(MusicBee.Media.TagCode.Title)), False)

						If _info._isBusy Then
							Try
								If _callbackUi IsNot Nothing Then
									_callbackUi.Invoke()
								End If

								' get the artwork from the web
								If _track.IsRadio() OrElse _track.IsStream() Then

									' Radio and streams search by artist and title, then fall back
									' to the artist thumb when that gave nothing.
									Dim _artist As String = _track.GetPrimaryArtistKey()
									If _artist.Length > 0 Then
										Dim _overlayWeb As ByteBuffer = Nothing
										If _track.HasTagValue(MusicBee.Media.TagCode.Title) Then
											Try
												Dim _foundWeb As QueryContext = ArtSearchService.ArtworkSearchApi.fjr(ArtSearchService.ArtworkSearchApi.fjq(_artist, _track.GetTagValue(MusicBee.Media.TagCode.Title)))
												If _foundWeb IsNot Nothing Then
													_overlayWeb = _foundWeb.Source
												End If
											Catch
											End Try
										End If
										If _overlayWeb.IsEmpty() Then
											_overlayWeb = ArtistData.ArtistThumbs.GetThumbArtwork(_artist)
										End If
										_overlay = FileServices.ImageCodec.yko(_overlayWeb, False)
									End If

								Else

									' Albums search with the track's core tag entries. _isDone is
									' set True only here, on a web hit.
									Dim _found As QueryContext = ArtSearchService.ArtworkSearchApi.fjr(_track.GetCoreTagEntries())
									If _found IsNot Nothing Then
										_info._isDone = True
										_overlay = FileServices.ImageCodec.yko(_found.Source, True)
										If TagSettings.ArtworkSettings.AutoSaveDownloaded AndAlso _track.IsPlayable() Then
											_pendingTracks = New List(Of MediaFile) From {_track}
											If _track.HasAlbum() Then
												' With AutoSaveDownloaded, the image is also applied
												' to tracks sharing the album key that have no
												' artwork links.
												For Each trackLinked As MediaFile In AppState.hsm(New PlaylistCriteria(New TagCondition(MusicBee.Media.TagCode.AlbumUniqueId, _track.GetAlbumKey().ToString())), False)
													If trackLinked.Path <> _track.Path AndAlso trackLinked.Artwork.alxw() = 0 Then
														_pendingTracks.Add(trackLinked)
													End If
												Next
											End If
											Dim _tempArtwork As New PictureInfo(PictureType.AlbumFrontCover, _found.Source)
											ArtworkService.TryAddArtworkQuietly(_track, _tempArtwork)
											ArtworkService.ApplyArtworkToTracks(_pendingTracks, _tempArtwork, 0)
										End If
									End If

								End If
							Catch
							End Try
							' Cleared even after an exception, so later requests do not see a
							' search still running.
							_info._isBusy = False
						End If

						' The result may be Nothing; _isCancelled still marks the state as
						' finished.
						_info._activeHandle = _overlay
						_info._isCancelled = True
					End If
				End SyncLock

				' Library updates run on the UI thread, outside the state lock.
				If _pendingTracks IsNot Nothing Then
					Try
						Program.InvokeOnUi(New MethodInvoker(Sub() Program.UpdateTracks(_pendingTracks, MusicBee.Media.TagCode.Artwork, False)))
					Catch
					End Try
				End If

				' Makes sure _generation is read fresh, since other threads change it without this
				' lock.
				Threading.Thread.MemoryBarrier()
				' A mismatch means the track changed or state was reset meanwhile, so the result
				' is not reported.
				If _info._retryCount = _generation Then
					If _callback IsNot Nothing Then
						Try
							_callback.Invoke(_track, _info.GetHandle(), _info._isDone)
						Catch
						End Try
					End If
					' Only the worker that did the lookup starts the slideshow, notifies the
					' plugin bridge and cleans up temp files.
					If _firstRun Then
						If Settings.CoverArtEnabled Then
							_slideshowTimer.Change(30000, 30000)
						End If
						If PluginBridge.IsConnected() AndAlso _info.GetHandle() IsNot Nothing Then
							PluginBridge.NotifyNowPlaying(_track, _info.GetHandle())
						End If

						' delete the temp files created for earlier tracks
						SyncLock ArtworkService2._tempFilesLock
							' Deletes only the entries counted at the previous cleanup; files
							' added since then wait for the next one.
							For i As Integer = ArtworkService2._tempFileCount - 1 To 0 Step -1
								If FileServices.FileServices.FileService.yqe(ArtworkService2._tempFiles(i), True) Then
									ArtworkService2._tempFiles.RemoveAt(i)
								End If
							Next
							ArtworkService2._tempFileCount = ArtworkService2._tempFiles.Count
						End SyncLock
					End If
				End If
			Catch
			End Try
		End Sub

		Public Shared Sub InvalidateKey(ByVal _file As FilePath2)
			' Compares a path to the current key; on a match, all state is cleared and the
			' slideshow stops.
			SyncLock _lock
				If _file = _currentKey Then
					ResetState()
					_slideshowTimer.Change(-1, -1)
				End If
			End SyncLock
		End Sub

		Public Shared Sub InvalidateTrack(ByVal _track As MediaFile, ByVal _outcome As Boolean)
			Dim _result As Global.SyncState
			Dim _overlay As FileServices.ImageCodec
			SyncLock _lock
				' Tracks are matched by sort key. An unfinished state is reset so the next request
				' starts over.
				_result = _state
				If _result Is Nothing OrElse _result._currentTrack.GetSortKey() <> _track.GetSortKey() Then
					Exit Sub
				End If
				If Not _result._isCancelled Then
					ResetState()
					Exit Sub
				End If
			End SyncLock

			SyncLock _result._syncLock
				' The image is always released. With _outcome it is reloaded, and an index past
				' the track's links falls back to 0.
				_result.ReleaseHandle()
				If _outcome Then
					If _currentIndex >= _track.Artwork.alxw() Then
						_currentIndex = 0
					End If
					_overlay = Nothing
					If _currentIndex = 0 Then
						ArtworkService2.TryGetTrackArtwork(_track, _overlay)
					Else
						_overlay = _track.GetArtworkAt(_currentIndex)
					End If
					_result._activeHandle = _overlay
					_result._isCancelled = True
				End If
			End SyncLock
		End Sub

		' gets the description of the current image
		Public Shared Function GetCurrentDescription() As String
			' Text is available only for a finished state with an image and an index within the
			' track's links.
			SyncLock _lock
				If _state IsNot Nothing Then
					Dim _track As MediaFile = _state._currentTrack
					If _state._isCancelled AndAlso _state.GetHandle() IsNot Nothing AndAlso _currentIndex < _track.Artwork.alxw() Then
						Return ArtworkService2.BuildArtworkDescription(_track, _track.Artwork(_currentIndex), Nothing, _state.GetHandle())
					End If
				End If
			End SyncLock
			Return ""
		End Function

		' tick handler that moves the artwork to the next image
		Private Shared Sub OnSlideshowTick(ByVal state As Object)
			' Runs on a timer thread and advances only while cover art is enabled and playback is
			' playing.
			If Settings.CoverArtEnabled AndAlso PlaybackService.ajde = PlayState.Playing Then
				ShowNextArtwork(False)
			End If
		End Sub

		Private Shared Sub OnPlayStateChanged(ByVal _previousState As PlayState, ByVal _newState As PlayState)
			' Stopping playback returns the display to the first image.
			If _newState = PlayState.Stopped Then
				ShowNextArtwork(True)
			End If
		End Sub

		' moves to the next image (or back to the first one)
		Private Shared Sub ShowNextArtwork(ByVal _rewind As Boolean)
			' Needs more than one link. Rewinding when already at 0 does nothing. Advancing wraps:
			' with 3 links, index 2 goes to 3 and then back to 0.
			Try
				Dim _track As MediaFile
				Dim _data As FileServices.ImageCodec
				Dim _overlay As FileServices.ImageCodec = Nothing
				SyncLock _lock
					If _state IsNot Nothing Then
						_track = _state._currentTrack
						If _track IsNot Nothing AndAlso _track.Artwork.alxw() > 1 Then
							If _rewind Then
								If _currentIndex = 0 Then
									Return
								End If
								_currentIndex = 0
							Else
								_currentIndex += 1
								If _currentIndex >= _track.Artwork.alxw() Then
									_currentIndex = 0
								End If
							End If
							_data = Nothing
							Try
								_data = _track.GetArtworkAt(_currentIndex)
							Catch
								_data = Nothing
							End Try
							' The old image is disposed before the new one is stored, and the
							' event is raised outside the lock.
							If _data IsNot Nothing Then
								If _state.GetHandle() IsNot Nothing Then
									_state.GetHandle().Dispose()
								End If
								_state.SetHandle(_data)
								_overlay = _state.GetHandle()
							End If
						End If
					End If
				End SyncLock
				If _overlay IsNot Nothing Then
					RaiseEvent ArtworkChanged(_currentIndex, _overlay)
				End If
			Catch
			End Try
		End Sub

		Public Delegate Sub ArtworkChangedHandler(ByVal _index As Integer, ByVal _overlay As FileServices.ImageCodec)

	End Class

	''' <summary>
	''' Caches colours per artwork key in "AlbumCoverHashes.dat". An entry stays valid while the
	''' image's size and four sample pixels are unchanged.
	''' </summary>
	Public NotInheritable Class AlbumCoverHashStore

		Private Shared _entries As Dictionary(Of String, CoverHashEntry)
		''' <summary>
		''' Set by any change and cleared by Save, so unchanged data is never rewritten.
		''' </summary>
		Private Shared _changed As Boolean = False
		Private Shared ReadOnly _lock As New Object
		Private Shared ReadOnly _file As FilePath2 = TempFiles.ResolveFile(AppEnvironment.adio, "AlbumCoverHashes.dat")

		''' <summary>
		''' Writes only when something changed. Layout: Int32 version 1, Int32 count, then per entry
		''' the key passed through adip.vvc and the entry's eight Int32 values.
		''' </summary>
		Public Shared Sub Save()
			SyncLock _lock
			If _changed Then
				_changed = False
				Try
				Finally
					Using _stream As IO.FileStream = FileServices.FileServices.FileService.yqk(_file, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None, 65536, False)
						Using _writer As New IO.BinaryWriter(_stream)
							_writer.Write(1)
							_writer.Write(_entries.Count)
							For Each item As KeyValuePair(Of String, CoverHashEntry) In _entries
								_writer.Write(AppEnvironment.adip.vvc(item.Key))
								item.Value.Write(_writer)
							Next
						End Using
					End Using
				End Try
			End If
			End SyncLock
		End Sub

		''' <summary>
		''' Loads at most once. A missing file gives an empty store, and read errors are swallowed,
		''' keeping the entries read so far.
		''' </summary>
		Private Shared Sub Load()
			If _entries Is Nothing Then
				_entries = New Dictionary(Of String, CoverHashEntry)(521, StringComparer.OrdinalIgnoreCase)
				Try
					Using _stream As IO.FileStream = FileServices.FileServices.FileService.yqj(_file, IO.FileShare.Read, IO.FileOptions.SequentialScan, True)
						If _stream IsNot Nothing Then
							Using _reader As New IO.BinaryReader(_stream)
								_reader.ReadInt32() ' version
								Dim _count As Integer = _reader.ReadInt32()
								For i As Integer = 1 To _count
									' Keys are read through vvb, while Save writes them through
									' vvc.
									Dim key As String = AppEnvironment.adip.vvb(_reader.ReadString())
									_entries.Add(key, New CoverHashEntry(_reader))
								Next
							End Using
						End If
					End Using
				Catch
				End Try
			End If
		End Sub

		''' <summary>
		''' Replaces the entry when it is missing or its fingerprint does not match. Each colour is
		''' computed only on first use, where alpha 0 means not yet computed. Errors return
		''' Color.Empty.
		''' </summary>
		Public Shared Function GetColor(ByVal _key As String, ByVal _image As FileServices.ImageCodec, ByVal _alignment As BarAlignment) As Color
			SyncLock _lock
				Load()
				Try
					Dim _entry As CoverHashEntry = Nothing
					If Not _entries.TryGetValue(_key, _entry) OrElse Not _entry.Matches(_image) Then
						_changed = True
						_entry = New CoverHashEntry(_image)
						_entries(_key) = _entry
					End If
					If _alignment = BarAlignment.Top Then
						If _entry.GetTopColor().A = 0 Then
							_changed = True
							_entry.ComputeTopColor(_image)
						End If
						Return _entry.GetTopColor()
					End If
					If _entry.GetBottomColor().A = 0 Then
						_changed = True
						_entry.ComputeBottomColor(_image)
					End If
					Return _entry.GetBottomColor()
				Catch
				End Try
				Return Color.Empty
			End SyncLock
		End Function

		Public Shared Sub RemoveEntry(ByVal _track As MediaFile)
			' Uses the same key as the retriever, so the entry removed is the one the current
			' artwork used.
			Dim key As String = ArtworkService2.GetTrackKey(_track)
			SyncLock _lock
				Load()
				If _entries.Remove(key) Then
					_changed = True
				End If
			End SyncLock
		End Sub

		''' <summary>
		''' Fingerprint of an image: its size plus the ARGB values of four pixels at one and two
		''' thirds of each side.
		''' </summary>
		Friend NotInheritable Class CoverHashEntry
			Private _topColor As Integer
			Private _bottomColor As Integer
			Private ReadOnly _size As Size
			Private ReadOnly _samples(3) As Integer

			' create new entry from the image
			Public Sub New(ByVal _image As FileServices.ImageCodec)
				' For 600x600, x3 and y3 are 200, and the samples come from (200,200), (400,200),
				' (200,400) and (400,400) at indices 0 to 3.
				_size = _image.ykg
				Dim x3 As Integer = _size.Width \ 3
				Dim y3 As Integer = _size.Height \ 3
				For x As Integer = 1 To 2
					For y As Integer = 1 To 2
						_samples((y - 1) * 2 + x - 1) = _image.ykv(x3 * x, y3 * y).ToArgb()
					Next
				Next
			End Sub

			' load it from disk
			Public Sub New(ByVal reader As IO.BinaryReader)
				' Read order must match Write exactly.
				_topColor = reader.ReadInt32()
				_bottomColor = reader.ReadInt32()
				_size.Width = reader.ReadInt32()
				_size.Height = reader.ReadInt32()
				For i As Integer = 0 To 3
					_samples(i) = reader.ReadInt32()
				Next
			End Sub

			Public Function GetTopColor() As Color
				Return Color.FromArgb(_topColor)
			End Function

			Public Function GetBottomColor() As Color
				Return Color.FromArgb(_bottomColor)
			End Function

			''' <summary>
			''' Both colours come from ImageLoader.fae over the full stored size; they differ only
			''' in the anchor and mode arguments passed.
			''' </summary>
			Public Sub ComputeTopColor(ByVal _image As FileServices.ImageCodec)
				_topColor = ImageLoader.fae(_image, New Rectangle(0, 0, _size.Width, _size.Height), AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Right, qr.Dominant).ToArgb()
			End Sub

			Public Sub ComputeBottomColor(ByVal _image As FileServices.ImageCodec)
				_bottomColor = ImageLoader.fae(_image, New Rectangle(0, 0, _size.Width, _size.Height), AnchorStyles.Bottom, qr.Average).ToArgb()
			End Sub

			''' <summary>
			''' A size change rejects the entry before any pixel is sampled.
			''' </summary>
			Public Function Matches(ByVal _image As FileServices.ImageCodec) As Boolean
				If _image.ykg <> _size Then
					Return False
				End If
				Dim x3 As Integer = _size.Width \ 3
				Dim y3 As Integer = _size.Height \ 3
				For x As Integer = 1 To 2
					For y As Integer = 1 To 2
						If _image.ykv(x3 * x, y3 * y).ToArgb() <> _samples((y - 1) * 2 + x - 1) Then
							Return False
						End If
					Next
				Next
				Return True
			End Function

			''' <summary>
			''' Field order is the file format read by the BinaryReader constructor.
			''' </summary>
			Public Sub Write(ByVal writer As IO.BinaryWriter)
				writer.Write(_topColor)
				writer.Write(_bottomColor)
				writer.Write(_size.Width)
				writer.Write(_size.Height)
				For i As Integer = 0 To 3
					writer.Write(_samples(i))
				Next
			End Sub

		End Class

	End Class

	''' <summary>
	''' Receives the index of the track within the list passed to LinkArtworkForAll.
	''' </summary>
	Public Delegate Sub ProgressHandler(ByVal _index As Integer)

End Class
