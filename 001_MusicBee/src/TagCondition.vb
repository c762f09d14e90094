' Each condition tests one track tag against one or more target values, for use in playlist and
' filter queries. Initialize reads the tag's data type and picks a setup routine for string-like,
' numeric or rating, date, time or boolean tags. Each routine parses the targets once into private
' fields and assigns TrackFilter, the track-level predicate that callers invoke. Most filters read
' the track's value as a string and pass it to originalMatchStringFunction, the string-level test
' chosen by the comparison. Nesting wraps TrackFilter in IsMatchingNested, which combines the
' saved filter with a nested PlaylistCriteria. ResolveContext and UpdateValue refresh values that
' depend on the playing track, today's date or new text.
Imports System.Text.RegularExpressions
Imports MusicBee.Media

''' <summary>
''' A condition holds tag, comparison and target values in public fields, plus the compiled
''' predicates built from them. Filtering only works once TrackFilter has been assigned, either
''' through a parameterised constructor, a TryConfigure overload or by the consumer directly.
''' </summary>
Friend NotInheritable Class TagCondition

#Region "Instance variables set by consumer"

    ''' <summary>
    ''' TagCode.None means "any field". The split-people and genre-split codes are handled by
    ''' mapping them to their base tag wherever a single string value is needed.
    ''' </summary>
    Public Tag As TagCode
    Public Comparison As QueryComparisonType
    Public Value As String
    Public SecondValue As String
    ''' <summary>
    ''' Values is the list for IsIn, IsNotIn, InTagHierarchy and Similar comparisons. The list
    ''' matchers read it at call time, so replacing it, as ResolveContext does for Similar, takes
    ''' effect without recompiling.
    ''' </summary>
    Public Values() As String
    ''' <summary>
    ''' Every setup routine overwrites this. When a nest is active it points at IsMatchingNested,
    ''' and the real filter sits in originalIsMatchingFunction.
    ''' </summary>
    Public TrackFilter As TrackPredicate
    ''' <summary>
    ''' Only QueryNestType.Or is tested for explicitly; every other value combines with And.
    ''' </summary>
    Public NestType As QueryNestType
    Public NestedCondition As PlaylistCriteria

#End Region

#Region "Instance variables calculated once by Initialize to improve performance"

    ''' <summary>
    ''' Holds the un-nested filter while TrackFilter points at IsMatchingNested, so that
    ''' IsMatchingNested can call it. It is cleared when SetNest removes the nest.
    ''' </summary>
    Private originalIsMatchingFunction As TrackPredicate
    ''' <summary>
    ''' The string-level test for the current comparison. It is invoked by the track-level wrappers
    ''' with the track's tag value converted to a string, for example a tick count for file dates.
    ''' </summary>
    Private originalMatchStringFunction As StringMatcher
    ''' <summary>
    ''' These two arrays are built only for any-field Is and IsIn comparisons and are passed
    ''' together to ContainsAnyValue. objectIndicies holds the positions 0 through n-1 of
    ''' indexObjects.
    ''' </summary>
    Private indexObjects As String()
    Private objectIndicies As Integer()
    ''' <summary>
    ''' In the shown code this holds the track keys that belong to library filters, built for
    ''' LibraryFilterName conditions. IsMatchingLibraryFilterTag looks tracks up in it for every
    ''' comparison except IsNull and IsNotNull.
    ''' </summary>
    Private inTagHierarchyStringSet As HashSet(Of String)
    Private matchesRegex As Regex
    ''' <summary>
    ''' This is the playing track's value for the tag, captured by ResolveContext. It stays Nothing
    ''' when no track is playing, and the "[playing track]" matchers compare against it.
    ''' </summary>
    Private currentlyPlayingTagCodeString As String
    ''' <summary>
    ''' These two fields are used when Value has the form "&lt;TagName&gt;". The first is the tag
    ''' being tested, already mapped from a split tag to its base. The second is the tag whose value
    ''' on the same track it must equal.
    ''' </summary>
    Private currentAuditionTagCodeCode As TagCode
    Private targetTagCodeCode As TagCode
    ''' <summary>
    ''' These are the numeric bounds in the track's stored scale. SetNumeric rescales rating inputs
    ''' before storing them here, and the second bound is the top of InRange or NotInRange.
    ''' </summary>
    Private targetTagCodeValue As Double
    Private target2TagCodeValue As Double
    ''' <summary>
    ''' These are the date bounds. For InTheLast and NotInTheLast they run from the period's start
    ''' date to the end of today.
    ''' </summary>
    Private targetDateTime As DateTime
    Private target2DateTime As DateTime
    ''' <summary>
    ''' This holds the relative period parsed from Value for InTheLast and NotInTheLast. Its Unit
    ''' also decides whether range checks compare full timestamps or only dates.
    ''' </summary>
    Private groupingDateSettings As RelativeTime
    Private lowerTimeSpan As Duration
    Private upperTimespan As Duration
    ''' <summary>
    ''' One 100-slot buffer is shared by every instance. GetTagValues fills it for multi-value tags,
    ''' so every use must hold a lock on it.
    ''' </summary>
    Private Shared ReadOnly valueBuffer As String() = New String(99) {}

#End Region

#Region "Constructors"

    ''' <summary>
    ''' This leaves every field unset and TrackFilter Nothing. Initialize is private, so a caller
    ''' must follow up with a TryConfigure overload, or assign TrackFilter itself, before matching.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal field As TagCode, ByVal text As String)
        Me.Tag = field
        ' Passing Nothing as the text builds an "is null" test. Any other text, including an empty
        ' string, builds an equality test.
        Me.Comparison = If(text Is Nothing, QueryComparisonType.IsNull, QueryComparisonType.Is)
        Me.Value = text
        Initialize()
    End Sub

    Public Sub New(ByVal field As TagCode, ByVal comparisonType As QueryComparisonType, ByVal text As String)
        Me.Tag = field
        Me.Comparison = comparisonType
        Me.Value = text
        ' The parent value is expanded into its child values here. SetALLTags then treats
        ' InTagHierarchy as IsIn, so matching runs against Values and not against Value.
        If comparisonType = QueryComparisonType.InTagHierarchy Then Values = TagHierarchyManager.GetChildValues(text, field).ToArray()
        Initialize()
    End Sub

    Public Sub New(ByVal field As TagCode, ByVal comparisonType As QueryComparisonType, ByVal text1 As String, ByVal text2 As String)
        Me.Tag = field
        Me.Comparison = comparisonType
        Me.Value = text1
        Me.SecondValue = text2
        Initialize()
    End Sub

    Public Sub New(ByVal field As TagCode, ByVal comparisonType As QueryComparisonType, ByVal valueList As List(Of String))
        Me.Tag = field
        Me.Comparison = comparisonType
        ' A null list becomes an empty array. With an empty array, IsIn matches nothing and
        ' IsNotIn matches everything.
        Me.Values = If(valueList Is Nothing, New String() {}, valueList.ToArray())
        Initialize()
    End Sub

#End Region

#Region "Initialize"

    ''' <summary>
    ''' The routine picks a setup by data type. A data type not listed here leaves TrackFilter as it
    ''' was. Initialize does not wrap a nest itself; wrapping is done by SetNest, UpdateValue and
    ''' ResolveContext.
    ''' </summary>
    Private Sub Initialize()
        If Me.Tag = TagCode.None Then
            SetALLTags()
        Else
            Select Case TagCache.GetDataType(Me.Tag)
                Case DataType.String, DataType.Enum, DataType.Url
                    SetALLTags()
                Case DataType.Number, DataType.Rating
                    SetNumeric()
                Case DataType.Date
                    SetDate()
                Case DataType.Time
                    SetTime()
                Case DataType.Boolean
                    SetBoolean()
            End Select
        End If
    End Sub

    ''' <summary>
    ''' This drops the track-key set. A LibraryFilterName condition with a comparison other than
    ''' IsNull or IsNotNull needs the set again before matching, and ResolveContext rebuilds it for
    ''' that tag.
    ''' </summary>
    Public Sub ClearPathSet()
        Me.inTagHierarchyStringSet = Nothing
    End Sub

    ''' <summary>
    ''' Date, numeric and string targets are re-derived here, and SetDate, SetNumeric and
    ''' SetALLTags all reassign TrackFilter. Any nested criteria is wrapped around it again.
    ''' </summary>
    Public Sub UpdateValue(ByVal newValue As String)
        Me.Value = newValue
        ' The plain filter is put back first so that ReapplyNest wraps the freshly built filter.
        ' Otherwise it would save IsMatchingNested as the original and call itself.
        If Me.NestedCondition IsNot Nothing Then Me.TrackFilter = Me.originalIsMatchingFunction
        If Me.Tag = TagCode.None Then
            SetALLTags()
        Else
            ' Time and Boolean tags have no case here, so their parsed durations and filters stay
            ' as they were built.
            Select Case TagCache.GetDataType(Me.Tag)
                Case DataType.Date : SetDate()
                Case DataType.Number, DataType.Rating : SetNumeric()
                Case DataType.String, DataType.Enum, DataType.Url : SetALLTags()
            End Select
        End If
        ReapplyNest()
    End Sub

    ''' <summary>
    ''' This saves whatever TrackFilter currently is as the original. Callers must therefore make
    ''' TrackFilter the plain filter first, either by restoring it or by running a setup routine
    ''' that reassigns it.
    ''' </summary>
    Private Sub ReapplyNest()
        If Me.NestedCondition Is Nothing Then Return
        Me.originalIsMatchingFunction = Me.TrackFilter
        Me.TrackFilter = AddressOf IsMatchingNested
    End Sub

    ''' <summary>
    ''' The code handles four transitions. Adding a nest to a plain condition wraps the filter, and
    ''' removing one restores it. Replacing one nest with another only swaps the fields, because
    ''' IsMatchingNested reads NestedCondition and NestType at call time. Setting Nothing on a plain
    ''' condition changes only NestType.
    ''' </summary>
    Public Sub SetNest(ByVal nest As QueryNestType, ByVal criteria As PlaylistCriteria)
        If (Me.NestedCondition Is Nothing) AndAlso (criteria IsNot Nothing) Then
            Me.originalIsMatchingFunction = Me.TrackFilter
            Me.TrackFilter = AddressOf IsMatchingNested
        ElseIf (Me.NestedCondition IsNot Nothing) AndAlso (criteria Is Nothing) Then
            Me.TrackFilter = Me.originalIsMatchingFunction
            Me.originalIsMatchingFunction = Nothing
        End If
        Me.NestedCondition = criteria
        Me.NestType = nest
    End Sub

    ''' <summary>
    ''' The routine parses the tag name and the comparison name. If either fails it returns False
    ''' and leaves every field untouched; on success it configures the condition as the matching
    ''' constructor would.
    ''' </summary>
    Public Function TryConfigure(ByVal tagName As String, ByVal comparisonName As String, ByVal text As String) As Boolean
        Dim targetTagCode As TagCode
        Dim targetQueryComparisonType As [Enum] = Nothing
        If Not TagCache.TryParseTag(tagName, targetTagCode) Then Return False
        If Not EnumHelper.TryParseEnum(GetType(QueryComparisonType), comparisonName, targetQueryComparisonType) Then Return False
        Me.Tag = targetTagCode
        Me.Comparison = DirectCast(targetQueryComparisonType, QueryComparisonType)
        Me.Value = text
        If Me.Comparison = QueryComparisonType.InTagHierarchy Then Me.Values = TagHierarchyManager.GetChildValues(text, targetTagCode).ToArray()
        Initialize()
        Return True
    End Function

    ''' <summary>
    ''' Value becomes an empty string here. With that value, Contains and StartsWith match every
    ''' track, and numeric comparisons parse it as 0.
    ''' </summary>
    Public Function TryConfigure(ByVal tagName As String, ByVal comparisonName As String) As Boolean
        Dim targetTagCode As TagCode
        Dim targetQueryComparisonType As [Enum] = Nothing
        If Not TagCache.TryParseTag(tagName, targetTagCode) Then Return False
        If Not EnumHelper.TryParseEnum(GetType(QueryComparisonType), comparisonName, targetQueryComparisonType) Then Return False
        Me.Tag = targetTagCode
        Me.Comparison = DirectCast(targetQueryComparisonType, QueryComparisonType)
        Me.Value = ""
        Initialize()
        Return True
    End Function

    ''' <summary>
    ''' SecondValue is only set by this overload and its matching constructor. The other overloads
    ''' leave any earlier SecondValue in place.
    ''' </summary>
    Public Function TryConfigure(ByVal tagName As String, ByVal comparisonName As String, ByVal text1 As String, ByVal text2 As String) As Boolean
        Dim targetTagCode As TagCode
        Dim targetQueryComparisonType As [Enum] = Nothing
        If Not TagCache.TryParseTag(tagName, targetTagCode) Then Return False
        If Not EnumHelper.TryParseEnum(GetType(QueryComparisonType), comparisonName, targetQueryComparisonType) Then Return False
        Me.Tag = targetTagCode
        Me.Comparison = DirectCast(targetQueryComparisonType, QueryComparisonType)
        Me.Value = text1
        Me.SecondValue = text2
        Initialize()
        Return True
    End Function

    ''' <summary>
    ''' As in the list constructor, a null list becomes an empty array before Initialize runs.
    ''' </summary>
    Public Function TryConfigure(ByVal tagName As String, ByVal comparisonName As String, ByVal valueList As List(Of String)) As Boolean
        Dim targetTagCode As TagCode
        Dim targetQueryComparisonType As [Enum] = Nothing
        If Not TagCache.TryParseTag(tagName, targetTagCode) Then Return False
        If Not EnumHelper.TryParseEnum(GetType(QueryComparisonType), comparisonName, targetQueryComparisonType) Then Return False
        Me.Tag = targetTagCode
        Me.Comparison = DirectCast(targetQueryComparisonType, QueryComparisonType)
        Me.Values = If(valueList Is Nothing, New String() {}, valueList.ToArray())
        Initialize()
        Return True
    End Function

    ''' <summary>
    ''' With refreshDatesOnly set, only relative date windows are recomputed. A full resolve also
    ''' rebuilds the Similar value list and captures the playing track's value for the "[playing
    ''' track]" matchers. LibraryFilterName conditions are rebuilt in both modes.
    ''' </summary>
    Public Sub ResolveContext(ByVal refreshDatesOnly As Boolean)
        If refreshDatesOnly Then
            Select Case Me.Comparison
                Case QueryComparisonType.InTheLast, QueryComparisonType.NotInTheLast
                    SetDateSettingsFromText()
            End Select
        Else
            Select Case Me.Comparison
                Case QueryComparisonType.InTheLast, QueryComparisonType.NotInTheLast
                    SetDateSettingsFromText()
                Case QueryComparisonType.Similar
                    ' An empty Similar value seeds the list from the playing track's artist plus
                    ' that artist's similar artists. If no track is playing, Values is empty and
                    ' IsIn matches nothing.
                    If String.IsNullOrEmpty(Me.Value) Then
                        Dim artists As New List(Of String)
                        Dim playingFile As MediaFile = PlaybackService.GetPlayingTrack()
                        If playingFile IsNot Nothing Then
                            artists.Add(playingFile.GetTagValue(TagCode.Artist))
                            artists.AddRange(ArtistData.SimilarArtists.GetSimilarArtists(playingFile.GetPrimaryArtistKey(), AppSettings.AutoDjSettings.MinimumArtistSimilarityRating))
                        End If
                        Me.Values = artists.ToArray()
                    ElseIf Me.Tag = TagCode.ArtistAndTitle Then
                        Me.Values = New String() {}
                    Else
                        ' Each listed artist and its similar artists are collected into a set, so
                        ' names that differ only in letter case are kept once.
                        Dim similarSet As New HashSet(Of String)(131, StringComparer.OrdinalIgnoreCase)
                        For Each artist As String In TextUtilities.SplitList(Me.Value)
                            similarSet.Add(artist)
                            For Each similarArtist As String In ArtistData.SimilarArtists.GetSimilarArtists(artist, AppSettings.AutoDjSettings.MinimumArtistSimilarityRating)
                                similarSet.Add(similarArtist)
                            Next
                        Next
                        ' The array is sized to the set's count before CopyTo, because CopyTo
                        ' needs a destination with room for every element.
                        Me.Values = New String(similarSet.Count - 1) {}
                        similarSet.CopyTo(Me.Values)
                    End If
                Case Else
                    ' Every other comparison captures the playing track's current value. The Is
                    ' and IsNot matchers compare against it when Value is the playing-track
                    ' placeholder.
                    Dim playingTrack As MediaFile = PlaybackService.GetPlayingTrack()
                    If playingTrack Is Nothing Then
                        Me.currentlyPlayingTagCodeString = Nothing
                    Else
                        Select Case Me.Tag
                            ' Split tags read their base tag here, so the captured value is the
                            ' whole stored string.
                            Case TagCode.ArtistPeople : Me.currentlyPlayingTagCodeString = playingTrack.GetTagValue(TagCode.Artist)
                            Case TagCode.ComposerPeople : Me.currentlyPlayingTagCodeString = playingTrack.GetTagValue(TagCode.Composer)
                            Case TagCode.GenreSplits : Me.currentlyPlayingTagCodeString = playingTrack.GetTagValue(TagCode.Genre)
                            Case Else : Me.currentlyPlayingTagCodeString = playingTrack.GetTagValue(Me.Tag)
                        End Select
                    End If
            End Select
        End If
        ' The key set is re-read from the filter store each time. SetALLTags replaces TrackFilter,
        ' so the nest has to be applied again afterwards.
        If Me.Tag = TagCode.LibraryFilterName Then
            SetALLTags()
            ReapplyNest()
        End If
    End Sub

#End Region

#Region "Support for use as descriptive string"

    Public Overrides Function ToString() As String
        Return Describe(True)
    End Function

    ''' <summary>
    ''' With useDisplayLabels False, split tags show their base tag's enum-style name and other tags
    ''' show the enum name. With True, the names come from TagCache or the localised texts.
    ''' </summary>
    Public Function Describe(ByVal useDisplayLabels As Boolean) As String
        Dim fieldName As String
        If Not useDisplayLabels Then
            Select Case Me.Tag
                Case TagCode.ArtistPeople
                    fieldName = "Artist"
                Case TagCode.ComposerPeople
                    fieldName = "Composer"
                Case TagCode.GenreSplits
                    fieldName = "Genre"
                Case TagCode.None
                    fieldName = "None"
                Case Else
                    fieldName = Me.Tag.ToString()
            End Select
        Else
            Select Case Me.Tag
                Case TagCode.ArtistPeople
                    fieldName = TagCache.GetTagName(TagCode.Artist)
                Case TagCode.ComposerPeople
                    fieldName = TagCache.GetTagName(TagCode.Composer)
                Case TagCode.GenreSplits
                    fieldName = TagCache.GetTagName(TagCode.Genre)
                Case TagCode.FileTickedFlag
                    fieldName = Localiser.GetText("Main.msg.TickedM", "Ticked")
                Case TagCode.None
                    fieldName = Localiser.GetText("AP.msg.AnFi", "Any Field")
                Case Else
                    fieldName = TagCache.GetTagName(Me.Tag)
            End Select
        End If
        Dim text As String = Nothing
        Dim valueText As String = Me.Value
        ' A numeric rating value is shown as stars. If the star formatter returns an empty string,
        ' the text shows the localised "Unknown". A non-numeric rating value is shown as typed.
        If Me.Tag = TagCode.Rating Then
            Dim targetRating As Integer
            If Integer.TryParse(valueText, targetRating) Then
                valueText = TextUtilities.FormatStarRating(targetRating)
                If valueText.Length = 0 Then valueText = Localiser.GetText("dSum.msg.Unknown", "Unknown")
            End If
        ElseIf Me.Tag = TagCode.FileTickedFlag Then
            ' The ticked flag is always described as "true", whatever Value holds.
            valueText = "true"
        End If
        Select Case Me.Comparison
            Case QueryComparisonType.Contains : text = String.Format(Localiser.GetText("Main.msg.0co{", "{0} contains '{1}'"), fieldName, valueText)
            Case QueryComparisonType.DoesNotContain : text = String.Format(Localiser.GetText("Main.msg.dnc", "{0} does not contain '{1}'"), fieldName, valueText)
            Case QueryComparisonType.Is : text = String.Format(Localiser.GetText("Main.msg.0is{", "{0} is '{1}'"), fieldName, valueText)
            Case QueryComparisonType.IsNot : text = String.Format(Localiser.GetText("Main.msg.in", "{0} is not '{1}'"), fieldName, valueText)
            Case QueryComparisonType.IsNull : text = String.Format(Localiser.GetText("Main.msg.0isnu", "{0} is null"), fieldName)
            Case QueryComparisonType.IsNotNull : text = String.Format(Localiser.GetText("Main.msg.inn", "{0} is not null"), fieldName)
            Case QueryComparisonType.StartsWith : text = String.Format(Localiser.GetText("Main.msg.sw", "{0} starts with '{1}'"), fieldName, valueText)
            Case QueryComparisonType.EndsWith : text = String.Format(Localiser.GetText("Main.msg.ew", "{0} ends with '{1}'"), fieldName, valueText)
            Case QueryComparisonType.LessThan : text = String.Format(Localiser.GetText("Main.msg.0<1", "{0} < {1}"), fieldName, valueText)
            Case QueryComparisonType.LessThanEqual : text = String.Format("{0} <= {1}", fieldName, valueText)
            Case QueryComparisonType.GreaterThan : text = String.Format(Localiser.GetText("Main.msg.0>1", "{0} > {1}"), fieldName, valueText)
            Case QueryComparisonType.GreaterThanEqual : text = String.Format("{0} >= {1}", fieldName, valueText)
            Case QueryComparisonType.InRange : text = String.Format(Localiser.GetText("Main.msg.it", "{0} in {1} to {2}"), fieldName, valueText, Me.SecondValue)
            Case QueryComparisonType.NotInRange : text = String.Format(Localiser.GetText("Main.msg.nit", "{0} not in {1} to {2}"), fieldName, valueText, Me.SecondValue)
            Case QueryComparisonType.InTheLast : text = String.Format(Localiser.GetText("Main.msg.itl", "{0} in the last {1}"), fieldName, valueText)
            Case QueryComparisonType.NotInTheLast : text = String.Format(Localiser.GetText("Main.msg.nitl", "{0} not in the last {1}"), fieldName, valueText)
            Case QueryComparisonType.IsIn
                Dim joined As String = ""
                ' Each value is quoted and prefixed with a comma, and the leading comma is then
                ' cut off. For example, Values {"a","b"} gives ,"a","b" and then "a","b"; an empty
                ' list gives an empty string.
                For Each v As String In Me.Values : joined &= ",""" & v & """" : Next
                text = String.Format(Localiser.GetText("Main.msg.0in1", "{0} in {1}"), fieldName, If(joined.Length = 0, "", joined.Substring(1)))
            Case QueryComparisonType.IsNotIn
                Dim joined As String = ""
                For Each v As String In Me.Values : joined &= ",""" & v & """" : Next
                text = String.Format(Localiser.GetText("Main.msg.ni", "{0} not in {1}"), fieldName, If(joined.Length = 0, "", joined.Substring(1)))
            Case QueryComparisonType.InTagHierarchy : text = String.Format(Localiser.GetText("Main.msg.childof", "{0} in tag hierarchy '{1}'"), fieldName, valueText)
            Case QueryComparisonType.MatchesRegEx : text = String.Format(Localiser.GetText("Main.msg.mR", "{0} matches RegEx:  {1}"), fieldName, valueText)
            Case QueryComparisonType.MatchesRegExIgnoreCase : text = String.Format(Localiser.GetText("Main.msg.mR.2", "{0} matches RegEx/i:  {1}"), fieldName, valueText)
            Case QueryComparisonType.Similar : text = String.Format("{0} similar to '{1}'", fieldName, valueText)
        End Select
        ' The nested criteria is appended in brackets after a localised "or" or "and". Comparisons
        ' without a case above, such as IsMultiValue, leave text as Nothing.
        If Me.NestedCondition IsNot Nothing Then text &= String.Format(" {0} ({1})", If(Me.NestType = QueryNestType.Or, Localiser.GetText("Main.msg.or", "or"), Localiser.GetText("AP.msg.and:", "and")), Me.NestedCondition.ToString())
        Return text
    End Function

#End Region

#Region "IsMatching delegates and fields for performance"

    ''' <summary>
    ''' This accepts every track. SetALLTags assigns it when a Contains or StartsWith value is
    ''' empty.
    ''' </summary>
    Private Function IsMatchingAll(ByVal track As MediaFile) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' This string-level overload is the do-nothing matcher for comparisons that a setup routine
    ''' does not handle.
    ''' </summary>
    Private Function IsMatchingAll(ByVal songString As String) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Both branches short-circuit. With Or, the nested criteria is skipped when the own filter
    ''' already matches. With And, it is skipped when the own filter fails.
    ''' </summary>
    Private Function IsMatchingNested(ByVal track As MediaFile) As Boolean
        If Me.NestType = QueryNestType.Or Then
            Return Me.originalIsMatchingFunction.Invoke(track) OrElse Me.NestedCondition.Matches(track)
        Else
            Return Me.originalIsMatchingFunction.Invoke(track) AndAlso Me.NestedCondition.Matches(track)
        End If
    End Function

#End Region

#Region "SetALLTags"

    ''' <summary>
    ''' Setup runs in two stages. The first chooses the track-level TrackFilter by tag, and the
    ''' second chooses originalMatchStringFunction by comparison. Some second-stage cases replace
    ''' TrackFilter again: tag-to-tag comparison, and IsNull or IsNotNull on a specific tag.
    ''' </summary>
    Private Sub SetALLTags()
        ' An empty Contains or StartsWith value matches everything. The early return skips the
        ' second stage, so the earlier string matcher is left unchanged.
        If (Me.Comparison = QueryComparisonType.StartsWith OrElse Me.Comparison = QueryComparisonType.Contains) AndAlso String.IsNullOrEmpty(Me.Value) Then
            Me.TrackFilter = AddressOf IsMatchingAll
            Return
        End If
        Select Case Me.Tag
            Case TagCode.None
                Me.TrackFilter = AddressOf IsMatchingAnyFieldFunction
                Select Case Me.Comparison
                    Case QueryComparisonType.Is
                        ' With a single value, the index array has one slot at its default value
                        ' of 0, which points at that value.
                        Me.indexObjects = New String() {Me.Value}
                        ReDim Me.objectIndicies(0)
                    Case QueryComparisonType.IsIn
                        ' The list is cloned and numbered in order. For example, three values give
                        ' objectIndicies {0, 1, 2}.
                        Me.indexObjects = CType(Me.Values.Clone(), String())
                        ReDim Me.objectIndicies(Me.indexObjects.Length - 1)
                        For i As Integer = 0 To Me.objectIndicies.Length - 1 : Me.objectIndicies(i) = i : Next
                End Select
            Case TagCode.Playlists
                ' This lambda reads Comparison, Values and Value each time it runs, so it always
                ' reflects their current contents.
                Me.TrackFilter = Function(track As MediaFile) As Boolean
                                     Select Case Me.Comparison
                                         Case QueryComparisonType.IsIn, QueryComparisonType.IsNotIn
                                             For Each playlistName As String In Me.Values
                                                 ' A name ending in a backslash is treated as a
                                                 ' playlist folder and checked through the track's
                                                 ' key. Any other name is checked as a single
                                                 ' playlist.
                                                 If Not playlistName.EndsWith("\") Then
                                                     ' The first playlist that holds the track decides
                                                     ' the result: True for IsIn and False for IsNotIn.
                                                     If AppState.AppHost.IsInPlaylist(track, playlistName) Then Return Me.Comparison = QueryComparisonType.IsIn
                                                 ElseIf AppState.AppHost.FolderHasTrack(DragDropUtil.GetTrackKey(track), playlistName) Then 'handles playlist folders
                                                     Return Me.Comparison = QueryComparisonType.IsIn
                                                 End If
                                             Next
                                             ' When no listed playlist or folder holds the track,
                                             ' IsIn fails and IsNotIn succeeds.
                                             Return Not (Me.Comparison = QueryComparisonType.IsIn)
                                         Case QueryComparisonType.IsNull
                                             Dim playlists As List(Of PlaylistFile) = AppState.AppHost.GetPlaylistsContaining(track, False)
                                             ' A null or empty result counts as "in no playlist".
                                             Return playlists Is Nothing OrElse playlists.Count = 0
                                         Case QueryComparisonType.IsNotNull
                                             Dim playlists As List(Of PlaylistFile) = AppState.AppHost.GetPlaylistsContaining(track, False)
                                             Return playlists IsNot Nothing AndAlso playlists.Count > 0
                                         Case Else
                                             ' Other comparisons test the single Value. Is matches
                                             ' only when the track is in it. Any other comparison,
                                             ' for example IsNot, matches only when it is not.
                                             If Not Me.Value.EndsWith("\") Then
                                                 If AppState.AppHost.IsInPlaylist(track, Me.Value) Then Return Me.Comparison = QueryComparisonType.Is
                                             ElseIf AppState.AppHost.FolderHasTrack(DragDropUtil.GetTrackKey(track), Me.Value) Then 'handles playlist folders
                                                 Return Me.Comparison = QueryComparisonType.Is
                                             End If
                                             Return Me.Comparison <> QueryComparisonType.Is
                                     End Select
                                 End Function
            Case TagCode.LibraryFilterName
                Select Case Me.Comparison
                    Case QueryComparisonType.IsIn, QueryComparisonType.IsNotIn
                        ' The keys of every named filter are merged into one case-insensitive set,
                        ' so a track in any of them counts as a member.
                        Me.inTagHierarchyStringSet = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                        For Each filterName As String In Me.Values : Me.inTagHierarchyStringSet.UnionWith(AutoPlaylistStore.GetFilterTrackKeys(filterName)) : Next
                    ' IsNull and IsNotNull build no set, because IsMatchingLibraryFilterTag
                    ' returns True for them before any lookup.
                    Case QueryComparisonType.IsNull, QueryComparisonType.IsNotNull
                    Case Else
                        Me.inTagHierarchyStringSet = AutoPlaylistStore.GetFilterTrackKeys(Me.Value)
                End Select
                Me.TrackFilter = AddressOf IsMatchingLibraryFilterTag
            Case TagCode.RatingLoveBan
                ' Love and ban values are reduced to one letter, and the test is case-sensitive.
                ' For example, "Ban" becomes "B", while "Love" and "ban" both become "L".
                If Not String.IsNullOrEmpty(Me.Value) Then Me.Value = If(Me.Value.StartsWith("B"), "B", "L")
                Me.TrackFilter = AddressOf IsMatchingTagValue
            Case Else
                ' Keywords Is is matched as a substring search on the whole keyword string, the
                ' same as Contains.
                If Me.Tag = TagCode.Keywords AndAlso (Me.Comparison = QueryComparisonType.Contains OrElse Me.Comparison = QueryComparisonType.Is) Then
                    Me.TrackFilter = AddressOf IsMatchingKeywordsContains
                ElseIf Me.Comparison = QueryComparisonType.IsMultiValue Then
                    Me.TrackFilter = AddressOf IsMatchingMultiValue
                ElseIf (Me.Tag = TagCode.ArtistPeople OrElse Me.Tag = TagCode.ComposerPeople OrElse _
                        Me.Tag = TagCode.GenreSplits OrElse Me.Tag = TagCode.GenreCategory OrElse _
                        TagCache.IsStringTag(Me.Tag)) AndAlso (String.IsNullOrEmpty(Me.Value) OrElse Me.Value.IndexOf(";"c) = -1) Then
                    Me.TrackFilter = AddressOf IsMatchingMultiValue
                Else
                    Me.TrackFilter = AddressOf IsMatchingTagValue
                End If
        End Select
        ' InTagHierarchy and Similar are both matched as "the tag equals one of Values".
        Dim effectiveComparison As QueryComparisonType = If(Me.Comparison = QueryComparisonType.InTagHierarchy OrElse Me.Comparison = QueryComparisonType.Similar, QueryComparisonType.IsIn, Me.Comparison)
        Select Case effectiveComparison
            Case QueryComparisonType.Is, QueryComparisonType.IsNot, QueryComparisonType.IsMultiValue ' comparing tag to tag
                ' A value such as "<Composer>" has its brackets stripped, giving "Composer", and
                ' is parsed as a tag name. The condition then compares two tags of the same track
                ' instead of comparing a tag with text.
                If Me.Value.StartsWith("<") AndAlso Me.Value.EndsWith(">") AndAlso TagCache.TryParseTag(Me.Value.Substring(1, Me.Value.Length - 2), Me.targetTagCodeCode) Then
                    Select Case Me.Tag
                        Case TagCode.ArtistPeople : Me.currentAuditionTagCodeCode = TagCode.Artist
                        Case TagCode.ComposerPeople : Me.currentAuditionTagCodeCode = TagCode.Composer
                        Case TagCode.GenreSplits : Me.currentAuditionTagCodeCode = TagCode.Genre
                        Case Else : Me.currentAuditionTagCodeCode = Me.Tag
                    End Select
                    If effectiveComparison <> QueryComparisonType.IsNot Then
                        ' This replaces the filter chosen above. The two tag values are compared
                        ' whole and case-insensitively, so multi-value splitting does not apply.
                        Me.TrackFilter = Function(track As MediaFile) String.Compare(track.GetTagValue(Me.currentAuditionTagCodeCode), track.GetTagValue(Me.targetTagCodeCode), StringComparison.OrdinalIgnoreCase) = 0
                    Else
                        Me.TrackFilter = Function(track As MediaFile) String.Compare(track.GetTagValue(Me.currentAuditionTagCodeCode), track.GetTagValue(Me.targetTagCodeCode), StringComparison.OrdinalIgnoreCase) <> 0
                    End If
                ElseIf Me.Value <> Localiser.PlayingTrackText AndAlso Me.Value <> "[playing track]" Then
                    If effectiveComparison <> QueryComparisonType.IsNot Then
                        Me.originalMatchStringFunction = AddressOf IsMatchingStringEquals
                    Else
                        Me.originalMatchStringFunction = AddressOf IsMatchingStringNotEquals
                    End If
                Else
                    If effectiveComparison <> QueryComparisonType.IsNot Then
                        Me.originalMatchStringFunction = AddressOf IsMatchingPlayingValue
                    Else
                        Me.originalMatchStringFunction = AddressOf IsMatchingNotPlayingValue
                    End If
                End If
            Case QueryComparisonType.IsIn ' comparing tag to one of values
                Me.originalMatchStringFunction = AddressOf IsMatchingStringAsTagCodeListFunction
            Case QueryComparisonType.IsNotIn ' comparing tag to none of values
                Me.originalMatchStringFunction = AddressOf IsMatchingStringAsTagCodeNotInListFunction
            Case QueryComparisonType.Contains
                ' Value is not empty here, because the empty case already returned early.
                Me.originalMatchStringFunction = Function(songString As String) songString.IndexOf(Me.Value, StringComparison.OrdinalIgnoreCase) <> -1
            Case QueryComparisonType.DoesNotContain
                Me.originalMatchStringFunction = AddressOf IsMatchingStringDoesNotContainFunction
            Case QueryComparisonType.StartsWith
                Me.originalMatchStringFunction = AddressOf IsMatchingStringStartsWithFunction
            Case QueryComparisonType.EndsWith
                Me.originalMatchStringFunction = Function(songString As String) songString.EndsWith(Me.Value, StringComparison.OrdinalIgnoreCase)
            Case QueryComparisonType.IsNull
                ' For any field, each tag value is tested for being empty.
                If Me.Tag = TagCode.None Then
                    Me.originalMatchStringFunction = AddressOf IsMatchingAnyFieldIsNullFunction
                Else
                    ' For a specific tag, the filter checks the field directly and replaces the
                    ' track-level filter chosen above.
                    Me.TrackFilter = AddressOf IsMatchingFieldIsNull
                End If
            Case QueryComparisonType.IsNotNull
                If Me.Tag = TagCode.None Then
                    Me.originalMatchStringFunction = Function(songString As String) songString.Length > 0
                Else
                    Me.TrackFilter = AddressOf IsMatchingFieldIsNotNull
                End If
            Case QueryComparisonType.MatchesRegExIgnoreCase, QueryComparisonType.MatchesRegEx
                ' An invalid pattern is caught and leaves matchesRegex as Nothing. The regex
                ' matcher then rejects every string.
                Try
                    Me.matchesRegex = New Regex(Me.Value, If(Me.Comparison = QueryComparisonType.MatchesRegEx, RegexOptions.None, RegexOptions.IgnoreCase))
                Catch ex As Exception
                    Me.matchesRegex = Nothing
                End Try
                Me.originalMatchStringFunction = AddressOf IsMatchingStringMatchesRegExFunction
            Case Else
                Me.originalMatchStringFunction = AddressOf IsMatchingAll ' do-nothing function
        End Select
    End Sub

    Private Function IsMatchingTagValue(ByVal track As MediaFile) As Boolean
        Return Me.originalMatchStringFunction.Invoke(track.GetTagValue(Me.Tag))
    End Function

    ''' <summary>
    ''' An empty keyword matches tracks that have no Keywords value. Otherwise the test is a
    ''' case-insensitive substring search.
    ''' </summary>
    Private Function IsMatchingKeywordsContains(ByVal track As MediaFile) As Boolean
        Return If(Me.Value.Length = 0, Not track.HasTagValue(TagCode.Keywords), track.GetTagValue(TagCode.Keywords).IndexOf(Me.Value, StringComparison.OrdinalIgnoreCase) <> -1)
    End Function

    Private Function IsMatchingMultiValue(ByVal track As MediaFile) As Boolean
        ' The lock covers both filling and reading the shared buffer, because any condition on any
        ' thread may fill it.
        SyncLock TagCondition.valueBuffer
            ' GetTagValues returns the highest filled index, or -1 when the tag has no values. In
            ' that case the matcher sees "", so the result is the same as testing an empty tag.
            Dim maxIndex As Integer = track.GetTagValues(Me.Tag, Me.Tag = TagCode.ArtistPeople, valueBuffer)
            If maxIndex = -1 Then Return Me.originalMatchStringFunction.Invoke("")
            Select Case Me.Comparison
                ' Negative comparisons require every value to pass. For example, artists {"A","B"}
                ' with IsNot "A" fail at "A" and return False.
                Case QueryComparisonType.IsNot, QueryComparisonType.IsNotIn, QueryComparisonType.DoesNotContain
                    For index As Integer = 0 To maxIndex
                        If Not Me.originalMatchStringFunction.Invoke(valueBuffer(index)) Then Return False
                    Next
                    Return True
                ' Positive comparisons succeed on the first value that passes and fall through to
                ' False when none does.
                Case Else
                    For index As Integer = 0 To maxIndex
                        If Me.originalMatchStringFunction.Invoke(valueBuffer(index)) Then Return True
                    Next
            End Select
        End SyncLock
        Return False
    End Function

    Private Function IsMatchingAnyFieldFunction(ByVal track As MediaFile) As Boolean
        Select Case Me.Comparison
            ' Is and IsIn use the prebuilt arrays with ContainsAnyValue. Other comparisons scan
            ' every tag value from last to first and stop at the first match.
            Case QueryComparisonType.Is, QueryComparisonType.IsIn
                Return track.ContainsAnyValue(Me.indexObjects, Me.objectIndicies)
            Case Else
                Dim tagValues As List(Of TagValue2) = track.GetAllTagValues()
                For index As Integer = tagValues.Count - 1 To 0 Step -1
                    If Me.originalMatchStringFunction.Invoke(tagValues(index).Value) Then Return True
                Next
                Return False
        End Select
    End Function

    Private Function IsMatchingLibraryFilterTag(ByVal track As MediaFile) As Boolean
        ' IsNull and IsNotNull accept every track.
        If Me.Comparison = QueryComparisonType.IsNull OrElse Me.Comparison = QueryComparisonType.IsNotNull Then Return True
        ' Is and IsIn succeed for tracks in the key set, and IsNot and IsNotIn for tracks outside
        ' it. Any other comparison fails either way.
        If Me.inTagHierarchyStringSet.Contains(DirectCast(DragDropUtil.GetTrackKey(track), String)) Then
            Return Me.Comparison = QueryComparisonType.Is OrElse Me.Comparison = QueryComparisonType.IsIn
        Else
            Return Me.Comparison = QueryComparisonType.IsNot OrElse Me.Comparison = QueryComparisonType.IsNotIn
        End If
    End Function

    Private Function IsMatchingStringEquals(ByVal songString As String) As Boolean
        Return String.Compare(songString, Me.Value, StringComparison.OrdinalIgnoreCase) = 0
    End Function

    ''' <summary>
    ''' When no track is playing, the stored value is Nothing, so String.Compare never reports
    ''' equality with a track value. In that state this matcher rejects everything and the negated
    ''' one accepts everything.
    ''' </summary>
    Private Function IsMatchingPlayingValue(ByVal songString As String) As Boolean
        Return String.Compare(songString, Me.currentlyPlayingTagCodeString, StringComparison.OrdinalIgnoreCase) = 0
    End Function

    Private Function IsMatchingStringNotEquals(ByVal songString As String) As Boolean
        Return String.Compare(songString, Me.Value, StringComparison.OrdinalIgnoreCase) <> 0
    End Function

    Private Function IsMatchingNotPlayingValue(ByVal songString As String) As Boolean
        Return String.Compare(songString, Me.currentlyPlayingTagCodeString, StringComparison.OrdinalIgnoreCase) <> 0
    End Function

    ''' <summary>
    ''' A Nothing list matches nothing. Otherwise the value must equal one entry, compared
    ''' case-insensitively.
    ''' </summary>
    Private Function IsMatchingStringAsTagCodeListFunction(ByVal songString As String) As Boolean
        If Me.Values Is Nothing Then Return False
        For i As Integer = Me.Values.Length - 1 To 0 Step -1
            If String.Compare(songString, Me.Values(i), StringComparison.OrdinalIgnoreCase) = 0 Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' A Nothing list accepts every value. Otherwise the value must equal no entry, compared
    ''' case-insensitively.
    ''' </summary>
    Private Function IsMatchingStringAsTagCodeNotInListFunction(ByVal songString As String) As Boolean
        If Me.Values Is Nothing Then Return True
        Dim matched As Boolean = False
        For i As Integer = Me.Values.Length - 1 To 0 Step -1
            If String.Compare(songString, Me.Values(i), StringComparison.OrdinalIgnoreCase) = 0 Then
                matched = True
                Exit For
            End If
        Next
        Return Not matched
    End Function

    Private Function IsMatchingStringDoesNotContainFunction(ByVal songString As String) As Boolean
        Return songString.IndexOf(Me.Value, StringComparison.OrdinalIgnoreCase) = -1
    End Function

    Private Function IsMatchingStringStartsWithFunction(ByVal songString As String) As Boolean
        Return songString.StartsWith(Me.Value, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function IsMatchingAnyFieldIsNullFunction(ByVal songString As String) As Boolean
        Return songString.Length = 0
    End Function

    Private Function IsMatchingFieldIsNull(ByVal track As MediaFile) As Boolean
        ' Split tags check their base tag. GenreCategory counts its values. The tags listed in the
        ' fifth case use HasTagValue, and all other tags test for an empty string.
        Select Case Me.Tag
            Case TagCode.Genre, TagCode.GenreSplits : Return Not track.HasTagValue(TagCode.Genre)
            Case TagCode.GenreCategory : Return track.GetStringCount(TagCode.GenreCategory) = 0
            Case TagCode.Artist, TagCode.ArtistPeople : Return Not track.HasTagValue(TagCode.Artist)
            Case TagCode.Composer, TagCode.ComposerPeople : Return Not track.HasTagValue(TagCode.Composer)
            Case TagCode.AlbumArtist, TagCode.SortAlbum, TagCode.SortAlbumArtist, TagCode.SortArtist, TagCode.SortComposer : Return Not track.HasTagValue(Me.Tag)
            Case Else : Return track.GetTagValue(Me.Tag).Length = 0
        End Select
    End Function

    Private Function IsMatchingFieldIsNotNull(ByVal track As MediaFile) As Boolean
        Return Not IsMatchingFieldIsNull(track)
    End Function

    Private Function IsMatchingStringMatchesRegExFunction(ByVal songString As String) As Boolean
        Return Me.matchesRegex IsNot Nothing AndAlso Me.matchesRegex.IsMatch(songString)
    End Function

#End Region

#Region "SetNumeric"

    ''' <summary>
    ''' When the current decimal separator is not a period, the period in the value is swapped for
    ''' it. For example, "3.5" then still parses.
    ''' </summary>
    Private Sub SetNumeric()
        If Me.Comparison <> QueryComparisonType.IsNull AndAlso Me.Comparison <> QueryComparisonType.IsNotNull AndAlso Not Double.TryParse(If(AppEnvironment.DecimalSeparatorIsPeriod, Me.Value, Me.Value.Replace("."c, AppEnvironment.DecimalSeparatorChar)), Me.targetTagCodeValue) Then
            ' An unparseable target becomes 0, except for FileBitrate, which gets a second try
            ' through Bitrate.TryParse. SecondValue is parsed the same way, whatever the first
            ' value gave.
            If Me.Tag <> TagCode.FileBitrate Then
                Me.targetTagCodeValue = 0
            Else
                Dim parsedRate As Bitrate = Nothing
                If Not parsedRate.TryParse(Me.Value) Then
                    Me.targetTagCodeValue = 0
                Else
                    Me.targetTagCodeValue = parsedRate.Value
                End If
            End If
        End If
        ' When SecondValue is Nothing, target2TagCodeValue keeps whatever it held before.
        If Me.SecondValue IsNot Nothing AndAlso Not Double.TryParse(If(AppEnvironment.DecimalSeparatorIsPeriod, Me.SecondValue, Me.SecondValue.Replace("."c, AppEnvironment.DecimalSeparatorChar)), Me.target2TagCodeValue) Then
            If Me.Tag <> TagCode.FileBitrate Then
                Me.target2TagCodeValue = 0
            Else
                Dim parsedRate As Bitrate = Nothing
                If Not parsedRate.TryParse(Me.SecondValue) Then
                    Me.target2TagCodeValue = 0
                Else
                    Me.target2TagCodeValue = parsedRate.Value
                End If
            End If
        End If
        Dim auditionComparisonType As QueryComparisonType = Me.Comparison
        If Me.Tag = TagCode.Rating Then
            ' Star inputs from 1 to 5 are scaled by 20 onto the stored scale, so 4 becomes 80 and
            ' 2.5 becomes 50. Values above 5 are taken as already scaled.
            If Me.targetTagCodeValue > 0 AndAlso Me.targetTagCodeValue <= 5 Then Me.targetTagCodeValue *= 20
            If Me.target2TagCodeValue > 0 AndAlso Me.target2TagCodeValue <= 5 Then Me.target2TagCodeValue *= 20
        ElseIf TagCache.GetDataType(Me.Tag) = DataType.Rating Then
            'other rating tags hold values 0 to 10
            Me.targetTagCodeValue = If(Me.targetTagCodeValue = 0, 0, RatingControl.RoundRating(Me.targetTagCodeValue) * 20 - 5)
            ' Because a displayed rating covers a band of stored values, Is and IsNot are turned
            ' into InRange and NotInRange over that band.
            Select Case auditionComparisonType
                Case QueryComparisonType.Is, QueryComparisonType.IsNot
                    auditionComparisonType = If(auditionComparisonType = QueryComparisonType.Is, QueryComparisonType.InRange, QueryComparisonType.NotInRange)
                    ' The band's upper edge comes from GetRatingAuditionHighValue. A lower edge
                    ' between 0 and 15 becomes Double.Epsilon, so any value above zero falls into
                    ' the lowest band.
                    Me.target2TagCodeValue = GetRatingAuditionHighValue(Me.targetTagCodeValue)
                    If Me.targetTagCodeValue > 0 AndAlso Me.targetTagCodeValue < 15 Then Me.targetTagCodeValue = Double.Epsilon
                ' These comparisons only need the band's lower edge.
                Case QueryComparisonType.GreaterThanEqual, QueryComparisonType.LessThan
                    If Me.targetTagCodeValue > 0 AndAlso Me.targetTagCodeValue < 15 Then Me.targetTagCodeValue = Double.Epsilon
                ' These comparisons use the band's upper edge, so stored values inside the target
                ' band do not count as greater than it.
                Case QueryComparisonType.GreaterThan, QueryComparisonType.LessThanEqual
                    If Me.targetTagCodeValue > 0 Then Me.targetTagCodeValue = GetRatingAuditionHighValue(Me.targetTagCodeValue)
                Case QueryComparisonType.InRange, QueryComparisonType.NotInRange
                    If Me.targetTagCodeValue > 0 AndAlso Me.targetTagCodeValue < 15 Then Me.targetTagCodeValue = Double.Epsilon
                    ' The second bound is rounded the same way and then moved up to its band's
                    ' upper edge, so the whole top band is inside the range.
                    Me.target2TagCodeValue = GetRatingAuditionHighValue(RatingControl.RoundRating(Me.target2TagCodeValue) * 20 - 5)
            End Select
        End If
        Me.TrackFilter = AddressOf IsMatchingNumericTagCode
        Select Case auditionComparisonType
            Case QueryComparisonType.Is : Me.originalMatchStringFunction = AddressOf IsMatchingNumericStringMatchesFunction
            Case QueryComparisonType.IsNot : Me.originalMatchStringFunction = AddressOf IsMatchingNumericStringDoesNotMatchFunction
            Case QueryComparisonType.LessThan : Me.originalMatchStringFunction = AddressOf IsMatchingNumericStringLessThanFunction
            Case QueryComparisonType.LessThanEqual : Me.originalMatchStringFunction = AddressOf IsMatchingNumericStringLessThanOrEqualFunction
            Case QueryComparisonType.GreaterThan
                Me.originalMatchStringFunction = Function(songString As String) As Boolean
                                                     Dim songValue As Double
                                                     ' An empty or unparsable track value never counts as
                                                     ' greater.
                                                     Return If(Double.TryParse(If(AppEnvironment.DecimalSeparatorIsPeriod, songString, songString.Replace("."c, AppEnvironment.DecimalSeparatorChar)), songValue), songValue > Me.targetTagCodeValue, False)
                                                 End Function
            Case QueryComparisonType.GreaterThanEqual
                Me.originalMatchStringFunction = Function(songString As String) As Boolean
                                                     Dim songValue As Double
                                                     Return If(Double.TryParse(If(AppEnvironment.DecimalSeparatorIsPeriod, songString, songString.Replace("."c, AppEnvironment.DecimalSeparatorChar)), songValue), songValue >= Me.targetTagCodeValue, False)
                                                 End Function
            Case QueryComparisonType.InRange : Me.originalMatchStringFunction = AddressOf IsMatchingNumericStringInRangeFunction
            Case QueryComparisonType.NotInRange : Me.originalMatchStringFunction = AddressOf IsMatchingNumericStringNotInRangeFunction
            Case QueryComparisonType.IsNull
                ' For rating tags, IsNull and IsNotNull also treat "-1" as empty.
                If Me.Tag = TagCode.Rating OrElse TagCache.GetDataType(Me.Tag) = DataType.Rating Then
                    Me.originalMatchStringFunction = AddressOf IsMatchingNumericStringIsNullRatingFunction
                Else
                    Me.originalMatchStringFunction = Function(songString As String) songString.Length = 0
                End If
            Case QueryComparisonType.IsNotNull
                If Me.Tag = TagCode.Rating OrElse TagCache.GetDataType(Me.Tag) = DataType.Rating Then
                    Me.originalMatchStringFunction = AddressOf IsMatchingNumericStringIsNotNullRatingFunction
                Else
                    Me.originalMatchStringFunction = Function(songString As String) songString.Length > 0
                End If
            Case Else : Me.originalMatchStringFunction = AddressOf IsMatchingAll ' do-nothing function
        End Select
    End Sub

    'for audition - maps out of range values from one (within range) which will display the same rating
    Private Shared Function GetRatingAuditionHighValue(ByVal ratingTagCodeValue As Double) As Double
        ' For example, 30 gives 40 minus Double.Epsilon, and anything from 90 up gives 100.
        Return If(ratingTagCodeValue < 90, ratingTagCodeValue + 10 - Double.Epsilon, 100)
    End Function

    Private Function IsMatchingNumericTagCode(ByVal track As MediaFile) As Boolean
        Dim songString As String
        ' These tags are read from track properties instead of tag text. A VBR quality of -1 is
        ' passed on as "99".
        Select Case Me.Tag
            Case TagCode.FileSampleRate
                songString = track.GetSampleRate().ToString()
            Case TagCode.FileSize
                songString = track.GetScaledFileSize().ToString()
            Case TagCode.FileBitrate
                songString = track.Bitrate.Value.ToString()
            Case TagCode.Rating
                songString = track.GetRating().ToString()
            Case TagCode.FileEncodingQuality
                songString = If(track.GetVbrQuality() = -1, "99", track.GetVbrQuality().ToString())
            Case Else
                songString = track.GetTagValue(Me.Tag)
        End Select
        Return Me.originalMatchStringFunction.Invoke(songString)
    End Function

    Private Function IsMatchingNumericStringMatchesFunction(ByVal songString As String) As Boolean
        Dim songValue As Double
        ' The result when parsing fails differs by matcher: equality and InRange reject, while
        ' IsNot, LessThan, LessThanEqual and NotInRange accept.
        If Not Double.TryParse(If(AppEnvironment.DecimalSeparatorIsPeriod, songString, songString.Replace("."c, AppEnvironment.DecimalSeparatorChar)), songValue) Then Return False
        Return songValue = Me.targetTagCodeValue
    End Function

    Private Function IsMatchingNumericStringDoesNotMatchFunction(ByVal songString As String) As Boolean
        Dim songValue As Double
        If Not Double.TryParse(If(AppEnvironment.DecimalSeparatorIsPeriod, songString, songString.Replace("."c, AppEnvironment.DecimalSeparatorChar)), songValue) Then Return True
        Return songValue <> Me.targetTagCodeValue
    End Function

    Private Function IsMatchingNumericStringLessThanFunction(ByVal songString As String) As Boolean
        Dim songValue As Double
        ' An empty or unparsable track value counts as less than any target.
        If Not Double.TryParse(If(AppEnvironment.DecimalSeparatorIsPeriod, songString, songString.Replace("."c, AppEnvironment.DecimalSeparatorChar)), songValue) Then Return True
        Return songValue < Me.targetTagCodeValue
    End Function

    Private Function IsMatchingNumericStringLessThanOrEqualFunction(ByVal songString As String) As Boolean
        Dim songValue As Double
        If Not Double.TryParse(If(AppEnvironment.DecimalSeparatorIsPeriod, songString, songString.Replace("."c, AppEnvironment.DecimalSeparatorChar)), songValue) Then Return True
        Return songValue <= Me.targetTagCodeValue
    End Function

    Private Function IsMatchingNumericStringInRangeFunction(ByVal songString As String) As Boolean
        Dim songValue As Double
        ' Both bounds are inclusive.
        If Not Double.TryParse(If(AppEnvironment.DecimalSeparatorIsPeriod, songString, songString.Replace("."c, AppEnvironment.DecimalSeparatorChar)), songValue) Then Return False
        Return songValue >= Me.targetTagCodeValue AndAlso songValue <= Me.target2TagCodeValue
    End Function

    Private Function IsMatchingNumericStringNotInRangeFunction(ByVal songString As String) As Boolean
        Dim songValue As Double
        If Not Double.TryParse(If(AppEnvironment.DecimalSeparatorIsPeriod, songString, songString.Replace("."c, AppEnvironment.DecimalSeparatorChar)), songValue) Then Return True
        Return songValue < Me.targetTagCodeValue OrElse songValue > Me.target2TagCodeValue
    End Function

    Private Function IsMatchingNumericStringIsNullRatingFunction(ByVal songString As String) As Boolean
        Return songString = "-1" OrElse songString.Length = 0
    End Function

    Private Function IsMatchingNumericStringIsNotNullRatingFunction(ByVal songString As String) As Boolean
        Return songString <> "-1" AndAlso songString.Length > 0
    End Function

#End Region

#Region "SetBoolean"

    Private Sub SetBoolean()
        Me.TrackFilter = AddressOf IsMatchingBoolean
    End Sub

    Private Function IsMatchingBoolean(ByVal track As MediaFile) As Boolean
        ' Is matches ticked tracks. Any other comparison matches tracks that are not ticked.
        Return If(Me.Comparison = QueryComparisonType.Is, track.IsTickedOff(), Not track.IsTickedOff())
    End Function

#End Region

#Region "SetDate"

    Private Sub SetDate()
        Me.TrackFilter = AddressOf IsMatchingDateTagCode
        Select Case Me.Comparison
            Case QueryComparisonType.InTheLast, QueryComparisonType.NotInTheLast
                SetDateSettingsFromText()
            Case QueryComparisonType.IsNull, QueryComparisonType.IsNotNull
            Case Else
                ' The Year tag skips date parsing, because its matchers compare the strings Value
                ' and SecondValue directly.
                If Me.Tag <> TagCode.Year Then
                    ' A four-character value is read as a year and becomes 1 January of that year.
                    ' Anything else goes through DateTime.TryParse. A failed year parse leaves the
                    ' previous target, while a failed date parse leaves DateTime.MinValue.
                    If Me.Value IsNot Nothing AndAlso Me.Value.Length = 4 Then
                        Dim targetYear As Integer
                        If Integer.TryParse(Me.Value, targetYear) Then Me.targetDateTime = New DateTime(targetYear, 1, 1)
                    Else
                        DateTime.TryParse(Me.Value, Me.targetDateTime)
                    End If
                    If Me.SecondValue IsNot Nothing Then
                        If Me.SecondValue.Length = 4 Then
                            Dim targetYear As Integer
                            If Integer.TryParse(Me.SecondValue, targetYear) Then Me.target2DateTime = New DateTime(targetYear, 1, 1)
                        Else
                            DateTime.TryParse(Me.SecondValue, Me.target2DateTime)
                        End If
                    End If
                End If
        End Select
        Select Case Me.Comparison
            Case QueryComparisonType.Is : Me.originalMatchStringFunction = AddressOf IsMatchingDateStringMatches
            Case QueryComparisonType.IsNot : Me.originalMatchStringFunction = AddressOf IsMatchingDateStringDoesNotMatch
            ' LessThan is built as "not on or after", and LessThanEqual as "not after".
            Case QueryComparisonType.LessThan : Me.originalMatchStringFunction = Function(songString As String) Not IsMatchingDateStringMoreThanOrEqualMatches(songString)
            Case QueryComparisonType.LessThanEqual : Me.originalMatchStringFunction = AddressOf IsMatchingDateStringNotMoreThan
            Case QueryComparisonType.GreaterThan : Me.originalMatchStringFunction = AddressOf IsMatchingDateStringMoreThanMatches
            Case QueryComparisonType.GreaterThanEqual : Me.originalMatchStringFunction = AddressOf IsMatchingDateStringMoreThanOrEqualMatches
            ' The fixed ranges and the relative "in the last" windows share one matcher. They
            ' differ only in how the two bounds were filled.
            Case QueryComparisonType.InRange, QueryComparisonType.InTheLast : Me.originalMatchStringFunction = AddressOf IsMatchingDateStringInRangeMatches
            Case QueryComparisonType.NotInRange, QueryComparisonType.NotInTheLast : Me.originalMatchStringFunction = AddressOf IsMatchingDateStringNotInRangeMatches
            Case QueryComparisonType.IsNull : Me.originalMatchStringFunction = Function(songString As String) songString.Length = 0
            Case QueryComparisonType.IsNotNull : Me.originalMatchStringFunction = AddressOf IsMatchingDateStringIsNotNull
            Case Else : Me.originalMatchStringFunction = AddressOf IsMatchingAll ' do-nothing function
        End Select
    End Sub

    Private Sub SetDateSettingsFromText()
        ' Text that cannot be read as a relative period becomes zero days.
        If Not RelativeTime.TryParse(Me.Value, Me.groupingDateSettings) Then
            Me.groupingDateSettings.Amount = 0
            Me.groupingDateSettings.Unit = TimeSpan2.Day
        End If
        Me.targetDateTime = Me.groupingDateSettings.GetStartDate()
        Me.target2DateTime = Me.groupingDateSettings.GetEndOfToday()
    End Sub

    Private Function IsMatchingDateTagCode(ByVal track As MediaFile) As Boolean
        Select Case Me.Tag
            Case TagCode.FileDateAdded
                ' File dates are passed on as local tick counts, and the matchers rebuild a
                ' DateTime from that number.
                Return Me.originalMatchStringFunction.Invoke(track.DateAdded.ToLocalTime().Ticks.ToString())
            Case TagCode.FileDateModified
                Return Me.originalMatchStringFunction.Invoke(track.DateModified.ToLocalTime().Ticks.ToString())
            Case TagCode.FileLastPlayed
                Return Me.originalMatchStringFunction.Invoke(track.LastPlayed.ToLocalTime().Ticks.ToString())
            Case TagCode.EpisodeDate
                ' Only playlist entries carry an episode date. Other tracks pass "0", which the
                ' matchers read as DateTime.MinValue.
                Dim entry As PlaylistEntry = TryCast(CObj(track), PlaylistEntry)
                If entry Is Nothing Then
                    Return Me.originalMatchStringFunction.Invoke("0")
                Else
                    Return Me.originalMatchStringFunction.Invoke(entry.EpisodeDate.ToLocalTime().Ticks.ToString())
                End If
            Case Else
                Return Me.originalMatchStringFunction.Invoke(track.GetTagValue(Me.Tag))
        End Select
    End Function

    Private Function IsMatchingDateStringMatches(ByVal songString As String) As Boolean
        Dim songDate As DateTime
        Select Case Me.Tag
            Case TagCode.FileDateAdded, TagCode.FileDateModified, TagCode.FileLastPlayed, TagCode.EpisodeDate
                songDate = New DateTime(CLng(songString), DateTimeKind.Local)
            Case TagCode.Year
                ' Year is compared as an ordinal string, so years order correctly only when they
                ' have the same length. For example, "999" sorts after "1999".
                Return String.Compare(songString, Me.Value, StringComparison.Ordinal) = 0
            Case Else
                If songString.Length = 4 Then
                    Dim targetYear As Integer
                    If Not Integer.TryParse(songString, targetYear) Then Return False
                    ' A year of zero or less is clamped to 1, because DateTime cannot hold year 0.
                    ' Equality then compares calendar dates only and ignores the time of day.
                    songDate = New DateTime(If(targetYear <= 0, 1, targetYear), 1, 1)
                Else
                    If Not DateTime.TryParse(songString, songDate) Then Return False
                End If
        End Select
        Return DateTime.Compare(songDate.Date, Me.targetDateTime.Date) = 0
    End Function

    Private Function IsMatchingDateStringDoesNotMatch(ByVal songString As String) As Boolean
        Return Not IsMatchingDateStringMatches(songString)
    End Function

    Private Function IsMatchingDateStringNotMoreThan(ByVal songString As String) As Boolean
        Return Not IsMatchingDateStringMoreThanMatches(songString)
    End Function

    Private Function IsMatchingDateStringMoreThanMatches(ByVal songString As String) As Boolean
        Dim songDate As DateTime
        Select Case Me.Tag
            Case TagCode.FileDateAdded, TagCode.FileDateModified, TagCode.FileLastPlayed, TagCode.EpisodeDate
                songDate = New DateTime(CLng(songString), DateTimeKind.Local)
            Case TagCode.Year
                Return String.Compare(songString, Me.Value, StringComparison.Ordinal) > 0
            Case Else
                If songString.Length = 4 Then
                    Dim targetYear As Integer
                    If Not Integer.TryParse(songString, targetYear) Then Return False
                    songDate = New DateTime(If(targetYear <= 0, 1, targetYear), 1, 1)
                Else
                    If Not DateTime.TryParse(songString, songDate) Then Return False
                End If
        End Select
        ' "More than" means a later calendar date; the time of day is ignored.
        Return DateTime.Compare(songDate.Date, Me.targetDateTime.Date) > 0
    End Function

    Private Function IsMatchingDateStringMoreThanOrEqualMatches(ByVal songString As String) As Boolean
        Dim songDate As DateTime
        Select Case Me.Tag
            Case TagCode.FileDateAdded, TagCode.FileDateModified, TagCode.FileLastPlayed, TagCode.EpisodeDate
                songDate = New DateTime(CLng(songString), DateTimeKind.Local)
            Case TagCode.Year
                Return String.Compare(songString, Me.Value, StringComparison.Ordinal) >= 0
            Case Else
                If songString.Length = 4 Then
                    Dim targetYear As Integer
                    If Not Integer.TryParse(songString, targetYear) Then Return False
                    songDate = New DateTime(If(targetYear <= 0, 1, targetYear), 1, 1)
                Else
                    If Not DateTime.TryParse(songString, songDate) Then Return False
                End If
        End Select
        ' This is the same check as the one above, with the target date itself counted as a match.
        Return DateTime.Compare(songDate.Date, Me.targetDateTime.Date) >= 0
    End Function

    Private Function IsMatchingDateStringInRangeMatches(ByVal songString As String) As Boolean
        Dim songDate As DateTime
        Select Case Me.Tag
            Case TagCode.FileDateAdded, TagCode.FileDateModified, TagCode.FileLastPlayed, TagCode.EpisodeDate
                songDate = New DateTime(CLng(songString), DateTimeKind.Local)
            Case TagCode.Year
                ' Year ranges are inclusive ordinal string comparisons against both Value and
                ' SecondValue.
                Return String.Compare(songString, Me.Value, StringComparison.Ordinal) >= 0 AndAlso String.Compare(songString, Me.SecondValue, StringComparison.Ordinal) <= 0
            Case Else
                If songString.Length = 4 Then
                    Dim targetYear As Integer
                    If Not Integer.TryParse(songString, targetYear) Then Return False
                    songDate = New DateTime(If(targetYear <= 0, 1, targetYear), 1, 1)
                Else
                    If Not DateTime.TryParse(songString, songDate) Then Return False
                End If
        End Select
        ' With a day unit, the exact timestamps are compared against the window bounds. Any other
        ' unit compares calendar dates only.
        If Me.groupingDateSettings.Unit = TimeSpan2.Day Then
            Return DateTime.Compare(songDate, Me.targetDateTime) >= 0 AndAlso DateTime.Compare(songDate, Me.target2DateTime) <= 0
        Else
            Return DateTime.Compare(songDate.Date, Me.targetDateTime.Date) >= 0 AndAlso DateTime.Compare(songDate.Date, Me.target2DateTime.Date) <= 0
        End If
    End Function

    Private Function IsMatchingDateStringNotInRangeMatches(ByVal songString As String) As Boolean
        Return Not IsMatchingDateStringInRangeMatches(songString)
    End Function

    Private Function IsMatchingDateStringIsNotNull(ByVal songString As String) As Boolean
        Return songString.Length > 0
    End Function

#End Region

#Region "SetTime"

    Private Sub SetTime()
        ' An unparsable Value is rewritten to "0:00". The SecondValue check runs only when that
        ' first test is false, and an unparsable SecondValue is also rewritten to "0:00".
        If Me.Comparison <> QueryComparisonType.IsNull AndAlso Me.Comparison <> QueryComparisonType.IsNotNull AndAlso Not Duration.TryParse(Me.Value, Me.lowerTimeSpan) Then
            Me.Value = "0:00"
        ElseIf Me.SecondValue IsNot Nothing AndAlso Not Duration.TryParse(Me.SecondValue, Me.upperTimespan) Then
            Me.SecondValue = "0:00"
        End If
        Me.TrackFilter = AddressOf IsMatchingTimeTagCode
        Select Case Me.Comparison
            Case QueryComparisonType.Is : Me.originalMatchStringFunction = AddressOf IsMatchingTimeStringMatches
            Case QueryComparisonType.IsNot : Me.originalMatchStringFunction = AddressOf IsMatchingTimeStringDoesNotMatch
            ' LessThan is built as "not greater", so equal durations and unparsable track values
            ' also pass. LessThanEqual and GreaterThanEqual fall to the accept-all matcher.
            Case QueryComparisonType.LessThan : Me.originalMatchStringFunction = Function(songString As String) Not IsMatchingTimeStringMoreThanMatches(songString)
            Case QueryComparisonType.GreaterThan : Me.originalMatchStringFunction = AddressOf IsMatchingTimeStringMoreThanMatches
            Case QueryComparisonType.InRange : Me.originalMatchStringFunction = AddressOf IsMatchingTimeStringInRangeMatches
            Case QueryComparisonType.NotInRange : Me.originalMatchStringFunction = AddressOf IsMatchingTimeStringNotInRangeMatches
            Case QueryComparisonType.IsNull : Me.originalMatchStringFunction = AddressOf IsMatchingTimeStringIsNull
            Case QueryComparisonType.IsNotNull : Me.originalMatchStringFunction = AddressOf IsMatchingTimeStringIsNotNull
            Case Else : Me.originalMatchStringFunction = AddressOf IsMatchingAll ' do-nothing function
        End Select
    End Sub

    Private Function IsMatchingTimeTagCode(ByVal track As MediaFile) As Boolean
        Return Me.originalMatchStringFunction.Invoke(track.GetTagValue(Me.Tag))
    End Function

    Private Function IsMatchingTimeStringMatches(ByVal songString As String) As Boolean
        Dim songMilliseconds As Integer
        ' A track value that cannot be parsed as a duration never equals the target.
        If Not Duration.TryParse(songString, songMilliseconds) Then Return False
        Return songMilliseconds = Me.lowerTimeSpan.Milliseconds
    End Function

    Private Function IsMatchingTimeStringDoesNotMatch(ByVal songString As String) As Boolean
        Return Not IsMatchingTimeStringMatches(songString)
    End Function

    Private Function IsMatchingTimeStringMoreThanMatches(ByVal songString As String) As Boolean
        Dim songMilliseconds As Integer
        If Not Duration.TryParse(songString, songMilliseconds) Then Return False
        Return songMilliseconds > Me.lowerTimeSpan.Milliseconds
    End Function

    Private Function IsMatchingTimeStringInRangeMatches(ByVal songString As String) As Boolean
        Dim songMilliseconds As Integer
        If Not Duration.TryParse(songString, songMilliseconds) Then Return False
        ' Both bounds are inclusive, and unparsable track values fall outside the range.
        Return songMilliseconds >= Me.lowerTimeSpan.Milliseconds AndAlso songMilliseconds <= Me.upperTimespan.Milliseconds
    End Function

    Private Function IsMatchingTimeStringNotInRangeMatches(ByVal songString As String) As Boolean
        Return Not IsMatchingTimeStringInRangeMatches(songString)
    End Function

    Private Function IsMatchingTimeStringIsNull(ByVal songString As String) As Boolean
        Return songString.Length = 0
    End Function

    Private Function IsMatchingTimeStringIsNotNull(ByVal songString As String) As Boolean
        Return songString.Length > 0
    End Function

#End Region

    ''' <summary>
    ''' String-level matchers have this shape, and the track-level wrappers call them after
    ''' converting the track's value to text.
    ''' </summary>
    Private Delegate Function StringMatcher(ByVal text As String) As Boolean

End Class
