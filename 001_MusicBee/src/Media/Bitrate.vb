' Holds the media value types used to describe audio files: textual bitrates, per-format encoder
' support with its encoding profiles, replay gain values, tag-name mappings and a PCM wave header
' builder. A FileSupportProfile owns a list of EncodingProfile and CustomEncodingProfile entries
' that are looked up by FileEncodingCategory, first match wins. GainCollection turns "name=value"
' tag strings into GainInformation entries for track and album gain, and its ToString writes them
' back in the same naming. Several members read the shared Localisation and Settings objects, so
' their results follow the current language and number-format settings.
Namespace Media

''' <summary>
''' Represents bitrate details.
''' </summary>
Friend Structure Bitrate

    ''' <summary>
    ''' Value is in kilobits per second for parsed constant and variable rates, and TryParse sets it
    ''' to -1 for the "Lossless" text.
    ''' </summary>
    Public Type As BitrateType
    Public Value As Short

    Public Sub New(type As BitrateType)
        Me.Type = type
    End Sub

    Public Sub New(type As BitrateType, value As Short)
        Me.Type = type
        Me.Value = value
    End Sub

    ''' <summary>
    ''' A new instance each call, with type Unknown and Value left at 0.
    ''' </summary>
    Public Shared ReadOnly Property Empty() As Bitrate
        Get
            Return New Bitrate(BitrateType.Unknown)
        End Get
    End Property

    ''' <summary>
    ''' Fills this structure in place from display text and returns whether a usable bitrate was
    ''' read; a parse that succeeds with a value of 0 still sets the type but returns False.
    ''' </summary>
    Public Function TryParse(value As String) As Boolean
        If value Is Nothing Then
            ' Null input leaves Value as it was and only marks the type Unknown.
            Me.Type = BitrateType.Unknown
            Return False
        ElseIf String.Compare(value, Localisation.UnknownValue, StringComparison.OrdinalIgnoreCase) = 0 Then
            ' The localised "unknown" text counts as a successful parse, even though no value is
            ' read.
            Me.Type = BitrateType.Unknown
            Return True
        ElseIf String.Compare(value, "Lossless", StringComparison.OrdinalIgnoreCase) = 0 Then
            Me.Type = BitrateType.Lossless
            ' -1 makes ToString print "Lossless" instead of a number.
            Me.Value = -1
            Return True
        ElseIf value.EndsWith("K", StringComparison.OrdinalIgnoreCase) Then
            ' Strips the trailing "K", so "128K" parses to Constant 128; text such as "128K VBR"
            ' ends in "R" and falls through to the next branch.
            If Not Short.TryParse(value.Substring(0, value.Length - 1), Me.Value) Then
                Me.Type = BitrateType.Unknown
                Return False
            Else
                Me.Type = BitrateType.Constant
                Return (Me.Value <> 0)
            End If
        ElseIf value.EndsWith("K VBR", StringComparison.OrdinalIgnoreCase) Then
            ' Removes the five characters "K VBR", so "192K VBR" gives Variable 192.
            value = value.Substring(0, value.Length - 5)
            If Not Short.TryParse(value, Me.Value) Then
                Me.Type = BitrateType.Unknown
                Return False
            Else
                Me.Type = BitrateType.Variable
                Return (Me.Value <> 0)
            End If
        ElseIf Not Short.TryParse(value, Me.Value) Then
            ' Plain text that is not a whole number within the Short range ends here as Unknown.
            Me.Type = BitrateType.Unknown
            Return False
        Else
            Me.Type = BitrateType.Constant
            ' A bare number of 16000 or more is read as bits per second and scaled to kilobits, so
            ' "32000" becomes 32; smaller numbers are taken as kilobits already.
            If Me.Value >= 16000 Then Me.Value = CShort(Me.Value \ 1000)
            Return (Me.Value <> 0)
        End If
    End Function

    ''' <summary>
    ''' Writes the forms TryParse reads, except for Average, whose "k ABR" suffix has no matching
    ''' branch in TryParse. A Lossless value above zero is shown as a plain kilobit rate.
    ''' </summary>
    Public Overrides Function ToString() As String
        Select Case Me.Type
            Case BitrateType.Variable
                Return Me.Value.ToString() & "k VBR"
            Case BitrateType.Constant
                Return Me.Value.ToString() & "k"
            Case BitrateType.Average
                Return Me.Value.ToString() & "k ABR"
            Case BitrateType.Lossless
                If Me.Value <= 0 Then
                    Return "Lossless"
                Else
                    Return Me.Value.ToString() & "k"
                End If
            Case Else
                Return Localisation.GetTranslation("Main.msg.UnkBitrat", "Unknown Bitrate")
        End Select
    End Function

    ''' <summary>
    ''' Two bitrates are equal only when both the type and the value match, so Lossless with -1
    ''' differs from Lossless with 0.
    ''' </summary>
    Public Shared Operator =(bitrate1 As Bitrate, bitrate2 As Bitrate) As Boolean
        Return (bitrate1.Type = bitrate2.Type) AndAlso (bitrate1.Value = bitrate2.Value)
    End Operator

    Public Shared Operator <>(bitrate1 As Bitrate, bitrate2 As Bitrate) As Boolean
        Return (bitrate1.Type <> bitrate2.Type) OrElse (bitrate1.Value <> bitrate2.Value)
    End Operator

End Structure

''' <summary>
''' This class contains information about a file type's support features.
''' </summary>
Friend Class FileSupportProfile

    ''' <summary>
    ''' Represents an audio format e.g. Flac, AAC, WMA, MPEG.
    ''' </summary>
    Public Codec As FileCodec

    ''' <summary>
    ''' Gets or sets the file description of the handled type e.g. Lossless File.
    ''' </summary>
    Public Name As String = Nothing

    ''' <summary>
    ''' Gets or sets a setting that specifies whether the file support is enabled.
    ''' </summary>
    Public Enabled As Boolean = False


    ''' <summary>
    ''' Gets or sets the default file extension for this file type e.g. .mp3.
    ''' </summary>
    Public DefaultFileExtension As String = Nothing

    ''' <summary>
    ''' Gets or sets the encoding parameters for this file type.
    ''' </summary>
    Public EncodingProfiles As New List(Of EncodingProfile)

    Public LossyWavEnabled As Boolean = False

    Public GainExePath As Url = Url.Empty
    Public GainCalculateArguments As String = Nothing
    Public GainWriteTrackArguments As String = Nothing
    Public GainWriteAlbumArguments As String = Nothing
    Public GainRemoveArguments As String = Nothing

    ''' <summary>
    ''' EncoderExePath is the configured location, and validatedEncoderExePath caches the result of
    ''' resolving it; the two flags cache IsEncodingSupported until Reset is called.
    ''' </summary>
    Public EncoderExePath As Url = Url.Empty
    Private validatedEncoderExePath As Url = Url.Empty
    Private encodingSupported As Boolean = False
    Private capabilitiesLoaded As Boolean = False

    ''' <summary>
    ''' Call after changing Enabled, Codec or EncoderExePath, so the next IsEncodingSupported and
    ''' GetEncoderExePath calls work out their results again.
    ''' </summary>
    Public Sub Reset()
        Me.capabilitiesLoaded = False
        Me.validatedEncoderExePath = Url.Empty
    End Sub

    ''' <summary>
    ''' Fixed by codec alone; the encoding profiles and settings play no part.
    ''' </summary>
    Public ReadOnly Property IsLossless() As Boolean
        Get
            Select Case Me.Codec
                Case FileCodec.Flac, FileCodec.WavPack, FileCodec.Tak, FileCodec.Wave, FileCodec.Alac
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Worked out once and cached: a disabled profile is never supported, Wma and Wave are
    ''' supported without an external encoder, and every other codec needs GetEncoderExePath to
    ''' resolve a non-empty path.
    ''' </summary>
    Public ReadOnly Property IsEncodingSupported() As Boolean
        Get
            If Not Me.capabilitiesLoaded Then
                Me.encodingSupported = False
                If Me.Enabled Then
                    If Me.Codec = FileCodec.Wma OrElse Me.Codec = FileCodec.Wave Then
                        Me.encodingSupported = True
                    ElseIf Not Me.GetEncoderExePath().IsEmpty Then
                        Me.encodingSupported = True
                    End If
                End If
                Me.capabilitiesLoaded = True
            End If
            Return Me.encodingSupported
        End Get
    End Property

    ''' <summary>
    ''' Checks whether the encoding profiles for the major file formats are enabled in conversion settings.
    ''' </summary>
    Public ReadOnly Property IsEncodingEnabled() As Boolean
        Get
            Dim conversionSetting As FileSupportProfile = Nothing
            ' Wave is reported as enabled even when this profile or its conversion setting is
            ' disabled.
            If Me.Codec = FileCodec.Wave Then Return True
            ' Otherwise both this profile and the entry for the same codec in
            ' Settings.FileConversionSettings must be enabled; a codec with no entry gives False.
            Return (Me.Enabled AndAlso Settings.FileConversionSettings.TryGetValue(Me.Codec, conversionSetting) AndAlso conversionSetting.Enabled)
        End Get
    End Property

    ''' <summary>
    ''' Clones this instance of File Support Profile.
    ''' </summary>
    ''' <returns>A clone instance of this object.</returns>
    Public Function Clone() As FileSupportProfile
        ' Only the codec, encoder path and encoding profiles are copied, the profiles through
        ' their own Clone; Name, Enabled, the gain fields and the cached state keep their defaults
        ' in the copy.
        Dim copy As New FileSupportProfile()
        copy.Codec = Me.Codec
        copy.EncoderExePath = Me.EncoderExePath
        For Each profile As EncodingProfile In Me.EncodingProfiles
            copy.EncodingProfiles.Add(profile.Clone())
        Next
        Return copy
    End Function

    ''' <summary>
    ''' Resolves EncoderExePath through FileLocation.FindFile and keeps the result until Reset; an
    ''' empty result is not cached, so the lookup is tried again on the next call.
    ''' </summary>
    Public Function GetEncoderExePath() As Url
        ' Locks on this instance so that concurrent callers do not resolve and store the path at
        ' the same time.
        SyncLock Me
            If Me.validatedEncoderExePath.IsEmpty Then
                Me.validatedEncoderExePath = FileLocation.FindFile(CStr(Me.EncoderExePath))
            End If
        End SyncLock
        Return Me.validatedEncoderExePath
    End Function

    ''' <summary>
    ''' Returns the parameters of the first profile whose category matches, or an empty string when
    ''' no profile has that category.
    ''' </summary>
    Public Function GetEncodingParameters(category As FileEncodingCategory) As String
        For Each profile As EncodingProfile In Me.EncodingProfiles
            If profile.Category = category Then Return profile.EncodingParameters
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Updates the first profile with that category, whatever its class; only when none exists is a
    ''' Standard profile added for this codec. A Nothing lossyWavParameters is stored as it is on
    ''' update, but on the add path the constructor replaces it with a default.
    ''' </summary>
    Public Sub SetEncodingParameters(category As FileEncodingCategory, encodingParameters As String, lossyWavParameters As String)
        For Each profile As EncodingProfile In Me.EncodingProfiles
            If profile.Category = category Then
                profile.EncodingParameters = encodingParameters
                profile.LossyWavParameters = lossyWavParameters
                Return
            End If
        Next
        Me.EncodingProfiles.Add(New EncodingProfile(Me.Codec, FileCodecProfile.Standard, category, encodingParameters, lossyWavParameters))
    End Sub

    Public Sub SetEncodingParameters(category As FileEncodingCategory, codecProfile As FileCodecProfile, bitrateType As BitrateType, bitrateValue As Int32, sampleRate As Int32, channelMode As ChannelMode)
        ' Only CustomEncodingProfile entries are matched here, so a plain profile with the same
        ' category is left alone and a custom one is added after it.
        For Each item As EncodingProfile In Me.EncodingProfiles
            Dim profile As CustomEncodingProfile = TryCast(item, CustomEncodingProfile)
            If profile IsNot Nothing AndAlso profile.Category = category Then
                profile.CodecProfile = codecProfile
                profile.BitrateType = bitrateType
                profile.BitrateValue = bitrateValue
                profile.SampleRate = sampleRate
                profile.ChannelMode = channelMode
                Return
            End If
        Next
        ' A profile appended here comes after any existing entry of the same category, and the
        ' first-match lookups in this class keep returning that earlier entry.
        Me.EncodingProfiles.Add(New CustomEncodingProfile(Me.Codec, codecProfile, category, bitrateType, bitrateValue, sampleRate, channelMode))
    End Sub

    ''' <summary>
    ''' Same first-match rule as GetEncodingParameters, and an empty string when nothing matches.
    ''' </summary>
    Public Function GetLossyWavParameters(category As FileEncodingCategory) As String
        For Each profile As EncodingProfile In Me.EncodingProfiles
            If profile.Category = category Then Return profile.LossyWavParameters
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Returns Nothing when no profile has the category.
    ''' </summary>
    Public Function GetEncodingProfile(category As FileEncodingCategory) As EncodingProfile
        For Each profile As EncodingProfile In Me.EncodingProfiles
            If profile.Category = category Then Return profile
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Gets the name of the corresponding file type.
    ''' </summary>
    Public NotOverridable Overrides Function ToString() As String
        ' Returns Nothing while Name has not been set.
        Return Me.Name
    End Function

End Class

''' <summary>
''' The encoding profile for a particular file type.
''' </summary>
Friend Class EncodingProfile

    ''' <summary>
    ''' Gets or sets the codec of the encoding profile instance.
    ''' </summary>
    Public Codec As FileCodec

    ''' <summary>
    ''' Gets or sets the codec profile of the encoding profile.
    ''' </summary>
    Public CodecProfile As FileCodecProfile

    ''' <summary>
    ''' Gets or sets the encoder category of the formatting profile.
    ''' </summary>
    Public Category As FileEncodingCategory

    ''' <summary>
    ''' Gets or sets the parameters for external encoding.
    ''' </summary>
    Public EncodingParameters As String

    ''' <summary>
    ''' Gets or sets the parameters for Lossy wav encoding.
    ''' </summary>
    Public LossyWavParameters As String

#Region " Constructors "

    ''' <summary>
    ''' Leaves every field at its default; the derived CustomEncodingProfile constructor relies on
    ''' this one.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Constructs a new instance of the EncodingProfile class.
    ''' </summary>
    Public Sub New(codec As FileCodec, codecProfile As FileCodecProfile, category As FileEncodingCategory, encodingParameters As String, lossyWavParameters As String)
        Me.Codec = codec
        Me.CodecProfile = codecProfile
        Me.Category = category
        Me.EncodingParameters = encodingParameters
        ' A missing LossyWav setting is filled in only for Flac, WavPack, Tak and Alac; for
        ' example Flac with Archiving gets "--extreme". Other codecs, Wave among them, keep
        ' Nothing.
        If lossyWavParameters Is Nothing Then
            Select Case codec
                Case FileCodec.Flac, FileCodec.WavPack, FileCodec.Tak, FileCodec.Alac
                    Select Case category
                        Case FileEncodingCategory.Portable, FileEncodingCategory.SmallSize
                            lossyWavParameters = "--portable"
                        Case FileEncodingCategory.Archiving
                            lossyWavParameters = "--extreme"
                        Case Else
                            lossyWavParameters = "--standard"
                    End Select
            End Select
        End If
        Me.LossyWavParameters = lossyWavParameters
    End Sub

    ''' <summary>
    ''' Clones the current instance of the encoding profile class.
    ''' </summary>
    ''' <returns>A copy of the current encoding profile.</returns>
    Public Overridable Function Clone() As EncodingProfile
        ' Passing the current LossyWavParameters through the constructor means a Nothing value is
        ' copied as Nothing for lossy codecs but given the category default for the four lossless
        ' ones.
        Return New EncodingProfile(Me.Codec, Me.CodecProfile, Me.Category, Me.EncodingParameters, Me.LossyWavParameters)
    End Function

#End Region

#Region " Overrides "

    ''' <summary>
    ''' Gives the display label for the category, and for the lossless codecs it names the
    ''' compression level instead of a quality level.
    ''' </summary>
    Public Overrides Function ToString() As String
        Select Case Me.Codec
            Case FileCodec.Flac, FileCodec.WavPack, FileCodec.Alac, FileCodec.Tak
                ' For lossless codecs only Portable counts as maximum compression; every other
                ' category, SmallSize included, shows as standard.
                If Me.Category = FileEncodingCategory.Portable Then
                    Return Localisation.GetTranslation("Main.msg.MinFiSi", "Maximum Compression")
                Else
                    Return Localisation.GetTranslation("Main.msg.StdFiSi", "Standard Compression")
                End If
            Case Else
                Select Case Me.Category
                    Case FileEncodingCategory.SmallSize
                        Return Localisation.GetTranslation("Main.msg.SmFiSi", "Small File Size")
                    Case FileEncodingCategory.Portable
                        Return Localisation.GetTranslation("Main.msg.PoDeLi", "Standard Quality")
                    Case FileEncodingCategory.HighQuality
                        Return Localisation.GetTranslation("Main.msg.HiQu", "High Quality")
                    Case FileEncodingCategory.Archiving
                        Return Localisation.GetTranslation("Main.msg.Archiving", "Maximum Quality")
                End Select
        End Select
        ' Reached for a lossy codec whose category has no label, such as Custom, so callers can
        ' receive Nothing.
        Return Nothing
    End Function

#End Region

End Class

''' <summary>
''' The encoding profile for a custom configured encoding profile.
''' </summary>
Friend Class CustomEncodingProfile
    Inherits EncodingProfile

    ''' <summary>
    ''' BitrateValue is in bits per second for Constant and Average, and a quality percentage for
    ''' Variable, as ToString formats it; SampleRate is in hertz.
    ''' </summary>
    Public BitrateType As BitrateType
    Public BitrateValue As Integer
    Public SampleRate As Integer
    Public ChannelMode As ChannelMode
    Public EnforceIsoCompliance As Boolean

    ''' <summary>
    ''' Constructs a new instance of the EncodingProfile class.
    ''' </summary>
    Public Sub New(codec As FileCodec, codecProfile As FileCodecProfile, category As FileEncodingCategory, bitrateType As BitrateType, bitrateValue As Integer, sampleRate As Integer, channelMode As ChannelMode)
        ' EncodingParameters and LossyWavParameters are not set here and stay Nothing, so the
        ' parameter getters of FileSupportProfile return Nothing for these profiles.
        Me.Codec = codec
        Me.CodecProfile = codecProfile
        Me.Category = category
        Me.BitrateType = bitrateType
        Me.BitrateValue = bitrateValue
        Me.SampleRate = sampleRate
        Me.ChannelMode = channelMode
    End Sub

#Region " Overrides "

    ''' <summary>
    ''' Copies EnforceIsoCompliance separately because the constructor has no parameter for it.
    ''' </summary>
    Public NotOverridable Overrides Function Clone() As EncodingProfile
        Dim copy As New CustomEncodingProfile(Me.Codec, Me.CodecProfile, Me.Category, Me.BitrateType, Me.BitrateValue, Me.SampleRate, Me.ChannelMode)
        copy.EnforceIsoCompliance = Me.EnforceIsoCompliance
        Return copy
    End Function

    Public NotOverridable Overrides Function ToString() As String
        ' Profiles outside the Custom category show the same label as a plain profile.
        If Me.Category <> FileEncodingCategory.Custom Then Return MyBase.ToString()
        Dim output As String = Nothing

        ' A codec profile other than the two listed leaves output as Nothing, which the string
        ' appends below treat as empty.
        Select Case Me.CodecProfile
            Case FileCodecProfile.Standard
                output = ""
            Case FileCodecProfile.WmaProfessional
                output = "PRO "
        End Select

        Select Case Me.BitrateType
            Case BitrateType.Constant, BitrateType.Average
                ' Integer division to kilobits, so 192000 gives "192 kps, ".
                output &= (Me.BitrateValue \ 1000).ToString() & " kps, "
            Case BitrateType.Variable
                output &= Me.BitrateValue & "% quality, "
        End Select

        ' Sample rates not listed add no text.
        Select Case Me.SampleRate
            Case 8000
                output &= "8 kHz, "
            Case 16000
                output &= "16 kHz, "
            Case 22050
                output &= "22 kHz, "
            Case 32000
                output &= "32 kHz, "
            Case 44100
                output &= "44 kHz, "
            Case 48000
                output &= "48 kHz, "
            Case 88200
                output &= "88 kHz, "
            Case 96000
                output &= "96 kHz, "
        End Select

        Select Case Me.ChannelMode
            Case ChannelMode.Mono
                output &= "Mono, "
            Case ChannelMode.Stereo, ChannelMode.JointStereo
                output &= "Stereo, "
            Case ChannelMode.Three
                output &= "3 Channels, "
            Case ChannelMode.Four
                output &= "4 Channels, "
            Case ChannelMode.Six
                output &= "5.1 Channels, "
            Case ChannelMode.Eight
                output &= "7.1 Channels, "
        End Select

        ' Each part above ends in ", ", so WmaProfessional at Constant 192000, 44100 Hz and Stereo
        ' gives "PRO 192 kps, 44 kHz, Stereo,  CBR".
        Select Case Me.BitrateType
            Case BitrateType.Constant
                Return output & " CBR"
            Case BitrateType.Average
                Return output & " ABR"
            Case BitrateType.Variable
                Return output & " VBR"
            Case Else
                Return output
        End Select
    End Function

#End Region

End Class

''' <summary>
''' Describes the state of a file on the file system.
''' </summary>
Friend Class FileInfo
    Public Exists As Boolean
    Public Length As Long
    Public DateCreated As DateTime
    Public DateModified As DateTime
End Class

''' <summary>
''' A collection of replay gain information.
''' </summary>
Friend NotInheritable Class GainCollection
    Inherits List(Of KeyValuePair(Of GainType, GainInformation))

    ''' <summary>
    ''' Lookup is a linear scan of the list; the first entry with the key wins, and a missing key
    ''' returns Nothing instead of throwing.
    ''' </summary>
    Default Public Overloads ReadOnly Property Item(key As GainType) As GainInformation
        Get
            For Each entry As KeyValuePair(Of GainType, GainInformation) In Me
                If entry.Key = key Then
                    Return entry.Value
                End If
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Uses the same linear scan as the indexer, so duplicate keys do not change the result.
    ''' </summary>
    Public Overloads Function ContainsKey(key As GainType) As Boolean
        For Each entry As KeyValuePair(Of GainType, GainInformation) In Me
            If entry.Key = key Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' value is left as it was when no entry with the key is found.
    ''' </summary>
    Public Overloads Function TryGetValue(key As GainType, ByRef value As GainInformation) As Boolean
        For Each entry As KeyValuePair(Of GainType, GainInformation) In Me
            If entry.Key = key Then
                value = entry.Value
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Appends without checking for an existing key, so the same GainType can appear twice.
    ''' </summary>
    Public Overloads Sub Add(key As GainType, value As GainInformation)
        MyBase.Add(New KeyValuePair(Of GainType, GainInformation)(key, value))
    End Sub

    ''' <summary>
    ''' Reads entries of the form "replaygain_track_gain=-6.5 dB", where the name is the first 21
    ''' characters and the value starts at character 22, skipping the one separator character
    ''' without checking it. Entries are appended to whatever the collection already holds.
    ''' </summary>
    Public Sub Parse(values As String())
        Dim track As New GainInformation()
        Dim album As New GainInformation()

        For Each value As String In values
            ' More than 22 characters ensures at least one character of value after the name and
            ' separator.
            If value IsNot Nothing AndAlso value.Length > 22 Then
                Dim name As String = value.Substring(0, 21)
                If String.Compare(name, "replaygain_track_gain", StringComparison.OrdinalIgnoreCase) = 0 Then
                    ' The gain text decides whether track gain exists: a non-blank value marks it
                    ' non-empty even if the number fails to parse.
                    track.TryParse(value.Substring(22))
                ElseIf String.Compare(name, "replaygain_track_peak", StringComparison.OrdinalIgnoreCase) = 0 Then
                    ' A peak alone never makes the entry non-empty, so a track with a peak but no
                    ' gain adds nothing to the collection. The peak is parsed with the current
                    ' culture.
                    Double.TryParse(value.Substring(22), track.PeakAmplitude)
                ElseIf String.Compare(name, "replaygain_album_gain", StringComparison.OrdinalIgnoreCase) = 0 Then
                    album.TryParse(value.Substring(22))
                ElseIf String.Compare(name, "replaygain_album_peak", StringComparison.OrdinalIgnoreCase) = 0 Then
                    Double.TryParse(value.Substring(22), album.PeakAmplitude)
                End If
            End If
        Next

        ' Only gains that were seen are added, with track always before album.
        If Not track.IsEmpty Then Me.Add(GainType.Track, track)
        If Not album.IsEmpty Then Me.Add(GainType.Album, album)
    End Sub

    ''' <summary>
    ''' Writes each track or album entry as two "name=value" items, each ending with a null
    ''' character, formatting the numbers in the current culture; entries of any other GainType are
    ''' skipped.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim output As String = ""
        For Each info As KeyValuePair(Of GainType, GainInformation) In Me
            If info.Key = GainType.Track Then
                output &= "replaygain_track_gain=" & info.Value.AdjustmentDb.ToString() & vbNullChar
                output &= "replaygain_track_peak=" & info.Value.PeakAmplitude.ToString() & vbNullChar
            ElseIf info.Key = GainType.Album Then
                output &= "replaygain_album_gain=" & info.Value.AdjustmentDb.ToString() & vbNullChar
                output &= "replaygain_album_peak=" & info.Value.PeakAmplitude.ToString() & vbNullChar
            End If
        Next
        Return output
    End Function

End Class

''' <summary>
''' Represents replay gain information for a file.
''' </summary>
Friend Class GainInformation

    ''' <summary>
    ''' isNullValue marks an instance with no gain yet; only the AdjustmentDb setter, TryParse and
    ''' the default constructor change it.
    ''' </summary>
    Public PeakAmplitude As Double
    Private adjustmentDbValue As Double
    Private isNullValue As Boolean

    ''' <summary>
    ''' Constructs a new instance of the GainInformation class.
    ''' </summary>
    Public Sub New()
        ' An instance built this way reports IsEmpty until a gain is set or parsed.
        Me.isNullValue = True
        Me.adjustmentDbValue = 0
        Me.PeakAmplitude = 0
    End Sub

    ''' <summary>
    ''' Constructs a new instance of the GainInformation class.
    ''' </summary>
    Public Sub New(adjustmentDb As Double, peakAmplitude As Double)
        ' Here isNullValue keeps its default False, so the instance is non-empty; a gain of
        ' exactly 0 is stored as 0.0000000001, which ToString shows as "0.00 dB" instead of "0.0
        ' dB".
        If adjustmentDb = 0 Then
            Me.adjustmentDbValue = 0.0000000001
        Else
            Me.adjustmentDbValue = adjustmentDb
        End If
        Me.PeakAmplitude = peakAmplitude
    End Sub

    ''' <summary>
    ''' Creates an instance of gain information that is empty.
    ''' </summary>
    Public Shared ReadOnly Property Empty() As GainInformation
        Get
            Return New GainInformation()
        End Get
    End Property

    ''' <summary>
    ''' Gets whether this instance of gain information is empty.
    ''' </summary>
    Public ReadOnly Property IsEmpty() As Boolean
        Get
            ' Depends only on the flag, not on whether the stored gain or peak is zero.
            Return Me.isNullValue
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the track gain's adjustment in decibels.
    ''' </summary>
    Public Property AdjustmentDb() As Double
        Get
            Return Me.adjustmentDbValue
        End Get
        Set(value As Double)
            ' Setting any value, 0 included, marks the instance as holding a gain.
            Me.isNullValue = False
            Me.adjustmentDbValue = value
        End Set
    End Property

    ''' <summary>
    ''' Gets the amplification value for the adjustment in decibels.
    ''' </summary>
    Public ReadOnly Property AdjustmentAmplification() As Double
        Get
            ' The gain is rounded to two decimals and then turned into a linear factor as 10 to
            ' the power of dB/20, so -6.02 dB gives about 0.5 and +6 dB about 1.995.
            Return Math.Pow(10, System.Math.Round(Me.AdjustmentDb, 2) / 20)
        End Get
    End Property

    ''' <summary>
    ''' Reads a gain such as "-6.50 dB" into adjustmentDbValue; null input is not handled before
    ''' Trim is called.
    ''' </summary>
    Public Function TryParse(dbValue As String) As Boolean
        dbValue = dbValue.Trim()
        ' Blank text marks the instance empty and fails; any other text marks it non-empty before
        ' the number is even read.
        Me.isNullValue = (dbValue.Length = 0)
        If Me.isNullValue Then Return False

        ' With a space, everything from the first space on is dropped, so "-6.50 dB" becomes
        ' "-6.50".
        Dim index As Integer = dbValue.IndexOf(" "c)
        If index = -1 Then
            ' Without a space a "dB" suffix is cut off, so "+3.2dB" becomes "+3.2"; text with no
            ' unit is left whole.
            index = dbValue.IndexOf("dB", StringComparison.OrdinalIgnoreCase)
            If index = -1 AndAlso Localisation.IsLocalised Then
                ' When the interface is translated, the translated unit text is also accepted as a
                ' suffix.
                index = dbValue.IndexOf(Localisation.GetTranslation("Main.msg.dB", "dB"), StringComparison.OrdinalIgnoreCase)
            End If
            If index <> -1 Then
                dbValue = dbValue.Substring(0, index).TrimEnd()
            End If
        Else
            dbValue = dbValue.Substring(0, index)
        End If

        ' Both separators are accepted: with a "." setting commas become dots, and otherwise dots
        ' become the configured separator, so "+3.2" reads as "+3,2" under a comma setting. A null
        ' provider uses the current culture, and only a sign and decimal point are allowed.
        If Settings.EnvironmentSettings.NumberDecimalSeparator = "."c Then
            Return Double.TryParse(dbValue.Replace(","c, "."c), Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowDecimalPoint, Nothing, Me.adjustmentDbValue)
        Else
            Return Double.TryParse(dbValue.Replace("."c, Settings.EnvironmentSettings.NumberDecimalSeparator), Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowDecimalPoint, Nothing, Me.adjustmentDbValue)
        End If
    End Function

    ''' <summary>
    ''' Returns an empty string for an empty instance, else one decimal place followed by the
    ''' translated "dB" unit.
    ''' </summary>
    Public NotOverridable Overrides Function ToString() As String
        If Me.isNullValue Then Return ""

        Dim db As String = Me.adjustmentDbValue.ToString("#0.0")
        ' The check is done with invariant formatting so it works under any culture; a non-zero
        ' gain that rounds to "0.0", such as 0.03, is shown with two decimals as "0.03 dB".
        If Me.adjustmentDbValue.ToString("#0.0", Globalization.CultureInfo.InvariantCulture) = "0.0" AndAlso Me.adjustmentDbValue <> 0 Then db = Me.adjustmentDbValue.ToString("#0.00")
        Return db & " " & Localisation.GetTranslation("Main.msg.dB", "dB")
    End Function

End Class

''' <summary>
''' Maps one tag identifier to the field name each tag format uses for it; ToString shows the
''' identifier.
''' </summary>
Friend NotInheritable Class CustomTagMapping
    Public Id, Id3v23Code, Id3v24Code As String
    Public WmaCode, Ape2Code, VorbisCommentsCode, MpegCode As String
    Public IsStandardTag As Boolean = True

    Public Sub New(id As String, id3v23Code As String, id3v24Code As String, wmaCode As String, vorbisCommentsCode As String, mpegCode As String, ape2Code As String)
        Me.Id = id
        Me.Id3v23Code = id3v23Code
        Me.Id3v24Code = id3v24Code
        Me.WmaCode = wmaCode
        Me.VorbisCommentsCode = vorbisCommentsCode
        Me.MpegCode = mpegCode
        ' A null or empty APEv2 name falls back to the identifier itself.
        If String.IsNullOrEmpty(ape2Code) Then
            Me.Ape2Code = id
        Else
            Me.Ape2Code = ape2Code
        End If
    End Sub

    Public Overrides Function ToString() As String
        Return Me.Id
    End Function
End Class

Friend Class WaveForm

    ''' <summary>
    ''' Builds the 44-byte RIFF WAVE header for PCM data with sampleRate samples per second and
    ''' numSamples samples per channel. Bits per sample are divided by 8 with integer division, so
    ''' sizes assume whole-byte samples.
    ''' </summary>
    Public Shared Function CreateWaveHeader(sampleRate As Int32, numChannels As Integer, numSamples As Integer, bitsPerSample As Integer) As Byte()
        Dim data As Byte() = New Byte(43) {}
        data(0) = &H52 'R'
        data(1) = &H49 'I'
        data(2) = &H46 'F'
        data(3) = &H46 'F'
        ' The RIFF size is the 36 header bytes after this field plus the data size; for 1000
        ' samples of 16-bit stereo the data is 1000 × 2 × 2 = 4000 bytes, giving 4036.
        Buffer.BlockCopy(New Int32() {36 + numSamples * numChannels * (bitsPerSample \ 8)}, 0, data, 4, 4)
        data(8) = &H57 'W'
        data(9) = &H41 'A'
        data(10) = &H56 'V'
        data(11) = &H45 'E'
        data(12) = &H66 'f'
        data(13) = &H6D 'm'
        data(14) = &H74 't'
        data(15) = &H20
        data(16) = &H10
        data(17) = &H0
        data(18) = &H0
        data(19) = &H0
        data(20) = &H1
        data(21) = &H0
        data(22) = CByte(numChannels)
        data(23) = &H0
        ' Writes the sample rate and then the bytes per second; 44100 Hz 16-bit stereo gives 44100
        ' × 2 × 2 = 176400.
        Buffer.BlockCopy(New Int32() {sampleRate, sampleRate * numChannels * (bitsPerSample \ 8)}, 0, data, 24, 8)
        ' Block alignment is bytes per frame across all channels, 4 for 16-bit stereo, followed by
        ' the bits per sample.
        Buffer.BlockCopy(New Int16() {CShort(numChannels * (bitsPerSample \ 8)), CShort(bitsPerSample)}, 0, data, 32, 4)
        data(36) = &H64 'd
        data(37) = &H61 'a
        data(38) = &H74 't
        data(39) = &H61 'a
        ' The data chunk size matches the data part of the RIFF size above, 4000 in the same
        ' example.
        Buffer.BlockCopy(New Int32() {numSamples * numChannels * (bitsPerSample \ 8)}, 0, data, 40, 4)
        Return data
    End Function


#Region " Conversion Methods "

    ''' <summary>
    ''' Converts a linear factor to decibels as 20·log10, so 0.5 gives about -6.02; a factor of 0
    ''' gives negative infinity.
    ''' </summary>
    Public Shared Function AmplificationToDecibel(gainAmplification As Double) As Double
        Return 20 * Math.Log10(gainAmplification)
    End Function

    ''' <summary>
    ''' Inverse of AmplificationToDecibel without the two-decimal rounding that
    ''' GainInformation.AdjustmentAmplification applies, so -6.02 gives about 0.5.
    ''' </summary>
    Public Shared Function DecibelToAmplication(gainValueDb As Double) As Double
        Return Math.Pow(10, gainValueDb / 20)
    End Function

#End Region

End Class

End Namespace
