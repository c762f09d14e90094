''' <summary>
''' Holds a tag view's settings. Three slots each hold a tag code, font and font size, plus the
''' selected tag and eleven column visibility flags. Duplicate gives a copy whose arrays can be
''' changed on their own.
''' </summary>
Friend NotInheritable Class TagViewSettings
    Public TagCodes As MusicBee.Media.TagCode()
    Public Fonts As Font()
    Public FontSizes As Integer()
    Public SelectedTag As MusicBee.Media.TagCode
    Public VisibleColumns As Boolean()

    ''' <summary>
    ''' Indexes 0 to 2 for the three tag slots, and 0 to 10 for the column flags.
    ''' </summary>
    Public Sub New()
        TagCodes = New MusicBee.Media.TagCode(2) {}
        Fonts = New Font(2) {}
        FontSizes = New Integer(2) {}
        VisibleColumns = New Boolean(10) {}
    End Sub

    ''' <summary>
    ''' Each array is cloned, so its slots are independent, but both copies share the same Font
    ''' objects.
    ''' </summary>
    Public Function Duplicate() As TagViewSettings
        Dim copy As New TagViewSettings()
        copy.TagCodes = DirectCast(TagCodes.Clone(), MusicBee.Media.TagCode())
        copy.Fonts = DirectCast(Fonts.Clone(), Font())
        copy.FontSizes = DirectCast(FontSizes.Clone(), Integer())
        copy.SelectedTag = SelectedTag
        copy.VisibleColumns = DirectCast(VisibleColumns.Clone(), Boolean())
        Return copy
    End Function
End Class
