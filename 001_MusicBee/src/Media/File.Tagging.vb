Imports System.IO

Namespace Media

  Partial Friend NotInheritable Class File

    ''' <summary>
    ''' How tags map between the library's codes and the fields of each tag format, the custom and
    ''' virtual tag slots, and the reading and writing of tags through TagLibSharp.
    ''' </summary>
    Friend NotInheritable Class Tagging

      ''' <summary>
      ''' Every member is Shared; the private constructor stops instances from being created.
      ''' </summary>
      Private Sub New()
      End Sub

      ''' <summary>
      ''' Raised whenever the custom or virtual tag definitions change, so computed values are
      ''' rebuilt.
      ''' </summary>
      Public Shared CustomTagsVerison As Integer = 1

      ''' <summary>
      ''' The separator between the role and name values of a credit list.
      ''' </summary>
      Private Shared ReadOnly nullSeparator As Char() = {ChrW(0)}
      ''' <summary>
      ''' Several values of one field are joined with this text and split on it again. Split also
      ''' accepts NUL, so a NUL-separated value is split the same way. For example {"A","B"} is
      ''' joined to "A; B".
      ''' </summary>
      Private Const multiValueSeparator As String = "; "

#Region " Reading "

      ''' <summary>
      ''' The tags of a file as code and value pairs, with the rating and the embedded pictures
      ''' going to the file itself.
      ''' </summary>
      Friend Shared Sub ReadTags(ByVal tagFile As TagLib.File, ByVal format As FileTagFormats, ByVal tags As List(Of TagCodeValuePair), ByVal file As MediaFile)
        Dim tag As TagLib.Tag = tagFile.Tag
        ' Standard codes are read first. Null or empty values add no pair, so a field that is not
        ' tagged leaves no entry in the list.
        For Each code As TagCode In StandardCodes
          Dim value As String = GetStandardValue(tagFile, tag, code, format)
          ' The artists of the splitter are kept as one name a value, read back NUL-ended.
          If code = TagCode.ArtistPeople AndAlso Not String.IsNullOrEmpty(value) Then value = value.Replace(multiValueSeparator, ChrW(0)).TrimEnd(ChrW(0)) & ChrW(0)
          ' Example for ArtistPeople: "A; B; " becomes "A" NUL "B" NUL. The separator is replaced,
          ' TrimEnd drops the trailing NULs, and one NUL is appended, so there is exactly one
          ' terminator however the source ended.
          If Not String.IsNullOrEmpty(value) Then tags.Add(New TagCodeValuePair(code, value))
        Next
        ' Lyrics are added under HasLyrics, with the text as the value. The Lyrics code itself is
        ' read from the file through GetTagValue.
        Dim lyrics As String = tag.Lyrics
        If Not String.IsNullOrEmpty(lyrics) Then tags.Add(New TagCodeValuePair(TagCode.HasLyrics, lyrics))
        ' Slots are matched by index to CustomTags.GetTagCode. Slots with no mapping (Nothing) are
        ' skipped, which includes indexes 20 to 25, because ConfigureAssignedTags leaves them
        ' unset.
        For index As Integer = 0 To CustomTags.AssignedTagMapping.Length - 1
          Dim mapping As CustomTagMapping = CustomTags.AssignedTagMapping(index)
          If mapping Is Nothing Then Continue For
          Dim value As String = GetFieldValue(tagFile, CustomTags.GetFieldName(mapping, format), format)
          If Not String.IsNullOrEmpty(value) Then tags.Add(New TagCodeValuePair(CustomTags.GetTagCode(index), value))
        Next
        ' ReadRating returns -1 for "no rating", so a file with no rating tag keeps the rating it
        ' already has.
        Dim rating As Integer = ReadRating(tagFile, format)
        If rating >= 0 Then file.Rating = rating
        ' The first tag kind found decides the version (see GetTagVersion).
        file.TagVersion = GetTagVersion(tagFile)
        ' Only a description of each embedded picture is recorded, with location EmbedInFile and
        ' an empty Url. The image bytes are not copied here; ToPicture builds a full Picture from
        ' a TagLib picture when one is needed.
        For Each picture As TagLib.IPicture In tag.Pictures
          file.Artwork.Add(New PictureInformation(ToPictureCategory(picture.Type), picture.Description, PictureLocations.EmbedInFile, Url.Empty, Nothing))
        Next
      End Sub

      ''' <summary>
      ''' Reads one code straight from the file. Lyrics and synchronised lyrics are handled
      ''' specially, custom slots go through their mapping, and everything else is read as
      ''' GetStandardValue reads it. Absent values return "" rather than Nothing.
      ''' </summary>
      Friend Shared Function GetTagValue(ByVal tagFile As TagLib.File, ByVal code As TagCode, ByVal format As FileTagFormats) As String
        Select Case code
          Case TagCode.Lyrics, TagCode.SynchronisedLyrics
            If code = TagCode.SynchronisedLyrics Then
              ' Synchronised lyrics exist only as SYLT frames, so a file with no ID3v2 tag has
              ' none.
              Dim id3 As TagLib.Id3v2.Tag = TryCast(tagFile.GetTag(TagLib.TagTypes.Id3v2, False), TagLib.Id3v2.Tag)
              If id3 Is Nothing Then Return ""
              ' Only the first SYLT frame counts, because the loop returns during its first pass.
              For Each frame As TagLib.Id3v2.SynchronisedLyricsFrame In id3.GetFrames(Of TagLib.Id3v2.SynchronisedLyricsFrame)()
                Dim text As New Text.StringBuilder()
                For Each line As TagLib.Id3v2.SynchedText In frame.Text
                  ' Each line becomes "[mm:ss.fff]text". For example, Time 83456 ms gives
                  ' 83456\60000=1, (83456\1000) Mod 60=23 and 83456 Mod 1000=456, so
                  ' "[01:23.456]text". Minutes above 99 print all their digits.
                  text.AppendFormat("[{0:00}:{1:00}.{2:000}]{3}", line.Time \ 60000, (line.Time \ 1000) Mod 60, line.Time Mod 1000, line.Text).AppendLine()
                Next
                Return text.ToString()
              Next
              Return ""
            End If
            ' Plain lyrics come from TagLib's common tag whatever the format, so COMM and USLT
            ' need no field mapping here.
            Return If(tagFile.Tag.Lyrics, "")
          Case Else
            ' For a custom code whose slot is unassigned, this returns "" and does not fall
            ' through to the standard lookup.
            Dim index As Integer = CustomTags.GetTagIndex(code)
            If index <> -1 Then
              Dim mapping As CustomTagMapping = CustomTags.AssignedTagMapping(index)
              Return If(mapping Is Nothing, "", GetFieldValue(tagFile, CustomTags.GetFieldName(mapping, format), format))
            End If
            ' GetStandardValue can return Nothing; the If turns that into "" so this method never
            ' returns Nothing.
            Return If(GetStandardValue(tagFile, tagFile.Tag, code, format), "")
        End Select
      End Function

      ''' <summary>
      ''' The codes every tag format holds, read and written through TagLib's common tag.
      ''' </summary>
      Friend Shared ReadOnly StandardCodes As TagCode() = {TagCode.Title, TagCode.Artist, TagCode.AlbumArtist, TagCode.Album, TagCode.Year, TagCode.Genre, TagCode.Composer, TagCode.Comment, TagCode.TrackNo, TagCode.TrackCount, TagCode.DiscNo, TagCode.DiscCount, TagCode.Grouping, TagCode.BeatsPerMin, TagCode.Conductor, TagCode.Publisher, TagCode.SortTitle, TagCode.SortAlbum, TagCode.SortArtist, TagCode.SortAlbumArtist, TagCode.SortComposer, TagCode.CompilationFlag, TagCode.ArtistPeople, TagCode.Encoder, TagCode.Mood, TagCode.Language, TagCode.OriginalArtist, TagCode.OriginalAlbum, TagCode.OriginalYear}

      ''' <summary>
      ''' Returns Nothing for a missing or empty array, so "no values" looks the same as an absent
      ''' field. For example {"Rock","Pop"} gives "Rock; Pop".
      ''' </summary>
      Private Shared Function Join(ByVal values As String()) As String
        If values Is Nothing OrElse values.Length = 0 Then Return Nothing
        Return String.Join(multiValueSeparator, values)
      End Function

      ''' <summary>
      ''' Splits on "; " and on NUL and drops empty pieces: both "A; B" and "A" NUL "B" NUL give
      ''' {"A","B"}. "A;B" has no space after the semicolon, so it stays one value. Null or empty
      ''' gives an empty array.
      ''' </summary>
      Private Shared Function Split(ByVal value As String) As String()
        If String.IsNullOrEmpty(value) Then Return New String() {}
        Return value.Split(New String() {multiValueSeparator, ChrW(0)}, StringSplitOptions.RemoveEmptyEntries)
      End Function

      ''' <summary>
      ''' TagLib uses 0 for a number that is not set, so 0 reads as Nothing rather than "0".
      ''' </summary>
      Private Shared Function NumberText(ByVal value As UInteger) As String
        Return If(value = 0, Nothing, value.ToString())
      End Function

      ''' <summary>
      ''' Each case uses a typed property of TagLib's common tag where one exists. Multi-value
      ''' properties are joined with "; ".
      ''' </summary>
      Private Shared Function GetStandardValue(ByVal tagFile As TagLib.File, ByVal tag As TagLib.Tag, ByVal code As TagCode, ByVal format As FileTagFormats) As String
        Select Case code
          Case TagCode.Title : Return tag.Title
          Case TagCode.Artist
            ' A wave file's RIFF INFO chunk holds the artist in IART, which TagLib reads as the
            ' album artist (its performers are ISTR): with no performer tagged, IART is the artist.
            Dim info As TagLib.Riff.InfoTag = TryCast(tagFile.GetTag(TagLib.TagTypes.RiffInfo, False), TagLib.Riff.InfoTag)
            If tag.Performers.Length = 0 AndAlso info IsNot Nothing Then Return Join(info.GetValuesAsStrings(TagLib.ByteVector.FromString("IART", TagLib.StringType.Latin1)))
            Return Join(tag.Performers)
          Case TagCode.AlbumArtist : Return Join(tag.AlbumArtists)
          Case TagCode.Album : Return tag.Album
          ' The full date text is preferred: first ID3v2 TDRC, then Vorbis DATE, and only then the
          ' numeric year. This way "2001-05-12" is read back whole rather than as 2001.
          Case TagCode.Year
            Dim id3 As TagLib.Id3v2.Tag = TryCast(tagFile.GetTag(TagLib.TagTypes.Id3v2, False), TagLib.Id3v2.Tag)
            If id3 IsNot Nothing Then
              Dim text As String = id3.GetTextAsString(TagLib.ByteVector.FromString("TDRC", TagLib.StringType.Latin1))
              If Not String.IsNullOrEmpty(text) Then Return text
            End If
            Dim xiph As TagLib.Ogg.XiphComment = TryCast(tagFile.GetTag(TagLib.TagTypes.Xiph, False), TagLib.Ogg.XiphComment)
            If xiph IsNot Nothing AndAlso Not String.IsNullOrEmpty(xiph.GetFirstField("DATE")) Then Return xiph.GetFirstField("DATE")
            Return NumberText(tag.Year)
          Case TagCode.Genre : Return Join(tag.Genres)
          Case TagCode.Composer : Return Join(tag.Composers)
          Case TagCode.Comment : Return tag.Comment
          Case TagCode.TrackNo : Return NumberText(tag.Track)
          Case TagCode.TrackCount : Return NumberText(tag.TrackCount)
          Case TagCode.DiscNo : Return NumberText(tag.Disc)
          Case TagCode.DiscCount : Return NumberText(tag.DiscCount)
          Case TagCode.Grouping : Return tag.Grouping
          Case TagCode.BeatsPerMin : Return NumberText(tag.BeatsPerMinute)
          Case TagCode.Conductor : Return tag.Conductor
          Case TagCode.Publisher : Return tag.Publisher
          Case TagCode.SortTitle : Return tag.TitleSort
          Case TagCode.SortAlbum : Return tag.AlbumSort
          Case TagCode.SortArtist : Return Join(tag.PerformersSort)
          Case TagCode.SortAlbumArtist : Return Join(tag.AlbumArtistsSort)
          Case TagCode.SortComposer : Return Join(tag.ComposersSort)
          ' Returns "1" or Nothing, so a file that is not a compilation adds no pair in ReadTags.
          Case TagCode.CompilationFlag : Return If(IsCompilation(tagFile), "1", Nothing)
          Case Else
            ' Codes without a typed property (Encoder, Mood, Language, the Original ones,
            ' ArtistPeople, Lyricist and so on) are read from the field the format's mapping
            ' names. If the mapping has no entry, the name is Nothing and GetFieldValue returns
            ' Nothing.
            Return GetFieldValue(tagFile, GetFieldName(code, format), format)
        End Select
      End Function

      ''' <summary>
      ''' Tag kinds are checked in a fixed order and the first one present decides. An ID3v2 tag
      ''' answers even when an APE tag is also in the file. The Xiph and APE fields count only when
      ''' they are exactly "1".
      ''' </summary>
      Private Shared Function IsCompilation(ByVal tagFile As TagLib.File) As Boolean
        Dim id3 As TagLib.Id3v2.Tag = TryCast(tagFile.GetTag(TagLib.TagTypes.Id3v2, False), TagLib.Id3v2.Tag)
        If id3 IsNot Nothing Then Return id3.IsCompilation
        Dim apple As TagLib.Mpeg4.AppleTag = TryCast(tagFile.GetTag(TagLib.TagTypes.Apple, False), TagLib.Mpeg4.AppleTag)
        If apple IsNot Nothing Then Return apple.IsCompilation
        Dim xiph As TagLib.Ogg.XiphComment = TryCast(tagFile.GetTag(TagLib.TagTypes.Xiph, False), TagLib.Ogg.XiphComment)
        If xiph IsNot Nothing Then Return xiph.GetFirstField("COMPILATION") = "1"
        Dim ape As TagLib.Ape.Tag = TryCast(tagFile.GetTag(TagLib.TagTypes.Ape, False), TagLib.Ape.Tag)
        If ape IsNot Nothing AndAlso ape.GetItem("Compilation") IsNot Nothing Then Return ape.GetItem("Compilation").ToString() = "1"
        Return False
      End Function

      ''' <summary>
      ''' The field a code is kept in by the file's own tag format, from the format's mapping.
      ''' </summary>
      Private Shared Function GetFieldName(ByVal code As TagCode, ByVal format As FileTagFormats) As String
        ' The first matching entry wins. The Id3 mapping lists Year under both TDRC and TYER, so
        ' Year resolves to TDRC.
        For Each pair As TagValuePair In GetFormatMapping(format)
          If pair.Code = code Then Return pair.Name
        Next
        Return Nothing
      End Function

      ''' <summary>
      ''' Wave and Aiff share the Id3 mapping. Every format not listed, APE included, uses the ApeV2
      ''' mapping.
      ''' </summary>
      Private Shared Function GetFormatMapping(ByVal format As FileTagFormats) As List(Of TagValuePair)
        Select Case format
          Case FileTagFormats.Id3, FileTagFormats.Wave, FileTagFormats.Aiff : Return Id3.GetTagMapping()
          Case FileTagFormats.Mpeg4 : Return Mpeg.GetTagMapping()
          Case FileTagFormats.VorbisComment : Return VorbisComments.GetTagMapping()
          Case FileTagFormats.Wma : Return Wma.GetTagMapping()
          Case Else : Return ApeV2.GetTagMapping()
        End Select
      End Function

      ''' <summary>
      ''' A field of the file's own tag format by its name: an ID3v2 frame (TXXX/description for
      ''' user frames), a Vorbis comment, an APE item, an iTunes "----" box or an ASF attribute.
      ''' </summary>
      Friend Shared Function GetFieldValue(ByVal tagFile As TagLib.File, ByVal name As String, ByVal format As FileTagFormats) As String
        ' An empty name (a code the format does not map) returns Nothing without looking at the
        ' file.
        If String.IsNullOrEmpty(name) Then Return Nothing
        Select Case format
          Case FileTagFormats.Id3, FileTagFormats.Wave, FileTagFormats.Aiff
            ' GetTag with False only looks up an existing tag, so reading never adds a tag to the
            ' file.
            Dim id3 As TagLib.Id3v2.Tag = TryCast(tagFile.GetTag(TagLib.TagTypes.Id3v2, False), TagLib.Id3v2.Tag)
            If id3 Is Nothing Then Return Nothing
            ' The prefix is matched without regard to case. The text after "TXXX/" is the
            ' description of the user frame: "TXXX/ARTISTS" looks up the frame described ARTISTS.
            If name.StartsWith("TXXX/", StringComparison.OrdinalIgnoreCase) Then
              Dim frame As TagLib.Id3v2.UserTextInformationFrame = TagLib.Id3v2.UserTextInformationFrame.Get(id3, name.Substring(5), False)
              Return If(frame Is Nothing, Nothing, String.Join(multiValueSeparator, frame.Text))
            End If
            ' Other ID3 names are read only when they are four characters starting with T (text
            ' frames). Names such as COMM, USLT or POPM return Nothing here.
            If name.Length = 4 AndAlso name.StartsWith("T", StringComparison.Ordinal) Then Return id3.GetTextAsString(TagLib.ByteVector.FromString(name, TagLib.StringType.Latin1))
            Return Nothing
          Case FileTagFormats.VorbisComment
            Dim xiph As TagLib.Ogg.XiphComment = TryCast(tagFile.GetTag(TagLib.TagTypes.Xiph, False), TagLib.Ogg.XiphComment)
            Return If(xiph Is Nothing, Nothing, Join(xiph.GetField(name)))
          Case FileTagFormats.Mpeg4
            Dim apple As TagLib.Mpeg4.AppleTag = TryCast(tagFile.GetTag(TagLib.TagTypes.Apple, False), TagLib.Mpeg4.AppleTag)
            If apple Is Nothing Then Return Nothing
            ' A free-form name "----:mean:name" splits on ':'. For example
            ' "----:com.apple.iTunes:MOOD" gives mean com.apple.iTunes and name MOOD. Any text
            ' after a third colon is not used.
            If name.StartsWith("----:", StringComparison.Ordinal) Then
              Dim parts As String() = name.Split(":"c)
              Return apple.GetDashBox(parts(1), parts(2))
            End If
            ' Other names are atom codes. Latin-1 encoding turns ChrW(169) into the single byte
            ' that the atom names start with.
            Return Join(apple.GetText(TagLib.ByteVector.FromString(name, TagLib.StringType.Latin1)))
          Case FileTagFormats.Wma
            Dim asf As TagLib.Asf.Tag = TryCast(tagFile.GetTag(TagLib.TagTypes.Asf, False), TagLib.Asf.Tag)
            Return If(asf Is Nothing, Nothing, asf.GetDescriptorString(name))
          Case Else
            Dim ape As TagLib.Ape.Tag = TryCast(tagFile.GetTag(TagLib.TagTypes.Ape, False), TagLib.Ape.Tag)
            ' GetItem returns Nothing for a missing key, so it is checked before ToStringArray is
            ' called.
            If ape Is Nothing OrElse ape.GetItem(name) Is Nothing Then Return Nothing
            Return Join(ape.GetItem(name).ToStringArray())
        End Select
      End Function

      ''' <summary>
      ''' Tag kinds are tested in a fixed order and the first one present decides, ID3v2 first. A
      ''' file carrying only an ID3v1 tag reports Id3v1; a file with no tag reports None.
      ''' </summary>
      Private Shared Function GetTagVersion(ByVal tagFile As TagLib.File) As TagFormat
        Dim id3 As TagLib.Id3v2.Tag = TryCast(tagFile.GetTag(TagLib.TagTypes.Id3v2, False), TagLib.Id3v2.Tag)
        If id3 IsNot Nothing Then
          ' ID3v2 versions other than 2 and 3 are all reported as 2.4.
          Select Case id3.Version
            Case 2 : Return TagFormat.Id3v22
            Case 3 : Return TagFormat.Id3v23
            Case Else : Return TagFormat.Id3V24
          End Select
        End If
        If tagFile.GetTag(TagLib.TagTypes.Ape, False) IsNot Nothing Then Return TagFormat.Ape2
        If tagFile.GetTag(TagLib.TagTypes.Xiph, False) IsNot Nothing Then Return TagFormat.VorbisComments
        If tagFile.GetTag(TagLib.TagTypes.Apple, False) IsNot Nothing Then Return TagFormat.MpegAac
        If tagFile.GetTag(TagLib.TagTypes.Asf, False) IsNot Nothing Then Return TagFormat.Wma
        If tagFile.GetTag(TagLib.TagTypes.Id3v1, False) IsNot Nothing Then Return TagFormat.Id3v1
        Return TagFormat.None
      End Function

      ''' <summary>
      ''' The rating as 0 to 100, -1 when the file holds none. ID3v2 keeps it as 0 to 255 in a
      ''' popularimeter frame, the other formats as 0 to 100 in a RATING field.
      ''' </summary>
      Private Shared Function ReadRating(ByVal tagFile As TagLib.File, ByVal format As FileTagFormats) As Integer
        ' When the file has an ID3v2 tag, only its first popularimeter frame is used and no RATING
        ' field is read. A frame rating of 0 reads as no rating.
        Dim id3 As TagLib.Id3v2.Tag = TryCast(tagFile.GetTag(TagLib.TagTypes.Id3v2, False), TagLib.Id3v2.Tag)
        If id3 IsNot Nothing Then
          For Each frame As TagLib.Id3v2.PopularimeterFrame In id3.GetFrames(Of TagLib.Id3v2.PopularimeterFrame)()
            If frame.Rating = 0 Then Return -1
            ' Scales 0–255 to 0–100. For example 196 gives round(196·100/255) = round(76.86) = 77.
            Return CInt(Math.Round(frame.Rating * 100 / 255.0))
          Next
          Return -1
        End If
        Dim value As Integer
        ' Other formats parse the RATING field as an integer. A missing or non-numeric value gives
        ' -1; a parsed number is returned as it stands.
        If Integer.TryParse(GetFieldValue(tagFile, "RATING", format), value) Then Return value
        Return -1
      End Function

#End Region

#Region " Writing "

      ''' <summary>
      ''' Creates the file's own tag when the file has none yet, so the values have a place.
      ''' </summary>
      Friend Shared Sub EnsureTag(ByVal tagFile As TagLib.File, ByVal format As FileTagFormats)
        ' GetTag with True creates the tag when it is missing, and its return value is not needed.
        ' For formats not listed, nothing is created.
        Select Case format
          Case FileTagFormats.Id3, FileTagFormats.Wave, FileTagFormats.Aiff : tagFile.GetTag(TagLib.TagTypes.Id3v2, True)
          Case FileTagFormats.VorbisComment : tagFile.GetTag(TagLib.TagTypes.Xiph, True)
          Case FileTagFormats.Mpeg4 : tagFile.GetTag(TagLib.TagTypes.Apple, True)
          Case FileTagFormats.Wma : tagFile.GetTag(TagLib.TagTypes.Asf, True)
          Case FileTagFormats.Ape : tagFile.GetTag(TagLib.TagTypes.Ape, True)
        End Select
      End Sub

      ''' <summary>
      ''' Every standard code is written. A code the file holds no value for reaches
      ''' SetStandardValue as "" and clears that field in the tag.
      ''' </summary>
      Friend Shared Sub WriteTags(ByVal tagFile As TagLib.File, ByVal file As MediaFile, ByVal format As FileTagFormats)
        EnsureTag(tagFile, format)
        Dim tag As TagLib.Tag = tagFile.Tag
        For Each code As TagCode In StandardCodes
          SetStandardValue(tagFile, tag, code, GetValueToWrite(file, code), format)
        Next
        ' Lyrics are written only when the file has them cached, so lyrics that were never loaded
        ' stay in the file untouched.
        If file.IsLyricsCached Then SetStandardValue(tagFile, tag, TagCode.Lyrics, file.GetRawTag(TagCode.Lyrics), format)
        ' The SYLT frame is written only for plain ID3 files, not for Wave or Aiff, even though
        ' those keep ID3v2 tags too.
        If file.IsLyricsCached AndAlso format = FileTagFormats.Id3 Then WriteSynchronisedLyrics(tagFile, file.GetRawTag(TagCode.SynchronisedLyrics))
        For index As Integer = 0 To CustomTags.AssignedTagMapping.Length - 1
          Dim mapping As CustomTagMapping = CustomTags.AssignedTagMapping(index)
          ' file.CustomTags is indexed the same way as AssignedTagMapping, so each slot's value
          ' goes to the field of its own mapping. Unassigned slots write nothing.
          If mapping IsNot Nothing Then SetFieldValue(tagFile, CustomTags.GetFieldName(mapping, format), file.CustomTags(index), format)
        Next
        ' The rating is written last; a negative rating removes it (see WriteRating).
        WriteRating(tagFile, file.Rating, format)
      End Sub

      ''' <summary>
      ''' The value the file holds for a code, as tagged: the album artist as tagged (not the
      ''' artist it falls back to), the stored sort names (not the computed ones).
      ''' </summary>
      Private Shared Function GetValueToWrite(ByVal file As MediaFile, ByVal code As TagCode) As String
        ' Only these codes use the file's normal value. Every other code uses the raw stored tag,
        ' so values the library computes are not written back.
        Select Case code
          Case TagCode.Title, TagCode.Artist, TagCode.Album, TagCode.Year, TagCode.Genre, TagCode.TrackNo, TagCode.DiscNo
            Return file(code)
          Case TagCode.AlbumArtist
            Return file(TagCode.AlbumArtistTagged)
          Case TagCode.CompilationFlag
            ' "" rather than "0", so that SetStandardValue clears the flag.
            Return If(file.IsCompilation, "1", "")
          Case Else
            Return file.GetRawTag(code)
        End Select
      End Function

      ''' <summary>
      ''' Parses the part before any slash and trims it: "3/12" gives 3 and " 7 " gives 7. Nothing,
      ''' empty or non-numeric text gives 0, which NumberText reads back as no value.
      ''' </summary>
      Private Shared Function ToNumber(ByVal value As String) As UInteger
        Dim number As UInteger
        If value Is Nothing Then Return 0
        Dim slash As Integer = value.IndexOf("/"c)
        If slash <> -1 Then value = value.Substring(0, slash)
        Return If(UInteger.TryParse(value.Trim(), number), number, 0UI)
      End Function

      Private Shared Sub SetStandardValue(ByVal tagFile As TagLib.File, ByVal tag As TagLib.Tag, ByVal code As TagCode, ByVal value As String, ByVal format As FileTagFormats)
        ' Empty strings become Nothing here, so each setter below clears its field instead of
        ' writing an empty value.
        If value IsNot Nothing AndAlso value.Length = 0 Then value = Nothing
        Select Case code
          Case TagCode.Title : tag.Title = value
          Case TagCode.Artist : tag.Performers = Split(value)
          Case TagCode.AlbumArtist : tag.AlbumArtists = Split(value)
          Case TagCode.Album : tag.Album = value
          Case TagCode.Year
            ' tag.Year takes the first four characters: "2001-05-12" gives 2001. A value shorter
            ' than four goes in whole, so "99" gives 99. The full text then goes to Vorbis DATE
            ' and, for ID3v2.4 only, to TDRC, where GetStandardValue reads it back.
            tag.Year = ToNumber(If(value Is Nothing OrElse value.Length < 4, value, value.Substring(0, 4)))
            Dim xiph As TagLib.Ogg.XiphComment = TryCast(tagFile.GetTag(TagLib.TagTypes.Xiph, False), TagLib.Ogg.XiphComment)
            If xiph IsNot Nothing AndAlso value IsNot Nothing Then xiph.SetField("DATE", value)
            Dim id3 As TagLib.Id3v2.Tag = TryCast(tagFile.GetTag(TagLib.TagTypes.Id3v2, False), TagLib.Id3v2.Tag)
            If id3 IsNot Nothing AndAlso value IsNot Nothing AndAlso id3.Version >= 4 Then id3.SetTextFrame(TagLib.ByteVector.FromString("TDRC", TagLib.StringType.Latin1), value)
          Case TagCode.Genre : tag.Genres = Split(value)
          Case TagCode.Composer : tag.Composers = Split(value)
          Case TagCode.Comment : tag.Comment = value
          Case TagCode.TrackNo : tag.Track = ToNumber(value)
          Case TagCode.TrackCount : tag.TrackCount = ToNumber(value)
          Case TagCode.DiscNo : tag.Disc = ToNumber(value)
          Case TagCode.DiscCount : tag.DiscCount = ToNumber(value)
          Case TagCode.Grouping : tag.Grouping = value
          Case TagCode.BeatsPerMin : tag.BeatsPerMinute = ToNumber(value)
          Case TagCode.Conductor : tag.Conductor = value
          Case TagCode.Publisher : tag.Publisher = value
          Case TagCode.SortTitle : tag.TitleSort = value
          Case TagCode.SortAlbum : tag.AlbumSort = value
          Case TagCode.SortArtist : tag.PerformersSort = Split(value)
          Case TagCode.SortAlbumArtist : tag.AlbumArtistsSort = Split(value)
          Case TagCode.SortComposer : tag.ComposersSort = Split(value)
          Case TagCode.Lyrics : tag.Lyrics = value
          Case TagCode.CompilationFlag
            Dim id3 As TagLib.Id3v2.Tag = TryCast(tagFile.GetTag(TagLib.TagTypes.Id3v2, False), TagLib.Id3v2.Tag)
            ' ID3v2 and MP4 use TagLib's compilation property. Vorbis and APE keep a field of
            ' their own, which SetFieldValue removes when the value is Nothing.
            If id3 IsNot Nothing Then id3.IsCompilation = (value = "1")
            Dim apple As TagLib.Mpeg4.AppleTag = TryCast(tagFile.GetTag(TagLib.TagTypes.Apple, False), TagLib.Mpeg4.AppleTag)
            If apple IsNot Nothing Then apple.IsCompilation = (value = "1")
            If format = FileTagFormats.VorbisComment OrElse format = FileTagFormats.Ape Then SetFieldValue(tagFile, If(format = FileTagFormats.Ape, "Compilation", "COMPILATION"), value, format)
          Case Else
            ' Codes without a typed property are written to the field the format's mapping names.
            ' If the mapping has none, the name is Nothing and SetFieldValue does nothing.
            SetFieldValue(tagFile, GetFieldName(code, format), value, format)
        End Select
      End Sub

      ''' <summary>
      ''' Unlike the reader, this passes True to GetTag, so writing a field creates the format's tag
      ''' if it is missing. A value of Nothing or "" removes the field.
      ''' </summary>
      Friend Shared Sub SetFieldValue(ByVal tagFile As TagLib.File, ByVal name As String, ByVal value As String, ByVal format As FileTagFormats)
        If String.IsNullOrEmpty(name) Then Return
        If value IsNot Nothing AndAlso value.Length = 0 Then value = Nothing
        Select Case format
          Case FileTagFormats.Id3, FileTagFormats.Wave, FileTagFormats.Aiff
            Dim id3 As TagLib.Id3v2.Tag = TryCast(tagFile.GetTag(TagLib.TagTypes.Id3v2, True), TagLib.Id3v2.Tag)
            If id3 Is Nothing Then Return
            If name.StartsWith("TXXX/", StringComparison.OrdinalIgnoreCase) Then
              ' The user frame is created only when there is a value to store. When clearing a
              ' frame that does not exist, Get returns Nothing and nothing changes.
              Dim frame As TagLib.Id3v2.UserTextInformationFrame = TagLib.Id3v2.UserTextInformationFrame.Get(id3, name.Substring(5), value IsNot Nothing)
              If frame Is Nothing Then Return
              If value Is Nothing Then id3.RemoveFrame(frame) Else frame.Text = Split(value)
            ElseIf name.Length = 4 AndAlso name.StartsWith("T", StringComparison.Ordinal) Then
              ' ID3 names that are not four-character T frames are ignored when writing, just as
              ' GetFieldValue ignores them when reading.
              id3.SetTextFrame(TagLib.ByteVector.FromString(name, TagLib.StringType.Latin1), Split(value))
            End If
          Case FileTagFormats.VorbisComment
            Dim xiph As TagLib.Ogg.XiphComment = TryCast(tagFile.GetTag(TagLib.TagTypes.Xiph, True), TagLib.Ogg.XiphComment)
            If xiph Is Nothing Then Return
            If value Is Nothing Then xiph.RemoveField(name) Else xiph.SetField(name, Split(value))
          Case FileTagFormats.Mpeg4
            Dim apple As TagLib.Mpeg4.AppleTag = TryCast(tagFile.GetTag(TagLib.TagTypes.Apple, True), TagLib.Mpeg4.AppleTag)
            If apple Is Nothing Then Return
            If name.StartsWith("----:", StringComparison.Ordinal) Then
              Dim parts As String() = name.Split(":"c)
              ' The free-form box gets the whole value unsplit, which matches GetDashBox returning
              ' one string.
              apple.SetDashBox(parts(1), parts(2), value)
            Else
              apple.SetText(TagLib.ByteVector.FromString(name, TagLib.StringType.Latin1), Split(value))
            End If
          Case FileTagFormats.Wma
            Dim asf As TagLib.Asf.Tag = TryCast(tagFile.GetTag(TagLib.TagTypes.Asf, True), TagLib.Asf.Tag)
            If asf Is Nothing Then Return
            ' SetDescriptorString takes the value first and the descriptor name second.
            If value Is Nothing Then asf.RemoveDescriptors(name) Else asf.SetDescriptorString(value, name)
          Case Else
            Dim ape As TagLib.Ape.Tag = TryCast(tagFile.GetTag(TagLib.TagTypes.Ape, True), TagLib.Ape.Tag)
            If ape Is Nothing Then Return
            ' APE items are stored as a list, so "A; B" becomes two values; GetFieldValue joins
            ' them back.
            If value Is Nothing Then ape.RemoveItem(name) Else ape.SetValue(name, Split(value))
        End Select
      End Sub

      ''' <summary>
      ''' Writes synchronised lyrics (LRC text) as the ID3 tag's SYLT frame, which GetTagValue reads back.
      ''' </summary>
      Private Shared Sub WriteSynchronisedLyrics(ByVal tagFile As TagLib.File, ByVal lyrics As String)
        ' Called only for ID3 files from WriteTags, so the ID3v2 tag is created if needed. All
        ' SYLT frames are removed first, so empty or unparsable lyrics leave none.
        Dim id3 As TagLib.Id3v2.Tag = DirectCast(tagFile.GetTag(TagLib.TagTypes.Id3v2, True), TagLib.Id3v2.Tag)
        id3.RemoveFrames("SYLT")
        Dim segments As LyricsSegment() = Media.Lyrics.ParseLyrics(lyrics)
        If segments Is Nothing OrElse segments.Length = 0 Then Return
        ' Timestamps are absolute milliseconds, which is the unit GetTagValue formats back into
        ' [mm:ss.fff].
        Dim frame As New TagLib.Id3v2.SynchronisedLyricsFrame("", "XXX", TagLib.Id3v2.SynchedTextType.Lyrics) With {.Format = TagLib.Id3v2.TimestampFormat.AbsoluteMilliseconds}
        ' Each segment keeps its start time in milliseconds; trailing whitespace is cut from its
        ' text.
        frame.Text = Array.ConvertAll(segments, Function(segment) New TagLib.Id3v2.SynchedText(segment.StartTime.MilliSeconds, segment.Text.TrimEnd()))
        id3.AddFrame(frame)
      End Sub

      ''' <summary>
      ''' A negative rating removes the rating. For ID3 it is the popularimeter frame with an empty
      ''' user, which is created only when there is a rating to write.
      ''' </summary>
      Friend Shared Sub WriteRating(ByVal tagFile As TagLib.File, ByVal rating As Integer, ByVal format As FileTagFormats)
        Select Case format
          Case FileTagFormats.Id3, FileTagFormats.Wave, FileTagFormats.Aiff
            Dim id3 As TagLib.Id3v2.Tag = TryCast(tagFile.GetTag(TagLib.TagTypes.Id3v2, True), TagLib.Id3v2.Tag)
            If id3 Is Nothing Then Return
            Dim frame As TagLib.Id3v2.PopularimeterFrame = TagLib.Id3v2.PopularimeterFrame.Get(id3, "", rating >= 0)
            If frame Is Nothing Then Return
            ' Scales 0–100 to 0–255. For example 77 gives round(77·255/100) = round(196.35) = 196,
            ' and ReadRating turns that back into 77.
            If rating < 0 Then id3.RemoveFrame(frame) Else frame.Rating = CByte(Math.Round(rating * 255 / 100.0))
          Case Else
            SetFieldValue(tagFile, "RATING", If(rating < 0, Nothing, rating.ToString()), format)
        End Select
      End Sub

      ''' <summary>
      ''' Replaces the pictures in the file with those of the list that are kept in the file.
      ''' </summary>
      Friend Shared Sub WritePictures(ByVal tagFile As TagLib.File, ByVal pictures As List(Of Picture))
        ' The tag's picture list is replaced as a whole. Pictures in the list not marked
        ' EmbedInFile are therefore dropped from the file, and an empty list removes every
        ' picture.
        Dim tagPictures As New List(Of TagLib.IPicture)
        For Each picture As Picture In pictures
          If picture Is Nothing OrElse picture.Data.IsNothing OrElse Not picture.Properties.EmbedInFile Then Continue For
          ' Exactly Data.Length bytes are copied from Data.Value, so a buffer longer than the data
          ' is cut to size.
          Dim bytes(picture.Data.Length - 1) As Byte
          Array.Copy(picture.Data.Value, bytes, picture.Data.Length)
          tagPictures.Add(New TagLib.Picture(New TagLib.ByteVector(bytes)) With {
            .Type = ToPictureType(picture.Properties.Category),
            .Description = picture.Properties.Comments,
            .MimeType = picture.MimeType})
        Next
        tagFile.Tag.Pictures = tagPictures.ToArray()
      End Sub

      ''' <summary>
      ''' Builds a full picture with its bytes; the location is EmbedInFile because it came from the
      ''' file's tag.
      ''' </summary>
      Friend Shared Function ToPicture(ByVal tagPicture As TagLib.IPicture) As Picture
        Dim info As New PictureInformation(ToPictureCategory(tagPicture.Type), tagPicture.Description, PictureLocations.EmbedInFile, Url.Empty, Nothing)
        Return New Picture(info, New BufferedData(tagPicture.Data.Data))
      End Function

      ''' <summary>
      ''' The picture categories have the numbers of the ID3v2 picture types, as TagLib's have.
      ''' </summary>
      Private Shared Function ToPictureCategory(ByVal type As TagLib.PictureType) As PictureCategory
        ' Types that PictureCategory does not define map to Unknown. Numbers above 255 are tested
        ' as 255.
        Dim value As Integer = CInt(type)
        If [Enum].IsDefined(GetType(PictureCategory), CByte(Math.Min(value, 255))) Then Return CType(value, PictureCategory)
        Return PictureCategory.Unknown
      End Function

      Private Shared Function ToPictureType(ByVal category As PictureCategory) As TagLib.PictureType
        ' Unknown becomes Other. Every other category passes its number through unchanged.
        Return If(category = PictureCategory.Unknown, TagLib.PictureType.Other, CType(CInt(category), TagLib.PictureType))
      End Function

#End Region

#Region " Raw tags of one format "

      ''' <summary>
      ''' The fields of one tag format as name, mapped code (OtherTags when none) and value.
      ''' </summary>
      Friend Shared Function GetRawTags(ByVal tagFile As TagLib.File, ByVal format As TagFormat, ByVal fileFormat As FileTagFormats, ByVal includeEmpty As Boolean) As List(Of TagValuePair)
        ' Each branch reads the tag kind directly rather than through the common tag, so names are
        ' the format's own field ids. Each branch then maps them to codes through AddRaw.
        Dim result As New List(Of TagValuePair)
        Select Case format
          Case TagFormat.Id3V2, TagFormat.Id3v23, TagFormat.Id3V24
            Dim id3Tag As TagLib.Id3v2.Tag = TryCast(tagFile.GetTag(TagLib.TagTypes.Id3v2, False), TagLib.Id3v2.Tag)
            If id3Tag Is Nothing Then Return result
            ' User text frames are named "TXXX/description", the same form the mappings and
            ' GetFieldValue use. Multi-value text is joined with "; ". Frames of other kinds fall
            ' back to their ToString.
            For Each frame As TagLib.Id3v2.Frame In id3Tag.GetFrames()
              Dim name As String = frame.FrameId.ToString()
              Dim value As Object
              If TypeOf frame Is TagLib.Id3v2.UserTextInformationFrame Then
                name = "TXXX/" & DirectCast(frame, TagLib.Id3v2.UserTextInformationFrame).Description
                value = String.Join(multiValueSeparator, DirectCast(frame, TagLib.Id3v2.UserTextInformationFrame).Text)
              ElseIf TypeOf frame Is TagLib.Id3v2.AttachmentFrame Then
                value = ToPicture(DirectCast(frame, TagLib.Id3v2.AttachmentFrame))
              ElseIf TypeOf frame Is TagLib.Id3v2.TextInformationFrame Then
                value = String.Join(multiValueSeparator, DirectCast(frame, TagLib.Id3v2.TextInformationFrame).Text)
              ElseIf TypeOf frame Is TagLib.Id3v2.CommentsFrame Then
                value = DirectCast(frame, TagLib.Id3v2.CommentsFrame).Text
              ElseIf TypeOf frame Is TagLib.Id3v2.UnsynchronisedLyricsFrame Then
                value = DirectCast(frame, TagLib.Id3v2.UnsynchronisedLyricsFrame).Text
              Else
                value = frame.ToString()
              End If
              ' The name is matched against the Id3 mapping. For example "TXXX/ARTISTS" gets
              ' ArtistPeople and an unmapped frame gets OtherTags.
              AddRaw(result, name, value, Tagging.Id3.GetTagMapping(), includeEmpty)
            Next
          Case TagFormat.Ape2
            Dim ape As TagLib.Ape.Tag = TryCast(tagFile.GetTag(TagLib.TagTypes.Ape, False), TagLib.Ape.Tag)
            If ape Is Nothing Then Return result
            ' Each APE item is listed under its own key; multiple values are joined with "; ".
            For Each key As String In ape
              AddRaw(result, key, Join(ape.GetItem(key).ToStringArray()), ApeV2.GetTagMapping(), includeEmpty)
            Next
          Case Else
            ' Vorbis comments are listed field by field. Other formats go through their mapping,
            ' so only mapped fields appear, each read the way GetStandardValue reads its code.
            Select Case fileFormat
              Case FileTagFormats.VorbisComment
                Dim xiph As TagLib.Ogg.XiphComment = TryCast(tagFile.GetTag(TagLib.TagTypes.Xiph, False), TagLib.Ogg.XiphComment)
                If xiph IsNot Nothing Then
                  For Each key As String In xiph
                    AddRaw(result, key, Join(xiph.GetField(key)), VorbisComments.GetTagMapping(), includeEmpty)
                  Next
                End If
              Case Else
                For Each pair As TagValuePair In GetFormatMapping(fileFormat)
                  AddRaw(result, pair.Name, GetStandardValue(tagFile, tagFile.Tag, pair.Code, fileFormat), GetFormatMapping(fileFormat), includeEmpty)
                Next
            End Select
            ' For these formats, pictures are added as separate PICTURE entries. The ID3 branch
            ' lists them from their APIC frames instead.
            For Each tagPicture As TagLib.IPicture In tagFile.Tag.Pictures
              result.Add(New TagValuePair("PICTURE", TagCode.Artwork, ToPicture(tagPicture)))
            Next
        End Select
        Return result
      End Function

      Private Shared Sub AddRaw(ByVal result As List(Of TagValuePair), ByVal name As String, ByVal value As Object, ByVal mapping As List(Of TagValuePair), ByVal includeEmpty As Boolean)
        ' When includeEmpty is False, Nothing and "" are dropped; non-string values such as
        ' pictures are always kept.
        If Not includeEmpty AndAlso (value Is Nothing OrElse (TypeOf value Is String AndAlso CStr(value).Length = 0)) Then Return
        ' The code starts as OtherTags, becomes Artwork for a picture, and is then replaced by the
        ' first mapping entry whose name matches without regard to case.
        Dim code As TagCode = TagCode.OtherTags
        If TypeOf value Is Picture Then code = TagCode.Artwork
        For Each pair As TagValuePair In mapping
          If String.Compare(pair.Name, name, StringComparison.OrdinalIgnoreCase) = 0 Then
            code = pair.Code
            Exit For
          End If
        Next
        result.Add(New TagValuePair(name, code, value))
      End Sub

      ''' <summary>
      ''' Replaces the tag of the given format in the file with the fields given.
      ''' </summary>
      Friend Shared Sub SetRawTags(ByVal tagFile As TagLib.File, ByVal tags As List(Of TagValuePair), ByVal format As TagFormat, ByVal fileFormat As FileTagFormats)
        ' For ID3v2 and APE, the existing tag of that kind is removed first, so fields missing
        ' from the list are lost. The writes below create a fresh tag.
        Dim targetFormat As FileTagFormats = fileFormat
        Select Case format
          Case TagFormat.Id3V2, TagFormat.Id3v23, TagFormat.Id3V24
            targetFormat = FileTagFormats.Id3
            tagFile.RemoveTags(TagLib.TagTypes.Id3v2)
          Case TagFormat.Ape2
            targetFormat = FileTagFormats.Ape
            tagFile.RemoveTags(TagLib.TagTypes.Ape)
          Case TagFormat.Id3v1
            ' An ID3v1 tag has fixed fields, so pairs are written by code through SetStandardValue
            ' and their names are ignored. The method returns before the loop below.
            Dim id3v1 As TagLib.Tag = tagFile.GetTag(TagLib.TagTypes.Id3v1, True)
            For Each pair As TagValuePair In tags
              If pair.Code <> TagCode.None AndAlso TypeOf pair.Value Is String Then SetStandardValue(tagFile, id3v1, pair.Code, CStr(pair.Value), FileTagFormats.Id3)
            Next
            Return
        End Select
        For Each pair As TagValuePair In tags
          ' A pair with no value (the tag remover's) clears that field.
          If pair.Name Is Nothing OrElse (pair.Value IsNot Nothing AndAlso Not TypeOf pair.Value Is String) Then Continue For
          ' Picture values were skipped above, so pictures are never written by this method.
          Dim value As String = CStr(pair.Value)
          ' ID3 COMM and USLT are not T frames, which SetFieldValue ignores, so they go through
          ' the common tag's Comment and Lyrics instead.
          If targetFormat = FileTagFormats.Id3 AndAlso (pair.Name = "COMM" OrElse pair.Name = "USLT") Then
            SetStandardValue(tagFile, tagFile.GetTag(TagLib.TagTypes.Id3v2, True), If(pair.Name = "COMM", TagCode.Comment, TagCode.Lyrics), value, targetFormat)
          ElseIf targetFormat = FileTagFormats.Mpeg4 OrElse targetFormat = FileTagFormats.Wma OrElse targetFormat = FileTagFormats.Wave OrElse targetFormat = FileTagFormats.Aiff Then
            ' For these formats a mapped pair is written by its code, so for example trkn is set
            ' as a number through the common tag. Unmapped names are written as raw fields.
            If pair.Code <> TagCode.OtherTags AndAlso pair.Code <> TagCode.None Then SetStandardValue(tagFile, tagFile.Tag, pair.Code, value, targetFormat) Else SetFieldValue(tagFile, pair.Name, value, targetFormat)
          Else
            ' Vorbis, APE and ID3 fields are written by name, which SetFieldValue resolves for the
            ' target format.
            SetFieldValue(tagFile, pair.Name, value, targetFormat)
          End If
        Next
      End Sub

#End Region

#Region " Credit lists "

      ''' <summary>
      ''' A credit list as shown: "role: name; role: name". The file keeps it as role and name
      ''' values one after the other.
      ''' </summary>
      Public Shared Function GetNormalisedArtistCreditList(ByVal value As String) As String
        ' Values without a NUL are returned as they are, with Nothing becoming "". Example:
        ' "producer" NUL "Ann" NUL "" NUL "Bob" splits into [producer, Ann, "", Bob] and gives
        ' "producer: Ann; Bob". An odd count leaves the last role with an empty name.
        If String.IsNullOrEmpty(value) OrElse value.IndexOf(ChrW(0)) = -1 Then Return If(value, "")
        Dim parts As String() = value.Split(nullSeparator)
        Dim credits As New List(Of String)
        For i As Integer = 0 To parts.Length - 1 Step 2
          Dim name As String = If(i + 1 < parts.Length, parts(i + 1), "")
          credits.Add(If(parts(i).Length = 0, name, parts(i) & ": " & name))
        Next
        Return String.Join(multiValueSeparator, credits)
      End Function

      ''' <summary>
      ''' The shown form of a credit list back to the role and name values the file keeps.
      ''' </summary>
      Public Shared Function SetNormalisedArtistCreditList(ByVal value As String) As String
        ' Values that already contain a NUL, or are empty, are returned unchanged. Example:
        ' "producer: Ann; Bob" gives "producer" NUL "Ann" NUL "" NUL "Bob", the input
        ' GetNormalisedArtistCreditList turns back into the same text.
        If String.IsNullOrEmpty(value) OrElse value.IndexOf(ChrW(0)) <> -1 Then Return If(value, "")
        Dim values As New List(Of String)
        For Each credit As String In value.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
          ' Only the first colon separates role from name, so "a: b: c" gives role "a" and name
          ' "b: c". A credit with no colon gets an empty role.
          Dim colon As Integer = credit.IndexOf(":"c)
          values.Add(If(colon = -1, "", credit.Substring(0, colon).Trim()))
          values.Add(If(colon = -1, credit, credit.Substring(colon + 1)).Trim())
        Next
        Return String.Join(ChrW(0), values)
      End Function

      ''' <summary>
      ''' Involved people are kept in the same role and name layout as credit lists.
      ''' </summary>
      Public Shared Function GetNormalisedInvolvedPeopleList(ByVal value As String) As String
        Return GetNormalisedArtistCreditList(value)
      End Function

#End Region

#Region " Format mappings "

      ''' <summary>
      ''' Field id and tag code pairs; each entry carries the format's field id as its Value, which
      ''' the tag inspector and the tag remover read, and as its Name.
      ''' </summary>
      Private Shared Function BuildMapping(ParamArray pairs As Object()) As List(Of TagValuePair)
        ' Arguments must come in name and code pairs. The name is stored both as the pair's Name
        ' and as its Value.
        Dim mapping As New List(Of TagValuePair)
        For i As Integer = 0 To pairs.Length - 1 Step 2
          mapping.Add(New TagValuePair(CStr(pairs(i)), CType(pairs(i + 1), TagCode), CStr(pairs(i))))
        Next
        Return mapping
      End Function

      ''' <summary>
      ''' Clears in the file's library copy the tags that a tag format holds, before the tags read
      ''' from a file of that format are taken in.
      ''' </summary>
      Private Shared Sub ResetMappedTags(ByVal file As MediaFile, ByVal mapping As List(Of TagValuePair))
        ' OtherTags and None entries are skipped. A code listed twice, such as Year under TDRC and
        ' TYER, is simply cleared twice.
        For Each pair As TagValuePair In mapping
          If pair.Code <> TagCode.OtherTags AndAlso pair.Code <> TagCode.None Then file(pair.Code) = ""
        Next
      End Sub

      Friend NotInheritable Class Id3
        ''' <summary>
        ''' Order matters, because GetFieldName takes the first entry for a code. Year therefore
        ''' reads and writes TDRC, and TYER only maps a raw frame read by GetRawTags.
        ''' </summary>
        Private Shared ReadOnly mapping As List(Of TagValuePair) = BuildMapping(
          "TIT2", TagCode.Title, "TPE1", TagCode.Artist, "TPE2", TagCode.AlbumArtist, "TALB", TagCode.Album,
          "TDRC", TagCode.Year, "TYER", TagCode.Year, "TCON", TagCode.Genre, "TCOM", TagCode.Composer,
          "COMM", TagCode.Comment, "TRCK", TagCode.TrackNo, "TPOS", TagCode.DiscNo, "USLT", TagCode.Lyrics,
          "SYLT", TagCode.SynchronisedLyrics, "TIT1", TagCode.Grouping, "TBPM", TagCode.BeatsPerMin,
          "TPE3", TagCode.Conductor, "TPUB", TagCode.Publisher, "TCMP", TagCode.CompilationFlag,
          "TEXT", TagCode.Lyricist, "TENC", TagCode.Encoder, "TMOO", TagCode.Mood, "TLAN", TagCode.Language,
          "TOPE", TagCode.OriginalArtist, "TOAL", TagCode.OriginalAlbum, "TDOR", TagCode.OriginalYear,
          "TSOT", TagCode.SortTitle, "TSOA", TagCode.SortAlbum, "TSOP", TagCode.SortArtist,
          "TSO2", TagCode.SortAlbumArtist, "TSOC", TagCode.SortComposer, "TMCL", TagCode.MusicianCredits,
          "APIC", TagCode.Artwork, "POPM", TagCode.Rating, "TXXX/ARTISTS", TagCode.ArtistPeople)

        Private Sub New()
        End Sub

        Public Shared Function GetTagMapping() As List(Of TagValuePair)
          Return mapping
        End Function

        ''' <summary>
        ''' Wave and Aiff delegate here, since they share this mapping.
        ''' </summary>
        Public Shared Sub ResetTags(ByVal file As MediaFile)
          ResetMappedTags(file, mapping)
        End Sub

        ''' <summary>
        ''' The ID3v1 tag in the last 128 bytes of a file: title, artist, album, year, comment,
        ''' track (ID3v1.1) and genre.
        ''' </summary>
        Public Shared Function ReadId3V1Tags(ByVal stream As Stream, ByVal includeEmpty As Boolean) As List(Of TagValuePair)
          Dim result As New List(Of TagValuePair)
          ' The stream must support Length and Seek. After the read it is left at its end.
          If stream.Length < 128 Then Return result
          Dim block(127) As Byte
          stream.Seek(-128, SeekOrigin.End)
          ' A short read or a block not starting with "TAG" returns an empty list.
          If stream.Read(block, 0, 128) <> 128 OrElse block(0) <> AscW("T"c) OrElse block(1) <> AscW("A"c) OrElse block(2) <> AscW("G"c) Then Return result
          ' ID3v1 text is Latin-1 (code page 28591).
          Dim latin1 As Text.Encoding = Text.Encoding.GetEncoding(28591)
          ' A field is its text up to the first NUL, trimmed. For example a 30-byte title "Song"
          ' followed by NULs gives "Song".
          Dim field As Func(Of Integer, Integer, String) = Function(offset, length) latin1.GetString(block, offset, length).Split(ChrW(0))(0).Trim()
          Dim add As Action(Of String, TagCode, String) = Sub(name, code, value)
                                                             If includeEmpty OrElse value.Length > 0 Then result.Add(New TagValuePair(name, code, value))
                                                           End Sub
          add("TITLE", TagCode.Title, field(3, 30))
          add("ARTIST", TagCode.Artist, field(33, 30))
          add("ALBUM", TagCode.Album, field(63, 30))
          add("YEAR", TagCode.Year, field(93, 4))
          ' ID3v1.1 puts the track in byte 126 after a zero in byte 125. For example bytes 0 and 7
          ' give TRACK "7" and a 28-byte comment; otherwise the comment has all 30 bytes.
          Dim hasTrack As Boolean = block(125) = 0 AndAlso block(126) <> 0
          add("COMMENT", TagCode.Comment, field(97, If(hasTrack, 28, 30)))
          If hasTrack Then add("TRACK", TagCode.TrackNo, block(126).ToString())
          ' The genre byte indexes TagLib's audio genre list. A byte past its end, such as 255,
          ' adds no genre.
          If block(127) < TagLib.Genres.Audio.Length Then add("GENRE", TagCode.Genre, TagLib.Genres.Audio(block(127)))
          Return result
        End Function
      End Class

      Friend NotInheritable Class ApeV2
        ''' <summary>
        ''' Names are matched without regard to case in AddRaw, so "title" in a file still maps to
        ''' Title.
        ''' </summary>
        Private Shared ReadOnly mapping As List(Of TagValuePair) = BuildMapping(
          "Title", TagCode.Title, "Artist", TagCode.Artist, "Album Artist", TagCode.AlbumArtist, "Album", TagCode.Album,
          "Year", TagCode.Year, "Genre", TagCode.Genre, "Composer", TagCode.Composer, "Comment", TagCode.Comment,
          "Track", TagCode.TrackNo, "Disc", TagCode.DiscNo, "Lyrics", TagCode.Lyrics, "Grouping", TagCode.Grouping,
          "BPM", TagCode.BeatsPerMin, "Conductor", TagCode.Conductor, "Publisher", TagCode.Publisher,
          "Compilation", TagCode.CompilationFlag, "Lyricist", TagCode.Lyricist, "Encoder", TagCode.Encoder,
          "Mood", TagCode.Mood, "Language", TagCode.Language, "Original Artist", TagCode.OriginalArtist,
          "Original Album", TagCode.OriginalAlbum, "Original Year", TagCode.OriginalYear,
          "TitleSort", TagCode.SortTitle, "AlbumSort", TagCode.SortAlbum, "ArtistSort", TagCode.SortArtist,
          "AlbumArtistSort", TagCode.SortAlbumArtist, "ComposerSort", TagCode.SortComposer, "Rating", TagCode.Rating, "Artists", TagCode.ArtistPeople)

        Private Sub New()
        End Sub

        Public Shared Function GetTagMapping() As List(Of TagValuePair)
          Return mapping
        End Function

        Public Shared Sub ResetTags(ByVal file As MediaFile)
          ResetMappedTags(file, mapping)
        End Sub
      End Class

      Friend NotInheritable Class VorbisComments
        ''' <summary>
        ''' Field names are upper case. GetFieldName also upper-cases custom tag ids for this
        ''' format, so both follow the same form.
        ''' </summary>
        Private Shared ReadOnly mapping As List(Of TagValuePair) = BuildMapping(
          "TITLE", TagCode.Title, "ARTIST", TagCode.Artist, "ALBUMARTIST", TagCode.AlbumArtist, "ALBUM", TagCode.Album,
          "DATE", TagCode.Year, "GENRE", TagCode.Genre, "COMPOSER", TagCode.Composer, "COMMENT", TagCode.Comment,
          "TRACKNUMBER", TagCode.TrackNo, "TRACKTOTAL", TagCode.TrackCount, "DISCNUMBER", TagCode.DiscNo,
          "DISCTOTAL", TagCode.DiscCount, "LYRICS", TagCode.Lyrics, "GROUPING", TagCode.Grouping, "BPM", TagCode.BeatsPerMin,
          "CONDUCTOR", TagCode.Conductor, "PUBLISHER", TagCode.Publisher, "COMPILATION", TagCode.CompilationFlag,
          "LYRICIST", TagCode.Lyricist, "ENCODER", TagCode.Encoder, "MOOD", TagCode.Mood, "LANGUAGE", TagCode.Language,
          "ORIGINALARTIST", TagCode.OriginalArtist, "ORIGINALALBUM", TagCode.OriginalAlbum, "ORIGINALDATE", TagCode.OriginalYear,
          "TITLESORT", TagCode.SortTitle, "ALBUMSORT", TagCode.SortAlbum, "ARTISTSORT", TagCode.SortArtist,
          "ALBUMARTISTSORT", TagCode.SortAlbumArtist, "COMPOSERSORT", TagCode.SortComposer, "RATING", TagCode.Rating, "ARTISTS", TagCode.ArtistPeople)

        Private Sub New()
        End Sub

        Public Shared Function GetTagMapping() As List(Of TagValuePair)
          Return mapping
        End Function

        Public Shared Sub ResetTags(ByVal file As MediaFile)
          ResetMappedTags(file, mapping)
        End Sub
      End Class

      Friend NotInheritable Class Mpeg
        ''' <summary>
        ''' ChrW(169) atoms and "----:com.apple.iTunes:" free-form boxes are both handled by
        ''' GetFieldValue and SetFieldValue. Codes such as OriginalArtist have no entry here, so
        ''' they are neither read nor written for MP4 files.
        ''' </summary>
        Private Shared ReadOnly mapping As List(Of TagValuePair) = BuildMapping(
          ChrW(169) & "nam", TagCode.Title, ChrW(169) & "ART", TagCode.Artist, "aART", TagCode.AlbumArtist,
          ChrW(169) & "alb", TagCode.Album, ChrW(169) & "day", TagCode.Year, ChrW(169) & "gen", TagCode.Genre,
          ChrW(169) & "wrt", TagCode.Composer, ChrW(169) & "cmt", TagCode.Comment, "trkn", TagCode.TrackNo,
          "disk", TagCode.DiscNo, ChrW(169) & "lyr", TagCode.Lyrics, ChrW(169) & "grp", TagCode.Grouping,
          "tmpo", TagCode.BeatsPerMin, "cpil", TagCode.CompilationFlag, ChrW(169) & "too", TagCode.Encoder,
          "sonm", TagCode.SortTitle, "soal", TagCode.SortAlbum, "soar", TagCode.SortArtist,
          "soaa", TagCode.SortAlbumArtist, "soco", TagCode.SortComposer,
          "----:com.apple.iTunes:CONDUCTOR", TagCode.Conductor, "----:com.apple.iTunes:LABEL", TagCode.Publisher,
          "----:com.apple.iTunes:LYRICIST", TagCode.Lyricist, "----:com.apple.iTunes:MOOD", TagCode.Mood,
          "----:com.apple.iTunes:LANGUAGE", TagCode.Language, "covr", TagCode.Artwork, "----:com.apple.iTunes:ARTISTS", TagCode.ArtistPeople)

        Private Sub New()
        End Sub

        Public Shared Function GetTagMapping() As List(Of TagValuePair)
          Return mapping
        End Function

        Public Shared Sub ResetTags(ByVal file As MediaFile)
          ResetMappedTags(file, mapping)
        End Sub
      End Class

      Friend NotInheritable Class Wma
        ''' <summary>
        ''' Codes missing here, such as OriginalArtist's neighbours SortComposer, are only stored if
        ''' TagLib's common tag has a property for them. Rating is written under the name "RATING"
        ''' by WriteRating, not through this list.
        ''' </summary>
        Private Shared ReadOnly mapping As List(Of TagValuePair) = BuildMapping(
          "Title", TagCode.Title, "Author", TagCode.Artist, "WM/AlbumArtist", TagCode.AlbumArtist,
          "WM/AlbumTitle", TagCode.Album, "WM/Year", TagCode.Year, "WM/Genre", TagCode.Genre,
          "WM/Composer", TagCode.Composer, "Description", TagCode.Comment, "WM/TrackNumber", TagCode.TrackNo,
          "WM/PartOfSet", TagCode.DiscNo, "WM/Lyrics", TagCode.Lyrics, "WM/ContentGroupDescription", TagCode.Grouping,
          "WM/BeatsPerMinute", TagCode.BeatsPerMin, "WM/Conductor", TagCode.Conductor, "WM/Publisher", TagCode.Publisher,
          "WM/Writer", TagCode.Lyricist, "WM/EncodedBy", TagCode.Encoder, "WM/Mood", TagCode.Mood,
          "WM/Language", TagCode.Language, "WM/OriginalArtist", TagCode.OriginalArtist,
          "WM/OriginalAlbumTitle", TagCode.OriginalAlbum, "WM/OriginalReleaseYear", TagCode.OriginalYear,
          "WM/TitleSortOrder", TagCode.SortTitle, "WM/AlbumSortOrder", TagCode.SortAlbum,
          "WM/ArtistSortOrder", TagCode.SortArtist, "WM/AlbumArtistSortOrder", TagCode.SortAlbumArtist,
          "WM/Picture", TagCode.Artwork, "WM/ARTISTS", TagCode.ArtistPeople)

        Private Sub New()
        End Sub

        Public Shared Function GetTagMapping() As List(Of TagValuePair)
          Return mapping
        End Function

        Public Shared Sub ResetTags(ByVal file As MediaFile)
          ResetMappedTags(file, mapping)
        End Sub
      End Class

      ''' <summary>
      ''' Wave files keep their tags in an ID3v2 chunk.
      ''' </summary>
      Friend NotInheritable Class Wave
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Clears the codes of the Id3 mapping, the tags a wave file holds.
        ''' </summary>
        Public Shared Sub ResetTags(ByVal file As MediaFile)
          Id3.ResetTags(file)
        End Sub
      End Class

      ''' <summary>
      ''' Aiff files keep their tags in an ID3v2 chunk.
      ''' </summary>
      Friend NotInheritable Class Aiff
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Clears the codes of the Id3 mapping, the tags an aiff file holds.
        ''' </summary>
        Public Shared Sub ResetTags(ByVal file As MediaFile)
          Id3.ResetTags(file)
        End Sub
      End Class

#End Region

    End Class

  End Class

End Namespace
