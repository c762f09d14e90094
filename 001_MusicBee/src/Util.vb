''' <summary>
''' Orders media files by a list of sort columns, and turns drag-and-drop data into file and folder
''' paths, with small parsing helpers alongside. ColumnSortComparer picks one comparison per column
''' when it is built, then Compare tries them in order and returns the first nonzero result, negated
''' for non-ascending columns. DragDropHelper reads FileDrop data from an IDataObject and falls back
''' to one string that ParseFolderSpec trims. PointFromLParam splits a pointer-sized value into two
''' signed 16-bit coordinates through overlapping struct fields.
''' </summary>
Friend NotInheritable Class ColumnSortComparer
    Inherits Comparer(Of MediaFile)

    Private ReadOnly _order() As SortColumn
    Private ReadOnly _funcs() As ColumnComparison
    Public Sub New(Order() As SortColumn)
        _order = Order
        ReDim _funcs(Order.Length - 1)
        For index As Integer = 0 To Order.Length - 1
            Dim tc As MusicBee.Media.TagCode = Order(index).SortField
            'ignore the following: 
            If tc = MusicBee.Media.TagCode.DisplayArtist OrElse tc = MusicBee.Media.TagCode.DisplayComposer OrElse tc = MusicBee.Media.TagCode.GenreCategory OrElse tc = MusicBee.Media.TagCode.Composer OrElse tc = MusicBee.Media.TagCode.Title Then
                ' These five tag codes get the comparison fetched for None, yet Compare still
                ' passes them their own SortField.
                _funcs(index) = TrackComparer.GetRawValue(MusicBee.Media.TagCode.None)
            Else
                _funcs(index) = TrackComparer.GetRawValue(tc)
            End If
        Next
    End Sub

    Public Overrides Function Compare(x As MediaFile, y As MediaFile) As Integer

        For index As Integer = 0 To _funcs.Length - 1
            ' Later columns are only consulted when every earlier column ties.
            Dim twx As Integer = _funcs(index).Invoke(x, y, _order(index).SortField)
            If twx <> 0 Then
                'inverse the order if the tag is to be sorted in descending order:
                Return If(_order(index).SortDirection <> SortOrder.Ascending, twx * -1, twx)
            End If
        Next

        ' Zero when every column ties, including when the order array is empty.
        Return 0
    End Function

End Class

Friend NotInheritable Class DragDropHelper

    Public Shared Function ReadDroppedPaths(ByVal data As IDataObject) As List(Of FilePath2)
        If data.GetDataPresent(DataFormats.FileDrop) Then
            Return DragDropUtil.ToFileInfos(CType(data.GetData(DataFormats.FileDrop), String()))
        Else
            Return New List(Of FilePath2)({ParseFolderSpec(CStr(data.GetData(GetType(String))))})
        End If
    End Function

    Public Shared Function ParseFolderSpec(ByVal filePath As String) As FilePath2
        If filePath.EndsWith("#") Then
            ' For "C:\Music#abc#" the search starts before the final "#" and finds the one at
            ' index 8, giving "C:\Music"; a string with only the trailing "#" has no earlier one
            ' and is kept whole.
            Dim actualLen As Integer = filePath.LastIndexOf("#"c, filePath.Length - 2)
            If actualLen <> -1 Then
                Return New FilePath2(filePath.Substring(0, actualLen))
            End If
        End If
        Return New FilePath2(filePath)
    End Function

    Public Shared Function ReadSingleDroppedFile(ByVal data As IDataObject) As FolderPath
        If Not data.GetDataPresent(DataFormats.FileDrop) Then Return FolderPath.Empty
        Dim potentialDirs() As String = CType(data.GetData(DataFormats.FileDrop), String())
        ' Yields a folder only for exactly one dropped entry that is neither a URL nor a
        ' recognised file path and exists as a folder.
        If potentialDirs.Length <> 1 OrElse TagReader.IsUrl(CType(potentialDirs(0), FilePath2)) OrElse TagReader.IsFilePath(CType(potentialDirs(0), FilePath2)) OrElse Not DeviceRegistry.PathExists(CType(potentialDirs(0), FolderPath)) Then Return FolderPath.Empty
        Return New FolderPath(potentialDirs(0))
    End Function

    Public Shared Function ReadDroppedFolders(ByVal data As IDataObject) As FilePath2()
        If Not data.GetDataPresent(DataFormats.FileDrop) Then Return Nothing
        Dim allThem() As String = CType(data.GetData(DataFormats.FileDrop), String())
        Dim legitFiles As New List(Of FilePath2)(allThem.Length)
        Dim bFile As FilePath2
        For Each allFile As String In allThem
            bFile = CType(allFile, FilePath2)
            ' Playlist files are dropped even though they pass the file-path test.
            If TagReader.IsFilePath(bFile) AndAlso Not TagReader.IsPlaylistFile(bFile) Then legitFiles.Add(bFile)
        Next

        ' Callers get Nothing, not an empty array, when nothing qualifies.
        Return If(legitFiles.Count = 0, Nothing, legitFiles.ToArray)
    End Function

    Public Shared Function TryParseLocalDouble(ByVal value As String, ByRef result As Double) As Boolean
        ' Swapping "." for the local decimal symbol lets "2.5" parse under a culture that uses a
        ' comma.
        Return If(AppEnvironment.DecimalSymbol = "."c, Double.TryParse(value, result), Double.TryParse(value.Replace("."c, AppEnvironment.DecimalSymbol), result))
    End Function

    Public Shared Function PointFromLParam(ptr As IntPtr) As Point
        Return (New PointWords(ptr)).ToPoint
    End Function

    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Explicit)> Private Structure PointWords
        <Runtime.InteropServices.FieldOffset(0)> Public Combined As Integer
        <Runtime.InteropServices.FieldOffset(0)> Public X As Short
        <Runtime.InteropServices.FieldOffset(2)> Public Y As Short
        Public Sub New(ptr As IntPtr)
            ' Shifting left then right by 32 keeps the low 32 bits, sign-extended, so CInt cannot
            ' overflow; on little-endian hosts 0x0014000A gives X=10 and Y=20.
            Combined = CInt((ptr.ToInt64 << 32) >> 32)
        End Sub
        Public Function ToPoint() As Point
            Return New Point(X, Y)
        End Function
    End Structure

End Class
