'   Centralized class for managing the album grouping settings
Friend NotInheritable Class AlbumGroupingSettings

    Public Shared ExcludeArtistFromAlbumGrouping As Boolean
    Public Shared GroupByFolder As Boolean
    Public Shared GroupingField1 As MusicBee.Media.TagCode
    Public Shared GroupingField2 As MusicBee.Media.TagCode
    Public Shared GroupByCompilation As Boolean
    Public Shared CompilationValue As String


    ''' <summary>
    ''' Each key is read in turn. The two grouping fields are read first and then cleared to None if
    ''' they name a tag in excludedTags. A saved choice of one of those tags is therefore dropped on
    ''' load and saved back as None.
    ''' </summary>
    Public Shared Sub LoadAlbumGroupingSettings(ByVal reader As ApplicationSettings)

        ExcludeArtistFromAlbumGrouping = reader.GetBoolean("TagAlbumGroupingExcludeArtist")
        GroupingField1 = reader.GetTagCode("TagAlbumGroupingField1")
        GroupingField2 = reader.GetTagCode("TagAlbumGroupingField2")

        ' These album-level and track-position tags are not accepted as extra album grouping
        ' fields.
        Dim excludedTags() As MusicBee.Media.TagCode =
            {
            MusicBee.Media.TagCode.DiscAndTrackNo, MusicBee.Media.TagCode.AlbumDuration, _
            MusicBee.Media.TagCode.AlbumComplete, MusicBee.Media.TagCode.AlbumPlayed, MusicBee.Media.TagCode.Album, MusicBee.Media.TagCode.AlbumAndYear, MusicBee.Media.TagCode.AlbumTrackCount
            }
        ' Both fields are checked against every excluded tag. For example, Field1 = Album becomes
        ' None, while a Field2 that is not in the list is kept.
        Dim i As Integer = 0
        Do While (i < excludedTags.Length)
            Dim excludedTag As MusicBee.Media.TagCode = excludedTags(i)
            If (GroupingField1 = excludedTag) Then
                GroupingField1 = MusicBee.Media.TagCode.None
            End If
            If (GroupingField2 = excludedTag) Then
                GroupingField2 = MusicBee.Media.TagCode.None
            End If
            i += 1
        Loop

        GroupByFolder = reader.GetBoolean("NavigatorAlbumGroupByFolder")
        GroupByCompilation = reader.GetBoolean("NavigatorAlbumGroupByCompilation")
        CompilationValue = reader.GetString("NavigatorAlbumGroupByCompilationValue")
    End Sub

    ''' <summary>
    ''' Writes the same keys that LoadAlbumGroupingSettings reads, so the two must stay in step. The
    ''' grouping fields are stored as their numeric TagCode values narrowed to Byte.
    ''' </summary>
    Public Shared Sub SaveAlbumGroupingSettings(ByVal writer As XmlStreamWriter)

        writer.WriteValue("TagAlbumGroupingExcludeArtist", ExcludeArtistFromAlbumGrouping)

        writer.WriteValue("TagAlbumGroupingField1", CType(GroupingField1, Byte))

        writer.WriteValue("TagAlbumGroupingField2", CType(GroupingField2, Byte))

        writer.WriteValue("NavigatorAlbumGroupByFolder", GroupByFolder)
        writer.WriteValue("NavigatorAlbumGroupByCompilation", GroupByCompilation)
        writer.WriteValue("NavigatorAlbumGroupByCompilationValue", CompilationValue)
    End Sub

End Class
