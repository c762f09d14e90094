' Holds a parsed cue sheet for an album stored in one or more audio files, and turns it into one
' MediaFile per audio track. Parse splits the text into words with ParseLine and fills the album
' fields, Tags and Tracks, returning the first line it could not use. Load calls Parse on the
' parent file's cue sheet tag and carries play statistics and existing track file objects over by
' position. It then fills each track file from the parent's tags plus its own title, artist,
' number and playback start and end times. ToString writes the sheet back as text, and the
' read-only properties total play data across tracks.
Imports System
Imports System.Collections.Generic
Imports System.Text
Imports MusicBee.Win32

Namespace Media

	Friend Class CueSheet
		''' <summary>
		''' Swaps double quotes for single quotes so a value that ToString writes between quotes
		''' cannot end its quoted field early; for example He said "hi" becomes He said 'hi'. Null
		''' and empty values pass through unchanged.
		''' </summary>
		Private Function ReplaceDoubleQuotes(value As String) As String
			If String.IsNullOrEmpty(value) Then
				Return value
			Else
				Return value.Replace(""""c, "'"c)
			End If
		End Function

		''' <summary>
		''' For a single-file album whose FILE entry names a .wav, searches that folder for files
		''' with the same base name and any extension, and takes the first one File.IsAudioFile
		''' accepts, such as album.flac beside a sheet naming album.wav. The URL stays unchanged
		''' when no candidate qualifies or when tracks have their own files.
		''' </summary>
		Public Sub SetSourceMusicFileUrl()
			If Me.IsSingleFileAlbum AndAlso String.Compare(Me.SourceMusicFileUrl.FilenameExtension, ".wav", StringComparison.OrdinalIgnoreCase) = 0 Then
				For Each candidateUrl In Win32.NativeIO.Directory.EnumerateUrls(Me.SourceMusicFileUrl.FolderPath, Me.SourceMusicFileUrl.FilenameWithoutExtension & ".*", Win32.DirectorySearchOption.TopDirectoryOnly, False)
					If File.IsAudioFile(candidateUrl) Then
						Me.SourceMusicFileUrl = candidateUrl
						Return
					End If
				Next
			End If
		End Sub

		''' <summary>
		''' Parse clears every track URL when all tracks end up on the last FILE entry, so an empty
		''' URL on the first track marks a sheet that points at one source file.
		''' </summary>
		Public ReadOnly Property IsSingleFileAlbum As Boolean
			Get
				Return _
					Me.Tracks.Count > 0 AndAlso
					Me.Tracks(0).SourceMusicFileUrl.IsEmpty
			End Get
		End Property

		''' <summary>
		''' Re-parses the parent's cue sheet tag and rebuilds one MediaFile per qualifying audio
		''' track. It returns False when Parse reports an unusable line; by then Tracks has already
		''' been refilled from the new text, but no track files have been built.
		''' </summary>
		Public Function Load(parentFile As MediaFile) As Boolean
			' The old list and its files are copied first because Parse clears Tracks; the copies
			' supply play statistics and reusable MediaFile objects, matched by position.
			Dim savedTracks As New List(Of CueSheetTrack)(Me.Tracks)
			Dim trackFiles = New MediaFile(Me.Tracks.Count - 1) {}
			For i As Integer = 0 To Me.Tracks.Count - 1
				trackFiles(i) = Me.Tracks(i).File
			Next

			' Parse returns Nothing only when every line was understood or skipped on purpose; any
			' other result is the first odd line, and the load fails.
			If Me.Parse(parentFile(TagCode.FileCueSheet), parentFile.Url.FolderPath) IsNot Nothing Then
				Return False
			End If

			Me.RestoreRatingAndPlayCount(savedTracks)

			' The parent's own album artist tag wins; the sheet's PERFORMER is used only when that
			' tag is empty.
			Dim albumArtist = parentFile(TagCode.AlbumArtistTagged)
			If albumArtist.Length = 0 Then
				albumArtist = Me.AlbumArtist
			End If

			Dim prevFile As MediaFile = Nothing
			Dim currentFile As MediaFile = Nothing
			Dim track As CueSheetTrack = Nothing
			For i As Integer = 0 To Me.Tracks.Count - 1
				track = Me.Tracks(i)
				' A track gets a file unless the sheet is External and the track names its own
				' source in another folder, or with another base name, than the parent. Skipped
				' tracks keep File as Nothing and do not move prevFile forward.
				If _
					Me.Type <> CueSheetType.External OrElse
					track.SourceMusicFileUrl.IsEmpty OrElse
					Not (track.SourceMusicFileUrl.FolderPath <> parentFile.Url.FolderPath) AndAlso track.SourceMusicFileUrl.FilenameWithoutExtension = parentFile.Url.FilenameWithoutExtension _
				Then
					' prevFile is the last file built so far; the current track's start time
					' becomes its end time below.
					prevFile = currentFile

					If track.Type = CueSheetTrackType.Audio Then
						' An existing file at the same position is refreshed in place from the
						' parent, so objects already handed out stay in use; otherwise a new clone
						' of the parent is made.
						If i < trackFiles.Length AndAlso trackFiles(i) IsNot Nothing Then
							currentFile = trackFiles(i)
							parentFile.CopyTo(currentFile)
						Else
							currentFile = parentFile.Clone()
						End If

						' Album-level ReplayGain values from the sheet are appended only when the
						' file had none, while track-level values below are always appended; each
						' entry ends with a null character.
						Dim delimitReplayGain = currentFile(TagCode.FileReplayGain).Length > 0
						' Sheet-wide tags only fill fields that are still empty, so tags copied
						' from the parent file take priority.
						For Each tag In Me.Tags
							If tag.Code = TagCode.FileReplayGain Then
								If Not delimitReplayGain Then
									currentFile(TagCode.FileReplayGain) &= tag.Value & ControlChars.NullChar
								End If
							ElseIf currentFile(tag.Code).Length = 0 Then
								currentFile(tag.Code) = tag.Value
							End If
						Next
						For Each tag In track.Tags
							If tag.Code = TagCode.FileReplayGain Then
								currentFile(TagCode.FileReplayGain) &= tag.Value & ControlChars.NullChar
							ElseIf currentFile(tag.Code).Length = 0 Then
								currentFile(tag.Code) = tag.Value
							End If
						Next

						' The track's PERFORMER overrides the artist copied from the parent;
						' tracks without one get the album artist.
						currentFile(TagCode.Artist) = If(String.IsNullOrEmpty(track.Artist), albumArtist, track.Artist)

						' For Auto sheets the parent's title is kept as a prefix unless it is
						' empty or equals the track title or the album, ignoring case. For
						' example, parent "Symphony No. 5" and track "Allegro" give "Symphony No.
						' 5: Allegro". Other sheet types always use the track title alone.
						If Me.Type <> CueSheetType.Auto OrElse parentFile(TagCode.Title).Length = 0 OrElse String.Compare(parentFile(TagCode.Title), track.Title, System.StringComparison.CurrentCultureIgnoreCase) = 0 OrElse String.Compare(parentFile(TagCode.Title), parentFile(TagCode.Album), System.StringComparison.CurrentCultureIgnoreCase) = 0 Then
							currentFile(TagCode.Title) = track.Title
						Else
							currentFile(TagCode.Title) = parentFile(TagCode.Title) & ": " & track.Title
						End If

						' Auto sheets whose parent has a track number nest the sheet number under
						' it; for example, parent 3 and sheet track 2 give 3.2, using the
						' configured decimal separator.
						If Me.Type <> CueSheetType.Auto OrElse parentFile(TagCode.TrackNo).Length = 0 Then
							currentFile(TagCode.TrackNo) = track.TrackNo.ToString()
						Else
							currentFile(TagCode.TrackNo) = parentFile(TagCode.TrackNo) & MusicBee.Settings.EnvironmentSettings.NumberDecimalSeparator & track.TrackNo.ToString()
						End If
						' Per-track CUE_TRACK entries in the parent's other tags may then override
						' the album and the sort artist.
						ParseOtherTags(parentFile, i, currentFile)

						currentFile.IsTicked = track.IsTicked
						currentFile.Rating = track.Rating
						currentFile.PlayCount = track.PlayCount
						currentFile.DateLastPlayed = track.DateLastPlayed
						currentFile.SkipCount = track.SkipCount

						' The start is stored in milliseconds. The end is cleared here and filled
						' in by the next audio track, so the last track plays to the end of its
						' source.
						currentFile(TagCode.PlaybackStartTime) = track.StartTime.MilliSeconds.ToString()
						currentFile(TagCode.PlaybackEndTime) = ""
						If prevFile IsNot Nothing Then
							prevFile(TagCode.PlaybackEndTime) = track.StartTime.MilliSeconds.ToString()
						End If

						currentFile(TagCode.AlbumArtist) = albumArtist
						' Fills the album only when the file has none, so an album taken from the
						' parent or from a REM tag is kept.
						If Not currentFile.AlbumHasValue Then
							currentFile(TagCode.Album) = Me.Album
						End If

						' Counts audio tracks only, so a trailing data track does not raise the
						' track count.
						currentFile(TagCode.TrackCount) = Me.AudioTrackCount.ToString()
						If currentFile(TagCode.FileReplayGain).Length > 0 Then
							currentFile.SetGain(currentFile.GetReplayGainValues())
						End If
						track.File = currentFile
					End If
				End If
			Next
			Return True
		End Function

		''' <summary>
		''' Reads lines of the form CUE_TRACKnn_NAME=value from the parent's other tags, where nn is
		''' the one-based track number in two digits and the character after it is skipped. For
		''' CUE_TRACK02_ALBUM=Live and trackIndex 1, the number parses as 2, the name read from
		''' offset 12 up to '=' is ALBUM, and the album becomes Live.
		''' </summary>
		Private Shared Sub ParseOtherTags(parentFile As MediaFile, trackIndex As Integer, targetFile As MediaFile)
			If parentFile(TagCode.OtherTags).Length > 0 Then
				For Each tagNameValue As String In parentFile(TagCode.OtherTags).Split(New String() {Environment.NewLine}, StringSplitOptions.None)
					Dim assignPosition = tagNameValue.IndexOf("="c)
					Dim currentTrackIndex As Integer
					' An '=' beyond offset 14 requires at least three name characters; lines for
					' other tracks, or with a number that does not parse, are passed over.
					If assignPosition > 9 + 5 AndAlso tagNameValue.StartsWith("CUE_TRACK", StringComparison.OrdinalIgnoreCase) AndAlso Integer.TryParse(tagNameValue.Substring(9, 2), currentTrackIndex) AndAlso currentTrackIndex = trackIndex + 1 Then
						Dim tagName = tagNameValue.Substring(9 + 3, assignPosition - (9 + 3))
						If String.Compare(tagName, "ALBUM", StringComparison.OrdinalIgnoreCase) = 0 Then
							targetFile(TagCode.Album) = tagNameValue.Substring(assignPosition + 1)
						ElseIf String.Compare(tagName, "ARTISTSORTORDER", StringComparison.OrdinalIgnoreCase) = 0 Then
							targetFile(TagCode.SortArtist) = tagNameValue.Substring(assignPosition + 1)
							' Scanning stops at the first matching sort artist entry, so later
							' lines for this track are not read.
							Return
						End If
					End If
				Next
			End If
		End Sub

		''' <summary>
		''' Collects the files Load attached, in track order; skipped and data tracks add nothing,
		''' so the list can be shorter than Tracks.
		''' </summary>
		Public Function GetFiles() As List(Of MediaFile)
			Dim files = New List(Of MediaFile)(Me.Tracks.Count)
			For i As Integer = 0 To Me.Tracks.Count - 1
				If Me.Tracks(i).File IsNot Nothing Then
					files.Add(Me.Tracks(i).File)
				End If
			Next
			Return files
		End Function

		''' <summary>
		''' Applies stored statistics to tracks by position, stopping at numTracks or the track
		''' count, whichever is smaller; every array must hold at least that many entries. Each
		''' value is also pushed to the track's file when Load has built one.
		''' </summary>
		Public Sub SetRatingAndPlayCounts(numTracks As Integer, ratings As Integer(), datesLastPlayed As DateTime(), playCounts As UShort(), skipCounts As UShort())
			For i As Integer = 0 To Me.Tracks.Count - 1
				If i >= numTracks Then
					Exit For
				End If
				Dim track = Me.Tracks(i)
				track.Rating = ratings(i)
				track.PlayCount = playCounts(i)
				track.DateLastPlayed = datesLastPlayed(i)
				track.SkipCount = skipCounts(i)
				' Bit 15 of the stored skip count flags an unticked track and is then cleared; for
				' example, &H8003 gives IsTicked False and a skip count of 3. Without that bit,
				' IsTicked keeps its current value.
				If (track.SkipCount And &H8000) <> 0 Then
					track.IsTicked = False
					track.SkipCount = CUShort(track.SkipCount And Not &H8000)
				End If
				Dim trackFile = track.File
				If trackFile IsNot Nothing Then
					trackFile.IsTicked = track.IsTicked
					trackFile.Rating = track.Rating
					trackFile.PlayCount = track.PlayCount
					trackFile.DateLastPlayed = track.DateLastPlayed
					trackFile.SkipCount = track.SkipCount
				End If
			Next
		End Sub

		''' <summary>
		''' Reloads from the parent and ignores whether the sheet text was usable.
		''' </summary>
		Public Sub Update(parentFile As MediaFile)
			Me.Load(parentFile)
		End Sub

		''' <summary>
		''' Pairs old and new tracks by position, not by title, so statistics stay with the slot
		''' when the sheet's tracks are reordered; extra entries on either side are ignored.
		''' </summary>
		Public Sub RestoreRatingAndPlayCount(savedTracks As List(Of CueSheetTrack))
			For i As Integer = 0 To savedTracks.Count - 1
				If i >= Me.Tracks.Count Then
					Exit For
				End If
				Me.Tracks(i).IsTicked = savedTracks(i).IsTicked
				Me.Tracks(i).Rating = savedTracks(i).Rating
				Me.Tracks(i).DateLastPlayed = savedTracks(i).DateLastPlayed
				Me.Tracks(i).PlayCount = savedTracks(i).PlayCount
				Me.Tracks(i).SkipCount = savedTracks(i).SkipCount
			Next
		End Sub

		''' <summary>
		''' Returns a track's length in frames minus the pregap that belongs to the next track; the
		''' last track has no next track and returns its full FrameCount. The index must lie within
		''' Tracks.
		''' </summary>
		Public Function GetFrameCountWithoutPreGap(trackIndex As Integer) As Integer
			If trackIndex = Me.Tracks.Count - 1 Then
				Return Me.Tracks(trackIndex).FrameCount
			Else
				Return Me.Tracks(trackIndex).FrameCount - Me.Tracks(trackIndex + 1).PreGapFrameCount
			End If
		End Function

		Public NotOverridable Overrides Function ToString() As String
			' Parsed text is returned unchanged. The sheet is only rebuilt from fields when
			' nothing was parsed. The type marker is added back for types other than None and
			' Embedded (an external sheet's text in the tag starts with its marker).
			If Me.sourceText IsNot Nothing Then
				Select Case Me.Type
					Case CueSheetType.None, CueSheetType.Embedded
						Return Me.sourceText
					Case Else
						Return ChrW(CInt(Me.Type)) & Me.sourceText
				End Select
			Else
				' Rebuilds the sheet in this order: an optional type marker, the album header
				' lines, one FILE line for the album source, then one block per track.
				Dim builder = New StringBuilder(256)
				Select Case Me.Type
					Case CueSheetType.None, CueSheetType.Embedded
					Case Else
						builder.Append(ChrW(CInt(Me.Type)))
				End Select

				If Not String.IsNullOrEmpty(Me.Catalog) Then
					builder.Append("CATALOG ")
					builder.Append(Me.Catalog)
					builder.Append(Environment.NewLine)
				End If
				If Me.DiscId IsNot Nothing Then
					builder.Append("REM DISCID ")
					builder.Append(Me.DiscId)
					builder.Append(Environment.NewLine)
				End If

				' Genre and its split form are held back and written once after the loop; year is
				' written as REM DATE, and every other tag as REM plus its upper-case code name.
				Dim genre As String = Nothing
				Dim genreSplits As String = Nothing
				For Each tag As TagCodeValuePair In Me.Tags
					Select Case tag.Code
						Case TagCode.Genre
							genre = tag.Value
						Case TagCode.GenreSplits
							genreSplits = tag.Value
						Case TagCode.Year
							builder.Append("REM DATE ")
							builder.Append(tag.Value)
							builder.Append(Environment.NewLine)
						Case Else
							builder.Append("REM ")
							builder.Append(tag.Code.ToString().ToUpper())
							builder.Append(" "c)
							builder.Append(tag.Value)
							builder.Append(Environment.NewLine)
					End Select
				Next

				If Not String.IsNullOrEmpty(genre) Then
					Dim genres As String()
					' The split form is a list separated by null characters; without it,
					' StringHelper splits the display genre.
					If String.IsNullOrEmpty(genreSplits) Then
						genres = StringHelper.GetSplitValues(genre)
					Else
						genres = genreSplits.Split(New Char(0) {}, StringSplitOptions.RemoveEmptyEntries)
					End If
					If genres.Length > 0 Then
						builder.Append("REM GENRE ")
						builder.Append(StringHelper.GetCombinedValue(genres, True))
						builder.Append(Environment.NewLine)
					End If
				End If

				builder.Append("PERFORMER """)
				builder.Append(ReplaceDoubleQuotes(Me.AlbumArtist))
				builder.Append(""""c)
				builder.Append(Environment.NewLine)

				builder.Append("TITLE """)
				builder.Append(ReplaceDoubleQuotes(Me.Album))
				builder.Append(""""c)
				builder.Append(Environment.NewLine)

				builder.Append("FILE """)
				builder.Append(Me.SourceMusicFileUrl(Me.ExternalCueSheetUrl.FolderPath).ToString())
				' Only an .mp3 extension is labelled MP3; every other extension is written as
				' WAVE.
				If String.Compare(Me.SourceMusicFileUrl.FilenameExtension, ".mp3", StringComparison.OrdinalIgnoreCase) = 0 Then
					builder.Append(""" MP3")
				Else
					builder.Append(""" WAVE")
				End If
				builder.Append(Environment.NewLine)

				For i As Integer = 0 To Me.Tracks.Count - 1
					Dim track = Me.Tracks(i)
					' A data track at the end of the list is left out of the written sheet.
					If track.Type = CueSheetTrackType.Data AndAlso i = Me.Tracks.Count - 1 Then
						Continue For
					End If

					' Tracks carry their own URL only when Parse found more than one source file,
					' so a FILE line is repeated per track only in that case.
					If Not track.SourceMusicFileUrl.IsEmpty Then
						builder.Append("FILE """)
						builder.Append(track.SourceMusicFileUrl(Me.ExternalCueSheetUrl.FolderPath).ToString())
						If String.Compare(track.SourceMusicFileUrl.FilenameExtension, ".mp3", StringComparison.OrdinalIgnoreCase) = 0 Then
							builder.Append(""" MP3")
						Else
							builder.Append(""" WAVE")
						End If
						builder.Append(Environment.NewLine)
					End If

					builder.Append("  TRACK ")
					builder.Append((i + 1).ToString("00"))
					If track.Type <> CueSheetTrackType.Data Then
						builder.Append(" AUDIO")
					Else
						builder.Append(" MODEx/2xxx")
					End If
					builder.Append(Environment.NewLine)
					builder.Append("    TITLE """)
					builder.Append(ReplaceDoubleQuotes(track.Title))
					builder.Append(""""c)
					builder.Append(Environment.NewLine)

					' PERFORMER is written for a track only when it differs from the album artist,
					' ignoring case; Load falls back to the album artist in the same way when
					' reading.
					If Not String.IsNullOrEmpty(track.Artist) AndAlso String.Compare(track.Artist, Me.AlbumArtist, StringComparison.OrdinalIgnoreCase) <> 0 Then
						builder.Append("    PERFORMER """)
						builder.Append(ReplaceDoubleQuotes(track.Artist))
						builder.Append(""""c)
						builder.Append(Environment.NewLine)
					End If

					' Only the track ReplayGain entries that Parse stored as name=value are
					' written back; the 22 characters skipped are the length of each prefix.
					For Each tag In track.Tags
						If tag.Code <> TagCode.FileReplayGain Then
							Continue For
						End If

						If tag.Value.StartsWith("replaygain_track_gain=", StringComparison.OrdinalIgnoreCase) Then
							Dim gainInfo = New GainInformation()
							If gainInfo.TryParse(tag.Value.Substring(22)) Then
								builder.Append("    REM replaygain_track_gain ")
								builder.Append(gainInfo.AdjustmentDb.ToString("#0.00"))
								builder.Append(" dB")
								builder.Append(Environment.NewLine)
							End If
							Continue For
						End If

						If tag.Value.StartsWith("replaygain_track_peak=", StringComparison.OrdinalIgnoreCase) Then
							Dim peakLevelValue As Double
							If Double.TryParse(tag.Value.Substring(22), peakLevelValue) Then
								builder.Append("    REM replaygain_track_peak ")
								builder.Append(peakLevelValue.ToString("#0.000000"))
							End If
							builder.Append(Environment.NewLine)
							Continue For
						End If
					Next

					' A first track that starts after zero gets INDEX 00 at 00:00:00, so the audio
					' before it stays part of track one. Other tracks get INDEX 00 only when their
					' pregap start lies before their start.
					If i = 0 AndAlso track.StartTime.MilliSeconds > 0 Then
						builder.Append("    INDEX 00 00:00:00")
						builder.Append(Environment.NewLine)
					ElseIf track.PreGapStartTime > 0 AndAlso track.StartTime.MilliSeconds > track.PreGapStartTime.MilliSeconds Then
						builder.Append("    INDEX 00 ")
						Dim pregapStartTime = New TimeSpan(track.PreGapStartTime.MilliSeconds * 10000L)
						builder.Append((pregapStartTime.Hours * 60 + pregapStartTime.Minutes).ToString("00"))
						builder.Append(":"c)
						builder.Append(pregapStartTime.Seconds.ToString("00"))
						builder.Append(":"c)
						' Milliseconds become frames at 75 per second, rounded up: 500 ms gives
						' (37500 + 74) \ 1000 = 37, and 13 ms gives 1. Minutes include whole
						' hours, so 1 h 5 min is written as 65.
						builder.Append(((pregapStartTime.Milliseconds * 75 + 74) \ 1000).ToString("00"))
						builder.Append(Environment.NewLine)
					End If
					builder.Append("    INDEX 01 ")
					Dim startTime = New TimeSpan(track.StartTime.MilliSeconds * 10000L)
					builder.Append((startTime.Hours * 60 + startTime.Minutes).ToString("00"))
					builder.Append(":"c)
					builder.Append(startTime.Seconds.ToString("00"))
					builder.Append(":"c)
					builder.Append(((startTime.Milliseconds * 75 + 74) \ 1000).ToString("00"))
					builder.Append(Environment.NewLine)
				Next

				Return builder.ToString()
			End If
		End Function

		''' <summary>
		''' Splits one sheet line into words. Whitespace separates unquoted words and a carriage
		''' return ends the line. A quoted word runs to the next lone quote, with a doubled quote
		''' kept as one, so "a ""b""" yields a "b". After an unquoted REM keyword the rest of the
		''' line is one word, so REM GENRE Pop Rock gives REM, GENRE and Pop Rock.
		''' </summary>
		Private Function ParseLine(text As String) As List(Of String)
			Dim words As New List(Of String)()
			Dim i As Integer = 0
			Dim keepCommentLineAsOneText As Boolean = False
			Dim word As New StringBuilder(256)
			Dim quoted As Boolean

			Dim c As Char
			While i < text.Length
				c = text(i)
				If Char.IsWhiteSpace(c) OrElse c = ControlChars.Cr Then
					i += 1
				Else
					word.Length = 0
					If c = """"c Then
						i += 1
						quoted = True
						While i < text.Length
							c = text(i)
							If c = """"c Then
								i += 1
								' A quote followed by another quote is an escaped quote; the
								' second one is appended by the next line.
								If i = text.Length OrElse text(i) <> """"c Then
									Exit While
								End If
							End If
							word.Append(c)
							i += 1
						End While
					Else
						quoted = False
						While True
							word.Append(c)
							i += 1
							If i >= text.Length Then
								Exit While
							End If
							c = text(i)
							If Char.IsWhiteSpace(c) AndAlso Not keepCommentLineAsOneText Then
								Exit While
							End If
							If c = ControlChars.Cr Then
								i += 1
								Exit While
							End If
						End While
					End If
					words.Add(word.ToString())

					' quoted refers to the second word at this point, so a quoted key after REM
					' keeps normal word splitting.
					If Not quoted AndAlso words.Count = 2 AndAlso String.Compare(words(0), "REM", StringComparison.OrdinalIgnoreCase) = 0 Then
						keepCommentLineAsOneText = True
					End If

					If i >= text.Length Then
						Exit While
					End If
				End If
			End While

			Return words
		End Function

		''' <summary>
		''' Fills Type, the album fields, Tags and Tracks from the text. It returns the first line
		''' it could not interpret, or Nothing when every line was usable. Single-word lines,
		''' unknown keywords and lines whose handling throws count as unusable; blank lines and the
		''' CDTEXTFILE, FLAGS, ISRC, POSTGAP and SONGWRITER keywords are ignored.
		''' </summary>
		Public Function Parse(cueSheetText As String, musicFolderPath As FolderLocation) As String
			Dim inFirstTrack = False
			Dim track As CueSheetTrack = Nothing
			Dim prevTrack As CueSheetTrack = Nothing
			Dim trackNumber = 0
			Dim pregapStartingFrame = 0
			Dim fileUrl As Url = Url.Empty
			Dim hasDifferentFiles = False
			Dim firstDifferentLine As String = Nothing

			' Character codes 0 to 4 at the start give the sheet type; empty text, or text
			' starting with any other character, is Embedded. Every leading marker character is
			' stripped before the text is stored.
			If cueSheetText.Length = 0 OrElse AscW(cueSheetText(0)) > 4 Then
				Me.Type = CueSheetType.Embedded
			Else
				Me.Type = CType(AscW(cueSheetText(0)), CueSheetType)
				Do
					cueSheetText = cueSheetText.Substring(1)
				Loop While cueSheetText.Length <> 0 AndAlso AscW(cueSheetText(0)) <= 4
			End If
			Me.sourceText = cueSheetText

			Me.Tracks.Clear()
			' Splitting on line feeds leaves any carriage return at the end of a line, which
			' ParseLine treats as whitespace.
			Dim lines = cueSheetText.Split(New Char() {ControlChars.Lf})
			For Each line As String In lines
				Try
					Dim words = Me.ParseLine(line)
					If words.Count = 1 Then
						If firstDifferentLine Is Nothing Then
							firstDifferentLine = line
						End If
					ElseIf words.Count > 1 Then
						Select Case words(0).ToUpper()
							Case "REM"
								If words.Count <> 3 Then
									Continue For
								End If
								' inFirstTrack becomes true at the first TRACK, so REM lines
								' before it go to the sheet's Tags and later ones go to the
								' current track.
								If Not inFirstTrack Then
									Dim code As TagCode
									If String.Compare(words(1), "DATE", StringComparison.OrdinalIgnoreCase) = 0 Then
										Me.Tags.Add(New TagCodeValuePair(TagCode.Year, words(2)))
									ElseIf Fields.TryParse(words(1), code) Then
										Me.Tags.Add(New TagCodeValuePair(code, words(2).Trim()))
									Else
										If String.Compare(words(1), "replaygain_album_gain", StringComparison.OrdinalIgnoreCase) = 0 Then
											Dim gainInfo = New GainInformation()
											If Not gainInfo.TryParse(words(2)) Then
												Continue For
											End If
											Me.Tags.Add(New TagCodeValuePair(TagCode.FileReplayGain, "replaygain_album_gain=" & gainInfo.AdjustmentDb.ToString()))
										ElseIf String.Compare(words(1), "replaygain_album_peak", StringComparison.OrdinalIgnoreCase) = 0 Then
											Me.Tags.Add(New TagCodeValuePair(TagCode.FileReplayGain, "replaygain_album_peak=" & words(2)))
										End If
									End If
								Else
									Dim code As TagCode
									If String.Compare(words(1), "DATE", StringComparison.OrdinalIgnoreCase) = 0 Then
										track.Tags.Add(New TagCodeValuePair(TagCode.Year, words(2)))
									ElseIf Fields.TryParse(words(1), code) Then
										track.Tags.Add(New TagCodeValuePair(code, words(2).Trim()))
									Else
										If String.Compare(words(1), "replaygain_track_gain", StringComparison.OrdinalIgnoreCase) = 0 Then
											Dim gainInfo = New GainInformation()
											If Not gainInfo.TryParse(words(2)) Then
												Continue For
											End If
											track.Tags.Add(New TagCodeValuePair(TagCode.FileReplayGain, "replaygain_track_gain=" & gainInfo.AdjustmentDb.ToString()))
										ElseIf String.Compare(words(1), "replaygain_track_peak", StringComparison.OrdinalIgnoreCase) = 0 Then
											track.Tags.Add(New TagCodeValuePair(TagCode.FileReplayGain, "replaygain_track_peak=" & words(2)))
										End If
									End If
								End If
							Case "CATALOG"
								Me.Catalog = words(1)
							Case "TRACK"
								prevTrack = track
								inFirstTrack = True
								pregapStartingFrame = 0
								track = New CueSheetTrack()
								Dim parsedTrackNo As Integer
								' A track number that does not parse continues from the previous
								' track's number.
								If Int32.TryParse(words(1), parsedTrackNo) Then
									trackNumber = parsedTrackNo
								Else
									trackNumber += 1
								End If
								track.TrackNo = trackNumber
								If words.Count > 2 AndAlso String.Compare(words(2), "AUDIO", StringComparison.OrdinalIgnoreCase) = 0 Then
									track.Type = CueSheetTrackType.Audio
								Else
									track.Type = CueSheetTrackType.Data
								End If
								' The track starts with the most recent FILE; INDEX 01 sets it
								' again in case a FILE line came in between.
								track.SourceMusicFileUrl = fileUrl
								Me.Tracks.Add(track)
							Case "TITLE"
								Dim title = words(1)
								For i As Integer = 2 To words.Count - 1
									title &= " " & words(i)
								Next
								If Not inFirstTrack Then
									Me.Album = title.Trim()
								ElseIf track IsNot Nothing Then
									track.Title = title.Trim()
								End If
							Case "PERFORMER"
								Dim performer = words(1)
								For i As Integer = 2 To words.Count - 1
									performer &= " " & words(i)
								Next
								If Not inFirstTrack Then
									Me.AlbumArtist = performer.Trim()
								ElseIf track IsNot Nothing Then
									track.Artist = performer.Trim()
								End If
							' A FILE after the first TRACK hints at more than one source; this is
							' confirmed after the loop. Only the file name word is kept, and any
							' type keyword after it is ignored. Relative names are resolved
							' against the external sheet's folder when there is one, otherwise
							' against the music folder.
							Case "FILE"
								If inFirstTrack Then
									hasDifferentFiles = True
								End If
								fileUrl = New Url(words(1).Trim())
								If Not fileUrl.IsUrlRooted Then
									fileUrl = FileLocation.BuildUrl(If(Me.ExternalCueSheetUrl.IsEmpty, musicFolderPath, Me.ExternalCueSheetUrl.FolderPath), CStr(fileUrl))
								End If
							Case "PREGAP"
								Dim time = words(1).Split(New Char() {":"c})
								Dim minute As Integer
								Dim second As Integer
								Dim frame As Integer
								If time.Length <> 3 OrElse Not Int32.TryParse(time(0), minute) OrElse Not Int32.TryParse(time(1), second) OrElse Not Int32.TryParse(time(2), frame) Then
									Continue For
								End If
								' Times are minutes:seconds:frames at 75 frames per second, so
								' 02:30:10 is 9000 + 2250 + 10 = 11260 frames.
								pregapStartingFrame = minute * 60 * 75 + second * 75 + frame
							Case "INDEX"
								If words.Count <> 3 Then
									Continue For
								End If
								Dim index As Integer
								If Not Int32.TryParse(words(1), index) Then
									Continue For
								End If
								Dim time = words(2).Split(New Char() {":"c})
								Dim minute As Integer
								Dim second As Integer
								Dim frame As Integer
								If time.Length <> 3 OrElse Not Int32.TryParse(time(0), minute) OrElse Not Int32.TryParse(time(1), second) OrElse Not Int32.TryParse(time(2), frame) Then
									Continue For
								End If
								Dim startingFrame = minute * 60 * 75 + second * 75 + frame
								' An explicit INDEX 00 sets the pregap start. A track without one
								' uses its INDEX 01 minus any PREGAP length; for example, PREGAP
								' 00:02:00 (150 frames) before INDEX 01 03:00:00 (13500) gives
								' 13350. Each INDEX 01 also sets the previous track's FrameCount
								' to the gap between their starts; the last track's count is not
								' set here.
								Select Case index
									Case 0
										track.PreGapStartingFrame = startingFrame
									Case 1
										track.SourceMusicFileUrl = fileUrl
										If track.PreGapStartingFrame = 0 Then
											track.PreGapStartingFrame = startingFrame - pregapStartingFrame
										End If
										track.StartingFrame = startingFrame
										If prevTrack IsNot Nothing Then
											prevTrack.FrameCount = track.StartingFrame - prevTrack.StartingFrame
										End If
									Case Else
								End Select
							Case "CDTEXTFILE", "FLAGS", "ISRC", "POSTGAP", "SONGWRITER"
							Case Else
								If firstDifferentLine Is Nothing Then
									firstDifferentLine = line
								End If
						End Select
					End If
				Catch ex As Exception
					' Any exception while handling a line, such as an INDEX before any TRACK while
					' track is still unset, marks that line as the first unusable one; parsing
					' carries on with the next line.
					If firstDifferentLine Is Nothing Then
						firstDifferentLine = line
					End If
				End Try
			Next

			' The last FILE becomes the album source. Per-track URLs survive only if some track
			' names a different source; otherwise they are all cleared, which makes
			' IsSingleFileAlbum true.
			Me.SourceMusicFileUrl = fileUrl
			If hasDifferentFiles Then
				hasDifferentFiles = False
				For Each track In Me.Tracks
					If track.SourceMusicFileUrl <> Me.SourceMusicFileUrl Then
						hasDifferentFiles = True
						Exit For
					End If
				Next
			End If
			If Not hasDifferentFiles Then
				For Each track In Me.Tracks
					track.SourceMusicFileUrl = Url.Empty
				Next
			End If

			Return firstDifferentLine
		End Function

		Public Sub New()
		End Sub

		''' <summary>
		''' Set by Parse from the leading marker character and written back by ToString.
		''' </summary>
		Public Type As CueSheetType
		''' <summary>
		''' When set, relative FILE names resolve against its folder instead of the music folder.
		''' </summary>
		Public ExternalCueSheetUrl As Url

		Public SourceMusicFileUrl As Url
		Public AlbumArtist As String
		Public Album As String
		Public AlbumGain As String
		''' <summary>
		''' Sheet-level tags; ToString writes them back as REM lines.
		''' </summary>
		Public Tags As List(Of TagCodeValuePair) = New List(Of TagCodeValuePair)()
		''' <summary>
		''' Kept in sheet order; Load, RestoreRatingAndPlayCount and SetRatingAndPlayCounts all pair
		''' entries by index.
		''' </summary>
		Public Tracks As List(Of CueSheetTrack) = New List(Of CueSheetTrack)()

		Public Catalog As String
		Public DiscId As String

		Public Duration As Duration

		Public RippedAsSingleAlbumFile As Boolean = True

#Region "FrameCount property"

		''' <summary>
		''' Setting the frame count keeps Duration in step. A frame is 588 samples at 44100 Hz, so
		''' 75 frames give 75 * 588 * 1000 \ 44100 = 1000 ms. Long arithmetic keeps large counts
		''' from overflowing before the division.
		''' </summary>
		Public Property FrameCount As Integer
			Get
				Return frameCountProperty
			End Get
			Set
				frameCountProperty = value
				Me.Duration.MilliSeconds = CInt(value * 588L * 1000L \ 44100L)
			End Set
		End Property

		Private frameCountProperty As Integer

#End Region

		Public ReadOnly Property AudioTrackCount As Integer
			Get
				Dim count As Integer = 0
				For i As Integer = 0 To Me.Tracks.Count - 1
					If Me.Tracks(i).Type = CueSheetTrackType.Audio Then
						count += 1
					End If
				Next
				Return count
			End Get
		End Property

		''' <summary>
		''' Requires at least one track. Starts from the first track's state and returns Partial as
		''' soon as a later track disagrees; for example, play counts 3 and 0 give Partial, while 0
		''' and 0 give NotPlayed.
		''' </summary>
		Public ReadOnly Property AlbumPlayed As AlbumPlayedStatus
			Get
				Dim status As AlbumPlayedStatus = If(Me.Tracks(0).PlayCount = 0, AlbumPlayedStatus.NotPlayed, AlbumPlayedStatus.Played)
				For i As Integer = 1 To Me.Tracks.Count - 1
					If Me.Tracks(i).PlayCount = 0 Then
						If status = AlbumPlayedStatus.Played Then
							Return AlbumPlayedStatus.Partial
						End If
					ElseIf status = AlbumPlayedStatus.NotPlayed Then
						Return AlbumPlayedStatus.Partial
					End If
				Next
				Return status
			End Get
		End Property

		''' <summary>
		''' The latest play date over all tracks, or DateTime.MinValue when the list is empty or no
		''' date is later.
		''' </summary>
		Public ReadOnly Property DateLastPlayed As DateTime
			Get
				Dim maxDateLastPlayed As DateTime = DateTime.MinValue
				For i As Integer = 0 To Me.Tracks.Count - 1
					Dim lastPlayed = Me.Tracks(i).DateLastPlayed
					If lastPlayed > maxDateLastPlayed Then
						maxDateLastPlayed = lastPlayed
					End If
				Next
				Return maxDateLastPlayed
			End Get
		End Property

		''' <summary>
		''' Sums a statistic over audio tracks; any field other than play count, skip count and
		''' rating gives 0. Each counted rating adds rating * 1024 + 1, so the sum holds both the
		''' rating total and the number of rated tracks: ratings 80 and 60 give 143362, that is 140
		''' * 1024 + 2. Zero ratings are left out when the tagging setting excludes them.
		''' </summary>
		Default Public ReadOnly Property Total(field As TagCode) As Integer
			Get
				Dim sum As Integer = 0
				For i As Integer = 0 To Me.Tracks.Count - 1
					If Me.Tracks(i).Type = CueSheetTrackType.Audio Then
						Select Case field
							Case TagCode.FilePlayCount
								sum += Me.Tracks(i).PlayCount
							Case TagCode.FileSkipCount
								sum += Me.Tracks(i).SkipCount
							Case TagCode.Rating
								Dim rating As Integer = Me.Tracks(i).Rating
								If rating > 0 OrElse (rating = 0 AndAlso Not MusicBee.Settings.TaggingSettings.MetaData.AutoCalcAlbumExZeroRating) Then
									sum += rating * 1024 + 1
								End If
						End Select
					End If
				Next
				Return sum
			End Get
		End Property

		''' <summary>
		''' The text Parse stored after removing the marker characters; while it is set, ToString
		''' returns it instead of rebuilding the sheet.
		''' </summary>
		Private sourceText As String = Nothing
	End Class

End Namespace
