' Pairs a tag code with its text, storing an empty string as Nothing. Equality compares only the
' code, and FindValue returns the first matching entry's text, or "" when that text is Nothing or
' nothing matches.
Imports MusicBee.Media

Friend Structure TagValue2
    Implements IEquatable(Of TagValue2)

    Public ReadOnly Code As TagCode
    Public Value As String

    Public Sub New(ByVal tag As TagCode)
        Code = tag
    End Sub

    Public Sub New(ByVal tag As TagCode, ByVal text As String)
        Code = tag
        If text IsNot Nothing AndAlso text.Length = 0 Then
            Value = Nothing
            Return
        End If
        Value = text
    End Sub

    ''' <summary>
    ''' Entries with the same code but different text count as equal.
    ''' </summary>
    Private Function EqualsCode(ByVal other As TagValue2) As Boolean Implements IEquatable(Of TagValue2).Equals
        Return Code = other.Code
    End Function

    Public Shared Function FindValue(ByVal tag As TagCode, ByVal values As TagValue2()) As String
        For index As Integer = 0 To values.Length - 1
            If values(index).Code = tag Then
                Return If(values(index).Value, "")
            End If
        Next
        Return ""
    End Function

End Structure
