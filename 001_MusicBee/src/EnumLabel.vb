''' <summary>
''' Pairs an enum value with display text and optional format arguments; the default instance from
''' Empty has no enum value, so ToString then returns an empty string instead of DisplayText.
''' </summary>
Friend Structure EnumLabel

    Public DisplayText As String
    Public EnumValue As [Enum]
    Public FormatArgs As Object()

    Public Sub New(value As [Enum], text As String)
        EnumValue = value
        DisplayText = text
    End Sub

    Public Shared Function Empty() As EnumLabel
        Return New EnumLabel()
    End Function

    Public Function HasNoValue() As Boolean
        Return EnumValue Is Nothing
    End Function

    Public Overrides Function ToString() As String
        Dim text As String
        If HasNoValue() Then
            text = ""
        Else
            text = DisplayText
        End If
        Return text
    End Function

End Structure
