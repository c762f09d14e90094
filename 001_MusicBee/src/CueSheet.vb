' Holds a parsed CUE sheet (album-level fields and tags, a list of TrackRange entries, per-track
' play statistics), builds one MediaFile per audio track from it, and can write it back as CUE
' text. ParseCueText turns raw text, optionally prefixed by a mode control character, into
' FileTags and Tracks, with SplitCueLine tokenising each line. ApplyToMediaItems reparses a source
' file's cue-sheet tag and carries over per-track ratings and counts through CopyTrackData. It
' then creates or refreshes the media items, which UpdateTrackData and the position helpers later
' read and update. ToString returns the parsed text when there is one and otherwise regenerates it
' with BuildSheetText.
Imports MusicBee.Media

Friend NotInheritable Class CueSheet
    ''' <summary>
    ''' Taken from a leading character with code 0 to 4 in the parsed text; modes other than None
    ''' and Standard are written back as that character by ToString and BuildSheetText.
    ''' </summary>
    Public SheetMode As CueMode
    ''' <summary>
    ''' When set, its directory is used to resolve relative FILE paths while parsing and to make
    ''' FILE paths relative when writing.
    ''' </summary>
    Public AlbumFile As FilePath2
    ''' <summary>
    ''' Ends up as the last FILE path seen by ParseCueText; tracks whose Folder is empty play from
    ''' this file.
    ''' </summary>
    Public TrackFile As FilePath2
    Public Performer As String
    Public Title As String
    Public Notes As String
    ''' <summary>
    ''' Album-level tags from REM lines before the first TRACK; ReplayGain entries are stored as
    ''' "key=value" text under FileReplayGain.
    ''' </summary>
    Public ReadOnly FileTags As List(Of TagValue2)
    Public ReadOnly Tracks As List(Of TrackRange)
    ''' <summary>
    ''' Counts TRACK lines marked AUDIO; ApplyToMediaItems lowers it for audio tracks that belong to
    ''' other files.
    ''' </summary>
    Public TrackTotal As Integer
    Public Catalog As String
    Public DiscId As String
    Public Format As Duration
    Public Enabled As Boolean
    ''' <summary>
    ''' Nothing after a clean parse, otherwise the text of the first line that could not be parsed;
    ''' later bad lines do not overwrite it.
    ''' </summary>
    Public ParseError As String
    Private offsetSamples As Integer
    ''' <summary>
    ''' Cue text as last parsed, without its mode prefix; stays Nothing until ParseCueText runs,
    ''' which makes ToString build the text instead.
    ''' </summary>
    Private rawText As String

    Public Sub New()
        FileTags = New List(Of TagValue2)
        Tracks = New List(Of TrackRange)
        Enabled = True
        rawText = Nothing
    End Sub

    Public Function IsClean() As Boolean
        Return (ParseError Is Nothing)
    End Function

    ''' <summary>
    ''' True when there are at least two tracks and the first has no Folder of its own, which
    ''' ParseCueText arranges when every track uses the same file.
    ''' </summary>
    Public Function HasSharedFile() As Boolean
        Return Tracks.Count > 1 AndAlso Tracks(0).Folder.IsEmpty()
    End Function

    Public Function GetOffset() As Integer
        Return offsetSamples
    End Function

    ''' <summary>
    ''' Stores the sample count and derives milliseconds from it, e.g. 75 gives 75 * 588 * 1000 \
    ''' 44100 = 1000 ms.
    ''' </summary>
    Public Sub SetOffset(ByVal sampleCount As Integer)
        offsetSamples = sampleCount
        Format.Milliseconds = sampleCount * 588 * 1000 \ 44100
    End Sub

    ''' <summary>
    ''' Looks only at DiscNumber, which ApplyToMediaItems and UpdateTrackData use as the play count:
    ''' all zero gives NotPlayed, all nonzero gives Played, any mix returns PartlyPlayed as soon as
    ''' it appears, and an empty list gives NotPlayed.
    ''' </summary>
    Public Function ClassifyLayout() As PlayedState
        If Tracks.Count = 0 Then
            Return PlayedState.NotPlayed
        Else
            Dim state As PlayedState = If(Tracks(0).DiscNumber = 0, PlayedState.NotPlayed, PlayedState.Played)
            For index As Integer = 1 To Tracks.Count - 1
                If Tracks(index).DiscNumber = 0 Then
                    If state = PlayedState.Played Then Return PlayedState.PartlyPlayed
                Else
                    If state = PlayedState.NotPlayed Then Return PlayedState.PartlyPlayed
                End If
            Next
            Return state
        End If
    End Function

    ''' <summary>
    ''' Only audio tracks are summed; DiscNumber holds play counts and TrackIndex holds ratings, as
    ''' ApplyToMediaItems maps them.
    ''' </summary>
    Public Function SumTagAcrossTracks(ByVal requestedTag As TagCode) As Integer
        Dim count As Integer = 0
        For index As Integer = 0 To Tracks.Count - 1
            If Tracks(index).Codec <> TrackKind.Audio Then Continue For
            Select Case requestedTag
                Case TagCode.FilePlayCount
                    count += Tracks(index).DiscNumber
                    Continue For
                Case TagCode.FileSkipCount
                    count += Tracks(index).SkipCount
                    Continue For
                Case TagCode.Rating
                    Dim rating As Integer = Tracks(index).TrackIndex
                    ' Each counted rating adds rating * 1024 + 1, so the result packs the rating
                    ' sum above the count of rated tracks, e.g. ratings 80 and 0 give 81922, which
                    ' is 80 * 1024 + 2. Negative ratings are never counted, and zero counts unless
                    ' the exclude-zero setting is on.
                    If rating > 0 OrElse (rating = 0 AndAlso Not TagSettings.TagWriteSettings.AutoCalcAlbumExZeroRating) Then count += rating * 1024 + 1
            End Select
        Next
        Return count
    End Function

    ''' <summary>
    ''' Returns the latest Modified value over all tracks, which holds the last-played time; an
    ''' empty list yields Date.MinValue.
    ''' </summary>
    Public Function GetLatestDate() As Date
        GetLatestDate = Date.MinValue
        For index As Integer = 0 To Tracks.Count - 1
            Dim playedDate As Date = Tracks(index).Modified
            If playedDate > GetLatestDate Then GetLatestDate = playedDate
        Next
    End Function

    ''' <summary>
    ''' Adds the durations of tracks before start to the offset, all in milliseconds; e.g. durations
    ''' 180000 and 200000 with start 2 and offset 5000 give 385000. Every track up to start must
    ''' have a MediaItem.
    ''' </summary>
    Public Function GetAbsoluteFrame(ByVal start As Integer, ByVal relativePosition As Integer) As Integer
        Dim absolutePosition As Integer = 0
        For index As Integer = 0 To start - 1
            absolutePosition += Tracks(index).MediaItem.GetDurationValue().Milliseconds
        Next
        Return absolutePosition + relativePosition
    End Function

    ''' <summary>
    ''' Inverse of GetAbsoluteFrame: subtracts earlier durations, then returns 0 if the position
    ''' falls before or after track start.
    ''' </summary>
    Public Function GetPositionInTrack(ByVal start As Integer, ByVal relativePosition As Integer) As Integer
        For index As Integer = 0 To start - 1
            relativePosition -= Tracks(index).MediaItem.GetDurationValue().Milliseconds
        Next
        If relativePosition < 0 Then Return 0
        Dim duration As Integer = Tracks(start).MediaItem.GetDurationValue().Milliseconds
        If relativePosition >= duration Then Return 0
        Return relativePosition
    End Function

    Public Function GetPositionPercent(ByVal start As Integer, ByVal relativePosition As Integer) As Integer
        For index As Integer = 0 To start - 1
            relativePosition -= Tracks(index).MediaItem.GetDurationValue().Milliseconds
        Next
        If relativePosition < 0 Then Return 0
        Dim durations As Integer = Tracks(start).MediaItem.GetDurationValue().Milliseconds
        ' Checked before the division, so a zero-length track returns 100 instead of dividing by
        ' zero; otherwise e.g. 50000 of 200000 ms gives 25.
        If relativePosition >= durations Then Return 100
        Return relativePosition * 100 \ durations
    End Function

    ''' <summary>
    ''' Only for a single shared .wav file: takes the first file in the same folder with the same
    ''' base name and any extension that TagReader supports.
    ''' </summary>
    Public Sub TryFindAudioFile()
        If HasSharedFile() AndAlso String.Compare(TrackFile.GetExtension(), ".wav", StringComparison.OrdinalIgnoreCase) = 0 Then
            For Each singleSimilarFile As FilePath2 In FileServices.FileServices.FileSearch.FindFiles(TrackFile.GetDirectory(), TrackFile.GetNameWithoutExtension() & ".*", FileServices.SearchOption.TopDirectoryOnly, False)
                If TagReader.IsSupportedFile(singleSimilarFile) Then
                    TrackFile = singleSimilarFile
                    Return
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the track list from the source file's cue-sheet tag and fills one MediaFile per
    ''' audio track stored in that file, reusing the MediaFile objects already held at the same
    ''' index. Returns true when the sheet parsed cleanly.
    ''' </summary>
    Public Function ApplyToMediaItems(ByVal sourceFile As MediaFile) As Boolean
        ' Snapshot taken before reparsing, because ParseCueText clears Tracks; the copy feeds
        ' CopyTrackData and the array keeps the old media items.
        Dim previousTracks As New List(Of TrackRange)(Tracks)

        Dim desiredMediaItems(Tracks.Count - 1) As MediaFile
        For index As Integer = 0 To Tracks.Count - 1
            desiredMediaItems(index) = Tracks(index).MediaItem
        Next

        ' Relative FILE paths are resolved against the source file's directory unless AlbumFile is
        ' set.
        Call ParseCueText(sourceFile.GetTagValue(TagCode.FileCueSheet), sourceFile.Path.GetDirectory())
        Call CopyTrackData(previousTracks)

        Dim defaultAlbumArtist As String = sourceFile.GetTagValue(TagCode.AlbumArtistTagged)
        ' The album artist tag wins, and the sheet's PERFORMER is the fallback.
        If defaultAlbumArtist.Length = 0 Then defaultAlbumArtist = Performer

        Dim newFileTag As MediaFile = Nothing
        Dim previousMediaFileTag As MediaFile

        For index As Integer = 0 To Tracks.Count - 1
            Dim cueTrack As TrackRange = Tracks(index)

            ' A track with its own Folder only gets a media item if that file has the source
            ' file's directory and, ignoring case, its base name; tracks in other files are
            ' skipped and drop out of TrackTotal.
            If Not cueTrack.Folder.IsEmpty() Then
                If cueTrack.Folder.GetDirectory() <> sourceFile.Path.GetDirectory() OrElse String.Compare(cueTrack.Folder.GetNameWithoutExtension(), sourceFile.Path.GetNameWithoutExtension(), StringComparison.OrdinalIgnoreCase) <> 0 Then
                    If cueTrack.Codec = TrackKind.Audio Then TrackTotal -= 1
                    Continue For
                End If
            End If

            ' Remembers the item built for the last audio track, so its PlaybackEndTime can be set
            ' to this track's start below.
            previousMediaFileTag = newFileTag
            If cueTrack.Codec = TrackKind.Audio Then
                ' Existing items are kept so references held elsewhere stay valid; source tags are
                ' copied into them, and a clone is made when the new sheet has more tracks than
                ' before.
                If index < desiredMediaItems.Length AndAlso desiredMediaItems(index) IsNot Nothing Then
                    newFileTag = desiredMediaItems(index)
                    sourceFile.CopyTagsTo(newFileTag)
                Else
                    newFileTag = sourceFile.Clone()
                End If

                Dim hasReplayGain As Boolean = newFileTag.HasReplayGain()
                Dim replayGainValues As String = ""

                ' Album tags only fill values the item lacks, and album ReplayGain is used only
                ' when the item has no ReplayGain yet; values are joined with NUL characters for
                ' parsing later.
                For Each singleTag As TagValue2 In FileTags
                    If singleTag.TagId = TagCode.FileReplayGain Then
                        If Not hasReplayGain Then replayGainValues &= singleTag.Value & Chr(0)
                    Else
                        If Not newFileTag.HasTagValue(singleTag.TagId) Then newFileTag.SetTagValue(singleTag.TagId, singleTag.Value)
                    End If
                Next
                ' Track tags also fill only missing values, but track ReplayGain lines are always
                ' collected.
                For Each singleTag As TagValue2 In cueTrack.Tags
                    If singleTag.TagId = TagCode.FileReplayGain Then
                        replayGainValues &= singleTag.Value & Chr(0)
                    Else
                        If Not newFileTag.HasTagValue(singleTag.TagId) Then newFileTag.SetTagValue(singleTag.TagId, singleTag.Value)
                    End If
                Next
                ' The track's Title field holds its PERFORMER text, and the album artist is used
                ' when it is empty.
                newFileTag.SetTagValue(TagCode.Artist, If(String.IsNullOrEmpty(cueTrack.Title), defaultAlbumArtist, cueTrack.Title))

                ' In PrefixTitles mode the source title is kept as a prefix, e.g. "Suite: Part 2",
                ' unless the source has no title or its title equals the track's title or the
                ' album.
                If SheetMode <> CueMode.PrefixTitles OrElse Not sourceFile.HasTagValue(TagCode.Title) OrElse String.Compare(sourceFile.GetTagValue(TagCode.Title), cueTrack.Artist, StringComparison.CurrentCultureIgnoreCase) = 0 OrElse String.Compare(sourceFile.GetTagValue(TagCode.Title), sourceFile.GetTagValue(TagCode.Album), StringComparison.CurrentCultureIgnoreCase) = 0 Then
                    newFileTag.SetTagValue(TagCode.Title, cueTrack.Artist)
                Else
                    newFileTag.SetTagValue(TagCode.Title, sourceFile.GetTagValue(TagCode.Title) & ": " & cueTrack.Artist)
                End If
                ' TRACK numbers are likewise prefixed with the source track number and the
                ' separator in PrefixTitles mode when the source has one.
                If SheetMode <> CueMode.PrefixTitles OrElse Not sourceFile.HasTagValue(TagCode.TrackNo) Then
                    newFileTag.SetTagValue(TagCode.TrackNo, cueTrack.Position.ToString())
                Else
                    newFileTag.SetTagValue(TagCode.TrackNo, sourceFile.GetTagValue(TagCode.TrackNo) & AppEnvironment.TrackNumberSeparator & cueTrack.Position.ToString())
                End If

                Call ApplyTrackOtherTags(sourceFile, index, newFileTag)
                newFileTag.SetTickedOff(cueTrack.Enabled)
                newFileTag.SetRating(cueTrack.TrackIndex)
                newFileTag.PlayCount = cueTrack.DiscNumber
                newFileTag.LastPlayed = cueTrack.Modified
                newFileTag.SkipCount = cueTrack.SkipCount
                ' Each item starts at this track's time; its end is left blank so the last item
                ' plays to the end of the file, and the previous item's end is set to this same
                ' time.
                newFileTag.SetTagValue(TagCode.PlaybackStartTime, cueTrack.GetEndTime()._milliseconds.ToString())
                newFileTag.SetTagValue(TagCode.PlaybackEndTime, "")
                If previousMediaFileTag IsNot Nothing Then previousMediaFileTag.SetTagValue(TagCode.PlaybackEndTime, cueTrack.GetEndTime()._milliseconds.ToString())
                newFileTag.SetTagValue(TagCode.AlbumArtist, defaultAlbumArtist)
                If Not newFileTag.HasAlbum() Then newFileTag.SetTagValue(TagCode.Album, Title)
                If replayGainValues.Length > 0 Then
                    Dim replayGain As New ReplayGainList
                    ' Splits on NUL, the separator used when collecting the values above.
                    replayGain.ParseReplayGainTags(replayGainValues.Split(New Char(0 To 0) {}))
                    newFileTag.SetReplayGainSet(replayGain)
                End If
                newFileTag.SetTagValue(TagCode.TrackCount, TrackTotal.ToString())

                cueTrack.MediaItem = newFileTag
            End If
        Next

        ' TrackTotal can still drop for skipped tracks later in the list, so the count is written
        ' again on every item once it is final.
        For Each doneTrack As TrackRange In Tracks
            If doneTrack.MediaItem IsNot Nothing Then doneTrack.MediaItem.SetTagValue(TagCode.TrackCount, TrackTotal.ToString())
        Next

        Return (ParseError Is Nothing)
    End Function

    ''' <summary>
    ''' Replaces Tracks, FileTags, TrackTotal, SheetMode, TrackFile and ParseError with what the
    ''' text describes; each line is handled on its own, and a failing line only records ParseError.
    ''' </summary>
    Public Function ParseCueText(ByVal cueText As String, ByVal folder As FolderPath) As Boolean
        Dim albumTagCode As TagCode
        Dim trackTagCode As TagCode
        Dim parts As List(Of String)
        Dim currentTrack As TrackRange
        Dim line As String
        Dim keyword As String
        Dim lineIndex As Integer
        Dim currentFile As FilePath2
        Dim inTracks As Boolean = False
        currentTrack = Nothing
        Dim multipleFiles As Boolean
        Dim previousTrack As TrackRange = Nothing
        Dim lines As String()
        Dim trackNumber As Integer = 0
        Dim preGapFrames As Integer = 0
        currentFile = FilePath2.Empty
        multipleFiles = False
        ParseError = Nothing

        ' Characters with codes 0 to 4 at the start select the sheet mode from the first one; all
        ' of them are stripped before parsing.
        If cueText.Length = 0 OrElse cueText(0) > ChrW(4) Then
            SheetMode = CueMode.Standard
        Else
            SheetMode = CType(AscW(cueText(0)), CueMode)
            Do
                cueText = cueText.Substring(1)
            Loop While cueText.Length <> 0 AndAlso cueText(0) <= ChrW(4)
        End If
        rawText = cueText
        Tracks.Clear()
        TrackTotal = 0
        FileTags.Clear()
        ' Splits on LF only; any CR left at a line end counts as whitespace in SplitCueLine.
        lines = cueText.Split(New Char() {ControlChars.Lf})

        For lineIndex = 0 To lines.Length - 1
            line = lines(lineIndex)
            Try
                ' A quoted comment may span lines: following lines are appended until the text,
                ' ignoring trailing whitespace, ends with a quote.
                If line.StartsWith("REM COMMENT """, StringComparison.OrdinalIgnoreCase) Then
                    Do While lineIndex < lines.Length - 1
                        Dim lastChar As Integer = line.Length - 1
                        Do While Char.IsWhiteSpace(line(lastChar))
                            lastChar -= 1
                        Loop
                        If line(lastChar) = """"c Then Exit Do
                        lineIndex += 1
                        line &= lines(lineIndex)
                    Loop
                End If

                parts = SplitCueLine(line)
                ' A lone token such as a bare keyword counts as a parse error, while empty lines
                ' give no parts and are skipped.
                If parts.Count = 1 Then
                    If ParseError Is Nothing Then ParseError = line
                ElseIf parts.Count > 1 Then
                    keyword = parts(0).ToUpper()
                    Select Case keyword
                        Case "REM"
                            ' SplitCueLine keeps the rest of a REM line as one part, so valid
                            ' remarks have exactly three parts; DATE maps to Year, names known to
                            ' TagCache become tags, and only the ReplayGain keys for the current
                            ' level are stored.
                            If parts.Count = 3 Then
                                If Not inTracks Then
                                    If String.Compare(parts(1), "DATE", StringComparison.OrdinalIgnoreCase) = 0 Then
                                        FileTags.Add(New TagValue2(TagCode.Year, parts(2)))
                                    ElseIf TagCache.TryParseTag(parts(1), albumTagCode) Then
                                        FileTags.Add(New TagValue2(albumTagCode, parts(2).Trim()))
                                    ElseIf String.Compare(parts(1), "replaygain_album_gain", StringComparison.OrdinalIgnoreCase) = 0 Then
                                        FileTags.Add(New TagValue2(TagCode.FileReplayGain, "replaygain_album_gain=" & parts(2)))
                                    ElseIf String.Compare(parts(1), "replaygain_album_peak", StringComparison.OrdinalIgnoreCase) = 0 Then
                                        FileTags.Add(New TagValue2(TagCode.FileReplayGain, "replaygain_album_peak=" & parts(2)))
                                    End If
                                Else
                                    If String.Compare(parts(1), "DATE", StringComparison.OrdinalIgnoreCase) = 0 Then
                                        currentTrack.Tags.Add(New TagValue2(TagCode.Year, parts(2)))
                                    ElseIf TagCache.TryParseTag(parts(1), trackTagCode) Then
                                        currentTrack.Tags.Add(New TagValue2(trackTagCode, parts(2).Trim()))
                                    ElseIf String.Compare(parts(1), "replaygain_track_gain", StringComparison.OrdinalIgnoreCase) = 0 Then
                                        currentTrack.Tags.Add(New TagValue2(TagCode.FileReplayGain, "replaygain_track_gain=" & parts(2)))
                                    ElseIf String.Compare(parts(1), "replaygain_track_peak", StringComparison.OrdinalIgnoreCase) = 0 Then
                                        currentTrack.Tags.Add(New TagValue2(TagCode.FileReplayGain, "replaygain_track_peak=" & parts(2)))
                                    End If
                                End If
                            End If
                        Case "CATALOG"
                            Catalog = parts(1)
                        Case "TRACK"
                            ' The previous track is kept so the next INDEX 01 can set its length;
                            ' the pregap is reset because it applies only to the current track.
                            previousTrack = currentTrack
                            inTracks = True
                            preGapFrames = 0
                            currentTrack = New TrackRange()
                            Dim parsedNumber As Integer
                            ' A TRACK number that will not parse continues the numbering from the
                            ' last one.
                            If Integer.TryParse(parts(1), parsedNumber) Then trackNumber = parsedNumber Else trackNumber += 1
                            currentTrack.Position = trackNumber
                            If parts.Count > 2 AndAlso String.Compare(parts(2), "AUDIO", StringComparison.OrdinalIgnoreCase) = 0 Then
                                TrackTotal += 1
                                currentTrack.Codec = TrackKind.Audio
                            Else
                                currentTrack.Codec = TrackKind.Data
                            End If
                            ' Set to the current FILE now and again at INDEX 01, so a FILE line
                            ' between TRACK and INDEX 01 still applies.
                            currentTrack.Folder = currentFile
                            Tracks.Add(currentTrack)
                        Case "TITLE"
                            ' Unquoted words are joined with single spaces; before the first TRACK
                            ' the text is the album title, after it the text goes to the track's
                            ' Artist field.
                            Dim titleText As String = parts(1)
                            For partIndex As Integer = 2 To parts.Count - 1
                                titleText = titleText & " " & parts(partIndex)
                            Next
                            If Not inTracks Then
                                Title = titleText.Trim()
                            ElseIf currentTrack IsNot Nothing Then
                                currentTrack.Artist = titleText.Trim()
                            End If
                        Case "PERFORMER"
                            ' Before the first TRACK this is the album performer; after it the
                            ' text goes to the track's Title field.
                            Dim performerText As String = parts(1)
                            For partIndex As Integer = 2 To parts.Count - 1
                                performerText = performerText & " " & parts(partIndex)
                            Next
                            If Not inTracks Then
                                Performer = performerText.Trim()
                            ElseIf currentTrack IsNot Nothing Then
                                currentTrack.Title = performerText.Trim()
                            End If
                        Case "FILE"
                            ' Only a FILE after a TRACK can make the sheet use several files;
                            ' paths that are not valid are resolved against AlbumFile's directory
                            ' or the given folder.
                            If inTracks Then multipleFiles = True
                            currentFile = New FilePath2(parts(1).Trim())
                            If Not currentFile.IsValidPath() Then
                                currentFile = TempFiles.ResolveFile(If(AlbumFile.IsEmpty(), folder, AlbumFile.GetDirectory()), CStr(currentFile))
                            End If
                        Case "PREGAP"
                            Dim timeParts As String() = parts(1).Split(New Char() {":"c})
                            Dim minutes, seconds, frames As Integer
                            If timeParts.Length = 3 AndAlso Integer.TryParse(timeParts(0), minutes) AndAlso Integer.TryParse(timeParts(1), seconds) AndAlso Integer.TryParse(timeParts(2), frames) Then
                                ' Times are minutes:seconds:frames at 75 frames per second, e.g.
                                ' 00:02:00 gives 150 frames.
                                preGapFrames = minutes * 60 * 75 + seconds * 75 + frames
                            End If
                        Case "INDEX"
                            Dim indexNumber As Integer
                            If parts.Count = 3 AndAlso Integer.TryParse(parts(1), indexNumber) Then
                                Dim indexParts As String() = parts(2).Split(New Char() {":"c})
                                Dim indexMinutes, indexSeconds, indexFrames As Integer
                                If indexParts.Length = 3 AndAlso Integer.TryParse(indexParts(0), indexMinutes) AndAlso Integer.TryParse(indexParts(1), indexSeconds) AndAlso Integer.TryParse(indexParts(2), indexFrames) Then
                                    ' E.g. 03:10:30 gives 3 * 4500 + 10 * 75 + 30 = 14280 frames.
                                    Dim frame As Integer = indexMinutes * 60 * 75 + indexSeconds * 75 + indexFrames
                                    Select Case indexNumber
                                        Case 0
                                            currentTrack.StartFrame = frame
                                        Case 1
                                            currentTrack.Folder = currentFile
                                            ' Without an INDEX 00 the start is INDEX 01 minus any
                                            ' PREGAP.
                                            If currentTrack.StartFrame = 0 Then currentTrack.StartFrame = frame - preGapFrames
                                            currentTrack.IndexFrame = frame
                                            ' A track's length is the distance between its INDEX
                                            ' 01 and the next one, so the last track's
                                            ' LengthFrames is never set here.
                                            If previousTrack IsNot Nothing Then previousTrack.LengthFrames = currentTrack.IndexFrame - previousTrack.IndexFrame
                                    End Select
                                End If
                            End If
                    End Select
                End If
            Catch ex As Exception
                If ParseError Is Nothing Then ParseError = line
            End Try
        Next

        ' Folders are kept only if at least one track's file differs from the last FILE; otherwise
        ' all are cleared so every track uses TrackFile.
        TrackFile = currentFile
        If multipleFiles Then
            multipleFiles = False
            For trackIndex As Integer = 0 To Tracks.Count - 1
                If Tracks(trackIndex).Folder <> TrackFile Then
                    multipleFiles = True
                    Exit For
                End If
            Next
        End If
        If Not multipleFiles Then
            For trackIndex As Integer = 0 To Tracks.Count - 1
                Tracks(trackIndex).Folder = FilePath2.Empty
            Next
        End If
        Return (ParseError Is Nothing)
    End Function

    ''' <summary>
    ''' Splits on whitespace and CR; a quoted part may hold spaces, and a doubled quote inside it
    ''' stands for one quote. Once a REM line has two parts, the next unquoted part runs to the end
    ''' of the line, e.g. REM GENRE Rock Pop gives three parts with "Rock Pop" last.
    ''' </summary>
    Private Function SplitCueLine(ByVal line As String) As List(Of String)
        Dim position As Integer
        Dim ch As Char
        Dim parts As New List(Of String)
        position = 0
        Dim buffer As System.Text.StringBuilder
        Dim isRemark As Boolean = False
        buffer = New System.Text.StringBuilder(256)
        Do While position < line.Length
            ch = line(position)
            If Char.IsWhiteSpace(ch) OrElse ch = ControlChars.Cr Then
                position += 1
            Else
                buffer.Length = 0
                If ch = """"c Then
                    position += 1
                    Do While position < line.Length
                        ch = line(position)
                        If ch = """"c Then
                            position += 1
                            ' A quote that is not followed by a second quote ends the part; a
                            ' doubled quote appends one quote and skips the other.
                            If position = line.Length OrElse line(position) <> """"c Then Exit Do
                        End If
                        buffer.Append(ch)
                        position += 1
                    Loop
                    parts.Add(buffer.ToString())
                Else
                    Do
                        buffer.Append(ch)
                        position += 1
                        If position >= line.Length Then Exit Do
                        ch = line(position)
                        If (Char.IsWhiteSpace(ch) AndAlso Not isRemark) OrElse ch = ControlChars.Cr Then
                            position += 1
                            Exit Do
                        End If
                    Loop
                    parts.Add(buffer.ToString())
                    If parts.Count = 2 AndAlso String.Compare(parts(0), "REM", StringComparison.OrdinalIgnoreCase) = 0 Then isRemark = True
                End If
                If position >= line.Length Then Exit Do
            End If
        Loop
        Return parts
    End Function

    ''' <summary>
    ''' Reads lines such as CUE_TRACK03_ALBUM=Live from the source's OtherTags. The two digits after
    ''' CUE_TRACK are compared with trackIndex + 1, the field name runs from position 12 to the '=',
    ''' and an '=' past position 14 means the name has at least three characters. ALBUM sets the
    ''' album, and ARTISTSORTORDER sets the sort artist and ends the scan.
    ''' </summary>
    Private Shared Sub ApplyTrackOtherTags(ByVal sourceFile As MediaFile, ByVal trackIndex As Integer, ByVal targetFile As MediaFile)
        If sourceFile.HasTagValue(TagCode.OtherTags) Then
            Dim allLines As String() = sourceFile.GetTagValue(TagCode.OtherTags).Split(New String() {Environment.NewLine}, StringSplitOptions.None)

            For index As Integer = 0 To allLines.Length - 1
                Dim currentLine As String = allLines(index)
                Dim eqPos As Integer = currentLine.IndexOf("="c)
                If eqPos > 14 AndAlso currentLine.StartsWith("CUE_TRACK", StringComparison.OrdinalIgnoreCase) Then
                    Dim trackNumber As Integer
                    If Integer.TryParse(currentLine.Substring(9, 2), trackNumber) AndAlso trackNumber = trackIndex + 1 Then
                        Dim fieldName As String = currentLine.Substring(12, eqPos - 12)
                        If String.Compare(fieldName, "ALBUM", StringComparison.OrdinalIgnoreCase) = 0 Then
                            targetFile.SetTagValue(TagCode.Album, currentLine.Substring(eqPos + 1))
                        ElseIf String.Compare(fieldName, "ARTISTSORTORDER", StringComparison.OrdinalIgnoreCase) = 0 Then
                            targetFile.SetTagValue(TagCode.SortArtist, currentLine.Substring(eqPos + 1))
                            Exit For
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Skips tracks without an item, such as data tracks and tracks in other files, so the result
    ''' can be shorter than Tracks.
    ''' </summary>
    Public Function GetMediaItems() As List(Of MediaFile)
        Dim mediasReturned As New List(Of MediaFile)(Tracks.Count)
        For i As Integer = 0 To Tracks.Count - 1
            If Tracks(i).MediaItem IsNot Nothing Then mediasReturned.Add(Tracks(i).MediaItem)
        Next
        Return mediasReturned
    End Function

    ''' <summary>
    ''' Updates the first fileCount tracks, at most Tracks.Count, so each array needs at least that
    ''' many entries; media items that exist get the same values.
    ''' </summary>
    Public Sub UpdateTrackData(ByVal fileCount As Integer, ByVal ratings As Integer(), ByVal lastPlayTimes As Date(), ByVal playCounts As UShort(), ByVal skipCounts As UShort())
        For i As Integer = 0 To Tracks.Count - 1
            If i < fileCount Then
                Dim cueTrack As TrackRange = Tracks(i)
                cueTrack.TrackIndex = ratings(i)
                cueTrack.DiscNumber = playCounts(i)
                cueTrack.Modified = lastPlayTimes(i)
                cueTrack.SkipCount = skipCounts(i)
                ' The top bit of a skip count marks the track as disabled and is removed, e.g.
                ' 32773 becomes a disabled track with 5 skips.
                If (cueTrack.SkipCount And 32768) <> 0 Then
                    cueTrack.Enabled = False
                    cueTrack.SkipCount = CUShort(cueTrack.SkipCount And 32767)
                End If
                Dim mediaRet As MediaFile = cueTrack.MediaItem
                If mediaRet IsNot Nothing Then
                    mediaRet.SetTickedOff(cueTrack.Enabled)
                    mediaRet.SetRating(cueTrack.TrackIndex)
                    mediaRet.PlayCount = cueTrack.DiscNumber
                    mediaRet.LastPlayed = cueTrack.Modified
                    mediaRet.SkipCount = cueTrack.SkipCount
                End If
            Else
                Exit For
            End If
        Next
    End Sub

    Public Sub ApplyToMedia(ByVal sourceFile As MediaFile)
        ApplyToMediaItems(sourceFile)
    End Sub

    ''' <summary>
    ''' Copies by list position up to the shorter list, so statistics follow the index, not the
    ''' track number.
    ''' </summary>
    Public Sub CopyTrackData(ByVal previousTracks As List(Of TrackRange))
        For index As Integer = 0 To previousTracks.Count - 1
            If index >= Tracks.Count Then Exit For
            Tracks(index).Enabled = previousTracks(index).Enabled
            Tracks(index).TrackIndex = previousTracks(index).TrackIndex
            Tracks(index).Modified = previousTracks(index).Modified
            Tracks(index).DiscNumber = previousTracks(index).DiscNumber
            Tracks(index).SkipCount = previousTracks(index).SkipCount
        Next
    End Sub

    ''' <summary>
    ''' The last track returns its LengthFrames unchanged; every other track subtracts the next
    ''' track's FramesRemaining().
    ''' </summary>
    Public Function GetTrackLength(ByVal trackIndex As Integer) As Integer
        If trackIndex = Tracks.Count - 1 Then
            Return Tracks(trackIndex).LengthFrames
        Else
            Return Tracks(trackIndex).LengthFrames - Tracks(trackIndex + 1).FramesRemaining()
        End If
    End Function

    ''' <summary>
    ''' Returns the parsed text, with the mode character put back in front when the mode needs one,
    ''' so a parsed sheet is written back exactly as it was read.
    ''' </summary>
    Public Overrides Function ToString() As String
        If rawText IsNot Nothing Then
            Select Case SheetMode
                Case CueMode.None, CueMode.Standard
                    Return rawText
                Case Else
                    Return ChrW(SheetMode) & rawText
            End Select
        Else
            Return BuildSheetText()
        End If
    End Function

    ''' <summary>
    ''' Regenerates a sheet from the fields: header lines, album tags as REM lines, PERFORMER, TITLE
    ''' and FILE, then one block per track.
    ''' </summary>
    Public Function BuildSheetText() As String
        Dim result As New System.Text.StringBuilder(4096)

        If SheetMode <> CueMode.None AndAlso SheetMode <> CueMode.Standard Then result.Append(ChrW(SheetMode))

        If Not String.IsNullOrEmpty(Catalog) Then
            result.Append("CATALOG ")
            result.Append(Catalog)
            result.Append(Environment.NewLine)
        End If
        If DiscId IsNot Nothing Then
            result.Append("REM DISCID ")
            result.Append(DiscId)
            result.Append(Environment.NewLine)
        End If

        Dim genre As String = Nothing
        Dim genreSplits As String = Nothing
        Dim tagTag As TagValue2
        For Each tagTag In FileTags
            Select Case tagTag.TagId
                Case TagCode.FileReplayGain
                    result.Append("REM ")
                    ' Turns the stored "key=value" into "key value", the REM form that
                    ' ParseCueText reads back.
                    result.Append(tagTag.Value.Replace("="c, " "c))
                    result.Append(Environment.NewLine)
                Case TagCode.Year
                    result.Append("REM DATE ")
                    result.Append(tagTag.Value)
                    result.Append(Environment.NewLine)
                ' Genre is held back and written once at the end, preferring the NUL-separated
                ' GenreSplits list over splitting the genre text.
                Case TagCode.Genre
                    genre = tagTag.Value
                Case TagCode.GenreSplits
                    genreSplits = tagTag.Value
                Case Else
                    result.Append("REM ")
                    result.Append(tagTag.TagId.ToString().ToUpper)
                    result.Append(" "c)
                    result.Append(tagTag.Value)
                    result.Append(Environment.NewLine)
            End Select
        Next

        If Not String.IsNullOrEmpty(genre) Then
            Dim genreList As String()
            If String.IsNullOrEmpty(genreSplits) Then
                genreList = TextUtilities.SplitList(genre)
            Else
                genreList = genreSplits.Split(New Char(0 To 0) {}, StringSplitOptions.RemoveEmptyEntries)
            End If
            If genreList.Length > 0 Then
                result.Append("REM GENRE ")
                result.Append(TextUtilities.JoinSemicolon(genreList))
                result.Append(Environment.NewLine)
            End If
        End If

        result.Append("PERFORMER """)
        result.Append(CueTitleQuote(Performer))
        result.Append(""""c)
        result.Append(Environment.NewLine)
        result.Append("TITLE """)
        result.Append(CueTitleQuote(Title))
        result.Append(""""c)
        result.Append(Environment.NewLine)
        result.Append("FILE """)
        ' With AlbumFile set the path is written relative to its directory, otherwise only the
        ' file name; the type is MP3 for .mp3 files and WAVE for any other extension.
        result.Append(If(Not AlbumFile.IsEmpty(), TrackFile.GetRelativeTo(AlbumFile.GetDirectory()).ToString(), TrackFile.GetFileName()))
        If String.Compare(TrackFile.GetExtension(), ".mp3", StringComparison.OrdinalIgnoreCase) = 0 Then
            result.Append(""" MP3")
        Else
            result.Append(""" WAVE")
        End If
        result.Append(Environment.NewLine)

        For trackIndex As Integer = 0 To Tracks.Count - 1
            Dim track As TrackRange = Tracks(trackIndex)
            ' A data track is left out only when it is the last track.
            If track.Codec = TrackKind.Data AndAlso trackIndex = Tracks.Count - 1 Then Continue For
            ' A track with its own Folder gets its own FILE line.
            If Not track.Folder.IsEmpty() Then
                result.Append("FILE """)
                result.Append(track.Folder.GetRelativeTo(AlbumFile.GetDirectory()).ToString())
                If String.Compare(track.Folder.GetExtension(), ".mp3", StringComparison.OrdinalIgnoreCase) = 0 Then
                    result.Append(""" MP3")
                Else
                    result.Append(""" WAVE")
                End If
                result.Append(Environment.NewLine)
            End If
            result.Append("  TRACK ")
            ' Tracks are numbered by list order from 01, not by their parsed Position.
            result.Append((trackIndex + 1).ToString("00"))
            If track.Codec <> TrackKind.Data Then
                result.Append(" AUDIO")
            Else
                result.Append(" MODEx/2xxx")
            End If
            result.Append(Environment.NewLine)
            result.Append("    TITLE """)
            result.Append(CueTitleQuote(track.Artist))
            result.Append(""""c)
            result.Append(Environment.NewLine)

            ' PERFORMER is written for a track only when it differs from the album performer,
            ' ignoring case.
            If Not String.IsNullOrEmpty(track.Title) AndAlso String.Compare(track.Title, Performer, StringComparison.OrdinalIgnoreCase) <> 0 Then
                result.Append("    PERFORMER """)
                result.Append(CueTitleQuote(track.Title))
                result.Append(""""c)
                result.Append(Environment.NewLine)
            End If
            For Each splitItemTag As TagValue2 In track.Tags
                If splitItemTag.TagId = TagCode.FileReplayGain Then
                    result.Append("    REM ")
                    result.Append(splitItemTag.Value.Replace("="c, " "c))
                    result.Append(Environment.NewLine)
                End If
            Next
            ' The first track gets INDEX 00 at zero when its INDEX 01 is later than zero; other
            ' tracks get INDEX 00 only when their start time is positive and before INDEX 01.
            If trackIndex = 0 AndAlso track.GetEndTime()._milliseconds > 0 Then
                result.Append("    INDEX 00 00:00:00")
                result.Append(Environment.NewLine)
            ElseIf track.GetStartTime() > 0 AndAlso track.GetEndTime()._milliseconds > track.GetStartTime()._milliseconds Then
                Dim indexPt0 As PlaybackTime = track.GetStartTime()
                result.Append("    INDEX 00 ")
                result.Append((indexPt0._milliseconds \ 60000).ToString("00"))
                result.Append(":")
                result.Append((indexPt0._milliseconds \ 1000 Mod 60).ToString("00"))
                result.Append(":")
                ' Milliseconds become a frame count that always stays between 0 and 74, e.g. 61500
                ' ms gives 01:01:37 since (500 * 75 + 74) \ 1000 = 37.
                result.Append((((indexPt0._milliseconds Mod 1000) * 75 + 74) \ 1000).ToString("00"))
                result.Append(Environment.NewLine)
            End If
            result.Append("    INDEX 01 ")
            Dim indexPt1 As PlaybackTime = track.GetEndTime()
            result.Append((indexPt1._milliseconds \ 60000).ToString("00"))
            result.Append(":")
            result.Append((indexPt1._milliseconds \ 1000 Mod 60).ToString("00"))
            result.Append(":")
            result.Append((((indexPt1._milliseconds Mod 1000) * 75 + 74) \ 1000).ToString("00"))
            result.Append(Environment.NewLine)
        Next
        Return result.ToString()
    End Function

    ''' <summary>
    ''' Double quotes become apostrophes because the writer has no escaping and a quote would end
    ''' the value early; null or empty input is returned as is.
    ''' </summary>
    Private Function CueTitleQuote(ByVal tagValue As String) As String
        If String.IsNullOrEmpty(tagValue) Then
            Return tagValue
        Else
            Return tagValue.Replace(""""c, "'"c)
        End If
    End Function
End Class
