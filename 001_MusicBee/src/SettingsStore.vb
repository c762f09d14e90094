Imports MusicBee.Media

''' <summary>
''' Saved settings for the tagging tools. Each nested class reads and writes its own keys, so the
''' key names in its Load and Save must stay in step.
''' </summary>
Friend NotInheritable Class SettingsStore

    ''' <summary>
    ''' LoadAll and SaveAll visit AutoNumber and SearchReplace in different orders.
    ''' </summary>
    Public Shared Sub LoadAll(reader As SettingsReader)
        ReplayGainSettings.Load(reader)
        AutoTagSettings.Load(reader)
        SearchReplaceSettings.Load(reader)
        AutoNumberSettings.Load(reader)
        DuplicateSettings.Load(reader)
        ArtworkDownloaderSettings.Load(reader)
    End Sub

    Public Shared Sub SaveAll(writer As XmlSettingsWriter)
        ReplayGainSettings.Save(writer)
        AutoTagSettings.Save(writer)
        AutoNumberSettings.Save(writer)
        SearchReplaceSettings.Save(writer)
        DuplicateSettings.Save(writer)
        ArtworkDownloaderSettings.Save(writer)
    End Sub

    Public NotInheritable Class AutoNumberSettings
        Public Shared AutoNumberTrackCount As Boolean
        Public Shared AutoNumberTrackNumberPadding As Boolean
        Public Shared AutoNumberResetOnDisc As Boolean

        Public Shared Sub Load(reader As SettingsReader)
            AutoNumberTrackCount = reader.zny("TagAutoNumberTrackCount")
            AutoNumberTrackNumberPadding = reader.zny("TagAutoNumberTrackNumberPadding")
            AutoNumberResetOnDisc = reader.zny("TagAutoNumberResetOnDisc")
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter)
            writer.WriteElement("TagAutoNumberTrackCount", AutoNumberTrackCount)
            writer.WriteElement("TagAutoNumberTrackNumberPadding", AutoNumberTrackNumberPadding)
            writer.WriteElement("TagAutoNumberResetOnDisc", AutoNumberResetOnDisc)
        End Sub
    End Class

    Public NotInheritable Class ArtworkDownloaderSettings
        Public Shared Category As Integer
        Public Shared ArtistTypes As Integer
        Public Shared Preview As Boolean

        Public Shared Sub Load(reader As SettingsReader)
            Category = reader.zob("ArtworkDownloaderCategory")
            ArtistTypes = reader.zob("ArtworkDownloaderArtistTypes")
            Preview = reader.zny("ArtworkDownloaderPreview")
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter)
            writer.WriteElement("ArtworkDownloaderCategory", Category)
            writer.WriteElement("ArtworkDownloaderArtistTypes", ArtistTypes)
            writer.WriteElement("ArtworkDownloaderPreview", Preview)
        End Sub
    End Class

    Public NotInheritable Class DuplicateSettings
        Public Shared Fields As List(Of TagCode)
        Public Shared Action As DuplicateAction
        Public Shared IgnoreApostrophes As Boolean

        Public Shared Sub Load(reader As SettingsReader)
            ' Load reads this key with ".int" appended, while Save passes the plain name with
            ' True; rename both together.
            Fields = reader.zot("TagDuplicatesFields.int")
            ' Stored as an Integer and cast back, so DuplicateAction values must keep their
            ' numbers across saves.
            Action = CType(reader.zob("TagDuplicatesAction"), DuplicateAction)
            IgnoreApostrophes = reader.zny("TagDuplicatesIgnoreApos")
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter)
            writer.WriteElement("TagDuplicatesFields", Fields, True)
            writer.WriteElement("TagDuplicatesAction", CInt(Action))
            writer.WriteElement("TagDuplicatesIgnoreApos", IgnoreApostrophes)
        End Sub
    End Class

    Public NotInheritable Class ReplayGainSettings
        Public Shared AlertClipping As Boolean
        Public Shared LastAdjustment As Single

        Public Shared Sub Load(reader As SettingsReader)
            AlertClipping = reader.zny("AlertReplayGainClipping")
            LastAdjustment = reader.zod("LastReplayGainAdjustment")
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter)
            writer.WriteElement("AlertReplayGainClipping", AlertClipping)
            writer.WriteElement("LastReplayGainAdjustment", LastAdjustment)
        End Sub
    End Class

    Public NotInheritable Class SearchReplaceSettings
        Public Shared SearchHistory As String
        Public Shared SearchField As TagCode
        Public Shared ReplaceHistory As String

        Public Shared Sub Load(reader As SettingsReader)
            SearchHistory = reader.znw("sRpl_SearchHistory")
            ' Read back with zoa; keep it matching the byte written in Save.
            SearchField = reader.zoa("sRpl_SearchField")
            ReplaceHistory = reader.znw("sRpl_ReplaceHistory")
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter)
            writer.WriteElement("sRpl_SearchHistory", SearchHistory)
            ' CByte throws OverflowException outside 0 to 255, so any TagCode saved here must fit
            ' in a byte.
            writer.WriteElement("sRpl_SearchField", CByte(SearchField))
            writer.WriteElement("sRpl_ReplaceHistory", ReplaceHistory)
        End Sub
    End Class

    Public NotInheritable Class AutoTagSettings
        Public Shared AddToLibrary As Boolean
        Public Shared UpdateFields As List(Of TagCode)
        Public Shared AlbumFields As List(Of TagCode)
        Public Shared MissingOnly As Boolean
        Public Shared AllowManualLyricsSearch As Boolean
        Public Shared ReleaseTypeRestrict As Boolean
        Public Shared ReleaseTypeAlbum As Boolean
        Public Shared ReleaseTypeLive As Boolean
        Public Shared ReleaseTypeRemix As Boolean
        Public Shared ReleaseTypeCompilation As Boolean

        Public Shared Sub Load(reader As SettingsReader)
            AllowManualLyricsSearch = reader.zny("AutoTagAllowManualLyricsSearch")
            ReleaseTypeRestrict = reader.zny("AutoTagReleaseTypeRestrict")
            ReleaseTypeAlbum = reader.zny("AutoTagReleaseTypeAlbum")
            ReleaseTypeLive = reader.zny("AutoTagReleaseTypeLive")
            ReleaseTypeRemix = reader.zny("AutoTagReleaseTypeRemix")
            ReleaseTypeCompilation = reader.zny("AutoTagReleaseTypeCompilation")
            AddToLibrary = reader.zny("AutoTagAddToLibrary")
            MissingOnly = reader.zny("AutoTagMissingOnly")
            ' New lists replace the old ones, so references taken before Load keep the earlier
            ' contents.
            UpdateFields = New List(Of TagCode)
            ' Each stored byte becomes one TagCode, in stored order.
            For Each tc As Byte In reader.zon("AutoTagUpdateFields.int")
                UpdateFields.Add(CType(tc, TagCode))
            Next
            AlbumFields = New List(Of TagCode)
            For Each tc As Byte In reader.zon("AutoTagAlbumFields.int")
                AlbumFields.Add(CType(tc, TagCode))
            Next
        End Sub

        Public Shared Sub Save(writer As XmlSettingsWriter)
            writer.WriteElement("AutoTagAllowManualLyricsSearch", AllowManualLyricsSearch)
            writer.WriteElement("AutoTagReleaseTypeRestrict", ReleaseTypeRestrict)
            writer.WriteElement("AutoTagReleaseTypeAlbum", ReleaseTypeAlbum)
            writer.WriteElement("AutoTagReleaseTypeLive", ReleaseTypeLive)
            writer.WriteElement("AutoTagReleaseTypeRemix", ReleaseTypeRemix)
            writer.WriteElement("AutoTagReleaseTypeCompilation", ReleaseTypeCompilation)
            writer.WriteElement("AutoTagAddToLibrary", AddToLibrary)
            writer.WriteElement("AutoTagMissingOnly", MissingOnly)
            ' The True argument pairs with the ".int" keys that Load reads through zon.
            writer.WriteElement("AutoTagUpdateFields", UpdateFields, True)
            writer.WriteElement("AutoTagAlbumFields", AlbumFields, True)
        End Sub
    End Class
End Class
