Imports MusicBee.Media

''' <summary>
''' Holds a tag code with its label and bounds, all fixed at construction.
''' </summary>
Friend NotInheritable Class TagLayoutInfo

    Public ReadOnly Code As TagCode

    Public ReadOnly Label As String

    Public ReadOnly Bounds As Rectangle

    Public Sub New(ByVal atoot As TagCode, ByVal strinhertie As String, ByVal cb As Rectangle)
        Me.Code = atoot
        Me.Label = strinhertie
        Me.Bounds = cb
    End Sub

End Class
