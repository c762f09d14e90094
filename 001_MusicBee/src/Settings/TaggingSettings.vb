' Loads and saves every tagging option as shared fields, grouped by area: file metadata, artwork,
' lyrics and automatic tagging. TaggingSettings.Load and Save hand the same ApplicationSettings or
' XmlStreamWriter to each nested class in a fixed order. Load also pushes values into the media
' layer as it reads them, such as field overrides, custom and virtual tag mappings, and the
' artwork scan filter. Loaded values are corrected as they arrive: empty provider lists get
' defaults, some providers are dropped, and renamed or duplicate entries are merged.
Namespace Settings

Friend Class TaggingSettings

    Public Shared PreserveTimestamp As Boolean

    ''' <summary>
    ''' MetaData loads before Artwork, so the field overrides are already passed to
    ''' Media.Fields.SetFieldOverrides when Artwork builds its default scan filter from a field
    ''' display title.
    ''' </summary>
    Public Shared Sub Load(appSettings As ApplicationSettings)

        PreserveTimestamp = appSettings.GetBoolean("TagPreserveTimestamp")

        MetaData.Load(appSettings)
        Artwork.Load(appSettings)
        Lyrics.Load(appSettings)
        AutoTag.Load(appSettings)

    End Sub

    ''' <summary>
    ''' Writes the groups in the same order that Load reads them.
    ''' </summary>
    Public Shared Sub Save(writer As XmlStreamWriter)

        writer.WriteValue("TagPreserveTimestamp", PreserveTimestamp)

        MetaData.Save(writer)
        Artwork.Save(writer)
        Lyrics.Save(writer)
        AutoTag.Save(writer)

    End Sub

    Public Class MetaData

        Public Shared DisableFileUpdate As Boolean

        Public Shared TagProviders As List(Of Media.WebHost)
        ''' <summary>
        ''' Starts with MusicDns only, and neither Load nor Save of this class reads or writes it.
        ''' </summary>
        Public Shared TrackIdentityHost As New List(Of Media.WebHost) From {Media.WebHost.MusicDns}

        Public Shared GenreProviders As List(Of Media.WebHost)

        Public Shared SaveMp3AsFormat As Media.TagFormat
        Public Shared SaveMp3AsId3v1 As Boolean
        Public Shared SaveMp3AsAsciiOnly As Boolean

        Public Shared UseCodePageForWaveTags As Boolean

        Public Shared FormatDiscNo As String
        Public Shared FormatDiscAndTrackNoSeparator As String
        Public Shared FormatTrackNo As String

        Public Shared ReplaceBitRateWithEncodingQuality As Boolean
        Public Shared StoreRatings As Boolean
        Public Shared DisableHalfRatings As Boolean
        Public Shared AutoCalcAlbumRatings As Boolean
        Public Shared AutoCalcAlbumExZeroRating As Boolean

        Public Shared CustomTagInspectorNames As List(Of String)
        ''' <summary>
        ''' Upper bound 15 gives 16 slots, indices 0 to 15, which match the i &lt; 16 custom tag
        ''' branch in Load and Save.
        ''' </summary>
        Public Shared CustomTagName(15) As String

        Public Shared AutoSaveReplayGainTags As Boolean

        ''' <summary>
        ''' Parsed from the "LayoutFieldOverrides" string in Load and written back in the same
        ''' format by Save.
        ''' </summary>
        Public Shared FieldOverrides() As Media.Field

        Public Shared Sub Load(appSettings As ApplicationSettings)

            DisableFileUpdate = appSettings.GetBoolean("TagDisableSave")

            SaveMp3AsId3v1 = appSettings.GetBoolean("TagSaveMp3TagsId3v1")
            SaveMp3AsAsciiOnly = appSettings.GetBoolean("TagSaveMp3TagsAsciiOnly")
            ' A stored 4 gives Id3V24 and a stored 100 gives Ape2. Any other value, including a
            ' missing one, falls back to Id3v23.
            Select Case appSettings.GetInteger("TagSaveMp3TagsId3v2MinorVersion")
                Case 4
                    SaveMp3AsFormat = Media.TagFormat.Id3V24
                Case 100
                    SaveMp3AsFormat = Media.TagFormat.Ape2
                Case Else
                    SaveMp3AsFormat = Media.TagFormat.Id3v23
            End Select

            UseCodePageForWaveTags = appSettings.GetBoolean("TagUseCodePageForWaveTags")

            StoreRatings = appSettings.GetBoolean("TagStoreRatings")
            AutoCalcAlbumRatings = appSettings.GetBoolean("TagAutoCalcAlbumRatings")
            AutoCalcAlbumExZeroRating = appSettings.GetBoolean("TagAutoCalcAlbumExZeroRating")
            DisableHalfRatings = appSettings.GetBoolean("TagDisableHalfRatings")

            FormatDiscNo = appSettings.GetString("TagFormatDiscNo")
            FormatDiscAndTrackNoSeparator = appSettings.GetString("TagFormatDiscAndTrackNoSeparator")
            FormatTrackNo = appSettings.GetString("TagFormatTrackNo")
            ' With no stored track number format the defaults apply, as in TagSettings.vb.
            If FormatTrackNo Is Nothing Then
                FormatDiscNo = "0"
                FormatDiscAndTrackNoSeparator = "-"
                FormatTrackNo = "00"
            End If

            ReplaceBitRateWithEncodingQuality = appSettings.GetBoolean("TagReplaceBitRateWithEncodingQuality")

            ' Stored integers are cast to WebHost as they are read. BeatPort and Discogs are then
            ' removed, and if nothing is left MusicBrainz and FreeDb become the defaults.
            TagProviders = New List(Of Media.WebHost)
            For Each i As Int32 In appSettings.GetIntegerList("AutoTagMetadataProviders.int")
                TagProviders.Add(CType(i, Media.WebHost))
            Next i
            TagProviders.Remove(Media.WebHost.BeatPort)
            TagProviders.Remove(Media.WebHost.Discogs)
            If TagProviders.Count = 0 Then
                TagProviders.Add(Media.WebHost.MusicBrainz)
                TagProviders.Add(Media.WebHost.FreeDb)
            End If

            ' An empty stored list becomes LastFm. A list that held only Discogs ends up empty
            ' after the removal and gets no default.
            GenreProviders = New List(Of Media.WebHost)
            For Each i As Int32 In appSettings.GetIntegerList("AutoTagGenreProviders.int")
                GenreProviders.Add(CType(i, Media.WebHost))
            Next i
            If GenreProviders.Count = 0 Then
                GenreProviders.Add(Media.WebHost.LastFm)
            ElseIf GenreProviders.Contains(Media.WebHost.Discogs) Then
                GenreProviders.Remove(Media.WebHost.Discogs)
            End If

            ' Records are separated by "@@", and each record is "code||title||alignment" with an
            ' optional "||type". For example, "12||Plays||Right||Number@@" gives code 12, title
            ' "Plays", right alignment and Number type.
            Dim fieldOverrideList As New List(Of Media.Field)
            Dim fieldOverridesString As String = appSettings.GetString("LayoutFieldOverrides")
            If Not String.IsNullOrEmpty(fieldOverridesString) Then
                For Each fieldOverrideString As String In fieldOverridesString.Split(New String() {"@@"}, StringSplitOptions.None)
                    Dim fieldOverrideParts() As String = fieldOverrideString.Split(New String() {"||"}, StringSplitOptions.None)
                    ' Save ends every record with "@@", so the last piece of the split is empty
                    ' and is skipped here because its length is 1.
                    If (fieldOverrideParts.Length = 3 OrElse fieldOverrideParts.Length = 4) Then
                        Dim code As Byte
                        ' A code that is not a byte, such as "300" or text, drops the whole
                        ' record.
                        If Byte.TryParse(fieldOverrideParts(0), code) Then
                            Dim field As New Media.Field
                            field.Code = CType(code, Media.TagCode)
                            field.DisplayTitle = fieldOverrideParts(1)
                            Select Case fieldOverrideParts(2)
                                Case "Center"
                                    field.Alignment = HorizontalAlignment.Center
                                Case "Right"
                                    field.Alignment = HorizontalAlignment.Right
                                Case Else
                                    field.Alignment = HorizontalAlignment.Left
                            End Select
                            ' A three-part record leaves Type at whatever a new Media.Field holds.
                            If fieldOverrideParts.Length = 4 Then
                                Select Case fieldOverrideParts(3)
                                    Case "Date"
                                        field.Type = DataType.Date
                                    Case "Number"
                                        field.Type = DataType.Number
                                    Case "Rating"
                                        field.Type = DataType.Rating
                                    Case Else
                                        field.Type = DataType.String
                                End Select
                            End If
                            fieldOverrideList.Add(field)
                        End If
                    End If
                Next
            End If
            ' The array is assigned before Media.Fields.SetFieldOverrides is called. With no
            ' stored string it is an empty array.
            FieldOverrides = fieldOverrideList.ToArray
            Media.Fields.SetFieldOverrides()

            ' Handles 25 virtual tag slots, indices 0 to 24, and only the first 16 of them also
            ' have custom tag ids and names.
            For i As Integer = 0 To 24
                If i < 16 Then
                    Media.File.Tagging.CustomTags.AssignedTagId(i) = appSettings.GetString("TagCustom" & (i + 1) & "Id")
                    ' A name never saved (a first start) keeps the field's own title.
                    CustomTagName(i) = If(appSettings.GetString("TagCustom" & (i + 1) & "Name"), Media.Fields.GetDisplayTitle(Media.File.Tagging.CustomTags.GetTagCode(i)))
                End If
                ' With no stored id, the virtual tag's own display title is used. The VirtualTagId
                ' setter already writes into TagMappingId.
                VirtualTagId(i) = If(appSettings.GetString("TagVirtual" & (i + 1) & "Id"), Media.Fields.GetDisplayTitle(Media.File.Tagging.VirtualTags.GetTagCode(i)))
                Media.File.Tagging.VirtualTags.TagMappingId(i) = VirtualTagId(i)
                Media.File.Tagging.VirtualTags.TagMappingTemplate(i) = New Media.NamingConvention(appSettings.GetNamingRules("TagVirtual" & (i + 1) & "Template.NamingRule"))
            Next i
            ' Runs as a separate pass, only after all 25 templates have been built in the loop
            ' above.
            For i As Integer = 0 To 24
                Media.NamingConvention.ValidateAndClean(Media.File.Tagging.VirtualTags.TagMappingTemplate(i).Rules, Media.File.Tagging.VirtualTags.GetTagCode(i))
            Next i

            CustomTagInspectorNames = appSettings.GetStringList("TagCustomTagNames.string")

            AutoSaveReplayGainTags = appSettings.GetBoolean("AutoTagSaveReplayGainTags")

        End Sub

        ''' <summary>
        ''' Uses the same keys as Load so the values survive a save and reload.
        ''' </summary>
        Public Shared Sub Save(writer As XmlStreamWriter)
            writer.WriteValue("TagDisableSave", DisableFileUpdate)

            writer.WriteValue("TagSaveMp3TagsId3v1", SaveMp3AsId3v1)
            writer.WriteValue("TagSaveMp3TagsAsciiOnly", SaveMp3AsAsciiOnly)
            writer.WriteValue("TagSaveMp3TagsId3v2MinorVersion", CByte(SaveMp3AsFormat))

            writer.WriteValue("TagUseCodePageForWaveTags", UseCodePageForWaveTags)

            writer.WriteValue("TagStoreRatings", StoreRatings)
            writer.WriteValue("TagAutoCalcAlbumRatings", AutoCalcAlbumRatings)
            writer.WriteValue("TagAutoCalcAlbumExZeroRating", AutoCalcAlbumExZeroRating)
            writer.WriteValue("TagDisableHalfRatings", DisableHalfRatings)
            writer.WriteValue("TagFormatDiscNo", FormatDiscNo)
            writer.WriteValue("TagFormatDiscAndTrackNoSeparator", FormatDiscAndTrackNoSeparator)
            writer.WriteValue("TagFormatTrackNo", FormatTrackNo)
            writer.WriteValue("TagReplaceBitRateWithEncodingQuality", ReplaceBitRateWithEncodingQuality)

            writer.WriteValue("AutoTagMetadataProviders", TagProviders)
            writer.WriteValue("AutoTagGenreProviders", GenreProviders)

            ' The key is written only when overrides exist. With none it is left out, and Load
            ' then builds an empty array.
            If FieldOverrides.Length > 0 Then
                Dim s As New Text.StringBuilder(2048)
                For Each field In FieldOverrides
                    s.Append(CByte(field.Code).ToString)
                    s.Append("||")
                    s.Append(field.DisplayTitle)
                    s.Append("||")
                    s.Append(field.Alignment.ToString)
                    ' The fourth part, the data type, is written only for custom and virtual tags.
                    ' Other fields get three-part records, which Load also accepts.
                    If Media.File.Tagging.CustomTags.IsCustomTag(field.Code) OrElse Media.File.Tagging.VirtualTags.IsVirtualTag(field.Code) Then
                        s.Append("||")
                        s.Append(field.Type.ToString)
                    End If
                    s.Append("@@")
                Next field
                writer.WriteValue("LayoutFieldOverrides", s.ToString)
            End If

            ' Mirrors Load: 25 virtual slots, and custom id and name only for indices 0 to 15.
            For i As Integer = 0 To 24
                If i < 16 Then
                    writer.WriteValue("TagCustom" & (i + 1) & "Id", Media.File.Tagging.CustomTags.AssignedTagId(i))
                    writer.WriteValue("TagCustom" & (i + 1) & "Name", CustomTagName(i))
                End If
                writer.WriteValue("TagVirtual" & (i + 1) & "Id", VirtualTagId(i))
                writer.WriteValue("TagVirtual" & (i + 1) & "Template", Media.File.Tagging.VirtualTags.TagMappingTemplate(i).Rules)
            Next i

            writer.WriteValue("TagCustomTagNames", CustomTagInspectorNames)

            writer.WriteValue("AutoTagSaveReplayGainTags", AutoSaveReplayGainTags)
        End Sub

        ''' <summary>
        ''' Keeps no value of its own. It reads and writes
        ''' Media.File.Tagging.VirtualTags.TagMappingId directly, so both always agree.
        ''' </summary>
        Public Shared Property VirtualTagId(ByVal index As Integer) As String
            Get
                Return Media.File.Tagging.VirtualTags.TagMappingId(index)
            End Get
            Set(ByVal value As String)
                Media.File.Tagging.VirtualTags.TagMappingId(index) = value
            End Set
        End Property

    End Class


    ''' <summary>
    ''' Artwork options: download providers, picture size limits, where album pictures go, file
    ''' naming rules, and the ordered list of file patterns searched for local artwork.
    ''' </summary>
    Public Class Artwork

        Public Shared ScanFolders As Boolean
        Public Shared AlbumPictureLocations As Media.PictureLocations
        Public Shared NamingRules As Media.FileNamingConvention

        Public Shared AutoDownloadCovers As Boolean
        Public Shared AutoSaveDownloadedCovers As Boolean
        Public Shared Providers As List(Of Media.WebHost)

        Public Shared MinPictureSize, MaxPictureSize As Integer

        Public Shared DisableMovieArtworkDownload As Boolean

        ''' <summary>
        ''' Every assignment goes through the setter, which also tells Media.AlbumArtworkManager
        ''' that the filter changed.
        ''' </summary>
        Public Shared Property ScanFilter As String()
            Get
                Return artworkScanFilterValues
            End Get
            Set(ByVal value As String())
                ' Replaces any "Embeded" entry with "Embedded", ignoring case, and writes the
                ' change into the caller's array itself.
                For i As Int32 = value.Length - 1 To 0 Step -1
                    If String.Compare(value(i), "Embeded", StringComparison.OrdinalIgnoreCase) = 0 Then
                        value(i) = "Embedded"
                    End If
                Next
                ' Duplicates are compared ignoring case. For example, {"Cover.*", "cover.*"} has a
                ' set count of 1, which is less than the length of 2, so the array is rebuilt from
                ' the set with one entry.
                Dim hashSet As New HashSet(Of String)(value, StringComparer.OrdinalIgnoreCase)
                If hashSet.Count < value.Length Then
                    ReDim value(hashSet.Count - 1)
                    hashSet.CopyTo(value)
                End If
                ' The new value is stored before SetScanFilter is called.
                artworkScanFilterValues = value
                Media.AlbumArtworkManager.SetScanFilter()
            End Set
        End Property
        Private Shared artworkScanFilterValues As String()
        ''' <summary>
        ''' Adds "Folder.jpg" while keeping a final embedded-artwork entry last. {"Cover.*",
        ''' "Embedded"} becomes {"Cover.*", "Folder.jpg", "Embedded"}, and {"Cover.*"} becomes
        ''' {"Cover.*", "Folder.jpg"}.
        ''' </summary>
        Public Shared Sub ScanFilterAddFolderJpg()
            Dim list As New List(Of String)(ScanFilter)
            ' The last entry is compared, ignoring case, against the translated
            ' "Art.msg.embinfile" text, the same text Load puts at the end of the default filter.
            If list.Count = 0 OrElse String.Compare(list(list.Count - 1), Localisation.GetTranslation("Art.msg.embinfile", "Embedded"), StringComparison.OrdinalIgnoreCase) <> 0 Then
                list.Add("Folder.jpg")
            Else
                list.Insert(list.Count - 1, "Folder.jpg")
            End If
            ScanFilter = list.ToArray
        End Sub

        Public Shared Sub Load(appSettings As ApplicationSettings)

            ' Provider ids 3, 8 and 37 are dropped while reading, and all other ids are cast to
            ' WebHost.
            Providers = New List(Of Media.WebHost)
            For Each providerId As Int32 In appSettings.GetIntegerList("AutoTagArtworkProviders.int")
                Select Case providerId
                    Case 3, 8, 37
                    Case Else
                        Providers.Add(CType(providerId, Media.WebHost))
                End Select
            Next
            ' An empty list gets four defaults. Otherwise ItunesArtwork is added only when the
            ' "NavigatorSearchUrl" key is not in the settings and the list does not already
            ' contain it.
            If Providers.Count = 0 Then
                Providers.Add(Media.WebHost.FanArt)
                Providers.Add(Media.WebHost.ItunesArtwork)
                Providers.Add(Media.WebHost.LastFm)
                Providers.Add(Media.WebHost.GoogleArtwork)
            ElseIf Not appSettings.ValueExists("NavigatorSearchUrl") AndAlso Not Providers.Contains(Media.WebHost.ItunesArtwork) Then
                Providers.Add(Media.WebHost.ItunesArtwork)
            End If

            MinPictureSize = appSettings.GetInteger("AutoTagArtworkMinPictureSize")
            MaxPictureSize = appSettings.GetInteger("AutoTagArtworkMaxPictureSize")

            ' The raw stored values go into the backing fields. Defaults are filled in later, on
            ' first read of the public properties.
            artistPicturesLocationValue = appSettings.GetFolderLocation("ArtistPictureLocation")
            soundtrackPicturesLocationValue = appSettings.GetFolderLocation("SoundtrackPictureLocation")

            ' Clears the bit with value 4 from the stored byte. For example, a stored 6 becomes 6
            ' And Not 4 = 2. If nothing is left, LinkToOrganisedCopy is used.
            AlbumPictureLocations = CType(CByte(appSettings.GetByte("TagPictureLocations") And Not CByte(4)), Media.PictureLocations)
            If AlbumPictureLocations = Media.PictureLocations.None Then AlbumPictureLocations = Media.PictureLocations.LinkToOrganisedCopy

            ScanFolders = appSettings.GetBoolean("TagArtworkScanFolders")

            NamingRules = New Media.FileNamingConvention
            ' With no stored rules, a single rule naming the file "Cover.jpg" is used.
            NamingRules.SetRules(appSettings.GetNamingRules("TagArtworkNamingRules.NamingRule"), True)
            If NamingRules.Rules.Length = 0 Then
                NamingRules.Rules = New Media.NamingRule() {New Media.NamingRule(Media.TagCode.None, "Cover.jpg")}
            End If

            ' An empty stored list builds a default filter instead: the naming rule pattern first,
            ' then the common cover names, a pattern named after the file, "Folder.jpg" when that
            ' option is on, and the embedded entry last.
            ScanFilter = appSettings.GetStringList("TagArtworkScanFilter.string").ToArray
            If ScanFilter.Length = 0 Then
                Dim filterList As New List(Of String)
                filterList.Add(NamingRules.ToString(True))
                StringHelper.AddToList(filterList, "Cover.*")
                StringHelper.AddToList(filterList, "Artwork.*")
                StringHelper.AddToList(filterList, "Front.*")
                filterList.Add("<" & Media.Fields.GetDisplayTitle(Media.TagCode.FileName) & ">.*")
                If appSettings.GetBoolean("TagArtworkAutoScanFolderJpg") Then
                    StringHelper.AddToList(filterList, "Folder.jpg")
                End If
                ' The embedded entry goes last, which is the position ScanFilterAddFolderJpg
                ' checks for.
                filterList.Add(Localisation.GetTranslation("Art.msg.embinfile", "Embedded"))
                ScanFilter = filterList.ToArray()
            End If

            ' The stored flag has the opposite meaning. Save writes Not AutoDownloadCovers, so a
            ' save and reload keeps the value.
            AutoDownloadCovers = Not appSettings.GetBoolean("TagArtworkAutoDownload")
            AutoSaveDownloadedCovers = appSettings.GetBoolean("TagArtworkAutoSaveDownloaded")

            DisableMovieArtworkDownload = appSettings.GetBoolean("DisableMovieArtworkDownload")

        End Sub

        Public Shared Sub Save(writer As XmlStreamWriter)

            writer.WriteValue("AutoTagArtworkProviders", Providers)

            writer.WriteValue("AutoTagArtworkMinPictureSize", MinPictureSize)
            writer.WriteValue("AutoTagArtworkMaxPictureSize", MaxPictureSize)

            ' Writes the backing fields, not the properties. If a location was never read, it is
            ' saved as it was loaded.
            writer.WriteFolderLocation("ArtistPictureLocation", artistPicturesLocationValue)
            writer.WriteFolderLocation("SoundtrackPictureLocation", soundtrackPicturesLocationValue)

            writer.WriteValue("TagPictureLocations", CByte(AlbumPictureLocations))

            writer.WriteValue("TagArtworkScanFolders", ScanFolders)
            writer.WriteValue("TagArtworkNamingRules", NamingRules.Rules)
            writer.WriteValue("TagArtworkScanFilter", ScanFilter)

            writer.WriteValue("TagArtworkAutoDownload", Not AutoDownloadCovers)
            writer.WriteValue("TagArtworkAutoSaveDownloaded", AutoSaveDownloadedCovers)

            writer.WriteValue("DisableMovieArtworkDownload", DisableMovieArtworkDownload)

        End Sub

        ''' <summary>
        ''' On first read of an empty location, it becomes "Artist Pictures" under the library root
        ''' folder. That value is stored back, so later reads and Save use it.
        ''' </summary>
        Public Shared Property ArtistPicturesLocation As FolderLocation
            Get
                If artistPicturesLocationValue.IsEmpty Then
                    artistPicturesLocationValue = FolderLocation.BuildPath(Media.Library.RootFolderPath, "Artist Pictures")
                End If
                Return artistPicturesLocationValue
            End Get
            Set(ByVal value As FolderLocation)
                artistPicturesLocationValue = value
            End Set
        End Property
        Private Shared artistPicturesLocationValue As FolderLocation

        ''' <summary>
        ''' Same lazy default as ArtistPicturesLocation, using a "Soundtrack Pictures" folder under
        ''' the library root.
        ''' </summary>
        Public Shared Property SoundtrackPicturesLocation As FolderLocation
            Get
                If soundtrackPicturesLocationValue.IsEmpty Then
                    soundtrackPicturesLocationValue = FolderLocation.BuildPath(Media.Library.RootFolderPath, "Soundtrack Pictures")
                End If
                Return soundtrackPicturesLocationValue
            End Get
            Set(ByVal value As FolderLocation)
                soundtrackPicturesLocationValue = value
            End Set
        End Property
        Private Shared soundtrackPicturesLocationValue As FolderLocation

    End Class


    ''' <summary>
    ''' Lyrics options. The field initializers give the values before Load runs: auto download on,
    ''' and lyrics embedded in the file.
    ''' </summary>
    Public Class Lyrics

        Public Shared AutoDownload As Boolean = True
        Public Shared AutoSaveDownloaded As Boolean
        Public Shared SaveToLocation As LyricsLocations = LyricsLocations.EmbedInFile

        ''' <summary>
        ''' The list object is created once and never replaced. Load adds to it rather than
        ''' assigning a new list.
        ''' </summary>
        Public Shared ReadOnly Providers As New List(Of Media.WebHost)
        Public Shared AllowSynchronisedLyrics As Boolean = False

        Public Shared Sub Load(appSettings As ApplicationSettings)

            ' LyrDb ids are dropped while reading. If nothing is left, LyricWiki, ChartLyrics and
            ' LoloLyrics become the defaults.
            For Each providerId As Int32 In appSettings.GetIntegerList("AutoTagLyricProviders.int")
                Dim providerIdEnum As Media.WebHost = CType(providerId, Media.WebHost)
                If providerIdEnum <> Media.WebHost.LyrDb Then
                    Providers.Add(providerIdEnum)
                End If
            Next
            If Providers.Count = 0 Then
                Providers.Add(Media.WebHost.LyricWiki)
                Providers.Add(Media.WebHost.ChartLyrics)
                Providers.Add(Media.WebHost.LoloLyrics)
            End If

            AutoDownload = appSettings.GetBoolean("TagLyricsAutoDownload")
            AutoSaveDownloaded = appSettings.GetBoolean("TagLyricsAutoSaveDownloaded")
            ' The stored byte is cast straight to LyricsLocations, and Save writes it back as a
            ' byte.
            SaveToLocation = CType(appSettings.GetByte("TagLyricsLocation"), LyricsLocations)

        End Sub

        Public Shared Sub Save(writer As XmlStreamWriter)
            writer.WriteValue("AutoTagLyricProviders", Providers)
            writer.WriteValue("TagLyricsAutoDownload", AutoDownload)
            writer.WriteValue("TagLyricsAutoSaveDownloaded", AutoSaveDownloaded)
            writer.WriteValue("TagLyricsLocation", CByte(SaveToLocation))
        End Sub

    End Class


    ''' <summary>
    ''' Automatic tagging options: track identification, the template for reading tags from a file
    ''' path, which kinds of data to retrieve online, genre limits, and keyword and tag filters.
    ''' </summary>
    Public Class AutoTag

        Public Shared IdentifyTrack As Boolean = True
        Public Shared TagsFromFilenameTemplate As Media.FileNamingConvention
        Public Shared RetrieveTags As Boolean = True
        Public Shared RetrieveArtwork As Boolean = True
        Public Shared GenreExclusions() As String
        Public Shared RetrieveLyrics As Boolean
        Public Shared MultiGenreCount As Integer = 3
        Public Shared ArtistGenresOnly As Boolean = False
        Public Shared KeywordExceptions As String
        Public Shared MoodFilter As String
        Public Shared OccasionFilter As String
        Public Shared GroupingFilter As String
        Public Shared Custom1Filter As String
        Public Shared Custom2Filter As String
        Public Shared GenreFilter As String

        Public Shared Sub Load(appSettings As ApplicationSettings)

            IdentifyTrack = appSettings.GetBoolean("AutoTagIdentifyTrack")
            TagsFromFilenameTemplate = New Media.FileNamingConvention(appSettings.GetNamingRules("AutoTagFromFilenameTemplate.NamingRule"), True)
            ' With no stored rules, the template reads a path like "Artist\Album\03 - Title" as
            ' album artist, album, track number and title.
            If TagsFromFilenameTemplate.Rules.Length = 0 Then
                TagsFromFilenameTemplate.Rules = New Media.NamingRule() {New Media.NamingRule(Media.TagCode.AlbumArtist, "\"),
                                                                         New Media.NamingRule(Media.TagCode.Album, "\"),
                                                                         New Media.NamingRule(Media.TagCode.TrackNo, " - "),
                                                                         New Media.NamingRule(Media.TagCode.Title)}
            End If

            RetrieveTags = appSettings.GetBoolean("AutoTagRetrieveTags")
            RetrieveArtwork = appSettings.GetBoolean("AutoTagRetrieveArtwork")

            GenreExclusions = appSettings.GetStringList("AutoTagGenreExclusions.string").ToArray

            RetrieveLyrics = appSettings.GetBoolean("AutoTagRetrieveLyrics")

            ArtistGenresOnly = appSettings.GetBoolean("AutoTagArtistGenreOnly")
            MultiGenreCount = appSettings.GetInteger("AutoTagMultiGenreCount")

            KeywordExceptions = appSettings.GetString("TagKeywordExceptions")
            MoodFilter = appSettings.GetString("TagMoodFilter")
            OccasionFilter = appSettings.GetString("TagOccasionFilter")
            GenreFilter = appSettings.GetString("TagGenreFilter")
            GroupingFilter = appSettings.GetString("TagGroupingFilter")
            Custom1Filter = appSettings.GetString("TagCustom1Filter")
            ' Only the two custom filters are turned from Nothing into an empty string. The other
            ' filters keep whatever GetString returns.
            If Custom1Filter Is Nothing Then Custom1Filter = ""
            Custom2Filter = appSettings.GetString("TagCustom2Filter")
            If Custom2Filter Is Nothing Then Custom2Filter = ""

        End Sub

        ''' <summary>
        ''' Writes the same keys that Load reads.
        ''' </summary>
        Public Shared Sub Save(writer As XmlStreamWriter)

            writer.WriteValue("AutoTagIdentifyTrack", IdentifyTrack)
            writer.WriteValue("AutoTagFromFilenameTemplate", TagsFromFilenameTemplate.Rules)
            writer.WriteValue("AutoTagRetrieveTags", RetrieveTags)
            writer.WriteValue("AutoTagRetrieveArtwork", RetrieveArtwork)
            writer.WriteValue("AutoTagGenreExclusions", GenreExclusions)
            writer.WriteValue("AutoTagRetrieveLyrics", RetrieveLyrics)
            writer.WriteValue("AutoTagArtistGenreOnly", ArtistGenresOnly)
            writer.WriteValue("AutoTagMultiGenreCount", MultiGenreCount)

            writer.WriteValue("TagKeywordExceptions", KeywordExceptions)
            writer.WriteValue("TagMoodFilter", MoodFilter)
            writer.WriteValue("TagOccasionFilter", OccasionFilter)
            writer.WriteValue("TagGenreFilter", GenreFilter)
            writer.WriteValue("TagGroupingFilter", GroupingFilter)
            writer.WriteValue("TagCustom1Filter", Custom1Filter)
            writer.WriteValue("TagCustom2Filter", Custom2Filter)

        End Sub

    End Class

End Class

End Namespace
