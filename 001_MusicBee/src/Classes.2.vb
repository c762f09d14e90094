' Holds the per-track codec and tag record used elsewhere, and AccurateRip verification of ripped
' CD audio. The verification path works like this. DownloadAccurateRipEntries derives the disc ids
' from the drive's cue sheet and downloads the matching database entries. MatchTracks then uses
' the private OffsetCorrelator to read the ripped audio and build checksum tables, and compares
' them with each entry. A key-filtering combo box, an exception type for tree-node parsing and
' unconfigured tags, and a sort-order attribute complete the file.
Imports System.IO
Imports System.Net
Imports System.Text

''' <summary>
''' Per-track record with a tag list keyed by EncodingPreset, plus a lazily resolved source path
''' that is guarded by a lock.
''' </summary>
Friend NotInheritable Class TrackInfo
    Public Codec As AudioFormat
    Public Name As String = Nothing
    Public IsLossless As Boolean = False
    Public FilePath As String = Nothing
    Public Tags As New List(Of AlbumTrack)
    Public IsModified As Boolean = False
    Public OutputFolder As FilePath2 = FilePath2.Empty
    Public Extension As String = Nothing
    Public Arguments As String = Nothing
    Public Settings As String = Nothing
    Public Description As String = Nothing
    Public SourcePath As FilePath2 = FilePath2.Empty
    ''' <summary>
    ''' Set once GetCachedSource has resolved _CachedSource. Clearing it through ClearCache makes
    ''' the next call resolve again.
    ''' </summary>
    Private _IsSourceCached As Boolean = False
    Private _CachedSource As FilePath2

    Public Sub ClearCache()
        Me._IsSourceCached = False
    End Sub

    Public Function IsSupportedCodec() As Boolean
        Select Case Me.Codec
            Case AudioFormat.Flac, AudioFormat.WavPack, AudioFormat.Tak, AudioFormat.Wave, AudioFormat.Alac
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' A Wave codec always qualifies. Any other codec qualifies only when this record is flagged
    ''' lossless and the looked-up codec entry is also lossless. Otherwise, including when the
    ''' lookup fails, the result is False.
    ''' </summary>
    Public Function IsWaveCompatible() As Boolean
        Dim Info As TrackInfo = Nothing
        If Me.Codec = AudioFormat.Wave Then
            Return True
        ElseIf Me.IsLossless AndAlso CodecLookup.TryGetCodec(Me.Codec, Info) Then
            Return Info.IsLossless
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Copies only Codec and SourcePath and a per-tag Clone of every tag. Name, paths, flags, the
    ''' other string fields and the source cache all start at their defaults in the copy.
    ''' </summary>
    Public Function Clone() As TrackInfo
        Dim Result As New TrackInfo With {.Codec = Me.Codec, .SourcePath = Me.SourcePath}
        For Each Tag As AlbumTrack In Me.Tags
            Result.Tags.Add(Tag.Clone())
        Next
        Return Result
    End Function

    ''' <summary>
    ''' The first call resolves SourcePath through TempFiles.ResolveCodec and stores the result.
    ''' Later calls return the stored value until ClearCache runs. The lock on the instance stops
    ''' two threads from resolving it at the same time.
    ''' </summary>
    Public Function GetCachedSource() As FilePath2
        SyncLock Me
            If Not Me._IsSourceCached Then
                Me._IsSourceCached = True
                Me._CachedSource = TempFiles.ResolveCodec(CStr(Me.SourcePath), True)
            End If
        End SyncLock
        Return Me._CachedSource
    End Function

    ''' <summary>
    ''' Linear search that returns the Value of the first tag whose Key matches. It returns an empty
    ''' string, not Nothing, when no tag matches.
    ''' </summary>
    Public Function GetTagValue(ByVal key As EncodingPreset) As String
        For Each Tag As AlbumTrack In Me.Tags
            If Tag.Key = key Then Return Tag.Value
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Updates the first tag with this key in place. Only when no tag matches does it append a new
    ''' AlbumTrack, which takes the record's Codec and LicenseTier.None.
    ''' </summary>
    Public Sub SetTagValue(ByVal key As EncodingPreset, ByVal value As String, ByVal extra As String)
        For Each Tag As AlbumTrack In Me.Tags
            If Tag.Key = key Then
                Tag.Value = value
                Tag.Extra = extra
                Return
            End If
        Next
        Me.Tags.Add(New AlbumTrack(Me.Codec, LicenseTier.None, key, value, extra))
    End Sub

    ''' <summary>
    ''' Upsert like SetTagValue, but for the encoding details. Each element of Tags is converted to
    ''' AudioFormatInfo as it is enumerated, and a missing key appends a new AudioFormatInfo built
    ''' from the record's Codec.
    ''' </summary>
    Public Sub SetTagDetails(ByVal key As EncodingPreset, ByVal tier As LicenseTier, ByVal bitrateKind As BitrateKind, ByVal quality As Integer, ByVal sampleRate As Integer, ByVal channels As ChannelMode)
        For Each Info As AudioFormatInfo In Me.Tags
            If Info.Key = key Then
                Info.Tier = tier
                Info.BitrateMode = bitrateKind
                Info.Quality = quality
                Info.SampleRate = sampleRate
                Info.ChannelMode = channels
                Return
            End If
        Next
        Me.Tags.Add(New AudioFormatInfo(Me.Codec, tier, key, bitrateKind, quality, sampleRate, channels))
    End Sub

    ''' <summary>
    ''' Same search as GetTagValue, but it returns the matching tag's Extra, or an empty string.
    ''' </summary>
    Public Function GetTagExtra(ByVal key As EncodingPreset) As String
        For Each Tag As AlbumTrack In Me.Tags
            If Tag.Key = key Then Return Tag.Extra
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Returns the first tag with the key, or Nothing, so callers can modify the tag object
    ''' directly.
    ''' </summary>
    Public Function FindTag(ByVal key As EncodingPreset) As AlbumTrack
        For Each Tag As AlbumTrack In Me.Tags
            If Tag.Key = key Then Return Tag
        Next
        Return Nothing
    End Function

    Public Overrides Function ToString() As String
        Return Me.Name
    End Function
End Class

''' <summary>
''' Talks to the AccurateRip web service and computes the per-track checksums compared against it.
''' </summary>
Friend NotInheritable Class AccurateRipClient
    ''' <summary>
    ''' Looks up a drive's read offset in the downloaded offset table. It returns 0 when the name is
    ''' not found and Integer.MinValue when the download or parse throws. Integer.MinValue is the
    ''' same value MatchTracks treats as an unknown drive offset.
    ''' </summary>
    Public Shared Function GetDriveOffset(ByVal driveName As String) As Integer
        Dim Result As Integer
        ' Entry names occupy 33 bytes, so the name is cut to 32 characters. Spaces are removed
        ' from both sides of the comparison, so differences in spacing do not matter.
        If driveName.Length > 32 Then driveName = driveName.Substring(0, 32)
        driveName = driveName.Replace(" ", "")
        Try
            Dim Requester As New HttpRequester()
            Using Source As Stream = Requester.PostStream(CType("http://www.accuraterip.com/accuraterip/DriveOffsets.bin", FilePath2))
                Using Reader As New BinaryReader(Source)
                    Dim NameBuffer(32) As Byte
                    Dim Position As Integer
                    Dim EntryName As String
                    Dim Skipped(33) As Byte
                    Dim Length As Integer = CInt(Source.Length)
                    Position = 0
                    Do
                        ' Each record is a 16-bit offset, a 33-byte name and 34 skipped bytes, 69
                        ' bytes in all. Position advances by the same 69 (33+1+34+1), so a
                        ' 690-byte table is read as 10 records.
                        Dim Offset As Integer = Reader.ReadInt16()
                        Reader.Read(NameBuffer, 0, 33)
                        Reader.Read(Skipped, 0, 34)
                        EntryName = Nothing
                        ' Scans backwards for the last non-zero byte, so trailing zero padding is
                        ' dropped before the ASCII decode.
                        For Index As Integer = 32 To 0 Step -1
                            If NameBuffer(Index) <> 0 Then
                                EntryName = Encoding.ASCII.GetString(NameBuffer, 0, Index + 1).Replace(" ", "")
                                ' Only the first non-zero byte from the end is examined. A
                                ' mismatch leaves the scan for this record, and a match returns
                                ' the record's offset at once.
                                If String.Compare(driveName, EntryName, StringComparison.OrdinalIgnoreCase) <> 0 Then Exit For
                                Return Offset
                            End If
                        Next
                        Position += 33 + 1 + 34 + 1
                    Loop While Position < Length
                End Using
            End Using
        Catch ex As Exception
            Result = Integer.MinValue
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Matches all audio tracks of the disc, signalled by the track index -1.
    ''' </summary>
    Public Shared Function MatchTracks(ByVal drive As CdDrive, ByVal cue As CueSheet, ByVal entries As List(Of LabelledRange)) As CacheRecord
        Return MatchTracks(drive, cue, -1, entries)
    End Function

    ''' <summary>
    ''' Returns Nothing when there are no entries to compare, or when reading the audio or
    ''' correlating throws. Otherwise it returns the best entry's match at offset 0.
    ''' </summary>
    Public Shared Function MatchTracks(ByVal drive As CdDrive, ByVal cue As CueSheet, ByVal trackIndex As Integer, ByVal entries As List(Of LabelledRange)) As CacheRecord
        Dim Result As CacheRecord
        If entries Is Nothing OrElse entries.Count = 0 Then
            Result = Nothing
        Else
            Try
                ' A known drive read offset makes the correlator compute only the offset-0 column
                ' instead of every offset in the search range.
                Dim HasOffset As Boolean = Not (drive.ReadOffset = Integer.MinValue)
                Dim Correlator As New OffsetCorrelator()
                Correlator.Compute(cue, trackIndex, HasOffset)
                Result = MatchTracks(entries, Correlator, 0)
            Catch ex As Exception
                Result = Nothing
            End Try
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Picks the database entry that agrees best with the computed checksums. The result keeps the
    ''' first entry's label and header values, whichever entry wins.
    ''' </summary>
    Private Shared Function MatchTracks(ByVal entries As List(Of LabelledRange), ByVal correlator As OffsetCorrelator, ByVal offset As Integer) As CacheRecord
        Dim Result As New CacheRecord(entries(0).Label, entries(0).Start, entries(0).[End], entries(0).Duration, offset)
        Dim BestMatches As Integer = 0
        Dim BestPartial As Integer = 0
        Dim BestKeys As List(Of SortKey) = Nothing
        Dim LastKeys As List(Of SortKey) = Nothing
        For EntryIndex As Integer = 0 To entries.Count - 1
            Dim Entry As LabelledRange = entries(EntryIndex)
            Dim Matches As Integer = 0
            Dim PartialMatches As Integer = 0
            Dim Keys As New List(Of SortKey)
            For TrackIndex As Integer = 0 To correlator.Tracks.Count - 1
                ' Track numbers are 1-based, while an entry's Items are indexed from 0. Track 3
                ' therefore compares with Items(2), and the SortKey stores the number 3 again.
                Dim Position As Integer = correlator.Tracks(TrackIndex).Position - 1
                If correlator.GetForwardSum(TrackIndex, offset) = Entry.Items(Position).Crc Then
                    Matches += 1
                    Keys.Add(New SortKey(Position + 1, correlator.GetForwardSum(TrackIndex, offset), MatchKind.Matched, Entry.Items(Position).Confidence))
                ElseIf correlator.GetReverseSum(TrackIndex, offset) = Entry.Items(Position).FrameCrc Then
                    PartialMatches += 1
                    Keys.Add(New SortKey(Position + 1, correlator.GetForwardSum(TrackIndex, offset), MatchKind.OffsetMatched, Entry.Items(Position).Confidence))
                Else
                    Keys.Add(New SortKey(Position + 1, correlator.GetForwardSum(TrackIndex, offset), MatchKind.NotMatched, 0))
                End If
            Next
            ' AndAlso binds tighter than OrElse here. An entry wins with more full matches, or
            ' with equal full matches and more partial matches. An entry in which every track
            ' matches ends the search early.
            If Matches > BestMatches OrElse Matches = BestMatches AndAlso PartialMatches > BestPartial Then
                BestMatches = Matches
                BestPartial = PartialMatches
                BestKeys = Keys
                If Matches = correlator.Tracks.Count Then Exit For
            End If
            LastKeys = Keys
        Next
        Result.Matches = BestMatches
        Result.Misses = BestPartial
        ' If no entry ever beat zero full and zero partial matches, the items of the last entry
        ' examined are reported instead.
        If BestKeys Is Nothing Then
            Result.Items = LastKeys
        Else
            Result.Items = BestKeys
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Builds the two AccurateRip disc ids from the cue sheet, downloads that disc's database file
    ''' and parses it into one LabelledRange per stored entry. Only a WebException is turned into
    ''' Nothing.
    ''' </summary>
    Public Shared Function DownloadAccurateRipEntries(ByVal drive As CdDrive) As List(Of LabelledRange)
        Dim Cue As CueSheet = drive.GetCueSheet()
        Dim DiscId1 As UInteger = 0UI
        Dim DiscId2 As UInteger = 0UI
        Dim TrackCount As Integer = 0
        For Index As Integer = 0 To Cue.Tracks.Count - 1
            Dim Track As TrackRange = Cue.Tracks(Index)
            ' Only tracks with codec 0 are counted, and they are the same tracks that
            ' OffsetCorrelator treats as audio. Id 1 sums the start sectors. Id 2 sums each start
            ' sector times its track number, with a start of 0 counted as 1.
            If Track.Codec = 0 Then
                TrackCount += 1
                Dim TrackOffset As UInteger = CUInt(Track.StartSector)
                DiscId1 += TrackOffset
                If TrackOffset = 0 Then
                    DiscId2 += CUInt(Track.Position)
                Else
                    DiscId2 += TrackOffset * CUInt(Track.Position)
                End If
            End If
        Next
        ' The lead-out joins both sums as an extra entry numbered one past the last track. For
        ' example, tracks starting at 0 and 15000 with a lead-out at 30000 give id1 = 45000 and
        ' id2 = 1 + 30000 + 90000 = 120001.
        Dim LeadOut As UInteger = CUInt(Cue.GetOffset())
        DiscId1 += LeadOut
        If LeadOut = 0 Then
            DiscId2 += CUInt(TrackCount + 1)
        Else
            DiscId2 += CUInt(LeadOut * (TrackCount + 1))
        End If
        Dim DiscTitle As String = drive.GetDiscTitle()
        ' The disc title must contain a '+'. Only the text before the first '+' is kept and used
        ' as the third part of the label and file name.
        DiscTitle = DiscTitle.Substring(0, DiscTitle.IndexOf("+"c))
        Dim Label As String = String.Format("{0:x8}-{1:x8}-{2}", DiscId1, DiscId2, DiscTitle)
        ' The three directory levels are the lowest three hex digits of id1, lowest first. With
        ' id1 = 45000 (0xAFC8) and two tracks, the path is
        ' 8/c/f/dBAR-002-0000afc8-0001d4c1-...bin.
        Dim Address As New FilePath2(String.Format("http://www.accuraterip.com/accuraterip/{0:x}/{1:x}/{2:x}/dBAR-{3:d3}-{4:x8}-{5:x8}-{6:x8}.bin", DiscId1 And 15, (DiscId1 >> 4) And 15, (DiscId1 >> 8) And 15, TrackCount, DiscId1, DiscId2, DiscTitle))
        Dim Requester As New HttpRequester()
        Dim Entries As New List(Of LabelledRange)
        Dim Result As List(Of LabelledRange)
        Try
            Using Source As Stream = Requester.PostStream(Address)
                Using Reader As New BinaryReader(Source)
                    Dim Header(12) As Byte
                    Do
                        ' Each entry is a 13-byte header: a track-count byte, then three 32-bit
                        ' values at bytes 1, 5 and 9. A read of zero bytes means the end of the
                        ' stream.
                        If Reader.Read(Header, 0, 13) = 0 Then Exit Do
                        ' The header's first byte, stored in Position, sets how many 9-byte track
                        ' records follow. Each track record is one byte and two 32-bit values.
                        Dim Entry As New LabelledRange With {.Label = Label, .Position = Header(0), .Start = BitConverter.ToUInt32(Header, 1), .[End] = BitConverter.ToUInt32(Header, 5), .Duration = BitConverter.ToUInt32(Header, 9)}
                        For Index As Integer = 0 To Entry.Position - 1
                            If Reader.Read(Header, 0, 9) = 0 Then Exit For
                            Entry.Items.Add(New PositionInfo(Header(0), BitConverter.ToUInt32(Header, 1), BitConverter.ToUInt32(Header, 5)))
                        Next
                        Entries.Add(Entry)
                    Loop
                End Using
            End Using
            Result = Entries
        Catch ex As WebException
            Result = Nothing
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Reads the ripped audio once and accumulates, for each track and for each candidate read
    ''' offset, the weighted checksums that MatchTracks compares with the database.
    ''' </summary>
    Private NotInheritable Class OffsetCorrelator
        Public Tracks As List(Of TrackRange)
        Private _Count As Integer
        Private _OffsetKnown As Boolean
        ''' <summary>
        ''' Column c holds the sums for read offset 2939 - c. Column 2939 is offset 0, and offsets
        ''' -2939 to 2939 fill columns 5878 down to 0.
        ''' </summary>
        Private _ForwardSums As UInteger(,)
        Private _ReverseSums As UInteger(,)

        Public Function GetForwardSum(ByVal trackIndex As Integer, ByVal offset As Integer) As UInteger
            Return Me._ForwardSums(trackIndex, 2939 - offset)
        End Function

        Public Function GetReverseSum(ByVal trackIndex As Integer, ByVal offset As Integer) As UInteger
            Return Me._ReverseSums(trackIndex, 2939 - offset)
        End Function

        ''' <summary>
        ''' Correlates only the track at cue index 1.
        ''' </summary>
        Public Sub Compute(ByVal cue As CueSheet, ByVal offsetKnown As Boolean)
            Me.Compute(cue, 1, offsetKnown)
        End Sub

        ''' <summary>
        ''' trackIndex is an index into cue.Tracks, with -1 meaning every audio track. The checksum
        ''' loops below use positions within Tracks, not this index.
        ''' </summary>
        Public Sub Compute(ByVal cue As CueSheet, ByVal trackIndex As Integer, ByVal offsetKnown As Boolean)
            Me._OffsetKnown = offsetKnown
            Dim AudioTracks As New List(Of TrackRange)
            For Index As Integer = 0 To cue.Tracks.Count - 1
                If cue.Tracks(Index).Codec = 0 Then AudioTracks.Add(cue.Tracks(Index))
            Next
            Dim FirstTrack As Integer = AudioTracks(0).Position
            Dim LastTrack As Integer = AudioTracks(AudioTracks.Count - 1).Position
            If trackIndex = -1 Then
                Me.Tracks = AudioTracks
            Else
                ' A single selected track leaves no neighbours in Tracks. Sums that would fall
                ' into a neighbouring track are therefore folded back onto index 0 or onto the
                ' last index, as clamped in CalculatePrev.
                Me.Tracks = New List(Of TrackRange) From {cue.Tracks(trackIndex)}
            End If
            Me._Count = Me.Tracks.Count
            Me._ForwardSums = New UInteger(Me._Count - 1, 5879) {}
            Me._ReverseSums = New UInteger(Me._Count - 1, 5879) {}
            ' 16384 stereo frames of two 16-bit values take exactly the 65536 bytes of Data, so
            ' one block copy fills the frame array.
            Dim Samples As UShort(,) = New UShort(16383, 1) {}
            Dim Data As Byte() = New Byte(65535) {}
            Dim Input As Stream
            ' The whole-disc file is used when every track is read or when the selected track is
            ' the first. Otherwise the selected track's own file in Folder is used.
            If trackIndex = -1 OrElse Me.Tracks(0).Position = FirstTrack Then
                Input = DeviceRegistry.OpenFile(cue.TrackFile, FileOptions.SequentialScan)
            Else
                Input = DeviceRegistry.OpenFile(Me.Tracks(0).Folder, FileOptions.SequentialScan)
            End If
            Try
                ' Skips a 44-byte header before the sample data.
                Input.Read(Data, 0, 44)
                ' 588 samples per sector converts the first track's start sector to a sample
                ' position. The bytes up to it are skipped, four per stereo sample, only when the
                ' cue is enabled.
                Dim SamplePosition As Integer = cue.Tracks(0).StartSector * 588
                If cue.Enabled Then
                    For ByteIndex As Integer = 0 To SamplePosition * 4 - 1
                        Input.ReadByte()
                    Next
                End If
                For Current As Integer = 0 To Me._Count - 1
                    Dim Track As TrackRange = Me.Tracks(Current)
                    ' A later track with its own file replaces the current stream. Tracks without
                    ' one continue reading the same stream.
                    If Current > 0 AndAlso Not Track.Folder.IsEmpty() Then
                        Input.Close()
                        Input = DeviceRegistry.OpenFile(Track.Folder, FileOptions.SequentialScan)
                        Input.Read(Data, 0, 44)
                    End If
                    ' When one track is correlated, its own start sector sets the position, so
                    ' TrackOffset below starts at 0.
                    If trackIndex <> -1 Then
                        SamplePosition = Track.StartSector * 588
                    End If
                    Dim SampleCount As Integer = Track.GetSampleCount()
                    Dim Remaining As Integer = SampleCount
                    Do While Remaining > 0
                        Dim BytesRead As Integer
                        ' Reads a full buffer, or only the bytes left in this track, so that a
                        ' chunk never crosses into the next track. A zero-byte read ends the track
                        ' early.
                        If Remaining * 4 >= Data.Length Then
                            BytesRead = Input.Read(Data, 0, Data.Length)
                        Else
                            BytesRead = Input.Read(Data, 0, Remaining * 4)
                        End If
                        If BytesRead = 0 Then
                            Exit Do
                        End If
                        Dim SamplesRead As Integer = BytesRead \ 4
                        Buffer.BlockCopy(Data, 0, Samples, 0, BytesRead)
                        ' TrackOffset is the index within the track of the first sample in this
                        ' chunk.
                        Dim TrackOffset As Integer = SamplePosition - Track.StartSector * 588
                        Dim LeadEnd As Integer, TailStart As Integer, PreviousLength As Integer
                        ' The head of a track is the first 5880 samples for the first disc track
                        ' and the first 2940 for any other. PreviousLength is the sample count
                        ' that negative shifts wrap into.
                        If Track.Position = FirstTrack Then
                            LeadEnd = Math.Min(SamplesRead, Math.Max(0, 5880 - TrackOffset))
                            PreviousLength = Me.Tracks(0).StartSector * 588
                        Else
                            LeadEnd = Math.Min(SamplesRead, Math.Max(0, 2940 - TrackOffset))
                            If trackIndex <> -1 Then
                                PreviousLength = Integer.MaxValue
                            Else
                                PreviousLength = Me.Tracks(Current - 1).GetSampleCount()
                            End If
                        End If
                        ' The tail is the last 5880 samples of the disc's last track or the last
                        ' 2940 of any other, and never starts before the head ends.
                        If Track.Position = LastTrack Then
                            TailStart = Math.Min(SamplesRead, Math.Max(LeadEnd, Track.GetSampleCount() - TrackOffset - 5880))
                        Else
                            TailStart = Math.Min(SamplesRead, Math.Max(LeadEnd, Track.GetSampleCount() - TrackOffset - 2940))
                        End If
                        ' Every chunk is split into head, middle and tail. With a chunk of 16384
                        ' samples at offset 0 of a long first track, the head is 0 to 5880, the
                        ' middle is 5880 to 16384, and the tail is empty.
                        If Track.Position = FirstTrack Then
                            Me.Calculate(Samples, 0, LeadEnd, Current, TrackOffset, PreviousLength, SampleCount)
                        Else
                            Me.CalculatePrev(Samples, 0, LeadEnd, Current, TrackOffset, PreviousLength, SampleCount)
                        End If
                        ' The middle segment cannot shift out of the track at any tested offset,
                        ' so it takes the cheaper CalculateLeadIn path.
                        If TailStart > LeadEnd Then
                            Me.CalculateLeadIn(Samples, LeadEnd, TailStart - LeadEnd, Current, TrackOffset + LeadEnd)
                        End If
                        If Track.Position = LastTrack Then
                            Me.Calculate(Samples, TailStart, SamplesRead - TailStart, Current, TrackOffset + TailStart, PreviousLength, SampleCount)
                        Else
                            Me.CalculatePrev(Samples, TailStart, SamplesRead - TailStart, Current, TrackOffset + TailStart, PreviousLength, SampleCount)
                        End If
                        Remaining -= SamplesRead
                        SamplePosition += SamplesRead
                    Loop
                Next
            Finally
                Input.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Edge path for the disc's first and last tracks. Each sample is added, for each tested
        ''' offset, to the forward sum weighted by its 1-based shifted position. Shifts that leave
        ''' the track are moved into the neighbouring track.
        ''' </summary>
        Private Sub Calculate(ByVal samples As UShort(,), ByVal start As Integer, ByVal count As Integer, ByVal trackIndex As Integer, ByVal trackOffset As Integer, ByVal previousLength As Integer, ByVal trackLength As Integer)
            Dim FirstOffset As Integer
            Dim LastOffset As Integer
            If Me._OffsetKnown Then
                FirstOffset = 0
                LastOffset = 0
            Else
                FirstOffset = -2939
                LastOffset = 2939
            End If
            For SampleIndex As Integer = start To start + count - 1
                Dim Position As Integer = trackOffset + SampleIndex - start
                Dim Sample As UInteger = samples(SampleIndex, 0) + (CUInt(samples(SampleIndex, 1)) << 16)
                For Offset As Integer = FirstOffset To LastOffset
                    Dim Target As Integer = trackIndex
                    Dim Shifted As Integer = Position - Offset
                    ' In the first correlated track, shifted positions below 2939 are left out of
                    ' every sum.
                    If Shifted >= 2939 OrElse trackIndex <> 0 Then
                        If Shifted < 0 Then
                            Target -= 1
                            Shifted += previousLength
                        Else
                            ' The last 2940 shifted positions of the final correlated track are
                            ' left out, matching the exclusion at the disc start.
                            If Shifted >= trackLength - 2940 AndAlso trackIndex = Me._Count - 1 Then Continue For
                            If Shifted >= trackLength Then
                                Target += 1
                                Shifted -= trackLength
                            End If
                        End If
                        Me._ForwardSums(Target, 2939 - Offset) += Sample * CUInt(Shifted + 1)
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' Used for samples that stay inside their track at any tested offset. It also collects the
        ''' reverse sums from a window near track position 264600.
        ''' </summary>
        Private Sub CalculateLeadIn(ByVal samples As UShort(,), ByVal start As Integer, ByVal count As Integer, ByVal trackIndex As Integer, ByVal trackOffset As Integer)
            ' The window spans 261661 to 268127, which is 264600 minus 2939 up to 264600 plus 588
            ' plus 2939. It is clipped to this segment.
            Dim RangeStart As Integer = Math.Min(count, Math.Max(0, 261661 - trackOffset))
            Dim RangeEnd As Integer = Math.Min(count, Math.Max(0, 268127 - trackOffset))
            If RangeStart < RangeEnd Then
                For SampleIndex As Integer = RangeStart To RangeEnd - 1
                    Dim Sample As UInteger = samples(SampleIndex, 0) + (CUInt(samples(SampleIndex, 1)) << 16)
                    ' Multiplier minus the offset runs from 1 to 588. For each offset, the reverse
                    ' sum therefore weights the 588 samples starting at shifted position 264600 by
                    ' their 1-based place in that run.
                    Dim Multiplier As Integer = trackOffset + SampleIndex - 264600 + 1
                    Dim FirstOffset As Integer = Math.Max(-2939, Multiplier - 588)
                    Dim LastOffset As Integer = Math.Min(Multiplier - 1, 2939)
                    If Me._OffsetKnown Then
                        If FirstOffset <= 0 AndAlso LastOffset >= 0 Then
                            Me._ReverseSums(trackIndex, 2939) += Sample * CUInt(Multiplier)
                        End If
                    Else
                        For Offset As Integer = FirstOffset To LastOffset
                            Me._ReverseSums(trackIndex, 2939 - Offset) += Sample * CUInt(Multiplier - Offset)
                        Next
                    End If
                Next
            End If
            ' Total and Weighted allow all 5879 offset columns to be filled with one multiply per
            ' sample. Weighted starts at the weight for offset -2939, which is position plus 2940.
            ' Moving one column down lowers every weight by 1, so Total is subtracted once per
            ' column.
            Dim Weighted As UInteger = 0UI
            Dim Total As UInteger = 0UI
            trackOffset += 2940
            For SampleIndex As Integer = start To start + count - 1
                Dim Sample As UInteger = samples(SampleIndex, 0) + (CUInt(samples(SampleIndex, 1)) << 16)
                Total += Sample
                Weighted += Sample * CUInt(trackOffset + SampleIndex - start)
            Next
            ' With a known offset, subtracting Total 2939 times turns each weight into position
            ' plus 1, the offset-0 weight that Calculate also uses.
            If Me._OffsetKnown Then
                For Counter As Integer = 5878 To 2940 Step -1
                    Weighted -= Total
                Next
                Me._ForwardSums(trackIndex, 2939) += Weighted
                Return
            End If
            For Column As Integer = 5878 To 0 Step -1
                Me._ForwardSums(trackIndex, Column) += Weighted
                Weighted -= Total
            Next
        End Sub

        ''' <summary>
        ''' Edge path for tracks that are neither first nor last. The offset columns of each sample
        ''' split into three ranges. Those before SplitStart shift into the previous track, those
        ''' before SplitEnd stay in this track, and the rest shift into the next one. Each range is
        ''' filled with weights that rise by one sample per column.
        ''' </summary>
        Private Sub CalculatePrev(ByVal samples As UShort(,), ByVal start As Integer, ByVal count As Integer, ByVal trackIndex As Integer, ByVal trackOffset As Integer, ByVal previousLength As Integer, ByVal trackLength As Integer)
            Dim PreviousTrack As Integer
            ' At either end of Tracks, the neighbour index is clamped to the track itself.
            If trackIndex = 0 Then
                PreviousTrack = 0
            Else
                PreviousTrack = trackIndex - 1
            End If
            Dim NextTrack As Integer
            If trackIndex = Me._Count - 1 Then
                NextTrack = Me._Count - 1
            Else
                NextTrack = trackIndex + 1
            End If
            For SampleIndex As Integer = start To start + count - 1
                Dim Position As Integer = trackOffset + SampleIndex - start
                Dim Sample As UInteger = samples(SampleIndex, 0) + (CUInt(samples(SampleIndex, 1)) << 16)
                ' Column c shifts the sample to position + c - 2939. It falls before the track
                ' when c < 2939 - position, and after the track when c >= 2939 + trackLength -
                ' position.
                Dim SplitStart As Integer = Math.Max(0, 2939 - Position)
                Dim SplitEnd As Integer = Math.Min(5879, 2939 + trackLength - Position)

                ' In column 0, the previous track sees the sample at previousLength + position -
                ' 2939, so its 1-based weight is previousLength + 1 - SplitStart. CLng keeps that
                ' sum from overflowing when previousLength is Integer.MaxValue.
                Dim Sum As UInteger = Sample * CUInt(CLng(previousLength) + 1 - SplitStart)
                If Me._OffsetKnown Then
                    If SplitStart - 1 >= 2939 Then
                        For Counter As Integer = 0 To 2939
                            Sum += Sample
                        Next
                        Me._ForwardSums(PreviousTrack, 2939) += Sum
                    End If
                Else
                    For Column As Integer = 0 To SplitStart - 1
                        Me._ForwardSums(PreviousTrack, Column) += Sum
                        Sum += Sample
                    Next
                End If

                ' The first column that stays in this track has weight 1 when the split is above
                ' zero. Otherwise it has weight position - 2938.
                Sum = Sample * CUInt(Math.Max(1, Position - 2940 + 2))
                If Me._OffsetKnown Then
                    If SplitEnd - 1 >= 2939 Then
                        For Column As Integer = SplitStart To 2938
                            Sum += Sample
                        Next
                        Me._ForwardSums(trackIndex, 2939) += Sum
                    End If
                Else
                    For Column As Integer = SplitStart To SplitEnd - 1
                        Me._ForwardSums(trackIndex, Column) += Sum
                        Sum += Sample
                    Next
                End If

                ' The first column past the track end is position 0 of the next track, so its
                ' weight starts at 1.
                Sum = Sample
                If Me._OffsetKnown Then
                    If SplitEnd <= 2939 Then
                        For Column As Integer = SplitEnd To 2938
                            Sum += Sample
                        Next
                        Me._ForwardSums(NextTrack, 2939) += Sum
                    End If
                Else
                    For Column As Integer = SplitEnd To 5878
                        Me._ForwardSums(NextTrack, Column) += Sum
                        Sum += Sample
                    Next
                End If
            Next
        End Sub
    End Class
End Class

''' <summary>
''' Combo box that exposes the base class's input key and character tests through one public check.
''' </summary>
Friend NotInheritable Class KeyAwareComboBox
    Inherits ComboBox
    Public Function IsInputKeyAllowed(ByVal keyCode As Keys) As Boolean
        If MyBase.IsInputKey(keyCode) Then Return True
        ' With Shift held, the low 16 bits are tested as a character. Any other modifier flag lies
        ' at or above 0x10000, and such a key is rejected unless IsInputKey already accepted it.
        If (keyCode And Keys.Shift) = Keys.Shift Then Return MyBase.IsInputChar(ChrW(CInt(keyCode) And 65535))
        If CInt(keyCode) >= &H10000 Then Return False
        Return MyBase.IsInputChar(ChrW(CInt(keyCode)))
    End Function
End Class

''' <summary>
''' Carries either a node-level error with its line and column, or a list of tags that are not
''' configured. HasUnconfiguredTags tells the two apart, and Line and Column stay 0 for the tag
''' case.
''' </summary>
Friend NotInheritable Class NodeException
    Inherits Exception
    Public ReadOnly HasUnconfiguredTags As Boolean
    Public ReadOnly Line As Integer
    Public ReadOnly Column As Integer
    Public Sub New(ByVal nodeName As String, ByVal message As String, ByVal lineNumber As Integer, ByVal columnNumber As Integer)
        MyBase.New(String.Concat(message, Environment.NewLine, Localiser.GetText("TM.msg.node", "@node: "), nodeName))
        Me.Line = lineNumber
        Me.Column = columnNumber
    End Sub
    ''' <summary>
    ''' Lists the tags in sorted order after the localised explanation. Any null characters in the
    ''' joined text become "; ".
    ''' </summary>
    Public Sub New(ByVal tags As HashSet(Of String))
        MyBase.New(String.Concat(Localiser.GetText("TM.msg.TftanciM", "The following tags are not configured in MusicBee - the nodes using these tags will not be displayed:"), Environment.NewLine, TextUtilities.JoinSorted(tags).Replace(vbNullChar, "; ")))
        Me.HasUnconfiguredTags = True
    End Sub
End Class

''' <summary>
''' Stores one integer order value. It can be placed on any target, only once per target.
''' </summary>
<AttributeUsage(AttributeTargets.All, Inherited:=True, AllowMultiple:=False)>
Friend NotInheritable Class SortOrderAttribute
    Inherits Attribute
    Public Order As Integer
    Public Sub New(ByVal value As Integer)
        Me.Order = value
    End Sub
End Class
