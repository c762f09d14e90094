' Loads one plugin file, either a managed assembly reached through reflection or a native library
' reached through exported functions, and connects it to the player. The constructor first fills a
' table of host callbacks, hands it to the plugin's Initialise entry point, then reads back the
' plugin's name, description, author, type, version and minimum interface requirements. Optional
' entry points are bound by name into fields, a low-priority background worker is started, and
' player, queue and download events are subscribed when the plugin's notification flags ask for
' them. Failures inside the load are caught and stored in _lastException, and the constructor
' returns early, so callers check that field after construction rather than catching.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading

Partial Friend NotInheritable Class PluginHost2

    ''' <summary>
    ''' Set from bit 4 of the managed plugin's ReceiveNotifications value, or from the TagEvents
    ''' flag on the native path. It stays False when the plugin does not ask for that notification
    ''' group.
    ''' </summary>
    Private _isInitialized As Boolean = False
    ''' <summary>
    ''' Set only on the managed path, from bit 8 of ReceiveNotifications. When True, the constructor
    ''' adds a handler for download state changes near its end. The native path never sets it, so
    ''' native plugins get no download notifications from this constructor.
    ''' </summary>
    Private _isSeekable As Boolean = False
    Private _nextTrack As FilePath2 = FilePath2.Empty
    ''' <summary>
    ''' Returned as a string by the dxw callback through CStr, so whatever path this holds when the
    ''' plugin asks is what the plugin sees. It starts as FilePath2.Empty.
    ''' </summary>
    Private _artworkUri As FilePath2 = FilePath2.Empty
    ''' <summary>
    ''' The thread object is created as a field initialiser, before the constructor body runs, with
    ''' a maximum stack size of 524288 bytes (512 KB) and ProcessEventQueue as its body. It is
    ''' started only after the plugin's identity fields pass validation, so a plugin that fails to
    ''' load has a thread object that was never started.
    ''' </summary>
    Private _workerThread As New Thread(New ThreadStart(AddressOf ProcessEventQueue), 524288)
    ''' <summary>
    ''' Created unsignalled, so the first wait on it blocks until something sets it; as an
    ''' AutoResetEvent it releases one waiter per Set and then resets itself.
    ''' </summary>
    Private _wakeSignal As New AutoResetEvent(False)

    'constructor
    Public Sub New(ByVal pluginFile As FilePath2)

        ' _currentTrack holds the full plugin path for the whole load. _filePath starts as the
        ' bare file name and is later replaced by the Name the plugin reports.
        _currentTrack = pluginFile
        _filePath = _currentTrack.GetFileName()
        ' The case-insensitive hash of the file name is made zero or negative. For example, a hash
        ' of 12345 gives -12345, and "Foo.dll" and "FOO.DLL" give the same key. This value is the
        ' key under which the panel header is stored in AppSettings2.PluginPanelHeaders.
        _pathHash = -Math.Abs(StringComparer.OrdinalIgnoreCase.GetHashCode(_filePath))

        ' Everything from here on runs inside one Try. Any exception that escapes the steps below
        ' is stored in _lastException and logged by the Catch at the end, and whatever state was
        ' built before the failure stays in place.
        Try

            ' If ypv reports the path as absent, a FileNotFoundException naming the path is
            ' recorded and nothing is loaded or subscribed.
            If Not FileServices.FileServices.FileService.ypv(_currentTrack) Then
                _lastException = New IO.FileNotFoundException("Plugin: '" & _currentTrack & "' does not exist")
                Return
            End If

            'begin loading plugin
            _isLooping = IsManagedAssembly(_currentTrack)

            ' _isLooping selects how the plugin is driven. True means a managed assembly, bound by
            ' reflection against a Plugin type. False means a native library, bound through
            ' exported function pointers. The same flag decides later how ReceiveNotification is
            ' looked up.
            If _isLooping Then

                ' These two numbers are the host's limits. The plugin's MinInterfaceVersion is
                ' compared with dtb and its MinApiRevision with dtc after Initialise returns. A
                ' plugin that asks for more than 43 or more than 58 respectively is rejected with
                ' NotSupportedException.
                _pendingAction.dtb = 43
                _pendingAction.dtc = 58

                ' Every callback the plugin may call back into is stored as a delegate in
                ' _pendingAction. This table is marshalled to unmanaged memory and passed to
                ' Initialise, so every field must be assigned before that call. The delegates are
                ' kept reachable through _pendingAction, which stops the garbage collector from
                ' reclaiming them while the plugin still holds the function pointers.
                _pendingAction.dtd = New NativeHandleAction(AddressOf ReleaseHandle)
                _pendingAction.dte = New StringActionAlt(AddressOf LogMessage)
                _pendingAction.dvh = New NativeHandleSupplierF(AddressOf AllocBuffer)
                _pendingAction.dvi = New VoidAction(AddressOf FlushPendingTracks)
                _pendingAction.dvj = New AqgAction(AddressOf HandleCommand)
                _pendingAction.dvk = New ToolStripItemFactoryB(AddressOf CreateToolStripItem)
                _pendingAction.dyv = New StringPairBitmapHandlers(AddressOf BeginArtworkLoad)
                _pendingAction.dvr = New StringEventAction(AddressOf SubscribeEvent)
                _pendingAction.dvp = New ThreadFormAction(AddressOf RunInBackground)
                ' Runs a plugin-supplied ParameterizedThreadStart through BackgroundRunner.ajwh,
                ' with owner as the owning form. The callback and its argument travel together as
                ' a two-element Object array, so the wrapper unpacks args(0) as the delegate and
                ' args(1) as its parameter. The wrapper's Boolean result reports whether the
                ' callback finished without an exception.
                _pendingAction.dww = New ThreadAndFormAction(Sub(callback As ParameterizedThreadStart, parameter As Object, owner As Form)
                                                                 BackgroundRunner.ajwh(New FilterHandler(Function(state As Object)
                                                                                                             Dim succeeded As Boolean
                                                                                                             Dim args As Object() = DirectCast(state, Object())
                                                                                                             Dim threadStart As ParameterizedThreadStart = DirectCast(args(0), ParameterizedThreadStart)
                                                                                                             Try
                                                                                                                 threadStart.Invoke(args(1))
                                                                                                                 succeeded = True
                                                                                                             Catch ex As ThreadAbortException
                                                                                                             Catch ex As Exception
                                                                                                                 ' Any other failure in the plugin's background work
                                                                                                                 ' is written to the error log and shown as a
                                                                                                                 ' localised "Error - {0}" message carrying the
                                                                                                                 ' exception's message. The wrapper then returns
                                                                                                                 ' False.
                                                                                                                 ErrorLog.WriteExceptionToLog(ex)
                                                                                                                 ShowError(String.Format(Localiser.GetText("Org.msg.Er-0", "Error - {0}"), ex.Message))
                                                                                                                 succeeded = False
                                                                                                             End Try
                                                                                                             Return succeeded
                                                                                                         End Function), New Object() {callback, parameter}, Nothing, Nothing, Nothing, True, owner, Nothing)
                                                             End Sub)
                _pendingAction.dvq = New StringAction(AddressOf ShowError)
                _pendingAction.dwa = New RectFromCeg(AddressOf GetDisplayArea)
                _pendingAction.dxj = New ControlSizeTest(AddressOf TryResizeControl)
                _pendingAction.dwb = New ControlFinder(AddressOf InvokeOnControl)
                _pendingAction.dwc = New bk(AddressOf RefreshControl)
                ' Passes localisation lookups straight to Localiser.GetText. The plugin supplies
                ' both the key and the text to use when the key has no translation.
                _pendingAction.dwd = New StringPairToString(Function(key As String, defaultText As String) Localiser.GetText(key, defaultText))
                _pendingAction.dws = New bo(AddressOf ShowJumpList)
                _pendingAction.dxk = New IntObjectTest(AddressOf ExecuteCommand)
                _pendingAction.dxl = New NativeIntStringTest(AddressOf SetFilter)
                _pendingAction.dxm = New IntPairTest(AddressOf IsUnsupported)
                _pendingAction.dyw = New StringIntStringBoolTest(AddressOf TrySetFavourite)
                _pendingAction.dzc = New RefListsTest(AddressOf TryLoadPlaylists)
                _pendingAction.dzd = New StringCdqTest(AddressOf TrySelectDevice)
                _pendingAction.dze = New bd(AddressOf TryGetDeviceState)
                _pendingAction.dzf = New StringPairIntTest(AddressOf TryRunOnDevice)
                _pendingAction.dzi = New StringPairTest(AddressOf TryInvokeOnDevice)
                ' The plugin passes the track as a plain string, so it is converted to FilePath2
                ' before GetFormattedTrackName formats it against sourceText.
                _pendingAction.dzt = New StringPairToStringAlt(Function(sourceText As String, trackFile As String) GetFormattedTrackName(sourceText, CType(trackFile, FilePath2)))
                _pendingAction.dvl = New IntToStringE(AddressOf GetTagName)
                _pendingAction.dtf = New bm(AddressOf GetAppDataPath)
                _pendingAction.dtg = New StringSupplierG(AddressOf GetPersistentId)
                _pendingAction.dth = New IntAqpBveFunc(AddressOf GetTagColor)
                _pendingAction.dti = New BoolSupplierC(AddressOf IsOffline)
                _pendingAction.dvs = New FontSupplier(AddressOf GetDefaultFont)
                ' Maps a tag field code to the coarse data type the plugin sees. Codes outside 1
                ' to 218 are reported as String without consulting TagCache. Inside that range,
                ' Number stays Number, Date and Time both become DateTime, and Rating stays
                ' Rating. Any other cached type falls back to String. For example, a code whose
                ' cached type is Time is reported as DateTime.
                _pendingAction.dwo = New bq(Function(fieldCode As Integer)
                                                Dim dataType As TagDataType = TagDataType.String
                                                If fieldCode > 0 AndAlso fieldCode <= 218 Then
                                                    Select Case TagCache.GetDataType(CType(fieldCode, MusicBee.Media.TagCode))
                                                        Case MusicBee.DataType.Number
                                                            dataType = TagDataType.Number
                                                        Case MusicBee.DataType.Date, MusicBee.DataType.Time
                                                            dataType = TagDataType.DateTime
                                                        Case MusicBee.DataType.Rating
                                                            dataType = TagDataType.Rating
                                                    End Select
                                                End If
                                                Return dataType
                                            End Function)
                _pendingAction.dwx = New StringSupplier(AddressOf GetUserDataRoot)
                _pendingAction.dxg = New StringSupplierF(AddressOf GetProxyString)
                _pendingAction.dyo = New IntRefObjectTest(AddressOf GetPropertyValue)
                _pendingAction.dyx = New IntPairToString(AddressOf BuildCodecCommand)
                _pendingAction.dtj = New StringIntToStringB(AddressOf GetTagValue)
                _pendingAction.dtk = New StringIntToStringC(AddressOf GetTagValue)
                _pendingAction.dys = New StringIntArrayRefTest(AddressOf GetTagValues)
                _pendingAction.dtl = New bg(AddressOf SetTagValue)
                _pendingAction.dyl = New StringIntToString(AddressOf GetFilePersistentId)
                _pendingAction.dym = New StringIntStringTest(AddressOf SetUserTag)
                _pendingAction.dyn = New IntStringArrayRefTest(AddressOf FetchFieldValues)
                _pendingAction.dtm = New StringTestD(AddressOf TryRemoveItem)
                _pendingAction.dyp = New StringIntConverter(AddressOf SetMediaKind)
                _pendingAction.dyr = New StringArrayDateRefTest(AddressOf DiffLibraryItems)
                _pendingAction.dtn = New StringIntToStringAlt(AddressOf GetFileValue)
                _pendingAction.dto = New StringIntToStringD(AddressOf GetFieldText)
                _pendingAction.dza = New StringBoolRefTest(AddressOf TryGetArtwork)
                ' Replaces or adds one picture on a library track. The path is first passed
                ' through dlt. The call proceeds only for a non-empty path that TrackLibrary
                ' reports as available and a non-negative picture index; any other input returns
                ' False without touching caches. Everything after that runs under _syncLock,
                ' because _pendingByTrack, _cachedItems and _completedChunks are shared with other
                ' callbacks.
                _pendingAction.dzb = New StringIntBytesTest(Function(sourceFile As String, pictureIndex As Integer, imageData As Byte())
                                                                sourceFile = dlt(sourceFile)
                                                                Dim track As MediaFile = Nothing
                                                                Dim pictures As List(Of PictureInfo)
                                                                Dim picture As PictureInfo
                                                                If Not String.IsNullOrEmpty(sourceFile) AndAlso TrackLibrary.IsAvailable(CType(sourceFile, FilePath2)) AndAlso pictureIndex >= 0 Then
                                                                    SyncLock _syncLock
                                                                        ' The track object to edit is found in this order.
                                                                        ' First, an entry waiting in _pendingByTrack is
                                                                        ' moved into _cachedItems. Next, an existing
                                                                        ' _cachedItems entry is reused. Otherwise the track
                                                                        ' is loaded from the library and a Clone of it is
                                                                        ' cached. In each case, later steps edit the object
                                                                        ' held in _cachedItems.
                                                                        If _pendingByTrack.TryGetValue(CType(sourceFile, FilePath2), track) Then
                                                                            _pendingByTrack.Remove(CType(sourceFile, FilePath2))
                                                                            _cachedItems.Add(CType(sourceFile, FilePath2), track)
                                                                        ElseIf Not _cachedItems.TryGetValue(CType(sourceFile, FilePath2), track) Then
                                                                            track = LoadTrack(CType(sourceFile, FilePath2)).Clone()
                                                                            _cachedItems.Add(CType(sourceFile, FilePath2), track)
                                                                        End If
                                                                        ' Index 0 is accepted whatever the current artwork
                                                                        ' count, and any other index must be below alxw().
                                                                        ' For example, with two pictures an index of 1 is
                                                                        ' accepted and an index of 2 returns False. With no
                                                                        ' pictures, only index 0 is accepted, which takes
                                                                        ' the add branch below.
                                                                        If pictureIndex = 0 OrElse pictureIndex < track.Artwork.alxw() Then
                                                                            Try
                                                                                If track.Artwork.alxw() > 0 Then
                                                                                    ArtworkService2.ResetTrackArtwork(track)
                                                                                End If
                                                                                ' With at most one picture the replacement list
                                                                                ' starts empty. A picture built for index 0 is then
                                                                                ' added as the only entry rather than assigned by
                                                                                ' index, which would fail on an empty list.
                                                                                If track.Artwork.alxw() <= 1 Then
                                                                                    pictures = New List(Of PictureInfo)
                                                                                Else
                                                                                    pictures = track.GetArtworkList()
                                                                                End If
                                                                                If pictureIndex < track.Artwork.alxw() Then
                                                                                    ' The replacement keeps the existing descriptor at
                                                                                    ' that index and swaps only the image bytes. The
                                                                                    ' descriptor is read from track.Artwork after
                                                                                    ' ResetTrackArtwork has run.
                                                                                    picture = New PictureInfo() With {.Descriptor = track.Artwork(pictureIndex), .Data = New ByteBuffer(imageData)}
                                                                                    If pictures.Count = 0 Then
                                                                                        pictures.Add(picture)
                                                                                    Else
                                                                                        pictures(pictureIndex) = picture
                                                                                    End If
                                                                                Else
                                                                                    ' This branch is reached when the index is not below
                                                                                    ' the artwork count, which after the check above
                                                                                    ' means index 0 on a track with no pictures. A new
                                                                                    ' front cover is added quietly to the track,
                                                                                    ' appended to the list, and its descriptor is
                                                                                    ' recorded through alxz.
                                                                                    picture = New PictureInfo(PictureType.FrontCover, New ByteBuffer(imageData))
                                                                                    ArtworkService.TryAddArtworkQuietly(track, picture)
                                                                                    pictures.Add(picture)
                                                                                    track.Artwork.alxz(picture.Descriptor)
                                                                                End If
                                                                                ' Thumbnails are refreshed before the tag change is
                                                                                ' queued. The edited track is then moved from
                                                                                ' _cachedItems to _completedChunks, so a later call
                                                                                ' for the same path starts again from
                                                                                ' _pendingByTrack or from a fresh library load.
                                                                                ArtworkService2.ArtworkFileCache.RefreshThumbnails(track, False)
                                                                                QueueChange(New TagChangeRecord(track, pictures, Nothing))
                                                                                _completedChunks.Add(track)
                                                                                _cachedItems.Remove(CType(sourceFile, FilePath2))
                                                                                Return True
                                                                            Catch ex As Exception
                                                                                ' Any exception while editing artwork is logged and
                                                                                ' control falls through to Return False. The track
                                                                                ' stays in _cachedItems in that case.
                                                                                ErrorLog.WriteExceptionToLog(ex)
                                                                            End Try
                                                                        End If
                                                                    End SyncLock
                                                                End If
                                                                Return False
                                                            End Function)
                ' Reads one field of a library track as text. An empty path, or one TrackLibrary
                ' does not report as available, gives Nothing rather than an empty string.
                ' ReadField is called with False as its third argument.
                _pendingAction.dxt = New StringIntToStringD(Function(sourceFile As String, fieldIndex As Integer)
                                                                sourceFile = dlt(sourceFile)
                                                                Dim value As String
                                                                If String.IsNullOrEmpty(sourceFile) OrElse Not TrackLibrary.IsAvailable(CType(sourceFile, FilePath2)) Then
                                                                    value = Nothing
                                                                Else
                                                                    value = ReadField(LoadTrack(CType(sourceFile, FilePath2)), fieldIndex, False)
                                                                End If
                                                                Return value
                                                            End Function)
                _pendingAction.dzu = New IntToStringC(AddressOf GetPlaceholderCover)
                _pendingAction.dxn = New StringIntIntToString(AddressOf ResizeCoverToTemp)
                _pendingAction.dxz = New StringBoolRefTest2(AddressOf TryGetPaths)
                _pendingAction.dxu = New StringToString(AddressOf GetCachedValue)
                _pendingAction.dtp = New bp(AddressOf TryLoadResults)
                _pendingAction.dtq = New StringSupplierAlt(AddressOf GetNextResult)
                _pendingAction.dvm = New StringSupplierE(AddressOf JoinResults)
                _pendingAction.dye = New StringRefArrayTest(AddressOf TryGetResultPaths)
                ' Returns the artists similar to artistName as one string, separated by NUL
                ' characters. A minimumRating of zero or less falls back to the Auto DJ minimum
                ' similarity setting. For example, results "A" and "B" give "A" & NUL & "B", and
                ' no results give an empty string.
                _pendingAction.dxb = New StringDoubleToString(Function(artistName As String, minimumRating As Double)
                                                                  Dim builder As New StringBuilder(4096)
                                                                  Dim similarArtists As String() = ArtistData.SimilarArtists.GetSimilarArtists(artistName, If(minimumRating <= 0, AppSettings.AutoDjSettings.MinimumArtistSimilarityRating, minimumRating))
                                                                  For Each similarArtist As String In similarArtists
                                                                      If builder.Length > 0 Then
                                                                          builder.Append(ControlChars.NullChar)
                                                                      End If
                                                                      builder.Append(similarArtist)
                                                                  Next
                                                                  Return builder.ToString()
                                                              End Function)
                ' Builds a grouped summary of a library query for the plugin. The results are read
                ' later through _indexMap (counts per group) or _groupedValues (collected values
                ' per group). A Nothing group list clears both maps and reports success. Field
                ' lists are NUL-separated tag names, and any name TagCache cannot parse makes the
                ' call return False at once.
                _pendingAction.dxc = New bu(Function(groupFieldList As String, valueFieldList As String, query As String)
                                                Dim groupTagCode As MusicBee.Media.TagCode = Nothing
                                                Dim valueTagCode As MusicBee.Media.TagCode = Nothing
                                                Dim succeeded As Boolean
                                                If groupFieldList Is Nothing Then
                                                    _indexMap = Nothing
                                                    _groupedValues = Nothing
                                                    succeeded = True
                                                Else
                                                    ' A "similar:" prefix in any case turns on
                                                    ' _hasPendingWork and is stripped. Its eight
                                                    ' characters are removed, so "similar:Artist" groups
                                                    ' on Artist. The flag makes group keys pass through
                                                    ' TextUtilities.NormalizeForSort. The flag is
                                                    ' updated before parsing, so it keeps the new value
                                                    ' even when a later name fails to parse.
                                                    _hasPendingWork = groupFieldList.StartsWith("similar:", StringComparison.OrdinalIgnoreCase)
                                                    If _hasPendingWork Then
                                                        groupFieldList = groupFieldList.Substring(8)
                                                    End If
                                                    Dim groupTagList As New List(Of MusicBee.Media.TagCode)
                                                    For Each groupFieldName As String In groupFieldList.Split(New Char() {ControlChars.NullChar})
                                                        If Not TagCache.TryParseTag(groupFieldName, groupTagCode) Then
                                                            Return False
                                                        End If
                                                        groupTagList.Add(groupTagCode)
                                                    Next
                                                    Dim valueTagList As New List(Of MusicBee.Media.TagCode)
                                                    For Each valueFieldName As String In valueFieldList.Split(New Char() {ControlChars.NullChar})
                                                        ' The value list is read up to the first name
                                                        ' "count", in any case. That name and everything
                                                        ' after it are ignored. When no value tags remain,
                                                        ' the call counts rows per group instead of
                                                        ' collecting values.
                                                        If String.Compare(valueFieldName, "count", StringComparison.OrdinalIgnoreCase) = 0 Then
                                                            Exit For
                                                        End If
                                                        If Not TagCache.TryParseTag(valueFieldName, valueTagCode) Then
                                                            Return False
                                                        End If
                                                        valueTagList.Add(valueTagCode)
                                                    Next
                                                    Dim groupTags As MusicBee.Media.TagCode() = groupTagList.ToArray()
                                                    Dim valueTags As MusicBee.Media.TagCode() = valueTagList.ToArray()
                                                    ' Short cut for a single Artist grouping with no
                                                    ' value tags and a query that starts with "artist=",
                                                    ' in any case. The seven-character prefix is removed
                                                    ' and the map gets one entry, from the queried
                                                    ' artist to the result of htu for that artist,
                                                    ' without running the query. For example,
                                                    ' "artist=Abba" stores the key "Abba".
                                                    If groupTags.Length = 1 AndAlso groupTags(0) = MusicBee.Media.TagCode.Artist AndAlso valueTags.Length = 0 AndAlso query IsNot Nothing AndAlso query.StartsWith("artist=", StringComparison.OrdinalIgnoreCase) Then
                                                        _indexMap = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
                                                        Dim queryArtist As String = query.Substring(7)
                                                        _indexMap.Add(queryArtist, AppState.AggregateFunctions.htu(queryArtist))
                                                        succeeded = True
                                                    ElseIf Not TryLoadResults(query) OrElse _pendingChunks.Count = 0 Then
                                                        _pendingChunks = Nothing
                                                        succeeded = False
                                                    Else
                                                        ' Only the map for the current mode is replaced. The
                                                        ' other keeps whatever an earlier call left in it.
                                                        ' Both maps compare keys ignoring case, so "ABBA"
                                                        ' and "abba" add to one entry.
                                                        If valueTags.Length = 0 Then
                                                            _indexMap = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
                                                        Else
                                                            _groupedValues = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                                                        End If
                                                        Dim keyBuilder As New StringBuilder(256)
                                                        Dim valueBuilder As New StringBuilder(256)
                                                        For Each file As MediaFile In _pendingChunks
                                                            keyBuilder.Length = 0
                                                            For groupIndex As Integer = 0 To groupTags.Length - 1
                                                                If groupIndex > 0 Then
                                                                    keyBuilder.Append(ControlChars.NullChar)
                                                                End If
                                                                keyBuilder.Append(file.GetTagValue(groupTags(groupIndex)))
                                                            Next
                                                            ' The group key joins the file's group tag values
                                                            ' with NUL characters, and normalises the result
                                                            ' when the "similar:" prefix was given. For example,
                                                            ' grouping on Artist and Album for a file with "X"
                                                            ' and "Y" gives "X" & NUL & "Y".
                                                            Dim key As String = If(Not _hasPendingWork, keyBuilder.ToString(), TextUtilities.NormalizeForSort(keyBuilder.ToString()))
                                                            ' In counting mode each file adds one to its key.
                                                            ' For example, files with artists A, A and B give A
                                                            ' = 2 and B = 1.
                                                            If valueTags.Length = 0 Then
                                                                Dim count As Integer
                                                                If Not _indexMap.TryGetValue(key, count) Then
                                                                    _indexMap.Add(key, 1)
                                                                Else
                                                                    _indexMap(key) = count + 1
                                                                End If
                                                            Else
                                                                valueBuilder.Length = 0
                                                                For valueIndex As Integer = 0 To valueTags.Length - 1
                                                                    If valueIndex > 0 Then
                                                                        valueBuilder.Append(ControlChars.NullChar)
                                                                    End If
                                                                    valueBuilder.Append(file.GetTagValue(valueTags(valueIndex)))
                                                                Next
                                                                Dim existing As String = Nothing
                                                                If Not _groupedValues.TryGetValue(key, existing) Then
                                                                    _groupedValues.Add(key, valueBuilder.ToString())
                                                                Else
                                                                    ' In value mode the fields of one file are joined by
                                                                    ' single NUL characters, and each further file for
                                                                    ' the same key is appended after two NUL characters.
                                                                    ' For example, Title and Year for two files in one
                                                                    ' group give "T1" NUL "Y1" NUL NUL "T2" NUL "Y2".
                                                                    _groupedValues(key) = existing & ControlChars.NullChar & ControlChars.NullChar & valueBuilder.ToString()
                                                                End If
                                                            End If
                                                        Next
                                                        ' The loaded result list is released once it has
                                                        ' been folded into a map, so the next query starts
                                                        ' from a fresh TryLoadResults.
                                                        _pendingChunks = Nothing
                                                        succeeded = True
                                                    End If
                                                End If
                                                Return succeeded
                                            End Function)
                _pendingAction.dxd = New StringToStringB(AddressOf ReadSetting)
                _pendingAction.dtr = New IntSupplierAlt(AddressOf GetPlaybackPosition)
                _pendingAction.dts = New IntTestAlt(AddressOf SeekTo)
                _pendingAction.dtt = New BiiSupplier(AddressOf GetPlayState)
                _pendingAction.dxr = New IntTest(AddressOf QueryPlayerFlag)
                _pendingAction.dtu = New BoolSupplierJ(AddressOf RefreshLibrary)
                _pendingAction.dtv = New BoolSupplierJ(AddressOf TryClearPlaylist)
                _pendingAction.dtw = New BoolSupplierJ(AddressOf ToggleCrossfade)
                _pendingAction.dtx = New BoolSupplierJ(AddressOf TryPlayNextTrack)
                _pendingAction.dty = New BoolSupplierJ(AddressOf TryPlayPreviousTrack)
                ' Plays the previous track that differs from the current one, and reports False if
                ' NowPlayingQueue throws for any reason. The exception itself is discarded without
                ' logging.
                _pendingAction.dzj = New BoolSupplierJ(Function()
                                                           Dim succeeded As Boolean
                                                           Try
                                                               NowPlayingQueue.PlayPreviousDifferent()
                                                               succeeded = True
                                                           Catch ex As Exception
                                                               succeeded = False
                                                           End Try
                                                           Return succeeded
                                                       End Function)
                _pendingAction.dzk = New BoolSupplierJ(AddressOf TryStop2)
                _pendingAction.dwn = New IntToIntFuncAlt(AddressOf InvokeForInt)
                _pendingAction.dtz = New BoolSupplierJ(AddressOf TryRefreshNowPlayingList)
                _pendingAction.dua = New BoolSupplierJ(AddressOf TryResetPlayback)
                _pendingAction.dub = New FloatSupplier(AddressOf GetPlaybackSpeed)
                _pendingAction.duc = New FloatTest(AddressOf SetVolume)
                _pendingAction.dud = New BoolSupplierAlt(AddressOf IsMuted)
                _pendingAction.due = New BoolToBoolTest(AddressOf SetMuted)
                _pendingAction.duf = New br(AddressOf IsShuffleOn)
                _pendingAction.dug = New BoolTestB(AddressOf SetShuffle)
                _pendingAction.duh = New BlySupplier(AddressOf GetRepeatMode)
                _pendingAction.dui = New BlyTest(AddressOf SetRepeatMode)
                _pendingAction.duj = New bl(AddressOf IsEqualiserEnabled)
                _pendingAction.duk = New BoolTestE(AddressOf SetEqualiserEnabled)
                _pendingAction.dul = New BoolSupplierM(AddressOf IsDspEnabled)
                _pendingAction.dum = New BoolTestC(AddressOf SetDspEnabled)
                _pendingAction.dun = New bc(AddressOf IsScrobblingEnabled)
                _pendingAction.duo = New BoolTest(AddressOf SetScrobblingEnabled)
                _pendingAction.dvt = New BoolSupplier(AddressOf IsLibraryReady)
                _pendingAction.dwu = New BoolSupplierG(AddressOf IsSidebarVisible)
                _pendingAction.dwv = New BoolSupplierNative(AddressOf IsPlayerBarVisible)
                ' Opens the equaliser view through the command router with no arguments, and
                ' returns True without checking the command's outcome.
                _pendingAction.dwg = New BoolSupplierK(Function()
                                                           Program.CommandRouter.ExecuteCommand(MusicBee.ApplicationCommand.ViewEqualiser, Nothing, Nothing)
                                                           Return True
                                                       End Function)
                _pendingAction.dwh = New BoolSupplierF(AddressOf HasPendingChanges)
                _pendingAction.dwi = New BoolSupplierN(AddressOf IsPlaying)
                _pendingAction.dwj = New BoolSupplierH(AddressOf IsAutoDjEnabled)
                _pendingAction.dwk = New BoolTestD(AddressOf SetAutoDjEnabled)
                _pendingAction.dwl = New TpSupplier(AddressOf GetPlaylistMode)
                ' Maps the plugin's playlist setting onto ReplayGain. Off disables ReplayGain.
                ' Track, Album and Smart enable it with type Track, Album or All respectively. Any
                ' other value leaves the settings unchanged, yet PlaybackService.ajjj still runs
                ' and the callback still returns True.
                _pendingAction.dwm = New TpTest(Function(mode As PlaylistSetting)
                                                    Select Case mode
                                                        Case PlaylistSetting.Off
                                                            AppSettings.AudioProcessingSettings.ReplayGainActive = False
                                                        Case PlaylistSetting.Track
                                                            AppSettings.AudioProcessingSettings.ReplayGainActive = True
                                                            AppSettings.AudioProcessingSettings.ReplayGainType = SourceKind.Track
                                                        Case PlaylistSetting.Album
                                                            AppSettings.AudioProcessingSettings.ReplayGainActive = True
                                                            AppSettings.AudioProcessingSettings.ReplayGainType = SourceKind.Album
                                                        Case PlaylistSetting.Smart
                                                            AppSettings.AudioProcessingSettings.ReplayGainActive = True
                                                            AppSettings.AudioProcessingSettings.ReplayGainType = SourceKind.All
                                                    End Select
                                                    PlaybackService.ajjj()
                                                    Return True
                                                End Function)
                _pendingAction.dyy = New StringBoolsTpToInt(AddressOf AddTrackToQueue)
                _pendingAction.dyz = New StringIntBoolTest(AddressOf ApplyTrackAction)
                _pendingAction.dzg = New RefArraysStringTest(AddressOf GetQueueItems)
                _pendingAction.dzh = New StringTestAlt(AddressOf TryActivateQueueItem)
                _pendingAction.dup = New StringSupplierI(AddressOf GetNowPlayingTitle)
                _pendingAction.duq = New IntSupplier(AddressOf GetNowPlayingLength)
                _pendingAction.dur = New IntToStringD(AddressOf GetNowPlayingTag)
                _pendingAction.dus = New IntToStringAlt(AddressOf GetNowPlayingTag)
                _pendingAction.dyt = New IntArrayRefListTest(AddressOf GetNowPlayingTags)
                _pendingAction.dut = New StringSupplierB(AddressOf GetNowPlayingLyrics)
                ' Returns the last stored error text, or an empty string when none is stored, so
                ' the plugin never receives Nothing from this callback.
                _pendingAction.dwt = New StringSupplierB(Function() If(_lastError, ""))
                _pendingAction.duu = New StringSupplierD(AddressOf GetArtworkBase64)
                _pendingAction.dxv = New StringSupplierD(AddressOf FetchArtworkString)
                _pendingAction.dwr = New StringSupplierD(AddressOf GetCurrentArtworkBase64)
                _pendingAction.dxw = New StringSupplierD(Function() CStr(_artworkUri))
                _pendingAction.dwq = New IntToStringB(AddressOf GetArtistTagValue)
                _pendingAction.dya = New BoolRefListTest(AddressOf GetArtistNames)
                _pendingAction.dyj = New BoolSupplierI(AddressOf HasMetaEntries)
                _pendingAction.dyk = New BoolRefListTest(AddressOf GetMetaEntries)
                ' Returns the value GetCachedValue holds for the playing file's primary artist
                ' key. The result is Nothing when nothing is playing or the playing file has no
                ' Artist tag.
                _pendingAction.dxx = New StringSupplierJ(Function()
                                                             Dim value As String
                                                             Dim playingFile As MediaFile = PlaybackService.ajhh()
                                                             If playingFile IsNot Nothing AndAlso playingFile.HasTagValue(MusicBee.Media.TagCode.Artist) Then
                                                                 value = GetCachedValue(playingFile.GetPrimaryArtistKey())
                                                             Else
                                                                 value = Nothing
                                                             End If
                                                             Return value
                                                         End Function)
                ' Fills the plugin's sample buffer. When the player is not in the Playing state,
                ' the buffer is zeroed and its full length is reported. A buffer of exactly 4096
                ' samples is filled by ajlz, and any other length by ajly. For example, a
                ' 1024-sample buffer during playback goes through ajly, and its result is returned
                ' unchanged.
                _pendingAction.dvy = New FloatArrayToInt(Function(samples As Single())
                                                             Dim sampleCount As Integer
                                                             If PlaybackService.ajde <> PlayState.Playing Then
                                                                 Array.Clear(samples, 0, samples.Length)
                                                                 sampleCount = samples.Length
                                                             ElseIf samples.Length <> 4096 Then
                                                                 sampleCount = PlaybackService.ajly(samples)
                                                             Else
                                                                 sampleCount = PlaybackService.ajlz(samples)
                                                             End If
                                                             Return sampleCount
                                                         End Function)
                _pendingAction.dvz = New FloatArrayTest(AddressOf GetAudioSamples)
                ' Passes two buffers for the playing file to PlaybackService.ajlr, each wrapped as
                ' the single element of a jagged array. The result is False when nothing is
                ' playing.
                _pendingAction.dzq = New ba(Function(firstBuffer As Single(), secondBuffer As Single())
                                                Dim succeeded As Boolean
                                                Dim playingFile As MediaFile = PlaybackService.ajhh()
                                                If playingFile Is Nothing Then
                                                    succeeded = False
                                                Else
                                                    succeeded = PlaybackService.ajlr(playingFile, New Single()() {firstBuffer}, New Single()() {secondBuffer})
                                                End If
                                                Return succeeded
                                            End Function)
                _pendingAction.dzv = New FloatArrayBoolAction(AddressOf FillAudioBuffer)
                _pendingAction.duv = New BoolSupplierL(AddressOf TryShowMainWindow)
                _pendingAction.dvu = New ga(AddressOf GetLibraryCount)
                ' Integer.MaxValue is a sentinel that returns the queue count. Any other value is
                ' treated as a queue position and translated with GetOrderIndex.
                _pendingAction.dwp = New IntToIntFunc(Function(queueIndex As Integer)
                                                          Dim orderIndex As Integer
                                                          If queueIndex = Integer.MaxValue Then
                                                              orderIndex = NowPlayingQueue.GetQueueCount()
                                                          Else
                                                              orderIndex = NowPlayingQueue.GetOrderIndex(queueIndex)
                                                          End If
                                                          Return orderIndex
                                                      End Function)
                _pendingAction.dvv = New IntToString(AddressOf GetTrackTitle)
                _pendingAction.dvw = New IntIntToStringC(AddressOf GetTrackTag)
                _pendingAction.dvx = New IntIntToStringB(AddressOf GetTrackTag)
                _pendingAction.dyu = New IntArrayRefTest(AddressOf GetTrackTags)
                _pendingAction.duw = New bp(AddressOf TrySetLibraryQuery)
                _pendingAction.dux = New StringSupplierAlt(AddressOf GetNextQueryResult)
                _pendingAction.dvn = New StringSupplierE(AddressOf GetAllQueryResults)
                _pendingAction.dyf = New StringRefArrayTest(AddressOf RunLibraryQuery)
                _pendingAction.dwe = New BoolSupplierE(AddressOf HasPlaylists)
                _pendingAction.dwf = New BoolSupplierD(AddressOf HasQueue)
                _pendingAction.duy = New StringTestB(AddressOf TryPlayFile)
                _pendingAction.duz = New StringTestB(AddressOf TryEnqueueFile)
                _pendingAction.dxe = New bw(AddressOf TryEnqueueFiles)
                _pendingAction.dva = New StringTestB(AddressOf TryQueueFileNext)
                _pendingAction.dxf = New bw(AddressOf TryQueueFilesNext)
                _pendingAction.dvb = New BoolSupplierL(AddressOf TryPlayAllShuffled)
                _pendingAction.dxh = New IntTestB(AddressOf TrySetRating)
                _pendingAction.dxs = New IntArrayIntTest(AddressOf TrySetRatings)
                _pendingAction.dvc = New BoolSupplierB(AddressOf TryLoadPlaylistNames)
                _pendingAction.dvd = New StringSupplierH(AddressOf GetNextPlaylistName)
                _pendingAction.dwy = New StringToStringAlt(AddressOf GetFileDirectory)
                _pendingAction.dve = New bh(AddressOf dkx)
                _pendingAction.dxy = New StringPairTestAlt(AddressOf dky)
                _pendingAction.dvf = New bp(AddressOf dkz)
                _pendingAction.dvg = New StringSupplierAlt(AddressOf dlc)
                _pendingAction.dvo = New StringSupplierE(AddressOf dle)
                _pendingAction.dyg = New StringRefArrayTest(AddressOf dla)
                ' Creates a playlist file from a list of track paths. Each path is resolved
                ' through TrackLibrary. The file itself is created inside InvokeOnUi, and
                ' createdPath is read right after that call returns. The created path is returned
                ' only when it is non-empty and the file check reports it present. Any failure,
                ' including an exception while resolving tracks, returns Nothing.
                _pendingAction.dwz = New StringPairArrayToString(Function(folderName As String, playlistName As String, files As String())
                                                                     Dim createdPath As FilePath2 = Nothing
                                                                     Dim tracks As List(Of MediaFile)
                                                                     Try
                                                                         tracks = New List(Of MediaFile)
                                                                         For Each trackPath As String In files
                                                                             tracks.Add(TrackLibrary.GetTrack(CType(trackPath, FilePath2)))
                                                                         Next
                                                                         Program.InvokeOnUi(New MethodInvoker(Sub() createdPath = CreatePlaylistFile(folderName, playlistName, tracks)))
                                                                         If Not createdPath.IsEmpty() AndAlso FileServices.FileServices.FileService.ypv(createdPath) Then
                                                                             Return createdPath.ToString()
                                                                         End If
                                                                     Catch ex As Exception
                                                                     End Try
                                                                     Return Nothing
                                                                 End Function)
                _pendingAction.dyq = New StringTestC(AddressOf dlg)
                _pendingAction.dxa = New StringArrayTestB(AddressOf dli)
                _pendingAction.dyb = New StringArrayTest(AddressOf dlj)
                _pendingAction.dxi = New StringIntTest(AddressOf dlk)
                ' Moves playlist entries to a new position and saves the playlist. toIndex must
                ' lie within 0 to count-1, and every source index must too. For example, with five
                ' tracks a toIndex of 5 or a source index of -1 makes the call return False
                ' without saving. After saving, dlh runs through InvokeOnUi. Exceptions and a
                ' playlist that hzi cannot find both give False.
                _pendingAction.dyh = New StringIntArrayTest(Function(playlistPath As String, fromIndices As Integer(), toIndex As Integer)
                                                                Try
                                                                    Dim playlist As PlaylistFile = AppState.AppHost.hzi(CType(playlistPath, FilePath2))
                                                                    If playlist IsNot Nothing Then
                                                                        Dim playlistTracks As List(Of MediaFile) = playlist.GetTracks3(TriState.UseDefault)
                                                                        If toIndex >= 0 AndAlso toIndex < playlistTracks.Count Then
                                                                            For fromIndex As Integer = 0 To fromIndices.Length - 1
                                                                                If fromIndices(fromIndex) < 0 OrElse fromIndices(fromIndex) >= playlistTracks.Count Then
                                                                                    Return False
                                                                                End If
                                                                            Next
                                                                            Dim newIndex As Integer = -1
                                                                            ' newIndex is passed by reference to
                                                                            ' MoveTracksToIndex, and this callback does not read
                                                                            ' it afterwards.
                                                                            playlist.Save(PlaylistCommands.MoveTracksToIndex(playlistTracks, fromIndices, toIndex, newIndex))
                                                                            Program.InvokeOnUi(New MethodInvoker(AddressOf dlh))
                                                                            Return True
                                                                        End If
                                                                    End If
                                                                Catch ex As Exception
                                                                End Try
                                                                Return False
                                                            End Function)
                _pendingAction.dyi = New StringTest(AddressOf dlm)
                ' Returns the path of _currentChunk, which the TrackChanging handler near the end
                ' of the constructor sets. Before any track change it is Nothing.
                _pendingAction.dxo = New StringSupplierC(Function()
                                                             Dim currentPath As String
                                                             If _currentChunk Is Nothing Then
                                                                 currentPath = Nothing
                                                             Else
                                                                 currentPath = _currentChunk.Path.ToString()
                                                             End If
                                                             Return currentPath
                                                         End Function)
                _pendingAction.dxp = New be(AddressOf dlo)
                _pendingAction.dxq = New bi(AddressOf dlo)
                _pendingAction.dzl = New StringRefListTest(AddressOf TryGetEpisodeFields)
                _pendingAction.dzm = New StringRefArrayTestAlt(AddressOf TryGetEpisodeInfo)
                _pendingAction.dzn = New az(AddressOf TryGetEpisodeArt)
                _pendingAction.dzo = New StringRefTest(AddressOf TryLoadEpisodes)
                _pendingAction.dzp = New StringIntRefTest(AddressOf TryGetEpisodeDetails)
                _pendingAction.dyc = New StringToStringC(AddressOf dlp)
                _pendingAction.dyd = New bv(AddressOf dlq)
                _pendingAction.dzr = New StringToStringC(AddressOf dlr)
                _pendingAction.dzs = New bv(AddressOf dls)

                ' The assembly is loaded from the plugin path and an instance of the type named
                ' "ObvaTo.Plugin" is created, with the ignore-case flag set. If no such type can
                ' be created, an EntryPointNotFoundException carrying that name is recorded and
                ' scanning never starts.
                Dim pluginAssembly As Reflection.Assembly = Reflection.Assembly.LoadFrom(CStr(_currentTrack))
                _lockObject = pluginAssembly.CreateInstance("ObvaTo.Plugin", True)
                If _lockObject Is Nothing Then
                    _lastException = New EntryPointNotFoundException("ObvaTo.Plugin")
                    Return
                End If

                Dim initialiseMethod As Reflection.MethodInfo = Nothing
                Dim devicePropertiesMethod As Reflection.MethodInfo = Nothing
                Dim assemblyTypes As Type() = pluginAssembly.GetTypes()
                ' The scan visits every type in the assembly whose name is "Plugin" in any case,
                ' and sorts its public methods into fields by name. Each match ends with Continue
                ' For, so a method fills at most one slot. If several types match, the later
                ' type's methods overwrite earlier ones. Methods are later invoked on _lockObject,
                ' the instance created above.
                For Each candidateType As Type In assemblyTypes

                    If String.Compare(candidateType.Name, "Plugin", StringComparison.OrdinalIgnoreCase) = 0 Then

                        Dim candidateMethods As Reflection.MethodInfo() = candidateType.GetMethods()
                        For Each method As Reflection.MethodInfo In candidateMethods

                            Dim methodName As String = method.Name
                            If String.Compare(methodName, "Initialise", StringComparison.OrdinalIgnoreCase) = 0 Then

                                initialiseMethod = method

                                ' The callback table is copied into unmanaged memory only for the
                                ' duration of the Initialise call. The Finally below frees it as
                                ' soon as Initialise returns, throws, or the loop continues. A
                                ' plugin therefore has only that call to read from the pointer it
                                ' is given.
                                Dim callbacksPtr As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(_pendingAction))
                                Marshal.StructureToPtr(_pendingAction, callbacksPtr, False)

                                Try

                                    ' The returned info object is read field by field through
                                    ' reflection using fixed field names. GetField returns Nothing
                                    ' for a missing name, so a plugin whose info type lacks one of
                                    ' these fields fails with a NullReferenceException, which the
                                    ' outer Catch records.
                                    Dim info As Object = initialiseMethod.Invoke(_lockObject, New Object() {callbacksPtr})
                                    Dim infoType As Type = info.GetType()
                                    _filePath = DirectCast(infoType.GetField("Name").GetValue(info), String)
                                    _displayName = DirectCast(infoType.GetField("Description").GetValue(info), String)
                                    _album = DirectCast(infoType.GetField("Author").GetValue(info), String)
                                    _genre = DirectCast(infoType.GetField("TargetApplication").GetValue(info), String)
                                    ' The Type field is read as an Integer and then converted to
                                    ' SourceInfo. _sourceInfo is needed after the scan to decide
                                    ' whether GetDeviceProperties is bound.
                                    _sourceInfo = CType(DirectCast(infoType.GetField("Type").GetValue(info), Integer), SourceInfo)
                                    Dim versionMajor As Short = DirectCast(infoType.GetField("VersionMajor").GetValue(info), Short)
                                    Dim versionMinor As Short = DirectCast(infoType.GetField("VersionMinor").GetValue(info), Short)
                                    Dim revision As Short = DirectCast(infoType.GetField("Revision").GetValue(info), Short)
                                    ' The version string joins the three parts with dots. For
                                    ' example, 1, 4 and 7 become "1.4.7".
                                    _title = versionMajor & "." & versionMinor & "." & revision

                                    Dim minInterfaceVersion As Short = DirectCast(infoType.GetField("MinInterfaceVersion").GetValue(info), Short)
                                    Dim minApiRevision As Short = DirectCast(infoType.GetField("MinApiRevision").GetValue(info), Short)
                                    ' The plugin is rejected when either of its minimums exceeds
                                    ' the host's limit. Returning from inside the Try still runs
                                    ' the Finally, so the unmanaged table is freed on this path
                                    ' too.
                                    If minInterfaceVersion > _pendingAction.dtb OrElse minApiRevision > _pendingAction.dtc Then
                                        _lastException = New NotSupportedException
                                        Return
                                    End If

                                    ' Bits of ReceiveNotifications select notification groups. Bit
                                    ' 1 sets _isDisposed, which subscribes player and queue events
                                    ' below; bit 4 sets _isInitialized; bit 8 sets _isSeekable,
                                    ' which subscribes download events. For example, 13 (1 + 4 +
                                    ' 8) sets all three, and 2 sets none. ConfigurationPanelHeight
                                    ' is kept in _trackIndex.
                                    Dim notificationFlags As Integer = DirectCast(infoType.GetField("ReceiveNotifications").GetValue(info), Integer)
                                    _trackIndex = DirectCast(infoType.GetField("ConfigurationPanelHeight").GetValue(info), Integer)
                                    _isDisposed = (notificationFlags And 1) = 1
                                    _isInitialized = (notificationFlags And 4) = 4
                                    _isSeekable = (notificationFlags And 8) = 8
                                    Continue For

                                Finally

                                    Marshal.FreeHGlobal(callbacksPtr)

                                End Try

                            End If

                            ' From here each known entry point name is compared with the method
                            ' name and stored in its own field for later invocation. Most names
                            ' match in any case. A method that matches no name is simply skipped.
                            If String.Compare(methodName, "SaveSettings", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod01 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "Close", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod02 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "Configure", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod04 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "CreatePanel", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod05 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "ClosePanel", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod06 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "Uninstall", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod07 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "ReceiveNotification", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod03 = method
                                Continue For
                            End If

                            ' This name is matched case-sensitively, like the synchronisation and
                            ' device names further down, while most other names match in any case.
                            ' The header stored under _pathHash is _genre as it stands at this
                            ' point of the scan. It holds TargetApplication only if Initialise was
                            ' already handled; the stored header is written again after the
                            ' fallback to the plugin name further down.
                            If String.Compare(methodName, "OnDockablePanelCreated", StringComparison.Ordinal) = 0 Then
                                ' _isStreamed is set for a plugin that handles docked panels, and
                                ' the header is stored under _pathHash at once, holding lock on
                                ' the shared PluginPanelHeaders dictionary.
                                _isStreamed = True
                                SyncLock AppSettings2.PluginPanelHeaders
                                    AppSettings2.PluginPanelHeaders(_pathHash) = _genre
                                End SyncLock
                                _reflectedMethod08 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "GetMenuItems", StringComparison.Ordinal) = 0 Then
                                _reflectedMethod09 = method
                                Continue For
                            End If

                            ' When a stream entry point exists and PlaybackService.ajhi already
                            ' reports a non-zero value, SetState is called with it straight away.
                            ' SetState is then registered with ajfu for later changes, so the
                            ' plugin sees both the current state and subsequent ones.
                            If String.Compare(methodName, "InitialiseStream", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod10 = method
                                If PlaybackService.ajhi() <> 0 Then
                                    SetState(PlaybackService.ajhi())
                                End If
                                PlaybackService.ajfu(New PlaybackService.ckd(AddressOf SetState))
                                Continue For
                            End If

                            If String.Compare(methodName, "GetDspPlugins", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod11 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "GetDspPluginName", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod12 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "GetDspPluginDescription", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod13 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "GetDspPluginDll", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod14 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "StartDspPlugin", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod15 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "StopDspPlugin", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod16 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "ConfigureDspPlugin", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod17 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "AssignDspToStream", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod18 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "RemoveDspFromStream", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod19 = method
                                Continue For
                            End If

                            ' A plugin that can play video becomes PluginManager._startupPlugin.
                            ' If several plugins expose PlayVideo, the one loaded last holds the
                            ' slot.
                            If String.Compare(methodName, "PlayVideo", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod20 = method
                                PluginManager._startupPlugin = Me
                                Continue For
                            End If

                            If String.Compare(methodName, "GetViewInformation", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod21 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "ShowView", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod22 = method
                                Continue For
                            End If

                            ' A plugin exposing Navigate becomes PluginManager._fallbackPlugin. As
                            ' with PlayVideo, the one loaded last replaces any earlier one.
                            If String.Compare(methodName, "Navigate", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod23 = method
                                PluginManager._fallbackPlugin = Me
                                Continue For
                            End If

                            ' Methods named with the "CustomFunc_" prefix, in any case, are
                            ' registered as custom functions under the remainder of the name, the
                            ' prefix being eleven characters. For example, "CustomFunc_WordCount"
                            ' registers "WordCount". A plugin that registers the same name later
                            ' replaces the earlier entry, under a lock on the shared dictionary.
                            If methodName.StartsWith("CustomFunc_", StringComparison.OrdinalIgnoreCase) Then
                                Dim customFunctionName As String = methodName.Substring(11)
                                SyncLock PluginManager._pluginsByName
                                    PluginManager._pluginsByName(customFunctionName) = New ReflectedCall(customFunctionName, _lockObject, method, -1)
                                End SyncLock
                                Continue For
                            End If

                            ' Exposing GetRenderingDevices adds this host to
                            ' PluginManager._settingsPlugins. The other rendering entry points
                            ' below are stored only in fields.
                            If String.Compare(methodName, "GetRenderingDevices", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod24 = method
                                PluginManager._settingsPlugins.Add(Me)
                                Continue For
                            End If

                            If String.Compare(methodName, "RefreshRenderingDevices", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod25 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "SetActiveRenderingDevice", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod26 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "GetRenderingSettings", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod27 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "PlayToDevice", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod28 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "QueueNext", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod29 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "GetPlayPosition", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod30 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "SetPlayPosition", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod31 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "GetProviders", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod32 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "RetrieveLyrics", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod35 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "QueryReleases", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod36 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "GetReleaseInformation", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod37 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "RetrieveArtistPictures", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod33 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "RetrieveArtwork", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod34 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "CustomFunctionHelpText", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod38 = method
                                Continue For
                            End If

                            ' This entry point is kept only for Storage plugins. _sourceInfo is
                            ' set by Initialise, so the method is recorded here and bound after
                            ' the scan, once the plugin type is known.
                            If String.Compare(methodName, "GetDeviceProperties", StringComparison.Ordinal) = 0 Then
                                ' Kept in a local rather than a field, because the plugin type set
                                ' by Initialise may not be known yet at this point of the scan. It
                                ' is bound after the scan.
                                devicePropertiesMethod = method
                                Continue For
                            End If

                            If String.Compare(methodName, "GetDriveSpaceUsed", StringComparison.Ordinal) = 0 Then
                                _reflectedMethod40 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "SetSynchronisationParameters", StringComparison.Ordinal) = 0 Then
                                _reflectedMethod41 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "PrepareSynchronise", StringComparison.Ordinal) = 0 Then
                                _reflectedMethod42 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "Synchronise", StringComparison.Ordinal) = 0 Then
                                _reflectedMethod43 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "SynchroniseAbort", StringComparison.Ordinal) = 0 Then
                                _reflectedMethod44 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "Eject", StringComparison.Ordinal) = 0 Then
                                _reflectedMethod45 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "Refresh", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod46 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "IsReady", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod47 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "GetIcon", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod48 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "FolderExists", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod49 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "GetFolders", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod50 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "GetFiles", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod51 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "GetFilesEx", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod52 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "FileExists", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod53 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "GetFile", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod54 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "GetFileArtwork", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod55 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "DeleteFolder", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod56 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "DeleteFile", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod57 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "DeletePlaylist", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod58 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "GetPlaylists", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod59 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "GetPlaylistFiles", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod60 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "GetStream", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod61 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "GetError", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod62 = method
                                Continue For
                            End If

                            If String.Compare(methodName, "OnSelectedFilesChanged", StringComparison.OrdinalIgnoreCase) = 0 Then
                                _reflectedMethod63 = method
                                Continue For
                            End If

                            ' The managed method is bound as a delegate on the plugin instance,
                            ' and its unmanaged function pointer is handed to dlv along with
                            ' AppEnvironment.adjg. If dlv accepts it, _isStarted is set and
                            ' FlushPendingRange runs. Otherwise the delegate is dropped. The
                            ' delegate stays in _threadCallback so the pointer given out remains
                            ' valid. A signature mismatch throws from CreateDelegate and is
                            ' silently ignored.
                            If String.Compare(methodName, "GetPCMRawData", StringComparison.OrdinalIgnoreCase) = 0 Then
                                Try
                                    _threadCallback = [Delegate].CreateDelegate(GetType(GetPcmRawDataDelegate), _lockObject, methodName)
                                    If dlv(AppEnvironment.adjg, Marshal.GetFunctionPointerForDelegate(_threadCallback)) Then
                                        _isStarted = True
                                        FlushPendingRange()
                                    Else
                                        _threadCallback = Nothing
                                    End If
                                Catch ex As Exception
                                End Try
                                Continue For
                            End If

                            ' Bound as a WindowHandleHandler delegate on the plugin instance,
                            ' after which PlaybackService.ajkf runs. As with GetPCMRawData, any
                            ' binding error is swallowed, and the plugin loads without this
                            ' feature.
                            If String.Compare(methodName, "GetStreamInformation", StringComparison.OrdinalIgnoreCase) = 0 Then
                                Try
                                    _outputSink = DirectCast([Delegate].CreateDelegate(GetType(WindowHandleHandler), _lockObject, methodName), WindowHandleHandler)
                                    PlaybackService.ajkf()
                                Catch ex As Exception
                                End Try
                            End If

                        Next

                    End If

                Next
                ' Initialise is the one entry point a managed plugin cannot omit. Without it the
                ' load is recorded as failed, even though other methods may already have been
                ' bound and registered during the scan.
                If initialiseMethod Is Nothing Then
                    _lastException = New EntryPointNotFoundException("Initialise")
                    Return
                End If
                ' GetDeviceProperties is bound, and a new ResultKind created, only when the plugin
                ' reported itself as a Storage plugin. Other plugin types exposing the method
                ' leave _reflectedMethod39 unset.
                If devicePropertiesMethod IsNot Nothing AndAlso _sourceInfo = SourceInfo.Storage Then
                    _resultKind = New ResultKind()
                    _reflectedMethod39 = devicePropertiesMethod
                End If

            Else

                'init structures for the initialisation call
                _cueRange.dpo = 43
                ' The native table carries the same limits as the managed one, 43 and 58, and is
                ' filled before Initialise is called in the same way. Its delegate types differ,
                ' taking and returning unmanaged string pointers where the managed table uses
                ' String.
                _cueRange.dpp = 58

                ' Frees a pointer the plugin hands back. Callbacks below return strings allocated
                ' with Marshal.StringToHGlobalUni, so releasing them with FreeHGlobal matches the
                ' allocator used.
                _cueRange.dpq = New NativeHandleAction(Sub(pointer As IntPtr) Marshal.FreeHGlobal(pointer))
                _cueRange.dpr = New NativeStringAction2(AddressOf LogMessage)
                _cueRange.dru = New NativeHandleSupplierF(AddressOf AllocBuffer)
                _cueRange.drv = New VoidAction(AddressOf FlushPendingTracks)
                _cueRange.drw = New AqgAction(AddressOf HandleCommand)
                _cueRange.drx = New ToolStripItemFactory(AddressOf CreateToolStripItem)
                _cueRange.dsc = New ThreadFormAction(AddressOf RunInBackground)
                _cueRange.dsd = New NativeStringAction(AddressOf ShowError)
                _cueRange.dry = New IntToNativeHandle(AddressOf GetTagNameHandle)
                _cueRange.dps = New NativeHandleSupplierH(AddressOf GetAppDataHandle)
                _cueRange.dpt = New NativeHandleSupplierC(AddressOf GetPersistentIdHandle)
                _cueRange.dpu = New IntAqpBveFunc(AddressOf GetTagColor)
                _cueRange.dpv = New BoolSupplierC(AddressOf IsOffline)
                _cueRange.dpw = New NativeStringIntToHandleC(AddressOf GetTagHandle)
                _cueRange.dpx = New NativeStringIntToHandleAlt(AddressOf GetTagHandle)
                _cueRange.dpy = New NativeStringIntStringTest(AddressOf SetTagValue)
                _cueRange.dpz = New bn(AddressOf TryRemoveItem)
                _cueRange.dqa = New NativeStringIntToHandleB(AddressOf GetNativeValue)
                ' Field text is returned as a newly allocated UTF-16 buffer. The plugin owns it
                ' and is expected to release it through the free callback above.
                _cueRange.dqb = New NativeStringIntToHandle(Function(sourceFile As String, fieldIndex As Integer) Marshal.StringToHGlobalUni(GetFieldText(sourceFile, fieldIndex)))
                _cueRange.dqc = New NativeStringTest(AddressOf TryLoadResults)
                _cueRange.dqd = New NativeHandleSupplier(AddressOf GetNextResultPtr)
                _cueRange.drz = New NativeHandleSupplierE(AddressOf GetAllResultsPtr)
                _cueRange.dqe = New IntSupplierAlt(AddressOf GetPlaybackPosition)
                _cueRange.dqf = New IntTestAlt(AddressOf SeekTo)
                _cueRange.dqg = New BiiSupplier(AddressOf GetPlayState)
                _cueRange.dqh = New BoolSupplierJ(AddressOf RefreshLibrary)
                _cueRange.dqi = New BoolSupplierJ(AddressOf TryClearPlaylist)
                _cueRange.dqj = New BoolSupplierJ(AddressOf ToggleCrossfade)
                _cueRange.dqk = New BoolSupplierJ(AddressOf TryPlayNextTrack)
                _cueRange.dql = New BoolSupplierJ(AddressOf TryPlayPreviousTrack)
                _cueRange.dqm = New BoolSupplierJ(AddressOf TryRefreshNowPlayingList)
                _cueRange.dqn = New BoolSupplierJ(AddressOf TryResetPlayback)
                _cueRange.dqo = New FloatSupplier(AddressOf GetPlaybackSpeed)
                _cueRange.dqp = New FloatTest(AddressOf SetVolume)
                _cueRange.dqq = New BoolSupplierAlt(AddressOf IsMuted)
                _cueRange.dqr = New BoolToBoolTest(AddressOf SetMuted)
                _cueRange.dqs = New br(AddressOf IsShuffleOn)
                _cueRange.dqt = New BoolTestB(AddressOf SetShuffle)
                _cueRange.dqu = New BlySupplier(AddressOf GetRepeatMode)
                _cueRange.dqv = New BlyTest(AddressOf SetRepeatMode)
                _cueRange.dqw = New bl(AddressOf IsEqualiserEnabled)
                _cueRange.dqx = New BoolTestE(AddressOf SetEqualiserEnabled)
                _cueRange.dqy = New BoolSupplierM(AddressOf IsDspEnabled)
                _cueRange.dqz = New BoolTestC(AddressOf SetDspEnabled)
                _cueRange.dra = New bc(AddressOf IsScrobblingEnabled)
                _cueRange.drb = New BoolTest(AddressOf SetScrobblingEnabled)
                ' Returns the now playing title as an unmanaged UTF-16 buffer, which the plugin
                ' releases through the free callback.
                _cueRange.drc = New NativeHandleSupplierG(Function() Marshal.StringToHGlobalUni(GetNowPlayingTitle()))
                _cueRange.drd = New IntSupplier(AddressOf GetNowPlayingLength)
                _cueRange.dre = New IntToNativeHandleB(AddressOf GetNowPlayingTagPointer)
                _cueRange.drf = New bj(AddressOf GetNowPlayingTagPointer)
                _cueRange.drg = New NativeHandleSupplierI(AddressOf GetNowPlayingLyricsPointer)
                _cueRange.drh = New NativeHandleSupplierD(AddressOf GetArtworkPointer)
                _cueRange.dri = New BoolSupplierL(AddressOf TryShowMainWindow)
                _cueRange.drj = New NativeStringTest(AddressOf TrySetLibraryQuery)
                _cueRange.drk = New NativeHandleSupplier(Function() Marshal.StringToHGlobalUni(GetNextQueryResult()))
                _cueRange.dsa = New NativeHandleSupplierE(AddressOf GetAllQueryResultsPointer)
                _cueRange.drl = New NativeStringTestB(AddressOf TryPlayFile)
                _cueRange.drm = New NativeStringTestB(AddressOf TryEnqueueFile)
                _cueRange.drn = New NativeStringTestB(AddressOf TryQueueFileNext)
                _cueRange.dro = New BoolSupplierL(AddressOf TryPlayAllShuffled)
                _cueRange.drp = New BoolSupplierB(AddressOf TryLoadPlaylistNames)
                _cueRange.drq = New NativeHandleSupplierB(AddressOf GetPlaylistNamePointer)
                _cueRange.drr = New bf(AddressOf dkx)
                _cueRange.drs = New NativeStringTest(AddressOf dkz)
                _cueRange.drt = New NativeHandleSupplier(AddressOf dlb)
                _cueRange.dsb = New NativeHandleSupplierE(AddressOf dld)

                ' yfw loads the native library from the plugin path and returns its handle. A zero
                ' handle records a DllNotFoundException and ends the load.
                _streamHandle = FileServices.yfw(CStr(_currentTrack))
                If _streamHandle = IntPtr.Zero Then
                    _lastException = New DllNotFoundException()
                    Return
                End If

                ' Exports are looked up by name through yeu. Initialise is required, and a missing
                ' export records an EntryPointNotFoundException carrying that name.
                Dim initialisePtr As IntPtr = FileServices.yeu(_streamHandle, "Initialise")
                If initialisePtr = IntPtr.Zero Then
                    _lastException = New EntryPointNotFoundException("Initialise")
                    Return
                End If
                Dim initialiseFunction As InitialiseNative = DirectCast(Marshal.GetDelegateForFunctionPointer(initialisePtr, GetType(InitialiseNative)), InitialiseNative)

                ' Unlike the managed path, the unmanaged copy of the callback table is kept in
                ' _endHandle and is not freed in this constructor. A native plugin may therefore
                ' keep using the pointer after Initialise returns.
                _endHandle = Marshal.AllocHGlobal(Marshal.SizeOf(_cueRange))
                Marshal.StructureToPtr(_cueRange, _endHandle, False)
                ' Initialise returns a pointer to an info structure, which is copied into
                ' NativeInitResult. Its string fields are read as UTF-16. A null pointer in any of
                ' them yields Nothing, which the required-field checks further down turn into a
                ' failed load.
                Dim nativeInfo As NativeInitResult = DirectCast(Marshal.PtrToStructure(initialiseFunction.Invoke(_endHandle), GetType(NativeInitResult)), NativeInitResult)

                _sourceInfo = nativeInfo.dzx
                _filePath = Marshal.PtrToStringUni(nativeInfo.dzy)
                _displayName = Marshal.PtrToStringUni(nativeInfo.dzz)
                _title = nativeInfo.eac & "." & nativeInfo.ead & "." & nativeInfo.eae
                _album = Marshal.PtrToStringUni(nativeInfo.eaa)
                _genre = Marshal.PtrToStringUni(nativeInfo.eab)

                ' Same compatibility rule as the managed path. A plugin asking for an interface
                ' version or API revision above the host's limits is recorded as not supported.
                If nativeInfo.eaf > _cueRange.dpo OrElse nativeInfo.eag > _cueRange.dpp Then
                    _lastException = New NotSupportedException
                    Return
                End If
                ' Notification flags come from the PluginFlags enum here rather than raw bits.
                ' There is no download flag on this path, so _isSeekable keeps its initial False.
                _isDisposed = (nativeInfo.eah And PluginFlags.PlayerEvents) = PluginFlags.PlayerEvents
                _isInitialized = (nativeInfo.eah And PluginFlags.TagEvents) = PluginFlags.TagEvents
                _trackIndex = nativeInfo.eai

                'call standard functions

                'SaveSettings
                Dim saveSettingsPtr As IntPtr = FileServices.yeu(_streamHandle, "SaveSettings")
                ' The standard exports are optional. Each delegate field is assigned only when the
                ' export exists, and stays unset otherwise.
                If saveSettingsPtr <> IntPtr.Zero Then
                    _seekController = DirectCast(Marshal.GetDelegateForFunctionPointer(saveSettingsPtr, GetType(NativeVoidActionB)), NativeVoidActionB)
                End If

                'Close
                Dim closePtr As IntPtr = FileServices.yeu(_streamHandle, "Close")
                If closePtr <> IntPtr.Zero Then
                    _bufferPool = DirectCast(Marshal.GetDelegateForFunctionPointer(closePtr, GetType(BufferPool)), BufferPool)
                End If

                'Configure
                Dim configurePtr As IntPtr = FileServices.yeu(_streamHandle, "Configure")
                If configurePtr <> IntPtr.Zero Then
                    _gainControl = DirectCast(Marshal.GetDelegateForFunctionPointer(configurePtr, GetType(ConfigureNative)), ConfigureNative)
                End If

                'Uninstall
                Dim uninstallPtr As IntPtr = FileServices.yeu(_streamHandle, "Uninstall")
                If uninstallPtr <> IntPtr.Zero Then
                    _dspChain = DirectCast(Marshal.GetDelegateForFunctionPointer(uninstallPtr, GetType(DspChain)), DspChain)
                End If

                'providers
                If _sourceInfo = SourceInfo.ArtworkRetrieval OrElse _sourceInfo = SourceInfo.LyricsRetrieval Then
                    ' For artwork and lyrics plugins the GetProviders export is bound without a
                    ' zero check. A missing export makes GetDelegateForFunctionPointer throw,
                    ' which the outer Catch records as the load failure.
                    Dim providersPtr As IntPtr = FileServices.yeu(_streamHandle, "GetProviders")
                    _bitrateTracker = DirectCast(Marshal.GetDelegateForFunctionPointer(providersPtr, GetType(BitrateTracker)), BitrateTracker)
                End If

                'functions for specific plugin types
                Select Case _sourceInfo

                    ' Lyrics plugins bind RetrieveLyrics. Like GetProviders, a missing export ends
                    ' the load through the outer Catch.
                    Case SourceInfo.LyricsRetrieval

                        Dim lyricsPtr As IntPtr = FileServices.yeu(_streamHandle, "RetrieveLyrics")
                        _decoderState = DirectCast(Marshal.GetDelegateForFunctionPointer(lyricsPtr, GetType(DecoderState)), DecoderState)

                    ' Artwork plugins bind RetrieveArtwork, with the same outcome when the export
                    ' is absent.
                    Case SourceInfo.ArtworkRetrieval

                        Dim artworkPtr As IntPtr = FileServices.yeu(_streamHandle, "RetrieveArtwork")
                        _channelMap = DirectCast(Marshal.GetDelegateForFunctionPointer(artworkPtr, GetType(ChannelMap)), ChannelMap)

                    ' Every other plugin type may supply raw PCM data and stream information. Both
                    ' are optional: a zero pointer simply skips the feature.
                    Case Else

                        'GetPCMRawData
                        _dspHandle = FileServices.yeu(_streamHandle, "GetPCMRawData")
                        If _dspHandle <> IntPtr.Zero Then
                            ' The raw export pointer is offered to dlv along with
                            ' AppEnvironment.adjg. On success _isStarted is set and
                            ' FlushPendingRange runs. On refusal the stored pointer is cleared, so
                            ' nothing later treats it as active.
                            If dlv(AppEnvironment.adjg, _dspHandle) Then
                                _isStarted = True
                                FlushPendingRange()
                            Else
                                _dspHandle = IntPtr.Zero
                            End If
                        End If

                        'GetStreamInformation
                        Dim streamInfoPtr As IntPtr = FileServices.yeu(_streamHandle, "GetStreamInformation")
                        If streamInfoPtr <> IntPtr.Zero Then
                            ' Binding the stream information export is followed by
                            ' PlaybackService.ajkf, matching the managed path.
                            _stateMachine = DirectCast(Marshal.GetDelegateForFunctionPointer(streamInfoPtr, GetType(StateMachine)), StateMachine)
                            PlaybackService.ajkf()
                        End If

                End Select

            End If

            ' When the plugin gives no TargetApplication, its Name becomes the panel header. For
            ' example, an empty TargetApplication with Name "Foo" gives the header "Foo".
            If String.IsNullOrEmpty(_genre) Then
                _genre = _filePath
            End If
            ' The header is written again here for plugins with a docked panel handler. The
            ' earlier write during the managed scan may have run before Initialise filled _genre,
            ' or before the fallback above was applied.
            If _reflectedMethod08 IsNot Nothing Then
                SyncLock AppSettings2.PluginPanelHeaders
                    AppSettings2.PluginPanelHeaders(_pathHash) = _genre
                End SyncLock
            End If

            ' Name, Description and Author are all required. A null or empty value in any of them
            ' records a NullReferenceException and returns before the worker thread is started.
            If String.IsNullOrEmpty(_filePath) Then
                _lastException = New NullReferenceException()
                Return
            End If

            If String.IsNullOrEmpty(_displayName) Then
                _lastException = New NullReferenceException()
                Return
            End If

            If String.IsNullOrEmpty(_album) Then
                _lastException = New NullReferenceException()
                Return
            End If

            ' The worker is a background thread, so it does not keep the process alive at exit,
            ' and it runs at the lowest priority so event processing yields to playback and UI
            ' work.
            _workerThread.IsBackground = True
            _workerThread.Priority = ThreadPriority.Lowest
            _workerThread.Start()

            If _isLooping Then

                ' A managed plugin without ReceiveNotification is recorded as failed. This check
                ' runs after the worker thread has already been started.
                If _reflectedMethod03 Is Nothing Then
                    _lastException = New EntryPointNotFoundException("ReceiveNotification")
                    Return
                End If

            Else

                ' A native plugin must export ReceiveNotification. Its function pointer is bound
                ' to _retryPolicy, and a missing export records an EntryPointNotFoundException.
                Dim receiveNotificationPtr As IntPtr = FileServices.yeu(_streamHandle, "ReceiveNotification")
                If receiveNotificationPtr = IntPtr.Zero Then
                    _lastException = New EntryPointNotFoundException("ReceiveNotification")
                    Return
                End If
                _retryPolicy = DirectCast(Marshal.GetDelegateForFunctionPointer(receiveNotificationPtr, GetType(NativeStringBhrAction)), NativeStringBhrAction)

            End If

            'receive notifications via event
            If _isDisposed Then

                ' Player and queue events are subscribed only when the plugin asked for player
                ' events, through bit 1 on the managed path or PlayerEvents on the native path.
                ' Each handler forwards its event to the plugin.
                PlaybackService.ajha(New PlaybackService.cka(AddressOf RaiseTempoChanged))
                PlaybackService.ajfw(New PlaybackService.cjv(Sub(changingTrack As MediaFile)
                                                                 ' The changing track is stored before the event is
                                                                 ' sent, so a plugin that asks for the current file
                                                                 ' path while handling TrackChanging gets this
                                                                 ' track's path.
                                                                 _currentChunk = changingTrack
                                                                 SendEvent(FileEvent.TrackChanging, changingTrack.Path.ToString(), False)
                                                             End Sub))
                NowPlayingQueue.afbu(New NowPlayingQueue.TrackSelectedHandler(AddressOf RaiseTrackChanged))
                NowPlayingQueue.afck(New NowPlayingQueue.ScrobbledHandler(AddressOf RaiseTrackChanging))
                NowPlayingQueue.afcm(New NowPlayingQueue.TrackPlayedHandler(AddressOf RaiseTrackChanged))
                NowPlayingQueue.afby(New NowPlayingQueue.PlayStateHandler(AddressOf RaisePlayStateChanged))
                NowPlayingQueue.AutoDj.AddAutoDjStarted(New NowPlayingQueue.AutoDj.AutoDjStartedHandler(AddressOf RaiseAutoDjStarted))
                NowPlayingQueue.AutoDj.AddAutoDjStopped(New NowPlayingQueue.AutoDj.AutoDjStoppedHandler(AddressOf RaiseAutoDjStopped))
                PlaybackService.ajgq(New PlaybackService.cjl(AddressOf RaiseVolumeMuteChanged))
                PlaybackService.ajgs(New PlaybackService.ckf(AddressOf RaiseVolumeLevelChanged))
                NowPlayingQueue.afcc(New NowPlayingQueue.ProgressHandler(AddressOf RaiseNowPlayingListChanged))
                ' Both the list-changed and the queue-changed notifications from NowPlayingQueue
                ' go to the same handler, so the plugin cannot tell which of the two raised the
                ' event.
                NowPlayingQueue.afcg(New NowPlayingQueue.ListChangedHandler(AddressOf RaisePlayingTracksQueueChanged))
                NowPlayingQueue.afce(New NowPlayingQueue.QueueChangedHandler(AddressOf RaisePlayingTracksQueueChanged))
                NowPlayingQueue.afci(New NowPlayingQueue.QueueEndHandler(AddressOf RaiseNowPlayingListEnded))

            End If

            ' Download state changes are forwarded only when the managed plugin set bit 8 of its
            ' notification flags.
            If _isSeekable Then
                DownloadManager.AddStateChangedHandler(New DownloadManager.DownloadStateHandler(AddressOf RaiseDownloadCompleted))
            End If

        Catch ex As Exception

            ' Any exception escaping the load is kept for the caller and written to the error log.
            ' Handlers, registrations and bindings made before the failure are not undone here.
            _lastException = ex
            ErrorLog.WriteExceptionToLog(ex)

        End Try

    End Sub

End Class
