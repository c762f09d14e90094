Imports MusicBee.Media

''' <summary>
''' Represents a single track and its associated metadata.
''' </summary>
Partial Friend Class MediaFile

#Region "Member Variables"

    ''' <summary> An integer representation of the file. </summary>
    Public InstanceId As Integer

    ''' <summary>
    ''' Source of InstanceId values; the parameterless constructor increments it with
    ''' Interlocked.Increment, so objects built concurrently on different threads still get distinct
    ''' ids, the first being 1.
    ''' </summary>
    Private Shared _instanceCounter As Integer = 0

    ''' <summary> The location of the track. </summary>
    Public Path As FilePath2

    ''' <summary> The category of the track. </summary>
    Public Category As MediaKind

    ' caches
    Public TagFormat As TagFormats
    ''' <summary>
    ''' CopyTo and Load(source) assign a Clone of the source's collection, while ApplyFrom and
    ''' RefreshFileProperties assign the source's Artwork value directly.
    ''' </summary>
    Public Artwork As ArtworkCollection
    Public Bitrate As Bitrate
    Public PlayCount As UShort
    Public LastPlayed As Date
    Public SkipCount As UShort
    ''' <summary>
    ''' Milliseconds of -1 marks a continuous stream (see IsStream) and 0 means unknown;
    ''' GetDurationValue narrows this full length to the playback range.
    ''' </summary>
    Public Duration As Duration
    Public ChannelMode As ChannelMode
    ''' <summary>
    ''' Size in bytes while it fits an Integer; -1 means the size is held as text in the
    ''' FileSizeInBytes tag instead (see SetFileSizeValue).
    ''' </summary>
    Public FileSizeCache As Integer
    Public DateModified As Date
    Public DateAdded As Date
    ''' <summary>
    ''' NotFound, NotAccessible and NotLoaded make GetPlaybackStatus report Unavailable and
    ''' GetStatusMessage explain why.
    ''' </summary>
    Public LoadState As LoadState

    ' metadata
    Private _title As String
    ''' <summary>
    ''' Ids into the shared ArtistPool and AlbumPool; id 0 is the seeded empty string, so 0 means no
    ''' value and HasTagValue tests against it.
    ''' </summary>
    Private _artistId, _albumArtistId, _albumId As Integer
    ''' <summary>
    ''' Year and genre ids are narrowed with CUShort in SetTagValue, so these pools must stay below
    ''' 65536 ids or the conversion throws an OverflowException.
    ''' </summary>
    Private _yearId, _genreId As UShort
    ''' <summary>
    ''' Positive means a parsed number, 0 means absent, and -1 means the tag text could not be held
    ''' as a plain SByte (leading zero, over 127, or not numeric); the original text then stays in
    ''' _tags.
    ''' </summary>
    Public DiscNo, TrackNo As SByte
    ''' <summary>
    ''' Every tag without a dedicated field. Cleared tags remain as entries with empty text, which
    ''' FindTagIndex and HasTagValue treat as absent; the array is Nothing when there are no
    ''' entries.
    ''' </summary>
    Private _tags() As TagValue2

    ' caches
    Private _rating As SByte = -1
    ''' <summary>
    ''' Replay gains are stored as round(dB * 100) + 10000, so -6.5 dB is 9350 and 0 means no gain;
    ''' see SetReplayGainSet.
    ''' </summary>
    Private _trackGain As UShort = 0
    Private _albumGain As UShort = 0
    ''' <summary>
    ''' Packed audio properties: bits 29-31 hold a bit-depth code, bit 28 the PDF flag, bits 24-27
    ''' the VBR quality plus one, and bits 0-23 the sample rate in Hz.
    ''' </summary>
    Private _audioInfo As UInteger
    ''' <summary>
    ''' Bit set for compilation, lyrics state, duplicate, unticked, cue sheet, sort-tag presence,
    ''' movement, tag lock and unsynced markers; CopyTagsTo copies it as a whole.
    ''' </summary>
    Private _flags As TrackFlags

    ''' <summary>
    ''' Inverse of the tag registry's index-to-code table, filled in the static constructor; the
    ''' Item property uses it to turn a TagCode into this thread's template slot.
    ''' </summary>
    Private Shared ReadOnly TagIndexMap(218) As Integer
    ''' <summary>
    ''' Localized channel labels indexed by ChannelMode value 1 to 10; slot 0 holds the unknown text
    ''' used for values outside that range.
    ''' </summary>
    Private Shared ReadOnly ChannelNames(10) As String
    ''' <summary>
    ''' Single NUL character used to split the NUL-separated people and genre lists.
    ''' </summary>
    Private Shared ReadOnly NullSeparator(0) As Char
    ''' <summary>
    ''' Pools are Shared, so ids are comparable across all instances; the first argument sets each
    ''' pool's bucket count and initial entry capacity.
    ''' </summary>
    Private Shared ReadOnly ArtistPool As New StringPool(4049, StringPoolKind.Artist)
    Private Shared ReadOnly AlbumPool As New StringPool(1597, StringPoolKind.Album)
    Private Shared ReadOnly YearPool As New StringPool(521, StringPoolKind.Year)
    Private Shared ReadOnly GenrePool As New StringPool(521, StringPoolKind.Genre)
    ''' <summary>
    ''' 100-slot scratch array shared by all instances and threads; every user holds SyncLock on it
    ''' and clears the slots it filled before releasing the lock.
    ''' </summary>
    Private Shared ReadOnly SplitBuffer(99) As String
    ''' <summary>
    ''' One parser reused for display-line prefixes that contain "{"; BuildDisplayLines locks it
    ''' because Parse replaces its state before Format reads it.
    ''' </summary>
    Private Shared ReadOnly PrefixTemplate As New NamingTemplate
    ''' <summary>
    ''' Built once at type initialization, so the localized unit text does not change while the
    ''' program runs.
    ''' </summary>
    Private Shared ReadOnly KiloHertzSuffix As String = " " + Localiser.GetText("Main.msg.kHz", "kHz")
    ''' <summary>
    ''' Assigned in the static constructor; the Year pool uses it as a second attempt when a date
    ''' does not parse under the current culture.
    ''' </summary>
    Private Shared ReadOnly ParseCulture As System.Globalization.CultureInfo

    ''' <summary>
    ''' Per-thread template state: each thread compares its own _templateVersion (initially 0) with
    ''' TagReader.MediaCatalog.gie and rebuilds its node lists and StringBuilders when stale, so
    ''' builders are never written by two threads at once.
    ''' </summary>
    <ThreadStatic()> Private Shared _templateVersion As Integer
    <ThreadStatic()> Private Shared _templateNodes()() As TagValue
    <ThreadStatic()> Private Shared _templateBuilders() As System.Text.StringBuilder

#End Region

#Region "Constructors Etc"

    Shared Sub New()
        ' Chooses a culture other than the current one: en-US normally, en-GB when the current
        ' culture is en-US. Under en-US, "13/05/2003" fails the first parse (month 13) and then
        ' parses as 13 May 2003 under en-GB.
        ParseCulture = New System.Globalization.CultureInfo(If(String.Compare(System.Globalization.CultureInfo.CurrentCulture.Name, "en-US", StringComparison.OrdinalIgnoreCase) <> 0, "en-US", "en-GB"))
        ChannelNames(0) = Localiser.UnknownText
        ChannelNames(1) = Localiser.GetText("Main.chan.1", "Mono")
        ChannelNames(2) = Localiser.GetText("Main.chan.2", "Stereo")
        ChannelNames(3) = Localiser.GetText("Main.chan.3", "3 Channels")
        ChannelNames(4) = Localiser.GetText("Main.chan.4", "4 Channels")
        ChannelNames(5) = Localiser.GetText("Main.chan.5", "5 Channels")
        ChannelNames(6) = Localiser.GetText("Main.chan.6", "5.1")
        ChannelNames(7) = Localiser.GetText("Main.chan.7", "7 Channels")
        ChannelNames(8) = Localiser.GetText("Main.chan.8", "8 Channels")
        ChannelNames(9) = Localiser.GetText("Main.chan.9", "Joint Stereo")
        ChannelNames(10) = Localiser.GetText("Main.chan.10", "Dual")
        ' After the loop TagIndexMap(code) holds the registry index i whose gkk(i) equals that
        ' code; for example, if gkk(3) were code 40, TagIndexMap(40) would be 3. Codes no index
        ' maps to keep 0.
        For i As Integer = 0 To TagIndexMap.Length - 1
            TagIndexMap(CInt(TagReader.MediaCatalog.TagRegistry.gkk(i))) = i
        Next
    End Sub

    ''' <summary>
    ''' Base constructor that the path constructors chain to: a fresh id, an empty title, no path
    ''' and LoadState Opened; other fields keep their declared defaults, such as rating -1 and gains
    ''' 0.
    ''' </summary>
    Sub New()
        InstanceId = System.Threading.Interlocked.Increment(_instanceCounter)
        _title = ""
        Path = Nothing
        LoadState = LoadState.Opened
    End Sub

    ''' <summary>
    ''' Reads the file at once through Load(), so LoadState afterwards records whether detection and
    ''' reading succeeded.
    ''' </summary>
    Sub New(filePath As FilePath2)
        Me.New()
        Me.Path = filePath
        Me.Load()
    End Sub

    ''' <summary>
    ''' Skips format detection and reads with the given format; AudioFormat.Unknown takes the
    ''' no-read branch of Load(format).
    ''' </summary>
    Sub New(filePath As FilePath2, format As AudioFormat)
        Me.New()
        Me.Path = filePath
        Me.Load(format)
    End Sub

    ''' <summary>
    ''' Web radio paths are set up immediately through the Unknown-format branch (title from the
    ''' path, stream duration); other paths get an object whose LoadState says Opened but whose tag
    ''' fields stay empty until Load runs.
    ''' </summary>
    Public Shared Function OpenFile(filePath As FilePath2) As MediaFile
        If filePath.GetPathKind() = FileKind2.Radio Then
            Return New MediaFile(filePath, AudioFormat.Unknown)
        Else
            Return New MediaFile() With {
                .Path = filePath,
                .LoadState = LoadState.Opened
            }
        End If
    End Function

    ''' <summary>
    ''' TagReader.ggf detects the format of Path; RefreshFileProperties uses the same call to choose
    ''' between a file-stamp refresh and a full re-read.
    ''' </summary>
    Public Sub Load()
        Me.Load(TagReader.ggf(Me.Path))
    End Sub

    ''' <summary>
    ''' Failures are recorded in LoadState rather than thrown: missing files, folders or drives give
    ''' NotFound; access, web and socket failures give NotAccessible; other exceptions are logged
    ''' and give NotLoaded. Category is recomputed afterwards.
    ''' </summary>
    Private Sub Load(format As AudioFormat)
        If format = AudioFormat.Unknown Then
            ' An unknown format on an ordinary file means it cannot be read; web radio paths are
            ' accepted without a reader.
            If Me.Path.GetPathKind() <> FileKind2.Radio Then
                Me.LoadState = LoadState.NotLoaded
            Else
                ' Radio station without a readable format: bitrate kind 0, duration -1 (treated as
                ' continuous by IsStream and the FileDuration case), and the station address as
                ' the title so lists have text to show.
                Me.Bitrate = New Bitrate(CType(0, BitrateKind))
                Me.Duration = New Duration(-1)
                Me.SetTagValue(TagCode.Title, Me.Path.ToString())
                Me.LoadState = LoadState.Opened
            End If
        Else
            Try
                ' TagReader.ggk returns a separately built MediaFile, and Load(source) copies its
                ' fields, including its InstanceId, into this object.
                Me.Load(TagReader.ggk(Me.Path, format))
                Me.LoadState = LoadState.Opened
            Catch ex As System.IO.FileNotFoundException
                Me.LoadState = LoadState.NotFound
            Catch ex As System.IO.DirectoryNotFoundException
                Me.LoadState = LoadState.NotFound
            Catch ex As System.IO.DriveNotFoundException
                Me.LoadState = LoadState.NotFound
            Catch ex As FileServices.FileServices.FileAccessException
                Me.LoadState = LoadState.NotAccessible
            Catch ex As System.Net.WebException
                Me.LoadState = LoadState.NotAccessible
            Catch ex As System.Net.Sockets.SocketException
                Me.LoadState = LoadState.NotAccessible
            Catch ex As System.Threading.ThreadAbortException
                'do nothing
            Catch ex As Exception
                ' Unexpected failures are logged with the path and leave the track NotLoaded; a
                ' ThreadAbortException is caught just above, so it is neither logged nor changes
                ' LoadState.
                ErrorLog.LogWithTimestamp("File open failed: " + ex.Message + System.Environment.NewLine & Me.Path)
                Me.LoadState = LoadState.NotLoaded
            End Try
        End If
        ' Category becomes Music when AppState.hss accepts this path for MediaKind.Music and None
        ' otherwise, whatever the read outcome.
        If Not AppState.hss(MediaKind.Music, Me.Path) Then
            Me.Category = MediaKind.None
        Else
            Me.Category = MediaKind.Music
        End If
    End Sub

    ''' <summary>
    ''' Copies all fields except Path from a freshly read instance, including InstanceId and
    ''' Category; Load(format) calls it with the result from TagReader.
    ''' </summary>
    Protected Sub Load(source As MediaFile)
        Me.InstanceId = source.InstanceId
        Me.Category = source.Category
        Me.Bitrate = source.Bitrate
        Me._audioInfo = source._audioInfo
        Me.ChannelMode = source.ChannelMode
        Me.SetRating(source.GetRating())
        Me.PlayCount = source.PlayCount
        Me.LastPlayed = source.LastPlayed
        Me.SkipCount = source.SkipCount
        Me.Duration = source.Duration
        Me.FileSizeCache = source.FileSizeCache
        Me.DateAdded = source.DateAdded
        Me.DateModified = source.DateModified
        Me.TagFormat = source.TagFormat
        ' metadata
        Me._title = source._title
        Me._artistId = source._artistId
        Me._albumArtistId = source._albumArtistId
        Me._albumId = source._albumId
        Me._yearId = source._yearId
        Me._genreId = source._genreId
        Me.DiscNo = source.DiscNo
        Me.TrackNo = source.TrackNo
        Me._flags = source._flags
        ' A new array of equal length is allocated and filled with Array.Copy; a source without
        ' tags leaves this object's _tags unchanged.
        If source._tags IsNot Nothing Then
            Me._tags = New TagValue2(source._tags.Length - 1) {}
            Array.Copy(source._tags, Me._tags, Me._tags.Length)
        End If
        ' Requires a non-Nothing Artwork on the source, since Clone is called on it.
        Me.Artwork = source.Artwork.Clone()
        Me._trackGain = source._trackGain
        Me._albumGain = source._albumGain
        Me.LoadState = source.LoadState
    End Sub

    ''' <summary>
    ''' Turns a freshly parsed tag list into the compact form: disc and track numbers, compilation,
    ''' lyrics, duplicate, tick, cue, movement and sort-tag markers become fields and _flags bits,
    ''' and the remainder becomes _tags. The caller's list is modified, because consumed entries are
    ''' removed from it.
    ''' </summary>
    Public Sub ApplyRawTags(entries As List(Of TagValue2))
        ' Fields are reset first, so markers missing from the list end up cleared rather than kept
        ' from an earlier load.
        Me.DiscNo = 0
        Me.TrackNo = 0
        Me._flags = TrackFlags.None
        ' Walks backwards so RemoveAt(i) shifts only entries already visited.
        For i As Integer = entries.Count - 1 To 0 Step -1
            Select Case entries(i).adif
                ' "7" fits SByte, goes into DiscNo and its entry is dropped; "07", "1/2" or "300"
                ' set DiscNo to -1 and keep the entry, which GetTagValue later reads through
                ' GetRawTag. Track numbers on the next line follow the same rule.
                Case TagCode.DiscNo : If entries(i).adig.StartsWith("0") OrElse Not [SByte].TryParse(entries(i).adig, Me.DiscNo) Then Me.DiscNo = -1 Else entries.RemoveAt(i)
                Case TagCode.TrackNo : If entries(i).adig.StartsWith("0") OrElse Not [SByte].TryParse(entries(i).adig, Me.TrackNo) Then Me.TrackNo = -1 Else entries.RemoveAt(i)
                Case TagCode.CompilationFlag
                    ' Only the exact text "1" marks a compilation; any other text is dropped
                    ' without setting the bit.
                    If entries(i).adig = "1" Then Me._flags = Me._flags Or TrackFlags.Compilation
                    entries.RemoveAt(i)
                Case TagCode.HasLyrics
                    ' Legacy marker codes: "Y" plain lyrics, "s" synched, "us" both, "N"
                    ' explicitly no lyrics; any other text is treated as the lyrics themselves and
                    ' classified by LrcParser.IsLrc. ToLegacyTagEntries writes the same codes
                    ' back.
                    Select Case entries(i).adig
                        Case "Y" : Me._flags = Me._flags Or TrackFlags.HasLyrics
                        Case "s" : Me._flags = Me._flags Or TrackFlags.HasSynchedLyrics
                        Case "us" : Me._flags = Me._flags Or TrackFlags.HasLyrics Or TrackFlags.HasSynchedLyrics
                        Case "N" : Me._flags = Me._flags Or TrackFlags.NoLyrics
                        Case Else : If LrcParser.IsLrc(entries(i).adig) Then Me._flags = Me._flags Or TrackFlags.HasSynchedLyrics Else Me._flags = Me._flags Or TrackFlags.HasLyrics
                    End Select
                    entries.RemoveAt(i)
                Case TagCode.FileDuplicateFlag
                    ' Only the text "1" sets the Duplicate bit; the entry is removed either way.
                    If entries(i).adig = "1" Then Me._flags = Me._flags Or TrackFlags.Duplicate
                    entries.RemoveAt(i)
                ' The presence of this entry marks the track unticked whatever its text;
                ' ToLegacyTagEntries writes it with "0" for unticked tracks.
                Case TagCode.FileTickedFlag : Me._flags = Me._flags Or TrackFlags.Unticked : entries.RemoveAt(i)
                ' Cue-sheet and sort tags only set presence bits here; their entries stay in the
                ' list because their text is read later, for example through GetRawTag(SortTitle).
                Case TagCode.FileCueSheet : If entries(i).adig.Length > 0 Then Me._flags = Me._flags Or TrackFlags.HasCueSheet
                Case TagCode.ShowMovement
                    ' Any non-empty value turns movement display on; the entry itself is removed.
                    If entries(i).adig.Length > 0 Then Me._flags = Me._flags Or TrackFlags.ShowMovement
                    entries.RemoveAt(i)
                Case TagCode.SortArtist : If entries(i).adig.Length > 0 Then Me._flags = Me._flags Or TrackFlags.HasSortArtist
                Case TagCode.SortAlbumArtist : If entries(i).adig.Length > 0 Then Me._flags = Me._flags Or TrackFlags.HasSortAlbumArtist
                Case TagCode.SortTitle : If entries(i).adig.Length > 0 Then Me._flags = Me._flags Or TrackFlags.HasSortTitle
                Case TagCode.SortComposer : If entries(i).adig.Length > 0 Then Me._flags = Me._flags Or TrackFlags.HasSortComposer
            End Select
        Next
        ' An empty remainder leaves _tags as Nothing, which the _tags readers in this class check
        ' before looping.
        If entries.Count = 0 Then
            Me._tags = Nothing
        Else
            Me._tags = entries.ToArray()
        End If
    End Sub

#End Region

#Region "Overrides"

    ''' <summary>
    ''' For cue-backed tracks TrackNo is added to InstanceId and the sum moved into the high 32
    ''' bits, so segments sharing an id still get different keys. Example: InstanceId 5 and TrackNo
    ''' 3 give 8 &lt;&lt; 32 = 34359738368, while a plain track with InstanceId 5 returns 5.
    ''' </summary>
    Public Function GetSortKey() As Long
        If Me.IsCueBacked Then
            Return (CLng(Me.InstanceId) + Me.TrackNo) << 32
        Else
            Return Me.InstanceId
        End If
    End Function

#End Region

#Region "Status"

    ''' <summary>
    ''' Failed loads are Unavailable by state; for other states the StatusAlert tag decides: the
    ''' localized download-in-progress text gives Saved, duplicates in the inbox are Unavailable,
    ''' any other non-empty alert is Unavailable, and no alert gives None.
    ''' </summary>
    Public Overridable Function GetPlaybackStatus() As PlaybackState
        Select Case Me.LoadState
            Case LoadState.NotFound, LoadState.NotAccessible, LoadState.NotLoaded
                Return PlaybackState.Unavailable
            Case Else
                Me.GetTagValue(TagCode.Origin)
                If Me.GetTagValue(TagCode.StatusAlert) = Localiser.DownloadInProgressText Then
                    Return PlaybackState.Saved
                End If
                If (Me.IsInbox() AndAlso Me.IsDuplicate()) Then
                    ' file is duplicate
                    Return PlaybackState.Unavailable
                End If
                If Not Me.HasTagValue(TagCode.StatusAlert) Then Return PlaybackState.None
                Return PlaybackState.Unavailable
        End Select
    End Function

    ''' <summary>
    ''' With no StatusAlert set, builds a localized reason from LoadState, duplicate status,
    ''' accessibility and web origin; with an alert set, or when no case applies, the alert text is
    ''' returned, empty when absent.
    ''' </summary>
    Public Function GetStatusMessage() As String
        If Not Me.HasTagValue(TagCode.StatusAlert) Then
            Select Case Me.LoadState
                Case LoadState.NotFound : Return String.Format(Localiser.GetText("Main.msg.Fim", "File '{0}' is missing."), Me.Path)
                ' Only the root of the containing folder is named for access failures.
                Case LoadState.NotAccessible : Return String.Format(Localiser.GetText("Main.msg.Uta", "Unable to access: {0}"), Me.Path.GetDirectory().GetRoot())
                Case LoadState.NotLoaded
                    If Not Me.IsRadio Then
                        Return String.Format(Localiser.GetText("Main.msg.Fmbc", "File '{0}' may be corrupted"), Me.Path)
                    Else
                        Return String.Format(Localiser.GetText("Main.msg.Utps", "Unable to play station '{0}'"), Me.GetTagValue(TagCode.Title))
                    End If
            End Select
            ' An inbox duplicate with no load problem gets its own message ahead of the
            ' accessibility check.
            If Me.IsInbox AndAlso Me.IsDuplicate Then
                Return Localiser.GetText("Main.msg.Fisadup", "File is a duplicate")
            End If
            If Not Me.IsAccessible Then
                Return String.Format(Localiser.GetText("Main.msg.fansfp", "{0} files are not supported for playback"), Me.Path.GetExtension().ToUpper)
            End If
            If Me.Path.GetPathKind() = FileKind2.Radio Then
                ' For web paths whose Origin contains the address tested here, the episode
                ' description is shown instead of a location.
                If Me.GetTagValue(TagCode.Origin).IndexOf("://soundcloud.com/", StringComparison.Ordinal) <> -1 Then
                    Return Me.GetTagValue(TagCode.EpisodeDescription)
                ElseIf Not Me.IsRadio AndAlso Not Me.IsPodcast Then
                    Dim m As String = "File is located "
                    If Not Me.HasTagValue(TagCode.Origin) Then
                        m = m + "on a website"
                    Else
                        m = m + "@ " + Me.GetTagValue(TagCode.Origin)
                    End If
                    Return m
                End If
            End If
        End If
        Return Me.GetTagValue(TagCode.StatusAlert)
    End Function

#End Region

#Region "Copy Functions"

    ''' <summary>
    ''' Copy with the same InstanceId, Path and Category, produced through CopyTo.
    ''' </summary>
    Public Overridable Function Clone() As MediaFile
        Dim m As New MediaFile
        Me.CopyTo(m)
        Return m
    End Function

    ''' <summary>
    ''' The copy keeps its own fresh InstanceId (keepTargetIdentity True), points at filePath and
    ''' has Category None, so it is not treated as a library item.
    ''' </summary>
    Public Overridable Function CloneForPlayback(filePath As FilePath2, keepStatistics As Boolean) As MediaFile
        Dim m As New MediaFile
        Me.CopyTo(m, True)
        m.Path = filePath
        m.Category = MediaKind.None
        ' In a single-line If every colon-separated statement belongs to the Then part, so play
        ' count, skip count and last-played date are reset together only when keepStatistics is
        ' False.
        If Not keepStatistics Then m.PlayCount = 0 : m.SkipCount = 0 : m.LastPlayed = Date.MinValue
        Return m
    End Function

    Public Overridable Sub CopyTo(ByVal target As MediaFile)
        Me.CopyTo(target, False)
    End Sub

    ''' <summary>
    ''' Copies load state, statistics, tags, audio properties, dates, cloned artwork and gains to
    ''' target; with keepTargetIdentity True the target keeps its own InstanceId, Path and Category.
    ''' </summary>
    Public Overridable Sub CopyTo(ByVal target As MediaFile, ByVal keepTargetIdentity As Boolean)
        ' Copying onto itself does nothing.
        If target IsNot Me Then
            If Not keepTargetIdentity Then
                target.InstanceId = Me.InstanceId
                target.Path = Me.Path
                target.Category = Me.Category
            End If

            target.LoadState = Me.LoadState
            ' Going through SetRating applies the target's -1..100 clamp.
            target.SetRating(Me.GetRating)
            target.PlayCount = Me.PlayCount
            target.LastPlayed = Me.LastPlayed
            target.SkipCount = Me.SkipCount
            target.TagFormat = Me.TagFormat
            ' Tag fields and _flags go through CopyTagsTo, so both copy paths share one rule for
            ' duplicating _tags.
            Me.CopyTagsTo(target)
            target.Bitrate = Me.Bitrate
            target.SetBitDepth(Me.GetBitDepth)
            target._audioInfo = Me._audioInfo
            target.ChannelMode = Me.ChannelMode
            target.Duration = Me.Duration
            target.FileSizeCache = Me.FileSizeCache
            target.DateAdded = Me.DateAdded
            target.DateModified = Me.DateModified
            target.Artwork = Me.Artwork.Clone()
            target._trackGain = Me._trackGain
            target._albumGain = Me._albumGain
        End If
    End Sub

    ''' <summary>
    ''' Copies the title, pooled ids, disc and track numbers, the whole _flags value and a fresh
    ''' _tags array; pool ids can be copied as numbers because the pools are Shared.
    ''' </summary>
    Public Sub CopyTagsTo(target As MediaFile)
        If target IsNot Me Then
            target._title = Me._title
            target._artistId = Me._artistId
            target._albumArtistId = Me._albumArtistId
            target._albumId = Me._albumId
            target._yearId = Me._yearId
            target._genreId = Me._genreId
            target.DiscNo = Me.DiscNo
            target.TrackNo = Me.TrackNo
            target._flags = Me._flags
            If Me._tags Is Nothing Then
                target._tags = Nothing
            Else
                ' A new array is allocated and filled, so later Array.Resize calls on one object
                ' replace only that object's array.
                target._tags = New TagValue2(Me._tags.Length - 1) {}
                Array.Copy(Me._tags, target._tags, Me._tags.Length)
            End If
        End If
    End Sub

#End Region

#Region "Tag To File"

    Public Sub RefreshFileProperties()
        Me.RefreshFileProperties(False, False)
    End Sub

    ''' <summary>
    ''' Refreshes technical properties from disk without touching tag text. Files whose format
    ''' TagReader does not know get only size, modified date and existence from DeviceRegistry;
    ''' others are read again in full and their audio properties, size, duration, tag format, header
    ''' gain and gains are copied in. Nothing happens unless LoadState is Opened or its zero value.
    ''' </summary>
    Public Sub RefreshFileProperties(ByVal includeEncoder As Boolean, ByVal includeArtwork As Boolean)
        If Me.LoadState = LoadState.Opened OrElse Me.LoadState = 0 Then
            If TagReader.ggf(Me.Path) = AudioFormat.Unknown Then
                Dim stamp As FileStamp = DeviceRegistry.GetProperties(Me.Path)
                Me.SetFileSizeValue(stamp.Length)
                Me.DateModified = stamp.Modified
                ' LoadState becomes Opened when stamp.amfy is True and NotFound otherwise.
                Me.LoadState = If(stamp.amfy, LoadState.Opened, LoadState.NotFound)
            Else
                ' Temporary full read; if it does not reach Opened, this object is left unchanged.
                Dim fresh As New MediaFile(Me.Path)
                If fresh.LoadState = LoadState.Opened Then
                    Me.SetSampleRate(fresh.GetSampleRate)
                    Me.SetVbrQuality(fresh.GetVbrQuality)
                    Me.ChannelMode = fresh.ChannelMode
                    Me.SetBitDepth(fresh.GetBitDepth)
                    Me.Bitrate = fresh.Bitrate
                    Me.SetFileSizeValue(fresh.GetFileSizeValue)
                    Me.Duration = fresh.Duration
                    Me.DateModified = fresh.DateModified
                    Me.TagFormat = fresh.TagFormat
                    Me.SetTagValue(TagCode.FileHeaderGain, fresh.GetTagValue(TagCode.FileHeaderGain))
                    ' Cue-backed tracks keep their stored track gain, while album gain is
                    ' refreshed in both cases.
                    If Not Me.IsCueBacked() Then
                        Me._trackGain = fresh._trackGain
                    End If
                    Me._albumGain = fresh._albumGain

                    ' Encoder text and artwork are refreshed only on request; the short overload
                    ' requests neither.
                    If includeEncoder Then
                        Me.SetTagValue(TagCode.Encoder, fresh.GetTagValue(TagCode.Encoder))
                    End If
                    If includeArtwork Then
                        Me.Artwork = fresh.Artwork
                    End If
                End If
            End If
        End If
    End Sub

    Public Function GetFileIdentity() As SyncDevice
        Return DeviceRegistry.GetItemForPath(Me.Path)
    End Function

#End Region

#Region "Metadata String"

    Public Function IsPlayable() As Boolean
        Return Me.Path.IsRooted()
    End Function

    ''' <summary>
    ''' Central read dispatch. Title and the pooled fields are answered directly; other codes are
    ''' answered first from a non-empty _tags entry, then through template rendering for certain
    ''' code ranges, then from values computed from fields, statistics and AppState aggregates.
    ''' Codes with no rule give an empty string.
    ''' </summary>
    Public Function GetTagValue(ByVal name As TagCode) As String
        Select Case name
            Case TagCode.AlbumArtist : Return Me.GetAlbumArtistName()
            Case TagCode.Album : Return Me.GetAlbumName()
            Case TagCode.Artist : Return Me.GetArtistName()
            Case TagCode.Year : Return Me.GetYearText()
            ' Example with DiscNoFormat "0", TrackNoFormat "00" and separator "-": DiscNo 1 and
            ' TrackNo 5 give "1-05"; with DiscNo 0 the result is just "05".
            Case TagCode.DiscAndTrackNo
                Dim disc As String
                If Me.DiscNo > 0 Then
                    disc = Me.DiscNo.ToString(TagSettings.TagWriteSettings.DiscNoFormat)
                ElseIf (Me.DiscNo = 0) Then
                    disc = ""
                Else
                    disc = Me.GetRawTag(TagCode.DiscNo)
                    Dim temp As Integer
                    If Integer.TryParse(disc, temp) Then disc = temp.ToString(TagSettings.TagWriteSettings.DiscNoFormat)
                End If
                Dim track As String
                If Me.TrackNo > 0 Then
                    track = Me.TrackNo.ToString(TagSettings.TagWriteSettings.TrackNoFormat)
                ElseIf (Me.TrackNo = 0) Then
                    track = ""
                Else
                    track = Me.GetRawTag(TagCode.TrackNo)
                    Dim temp As Integer
                    If Integer.TryParse(track, temp) Then track = temp.ToString(TagSettings.TagWriteSettings.TrackNoFormat)
                End If
                ' The disc part is left out when it is empty or equals the DiscNoFormat text
                ' itself.
                If disc.Length = 0 OrElse (disc = TagSettings.TagWriteSettings.DiscNoFormat) Then Return track
                Return disc + TagSettings.TagWriteSettings.DiscAndTrackSeparator + track
            Case TagCode.Genre : Return Me.GetGenreName()
            Case TagCode.Title : Return Me._title
            Case Else
                If Me._tags IsNot Nothing Then
                    ' Searches from the end, so the last entry stored for a code wins.
                    For idx As Integer = Me._tags.Length - 1 To 0 Step -1
                        If Me._tags(idx).adif = name Then
                            ' A cleared (empty) entry does not return ""; the lookup falls through
                            ' to the computed values below.
                            If Me._tags(idx).adig.Length = 0 Then Exit For
                            Select Case name
                                ' For these codes the stored text is not returned directly; the
                                ' lookup continues below, where their own cases format the value.
                                Case TagCode.VideoKind, TagCode.PlaybackStartTime, TagCode.PlaybackEndTime, TagCode.FilePlayCount, TagCode.FileSkipCount, TagCode.ArtworkLocation
                                    Exit For
                                Case TagCode.RatingAlbum
                                    ' With automatically calculated album ratings the stored value
                                    ' is ignored in favour of the aggregate returned by the
                                    ' RatingAlbum case.
                                    If TagSettings.TagWriteSettings.AutoCalcAlbumRatings Then Exit For
                                Case Else
                                    ' The custom code held in CustomTags.gks, when non-zero, has
                                    ' its stored text passed through TagReader.MediaCatalog.gis
                                    ' before it is returned.
                                    If name = TagReader.MediaCatalog.CustomTags.gks AndAlso TagReader.MediaCatalog.CustomTags.gks <> 0 Then
                                        Return TagReader.MediaCatalog.gis(Me._tags(idx).adig)
                                    End If
                            End Select
                            Return Me._tags(idx).adig
                        End If
                    Next
                End If
                Dim code As Integer = CInt(name)
                ' Codes in these numeric ranges are rendered through this thread's template for
                ' the code via the default Item property in Display mode; GetTagValueFormatted
                ' tests the same ranges.
                If (code >= 109 AndAlso code <= 113) OrElse (code >= 122 AndAlso code <= 125) OrElse (code >= 135 AndAlso code <= 141) OrElse (code >= 149 AndAlso code <= 157) OrElse (code >= 185 AndAlso code <= 191) OrElse (code >= 194 AndAlso code <= 211) Then
                    Return Me(name, FormatMode.Display)
                End If
                ' Codes in these ranges give "", except the code held in CustomTags.gkp, which
                ' reports the Compilation bit as "1".
                If (code >= 46 AndAlso code <= 50) OrElse (code >= 96 AndAlso code <= 99) OrElse (code >= 128 AndAlso code <= 134) OrElse (code >= 213 AndAlso code <= 216) Then
                    If name <> TagReader.MediaCatalog.CustomTags.gkp Then Return ""
                    Return If((Me._flags And TrackFlags.Compilation) = TrackFlags.Compilation, "1", "")
                End If
                Select Case name
                    ' Decimal text of GetAlbumKey, so it follows the current album grouping
                    ' settings.
                    Case TagCode.AlbumUniqueId
                        Return Me.GetAlbumKey().ToString
                    Case TagCode.DiscNo
                        If Me.DiscNo > 0 Then Return Me.DiscNo.ToString()
                        Return ""
                    Case TagCode.TrackNo
                        If Me.TrackNo > 0 Then Return Me.TrackNo.ToString
                        Return ""
                    Case TagCode.Rating : Return TextUtilities.FormatStarRating(Me.GetRating)
                    Case TagCode.AlbumArtistTagged
                        Return ArtistPool(Me._albumArtistId)
                    ' Falls back in the same order as GetAlbumArtistName: album artist, the
                    ' compilation substitute when AlbumGroupingSettings.aimd is set, the artist,
                    ' then SortComposer. For a name, a TrackComparer.alde result is preferred,
                    ' otherwise TrackComparer.aldq of the name is returned.
                    Case TagCode.SortAlbumArtist
                        Dim sortName As String = Nothing
                        If Me._albumArtistId <> 0 Then
                            If TrackComparer.alde(Me.GetAlbumArtistName, sortName) Then Return sortName
                            Return TrackComparer.aldq(ArtistPool(Me._albumArtistId))
                        Else
                            If AlbumGroupingSettings.aimd AndAlso (Me._flags And TrackFlags.Compilation) = TrackFlags.Compilation Then
                                Return AlbumGroupingSettings.aime
                            End If
                            If Me._artistId <> 0 Then
                                If TrackComparer.alde(Me.GetArtistName, sortName) Then Return sortName
                                Return TrackComparer.aldq(Me.GetArtistName)
                            End If
                            ' With neither album artist nor artist, recurses into the SortComposer
                            ' case below.
                            Return Me.GetTagValue(TagCode.SortComposer)
                        End If
                    Case TagCode.SortArtist
                        Dim sortName As String = Nothing
                        If TrackComparer.alde(Me.GetArtistName, sortName) Then Return sortName
                        Return TrackComparer.aldq(Me.GetArtistName)
                    Case TagCode.SortAlbum
                        Dim sortName As String = Nothing
                        If TrackComparer.aldg(Me.GetAlbumName, sortName) Then Return sortName
                        Return TrackComparer.aldq(Me.GetAlbumName)
                    Case TagCode.SortComposer
                        ' Composer sort uses TrackComparer.aldf when it finds a value and
                        ' TrackComparer.aldq of the raw composer text otherwise.
                        Dim composer As String = Me.GetRawTag(TagCode.Composer)
                        Dim sortName As String = Nothing
                        If TrackComparer.aldf(composer, sortName) Then Return sortName
                        Return TrackComparer.aldq(composer)
                    Case TagCode.SortTitle
                        ' The SortTitle tag is used when its presence bit is set; otherwise the
                        ' title is passed through TrackComparer.aldq.
                        If (Me._flags And TrackFlags.HasSortTitle) = TrackFlags.HasSortTitle Then
                            Return Me.GetRawTag(TagCode.SortTitle)
                        Else
                            Return TrackComparer.aldq(Me._title)
                        End If
                    Case TagCode.DisplayTitle
                        ' Movement display produces "<Work>: <number>. <MovementName>", the number
                        ' coming from TextUtilities.ToRoman(MovementNo). Without a Work tag the
                        ' title (or fallback title) is shown, and with neither number nor name
                        ' only the Work.
                        If Not Me.IsMovement Then
                            Return If(Me._title.Length > 0, Me._title, Me.GetFallbackTitle)
                        Else
                            Dim baseTitle As String = Me.GetRawTag(TagCode.Work)
                            If baseTitle.Length = 0 Then Return If(Me._title.Length > 0, Me._title, Me.GetFallbackTitle)
                            Dim movementTitle As String = TextUtilities.ToRoman(Me.GetRawTag(TagCode.MovementNo))
                            If movementTitle.Length > 0 Then movementTitle += ". "
                            movementTitle += Me.GetRawTag(TagCode.MovementName)
                            If movementTitle.Length = 0 Then Return baseTitle
                            Return baseTitle + ": " + movementTitle
                        End If
                    Case TagCode.ArtistAndTitle
                        ' No title: streams show the artist alone, tracks without artist show the
                        ' file-based fallback title, and others show "Artist - Unknown Title".
                        If Me._title.Length = 0 Then
                            If Me.IsStream Then
                                Return Me.GetArtistName
                            ElseIf Me._artistId = 0 Then
                                Return Me.GetFallbackTitle
                            End If
                            Return Me.GetArtistName + " - " + Localiser.GetText("Main.msg.UnTi", "Unknown Title")
                        Else
                            If Me._artistId = 0 Then
                                ' Without an artist the album artist serves as prefix; without
                                ' either, only the title is returned.
                                Return If((Me._albumArtistId = 0), Me._title, Me.GetAlbumArtistName + " - " + Me._title)
                            End If
                            Return Me.GetArtistName + " - " + Me._title
                        End If
                    Case TagCode.TrackAndTitle
                        Dim title As String = Me._title
                        ' The disc/track prefix appears only when the track number is non-zero and
                        ' an album is set, e.g. "1-05. Title"; a missing title becomes the
                        ' localized "Unknown Title".
                        Return If(Me.GetTrackNumber = 0 OrElse Me.GetAlbumName.Length = 0, "", Me.GetTagValue(TagCode.DiscAndTrackNo) + ". ") + If(title.Length = 0, Localiser.GetText("Main.msg.UnTi", "Unknown Title"), title)
                    Case TagCode.AlbumAndYear
                        ' Example: album "Live" with year "1999" gives "Live [1999]"; no year
                        ' gives just the album name and no album gives "".
                        If Me._albumId = 0 Then Return ""
                        If Me._yearId = 0 Then Return Me.GetAlbumName
                        Return Me.GetAlbumName + " [" + Me.GetYearOnly + "]"
                    Case TagCode.YearOnly
                        Return Me.GetYearOnly
                    Case TagCode.Decade
                        Dim y As String = Me.GetYearOnly
                        ' Needs at least four characters: "1987" gives "1980s", a shorter or empty
                        ' year gives "".
                        Return If(y.Length < 4, "", y.Substring(0, 3) + "0s")
                    Case TagCode.GenreCategory
                        Dim category As String = Nothing
                        ' The genre name is looked up in ckn.ajvr; a missing entry gives "".
                        Return If(ckn.ajvr.TryGetValue(Me.GetGenreName(), category), category, "")
                    Case TagCode.FileDuration
                        ' Duration -1 is the stream marker and gets the localized "Continuous"; 0
                        ' means unknown and shows nothing.
                        If Me.Duration.Milliseconds = -1 Then Return Localiser.GetText("Main.msg.Continuous", "Continuous")
                        If Me.Duration.Milliseconds = 0 Then Return ""
                        Return Me.GetDurationValue().ToString
                    Case TagCode.PercentPlayed
                        Dim position As Integer
                        ' Position and duration are divided directly, so 90000 against a 180000 ms
                        ' track gives "50%". Missing, unparsable or non-positive positions give
                        ' "", and results are clamped so a started track shows at least 1% and at
                        ' most 99%.
                        If Not Integer.TryParse(Me.GetRawTag(TagCode.RememberPlaybackPosition), position) OrElse position <= 0 Then Return ""
                        Dim p As Integer = -1
                        If Me.IsCueBacked Then
                            ' Cue-backed segments ask CueSheetCache.LocateCueTrack first; -1 from
                            ' it falls back to the plain ratio against the segment length from
                            ' GetDurationValue.
                            p = CueSheetCache.LocateCueTrack(Me, Me.TrackNo - 1, position)
                        End If
                        If p = -1 Then p = CInt(position / Me.GetDurationValue().Milliseconds * 100)
                        If p < 0 Then
                            Return ""
                        ElseIf p <= 1 Then
                            Return "1%"
                        ElseIf p >= 99 Then
                            Return "99%"
                        Else
                            Return p.ToString + "%"
                        End If
                    Case TagCode.FileUrl : Return Me.Path.ToString
                    Case TagCode.FileName : Return Me.Path.GetFileName()
                    Case TagCode.FileDateAdded
                        ' Date.MinValue means never set and gives ""; other dates are converted
                        ' with ToLocalTime and formatted with AppEnvironment.adiw.
                        Return If(Me.DateAdded = Date.MinValue, "", Me.DateAdded.ToLocalTime.ToString(AppEnvironment.adiw))
                    Case TagCode.AlbumDateAdded
                        ' Without an album the track's own date is used; otherwise
                        ' AppState.AggregateFunctions.htx supplies the date for the whole album
                        ' key.
                        If Me._albumId = 0 Then
                            Return If(Me.DateAdded = Date.MinValue, "", Me.DateAdded.ToLocalTime.ToString(AppEnvironment.adiw))
                        End If
                        Dim albumAdded As Date = AppState.AggregateFunctions.htx(Me.GetAlbumKey)
                        Return If(albumAdded = Date.MinValue, "", albumAdded.ToLocalTime.ToString(AppEnvironment.adiw))
                    ' For cue-backed segments GetScaledFileSize reports the segment's share of the
                    ' file.
                    Case TagCode.FileSize : Return TextUtilities.FormatFileSize(Me.GetScaledFileSize)
                    Case TagCode.FileChannels
                        ' Mode values outside 1..10 fall back to the unknown text in slot 0.
                        If Me.ChannelMode <= 0 OrElse Me.ChannelMode > 10 Then Return ChannelNames(0)
                        Return ChannelNames(CInt(Me.ChannelMode))
                    Case TagCode.FileSampleRate
                        If Me.GetSampleRate = 0 Then Return Localiser.UnknownText
                        ' Rates that are not whole kHz are listed explicitly because the generic
                        ' path uses integer division, which would show 44100 as "44". Example of
                        ' the generic path: 96000 gives "96 kHz".
                        If Me.GetSampleRate = 44100 Then Return "44.1" + KiloHertzSuffix
                        If Me.GetSampleRate = 11025 Then Return "11.025" + KiloHertzSuffix
                        If Me.GetSampleRate = 22050 Then Return "22.05" + KiloHertzSuffix
                        If Me.GetSampleRate = 88200 Then Return "88.2" + KiloHertzSuffix
                        If Me.GetSampleRate = 2822400 Then Return "2.8224 mHz"
                        If Me.GetSampleRate = 5644800 Then Return "5.6448 mHz"
                        Return (Me.GetSampleRate \ 1000).ToString("#,##0") + KiloHertzSuffix
                    Case TagCode.FileBitrate
                        ' When the setting to replace bitrate with quality is on and a VBR quality
                        ' is stored, text such as "V2" is shown instead of the bitrate.
                        Return If(TagSettings.TagWriteSettings.ReplaceBitRateWithQuality AndAlso Me.GetVbrQuality >= 0, "V" + Me.GetVbrQuality.ToString, Me.Bitrate.ToString)
                    Case TagCode.BitDepth
                        Return If(Me.GetBitDepth <> 0, Me.GetBitDepth.ToString, "")
                    Case TagCode.AlbumLastPlayed
                        If Me._albumId = 0 Then
                            ' Without an album the track's own last-played date is used; otherwise
                            ' the album-wide value from AppState.AggregateFunctions.hty.
                            Return If(Me.LastPlayed = Date.MinValue, "", Me.LastPlayed.ToLocalTime.ToString(AppEnvironment.adiw))
                        End If
                        Dim albumPlayed As Date = AppState.AggregateFunctions.hty(Me.GetAlbumKey)
                        Return If(albumPlayed = Date.MinValue, "", albumPlayed.ToLocalTime.ToString(AppEnvironment.adiw))
                    Case TagCode.FileEncodingQuality
                        Return If(Me.GetVbrQuality < 0, "", "V" + CStr(Me.GetVbrQuality))
                    Case TagCode.FileLastPlayed
                        Return If(Me.LastPlayed = Date.MinValue, Localiser.UnknownText, Me.LastPlayed.ToLocalTime.ToString(AppEnvironment.adiw))
                    Case TagCode.FilePlayCount : Return Me.PlayCount.ToString
                    Case TagCode.FileSkipCount : Return Me.SkipCount.ToString
                    Case TagCode.FileDateModified
                        Return If(Me.DateModified = Date.MinValue, Localiser.NotAvailableText, Me.DateModified.ToLocalTime.ToString(AppEnvironment.adiw))
                    Case TagCode.RatingAlbum
                        ' Only with automatic album ratings is an aggregate returned; otherwise ""
                        ' (a stored value would have been returned earlier from _tags).
                        Return If(Not TagSettings.TagWriteSettings.AutoCalcAlbumRatings, "", AppState.AggregateFunctions.htv(Me.GetAlbumKey).ToString)
                    Case TagCode.AlbumTrackCount : Return AppState.AggregateFunctions.htz(Me.GetAlbumKey).ToString
                    Case TagCode.AlbumDuration
                        ' Tracks without album show their own duration; others the album total
                        ' from AppState.AggregateFunctions.htw.
                        Return If(Me.GetAlbumName.Length = 0, Me.GetDurationValue.ToString, AppState.AggregateFunctions.htw(Me.GetAlbumKey).ToString)
                    Case TagCode.AlbumComplete
                        Return If(Me.GetAlbumName.Length = 0, "", AppState.AggregateFunctions.hud(Me.GetAlbumKey).ToString)
                    Case TagCode.AlbumPlayed
                        If Me.GetAlbumName.Length > 0 Then
                            ' Maps the album's PlayedState to "N", "Y" or "%"; albumless tracks
                            ' and other states give "".
                            Select Case AppState.AggregateFunctions.hua(Me.GetAlbumKey)
                                Case PlayedState.NotPlayed : Return "N"
                                Case PlayedState.Played : Return "Y"
                                Case PlayedState.PartlyPlayed : Return "%"
                            End Select
                        End If
                        Return ""
                    Case TagCode.ArtistTrackCount : Return AppState.AggregateFunctions.htu(Me.GetArtistName).ToString
                    Case TagCode.HasPdf : Return If(Me.HasPdf, "Y", "")
                    Case TagCode.Playlists : Return AppState.AppHost.hzv(Me, False)
                    Case TagCode.FileKind
                        ' Video paths (TagReader.gfi) give e.g. "MP4 video file"; negative
                        ' durations give "<FileFormat> Stream"; others map the extension to a
                        ' format family followed by "audio file".
                        If TagReader.gfi(Me.Path) Then
                            Return Me.Path.GetExtension().Substring(1).ToUpper & " " & Localiser.GetText("Main.msg.videofile", "video file")
                        End If
                        If Me.Duration.Milliseconds < 0 Then
                            Return If(Me.GetTagValue(TagCode.FileFormat).Length = 0, Localiser.GetText("Main.msg.Stream", "Stream"), Me.GetTagValue(TagCode.FileFormat) + " " + Localiser.GetText("Main.msg.Stream", "Stream"))
                        End If
                        Dim ext As String = Me.Path.GetExtension().ToLower
                        Dim format As String
                        Select Case ext
                            Case ".mp3", ".mp2", ".mp1" : format = "MPEG"
                            ' MP4-family extensions are split by TagFormat: MpegAlac means ALAC,
                            ' anything else AAC.
                            Case ".aac", ".mp4", ".m4a", ".m4b" : If (Me.TagFormat <> TagFormats.MpegAlac) Then format = "AAC" Else format = "ALAC"
                            Case ".wv" : format = "WavPack"
                            Case ".ogg", ".oga" : format = "OGG"
                            Case ".wav", ".cda" : format = "Wave"
                            Case ".mpc", ".mpp", ".mp+" : format = "MusePack"
                            Case ".ofr" : format = "OptimFROG"
                            Case ".dsf", ".dff", ".dsd" : format = Me.Path.GetExtension().Substring(1).ToUpper
                            Case Else
                                ' Unknown extensions use TagFormat hints first; with no extension,
                                ' or on a web path, only "audio file" is returned.
                                format = Me.Path.GetExtension()
                                If Me.TagFormat = TagFormats.MpegAac Then
                                    format = "AAC"
                                ElseIf Me.TagFormat = TagFormats.Id3v23 Then
                                    format = "MP3"
                                ElseIf String.IsNullOrEmpty(format) OrElse Me.Path.GetPathKind() = FileKind2.Radio Then
                                    Return Localiser.GetText("Main.msg.AudioFile", "audio file")
                                Else
                                    format = format.Substring(1).ToUpper
                                End If
                        End Select
                        Return format + " " + Localiser.GetText("Main.msg.AudioFile", "audio file")
                    Case TagCode.FileExtension
                        Dim ext As String = Me.Path.GetExtension()
                        ' Drops the leading dot: ".flac" gives "flac"; no extension gives "".
                        Return If(ext.Length = 0, "", ext.Substring(1))
                    Case TagCode.FolderName
                        ' Radio entries have no folder, so the folder name is empty for them.
                        If Me.Category = MediaKind.Radio Then Return ""
                        Return Me.Path.GetDirectory().GetFileName()
                    Case TagCode.FilePath
                        Return Me.Path.GetDirectory().ToString
                    ' Maps TagFormat to a tag version label; other formats give the localized
                    ' not-available text.
                    Case TagCode.FileTagVersion : Return If(Me.TagFormat = TagFormats.Id3v1, "ID3v1.1", If(Me.TagFormat = TagFormats.Ape2, "APEv2.0", If(Me.TagFormat = TagFormats.Id3V2, "ID3v2.2", If(Me.TagFormat = TagFormats.Id3v23, "ID3v2.3", If(Me.TagFormat = TagFormats.Id3V24, "ID3v2.4", Localiser.NotAvailableText)))))
                    Case TagCode.ReplayGainTrack
                        If Me._trackGain = 0 Then Return ""
                        ' Decodes the stored form: 9350 gives "-6.50 dB" and 10000 gives "0.0 dB"
                        ' through the zero section of the format string; a stored 0 means no gain
                        ' and shows nothing.
                        Dim gain As Double = CDbl((CDbl(Me._trackGain) - 10000) / 100)
                        Return gain.ToString("#0.00;-#0.00;0.0") + " " + Localiser.GetText("Main.msg.dB", "dB")
                    Case TagCode.ReplayGainAlbum
                        If Me._albumGain = 0 Then Return ""
                        Dim gain As Double = CDbl((CDbl(Me._albumGain) - 10000) / 100)
                        Return gain.ToString("#0.00;-#0.00;0.0") + " " + Localiser.GetText("Main.msg.dB", "dB")
                    ' Offsets are stored as integer text and shown through PlaybackTime;
                    ' non-numeric text gives "".
                    Case TagCode.PlaybackStartTime, TagCode.PlaybackEndTime
                        Dim offset As Integer
                        If Not Integer.TryParse(Me.GetRawTag(name), offset) Then Return ""
                        Return (New PlaybackTime(offset)).FormatWithStyle(TimeFormat.Standard)
                    Case TagCode.VideoKind
                        ' Non-video paths report -1 from GetVideoKind and therefore fall to the
                        ' empty Case Else.
                        Select Case Me.GetVideoKind
                            Case RatingMode.Video : Return Localiser.GetText("Main.menu.Video", "Video")
                            Case RatingMode.MusicVideo : Return Localiser.GetText("Tag.msg.MVideo", "Music Video")
                            Case RatingMode.Film : Return Localiser.GetText("Tag.msg.Film", "Film")
                            Case RatingMode.TvShow : Return Localiser.GetText("Tag.msg.Show", "TV Show")
                            Case Else : Return ""
                        End Select
                    Case TagCode.Category
                        ' Radio has no category label; unlisted categories show their enum name.
                        Select Case Me.Category
                            Case MediaKind.Music : Return Localiser.MusicNodeText
                            Case MediaKind.AudioBook : Return Localiser.agca
                            Case MediaKind.Inbox : Return Localiser.InboxNodeText
                            Case MediaKind.Radio : Return ""
                            Case Else : Return Me.Category.ToString
                        End Select
                    Case TagCode.CompilationFlag : Return If((Me._flags And TrackFlags.Compilation) = TrackFlags.Compilation, "1", "")
                    ' Decoded from bits: plain lyrics only "Y [unsynched]", plain plus synched "Y
                    ' [synched/unsynched]", NoLyrics "N [no lyrics]", synched only "Y [synched]",
                    ' none "".
                    Case TagCode.HasLyrics : Return If((Me._flags And TrackFlags.HasLyrics) = TrackFlags.HasLyrics, If((Me._flags And TrackFlags.HasSynchedLyrics) = 0, Localiser.GetText("Main.msg.Y[u", "Y [unsynched]"), Localiser.GetText("Main.msg.Y[s", "Y [synched/unsynched]")), If((Me._flags And TrackFlags.NoLyrics) = TrackFlags.NoLyrics, Localiser.GetText("Main.msg.N[Nlyr", "N [no lyrics]"), If((Me._flags And TrackFlags.HasSynchedLyrics) = 0, "", Localiser.GetText("Main.msg.Y[s.2", "Y [synched]"))))
                    Case TagCode.InstrumentsPerformers : Return TagReader.MediaCatalog.giq(Me.GetRawTag(TagCode.ArtistPeople))
                    Case TagCode.ShowMovement : Return If(Not Me.IsMovement, "", "1")
                    Case TagCode.Genres : Return Me.GetJoinedPeople(TagCode.Genre, True)
                    Case TagCode.Artists : Return Me.GetJoinedPeople(TagCode.Artist, True)
                    Case TagCode.ArtistsWithArtistRole : Return Me.JoinArtistsByRole(ArtistRole.Artist)
                    Case TagCode.ArtistsWithPerformerRole : Return Me.JoinArtistsByRole(ArtistRole.Performer)
                    Case TagCode.ArtistsWithGuestRole : Return Me.JoinArtistsByRole(ArtistRole.Guest)
                    Case TagCode.ArtistsWithRemixerRole : Return Me.JoinArtistsByRole(ArtistRole.Remixer)
                    Case TagCode.Composers : Return Me.GetJoinedPeople(TagCode.Composer, True)
                    ' Describes the first artwork link: "None" when there is none, "Embedded" when
                    ' its EmbedMode includes EmbedInFile, plus the link's file path relative to
                    ' the track's folder when it has one, joined with ", ".
                    Case TagCode.ArtworkLocation
                        If Me.Artwork.Count() = 0 Then Return Localiser.GetText("Tag.msg.None", "None")
                        Dim location As String
                        If (Me.Artwork(0).EmbedMode And ArtworkSource2.EmbedInFile) = 0 Then
                            location = ""
                        Else
                            location = Localiser.GetText("TM.msg.embedded", "Embedded")
                        End If
                        Dim url As FilePath2 = Me.Artwork(0).GetPathFor(Me)
                        If Not url.IsEmpty() Then
                            If location.Length > 0 Then location += ", "
                            location &= url.GetRelativeTo(Me.Path.GetDirectory())
                        End If
                        Return location
                End Select
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Central write dispatch: title and pooled fields become field values and compilation a bit;
    ''' other codes update their _flags marker where one exists and are then stored in _tags by
    ''' SetRawTag. Nothing or "" clears the value.
    ''' </summary>
    Public Sub SetTagValue(ByVal name As TagCode, ByVal value As String)
        Select Case name
            Case TagCode.Title : Me._title = If(value, "")
            ' Intern returns the shared pool id; "" and Nothing map to id 0, meaning no artist.
            Case TagCode.Artist : Me._artistId = ArtistPool.Intern(value)
            Case TagCode.AlbumArtist, TagCode.AlbumArtistTagged : Me._albumArtistId = ArtistPool.Intern(value)
            Case TagCode.Album : Me._albumId = AlbumPool.Intern(value)
            ' CUShort throws an OverflowException if the year or genre pool id exceeds 65535.
            Case TagCode.Year : Me._yearId = CUShort(YearPool.Intern(value))
            Case TagCode.Genre : Me._genreId = CUShort(GenrePool.Intern(value))
            Case TagCode.CompilationFlag : If value = "1" Then Me._flags = Me._flags Or TrackFlags.Compilation Else Me._flags = Me._flags And (Not TrackFlags.Compilation)
            Case Else
                Select Case name
                    ' "7" sets DiscNo 7 and blanks the value, so any stored entry is cleared; "07"
                    ' or "1/2" set DiscNo -1 and store the text; "" sets 0 and clears the entry.
                    ' The nested single-line If reads as If empty Then ... Else (If invalid Then
                    ' ... Else ...).
                    Case TagCode.DiscNo : If String.IsNullOrEmpty(value) Then Me.DiscNo = 0 Else If value.Chars(0) = "0"c OrElse Not [SByte].TryParse(value, Me.DiscNo) Then Me.DiscNo = -1 Else value = ""
                    Case TagCode.TrackNo : If String.IsNullOrEmpty(value) Then Me.TrackNo = 0 Else If value.Chars(0) = "0"c OrElse Not [SByte].TryParse(value, Me.TrackNo) Then Me.TrackNo = -1 Else value = ""
                    ' Writing either lyrics tag sets LyricsAssigned, after which SetLyrics leaves
                    ' the lyrics alone until ClearLyrics resets the bit.
                    Case TagCode.Lyrics, TagCode.SynchronisedLyrics : Me._flags = Me._flags Or TrackFlags.LyricsAssigned
                    ' Presence bits track whether the tag text is non-empty, so IsCueBacked and
                    ' the sort helpers can test a bit instead of searching _tags.
                    Case TagCode.FileCueSheet : If Not String.IsNullOrEmpty(value) Then Me._flags = Me._flags Or TrackFlags.HasCueSheet Else Me._flags = Me._flags And (Not TrackFlags.HasCueSheet)
                    Case TagCode.SortArtist : If Not String.IsNullOrEmpty(value) Then Me._flags = Me._flags Or TrackFlags.HasSortArtist Else Me._flags = Me._flags And (Not TrackFlags.HasSortArtist)
                    Case TagCode.SortAlbumArtist : If Not String.IsNullOrEmpty(value) Then Me._flags = Me._flags Or TrackFlags.HasSortAlbumArtist Else Me._flags = Me._flags And (Not TrackFlags.HasSortAlbumArtist)
                    Case TagCode.SortComposer : If Not String.IsNullOrEmpty(value) Then Me._flags = Me._flags Or TrackFlags.HasSortComposer Else Me._flags = Me._flags And (Not TrackFlags.HasSortComposer)
                    Case TagCode.SortTitle : If Not String.IsNullOrEmpty(value) Then Me._flags = Me._flags Or TrackFlags.HasSortTitle Else Me._flags = Me._flags And (Not TrackFlags.HasSortTitle)
                    Case TagCode.ShowMovement : If Not String.IsNullOrEmpty(value) Then Me._flags = Me._flags Or TrackFlags.ShowMovement Else Me._flags = Me._flags And (Not TrackFlags.ShowMovement)
                    ' The custom code held in CustomTags.gkp also drives the Compilation bit, and
                    ' its text is stored in _tags as well.
                    Case TagReader.MediaCatalog.CustomTags.gkp : If value = "1" Then Me._flags = Me._flags Or TrackFlags.Compilation Else Me._flags = Me._flags And (Not TrackFlags.Compilation)
                End Select
                Me.SetRawTag(name, value)
        End Select
    End Sub

    ''' <summary>
    ''' Same range test as GetTagValue, but the caller's FormatMode reaches the template instead of
    ''' Display.
    ''' </summary>
    Public Function GetTagValueFormatted(ByVal name As TagCode, ByVal mode As FormatMode) As String
        Dim code As Integer = CInt(name)
        If (code >= 109 AndAlso code <= 113) OrElse (code >= 122 AndAlso code <= 125) OrElse (code >= 135 AndAlso code <= 141) OrElse (code >= 149 AndAlso code <= 157) OrElse (code >= 185 AndAlso code <= 191) OrElse (code >= 194 AndAlso code <= 211) Then
            Return Me(name, mode)
        Else
            Return Me.GetTagValue(name)
        End If
    End Function

    ''' <summary>
    ''' An existing entry is updated in place, even to "", which leaves a blank placeholder that
    ''' FindTagIndex treats as absent; a new entry is appended only for non-empty text, growing the
    ''' array by one.
    ''' </summary>
    Private Sub SetRawTag(ByVal name As TagCode, ByVal value As String)
        If Me._tags Is Nothing Then
            If Not String.IsNullOrEmpty(value) Then Me._tags = New TagValue2() {New TagValue2(name, value)}
        Else
            For i As Integer = 0 To Me._tags.Length - 1
                If Me._tags(i).adif = name Then
                    Me._tags(i).adig = If(value, "")
                    Return
                End If
            Next
            If Not String.IsNullOrEmpty(value) Then
                Array.Resize(Me._tags, Me._tags.Length + 1)
                Me._tags(Me._tags.Length - 1) = New TagValue2(name, value)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Value to order by: pooled sort names for artist and album, TrackComparer.aldj for composer
    ''' and original artist, the SortTitle tag or TrackComparer.aldo for titles, and GetTagValue for
    ''' everything else.
    ''' </summary>
    Public Function GetSortableValue(ByVal name As TagCode) As String
        Select Case name
            Case TagCode.Artist : Return ArtistPool.GetSortName(Me._artistId)
            Case TagCode.AlbumArtist : Return Me.GetAlbumArtistSortName()
            Case TagCode.Album : Return AlbumPool.GetSortName(Me._albumId)
            Case TagCode.Composer : Return TrackComparer.aldj(Me.GetRawTag(TagCode.Composer))
            Case TagCode.Title
                If ((Me._flags And TrackFlags.HasSortTitle) = TrackFlags.HasSortTitle AndAlso Not Settings.SortMappingSettings.DisableSortAsTags) Then Return Me.GetRawTag(TagCode.SortTitle)
                ' When neither the SortTitle tag applies nor TrackComparer.alaz(65) holds, the
                ' title falls through to GetTagValue after the Select.
                If TrackComparer.alaz(65) Then Return TrackComparer.aldo(Me._title)
            Case TagCode.OriginalArtist : Return TrackComparer.aldj(Me.GetRawTag(TagCode.OriginalArtist))
        End Select
        Return Me.GetTagValue(name)
    End Function

    ''' <summary>
    ''' Same fallback order as GetAlbumArtistName, but returns pool sort names; the composer step
    ''' returns the raw composer text.
    ''' </summary>
    Private Function GetAlbumArtistSortName() As String
        If Me._albumArtistId <> 0 Then Return ArtistPool.GetSortName(Me._albumArtistId)
        If AlbumGroupingSettings.aimd AndAlso (Me._flags And TrackFlags.Compilation) = TrackFlags.Compilation Then Return AlbumGroupingSettings.aime
        If Me._artistId <> 0 Then Return ArtistPool.GetSortName(Me._artistId)
        Return Me.GetRawTag(TagCode.Composer)
    End Function

    ''' <summary>
    ''' Text to sort by for the artist, album artist, album, composer and title families, or Nothing
    ''' for other codes. Priority: explicit sort tag, then the caller's mappings dictionary when
    ''' given (TrackComparer's own lookup otherwise), then the name passed through
    ''' TrackComparer.aldq.
    ''' </summary>
    Public Function GetSortOverride(ByVal name As TagCode, ByVal mappings As Dictionary(Of String, String)) As String
        Select Case name
            Case TagCode.Artist, TagCode.SortArtist
                If (Me._flags And TrackFlags.HasSortArtist) = TrackFlags.HasSortArtist Then Return Me.GetRawTag(TagCode.SortArtist)
                Dim artist As String = ArtistPool(Me._artistId)
                Dim s As String = Nothing
                If mappings IsNot Nothing Then
                    If mappings.TryGetValue(artist, s) Then Return s
                Else
                    If TrackComparer.alde(artist, s) Then Return s
                End If
                Return TrackComparer.aldq(artist)
            Case TagCode.AlbumArtist, TagCode.SortAlbumArtist
                If Not (Me._flags And TrackFlags.HasSortAlbumArtist) = 0 Then Return Me.GetRawTag(TagCode.SortAlbumArtist)
                If Me._albumArtistId <> 0 Then
                    Dim albumArtist As String = ArtistPool(Me._albumArtistId)
                    Dim s As String = Nothing
                    If mappings IsNot Nothing Then
                        If mappings.TryGetValue(albumArtist, s) Then Return s
                    Else
                        If TrackComparer.alde(albumArtist, s) Then Return s
                    End If
                    Return TrackComparer.aldq(albumArtist)
                Else
                    If AlbumGroupingSettings.aimd AndAlso (Me._flags And TrackFlags.Compilation) = TrackFlags.Compilation Then Return AlbumGroupingSettings.aime
                    ' Without an album artist and no compilation substitute, the artist rule is
                    ' used, and if that yields "", the composer rule.
                    Dim alternative As String = Me.GetSortOverride(TagCode.Artist, mappings)
                    If alternative.Length > 0 Then Return alternative
                    Return Me.GetSortOverride(TagCode.Composer, mappings)
                End If
            Case TagCode.Album, TagCode.SortAlbum
                ' SortAlbum has no presence bit, so the raw tag is read and used when non-empty.
                Dim sa As String = Me.GetRawTag(TagCode.SortAlbum)
                If sa.Length > 0 Then Return sa
                Dim album As String = AlbumPool(Me._albumId)
                If mappings IsNot Nothing Then
                    If mappings.TryGetValue(album, sa) Then Return sa
                Else
                    If TrackComparer.aldg(album, sa) Then Return sa
                End If
                Return TrackComparer.aldq(album)
            Case TagCode.Composer, TagCode.SortComposer
                If (Me._flags And TrackFlags.HasSortComposer) = TrackFlags.HasSortComposer Then Return Me.GetRawTag(TagCode.SortComposer)
                Dim composer As String = Me.GetRawTag(TagCode.Composer)
                Dim s As String = Nothing
                If mappings IsNot Nothing Then
                    ' A key prefixed with "composer:" is tried before the bare name, so one name
                    ' can sort differently as composer and as artist.
                    If mappings.TryGetValue("composer:" + composer, s) OrElse mappings.TryGetValue(composer, s) Then Return s
                Else
                    If TrackComparer.aldf(composer, s) Then Return s
                End If
                ' Unlike the other families, the composer text is returned without aldq.
                Return composer
            Case TagCode.Title, TagCode.SortTitle
                If (Me._flags And TrackFlags.HasSortTitle) = TrackFlags.HasSortTitle Then Return Me.GetRawTag(TagCode.SortTitle)
                Return TrackComparer.aldq(Me._title)
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns explicit sort tags only, and Nothing when the track has none for the field;
    ''' AlbumArtist falls back to SortArtist.
    ''' </summary>
    Public Function GetSortTagValue(ByVal name As TagCode) As String
        Select Case name
            Case TagCode.Artist : If (Me._flags And TrackFlags.HasSortArtist) = TrackFlags.HasSortArtist Then Return Me.GetRawTag(TagCode.SortArtist)
            Case TagCode.AlbumArtist : If (Me._flags And TrackFlags.HasSortAlbumArtist) = TrackFlags.HasSortAlbumArtist Then Return Me.GetRawTag(TagCode.SortAlbumArtist) Else If (Me._flags And TrackFlags.HasSortArtist) = TrackFlags.HasSortArtist Then Return Me.GetRawTag(TagCode.SortArtist)
            Case TagCode.Album
                Dim sa As String = Me.GetRawTag(TagCode.SortAlbum)
                If sa.Length > 0 Then Return sa
            Case TagCode.Composer : If (Me._flags And TrackFlags.HasSortComposer) = TrackFlags.HasSortComposer Then Return Me.GetRawTag(TagCode.SortComposer)
            Case TagCode.Title : If (Me._flags And TrackFlags.HasSortTitle) = TrackFlags.HasSortTitle Then Return Me.GetRawTag(TagCode.SortTitle)
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Rating is returned as the raw number (-1..100) instead of GetTagValue's star text.
    ''' </summary>
    Public Function GetDisplayValue(ByVal name As TagCode) As String
        Return If(name = TagCode.Rating, Me.GetRating.ToString, Me.GetTagValue(name))
    End Function

    ''' <summary>
    ''' Slot ids are mapped to a TagCode through TagReader.MediaCatalog.CustomTags.glz.
    ''' </summary>
    Public Function GetTagValueByIndex(ByVal id As Integer) As String
        Return Me.GetTagValue(TagReader.MediaCatalog.CustomTags.glz(id))
    End Function

    Public Sub SetTagValueByIndex(ByVal id As Integer, ByVal value As String)
        ' -1 means no slot and is ignored.
        If id <> -1 Then Me.SetTagValue(TagReader.MediaCatalog.CustomTags.glz(id), value)
    End Sub

    ''' <summary>
    ''' Reads _tags only, bypassing computed values; for PlaylistEntry objects the slot in
    ''' CustomTags.gkq reads EpisodeDate instead. An empty stored entry is returned as "".
    ''' </summary>
    Public Function GetRawTagValueByIndex(ByVal id As Integer) As String
        If Me._tags IsNot Nothing Then
            Dim name As TagCode = TagReader.MediaCatalog.CustomTags.glz(id)
            If id = TagReader.MediaCatalog.CustomTags.gkq AndAlso TypeOf Me Is PlaylistEntry Then name = TagCode.EpisodeDate
            For i As Integer = Me._tags.Length - 1 To 0 Step -1
                If Me._tags(i).adif = name Then Return Me._tags(i).adig
            Next
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Builds this thread's 50 template slots from the node lists of
    ''' TagReader.MediaCatalog.TagRegistry.gki, each with its own 256-character StringBuilder, and
    ''' records the catalog version so later calls know when to rebuild.
    ''' </summary>
    Private Sub RebuildTemplates()
        ReDim _templateBuilders(49)
        ReDim _templateNodes(49)
        Dim i As Integer = 0
        Do
            _templateBuilders(i) = New System.Text.StringBuilder(256)
            _templateNodes(i) = TagReader.MediaCatalog.TagRegistry.gki(i).Nodes
            i += 1
        Loop While i <= 49
        _templateVersion = TagReader.MediaCatalog.gie
    End Sub

    Public Function HasFormattedValue(ByVal id As Integer) As Boolean
        ' The per-thread arrays are created by this rebuild; a thread's version starts at 0.
        If TagReader.MediaCatalog.gie > _templateVersion Then Me.RebuildTemplates()
        Dim sb As System.Text.StringBuilder = _templateBuilders(id)
        sb.Length = 0
        NamingTemplate.Format(Me, _templateNodes(id), FormatMode.Plain, sb)
        ' True when the template produces any text in Plain mode; only the builder's length is
        ' inspected, so no string is allocated.
        Return (sb.Length > 0)
    End Function

    Public Function GetFormattedValue(ByVal id As Integer, ByVal mode As FormatMode) As String
        If TagReader.MediaCatalog.gie > _templateVersion Then Me.RebuildTemplates()
        ' The builder is reused for the slot on this thread; ToString at the end hands the caller
        ' its own string.
        Dim sb As System.Text.StringBuilder = _templateBuilders(id)
        sb.Length = 0
        NamingTemplate.Format(Me, _templateNodes(id), mode, sb)
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Default property: Me(code, mode) renders the template slot TagIndexMap assigns to the code.
    ''' </summary>
    Public Default ReadOnly Property Item(ByVal name As TagCode, ByVal mode As FormatMode) As String
        Get
            Return Me.GetFormattedValue(TagIndexMap(CInt(name)), mode)
        End Get
    End Property

    Public Function GetRating() As Integer
        Return Me._rating
    End Function

    ''' <summary>
    ''' Clamps into -1..100: -5 becomes -1 (the initial value) and 150 becomes 100.
    ''' </summary>
    Public Sub SetRating(ByVal rating As Integer)
        If rating < 0 Then
            Me._rating = -1
        ElseIf rating > 100 Then
            Me._rating = 100
        Else
            Me._rating = CSByte(rating)
        End If
    End Sub

#End Region

#Region "Metadata Objects"

    ''' <summary>
    ''' Returns the represented Title of the track
    ''' </summary>
    Public Function GetFallbackTitle() As String
        If Me.IsStream Then Return ""
        Dim title As String = Me.Path.GetNameWithoutExtension()
        If title.Length = 0 Then Return Me.Path.ToString
        If title.IndexOf("?"c) <> -1 Then Return CStr(Me.Path)
        Return title
    End Function

    Public Sub ResetTitleFromFile()
        Me.SetTagValue(TagCode.Title, Me.Path.GetNameWithoutExtension())
    End Sub

    ''' <summary>
    ''' Clears StatusAlert on every call; when the state actually changes, cue-backed tracks also
    ''' get their cue sheet refreshed through CueSheetCache.
    ''' </summary>
    Public Sub SetLoadState(state As LoadState)
        Me.SetTagValue(TagCode.StatusAlert, "")
        If state <> Me.LoadState Then
            Me.LoadState = state
            If Me.IsCueBacked Then CueSheetCache.RefreshCueSheet(Me)
        End If
    End Sub

    ''' <summary>
    ''' The top three bits of _audioInfo hold a code: 1 is 16, 2 is 24, 3 is 32, 4 is 1 and 5 is 8
    ''' bits; 0 and unused codes mean unknown.
    ''' </summary>
    Public Function GetBitDepth() As Integer
        Select Case (Me._audioInfo And &HE0000000UI) >> 29
            Case 1 : Return 16
            Case 2 : Return 24
            Case 3 : Return 32
            Case 4 : Return 1
            Case 5 : Return 8
            Case Else : Return 0
        End Select
    End Function

    ''' <summary>
    ''' Inverse of GetBitDepth; unsupported depths such as 20 store code 0, which reads back as 0.
    ''' Example: 24 stores 2 &lt;&lt; 29 = &amp;H40000000, and the mask keeps the lower 29 bits
    ''' intact.
    ''' </summary>
    Public Sub SetBitDepth(ByVal bits As Integer)
        Dim i As UInteger
        Select Case bits
            Case 1 : i = 4
            Case 8 : i = 5
            Case 16 : i = 1
            Case 24 : i = 2
            Case 32 : i = 3
            Case Else : i = 0
        End Select
        Me._audioInfo = (Me._audioInfo And &H1FFFFFFFUI) Or (i << 29)
    End Sub

    ''' <summary>
    ''' Bit 28 of _audioInfo, between the bit-depth code and the VBR nibble.
    ''' </summary>
    Public Function HasPdf() As Boolean
        Return (Me._audioInfo And &H10000000UI) = &H10000000UI
    End Function

    Public Sub SetHasPdf(ByVal flag As Boolean)
        If flag Then
            Me._audioInfo = Me._audioInfo Or &H10000000UI
        Else
            Me._audioInfo = Me._audioInfo And &HEFFFFFFFUI
        End If
    End Sub

    ''' <summary>
    ''' Joint stereo and dual count as two channels; other modes return their numeric value, so the
    ''' "5.1" mode (6) returns 6.
    ''' </summary>
    Public Function GetChannelCount() As Integer
        Select Case Me.ChannelMode
            Case ChannelMode.JointStereo, ChannelMode.Dual : Return 2
            Case Else : Return CInt(Me.ChannelMode)
        End Select
    End Function

    ''' <summary>
    ''' No range check: any integer becomes a ChannelMode, and the FileChannels case later shows
    ''' values outside 1..10 as unknown.
    ''' </summary>
    Public Sub SetChannelMode(ByVal channels As Integer)
        Me.ChannelMode = CType(channels, ChannelMode)
    End Sub

    ''' <summary>
    ''' Narrows the file length to the PlaybackStartTime/PlaybackEndTime range. Example: a 300000 ms
    ''' file with start 60000 and no end tag gives 240000; an end at or before the start gives zero;
    ''' streams and tracks with neither tag get Duration unchanged.
    ''' </summary>
    Public Function GetDurationValue() As Duration
        If Me.Duration.Milliseconds = -1 OrElse Not Me.HasTagValue(TagCode.PlaybackStartTime) AndAlso Not Me.HasTagValue(TagCode.PlaybackEndTime) Then Return Me.Duration
        Dim s As Integer
        If Not Integer.TryParse(Me.GetRawTag(TagCode.PlaybackStartTime), s) Then s = 0
        Dim e As Integer
        If Not Integer.TryParse(Me.GetRawTag(TagCode.PlaybackEndTime), e) Then e = Me.Duration.Milliseconds
        If e <= s Then Return Duration.Zero()
        Return New Duration(e - s)
    End Function

    ''' <summary>
    ''' Prefers the Integer cache; -1 there means the size is stored as text in FileSizeInBytes, and
    ''' unparsable text gives 0.
    ''' </summary>
    Public Function GetFileSizeValue() As Long
        If Me.FileSizeCache <> -1 Then Return Me.FileSizeCache
        Dim size As Long
        If Not Long.TryParse(Me.GetTagValue(TagCode.FileSizeInBytes), size) Then Return 0
        Return size
    End Function

    ''' <summary>
    ''' Sizes up to Integer.MaxValue (2147483647) go into FileSizeCache and clear the text tag; a
    ''' 3000000000-byte file sets the cache to -1 and stores "3000000000" in FileSizeInBytes.
    ''' </summary>
    Public Sub SetFileSizeValue(ByVal size As Long)
        If size <= Integer.MaxValue Then
            Me.FileSizeCache = CInt(size)
            Me.SetTagValue(TagCode.FileSizeInBytes, "")
        Else
            Me.FileSizeCache = -1
            Me.SetTagValue(TagCode.FileSizeInBytes, size.ToString())
        End If
    End Sub

    ''' <summary>
    ''' Cue-backed segments get the file size prorated by duration: a 100000000-byte file of 3600000
    ''' ms with a 360000 ms segment reports 10000000. Other tracks, or a zero duration, get the full
    ''' size; no size text gives 0.
    ''' </summary>
    Public Function GetScaledFileSize() As Long
        If Me.FileSizeCache <> -1 Then
            If Not Me.IsCueBacked OrElse Me.Duration.Milliseconds = 0 Then Return Me.FileSizeCache
            Return CLng((CDbl(Me.FileSizeCache) / Me.Duration.Milliseconds * Me.GetDurationValue().Milliseconds))
        Else
            Dim size As Long
            If Me.FindTagIndex(TagCode.FileSizeInBytes) = -1 OrElse Not Long.TryParse(Me.GetTagValue(TagCode.FileSizeInBytes), size) Then
                Return 0
            ElseIf Not Me.IsCueBacked OrElse Me.Duration.Milliseconds = 0 Then
                Return size
            Else
                Return CLng((CDbl(size) / Me.Duration.Milliseconds * Me.GetDurationValue().Milliseconds))
            End If
        End If
    End Function

    ''' <summary>
    ''' Sample rate occupies the low 24 bits, so values up to 16777215 Hz are held.
    ''' </summary>
    Public Function GetSampleRate() As Integer
        Return CInt(Me._audioInfo And &HFFFFFFUI)
    End Function

    ''' <summary>
    ''' Bits above 24 of the argument are masked off, so oversized rates are truncated rather than
    ''' spilling into the VBR and flag bits.
    ''' </summary>
    Public Sub SetSampleRate(ByVal sampleRate As Integer)
        Me._audioInfo = (Me._audioInfo And &HFF000000UI) Or CUInt(sampleRate And &HFFFFFFL)
    End Sub

    ''' <summary>
    ''' Bits 24-27 hold quality + 1, so a stored 0 reads back as -1, meaning no VBR quality.
    ''' </summary>
    Public Function GetVbrQuality() As Integer
        Return CInt((Me._audioInfo >> 24) And &HFUI) - 1
    End Function

    ''' <summary>
    ''' Accepted range is -1..9; anything else is stored as -1. Example: quality 2 is stored as 3
    ''' &lt;&lt; 24.
    ''' </summary>
    Public Sub SetVbrQuality(ByVal quality As Integer)
        If (quality < -1) OrElse (quality >= 10) Then quality = -1
        Me._audioInfo = (Me._audioInfo And &HF0FFFFFFUI) Or (CUInt(quality + 1) << 24 And &HF000000UI)
    End Sub

    ''' <summary>
    ''' Non-video paths get -1 cast to RatingMode; video paths without a recognised marker count as
    ''' plain Video. SetVideoKind writes the same one-letter markers.
    ''' </summary>
    Public Function GetVideoKind() As RatingMode
        If Not TagReader.gfi(Me.Path) Then Return CType(-1, RatingMode)
        Select Case Me.GetRawTag(TagCode.VideoKind)
            Case "S" : Return RatingMode.TvShow
            Case "F" : Return RatingMode.Film
            Case "M" : Return RatingMode.MusicVideo
            Case Else : Return RatingMode.Video
        End Select
    End Function

    Public Sub SetVideoKind(ByVal kind As RatingMode)
        Select Case kind
            Case RatingMode.TvShow : Me.SetTagValue(TagCode.VideoKind, "S")
            Case RatingMode.Film : Me.SetTagValue(TagCode.VideoKind, "F")
            Case RatingMode.MusicVideo : Me.SetTagValue(TagCode.VideoKind, "M")
            Case Else : Me.SetTagValue(TagCode.VideoKind, "")
        End Select
    End Sub

    ''' <summary>
    ''' Builds the 64-bit key that groups tracks into albums; the AppState aggregate calls and the
    ''' AlbumUniqueId value use it.
    ''' </summary>
    Public Function GetAlbumKey() As Long
        If AlbumGroupingSettings.aima Then
            Dim folder As FolderPath = Me.Path.GetDirectory()
            ' Folder grouping: the case-insensitive hash of the full folder path in the high 32
            ' bits and the hash of the folder name, masked to 31 non-negative bits, in the low
            ' part.
            Return (CLng(StringComparer.OrdinalIgnoreCase.GetHashCode(CStr(folder))) << 32) Or (StringComparer.OrdinalIgnoreCase.GetHashCode(folder.GetFileName()) And Integer.MaxValue)
        End If

        Dim result As Long
        ' UniqueId is shared by spellings that differ only in case, so "Live" and "LIVE" produce
        ' the same album part.
        Dim album As Long = AlbumPool.GetUniqueId(Me._albumId)
        If AlbumGroupingSettings.ExcludeArtistFromAlbumGrouping Then
            result = album
        ElseIf Me._albumArtistId <> 0 Then
            ' The artist part is shifted left 20 bits and OR-ed with the album part; precedence is
            ' album artist, then no artist part for compilations when AlbumGroupingSettings.aimd
            ' is set, then artist, then the composer text's case-insensitive hash.
            result = (CLng(ArtistPool.GetUniqueId(Me._albumArtistId)) << 20) Or album
        ElseIf AlbumGroupingSettings.aimd AndAlso (Me._flags And TrackFlags.Compilation) = TrackFlags.Compilation Then
            result = album
        ElseIf Me._artistId <> 0 Then
            result = (CLng(ArtistPool.GetUniqueId(Me._artistId)) << 20) Or album
        Else
            result = (CLng(StringComparer.OrdinalIgnoreCase.GetHashCode(Me.GetTagValue(TagCode.Composer))) << 20) Or album
        End If
        ' Optional extra grouping tags named in AlbumGroupingSettings.aimb and aimc mix their
        ' hashes in from bit 40 (OR) and from bit 48 (XOR).
        If AlbumGroupingSettings.aimb <> 0 Then
            result = result Or (CLng(StringComparer.OrdinalIgnoreCase.GetHashCode(Me.GetTagValue(AlbumGroupingSettings.aimb))) << 40)
        End If
        If AlbumGroupingSettings.aimc <> 0 Then
            result = result Xor (CLng(StringComparer.OrdinalIgnoreCase.GetHashCode(Me.GetTagValue(AlbumGroupingSettings.aimc))) << 48)
        End If
        Return result
    End Function

#End Region

#Region "Metadata Helper"

    ''' <summary>
    ''' Checks that keyword appears in the album artist name as a separate unit: its first
    ''' case-insensitive occurrence must be bounded, after skipping spaces, by punctuation or the
    ''' ends of the string. "Various" in "Various, Artists" matches; in "Various Artists" it does
    ''' not.
    ''' </summary>
    Public Function ContainsWord(keyword As String) As Boolean
        Dim whole As String = Me.GetAlbumArtistName
        Dim i As Integer = whole.IndexOf(keyword, StringComparison.OrdinalIgnoreCase)
        If i = -1 Then Return False
        If whole.Length = keyword.Length Then Return True 'just contains the keyword
        Dim e As Integer = i + keyword.Length
        i -= 1
        While i >= 0 AndAlso whole(i) = " "c
            i -= 1
        End While
        If i >= 0 AndAlso Not Char.IsPunctuation(whole(i)) Then Return False 'prev must be punctuation
        i = e
        While i < whole.Length AndAlso whole(i) = " "c
            i += 1
        End While
        Return i = whole.Length OrElse Char.IsPunctuation(whole(i))
    End Function

    Public Function GetArtworkList() As List(Of PictureInfo)
        Return ArtworkCollection.LoadArtworkList(Me)
    End Function

    Public Function GetFirstArtwork() As PictureInfo
        ' With no links returns Nothing; otherwise the first link wrapped in a PictureInfo whose
        ' Data comes from GetArtworkInfo(0).
        If Me.Artwork.Count() = 0 Then Return Nothing
        Return New PictureInfo(Me.Artwork(0), Nothing) With {
            .Data = Me.GetFirstArtworkInfo()
        }
    End Function

    Public Function GetFirstArtworkInfo() As ByteBuffer
        Return Me.GetArtworkInfo(0)
    End Function

    Public Function GetLastArtworkInfo() As ByteBuffer
        Return Me.GetArtworkInfo(-1)
    End Function

    Public Function TryGetArtwork(ByRef cover As FileServices.ImageCodec) As Boolean
        Return ArtworkCollection.TryGetImage(Me, 0, cover)
    End Function

    ''' <summary>
    ''' Returns Nothing when ArtworkCollection.TryGetImage cannot provide the image.
    ''' </summary>
    Public Function GetArtworkAt(index As Integer) As FileServices.ImageCodec
        Dim r As FileServices.ImageCodec = Nothing
        ArtworkCollection.TryGetImage(Me, index, r)
        Return r
    End Function

    Public Function GetArtworkInfo(index As Integer) As ByteBuffer
        Dim r As ByteBuffer = Nothing
        ' A failed load gives Nothing rather than a partly filled buffer.
        If Not ArtworkCollection.TryLoadArtwork(Me, index, r) Then Return Nothing
        Return r
    End Function

    Public Function GetArtworkFile(index As Integer) As FilePath2
        Return Me.Artwork(index).GetPathFor(Me)
    End Function

    ''' <summary>
    ''' Takes over tags, rating, gains and the Artwork value from source, recomputes lyric bits from
    ''' the copied lyric tags and marks lyrics as assigned; tracks that were cue-backed then reload
    ''' their data from the cue sheet.
    ''' </summary>
    Public Sub ApplyFrom(source As MediaFile)
        ' Cue state is captured before CopyTagsTo, because the copied _flags replace the
        ' HasCueSheet bit.
        Dim wasCueBacked As Boolean = Me.IsCueBacked
        source.CopyTagsTo(Me)
        Me.RefreshLyricsFlags()
        Me._flags = Me._flags Or TrackFlags.LyricsAssigned
        Me.SetRating(source.GetRating)
        Me._trackGain = source._trackGain
        Me._albumGain = source._albumGain
        Me.Artwork = source.Artwork
        ArtworkService2.ResetTrackArtwork(Me)
        If wasCueBacked Then Me.ReloadCueSheet()
    End Sub

    ''' <param name="includeArtwork">false to exclude cover art during copy</param>
    Public Sub ApplyTagsFrom(source As MediaFile, includeArtwork As Boolean)
        ' Merges a freshly read tag set into this entry. A backup clone is taken first so people
        ' tags, album rating and similar values can be restored from it after the merge.
        If source Is Me OrElse source Is Nothing Then Return
        Dim wasCueBacked As Boolean = Me.IsCueBacked
        Dim backup As MediaFile = Me.Clone
        ' With artwork included, format-specific tags are cleared first, so tags missing from
        ' source do not survive the merge.
        If includeArtwork Then Me.ClearFormatTags()
        ' Tag text is taken only from a source that loaded; the properties, state and gains below
        ' are copied either way.
        If source.LoadState = LoadState.Opened Then
            If source._tags IsNot Nothing Then
                ' Each entry goes through SetTagValue so presence bits in _flags follow the text.
                For Each entry As TagValue2 In source._tags
                    Me.SetTagValue(entry.adif, entry.adig)
                Next
            End If
            Me._title = source._title
            Me._artistId = source._artistId
            Me._albumArtistId = source._albumArtistId
            Me._albumId = source._albumId
            Me._yearId = source._yearId
            Me._genreId = source._genreId
            Me.DiscNo = source.DiscNo
            Me.TrackNo = source.TrackNo
        End If
        ' Cue-backed tracks skip the lyric bit update here and reload from the cue sheet at the
        ' end instead.
        If Not wasCueBacked Then LyricsService.UpdateLyricsFlags(Me)
        Me.SetTagLocked(source.IsTagLocked)
        Me.SetTagUnsynced(source.IsTagUnsynced)
        Me.RestorePeopleTags(backup)
        ' With rating storage enabled the source's rating wins; otherwise, unless album ratings
        ' are calculated automatically, the previous album rating is restored from the backup.
        If TagSettings.TagWriteSettings.StoreRatings Then
            Me.SetRating(source.GetRating)
        ElseIf Not TagSettings.TagWriteSettings.AutoCalcAlbumRatings Then
            Me.SetTagValue(TagCode.RatingAlbum, backup.GetTagValue(TagCode.RatingAlbum))
        End If
        ' The compilation bit is taken from source explicitly because the tag loop above may leave
        ' the old bit set.
        Me.SetCompilation(source.IsCompilation)
        Me.DateModified = source.DateModified : Me.Bitrate = source.Bitrate : Me.SetBitDepth(source.GetBitDepth) : Me.Duration = source.Duration : Me.SetFileSizeValue(source.GetFileSizeValue)
        Me.ChannelMode = source.ChannelMode : Me.SetSampleRate(source.GetSampleRate) : Me.SetVbrQuality(source.GetVbrQuality)
        Me.TagFormat = source.TagFormat
        Me.LoadState = source.LoadState
        ' PlaylistEntry objects re-derive their date after the tag change.
        If TypeOf Me Is PlaylistEntry Then DirectCast(Me, PlaylistEntry).ResolveDate(True)
        ' Artwork links are rebuilt only when source has artwork content.
        If includeArtwork AndAlso source.Artwork.HasContent Then
            ArtworkService2.ResetTrackArtwork(Me)
            ' For AudioFormat.Asx sources the collection is cloned as a whole.
            If TagReader.gge(source) = AudioFormat.Asx Then
                Me.Artwork = source.Artwork.Clone
            Else
                Dim covers As List(Of PictureInfo) = DeviceRegistry.GetMetadata(Me.Path)
                Dim idx As Integer = 0
                ' Pairs each file-embedded link, in order, with the next picture from
                ' DeviceRegistry.GetMetadata: links without embedding or without a path take that
                ' picture's descriptor, and links with a path take it only if the bytes at that
                ' path equal the picture's data. Unpaired links lose ApplyTrackCover, and idx
                ' advances only on a pairing.
                For i As Integer = 0 To Me.Artwork.Count() - 1
                    Dim link As ArtworkLink = Me.Artwork(i)
                    If link.IsEmbeddedInFile() Then
                        If idx >= covers.Count Then
                            link.EmbedMode = link.EmbedMode And Not ArtworkSource2.ApplyTrackCover
                        ElseIf Not link.HasEmbedding() Then
                            link = covers(idx).Descriptor
                            idx += 1
                        Else
                            Dim linkPath As FilePath2 = link.GetPathFor(Me)
                            If linkPath.IsEmpty() Then
                                link = covers(idx).Descriptor
                                idx += 1
                            Else
                                Dim data As ByteBuffer = ImageLoader.fab(linkPath)
                                If PictureInfo.AreEqual(covers(idx).Data, data) Then
                                    link = covers(idx).Descriptor
                                    idx += 1
                                Else
                                    link.EmbedMode = link.EmbedMode And Not ArtworkSource2.ApplyTrackCover
                                End If
                            End If
                        End If
                        Me.Artwork.Replace(i, link)
                    End If
                Next
                ' Pictures left over get new PictureType.Other links appended.
                If idx < covers.Count Then
                    For i As Integer = idx To covers.Count - 1
                        Me.Artwork.Add(New ArtworkLink(PictureType.Other))
                    Next
                End If
                ' The artwork service is reset again once the link list has its final shape.
                If covers.Count > 0 OrElse Me.Artwork.Count() > 0 Then ArtworkService2.ResetTrackArtwork(Me)
            End If
        End If
        Me._trackGain = source._trackGain
        Me._albumGain = source._albumGain
        If wasCueBacked Then Me.ReloadCueSheet()
    End Sub

    ''' <summary>
    ''' Applies a selection of tag values for one tag format through TagReader.ggo, then restores
    ''' from a backup clone what the selection should not change: rating when ratings are not
    ''' stored, people tags, library-state bits and bit depth.
    ''' </summary>
    Public Sub ApplyTagsFrom(selection As List(Of SelectionItem), format As TagFormats)
        Dim wasCueBacked As Boolean = Me.IsCueBacked
        Dim backup As MediaFile = Me.Clone
        ' Format tags are cleared first, except for ID3v1, and except when APEv2 is written to an
        ' .mp3 while the configured ID3 version is not APEv2.
        If format <> TagFormats.Ape2 OrElse String.Compare(Me.Path.GetExtension(), ".mp3", StringComparison.OrdinalIgnoreCase) <> 0 OrElse TagSettings.TagWriteSettings.Id3Version = TagFormats.Ape2 Then
            If format <> TagFormats.Id3v1 Then Me.ClearFormatTags()
        End If

        TagReader.ggo(Me, selection, Me.GetArtworkList, format)
        Dim entry As PlaylistEntry = TryCast(Me, PlaylistEntry)
        If entry IsNot Nothing Then entry.ResolveDate(False)
        If Not TagSettings.TagWriteSettings.StoreRatings Then
            Me.SetRating(backup.GetRating)
            If Not TagSettings.TagWriteSettings.AutoCalcAlbumRatings Then Me.SetTagValue(TagCode.RatingAlbum, backup.GetTagValue(TagCode.RatingAlbum))
        End If
        Me.RestorePeopleTags(backup)
        ' Duplicate, no-lyrics and unticked bits describe library state rather than tag content,
        ' so the old values are OR-ed back after the new tags replaced _flags.
        Me._flags = Me._flags Or (backup._flags And (TrackFlags.Duplicate Or TrackFlags.NoLyrics Or TrackFlags.Unticked))
        Me.SetBitDepth(backup.GetBitDepth)
        ' Cue-backed tracks reload their data from the cue sheet; others recompute lyric bits
        ' through LyricsService.
        If wasCueBacked Then
            Me.ReloadCueSheet()
        Else
            LyricsService.UpdateLyricsFlags(Me)
        End If
    End Sub

    ''' <summary>
    ''' Empties tag slots before a merge: configured custom slots among the first 30, the people and
    ''' genre split tags, then format-specific fields.
    ''' </summary>
    Private Sub ClearFormatTags()
        For i As Integer = 0 To 29
            ' Only slots for which CustomTags.gky returns a non-Nothing value are blanked.
            If TagReader.MediaCatalog.CustomTags.gky(i) IsNot Nothing Then Me.SetTagValueByIndex(i, "")
        Next
        Me.SetTagValue(TagCode.ArtistPeople, "")
        Me.SetTagValue(TagCode.ComposerPeople, "")
        Me.SetTagValue(TagCode.GenreSplits, "")
        ' The file type from TagReader.ggd chooses which TagReader.MediaCatalog member receives
        ' the track; other types get no further call.
        Select Case TagReader.ggd(Me.Path)
            Case FileType.Mp3 : TagReader.MediaCatalog.ru.gmh(Me)
            Case FileType.Mp4 : TagReader.MediaCatalog.sg.gpo(Me)
            Case FileType.Ogg : TagReader.MediaCatalog.sj.gqn(Me)
            Case FileType.Wma : TagReader.MediaCatalog.rn.giz(Me)
            Case FileType.Flac : TagReader.MediaCatalog.rx.goq(Me)
            Case FileType.Wave : TagReader.MediaCatalog.sh.gpw(Me)
            Case FileType.Ape : TagReader.MediaCatalog.si.gqd(Me)
        End Select
    End Sub

    ''' <summary>
    ''' When tags are not locked and the artist names credited with the Artist role match the
    ''' previous ones in count, order and ordinal spelling, the previous full Artist text is put
    ''' back. When tags are not unsynced and the composer list is unchanged, or absent while
    ''' Composer equals the old list, the previous Composer text is put back.
    ''' </summary>
    Private Sub RestorePeopleTags(previous As MediaFile)
        If Not Me.IsTagLocked Then
            Dim albumArtists As List(Of String) = previous.GetArtistNamesByRole(ArtistRole.Artist)
            If albumArtists.Count > 0 Then
                If previous.HasTagValue(TagCode.Artist) Then
                    Dim artists As List(Of String) = Me.GetArtistNamesByRole(ArtistRole.Artist)
                    If artists.Count = albumArtists.Count Then
                        Dim allSame As Boolean = True
                        For i As Integer = artists.Count - 1 To 0 Step -1
                            If String.Compare(artists(i), albumArtists(i), StringComparison.Ordinal) <> 0 Then
                                allSame = False
                                Exit For
                            End If
                        Next
                        If allSame Then Me.SetTagValue(TagCode.Artist, previous.GetTagValue(TagCode.Artist))
                    End If
                End If
            End If
        End If
        If Not Me.IsTagUnsynced Then
            Dim composerPeople As String = previous.GetRawTag(TagCode.ComposerPeople)
            Dim oldComposerPeople As String = Me.GetRawTag(TagCode.ComposerPeople)
            If composerPeople.Length > 0 Then
                If String.Compare(oldComposerPeople, composerPeople, StringComparison.InvariantCulture) = 0 OrElse oldComposerPeople.Length = 0 AndAlso String.Compare(Me.GetRawTag(TagCode.Composer), composerPeople, StringComparison.InvariantCulture) = 0 Then Me.SetTagValue(TagCode.Composer, previous.GetRawTag(TagCode.Composer))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reloads this track's cue data. Tag-based sheets reuse the stored FileCueSheet text;
    ''' file-based sheets look for "&lt;name&gt;.cue" beside the file, then for any .cue in the
    ''' folder whose TrackFile matches. A found sheet is applied through ApplyToMediaItems;
    ''' otherwise cue data is cleared and True returned. With no cached sheet the result is False.
    ''' </summary>
    Private Function ReloadCueSheet() As Boolean
        Dim cue As String = Nothing
        Dim sheet As CueSheet = CueSheetCache.GetOrLoadCue(Me)
        If sheet IsNot Nothing Then
            Select Case sheet.SheetMode
                Case CueMode.CueSheetTag : cue = Me.GetTagValue(TagCode.FileCueSheet)
                Case CueMode.CueSheetFile
                    cue = Nothing
                    Dim file As CueSheet = CueSheetCache.ReadCueFile(TempFiles.ResolveFile(Me.Path.GetDirectory(), Me.Path.GetNameWithoutExtension() + ".cue"))
                    If file IsNot Nothing Then
                        cue = file.ToString
                    Else 'search the folder for cue sheet
                        Try
                            ' Folder listing errors are swallowed, so a failed search just leaves
                            ' cue as Nothing.
                            For Each cueFile As FilePath2 In FileServices.FileServices.FileSearch.yrh(Me.Path.GetDirectory(), "*.cue", FileServices.SearchOption.TopDirectoryOnly, False)
                                Dim candidate As CueSheet = CueSheetCache.ReadCueFile(cueFile)
                                If candidate IsNot Nothing AndAlso candidate.TrackFile = sheet.TrackFile Then
                                    cue = candidate.ToString
                                    Exit For
                                End If
                            Next
                        Catch
                        End Try
                    End If
                    ' The found text, or Nothing which blanks the tag and clears HasCueSheet, is
                    ' stored back on the track.
                    Me.SetTagValue(TagCode.FileCueSheet, cue)
            End Select

            If Not String.IsNullOrEmpty(cue) Then
                sheet.ApplyToMediaItems(Me)
            Else
                CueSheetCache.ClearCueSheet(Me)
                Return True
            End If
        End If
        Return False
    End Function

#End Region

#Region "Category"

    Public Function HasAudioCategory() As Boolean
        ' Any non-zero Category byte counts, including categories not tested by the functions
        ' below.
        Return CByte(Me.Category) <> 0
    End Function

    Public Function IsMusic() As Boolean
        Return Me.Category = MediaKind.Music
    End Function

    Public Function IsRadio() As Boolean
        Return Me.Category = MediaKind.Radio
    End Function

    Public Function IsInbox() As Boolean
        Return Me.Category = MediaKind.Inbox
    End Function

    Public Function IsAudioBook() As Boolean
        Return Me.Category = MediaKind.AudioBook
    End Function

    Public Function IsVideo() As Boolean
        Return Me.Category = MediaKind.Video
    End Function

    Public Function IsNotPodcastOrRadio() As Boolean
        Return Not (Me.Category = MediaKind.Podcast OrElse Me.Category = MediaKind.Radio)
    End Function

    ''' <summary>
    ''' Music, Inbox and AudioBook are the categories counted as library items.
    ''' </summary>
    Public Function IsLibraryItem() As Boolean
        Return (Me.Category = MediaKind.Music OrElse Me.Category = MediaKind.Inbox OrElse Me.Category = MediaKind.AudioBook)
    End Function

    Public Function IsPodcast() As Boolean
        Return Me.Category = MediaKind.Podcast
    End Function

#End Region

#Region "File State"

    ''' <summary>
    ''' Pending counts as readable alongside Opened.
    ''' </summary>
    Public Function IsReadable() As Boolean
        Return Me.LoadState = LoadState.Opened OrElse Me.LoadState = LoadState.Pending
    End Function

    ''' <summary>
    ''' IsMissing and IsAccessible are exact complements over NotFound and NotAccessible; NotLoaded
    ''' counts as accessible.
    ''' </summary>
    Public Function IsMissing() As Boolean
        Return (Me.LoadState = LoadState.NotFound OrElse Me.LoadState = LoadState.NotAccessible)
    End Function

    Public Function IsAccessible() As Boolean
        Return (Me.LoadState <> LoadState.NotFound AndAlso Me.LoadState <> LoadState.NotAccessible)
    End Function

    ''' <summary>
    ''' Integer.MinValue marks an unassigned id.
    ''' </summary>
    Public Function IsUnsetId() As Boolean
        Return Me.InstanceId = Integer.MinValue
    End Function

    ''' <summary>
    ''' Duration -1 is the stream marker that Load sets for web radio.
    ''' </summary>
    Public Function IsStream() As Boolean
        Return Me.Duration.Milliseconds = -1
    End Function

    Public Function IsCueBacked() As Boolean
        Return ((Me._flags And TrackFlags.HasCueSheet) = TrackFlags.HasCueSheet)
    End Function

    ''' <summary>
    ''' Only cue-backed tracks can be out of date; they are when CueSheetCache.HasEmbeddedCue
    ''' reports False.
    ''' </summary>
    Public Function IsCueOutOfDate() As Boolean
        If (Me._flags And TrackFlags.HasCueSheet) = 0 Then Return False
        Return Not CueSheetCache.HasEmbeddedCue(Me)
    End Function

    Public Function HasPlaybackRange() As Boolean
        ' True for non-cue tracks that carry a non-empty FileTempId together with a start or end
        ' offset.
        If Me.FindTagIndex(TagCode.FileTempId) <> -1 AndAlso (Me.FindTagIndex(TagCode.PlaybackStartTime) <> -1 OrElse Me.FindTagIndex(TagCode.PlaybackEndTime) <> -1) Then Return Not Me.IsCueBacked
        Return False
    End Function

#End Region

#Region "Metadata Values"

    Private Function GetArtistName() As String
        Return ArtistPool(Me._artistId)
    End Function

    ''' <summary>
    ''' Fallback chain: tagged album artist, the substitute text AlbumGroupingSettings.aime for
    ''' compilations when aimd is set, the track artist, then the raw composer.
    ''' </summary>
    Private Function GetAlbumArtistName() As String
        If Me._albumArtistId <> 0 Then Return ArtistPool(Me._albumArtistId)
        If AlbumGroupingSettings.aimd AndAlso (Me._flags And TrackFlags.Compilation) = TrackFlags.Compilation Then Return AlbumGroupingSettings.aime
        If Me._artistId <> 0 Then Return ArtistPool(Me._artistId)
        Return Me.GetRawTag(TagCode.Composer)
    End Function

    Private Function GetAlbumName() As String
        Return AlbumPool(Me._albumId)
    End Function

    Private Function GetYearText() As String
        Return YearPool(Me._yearId)
    End Function

    ''' <summary>
    ''' Uses the pool's sort name, which is yyyyMMdd for values that parsed as dates, so
    ''' "1969-09-26" parsed as a date still yields "1969"; values shorter than four characters are
    ''' returned whole.
    ''' </summary>
    Public Function GetYearOnly() As String
        If Me._yearId = 0 Then Return ""
        Dim y As String = YearPool.GetSortName(Me._yearId)
        Return If(y.Length < 4, y, y.Substring(0, 4))
    End Function

    Private Function GetGenreName() As String
        Return GenrePool(Me._genreId)
    End Function

    Public Function GetDiscNumber() As Integer
        ' Non-negative DiscNo is returned directly; -1 reparses the stored text, so "07" gives 7
        ' while "1/2" gives -1.
        If Me.DiscNo >= 0 Then Return CInt(Me.DiscNo)
        Dim i As Integer
        If Not Integer.TryParse(Me.GetTagValue(TagCode.DiscNo), i) Then
            Return -1
        Else
            Return i
        End If
    End Function

    Public Function GetTrackNumber() As Integer
        ' Same rule as GetDiscNumber, applied to TrackNo.
        If Me.TrackNo >= 0 Then Return CInt(Me.TrackNo)
        Dim i As Integer
        If Not Integer.TryParse(Me.GetTagValue(TagCode.TrackNo), i) Then
            Return -1
        Else
            Return i
        End If
    End Function

#End Region

#Region "Compilation"

    Public Function IsInLibrary() As Boolean
        Return DeviceRegistry.IsFile(Me.Path)
    End Function

    Public Function CanEditArtwork() As Boolean
        Return Me.GetFileIdentity()._refreshAfterSync AndAlso Not DeviceRegistry.IsFile(Me.Path)
    End Function

    Public Function IsCompilation() As Boolean
        Return (Me._flags And TrackFlags.Compilation) = TrackFlags.Compilation
    End Function

    Public Sub SetCompilation(ByVal flag As Boolean)
        If flag Then
            Me._flags = Me._flags Or TrackFlags.Compilation
        Else
            Me._flags = Me._flags And (Not TrackFlags.Compilation)
        End If
    End Sub

#End Region

#Region "Lyrics"

    Public Function IsDuplicate() As Boolean
        Return (Me._flags And TrackFlags.Duplicate) = TrackFlags.Duplicate
    End Function

    Public Sub SetDuplicate(ByVal flag As Boolean)
        If flag Then
            Me._flags = Me._flags Or TrackFlags.Duplicate
        Else
            Me._flags = Me._flags And (Not TrackFlags.Duplicate)
        End If
    End Sub

    Public Function HasLyricsN() As Boolean
        Return (Me._flags And TrackFlags.NoLyrics) = TrackFlags.NoLyrics
    End Function

    Public Sub SetLyricsN(ByVal flag As Boolean)
        If flag Then
            Me._flags = Me._flags Or TrackFlags.NoLyrics
        Else
            Me._flags = Me._flags And (Not TrackFlags.NoLyrics)
        End If
    End Sub

    Public Function HasAnyLyrics() As Boolean
        ' True when either lyric bit is set, regardless of the NoLyrics bit.
        Return (Me._flags And (TrackFlags.HasLyrics Or TrackFlags.HasSynchedLyrics)) <> 0
    End Function

    Public Function HasLyricsY() As Boolean
        Return (Me._flags And TrackFlags.HasLyrics) = TrackFlags.HasLyrics
    End Function

    Public Function HasSynchedLyrics() As Boolean
        Return (Me._flags And TrackFlags.HasSynchedLyrics) = TrackFlags.HasSynchedLyrics
    End Function

    ''' <summary>
    ''' Blanks lyric text entries in place and clears LyricsAssigned; the HasLyrics and
    ''' HasSynchedLyrics bits are left for RefreshLyricsFlags.
    ''' </summary>
    Public Sub ClearLyrics()
        If Me._tags IsNot Nothing Then
            For i As Integer = 0 To Me._tags.Length - 1
                If Me._tags(i).adif = TagCode.Lyrics OrElse Me._tags(i).adif = TagCode.SynchronisedLyrics Then Me._tags(i).adig = ""
            Next
        End If
        Me._flags = Me._flags And (Not TrackFlags.LyricsAssigned)
    End Sub

#End Region

#Region "General"

    ''' <summary>
    ''' Fixed fields are tested by id or length; DiscNo and TrackNo count when non-zero, so -1 with
    ''' stored text counts as present. Other codes need a non-empty _tags entry.
    ''' </summary>
    Public Function HasTagValue(ByVal name As TagCode) As Boolean
        Select Case name
            Case TagCode.Title : Return Me._title.Length > 0
            Case TagCode.Artist : Return Me._artistId <> 0
            Case TagCode.AlbumArtist : Return Me._albumArtistId <> 0
            Case TagCode.Album : Return Me._albumId <> 0
            Case TagCode.Year : Return Me._yearId <> 0
            Case TagCode.Genre : Return Me._genreId <> 0
            Case TagCode.DiscNo : Return Me.DiscNo <> 0
            Case TagCode.TrackNo : Return Me.TrackNo <> 0
            Case Else : Return (Me.FindTagIndex(name) <> -1)
        End Select
    End Function

    Public Function HasAlbum() As Boolean
        Return Me._albumId <> 0
    End Function

    Public Function IsTagLocked() As Boolean
        Return (Me._flags And TrackFlags.TagLocked) = TrackFlags.TagLocked
    End Function

    Public Sub SetTagLocked(ByVal flag As Boolean)
        If flag Then
            Me._flags = Me._flags Or TrackFlags.TagLocked
        Else
            Me._flags = Me._flags And (Not TrackFlags.TagLocked)
        End If
    End Sub

    Public Function IsTagUnsynced() As Boolean
        Return (Me._flags And TrackFlags.TagUnsynced) = TrackFlags.TagUnsynced
    End Function

    Public Sub SetTagUnsynced(ByVal flag As Boolean)
        If flag Then
            Me._flags = Me._flags Or TrackFlags.TagUnsynced
        Else
            Me._flags = Me._flags And (Not TrackFlags.TagUnsynced)
        End If
    End Sub

    Public Function HasAlbumArtist() As Boolean
        Return Me._albumArtistId <> 0
    End Function

    ''' <summary>
    ''' Returns True while the Unticked bit is clear, so tracks count as ticked by default.
    ''' </summary>
    Public Function IsTickedOff() As Boolean
        Return (Me._flags And TrackFlags.Unticked) = 0
    End Function

    ''' <summary>
    ''' Inverse polarity: passing False sets the Unticked bit.
    ''' </summary>
    Public Sub SetTickedOff(ByVal flag As Boolean)
        If Not flag Then
            Me._flags = Me._flags Or TrackFlags.Unticked
        Else
            Me._flags = Me._flags And (Not TrackFlags.Unticked)
        End If
    End Sub

    Public Function IsMovement() As Boolean
        Return (Me._flags And TrackFlags.ShowMovement) = TrackFlags.ShowMovement
    End Function

    Public Sub SetMovement(ByVal flag As Boolean)
        If flag Then
            Me._flags = Me._flags Or TrackFlags.ShowMovement
        Else
            Me._flags = Me._flags And (Not TrackFlags.ShowMovement)
        End If
    End Sub

    Public Function HasLyricsFlag() As Boolean
        Return (Me._flags And TrackFlags.LyricsAssigned) = TrackFlags.LyricsAssigned
    End Function

    ''' <summary>
    ''' A SynchronisedLyrics tag counts as synched; a Lyrics tag counts as synched when
    ''' LrcParser.IsLrc recognises it and as plain text otherwise.
    ''' </summary>
    Public Sub RefreshLyricsFlags()
        Dim text As Boolean = False, sync As Boolean = Me.HasTagValue(TagCode.SynchronisedLyrics)
        If Me.HasTagValue(TagCode.Lyrics) Then
            If LrcParser.IsLrc(Me.GetTagValue(TagCode.Lyrics)) Then sync = True Else text = True
        End If
        Me.RefreshLyricsFlags(text, sync)
    End Sub

    Public Sub RefreshLyricsFlags(ByVal text As Boolean, ByVal sync As Boolean)
        If text Then
            Me._flags = Me._flags Or TrackFlags.HasLyrics
        Else
            Me._flags = Me._flags And (Not TrackFlags.HasLyrics)
        End If
        If sync Then
            Me._flags = Me._flags Or TrackFlags.HasSynchedLyrics
        Else
            Me._flags = Me._flags And (Not TrackFlags.HasSynchedLyrics)
        End If
    End Sub

    Public Function GetLyrics() As String
        Return Me.GetRawTag(TagCode.Lyrics)
    End Function

    Public Sub SetLyrics(ByVal value As String)
        ' Writes only while LyricsAssigned is clear, so values set through SetTagValue or
        ' ApplyFrom are not replaced.
        If (Me._flags And TrackFlags.LyricsAssigned) = 0 Then Me.SetRawTag(TagCode.Lyrics, value)
    End Sub

    ''' <summary>
    ''' Forward search returning the first matching entry; an empty match yields False without
    ''' looking further, whereas GetRawTag searches backwards and returns the last match.
    ''' </summary>
    Private Function TryGetRawTag(ByVal name As TagCode, ByRef value As String) As Boolean
        If Me._tags IsNot Nothing Then
            For i As Integer = 0 To Me._tags.Length - 1
                If Me._tags(i).adif = name Then
                    value = Me._tags(i).adig
                    Return value.Length > 0
                End If
            Next
        End If
        Return False
    End Function

    Public Function GetRawTag(ByVal name As TagCode) As String
        If Me._tags IsNot Nothing Then
            For i As Integer = Me._tags.Length - 1 To 0 Step -1
                If Me._tags(i).adif = name Then
                    Return Me._tags(i).adig
                End If
            Next
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Joins people or genre lists with "; ". With parse False the stored NUL-separated text is
    ''' returned unchanged; without the list tag, Artist, Composer and Genre fall back to their
    ''' plain values.
    ''' </summary>
    Public Function GetJoinedPeople(ByVal name As TagCode, ByVal parse As Boolean) As String
        Select Case name
            Case TagCode.Artist
                Dim people As String = Nothing
                If Not Me.TryGetRawTag(TagCode.ArtistPeople, people) Then
                    Return Me.GetArtistName
                Else
                    If Not parse Then
                        Return people
                    End If
                    ' Control characters 1, 2 and 4 are stripped from the names before joining.
                    If people.IndexOf(ChrW(1)) <> -1 Then
                        people = people.Replace(ChrW(1), "")
                    End If
                    If people.IndexOf(ChrW(2)) <> -1 Then
                        people = people.Replace(ChrW(2), "")
                    End If
                    If people.IndexOf(ChrW(4)) <> -1 Then
                        people = people.Replace(ChrW(4), "")
                    End If
                    ' A trailing NUL is dropped first so no dangling separator appears: "A", NUL,
                    ' "B", NUL becomes "A; B".
                    If Not people.EndsWith(vbNullChar) Then
                        Return people.Replace(vbNullChar, "; ")
                    Else
                        Return people.Substring(0, people.Length - 1).Replace(vbNullChar, "; ")
                    End If
                End If
            Case TagCode.Composer
                Dim people As String = Nothing
                If Not Me.TryGetRawTag(TagCode.ComposerPeople, people) Then
                    Return Me.GetTagValue(TagCode.Composer)
                Else
                    Return If(parse, people.Replace(vbNullChar, "; "), people)
                End If
            Case TagCode.Genre
                Dim splits As String = Nothing
                If Not Me.TryGetRawTag(TagCode.GenreSplits, splits) Then Return Me.GetGenreName Else Return If(parse, splits.Replace(vbNullChar, "; "), splits)
            Case Else : Return Me.GetTagValue(name)
        End Select
    End Function

    Public Function GetTagEntries() As List(Of TagValue2)
        ' The capacity leaves eight slots beyond the stored tags for the entries built from
        ' fields.
        Return Me.GetTagEntries(New List(Of TagValue2)(If(Me._tags Is Nothing, 8, 8 + Me._tags.Length)))
    End Function

    ''' <summary>
    ''' Full tag list in expanded form: non-empty _tags entries, then disc, track, compilation and
    ''' movement, then title and pooled fields; the passed list is cleared first.
    ''' </summary>
    Public Function GetTagEntries(entries As List(Of TagValue2)) As List(Of TagValue2)
        Me.FillTagEntries(entries)
        If Me._title.Length > 0 Then entries.Add(New TagValue2(TagCode.Title, Me._title))
        If Me._artistId <> 0 Then entries.Add(New TagValue2(TagCode.Artist, Me.GetArtistName))
        If Me._albumArtistId <> 0 Then entries.Add(New TagValue2(TagCode.AlbumArtist, ArtistPool(Me._albumArtistId)))
        If Me._albumId <> 0 Then entries.Add(New TagValue2(TagCode.Album, Me.GetAlbumName))
        If Me._yearId <> 0 Then entries.Add(New TagValue2(TagCode.Year, Me.GetYearText))
        If Me._genreId <> 0 Then entries.Add(New TagValue2(TagCode.Genre, Me.GetGenreName))
        Return entries
    End Function

    ''' <summary>
    ''' Same base list as GetTagEntries, but instead of the pooled fields it appends the legacy
    ''' markers ApplyRawTags decodes: HasLyrics "Y", "us", "s" or "N", FileDuplicateFlag "1", and
    ''' FileTickedFlag "0" for unticked tracks.
    ''' </summary>
    Public Function ToLegacyTagEntries(entries As List(Of TagValue2)) As List(Of TagValue2)
        Me.FillTagEntries(entries)
        If Me.HasLyricsY Then
            If Not Me.HasSynchedLyrics Then
                entries.Add(New TagValue2(TagCode.HasLyrics, "Y"))
            Else
                entries.Add(New TagValue2(TagCode.HasLyrics, "us"))
            End If
        Else
            If Me.HasSynchedLyrics Then
                entries.Add(New TagValue2(TagCode.HasLyrics, "s"))
            ElseIf Me.HasLyricsN Then
                entries.Add(New TagValue2(TagCode.HasLyrics, "N"))
            End If
        End If
        If Me.IsDuplicate Then entries.Add(New TagValue2(TagCode.FileDuplicateFlag, "1"))
        If Not Me.IsTickedOff() Then entries.Add(New TagValue2(TagCode.FileTickedFlag, "0"))
        Return entries
    End Function

    ''' <summary>
    ''' Blank placeholder entries are skipped, and disc and track are written only when positive; a
    ''' -1 value is already represented by its stored text entry.
    ''' </summary>
    Private Sub FillTagEntries(entries As List(Of TagValue2))
        entries.Clear()
        If Me._tags IsNot Nothing Then
            For i As Integer = 0 To Me._tags.Length - 1
                Dim entry As TagValue2 = Me._tags(i)
                If Not String.IsNullOrEmpty(entry.adig) Then entries.Add(entry)
            Next
        End If
        If Me.DiscNo > 0 Then entries.Add(New TagValue2(TagCode.DiscNo, Me.DiscNo.ToString))
        If Me.TrackNo > 0 Then entries.Add(New TagValue2(TagCode.TrackNo, Me.TrackNo.ToString))
        If Me.IsCompilation Then entries.Add(New TagValue2(TagCode.CompilationFlag, "1"))
        If Me.IsMovement Then entries.Add(New TagValue2(TagCode.ShowMovement, "1"))
    End Sub

    Public Function GetCoreTagEntries() As TagValue2()
        ' Fixed three-entry set using the resolved album artist, so compilations and artist-only
        ' tracks still get a value.
        Return New TagValue2() {
            New TagValue2(TagCode.AlbumArtist, Me.GetAlbumArtistName), New TagValue2(TagCode.Album, Me.GetAlbumName), New TagValue2(TagCode.Title, Me._title)
        }
    End Function

    Public Function GetStringCount(id As TagCode) As Integer
        SyncLock SplitBuffer
            ' Returns the last index plus one, i.e. the number of values, 0 when there are none.
            Return Me.SplitValues(id, SplitBuffer) + 1
        End SyncLock
    End Function

    ''' <summary>
    ''' The used slots are copied out of the shared buffer and cleared before the lock is released.
    ''' </summary>
    Public Function SplitValues(id As TagCode) As String()
        SyncLock SplitBuffer
            Dim lastIndex As Integer = Me.SplitValues(id, SplitBuffer)
            Dim arr(lastIndex) As String
            Array.Copy(SplitBuffer, arr, lastIndex + 1)
            Array.Clear(SplitBuffer, 0, lastIndex + 1)
            Return arr
        End SyncLock
    End Function

    ''' <param name="value">empty array of 100 string elements, filled up with values</param>
    ''' <returns>index of the last value in the array (-1 if none)</returns>
    Public Function SplitValues(ByVal name As TagCode, ByVal value() As String) As Integer
        ' Splits a multi-value field into value and returns the last used index. People and genre
        ' fields prefer their NUL-separated list tags and fall back to splitting the plain text on
        ' ";".
        Select Case name
            Case TagCode.Artist, TagCode.ArtistPeople
                Dim people As String = Nothing
                If Me.TryGetRawTag(TagCode.ArtistPeople, people) Then Return TextUtilities.SplitInto(people, ChrW(0), value)
                Return TextUtilities.SplitInto(Me.GetArtistName, ";"c, value)
            Case TagCode.Composer, TagCode.ComposerPeople
                Dim people As String = Nothing
                If Me.TryGetRawTag(TagCode.ComposerPeople, people) Then Return TextUtilities.SplitInto(people, ChrW(0), value)
                Return TextUtilities.SplitInto(Me.GetRawTag(TagCode.Composer), ";"c, value)
            Case TagCode.Genre, TagCode.GenreCategory, TagCode.GenreSplits
                Dim splits As String = Nothing
                Dim c As Integer
                If Me.TryGetRawTag(TagCode.GenreSplits, splits) Then
                    c = TextUtilities.SplitInto(splits, ChrW(0), value)
                Else
                    c = TextUtilities.SplitInto(Me.GetGenreName, ";"c, value)
                End If
                ' GenreCategory replaces genres in place with their categories from ckn.ajvr,
                ' dropping genres without one; a category is skipped when it matches one of the
                ' first i slots, which by then hold the categories written so far and any genres
                ' not yet overwritten.
                If name = TagCode.GenreCategory Then
                    Dim cc As Integer = c
                    c = -1
                    For i As Integer = 0 To cc
                        Dim category As String = Nothing
                        If ckn.ajvr.TryGetValue(value(i), category) Then
                            For j As Integer = 0 To i - 1
                                If String.Compare(value(j), category, StringComparison.OrdinalIgnoreCase) = 0 Then GoTo SkipAdd
                            Next
                            c += 1
                            value(c) = category
                        End If
SkipAdd:
                    Next
                End If
                Return c
            ' Keywords come from the last Keywords entry, split on ", " or "; " and truncated to
            ' the buffer length.
            Case TagCode.Keywords
                If Me._tags IsNot Nothing Then
                    For i As Integer = Me._tags.Length - 1 To 0 Step -1
                        If Me._tags(i).adif = TagCode.Keywords Then
                            Dim items() As String = Me._tags(i).adig.Split(New String() {", ", "; "}, StringSplitOptions.None)
                            Dim num As Integer = If(items.Length > value.Length, value.Length, items.Length)
                            Array.Copy(items, value, num)
                            Return (num - 1)
                        End If
                    Next
                End If
                Return -1
            Case Else : Return TextUtilities.SplitInto(Me.GetTagValue(name), ";"c, value)
        End Select
    End Function

    Public Function SplitNames(id As TagCode, includeRoles As Boolean) As String()
        SyncLock SplitBuffer
            Dim num As Integer = Me.SplitNames(id, SplitBuffer, includeRoles)
            Dim arr(num) As String
            Array.Copy(SplitBuffer, arr, num + 1)
            Array.Clear(SplitBuffer, 0, num + 1)
            Return arr
        End SyncLock
    End Function

    ''' <summary>
    ''' Reduces split people entries to names. Entries starting with a printable character pass
    ''' unchanged; others lose their first control character, and entries starting with character 2
    ''' are dropped when TextUtilities.FindTrailingParenthesis returns above 1 and includeRoles is
    ''' False, or cut at that position when it is True.
    ''' </summary>
    Public Function SplitNames(ByVal name As TagCode, ByVal value() As String, ByVal includeRoles As Boolean) As Integer
        Dim c As Integer = Me.SplitValues(name, value)
        Dim i As Integer = -1
        For idx As Integer = 0 To c
            Dim entry As String = value(idx)
            If entry.Chars(0) >= " "c Then
                i += 1
                ' Compacts in place: i never passes idx, so no unread slot is overwritten.
                value(i) = entry
            Else
                If entry.Chars(0) = ChrW(2) Then
                    Dim l As Integer = TextUtilities.FindTrailingParenthesis(entry)
                    If l > 1 Then
                        If Not includeRoles Then Continue For
                        entry = entry.Substring(0, l).TrimEnd()
                    End If
                End If
                i += 1
                value(i) = entry.Substring(1)
            End If
        Next
        Return i
    End Function

    Public Function SplitValues(ByVal name As TagCode, ByVal namesOnly As Boolean, ByVal value() As String) As Integer
        Return If(Not namesOnly, Me.SplitValues(name, value), Me.SplitNames(name, value, True))
    End Function

    ''' <summary>
    ''' Joins the artist credits whose parsed Prefix equals role, in stored order, with "; ".
    ''' </summary>
    Private Function JoinArtistsByRole(ByVal role As ArtistRole) As String
        SyncLock SplitBuffer
            Dim c As Integer = Me.SplitValues(TagCode.Artist, SplitBuffer)
            Dim result As String = ""
            For e As Integer = 0 To c
                Dim credit As TaggedString = TaggedString.Parse(SplitBuffer(e))
                If credit.Prefix = role Then
                    If result.Length > 0 Then result = result + "; "
                    result = result + credit.Value
                End If
            Next
            Array.Clear(SplitBuffer, 0, c + 1)
            Return result
        End SyncLock
    End Function

    ''' <summary>
    ''' First ArtistPeople name that does not begin with a control character, else
    ''' TextUtilities.TakeFirstPart of the artist text; no artist gives "".
    ''' </summary>
    Public Function GetPrimaryArtist() As String
        If Me._artistId = 0 Then Return ""
        Dim artistPeople As String = Nothing
        If Me.TryGetRawTag(TagCode.ArtistPeople, artistPeople) Then
            For Each person As String In artistPeople.Split(NullSeparator, StringSplitOptions.RemoveEmptyEntries)
                If person.Chars(0) >= " "c Then Return person
            Next
        End If
        Return TextUtilities.TakeFirstPart(Me.GetArtistName)
    End Function

    Public Function GetPrimaryArtistKey() As String
        Return TextUtilities.StripFeaturing(Me.GetPrimaryArtist)
    End Function

    Public Function GetArtistNameList() As String()
        SyncLock SplitBuffer
            ' Names come without their control markers; each is passed through StripFeaturing, and
            ' TextUtilities.AddIfMissing filters repeats.
            Dim c As Integer = Me.SplitNames(CType(33, TagCode), SplitBuffer, False)
            Dim names As New List(Of String)(c + 1)
            If c = -1 Then
                TextUtilities.AddIfMissing(names, TextUtilities.StripFeaturing(Me.GetArtistName))
            Else
                For i As Integer = 0 To c
                    TextUtilities.AddIfMissing(names, TextUtilities.StripFeaturing(SplitBuffer(i)))
                Next
            End If
            Array.Clear(SplitBuffer, 0, c + 1)
            Return names.ToArray()
        End SyncLock
    End Function

    ''' <summary>
    ''' Labels a name with its credit role, e.g. "Name (Guest Artist)"; the album artist and
    ''' uncredited names are returned unchanged, and a Performer credit written as "Name (...)" is
    ''' returned whole.
    ''' </summary>
    Public Function GetArtistDisplayName(artist As String) As String
        If String.Compare(artist, Me.GetAlbumArtistName, StringComparison.OrdinalIgnoreCase) = 0 Then Return artist
        Dim credits() As TaggedString = Me.GetArtistCredits(TagCode.Artist)
        For i As Integer = 0 To credits.Length - 1
            If String.Compare(credits(i).Value, artist, StringComparison.OrdinalIgnoreCase) = 0 Then
                Dim role As String = artist + " ("
                Select Case credits(i).Prefix
                    Case ArtistRole.Guest : role += Localiser.GetText("aSplit.msg.GuAr", "Guest Artist")
                    Case ArtistRole.Performer : role += Localiser.GetText("aSplit.msg.Performer", "Performer")
                    Case ArtistRole.Remixer : role += Localiser.GetText("aSplit.msg.Remixer", "Remixer")
                    Case Else : role += Localiser.GetText("aSplit.msg.Artist", "Artist")
                End Select
                Return role + ")"
            End If
            If credits(i).Prefix = ArtistRole.Performer AndAlso credits(i).Value.StartsWith(artist + " (", StringComparison.OrdinalIgnoreCase) Then
                Return credits(i).Value
            End If
        Next
        Return artist
    End Function

    Public Function GetArtistNamesByRole(role As ArtistRole) As List(Of String)
        SyncLock SplitBuffer
            Dim c As Integer = Me.SplitValues(TagCode.Artist, SplitBuffer)
            Dim r As New List(Of String)
            For i As Integer = 0 To c
                Dim credit As TaggedString = TaggedString.Parse(SplitBuffer(i))
                If credit.Prefix = role Then r.Add(credit.Value)
            Next
            Array.Clear(SplitBuffer, 0, c + 1)
            Return r
        End SyncLock
    End Function

    Public Function GetArtistCredits(ByVal name As TagCode) As TaggedString()
        SyncLock SplitBuffer
            Dim c As Integer = Me.SplitValues(name, SplitBuffer)
            Dim p(c) As TaggedString
            For i As Integer = 0 To c
                p(i) = TaggedString.Parse(SplitBuffer(i))
            Next
            Array.Clear(SplitBuffer, 0, c + 1)
            Return p
        End SyncLock
    End Function

    ''' <summary>
    ''' Default layout without templates: title, artist and album with year, then the status or
    ''' format line and the path.
    ''' </summary>
    Public Function GetDisplayLines() As String()
        Return Me.BuildDisplayLines(Nothing, Nothing, FormatMode.Display, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Slots after the last non-empty node list are dropped, so trailing empty template lines
    ''' produce no entries.
    ''' </summary>
    Public Function GetDisplayLines(ByVal prefixes() As String, ByVal nodes()() As TagValue, ByVal splitPeople() As Boolean, ByVal modes() As FormatMode) As String()
        Dim i As Integer
        Dim maxIdx As Integer = -1
        For i = nodes.Length - 1 To 0 Step -1
            If nodes(i).Length > 0 Then
                maxIdx = i
                Exit For
            End If
        Next
        Dim s(maxIdx) As String
        Dim t(maxIdx) As NamingTemplate
        For i = 0 To maxIdx
            s(i) = prefixes(i)
            Dim template As New NamingTemplate(nodes(i))
            t(i) = template
        Next
        Return Me.BuildDisplayLines(s, t, FormatMode.Plain, splitPeople, modes)
    End Function

    ''' <summary>
    ''' Result layout: one slot per template (or slots 0-2 in the default layout, slot 3 left
    ''' Nothing), then a format or status line at Length - 2 and the path or stream text at Length -
    ''' 1.
    ''' </summary>
    Private Function BuildDisplayLines(ByVal prefixes() As String, ByVal templates() As NamingTemplate, ByVal mode As FormatMode, ByVal splitPeople() As Boolean, ByVal modes() As FormatMode) As String()
        Dim cc() As String
        If templates Is Nothing Then
            ReDim cc(5)
            cc(0) = Me._title
            cc(1) = Me.GetTagValue(TagCode.Artist)
            If Me.IsStream Then
                cc(2) = Me.GetTagValue(TagCode.Album)
                ' A stream without title, artist and album shows its address in the title slot.
                If Not (Me.HasTagValue(TagCode.Title) OrElse Me.HasTagValue(TagCode.Artist) OrElse Me.HasAlbum) Then cc(0) = Me.Path.ToString
            Else
                If cc(0).Length = 0 Then cc(0) = Me.GetFallbackTitle
                If cc(1).Length = 0 Then cc(1) = Localiser.GetText("Main.msg.UnAr", "Unknown Artist")
                cc(2) = Me.GetTagValue(TagCode.AlbumAndYear)
            End If
        Else
            ' Two extra slots hold the status line and path.
            ReDim cc(templates.Length + 1)
            Dim titleIndex As Integer = -1
            Dim i, adx As Integer
            Dim allEmpty As Boolean = True
            For i = 0 To templates.Length - 1
                Dim template As NamingTemplate = templates(i)
                Dim nodes() As TagValue = template.Nodes
                If modes IsNot Nothing Then mode = modes(i)
                ' adx becomes the index of the first node without Extras; the special handling
                ' below applies only when that is the last node and its Value is empty.
                For adx = 0 To nodes.Length - 1
                    If nodes(adx).Extras Is Nothing Then Exit For
                Next
                If adx = nodes.Length - 1 AndAlso String.IsNullOrEmpty(nodes(adx).Value) Then
                    Dim tag As TagCode = nodes(adx).Tag
                    Dim splitThis As Boolean = splitPeople IsNot Nothing AndAlso splitPeople(i)
                    Select Case tag
                        ' Composer and Genre keep the formatted text up to and including its last
                        ' character-1 marker (text without a leading marker is dropped) and append
                        ' the split values joined with "; "; Genre gets this even when splitPeople
                        ' is off.
                        Case TagCode.Composer, TagCode.Genre
                            Dim str As String = template.Format(Me, mode)
                            If splitThis OrElse tag = TagCode.Genre Then
                                If Not str.StartsWith(ChrW(1)) Then
                                    str = ""
                                Else
                                    str = str.Substring(0, str.LastIndexOf(ChrW(1)) + 1)
                                End If
                                SyncLock SplitBuffer
                                    Dim count As Integer = Me.SplitValues(tag, SplitBuffer)
                                    If count >= 0 Then
                                        str += SplitBuffer(0)
                                        For idx As Integer = 1 To count
                                            str = str + "; " + SplitBuffer(idx)
                                        Next
                                    End If
                                    Array.Clear(SplitBuffer, 0, count + 1)
                                End SyncLock
                            End If
                            cc(i) = str
                        ' The title slot is remembered so an empty stream display can show the
                        ' address there, and an empty title uses the fallback title.
                        Case TagCode.Title
                            titleIndex = i
                            If Me._title.Length = 0 Then
                                cc(i) = Me.GetFallbackTitle
                            Else
                                cc(i) = template.Format(Me, mode)
                            End If
                        Case Else
                            cc(i) = template.Format(Me, mode)
                    End Select
                    ' When the text starts with character 1, each later "; "-separated piece is
                    ' prefixed with the control-character parts collected from earlier pieces;
                    ' roles keeps growing across pieces.
                    If splitThis Then
                        Dim text As String = cc(i)
                        If text.StartsWith(ChrW(1)) Then
                            SyncLock SplitBuffer
                                Dim num As Integer = TextUtilities.SplitInto(text, ";"c, SplitBuffer)
                                If num > 0 Then
                                    Dim roles As New System.Text.StringBuilder(256)
                                    Dim joined As New System.Text.StringBuilder(SplitBuffer(0), 512)
                                    For idx As Integer = 1 To num
                                        Dim parts() As String = SplitBuffer(idx - 1).Split(ChrW(1))
                                        If parts.Length > 1 Then
                                            For Each part As String In parts
                                                If part.Length > 0 AndAlso part.Chars(0) < " "c Then roles.Append(part)
                                                roles.Append(ChrW(1))
                                            Next
                                        End If
                                        joined.Append("; ")
                                        joined.Append(roles)
                                        joined.Append(SplitBuffer(idx))
                                    Next
                                    cc(i) = joined.ToString
                                End If
                            End SyncLock
                        End If
                    End If
                Else
                    cc(i) = template.Format(Me, mode)
                End If
                If Not String.IsNullOrEmpty(cc(i)) Then allEmpty = False
                ' Prefixes containing "{" are parsed as templates with default contrast, color and
                ' font appended, under the PrefixTemplate lock; the prefix and a space are then
                ' put before the line.
                Dim pre As String = prefixes(i)
                If Not String.IsNullOrEmpty(pre) Then
                    If pre.IndexOf("{"c) <> -1 Then
                        SyncLock PrefixTemplate
                            PrefixTemplate.Parse(pre + "{contrast:default}{color:default}{font:default}")
                            pre = PrefixTemplate.Format(Me, mode)
                        End SyncLock
                    End If
                    cc(i) = pre + " " + cc(i)
                End If
            Next
            ' Only when every template line came out empty does the stream's address replace the
            ' title.
            If Me.IsStream Then
                If allEmpty AndAlso titleIndex <> -1 Then cc(titleIndex) = Me.Path.ToString
            End If
        End If
        Dim dx As Integer = cc.Length - 2
        Dim ix As Integer = cc.Length - 1
        ' Second-last line: streams show bitrate and format plus "Radio Stream" (only "Radio
        ' Stream" when the bitrate text is Lossless, unknown or "0k") with an empty last line;
        ' podcast episodes on web paths show type and duration; other zero-duration web paths show
        ' "Web Stream"; files show the format summary and duration, or a not-found message.
        If Me.IsStream Then
            Dim brt As String = Me.Bitrate.ToString
            If brt = "Lossless" OrElse brt = Localiser.GetText("Main.msg.UnkBitrat", "Unknown Bitrate") OrElse brt = "0k" Then
                cc(dx) = Localiser.GetText("Main.msg.RaSt", "Radio Stream")
            Else ' it is a stream with a valid bitrate, show bitrate
                cc(dx) = (brt + If(Me.GetTagValue(TagCode.FileFormat).Length = 0, "", " " + Me.GetTagValue(TagCode.FileFormat))) + " " + Localiser.GetText("Main.msg.RaSt", "Radio Stream")
            End If
            cc(ix) = ""
        ElseIf TypeOf Me Is PlaylistEntry AndAlso Me.Path.GetPathKind() = FileKind2.Radio Then
            cc(dx) = Localiser.GetText("Main.msg.PoEp", "Podcast Episode")
            cc(dx) += ", " + Me.GetDurationValue.ToString()
            cc(ix) = Me.Path.ToString
        ElseIf Me.Path.GetPathKind() = FileKind2.Radio AndAlso Me.Duration.Milliseconds = 0 Then
            cc(dx) = Localiser.GetText("Main.msg.WeSt", "Web Stream")
            cc(ix) = Me.Path.ToString
        Else
            If Me.IsMissing Then
                cc(dx) = Localiser.GetText("Main.msg.Fnfael", "File not found at expected location")
            Else
                cc(dx) = Me.BuildFormatSummary
                If Me.GetDurationValue.Milliseconds > 0 Then
                    If cc(dx).Length > 0 Then cc(dx) += ", "
                    cc(dx) += Me.GetDurationValue.ToString
                End If
            End If
            cc(ix) = Me.Path.ToString
        End If
        Return cc
    End Function

    ''' <summary>
    ''' Example: a 24-bit 96000 Hz stereo .flac gives "FLAC 24 bit, 96 kHz, &lt;bitrate&gt;,
    ''' Stereo", the bitrate part depending on Bitrate.ToString and the VBR setting.
    ''' </summary>
    Public Function BuildFormatSummary() As String
        Dim s As New System.Text.StringBuilder(128)
        If Me.Duration.Milliseconds < 0 Then
            s.Append(Me.GetTagValue(TagCode.FileKind))
            s.Append(" "c)
        Else
            Dim ext As String = Me.Path.GetExtension()
            ' Extensions of two to four characters after the dot are shown in upper case, e.g.
            ' ".flac" as "FLAC".
            If ext.Length >= 3 AndAlso ext.Length <= 5 Then
                s.Append(ext.Substring(1).ToUpper)
                s.Append(" "c)
            End If
        End If

        ' 16-bit, 1-bit and unknown depths are not mentioned.
        If Me.GetBitDepth > 1 AndAlso Me.GetBitDepth <> 16 Then
            s.Append(String.Format(Localiser.GetText("Main.msg.bit", "{0} bit"), Me.GetBitDepth))
            s.Append(", ")
        End If
        ' Without a sample rate, the last appended character is removed instead of adding the
        ' rate.
        If Me.GetSampleRate = 0 Then
            If s.Length > 0 Then s.Length -= 1
        Else
            s.Append(Me.GetTagValue(TagCode.FileSampleRate))
        End If
        If Me.Bitrate.Kind <> 0 Then
            If s.Length > 0 Then s.Append(", ")
            ' With the replace-with-quality setting, "V2" stands alone; otherwise the bitrate is
            ' followed by " (V2)" when a quality is stored.
            If TagSettings.TagWriteSettings.ReplaceBitRateWithQuality AndAlso Me.GetVbrQuality >= 0 Then
                s.Append("V"c)
                s.Append(Me.GetVbrQuality.ToString())
            Else
                s.Append(Me.Bitrate.ToString())
                If Me.GetVbrQuality >= 0 Then
                    s.Append(" (V")
                    s.Append(Me.GetVbrQuality.ToString())
                    s.Append(")"c)
                End If
            End If
        End If
        If Me.GetChannelCount() <> 0 Then
            If s.Length > 0 Then s.Append(", ")
            s.Append(Me.GetTagValue(TagCode.FileChannels))
        End If
        Return s.ToString
    End Function

#End Region

#Region "Filtering"

    ''' <summary>
    ''' Terms are in groups: value holds the terms and offsets the last term index of each group.
    ''' Every term of a group must be found in a fixed field, a tag accepted by
    ''' TagCache.IsSearchable, or the path when Settings.NavigatorSettings.SearchUrl is on; a
    ''' failing term moves to the next group. With terms a, b, c and offsets {1, 2}: a and b found
    ''' returns True; a missing jumps to c, and c missing returns False.
    ''' </summary>
    Public Function MatchesFilter(ByVal value() As String, ByVal offsets() As Integer) As Boolean
        Dim i, filterIndex, o As Integer
        filterIndex = 0
        For i = 0 To value.Length - 1
            Dim s As String = value(i)
            ' Fixed fields are searched case-folded with TextUtilities.IndexOfFolded, the year
            ' with a case-insensitive ordinal IndexOf; pooled fields with id 0 are skipped.
            If TextUtilities.IndexOfFolded(Me._title, s, 0) = -1 AndAlso TextUtilities.IndexOfFolded(Me.GetArtistName, s, 0) = -1 AndAlso (Me._albumArtistId = 0 OrElse TextUtilities.IndexOfFolded(ArtistPool(Me._albumArtistId), s, 0) = -1) AndAlso (Me._albumId = 0 OrElse TextUtilities.IndexOfFolded(Me.GetAlbumName, s, 0) = -1) AndAlso (Me._yearId = 0 OrElse Me.GetYearText.IndexOf(s, StringComparison.OrdinalIgnoreCase) = -1) AndAlso (Me._genreId = 0 OrElse TextUtilities.IndexOfFolded(Me.GetGenreName, s, 0) = -1) Then
                If Me._tags IsNot Nothing Then
                    For o = Me._tags.Length - 1 To 0 Step -1
                        If TagCache.IsSearchable(CInt(Me._tags(o).adif)) AndAlso TextUtilities.IndexOfFolded(Me._tags(o).adig, s, 0) <> -1 Then GoTo cont
                    Next
                End If
                If Settings.NavigatorSettings.SearchUrl AndAlso Not Me.Path.IsEmpty() AndAlso TextUtilities.IndexOfFolded(Me.Path.GetRaw(), s, 0) <> -1 Then Continue For
                ' A failure in the last group means no group matched.
                If filterIndex = offsets.Length - 1 Then Return False
                ' A failure past the end of the current group means that group already matched
                ' completely.
                If i > offsets(filterIndex) Then
                    Return True
                Else
                    ' Jumps to the end of the failed group; the loop increment then starts the
                    ' next group.
                    i = offsets(filterIndex)
                    filterIndex += 1
                End If
            End If
cont:
        Next
        Return True
    End Function

    ''' <summary>
    ''' Same group logic as above, but each field is searched only when its flag in searchTags is
    ''' set, stored tags being looked up by their TagCode value.
    ''' </summary>
    Public Function MatchesFilter(ByVal value() As String, ByVal offsets() As Integer, ByVal searchTags() As Boolean) As Boolean
        Dim i, filterIndex, o As Integer
        filterIndex = 0
        For i = 0 To value.Length - 1
            Dim s As String = value(i)
            If searchTags(65) AndAlso TextUtilities.IndexOfFolded(Me._title, s, 0) <> -1 Then Continue For
            If searchTags(32) AndAlso TextUtilities.IndexOfFolded(Me.GetArtistName, s, 0) <> -1 Then Continue For
            If searchTags(31) AndAlso TextUtilities.IndexOfFolded(Me.GetAlbumArtistName, s, 0) <> -1 Then Continue For
            If searchTags(30) AndAlso Me._albumId <> 0 AndAlso TextUtilities.IndexOfFolded(Me.GetAlbumName, s, 0) <> -1 Then Continue For
            If searchTags(88) AndAlso Me._yearId <> 0 AndAlso (Me.GetYearText.IndexOf(s, StringComparison.OrdinalIgnoreCase) <> -1) Then Continue For
            If searchTags(59) AndAlso Me._genreId <> 0 AndAlso TextUtilities.IndexOfFolded(Me.GetGenreName, s, 0) <> -1 Then Continue For
            If Me._tags IsNot Nothing Then
                For o = Me._tags.Length - 1 To 0 Step -1
                    If searchTags(CInt(Me._tags(o).adif)) AndAlso TextUtilities.IndexOfFolded(Me._tags(o).adig, s, 0) <> -1 Then GoTo cont
                Next
            End If
            If searchTags(2) AndAlso TextUtilities.IndexOfFolded(Me.Path.GetRaw(), s, 0) <> -1 Then Continue For
            If filterIndex = offsets.Length - 1 Then Return False
            If i > offsets(filterIndex) Then
                Return True
            Else
                i = offsets(filterIndex)
                filterIndex += 1
            End If
cont:
        Next
        Return True
    End Function

#End Region

#Region "Clear Tags"

    ''' <summary>
    ''' Clears title, pooled ids, numbers, every _flags bit and _tags; statistics, audio properties
    ''' and artwork are untouched.
    ''' </summary>
    Public Sub ResetTags()
        Me._title = ""
        Me._artistId = 0
        Me._albumArtistId = 0
        Me._albumId = 0
        Me._yearId = 0
        Me._genreId = 0
        Me.DiscNo = 0
        Me.TrackNo = 0
        Me._flags = TrackFlags.None
        Me._tags = Nothing
    End Sub

#End Region

#Region "Compare"

    ''' <summary>
    ''' Compares the tag data of two instances
    ''' </summary>
    ''' <param name="source">source</param>
    ''' <returns>True if the two tags are equivalent, otherwise False</returns>
    Public Function IsTagEqual(source As MediaFile) As Boolean
        ' Cue-backed tracks skip the title and number comparison.
        If Not Me.IsCueBacked AndAlso (String.Compare(Me._title, source._title, StringComparison.Ordinal) <> 0 OrElse Me.DiscNo <> source.DiscNo OrElse Me.TrackNo <> source.TrackNo) Then Return False

        ' People lists are compared ignoring one trailing NUL; an empty artist list on either side
        ' counts as equal, while composer lists must match after trimming.
        Dim op As String = Me.GetRawTag(TagCode.ArtistPeople)
        Dim np As String = source.GetRawTag(TagCode.ArtistPeople)
        If String.Compare(op, np, StringComparison.Ordinal) <> 0 Then
            If op.EndsWith(vbNullChar) Then op = op.Substring(0, op.Length - 1)
            If np.EndsWith(vbNullChar) Then np = np.Substring(0, np.Length - 1)
            If String.Compare(op, np, StringComparison.Ordinal) <> 0 AndAlso op.Length > 0 AndAlso np.Length > 0 Then Return False
        End If
        Dim ocp As String = Me.GetRawTag(TagCode.ComposerPeople)
        Dim ncp As String = source.GetRawTag(TagCode.ComposerPeople)
        If String.Compare(ocp, ncp, StringComparison.Ordinal) <> 0 Then
            If ocp.EndsWith(vbNullChar) Then ocp = ocp.Substring(0, ocp.Length - 1)
            If ncp.EndsWith(vbNullChar) Then ncp = ncp.Substring(0, ncp.Length - 1)
            If String.Compare(ocp, ncp, StringComparison.Ordinal) <> 0 Then Return False
        End If

        ' Pooled ids are compared as numbers; each exact spelling has one id, so a change in case
        ' alone counts as a difference.
        Return (Me._artistId = source._artistId AndAlso Me._albumArtistId = source._albumArtistId AndAlso Me._albumId = source._albumId AndAlso Me._yearId = source._yearId AndAlso Me._genreId = source._genreId AndAlso String.Compare(Me.GetRawTag(TagCode.Comment), source.GetRawTag(TagCode.Comment), StringComparison.Ordinal) = 0 AndAlso String.Compare(Me.GetRawTag(TagCode.Grouping), source.GetRawTag(TagCode.Grouping), StringComparison.Ordinal) = 0 AndAlso String.Compare(Me.GetRawTag(TagCode.Publisher), source.GetRawTag(TagCode.Publisher), StringComparison.Ordinal) = 0 AndAlso String.Compare(Me.GetRawTag(TagCode.Mood), source.GetRawTag(TagCode.Mood), StringComparison.Ordinal) = 0 AndAlso String.Compare(Me.GetRawTag(TagCode.Occasion), source.GetRawTag(TagCode.Occasion), StringComparison.Ordinal) = 0)
    End Function

    ''' <param name="changes">Set that receives all tags that differ between the two</param>
    Public Sub ApplyDifferences(source As MediaFile, changes As HashSet(Of TagCode))
        ' Merges source into a running set of common values: a field that differs
        ' case-insensitively is blanked and its code added to changes; codes already in changes
        ' are skipped because an earlier call blanked them.
        If Not changes.Contains(TagCode.Title) AndAlso String.Compare(Me._title, source._title, StringComparison.OrdinalIgnoreCase) <> 0 Then Me._title = "" : changes.Add(TagCode.Title)
        If Not changes.Contains(TagCode.Artist) AndAlso String.Compare(Me.GetArtistName, source.GetArtistName, StringComparison.OrdinalIgnoreCase) <> 0 Then Me._artistId = 0 : changes.Add(TagCode.Artist)
        If Not changes.Contains(TagCode.AlbumArtist) AndAlso String.Compare(ArtistPool(Me._albumArtistId), ArtistPool(source._albumArtistId), StringComparison.OrdinalIgnoreCase) <> 0 Then Me._albumArtistId = 0 : changes.Add(TagCode.AlbumArtist)
        If Not changes.Contains(TagCode.Album) AndAlso String.Compare(Me.GetAlbumName, source.GetAlbumName, StringComparison.OrdinalIgnoreCase) <> 0 Then Me._albumId = 0 : changes.Add(TagCode.Album)
        If Not changes.Contains(TagCode.Year) AndAlso String.Compare(Me.GetYearText, source.GetYearText, StringComparison.OrdinalIgnoreCase) <> 0 Then Me._yearId = 0 : changes.Add(TagCode.Year)
        ' Differing numbers are cleared through SetTagValue so the stored text entries are blanked
        ' as well.
        If Not changes.Contains(TagCode.DiscNo) AndAlso source.DiscNo <> Me.DiscNo Then Me.SetTagValue(TagCode.DiscNo, "") : changes.Add(TagCode.DiscNo)
        If Not changes.Contains(TagCode.TrackNo) AndAlso source.TrackNo <> Me.TrackNo Then Me.SetTagValue(TagCode.TrackNo, "") : changes.Add(TagCode.TrackNo)

        ' Movement display is turned on when this source has it and is not turned off here.
        If source.IsMovement Then Me.SetMovement(True)

        Dim gs() As String = Nothing
        If Me._tags IsNot Nothing Then
            For i As Integer = Me._tags.Length - 1 To 0 Step -1
                Dim entry As TagValue2 = Me._tags(i)
                ' FileSizeInBytes is excluded; GenreSplits is set aside for the genre merge below.
                If Not changes.Contains(entry.adif) AndAlso entry.adif <> TagCode.FileSizeInBytes Then
                    If entry.adif = TagCode.GenreSplits Then
                        gs = entry.adig.Split(NullSeparator, StringSplitOptions.RemoveEmptyEntries)
                    Else
                        ' A tag present here but missing from source is cleared, counting as a
                        ' change only if it had text.
                        If Not source.HasTagValue(entry.adif) Then
                            Me.ClearTag(entry.adif) 'clear tag if not present in new data
                            If entry.adig.Length > 0 Then changes.Add(entry.adif)
                        ElseIf entry.adif = TagReader.MediaCatalog.CustomTags.gks Then
                            If String.Compare(source.GetTagValue(entry.adif).Replace("; ", ";"), TagReader.MediaCatalog.git(entry.adig), StringComparison.OrdinalIgnoreCase) <> 0 Then
                                Me.ClearTag(entry.adif)
                                changes.Add(entry.adif)
                            End If
                        Else
                            If String.Compare(source.GetTagValue(entry.adif), entry.adig, StringComparison.OrdinalIgnoreCase) <> 0 Then
                                Me.ClearTag(entry.adif)
                                changes.Add(entry.adif)
                            End If
                        End If
                    End If
                End If
            Next
        End If

        ' Tags that source has and this object lacks are recorded as changes without copying their
        ' values.
        If source._tags IsNot Nothing Then
            For i As Integer = source._tags.Length - 1 To 0 Step -1
                Dim userTagCode As TagCode = source._tags(i).adif
                If Not changes.Contains(userTagCode) AndAlso source._tags(i).adig.Length > 0 AndAlso (Me.FindTagIndex(userTagCode) = -1) Then
                    changes.Add(userTagCode)
                End If
            Next
        End If
        ' If Genre already differs and no split list is stored, the genre merge is skipped.
        If changes.Contains(TagCode.Genre) AndAlso Me.FindTagIndex(TagCode.GenreSplits) = -1 Then
            Return
        End If
        If Me._genreId = 0 Then
            If source._genreId <> 0 Then changes.Add(TagCode.Genre)
        Else
            ' Keeps the intersection of genre lists: the stored splits, or the single genre name,
            ' filtered to names in source's list. Example: "Rock; Pop" against "Pop; Jazz" keeps
            ' "Pop" and records Genre as changed.
            If gs Is Nothing OrElse gs.Length = 0 Then gs = New String() {Me.GetGenreName}
            Dim gsSame As New List(Of String)
            Dim sx() As String = source.SplitValues(TagCode.GenreSplits)
            If sx.Length <> gs.Length Then changes.Add(TagCode.Genre)
            For i As Integer = 0 To gs.Length - 1
                For j As Integer = 0 To sx.Length - 1
                    If String.Compare(gs(i), sx(j), StringComparison.OrdinalIgnoreCase) = 0 Then
                        gsSame.Add(gs(i))
                        GoTo SkipSet
                    End If
                Next
                changes.Add(TagCode.Genre)
SkipSet:
            Next
            If gsSame.Count = 0 Then
                Me._genreId = 0
            Else
                Me.SetTagValue(TagCode.Genre, gsSame(0))
            End If
            ' Zero or one common genre clears the split tag; more are stored NUL-separated.
            If gsSame.Count <= 1 Then
                Me.SetTagValue(TagCode.GenreSplits, "")
            Else
                Me.SetTagValue(TagCode.GenreSplits, TextUtilities.JoinWithChar(gsSame.ToArray, ChrW(0)))
            End If

            If (Me._genreId <> source._genreId) OrElse Me.GetTagValue(TagCode.GenreSplits) <> source.GetTagValue(TagCode.GenreSplits) Then
                changes.Add(TagCode.Genre)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Index of the last entry for name, or -1 when there is none or that entry's text is empty.
    ''' </summary>
    Private Function FindTagIndex(name As TagCode) As Integer
        If Me._tags IsNot Nothing Then
            For i As Integer = Me._tags.Length - 1 To 0 Step -1
                If Me._tags(i).adif = name Then
                    If Me._tags(i).adig.Length = 0 Then Return -1
                    Return i
                End If
            Next
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Blanks the stored text in place, leaving a placeholder entry; DiscNo and TrackNo fields are
    ''' reset to 0, and clearing FileCueSheet drops the HasCueSheet bit.
    ''' </summary>
    Public Sub ClearTag(ByVal name As TagCode)
        If name = TagCode.DiscNo Then
            Me.DiscNo = 0
        ElseIf name = TagCode.TrackNo Then
            Me.TrackNo = 0
        End If
        Dim i As Integer = Me.FindTagIndex(name)
        If i <> -1 Then
            Me._tags(i).adig = ""
            If name = TagCode.FileCueSheet Then Me._flags = Me._flags And (Not TrackFlags.HasCueSheet)
        End If
    End Sub

#End Region

#Region "ReplayGain"

    Public Function CanRetagAsWhole(includeAlbum As Boolean) As Boolean
        ' True when there is no track gain, or when album gain is requested for a track that has
        ' an album but no album gain.
        Return Me._trackGain = 0 OrElse (includeAlbum AndAlso Me.HasAlbum AndAlso Me._albumGain = 0)
    End Function

    Public Function HasReplayGain() As Boolean
        Return Me._trackGain <> 0 OrElse Me._albumGain <> 0
    End Function

    Public Function GetReplayGainSet() As ReplayGainList
        Dim r As New ReplayGainList
        ' Decodes (value - 10000) / 100 dB, so 10250 gives +2.5 dB; zero values are left out of
        ' the list.
        If Me._trackGain <> 0 Then r.AddGain(SourceKind.Track, New Decibels(CDbl((CDbl(Me._trackGain) - 10000) / 100), 0))
        If Me._albumGain <> 0 Then r.AddGain(SourceKind.Album, New Decibels(CDbl((CDbl(Me._albumGain) - 10000) / 100), 0))
        Return r
    End Function

    Public Function GetReplayGain(kind As SourceKind) As Decibels
        If kind = SourceKind.Album Then
            ' A stored 0 gives a default Decibels value rather than 0 dB.
            Return If(Me._albumGain = 0, New Decibels(), New Decibels(CDbl((CDbl(Me._albumGain) - 10000) / 100), 0))
        End If
        Return If(Me._trackGain = 0, New Decibels(), New Decibels(CDbl((CDbl(Me._trackGain) - 10000) / 100), 0))
    End Function

    Public Sub SetReplayGainSet(gains As ReplayGainList)
        Dim g As Decibels = Nothing
        ' Encodes round(dB * 100) + 10000; values at or beyond ±100 dB are stored as 0, meaning
        ' none. Example: -6.5 dB becomes 9350.
        If Not gains.TryGetGain(SourceKind.Track, g) Then Me._trackGain = 0 Else If g.GetDecibels <= -100 OrElse g.GetDecibels >= 100 Then Me._trackGain = 0 Else Me._trackGain = CUShort(CInt(Math.Round(g.GetDecibels * 100 + 10000)))
        If Not gains.TryGetGain(SourceKind.Album, g) Then Me._albumGain = 0 Else If g.GetDecibels <= -100 OrElse g.GetDecibels >= 100 Then Me._albumGain = 0 Else Me._albumGain = CUShort(CInt(Math.Round(g.GetDecibels * 100 + 10000)))
    End Sub

    Public Sub ClearReplayGain()
        Me._trackGain = 0 : Me._albumGain = 0
        ' Clears the stored FileReplayGain tag as well as both encoded gains.
        Me.ClearTag(TagCode.FileReplayGain)
    End Sub

#End Region

#Region "Sort Helpers"

    Public Shared Function CompareArtist(ByVal p As MediaFile, ByVal q As MediaFile, ByVal name As TagCode) As Integer
        ' Compares ranks from the pool's last Sort; both ranks are non-negative, so the
        ' subtraction cannot overflow. Entries added since then carry SortIndex 0.
        Return (ArtistPool.Entries(p._artistId).SortIndex - ArtistPool.Entries(q._artistId).SortIndex)
    End Function

    Public Shared Function CompareArtistSort(ByVal p As MediaFile, ByVal q As MediaFile, ByVal name As TagCode) As Integer
        ' Ranks are used when compilation substitution is off or neither track is a compilation,
        ' and both have an album artist or artist; otherwise the GetAlbumArtistSortName texts are
        ' compared case-insensitively under the current culture.
        If Not AlbumGroupingSettings.aimd OrElse ((p._flags And TrackFlags.Compilation) = 0 AndAlso (q._flags And TrackFlags.Compilation) = 0) Then
            Dim pal As Integer = If(p._albumArtistId = 0, p._artistId, p._albumArtistId)
            Dim qal As Integer = If(q._albumArtistId = 0, q._artistId, q._albumArtistId)
            If pal <> 0 AndAlso qal <> 0 Then Return (ArtistPool.Entries(pal).SortIndex - ArtistPool.Entries(qal).SortIndex)
        End If
        Return String.Compare(p.GetAlbumArtistSortName, q.GetAlbumArtistSortName, StringComparison.CurrentCultureIgnoreCase)
    End Function

    Public Shared Function CompareAlbum(ByVal p As MediaFile, ByVal q As MediaFile, ByVal name As TagCode) As Integer
        Return (AlbumPool.Entries(p._albumId).SortIndex - AlbumPool.Entries(q._albumId).SortIndex)
    End Function

    Public Shared Function CompareYear(ByVal p As MediaFile, ByVal q As MediaFile) As Integer
        Return (YearPool.Entries(p._yearId).SortIndex - YearPool.Entries(q._yearId).SortIndex)
    End Function

    Public Shared Function CompareGenre(ByVal p As MediaFile, ByVal q As MediaFile, ByVal name As TagCode) As Integer
        Return (GenrePool.Entries(p._genreId).SortIndex - GenrePool.Entries(q._genreId).SortIndex)
    End Function

    Public Shared Function CompareTitle(ByVal p As MediaFile, ByVal q As MediaFile, ByVal name As TagCode) As Integer
        Dim pt As String
        ' Each side uses its SortTitle tag unless that is disabled or absent; otherwise its title,
        ' passed through TrackComparer.aldo when TrackComparer.alaz(65) holds. FileServices.yem
        ' compares the results.
        If Settings.SortMappingSettings.DisableSortAsTags OrElse (p._flags And TrackFlags.HasSortTitle) = 0 Then
            If Not TrackComparer.alaz(65) Then pt = p._title Else pt = TrackComparer.aldo(p._title)
        Else
            pt = p.GetRawTag(TagCode.SortTitle)
        End If
        Dim qt As String
        If Settings.SortMappingSettings.DisableSortAsTags OrElse (q._flags And TrackFlags.HasSortTitle) = 0 Then
            If Not TrackComparer.alaz(65) Then qt = q._title Else qt = TrackComparer.aldo(q._title)
        Else
            qt = q.GetRawTag(TagCode.SortTitle)
        End If
        Return FileServices.yem(pt, qt)
    End Function

    ''' <summary>
    ''' Re-sorts the pool behind a field so the Compare functions see current ranks; Artist and
    ''' AlbumArtist share the artist pool.
    ''' </summary>
    Public Shared Sub ResetPoolFor(name As TagCode)
        Select Case name
            Case TagCode.AlbumArtist, TagCode.Artist : ArtistPool.Sort()
            Case TagCode.Album : AlbumPool.Sort()
            Case TagCode.Year : YearPool.Sort()
            Case TagCode.Genre : GenrePool.Sort()
        End Select
    End Sub

    ''' <summary>
    ''' Deferred: sort names are recomputed at each pool's next Sort.
    ''' </summary>
    Public Shared Sub ResetArtistAndAlbumPools()
        ArtistPool.InvalidateSortNames()
        AlbumPool.InvalidateSortNames()
    End Sub

    ''' <summary>
    ''' Immediate: sort names are recomputed now and the pool is marked for re-ranking.
    ''' </summary>
    Public Shared Sub ResetArtistPool()
        ArtistPool.RefreshSortNames()
    End Sub

    Public Shared Sub ResetAlbumPool()
        AlbumPool.RefreshSortNames()
    End Sub

    Public Shared Sub ResetGenrePool()
        GenrePool.RefreshSortNames()
    End Sub

#Region "SortString"

    ''' <summary>
    ''' Case-aware string interning table. Each distinct spelling gets its own id (its index in
    ''' Entries), while UniqueId is shared by spellings equal ignoring case, so display keeps the
    ''' original case and grouping can ignore it. Id 0 is the empty string.
    ''' </summary>
    Private NotInheritable Class StringPool

        ''' <summary>
        ''' Per-hash-slot list of (string, id) pairs; Count is the number in use and Entries may
        ''' have spare room.
        ''' </summary>
        Friend Structure HashBucket
            Public Count As Integer
            Public Entries() As KeyValuePair(Of String, Integer)
        End Structure

        Private ReadOnly syncRoot As New Object
        ''' <summary>
        ''' Set when entries are added or sort names change; Sort re-ranks only when it is set.
        ''' </summary>
        Private isDirty As Boolean
        Private ReadOnly kind As StringPoolKind
        Private ReadOnly buckets() As HashBucket

        ''' <summary>
        ''' Index is the pool id; slots from nextId on are unused.
        ''' </summary>
        Friend Entries() As PoolEntry
        Private nextId As Integer
        ''' <summary>
        ''' Set by InvalidateSortNames; the next Sort recomputes sort names before ranking.
        ''' </summary>
        Private needsRefresh As Boolean

        Friend Structure PoolEntry
            Public ReadOnly Name As String
            Public SortName As String
            ''' <summary>
            ''' Id of the first entry equal to this one ignoring case, or its own id for the first
            ''' spelling.
            ''' </summary>
            Public ReadOnly UniqueId As Integer
            ''' <summary>
            ''' Rank from the last Sort; equal sort names share the rank of the first in their run.
            ''' </summary>
            Public SortIndex As Integer

            Public Sub New(ByVal name As String, ByVal uniqueId As Integer, ByVal sortName As String)
                Me.Name = name
                Me.UniqueId = uniqueId
                Me.SortName = sortName
            End Sub

            Public Sub RefreshArtistSort()
                Me.SortName = TrackComparer.aldj(Me.Name)
            End Sub

            Public Sub RefreshAlbumSort()
                Me.SortName = TrackComparer.aldn(Me.Name)
            End Sub

            Public Sub RefreshGenreSort()
                Me.SortName = TrackComparer.alds(TagCode.Genre, Me.Name)
            End Sub
        End Structure

        ''' <summary>
        ''' Capacity sets both the bucket count and the initial Entries size; slot 0 and its bucket
        ''' entry are seeded with "", so id 0 reads back as the empty string.
        ''' </summary>
        Public Sub New(ByVal capacity As Integer, ByVal poolKind As StringPoolKind)
            Me.kind = poolKind
            ReDim Entries(capacity - 1)
            Me.Entries(0) = New PoolEntry("", 0, "")
            Me.nextId = 1

            ReDim Me.buckets(capacity - 1)
            Dim index As Integer = Math.Abs(StringComparer.OrdinalIgnoreCase.GetHashCode("")) Mod Me.buckets.Length
            Me.buckets(index).Entries = New KeyValuePair(Of String, Integer)(2) {}
            Me.buckets(index).Count = 1
            Me.buckets(index).Entries(0) = New KeyValuePair(Of String, Integer)("", 0)
        End Sub

        ''' <summary>
        ''' Returns the id for value, adding it when this exact ordinal spelling is new; Nothing or
        ''' "" returns 0 without locking. In a fresh pool, "abba" then "ABBA" get ids 1 and 2, both
        ''' with UniqueId 1, and "abba" again returns 1.
        ''' </summary>
        Public Function Intern(ByVal value As String) As Integer
            If String.IsNullOrEmpty(value) Then Return 0
            SyncLock Me.syncRoot
                Dim keyHash As Integer = Math.Abs(StringComparer.OrdinalIgnoreCase.GetHashCode(value)) Mod Me.buckets.Length
                Dim len As Integer = Me.buckets(keyHash).Count
                Dim dx As Integer = 0
                Dim item As Integer = -1
                Dim arr() As KeyValuePair(Of String, Integer) = Me.buckets(keyHash).Entries
                ' A bucket's first use creates three slots and skips the search.
                If arr Is Nothing Then
                    arr = New KeyValuePair(Of String, Integer)(2) {}
                    Me.buckets(keyHash).Entries = arr
                    GoTo SkipSearch
                End If
                While dx < len
                    If String.Compare(arr(dx).Key, value, StringComparison.OrdinalIgnoreCase) = 0 Then
                        ' An exact match returns its id; a case-only match is remembered so the
                        ' new entry can share its UniqueId.
                        If String.Compare(arr(dx).Key, value, StringComparison.Ordinal) = 0 Then
                            Return arr(dx).Value
                        ElseIf item = -1 Then
                            item = arr(dx).Value
                        End If
                    End If
                    dx += 1
                End While
                ' Grows by three slots when this add would fill the array, so a free slot remains
                ' afterwards.
                If len + 1 = arr.Length Then
                    Array.Resize(arr, arr.Length + 3)
                    Me.buckets(keyHash).Entries = arr
                End If
SkipSearch:
                arr(len) = New KeyValuePair(Of String, Integer)(value, Me.nextId)
                Me.buckets(keyHash).Count = len + 1
                If item = -1 Then item = Me.nextId
                ' Entries grows by 256 slots while it holds at most 1024, then by 2048 at a time.
                If Me.nextId = Me.Entries.Length Then Array.Resize(Me.Entries, Me.Entries.Length + If(Me.Entries.Length <= 1024, 256, 2048))
                ' Sort names are computed at insert time by kind: artists with TrackComparer.aldj,
                ' albums with aldn, genres with alds.
                Select Case Me.kind
                    Case StringPoolKind.Artist
                        Me.Entries(Me.nextId) = New PoolEntry(value, item, TrackComparer.aldj(value))
                    Case StringPoolKind.Album
                        Me.Entries(Me.nextId) = New PoolEntry(value, item, TrackComparer.aldn(value))
                    Case StringPoolKind.Year
                        ' Years of up to four characters sort as written; longer values that parse
                        ' as a date, first with the current culture and then with ParseCulture,
                        ' sort as yyyyMMdd such as "20030512", and unparsable text sorts as
                        ' written.
                        If value.Length <= 4 Then
                            Me.Entries(Me.nextId) = New PoolEntry(value, item, value)
                        Else
                            Dim d As DateTime
                            If Not DateTime.TryParse(value, d) AndAlso Not DateTime.TryParse(value, MediaFile.ParseCulture, System.Globalization.DateTimeStyles.None, d) Then
                                Me.Entries(Me.nextId) = New PoolEntry(value, item, value)
                            Else
                                Me.Entries(Me.nextId) = New PoolEntry(value, item, d.ToString("yyyyMMdd"))
                            End If
                        End If
                    Case StringPoolKind.Genre
                        Me.Entries(Me.nextId) = New PoolEntry(value, item, TrackComparer.alds(TagCode.Genre, value))
                End Select
                Me.isDirty = True
                Me.nextId += 1
                Return Me.nextId - 1
            End SyncLock
        End Function

        Default Public ReadOnly Property Item(ByVal index As Integer) As String
            Get
                Return Me.Entries(index).Name
            End Get
        End Property

        Public Function GetSortName(ByVal index As Integer) As String
            Return Me.Entries(index).SortName
        End Function

        Public Function GetUniqueId(ByVal index As Integer) As Integer
            Return Me.Entries(index).UniqueId
        End Function

        Friend NotInheritable Class CaseInsensitiveNameComparer : Inherits Comparer(Of PoolEntry)

            Public Overrides Function Compare(ByVal v1 As PoolEntry, ByVal v2 As PoolEntry) As Integer
                Return String.Compare(v1.SortName, v2.SortName, StringComparison.CurrentCultureIgnoreCase)
            End Function

        End Class

        ''' <summary>
        ''' Applies a pending sort-name refresh, then, if anything changed, sorts all ids by sort
        ''' name with ParallelSort.SortPairs and AppEnvironment.PathComparer and assigns ranks.
        ''' Sorted names "abba", "ABBA", "beatles" get ranks 0, 0, 2, so equal names compare as 0
        ''' and later names keep their position.
        ''' </summary>
        Public Sub Sort()
            Dim i As Integer
            SyncLock Me.syncRoot
                If Me.needsRefresh Then
                    Me.RefreshSortNames()
                    Me.needsRefresh = False
                End If
                If Me.isDirty Then
                    ' Parallel arrays of sort names and ids are sorted together, leaving q with
                    ' the ids in sort order.
                    Dim q(Me.nextId - 1) As Integer
                    Dim p(Me.nextId - 1) As String
                    For v As Integer = 0 To Me.nextId - 1
                        q(v) = v
                        p(v) = Me.Entries(v).SortName
                    Next
                    ParallelSort.SortPairs(p, q, AppEnvironment.PathComparer)
                    If Me.nextId > 0 Then
                        i = q(0)
                        Me.Entries(i).SortIndex = 0
                        Dim cmp As Integer
                        For o As Integer = 1 To Me.nextId - 1
                            cmp = q(o)
                            ' Neighbours equal under current-culture case-insensitive comparison
                            ' share the first one's rank; others take their position.
                            If String.Compare(Me.Entries(cmp).SortName, Me.Entries(i).SortName, StringComparison.CurrentCultureIgnoreCase) <> 0 Then
                                Me.Entries(cmp).SortIndex = o
                            Else
                                Me.Entries(cmp).SortIndex = Me.Entries(i).SortIndex
                            End If
                            i = cmp
                        Next
                    End If
                    Me.isDirty = False
                End If
            End SyncLock
        End Sub

        Public Sub InvalidateSortNames()
            SyncLock Me.syncRoot
                Me.needsRefresh = True
            End SyncLock
        End Sub

        ''' <summary>
        ''' Recomputes sort names for every id except 0; year pools keep theirs. isDirty makes the
        ''' next Sort re-rank.
        ''' </summary>
        Public Sub RefreshSortNames()
            SyncLock Me.syncRoot
                Me.isDirty = True
                If Me.kind = StringPoolKind.Artist Then
                    For ix As Integer = Me.nextId - 1 To 1 Step -1
                        Me.Entries(ix).RefreshArtistSort()
                    Next
                ElseIf Me.kind = StringPoolKind.Album Then
                    For ix As Integer = Me.nextId - 1 To 1 Step -1
                        Me.Entries(ix).RefreshAlbumSort()
                    Next
                ElseIf Me.kind = StringPoolKind.Genre Then
                    For ix As Integer = Me.nextId - 1 To 1 Step -1
                        Me.Entries(ix).RefreshGenreSort()
                    Next
                End If
            End SyncLock
        End Sub

    End Class

#End Region

#End Region

End Class
