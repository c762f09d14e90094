''' <summary>
''' Describes a playlist filter as an ordered array of tag conditions joined by All or any-of logic,
''' plus source, limit, sort, sampling and media-kind settings. Matches runs the conditions'
''' TrackFilter delegates against a file, and UsesTag checks whether any condition, including nested
''' ones, involves a tag. ToString and AreEqual both work from each condition's text form.
''' ResetRules and SetEnabled forward one call to every condition in order.
''' </summary>
Friend NotInheritable Class PlaylistCriteria
    Public Source As PlaylistSource = CType(0, PlaylistSource)
    Public CustomDescription As String = Nothing
    Public IsLimited As Boolean = False
    Public Rules As TagCondition()
    Public CombineMode As MusicBee.Media.QueryCombineMethod = MusicBee.Media.QueryCombineMethod.All
    Public IsAlternate As Boolean = False
    Public IsRandomOrder As Boolean = False
    Public LimitCount As Integer = 25
    Public LimitType As MusicBee.Media.QueryLimitType = MusicBee.Media.QueryLimitType.Items
    Public LimitBy As MusicBee.Media.QueryLimitBy = MusicBee.Media.QueryLimitBy.Random
    Public SortOrder As PlaybackOrder = PlaybackOrder.None
    Public SampleRatio As Double = 0.5
    Public MediaKind As TagGroup = TagGroup.Track

    Public Sub New()
        Rules = New TagCondition() {}
    End Sub

    Public Sub New(ByVal condition As TagCondition)
        Rules = New TagCondition() {condition}
    End Sub

    ''' <summary>
    ''' The array is sized to the list's Count before CopyTo, so an empty list gives an empty Rules
    ''' array rather than Nothing.
    ''' </summary>
    Public Sub New(ByVal conditions As IList(Of TagCondition))
        Rules = New TagCondition(conditions.Count - 1) {}
        conditions.CopyTo(Rules, 0)
    End Sub

    Public Sub ClearRules()
        Rules = New TagCondition() {}
    End Sub

    Public Sub AddRule(ByVal condition As TagCondition)
        ' Each addition reallocates the array one slot larger, keeping Rules exactly as long as
        ' the number of conditions.
        Array.Resize(Rules, Rules.Length + 1)
        Rules(Rules.Length - 1) = condition
    End Sub

    Public Function Clone() As PlaylistCriteria
        ' MemberwiseClone shares the Rules array, so a fresh copy of the array is assigned to keep
        ' later AddRule or ClearRules calls on one object from changing the other; the conditions
        ' themselves remain shared.
        Dim copy As PlaylistCriteria = DirectCast(MemberwiseClone(), PlaylistCriteria)
        copy.Rules = DirectCast(Rules.Clone(), TagCondition())
        Return copy
    End Function

    Public Function Matches(ByVal file As MediaFile) As Boolean
        ' Conditions are tested from last to first and stop at the first decisive result; with no
        ' rules, All mode matches every file and any-of mode matches none.
        If CombineMode = MusicBee.Media.QueryCombineMethod.All Then
            For index As Integer = Rules.Length - 1 To 0 Step -1
                If Not Rules(index).TrackFilter.Invoke(file) Then
                    Return False
                End If
            Next
            Return True
        Else
            For index As Integer = Rules.Length - 1 To 0 Step -1
                If Rules(index).TrackFilter.Invoke(file) Then
                    Return True
                End If
            Next
            Return False
        End If
    End Function

    Public Function UsesTag(ByVal tag As MusicBee.Media.TagCode) As Boolean
        ' TagCode.None asks whether any rule exists at all, so it is true whenever Rules is
        ' non-empty.
        If tag = MusicBee.Media.TagCode.None Then
            Return Rules.Length > 0
        End If

        ' Artist, Composer and Genre are swapped for their People or Splits codes before
        ' comparing, so a request for the plain tag finds conditions stored under those codes.
        Select Case tag
            Case MusicBee.Media.TagCode.Artist
                tag = MusicBee.Media.TagCode.ArtistPeople
            Case MusicBee.Media.TagCode.Composer
                tag = MusicBee.Media.TagCode.ComposerPeople
            Case MusicBee.Media.TagCode.Genre
                tag = MusicBee.Media.TagCode.GenreSplits
        End Select

        For Each condition As TagCondition In Rules
            If condition.Tag = tag Then
                Return True
            End If
            If TagReader.MediaCatalog.TagRegistry.gkn(condition.Tag, tag) Then
                Return True
            End If
            ' Nested conditions are searched recursively, so a tag used only inside a sub-filter
            ' still counts.
            If condition.NestedCondition IsNot Nothing AndAlso condition.NestedCondition.UsesTag(tag) Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Sub ResetRules()
        For index As Integer = 0 To Rules.Length - 1
            Rules(index).ClearPathSet()
        Next
    End Sub

    Public Sub SetEnabled(ByVal enabled As Boolean)
        For index As Integer = 0 To Rules.Length - 1
            Rules(index).ResolveContext(enabled)
        Next
    End Sub

    Public Overrides Function ToString() As String
        If CustomDescription IsNot Nothing Then
            Return CustomDescription
        End If

        ' Each rule is prefixed with ", " and Substring(2) drops the leading separator; two rules
        ' "A" and "B" give ", A, B" and then "A, B".
        Dim text As String = ""
        For index As Integer = 0 To Rules.Length - 1
            text = text & ", " & Rules(index).ToString()
        Next

        If text.Length = 0 Then
            Return "no filter"
        ElseIf CombineMode = MusicBee.Media.QueryCombineMethod.All OrElse Rules.Length = 1 Then
            Return text.Substring(2)
        Else
            Return String.Format(Localiser.GetText("Main.msg.anof0", "any of {0}"), text.Substring(2))
        End If
    End Function

    ''' <summary>
    ''' Two Nothing values are equal; otherwise only rule count and each rule's text, compared in
    ''' order and ignoring case, decide the result, while combine mode, limits and description play
    ''' no part.
    ''' </summary>
    Public Shared Function AreEqual(ByVal first As PlaylistCriteria, ByVal second As PlaylistCriteria) As Boolean
        If first Is Nothing Then
            Return second Is Nothing
        End If
        If second Is Nothing OrElse first.Rules.Length <> second.Rules.Length Then
            Return False
        End If
        For index As Integer = 0 To first.Rules.Length - 1
            If String.Compare(first.Rules(index).ToString(), second.Rules(index).ToString(), StringComparison.OrdinalIgnoreCase) <> 0 Then
                Return False
            End If
        Next
        Return True
    End Function
End Class
