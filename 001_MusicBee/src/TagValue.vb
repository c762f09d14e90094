' Pairs a tag code with its text and optional query and style objects. Copy clones Details and
' Extras when they are present. Plain assignment of the structure would share those references.
Imports MusicBee.Media

Friend Structure TagValue

    Public Tag As TagCode

    Public Value As String

    Public Details As QueryNode

    Public Extras As StyleTag

    Public Sub New(code As TagCode)
        Me.Tag = code
        Me.Value = ""
    End Sub

    Public Sub New(code As TagCode, text As String)
        Me.Tag = code
        Me.Value = text
    End Sub

    Public Function Copy() As TagValue
        Dim other As New TagValue
        other.Tag = Me.Tag
        other.Value = Me.Value
        If Me.Details IsNot Nothing Then other.Details = Me.Details.Clone()
        If Me.Extras IsNot Nothing Then other.Extras = Me.Extras.Clone()

        Return other
    End Function

End Structure
