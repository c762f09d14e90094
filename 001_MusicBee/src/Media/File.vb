Imports System.IO

Namespace Media

  ''' <summary>
  ''' The rules for the kinds of file the program handles (audio, video, playlists; their codecs,
  ''' as Configuration.xml lists them) and the reading and writing of a file's tags, pictures and
  ''' lyrics. The tags themselves are read and written by the TagLibSharp package.
  ''' </summary>
  Partial Friend NotInheritable Class File

    Private Sub New()
    End Sub

#Region " Supported codecs "

    ''' <summary>
    ''' The file types that Configuration.xml lists, one profile per codec, in the file's order.
    ''' </summary>
    Public Shared ReadOnly Profiles As New List(Of FileSupportProfile)
    Private Shared ReadOnly factoryProfiles As New Dictionary(Of FileCodec, FileSupportProfile)
    Private Shared ReadOnly codecByExtension As New Dictionary(Of String, FileCodec)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly codecByMimeType As New Dictionary(Of String, FileCodec)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly mimeTypeByCodec As New Dictionary(Of FileCodec, String)
    Private Shared ReadOnly videoExtensions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly audioBookExtensions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly midiExtensions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly zxTuneExtensions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly mp4ContainerExtensions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {".mp4", ".m4v"}

    ''' <summary>
    ''' Reads the children of the SupportedFiles element of Configuration.xml, up to its closing
    ''' tag. Each child is one file type:
    ''' &lt;File Codec="Mp3" Name="MPEG Audio" Extensions=".mp3 .mp2" MimeType="audio/mpeg"
    ''' Encoder="lame.exe" Kind="Video|AudioBook|Midi|ZxTune" SmallSize="..." Portable="..."
    ''' HighQuality="..." Archiving="..." /&gt;. The first extension is the type's default one. Each
    ''' category attribute gives an encoding profile with those encoder parameters (the converters'
    ''' defaults). A codec named twice adds to the first entry.
    ''' </summary>
    Public Shared Sub LoadSupportedCodecs(ByVal reader As XmlStreamReader)
      Do While Not reader.EndOfStream
        Dim element As XmlElement = reader.GetNextElement()
        If element.ElementType = XmlElementType.ClosingElement AndAlso element.Id = "SupportedFiles" Then Exit Do
        If element.ElementType <> XmlElementType.Element OrElse element.Id <> "File" Then Continue Do
        Dim codec As FileCodec
        If Not [Enum].TryParse(element("Codec"), True, codec) Then codec = FileCodec.Generic
        Dim extensions As String() = If(element("Extensions"), "").Split(New Char() {" "c, ";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
        Dim profile As FileSupportProfile = GetProfile(codec)
        If profile Is Nothing Then
          profile = New FileSupportProfile With {.Codec = codec, .Name = If(element("Name"), codec.ToString()), .Enabled = element("Enabled") <> "False"}
          If extensions.Length > 0 Then profile.DefaultFileExtension = extensions(0).ToLowerInvariant()
          If Not String.IsNullOrEmpty(element("Encoder")) Then profile.EncoderExePath = New Url(element("Encoder"))
          For Each category As FileEncodingCategory In {FileEncodingCategory.SmallSize, FileEncodingCategory.Portable, FileEncodingCategory.HighQuality, FileEncodingCategory.Archiving}
            If element(category.ToString()) IsNot Nothing Then profile.SetEncodingParameters(category, element(category.ToString()), Nothing)
          Next
          Profiles.Add(profile)
          factoryProfiles(codec) = profile.Clone()
        End If
        Dim mimeType As String = element("MimeType")
        If Not String.IsNullOrEmpty(mimeType) Then
          codecByMimeType(mimeType) = codec
          If Not mimeTypeByCodec.ContainsKey(codec) Then mimeTypeByCodec(codec) = mimeType
        End If
        Dim kind As HashSet(Of String) = Nothing
        Select Case element("Kind")
          Case "Video" : kind = videoExtensions
          Case "AudioBook" : kind = audioBookExtensions
          Case "Midi" : kind = midiExtensions
          Case "ZxTune" : kind = zxTuneExtensions
        End Select
        For Each extension As String In extensions
          If Not codecByExtension.ContainsKey(extension) Then codecByExtension(extension) = codec
          If kind IsNot Nothing Then kind.Add(extension)
          If codec = FileCodec.Video Then videoExtensions.Add(extension)
        Next
      Loop
    End Sub

    Public Shared Function GetProfile(ByVal codec As FileCodec) As FileSupportProfile
      For Each profile As FileSupportProfile In Profiles
        If profile.Codec = codec Then Return profile
      Next
      Return Nothing
    End Function

    ''' <summary>
    ''' The profile as Configuration.xml gives it, before the user's converter settings.
    ''' </summary>
    Public Shared Function GetFactoryProfile(ByVal codec As FileCodec) As FileSupportProfile
      Dim profile As FileSupportProfile = Nothing
      If factoryProfiles.TryGetValue(codec, profile) Then Return profile.Clone()
      Return New FileSupportProfile With {.Codec = codec, .Name = codec.ToString()}
    End Function

    ''' <summary>
    ''' Puts the user's converter settings (encoder and encoding profiles) over the profiles.
    ''' </summary>
    Public Shared Sub SetOverrides(ByVal converterOverrides As List(Of FileSupportProfile))
      If converterOverrides Is Nothing Then Return
      For Each overrideProfile As FileSupportProfile In converterOverrides
        Dim profile As FileSupportProfile = GetProfile(overrideProfile.Codec)
        If profile Is Nothing Then Continue For
        If Not overrideProfile.EncoderExePath.IsEmpty Then profile.EncoderExePath = overrideProfile.EncoderExePath
        If overrideProfile.EncodingProfiles.Count > 0 Then
          profile.EncodingProfiles.Clear()
          For Each encodingProfile As EncodingProfile In overrideProfile.EncodingProfiles
            profile.EncodingProfiles.Add(encodingProfile.Clone())
          Next
        End If
        profile.Reset()
      Next
    End Sub

    Public Shared Function GetWmaEncodingProfiles() As IList(Of CustomEncodingProfile)
      Return FileEncoder.GetWmaEncodingProfiles()
    End Function

#End Region

#Region " File types "

    Private Shared Function GetExtension(ByVal url As Url) As String
      If url.IsEmpty Then Return ""
      Dim location As String = url.Location
      Dim query As Integer = location.IndexOf("?"c)
      If url.Scheme = UrlScheme.Web AndAlso query <> -1 Then location = location.Substring(0, query)
      Dim dot As Integer = location.LastIndexOf("."c)
      If dot = -1 OrElse dot < location.LastIndexOfAny(New Char() {"\"c, "/"c}) Then Return ""
      Return location.Substring(dot)
    End Function

    Public Shared Function GetCodecFromUrl(ByVal url As Url) As FileCodec
      Dim codec As FileCodec
      If codecByExtension.TryGetValue(GetExtension(url), codec) Then Return codec
      Return FileCodec.Unknown
    End Function

    ''' <summary>
    ''' The codec of a file: a web file without a known extension goes by its mime type tag.
    ''' </summary>
    Public Shared Function GetCodec(ByVal file As MediaFile) As FileCodec
      Dim codec As FileCodec = GetCodecFromUrl(file.Url)
      If codec = FileCodec.Unknown AndAlso file.Url.Scheme = UrlScheme.Web Then codec = GetCodecFromMimeType(file(TagCode.FileMimeType))
      Return codec
    End Function

    Public Shared Function GetCodecFromMimeType(ByVal mimeType As String) As FileCodec
      Dim codec As FileCodec
      If Not String.IsNullOrEmpty(mimeType) AndAlso codecByMimeType.TryGetValue(mimeType.Split(";"c)(0).Trim(), codec) Then Return codec
      Return FileCodec.Unknown
    End Function

    Public Shared Function GetMimeTypeFromUrl(ByVal url As Url) As String
      Dim mimeType As String = Nothing
      If mimeTypeByCodec.TryGetValue(GetCodecFromUrl(url), mimeType) Then Return mimeType
      Return "application/octet-stream"
    End Function

    Public Shared Function GetDefaultFileExtension(ByVal codec As FileCodec) As String
      Dim profile As FileSupportProfile = GetProfile(codec)
      Return If(profile Is Nothing, "", profile.DefaultFileExtension)
    End Function

    Public Shared Function IsLosslessCodec(ByVal codec As FileCodec) As Boolean
      Return New FileSupportProfile With {.Codec = codec}.IsLossless
    End Function

    Public Shared Function IsVideoFile(ByVal url As Url) As Boolean
      Return videoExtensions.Contains(GetExtension(url))
    End Function

    Public Shared Function IsVideoFile(ByVal file As MediaFile) As Boolean
      Return IsVideoFile(file.Url)
    End Function

    ''' <summary>
    ''' With excludeMp4Audio, an MP4 file that holds only audio does not count as video.
    ''' </summary>
    Public Shared Function IsVideoFile(ByVal file As MediaFile, ByVal excludeMp4Audio As Boolean) As Boolean
      Return IsVideoFile(file.Url) AndAlso Not (excludeMp4Audio AndAlso IsMp4AudioFile(file.Url))
    End Function

    Public Shared Function IsAudioFile(ByVal url As Url) As Boolean
      Dim codec As FileCodec = GetCodecFromUrl(url)
      Return codec <> FileCodec.Unknown AndAlso codec <> FileCodec.Video AndAlso codec <> FileCodec.Asx AndAlso Not videoExtensions.Contains(GetExtension(url))
    End Function

    Public Shared Function IsSupportedMediaFile(ByVal url As Url) As Boolean
      Return IsAudioFile(url) OrElse IsVideoFile(url)
    End Function

    Public Shared Function IsAudioBookFile(ByVal file As MediaFile) As Boolean
      Return audioBookExtensions.Contains(GetExtension(file.Url))
    End Function

    Public Shared Function IsMidiFile(ByVal url As Url) As Boolean
      Return midiExtensions.Contains(GetExtension(url))
    End Function

    Public Shared Function IsZxTuneFile(ByVal url As Url) As Boolean
      Return zxTuneExtensions.Contains(GetExtension(url))
    End Function

    ''' <summary>
    ''' An mp4 container that holds no video stream.
    ''' </summary>
    Public Shared Function IsMp4AudioFile(ByVal url As Url) As Boolean
      If Not mp4ContainerExtensions.Contains(GetExtension(url)) OrElse url.Scheme = UrlScheme.Web Then Return False
      Try
        Using tagFile As TagLib.File = TagLib.File.Create(url.Location)
          Return (tagFile.Properties.MediaTypes And TagLib.MediaTypes.Video) = 0
        End Using
      Catch ex As Exception
        Return False
      End Try
    End Function

    ''' <summary>
    ''' ReplayGain values are calculated for the lossless codecs and the common lossy ones the
    ''' decoder reads.
    ''' </summary>
    Public Shared Function IsGainCalculateSupported(ByVal url As Url) As Boolean
      Select Case GetCodecFromUrl(url)
        Case FileCodec.Unknown, FileCodec.Video, FileCodec.Asx, FileCodec.Generic
          Return False
        Case Else
          Return Not IsMidiFile(url) AndAlso Not IsZxTuneFile(url)
      End Select
    End Function

    ''' <summary>
    ''' Orders two copies of a track by quality: lossless before lossy, then the higher bitrate,
    ''' then the higher sample rate. Positive when file1 is the better one.
    ''' </summary>
    Public Shared Function CompareFileQuality(ByVal file1 As MediaFile, ByVal file2 As MediaFile) As Integer
      Dim lossless1 As Boolean = IsLosslessCodec(GetCodec(file1))
      Dim lossless2 As Boolean = IsLosslessCodec(GetCodec(file2))
      If lossless1 <> lossless2 Then Return If(lossless1, 1, -1)
      Dim result As Integer = CInt(file1.Bitrate.Value).CompareTo(CInt(file2.Bitrate.Value))
      If result <> 0 Then Return result
      Return file1.SampleRate.CompareTo(file2.SampleRate)
    End Function

    Public Shared Function GetPlaylistFormat(ByVal url As Url) As PlaylistFormat
      Select Case GetExtension(url).ToLowerInvariant()
        Case ".m3u" : Return PlaylistFormat.M3u
        Case ".m3u8" : Return PlaylistFormat.M3u8
        Case ".xspf" : Return PlaylistFormat.Xspf
        Case ".asx" : Return PlaylistFormat.Asx
        Case ".wpl" : Return PlaylistFormat.Wpl
        Case ".pls" : Return PlaylistFormat.Pls
        Case ".xautopf" : Return PlaylistFormat.Smart
        Case ".xradiopf" : Return PlaylistFormat.Radio
        Case ".mbp" : Return PlaylistFormat.Mbp
        Case Else : Return PlaylistFormat.Unknown
      End Select
    End Function

    Public Shared Function GetPlaylistFilenameExtension(ByVal format As PlaylistFormat) As String
      Select Case format
        Case PlaylistFormat.M3u, PlaylistFormat.M3uAscii, PlaylistFormat.M3uExtended : Return ".m3u"
        Case PlaylistFormat.M3u8 : Return ".m3u8"
        Case PlaylistFormat.Xspf : Return ".xspf"
        Case PlaylistFormat.Asx, PlaylistFormat.AsxFile : Return ".asx"
        Case PlaylistFormat.Wpl : Return ".wpl"
        Case PlaylistFormat.Pls : Return ".pls"
        Case PlaylistFormat.Smart : Return ".xautopf"
        Case PlaylistFormat.Radio : Return ".xradiopf"
        Case Else : Return ".mbp"
      End Select
    End Function

    Public Shared Function IsPlaylistFile(ByVal url As Url) As Boolean
      Return GetPlaylistFormat(url) <> PlaylistFormat.Unknown
    End Function

    Public Shared Function IsSmartPlaylist(ByVal url As Url) As Boolean
      Return GetPlaylistFormat(url) = PlaylistFormat.Smart
    End Function

    Public Shared Function IsRadioPlaylist(ByVal url As Url) As Boolean
      Return GetPlaylistFormat(url) = PlaylistFormat.Radio
    End Function

    ''' <summary>
    ''' An asx file that only points to a stream (a single entry with a reference), as web radio
    ''' stations hand out.
    ''' </summary>
    Public Shared Function IsAsxRedirectionFile(ByVal url As Url) As Boolean
      If GetPlaylistFormat(url) <> PlaylistFormat.Asx OrElse Not IO.File.Exists(url.Location) Then Return False
      Dim content As String = IO.File.ReadAllText(url.Location)
      Dim entries As Integer = Text.RegularExpressions.Regex.Matches(content, "<entry\b", Text.RegularExpressions.RegexOptions.IgnoreCase).Count
      Return entries <= 1 AndAlso content.IndexOf("<ref", StringComparison.OrdinalIgnoreCase) <> -1
    End Function

    ''' <summary>
    ''' The tag format a file of this type carries.
    ''' </summary>
    Public Shared Function GetTagFormatFromUrl(ByVal url As Url) As FileTagFormats
      Select Case GetCodecFromUrl(url)
        Case FileCodec.Mp3, FileCodec.Dsd : Return FileTagFormats.Id3
        Case FileCodec.Aac, FileCodec.Alac, FileCodec.AacNoContainer : Return If(GetExtension(url).Equals(".aac", StringComparison.OrdinalIgnoreCase), FileTagFormats.Id3, FileTagFormats.Mpeg4)
        Case FileCodec.Video : Return If(mp4ContainerExtensions.Contains(GetExtension(url)), FileTagFormats.Mpeg4, FileTagFormats.None)
        Case FileCodec.Flac, FileCodec.Ogg, FileCodec.Opus, FileCodec.Spx : Return FileTagFormats.VorbisComment
        Case FileCodec.Wma : Return FileTagFormats.Wma
        Case FileCodec.Wave : Return FileTagFormats.Wave
        Case FileCodec.Aiff : Return FileTagFormats.Aiff
        Case FileCodec.WavPack, FileCodec.Mpc, FileCodec.Tak, FileCodec.Generic : Return FileTagFormats.Ape
        Case Else : Return FileTagFormats.None
      End Select
    End Function

#End Region

#Region " Reading and writing files "

    Private Shared Function OpenTagFile(ByVal url As Url) As TagLib.File
      Return TagLib.File.Create(New TagLib.File.LocalFileAbstraction(url.Location), GetMimeTypeForTagLib(url), TagLib.ReadStyle.Average)
    End Function

    Private Shared Function GetMimeTypeForTagLib(ByVal url As Url) As String
      Return "taglib/" & GetExtension(url).TrimStart("."c).ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Reads a file: its tags, pictures (as entries embedded in the file), audio properties, size
    ''' and date.
    ''' </summary>
    Public Shared Function GetFile(ByVal url As Url, ByVal codec As FileCodec) As MediaFile
      Dim file As New MediaFile() With {.Url = url}
      Dim tags As New List(Of TagCodeValuePair)
      If url.Scheme <> UrlScheme.Web Then
        Dim info As New IO.FileInfo(url.Location)
        If Not info.Exists Then Throw New FileNotFoundException("File not found", url.Location)
        file.FileSizeInBytes = info.Length
        file.DateModified = info.LastWriteTimeUtc
      End If
      file.TagVersion = TagFormat.None
      Using tagFile As TagLib.File = OpenTagFile(url)
        Tagging.ReadTags(tagFile, GetTagFormatFromUrl(url), tags, file)
        Dim properties As TagLib.Properties = tagFile.Properties
        If properties IsNot Nothing Then
          file.Duration = New Duration(CLng(properties.Duration.TotalMilliseconds))
          file.SampleRate = properties.AudioSampleRate
          file.ChannelCount = properties.AudioChannels
          Dim bitrateType As BitrateType = If(IsLosslessCodec(codec), BitrateType.Lossless, BitrateType.Constant)
          For Each tagCodec As TagLib.ICodec In properties.Codecs
            If TypeOf tagCodec Is TagLib.Mpeg.AudioHeader Then
              Dim header As TagLib.Mpeg.AudioHeader = DirectCast(tagCodec, TagLib.Mpeg.AudioHeader)
              If header.XingHeader.Present OrElse header.VBRIHeader.Present Then bitrateType = BitrateType.Variable
            End If
          Next
          file.Bitrate = New Bitrate(bitrateType, CShort(Math.Min(Short.MaxValue, properties.AudioBitrate)))
        End If
      End Using
      ' Title, artists, album, year and genre have fields of their own in the file; the other
      ' tags go through Initialise.
      Dim ownFields As New List(Of TagCodeValuePair)
      For i As Integer = tags.Count - 1 To 0 Step -1
        Select Case tags(i).Code
          Case TagCode.Title, TagCode.Artist, TagCode.AlbumArtist, TagCode.Album, TagCode.Year, TagCode.Genre
            ownFields.Add(tags(i))
            tags.RemoveAt(i)
        End Select
      Next
      file.Initialise(tags)
      For Each tag As TagCodeValuePair In ownFields
        file(tag.Code) = tag.Value
      Next
      If file.Tags(TagCode.Title).Length = 0 AndAlso url.Scheme <> UrlScheme.Web Then file.SetArtistAndTitleFromFilename()
      file.Status = MediaFileStatus.Opened
      Return file
    End Function

    ''' <summary>
    ''' The pictures embedded in a file, in order.
    ''' </summary>
    Public Shared Function GetFileArtwork(ByVal url As Url) As List(Of Picture)
      Dim pictures As New List(Of Picture)
      If url.Scheme = UrlScheme.Web OrElse Not IO.File.Exists(url.Location) Then Return pictures
      Try
        Using tagFile As TagLib.File = OpenTagFile(url)
          For Each tagPicture As TagLib.IPicture In tagFile.Tag.Pictures
            pictures.Add(Tagging.ToPicture(tagPicture))
          Next
        End Using
      Catch ex As TagLib.UnsupportedFormatException
      Catch ex As TagLib.CorruptFileException
      End Try
      Return pictures
    End Function

    ''' <summary>
    ''' The raw tags a file holds in one tag format (None: the file's own format), as the field
    ''' names of that format with the codes they map to; pictures come as Picture values.
    ''' </summary>
    Public Shared Function GetFileTags(ByVal url As Url, ByVal format As TagFormat, ByVal includeEmpty As Boolean) As List(Of TagValuePair)
      If format = TagFormat.Id3v1 Then
        Using stream As New FileStream(url.Location, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
          Return Tagging.Id3.ReadId3V1Tags(stream, includeEmpty)
        End Using
      End If
      Using tagFile As TagLib.File = OpenTagFile(url)
        Return Tagging.GetRawTags(tagFile, format, GetTagFormatFromUrl(url), includeEmpty)
      End Using
    End Function

    ''' <summary>
    ''' One tag read straight from the file (as the lyrics, which the library does not keep).
    ''' </summary>
    Public Shared Function GetFileTags(ByVal url As Url, ByVal code As TagCode) As String
      Using tagFile As TagLib.File = OpenTagFile(url)
        Return Tagging.GetTagValue(tagFile, code, GetTagFormatFromUrl(url))
      End Using
    End Function

    ''' <summary>
    ''' Writes all the tags the library holds for the file, and the pictures given (Nothing keeps
    ''' the pictures in the file), to the file.
    ''' </summary>
    Public Shared Sub SaveFile(ByVal file As MediaFile, ByVal pictures As List(Of Picture))
      Using tagFile As TagLib.File = OpenTagFile(file.Url)
        Tagging.WriteTags(tagFile, file, GetTagFormatFromUrl(file.Url))
        If pictures IsNot Nothing Then Tagging.WritePictures(tagFile, pictures)
        tagFile.Save()
      End Using
      file.DateModified = IO.File.GetLastWriteTimeUtc(file.Url.Location)
    End Sub

    Public Shared Sub SaveRating(ByVal file As MediaFile)
      Using tagFile As TagLib.File = OpenTagFile(file.Url)
        Tagging.WriteRating(tagFile, file.Rating, GetTagFormatFromUrl(file.Url))
        tagFile.Save()
      End Using
    End Sub

    ''' <summary>
    ''' Writes the tags given, as fields of the tag format given, to the file, with the pictures,
    ''' and takes those with a code into the file's tags in the library.
    ''' </summary>
    Public Shared Sub SetFileTags(ByVal file As MediaFile, ByVal tags As List(Of TagValuePair), ByVal pictures As List(Of Picture), ByVal saveAsFormat As TagFormat)
      Using tagFile As TagLib.File = OpenTagFile(file.Url)
        Tagging.SetRawTags(tagFile, tags, saveAsFormat, GetTagFormatFromUrl(file.Url))
        If pictures IsNot Nothing Then
          Tagging.EnsureTag(tagFile, GetTagFormatFromUrl(file.Url))
          Tagging.WritePictures(tagFile, pictures)
        End If
        tagFile.Save()
      End Using
      For Each pair As TagValuePair In tags
        If pair.Code <> TagCode.None AndAlso TypeOf pair.Value Is String Then file(pair.Code) = CStr(pair.Value)
      Next
      file.DateModified = IO.File.GetLastWriteTimeUtc(file.Url.Location)
    End Sub

    ''' <summary>
    ''' Removes every tag from the file.
    ''' </summary>
    Public Shared Sub RemoveTags(ByVal file As MediaFile)
      Using tagFile As TagLib.File = OpenTagFile(file.Url)
        tagFile.RemoveTags(TagLib.TagTypes.AllTags)
        tagFile.Save()
      End Using
      ' The library's copy is read again from the stripped file, as a saved file's is.
      file.Synchronise(New MediaFile(file.Url), True, True)
      FileManager.UpdateCache(file)
    End Sub

#End Region

#Region " Encoding and ReplayGain "

    ''' <summary>
    ''' Converts a file with the encoding profile into a file beside it (or a temporary file),
    ''' levelling its volume to the gain type when asked.
    ''' </summary>
    Public Shared Function Encode(ByVal file As MediaFile, ByVal encodingProfile As EncodingProfile, ByVal levelVolume As Boolean, ByVal levelVolumeType As GainType, ByVal useTempFile As Boolean) As MediaFile
      Dim targetUrl As Url = If(useTempFile, New Url(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & GetDefaultFileExtension(encodingProfile.Codec))), New Url(Path.ChangeExtension(file.Url.Location, GetDefaultFileExtension(encodingProfile.Codec))))
      ' The encoder takes a linear factor: 1 leaves the volume as it is.
      Dim amplification As Double = 1.0
      If levelVolume Then
        Dim gain As GainInformation = file.GetReplayGainValues(levelVolumeType)
        If gain IsNot Nothing AndAlso Not gain.IsEmpty Then amplification = Math.Pow(10, gain.AdjustmentDb / 20)
      End If
      Encode(file, encodingProfile, 0, amplification, targetUrl)
      Dim encoded As MediaFile = GetFile(targetUrl, encodingProfile.Codec)
      file.CopyTagsTo(encoded)
      Return encoded
    End Function

    ''' <summary>
    ''' A profile with its own settings (WMA) encodes directly; any other runs the codec's
    ''' encoder program with the profile's parameters, the decoded audio on its standard input
    ''' and the target file in place of [outputfile] (or last).
    ''' </summary>
    Public Shared Sub Encode(ByVal file As MediaFile, ByVal encodingProfile As EncodingProfile, ByVal targetSampleRate As Integer, ByVal amplificationLevel As Double, ByVal encodeToUrl As Url)
      If TypeOf encodingProfile Is CustomEncodingProfile Then
        FileEncoder.Encode(file, DirectCast(encodingProfile, CustomEncodingProfile), amplificationLevel, encodeToUrl)
        Return
      End If
      If encodingProfile.Codec = FileCodec.Wave OrElse encodingProfile.Codec = FileCodec.Pcm Then
        FileEncoder.Encode(file, encodingProfile.Codec, targetSampleRate, encodeToUrl.Location, Nothing, amplificationLevel)
        Return
      End If
      Dim profile As FileSupportProfile = GetProfile(encodingProfile.Codec)
      If profile Is Nothing OrElse profile.GetEncoderExePath().IsEmpty Then Throw New NotSupportedException("No encoder for " & encodingProfile.Codec.ToString())
      Dim parameters As String = If(encodingProfile.EncodingParameters, "")
      Dim target As String = """" & encodeToUrl.Location & """"
      parameters = If(parameters.Contains("[outputfile]"), parameters.Replace("[outputfile]", target), parameters & " " & target)
      FileEncoder.Encode(file, encodingProfile.Codec, targetSampleRate, """" & profile.GetEncoderExePath().Location & """ " & parameters, encodingProfile.LossyWavParameters, amplificationLevel)
    End Sub

#End Region

  End Class

End Namespace
