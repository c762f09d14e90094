''' <summary>
''' Holds a string whose parts are separated by null characters, plus an optional integer. It
''' extracts pieces by locating the first, second and last null in Value. Every extraction returns
''' Nothing when Value is Nothing. GetBetweenNulls also returns Nothing unless at least two nulls
''' are present.
''' </summary>
Friend Structure ZeroSeparatedString
    Public ReadOnly Value As String
    Public ReadOnly Number As Integer

    ''' <summary>
    ''' Number keeps its default of zero here, so IsNegative is False for values built with this
    ''' constructor.
    ''' </summary>
    Public Sub New(ByVal text As String)
        Value = text
    End Sub

    Public Sub New(ByVal text As String, ByVal numberValue As Integer)
        Value = text
        Number = numberValue
    End Sub

    Public Function GetLastPart() As String
        Dim result As String
        If Value Is Nothing Then
            result = Nothing
        Else
            Dim position As Integer = Value.LastIndexOf(ChrW(0))
            result = If(position = -1, Value, Value.Substring(position + 1))
        End If
        Return result
    End Function

    Public Function GetBetweenNulls() As String
        If Value IsNot Nothing Then
            Dim first As Integer = Value.IndexOf(ChrW(0))
            If first <> -1 Then
                Dim last As Integer = Value.LastIndexOf(ChrW(0))
                If last <> first Then
                    Return Value.Substring(first + 1, last - first - 1)
                End If
            End If
        End If
        Return Nothing
    End Function

    Public Function IsNegative() As Boolean
        Return Number < 0
    End Function

    Public Function GetCombinedParts() As String
        Dim result As String
        If Value Is Nothing Then
            result = Nothing
        Else
            Dim first As Integer = Value.IndexOf(ChrW(0))
            ' For "A\0B \0C\0D", first is 1, second is 4 and last is 6, giving "B" & "D" = "BD",
            ' and any parts between the second and last null are dropped. With no null, first is
            ' -1, so the search starts at 0 and the whole string is returned.
            Dim second As Integer = Value.IndexOf(ChrW(0), first + 1)
            If second = -1 Then
                result = Value.Substring(first + 1)
            Else
                Dim last As Integer = Value.LastIndexOf(ChrW(0))
                result = Value.Substring(first + 1, second - first - 1).TrimEnd() & Value.Substring(last + 1)
            End If
        End If
        Return result
    End Function
End Structure
