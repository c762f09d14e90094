' Represents one playlist file and turns it into an ordered list of media files, and writes such a
' list back in any of the supported formats: the binary .mbp layout, M3U variants, XSPF, ASX, PLS
' and WPL. Reads go through ExecuteGetFiles, which picks a parser by Format, while writes go
' through Save, which picks the matching writer. Edits such as adding, removing, renaming or
' de-duplicating entries always read the whole list, change it in memory and rewrite the whole
' file. The .mbp header (description, view, sorting, field groups) is loaded lazily on first
' access and is copied into the fields only once. fileLock orders file reads and writes on one
' instance, and the exporting flag that Save sets decides how the writers spell file paths.
Imports System.IO, System.Text, System.Xml, MusicBee.Media

Namespace Media
''' <summary>
''' Every header-backed accessor calls InitialisePlaylist before it reads or writes its field. A
''' setter that runs before the first load therefore triggers the load first, and the loaded header
''' cannot later overwrite the value just set.
''' </summary>
Friend Class PlaylistInfo
    Inherits FolderInfo

    ''' <summary>
    ''' Chooses both the reader in ExecuteGetFiles and the writer in Save. SaveAs changes it in
    ''' place.
    ''' </summary>
    Public Format As PlaylistFormat
    ''' <summary>
    ''' These defaults stand until a header read replaces them. Formats other than .mbp keep them
    ''' permanently.
    ''' </summary>
    Protected viewValue As New ContentView(ContentLayout.Source)
    Protected viewGrouping As PictureFileGrouping = PictureFileGrouping.Album

    ''' <summary>
    ''' Set only by the constructor that takes an exporting argument. Save turns it into exporting =
    ''' True on every call, whatever the playlist's location.
    ''' </summary>
    Private forceExport As Boolean = False
    ''' <summary>
    ''' Recomputed at the start of every Save. GetFilePath, GetLocalFilePath and WriteXspfPlaylist
    ''' read it to choose between export-style paths and paths relative to the playlist.
    ''' </summary>
    Private exporting As Boolean
    ''' <summary>
    ''' Once True, ReadMbpPlaylist no longer copies header values into the fields. It is set by the
    ''' first header read, by non-.mbp formats, by a missing file, by SetLoaded and by the
    ''' create-file constructor.
    ''' </summary>
    Private isLoaded As Boolean = False
    Private saveStaticCopyValue As Boolean = False
    Private descriptionValue As String = ""
    ''' <summary>
    ''' Nothing means no field groups were stored, and the file records that as a count of -1.
    ''' AllowCustomFields and AllowCustomSorting both require it to be non-null.
    ''' </summary>
    Private fieldGroupsValue As List(Of KeyValuePair(Of String, List(Of Field))) = Nothing
    ''' <summary>
    ''' Nothing is stored as a count of -1. An empty array is stored as 0 and is read back as a
    ''' zero-length array.
    ''' </summary>
    Private sortingFieldsValue() As FieldSortOrder = Nothing
    Private sortOverrideValue As DefinedSortOrder = DefinedSortOrder.None
    Private groupingFieldValue As TagCode = TagCode.None
    Private consolidateAlbumsValue As Boolean = False
    ''' <summary>
    ''' The entry count from the last .mbp read or write. Every .mbp read overwrites it, including
    ''' header-only reads.
    ''' </summary>
    Private fileCount As Integer = 0
    ''' <summary>
    ''' SyncLock target for header reads, entry reads and Save on this instance. It is an instance
    ''' field, so it orders calls made through this object only.
    ''' </summary>
    Private ReadOnly fileLock As New Object()

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The format comes from GetPlaylistFormat on the url. For a non-.mbp file on removable
    ''' storage, the device id is recorded. A plain M3u also adopts the device's sync-settings
    ''' variant, so a device configured for M3uAscii makes this playlist read and write with
    ''' Encoding.Default.
    ''' </summary>
    Public Sub New(url As Url)
        MyBase.ContentLocation = New ContentLocation(ContentType.Playlist, url)
        MyBase.nameValue = url.FilenameWithoutExtension
        Format = File.GetPlaylistFormat(url)
        If Format <> PlaylistFormat.Mbp Then
            Dim storage As Storage = StorageManager.GetStorage(url)
            If storage.IsRemoveableDevice Then
                ContentLocation.DeviceId = storage.Id
                If Format = PlaylistFormat.M3u AndAlso storage.SyncSettings IsNot Nothing Then
                    ' Only the three M3U variants are accepted here. Any other sync format leaves
                    ' Format as plain M3u.
                    Select Case storage.SyncSettings.PlaylistFormat
                        Case PlaylistFormat.M3uAscii, PlaylistFormat.M3uExtended, PlaylistFormat.M3u8
                            Format = storage.SyncSettings.PlaylistFormat
                    End Select
                End If
            End If
        End If
        MyBase.FolderType = FolderType.SubFolder
    End Sub

    ''' <summary>
    ''' Used for locations that already carry a device id. The same M3U remapping applies. An
    ''' unrecognised extension on a device becomes NativeDevice, which makes ExecuteGetFiles and
    ''' Save go through StorageManager instead of reading or writing the file directly.
    ''' </summary>
    Public Sub New(contentLocation As ContentLocation)
        MyBase.ContentLocation = contentLocation
        MyBase.nameValue = MyBase.Url.FilenameWithoutExtension
        Format = File.GetPlaylistFormat(MyBase.Url)
        If contentLocation.DeviceId IsNot Nothing Then
            If Format = PlaylistFormat.M3u AndAlso MyBase.Storage.SyncSettings IsNot Nothing Then
                Select Case MyBase.Storage.SyncSettings.PlaylistFormat
                    Case PlaylistFormat.M3uAscii, PlaylistFormat.M3uExtended, PlaylistFormat.M3u8
                        Format = MyBase.Storage.SyncSettings.PlaylistFormat
                End Select
            ElseIf Format = PlaylistFormat.Unknown Then
                Format = PlaylistFormat.NativeDevice
            End If
        End If
        MyBase.FolderType = FolderType.SubFolder
    End Sub

    ''' <summary>
    ''' The exporting argument goes into forceExport, not into exporting. Save recomputes exporting
    ''' on each call, so storing it directly would be lost on the first save.
    ''' </summary>
    Public Sub New(url As Url, format As PlaylistFormat, Optional exporting As Boolean = False)
        MyBase.ContentLocation = New ContentLocation(ContentType.Playlist, url)
        If format <> PlaylistFormat.Mbp Then
            Dim storage As Storage = StorageManager.GetStorage(url)
            If storage.IsRemoveableDevice Then ContentLocation.DeviceId = storage.Id
        End If
        MyBase.nameValue = url.FilenameWithoutExtension
        Me.Format = format
        Me.forceExport = exporting
        MyBase.FolderType = FolderType.SubFolder
    End Sub

    ''' <summary>
    ''' Takes the location and format as given, with no storage lookup and no device detection.
    ''' </summary>
    Public Sub New(contentLocation As ContentLocation, format As PlaylistFormat)
        MyBase.ContentLocation = contentLocation
        MyBase.nameValue = contentLocation.Url.FilenameWithoutExtension
        Me.Format = format
        MyBase.FolderType = FolderType.SubFolder
    End Sub

    ''' <summary>
    ''' With createFile, the playlist is registered through Library.Playlists.Create and marked
    ''' loaded. Header accessors then keep the in-memory defaults instead of trying to read a header
    ''' from the new file.
    ''' </summary>
    Public Sub New(url As Url, createFile As Boolean, format As PlaylistFormat)
        MyBase.ContentLocation = New ContentLocation(ContentType.Playlist, url)
        If format <> PlaylistFormat.Mbp Then
            Dim storage As Storage = StorageManager.GetStorage(url)
            If storage.IsRemoveableDevice Then ContentLocation.DeviceId = storage.Id
        End If
        MyBase.nameValue = ContentLocation.Url.FilenameWithoutExtension
        Me.Format = format
        If createFile Then
            Library.Playlists.Create(Me)
            isLoaded = True
        End If
        MyBase.FolderType = FolderType.SubFolder
    End Sub

    ''' <summary>
    ''' Marks the header as loaded without reading it, so the current field values are the ones
    ''' later saved.
    ''' </summary>
    Public Sub SetLoaded()
        isLoaded = True
    End Sub

    ''' <summary>
    ''' Returns the instance Library.Playlists already holds for this url, so callers share one
    ''' object per known playlist. Otherwise it builds a SmartPlaylist, a RadioPlaylist or a plain
    ''' PlaylistInfo according to the file checks, in that order.
    ''' </summary>
    Public Shared Function CreateContainer(url As Url) As PlaylistInfo
        Dim info As PlaylistInfo = Library.Playlists.GetPlaylist(url)
        If info IsNot Nothing Then
            Return info
        ElseIf File.IsSmartPlaylist(url) Then
            Return New SmartPlaylist(url)
        ElseIf File.IsRadioPlaylist(url) Then
            Return New RadioPlaylist(url)
        Else
            Return New PlaylistInfo(url)
        End If
    End Function

    Public Shared Function CreateContainer(contentLocation As ContentLocation) As PlaylistInfo
        ' Device locations skip the library lookup and always get a plain PlaylistInfo built from
        ' the location, which keeps the device id.
        If contentLocation.DeviceId IsNot Nothing Then
            Return New PlaylistInfo(contentLocation)
        End If
        Dim info As PlaylistInfo = Library.Playlists.GetPlaylist(contentLocation.Url)
        If info IsNot Nothing Then
            Return info
        ElseIf File.IsSmartPlaylist(contentLocation.Url) Then
            Return New SmartPlaylist(contentLocation.Url)
        ElseIf File.IsRadioPlaylist(contentLocation.Url) Then
            Return New RadioPlaylist(contentLocation.Url)
        Else
            Return New PlaylistInfo(contentLocation)
        End If
    End Function

    ''' <summary>
    ''' A playlist's folder is the folder its file is in (where Rename, relative entries and
    ''' device copies look), not the file's own location.
    ''' </summary>
    Public Overrides ReadOnly Property FolderPath As FolderLocation
        Get
            Return ContentLocation.Url.FolderPath
        End Get
    End Property

    Public Overrides ReadOnly Property PathLabel() As String
        Get
            ' On removable storage the label is the named device path joined with the playlist
            ' name. Elsewhere it is just the name.
            If Not Storage.IsRemoveableDevice Then Return Name
            Return FileLocation.BuildUrl(Storage.NamedDevicePath, Name)
        End Get
    End Property

    Public Overrides Property Name() As String
        Get
            Return nameValue
        End Get
        Set
            nameValue = value
            ContentLocation.Url.Filename = value + ContentLocation.Url.FilenameExtension
        End Set
    End Property

    Public Overridable ReadOnly Property IsFolder() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property AllowCustomFields() As Boolean
        Get
            ' Reading FieldGroups here triggers the header load. The result is True only for .mbp
            ' playlists that stored a non-null group list.
            Return Format = PlaylistFormat.Mbp AndAlso FieldGroups IsNot Nothing
        End Get
    End Property

    Public Overridable ReadOnly Property AllowCustomSorting() As Boolean
        Get
            Return Format = PlaylistFormat.Mbp AndAlso FieldGroups IsNot Nothing
        End Get
    End Property

    Public Overridable Property FieldGroups() As List(Of KeyValuePair(Of String, List(Of Field)))
        Get
            ' Loads the header first so a later lazy load cannot replace a list assigned here.
            InitialisePlaylist()
            Return fieldGroupsValue
        End Get
        Set
            InitialisePlaylist()
            fieldGroupsValue = value
        End Set
    End Property
    Default Public ReadOnly Property Fields(groupId As String) As List(Of Field)
        Get
            ' Linear search over the groups by key. The first matching key wins, and Nothing is
            ' returned when there are no groups or the key is absent.
            If FieldGroups IsNot Nothing Then
                For Each kvp In FieldGroups
                    If kvp.Key = groupId Then Return kvp.Value
                Next
            End If
            Return Nothing
        End Get
    End Property

    Public Overridable Property SortOverride() As DefinedSortOrder
        Get
            ' Like every property below, it loads the header before touching the backing field, so
            ' values set before the first read are not overwritten by it.
            InitialisePlaylist()
            Return sortOverrideValue
        End Get
        Set
            InitialisePlaylist()
            sortOverrideValue = value
        End Set
    End Property

    Public Overridable Property SortingFields() As FieldSortOrder()
        Get
            InitialisePlaylist()
            Return sortingFieldsValue
        End Get
        Set
            InitialisePlaylist()
            sortingFieldsValue = value
        End Set
    End Property

    Public Overridable Property GroupingField() As TagCode
        Get
            InitialisePlaylist()
            Return groupingFieldValue
        End Get
        Set
            InitialisePlaylist()
            groupingFieldValue = value
        End Set
    End Property

    Public Overridable Property ConsolidateAlbums() As Boolean
        Get
            InitialisePlaylist()
            Return consolidateAlbumsValue
        End Get
        Set
            InitialisePlaylist()
            consolidateAlbumsValue = value
        End Set
    End Property

    ''' <summary>
    ''' The layout and custom view name are stored in separate places in the .mbp: the layout as one
    ''' byte, the view name inside the NUL-separated description string.
    ''' </summary>
    Public Overridable Property View() As ContentView
        Get
            InitialisePlaylist()
            Return viewValue
        End Get
        Set
            InitialisePlaylist()
            viewValue = value
        End Set
    End Property

    ''' <summary>
    ''' Persisted as the fourth NUL-separated part of the .mbp description string and parsed back as
    ''' an integer.
    ''' </summary>
    Public Overridable Property ArtworkGrouping() As PictureFileGrouping
        Get
            InitialisePlaylist()
            Return viewGrouping
        End Get
        Set
            InitialisePlaylist()
            viewGrouping = value
        End Set
    End Property

    ''' <summary>
    ''' Persisted as the first NUL-separated part of the .mbp description string.
    ''' </summary>
    Public Overridable Property Description() As String
        Get
            InitialisePlaylist()
            Return descriptionValue
        End Get
        Set
            InitialisePlaylist()
            descriptionValue = value
        End Set
    End Property

    ''' <summary>
    ''' When True, every Save of this playlist is followed by Export, unless this is NowPlaying.mbp
    ''' or the save itself is an export.
    ''' </summary>
    Public Overridable Property SaveStaticCopy() As Boolean
        Get
            InitialisePlaylist()
            Return saveStaticCopyValue
        End Get
        Set
            InitialisePlaylist()
            saveStaticCopyValue = value
        End Set
    End Property

    ''' <summary>
    ''' Takes the url in its form against the playlists root and cuts off the extension. For
    ''' "Rock\Mix.mbp" the last dot is at 8 and is preceded by 'x', so "Rock\Mix" is returned.
    ''' Without a dot, the whole location is returned.
    ''' </summary>
    Public Shared Function GetPlaylistTitle(url As Url) As String
        Dim itemUrl As Url = url(Library.Playlists.RootFolderPath)
        Dim dotPos As Integer = itemUrl.Location.LastIndexOf("."c)
        If dotPos = -1 Then
            Return itemUrl.Location
        ElseIf dotPos = 0 OrElse itemUrl.Location(dotPos - 1) <> "\"c Then
            Return itemUrl.Location.Substring(0, dotPos)
        Else
            Return itemUrl.Location.Substring(0, dotPos - 1)
        End If
    End Function

    Public NotOverridable Overrides Function ToString() As String
        ' Sealed, so every subclass displays the same root-relative title.
        Return GetPlaylistTitle(ContentLocation.Url)
    End Function

    Public Overloads Function ToString(includeExtension As Boolean) As String
        ' An empty url gives an empty string for both forms. With includeExtension, the url in its
        ' form against the playlists root is returned.
        If ContentLocation.Url.IsEmpty Then Return ""
        Return If(includeExtension, CStr(ContentLocation.Url(Library.Playlists.RootFolderPath)), ToString())
    End Function

    Public Overrides Sub Rename(newName As String)
        ' Keeps the playlist in its current folder and keeps its extension. Only the base name
        ' changes, and Library.Playlists performs the move.
        Library.Playlists.Move(Me, FileLocation.BuildUrl(FolderPath, newName + ContentLocation.Url.FilenameExtension))
    End Sub

#Region "Delete depedent entities"
    Public Overrides Sub Delete()
        Library.Playlists.Delete(Me)
    End Sub
#End Region

#Region "Get dependent entities"
    ''' <summary>
    ''' Playlists never contain subfolders, so GetFolders always returns an empty list.
    ''' </summary>
    Public NotOverridable Overrides Function IsFoldersSupported() As Boolean
        Return False
    End Function
    Public Overrides Function GetFolders() As List(Of FolderInfo)
        Return New List(Of FolderInfo)
    End Function

#End Region

#Region "Get files"
    ''' <summary>
    ''' The base playlist reports no membership for any file.
    ''' </summary>
    Public Overridable Function IsInList(file As MediaFile) As Boolean
        Return False
    End Function
    Public Overridable Function GetLinks() As List(Of Url)
        Dim results As New List(Of Url)
        ' A LinkOnly read only sets each entry's url and skips loading the files. Each entry is
        ' then mapped through FileManager.GetFileUrl.
        For Each file As MediaFile In ExecuteGetFiles(QueryType.LinkOnly)
            results.Add(FileManager.GetFileUrl(file))
        Next
        Return results
    End Function
    ''' <summary>
    ''' Both overloads ignore their arguments: entries always come back in file order, and
    ''' subfolders do not apply.
    ''' </summary>
    Public Overrides Function GetFiles(Optional sortingOrder As SortOrder = SortOrder.None) As List(Of MediaFile)
        Return ExecuteGetFiles(QueryType.File)
    End Function
    Public Overrides Function GetFiles(includeSubFolders As Boolean) As List(Of MediaFile)
        Return ExecuteGetFiles(QueryType.File)
    End Function
    ''' <summary>
    ''' Radio playlists return only their description. Every other playlist reads all its entries to
    ''' total size and duration, so the cost grows with playlist length.
    ''' </summary>
    Public Function GetDescription() As String
        If TypeOf Me Is RadioPlaylist Then Return Description
        Dim totalSize As Double = 0
        Dim totalDuration As Long = 0
        Dim files As List(Of MediaFile) = GetFiles(SortOrder.None)
        For Each file As MediaFile In files
            totalSize += file.FileSizeAdjusted
            totalDuration += file.DurationAdjusted.MilliSeconds
        Next
        Dim value As String = Description
        ' A non-empty description is followed by a newline and then the track count, total size
        ' and rounded total duration, separated by ", ". An empty description gives just the
        ' summary line.
        If Not String.IsNullOrEmpty(value) Then value += Environment.NewLine
        Return value & StringHelper.GetCountPrompt(ItemType.Track, files.Count) & ", " & _
            StringHelper.FileSizeToString(totalSize) & ", " & _
            Duration.ToString(totalDuration, TimeFormatFlags.Rounded)
    End Function
    Private Sub InitialisePlaylist()
        ' Returns at once after the first successful load. If the .mbp read throws anything other
        ' than FileNotFoundException, isLoaded stays False, the exception propagates, and the next
        ' accessor tries again.
        If isLoaded Then Return
        ExecuteGetHeader()
    End Sub
#End Region

#Region "Udpate"
    ''' <summary>
    ''' Forces a header read even when already loaded. Because ReadMbpPlaylist copies header fields
    ''' only when not loaded, a second call refreshes only fileCount.
    ''' </summary>
    Public Overridable Sub LoadHeader()
        ExecuteGetHeader()
    End Sub
#End Region
    Private Sub ExecuteGetHeader()
        ' Only .mbp files carry a header, so other formats are marked loaded with their defaults.
        If Format <> PlaylistFormat.Mbp Then
            isLoaded = True
            Return
        End If

        SyncLock fileLock
            Try
                ' A Header query makes ReadMbpPlaylist return before the entry records, so only
                ' the header bytes are read.
                Using stream As FileStream = Win32.NativeIO.File.OpenReadStream(ContentLocation.Url, FileShare.Read, FileOptions.SequentialScan, False)
                    ReadMbpPlaylist(stream, Nothing, QueryType.Header)
                End Using
            Catch e As FileNotFoundException
                isLoaded = True
            End Try
        End SyncLock
    End Sub
#Region "Execute Get"
    Private Function ExecuteGetFiles(queryType As QueryType) As List(Of MediaFile)
        ' Non-mass-storage devices and NativeDevice playlists are listed by StorageManager, not
        ' parsed here, so Format does not matter for them.
        If (ContentLocation.DeviceId IsNot Nothing AndAlso Not StorageManager.GetStorageByDeviceId(ContentLocation.DeviceId).IsMassStorageDevice) OrElse Format = PlaylistFormat.NativeDevice Then
            Return StorageManager.GetPlaylistFiles(ContentLocation.Url)
        End If

        SyncLock fileLock
            ' .mbp files open through the native file API. Every other format opens through
            ' StorageManager, so it can come from any storage it handles. The stream is disposed
            ' when the block ends, including on the early Return.
            Using stream As Stream = If(Format = PlaylistFormat.Mbp, Win32.NativeIO.File.OpenReadStream(ContentLocation.Url, FileShare.Read, FileOptions.SequentialScan, False), StorageManager.OpenReadStream(ContentLocation.Url, FileOptions.SequentialScan))
                Dim tracks As New List(Of MediaFile)
                Select Case Format
                    Case PlaylistFormat.Mbp
                        ReadMbpPlaylist(stream, tracks, queryType)
                    Case PlaylistFormat.M3u, PlaylistFormat.M3uExtended, PlaylistFormat.M3u8
                        ' Relative entries resolve against the playlist's own folder. A Nothing
                        ' header makes ReadM3uPlaylist sniff for a UTF-8 byte order mark itself.
                        ReadM3uPlaylist(stream, Encoding.UTF8, FolderPath, tracks, queryType, Nothing)
                    Case PlaylistFormat.M3uAscii
                        ' M3uAscii is decoded with the system default ANSI code page rather than
                        ' UTF-8.
                        ReadM3uPlaylist(stream, Encoding.Default, FolderPath, tracks, queryType, Nothing)
                    Case PlaylistFormat.Xspf
                        ' A zero-length file yields an empty list for the XML-, ASX-, PLS- and
                        ' WPL-based formats. ReadM3uPlaylist handles an empty stream itself, while
                        ' an empty .mbp makes BinaryReader.ReadByte throw EndOfStreamException.
                        If stream.Length > 0 Then ReadXspfPlaylist(New XmlStreamReader(stream), tracks)
                    Case PlaylistFormat.Asx, PlaylistFormat.AsxFile
                        If stream.Length > 0 Then
                            ' ASX text starts as ISO-8859-1. ReadAsxPlaylist re-decodes later text
                            ' if an encoding param names another encoding.
                            Using reader As New StreamReader(stream, Encoding.GetEncoding("ISO-8859-1"))
                                ReadAsxPlaylist(reader, tracks, queryType)
                            End Using
                        End If
                    Case PlaylistFormat.Pls
                        If stream.Length > 0 Then
                            Using reader As New StreamReader(stream, Encoding.UTF8)
                                ReadPlsPlaylist(reader, tracks, queryType)
                            End Using
                        End If
                    Case PlaylistFormat.Wpl
                        If stream.Length > 0 Then
                            Using reader As New XmlTextReader(stream)
                                ReadWplPlaylist(reader, tracks, queryType)
                            End Using
                        End If
                End Select
                Return tracks
            End Using
        End SyncLock
    End Function

    ''' <summary>
    ''' The .mbp layout, which WriteMbpPlaylist must produce in exactly this order: version byte,
    ''' grouping tag byte, consolidate byte (1 means True), an ignored field-type byte, and a
    ''' description string. From version 3 the description packs description, view name, library
    ''' root and artwork grouping, separated by NUL characters. Then come the layout byte, the
    ''' save-static-copy Boolean, the field groups (count, -1 for none), the sort override, the sort
    ''' fields (count, -1 for none), the entry count and the entry records.
    ''' </summary>
    Private Sub ReadMbpPlaylist(stream As Stream, files As List(Of MediaFile), queryType As QueryType)
        ' Defaults to the library's original path. A root stored in the description overrides it
        ' for the re-anchoring of relative paths below.
        Dim rootFolder As FolderLocation = Library.OriginalPath
        Dim resolver As New RelativeUrlResolver(Library.OriginalPath, Nothing)
        ' Anchored at the current library root. In portable mode, paths made relative to the
        ' stored root are resolved against this one.
        Dim libraryResolver As New RelativeUrlResolver(Library.RootFolderPath, Nothing)

        Using reader As New BinaryReader(stream)
            Dim mbpVersion As Byte = reader.ReadByte()
            ' Stored tag codes go through GetRemappedTag, so codes written under an older
            ' custom-tag mapping are translated to current ones. Sort fields and field groups are
            ' read the same way.
            Dim groupingField As TagCode = File.Tagging.CustomTags.GetRemappedTag(reader.ReadByte())
            Dim consolidateAlbums As Boolean = (reader.ReadByte() = 1)
            reader.ReadByte() 'field type
            Dim desc As String = reader.ReadString

            Dim viewLayout As ContentLayout = CType(reader.ReadByte(), ContentLayout)
            Dim viewGroupStyle As Integer = 0
            Dim viewName As String = Nothing
            ' Split always gives at least two parts once a NUL is present, so parts(1) is safe.
            ' For "Party", "", a root path and "1" joined by NULs, desc becomes "Party", viewName
            ' stays Nothing, the root is replaced, and the grouping style becomes 1.
            If mbpVersion >= 3 AndAlso desc.IndexOf(ControlChars.NullChar) <> -1 Then
                Dim parts As String() = desc.Split(New Char() {ControlChars.NullChar})
                desc = parts(0)
                viewName = parts(1)
                If String.IsNullOrEmpty(viewName) Then viewName = Nothing
                If parts.Length >= 3 Then
                    rootFolder = New FolderLocation(parts(2))
                    resolver = New RelativeUrlResolver(rootFolder, Nothing)
                    ' A non-numeric fourth part leaves the grouping style at 0.
                    If parts.Length >= 4 Then Integer.TryParse(parts(3), viewGroupStyle)
                End If
            End If

            Dim saveStaticCopy As Boolean = reader.ReadBoolean()

            ' -1 restores Nothing, while 0 restores an empty but non-null list. The difference
            ' matters to AllowCustomFields and AllowCustomSorting.
            Dim groupCount As Integer = reader.ReadInt32()
            Dim fieldGroups As List(Of KeyValuePair(Of String, List(Of Field))) = Nothing
            If groupCount <> -1 Then
                fieldGroups = New List(Of KeyValuePair(Of String, List(Of Field)))
                For gi As Integer = 1 To groupCount
                    Dim key As String = reader.ReadString()
                    Dim count As Integer = reader.ReadInt32()
                    Dim fieldList As New List(Of Field)
                    For i As Integer = 1 To count
                        Dim field As Field = MusicBee.Media.Fields.GetValue(File.Tagging.CustomTags.GetRemappedTag(reader.ReadByte()))
                        ' Index is the field's position within its own group, assigned in file
                        ' order. Its width follows as an Int32 after the tag byte.
                        field.Index = fieldList.Count
                        field.Width = reader.ReadInt32()
                        fieldList.Add(field)
                    Next
                    fieldGroups.Add(New KeyValuePair(Of String, List(Of Field))(key, fieldList))
                Next
            End If

            Dim sortOverride As DefinedSortOrder = CType(reader.ReadInt32(), DefinedSortOrder)
            Dim fieldCount = reader.ReadInt32()
            Dim sortingFields() As FieldSortOrder
            ' -1 leaves the sort fields Nothing. A count of 0 makes ReDim produce a zero-length
            ' array.
            If fieldCount = -1 Then
                sortingFields = Nothing
            Else
                ReDim sortingFields(fieldCount - 1)
                For i As Integer = 0 To fieldCount - 1
                    Dim field As TagCode = File.Tagging.CustomTags.GetRemappedTag(reader.ReadByte())
                    Dim sortOrder As SortOrder = CType(reader.ReadInt32(), SortOrder)
                    sortingFields(i) = New FieldSortOrder(field, sortOrder)
                Next
            End If
            ' Read for every query type, including Header, which is why LoadHeader still refreshes
            ' the count.
            Me.fileCount = reader.ReadInt32

            If queryType = QueryType.File OrElse queryType = QueryType.Header Then
                ' Header values are copied only on the first load. Values changed through setters
                ' after that survive later GetFiles calls until Save writes them. LinkOnly reads
                ' never touch these fields.
                If Not isLoaded Then
                    isLoaded = True
                    descriptionValue = desc
                    viewValue = New ContentView(viewLayout, viewName)
                    viewGrouping = CType(viewGroupStyle, PictureFileGrouping)
                    fieldGroupsValue = fieldGroups
                    sortingFieldsValue = sortingFields
                    sortOverrideValue = sortOverride
                    groupingFieldValue = groupingField
                    consolidateAlbumsValue = consolidateAlbums
                    saveStaticCopyValue = saveStaticCopy
                End If
                ' A Header query stops before the entry records, so files may be Nothing only for
                ' this query type.
                If queryType = QueryType.Header Then Return
            End If

            ' Re-anchoring applies only in portable mode, and only when the library root stored in
            ' the file differs from the current one. A library entry under the old root is made
            ' relative to it and resolved under the new root: old-root\a.mp3 becomes a.mp3 and
            ' then new-root\a.mp3.
            Dim resolveRelativePath As Boolean = MusicBee.Settings.EnvironmentSettings.PortableMode AndAlso rootFolder <> Library.RootFolderPath

            For k As Integer = 1 To fileCount
                Dim url As New Url(reader.ReadString())

                ' Int32.MaxValue marks an inline record for a track not held locally. A value
                ' above 0 is a 1-based index into a virtual file's cue sheet. -1 means a plain
                ' file.
                Dim trackNo As Integer = reader.ReadInt32
                Dim unsavedTrack As MediaFile = Nothing
                ' The inline fields are read in the writer's order: title, artist, album artist,
                ' album, disc, track, rating Int32, duration Int32 in milliseconds, artwork
                ' string, bookmark flag (plus three strings when set), and a reserved string.
                If trackNo >= Int32.MaxValue Then
                    '' track not saved in library - create track here 
                    trackNo = -1
                    unsavedTrack = New MediaFile()
                    unsavedTrack.Url = url
                    unsavedTrack(TagCode.Title) = reader.ReadString()
                    unsavedTrack(TagCode.Artist) = reader.ReadString()
                    unsavedTrack(TagCode.AlbumArtist) = reader.ReadString()
                    unsavedTrack(TagCode.Album) = reader.ReadString()
                    unsavedTrack(TagCode.DiscNo) = reader.ReadString()
                    unsavedTrack(TagCode.TrackNo) = reader.ReadString
                    unsavedTrack.Rating = reader.ReadInt32
                    unsavedTrack.Duration = CType(reader.ReadInt32, Duration)
                    Dim artwork As String = reader.ReadString()
                    ' "embedded" adds a Nothing placeholder picture, any other non-empty value
                    ' becomes a linked album cover, and an empty value makes the artwork
                    ' collection from the track's url.
                    If String.Compare(artwork, "embedded", StringComparison.Ordinal) = 0 Then
                        unsavedTrack.Artwork.Add(Nothing)
                    ElseIf Not String.IsNullOrEmpty(artwork) Then
                        unsavedTrack.Artwork.Add(New PictureInformation(PictureCategory.AlbumCover, "", PictureLocations.LinkToSource, New Url(artwork), Nothing))
                    Else
                        unsavedTrack.Artwork = New ArtworkCollection(url)
                    End If
                    Dim unsavedTrackHasBookmark As Boolean = reader.ReadBoolean()
                    If unsavedTrackHasBookmark Then
                        unsavedTrack(TagCode.FileTempId) = reader.ReadString()
                        unsavedTrack(TagCode.PlaybackStartTime) = reader.ReadString()
                        unsavedTrack(TagCode.PlaybackEndTime) = reader.ReadString()
                    End If
                    reader.ReadString() ''reserved
                    ' Bookmarked inline records are added as read and skip the library lookup
                    ' below, so their own stored start and end times are what the list carries.
                    If unsavedTrackHasBookmark Then
                        files.Add(unsavedTrack)
                        Continue For
                    End If
                Else
                    ' Re-anchoring applies to library-backed entries only. Inline records keep the
                    ' url as written.
                    If resolveRelativePath Then
                        Dim resolvedUrl As Url
                        If libraryResolver.TryGetAbsolutePath(resolver.GetRelativePath(url), resolvedUrl) Then url = resolvedUrl
                    End If
                End If

                Dim file As MediaFile
                ' Lookup order: a FileManager hit for the url, then the inline record, then a new
                ' file prepared for the query type. A hit with trackNo 3 is replaced by cue-sheet
                ' entry 2 of that file.
                If Not FileManager.TryGetFile(url, file) Then
                    If unsavedTrack IsNot Nothing Then
                        file = unsavedTrack
                    Else
                        file = New MediaFile()
                        InitialiseNewFile(file, url, queryType)
                    End If
                ElseIf trackNo > 0 Then
                    file = CueSheetManager.GetFile(file, trackNo - 1)
                End If
                files.Add(file)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Always writes version 4, so reads take the NUL-split description path. The current library
    ''' root is embedded so a later portable-mode read can re-anchor entries.
    ''' </summary>
    Protected Sub WriteMbpPlaylist(stream As FileStream, files As List(Of MediaFile))
        Using writer As New BinaryWriter(stream)
            Dim mbpVersion As Byte = 4
            writer.Write(mbpVersion)
            writer.Write(CByte(groupingFieldValue))
            writer.Write(CByte(If(consolidateAlbumsValue, 1, 0)))
            writer.Write(CByte(0)) 'field type
            ' The four values are joined with NUL separators in the order ReadMbpPlaylist splits
            ' them: description, custom view name, library root, artwork grouping number.
            writer.Write(descriptionValue + ControlChars.NullChar + viewValue.CustomViewName + ControlChars.NullChar + Library.RootFolderPath.ToString() + ControlChars.NullChar + CInt(viewGrouping).ToString())
            ' Only the low 8 bits of the layout value are kept, because the reader reads a single
            ' byte.
            writer.Write(CByte(CInt(viewValue.Layout) And &HFF))
            writer.Write(saveStaticCopyValue)

            If fieldGroupsValue Is Nothing Then
                ' -1 tells the reader to restore Nothing instead of an empty list.
                writer.Write(-1)
            Else
                writer.Write(fieldGroupsValue.Count)
                For gi As Integer = 0 To fieldGroupsValue.Count - 1
                    writer.Write(fieldGroupsValue(gi).Key)
                    Dim fieldList As List(Of Field) = fieldGroupsValue(gi).Value
                    writer.Write(fieldList.Count)
                    For i As Integer = 0 To fieldList.Count - 1
                        writer.Write(CByte(fieldList(i).Code))
                        writer.Write(fieldList(i).Width)
                    Next
                Next
            End If

            writer.Write(CInt(sortOverrideValue))
            If sortingFieldsValue Is Nothing Then
                writer.Write(-1)
            Else
                writer.Write(sortingFieldsValue.Length)
                For i As Integer = 0 To SortingFields.Length - 1
                    writer.Write(CByte(sortingFieldsValue(i).Field))
                    writer.Write(CInt(sortingFieldsValue(i).SortOrder))
                Next
            End If

            ' Keeps fileCount equal to the number of records just written.
            fileCount = files.Count
            writer.Write(fileCount)

            For i As Integer = 0 To fileCount - 1
                Dim file As MediaFile = files(i)
                writer.Write(file.Url.ToString())

                ' Entries not cached locally, and every bookmarked entry, are written as inline
                ' records with the Int32.MaxValue marker. Locally cached ones store only the url
                ' and a track index.
                If Not FileManager.IsCachedLocally(file.Url) OrElse file.IsBookmarkedFile Then
                    writer.Write(Int32.MaxValue)
                    writer.Write(file(TagCode.Title))
                    writer.Write(file(TagCode.Artist))
                    writer.Write(file(TagCode.AlbumArtistTagged))
                    writer.Write(file(TagCode.Album))
                    writer.Write(file(TagCode.DiscNo))
                    writer.Write(file(TagCode.TrackNo))
                    writer.Write(file.Rating)
                    writer.Write(file.Duration.MilliSeconds)
                    Dim artwork As String = ""
                    ' Only the first picture is considered. An embedded picture is recorded as
                    ' "embedded" only for plugin storage, and a linked one keeps its url.
                    ' Otherwise an empty string is written, and the reader then rebuilds the
                    ' artwork from the track url.
                    If file.Artwork.Count > 0 Then
                        Select Case file.Artwork(0).Locations
                            Case PictureLocations.EmbedInFile
                                If file.Storage.StorageType = StorageType.PluginStorage Then
                                    artwork = "embedded"
                                End If
                            Case PictureLocations.LinkToSource
                                artwork = file.Artwork(0).LinkedFileUrl
                        End Select
                    End If
                    writer.Write(artwork)
                    If Not file.IsBookmarkedFile Then
                        writer.Write(False) 'file has no bookmark
                    Else
                        writer.Write(True) 'file has bookmark
                        writer.Write(file(TagCode.FileTempId))
                        writer.Write(file.GetTagValue(TagCode.PlaybackStartTime))
                        writer.Write(file.GetTagValue(TagCode.PlaybackEndTime))
                    End If
                    ' Keeps the record shape fixed. ReadMbpPlaylist reads and discards this
                    ' string.
                    writer.Write("") 'reserved
                Else
                    ' A virtual music file stores its TrackNo, which the reader turns back into
                    ' cue-sheet index TrackNo - 1. Everything else stores -1.
                    writer.Write(If(file.IsVirtualMusicFile, file.TrackNo, -1))
                End If
            Next
            ' Flushes to disk before the writer is disposed and closes the stream.
            stream.FlushToDisc()
        End Using
    End Sub

    ''' <summary>
    ''' Reads raw bytes one at a time into a 4096-byte buffer and splits the lines itself. This
    ''' keeps each line's bytes, so an unmatched entry can be decoded again with the system default
    ''' encoding. A non-null header is processed as the first line before anything is read, and BOM
    ''' sniffing is skipped.
    ''' </summary>
    Protected Sub ReadM3uPlaylist(stream As Stream, defaultEncoding As Encoding, rootFolder As FolderLocation, files As List(Of MediaFile), queryType As QueryType, header As String)
        Dim data As Byte() = New Byte(4095) {}
        Dim length As Integer
        Dim skipBom As Boolean
        If header IsNot Nothing Then
            length = 0
            skipBom = False
        Else
            ' An empty stream returns with no entries added.
            If stream.Read(data, 0, 1) = 0 Then Return
            ' A first byte that is not 0xEF is already part of the first line, so length starts at
            ' 1.
            If data(0) <> &HEF Then
                length = 1
                skipBom = False
            Else
                '' BOM
                If stream.Read(data, 1, 2) = 0 Then Return
                ' A UTF-8 byte order mark (EF BB BF) is dropped. skipBom then marks the file as
                ' definitely UTF-8, which disables the ANSI fallback below.
                If data(1) = &HBB AndAlso data(2) = &HBF Then
                    length = 0
                    skipBom = True
                Else
                    ''file started with &HEF which isn't the BOM start
                    length = 3
                    ' 0xEF without BB BF keeps all three bytes as the start of the first line.
                    skipBom = False
                End If
            End If
        End If

        Dim storage As Storage
        ' An empty root means this playlist's storage root. A root equal to the playlist folder
        ' reuses this playlist's storage. Any other root looks its storage up.
        If rootFolder.IsEmpty Then
            storage = Me.Storage
            rootFolder = storage.RootFolderPath
        ElseIf rootFolder = FolderPath Then
            storage = Me.Storage
        Else
            storage = StorageManager.GetStorage(rootFolder)
        End If

        Dim windowsStoragePath As String = Nothing
        ' For a portable device, the first storage path containing the root is passed to the
        ' resolver as its second argument. A virtual drive passes the root itself.
        If storage.StorageType = StorageType.PortableDevice Then
            For Each path As FolderLocation In storage.StoragePaths
                If path.IsParentOf(rootFolder) Then
                    windowsStoragePath = path
                    Exit For
                End If
            Next
        ElseIf storage.IsVirtualDrive Then
            windowsStoragePath = rootFolder
        End If

        ''Represent relative params as URLs and calculate absolute Url path from Root path
        Dim urlResolver As New RelativeUrlResolver(rootFolder, windowsStoragePath)

        ' Collects #EXTINF and #EXTALBUMARTURL data for the next entry line. It is replaced with a
        ' fresh object whenever an entry consumes it.
        Dim unsavedTrack As New MediaFile()

        ' The loop ends only through the Return that fires when a read hits the end of the stream
        ' with an empty buffer.
        While True
            Dim line As String
            If header IsNot Nothing Then
                line = header
                header = Nothing
            Else
                ' For the bytes "a.mp3" CR LF, bytes are appended until LF. LF is never counted,
                ' and the CR before it is dropped by length -= 1. A run of 4096 bytes without LF
                ' is cut at the full buffer, and the rest becomes the next line. A final line
                ' without LF is still processed.
                Do
                    If stream.Read(data, length, 1) = 0 Then
                        If length = 0 Then
                            Return
                        End If
                        Exit Do
                    Else
                        If data(length) <> 10 Then
                            length += 1
                        ElseIf length > 0 AndAlso data(length - 1) = 13 Then
                            length -= 1
                            Exit Do
                        Else
                            Exit Do
                        End If
                    End If
                Loop While length <> 4096

                line = defaultEncoding.GetString(data, 0, length)
            End If

            ' Non-comment, non-empty lines are entries. Comment lines other than #EXTINF and
            ' #EXTALBUMARTURL, #EXTM3U included, are ignored.
            If line.Length > 0 AndAlso line(0) <> "#"c Then
                ''A style URL
                Dim url As Url
                Dim existingFile As MediaFile
                ' urlExist means the line resolved to a url. urlFound means FileManager also knows
                ' that url.
                Dim urlExist As Boolean = urlResolver.TryGetAbsolutePath(line, url)
                Dim urlFound As Boolean = urlExist AndAlso FileManager.TryGetFile(url, existingFile)
                ' On removable storage, an unknown url still counts as found if the device cache
                ' holds it. An unresolvable line clears existingFile.
                If Not urlFound AndAlso storage.IsRemoveableDevice Then
                    If Not urlExist Then
                        existingFile = Nothing
                    Else
                        urlFound = storage.IsCached(url)
                    End If
                End If

                If urlFound Then
                    urlExist = True
                Else
                    ' Without a BOM, the same bytes are decoded again with the system default
                    ' encoding. The result is accepted only if it resolves to a different url that
                    ' exists or is cached. A file written in an ANSI code page but read as UTF-8
                    ' thus still finds non-ASCII paths.
                    If Not skipBom Then
                        line = System.Text.Encoding.Default.GetString(data, 0, length)
                        Dim backupUrl As Url

                        If urlResolver.TryGetAbsolutePath(line, backupUrl) AndAlso (backupUrl <> url) Then
                            If storage.IsRemoveableDevice Then
                                If storage.IsCached(backupUrl) OrElse storage.FileExists(backupUrl) Then
                                    urlExist = True
                                    url = backupUrl
                                End If
                            ElseIf FileManager.IsCached(backupUrl) OrElse StorageManager.FileExists(backupUrl) Then
                                url = backupUrl
                                urlExist = True
                                urlFound = FileManager.TryGetFile(url, existingFile)
                            End If
                        End If
                    End If
                End If

                If urlExist Then
                    ' On removable storage, a url with no library file is fetched from the device
                    ' storage and treated as found.
                    If existingFile Is Nothing AndAlso storage.IsRemoveableDevice Then
                        urlFound = True
                        existingFile = storage.GetFile(url)
                    End If
                    ' Playlist entries nest. A web playlist url becomes one pending entry. A local
                    ' playlist file other than this one is read through a new PlaylistInfo and its
                    ' entries are inlined. An ASX that yields exactly one entry is treated as an
                    ' ordinary file instead. A playlist url that fits neither case adds nothing.
                    Dim isPlaylist As Boolean = File.IsPlaylistFile(url)
                    If isPlaylist Then
                        ''M3u/M3u8 files can have playlist items
                        If url.Scheme = UrlScheme.Web Then
                            InitialiseNewFile(unsavedTrack, url, queryType)
                            files.Add(unsavedTrack)
                            unsavedTrack = New MediaFile()
                        ElseIf StorageManager.FileExists(url) AndAlso url <> ContentLocation.Url Then
                            Dim playlist = New PlaylistInfo(url)
                            Dim playlistFiles As List(Of MediaFile) = playlist.GetFiles(SortOrder.None)
                            If playlist.Format = PlaylistFormat.Asx AndAlso playlistFiles.Count = 1 Then
                                isPlaylist = False
                            Else
                                files.AddRange(playlistFiles)
                            End If
                        End If
                    End If

                    If Not isPlaylist Then
                        ' An unknown url becomes the pending track, with its #EXTINF title and
                        ' duration. A web entry that has a title is also recorded in the web
                        ' history cache.
                        If Not urlFound Then
                            InitialiseNewFile(unsavedTrack, url, queryType)
                            files.Add(unsavedTrack)
                            If unsavedTrack.Url.Scheme = UrlScheme.Web AndAlso unsavedTrack(TagCode.Title).Length > 0 Then
                                FileManager.WebHistory.UpdateCache(unsavedTrack)
                            End If
                            unsavedTrack = New MediaFile()
                        Else
                            ' A known file only gains a duration or artwork from the playlist when
                            ' it has none. The object FileManager returned is updated in place,
                            ' never overwritten.
                            If existingFile.Duration.MilliSeconds <= 0 AndAlso unsavedTrack.Duration.MilliSeconds > 0 Then
                                existingFile.Duration = unsavedTrack.Duration
                            End If
                            If unsavedTrack.Artwork.Count > 0 AndAlso existingFile.Artwork.Count = 0 Then
                                existingFile.Artwork = unsavedTrack.Artwork
                            End If
                            files.Add(existingFile)
                            unsavedTrack = New MediaFile()
                        End If
                    End If
                End If
            ElseIf line.StartsWith("#EXTINF:", StringComparison.OrdinalIgnoreCase) Then
                ' "#EXTINF:215,Artist - Title" has its comma at or after index 8. It gives 215 *
                ' 1000 = 215000 ms and the title "Artist - Title". A non-numeric duration leaves
                ' the duration unchanged, and a line without a comma is ignored.
                Dim commaIndex As Integer = line.IndexOf(","c, 8)
                If commaIndex <> -1 Then
                    Dim i As Integer
                    If Int32.TryParse(line.Substring(8, commaIndex - 8), i) Then
                        unsavedTrack.Duration = CType(i * 1000, Duration)
                    End If
                    unsavedTrack(TagCode.Title) = line.Substring(commaIndex + 1)
                End If
            ElseIf line.StartsWith("#EXTALBUMARTURL:", StringComparison.OrdinalIgnoreCase) Then
                Dim art As New PictureInformation()
                art.Locations = PictureLocations.LinkToSource
                ' 16 is the length of the "#EXTALBUMARTURL:" prefix. The rest is taken as a linked
                ' cover url.
                art.LinkedFileUrl = New Url(line.Substring(16))
                unsavedTrack.Artwork.Add(art)
            End If
            ' Resets the buffer so the next line starts at index 0.
            length = 0
        End While
    End Sub

    ''' <summary>
    ''' The "#EXTM3U" header and #EXTINF lines are written only for M3uExtended. Paths come from
    ''' GetFilePath relative to the playlist folder, and the text encoding is set by the
    ''' StreamWriter that Save creates.
    ''' </summary>
    Private Sub WriteM3uPlaylist(stream As StreamWriter, files As List(Of MediaFile))
        Dim urlResolver As New RelativeUrlResolver(FolderPath, Nothing)

        If Format = PlaylistFormat.M3uExtended Then stream.WriteLine("#EXTM3U")
        For Each file As MediaFile In files
            If Format = PlaylistFormat.M3uExtended Then
                If file.IsContinuousStream Then
                    stream.WriteLine("#EXTINF:0," + file(TagCode.Title))
                Else
                    ' Seconds come from integer division, so 215999 ms is written as 215. The
                    ' display text is the combined artist-and-title tag.
                    stream.WriteLine("#EXTINF:" + (file.Duration.MilliSeconds \ 1000).ToString() + "," + file(TagCode.ArtistAndTitle))
                End If
            End If
            stream.WriteLine(GetFilePath(file, urlResolver))
        Next
    End Sub
    ''' <summary>
    ''' Scans for each &lt;track&gt; element and collects its child elements until &lt;/track&gt; or
    ''' a parse error. It then prefers the library's own file for the resolved location.
    ''' </summary>
    Protected Sub ReadXspfPlaylist(reader As XmlStreamReader, files As List(Of MediaFile))
        Dim urlResolver As New RelativeUrlResolver(FolderPath, Nothing)

        While Not reader.EndOfStream
            Dim element As XmlElement = reader.GetNextElement
            If element.ElementType = XmlElementType.Element AndAlso String.Compare(element.Id, "track", StringComparison.OrdinalIgnoreCase) = 0 Then
                Dim track As New MediaFile
                While Not reader.EndOfStream
                    element = reader.GetNextElement
                    If element.ElementType = XmlElementType.Error Then Exit While
                    If element.ElementType = XmlElementType.Element Then
                        ' "identifier" is accepted like "location", and whichever comes later in
                        ' the track wins.
                        If String.Compare(element.Id, "location", StringComparison.OrdinalIgnoreCase) = 0 OrElse String.Compare(element.Id, "identifier", StringComparison.OrdinalIgnoreCase) = 0 Then
                            urlResolver.TryGetAbsolutePath(element.Value, track.Url)
                        ElseIf String.Compare(element.Id, "title", StringComparison.OrdinalIgnoreCase) = 0 Then
                            track(TagCode.Title) = element.Value
                        ElseIf String.Compare(element.Id, "creator", StringComparison.OrdinalIgnoreCase) = 0 Then
                            track(TagCode.Artist) = element.Value
                        ElseIf String.Compare(element.Id, "album", StringComparison.OrdinalIgnoreCase) = 0 Then
                            track(TagCode.Album) = element.Value
                        ElseIf String.Compare(element.Id, "tracknum", StringComparison.OrdinalIgnoreCase) = 0 Then
                            track(TagCode.TrackNo) = element.Value
                        ElseIf String.Compare(element.Id, "duration", StringComparison.OrdinalIgnoreCase) = 0 Then
                            Dim duration As Integer
                            ' XSPF durations are milliseconds. An unparsable value becomes 0.
                            Int32.TryParse(element.Value, duration)
                            track.Duration = CType(duration, Duration)
                        ElseIf String.Compare(element.Id, "image", StringComparison.OrdinalIgnoreCase) = 0 AndAlso element.Value IsNot Nothing Then
                            Dim location As String = element.Value.Trim()
                            ' "embedded" adds a Nothing placeholder picture. Any other value is
                            ' resolved against the playlist folder and added as a linked album
                            ' cover.
                            If String.Compare(location, "embedded", StringComparison.Ordinal) = 0 Then
                                track.Artwork.Add(Nothing)
                            ElseIf urlResolver.TryGetAbsolutePath(element.Value, location) Then
                                track.Artwork.Add(New PictureInformation(PictureCategory.AlbumCover, "", PictureLocations.LinkToSource, New Url(location), Nothing))
                            End If
                        End If
                    ElseIf element.ElementType = XmlElementType.ClosingElement AndAlso String.Compare(element.Id, "track", StringComparison.OrdinalIgnoreCase) = 0 Then
                        Exit While
                    End If
                End While
                ' Tracks without a location are dropped. Unknown urls keep the parsed metadata,
                ' with artwork from the url when none was given. A library virtual file with
                ' tracknum 4 becomes cue-sheet entry 3.
                If Not track.Url.IsEmpty Then
                    Dim file As MediaFile
                    If Not FileManager.TryGetFile(track.Url, file) Then
                        If track.Artwork.Count = 0 Then track.Artwork = New ArtworkCollection(track.Url)
                        file = track
                    ElseIf file.IsVirtualFile AndAlso track.TrackNo > 0 Then
                        file = CueSheetManager.GetFile(file, track.TrackNo - 1)
                    End If
                    files.Add(file)
                End If
            End If
        End While
    End Sub
    Private Sub WriteXspfPlaylist(stream As StreamWriter, files As List(Of MediaFile))
        Dim rootPath As Uri
        ' rootPath is the playlist folder as an absolute URI. Only the portable-mode branch below
        ' uses it.
        Uri.TryCreate(FolderPath, UriKind.Absolute, rootPath)
        Using writer As New XmlTextWriter(stream)
            writer.Indentation = 2
            writer.Formatting = Formatting.Indented
            writer.WriteStartDocument()
            writer.WriteStartElement("playlist")
            writer.WriteAttributeString("version", "1")
            writer.WriteAttributeString("xmlns", "http://xspf.org/ns/0/")
            If Name IsNot Nothing AndAlso Name.Length > 0 Then writer.WriteElementString("title", Name)
            writer.WriteStartElement("trackList")
            For Each file As MediaFile In files
                writer.WriteStartElement("track")

                If Not file.Url.IsEmpty Then
                    Dim fileUri As Uri = file.Url.ToUri()
                    ' Location choice: the raw url when it has no URI form; export path rules
                    ' while exporting; a URI relative to the playlist folder in portable mode;
                    ' otherwise the absolute URI.
                    If fileUri Is Nothing Then
                        writer.WriteElementString("location", file.Url.ToString())
                    ElseIf exporting Then
                        writer.WriteElementString("location", GetExportFilePath(fileUri.AbsoluteUri))
                    ElseIf MusicBee.Settings.EnvironmentSettings.PortableMode Then
                        writer.WriteElementString("location", rootPath.MakeRelativeUri(fileUri).OriginalString)
                    Else
                        writer.WriteElementString("location", fileUri.AbsoluteUri)
                    End If
                End If

                If file.TagHasValue(TagCode.Title) Then writer.WriteElementString("title", file(TagCode.Title))
                If file.TagHasValue(TagCode.Artist) Then writer.WriteElementString("creator", file(TagCode.Artist))
                If file.AlbumHasValue Then writer.WriteElementString("album", file(TagCode.Album))
                If file(TagCode.TrackNo).Length > 0 Then writer.WriteElementString("trackNum", file(TagCode.TrackNo))
                ' Positive durations are written in milliseconds and -1 is written as is. Zero and
                ' other negative values are left out.
                If file.Duration.MilliSeconds > 0 Then
                    writer.WriteElementString("duration", file.Duration.MilliSeconds.ToString())
                ElseIf file.Duration.MilliSeconds = -1 Then
                    writer.WriteElementString("duration", "-1")
                End If
                writer.WriteEndElement()
            Next
            writer.WriteEndElement()
            writer.WriteEndElement()
            writer.WriteEndDocument()
        End Using
    End Sub
    Protected Sub ReadWplPlaylist(reader As XmlTextReader, files As List(Of MediaFile), queryType As QueryType)
        Dim urlResolver As New RelativeUrlResolver(FolderPath, Nothing)

        Dim sourcePath As String
        Dim absoluteUrl As Url
        ' Ignores whitespace nodes and clears XmlResolver, so the reader fetches no external
        ' resources while parsing.
        reader.WhitespaceHandling = WhitespaceHandling.None
        reader.XmlResolver = Nothing
        Do While (reader.Read())
            ' Only the src attribute of each <media> element is used. Sources longer than 2083
            ' characters are skipped.
            If reader.NodeType = XmlNodeType.Element AndAlso String.Compare(reader.Name, "media", StringComparison.OrdinalIgnoreCase) = 0 Then
                sourcePath = reader.GetAttribute("src")
                If sourcePath Is Nothing OrElse sourcePath.Length > 2083 Then Continue Do
                If urlResolver.TryGetAbsolutePath(sourcePath, absoluteUrl) Then
                    Dim file As MediaFile
                    ' A library file is preferred. Otherwise a new file is prepared according to
                    ' the query type.
                    If Not FileManager.TryGetFile(absoluteUrl, file) Then
                        file = New MediaFile()
                        InitialiseNewFile(file, absoluteUrl, queryType)
                    End If
                    files.Add(file)
                End If
            End If
        Loop
    End Sub
    Private Sub WriteWplPlaylist(stream As StreamWriter, files As IList(Of MediaFile))
        Using xmlWriter As New XmlTextWriter(stream)
            WriteWplPlaylist(xmlWriter, files)
        End Using
    End Sub

    ''' <summary>
    ''' Public so a caller can write WPL into its own XmlTextWriter. Each src comes from
    ''' GetFilePath, relative to this playlist's folder or an export path.
    ''' </summary>
    Public Sub WriteWplPlaylist(xmlWriter As XmlTextWriter, files As IList(Of MediaFile))
        Dim urlResolver As New RelativeUrlResolver(FolderPath, Nothing)

        xmlWriter.Formatting = Formatting.Indented
        xmlWriter.Indentation = 4
        xmlWriter.WriteProcessingInstruction("wpl", "version=""1.0""")
        xmlWriter.WriteStartElement("smil")
        xmlWriter.WriteStartElement("head")
        xmlWriter.WriteElementString("title", Name)
        xmlWriter.WriteEndElement()
        xmlWriter.WriteStartElement("body")
        xmlWriter.WriteStartElement("seq")
        For Each file As MediaFile In files
            xmlWriter.WriteStartElement("media")
            xmlWriter.WriteAttributeString("src", GetFilePath(file, urlResolver))
            xmlWriter.WriteEndElement()
        Next
        xmlWriter.WriteEndElement()
        xmlWriter.WriteEndElement()
        xmlWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Entries are matched by order, not by the number in "FileN": each File line creates or looks
    ''' up the current track, and later Title and Length lines apply to it. Lines that come before
    ''' any File line go to an initial track that is never added.
    ''' </summary>
    Protected Sub ReadPlsPlaylist(reader As StreamReader, files As List(Of MediaFile), queryType As QueryType)
        Dim urlResolver As New RelativeUrlResolver(FolderPath, Nothing)

        Dim track As New MediaFile()
        Do While Not reader.EndOfStream
            Dim line As String = reader.ReadLine()
            If line.StartsWith("File", StringComparison.OrdinalIgnoreCase) Then
                Dim pos As Integer = line.IndexOf("="c)
                If pos <> -1 Then
                    Dim url As Url
                    If urlResolver.TryGetAbsolutePath(line.Substring(pos + 1), url) Then
                        If Not FileManager.TryGetFile(url, track) Then
                            track = New MediaFile()
                            InitialiseNewFile(track, url, queryType)
                        End If
                        files.Add(track)
                    End If
                End If
            ElseIf line.StartsWith("Title", StringComparison.OrdinalIgnoreCase) Then
                ' Title and Length are applied only to tracks not cached in the library, so
                ' library metadata is never overwritten from the playlist.
                If track.Url.IsEmpty OrElse Not FileManager.IsCached(track.Url) Then
                    Dim pos As Integer = line.IndexOf("="c)
                    If pos <> -1 Then
                        track(TagCode.Title) = line.Substring(pos + 1)
                        If track.Url.Scheme = UrlScheme.Web Then FileManager.WebHistory.UpdateCache(track)
                    End If
                End If
            ElseIf line.StartsWith("Length", StringComparison.OrdinalIgnoreCase) Then
                If track.Url.IsEmpty OrElse Not FileManager.IsCached(track.Url) Then
                    Dim pos As Integer = line.IndexOf("="c)
                    Dim length As Integer
                    If pos <> -1 AndAlso Int32.TryParse(line.Substring(pos + 1), length) Then
                        ' PLS lengths are in seconds: "Length3=245" gives 245000 ms, while -1 is
                        ' kept as -1 without scaling.
                        If length = -1 Then
                            track.Duration = CType(length, Duration)
                        Else
                            track.Duration = CType(length * 1000, Duration)
                        End If
                    End If
                End If
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Entries are numbered from 1, with lengths in whole seconds from the adjusted duration. The
    ''' footer gives NumberOfEntries and Version=2. The stream is closed here, before Save's Using
    ''' block disposes its writer.
    ''' </summary>
    Private Sub WritePlsPlaylist(stream As StreamWriter, files As List(Of MediaFile))
        Dim rootPath As New RelativeUrlResolver(FolderPath, Nothing)

        stream.WriteLine("[playlist]")
        For i As Integer = 0 To files.Count - 1
            Dim file As MediaFile = files(i)
            Dim index As String = (i + 1).ToString()
            stream.Write("File" + index + "=")
            stream.WriteLine(GetFilePath(file, rootPath))
            stream.WriteLine("Title" + index + "=" + file(TagCode.Title))
            stream.WriteLine("Length" & index & "=" & CInt(file.DurationAdjusted.Seconds))
        Next
        stream.WriteLine("NumberOfEntries=" & files.Count)
        stream.WriteLine("Version=2")
        stream.Close()
    End Sub

    ''' <summary>
    ''' Scans ASX line by line instead of with an XML parser, and handles only the first recognised
    ''' tag on each line. The order tried is &lt;entry&gt;, &lt;ref or &lt;entryref, &lt;param, and
    ''' then, inside an entry, &lt;title&gt;, &lt;author&gt; and &lt;banner&gt;.
    ''' </summary>
    Protected Sub ReadAsxPlaylist(reader As StreamReader, files As List(Of MediaFile), queryType As QueryType)
        If reader.EndOfStream Then Return
        Dim urlResolver As New RelativeUrlResolver(FolderPath, Nothing)

        Dim readerEncoding As Encoding = reader.CurrentEncoding
        Dim encoding As Encoding = readerEncoding
        Dim entryOn As Boolean = False
        Dim track As MediaFile
        Dim art As PictureInformation
        Do
            Dim line As String = reader.ReadLine()
            If line Is Nothing Then Exit Do

            Dim start As Integer = line.IndexOf("<entry>", StringComparison.OrdinalIgnoreCase)
            ' <entry> starts a new track and enables the tags that only apply inside an entry.
            If start <> -1 Then
                track = New MediaFile()
                entryOn = True
            Else
                start = line.IndexOf("<ref ", StringComparison.OrdinalIgnoreCase)
                If start = -1 Then
                    '' Entry url occurs just once in entry so in theory just handling <entryref> is enough.
                    '' but there is no harm in also handling <ref>.
                    start = line.IndexOf("<entryref ", StringComparison.OrdinalIgnoreCase)
                End If
                If start = -1 Then
                    start = line.IndexOf("<param ", StringComparison.OrdinalIgnoreCase)
                    If start = -1 Then
                        If entryOn Then
                            start = line.IndexOf("<title>", StringComparison.OrdinalIgnoreCase)
                            If start = -1 Then
                                start = line.IndexOf("<author>", StringComparison.OrdinalIgnoreCase)
                                If start = -1 Then
                                    ' A <banner> picture set to the playlist file itself counts as
                                    ' embedded. folder.jpg in the track's folder counts as the
                                    ' folder thumbnail. Anything else is a linked file. art stays
                                    ' set so a following "Item Type" param can set its category.
                                    start = line.IndexOf("<banner ", StringComparison.OrdinalIgnoreCase)
                                    If start <> -1 Then
                                        start = line.IndexOf(""""c, start)
                                        If start <> -1 Then
                                            start += 1
                                            Dim [end] As Integer = GetClosingQuoteIndexOf(line, start)
                                            If [end] <> -1 Then
                                                Dim path As String = GetText(line, start, [end] - start, readerEncoding, encoding)
                                                Dim absoluteUrl As Url
                                                If urlResolver.TryGetAbsolutePath(path, absoluteUrl) Then
                                                    art = New PictureInformation()
                                                    If absoluteUrl = ContentLocation.Url Then
                                                        art.Locations = PictureLocations.EmbedInFile
                                                    ElseIf String.Compare(absoluteUrl.Filename, "folder.jpg", StringComparison.OrdinalIgnoreCase) = 0 AndAlso absoluteUrl.FolderPath = track.Url.FolderPath Then
                                                        art.Locations = PictureLocations.FolderThumb
                                                    Else
                                                        art.Locations = PictureLocations.LinkToSource
                                                        art.LinkedFileUrl = absoluteUrl
                                                    End If
                                                    track.Artwork.Add(art)
                                                End If
                                            End If
                                        End If
                                    End If
                                Else
                                    ' Skips the 8 characters of "<author>". The text up to
                                    ' "</author>" on the same line becomes the artist.
                                    start += 8
                                    Dim [end] As Integer = line.IndexOf("</author>", start, StringComparison.OrdinalIgnoreCase)
                                    If [end] <> -1 Then
                                        track(TagCode.Artist) = GetText(line, start, [end] - start, readerEncoding, encoding)
                                    End If
                                End If
                            Else
                                ' Skips the 7 characters of "<title>". A title whose closing tag
                                ' is not on the same line is ignored.
                                start += 7
                                Dim [end] As Integer = line.IndexOf("</title>", start, StringComparison.OrdinalIgnoreCase)
                                If [end] <> -1 Then
                                    track(TagCode.Title) = GetText(line, start, [end] - start, readerEncoding, encoding)
                                End If
                            End If
                        End If
                    Else
                        ' A param line is read as two quoted values, name then value. Doubled
                        ' quotes in the value are turned back into single quotes, reversing
                        ' WriteAsxParam's escaping.
                        start = line.IndexOf(""""c, start)
                        start += 1
                        Dim [end] As Integer = GetClosingQuoteIndexOf(line, start)
                        If [end] <> -1 AndAlso [end] < line.Length - 1 Then
                            Dim className As String = line.Substring(start, [end] - start)
                            start = line.IndexOf(""""c, [end] + 1)
                            If start <> -1 Then
                                start += 1
                                [end] = GetClosingQuoteIndexOf(line, start)
                                If [end] <> -1 Then
                                    Dim propertyVal As String = GetText(line, start, [end] - start, readerEncoding, encoding).Replace("""""", """")
                                    ' An Encoding param works even outside entries. If it names a
                                    ' different encoding, later text is converted from the
                                    ' reader's encoding to it. Unknown names throw and are
                                    ' ignored.
                                    If String.Compare(className, "Encoding", StringComparison.OrdinalIgnoreCase) = 0 Then
                                        Try
                                            Dim testEncoding As Encoding = System.Text.Encoding.GetEncoding(propertyVal)
                                            If String.Compare(testEncoding.BodyName, encoding.BodyName, StringComparison.OrdinalIgnoreCase) <> 0 Then
                                                encoding = testEncoding
                                            End If
                                        Catch
                                        End Try
                                    ElseIf entryOn Then
                                        If String.Compare(className, "WM/AlbumTitle", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            track(TagCode.Album) = propertyVal
                                        ElseIf String.Compare(className, "WM/AlbumArtist", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            track(TagCode.AlbumArtist) = propertyVal
                                        ElseIf String.Compare(className, "WM/Publisher", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            track(TagCode.Publisher) = propertyVal
                                        ElseIf String.Compare(className, "WM/Composer", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            track(TagCode.Composer) = propertyVal
                                        ElseIf String.Compare(className, "WM/Conductor", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            track(TagCode.Conductor) = propertyVal
                                        ElseIf String.Compare(className, "WM/Writer", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            track(TagCode.Lyricist) = propertyVal
                                        ElseIf String.Compare(className, "WM/Genre", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            track(TagCode.Genre) = propertyVal
                                        ElseIf String.Compare(className, "WM/ContentGroupDescription", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            track(TagCode.Grouping) = propertyVal
                                        ElseIf String.Compare(className, "WM/BeatsPerMinute", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            track(TagCode.BeatsPerMin) = propertyVal
                                        ElseIf String.Compare(className, "WM/TrackNumber", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            ' WriteAsxPlaylist writes "number/total". When the
                                            ' helper yields both values they go to TrackNo and
                                            ' TrackCount. If either comes back 0, the raw text is
                                            ' stored as the track number.
                                            Dim trackNumber, trackCount As Integer
                                            StringHelper.ParseNumberOfTotalString(propertyVal, trackNumber, trackCount)
                                            If trackNumber = 0 OrElse trackCount = 0 Then
                                                track(TagCode.TrackNo) = propertyVal
                                            Else
                                                track(TagCode.TrackNo) = trackNumber.ToString()
                                                track(TagCode.TrackCount) = trackCount.ToString()
                                            End If
                                        ElseIf String.Compare(className, "WM/PartOfSet", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            Dim discNumber, discCount As Integer
                                            StringHelper.ParseNumberOfTotalString(propertyVal, discNumber, discCount)
                                            If discNumber = 0 OrElse discCount = 0 Then
                                                track(TagCode.DiscNo) = propertyVal
                                            Else
                                                track(TagCode.DiscNo) = discNumber.ToString()
                                                track(TagCode.DiscCount) = discCount.ToString()
                                            End If
                                        ElseIf String.Compare(className, "WM/Year", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            track(TagCode.Year) = propertyVal
                                        ElseIf String.Compare(className, "WM/Mood", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            track(TagCode.Mood) = propertyVal
                                        ElseIf String.Compare(className, "Tempo", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            track(TagCode.Tempo) = propertyVal
                                        ElseIf String.Compare(className, "Occasion", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            track(TagCode.Occasion) = propertyVal
                                        ElseIf String.Compare(className, "Quality", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            track(TagCode.Quality) = propertyVal
                                        ElseIf String.Compare(className, "Rating", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            Dim val As Byte
                                            ' Only ratings from 0 to 100 are accepted. Other
                                            ' values leave the rating unchanged.
                                            If Byte.TryParse(propertyVal, val) AndAlso val <= 100 Then
                                                track.Rating = val
                                            End If
                                        ElseIf String.Compare(className, "Description", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            track(TagCode.Comment) = propertyVal
                                        ElseIf className.StartsWith("Custom ", StringComparison.OrdinalIgnoreCase) Then
                                            Dim val As Integer
                                            ' "Custom 5" fills CustomTags(4). Only 1 to 16 are
                                            ' accepted, matching the writer's loop.
                                            If Int32.TryParse(className.Substring(7, className.Length - 7), val) AndAlso val > 0 AndAlso val <= 16 Then
                                                track.CustomTags(val - 1) = propertyVal
                                            End If
                                        ElseIf String.Compare(className, "Encoder", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            track(TagCode.Encoder) = propertyVal
                                        ElseIf String.Compare(className, "Length", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            Int32.TryParse(propertyVal, track.Duration.MilliSeconds)
                                        ElseIf String.Compare(className, "FileSize", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            Int64.TryParse(propertyVal, track.FileSizeInBytes)
                                        ElseIf String.Compare(className, "Bitrate", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            Dim val As Integer
                                            If Int32.TryParse(propertyVal, val) AndAlso val > 0 Then
                                                ' Values of 16000 and above are taken as bits per
                                                ' second: 320000 becomes 320. Smaller values are
                                                ' taken as already in kbit/s. A following IsVBR=1
                                                ' switches the type to Variable.
                                                If val >= 16000 Then val \= 1000
                                                If val < Short.MaxValue Then track.Bitrate = New Bitrate(BitrateType.Constant, CShort(val))
                                            End If
                                        ElseIf String.Compare(className, "IsVBR", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            If propertyVal = "1" Then
                                                track.Bitrate.Type = BitrateType.Variable
                                            End If
                                        ElseIf String.Compare(className, "Sample Rate", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            Int32.TryParse(propertyVal, track.SampleRate)
                                        ElseIf String.Compare(className, "Channels", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            Dim val As Integer
                                            If Int32.TryParse(propertyVal, val) Then
                                                ' The writer stores the channel count minus one, so
                                                ' "1" is read back as 2 channels.
                                                track.ChannelCount = val + 1
                                            End If
                                        ElseIf String.Compare(className, "Timestamp", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            Date.TryParse(propertyVal, track.DateModified)
                                        ElseIf String.Compare(className, "Added", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            Date.TryParse(propertyVal, track.DateAdded)
                                        ElseIf String.Compare(className, "Item Type", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            Dim val As Byte
                                            If Byte.TryParse(propertyVal, val) Then
                                                ' Applies to the picture most recently created by a
                                                ' banner or ref line.
                                                art.Category = CType(val, PictureCategory)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Else
                    ' For <ref href="a b.mp3" />, the path is the text between the first quote
                    ' after '=' and the last quote before "/>" or the line end. Without a closing
                    ' quote, the text runs to the end of the line.
                    art = New PictureInformation()
                    start = line.IndexOf(" href", start + 4, StringComparison.OrdinalIgnoreCase)
                    If start <> -1 Then
                        start = line.IndexOf("="c, start + 5)
                        If start <> -1 Then
                            start = line.IndexOf(""""c, start + 1)
                            Dim [end] As Integer = line.IndexOf("/>", start + 1, StringComparison.Ordinal)
                            If [end] = -1 Then [end] = line.Length - 1
                            Dim actualEnd As Integer = [end]
                            While [end] > start
                                If line([end]) = """"c Then Exit While
                                [end] -= 1
                            End While
                            If [end] = start Then [end] = actualEnd + 1
                            Dim path As String = GetText(line, start + 1, [end] - start - 1, readerEncoding, encoding)
                            Dim absoluteUrl As Url
                            If urlResolver.TryGetAbsolutePath(path, absoluteUrl) Then
                                Dim cachedFile As MediaFile
                                ' A library hit replaces the track and clears entryOn, so the
                                ' entry's later title, author and params cannot overwrite library
                                ' metadata. AsxFile playlists always keep the parsed track, so
                                ' their full param set applies.
                                If Format <> PlaylistFormat.AsxFile AndAlso FileManager.TryGetFile(absoluteUrl, cachedFile) Then
                                    track = cachedFile
                                    entryOn = False
                                Else
                                    InitialiseNewFile(track, absoluteUrl, queryType)
                                End If
                                ' The track is added as soon as its ref is read. Later lines in
                                ' the same entry change that same object.
                                files.Add(track)
                            End If
                        End If
                    End If
                End If
            End If
        Loop While Not reader.EndOfStream
    End Sub
    ''' <summary>
    ''' Re-encodes only when the two encodings differ. With an ISO-8859-1 reader and a UTF-8 target,
    ''' each character maps back to its original byte, and those bytes are decoded again as UTF-8.
    ''' </summary>
    Private Shared Function GetText(line As String, startIndex As Integer, count As Integer, sourceEncoding As Encoding, targetEncoding As Encoding) As String
        If sourceEncoding Is targetEncoding Then Return line.Substring(startIndex, count)
        Return targetEncoding.GetString(sourceEncoding.GetBytes(line.Substring(startIndex, count)))
    End Function
    ''' <summary>
    ''' Skips doubled quotes as escapes. For the string a""b" scanned from index 0, the pair at 1–2
    ''' is skipped and index 4 is returned. A string ending in a doubled quote returns its length.
    ''' </summary>
    Private Shared Function GetClosingQuoteIndexOf(value As String, startIndex As Integer) As Integer
        Dim pos As Integer = startIndex
        If pos >= value.Length Then Return -1
        Do
            pos = value.IndexOf(""""c, pos)
            If pos = -1 Then Return -1
            If pos = value.Length - 1 OrElse value(pos + 1) <> """"c Then Return pos
            pos += 2
        Loop While pos <> value.Length
        Return pos
    End Function
    Private Sub WriteAsxPlaylist(stream As StreamWriter, files As List(Of MediaFile))
        Dim urlResolver As New RelativeUrlResolver(FolderPath, Nothing)

        ' StreamWriter writes UTF-8 by default, which the encoding param declares. The reader,
        ' which starts as ISO-8859-1, then switches to UTF-8 through that param.
        stream.WriteLine("<asx version=""3.0"">")
        stream.WriteLine("  <param name=""encoding"" value=""utf-8"" />")
        If Format = PlaylistFormat.AsxFile Then stream.WriteLine("  <title>MusicBee redirection file</title>")

        For Each file As MediaFile In files
            stream.WriteLine("  <entry>")
            stream.Write("    <ref href=""")
            stream.Write(GetFilePath(file, urlResolver))
            stream.WriteLine(""" />")
            stream.Write("    <title>")
            stream.Write(file(TagCode.Title))
            stream.WriteLine("</title>")
            stream.Write("    <author>")
            stream.Write(file(TagCode.Artist))
            stream.WriteLine("</author>")
            ' Only AsxFile writes the full metadata, the params and the banners. Plain Asx writes
            ' just ref, title and author.
            If Format = PlaylistFormat.AsxFile Then
                WriteAsxParam(stream, "WM/AlbumTitle", file(TagCode.Album))
                WriteAsxParam(stream, "WM/AlbumArtist", file(TagCode.AlbumArtistTagged))
                WriteAsxParam(stream, "WM/Year", file(TagCode.Year))
                WriteAsxParam(stream, "WM/Publisher", file(TagCode.Publisher))
                WriteAsxParam(stream, "WM/Composer", file(TagCode.Composer))
                WriteAsxParam(stream, "WM/Conductor", file(TagCode.Conductor))
                WriteAsxParam(stream, "WM/Writer", file(TagCode.Lyricist))
                WriteAsxParam(stream, "WM/ContentGroupDescription", file(TagCode.Grouping))
                WriteAsxParam(stream, "WM/Genre", file(TagCode.Genre))
                ' Track and disc are written as "3/12" when a total exists, and as "3" otherwise.
                ' The reader splits them back apart.
                WriteAsxParam(stream, "WM/TrackNumber", file(TagCode.TrackNo) & If(file(TagCode.TrackCount).Length = 0, "", "/" & file(TagCode.TrackCount)))
                WriteAsxParam(stream, "WM/PartOfSet", file(TagCode.DiscNo) & If(file(TagCode.DiscCount).Length = 0, "", "/" & file(TagCode.DiscCount)))
                WriteAsxParam(stream, "Description", file(TagCode.Comment))
                WriteAsxParam(stream, "WM/BeatsPerMinute", file(TagCode.BeatsPerMin))
                WriteAsxParam(stream, "WM/Mood", file(TagCode.Mood))
                WriteAsxParam(stream, "Occasion", file(TagCode.Occasion))
                WriteAsxParam(stream, "Tempo", file(TagCode.Tempo))
                WriteAsxParam(stream, "Quality", file(TagCode.Quality))
                For i As Integer = 1 To 16
                    WriteAsxParam(stream, "Custom " & i, file.CustomTags(i - 1, True))
                Next
                WriteAsxParam(stream, "Encoder", file(TagCode.Encoder))
                WriteAsxParam(stream, "Length", file.Duration.MilliSeconds.ToString())
                ' Bitrate is written in bits per second, Length in milliseconds and Channels as
                ' the count minus one. Each matches the conversion ReadAsxPlaylist applies.
                WriteAsxParam(stream, "Bitrate", (file.Bitrate.Value * 1000).ToString())
                WriteAsxParam(stream, "IsVBR", If(file.Bitrate.Type = BitrateType.Variable, "1", "0"))
                WriteAsxParam(stream, "FileSize", file.FileSizeInBytes.ToString)
                WriteAsxParam(stream, "Sample Rate", file.SampleRate.ToString())
                WriteAsxParam(stream, "Channels", (file.ChannelCount - 1).ToString())
                WriteAsxParam(stream, "Added", file.DateAdded.ToString("yyyy-MM-dd HH:mm:ss"))
                WriteAsxParam(stream, "Timestamp", file.DateModified.ToString("yyyy-MM-dd HH:mm:ss"))
                For Each pic As PictureInformation In file.Artwork
                    ' A folder thumbnail is written as the literal "folder.jpg". The reader
                    ' recognises it when it sits in the track's own folder.
                    If (pic.Locations And PictureLocations.FolderThumb) = PictureLocations.FolderThumb Then
                        stream.WriteLine("    <banner href = ""folder.jpg"">")
                        stream.WriteLine("      <param name = ""Item Storage"" value = ""1"" />")
                        stream.WriteLine("      <param name = ""Item Type"" value = """ & CByte(pic.Category) & """ />")
                        stream.WriteLine("    </banner>")
                    ElseIf pic.LinkToFile Then
                        If Not pic.LinkedFileUrl.IsEmpty Then
                            stream.WriteLine("    <banner href = """ & GetLocalFilePath(pic.LinkedFileUrl, urlResolver) & """>")
                            stream.WriteLine("      <param name = ""Item Storage"" value = ""1"" />")
                            stream.WriteLine("      <param name = ""Item Type"" value = """ & CByte(pic.Category) & """ />")
                            stream.WriteLine("    </banner>")
                        End If
                    End If
                Next
            End If
            stream.WriteLine("  </entry>")
        Next
        stream.WriteLine("</asx>")
        ' Closes the stream itself. Save's Using then disposes the writer again.
        stream.Close()

    End Sub
    Private Sub WriteAsxParam(stream As StreamWriter, tagName As String, value As String)
        ' Empty values are left out, and embedded quotes are doubled so GetClosingQuoteIndexOf
        ' skips them when reading.
        If value.Length > 0 Then stream.WriteLine("    <param name = """ + tagName + """ value = """ + value.Replace("""", """""") + """ />")
    End Sub

#Region "Helpers"
    ''' <summary>
    ''' Off removable storage, export rules apply while exporting (except for AsxFile), and
    ''' otherwise the path is relative to the playlist folder. On removable storage the device sync
    ''' settings decide: either a Win32 relative path, falling back to the full system path, or a
    ''' configured prefix plus the url in its form against the device root.
    ''' </summary>
    Private Function GetFilePath(file As MediaFile, urlResolver As RelativeUrlResolver) As String
        Dim storage As Storage = Me.Storage
        If Not storage.IsRemoveableDevice Then
            If exporting AndAlso Format <> PlaylistFormat.AsxFile Then Return GetExportFilePath(file.Url)
            Return urlResolver.GetRelativePath(file.Url)
        End If
        If storage.SyncSettings.PlaylistRelativePath Then
            Dim pathBuilder As New StringBuilder(260)
            If Win32.PathRelativePathTo(pathBuilder, FolderPath, 16, file.Url, 0) Then
                Return Win32.NativeIO.ToSystemPath(pathBuilder.ToString())
            Else
                Return Win32.NativeIO.ToSystemPath(file.Url)
            End If
        Else
            Dim path As String = storage.SyncSettings.PlaylistTrackPathPrefix + file.Url(storage.RootFolderPath).ToString()
            ' A prefix without '/' produces a system-style path. A prefix such as "/music/" turns
            ' every backslash into '/', giving paths such as "/music/Albums/a.mp3".
            If storage.SyncSettings.PlaylistTrackPathPrefix.IndexOf("/"c) = -1 Then Return Win32.NativeIO.ToSystemPath(path)
            Return path.Replace("\"c, "/"c)
        End If
    End Function
    Private Function GetLocalFilePath(url As Url, urlResolver As RelativeUrlResolver) As String
        ' Used for linked artwork in ASX banners. Export rules apply only while exporting, and the
        ' path is relative to the playlist folder otherwise.
        If exporting Then Return GetExportFilePath(url)
        Return urlResolver.GetRelativePath(url)
    End Function
    ''' <summary>
    ''' Three steps, in order. A local path, meaning one without '/', is made relative to the
    ''' playlist folder when relative export is on. A configured base prefix is swapped
    ''' case-insensitively, so a from-base of "C:\Music" and a to-base of "M:\Audio" turn
    ''' "C:\Music\a.mp3" into "M:\Audio\a.mp3". Finally, the Unix convention turns backslashes into
    ''' slashes.
    ''' </summary>
    Private Function GetExportFilePath(url As Url) As String
        Dim path As String = url.Location
        If Library.Playlists.ExportRelativeFilePaths AndAlso path.IndexOf("/"c) = -1 Then
            Dim pathBuilder As New StringBuilder(260)
            If Win32.PathRelativePathTo(pathBuilder, FolderPath, 16, path, 0) Then
                path = pathBuilder.ToString()
            End If
        End If
        If Not String.IsNullOrEmpty(Library.Playlists.ExportBaseFilePathFrom) AndAlso path.StartsWith(Library.Playlists.ExportBaseFilePathFrom, StringComparison.OrdinalIgnoreCase) Then
            path = Library.Playlists.ExportBaseFilePathTo + path.Substring(Library.Playlists.ExportBaseFilePathFrom.Length)
        End If
        If Library.Playlists.ExportUnixConvention Then Return path.Replace("\"c, "/"c)
        Return Win32.NativeIO.ToSystemPath(path)
    End Function
    ''' <summary>
    ''' Always sets the url, but only File queries load anything. Web urls become pending, titled
    ''' with the url when untitled. A missing file takes its artist and title from the filename and
    ''' is marked NotFound. An existing file is loaded. The file cache is updated only for playlists
    ''' that are not on a device.
    ''' </summary>
    Private Sub InitialiseNewFile(file As MediaFile, url As Url, queryType As QueryType)
        file.Url = url
        If queryType <> QueryType.File Then Return

        If url.Scheme = UrlScheme.Web Then
            file.Status = MediaFileStatus.Pending
            If Not file.TagHasValue(TagCode.Title) Then file(TagCode.Title) = url
        ElseIf Not StorageManager.FileExists(url) Then
            file.SetArtistAndTitleFromFilename()
            file.SetStatus(MediaFileStatus.NotFound)
            If ContentLocation.DeviceId Is Nothing Then FileManager.UpdateCache(file)
        Else
            file.Load()
            If ContentLocation.DeviceId Is Nothing Then FileManager.UpdateCache(file)
        End If
    End Sub
#End Region

#End Region

#Region "Save"
    ''' <summary>
    ''' Appends to the full current list and rewrites the file. The playlist link cache is updated
    ''' only for non-device, non-native playlists.
    ''' </summary>
    Public Overridable Sub AddFiles(files As IList(Of MediaFile))
        Dim allFiles As List(Of MediaFile) = GetFiles(SortOrder.None)
        allFiles.AddRange(files)
        Save(allFiles)
        If Format <> PlaylistFormat.NativeDevice AndAlso ContentLocation.DeviceId Is Nothing Then
            Library.Playlists.Cache.AddLinks(Me, files, True)
        End If
    End Sub

    Public Overridable Sub RemoveFiles(ParamArray files() As MediaFile)
        RemoveFiles(files, Nothing)
    End Sub
    ''' <summary>
    ''' Removal is by url, case-insensitive, so every entry matching a removed url goes. For each
    ''' url in keepOneFiles, only the first matching entry survives: that url then leaves the keep
    ''' set, and later entries with it fall through to the remove check.
    ''' </summary>
    Private Sub RemoveFiles(files() As MediaFile, keepOneFiles As List(Of MediaFile))
        Dim removeFilesMap As New HashSet(Of Url)(UrlComparer.OrdinalIgnoreCase)
        Dim keepOneFilesMap As New HashSet(Of Url)(UrlComparer.OrdinalIgnoreCase)

        For Each file As MediaFile In files
            removeFilesMap.Add(FileManager.GetFileUrl(file))
        Next

        If keepOneFiles IsNot Nothing Then
            For Each file As MediaFile In keepOneFiles
                keepOneFilesMap.Add(FileManager.GetFileUrl(file))
            Next
        End If

        Dim allFiles As List(Of MediaFile) = GetFiles(SortOrder.None)
        Dim changes As Boolean = False
        Dim pos As Integer = 0
        While pos < allFiles.Count
            Dim itemUrl As Url = FileManager.GetFileUrl(allFiles(pos))
            If keepOneFilesMap.Contains(itemUrl) Then
                keepOneFilesMap.Remove(itemUrl)
                pos += 1
            ElseIf Not removeFilesMap.Contains(itemUrl) Then
                pos += 1
            Else
                changes = True
                Library.Playlists.Cache.RemoveLink(Me, itemUrl)
                allFiles.RemoveAt(pos)
            End If
        End While

        ' The file is rewritten only when at least one entry was removed.
        If changes Then Save(allFiles)
    End Sub

    ''' <summary>
    ''' An entry is dead if it is flagged missing or its file does not exist. The count returned is
    ''' the number of dead entries found, each repeat included.
    ''' </summary>
    Public Function RemoveDeadLinks() As Integer
        Dim deadFiles As New List(Of MediaFile)
        For Each file As MediaFile In GetFiles(SortOrder.None)
            If file.IsMissing Then
                deadFiles.Add(file)
            ElseIf Not StorageManager.FileExists(file.Url) Then
                deadFiles.Add(file)
            End If
        Next
        RemoveFiles(deadFiles.ToArray(), Nothing)
        Return deadFiles.Count
    End Function

    ''' <summary>
    ''' Duplicates are entries whose combined artist-and-title matches an earlier one, ignoring
    ''' case. "Art - Song" at x.mp3 followed by "ART - song" at y.mp3 removes the y.mp3 entry. The
    ''' count returned is the number of duplicates found.
    ''' </summary>
    Public Function RemoveDuplicates() As Integer
        Dim uniqueFiles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim keepOneFiles As New List(Of MediaFile)
        Dim duplicateFiles As New List(Of MediaFile)
        For Each file As MediaFile In GetFiles(SortOrder.None)
            If uniqueFiles.Add(file(TagCode.ArtistAndTitle)) Then
                keepOneFiles.Add(file)
            Else
                duplicateFiles.Add(file)
            End If
        Next
        RemoveFiles(duplicateFiles.ToArray(), keepOneFiles)
        Return duplicateFiles.Count
    End Function

    Public Overridable Sub RemoveAt(index As Integer)
        Dim files As List(Of MediaFile) = GetFiles(SortOrder.None)
        ' An index past the end is ignored. A negative index makes List.RemoveAt throw. The link
        ' cache is updated only after the save.
        If index >= files.Count Then Return
        Dim file As MediaFile = files(index)
        files.RemoveAt(index)
        Save(files)
        If ContentLocation.DeviceId Is Nothing Then Library.Playlists.Cache.RemoveLink(Me, FileManager.GetFileUrl(file))
    End Sub

    Public Overridable Sub RemoveRange(indices As List(Of Integer))
        Dim files As List(Of MediaFile) = GetFiles(SortOrder.None)
        ' Sorts the caller's list in place and removes from the highest index down, so earlier
        ' indices stay valid. For [5, 1, 3] on 4 entries, 5 is skipped, then 3 and 1 are removed.
        ' A repeated index removes whichever entry has shifted into that position.
        indices.Sort()
        For i As Integer = indices.Count - 1 To 0 Step -1
            Dim index As Integer = indices(i)
            ' Sorted ascending, so once a negative index appears every index left in the walk is
            ' negative.
            If index < 0 Then Exit For
            If index >= files.Count Then Continue For
            Dim file As MediaFile = files(index)
            files.RemoveAt(index)
            If ContentLocation.DeviceId Is Nothing Then Library.Playlists.Cache.RemoveLink(Me, FileManager.GetFileUrl(file))
        Next
        Save(files)
    End Sub
    Public Overridable Function RenameFiles(fromTo As IList(Of KeyValuePair(Of Url, Url))) As Boolean
        Dim changes As Boolean = False
        ' NativeDevice playlists and empty mappings return False without reading the file. Entries
        ' are read LinkOnly, so only their urls are compared.
        If Format <> PlaylistFormat.NativeDevice AndAlso fromTo.Count > 0 Then
            Dim files As List(Of MediaFile) = ExecuteGetFiles(QueryType.LinkOnly)
            Dim changedFiles As New Dictionary(Of Url, Url)(fromTo.Count, UrlComparer.OrdinalIgnoreCase)
            ' Filled from the last pair to the first, so when a source url appears twice, the
            ' earliest pair's target wins.
            For i As Integer = fromTo.Count - 1 To 0 Step -1
                changedFiles(fromTo(i).Key) = fromTo(i).Value
            Next
            For i As Integer = files.Count - 1 To 0 Step -1
                Dim newLink As Url
                If changedFiles.TryGetValue(files(i).Url, newLink) Then
                    changes = True
                    Dim file As MediaFile
                    ' A renamed entry becomes the library's file for the new url when one exists.
                    ' Otherwise it becomes a bare MediaFile that carries only the url.
                    If FileManager.TryGetFile(newLink, file) Then
                        files(i) = file
                    Else
                        Dim unknownFile As New MediaFile
                        unknownFile.Url = newLink
                        files(i) = unknownFile
                    End If
                End If
            Next

            If changes Then Save(files)
        End If
        Return changes
    End Function

    Public Overridable Sub RenameFolder(fromPath As FolderLocation, toPath As FolderLocation, exceptions As List(Of Url))
        If Format = PlaylistFormat.NativeDevice Then Return
        Dim links As List(Of Url) = GetLinks()

        Dim changes As Boolean = False
        For i As Integer = links.Count - 1 To 0 Step -1
            Dim link As Url = links(i)
            ' BinarySearch requires exceptions to be sorted with UrlComparer.OrdinalIgnoreCase. A
            ' moved link keeps its part below fromPath, joined onto toPath.
            If exceptions.BinarySearch(link, UrlComparer.OrdinalIgnoreCase) < 0 AndAlso link.Location.StartsWith(fromPath) Then
                changes = True
                links(i) = FileLocation.BuildUrl(toPath, link(fromPath))
            End If
        Next

        If Not changes Then Return

        ' Every entry, moved or not, is looked up again through FileManager before the rewrite.
        Dim files As New List(Of MediaFile)
        For i As Integer = 0 To links.Count - 1
            files.Add(FileManager.GetFile(links(i)))
        Next
        Save(files)
    End Sub
#End Region

    Public ReadOnly Property ExportUrl() As Url
        Get
            Dim sourceFolderPath As FolderLocation
            ' Playlists under the playlists root keep their subfolder below the export folder.
            ' Others are placed directly in it. A playlist at root\Rock\Mix.mbp exported as M3u
            ' goes to the export folder's Rock subfolder, named Mix with the M3u extension.
            If Not Library.Playlists.RootFolderPath.IsParentOf(ContentLocation.Url) Then
                sourceFolderPath = Library.Playlists.ExportFolderPath
            Else
                sourceFolderPath = FolderLocation.BuildPath(Library.Playlists.ExportFolderPath, ContentLocation.Url(Library.Playlists.RootFolderPath).FolderPath)
            End If

            Return FileLocation.BuildUrl(sourceFolderPath, Name + File.GetPlaylistFilenameExtension(Library.Playlists.ExportAsFormat))
        End Get
    End Property

    Public Overridable Sub Export()
        ' The new instance is constructed with forceExport, so its Save writes export-style paths
        ' and never triggers another export.
        Dim playlist As New PlaylistInfo(ExportUrl, Library.Playlists.ExportAsFormat, True)
        playlist.Save(GetFiles(SortOrder.None))
    End Sub

    Public Overridable Sub Save()
        Save(GetFiles(SortOrder.None))
    End Sub
    Public Overridable Sub Save(files As List(Of MediaFile))
        ' A Nothing list saves an empty playlist. The header is loaded first, so the .mbp writer
        ' writes the stored header values instead of defaults.
        If files Is Nothing Then files = New List(Of MediaFile)
        InitialisePlaylist()

        ' NativeDevice playlists, and non-.mbp playlists on portable devices, are handed to
        ' StorageManager and not written here.
        If Format = PlaylistFormat.NativeDevice OrElse (Format <> PlaylistFormat.Mbp AndAlso Storage.StorageType = StorageType.PortableDevice) Then
            exporting = False
            StorageManager.UpdatePlaylist(Me, files)
            Return
        End If

        ' Non-.mbp files outside the playlists root count as exports. So a .m3u in a subfolder of
        ' the root keeps relative paths, while one elsewhere uses export path rules.
        exporting = If(forceExport, True, ((Format <> PlaylistFormat.Mbp) AndAlso Not ContentLocation.Url.FolderPath.IsChildOf(Library.Playlists.RootFolderPath)))

        For Each file As MediaFile In files
            ' Virtual files and files in any library are skipped. Other web entries are added to
            ' the web history, and other local ones to the file cache, except while exporting.
            If file.IsVirtualFile OrElse file.IsInAnyLibrary Then Continue For
            If file.Url.Scheme = UrlScheme.Web Then
                If Not FileManager.WebHistory.IsCached(file.Url) Then FileManager.WebHistory.UpdateCache(file)
            ElseIf Not exporting AndAlso Not FileManager.IsCached(file.Url) Then
                FileManager.UpdateCache(file)
            End If
        Next

        SyncLock fileLock
            ' FileMode.Create truncates, so the file always holds only the list passed in.
            Using stream As FileStream = MassStorage.OpenFileWriteStream(ContentLocation.Url, FileMode.Create)
                Select Case Format
                    Case PlaylistFormat.Mbp
                        WriteMbpPlaylist(stream, files)
                    Case PlaylistFormat.Xspf
                        Using writer As New StreamWriter(stream)
                            WriteXspfPlaylist(writer, files)
                        End Using
                    Case PlaylistFormat.Asx, PlaylistFormat.AsxFile
                        Using writer As New StreamWriter(stream)
                            WriteAsxPlaylist(writer, files)
                        End Using
                    Case PlaylistFormat.Pls
                        Using writer As New StreamWriter(stream)
                            WritePlsPlaylist(writer, files)
                        End Using
                    Case PlaylistFormat.Wpl
                        Using writer As New StreamWriter(stream)
                            WriteWplPlaylist(writer, files)
                        End Using
                    Case Else ''M3u
                        ' M3uAscii uses the system default encoding. The other M3U variants use
                        ' UTF-8 without a byte order mark, which keeps ReadM3uPlaylist's ANSI
                        ' fallback available when the file is read back.
                        Using writer As New StreamWriter(stream, If(Format = PlaylistFormat.M3uAscii, Encoding.Default, New UTF8Encoding(False)))
                            WriteM3uPlaylist(writer, files)
                        End Using
                End Select
            End Using
        End SyncLock
        ' The static copy is skipped for NowPlaying.mbp and during exports. The exporting check
        ' also stops Export, whose Save runs with exporting True, from triggering itself again.
        If ContentLocation.Url <> FileLocation.BuildUrl(Library.RootFolderPath, "NowPlaying.mbp") AndAlso Not exporting AndAlso SaveStaticCopy Then Export()
    End Sub

    Public Sub SaveAs(saveAsFormat As PlaylistFormat, Optional files As List(Of MediaFile) = Nothing, Optional deleteSourcePlaylist As Boolean = True)
        If files Is Nothing Then
            ' .mbp and .xspf can store a cue-sheet track index, so their entries are kept as they
            ' are. For other formats, each virtual music file is expanded into its split files.
            If saveAsFormat = PlaylistFormat.Mbp OrElse saveAsFormat = PlaylistFormat.Xspf Then
                files = GetFiles(SortOrder.None)
            Else
                files = New List(Of MediaFile)
                For Each file As MediaFile In GetFiles(SortOrder.None)
                    If Not file.IsVirtualMusicFile Then
                        files.Add(file)
                        Continue For
                    End If
                    files.AddRange(CueSheetManager.GetSplitFiles(file))
                Next
            End If
        End If

        Dim requestedUrl As Url = ContentLocation.Url
        ' Format and extension change in place before saving. Saving "Mix.m3u" as .mbp writes
        ' "Mix.mbp" and then deletes "Mix.m3u".
        Format = saveAsFormat
        ContentLocation.Url.FilenameExtension = File.GetPlaylistFilenameExtension(saveAsFormat)
        Save(files)

        ' The source is kept when the caller asks for that, or when the url did not change, such
        ' as when saving in a format that uses the same extension.
        If Not deleteSourcePlaylist OrElse ContentLocation.Url = requestedUrl Then Return
        StorageManager.DeleteFile(requestedUrl, False, True)
    End Sub

    ''' <summary>
    ''' Header reads only the .mbp header. File reads entries and fully prepares unknown files.
    ''' LinkOnly reads entries with urls only and never copies header values.
    ''' </summary>
    Protected Enum QueryType
        Header
        File
        LinkOnly
    End Enum
End Class
End Namespace
