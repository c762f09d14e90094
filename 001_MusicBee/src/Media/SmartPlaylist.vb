' Defines a smart playlist that is stored as an XML settings file with the extension ".xautopf".
' Its contents are not a fixed list: each time they are needed, it gathers candidate files from
' its sources, removes excluded urls, runs the stored Query for conditions, duplicates and limit,
' adds included urls, and then shuffles or sorts the result. Settings load lazily: most getters
' call LoadQuery while querySettings is Nothing, and Parse fills every backing field in one pass.
' ExecuteSave writes the same XML layout back. When live updating is off, a ".snap" file next to
' the playlist holds a frozen, ordered list of urls that ExecuteGetFiles returns instead of the
' live query. The exception arrays stay sorted case-insensitively because they are searched with
' binary search.
Imports System.Text
Imports System.Xml

Namespace Media
''' <summary>
''' Settings live in private backing fields that Parse fills and ExecuteSave writes out. The
''' querySettings field doubles as the marker that those fields have been loaded from disk.
''' </summary>
Friend Class SmartPlaylist
	Inherits PlaylistInfo

	''' <summary>
	''' Leaves every field at its default, with querySettings still Nothing. The first getter that
	''' needs settings therefore reads the file at ContentLocation, which must be set before then.
	''' </summary>
	Sub New()
		' field values applied from file
	End Sub

	'initialise new playlist
	Public Sub New(ByVal folder As FolderLocation, ByVal name As String)
		Me.ContentLocation = New ContentLocation(ContentType.Playlist, FileLocation.BuildUrl(folder, FileLocation.GetLocalFilename(name & ".xautopf")))
		initialPath = Me.ContentLocation.Url

		nameValue = name

		' Assigning a Query here marks the settings as loaded, so no getter tries to read a file
		' that has not been written yet.
		querySettings = New Query()

		sortingFieldsValue = DefinedSorting.GetAlbumSortingFields(SortOrder.Ascending).ToArray

		Library.Playlists.Create(Me)
		Format = PlaylistFormat.Smart
		Me.FolderType = FolderType.SubFolder
	End Sub

	''' <summary>
	''' Opens an existing playlist file. The name is taken from the file name, and querySettings
	''' stays Nothing so the XML is read only when a setting is first needed.
	''' </summary>
	Sub New(ByVal url As Url)
		initialPath = url
		Me.ContentLocation = New ContentLocation(ContentType.Playlist, url)

		nameValue = url.FilenameWithoutExtension

		Format = PlaylistFormat.Smart
		Me.FolderType = FolderType.SubFolder
	End Sub

#Region "Properties"
	''' <summary>
	''' An empty nameValue marks an entry that stands for a playlist folder. For such an entry, the
	''' name falls back to the text of FolderPath evaluated against the playlists root folder.
	''' </summary>
	Public NotOverridable Overrides Property Name() As String
		Get
			If Not String.IsNullOrEmpty(nameValue) Then
				Return nameValue
			End If
			Return CStr(FolderPath(Library.Playlists.RootFolderPath))
		End Get
		Set(ByVal value As String)
			MyBase.Name = value
		End Set
	End Property

    ''' <summary>
    ''' Parse assigns this property through the setter, which does not load. Reading it while
    ''' parsing therefore cannot re-enter LoadQuery.
    ''' </summary>
    Public Overrides Property Description() As String
        Get
            If querySettings Is Nothing Then LoadQuery()
            Return descriptionValue
        End Get
        Set(ByVal value As String)
            descriptionValue = value
        End Set
    End Property
	''' <summary>
	''' Requires nameValue to be set, as the constructors that take arguments do. Calling Length on
	''' Nothing would throw.
	''' </summary>
	Public Overrides ReadOnly Property IsFolder() As Boolean
		Get
			Return nameValue.Length = 0
		End Get
	End Property
	Public Overrides Property SaveStaticCopy As Boolean
		Get
			If querySettings Is Nothing Then LoadQuery()
			Return saveStaticCopyValue
		End Get
		Set(ByVal value As Boolean)
			saveStaticCopyValue = value
		End Set
	End Property
	''' <summary>
	''' Turning live updating off freezes the current result into the ".snap" file. Turning it on
	''' deletes that file. Assigning the current value returns early, so nothing is written to disk.
	''' </summary>
	Public Property LiveUpdating As Boolean
		Get
			If querySettings Is Nothing Then LoadQuery()
			Return liveUpdatingValue
		End Get
		Set(ByVal value As Boolean)
			If value = liveUpdatingValue Then Return
			liveUpdatingValue = value
			If Not liveUpdatingValue Then
				'save snapshot
				SaveSnapshot()
			Else
				'remove snapshot
				DeleteSnapshot()
				' ExecuteGetFiles, RenameFiles and AddExceptionsExclude test this array for
				' Nothing to choose between the frozen list and the live query, so it must be
				' cleared when going live.
				snappedFileUrls = Nothing
			End If
		End Set
	End Property
	Public Overrides ReadOnly Property AllowCustomFields() As Boolean
		Get
			Return True
		End Get
	End Property
	Public Overrides ReadOnly Property AllowCustomSorting() As Boolean
		Get
			Return True
		End Get
	End Property
	''' <summary>
	''' Like the other getters in this region, reading runs LoadQuery first if the settings have not
	''' been loaded, so a getter may do file I/O. Setters only change the backing field, and nothing
	''' reaches disk until Save.
	''' </summary>
	Public Overrides Property FieldGroups() As List(Of KeyValuePair(Of String, List(Of Field)))
		Get
			If querySettings Is Nothing Then LoadQuery()
			Return fieldGroupsValue
		End Get
		Set(ByVal value As List(Of KeyValuePair(Of String, List(Of Field))))
			fieldGroupsValue = value
		End Set
	End Property
	Public Overrides Property SortOverride() As DefinedSortOrder
		Get
			If querySettings Is Nothing Then LoadQuery()
			Return sortOverrideValue
		End Get
		Set(ByVal value As DefinedSortOrder)
			sortOverrideValue = value
		End Set
	End Property
	Public Overrides Property SortingFields() As FieldSortOrder()
		Get
			If querySettings Is Nothing Then LoadQuery()
			Return sortingFieldsValue
		End Get
		Set(ByVal value As FieldSortOrder())
			sortingFieldsValue = value
		End Set
	End Property
	Public Overrides Property GroupingField() As TagCode
		Get
			If querySettings Is Nothing Then LoadQuery()
			Return groupingFieldValue
		End Get
		Set(ByVal value As TagCode)
			groupingFieldValue = value
		End Set
	End Property
	Public Overrides Property ConsolidateAlbums() As Boolean
		Get
			If querySettings Is Nothing Then LoadQuery()
			Return consolidateAlbumsValue
		End Get
		Set(ByVal value As Boolean)
			consolidateAlbumsValue = value
		End Set
	End Property

	''' <summary>
	''' Setting Nothing here makes the next read reload the whole file through LoadQuery.
	''' </summary>
	Public Property Query() As Query
		Get
			If querySettings Is Nothing Then LoadQuery()
			Return querySettings
		End Get
		Set(ByVal value As Query)
			querySettings = value
		End Set
	End Property
	Public Property ExceptionsExclude() As String()
		Get
			If querySettings Is Nothing Then LoadQuery()
			Return exceptionsExcludeLookup
		End Get
		Set(ByVal value As String())
			' Nothing is stored as an empty array because callers use Length and
			' Array.BinarySearch on it. Those binary searches also need the array sorted with
			' OrdinalIgnoreCase, and this setter does not sort.
			exceptionsExcludeLookup = If(value Is Nothing, New String() {}, value)
		End Set
	End Property
	Public Property ExceptionsInclude() As String()
		Get
			If querySettings Is Nothing Then LoadQuery()
			Return exceptionsIncludeLookup
		End Get
		Set(ByVal value As String())
			exceptionsIncludeLookup = If(value Is Nothing, New String() {}, value)
		End Set
	End Property

	Public Overrides Property View() As ContentView
		Get
			If querySettings Is Nothing Then LoadQuery()
			Return Me.viewValue
		End Get
		Set(ByVal value As ContentView)
			Me.viewValue = value
		End Set
	End Property
	Public Overrides Property ArtworkGrouping() As PictureFileGrouping
		Get
			If querySettings Is Nothing Then LoadQuery()
			Return viewGrouping
		End Get
		Set(ByVal value As PictureFileGrouping)
			viewGrouping = value
		End Set
	End Property
	''' <summary>
	''' Goes through the Query property, so it loads the settings lazily as well.
	''' </summary>
	Public Property Shuffle() As ShuffleMode
		Get
			Return Query.Shuffle
		End Get
		Set(ByVal value As ShuffleMode)
			Query.Shuffle = value
		End Set
	End Property
	''' <summary>
	''' Random selection by the limit counts as shuffled even when the shuffle mode is None. For
	''' example, with Shuffle None, LimitEnabled True and LimitSelectedBy Random, this returns True.
	''' </summary>
	Public ReadOnly Property IsShuffled() As Boolean
		Get
			Return Shuffle <> ShuffleMode.None OrElse (Query.LimitEnabled AndAlso Query.LimitSelectedBy = QueryLimitBy.Random)
		End Get
	End Property
	Public Property ShuffleSameArtistBias() As Double
		Get
			Return Query.ShuffleSameArtistBias
		End Get
		Set(ByVal value As Double)
			Query.ShuffleSameArtistBias = value
		End Set
	End Property
	Public Property MinimumArtistGap() As Integer
		Get
			If querySettings Is Nothing Then LoadQuery()
			Return minimumArtistGapValue
		End Get
		Set(ByVal value As Integer)
			minimumArtistGapValue = value
		End Set
	End Property
	Public Property ShuffleEntireMix() As Boolean
		Get
			If querySettings Is Nothing Then LoadQuery()
			Return shuffleEntireMixValue
		End Get
		Set(ByVal value As Boolean)
			shuffleEntireMixValue = value
		End Set
	End Property
	''' <summary>
	''' Folder entries cannot be written; only real playlists can.
	''' </summary>
	Public NotOverridable Overrides ReadOnly Property IsWriteable() As Boolean
		Get
			Return Not Me.IsFolder
		End Get
	End Property

	''' <summary>
	''' Always reparses from disk, even when the settings are already loaded, and replaces
	''' querySettings with a new Query.
	''' </summary>
	Public Overrides Sub LoadHeader()
		LoadQuery()
	End Sub

	Private Sub LoadQuery()
		Using fs = Win32.NativeIO.File.OpenReadStream(Me.ContentLocation.Url, IO.FileShare.Read, IO.FileOptions.SequentialScan, False)
			Parse(New XmlStreamReader(fs))
		End Using
	End Sub
	''' <summary>
	''' Runs the same parser over XML held in a string, encoded to UTF-8 bytes, so settings can be
	''' applied without reading a file.
	''' </summary>
	Public Sub Parse(ByVal xml As String)
		Using ms As New IO.MemoryStream(Encoding.UTF8.GetBytes(xml))
			Parse(New XmlStreamReader(ms))
		End Using
	End Sub
	''' <summary>
	''' Reads the XML as a flat stream of elements and handles each by its Id, whatever its depth.
	''' The only exception is And/Or, which reads ahead through its nested conditions.
	''' SourceLibraryFilters and SourceFolders are appended to, not reset, by this method.
	''' </summary>
	Private Sub Parse(ByVal reader As XmlStreamReader)
		Dim isMusicLibrary As Boolean
		Dim musicLibraryResolver As RelativeUrlResolver = Nothing
		Dim currentLibraryResolver As New RelativeUrlResolver(CStr(Library.RootFolderPath), Nothing)
		' Remaps stored file paths when the playlist was saved under a different library root in
		' portable mode. For example, stored root "E:\Lib\" and file "E:\Lib\Music\a.mp3" give the
		' relative path "Music\a.mp3", which resolves to "F:\Lib\Music\a.mp3" under a current root
		' of "F:\Lib\". The lambda captures isMusicLibrary, which becomes True only once the
		' SmartPlaylist element has been read, so only later elements are remapped.
		Dim GetFileUrl As New GetFileUrlDelegate(Function(fileUrl As String)
															Dim absoluteMusicLibraryPath As Url = Nothing
															If isMusicLibrary Then
																' The path is made relative to the stored library
																' root, then resolved against the current library
																' root. If resolution fails, the original path
																' is kept.
																Dim relativeUrl As Url = CType(musicLibraryResolver.GetRelativePath(fileUrl), Url)
																If currentLibraryResolver.TryGetAbsolutePath(relativeUrl, absoluteMusicLibraryPath) Then Return CStr(absoluteMusicLibraryPath)
															End If
															Return fileUrl
														End Function)

		' Assigned before the loop so that SaveSnapshot, reached at the end of this method when no
		' snapshot file exists, finds settings loaded and does not re-enter LoadQuery.
		querySettings = New Query

		' Sort keys are collected in document order, so the first SortBy element is the primary
		' key. They are published only after the loop.
		Dim sortFields As New List(Of FieldSortOrder)

		Dim groupId As String = Nothing
		Dim groupFields As List(Of Field) = Nothing

		While Not reader.EndOfStream
			Dim element As XmlElement = reader.GetNextElement()

			Select Case element.ElementType
				Case XmlElementType.Element
					Select Case element.Id
						Case "SmartPlaylist"

							' A missing attribute reads as Nothing, which never equals "true", so
							' it yields False.
							saveStaticCopyValue = (String.Compare(element("SaveStaticCopy"), "true", StringComparison.OrdinalIgnoreCase) = 0)
							' ManualRefresh, when present, wins and is inverted:
							' ManualRefresh="true" means not live. Otherwise LiveUpdating counts
							' as live unless it is "false" in any case, so a missing attribute
							' means live.
							If element("ManualRefresh") IsNot Nothing Then liveUpdatingValue = (String.Compare(element("ManualRefresh"), "true", StringComparison.OrdinalIgnoreCase) <> 0) Else liveUpdatingValue = (String.Compare(element("LiveUpdating"), "false", StringComparison.OrdinalIgnoreCase) <> 0)
							If Not Integer.TryParse(element("MinimumArtistGap"), minimumArtistGapValue) Then MinimumArtistGap = 0
							shuffleEntireMixValue = (String.Compare(element("ShuffleEntireMix"), "true", StringComparison.OrdinalIgnoreCase) = 0)

							Dim layoutByte As Byte
							' A missing or unparsable layout falls back to Details.
							If Not Byte.TryParse(element("Layout"), layoutByte) Then layoutByte = CByte(ContentLayout.Details)
							viewValue = New ContentView(CType(layoutByte, ContentLayout), element("CustomSettingsName"))

							' A missing or unparsable grouping falls back to Album.
							If Not Byte.TryParse(element("LayoutGroupBy"), layoutByte) Then viewGrouping = PictureFileGrouping.Album Else viewGrouping = CType(layoutByte, PictureFileGrouping)

							' A named ShuffleMode takes precedence. Otherwise the boolean Shuffle
							' attribute decides: Shuffle="True" gives Random, while a missing,
							' invalid or false value gives None.
							Dim shuffleModeText As String = element("ShuffleMode")
							If String.Compare(shuffleModeText, "HigherRating", StringComparison.OrdinalIgnoreCase) = 0 Then
								querySettings.Shuffle = ShuffleMode.HigherRating
							ElseIf String.Compare(shuffleModeText, "RecentAdded", StringComparison.OrdinalIgnoreCase) = 0 Then
								querySettings.Shuffle = ShuffleMode.RecentAdded
							ElseIf String.Compare(shuffleModeText, "SameArtist", StringComparison.OrdinalIgnoreCase) = 0 Then
								querySettings.Shuffle = ShuffleMode.SameArtist
							ElseIf String.Compare(shuffleModeText, "DifferentArtist", StringComparison.OrdinalIgnoreCase) = 0 Then
								querySettings.Shuffle = ShuffleMode.DifferentArtist
							ElseIf String.Compare(shuffleModeText, "Random", StringComparison.OrdinalIgnoreCase) = 0 Then
								querySettings.Shuffle = ShuffleMode.Random
							Else
								Dim shuffleFlag As Boolean
								If Not Boolean.TryParse(element("Shuffle"), shuffleFlag) OrElse Not shuffleFlag Then
									querySettings.Shuffle = ShuffleMode.None
								Else
									querySettings.Shuffle = ShuffleMode.Random
								End If
							End If
							' Double.TryParse writes 0 into its output when parsing fails, so a
							' missing weight resets the bias to 0.
							Double.TryParse(element("ShuffleSameArtistWeight"), querySettings.ShuffleSameArtistBias)

							' Only the value "album" sets grouping by album. Any other value
							' leaves the new Query's default.
							If String.Compare(element("GroupBy"), "album", StringComparison.OrdinalIgnoreCase) = 0 Then querySettings.GroupByAlbum = True
							' A missing or invalid value sets consolidateAlbumsValue to False,
							' because TryParse writes False when it fails.
							Boolean.TryParse(element("ConsolidateAlbums"), consolidateAlbumsValue)

							' Remapping through GetFileUrl is switched on only in portable mode,
							' and only when the stored root differs from the current library root.
							Dim musicLibraryFolder As New FolderLocation(element("MusicLibraryPath"))
							If Not musicLibraryFolder.IsEmpty Then
								musicLibraryResolver = New RelativeUrlResolver(CStr(musicLibraryFolder), Nothing)
								isMusicLibrary = MusicBee.Settings.EnvironmentSettings.PortableMode AndAlso musicLibraryFolder <> Library.RootFolderPath
							End If

						' A positive Type is a FileSources flag set. A negative Type is a library
						' filter code, kept as the first entry of SourceLibraryFilters; further
						' codes arrive as Filter elements. This mirrors how ExecuteSave writes the
						' filters.
						Case "Source"
							Dim value As Integer
							If Integer.TryParse(element("Type"), value) Then
								FileSource = CType(value, FileSources)
								If FileSource < 0 Then SourceLibraryFilters.Add(value)
							End If

						Case "Filter"
							Dim value As Integer
							If Integer.TryParse(element("Id"), value) Then
								SourceLibraryFilters.Add(value)
							End If

						' This depends on FileSource having already been read from the enclosing
						' Source element. A Playlist source takes one url; any other source adds
						' one folder per SourcePath element.
						Case "SourcePath"
							If FileSource = FileSources.Playlist Then
								SourcePlaylistUrl = New Url(GetFileUrl(element("Location")))
							Else
								SourceFolders.Add(New FolderLocation(GetFileUrl(element("Location"))))
							End If

						Case "Description"
							Me.Description = element.Value

						' Sets only the top-level combine method. The Condition elements inside
						' are handled one at a time by the next case.
						Case "Conditions"
							ParseCombineMethod(element, querySettings)

						Case "Condition"
							ParseCondition(element, querySettings)

						' Attaches a nested query to the most recently added top-level condition.
						' The inner loop reads only Condition elements and ends at the first
						' closing And or Or element. If no condition exists yet, the block is not
						' consumed, and its conditions are parsed later as top-level ones.
						Case "And", "Or"
							If querySettings.Conditions.Length > 0 Then

								Dim nestCondition As QueryCondition = querySettings.Conditions(querySettings.Conditions.Length - 1)

								Dim nestQuery As New Query

								ParseCombineMethod(element, nestQuery)

								While Not reader.EndOfStream
									element = reader.GetNextElement()

									If element.ElementType = XmlElementType.Element AndAlso element.Id = "Condition" Then
										ParseCondition(element, nestQuery)
									ElseIf element.ElementType = XmlElementType.ClosingElement AndAlso (element.Id = "And" OrElse element.Id = "Or") Then
										Exit While
									End If
								End While

								' Here element is the closing tag that ended the loop, so a
								' closing "Or" gives an Or nest and anything else gives an And
								' nest. An empty nested block attaches nothing.
								If nestQuery.Conditions.Length > 0 Then nestCondition.SetNestConditions(If(element.Id = "Or", QueryNestType.Or, QueryNestType.And), nestQuery)
							End If

						' Each attribute overwrites the Query default only when it is present. A
						' value that is present but unparsable becomes False or 0 through
						' TryParse, while an unparsable enum leaves the default.
						Case "Limit"
							Dim filterDuplicates As String = element("FilterDuplicates")
							If filterDuplicates IsNot Nothing Then Boolean.TryParse(filterDuplicates, querySettings.FilterDuplicates)

							Dim enabled As String = element("Enabled")
							If enabled IsNot Nothing Then Boolean.TryParse(enabled, querySettings.LimitEnabled)

							Dim limitCount As String = element("Count")
							If limitCount IsNot Nothing Then Integer.TryParse(limitCount, querySettings.LimitCount)

							Dim limitType As System.Enum
							If EnumHelper.TryParse(GetType(QueryLimitType), element("Type"), limitType) Then querySettings.LimitType = CType(limitType, QueryLimitType)

							Dim selectedBy As System.Enum
							If EnumHelper.TryParse(GetType(QueryLimitBy), element("SelectedBy"), selectedBy) Then querySettings.LimitSelectedBy = CType(selectedBy, QueryLimitBy)

						' The field byte is mapped through GetRemappedTag. Any Order text other
						' than Ascending or Descending gives SortOrder.None.
						Case "SortBy"
							Dim value As Byte
							If Byte.TryParse(element("Field"), value) Then
								Dim orderText = element("Order")
								Dim so As SortOrder = SortOrder.None
								If String.Compare(orderText, "Ascending", StringComparison.OrdinalIgnoreCase) = 0 Then
									so = SortOrder.Ascending
								ElseIf String.Compare(orderText, "Descending", StringComparison.OrdinalIgnoreCase) = 0 Then
									so = SortOrder.Descending
								End If
								sortFields.Add(New FieldSortOrder(File.Tagging.CustomTags.GetRemappedTag(value), so))
							End If

						' Only positive ids are taken. A value of 0 or less leaves
						' sortOverrideValue unchanged.
						Case "DefinedSort"
							Dim value As Integer
							If Integer.TryParse(element("Id"), value) AndAlso value > 0 Then sortOverrideValue = CType(value, DefinedSortOrder)

						Case "GroupBy"
							Dim value As Byte
							If Byte.TryParse(element("Field"), value) Then groupingFieldValue = File.Tagging.CustomTags.GetRemappedTag(value)

						' Opens a new field group, and the Field elements that follow go into it
						' until the next Group element. The list is created only here, so a
						' playlist without groups keeps Nothing and ExecuteSave writes no Fields
						' element.
						Case "Group"
							groupId = element("Id")
							groupFields = New List(Of Field)
							If fieldGroupsValue Is Nothing Then fieldGroupsValue = New List(Of KeyValuePair(Of String, List(Of Field)))
							fieldGroupsValue.Add(New KeyValuePair(Of String, List(Of Field))(groupId, groupFields))

						' A Field element before any Group element is ignored. Index is the
						' field's position within its group, so the third field gets Index 2.
						' Width is applied only when it parses.
						Case "Field"
							Dim value As Byte
							If groupFields IsNot Nothing AndAlso Byte.TryParse(element("Code"), value) Then
								Dim f As Field = MusicBee.Media.Fields.GetValue(File.Tagging.CustomTags.GetRemappedTag(value))
								f.Index = groupFields.Count
								Dim width As Integer
								If Integer.TryParse(element("Width"), width) Then f.Width = width
								groupFields.Add(f)
							End If

						' Splits the urls on "|", and an empty element gives an empty array.
						' Binary searches elsewhere rely on the saved order being sorted.
						Case "ExceptionsInclude"
							exceptionsIncludeLookup = If(String.IsNullOrEmpty(element.Value), New String() {}, element.Value.Split("|"c))
							If isMusicLibrary Then
								For i As Integer = 0 To exceptionsIncludeLookup.Length - 1
									exceptionsIncludeLookup(i) = GetFileUrl(exceptionsIncludeLookup(i))
								Next
							End If

						Case "Exceptions"
							exceptionsExcludeLookup = If(String.IsNullOrEmpty(element.Value), New String() {}, element.Value.Split("|"c))
							If isMusicLibrary Then
								For i As Integer = 0 To exceptionsExcludeLookup.Length - 1
									exceptionsExcludeLookup(i) = GetFileUrl(exceptionsExcludeLookup(i))
								Next
							End If

					End Select

			End Select
		End While

		' A playlist that is not live loads its frozen list. If the ".snap" file cannot be opened,
		' the stream is Nothing and a new snapshot is computed and written. That computation uses
		' SortOrder.None, so the sorting fields, which are not yet assigned, are not consulted.
		If Not liveUpdatingValue Then
			'static
			Dim snapUrl As Url = Me.ContentLocation.Url
			snapUrl.FilenameExtension = ".snap"
			Using ms As IO.FileStream = Win32.NativeIO.File.OpenReadStream(snapUrl, IO.FileShare.Read, IO.FileOptions.SequentialScan, True)
				If ms Is Nothing Then
					SaveSnapshot()
				Else
					Using br As New IO.BinaryReader(ms)
						' The snapshot format is an Int32 count followed by that many
						' length-prefixed strings. SaveSnapshot and RenameSnappedFiles use the
						' same format, and each entry is passed through a Url before being stored.
						Dim count As Integer = br.ReadInt32()
						snappedFileUrls = New String(count - 1) {}
						For i As Integer = 0 To count - 1
							snappedFileUrls(i) = CType(New Url(br.ReadString()), String)
						Next
					End Using
				End If
			End Using
		End If

		sortingFieldsValue = sortFields.ToArray
	End Sub
	''' <summary>
	''' "any" in any case gives Any. Every other value, including a missing attribute, gives All.
	''' </summary>
	Private Sub ParseCombineMethod(ByVal element As XmlElement, ByVal targetQuery As Query)
		If String.Compare(element("CombineMethod"), "any", StringComparison.OrdinalIgnoreCase) = 0 Then
			targetQuery.CombineMethod = QueryCombineMethod.Any
		Else
			targetQuery.CombineMethod = QueryCombineMethod.All
		End If
	End Sub
	''' <summary>
	''' The comparison name decides which value attributes are read. A condition whose TryParse
	''' fails is dropped without notice.
	''' </summary>
	Private Sub ParseCondition(ByVal element As XmlElement, ByVal targetQuery As Query)
		Dim condition As New QueryCondition()
		Dim comparisonType As String = element("Comparison")
		Select Case comparisonType
			Case "InRange", "NotInRange"
				If condition.TryParse(element("Field"), comparisonType, element("Value1"), element("Value2")) Then targetQuery.AddCondition(condition)
			Case "IsIn", "IsNotIn"
				Dim list As New List(Of String)
				Dim value As String
				' Reads Value1, Value2 and so on, skipping empty values but stopping at the first
				' empty one once the counter reaches 3. For example, with Value1 to Value4 set and
				' Value5 missing, the list holds four values. With Value1 empty and Value2 set,
				' the list holds only Value2's text.
				Dim counter As Integer = 1
				Do
					value = element("Value" & counter)
					If Not String.IsNullOrEmpty(value) Then
						list.Add(value)
					ElseIf counter >= 3 Then
						Exit Do
					End If
					counter += 1
				Loop
				If condition.TryParse(element("Field"), comparisonType, list) Then targetQuery.AddCondition(condition)
			Case "IsNull", "IsNotNull"
				If condition.TryParse(element("Field"), comparisonType) Then targetQuery.AddCondition(condition)
			Case Else
				Dim value As String = element("Value")
				If condition.TryParse(element("Field"), comparisonType, value) Then targetQuery.AddCondition(condition)
		End Select
	End Sub
	''' <summary>
	''' Reports whether this playlist's result depends on the field, either through its own
	''' conditions or through a source smart playlist, checked recursively. The flag is set on this
	''' instance and checked on the source. In a cycle where A draws from B and B draws from A, B
	''' sees that A is mid-check and stops.
	''' </summary>
	Public Function IsConditionalDependency(ByVal field As TagCode) As Boolean
		If Me.Query.IsConditionalDependency(field) Then Return True

		If (Me.FileSource And FileSources.Playlist) = FileSources.Playlist AndAlso SourcePlaylistUrl <> Me.ContentLocation.Url Then
			Dim sourcePlaylist As PlaylistInfo = Library.Playlists.GetPlaylist(SourcePlaylistUrl)
			Dim sourceSmartPlaylist As SmartPlaylist = TryCast(sourcePlaylist, SmartPlaylist)
			If sourceSmartPlaylist IsNot Nothing Then
				If Not sourceSmartPlaylist.isQueryStarted Then
					isQueryStarted = True
					Try
						Return sourceSmartPlaylist.IsConditionalDependency(field)
					Finally
						isQueryStarted = False
					End Try
				End If
			End If
		End If

		Return False
	End Function
	''' <summary>
	''' A smart playlist has no subfolders, so this always returns an empty list.
	''' </summary>
	Public NotOverridable Overrides Function GetFolders() As List(Of FolderInfo)
		Return New List(Of FolderInfo)
	End Function
	''' <summary>
	''' Returns False without running the query whenever the limit selects files at random.
	''' Otherwise it runs the query unsorted and compares file ids.
	''' </summary>
	Public Overrides Function IsInList(ByVal file As MediaFile) As Boolean
		If Me.Query.LimitEnabled AndAlso Me.Query.LimitSelectedBy = QueryLimitBy.Random Then Return False

		' The id is taken before the loop because the loop reuses the parameter name as its
		' iteration variable.
		Dim fileId As Integer = file.FileId

		For Each file In ExecuteGetFiles(False, SortOrder.None)
			If file.FileId = fileId Then Return True
		Next

		Return False
	End Function
	''' <summary>
	''' Shuffling can still apply here, because this overload enables sorting even with
	''' SortOrder.None.
	''' </summary>
	Public NotOverridable Overrides Function GetLinks() As List(Of Url)
		Dim result As New List(Of Url)

		For Each track In GetFiles(SortOrder.None)
			result.Add(track.Url)
		Next

		Return result
	End Function
	''' <summary>
	''' Returns the frozen list instead of a live result while the playlist is not live and a
	''' snapshot is loaded.
	''' </summary>
	Public NotOverridable Overrides Function GetFiles(Optional ByVal sortingOrder As SortOrder = SortOrder.None) As List(Of MediaFile)
		'return live result
		Return ExecuteGetFiles(True, sortingOrder)
	End Function
	''' <summary>
	''' Narrows the playlist's own result with an extra query. A Nothing or empty filter returns the
	''' result unchanged.
	''' </summary>
	Public Overloads Function GetFiles(ByVal filter As Query) As List(Of MediaFile)
		If filter Is Nothing OrElse filter.Conditions.Length = 0 Then Return ExecuteGetFiles(True, SortOrder.None)

		Return FileManager.GetFiles(filter, ExecuteGetFiles(True, SortOrder.None))
	End Function
	''' <summary>
	''' The flag is ignored; the result is the same as GetFiles with no sort order.
	''' </summary>
	Public NotOverridable Overrides Function GetFiles(ByVal includeSubFolders As Boolean) As List(Of MediaFile)
		Return GetFiles(SortOrder.None)
	End Function
	''' <summary>
	''' These removal methods do nothing. Here, membership changes only through the exception lists.
	''' </summary>
	Public NotOverridable Overrides Sub RemoveFiles(ByVal ParamArray files As MediaFile())
	End Sub
	Public NotOverridable Overrides Sub RemoveAt(ByVal index As Integer)
	End Sub
	Public NotOverridable Overrides Sub RemoveRange(ByVal indices As List(Of Integer))
	End Sub
	''' <summary>
	''' Swaps old urls for new ones, compared case-insensitively, in both exception arrays and in
	''' the in-memory snapshot. Changed arrays are re-sorted because a new url may belong elsewhere
	''' in the order that binary search needs. ExecuteSave also rewrites the snapshot when the
	''' playlist is not live, so the ElseIf handles only a change to the snapshot alone. Returns
	''' True only when the XML exceptions changed.
	''' </summary>
	Public NotOverridable Overrides Function RenameFiles(ByVal fromTo As IList(Of KeyValuePair(Of Url, Url))) As Boolean
		If querySettings Is Nothing Then LoadQuery()

		Dim snappedFilesChanged As Boolean = False
		Dim playlistChanged As Boolean = False
		For Each pair In fromTo
			For i = 0 To exceptionsIncludeLookup.Length - 1
				If String.Compare(exceptionsIncludeLookup(i), CStr(pair.Key), StringComparison.OrdinalIgnoreCase) = 0 Then
					playlistChanged = True
					exceptionsIncludeLookup(i) = CStr(pair.Value)
				End If
			Next
			For i = 0 To exceptionsExcludeLookup.Length - 1
				If String.Compare(exceptionsExcludeLookup(i), CStr(pair.Key), StringComparison.OrdinalIgnoreCase) = 0 Then
					playlistChanged = True
					exceptionsExcludeLookup(i) = CStr(pair.Value)
				End If
			Next
			If snappedFileUrls IsNot Nothing Then
				For i = 0 To snappedFileUrls.Length - 1
					If String.Compare(snappedFileUrls(i), CStr(pair.Key), StringComparison.OrdinalIgnoreCase) = 0 Then
						snappedFilesChanged = True
						snappedFileUrls(i) = CStr(pair.Value)
					End If
				Next
			End If

		Next

		If playlistChanged Then
			Array.Sort(exceptionsIncludeLookup, StringComparer.OrdinalIgnoreCase)
			Array.Sort(exceptionsExcludeLookup, StringComparer.OrdinalIgnoreCase)
			ExecuteSave()
		ElseIf snappedFilesChanged Then
			SaveSnapshot()
		End If
		Return playlistChanged
	End Function
	''' <summary>
	''' Adding files means adding their urls as include exceptions. AddExceptions also removes those
	''' urls from the exclude list.
	''' </summary>
	Public Overrides Sub AddFiles(ByVal files As IList(Of MediaFile))
		If querySettings Is Nothing Then LoadQuery()

		Dim urls As New List(Of Url)
		For Each track In files
			urls.Add(track.Url)
		Next

		AddExceptions(exceptionsIncludeLookup, exceptionsExcludeLookup, urls)
	End Sub
	''' <summary>
	''' Excluding urls also removes them from the in-memory snapshot. It shifts entries left in
	''' place from the end and then trims the array. For example, {a,b,c,d} with urls {b,d}: at i=3
	''' d matches and count becomes 1; at i=1 b matches, and c,d shift left to give {a,c,d,d};
	''' trimming by 2 leaves {a,c}.
	''' </summary>
	Public Sub AddExceptionsExclude(ByVal urls As IList(Of Url))
		If querySettings Is Nothing Then LoadQuery()

		If snappedFileUrls IsNot Nothing Then
			Dim urlSet As New HashSet(Of Url)(UrlComparer.OrdinalIgnoreCase)
			For i As Integer = 0 To urls.Count - 1
				urlSet.Add(urls(i))
			Next

			Dim count As Integer = 0
			For i As Integer = snappedFileUrls.Length - 1 To 0 Step -1
				If urlSet.Contains(CType(snappedFileUrls(i), Url)) Then
					count += 1
					Array.Copy(snappedFileUrls, i + 1, snappedFileUrls, i, snappedFileUrls.Length - i - 1)
				End If
			Next

			If count > 0 Then
				Array.Resize(snappedFileUrls, snappedFileUrls.Length - count)
			End If
		End If

		AddExceptions(exceptionsExcludeLookup, exceptionsIncludeLookup, urls)
	End Sub
	''' <summary>
	''' Both arrays are ByRef so the resized or replaced arrays go back to the fields. Only urls not
	''' already present are appended, and then the array is sorted. For example, exceptions {a,c}
	''' with urls {b,c} becomes {a,b,c}. The same urls are removed from the other list, which must
	''' also be sorted for its binary search. The playlist is saved only when something new was
	''' added.
	''' </summary>
	Private Sub AddExceptions(ByRef exceptions As String(), ByRef otherExceptions As String(), ByVal urls As IList(Of Url))
		Dim list As New List(Of String)

		For Each fileUrl In urls
			If Array.BinarySearch(exceptions, CStr(fileUrl), StringComparer.OrdinalIgnoreCase) < 0 Then
				list.Add(CStr(fileUrl))
			End If
		Next

		If list.Count > 0 Then
			Array.Resize(exceptions, exceptions.Length + list.Count)
			For i As Integer = 0 To list.Count - 1
				exceptions(exceptions.Length - list.Count + i) = list(i)
			Next
			Array.Sort(exceptions, StringComparer.OrdinalIgnoreCase)

			'check if the added urls are also in the other exceptions list
			Dim otherList As New List(Of String)(otherExceptions)
			For Each fileUrl In urls
				Dim index As Integer = otherList.BinarySearch(CStr(fileUrl), StringComparer.OrdinalIgnoreCase)
				If index >= 0 Then otherList.RemoveAt(index)
			Next
			otherExceptions = otherList.ToArray

			ExecuteSave()
		End If
	End Sub
	''' <summary>
	''' Removes the snapshot and any exported static copy first. The export path is built from the
	''' current Name in the same way as Rename and ExecuteSave, and then the base class deletes the
	''' playlist.
	''' </summary>
	Public NotOverridable Overrides Sub Delete()
		If Not LiveUpdating Then DeleteSnapshot()

		If SaveStaticCopy Then
			Dim exportUrl As Url = FileLocation.BuildUrl(Library.Playlists.ExportFolderPath, Name & File.GetPlaylistFilenameExtension(Library.Playlists.ExportAsFormat))
			If Win32.NativeIO.File.Exists(exportUrl) Then StorageManager.DeleteFile(exportUrl, False, True)
		End If

		MyBase.Delete()
	End Sub
	''' <summary>
	''' The snapshot shares the playlist's path and base name, with the extension ".snap".
	''' </summary>
	Private Sub DeleteSnapshot()
		Dim snapUrl As Url = Me.ContentLocation.Url
		snapUrl.FilenameExtension = ".snap"
		If Win32.NativeIO.File.Exists(snapUrl) Then Win32.NativeIO.File.Delete(snapUrl, True)
	End Sub
	''' <summary>
	''' Rebases the source playlist url and any source folders that lie under fromPath onto toPath.
	''' For example, fromPath "C:\A\" and toPath "D:\B\" turn the folder "C:\A\Rock\" into
	''' "D:\B\Rock\". The file is saved only when something moved.
	''' </summary>
	Public Overrides Sub RenameFolder(ByVal fromPath As FolderLocation, ByVal toPath As FolderLocation, ByVal exceptions As List(Of Url))
		If querySettings Is Nothing Then LoadQuery()

		Dim changed As Boolean = False
		If Not SourcePlaylistUrl.IsEmpty AndAlso fromPath.IsParentOf(SourcePlaylistUrl) Then
			changed = True
			SourcePlaylistUrl = FileLocation.BuildUrl(toPath, CStr(SourcePlaylistUrl(fromPath)))
		End If

		If SourceFolders IsNot Nothing Then
			For i = 0 To SourceFolders.Count - 1
				If Not SourceFolders(i).IsEmpty AndAlso SourceFolders(i).IsChildOf(fromPath) Then
					changed = True
					SourceFolders(i) = FolderLocation.BuildPath(toPath, CStr(SourceFolders(i)(fromPath)))
				End If
			Next
		End If

		If changed Then ExecuteSave()
	End Sub
	''' <summary>
	''' Moves the exported copy and the ".snap" file to the new base name before the base rename.
	''' This order matters because Name and ContentLocation still hold the old values here. For
	''' example, "Old" plus the export extension becomes "New" plus the same extension.
	''' </summary>
	Public NotOverridable Overrides Sub Rename(ByVal newName As String)
		If SaveStaticCopy Then
			Dim staticCopy As Url = FileLocation.BuildUrl(Library.Playlists.ExportFolderPath, Name & File.GetPlaylistFilenameExtension(Library.Playlists.ExportAsFormat))
			If Win32.NativeIO.File.Exists(staticCopy) Then
				Dim moveTo As Url = staticCopy
				moveTo.Filename = newName & staticCopy.FilenameExtension
				Win32.NativeIO.File.Move(staticCopy, moveTo, False)
			End If
		End If

		If Not LiveUpdating Then
			Dim snapUrl As Url = Me.ContentLocation.Url
			snapUrl.FilenameExtension = ".snap"
			If Win32.NativeIO.File.Exists(snapUrl) Then
				Dim moveTo As Url = snapUrl
				moveTo.Filename = newName & ".snap"
				Win32.NativeIO.File.Move(snapUrl, moveTo, False)
			End If
		End If

		MyBase.Rename(newName)
	End Sub
	''' <summary>
	''' Both overloads write only the settings. The file list is ignored because the contents come
	''' from the query.
	''' </summary>
	Public NotOverridable Overrides Sub Save()
		ExecuteSave()
	End Sub
	Public NotOverridable Overrides Sub Save(ByVal files As System.Collections.Generic.List(Of MediaFile))
		ExecuteSave()
	End Sub
	''' <summary>
	''' Writes the current result in the configured export format. SortOrder.Ascending turns on the
	''' sort branch of ExecuteGetFiles.
	''' </summary>
	Public Overrides Sub [Export]()
		Dim playlist As New PlaylistInfo(Me.ExportUrl, Library.Playlists.ExportAsFormat, True)
		playlist.Save(GetFiles(SortOrder.Ascending))
	End Sub
	''' <summary>
	''' Builds the result in stages: gather candidates, remove excludes, run the query, add
	''' includes, then shuffle or sort. When not live, the first run captures the result as the
	''' snapshot.
	''' </summary>
	Private Function ExecuteGetFiles(ByVal enableSorting As Boolean, ByVal sortingOrder As SortOrder) As List(Of MediaFile)
		' This cache is set only while FileManager.GetFiles evaluates this playlist's query. A
		' call back into this method during that evaluation gets the candidate list before
		' filtering instead of recursing.
		If cachedQueryResults IsNot Nothing Then Return cachedQueryResults
		If querySettings Is Nothing Then LoadQuery()

		Dim result As New List(Of MediaFile)

		' The frozen list is decoded back to files in its stored order. The conditions still run
		' on it below, with the limit disabled.
		If Not liveUpdatingValue AndAlso snappedFileUrls IsNot Nothing Then
			'Snapped Result
			For i = 0 To snappedFileUrls.Length - 1
				result.Add(FileManager.GetFileFromEncodedUrl(snappedFileUrls(i)))
			Next
		Else
			' A positive FileSource is a flag set, and each flag adds that category's files. A
			' zero or negative value instead gathers files from the active library filters whose
			' source codes are listed, removing duplicates across filters by UniqueIdentifier.
			If CInt(FileSource) > 0 Then
				If (Me.FileSource And FileSources.MusicLibrary) = FileSources.MusicLibrary Then result.AddRange(Library.GetFiles(MediaCategory.Music, True))
				If (Me.FileSource And FileSources.Inbox) = FileSources.Inbox Then result.AddRange(Library.GetFiles(MediaCategory.Inbox, True))
				If (Me.FileSource And FileSources.Podcasts) = FileSources.Podcasts Then result.AddRange(Library.GetFiles(MediaCategory.Podcast, False))
				If (Me.FileSource And FileSources.AudioBooks) = FileSources.AudioBooks Then result.AddRange(Library.GetFiles(MediaCategory.AudioBook, True))
				If (Me.FileSource And FileSources.Video) = FileSources.Video Then result.AddRange(Library.GetFiles(MediaCategory.Video, False))
			Else

				Dim added As New HashSet(Of Long)
				For Each filter As SmartPlaylist In LibraryFilterManager.ActiveFilters
					Dim sourceCode As Integer = LibraryFilterManager.GetFilterSourceCode(filter.Name)
					If SourceLibraryFilters.Contains(sourceCode) Then
						For Each track In Library.GetMusicFiles(filter, True)
							If added.Add(track.UniqueIdentifier) Then result.Add(track)
						Next
					End If
				Next
			End If

			' A Playlist source can be combined with the category flags above. A folder entry uses
			' its own url as its source.
			If (Me.FileSource And FileSources.Playlist) = FileSources.Playlist Then
				'include playlist contents
				If Me.IsFolder Then SourcePlaylistUrl = Me.Url
				' A source url whose file name is just ".xautopf" means the whole folder. Every
				' playlist under it is gathered, except this playlist, radio playlists and smart
				' playlists that are mid-query, and duplicates are removed by UniqueIdentifier.
				If String.Compare(SourcePlaylistUrl.Filename, ".xautopf", StringComparison.Ordinal) = 0 Then
					'entire playlist folder
					Dim added As New HashSet(Of Long)
					For Each playlist In Library.Playlists.GetPlaylists()
						If SourcePlaylistUrl.FolderPath.IsParentOf(playlist.ContentLocation.Url) AndAlso playlist.ContentLocation.Url <> Me.ContentLocation.Url Then
							Dim sm As SmartPlaylist = TryCast(playlist, SmartPlaylist)
							If sm IsNot Nothing AndAlso sm.isQueryStarted Then Continue For
							If TypeOf playlist Is RadioPlaylist Then Continue For

							' The flag stays set while each child's files are read, so a child
							' that draws from this playlist sees the flag and skips it instead of
							' looping.
							isQueryStarted = True
							Try
								For Each track In playlist.GetFiles()
									If added.Add(track.UniqueIdentifier) Then result.Add(track)
								Next
							Finally
								isQueryStarted = False
							End Try
						End If
					Next
				ElseIf SourcePlaylistUrl <> Me.ContentLocation.Url Then
					Dim playlist As PlaylistInfo = Library.Playlists.GetPlaylist(SourcePlaylistUrl)
					If playlist IsNot Nothing Then
						Dim sm As SmartPlaylist = TryCast(playlist, SmartPlaylist)
						If sm Is Nothing OrElse Not sm.isQueryStarted Then
							isQueryStarted = True
							Try
								result.AddRange(playlist.GetFiles())
							Finally
								isQueryStarted = False
							End Try
						End If
					End If
				End If
			End If

			' Each source folder contributes its files, including those in subfolders.
			If (Me.FileSource And FileSources.Folder) = FileSources.Folder Then
				For Each folderUrl As Url In SourceFolders
					result.AddRange((New FolderInfo(CType(folderUrl, FolderLocation))).GetFiles(True))
				Next
			End If
		End If

		' Excludes are removed before the conditions run, walking backwards so RemoveAt does not
		' shift unvisited items. The binary search needs the sorted array.
		If Me.exceptionsExcludeLookup.Length > 0 Then
			For i = result.Count - 1 To 0 Step -1
				If Array.BinarySearch(exceptionsExcludeLookup, CStr(result(i).Url), StringComparer.OrdinalIgnoreCase) >= 0 Then result.RemoveAt(i)
			Next
		End If

		' Scans only the top-level conditions. Any lyrics condition loads the lyrics cache once.
		' Banned files, whose RatingLoveBan is "B", are dropped unless a condition tests that
		' field, which lets a playlist select banned files deliberately.
		Dim ratingChecked As Boolean = False
		Dim lyricsLoaded As Boolean = False
		For Each condition In Me.Query.Conditions
			Select Case condition.Field
				Case TagCode.RatingLoveBan
					ratingChecked = True
				Case TagCode.Lyrics
					If Not lyricsLoaded Then
						lyricsLoaded = True
						FileManager.LoadLyricsCache()
					End If
			End Select
		Next

		If Not ratingChecked Then
			For i = result.Count - 1 To 0 Step -1
				If result(i)(TagCode.RatingLoveBan) = "B" Then result.RemoveAt(i)
			Next
		End If

		' The query runs only when there are conditions, a duplicate filter or a limit. For a
		' frozen list, the limit is turned off on a clone, so the stored list is not limited again
		' and the saved Query stays unchanged.
		If Me.Query.Conditions.Length > 0 OrElse Me.Query.FilterDuplicates OrElse Me.Query.LimitEnabled Then
			cachedQueryResults = result
			Try
				Me.Query.RefreshConditionalParameters()
				Dim filter As Query = Me.Query
				If Not liveUpdatingValue AndAlso snappedFileUrls IsNot Nothing Then
					filter = Me.Query.Clone()
					filter.LimitEnabled = False
				End If
				result = FileManager.GetFiles(filter, result)
			Finally
				cachedQueryResults = Nothing
			End Try
		End If

		' Include exceptions are added after the query, so they bypass the conditions and the
		' limit. Urls already in the result, repeated urls and unplayable files are skipped.
		If Me.exceptionsIncludeLookup.Length > 0 Then
			Dim urlSet As New HashSet(Of Url)(UrlComparer.OrdinalIgnoreCase)
			For Each track In result
				urlSet.Add(track.Url)
			Next

			For i = 0 To Me.exceptionsIncludeLookup.Length - 1
				If urlSet.Contains(CType(Me.exceptionsIncludeLookup(i), Url)) Then Continue For

				urlSet.Add(CType(Me.exceptionsIncludeLookup(i), Url))
				Dim includedFile As MediaFile = FileManager.GetFile(CType(Me.exceptionsIncludeLookup(i), Url))
				If includedFile.IsPlayable Then result.Add(includedFile)
			Next
		End If

		' When grouping by album, excluded urls are removed again after the query and the
		' includes, so none of them is left in the final list.
		If Me.Query.GroupByAlbum AndAlso exceptionsExcludeLookup.Length > 0 Then
			For i = result.Count - 1 To 0 Step -1
				If Array.BinarySearch(exceptionsExcludeLookup, CStr(result(i).Url), StringComparer.OrdinalIgnoreCase) >= 0 Then result.RemoveAt(i)
			Next
		End If

		'sort
		If Not LiveUpdating AndAlso Me.snappedFileUrls IsNot Nothing Then Return result

		' A frozen list keeps its stored order, because it returned just above. A live result is
		' shuffled or sorted only when enableSorting is set.
		If enableSorting Then
			Dim byAlbum As Boolean = Me.Query.GroupByAlbum
			Dim limitByRandom As Boolean = Me.Query.LimitEnabled AndAlso Me.Query.LimitSelectedBy = QueryLimitBy.Random

			' Shuffle takes priority over sorting, but it is skipped under a random limit unless
			' grouping by album. Without shuffle, SortOrder.None or a random limit leaves the
			' order as the query produced it.
			If Shuffle <> ShuffleMode.None Then
				If Not limitByRandom OrElse byAlbum Then
					Dim shuffledList As New PlayingListManager(result, True, Shuffle, ShuffleSameArtistBias, If(byAlbum, ShuffleByMode.Album, ShuffleByMode.Track), RepeatMode.None)
					result = shuffledList.GetAllFiles()
				End If
			ElseIf sortingOrder = SortOrder.None OrElse limitByRandom Then
			Else
				' The sort keys start as the defined sort, if one is set, or else the saved
				' SortingFields. A matching custom view configuration replaces them. A column
				' index past that view's fields sorts by TagCode.None, ascending.
				Dim sortFields As FieldSortOrder() = If(SortOverride = DefinedSortOrder.None, SortingFields, DefinedSorting.GetSortingFields(SortOverride, True).ToArray())

				'check custom view
				If View.CustomViewName IsNot Nothing Then
					Dim configuration As ContentViewConfiguration = MusicBee.Settings.LayoutConfiguration.CustomViews.GetConfiguration(View.CustomViewName)
					If configuration IsNot Nothing Then
						If configuration.SortOverride = DefinedSortOrder.None Then
							sortFields = New FieldSortOrder(configuration.SortColumns.Length - 1) {}
							For column = 0 To sortFields.Length - 1
								Dim fieldIndex As Integer = configuration.SortColumns(column).ColumnIndex
								If fieldIndex >= configuration.Fields.Length Then
									sortFields(column) = New FieldSortOrder(TagCode.None, SortOrder.Ascending)
								Else
									sortFields(column) = New FieldSortOrder(configuration.Fields(fieldIndex).Code, configuration.SortColumns(column).SortOrder)
								End If
							Next
						Else
							sortFields = DefinedSorting.GetSortingFields(configuration.SortOverride, True).ToArray()
						End If
					End If
				End If

				If sortFields IsNot Nothing AndAlso sortFields.Length = 1 AndAlso sortFields(0).Field = TagCode.Rank Then sortFields = Nothing ' default sort by disk number/filename

				'sort normally
				Parallel.Sort(result, New AlbumTrackComparer(result, sortFields))
			End If
		End If

		' When the playlist is not live and has no snapshot yet, this result becomes the snapshot.
		' SaveSnapshot relies on this to obtain its list.
		If Not LiveUpdating AndAlso snappedFileUrls Is Nothing Then snappedFileUrls = FileHelper.GetFilePaths(result, True)

		Return result
	End Function
	''' <summary>
	''' Writes nothing when FileSource is None. The element order matches what Parse expects:
	''' SourcePath elements sit inside Source, so FileSource is already known when they are read.
	''' Afterwards it rewrites the snapshot, refreshes the playlist cache and exports a static copy
	''' if required.
	''' </summary>
	Private Sub ExecuteSave()
		If FileSource = FileSources.None Then Exit Sub

		If Me.querySettings Is Nothing Then LoadQuery()

		Try

		Finally
			Using writer As IO.FileStream = MassStorage.OpenFileWriteStream(Me.ContentLocation.Url, IO.FileMode.Create)
				Using xmlWriter As New XmlTextWriter(writer, Encoding.UTF8)
					xmlWriter.Formatting = Formatting.Indented
					xmlWriter.Indentation = 2

					xmlWriter.WriteProcessingInstruction("xml", "version=""1.0"" encoding=""UTF-8""")
					xmlWriter.WriteStartElement("SmartPlaylist")

					' These values are read through properties, which could load the settings, but
					' they were already loaded above.
					xmlWriter.WriteAttributeString("SaveStaticCopy", SaveStaticCopy.ToString)
					xmlWriter.WriteAttributeString("LiveUpdating", LiveUpdating.ToString)

					' Stored as a byte: no layout (-1) is written as 255, which reads back as no layout.
					xmlWriter.WriteAttributeString("Layout", CByte(CInt(Me.View.Layout) And &HFF).ToString)
					If Me.View.Layout <> ContentLayout.None AndAlso Not String.IsNullOrEmpty(Me.View.CustomViewName) Then
						xmlWriter.WriteAttributeString("CustomSettingsName", Me.View.CustomViewName)
					End If

					xmlWriter.WriteAttributeString("LayoutGroupBy", CInt(Me.ArtworkGrouping).ToString)
					' The shuffle mode is written by name, which Parse matches. The older boolean
					' Shuffle attribute is never written.
					xmlWriter.WriteAttributeString("ShuffleMode", Shuffle.ToString)
					xmlWriter.WriteAttributeString("ShuffleSameArtistWeight", ShuffleSameArtistBias.ToString)
					xmlWriter.WriteAttributeString("MinimumArtistGap", minimumArtistGapValue.ToString)
					If shuffleEntireMixValue Then xmlWriter.WriteAttributeString("ShuffleEntireMix", shuffleEntireMixValue.ToString)
					xmlWriter.WriteAttributeString("GroupBy", If(Me.Query.GroupByAlbum, "album", "track"))
					xmlWriter.WriteAttributeString("ConsolidateAlbums", consolidateAlbumsValue.ToString)
					' The current library root is recorded so that a later load in portable mode
					' can remap paths through GetFileUrl.
					xmlWriter.WriteAttributeString("MusicLibraryPath", Library.RootFolderPath.ToString())

					xmlWriter.WriteStartElement("Source")
					' With library filters, the first code goes in Type and the rest go in Filter
					' children. Otherwise Type is the numeric FileSource, and SourcePath elements
					' are written only when FileSource equals Playlist or Folder exactly.
					If Me.SourceLibraryFilters.Count > 0 Then
						xmlWriter.WriteAttributeString("Type", Me.SourceLibraryFilters(0).ToString())
						For i = 1 To Me.SourceLibraryFilters.Count - 1
							xmlWriter.WriteStartElement("Filter")
							xmlWriter.WriteAttributeString("Id", Me.SourceLibraryFilters(i).ToString())
							xmlWriter.WriteEndElement()
						Next
					Else
						xmlWriter.WriteAttributeString("Type", CInt(Me.FileSource).ToString())
						Select Case Me.FileSource
							Case FileSources.Playlist
								xmlWriter.WriteStartElement("SourcePath")
								xmlWriter.WriteAttributeString("Location", SourcePlaylistUrl.ToString())
								xmlWriter.WriteEndElement()
							Case FileSources.Folder
								For Each folder In Me.SourceFolders
									xmlWriter.WriteStartElement("SourcePath")
									xmlWriter.WriteAttributeString("Location", folder.ToString())
									xmlWriter.WriteEndElement()
								Next
						End Select
					End If
					xmlWriter.WriteEndElement()

					xmlWriter.WriteStartElement("Description")
					xmlWriter.WriteString(Me.Description)
					xmlWriter.WriteEndElement()

					xmlWriter.WriteStartElement("Conditions")
					' Written by enum name, and Parse recognises "any" in any case.
					xmlWriter.WriteAttributeString("CombineMethod", Me.Query.CombineMethod.ToString)
					WriteConditions(xmlWriter, Me.Query.Conditions)
					xmlWriter.WriteEndElement()

					xmlWriter.WriteStartElement("Limit")
					xmlWriter.WriteAttributeString("FilterDuplicates", Me.Query.FilterDuplicates.ToString)
					xmlWriter.WriteAttributeString("Enabled", Me.Query.LimitEnabled.ToString)
					xmlWriter.WriteAttributeString("Count", Me.Query.LimitCount.ToString)
					xmlWriter.WriteAttributeString("Type", Me.Query.LimitType.ToString)
					xmlWriter.WriteAttributeString("SelectedBy", Me.Query.LimitSelectedBy.ToString)
					xmlWriter.WriteEndElement()

					' Either a DefinedSort or the SortBy list is written, never both. Parse
					' accepts only positive DefinedSort ids.
					If SortOverride <> DefinedSortOrder.None Then
						xmlWriter.WriteStartElement("DefinedSort")
						xmlWriter.WriteAttributeString("Id", CInt(SortOverride).ToString())
						xmlWriter.WriteEndElement()
					Else
						For iSortField = 0 To SortingFields.Length - 1
							xmlWriter.WriteStartElement("SortBy")
							Dim sortField As FieldSortOrder = SortingFields(iSortField)
							' Tag codes are stored as single bytes, and Parse maps them back
							' through GetRemappedTag.
							xmlWriter.WriteAttributeString("Field", CByte(sortField.Field).ToString)
							xmlWriter.WriteAttributeString("Order", sortField.SortOrder.ToString)
							xmlWriter.WriteEndElement()
						Next
					End If

					' A grouping field is written only when one is set.
					If groupingFieldValue <> TagCode.None Then
						xmlWriter.WriteStartElement("GroupBy")
						xmlWriter.WriteAttributeString("Field", CByte(groupingFieldValue).ToString())
						xmlWriter.WriteEndElement()
					End If

					If fieldGroupsValue IsNot Nothing Then
						xmlWriter.WriteStartElement("Fields")

						For Each fieldGroup In fieldGroupsValue
							xmlWriter.WriteStartElement("Group")
							xmlWriter.WriteAttributeString("Id", fieldGroup.Key)

							For Each groupField In fieldGroup.Value
								xmlWriter.WriteStartElement("Field")
								xmlWriter.WriteAttributeString("Code", CByte(groupField.Code).ToString)
								xmlWriter.WriteAttributeString("Width", groupField.Width.ToString)
								xmlWriter.WriteEndElement()
							Next

							xmlWriter.WriteEndElement()
						Next

						xmlWriter.WriteEndElement()
					End If

					' Each list is written "|"-joined. An empty list is left out, and Parse then
					' keeps its empty default.
					WriteUrlList(xmlWriter, "Exceptions", exceptionsExcludeLookup)
					WriteUrlList(xmlWriter, "ExceptionsInclude", exceptionsIncludeLookup)

					xmlWriter.WriteEndElement()
				End Using
			End Using

			' A playlist that is not live rewrites its ".snap" file on every save.
			If Not liveUpdatingValue Then
				SaveSnapshot()
			End If
		End Try
		' The cache is refreshed after the file is written, and export failures are logged rather
		' than raised.
		Library.Playlists.UpdateCache(Me)

		'export if required
		If Me.SaveStaticCopy Then
			Try
				Export()
			Catch ex As Exception
				ErrorHandler.LogMessage("Unable to export: " & Me.Name & ",ex=" & ex.Message)
			End Try
		End If
	End Sub
	''' <summary>
	''' Runs the query when no snapshot is in memory. ExecuteGetFiles captures the list only while
	''' LiveUpdating is off, as the LiveUpdating setter and Parse ensure before calling this.
	''' </summary>
	Private Sub SaveSnapshot()
		If snappedFileUrls Is Nothing Then ExecuteGetFiles(True, SortOrder.None)

		Dim snapUrl As Url = Me.ContentLocation.Url
		snapUrl.FilenameExtension = ".snap"

		Try

		Finally
			Using fs As IO.FileStream = MassStorage.OpenFileWriteStream(snapUrl, IO.FileMode.Create)
				Using bw As New IO.BinaryWriter(fs)
					bw.Write(snappedFileUrls.Length)
					For i As Integer = 0 To snappedFileUrls.Length - 1
						bw.Write(snappedFileUrls(i))
					Next

					' The data is flushed to disk before the streams close.
					fs.FlushToDisc()
				End Using
			End Using
		End Try
	End Sub
	''' <summary>
	''' Rewrites every ".snap" file under the playlists root that holds a renamed url. The lookup is
	''' filled from the end, so for a key that repeats, the earliest pair wins. For example, pairs
	''' (a→b) then (a→c) map a to b.
	''' </summary>
	Public Shared Sub RenameSnappedFiles(ByVal fromTo As IList(Of KeyValuePair(Of Url, Url)))
		Dim lookup As New Dictionary(Of Url, Url)(fromTo.Count, UrlComparer.OrdinalIgnoreCase)
		For i As Integer = fromTo.Count - 1 To 0 Step -1
			lookup(fromTo(i).Key) = fromTo(i).Value
		Next

		For Each snapUrl In Win32.NativeIO.Directory.EnumerateUrls(Library.Playlists.RootFolderPath, "*.snap", Win32.DirectorySearchOption.AllDirectories, False)
			Try
				Dim changed As Boolean = False
				Dim newContents As String()
				Using fs As IO.FileStream = Win32.NativeIO.File.OpenReadStream(snapUrl, IO.FileShare.Read, IO.FileOptions.SequentialScan, True)
					' A snapshot that cannot be opened is skipped. Continue For still disposes the
					' stream.
					If fs Is Nothing Then Continue For
					Using br As New IO.BinaryReader(fs)
						Dim count As Integer = br.ReadInt32()
						newContents = New String(count - 1) {}
						For i As Integer = 0 To count - 1
							Dim currentUrl As New Url(br.ReadString())
							Dim newUrl As Url
							If lookup.TryGetValue(currentUrl, newUrl) Then newContents(i) = CType(newUrl, String) : changed = True Else newContents(i) = CType(currentUrl, String)
						Next
					End Using
				End Using

				If changed Then
					' The owning playlist is found by swapping the extension. Its in-memory list
					' is replaced only when it already holds a snapshot.
					Dim playlistUrl As Url = snapUrl
					playlistUrl.FilenameExtension = ".xautopf"
					Dim playlist As SmartPlaylist = TryCast(Library.Playlists.GetPlaylist(playlistUrl), SmartPlaylist)
					If playlist IsNot Nothing AndAlso playlist.snappedFileUrls IsNot Nothing Then playlist.snappedFileUrls = newContents

					Try

					Finally
						Using fs As IO.FileStream = MassStorage.OpenFileWriteStream(snapUrl, IO.FileMode.Create)
							Using bw As New IO.BinaryWriter(fs)
								bw.Write(newContents.Length)
								For i As Integer = 0 To newContents.Length - 1
									bw.Write(newContents(i))
								Next

								fs.FlushToDisc()
							End Using
						End Using
					End Try
				End If
			Catch
			End Try
		Next
	End Sub
	''' <summary>
	''' Writes each condition with its field and comparison by enum name. Value attributes follow
	''' the same shapes that ParseCondition reads. A nested And/Or element sits inside its
	''' Condition, so Parse meets it right after adding that condition and attaches the nest to it.
	''' </summary>
	Private Sub WriteConditions(ByVal xmlWriter As XmlTextWriter, ByVal conditions As QueryCondition())
		For Each condition In conditions
			xmlWriter.WriteStartElement("Condition")
			xmlWriter.WriteAttributeString("Field", condition.Field.ToString)
			xmlWriter.WriteAttributeString("Comparison", condition.ComparisonType.ToString)
			Select Case condition.ComparisonType
				Case QueryComparisonType.IsIn, QueryComparisonType.IsNotIn
					For i = 1 To condition.CompareToList.Count
						xmlWriter.WriteAttributeString("Value" & i, condition.CompareToList(i - 1))
					Next
				Case QueryComparisonType.InRange, QueryComparisonType.NotInRange
					xmlWriter.WriteAttributeString("Value1", condition.CompareTo1.ToString)
					xmlWriter.WriteAttributeString("Value2", condition.CompareTo2.ToString)
				Case QueryComparisonType.IsNull, QueryComparisonType.IsNotNull
					'do nothing
				Case Else
					xmlWriter.WriteAttributeString("Value", condition.CompareTo1.ToString())
			End Select
			If condition.Nest IsNot Nothing AndAlso condition.Nest.Conditions.Length > 0 Then
				xmlWriter.WriteStartElement(If(condition.NestType = QueryNestType.Or, "Or", "And"))
				xmlWriter.WriteAttributeString("CombineMethod", condition.Nest.CombineMethod.ToString)
				WriteConditions(xmlWriter, condition.Nest.Conditions)
				xmlWriter.WriteEndElement()
			End If

			xmlWriter.WriteEndElement()
		Next
	End Sub
	''' <summary>
	''' Joins the values with "|", so {a,b} becomes "a|b". An empty array writes no element.
	''' </summary>
	Private Sub WriteUrlList(ByVal xmlWriter As XmlTextWriter, ByVal elementName As String, ByVal values As String())
		If values.Length = 0 Then Exit Sub

		xmlWriter.WriteStartElement(elementName)
		For iUrl = 0 To values.Length - 1
			If iUrl > 0 Then
				xmlWriter.WriteString("|")
			End If
			xmlWriter.WriteString(values(iUrl))
		Next

		xmlWriter.WriteEndElement()
	End Sub
	''' <summary>
	''' A non-empty description always wins. Otherwise the text is the query followed by its source,
	''' and a source playlist that cannot be found adds nothing.
	''' </summary>
	Public Overloads Function ToString(ByVal showCriteria As Boolean) As String
		If Not String.IsNullOrEmpty(Me.Description) Then Return Me.Description

		Select Case Me.FileSource
			Case FileSources.Folder
				Return Me.Query.ToString & " " & Localisation.GetTranslation("TMP.msg.from", "from") & " " & Me.SourceFolders.ToString
			Case FileSources.Playlist
				Dim playlist As PlaylistInfo = Library.Playlists.GetPlaylist(Me.SourcePlaylistUrl)
				Return Me.Query.ToString & If(playlist Is Nothing, "", " " & Localisation.GetTranslation("TMP.msg.from", "from") & " " & playlist.ToString)
			Case Else
				Return Me.Query.ToString
		End Select
	End Function
#End Region

#Region "Variables"
	Private initialPath As Url

	''' <summary>
	''' Defaults to the music library. Flags are tested with And, and a zero or negative value
	''' selects library filters instead.
	''' </summary>
	Public FileSource As FileSources = FileSources.MusicLibrary
	''' <summary>
	''' Codes are matched against LibraryFilterManager.GetFilterSourceCode of each active filter. A
	''' negative Type is stored first and written back first.
	''' </summary>
	Public ReadOnly SourceLibraryFilters As New List(Of Integer) ' file store filters
	''' <summary>
	''' Url.Empty means no source playlist, which RenameFolder checks before rebasing.
	''' </summary>
	Public SourcePlaylistUrl As Url = Url.Empty
	Public SourceFolders As New FolderLocationCollection

	Public RestrictToCurrentLibrary As Boolean = False

	Private saveStaticCopyValue As Boolean = False
	''' <summary>
	''' Defaults to live, matching Parse's result when both the LiveUpdating and ManualRefresh
	''' attributes are missing.
	''' </summary>
	Private liveUpdatingValue As Boolean = True
	Private minimumArtistGapValue As Integer
	Private shuffleEntireMixValue As Boolean
	Private fieldGroupsValue As List(Of KeyValuePair(Of String, List(Of Field))) = Nothing
	Private descriptionValue As String = ""

	''' <summary>
	''' Nothing means the settings have not been read from disk, and most getters check this before
	''' returning a value.
	''' </summary>
	Private querySettings As Query = Nothing
	Private groupingFieldValue As TagCode = TagCode.None
	Private consolidateAlbumsValue As Boolean = False
	Private sortOverrideValue As DefinedSortOrder = DefinedSortOrder.None
	Private sortingFieldsValue() As FieldSortOrder = {}
	''' <summary>
	''' Cycle guard, set on the playlist that is pulling files and read on the playlists it pulls
	''' from.
	''' </summary>
	Private isQueryStarted As Boolean = False

	''' <summary>
	''' Both exception arrays must stay sorted with OrdinalIgnoreCase for Array.BinarySearch and
	''' List.BinarySearch to work.
	''' </summary>
	Private exceptionsIncludeLookup As String() = {}
	Private exceptionsExcludeLookup As String() = {}

	''' <summary>
	''' Nothing means no frozen list in memory. Otherwise, while the playlist is not live, it is the
	''' playlist's contents in order.
	''' </summary>
	Private snappedFileUrls As String() = Nothing

	Private cachedQueryResults As List(Of MediaFile) = Nothing
#End Region

	''' <summary>
	''' Signature of the path-remapping lambda in Parse.
	''' </summary>
	Private Delegate Function GetFileUrlDelegate(ByVal url As String) As String
End Class
End Namespace
