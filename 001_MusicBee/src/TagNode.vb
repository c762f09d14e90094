''' <summary>
''' Tag tree node with caption, key, tag code, flags and children; a Tag of 255 counts as no tag.
''' </summary>
Friend NotInheritable Class TagNode
    Public Caption As String
    Public Key As String
    Public Tag As MusicBee.Media.TagCode
    Public Flags As Integer
    Public Children As List(Of TagNode)


    Public Function HasFlags() As Boolean
        Return (Me.Flags <> 0)
    End Function

    Public Function HasTag() As Boolean
        Return (Me.Tag <> 255)
    End Function

End Class
