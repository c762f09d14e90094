' Turns a SortMode into an ordered list of SortColumn entries (tag plus direction) and formats
' such lists as text. BuildSortCriteria takes the low seven bits of the mode to pick a column
' layout and GetDirection to set the direction. Custom layouts come from SortTable through
' GetSortLevels, and album columns come from GetDefaultSort when grouping is on.
' BuildSortCriteriaWithTag puts a chosen tag in front of a mode's columns. GetTagCodes and
' GetOrders split a list into parallel arrays.
Imports MusicBee.Media
Imports System.Text

Friend NotInheritable Class SortCriteria
	''' <summary>
	''' Eight slots, empty until filled, reached by GetSortLevels through indexes 0 to 7.
	''' </summary>
	Public Shared SortTable()() As SortColumn = New SortColumn(7)() {}
	Public Shared Function GetSortLevels(ByVal index As Integer, ByVal order As SortOrder) As SortColumn()
		Dim levels() As SortColumn
		' Ascending hands back the stored array itself, so changes made by a caller reach the
		' table. Descending builds a new array with every direction flipped, e.g. {Year Asc, Title
		' Desc} becomes {Year Desc, Title Asc}.
		If order <> SortOrder.Descending Then
			levels = SortTable(index)
		Else
			Dim source As SortColumn() = SortTable(index)
			Dim inverted() As SortColumn = New SortColumn(source.Length - 1) {}
			For i As Integer = 0 To source.Length - 1
				inverted(i) = New SortColumn(source(i).SortField, If(source(i).SortDirection = SortOrder.Descending, SortOrder.Ascending, SortOrder.Descending))
			Next i

			levels = inverted
		End If

		Return levels
	End Function

	''' <summary>
	''' Folder grouping gives a single FilePath column. Otherwise the result is Album, followed by
	''' the secondary and tertiary tags when they are nonzero, all in the given order.
	''' </summary>
	Public Shared Function GetDefaultSort(ByVal order As SortOrder) As List(Of SortColumn)
		Dim columns As List(Of SortColumn) = New List(Of SortColumn)()
		If AlbumGroupingSettings.GroupByFolder Then
			columns.Add(New SortColumn(TagCode.FilePath, order))
		Else
			columns.Add(New SortColumn(TagCode.Album, order))
			If AlbumGroupingSettings.SecondarySortTag <> 0 Then
				columns.Add(New SortColumn(AlbumGroupingSettings.SecondarySortTag, order))
			End If

			If AlbumGroupingSettings.TertiarySortTag <> 0 Then
				columns.Add(New SortColumn(AlbumGroupingSettings.TertiarySortTag, order))
			End If
		End If

		Return columns
	End Function

	Public Shared Function BuildSortCriteria(ByVal mode As SortMode, ByVal useGrouping As Boolean) As List(Of SortColumn)
		Dim columns As List(Of SortColumn) = New List(Of SortColumn)()
		Select Case mode
			' These modes return an empty list.
			Case SortMode.None, SortMode.Rank, SortMode.Descending
			Case Else
				Dim order As SortOrder = GetDirection(mode)
				' Without grouping, the album part is just the Album column.
				Dim albumColumns As List(Of SortColumn) = If(useGrouping, GetDefaultSort(order), New List(Of SortColumn) From {New SortColumn(TagCode.Album, order)})
				' The low seven bits choose the layout, e.g. 1 gives AlbumArtist followed by the
				' album columns.
				Select Case CInt(mode) And 127
					Case 5
						columns.AddRange(albumColumns)
						Return columns
					Case 1
						columns.Add(New SortColumn(TagCode.AlbumArtist, order))
						columns.AddRange(albumColumns)
						Return columns
					Case 2
						columns.AddRange(New SortColumn() {New SortColumn(TagCode.Genre, order), New SortColumn(TagCode.AlbumArtist, order)})
						columns.AddRange(albumColumns)
						Return columns
					Case 11
						columns.AddRange(New SortColumn() {New SortColumn(TagCode.Artist, order)})
						columns.AddRange(albumColumns)
						Return columns
					Case 4
						columns.Add(New SortColumn(TagCode.Year, order))
						columns.AddRange(albumColumns)
						Return columns
					Case 20
						columns.Add(New SortColumn(TagCode.OriginalYear, order))
						columns.AddRange(albumColumns)
						Return columns
					Case 3
						columns.AddRange(New SortColumn() {New SortColumn(TagCode.Year, order), New SortColumn(TagCode.AlbumArtist, order)})
						columns.AddRange(albumColumns)
						Return columns
					Case 17
						columns.AddRange(New SortColumn() {New SortColumn(TagCode.AlbumArtist, order), New SortColumn(TagCode.Year, order)})
						columns.AddRange(albumColumns)
						Return columns
					Case 19
						columns.AddRange(New SortColumn() {New SortColumn(TagCode.AlbumDateAdded, order)})
						columns.AddRange(albumColumns)
						Return columns
					' Custom modes map onto SortTable slots: 6–9 go to slots 0–3, 12 goes to slot
					' 4, and 14–16 go to slots 5–7, e.g. 15 gives 5+15−14 = 6.
					Case 6, 7, 8, 9, 12, 14, 15, 16
						Dim levels() As SortColumn
						Select Case CInt(mode) And 127
							Case 6 To 9
								levels = GetSortLevels((CInt(mode) And 127) - 6, order)
								Exit Select
							Case 12
								levels = GetSortLevels(4, order)
								Exit Select
							Case 14 To 16
								levels = GetSortLevels(5 + (CInt(mode) And 127) - 14, order)
								Exit Select
							Case Else
								levels = GetSortLevels(0, order)
								Exit Select
						End Select
						columns.AddRange(levels)
						Return columns
					' Only Title, with no album columns. Unlisted values fall through to the empty
					' list.
					Case 13
						columns.Add(New SortColumn(TagCode.Title, order))
						Return columns
				End Select
		End Select

		Return columns
	End Function

	Public Shared Function BuildSortCriteriaWithTag(ByVal mode As SortMode, ByVal tag As TagCode, ByVal addTitle As Boolean) As List(Of SortColumn)
		Dim columns As List(Of SortColumn) = New List(Of SortColumn)()
		' None and FileUrl add no leading column.
		Select Case tag
			Case TagCode.None, TagCode.FileUrl
			Case Else
				columns.Add(New SortColumn(tag, GetDirection(mode)))
		End Select

		' A leading AlbumArtist also drops Artist columns from the mode's list, so mode 11 with
		' AlbumArtist yields AlbumArtist, Album.
		Dim altTag As TagCode = If(tag = TagCode.AlbumArtist, TagCode.Artist, tag)
		For Each column As SortColumn In BuildSortCriteria(mode, False)
			If column.SortField <> tag AndAlso CInt(column.SortField) <> CInt(altTag) Then
				columns.Add(column)
			End If
		Next

		If addTitle Then
			' Title is always ascending, whatever the mode.
			columns.Add(New SortColumn(TagCode.Title, SortOrder.Ascending))
		End If

		Return columns
	End Function

	Public Shared Function GetTagCodes(ByVal columns As IList(Of SortColumn)) As TagCode()
		' An empty list gives a zero-length array.
		Dim codes As TagCode() = New TagCode(columns.Count - 1) {}
		For i = 0 To columns.Count - 1
			codes(i) = columns(i).SortField
		Next i

		Return codes
	End Function

	Public Shared Function GetOrders(ByVal columns As IList(Of SortColumn)) As SortOrder()
		Dim orders As SortOrder() = New SortOrder(columns.Count - 1) {}
		For i = 0 To columns.Count - 1
			orders(i) = columns(i).SortDirection
		Next i

		Return orders
	End Function

	Public Shared Function GetDirection(ByVal mode As SortMode) As SortOrder
		' Descending only when every bit of SortMode.Descending is set in mode.
		Return If((mode And SortMode.Descending) <> SortMode.Descending, SortOrder.Ascending, SortOrder.Descending)
	End Function

	Public Shared Function DescribeSort(ByVal mode As SortMode) As String
		Return DescribeSortCriteria(BuildSortCriteria(mode, True), False)
	End Function

	Public Shared Function DescribeSortIndex(ByVal index As Integer) As String
		' Indexes 0–3 and 5 onward map to modes 6–9 and 14 onward, which BuildSortCriteria reads
		' from SortTable slots 0–3 and 5 onward.
		If index < 4 Then
			Return DescribeSortCriteria(BuildSortCriteria(CType(6 + index, SortMode), True), False)
		End If

		If index = 4 Then
			Return DescribeSortCriteria(BuildSortCriteria(SortMode.Custom5, True), False)
		End If

		Return DescribeSortCriteria(BuildSortCriteria(CType(14 + index - 5, SortMode), True), False)
	End Function

	Public Shared Function DescribeSortCriteria(ByVal columns As IList(Of SortColumn), ByVal inverted As Boolean) As String
		Dim sb As StringBuilder = New StringBuilder(256)
		For i As Integer = 0 To columns.Count - 1
			If i > 0 Then
				sb.Append("/ ")
			End If

			sb.Append(TagCache.GetTagName(columns(i).SortField))
			' Marks a column with a localised "(Desc)" when its direction is Descending, or
			' Ascending when inverted is True. For example, Album Asc and Year Desc give "Album/
			' Year (Desc)", using names from TagCache.
			If columns(i).SortDirection = If(inverted, SortOrder.Ascending, SortOrder.Descending) Then
				sb.Append(" (")
				sb.Append(Localiser.GetText("Sort.msg.Desc1", "Desc"))
				sb.Append(")"c)
			End If
		Next i

		Return sb.ToString()
	End Function
End Class
