' Supplies the sorting and per-row bookkeeping types for the media list grid.
' ListViewMediaFileComparer orders files field by field through a table of comparison delegates,
' and its virtual-tag comparers read precomputed key strings by file id. IndexedMediaFileComparer
' wraps it. When the inner comparer's SetSortParameters returns false, it switches to a rank sort
' that orders by each file's original source position. AlbumFiles totals duration, size, rating
' and tag agreement for a group of files, and RowInformation packs per-row drawing flags into one
' bit set. SetSortParameters must be called before Compare, because it sets the rank mode and
' order that Compare reads.
Imports System.Drawing.Imaging
Imports MusicBee.Media
Partial Class MediaListView
    Inherits Controls.ListView
    Implements IMediaFileGrid

    Protected Partial Class MediaListViewGrid
        Inherits VirtualListViewGrid

        Protected NotInheritable Partial Class ListViewMediaFileComparer
            Inherits Comparer(Of MediaFile)

            ''' <summary>
            ''' Walks comparerJumpTable alongside sortingFields, and the first non-zero result
            ''' decides the order. It is negated whenever the order is not Ascending. For example,
            ''' with Artist ascending then Album descending, equal artists fall through to the album
            ''' comparison, and a result of 1 becomes -1. Returns 0 when every field ties or the
            ''' table is empty.
            ''' </summary>
            Public Overrides Function Compare(item1 As MediaFile, item2 As MediaFile) As Integer
                For i = 0 To comparerJumpTable.Length - 1
                    Dim result As Integer = comparerJumpTable(i)(item1, item2, sortingFields(i).Field)
                    If (result <> 0) Then
                        Return (If(sortingFields(i).SortOrder <> SortOrder.Ascending, -result, result))
                    End If
                Next
                Return 0
            End Function

            ''' <summary>
            ''' Compares the precomputed virtual tag strings for both files, looked up by FileId,
            ''' using the current culture and ignoring case.
            ''' </summary>
            Private Function VirtualFieldStringComparer(ByVal file1 As MediaFile, ByVal file2 As MediaFile, ByVal sortingField As TagCode) As Integer
                Return String.Compare(Me.virtualTagKeys(sortingField)(file1.FileId), Me.virtualTagKeys(sortingField)(file2.FileId), StringComparison.CurrentCultureIgnoreCase)
            End Function

            ''' <summary>
            ''' StrCmpLogicalW compares runs of digits by numeric value, so a key of "2" sorts
            ''' before "10", unlike a plain string comparison.
            ''' </summary>
            Private Function VirtualFieldNumberComparer(ByVal file1 As MediaFile, ByVal file2 As MediaFile, ByVal sortingField As TagCode) As Integer
                Return Win32.StrCmpLogicalW(Me.virtualTagKeys(sortingField)(file1.FileId), Me.virtualTagKeys(sortingField)(file2.FileId))
            End Function

            ''' <summary>
            ''' Date ordering of the precomputed keys is left entirely to
            ''' MediaFileComparer.CompareDates.
            ''' </summary>
            Private Function VirtualFieldDateComparer(ByVal file1 As MediaFile, ByVal file2 As MediaFile, ByVal sortingField As TagCode) As Integer
                Return MediaFileComparer.CompareDates(Me.virtualTagKeys(sortingField)(file1.FileId), Me.virtualTagKeys(sortingField)(file2.FileId))
            End Function

        End Class

        ''' <summary>
        ''' Pairs a file with its position in the source list, so rank sorting can restore that
        ''' position after other reordering.
        ''' </summary>
        Protected Structure IndexedMediaFile

            Public SourceIndex As Integer
            Public File As MediaFile
            Public Sub New(index As Integer, mediaFile As MediaFile)
                Me.SourceIndex = index
                Me.File = mediaFile
            End Sub

            Public ReadOnly Property IsFileDisplayed As Boolean
                Get
                    ' A row counts as displayed only when it holds a file and its index is not the
                    ' -1 marker.
                    Return (Me.File IsNot Nothing AndAlso Me.SourceIndex <> -1)
                End Get
            End Property

        End Structure

        Protected NotInheritable Class IndexedMediaFileComparer
            Inherits Comparer(Of IndexedMediaFile)

            Private ReadOnly fileComparer As ListViewMediaFileComparer = New ListViewMediaFileComparer
            Private yearSortingField As TagCode
            Private isRankSort As Boolean
            Private rankSortOrder As SortOrder

            ''' <summary>
            ''' Returns True only for an ascending rank sort. Any other configuration returns False.
            ''' </summary>
            Public Function SetSortParameters(ByVal files As MediaFile(), ByVal groupBy As ListGrouping,
                                              ByVal groupingField As TagCode, ByVal sortOverride As DefinedSortOrder,
                                              ByVal sortingFields As List(Of FieldSortOrder)) As Boolean

                ' A False result from the inner comparer means the fields cannot be compared
                ' directly, so the source index becomes the sort key.
                Me.isRankSort = Not Me.fileComparer.SetSortParameters(files, groupBy, groupingField, sortOverride, sortingFields, False)
                Me.yearSortingField = Me.fileComparer.YearSortField

                If Me.isRankSort Then
                    ' With no sorting fields, rank order defaults to ascending. Otherwise the
                    ' first field's order decides.
                    Me.rankSortOrder = If(sortingFields.Count = 0, SortOrder.Ascending, sortingFields(0).SortOrder)
                End If

                Return (Me.isRankSort AndAlso Me.rankSortOrder = SortOrder.Ascending)
            End Function

            Public ReadOnly Property YearSortField As TagCode
                Get
                    Return Me.yearSortingField
                End Get
            End Property

            ''' <summary>
            ''' In field mode only the files are compared and SourceIndex is ignored. In rank mode
            ''' only SourceIndex is used.
            ''' </summary>
            Public Overrides Function Compare(ByVal item1 As IndexedMediaFile, ByVal item2 As IndexedMediaFile) As Integer
                If Not Me.isRankSort Then
                    Return Me.fileComparer.Compare(item1.File, item2.File)
                Else
                    If Me.rankSortOrder = SortOrder.Ascending Then
                        ' The difference of indices gives the sign directly. For example, indices
                        ' 3 and 7 give -4, so index 3 sorts first. The descending branch swaps the
                        ' operands and returns 4.
                        Return item1.SourceIndex - item2.SourceIndex
                    Else
                        Return item2.SourceIndex - item1.SourceIndex
                    End If
                End If
            End Function

        End Class

        ''' <summary>
        ''' Holds a group id together with the count of files hidden in that group, as a read-only
        ''' pair.
        ''' </summary>
        Protected Structure CompressedAlbumInformation
            Public ReadOnly GroupId As Integer
            Public ReadOnly HiddenFileCount As Integer

            Public Sub New(newGroupId As Integer, newHiddenFileCount As Integer)
                Me.GroupId = newGroupId
                Me.HiddenFileCount = newHiddenFileCount
            End Sub
        End Structure

        ''' <summary>
        ''' Groups the files that make up one album row, along with whether that album is currently
        ''' expanded.
        ''' </summary>
        Protected Structure AlbumFiles
            Public Files As List(Of MediaFile)
            Public Expanded As Boolean
            Public Sub New(fileList As List(Of MediaFile))
                Me.Files = fileList
            End Sub
            Public Sub New(fileList As List(Of MediaFile), isExpanded As Boolean)
                Me.Files = fileList
                Me.Expanded = isExpanded
            End Sub
            ''' <summary>
            ''' A group needs more than one file to count as an album, so single-file groups are
            ''' treated as plain rows.
            ''' </summary>
            Public ReadOnly Property IsAlbum As Boolean
                Get
                    Return (Me.Files IsNot Nothing AndAlso Me.Files.Count > 1)
                End Get
            End Property
            Public ReadOnly Property IsAlbumNotExpanded As Boolean
                Get
                    Return Me.Files IsNot Nothing AndAlso Me.Files.Count > 1 AndAlso Not Me.Expanded
                End Get
            End Property
            ''' <summary>
            ''' Sums each file's adjusted duration in milliseconds. A group with no file list yields
            ''' zero.
            ''' </summary>
            Public ReadOnly Property Duration As Duration
                Get
                    If Me.Files Is Nothing Then
                        Return 0
                    End If
                    Dim totalDuration As Duration = Duration.Zero
                    For Each file In Me.Files
                        totalDuration.MilliSeconds += file.DurationAdjusted.MilliSeconds
                    Next
                    Return totalDuration
                End Get
            End Property
            ''' <summary>
            ''' Adds up the adjusted file sizes in a Long. A group with no file list yields 0.
            ''' </summary>
            Public ReadOnly Property FileSizeInBytes As Long
                Get
                    If Me.Files Is Nothing Then
                        Return 0
                    End If
                    Dim totalSize As Long = 0
                    For Each file In Me.Files
                        totalSize += file.FileSizeAdjusted
                    Next
                    Return totalSize
                End Get
            End Property

            ''' <summary>
            ''' Returns -1 when there is no file list. A single file reports its own rating, and
            ''' larger groups use the library's album rating keyed by the first file's
            ''' AlbumUniqueId.
            ''' </summary>
            Public ReadOnly Property Rating As Integer
                Get
                    If Me.Files Is Nothing Then
                        Return -1
                    End If
                    If Me.Files.Count = 1 Then
                        Return Me.Files(0).Rating
                    Else
                        Return Library.Stats.AlbumRating(Me.Files(0).AlbumUniqueId)
                    End If
                End Get
            End Property
            ''' <summary>
            ''' Checks that every file has the same value for key as the first file, comparing
            ''' ordinally and ignoring case, so "Rock" and "ROCK" match. Returns False with no file
            ''' list and True for a single file.
            ''' </summary>
            Public Function IsSame(key As TagCode) As Boolean
                If Me.Files Is Nothing Then
                    Return False
                End If
                Dim firstValue As String = Me.Files(0)(key)
                For i As Integer = 1 To Me.Files.Count - 1
                    If [String].Compare(Me.Files(i)(key), firstValue, StringComparison.OrdinalIgnoreCase) <> 0 Then
                        Return False
                    End If
                Next
                Return True
            End Function

        End Structure

        ''' <summary>
        ''' Describes one grid row: its kind, the group it belongs to, and its drawing flags stored
        ''' as bits.
        ''' </summary>
        Protected Structure RowInformation
            Public ReadOnly RowType As RowType
            Public ReadOnly GroupId As Integer
            Private flags As RowInformation.FlagBits

            Public Sub New(newRowType As RowType, newGroupId As Integer)
                Me.RowType = newRowType
                Me.GroupId = newGroupId
                ' A row gets a picture by default whenever it belongs to a group, meaning its
                ' group id is not -1.
                Me.DrawPicture = (newGroupId <> -1)
            End Sub

            Public Property AlternateRow As Boolean
                Get
                    Return (Me.flags And RowInformation.FlagBits.AlternateRow) <> 0
                End Get
                Set(value As Boolean)
                    If value Then
                        Me.flags = (Me.flags Or RowInformation.FlagBits.AlternateRow)
                    Else
                        Me.flags = (Me.flags And Not RowInformation.FlagBits.AlternateRow)
                    End If
                End Set
            End Property

            Public Property DrawPicture As Boolean
                Get
                    Return (Me.flags And RowInformation.FlagBits.DrawPicture) <> 0
                End Get
                Set(value As Boolean)
                    If value Then
                        Me.flags = (Me.flags Or RowInformation.FlagBits.DrawPicture)
                    Else
                        Me.flags = (Me.flags And Not RowInformation.FlagBits.DrawPicture)
                    End If
                End Set
            End Property

            Public Property ExcludePicture As Boolean
                Get
                    Return (Me.flags And RowInformation.FlagBits.ExcludePicture) <> 0
                End Get
                Set(value As Boolean)
                    If value Then
                        ' Excluding the picture also clears DrawPicture. Setting ExcludePicture
                        ' back to False does not restore DrawPicture, so a caller must set it
                        ' again.
                        Me.flags = ((Me.flags Or RowInformation.FlagBits.ExcludePicture) And Not RowInformation.FlagBits.DrawPicture)
                    Else
                        Me.flags = (Me.flags And Not RowInformation.FlagBits.ExcludePicture)
                    End If
                End Set
            End Property

            Public Property RedrawPreviousPicture As Boolean
                Get
                    Return (Me.flags And RowInformation.FlagBits.RedrawPicture) <> 0
                End Get
                Set(value As Boolean)
                    If value Then
                        Me.flags = (Me.flags Or RowInformation.FlagBits.RedrawPicture)
                    Else
                        Me.flags = (Me.flags And Not RowInformation.FlagBits.RedrawPicture)
                    End If
                End Set
            End Property

            Public ReadOnly Property IsHeader As Boolean
                Get
                    Return (Me.RowType = RowType.Header1 OrElse Me.RowType = RowType.Header2 OrElse Me.RowType = RowType.SubHeader)
                End Get
            End Property

            ''' <summary>
            ''' The group id doubles as the index of the group's top row.
            ''' </summary>
            Public ReadOnly Property GroupTopRowIndex As Integer
                Get
                    Return Me.GroupId
                End Get
            End Property

            ''' <summary>
            ''' Returns the group's top row only while DrawPicture is set. Otherwise it returns -1,
            ''' meaning no picture row.
            ''' </summary>
            Public ReadOnly Property PictureTopRowIndex As Integer
                Get
                    If Me.DrawPicture Then
                        Return Me.GroupId
                    Else
                        Return -1
                    End If
                End Get
            End Property

            ''' <summary>
            ''' Each flag occupies its own bit, so the four values combine freely within one UShort.
            ''' </summary>
            <Flags> _
            Private Enum FlagBits As UShort
                AlternateRow = 1
                DrawPicture = 2
                ExcludePicture = 4
                RedrawPicture = 8
            End Enum

        End Structure

    End Class

End Class
