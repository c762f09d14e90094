' Adapts a drive or settings-described location to the SyncDevice contract by forwarding each
' operation to a PluginHost2. Incoming library paths are made device-relative by cutting off the
' _targetFolder prefix before each host call. Tag arrays coming back from the host are rebuilt
' into MediaFile objects rooted at _targetFolder. The constructor chooses one of two
' configurations depending on whether the host supplies _resultKind, and the afps flag carries
' that choice into later methods. SyncItems flattens tracks and playlists into keyed string arrays
' and passes them to _host.RunSync, which reports progress back through PrepareItem, AnnounceItem
' and two result callbacks.
Imports System.Threading

Friend NotInheritable Class DriveFileSource
	Inherits SyncDevice

	''' <summary>
	''' Shared, so a handler attached once hears changes from every instance; OnHostChanged raises
	''' it on the UI thread through Program.InvokeOnUi.
	''' </summary>
	Public Shared Event PathChanged As PathChangedHandler
	Public Settings As PluginHost2.ResultKind
	Private _host As PluginHost2

	''' <summary>
	''' Assigned only in the constructor's settings branch, so it stays Nothing without settings and
	''' GetDefaultIcon then falls back to GetIcon.
	''' </summary>
	Private ReadOnly _icon As Bitmap = Nothing
	''' <summary>
	''' Set by SyncItems so the progress callbacks, which receive only a path, can pass the caller's
	''' extra data on to each Raise call.
	''' </summary>
	Private _extraData As Object

	''' <summary>
	''' Leaves every field at its default and attaches nothing to a host.
	''' </summary>
	Protected Sub New()
	End Sub
	Public Sub New(ByVal host As PluginHost2)
		_host = host
		' The same OnHostChanged delegate is later handed to _host.dar in OnSyncStarting.
		host.daq(AddressOf OnHostChanged)

		Settings = host._resultKind
		' True only when the host supplies settings, and it selects the branch taken in the
		' constructor, GetFreeSpace, GetPlaylists and SyncItems.
		afps = Settings IsNot Nothing
		_connectionKind = CType(4, FolderKind)
		afpr = False
		_isSyncing = False
		_isCancelled = False
		_queuedWork = 4096
		_pendingWork = 65536

		' With settings, the root path is used directly as the device id. Otherwise host._genre is
		' treated as a drive letter, so "E" gives the device id "E:\" and the root folder "E:".
		If afps Then
			_rootPath = Settings.dsf
			_deviceId = _rootPath
			_rootFolder = New FolderPath(_rootPath)
			_nameFilter = _deviceId
			_deviceKind = CType(4, DeviceKind)
			_refreshAfterSync = True

			_isFirstRun = Settings.dsn
			_autoRefresh = Settings.dso
			_preserveFolders = Settings.dsp
			_ignoreErrors = Settings.dsq
			_supportedFormats.AddRange(Settings.dsy())
			_icon = Settings.dsg
			' Both organiser flags are the negations of dsr and dss.
			_syncOptions = New OrganiserSettings(Me) With {.abll = Not Settings.dsr, .ablg = Not Settings.dss}
			_showProgress = True

			' All three flags simply mirror dsr.
			_allowDuplicates = Settings.dsr
			_resumePartial = Settings.dsr
			_verifyCopies = Settings.dsr

			_friendlyName = host._resultKind.dsh
			_manufacturer = host._resultKind.dsi
			afpe = host._resultKind.dsj
			_selectedIndex = host._resultKind.dsk

			_bytesFree = host._resultKind.dsm
		Else
			_rootPath = host._genre
			_deviceId = _rootPath & ":\"
			_nameFilter = Nothing
			_rootFolder = New FolderPath(_rootPath & ":")
			_isFirstRun = False
			_preserveFolders = False
			_autoRefresh = False

			_verifyCopies = True
			_ignoreErrors = False
			_allowDuplicates = True
			_resumePartial = True
			_showProgress = False
			_refreshAfterSync = False
		End If
		' The length of this path is the prefix that ToDeviceFolder and ToDevicePath remove.
		_targetFolder = New FolderPath(_deviceId)
	End Sub

	''' <summary>
	''' Runs at most once, because _host is cleared afterwards; host-backed members called after
	''' this find _host set to Nothing.
	''' </summary>
	Public Overrides Sub OnSyncStarting()
		If _host IsNot Nothing Then
			_host.dar(AddressOf OnHostChanged)
			_host.dat(EventName.MusicBeeClosing)
			_host = Nothing
		End If
	End Sub

	Private Sub OnHostChanged(ByVal kind As ChangeKind, ByVal path As String)
		' Only change kinds whose numeric value is 4 or more are forwarded.
		If CInt(kind) >= 4 Then
			Program.InvokeOnUi(New MethodInvoker(Sub() RaiseEvent PathChanged(Me, kind, path)))
		End If
	End Sub

	''' <summary>
	''' Assumes key starts with _targetFolder and cuts the prefix off by length. For example, with
	''' target "E:\", the path "E:\Music\A" becomes "Music\A". An empty key maps to an empty path.
	''' </summary>
	Private Function ToDeviceFolder(ByVal key As FolderPath) As FolderPath
		Return CType(If(key.IsEmpty(), "", key.Path.Substring(_targetFolder.Path.Length)), FolderPath)
	End Function
	''' <summary>
	''' There is no empty-path case here, so a raw path shorter than the prefix makes Substring
	''' throw.
	''' </summary>
	Private Function ToDevicePath(ByVal key As FilePath2) As FilePath2
		Return CType(key.GetRaw().Substring(_targetFolder.Path.Length), FilePath2)
	End Function
	''' <summary>
	''' Always asks to skip the sync. When _host.dcf returns true, it also removes this device id
	''' from DeviceRegistry.
	''' </summary>
	Public Overrides Function ShouldSkipSync() As Boolean
		If _host.dcf() Then DeviceRegistry.RemoveItem(_deviceId)
		Return True
	End Function
	Public Overrides Sub OnSyncFinished()
		_host.dcc()
	End Sub
	Public Overrides Function IsDeviceReady() As Boolean
		Return _host.dcd()
	End Function
	Public Function CreateInvoker() As MethodInvoker
		' The host is copied into a local so the returned delegate still reaches it after
		' OnSyncStarting clears _host.
		Dim owner As PluginHost2 = _host
		Return New MethodInvoker(Sub() owner.TryStop())
	End Function
	Protected Overrides Function GetIcon() As Bitmap
		' Any exception from dce yields Nothing instead of propagating.
		Try
			Return _host.dce()
		Catch
			Return Nothing
		End Try
	End Function
	Public Overrides Function GetDefaultIcon() As Bitmap
		Return If(_icon, GetIcon())
	End Function
	''' <summary>
	''' dcs returns a pair. Element 0 becomes _bytesFree, and element 1 is returned directly without
	''' settings or stored in dsl with settings. For example, {100, 500} without settings gives
	''' _bytesFree 100 and a result of 500. A null result refreshes _bytesFree from dsm only when
	''' settings exist, and the method then returns dsl, or 0 without settings.
	''' </summary>
	Public Overrides Function GetFreeSpace() As ULong
		Dim res As Long() = _host.dcs()
		If res Is Nothing Then
			If afps Then _bytesFree = _host._resultKind.dsm
		Else
			_bytesFree = CULng(res(0))
			If Not afps Then Return CULng(res(1))
			_host._resultKind.dsl = CULng(res(1))
		End If
		Return If(afps, _host._resultKind.dsl, 0UL)
	End Function
	Public Overrides Function IsFolderUsable(ByVal path As FolderPath) As Boolean
		Return _host.dcg(ToDeviceFolder(path))
	End Function
	''' <summary>
	''' Each child name from the host is joined to _targetFolder through FolderPath.acpw; a null
	''' answer yields an empty list.
	''' </summary>
	Public Overrides Function GetSubFolders(ByVal folderPath As FolderPath) As List(Of FolderPath)
		Dim r As New List(Of FolderPath)
		Dim kids As String() = _host.dch(ToDeviceFolder(folderPath))
		If kids IsNot Nothing Then
			For i As Integer = 0 To kids.Length - 1
				r.Add(FolderPath.acpw(_targetFolder, kids(i)))
			Next
		End If
		Return r
	End Function
	Public Overrides Function GetItems(ByVal folderPath As FolderPath, ByVal kind As MediaKind, ByVal scope As FileServices.SearchOption) As List(Of MediaFile)
		Dim res As KeyValuePair(Of Byte, String)()() = _host.dci(kind, ToDeviceFolder(folderPath), scope)
		' Unlike the other listing methods, a null host answer is passed on as Nothing rather than
		' as an empty list.
		If res Is Nothing Then Return Nothing
		Dim r As New List(Of MediaFile)
		For i As Integer = 0 To res.Length - 1
			r.Add(TrackLibrary.CreateTrackFromTags(CStr(_targetFolder), res(i), False))
		Next
		Return r
	End Function
	Public Overrides Function GetPlaylists(ByVal path As FolderPath) As List(Of PlaylistFile)
		Dim r As New List(Of PlaylistFile)
		path = ToDeviceFolder(path)
		' With settings, playlists are listed for any folder; without them, only for the root,
		' where the stripped path is empty. Each Key is appended to _targetFolder to form the
		' location, and each Value is passed to the playlist's first call.
		If afps OrElse String.IsNullOrEmpty(CStr(path)) Then
			Dim kids As KeyValuePair(Of String, String)() = _host.dcp()
			If kids IsNot Nothing Then
				For i As Integer = 0 To kids.Length - 1
					Dim pl As New PlaylistFile
					pl.__nfea56110e4032ae24d9a3db4(kids(i).Value)
					pl.Location = New ViewKey(PlaylistKind.Playlist, CType(_targetFolder & kids(i).Key, FilePath2))
					pl.Format = CType(6, PlaylistFormat)
					pl.Mode = CType(3, ItemType)
					r.Add(pl)
				Next
			End If
		End If
		Return r
	End Function
	Public Overrides Function GetChildItems(ByVal p As FilePath2) As List(Of MediaFile)
		Dim r As New List(Of MediaFile)
		' A null host answer yields an empty list.
		Dim res As KeyValuePair(Of Byte, String)()() = _host.dcq(ToDevicePath(p))
		If res IsNot Nothing Then
			For i As Integer = 0 To res.Length - 1
				r.Add(TrackLibrary.CreateTrackFromTags(CStr(_targetFolder), res(i), False))
			Next
		End If
		Return r
	End Function
	Public Overrides Function CanRemoveFile(ByVal f As FilePath2) As Boolean
		Return _host.dcj(ToDevicePath(f))
	End Function
	Public Overrides Function __n8d7f9feb243f72d1b923dbbe(ByVal f As FilePath2) As Boolean
		Return False
	End Function
	Public Overrides Function GetFileStamp(ByVal f As FilePath2) As FileStamp
		Dim stamp As New FileStamp
		' Only the amfy field is filled, taken from CanRemoveFile.
		stamp.amfy = CanRemoveFile(f)
		Return stamp
	End Function
	Public Overrides Function GetLastModified(ByVal f As FilePath2) As DateTime
		Return Nothing
	End Function
	Public Overrides Function GetExistingItem(ByVal f As FilePath2) As MediaFile
		Dim res As KeyValuePair(Of Byte, String)() = _host.dck(ToDevicePath(f))
		If res Is Nothing Then Return Nothing
		Return TrackLibrary.CreateTrackFromTags(CStr(_targetFolder), res, False)
	End Function
	Public Overrides Function GetArtwork(ByVal key As FilePath2) As List(Of PictureInfo)
		Dim pictures As New List(Of PictureInfo)
		Dim data As ByteBuffer = GetFileInfo(key)
		' At most one picture is produced, typed 3, and only when the host returned data.
		If data.HasData() Then pictures.Add(New PictureInfo(CType(3, PictureType), data))

		Return pictures
	End Function
	Public Overrides Function ListFiles(ByVal key As FilePath2) As List(Of FilePath2)
		Return New List(Of FilePath2)
	End Function
	Public Overrides Function GetFileInfo(ByVal key As FilePath2) As ByteBuffer
		Return _host.dcl(ToDevicePath(key))
	End Function
	Public Overrides Function OpenFileStream(ByVal key As FilePath2) As IO.Stream
		' The host receives the device-relative path as a string.
		Return _host.dcr(CStr(ToDevicePath(key)))
	End Function
	Public Overrides Function __n1b1cbfe0d0b49dbdcc203e36(ByVal key As FilePath2, ByVal options As IO.FileOptions) As IO.Stream
		Return Nothing
	End Function
	Public Overrides Function DirectoryExists(ByVal key As FilePath2) As Boolean
		' Reports true for every key without asking the host.
		Return True
	End Function
	Public Overrides Sub BeginItem(item As MediaFile)
	End Sub
	Public Overrides Sub EndItem(item As MediaFile)
	End Sub
	''' <summary>
	''' Streams the source into a fresh temp file that keeps dest's extension, using 64 KiB chunks
	''' until Read returns 0. The Using blocks close the temp file before the playback clone is
	''' pointed at transferDest, which OpenTempFile fills in. The clone is then linked to dest
	''' through ReplaceItem.
	''' </summary>
	Public Overrides Function CreateItem(ByVal srcMdAccessor As TrackSelection, ByVal srcKeyInfo As MediaFile, ByVal dest As FilePath2, ByVal suppressCallback As Boolean, Optional ByVal metaData As List(Of PictureInfo) = Nothing) As MediaFile
		Dim transferDest As FilePath2 = Nothing
		Using srcData As IO.Stream = OpenFileStream(srcKeyInfo.Path)
			Using transferStream As IO.FileStream = TempFiles.OpenTempFile(dest.GetExtension(), IO.FileAccess.Write, transferDest)
				Dim buffer(65535) As Byte
				While True
					Dim c As Integer = srcData.Read(buffer, 0, buffer.Length)
					If c = 0 Then Exit While
					transferStream.Write(buffer, 0, c)
				End While
			End Using
		End Using
		Dim ptd As MediaFile = srcKeyInfo.CloneForPlayback(transferDest, suppressCallback)
		ptd.aefi(False, True)
		ptd.GetFileIdentity().ReplaceItem(srcMdAccessor, ptd, dest)
		Return ptd
	End Function

	Public Overrides Sub RemoveFolders(ByVal folderPaths As IEnumerable(Of FolderPath))
		' Each folder is sent to the host in its own call.
		For Each path As FolderPath In folderPaths
			_host.dcm(ToDeviceFolder(path))
		Next
	End Sub
	Public Overrides Sub MarkItemRemoved(ByVal path As FilePath2, ByVal permanent As Boolean)
		_host.dcn(ToDevicePath(path))
	End Sub
	Public Overrides Sub MarkItemRemoved(ByVal file As MediaFile, ByVal permanent As Boolean)
		' The permanent flag goes no further, because the path overload does not use it.
		MarkItemRemoved(file.Path, permanent)
	End Sub
	Public Overrides Sub DeletePlaylist(ByVal deletePl As PlaylistFile)
		_host.dco(ToDevicePath(deletePl.GetPath()))
	End Sub

	Public Overrides Sub OnDisconnected()
		' Sends five folder strings in a fixed order: music, audiobook, video, podcast, then
		' playlist.
		_host.dct(New String() {GetMusicFolder().ToString(), GetAudiobookFolder().ToString(), GetVideoFolder().ToString(), GetPodcastFolder().ToString(), GetPlaylistFolder().ToString()}, Nothing)
	End Sub

	Protected Overrides Function SyncItems(ByVal [operation] As SyncMode, ByVal aaCapable As Boolean, ByVal doEncoding As TriState, ByVal folders As Dictionary(Of FilePath2, MediaFile), ByVal playlists As IList(Of PlaylistFile), ByVal extraData As Object) As Object
		_extraData = extraData
		_completedWork = 0
		_completedWeight = 0

		' Tracks fill the array first and playlists follow, so its size is the sum of both counts.
		' Each track entry holds the source path, the target extension, the target path or
		' Nothing, and the modified-time ticks.
		Dim items As KeyValuePair(Of Integer, String())() = New KeyValuePair(Of Integer, String())(folders.Count + playlists.Count - 1) {}
		Dim c2 As Integer = 0
		For Each di As MediaFile In folders.Values
			Dim kind As TrackClass
			' A category code is used only when settings enable that category: podcast with dsp
			' gives 2, audiobook with dso gives 1, and video with dsq gives 3. Anything else gives
			' 0, so a podcast with dsp false is sent as 0.
			If di.Category = MediaKind.Podcast AndAlso afps AndAlso _host._resultKind.dsp Then
				kind = CType(2, TrackClass)
			ElseIf di.Category = MediaKind.AudioBook AndAlso afps AndAlso _host._resultKind.dso Then
				kind = CType(1, TrackClass)
			ElseIf di.Category = MediaKind.Video AndAlso afps AndAlso _host._resultKind.dsq Then
				kind = CType(3, TrackClass)
			Else
				kind = CType(0, TrackClass)
			End If
			Dim mt As AudioFormat = GetTargetFormat(di)
			Dim mh As String = If(afps AndAlso _host._resultKind.dsr, CStr(GetTargetPath(di)), Nothing)
			items(c2) = New KeyValuePair(Of Integer, String())(CInt(kind), New String() {
				di.Path.ToString, If(mt = AudioFormat.Unknown, di.Path.GetExtension, TagReader.ggh(mt)), mh, di.DateModified.Ticks.ToString
			})
			c2 += 1
		Next
		For pi As Integer = 0 To playlists.Count - 1
			Dim keyInfo As FilePath2 = playlists(pi).GetPath()
			Dim fileName As FilePath2 = TempFiles.ResolveFile(GetPlaylistFolder(), CStr(keyInfo.GetRelativeTo(AppState.AppHost.hxn)))

			' Drops the text after the last dot, so "…\Mix.m3u" becomes "…\Mix"; a name without a
			' dot makes Substring throw.
			Dim pn As String = fileName.GetRaw().Substring(0, fileName.GetRaw().LastIndexOf("."c))
			items(c2) = New KeyValuePair(Of Integer, String())(10, New String() {keyInfo.ToString, Nothing, pn})
			c2 += 1
		Next

		' Pushes the device folder list to the host before the run starts.
		OnDisconnected()

		' A preview is requested only for operation value 0 when ShowPreview is set. In both
		' result callbacks, a true flag reports success and false wraps the host's error text in
		' an Exception.
		Return _host.RunSync(Me, aaCapable, CInt([operation]) = 0 AndAlso _syncOptions.ShowPreview, _syncOptions.abks, False, items,
			New TextTransform(AddressOf PrepareItem),
			New BufferReader(Sub(dest As String, suppress As Boolean, errr As String)
								 If suppress Then
									 RaiseItemCompleted(_extraData, CType(dest, FilePath2), Nothing)
								 Else
									 RaiseItemCopyFailed(_extraData, CType(dest, FilePath2), Nothing, New Exception(errr))
								 End If
							 End Sub),
			New ListHandler(AddressOf ConfirmImport),
			New TextTransform(AddressOf AnnounceItem),
			New BufferReader(Sub(dest As String, suppress As Boolean, errr As String)
								 If suppress Then
									 RaiseItemProcessed(_extraData, CType(dest, FilePath2), Nothing)
								 Else
									 RaiseItemError(_extraData, CType(dest, FilePath2), Nothing, New Exception(errr))
								 End If
							 End Sub))
	End Function
	Public Overrides Function ProcessPlaylists(ByVal srcPlaylists As IList(Of PlaylistFile), Optional ByVal extraData As Object = Nothing) As Boolean
		' A playlists-only run uses mode 1, an empty track dictionary and TriState.False.
		Return CBool(SyncItems(CType(1, SyncMode), False, TriState.False, New Dictionary(Of FilePath2, MediaFile)(PathComparer2.Instance), srcPlaylists, extraData))
	End Function
	Public Overrides Function ProcessItems(ByVal srcFiles As IList(Of MediaFile), ByVal extraData As Object) As Boolean
		' Keyed by path through PathComparer2, so when two files share a path the later one wins.
		Dim folders As New Dictionary(Of FilePath2, MediaFile)(srcFiles.Count, PathComparer2.Instance)
		For Each di As MediaFile In srcFiles
			folders(di.Path) = di
		Next
		Return CBool(SyncItems(CType(0, SyncMode), False, TriState.UseDefault, folders, New List(Of PlaylistFile), extraData))
	End Function
	Public Function ConfirmImport(ByVal items As List(Of MediaFile)) As Boolean
		Return __nc6d53ee6fbefa2f32926511e(_extraData, items)
	End Function
	Private Function AnnounceItem(ByVal dest As String) As String
		' Interlocked keeps the counters consistent if the host invokes callbacks concurrently;
		' each announced item adds one unit of work and one unit of weight.
		Interlocked.Increment(_completedWork)
		Interlocked.Increment(_completedWeight)
		Dim finalPath As String = Nothing
		Dim di As New MediaFile
		' The title is the file name without its extension, so "C:\x\Song.mp3" gives "Song". The
		' method always returns Nothing.
		Dim fileName As String = dest.Substring(dest.LastIndexOf("\"c) + 1)
		di.SetTagValue(MusicBee.Media.TagCode.Title, fileName.Substring(0, fileName.LastIndexOf("."c)))
		RaiseItemStarting(_extraData, CType(dest, FilePath2), di)
		Return finalPath

	End Function
	Private Function PrepareItem(ByVal dest As String) As String

		Interlocked.Increment(_completedWork)

		Dim finalPath As String = Nothing
		' Paths accepted by TagReader.gfk add weight 1 and are looked up as playlists; the others
		' add weight 8 and are encoded. For a playlist the result is always Nothing, and
		' ItemNotFound is raised only when the lookup succeeds.
		If TagReader.gfk(CType(dest, FilePath2)) Then

			Interlocked.Increment(_completedWeight)
			Dim oid As PlaylistFile = AppState.AppHost.hzi(CType(dest, FilePath2))
			If oid Is Nothing Then
				finalPath = Nothing
			Else

				Dim di As New MediaFile With {
					.Category = MediaKind.Playlist, .Path = CType(dest, FilePath2)
				}
				di.SetTagValue(MusicBee.Media.TagCode.Title, Localiser.GetText("Main.menu.Playlist", "Playlist") & " '" & oid.ToString() & "'")
				RaiseItemNotFound(_extraData, CType(dest, FilePath2), di)
			End If
		Else

			Interlocked.Add(_completedWeight, 8)
			Dim final As MediaFile = EncodeItem(New TrackSelection, TrackLibrary.GetTrack(CType(dest, FilePath2)), _extraData)
			' Returns the encoded file's path, or Nothing when EncodeItem produced nothing.
			finalPath = If(final Is Nothing, Nothing, final.Path.ToString)
		End If
		Return finalPath
	End Function
	Public Overrides Function GetLastError() As Exception
		Return _host.GetLastError()
	End Function

	Public Delegate Sub PathChangedHandler(ByVal sender As DriveFileSource, ByVal kind As ChangeKind, ByVal path As String)
End Class
