' Keeps the player's configuration in shared fields, grouped into nested classes for play-count
' rules, now-playing list state, notifications, scrobbling, Auto DJ, audio output and DSP. Load
' reads every value from an ApplicationSettings store by key, and Save writes the same keys back
' through an XmlStreamWriter. The top-level Load and Save fill in their own fields first, then
' call the nested classes' Load or Save in a fixed order. Some values are changed while loading
' (inverted booleans, remapped enum values, a forced buffer size), so Save writes their derived
' form. Some flags and properties are never persisted.
Namespace Settings
    ''' <summary>
    ''' Every member is Shared, so the whole application reads and writes one copy of each setting;
    ''' nothing here synchronises access, so callers must handle ordering between Load, Save and
    ''' readers.
    ''' </summary>
    Friend Class PlayerSettings

        ''' <summary>
        ''' Runtime-only flag: neither Load nor Save touches it, so it starts False on each run and
        ''' is never persisted.
        ''' </summary>
        Public Shared ForceResumePrevious As Boolean = False

        Public Shared LogarithmicVolume As Boolean
        Public Shared Volume As Double
        Public Shared BufferSizeMs As Integer
        Public Shared LoadEntireFile As Boolean

        Public Shared ShowClickToPlayButton As Boolean
        Public Shared PlaybackFollowsCursor As Boolean

        Public Shared AutoSwitchPlayerTo As ApplicationWindowType

        Public Shared StartupResumePlayState As Media.PlayState
        Public Shared StartupResumeMode As Media.PlaybackStartupMode
        ''' <summary>
        ''' Filled from StartupResumeMode during Load but never saved. Changes made to this copy
        ''' leave the stored preference, which Save writes from StartupResumeMode, unchanged.
        ''' </summary>
        Public Shared StartupEffectiveResumeMode As Media.PlaybackStartupMode

        Public Shared SoundFontUrl As Url

        ''' <summary>
        ''' Reads this class's own keys first, then hands the same settings store to each nested
        ''' class. Reading has no dependency on order except within a nested class, where a later
        ''' step may override an earlier one.
        ''' </summary>
        Public Shared Sub Load(appSettings As MusicBee.Settings.ApplicationSettings)

            ' gui
            AutoSwitchPlayerTo = CType(appSettings.GetInteger("SystemSwitchCompact"), ApplicationWindowType)

            ' startup
            StartupResumeMode = Media.PlaybackStartupMode.None
            ' The two stored booleans map to one mode, and ResumePrevious wins. With both keys
            ' True the mode is ResumePlayback; with both False it stays None.
            If appSettings.GetBoolean("PlayerStartupResumePrevious") Then
                StartupResumeMode = Media.PlaybackStartupMode.ResumePlayback
            ElseIf appSettings.GetBoolean("PlayerStartupResumePosition") Then
                StartupResumeMode = Media.PlaybackStartupMode.ResumePosition
            End If
            ' Starts equal to the stored preference so readers of the effective mode see the
            ' user's choice until something changes it.
            StartupEffectiveResumeMode = StartupResumeMode
            ' The saved play state is stored as a plain integer and cast back to the enum, so any
            ' integer in the file is accepted without range checking.
            StartupResumePlayState = CType(appSettings.GetInteger("PlayerSavedState"), Media.PlayState)

            ' ui
            PlaybackFollowsCursor = appSettings.GetBoolean("FormNowPlayingFollowCursor")

            ' buffer
            If appSettings.GetBoolean("PlayerMinimiseStutter") Then
                ' When the stutter option is on, the stored buffer length is ignored and 5000 ms
                ' is used. Save writes BufferSizeMs to PlayerBufferMs and never writes
                ' PlayerMinimiseStutter, so after a save the 5000 value becomes the stored buffer
                ' length.
                BufferSizeMs = 5000
            Else
                BufferSizeMs = appSettings.GetInteger("PlayerBufferMs")
            End If
            ShowClickToPlayButton = appSettings.GetBoolean("ShowClickToPlayButton")
            LoadEntireFile = appSettings.GetBoolean("PlayerLoadEntireFile")

            ' output
            Volume = appSettings.GetDouble("PlayerVolume")
            LogarithmicVolume = appSettings.GetBoolean("PlayerLogarithmicVolume")

            ' soundfont
            SoundFontUrl = appSettings.GetUrl("PlayerSoundFont")

            ' sub-categories
            PlayCountRules.Load(appSettings)
            Scrobbling.Load(appSettings)
            List.Load(appSettings)
            Notification.Load(appSettings)
            Scrobbling.Load(appSettings)
            Dsp.Load(appSettings)
            Output.Load(appSettings)
            AutoDj.Load(appSettings)
        End Sub

        ''' <summary>
        ''' Writes the same keys Load reads, in roughly the same grouping, then lets each nested
        ''' class write its own keys. Enums are written as their integer values so Load's CType
        ''' casts can restore them.
        ''' </summary>
        Public Shared Sub Save(writer As XmlStreamWriter)

            ' gui 
            writer.WriteValue("SystemSwitchCompact", CInt(AutoSwitchPlayerTo))

            ' startup 
            writer.WriteValue("PlayerStartupResumePrevious", StartupResumeMode = Media.PlaybackStartupMode.ResumePlayback)
            ' Both flags come from the single StartupResumeMode, so at most one is True. None
            ' writes both as False, and Load reads that back as None.
            writer.WriteValue("PlayerStartupResumePosition", StartupResumeMode = Media.PlaybackStartupMode.ResumePosition)
            writer.WriteValue("PlayerSavedState", CInt(StartupResumePlayState))

            ' ui
            writer.WriteValue("FormNowPlayingFollowCursor", PlaybackFollowsCursor)

            ' buffer
            writer.WriteValue("PlayerBufferMs", BufferSizeMs)
            writer.WriteValue("PlayerLoadEntireFile", LoadEntireFile)
            writer.WriteValue("ShowClickToPlayButton", ShowClickToPlayButton)

            ' output
            writer.WriteValue("PlayerVolume", Volume)
            writer.WriteValue("PlayerLogarithmicVolume", LogarithmicVolume)

            ' soundfont
            writer.WriteUrl("PlayerSoundFont", SoundFontUrl)

            ' sub-categories
            PlayCountRules.Save(writer)
            Scrobbling.Save(writer)
            List.Save(writer)
            Notification.Save(writer)
            Dsp.Save(writer)
            Output.Save(writer)
            AutoDj.Save(writer)
        End Sub

        ''' <summary>
        ''' Holds the four percentage and seconds thresholds used for counting plays and skips; each
        ''' is a straight integer round trip under its own key, so the read and write order does not
        ''' matter.
        ''' </summary>
        Public Class PlayCountRules
            Public Shared PlayPercent As Integer
            Public Shared PlaySecs As Integer
            Public Shared SkipPercent As Integer
            Public Shared SkipSecs As Integer

            Public Shared Sub Load(appSettings As ApplicationSettings)
                SkipPercent = appSettings.GetInteger("PlayCountSkipPercent")
                SkipSecs = appSettings.GetInteger("PlayCountSkipSecs")
                PlayPercent = appSettings.GetInteger("PlayCountPlayPercent")
                PlaySecs = appSettings.GetInteger("PlayCountPlaySecs")
            End Sub

            Public Shared Sub Save(writer As XmlStreamWriter)
                writer.WriteValue("PlayCountSkipPercent", SkipPercent)
                writer.WriteValue("PlayCountSkipSecs", SkipSecs)
                writer.WriteValue("PlayCountPlayPercent", PlayPercent)
                writer.WriteValue("PlayCountPlaySecs", PlaySecs)
            End Sub
        End Class

        ''' <summary>
        ''' Holds the now-playing list behaviour (repeat, shuffle and reset actions) plus a snapshot
        ''' of the playback position, queue and skip list. Restoring after a restart depends on that
        ''' snapshot.
        ''' </summary>
        Public Class List

            ''' <summary>
            ''' Runtime-only flag like ForceResumePrevious: it is not loaded or saved and defaults
            ''' to False.
            ''' </summary>
            Public Shared DontLoadNowPlayingList As Boolean = False

            ' general
            Public Shared RepeatMode As RepeatMode
            Public Shared ShuffleEnabled As Boolean
            Public Shared ShuffleBy As ShuffleByMode
            Public Shared ShuffleMode As ShuffleMode
            Public Shared ShuffleSameArtistBias As Double
            Public Shared ShuffleInAlbum As Boolean

            ' state

            Public Shared SavedTrackOriginFolder As ContentLocation
            Public Shared SavedTrackUrl As Url
            Public Shared SavedTrackIndex As Integer
            Public Shared SavedTrackPosition As TimePoint
            Public Shared SavedQueue As List(Of Integer)
            Public Shared SavedSkipList As List(Of Integer)

            ' now playing rules
            Public Shared WhenStoppedAction As Media.PlayAction
            Public Shared WhenStartedAction As Media.PlayAction
            Public Shared ListResetAction As Media.ListResetAction

            Public Shared PlayClickedAlbumCoverOnly As Boolean
            Public Shared RetainTrackCount As Integer
            Public Shared ClearListOnRestart As Boolean

            Public Shared Sub Load(appSettings As MusicBee.Settings.ApplicationSettings)

                ' state
                SavedTrackUrl = appSettings.GetString("SavedCurrentTrackSourceUrl")

                ' The content type is stored as an integer and combined with the separately stored
                ' URL into one ContentLocation. Save splits it back into the same two keys through
                ' its Type and Url members.
                Dim origintype As ContentType = appSettings.GetInteger("PlayerOriginContentType")
                Dim originUrl As Url = appSettings.GetUrl("PlayerOriginUrl")
                SavedTrackOriginFolder = New ContentLocation(origintype, originUrl)
                SavedTrackUrl = appSettings.GetUrl("PlayerLastTrackUrl")
                SavedTrackIndex = appSettings.GetInteger("PlayerLastTrackIndex")
                SavedTrackPosition = CType(appSettings.GetInteger("PlayerSavedTrackPosition"), TimePoint)
                ' The ".int" suffix addresses the child elements of the list element. Save writes
                ' the list under "PlayerSavedQueue", and the writer emits one element per item
                ' beneath it, matching the "GainDb" and "float" layout used for the manual
                ' equaliser.
                SavedQueue = appSettings.GetIntegerList("PlayerSavedQueue.int")
                SavedSkipList = appSettings.GetIntegerList("PlayerSavedSkipList.int")

                ' now playing rules
                WhenStoppedAction = CType(appSettings.GetInteger("PlayerNowPlayingWhenStoppedAction"), Media.PlayAction)
                WhenStartedAction = CType(appSettings.GetInteger("PlayerNowPlayingWhenStartedAction"), Media.PlayAction)
                ' The stored key has the opposite sense to the field, so it is negated here and
                ' negated again in Save. A stored True loads as False.
                PlayClickedAlbumCoverOnly = Not appSettings.GetBoolean("CoversPlayDefaultSettings")
                ListResetAction = CType(appSettings.GetInteger("PlayerNowPlayingPlayNowAction"), Media.ListResetAction)

                ' shuffle 
                ShuffleEnabled = appSettings.GetBoolean("PlayerShuffleEnabled")
                ShuffleMode = CType(appSettings.GetInteger("PlayerShuffleMode"), ShuffleMode)
                ShuffleSameArtistBias = appSettings.GetDouble("PlayerShuffleSameArtistBias")
                ShuffleBy = CType(appSettings.GetInteger("PlayerShuffleBy"), ShuffleByMode)
                ' A stored ShuffleBy of 3 is loaded as Album. From then on Save writes
                ' CInt(Album), so the value 3 does not survive a load and save cycle.
                If ShuffleBy = 3 Then ShuffleBy = ShuffleByMode.Album
                ShuffleInAlbum = appSettings.GetBoolean("PlayerShuffleInAlbum")

                ' repeat
                RepeatMode = CType(appSettings.GetInteger("PlayerRepeatMode"), RepeatMode)

                ' sync / maintain
                ClearListOnRestart = appSettings.GetBoolean("FormNowPlayingClearList")
                RetainTrackCount = appSettings.GetInteger("FormNowPlayingRetain")
            End Sub

            ''' <summary>
            ''' Mirrors Load key for key, turning each enum into an integer and each list into an
            ''' IList so the writer's list overload emits one child element per item.
            ''' </summary>
            Public Shared Sub Save(writer As XmlStreamWriter)

                ' state
                writer.WriteValue("SavedCurrentTrackSourceUrl", CStr(SavedTrackUrl))
                ' SavedTrackOriginFolder must be non-Nothing here, since its Type and Url are read
                ' directly; Load always assigns it a new ContentLocation.
                writer.WriteValue("PlayerOriginContentType", CInt(SavedTrackOriginFolder.Type))
                writer.WriteUrl("PlayerOriginUrl", SavedTrackOriginFolder.Url)
                writer.WriteUrl("PlayerLastTrackUrl", SavedTrackUrl)
                writer.WriteValue("PlayerLastTrackIndex", SavedTrackIndex)
                writer.WriteValue("PlayerSavedTrackPosition", CType(SavedTrackPosition, Integer))
                writer.WriteValue("PlayerSavedQueue", CType(SavedQueue, IList(Of Integer)))
                writer.WriteValue("PlayerSavedSkipList", CType(SavedSkipList, IList(Of Integer)))

                ' now playing rules
                writer.WriteValue("PlayerNowPlayingWhenStoppedAction", CInt(WhenStoppedAction))
                writer.WriteValue("PlayerNowPlayingWhenStartedAction", CInt(WhenStartedAction))
                ' Re-inverts PlayClickedAlbumCoverOnly so the file keeps the "default settings"
                ' sense that Load negates.
                writer.WriteValue("CoversPlayDefaultSettings", Not PlayClickedAlbumCoverOnly)
                writer.WriteValue("PlayerNowPlayingPlayNowAction", CInt(ListResetAction))

                ' shuffle 
                writer.WriteValue("PlayerShuffleEnabled", ShuffleEnabled)
                writer.WriteValue("PlayerShuffleMode", CInt(ShuffleMode))
                writer.WriteValue("PlayerShuffleSameArtistBias", ShuffleSameArtistBias)
                writer.WriteValue("PlayerShuffleBy", CInt(ShuffleBy))
                writer.WriteValue("PlayerShuffleInAlbum", ShuffleInAlbum)

                ' repeat
                writer.WriteValue("PlayerRepeatMode", CInt(RepeatMode))

                ' sync / maintain
                writer.WriteValue("FormNowPlayingClearList", ClearListOnRestart)
                writer.WriteValue("FormNowPlayingRetain", RetainTrackCount)
            End Sub
        End Class

        ''' <summary>
        ''' Holds popup notification options. The duration is stored as an integer and converted to
        ''' and from Duration with CType and CInt.
        ''' </summary>
        Public Class Notification

            Public Shared PopupEnabled As Boolean
            Public Shared PopupDuration As Duration
            Public Shared PopupWhenInactiveOnly As Boolean

            Public Shared Sub Load(appSettings As MusicBee.Settings.ApplicationSettings)
                PopupEnabled = appSettings.GetBoolean("PlayerPopupEnabled")
                PopupDuration = CType(appSettings.GetInteger("PlayerPopupDuration"), Duration)
                PopupWhenInactiveOnly = appSettings.GetBoolean("PlayerPopupWhenInactiveOnly")
            End Sub

            Public Shared Sub Save(writer As XmlStreamWriter)
                writer.WriteValue("PlayerPopupEnabled", PopupEnabled)
                writer.WriteValue("PlayerPopupDuration", CInt(PopupDuration))
                writer.WriteValue("PlayerPopupWhenInactiveOnly", PopupWhenInactiveOnly)
            End Sub
        End Class

        ''' <summary>
        ''' Holds scrobbling options and the folder exclusion list. The account credentials are not
        ''' kept here; they are held by the web service component.
        ''' </summary>
        Public Class Scrobbling

            Public Shared ScrobbleEnabled As Boolean
            Public Shared ExcludeFolders As New List(Of FolderLocation)
            Public Shared ExcludeDevices As Boolean
            Public Shared ExcludePodcasts As Boolean
            Public Shared Sub Load(appSettings As MusicBee.Settings.ApplicationSettings)
                ScrobbleEnabled = appSettings.GetBoolean("WebLastFmEnabled")
                ExcludeDevices = appSettings.GetBoolean("WebLastFmExcludeDevices")
                ExcludePodcasts = appSettings.GetBoolean("WebLastFmExcludePodcasts")
                ' Replaces the list created by the field initialiser with the one read from the
                ' store. Folder paths are read from the "string" child elements that
                ' WriteFolderLocationList writes under "WebLastFmExcludeFolders".
                ExcludeFolders = appSettings.GetFolderLocationList("WebLastFmExcludeFolders.string", Nothing)

                Dim username As String = appSettings.GetString("WebLastFmUsername")
                ' Credentials are passed to the web service component only when a username is
                ' stored. If no username is stored, that component's state is left as it was, and
                ' the stored password is not read.
                If Not String.IsNullOrEmpty(username) Then
                    Media.WebServices.LastFm.SaveConnectionDetails(username, appSettings.GetString("WebLastFmPassword"))
                End If
            End Sub

            Public Shared Sub Save(writer As XmlStreamWriter)
                writer.WriteValue("WebLastFmEnabled", ScrobbleEnabled)
                writer.WriteValue("WebLastFmExcludeDevices", ExcludeDevices)
                writer.WriteValue("WebLastFmExcludePodcasts", ExcludePodcasts)
                writer.WriteFolderLocationList("WebLastFmExcludeFolders", ExcludeFolders)
                ' Save reads the credentials back from the web service component rather than from
                ' settings fields, so whatever that component currently holds is what gets
                ' persisted. With an empty username, both keys are left out of the file.
                If Not String.IsNullOrEmpty(Media.WebServices.LastFm.Username) Then
                    writer.WriteValue("WebLastFmUsername", Media.WebServices.LastFm.Username)
                    writer.WriteValue("WebLastFmPassword", Media.WebServices.LastFm.Password)
                End If
            End Sub
        End Class

        ''' <summary>
        ''' Holds Auto DJ options. The track source is either a folder, a playlist, or library
        ''' sources with optional filters. The query filter is kept in its own smart playlist file
        ''' rather than in the settings store.
        ''' </summary>
        Public Class AutoDj

            Public Shared Enabled As Boolean
            Public Shared InitialPlaylistSize As Integer
            Public Shared UpcomingTrackCount As Integer
            Public Shared FileSource As Media.FileSources
            Public Shared SourcePlaylistUrl As Url
            ''' <summary>
            ''' Starts empty and is filled only in Load, and only when the stored library source is
            ''' negative. Save uses a non-empty list to decide which source layout to write.
            ''' </summary>
            Public Shared SourceLibraryFilters As New List(Of Integer)
            Public Shared SourceFolders As New List(Of FolderLocation)
            Public Shared MinimumArtistGap As Integer
            Public Shared ShuffleMode As ShuffleMode
            Public Shared ShuffleBy As ShuffleByMode
            Public Shared SameArtistBias As Double
            Public Shared SimilarityEnabled As Boolean
            Public Shared MinimumSimilarityRating As Double
            Public Shared SimilarityType As Media.AutoDjSimilarityType
            Public Shared ApplyFilter As Boolean

            ''' <summary>
            ''' Fixed location of the filter query file under the application data folder. Filter
            ''' reads from this path and deletes at this path.
            ''' </summary>
            Private Shared filterQueryUrl As Url = FileLocation.BuildUrl(EnvironmentSettings.ApplicationDataPath, "Recent Queries", "AutoDj.xautopf")

            ''' <summary>
            ''' The filter lives only on disk. Each Get parses the file again, and each Set writes
            ''' or deletes the file straight away, so no value is cached in memory.
            ''' </summary>
            Public Shared Property Filter As Media.Query
                Get
                    Try
                        ' A missing file means no filter. Any exception while opening or parsing
                        ' it is also caught and reported as Nothing, so callers cannot tell a
                        ' broken file from an absent one.
                        If Win32.NativeIO.File.Exists(filterQueryUrl) Then
                            Dim playlist As New Media.SmartPlaylist(filterQueryUrl)
                            Return playlist.Query
                        Else
                            Return Nothing
                        End If
                    Catch
                        Return Nothing
                    End Try
                End Get
                Set(value As Media.Query)
                    ' Setting Nothing removes the stored filter file if it exists. Setting Nothing
                    ' when there is no file does nothing.
                    If value Is Nothing Then
                        If Win32.NativeIO.File.Exists(filterQueryUrl) Then Win32.NativeIO.File.Delete(filterQueryUrl, True)
                    Else
                        ' Builds a smart playlist named "AutoDj" in the folder of filterQueryUrl
                        ' and saves it there, so the getter can later find it again by file path.
                        Dim playlist As New Media.SmartPlaylist(filterQueryUrl.FolderPath, "AutoDj") With {.Query = value}
                        playlist.Save()
                    End If
                End Set
            End Property

            ''' <summary>
            ''' Gives the filter only while ApplyFilter is on. Otherwise it returns Nothing without
            ''' touching the file, so turning the option off keeps the stored query for later.
            ''' </summary>
            Public Shared ReadOnly Property AppliedFilter As Media.Query
                Get
                    If Not ApplyFilter Then Return Nothing
                    Return Filter
                End Get
            End Property

            Public Shared Sub Load(appSettings As MusicBee.Settings.ApplicationSettings)
                Enabled = appSettings.GetBoolean("AutoDjEnabled")
                InitialPlaylistSize = appSettings.GetInteger("AutoDjErrorInitialPlaylistSize")
                UpcomingTrackCount = appSettings.GetInteger("AutoDjUpcomingTrackCount")

                FileSource = CType(appSettings.GetInteger("AutoDjFileSource"), Media.FileSources)
                ' When the stored source is the music library, the real choice is in
                ' AutoDjLibrarySources, which replaces FileSource. Folder and playlist sources
                ' keep the first value read.
                If FileSource = Media.FileSources.MusicLibrary Then
                    FileSource = CType(appSettings.GetInteger("AutoDjLibrarySources"), Media.FileSources)
                    ' A negative library source is treated as a filter id. It goes first in
                    ' SourceLibraryFilters, followed by any extra ids from AutoDjLibFilters, and
                    ' FileSource itself keeps the negative value.
                    If CInt(FileSource) < 0 Then
                        SourceLibraryFilters.Add(CInt(FileSource))
                        SourceLibraryFilters.AddRange(appSettings.GetIntegerList("AutoDjLibFilters.int"))
                    End If
                End If
                SourcePlaylistUrl = appSettings.GetUrl("AutoDjSourcePlaylistUrl")
                SourceFolders = appSettings.GetFolderLocationList("AutoDjSourceFolders.string", Nothing)
                MinimumArtistGap = appSettings.GetInteger("AutoDjMinimumArtistGap")

                ShuffleMode = CType(appSettings.GetInteger("AutoDjShuffleMode"), ShuffleMode)
                ShuffleBy = CType(appSettings.GetInteger("AutoDjShuffleBy"), ShuffleByMode)
                SimilarityEnabled = appSettings.GetBoolean("AutoDjSimilarityEnabled")
                SimilarityType = CType(appSettings.GetInteger("AutoDjSimilarityType"), Media.AutoDjSimilarityType)
                MinimumSimilarityRating = appSettings.GetDouble("AutoDjMinimumArtistSimilarityRating")
                ' A stored ShuffleMode of 5 is loaded as Random with similarity forced on. This
                ' must run after SimilarityEnabled is read on the line above; otherwise the stored
                ' flag would overwrite the forced True.
                If ShuffleMode = 5 Then
                    ShuffleMode = MusicBee.ShuffleMode.Random
                    SimilarityEnabled = True
                End If
                SameArtistBias = appSettings.GetDouble("AutoDjSameArtistBias")
                ApplyFilter = appSettings.GetBoolean("AutoDjApplyFilter")
            End Sub

            ''' <summary>
            ''' Writes the source so that Load can rebuild it. FileSource and SourceLibraryFilters
            ''' are folded back into the AutoDjFileSource, AutoDjLibrarySources and AutoDjLibFilters
            ''' keys, in the same shape Load expects.
            ''' </summary>
            Public Shared Sub Save(writer As XmlStreamWriter)
                writer.WriteValue("AutoDjEnabled", Enabled)
                writer.WriteValue("AutoDjErrorInitialPlaylistSize", InitialPlaylistSize)
                writer.WriteValue("AutoDjUpcomingTrackCount", UpcomingTrackCount)
                ' With filters present, the first one goes to AutoDjLibrarySources and the rest to
                ' AutoDjLibFilters. For filters [-3, 7, 9], Save writes -3 and the list [7, 9],
                ' and Load rebuilds [-3, 7, 9] because -3 is negative. With a single filter, no
                ' extra list is written.
                If SourceLibraryFilters.Count > 0 Then
                    writer.WriteValue("AutoDjFileSource", 1)
                    writer.WriteValue("AutoDjLibrarySources", SourceLibraryFilters(0))
                    If SourceLibraryFilters.Count > 1 Then
                        Dim otherFilters As New List(Of Integer)(SourceLibraryFilters)
                        otherFilters.RemoveAt(0)
                        writer.WriteValue("AutoDjLibFilters", CType(otherFilters, IList(Of Integer)))
                    End If
                Else
                    ' With no filters, folder and playlist sources are written as the file source
                    ' with a library source of 0. Every other FileSource value is written as a
                    ' library source under a file source of 1.
                    Select Case FileSource
                        Case Media.FileSources.Folder, Media.FileSources.Playlist
                            writer.WriteValue("AutoDjFileSource", CInt(FileSource))
                            writer.WriteValue("AutoDjLibrarySources", 0)
                        Case Else
                            writer.WriteValue("AutoDjFileSource", 1)
                            writer.WriteValue("AutoDjLibrarySources", CInt(FileSource))
                    End Select
                End If
                writer.WriteUrl("AutoDjSourcePlaylistUrl", SourcePlaylistUrl)
                writer.WriteFolderLocationList("AutoDjSourceFolders", SourceFolders)
                writer.WriteValue("AutoDjMinimumArtistGap", MinimumArtistGap)
                writer.WriteValue("AutoDjShuffleMode", CInt(ShuffleMode))
                writer.WriteValue("AutoDjShuffleBy", CInt(ShuffleBy))
                writer.WriteValue("AutoDjSimilarityEnabled", SimilarityEnabled)
                writer.WriteValue("AutoDjSimilarityType", CInt(SimilarityType))
                writer.WriteValue("AutoDjMinimumArtistSimilarityRating", MinimumSimilarityRating)
                writer.WriteValue("AutoDjSameArtistBias", SameArtistBias)
                writer.WriteValue("AutoDjApplyFilter", ApplyFilter)
            End Sub

            ''' <summary>
            ''' Auto DJ counts as disabled whenever the navigator panel hides it, whatever the
            ''' Enabled field says. The result is computed on each read and is not persisted.
            ''' </summary>
            Public Shared ReadOnly Property Disable As Boolean
                Get
                    Return Not PanelConfiguration.Navigator.ShowAutoDj
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Holds the output device and driver options, the speaker layout and the external video
        ''' player choice.
        ''' </summary>
        Public Class Output

            ''' <summary>
            ''' The initialiser supplies DirectSound as the default. Load replaces it only when the
            ''' key exists, so a settings file without the key keeps DirectSound.
            ''' </summary>
            Public Shared Api As Media.DeviceOutputApi = Media.DeviceOutputApi.DirectSound

            Public Shared SoundDeviceNumber As Integer
            Public Shared SoundDeviceName As String
            Public Shared DirectSound32BitOutput As Boolean
            Public Shared WasapiBitFormat As Media.BitFormat
            Public Shared WasapiEventMode As Boolean
            Public Shared WasapiEventModeBuffer As Integer

            Public Shared PluginUrl As Url

            Public Shared UpnpDeviceName As String

            Public Shared VideoPlayerWindowsDefault As Boolean
            Public Shared VideoPlayerLocation As Url

            Public Shared SpeakerArrangement As Media.SpeakerLocation()

            Public Shared Sub Load(appSettings As MusicBee.Settings.ApplicationSettings)
                If appSettings.ValueExists("PlayerOutputApi") Then Api = CType(appSettings.GetInteger("PlayerOutputApi"), Media.DeviceOutputApi)
                UpnpDeviceName = appSettings.GetString("PlayerOutputUpnpName")
                PluginUrl = appSettings.GetUrl("PlayerOutputPlugin")
                SoundDeviceNumber = appSettings.GetInteger("PlayerSoundDeviceNumber")
                SoundDeviceName = appSettings.GetString("PlayerSoundDeviceName")

                Dim spkLocs As List(Of Integer) = appSettings.GetIntegerList("PlayerSpeakerArrangement.int")
                ' An empty stored list means there is no custom speaker layout, which is kept as
                ' Nothing. A stored list of two integers becomes a two-element SpeakerLocation
                ' array, each value cast in order.
                If spkLocs.Count = 0 Then
                    SpeakerArrangement = Nothing
                Else
                    ReDim SpeakerArrangement(spkLocs.Count - 1)
                    For i As Integer = 0 To SpeakerArrangement.Length - 1
                        SpeakerArrangement(i) = CType(spkLocs(i), Media.SpeakerLocation)
                    Next
                End If

                ' The field is the opposite of the stored 16-bit flag, and Save writes the
                ' negation back, so a stored False loads as True.
                DirectSound32BitOutput = Not appSettings.GetBoolean("PlayerUse16BitOutput")
                WasapiBitFormat = CType(appSettings.GetInteger("PlayerWasapiBitFormat"), Media.BitFormat)
                WasapiEventMode = appSettings.GetBoolean("PlayerWasapiEventMode")
                WasapiEventModeBuffer = appSettings.GetInteger("PlayerWasapiEventModeBuffer")

                VideoPlayerWindowsDefault = appSettings.GetBoolean("PlayerVideoWin")
                VideoPlayerLocation = appSettings.GetUrl("SystemExternalPlayerLocation")
            End Sub

            Public Shared Sub Save(writer As XmlStreamWriter)
                writer.WriteValue("PlayerOutputApi", Api)
                writer.WriteValue("PlayerOutputUpnpName", UpnpDeviceName)
                writer.WriteUrl("PlayerOutputPlugin", PluginUrl)

                writer.WriteValue("PlayerSoundDeviceNumber", SoundDeviceNumber)
                writer.WriteValue("PlayerSoundDeviceName", SoundDeviceName)

                ' With no layout, the key is not written at all, and Load then reads an empty list
                ' and sets Nothing again, so the round trip stays consistent.
                If SpeakerArrangement IsNot Nothing Then
                    writer.WriteValue("PlayerSpeakerArrangement", SpeakerArrangement)
                End If

                writer.WriteValue("PlayerUse16BitOutput", Not DirectSound32BitOutput)
                writer.WriteValue("PlayerWasapiBitFormat", WasapiBitFormat)
                writer.WriteValue("PlayerWasapiEventMode", WasapiEventMode)
                writer.WriteValue("PlayerWasapiEventModeBuffer", WasapiEventModeBuffer)

                writer.WriteValue("PlayerVideoWin", VideoPlayerWindowsDefault)
                writer.WriteUrl("SystemExternalPlayerLocation", VideoPlayerLocation)
            End Sub
        End Class

        ''' <summary>
        ''' Holds the DSP chain settings: the equaliser, the enabled state of each effect component,
        ''' resampling, upmixing, ReplayGain, crossfade and fade periods, tempo and similar values.
        ''' It also exposes derived read-only properties that combine several of them.
        ''' </summary>
        Public Class Dsp

            Public Shared EqualiserEnabled As Boolean
            Public Shared DefaultEqualiserName As String
            Public Shared ManualEqualiser As Media.EqualiserSettings

            ''' <summary>
            ''' Nothing until Load creates it, so DspEnabled and Save depend on Load having run
            ''' first.
            ''' </summary>
            Public Shared DspState As List(Of Media.DspState)
            ''' <summary>
            ''' ReadOnly applies to the reference only. The set's contents are changed through Add
            ''' in Load and are copied out as a list in Save.
            ''' </summary>
            Public Shared ReadOnly DspLastActive As New HashSet(Of String)

            Public Shared ResampleRate As Integer
            Public Shared UpmixChannelCount As Integer
            Public Shared StereoBalance As Single
            Public Shared TrimSilence As Boolean
            Public Shared ReplayGainEnabled As Boolean
            Public Shared ReplayGainType As Media.GainType
            Public Shared NormaliseStreamVolume As Boolean
            Public Shared SoundEnhancerLevel As Single
            Public Shared DefaultTempo As Single
            Public Shared TempoPreset As Single
            Public Shared AddSilencePeriod As Duration
            Public Shared SilenceRemoverEnabled As Boolean
            Public Shared CrossfadeEnabled As Boolean
            Public Shared CrossfadePeriod As Duration
            Public Shared FadeInPeriod As Duration
            Public Shared CrossfadeExcludeAlbums As Boolean
            Public Shared CrossfadeSkippedTracks As Boolean
            Public Shared FadeSoundOnStop As Boolean

            Public Shared Sub Load(appSettings As ApplicationSettings)

                ' resample
                ResampleRate = appSettings.GetInteger("PlayerResampleRate")

                ' upmix
                UpmixChannelCount = appSettings.GetInteger("PlayerUpmixChannelCount")

                ' silence
                TrimSilence = appSettings.GetBoolean("PlayerTrimSilence")
                AddSilencePeriod = CType(appSettings.GetInteger("PlayerAddSilence"), Duration)

                ' stream volume
                NormaliseStreamVolume = appSettings.GetBoolean("PlayerNormaliseStreamVolume")

                ' equaliser 
                EqualiserEnabled = appSettings.GetBoolean("PlayerEqualiserEnabled")
                DefaultEqualiserName = appSettings.GetString("PlayerEqualiserName")

                ' The name is always the literal "Manual". Only the pre-amp level and the gains
                ' come from the store, read from the nested elements that Save writes under
                ' PlayerManualEqualiser.
                ManualEqualiser = New Media.EqualiserSettings("Manual",
                                                                      appSettings.GetSingle("PlayerManualEqualiser.PreAmpLevel"),
                                                                      appSettings.GetSingleList("PlayerManualEqualiser.GainDb.float").ToArray())

                ' tempo 
                DefaultTempo = appSettings.GetSingle("PlayerTempo")
                TempoPreset = appSettings.GetSingle("PlayerTempoPreset")

                ' dsp components 
                DspState = New List(Of Media.DspState)
                For Each item As String In appSettings.GetStringList("PlayerDspLastActive.string")
                    DspLastActive.Add(item)
                Next
                ' When no last-active list is stored, it is built from the components stored as
                ' enabled. If components A (enabled) and B (disabled) are stored with an empty
                ' last-active list, DspLastActive becomes {A}. If the list is non-empty, it is
                ' left as read.
                Dim restorePrevious As Boolean = DspLastActive.Count = 0
                ' Each stored DspState element arrives as its own group of fields, and the Id and
                ' Enabled lookups are scoped to that group, so components keep their stored order
                ' in DspState.
                For Each group As List(Of XmlField) In appSettings.GetFilteredGroup("PlayerDspState.DspState")
                    Dim dspComponent As Media.DspState = New Media.DspState(
                        appSettings.GetString("PlayerDspState.DspState.Id", group),
                        appSettings.GetBoolean("PlayerDspState.DspState.Enabled", group))
                    DspState.Add(dspComponent)
                    If restorePrevious AndAlso dspComponent.Enabled Then DspLastActive.Add(dspComponent.Id)
                Next

                StereoBalance = appSettings.GetSingle("PlayerStereoBalance")

                ReplayGainEnabled = appSettings.GetBoolean("PlayerReplayGainActive")
                ReplayGainType = CType(appSettings.GetInteger("PlayerReplayGainType"), Media.GainType)

                CrossfadeEnabled = appSettings.GetBoolean("PlayerCrossfadeEnabled")
                CrossfadePeriod = CType(appSettings.GetInteger("PlayerCrossfadePeriod"), Duration)
                CrossfadeExcludeAlbums = appSettings.GetBoolean("PlayerCrossfadeExcludeAlbums")
                CrossfadeSkippedTracks = appSettings.GetBoolean("PlayerCrossfadeSkipped")
                FadeInPeriod = CType(appSettings.GetInteger("PlayerFadeInPeriod"), Duration)
                FadeSoundOnStop = appSettings.GetBoolean("PlayerFadePlayerControls")

                SoundEnhancerLevel = appSettings.GetSingle("PlayerSoundEnhancerLevel")
            End Sub

            Public Shared Sub Save(writer As XmlStreamWriter)

                ' resample
                writer.WriteValue("PlayerResampleRate", ResampleRate)

                ' upmix
                writer.WriteValue("PlayerUpmixChannelCount", UpmixChannelCount)

                ' silence
                writer.WriteValue("PlayerTrimSilence", TrimSilence)
                writer.WriteValue("PlayerAddSilence", CInt(AddSilencePeriod))

                ' stream volume
                writer.WriteValue("PlayerNormaliseStreamVolume", NormaliseStreamVolume)

                ' equaliser 
                writer.WriteValue("PlayerEqualiserEnabled", EqualiserEnabled)
                writer.WriteValue("PlayerEqualiserName", DefaultEqualiserName)
                ' Writes the nested layout that Load reads back through the dotted paths
                ' "PlayerManualEqualiser.PreAmpLevel" and "PlayerManualEqualiser.GainDb.float".
                ' The Name element is written but not read, since Load supplies "Manual" itself.
                writer.WriteStartElement("PlayerManualEqualiser")
                writer.WriteValue("Name", "Manual")
                writer.WriteValue("PreAmpLevel", ManualEqualiser.PreAmpLevel)
                writer.WriteStartElement("GainDb")
                For Each gain As Single In ManualEqualiser.GainDb
                    writer.WriteValue("float", gain)
                Next
                ' The two EndElement calls close GainDb and then PlayerManualEqualiser, in the
                ' reverse order they were opened; each start needs its matching end.
                writer.WriteEndElement()
                writer.WriteEndElement()

                ' tempo
                writer.WriteValue("PlayerTempo", DefaultTempo)
                writer.WriteValue("PlayerTempoPreset", TempoPreset)

                ' dsp components 
                writer.WriteStartElement("PlayerDspState")
                For Each fx As Media.DspState In DspState
                    writer.WriteStartElement("DspState")
                    writer.WriteValue("Id", fx.Id)
                    writer.WriteValue("Enabled", fx.Enabled)
                    writer.WriteEndElement()
                Next
                writer.WriteEndElement()
                ' The set is copied into a list so the IList string overload can write it. A
                ' HashSet has no defined order, so the stored order of ids may differ between
                ' saves.
                writer.WriteValue("PlayerDspLastActive", CType(New List(Of String)(DspLastActive), IList(Of String)))
                writer.WriteValue("PlayerStereoBalance", StereoBalance)

                writer.WriteValue("PlayerReplayGainActive", ReplayGainEnabled)
                writer.WriteValue("PlayerReplayGainType", CInt(ReplayGainType))

                writer.WriteValue("PlayerCrossfadeEnabled", CrossfadeEnabled)
                writer.WriteValue("PlayerCrossfadePeriod", CInt(CrossfadePeriod))
                writer.WriteValue("PlayerCrossfadeExcludeAlbums", CrossfadeExcludeAlbums)
                writer.WriteValue("PlayerCrossfadeSkipped", CrossfadeSkippedTracks)
                writer.WriteValue("PlayerFadeInPeriod", CInt(FadeInPeriod))
                writer.WriteValue("PlayerFadePlayerControls", FadeSoundOnStop)

                writer.WriteValue("PlayerSoundEnhancerLevel", SoundEnhancerLevel)
            End Sub

            ''' <summary>
            ''' True as soon as any component is enabled. An empty list, or one where every
            ''' component is disabled, gives False.
            ''' </summary>
            Public Shared ReadOnly Property DspEnabled As Boolean
                Get
                    For i As Integer = 0 To DspState.Count - 1
                        If DspState(i).Enabled Then Return True
                    Next
                    Return False
                End Get
            End Property

            ''' <summary>
            ''' The equaliser flag is checked first, and OrElse skips the component scan when it is
            ''' True.
            ''' </summary>
            Public Shared ReadOnly Property EqualiserOrDspEnabled As Boolean
                Get
                    Return EqualiserEnabled OrElse DspEnabled
                End Get
            End Property

            ''' <summary>
            ''' With crossfade off, the period is Zero no matter what is stored, so callers can use
            ''' the result directly without checking the flag.
            ''' </summary>
            Public Shared ReadOnly Property EffectiveCrossfadePeriod As Duration
                Get
                    If Not CrossfadeEnabled Then Return Duration.Zero
                    Return CrossfadePeriod
                End Get
            End Property

            ''' <summary>
            ''' Fade-in is also gated by the crossfade flag. With CrossfadeEnabled False and a
            ''' stored FadeInPeriod of two seconds, this returns Zero.
            ''' </summary>
            Public Shared ReadOnly Property EffectiveFadeInPeriod As Duration
                Get
                    If Not CrossfadeEnabled Then Return Duration.Zero
                    Return FadeInPeriod
                End Get
            End Property
        End Class
    End Class
End Namespace
