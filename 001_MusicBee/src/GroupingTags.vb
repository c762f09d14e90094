' Fills tag-choice combo boxes and converts between rating percentages and combo indexes.
' FillTagOptions first adds an entry from GetTagInfo for code 0, optionally relabelled. It then
' adds the tags from TagCache.GetTagList that pass the include and ignore filters, and sets aoie
' to the entry matching the given code. SetRatingFromPercent and GetPercentFromRating map percent
' bands to indexes 1 to 7 and back.
Imports MusicBee.Media

Friend NotInheritable Class GroupingTags

    ''' <summary>
    ''' Fourteen codes in this order; CreateTagItems turns an array like this one into tag entries.
    ''' </summary>
    Public Shared ReadOnly GroupableTagCodes() As TagCode = New TagCode() {
    TagCode.Album, TagCode.AlbumAndYear,
    TagCode.Artist, TagCode.AlbumArtist,
    TagCode.Composer, TagCode.Conductor,
    TagCode.Decade, TagCode.FolderName,
    TagCode.Genre, TagCode.GenreCategory,
    TagCode.Mood, TagCode.Occasion,
    TagCode.Rating, TagCode.YearOnly
    }

    Public Shared Sub FillTagOptions(list As ComboBoxControl, value As TagCode, addCol As Boolean, include As TagCode(),
      ignore As TagCode(), firstItemName As String)
        list.slq()
        list.sls()
        Dim lastColumnHeader As ColumnDefinition = TagCache.GetTagInfo(CType(0, TagCode))
        If firstItemName IsNot Nothing Then
            ' The label is set on the object Clone returns rather than on the entry that
            ' GetTagInfo gave back.
            lastColumnHeader = lastColumnHeader.Clone()
            lastColumnHeader.Label = firstItemName
        End If
        list.slt(lastColumnHeader)
        ' Stays 0, the first entry, when no listed tag has the code in value.
        Dim defaultIndex As Integer = 0
        For Each tagInfo As ColumnDefinition In TagCache.GetTagList(CType(8, TagFlags), True)
            ' An include of Nothing admits every tag, and an ignore of Nothing excludes none.
            If (include Is Nothing OrElse Array.IndexOf(include, tagInfo.Code) <> -1) AndAlso (ignore Is Nothing OrElse Array.IndexOf(ignore, tagInfo.Code) = -1) Then
                If tagInfo.Code = value Then
                    ' sld() is read before slt adds the matching tag.
                    defaultIndex = list.sld()
                End If
                ' Artwork is never listed; DiscAndTrackNo and TrackNo are listed only when addCol
                ' is True.
                Select Case tagInfo.Code
                    Case TagCode.Artwork
                        Continue For

                    Case TagCode.DiscAndTrackNo, TagCode.TrackNo
                        If Not addCol Then
                            Continue For
                        End If
                End Select
                list.slt(tagInfo)
            End If
        Next
        list.aoie = defaultIndex
        list.slr()
    End Sub
    Public Shared Sub FillTagOptions(list As ComboBoxControl, ts As List(Of TagCode), selected As Integer)
        ' An index at or past the end of ts selects TagCode.None. All tags are offered, track
        ' codes included, under the default first label.
        FillTagOptions(list, If(selected >= ts.Count, TagCode.None, ts.Item(selected)), True, Nothing, Nothing, Nothing)
    End Sub

    Public Shared Sub SetRatingFromPercent(list As ComboBoxControl, value As Integer)
        ' Bands are upper-inclusive. 0 gives 0, and 1 to 30 gives 7; each further 10 points lowers
        ' the index by one, down to 1 for 81 to 90, and anything above 90 gives 0. Negative values
        ' fall into the first Is <= 30 case, so -5 gives 7, and 55 gives 4.
        Select Case value
            Case 0
                list.aoie = 0

            Case Is <= 30
                list.aoie = 7
            Case Is <= 40
                list.aoie = 6
            Case Is <= 50
                list.aoie = 5
            Case Is <= 60
                list.aoie = 4
            Case Is <= 70
                list.aoie = 3
            Case Is <= 80
                list.aoie = 2
            Case Is <= 90
                list.aoie = 1

            Case Else
                list.aoie = 0
        End Select
    End Sub

    Public Shared Function GetPercentFromRating(combo As ComboBoxControl) As Integer
        ' Inverse of SetRatingFromPercent that returns the top of each band, so a 55 set as index
        ' 4 comes back as 60. Any index outside 1 to 7 gives 0.
        Select Case combo.aoie
            Case 1
                Return 90

            Case 2
                Return 80

            Case 3
                Return 70

            Case 4
                Return 60

            Case 5
                Return 50

            Case 6
                Return 40

            Case 7
                Return 30

            Case Else
                Return 0
        End Select
    End Function

    Public Shared Function CreateTagItems(codes() As TagCode) As ColumnDefinition()
        ' The upper bound codes.Length - 1 gives a zero-length array for empty input, and the
        ' results keep the order of codes.
        Dim array(codes.Length - 1) As ColumnDefinition

        For i As Integer = 0 To codes.Length - 1
            array(i) = TagCache.GetTagInfo(codes(i))
        Next

        Return array

    End Function
End Class
