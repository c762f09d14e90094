' Orders MediaFile objects for list sorting and keeps the shared name tables that sorting reads.
' Each instance stores a tag code and a direction. The constructor resolves the code once to a
' comparison delegate through GetComparerDelegate, which either routes by the field's data type or
' reads a 182-slot table that the shared constructor fills. Compare calls that delegate and flips
' its sign for descending order. Name comparison reads lock-guarded shared dictionaries: live
' artist and album sort mappings, parked copies used while sort tags are disabled, and caches of
' derived comparable and sort names. ResetComparableNames empties the caches and moves mappings
' between the live and parked dictionaries, so cached results match the current settings and
' prefix lists only after it runs.
Imports System.Text

Namespace Media
Friend NotInheritable Class MediaFileComparer
    Inherits Comparer(Of MediaFile)
    ''' <summary>
    ''' Prefixes that CompareNames and ConvertToComparableName skip at the start of a name, matched
    ''' ignoring case. The empty default means no prefix is skipped until callers assign a list.
    ''' </summary>
    Public Shared IgnoreNamePrefixes As String() = New String() {}
    ''' <summary>
    ''' Characters stripped from the start of a name before comparison. Nothing turns that stripping
    ''' off.
    ''' </summary>
    Public Shared IgnoreNameChars As String = Nothing
    ''' <summary>
    ''' Prefixes that GetSortName moves behind the name, so with the default "The Beatles" becomes
    ''' "Beatles, The". Results are cached in sortNameLookup, so a changed list applies only to
    ''' names not yet looked up, or after ResetComparableNames.
    ''' </summary>
    Public Shared SortFunctionIgnorePrefixes As String() = New String() {"The "}
    ''' <summary>
    ''' Cache from raw name to GetSortName's result. It uses the default case-sensitive comparer and
    ''' is guarded by locking the dictionary itself.
    ''' </summary>
    Private Shared ReadOnly sortNameLookup As New Dictionary(Of String, String)(5)

    Private Shared ReadOnly comparer As New MediaFileComparer
    ''' <summary>
    ''' Indexed by the tag code's numeric value. The bound 181 gives 182 slots, 0 through 181, and
    ''' the shared constructor fills all of them.
    ''' </summary>
    Private Shared ReadOnly comparerJumpTable(181) As MediaFileComparerDelegate

#Region "Constructors"
    Private Sub New()
    End Sub
    ''' <summary>
    ''' The comparison delegate is resolved once here, so Compare does no lookup per call. This
    ''' overload sorts ascending.
    ''' </summary>
    Public Sub New(sortingField As TagCode)
        Me.sortingField = sortingField
        Me.sortingOrder = SortOrder.Ascending
        Me.sortingFieldComparer = GetComparerDelegate(sortingField)

    End Sub
    Public Sub New(sortingField As TagCode, sortingOrder As SortOrder)
        Me.sortingField = sortingField
        Me.sortingOrder = sortingOrder
        Me.sortingFieldComparer = GetComparerDelegate(sortingField)
    End Sub
#End Region

    Public Shared Function GetDefaultComparerDelegate() As MediaFileComparerDelegate
        Return AddressOf DefaultComparer
    End Function
    ''' <summary>
    ''' Codes in the listed ranges are first checked for a Date or Number data type and routed to
    ''' DateComparer or NumberComparer. Any other data type, and every code outside those ranges,
    ''' falls through to the table. CByte throws for a code above 255, and a code above 181 is past
    ''' the end of the table.
    ''' </summary>
    Public Shared Function GetComparerDelegate(sortingField As TagCode) As MediaFileComparerDelegate
        Select Case CByte(sortingField)
            Case 46 To 50, 96 To 99, 128 To 134, 109 To 113, 122 To 125, 135 To 141, 149 To 157
                Select Case Fields.GetDataType(sortingField)
                    Case DataType.Date : Return AddressOf DateComparer
                    Case DataType.Number : Return AddressOf NumberComparer
                End Select
        End Select
        Return comparerJumpTable(CByte(sortingField))
    End Function
    ''' <summary>
    ''' Descending order is simply the negated ascending result, so ties stay 0 and keep whatever
    ''' order the sort gives equal items.
    ''' </summary>
    Public Overrides Function Compare(file1 As MediaFile, file2 As MediaFile) As Integer
        Dim value As Integer = sortingFieldComparer(file1, file2, sortingField)
        Return If(sortingOrder = SortOrder.Ascending, value, -value)
    End Function

    ''' <summary>
    ''' StrCmpLogicalW compares digit runs by numeric value, so "Track 2" sorts before "Track 10".
    ''' </summary>
    Private Shared Function DefaultComparer(file1 As MediaFile, file2 As MediaFile, sortingField As TagCode) As Int32
        Return Win32.StrCmpLogicalW(file1(sortingField), file2(sortingField))
    End Function

    ''' <summary>
    ''' CInt(True) is -1 in Visual Basic. A ticked file against an unticked one therefore gives -1 -
    ''' 0 = -1, and ticked files come first in ascending order.
    ''' </summary>
    Private Shared Function FileTickedComparer(file1 As MediaFile, file2 As MediaFile, sortingField As TagCode) As Int32
        Return CInt(file1.IsTicked) - CInt(file2.IsTicked)
    End Function
    Private Shared Function VirtualFieldComparer(file1 As MediaFile, file2 As MediaFile, sortingField As TagCode) As Int32
        ' Virtual tag values are read with -1 as the second argument and compared in the same
        ' logical order as DefaultComparer.
        Return Win32.StrCmpLogicalW(file1.VirtualTags(sortingField, -1), file2.VirtualTags(sortingField, -1))
    End Function

    Private Shared Function ComposerComparer(file1 As MediaFile, file2 As MediaFile, sortingField As TagCode) As Integer
        ' Both composer names pass through GetComparableComposerName. What gets compared is
        ' therefore a composer-specific or artist sort mapping, or else the prefix-stripped form,
        ' in the current culture ignoring case.
        Return [String].Compare(GetComparableComposerName(file1.GetTagValue(TagCode.Composer)), GetComparableComposerName(file2.GetTagValue(TagCode.Composer)), StringComparison.CurrentCultureIgnoreCase)
    End Function

    ''' <summary>
    ''' Compares two names after stripping leading IgnoreNameChars and any IgnoreNamePrefixes from
    ''' each. windowsSort picks the logical numeric comparison instead of the culture comparison.
    ''' Example with prefixes {"The "}: "The Beatles" against "Beatles" strips to equal text, and
    ''' because only the first name lost a prefix the result is 1, so the bare name sorts first.
    ''' </summary>
    Public Shared Function CompareNames(name1 As String, name2 As String, Optional ByVal windowsSort As Boolean = False) As Integer
        ' These flags record whether each name lost anything; they are used to break ties at the
        ' end.
        Dim firstName As Boolean = False
        Dim secondName As Boolean = False

        ' Each pass strips leading characters, then removes at most one prefix from one of the
        ' names and restarts. Stacked prefixes such as "The The " are therefore removed one at a
        ' time. The loop ends on the first pass where no prefix matches either name.
        While True
            If IgnoreNameChars IsNot Nothing Then
                While (name1.Length > 0) AndAlso (IgnoreNameChars.IndexOf(name1(0)) <> -1)
                    firstName = True
                    name1 = name1.Substring(1)
                End While
                While (name2.Length > 0) AndAlso (IgnoreNameChars.IndexOf(name2(0)) <> -1)
                    secondName = True
                    name2 = name2.Substring(1)
                End While
            End If

            Dim i As Integer = 0
            While (i < IgnoreNamePrefixes.Length)
                ' Within one pass name1 is tested before name2 for the same prefix. The other name
                ' is handled on a later pass.
                If name1.StartsWith(IgnoreNamePrefixes(i), StringComparison.OrdinalIgnoreCase) Then
                    firstName = True
                    name1 = name1.Substring(IgnoreNamePrefixes(i).Length)
                    GoTo Loop1
                ElseIf name2.StartsWith(IgnoreNamePrefixes(i), StringComparison.OrdinalIgnoreCase) Then
                    secondName = True
                    name2 = name2.Substring(IgnoreNamePrefixes(i).Length)
                    GoTo Loop1
                End If
                i += 1
            End While

            ' Reached only when no prefix matched on this pass.
            Exit While
Loop1:
        End While

        Dim value As Integer = If(windowsSort, Win32.StrCmpLogicalW(name1, name2), [String].Compare(name1, name2, StringComparison.CurrentCultureIgnoreCase))

        ' Only a tie on the stripped text is changed. If exactly one name was stripped, it sorts
        ' after the other; if both or neither were, the tie stays 0.
        Return If((value = 0) AndAlso (firstName Xor secondName), If(firstName, 1, -1), value)
    End Function


    Private Shared Function UrlComparer(file1 As MediaFile, file2 As MediaFile, sortingField As TagCode) As Int32
        Return Win32.StrCmpLogicalW(CStr(file1.Url), CStr(file2.Url))
    End Function
    ''' <summary>
    ''' Compares only the folder part, the text before the last backslash: "C:\Music\a.mp3" gives
    ''' "C:\Music". A location with no backslash is compared whole, and files in the same folder
    ''' compare equal.
    ''' </summary>
    Private Shared Function PathComparer(file1 As MediaFile, file2 As MediaFile, sortingField As TagCode) As Int32
        Dim folderEndIndex1 As Integer = file1.Url.Location.LastIndexOf("\"c)
        If folderEndIndex1 = -1 Then folderEndIndex1 = file1.Url.Location.Length
        Dim folderEndIndex2 As Integer = file2.Url.Location.LastIndexOf("\"c)
        If folderEndIndex2 = -1 Then folderEndIndex2 = file2.Url.Location.Length

        Return Win32.StrCmpLogicalW(file1.Url.Location.Substring(0, folderEndIndex1), file2.Url.Location.Substring(0, folderEndIndex2))
    End Function
    Private Shared Function FilenameComparer(file1 As MediaFile, file2 As MediaFile, sortingField As TagCode) As Int32
        Return Win32.StrCmpLogicalW(file1.Url.Filename, file2.Url.Filename)
    End Function

    Private Shared Function DateComparer(file1 As MediaFile, file2 As MediaFile, sortingField As TagCode) As Integer
        Dim date1 As DateTime
        Dim date2 As DateTime
        Select Case sortingField
            Case TagCode.FileLastPlayed : date1 = file1.DateLastPlayed : date2 = file2.DateLastPlayed
            ' Integer division turns ticks into a count of whole hours, which is then used as a
            ' tick value. Ordering is kept, but files added within the same clock hour, such as
            ' 10:05 and 10:55 on one day, compare equal.
            Case TagCode.FileDateAdded : date1 = New DateTime(file1.DateAdded.Ticks \ TimeSpan.TicksPerHour) : date2 = New DateTime(file2.DateAdded.Ticks \ TimeSpan.TicksPerHour)
            Case TagCode.FileDateModified : date1 = file1.DateModified : date2 = file2.DateModified
            Case TagCode.EpisodeDate
                ' Podcast episodes supply a typed date; other files parse the tag text.
                If Not TypeOf file1 Is PodcastEpisode Then
                    Dim parsedDate As DateTime
                    Dim parsedYear As Int32
                    ' If a full date does not parse, a bare integer from 1 to 9999 is taken as January
                    ' 1 of that year. Otherwise the value stays DateTime.MinValue and sorts first.
                    If Not DateTime.TryParse(file1(TagCode.EpisodeDate), parsedDate) AndAlso Int32.TryParse(file1(TagCode.EpisodeDate), parsedYear) AndAlso parsedYear > 0 AndAlso parsedYear <= 9999 Then parsedDate = New DateTime(parsedYear, 1, 1)
                    date1 = parsedDate
                Else
                    date1 = DirectCast(file1, PodcastEpisode).EpisodeDate
                End If

                If Not TypeOf file2 Is PodcastEpisode Then
                    Dim parsedDate As DateTime
                    Dim parsedYear As Int32
                    If Not DateTime.TryParse(file2(TagCode.EpisodeDate), parsedDate) AndAlso Int32.TryParse(file2(TagCode.EpisodeDate), parsedYear) AndAlso parsedYear > 0 AndAlso parsedYear <= 9999 Then parsedDate = New DateTime(parsedYear, 1, 1)
                    date2 = parsedDate
                Else
                    date2 = DirectCast(file2, PodcastEpisode).EpisodeDate
                End If
            ' Codes reach this branch only through GetComparerDelegate's Date data-type route.
            ' Their tag text is compared with CompareDates.
            Case Else
                Return CompareDates(file1(sortingField), file2(sortingField))
        End Select

        ' An explicit three-way result is returned instead of a tick difference, which would not
        ' fit in an Int32.
        Return If(date1 = date2, 0, If(date1 < date2, -1, 1))
    End Function
    ''' <summary>
    ''' Parses two tag strings as dates and returns -1, 0 or 1. Text that does not parse becomes
    ''' DateTime.MinValue, so empty or invalid values sort before every real date and tie with each
    ''' other.
    ''' </summary>
    Public Shared Function CompareDates(value1 As String, value2 As String) As Integer
        Dim date1 As DateTime
        Dim date2 As DateTime

        ' A four-character value is read as a year, so "1999" becomes 1999-01-01. Four characters
        ' that are not an integer, or a year below 1, give MinValue. New DateTime throws for years outside 1 to 9999.
        If value1.Length = 4 Then
            Dim parsedYear As Int32
            If Not Int32.TryParse(value1, parsedYear) OrElse parsedYear < 1 Then
                date1 = DateTime.MinValue
            Else
                date1 = New DateTime(parsedYear, 1, 1)
            End If
        Else
            If Not DateTime.TryParse(value1, date1) Then date1 = DateTime.MinValue
        End If

        If value2.Length = 4 Then
            Dim parsedYear As Int32
            If Not Int32.TryParse(value2, parsedYear) OrElse parsedYear < 1 Then
                date2 = DateTime.MinValue
            Else
                date2 = New DateTime(parsedYear, 1, 1)
            End If
        Else
            If Not DateTime.TryParse(value2, date2) Then date2 = DateTime.MinValue
        End If

        Return If(date1 = date2, 0, If(date1 < date2, -1, 1))
    End Function
    Private Shared Function YearComparer(file1 As MediaFile, file2 As MediaFile, sortingField As TagCode) As Int32
        ' For AlbumAndYear the album order decides first, and year only breaks ties within the
        ' same album name.
        If sortingField = TagCode.AlbumAndYear Then
            Dim albumResult As Int32 = MediaFile.CompareAlbumSortField(file1, file2, TagCode.Album)
            If albumResult <> 0 Then Return albumResult
        End If

        Return MediaFile.CompareYearSortField(file1, file2)
    End Function
    Private Shared Function DurationComparer(file1 As MediaFile, file2 As MediaFile, sortingField As TagCode) As Int32
        ' The millisecond difference carries the order directly: 3000 ms against 4500 ms gives
        ' -1500.
        Return file1.DurationAdjusted.MilliSeconds - file2.DurationAdjusted.MilliSeconds
    End Function
    Private Shared Function RatingComparer(file1 As MediaFile, file2 As MediaFile, sortingField As TagCode) As Int32
        Return file1.Rating - file2.Rating
    End Function
    Private Shared Function QualityComparer(file1 As MediaFile, file2 As MediaFile, sortingField As TagCode) As Int32
        Return StringHelper.CompareQualityStrings(file1(TagCode.Quality), file2(TagCode.Quality))
    End Function
    ''' <summary>
    ''' Long sizes are compared rather than subtracted, because their difference could exceed the
    ''' Int32 result.
    ''' </summary>
    Private Shared Function FileSizeComparer(file1 As MediaFile, file2 As MediaFile, sortingField As TagCode) As Int32
        Dim value1 As Long = file1.FileSizeAdjusted
        Dim value2 As Long = file2.FileSizeAdjusted
        Return If(value1 = value2, 0, If(value1 > value2, 1, -1))
    End Function
    Private Shared Function BitrateComparer(file1 As MediaFile, file2 As MediaFile, sortingField As TagCode) As Int32
        Return CShort(CInt(file1.Bitrate.Value) - CInt(file2.Bitrate.Value))
    End Function
    Private Shared Function NumberComparer(file1 As MediaFile, file2 As MediaFile, sortingField As TagCode) As Integer
        ' Number fields compare as text in logical order, so "9" sorts before "10" without parsing
        ' to a numeric type.
        Return Win32.StrCmpLogicalW(file1(sortingField), file2(sortingField))
    End Function
    Private Shared Function PlayCountComparer(file1 As MediaFile, file2 As MediaFile, sortingField As TagCode) As Int32
        ' Counts are compared as unsigned values after an equality shortcut, giving -1, 0 or 1.
        Return If(file1.PlayCount = file2.PlayCount, 0, If(CUInt(file1.PlayCount) > CUInt(file2.PlayCount), 1, -1))
    End Function


    ''' <summary>
    ''' Numeric track or disc numbers are used when both are non-negative and differ, so 3 against
    ''' 12 gives -9. Equal numbers, or a negative number on either side, fall through to a logical
    ''' comparison of the tag text.
    ''' </summary>
    Private Shared Function TrackNoComparer(file1 As MediaFile, file2 As MediaFile, sortingField As TagCode) As Int32
        If sortingField = TagCode.DiscNo Then
            Dim value As Int32 = file1.discNumber - file2.discNumber
            If value <> 0 AndAlso file1.discNumber >= 0 AndAlso file2.discNumber >= 0 Then Return value
        Else
            Dim value As Int32 = file1.trackNumber - file2.trackNumber
            If value <> 0 AndAlso file1.trackNumber >= 0 AndAlso file2.trackNumber >= 0 Then Return value
        End If

        Return Win32.StrCmpLogicalW(file1(sortingField), file2(sortingField))
    End Function
    ''' <summary>
    ''' Orders by disc first and then by track. Each level uses the numeric difference when both
    ''' numbers are non-negative, and otherwise the logical comparison of the tag text. Example:
    ''' disc 1 track 10 against disc 2 track 1 returns 1 - 2 = -1 at the disc level.
    ''' </summary>
    Private Shared Function DiscAndTrackNoComparer(file1 As MediaFile, file2 As MediaFile, sortingField As TagCode) As Int32
        If file1.discNumber >= 0 AndAlso file2.discNumber >= 0 Then
            Dim value As Int32 = file1.discNumber - file2.discNumber
            If value <> 0 Then Return value
        Else
            Dim value As Int32 = Win32.StrCmpLogicalW(file1(TagCode.DiscNo), file2(TagCode.DiscNo))
            If value <> 0 Then Return value
        End If

        If file1.trackNumber >= 0 AndAlso file2.trackNumber >= 0 Then
            Return file1.trackNumber - file2.trackNumber
        Else
            Return Win32.StrCmpLogicalW(file1(TagCode.TrackNo), file2(TagCode.TrackNo))
        End If
    End Function
    Private Shared Function AlbumTrackCountComparer(file1 As MediaFile, file2 As MediaFile, sortingField As TagCode) As Int32
        ' A file with no album counts as a single-track album. Others use the library's count for
        ' their album id, and the difference is returned.
        Return If(Not file1.AlbumHasValue, 1, Library.Stats.AlbumTrackCount(file1.AlbumUniqueId)) - If(Not file2.AlbumHasValue, 1, Library.Stats.AlbumTrackCount(file2.AlbumUniqueId))
    End Function
    Private Shared Function AlbumDurationComparer(file1 As MediaFile, file2 As MediaFile, sortingField As TagCode) As Int32
        ' Without an album, a file's own duration stands in for the album duration.
        Return If(Not file1.AlbumHasValue, file1.DurationAdjusted.MilliSeconds, Library.Stats.AlbumDuration(file1.AlbumUniqueId).MilliSeconds) - If(Not file2.AlbumHasValue, file2.DurationAdjusted.MilliSeconds, Library.Stats.AlbumDuration(file2.AlbumUniqueId).MilliSeconds)
    End Function
    Private Shared Function AlbumDateAddedComparer(file1 As MediaFile, file2 As MediaFile, sortingField As TagCode) As Int32
        ' Tick differences are Int64, so they are reduced to -1, 0 or 1 rather than returned.
        ' Files without an album use their own date added.
        Dim value As Int64 = If(Not file1.AlbumHasValue, file1.DateAdded.Ticks, Library.Stats.AlbumDateAdded(file1.AlbumUniqueId).Ticks) - If(Not file2.AlbumHasValue, file2.DateAdded.Ticks, Library.Stats.AlbumDateAdded(file2.AlbumUniqueId).Ticks)
        Return If(value = 0, 0, If(value < 0, -1, 1))
    End Function
    Private Shared Function AlbumLastPlayedComparer(file1 As MediaFile, file2 As MediaFile, sortingField As TagCode) As Int32
        ' Uses the same approach with last-played dates, falling back to the file's own date.
        Dim value As Int64 = If(Not file1.AlbumHasValue, file1.DateLastPlayed.Ticks, Library.Stats.AlbumDateLastPlayed(file1.AlbumUniqueId).Ticks) - If(Not file2.AlbumHasValue, file2.DateLastPlayed.Ticks, Library.Stats.AlbumDateLastPlayed(file2.AlbumUniqueId).Ticks)
        Return If(value = 0, 0, If(value < 0, -1, 1))
    End Function
    Private Shared Function ArtistTrackCountComparer(file1 As MediaFile, file2 As MediaFile, sortingField As TagCode) As Int32
        ' Tracks are grouped by their Artist tag text for the count.
        Return Library.Stats.ArtistTrackCount(file1(TagCode.Artist)) - Library.Stats.ArtistTrackCount(file2(TagCode.Artist))
    End Function

    Private Shared Function ReplayGainComparer(file1 As MediaFile, file2 As MediaFile, sortingField As TagCode) As Int32
        Dim replayGain1 As Double
        Dim replayGain2 As Double
        ' A zero adjustment that comes from empty ReplayGain data is replaced by -100 dB. Files
        ' with no gain value then sort below any real value instead of tying with a true 0 dB.
        If sortingField = TagCode.ReplayGainTrack Then
            replayGain1 = file1.GetReplayGainValues(GainType.Track).AdjustmentDb
            If replayGain1 = 0 AndAlso file1.GetReplayGainValues(GainType.Track).IsEmpty Then replayGain1 = -100

            replayGain2 = file2.GetReplayGainValues(GainType.Track).AdjustmentDb
            If replayGain2 = 0 AndAlso file2.GetReplayGainValues(GainType.Track).IsEmpty Then replayGain2 = -100
        Else
            replayGain1 = file1.GetReplayGainValues(GainType.Album).AdjustmentDb
            If replayGain1 = 0 AndAlso file1.GetReplayGainValues(GainType.Album).IsEmpty Then replayGain1 = -100

            replayGain2 = file2.GetReplayGainValues(GainType.Album).AdjustmentDb
            If replayGain2 = 0 AndAlso file2.GetReplayGainValues(GainType.Album).IsEmpty Then replayGain2 = -100
        End If
        ' Scaling by 10000 before rounding keeps small differences: -6.5 against -7.25 gives 0.75
        ' * 10000 = 7500. Differences below 0.00005 dB round to 0.
        Return CInt((replayGain1 - replayGain2) * 10000)
    End Function
#Region "Name Comparison Resource"
    ''' <summary>
    ''' Guards the four mapping dictionaries and comparableValueLookup; sortNameLookup has its own
    ''' lock.
    ''' </summary>
    Private Shared ReadOnly resourceLock As New Object
    ''' <summary>
    ''' Clears both caches, then moves entries so that the live artistSortMapping and
    ''' albumSortMapping hold mappings only while sort tags are enabled. With DisableSortAsTags set,
    ''' their entries are parked in the Disabled dictionaries and the live ones emptied; clearing
    ''' the setting moves them back. The TryGet and GetComparable lookups read only the live
    ''' dictionaries.
    ''' </summary>
    Public Shared Sub ResetComparableNames()
        ' The two locks are taken one after the other and never nested.
        SyncLock sortNameLookup
            sortNameLookup.Clear()
        End SyncLock
        SyncLock resourceLock
            comparableValueLookup.Clear()
            If MusicBee.Settings.GuiSettings.Sort.DisableSortAsTags Then
                For Each kv As KeyValuePair(Of String, String) In artistSortMapping
                    ' Indexer assignment lets a moved value overwrite a parked entry with the same
                    ' key.
                    artistSortDisabled(kv.Key) = kv.Value
                Next kv
                artistSortMapping.Clear()

                For Each kv As KeyValuePair(Of String, String) In albumSortMapping
                    albumSortDisabled(kv.Key) = kv.Value
                Next kv
                albumSortMapping.Clear()
            Else
                For Each kv As KeyValuePair(Of String, String) In artistSortDisabled
                    artistSortMapping(kv.Key) = kv.Value
                Next kv
                artistSortDisabled.Clear()

                For Each kv As KeyValuePair(Of String, String) In albumSortDisabled
                    albumSortMapping(kv.Key) = kv.Value
                Next kv
                albumSortDisabled.Clear()
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Returns a snapshot array of the given mapping, or of whichever shared artist dictionary is
    ''' active for the current setting. An empty mapping gives a zero-length array because the bound
    ''' is -1.
    ''' </summary>
    Public Shared Function GetArtistSortMapping(Optional ByVal customMapping As Dictionary(Of String, String) = Nothing) As KeyValuePair(Of String, String)()
        SyncLock resourceLock
            Dim mapping As Dictionary(Of String, String) = If(customMapping IsNot Nothing, customMapping, If(MusicBee.Settings.GuiSettings.Sort.DisableSortAsTags, artistSortDisabled, artistSortMapping))

            Dim result(mapping.Count - 1) As KeyValuePair(Of String, String)
            Dim i As Integer = 0
            For Each kv As KeyValuePair(Of String, String) In mapping
                result(i) = kv
                i += 1
            Next

            Return result
        End SyncLock
    End Function
    Public Shared Function GetAlbumSortMapping() As KeyValuePair(Of String, String)()
        SyncLock resourceLock
            Dim mapping As Dictionary(Of String, String) = If(MusicBee.Settings.GuiSettings.Sort.DisableSortAsTags, albumSortDisabled, albumSortMapping)

            Dim result(mapping.Count - 1) As KeyValuePair(Of String, String)
            Dim i As Integer = 0
            For Each kv As KeyValuePair(Of String, String) In mapping
                result(i) = kv
                i += 1
            Next

            Return result
        End SyncLock
    End Function
    ''' <summary>
    ''' The copy keeps case-insensitive keys, so callers can edit it without touching the shared
    ''' dictionary or taking the lock.
    ''' </summary>
    Public Shared Function GetCloneArtistSortMapping() As Dictionary(Of String, String)
        SyncLock resourceLock
            Return New Dictionary(Of String, String)(If(MusicBee.Settings.GuiSettings.Sort.DisableSortAsTags, artistSortDisabled, artistSortMapping), StringComparer.OrdinalIgnoreCase)
        End SyncLock
    End Function
    ''' <summary>
    ''' Replaces the whole active dictionary with the given pairs, and a repeated key keeps its last
    ''' value. Cached comparable names are not cleared here, only by ResetComparableNames.
    ''' </summary>
    Public Shared Sub SetArtistSortMapping(values() As KeyValuePair(Of String, String))
        SyncLock resourceLock
            Dim activeMapping As Dictionary(Of String, String) = If(MusicBee.Settings.GuiSettings.Sort.DisableSortAsTags, artistSortDisabled, artistSortMapping)

            activeMapping.Clear()
            For Each kv As KeyValuePair(Of String, String) In values
                activeMapping(kv.Key) = kv.Value
            Next kv
        End SyncLock
    End Sub
    Public Shared Sub SetAlbumSortMapping(values() As KeyValuePair(Of String, String))
        SyncLock resourceLock
            Dim activeMapping As Dictionary(Of String, String) = If(MusicBee.Settings.GuiSettings.Sort.DisableSortAsTags, albumSortDisabled, albumSortMapping)

            activeMapping.Clear()
            For Each kv As KeyValuePair(Of String, String) In values
                activeMapping(kv.Key) = kv.Value
            Next kv
        End SyncLock
    End Sub

    ''' <summary>
    ''' Reads only the live dictionary, which ResetComparableNames empties while sort tags are
    ''' disabled, so lookups find nothing in that state.
    ''' </summary>
    Public Shared Function TryGetArtistSortMapping(name As String, ByRef value As String) As Boolean
        SyncLock resourceLock
            Return artistSortMapping.TryGetValue(name, value)
        End SyncLock
    End Function
    ''' <summary>
    ''' Whether name has an entry in the given mapping, or in the shared artist mapping when none is
    ''' given.
    ''' </summary>
    Public Shared Function IsMapped(name As String, mapping As Dictionary(Of String, String)) As Boolean
        If mapping IsNot Nothing Then Return mapping.ContainsKey(name)
        SyncLock resourceLock
            Return artistSortMapping.ContainsKey(name)
        End SyncLock
    End Function
    ''' <summary>
    ''' A composer-specific entry, stored under the "composer:" key prefix, wins over the plain
    ''' artist entry for the same name.
    ''' </summary>
    Public Shared Function TryGetComposerSortMapping(name As String, ByRef value As String) As Boolean
        SyncLock resourceLock
            Return If(artistSortMapping.TryGetValue("composer:" & name, value), True, artistSortMapping.TryGetValue(name, value))
        End SyncLock
    End Function
    Public Shared Function TryGetAlbumSortMapping(name As String, ByRef value As String) As Boolean
        SyncLock resourceLock
            Return albumSortMapping.TryGetValue(name, value)
        End SyncLock
    End Function

    ''' <summary>
    ''' Learns sort mappings from a file's own custom sort values for the given fields, by default
    ''' Artist, AlbumArtist, Composer and Album. It writes into the live or parked dictionaries
    ''' according to the current setting. With allowUpdate an existing entry is overwritten, or
    ''' removed for an empty sort value; without it, entries are only added when missing.
    ''' </summary>
    Public Shared Sub UpdateSortMapping(file As MediaFile, allowUpdate As Boolean, Optional ByVal fields() As TagCode = Nothing)
        If fields Is Nothing Then fields = New TagCode() {TagCode.Artist, TagCode.AlbumArtist, TagCode.Composer, TagCode.Album}
        SyncLock resourceLock
            Dim targetMapping As Dictionary(Of String, String)
            Dim targetMappingAlbum As Dictionary(Of String, String)

            If MusicBee.Settings.GuiSettings.Sort.DisableSortAsTags Then
                targetMapping = artistSortDisabled
                targetMappingAlbum = albumSortDisabled
            Else
                targetMapping = artistSortMapping
                targetMappingAlbum = albumSortMapping
            End If

            For Each field As TagCode In fields
                Dim originalValue As String = file.GetTagValue(field)
                Dim sortValue As String = file.CustomSortValue(field)

                ' Skipped cases are a compilation or "Various Artists" value on either side, an
                ' empty tag value, and a sort value equal to the tag value ignoring case, since
                ' such a mapping would change nothing.
                If String.Compare(originalValue, MusicBee.Settings.AlbumGroupingOptions.CompilationValue, StringComparison.OrdinalIgnoreCase) <> 0 AndAlso
                    String.Compare(originalValue, "Various Artists", StringComparison.OrdinalIgnoreCase) <> 0 AndAlso
                    String.Compare(sortValue, MusicBee.Settings.AlbumGroupingOptions.CompilationValue, StringComparison.OrdinalIgnoreCase) <> 0 AndAlso
                    String.Compare(sortValue, "Various Artists", StringComparison.OrdinalIgnoreCase) <> 0 AndAlso
                    (originalValue.Length > 0) AndAlso (String.Compare(originalValue, sortValue, StringComparison.OrdinalIgnoreCase) <> 0) Then

                    If field = TagCode.Album Then
                        If [String].IsNullOrEmpty(sortValue) Then
                            If allowUpdate Then targetMappingAlbum.Remove(originalValue)
                        Else
                            If allowUpdate OrElse Not targetMappingAlbum.ContainsKey(originalValue) Then
                                targetMappingAlbum(originalValue) = sortValue
                            End If
                        End If
                    Else
                        ' When the composer is also the file's artist or tagged album artist, its
                        ' mapping goes under a "composer:" key so it does not replace the artist's
                        ' own mapping. Example: Artist and Composer both "Bach", with composer
                        ' sort "Bach, J. S.", store the key "composer:Bach". Otherwise an allowed
                        ' update drops any earlier composer-specific key for the name.
                        If field = TagCode.Composer AndAlso ((String.Compare(file(TagCode.Artist), originalValue, StringComparison.OrdinalIgnoreCase) = 0) OrElse (String.Compare(file(TagCode.AlbumArtistTagged), originalValue, StringComparison.OrdinalIgnoreCase) = 0)) Then
                            originalValue = "composer:" & originalValue
                        ElseIf allowUpdate AndAlso field = TagCode.Composer Then
                            targetMapping.Remove("composer:" & originalValue)
                        End If

                        If [String].IsNullOrEmpty(sortValue) Then
                            If allowUpdate Then targetMapping.Remove(originalValue)
                        Else
                            If allowUpdate OrElse Not targetMapping.ContainsKey(originalValue) Then
                                targetMapping(originalValue) = sortValue
                            End If
                        End If
                    End If
                End If
            Next field
        End SyncLock
    End Sub

    Private Shared ReadOnly artistSortDisabled As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly artistSortMapping As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly albumSortDisabled As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly albumSortMapping As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' True for the six tag codes whose values go through name sorting.
    ''' </summary>
    Public Shared Function IsNameSortingField([field] As TagCode) As Boolean
        Select Case [field]
            Case TagCode.AlbumArtist, TagCode.Artist, TagCode.Composer, TagCode.Album, TagCode.OriginalArtist, TagCode.Title
                Return True
            Case Else : Return False
        End Select
    End Function
    ''' <summary>
    ''' Resolution order is the artist sort mapping, then the cache, then a fresh
    ''' ConvertToComparableName result that is cached. Mapped values are never cached, so a mapping
    ''' always wins over a cached conversion.
    ''' </summary>
    Public Shared Function GetComparableArtistName(name As String) As String
        SyncLock resourceLock
            Dim comparableName As String = Nothing
            If Not artistSortMapping.TryGetValue(name, comparableName) AndAlso Not comparableValueLookup.TryGetValue(name, comparableName) Then
                comparableName = ConvertToComparableName(name)
                comparableValueLookup.Add(name, comparableName)
            End If
            Return comparableName
        End SyncLock
    End Function
    Public Shared Function GetComparableComposerName(name As String) As String
        SyncLock resourceLock
            Dim comparableName As String = Nothing
            ' Tries the composer-specific key, then the plain artist mapping, then the shared
            ' cache.
            If Not artistSortMapping.TryGetValue("composer:" & name, comparableName) AndAlso Not artistSortMapping.TryGetValue(name, comparableName) AndAlso Not comparableValueLookup.TryGetValue(name, comparableName) Then
                comparableName = ConvertToComparableName(name)
                comparableValueLookup.Add(name, comparableName)
            End If
            Return comparableName
        End SyncLock
    End Function
    Public Shared Function GetComparableAlbumName(name As String) As String
        SyncLock resourceLock
            Dim comparableName As String = Nothing
            ' Albums use the album mapping. The conversion cache is shared with artist and
            ' composer names because ConvertToComparableName depends only on the text.
            If Not albumSortMapping.TryGetValue(name, comparableName) AndAlso Not comparableValueLookup.TryGetValue(name, comparableName) Then
                comparableName = ConvertToComparableName(name)
                comparableValueLookup.Add(name, comparableName)
            End If
            Return comparableName
        End SyncLock
    End Function
#End Region
#Region "Name Comparison"
    ''' <summary>
    ''' Case-insensitive, so names that differ only in case share one cached entry and get the
    ''' conversion of whichever spelling was cached first.
    ''' </summary>
    Private Shared ReadOnly comparableValueLookup As New Dictionary(Of String, String)(3370, StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Each thread gets its own builder, created on first use in GetSortName, so the buffer is
    ''' never shared between threads.
    ''' </summary>
    <ThreadStatic()> _
    Private Shared sortNameBuffer As StringBuilder

    ''' <summary>
    ''' Uses the same caching as the GetComparable name functions, without any sort mapping.
    ''' </summary>
    Public Shared Function GetComparableValue(name As String) As String
        SyncLock resourceLock
            Dim returnValue As String = Nothing
            If comparableValueLookup.TryGetValue(name, returnValue) = False Then
                returnValue = ConvertToComparableName(name)
                comparableValueLookup.Add(name, returnValue)
            End If
            Return returnValue
        End SyncLock
    End Function
    ''' <summary>
    ''' Strips leading IgnoreNameChars and moves each matching IgnoreNamePrefixes entry to the end
    ''' after two spaces, restarting after each move. With prefixes {"The "}, "The Beatles" becomes
    ''' "Beatles  The ", which sorts among the B names. The name "The The" is returned unchanged.
    ''' </summary>
    Private Shared Function ConvertToComparableName(name As String) As String
        If [String].Compare(name, "The The", StringComparison.OrdinalIgnoreCase) = 0 Then Return name
        While True
            If IgnoreNameChars IsNot Nothing Then
                While (name.Length > 0) AndAlso (IgnoreNameChars.IndexOf(name(0)) <> -1)
                    name = name.Substring(1)
                End While
            End If

            Dim i As Integer = 0
            While (i < IgnoreNamePrefixes.Length)
                If name.StartsWith(IgnoreNamePrefixes(i), StringComparison.OrdinalIgnoreCase) Then
                    ' The two spaces keep the moved prefix apart from the rest of the name.
                    name = name.Substring(IgnoreNamePrefixes(i).Length) & "  " & IgnoreNamePrefixes(i)
                    GoTo Loop1
                End If
                i += 1
            End While

            Exit While
Loop1:
        End While

        Return name
    End Function
#Region "SortName"
    ''' <summary>
    ''' Results are cached per exact name. Each SortFunctionIgnorePrefixes entry in turn is tested
    ''' against the current result. On a match the code takes the rest of the name, trims spaces at
    ''' both ends, appends ", " and the prefix, then trims trailing spaces, so "The  Beatles "
    ''' becomes "Beatles, The".
    ''' </summary>
    Public Shared Function GetSortName(ByVal name As String) As String
        Const tagBufferInitialLength As Int32 = 256

        SyncLock sortNameLookup
            Dim sortName As String = Nothing
            If sortNameLookup.TryGetValue(name, sortName) Then Return sortName

            sortName = name
            Dim i As Int32 = 0
            While i < SortFunctionIgnorePrefixes.Length
                If sortName.StartsWith(SortFunctionIgnorePrefixes(i), StringComparison.OrdinalIgnoreCase) Then
                    Dim builder = sortNameBuffer
                    If builder Is Nothing Then
                        builder = New StringBuilder(tagBufferInitialLength)
                        sortNameBuffer = builder
                    End If
                    ' The thread's buffer is reused, so it is emptied before each build.
                    builder.Length = 0
                    builder.Append(sortName.Substring(SortFunctionIgnorePrefixes(i).Length))
                    Dim startIndex As Int32 = 0
                    While startIndex < builder.Length AndAlso builder(startIndex) = " "c
                        startIndex += 1
                    End While
                    If startIndex > 0 Then builder.Remove(0, startIndex)
                    startIndex = builder.Length - 1
                    While startIndex >= 0 AndAlso builder(startIndex) = " "c
                        startIndex -= 1
                    End While
                    builder.Length = startIndex + 1
                    builder.Append(", ")
                    builder.Append(SortFunctionIgnorePrefixes(i))
                    startIndex = builder.Length - 1
                    While startIndex >= 0 AndAlso builder(startIndex) = " "c
                        startIndex -= 1
                    End While
                    builder.Length = startIndex + 1
                    sortName = builder.ToString()
                End If
                i += 1
            End While

            ' Add cannot meet a duplicate key here, because the lookup above missed under the same
            ' lock.
            sortNameLookup.Add(name, sortName)
            Return sortName
        End SyncLock
    End Function
#End Region
#End Region

    Public Shared Function CompareDiscAndTrackNo(file1 As MediaFile, file2 As MediaFile) As Integer
        ' DiscAndTrackNoComparer ignores the field argument, so TagCode.None is passed.
        Return DiscAndTrackNoComparer(file1, file2, TagCode.None)
    End Function

    ''' <summary>
    ''' These fields are set only by the public constructors.
    ''' </summary>
    Private sortingField As TagCode
    Private sortingOrder As SortOrder
    Private sortingFieldComparer As MediaFileComparerDelegate

    ''' <summary>
    ''' Runs once and fills every slot from 0 through 181, and codes without a specific comparer get
    ''' DefaultComparer. Select Case takes the first matching case, so a code named earlier is not
    ''' overridden by the numeric ranges later in the list.
    ''' </summary>
    Shared Sub New()
        For i As Int32 = 0 To 181
            Select Case i
                Case TagCode.Artist : comparerJumpTable(i) = New MediaFileComparerDelegate(AddressOf MediaFile.CompareArtistSortField)
                Case TagCode.AlbumArtist : comparerJumpTable(i) = New MediaFileComparerDelegate(AddressOf MediaFile.CompareAlbumArtistSortField)
                Case TagCode.Album : comparerJumpTable(i) = New MediaFileComparerDelegate(AddressOf MediaFile.CompareAlbumSortField)
                Case TagCode.Title : comparerJumpTable(i) = New MediaFileComparerDelegate(AddressOf MediaFile.CompareTitleSortField)
                Case TagCode.Genre : comparerJumpTable(i) = New MediaFileComparerDelegate(AddressOf MediaFile.CompareGenreSortField)
                Case TagCode.Composer : comparerJumpTable(i) = New MediaFileComparerDelegate(AddressOf ComposerComparer)
                Case TagCode.FileUrl : comparerJumpTable(i) = New MediaFileComparerDelegate(AddressOf UrlComparer)
                Case TagCode.FilePath : comparerJumpTable(i) = New MediaFileComparerDelegate(AddressOf PathComparer)
                Case TagCode.Filename : comparerJumpTable(i) = New MediaFileComparerDelegate(AddressOf FilenameComparer)
                Case TagCode.FileLastPlayed, TagCode.FileDateAdded, TagCode.FileDateModified, TagCode.EpisodeDate : comparerJumpTable(i) = New MediaFileComparerDelegate(AddressOf DateComparer)
                Case TagCode.Year, TagCode.AlbumAndYear : comparerJumpTable(i) = New MediaFileComparerDelegate(AddressOf YearComparer)
                Case TagCode.FileDuration : comparerJumpTable(i) = New MediaFileComparerDelegate(AddressOf DurationComparer)
                Case TagCode.Rating : comparerJumpTable(i) = New MediaFileComparerDelegate(AddressOf RatingComparer)
                Case TagCode.Quality : comparerJumpTable(i) = New MediaFileComparerDelegate(AddressOf QualityComparer)
                Case TagCode.FileSize : comparerJumpTable(i) = New MediaFileComparerDelegate(AddressOf FileSizeComparer)
                Case TagCode.FileBitrate : comparerJumpTable(i) = New MediaFileComparerDelegate(AddressOf BitrateComparer)
                Case TagCode.FilePlayCount : comparerJumpTable(i) = New MediaFileComparerDelegate(AddressOf PlayCountComparer)
                ' Codes given only by number map to NumberComparer; the numeric cases below work
                ' the same way.
                Case 15, 104, 41, 170, 171 : comparerJumpTable(i) = New MediaFileComparerDelegate(AddressOf NumberComparer)
                Case TagCode.ReplayGainTrack, TagCode.ReplayGainAlbum : comparerJumpTable(i) = New MediaFileComparerDelegate(AddressOf ReplayGainComparer)
                Case TagCode.TrackNo, TagCode.DiscNo : comparerJumpTable(i) = New MediaFileComparerDelegate(AddressOf TrackNoComparer)
                Case 53 : comparerJumpTable(i) = New MediaFileComparerDelegate(AddressOf DiscAndTrackNoComparer)
                Case TagCode.AlbumTrackCount : comparerJumpTable(i) = New MediaFileComparerDelegate(AddressOf AlbumTrackCountComparer)
                Case TagCode.AlbumDuration : comparerJumpTable(i) = New MediaFileComparerDelegate(AddressOf AlbumDurationComparer)
                Case 180 : comparerJumpTable(i) = New MediaFileComparerDelegate(AddressOf AlbumDateAddedComparer)
                Case 181 : comparerJumpTable(i) = New MediaFileComparerDelegate(AddressOf AlbumLastPlayedComparer)
                Case TagCode.ArtistTrackCount : comparerJumpTable(i) = New MediaFileComparerDelegate(AddressOf ArtistTrackCountComparer)
                ' These ranges get the virtual-tag comparer unless GetComparerDelegate has already
                ' routed them by a Date or Number data type.
                Case 109 To 113, 122 To 125, 135 To 141, 149 To 157
                    comparerJumpTable(i) = New MediaFileComparerDelegate(AddressOf VirtualFieldComparer)
                Case TagCode.FileTickedFlag : comparerJumpTable(i) = New MediaFileComparerDelegate(AddressOf FileTickedComparer)
                Case Else : comparerJumpTable(i) = New MediaFileComparerDelegate(AddressOf DefaultComparer)
            End Select
        Next i
    End Sub

End Class
End Namespace
