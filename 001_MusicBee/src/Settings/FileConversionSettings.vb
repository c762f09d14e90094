' Holds the file-conversion preferences in shared fields and moves them between the settings store
' and XML. Load reads flat "FileConverter..." keys and falls back to an
' album-artist/album/track/title naming template when none is stored. It then rebuilds
' ConverterOverrides from nested AudioFileConverter groups, each carrying its own list of encoding
' profiles. Save writes the same values back, emitting the overrides as nested elements, and
' TryGetValue finds an override by codec. ConverterOverrides is created only by Load, and both
' Save and TryGetValue iterate it, so Load must run first or the For Each throws
' NullReferenceException.
Imports MusicBee.Media

Namespace Settings
    Class FileConversionSettings

#Region " Conversion options "

        Public Shared ReplaceOriginal As Boolean

        Public Shared AddToInbox As Boolean

#End Region

#Region " Convert to..."

        Public Shared OutputToOrigFolder As Boolean

        Public Shared OutputToFolder As FolderLocation

        Public Shared OrganisedFilename As Boolean

        ''' <summary>
        ''' Created once with the class. Load only swaps its rules through SetRules, so the object
        ''' itself is never replaced.
        ''' </summary>
        Public Shared OrganisedFileNaming As New Media.FileNamingConvention

#End Region

#Region " Target Format "

        ''' <summary>
        ''' Nothing until Load runs. Each Load replaces it with a new list, so earlier entries are
        ''' dropped.
        ''' </summary>
        Public Shared ConverterOverrides As List(Of FileSupportProfile)

        Public Shared TargetCodec As FileCodec

        Public Shared EncodingCategory As FileEncodingCategory

#End Region

#Region " Target Encoding Settings "

        Public Shared TargetSampleRate As Integer

        Public Shared LevelVolume As Boolean

        Public Shared LevelVolumeType As GainType

        Public Shared AlwaysEmbedArtwork As Boolean

        Public Shared PreservePlayCounters As Boolean

        Public Shared AllowTagOnlySynch As Boolean

#End Region

#Region " Save/Restore "
        ''' <summary>
        ''' Reconstitute the settings to the class from the settings object.
        ''' </summary>
        Public Shared Sub Load(ByVal appSettings As ApplicationSettings)

            ReplaceOriginal = appSettings.GetBoolean("FileConverterRemoveOriginal")

            AddToInbox = appSettings.GetBoolean("OrganisationAddConvertedToInbox")

            OutputToOrigFolder = appSettings.GetBoolean("FileConverterOutputToOrigFolder")
            OutputToFolder = appSettings.GetFolderLocation("FileConverterOutputToFolder")

            OrganisedFilename = appSettings.GetBoolean("FileConverterOrganisedFilename")

            Dim organisedNamingRules = appSettings.GetNamingRules("FileConverterOrganisedFileNaming.NamingRule")
            ' With no stored rules, the default uses album artist and album, each followed by "\",
            ' then track number followed by a space, then title.
            If organisedNamingRules.Length = 0 Then
                organisedNamingRules = {
                    New Media.NamingRule(TagCode.AlbumArtist, "\"),
                    New Media.NamingRule(TagCode.Album, "\"),
                    New Media.NamingRule(TagCode.TrackNo, " "),
                    New Media.NamingRule(TagCode.Title)
                }
            End If
            OrganisedFileNaming.SetRules(organisedNamingRules, False)

            TargetSampleRate = appSettings.GetInteger("FileConverterSampleRate")

            AlwaysEmbedArtwork = appSettings.GetBoolean("FileConverterAlwaysEmbedArtwork")
            PreservePlayCounters = appSettings.GetBoolean("FileConverterPreservePlayCounts")
            AllowTagOnlySynch = appSettings.GetBoolean("FileConverterAllowTagOnlySynch")

            ' The integers are assigned straight to the enum fields, and Save writes them back
            ' with CInt, so the numeric enum values are the stored format.
            TargetCodec = appSettings.GetInteger("FileConverterTargetCodec")
            EncodingCategory = appSettings.GetInteger("FileConverterEncodingCategory")

            LevelVolume = appSettings.GetBoolean("FileConverterLevelVolume")
            LevelVolumeType = appSettings.GetInteger("FileConverterLevelVolumeType")

            ' Rebuilt from scratch with one FileSupportProfile per AudioFileConverter node.
            ' Passing overrideNode to each getter scopes the dotted keys to that node.
            ConverterOverrides = New List(Of FileSupportProfile)
            For Each overrideNode In appSettings.GetFilteredGroup("FileConverterOverrides.AudioFileConverter")
                Dim overrideProfile As New FileSupportProfile
                overrideProfile.Codec = appSettings.GetInteger("FileConverterOverrides.AudioFileConverter.Codec", overrideNode)
                overrideProfile.Enabled = appSettings.GetBoolean("FileConverterOverrides.AudioFileConverter.Enabled", overrideNode)
                overrideProfile.LossyWavEnabled = appSettings.GetBoolean("FileConverterOverrides.AudioFileConverter.LossyWavEnabled", overrideNode)
                overrideProfile.EncoderExePath = appSettings.GetString("FileConverterOverrides.AudioFileConverter.EncoderApplicationPath", overrideNode)
                ' The profile loop runs inside the current override node. The branch below depends
                ' on the Codec read above, so Codec must be assigned before this loop runs.
                For Each profileNode In appSettings.GetFilteredGroup("FileConverterOverrides.AudioFileConverter.EncodingProfiles.EncodingProfile", overrideNode)
                    Dim ProfileCategory = CType(appSettings.GetInteger("FileConverterOverrides.AudioFileConverter.EncodingProfiles.EncodingProfile.Category", profileNode), FileEncodingCategory)
                    ' Non-WMA codecs get a plain EncodingProfile. Its codec profile is fixed to
                    ' Standard here, and it carries the stored encoding and LossyWAV parameter
                    ' strings.
                    If overrideProfile.Codec <> FileCodec.Wma Then
                        Dim codecProfile As New EncodingProfile(overrideProfile.Codec, FileCodecProfile.Standard, ProfileCategory,
                            appSettings.GetString("FileConverterOverrides.AudioFileConverter.EncodingProfiles.EncodingProfile.EncodingParameters", profileNode),
                            appSettings.GetString("FileConverterOverrides.AudioFileConverter.EncodingProfiles.EncodingProfile.LossyWavParameters", profileNode))
                        overrideProfile.EncodingProfiles.Add(codecProfile)
                    Else
                        ' WMA gets a CustomEncodingProfile built from separate fields. BitrateType
                        ' and ChannelMode are read as bytes with 0 supplied as the fallback
                        ' argument, then cast to their enums.
                        Dim codecProfile As New CustomEncodingProfile(overrideProfile.Codec,
                            CType(appSettings.GetInteger("FileConverterOverrides.AudioFileConverter.EncodingProfiles.EncodingProfile.CodecProfile", profileNode), FileCodecProfile), ProfileCategory,
                            CType(appSettings.GetByte("FileConverterOverrides.AudioFileConverter.EncodingProfiles.EncodingProfile.BitrateType", profileNode, 0), BitrateType),
                            appSettings.GetInteger("FileConverterOverrides.AudioFileConverter.EncodingProfiles.EncodingProfile.BitrateValue", profileNode),
                            appSettings.GetInteger("FileConverterOverrides.AudioFileConverter.EncodingProfiles.EncodingProfile.SampleRate", profileNode),
                            CType(appSettings.GetByte("FileConverterOverrides.AudioFileConverter.EncodingProfiles.EncodingProfile.ChannelMode", profileNode, 0), ChannelMode))
                        overrideProfile.EncodingProfiles.Add(codecProfile)
                    End If
                Next
                ' Overrides are added only after all their profiles are attached, in file order.
                ' TryGetValue returns the first match, so a later override for the same codec is
                ' never found.
                ConverterOverrides.Add(overrideProfile)
            Next

        End Sub

        Public Shared Sub Save(ByVal writer As XmlStreamWriter)

            writer.WriteValue("FileConverterRemoveOriginal", ReplaceOriginal)

            writer.WriteValue("OrganisationAddConvertedToInbox", AddToInbox)

            writer.WriteValue("FileConverterOutputToOrigFolder", OutputToOrigFolder)
            ' The folder location has its own writer method, matching GetFolderLocation in Load.
            writer.WriteFolderLocation("FileConverterOutputToFolder", OutputToFolder)

            writer.WriteValue("FileConverterOrganisedFilename", OrganisedFilename)
            writer.WriteValue("FileConverterOrganisedFileNaming", OrganisedFileNaming.Rules)

            writer.WriteValue("FileConverterSampleRate", TargetSampleRate)

            writer.WriteValue("FileConverterAlwaysEmbedArtwork", AlwaysEmbedArtwork)
            writer.WriteValue("FileConverterPreservePlayCounts", PreservePlayCounters)
            writer.WriteValue("FileConverterAllowTagOnlySynch", AllowTagOnlySynch)

            writer.WriteValue("FileConverterTargetCodec", CInt(TargetCodec))
            writer.WriteValue("FileConverterEncodingCategory", CInt(EncodingCategory))

            writer.WriteValue("FileConverterLevelVolume", LevelVolume)
            writer.WriteValue("FileConverterLevelVolumeType", CInt(LevelVolumeType))

            ' Writes the nesting FileConverterOverrides > AudioFileConverter > EncodingProfiles >
            ' EncodingProfile. This is the dotted path that Load's GetFilteredGroup calls walk.
            ' Each WriteStartElement here needs its matching WriteEndElement below.
            writer.WriteStartElement("FileConverterOverrides")
            For Each codecOverride In ConverterOverrides
                writer.WriteStartElement("AudioFileConverter")
                writer.WriteValue("Codec", CInt(codecOverride.Codec))
                writer.WriteValue("Enabled", codecOverride.Enabled)
                writer.WriteValue("LossyWavEnabled", codecOverride.LossyWavEnabled)
                writer.WriteValue("EncoderApplicationPath", CStr(codecOverride.EncoderExePath))
                writer.WriteStartElement("EncodingProfiles")
                For Each profile In codecOverride.EncodingProfiles
                    writer.WriteStartElement("EncodingProfile")
                    ' This uses the same WMA test as Load. Other codecs are written as parameter
                    ' strings, and WMA profiles are written as separate numeric fields.
                    If codecOverride.Codec <> FileCodec.Wma Then
                        writer.WriteValue("CodecProfile", CInt(profile.CodecProfile))
                        writer.WriteValue("Category", CInt(profile.Category))
                        writer.WriteValue("EncodingParameters", profile.EncodingParameters)
                        ' LossyWAV parameters are written only when the override's codec is
                        ' lossless.
                        If codecOverride.IsLossless Then
                            writer.WriteValue("LossyWavParameters", profile.LossyWavParameters)
                        End If
                    Else
                        ' DirectCast requires every profile under a WMA override to be a
                        ' CustomEncodingProfile. Load guarantees this, and any other code that
                        ' adds WMA profiles must do the same, or Save throws InvalidCastException.
                        Dim wmaProfile = DirectCast(profile, CustomEncodingProfile)
                        writer.WriteValue("CodecProfile", CInt(wmaProfile.CodecProfile))
                        writer.WriteValue("Category", CInt(wmaProfile.Category))
                        writer.WriteValue("BitrateType", CByte(wmaProfile.BitrateType))
                        writer.WriteValue("BitrateValue", wmaProfile.BitrateValue)
                        writer.WriteValue("SampleRate", wmaProfile.SampleRate)
                        writer.WriteValue("ChannelMode", CByte(wmaProfile.ChannelMode))
                    End If
                    ' Closes EncodingProfile. The next two calls close EncodingProfiles and then
                    ' AudioFileConverter, in that order.
                    writer.WriteEndElement()
                Next
                writer.WriteEndElement()
                writer.WriteEndElement()
            Next
            ' Closes FileConverterOverrides, which is written even when the list is empty.
            writer.WriteEndElement()

        End Sub

        ''' <summary>
        ''' Obtain the override profile for a given codec
        ''' </summary>
        Public Shared Function TryGetValue(ByVal codec As FileCodec, ByRef value As FileSupportProfile) As Boolean

            ' Linear scan in list order; the first override whose codec matches is returned.
            For Each item As Media.FileSupportProfile In ConverterOverrides
                If item.Codec = codec Then
                    value = item
                    Return True
                End If
            Next

            ' When nothing matches, value keeps whatever the caller passed in, so callers must
            ' check the returned Boolean rather than the ByRef value.
            Return False

        End Function

#End Region

    End Class
End Namespace
