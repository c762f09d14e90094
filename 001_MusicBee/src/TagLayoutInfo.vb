' Holds a tag code, its label and a bounding rectangle, all read-only once constructed.
Imports MusicBee.Media

Friend NotInheritable Class TagLayoutInfo

    Public ReadOnly Code As TagCode

    Public ReadOnly Label As String

    Public ReadOnly Bounds As Rectangle

    Public Sub New(ByVal code As TagCode, ByVal label As String, ByVal bounds As Rectangle)
        Me.Code = code
        Me.Label = label
        Me.Bounds = bounds
    End Sub

End Class
