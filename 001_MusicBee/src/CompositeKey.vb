''' <summary>
''' Pairs two strings into one key joined by a null character, so ("ab","c") and ("a","bc") give
''' different key strings. ToHashedKey passes the same joined text through
''' TextUtilities.NormalizeForSort.
''' </summary>
Friend Structure CompositeKey
    Public First As String
    Public Second As String

    Public Sub New(ByVal firstPart As String, ByVal secondPart As String)
        First = firstPart
        Second = secondPart
    End Sub

    Public Function ToKeyString() As String
        Return First & vbNullChar & Second
    End Function

    Public Function ToHashedKey() As String
        Return TextUtilities.NormalizeForSort(First & vbNullChar & Second)
    End Function
End Structure
