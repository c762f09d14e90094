''' <summary>
''' Holds a scheme name, item kind, control name and a list of key/value string pairs. FindValue
''' scans the pairs from last to first with ordinal, case-sensitive matching, so the later of two
''' duplicate keys wins, and it returns Nothing when no key matches.
''' </summary>
Friend Structure LookupRecord
    Public Scheme As String
    Public Pairs As List(Of StringPair)
    Public Kind As ItemKind
    Public ControlName As String

    Public Sub New(schemeName As String, itemKind As ItemKind)
        Me.Scheme = schemeName
        Pairs = New List(Of StringPair)()
        Kind = itemKind
    End Sub

    Public Sub New(itemKind As ItemKind)
        Kind = itemKind
    End Sub

    Public Function FindValue(key As String) As String
        For i As Integer = Pairs.Count - 1 To 0 Step -1
            If String.Compare(Pairs(i).First, key, StringComparison.Ordinal) = 0 Then
                Return Pairs(i).Second
            End If
        Next
        Return Nothing
    End Function

End Structure
