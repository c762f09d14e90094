' Keeps the album grouping choices in shared fields: whether to leave out the artist, up to two
' extra grouping tags, and grouping by folder or by compilation. Load fills these fields from
' ApplicationSettings and Save writes them back under the same keys, so Load has to run before any
' code reads the fields.
Namespace Settings

Friend Class AlbumGroupingOptions

    Public Shared ExcludeArtist As Boolean
    Public Shared GroupByFolder As Boolean
    Public Shared Field1 As Media.TagCode
    Public Shared Field2 As Media.TagCode

    Public Shared GroupByCompilation As Boolean
    Public Shared CompilationValue As String

    Public Shared Sub Load(appSettings As ApplicationSettings)
        ExcludeArtist = appSettings.GetBoolean("TagAlbumGroupingExcludeArtist")

        ' Each stored grouping tag is cleaned in two steps: DiscAndTrackNo becomes None here, and
        ' the loop below does the same for the album-level codes.
        Field1 = appSettings.GetTagCode("TagAlbumGroupingField1")
        If Field1 = Media.TagCode.DiscAndTrackNo Then Field1 = Media.TagCode.None

        Field2 = appSettings.GetTagCode("TagAlbumGroupingField2")
        If Field2 = Media.TagCode.DiscAndTrackNo Then Field2 = Media.TagCode.None

        ' A stored Field2 of AlbumDuration, for example, is reset to None, so no album-level tag
        ' can be used as an extra grouping field.
        For Each templateValue In {Media.TagCode.AlbumDuration, Media.TagCode.AlbumComplete, Media.TagCode.AlbumPlayed, Media.TagCode.Album, Media.TagCode.AlbumAndYear, Media.TagCode.AlbumTrackCount}
            If Field1 = templateValue Then Field1 = Media.TagCode.None
            If Field2 = templateValue Then Field2 = Media.TagCode.None
        Next

        GroupByFolder = appSettings.GetBoolean("NavigatorAlbumGroupByFolder")

        GroupByCompilation = appSettings.GetBoolean("NavigatorAlbumGroupByCompilation")
        CompilationValue = appSettings.GetString("NavigatorAlbumGroupByCompilationValue")
    End Sub

    Public Shared Sub Save(writer As XmlStreamWriter)
        writer.WriteValue("TagAlbumGroupingExcludeArtist", ExcludeArtist)
        ' Tag codes are stored as their byte value, and Load reads them back with GetTagCode.
        writer.WriteValue("TagAlbumGroupingField1", CByte(Field1))
        writer.WriteValue("TagAlbumGroupingField2", CByte(Field2))

        writer.WriteValue("NavigatorAlbumGroupByFolder", GroupByFolder)

        writer.WriteValue("NavigatorAlbumGroupByCompilation", GroupByCompilation)
        writer.WriteValue("NavigatorAlbumGroupByCompilationValue", CompilationValue)
    End Sub

End Class

End Namespace
