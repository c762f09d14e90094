''' <summary>
''' Wraps a filter-list entry whose ComparableValue packs up to three parts separated by Chr(0),
''' plus a count whose negative value marks a grouping separator; the properties slice out the
''' display text, the custom sort text and the group-by text.
''' </summary>
Structure FilterListValue
    Public ReadOnly ComparableValue As String
    Public ReadOnly Count As Integer

    Public Sub New(comparableValue As String)
        Me.ComparableValue = comparableValue
    End Sub
    Public Sub New(comparableValue As String, count As Integer)
        Me.ComparableValue = comparableValue
        Me.Count = count
    End Sub

    Public ReadOnly Property DisplayValue As String
        Get
            If ComparableValue Is Nothing Then Return Nothing
            ' Text after the last Chr(0), or the whole string when there is none: "a" & Chr(0) &
            ' "b" & Chr(0) & "c" gives "c".
            Dim idx As Integer = ComparableValue.LastIndexOf(Chr(0))
            Return If(idx = -1, ComparableValue, ComparableValue.Substring(idx + 1))
        End Get
    End Property

    Public ReadOnly Property CustomSortValue As String
        Get
            If ComparableValue IsNot Nothing Then
                Dim sep1 As Integer = ComparableValue.IndexOf(Chr(0))
                If sep1 <> -1 Then
                    Dim sep2 As Integer = ComparableValue.LastIndexOf(Chr(0))
                    ' Needs at least two separators: with parts "a", "b" and "c" this returns "b",
                    ' and a single separator gives Nothing.
                    If sep2 <> sep1 Then Return ComparableValue.Substring(sep1 + 1, sep2 - sep1 - 1)
                End If
            End If

            Return Nothing
        End Get
    End Property

    Public ReadOnly Property IsGroupingSeparator As Boolean
        Get
            Return Me.Count < 0
        End Get
    End Property

    Public ReadOnly Property GroupByDisplayValue As String
        Get
            If ComparableValue Is Nothing Then Return Nothing
            Dim sep1 As Integer = ComparableValue.IndexOf(Chr(0))
            ' With no separator sep1 is -1, the search starts at 0 and the whole string is
            ' returned.
            Dim sep2 As Integer = ComparableValue.IndexOf(Chr(0), sep1 + 1)
            If sep2 = -1 Then Return ComparableValue.Substring(sep1 + 1)
            Dim lastSep As Integer = ComparableValue.LastIndexOf(Chr(0))
            ' Joins the trimmed middle part to the last part, so parts "x", "ab " and "cd" give
            ' "abcd".
            Return ComparableValue.Substring(sep1 + 1, sep2 - sep1 - 1).TrimEnd() & ComparableValue.Substring(lastSep + 1)
        End Get
    End Property
End Structure
