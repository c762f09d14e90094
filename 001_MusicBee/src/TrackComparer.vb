' Orders media files by one chosen tag column and holds the shared sort-key state behind that
' ordering, plus a shuffle that can keep grouped album tracks together. When built, a
' TrackComparer picks one comparison delegate for its tag, and Compare calls it and flips the sign
' for descending order. The helpers turn tag values into dates, numbers, quality ranks or sort
' keys. String helpers first check case-insensitive lookups from display value to sort value, and
' otherwise strip configured leading words and characters through a shared key cache. SortLock
' guards the lookups and key cache, article moving uses its own cache lock, and ClearSortCaches
' empties both derived caches.
Imports MusicBee.Media
Imports System.Text

''' <summary>
''' Each instance's behaviour is fixed when it is built; the public shared members work without an
''' instance.
''' </summary>
Friend NotInheritable Class TrackComparer
    Inherits Comparer(Of MediaFile)

    ''' <summary>
    ''' The delegate receives this tag on every call, so one helper can serve several tags and
    ''' branch on which one it got.
    ''' </summary>
    Private ReadOnly cv_TagCode As TagCode
    Private ReadOnly co_SortOrder As SortOrder
    ''' <summary>
    ''' GetCompareFunction resolves this once in the constructor, so Compare does no tag dispatch
    ''' per pair.
    ''' </summary>
    Private ReadOnly fg_CompareFunction As ColumnComparison
    ''' <summary>
    ''' StripSortWords and CompareIgnoringArticles remove these prefixes from the start of values,
    ''' matching case-insensitively and checking in array order. While the array is empty, no words
    ''' are stripped.
    ''' </summary>
    Public Shared SortIgnoreWords As String() = New String() {}
    ''' <summary>
    ''' These characters are dropped from the start of a value before any word matching; Nothing
    ''' turns this step off.
    ''' </summary>
    Public Shared SortIgnoreChars As String = Nothing
    ''' <summary>
    ''' Indexed by tag code from 0 to 218. A True entry makes CompareSortValues compare that tag
    ''' through GetSortKey and makes UsesSortLookup report True.
    ''' </summary>
    Public Shared IgnoreWordsForTag(218) As Boolean
    ''' <summary>
    ''' MoveArticlesToEnd moves these prefixes behind each semicolon-separated item. The trailing
    ''' space is part of the match, so "The " matches "The Who" but not "Theatre".
    ''' </summary>
    Public Shared ArticlesToMove As String() = New String() {"The "}
    ''' <summary>
    ''' One generator shared by every Shuffle call; it supplies the random keys.
    ''' </summary>
    Private Shared ReadOnly Randomizer As New Random()
    ''' <summary>
    ''' Maps an input string to its MoveArticlesToEnd result. It is guarded by locking on itself,
    ''' not by SortLock. Its comparer is ordinal, so inputs that differ only in case are cached
    ''' separately.
    ''' </summary>
    Private Shared ReadOnly ArticleMovedCache As New Dictionary(Of String, String)(1597, StringComparer.Ordinal)
    ''' <summary>
    ''' This buffer and ItemBuilder are reused between calls and are only touched while the
    ''' ArticleMovedCache lock is held, so two calls never write into them at once.
    ''' </summary>
    Private Shared ReadOnly ArticleBuilder As New StringBuilder(512)
    Private Shared ReadOnly ItemBuilder As New StringBuilder(256)
    ''' <summary>
    ''' Guards ArtistSortLookup, AlbumSortLookup, SortKeyCache and the replacement of
    ''' TagSortMappings entries.
    ''' </summary>
    Private Shared ReadOnly SortLock As New Object()
    ''' <summary>
    ''' Maps an artist name, or "composer:" plus a composer name, to its sort value, ignoring case.
    ''' UpdateSortLookups and SetArtistSortEntries fill it.
    ''' </summary>
    Private Shared ReadOnly ArtistSortLookup As New Dictionary(Of String, String)(353, StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Maps an album name to its sort value, ignoring case; UpdateSortLookups and
    ''' SetAlbumSortEntries fill it.
    ''' </summary>
    Private Shared ReadOnly AlbumSortLookup As New Dictionary(Of String, String)(239, StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Maps an original value to its StripSortWords result, shared by the artist, composer, album
    ''' and plain key getters. The key ignores case, so "the beatles" and "The Beatles" share the
    ''' one cached key that was computed first.
    ''' </summary>
    Private Shared ReadOnly SortKeyCache As New Dictionary(Of String, String)(5646, StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Holds one optional mapping per tag code from 0 to 255, where Nothing means the tag has none.
    ''' SetTagSortMappings builds each dictionary whole and stores it with a single assignment.
    ''' </summary>
    Private Shared ReadOnly TagSortMappings(255) As Dictionary(Of String, String)

    ''' <summary>
    ''' Defaults to ascending order.
    ''' </summary>
    Public Sub New(tag As TagCode)
        MyClass.New(tag, SortOrder.Ascending)
    End Sub

    Public Sub New(tag As TagCode, order As SortOrder)
        cv_TagCode = tag
        co_SortOrder = order
        fg_CompareFunction = GetCompareFunction(tag)
    End Sub

    ''' <summary>
    ''' MediaFile.ResetPoolFor runs for the tag before any branch is chosen. Tags in the first set
    ''' of ranges are compared from raw tag values, and tags in the second set from
    ''' Sortable-formatted values; in both, the data type TagCache reports picks a date, number or
    ''' text helper. Named tags get dedicated helpers, and any other tag falls back to
    ''' CompareTagValue. Case clauses are tried in order, so a named tag whose code lies inside one
    ''' of the ranges takes the range branch.
    ''' </summary>
    Public Shared Function GetCompareFunction(tag As TagCode) As ColumnComparison
        MediaFile.ResetPoolFor(tag)
        Dim compareFunction As ColumnComparison
        Select Case tag
            ' These codes are compared from unformatted tag values, with the helper chosen by data
            ' type.
            Case 46 To 50, 96 To 99, 128 To 134, 213 To 216
                Select Case TagCache.GetDataType(tag)
                    Case DataType.Date
                        compareFunction = New ColumnComparison(AddressOf CompareDate)
                    Case DataType.Number
                        compareFunction = New ColumnComparison(AddressOf CompareNumber)
                    Case Else
                        compareFunction = New ColumnComparison(AddressOf CompareTagValue)
                End Select
            ' These codes are compared from Sortable-formatted strings, again with the helper
            ' chosen by data type.
            Case 109 To 113, 122 To 125, 135 To 141, 149 To 157, 185 To 191, 194 To 211
                Select Case TagCache.GetDataType(tag)
                    Case DataType.Date
                        compareFunction = New ColumnComparison(AddressOf CompareFormattedDate)
                    Case DataType.Number
                        compareFunction = New ColumnComparison(AddressOf CompareFormattedNumber)
                    Case Else
                        compareFunction = New ColumnComparison(AddressOf CompareFormattedValue)
                End Select
            Case TagCode.Artist
                compareFunction = New ColumnComparison(AddressOf MediaFile.CompareArtist)
            Case TagCode.AlbumArtist
                compareFunction = New ColumnComparison(AddressOf MediaFile.CompareArtistSort)
            Case TagCode.Album
                compareFunction = New ColumnComparison(AddressOf MediaFile.CompareAlbum)
            Case TagCode.Title
                compareFunction = New ColumnComparison(AddressOf MediaFile.CompareTitle)
            Case TagCode.Genre
                compareFunction = New ColumnComparison(AddressOf MediaFile.CompareGenre)
            Case TagCode.Composer
                compareFunction = New ColumnComparison(AddressOf CompareComposer)
            Case TagCode.FileUrl
                compareFunction = New ColumnComparison(AddressOf CompareFileUrl)
            Case TagCode.FilePath
                compareFunction = New ColumnComparison(AddressOf CompareFilePath)
            Case TagCode.FileName
                compareFunction = New ColumnComparison(AddressOf CompareFileName)
            ' All of these go to CompareDate. OriginalYear lands in its Case Else there and is
            ' compared as date strings.
            Case TagCode.FileLastPlayed, TagCode.FileDateAdded, TagCode.FileDateModified, TagCode.EpisodeDate, TagCode.OriginalYear
                compareFunction = New ColumnComparison(AddressOf CompareDate)
            ' Year and AlbumAndYear share one helper, which checks the tag to decide whether the
            ' album is compared first.
            Case TagCode.Year, TagCode.AlbumAndYear
                compareFunction = New ColumnComparison(AddressOf CompareAlbumAndYear)
            Case TagCode.FileDuration
                compareFunction = New ColumnComparison(AddressOf CompareDuration)
            Case TagCode.Rating
                compareFunction = New ColumnComparison(AddressOf CompareRating)
            Case TagCode.Quality
                compareFunction = New ColumnComparison(AddressOf CompareQuality)
            Case TagCode.FileSize
                compareFunction = New ColumnComparison(AddressOf CompareFileSize)
            Case TagCode.FileBitrate
                compareFunction = New ColumnComparison(AddressOf CompareBitrate)
            Case TagCode.BitDepth
                compareFunction = New ColumnComparison(AddressOf CompareBitDepth)
            Case TagCode.FilePlayCount
                compareFunction = New ColumnComparison(AddressOf ComparePlayCount)
            ' These are compared as parsed numbers from their tag text.
            Case TagCode.FileSkipCount, TagCode.RatingAlbum, TagCode.BeatsPerMin, TagCode.MovementNo, TagCode.MovementCount
                compareFunction = New ColumnComparison(AddressOf CompareNumber)
            Case TagCode.ReplayGainTrack, TagCode.ReplayGainAlbum
                compareFunction = New ColumnComparison(AddressOf CompareReplayGain)
            Case TagCode.TrackNo, TagCode.DiscNo
                compareFunction = New ColumnComparison(AddressOf CompareTrackOrDiscNo)
            Case TagCode.DiscAndTrackNo
                compareFunction = New ColumnComparison(AddressOf CompareDiscAndTrackNo)
            Case TagCode.AlbumTrackCount
                compareFunction = New ColumnComparison(AddressOf CompareAlbumTrackCount)
            Case TagCode.AlbumDuration
                compareFunction = New ColumnComparison(AddressOf CompareAlbumDuration)
            Case TagCode.AlbumDateAdded
                compareFunction = New ColumnComparison(AddressOf CompareAlbumDateAdded)
            Case TagCode.AlbumLastPlayed
                compareFunction = New ColumnComparison(AddressOf CompareAlbumLastPlayed)
            Case TagCode.ArtistTrackCount
                compareFunction = New ColumnComparison(AddressOf CompareArtistTrackCount)
            Case TagCode.FileTickedFlag
                compareFunction = New ColumnComparison(AddressOf CompareTickedOff)
            ' Any tag without a dedicated helper is compared as text through the sort-value rules.
            Case Else
                compareFunction = New ColumnComparison(AddressOf CompareTagValue)
        End Select
        Return compareFunction
    End Function

    ''' <summary>
    ''' Descending order is the ascending result with its sign flipped; the stored tag is passed
    ''' through to the delegate.
    ''' </summary>
    Public Overrides Function Compare(x As MediaFile, y As MediaFile) As Integer
        Dim result As Integer = fg_CompareFunction(x, y, cv_TagCode)
        If co_SortOrder = SortOrder.Ascending Then
            Return result
        End If
        Return -result
    End Function

    ''' <summary>
    ''' Uses raw tag values, so per-tag mappings and ignore words still apply through
    ''' CompareSortValues.
    ''' </summary>
    Private Shared Function CompareTagValue(x As MediaFile, y As MediaFile, tag As TagCode) As Integer
        Return CompareSortValues(x.GetTagValue(tag), y.GetTagValue(tag), tag)
    End Function

    ''' <summary>
    ''' VB converts True to -1 and False to 0. A ticked-off x against an unticked y gives -1 - 0 =
    ''' -1, so ticked-off files sort first in ascending order.
    ''' </summary>
    Private Shared Function CompareTickedOff(x As MediaFile, y As MediaFile, tag As TagCode) As Integer
        Return CInt(x.IsTickedOff()) - CInt(y.IsTickedOff())
    End Function

    ''' <summary>
    ''' Formats both values in Sortable mode, then applies the same sort-value rules as raw text.
    ''' </summary>
    Private Shared Function CompareFormattedValue(x As MediaFile, y As MediaFile, tag As TagCode) As Integer
        Return CompareSortValues(x(tag, FormatMode.Sortable), y(tag, FormatMode.Sortable), tag)
    End Function

    ''' <summary>
    ''' Chooses, for each side separately, the string that is actually compared. When sort-as tags
    ''' are disabled or the tag has no mapping, that string is the value itself, or its GetSortKey
    ''' when IgnoreWordsForTag is set. Otherwise a mapped sort value replaces the value and is used
    ''' as stored, without stripping, and unmapped values fall back as above. Both chosen strings
    ''' are then ordered by FileServices.yem.
    ''' </summary>
    Public Shared Function CompareSortValues(x As String, y As String, tag As TagCode) As Integer
        Dim result As Integer
        Dim mappings As Dictionary(Of String, String) = TagSortMappings(tag)
        If Settings.SortMappingSettings.DisableSortAsTags OrElse mappings Is Nothing Then
            If Not IgnoreWordsForTag(tag) Then
                result = FileServices.yem(x, y)
            Else
                result = FileServices.yem(GetSortKey(x), GetSortKey(y))
            End If
        Else
            Dim sortX As String = Nothing
            ' A hit here makes the mapped sort value the compared string, even if the other side
            ' is unmapped.
            If Not mappings.TryGetValue(x, sortX) Then
                If Not IgnoreWordsForTag(tag) Then
                    sortX = x
                Else
                    sortX = GetSortKey(x)
                End If
            End If
            Dim sortY As String = Nothing
            If Not mappings.TryGetValue(y, sortY) Then
                If Not IgnoreWordsForTag(tag) Then
                    sortY = y
                Else
                    sortY = GetSortKey(y)
                End If
            End If
            result = FileServices.yem(sortX, sortY)
        End If
        Return result
    End Function

    Private Shared Function CompareFormattedDate(x As MediaFile, y As MediaFile, tag As TagCode) As Integer
        Return CompareDateStrings(x(tag, FormatMode.Sortable), y(tag, FormatMode.Sortable))
    End Function

    Private Shared Function CompareFormattedNumber(x As MediaFile, y As MediaFile, tag As TagCode) As Integer
        Return CompareNumberStrings(x(tag, FormatMode.Sortable), y(tag, FormatMode.Sortable))
    End Function

    ''' <summary>
    ''' Reads the raw Composer tag, turns it into a composer sort key, and compares in the current
    ''' culture ignoring case rather than through FileServices.yem.
    ''' </summary>
    Private Shared Function CompareComposer(x As MediaFile, y As MediaFile, tag As TagCode) As Integer
        Return String.Compare(GetComposerSortKey(x.GetRawTag(TagCode.Composer)), GetComposerSortKey(y.GetRawTag(TagCode.Composer)), StringComparison.CurrentCultureIgnoreCase)
    End Function

    ''' <summary>
    ''' Strips leading SortIgnoreChars and SortIgnoreWords from both strings, repeating until
    ''' neither changes. The remainders are compared with FileServices.yem when smartCompare is set,
    ''' or in the current culture ignoring case otherwise. If the remainders tie and only one side
    ''' lost a prefix, that side sorts after: with "The " as an ignore word, "The Who" against "Who"
    ''' gives 1.
    ''' </summary>
    Public Shared Function CompareIgnoringArticles(x As String, y As String, smartCompare As Boolean) As Integer
        Dim xStripped As Boolean = False
        Dim yStripped As Boolean = False
        Do
            If SortIgnoreChars IsNot Nothing Then
                While x.Length > 0 AndAlso SortIgnoreChars.IndexOf(x(0)) <> -1
                    xStripped = True
                    x = x.Substring(1)
                End While
                While y.Length > 0 AndAlso SortIgnoreChars.IndexOf(y(0)) <> -1
                    yStripped = True
                    y = y.Substring(1)
                End While
            End If
            ' Only one word is removed per pass, trying x before y. Continue Do restarts with the
            ' character step, so stacked prefixes such as a quote and then "The " are all removed.
            For index As Integer = 0 To SortIgnoreWords.Length - 1
                If x.StartsWith(SortIgnoreWords(index), StringComparison.OrdinalIgnoreCase) Then
                    xStripped = True
                    x = x.Substring(SortIgnoreWords(index).Length)
                    Continue Do
                End If
                If y.StartsWith(SortIgnoreWords(index), StringComparison.OrdinalIgnoreCase) Then
                    yStripped = True
                    y = y.Substring(SortIgnoreWords(index).Length)
                    Continue Do
                End If
            Next
            Exit Do
        Loop
        Dim comparison As Integer
        If smartCompare Then
            comparison = FileServices.yem(x, y)
        Else
            comparison = String.Compare(x, y, StringComparison.CurrentCultureIgnoreCase)
        End If
        Dim result As Integer
        ' Xor is True only when exactly one side was stripped, which is the only tie that gets
        ' broken here.
        If comparison <> 0 OrElse Not (xStripped Xor yStripped) Then
            result = comparison
        Else
            result = If(xStripped, 1, -1)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Orders by path. Two distinct entries with the same path are then ordered by track number,
    ''' while the same object compares equal at once.
    ''' </summary>
    Private Shared Function CompareFileUrl(x As MediaFile, y As MediaFile, tag As TagCode) As Integer
        Dim result As Integer
        Dim comparison As Integer = FileServices.yem(CStr(x.Path), CStr(y.Path))
        If comparison <> 0 OrElse x Is y Then
            result = comparison
        Else
            result = CompareTrackOrDiscNo(x, y, TagCode.TrackNo)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Compares only the text before the last backslash of x.Path.fyf(), or the whole string when
    ''' it has none. For a value of the form "C:\Music\a.mp3", the compared part is "C:\Music".
    ''' </summary>
    Private Shared Function CompareFilePath(x As MediaFile, y As MediaFile, tag As TagCode) As Integer
        Dim xLength As Integer = x.Path.fyf().LastIndexOf("\"c)
        If xLength = -1 Then
            xLength = x.Path.fyf().Length
        End If
        Dim yLength As Integer = y.Path.fyf().LastIndexOf("\"c)
        If yLength = -1 Then
            yLength = y.Path.fyf().Length
        End If
        Return FileServices.yem(x.Path.fyf().Substring(0, xLength), y.Path.fyf().Substring(0, yLength))
    End Function

    Private Shared Function CompareFileName(x As MediaFile, y As MediaFile, tag As TagCode) As Integer
        Return FileServices.yem(x.Path.fym(), y.Path.fym())
    End Function

    ''' <summary>
    ''' Each named tag takes its dates from a different source; only the final comparison, reduced
    ''' to -1, 0 or 1, is shared. Any other tag goes to CompareDateStrings on its tag text.
    ''' </summary>
    Private Shared Function CompareDate(x As MediaFile, y As MediaFile, tag As TagCode) As Integer
        Dim result As Integer
        Dim xDate As DateTime
        Dim yDate As DateTime
        Select Case tag
            Case TagCode.FileLastPlayed
                xDate = x.aeds
                yDate = y.aeds
            Case TagCode.FileDateAdded
                ' Integer division by 600000000 ticks, one minute at 100 ns per tick, cuts the
                ' time down to whole minutes. Files added in the same minute therefore compare
                ' equal. The DateTime built holds the minute count as its ticks and is used only
                ' for ordering.
                xDate = New DateTime(x.aedy.Ticks \ 600000000L)
                yDate = New DateTime(y.aedy.Ticks \ 600000000L)
            Case TagCode.FileDateModified
                xDate = x.DateModified
                yDate = y.DateModified
            Case TagCode.EpisodeDate
                ' Playlist entries supply their date directly. Other files parse the tag as a
                ' date, then as a bare year from 1 to 9999 that maps to 1 January of that year. If
                ' both fail, the date is left at DateTime.MinValue by TryParse, so unparseable
                ' values sort first.
                If TypeOf x Is PlaylistEntry Then
                    xDate = DirectCast(x, PlaylistEntry).amgl
                Else
                    Dim xYear As Integer
                    If Not DateTime.TryParse(x.GetTagValue(TagCode.EpisodeDate), xDate) AndAlso Integer.TryParse(x.GetTagValue(TagCode.EpisodeDate), xYear) AndAlso xYear > 0 AndAlso xYear <= 9999 Then
                        xDate = New DateTime(xYear, 1, 1)
                    End If
                End If
                If TypeOf y Is PlaylistEntry Then
                    yDate = DirectCast(y, PlaylistEntry).amgl
                Else
                    Dim yYear As Integer
                    If Not DateTime.TryParse(y.GetTagValue(TagCode.EpisodeDate), yDate) AndAlso Integer.TryParse(y.GetTagValue(TagCode.EpisodeDate), yYear) AndAlso yYear > 0 AndAlso yYear <= 9999 Then
                        yDate = New DateTime(yYear, 1, 1)
                    End If
                End If
            Case Else
                Return CompareDateStrings(x.GetTagValue(tag), y.GetTagValue(tag))
        End Select
        ' Reducing to the sign keeps results in -1..1 whatever the time gap.
        If DateTime.Compare(xDate, yDate) = 0 Then
            result = 0
        Else
            result = If(DateTime.Compare(xDate, yDate) < 0, -1, 1)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Reads four-character strings as years and everything else through DateTime.TryParse;
    ''' anything unparseable becomes MinValue. When both sides are MinValue, such as two blanks or
    ''' two unparseable texts, they are ordered by ordinal ignore-case text. Example: "1999" becomes
    ''' 1 January 1999 and "abc" becomes MinValue, so x "abc" against y "1999" gives -1.
    ''' </summary>
    Public Shared Function CompareDateStrings(x As String, y As String) As Integer
        Dim result As Integer
        Dim xDate As DateTime
        Dim yDate As DateTime
        If x.Length = 4 Then
            Dim xYear As Integer
            If Integer.TryParse(x, xYear) AndAlso xYear > 0 AndAlso xYear <= 9999 Then
                xDate = New DateTime(xYear, 1, 1)
            Else
                xDate = DateTime.MinValue
            End If
        ElseIf Not DateTime.TryParse(x, xDate) Then
            xDate = DateTime.MinValue
        End If
        If y.Length = 4 Then
            Dim yYear As Integer
            If Integer.TryParse(y, yYear) AndAlso yYear > 0 AndAlso yYear <= 9999 Then
                yDate = New DateTime(yYear, 1, 1)
            Else
                yDate = DateTime.MinValue
            End If
        ElseIf Not DateTime.TryParse(y, yDate) Then
            yDate = DateTime.MinValue
        End If
        If DateTime.Compare(xDate, yDate) = 0 Then
            ' Two real dates that are equal are a tie; only the MinValue tie needs the text
            ' fallback.
            If DateTime.Compare(xDate, DateTime.MinValue) <> 0 Then
                result = 0
            Else
                result = String.Compare(x, y, StringComparison.OrdinalIgnoreCase)
            End If
        Else
            result = If(DateTime.Compare(xDate, yDate) < 0, -1, 1)
        End If
        Return result
    End Function

    ''' <summary>
    ''' For Year, only MediaFile.CompareYear decides. For AlbumAndYear, the album is compared first
    ''' and the year only breaks ties.
    ''' </summary>
    Private Shared Function CompareAlbumAndYear(x As MediaFile, y As MediaFile, tag As TagCode) As Integer
        If tag = TagCode.AlbumAndYear Then
            Dim comparison As Integer = MediaFile.CompareAlbum(x, y, TagCode.Album)
            If comparison <> 0 Then
                Return comparison
            End If
        End If
        Return MediaFile.CompareYear(x, y)
    End Function

    ''' <summary>
    ''' The sign of the difference between the two afxg values from GetDurationValue gives the
    ''' order.
    ''' </summary>
    Private Shared Function CompareDuration(x As MediaFile, y As MediaFile, tag As TagCode) As Integer
        Return x.GetDurationValue().afxg - y.GetDurationValue().afxg
    End Function

    Private Shared Function CompareRating(x As MediaFile, y As MediaFile, tag As TagCode) As Integer
        Return x.aega() - y.aega()
    End Function

    Private Shared Function CompareQuality(x As MediaFile, y As MediaFile, tag As TagCode) As Integer
        ' Quality is compared by its rank in a fixed list, not as free text.
        Return CompareQualityStrings(x.GetTagValue(TagCode.Quality), y.GetTagValue(TagCode.Quality))
    End Function

    ''' <summary>
    ''' Ranks each value by where it occurs, ignoring case, inside "Poor;Fair;Medium;High;Highest;":
    ''' Poor 0, Fair 5, Medium 10, High 17, Highest 22. "High" matches at 17 before the later
    ''' "Highest". An empty string is found at index 0, so empties are handled first and sort before
    ''' any non-empty listed value. Values absent from the list sort before listed ones, and two
    ''' absent values compare as ordinal ignore-case text. Example: "High" against "Medium" gives 17
    ''' - 10 = 7.
    ''' </summary>
    Public Shared Function CompareQualityStrings(x As String, y As String) As Integer
        Dim xIndex As Integer = "Poor;Fair;Medium;High;Highest;".IndexOf(x, StringComparison.OrdinalIgnoreCase)
        Dim yIndex As Integer = "Poor;Fair;Medium;High;Highest;".IndexOf(y, StringComparison.OrdinalIgnoreCase)
        Dim result As Integer
        If xIndex <> -1 Then
            If yIndex <> -1 Then
                If x.Length = 0 Then
                    If y.Length = 0 Then
                        result = 0
                    Else
                        result = -1
                    End If
                ElseIf y.Length = 0 Then
                    result = 1
                Else
                    result = xIndex - yIndex
                End If
            Else
                result = 1
            End If
        ElseIf yIndex <> -1 Then
            result = -1
        Else
            result = String.Compare(x, y, StringComparison.OrdinalIgnoreCase)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Both sizes are Long, so only the sign is returned; their difference might not fit in an
    ''' Integer.
    ''' </summary>
    Private Shared Function CompareFileSize(x As MediaFile, y As MediaFile, tag As TagCode) As Integer
        Dim xSize As Long = x.GetScaledFileSize()
        Dim ySize As Long = y.GetScaledFileSize()
        Dim result As Integer
        If xSize = ySize Then
            result = 0
        Else
            result = If(xSize > ySize, 1, -1)
        End If
        Return result
    End Function

    Private Shared Function CompareBitrate(x As MediaFile, y As MediaFile, tag As TagCode) As Integer
        Return x.Bitrate.erv - y.Bitrate.erv
    End Function

    Private Shared Function CompareBitDepth(x As MediaFile, y As MediaFile, tag As TagCode) As Integer
        Return x.GetBitDepth() - y.GetBitDepth()
    End Function

    Private Shared Function CompareNumber(x As MediaFile, y As MediaFile, tag As TagCode) As Integer
        Return CompareNumberStrings(x.GetTagValue(tag), y.GetTagValue(tag))
    End Function

    ''' <summary>
    ''' Compares numerically only when both strings parse as Double, so "9" sorts before "12". A
    ''' pair such as "12" and "n/a" is compared as text with FileServices.yem.
    ''' </summary>
    Public Shared Function CompareNumberStrings(x As String, y As String) As Integer
        Dim result As Integer
        Dim xValue As Double
        Dim yValue As Double
        If Not Double.TryParse(x, xValue) OrElse Not Double.TryParse(y, yValue) Then
            result = FileServices.yem(x, y)
        ElseIf xValue = yValue Then
            result = 0
        Else
            result = If(xValue < yValue, -1, 1)
        End If
        Return result
    End Function

    ''' <summary>
    ''' The aedr values are compared by sign rather than by subtraction.
    ''' </summary>
    Private Shared Function ComparePlayCount(x As MediaFile, y As MediaFile, tag As TagCode) As Integer
        Dim result As Integer
        If x.aedr = y.aedr Then
            result = 0
        Else
            result = If(x.aedr > y.aedr, 1, -1)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Compares the requested number numerically only when the numbers differ and both are
    ''' non-negative. A tie, or a negative number on either side, falls back to FileServices.yem on
    ''' the tag text. Example: tracks 2 and 10 give -8.
    ''' </summary>
    Private Shared Function CompareTrackOrDiscNo(x As MediaFile, y As MediaFile, tag As TagCode) As Integer
        Dim comparison As Integer
        If tag = TagCode.DiscNo Then
            comparison = x.DiscNo - y.DiscNo
            If comparison <> 0 AndAlso x.DiscNo >= 0 AndAlso y.DiscNo >= 0 Then
                Return comparison
            End If
        Else
            comparison = x.TrackNo - y.TrackNo
            If comparison <> 0 AndAlso x.TrackNo >= 0 AndAlso y.TrackNo >= 0 Then
                Return comparison
            End If
        End If
        ' Text also breaks numeric ties, so equal numbers with different tag text still get an
        ' order.
        Return FileServices.yem(x.GetTagValue(tag), y.GetTagValue(tag))
    End Function

    ''' <summary>
    ''' Compares disc first and track second. Each level is numeric only when both numbers are
    ''' non-negative; otherwise it uses FileServices.yem on the DiscNo or TrackNo tag text. Unlike
    ''' CompareTrackOrDiscNo, a numeric track tie returns 0 without checking text. Example: discs 1
    ''' and 1 with tracks 3 and 7 give 3 - 7 = -4.
    ''' </summary>
    Private Shared Function CompareDiscAndTrackNo(x As MediaFile, y As MediaFile, tag As TagCode) As Integer
        Dim comparison As Integer
        If x.DiscNo >= 0 AndAlso y.DiscNo >= 0 Then
            comparison = x.DiscNo - y.DiscNo
            If comparison <> 0 Then
                Return comparison
            End If
        Else
            comparison = FileServices.yem(x.GetTagValue(TagCode.DiscNo), y.GetTagValue(TagCode.DiscNo))
            If comparison <> 0 Then
                Return comparison
            End If
        End If
        Dim result As Integer
        If x.TrackNo >= 0 AndAlso y.TrackNo >= 0 Then
            result = x.TrackNo - y.TrackNo
        Else
            result = FileServices.yem(x.GetTagValue(TagCode.TrackNo), y.GetTagValue(TagCode.TrackNo))
        End If
        Return result
    End Function

    ''' <summary>
    ''' CompareDiscAndTrackNo ignores its tag argument, so TagCode.None only fills the parameter.
    ''' </summary>
    Public Shared Function CompareDiscAndTrack(x As MediaFile, y As MediaFile) As Integer
        Return CompareDiscAndTrackNo(x, y, TagCode.None)
    End Function

    ''' <summary>
    ''' A track without an album counts as 1; otherwise the value AppState.AggregateFunctions.htz
    ''' returns for its album key is used, and the difference is the result.
    ''' </summary>
    Private Shared Function CompareAlbumTrackCount(x As MediaFile, y As MediaFile, tag As TagCode) As Integer
        Return If(Not x.HasAlbum(), 1, AppState.AggregateFunctions.htz(x.GetAlbumKey())) - If(Not y.HasAlbum(), 1, AppState.AggregateFunctions.htz(y.GetAlbumKey()))
    End Function

    ''' <summary>
    ''' A track without an album uses its own afxg duration; otherwise the htw result for its album
    ''' key is used.
    ''' </summary>
    Private Shared Function CompareAlbumDuration(x As MediaFile, y As MediaFile, tag As TagCode) As Integer
        Return If(Not x.HasAlbum(), x.GetDurationValue().afxg, AppState.AggregateFunctions.htw(x.GetAlbumKey()).afxg) - If(Not y.HasAlbum(), y.GetDurationValue().afxg, AppState.AggregateFunctions.htw(y.GetAlbumKey()).afxg)
    End Function

    ''' <summary>
    ''' Uses the album-level htx value for tracks with an album and the track's own aedy otherwise.
    ''' The Long tick difference is reduced to its sign because it does not fit in an Integer.
    ''' </summary>
    Private Shared Function CompareAlbumDateAdded(x As MediaFile, y As MediaFile, tag As TagCode) As Integer
        Dim result As Integer
        Dim difference As Long = If(Not x.HasAlbum(), x.aedy.Ticks, AppState.AggregateFunctions.htx(x.GetAlbumKey()).Ticks) - If(Not y.HasAlbum(), y.aedy.Ticks, AppState.AggregateFunctions.htx(y.GetAlbumKey()).Ticks)
        If difference = 0 Then
            result = 0
        Else
            result = If(difference < 0, -1, 1)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Same pattern with hty for tracks with an album and the track's own aeds otherwise.
    ''' </summary>
    Private Shared Function CompareAlbumLastPlayed(x As MediaFile, y As MediaFile, tag As TagCode) As Integer
        Dim result As Integer
        Dim difference As Long = If(Not x.HasAlbum(), x.aeds.Ticks, AppState.AggregateFunctions.hty(x.GetAlbumKey()).Ticks) - If(Not y.HasAlbum(), y.aeds.Ticks, AppState.AggregateFunctions.hty(y.GetAlbumKey()).Ticks)
        If difference = 0 Then
            result = 0
        Else
            result = If(difference < 0, -1, 1)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Subtracts the htu results for each file's Artist tag value.
    ''' </summary>
    Private Shared Function CompareArtistTrackCount(x As MediaFile, y As MediaFile, tag As TagCode) As Integer
        Return AppState.AggregateFunctions.htu(x.GetTagValue(TagCode.Artist)) - AppState.AggregateFunctions.htu(y.GetTagValue(TagCode.Artist))
    End Function

    ''' <summary>
    ''' Reads the track or album gain through aits(). A zero gain whose aitr() is True becomes -100,
    ''' so it sorts below any gain above -100. The difference is scaled by 10000 before CInt so
    ''' small gaps still register, and CInt rounds rather than truncates. Example: 1.25 against 1.2
    ''' gives 500.
    ''' </summary>
    Private Shared Function CompareReplayGain(x As MediaFile, y As MediaFile, tag As TagCode) As Integer
        Dim xGain As Double
        Dim yGain As Double
        If tag = TagCode.ReplayGainTrack Then
            xGain = x.GetReplayGain(SourceKind.Track).aits()
            If xGain = 0 AndAlso x.GetReplayGain(SourceKind.Track).aitr() Then
                xGain = -100
            End If
            yGain = y.GetReplayGain(SourceKind.Track).aits()
            If yGain = 0 AndAlso y.GetReplayGain(SourceKind.Track).aitr() Then
                yGain = -100
            End If
        Else
            xGain = x.GetReplayGain(SourceKind.Album).aits()
            If xGain = 0 AndAlso x.GetReplayGain(SourceKind.Album).aitr() Then
                xGain = -100
            End If
            yGain = y.GetReplayGain(SourceKind.Album).aits()
            If yGain = 0 AndAlso y.GetReplayGain(SourceKind.Album).aitr() Then
                yGain = -100
            End If
        End If
        Return CInt((xGain - yGain) * 10000)
    End Function

    ''' <summary>
    ''' Empties the two derived caches, each under its own lock, and leaves the lookups and tag
    ''' mappings untouched. Cached keys and moved-article strings are computed from SortIgnoreWords,
    ''' SortIgnoreChars and ArticlesToMove, so they keep their old results after those fields change
    ''' until this runs.
    ''' </summary>
    Public Shared Sub ClearSortCaches()
        SyncLock ArticleMovedCache
            ArticleMovedCache.Clear()
        End SyncLock
        SyncLock SortLock
            SortKeyCache.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns a snapshot array of mappings when it is given, or of ArtistSortLookup otherwise. The
    ''' copy is taken under SortLock so the caller can enumerate it without the lock. An empty
    ''' lookup gives a zero-length array, since Count - 1 is -1.
    ''' </summary>
    Public Shared Function GetArtistSortEntries(mappings As Dictionary(Of String, String)) As KeyValuePair(Of String, String)()
        Dim result As KeyValuePair(Of String, String)()
        SyncLock SortLock
            Dim lookup As Dictionary(Of String, String) = If(mappings, ArtistSortLookup)
            Dim entries As KeyValuePair(Of String, String)() = New KeyValuePair(Of String, String)(lookup.Count - 1) {}
            Dim index As Integer = 0
            For Each entry As KeyValuePair(Of String, String) In lookup
                entries(index) = entry
                index += 1
            Next
            result = entries
        End SyncLock
        Return result
    End Function

    ''' <summary>
    ''' Snapshot of AlbumSortLookup, taken under SortLock, in dictionary enumeration order.
    ''' </summary>
    Public Shared Function GetAlbumSortEntries() As KeyValuePair(Of String, String)()
        Dim result As KeyValuePair(Of String, String)()
        SyncLock SortLock
            Dim entries As KeyValuePair(Of String, String)() = New KeyValuePair(Of String, String)(AlbumSortLookup.Count - 1) {}
            Dim index As Integer = 0
            For Each entry As KeyValuePair(Of String, String) In AlbumSortLookup
                entries(index) = entry
                index += 1
            Next
            result = entries
        End SyncLock
        Return result
    End Function

    ''' <summary>
    ''' Takes one snapshot per tag that has a mapping, in tag-code order from 0 to 255; tags without
    ''' one are left out.
    ''' </summary>
    Public Shared Function GetTagSortMappings() As List(Of KeyValuePair(Of TagCode, KeyValuePair(Of String, String)()))
        Dim list As New List(Of KeyValuePair(Of TagCode, KeyValuePair(Of String, String)()))()
        SyncLock SortLock
            For tagIndex As Integer = 0 To 255
                Dim mappings As Dictionary(Of String, String) = TagSortMappings(tagIndex)
                If mappings IsNot Nothing Then
                    Dim entries As KeyValuePair(Of String, String)() = New KeyValuePair(Of String, String)(mappings.Count - 1) {}
                    Dim index As Integer = 0
                    For Each entry As KeyValuePair(Of String, String) In mappings
                        entries(index) = entry
                        index += 1
                    Next
                    list.Add(New KeyValuePair(Of TagCode, KeyValuePair(Of String, String)())(CType(tagIndex, TagCode), entries))
                End If
            Next
        End SyncLock
        Return list
    End Function

    ''' <summary>
    ''' Returns Nothing when the tag has no mapping, which callers can tell apart from a mapping
    ''' with no entries.
    ''' </summary>
    Public Shared Function GetTagSortMappings(tag As TagCode) As KeyValuePair(Of String, String)()
        Dim result As KeyValuePair(Of String, String)()
        SyncLock SortLock
            Dim mappings As Dictionary(Of String, String) = TagSortMappings(tag)
            If mappings Is Nothing Then
                result = Nothing
            Else
                Dim entries As KeyValuePair(Of String, String)() = New KeyValuePair(Of String, String)(mappings.Count - 1) {}
                Dim index As Integer = 0
                For Each entry As KeyValuePair(Of String, String) In mappings
                    entries(index) = entry
                    index += 1
                Next
                result = entries
            End If
        End SyncLock
        Return result
    End Function

    ''' <summary>
    ''' Passing the comparer again keeps the copy case-insensitive.
    ''' </summary>
    Public Shared Function CopyAlbumSortLookup() As Dictionary(Of String, String)
        Dim result As Dictionary(Of String, String)
        SyncLock SortLock
            result = New Dictionary(Of String, String)(AlbumSortLookup, StringComparer.OrdinalIgnoreCase)
        End SyncLock
        Return result
    End Function

    Public Shared Function CopyArtistSortLookup() As Dictionary(Of String, String)
        Dim result As Dictionary(Of String, String)
        SyncLock SortLock
            result = New Dictionary(Of String, String)(ArtistSortLookup, StringComparer.OrdinalIgnoreCase)
        End SyncLock
        Return result
    End Function

    ''' <summary>
    ''' Clears and refills the lookup in place, so a repeated key keeps its last value. Readers wait
    ''' on SortLock and never see a half-filled lookup.
    ''' </summary>
    Public Shared Sub SetArtistSortEntries(entries As KeyValuePair(Of String, String)())
        SyncLock SortLock
            ArtistSortLookup.Clear()
            For Each entry As KeyValuePair(Of String, String) In entries
                ArtistSortLookup(entry.Key) = entry.Value
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Same rules as SetArtistSortEntries, applied to the album lookup.
    ''' </summary>
    Public Shared Sub SetAlbumSortEntries(entries As KeyValuePair(Of String, String)())
        SyncLock SortLock
            AlbumSortLookup.Clear()
            For Each entry As KeyValuePair(Of String, String) In entries
                AlbumSortLookup(entry.Key) = entry.Value
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Tag code 0 clears every tag's mapping and ignores entries; an empty array clears only the
    ''' given tag. Otherwise a new case-insensitive dictionary is built, where later duplicate keys
    ''' override earlier ones, and it replaces the old one in a single assignment.
    ''' </summary>
    Public Shared Sub SetTagSortMappings(tag As TagCode, entries As KeyValuePair(Of String, String)())
        SyncLock SortLock
            If tag = 0 Then
                For tagIndex As Integer = 0 To 255
                    TagSortMappings(tagIndex) = Nothing
                Next
                Exit Sub
            End If
            If entries.Length = 0 Then
                TagSortMappings(tag) = Nothing
                Exit Sub
            End If
            Dim mappings As New Dictionary(Of String, String)(entries.Length, StringComparer.OrdinalIgnoreCase)
            For index As Integer = 0 To entries.Length - 1
                mappings(entries(index).Key) = entries(index).Value
            Next
            TagSortMappings(tag) = mappings
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns False whenever sort-as tags are disabled, leaving sortValue as the caller passed it.
    ''' </summary>
    Public Shared Function TryGetArtistSort(value As String, ByRef sortValue As String) As Boolean
        Dim result As Boolean
        If Settings.SortMappingSettings.DisableSortAsTags Then
            result = False
        Else
            SyncLock SortLock
                result = ArtistSortLookup.TryGetValue(value, sortValue)
            End SyncLock
        End If
        Return result
    End Function

    ''' <summary>
    ''' A "composer:" entry, which UpdateSortLookups stores for names that are also the file's
    ''' artist, wins over the plain entry for the same name. The Return inside SyncLock still
    ''' releases the lock.
    ''' </summary>
    Public Shared Function TryGetComposerSort(value As String, ByRef sortValue As String) As Boolean
        Dim result As Boolean
        If Settings.SortMappingSettings.DisableSortAsTags Then
            result = False
        Else
            SyncLock SortLock
                If ArtistSortLookup.TryGetValue("composer:" & value, sortValue) Then
                    Return True
                End If
                result = ArtistSortLookup.TryGetValue(value, sortValue)
            End SyncLock
        End If
        Return result
    End Function

    Public Shared Function TryGetAlbumSort(value As String, ByRef sortValue As String) As Boolean
        Dim result As Boolean
        If Settings.SortMappingSettings.DisableSortAsTags Then
            result = False
        Else
            SyncLock SortLock
                result = AlbumSortLookup.TryGetValue(value, sortValue)
            End SyncLock
        End If
        Return result
    End Function

    ''' <summary>
    ''' Copies sort values from one file into the lookups. Each tag (Artist, AlbumArtist, Composer
    ''' and Album when tags is Nothing) is used only if its value is non-empty, differs from its
    ''' sort value ignoring case, and neither side equals AlbumGroupingSettings.aime or "Various
    ''' Artists". An empty sort value removes the entry when replaceExisting is set. Otherwise the
    ''' sort value is stored when replacing or when no entry exists yet, so without replaceExisting
    ''' the first value seen is kept.
    ''' </summary>
    Public Shared Sub UpdateSortLookups(file As MediaFile, replaceExisting As Boolean, tags As TagCode())
        If tags Is Nothing Then
            tags = New TagCode() {TagCode.Artist, TagCode.AlbumArtist, TagCode.Composer, TagCode.Album}
        End If
        SyncLock SortLock
            For Each tag As TagCode In tags
                Dim value As String = file.GetTagValue(tag)
                Dim sortValue As String = file.GetSortTagValue(tag)
                If value.Length > 0 AndAlso String.Compare(value, sortValue, StringComparison.OrdinalIgnoreCase) <> 0 AndAlso String.Compare(value, AlbumGroupingSettings.aime, StringComparison.OrdinalIgnoreCase) <> 0 AndAlso String.Compare(value, "Various Artists", StringComparison.OrdinalIgnoreCase) <> 0 AndAlso String.Compare(sortValue, AlbumGroupingSettings.aime, StringComparison.OrdinalIgnoreCase) <> 0 AndAlso String.Compare(sortValue, "Various Artists", StringComparison.OrdinalIgnoreCase) <> 0 Then
                    If tag = TagCode.Album Then
                        If String.IsNullOrEmpty(sortValue) Then
                            If replaceExisting Then
                                AlbumSortLookup.Remove(value)
                            End If
                        ElseIf replaceExisting OrElse Not AlbumSortLookup.ContainsKey(value) Then
                            AlbumSortLookup(value) = sortValue
                        End If
                    Else
                        ' A composer that matches one of file.aejt(TagCode.MultiArtist, True), the
                        ' Artist value or the AlbumArtistTagged value is stored under "composer:"
                        ' plus the name, apart from that name's artist entry. When there is no
                        ' match and replaceExisting is set, an old prefixed entry for the name is
                        ' removed.
                        If tag = TagCode.Composer Then
                            Dim isArtist As Boolean = False
                            Dim artists As String() = file.aejt(TagCode.MultiArtist, True)
                            For index As Integer = 0 To artists.Length - 1
                                If String.Compare(artists(index), value, StringComparison.OrdinalIgnoreCase) = 0 Then
                                    isArtist = True
                                    Exit For
                                End If
                            Next
                            If isArtist OrElse String.Compare(file.GetTagValue(TagCode.Artist), value, StringComparison.OrdinalIgnoreCase) = 0 OrElse String.Compare(file.GetTagValue(TagCode.AlbumArtistTagged), value, StringComparison.OrdinalIgnoreCase) = 0 Then
                                value = "composer:" & value
                            ElseIf replaceExisting Then
                                ArtistSortLookup.Remove("composer:" & value)
                            End If
                        End If
                        If String.IsNullOrEmpty(sortValue) Then
                            If replaceExisting Then
                                ArtistSortLookup.Remove(value)
                            End If
                        ElseIf replaceExisting OrElse Not ArtistSortLookup.ContainsKey(value) Then
                            ArtistSortLookup(value) = sortValue
                            ' Only artist-side stores reach MediaFile.ResetArtistAndAlbumPools,
                            ' and only while sort-as tags are enabled; album stores and removals
                            ' do not.
                            If Not Settings.SortMappingSettings.DisableSortAsTags Then
                                MediaFile.ResetArtistAndAlbumPools()
                            End If
                        End If
                    End If
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' True for the fixed artist, composer and album tags; other tags depend on IgnoreWordsForTag.
    ''' </summary>
    Public Shared Function UsesSortLookup(tag As TagCode) As Boolean
        Dim result As Boolean
        Select Case tag
            Case TagCode.Album, TagCode.AlbumArtist, TagCode.Artist, TagCode.Composer, TagCode.ArtistsWithArtistRole, TagCode.ArtistsWithPerformerRole, TagCode.ArtistsWithGuestRole, TagCode.OriginalArtist
                result = True
            Case Else
                result = IgnoreWordsForTag(tag)
        End Select
        Return result
    End Function

    ''' <summary>
    ''' While sort-as tags are enabled, a mapped sort value wins and is returned as stored.
    ''' Otherwise the StripSortWords result is computed once per value and then read back from
    ''' SortKeyCache.
    ''' </summary>
    Public Shared Function GetArtistSortKey(value As String) As String
        Dim result As String
        SyncLock SortLock
            Dim sortKey As String = Nothing
            If Settings.SortMappingSettings.DisableSortAsTags OrElse Not ArtistSortLookup.TryGetValue(value, sortKey) Then
                If Not SortKeyCache.TryGetValue(value, sortKey) Then
                    sortKey = StripSortWords(value)
                    SortKeyCache(value) = sortKey
                End If
            End If
            result = sortKey
        End SyncLock
        Return result
    End Function

    ''' <summary>
    ''' Unlike GetArtistSortKey, this never strips words: it returns the mapped value or the input
    ''' unchanged.
    ''' </summary>
    Public Shared Function GetArtistSortValue(value As String) As String
        If Not Settings.SortMappingSettings.DisableSortAsTags Then
            SyncLock SortLock
                Dim sortValue As String = Nothing
                If ArtistSortLookup.TryGetValue(value, sortValue) Then
                    Return sortValue
                End If
            End SyncLock
        End If
        Return value
    End Function

    ''' <summary>
    ''' Tries the prefixed composer entry, then the plain artist entry, then the cached stripped
    ''' key. AndAlso binds tighter than OrElse, so stripping happens when sort-as tags are disabled
    ''' or when neither entry exists.
    ''' </summary>
    Public Shared Function GetComposerSortKey(value As String) As String
        Dim result As String
        SyncLock SortLock
            Dim sortKey As String = Nothing
            If Settings.SortMappingSettings.DisableSortAsTags OrElse Not ArtistSortLookup.TryGetValue("composer:" & value, sortKey) AndAlso Not ArtistSortLookup.TryGetValue(value, sortKey) Then
                If Not SortKeyCache.TryGetValue(value, sortKey) Then
                    sortKey = StripSortWords(value)
                    SortKeyCache(value) = sortKey
                End If
            End If
            result = sortKey
        End SyncLock
        Return result
    End Function

    ''' <summary>
    ''' Uses the same lookup order as GetComposerSortKey but returns the input unchanged instead of
    ''' stripping it.
    ''' </summary>
    Public Shared Function GetComposerSortValue(value As String) As String
        If Not Settings.SortMappingSettings.DisableSortAsTags Then
            SyncLock SortLock
                Dim sortValue As String = Nothing
                If ArtistSortLookup.TryGetValue("composer:" & value, sortValue) OrElse ArtistSortLookup.TryGetValue(value, sortValue) Then
                    Return sortValue
                End If
            End SyncLock
        End If
        Return value
    End Function

    ''' <summary>
    ''' Album version of GetArtistSortKey; the stripped keys share SortKeyCache with the other
    ''' getters.
    ''' </summary>
    Public Shared Function GetAlbumSortKey(value As String) As String
        Dim result As String
        SyncLock SortLock
            Dim sortKey As String = Nothing
            If Settings.SortMappingSettings.DisableSortAsTags OrElse Not AlbumSortLookup.TryGetValue(value, sortKey) Then
                If Not SortKeyCache.TryGetValue(value, sortKey) Then
                    sortKey = StripSortWords(value)
                    SortKeyCache(value) = sortKey
                End If
            End If
            result = sortKey
        End SyncLock
        Return result
    End Function

    ''' <summary>
    ''' Consults no mapping, only the stripped key cached by value.
    ''' </summary>
    Public Shared Function GetSortKey(value As String) As String
        Dim result As String
        SyncLock SortLock
            Dim sortKey As String = Nothing
            If Not SortKeyCache.TryGetValue(value, sortKey) Then
                sortKey = StripSortWords(value)
                SortKeyCache(value) = sortKey
            End If
            result = sortKey
        End SyncLock
        Return result
    End Function

    ''' <summary>
    ''' Drops leading ignore characters and moves each leading ignore word to the end after two
    ''' spaces. With "The " among SortIgnoreWords, "The Beatles" becomes "Beatles  The ". The loop
    ''' repeats after every change, so stacked words all move. "The The" is returned unchanged.
    ''' </summary>
    Private Shared Function StripSortWords(value As String) As String
        If String.Compare(value, "The The", StringComparison.OrdinalIgnoreCase) = 0 Then
            Return value
        End If
        Do
            If SortIgnoreChars IsNot Nothing Then
                While value.Length > 0 AndAlso SortIgnoreChars.IndexOf(value(0)) <> -1
                    value = value.Substring(1)
                End While
            End If
            For index As Integer = 0 To SortIgnoreWords.Length - 1
                If value.StartsWith(SortIgnoreWords(index), StringComparison.OrdinalIgnoreCase) Then
                    ' The remainder now leads the key, so "The Beatles" sorts among values
                    ' starting with B.
                    value = value.Substring(SortIgnoreWords(index).Length) & "  " & SortIgnoreWords(index)
                    Continue Do
                End If
            Next
            Exit Do
        Loop
        Return value
    End Function

    ''' <summary>
    ''' Rewrites a semicolon-separated list so that each item starting with an entry of
    ''' ArticlesToMove ends with ", " and that article instead, with spaces trimmed. Results are
    ''' cached by exact input. With ArticlesToMove holding "The ", "The Beatles; The Who" becomes
    ''' "Beatles, The; Who, The". A value with no separator and no article is returned as is.
    ''' </summary>
    Public Shared Function MoveArticlesToEnd(value As String) As String
        Dim result As String
        SyncLock ArticleMovedCache
            Dim item As String = Nothing
            If Not ArticleMovedCache.TryGetValue(value, item) Then
                Dim position As Integer = 0
                Dim articleFound As Boolean = False
                Dim separatorIndex As Integer
                ArticleBuilder.Length = 0
                ' Each pass takes the text from position up to the next ';', then moves position
                ' past the separator and any spaces after it. Items are joined again with "; ".
                Do
                    If position > 0 Then
                        ArticleBuilder.Append("; ")
                    End If
                    separatorIndex = value.IndexOf(";"c, position)
                    If separatorIndex = -1 Then
                        If position = 0 Then
                            item = value
                        Else
                            item = value.Substring(position, value.Length - position)
                        End If
                    Else
                        item = value.Substring(position, separatorIndex - position)
                        position = separatorIndex + 1
                        While position < value.Length AndAlso value(position) = " "c
                            position += 1
                        End While
                    End If
                    For index As Integer = 0 To ArticlesToMove.Length - 1
                        ' Drops the article, trims spaces from both ends of the remainder, then
                        ' appends ", " and the article and trims its trailing space: "The Beatles"
                        ' becomes "Beatles, The".
                        If item.StartsWith(ArticlesToMove(index), StringComparison.OrdinalIgnoreCase) Then
                            articleFound = True
                            Dim startIndex As Integer = ArticlesToMove(index).Length
                            While startIndex < item.Length AndAlso item(startIndex) = " "c
                                startIndex += 1
                            End While
                            Dim endIndex As Integer = item.Length - 1
                            While endIndex > startIndex AndAlso item(endIndex) = " "c
                                endIndex -= 1
                            End While
                            ItemBuilder.Length = 0
                            ItemBuilder.Append(item, startIndex, endIndex - startIndex + 1)
                            ItemBuilder.Append(", ")
                            ItemBuilder.Append(ArticlesToMove(index))
                            endIndex = ItemBuilder.Length - 1
                            While endIndex >= 0 AndAlso ItemBuilder(endIndex) = " "c
                                endIndex -= 1
                            End While
                            item = ItemBuilder.ToString(0, endIndex + 1)
                        End If
                    Next
                    ' position stays 0 only when no separator was found, so a single item without
                    ' an article leaves item equal to value and skips the builder.
                    If position = 0 AndAlso Not articleFound Then
                        Exit Do
                    End If
                    ArticleBuilder.Append(item)
                    ' Stops at the last item, or when the separator ended the string: "A;" leaves
                    ' position at the length and returns "A".
                    If separatorIndex = -1 OrElse position = value.Length Then
                        item = ArticleBuilder.ToString()
                        Exit Do
                    End If
                Loop
                ArticleMovedCache(value) = item
            End If
            result = item
        End SyncLock
        Return result
    End Function

    ''' <summary>
    ''' True only when sort-as tags are enabled and SetTagSortMappings has stored a mapping for the
    ''' tag.
    ''' </summary>
    Public Shared Function HasTagSortMapping(tag As TagCode) As Boolean
        Return Not Settings.SortMappingSettings.DisableSortAsTags AndAlso TagSortMappings(tag) IsNot Nothing
    End Function

    ''' <summary>
    ''' Returns the mapped value or the input unchanged, without stripping.
    ''' </summary>
    Public Shared Function GetTagSortValue(tag As TagCode, value As String) As String
        Dim result As String
        Dim sortValue As String = Nothing
        If Settings.SortMappingSettings.DisableSortAsTags OrElse TagSortMappings(tag) Is Nothing OrElse Not TagSortMappings(tag).TryGetValue(value, sortValue) Then
            result = value
        Else
            result = sortValue
        End If
        Return result
    End Function

    ''' <summary>
    ''' Gives each track a key from Random.Next and sorts the tracks by those keys through
    ''' ParallelSort.SortPairs, which yields a random order. Unless skipSequenceGrouping is set,
    ''' tracks with both KeepTracksInSequence and Album values are grouped by album key plus that
    ''' value. Each group is sorted by an ItemComparer built with no tags and placed whole where its
    ''' first member landed. The result holds every input track exactly once.
    ''' </summary>
    Public Shared Function Shuffle(tracks As List(Of MediaFile), order As PlaybackOrder, skipSequenceGrouping As Boolean) As List(Of MediaFile)
        Dim keys As Integer() = New Integer(tracks.Count - 1) {}
        Dim shuffled As MediaFile() = New MediaFile(tracks.Count - 1) {}
        For index As Integer = 0 To keys.Length - 1
            keys(index) = Randomizer.Next()
            shuffled(index) = tracks(index)
        Next
        ParallelSort.SortPairs(keys, shuffled, New RandomKeyComparer())
        If Not skipSequenceGrouping Then
            Dim albumGroups As New Dictionary(Of String, List(Of MediaFile))(131, StringComparer.Ordinal)
            Dim keyBuilder As New StringBuilder(32)
            For index As Integer = 0 To shuffled.Length - 1
                Dim track As MediaFile = shuffled(index)
                If track.HasTagValue(TagCode.KeepTracksInSequence) AndAlso track.HasTagValue(TagCode.Album) Then
                    keyBuilder.Length = 0
                    ' The null character separates the album key from the sequence value, so
                    ' different splits such as "AB"+"C" and "A"+"BC" cannot produce the same key.
                    keyBuilder.Append(track.GetAlbumKey().ToString())
                    keyBuilder.Append(ControlChars.NullChar)
                    keyBuilder.Append(track.GetTagValue(TagCode.KeepTracksInSequence))
                    Dim key As String = keyBuilder.ToString()
                    Dim albumTracks As List(Of MediaFile) = Nothing
                    If Not albumGroups.TryGetValue(key, albumTracks) Then
                        albumTracks = New List(Of MediaFile)()
                        albumGroups.Add(key, albumTracks)
                    End If
                    albumTracks.Add(track)
                End If
            Next
            If albumGroups.Count > 0 Then
                For Each albumTracks As List(Of MediaFile) In albumGroups.Values
                    ' Each group is reordered before output, so its tracks come out in the
                    ' comparer's order rather than in shuffled order.
                    albumTracks.Sort(New ItemComparer(DirectCast(Nothing, IList(Of MediaFile)), New TagCode() {}))
                Next
                Dim result As New List(Of MediaFile)(shuffled.Length)
                For index As Integer = 0 To shuffled.Length - 1
                    Dim track As MediaFile = shuffled(index)
                    If Not track.HasTagValue(TagCode.KeepTracksInSequence) OrElse Not track.HasTagValue(TagCode.Album) Then
                        result.Add(track)
                    Else
                        keyBuilder.Length = 0
                        keyBuilder.Append(track.GetAlbumKey().ToString())
                        keyBuilder.Append(ControlChars.NullChar)
                        keyBuilder.Append(track.GetTagValue(TagCode.KeepTracksInSequence))
                        Dim key As String = keyBuilder.ToString()
                        Dim albumTracks As List(Of MediaFile) = Nothing
                        ' The group is emitted at its first member's position and then removed, so
                        ' its later members find nothing and are skipped.
                        If albumGroups.TryGetValue(key, albumTracks) Then
                            albumGroups.Remove(key)
                            result.AddRange(albumTracks)
                        End If
                    End If
                Next
                Return result
            End If
        End If
        ' Without grouping, the shuffled array is returned as a new list.
        Return New List(Of MediaFile)(shuffled)
    End Function

    ''' <summary>
    ''' Orders the random integer keys ascending for SortPairs.
    ''' </summary>
    Private NotInheritable Class RandomKeyComparer
        Inherits Comparer(Of Integer)

        Public Overrides Function Compare(x As Integer, y As Integer) As Integer
            ' Random.Next returns values from 0 to Integer.MaxValue - 1, so the difference of two
            ' keys always fits in an Integer.
            Return x - y
        End Function
    End Class
End Class
