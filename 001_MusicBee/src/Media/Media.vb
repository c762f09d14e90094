' Builds and serves a process-wide catalogue of tag fields: one Field record per tag code, holding
' its title, data type, alignment, pixel widths and a bit set of supported operations. The shared
' constructor fills three lookup tables from the tag enumeration and its attributes: by enum
' member name, by display title and by numeric code. It also fills the SearchFields flags, and
' every other member relies on that work having run. SetFieldOverrides and the two
' Set…DisplayTitle methods later rewrite titles, alignments and types in place from settings, and
' they keep the title table in step. Readers use the Get… accessors, which return defaults for
' None or for codes above MaxTagCode, or they get copies through GetValue and GetValues, sorted by
' FieldComparer on either the current or the original title.
Imports MusicBee.Settings

Namespace Media
    ''' <summary>
    ''' Mutable description of one tag column or field. Equality looks only at Code, so two copies
    ''' of the same tag with different titles, widths or alignments compare equal.
    ''' </summary>
    Friend Class Field : Implements IEquatable(Of Field)

        ''' <summary>
        ''' Returns a new instance on each call, with both titles set to empty strings so that
        ''' ToString and title comparisons don't meet Nothing. Code keeps its default value.
        ''' </summary>
        Public Shared ReadOnly Property Empty As Field
            Get
                Return New Field With {.DisplayTitle = "", .OriginalTitle = ""}
            End Get
        End Property

        ''' <summary>
        ''' Copies every descriptive member except UnconstrainedWidth, so a clone starts that member
        ''' at 0. GetValue and GetValues hand out these copies, so callers can change them without
        ''' touching the shared tables.
        ''' </summary>
        Public Function Clone() As Field
            Return New Field With {.Code = Code, .DisplayTitle = DisplayTitle, .Type = Type, .Alignment = Alignment, .Width = Width, .Index = Index, .MinimumWidth = MinimumWidth, .MaximumWidth = MaximumWidth, .SupportedOperations = SupportedOperations, .OriginalTitle = OriginalTitle, .OriginalAlignment = OriginalAlignment}
        End Function

        ''' <summary>
        ''' Compares tag codes only. Title, type and width are ignored, so a clone whose
        ''' DisplayTitle was changed still equals the table entry.
        ''' </summary>
        Public Function Equals(ByVal other As Field) As Boolean Implements IEquatable(Of Field).Equals
            Return other.Code = Code
        End Function

        Public NotOverridable Overrides Function ToString() As String
            Return DisplayTitle
        End Function

        Public Code As TagCode
        Public Index As Integer
        ''' <summary>
        ''' Title shown to the user. It starts as the translated description and can be replaced by
        ''' settings overrides or by the custom and virtual title setters.
        ''' </summary>
        Public DisplayTitle As String
        Public Type As DataType = DataType.None
        Public SupportedOperations As FieldOperations = FieldOperations.None
        Public Width As Integer
        Public MinimumWidth As Integer = 0
        Public MaximumWidth As Integer = Integer.MaxValue
        Public UnconstrainedWidth As Double = 0
        Public Alignment As HorizontalAlignment = HorizontalAlignment.Left
        ''' <summary>
        ''' Title used to restore the field and to sort when natural order is off. For custom and
        ''' virtual tags it is the enum member name, and for all other tags it is the first display
        ''' title.
        ''' </summary>
        Public OriginalTitle As String
        ''' <summary>
        ''' Alignment captured at construction. SetFieldOverrides resets Alignment to this value
        ''' before it applies any override.
        ''' </summary>
        Public OriginalAlignment As HorizontalAlignment
    End Class

    ''' <summary>
    ''' Process-wide registry of Field records. The same instances are reachable by enum member
    ''' name, by display title and by numeric code. Callers receive clones, but the setter methods
    ''' change the shared instances directly.
    ''' </summary>
    Friend Class Fields
        ''' <summary>
        ''' Highest tag code that gets a field. It is also the last index of fieldsByCode, which has
        ''' 182 slots, 0 to 181.
        ''' </summary>
        Public Const MaxTagCode As Integer = 181
        ''' <summary>
        ''' Keyed by the enum member name, ignoring case. TryParse checks this table first.
        ''' </summary>
        Shared ReadOnly fieldsByKey As New Dictionary(Of String, Field)(MaxTagCode, StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Keyed by display title, ignoring case. When two fields share a title, only the first one
        ''' added can be found, and the setters remove and add entries as titles change.
        ''' </summary>
        Shared ReadOnly fieldsByName As New Dictionary(Of String, Field)(MaxTagCode, StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Indexed by the numeric tag code. A slot stays Nothing when no enum member has that
        ''' value.
        ''' </summary>
        Shared ReadOnly fieldsByCode() As Field = New Field(181) {}
        ''' <summary>
        ''' Shared fallback returned for None or unknown codes. GetValue returns this instance
        ''' itself rather than a copy.
        ''' </summary>
        Shared ReadOnly noneField As New Field

        ''' <summary>
        ''' Builds one Field per TagCode member except None, for the codes up to MaxTagCode; the
        ''' tables hold no larger code, so those members get no field.
        ''' </summary>
        Shared Sub New()
            noneField.Code = TagCode.None
            noneField.DisplayTitle = ""
            noneField.OriginalTitle = ""
            noneField.SupportedOperations = FieldOperations.None
            noneField.Type = DataType.String

            For Each tagValue As TagCode In System.Enum.GetValues(GetType(TagCode))
                ' Skips None and any code that would fall outside fieldsByCode.
                If tagValue <> TagCode.None AndAlso tagValue <= MaxTagCode Then
                    Dim tagInfo As EnumInfo = EnumHelper.GetEnumInfo(tagValue)
                    Dim newField As New Field
                    newField.Code = tagValue

                    ' Uses the translation for the tag when there is one, and otherwise the
                    ' description from the enum metadata.
                    newField.DisplayTitle = Localisation.GetTranslation(tagValue, tagInfo.Description)

                    Select Case tagValue
                        ' Custom and virtual tags keep their enum member name as the original
                        ' title, so it stays the same in every language and when users rename
                        ' them.
                        Case TagCode.Custom1 To TagCode.Custom5,
                            TagCode.Custom6 To TagCode.Custom9,
                            TagCode.Custom10 To TagCode.Custom16,
                            TagCode.Virtual1 To TagCode.Virtual5,
                            TagCode.Virtual6 To TagCode.Virtual9,
                            TagCode.Virtual10 To TagCode.Virtual16,
                            TagCode.Virtual17 To TagCode.Virtual25
                            newField.OriginalTitle = tagValue.ToString
                        Case Else
                            newField.OriginalTitle = newField.DisplayTitle
                    End Select

                    ' Defaults to String, and the last DataFormatAttribute found wins. The type is
                    ' resolved here, before the alignment choice, because number fields are
                    ' right-aligned.
                    newField.Type = DataType.String
                    For Each formatAttribute In tagInfo.Attributes
                        If TypeOf formatAttribute Is DataFormatAttribute Then newField.Type = CType(formatAttribute, DataFormatAttribute).Value
                    Next

                    Select Case tagValue
                        Case TagCode.FileDuration, TagCode.FileSize,
                            TagCode.Rating,
                            TagCode.RatingAlbum
                            ' These four tags are always right-aligned, whatever their data type.
                            newField.Alignment = HorizontalAlignment.Right

                        Case Else
                            If newField.Type = DataType.Number Then
                                newField.Alignment = HorizontalAlignment.Right
                            Else
                                newField.Alignment = HorizontalAlignment.Left
                            End If
                    End Select
                    newField.OriginalAlignment = newField.Alignment

                    For Each enumAttribute In tagInfo.Attributes
                        If TypeOf enumAttribute Is DataFormatAttribute Then
                            newField.Type = CType(enumAttribute, DataFormatAttribute).Value
                        Else
                            If TypeOf enumAttribute Is DisplayWidthAttribute Then
                                ' Scales the design width by the DPI factor. CInt rounds to even,
                                ' so 75 at a scale of 1.5 gives 112.5, which becomes 112, while
                                ' 100 at 1.5 gives 150.
                                newField.Width = CInt(CType(enumAttribute, DisplayWidthAttribute).Value * Display.DpiScale)
                            Else
                                If TypeOf enumAttribute Is MinimumDisplayWidthAttribute Then
                                    newField.MinimumWidth = CInt(CType(enumAttribute, MinimumDisplayWidthAttribute).Value * Display.DpiScale)
                                Else
                                    If TypeOf enumAttribute Is MaximumDisplayWidthAttribute Then
                                        newField.MaximumWidth = CInt(CType(enumAttribute, MaximumDisplayWidthAttribute).Value * Display.DpiScale)
                                    End If
                                End If
                            End If
                        End If
                    Next
                    ' Artwork must be wide enough for the layout computed below. For example, if
                    ' DpiScaledPx(18) is 18, DpiScaledPx(4) is 4 and DefaultFontHeight is 13, the
                    ' minimum is 18 + (13 + 4) × 5 = 103. The stored width is raised only when it
                    ' is below that minimum.
                    If tagValue = TagCode.Artwork Then
                        Dim artworkMinWidth As Integer = Display.DpiScaledPx(18) + (Display.DefaultFontHeight + Display.DpiScaledPx(4)) * 5
                        If artworkMinWidth > newField.MinimumWidth Then
                            newField.MinimumWidth = artworkMinWidth
                            If newField.Width < artworkMinWidth Then newField.Width = artworkMinWidth
                        End If
                    End If

                    ' The four Select blocks build SupportedOperations step by step. Display is
                    ' given to every tag except this list, and then FilterSearch, TextSearch and
                    ' Update are each ORed in unless their own list excludes the tag. A tag can
                    ' therefore lack Display but still gain other operations. FileTickedFlag is
                    ' one example: it has no Display but does get FilterSearch.
                    Select Case tagValue
                        Case TagCode.FileTempId, TagCode.FileFormat, TagCode.FileTagVersion, TagCode.FileReplayGain, TagCode.FileCueSheet, TagCode.FileDuplicateFlag,
                            TagCode.StatusAlert,
                            TagCode.StatusDownloadProgress,
                            TagCode.StatusDownloadSaveTo,
                            TagCode.StatusDownload, TagCode.FileMimeType, TagCode.FilePersistentId, TagCode.FileDownloadUrl, TagCode.FileGuid,
                            TagCode.ArtistPeople, TagCode.AlbumArtistTagged, TagCode.TrackAndTitle, TagCode.ArtistAndTitle, TagCode.DisableCrossfade, TagCode.EqualiserName, TagCode.PlaybackStartTime, TagCode.PlaybackEndTime, TagCode.Rank, TagCode.Random, TagCode.RelativeVolumeAdjustment, TagCode.RememberPlaybackPosition, TagCode.SkipWhenShuffling, TagCode.GenreSplits, TagCode.ComposerPeople, TagCode.LastFmAuthorisationId, TagCode.LastFmScrobble, TagCode.CompilationFlag, TagCode.OtherTags, TagCode.PodcastFlag, TagCode.PodcastSubscription, TagCode.SynchronisedLyrics, TagCode.AlbumUniqueId, TagCode.Lyrics, TagCode.KeepTracksInSequence,
                            TagCode.FileTickedFlag,
                            TagCode.PictureDimensions,
                            TagCode.PictureCount,
                            TagCode.PictureLocation,
                            TagCode.PictureEncoding,
                            TagCode.MovementCount,
                            TagCode.ShowMovement,
                            TagCode.MusicianCredits
                            newField.SupportedOperations = FieldOperations.None
                        Case Else
                            newField.SupportedOperations = FieldOperations.Display
                    End Select
                    Select Case tagValue
                        Case TagCode.FileTempId, TagCode.FileUrl, TagCode.FileFormat, TagCode.FileTagVersion, TagCode.FileSize, TagCode.FileReplayGain, TagCode.FileCueSheet, TagCode.FileDuplicateFlag,
                            TagCode.StatusAlert,
                            TagCode.StatusDownloadProgress,
                            TagCode.StatusDownloadSaveTo,
                            TagCode.StatusDownload,
                            TagCode.Highlight, TagCode.FileMimeType, TagCode.FilePersistentId, TagCode.FileDownloadUrl, TagCode.FileGuid,
                            TagCode.ArtistPeople, TagCode.AlbumArtistTagged, TagCode.TrackAndTitle, TagCode.ArtistAndTitle, TagCode.Artwork, TagCode.Category, TagCode.DisableCrossfade, TagCode.DiscAndTrackNo, TagCode.EpisodeDate, TagCode.EqualiserName, TagCode.HasLyrics, TagCode.Origin, TagCode.PlaybackStartTime, TagCode.PlaybackEndTime, TagCode.Rank, TagCode.Random, TagCode.RelativeVolumeAdjustment, TagCode.RememberPlaybackPosition, TagCode.SkipWhenShuffling, TagCode.GenreSplits, TagCode.ComposerPeople, TagCode.LastFmAuthorisationId, TagCode.LastFmScrobble, TagCode.CompilationFlag, TagCode.OtherTags, TagCode.ReplayGainTrack, TagCode.ReplayGainAlbum, TagCode.PodcastFlag, TagCode.PodcastSubscription, TagCode.SynchronisedLyrics, TagCode.AlbumUniqueId, TagCode.Lyrics, TagCode.KeepTracksInSequence, TagCode.Genres, TagCode.Artists,
                            TagCode.ArtistsWithArtistRole, TagCode.ArtistsWithPerformerRole, TagCode.ArtistsWithGuestRole, TagCode.ArtistsWithRemixerRole,
                            TagCode.ShowMovement, TagCode.MusicianCredits, TagCode.DisplayTitle
                            'Skip adding FilterSearch support
                        Case Else
                            newField.SupportedOperations = newField.SupportedOperations Or FieldOperations.FilterSearch
                    End Select
                    Select Case tagValue
                        ' Tags with codes below 30 never get TextSearch, and the same range test
                        ' below keeps them from getting Update.
                        Case TagCode.FileTickedFlag,
                            Is < CType(30, TagCode),
                            TagCode.AlbumUniqueId,
                            TagCode.KeepTracksInSequence,
                            TagCode.AlbumTrackCount,
                            TagCode.AlbumComplete,
                            TagCode.AlbumPlayed,
                            TagCode.AlbumDuration, TagCode.ArtistTrackCount, TagCode.ArtistPeople, TagCode.Artwork, TagCode.ArtistAndTitle, TagCode.AlbumArtistTagged, TagCode.BeatsPerMin, TagCode.Category, TagCode.ComposerPeople, TagCode.CompilationFlag, TagCode.DiscNo, TagCode.DiscAndTrackNo, TagCode.DiscCount, TagCode.DisableCrossfade, TagCode.EpisodeDate, TagCode.EqualiserName, TagCode.FileExtension, TagCode.FilePath, TagCode.GenreSplits, TagCode.LastFmAuthorisationId, TagCode.LastFmScrobble, TagCode.Origin, TagCode.OtherTags, TagCode.PlaybackStartTime, TagCode.PlaybackEndTime, TagCode.Playlists, TagCode.PodcastFlag, TagCode.PodcastSubscription, TagCode.Random, TagCode.Rank, TagCode.Rating, TagCode.RatingAlbum, TagCode.RelativeVolumeAdjustment, TagCode.RememberPlaybackPosition, TagCode.ReplayGainAlbum, TagCode.ReplayGainTrack, TagCode.SkipWhenShuffling, TagCode.SynchronisedLyrics, TagCode.Lyrics,
                            TagCode.TrackNo,
                            TagCode.TrackCount,
                            TagCode.ArtistTouring, TagCode.VideoKind, TagCode.TrackAndTitle, TagCode.Genres, TagCode.Artists, TagCode.ArtistsWithArtistRole, TagCode.ArtistsWithPerformerRole, TagCode.ArtistsWithGuestRole, TagCode.ArtistsWithRemixerRole,
                            TagCode.PictureDimensions,
                            TagCode.PictureCount,
                            TagCode.PictureLocation,
                            TagCode.PictureEncoding,
                            TagCode.ShowMovement,
                            TagCode.MovementNo,
                            TagCode.MovementCount,
                            TagCode.MusicianCredits,
                            TagCode.DisplayTitle,
                            TagCode.FolderName,
                            TagCode.AlbumDateAdded,
                            TagCode.AlbumLastPlayed
                            'Skip adding TextSearch support
                        Case Else
                            newField.SupportedOperations = newField.SupportedOperations Or FieldOperations.TextSearch
                    End Select
                    Select Case tagValue
                        Case TagCode.FileTickedFlag,
                            Is < CType(30, TagCode),
                            TagCode.AlbumUniqueId,
                            TagCode.KeepTracksInSequence,
                            TagCode.AlbumTrackCount,
                            TagCode.AlbumComplete,
                            TagCode.AlbumPlayed, TagCode.AlbumDuration, TagCode.ArtistTrackCount, TagCode.AlbumAndYear, TagCode.ArtistPeople, TagCode.ArtistAndTitle, TagCode.Artwork, TagCode.AlbumArtistTagged, TagCode.Category, TagCode.ComposerPeople, TagCode.CompilationFlag, TagCode.Decade, TagCode.DisableCrossfade, TagCode.DiscAndTrackNo, TagCode.EqualiserName, TagCode.FileExtension, TagCode.FilePath, TagCode.GenreCategory, TagCode.GenreSplits, TagCode.LastFmAuthorisationId, TagCode.LastFmScrobble, TagCode.HasLyrics, TagCode.OtherTags, TagCode.Playlists, TagCode.PlaybackStartTime, TagCode.PlaybackEndTime, TagCode.PodcastFlag, TagCode.PodcastSubscription, TagCode.Random, TagCode.Rank, TagCode.RatingLoveBan, TagCode.RelativeVolumeAdjustment, TagCode.RememberPlaybackPosition, TagCode.ReplayGainAlbum, TagCode.ReplayGainTrack, TagCode.SkipWhenShuffling, TagCode.SynchronisedLyrics, TagCode.TrackAndTitle, TagCode.Lyrics,
                            TagCode.Virtual1 To TagCode.Virtual5,
                            TagCode.Virtual6 To TagCode.Virtual9,
                            TagCode.Virtual10 To TagCode.Virtual16,
                            TagCode.Virtual17 To TagCode.Virtual25,
                            TagCode.ArtistTouring, TagCode.YearOnly, TagCode.VideoKind, TagCode.Artists, TagCode.ArtistsWithArtistRole, TagCode.ArtistsWithPerformerRole, TagCode.ArtistsWithGuestRole, TagCode.ArtistsWithRemixerRole,
                            TagCode.PictureDimensions,
                            TagCode.PictureCount,
                            TagCode.PictureLocation,
                            TagCode.PictureEncoding,
                            TagCode.MusicianCredits,
                            TagCode.DisplayTitle,
                            TagCode.FolderName,
                            TagCode.AlbumDateAdded,
                            TagCode.AlbumLastPlayed
                            'Skip adding Update support
                        Case Else
                            newField.SupportedOperations = newField.SupportedOperations Or FieldOperations.Update
                    End Select
                    ' Add throws if a key is already present, while the title table below silently
                    ' keeps the first field registered for a shared title.
                    fieldsByKey.Add(tagValue.ToString, newField)

                    If Not fieldsByName.ContainsKey(newField.DisplayTitle) Then fieldsByName.Add(newField.DisplayTitle, newField)

                    ' This slot is what the Get… accessors and the setters read and change.
                    fieldsByCode(CInt(tagValue)) = newField
                End If
            Next

            ' Marks SearchFields for every TextSearch field except the listed ones. This needs
            ' fieldsByKey to be complete, which is why it runs after the loop.
            For Each f As Field In GetValues(FieldOperations.TextSearch)
                Select Case f.Code
                    Case TagCode.Quality, TagCode.Tempo, TagCode.ArtistTouring, TagCode.HasLyrics,
                        TagCode.Virtual1 To TagCode.Virtual5,
                        TagCode.Virtual6 To TagCode.Virtual9,
                        TagCode.Virtual10 To TagCode.Virtual16,
                        TagCode.Virtual17 To TagCode.Virtual25,
                        TagCode.YearOnly, TagCode.AlbumAndYear, TagCode.Decade
                    Case Else
                        SearchFields(CInt(f.Code)) = True
                End Select
            Next
            ' These three are forced on no matter what the step above did. Genres has no
            ' TextSearch, and AlbumAndYear is in the exclusion list above.
            SearchFields(CInt(TagCode.AlbumAndYear)) = True
            SearchFields(CInt(TagCode.Keywords)) = True
            SearchFields(CInt(TagCode.Genres)) = True
        End Sub

        ''' <summary>
        ''' True for the listed people, mood and grouping tags and for every custom and virtual tag
        ''' range. Every other code, including None, gives False.
        ''' </summary>
        Public Shared Function IsMultiValueSplit(ByVal field As TagCode) As Boolean
            Select Case field
                Case TagCode.AlbumArtist, TagCode.OriginalArtist, TagCode.Conductor, TagCode.Lyricist, TagCode.Mood, TagCode.Occasion,
                TagCode.Grouping,
                TagCode.Custom1 To TagCode.Custom5,
                TagCode.Custom6 To TagCode.Custom9,
                TagCode.Custom10 To TagCode.Custom16,
                TagCode.Virtual1 To TagCode.Virtual5,
                TagCode.Virtual6 To TagCode.Virtual9,
                TagCode.Virtual10 To TagCode.Virtual16,
                TagCode.Virtual17 To TagCode.Virtual25
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Applies the saved field overrides to the shared Field instances. It resets first and
        ''' then applies, so running it again after the settings change does not stack old overrides
        ''' on top of new ones.
        ''' </summary>
        Public Shared Sub SetFieldOverrides()
            ' Sixteen custom slots, 0 to 15, each mapped to its tag code. All of them return to
            ' String type and Left alignment before any override runs.
            For i As Integer = 0 To 15
                Dim customTagCode As TagCode = File.Tagging.CustomTags.GetTagCode(i)
                fieldsByCode(CInt(customTagCode)).Type = DataType.String
                fieldsByCode(CInt(customTagCode)).Alignment = HorizontalAlignment.Left
            Next i

            ' Starts at index 1, so slot 0 is never touched. Empty slots are skipped.
            For i As Integer = 1 To fieldsByCode.Length - 1
                If fieldsByCode(i) IsNot Nothing Then
                    ' Only fields with the Display bit are processed, plus the entry at index 78,
                    ' which is processed whatever its operations.
                    If ((fieldsByCode(i).SupportedOperations And FieldOperations.Display) = FieldOperations.Display OrElse i = 78) Then
                        Dim currentTag As TagCode = CType(i, TagCode)
                        fieldsByCode(i).Alignment = fieldsByCode(i).OriginalAlignment
                        Select Case currentTag
                            Case TagCode.Custom1 To TagCode.Custom5,
                                TagCode.Custom6 To TagCode.Custom9,
                                TagCode.Custom10 To TagCode.Custom16,
                                TagCode.Virtual1 To TagCode.Virtual5,
                                TagCode.Virtual6 To TagCode.Virtual9,
                                TagCode.Virtual10 To TagCode.Virtual16,
                                TagCode.Virtual17 To TagCode.Virtual25
                            Case Else
                                ' For tags that are neither custom nor virtual, the title goes
                                ' back to its original. The entry keyed by the old title is
                                ' removed, whichever field that key points to.
                                If String.Compare(fieldsByCode(i).DisplayTitle, fieldsByCode(i).OriginalTitle, StringComparison.Ordinal) <> 0 Then
                                    fieldsByName.Remove(fieldsByCode(i).DisplayTitle)
                                    fieldsByCode(i).DisplayTitle = fieldsByCode(i).OriginalTitle
                                End If
                        End Select
                        ' Only the first override whose Code matches is applied, because of the
                        ' Exit For. For custom and virtual tags it sets alignment and type, and
                        ' for other tags it sets alignment and title.
                        For Each overrideEntry In TaggingSettings.MetaData.FieldOverrides
                            If overrideEntry.Code = currentTag Then
                                fieldsByCode(i).Alignment = overrideEntry.Alignment
                                Select Case currentTag
                                    Case TagCode.Custom1 To TagCode.Custom5,
                                        TagCode.Custom6 To TagCode.Custom9,
                                        TagCode.Custom10 To TagCode.Custom16,
                                        TagCode.Virtual1 To TagCode.Virtual5,
                                        TagCode.Virtual6 To TagCode.Virtual9,
                                        TagCode.Virtual10 To TagCode.Virtual16,
                                        TagCode.Virtual17 To TagCode.Virtual25
                                        fieldsByCode(i).Type = overrideEntry.Type
                                        Exit For
                                    Case Else
                                        Dim displayTitle As String = overrideEntry.DisplayTitle
                                        fieldsByCode(i).DisplayTitle = displayTitle
                                        ' If another field already owns the new title, this field
                                        ' keeps the title but can't be found by name.
                                        If Not fieldsByName.ContainsKey(displayTitle) Then fieldsByName.Add(displayTitle, fieldsByCode(i))
                                        Exit For
                                End Select
                            End If
                        Next overrideEntry
                    End If
                End If
            Next i
        End Sub

        ''' <summary>
        ''' Renames the custom tag in slot fieldIndex. Nothing happens when the new title matches
        ''' the current one exactly (case-sensitive). Otherwise the old title's entry is removed and
        ''' the new title is added only if no other field holds it yet.
        ''' </summary>
        Public Shared Sub SetCustomFieldDisplayTitle(ByVal fieldIndex As Integer, ByVal displayTitle As String)
            Dim customTagCode As Integer = CInt(File.Tagging.CustomTags.GetTagCode(fieldIndex))
            If String.Compare(displayTitle, fieldsByCode(customTagCode).DisplayTitle, StringComparison.Ordinal) <> 0 Then
                fieldsByName.Remove(fieldsByCode(customTagCode).DisplayTitle)
                fieldsByCode(customTagCode).DisplayTitle = displayTitle
                If Not fieldsByName.ContainsKey(displayTitle) Then fieldsByName.Add(displayTitle, fieldsByCode(customTagCode))
            End If
        End Sub

        ''' <summary>
        ''' Same steps as SetCustomFieldDisplayTitle, but the slot is mapped to a code through the
        ''' virtual tag table.
        ''' </summary>
        Public Shared Sub SetVirtualFieldDisplayTitle(ByVal fieldIndex As Integer, ByVal displayTitle As String)
            Dim virtualTagCode As Integer = CInt(File.Tagging.VirtualTags.GetTagCode(fieldIndex))
            If String.Compare(displayTitle, fieldsByCode(virtualTagCode).DisplayTitle, StringComparison.Ordinal) <> 0 Then
                fieldsByName.Remove(fieldsByCode(virtualTagCode).DisplayTitle)
                fieldsByCode(virtualTagCode).DisplayTitle = displayTitle
                If Not fieldsByName.ContainsKey(displayTitle) Then fieldsByName.Add(displayTitle, fieldsByCode(virtualTagCode))
            End If
        End Sub

        ''' <summary>
        ''' The Get… accessors all use the same guard. None and codes above MaxTagCode give a fixed
        ''' default, and any other code reads the shared entry directly, so the caller sees the
        ''' current, possibly overridden values.
        ''' </summary>
        Public Shared Function GetDisplayTitle(ByVal key As TagCode) As String
            If key = TagCode.None OrElse key > MaxTagCode Then
                Return noneField.DisplayTitle
            Else
                Return fieldsByCode(CInt(key)).DisplayTitle
            End If
        End Function

        Public Shared Function GetOriginalTitle(ByVal key As TagCode) As String
            If key = TagCode.None OrElse key > MaxTagCode Then
                Return ""
            Else
                Return fieldsByCode(CInt(key)).OriginalTitle
            End If
        End Function

        Public Shared Function GetAlignment(ByVal key As TagCode) As HorizontalAlignment
            If key = TagCode.None OrElse key > MaxTagCode Then
                Return HorizontalAlignment.Left
            Else
                Return fieldsByCode(CInt(key)).Alignment
            End If
        End Function

        Public Shared Function GetOriginalAlignment(ByVal key As TagCode) As HorizontalAlignment
            If key = TagCode.None OrElse key > MaxTagCode Then
                Return HorizontalAlignment.Left
            Else
                Return fieldsByCode(CInt(key)).OriginalAlignment
            End If
        End Function

        Public Shared Function GetDataType(ByVal key As TagCode) As DataType
            If key = TagCode.None OrElse key > MaxTagCode Then
                Return DataType.String
            Else
                Return fieldsByCode(CInt(key)).Type
            End If
        End Function

        ''' <summary>
        ''' Returns a clone for a valid, filled code. Codes at or below None, codes above MaxTagCode
        ''' and empty slots all return the shared noneField instead.
        ''' </summary>
        Public Shared Function GetValue(ByVal key As TagCode) As Field
            If key <= TagCode.None OrElse key > MaxTagCode OrElse fieldsByCode(CInt(key)) Is Nothing Then
                Return noneField
            Else
                Return fieldsByCode(CInt(key)).Clone
            End If
        End Function

        ''' <summary>
        ''' Byte overload. The guard compares the byte with TagCode.None and MaxTagCode, and unlike
        ''' the TagCode overload it does not check for an empty slot.
        ''' </summary>
        Public Shared Function GetValue(ByVal key As Byte) As Field
            If key = TagCode.None OrElse key > MaxTagCode Then
                Return noneField
            Else
                Return fieldsByCode(key).Clone
            End If
        End Function

        ''' <summary>
        ''' Returns clones of the fields that support operation, sorted by current title when
        ''' naturalOrder is True and by original title when it is False. For combined flags every
        ''' bit must be present, so Display Or Update matches only fields that have both.
        ''' </summary>
        Public Shared Function GetValues(ByVal operation As FieldOperations, Optional ByVal naturalOrder As Boolean = True) As List(Of Field)
            Dim result As New List(Of Field)

            ' The constructor never sets the FilterBrowse bit on any field, so browse columns come
            ' from this fixed list plus all custom and virtual tag codes, each resolved through
            ' GetValue.
            If operation = FieldOperations.FilterBrowse Then
                Dim sourceTagCodes As New List(Of TagCode)(New TagCode() {TagCode.Album, TagCode.AlbumAndYear, TagCode.Artist, TagCode.ArtistsWithPerformerRole, TagCode.AlbumArtist, TagCode.Comment, TagCode.Composer, TagCode.Conductor, TagCode.FileDateAdded, TagCode.Decade, TagCode.FolderName, TagCode.Genre, TagCode.GenreCategory, TagCode.Grouping, TagCode.Lyricist, TagCode.Mood, TagCode.Occasion, TagCode.Publisher, TagCode.Rating, TagCode.RatingAlbum, TagCode.Keywords, TagCode.Quality, TagCode.Tempo, TagCode.Work, TagCode.Year, TagCode.YearOnly})
                sourceTagCodes.AddRange(File.Tagging.CustomTags.AllTagCodes)
                sourceTagCodes.AddRange(File.Tagging.VirtualTags.AllTagCodes)
                For Each code As TagCode In sourceTagCodes
                    result.Add(GetValue(code))
                Next code
            Else
                For Each fieldItem As Field In fieldsByKey.Values
                    If (fieldItem.SupportedOperations And operation) = operation Then
                        ' ArtistTouring is offered only while the concerts cache refresh setting
                        ' is on.
                        If fieldItem.Code <> TagCode.ArtistTouring OrElse ServicesConfiguration.Concerts.RefreshCache Then
                            fieldItem = fieldItem.Clone
                            ' The new title is set on the clone only, so the shared FileTickedFlag
                            ' entry keeps its own title.
                            If operation = FieldOperations.FilterSearch AndAlso fieldItem.Code = TagCode.FileTickedFlag Then fieldItem.DisplayTitle = Localisation.GetTranslation("Main.msg.TickedM", "Ticked")
                            result.Add(fieldItem)
                        End If
                    End If
                Next
            End If

            result.Sort(New FieldComparer(naturalOrder))
            Return result
        End Function

        ''' <summary>
        ''' Sorts in place by current display title, the same order GetValues uses by default.
        ''' </summary>
        Public Shared Sub SortFields(ByVal fieldList As List(Of Field))
            fieldList.Sort(New FieldComparer(True))
        End Sub

        ''' <summary>
        ''' Accepts an enum member name first and then a display title, both ignoring case, and maps
        ''' a match through the custom tag remapping. The literal "None" gives TagCode.None. On
        ''' failure it returns False and leaves value unchanged.
        ''' </summary>
        Public Shared Function TryParse(ByVal s As String, ByRef value As TagCode) As Boolean
            Dim foundField As Field = Nothing
            If fieldsByKey.TryGetValue(s, foundField) Then
                value = File.Tagging.CustomTags.GetRemappedTag(CByte(foundField.Code))
                Return True
            ElseIf fieldsByName.TryGetValue(s, foundField) Then
                value = File.Tagging.CustomTags.GetRemappedTag(CByte(foundField.Code))
                Return True
            ElseIf String.Compare(s, "None", StringComparison.OrdinalIgnoreCase) = 0 Then
                value = TagCode.None
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Has 256 flags indexed by numeric tag code, so any Byte-sized code can be looked up. The
        ''' shared constructor sets the True entries.
        ''' </summary>
        Public Shared ReadOnly SearchFields() As Boolean = New Boolean(255) {}
    End Class

    ''' <summary>
    ''' Orders fields by DisplayTitle when naturalOrder is True and by OriginalTitle when it is
    ''' False, using Win32.StrCmpLogicalW for the comparison.
    ''' </summary>
    Friend NotInheritable Class FieldComparer
        Inherits Comparer(Of Field)

        Public Sub New(ByVal naturalOrder As Boolean)
            Me.naturalOrder = naturalOrder
        End Sub

        Public Overrides Function Compare(ByVal field1 As Field, ByVal field2 As Field) As Integer
            If naturalOrder Then
                Return Win32.StrCmpLogicalW(field1.DisplayTitle, field2.DisplayTitle)
            Else
                Return Win32.StrCmpLogicalW(field1.OriginalTitle, field2.OriginalTitle)
            End If
        End Function

        ''' <summary>
        ''' Fixed at construction and chooses which title Compare reads.
        ''' </summary>
        Private naturalOrder As Boolean
    End Class
End Namespace
