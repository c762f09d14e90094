' Represents one playable item (a local file, a web stream, a podcast episode or a cue-sheet
' track) as a compact record. Technical properties sit in public fields and packed bits, and the
' core tags are ids into shared interning tables. Flags sit in a 16-bit set, and every other tag
' lives in a small array of code/value pairs. Loading goes through File.GetFile, whose result
' Load(MediaFile) copies in; the Tags indexer handles reads and writes, sending id-backed fields
' to the shared lookups, keeping flag bits in step with their tags and computing display values.
' Synchronise, Rollback and the CopyTo family move tags between instances, usually against a
' before-image made with Clone. The lookup tables are Shared and the virtual-tag buffers are per
' thread, so a tag id only has meaning as an index into this class's tables.
Imports System.Text

Namespace Media
Friend Class MediaFile

    ''' <summary>
    ''' Sequence number taken from the shared counter when the instance is built. Load(MediaFile)
    ''' and CopyTo overwrite it with the source file's id. The value Integer.MinValue marks a
    ''' playlist file (see IsPlaylistFile).
    ''' </summary>
    Public FileId As Integer

    Public Url As Url

    Public Category As MediaCategory

    Public TagVersion As TagFormat

    Public Artwork As ArtworkCollection

    Public Bitrate As Bitrate

    Public PlayCount As UShort

    ''' <summary>
    ''' DateTime.MinValue means never played. The Tags getter shows it as the localised unknown
    ''' value, and CloneAs resets to it when play counters aren't preserved.
    ''' </summary>
    Public DateLastPlayed As DateTime

    Public SkipCount As UShort

    ''' <summary>
    ''' -1 milliseconds marks a continuous stream (IsContinuousStream) and 0 a length that isn't
    ''' known. DurationAdjusted narrows this to the playback start/end points for partial tracks.
    ''' </summary>
    Public Duration As Duration

    Public Channels As ChannelMode

    ''' <summary>
    ''' Byte count when it fits in an Integer. -1 means the size is too large and is held as text in
    ''' the FileSize tag instead (see FileSizeInBytes).
    ''' </summary>
    Public FileSize As Integer

    Public DateModified As DateTime

    ''' <summary>
    ''' Besides the date itself, the sub-0.1-second part of the tick count is used as the marker
    ''' read by DateAddedResetAllowed.
    ''' </summary>
    Public DateAdded As DateTime

    Public Status As MediaFileStatus

    ''' <summary>
    ''' Kept as plain text, unlike artist, album artist, album, year and genre, which are ids into
    ''' the shared lookup tables. An empty title means untitled, and DerivedTitle then supplies a
    ''' fallback built from the url.
    ''' </summary>
    Private title As String
    ''' <summary>
    ''' Ids into nameLookup (artist and album artist), albumLookup, yearLookup and genreLookup. Id 0
    ''' is the empty string in every table, so 0 means the tag is unset, and TagHasValue and
    ''' GetTagList test these ids against 0.
    ''' </summary>
    Private artistId As Integer
    Private albumArtistId As Integer
    Private albumId As Integer
    Private yearId As UShort
    Private genreId As UShort
    ''' <summary>
    ''' Parsed disc and track numbers. A positive value is the number, 0 means not set, and -1 means
    ''' the tag text couldn't be held as an SByte (leading zero, non-numeric, or outside -128..127),
    ''' in which case the raw text lives in tagCodeAndValues instead.
    ''' </summary>
    Public discNumber As SByte
    Public trackNumber As SByte
    ''' <summary>
    ''' All tags other than the id-backed ones, or Nothing when there are none. Entries are never
    ''' removed: clearing a tag blanks its value, and GetTagList, IndexOf, TryGetTagValue and the
    ''' indexer all treat a blank value as absent.
    ''' </summary>
    Private tagCodeAndValues As TagCodeValuePair()
    ''' <summary>
    ''' -1 means unrated. The Rating setter clamps every other value into 0..100.
    ''' </summary>
    Private ratingValue As SByte = -1
    ''' <summary>
    ''' ReplayGain in hundredths of a dB, offset by 10000, with 0 reserved for no value. For
    ''' example, -6.5 dB is stored as 9350 and +3.25 dB as 10325.
    ''' </summary>
    Private trackGain As UShort = 0
    Private albumGain As UShort = 0
    ''' <summary>
    ''' Packed technical values: bits 0-23 hold the sample rate, bits 24-27 the encoding quality
    ''' plus one, and bits 29-31 the media type. The matching properties mask out only their own
    ''' bits.
    ''' </summary>
    Private data As UInteger
    ''' <summary>
    ''' Boolean states, with one FlagBits bit each. Some mirror tags (compilation, sort tags, cue
    ''' sheet); others hold library-only state such as ticked, duplicate and lyrics cache.
    ''' </summary>
    Private flags As FlagBits

    ''' <summary>
    ''' Produces an empty, opened item with no Url. Clone and CloneAs start from this and then
    ''' overwrite the fields they copy.
    ''' </summary>
    Public Sub New()
        ' Each instance takes the next value of the shared counter, so the first instance ever
        ' built gets 1.
        nextUniqueId += 1
        FileId = nextUniqueId
        title = ""
        Url = Nothing
        Status = MediaFileStatus.Opened
    End Sub

    ''' <summary>
    ''' Reads the file at url, choosing the codec from the url, and sets Status and Category from
    ''' the outcome. The title is set to empty first so that Load's AAC/video check can read its
    ''' length.
    ''' </summary>
    Public Sub New(ByVal url As Url)
        Me.Url = url
        nextUniqueId += 1
        FileId = nextUniqueId
        title = ""
        Load()
    End Sub

    ''' <summary>
    ''' Same as the single-argument form, except that the caller chooses the codec instead of it
    ''' being derived from the url.
    ''' </summary>
    Public Sub New(ByVal url As Url, ByVal codec As FileCodec)
        Me.Url = url
        nextUniqueId += 1
        FileId = nextUniqueId
        title = ""
        Load(codec)
    End Sub

    ''' <summary>
    ''' Derives the codec from the url via File.GetCodecFromUrl and delegates to the private
    ''' overload.
    ''' </summary>
    Public Sub Load()
        Load(File.GetCodecFromUrl(Url))
    End Sub

    ''' <summary>
    ''' Fills this instance from storage and records the outcome in Status. This method never throws
    ''' for I/O problems, because every failure is mapped to a status. Category is always reassigned
    ''' at the end, whatever happened.
    ''' </summary>
    Private Sub Load(ByVal codec As FileCodec)
        ' An unknown codec is fatal for local items but accepted for web urls. Those are set up as
        ' streams of unknown bitrate and length instead of being read.
        If codec = FileCodec.Unknown Then
            If Url.Scheme <> UrlScheme.Web Then
                Status = MediaFileStatus.InvalidFormat
            Else
                Bitrate = New Bitrate(BitrateType.Unknown)
                ' -1 ms marks a continuous stream, which IsContinuousStream, the FileDuration
                ' display and the summary code all test for.
                Duration = CType(-1, Duration)
                ' The url is the only label a bare stream has, so it becomes the title through the
                ' indexer.
                Tags(TagCode.Title) = Url.ToString()
                Status = MediaFileStatus.Opened
            End If
        Else
            Try
                ' File.GetFile reads the file into a new MediaFile, and Load(MediaFile) then
                ' copies every field of it over this object. That includes its FileId and its
                ' Status.
                Load(File.GetFile(Url, codec))
                ' A file read as AAC that is really a video and yields no title is read again with
                ' the video codec. The second Load replaces everything the first one copied.
                If codec = FileCodec.Aac AndAlso File.IsVideoFile(Url) AndAlso title.Length = 0 Then
                    codec = FileCodec.Video
                    Load(File.GetFile(Url, codec))
                End If
                ' Set after the copy, because Load(MediaFile) brings over the loaded instance's
                ' own Status.
                Status = MediaFileStatus.Opened
            Catch ex As System.Net.WebException
                Status = MediaFileStatus.NotAccessible
            Catch ex As System.Net.Sockets.SocketException
                Status = MediaFileStatus.NotAccessible
            Catch ex As System.IO.DriveNotFoundException
                Status = MediaFileStatus.NotFound
            Catch ex As System.IO.DirectoryNotFoundException
                Status = MediaFileStatus.NotFound
            Catch ex As System.IO.FileNotFoundException
                Status = MediaFileStatus.NotFound
            Catch ex As System.Threading.ThreadAbortException
            Catch ex As Exception
                ' Any other failure is logged with the url and treated as an unreadable format. A
                ' thread abort is caught just above without logging or a status change, and the
                ' runtime raises it again after the handler.
                ErrorHandler.LogMessage("File open failed: '" & Url & "' - " & ex.Message)
                Status = MediaFileStatus.InvalidFormat
            End Try
        End If
        ' Membership of the music library alone decides this, so after a load the item is either
        ' Music or None. Any category the loaded instance carried is replaced.
        If Library.IsInLibrary(MediaCategory.Music, Url) = False Then
            Category = MediaCategory.None
        Else
            Category = MediaCategory.Music
        End If
    End Sub

    ''' <summary>
    ''' Copies every field of another instance into this one, including FileId, Status and Category
    ''' but not Url, and gives this object its own copy of the extra-tag array. When the source has
    ''' no extra tags, this object's existing array is left as it was.
    ''' </summary>
    Protected Sub Load(ByVal file As MediaFile)
        FileId = file.FileId
        Category = file.Category
        Bitrate = file.Bitrate
        data = file.data
        Channels = file.Channels
        ' Goes through the Rating setter, so the value passes the same 0..100 / -1 clamp again.
        Rating = file.Rating
        PlayCount = file.PlayCount
        DateLastPlayed = file.DateLastPlayed
        SkipCount = file.SkipCount
        Duration = file.Duration
        FileSize = file.FileSize
        DateAdded = file.DateAdded
        DateModified = file.DateModified
        TagVersion = file.TagVersion
        title = file.title
        artistId = file.artistId
        albumArtistId = file.albumArtistId
        albumId = file.albumId
        yearId = file.yearId
        genreId = file.genreId
        discNumber = file.discNumber
        trackNumber = file.trackNumber
        flags = file.flags
        If file.tagCodeAndValues IsNot Nothing Then
            tagCodeAndValues = New TagCodeValuePair(file.tagCodeAndValues.Length - 1) {}
            System.Array.Copy(file.tagCodeAndValues, tagCodeAndValues, tagCodeAndValues.Length)
        End If
        Artwork = file.Artwork.Clone()
        trackGain = file.trackGain
        albumGain = file.albumGain
        Status = file.Status
    End Sub

    ''' <summary>
    ''' Rebuilds the tag state from a tag list that has just been read. Disc and track numbers and
    ''' all codes that carry flags are absorbed into fields, and whatever remains becomes the
    ''' extra-tag array. The list passed in is changed in place, and flags and parsed numbers start
    ''' from zero, so earlier values don't survive.
    ''' </summary>
    Public Sub Initialise(ByVal tags As List(Of TagCodeValuePair))
        discNumber = 0
        trackNumber = 0
        flags = CType(0, FlagBits)
        ' Walking from the end lets RemoveAt drop the current item without shifting the items that
        ' are still to be visited.
        Dim i As Integer = tags.Count - 1
        Do While (i >= 0)
            Select Case tags.Item(i).Code
                Case TagCode.DiscNo
                    ' A number is absorbed only if it parses as an SByte with no leading zero. For
                    ' example, '5' gives 5 and leaves the list, while '05' or '3/12' gives -1 and
                    ' the text stays for the Tags getter to return.
                    If tags(i).Value.StartsWith("0") OrElse Not SByte.TryParse(tags(i).Value, discNumber) Then
                        discNumber = -1
                    Else
                        tags.RemoveAt(i)
                    End If
                Case TagCode.TrackNo
                    If tags(i).Value.StartsWith("0") OrElse Not SByte.TryParse(tags(i).Value, trackNumber) Then
                        trackNumber = -1
                    Else
                        tags.RemoveAt(i)
                    End If
                Case TagCode.CompilationFlag
                    ' Only the exact text '1' sets the compilation bit. Either way the entry is
                    ' consumed, because the flag is its only storage.
                    If tags(i).Value = "1" Then
                        flags = flags Or FlagBits.Compilation
                    End If
                    tags.RemoveAt(i)
                ' HasLyrics carries cached state codes: 'Y' means unsynched, 's' synched, 'us'
                ' both, and 'N' means lyrics search is disabled. These are the codes
                ' GetTagList(True) writes. Any other value is taken to be lyrics text and
                ' classified by Lyrics.IsSynchronisedLyrics.
                Case TagCode.HasLyrics
                    Select Case tags(i).Value
                        Case "Y"
                            flags = flags Or FlagBits.HasUnsynchedLyrics
                        Case "s"
                            flags = flags Or FlagBits.HasSynchedLyrics
                        Case "us"
                            flags = flags Or FlagBits.HasUnsynchedLyrics Or FlagBits.HasSynchedLyrics
                        Case "N"
                            flags = flags Or FlagBits.DisableLyricsSearch
                        Case Else
                            If Lyrics.IsSynchronisedLyrics(tags(i).Value) Then
                                flags = flags Or FlagBits.HasSynchedLyrics
                            Else
                                flags = flags Or FlagBits.HasUnsynchedLyrics
                            End If
                    End Select
                    tags.RemoveAt(i)
                Case TagCode.FileDuplicateFlag
                    If tags(i).Value = "1" Then
                        flags = flags Or FlagBits.Duplicate
                    End If
                    tags.RemoveAt(i)
                ' The presence of this entry marks the file as unticked, whatever its value.
                ' GetTagList(True) writes it only for unticked files, so the round trip holds.
                Case TagCode.FileTickedFlag
                    flags = flags Or FlagBits.FileUnTicked
                    tags.RemoveAt(i)
                ' The cue-sheet and sort-name tags set their flag but stay in the list, because
                ' their text is still needed when it is read back.
                Case TagCode.FileCueSheet
                    If tags(i).Value.Length > 0 Then
                        flags = flags Or FlagBits.IsVirtualFile
                    End If
                Case TagCode.ArtistTouring
                    If tags(i).Value = "Y" Then
                        flags = flags Or FlagBits.ArtistTouring
                    End If
                    tags.RemoveAt(i)
                ' Any non-empty value switches on classical display. The entry is then dropped,
                ' and GetTagList writes it back as '1'.
                Case TagCode.ShowMovement
                    If tags(i).Value.Length > 0 Then
                        flags = flags Or FlagBits.ShowClassicialTags
                    End If
                    tags.RemoveAt(i)
                Case TagCode.SortArtist
                    If tags(i).Value.Length > 0 Then
                        flags = flags Or FlagBits.HasSortArtist
                    End If
                Case TagCode.SortAlbumArtist
                    If tags(i).Value.Length > 0 Then
                        flags = flags Or FlagBits.HasSortAlbumArtist
                    End If
                Case TagCode.SortTitle
                    If tags(i).Value.Length > 0 Then
                        flags = flags Or FlagBits.HasSortTitle
                    End If
                Case TagCode.SortComposer
                    If tags(i).Value.Length > 0 Then
                        flags = flags Or FlagBits.HasSortComposer
                    End If
            End Select
            i -= 1
        Loop
        ' An empty list stores Nothing, which every reader treats as having no extra tags and
        ' which makes IsAnyExtraTags False.
        If tags.Count = 0 Then
            tagCodeAndValues = Nothing
        Else
            tagCodeAndValues = tags.ToArray()
        End If
    End Sub

    ''' <summary>
    ''' For cue-sheet tracks, the track number is placed in the upper 32 bits above FileId, so
    ''' tracks with the same FileId get distinct values. For example, FileId 7 with track 3 gives 3
    ''' × 4294967296 + 7 = 12884901895; ordinary files just return FileId.
    ''' </summary>
    Public ReadOnly Property UniqueIdentifier As Long
        Get
            If Not IsVirtualFile Then
                Return FileId
            End If
            Return CLng(FileId) + (CLng(trackNumber) << 32)
        End Get
    End Property

    ''' <summary>
    ''' Checks in priority order: a failed status, then an origin on a particular streaming host,
    ''' then an inbox duplicate, then the StatusAlert text. The text gives Downloading only when it
    ''' equals the localised downloading message exactly, and any other non-empty text gives
    ''' Information.
    ''' </summary>
    Public Overridable ReadOnly Property Alert As MediaFileAlert
        Get
            Select Case Status
                Case MediaFileStatus.NotFound, MediaFileStatus.NotAccessible, MediaFileStatus.InvalidFormat
                    Return MediaFileAlert.Information
            End Select
            ' Ordinal comparison, so the host prefix test is case-sensitive and must match from
            ' the first character.
            If Tags(TagCode.Origin).StartsWith("https://soundcloud.com/", StringComparison.Ordinal) Then
                Return MediaFileAlert.SoundCloudIndicator
            End If
            If IsInInbox AndAlso IsDuplicate Then
                Return MediaFileAlert.Information
            End If
            If Tags(TagCode.StatusAlert).Length = 0 Then
                Return MediaFileAlert.None
            End If
            If Tags(TagCode.StatusAlert) = Localisation.DownloadingMessage Then
                Return MediaFileAlert.Downloading
            End If
            Return MediaFileAlert.Information
        End Get
    End Property

    ''' <summary>
    ''' Explicit StatusAlert text wins over everything. Otherwise the message is built from Status,
    ''' and for other statuses from the duplicate, playability and web-origin checks. The final
    ''' fallback returns the StatusAlert text, which is empty by then.
    ''' </summary>
    Public ReadOnly Property AlertMessage As String
        Get
            If Tags(TagCode.StatusAlert).Length <> 0 Then
                Return Tags(TagCode.StatusAlert)
            End If
            Select Case Status
                Case MediaFileStatus.NotFound
                    Return String.Format(Localisation.GetTranslation("Main.msg.Fim", "File '{0}' is missing."), Url)
                Case MediaFileStatus.NotAccessible
                    ' Reports the root device of the folder instead of the file path.
                    Return String.Format(Localisation.GetTranslation("Main.msg.Uta", "Unable to access: {0}"), Url.FolderPath.RootDevicePath)
                Case MediaFileStatus.InvalidFormat
                    If IsRadioStation Then
                        Return String.Format(Localisation.GetTranslation("Main.msg.Utps", "Unable to play station '{0}'"), Tags(TagCode.Title))
                    Else
                        Return String.Format(Localisation.GetTranslation("Main.msg.Fmbc", "File '{0}' may be corrupted"), Url)
                    End If
                Case Else
                    If IsInInbox AndAlso IsDuplicate Then
                        Return Localisation.GetTranslation("Main.msg.Fisadup", "File is a duplicate")
                    End If
                    If Not IsPlayable Then
                        Return String.Format(Localisation.GetTranslation("Main.msg.fansfp", "{0} files are not supported for playback"), Url.FilenameExtension.ToUpper())
                    End If
                    If Url.Scheme = UrlScheme.Web Then
                        ' Unlike Alert's StartsWith test, this uses IndexOf on '://host/', so any
                        ' scheme prefix matches. Such items show their episode description as the
                        ' message.
                        If Tags(TagCode.Origin).IndexOf("://soundcloud.com/", StringComparison.Ordinal) <> -1 Then
                            Return Tags(TagCode.EpisodeDescription)
                        End If
                        ' Plain web files that aren't radio or podcasts get a location note: the
                        ' origin url if one is known, otherwise a generic 'on a website'.
                        If Not IsRadioStation AndAlso Not IsPodcast Then
                            Dim text As String = "File is located "
                            If Tags(TagCode.Origin).Length = 0 Then
                                text = text & "on a website"
                            Else
                                text = text & "@ " & Tags(TagCode.Origin)
                            End If
                            Return text
                        End If
                    End If
            End Select
            Return Tags(TagCode.StatusAlert)
        End Get
    End Property

    ''' <summary>
    ''' Full copy, including FileId, Url and Category. Synchronise and Rollback take one of these as
    ''' a before-image to compare against or restore from.
    ''' </summary>
    Public Overridable Function Clone() As MediaFile
        Dim file As New MediaFile()
        CopyTo(file)
        Return file
    End Function

    ''' <summary>
    ''' Copy meant for a different location. FileId stays the new instance's own counter value,
    ''' Category is cleared to None, and play count, skip count and last-played date are reset
    ''' unless preservePlayCounters is set.
    ''' </summary>
    Public Overridable Function CloneAs(ByVal targetUrl As Url, Optional ByVal preservePlayCounters As Boolean = False) As MediaFile
        Dim file As New MediaFile()
        CopyTo(file, True)
        file.Url = targetUrl
        file.Category = MediaCategory.None
        If Not preservePlayCounters Then
            file.PlayCount = 0
            file.SkipCount = 0
            file.DateLastPlayed = DateTime.MinValue
        End If
        Return file
    End Function

    Public Overridable Sub CopyTo(ByVal file As MediaFile)
        CopyTo(file, False)
    End Sub

    ''' <summary>
    ''' Copies status, counters, tags and technical fields onto file. With excludeLocationData, the
    ''' target keeps its own FileId, Url and Category. Copying onto itself returns at once, because
    ''' CopyTagsTo would otherwise copy the array onto itself.
    ''' </summary>
    Public Overridable Sub CopyTo(ByVal file As MediaFile, ByVal excludeLocationData As Boolean)
        If file Is Me Then
            Return
        End If
        If Not excludeLocationData Then
            file.FileId = FileId
            file.Url = Url
            file.Category = Category
        End If
        file.Status = Status
        file.Rating = Rating
        file.PlayCount = PlayCount
        file.DateLastPlayed = DateLastPlayed
        file.SkipCount = SkipCount
        file.TagVersion = TagVersion
        ' Tags go through CopyTagsTo so that the id fields, flags and extra-tag array are all
        ' copied in one place, shared with Rollback.
        CopyTagsTo(file)
        file.Bitrate = Bitrate
        file.data = data
        file.Channels = Channels
        file.Duration = Duration
        file.FileSize = FileSize
        file.DateAdded = DateAdded
        file.DateModified = DateModified
        file.Artwork = Artwork.Clone()
        file.trackGain = trackGain
        file.albumGain = albumGain
    End Sub

    ''' <summary>
    ''' Copies only tag state (title, lookup ids, parsed numbers, flags and extra tags) and leaves
    ''' the target's technical fields, rating and gains alone. Rollback relies on this to restore
    ''' tags without touching file properties.
    ''' </summary>
    Public Sub CopyTagsTo(ByVal file As MediaFile)
        If file Is Me Then
            Return
        End If
        file.title = title
        file.artistId = artistId
        file.albumArtistId = albumArtistId
        file.albumId = albumId
        file.yearId = yearId
        file.genreId = genreId
        file.discNumber = discNumber
        file.trackNumber = trackNumber
        ' Flags are copied whole, so library-only bits such as ticked, duplicate and lyrics cache
        ' travel with the tags.
        file.flags = flags
        If tagCodeAndValues Is Nothing Then
            file.tagCodeAndValues = Nothing
        Else
            ' The target gets its own array, so appending a tag on one side (which resizes the
            ' array) doesn't change the other side's length.
            file.tagCodeAndValues = New TagCodeValuePair(tagCodeAndValues.Length - 1) {}
            System.Array.Copy(tagCodeAndValues, file.tagCodeAndValues, tagCodeAndValues.Length)
        End If
    End Sub

    ''' <summary>
    ''' Refreshes technical properties only, without encoder text or artwork.
    ''' </summary>
    Public Sub RefreshFileProperties()
        RefreshFileProperties(False, False)
    End Sub

    ''' <summary>
    ''' Re-reads technical properties from storage without touching user tags. Only items whose
    ''' status is Opened or Pending are refreshed; items in any other status are left unchanged.
    ''' </summary>
    Public Sub RefreshFileProperties(ByVal includeEncodingAttributes As Boolean, ByVal includeArtwork As Boolean)
        If Status = MediaFileStatus.Opened OrElse Status = MediaFileStatus.Pending Then
            ' Without a known codec only file-system facts are available, and a file that no
            ' longer exists switches Status to NotFound.
            If File.GetCodecFromUrl(Url) = FileCodec.Unknown Then
                Dim info As FileInfo = StorageManager.GetFileInfo(Url)
                FileSizeInBytes = info.Length
                DateModified = info.DateModified
                Status = If(info.Exists, MediaFileStatus.Opened, MediaFileStatus.NotFound)
            Else
                ' Reads the file into a throwaway instance and copies just the technical fields
                ' back. If that read doesn't open, nothing here changes.
                Dim file As New MediaFile(Url)
                If file.Status = MediaFileStatus.Opened Then
                    SampleRate = file.SampleRate
                    EncodingQuality = file.EncodingQuality
                    Channels = file.Channels
                    Bitrate = file.Bitrate
                    FileSizeInBytes = file.FileSizeInBytes
                    Duration = file.Duration
                    DateModified = file.DateModified
                    TagVersion = file.TagVersion
                    ' Cue-sheet tracks keep their own track gain, but the album gain and the
                    ' FileReplayGain text are always taken from the re-read file.
                    If Not IsVirtualFile Then
                        trackGain = file.trackGain
                    End If
                    albumGain = file.albumGain
                    Tags(TagCode.FileReplayGain) = file.Tags(TagCode.FileReplayGain)
                    If includeEncodingAttributes Then
                        Tags(TagCode.Encoder) = file.Tags(TagCode.Encoder)
                    End If
                    If includeArtwork Then
                        Artwork = file.Artwork
                    End If
                End If
            End If
        End If
    End Sub

    Public ReadOnly Property Storage As Storage
        Get
            Return StorageManager.GetStorage(Url)
        End Get
    End Property

    ''' <summary>
    ''' Central tag reader. Id-backed fields and the disc/track display are answered first. Then a
    ''' stored pair with text wins, and only when no usable pair exists are the computed cases below
    ''' tried. Codes with no case give an empty string.
    ''' </summary>
    Default Public Property Tags(ByVal key As TagCode) As String
        Get
            Select Case key
                Case TagCode.AlbumArtist
                    Return AlbumArtist
                Case TagCode.Album
                    Return Album
                Case TagCode.Artist
                    Return Artist
                Case TagCode.Year
                    Return Year
                Case TagCode.Genre
                    Return Genre
                ' Uses the parsed numbers when positive, otherwise the stored text, re-formatted
                ' when numeric. For example, disc 2 and track 5 with formats '0' and '00' and
                ' separator '-' give '2-05'. A missing disc, or disc text equal to the format
                ' string itself, yields the track text alone.
                Case TagCode.DiscAndTrackNo
                    Dim discText As String
                    Dim trackText As String
                    Dim discValue As Integer
                    Dim trackValue As Integer
                    If (discNumber > 0) Then
                        discText = discNumber.ToString(MusicBee.Settings.TaggingSettings.MetaData.FormatDiscNo)
                    Else
                        discText = GetTagValue(TagCode.DiscNo)
                        If Integer.TryParse(discText, discValue) Then
                            discText = discValue.ToString(MusicBee.Settings.TaggingSettings.MetaData.FormatDiscNo)
                        End If
                    End If
                    If (trackNumber > 0) Then
                        trackText = trackNumber.ToString(MusicBee.Settings.TaggingSettings.MetaData.FormatTrackNo)
                    Else
                        trackText = GetTagValue(TagCode.TrackNo)
                        If Integer.TryParse(trackText, trackValue) Then
                            trackText = trackValue.ToString(MusicBee.Settings.TaggingSettings.MetaData.FormatTrackNo)
                        End If
                    End If
                    If ((discText.Length = 0) OrElse (discText = MusicBee.Settings.TaggingSettings.MetaData.FormatDiscNo)) Then
                        Return trackText
                    End If
                    Return (discText & MusicBee.Settings.TaggingSettings.MetaData.FormatDiscAndTrackNoSeparator & trackText)
                Case TagCode.Title
                    Return title
            End Select
            If (Me.tagCodeAndValues IsNot Nothing) Then
                ' Scanned from the end, so a later duplicate code wins. Each Exit For below hands
                ' the code on to the computed cases, instead of returning the raw text.
                For index As Integer = Me.tagCodeAndValues.Length - 1 To 0 Step -1
                    If (Me.tagCodeAndValues(index).Code = key) Then
                        ' A blank value counts as unset, so the computed value for the code, if
                        ' any, is used instead.
                        If (Me.tagCodeAndValues(index).Value.Length = 0) Then
                            Exit For
                        End If
                        ' These codes hold raw values (a kind letter, millisecond counts) that the
                        ' cases below turn into display text.
                        If key = TagCode.VideoKind OrElse key = TagCode.PlaybackStartTime OrElse key = TagCode.PlaybackEndTime Then
                            Exit For
                        End If
                        ' When album ratings are auto-calculated, the stored text is ignored in
                        ' favour of the library statistics computed below.
                        If key = TagCode.RatingAlbum Then
                            If MusicBee.Settings.TaggingSettings.MetaData.AutoCalcAlbumRatings Then
                                Exit For
                            End If
                        ElseIf key = File.Tagging.CustomTags.InvolvedPeopleField AndAlso File.Tagging.CustomTags.InvolvedPeopleField <> TagCode.None Then
                            Return File.Tagging.GetNormalisedInvolvedPeopleList(Me.tagCodeAndValues(index).Value)
                        End If
                        Return Me.tagCodeAndValues(index).Value
                    End If
                Next
            End If
            Select Case key
                ' Virtual tag codes are evaluated from their naming templates, with -1 passed as
                ' the source file index.
                Case TagCode.Virtual1 To TagCode.Virtual5, TagCode.Virtual6 To TagCode.Virtual9, TagCode.Virtual10 To TagCode.Virtual16, TagCode.Virtual17 To TagCode.Virtual25
                    Return Me.VirtualTags(key, -1)
                ' Custom slots have no computed value, except the one assigned as the compilation
                ' field, which mirrors the compilation bit as '1' or ''.
                Case TagCode.Custom1 To TagCode.Custom5, TagCode.Custom6 To TagCode.Custom9, TagCode.Custom10 To TagCode.Custom16
                    If (key <> File.Tagging.CustomTags.CompilationFlagField) Then
                        Return ""
                    End If
                    Return (If(((Me.flags And FlagBits.Compilation) = FlagBits.Compilation), "1", ""))
                ' With classical display on and a Work tag present, the result is 'Work: '
                ' followed by the movement number through StringHelper.GetRomanNumeral plus '. ',
                ' then the movement name. A Work with no movement parts gives just the work.
                ' Otherwise the title is used, or DerivedTitle when it is empty.
                Case TagCode.DisplayTitle
                    Dim work As String
                    Dim movementText As String
                    If Not Me.ShowClassicialTags Then
                        If (Me.title.Length <= 0) Then
                            Return Me.DerivedTitle
                        End If
                        Return Me.title
                    End If
                    work = Me.GetTagValue(TagCode.Work)
                    If (work.Length = 0) Then
                        If (Me.title.Length <= 0) Then
                            Return Me.DerivedTitle
                        End If
                        Return Me.title
                    End If
                    movementText = StringHelper.GetRomanNumeral(Me.GetTagValue(TagCode.MovementNo))
                    If (movementText.Length > 0) Then
                        movementText = (movementText & ". ")
                    End If
                    movementText = (movementText & Me.GetTagValue(TagCode.MovementName))
                    If (movementText.Length = 0) Then
                        Return work
                    End If
                    Return (work & ": " & movementText)
                Case TagCode.AlbumUniqueId
                    Return Me.AlbumUniqueId.ToString()
                ' Reached only when no stored DiscNo text exists, so the result is the parsed
                ' number or an empty string.
                Case TagCode.DiscNo
                    If (Me.discNumber > 0) Then
                        Return Me.discNumber.ToString()
                    End If
                    Return ""
                Case TagCode.TrackNo
                    If (Me.trackNumber > 0) Then
                        Return Me.trackNumber.ToString()
                    End If
                    Return ""
                Case TagCode.Rating
                    Return StringHelper.GetRating1To5String(Me.Rating)
                Case TagCode.AlbumArtistTagged
                    Return nameLookup(Me.albumArtistId)
                ' Follows the same fallback chain as AlbumArtist (album artist, compilation value,
                ' artist, then the composer sort), mapping names through the sort tables. Any
                ' stored SortAlbumArtist text was already returned above.
                Case TagCode.SortAlbumArtist
                    Dim sortName As String = Nothing
                    If (Me.albumArtistId <> 0) Then
                        If MediaFileComparer.TryGetArtistSortMapping(Me.AlbumArtist, sortName) Then
                            Return sortName
                        End If
                        Return MediaFileComparer.GetSortName(nameLookup(Me.albumArtistId))
                    End If
                    If (MusicBee.Settings.AlbumGroupingOptions.GroupByCompilation AndAlso ((Me.flags And FlagBits.Compilation) = FlagBits.Compilation)) Then
                        Return MusicBee.Settings.AlbumGroupingOptions.CompilationValue
                    End If
                    If (Me.artistId <> 0) Then
                        If MediaFileComparer.TryGetArtistSortMapping(Me.Artist, sortName) Then
                            Return sortName
                        End If
                        Return MediaFileComparer.GetSortName(Me.Artist)
                    End If
                    ' Recurses through the indexer into the SortComposer case.
                    Return Tags(TagCode.SortComposer)
                Case TagCode.SortArtist
                    Dim sortArtist As String = Nothing
                    If MediaFileComparer.TryGetArtistSortMapping(Me.Artist, sortArtist) Then
                        Return sortArtist
                    End If
                    Return MediaFileComparer.GetSortName(Me.Artist)
                Case TagCode.SortAlbum
                    Dim sortAlbum As String = Nothing
                    If MediaFileComparer.TryGetAlbumSortMapping(Me.Album, sortAlbum) Then
                        Return sortAlbum
                    End If
                    Return MediaFileComparer.GetSortName(Me.Album)
                Case TagCode.SortComposer
                    Dim composerSort As String = Nothing
                    Dim composer As String = GetTagValue(TagCode.Composer)
                    If MediaFileComparer.TryGetComposerSortMapping(composer, composerSort) Then
                        Return composerSort
                    End If
                    Return MediaFileComparer.GetSortName(composer)
                Case TagCode.SortTitle
                    If ((Me.flags And FlagBits.HasSortTitle) = FlagBits.HasSortTitle) Then
                        Return GetTagValue(TagCode.SortTitle)
                    End If
                    Return MediaFileComparer.GetSortName(Me.title)
                ' Gives 'Artist - Title' when both exist, the title alone when there is no artist,
                ' the artist alone for a titled-less continuous stream, DerivedTitle when both are
                ' missing, and 'Artist - Unknown Title' otherwise.
                Case TagCode.ArtistAndTitle
                    If (Me.title.Length <> 0) Then
                        If (Me.Artist.Length = 0) Then
                            Return Me.title
                        End If
                        Return (Me.Artist & " - " & Me.title)
                    End If
                    If Me.IsContinuousStream Then
                        Return Me.Artist
                    End If
                    If (Me.Artist.Length = 0) Then
                        Return Me.DerivedTitle
                    End If
                    Return (Me.Artist & " - " & Localisation.GetTranslation("Main.msg.UnTi", "Unknown Title"))
                ' The disc-and-track prefix, e.g. '5. ' or a disc-prefixed form, is added only
                ' when there is a track number and an album. An empty title becomes the localised
                ' 'Unknown Title'.
                Case TagCode.TrackAndTitle
                    Dim trackPrefix As String
                    Dim trackTitle As String = Me.title
                    If ((Me.TrackNo = 0) OrElse (Me.Album.Length = 0)) Then
                        trackPrefix = ""
                    Else
                        trackPrefix = (Me.Tags(TagCode.DiscAndTrackNo) & ". ")
                    End If
                    If (trackTitle.Length = 0) Then
                        trackTitle = Localisation.GetTranslation("Main.msg.UnTi", "Unknown Title")
                    End If
                    Return (trackPrefix & trackTitle)
                ' No album gives an empty string. Otherwise the result is 'Album' or 'Album
                ' [yyyy]' using YearOnly, e.g. 'Blue [1971]'.
                Case TagCode.AlbumAndYear
                    If (Me.albumId = 0) Then
                        Return ""
                    End If
                    If (Me.yearId = 0) Then
                        Return Me.Album
                    End If
                    Return (Me.Album & " [" & Me.YearOnly & "]")
                Case TagCode.YearOnly
                    Return Me.YearOnly
                ' Takes the first three digits of the year and appends '0s', so '1987' gives
                ' '1980s'. Year text shorter than four characters gives an empty string.
                Case TagCode.Decade
                    Dim yearText As String = Me.YearOnly
                    If (yearText.Length < 4) Then
                        Return ""
                    End If
                    Return (yearText.Substring(0, 3) & "0s")
                Case TagCode.GenreCategory
                    Dim categoryGenre As String = Nothing
                    If Not GenreCategories.Mapping.TryGetValue(Me.Genre, categoryGenre) Then
                        categoryGenre = ""
                    End If
                    Return categoryGenre
                ' -1 ms is shown as 'Continuous' and 0 ms as blank. Anything else shows the
                ' adjusted duration, so cue-sheet tracks show their own length.
                Case TagCode.FileDuration
                    If (Me.Duration.MilliSeconds <> -1) Then
                        If (Me.Duration.MilliSeconds <> 0) Then
                            Return Me.DurationAdjusted.ToString()
                        End If
                        Return ""
                    End If
                    Return Localisation.GetTranslation("Main.msg.Continuous", "Continuous")
                Case TagCode.FileUrl
                    Return Me.Url.ToString()
                Case TagCode.FileName
                    Return Me.Url.Filename
                Case TagCode.FileSize
                    Return StringHelper.FileSizeToString(Me.FileSizeAdjusted)
                Case TagCode.FileChannels
                    ' Anything outside 1..10 maps to the unknown description held in slot 0 of
                    ' channelDescription.
                    If ((Me.Channels <= 0) OrElse (Me.Channels > 10)) Then
                        Return channelDescription(0)
                    End If
                    Return channelDescription(CInt(Me.Channels))
                Case TagCode.FileSampleRate
                    If (Me.SampleRate = 0) Then
                        Return Localisation.UnknownValue
                    End If
                    ' 44100 Hz is special-cased because the integer division below would show it
                    ' as 44. For example, 48000 gives '48 kHz' and 22050 gives '22 kHz'.
                    If (Me.SampleRate = 44100) Then
                        Return ("44.1 " & Localisation.GetTranslation("Main.msg.kHz", "kHz"))
                    End If
                    Return ((Me.SampleRate \ 1000).ToString("#,##0") & " " & Localisation.GetTranslation("Main.msg.kHz", "kHz"))
                Case TagCode.FileBitrate
                    ' With the setting on and a known encoding quality, e.g. 2, the bitrate is
                    ' replaced by 'V2'.
                    If (MusicBee.Settings.TaggingSettings.MetaData.ReplaceBitRateWithEncodingQuality AndAlso (Me.EncodingQuality >= 0)) Then
                        Return ("V" & Me.EncodingQuality.ToString())
                    End If
                    Return Me.Bitrate.ToString()
                Case TagCode.FileDateAdded
                    ' DateTime.MinValue means unset. Set dates are converted with ToLocalTime and
                    ' formatted with the environment's date format.
                    If Not (DateTime.Compare(Me.DateAdded, DateTime.MinValue) = 0) Then
                        Return Me.DateAdded.ToLocalTime().ToString(MusicBee.Settings.EnvironmentSettings.DateTimeFormat)
                    End If
                    Return ""
                ' Album statistics come from the library, keyed by AlbumUniqueId. Items with no
                ' album fall back to their own date added.
                Case TagCode.AlbumDateAdded
                    If (Me.albumId <> 0) Then
                        Dim albumDateAdded As Date = Library.Stats.AlbumDateAdded(Me.AlbumUniqueId)
                        If (DateTime.Compare(albumDateAdded, DateTime.MinValue) = 0) Then
                            Return ""
                        End If
                        Return albumDateAdded.ToLocalTime().ToString(MusicBee.Settings.EnvironmentSettings.DateTimeFormat)
                    End If
                    If (DateTime.Compare(Me.DateAdded, DateTime.MinValue) = 0) Then
                        Return ""
                    End If
                    Return Me.DateAdded.ToLocalTime().ToString(MusicBee.Settings.EnvironmentSettings.DateTimeFormat)
                ' As for album date added, but an unset date gives the localised unknown value
                ' instead of an empty string.
                Case TagCode.AlbumLastPlayed
                    If (Me.albumId <> 0) Then
                        Dim albumDateLastPlayed As Date = Library.Stats.AlbumDateLastPlayed(Me.AlbumUniqueId)
                        If (DateTime.Compare(albumDateLastPlayed, DateTime.MinValue) = 0) Then
                            Return Localisation.UnknownValue
                        End If
                        Return albumDateLastPlayed.ToLocalTime().ToString(MusicBee.Settings.EnvironmentSettings.DateTimeFormat)
                    End If
                    If (DateTime.Compare(Me.DateLastPlayed, DateTime.MinValue) = 0) Then
                        Return Localisation.UnknownValue
                    End If
                    Return Me.DateLastPlayed.ToLocalTime().ToString(MusicBee.Settings.EnvironmentSettings.DateTimeFormat)
                Case TagCode.FileEncodingQuality
                    If (Me.EncodingQuality < 0) Then
                        Return ""
                    End If
                    Return ("V" & Me.EncodingQuality)
                Case TagCode.FileLastPlayed
                    If Not (DateTime.Compare(Me.DateLastPlayed, DateTime.MinValue) = 0) Then
                        Return Me.DateLastPlayed.ToLocalTime().ToString(MusicBee.Settings.EnvironmentSettings.DateTimeFormat)
                    End If
                    Return Localisation.UnknownValue
                Case TagCode.FilePlayCount
                    Return Me.PlayCount.ToString()
                Case TagCode.FileSkipCount
                    Return Me.SkipCount.ToString()
                Case TagCode.FileDateModified
                    If Not (DateTime.Compare(Me.DateModified, DateTime.MinValue) = 0) Then
                        Return Me.DateModified.ToLocalTime().ToString(MusicBee.Settings.EnvironmentSettings.DateTimeFormat)
                    End If
                    Return Localisation.NaValue
                Case TagCode.RatingAlbum
                    If Not MusicBee.Settings.TaggingSettings.MetaData.AutoCalcAlbumRatings Then
                        Return ""
                    End If
                    ' Only meaningful with auto-calculated album ratings. Otherwise a stored
                    ' RatingAlbum pair would have been returned above, and no pair gives an empty
                    ' string.
                    Return Library.Stats.AlbumRating(Me.AlbumUniqueId).ToString()
                Case TagCode.AlbumTrackCount
                    Return Library.Stats.AlbumTrackCount(Me.AlbumUniqueId).ToString()
                Case TagCode.AlbumDuration
                    If (Me.Album.Length <> 0) Then
                        Return Library.Stats.AlbumDuration(Me.AlbumUniqueId).ToString()
                    End If
                    Return Me.DurationAdjusted.ToString()
                Case TagCode.AlbumComplete
                    If (Me.Album.Length <> 0) Then
                        Return Library.Stats.AlbumComplete(Me.AlbumUniqueId).ToString()
                    End If
                    Return ""
                Case TagCode.AlbumPlayed
                    If (Me.Album.Length > 0) Then
                        Select Case Library.Stats.AlbumPlayed(Me.AlbumUniqueId)
                            Case AlbumPlayedStatus.NotPlayed
                                Return "N"
                            Case AlbumPlayedStatus.Played
                                Return "Y"
                            Case AlbumPlayedStatus.Partial
                                Return "%"
                        End Select
                    End If
                    Return ""
                Case TagCode.ArtistTrackCount
                    Return Library.Stats.ArtistTrackCount(Me.Artist).ToString()
                Case TagCode.Playlists
                    Return Library.Playlists.GetAssociatedPlaylistNames(Me, False)
                ' Videos get 'EXT video file', streams 'format Stream', and audio files a codec
                ' name picked from the extension, with the tag format as a tie-breaker for MPEG-4
                ' containers and unknown extensions.
                Case TagCode.FileKind
                    If File.IsVideoFile(Me.Url) Then
                        Return (Me.Url.FilenameExtension.Substring(1).ToUpper() & " " & Localisation.GetTranslation("Main.msg.videofile", "video file"))
                    End If
                    ' A negative duration means a stream. Its FileFormat tag, if any, prefixes the
                    ' word 'Stream'.
                    If (Me.Duration.MilliSeconds < 0) Then
                        If (Me.Tags(TagCode.FileFormat).Length = 0) Then
                            Return Localisation.GetTranslation("Main.msg.Stream", "Stream")
                        End If
                        Return (Me.Tags(TagCode.FileFormat) & " " & Localisation.GetTranslation("Main.msg.Stream", "Stream"))
                    End If
                    Dim formatType As String
                    Dim extension As String = Me.Url.FilenameExtension.ToLower()

                    Select Case extension
                        Case ".mp3", ".mp1", ".mp2"
                            formatType = "MPEG"
                        Case ".aac", ".mp4", ".m4a", ".m4b"
                            If (Me.TagVersion = TagFormat.MpegAlac) Then
                                formatType = "ALAC"
                            Else
                                formatType = "AAC"
                            End If
                        Case ".wv"
                            formatType = "WavPack"
                        Case ".ogg", ".oga"
                            formatType = "OGG"
                        Case ".wav", ".cda"
                            formatType = "Wave"
                        Case ".mpc", ".mpp", ".mp+"
                            formatType = "MusePack"
                        Case ".ofr"
                            formatType = "OptimFROG"
                        ' For other extensions the tag format can identify the codec. Web urls and
                        ' files with no extension get the plain 'audio file' label, and everything
                        ' else uses the extension upper-cased without its dot.
                        Case Else
                            formatType = Me.Url.FilenameExtension
                            If (Me.TagVersion = TagFormat.MpegAac) Then
                                formatType = "AAC"
                            ElseIf (Me.TagVersion = TagFormat.Id3v23) Then
                                formatType = "MP3"
                            ElseIf (String.IsNullOrEmpty(formatType) OrElse Me.Url.Scheme = UrlScheme.Web) Then
                                Return Localisation.GetTranslation("Main.msg.AudioFile", "audio file")
                            Else
                                formatType = formatType.Substring(1).ToUpper()
                            End If
                    End Select
                    Return (formatType & " " & Localisation.GetTranslation("Main.msg.AudioFile", "audio file"))

                Case TagCode.FileExtension
                    Dim filenameExtension As String = Me.Url.FilenameExtension
                    If (filenameExtension.Length = 0) Then
                        Return ""
                    End If
                    Return filenameExtension.Substring(1)
                Case TagCode.FolderName
                    Return Me.Url.FolderPath.Name
                Case TagCode.FilePath
                    Return Me.Url.FolderPath.ToString()
                Case TagCode.FileTagVersion
                    Select Case Me.TagVersion
                        Case TagFormat.Id3v1
                            Return "ID3v1.1"
                        Case TagFormat.Ape2
                            Return "APEv2.0"
                        Case TagFormat.Id3V2
                            Return "ID3v2.2"
                        Case TagFormat.Id3v23
                            Return "ID3v2.3"
                        Case TagFormat.Id3V24
                            Return "ID3v2.4"
                        Case Else
                            Return Localisation.NaValue
                    End Select
                ' Decodes the stored offset: 9350 gives (9350 - 10000) / 100 = -6.5, shown as
                ' '-6.5 dB', and a positive result keeps its '+' sign. 0 means there is no value.
                Case TagCode.ReplayGainTrack
                    If (Me.trackGain = 0) Then
                        Return ""
                    End If
                    Return (((CInt(Me.trackGain) - 10000) / 100.0).ToString("+#0.0;-#0.0;0.0") & " " & Localisation.GetTranslation("Main.msg.dB", "dB"))
                Case TagCode.ReplayGainAlbum
                    If (Me.albumGain = 0) Then
                        Return ""
                    End If
                    Return (((CInt(Me.albumGain) - 10000) / 100.0).ToString("+#0.0;-#0.0;0.0") & " " & Localisation.GetTranslation("Main.msg.dB", "dB"))
                ' Stored as millisecond text and shown as a time point. Text that isn't an integer
                ' gives an empty string.
                Case TagCode.PlaybackStartTime, TagCode.PlaybackEndTime
                    Dim ms As Integer
                    If Not Integer.TryParse(GetTagValue(key), ms) Then
                        Return ""
                    End If
                    Return New TimePoint(ms).ToString(TimeFormatFlags.None)
                ' VideoKind already returns None for non-video urls, and None falls to the empty
                ' string here.
                Case TagCode.VideoKind
                    Select Case Me.VideoKind
                        Case MusicBee.Media.VideoKind.Video
                            Return Localisation.GetTranslation("Main.menu.Video", "Video")
                        Case MusicBee.Media.VideoKind.MusicVideo
                            Return Localisation.GetTranslation("Tag.msg.MVideo", "Music Video")
                        Case MusicBee.Media.VideoKind.Film
                            Return Localisation.GetTranslation("Tag.msg.Film", "Film")
                        Case MusicBee.Media.VideoKind.TVShow
                            Return Localisation.GetTranslation("Tag.msg.Show", "TV Show")
                        Case Else
                            Return ""
                    End Select
                Case TagCode.Category
                    Select Case Me.Category
                        Case MediaCategory.Music
                            Return Localisation.Music
                        Case MediaCategory.AudioBook
                            Return Localisation.Audiobooks
                        Case MediaCategory.Inbox
                            Return Localisation.Inbox
                        Case Else
                            Return Me.Category.ToString()
                    End Select
                Case TagCode.CompilationFlag
                    Return (If(((Me.flags And FlagBits.Compilation) = FlagBits.Compilation), "1", ""))
                ' Both bits give 'synched/unsynched', the unsynched bit alone gives 'unsynched',
                ' the synched bit alone gives 'synched', and DisableLyricsSearch with neither bit
                ' gives 'no lyrics'. Otherwise the result is empty.
                Case TagCode.HasLyrics
                    If ((Me.flags And FlagBits.HasUnsynchedLyrics) = FlagBits.HasUnsynchedLyrics) Then
                        If ((Me.flags And FlagBits.HasSynchedLyrics) = 0) Then
                            Return Localisation.GetTranslation("Main.msg.Y[u", "Y [unsynched]")
                        End If
                        Return Localisation.GetTranslation("Main.msg.Y[s", "Y [synched/unsynched]")
                    End If
                    If ((Me.flags And FlagBits.DisableLyricsSearch) <> FlagBits.DisableLyricsSearch) Then
                        If ((Me.flags And FlagBits.HasSynchedLyrics) = 0) Then
                            Return ""
                        End If
                        Return Localisation.GetTranslation("Main.msg.Y[s.2", "Y [synched]")
                    End If
                    Return Localisation.GetTranslation("Main.msg.N[Nlyr", "N [no lyrics]")
                Case TagCode.ArtistTouring
                    Return (If(((Me.flags And FlagBits.ArtistTouring) = FlagBits.ArtistTouring), "Y", ""))
                Case TagCode.ShowMovement
                    Return (If(Not Me.ShowClassicialTags, "", "1"))
                ' Multi-value forms come from the split helper tags, joined with '; ' and with the
                ' control-character prefixes removed.
                Case TagCode.Genres
                    Return Me.GetMultiValue(TagCode.Genre, True)
                Case TagCode.Artists
                    Return Me.GetMultiValue(TagCode.Artist, True)
                ' Each role-specific code lists only the artists whose parsed role matches, joined
                ' with '; '.
                Case TagCode.ArtistsWithArtistRole
                    Return Me.GetArtistTagValues(ArtistRole.Artist)
                Case TagCode.ArtistsWithPerformerRole
                    Return Me.GetArtistTagValues(ArtistRole.Performer)
                Case TagCode.ArtistsWithGuestRole
                    Return Me.GetArtistTagValues(ArtistRole.Guest)
                Case TagCode.ArtistsWithRemixerRole
                    Return Me.GetArtistTagValues(ArtistRole.Remixer)
            End Select
            Return ""
        End Get
        Set(ByVal value As String)
            ' Id-backed fields and the compilation flag are held only in fields and return early.
            ' Every other code also lands in the extra-tag array via SetTextValue, after the flag
            ' or number bookkeeping below.
            Select Case key
                Case TagCode.Title
                    Me.title = If((value Is Nothing), "", value)
                    Return
                Case TagCode.Artist
                    ' Nothing or an empty string yields id 0 from the lookup, which clears the
                    ' field. Any other text is interned and its id is stored.
                    Me.artistId = nameLookup.Set(value)
                    Return
                ' AlbumArtistTagged writes the same field as AlbumArtist. Reading AlbumArtist adds
                ' fallbacks, while reading AlbumArtistTagged returns only the stored name.
                Case TagCode.AlbumArtist, TagCode.AlbumArtistTagged
                    Me.albumArtistId = nameLookup.Set(value)
                    Return
                Case TagCode.Album
                    Me.albumId = albumLookup.Set(value)
                    Return
                Case TagCode.Year
                    Me.yearId = CUShort(yearLookup.Set(value))
                    Return
                Case TagCode.Genre
                    Me.genreId = CUShort(genreLookup.Set(value))
                    Return
                Case TagCode.CompilationFlag
                    If (value = "1") Then
                        Me.flags = (Me.flags Or FlagBits.Compilation)
                    Else
                        Me.flags = (Me.flags And Not FlagBits.Compilation)
                    End If
                    Return
            End Select
            Select Case key
                ' An empty value clears the number. A clean number like '7' is kept in discNumber,
                ' and its text entry is blanked by passing an empty string on. Text like '07' or
                ' '3/12' sets -1 and is stored, so it reads back unchanged.
                Case TagCode.DiscNo
                    If String.IsNullOrEmpty(value) Then
                        Me.discNumber = 0
                    ElseIf ((value.Chars(0) = "0"c) OrElse Not SByte.TryParse(value, Me.discNumber)) Then
                        Me.discNumber = -1
                    Else
                        value = ""
                    End If
                Case TagCode.TrackNo
                    If String.IsNullOrEmpty(value) Then
                        Me.trackNumber = 0
                    ElseIf ((value.Chars(0) = "0"c) OrElse Not SByte.TryParse(value, Me.trackNumber)) Then
                        Me.trackNumber = -1
                    Else
                        value = ""
                    End If
                ' Writing lyrics marks them as cached, which stops SearchableLyrics from
                ' overwriting them until RemoveLyrics clears the flag.
                Case TagCode.Lyrics, TagCode.SynchronisedLyrics
                    Me.flags = (Me.flags Or FlagBits.LyricsCached)
                ' A non-empty cue sheet turns the item into a virtual track and an empty one turns
                ' it back. The text itself is still stored below.
                Case TagCode.FileCueSheet
                    If Not String.IsNullOrEmpty(value) Then
                        Me.flags = (Me.flags Or FlagBits.IsVirtualFile)
                    Else
                        Me.flags = (Me.flags And Not FlagBits.IsVirtualFile)
                    End If
                Case TagCode.SortArtist
                    If Not String.IsNullOrEmpty(value) Then
                        Me.flags = (Me.flags Or FlagBits.HasSortArtist)
                    Else
                        Me.flags = (Me.flags And Not FlagBits.HasSortArtist)
                    End If
                Case TagCode.SortAlbumArtist
                    If Not String.IsNullOrEmpty(value) Then
                        Me.flags = (Me.flags Or FlagBits.HasSortAlbumArtist)
                    Else
                        Me.flags = (Me.flags And Not FlagBits.HasSortAlbumArtist)
                    End If
                Case TagCode.SortComposer
                    If Not String.IsNullOrEmpty(value) Then
                        Me.flags = (Me.flags Or FlagBits.HasSortComposer)
                    Else
                        Me.flags = (Me.flags And Not FlagBits.HasSortComposer)
                    End If
                Case TagCode.SortTitle
                    If Not String.IsNullOrEmpty(value) Then
                        Me.flags = (Me.flags Or FlagBits.HasSortTitle)
                    Else
                        Me.flags = (Me.flags And Not FlagBits.HasSortTitle)
                    End If
                Case TagCode.ShowMovement
                    If Not String.IsNullOrEmpty(value) Then
                        Me.flags = (Me.flags Or FlagBits.ShowClassicialTags)
                    Else
                        Me.flags = (Me.flags And Not FlagBits.ShowClassicialTags)
                    End If
                ' A custom slot configured as the compilation field drives the compilation bit as
                ' well as being stored as text.
                Case File.Tagging.CustomTags.CompilationFlagField
                    If (value = "1") Then
                        Me.flags = (Me.flags Or FlagBits.Compilation)
                    Else
                        Me.flags = (Me.flags And Not FlagBits.Compilation)
                    End If
            End Select
            ' Every case that didn't return above ends here, so the stored pair and any flag
            ' change always happen together.
            Me.SetTextValue(key, value)
        End Set
    End Property

    ''' <summary>
    ''' Updates the first pair with this code in place, even to an empty value, so blanked entries
    ''' stay as placeholders. A new pair is appended, growing the array by one, only for non-empty
    ''' text, and no array is ever created just to hold an empty value.
    ''' </summary>
    Private Sub SetTextValue(ByVal key As TagCode, ByVal value As String)
        If (Me.tagCodeAndValues Is Nothing) Then
            If String.IsNullOrEmpty(value) Then
                Return
            End If
            Me.tagCodeAndValues = New TagCodeValuePair() {New TagCodeValuePair(key, value)}
        Else
            Dim lastIndex As Integer = (Me.tagCodeAndValues.Length - 1)
            Dim i As Integer = 0
            Do While (i <= lastIndex)
                If (Me.tagCodeAndValues(i).Code = key) Then
                    ' Nothing is stored as an empty string so that readers can call Length without
                    ' a null check.
                    Me.tagCodeAndValues(i).Value = If((value Is Nothing), "", value)
                    Return
                End If
                i += 1
            Loop
            If Not String.IsNullOrEmpty(value) Then
                Array.Resize(Me.tagCodeAndValues, (Me.tagCodeAndValues.Length + 1))
                Me.tagCodeAndValues(Me.tagCodeAndValues.Length - 1) = New TagCodeValuePair(key, value)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keys used for grouping and comparison: the lookup-table comparable forms for artist and
    ''' album, normalised names for composer and original artist, and for title the sort-title text
    ''' when it exists and sort tags aren't disabled. Any other code gives Nothing, not an empty
    ''' string.
    ''' </summary>
    Public ReadOnly Property ComparableValue(ByVal key As TagCode) As String
        Get
            Select Case key
                Case TagCode.Artist
                    Return nameLookup.ComparableValue(Me.artistId)
                Case TagCode.AlbumArtist
                    Return Me.ComparableAlbumArtist
                Case TagCode.Album
                    Return albumLookup.ComparableValue(Me.albumId)
                Case TagCode.Composer
                    Return MediaFileComparer.GetComparableArtistName(GetTagValue(TagCode.Composer))
                Case TagCode.Title
                    If ((Me.flags And FlagBits.HasSortTitle) = FlagBits.HasSortTitle) AndAlso Not MusicBee.Settings.GuiSettings.Sort.DisableSortAsTags Then
                        Return GetTagValue(TagCode.SortTitle)
                    End If
                    Return MediaFileComparer.GetComparableValue(Me.title)
                Case TagCode.OriginalArtist
                    Return MediaFileComparer.GetComparableArtistName(GetTagValue(TagCode.OriginalArtist))
            End Select
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Same fallback chain as AlbumArtist (album artist, compilation value when grouping by
    ''' compilation, artist, then composer), but returning the lookup tables' comparable forms. The
    ''' composer is returned as raw text.
    ''' </summary>
    Private ReadOnly Property ComparableAlbumArtist As String
        Get
            If (Me.albumArtistId <> 0) Then
                Return nameLookup.ComparableValue(Me.albumArtistId)
            End If
            If (MusicBee.Settings.AlbumGroupingOptions.GroupByCompilation AndAlso ((Me.flags And FlagBits.Compilation) = FlagBits.Compilation)) Then
                Return MusicBee.Settings.AlbumGroupingOptions.CompilationValue
            End If
            If (Me.artistId <> 0) Then
                Return nameLookup.ComparableValue(Me.artistId)
            End If
            Return Me.GetTagValue(TagCode.Composer)
        End Get
    End Property

    ''' <summary>
    ''' Sort keys with this precedence: an explicit sort tag first, then the caller's mapping
    ''' dictionary if one is passed (otherwise the global sort mappings), then a sort name derived
    ''' from the display name. Each pair of codes, such as Artist and SortArtist, gives the same
    ''' result, and codes with no case give Nothing.
    ''' </summary>
    Public ReadOnly Property ComparableSortValue(ByVal key As TagCode, Optional ByVal artistSortMappingLookup As Dictionary(Of String, String) = Nothing) As String
        Get
            Select Case key
                Case TagCode.Artist, TagCode.SortArtist
                    Dim artistName As String
                    Dim sortArtist As String = Nothing
                    If ((Me.flags And FlagBits.HasSortArtist) = FlagBits.HasSortArtist) Then
                        Return GetTagValue(TagCode.SortArtist)
                    End If
                    artistName = nameLookup(Me.artistId)
                    ' A supplied dictionary replaces the global mapping entirely, so a miss there
                    ' goes straight to GetSortName.
                    If (artistSortMappingLookup IsNot Nothing) Then
                        If artistSortMappingLookup.TryGetValue(artistName, sortArtist) Then
                            Return sortArtist
                        End If
                    ElseIf MediaFileComparer.TryGetArtistSortMapping(artistName, sortArtist) Then
                        Return sortArtist
                    End If
                    Return MediaFileComparer.GetSortName(artistName)
                Case TagCode.AlbumArtist, TagCode.SortAlbumArtist
                    Dim sortComparableAlbumArtist As String = Nothing
                    Dim sortComparableArtist As String
                    If ((Me.flags And FlagBits.HasSortAlbumArtist) <> 0) Then
                        Return GetTagValue(TagCode.SortAlbumArtist)
                    End If
                    If (Me.albumArtistId <> 0) Then
                        Dim albumArtistName As String = nameLookup(Me.albumArtistId)
                        If (artistSortMappingLookup IsNot Nothing) Then
                            If artistSortMappingLookup.TryGetValue(albumArtistName, sortComparableAlbumArtist) Then
                                Return sortComparableAlbumArtist
                            End If
                        ElseIf MediaFileComparer.TryGetArtistSortMapping(albumArtistName, sortComparableAlbumArtist) Then
                            Return sortComparableAlbumArtist
                        End If
                        Return MediaFileComparer.GetSortName(albumArtistName)
                    End If
                    If (MusicBee.Settings.AlbumGroupingOptions.GroupByCompilation AndAlso ((Me.flags And FlagBits.Compilation) = FlagBits.Compilation)) Then
                        Return MusicBee.Settings.AlbumGroupingOptions.CompilationValue
                    End If
                    ' Album artist falls back to the artist sort key and, if that is empty, to the
                    ' composer sort key, mirroring the AlbumArtist property.
                    sortComparableArtist = Me.ComparableSortValue(TagCode.Artist, artistSortMappingLookup)
                    If (sortComparableArtist.Length > 0) Then
                        Return sortComparableArtist
                    End If
                    Return Me.ComparableSortValue(TagCode.Composer, artistSortMappingLookup)

                Case TagCode.Album, TagCode.SortAlbum
                    Dim sortAlbum As String

                    ' SortAlbum has no flag bit, so whether it is present is tested by the length
                    ' of its text.
                    sortAlbum = GetTagValue(TagCode.SortAlbum)
                    If sortAlbum.Length > 0 Then
                        Return sortAlbum
                    End If

                    Dim albumName As String = albumLookup(Me.albumId)

                    If MediaFileComparer.TryGetAlbumSortMapping(albumName, sortAlbum) Then
                        Return sortAlbum
                    End If

                    Return MediaFileComparer.GetSortName(albumName)
                Case TagCode.Composer, TagCode.SortComposer
                    Dim composerSort As String = Nothing
                    If ((Me.flags And FlagBits.HasSortComposer) = FlagBits.HasSortComposer) Then
                        Return GetTagValue(TagCode.SortComposer)
                    End If
                    Dim composerName As String = GetTagValue(TagCode.Composer)
                    If (artistSortMappingLookup IsNot Nothing) Then
                        ' Composer mappings in the dictionary can be keyed with a 'composer:'
                        ' prefix, which is tried before the plain name.
                        If (artistSortMappingLookup.TryGetValue(("composer:" & composerName), composerSort) OrElse artistSortMappingLookup.TryGetValue(composerName, composerSort)) Then
                            Return composerSort
                        End If
                    ElseIf MediaFileComparer.TryGetComposerSortMapping(composerName, composerSort) Then
                        Return composerSort
                    End If
                    ' Unlike the other keys, an unmapped composer is returned as it is, not passed
                    ' through GetSortName.
                    Return composerName
                Case TagCode.Title, TagCode.SortTitle
                    If ((Me.flags And FlagBits.HasSortTitle) = FlagBits.HasSortTitle) Then
                        Return GetTagValue(TagCode.SortTitle)
                    End If
                    Return MediaFileComparer.GetSortName(Me.title)
            End Select
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Returns only explicitly tagged sort values, with no mappings or derivation, and Nothing when
    ''' there is none. For AlbumArtist, a missing SortAlbumArtist falls back to the artist's sort
    ''' tag.
    ''' </summary>
    Public ReadOnly Property CustomSortValue(ByVal key As TagCode) As String
        Get
            Select Case key
                Case TagCode.Artist
                    If ((Me.flags And FlagBits.HasSortArtist) = FlagBits.HasSortArtist) Then
                        Return GetTagValue(TagCode.SortArtist)
                    End If
                Case TagCode.AlbumArtist
                    If ((Me.flags And FlagBits.HasSortAlbumArtist) = FlagBits.HasSortAlbumArtist) Then
                        Return GetTagValue(TagCode.SortAlbumArtist)
                    End If
                    If ((Me.flags And FlagBits.HasSortArtist) = FlagBits.HasSortArtist) Then
                        Return GetTagValue(TagCode.SortArtist)
                    End If
                Case TagCode.Album
                    Dim sortAlbum As String
                    sortAlbum = GetTagValue(TagCode.SortAlbum)
                    If sortAlbum.Length > 0 Then
                        Return sortAlbum
                    End If
                Case TagCode.Composer
                    If ((Me.flags And FlagBits.HasSortComposer) = FlagBits.HasSortComposer) Then
                        Return GetTagValue(TagCode.SortComposer)
                    End If
                Case TagCode.Title
                    If ((Me.flags And FlagBits.HasSortTitle) = FlagBits.HasSortTitle) Then
                        Return GetTagValue(TagCode.SortTitle)
                    End If
            End Select
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Rating is filtered on its raw number (-1 or 0..100), not on the 1-to-5 text the indexer
    ''' shows. Every other code uses the indexer.
    ''' </summary>
    Public ReadOnly Property FilterValue(ByVal key As TagCode) As String
        Get
            If (key <> TagCode.Rating) Then
                Return Me.Tags(key)
            End If
            Return Me.Rating.ToString()
        End Get
    End Property

    ''' <summary>
    ''' Maps a custom-tag slot index to its TagCode and goes through the indexer. On write, index -1
    ''' is ignored.
    ''' </summary>
    Public Property CustomTags(ByVal index As Integer) As String
        Get
            Return Me.Tags(File.Tagging.CustomTags.GetTagCode(index))
        End Get
        Set(ByVal value As String)
            If (index <> -1) Then
                Me.Tags(File.Tagging.CustomTags.GetTagCode(index)) = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads the stored text directly, skipping every computed value, and returns the last matching
    ''' pair even when it is blank. For podcast episodes, the release-date slot reads the episode
    ''' date instead.
    ''' </summary>
    Public ReadOnly Property CustomTags(ByVal index As Integer, ByVal rawValue As Boolean) As String
        Get
            Dim code As TagCode
            Dim i As Integer
            If (Me.tagCodeAndValues IsNot Nothing) Then
                code = File.Tagging.CustomTags.GetTagCode(index)
                If ((index = File.Tagging.CustomTags.ReleaseDateTimeIndex) AndAlso TypeOf Me Is PodcastEpisode) Then
                    code = TagCode.EpisodeDate
                End If
                i = (Me.tagCodeAndValues.Length - 1)
                Do While (i >= 0)
                    If (Me.tagCodeAndValues(i).Code = code) Then
                        Return Me.tagCodeAndValues(i).Value
                    End If
                    i -= 1
                Loop
            End If
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Evaluates virtual-tag template index (0 to 24) against this file. The builders and rule sets
    ''' are thread-static, so each thread evaluates with its own 25 buffers, and they are rebuilt
    ''' whenever the custom-tag version is higher than the one cached on that thread.
    ''' </summary>
    Public ReadOnly Property VirtualTags(ByVal index As Integer, ByVal sourceFileIndex As Integer) As String
        Get
            Dim virtualTagValue As StringBuilder
            Dim virtualNamingRule As NamingRule()
            If (File.Tagging.CustomTagsVerison > virtualTagsVerison) Then
                virtualTagValues = New StringBuilder(24) {}
                virtualNamingRules = New NamingRule(24)() {}
                Dim i As Integer = 0
                Do While (i <= 24)
                    virtualTagValues(i) = New StringBuilder(256)
                    virtualNamingRules(i) = File.Tagging.VirtualTags.TagMappingTemplate(i).Rules
                    i += 1
                Loop
                virtualTagsVerison = File.Tagging.CustomTagsVerison
            End If
            virtualTagValue = virtualTagValues(index)
            ' Cleared instead of replaced, so the builder's capacity is reused across calls. The
            ' string returned is a fresh copy.
            virtualTagValue.Length = 0
            virtualNamingRule = virtualNamingRules(index)
            Dim position As Integer = 0
            NamingConvention.GetFormatedValue(virtualNamingRule, Me, sourceFileIndex, NamingFieldFormat.FormatNoFill, False, virtualTagValue, position)
            Return virtualTagValue.ToString()
        End Get
    End Property

    ''' <summary>
    ''' Translates a virtual-tag code to its template index through the table built in the shared
    ''' constructor.
    ''' </summary>
    Public ReadOnly Property VirtualTags(ByVal key As TagCode, ByVal sourceFileIndex As Integer) As String
        Get
            Return Me.VirtualTags(virtualTagMapping(CInt(key)), sourceFileIndex)
        End Get
    End Property

    ''' <summary>
    ''' Stored as an SByte. Values below 0 become -1 (unrated) and values above 100 become 100, so
    ''' 150 gives 100 and -5 gives -1.
    ''' </summary>
    Public Property Rating As Integer
        Get
            Return Me.ratingValue
        End Get
        Set(ByVal value As Integer)
            If (value < 0) Then
                Me.ratingValue = -1
            ElseIf (value > 100) Then
                Me.ratingValue = 100
            Else
                Me.ratingValue = CSByte(value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Fallback title taken from the url. It is empty for continuous streams, normally the file
    ''' name without its extension, and the whole url when there is no file name or the name
    ''' contains a query string ('?').
    ''' </summary>
    Public ReadOnly Property DerivedTitle As String
        Get
            Dim titleFromUrl As String
            If (Me.IsContinuousStream) Then
                Return ""
            End If
            titleFromUrl = Me.Url.FilenameWithoutExtension
            If String.IsNullOrEmpty(titleFromUrl) Then
                If Me.Url.IsEmpty Then
                    Return ""
                End If
                Return Me.Url.ToString()
            End If
            If (titleFromUrl.IndexOf("?"c) <> -1) Then
                Return CStr(Me.Url)
            End If
            Return titleFromUrl
        End Get
    End Property

    ''' <summary>
    ''' Uses the file name as the title. When no artist is set, the name is split at the first ' -
    ''' ', so 'Some Artist - Song' gives artist 'Some Artist' and title 'Song'.
    ''' </summary>
    Public Sub SetArtistAndTitleFromFilename()
        Dim fileTitle As String = Me.Url.FilenameWithoutExtension
        Me.Tags(TagCode.Title) = fileTitle
        If (Me.Tags(TagCode.Artist).Length = 0) Then
            Dim index As Integer = fileTitle.IndexOf(" - ", StringComparison.Ordinal)
            If (index <> -1) Then
                Me.Tags(TagCode.Artist) = fileTitle.Substring(0, index)
                Me.Tags(TagCode.Title) = fileTitle.Substring(index + 3)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Changing status also clears the explicit alert text, so Alert and AlertMessage fall back to
    ''' status-based values.
    ''' </summary>
    Public Sub SetStatus(ByVal status As MediaFileStatus)
        Me.Status = status
        Me.Tags(TagCode.StatusAlert) = ""
    End Sub

    ''' <summary>
    ''' The top three bits of data (mask 0xE0000000), so the values are 0..7. The setter keeps the
    ''' lower 29 bits (mask 0x1FFFFFFF) untouched.
    ''' </summary>
    Public Property MediaType As MediaType
        Get
            Return CType(((Me.data And 3758096384UI) >> 29), MediaType)
        End Get
        Set(ByVal value As MediaType)
            Me.data = ((Me.data And 536870911UI) Or (CUInt(value) << 29))
        End Set
    End Property

    ''' <summary>
    ''' A DateAdded whose tick count isn't a multiple of 1,000,000 (0.1 s) reads True. Setting False
    ''' truncates to that boundary, e.g. ticks ending 1234567 become ...1000000, while setting True
    ''' changes nothing.
    ''' </summary>
    Public Property DateAddedResetAllowed As Boolean
        Get
            Return ((Me.DateAdded.Ticks Mod 1000000) <> 0)
        End Get
        Set(ByVal value As Boolean)
            If Not (value) Then
                Me.DateAdded = New DateTime(((Me.DateAdded.Ticks \ 1000000) * 1000000))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Joint stereo and dual count as two channels. Other modes use the enum value as the count,
    ''' and the setter stores the number straight back as a mode.
    ''' </summary>
    Public Property ChannelCount As Integer
        Get
            Select Case Me.Channels
                Case ChannelMode.JointStereo, ChannelMode.Dual
                    Return 2
            End Select
            Return CInt(Me.Channels)
        End Get
        Set(ByVal value As Integer)
            Me.Channels = CType(value, ChannelMode)
        End Set
    End Property

    ''' <summary>
    ''' Narrows the duration to playback start/end when either is set. Start 30000 with end 90000
    ''' gives 60000 ms, a missing end uses the full duration, end ≤ start gives zero, and continuous
    ''' streams are returned unchanged.
    ''' </summary>
    Public ReadOnly Property DurationAdjusted As Duration
        Get
            Dim startPoint As Integer
            Dim endPoint As Integer
            If ((Me.Duration.MilliSeconds = -1) OrElse ((Me.GetTagValue(TagCode.PlaybackStartTime).Length = 0) AndAlso (Me.GetTagValue(TagCode.PlaybackEndTime).Length = 0))) Then
                Return Me.Duration
            End If
            If Not Integer.TryParse(Me.GetTagValue(TagCode.PlaybackStartTime), startPoint) Then
                startPoint = 0
            End If
            If Not Integer.TryParse(Me.GetTagValue(TagCode.PlaybackEndTime), endPoint) Then
                endPoint = Me.Duration.MilliSeconds
            End If
            If (endPoint <= startPoint) Then
                Return MusicBee.Duration.Zero
            End If
            Return New Duration((endPoint - startPoint))
        End Get
    End Property

    ''' <summary>
    ''' Sizes up to Integer.MaxValue (2,147,483,647) live in FileSize. Larger ones, e.g.
    ''' 3,000,000,000, set FileSize to -1 and are held as the text '3000000000' in the FileSize tag;
    ''' unparsable text reads as 0.
    ''' </summary>
    Public Property FileSizeInBytes As Long
        Get
            If (Me.FileSize <> -1) Then
                Return Me.FileSize
            End If
            Dim size As Long
            If Not Long.TryParse(Me.Tags(TagCode.FileSize), size) Then
                Return 0
            End If
            Return size
        End Get
        Set(ByVal value As Long)
            If (value <= Integer.MaxValue) Then
                Me.FileSize = CInt(value)
                ' Blanks any earlier oversize text, so the field and the tag never both hold a
                ' size.
                Me.Tags(TagCode.FileSize) = ""
                Return
            End If
            Me.FileSize = -1
            Me.Tags(TagCode.FileSize) = value.ToString()
        End Set
    End Property

    ''' <summary>
    ''' For cue-sheet tracks, the file size is scaled by the share of the duration the track covers.
    ''' For example, 60,000,000 bytes over 600,000 ms with a 120,000 ms track gives 12,000,000;
    ''' ordinary files, or a zero duration, return the whole size.
    ''' </summary>
    Public ReadOnly Property FileSizeAdjusted As Long
        Get
            If (Me.FileSize <> -1) Then
                If Not Me.IsVirtualFile OrElse Me.Duration.MilliSeconds = 0 Then
                    Return Me.FileSize
                End If
                Return CLng(CDbl(Me.FileSize) / CDbl(Me.Duration.MilliSeconds) * Me.DurationAdjusted.MilliSeconds)
            End If
            Dim size As Long
            ' IndexOf skips blank entries, so a cleared oversize tag gives 0 instead of a parse
            ' attempt.
            If Me.IndexOf(TagCode.FileSize) = -1 OrElse Not Long.TryParse(Me.Tags(TagCode.FileSize), size) Then
                Return 0
            End If
            If Not Me.IsVirtualFile OrElse Me.Duration.MilliSeconds = 0 Then
                Return size
            End If
            Return CLng(CDbl(size) / CDbl(Me.Duration.MilliSeconds) * Me.DurationAdjusted.MilliSeconds)
        End Get
    End Property

    ''' <summary>
    ''' The low 24 bits of data, up to 16,777,215 Hz. The setter masks the value to those bits and
    ''' keeps the upper 8 bits (mask 0xFF000000).
    ''' </summary>
    Public Property SampleRate As Integer
        Get
            Return CInt(Me.data And 16777215UI)
        End Get
        Set(ByVal value As Integer)
            Me.data = (Me.data And 4278190080UI) Or CUInt(value And 16777215L)
        End Set
    End Property

    ''' <summary>
    ''' Stored as value + 1 in bits 24-27, so -1 (unknown) is 0 and V0..V10 are 1..11. Out-of-range
    ''' input is stored as -1, and mask 0xF0FFFFFF clears only those four bits before writing.
    ''' </summary>
    Public Property EncodingQuality As Integer
        Get
            Return CInt((Me.data >> 24) And 15UI) - 1
        End Get
        Set(ByVal value As Integer)
            If value < -1 OrElse value > 10 Then
                value = -1
            End If
            Me.data = (Me.data And 4043309055UI) Or CUInt(((value + 1) And 15) << 24)
        End Set
    End Property

    ''' <summary>
    ''' Stored as a one-letter code in the VideoKind tag: 'S', 'F' or 'M'. Non-video urls always
    ''' read None, and any other or empty code reads as plain Video. The setter writes an empty code
    ''' for Video and None.
    ''' </summary>
    Public Property VideoKind As VideoKind
        Get
            If Not File.IsVideoFile(Me.Url) Then
                Return MusicBee.Media.VideoKind.None
            End If
            Select Case GetTagValue(TagCode.VideoKind)
                Case "S"
                    Return MusicBee.Media.VideoKind.TVShow
                Case "F"
                    Return MusicBee.Media.VideoKind.Film
                Case "M"
                    Return MusicBee.Media.VideoKind.MusicVideo
                Case Else
                    Return MusicBee.Media.VideoKind.Video
            End Select
        End Get
        Set(ByVal value As VideoKind)
            Select Case value
                Case MusicBee.Media.VideoKind.TVShow
                    Me.Tags(TagCode.VideoKind) = "S"
                Case MusicBee.Media.VideoKind.Film
                    Me.Tags(TagCode.VideoKind) = "F"
                Case MusicBee.Media.VideoKind.MusicVideo
                    Me.Tags(TagCode.VideoKind) = "M"
                Case Else
                    Me.Tags(TagCode.VideoKind) = ""
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Grouping key for albums, also used as the key for library album statistics. It is built from
    ''' folder hashes when grouping by folder; otherwise it combines the album's case-insensitive id
    ''' with an artist or composer part and up to two optional extra fields.
    ''' </summary>
    Public ReadOnly Property AlbumUniqueId As Long
        Get
            Dim additionalHash As Long
            Dim albumHash As Long

            If (MusicBee.Settings.AlbumGroupingOptions.GroupByFolder) Then
                Dim folder As FolderLocation = Me.Url.FolderPath
                ' The case-insensitive hash of the full folder path fills the upper 32 bits, and
                ' the hash of the folder name, with its sign bit masked off, fills the lower 32.
                Return (CLng(System.StringComparer.OrdinalIgnoreCase.GetHashCode(CStr(folder))) << 32) Or (System.StringComparer.OrdinalIgnoreCase.GetHashCode(folder.Name) And Integer.MaxValue)
            End If

            ' CaseInsensitiveId gives case variants of an album name the id of the first spelling
            ' seen, so they group together.
            albumHash = albumLookup.CaseInsensitiveId(Me.albumId)
            If MusicBee.Settings.AlbumGroupingOptions.ExcludeArtist Then
                additionalHash = albumHash
            ElseIf (Me.albumArtistId <> 0) Then
                ' The artist's case-insensitive id is shifted 20 bits and ORed with the album id,
                ' so the same album title under different artists gives different keys.
                additionalHash = (CLng(nameLookup.CaseInsensitiveId(albumArtistId)) << 20) Or (albumHash)
            ElseIf (MusicBee.Settings.AlbumGroupingOptions.GroupByCompilation AndAlso ((Me.flags And FlagBits.Compilation) = FlagBits.Compilation)) Then
                additionalHash = albumHash
            ElseIf (Me.artistId <> 0) Then
                additionalHash = (CLng(nameLookup.CaseInsensitiveId(artistId)) << 20) Or (albumHash)
            Else
                additionalHash = (CLng(System.StringComparer.OrdinalIgnoreCase.GetHashCode(Me.Tags(TagCode.Composer))) << 20) Or (albumHash)
            End If

            ' Optional extra grouping fields: the first is ORed in at bit 40 and the second XORed
            ' in at bit 48. Hash bits shifted past bit 63 are dropped.
            If (MusicBee.Settings.AlbumGroupingOptions.Field1 <> 0) Then
                additionalHash = (additionalHash Or (CLng(System.StringComparer.OrdinalIgnoreCase.GetHashCode(Me.Tags(MusicBee.Settings.AlbumGroupingOptions.Field1))) << 40))
            End If

            If (MusicBee.Settings.AlbumGroupingOptions.Field2 <> 0) Then
                additionalHash = (additionalHash Xor (CLng(System.StringComparer.OrdinalIgnoreCase.GetHashCode(Me.Tags(MusicBee.Settings.AlbumGroupingOptions.Field2))) << 48))
            End If
            Return additionalHash
        End Get
    End Property

    Public Function GetPictures() As List(Of Picture)
        Return ArtworkCollection.GetPictures(Me)
    End Function

    ''' <summary>
    ''' Uses the first artwork entry's description, with its data fetched separately. Returns
    ''' Nothing when there is no artwork.
    ''' </summary>
    Public Function GetPrimaryPicture() As Picture
        If (Me.Artwork.Count = 0) Then
            Return Nothing
        End If
        Dim picture As Picture = New Picture(Me.Artwork(0), Nothing)
        picture.Data = Me.GetPrimaryPictureData()
        Return picture
    End Function

    Public Function GetPrimaryPictureData() As BufferedData
        Dim pictureData As BufferedData = Nothing
        If Not (ArtworkCollection.TryGetPrimaryPictureData(Me, pictureData)) Then
            Return Nothing
        End If
        Return pictureData
    End Function

    Public Function GetPrimaryPictureImage() As Win32.SynchronisedBitmap
        Dim bitmap As Win32.SynchronisedBitmap = Nothing
        If Not (ArtworkCollection.TryGetPrimaryPictureImage(Me, bitmap)) Then
            Return Nothing
        End If
        Return bitmap
    End Function

    Public Function TryGetPrimaryPictureImage(ByRef image As Win32.SynchronisedBitmap) As Boolean
        Return ArtworkCollection.TryGetPrimaryPictureImage(Me, image)
    End Function

    ''' <summary>
    ''' Undoes tag edits from a before-image: tags, rating, gains and artwork come back from
    ''' fromFile, and the cached thumbnail is dropped. Technical fields and play counters keep their
    ''' current values.
    ''' </summary>
    Public Sub Rollback(ByVal fromFile As MediaFile)
        ' Captured before copying, because CopyTagsTo replaces the flags, including IsVirtualFile.
        Dim wasVirtualFile As Boolean = Me.IsVirtualFile
        fromFile.CopyTagsTo(Me)
        Me.Rating = fromFile.Rating
        Me.trackGain = fromFile.trackGain
        Me.albumGain = fromFile.albumGain
        Me.Artwork = fromFile.Artwork
        AlbumArtworkManager.ThumbCache.DeletePicture(Me, False)
        If wasVirtualFile Then
            Me.SynchroniseCueSheet()
        End If
    End Sub

    ''' <summary>
    ''' Applies a freshly read source file to this library entry while keeping library-only state.
    ''' It returns True only when a cue-sheet track has lost its cue sheet (see
    ''' SynchroniseCueSheet). A source that is this object, or Nothing, returns False with no
    ''' change.
    ''' </summary>
    Public Function Synchronise(ByVal sourceFile As MediaFile, ByVal reset As Boolean, ByVal scanFileArtwork As Boolean, Optional ByVal scanFolderArtwork As Boolean = False) As Boolean
        Dim fileBeforeUpdate As MediaFile
        Dim targetArtworkIndex As Integer
        Dim artwork As List(Of Picture)
        If (sourceFile Is Me) OrElse (sourceFile Is Nothing) Then
            Return False
        End If
        Dim wasVirtualFile As Boolean = Me.IsVirtualFile
        ' The before-image feeds the artist fallback, RestoreUnchangedMultiTags and the
        ' album-rating restore below.
        fileBeforeUpdate = Me.Clone()
        ' reset blanks the custom and format-specific tags first, so tags removed from the file
        ' disappear here instead of lingering.
        If reset Then
            Me.ResetFileTags()
        End If
        ' Tags are taken only from a source that opened. The technical fields and Status below are
        ' copied either way.
        If (sourceFile.Status = MediaFileStatus.Opened) Then
            Me.title = sourceFile.title
            Me.artistId = sourceFile.artistId
            Me.albumArtistId = sourceFile.albumArtistId
            Me.albumId = sourceFile.albumId
            Me.yearId = sourceFile.yearId
            Me.genreId = sourceFile.genreId
            Me.discNumber = sourceFile.discNumber
            Me.trackNumber = sourceFile.trackNumber
            If (sourceFile.tagCodeAndValues IsNot Nothing) Then
                For Each tagCodeAndValue As TagCodeValuePair In sourceFile.tagCodeAndValues
                    ' Written through the indexer so that flags, parsed numbers and lookups stay
                    ' consistent. Flags are not copied wholesale, so ticked, duplicate and similar
                    ' bits stay as they were.
                    Me.Tags(tagCodeAndValue.Code) = tagCodeAndValue.Value
                Next
            End If
        End If
        If Not wasVirtualFile Then
            ' For ordinary files, the lyric flags are recomputed from the new tags.
            LyricsManager.SetHasLyrics(Me)
        End If
        ' An artist the read left blank keeps the previous value.
        If (Me.Tags(TagCode.Artist).Length = 0) Then
            Me.Tags(TagCode.Artist) = fileBeforeUpdate.Tags(TagCode.Artist)
        End If
        Me.HasDisplayArtist = sourceFile.HasDisplayArtist
        Me.HasDisplayComposer = sourceFile.HasDisplayComposer
        Me.RestoreUnchangedMultiTags(fileBeforeUpdate)
        ' With ratings stored in files, an unrated source (-1) keeps the current rating. With that
        ' setting off and album ratings not auto-calculated, the old album rating text is put
        ' back.
        If MusicBee.Settings.TaggingSettings.MetaData.StoreRatings Then
            If (sourceFile.Rating <> -1) Then
                Me.Rating = sourceFile.Rating
            End If
        ElseIf Not MusicBee.Settings.TaggingSettings.MetaData.AutoCalcAlbumRatings Then
            Me.Tags(TagCode.RatingAlbum) = fileBeforeUpdate.Tags(TagCode.RatingAlbum)
        End If
        Me.IsCompilation = sourceFile.IsCompilation
        Me.DateModified = sourceFile.DateModified
        Me.Bitrate = sourceFile.Bitrate
        Me.Duration = sourceFile.Duration
        Me.FileSize = sourceFile.FileSize
        Me.Channels = sourceFile.Channels
        Me.SampleRate = sourceFile.SampleRate
        Me.EncodingQuality = sourceFile.EncodingQuality
        Me.TagVersion = sourceFile.TagVersion
        Me.Status = sourceFile.Status
        If TypeOf Me Is PodcastEpisode Then
            CType(Me, PodcastEpisode).SynchroniseEpisodeDateTags(True)
        End If
        ' With reset and initialised source artwork, the embedded entries in this item's artwork
        ' list are matched in order against the pictures actually in the file. An entry with no
        ' picture left loses its lowest location bit (mask &HFE). A linked entry is kept only if
        ' its linked file's data equals the picture at that position, and an unresolvable link
        ' becomes a plain embedded entry.
        If reset AndAlso sourceFile.Artwork.IsInitialised Then
            If scanFileArtwork Then
                AlbumArtworkManager.ThumbCache.DeletePicture(Me, False)
                artwork = StorageManager.GetFileArtwork(Me.Url)
                targetArtworkIndex = 0
                For sourceArtworkIndex As Integer = 0 To Me.Artwork.Count - 1
                    Dim info As PictureInformation = Me.Artwork(sourceArtworkIndex)
                    If info.EmbedInFile Then
                        If (targetArtworkIndex >= artwork.Count) Then
                            info.Locations = (info.Locations And CType(&HFE, PictureLocations))
                            Me.Artwork.Update(sourceArtworkIndex, info)
                        ElseIf Not info.LinkToFile Then
                            targetArtworkIndex += 1
                        Else
                            Dim linkedUrl As Url = info.GetLinkedFileUrl(Me)
                            If linkedUrl.IsEmpty Then
                                targetArtworkIndex += 1
                                info.Locations = PictureLocations.EmbedInFile
                                Me.Artwork.Update(sourceArtworkIndex, info)
                            Else
                                Dim linkedData As BufferedData = ImagingHelper.GetData(linkedUrl)
                                If Picture.Equals(artwork.Item(targetArtworkIndex).Data, linkedData) Then
                                    targetArtworkIndex += 1
                                Else
                                    info.Locations = (info.Locations And CType(&HFE, PictureLocations))
                                    Me.Artwork.Update(sourceArtworkIndex, info)
                                End If
                            End If
                        End If
                    End If
                Next

                ' Extra pictures found in the file beyond those matched get placeholder entries of
                ' unknown category.
                If (targetArtworkIndex < artwork.Count) Then
                    For index As Integer = targetArtworkIndex To artwork.Count - 1
                        Me.Artwork.Add(New PictureInformation(PictureCategory.Unknown))
                    Next
                End If

                ' The thumbnail cache entry is dropped after a successful folder-artwork link, or,
                ' without a folder scan, whenever the file or the list holds any pictures.
                If scanFolderArtwork Then
                    If AlbumArtworkManager.FindAndLinkArtwork(New MediaFile() {Me}, False, Nothing) Then
                        AlbumArtworkManager.ThumbCache.DeletePicture(Me, False)
                    End If
                ElseIf (artwork.Count > 0 OrElse Me.Artwork.Count > 0) Then
                    AlbumArtworkManager.ThumbCache.DeletePicture(Me, False)
                End If
            End If
        End If
        ' Gains are taken from the source even when it didn't open, where they are 0.
        Me.trackGain = sourceFile.trackGain
        Me.albumGain = sourceFile.albumGain
        If wasVirtualFile Then
            Return Me.SynchroniseCueSheet()
        End If
        Return False
    End Function

    ''' <summary>
    ''' Writes changedTags to the file through File.SetFileTags, which also refreshes this entry.
    ''' Library-only state and unchanged display strings are then restored, and the lyric or
    ''' cue-sheet state is brought up to date.
    ''' </summary>
    Public Sub Synchronise(ByVal changedTags As List(Of TagValuePair), ByVal saveAsFormat As TagFormat)
        Dim wasVirtualFile As Boolean = Me.IsVirtualFile
        Dim previousFile As MediaFile = Me.Clone()
        ' Existing tags are reset before writing, except when saving APE to an MP3 while the MP3
        ' save format setting isn't APE, and except for ID3v1 saves.
        If saveAsFormat <> TagFormat.Ape2 OrElse String.Compare(Me.Url.FilenameExtension, ".mp3", StringComparison.OrdinalIgnoreCase) <> 0 OrElse MusicBee.Settings.TaggingSettings.MetaData.SaveMp3AsFormat = TagFormat.Ape2 Then
            If saveAsFormat <> TagFormat.Id3v1 Then
                Me.ResetFileTags()
            End If
        End If
        File.SetFileTags(Me, changedTags, Me.GetPictures(), saveAsFormat)
        If TypeOf Me Is PodcastEpisode Then
            CType(Me, PodcastEpisode).SynchroniseEpisodeDateTags(False)
        End If
        Me.RestoreUnchangedMultiTags(previousFile)
        ' The duplicate, lyrics-search-disabled and unticked bits from before the save are ORed
        ' back in, so the write can set them but never clear them.
        Me.flags = (Me.flags Or (previousFile.flags And (FlagBits.Duplicate Or FlagBits.DisableLyricsSearch Or FlagBits.FileUnTicked)))
        If wasVirtualFile Then
            Me.SynchroniseCueSheet()
            Return
        End If
        LyricsManager.SetHasLyrics(Me)
    End Sub

    ''' <summary>
    ''' Blanks every assigned custom slot (indices 0 to 25) and the split artist, composer and genre
    ''' helper tags, then the tags owned by the file's format. A file carrying both ID3 and APE
    ''' formats gets no format-specific reset.
    ''' </summary>
    Private Sub ResetFileTags()
        Dim index As Integer = 0
        Do While (index <= 25)
            If (File.Tagging.CustomTags.AssignedTagMapping(index) IsNot Nothing) Then
                Me.CustomTags(index) = ""
            End If
            index += 1
        Loop
        Me.Tags(TagCode.ArtistPeople) = ""
        Me.Tags(TagCode.ComposerPeople) = ""
        Me.Tags(TagCode.GenreSplits) = ""
        Dim fileTagFormats As FileTagFormats = File.GetTagFormatFromUrl(Me.Url)
        Select Case fileTagFormats
            Case FileTagFormats.Id3
                File.Tagging.Id3.ResetTags(Me)
            Case FileTagFormats.Ape
                File.Tagging.ApeV2.ResetTags(Me)
            Case (FileTagFormats.Id3 Or FileTagFormats.Ape)
            Case FileTagFormats.VorbisComment
                File.Tagging.VorbisComments.ResetTags(Me)
            Case FileTagFormats.Mpeg4
                File.Tagging.Mpeg.ResetTags(Me)
            Case FileTagFormats.Wma
                File.Tagging.Wma.ResetTags(Me)
            Case FileTagFormats.Aiff
                File.Tagging.Aiff.ResetTags(Me)
            Case FileTagFormats.Wave
                File.Tagging.Wave.ResetTags(Me)
        End Select
    End Sub

    ''' <summary>
    ''' Puts back the old display strings when the split people behind them haven't changed, so a
    ''' file read that only yields the same people doesn't replace a hand-written artist or
    ''' composer. Items that have their own display artist or composer are skipped.
    ''' </summary>
    Private Sub RestoreUnchangedMultiTags(ByVal oldFile As MediaFile)
        Dim peopleBeforeUpdate As List(Of String)
        Dim artistPeople As List(Of String)
        Dim composerPeopleBefore As String
        Dim composerPeople As String
        If Not Me.HasDisplayArtist Then
            peopleBeforeUpdate = oldFile.GetPeople(TagCode.ArtistPeople, ArtistRole.Artist)
            If ((peopleBeforeUpdate.Count > 0) AndAlso (oldFile.Tags(TagCode.Artist).Length > 0)) Then
                artistPeople = Me.GetPeople(TagCode.ArtistPeople, ArtistRole.Artist)
                If (artistPeople.Count = peopleBeforeUpdate.Count) Then
                    Dim equalsPeople As Boolean = True
                    Dim i As Integer = (artistPeople.Count - 1)
                    Do While (i >= 0)
                        ' People are compared position by position, ordinally. A different count
                        ' skips the restore altogether.
                        If String.Compare(artistPeople(i), peopleBeforeUpdate(i), StringComparison.Ordinal) <> 0 Then
                            equalsPeople = False
                            Exit Do
                        End If
                        i -= 1
                    Loop
                    If equalsPeople Then
                        Me.Tags(TagCode.Artist) = oldFile.Tags(TagCode.Artist)
                    End If
                End If
            End If
        End If
        If Not Me.HasDisplayComposer Then
            composerPeopleBefore = oldFile.GetTagValue(TagCode.ComposerPeople)
            composerPeople = Me.GetTagValue(TagCode.ComposerPeople)
            If composerPeopleBefore.Length > 0 Then
                ' The old composer is restored when the composer people text is unchanged, or when
                ' it is now empty and the plain composer text equals the old people text.
                If String.Compare(composerPeople, composerPeopleBefore, StringComparison.InvariantCulture) = 0 OrElse composerPeople.Length = 0 AndAlso String.Compare(Me.GetTagValue(TagCode.Composer), composerPeopleBefore, StringComparison.InvariantCulture) = 0 Then
                    Me.Tags(TagCode.Composer) = oldFile.GetTagValue(TagCode.Composer)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Refreshes a cue-sheet track from its embedded text or from a .cue file. It returns True only
    ''' when no cue sheet text can be found, after clearing the playback bounds and dropping the
    ''' cached sheet. It returns False when there is no cue sheet object or when the sheet was
    ''' reloaded.
    ''' </summary>
    Private Function SynchroniseCueSheet() As Boolean
        Dim sheetText As String = Nothing
        Dim cueSheet As CueSheet = CueSheetManager.GetCueSheet(Me)
        If (cueSheet Is Nothing) Then
            Return False
        End If
        Select Case cueSheet.Type
            Case CueSheetType.Embedded
                sheetText = Me.Tags(TagCode.FileCueSheet)
            Case CueSheetType.External
                sheetText = Nothing
                ' First tries a .cue beside the file with the same base name, e.g. 'Album.flac'
                ' then 'Album.cue'. Failing that, it tries any .cue in the folder whose source
                ' music file matches.
                Dim externalSheet As CueSheet = CueSheetManager.GetCueSheetExternal(FileLocation.BuildUrl(Me.Url.FolderPath, (Me.Url.FilenameWithoutExtension & ".cue")))
                If (externalSheet IsNot Nothing) Then
                    sheetText = externalSheet.ToString()
                Else
                    ' Errors while listing or reading the folder are swallowed and sheetText stays
                    ' Nothing, so the track is treated as having lost its sheet.
                    Try
                        For Each cueUrl As Url In Win32.NativeIO.Directory.EnumerateUrls(Me.Url.FolderPath, "*.cue", Win32.DirectorySearchOption.TopDirectoryOnly, False)
                            Dim otherSheet As CueSheet = CueSheetManager.GetCueSheetExternal(cueUrl)
                            If (otherSheet.SourceMusicFileUrl = cueSheet.SourceMusicFileUrl) Then
                                sheetText = otherSheet.ToString()
                                Exit For
                            End If
                        Next
                    Catch ex As Exception
                    End Try
                End If
                ' The text found, or Nothing, is stored as the embedded cue sheet. Through the
                ' indexer this also sets or clears IsVirtualFile.
                Me.Tags(TagCode.FileCueSheet) = sheetText
        End Select
        If Not (String.IsNullOrEmpty(sheetText)) Then
            cueSheet.Load(Me)
            Return False
        End If
        ' Blanking the bounds makes DurationAdjusted and FileSizeAdjusted cover the whole file
        ' again.
        Me.Tags(TagCode.PlaybackStartTime) = ""
        Me.Tags(TagCode.PlaybackEndTime) = ""
        CueSheetManager.RemoveCueSheetFromCache(Me)
        Return True
    End Function

    Public ReadOnly Property IsInAnyLibrary() As Boolean
        Get
            Return (Me.Category <> MediaCategory.None)
        End Get
    End Property

    Public ReadOnly Property IsInMusicLibrary() As Boolean
        Get
            Return (Me.Category = MediaCategory.Music)
        End Get
    End Property

    Public ReadOnly Property IsRadioStation() As Boolean
        Get
            Return (Me.Category = MediaCategory.Radio)
        End Get
    End Property

    Public ReadOnly Property IsInInbox() As Boolean
        Get
            Return (Me.Category = MediaCategory.Inbox)
        End Get
    End Property

    Public ReadOnly Property IsInAudioBookLibrary() As Boolean
        Get
            Return (Me.Category = MediaCategory.AudioBook)
        End Get
    End Property

    Public ReadOnly Property IsInVideoLibrary() As Boolean
        Get
            Return (Me.Category = MediaCategory.Video)
        End Get
    End Property

    ''' <summary>
    ''' Everything except podcasts and radio, including items whose category is None.
    ''' </summary>
    Public ReadOnly Property IsMediaFile() As Boolean
        Get
            Return ((Me.Category <> MediaCategory.Podcast) AndAlso Not (Me.Category = MediaCategory.Radio))
        End Get
    End Property

    ''' <summary>
    ''' Music, inbox and audiobook items count; video, podcast, radio and None don't.
    ''' </summary>
    Public ReadOnly Property IsLibraryMusicFile() As Boolean
        Get
            Return (Me.Category = MediaCategory.Music OrElse Me.Category = MediaCategory.Inbox OrElse Me.Category = MediaCategory.AudioBook)
        End Get
    End Property

    Public ReadOnly Property IsPodcast() As Boolean
        Get
            Return (Me.Category = MediaCategory.Podcast)
        End Get
    End Property

    ''' <summary>
    ''' Exists is true only for Opened or Pending. IsMissing and IsPlayable below are exact
    ''' complements, so an InvalidFormat item is playable but doesn't exist.
    ''' </summary>
    Public ReadOnly Property Exists() As Boolean
        Get
            Return ((Me.Status = MediaFileStatus.Opened) OrElse (Me.Status = MediaFileStatus.Pending))
        End Get
    End Property

    Public ReadOnly Property IsMissing() As Boolean
        Get
            Return ((Me.Status = MediaFileStatus.NotFound) OrElse (Me.Status = MediaFileStatus.NotAccessible))
        End Get
    End Property

    Public ReadOnly Property IsPlayable() As Boolean
        Get
            Return ((Me.Status <> MediaFileStatus.NotFound) AndAlso Not (Me.Status = MediaFileStatus.NotAccessible))
        End Get
    End Property

    ''' <summary>
    ''' Integer.MinValue is never produced by the instance counter, which starts at 1.
    ''' </summary>
    Public ReadOnly Property IsPlaylistFile() As Boolean
        Get
            Return (Me.FileId = Integer.MinValue)
        End Get
    End Property

    ''' <summary>
    ''' Stored as the marker text 'AutoDJ' in the FileTempId tag. Setting False blanks the tag.
    ''' </summary>
    Public Property IsRadioAutoDjStream As Boolean
        Get
            Return (Me.Tags(TagCode.FileTempId) = "AutoDJ")
        End Get
        Set(ByVal value As Boolean)
            Me.Tags(TagCode.FileTempId) = If(Not (value), "", "AutoDJ")
        End Set
    End Property

    Public ReadOnly Property IsContinuousStream As Boolean
        Get
            Return (Me.Duration.MilliSeconds = -1)
        End Get
    End Property

    Public ReadOnly Property IsVirtualFile As Boolean
        Get
            Return ((Me.flags And FlagBits.IsVirtualFile) = FlagBits.IsVirtualFile)
        End Get
    End Property

    ''' <summary>
    ''' Cue-sheet podcasts and audiobooks count only when their cue sheet provides no chapters.
    ''' Every other cue-sheet item counts.
    ''' </summary>
    Public ReadOnly Property IsVirtualMusicFile As Boolean
        Get
            If ((Me.flags And FlagBits.IsVirtualFile) = 0) Then
                Return False
            End If
            If (Me.Category <> MediaCategory.Podcast) AndAlso (Me.Category <> MediaCategory.AudioBook) Then
                Return True
            End If
            Return Not CueSheetManager.HasChapters(Me)
        End Get
    End Property

    ''' <summary>
    ''' Needs a temp id plus a start or end point, on a file that isn't a cue-sheet track. Blank
    ''' entries don't count, because IndexOf skips them.
    ''' </summary>
    Public ReadOnly Property IsBookmarkedFile As Boolean
        Get
            If ((Me.IndexOf(TagCode.FileTempId) <> -1) AndAlso ((Me.IndexOf(TagCode.PlaybackStartTime) <> -1) OrElse (Me.IndexOf(TagCode.PlaybackEndTime) <> -1))) Then
                Return Not (Me.IsVirtualFile)
            End If
            Return False
        End Get
    End Property

    Private ReadOnly Property Artist As String
        Get
            Return nameLookup(Me.artistId)
        End Get
    End Property

    ''' <summary>
    ''' Falls back in order: the tagged album artist, the compilation value when grouping by
    ''' compilation, the artist, then the raw composer text.
    ''' </summary>
    Private ReadOnly Property AlbumArtist As String
        Get
            If (Me.albumArtistId <> 0) Then
                Return nameLookup(Me.albumArtistId)
            End If
            If (MusicBee.Settings.AlbumGroupingOptions.GroupByCompilation AndAlso ((Me.flags And FlagBits.Compilation) = FlagBits.Compilation)) Then
                Return MusicBee.Settings.AlbumGroupingOptions.CompilationValue
            End If
            If (Me.artistId <> 0) Then
                Return nameLookup(Me.artistId)
            End If
            Return Me.GetTagValue(TagCode.Composer)
        End Get
    End Property

    Private ReadOnly Property Album As String
        Get
            Return albumLookup(Me.albumId)
        End Get
    End Property

    Private ReadOnly Property Year As String
        Get
            Return yearLookup(Me.yearId)
        End Get
    End Property

    ''' <summary>
    ''' Uses the comparable year form, so a full date stored as 'yyyyMMdd' also yields its year. For
    ''' example, a year parsed to '20030514' gives '2003', and values shorter than four characters
    ''' are returned whole.
    ''' </summary>
    Public ReadOnly Property YearOnly As String
        Get
            Dim originalValue As String

            If (Me.yearId = 0) Then
                Return ""
            End If
            originalValue = yearLookup.ComparableValue(Me.yearId)
            If (originalValue.Length < 4) Then
                Return originalValue
            End If
            Return originalValue.Substring(0, 4)
        End Get
    End Property

    Private ReadOnly Property Genre As String
        Get
            Return genreLookup(Me.genreId)
        End Get
    End Property

    ''' <summary>
    ''' Returns the parsed number when it is ≥ 0, where 0 means unset. For -1 it re-parses the
    ''' stored text, so '07' gives 7 and '3/12' gives -1.
    ''' </summary>
    Public ReadOnly Property DiscNo As Integer
        Get
            Dim value As Integer
            Dim textValue As String

            If (Me.discNumber >= 0) Then
                Return Me.discNumber
            End If
            textValue = Me.Tags(TagCode.DiscNo)
            If Not (Integer.TryParse(textValue, value)) Then
                Return -1
            End If
            Return value
        End Get
    End Property

    Public ReadOnly Property TrackNo As Integer
        Get
            Dim value As Integer
            Dim textValue As String

            If (Me.trackNumber >= 0) Then
                Return Me.trackNumber
            End If
            textValue = Me.Tags(TagCode.TrackNo)
            If Not (Integer.TryParse(textValue, value)) Then
                Return -1
            End If
            Return value
        End Get
    End Property

    Public ReadOnly Property IsFileWriteProtected() As Boolean
        Get
            Return StorageManager.IsFileWriteProtected(Me.Url)
        End Get
    End Property

    ''' <summary>
    ''' Needs both a writeable storage and no write-protection on the file itself.
    ''' </summary>
    Public ReadOnly Property IsFileWriteable() As Boolean
        Get
            Return (Me.Storage.IsWriteable AndAlso Not StorageManager.IsFileWriteProtected(Me.Url))
        End Get
    End Property

    Public Property IsCompilation As Boolean
        Get
            Return ((Me.flags And FlagBits.Compilation) = FlagBits.Compilation)
        End Get
        Set(ByVal value As Boolean)
            If (value) Then
                Me.flags = (Me.flags Or FlagBits.Compilation)
            Else
                Me.flags = (Me.flags And Not FlagBits.Compilation)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read by Alert and AlertMessage, which flag duplicates only while the item is in the inbox.
    ''' </summary>
    Public Property IsDuplicate As Boolean
        Get
            Return ((Me.flags And FlagBits.Duplicate) = FlagBits.Duplicate)
        End Get
        Set(ByVal value As Boolean)
            If (value) Then
                Me.flags = (Me.flags Or FlagBits.Duplicate)
            Else
                Me.flags = (Me.flags And Not FlagBits.Duplicate)
            End If
        End Set
    End Property

    Public Property IsLyricsSearchDisabled() As Boolean
        Get
            Return ((Me.flags And FlagBits.DisableLyricsSearch) = FlagBits.DisableLyricsSearch)
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Me.flags = (Me.flags Or FlagBits.DisableLyricsSearch)
            Else
                Me.flags = (Me.flags And Not FlagBits.DisableLyricsSearch)
            End If
        End Set
    End Property

    ''' <summary>
    ''' True whenever the array exists, even if every entry in it has been blanked.
    ''' </summary>
    Public ReadOnly Property IsAnyExtraTags() As Boolean
        Get
            Return (Me.tagCodeAndValues IsNot Nothing)
        End Get
    End Property

    Public ReadOnly Property HasAnyLyrics() As Boolean
        Get
            Return ((Me.flags And (FlagBits.HasUnsynchedLyrics Or FlagBits.HasSynchedLyrics)) <> 0)
        End Get
    End Property

    Public ReadOnly Property HasUnsynchedLyrics() As Boolean
        Get
            Return ((Me.flags And FlagBits.HasUnsynchedLyrics) = FlagBits.HasUnsynchedLyrics)
        End Get
    End Property

    Public ReadOnly Property HasSynchedLyrics() As Boolean
        Get
            Return ((Me.flags And FlagBits.HasSynchedLyrics) = FlagBits.HasSynchedLyrics)
        End Get
    End Property

    ''' <summary>
    ''' Blanks both lyric texts and clears the cached bit, so SearchableLyrics can store text again.
    ''' The has-lyrics bits are left as they were.
    ''' </summary>
    Public Sub RemoveLyrics()
        If (Me.tagCodeAndValues IsNot Nothing) Then
            Dim lastIndex As Integer = (Me.tagCodeAndValues.Length - 1)
            Dim i As Integer = 0
            Do While (i <= lastIndex)
                If ((Me.tagCodeAndValues(i).Code = TagCode.Lyrics) OrElse (Me.tagCodeAndValues(i).Code = TagCode.SynchronisedLyrics)) Then
                    Me.tagCodeAndValues(i).Value = ""
                End If
                i += 1
            Loop
        End If
        Me.flags = (Me.flags And Not FlagBits.LyricsCached)
    End Sub

    Public Property HasDisplayArtist As Boolean
        Get
            Return ((Me.flags And FlagBits.HasDisplayArtist) = FlagBits.HasDisplayArtist)
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Me.flags = (Me.flags Or FlagBits.HasDisplayArtist)
            Else
                Me.flags = (Me.flags And Not FlagBits.HasDisplayArtist)
            End If
        End Set
    End Property

    Public Property HasDisplayComposer() As Boolean
        Get
            Return ((Me.flags And FlagBits.HasDisplayComposer) = FlagBits.HasDisplayComposer)
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Me.flags = (Me.flags Or FlagBits.HasDisplayComposer)
            Else
                Me.flags = (Me.flags And Not FlagBits.HasDisplayComposer)
            End If
        End Set
    End Property

    Public ReadOnly Property HasAlbumArtist() As Boolean
        Get
            Return (Me.albumArtistId <> 0)
        End Get
    End Property

    Public Property IsArtistTouring() As Boolean
        Get
            Return ((Me.flags And FlagBits.ArtistTouring) = FlagBits.ArtistTouring)
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Me.flags = (Me.flags Or FlagBits.ArtistTouring)
            Else
                Me.flags = (Me.flags And Not FlagBits.ArtistTouring)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The bit records the unticked state, so a cleared flag set (0) means ticked.
    ''' </summary>
    Public Property IsTicked() As Boolean
        Get
            Return ((Me.flags And FlagBits.FileUnTicked) = 0)
        End Get
        Set(ByVal value As Boolean)
            If Not value Then
                Me.flags = (Me.flags Or FlagBits.FileUnTicked)
            Else
                Me.flags = (Me.flags And Not FlagBits.FileUnTicked)
            End If
        End Set
    End Property

    Public Property ShowClassicialTags() As Boolean
        Get
            Return ((Me.flags And FlagBits.ShowClassicialTags) = FlagBits.ShowClassicialTags)
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Me.flags = (Me.flags Or FlagBits.ShowClassicialTags)
            Else
                Me.flags = (Me.flags And Not FlagBits.ShowClassicialTags)
            End If
        End Set
    End Property

    Public ReadOnly Property IsLyricsCached() As Boolean
        Get
            Return ((Me.flags And FlagBits.LyricsCached) = FlagBits.LyricsCached)
        End Get
    End Property

    ''' <summary>
    ''' Sets or clears each lyric bit independently, replacing what Initialise or the read left
    ''' there.
    ''' </summary>
    Public Sub SetHasLyrics(ByVal unsynchronised As Boolean, ByVal synchronised As Boolean)
        If (unsynchronised) Then
            Me.flags = (Me.flags Or FlagBits.HasUnsynchedLyrics)
        Else
            Me.flags = (Me.flags And Not FlagBits.HasUnsynchedLyrics)
        End If
        If (synchronised) Then
            Me.flags = (Me.flags Or FlagBits.HasSynchedLyrics)
        Else
            Me.flags = (Me.flags And Not FlagBits.HasSynchedLyrics)
        End If
    End Sub

    ''' <summary>
    ''' The setter is ignored while lyrics are cached from a real lyrics write, so search text never
    ''' overwrites them.
    ''' </summary>
    Public Property SearchableLyrics() As String
        Get
            Return Me.GetTagValue(TagCode.Lyrics)
        End Get
        Set(ByVal value As String)
            If ((Me.flags And FlagBits.LyricsCached) <> FlagBits.LyricsCached) Then
                Me.SetTextValue(TagCode.Lyrics, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Scans from the start, unlike GetTagValue, and stops at the first pair with the code. It
    ''' returns True only for a non-empty value, but value is assigned even when it is blank.
    ''' </summary>
    Private Function TryGetTagValue(ByVal code As TagCode, ByRef value As String) As Boolean
        Dim lastIndex As Integer
        If (Me.tagCodeAndValues Is Nothing) Then
            Return False
        End If
        lastIndex = (Me.tagCodeAndValues.Length - 1)
        Dim i As Integer = 0
        Do While (i <= lastIndex)
            If (Me.tagCodeAndValues(i).Code = code) Then
                value = Me.tagCodeAndValues(i).Value
                Return (value.Length > 0)
            End If
            i += 1
        Loop
        Return False
    End Function

    ''' <summary>
    ''' The value stored for the code, without the computed values the indexer gives.
    ''' </summary>
    Public Function GetRawTag(ByVal key As TagCode) As String
        ' The id-backed fields (title, artist, album artist, album, year, genre) aren't in the
        ' pair array, so this returns an empty string for them.
        Return GetTagValue(key)
    End Function

    Public Sub SetRawTag(ByVal key As TagCode, ByVal value As String)
        ' Goes through the full indexer setter, so flags, parsed numbers and lookup ids are
        ' updated as for any other write.
        Tags(key) = value
    End Sub

    ''' <summary>
    ''' Tells the plug-ins that the file's tags were saved.
    ''' </summary>
    Public Sub NotifyTagsChanged()
        PluginManager.Notify(Me, PluginNotifyType.TagsChanged, True)
    End Sub

    ''' <summary>
    ''' Brings a copy of this file waiting to be saved to this file's location and category.
    ''' </summary>
    Public Sub UpdateFileSync(ByVal pendingFile As MediaFile)
        ' Only the location and category move; pendingFile keeps its own tags and FileId.
        pendingFile.Url = Me.Url
        pendingFile.Category = Me.Category
    End Sub

    ''' <summary>
    ''' The last pair with the code wins, and a blank value is returned as it is, with no computed
    ''' fallback.
    ''' </summary>
    Public Function GetTagValue(ByVal key As TagCode) As String
        If (Me.tagCodeAndValues IsNot Nothing) Then
            Dim i As Integer = Me.tagCodeAndValues.Length - 1
            Do While (i >= 0)
                If (Me.tagCodeAndValues(i).Code = key) Then
                    Return Me.tagCodeAndValues(i).Value
                End If
                i -= 1
            Loop
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Returns multi-value artist, composer or genre text. Unformatted, it is the stored
    ''' null-separated text; formatted, the parts are joined with '; '. Without a split helper tag
    ''' it falls back to the single field value, and other codes go through the indexer.
    ''' </summary>
    Public Function GetMultiValue(ByVal key As TagCode, ByVal formated As Boolean) As String
        Dim value As String = Nothing

        If (key = TagCode.Artist) Then
            If Not (Me.TryGetTagValue(TagCode.ArtistPeople, value)) Then
                Return Me.Artist
            End If
            If Not formated Then
                Return value
            End If
            ' Control characters 1, 2 and 4 appear as prefixes on individual names and are removed
            ' for display.
            If (value.IndexOf(ChrW(1)) <> -1) Then
                value = value.Replace(ChrW(1), "")
            End If
            If (value.IndexOf(ChrW(2)) <> -1) Then
                value = value.Replace(ChrW(2), "")
            End If
            If (value.IndexOf(ChrW(4)) <> -1) Then
                value = value.Replace(ChrW(4), "")
            End If
            ' Names are null-separated, and a trailing null is dropped before joining, so 'A\0B\0'
            ' becomes 'A; B' with no dangling separator.
            If Not (value.EndsWith(vbNullChar)) Then
                Return value.Replace(vbNullChar, "; ")
            End If
            Return value.Substring(0, (value.Length - 1)).Replace(vbNullChar, "; ")
        End If
        If (key = TagCode.Composer) Then
            If Not (Me.TryGetTagValue(TagCode.ComposerPeople, value)) Then
                Return Me.Tags(TagCode.Composer)
            End If
            If Not formated Then
                Return value
            End If
            Return value.Replace(vbNullChar, "; ")
        End If
        If (key = TagCode.Genre) Then
            If Not (Me.TryGetTagValue(TagCode.GenreSplits, value)) Then
                Return Me.Genre
            End If
            If Not formated Then
                Return value
            End If
            Return value.Replace(vbNullChar, "; ")
        End If
        Return Me.Tags(key)
    End Function

    ''' <summary>
    ''' Builds a list that Initialise can consume: non-blank extra pairs, then either the
    ''' cached-state codes (cachedValuesOnly) or the id-backed tags, then the disc/track numbers and
    ''' the compilation and classical flags. The cached form leaves out title, artist, album artist,
    ''' album, year and genre.
    ''' </summary>
    Public Function GetTagList(Optional ByVal cachedValuesOnly As Boolean = False) As List(Of TagCodeValuePair)
        Dim list As List(Of TagCodeValuePair)
        If (Me.tagCodeAndValues Is Nothing) Then
            list = New List(Of TagCodeValuePair)()
        Else
            list = New List(Of TagCodeValuePair)(Me.tagCodeAndValues.Length)
            Dim index As Integer = 0
            Do While (index <= (Me.tagCodeAndValues.Length - 1))
                If (Me.tagCodeAndValues(index).Value.Length > 0) Then
                    list.Add(Me.tagCodeAndValues(index))
                End If
                index += 1
            Loop
        End If
        If cachedValuesOnly Then
            If Me.HasUnsynchedLyrics Then
                If Not Me.HasSynchedLyrics Then
                    ' The lyric codes mirror what Initialise decodes: 'Y', 'us', 's' or 'N'. The
                    ' unsynched bit takes precedence when choosing between them.
                    list.Add(New TagCodeValuePair(TagCode.HasLyrics, "Y"))
                Else
                    list.Add(New TagCodeValuePair(TagCode.HasLyrics, "us"))
                End If
            ElseIf Me.HasSynchedLyrics Then
                list.Add(New TagCodeValuePair(TagCode.HasLyrics, "s"))
            ElseIf Me.IsLyricsSearchDisabled Then
                list.Add(New TagCodeValuePair(TagCode.HasLyrics, "N"))
            End If
            If Me.IsArtistTouring Then
                list.Add(New TagCodeValuePair(TagCode.ArtistTouring, "Y"))
            End If
            If Me.IsDuplicate Then
                list.Add(New TagCodeValuePair(TagCode.FileDuplicateFlag, "1"))
            End If
            If Not Me.IsTicked Then
                list.Add(New TagCodeValuePair(TagCode.FileTickedFlag, "0"))
            End If
        Else
            If (Me.title.Length > 0) Then
                list.Add(New TagCodeValuePair(TagCode.Title, Me.title))
            End If
            If (Me.artistId <> 0) Then
                list.Add(New TagCodeValuePair(TagCode.Artist, Me.Artist))
            End If
            If (Me.albumArtistId <> 0) Then
                list.Add(New TagCodeValuePair(TagCode.AlbumArtist, nameLookup(Me.albumArtistId)))
            End If
            If (Me.albumId <> 0) Then
                list.Add(New TagCodeValuePair(TagCode.Album, Me.Album))
            End If
            If (Me.yearId <> 0) Then
                list.Add(New TagCodeValuePair(TagCode.Year, Me.Year))
            End If
            If (Me.genreId <> 0) Then
                list.Add(New TagCodeValuePair(TagCode.Genre, Me.Genre))
            End If
        End If
        If (Me.discNumber > 0) Then
            list.Add(New TagCodeValuePair(TagCode.DiscNo, Me.discNumber.ToString()))
        End If
        If (Me.trackNumber > 0) Then
            list.Add(New TagCodeValuePair(TagCode.TrackNo, Me.trackNumber.ToString()))
        End If
        If Me.IsCompilation Then
            list.Add(New TagCodeValuePair(TagCode.CompilationFlag, "1"))
        End If
        If (Me.ShowClassicialTags) Then
            list.Add(New TagCodeValuePair(TagCode.ShowMovement, "1"))
        End If
        Return list
    End Function

    ''' <summary>
    ''' Splits a tag into its individual values. The split helper tags are preferred when present,
    ''' otherwise the display value is split by StringHelper.GetSplitValues.
    ''' </summary>
    Public Function GetTagValues(ByVal key As TagCode) As String()
        Select Case key
            Case TagCode.Artist, TagCode.ArtistPeople
                Dim artistPeople As String = Nothing
                If TryGetTagValue(TagCode.ArtistPeople, artistPeople) Then
                    ' The stored people text is null-separated, and empty pieces, such as one from
                    ' a trailing null, are dropped.
                    Return artistPeople.Split(nullSplitterChars, StringSplitOptions.RemoveEmptyEntries)
                Else
                    Return StringHelper.GetSplitValues(Artist)
                End If
            Case TagCode.Composer, TagCode.ComposerPeople
                Dim composerPeople As String = Nothing
                If TryGetTagValue(TagCode.ComposerPeople, composerPeople) Then
                    Return composerPeople.Split(nullSplitterChars, StringSplitOptions.RemoveEmptyEntries)
                Else
                    Return StringHelper.GetSplitValues(GetTagValue(TagCode.Composer))
                End If
            Case TagCode.Genre, TagCode.GenreSplits
                Dim genreSplits As String = Nothing
                If TryGetTagValue(TagCode.GenreSplits, genreSplits) Then
                    Return genreSplits.Split(nullSplitterChars, StringSplitOptions.RemoveEmptyEntries)
                End If
                Return StringHelper.GetSplitValues(Genre)
            ' Maps each genre to its category through GenreCategories.Mapping, giving '' for
            ' unmapped genres and removing duplicates. A single genre without ';' short-cuts to a
            ' one-element result.
            Case TagCode.GenreCategory
                Dim category As String = Nothing
                Dim genres As String()
                If TryGetTagValue(TagCode.GenreSplits, category) Then
                    genres = category.Split(nullSplitterChars, StringSplitOptions.RemoveEmptyEntries)
                Else
                    If Genre.IndexOf(";"c) = -1 Then
                        Return New String() {If(Not GenreCategories.Mapping.TryGetValue(Genre, category), "", category)}
                    End If
                    genres = StringHelper.GetSplitValues(Genre)
                End If
                Dim categories As New List(Of String)()
                For i As Integer = genres.Length - 1 To 0 Step -1
                    Dim genreCategory As String = Nothing
                    If Not GenreCategories.Mapping.TryGetValue(genres(i), genreCategory) Then
                        genreCategory = ""
                    End If
                    If Not categories.Contains(genreCategory) Then
                        categories.Add(genreCategory)
                    End If
                Next
                Return categories.ToArray()
            Case TagCode.Keywords
                If (Me.tagCodeAndValues IsNot Nothing) Then
                    Dim i As Integer = (Me.tagCodeAndValues.Length - 1)
                    Do While (i >= 0)
                        If (Me.tagCodeAndValues(i).Code = key) Then
                            ' Keywords are split on ', ' or '; ' and keep empty pieces. A missing
                            ' keyword tag gives an empty array.
                            Return Me.tagCodeAndValues(i).Value.Split(New String() {", ", "; "}, StringSplitOptions.None)
                        End If
                        i -= 1
                    Loop
                End If
                Return New String(-1) {}
            Case Else
                Return StringHelper.GetSplitValues(Me.Tags(key))
        End Select
    End Function

    Public Function GetTagValues(ByVal key As TagCode, ByVal removeRole As Boolean) As String()
        If Not (removeRole) Then
            Return Me.GetTagValues(key)
        End If
        Return Me.GetTagValuesWithRoleStripped(key)
    End Function

    ''' <summary>
    ''' Removes role prefixes from split values. A value starting with a control character loses
    ''' that character, and one starting with character 2 and ending in ')' also loses its trailing
    ''' ' (…)' part first. For example, '\x02Name (vocals)' becomes 'Name'.
    ''' </summary>
    Public Function GetTagValuesWithRoleStripped(ByVal key As TagCode) As String()
        Dim values As String() = Me.GetTagValues(key)
        Dim i As Integer = values.Length - 1
        Do While (i >= 0)
            Dim value As String = values(i)
            If (value.Length > 0) AndAlso (value.Chars(0) < " "c) Then
                If (value.Chars(0) = ChrW(2)) AndAlso value.EndsWith(")") Then
                    Dim index As Integer = value.LastIndexOf(" (", StringComparison.Ordinal)
                    ' index > 1 keeps at least one name character after the prefix before cutting
                    ' off the bracketed part.
                    If (index > 1) Then
                        value = value.Substring(0, index).TrimEnd(New Char(-1) {})
                    End If
                End If
                values(i) = value.Substring(1)
            End If
            i -= 1
        Loop
        Return values
    End Function

    ''' <summary>
    ''' Artists with the given role, joined with '; '. Returns '' when there are none.
    ''' </summary>
    Private Function GetArtistTagValues(ByVal role As ArtistRole) As String
        Dim artists As List(Of String) = Me.GetPeople(TagCode.Artist, role)
        If (artists.Count = 0) Then
            Return ""
        End If
        If (artists.Count = 1) Then
            Return artists.Item(0)
        End If
        Dim joinedArtists As String = artists.Item(0)
        Dim lastIndex As Integer = (artists.Count - 1)
        Dim i As Integer = 1
        Do While (i <= lastIndex)
            joinedArtists = (joinedArtists & "; " & artists.Item(i))
            i += 1
        Loop
        Return joinedArtists
    End Function

    ''' <summary>
    ''' Returns '' when there is no artist. Otherwise it returns the first split name without a
    ''' control-character prefix, falling back to the first piece of the artist text.
    ''' </summary>
    Public Function GetFirstArtist() As String
        Dim artistPeople As String = Nothing
        Dim people As String()
        If (Me.artistId = 0) Then
            Return ""
        End If
        If Me.TryGetTagValue(TagCode.ArtistPeople, artistPeople) Then
            people = artistPeople.Split(nullSplitterChars, StringSplitOptions.RemoveEmptyEntries)
            Dim lastIndex As Integer = (people.Length - 1)
            Dim i As Integer = 0
            Do While (i <= lastIndex)
                ' Indexing Chars(0) works because RemoveEmptyEntries leaves no empty names.
                If (people(i).Chars(0) >= " "c) Then
                    Return people(i)
                End If
                i += 1
            Loop
        End If
        Return StringHelper.GetSplitValues(Me.Artist)(0)
    End Function

    Public Function GetSearchArtist() As String
        Return StringHelper.GetSearchArtist(Me.GetFirstArtist())
    End Function

    ''' <summary>
    ''' Role-stripped artist names, each turned into its search form and added through
    ''' StringHelper.AddToList.
    ''' </summary>
    Public Function GetSplitArtistNames() As String()
        Dim artists As New List(Of String)()
        Dim names As String() = Me.GetTagValuesWithRoleStripped(TagCode.ArtistPeople)
        For Each name As String In names
            StringHelper.AddToList(artists, StringHelper.GetSearchArtist(name))
        Next
        Return artists.ToArray()
    End Function

    ''' <summary>
    ''' For a listed artist who isn't the album artist, returns 'Name (Role)' with the role
    ''' localised. A performer entry already written as 'Name (…)' is returned as it is, and
    ''' anything else returns the name unchanged.
    ''' </summary>
    Public Function GetArtistNameWithRole(ByVal artist As String) As String
        Dim artistsWithRole As String
        Dim artistPeopleAndRoles As PersonAndRole()
        If (String.Compare(artist, Me.AlbumArtist, StringComparison.OrdinalIgnoreCase) <> 0) Then
            artistPeopleAndRoles = Me.GetPeopleAndRoles(TagCode.Artist)
            Dim lastIndex As Integer = (artistPeopleAndRoles.Length - 1)
            Dim i As Integer = 0
            Do While (i <= lastIndex)
                If (String.Compare(artistPeopleAndRoles(i).Name, artist, StringComparison.OrdinalIgnoreCase) = 0) Then
                    artistsWithRole = (artist & " (")
                    Select Case artistPeopleAndRoles(i).Role
                        Case ArtistRole.Guest
                            artistsWithRole = (artistsWithRole & Localisation.GetTranslation("aSplit.msg.GuAr", "Guest Artist"))
                        Case ArtistRole.Performer
                            artistsWithRole = (artistsWithRole & Localisation.GetTranslation("aSplit.msg.Performer", "Performer"))
                        Case ArtistRole.Remixer
                            artistsWithRole = (artistsWithRole & Localisation.GetTranslation("aSplit.msg.Remixer", "Remixer"))
                        Case Else
                            artistsWithRole = (artistsWithRole & Localisation.GetTranslation("aSplit.msg.Artist", "Artist"))
                    End Select
                    Return (artistsWithRole & ")")
                End If
                If ((artistPeopleAndRoles(i).Role = ArtistRole.Performer) AndAlso artistPeopleAndRoles(i).Name.StartsWith((artist & " ("), StringComparison.OrdinalIgnoreCase)) Then
                    Return artistPeopleAndRoles(i).Name
                End If
                i += 1
            Loop
        End If
        Return artist
    End Function

    ''' <summary>
    ''' Parses each split value of the tag with PersonAndRole.GetPersonAndRole and keeps the names
    ''' whose role matches.
    ''' </summary>
    Public Function GetPeople(ByVal key As TagCode, ByVal role As ArtistRole) As List(Of String)
        Dim values As List(Of String) = New List(Of String)()
        Dim valueList As String() = Me.GetTagValues(key)
        For Each tag As String In valueList
            Dim person As PersonAndRole = PersonAndRole.GetPersonAndRole(tag)
            If (person.Role = role) Then
                values.Add(person.Name)
            End If
        Next
        Return values
    End Function

    ''' <summary>
    ''' Same parsing as GetPeople, but keeps every entry with its role, in the original order.
    ''' </summary>
    Public Function GetPeopleAndRoles(ByVal key As TagCode) As PersonAndRole()
        Dim people As String() = Me.GetTagValues(key)
        Dim personAndRoles As PersonAndRole() = New PersonAndRole(people.Length - 1) {}
        Dim i As Integer = people.Length - 1
        Do While (i >= 0)
            personAndRoles(i) = PersonAndRole.GetPersonAndRole(people(i))
            i -= 1
        Loop
        Return personAndRoles
    End Function

    ''' <summary>
    ''' Default layout: title, artist, album, year, then the properties and location lines.
    ''' </summary>
    Public Function GetSummaryInformation() As String()
        Return ExecuteGetSummaryInformation(Nothing, Nothing, True, False)
    End Function

    ''' <summary>
    ''' Trims trailing empty rule sets and builds a NamingConvention for each remaining prompt. For
    ''' example, rules of lengths [2, 1, 0, 0] use the first two prompts, and prompts must be at
    ''' least as long as the rule sets kept.
    ''' </summary>
    Public Function GetSummaryInformation(ByVal prompts As String(), ByVal namingRules As NamingRule()(), ByVal fillBlanks As Boolean, ByVal splitMultiValueTags As Boolean) As String()
        Dim lastNonEmptyPromptIndex As Integer = -1
        Dim i As Integer = namingRules.Length - 1
        Do While (i >= 0)
            If (namingRules(i).Length > 0) Then
                lastNonEmptyPromptIndex = i
                Exit Do
            End If
            i -= 1
        Loop
        Dim selectedPrompts As String() = New String(lastNonEmptyPromptIndex) {}
        Dim namingConventions As NamingConvention() = New NamingConvention(lastNonEmptyPromptIndex) {}
        Dim index As Integer = 0
        Do While (index <= lastNonEmptyPromptIndex)
            selectedPrompts(index) = prompts(index)
            namingConventions(index) = New NamingConvention(namingRules(index))
            index += 1
        Loop
        Return ExecuteGetSummaryInformation(selectedPrompts, namingConventions, fillBlanks, splitMultiValueTags)
    End Function

    ''' <summary>
    ''' Result layout: one entry per prompt, or the fixed title, artist, album and year when
    ''' namingRules is Nothing, followed by the properties line and then the location, always in the
    ''' last two slots.
    ''' </summary>
    Private Function ExecuteGetSummaryInformation(ByVal prompts As String(), ByVal namingRules As NamingConvention(), ByVal fillBlanks As Boolean, ByVal splitMultiValueTags As Boolean) As String()
        Dim propertiesIndex As Integer
        Dim locationIndex As Integer
        Dim information As String()
        If (namingRules Is Nothing) Then
            ' Six slots: 0 title, 1 artist, 2 album, 3 year, 4 properties, 5 location. Slot 3
            ' stays Nothing for streams.
            information = New String(5) {}
            information(0) = Me.title
            information(1) = Me.Tags(TagCode.Artist)
            If (Me.IsContinuousStream) Then
                information(2) = Me.Tags(TagCode.Album)
                ' A stream with no title, artist or album shows its url as the title.
                If Not Me.TagHasValue(TagCode.Title) AndAlso Not Me.TagHasValue(TagCode.Artist) AndAlso Not Me.AlbumHasValue Then
                    information(0) = Me.Url.ToString()
                End If
            Else
                If (information(0).Length = 0) Then
                    information(0) = Me.DerivedTitle
                End If
                If (information(1).Length = 0) Then
                    information(1) = Localisation.GetTranslation("Main.msg.UnAr", "Unknown Artist")
                End If
                information(2) = Me.Tags(TagCode.Album)
                information(3) = Me.Tags(TagCode.YearOnly)
            End If
        Else
            information = New String(namingRules.Length + 1) {}
            Dim allRulesEmpty As Boolean = True
            Dim titleTagPromptIndexForContinuousStream As Integer = -1
            Dim index As Integer = 0
            Do While (index <= namingRules.Length - 1)
                Dim convention As NamingConvention = namingRules(index)
                ' A rule set made of a single bare field gets special handling. An empty title
                ' falls back to DerivedTitle, and artist, composer or genre can be shown as
                ' role-stripped values joined with '; '; genre is always split, the others only
                ' when splitMultiValueTags is set.
                If (convention.Rules.Length = 1) AndAlso String.IsNullOrEmpty(convention.Rules(0).Text) Then
                    Select Case convention.Rules(0).Field
                        Case TagCode.Title
                            titleTagPromptIndexForContinuousStream = index
                            If (Me.title.Length = 0) Then
                                information(index) = Me.DerivedTitle
                            Else
                                information(index) = convention.GetFormatedValue(Me, fillBlanks)
                            End If
                        Case TagCode.Artist, TagCode.Composer, TagCode.Genre
                            If Not splitMultiValueTags AndAlso convention.Rules(0).Field <> TagCode.Genre Then
                                information(index) = convention.GetFormatedValue(Me, fillBlanks)
                            Else
                                Dim values As String() = Me.GetTagValuesWithRoleStripped(convention.Rules(0).Field)
                                If (values.Length = 0) Then
                                    information(index) = ""
                                Else
                                    information(index) = values(0)
                                    For valueIndex As Integer = 1 To values.Length - 1
                                        information(index) &= "; " & values(valueIndex)
                                    Next
                                End If
                            End If
                        Case Else
                            information(index) = convention.GetFormatedValue(Me, fillBlanks)
                    End Select
                Else
                    information(index) = convention.GetFormatedValue(Me, fillBlanks)
                End If
                ' Emptiness is checked before the prompt is prefixed, so a prompt on its own
                ' doesn't count as content.
                If Not String.IsNullOrEmpty(information(index)) Then
                    allRulesEmpty = False
                End If
                If Not String.IsNullOrEmpty(prompts(index)) Then
                    information(index) = prompts(index) & " " & information(index)
                End If
                index += 1
            Loop
            ' For a stream where every field came out empty, the title slot shows the url,
            ' replacing the prompt text as well.
            If (Me.IsContinuousStream) Then
                If (allRulesEmpty) AndAlso (titleTagPromptIndexForContinuousStream <> -1) Then
                    information(titleTagPromptIndexForContinuousStream) = Me.Url.ToString()
                End If
            End If
        End If
        propertiesIndex = (information.Length - 2)
        locationIndex = (information.Length - 1)
        If Me.IsContinuousStream Then
            Dim bitrateText As String = Me.Bitrate.ToString()
            ' Bitrate texts that say nothing useful about a stream ('Lossless', unknown, '0k') are
            ' replaced by the plain 'Radio Stream' label.
            If (bitrateText = "Lossless") OrElse (bitrateText = Localisation.GetTranslation("Main.msg.UnkBitrat", "Unknown Bitrate")) OrElse (bitrateText = "0k") Then
                information(propertiesIndex) = Localisation.GetTranslation("Main.msg.RaSt", "Radio Stream")
            Else
                information(propertiesIndex) = (bitrateText & If((Me.Tags(TagCode.FileFormat).Length = 0), "", (" " & Me.Tags(TagCode.FileFormat))) & " " & Localisation.GetTranslation("Main.msg.RaSt", "Radio Stream"))
            End If
            information(locationIndex) = ""
        Else
            If (TypeOf Me Is PodcastEpisode) AndAlso (Me.Url.Scheme = UrlScheme.Web) Then
                information(propertiesIndex) = Localisation.GetTranslation("Main.msg.PoEp", "Podcast Episode")
                information(propertiesIndex) &= ", " & Me.DurationAdjusted.ToString()
                information(locationIndex) = Me.Url.ToString()
            ElseIf ((Me.Url.Scheme = UrlScheme.Web) AndAlso (Me.Duration.MilliSeconds = 0)) Then
                information(propertiesIndex) = Localisation.GetTranslation("Main.msg.WeSt", "Web Stream")
                information(locationIndex) = Me.Url.ToString()
            Else
                If (Me.IsMissing) Then
                    information(propertiesIndex) = Localisation.GetTranslation("Main.msg.Fnfael", "File not found at expected location")
                Else
                    information(propertiesIndex) = Me.GetPropertiesString()
                    If (Me.DurationAdjusted.MilliSeconds > 0) Then
                        If (information(propertiesIndex).Length > 0) Then
                            information(propertiesIndex) &= ", "
                        End If
                        information(propertiesIndex) &= Me.DurationAdjusted.ToString()
                    End If
                End If
                information(locationIndex) = Me.Url.ToString()
            End If
        End If
        Return information
    End Function

    ''' <summary>
    ''' Builds e.g. 'FLAC 44.1 kHz, &lt;bitrate&gt;, Stereo' from the format (FileKind for streams,
    ''' otherwise the extension), the sample rate, the bitrate or encoding quality, and the
    ''' channels. Parts are comma-separated and left out when unknown.
    ''' </summary>
    Public Function GetPropertiesString() As String
        Dim filenameExtension As String
        Dim builder As StringBuilder = New StringBuilder(128)
        If (Me.Duration.MilliSeconds < 0) Then
            builder.Append(Me.Tags(TagCode.FileKind))
            builder.Append(" "c)
        Else
            filenameExtension = Me.Url.FilenameExtension
            ' The extension includes its dot, so 3..5 characters means 2..4 letters; for example,
            ' '.mp3' gives 'MP3'.
            If ((filenameExtension.Length >= 3) AndAlso (filenameExtension.Length <= 5)) Then
                builder.Append(filenameExtension.Substring(1).ToUpper())
                builder.Append(" "c)
            End If
        End If
        If (Me.SampleRate = 0) Then
            If (builder.Length > 0) Then
                ' With no sample rate, the space left after the format is removed.
                builder.Length -= 1
            End If
        Else
            builder.Append(Me.Tags(TagCode.FileSampleRate))
        End If
        If (Me.Bitrate.Type <> BitrateType.Unknown) Then
            If (builder.Length > 0) Then
                builder.Append(", ")
            End If
            ' With the setting on and a known quality, 'V2' replaces the bitrate. Otherwise the
            ' quality is appended in brackets after the bitrate, e.g. '<bitrate> (V2)'.
            If (MusicBee.Settings.TaggingSettings.MetaData.ReplaceBitRateWithEncodingQuality) AndAlso (Me.EncodingQuality >= 0) Then
                builder.Append("V"c)
                builder.Append(Me.EncodingQuality.ToString())
            Else
                builder.Append(Me.Bitrate.ToString())
                If (Me.EncodingQuality >= 0) Then
                    builder.Append(" (V")
                    builder.Append(Me.EncodingQuality.ToString())
                    builder.Append(")"c)
                End If
            End If
        End If
        If (Me.ChannelCount <> 0) Then
            If (builder.Length > 0) Then
                builder.Append(", ")
            End If
            builder.Append(Me.Tags(TagCode.FileChannels))
        End If
        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Tests search words grouped by orIndices, where each entry is the last word index of a group
    ''' and the groups are alternatives. Every word in a group must occur in the title, artist,
    ''' album artist, album, year, genre, a searchable extra tag or, if enabled, the url. The first
    ''' group that fully matches, or the last word reached without failure, returns True.
    ''' </summary>
    Public Function TagsContain(ByVal words As String(), ByVal orIndices As Integer()) As Boolean
        Dim orIndex As Integer = 0
        Dim found As Boolean
        If Not MusicBee.Settings.GuiSettings.Search.IgnoreDiacriticMarks Then
            For i As Integer = 0 To words.Length - 1
                Dim value As String = words(i)
                If (Me.title.IndexOf(value, StringComparison.OrdinalIgnoreCase) = -1) AndAlso (Me.Artist.IndexOf(value, StringComparison.OrdinalIgnoreCase) = -1) Then
                    If (Me.albumArtistId = 0) OrElse (nameLookup(Me.albumArtistId).IndexOf(value, StringComparison.OrdinalIgnoreCase) = -1) Then
                        If (Me.albumId = 0) OrElse (Me.Album.IndexOf(value, StringComparison.OrdinalIgnoreCase) = -1) Then
                            If (Me.yearId = 0) OrElse (Me.Year.IndexOf(value, StringComparison.OrdinalIgnoreCase) = -1) Then
                                If (Me.genreId = 0) OrElse (Me.Genre.IndexOf(value, StringComparison.OrdinalIgnoreCase) = -1) Then
                                    found = False
                                    If Me.tagCodeAndValues IsNot Nothing Then
                                        For tagIndex As Integer = Me.tagCodeAndValues.Length - 1 To 0 Step -1
                                            If Fields.SearchFields(CInt(Me.tagCodeAndValues(tagIndex).Code)) AndAlso Me.tagCodeAndValues(tagIndex).Value.IndexOf(value, StringComparison.OrdinalIgnoreCase) <> -1 Then
                                                found = True
                                                Exit For
                                            End If
                                        Next
                                    End If
                                    If Not found Then
                                        If Not MusicBee.Settings.GuiSettings.Search.PlusFilename OrElse Me.Url.IsEmpty OrElse Me.Url.Location.IndexOf(value, StringComparison.OrdinalIgnoreCase) = -1 Then
                                            ' On a miss: in the last group the whole search fails.
                                            ' Past the end of an earlier group, that group already
                                            ' fully matched, so the result is True. Otherwise i
                                            ' jumps to the group's end and the next group is
                                            ' tried. For example, words [a, b, c, d] with
                                            ' orIndices [1, 3] and 'a' missing skip to 'c'.
                                            If orIndex = orIndices.Length - 1 Then
                                                Return False
                                            End If
                                            If i > orIndices(orIndex) Then
                                                Return True
                                            End If
                                            i = orIndices(orIndex)
                                            orIndex += 1
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Else
            ' Same search as above, but text fields use diacritic-insensitive matching; the year
            ' is still compared ordinally, ignoring case.
            For i As Integer = 0 To words.Length - 1
                Dim value As String = words(i)
                If Not StringHelper.DiacriticInsensitiveContains(Me.title, value) AndAlso Not StringHelper.DiacriticInsensitiveContains(Me.Artist, value) Then
                    If (Me.albumArtistId = 0) OrElse Not StringHelper.DiacriticInsensitiveContains(nameLookup(Me.albumArtistId), value) Then
                        If (Me.albumId = 0) OrElse Not StringHelper.DiacriticInsensitiveContains(Me.Album, value) Then
                            If (Me.yearId = 0) OrElse (Me.Year.IndexOf(value, StringComparison.OrdinalIgnoreCase) = -1) Then
                                If (Me.genreId = 0) OrElse Not StringHelper.DiacriticInsensitiveContains(Me.Genre, value) Then
                                    found = False
                                    If Me.tagCodeAndValues IsNot Nothing Then
                                        For tagIndex As Integer = Me.tagCodeAndValues.Length - 1 To 0 Step -1
                                            If Fields.SearchFields(CInt(Me.tagCodeAndValues(tagIndex).Code)) AndAlso StringHelper.DiacriticInsensitiveContains(Me.tagCodeAndValues(tagIndex).Value, value) Then
                                                found = True
                                                Exit For
                                            End If
                                        Next
                                    End If
                                    If Not found Then
                                        If Not MusicBee.Settings.GuiSettings.Search.PlusFilename OrElse Me.Url.IsEmpty OrElse Not StringHelper.DiacriticInsensitiveContains(Me.Url.Location, value) Then
                                            If orIndex = orIndices.Length - 1 Then
                                                Return False
                                            End If
                                            If i > orIndices(orIndex) Then
                                                Return True
                                            End If
                                            i = orIndices(orIndex)
                                            orIndex += 1
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' Same grouping rules as the other overload, but searchFields, indexed by TagCode value,
    ''' chooses the fields to check. Fixed positions in it switch the title, artist, album-artist,
    ''' album, year, genre and url location checks on or off.
    ''' </summary>
    Public Function TagsContain(ByVal words As String(), ByVal orIndices As Integer(), ByVal searchFields As Boolean()) As Boolean
        Dim orIndex As Integer = 0
        Dim found As Boolean
        If Not MusicBee.Settings.GuiSettings.Search.IgnoreDiacriticMarks Then
            For i As Integer = 0 To words.Length - 1
                Dim value As String = words(i)
                If Not searchFields(65) OrElse (Me.title.IndexOf(value, StringComparison.OrdinalIgnoreCase) = -1) Then
                    If Not searchFields(32) OrElse (Me.Artist.IndexOf(value, StringComparison.OrdinalIgnoreCase) = -1) Then
                        If Not searchFields(31) OrElse (Me.albumArtistId = 0) OrElse (nameLookup(Me.albumArtistId).IndexOf(value, StringComparison.OrdinalIgnoreCase) = -1) Then
                            If Not searchFields(30) OrElse (Me.albumId = 0) OrElse (Me.Album.IndexOf(value, StringComparison.OrdinalIgnoreCase) = -1) Then
                                If Not searchFields(88) OrElse (Me.yearId = 0) OrElse (Me.Year.IndexOf(value, StringComparison.OrdinalIgnoreCase) = -1) Then
                                    If Not searchFields(59) OrElse (Me.genreId = 0) OrElse (Me.Genre.IndexOf(value, StringComparison.OrdinalIgnoreCase) = -1) Then
                                        found = False
                                        If Me.tagCodeAndValues IsNot Nothing Then
                                            For tagIndex As Integer = Me.tagCodeAndValues.Length - 1 To 0 Step -1
                                                If searchFields(CInt(Me.tagCodeAndValues(tagIndex).Code)) AndAlso Me.tagCodeAndValues(tagIndex).Value.IndexOf(value, StringComparison.OrdinalIgnoreCase) <> -1 Then
                                                    found = True
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                        If Not found Then
                                            If Not searchFields(2) OrElse Me.Url.Location.IndexOf(value, StringComparison.OrdinalIgnoreCase) = -1 Then
                                                If orIndex = orIndices.Length - 1 Then
                                                    Return False
                                                End If
                                                If i > orIndices(orIndex) Then
                                                    Return True
                                                End If
                                                i = orIndices(orIndex)
                                                orIndex += 1
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Else
            For i As Integer = 0 To words.Length - 1
                Dim value As String = words(i)
                If Not searchFields(65) OrElse Not StringHelper.DiacriticInsensitiveContains(Me.title, value) Then
                    If Not searchFields(32) OrElse Not StringHelper.DiacriticInsensitiveContains(Me.Artist, value) Then
                        If Not searchFields(31) OrElse (Me.albumArtistId = 0) OrElse Not StringHelper.DiacriticInsensitiveContains(nameLookup(Me.albumArtistId), value) Then
                            If Not searchFields(30) OrElse (Me.albumId = 0) OrElse Not StringHelper.DiacriticInsensitiveContains(Me.Album, value) Then
                                If Not searchFields(88) OrElse (Me.yearId = 0) OrElse (Me.Year.IndexOf(value, StringComparison.OrdinalIgnoreCase) = -1) Then
                                    If Not searchFields(59) OrElse (Me.genreId = 0) OrElse Not StringHelper.DiacriticInsensitiveContains(Me.Genre, value) Then
                                        found = False
                                        If Me.tagCodeAndValues IsNot Nothing Then
                                            For tagIndex As Integer = Me.tagCodeAndValues.Length - 1 To 0 Step -1
                                                If searchFields(CInt(Me.tagCodeAndValues(tagIndex).Code)) AndAlso StringHelper.DiacriticInsensitiveContains(Me.tagCodeAndValues(tagIndex).Value, value) Then
                                                    found = True
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                        If Not found Then
                                            If Not searchFields(2) OrElse Not StringHelper.DiacriticInsensitiveContains(Me.Url.Location, value) Then
                                                If orIndex = orIndices.Length - 1 Then
                                                    Return False
                                                End If
                                                If i > orIndices(orIndex) Then
                                                    Return True
                                                End If
                                                i = orIndices(orIndex)
                                                orIndex += 1
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' True only when an album name is stored; the computed album fallbacks don't count.
    ''' </summary>
    Public ReadOnly Property AlbumHasValue() As Boolean
        Get
            Return (Me.albumId <> 0)
        End Get
    End Property

    ''' <summary>
    ''' A disc or track number of -1 (text kept in the pair) counts as having a value. Other codes
    ''' need a non-blank stored pair, so computed values don't count.
    ''' </summary>
    Public Function TagHasValue(ByVal key As TagCode) As Boolean
        Select Case key
            Case TagCode.Title
                Return (Me.title.Length > 0)
            Case TagCode.Artist
                Return (Me.artistId <> 0)
            Case TagCode.AlbumArtist
                Return (Me.albumArtistId <> 0)
            Case TagCode.Album
                Return (Me.albumId <> 0)
            Case TagCode.Year
                Return (Me.yearId <> 0)
            Case TagCode.Genre
                Return (Me.genreId <> 0)
            Case TagCode.DiscNo
                Return (Me.discNumber <> 0)
            Case TagCode.TrackNo
                Return (Me.trackNumber <> 0)
            Case Else
                Return Not (Me.IndexOf(key) = -1)
        End Select
    End Function

    ''' <summary>
    ''' Wipes all tag state and every flag, including ticked, duplicate and lyrics bits. Technical
    ''' fields, rating and gains are untouched.
    ''' </summary>
    Public Sub ClearTags()
        Me.title = ""
        Me.artistId = 0
        Me.albumArtistId = 0
        Me.albumId = 0
        Me.yearId = 0
        Me.genreId = 0
        Me.discNumber = 0
        Me.trackNumber = 0
        Me.flags = CType(0, FlagBits)
        Me.tagCodeAndValues = Nothing
    End Sub

    ''' <summary>
    ''' Compares the tags that matter for deciding whether a file changed. Cue-sheet tracks skip
    ''' title, disc and track, a trailing null in the people lists is ignored, and an artist people
    ''' list that is empty on either side is not treated as a difference.
    ''' </summary>
    Public Function HasSameTags(ByVal file As MediaFile) As Boolean
        If Not Me.IsVirtualFile Then
            If String.Compare(Me.title, file.title, StringComparison.Ordinal) <> 0 OrElse Me.discNumber <> file.discNumber OrElse Me.trackNumber <> file.trackNumber Then
                Return False
            End If
        End If

        Dim artistPeopleBefore As String = Me.GetTagValue(TagCode.ArtistPeople)
        Dim artistPeopleAfter As String = file.GetTagValue(TagCode.ArtistPeople)
        If (String.Compare(artistPeopleBefore, artistPeopleAfter, StringComparison.Ordinal) <> 0) Then
            If artistPeopleBefore.EndsWith(vbNullChar) Then
                artistPeopleBefore = artistPeopleBefore.Substring(0, (artistPeopleBefore.Length - 1))
            End If
            If artistPeopleAfter.EndsWith(vbNullChar) Then
                artistPeopleAfter = artistPeopleAfter.Substring(0, (artistPeopleAfter.Length - 1))
            End If
            If (String.Compare(artistPeopleBefore, artistPeopleAfter, StringComparison.Ordinal) <> 0) AndAlso (artistPeopleBefore.Length > 0) AndAlso (artistPeopleAfter.Length > 0) Then
                Return False
            End If
        End If

        Dim composerPeopleBefore As String = Me.GetTagValue(TagCode.ComposerPeople)
        Dim composerPeopleAfter As String = file.GetTagValue(TagCode.ComposerPeople)
        ' Unlike the artist list, a composer people list that is present on one side only counts
        ' as a difference.
        If (String.Compare(composerPeopleBefore, composerPeopleAfter, StringComparison.Ordinal) <> 0) Then
            If composerPeopleBefore.EndsWith(vbNullChar) Then
                composerPeopleBefore = composerPeopleBefore.Substring(0, (composerPeopleBefore.Length - 1))
            End If
            If composerPeopleAfter.EndsWith(vbNullChar) Then
                composerPeopleAfter = composerPeopleAfter.Substring(0, (composerPeopleAfter.Length - 1))
            End If
            If (String.Compare(composerPeopleBefore, composerPeopleAfter, StringComparison.Ordinal) <> 0) Then
                Return False
            End If
        End If

        ' The ids are compared directly; the interning tables give identical text the same id, so
        ' equal ids mean equal text.
        Return Me.artistId = file.artistId AndAlso Me.albumArtistId = file.albumArtistId AndAlso Me.albumId = file.albumId AndAlso Me.yearId = file.yearId AndAlso Me.genreId = file.genreId AndAlso String.Compare(Me.GetTagValue(TagCode.Comment), file.GetTagValue(TagCode.Comment), StringComparison.Ordinal) = 0 AndAlso String.Compare(Me.GetTagValue(TagCode.Grouping), file.GetTagValue(TagCode.Grouping), StringComparison.Ordinal) = 0 AndAlso String.Compare(Me.GetTagValue(TagCode.Publisher), file.GetTagValue(TagCode.Publisher), StringComparison.Ordinal) = 0 AndAlso String.Compare(Me.GetTagValue(TagCode.Mood), file.GetTagValue(TagCode.Mood), StringComparison.Ordinal) = 0 AndAlso String.Compare(Me.GetTagValue(TagCode.Occasion), file.GetTagValue(TagCode.Occasion), StringComparison.Ordinal) = 0
    End Function

    ''' <summary>
    ''' Intersects this file's tags with another file's for a multi-selection. Each tag that
    ''' differs, ignoring case, is cleared here and its code added to differences, and codes set
    ''' only on the other file are reported as well. Genres are intersected item by item.
    ''' </summary>
    Public Sub JoinTags(ByVal file As MediaFile, ByVal differences As HashSet(Of TagCode))
        Dim i As Integer
        Dim genres As String() = Nothing
        If String.Compare(Me.title, file.title, StringComparison.OrdinalIgnoreCase) <> 0 Then
            Me.title = ""
            differences.Add(TagCode.Title)
        End If
        If String.Compare(Me.Artist, file.Artist, StringComparison.OrdinalIgnoreCase) <> 0 Then
            Me.artistId = 0
            differences.Add(TagCode.Artist)
        End If
        If String.Compare(nameLookup(Me.albumArtistId), nameLookup(file.albumArtistId), StringComparison.OrdinalIgnoreCase) <> 0 Then
            Me.albumArtistId = 0
            differences.Add(TagCode.AlbumArtist)
        End If
        If String.Compare(Me.Album, file.Album, StringComparison.OrdinalIgnoreCase) <> 0 Then
            Me.albumId = 0
            differences.Add(TagCode.Album)
        End If
        If String.Compare(Me.Year, file.Year, StringComparison.OrdinalIgnoreCase) <> 0 Then
            Me.yearId = 0
            differences.Add(TagCode.Year)
        End If
        ' Disc and track are cleared through the indexer, so any stored text pair is blanked as
        ' well as the number.
        If (file.discNumber <> Me.discNumber) Then
            Me.Tags(TagCode.DiscNo) = ""
            differences.Add(TagCode.DiscNo)
        End If
        If (file.trackNumber <> Me.trackNumber) Then
            Me.Tags(TagCode.TrackNo) = ""
            differences.Add(TagCode.TrackNo)
        End If
        If file.ShowClassicialTags Then
            Me.ShowClassicialTags = True
        End If
        If (Me.tagCodeAndValues IsNot Nothing) Then
            i = (Me.tagCodeAndValues.Length - 1)
            Do While (i >= 0)
                Dim value As TagCodeValuePair = Me.tagCodeAndValues(i)
                ' The genre split list is remembered here and handled after the loop together with
                ' the genre field.
                If (value.Code = TagCode.GenreSplits) Then
                    genres = value.Value.Split(nullSplitterChars, StringSplitOptions.RemoveEmptyEntries)
                ElseIf Not file.TagHasValue(value.Code) Then
                    Me.RemoveTag(value.Code)
                    If (value.Value.Length > 0) Then
                        differences.Add(value.Code)
                    End If
                ElseIf (value.Code = Media.File.Tagging.CustomTags.InvolvedPeopleField) Then
                    ' The involved-people field is compared in normalised form, because the other
                    ' file's indexer returns it normalised.
                    If (String.Compare(file.Tags(value.Code), Media.File.Tagging.GetNormalisedArtistCreditList(value.Value), StringComparison.OrdinalIgnoreCase) <> 0) Then
                        Me.RemoveTag(value.Code)
                        differences.Add(value.Code)
                    End If
                ElseIf (String.Compare(file.Tags(value.Code), value.Value, StringComparison.OrdinalIgnoreCase) <> 0) Then
                    Me.RemoveTag(value.Code)
                    differences.Add(value.Code)
                End If
                i -= 1
            Loop
        End If
        If (file.tagCodeAndValues IsNot Nothing) Then
            i = (file.tagCodeAndValues.Length - 1)
            Do While (i >= 0)
                Dim code As TagCode = file.tagCodeAndValues(i).Code
                If ((file.tagCodeAndValues(i).Value.Length > 0) AndAlso Not (Me.TagHasValue(code))) Then
                    differences.Add(code)
                End If
                i -= 1
            Loop
        End If
        ' With no genre here, only the other file having one is reported; nothing is intersected.
        If (Me.genreId = 0) Then
            If (file.genreId <> 0) Then
                differences.Add(TagCode.Genre)
            End If
            Return
        End If
        If ((genres Is Nothing) OrElse (genres.Length = 0)) Then
            genres = New String() {Me.Genre}
        End If
        Dim joinedGenres As New List(Of String)()
        Dim fileGenres As String() = file.GetTagValues(TagCode.GenreSplits)
        ' Keeps the genres present in both lists. For example, ['Rock', 'Pop'] against ['Pop',
        ' 'Jazz'] leaves 'Pop' as the genre, blanks GenreSplits and reports Genre as different.
        If (fileGenres.Length <> genres.Length) Then
            differences.Add(TagCode.Genre)
        End If
        For j As Integer = 0 To genres.Length - 1
            Dim matched As Boolean = False
            For k As Integer = 0 To fileGenres.Length - 1
                If (String.Compare(genres(j), fileGenres(k), StringComparison.OrdinalIgnoreCase) = 0) Then
                    joinedGenres.Add(genres(j))
                    matched = True
                    Exit For
                End If
            Next
            If Not matched Then
                differences.Add(TagCode.Genre)
            End If
        Next
        If (joinedGenres.Count = 0) Then
            Me.genreId = 0
        Else
            Me.Tags(TagCode.Genre) = joinedGenres.Item(0)
        End If
        If (joinedGenres.Count <= 1) Then
            Me.Tags(TagCode.GenreSplits) = ""
        Else
            Me.Tags(TagCode.GenreSplits) = StringHelper.GetCombinedValue(joinedGenres.ToArray(), ChrW(0))
        End If
        If (Me.genreId <> file.genreId) OrElse (Me.Tags(TagCode.GenreSplits) <> file.Tags(TagCode.GenreSplits)) Then
            differences.Add(TagCode.Genre)
        End If
    End Sub

    ''' <summary>
    ''' Position of the last pair with this code, or -1 when the code is absent or its value is
    ''' blank.
    ''' </summary>
    Private Function IndexOf(ByVal code As TagCode) As Integer
        If (Me.tagCodeAndValues IsNot Nothing) Then
            Dim i As Integer = Me.tagCodeAndValues.Length - 1
            Do While (i >= 0)
                If (Me.tagCodeAndValues(i).Code = code) Then
                    If (Me.tagCodeAndValues(i).Value.Length = 0) Then
                        Return -1
                    End If
                    Return i
                End If
                i -= 1
            Loop
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Blanks the value instead of deleting the entry, so the array never shrinks. DiscNo and
    ''' TrackNo also zero the parsed number, and removing the cue sheet makes the item non-virtual.
    ''' </summary>
    Public Sub RemoveTag(ByVal key As TagCode)
        If (key = TagCode.DiscNo) Then
            Me.discNumber = 0
        ElseIf (key = TagCode.TrackNo) Then
            Me.trackNumber = 0
        End If
        Dim index As Integer = Me.IndexOf(key)
        If (index <> -1) Then
            Me.tagCodeAndValues(index).Value = ""
            If (key = TagCode.FileCueSheet) Then
                Me.flags = (Me.flags And Not FlagBits.IsVirtualFile)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Album gain is checked only when includeAlbum is set and the item has an album.
    ''' </summary>
    Public Function IsReplayGainAnyValuesMissing(Optional ByVal includeAlbum As Boolean = True) As Boolean
        Return (Me.GetReplayGainValues(GainType.Track).IsEmpty OrElse (includeAlbum AndAlso Me.AlbumHasValue AndAlso Me.GetReplayGainValues(GainType.Album).IsEmpty))
    End Function

    ''' <summary>
    ''' Prefers the null-separated FileReplayGain text. Without it, File.ReplayGain reads the values
    ''' from the file at the url.
    ''' </summary>
    Public Function GetReplayGainValues() As GainCollection
        If (Me.Tags(TagCode.FileReplayGain).Length > 0) Then
            Dim gains As New GainCollection()
            gains.Parse(Me.Tags(TagCode.FileReplayGain).Split(New Char(0) {}))
            Return gains
        End If
        Return File.ReplayGain.GetReplayGainValues(Me.Url)
    End Function

    ''' <summary>
    ''' Built from the stored track and album gains, with empty values left out.
    ''' </summary>
    Public Function GetReplayGainValues(ByVal cachedValues As Boolean) As GainCollection
        Dim gains As New GainCollection()
        Dim trackGainInformation As GainInformation = Me.GetReplayGainValues(GainType.Track)
        If Not (trackGainInformation.IsEmpty) Then
            gains.Add(GainType.Track, trackGainInformation)
        End If
        Dim albumGainInformation As GainInformation = Me.GetReplayGainValues(GainType.Album)
        If Not (albumGainInformation.IsEmpty) Then
            gains.Add(GainType.Album, albumGainInformation)
        End If
        Return gains
    End Function

    ''' <summary>
    ''' Decodes the stored offset: 10325 gives (10325 - 10000) / 100 = +3.25 dB. 0 gives an empty
    ''' GainInformation.
    ''' </summary>
    Public Function GetReplayGainValues(ByVal gainType As GainType) As GainInformation
        If (gainType = GainType.Album) Then
            If (Me.albumGain = 0) Then
                Return New GainInformation()
            End If
            Return New GainInformation((CInt(Me.albumGain) - 10000) / 100.0, 0.0)
        End If
        If (Me.trackGain = 0) Then
            Return New GainInformation()
        End If
        Return New GainInformation((CInt(Me.trackGain) - 10000) / 100.0, 0.0)
    End Function

    ''' <summary>
    ''' Encodes each gain as dB × 100 + 10000, e.g. +3.25 dB as 10325. A missing value, or one at or
    ''' beyond ±100 dB, is stored as 0, meaning none; this keeps encodings inside 1..19999 so 0 is
    ''' never a real gain.
    ''' </summary>
    Public Sub SetGain(ByVal values As GainCollection)
        Dim gain As GainInformation = Nothing
        If Not values.TryGetValue(GainType.Track, gain) Then
            Me.trackGain = 0
        ElseIf gain.AdjustmentDb <= -100 OrElse gain.AdjustmentDb >= 100 Then
            Me.trackGain = 0
        Else
            Me.trackGain = CUShort(gain.AdjustmentDb * 100 + 10000)
        End If
        If Not values.TryGetValue(GainType.Album, gain) Then
            Me.albumGain = 0
            Return
        End If
        If gain.AdjustmentDb <= -100 OrElse gain.AdjustmentDb >= 100 Then
            Me.albumGain = 0
            Return
        End If
        Me.albumGain = CUShort(gain.AdjustmentDb * 100 + 10000)
    End Sub

    ''' <summary>
    ''' Clears both stored gains and blanks the cached FileReplayGain text, so GetReplayGainValues()
    ''' reads from the file next time.
    ''' </summary>
    Public Sub ClearGain()
        Me.trackGain = 0
        Me.albumGain = 0
        Me.RemoveTag(TagCode.FileReplayGain)
    End Sub

#Region "Static Sort Members"

    ''' <summary>
    ''' Compares through the artist lookup's comparable values; equal ids return 0 without a string
    ''' comparison.
    ''' </summary>
    Public Shared Function CompareArtistSortField(ByVal file1 As MediaFile, ByVal file2 As MediaFile, ByVal sortingField As TagCode) As Integer
        Return nameLookup.Compare(file1.artistId, file2.artistId)
    End Function

    ''' <summary>
    ''' Compares the album-artist fallback chain's comparable values, using the current culture and
    ''' ignoring case.
    ''' </summary>
    Public Shared Function CompareAlbumArtistSortField(ByVal file1 As MediaFile, ByVal file2 As MediaFile, ByVal sortingField As TagCode) As Integer
        Return String.Compare(file1.ComparableAlbumArtist, file2.ComparableAlbumArtist, StringComparison.CurrentCultureIgnoreCase)
    End Function

    Public Shared Function CompareAlbumSortField(ByVal file1 As MediaFile, ByVal file2 As MediaFile, ByVal sortingField As TagCode) As Integer
        Return albumLookup.Compare(file1.albumId, file2.albumId)
    End Function

    Public Shared Function CompareYearSortField(ByVal file1 As MediaFile, ByVal file2 As MediaFile) As Integer
        Return yearLookup.Compare(file1.yearId, file2.yearId)
    End Function

    Public Shared Function CompareGenreSortField(ByVal file1 As MediaFile, ByVal file2 As MediaFile, ByVal sortingField As TagCode) As Integer
        Return genreLookup.Compare(file1.genreId, file2.genreId)
    End Function

    ''' <summary>
    ''' Compares sort titles where tagged, unless sort tags are disabled, in which case plain titles
    ''' are compared.
    ''' </summary>
    Public Shared Function CompareTitleSortField(ByVal file1 As MediaFile, ByVal file2 As MediaFile, ByVal sortingField As TagCode) As Integer
        If (MusicBee.Settings.GuiSettings.Sort.DisableSortAsTags) Then
            Return MediaFileComparer.CompareNames(file1.title, file2.title, True)
        End If
        Return MediaFileComparer.CompareNames(If(((file1.flags And FlagBits.HasSortTitle) = 0), file1.title, file1.GetTagValue(TagCode.SortTitle)), If(((file2.flags And FlagBits.HasSortTitle) = 0), file2.title, file2.GetTagValue(TagCode.SortTitle)), True)
    End Function

    ''' <summary>
    ''' Recomputes the comparable form of every artist entry from its stored text, so existing
    ''' entries pick up any change in how MediaFileComparer builds them.
    ''' </summary>
    Public Shared Sub ResetComparableArtistNames()
        nameLookup.ResetComputedValues()
    End Sub

    Public Shared Sub ResetComparableAlbumNames()
        albumLookup.ResetComputedValues()
    End Sub

    ''' <summary>
    ''' Refreshes both the artist and album tables; the year and genre tables have no derived form
    ''' to refresh.
    ''' </summary>
    Public Shared Sub ResetComparableValues()
        nameLookup.ResetComputedValues()
        albumLookup.ResetComputedValues()
    End Sub

#End Region

    Private Shared nextUniqueId As Integer = 0
    Private Shared nextGuid As Integer = 10000000
    ''' <summary>
    ''' 256 slots indexed by TagCode value, filled by the shared constructor with the
    ''' virtual-template index for each code.
    ''' </summary>
    Private Shared ReadOnly virtualTagMapping As Integer() = New Integer(Byte.MaxValue) {}
    ''' <summary>
    ''' Eleven display names: slot 0 is the unknown value and slots 1 to 10 match the channel
    ''' numbers that FileChannels accepts.
    ''' </summary>
    Private Shared ReadOnly channelDescription As String() = New String(10) {}
    ''' <summary>
    ''' One-element array whose element is the default Char (code 0), used to split null-separated
    ''' multi-value tags.
    ''' </summary>
    Private Shared ReadOnly nullSplitterChars As Char() = New Char(0) {}
    ''' <summary>
    ''' Capacities are starting sizes only; each table grows as new strings are interned and also
    ''' picks its bucket count from them.
    ''' </summary>
    Private Shared ReadOnly nameLookup As New TagReferenceData(4096, TagReferenceComparerType.ArtistName)
    Private Shared ReadOnly albumLookup As New TagReferenceData(2048, TagReferenceComparerType.AlbumName)
    Private Shared ReadOnly yearLookup As New TagReferenceData(128, TagReferenceComparerType.Year)
    Private Shared ReadOnly genreLookup As New TagReferenceData(256, TagReferenceComparerType.Standard)
    ''' <summary>
    ''' en-GB when the current culture is en-US, otherwise en-US. It gives year text the current
    ''' culture can't parse as a date a second try.
    ''' </summary>
    Private Shared ReadOnly alternativeCulture As New System.Globalization.CultureInfo(If(String.Compare(System.Globalization.CultureInfo.CurrentCulture.Name, "en-US", StringComparison.OrdinalIgnoreCase) = 0, "en-GB", "en-US"))
    ''' <summary>
    ''' Per-thread caches for VirtualTags. Each thread starts with version 0 and Nothing arrays
    ''' until VirtualTags first builds them.
    ''' </summary>
    <ThreadStatic()> _
    Private Shared virtualTagsVerison As Integer
    <ThreadStatic()> _
    Private Shared virtualNamingRules As NamingRule()()
    <ThreadStatic()> _
    Private Shared virtualTagValues As StringBuilder()

    ''' <summary>
    ''' Fills the localised channel names and builds the code-to-index table for virtual tags, once
    ''' per process.
    ''' </summary>
    Shared Sub New()
        channelDescription(0) = Localisation.UnknownValue
        channelDescription(1) = Localisation.GetTranslation("Main.chan.1", "Mono")
        channelDescription(2) = Localisation.GetTranslation("Main.chan.2", "Stereo")
        channelDescription(3) = Localisation.GetTranslation("Main.chan.3", "3 Channels")
        channelDescription(4) = Localisation.GetTranslation("Main.chan.4", "4 Channels")
        channelDescription(5) = Localisation.GetTranslation("Main.chan.5", "5 Channels")
        channelDescription(6) = Localisation.GetTranslation("Main.chan.6", "5.1")
        channelDescription(7) = Localisation.GetTranslation("Main.chan.7", "7 Channels")
        channelDescription(8) = Localisation.GetTranslation("Main.chan.8", "8 Channels")
        channelDescription(9) = Localisation.GetTranslation("Main.chan.9", "Joint Stereo")
        channelDescription(10) = Localisation.GetTranslation("Main.chan.10", "Dual")
        Dim i As Integer = 0
        ' Inverts VirtualTags.GetTagCode over all 256 slots. If several indices give the same
        ' code, the highest index wins.
        Do While (i <= (virtualTagMapping.Length - 1))
            virtualTagMapping(CInt(File.Tagging.VirtualTags.GetTagCode(i))) = i
            i = (i + 1)
        Loop
    End Sub

    ''' <summary>
    ''' Interning table that gives each distinct string (compared case-sensitively) a stable integer
    ''' id. Each entry stores a precomputed comparable form and the id of the first case-insensitive
    ''' variant seen. Id 0 is always the empty string, entries are only ever added, and Set and
    ''' ResetComputedValues run under cacheLock.
    ''' </summary>
    Private Class TagReferenceData

        ''' <summary>
        ''' One entry per id. The array grows in chunks, so its Length is usually larger than
        ''' cacheItemCount.
        ''' </summary>
        Private cache As ComparableTagData()

        Private ReadOnly cacheLock As New Object()

        Private cacheItemCount As Integer

        Private ReadOnly comparerType As TagReferenceComparerType

        ''' <summary>
        ''' Hash buckets of (text, id) pairs, used only by Set to find existing ids.
        ''' </summary>
        Private buckets As BucketList()

        Public Sub New(ByVal initialCapacity As Integer, ByVal comparer As TagReferenceComparerType)
            Me.cache = New ComparableTagData(initialCapacity - 1) {}
            Me.comparerType = comparer
            Me.cache(0) = New ComparableTagData("", 0, "")
            Me.cacheItemCount = 1
            ' The bucket count depends on the initial capacity: 71 below 1024, 1327 below 4096,
            ' otherwise 2801. nameLookup (4096) therefore gets 2801 buckets, albumLookup (2048)
            ' 1327, and the year and genre tables 71.
            Me.buckets = New BucketList(If(initialCapacity < 1024, 70, If(initialCapacity < 4096, 1326, 2800))) {}
            ' Registers the empty string as id 0 in its bucket. Set never searches for it, because
            ' empty input returns 0 before hashing.
            Dim index As Integer = Math.Abs(StringComparer.OrdinalIgnoreCase.GetHashCode("")) Mod Me.buckets.Length
            Me.buckets(index).Items = New KeyValuePair(Of String, Integer)(5) {}
            Me.buckets(index).Count = 1
            Me.buckets(index).Items(0) = New KeyValuePair(Of String, Integer)("", 0)
        End Sub

        ''' <summary>
        ''' Returns the id for value, adding it if this exact spelling is new. Nothing or an empty
        ''' string always gives 0 without locking.
        ''' </summary>
        Public Function [Set](ByVal value As String) As Integer
            If String.IsNullOrEmpty(value) Then
                Return 0
            End If
            SyncLock Me.cacheLock
                ' The bucket is chosen with the configured case-insensitive comparer, so case
                ' variants land in the same bucket and can be linked.
                Dim hash As Integer = Math.Abs(MusicBee.Settings.EnvironmentSettings.StringComparerCaseInsensitive.GetHashCode(value)) Mod Me.buckets.Length
                Dim count As Integer = Me.buckets(hash).Count
                Dim existingCaseInsensitiveId As Integer = -1
                Dim items As KeyValuePair(Of String, Integer)() = Me.buckets(hash).Items
                If items Is Nothing Then
                    items = New KeyValuePair(Of String, Integer)(5) {}
                    Me.buckets(hash).Items = items
                Else
                    For index As Integer = 0 To count - 1
                        If (String.Compare(items(index).Key, value, StringComparison.OrdinalIgnoreCase) = 0) Then
                            ' An exact ordinal match returns its id. A match differing only in
                            ' case is remembered for the new entry, so adding 'ABBA' after 'Abba'
                            ' (id 5) creates a new id whose CaseInsensitiveIndex is 5.
                            If (String.Compare(items(index).Key, value, StringComparison.Ordinal) = 0) Then
                                Return items(index).Value
                            End If
                            If (existingCaseInsensitiveId = -1) Then
                                existingCaseInsensitiveId = items(index).Value
                            End If
                        End If
                    Next
                    ' Grows by 6 when only one free slot would be left, so the write just below
                    ' always has room.
                    If ((count + 1) = items.Length) Then
                        Array.Resize(items, (items.Length + 6))
                        Me.buckets(hash).Items = items
                    End If
                End If
                items(count) = New KeyValuePair(Of String, Integer)(value, Me.cacheItemCount)
                Me.buckets(hash).Count = (count + 1)
                ' The first spelling of a name becomes its own case-insensitive id.
                If (existingCaseInsensitiveId = -1) Then
                    existingCaseInsensitiveId = Me.cacheItemCount
                End If
                If (Me.cacheItemCount = Me.cache.Length) Then
                    ' Grows by 256 while the cache holds at most 1024 entries, then by 2048.
                    Array.Resize(Me.cache, (Me.cache.Length + If((Me.cache.Length <= 1024), 256, 2048)))
                End If
                Select Case Me.comparerType
                    Case TagReferenceComparerType.Standard
                        Me.cache(Me.cacheItemCount) = New ComparableTagData(value, existingCaseInsensitiveId, value)
                    Case TagReferenceComparerType.ArtistName
                        ' Artist and album entries store the normalised form from
                        ' MediaFileComparer; standard entries (genres) compare on their raw text.
                        Me.cache(Me.cacheItemCount) = New ComparableTagData(value, existingCaseInsensitiveId, MediaFileComparer.GetComparableArtistName(value))
                    Case TagReferenceComparerType.AlbumName
                        Me.cache(Me.cacheItemCount) = New ComparableTagData(value, existingCaseInsensitiveId, MediaFileComparer.GetComparableAlbumName(value))
                    Case TagReferenceComparerType.Year
                        ' Up to four characters are kept as they are. Longer text that parses as a
                        ' date in the current or the alternative culture becomes yyyyMMdd, e.g.
                        ' '14/05/2003' under en-GB gives '20030514', so full dates sort in order
                        ' and YearOnly can take the first four characters.
                        If value.Length <= 4 Then
                            Me.cache(Me.cacheItemCount) = New ComparableTagData(value, existingCaseInsensitiveId, value)
                        Else
                            Dim parsedDate As DateTime
                            If Not DateTime.TryParse(value, parsedDate) AndAlso Not DateTime.TryParse(value, MediaFile.alternativeCulture, System.Globalization.DateTimeStyles.None, parsedDate) Then
                                Me.cache(Me.cacheItemCount) = New ComparableTagData(value, existingCaseInsensitiveId, value)
                            Else
                                Me.cache(Me.cacheItemCount) = New ComparableTagData(value, existingCaseInsensitiveId, parsedDate.ToString("yyyyMMdd"))
                            End If
                        End If
                End Select
                Me.cacheItemCount += 1
                Return (Me.cacheItemCount - 1)
            End SyncLock
        End Function

        <System.Reflection.Obfuscation(Feature:="inline", Exclude:=False)> _
        Default Public ReadOnly Property Value(ByVal id As Integer) As String
            Get
                Return Me.cache(id).Value
            End Get
        End Property

        Public ReadOnly Property ComparableValue(ByVal id As Integer) As String
            Get
                Return Me.cache(id).ComparableValue
            End Get
        End Property

        Public ReadOnly Property CaseInsensitiveId(ByVal id As Integer) As Integer
            Get
                Return Me.cache(id).CaseInsensitiveIndex
            End Get
        End Property

        <System.Reflection.Obfuscation(Feature:="inline", Exclude:=False)> _
        Public Function Compare(ByVal id1 As Integer, ByVal id2 As Integer) As Integer
            If (id1 = id2) Then
                Return 0
            End If
            Return String.Compare(Me.cache(id1).ComparableValue, Me.cache(id2).ComparableValue, StringComparison.CurrentCultureIgnoreCase)
        End Function

        ''' <summary>
        ''' Only artist and album tables are recomputed, and entry 0 (the empty string) is skipped.
        ''' </summary>
        Public Sub ResetComputedValues()
            SyncLock Me.cacheLock
                Dim index As Integer
                If (Me.comparerType = TagReferenceComparerType.ArtistName) Then
                    index = (Me.cacheItemCount - 1)
                    Do While (index >= 1)
                        ' ComparableTagData is a structure, so the call runs on the array element
                        ' itself and updates the stored entry, not a copy.
                        Me.cache(index).ResetComparableArtistName()
                        index -= 1
                    Loop
                    Return
                End If
                If (Me.comparerType = TagReferenceComparerType.AlbumName) Then
                    index = (Me.cacheItemCount - 1)
                    Do While (index >= 1)
                        Me.cache(index).ResetComparableAlbumName()
                        index -= 1
                    Loop
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Value and CaseInsensitiveIndex are fixed at creation. ComparableValue is the only part
        ''' ResetComputedValues rewrites.
        ''' </summary>
        Private Structure ComparableTagData

            Public ReadOnly Value As String

            Public ComparableValue As String

            Public ReadOnly CaseInsensitiveIndex As Integer

            Public Sub New(ByVal value As String, ByVal caseInsensitiveIndex As Integer, ByVal comparableValue As String)
                Me.Value = value
                Me.CaseInsensitiveIndex = caseInsensitiveIndex
                Me.ComparableValue = comparableValue
            End Sub

            Public Sub ResetComparableArtistName()
                Me.ComparableValue = MediaFileComparer.GetComparableArtistName(Me.Value)
            End Sub

            Public Sub ResetComparableAlbumName()
                Me.ComparableValue = MediaFileComparer.GetComparableAlbumName(Me.Value)
            End Sub
        End Structure

        ''' <summary>
        ''' Count is the used part of Items. Items stays Nothing for a bucket that was never
        ''' written.
        ''' </summary>
        Private Structure BucketList
            Public Count As Integer
            Public Items As KeyValuePair(Of String, Integer)()
        End Structure

    End Class

    ''' <summary>
    ''' One bit per boolean state, using all 16 bits of the UShort. Compilation, sort-tag, cue-sheet
    ''' and classical bits mirror tags; the rest hold library state such as ticked, duplicate and
    ''' lyrics cache.
    ''' </summary>
    <Flags()> _
    Private Enum FlagBits As UShort

        Compilation = 1

        HasUnsynchedLyrics = 2

        HasSynchedLyrics = 4

        LyricsCached = 8

        Duplicate = 16

        ArtistTouring = 32

        HasDisplayArtist = 64

        DisableLyricsSearch = 128

        FileUnTicked = 256

        HasSortArtist = 512

        HasSortAlbumArtist = 1024

        HasDisplayComposer = 2048

        HasSortComposer = 4096

        HasSortTitle = 8192

        IsVirtualFile = 16384

        ShowClassicialTags = 32768
    End Enum

    ''' <summary>
    ''' Chooses how TagReferenceData.Set derives an entry's comparable form, and which tables
    ''' ResetComputedValues recomputes.
    ''' </summary>
    Private Enum TagReferenceComparerType
        Standard = 0
        ArtistName = 1
        AlbumName = 2
        Year = 3
    End Enum

End Class
End Namespace
