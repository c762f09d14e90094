' Holds the disc-burning preferences as shared fields, so every caller reads a single process-wide
' copy. Load fills the fields from an ApplicationSettings object one key at a time, and supplies a
' built-in file name template when none is stored. Save writes the same fields back through an
' XmlStreamWriter under matching "Burn..." keys. The key strings in Load and Save must stay
' paired: if a key is renamed on one side, the other side reads or writes a different value.
#Region " Imports "
#End Region

Namespace Settings

    Friend Class BurnSettings

#Region " Disc Burner Preferences "

        Public Shared BurnSpeedOffset As Integer

        Public Shared DataDisc As Boolean

        Public Shared AudioCdCapacity As Integer

        Public Shared NoGap As Boolean

        Public Shared LevelVolume As Boolean

        ''' <summary>
        ''' Stored as an integer. Load assigns the integer straight to the enum and Save converts it
        ''' back with CInt, so the enum's numeric values are the saved format.
        ''' </summary>
        Public Shared LevelMode As Media.GainType

        Public Shared Mp3Cd As Boolean

        ''' <summary>
        ''' Created once with the class and kept for its lifetime. Load only replaces its rules
        ''' through SetRules and never replaces the object, so references held elsewhere stay
        ''' current.
        ''' </summary>
        Public Shared FileNameTemplate As New Media.FileNamingConvention

        Public Shared PlaylistSubFolders As Boolean

        Public Shared SaveArtwork As Boolean

        Public Shared EjectDisc As Boolean

        Public Shared PlaySound As Boolean

#End Region

#Region " Save/Restore Settings "
        ''' <summary>
        ''' Reconstitute the settings to the class from the settings object.
        ''' </summary>
        Public Shared Sub Load(ByVal appSettings As ApplicationSettings)

            BurnSpeedOffset = appSettings.GetInteger("BurnSpeedOffset")

            DataDisc = appSettings.GetBoolean("BurnDataDisc")
            AudioCdCapacity = appSettings.GetInteger("BurnAudioCdCapacity")
            NoGap = appSettings.GetBoolean("BurnNoGap")
            LevelVolume = appSettings.GetBoolean("BurnLevelVolume")
            LevelMode = appSettings.GetInteger("BurnLevelMode")
            Mp3Cd = appSettings.GetBoolean("BurnMp3Cd")

            Dim Rules = appSettings.GetNamingRules("BurnFilenameTemplate.NamingRule")
            ' An empty rule array means no template was stored, and the default template built
            ' below is used instead.
            If Rules.Length = 0 Then
                ' This element carries only "-" as its direct text. It attaches a conditional rule
                ' that applies the Pad function to the disc number, with 3 given as Parameter1.
                Dim discNoRule = New Media.NamingRule(Nothing, "-")
                discNoRule.ConditionalRules = New Media.NamingConditionalRule() With {
                        .CompareToRules = New Media.NamingRule() {New Media.NamingRule(Media.TagCode.DiscNo)},
                        .FunctionCode = Media.NamingFunctionCode.Pad,
                        .Parameter0 = New Media.NamingRule() {New Media.NamingRule(Media.TagCode.DiscNo)},
                        .Parameter1 = 3
                    }
                ' Default order: the literal "Music\" text, then the disc-number element, then the
                ' artist followed by "-", then the title.
                Rules = New Media.NamingRule() {
                    New Media.NamingRule(Nothing, "Music\"),
                    discNoRule,
                    New Media.NamingRule(Media.TagCode.Artist, "-"),
                    New Media.NamingRule(Media.TagCode.Title)
                }
            End If

            FileNameTemplate.SetRules(Rules, False)

            PlaylistSubFolders = appSettings.GetBoolean("BurnPlaylistSubFolders")

            SaveArtwork = appSettings.GetBoolean("BurnSaveArtwork")

            EjectDisc = appSettings.GetBoolean("BurnEjectDisc")

            PlaySound = appSettings.GetBoolean("BurnPlaySound")

        End Sub

        Public Shared Sub Save(ByVal writer As XmlStreamWriter)

            writer.WriteValue("BurnSpeedOffset", BurnSpeedOffset)

            writer.WriteValue("BurnDataDisc", DataDisc)
            writer.WriteValue("BurnAudioCdCapacity", AudioCdCapacity)
            writer.WriteValue("BurnNoGap", NoGap)
            writer.WriteValue("BurnLevelVolume", LevelVolume)
            ' Written as its integer value to match the GetInteger read in Load.
            writer.WriteValue("BurnLevelMode", CInt(LevelMode))
            writer.WriteValue("BurnMp3Cd", Mp3Cd)

            writer.WriteValue("BurnFilenameTemplate", FileNameTemplate.Rules)

            writer.WriteValue("BurnPlaylistSubFolders", PlaylistSubFolders)

            writer.WriteValue("BurnSaveArtwork", SaveArtwork)

            writer.WriteValue("BurnEjectDisc", EjectDisc)

            writer.WriteValue("BurnPlaySound", PlaySound)

        End Sub

#End Region

    End Class

End Namespace
