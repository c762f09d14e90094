' Maps soundtrack albums and tracks to movie titles and picture files, lays out the cache folders,
' and turns timestamped lyrics text into timed segments. SoundtrackPictureManager loads its
' title-to-movie dictionary from a binary file once, in its shared constructor. Callers change the
' live dictionary from GetTitleToMovieMapping and persist it with SaveTitleToMovieMapping. Picture
' lookups key on the album, plus the track title when artist and album artist differ, and either
' match local file names or pass the mapped movie and ImdbCode to a web query. Lyrics.ParseLyrics
' yields LyricsSegment arrays that GetText turns back into lines.
Imports System.IO

Namespace Media
	''' <summary>
	''' One saved association; on load Title becomes the dictionary key, while Movie and ImdbCode
	''' say what to search for, and either may be empty.
	''' </summary>
	Friend Class SoundTrackMapping
		Public Title As String
		Public ImdbCode As String
		Public Movie As String
	End Class

	Friend Class SoundtrackPictureManager
		''' <summary>
		''' Runs once before first use; shared field initializers have already run, so
		''' savedMappingsUrl is set. A missing file leaves the dictionary empty. Any read error,
		''' including Add throwing on a title already present under case-insensitive comparison, is
		''' swallowed, keeping the entries added so far.
		''' </summary>
		Shared Sub New()
			Try
				If Win32.NativeIO.File.Exists(SoundtrackPictureManager.savedMappingsUrl) Then
					Using sourceStream As FileStream = Win32.NativeIO.File.OpenReadStream(SoundtrackPictureManager.savedMappingsUrl, FileShare.Read, FileOptions.SequentialScan, False)
						Using reader As New BinaryReader(sourceStream)
							' Header mirrors SaveTitleToMovieMapping: version, then an Int32, a
							' Boolean and three Int32 values read and discarded, then the record
							' count.
							Dim version As Integer = reader.ReadInt32()
							reader.ReadInt32()
							reader.ReadBoolean()
							reader.ReadInt32()
							reader.ReadInt32()
							reader.ReadInt32()
							Dim count As Integer = reader.ReadInt32()
							For index As Integer = 0 To count - 1
								Dim mapping As New SoundTrackMapping()
								mapping.Title = reader.ReadString()
								mapping.Movie = reader.ReadString()
								' Version 1 records hold only Title and Movie, so ImdbCode stays
								' Nothing for them.
								If version >= 2 Then
									mapping.ImdbCode = reader.ReadString()
								End If
								SoundtrackPictureManager.titleToMovieMapping.Add(mapping.Title, mapping)
							Next index
						End Using
					End Using
				End If
			Catch
			End Try
		End Sub

		Public Shared Function GetTitleToMovieMapping() As Dictionary(Of String, SoundTrackMapping)
			Return SoundtrackPictureManager.titleToMovieMapping
		End Function

		''' <summary>
		''' Rewrites the whole file from the dictionary, always as version 2 so the loader reads
		''' three strings per record; errors are swallowed, so the caller gets no sign of a failed
		''' save.
		''' </summary>
		Public Shared Sub SaveTitleToMovieMapping()
			Dim mapping As SoundTrackMapping
			Try
				Using sourceStream As FileStream = Win32.NativeIO.File.OpenWriteStream(SoundtrackPictureManager.savedMappingsUrl, FileMode.Create, FileAccess.Write, FileShare.None, 4096, False)
					Using writer As New BinaryWriter(sourceStream)
						writer.Write(2)
						writer.Write(0)
						writer.Write(False)
						writer.Write(0)
						writer.Write(0)
						writer.Write(0)
						writer.Write(SoundtrackPictureManager.titleToMovieMapping.Count)
						For Each mapping In SoundtrackPictureManager.titleToMovieMapping.Values
							writer.Write(mapping.Title)
							' BinaryWriter.Write(String) throws on Nothing, so missing Movie and
							' ImdbCode are written as empty strings; Title is written as it is.
							writer.Write(If(mapping.Movie Is Nothing, "", mapping.Movie))
							writer.Write(If(mapping.ImdbCode Is Nothing, "", mapping.ImdbCode))
						Next mapping
					End Using
				End Using
			Catch
			End Try
		End Sub

		''' <summary>
		''' True only when an entry exists and has a Movie, or an ImdbCode that is neither empty nor
		''' the literal text "null"; GetPictureUrls applies the same ImdbCode rule.
		''' </summary>
		Public Shared Function IsTitleMappedToMovie(ByVal title As String) As Boolean
			Dim mapping As SoundTrackMapping
			Return SoundtrackPictureManager.titleToMovieMapping.TryGetValue(title, mapping) AndAlso (Not String.IsNullOrEmpty(mapping.Movie) OrElse (Not String.IsNullOrEmpty(mapping.ImdbCode) AndAlso mapping.ImdbCode <> "null"))
		End Function

		''' <summary>
		''' Needs an album tag plus either a Soundtrack, Musical or OST genre, or at least one saved
		''' picture; the picture check passes primaryPictureOnly, so it stops at the first image
		''' found.
		''' </summary>
		Public Shared Function IsSoundTrack(ByVal [file] As MediaFile) As Boolean
			Dim genres As String() = [file].GetTagValues(TagCode.Genre)
			Return [file].AlbumHasValue AndAlso (StringHelper.IsInList(genres, "Soundtrack", Int32.MaxValue) OrElse StringHelper.IsInList(genres, "Musical", Int32.MaxValue) OrElse StringHelper.IsInList(genres, "OST", Int32.MaxValue) OrElse SoundtrackPictureManager.GetSavedPictureUrls([file], True).Count > 0)
		End Function

		''' <summary>
		''' When artist and album artist differ (case ignored) the track gets its own key: Album
		''' "Alpha", Title "Song", Artist "A", AlbumArtist "Various" gives "Alpha--Song", while
		''' equal artists give just "Alpha". GetSavedPictureUrls uses the same artist test.
		''' </summary>
		Public Shared Function GetSoundTrackMovieKey(ByVal [file] As MediaFile) As String
			If String.Compare([file](TagCode.Artist), [file](TagCode.AlbumArtist), StringComparison.OrdinalIgnoreCase) <> 0 Then
				Return [file](TagCode.Album) & "--" & [file](TagCode.Title)
			End If
			Return [file](TagCode.Album)
		End Function

		''' <summary>
		''' Returns Nothing both when no entry exists for the key and when the entry has no Movie.
		''' </summary>
		Public Shared Function GetMovieTitle(ByVal [file] As MediaFile) As String
			Dim mapping As SoundTrackMapping
			If Not SoundtrackPictureManager.titleToMovieMapping.TryGetValue(SoundtrackPictureManager.GetSoundTrackMovieKey([file]), mapping) Then
				Return Nothing
			End If
			Return mapping.Movie
		End Function

		''' <summary>
		''' File names without extension from the top level of the soundtrack pictures folder,
		''' compared ignoring case; every file counts, not only images.
		''' </summary>
		Public Shared Function GetCachedTitles() As HashSet(Of String)
			Dim hashSet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
			For Each imageFileUrl As Url In Win32.NativeIO.Directory.EnumerateUrls(Settings.TaggingSettings.Artwork.SoundtrackPicturesLocation, Nothing, Win32.DirectorySearchOption.TopDirectoryOnly, False)
				hashSet.Add(imageFileUrl.FilenameWithoutExtension)
			Next imageFileUrl
			Return hashSet
		End Function

		Public Shared Function GetSavedPictureUrls(ByVal [file] As MediaFile) As List(Of NamedPictureUrl)
			Return SoundtrackPictureManager.GetSavedPictureUrls([file], False)
		End Function

		''' <summary>
		''' Album pictures are files named after the album; for a track whose artist differs from
		''' the album artist, album--title pictures replace them when any exist. With Alpha.jpg,
		''' Alpha--Song.jpg and Alpha--Other.jpg, and local names equal to the tags, track Song gets
		''' only Alpha--Song.jpg in that case, otherwise only Alpha.jpg, since the other two have
		''' "--" right after the album name. Any exception ends the search and returns what was
		''' collected.
		''' </summary>
		Private Shared Function GetSavedPictureUrls(ByVal [file] As MediaFile, ByVal primaryPictureOnly As Boolean) As List(Of NamedPictureUrl)
			Dim namedPictureUrls As New List(Of NamedPictureUrl)()
			Try
				Dim album As String = [file](TagCode.Album)
				Dim albumLocalFilename As String = FileLocation.GetLocalFilename(album & "--" & [file](TagCode.Title))
				Dim isSoundTrack As Boolean = String.Compare([file](TagCode.Artist), [file](TagCode.AlbumArtist), StringComparison.OrdinalIgnoreCase) <> 0
				Dim titlePictureUrls As New List(Of NamedPictureUrl)()
				For Each pictureUrl As Url In Win32.NativeIO.Directory.EnumerateUrls(Settings.TaggingSettings.Artwork.SoundtrackPicturesLocation, FileLocation.GetLocalFilename(album) & "*.*", Win32.DirectorySearchOption.TopDirectoryOnly, False)
					' An extension counts when it is found within the semicolon list, case
					' ignored.
					If ".jpg;.jpeg;.png;.bmp;".IndexOf(pictureUrl.FilenameExtension, StringComparison.OrdinalIgnoreCase) <> -1 Then
						' For the primary picture any image matching the album prefix is enough,
						' and the per-track split below is skipped.
						If primaryPictureOnly Then
							namedPictureUrls.Add(New NamedPictureUrl(album, pictureUrl))
							Exit For
						End If
						Dim filename As String = pictureUrl.Filename
						If isSoundTrack AndAlso filename.StartsWith(albumLocalFilename, StringComparison.OrdinalIgnoreCase) Then
							titlePictureUrls.Add(New NamedPictureUrl(album, pictureUrl))
						ElseIf filename.Substring(album.Length, 2) <> "--" Then
							namedPictureUrls.Add(New NamedPictureUrl(album, pictureUrl))
						End If
					End If
				Next pictureUrl
				' Per-track pictures take priority over album pictures when any were found.
				If titlePictureUrls.Count > 0 Then
					namedPictureUrls = titlePictureUrls
				End If
			Catch
			End Try
			Return namedPictureUrls
		End Function

		''' <summary>
		''' Stores the picture as JPEG named after the title's local file name, so saving under the
		''' album name or the album--title key makes it visible to GetSavedPictureUrls.
		''' </summary>
		Public Shared Sub SaveUserPicture(ByVal title As String, ByVal imageData As BufferedData)
			ImagingHelper.Save(ImagingHelper.GetImageData(imageData, System.Drawing.Imaging.ImageFormat.Jpeg, System.Drawing.Size.Empty), FileLocation.BuildUrl(Settings.TaggingSettings.Artwork.SoundtrackPicturesLocation, FileLocation.GetLocalFilename(title) & ".jpg"))
		End Sub

		''' <summary>
		''' movieTitle is first tried as a mapping key; a mapped Movie replaces it both as the
		''' search text and as the Name of every result. Without a mapping the query gets the title
		''' unchanged and no codes.
		''' </summary>
		Public Shared Function GetPictureUrls(ByVal movieTitle As String) As List(Of NamedPictureUrl)
			Dim imdbCodes As String() = Nothing
			Dim mapping As SoundTrackMapping
			If SoundtrackPictureManager.titleToMovieMapping.TryGetValue(movieTitle, mapping) Then
				Dim imdbCode As String = If(String.IsNullOrEmpty(mapping.ImdbCode) OrElse mapping.ImdbCode = "null", Nothing, mapping.ImdbCode)
				If imdbCode IsNot Nothing Then
					' Two slots: a code starting with "tt" goes in slot 0, any other in slot 1,
					' and the unused slot stays Nothing.
					imdbCodes = New String(1) {}
					If Not imdbCode.StartsWith("tt", StringComparison.Ordinal) Then
						imdbCodes(1) = imdbCode
					Else
						imdbCodes(0) = imdbCode
					End If
				End If
				If Not String.IsNullOrEmpty(mapping.Movie) Then
					movieTitle = mapping.Movie
				End If
			End If
			Dim namedPictureUrls As New List(Of NamedPictureUrl)()
			For Each pictureUrl As Url In WebServices.SoundTrackQuery.GetSoundTrackPictureUrls(movieTitle, imdbCodes)
				namedPictureUrls.Add(New NamedPictureUrl(movieTitle, pictureUrl))
			Next pictureUrl
			Return namedPictureUrls
		End Function

		''' <summary>
		''' Shared initializers run before the shared constructor, which reads this path.
		''' </summary>
		Private Shared savedMappingsUrl As Url = FileLocation.BuildUrl(Settings.EnvironmentSettings.ApplicationDataPath, "SavedSountrackMappings.dat")
		''' <summary>
		''' Keys ignore case, so titles differing only in case share one entry.
		''' </summary>
		Private Shared ReadOnly titleToMovieMapping As New Dictionary(Of String, SoundTrackMapping)(StringComparer.OrdinalIgnoreCase)
		Private Shared pictureLocationValue As FolderLocation
	End Class

	Friend Class ResourceCacheManager
		''' <summary>
		''' Runs once before first use. If the root is missing outside portable mode, an existing
		''' InternalCache folder under ApplicationDataPath is moved to the new root under
		''' LocalApplicationDataPath so its contents are kept; with no old folder, or a failed move,
		''' an empty root is created.
		''' </summary>
		Shared Sub New()
			If Not Win32.NativeIO.Directory.Exists(ResourceCacheManager.rootPath) Then
				Dim moved As Boolean = False
				If Not Settings.EnvironmentSettings.PortableMode Then
					Dim oldCachePath As FolderLocation = FolderLocation.BuildPath(Settings.EnvironmentSettings.ApplicationDataPath, "InternalCache")
					If Win32.NativeIO.Directory.Exists(oldCachePath) Then
						' The parent must exist for the move to have a destination.
						Win32.NativeIO.Directory.Create(ResourceCacheManager.rootPath.ParentPath, True)
						If Win32.NativeIO.Directory.Move(oldCachePath, ResourceCacheManager.rootPath, True) Then
							moved = True
						End If
					End If
				End If
				If Not moved Then
					Win32.NativeIO.Directory.Create(ResourceCacheManager.rootPath, True)
				End If
			End If
			' The album covers, artist thumbnail and artist data caches are there before their
			' first file is saved.
			Win32.NativeIO.Directory.Create(ResourceCacheManager.AlbumCoversCachePath, True)
			Win32.NativeIO.Directory.Create(ResourceCacheManager.ArtistThumbCachePath, True)
			Win32.NativeIO.Directory.Create(ResourceCacheManager.ArtistDataCachePath, True)
		End Sub

		Public Shared ReadOnly Property CacheRootFolder As FolderLocation
			Get
				Return ResourceCacheManager.rootPath
			End Get
		End Property
		Public Shared ReadOnly Property ArtistDataCachePath As FolderLocation
			Get
				Return FolderLocation.BuildPath(ResourceCacheManager.CacheRootFolder, "ArtistData\")
			End Get
		End Property
		Public Shared ReadOnly Property ArtistThumbCachePath As FolderLocation
			Get
				Return FolderLocation.BuildPath(ResourceCacheManager.CacheRootFolder, "ArtistThumbs\")
			End Get
		End Property
		''' <summary>
		''' The constructor does not create this folder, nor the subscription and lyrics folders.
		''' </summary>
		Public Shared ReadOnly Property ArtistBackdropCachePath As FolderLocation
			Get
				Return FolderLocation.BuildPath(ResourceCacheManager.CacheRootFolder, "ArtistBackdrops\")
			End Get
		End Property
		''' <summary>
		''' Joins the case-insensitive hash of the URL's host and of the whole URL, each in
		''' hexadecimal, so files from one host share a prefix; a negative hash prints as eight hex
		''' digits.
		''' </summary>
		Public Shared Function GetArtistBackdropCacheFilename(ByVal sourcePictureUrl As Url) As Url
			Return FileLocation.BuildUrl(ResourceCacheManager.ArtistBackdropCachePath, Hex(StringComparer.OrdinalIgnoreCase.GetHashCode(sourcePictureUrl.Host)) & "_" & Hex(StringComparer.OrdinalIgnoreCase.GetHashCode(CStr(sourcePictureUrl))) & ".tmp")
		End Function
		Public Shared ReadOnly Property AlbumCoversCachePath As FolderLocation
			Get
				Return FolderLocation.BuildPath(ResourceCacheManager.CacheRootFolder, "AlbumCovers\")
			End Get
		End Property
		Public Shared ReadOnly Property SubscriptionImagesCachePath As FolderLocation
			Get
				Return FolderLocation.BuildPath(ResourceCacheManager.CacheRootFolder, "Subscriptions\")
			End Get
		End Property
		Public Shared ReadOnly Property LyricsCachePath As FolderLocation
			Get
				Return FolderLocation.BuildPath(ResourceCacheManager.CacheRootFolder, "Lyrics\")
			End Get
		End Property

		''' <summary>
		''' The constructor may move an older InternalCache folder here.
		''' </summary>
		Private Shared rootPath As FolderLocation = FolderLocation.BuildPath(Settings.EnvironmentSettings.LocalApplicationDataPath, "InternalCache")
	End Class

	''' <summary>
	''' Pairs a picture location with the label it was found under: the album in
	''' GetSavedPictureUrls, the movie title in GetPictureUrls.
	''' </summary>
	Friend Structure NamedPictureUrl
		Public Sub New(ByVal name As String, ByVal url As Url)
			Me.Name = name
			Me.Url = url
		End Sub

		Public ReadOnly Name As String
		Public Url As Url
	End Structure

	Friend Class ItemMetadata
		''' <summary>
		''' Returns Nothing both for a missing picture and for one with empty data, so callers test
		''' a single condition.
		''' </summary>
		Public ReadOnly Property ImageData As BufferedData
			Get
				If Me.Picture IsNot Nothing AndAlso Me.Picture.Data.Length <> 0 Then
					Return Me.Picture.Data
				End If
				Return Nothing
			End Get
		End Property
		Public Name As String
		Public PictureUrl As Url
		Public Picture As Picture
		Public WikiTextIsSummary As Boolean
		Public WikiText As String
		Public PlayCount As Integer
		Public PictureUrls As New List(Of Url)()
		Public Tracks As List(Of AlbumTrack)
	End Class

	Friend Structure ArtistAndTitle
		Public Sub New(ByVal artist As String, ByVal title As String)
			Me.Artist = artist
			Me.Title = title
		End Sub

		Public ReadOnly Property Key As String
			Get
				' Chr(0) separates the parts, so Artist "ab" with Title "c" and Artist "a" with
				' Title "bc" give different keys, as long as neither part contains Chr(0).
				Return Me.Artist & Chr(0) & Me.Title
			End Get
		End Property
		Public ReadOnly Property SimilarKey As String
			Get
				Return StringHelper.GetSimilarComparableString(Me.Artist & Chr(0) & Me.Title)
			End Get
		End Property
		Public Artist As String
		Public Title As String
	End Structure

	Friend Structure LyricsSegment
		Implements IComparable(Of LyricsSegment)

		Public Sub New(ByVal text As String)
			Me.Text = text
		End Sub

		''' <summary>
		''' Timed segments have three wide punctuation code points replaced with ASCII apostrophe,
		''' double quote and comma; the untimed constructor keeps text as given.
		''' </summary>
		Public Sub New(ByVal startTime As TimePoint, ByVal text As String)
			Me.StartTime = startTime
			If text.IndexOfAny(New Char() {ChrW(65282), ChrW(65287), ChrW(65292)}) >= 0 Then
				text = text.Replace(ChrW(65287), "'"c).Replace(ChrW(65282), """"c).Replace(ChrW(65292), ","c)
			End If
			Me.Text = text
		End Sub

		''' <summary>
		''' Orders by start time in milliseconds; overflowList.Sort in ParseLyrics relies on it.
		''' </summary>
		Public Function CompareTo(ByVal other As LyricsSegment) As Integer Implements IComparable(Of LyricsSegment).CompareTo
			Return Me.StartTime.MilliSeconds - other.StartTime.MilliSeconds
		End Function

		Public Y As Integer
		Public Height As UInt16
		Public MaximumWidth As UInt16
		Public StartTime As TimePoint
		Public Text As String
	End Structure

	Friend Class Lyrics
		''' <summary>
		''' Requires "[" as the very first character, with no leading blanks, and then a full parse
		''' that succeeds; the parse result is discarded.
		''' </summary>
		Public Shared Function IsSynchronisedLyrics(ByVal lyrics As String) As Boolean
			Return lyrics IsNot Nothing AndAlso lyrics.StartsWith("[") AndAlso ParseLyrics(lyrics) IsNot Nothing
		End Function

		''' <summary>
		''' Returns Nothing for null input, for text whose first content line does not start with
		''' "[", for a "[" with no "]" before the line end, or when no time tag parses. Timed lines
		''' become segments. Untagged lines and [ar:], [al:] or [ti:] lines are appended to the
		''' previous segment on a new line, and each further LF adds a line break, so blank lines
		''' survive.
		''' </summary>
		Public Shared Function ParseLyrics(ByVal lyrics As String) As LyricsSegment()
			If lyrics Is Nothing Then Return Nothing
			Dim resultList As New List(Of LyricsSegment)()
			Dim mainPhaseStart As Integer = 0
			' Extra copies of lines with several time tags wait here, sorted, until a later line's
			' time reaches them.
			Dim overflowList As New List(Of LyricsSegment)()
			Dim segmentTimes As New List(Of TimePoint)()
			Dim i As Integer = 0
			Dim hasTimeBasedSegment As Boolean = False
			Dim offset As Integer = 0
			While i < lyrics.Length
				If lyrics(i) = " "c OrElse lyrics(i) = ChrW(9) Then
					Do
						i += 1
					Loop While i < lyrics.Length AndAlso (lyrics(i) = " "c OrElse lyrics(i) = ChrW(9))
				End If
				If i >= lyrics.Length Then Exit While
				Dim ignoreLine As Boolean = False
				Select Case lyrics(i)
					Case lf, cr
						Do
							' Only LF adds a line break, so CR LF counts once; breaks before the
							' first segment are dropped.
							If resultList.Count > 0 AndAlso lyrics(i) = lf Then
								Dim segment As LyricsSegment = resultList(resultList.Count - 1)
								segment.Text += Environment.NewLine
								resultList(resultList.Count - 1) = segment
							End If
							i += 1
							If i >= lyrics.Length Then Exit While
						Loop While lyrics(i) = cr OrElse lyrics(i) = lf
					Case "["c
						Dim rightBracketIndex As Integer = lyrics.IndexOfAny(New Char() {"]"c, cr, lf}, i)
						If rightBracketIndex = -1 OrElse lyrics(rightBracketIndex) <> "]"c Then
							Return Nothing
						End If
						' "[offset:N]" sets a millisecond offset that is subtracted from every
						' time tag of each later line. Text that is not a number sets it to 0.
						' With offset 500, a tag of 10000 ms becomes 9500 ms.
						If rightBracketIndex - i > 8 AndAlso String.Compare(lyrics.Substring(i, 8), "[offset:", StringComparison.OrdinalIgnoreCase) = 0 Then
							Int32.TryParse(lyrics.Substring(i + 8, rightBracketIndex - i - 8), offset)
							i = rightBracketIndex + 1
						Else
							If rightBracketIndex - i > 4 Then
								' These tags are kept as text of the previous segment rather than
								' read as times; before any segment they are dropped.
								If String.Compare(lyrics.Substring(i, 4), "[ar:", StringComparison.OrdinalIgnoreCase) = 0 OrElse String.Compare(lyrics.Substring(i, 4), "[al:", StringComparison.OrdinalIgnoreCase) = 0 OrElse String.Compare(lyrics.Substring(i, 4), "[ti:", StringComparison.OrdinalIgnoreCase) = 0 Then
									ignoreLine = True
									Exit Select
								End If
							End If
							segmentTimes.Clear()
							Dim time As TimePoint
							' A bracket that is not a time leaves syncParsed False; the line is
							' still read as a segment, and is kept when it has text or is the
							' first one.
							Dim syncParsed As Boolean = TimePoint.TryParse(lyrics.Substring(i + 1, rightBracketIndex - i - 1), time)
							time.MilliSeconds -= offset
							Dim j As Integer = rightBracketIndex + 1
							' Collects consecutive time tags at the line start, stopping at the
							' first bracket that is not a closed, parseable time.
							While True
								If syncParsed Then
									segmentTimes.Add(time)
									hasTimeBasedSegment = True
								End If
								Do While j < lyrics.Length AndAlso (lyrics(j) = " "c OrElse lyrics(j) = ChrW(9))
									j += 1
								Loop
								If j = lyrics.Length OrElse lyrics(j) <> "["c OrElse (Not syncParsed) Then Exit While
								Dim nextIndex As Integer = lyrics.IndexOfAny(New Char() {"]"c, cr, lf}, j)
								Dim parsedTime As TimePoint
								If nextIndex = -1 OrElse lyrics(nextIndex) <> "]"c OrElse Not TimePoint.TryParse(lyrics.Substring(j + 1, nextIndex - j - 1), parsedTime) Then Exit While
								time = parsedTime
								time.MilliSeconds -= offset
								j = nextIndex + 1
							End While
							' The segment itself takes the earliest time; the other times become
							' overflow copies below.
							If segmentTimes.Count > 1 Then
								segmentTimes.Sort()
								time = segmentTimes(0)
							End If
							' Before this line is added, overflow copies timed at or before it are
							' moved in, keeping start order. Example: "[10 s][30 s]Chorus", then
							' "[20 s]Verse", then "[40 s]End" gives Chorus 10, Verse 20, Chorus
							' 30, End 40.
							Dim segmentIndex As Integer = 0
							While segmentIndex < overflowList.Count
								If overflowList(segmentIndex).StartTime > time Then
									segmentIndex += 1
									Continue While
								End If
								resultList.Add(overflowList(segmentIndex))
								overflowList.RemoveAt(segmentIndex)
							End While
							Dim lineEndIndex As Integer
							If j = lyrics.Length Then
								lineEndIndex = j
							Else
								lineEndIndex = lyrics.IndexOfAny(New Char() {cr, lf}, j)
								If lineEndIndex = -1 Then lineEndIndex = lyrics.Length
							End If
							Dim segment As New LyricsSegment(time, lyrics.Substring(j, lineEndIndex - j))
							' Removes inline tags holding only digits and colons, so
							' "<00:12>He<00:13>llo" becomes "Hello"; other angle-bracket text and
							' an unmatched "<" stay.
							Dim tagStart As Integer = 0
							While True
								tagStart = segment.Text.IndexOf("<"c, tagStart)
								If tagStart = -1 Then Exit While
								Dim tagEnd As Integer = segment.Text.IndexOf(">"c, tagStart + 1)
								If tagEnd = -1 Then
									tagStart += 1
									Continue While
								End If
								Dim validTag As Boolean = True
								Dim timeIndex As Integer = tagStart + 1
								Do While timeIndex <= tagEnd - 1
									If Not Char.IsDigit(segment.Text(timeIndex)) AndAlso (segment.Text(timeIndex) <> ":"c) Then
										validTag = False
										Exit Do
									End If
									timeIndex += 1
								Loop
								If validTag Then
									segment.Text = segment.Text.Remove(tagStart, tagEnd - tagStart + 1)
								Else
									tagStart = tagEnd + 1
								End If
							End While
							If segmentTimes.Count > 1 Then
								Dim timeIndex As Integer = 1
								While timeIndex < segmentTimes.Count
									overflowList.Add(New LyricsSegment(segmentTimes(timeIndex), segment.Text))
									timeIndex += 1
								End While
								overflowList.Sort()
							End If
							' A timed line is kept even when empty, acting as a blank line at its
							' time.
							If syncParsed OrElse segment.Text.Length > 0 OrElse resultList.Count = 0 Then
								resultList.Add(segment)
							End If
							i = lineEndIndex + 1
							If i >= lyrics.Length Then Exit While
							' A CR LF pair ends one line; the LF is skipped so it adds no line
							' break.
							If lyrics(lineEndIndex) = cr AndAlso lyrics(i) = lf Then
								i += 1
								If i = lyrics.Length Then Exit While
							End If
						End If
					Case Else
						' Plain text before any segment means the lyrics are not treated as
						' synchronised.
						If resultList.Count = 0 Then
							Return Nothing
						End If
						ignoreLine = True
				End Select
				If ignoreLine Then
					Dim lineEndIndex As Integer = lyrics.IndexOfAny(New Char() {cr, lf}, i)
					If lineEndIndex = -1 Then lineEndIndex = lyrics.Length
					If resultList.Count > 0 Then
						Dim lastSegment As LyricsSegment = resultList(resultList.Count - 1)
						lastSegment.Text += Environment.NewLine & lyrics.Substring(i, lineEndIndex - i)
						resultList(resultList.Count - 1) = lastSegment
					End If
					i = lineEndIndex + 1
					If i >= lyrics.Length Then Exit While
					If lyrics(lineEndIndex) = cr AndAlso lyrics(i) = lf Then
						i += 1
						If i = lyrics.Length Then Exit While
					End If
				End If
			End While
			If Not hasTimeBasedSegment Then Return Nothing
			' Overflow copies still waiting, already sorted, go at the end.
			resultList.AddRange(overflowList)
			' Drops leading segments whose text is empty or a single line break, up to the first
			' one with content; the last segment is never removed. For example, texts "", NewLine,
			' "Hi" leave just "Hi".
			Dim segmentPosition As Integer = mainPhaseStart
			While segmentPosition < resultList.Count - 1
				If Not String.IsNullOrEmpty(resultList(segmentPosition).Text) AndAlso resultList(segmentPosition).Text <> Environment.NewLine Then
					If segmentPosition > mainPhaseStart Then
						resultList.RemoveRange(mainPhaseStart, segmentPosition)
					End If
					Exit While
				End If
				segmentPosition += 1
			End While
			Return resultList.ToArray()
		End Function

		''' <summary>
		''' Each segment's text is followed by a line break, and a text may already hold breaks from
		''' blank or appended lines; null or empty input gives an empty string.
		''' </summary>
		Public Shared Function GetText(ByVal segments As LyricsSegment()) As String
			If segments Is Nothing OrElse segments.Length = 0 Then Return ""
			Dim stringBuilder As New Text.StringBuilder(2048)
			For i As Integer = 0 To segments.Length - 1
				stringBuilder.Append(segments(i).Text)
				stringBuilder.Append(Environment.NewLine)
			Next i
			Return stringBuilder.ToString()
		End Function

		Private Const tab As Char = ChrW(9)
		''' <summary>
		''' CR and LF end lines in ParseLyrics, where a CR LF pair counts as one terminator.
		''' </summary>
		Private Const cr As Char = ChrW(13)
		Private Const lf As Char = ChrW(10)
	End Class
End Namespace
