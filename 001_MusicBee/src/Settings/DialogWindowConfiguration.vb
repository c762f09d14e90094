' Keeps the remembered options of several tool dialogs in shared fields and moves them to and from
' the application settings. The outer Load and Save each call the matching member of every nested
' group and of DialogStateSettings, so a new group has to be added to both. Each group reads its
' values by key through ApplicationSettings and writes the same keys through XmlStreamWriter. Load
' overwrites every field it names, so those fields hold their declared defaults only until it
' runs. Load and Save call AutoNumber and SearchAndReplaceSettings in opposite order.
Namespace Settings
Friend Class DialogWindowConfiguration
    ''' <summary>
    ''' Every field is Shared, so this fills one process-wide copy. Fields read before it runs still
    ''' hold their type defaults (False, 0, Nothing), except AutoTag.MissingFieldsOnly, which starts
    ''' True.
    ''' </summary>
    Public Shared Sub Load(ByVal appSettings As ApplicationSettings)
        VolumeAnalysis.Load(appSettings)
        AutoTag.Load(appSettings)
        SearchAndReplaceSettings.Load(appSettings)
        AutoNumber.Load(appSettings)
        DuplicatesManager.Load(appSettings)
        ArtworkDownloader.Load(appSettings)
        DialogStateSettings.Load(appSettings)
    End Sub
    ''' <summary>
    ''' All groups write into the one writer in turn. The keys written here must match the keys each
    ''' Load reads, or a value will not survive a save and reload.
    ''' </summary>
    Public Shared Sub Save(ByVal writer As XmlStreamWriter)
        VolumeAnalysis.Save(writer)
        AutoTag.Save(writer)
        AutoNumber.Save(writer)
        SearchAndReplaceSettings.Save(writer)
        DuplicatesManager.Save(writer)
        ArtworkDownloader.Save(writer)
        DialogStateSettings.Save(writer)
    End Sub
    Public Class VolumeAnalysis
        Public Shared AlertReplayGainClipping As Boolean
        Public Shared LastReplayGainAdjustment As Single
        Public Shared Sub Load(ByVal appSettings As ApplicationSettings)
            AlertReplayGainClipping = appSettings.GetBoolean("AlertReplayGainClipping")
            LastReplayGainAdjustment = appSettings.GetSingle("LastReplayGainAdjustment")
        End Sub
        Public Shared Sub Save(ByVal writer As XmlStreamWriter)
            writer.WriteValue("AlertReplayGainClipping", AlertReplayGainClipping)
            writer.WriteValue("LastReplayGainAdjustment", LastReplayGainAdjustment)
        End Sub
    End Class
    Public Class AutoNumber
        Public Shared TrackCount As Boolean
        Public Shared TrackNumberPadding As Boolean
        Public Shared ResetOnDisc As Boolean
        Public Shared Sub Load(ByVal appSettings As ApplicationSettings)
            TrackCount = appSettings.GetBoolean("TagAutoNumberTrackCount")
            TrackNumberPadding = appSettings.GetBoolean("TagAutoNumberTrackNumberPadding")
            ResetOnDisc = appSettings.GetBoolean("TagAutoNumberResetOnDisc")
        End Sub
        Public Shared Sub Save(ByVal writer As XmlStreamWriter)
            writer.WriteValue("TagAutoNumberTrackCount", TrackCount)
            writer.WriteValue("TagAutoNumberTrackNumberPadding", TrackNumberPadding)
            writer.WriteValue("TagAutoNumberResetOnDisc", ResetOnDisc)
        End Sub
    End Class
    Public Class AutoTag
        Public Shared AllowManualLyricsSearch As Boolean
        Public Shared ReleaseTypeRestrict As Boolean
        Public Shared ReleaseTypeAlbum As Boolean
        Public Shared ReleaseTypeLive As Boolean
        Public Shared ReleaseTypeRemix As Boolean
        Public Shared ReleaseTypeCompilation As Boolean
        Public Shared ApplyKeywordsFilter As Boolean
        Public Shared ApplyMoodFilter As Boolean
        Public Shared ApplyOccasionFilter As Boolean
        Public Shared ApplyGenreFilter As Boolean
        Public Shared ApplyGroupingFilter As Boolean
        Public Shared ApplyCustom1Filter As Boolean
        Public Shared Custom1FilterTagCode As Media.TagCode
        Public Shared ApplyCustom2Filter As Boolean
        Public Shared Custom2FilterTagCode As Media.TagCode
        ''' <summary>
        ''' The True initialiser only lasts until Load, which always replaces it with the stored
        ''' AutoTagMissingOnly value.
        ''' </summary>
        Public Shared MissingFieldsOnly As Boolean = True
        Public Shared AddToLibrary As Boolean
        ''' <summary>
        ''' Load builds a new list for each of these two fields. Code that took a reference before a
        ''' reload keeps the old list.
        ''' </summary>
        Public Shared UpdateFields As List(Of Media.TagCode)
        Public Shared AlbumFields As List(Of Media.TagCode)
        Public Shared Sub Load(ByVal appSettings As ApplicationSettings)
            AllowManualLyricsSearch = appSettings.GetBoolean("AutoTagAllowManualLyricsSearch")
            ReleaseTypeRestrict = appSettings.GetBoolean("AutoTagReleaseTypeRestrict")
            ReleaseTypeAlbum = appSettings.GetBoolean("AutoTagReleaseTypeAlbum")
            ReleaseTypeLive = appSettings.GetBoolean("AutoTagReleaseTypeLive")
            ReleaseTypeRemix = appSettings.GetBoolean("AutoTagReleaseTypeRemix")
            ReleaseTypeCompilation = appSettings.GetBoolean("AutoTagReleaseTypeCompilation")
            ApplyKeywordsFilter = appSettings.GetBoolean("TagApplyKeywordsFilter")
            ApplyMoodFilter = appSettings.GetBoolean("TagApplyMoodFilter")
            ApplyOccasionFilter = appSettings.GetBoolean("TagApplyOccasionFilter")
            ApplyGenreFilter = appSettings.GetBoolean("TagApplyGenreFilter")
            ApplyGroupingFilter = appSettings.GetBoolean("TagApplyGroupingFilter")
            ApplyCustom1Filter = appSettings.GetBoolean("TagApplyCustom1Filter")
            ApplyCustom2Filter = appSettings.GetBoolean("TagApplyCustom2Filter")
            ' Tag codes are read with GetTagCode but written back with CByte in Save, so each code
            ' must fit in 0 to 255. CByte raises OverflowException for a larger value.
            Custom1FilterTagCode = appSettings.GetTagCode("TagCustom1FilterTagCode")
            Custom2FilterTagCode = appSettings.GetTagCode("TagCustom2FilterTagCode")
            AddToLibrary = appSettings.GetBoolean("AutoTagAddToLibrary")
            MissingFieldsOnly = appSettings.GetBoolean("AutoTagMissingOnly")
            UpdateFields = New List(Of Media.TagCode)
            ' Each stored byte is cast straight to a TagCode without a range check. For example, a
            ' stored byte 12 becomes TagCode value 12, whether or not that value is a defined
            ' member.
            For Each b As Byte In appSettings.GetByteList("AutoTagUpdateFields.int")
                UpdateFields.Add(CType(b, Media.TagCode))
            Next
            AlbumFields = New List(Of Media.TagCode)
            For Each b As Byte In appSettings.GetByteList("AutoTagAlbumFields.int")
                AlbumFields.Add(CType(b, Media.TagCode))
            Next
        End Sub
        Public Shared Sub Save(ByVal writer As XmlStreamWriter)
            writer.WriteValue("AutoTagAllowManualLyricsSearch", AllowManualLyricsSearch)
            writer.WriteValue("AutoTagReleaseTypeRestrict", ReleaseTypeRestrict)
            writer.WriteValue("AutoTagReleaseTypeAlbum", ReleaseTypeAlbum)
            writer.WriteValue("AutoTagReleaseTypeLive", ReleaseTypeLive)
            writer.WriteValue("AutoTagReleaseTypeRemix", ReleaseTypeRemix)
            writer.WriteValue("AutoTagReleaseTypeCompilation", ReleaseTypeCompilation)
            writer.WriteValue("TagApplyKeywordsFilter", ApplyKeywordsFilter)
            writer.WriteValue("TagApplyMoodFilter", ApplyMoodFilter)
            writer.WriteValue("TagApplyOccasionFilter", ApplyOccasionFilter)
            writer.WriteValue("TagApplyGenreFilter", ApplyGenreFilter)
            writer.WriteValue("TagApplyGroupingFilter", ApplyGroupingFilter)
            writer.WriteValue("TagApplyCustom1Filter", ApplyCustom1Filter)
            writer.WriteValue("TagApplyCustom2Filter", ApplyCustom2Filter)
            writer.WriteValue("TagCustom1FilterTagCode", CByte(Custom1FilterTagCode))
            writer.WriteValue("TagCustom2FilterTagCode", CByte(Custom2FilterTagCode))
            writer.WriteValue("AutoTagAddToLibrary", AddToLibrary)
            writer.WriteValue("AutoTagMissingOnly", MissingFieldsOnly)
            ' Lists are written under the bare key with the extra True argument, while Load reads
            ' the key with a .int suffix, so change both sides together.
            writer.WriteValue("AutoTagUpdateFields", UpdateFields, True)
            writer.WriteValue("AutoTagAlbumFields", AlbumFields, True)
        End Sub
    End Class
    Public Class SearchAndReplaceSettings
        Public Shared SearchForHistory As String
        Public Shared SearchField As Media.TagCode
        Public Shared ReplaceWithHistory As String
        Public Shared Sub Load(ByVal appSettings As ApplicationSettings)
            SearchForHistory = appSettings.GetString("sRpl_SearchHistory")
            ' The search field uses the same byte round trip as the AutoTag custom filter codes:
            ' it is read as a TagCode and saved through CByte.
            SearchField = appSettings.GetTagCode("sRpl_SearchField")
            ReplaceWithHistory = appSettings.GetString("sRpl_ReplaceHistory")
        End Sub
        Public Shared Sub Save(ByVal writer As XmlStreamWriter)
            ' Each history is kept and saved as one string, exactly as loaded.
            writer.WriteValue("sRpl_SearchHistory", SearchForHistory)
            writer.WriteValue("sRpl_SearchField", CByte(SearchField))
            writer.WriteValue("sRpl_ReplaceHistory", ReplaceWithHistory)
        End Sub
    End Class
    Public Class DuplicatesManager
        Public Shared Fields As List(Of Media.TagCode)
        Public Shared Action As DuplicatesAction
        Public Shared Sub Load(ByVal appSettings As ApplicationSettings)
            ' Fields is used as GetTagList returns it, rather than rebuilt from bytes as in
            ' AutoTag. Save writes it the same way as the AutoTag lists.
            Fields = appSettings.GetTagList("TagDuplicatesFields.int")
            ' CType to an enum does not validate the value, so a stored integer that matches no
            ' DuplicatesAction member loads as an undefined value instead of failing.
            Action = CType(appSettings.GetInteger("TagDuplicatesAction"), DuplicatesAction)
        End Sub
        Public Shared Sub Save(ByVal writer As XmlStreamWriter)
            writer.WriteValue("TagDuplicatesFields", Fields, True)
            writer.WriteValue("TagDuplicatesAction", CInt(Action))
        End Sub
    End Class
    Public Class ArtworkDownloader
        ''' <summary>
        ''' Category and ArtistTypes are kept as raw integers and saved unchanged, with no enum
        ''' mapping.
        ''' </summary>
        Public Shared Category As Integer
        Public Shared ArtistTypes As Integer
        Public Shared Preview As Boolean
        Public Shared Sub Load(ByVal appSettings As ApplicationSettings)
            Category = appSettings.GetInteger("ArtworkDownloaderCategory")
            ArtistTypes = appSettings.GetInteger("ArtworkDownloaderArtistTypes")
            Preview = appSettings.GetBoolean("ArtworkDownloaderPreview")
        End Sub
        Public Shared Sub Save(ByVal writer As XmlStreamWriter)
            writer.WriteValue("ArtworkDownloaderCategory", Category)
            writer.WriteValue("ArtworkDownloaderArtistTypes", ArtistTypes)
            writer.WriteValue("ArtworkDownloaderPreview", Preview)
        End Sub
    End Class
End Class
End Namespace
