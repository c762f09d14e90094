' Builds and holds a shared registry of column definitions for every tag code, reachable by enum
' name, by display label and by numeric code. The shared constructor runs once before the first
' use of the class. It walks every TagCode value and sets each definition's label, caption,
' alignment, widths and category flags, then derives the IsSearchable table from the groupable
' list. ApplyCustomTags and the two rename methods later rewrite labels, alignment and data kinds
' in place, and they keep the label dictionary in step with each rename. The query methods only
' read these maps, and most of them hand out clones.
Imports MusicBee.Media

Friend NotInheritable Class TagCache
    ''' <summary>
    ''' Case-insensitive map from the enum name (code.ToString()) to its definition. Every non-None
    ''' code is added exactly once, so it also serves as the full list of definitions.
    ''' </summary>
    Private Shared ReadOnly tagsByName As New Dictionary(Of String, ColumnDefinition)(218, StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Case-insensitive map from the current display label to a definition. When two codes share a
    ''' label, only the first one registered is reachable here.
    ''' </summary>
    Private Shared ReadOnly tagsByLabel As New Dictionary(Of String, ColumnDefinition)(218, StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Holds 219 slots, indexed 0 to 218 by the numeric TagCode value. Slots for codes that never
    ''' got a definition stay Nothing.
    ''' </summary>
    Private Shared ReadOnly tagsByCode(218) As ColumnDefinition
    ''' <summary>
    ''' Shared fallback that the lookups return for out-of-range codes. It is handed out without
    ''' cloning.
    ''' </summary>
    Private Shared ReadOnly emptyTag As New ColumnDefinition()
    ''' <summary>
    ''' Holds 256 flags indexed by numeric tag code. The constructor sets them, and other code may
    ''' write them, since the array is public.
    ''' </summary>
    Public Shared ReadOnly IsSearchable(255) As Boolean

    Shared Sub New()
        ' The empty definition gets blank text, no category flags and String data, so callers that
        ' read a missing tag see neutral values.
        emptyTag.Code = TagCode.None
        emptyTag.Label = ""
        emptyTag.Caption = ""
        emptyTag.Category = TagFlags.None
        emptyTag.ValueKind = DataType.String

        '### Basic Tags

        For Each code As TagCode In [Enum].GetValues(GetType(TagCode))

            ' None gets no definition, no name key and no slot. TryParseTag handles the text
            ' "None" on its own for this reason.
            If code <> TagCode.None Then
                ' The attribute collection read further down is taken from info.amcl. The label
                ' comes from Localiser, which is given the code and its display text.
                Dim info As EnumLabel = EnumHelper.GetEnumInfo(code)
                Dim column As New ColumnDefinition() With {
                                             .Code = code,
                                             .Label = Localiser.GetFieldLabel(code, info.DisplayText),
                                             .ValueKind = DataType.String
                                           }

                Select Case code
                    ' Custom and virtual tags take the enum name as caption, e.g. "Custom1", and
                    ' other tags copy their label. ApplyCustomTags later restores labels from this
                    ' caption.
                    Case TagCode.Custom1 To TagCode.Custom5, TagCode.Custom6 To TagCode.Custom9, TagCode.Custom10 To TagCode.Custom16, TagCode.Custom17 To TagCode.Custom20, TagCode.Virtual1 To TagCode.Virtual5, TagCode.Virtual6 To TagCode.Virtual9, TagCode.Virtual10 To TagCode.Virtual16, TagCode.Virtual17 To TagCode.Virtual25, TagCode.Virtual26 To TagCode.Virtual32, TagCode.Virtual33 To TagCode.Virtual50
                        column.Caption = code.ToString()
                    Case Else
                        column.Caption = column.Label
                End Select

                ' File size, duration and the two rating codes always align right. Every other
                ' code aligns by its ValueKind.
                Select Case code
                    Case TagCode.FileSize, TagCode.FileDuration
                        column.Alignment = HorizontalAlignment.Right

                    Case TagCode.FileRating, TagCode.FileRatingLove
                        column.Alignment = HorizontalAlignment.Right

                    Case Else

                        If column.ValueKind = DataType.Number Then
                            column.Alignment = HorizontalAlignment.Right
                        Else
                            column.Alignment = HorizontalAlignment.Left
                        End If

                End Select

                ' HeaderAlignment keeps the default alignment. ApplyCustomTags resets Alignment
                ' from it before applying overrides, and GetDefaultAlignment returns it.
                column.HeaderAlignment = column.Alignment

                ' The attributes are applied in order, so if one type appears twice, the later
                ' value wins. The three width-like values are multiplied by the display scale
                ' factor.
                For Each attr As Object In info.amcl

                    If TypeOf (attr) Is DataTypeAttribute Then
                        column.ValueKind = DirectCast(attr, DataTypeAttribute).DataKind
                    ElseIf TypeOf (attr) Is RankAttribute Then
                        ' CInt rounds half to even. For example, Rank 50 at a scale factor of 1.25
                        ' gives 62.5, which becomes a MinWidth of 62.
                        column.MinWidth = CInt(DirectCast(attr, RankAttribute).Rank * DisplayScale.ScaleFactor)
                    ElseIf TypeOf (attr) Is OrdinalAttribute Then
                        column.Position = CInt(DirectCast(attr, OrdinalAttribute).Ordinal * DisplayScale.ScaleFactor)
                    ElseIf TypeOf (attr) Is SortOrderAttribute Then
                        column.MaxWidth = CInt(DirectCast(attr, SortOrderAttribute).Order * DisplayScale.ScaleFactor)
                    End If

                Next

                'ensure artwork column width for 5 thumbnails is at least tall enough for default artist list height
                If code = TagCode.Artwork Then
                    ' For example, with ScaleTable(18)=10, LineHeight=20 and ScaleTable(4)=4, the
                    ' minimum is 10 + (20+4)*5 = 130.
                    Dim minimumWidth As Integer = DisplayScale.ScaleTable(18) + ((DisplayScale.LineHeight + DisplayScale.ScaleTable(4)) * 5)

                    ' Position is raised only when it is smaller than the minimum. MinWidth is
                    ' raised as well only when it is still below that minimum.
                    If minimumWidth > column.Position Then
                        column.Position = minimumWidth

                        If column.MinWidth < minimumWidth Then
                            column.MinWidth = minimumWidth
                        End If
                    End If
                End If

                ' Standard marks a column as customisable. ApplyCustomTags and IsNameAvailable
                ' only act on definitions that carry this flag.
                Select Case code
                    Case TagCode.FileTempId, TagCode.FileFormat, TagCode.FileTagVersion, TagCode.FileReplayGain, TagCode.FileCueSheet, TagCode.FileDuplicateFlag, TagCode.StatusAlert, TagCode.StatusDownloadProgress, TagCode.StatusDownloadSaveTo, TagCode.StatusDownload, TagCode.FileMimeType, TagCode.FilePersistentId, TagCode.FileDownloadUrl, TagCode.FileHeaderGain, TagCode.ArtistPeople, TagCode.AlbumArtistTagged, TagCode.TrackAndTitle, TagCode.ArtistAndTitle, TagCode.DisableCrossfade, TagCode.EqualiserName, TagCode.PlaybackStartTime, TagCode.PlaybackEndTime, TagCode.Rank, TagCode.Random, TagCode.RememberPlaybackPosition, TagCode.SkipWhenShuffling, TagCode.GenreSplits, TagCode.ComposerPeople, TagCode.LastFmScrobble, TagCode.CompilationFlag, TagCode.OtherTags, TagCode.PodcastFlag, TagCode.PodcastSubscription, TagCode.SynchronisedLyrics, TagCode.AlbumUniqueId, TagCode.Lyrics, TagCode.KeepTracksInSequence, TagCode.FileTickedFlag, TagCode.PictureDimensions, TagCode.PictureCount, TagCode.PictureLocation, TagCode.PictureEncoding, TagCode.MovementCount, TagCode.ShowMovement, TagCode.MusicianCredits, TagCode.SaveOtherTags, TagCode.PercentPlayed, TagCode.FileSizeInBytes, TagCode.LibraryFilterName
                        column.Category = TagFlags.None
                    Case Else
                        column.Category = TagFlags.Standard
                End Select

                ' Filterable is added to every code except those listed here. It ORs into whatever
                ' Standard value was set just above.
                Select Case code
                    Case TagCode.FileTempId, TagCode.FileUrl, TagCode.FileFormat, TagCode.FileTagVersion, TagCode.FileReplayGain, TagCode.FileCueSheet, TagCode.FileDuplicateFlag, TagCode.StatusAlert, TagCode.StatusDownloadProgress, TagCode.StatusDownloadSaveTo, TagCode.StatusDownload, TagCode.Highlight, TagCode.FileMimeType, TagCode.FilePersistentId, TagCode.FileDownloadUrl, TagCode.FileHeaderGain, TagCode.ArtistPeople, TagCode.AlbumArtistTagged, TagCode.TrackAndTitle, TagCode.ArtistAndTitle, TagCode.Artwork, TagCode.Category, TagCode.DisableCrossfade, TagCode.DiscAndTrackNo, TagCode.EqualiserName, TagCode.HasLyrics, TagCode.PlaybackStartTime, TagCode.PlaybackEndTime, TagCode.Rank, TagCode.Random, TagCode.RelativeVolumeAdjustment, TagCode.RememberPlaybackPosition, TagCode.SkipWhenShuffling, TagCode.GenreSplits, TagCode.ComposerPeople, TagCode.LastFmScrobble, TagCode.CompilationFlag, TagCode.OtherTags, TagCode.PodcastFlag, TagCode.PodcastSubscription, TagCode.SynchronisedLyrics, TagCode.AlbumUniqueId, TagCode.Lyrics, TagCode.ArtworkLocation, TagCode.KeepTracksInSequence, TagCode.Genres, TagCode.Artists, TagCode.PictureDimensions, TagCode.PictureCount, TagCode.PictureLocation, TagCode.PictureEncoding, TagCode.ShowMovement, TagCode.MusicianCredits, TagCode.DisplayTitle, TagCode.SaveOtherTags, TagCode.PercentPlayed, TagCode.Composers, TagCode.FileSizeInBytes
                        'do nothing
                    Case Else
                        column.Category = column.Category Or TagFlags.Filterable
                End Select

                ' Select Case takes the first matching case, so any code below 30 is excluded from
                ' Groupable along with the named codes.
                Select Case code
                    Case TagCode.FileTickedFlag, Is < CType(30, TagCode), TagCode.AlbumUniqueId, TagCode.KeepTracksInSequence, TagCode.AlbumTrackCount, TagCode.AlbumComplete, TagCode.AlbumPlayed, TagCode.AlbumDuration, TagCode.ArtistTrackCount, TagCode.ArtistPeople, TagCode.Artwork, TagCode.ArtistAndTitle, TagCode.AlbumArtistTagged, TagCode.BeatsPerMin, TagCode.Category, TagCode.ComposerPeople, TagCode.CompilationFlag, TagCode.DiscNo, TagCode.DiscAndTrackNo, TagCode.DiscCount, TagCode.DisableCrossfade, TagCode.EpisodeDate, TagCode.EqualiserName, TagCode.FileExtension, TagCode.FilePath, TagCode.GenreSplits, TagCode.LastFmScrobble, TagCode.OtherTags, TagCode.SaveOtherTags, TagCode.PlaybackStartTime, TagCode.PlaybackEndTime, TagCode.Playlists, TagCode.PodcastFlag, TagCode.PodcastSubscription, TagCode.Random, TagCode.Rank, TagCode.Rating, TagCode.RatingAlbum, TagCode.RelativeVolumeAdjustment, TagCode.RememberPlaybackPosition, TagCode.ReplayGainAlbum, TagCode.ReplayGainTrack, TagCode.SkipWhenShuffling, TagCode.SynchronisedLyrics, TagCode.Lyrics, TagCode.TrackNo, TagCode.TrackCount, TagCode.VideoKind, TagCode.TrackAndTitle, TagCode.Genres, TagCode.Artists, TagCode.ArtistsWithArtistRole, TagCode.ArtistsWithPerformerRole, TagCode.ArtistsWithGuestRole, TagCode.ArtistsWithRemixerRole, TagCode.Composers, TagCode.PictureDimensions, TagCode.PictureCount, TagCode.PictureLocation, TagCode.PictureEncoding, TagCode.ShowMovement, TagCode.MovementNo, TagCode.MovementCount, TagCode.MusicianCredits, TagCode.DisplayTitle, TagCode.FolderName, TagCode.AlbumDateAdded, TagCode.AlbumLastPlayed, TagCode.InstrumentsPerformers, TagCode.PercentPlayed, TagCode.Encoder, TagCode.HasPdf, TagCode.ArtworkLocation, TagCode.FileSizeInBytes, TagCode.LibraryFilterName
                        'do nothing
                    Case Else
                        column.Category = column.Category Or TagFlags.Groupable
                End Select

                ' The first case grants Syncable to three codes before the "Is < 30" exclusion
                ' below is tested. Those three stay syncable even if their values are below 30.
                Select Case code
                    Case TagCode.FileDateAdded, TagCode.FilePlayCount, TagCode.FileSkipCount
                        column.Category = column.Category Or TagFlags.Syncable
                    Case TagCode.FileTickedFlag, Is < CType(30, TagCode), TagCode.AlbumUniqueId, TagCode.KeepTracksInSequence, TagCode.AlbumTrackCount, TagCode.AlbumComplete, TagCode.AlbumPlayed, TagCode.AlbumDuration, TagCode.ArtistTrackCount, TagCode.AlbumAndYear, TagCode.ArtistPeople, TagCode.ArtistAndTitle, TagCode.Artwork, TagCode.AlbumArtistTagged, TagCode.Category, TagCode.ComposerPeople, TagCode.CompilationFlag, TagCode.Decade, TagCode.DisableCrossfade, TagCode.DiscAndTrackNo, TagCode.EqualiserName, TagCode.FileExtension, TagCode.FilePath, TagCode.GenreCategory, TagCode.GenreSplits, TagCode.LastFmScrobble, TagCode.HasLyrics, TagCode.ArtworkLocation, TagCode.OtherTags, TagCode.SaveOtherTags, TagCode.Playlists, TagCode.PlaybackStartTime, TagCode.PlaybackEndTime, TagCode.PodcastFlag, TagCode.PodcastSubscription, TagCode.Random, TagCode.Rank, TagCode.RatingLoveBan, TagCode.RelativeVolumeAdjustment, TagCode.RememberPlaybackPosition, TagCode.ReplayGainAlbum, TagCode.ReplayGainTrack, TagCode.SkipWhenShuffling, TagCode.SynchronisedLyrics, TagCode.TrackAndTitle, TagCode.Lyrics
                        'do nothing
                    Case TagCode.Virtual1 To TagCode.Virtual5, TagCode.Virtual6 To TagCode.Virtual9, TagCode.Virtual10 To TagCode.Virtual16, TagCode.Virtual17 To TagCode.Virtual25, TagCode.Virtual26 To TagCode.Virtual32, TagCode.Virtual33 To TagCode.Virtual50, TagCode.YearOnly, TagCode.VideoKind, TagCode.Artists, TagCode.ArtistsWithArtistRole, TagCode.ArtistsWithPerformerRole, TagCode.ArtistsWithGuestRole, TagCode.ArtistsWithRemixerRole, TagCode.Composers, TagCode.PictureDimensions, TagCode.PictureCount, TagCode.PictureLocation, TagCode.PictureEncoding, TagCode.MusicianCredits, TagCode.DisplayTitle, TagCode.FolderName, TagCode.AlbumDateAdded, TagCode.AlbumLastPlayed, TagCode.InstrumentsPerformers, TagCode.BitDepth, TagCode.PercentPlayed, TagCode.Encoder, TagCode.HasPdf, TagCode.LibraryFilterName, TagCode.FileSizeInBytes
                        'do nothing
                    Case Else
                        column.Category = column.Category Or TagFlags.Syncable
                End Select

                ' Dictionary.Add throws on a repeated key, so each enum name must map to one
                ' value.
                tagsByName.Add(code.ToString(), column)

                ' Localised labels can collide. The first code to claim a label keeps it, and
                ' later codes are reachable only by name or code.
                If Not tagsByLabel.ContainsKey(column.Label) Then
                    tagsByLabel.Add(column.Label, column)
                End If

                ' Indexing by the enum value means every TagCode value must lie between 0 and 218,
                ' or this assignment throws.
                tagsByCode(code) = column

            End If

        Next

        'Listing valid Query Label tags
        For Each column As ColumnDefinition In GetTagList(TagFlags.Groupable, True)

            ' GetTagList can be called here because tagsByName is already complete. It returns
            ' sorted clones of every Groupable definition, and only their Code is used.
            Select Case column.Code
                Case TagCode.Quality, TagCode.Tempo, TagCode.HasLyrics, TagCode.ArtworkLocation, TagCode.Virtual1 To TagCode.Virtual5, TagCode.Virtual6 To TagCode.Virtual9, TagCode.Virtual10 To TagCode.Virtual16, TagCode.Virtual17 To TagCode.Virtual25, TagCode.Virtual26 To TagCode.Virtual32, TagCode.Virtual33 To TagCode.Virtual50, TagCode.AlbumAndYear, TagCode.PercentPlayed
                    'do nothing
                Case Else
                    ' Each groupable code outside the exclusion list is marked searchable.
                    IsSearchable(column.Code) = True

            End Select

        Next

        ' These three codes are marked searchable no matter what flags they carry.
        IsSearchable(33) = True
        IsSearchable(89) = True

        IsSearchable(83) = True

    End Sub

#Region "Querying"

    ''' <summary>
    ''' Returns True for a fixed set of text tags, for all virtual tags, and for custom tags whose
    ''' current data kind is not Rating, Number or Date. All other codes return False. For example,
    ''' a custom tag switched to Number by an override returns False.
    ''' </summary>
    Public Shared Function IsStringTag(code As TagCode) As Boolean

        Select Case code
            Case TagCode.AlbumArtist, TagCode.ArtistsWithArtistRole, TagCode.ArtistsWithGuestRole, TagCode.ArtistsWithPerformerRole, TagCode.ArtistsWithRemixerRole, TagCode.OriginalArtist, TagCode.Conductor, TagCode.Lyricist, TagCode.Mood, TagCode.Occasion, TagCode.Publisher, TagCode.Grouping, TagCode.Language, TagCode.Virtual1 To TagCode.Virtual5, TagCode.Virtual6 To TagCode.Virtual9, TagCode.Virtual10 To TagCode.Virtual16, TagCode.Virtual17 To TagCode.Virtual25, TagCode.Virtual26 To TagCode.Virtual32, TagCode.Virtual33 To TagCode.Virtual50
                Return True

            Case TagCode.Custom1 To TagCode.Custom5, TagCode.Custom6 To TagCode.Custom9, TagCode.Custom10 To TagCode.Custom16, TagCode.Custom17 To TagCode.Custom20
                ' GetDataType reads the live ValueKind, which ApplyCustomTags may have changed
                ' from the String set at build time.
                Dim kind As DataType = GetDataType(code)
                Return kind <> DataType.Rating AndAlso kind <> DataType.Number AndAlso kind <> DataType.Date

        End Select

        Return False

    End Function

    ''' <summary>
    ''' An empty name is always accepted. Otherwise the name is rejected if it equals, ignoring
    ''' case, the enum name or the current label of any other Standard definition. Non-Standard tags
    ''' never block a name, and the tag's own code is skipped so it can keep its current name.
    ''' </summary>
    Public Shared Function IsNameAvailable(name As String, code As TagCode) As Boolean

        If name.Length > 0 Then

            For Each column As ColumnDefinition In tagsByName.Values

                If (column.Category And TagFlags.Standard) = TagFlags.Standard AndAlso column.Code <> code Then

                    If String.Compare(name, column.Code.ToString(), StringComparison.OrdinalIgnoreCase) = 0 OrElse String.Compare(name, column.Label, StringComparison.OrdinalIgnoreCase) = 0 Then
                        Return False
                    End If

                End If

            Next

        End If

        Return True

    End Function

#End Region

    ''' <summary>
    ''' Re-applies user settings to the shared definitions in place. It first sets the 20 tags
    ''' returned by glz(0 to 19) back to String and Left. Then it restores defaults for each
    ''' customisable definition and applies the first matching field override.
    ''' </summary>
    Public Shared Sub ApplyCustomTags()

        For i As Integer = 0 To 19
            Dim tag As TagCode = TagReader.MediaCatalog.CustomTags.glz(i)
            tagsByCode(tag).ValueKind = DataType.String
            tagsByCode(tag).Alignment = HorizontalAlignment.Left
        Next

        ' Scanning starts at slot 1, and empty slots are skipped.
        For index As Integer = 1 To tagsByCode.Length - 1

            If Not tagsByCode(index) Is Nothing Then

                ' Definitions carrying the Standard flag are processed, and so is slot 78,
                ' whatever its flags.
                If (tagsByCode(index).Category And TagFlags.Standard) = TagFlags.Standard OrElse index = 78 Then
                    ' this column may be customized - either added to or removed from a listcontrol, or customizing its TextAlignment
                    Dim tag As TagCode = CType(index, TagCode)

                    ' The alignment goes back to the build-time default first, so a removed
                    ' override does not leave a stale alignment behind.
                    tagsByCode(index).Alignment = tagsByCode(index).HeaderAlignment

                    Select Case tag
                        Case TagCode.Custom1 To TagCode.Custom5, TagCode.Custom6 To TagCode.Custom9, TagCode.Custom10 To TagCode.Custom16, TagCode.Custom17 To TagCode.Custom20, TagCode.Virtual1 To TagCode.Virtual5, TagCode.Virtual6 To TagCode.Virtual9, TagCode.Virtual10 To TagCode.Virtual16, TagCode.Virtual17 To TagCode.Virtual25, TagCode.Virtual26 To TagCode.Virtual32, TagCode.Virtual33 To TagCode.Virtual50

                        Case Else

                            ' For non-custom, non-virtual tags, a label that differs from the
                            ' caption is reverted to the caption. Its old key is removed first so
                            ' the label map does not keep pointing at this column under a stale
                            ' name. Remove does nothing for a missing key.
                            If String.Compare(tagsByCode(index).Label, tagsByCode(index).Caption, StringComparison.Ordinal) <> 0 Then
                                tagsByLabel.Remove(tagsByCode(index).Label)
                                tagsByCode(index).Label = tagsByCode(index).Caption
                            End If

                    End Select

                    ' Only the first override whose Code matches is used. Both branches leave the
                    ' loop after applying it.
                    For overrideIndex As Integer = 0 To TagSettings.TagWriteSettings.FieldOverrides.Length - 1

                        If TagSettings.TagWriteSettings.FieldOverrides(overrideIndex).Code = tag Then
                            Dim label As String = TagSettings.TagWriteSettings.FieldOverrides(overrideIndex).Label

                            tagsByCode(index).Alignment = TagSettings.TagWriteSettings.FieldOverrides(overrideIndex).Alignment

                            Select Case tag
                                Case TagCode.Custom1 To TagCode.Custom5, TagCode.Custom6 To TagCode.Custom9, TagCode.Custom10 To TagCode.Custom16, TagCode.Custom17 To TagCode.Custom20, TagCode.Virtual1 To TagCode.Virtual5, TagCode.Virtual6 To TagCode.Virtual9, TagCode.Virtual10 To TagCode.Virtual16, TagCode.Virtual17 To TagCode.Virtual25, TagCode.Virtual26 To TagCode.Virtual32, TagCode.Virtual33 To TagCode.Virtual50
                                    ' Custom and virtual tags take the data kind from the override
                                    ' but keep their label. Other tags take the override's label,
                                    ' and that label is registered only if it is not already
                                    ' taken.
                                    tagsByCode(index).ValueKind = TagSettings.TagWriteSettings.FieldOverrides(overrideIndex).ValueKind

                                    Exit For

                                Case Else
                                    tagsByCode(index).Label = label

                                    If Not tagsByLabel.ContainsKey(label) Then
                                        tagsByLabel.Add(label, tagsByCode(index))
                                    End If

                                    Exit For

                            End Select

                        End If

                    Next

                End If

            End If

        Next

    End Sub

    ''' <summary>
    ''' Renames the tag that glz(index) returns. An ordinal comparison is used, so a change of case
    ''' alone still counts as a rename.
    ''' </summary>
    Public Shared Sub RenameTag(index As Integer, name As String)
        Dim tagIndex As Byte = TagReader.MediaCatalog.CustomTags.glz(index)

        ' For example, "Custom 1" renamed to "custom 1" differs ordinally. The old key is removed
        ' first and the new one is then added, because the case-insensitive map would otherwise
        ' report the name as already present.
        If String.Compare(name, tagsByCode(tagIndex).Label, StringComparison.Ordinal) <> 0 Then
            tagsByLabel.Remove(tagsByCode(tagIndex).Label)
            tagsByCode(tagIndex).Label = name

            If Not tagsByLabel.ContainsKey(name) Then
                tagsByLabel.Add(name, tagsByCode(tagIndex))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Works the same way as RenameTag, but the slot comes from TagRegistry.gkk(index) rather than
    ''' the custom tag list.
    ''' </summary>
    Public Shared Sub RenameField(index As Integer, name As String)
        Dim tagIndex As Byte = TagReader.MediaCatalog.TagRegistry.gkk(index)

        If String.Compare(name, tagsByCode(tagIndex).Label, StringComparison.Ordinal) <> 0 Then
            tagsByLabel.Remove(tagsByCode(tagIndex).Label)
            tagsByCode(tagIndex).Label = name

            If Not tagsByLabel.ContainsKey(name) Then
                tagsByLabel.Add(name, tagsByCode(tagIndex))
            End If
        End If
    End Sub

#Region "Properties"

    ''' <summary>
    ''' Codes equal to None or above 218 get the empty label instead of an array lookup.
    ''' </summary>
    Public Shared Function GetTagName(code As TagCode) As String

        If code = TagCode.None OrElse code > 218 Then
            Return emptyTag.Label
        Else
            Return tagsByCode(code).Label
        End If

    End Function

    ''' <summary>
    ''' Returns the caption, which is the enum name for custom and virtual tags and the original
    ''' label for the rest. Out-of-range codes return an empty string.
    ''' </summary>
    Public Shared Function GetTagInternalName(code As TagCode) As String

        If code = TagCode.None OrElse code > 218 Then
            Return ""
        Else
            Return tagsByCode(code).Caption
        End If

    End Function

    Public Shared Function GetTagAlignment(code As TagCode) As HorizontalAlignment

        If code = TagCode.None OrElse code > 218 Then
            Return HorizontalAlignment.Left
        Else
            Return tagsByCode(code).Alignment
        End If

    End Function

    ''' <summary>
    ''' Returns the alignment recorded at build time, which user overrides do not change.
    ''' Out-of-range codes return Left.
    ''' </summary>
    Public Shared Function GetDefaultAlignment(code As TagCode) As HorizontalAlignment

        If code = TagCode.None OrElse code > 218 Then
            Return HorizontalAlignment.Left
        Else
            Return tagsByCode(code).HeaderAlignment
        End If

    End Function

    ''' <summary>
    ''' Unlike the other getters, this also checks for an empty slot, so any code without a
    ''' definition reports String.
    ''' </summary>
    Public Shared Function GetDataType(code As TagCode) As DataType

        If code = TagCode.None OrElse code > 218 OrElse tagsByCode(code) Is Nothing Then
            Return DataType.String
        Else
            Return tagsByCode(code).ValueKind
        End If

    End Function

    ''' <summary>
    ''' Callers receive a clone, so changing it does not touch the cache. Out-of-range and empty
    ''' codes get the shared emptyTag itself, so changes to it would be seen by every later caller.
    ''' </summary>
    Public Shared Function GetTagInfo(code As TagCode) As ColumnDefinition

        If code <= TagCode.None OrElse code > 218 OrElse tagsByCode(code) Is Nothing Then
            Return emptyTag
        Else
            Return tagsByCode(code).Clone()
        End If

    End Function

    ''' <summary>
    ''' This overload takes a raw byte and applies the same range check, but has no empty-slot
    ''' check.
    ''' </summary>
    Public Shared Function GetTagInfo(code As Byte) As ColumnDefinition

        If code = TagCode.None OrElse code > 218 Then
            Return emptyTag
        Else
            Return tagsByCode(code).Clone()
        End If

    End Function

    ''' <summary>
    ''' Returns sorted clones. The exact value Browsable selects a fixed browse list. Any other
    ''' value keeps definitions whose Category contains every bit in flags.
    ''' </summary>
    Public Shared Function GetTagList(flags As TagFlags, sortByName As Boolean) As List(Of ColumnDefinition)
        Dim result As New List(Of ColumnDefinition)

        ' The comparison is an equality test, so Browsable combined with any other flag falls
        ' through to the bit test below.
        If flags = TagFlags.Browsable Then
            Dim codes As New List(Of TagCode) From {
                                                   TagCode.Album,
                                                   TagCode.AlbumAndYear,
                                                   TagCode.Artist,
                                                   TagCode.ArtistsWithArtistRole,
                                                   TagCode.ArtistsWithGuestRole,
                                                   TagCode.ArtistsWithPerformerRole,
                                                   TagCode.ArtistsWithRemixerRole,
                                                   TagCode.AlbumArtist,
                                                   TagCode.Comment,
                                                   TagCode.Composer,
                                                   TagCode.Conductor,
                                                   TagCode.FileDateAdded,
                                                   TagCode.Decade,
                                                   TagCode.FolderName,
                                                   TagCode.Genre,
                                                   TagCode.GenreCategory,
                                                   TagCode.Grouping,
                                                   TagCode.Lyricist,
                                                   TagCode.Mood,
                                                   TagCode.Occasion,
                                                   TagCode.FilePath,
                                                   TagCode.Publisher,
                                                   TagCode.Rating,
                                                   TagCode.RatingAlbum,
                                                   TagCode.RatingLoveBan,
                                                   TagCode.Keywords,
                                                   TagCode.Quality,
                                                   TagCode.Tempo,
                                                   TagCode.Work,
                                                   TagCode.Year,
                                                   TagCode.YearOnly
                                                  }

            ' The codes from gkw are appended, code 176 is dropped once, and then the codes from
            ' gkc are appended. Each code is resolved through GetTagInfo, so out-of-range codes
            ' appear as the empty definition.
            codes.AddRange(TagReader.MediaCatalog.CustomTags.gkw)
            codes.Remove(CType(176, TagCode))
            codes.AddRange(TagReader.MediaCatalog.TagRegistry.gkc)

            For Each code As TagCode In codes
                result.Add(GetTagInfo(code))
            Next

        Else

            For Each column As ColumnDefinition In tagsByName.Values

                ' For example, Groupable Or Filterable keeps only definitions with both bits set.
                ' A flags value of None keeps every definition, since any value ANDed with zero
                ' equals zero.
                If (column.Category And flags) = flags Then
                    column = column.Clone()

                    ' The Ticked label is applied only to the clone and only when flags is exactly
                    ' Filterable, so the cached label stays unchanged.
                    If flags = TagFlags.Filterable AndAlso column.Code = TagCode.FileTickedFlag Then
                        column.Label = Localiser.GetText("Main.msg.TickedM", "Ticked")
                    End If

                    result.Add(column)
                End If

            Next

        End If

        ' Sorting uses ItemComparer3, with sortByName passed straight through.
        result.Sort(New ItemComparer3(sortByName))
        Return result

    End Function

    ''' <summary>
    ''' Sorts the caller's list in place with the same comparer and sortByName set to True.
    ''' </summary>
    Public Shared Sub SortTagsByName(columns As List(Of ColumnDefinition))
        columns.Sort(New ItemComparer3(True))
    End Sub

    ''' <summary>
    ''' Matches the enum name first, then the current label, both ignoring case. The text "None" is
    ''' matched separately because None has no map entry. On failure it returns False and leaves
    ''' code unchanged. A Nothing name makes TryGetValue throw.
    ''' </summary>
    Public Shared Function TryParseTag(name As String, ByRef code As TagCode) As Boolean
        Dim column As ColumnDefinition

        If tagsByName.TryGetValue(name, column) Then
            ' The returned code is not the stored Code itself but the value glq gives for it.
            code = TagReader.MediaCatalog.CustomTags.glq(column.Code)
            Return True

        ElseIf tagsByLabel.TryGetValue(name, column) Then
            code = TagReader.MediaCatalog.CustomTags.glq(column.Code)
            Return True

        ElseIf String.Compare(name, "None", StringComparison.OrdinalIgnoreCase) = 0 Then
            code = TagCode.None
            Return True

        Else
            Return False

        End If

    End Function

#End Region

End Class
