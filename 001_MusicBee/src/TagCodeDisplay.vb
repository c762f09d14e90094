''' <summary>
''' Wraps a tag code for display. Its text is the tag's name, except for Artist, which shows the
''' Artist and Composer names separated by a comma.
''' </summary>
Friend NotInheritable Class TagCodeDisplay
    Public ReadOnly Tag As MusicBee.Media.TagCode
    Public Sub New(ByVal code As MusicBee.Media.TagCode)
        Me.Tag = code
    End Sub
    Public Overrides Function ToString() As String
        If Tag = MusicBee.Media.TagCode.Artist Then
            Return TagCache.GetTagName(MusicBee.Media.TagCode.Artist) + ",  " + TagCache.GetTagName(MusicBee.Media.TagCode.Composer)
        Else
            Return TagCache.GetTagName(Tag)
        End If
    End Function
End Class
