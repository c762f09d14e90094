' Query holds a list of QueryCondition values and settings for combining, limiting, de-duplicating
' and shuffling results, and Compare decides whether a MediaFile matches by evaluating those
' conditions. The constructors and ClearConditions keep Conditions as an array sized exactly to
' its contents, with a zero-length array for no conditions. IsConditionalDependency follows
' conditions, nested queries and auto playlists named in conditions to find out whether a tag can
' change the result. ToString and the shared Equals both work from each condition's text.
Imports MusicBee.Media.QueryArgs

Namespace Media
Friend Class Query

    Public Description As String = Nothing
    Public SearchEntireLibrary As Boolean = False
    Public SearchOriginGroup As Byte
    Public SearchOriginNode As Byte
    Public Conditions() As QueryCondition
    Public CombineMethod As QueryCombineMethod = QueryCombineMethod.All
    Public FilterDuplicates As Boolean = False
    Public LimitEnabled As Boolean = False
    Public LimitCount As Integer = 25
    Public LimitType As QueryLimitType = QueryLimitType.Items
    Public LimitSelectedBy As QueryLimitBy = QueryLimitBy.Random
    Public GroupByAlbum As Boolean = False
    Public Shuffle As ShuffleMode = ShuffleMode.None
    Public ShuffleSameArtistBias As Double = 0.5

    Public Sub New()
        ' ReDim to -1 gives a zero-length array, so Length checks and loops elsewhere work without
        ' a Nothing check.
        ReDim Conditions(-1)
    End Sub

    Public Sub New(ByVal condition As QueryCondition)
        ReDim Conditions(0)
        Me.Conditions(0) = condition
    End Sub

    Public Sub New(ByVal conditions As IList(Of QueryCondition))
        ReDim Me.Conditions(conditions.Count - 1)
        conditions.CopyTo(Me.Conditions, 0)
    End Sub

    Public Sub ClearConditions()
        ReDim Me.Conditions(-1)
    End Sub

    Public Sub AddCondition(ByVal condition As QueryCondition)
        ' Redimensioning to the current Length adds exactly one slot: with 2 conditions the bounds
        ' become 0..2 and the new condition lands at index 2.
        ReDim Preserve Me.Conditions(Me.Conditions.Length)
        Me.Conditions(Me.Conditions.Length - 1) = condition
    End Sub

    Public Function Clone() As Query
        Dim clonedQuery As New Query

        ' The clone gets its own array, so adding or clearing conditions on it leaves the
        ' original's array alone. Description, the search origin fields and GroupByAlbum are not
        ' copied and keep their defaults.
        ReDim clonedQuery.Conditions(Conditions.Length - 1)
        Array.Copy(Conditions, clonedQuery.Conditions, Conditions.Length)

        clonedQuery.CombineMethod = CombineMethod
        clonedQuery.FilterDuplicates = FilterDuplicates
        clonedQuery.LimitEnabled = LimitEnabled
        clonedQuery.LimitCount = LimitCount
        clonedQuery.LimitType = LimitType
        clonedQuery.LimitSelectedBy = LimitSelectedBy
        clonedQuery.Shuffle = Shuffle
        clonedQuery.ShuffleSameArtistBias = ShuffleSameArtistBias

        Return clonedQuery
    End Function

    Public Function Compare(ByVal file As MediaFile) As Boolean
        ' All returns False at the first failing condition and Any returns True at the first
        ' match. With no conditions, All matches every file and Any matches none.
        If Me.CombineMethod = QueryCombineMethod.All Then
            For i As Integer = Conditions.Length - 1 To 0 Step -1
                If Not Conditions(i).Compare(file) Then Return False
            Next i
            Return True
        Else
            For i As Integer = Conditions.Length - 1 To 0 Step -1
                If Conditions(i).Compare(file) Then Return True
            Next i
            Return False
        End If
    End Function

    Public Function IsConditionalDependency(ByVal key As TagCode) As Boolean
        ' A key of Nothing asks whether the query has any conditions at all.
        If key = Nothing Then Return Conditions.Length > 0
        ' Artist, Composer and Genre are swapped for their people or split variants, so conditions
        ' stored on those fields are found.
        Select Case key
            Case TagCode.Artist : key = TagCode.ArtistPeople
            Case TagCode.Composer : key = TagCode.ComposerPeople
            Case TagCode.Genre : key = TagCode.GenreSplits
        End Select
        For Each condition As QueryCondition In Conditions
            If condition.Field = key Then Return True
            If condition.Field = TagCode.Playlists Then
                ' A Playlists condition names an auto playlist by title in CompareTo1, and that
                ' playlist's own query is searched in turn.
                Dim autoPlaylist As SmartPlaylist = Library.Playlists.GetAutoPlaylistFromTitle(condition.CompareTo1)
                If Not autoPlaylist Is Nothing AndAlso autoPlaylist.Query.IsConditionalDependency(key) Then Return True
            ElseIf File.Tagging.VirtualTags.IsDependency(condition.Field, key) Then
                Return True
            End If
            ' Nested queries are searched recursively with the same key.
            If (condition.Nest IsNot Nothing) AndAlso condition.Nest.IsConditionalDependency(key) Then Return True
        Next condition
        Return False
    End Function

    Public Sub RefreshConditionalParameters()
        For i As Integer = 0 To Conditions.Length - 1
            Conditions(i).RefreshConditionalParameters()
        Next i
    End Sub

    ''' <returns>A string representation of the Query.</returns>
    Public NotOverridable Overrides Function ToString() As String
        ' A set Description replaces the generated text.
        If Not Me.Description Is Nothing Then Return Me.Description
        Dim buffer As String = ""
        For i As Integer = 0 To Conditions.Length - 1
            buffer &= ", " & Conditions(i).ToString
        Next i
        If buffer.Length = 0 Then Return "no filter"
        If Me.CombineMethod = QueryCombineMethod.All OrElse Conditions.Length = 1 Then
            ' Each condition adds a leading ", " that Substring(2) removes: conditions A and B
            ' build ", A, B" and return "A, B". Only Any with more than one condition gets the
            ' translated "any of" wrapper.
            Return buffer.Substring(2)
        End If
        Return String.Format(Localisation.GetTranslation("Main.msg.anof0", "any of {0}"), buffer.Substring(2))
    End Function

    ''' <returns>True if the two specified Querys are equivalent, False otherwise.</returns>
    Public Shared Function Equals(ByVal query1 As Query, ByVal query2 As Query) As Boolean
        ' Only the conditions' text is compared, in order and ignoring case. Combine method,
        ' limits and shuffle settings do not affect equality, and two Nothing queries count as
        ' equal.
        If query1 Is Nothing Then Return query2 Is Nothing
        If query2 Is Nothing OrElse query1.Conditions.Length <> query2.Conditions.Length Then Return False
        For i As Integer = 0 To query1.Conditions.Length - 1
            If String.Compare(query1.Conditions(i).ToString, query2.Conditions(i).ToString, StringComparison.OrdinalIgnoreCase) <> 0 Then Return False
        Next i
        Return True
    End Function

End Class
End Namespace
