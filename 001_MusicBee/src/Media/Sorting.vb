' Builds and applies orderings for media files and albums. A sort set is a list of FieldSortOrder
' pairs, each holding a tag and a direction. DefinedSorting turns a DefinedSortOrder value, the
' album grouping settings and the stored custom sets into such lists. The file comparers walk a
' sort set field by field and return the first non-zero result, negated for descending fields.
' AlbumTrackComparer also adds album and album artist fields, caches virtual tag values for a
' given file list, and breaks remaining ties by disc/track number and then title.
Imports System.Text

Namespace Media
''' <summary>
''' Compares files by an explicit sort set and does no album expansion. Files that are equal on
''' every field compare as 0.
''' </summary>
Friend NotInheritable Class MediaFileMultiFieldComparer
	Inherits Comparer(Of MediaFile)

	''' <summary>
	''' Kept parallel to comparerJumpTable: the delegate at index n compares the field at index n.
	''' </summary>
	Private ReadOnly sortingFields As FieldSortOrder()
	Private ReadOnly comparerJumpTable As MediaFileComparerDelegate()

	Public Sub New(sortingFields As FieldSortOrder())

		Me.sortingFields = sortingFields
		' The upper bound is Length - 1, so there is one slot per field. An empty sort set gives
		' an empty table, and every comparison then returns 0.
		Me.comparerJumpTable = New MediaFileComparerDelegate(sortingFields.Length - 1) {}
		For i As Integer = 0 To sortingFields.Length - 1
			Select Case sortingFields(i).Field
				' These five text tags share the delegate from GetDefaultComparerDelegate instead
				' of a per-field one. The field is still passed to it at compare time.
				Case TagCode.Album, TagCode.AlbumArtist, TagCode.Artist, TagCode.Composer, TagCode.Title
					Me.comparerJumpTable(i) = MediaFileComparer.GetDefaultComparerDelegate()
				Case Else
					Me.comparerJumpTable(i) = MediaFileComparer.GetComparerDelegate(sortingFields(i).Field)
			End Select
		Next

	End Sub

	Public Overrides Function Compare(file1 As MediaFile, file2 As MediaFile) As Integer

		Dim compareValue As Integer
		For n As Integer = 0 To Me.comparerJumpTable.Length - 1
			' Fields are tried in order, and the first difference decides. For example, with
			' {Artist asc, Year desc}, equal artists and a year delegate result of 1 give -1.
			compareValue = Me.comparerJumpTable(n)(file1, file2, Me.sortingFields(n).Field)
			If compareValue <> 0 Then
				Return If(Me.sortingFields(n).SortOrder = SortOrder.Ascending, compareValue, -compareValue)
			End If
		Next

		Return 0

	End Function

End Class

Friend NotInheritable Class AlbumReleaseDateComparer
	Inherits Comparer(Of AlbumInformation)

	Public Overrides Function Compare(album1 As AlbumInformation, album2 As AlbumInformation) As Integer

		' Sorts by release date first. The direction is read from the settings on every call, so
		' it does not need to be fixed when the comparer is built.
		If album1.ReleaseDate < album2.ReleaseDate Then
			Return If(Settings.ServicesConfiguration.UpcomingReleases.SortDescending, 1, -1)
		ElseIf album1.ReleaseDate > album2.ReleaseDate Then
			Return If(Settings.ServicesConfiguration.UpcomingReleases.SortDescending, -1, 1)
		End If

		' Ties on date are broken by artist and then name. These are always ascending and use
		' ordinal, case-insensitive comparison, whatever the date direction.
		Dim artistCompare As Integer = String.Compare(album1.Artist, album2.Artist, StringComparison.OrdinalIgnoreCase)
		If artistCompare <> 0 Then
			Return artistCompare
		End If

		Return String.Compare(album1.Name, album2.Name, StringComparison.OrdinalIgnoreCase)

	End Function

End Class

Friend NotInheritable Class AlbumTrackComparer
	Inherits Comparer(Of MediaFile)

	''' <summary>
	''' Holds per-field caches of virtual tag values, indexed by the integer tag code. There are 256
	''' slots (upper bound 255), so a virtual tag code must fall in 0–255. Only virtual fields get
	''' an entry.
	''' </summary>
	Private ReadOnly tagValueLookup As Dictionary(Of Integer, String)() = New Dictionary(Of Integer, String)(255) {}
	Private ReadOnly sortingFields As FieldSortOrder()
	''' <summary>
	''' Not ReadOnly, because both constructors fill it through SetComparerJumpTable after setting
	''' sortingFields.
	''' </summary>
	Private comparerJumpTable As MediaFileComparerDelegate()

	''' <summary>
	''' Sorts by the given tags, all ascending and exactly as listed, followed by the disc/track and
	''' title tiebreak.
	''' </summary>
	Public Sub New(files As IList(Of MediaFile), ParamArray sortingFields As TagCode())

		Me.sortingFields = New FieldSortOrder(sortingFields.Length - 1) {}
		For n As Integer = 0 To sortingFields.Length - 1
			Me.sortingFields(n) = New FieldSortOrder(sortingFields(n), SortOrder.Ascending)
		Next

		Me.SetComparerJumpTable(files)

	End Sub

	''' <summary>
	''' Expands a user sort set so that tracks of one album stay together. For example, with {Artist
	''' asc}, no folder grouping, Field1 = Year, Field2 = None and artist not excluded, the result
	''' is Artist, Album, Year, AlbumArtist, and then disc/track and title.
	''' </summary>
	Public Sub New(files As IList(Of MediaFile), sortFields As IList(Of FieldSortOrder))

		Dim explicitSortSet As New List(Of FieldSortOrder)()
		Dim hasAlbumTag As Boolean = False
		Dim hasAlbumArtistTag As Boolean = False
		If sortFields IsNot Nothing Then
			For Each field As FieldSortOrder In sortFields
				Select Case field.Field
					' An album field becomes FilePath when grouping by folder. Otherwise it
					' becomes Album plus Year for AlbumAndYear, or Album plus the configured
					' grouping fields, all in the requested direction.
					Case TagCode.Album, TagCode.AlbumAndYear
						hasAlbumTag = True
						If Settings.AlbumGroupingOptions.GroupByFolder Then
							explicitSortSet.Add(New FieldSortOrder(TagCode.FilePath, SortOrder.Ascending))
						Else
							explicitSortSet.Add(New FieldSortOrder(TagCode.Album, field.SortOrder))
							If field.Field = TagCode.AlbumAndYear Then
								explicitSortSet.Add(New FieldSortOrder(TagCode.Year, field.SortOrder))
							Else
								If Settings.AlbumGroupingOptions.Field1 <> TagCode.None Then
									explicitSortSet.Add(New FieldSortOrder(Settings.AlbumGroupingOptions.Field1, field.SortOrder))
								End If
								If Settings.AlbumGroupingOptions.Field2 <> TagCode.None Then
									explicitSortSet.Add(New FieldSortOrder(Settings.AlbumGroupingOptions.Field2, field.SortOrder))
								End If
							End If
						End If
					Case TagCode.AlbumArtist
						hasAlbumArtistTag = True
						explicitSortSet.Add(New FieldSortOrder(TagCode.AlbumArtist, field.SortOrder))
					' Rank is dropped and produces no field.
					Case TagCode.Rank
						'except rank
					Case Else
						' A FilePath field under folder grouping already keeps albums together, so
						' it counts as the album field, and no second FilePath is appended below.
						If field.Field = TagCode.FilePath AndAlso Settings.AlbumGroupingOptions.GroupByFolder Then hasAlbumTag = True
						explicitSortSet.Add(field)
				End Select
			Next
		End If

		' With no album field requested, the album grouping is appended in ascending order so that
		' tracks of one album stay adjacent.
		If Not hasAlbumTag Then
			If Settings.AlbumGroupingOptions.GroupByFolder Then
				explicitSortSet.Add(New FieldSortOrder(TagCode.FilePath, SortOrder.Ascending))
			Else
				explicitSortSet.Add(New FieldSortOrder(TagCode.Album, SortOrder.Ascending))
				If Settings.AlbumGroupingOptions.Field1 <> TagCode.None Then explicitSortSet.Add(New FieldSortOrder(Settings.AlbumGroupingOptions.Field1, SortOrder.Ascending))
				If Settings.AlbumGroupingOptions.Field2 <> TagCode.None Then explicitSortSet.Add(New FieldSortOrder(Settings.AlbumGroupingOptions.Field2, SortOrder.Ascending))
			End If
		End If

		' AlbumArtist is appended only when it was not requested, folders do not group albums, and
		' the artist is not excluded by the settings.
		If Not hasAlbumArtistTag AndAlso Not Settings.AlbumGroupingOptions.GroupByFolder AndAlso Not Settings.AlbumGroupingOptions.ExcludeArtist Then
			explicitSortSet.Add(New FieldSortOrder(TagCode.AlbumArtist, SortOrder.Ascending))
		End If

		Me.sortingFields = explicitSortSet.ToArray()

		Me.SetComparerJumpTable(files)

	End Sub

	Private Sub SetComparerJumpTable(files As IList(Of MediaFile))

		' The upper bound is Length, which leaves one extra final slot for the disc/track comparer
		' set after the loop. Compare relies on that last slot.
		Me.comparerJumpTable = New MediaFileComparerDelegate(Me.sortingFields.Length) {}
		For n As Integer = 0 To Me.sortingFields.Length - 1
			Dim sortingField As TagCode = Me.sortingFields(n).Field
			' Virtual tag values are computed once per file here, keyed by FileId, instead of on
			' every comparison. Any file compared later must be in this list, or the dictionary
			' lookup throws. When files is Nothing, the general per-field delegate is used.
			If files IsNot Nothing AndAlso File.Tagging.VirtualTags.IsVirtualTag(sortingField) Then
				Dim tagValues As New Dictionary(Of Integer, String)(files.Count)
				Me.tagValueLookup(CInt(sortingField)) = tagValues
				Dim tagIndex As Integer = File.Tagging.VirtualTags.GetTagIndex(sortingField)
				For Each file As MediaFile In files
					tagValues(file.FileId) = file.VirtualTags(tagIndex, -1)
				Next

				' The tag's data type picks the comparer. Dates go through CompareDates, numbers
				' use logical string comparison, and everything else uses culture-aware,
				' case-insensitive text comparison.
				Select Case Fields.GetDataType(sortingField)
					Case DataType.Date
						Me.comparerJumpTable(n) = New MediaFileComparerDelegate(AddressOf Me.VirtualFieldDateComparer)
					Case DataType.Number
						Me.comparerJumpTable(n) = New MediaFileComparerDelegate(AddressOf Me.VirtualFieldNumberComparer)
					Case Else
						Me.comparerJumpTable(n) = New MediaFileComparerDelegate(AddressOf Me.VirtualFieldStringComparer)
				End Select
			Else
				Me.comparerJumpTable(n) = MediaFileComparer.GetComparerDelegate(sortingField)
			End If
		Next
		Me.comparerJumpTable(Me.sortingFields.Length) = MediaFileComparer.GetComparerDelegate(TagCode.DiscAndTrackNo)

	End Sub

	Public Overrides Function Compare(file1 As MediaFile, file2 As MediaFile) As Integer

		' Stops one short of the end, because the last slot is the disc/track comparer and has no
		' matching entry in sortingFields.
		For n As Integer = 0 To Me.comparerJumpTable.Length - 2
			Dim compareValue As Integer = Me.comparerJumpTable(n)(file1, file2, Me.sortingFields(n).Field)
			If compareValue <> 0 Then
				Return If(Me.sortingFields(n).SortOrder = SortOrder.Ascending, compareValue, -compareValue)
			End If
		Next
		' The disc/track tiebreak is always ascending, whatever the field directions. Title,
		' compared case-insensitively in the current culture, is the final tiebreak.
		Dim result As Integer = Me.comparerJumpTable(Me.comparerJumpTable.Length - 1)(file1, file2, TagCode.DiscAndTrackNo)
		If result <> 0 Then Return result
		Return String.Compare(file1(TagCode.Title), file2(TagCode.Title), StringComparison.CurrentCultureIgnoreCase)

	End Function

	Private Function VirtualFieldStringComparer(file1 As MediaFile, file2 As MediaFile, sortingField As TagCode) As Integer
		Return String.Compare(Me.tagValueLookup(CInt(sortingField))(file1.FileId), Me.tagValueLookup(CInt(sortingField))(file2.FileId), StringComparison.CurrentCultureIgnoreCase)
	End Function

	Private Function VirtualFieldNumberComparer(file1 As MediaFile, file2 As MediaFile, sortingField As TagCode) As Integer
		' StrCmpLogicalW compares runs of digits by numeric value, so "9" sorts before "10".
		Return Win32.StrCmpLogicalW(Me.tagValueLookup(CInt(sortingField))(file1.FileId), Me.tagValueLookup(CInt(sortingField))(file2.FileId))
	End Function

	Private Function VirtualFieldDateComparer(file1 As MediaFile, file2 As MediaFile, sortingField As TagCode) As Integer
		Return MediaFileComparer.CompareDates(Me.tagValueLookup(CInt(sortingField))(file1.FileId), Me.tagValueLookup(CInt(sortingField))(file2.FileId))
	End Function

End Class

Friend Class DefinedSorting

	''' <summary>
	''' Eight custom sort sets, indexed 0–7. The slots start as Nothing and must be assigned before
	''' GetCustomSortSet reads them.
	''' </summary>
	Public Shared CustomSortSet As FieldSortOrder()() = New FieldSortOrder(7)() {}

	Public Shared Function GetCustomSortSet(index As Integer, sortingOrder As SortOrder) As FieldSortOrder()

		' The ascending case returns the stored array itself, so changes made by a caller alter
		' the stored custom set.
		If sortingOrder <> SortOrder.Descending Then Return CustomSortSet(index)
		Dim reversedSetting As FieldSortOrder() = CustomSortSet(index)
		Dim reversedSortSet As FieldSortOrder() = New FieldSortOrder(reversedSetting.Length - 1) {}
		For n As Integer = 0 To reversedSetting.Length - 1
			' Flips each field's direction. For example, {Artist asc, Year desc} becomes {Artist
			' desc, Year asc}.
			reversedSortSet(n) = New FieldSortOrder(reversedSetting(n).Field, If(reversedSetting(n).SortOrder = SortOrder.Descending, SortOrder.Ascending, SortOrder.Descending))
		Next

		Return reversedSortSet

	End Function

	''' <summary>
	''' Produces the same album grouping as AlbumTrackComparer, either FilePath alone or Album plus
	''' the configured grouping fields, all in one direction.
	''' </summary>
	Public Shared Function GetAlbumSortingFields(sortingOrder As SortOrder) As List(Of FieldSortOrder)

		Dim explicitSortSet As New List(Of FieldSortOrder)()
		If Settings.AlbumGroupingOptions.GroupByFolder Then
			explicitSortSet.Add(New FieldSortOrder(TagCode.FilePath, sortingOrder))
		Else
			explicitSortSet.Add(New FieldSortOrder(TagCode.Album, sortingOrder))
			If Settings.AlbumGroupingOptions.Field1 <> TagCode.None Then explicitSortSet.Add(New FieldSortOrder(Settings.AlbumGroupingOptions.Field1, sortingOrder))
			If Settings.AlbumGroupingOptions.Field2 <> TagCode.None Then explicitSortSet.Add(New FieldSortOrder(Settings.AlbumGroupingOptions.Field2, sortingOrder))
		End If

		Return explicitSortSet

	End Function

	Public Shared Function GetSortingFields(sorting As DefinedSortOrder, Optional expandAlbumTag As Boolean = True) As List(Of FieldSortOrder)

		Dim sortFields As New List(Of FieldSortOrder)()
		Select Case sorting
			' These values carry no field layout, so they give an empty sort set.
			Case DefinedSortOrder.None, DefinedSortOrder.Rank, DefinedSortOrder.Descending
				Return sortFields
		End Select

		Dim sortingOrder As SortOrder = GetSortOrder(sorting)
		Dim albumSortSet As List(Of FieldSortOrder)
		' Without expansion, Album stays a single field. The category overload below relies on
		' this.
		If Not expandAlbumTag Then
			albumSortSet = New List(Of FieldSortOrder)()
			albumSortSet.Add(New FieldSortOrder(TagCode.Album, sortingOrder))
		Else
			albumSortSet = DefinedSorting.GetAlbumSortingFields(sortingOrder)
		End If

		' The layout is chosen from the value masked with &H7F. The direction comes separately
		' from the Descending flag through GetSortOrder.
		Select Case CInt(sorting) And &H7F
			Case CInt(DefinedSortOrder.AlbumDateDescending)
				sortFields.AddRange(albumSortSet)
			Case CInt(DefinedSortOrder.AlbumArtistAlbum)
				sortFields.Add(New FieldSortOrder(TagCode.AlbumArtist, sortingOrder))
				sortFields.AddRange(albumSortSet)
			Case CInt(DefinedSortOrder.Genre_AlbumArtist_Album)
				sortFields.AddRange(New FieldSortOrder() {New FieldSortOrder(TagCode.Genre, sortingOrder), New FieldSortOrder(TagCode.AlbumArtist, sortingOrder)})
				sortFields.AddRange(albumSortSet)
			Case CInt(DefinedSortOrder.ArtistDateAlbum)
				sortFields.AddRange(New FieldSortOrder() {New FieldSortOrder(TagCode.Artist, sortingOrder)})
				sortFields.AddRange(albumSortSet)
			Case CInt(DefinedSortOrder.AlbumDate_Year)
				sortFields.Add(New FieldSortOrder(TagCode.Year, sortingOrder))
				sortFields.AddRange(albumSortSet)
			Case CInt(DefinedSortOrder.AlbumDate)
				sortFields.AddRange(New FieldSortOrder() {New FieldSortOrder(TagCode.Year, sortingOrder), New FieldSortOrder(TagCode.AlbumArtist, sortingOrder)})
				sortFields.AddRange(albumSortSet)
			Case CInt(DefinedSortOrder.Date_AlbumArtist)
				sortFields.AddRange(New FieldSortOrder() {New FieldSortOrder(TagCode.AlbumArtist, sortingOrder), New FieldSortOrder(TagCode.Year, sortingOrder)})
				sortFields.AddRange(albumSortSet)
			' Custom1–Custom4 map to slots 0–3, Custom5 to slot 4, and Custom6–Custom8 to slots
			' 5–7. For example, Custom7 gives 5 + 1 = slot 6.
			Case CInt(DefinedSortOrder.Custom1) To CInt(DefinedSortOrder.Custom4), CInt(DefinedSortOrder.Custom5), CInt(DefinedSortOrder.Custom6) To CInt(DefinedSortOrder.Custom8)
				Dim sortSet As FieldSortOrder()
				Select Case CInt(sorting) And &H7F
					Case CInt(DefinedSortOrder.Custom1) To CInt(DefinedSortOrder.Custom4)
						sortSet = DefinedSorting.GetCustomSortSet((CInt(sorting) And &H7F) - CInt(DefinedSortOrder.Custom1), sortingOrder)
					Case CInt(DefinedSortOrder.Custom5)
						sortSet = DefinedSorting.GetCustomSortSet(4, sortingOrder)
					Case CInt(DefinedSortOrder.Custom6) To CInt(DefinedSortOrder.Custom8)
						sortSet = DefinedSorting.GetCustomSortSet(5 + (CInt(sorting) And &H7F) - CInt(DefinedSortOrder.Custom6), sortingOrder)
					Case Else
						sortSet = DefinedSorting.GetCustomSortSet(0, sortingOrder)
				End Select
				sortFields.AddRange(sortSet)
			Case CInt(DefinedSortOrder.ArtistAlbum)
				' This layout adds only Title, in the chosen direction.
				sortFields.Add(New FieldSortOrder(TagCode.Title, sortingOrder))
		End Select

		Return sortFields

	End Function

	''' <summary>
	''' Puts the category field first, unless it is None or FileUrl. Defined fields that equal the
	''' category, or sit at the same artist level, are skipped. An ascending Title is optionally
	''' appended last.
	''' </summary>
	Public Shared Function GetSortingFields(sorting As DefinedSortOrder, includeCategory As TagCode, includeTitle As Boolean) As List(Of FieldSortOrder)
		Dim categoryLevel As TagCode
		Dim sortFields As New List(Of FieldSortOrder)()
		Select Case includeCategory
			Case TagCode.None, TagCode.FileUrl
			Case Else
				sortFields.Add(New FieldSortOrder(includeCategory, GetSortOrder(sorting)))
		End Select
		' AlbumArtist and Artist count as one level. For example, category Artist with
		' AlbumArtistAlbum yields Artist and then Album, and AlbumArtist is dropped.
		categoryLevel = If(includeCategory = TagCode.AlbumArtist, TagCode.Artist, includeCategory)
		For Each sortItem As FieldSortOrder In GetSortingFields(sorting, False)
			If sortItem.Field <> includeCategory AndAlso CInt(If(sortItem.Field = TagCode.AlbumArtist, TagCode.Artist, sortItem.Field)) <> CInt(categoryLevel) Then sortFields.Add(sortItem)
		Next
		If includeTitle Then sortFields.Add(New FieldSortOrder(TagCode.Title, SortOrder.Ascending))

		Return sortFields

	End Function

	''' <summary>
	''' Returns the fields at the same indexes as the second GetSortOrder overload, so the two
	''' arrays can be used side by side.
	''' </summary>
	Public Shared Function GetFields(sortSet As IList(Of FieldSortOrder)) As TagCode()

		Dim tagCodes As TagCode() = New TagCode(sortSet.Count - 1) {}
		For n As Integer = 0 To sortSet.Count - 1
			tagCodes(n) = sortSet(n).Field
		Next

		Return tagCodes

	End Function

	Public Shared Function GetSortOrder(sortSet As IList(Of FieldSortOrder)) As SortOrder()

		Dim sortOrders As SortOrder() = New SortOrder(sortSet.Count - 1) {}
		For n As Integer = 0 To sortSet.Count - 1
			sortOrders(n) = sortSet(n).SortOrder
		Next

		Return sortOrders

	End Function

	Public Shared Function GetSortOrder(sorting As DefinedSortOrder) As SortOrder

		' Descending is a flag bit on the defined order, and any other value sorts ascending.
		Return If((sorting And DefinedSortOrder.Descending) = DefinedSortOrder.Descending, SortOrder.Descending, SortOrder.Ascending)

	End Function

	Public Shared Overloads Function [ToString](sorting As DefinedSortOrder) As String

		Return DefinedSorting.ToString(GetSortingFields(sorting))

	End Function

	Public Shared Overloads Function [ToString](customIndex As Integer) As String

		' Reverses the custom slot mapping used in GetSortingFields: 0–3 map to Custom1–Custom4, 4
		' to Custom5, and 5–7 to Custom6–Custom8.
		If customIndex < 4 Then
			Return DefinedSorting.ToString(GetSortingFields(CType(DefinedSortOrder.Custom1 + customIndex, DefinedSortOrder)))
		ElseIf customIndex = 4 Then
			Return DefinedSorting.ToString(GetSortingFields(DefinedSortOrder.Custom5))
		Else
			Return DefinedSorting.ToString(GetSortingFields(CType(DefinedSortOrder.Custom6 + customIndex - 5, DefinedSortOrder)))
		End If

	End Function

	''' <summary>
	''' Joins the display titles with "/ " and marks descending fields with the translated "Desc".
	''' When reversed is set, ascending fields are marked instead. For example, {Artist asc, Year
	''' desc} yields "&lt;Artist title&gt;/ &lt;Year title&gt; (Desc)".
	''' </summary>
	Public Shared Overloads Function [ToString](sortSet As IList(Of FieldSortOrder), Optional reversed As Boolean = False) As String

		Dim sb As New StringBuilder(256)
		For n As Integer = 0 To sortSet.Count - 1
			If n > 0 Then
				sb.Append("/ ")
			End If
			sb.Append(Fields.GetDisplayTitle(sortSet(n).Field))
			If sortSet(n).SortOrder = If(reversed, SortOrder.Ascending, SortOrder.Descending) Then
				sb.Append(" (")
				sb.Append(Localisation.GetTranslation("Sort.msg.Desc1", "Desc"))
				sb.Append(")")
			End If
		Next

		Return sb.ToString()

	End Function

End Class

''' <summary>
''' A mutable reference type, so an instance returned from a stored custom set is shared with that
''' set.
''' </summary>
Friend Class FieldSortOrder

	Public [Field] As TagCode
	Public SortOrder As SortOrder

	Public Sub New(tagField As TagCode, order As SortOrder)

		Me.Field = tagField
		Me.SortOrder = order

	End Sub

End Class
End Namespace
