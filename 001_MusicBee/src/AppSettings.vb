''' <summary>
''' Holds the player's persisted options as shared fields and moves them to and from a settings
''' store. ReadSettings pulls each value through a SettingsReader by key name, and WriteSettings
''' emits the matching keys through an XmlSettingsWriter. Each nested class owns one group of keys
''' and has its own Read and Write pair, which the two top-level methods call with the same reader
''' or writer, so every group shares one document. Several reads normalise what they load by
''' remapping or masking stored numbers, so a value written back can differ from the one read. The
''' query helpers on the nested classes work from the loaded fields and need ReadSettings to have
''' run first, since lists such as DspStates stay Nothing until then.
''' </summary>
Friend NotInheritable Class AppSettings

    Public Shared LogarithmicVolume As Boolean 'logarithmic volume
    Public Shared Volume As Double 'volume
    Public Shared SilenceSync As Boolean
    Public Shared BufferMs As Integer 'output buffer length
    Public Shared LoadEntireFile As Boolean 'load entire audio file before playing
    Public Shared ShowClickToPlay As Boolean 'show play button
    Public Shared NowPlayingFollowCursor As Boolean 'Player now playing follow cursor
    Public Shared RememberLastPlayedTrack As Boolean
    ''' <summary>
    ''' Set by ReadSettings from a stored integer; WriteSettings stores the enum's own integer value
    ''' back under the same key.
    ''' </summary>
    Public Shared SwitchCompact As TrayMinimiseTarget 'System Switch Compact
    Public Shared SavedState As PlayState
    Public Shared StartupResumeMode As OutputModeKind 'startup action
    ''' <summary>
    ''' Holds the mode as it stood right after loading; other code may change StartupResumeMode
    ''' while this copy keeps the loaded value, and WriteSettings saves StartupResumeMode rather
    ''' than this copy.
    ''' </summary>
    Public Shared StartupResumeModeValue As OutputModeKind 'last startup action stored in settings
    Public Shared SoundFont As FilePath2

    Public Shared Sub ReadSettings(ByVal reader As SettingsReader)
        ' Stored numbers map onto tray targets: 2 gives MiniPlayer, 3 and 6 both give
        ' CompactPlayer, 4 gives TheatreMode, and every other number, including 0, falls back to
        ' Taskbar.
        Select Case reader.ReadInt("SystemSwitchCompact")
            Case 2
                SwitchCompact = TrayMinimiseTarget.MiniPlayer
            Case 3, 6
                SwitchCompact = TrayMinimiseTarget.CompactPlayer
            Case 4
                SwitchCompact = TrayMinimiseTarget.TheatreMode
            Case Else
                SwitchCompact = TrayMinimiseTarget.Taskbar
        End Select

        ' Two stored booleans encode three modes: Reset is the default, and if both flags are true
        ' ResumePrevious wins because it is tested first.
        StartupResumeMode = OutputModeKind.Reset
        If reader.ReadBool("PlayerStartupResumePrevious") Then
            StartupResumeMode = OutputModeKind.ResumePrevious
        ElseIf reader.ReadBool("PlayerStartupResumePosition") Then
            StartupResumeMode = OutputModeKind.ResumePosition
        End If
        StartupResumeModeValue = StartupResumeMode

        ' The stored integer is cast straight to PlayState with no range check, so any number is
        ' accepted as an enum value.
        SavedState = CType(reader.ReadInt("PlayerSavedState"), PlayState)

        NowPlayingFollowCursor = reader.ReadBool("FormNowPlayingFollowCursor")
        RememberLastPlayedTrack = reader.ReadBool("PlaylistsRememberLastPlayedTrack")

        SilenceSync = reader.ReadBool("PlayerSilenceSync")
        BufferMs = reader.ReadInt("PlayerBufferMs")
        ShowClickToPlay = reader.ReadBool("ShowClickToPlayButton")
        LoadEntireFile = reader.ReadBool("PlayerLoadEntireFile")
        Volume = reader.ReadDouble("PlayerVolume")
        LogarithmicVolume = reader.ReadBool("PlayerLogarithmicVolume")

        SoundFont = reader.ReadPath("PlayerSoundFont")

        ' Each group then reads its own keys from the same reader and sets only its own shared
        ' fields.
        PlayCountSettings.ReadPlayCounts(reader)
        WebLastFmSettings.ReadWebLastFm(reader)
        NowPlayingSettings.ReadNowPlaying(reader)
        PlayerPopupSettings.ReadPopup(reader)
        WebLastFmSettings.ReadWebLastFm(reader)
        AudioProcessingSettings.ReadAudioProcessing(reader)
        OutputDeviceSettings.ReadOutputDevice(reader)
        AutoDjSettings.ReadAutoDj(reader)
    End Sub

    ''' <summary>
    ''' Writes the keys that ReadSettings reads, turning enums into integers with CInt so the
    ''' reader's integer casts can restore them.
    ''' </summary>
    Public Shared Sub WriteSettings(ByVal writer As XmlSettingsWriter)
        writer.WriteElement("SystemSwitchCompact", CInt(SwitchCompact))
        ' At most one of these two flags is written as true, which matches the precedence
        ' ReadSettings applies when decoding them.
        writer.WriteElement("PlayerStartupResumePrevious", (StartupResumeMode = OutputModeKind.ResumePrevious))
        writer.WriteElement("PlayerStartupResumePosition", (StartupResumeMode = OutputModeKind.ResumePosition))
        writer.WriteElement("PlayerSavedState", CInt(SavedState))
        writer.WriteElement("FormNowPlayingFollowCursor", NowPlayingFollowCursor)
        writer.WriteElement("PlaylistsRememberLastPlayedTrack", RememberLastPlayedTrack)
        writer.WriteElement("PlayerSilenceSync", SilenceSync)
        writer.WriteElement("PlayerBufferMs", BufferMs)
        writer.WriteElement("PlayerLoadEntireFile", LoadEntireFile)
        writer.WriteElement("ShowClickToPlayButton", ShowClickToPlay)
        writer.WriteElement("PlayerVolume", Volume)
        writer.WriteElement("PlayerLogarithmicVolume", LogarithmicVolume)
        writer.WriteOptionalPath("PlayerSoundFont", SoundFont)

        ' Each group writer gets the same writer, so the group keys land in the same document as
        ' the top-level ones.
        PlayCountSettings.WritePlayCounts(writer)
        WebLastFmSettings.WriteWebLastFm(writer)
        NowPlayingSettings.WriteNowPlaying(writer)
        PlayerPopupSettings.WritePopup(writer)
        AudioProcessingSettings.WriteAudioProcessing(writer)
        OutputDeviceSettings.WriteOutputDevice(writer)
        AutoDjSettings.WriteAutoDj(writer)
    End Sub

    ''' <summary>
    ''' Four integer thresholds for play and skip counting, copied between the fields and their
    ''' PlayCount keys in both directions with no range check.
    ''' </summary>
    Public NotInheritable Class PlayCountSettings

        Public Shared PlayPercent As Integer
        Public Shared PlaySecs As Integer
        Public Shared SkipPercent As Integer
        Public Shared SkipSecs As Integer

        Public Shared Sub ReadPlayCounts(ByVal reader As SettingsReader)
            SkipPercent = reader.ReadInt("PlayCountSkipPercent")
            SkipSecs = reader.ReadInt("PlayCountSkipSecs")
            PlayPercent = reader.ReadInt("PlayCountPlayPercent")
            PlaySecs = reader.ReadInt("PlayCountPlaySecs")
        End Sub
        Public Shared Sub WritePlayCounts(ByVal writer As XmlSettingsWriter)
            writer.WriteElement("PlayCountSkipPercent", SkipPercent)
            writer.WriteElement("PlayCountSkipSecs", SkipSecs)
            writer.WriteElement("PlayCountPlayPercent", PlayPercent)
            writer.WriteElement("PlayCountPlaySecs", PlaySecs)
        End Sub
    End Class

    ''' <summary>
    ''' Popup display options; the two Duration fields are stored as integers and cast back to
    ''' Duration on read.
    ''' </summary>
    Public NotInheritable Class PlayerPopupSettings

        Public Shared PopupEnabled As Boolean 'Player popup enabled
        Public Shared PopupDuration As Duration 'Player popup duration
        Public Shared PopupAtEndDuration As Duration 'Player popup at end duration
        Public Shared PopupWhenInactiveOnly As Boolean 'Player popup when inactive only
        Public Shared PopupOnMediaKey As Boolean

        Public Shared Sub ReadPopup(ByVal reader As SettingsReader)
            PopupEnabled = reader.ReadBool("PlayerPopupEnabled")
            PopupDuration = CType(reader.ReadInt("PlayerPopupDuration"), Duration)
            PopupWhenInactiveOnly = reader.ReadBool("PlayerPopupWhenInactiveOnly")
            PopupAtEndDuration = CType(reader.ReadInt("PlayerPopupAtEndDuration"), Duration)
            PopupOnMediaKey = reader.ReadBool("PlayerPopupOnMediaKey")
        End Sub

        Public Shared Sub WritePopup(ByVal writer As XmlSettingsWriter)
            writer.WriteElement("PlayerPopupEnabled", PopupEnabled)
            writer.WriteElement("PlayerPopupDuration", CInt(PopupDuration))
            writer.WriteElement("PlayerPopupWhenInactiveOnly", PopupWhenInactiveOnly)
            writer.WriteElement("PlayerPopupAtEndDuration", CInt(PopupAtEndDuration))
            writer.WriteElement("PlayerPopupOnMediaKey", PopupOnMediaKey)
        End Sub

        ''' <summary>
        ''' True only when popups are enabled overall and also enabled for media keys; either flag
        ''' off gives False.
        ''' </summary>
        Public Shared Function IsMediaKeyPopupEnabled() As Boolean
            Return (PopupEnabled AndAlso PopupOnMediaKey)
        End Function
    End Class

    ''' <summary>
    ''' Options for the Last.fm web service: an enable flag, two exclusion flags and a list of
    ''' folders to exclude.
    ''' </summary>
    Public NotInheritable Class WebLastFmSettings

        Public Shared Enabled As Boolean
        Public Shared ExcludeDevices As Boolean
        Public Shared ExcludePodcasts As Boolean
        Public Shared ExcludeFolders As List(Of FolderPath)

        Public Shared Sub ReadWebLastFm(ByVal reader As SettingsReader)
            Enabled = reader.ReadBool("WebLastFmEnabled")
            ExcludeDevices = reader.ReadBool("WebLastFmExcludeDevices")
            ExcludePodcasts = reader.ReadBool("WebLastFmExcludePodcasts")
            ' The folder list comes from the string children under WebLastFmExcludeFolders, with
            ' Nothing passed as the second argument to ReadFolders.
            ExcludeFolders = reader.ReadFolders("WebLastFmExcludeFolders.string", Nothing)
        End Sub
        Public Shared Sub WriteWebLastFm(ByVal writer As XmlSettingsWriter)
            writer.WriteElement("WebLastFmEnabled", Enabled)
            writer.WriteElement("WebLastFmExcludeDevices", ExcludeDevices)
            writer.WriteElement("WebLastFmExcludePodcasts", ExcludePodcasts)
            writer.WriteOptionalValues("WebLastFmExcludeFolders", ExcludeFolders)
        End Sub

    End Class

#Region "Player"

    ''' <summary>
    ''' Audio-chain options covering resampling, equaliser, tempo, DSP states, replay gain and
    ''' crossfade, plus helpers that derive whether effects are active.
    ''' </summary>
    Public NotInheritable Class AudioProcessingSettings

        Public Shared EqualiserEnabled As Boolean
        Public Shared EqualiserName As String
        Public Shared ManualEqualiser As EqualizerPreset
        ''' <summary>
        ''' One entry per DSP holding its name and enabled flag, in the order the nodes were stored.
        ''' </summary>
        Public Shared DspStates As List(Of FlaggedName)
        ''' <summary>
        ''' Case-insensitive set of DSP names, filled on read from the saved list or, when that list
        ''' is empty, from the enabled entries of DspStates.
        ''' </summary>
        Public Shared DspLastActive As HashSet(Of String)
        Public Shared ResampleRate As Integer
        Public Shared ResampleDown As Boolean
        Public Shared UpmixChannelCount As Integer
        Public Shared StereoBalance As Single
        Public Shared TrimSilence As Boolean
        Public Shared ReplayGainActive As Boolean
        Public Shared ReplayGainType As SourceKind
        Public Shared NormaliseStreamVolume As Boolean
        Public Shared SoundEnhancerLevel As Single
        Public Shared Tempo As Single
        Public Shared TempoPreset As Single
        Public Shared Rate As Single
        Public Shared Pitch As Single
        Public Shared AddSilence As Duration
        Public Shared ForwardClipping As Boolean
        Public Shared CrossfadeEnabled As Boolean
        Public Shared CrossfadePeriod As Duration
        Public Shared FadeInPeriod As Duration
        Public Shared CrossfadeExcludeAlbums As Boolean
        Public Shared CrossfadeSkipped As Boolean
        Public Shared FadePlayerControls As Boolean

        Public Shared Sub ReadAudioProcessing(ByVal reader As SettingsReader)
            ResampleRate = reader.ReadInt("PlayerResampleRate")
            ResampleDown = reader.ReadBool("PlayerResampleDown")
            UpmixChannelCount = reader.ReadInt("PlayerUpmixChannelCount")
            TrimSilence = reader.ReadBool("PlayerTrimSilence")
            ' Duration fields in this class are stored as integers and cast back here; the writer
            ' applies CInt for the reverse step.
            AddSilence = CType(reader.ReadInt("PlayerAddSilence"), Duration)

            NormaliseStreamVolume = reader.ReadBool("PlayerNormaliseStreamVolume")
            EqualiserEnabled = reader.ReadBool("PlayerEqualiserEnabled")
            EqualiserName = reader.ReadString("PlayerEqualiserName")
            ' Rebuilds the manual equaliser from its pre-amp level and the float children of
            ' GainDb; the stored Name element is not read, and the preset is always named Manual,
            ' the same name the writer emits.
            ManualEqualiser = New EqualizerPreset("Manual", reader.ReadSingle("PlayerManualEqualiser.PreAmpLevel"), reader.ReadSingles("PlayerManualEqualiser.GainDb.float").ToArray)

            Tempo = reader.ReadSingle("PlayerTempo")
            TempoPreset = reader.ReadSingle("PlayerTempoPreset")
            Rate = reader.ReadSingle("PlayerRate")
            Pitch = reader.ReadSingle("PlayerPitch")

            ' Initial capacity 17 with the OrdinalIgnoreCase comparer, so names that differ only
            ' in case count as one entry and repeated names from the store are dropped by Add.
            DspLastActive = New HashSet(Of String)(17, StringComparer.OrdinalIgnoreCase)
            For Each name As String In reader.ReadStrings("PlayerDspLastActive.string")
                DspLastActive.Add(name)
            Next
            DspStates = New List(Of FlaggedName)
            ' Captured before the DSP loop, so seeding happens only when no names were saved; for
            ' example with no saved names and states A enabled, B disabled, DspLastActive ends as
            ' {A}.
            Dim populateactive As Boolean = (DspLastActive.Count = 0)
            ' Each DspState node comes back as a list of key/value pairs, and the scoped
            ' ReadString and ReadBool overloads look up Id and Enabled inside that one node.
            For Each sl As List(Of StringPair) In reader.ReadNodes("PlayerDspState.DspState")
                Dim pi As New FlaggedName(reader.ReadString("PlayerDspState.DspState.Id", sl), reader.ReadBool("PlayerDspState.DspState.Enabled", sl))
                DspStates.Add(pi)
                If (populateactive AndAlso pi.Enabled) Then DspLastActive.Add(pi.Name)
            Next

            StereoBalance = reader.ReadSingle("PlayerStereoBalance")
            ReplayGainActive = reader.ReadBool("PlayerReplayGainActive")
            ' ReplayGainType is cast from the stored integer without a range check, like the other
            ' enum fields here.
            ReplayGainType = CType(reader.ReadInt("PlayerReplayGainType"), SourceKind)

            CrossfadeEnabled = reader.ReadBool("PlayerCrossfadeEnabled")
            CrossfadePeriod = CType(reader.ReadInt("PlayerCrossfadePeriod"), Duration)
            CrossfadeExcludeAlbums = reader.ReadBool("PlayerCrossfadeExcludeAlbums")
            CrossfadeSkipped = reader.ReadBool("PlayerCrossfadeSkipped")

            FadeInPeriod = CType(reader.ReadInt("PlayerFadeInPeriod"), Duration)
            FadePlayerControls = reader.ReadBool("PlayerFadePlayerControls")

            SoundEnhancerLevel = reader.ReadSingle("PlayerSoundEnhancerLevel")
        End Sub

        ''' <summary>
        ''' Writes in the layout ReadAudioProcessing expects; the nested PlayerManualEqualiser and
        ''' PlayerDspState elements are built with explicit start and end calls.
        ''' </summary>
        Public Shared Sub WriteAudioProcessing(ByVal writer As XmlSettingsWriter)
            writer.WriteElement("PlayerResampleRate", ResampleRate)
            writer.WriteElement("PlayerResampleDown", ResampleDown)
            writer.WriteElement("PlayerUpmixChannelCount", UpmixChannelCount)
            writer.WriteElement("PlayerTrimSilence", TrimSilence)
            writer.WriteElement("PlayerAddSilence", CInt(AddSilence))
            writer.WriteElement("PlayerNormaliseStreamVolume", NormaliseStreamVolume)
            writer.WriteElement("PlayerEqualiserEnabled", EqualiserEnabled)
            writer.WriteElement("PlayerEqualiserName", EqualiserName)
            ' Start and end calls must pair up: the inner WriteEndElement closes GainDb and the
            ' outer one closes PlayerManualEqualiser, producing the
            ' PlayerManualEqualiser.GainDb.float path the reader uses.
            writer.WriteStartElement("PlayerManualEqualiser")
            writer.WriteElement("Name", "Manual")
            writer.WriteElement("PreAmpLevel", ManualEqualiser.Preamp)
            writer.WriteStartElement("GainDb")
            For Each preset_gain As Single In ManualEqualiser.Gains
                writer.WriteElement("float", preset_gain)
            Next
            writer.WriteEndElement()
            writer.WriteEndElement()

            writer.WriteElement("PlayerTempo", Tempo)
            writer.WriteElement("PlayerTempoPreset", TempoPreset)
            writer.WriteElement("PlayerRate", Rate)
            writer.WriteElement("PlayerPitch", Pitch)

            ' Each DSP becomes a DspState element with Id and Enabled children, matching the
            ' PlayerDspState.DspState nodes that are read back.
            writer.WriteStartElement("PlayerDspState")
            For Each pi As FlaggedName In DspStates
                writer.WriteStartElement("DspState")
                writer.WriteElement("Id", pi.Name)
                writer.WriteElement("Enabled", pi.Enabled)
                writer.WriteEndElement()
            Next
            writer.WriteEndElement()
            ' The set is copied into a list for writing, and the list follows the set's
            ' enumeration order, which HashSet does not define, so saved order need not match
            ' insertion order.
            writer.WriteElement("PlayerDspLastActive", New List(Of String)(DspLastActive))


            writer.WriteElement("PlayerStereoBalance", StereoBalance)
            writer.WriteElement("PlayerReplayGainActive", ReplayGainActive)
            writer.WriteElement("PlayerReplayGainType", CInt(ReplayGainType))

            writer.WriteElement("PlayerCrossfadeEnabled", CrossfadeEnabled)
            writer.WriteElement("PlayerCrossfadePeriod", CInt(CrossfadePeriod))
            writer.WriteElement("PlayerCrossfadeExcludeAlbums", CrossfadeExcludeAlbums)
            writer.WriteElement("PlayerCrossfadeSkipped", CrossfadeSkipped)
            writer.WriteElement("PlayerFadeInPeriod", CInt(FadeInPeriod))
            writer.WriteElement("PlayerFadePlayerControls", FadePlayerControls)

            writer.WriteElement("PlayerSoundEnhancerLevel", SoundEnhancerLevel)
        End Sub

        ''' <summary>
        ''' Returns True at the first enabled DSP entry; an empty list gives False.
        ''' </summary>
        Public Shared Function HasActiveDsp() As Boolean
            For i As Integer = 0 To (DspStates.Count - 1)
                If DspStates(i).Enabled Then Return True
            Next
            Return False
        End Function
        ''' <summary>
        ''' OrElse short-circuits, so the DSP list is only scanned when the equaliser is off.
        ''' </summary>
        Public Shared Function IsAnyEffectActive() As Boolean
            Return (EqualiserEnabled OrElse HasActiveDsp())
        End Function
        ''' <summary>
        ''' Returns False without scanning when tempo, pitch and rate are all zero; otherwise
        ''' returns the Enabled flag of the first DSP entry whose name equals the fixed name
        ''' compared below, or False if none matches. For example Tempo 0, Pitch 2, Rate 0 with that
        ''' entry disabled gives False.
        ''' </summary>
        Public Shared Function IsTempoControlActive() As Boolean
            If (Tempo <> 0 OrElse Pitch <> 0 OrElse Rate <> 0) Then
                For Each pi As FlaggedName In DspStates
                    If (pi.Name = ",Tempo Control") Then Return pi.Enabled
                Next
            End If
            Return False
        End Function

        ''' <summary>
        ''' Zero when crossfading is disabled, otherwise the configured crossfade period.
        ''' </summary>
        Public Shared Function GetCrossfadePeriod() As Duration
            Return If(CrossfadeEnabled, CrossfadePeriod, Duration.Zero())
        End Function
        ''' <summary>
        ''' Gated by CrossfadeEnabled as well: with crossfading off this returns zero even when
        ''' FadeInPeriod holds a value.
        ''' </summary>
        Public Shared Function GetFadeInPeriod() As Duration
            Return If(CrossfadeEnabled, FadeInPeriod, Duration.Zero())
        End Function
    End Class

#End Region


#Region "playlist / autodj"

    ''' <summary>
    ''' Auto-DJ options: where tracks are drawn from, shuffle and similarity rules, and the file
    ''' that holds the recent filter query.
    ''' </summary>
    Public NotInheritable Class AutoDjSettings

        Public Shared Enabled As Boolean
        Public Shared ErrorInitialPlaylistSize As Integer
        Public Shared UpcomingTrackCount As Integer 'upcoming track count
        Public Shared FileSource As LibraryFilter
        ''' <summary>
        ''' Non-empty only when the library source was stored as a negative number; element 0 is
        ''' that number and any further elements are the extra filter ints.
        ''' </summary>
        Public Shared LibrarySources As List(Of Integer)
        Public Shared SourcePlaylistUrl As FilePath2
        Public Shared SourceFolders As List(Of FolderPath)
        Public Shared MinimumArtistGap As Integer
        Public Shared ShuffleMode As PlaybackOrder 'playlist shuffle mode
        Public Shared ShuffleBy As TagGroup
        Public Shared SameArtistBias As Double
        Public Shared SimilarityEnabled As Boolean
        Public Shared MinimumArtistSimilarityRating As Double
        ''' <summary>
        ''' Computed once when the class is initialised, from the data folder and the Recent Queries
        ''' and AutoDj.xautopf names; both load and existence checks use it.
        ''' </summary>
        Private Shared RecentQueriesFile As FilePath2 = TempFiles.ResolveFile(AppEnvironment.DataFolder, "Recent Queries", "AutoDj.xautopf")
        Public Shared SimilarityType As Percentage
        Public Shared ApplyFilter As Boolean

        Public Shared Sub ReadAutoDj(ByVal reader As SettingsReader)
            Enabled = reader.ReadBool("AutoDjEnabled")
            ErrorInitialPlaylistSize = reader.ReadInt("AutoDjErrorInitialPlaylistSize")
            UpcomingTrackCount = reader.ReadInt("AutoDjUpcomingTrackCount")
            ' The source kind is read first; only when it equals MusicLibrary is a second key
            ' consulted, and FileSource is then replaced by that second number.
            FileSource = CType(reader.ReadInt("AutoDjFileSource"), LibraryFilter)
            LibrarySources = New List(Of Integer)()
            If (FileSource = LibraryFilter.MusicLibrary) Then
                FileSource = CType(reader.ReadInt("AutoDjLibrarySources"), LibraryFilter)
                ' A negative library source is kept as the first element of LibrarySources,
                ' followed by the stored filter ints; a zero or positive one leaves the list empty
                ' and simply stays in FileSource.
                If (FileSource < 0) Then
                    LibrarySources.Add(CInt(FileSource))
                    LibrarySources.AddRange(reader.ReadInts("AutoDjLibFilters.int"))
                End If
            End If

            SourcePlaylistUrl = reader.ReadPath("AutoDjSourcePlaylistUrl")
            SourceFolders = reader.ReadFolders("AutoDjSourceFolders.string", Nothing)
            MinimumArtistGap = reader.ReadInt("AutoDjMinimumArtistGap")
            ShuffleMode = CType(reader.ReadInt("AutoDjShuffleMode"), PlaybackOrder)
            ShuffleBy = CType(reader.ReadInt("AutoDjShuffleBy"), TagGroup)

            SimilarityEnabled = reader.ReadBool("AutoDjSimilarityEnabled")
            ' Any positive stored type collapses to Percentage.Artist, so a stored 2 becomes
            ' Artist, while zero and negative values are kept as read.
            SimilarityType = CType(reader.ReadInt("AutoDjSimilarityType"), Percentage)
            If (SimilarityType > 0) Then SimilarityType = Percentage.Artist
            MinimumArtistSimilarityRating = reader.ReadDouble("AutoDjMinimumArtistSimilarityRating")

            ' Must run after SimilarityEnabled is read: a stored AutoDj shuffle mode becomes
            ' Random with similarity forced on, overriding the stored similarity flag.
            If (ShuffleMode = PlaybackOrder.AutoDj) Then
                ShuffleMode = PlaybackOrder.Random
                SimilarityEnabled = True
            End If

            SameArtistBias = reader.ReadDouble("AutoDjSameArtistBias")

            ApplyFilter = reader.ReadBool("AutoDjApplyFilter")

        End Sub
        ''' <summary>
        ''' Encodes the source in three shapes that ReadAutoDj decodes; the branch is picked by
        ''' LibrarySources first, then by FileSource.
        ''' </summary>
        Public Shared Sub WriteAutoDj(ByVal writer As XmlSettingsWriter)
            writer.WriteElement("AutoDjEnabled", Enabled)
            writer.WriteElement("AutoDjErrorInitialPlaylistSize", ErrorInitialPlaylistSize)
            writer.WriteElement("AutoDjUpcomingTrackCount", UpcomingTrackCount)

            ' Example: LibrarySources {-3, 5, 7} writes AutoDjFileSource 1, AutoDjLibrarySources
            ' -3 and AutoDjLibFilters {5, 7}; a one-element list writes no filters element at all.
            If (LibrarySources.Count > 0) Then
                writer.WriteElement("AutoDjFileSource", 1)
                writer.WriteElement("AutoDjLibrarySources", LibrarySources(0))
                If (LibrarySources.Count > 1) Then
                    Dim list As New List(Of Integer)(LibrarySources)
                    list.RemoveAt(0)
                    writer.WriteElement("AutoDjLibFilters", list)
                End If
            ElseIf (FileSource = LibraryFilter.Folder OrElse FileSource = LibraryFilter.Playlist) Then
                writer.WriteElement("AutoDjFileSource", CInt(FileSource))
                writer.WriteElement("AutoDjLibrarySources", 0)
            Else
                ' Every other source is written with a file source of 1 and the actual FileSource
                ' value under AutoDjLibrarySources.
                writer.WriteElement("AutoDjFileSource", 1)
                writer.WriteElement("AutoDjLibrarySources", CInt(FileSource))
            End If

            writer.WriteOptionalPath("AutoDjSourcePlaylistUrl", SourcePlaylistUrl)
            writer.WriteOptionalValues("AutoDjSourceFolders", SourceFolders)
            writer.WriteElement("AutoDjMinimumArtistGap", MinimumArtistGap)
            writer.WriteElement("AutoDjShuffleMode", CInt(ShuffleMode))
            writer.WriteElement("AutoDjShuffleBy", CInt(ShuffleBy))

            writer.WriteElement("AutoDjSimilarityEnabled", SimilarityEnabled)
            writer.WriteElement("AutoDjSimilarityType", CInt(SimilarityType))
            writer.WriteElement("AutoDjMinimumArtistSimilarityRating", MinimumArtistSimilarityRating)

            writer.WriteElement("AutoDjSameArtistBias", SameArtistBias)

            writer.WriteElement("AutoDjApplyFilter", ApplyFilter)
        End Sub

        ''' <summary>
        ''' Returns Nothing when the file does not exist or when opening or parsing it throws,
        ''' because the empty Catch discards every exception.
        ''' </summary>
        Public Shared Function LoadRecentQueries() As PlaylistCriteria
            Try
                If (FileServices.FileServices.FileService.FileExists(RecentQueriesFile)) Then
                    Dim mpf As New SmartPlaylist2(RecentQueriesFile)
                    Dim apff As PlaylistCriteria = mpf.GetQuery()
                    Return apff
                End If
            Catch
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Passing Nothing deletes the stored file if it exists; otherwise a SmartPlaylist2 named
        ''' AutoDj is created in that file's directory, given the query and saved.
        ''' </summary>
        Public Shared Sub SaveRecentQueries(ByVal apff As PlaylistCriteria)
            If apff Is Nothing Then
                If (FileServices.FileServices.FileService.FileExists(RecentQueriesFile)) Then
                    FileServices.FileServices.FileService.Delete(RecentQueriesFile, True)
                End If
            Else
                Dim mpf As New SmartPlaylist2(RecentQueriesFile.GetDirectory(), "AutoDj")
                mpf.SetQuery(apff)
                mpf.Save()
            End If
        End Sub

        ''' <summary>
        ''' Returns Nothing without touching the file when the filter option is off.
        ''' </summary>
        Public Shared Function LoadQueriesIfEnabled() As PlaylistCriteria
            If (Not ApplyFilter) Then Return Nothing
            Return LoadRecentQueries()
        End Function

        ''' <summary>
        ''' Depends only on the navigator setting: True when the Auto-DJ entry is not shown there.
        ''' </summary>
        Public Shared Function CanUseLibrary() As Boolean
            Return (Not SettingsHub.NavigatorSettings.ShowAutoDj)
        End Function

    End Class

#End Region


#Region "playlistPlayer"

    ''' <summary>
    ''' Output device options: the output API, device number and name, DirectSound, ASIO and WASAPI
    ''' flags, plug-in and UPnP targets, and video and external player settings.
    ''' </summary>
    Public NotInheritable Class OutputDeviceSettings
        Public Shared OutputApi As AudioOutputMode
        Public Shared SoundDeviceNumber As Integer
        Public Shared SoundDeviceName As String
        Public Shared DsInit As DiscApi.OutputFlags

        Public Shared Ds32Bit As Boolean
        Public Shared AsioDsd As UserSettings
        Public Shared WasapiEventMode As Boolean
        Public Shared WasapiEventModeBuffer As Integer
        Public Shared OutputPlugin As FilePath2
        Public Shared OutputUpnpName As String

        Public Shared VideoWindow As Boolean
        Public Shared ExternalPlayerLocation As FilePath2

        ''' <summary>
        ''' Nothing when no arrangement was stored; otherwise one AppSetting per stored integer, in
        ''' stored order.
        ''' </summary>
        Public Shared SpeakerArrangement As AppSetting()

        Public Shared Sub ReadOutputDevice(ByVal reader As SettingsReader)
            OutputApi = CType(reader.ReadInt("PlayerOutputApi"), AudioOutputMode)
            OutputUpnpName = reader.ReadString("PlayerOutputUpnpName")
            OutputPlugin = reader.ReadPath("PlayerOutputPlugin")
            SoundDeviceNumber = reader.ReadInt("PlayerSoundDeviceNumber")
            SoundDeviceName = reader.ReadString("PlayerSoundDeviceName")
            Dim arrangement = reader.ReadInts("PlayerSpeakerArrangement.int")
            ' An empty stored list leaves the array Nothing, and WriteOutputDevice skips the
            ' element in that case, so the key stays absent across a save.
            If arrangement.Count = 0 Then
                SpeakerArrangement = Nothing
            Else
                ' ReDim sizes the array to the list length, then each int is cast to AppSetting at
                ' the same position.
                ReDim SpeakerArrangement(arrangement.Count - 1)
                For i As Integer = 0 To (SpeakerArrangement.Length - 1)
                    SpeakerArrangement(i) = CType(arrangement(i), AppSetting)
                Next
            End If
            DsInit = CType(reader.ReadInt("PlayerDSInit"), DiscApi.OutputFlags)
            Ds32Bit = reader.ReadBool("PlayerDS32Bit")
            ' The And 15 mask keeps only the low four bits, so a stored 18 loads as 2, and the
            ' masked value is what gets written back.
            AsioDsd = CType(reader.ReadInt("PlayerAsioDsd") And 15, UserSettings)
            WasapiEventMode = reader.ReadBool("PlayerWasapiEventMode")
            WasapiEventModeBuffer = reader.ReadInt("PlayerWasapiEventModeBuffer")
            VideoWindow = reader.ReadBool("PlayerVideoWin")
            ExternalPlayerLocation = reader.ReadPath("SystemExternalPlayerLocation")
        End Sub
        Public Shared Sub WriteOutputDevice(ByVal writer As XmlSettingsWriter)
            writer.WriteElement("PlayerOutputApi", CInt(OutputApi))
            writer.WriteElement("PlayerOutputUpnpName", OutputUpnpName)
            writer.WriteOptionalPath("PlayerOutputPlugin", OutputPlugin)
            writer.WriteElement("PlayerSoundDeviceNumber", SoundDeviceNumber)
            writer.WriteElement("PlayerSoundDeviceName", SoundDeviceName)
            If SpeakerArrangement IsNot Nothing Then
                writer.WriteElement("PlayerSpeakerArrangement", SpeakerArrangement)
            End If
            writer.WriteElement("PlayerDSInit", CInt(DsInit))
            writer.WriteElement("PlayerDS32Bit", Ds32Bit)
            writer.WriteElement("PlayerAsioDsd", CInt(AsioDsd))
            writer.WriteElement("PlayerWasapiEventMode", WasapiEventMode)
            writer.WriteElement("PlayerWasapiEventModeBuffer", WasapiEventModeBuffer)
            writer.WriteElement("PlayerVideoWin", VideoWindow)
            writer.WriteOptionalPath("SystemExternalPlayerLocation", ExternalPlayerLocation)
        End Sub

    End Class

    'now playing playlist
    Public NotInheritable Class NowPlayingSettings
        Public Shared RepeatMode As RepeatMode
        Public Shared ShuffleEnabled As Boolean
        Public Shared ShuffleBy As TagGroup
        Public Shared ShuffleMode As PlaybackOrder
        Public Shared ShuffleSameArtistBias As Double
        Public Shared ShuffleInAlbum As Boolean
        Public Shared OriginContent As ViewKey
        Public Shared LastTrackUrl As FilePath2
        Public Shared LastTrackIndex As Integer
        Public Shared SavedTrackPosition As PlaybackTime
        Public Shared SavedQueue As List(Of Integer)
        Public Shared SavedSkipList As List(Of Integer)
        Public Shared WhenStoppedAction As QueueAction
        Public Shared WhenStartedAction As QueueAction
        Public Shared PlayNowAction As PlayAction
        Public Shared CoversPlayDefaultsOff As Boolean
        Public Shared RetainCount As Integer
        Public Shared ClearList As Boolean

        Public Shared Sub ReadNowPlaying(ByVal reader As SettingsReader)
            ' The origin view is rebuilt from a content-type integer and a path, and
            ' WriteNowPlaying splits it back into its Kind and Source.
            Dim offsettype As PlaylistKind = CType(reader.ReadInt("PlayerOriginContentType"), PlaylistKind)
            OriginContent = New ViewKey(offsettype, reader.ReadPath("PlayerOriginUrl"))
            LastTrackUrl = reader.ReadPath("PlayerLastTrackUrl")
            LastTrackIndex = reader.ReadInt("PlayerLastTrackIndex")
            ' The stored integer is cast straight to PlaybackTime; the writer converts it back
            ' with CType to Integer.
            SavedTrackPosition = CType(reader.ReadInt("PlayerSavedTrackPosition"), PlaybackTime)
            ' Queue and skip list are read from the int children of their elements and written
            ' back as whole lists.
            SavedQueue = reader.ReadInts("PlayerSavedQueue.int")
            SavedSkipList = reader.ReadInts("PlayerSavedSkipList.int")
            WhenStoppedAction = CType(reader.ReadInt("PlayerNowPlayingWhenStoppedAction"), QueueAction)
            WhenStartedAction = CType(reader.ReadInt("PlayerNowPlayingWhenStartedAction"), QueueAction)
            ' The stored key holds the opposite sense of this field: it is negated here and
            ' negated again on write, so a stored True means CoversPlayDefaultsOff is False.
            CoversPlayDefaultsOff = Not reader.ReadBool("CoversPlayDefaultSettings")
            PlayNowAction = CType(reader.ReadInt("PlayerNowPlayingPlayNowAction"), PlayAction)
            ShuffleEnabled = reader.ReadBool("PlayerShuffleEnabled")
            ShuffleMode = CType(reader.ReadInt("PlayerShuffleMode"), PlaybackOrder)
            ShuffleSameArtistBias = reader.ReadDouble("PlayerShuffleSameArtistBias")
            ShuffleBy = CType(reader.ReadInt("PlayerShuffleBy"), TagGroup)
            ' Grouping is not kept as a shuffle key; it loads as Album, so the next save writes
            ' Album.
            If (ShuffleBy = TagGroup.Grouping) Then ShuffleBy = TagGroup.Album
            ShuffleInAlbum = reader.ReadBool("PlayerShuffleInAlbum")
            RepeatMode = CType(reader.ReadInt("PlayerRepeatMode"), RepeatMode)

            ClearList = reader.ReadBool("FormNowPlayingClearList")
            RetainCount = reader.ReadInt("FormNowPlayingRetain")
        End Sub
        Public Shared Sub WriteNowPlaying(ByVal writer As XmlSettingsWriter)
            writer.WriteElement("PlayerOriginContentType", CInt(OriginContent.Kind))
            writer.WriteOptionalPath("PlayerOriginUrl", OriginContent.Source)
            writer.WriteOptionalPath("PlayerLastTrackUrl", LastTrackUrl)
            writer.WriteElement("PlayerLastTrackIndex", LastTrackIndex)
            writer.WriteElement("PlayerSavedTrackPosition", CType(SavedTrackPosition, Integer))
            writer.WriteElement("PlayerSavedQueue", SavedQueue)
            writer.WriteElement("PlayerSavedSkipList", SavedSkipList)
            writer.WriteElement("PlayerNowPlayingWhenStoppedAction", CInt(WhenStoppedAction))
            writer.WriteElement("PlayerNowPlayingWhenStartedAction", CInt(WhenStartedAction))
            writer.WriteElement("CoversPlayDefaultSettings", Not CoversPlayDefaultsOff)

            writer.WriteElement("PlayerNowPlayingPlayNowAction", CInt(PlayNowAction))
            writer.WriteElement("PlayerShuffleEnabled", ShuffleEnabled)
            writer.WriteElement("PlayerShuffleMode", CInt(ShuffleMode))
            writer.WriteElement("PlayerShuffleSameArtistBias", ShuffleSameArtistBias)
            writer.WriteElement("PlayerShuffleBy", CInt(ShuffleBy))
            writer.WriteElement("PlayerShuffleInAlbum", ShuffleInAlbum)
            writer.WriteElement("PlayerRepeatMode", CInt(RepeatMode))

            writer.WriteElement("FormNowPlayingClearList", ClearList)
            writer.WriteElement("FormNowPlayingRetain", RetainCount)
        End Sub
    End Class

#End Region

End Class
