Imports MusicBee.Media

''' <summary>
''' Saved settings for the tagging tools. Each nested class reads and writes its own keys, so the
''' key names in its Load and Save must stay in step.
''' </summary>
Friend NotInheritable Class SettingsStore

    ''' <summary>
    ''' LoadAll and SaveAll visit AutoNumber and SearchReplace in different orders.
    ''' </summary>
    Public Shared Sub LoadAll(reader As ApplicationSettings)
        ' Each Load call overwrites every Shared field of its own nested class from keys looked up
        ' by name, and no field is shared between the nested classes, so each call changes only
        ' its own class's state.
        ReplayGainSettings.Load(reader)
        AutoTagSettings.Load(reader)
        SearchReplaceSettings.Load(reader)
        AutoNumberSettings.Load(reader)
        DuplicateSettings.Load(reader)
        ArtworkDownloaderSettings.Load(reader)
    End Sub

    ''' <summary>
    ''' Keys are written class by class in the order of these calls, and a value written here comes
    ''' back only through a Load that asks for exactly the same key name.
    ''' </summary>
    Public Shared Sub SaveAll(writer As XmlStreamWriter)
        ReplayGainSettings.Save(writer)
        AutoTagSettings.Save(writer)
        AutoNumberSettings.Save(writer)
        SearchReplaceSettings.Save(writer)
        DuplicateSettings.Save(writer)
        ArtworkDownloaderSettings.Save(writer)
    End Sub

    ''' <summary>
    ''' The three flags are stored under keys that are the field names with "Tag" in front, and this
    ''' class passes them through without interpreting them.
    ''' </summary>
    Public NotInheritable Class AutoNumberSettings
        Public Shared AutoNumberTrackCount As Boolean
        Public Shared AutoNumberTrackNumberPadding As Boolean
        Public Shared AutoNumberResetOnDisc As Boolean

        ''' <summary>
        ''' All three flags are reassigned on every call, so no value set before Load survives it.
        ''' </summary>
        Public Shared Sub Load(reader As ApplicationSettings)
            AutoNumberTrackCount = reader.GetBoolean("TagAutoNumberTrackCount")
            AutoNumberTrackNumberPadding = reader.GetBoolean("TagAutoNumberTrackNumberPadding")
            AutoNumberResetOnDisc = reader.GetBoolean("TagAutoNumberResetOnDisc")
        End Sub

        Public Shared Sub Save(writer As XmlStreamWriter)
            writer.WriteValue("TagAutoNumberTrackCount", AutoNumberTrackCount)
            writer.WriteValue("TagAutoNumberTrackNumberPadding", AutoNumberTrackNumberPadding)
            writer.WriteValue("TagAutoNumberResetOnDisc", AutoNumberResetOnDisc)
        End Sub
    End Class

    ''' <summary>
    ''' Category and ArtistTypes are kept as plain Integers with no range check, so whatever number
    ''' is loaded is held and later written back unchanged.
    ''' </summary>
    Public NotInheritable Class ArtworkDownloaderSettings
        Public Shared Category As Integer
        Public Shared ArtistTypes As Integer
        Public Shared Preview As Boolean

        Public Shared Sub Load(reader As ApplicationSettings)
            Category = reader.GetInteger("ArtworkDownloaderCategory")
            ArtistTypes = reader.GetInteger("ArtworkDownloaderArtistTypes")
            Preview = reader.GetBoolean("ArtworkDownloaderPreview")
        End Sub

        Public Shared Sub Save(writer As XmlStreamWriter)
            writer.WriteValue("ArtworkDownloaderCategory", Category)
            writer.WriteValue("ArtworkDownloaderArtistTypes", ArtistTypes)
            writer.WriteValue("ArtworkDownloaderPreview", Preview)
        End Sub
    End Class

    ''' <summary>
    ''' Unlike AutoTagSettings, which builds its lists from bytes itself, this class gets its list
    ''' in one GetTagList call.
    ''' </summary>
    Public NotInheritable Class DuplicateSettings
        Public Shared Fields As List(Of TagCode)
        Public Shared Action As DuplicatesAction
        Public Shared IgnoreApostrophes As Boolean

        Public Shared Sub Load(reader As ApplicationSettings)
            ' Load reads this key with ".int" appended, while Save passes the plain name with
            ' True; rename both together.
            Fields = reader.GetTagList("TagDuplicatesFields.int")
            ' Stored as an Integer and cast back, so DuplicatesAction values must keep their
            ' numbers across saves.
            Action = CType(reader.GetInteger("TagDuplicatesAction"), DuplicatesAction)
            ' The key is shorter than the field name, and Save must use this same shortened key.
            IgnoreApostrophes = reader.GetBoolean("TagDuplicatesIgnoreApos")
        End Sub

        Public Shared Sub Save(writer As XmlStreamWriter)
            writer.WriteValue("TagDuplicatesFields", Fields, True)
            ' An action whose underlying value is 2 is written as the Integer 2, and Load turns
            ' that 2 back into the same member through CType.
            writer.WriteValue("TagDuplicatesAction", CInt(Action))
            writer.WriteValue("TagDuplicatesIgnoreApos", IgnoreApostrophes)
        End Sub
    End Class

    ''' <summary>
    ''' LastAdjustment is passed to WriteValue as a Single and read back with GetSingle, so changing
    ''' its type means changing both calls.
    ''' </summary>
    Public NotInheritable Class ReplayGainSettings
        Public Shared AlertClipping As Boolean
        Public Shared LastAdjustment As Single

        Public Shared Sub Load(reader As ApplicationSettings)
            AlertClipping = reader.GetBoolean("AlertReplayGainClipping")
            LastAdjustment = reader.GetSingle("LastReplayGainAdjustment")
        End Sub

        Public Shared Sub Save(writer As XmlStreamWriter)
            writer.WriteValue("AlertReplayGainClipping", AlertClipping)
            writer.WriteValue("LastReplayGainAdjustment", LastAdjustment)
        End Sub
    End Class

    ''' <summary>
    ''' The two history values are single Strings stored exactly as they are, and SearchField is the
    ''' only value here that goes through a numeric conversion.
    ''' </summary>
    Public NotInheritable Class SearchReplaceSettings
        Public Shared SearchHistory As String
        Public Shared SearchField As TagCode
        Public Shared ReplaceHistory As String

        Public Shared Sub Load(reader As ApplicationSettings)
            SearchHistory = reader.GetString("sRpl_SearchHistory")
            ' Read back with GetTagCode; keep it matching the byte written in Save.
            SearchField = reader.GetTagCode("sRpl_SearchField")
            ReplaceHistory = reader.GetString("sRpl_ReplaceHistory")
        End Sub

        Public Shared Sub Save(writer As XmlStreamWriter)
            writer.WriteValue("sRpl_SearchHistory", SearchHistory)
            ' CByte throws OverflowException outside 0 to 255, so any TagCode saved here must fit
            ' in a byte.
            writer.WriteValue("sRpl_SearchField", CByte(SearchField))
            writer.WriteValue("sRpl_ReplaceHistory", ReplaceHistory)
        End Sub
    End Class

    ''' <summary>
    ''' There are eight Boolean flags and two TagCode lists, and both Load and Save handle the flags
    ''' before the lists.
    ''' </summary>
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

        Public Shared Sub Load(reader As ApplicationSettings)
            AllowManualLyricsSearch = reader.GetBoolean("AutoTagAllowManualLyricsSearch")
            ReleaseTypeRestrict = reader.GetBoolean("AutoTagReleaseTypeRestrict")
            ReleaseTypeAlbum = reader.GetBoolean("AutoTagReleaseTypeAlbum")
            ReleaseTypeLive = reader.GetBoolean("AutoTagReleaseTypeLive")
            ReleaseTypeRemix = reader.GetBoolean("AutoTagReleaseTypeRemix")
            ReleaseTypeCompilation = reader.GetBoolean("AutoTagReleaseTypeCompilation")
            AddToLibrary = reader.GetBoolean("AutoTagAddToLibrary")
            MissingOnly = reader.GetBoolean("AutoTagMissingOnly")
            ' New lists replace the old ones, so references taken before Load keep the earlier
            ' contents.
            UpdateFields = New List(Of TagCode)
            ' Each stored byte becomes one TagCode, in stored order.
            For Each tc As Byte In reader.GetByteList("AutoTagUpdateFields.int")
                ' Each stored entry is read as a Byte, so only TagCode values from 0 to 255 can
                ' come back; for example, a stored 7 becomes CType(7, TagCode), the TagCode whose
                ' underlying value is 7.
                UpdateFields.Add(CType(tc, TagCode))
            Next
            ' This list is built the same way as UpdateFields but from its own key, so the two
            ' lists never share an instance.
            AlbumFields = New List(Of TagCode)
            For Each tc As Byte In reader.GetByteList("AutoTagAlbumFields.int")
                AlbumFields.Add(CType(tc, TagCode))
            Next
        End Sub

        ''' <summary>
        ''' Every field that Load assigns is written here under the same key, except the two list
        ''' keys, which Load reads with ".int" appended.
        ''' </summary>
        Public Shared Sub Save(writer As XmlStreamWriter)
            writer.WriteValue("AutoTagAllowManualLyricsSearch", AllowManualLyricsSearch)
            writer.WriteValue("AutoTagReleaseTypeRestrict", ReleaseTypeRestrict)
            writer.WriteValue("AutoTagReleaseTypeAlbum", ReleaseTypeAlbum)
            writer.WriteValue("AutoTagReleaseTypeLive", ReleaseTypeLive)
            writer.WriteValue("AutoTagReleaseTypeRemix", ReleaseTypeRemix)
            writer.WriteValue("AutoTagReleaseTypeCompilation", ReleaseTypeCompilation)
            writer.WriteValue("AutoTagAddToLibrary", AddToLibrary)
            writer.WriteValue("AutoTagMissingOnly", MissingOnly)
            ' The True argument pairs with the ".int" keys that Load reads through GetByteList.
            writer.WriteValue("AutoTagUpdateFields", UpdateFields, True)
            writer.WriteValue("AutoTagAlbumFields", AlbumFields, True)
        End Sub
    End Class
End Class
