' Works out where each track's file should sit under a path pattern, records that in a
' StationDraft, and then applies a list of drafts. BuildWriteResult flags missing files,
' video-kind paths, empty patterns and missing tags. It asks NeedsRename whether the current path
' already fits the pattern, and when it does not, ResolveFreeName picks the target path.
' ApplyWrites walks the drafts in order and dispatches on TrackActions to TrackLibrary calls that
' share one TrackSelection. It raises the shared per-index events as it goes and reports the
' collected renames in its Finally block.
Imports MusicBee.Media

'''<summary>
''' track processing
'''</summary>
Friend NotInheritable Class TrackFileNamer


#Region " fields "
	Public IsEnabled As Boolean
	Public TagProvider As FolderPath
	''' <summary>
	''' Pattern used by the instance overload of ResolveFreeName and by ToString; the other methods
	''' take the pattern as an argument.
	''' </summary>
	Public DefaultTags As New PathPattern
#End Region 'fields

#Region " events "
	''' <summary>
	''' The events are Shared, so handlers subscribe on the class and hear every ApplyWrites call;
	''' ItemIndex is the position in the Results list.
	''' </summary>
	Public Shared Event ItemStarting As ItemStartingHandler
	Public Shared Event ItemFailed As ItemFailedHandler
	Public Shared Event PathFailed As PathFailedHandler
	Public Shared Event ItemFinished As ItemFinishedHandler
#End Region 'events

#Region " methods "

	Public Delegate Sub ItemStartingHandler(ByVal ItemIndex As Integer)
	Public Delegate Sub ItemFinishedHandler(ByVal ItemIndex As Integer)
	Public Delegate Sub PathFailedHandler(ByVal Path As FilePath2, ByVal Ex As Exception)
	Public Delegate Sub ItemFailedHandler(ByVal ItemIndex As Integer, ByVal Ex As Exception)

	''' <summary>
	''' Renders the default pattern as a relative path with a leading backslash and a fixed .mp3
	''' extension, whatever the track's real extension is.
	''' </summary>
	Public Overrides Function ToString() As String
		Return "\" & DefaultTags.ToString & ".mp3"
	End Function

	''' <summary>
	''' whether the track has to be renamed to match the pattern
	''' </summary>
	Public Shared Function NeedsRename(ByVal Track As MediaFile, ByVal Pattern As PathPattern) As Boolean
		' A missing pattern, or one with no folder and no nodes, never asks for a rename.
		If Pattern Is Nothing OrElse (Pattern.Folder.IsEmpty() AndAlso Pattern.Nodes.Length = 0) Then Return False
		Dim CurrentFilePath As FilePath2 = Track.Path
		Dim Extension As String = CurrentFilePath.GetFullExtension()
		If 0 = String.Compare(CStr(Pattern.BuildFilePath(Pattern.Folder, Track, Extension, 0)), CStr(CurrentFilePath), StringComparison.Ordinal) Then Return False
		Dim CurrentFilename As String = CurrentFilePath.GetFileName()
		' Points at the last character before the extension; for "Song_12.mp3" with ".mp3" that is
		' '2', and the loop below walks back over the digits to the '_'.
		Dim FileNumIndex As Integer = CurrentFilename.Length - Extension.Length - 1
		While FileNumIndex >= 0 AndAlso Char.IsDigit(CurrentFilename.Chars(FileNumIndex))
			FileNumIndex -= 1
		End While
		' Without a '_' just before the trailing digits the name is not a numbered duplicate, so
		' the mismatch found above means a rename.
		If FileNumIndex < 0 OrElse CurrentFilename.Chars(FileNumIndex) <> "_"c Then Return True
		Dim DestinationFilePath As FilePath2 = Pattern.BuildFilePath(Pattern.Folder, Track, Extension, 0)
		' Strips the "_N" suffix, so "Song_12.mp3" becomes "Song.mp3" in the same folder; if that
		' still differs from the pattern path, the file must move.
		If 0 <> String.Compare(CStr(DestinationFilePath), CStr(TempFiles.ResolveFile(CurrentFilePath.GetDirectory(), CurrentFilename.Substring(0, FileNumIndex) & Extension)), StringComparison.Ordinal) Then Return True
		' The file is a numbered copy of the pattern path, so it keeps its numbered name only
		' while DeviceRegistry.IsDirectory is true for that path, matching the loop condition in
		' ResolveFreeName.
		Return Not DeviceRegistry.IsDirectory(DestinationFilePath)
	End Function

	''' <summary>
	''' build the result for a track
	''' </summary>
	Public Shared Function BuildWriteResult(ByVal Track As MediaFile, ByVal Kind As MediaKind, ByVal Pattern As PathPattern, ByVal ErrorsIgnored As Boolean) As StationDraft
		Dim result As New StationDraft(Track)
		' The first two checks return early, so a missing file or a video-kind path never gets
		' tags, a destination or actions.
		If Track.IsMissing() Then
			result.Flags = Level.MissingFile
			result.Message = Localiser.GetText("Org.msg.nolo", "not located")
			Return result
		End If
		If Track.Path.GetPathKind() = FileKind2.Video Then
			result.Flags = Level.UnidentifiableType
			Return result
		End If
		' A null pattern is flagged as an error and an empty one as no change. Either way only a
		' category change to Music, AudioBook or Video is queued, and the current path is kept.
		If Pattern Is Nothing OrElse (Pattern.Folder.IsEmpty() AndAlso Pattern.Nodes.Length = 0) Then
			If Pattern Is Nothing Then
				result.Flags = Level.ErrorOccurred
			Else
				result.Flags = Level.NoChange
			End If
			If Track.Category <> Kind Then
				Select Case Kind
					Case MediaKind.Music
						result.TrackActions = Flag.MakeMusic
					Case MediaKind.AudioBook
						result.TrackActions = Flag.MakeAudioBook
					Case MediaKind.Video
						result.TrackActions = Flag.MakeVideo
				End Select
				result.DestinationFile = Track.Path
			End If
		Else
			result.Tags = Pattern
			If Pattern.HasMissingTags(Track, False) Then
				' Builds ", a, b" from every tag CollectUsedTags returns, then Substring(2) drops
				' the leading separator.
				Dim MissingKeysString As String = ""
				For Each Tag As TagCode In Pattern.CollectUsedTags(Track)
					MissingKeysString &= ", " & TagCache.GetTagName(Tag)
				Next
				result.Message = Localiser.GetText("TM.msg.Mita", "missing tags:") & " " & MissingKeysString.Substring(2)
				' Or keeps any flags already set; missing tags mark the draft but do not stop the
				' rename below.
				result.Flags = result.Flags Or Level.MissingTagInfo
			End If
			' When no rename is needed, TrackActions is not set here.
			If Not TrackFileNamer.NeedsRename(Track, Pattern) Then
				result.DestinationFile = Track.Path
			Else
				' Duplicate suffixes are tried only when errors are not ignored; MediaKind.None
				' maps to MakeOther.
				result.DestinationFile = ResolveFreeName(Track, Pattern, Not ErrorsIgnored)
				Select Case Kind
					Case MediaKind.None
						result.TrackActions = Flag.MakeOther
					Case MediaKind.Music
						result.TrackActions = Flag.MakeMusic
					Case MediaKind.AudioBook
						result.TrackActions = Flag.MakeAudioBook
					Case MediaKind.Video
						result.TrackActions = Flag.MakeVideo
				End Select
			End If
		End If
		Return result
	End Function

	''' <summary>
	''' organize tracks
	''' </summary>
	Public Shared Sub ApplyWrites(ByVal Results As IList(Of StationDraft), ByVal DeleteFromLibraryAfterMoving As Boolean, ByVal RemoveFromPlaylistsAsWell As Boolean)
		Dim Result As StationDraft, Track As MediaFile
		' One selection collects the rename pairs of every move, so they are announced together in
		' the outer Finally.
		Dim selection As New TrackSelection
		Try
			For index As Integer = 0 To Results.Count - 1
				Result = Results(index)
				Try
					' Drafts with no action are skipped without raising any event.
					If Result.TrackActions <> Flag.None Then
						RaiseEvent ItemStarting(index)
						Track = Result.Station
						' The actions run in a Finally block, which on the .NET Framework defers a
						' thread abort until the move or rename has finished.
						Try
						Finally
							Select Case Result.TrackActions
								Case Flag.MakeMusic
									Result.Station = TrackLibrary.MoveTrack(selection, Track, MediaKind.Music, False, Result.DestinationFile)
								Case Flag.MakePodcast
									' Podcast moves pass no destination path.
									Result.Station = TrackLibrary.MoveTrack(selection, Track, MediaKind.Podcast, False, Nothing)
								Case Flag.MakeVideo
									Result.Station = TrackLibrary.MoveTrack(selection, Track, MediaKind.Video, False, Result.DestinationFile)
								Case Flag.MakeAudioBook
									Result.Station = TrackLibrary.MoveTrack(selection, Track, MediaKind.AudioBook, False, Result.DestinationFile)
								Case Flag.MakeOther
									If RemoveFromPlaylistsAsWell Then
										FileServices.FileServices.FileService.SynchronizePlaylists(Result.DestinationFile, True)
									End If
									If DeleteFromLibraryAfterMoving Then
										' In this branch Result.Station is not updated.
										TrackLibrary.ResolveTrackTarget(Track, Result.DestinationFile, MediaKind.Other, Nothing)
									Else
										Dim OriginalCategory As MediaKind = Track.Category
										Result.Station = TrackLibrary.RenameTrack(selection, Track, Result.DestinationFile, MediaKind.Other, Nothing)
										' Renaming to Other would drop the Inbox category, so it
										' is put back on the new track.
										If OriginalCategory = MediaKind.Inbox Then Result.Station.Category = MediaKind.Inbox
									End If
								Case Flag.ClipTagInfo
									Dim change As New TagChangeRecord(Track, Nothing)
									' Marks the change as already applied, with Rating as the only
									' changed tag, before queuing the tag write.
									change._wasApplied = True
									change._changedTags = New TagCode() {TagCode.Rating}
									TrackLibrary.QueueTagWrite(change)
							End Select
						End Try
						RaiseEvent ItemFinished(index)
					End If
				Catch TAE As Threading.ThreadAbortException
					'allow thread abort exceptions
				Catch Ex As Exception
					' A failed item is reported by its index, and the loop moves on to the next
					' draft.
					RaiseEvent ItemFailed(index, Ex)
				End Try
			Next
			' Reached only after the loop completes; NotifyRenamed below runs even when it is not.
			TrackLibrary.FlushPendingMoves()
		Finally
			TrackLibrary.NotifyRenamed(selection.Pairs)
		End Try
	End Sub

	''' <summary>
	''' get first available path
	''' </summary>
	Public Function ResolveFreeName(ByVal Track As MediaFile, ByVal ResolveErrors As Boolean) As FilePath2
		Return ResolveFreeName(Track, DefaultTags, ResolveErrors)
	End Function


	''' <summary>
	''' get first available path
	''' </summary>
	Public Shared Function ResolveFreeName(ByVal Track As MediaFile, ByVal Pattern As PathPattern, ByVal ResolveErrors As Boolean) As FilePath2
		Dim OriginalFilePath As FilePath2 = Track.Path
		Dim Extension As String = OriginalFilePath.GetFullExtension()
		Dim FirstAvailableName As FilePath2
		Dim DuplicateNumber As Integer = 0
		Do
			FirstAvailableName = Pattern.BuildFilePath(Pattern.Folder, Track, Extension, 0)
			' Without ResolveErrors, or when the pattern path equals the track's own path, the
			' plain pattern path is returned at once.
			If ResolveErrors AndAlso FirstAvailableName <> OriginalFilePath Then
				If DuplicateNumber > 0 Then
					Dim S As String = FirstAvailableName.GetFileName()
					' Each pass rebuilds the base path and adds the current number, giving
					' "Song.mp3", then "Song_1.mp3", then "Song_2.mp3", for as long as
					' DeviceRegistry.IsDirectory stays true.
					FirstAvailableName.SetFileName(S.Substring(0, S.Length - Extension.Length) & "_" & DuplicateNumber & Extension)
				End If
				DuplicateNumber += 1
			Else
				Exit Do
			End If
		Loop While DeviceRegistry.IsDirectory(FirstAvailableName)
		Return FirstAvailableName
	End Function

#End Region 'methods

End Class
