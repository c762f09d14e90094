' Loads and saves tagging preferences held in shared fields, split into nested groups for tag
' writing, artwork, lyrics and auto-tagging. LoadSettings and SaveSettings pass one reader or
' writer to each group in the same fixed order. Because every value lives in a shared field,
' settings are process-wide and each load overwrites the previous ones. Loading rebuilds provider
' lists and patterns and fills in defaults when the stored data is empty, so a fresh settings
' store still yields usable lists. Saving writes values under named keys, and a few of them are
' encoded as delimited strings.
Imports MusicBee.Media

Friend NotInheritable Class TagSettings

    ''' <summary>
    ''' Loaded from TagPreserveTimestamp before any group loader runs, and written first on save.
    ''' </summary>
    Public Shared PreserveTimestamp As Boolean

    ''' <summary>
    ''' Group loaders run in this order. Inside LoadArtwork, SetScanFilter calls
    ''' ArtworkService2.BuildFilePatterns, so the artwork file patterns are rebuilt on every load.
    ''' </summary>
    Public Shared Sub LoadSettings(ByVal settings As SettingsReader)

        TagSettings.PreserveTimestamp = settings.GetBool("TagPreserveTimestamp")

        TagWriteSettings.LoadTagWrite(settings)
        ArtworkSettings.LoadArtwork(settings)
        LyricsSettings.LoadLyrics(settings)
        AutoTagSettings.LoadAutoTag(settings)

    End Sub

    ''' <summary>
    ''' Writes the top-level flag and then each group in the same order as LoadSettings.
    ''' SaveTagWrite reads FieldOverrides.Length, so that array must be assigned before a save,
    ''' though it may be empty.
    ''' </summary>
    Public Shared Sub SaveSettings(ByVal storage As XmlSettingsWriter)

        storage.WriteElement("TagPreserveTimestamp", TagSettings.PreserveTimestamp)

        TagWriteSettings.SaveTagWrite(storage)
        ArtworkSettings.SaveArtwork(storage)
        LyricsSettings.SaveLyrics(storage)
        AutoTagSettings.SaveAutoTag(storage)

    End Sub

#Region "Artwork"
    ''' <summary>
    ''' Holds artwork search and download preferences. The three private fields are reached through
    ''' accessor methods, which apply folder defaults and the scan-filter side effects.
    ''' </summary>
    Public NotInheritable Class ArtworkSettings

        ''' <summary>
        ''' This is Nothing when no custom folders were stored, and SaveArtwork checks for that
        ''' before writing.
        ''' </summary>
        Public Shared CustomFolders As FolderPath()
        Public Shared ScanFolders As Boolean
        Public Shared PictureLocations As ArtworkSource2
        Public Shared PreferFolder As Boolean
        Public Shared NamingRules As PathPattern
        Public Shared AutoDownloadDisabled As Boolean
        Public Shared AutoSaveDownloaded As Boolean
        Public Shared Providers As List(Of ArtworkSourceKind)
        Public Shared MinPictureSize As Integer
        Public Shared MaxPictureSize As Integer
        Public Shared MovieDownloadDisabled As Boolean
        Public Shared RotateArtistPictures As Boolean
        Public Shared ArtistGoogleSearch As Boolean

        ''' <summary>
        ''' These are kept private so the getters below can substitute a default folder under
        ''' AppState.DataPath when the stored path is empty.
        ''' </summary>
        Private Shared tagArtistPictureFolder_ As FolderPath
        Private Shared tagSoundtrackPictureFolder_ As FolderPath
        ''' <summary>
        ''' This is only assigned through SetScanFilter, which normalises and de-duplicates the
        ''' array and then rebuilds ArtworkService2's file patterns.
        ''' </summary>
        Private Shared tagArtworkScanFilter_ As String()

        Public Shared Sub LoadArtwork(ByVal settings As SettingsReader)

            ' A fresh list is built on every load. Stored codes 1 and 43 land in empty Case
            ' branches and are dropped, and any other integer is cast to ArtworkSourceKind without
            ' a range check; for example, a stored [1, 5, 43] leaves only 5.
            ArtworkSettings.Providers = New List(Of ArtworkSourceKind)
            For Each type As Integer In settings.GetIntList("AutoTagArtworkProviders.int")
                Select Case type
                    Case 1
                    Case 43
                    Case Else
                        ArtworkSettings.Providers.Add(CType(type, ArtworkSourceKind))
                End Select
            Next
            ' An empty result falls back to two default providers, whether nothing was stored or
            ' every stored code was dropped.
            If ArtworkSettings.Providers.Count = 0 Then
                ArtworkSettings.Providers.Add(ArtworkSourceKind.FanArt)
                ArtworkSettings.Providers.Add(ArtworkSourceKind.ItunesArtwork)
            End If
            ArtworkSettings.MinPictureSize = settings.GetInt("AutoTagArtworkMinPictureSize")
            ArtworkSettings.MaxPictureSize = settings.GetInt("AutoTagArtworkMaxPictureSize")

            tagArtistPictureFolder_ = settings.GetFolder("ArtistPictureLocation")
            tagSoundtrackPictureFolder_ = settings.GetFolder("SoundtrackPictureLocation")

            ' The value is stored as a byte. LinkToSource is not kept across a load and becomes
            ' None.
            ArtworkSettings.PictureLocations = CType(settings.GetByte("TagPictureLocations"), ArtworkSource2)
            If ArtworkSettings.PictureLocations = ArtworkSource2.LinkToSource Then
                ArtworkSettings.PictureLocations = ArtworkSource2.None
            End If
            ' When GetString returns Nothing, CustomFolders stays Nothing and SaveArtwork writes
            ' no TagArtworkCustomFolders element. Otherwise the value is split on "|" to mirror
            ' the join in SaveArtwork, so "A|B" gives two FolderPath entries.
            Dim TagArtworkCustomFolders As String = settings.GetString("TagArtworkCustomFolders")
            If TagArtworkCustomFolders Is Nothing Then
                ArtworkSettings.CustomFolders = Nothing
            Else
                Dim ss As String() = TagArtworkCustomFolders.Split("|"c)
                ArtworkSettings.CustomFolders = New FolderPath(ss.Length - 1) {}
                For i As Integer = 0 To ss.Length - 1
                    ArtworkSettings.CustomFolders(i) = New FolderPath(ss(i))
                Next
            End If
            ArtworkSettings.ScanFolders = settings.GetBool("TagArtworkScanFolders")
            ' NamingRules must be loaded before the scan filter below, because the default filter
            ' list starts with its prefix pattern.
            ArtworkSettings.NamingRules = New PathPattern
            ArtworkSettings.NamingRules.SetParts(settings.GetOptionsList("TagArtworkNamingRules.NamingRule"), True)
            ' An empty rule set is replaced by a single node with the "Cover.*" pattern.
            If ArtworkSettings.NamingRules.Nodes.Length = 0 Then
                ArtworkSettings.NamingRules.Nodes = New TagValue() {
                    New TagValue(CType(0, TagCode), "Cover.*")
                }
            End If
            ' SetScanFilter runs even when the stored list is empty. When defaults are then
            ' substituted, it runs a second time, so the pattern rebuild happens twice.
            ArtworkSettings.SetScanFilter(settings.GetStringList("TagArtworkScanFilter.string").ToArray)
            If ArtworkSettings.GetScanFilter().Length = 0 Then
                ' auto-add artwork search defaults
                Dim filters As New List(Of String) From {ArtworkSettings.NamingRules.ToPrefixPattern()}
                TextUtilities.AddIfMissing(filters, "Cover.*")
                TextUtilities.AddIfMissing(filters, "Artwork.*")
                TextUtilities.AddIfMissing(filters, "Front.*")
                TextUtilities.AddIfMissing(filters, "Back.*")
                filters.Add("<" & TagCache.GetTagName(TagCode.FileName) & ">.*")
                If settings.GetBool("TagArtworkAutoScanFolderJpg") Then
                    TextUtilities.AddIfMissing(filters, "Folder.jpg")
                End If
                ' This entry is added last so that AddFolderJpgFilter finds it at the final
                ' position and inserts before it.
                filters.Add(Localiser.GetText("Art.msg.embinfile", "Embedded"))
                ArtworkSettings.SetScanFilter(filters.ToArray)
            End If

            ArtworkSettings.PreferFolder = settings.GetBool("TagArtworkPreferFolder")
            ' The value is stored inverted: the key records whether auto-download is on, while the
            ' field records whether it is off. SaveArtwork negates it back.
            ArtworkSettings.AutoDownloadDisabled = Not settings.GetBool("TagArtworkAutoDownload")
            ArtworkSettings.AutoSaveDownloaded = settings.GetBool("TagArtworkAutoSaveDownloaded")
            ArtworkSettings.MovieDownloadDisabled = settings.GetBool("DisableMovieArtworkDownload")
            ArtworkSettings.RotateArtistPictures = settings.GetBool("CompactRotateArtistPictures")
            ArtworkSettings.ArtistGoogleSearch = settings.GetBool("TagArtistArtworkGoogle")

        End Sub

        Public Shared Sub SaveArtwork(ByVal storage As XmlSettingsWriter)

            storage.WriteElement("AutoTagArtworkProviders", ArtworkSettings.Providers)
            storage.WriteElement("AutoTagArtworkMinPictureSize", ArtworkSettings.MinPictureSize)
            storage.WriteElement("AutoTagArtworkMaxPictureSize", ArtworkSettings.MaxPictureSize)
            ' This is written as True on every save, and LoadArtwork does not read this key.
            storage.WriteElement("ArtworkLocationUpgraded", True)
            ' These write the private fields, not the getters. A default path computed by
            ' GetArtistPictures or GetSoundtrackPictures is therefore saved only if that getter
            ' has already run.
            storage.WriteOptionalValue("ArtistPictureLocation", tagArtistPictureFolder_)
            storage.WriteOptionalValue("SoundtrackPictureLocation", tagSoundtrackPictureFolder_)
            storage.WriteElement("TagPictureLocations", CByte(ArtworkSettings.PictureLocations))
            ' The folders are joined with "|" to mirror the Split in LoadArtwork. No element is
            ' written when CustomFolders is Nothing.
            If ArtworkSettings.CustomFolders IsNot Nothing Then
                Dim sb As New System.Text.StringBuilder(256)
                For i As Integer = 0 To ArtworkSettings.CustomFolders.Length - 1
                    If i > 0 Then
                        sb.Append("|"c)
                    End If
                    sb.Append(ArtworkSettings.CustomFolders(i).ToString)
                Next
                storage.WriteElement("TagArtworkCustomFolders", sb.ToString)
            End If
            storage.WriteElement("TagArtworkScanFolders", ArtworkSettings.ScanFolders)
            storage.WriteElement("TagArtworkNamingRules", ArtworkSettings.NamingRules.Nodes)
            storage.WriteElement("TagArtworkScanFilter", ArtworkSettings.GetScanFilter())
            storage.WriteElement("TagArtworkPreferFolder", ArtworkSettings.PreferFolder)
            storage.WriteElement("TagArtworkAutoDownload", Not ArtworkSettings.AutoDownloadDisabled)
            storage.WriteElement("TagArtworkAutoSaveDownloaded", ArtworkSettings.AutoSaveDownloaded)
            storage.WriteElement("DisableMovieArtworkDownload", ArtworkSettings.MovieDownloadDisabled)
            storage.WriteElement("CompactRotateArtistPictures", ArtworkSettings.RotateArtistPictures)
            storage.WriteElement("TagArtistArtworkGoogle", ArtworkSettings.ArtistGoogleSearch)

        End Sub

        ''' <summary>
        ''' Replaces an empty folder with a default "Artist Pictures" folder under AppState.DataPath
        ''' and caches it in the field. Later calls and SaveArtwork then see that default.
        ''' </summary>
        Public Shared Function GetArtistPictures() As FolderPath
            If tagArtistPictureFolder_.IsEmpty() Then
                tagArtistPictureFolder_ = FolderPath.GetDefault(AppState.DataPath, "Artist Pictures")
            End If
            Return tagArtistPictureFolder_
        End Function

        Public Shared Sub SetArtistPictures(ByVal value As FolderPath)
            tagArtistPictureFolder_ = value
        End Sub

        ''' <summary>
        ''' Uses the same lazy default as GetArtistPictures, with a "Soundtrack Pictures" folder.
        ''' </summary>
        Public Shared Function GetSoundtrackPictures() As FolderPath
            If tagSoundtrackPictureFolder_.IsEmpty() Then
                tagSoundtrackPictureFolder_ = FolderPath.GetDefault(AppState.DataPath, "Soundtrack Pictures")
            End If
            Return tagSoundtrackPictureFolder_
        End Function

        Public Shared Sub SetSoundtrackPictures(ByVal value As FolderPath)
            tagSoundtrackPictureFolder_ = value
        End Sub

        ''' <summary>
        ''' Returns the stored array itself. A caller that changes its elements changes the filter
        ''' without the pattern rebuild that SetScanFilter performs.
        ''' </summary>
        Public Shared Function GetScanFilter() As String()
            Return tagArtworkScanFilter_
        End Function

        ''' <summary>
        ''' Corrects the misspelling "Embeded" to "Embedded" inside the caller's own array, then
        ''' removes case-insensitive duplicates. After storing the result it rebuilds
        ''' ArtworkService2's file patterns, so every change to the filter should go through here.
        ''' </summary>
        Public Shared Sub SetScanFilter(ByVal value As String())
            For i As Integer = value.Length - 1 To 0 Step -1
                If String.Compare(value(i), "Embeded", StringComparison.OrdinalIgnoreCase) = 0 Then
                    value(i) = "Embedded"
                End If
            Next
            ' Entries that differ only in case collapse in the set. For example, {"Cover.*",
            ' "cover.*", "Folder.jpg"} gives a set of two, so value is re-created at that size and
            ' filled from the set. With no duplicates, the caller's array is stored as is.
            Dim [set] As New HashSet(Of String)(value, StringComparer.OrdinalIgnoreCase)
            If [set].Count < value.Length Then
                ReDim value([set].Count - 1)
                [set].CopyTo(value)
            End If
            tagArtworkScanFilter_ = value
            ArtworkService2.BuildFilePatterns()
        End Sub

        ''' <summary>
        ''' Turns {"Cover.*", "Embedded"} into {"Cover.*", "Folder.jpg", "Embedded"}. If the list is
        ''' empty or its last entry is not the localised "Embedded" text (compared ignoring case),
        ''' Folder.jpg is appended at the end instead.
        ''' </summary>
        Public Shared Sub AddFolderJpgFilter()
            Dim list As New List(Of String)(GetScanFilter())
            If list.Count = 0 OrElse String.Compare(list(list.Count - 1), Localiser.GetText("Art.msg.embinfile", "Embedded"), StringComparison.OrdinalIgnoreCase) <> 0 Then
                list.Add("Folder.jpg")
            Else
                list.Insert(list.Count - 1, "Folder.jpg")
            End If
            SetScanFilter(list.ToArray)
        End Sub
    End Class
#End Region

#Region "Lyrics"
    ''' <summary>
    ''' Holds the lyrics provider order, the download and save switches, and where lyrics are
    ''' stored.
    ''' </summary>
    Public NotInheritable Class LyricsSettings

        Public Shared LyricsProviders As List(Of ArtworkSourceKind)
        Public Shared AutoDownload As Boolean
        Public Shared AutoSaveDownloaded As Boolean
        Public Shared Location As TagStorage

        Public Shared Sub LoadLyrics(ByVal settings As SettingsReader)

            LyricsSettings.LyricsProviders = New List(Of ArtworkSourceKind)
            ' Codes 17 and 42 and the GraceNote provider are dropped, and the rest are cast
            ' without a range check. If nothing remains, the list falls back to three default
            ' providers.
            For Each type As Integer In settings.GetIntList("AutoTagLyricProviders.int")
                Select Case type
                    Case 17
                    Case 42
                    Case Else
                        If type <> ArtworkSourceKind.GraceNote Then
                            LyricsSettings.LyricsProviders.Add(CType(type, ArtworkSourceKind))
                        End If
                End Select
            Next
            If LyricsSettings.LyricsProviders.Count = 0 Then
                LyricsSettings.LyricsProviders.Add(ArtworkSourceKind.LyricsLibPlain)
                LyricsSettings.LyricsProviders.Add(ArtworkSourceKind.LyricsOvh)
                LyricsSettings.LyricsProviders.Add(ArtworkSourceKind.ChartLyrics)
            End If
            LyricsSettings.AutoDownload = settings.GetBool("TagLyricsAutoDownload")
            LyricsSettings.AutoSaveDownloaded = settings.GetBool("TagLyricsAutoSaveDownloaded")
            ' The value is read as a byte and cast to TagStorage. SaveLyrics writes it back with
            ' CByte, so the value must fit in a byte.
            LyricsSettings.Location = CType(settings.GetByte("TagLyricsLocation"), TagStorage)

        End Sub

        Public Shared Sub SaveLyrics(ByVal storage As XmlSettingsWriter)

            storage.WriteElement("AutoTagLyricProviders", LyricsSettings.LyricsProviders)
            storage.WriteElement("TagLyricsAutoDownload", LyricsSettings.AutoDownload)
            storage.WriteElement("TagLyricsAutoSaveDownloaded", LyricsSettings.AutoSaveDownloaded)
            storage.WriteElement("TagLyricsLocation", CByte(LyricsSettings.Location))

        End Sub

    End Class
#End Region

#Region "Auto Tagging"
    ''' <summary>
    ''' Holds the auto-tagging switches, the multi-genre count and the filename template.
    ''' </summary>
    Public NotInheritable Class AutoTagSettings

        Public Shared IdentifyTrack As Boolean
        Public Shared RetrieveTags As Boolean
        Public Shared RetrieveArtwork As Boolean
        Public Shared RetrieveLyrics As Boolean
        Public Shared MultiGenreCount As Integer
        Public Shared FilenameTemplate As PathPattern
        Public Shared ArtistGenreOnly As Boolean

        Public Shared Sub LoadAutoTag(ByVal settings As SettingsReader)

            AutoTagSettings.IdentifyTrack = settings.GetBool("AutoTagIdentifyTrack")
            ' The template is built from the stored NamingRule options. An empty template is
            ' replaced by four nodes whose separators are "\", "\", " - " and none, in that order.
            AutoTagSettings.FilenameTemplate = New PathPattern(settings.GetOptionsList("AutoTagFromFilenameTemplate.NamingRule"), True)
            If AutoTagSettings.FilenameTemplate.Nodes.Length = 0 Then
                AutoTagSettings.FilenameTemplate.Nodes = New TagValue() {
                    New TagValue(CType(31, TagCode), "\"),
                    New TagValue(CType(30, TagCode), "\"),
                    New TagValue(CType(86, TagCode), " - "),
                    New TagValue(CType(65, TagCode))
                }
            End If
            AutoTagSettings.RetrieveTags = settings.GetBool("AutoTagRetrieveTags")
            AutoTagSettings.RetrieveArtwork = settings.GetBool("AutoTagRetrieveArtwork")
            AutoTagSettings.RetrieveLyrics = settings.GetBool("AutoTagRetrieveLyrics")
            AutoTagSettings.ArtistGenreOnly = settings.GetBool("AutoTagArtistGenreOnly")
            AutoTagSettings.MultiGenreCount = settings.GetInt("AutoTagMultiGenreCount")

        End Sub

        Public Shared Sub SaveAutoTag(ByVal storage As XmlSettingsWriter)

            storage.WriteElement("AutoTagIdentifyTrack", AutoTagSettings.IdentifyTrack)
            storage.WriteElement("AutoTagFromFilenameTemplate", AutoTagSettings.FilenameTemplate.Nodes)
            storage.WriteElement("AutoTagRetrieveTags", AutoTagSettings.RetrieveTags)
            storage.WriteElement("AutoTagRetrieveArtwork", AutoTagSettings.RetrieveArtwork)
            storage.WriteElement("AutoTagRetrieveLyrics", AutoTagSettings.RetrieveLyrics)
            storage.WriteElement("AutoTagArtistGenreOnly", AutoTagSettings.ArtistGenreOnly)
            storage.WriteElement("AutoTagMultiGenreCount", AutoTagSettings.MultiGenreCount)

        End Sub

    End Class
#End Region

#Region "Tag Writing"
    Public NotInheritable Class TagWriteSettings

        ''' <summary>
        ''' Holds the tag format, text encoding, number formatting, rating, metadata-provider and
        ''' ReplayGain preferences used when writing tags.
        ''' </summary>
        Public Shared Id3Version As TagFormats
        Public Shared Id3v1Enabled As Boolean
        Public Shared AsciiOnly As Boolean
        Public Shared UseCodePageForWave As Boolean
        Public Shared DiscNoFormat As String
        Public Shared DiscAndTrackSeparator As String
        Public Shared TrackNoFormat As String
        Public Shared ReplaceBitRateWithQuality As Boolean
        Public Shared StoreRatings As Boolean
        Public Shared DisableHalfRatings As Boolean
        Public Shared AutoCalcAlbumRatings As Boolean
        Public Shared AutoCalcAlbumExZeroRating As Boolean
        Public Shared MetadataProviders As List(Of ArtworkSourceKind)
        Public Shared SaveReplayGainTags As Boolean
        Public Shared ReplayGainAdjustment As Single
        Public Shared CustomTagNames As List(Of String)
        Public Shared FieldOverrides As ColumnDefinition()

        ''' <summary>
        ''' Each array has a fixed 20 slots, indexed alongside CustomTags.FieldIds in SaveTagWrite.
        ''' ReadOnly keeps the same arrays in place, but their elements can still be changed.
        ''' </summary>
        Public Shared ReadOnly CustomNames As String() = New String(19) {}
        Public Shared ReadOnly CustomOrders As Integer() = New Integer(19) {}

        Public Shared Sub LoadTagWrite(ByVal settings As SettingsReader)

            TagWriteSettings.Id3v1Enabled = settings.GetBool("TagSaveMp3TagsId3v1")
            TagWriteSettings.AsciiOnly = settings.GetBool("TagSaveMp3TagsAsciiOnly")

            ' Maps the stored minor version: 4 selects Id3V24, 100 selects Ape2, and any other
            ' number falls back to Id3v23.
            Select Case settings.GetInt("TagSaveMp3TagsId3v2MinorVersion")
                Case 4
                    TagWriteSettings.Id3Version = TagFormats.Id3V24
                Case 100
                    TagWriteSettings.Id3Version = TagFormats.Ape2
                Case Else
                    TagWriteSettings.Id3Version = TagFormats.Id3v23
            End Select
            TagWriteSettings.UseCodePageForWave = settings.GetBool("TagUseCodePageForWaveTags")

            TagWriteSettings.StoreRatings = settings.GetBool("TagStoreRatings")
            TagWriteSettings.AutoCalcAlbumRatings = settings.GetBool("TagAutoCalcAlbumRatings")
            TagWriteSettings.AutoCalcAlbumExZeroRating = settings.GetBool("TagAutoCalcAlbumExZeroRating")
            TagWriteSettings.DisableHalfRatings = settings.GetBool("TagDisableHalfRatings")
            ' Whether the track-number key is present decides all three formats together. If it is
            ' absent, "0", "-" and "00" are used; if it is present, all three are read from the
            ' store.
            If Not settings.ContainsKey("TagFormatTrackNo") Then
                TagWriteSettings.DiscNoFormat = "0"
                TagWriteSettings.DiscAndTrackSeparator = "-"
                TagWriteSettings.TrackNoFormat = "00"
            Else
                TagWriteSettings.DiscNoFormat = settings.GetString("TagFormatDiscNo")
                TagWriteSettings.DiscAndTrackSeparator = settings.GetString("TagFormatDiscAndTrackNoSeparator")
                TagWriteSettings.TrackNoFormat = settings.GetString("TagFormatTrackNo")
            End If
            TagWriteSettings.ReplaceBitRateWithQuality = settings.GetBool("TagReplaceBitRateWithEncodingQuality")

            ' Codes 3 and 43 are dropped, and the others are cast without a range check. An empty
            ' result falls back to a single default provider.
            TagWriteSettings.MetadataProviders = New List(Of ArtworkSourceKind)
            For Each type As Integer In settings.GetIntList("AutoTagMetadataProviders.int")
                Select Case type
                    Case 3
                    Case 43
                    Case Else
                        TagWriteSettings.MetadataProviders.Add(CType(type, ArtworkSourceKind))
                End Select
            Next
            If TagWriteSettings.MetadataProviders.Count = 0 Then
                TagWriteSettings.MetadataProviders.Add(ArtworkSourceKind.MusicBrainz)
            End If
            ' The list comes from the store as is, with no default, and SaveTagWrite writes it
            ' back under TagCustomTagNames.
            TagWriteSettings.CustomTagNames = settings.GetStringList("TagCustomTagNames.string")
            TagWriteSettings.SaveReplayGainTags = settings.GetBool("AutoTagSaveReplayGainTags")
            TagWriteSettings.ReplayGainAdjustment = settings.GetFloat("AutoTagReplayGainAdj")

        End Sub

        Public Shared Sub SaveTagWrite(ByVal storage As XmlSettingsWriter)

            storage.WriteElement("TagSaveMp3TagsId3v1", TagWriteSettings.Id3v1Enabled)
            storage.WriteElement("TagSaveMp3TagsAsciiOnly", TagWriteSettings.AsciiOnly)
            storage.WriteElement("TagSaveMp3TagsId3v2MinorVersion", CByte(TagWriteSettings.Id3Version))
            storage.WriteElement("TagUseCodePageForWaveTags", TagWriteSettings.UseCodePageForWave)
            storage.WriteElement("TagStoreRatings", TagWriteSettings.StoreRatings)
            storage.WriteElement("TagAutoCalcAlbumRatings", TagWriteSettings.AutoCalcAlbumRatings)
            storage.WriteElement("TagAutoCalcAlbumExZeroRating", TagWriteSettings.AutoCalcAlbumExZeroRating)
            storage.WriteElement("TagDisableHalfRatings", TagWriteSettings.DisableHalfRatings)
            storage.WriteElement("TagFormatDiscNo", TagWriteSettings.DiscNoFormat)
            storage.WriteElement("TagFormatDiscAndTrackNoSeparator", TagWriteSettings.DiscAndTrackSeparator)
            storage.WriteElement("TagFormatTrackNo", TagWriteSettings.TrackNoFormat)
            storage.WriteElement("TagReplaceBitRateWithEncodingQuality", TagWriteSettings.ReplaceBitRateWithQuality)
            storage.WriteElement("AutoTagMetadataProviders", TagWriteSettings.MetadataProviders)

            ' Each override is written as code||label||alignment, plus ||kind when the code is a
            ' channel or virtual field id, and ends with @@. For example, code 12 with label "Mix"
            ' becomes "12||Mix||", then the alignment text, then "@@". Each code must fit in a
            ' byte for CByte.
            If TagWriteSettings.FieldOverrides.Length > 0 Then
                Dim sb As New System.Text.StringBuilder(2048)
                For Each lfo As ColumnDefinition In TagWriteSettings.FieldOverrides
                    sb.Append(CByte(lfo.Code).ToString)
                    sb.Append("||")
                    sb.Append(lfo.Label)
                    sb.Append("||")
                    sb.Append(lfo.Alignment.ToString)
                    If TagReader.MediaCatalog.CustomTags.IsChannelFieldId(lfo.Code) OrElse TagReader.MediaCatalog.TagRegistry.IsVirtualFieldId(lfo.Code) Then
                        sb.Append("||")
                        sb.Append(lfo.ValueKind.ToString)
                    End If
                    sb.Append("@@")
                Next
                storage.WriteElement("LayoutFieldOverrides", sb.ToString)
            End If

            ' Writes 50 virtual-tag slots and, for the first 20 indices, the custom-tag slots as
            ' well. Keys are 1-based, so i = 0 writes TagCustom1Id and TagVirtual1Id, and i = 49
            ' writes only TagVirtual50Id and TagVirtual50Template.
            For i As Integer = 0 To 49
                If i < 20 Then
                    storage.WriteElement("TagCustom" & (i + 1) & "Id", TagReader.MediaCatalog.CustomTags.FieldIds(i))
                    storage.WriteElement("TagCustom" & (i + 1) & "Name", TagWriteSettings.CustomNames(i))
                    storage.WriteElement("TagCustom" & (i + 1) & "Order", TagWriteSettings.CustomOrders(i))
                End If
                storage.WriteElement("TagVirtual" & (i + 1) & "Id", GetVirtualTagId(i))
                storage.WriteElement("TagVirtual" & (i + 1) & "Template", TagReader.MediaCatalog.TagRegistry.GetTemplate(i).Nodes)
            Next

            storage.WriteElement("TagCustomTagNames", TagWriteSettings.CustomTagNames)
            storage.WriteElement("AutoTagSaveReplayGainTags", TagWriteSettings.SaveReplayGainTags)
            storage.WriteElement("AutoTagReplayGainAdj", TagWriteSettings.ReplayGainAdjustment)

        End Sub

        ''' <summary>
        ''' Passes straight through to TagRegistry by index. SaveTagWrite calls it for each of the
        ''' 50 virtual slots.
        ''' </summary>
        Public Shared Function GetVirtualTagId(ByVal idx As Integer) As String
            Return TagReader.MediaCatalog.TagRegistry.GetFieldName(idx)
        End Function

        ''' <summary>
        ''' Passes straight through to TagRegistry by index, so the name becomes visible to
        ''' GetVirtualTagId and to the next SaveTagWrite.
        ''' </summary>
        Public Shared Sub SetVirtualTagId(ByVal idx As Integer, ByVal name As String)
            TagReader.MediaCatalog.TagRegistry.SetFieldName(idx, name)
        End Sub

    End Class
#End Region

End Class
