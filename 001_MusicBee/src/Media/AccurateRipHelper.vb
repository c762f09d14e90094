' Computes AccurateRip-style checksums for a ripped CD's audio tracks and compares them with
' submission sets downloaded for the same disc. GetExpectedAccurateRipValues derives disc ids from
' cue sheet frame positions and parses the downloaded records. VerifyRip runs the nested
' calculator over the ripped files, scores each record and keeps the best. The calculator reads
' 16-bit stereo samples in blocks, splits each block into edge and interior parts, and sums
' weighted samples per track for every read offset from -2939 to 2939, or offset zero alone when
' the drive offset is known. GetDriveOffset returns Int32.MinValue on failure, the value VerifyRip
' treats as unknown.
Imports System.IO
Imports System.Net
Imports MusicBee.Cd
Imports MusicBee.Net

Namespace Media
    ''' <summary>
    ''' One downloaded submission set for a disc: the ids from its 13-byte header and one entry per
    ''' track; VerifyRip indexes Tracks by track number minus one.
    ''' </summary>
    Friend Class AccurateRipInformation
        ''' <summary>
        ''' Set from the locally computed id string, not read from the response.
        ''' </summary>
        Public AccurateRipId As String
        ''' <summary>
        ''' Filled from the header's first byte and used as the number of 9-byte track entries that
        ''' follow it.
        ''' </summary>
        Public DiscCount As Integer
        Public DiscId1 As UInteger
        Public DiscId2 As UInteger
        Public CddbDiscId As UInteger
        Public Tracks As New List(Of AccurateRipTrackInformation)
    End Class

    ''' <summary>
    ''' Per-track entry of a submission set: the submission count, the checksum over the whole track
    ''' and the checksum over the 588 samples of frame 450.
    ''' </summary>
    Friend Class AccurateRipTrackInformation
        Public MatchingSubmissionsCount As Integer
        Public Crc As UInteger
        Public Frame450Crc As UInteger

        Public Sub New(ByVal matchingSubmissionsCount As Integer, ByVal crc As UInteger, ByVal frame450Crc As UInteger)
            Me.MatchingSubmissionsCount = matchingSubmissionsCount
            Me.Crc = crc
            Me.Frame450Crc = frame450Crc
        End Sub
    End Class

    ''' <summary>
    ''' Outcome of a verification; the id fields come from the first submission set even when
    ''' another set scored best.
    ''' </summary>
    Friend Class AccurateRipResult
        Public AccurateRipId As String
        Public DiscId1 As UInteger
        Public DiscId2 As UInteger
        Public CddbDiscId As UInteger
        Public DriveReadOffset As Integer
        ''' <summary>
        ''' Per-track results of the winning set, or of the last set tried when no set had any
        ''' match.
        ''' </summary>
        Public Tracks As List(Of AccurateRipTrackResult)
        ''' <summary>
        ''' Highest number of exactly matching tracks over all sets; PartialMatchCount is the
        ''' partial count of that same set.
        ''' </summary>
        Public MatchCount As Integer = 0
        Public PartialMatchCount As Integer = 0

        Public Sub New(ByVal accurateRipId As String, ByVal discId1 As UInteger, ByVal discId2 As UInteger, ByVal cddbDiscId As UInteger, ByVal driveReadOffset As Integer)
            Me.AccurateRipId = accurateRipId
            Me.DiscId1 = discId1
            Me.DiscId2 = discId2
            Me.CddbDiscId = cddbDiscId
            Me.DriveReadOffset = driveReadOffset
        End Sub
    End Class

    ''' <summary>
    ''' Verification outcome for one track; MatchingSubmissionsCount is 0 for NoMatch.
    ''' </summary>
    Friend Class AccurateRipTrackResult
        Public TrackNo As Integer
        Public Crc As UInteger
        Public AccurateRipStatus As AccurateRipMatchStatus
        Public MatchingSubmissionsCount As Integer

        Public Sub New(ByVal trackNo As Integer, ByVal crc As UInteger, ByVal accurateRipStatus As AccurateRipMatchStatus, ByVal matchingSubmissionsCount As Integer)
            Me.TrackNo = trackNo
            Me.Crc = crc
            Me.AccurateRipStatus = accurateRipStatus
            Me.MatchingSubmissionsCount = matchingSubmissionsCount
        End Sub
    End Class

    Friend Class AccurateRipHelper
        ''' <summary>
        ''' Accumulates per-track checksums for every candidate read offset in one pass over the
        ''' audio. Process must run before the indexers are read, and each call replaces AudioTracks
        ''' and both arrays.
        ''' </summary>
        Private Class AccurateRipCrcCalculator
            ''' <summary>
            ''' Five frames of 588 samples; also the width of the zone at each inner track edge
            ''' where a shifted read crosses into the neighbouring track.
            ''' </summary>
            Public Const ArOffsetRange = 2940
            ''' <summary>
            ''' Array slot for offset zero: slot = 2939 - offset, so offset +2939 maps to slot 0 and
            ''' -2939 to slot 5878.
            ''' </summary>
            Private Const zeroOffset = 2939

            Public AudioTracks As List(Of CueSheetTrack)
            Private audioTrackCount As Integer
            Private isDriveOffsetKnown As Boolean
            ''' <summary>
            ''' First dimension is the index into AudioTracks, second the offset slot; there are
            ''' 5880 slots, of which 0 to 5878 are written.
            ''' </summary>
            Private crcValues(,) As UInteger
            ''' <summary>
            ''' Same layout as crcValues, holding the frame 450 checksums.
            ''' </summary>
            Private frame450CrcValues(,) As UInteger

            Public Sub New()

            End Sub

            ''' <summary>
            ''' Reads the checksum for a track at a read offset in samples; offset 0 reads slot
            ''' 2939.
            ''' </summary>
            Default Public ReadOnly Property Crc(ByVal trackIndex As Integer, ByVal offsetIndex As Integer) As UInteger
                Get
                    Return crcValues(trackIndex, zeroOffset - offsetIndex)
                End Get
            End Property

            Public ReadOnly Property Frame450Crc(ByVal trackIndex As Integer, ByVal offsetIndex As Integer) As UInteger
                Get
                    Return frame450CrcValues(trackIndex, zeroOffset - offsetIndex)
                End Get
            End Property

            ''' <summary>
            ''' Processes all audio tracks of the cue sheet.
            ''' </summary>
            Public Overloads Sub Process(ByVal cueSheet As CueSheet, ByVal isDriveOffsetKnown As Boolean)
                Process(cueSheet, -1, isDriveOffsetKnown)
            End Sub

            ''' <summary>
            ''' With processTrackIndex = -1 every audio track is processed in order, from one
            ''' continuing stream or from per-track files; otherwise only
            ''' cueSheet.Tracks(processTrackIndex) is processed. Each block is split into head,
            ''' interior and tail: heads and tails near an edge go to the per-offset routines, the
            ''' interior to CalculateAccurateRipCRCsFast.
            ''' </summary>
            Public Overloads Sub Process(ByVal cueSheet As CueSheet, ByVal processTrackIndex As Integer, ByVal isDriveOffsetKnown As Boolean)
                Me.isDriveOffsetKnown = isDriveOffsetKnown

                Dim allAudioTracks As New List(Of CueSheetTrack)
                For n = 0 To cueSheet.Tracks.Count - 1
                    If cueSheet.Tracks(n).Type = CueSheetTrackType.Audio Then
                        allAudioTracks.Add(cueSheet.Tracks(n))
                    End If
                Next

                ' The first and last audio track numbers decide which edges get the 5880-sample
                ' zone instead of the 2940-sample one.
                Dim firstTrack As Integer = allAudioTracks(0).TrackNo
                Dim lastTrack As Integer = allAudioTracks(allAudioTracks.Count - 1).TrackNo

                If processTrackIndex = -1 Then
                    Me.AudioTracks = allAudioTracks
                Else
                    Me.AudioTracks = New List(Of CueSheetTrack)
                    ' Indexes cueSheet.Tracks directly, so the index counts data tracks too,
                    ' unlike AudioTracks.
                    Me.AudioTracks.Add(cueSheet.Tracks(processTrackIndex))
                End If

                Me.audioTrackCount = Me.AudioTracks.Count

                ' Reallocating clears every sum to zero before accumulation.
                ReDim crcValues(audioTrackCount - 1, ArOffsetRange * 2 - 1)
                ReDim frame450CrcValues(audioTrackCount - 1, ArOffsetRange * 2 - 1)

                ' 16384 stereo pairs of 16-bit words, exactly the 65536 bytes of readBuffer;
                ' BlockCopy fills it row by row, so samples(i, 0) and samples(i, 1) are the two
                ' channel words of one sample.
                Dim samples(16383, 1) As UShort
                Dim readBuffer(65535) As Byte

                Dim stream As Stream
                ' The album-wide file serves a full run and a single first audio track; any other
                ' single track opens its own file.
                If processTrackIndex = -1 OrElse Me.AudioTracks(0).TrackNo = firstTrack Then
                    stream = StorageManager.OpenReadStream(cueSheet.SourceMusicFileUrl, FileOptions.SequentialScan)
                Else
                    stream = StorageManager.OpenReadStream(Me.AudioTracks(0).SourceMusicFileUrl, FileOptions.SequentialScan)
                End If

                Try
                    ' Skips a 44-byte header ahead of the sample data.
                    stream.Read(readBuffer, 0, 44)
                    ' Stream position in samples counted from frame 0; each frame holds 588 stereo
                    ' samples, so a first track at frame 150 starts at sample 88200.
                    Dim globalSampleOffset As Integer = cueSheet.Tracks(0).StartingFrame * 588
                    ' A single album file is advanced past that many samples, 4 bytes each, one
                    ' ReadByte at a time.
                    If cueSheet.RippedAsSingleAlbumFile Then
                        For x As Integer = 0 To (globalSampleOffset * 4) - 1
                            stream.ReadByte()
                        Next
                    End If

                    For m = 0 To audioTrackCount - 1
                        Dim aTrack As CueSheetTrack = Me.AudioTracks(m)
                        ' A later track that names its own file starts a fresh stream; a track
                        ' with an empty URL continues reading where the previous track ended.
                        If m > 0 AndAlso aTrack.SourceMusicFileUrl.IsEmpty = False Then
                            stream.Close()
                            stream = StorageManager.OpenReadStream(aTrack.SourceMusicFileUrl, FileOptions.SequentialScan)
                            stream.Read(readBuffer, 0, 44)
                        End If

                        If processTrackIndex <> -1 Then
                            ' For a single track the position restarts at that track's own start,
                            ' so localSampleOffset begins at 0.
                            globalSampleOffset = aTrack.StartingFrame * 588
                        End If

                        Dim trackSampleCount As Integer = aTrack.SampleCount
                        Dim sampleCount As Integer = trackSampleCount
                        While sampleCount > 0
                            Dim n As Integer
                            ' Reads a full buffer while at least 16384 samples remain, otherwise
                            ' just the rest of the track, so a block never crosses into the next
                            ' track.
                            If sampleCount * 4 >= readBuffer.Length Then
                                n = stream.Read(readBuffer, 0, readBuffer.Length)
                            Else
                                n = stream.Read(readBuffer, 0, sampleCount * 4)
                            End If

                            ' A short file ends the track early; its remaining samples are never
                            ' summed.
                            If n = 0 Then Exit While
                            Dim samplesRead As Integer = n \ 4

                            Buffer.BlockCopy(readBuffer, 0, samples, 0, n)

                            ' Position of the block's first sample within the track; a track
                            ' starting at frame 1000 with globalSampleOffset 604800 gives 604800 -
                            ' 588000 = 16800.
                            Dim localSampleOffset As Integer = globalSampleOffset - aTrack.StartingFrame * 588
                            Dim previousTrackEndSample As Integer
                            Dim trackStart As Integer
                            ' The first track's first 5880 samples, and other tracks' first 2940,
                            ' form the head; trackStart clamps that zone to this block, so it is 0
                            ' once the block lies past it and samplesRead when the whole block
                            ' lies inside.
                            If aTrack.TrackNo = firstTrack Then
                                trackStart = Math.Min(samplesRead, Math.Max(0, 5880 - localSampleOffset))
                                previousTrackEndSample = Me.AudioTracks(0).StartingFrame * 588
                            Else
                                trackStart = Math.Min(samplesRead, Math.Max(0, ArOffsetRange - localSampleOffset))
                                If processTrackIndex <> -1 Then
                                    previousTrackEndSample = Int32.MaxValue
                                Else
                                    previousTrackEndSample = Me.AudioTracks(m - 1).SampleCount
                                End If
                            End If

                            Dim trackEnd As Integer
                            If aTrack.TrackNo = lastTrack Then
                                ' The tail starts 5880 samples before the last track's end, or
                                ' 2940 before any other track's end; Max keeps trackEnd at or
                                ' after trackStart.
                                trackEnd = Math.Min(samplesRead, Math.Max(trackStart, aTrack.SampleCount - localSampleOffset - 5880))
                            Else
                                trackEnd = Math.Min(samplesRead, Math.Max(trackStart, aTrack.SampleCount - localSampleOffset - ArOffsetRange))
                            End If

                            ' The first track's head uses the full per-offset routine because
                            ' shifted positions before its start are dropped rather than moved to
                            ' a previous track; other heads spill into the previous track through
                            ' the SemiFast routine.
                            If aTrack.TrackNo = firstTrack Then
                                CalculateAccurateRipCRCs(samples, 0, trackStart, m, localSampleOffset, previousTrackEndSample, trackSampleCount)
                            Else
                                CalculateAccurateRipCRCsSemiFast(samples, 0, trackStart, m, localSampleOffset, previousTrackEndSample, trackSampleCount)
                            End If

                            ' Interior samples stay inside the same track for every offset, so
                            ' they take the summed path.
                            If trackEnd > trackStart Then
                                CalculateAccurateRipCRCsFast(samples, trackStart, trackEnd - trackStart, m, localSampleOffset + trackStart)
                            End If

                            ' The last track's tail uses the full routine, which drops positions
                            ' in its final 2940 samples; other tails spill into the next track.
                            If aTrack.TrackNo = lastTrack Then
                                CalculateAccurateRipCRCs(samples, trackEnd, samplesRead - trackEnd, m, localSampleOffset + trackEnd, previousTrackEndSample, trackSampleCount)
                            Else
                                CalculateAccurateRipCRCsSemiFast(samples, trackEnd, samplesRead - trackEnd, m, localSampleOffset + trackEnd, previousTrackEndSample, trackSampleCount)
                            End If

                            ' localSampleOffset for the next block is derived from the advanced
                            ' globalSampleOffset.
                            sampleCount -= samplesRead
                            globalSampleOffset += samplesRead
                        End While
                    Next
                Finally
                    ' Disposes whichever stream is current, including one opened for a later
                    ' track.
                    stream.Dispose()
                End Try
            End Sub

            ''' <summary>
            ''' For each sample and candidate offset m, adds sample × (position - m + 1) to slot
            ''' 2939 - m of the track that shifted position falls in. A negative position moves to
            ''' the previous track by adding previousSampleOffset; one at or past trackSampleCount
            ''' moves to the next track. Example: a sample at position 100 with m = -5 is weighted
            ''' by 106 in slot 2944.
            ''' </summary>
            Private Sub CalculateAccurateRipCRCs(ByVal samples(,) As UShort, ByVal startSampleIndex As Integer, ByVal sampleCount As Integer, ByVal trackIndex As Integer, ByVal currentSampleOffset As Integer, ByVal previousSampleOffset As Integer, ByVal trackSampleCount As Integer)
                Dim rangeStart As Integer
                Dim rangeEnd As Integer
                ' A known drive offset limits the loop to m = 0, so only slot 2939 is written.
                If Me.isDriveOffsetKnown Then
                    rangeStart = 0
                    rangeEnd = 0
                Else
                    rangeStart = -2939
                    rangeEnd = 2939
                End If

                For n = startSampleIndex To startSampleIndex + sampleCount - 1
                    Dim localSampleOffset As Integer = currentSampleOffset + (n - startSampleIndex)
                    Dim sample As UInteger = CUInt(samples(n, 0)) + (CUInt(samples(n, 1)) << 16)

                    For m = rangeStart To rangeEnd
                        Dim resultTrackIndex As Integer = trackIndex
                        Dim resultTrackOffset As Integer = localSampleOffset - m

                        'crc value with zero offset is calculated in every iteration
                        'cdParanoia doesn't append zeros after last track to have all tracks same size
                        If resultTrackOffset >= 2939 OrElse trackIndex <> 0 Then
                            ' The first track reaches here only with positions of 2939 or more, so
                            ' a negative position occurs only for later tracks.
                            If resultTrackOffset < 0 Then
                                resultTrackIndex -= 1
                                resultTrackOffset += previousSampleOffset
                            Else
                                ' In the last track, shifted positions within its final 2940
                                ' samples are skipped for that offset.
                                If resultTrackOffset >= trackSampleCount - 2940 AndAlso trackIndex = AudioTracks.Count - 1 Then
                                    Continue For
                                ElseIf resultTrackOffset >= trackSampleCount Then
                                    resultTrackIndex += 1
                                    resultTrackOffset -= trackSampleCount
                                End If
                            End If

                            ' Weights are 1-based: position 0 gets multiplier 1.
                            crcValues(resultTrackIndex, 2939 - m) += sample * CUInt(resultTrackOffset + 1)
                        End If
                    Next
                Next
            End Sub

            ''' <summary>
            ''' Handles interior samples, where every offset keeps the sample inside the same track.
            ''' Shifting by one sample changes every weight by one, so the sum for the next slot
            ''' equals the previous sum minus the plain sample sum; one weighted sum and one plain
            ''' sum thus give all 5879 slots. The first loop adds frame 450 checksums for samples
            ''' near that frame.
            ''' </summary>
            Private Sub CalculateAccurateRipCRCsFast(ByVal samples(,) As UShort, ByVal startIndex As Integer, ByVal sampleCount As Integer, ByVal trackIndex As Integer, ByVal currentSampleOffset As Integer)
                ' Positions 261661 to 268126 are those that land in frame 450 (positions 264600 to
                ' 265187, from 450 × 588) for some offset within ±2939; both bounds are clamped to
                ' this block.
                Dim startOfUnnecessaryFirstFrame450Samples As Integer = Math.Min(sampleCount, Math.Max(0, 261661 - currentSampleOffset))
                Dim startOfNecessaryFirstFrame450Samples As Integer = Math.Min(sampleCount, Math.Max(0, 268127 - currentSampleOffset))
                If startOfUnnecessaryFirstFrame450Samples < startOfNecessaryFirstFrame450Samples Then
                    For n = startOfUnnecessaryFirstFrame450Samples To startOfNecessaryFirstFrame450Samples - 1
                        Dim sample As UInteger = CUInt(samples(n, 0)) + (CUInt(samples(n, 1)) << 16)
                        ' 1-based position inside frame 450 at zero offset: position 264600 gives
                        ' 1, 265187 gives 588.
                        Dim localSampleOffset = currentSampleOffset + n - 264600 + 1

                        ' Offsets for which the shifted position lies in frame 450, that is 1 ≤
                        ' localSampleOffset - offset ≤ 588, limited to ±2939.
                        Dim leftMost As Integer = Math.Max(-2939, localSampleOffset - 588)
                        Dim rightMost As Integer = Math.Min(localSampleOffset - 1, 2939)

                        'frame 450 crc value with zero offset is calculated for all samples
                        If Me.isDriveOffsetKnown Then
                            If leftMost <= 0 AndAlso rightMost >= 0 Then
                                frame450CrcValues(trackIndex, 2939) += sample * CUInt(localSampleOffset)
                            End If
                        Else
                            For offset = leftMost To rightMost
                                frame450CrcValues(trackIndex, 2939 - offset) += sample * CUInt(localSampleOffset - offset)
                            Next
                        End If
                    Next
                End If

                Dim localSum As UInteger = 0
                Dim localFrame450Sum As UInteger = 0

                ' Starts the weights at position + 2940, the weight for offset -2939 in slot 5878.
                currentSampleOffset += ArOffsetRange
                For n = startIndex To startIndex + sampleCount - 1
                    Dim sample As UInteger = CUInt(samples(n, 0)) + (CUInt(samples(n, 1)) << 16)

                    localFrame450Sum += sample
                    localSum += sample * CUInt(currentSampleOffset + n - startIndex)
                Next

                'crc value with zero offset is calculated for all samples
                If isDriveOffsetKnown Then
                    ' Subtracting the plain sum 2939 times lowers each weight from position + 2940
                    ' to position + 1, the zero-offset weight.
                    For m = 5878 To 2940 Step -1
                        localSum -= localFrame450Sum
                    Next

                    crcValues(trackIndex, 2939) += localSum
                Else
                    ' Slot 5878 receives weights position + 2940, each lower slot one less, down
                    ' to slot 0 with position - 2938.
                    For m = 5878 To 0 Step -1
                        crcValues(trackIndex, m) += localSum
                        localSum -= localFrame450Sum
                    Next
                End If
            End Sub

            ''' <summary>
            ''' Handles the zones at inner track edges. For each sample the slots split into three
            ''' runs: slots whose shifted position falls into the previous track, into this track,
            ''' and into the next track. Slot i stands for offset 2939 - i, so each run starts from
            ''' the weight of its first slot and adds the sample once per slot.
            ''' </summary>
            Private Sub CalculateAccurateRipCRCsSemiFast(ByVal samples(,) As UShort, ByVal startIndex As Integer, ByVal sampleCount As Integer, ByVal trackIndex As Integer, ByVal currentSampleOffset As Integer, ByVal previousSampleOffset As Integer, ByVal trackSampleCount As Integer)
                Dim previousTrackIndex As Integer
                Dim nextTrackIndex As Integer

                ' The first and last tracks clamp to themselves, so a spill past either end stays
                ' on the same track index.
                If trackIndex = 0 Then
                    previousTrackIndex = 0
                Else
                    previousTrackIndex = trackIndex - 1
                End If

                If trackIndex = audioTrackCount - 1 Then
                    nextTrackIndex = audioTrackCount - 1
                Else
                    nextTrackIndex = trackIndex + 1
                End If


                For n = startIndex To startIndex + sampleCount - 1
                    Dim localSampleOffset As Integer = currentSampleOffset + (n - startIndex)
                    Dim sample As UInteger = CUInt(samples(n, 0)) + (CUInt(samples(n, 1)) << 16)

                    ' Slots below previousTrackLeftMost shift the sample before position 0;
                    ' position 100 gives 2839 such slots.
                    Dim previousTrackLeftMost As Integer = Math.Max(0, zeroOffset - localSampleOffset)
                    ' Slots from thisTrackRightMost onward shift the sample past the track's end;
                    ' the cap of 5879 leaves the next-track run empty away from the end.
                    Dim thisTrackRightMost As Integer = Math.Min(5879, zeroOffset + trackSampleCount - localSampleOffset)

                    'crc value with zero offset is always calculated in every track except last
                    Dim replacedCrc As UInteger = sample * CUInt(previousSampleOffset + 1 - previousTrackLeftMost)
                    ' replacedCrc holds the slot-0 weight in the previous track,
                    ' previousSampleOffset + position - 2938, stepped by one sample per slot
                    ' below.
                    If Me.isDriveOffsetKnown Then
                        If previousTrackLeftMost - 1 >= 2939 Then
                            For offset = 0 To 2939
                                replacedCrc += sample
                            Next

                            crcValues(previousTrackIndex, 2939) += replacedCrc
                        End If
                    Else
                        For offset = 0 To previousTrackLeftMost - 1
                            crcValues(previousTrackIndex, offset) += replacedCrc
                            replacedCrc += sample
                        Next
                    End If

                    ' Weight for the first this-track slot: 1 when the run starts at shifted
                    ' position 0, otherwise position - 2938 at slot 0.
                    replacedCrc = sample * CUInt(Math.Max(1, localSampleOffset - ArOffsetRange + 2))
                    If Me.isDriveOffsetKnown Then
                        If thisTrackRightMost - 1 >= 2939 Then
                            For m = previousTrackLeftMost To 2938
                                replacedCrc += sample
                            Next

                            crcValues(trackIndex, 2939) += replacedCrc
                        End If
                    Else
                        For m = previousTrackLeftMost To thisTrackRightMost - 1
                            crcValues(trackIndex, m) += replacedCrc
                            replacedCrc += sample
                        Next
                    End If

                    ' The next-track run starts at shifted position 0 of the next track, so its
                    ' weight is 1.
                    replacedCrc = sample
                    If Me.isDriveOffsetKnown Then
                        If thisTrackRightMost <= 2939 Then
                            For m = thisTrackRightMost To 2938
                                replacedCrc += sample
                            Next

                            crcValues(nextTrackIndex, 2939) += replacedCrc
                        End If
                    Else
                        For m = thisTrackRightMost To 5878
                            crcValues(nextTrackIndex, m) += replacedCrc
                            replacedCrc += sample
                        Next
                    End If
                Next
            End Sub
        End Class

        ''' <summary>
        ''' Looks a drive name up in the downloaded offset table and returns its read offset in
        ''' samples. Spaces are removed from both sides before the case-insensitive comparison.
        ''' Returns Int32.MinValue when the download or parsing throws, and 0 when no entry matches.
        ''' </summary>
        Public Shared Function GetDriveOffset(ByVal name As String) As Integer
            If name.Length > 32 Then
                name = name.Substring(0, 32)
            End If

            name = name.Replace(" ", "")

            Try
                Dim httpSession As New HttpSession
                Using stream As Stream = httpSession.RequestStream(CType("http://www.accuraterip.com/accuraterip/DriveOffsets.bin", Url))
                    Using reader As New BinaryReader(stream)
                        ' Each 69-byte record holds a 2-byte offset, 33 manufacturer bytes and 34
                        ' product bytes.
                        Dim manufacturer(32) As Byte
                        Dim product(33) As Byte
                        ' If reading Length throws, the Catch returns Int32.MinValue.
                        Dim streamLength As Integer = CInt(stream.Length)

                        Dim i As Integer = 0
                        Do
                            Dim offset As Integer = reader.ReadInt16()
                            reader.Read(manufacturer, 0, 33)
                            reader.Read(product, 0, 34)

                            Dim manufacturerName As String = Nothing
                            ' Scans back for the last nonzero byte, so trailing zero padding is
                            ' dropped before comparing.
                            For n = 32 To 0 Step -1
                                If manufacturer(n) <> &H0 Then
                                    manufacturerName = System.Text.Encoding.ASCII.GetString(manufacturer, 0, n + 1).Replace(" ", "")
                                    ' Only the manufacturer field is compared; the product bytes
                                    ' are read just to advance to the next record.
                                    If String.Compare(name, manufacturerName, StringComparison.OrdinalIgnoreCase) = 0 Then
                                        Return offset
                                    Else
                                        Exit For
                                    End If
                                End If
                            Next

                            'an entry in the list is 69 bytes long
                            i += 69
                        Loop While i < streamLength
                    End Using
                End Using
            Catch
                Return Int32.MinValue
            End Try

            Return 0
        End Function

        ''' <summary>
        ''' Verifies every audio track of the cue sheet.
        ''' </summary>
        Public Shared Overloads Function VerifyRip(ByVal drive As CdStorage, ByVal cueSheet As CueSheet, ByVal expectedAccurateRip As List(Of AccurateRipInformation)) As AccurateRipResult
            Return VerifyRip(drive, cueSheet, -1, expectedAccurateRip)
        End Function

        ''' <summary>
        ''' Returns Nothing when there are no expected values or when computing checksums throws. A
        ''' drive offset of Int32.MinValue, as GetDriveOffset returns on failure, makes the
        ''' calculator cover all offsets, yet the comparison still reads offset 0.
        ''' </summary>
        Public Shared Overloads Function VerifyRip(ByVal drive As CdStorage, ByVal cueSheet As CueSheet, ByVal trackIndex As Integer, ByVal expectedAccurateRip As List(Of AccurateRipInformation)) As AccurateRipResult
            If expectedAccurateRip Is Nothing OrElse expectedAccurateRip.Count = 0 Then Return Nothing

            Try
                Dim isDriveOffsetKnown As Boolean = drive.DriveReadOffset <> Int32.MinValue

                Dim calculatedResults As New AccurateRipCrcCalculator
                calculatedResults.Process(cueSheet, trackIndex, isDriveOffsetKnown)

                Return VerifyRip(cueSheet, expectedAccurateRip, calculatedResults, 0)
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' A track counts as accurate when its full checksum matches, partial when only the frame
        ''' 450 checksum matches. The set with most accurate tracks wins, ties going to more partial
        ''' matches, and a set with every track accurate ends the search. Example: sets scoring 3/1
        ''' and 3/2 (accurate/partial) pick the second.
        ''' </summary>
        Private Overloads Shared Function VerifyRip(ByVal cueSheet As CueSheet, ByVal expectedAccurateRip As List(Of AccurateRipInformation), ByVal calculatedResults As AccurateRipCrcCalculator, ByVal driveReadOffset As Integer) As AccurateRipResult
            Dim result As New AccurateRipResult(expectedAccurateRip(0).AccurateRipId, expectedAccurateRip(0).DiscId1, expectedAccurateRip(0).DiscId2, expectedAccurateRip(0).CddbDiscId, driveReadOffset)

            Dim bestResult As List(Of AccurateRipTrackResult) = Nothing
            Dim firstResult As List(Of AccurateRipTrackResult) = Nothing

            Dim maxTracksDone As Integer = 0
            Dim maxPartialTracksDone As Integer = 0

            For p = 0 To expectedAccurateRip.Count - 1
                Dim item As AccurateRipInformation = expectedAccurateRip(p)
                Dim tracksDone As Integer = 0
                Dim partialTracksDone As Integer = 0

                Dim trackResults As New List(Of AccurateRipTrackResult)
                For n = 0 To calculatedResults.AudioTracks.Count - 1
                    ' Track numbers index the set's Tracks list from 1, so track 1 reads entry 0.
                    Dim arTrack As Integer = calculatedResults.AudioTracks(n).TrackNo - 1

                    If calculatedResults(n, driveReadOffset) = item.Tracks(arTrack).Crc Then
                        tracksDone += 1
                        trackResults.Add(New AccurateRipTrackResult(arTrack + 1, calculatedResults(n, driveReadOffset), AccurateRipMatchStatus.Accurate, item.Tracks(arTrack).MatchingSubmissionsCount))
                    ElseIf calculatedResults.Frame450Crc(n, driveReadOffset) = item.Tracks(arTrack).Frame450Crc Then
                        partialTracksDone += 1
                        trackResults.Add(New AccurateRipTrackResult(arTrack + 1, calculatedResults(n, driveReadOffset), AccurateRipMatchStatus.Partial, item.Tracks(arTrack).MatchingSubmissionsCount))
                    Else
                        trackResults.Add(New AccurateRipTrackResult(arTrack + 1, calculatedResults(n, driveReadOffset), AccurateRipMatchStatus.NoMatch, 0))
                    End If
                Next

                If tracksDone > maxTracksDone OrElse (tracksDone = maxTracksDone AndAlso partialTracksDone > maxPartialTracksDone) Then
                    maxTracksDone = tracksDone
                    maxPartialTracksDone = partialTracksDone
                    bestResult = trackResults
                    ' No later set can beat a full match, so the search stops.
                    If tracksDone = calculatedResults.AudioTracks.Count Then Exit For
                    Continue For
                End If

                ' Reached only by sets that did not improve the best score, so when no set matches
                ' anything this ends up holding the last set's results.
                firstResult = trackResults
            Next

            result.MatchCount = maxTracksDone
            result.PartialMatchCount = maxPartialTracksDone

            ' bestResult stays Nothing only if every set scored zero accurate and zero partial
            ' tracks.
            If bestResult Is Nothing Then
                result.Tracks = firstResult
            Else
                result.Tracks = bestResult
            End If

            Return result
        End Function

        ''' <summary>
        ''' Builds the disc ids from the drive's cue sheet, downloads the matching response and
        ''' parses it into one AccurateRipInformation per submission set. Returns Nothing on a
        ''' WebException; exceptions from the drive calls before the Try propagate.
        ''' </summary>
        Public Shared Function GetExpectedAccurateRipValues(ByVal drive As CdStorage) As List(Of AccurateRipInformation)
            Dim cueSheet As CueSheet = drive.GetCueSheet()

            Dim discId1 As UInteger = 0
            Dim discId2 As UInteger = 0
            Dim audioTrackCount As Integer = 0

            ' discId1 sums audio track start frames; discId2 sums start frame × track number,
            ' counting frame 0 as 1. Example: tracks 1 and 2 at frames 0 and 15000 with 30000
            ' total frames give discId1 = 45000 and discId2 = 1 + 30000 + 90000 = 120001.
            For n = 0 To cueSheet.Tracks.Count - 1
                Dim track As CueSheetTrack = cueSheet.Tracks(n)
                If track.Type = CueSheetTrackType.Audio Then
                    audioTrackCount += 1
                    Dim startingFrame As UInteger = CUInt(track.StartingFrame)
                    discId1 += startingFrame
                    If startingFrame = 0 Then
                        discId2 += CUInt(track.TrackNo)
                    Else
                        discId2 += startingFrame * CUInt(track.TrackNo)
                    End If
                End If
            Next

            ' The total frame count enters both ids as one more entry, numbered audio track count
            ' plus one.
            Dim lastTrack As UInteger = CUInt(cueSheet.FrameCount)
            discId1 += lastTrack
            If lastTrack = 0 Then
                discId2 += CUInt(audioTrackCount + 1)
            Else
                discId2 += lastTrack * CUInt(audioTrackCount + 1)
            End If

            Dim cddbDiscId As String = drive.GetCddbDiskId()
            ' Keeps the text before the first '+' of the drive's CDDB id string.
            cddbDiscId = cddbDiscId.Substring(0, cddbDiscId.IndexOf("+"c))

            Dim accurateRipId As String = String.Format("{0:x8}-{1:x8}-{2}", discId1, discId2, cddbDiscId)
            ' The path uses the low three hex digits of discId1 as nested folders, then a file
            ' name with the track count and the ids.
            Dim url As New Url(String.Format("http://www.accuraterip.com/accuraterip/{0:x}/{1:x}/{2:x}/dBAR-{3:d3}-{4:x8}-{5:x8}-{6:x8}.bin", discId1 And &HF, (discId1 >> 4) And &HF, (discId1 >> 8) And &HF, cueSheet.AudioTrackCount, discId1, discId2, cddbDiscId))

            Dim httpSession As New HttpSession

            Dim expectedAccurateRip As New List(Of AccurateRipInformation)

            Try
                Using stream As Stream = httpSession.RequestStream(url)
                    Using reader As New BinaryReader(stream)
                        Dim buffer(12) As Byte

                        ' Each set is a 13-byte header (count byte, then discId1, discId2 and CDDB
                        ' id as 32-bit integers in machine byte order) followed by count 9-byte
                        ' track entries (submission count byte, full checksum, frame 450
                        ' checksum); reading stops when no bytes come back.
                        While reader.Read(buffer, 0, 13) <> 0
                            Dim item As New AccurateRipInformation
                            item.AccurateRipId = accurateRipId
                            item.DiscCount = buffer(0)
                            item.DiscId1 = BitConverter.ToUInt32(buffer, 1)
                            item.DiscId2 = BitConverter.ToUInt32(buffer, 5)
                            item.CddbDiscId = BitConverter.ToUInt32(buffer, 9)
                            For n = 0 To item.DiscCount - 1
                                ' A truncated response leaves the set with fewer tracks than its
                                ' header states.
                                If reader.Read(buffer, 0, 9) = 0 Then Exit For
                                item.Tracks.Add(New AccurateRipTrackInformation(buffer(0), BitConverter.ToUInt32(buffer, 1), BitConverter.ToUInt32(buffer, 5)))
                            Next

                            expectedAccurateRip.Add(item)
                        End While
                    End Using
                End Using

                Return expectedAccurateRip
            Catch ex As Threading.ThreadAbortException
            Catch ex As WebException
                Return Nothing
            End Try
        End Function
    End Class
End Namespace
