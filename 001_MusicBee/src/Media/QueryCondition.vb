' Tests media files against one condition on one field, such as a tag containing some text, a
' number lying in a range or a date falling in the last few days, and can chain a nested query
' with And or Or. Initialise looks up the field's data type and builds two delegates. Compare
' takes a MediaFile and pulls out the value to test, and executeCompare tests that value, as a
' string, against bounds that were parsed once into private fields. Each file evaluation then runs
' only the delegates and never re-parses the condition. RefreshConditionalParameters must run
' before evaluation when the condition uses Similar or the playing-track value, and
' SetNestConditions must come after any initialisation because it wraps whichever Compare is
' current.
Imports MusicBee.Forms
Imports MusicBee.Api.Helpers
Imports MusicBee.Helpers
Imports MusicBee.Managers
Imports MusicBee.Managers.Dispatching
Imports MusicBee.Managers.Dm
Imports MusicBee.Managers.Persistence
Imports MusicBee.Models
Imports MusicBee.Playback
Imports MusicBee.Util.Enumerables
Imports MusicBee.Views
Imports System.Text.RegularExpressions

Namespace Media

    ''' <summary>
    ''' The public fields hold the condition as it was entered. The private fields cache parsed
    ''' forms of those values, and only the data-type branch chosen in Initialise fills them in.
    ''' </summary>
    Friend Class QueryCondition
        ''' <summary>
        ''' TagCode.None makes the condition test every tag of a file instead of one field.
        ''' </summary>
        Public Field As TagCode
        Public ComparisonType As QueryComparisonType
        ''' <summary>
        ''' CompareTo1 is the main comparison value or the start of a range. Some initialisers
        ''' rewrite it: RatingLoveBan becomes "B" or "L", ArtistTouring becomes "Y", and an
        ''' unparseable time becomes "0:00".
        ''' </summary>
        Public CompareTo1 As String
        ''' <summary>
        ''' CompareTo2 is the end of a range. It is Nothing for single-value comparisons, and the
        ''' number, date and time initialisers skip it in that case.
        ''' </summary>
        Public CompareTo2 As String
        ''' <summary>
        ''' Initialise replaces a Nothing list with an empty one. RefreshConditionalParameters
        ''' rebuilds the list for Similar conditions.
        ''' </summary>
        Public CompareToList As List(Of String)
        ''' <summary>
        ''' Compare is the entry point callers invoke for each file. While a nest is set it points
        ''' at NestComparer, and the condition's own comparer is kept in baseCompare.
        ''' </summary>
        Public Compare As CompareDelegate
        Public NestType As QueryNestType
        Public Nest As Query
        ''' <summary>
        ''' baseCompare is set only while Nest is non-null. SetNestConditions moves it back into
        ''' Compare when the nest is removed.
        ''' </summary>
        Private baseCompare As CompareDelegate
        ''' <summary>
        ''' executeCompare tests one value that Compare has already pulled out of the file as a
        ''' string. Which comparer it holds depends on both the data type and the comparison type.
        ''' </summary>
        Private executeCompare As QueryCondition.ExecuteCompareDelegate
        Private ignoreNamePrefixes As Boolean
        ''' <summary>
        ''' compareToValues and orIndices are filled only for any-field (TagCode.None) conditions
        ''' using Is or IsIn. They are handed unchanged to MediaFile.TagsContain.
        ''' </summary>
        Private compareToValues As String()
        Private orIndices As Integer()
        ''' <summary>
        ''' This flag is true when a Playlists condition value ends in a backslash, which switches
        ''' the test from one playlist to a playlist folder.
        ''' </summary>
        Private stringComparePlaylistFolders As Boolean
        Private compareToRegex As Regex
        ''' <summary>
        ''' compareToCurrent holds the playing track's value for the condition's field, captured by
        ''' RefreshConditionalParameters. It is Nothing when nothing is playing.
        ''' </summary>
        Private compareToCurrent As String
        ''' <summary>
        ''' These are the numeric bounds after locale parsing and after any rating rescaling in
        ''' NumberComparerInitialise.
        ''' </summary>
        Private numberCompareTo1, numberCompareTo2 As Double
        ''' <summary>
        ''' The date bounds come either from CompareTo1 and CompareTo2 or, for InTheLast and
        ''' NotInTheLast, from dateCompareToSpan.
        ''' </summary>
        Private dateCompareToValue1, dateCompareToValue2 As Date
        Private dateCompareToSpan As DateSpan
        Private timeCompareToValue1, timeCompareToValue2 As Duration

        Public Sub New()
        End Sub

        ''' <summary>
        ''' A Nothing value builds an IsNull test. Any other value, including an empty string,
        ''' builds an exact Is match.
        ''' </summary>
        Public Sub New(ByVal field As TagCode, ByVal compareTo As String)
            If compareTo Is Nothing Then
                Initialise(field, QueryComparisonType.IsNull, Nothing, Nothing, Nothing)
            Else
                Initialise(field, QueryComparisonType.Is, compareTo, Nothing, Nothing)
            End If
        End Sub

        Public Sub New(ByVal field As TagCode, ByVal comparisonType As QueryComparisonType, ByVal compareTo As String)
            Initialise(field, comparisonType, compareTo, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' ignoreNamePrefixes is assigned after Initialise, but only StringFieldMultiValueCompare
        ''' reads it, and only when a file is compared, so assigning it late still takes effect.
        ''' </summary>
        Public Sub New(ByVal field As TagCode, ByVal comparisonType As QueryComparisonType, ByVal compareTo As String, ByVal ignoreNamePrefixes As Boolean)
            Initialise(field, comparisonType, compareTo, Nothing, Nothing)
            Me.ignoreNamePrefixes = ignoreNamePrefixes
        End Sub

        Public Sub New(ByVal field As TagCode, ByVal comparisonType As QueryComparisonType, ByVal compareToStartOfRange As String, ByVal compareToEndOfRange As String)
            Initialise(field, comparisonType, compareToStartOfRange, compareToEndOfRange, Nothing)
        End Sub

        Public Sub New(ByVal field As TagCode, ByVal comparisonType As QueryComparisonType, ByVal compareToList As List(Of String))
            Initialise(field, comparisonType, Nothing, Nothing, compareToList)
        End Sub

        ''' <summary>
        ''' Stores the raw condition and then picks the comparers by the field's data type. A data
        ''' type not listed in the Select leaves Compare and executeCompare as they were. Every
        ''' initialiser replaces Compare, so calling this after SetNestConditions drops the
        ''' NestComparer wrapper while Nest stays set.
        ''' </summary>
        Private Sub Initialise(ByVal newField As TagCode,
            ByVal newComparisonType As QueryComparisonType,
            ByVal newCompareTo1 As String,
            ByVal newCompareTo2 As String,
            ByVal newCompareToList As List(Of String))

            Me.Field = newField
            Me.ComparisonType = newComparisonType
            Me.CompareTo1 = newCompareTo1
            Me.CompareTo2 = newCompareTo2
            Me.CompareToList = If(newCompareToList Is Nothing, New List(Of String), newCompareToList)

            ' Any-field conditions always use the string comparers because each tag value is
            ' tested as text.
            If newField = TagCode.None Then
                StringComparerInitialise()
                Return
            End If

            Select Case Fields.GetDataType(newField)
                Case DataType.String, DataType.Enum : StringComparerInitialise()
                Case DataType.Number, DataType.Rating : NumberComparerInitialise()
                Case DataType.Date : DateComparerInitialise()
                Case DataType.Time : TimeComparerInitialise()
                Case DataType.Boolean : BooleanComparerInitialise()
            End Select
        End Sub

        ''' <summary>
        ''' Only date and numeric conditions rebuild their parsed bounds here. Other types keep the
        ''' delegates chosen from the earlier value, although the string comparers that read
        ''' CompareTo1 directly see the new text. The date and number initialisers also reassign
        ''' Compare, so call this before SetNestConditions.
        ''' </summary>
        Public Sub SetCompareTo(ByVal text As String)
            CompareTo1 = text
            Select Case Fields.GetDataType(Field)
                Case DataType.Date : DateComparerInitialise()
                Case DataType.Number, DataType.Rating : NumberComparerInitialise()
            End Select
        End Sub

        ''' <summary>
        ''' There are three transitions. Adding a nest where there was none saves Compare and points
        ''' it at NestComparer. Removing an existing nest restores the saved comparer. Replacing one
        ''' nest with another only swaps Nest and keeps the wrapper, so baseCompare is never
        ''' overwritten with the wrapper itself.
        ''' </summary>
        Public Sub SetNestConditions(ByVal nestType As QueryNestType, ByVal query As Query)
            If Nest Is Nothing AndAlso query IsNot Nothing Then
                baseCompare = Compare
                Compare = New CompareDelegate(AddressOf NestComparer)
            ElseIf Nest IsNot Nothing AndAlso query Is Nothing Then
                Compare = baseCompare
                baseCompare = Nothing
            End If
            Nest = query
            Me.NestType = nestType
        End Sub

        ''' <summary>
        ''' Parses a field name and a comparison-type name, then initialises with a single value. If
        ''' either name fails to parse, it returns False before touching any state. The other
        ''' TryParse overloads follow the same steps with a different set of values.
        ''' </summary>
        Public Function TryParse(ByVal field As String, ByVal comparisonType As String, ByVal compareTo As String) As Boolean
            Dim parsedField As TagCode
            If Not Fields.TryParse(field, parsedField) Then Return False
            Dim parsedComparisonType As [Enum]
            If Not EnumHelper.TryParse(GetType(QueryComparisonType), comparisonType, parsedComparisonType) Then Return False
            Initialise(parsedField, DirectCast(parsedComparisonType, QueryComparisonType), compareTo, Nothing, Nothing)
            Return True
        End Function

        Public Function TryParse(ByVal field As String, ByVal comparisonType As String) As Boolean
            Dim parsedField As TagCode
            If Not Fields.TryParse(field, parsedField) Then Return False
            Dim parsedComparisonType As [Enum]
            If Not EnumHelper.TryParse(GetType(QueryComparisonType), comparisonType, parsedComparisonType) Then Return False
            ' An empty value is passed here. For StartsWith and Contains this selects NullCompare
            ' in StringComparerInitialise, so the condition matches every file.
            Initialise(parsedField, DirectCast(parsedComparisonType, QueryComparisonType), "", Nothing, Nothing)
            Return True
        End Function

        Public Function TryParse(ByVal field As String, ByVal comparisonType As String, ByVal compareStartOfRange As String, ByVal compareToEndOfRange As String) As Boolean
            Dim parsedField As TagCode
            If Not Fields.TryParse(field, parsedField) Then Return False
            Dim parsedComparisonType As [Enum]
            If Not EnumHelper.TryParse(GetType(QueryComparisonType), comparisonType, parsedComparisonType) Then Return False
            Initialise(parsedField, DirectCast(parsedComparisonType, QueryComparisonType), compareStartOfRange, compareToEndOfRange, Nothing)
            Return True
        End Function

        Public Function TryParse(ByVal field As String, ByVal comparisonType As String, ByVal compareToList As List(Of String)) As Boolean
            Dim parsedField As TagCode
            If Not Fields.TryParse(field, parsedField) Then Return False
            Dim parsedComparisonType As [Enum]
            If Not EnumHelper.TryParse(GetType(QueryComparisonType), comparisonType, parsedComparisonType) Then Return False
            Initialise(parsedField, DirectCast(parsedComparisonType, QueryComparisonType), Nothing, Nothing, compareToList)
            Return True
        End Function

        ''' <summary>
        ''' Recomputes the values that depend on library or playback state rather than on the stored
        ''' condition. It must be called before evaluating a Similar condition or one whose value is
        ''' the playing-track value, because those comparers read only the cached list or
        ''' compareToCurrent.
        ''' </summary>
        Public Sub RefreshConditionalParameters()
            If ComparisonType = QueryComparisonType.Similar Then
                ' With no explicit value, Similar takes its seed from the playing track. With
                ' nothing playing, the list stays empty and StringIsInCompare then matches
                ' nothing.
                If String.IsNullOrEmpty(CompareTo1) Then
                    Me.CompareToList = New List(Of String)
                    Dim currentFile As MediaFile = Player.CurrentMedia
                    If currentFile Is Nothing Then Return
                    If Field = TagCode.ArtistAndTitle Then
                        Me.CompareToList.Add(currentFile(TagCode.ArtistAndTitle))
                        ' The similarity setting goes to GetSimilarTracks multiplied by 100 and
                        ' truncated to an integer. For example, 0.75 becomes 75, while
                        ' GetSimilarArtists below receives the setting unchanged.
                        For Each file As MediaFile In AutoDjPlayManager.GetSimilarTracks(Library.GetFiles(True), currentFile(TagCode.Artist), currentFile(TagCode.Title), CInt(Settings.PlayerSettings.AutoDj.MinimumSimilarityRating * 100))
                            Me.CompareToList.Add(file(TagCode.ArtistAndTitle))
                        Next
                    Else
                        Me.CompareToList.Add(currentFile(TagCode.Artist))
                        Me.CompareToList.AddRange(ArtistManager.Recommendations.GetSimilarArtists(currentFile(TagCode.Artist), Settings.PlayerSettings.AutoDj.MinimumSimilarityRating))
                    End If
                Else
                    ' An explicit value on the ArtistAndTitle field leaves the list empty, so the
                    ' IsIn test used for Similar finds nothing to match.
                    If Field = TagCode.ArtistAndTitle Then
                        Me.CompareToList = New List(Of String)
                        Return
                    End If
                    ' Each split value and each of its similar artists is gathered into a set that
                    ' ignores case. For example, two seeds that share a similar artist add that
                    ' artist once, and "abba" and "ABBA" collapse to one entry.
                    Dim hs As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                    For Each s As String In StringHelper.GetSplitValues(CompareTo1)
                        hs.Add(s)
                        For Each x As String In ArtistManager.Recommendations.GetSimilarArtists(s, Settings.PlayerSettings.AutoDj.MinimumSimilarityRating)
                            hs.Add(x)
                        Next
                    Next
                    Me.CompareToList = New List(Of String)(hs)
                End If
            Else
                ' For every other comparison type, this only captures the playing track's value
                ' for the playing-track comparers. The people and split fields read their base
                ' tag, such as Artist for ArtistPeople.
                Dim currentFile As MediaFile = Player.CurrentMedia
                If currentFile Is Nothing Then
                    compareToCurrent = Nothing
                Else
                    Select Case Field
                        Case TagCode.ArtistPeople : compareToCurrent = currentFile(TagCode.Artist)
                        Case TagCode.ComposerPeople : compareToCurrent = currentFile(TagCode.Composer)
                        Case TagCode.GenreSplits : compareToCurrent = currentFile(TagCode.Genre)
                        Case Else : compareToCurrent = currentFile(Field)
                    End Select
                End If
            End If
        End Sub

        Public NotOverridable Overrides Function ToString() As String
            Return ToString(True)
        End Function

        ''' <summary>
        ''' With descriptiveTags False the field is named by its enum name, with people and split
        ''' fields folded to their base tag. With True it uses localised display titles. The value
        ''' text is then placed into a localised template chosen by ComparisonType.
        ''' </summary>
        Public Overloads Function ToString(ByVal descriptiveTags As Boolean) As String
            Dim fieldText As String
            If Not descriptiveTags Then
                Select Case Field
                    Case TagCode.ArtistPeople : fieldText = "Artist"
                    Case TagCode.ComposerPeople : fieldText = "Composer"
                    Case TagCode.GenreSplits : fieldText = "Genre"
                    Case TagCode.None : fieldText = "None"
                    Case Else : fieldText = Field.ToString
                End Select
            Else
                Select Case Field
                    Case TagCode.ArtistPeople : fieldText = Fields.GetDisplayTitle(TagCode.Artist)
                    Case TagCode.ComposerPeople : fieldText = Fields.GetDisplayTitle(TagCode.Composer)
                    Case TagCode.GenreSplits : fieldText = Fields.GetDisplayTitle(TagCode.Genre)
                    Case TagCode.FileTickedFlag : fieldText = Localisation.GetTranslation("Main.msg.TickedM", "Ticked")
                    Case TagCode.None : fieldText = Localisation.GetTranslation("AP.msg.AnFi", "Any Field")
                    Case Else : fieldText = Fields.GetDisplayTitle(Field)
                End Select
            End If
            Dim valueText As String = CompareTo1
            Dim ratingValue As Integer
            ' Integer ratings are shown as a 1-to-5 string. If that helper returns an empty
            ' string, the localised word for unknown is shown instead.
            If Field = TagCode.Rating Then
                If Integer.TryParse(valueText, ratingValue) Then
                    valueText = StringHelper.GetRating1To5String(ratingValue)
                    If valueText.Length = 0 Then valueText = Localisation.GetTranslation("dSum.msg.Unknown", "Unknown")
                End If
            ElseIf Field = TagCode.FileTickedFlag Then
                valueText = "true"
            End If
            Dim text As String = Nothing
            Select Case ComparisonType
                Case QueryComparisonType.Contains
                    text = String.Format(Localisation.GetTranslation("Main.msg.0co{", "{0} contains '{1}'"), fieldText, valueText)
                Case QueryComparisonType.DoesNotContain
                    text = String.Format(Localisation.GetTranslation("Main.msg.dnc", "{0} does not contain '{1}'"), fieldText, valueText)
                Case QueryComparisonType.Is
                    text = String.Format(Localisation.GetTranslation("Main.msg.0is{", "{0} is '{1}'"), fieldText, valueText)
                Case QueryComparisonType.IsNot
                    text = String.Format(Localisation.GetTranslation("Main.msg.in", "{0} is not '{1}'"), fieldText, valueText)
                Case QueryComparisonType.IsNull
                    text = String.Format(Localisation.GetTranslation("Main.msg.0isnu", "{0} is null"), fieldText)
                Case QueryComparisonType.IsNotNull
                    text = String.Format(Localisation.GetTranslation("Main.msg.inn", "{0} is not null"), fieldText)
                Case QueryComparisonType.StartsWith
                    text = String.Format(Localisation.GetTranslation("Main.msg.sw", "{0} starts with '{1}'"), fieldText, valueText)
                Case QueryComparisonType.EndsWith
                    text = String.Format(Localisation.GetTranslation("Main.msg.ew", "{0} ends with '{1}'"), fieldText, valueText)
                Case QueryComparisonType.LessThan
                    text = String.Format(Localisation.GetTranslation("Main.msg.0<1", "{0} < {1}"), fieldText, valueText)
                Case QueryComparisonType.LessThanEqual
                    text = String.Format("{0} <= {1}", fieldText, valueText)
                Case QueryComparisonType.GreaterThan
                    text = String.Format(Localisation.GetTranslation("Main.msg.0>1", "{0} > {1}"), fieldText, valueText)
                Case QueryComparisonType.GreaterThanEqual
                    text = String.Format("{0} >= {1}", fieldText, valueText)
                Case QueryComparisonType.InRange
                    text = String.Format(Localisation.GetTranslation("Main.msg.it", "{0} in {1} to {2}"), fieldText, valueText, CompareTo2)
                Case QueryComparisonType.NotInRange
                    text = String.Format(Localisation.GetTranslation("Main.msg.nit", "{0} not in {1} to {2}"), fieldText, valueText, CompareTo2)
                Case QueryComparisonType.InTheLast
                    text = String.Format(Localisation.GetTranslation("Main.msg.itl", "{0} in the last {1}"), fieldText, valueText)
                Case QueryComparisonType.NotInTheLast
                    text = String.Format(Localisation.GetTranslation("Main.msg.nitl", "{0} not in the last {1}"), fieldText, valueText)
                Case QueryComparisonType.IsIn
                    ' Each list entry is quoted and prefixed with a comma, and the first comma is
                    ' then cut off. For example, {a, b} gives ,"a","b" and then "a","b". An empty
                    ' list shows nothing.
                    Dim quotedValues As String = ""
                    For Each s As String In CompareToList
                        quotedValues &= ",""" & s & """"
                    Next
                    text = String.Format(Localisation.GetTranslation("Main.msg.0in1", "{0} in {1}"), fieldText, If(quotedValues.Length = 0, "", quotedValues.Substring(1)))
                Case QueryComparisonType.IsNotIn
                    Dim quotedValues As String = ""
                    For Each s As String In CompareToList
                        quotedValues &= ",""" & s & """"
                    Next
                    text = String.Format(Localisation.GetTranslation("Main.msg.ni", "{0} not in {1}"), fieldText, If(quotedValues.Length = 0, "", quotedValues.Substring(1)))
                Case QueryComparisonType.MatchesRegEx
                    text = String.Format(Localisation.GetTranslation("Main.msg.mR", "{0} matches RegEx:  {1}"), fieldText, valueText)
                Case QueryComparisonType.MatchesRegExIgnoreCase
                    text = String.Format(Localisation.GetTranslation("Main.msg.mR.2", "{0} matches RegEx/i:  {1}"), fieldText, valueText)
                Case QueryComparisonType.Similar
                    text = String.Format("{0} similar to '{1}'", fieldText, valueText)
            End Select
            ' The nested query's own text is appended in parentheses, so deeper nests produce
            ' nested brackets.
            If Nest IsNot Nothing Then
                text &= String.Format(" {0} ({1})", Localisation.GetTranslation("AP.msg.and:", "and"), Nest.ToString)
            End If
            Return text
        End Function

        ''' <summary>
        ''' NullCompare matches everything. It is the fallback when a comparison type has no meaning
        ''' for the data type, and the choice for empty StartsWith or Contains values.
        ''' </summary>
        Private Function NullCompare(ByVal [file] As MediaFile) As Boolean
            Return True
        End Function

        Private Function NullCompare(ByVal compareFrom As String) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Evaluation short-circuits: with Or the nest runs only when the base condition fails, and
        ''' with And only when it passes.
        ''' </summary>
        Private Function NestComparer(ByVal [file] As MediaFile) As Boolean
            If NestType = QueryNestType.Or Then Return baseCompare.Invoke([file]) OrElse Nest.Compare([file])
            Return baseCompare.Invoke([file]) AndAlso Nest.Compare([file])
        End Function

#Region "string comparers"
        ''' <summary>
        ''' Picks Compare, which decides how a file's value or values are pulled out, then
        ''' executeCompare, which tests each extracted string. It also resets the playlist-folder
        ''' flag so that a re-initialised condition does not inherit it.
        ''' </summary>
        Private Sub StringComparerInitialise()
            Me.stringComparePlaylistFolders = False
            ' An empty StartsWith or Contains value matches every file. The early Return skips
            ' choosing executeCompare, which is never used in that case.
            If (ComparisonType = QueryComparisonType.StartsWith OrElse ComparisonType = QueryComparisonType.Contains) _
                    AndAlso String.IsNullOrEmpty(CompareTo1) Then
                Compare = New CompareDelegate(AddressOf NullCompare)
                Return
            Else
                Select Case Field
                    Case TagCode.None
                        Compare = New CompareDelegate(AddressOf StringFieldAnyCompare)
                        Select Case ComparisonType
                            Case QueryComparisonType.Is
                                compareToValues = {CompareTo1}
                                ' A single Is value gets one index, 0. IsIn gets indices 0 to n-1,
                                ' so three list values give {0, 1, 2}.
                                orIndices = New Integer(0) {}
                            Case QueryComparisonType.IsIn
                                compareToValues = CompareToList.ToArray
                                orIndices = New Integer(CompareToList.Count - 1) {}
                                For i As Integer = 0 To orIndices.Length - 1
                                    orIndices(i) = i
                                Next
                        End Select
                    ' These fields can hold several values per file.
                    Case TagCode.ArtistPeople, TagCode.ArtistsWithPerformerRole, TagCode.ComposerPeople, TagCode.GenreSplits, _
                            TagCode.GenreCategory, TagCode.Occasion, TagCode.Mood, TagCode.Grouping, TagCode.Keywords, _
                            TagCode.Custom1 To TagCode.Custom5, TagCode.Custom6 To TagCode.Custom9, _
                            TagCode.Custom10 To TagCode.Custom16
                        ' Keywords with Is or Contains both use a case-insensitive substring
                        ' search over the whole keywords text.
                        If Field = TagCode.Keywords AndAlso (ComparisonType = QueryComparisonType.Contains OrElse ComparisonType = QueryComparisonType.Is) Then
                            Compare = New CompareDelegate(AddressOf StringKeywordsValueCompare)
                        ElseIf Not String.IsNullOrEmpty(CompareTo1) AndAlso StringHelper.GetSplitValues(CompareTo1).Length > 1 Then
                            Compare = New CompareDelegate(AddressOf StringFieldCompare)
                        Else
                            Compare = New CompareDelegate(AddressOf StringFieldMultiValueCompare)
                        End If
                    Case TagCode.Playlists
                        ' A value ending in a backslash names a playlist folder rather than a
                        ' single playlist.
                        Me.stringComparePlaylistFolders = CompareTo1.EndsWith("\")
                        Compare = New CompareDelegate(AddressOf StringFieldPlaylistsCompare)
                    Case TagCode.RatingLoveBan
                        ' Any value starting with "B" is stored as "B" and any other non-empty
                        ' value as "L". The stored text is then compared exactly.
                        If Not String.IsNullOrEmpty(CompareTo1) Then CompareTo1 = If(CompareTo1.StartsWith("B"), "B", "L")
                        Compare = New CompareDelegate(AddressOf StringFieldCompare)
                    Case TagCode.ArtistTouring
                        ' Any non-empty value becomes "Y", so the condition tests the stored flag
                        ' rather than the text the user entered.
                        If Not String.IsNullOrEmpty(CompareTo1) Then CompareTo1 = "Y"
                        Compare = New CompareDelegate(AddressOf StringFieldCompare)
                    Case Else
                        If ComparisonType = QueryComparisonType.IsMultiValue Then
                            Compare = New CompareDelegate(AddressOf StringFieldMultiValueCompare)
                        Else
                            Compare = New CompareDelegate(AddressOf StringFieldCompare)
                        End If
                End Select
            End If

            ' Similar is treated as IsIn against the list built by RefreshConditionalParameters.
            Select Case If(ComparisonType = QueryComparisonType.Similar, QueryComparisonType.IsIn, ComparisonType)
                Case QueryComparisonType.Is, QueryComparisonType.IsMultiValue
                    ' The playing-track value switches to a comparer that reads compareToCurrent,
                    ' which RefreshConditionalParameters fills.
                    executeCompare = If(CompareTo1 <> Localisation.PlayingTrackValue,
                        New ExecuteCompareDelegate(AddressOf StringIsCompare),
                        New ExecuteCompareDelegate(AddressOf StringIsCurrentCompare))
                Case QueryComparisonType.IsNot
                    executeCompare = If(CompareTo1 <> Localisation.PlayingTrackValue,
                        New ExecuteCompareDelegate(AddressOf StringIsNotCompare),
                        New ExecuteCompareDelegate(AddressOf StringIsNotCurrentCompare))
                Case QueryComparisonType.IsIn : executeCompare = New ExecuteCompareDelegate(AddressOf StringIsInCompare)
                Case QueryComparisonType.IsNotIn : executeCompare = New ExecuteCompareDelegate(AddressOf StringIsNotInCompare)
                Case QueryComparisonType.Contains : executeCompare = New ExecuteCompareDelegate(AddressOf StringContainsCompare)
                Case QueryComparisonType.DoesNotContain : executeCompare = New ExecuteCompareDelegate(AddressOf StringDoesNotContainCompare)
                Case QueryComparisonType.StartsWith : executeCompare = New ExecuteCompareDelegate(AddressOf StringStartsWithCompare)
                Case QueryComparisonType.EndsWith : executeCompare = New ExecuteCompareDelegate(AddressOf StringEndsWithCompare)
                Case QueryComparisonType.IsNull : executeCompare = New ExecuteCompareDelegate(AddressOf StringIsNullCompare)
                Case QueryComparisonType.IsNotNull : executeCompare = New ExecuteCompareDelegate(AddressOf StringIsNotNullCompare)
                Case QueryComparisonType.MatchesRegExIgnoreCase, QueryComparisonType.MatchesRegEx
                    ' The pattern is compiled once here rather than for each file. A pattern that
                    ' fails to compile leaves compareToRegex as Nothing, and
                    ' StringMatchRegExCompare then rejects every value.
                    Try
                        Me.compareToRegex = New Regex(Me.CompareTo1,
                            If(ComparisonType = QueryComparisonType.MatchesRegEx, RegexOptions.None, RegexOptions.IgnoreCase))
                    Catch
                        Me.compareToRegex = Nothing
                    End Try
                    executeCompare = New ExecuteCompareDelegate(AddressOf StringMatchRegExCompare)
                ' Comparison types with no string meaning, such as LessThan, fall back to matching
                ' everything.
                Case Else : executeCompare = New ExecuteCompareDelegate(AddressOf NullCompare)
            End Select
        End Sub

        Private Function StringFieldCompare(ByVal [file] As MediaFile) As Boolean
            ' The field's whole text is read through the file's indexer and tested once.
            Return executeCompare.Invoke([file](Field))
        End Function

        Private Function StringKeywordsValueCompare(ByVal [file] As MediaFile) As Boolean
            ' An empty value matches files with no keywords. Otherwise the value must appear
            ' anywhere in the keywords text, ignoring case.
            If CompareTo1.Length = 0 Then Return Not [file].TagHasValue(TagCode.Keywords)
            Return Not ([file](TagCode.Keywords).IndexOf(CompareTo1, StringComparison.OrdinalIgnoreCase) = -1)
        End Function

        ''' <summary>
        ''' Tests a field that can hold several values. IsNull and IsNotNull look at how many values
        ''' there are. Other comparisons test each value, where negative types need every value to
        ''' pass and the rest need any one value to pass.
        ''' </summary>
        Private Function StringFieldMultiValueCompare(ByVal [file] As MediaFile) As Boolean
            Select Case ComparisonType
                Case QueryComparisonType.IsNull
                    Select Case Field
                        Case TagCode.AlbumArtist
                            Return [file].GetTagValues(TagCode.AlbumArtist).Length = 0
                        ' For GenreCategory, IsNull is true when any value is empty, and IsNotNull
                        ' when any value is non-empty. A file can therefore satisfy both.
                        Case TagCode.GenreCategory
                            Dim vals As String() = [file].GetTagValues(TagCode.GenreCategory)
                            For i As Integer = 0 To vals.Length - 1
                                If vals(i).Length = 0 Then Return True
                            Next
                            Return False
                        Case Else
                            Return [file].GetTagValues(Field).Length = 0
                    End Select
                Case QueryComparisonType.IsNotNull
                    Select Case Field
                        Case TagCode.AlbumArtist
                            Return [file].GetTagValues(TagCode.AlbumArtist).Length > 0
                        Case TagCode.GenreCategory
                            Dim vals As String() = [file].GetTagValues(TagCode.GenreCategory)
                            For i As Integer = 0 To vals.Length - 1
                                If vals(i).Length > 0 Then Return True
                            Next
                            Return False
                        Case Else
                            Return [file].GetTagValues(Field).Length > 0
                    End Select
                Case Else
                    Dim vals As String() = [file].GetTagValues(Field, Field = TagCode.ArtistPeople)
                    ' A file with no values is tested once against an empty string. For example,
                    ' IsNot "Rock" then matches, while Is "Rock" does not.
                    If vals.Length = 0 Then
                        Return executeCompare.Invoke("")
                    Else
                        If Not ignoreNamePrefixes OrElse Field <> TagCode.ArtistPeople Then
                            Select Case ComparisonType
                                ' Negative comparisons fail as soon as any value fails. For
                                ' example, IsNot "Rock" on values {"Pop", "Rock"} returns False
                                ' when it reaches "Rock".
                                Case QueryComparisonType.IsNot, QueryComparisonType.IsNotIn, QueryComparisonType.DoesNotContain
                                    For i As Integer = vals.Length - 1 To 0 Step -1
                                        If executeCompare.Invoke(vals(i)) = False Then Return False
                                    Next
                                    Return True
                                Case Else
                                    For i As Integer = vals.Length - 1 To 0 Step -1
                                        If executeCompare.Invoke(vals(i)) Then Return True
                                    Next
                            End Select
                        Else
                            Select Case ComparisonType
                                Case QueryComparisonType.IsNot, QueryComparisonType.IsNotIn, QueryComparisonType.DoesNotContain
                                    For i As Integer = vals.Length - 1 To 0 Step -1
                                        Dim value As String = vals(i)
                                        Dim newValue As String = MediaFileComparer.GetComparableArtistName(value)
                                        If executeCompare.Invoke(newValue) = False OrElse (value.Length <> newValue.Length AndAlso executeCompare.Invoke(value) = False) Then Return False
                                    Next
                                    Return True
                                Case Else
                                    For i As Integer = vals.Length - 1 To 0 Step -1
                                        Dim value As String = vals(i)
                                        Dim newValue As String = MediaFileComparer.GetComparableArtistName(value)
                                        If executeCompare.Invoke(newValue) OrElse (value.Length <> newValue.Length AndAlso executeCompare.Invoke(value)) Then Return True
                                    Next
                            End Select
                        End If
                        Return False
                    End If
            End Select
        End Function

        Private Function StringFieldAnyCompare(ByVal [file] As MediaFile) As Boolean
            Select Case ComparisonType
                Case QueryComparisonType.Is, QueryComparisonType.IsIn
                    ' Is and IsIn defer to TagsContain with the arrays prepared in
                    ' StringComparerInitialise.
                    Return [file].TagsContain(compareToValues, orIndices)
                Case Else
                    ' Every other comparison scans each tag value of the file and matches as soon
                    ' as one value passes.
                    Dim tagList As List(Of TagCodeValuePair) = [file].GetTagList(False)
                    For i As Integer = tagList.Count - 1 To 0 Step -1
                        If executeCompare.Invoke(tagList(i).Value) Then Return True
                    Next
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Playlist conditions ask the library's playlists rather than a tag. IsNull means the file
        ''' belongs to no playlist.
        ''' </summary>
        Private Function StringFieldPlaylistsCompare(ByVal [file] As MediaFile) As Boolean
            Select Case ComparisonType
                Case QueryComparisonType.IsNull
                    Dim associatedPlaylists As List(Of PlaylistInfo) = Library.Playlists.GetAssociatedPlaylists([file], False)
                    Return associatedPlaylists Is Nothing OrElse associatedPlaylists.Count = 0
                Case QueryComparisonType.IsNotNull
                    Dim associatedPlaylists As List(Of PlaylistInfo) = Library.Playlists.GetAssociatedPlaylists([file], False)
                    Return associatedPlaylists IsNot Nothing AndAlso associatedPlaylists.Count > 0
                Case Else
                    ' Is returns True exactly when the file is in the named playlist or folder.
                    ' Any other comparison type inverts that membership result.
                    If stringComparePlaylistFolders Then
                        If Library.Playlists.IsInPlaylistFolder([file].Url, CompareTo1) Then Return ComparisonType = QueryComparisonType.Is
                    ElseIf Library.Playlists.IsInPlaylist([file], CompareTo1) Then
                        Return ComparisonType = QueryComparisonType.Is
                    End If
                    Return ComparisonType <> QueryComparisonType.Is
            End Select
        End Function

        ''' <summary>
        ''' Equality ignores case with ordinal rules, so "ABC" equals "abc". Characters are
        ''' otherwise compared by code unit without culture folding.
        ''' </summary>
        Private Function StringIsCompare(ByVal compareFrom As String) As Boolean
            Return String.Compare(compareFrom, CompareTo1, StringComparison.OrdinalIgnoreCase) = 0
        End Function

        Private Function StringIsCurrentCompare(ByVal compareFrom As String) As Boolean
            Return String.Compare(compareFrom, compareToCurrent, StringComparison.OrdinalIgnoreCase) = 0
        End Function

        Private Function StringIsNotCompare(ByVal compareFrom As String) As Boolean
            Return String.Compare(compareFrom, CompareTo1, StringComparison.OrdinalIgnoreCase) <> 0
        End Function

        Private Function StringIsNotCurrentCompare(ByVal compareFrom As String) As Boolean
            Return String.Compare(compareFrom, compareToCurrent, StringComparison.OrdinalIgnoreCase) <> 0
        End Function

        ''' <summary>
        ''' A Nothing list matches no value here and every value in StringIsNotInCompare. Both scan
        ''' the list with the same case-insensitive equality as StringIsCompare.
        ''' </summary>
        Private Function StringIsInCompare(ByVal compareFrom As String) As Boolean
            If CompareToList Is Nothing Then Return False
            For i As Integer = CompareToList.Count - 1 To 0 Step -1
                If String.Compare(compareFrom, CompareToList(i), StringComparison.OrdinalIgnoreCase) = 0 Then Return True
            Next
            Return False
        End Function

        Private Function StringIsNotInCompare(ByVal compareFrom As String) As Boolean
            If CompareToList Is Nothing Then Return True
            Dim match As Boolean = False
            For i As Integer = CompareToList.Count - 1 To 0 Step -1
                If String.Compare(compareFrom, CompareToList(i), StringComparison.OrdinalIgnoreCase) = 0 Then
                    match = True
                    Exit For
                End If
            Next
            Return Not match
        End Function

        Private Function StringContainsCompare(ByVal compareFrom As String) As Boolean
            ' This is a case-insensitive ordinal substring test. The empty value for Contains
            ' never reaches it because StringComparerInitialise selects NullCompare for that case.
            Return Not (compareFrom.IndexOf(CompareTo1, StringComparison.OrdinalIgnoreCase) = -1)
        End Function

        Private Function StringDoesNotContainCompare(ByVal compareFrom As String) As Boolean
            Return compareFrom.IndexOf(CompareTo1, StringComparison.OrdinalIgnoreCase) = -1
        End Function

        Private Function StringStartsWithCompare(ByVal compareFrom As String) As Boolean
            Return compareFrom.StartsWith(CompareTo1, StringComparison.OrdinalIgnoreCase)
        End Function

        Private Function StringEndsWithCompare(ByVal compareFrom As String) As Boolean
            Return compareFrom.EndsWith(CompareTo1, StringComparison.OrdinalIgnoreCase)
        End Function

        Private Function StringIsNullCompare(ByVal compareFrom As String) As Boolean
            ' A value counts as null when its text is empty, so a field holding only spaces is not
            ' null.
            Return compareFrom.Length = 0
        End Function

        Private Function StringIsNotNullCompare(ByVal compareFrom As String) As Boolean
            Return compareFrom.Length > 0
        End Function

        Private Function StringMatchRegExCompare(ByVal compareFrom As String) As Boolean
            ' With a failed compile, every value is rejected. A valid pattern can match anywhere
            ' in the value unless it uses anchors.
            Return Me.compareToRegex IsNot Nothing AndAlso Me.compareToRegex.IsMatch(compareFrom)
        End Function
#End Region

#Region "number comparers"
        ''' <summary>
        ''' Parses the numeric bounds, rescales them for rating fields, and then picks the comparer.
        ''' Is and IsNot on DataType.Rating fields are turned into a range test so that a whole star
        ''' band matches.
        ''' </summary>
        Private Sub NumberComparerInitialise()
            ' When the environment does not use an American decimal point, '.' is first replaced
            ' with the configured separator. With "," as the separator, "2.5" becomes "2,5" before
            ' Double.TryParse, which uses the current culture.
            If ComparisonType <> QueryComparisonType.IsNull AndAlso ComparisonType <> QueryComparisonType.IsNotNull AndAlso
                    Not Double.TryParse(If(Settings.EnvironmentSettings.IsAmericanDecimal, CompareTo1, CompareTo1.Replace("."c, Settings.EnvironmentSettings.NumberDecimalSeparator)), Me.numberCompareTo1) Then
                ' A bitrate that is not a plain number is parsed as a Bitrate value. Other fields
                ' that fail to parse fall back to 0.
                Select Case Field
                    Case TagCode.FileBitrate
                        Dim parsedBitrate As New Bitrate
                        If parsedBitrate.TryParse(CompareTo1) Then
                            Me.numberCompareTo1 = parsedBitrate.Value
                        Else
                            Me.numberCompareTo1 = 0
                        End If
                    Case Else : Me.numberCompareTo1 = 0
                End Select
            End If
            ' The range end is parsed only when present, using the same separator and bitrate
            ' fallbacks as the start.
            If CompareTo2 IsNot Nothing AndAlso
                    Not Double.TryParse(If(Settings.EnvironmentSettings.IsAmericanDecimal, CompareTo2, CompareTo2.Replace("."c, Settings.EnvironmentSettings.NumberDecimalSeparator)), Me.numberCompareTo2) Then
                Select Case Field
                    Case TagCode.FileBitrate
                        Dim parsedBitrate As New Bitrate
                        If parsedBitrate.TryParse(CompareTo2) Then
                            Me.numberCompareTo2 = parsedBitrate.Value
                        Else
                            Me.numberCompareTo2 = 0
                        End If
                    Case Else : Me.numberCompareTo2 = 0
                End Select
            End If
            Dim effectiveComparisonType As QueryComparisonType = ComparisonType
            ' On the Rating field, bounds from 1 to 5 are stars and are multiplied by 20, so 4
            ' becomes 80. A bound of 0, or one above 5, is taken as already on the 0-100 scale.
            If Field = TagCode.Rating Then
                If Me.numberCompareTo1 > 0 AndAlso Me.numberCompareTo1 <= 5 Then Me.numberCompareTo1 *= 20
                If Me.numberCompareTo2 > 0 AndAlso Me.numberCompareTo2 <= 5 Then Me.numberCompareTo2 *= 20
            ElseIf Fields.GetDataType(Field) = DataType.Rating Then
                ' Other rating-type fields map a non-zero bound through
                ' StarRating.GetScaled1To5Rating, multiply it by 20 and subtract 5. For example, a
                ' scaled value of 3 becomes 55.
                Me.numberCompareTo1 = If(Me.numberCompareTo1 = 0, 0, StarRating.GetScaled1To5Rating(Me.numberCompareTo1) * 20 - 5)
                Select Case effectiveComparisonType
                    Case QueryComparisonType.Is, QueryComparisonType.IsNot
                        ' Is becomes InRange and IsNot becomes NotInRange, with the upper limit
                        ' taken from GetUpperRatingLimit. A lower bound of 55 therefore gives a
                        ' band of 55 to 65 minus Double.Epsilon.
                        effectiveComparisonType = If(effectiveComparisonType = QueryComparisonType.Is, QueryComparisonType.InRange, QueryComparisonType.NotInRange)
                        Me.numberCompareTo2 = GetUpperRatingLimit(Me.numberCompareTo1)
                        ' A positive lower bound under 15 is lowered to Double.Epsilon, so every
                        ' positive file value at or above it passes while a file value of 0 does
                        ' not.
                        If Me.numberCompareTo1 > 0 AndAlso Me.numberCompareTo1 < 15 Then Me.numberCompareTo1 = Double.Epsilon
                    Case QueryComparisonType.GreaterThanEqual, QueryComparisonType.LessThan
                        If Me.numberCompareTo1 > 0 AndAlso Me.numberCompareTo1 < 15 Then Me.numberCompareTo1 = Double.Epsilon
                    Case QueryComparisonType.GreaterThan, QueryComparisonType.LessThanEqual
                        ' GreaterThan and LessThanEqual move the bound to the top of its band. For
                        ' example, 55 becomes 65 minus Double.Epsilon.
                        If Me.numberCompareTo1 > 0 Then Me.numberCompareTo1 = GetUpperRatingLimit(Me.numberCompareTo1)
                    Case QueryComparisonType.InRange, QueryComparisonType.NotInRange
                        If Me.numberCompareTo1 > 0 AndAlso Me.numberCompareTo1 < 15 Then Me.numberCompareTo1 = Double.Epsilon
                        ' The range end goes through the same scaling as the start and is then
                        ' raised to the top of its band.
                        Me.numberCompareTo2 = GetUpperRatingLimit(StarRating.GetScaled1To5Rating(Me.numberCompareTo2) * 20 - 5)
                End Select
            End If

            ' effectiveComparisonType, not ComparisonType, picks the comparer, so the rating
            ' rewrites above take effect here.
            Compare = New CompareDelegate(AddressOf NumberFieldCompare)
            Select Case effectiveComparisonType
                Case QueryComparisonType.Is : executeCompare = New ExecuteCompareDelegate(AddressOf NumberIsCompare)
                Case QueryComparisonType.IsNot : executeCompare = New ExecuteCompareDelegate(AddressOf NumberIsNotCompare)
                Case QueryComparisonType.LessThan : executeCompare = New ExecuteCompareDelegate(AddressOf NumberLessThanCompare)
                Case QueryComparisonType.LessThanEqual : executeCompare = New ExecuteCompareDelegate(AddressOf NumberLessThanEqualCompare)
                Case QueryComparisonType.GreaterThan : executeCompare = New ExecuteCompareDelegate(AddressOf NumberGreaterThanCompare)
                Case QueryComparisonType.GreaterThanEqual : executeCompare = New ExecuteCompareDelegate(AddressOf NumberGreaterThanEqualCompare)
                Case QueryComparisonType.InRange : executeCompare = New ExecuteCompareDelegate(AddressOf NumberInRange)
                Case QueryComparisonType.NotInRange : executeCompare = New ExecuteCompareDelegate(AddressOf NumberNotInRange)
                Case QueryComparisonType.IsNull
                    ' Rating fields also treat "-1" as null, while other numbers count only empty
                    ' text as null.
                    executeCompare = If(Field = TagCode.Rating OrElse Fields.GetDataType(Field) = DataType.Rating,
                        New ExecuteCompareDelegate(AddressOf RatingIsNullCompare),
                        New ExecuteCompareDelegate(AddressOf NumberIsNullCompare))
                Case QueryComparisonType.IsNotNull
                    executeCompare = If(Field = TagCode.Rating OrElse Fields.GetDataType(Field) = DataType.Rating,
                        New ExecuteCompareDelegate(AddressOf RatingIsNotNullCompare),
                        New ExecuteCompareDelegate(AddressOf NumberIsNotNullCompare))
                Case Else : executeCompare = New ExecuteCompareDelegate(AddressOf NullCompare)
            End Select
        End Sub

        Private Shared Function GetUpperRatingLimit(ByVal lowerRatingLimit As Double) As Double
            ' Bounds of 90 or more, or NaN, give 100. Smaller bounds give the bound plus 10 minus
            ' Double.Epsilon, so 70 gives 80 minus Double.Epsilon.
            Return If(Not (lowerRatingLimit < 90), 100, lowerRatingLimit + 10 - Double.Epsilon)
        End Function

        ''' <summary>
        ''' Reads the file's number as text, taking it from typed properties for the sample rate,
        ''' size, bitrate, rating and encoding quality, and from the tag indexer for other fields.
        ''' </summary>
        Private Function NumberFieldCompare(ByVal [file] As MediaFile) As Boolean
            Dim value As String
            Select Case Field
                Case TagCode.FileSampleRate : value = [file].SampleRate.ToString()
                Case TagCode.FileSize : value = [file].FileSizeAdjusted.ToString()
                Case TagCode.FileBitrate : value = [file].Bitrate.Value.ToString()
                Case TagCode.Rating : value = [file].Rating.ToString()
                ' An encoding quality of -1 is reported as "99".
                Case TagCode.FileEncodingQuality : value = If([file].EncodingQuality = -1, "99", [file].EncodingQuality.ToString)
                Case Else : value = [file](Field)
            End Select
            Return executeCompare.Invoke(value)
        End Function

        Private Function NumberIsCompare(ByVal compareFrom As String) As Boolean
            Dim fileNumber As Double
            ' File values are parsed with the same separator rule as the bounds. An unparseable
            ' value fails Is and passes IsNot.
            If Not Double.TryParse(If(Settings.EnvironmentSettings.IsAmericanDecimal, compareFrom, compareFrom.Replace("."c, Settings.EnvironmentSettings.NumberDecimalSeparator)), fileNumber) Then Return False
            Return (fileNumber = Me.numberCompareTo1)
        End Function

        Private Function NumberIsNotCompare(ByVal compareFrom As String) As Boolean
            Dim fileNumber As Double
            If Not Double.TryParse(If(Settings.EnvironmentSettings.IsAmericanDecimal, compareFrom, compareFrom.Replace("."c, Settings.EnvironmentSettings.NumberDecimalSeparator)), fileNumber) Then Return True
            Return (fileNumber <> Me.numberCompareTo1)
        End Function

        Private Function NumberLessThanCompare(ByVal compareFrom As String) As Boolean
            Dim fileNumber As Double
            ' An unparseable file value passes LessThan and LessThanEqual but fails GreaterThan
            ' and GreaterThanEqual.
            If Not Double.TryParse(If(Settings.EnvironmentSettings.IsAmericanDecimal, compareFrom, compareFrom.Replace("."c, Settings.EnvironmentSettings.NumberDecimalSeparator)), fileNumber) Then Return True
            Return (fileNumber < Me.numberCompareTo1)
        End Function

        Private Function NumberLessThanEqualCompare(ByVal compareFrom As String) As Boolean
            Dim fileNumber As Double
            If Not Double.TryParse(If(Settings.EnvironmentSettings.IsAmericanDecimal, compareFrom, compareFrom.Replace("."c, Settings.EnvironmentSettings.NumberDecimalSeparator)), fileNumber) Then Return True
            Return (fileNumber <= Me.numberCompareTo1)
        End Function

        Private Function NumberGreaterThanCompare(ByVal compareFrom As String) As Boolean
            Dim fileNumber As Double
            If Not Double.TryParse(If(Settings.EnvironmentSettings.IsAmericanDecimal, compareFrom, compareFrom.Replace("."c, Settings.EnvironmentSettings.NumberDecimalSeparator)), fileNumber) Then Return False
            Return (fileNumber > Me.numberCompareTo1)
        End Function

        Private Function NumberGreaterThanEqualCompare(ByVal compareFrom As String) As Boolean
            Dim fileNumber As Double
            If Not Double.TryParse(If(Settings.EnvironmentSettings.IsAmericanDecimal, compareFrom, compareFrom.Replace("."c, Settings.EnvironmentSettings.NumberDecimalSeparator)), fileNumber) Then Return False
            Return (fileNumber >= Me.numberCompareTo1)
        End Function

        Private Function NumberInRange(ByVal compareFrom As String) As Boolean
            Dim fileNumber As Double
            If Not Double.TryParse(If(Settings.EnvironmentSettings.IsAmericanDecimal, compareFrom, compareFrom.Replace("."c, Settings.EnvironmentSettings.NumberDecimalSeparator)), fileNumber) Then Return False
            ' Both range ends are inclusive. An unparseable value fails InRange and passes
            ' NotInRange.
            Return (fileNumber >= Me.numberCompareTo1) AndAlso (fileNumber <= Me.numberCompareTo2)
        End Function

        Private Function NumberNotInRange(ByVal compareFrom As String) As Boolean
            Dim fileNumber As Double
            If Not Double.TryParse(If(Settings.EnvironmentSettings.IsAmericanDecimal, compareFrom, compareFrom.Replace("."c, Settings.EnvironmentSettings.NumberDecimalSeparator)), fileNumber) Then Return True
            Return (fileNumber < Me.numberCompareTo1) OrElse (fileNumber > Me.numberCompareTo2)
        End Function

        Private Function NumberIsNullCompare(ByVal compareFrom As String) As Boolean
            Return (compareFrom.Length = 0)
        End Function

        Private Function RatingIsNullCompare(ByVal compareFrom As String) As Boolean
            ' The rating text "-1" counts as null, as does empty text.
            Return (compareFrom = "-1") OrElse (compareFrom.Length = 0)
        End Function

        Private Function NumberIsNotNullCompare(ByVal compareFrom As String) As Boolean
            Return (compareFrom.Length > 0)
        End Function

        Private Function RatingIsNotNullCompare(ByVal compareFrom As String) As Boolean
            Return (compareFrom <> "-1") AndAlso (compareFrom.Length > 0)
        End Function
#End Region

#Region "boolean comparers"
        Private Sub BooleanComparerInitialise()
            ' Boolean fields always read the file's ticked state, whatever Field holds.
            Compare = New CompareDelegate(AddressOf BooleanFieldCompare)
        End Sub

        Private Function BooleanFieldCompare(ByVal [file] As MediaFile) As Boolean
            ' Is matches ticked files. Every other comparison type matches unticked files.
            If ComparisonType = QueryComparisonType.Is Then Return [file].IsTicked
            Return Not [file].IsTicked
        End Function
#End Region

#Region "date comparers"
        ''' <summary>
        ''' Parses the date bounds once and picks the comparer. For InTheLast and NotInTheLast the
        ''' bounds come from a DateSpan. IsNull and IsNotNull parse nothing. Other types parse
        ''' CompareTo1 and CompareTo2, except on the Year field, whose comparers use the raw text.
        ''' </summary>
        Private Sub DateComparerInitialise()
            Compare = New CompareDelegate(AddressOf DateFieldCompare)
            Select Case ComparisonType
                Case QueryComparisonType.InTheLast, QueryComparisonType.NotInTheLast
                    ' An unparseable span falls back to zero days before DateFrom and DateTo are
                    ' read.
                    If Not DateSpan.TryParse(CompareTo1, Me.dateCompareToSpan) Then
                        Me.dateCompareToSpan.Span = 0
                        Me.dateCompareToSpan.Period = DateSpanPeriod.Day
                    End If
                    Me.dateCompareToValue1 = Me.dateCompareToSpan.DateFrom
                    Me.dateCompareToValue2 = Me.dateCompareToSpan.DateTo
                Case QueryComparisonType.IsNull, QueryComparisonType.IsNotNull
                Case Else
                    If Field <> TagCode.Year Then
                        ' Text of exactly four characters is taken as a year when it parses as an
                        ' integer, so "2010" becomes 1 January 2010. Any other text goes through
                        ' DateTime.TryParse.
                        If CompareTo1 IsNot Nothing AndAlso CompareTo1.Length = 4 Then
                            Dim y As Integer
                            If Integer.TryParse(CompareTo1, y) Then Me.dateCompareToValue1 = New DateTime(y, 1, 1)
                        Else
                            DateTime.TryParse(CompareTo1, Me.dateCompareToValue1)
                        End If
                        If CompareTo2 IsNot Nothing Then
                            If CompareTo2.Length = 4 Then
                                Dim y As Integer
                                If Integer.TryParse(CompareTo2, y) Then Me.dateCompareToValue2 = New DateTime(y, 1, 1)
                            Else
                                DateTime.TryParse(CompareTo2, Me.dateCompareToValue2)
                            End If
                        End If
                    End If
            End Select

            Select Case ComparisonType
                Case QueryComparisonType.Is : executeCompare = New ExecuteCompareDelegate(AddressOf DateIsCompare)
                Case QueryComparisonType.IsNot : executeCompare = New ExecuteCompareDelegate(AddressOf DateIsNotCompare)
                Case QueryComparisonType.LessThan : executeCompare = New ExecuteCompareDelegate(AddressOf DateLessThanCompare)
                Case QueryComparisonType.LessThanEqual : executeCompare = New ExecuteCompareDelegate(AddressOf DateLessThanEqualCompare)
                Case QueryComparisonType.GreaterThan : executeCompare = New ExecuteCompareDelegate(AddressOf DateGreaterThanCompare)
                Case QueryComparisonType.GreaterThanEqual : executeCompare = New ExecuteCompareDelegate(AddressOf DateGreaterThanEqualCompare)
                ' InTheLast shares DateInRange with InRange, and NotInTheLast shares
                ' DateNotInRange with NotInRange, because the span was already turned into two
                ' bounds.
                Case QueryComparisonType.InRange, QueryComparisonType.InTheLast : executeCompare = New ExecuteCompareDelegate(AddressOf DateInRange)
                Case QueryComparisonType.NotInRange, QueryComparisonType.NotInTheLast : executeCompare = New ExecuteCompareDelegate(AddressOf DateNotInRange)
                Case QueryComparisonType.IsNull : executeCompare = New ExecuteCompareDelegate(AddressOf DateIsNullCompare)
                Case QueryComparisonType.IsNotNull : executeCompare = New ExecuteCompareDelegate(AddressOf DateIsNotNullCompare)
                Case Else : executeCompare = New ExecuteCompareDelegate(AddressOf NullCompare)
            End Select
        End Sub

        ''' <summary>
        ''' The added, modified and last-played dates are passed as local-time ticks in text form,
        ''' and the comparers turn them back with CLng. Year uses the file's year-only text, and
        ''' other date fields use the tag text.
        ''' </summary>
        Private Function DateFieldCompare(ByVal [file] As MediaFile) As Boolean
            Select Case Field
                Case TagCode.FileDateAdded
                    Return executeCompare.Invoke([file].DateAdded.ToLocalTime.Ticks.ToString())
                Case TagCode.FileDateModified
                    Return executeCompare.Invoke([file].DateModified.ToLocalTime.Ticks.ToString())
                Case TagCode.FileLastPlayed
                    Return executeCompare.Invoke([file].DateLastPlayed.ToLocalTime.Ticks.ToString())
                Case TagCode.Year
                    Return executeCompare.Invoke([file].YearOnly)
                Case Else
                    Return executeCompare.Invoke([file](Field))
            End Select
        End Function

        ''' <summary>
        ''' Tick-based fields are rebuilt as local DateTimes. Four-character text is read as 1
        ''' January of that year, and other text is parsed. Text that cannot be parsed fails the
        ''' test. Only the date parts are compared, so any time of day on the same date matches.
        ''' </summary>
        Private Function DateIsCompare(ByVal compareFrom As String) As Boolean
            Dim fileDate As DateTime
            Select Case Field
                Case TagCode.FileDateAdded, TagCode.FileDateModified, TagCode.FileLastPlayed
                    fileDate = New DateTime(CLng(compareFrom), DateTimeKind.Local)
                Case TagCode.Year
                    ' Years are compared as ordinal strings, so "1999" sorts before "2005". This
                    ' agrees with numeric order for digit strings of the same length.
                    Return (String.Compare(compareFrom, CompareTo1, StringComparison.Ordinal) = 0)
                Case Else
                    If compareFrom.Length = 4 Then
                        Dim y As Integer
                        If Not Integer.TryParse(compareFrom, y) Then Return False
                        fileDate = New DateTime(y, 1, 1)
                    ElseIf Not DateTime.TryParse(compareFrom, fileDate) Then
                        Return False
                    End If
            End Select
            Return (DateTime.Compare(fileDate.Date, Me.dateCompareToValue1.Date) = 0)
        End Function

        Private Function DateIsNotCompare(ByVal compareFrom As String) As Boolean
            Return Not DateIsCompare(compareFrom)
        End Function

        ''' <summary>
        ''' LessThan is the negation of GreaterThanEqual, so a file value that GreaterThanEqual
        ''' rejects as unparseable counts as less. LessThanEqual relates to GreaterThan in the same
        ''' way.
        ''' </summary>
        Private Function DateLessThanCompare(ByVal compareFrom As String) As Boolean
            Return Not DateGreaterThanEqualCompare(compareFrom)
        End Function

        Private Function DateLessThanEqualCompare(ByVal compareFrom As String) As Boolean
            Return Not DateGreaterThanCompare(compareFrom)
        End Function

        Private Function DateGreaterThanCompare(ByVal compareFrom As String) As Boolean
            Dim fileDate As DateTime
            Select Case Field
                Case TagCode.FileDateAdded, TagCode.FileDateModified, TagCode.FileLastPlayed
                    fileDate = New DateTime(CLng(compareFrom), DateTimeKind.Local)
                Case TagCode.Year
                    Return (String.Compare(compareFrom, CompareTo1, StringComparison.Ordinal) > 0)
                Case Else
                    If compareFrom.Length = 4 Then
                        Dim y As Integer
                        If Not Integer.TryParse(compareFrom, y) Then Return False
                        fileDate = New DateTime(y, 1, 1)
                    ElseIf Not DateTime.TryParse(compareFrom, fileDate) Then
                        Return False
                    End If
            End Select
            Return (DateTime.Compare(fileDate.Date, Me.dateCompareToValue1.Date) > 0)
        End Function

        Private Function DateGreaterThanEqualCompare(ByVal compareFrom As String) As Boolean
            Dim fileDate As DateTime
            Select Case Field
                Case TagCode.FileDateAdded, TagCode.FileDateModified, TagCode.FileLastPlayed
                    fileDate = New DateTime(CLng(compareFrom), DateTimeKind.Local)
                Case TagCode.Year
                    Return (String.Compare(compareFrom, CompareTo1, StringComparison.Ordinal) >= 0)
                Case Else
                    If compareFrom.Length = 4 Then
                        Dim y As Integer
                        If Not Integer.TryParse(compareFrom, y) Then Return False
                        fileDate = New DateTime(y, 1, 1)
                    ElseIf Not DateTime.TryParse(compareFrom, fileDate) Then
                        Return False
                    End If
            End Select
            Return (DateTime.Compare(fileDate.Date, Me.dateCompareToValue1.Date) >= 0)
        End Function

        ''' <summary>
        ''' A value is in range when it lies between both bounds inclusive. A Year value is compared
        ''' as a string against CompareTo1 and CompareTo2.
        ''' </summary>
        Private Function DateInRange(ByVal compareFrom As String) As Boolean
            Dim fileDate As DateTime
            Select Case Field
                Case TagCode.FileDateAdded, TagCode.FileDateModified, TagCode.FileLastPlayed
                    fileDate = New DateTime(CLng(compareFrom), DateTimeKind.Local)
                Case TagCode.Year
                    Return (String.Compare(compareFrom, CompareTo1, StringComparison.Ordinal) >= 0) AndAlso (String.Compare(compareFrom, CompareTo2, StringComparison.Ordinal) <= 0)
                Case Else
                    If compareFrom.Length = 4 Then
                        Dim y As Integer
                        If Not Integer.TryParse(compareFrom, y) Then Return False
                        fileDate = New DateTime(y, 1, 1)
                    ElseIf Not DateTime.TryParse(compareFrom, fileDate) Then
                        Return False
                    End If
            End Select
            ' When the span's Period is None, full timestamps are compared. Otherwise only the
            ' date parts are compared, so the whole last day of the span counts.
            If Me.dateCompareToSpan.Period = DateSpanPeriod.None Then
                Return (DateTime.Compare(fileDate, Me.dateCompareToValue1) >= 0) AndAlso (DateTime.Compare(fileDate, Me.dateCompareToValue2) <= 0)
            End If
            Return (DateTime.Compare(fileDate.Date, Me.dateCompareToValue1.Date) >= 0) AndAlso (DateTime.Compare(fileDate.Date, Me.dateCompareToValue2.Date) <= 0)
        End Function

        Private Function DateNotInRange(ByVal compareFrom As String) As Boolean
            ' Negating DateInRange also makes unparseable file dates count as outside the range.
            Return Not DateInRange(compareFrom)
        End Function

        Private Function DateIsNullCompare(ByVal compareFrom As String) As Boolean
            Return (compareFrom.Length = 0)
        End Function

        Private Function DateIsNotNullCompare(ByVal compareFrom As String) As Boolean
            Return (compareFrom.Length > 0)
        End Function
#End Region

#Region "time comparers"
        ''' <summary>
        ''' Parses the duration bounds and picks the comparer. An unparseable first bound resets the
        ''' CompareTo1 text to "0:00". The second bound is parsed in the ElseIf branch, so it is
        ''' read only when that first reset does not happen.
        ''' </summary>
        Private Sub TimeComparerInitialise()
            If ComparisonType <> QueryComparisonType.IsNull AndAlso ComparisonType <> QueryComparisonType.IsNotNull AndAlso
                    Not Duration.TryParse(CompareTo1, Me.timeCompareToValue1) Then
                CompareTo1 = "0:00"
            ElseIf CompareTo2 IsNot Nothing AndAlso Not Duration.TryParse(CompareTo2, Me.timeCompareToValue2) Then
                CompareTo2 = "0:00"
            End If

            Compare = New CompareDelegate(AddressOf TimeFieldCompare)
            ' Time conditions have no LessThanEqual or GreaterThanEqual comparer, so those types
            ' fall back to NullCompare and match everything.
            Select Case ComparisonType
                Case QueryComparisonType.Is : executeCompare = New ExecuteCompareDelegate(AddressOf TimeIsCompare)
                Case QueryComparisonType.IsNot : executeCompare = New ExecuteCompareDelegate(AddressOf TimeIsNotCompare)
                Case QueryComparisonType.LessThan : executeCompare = New ExecuteCompareDelegate(AddressOf TimeLessThanCompare)
                Case QueryComparisonType.GreaterThan : executeCompare = New ExecuteCompareDelegate(AddressOf TimeGreaterThanCompare)
                Case QueryComparisonType.InRange : executeCompare = New ExecuteCompareDelegate(AddressOf TimeInRange)
                Case QueryComparisonType.NotInRange : executeCompare = New ExecuteCompareDelegate(AddressOf TimeNotInRange)
                Case QueryComparisonType.IsNull : executeCompare = New ExecuteCompareDelegate(AddressOf TimeIsNullCompare)
                Case QueryComparisonType.IsNotNull : executeCompare = New ExecuteCompareDelegate(AddressOf TimeIsNotNullCompare)
                Case Else : executeCompare = New ExecuteCompareDelegate(AddressOf NullCompare)
            End Select
        End Sub

        Private Function TimeFieldCompare(ByVal [file] As MediaFile) As Boolean
            ' The duration tag text is passed on as it is, and the comparers parse it into
            ' milliseconds.
            Return executeCompare.Invoke([file](Field))
        End Function

        Private Function TimeIsCompare(ByVal compareFrom As String) As Boolean
            Dim timeValue As Integer
            ' The file's duration is parsed into milliseconds and compared exactly with the
            ' bound's milliseconds. An unparseable value fails the test.
            If Not Duration.TryParse(compareFrom, timeValue) Then Return False
            Return (timeValue = Me.timeCompareToValue1.MilliSeconds)
        End Function

        Private Function TimeIsNotCompare(ByVal compareFrom As String) As Boolean
            Return Not TimeIsCompare(compareFrom)
        End Function

        Private Function TimeLessThanCompare(ByVal compareFrom As String) As Boolean
            ' LessThan is the negation of GreaterThan, so a duration equal to the bound, or one
            ' that fails to parse, counts as less.
            Return Not TimeGreaterThanCompare(compareFrom)
        End Function

        Private Function TimeGreaterThanCompare(ByVal compareFrom As String) As Boolean
            Dim timeValue As Integer
            If Not Duration.TryParse(compareFrom, timeValue) Then Return False
            Return (timeValue > Me.timeCompareToValue1.MilliSeconds)
        End Function

        Private Function TimeInRange(ByVal compareFrom As String) As Boolean
            Dim timeValue As Integer
            If Not Duration.TryParse(compareFrom, timeValue) Then Return False
            ' Both ends are inclusive and compared in milliseconds. An unparseable value fails
            ' InRange and passes NotInRange.
            Return (timeValue >= Me.timeCompareToValue1.MilliSeconds) AndAlso (timeValue <= Me.timeCompareToValue2.MilliSeconds)
        End Function

        Private Function TimeNotInRange(ByVal compareFrom As String) As Boolean
            Return Not TimeInRange(compareFrom)
        End Function

        Private Function TimeIsNullCompare(ByVal compareFrom As String) As Boolean
            Return (compareFrom.Length = 0)
        End Function

        Private Function TimeIsNotNullCompare(ByVal compareFrom As String) As Boolean
            Return (compareFrom.Length > 0)
        End Function
#End Region

        ''' <summary>
        ''' ExecuteCompareDelegate tests one value already pulled out of a file as text. Each
        ''' data-type comparer parses that text itself.
        ''' </summary>
        Private Delegate Function ExecuteCompareDelegate(ByVal compareFrom As String) As Boolean
    End Class
End Namespace
