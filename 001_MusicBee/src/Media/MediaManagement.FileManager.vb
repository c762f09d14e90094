' Keeps the library's media files in memory, stores them in a binary cache file, and queues tag
' saves for a background thread. FileSaveManager shares two pending lists under one lock. Entries
' in list 1 wait until the player's stream closes, and list 0 is worked by a save thread that is
' started whenever none is alive. FileCacheManager owns a case-insensitive url-to-MediaFile
' dictionary. ReadCache rebuilds that dictionary record by record and hands tags, artwork and
' cue-sheet counters to ReadFileTags; RewriteCache takes a snapshot and writes each record through
' Write and WriteFileTags in the same byte order. In portable mode, paths on the music drive are
' stored without the drive prefix and get it back when read.
Imports System.Threading
Imports MusicBee.Settings

Namespace Media
Partial Class FileManager


    Partial Private Class FileSaveManager

#Region "Private Fields - static"

#End Region

#Region "Nested Types"


#End Region

#Region "Private Methods - static"

#Region "Event Handlers"

        ''' <summary>
        ''' Runs when the player's stream closes. It moves the saves held in list 1 ahead of those
        ''' in list 0, keeping their order, and makes sure a save thread is running; once shutdown
        ''' has begun it does nothing.
        ''' </summary>
        Private Shared Sub MediaPlayManager_StreamClosed()

            If MusicBeeApplication.State >= ApplicationState.ShuttingDown Then Return

            SyncLock pendingUnsavedFiles
                ' An empty held list means nothing is released and no thread is started.
                If pendingUnsavedFiles(1).Count <= 0 Then Return
                ' Inserting at index 0 puts the released files before the ones already queued, so
                ' they are saved first.
                pendingUnsavedFiles(0).InsertRange(0, pendingUnsavedFiles(1))
                pendingUnsavedFiles(1).Clear()
                ' A new thread is created only when none exists or the last one has ended;
                ' IsBackground keeps it from holding the process open.
                If fileSaveThread Is Nothing OrElse Not fileSaveThread.IsAlive Then
                    fileSaveThread = New Thread(AddressOf SaveFilesInBackground) With {.IsBackground = True}
                    fileSaveThread.Start()
                End If
            End SyncLock
        End Sub

#End Region

#End Region

#Region "Internal Methods by Other Part(s) of FileManager - static"

        ''' <summary>
        ''' Lets a caller change a file that is still queued. The handler runs while holding the
        ''' lock that StreamClosed and WaitForFileSave also take, so it blocks them until it
        ''' returns; if the url is not queued, the handler is not called.
        ''' </summary>
        Public Shared Sub UpdatePendingFileSave(ByVal url As Url, _
                                                ByVal handler As UpdatePendingFileSaveDelegate)

            Dim info As FileSaveInformation

            SyncLock pendingUnsavedFiles
                If TryGetPendingUnsavedInfo(url, info) Then handler(info.File)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Blocks until the url is neither queued in either list nor being saved, polling every 33
        ''' ms. A queued entry is moved to the front so it is saved next. The save thread itself (a
        ''' saved file that auto-organise moves) returns at once: it would wait for its own save.
        ''' </summary>
        Public Shared Sub WaitForFileSave(ByVal url As Url)
            If Thread.CurrentThread Is fileSaveThread Then Return

            Do
                Dim isInCurrentInfo As Boolean
                Dim isStatusFlag As Boolean
                Dim isSaving As Boolean

                SyncLock pendingUnsavedFiles
                    ' While the url matches the one being saved, the lists are left alone and the
                    ' loop only sleeps and checks again.
                    isSaving = (url = currentFileSaveUrl)
                    If Not isSaving Then
                        isStatusFlag = False
                        isInCurrentInfo = False

                        For listIndex As Integer = 0 To 1
                            Dim records As List(Of FileSaveInformation) = pendingUnsavedFiles(listIndex)

                            ' Each list is scanned from the end, and only the first match found in
                            ' it is handled.
                            For i As Integer = records.Count - 1 To 0 Step -1
                                If records(i).File.Url <> url Then Continue For

                                isInCurrentInfo = True

                                Dim moveToStart As Boolean = False
                                ' A match in list 1 is moved into list 0, and playback is stopped
                                ' below so the save can proceed. A match at index 0 of list 0 is
                                ' already next and stays put; a match at any other index is moved
                                ' to the front.
                                If listIndex = 1 Then
                                    isStatusFlag = True
                                    moveToStart = True
                                ElseIf i > 0 Then
                                    moveToStart = True
                                End If

                                If Not moveToStart Then Exit For

                                Dim unsavedInfo As FileSaveInformation = records(i)
                                records.RemoveAt(i)
                                pendingUnsavedFiles(0).Insert(0, unsavedInfo)
                                Exit For
                            Next
                        Next

                        ' The url is in neither list and is not being saved, so the wait is over.
                        If Not isInCurrentInfo Then Exit Do
                    End If
                End SyncLock

                ' Stopping the player and starting the thread happen after the first lock is
                ' released. The thread check repeats on every pass in case the thread ended before
                ' it picked up the moved entry.
                If Not isSaving Then
                    If isStatusFlag Then Player.StopNow(False)

                    SyncLock pendingUnsavedFiles
                        If fileSaveThread Is Nothing OrElse Not fileSaveThread.IsAlive Then
                            fileSaveThread = New Thread(AddressOf SaveFilesInBackground) With {.IsBackground = True}
                            fileSaveThread.Start()
                        End If
                    End SyncLock
                End If

                ' Sleeping outside the lock lets the save thread take it; the url is checked again
                ' every 33 ms until its save has finished.
                Thread.Sleep(33)
            Loop
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Holds the in-memory file cache and its binary format. Subclasses can override how paths are
    ''' mapped and can react after a rewrite through OnCacheSaved.
    ''' </summary>
    Public Class FileCacheManager

        ''' <summary>
        ''' Record type byte that starts each cache record. The values are stored on disk, so
        ''' changing them breaks reading existing files: 1 ends the record stream, and 10 or above
        ''' is rejected by ReadCache.
        ''' </summary>
        Protected Enum RecordState As Byte
            EndOfFile = 1
            ActiveInMusic = 2
            ActiveInbox = 4
            ActivePodcast = 6
            ActiveAudioBook = 7
            ActiveExternal = 3
            ActiveVideo = 5
            ArtistMapping = 8
            InvalidValue = 10
        End Enum

#Region "Public Fields - static"

        ''' <summary>Quick check for writeable tag values.</summary>
        Private Shared ReadOnly isWriteable As Boolean()

        ''' <summary>
        ''' Keys are compared ordinally and ignoring case, so urls that differ only in letter case
        ''' share one entry.
        ''' </summary>
        Public ReadOnly Cache As Dictionary(Of Url, MediaFile)

#End Region

#Region "Protected Fields - instance"

        ''' <summary>
        ''' Set by SetDirty and by backup recovery, and cleared by ReadCache and at the start of
        ''' RewriteCache.
        ''' </summary>
        Protected cacheIsDirty As Boolean = False

        ''' <summary>
        ''' When True, GetAbsolutePath maps paths stored under the original library location to the
        ''' current one through the two resolvers below, so both resolvers must be set.
        ''' </summary>
        Protected applyRelativeUrl As Boolean = False
        ''' <summary>
        ''' Prefix added to stored paths that begin with a single backslash; in portable mode
        ''' GetRelativePath removes it again.
        ''' </summary>
        Protected musicDriveRootPath As String = ""
        Protected urlFromResolver As RelativeUrlResolver = Nothing
        Protected urlToResolver As RelativeUrlResolver = Nothing

        ''' <summary>
        ''' While True, artwork entries are read and written without picture bytes, and the pictures
        ''' lists are not touched.
        ''' </summary>
        Protected metadataOnly As Boolean = True
        Protected updatesSupported As Boolean = True

        ''' <summary>
        ''' UTC ticks of the latest SetDirty call that asked for a flush; it stays Long.MaxValue
        ''' until such a call.
        ''' </summary>
        Protected flushDatabaseStartTicks As Long = Long.MaxValue

        ''' <summary>Locks access to <see cref="Cache"/> between foreground and background.</summary>
        Protected ReadOnly cacheLock As New Object

#End Region

#Region "Private Fields - instance"

        ''' <summary>
        ''' Reused buffer for one file's remaining tags. ReadFileTags clears it before and after
        ''' each file, so one instance must not read two files at the same time.
        ''' </summary>
        Private ReadOnly tagList As New List(Of TagCodeValuePair)(32)

#End Region

#Region "Public Constructors"

        ''' <summary>
        ''' Builds the writeable-code table once for the type. Codes 0 to 181 start as writeable,
        ''' the listed codes are then turned off, and codes 182 to 255 stay False from the array
        ''' default.
        ''' </summary>
        Shared Sub New()

            ReDim isWriteable(256 - 1)

            Dim i As Integer
            For i = 0 To 181
                isWriteable(i) = True
            Next

            Dim unwrittenCodes As Integer() = New Integer() { _
                0, 1, 20, 21, 22, 23, 24, 6, 4, 108, 117, 126, 115, 107, _
                40, 39, 79, 78, 95, 94, 109, 110, 111, 112, 113, 122, 123, 124, _
                125, 135, 136, 137, 138, 139, 140, 141, 149, 150, 151, 152, _
                153, 154, 155, 156, 157, 60, 25, 114, 103, 105, 100, 106, 35, _
                143, 144, 145, 146, 147, 148, 38, 90, 159, 160, 161, 162, 178, 180}
            For i = 0 To unwrittenCodes.Length - 1
                isWriteable(unwrittenCodes(i)) = False
            Next

        End Sub

        Public Sub New(Byval cacheSize As Integer)

            ' cacheSize only sets the dictionary's initial capacity; the dictionary still grows
            ' past it.
            Me.Cache = New Dictionary(Of Url, MediaFile)(cacheSize, UrlComparer.OrdinalIgnoreCase)
        End Sub

#End Region

        Public ReadOnly Property IsDirty As Boolean
            Get
                Return Me.cacheIsDirty
            End Get
        End Property

#Region "Public Methods - instance"

        ''' <summary>
        ''' Marks the cache as needing a rewrite. With flush True it also stamps the current UTC
        ''' time, while False leaves the previous stamp in place.
        ''' </summary>
        Public Sub SetDirty(Optional Byval flush As Boolean = True)
            Me.cacheIsDirty = True
            If Not flush Then Exit Sub
            Me.flushDatabaseStartTicks = DateTime.UtcNow.Ticks
        End Sub

#End Region

#Region "Protected Methods - instance"

        ''' <summary>
        ''' Turns a stored path into a Url, and an empty path gives Url.Empty. A path that starts
        ''' with one backslash gets the drive prefix, e.g. root "D:" with "\Music\a.mp3" gives
        ''' "D:\Music\a.mp3"; a "\\" network path is left as it is. With relative mapping on, the
        ''' path is made relative to the original location and resolved under the new one; if that
        ''' fails, the unmapped path is used.
        ''' </summary>
        Protected Overridable Function GetAbsolutePath(ByVal location As String) As Url

            If String.IsNullOrEmpty(location) Then Return Url.Empty

            If location(0) = "\"c AndAlso Not location.StartsWith("\\", StringComparison.Ordinal) Then
                location = Me.musicDriveRootPath & location
            End If

            If Not Me.applyRelativeUrl Then Return New Url(location)

            Dim resolvedUrl As Url
            If urlToResolver.TryGetAbsolutePath(urlFromResolver.GetRelativePath(location), resolvedUrl) Then
                Return resolvedUrl
            Else
                Return New Url(location)
            End If
        End Function

        ''' <summary>
        ''' Reverses the prefix step of GetAbsolutePath, but only in portable mode: "D:\Music\a.mp3"
        ''' with root "D:" is stored as "\Music\a.mp3". Outside portable mode, or for a path on
        ''' another drive, the full location is stored.
        ''' </summary>
        Protected Overridable Function GetRelativePath(ByVal url As Url) As String

            If url.IsEmpty Then Return ""

            If Not EnvironmentSettings.PortableMode OrElse
               Not url.Location.StartsWith(Me.musicDriveRootPath, StringComparison.OrdinalIgnoreCase) Then Return url.Location

            Return url.Location.Substring(Me.musicDriveRootPath.Length)
        End Function

#End Region

#Region "Cache File Format"

        ''' <summary>
        ''' Replaces the whole dictionary with the contents of the stream, reading records until the
        ''' EndOfFile type byte. A wrong version, record type or status, or an empty path, throws
        ''' InvalidDataException and leaves the dictionary partly filled. A stream that ends before
        ''' the marker makes the reader's end-of-stream exception propagate.
        ''' </summary>
        Public Sub ReadCache(Byval stream As IO.FileStream)

            Me.cacheIsDirty = False
            Me.Cache.Clear()

            Using reader As New IO.BinaryReader(stream, Text.Encoding.UTF8)
                'file format version
                If reader.ReadByte() <> 1 Then Throw New IO.InvalidDataException

                'reserved bytes
                reader.ReadByte()
                reader.ReadByte()
                reader.ReadByte()

                Do
                    Dim type As RecordState = CType(reader.ReadByte(), RecordState)
                    If type = RecordState.EndOfFile Then Exit Do
                    ' Type values below 10 that are not category codes, such as 3 or 8, pass this
                    ' check and become MediaCategory.None below.
                    If type >= RecordState.InvalidValue Then Throw New IO.InvalidDataException

                    Dim status As MediaFileStatus = CType(reader.ReadByte(), MediaFileStatus)
                    If status > MediaFileStatus.InvalidValue Then Throw New IO.InvalidDataException

                    Dim rating As Integer = reader.ReadByte()
                    If rating = 255 Then rating = -1 'not rated

                    Dim playCount As UInt16 = reader.ReadUInt16()
                    Dim dateLastPlayed As Date = Date.FromBinary(reader.ReadInt64())
                    Dim skipCount As UInt16 = reader.ReadUInt16()
                    Dim urlString As String = reader.ReadString()
                    If String.IsNullOrEmpty(urlString) Then Throw New IO.InvalidDataException
                    Dim file As New MediaFile
                    Dim fileUrl As Url = GetAbsolutePath(urlString)
                    file.Url = fileUrl
                    ' A later record with the same url, ignoring case, replaces the earlier one.
                    Me.Cache(fileUrl) = file

                    Select Case type
                        Case RecordState.ActiveInMusic : file.Category = MediaCategory.Music
                        Case RecordState.ActiveInbox : file.Category = MediaCategory.Inbox
                        Case RecordState.ActivePodcast : file.Category = MediaCategory.Podcast
                        Case RecordState.ActiveAudioBook : file.Category = MediaCategory.AudioBook
                        Case RecordState.ActiveVideo : file.Category = MediaCategory.Video
                        Case Else : file.Category = MediaCategory.None
                    End Select

                    file.Status = status
                    file.Rating = rating
                    file.PlayCount = playCount
                    file.DateLastPlayed = dateLastPlayed
                    file.SkipCount = skipCount
                    file.FileSize = reader.ReadInt32()
                    file.SampleRate = reader.ReadInt32()
                    file.Channels = CType(reader.ReadByte(), ChannelMode)
                    Dim rateType As BitrateType = CType(reader.ReadByte(), BitrateType)
                    file.Bitrate = New Bitrate(rateType, reader.ReadInt16())

                    file.Duration = CType(reader.ReadInt32(), Duration)
                    ' Write stores Radio as ActiveInMusic, so a music record with a duration of -1
                    ' ms is read back as Radio.
                    If type = RecordState.ActiveInMusic AndAlso file.Duration.MilliSeconds = -1 Then file.Category = MediaCategory.Radio

                    file.DateAdded = Date.FromBinary(reader.ReadInt64())
                    file.DateModified = Date.FromBinary(reader.ReadInt64())

                    ' The tag section has no length prefix, so ReadFileTags must consume exactly
                    ' what WriteFileTags wrote, or every later record is misread.
                    ReadFileTags(reader, file, Nothing)
                Loop
            End Using
        End Sub

        ''' <summary>
        ''' Reads one file's variable part in three sections. First come artwork entries up to byte
        ''' 255, or byte 254, which gives the file a fresh ArtworkCollection for its url and ends
        ''' the section. Next is the tag format byte, then code and string pairs up to 0 or 255. A
        ''' 255 is followed by a block of per-track cue-sheet counters.
        ''' </summary>
        Public Sub ReadFileTags(Byval reader As IO.BinaryReader, _
                                Byval file As MediaFile, _
                                Optional Byval pictures As List(Of Picture) = Nothing)

            Dim code As TagCode
            Do
                ' Any byte other than the two markers is the category of an artwork entry.
                Dim categoryCode As Byte = reader.ReadByte()
                Select Case categoryCode
                    Case 255 : Exit Do
                    Case 254 : file.Artwork = New ArtworkCollection(file.Url) : Exit Do
                    Case Else
                        Dim comments As String = reader.ReadString()
                        Dim locations As PictureLocations = CType(reader.ReadByte(), PictureLocations)
                        Dim pictureUrl As Url = GetAbsolutePath(reader.ReadString())
                        Dim info As New PictureInformation(CType(categoryCode, PictureCategory), comments, locations, pictureUrl, Nothing)

                        ' The pictures list must be supplied whenever metadataOnly is False.
                        If Not Me.metadataOnly Then
                            Dim dataLength As Integer = reader.ReadInt32()
                            ' A length of 0 or less adds a Picture with no data, so pictures stays
                            ' aligned with the artwork list.
                            If dataLength > 0 Then
                                pictures.Add(New Picture(info, New BufferedData(reader.ReadBytes(dataLength))))
                            Else
                                pictures.Add(New Picture(info, New BufferedData(CType(Nothing, Byte()))))
                            End If
                        End If
                        file.Artwork.Add(info)
                End Select
            Loop

            file.TagVersion = CType(reader.ReadByte(), TagFormat)

            Dim gainInfo As New GainCollection
            Dim containsOrigin As Boolean = False

            Me.tagList.Clear()
            Do
                code = CType(reader.ReadByte(), TagCode)

                Select Case code
                    ' code keeps this terminating byte after the loop: 0 means the record ends
                    ' here, and 255 means cue-sheet counters follow.
                    Case TagCode.None, CType(255, TagCode) : Exit Do
                    Case TagCode.Title, TagCode.Artist, TagCode.AlbumArtist, TagCode.Album, _
                         TagCode.Year, TagCode.Genre : file(code) = reader.ReadString()
                    ' Gains are stored as text in thousandths of a dB, e.g. "-6500" is read as
                    ' -6.5; text that does not parse is skipped.
                    Case TagCode.ReplayGainTrack : Dim value As Integer
                        If Integer.TryParse(reader.ReadString(), value) Then _
                            gainInfo.Add(GainType.Track, New GainInformation(value / 1000, 0))
                    Case TagCode.ReplayGainAlbum : Dim value As Integer
                        If Integer.TryParse(reader.ReadString(), value) Then _
                            gainInfo.Add(GainType.Album, New GainInformation(value / 1000, 0))
                    ' The value is read only to keep the stream aligned, then discarded.
                    Case TagCode.GenreCategory : reader.ReadString()
                    Case TagCode.FileEncodingQuality : Dim value As Integer
                        If Integer.TryParse(reader.ReadString(), value) Then file.EncodingQuality = value
                    Case TagCode.Origin
                        ' Origin is always kept as a tag; containsOrigin is raised only when
                        ' metadataOnly is True, and it triggers the .asx step below.
                        If Me.metadataOnly Then containsOrigin = True
                        Me.tagList.Add(New TagCodeValuePair(code, reader.ReadString()))
                    Case Else : Me.tagList.Add(New TagCodeValuePair(code, reader.ReadString()))
                End Select
            Loop
            ' SetGain is called even when no gain was read, with an empty collection.
            file.SetGain(gainInfo)

            If Me.tagList.Count > 0 Then
                ' All remaining tags reach the file in one Initialise call.
                file.Initialise(Me.tagList)
                Me.tagList.Clear()
            End If

            If containsOrigin AndAlso
               String.Compare(file.Url.FilenameExtension, ".asx", StringComparison.OrdinalIgnoreCase) = 0 Then
                ' For .asx files, the Origin path goes through the same mapping as file urls, and
                ' the file url is recorded in referencedUrls paired with the origin url.
                file(TagCode.Origin) = GetAbsolutePath(file(TagCode.Origin))
                referencedUrls.Add(New KeyValuePair(Of Url, Url)(file.Url, New Url(file(TagCode.Origin))))
            End If

            ' Only the 255 terminator carries cue-sheet data.
            If code <> CType(255, TagCode) Then Return

            ' The counters are always read in full so the stream stays aligned, but they are
            ' applied only when the file has a cue sheet that can be found. Skip counts are passed
            ' on as read, including the 32768 bit that WriteFileTags sets for unticked tracks.
            Dim recordCount As Integer = reader.ReadInt16()
            Dim ratings(recordCount - 1) As Integer
            Dim datesLastPlayed(recordCount - 1) As Date
            Dim playCounts(recordCount - 1) As UInt16
            Dim skipCounts(recordCount - 1) As UInt16

            For i As Integer = 0 To recordCount - 1
                ratings(i) = reader.ReadByte()
                If ratings(i) = 255 Then ratings(i) = -1 'not rated
                playCounts(i) = reader.ReadUInt16()
                datesLastPlayed(i) = Date.FromBinary(reader.ReadInt64())
                skipCounts(i) = reader.ReadUInt16()
            Next

            If file(TagCode.FileCueSheet).Length > 0 Then
                Dim index As CueSheet = CueSheetManager.GetCueSheet(file)
                If index IsNot Nothing Then index.SetRatingAndPlayCounts(recordCount, ratings, datesLastPlayed, playCounts, skipCounts)
            End If
        End Sub

        ''' <summary>
        ''' Copies the dictionary under cacheLock, then writes the copy without holding that lock,
        ''' so the cache stays usable during the write. The dirty flag is cleared before the copy is
        ''' taken, so a SetDirty call made after it marks the cache dirty again.
        ''' </summary>
        Public Sub RewriteCache(ByVal stream As IO.FileStream)

            Dim fileList As MediaFile()
            SyncLock Me.cacheLock
                Me.cacheIsDirty = False

                ReDim fileList(Me.Cache.Count - 1)
                Me.Cache.Values.CopyTo(fileList, 0)
            End SyncLock

            Using writer As New IO.BinaryWriter(stream, Text.Encoding.UTF8)
                ' The Int32 1 is written as the little-endian bytes 1, 0, 0, 0, which match the
                ' version byte and three reserved bytes that ReadCache expects.
                writer.Write(1) 'file format version and reserved bytes
                For Each file As MediaFile In fileList
                    ' A library file with no add date gets the current time set on the object
                    ' itself; a file outside every library gets a time only in the written record,
                    ' from Write.
                    If file.DateAdded = Nothing AndAlso file.IsInAnyLibrary() Then file.DateAdded = DateTime.UtcNow
                    ' Each file is locked while it is written, so its fields cannot change partway
                    ' through a record.
                    SyncLock file
                        Write(writer, file)
                    End SyncLock
                Next
                ' This is the marker ReadCache stops on.
                writer.Write(RecordState.EndOfFile)
                stream.FlushToDisc()
            End Using
            ' The hook runs only after the stream has been flushed, and not at all if writing
            ' throws.
            Me.OnCacheSaved()
        End Sub

        Protected Overridable Sub OnCacheSaved()
        End Sub

        ''' <summary>
        ''' Writes one record in exactly the field order that ReadCache reads. Radio shares the
        ''' ActiveInMusic type, and every category without a type of its own, including None, is
        ''' written as ActiveExternal, which reads back as None.
        ''' </summary>
        Protected Sub Write(byval writer As IO.BinaryWriter, byval file As MediaFile)

            If file.Url.IsEmpty Then Return 'file may have been closed

            'type
            Select Case file.Category
                Case MediaCategory.Music, MediaCategory.Radio : writer.Write(RecordState.ActiveInMusic)
                Case MediaCategory.Inbox : writer.Write(RecordState.ActiveInbox)
                Case MediaCategory.Podcast : writer.Write(RecordState.ActivePodcast)
                Case MediaCategory.AudioBook : writer.Write(RecordState.ActiveAudioBook)
                Case MediaCategory.Video : writer.Write(RecordState.ActiveVideo)
                Case Else : writer.Write(RecordState.ActiveExternal)
            End Select

            writer.Write(CByte(file.Status))
            ' A negative rating becomes 255, the not-rated value that ReadCache turns back into
            ' -1.
            writer.Write(CByte(If(file.Rating < 0, 255, file.Rating)))
            writer.Write(file.PlayCount)
            writer.Write(file.DateLastPlayed.ToBinary())
            writer.Write(file.SkipCount)
            writer.Write(GetRelativePath(file.Url))

            writer.Write(file.FileSize)
            writer.Write(file.SampleRate)
            writer.Write(CByte(file.Channels))
            writer.Write(CByte(file.Bitrate.Type))
            writer.Write(file.Bitrate.Value)

            writer.Write(file.Duration.MilliSeconds)
            If file.DateAdded = Nothing Then writer.Write(DateTime.UtcNow.ToBinary()) Else writer.Write(file.DateAdded.ToBinary())
            writer.Write(file.DateModified.ToBinary())

            WriteFileTags(writer, file, Nothing)
        End Sub

        ''' <summary>
        ''' Counterpart of ReadFileTags, writing the same sections and markers. When metadataOnly is
        ''' False, pictures must line up index for index with file.Artwork.
        ''' </summary>
        Public Sub WriteFileTags(Byval writer As IO.BinaryWriter, _
                                 Byval file As MediaFile, _
                                 Optional Byval pictures As List(Of Picture) = Nothing)

            If Not file.Artwork.IsInitialised Then
                writer.Write(CByte(254)) 'externally managed artwork
            Else
                For i As Integer = 0 To file.Artwork.Count - 1
                    Dim info As PictureInformation = file.Artwork(i)
                    ' Entries with no location are left out of the cache.
                    If info.Locations = PictureLocations.None Then Continue For

                    ' Categories 254 and 255 would be read as section markers, so they are stored
                    ' as Unknown.
                    writer.Write(CByte(If(info.Category >= 254, PictureCategory.Unknown, info.Category)))
                    writer.Write(If(info.Comments Is Nothing, "", info.Comments))
                    writer.Write(CByte(CInt(info.Locations)))
                    writer.Write(GetRelativePath(info.LinkedFileUrl))

                    If Me.metadataOnly Then Continue For

                    ' A length of 0 makes ReadFileTags add a Picture with no data, which keeps
                    ' both lists aligned.
                    If pictures(i).Data.IsNothing Then
                        writer.Write(0)
                    Else
                        writer.Write(pictures(i).Data.Length)
                        writer.Write(pictures(i).Data.Value)
                    End If
                Next
                writer.Write(CByte(255)) 'end-of-artwork
            End If

            ' The tag format byte comes after the artwork section; title, artist, album, year and
            ' genre follow it even when empty, and album artist only when it is tagged.
            writer.Write(CByte(file.TagVersion))

            'title tag
            writer.Write(CByte(65))
            writer.Write(file(TagCode.Title))

            'artist tag
            writer.Write(CByte(32))
            writer.Write(file(TagCode.Artist))

            'albumartist tag
            If file(TagCode.AlbumArtistTagged).Length > 0 Then
                writer.Write(CByte(31))
                writer.Write(file(TagCode.AlbumArtistTagged))
            End If

            'album tag
            writer.Write(CByte(30))
            writer.Write(file(TagCode.Album))

            'year tag
            writer.Write(CByte(88))
            writer.Write(file(TagCode.Year))

            'genre tag
            writer.Write(CByte(59))
            writer.Write(file(TagCode.Genre))

            ' A negative quality is not written at all.
            If file.EncodingQuality >= 0 Then
                writer.Write(CByte(24))
                writer.Write(file.EncodingQuality.ToString())
            End If

            'other tags
            For Each tag As TagCodeValuePair In file.GetTagList(True)
                ' Codes marked False in the shared table are not stored by this loop.
                If Not isWriteable(tag.Code) Then Continue For

                Select Case tag.Code
                    Case TagCode.BeatsPerMin, TagCode.DiscNo, TagCode.DiscCount, TagCode.RelativeVolumeAdjustment, _
                         TagCode.TrackNo, TagCode.TrackCount : If tag.Value = "0" Then Continue For
                        writer.Write(CByte(tag.Code))
                        writer.Write(tag.Value)
                    ' OtherTags is stored only for virtual files.
                    Case TagCode.OtherTags : If file.IsVirtualFile Then
                            writer.Write(CByte(tag.Code))
                            writer.Write(tag.Value)
                        End If
                    Case Else : writer.Write(CByte(tag.Code))
                        writer.Write(tag.Value)
                End Select
            Next

            'replaygain track
            Dim gainInfo As GainInformation = file.GetReplayGainValues(GainType.Track)
            ' Only gains strictly between -100 and 100 dB are stored, as thousandths, e.g. 3.25 dB
            ' becomes "3250".
            If Not gainInfo.IsEmpty AndAlso
               gainInfo.AdjustmentDb > -100 AndAlso gainInfo.AdjustmentDb < 100 Then
                writer.Write(CByte(94))
                writer.Write(CInt(gainInfo.AdjustmentDb * 1000).ToString())
            End If

            'replaygain album
            gainInfo = file.GetReplayGainValues(GainType.Album)
            If Not gainInfo.IsEmpty AndAlso
               gainInfo.AdjustmentDb > -100 AndAlso gainInfo.AdjustmentDb < 100 Then
                writer.Write(CByte(95))
                writer.Write(CInt(gainInfo.AdjustmentDb * 1000).ToString())
            End If

            ' A 0 byte ends the tag list with no cue-sheet block.
            If file(TagCode.FileCueSheet).Length = 0 Then
                writer.Write(CByte(0)) 'no cuesheet
                Return
            End If

            Dim index As CueSheet = CueSheetManager.GetCueSheet(file)
            If index Is Nothing Then
                writer.Write(CByte(0)) 'no cuesheet
                Return
            End If

            ' 255 both ends the tag list and tells ReadFileTags that counters follow.
            writer.Write(CByte(255)) 'start of cuesheet

            'cue count
            Dim recordCount As Short
            ' The count is capped at Short.MaxValue, and counters of tracks beyond that are not
            ' stored.
            If index.Tracks.Count > Short.MaxValue Then
                recordCount = Short.MaxValue
            Else
                recordCount = CShort(index.Tracks.Count)
            End If
            writer.Write(recordCount)

            For i As Integer = 0 To recordCount - 1
                Dim record As CueSheetTrack = index.Tracks(i)
                If record.Rating < 0 Then
                    writer.Write(CByte(255))
                Else
                    writer.Write(CByte(record.Rating))
                End If
                writer.Write(record.PlayCount)
                writer.Write(record.DateLastPlayed.ToBinary())
                ' An unticked track's skip count is written with bit 32768 set.
                writer.Write(CUShort(If(record.IsTicked, record.SkipCount, record.SkipCount Or 32768US)))
            Next
        End Sub

#End Region

    End Class
End Class
End Namespace
