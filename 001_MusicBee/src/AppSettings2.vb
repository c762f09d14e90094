' Holds application-wide settings in shared fields, fills them from a SettingsReader at startup
' and writes them back through an XmlSettingsWriter. LoadSettings and SaveSettings are a matched
' pair: nearly every key read on load is written on save, and each pair of nested Load/Save
' methods does the same for its own group of fields. LoadSettings also has side effects beyond
' reading values: it remaps stored paths, copies the equaliser folder, moves staged plugins into
' place, deletes plugins marked for uninstall and sets the process-wide connection limit. The
' nested classes are loaded and saved last, in the same order each time, after the outer fields.
Imports MusicBee.Media

Friend NotInheritable Class AppSettings2

#Region "UI state"

    Public Shared StartupDock As TrayMinimiseTarget

    Public Shared LibraryPath As FolderPath

    Public Shared TempFolder As FolderPath

    Public Shared ExportPlaylistsOnRestart As Boolean
    Public Shared CustomSortTagUpgradeMapping As String

    ''' <summary>
    ''' LoadSettings appends to this list without clearing it; entries are stored compacted by the
    ''' path mapper and expanded when read back.
    ''' </summary>
    Public Shared KnownLibraries As New List(Of String)

    Public Shared PromptForLibrary As Boolean

    Public Shared OriginalSetPath As FolderPath

    Public Shared IconPath As FilePath2

    ''' <summary>
    ''' Ten replacement characters: slots 0 to 8 pair with the nine characters MapInvalidChar
    ''' checks, and slot 9 is used for every other character.
    ''' </summary>
    Public Shared InvalidCharReplacements(9) As Char

    ''' <summary>
    ''' Extra from/to pairs read from two parallel lists, so one character can map to a whole
    ''' string.
    ''' </summary>
    Public Shared InvalidCharMappings() As KeyValuePair(Of Char, String)
    Public Shared ArtworkScale, CardScale As Double
    Public Shared ArtworkSmallSize As Integer
    Public Shared ReAssociateFileTypesOnStartup As Boolean

    Public Shared AssociatedFileTypes As List(Of String)
    Public Shared PodcastNotifyState As NotifyState
    Public Shared UnusedCount, PodcastCount As Integer
    Public Shared InboxNotifyState As NotifyState

    ''' <summary>
    ''' Keyed by each plugin's PanelId; an entry exists only when a non-empty header was stored.
    ''' </summary>
    Public Shared ReadOnly PluginPanelHeaders As New Dictionary(Of Integer, String)
    ''' <summary>
    ''' Keyed by PanelId; zero heights are never added on load, so plugins without a stored height
    ''' have no entry.
    ''' </summary>
    Public Shared ReadOnly PluginPanelHeights As New Dictionary(Of Integer, Integer)
    Public Shared Plugins As List(Of Plugin)

    ''' <summary>
    ''' LoadSettings does not assign this field; it reads the stored flag only to decide whether to
    ''' move the staged plugin folder.
    ''' </summary>
    Public Shared InstallPlugins As Boolean
    Public Shared CheckForUpdates As Boolean, LastCheckedVersion As String

    Public Shared InitialFileOpenPath As FolderPath
    Public Shared SubGenreTag As TagCode
    Public Shared MusicianCreditsWarning, EncodingThreadCount As Integer
    Public Shared EncodingPriority As System.Threading.ThreadPriority

    Public Shared ClipboardNamingRule As NamingTemplate
    Public Shared LastSendToPlaylist As FilePath2

#End Region

    Public Shared Sub LoadSettings(ss As SettingsReader)

#Region "Env"
        ' Paths and known libraries are restored only for a normal start; during first-time setup
        ' or after a backup recovery these fields keep their defaults.
        If Not SettingsLoader.NeedsSetup Then
            If Not SettingsLoader.RecoveredFromBackup Then
                OriginalSetPath = New FolderPath(ss.GetString("ENV_OrigSetPath"))
                ' In a portable install the stored settings folder can differ from the current one
                ' after the folder has moved, so the old root is remapped to the new one. This
                ' call comes before every Expand call in this method.
                If AppEnvironment.IsPortable AndAlso OriginalSetPath <> AppEnvironment.SettingsFolder AndAlso Not OriginalSetPath.IsEmpty Then AppEnvironment.PathMapper.Relocate(OriginalSetPath, AppEnvironment.SettingsFolder)
                LibraryPath = CType(AppEnvironment.PathMapper.Expand(ss.GetString("ENV_LibPath")), FolderPath)
                PromptForLibrary = ss.GetBoolean("ENV_PromptLib")
                For Each pid In ss.GetStringList("ENV_KnownLib.string")
                    KnownLibraries.Add(AppEnvironment.PathMapper.Expand(pid))
                Next

            End If
        End If

        ' The flag is saved again at the end of SaveSettings, so a non-portable install copies the
        ' bundled equaliser folder at most until the first save after it is copied.
        equaliserWriteable = ss.GetBoolean("ENV_EqWriteable")
        If Not AppEnvironment.IsPortable AndAlso Not equaliserWriteable Then
            Dim eq = FolderPath.Combine(AppEnvironment.SettingsFolder, "Equaliser")
            ' An existing user equaliser folder is never overwritten; the copy only runs when the
            ' folder is absent.
            If Not FileServices.FileServices.FileSearch.FolderExists(eq) Then
                FileServices.FileServices.FileSearch.CopyFolder(FolderPath.Combine(AppEnvironment.ApplicationFolder, "Equaliser"), eq, True)
            End If
            equaliserWriteable = True
        End If
#End Region

#Region "System"
        Dim lt As New List(Of TagValue2)
        ' Custom tag slots are stored as TagCustom1Id to TagCustom20Id, while GetCustomTag takes
        ' the zero-based slot n.
        For n = 0 To 19
            Dim tagName = ss.GetString("TagCustom" & n + 1 & "Id")
            Select Case tagName

                ' Only these known names are collected for the sort-tag upgrade below; other
                ' custom tag names are ignored here.
                Case "Title Sort-Order", "Album Sort-Order", "Album Artist Sort-Order", "Artist Sort-Order", "Composer Sort-Order", "Language", "Original Artist", "Original Album", "Original Year"
                    lt.Add(New TagValue2(TagReader.MediaCatalog.CustomTags.GetCustomTag(n), tagName))

                Case "Musician Credits List"
                    TagReader.MediaCatalog.CustomTags.MusicianCreditsTag = TagReader.MediaCatalog.CustomTags.GetCustomTag(n)
            End Select
        Next

        TempFolder = New FolderPath(ss.GetString("ENV_TempFolder"))
        ' Called only once TempFolder has been assigned from the stored value.
        TempFiles.SetTempFolder()

        CustomSortTagUpgradeMapping = ss.GetString("CustomSortTagUpgradeMapping")
        ' Runs after CustomSortTagUpgradeMapping has been loaded and after lt has been filled from
        ' all twenty slots.
        TagReader.MediaCatalog.CustomTags.UpgradeSortTags(lt)

        AppEnvironment.CacheExpiryDate = ss.GetDate("SystemCacheExpiryDateTime")

        StartupDock = ss.GetInteger("SystemStartupDock")
        ReAssociateFileTypesOnStartup = ss.GetBoolean("SystemReAssociateFileTypesOnStartup")
        IconPath = ss.GetString("SystemIconPath")

        CheckForUpdates = ss.GetBoolean("SystemCheckForUpdates")
        LastCheckedVersion = ss.GetString("SystemLastCheckedVersion")

        SubGenreTag = ss.GetTagCode("ENV_SubGenre")
        MusicianCreditsWarning = ss.GetInteger("ENV_MusicianCreditsWarning")
        PodcastCount = ss.GetInteger("ENV_PodcastCount")
        PodcastNotifyState = ss.GetInteger("ENV_PodcastNotifyState")
        ' NewNot is turned into Enabled when the setting is read, so NewNot never remains after a
        ' load.
        If PodcastNotifyState = NotifyState.NewNot Then PodcastNotifyState = NotifyState.Enabled
        InboxNotifyState = ss.GetInteger("ENV_InboxNotifyState")
        If InboxNotifyState = NotifyState.NewNot Then InboxNotifyState = NotifyState.Enabled

        AssociatedFileTypes = ss.GetStringList("SystemAssociatedFileTypes.string")

        InvalidCharReplacements = ss.GetCharList("SystemInvalidCharMapping.char").ToArray
        ' Older or partial lists are padded to ten slots. For example, seven stored characters
        ' give slots 7 to 9 set to Nothing by the resize, and the loop turns those into spaces.
        ' Lists of ten or more are kept as they are.
        If InvalidCharReplacements.Length < 10 Then
            Array.Resize(InvalidCharReplacements, 10)
            For n = 0 To InvalidCharReplacements.Length - 1
                If InvalidCharReplacements(n) = Nothing Then InvalidCharReplacements(n) = " "c
            Next
        End If
        Dim froms = ss.GetCharList("SystemCustomInvalidFromMapping.char")
        Dim tos = ss.GetStringList("SystemCustomInvalidToMapping.string")
        ' The pair count is the shorter of the two lists. For example, three source characters and
        ' two replacements give two mappings, and the third source character is dropped.
        Dim cmp = froms.Count
        If tos.Count < froms.Count Then
            cmp = tos.Count
        End If
        ' When the count is zero the upper bound is -1, which gives an empty array, so
        ' InvalidCharMappings is never left Nothing after a load.
        ReDim InvalidCharMappings(cmp - 1)
        For n = 0 To cmp - 1
            InvalidCharMappings(n) = New KeyValuePair(Of Char, String)(froms(n), tos(n))
        Next

        EncodingThreadCount = ss.GetInteger("SystemEncodingThreadCount")
        ' A stored count of zero or less means automatic: use half the processors, rounded down.
        ' For example, 8 cores give 4 threads and 1 core gives 0, which the next line raises to 1.
        ' The stored priority is ignored in that case and Normal is used.
        If EncodingThreadCount <= 0 Then
            EncodingThreadCount = Environment.ProcessorCount \ 2
            If EncodingThreadCount = 0 Then EncodingThreadCount = 1
            EncodingPriority = System.Threading.ThreadPriority.Normal
        Else
            EncodingPriority = ss.GetInteger("SystemEncodingPriority")
        End If

        ' Plugins staged in the .install subfolder are moved into the plugin folder before the
        ' plugin list is built. That folder is under the application folder when portable and
        ' under the settings folder otherwise.
        If ss.GetBoolean("ENV_InstallPlugins") Then
            Dim pluginDir As FolderPath

            If AppEnvironment.IsPortable Then
                pluginDir = FolderPath.Combine(AppEnvironment.ApplicationFolder, "Plugins")
            Else
                pluginDir = FolderPath.Combine(AppEnvironment.SettingsFolder, "Plugins")
            End If

            FileServices.FileServices.FileSearch.MoveFolder(FolderPath.Combine(pluginDir, ".install"), pluginDir, False)
        End If

        Plugins = New List(Of Plugin)
        For Each state In ss.GetGroups("SystemPlugin.State")
            Dim id = AppEnvironment.PathMapper.Expand(ss.GetString("SystemPlugin.State.Id", state))
            If id IsNot Nothing Then
                ' A plugin marked for uninstall has its file deleted and is left out of Plugins,
                ' so the next save no longer writes it.
                If ss.GetBoolean("SystemPlugin.State.Uninstall", state) Then
                    FileServices.FileServices.FileService.DeleteFile(CType(id, FilePath2), True)
                Else
                    Dim p As New Plugin(CType(id, FilePath2), ss.GetString("SystemPlugin.State.Name", state), ss.GetString("SystemPlugin.State.Description", state), ss.GetBoolean("SystemPlugin.State.Enabled", state), ss.GetInteger("SystemPlugin.State.ConfigHeight", state))
                    Plugins.Add(p)
                    Dim pluginHeight = ss.GetInteger("SystemPlugin.State.PanelHeight", state)
                    ' Comparing an Integer with Nothing tests for zero, so a zero or missing
                    ' height leaves the dictionary untouched.
                    If pluginHeight <> Nothing Then PluginPanelHeights(p.PanelId) = pluginHeight

                    Dim panelHeader = ss.GetString("SystemPlugin.State.PanelHeader", state)
                    If Not String.IsNullOrEmpty(panelHeader) Then PluginPanelHeaders(p.PanelId) = panelHeader
                End If
            End If
        Next

#End Region

        ArtworkScale = ss.GetDouble("NavigatorArtworkScale")
        ArtworkSmallSize = ss.GetInteger("SystemArtworkSmallSize")
        ' A zero size is derived from the navigator scale and the display scale. For example,
        ' ArtworkScale 0.5 at ScaleFactor 1.0 gives 75 + 75 = 150, and 150 * 1.25 = 187.5, which
        ' CInt rounds to 188.
        If ArtworkSmallSize = Nothing Then ArtworkSmallSize = CInt(CInt((75.0F + 150.0F * AppSettings2.ArtworkScale) * DisplayScale.ScaleFactor) * 1.25)
        CardScale = ss.GetDouble("ENV_CardScale")
        LastSendToPlaylist = ss.GetFilePath("ENV_LastSendToPlaylist")
        InitialFileOpenPath = ss.GetFolderPath("NavigatorInitialFileOpenPath")

        ClipboardNamingRule = New NamingTemplate(ss.GetNamingRule("SystemClipboardTrackInfoLine1.NamingRule"))
        ' An empty stored rule falls back to a separator of " - " followed by the artist tag.
        If ClipboardNamingRule.Nodes.Length = 0 Then ClipboardNamingRule = New NamingTemplate({New TagValue(TagCode.Separater, " - "), New TagValue(TagCode.Artist)})

        ExportPlaylistsOnRestart = ss.GetBoolean("ENV_ExportPlaylistsOnRestart")


        ' The nested groups are loaded last, in the same order that SaveSettings writes them.
        AppSettings2.ExternalToolSettings.LoadTools(ss)
        AppSettings2.NetworkSettings.LoadNetwork(ss)
        AppSettings2.LockSettings.LoadLock(ss)
        AppSettings2.ShutdownSettings.LoadShutdown(ss)
    End Sub

    Public Shared Sub SaveSettings(ss As XmlSettingsWriter)

        ' The current settings folder is written as the original path, so the next portable load
        ' can detect a move and remap paths (see LoadSettings).
        ss.WriteElement("ENV_OrigSetPath", AppEnvironment.SettingsFolder.ToString)
        ss.WriteElement("ENV_LibPath", AppEnvironment.PathMapper.Compact(LibraryPath))
        ss.WriteElement("ENV_PromptLib", PromptForLibrary)
        ss.WriteStartElement("ENV_KnownLib")
        For Each pid In KnownLibraries
            ss.WriteElement("string", AppEnvironment.PathMapper.Compact(pid))
        Next
        ss.WriteEndElement()

        ss.WriteElement("SystemCacheExpiryDateTime", AppEnvironment.CacheExpiryDate)
        ss.WriteElement("ENV_TempFolder", CStr(TempFolder))
        ss.WriteElement("CustomSortTagUpgradeMapping", CustomSortTagUpgradeMapping)

        ' Enum values are written as integers and read back with GetInteger.
        ss.WriteElement("SystemStartupDock", CInt(StartupDock))
        ss.WriteElement("SystemReAssociateFileTypesOnStartup", ReAssociateFileTypesOnStartup)
        ss.WriteElement("SystemIconPath", CStr(IconPath))

        ss.WriteElement("SystemCheckForUpdates", CheckForUpdates)
        ss.WriteElement("SystemLastCheckedVersion", LastCheckedVersion)

        ss.WriteElement("ENV_MusicianCreditsWarning", MusicianCreditsWarning)
        ss.WriteElement("ENV_SubGenre", CByte(SubGenreTag))
        ss.WriteElement("ENV_PodcastCount", PodcastCount)
        ' A None state is not written at all, so the next load gets whatever the reader returns
        ' for a missing key.
        If PodcastNotifyState <> NotifyState.None Then ss.WriteElement("ENV_PodcastNotifyState", CInt(PodcastNotifyState))
        If InboxNotifyState <> NotifyState.None Then ss.WriteElement("ENV_InboxNotifyState", CInt(InboxNotifyState))

        ss.WriteElement("SystemAssociatedFileTypes", AssociatedFileTypes)

        ss.WriteElement("SystemInvalidCharMapping", New List(Of Char)(InvalidCharReplacements))
        ' The two custom lists are written only when there are mappings; LoadSettings pairs them
        ' by position, so they must stay the same length.
        If InvalidCharMappings.Length > 0 Then
            Dim from As New List(Of Char), tos As New List(Of String)
            For n = 0 To InvalidCharMappings.Length - 1
                from.Add(InvalidCharMappings(n).Key)
                tos.Add(InvalidCharMappings(n).Value)
            Next
            ss.WriteElement("SystemCustomInvalidFromMapping", from)
            ss.WriteElement("SystemCustomInvalidToMapping", tos)
        End If

        ss.WriteElement("SystemEncodingThreadCount", EncodingThreadCount)
        ss.WriteElement("SystemEncodingPriority", CInt(EncodingPriority))

        ss.WriteElement("ENV_InstallPlugins", InstallPlugins)
        ss.WriteStartElement("SystemPlugin")
        For Each p In Plugins
            ss.WriteStartElement("State")
            ss.WriteOptionalPath("Id", p.Location)
            ss.WriteElement("Name", p.Name)
            ss.WriteElement("Description", p.Description)
            ss.WriteElement("Enabled", p.Enabled)
            ' The Uninstall element is written only when it is true; LoadSettings acts on it by
            ' deleting the file on the next start.
            If p.Uninstall Then ss.WriteElement("Uninstall", True)
            If p.ConfigHeight <> Nothing Then ss.WriteElement("ConfigHeight", p.ConfigHeight)
            Dim pluginHeight As Integer
            ' Heights and headers are written only for plugins that have an entry in the
            ' dictionaries.
            If PluginPanelHeights.TryGetValue(p.PanelId, pluginHeight) Then ss.WriteElement("PanelHeight", pluginHeight)
            Dim panelHeader As String
            If PluginPanelHeaders.TryGetValue(p.PanelId, panelHeader) Then ss.WriteElement("PanelHeader", panelHeader)
            ss.WriteEndElement()
        Next
        ss.WriteEndElement()

        ss.WriteElement("NavigatorArtworkScale", ArtworkScale)
        ss.WriteElement("SystemArtworkSmallSize", ArtworkSmallSize)
        ss.WriteElement("ENV_CardScale", CardScale)
        ss.WriteElement("NavigatorInitialFileOpenPath", CStr(InitialFileOpenPath))

        ss.WriteElement("SystemClipboardTrackInfoLine1", ClipboardNamingRule.Nodes)

        ' Persisting this flag is what stops LoadSettings from retrying the equaliser copy on
        ' later starts.
        ss.WriteElement("ENV_EqWriteable", equaliserWriteable)

        ss.WriteElement("ENV_LastSendToPlaylist", CStr(LastSendToPlaylist))

        ss.WriteElement("ENV_ExportPlaylistsOnRestart", ExportPlaylistsOnRestart)


        AppSettings2.ExternalToolSettings.SaveTools(ss)
        AppSettings2.NetworkSettings.SaveNetwork(ss)
        AppSettings2.LockSettings.SaveLock(ss)
        AppSettings2.ShutdownSettings.SaveShutdown(ss)
    End Sub


#Region "StorageSelectionDialog"

    ''' <summary>
    ''' Set in LoadSettings and written back in SaveSettings; it records whether the user equaliser
    ''' folder has already been prepared.
    ''' </summary>
    Private Shared equaliserWriteable As Boolean

#End Region


    ''' <summary>
    ''' Returns the configured replacement for one of the nine characters that Windows forbids in
    ''' file names. Any other character, even one that needs no change, returns slot 9, so callers
    ''' should only pass characters already known to be invalid.
    ''' </summary>
    Public Shared Function MapInvalidChar(charToCheck As Char) As Char
        Select Case charToCheck
            Case """"c
                Return AppSettings2.InvalidCharReplacements(0)
            Case "<"c
                Return AppSettings2.InvalidCharReplacements(1)
            Case ">"c
                Return AppSettings2.InvalidCharReplacements(2)
            Case "|"c
                Return AppSettings2.InvalidCharReplacements(3)
            Case ":"c
                Return AppSettings2.InvalidCharReplacements(4)
            Case "*"c
                Return AppSettings2.InvalidCharReplacements(5)
            Case "?"c
                Return AppSettings2.InvalidCharReplacements(6)
            Case "\"c
                Return AppSettings2.InvalidCharReplacements(7)
            Case "/"c
                Return AppSettings2.InvalidCharReplacements(8)
            Case Else
                Return AppSettings2.InvalidCharReplacements(9)
        End Select
    End Function

    Friend NotInheritable Class ShutdownSettings

#Region "ShutdownDialog"

        Public Shared ShutdownActive As Boolean = False

#End Region

        ''' <summary>
        ''' Restores the settings persisted to the state file.
        ''' </summary>
        Public Shared Sub LoadShutdown(ss As SettingsReader)
            ' Stored integers are converted implicitly to the enum types; the period and fade
            ' start are stored as millisecond counts.
            AppSettings2.ShutdownSettings.ShutdownMode = ss.GetInteger("SystemShutdownMode")
            AppSettings2.ShutdownSettings.ShutdownTrigger = ss.GetInteger("SystemShutdownTrigger")
            AppSettings2.ShutdownSettings.ShutdownPeriod = New Duration(ss.GetInteger("SystemShutdownPeriod"))
            AppSettings2.ShutdownSettings.ShutdownFadeStart = New PlaybackTime(ss.GetInteger("SystemShutdownFadeStart"))
        End Sub

        Public Shared Sub SaveShutdown(ss As XmlSettingsWriter)
            ss.WriteElement("SystemShutdownMode", CInt(AppSettings2.ShutdownSettings.ShutdownMode))
            ss.WriteElement("SystemShutdownTrigger", CInt(AppSettings2.ShutdownSettings.ShutdownTrigger))
            ss.WriteElement("SystemShutdownPeriod", AppSettings2.ShutdownSettings.ShutdownPeriod.Milliseconds)
            ' Written from the millisecond count so the value round-trips through the PlaybackTime
            ' constructor used in LoadShutdown.
            ss.WriteElement("SystemShutdownFadeStart", AppSettings2.ShutdownSettings.ShutdownFadeStart._milliseconds)
        End Sub

        ''' <summary>
        ''' Together with ShutdownActive, this flag is not persisted by LoadShutdown or
        ''' SaveShutdown.
        ''' </summary>
        Public Shared ShutdownCancelled As Boolean = False
        Public Shared ShutdownMode As ShutdownMode
        Public Shared ShutdownTrigger As ShutdownTrigger
        Public Shared ShutdownPeriod As Duration
        Public Shared ShutdownFadeStart As PlaybackTime

    End Class


    Friend NotInheritable Class NetworkSettings
        Public Shared UseProxy As Boolean
        Public Shared Proxy As Net.WebProxy

        ''' <summary>
        ''' Fourteen slots, stored under keys numbered 1 to 14; BuildLookupUrl reaches them through
        ''' custom indexes 1 to 14.
        ''' </summary>
        Public Shared ReadOnly CustomLinkNames(13) As String
        Public Shared ReadOnly CustomLinks(13) As String

        Public Shared FreeDbServer As String

        Public Shared DownloadsFolder As FolderPath

        Public Shared DownloadFilenameRules As New PathPattern

        Public Shared DefaultDownloadCategory As DownloadCategory

        Public Shared LastDownloadMoveToDirectory As FolderPath

        ''' <summary>
        ''' Restores the settings persisted to the state file.
        ''' </summary>
        Public Shared Sub LoadNetwork(ss As SettingsReader)

            UseProxy = ss.GetBoolean("NetworkUseProxy")
            Dim address = ss.GetString("NetworkProxyAddress")
            ' With no stored address the proxy has no address, and SaveNetwork then skips the
            ' address key.
            If String.IsNullOrEmpty(address) Then
                Proxy = New Net.WebProxy
            Else
                If address.IndexOf("://", StringComparison.Ordinal) = -1 Then address = "http://" & address
                Proxy = New Net.WebProxy(address)
            End If

            ' Credentials are always set here, even when both values are empty, so SaveNetwork
            ' finds non-null credentials after any load.
            Proxy.Credentials = New Net.NetworkCredential(ss.GetString("NetworkUsername"), ss.GetString("NetworkPassword"))

            For n = 0 To 13
                CustomLinkNames(n) = ss.GetString("FormNowPlayingCustom" & n + 1 & "LinkName")
                CustomLinks(n) = ss.GetString("FormNowPlayingCustom" & n + 1 & "Link")
            Next

            FreeDbServer = ss.GetString("WebFreeDbServer2")

            ' The limit lives in ServicePointManager, which is shared by the whole process, rather
            ' than in a field here; GetMaxSimultaneousDownloads reads it back for saving.
            SetMaxSimultaneousDownloads(ss.GetInteger("WebMaxSimultaneousDownloads"))

            DownloadsFolder = ss.GetFolderPath("WebDownloadsMusicFolderPath")

            Dim rule = ss.GetNamingRule("WebDownloadsMusicFilenameRules.NamingRule")
            ' Same fallback as the clipboard rule: " - " followed by the artist tag when nothing
            ' is stored.
            If rule.Length = 0 Then rule = {New TagValue(TagCode.Separater, " - "), New TagValue(TagCode.Artist)}
            DownloadFilenameRules.Nodes = rule

            DefaultDownloadCategory = CType(ss.GetInteger("NavigatorDefaultDownloadCategory"), DownloadCategory)

            Dim dir = ss.GetFolderPath("NavigatorLastDownloadMoveToDirectory")
            ' An empty stored folder falls back to the user's music folder, so this field is not
            ' empty after a load.
            LastDownloadMoveToDirectory = If(dir.IsEmpty, AppEnvironment.MyMusicFolder, dir)

        End Sub

        ''' <summary>
        ''' Persists settings to the state file.
        ''' </summary>
        Public Shared Sub SaveNetwork(ss As XmlSettingsWriter)

            ss.WriteElement("NetworkUseProxy", UseProxy)
            If Proxy.Address IsNot Nothing Then ss.WriteElement("NetworkProxyAddress", Proxy.Address.ToString)

            Dim cred As Net.NetworkCredential
            If Proxy.Credentials IsNot Nothing Then
                cred = CType(Proxy.Credentials, Net.NetworkCredential)
                ss.WriteElement("NetworkUsername", cred.UserName)
                ss.WriteElement("NetworkPassword", cred.Password)
            End If

            For n = 0 To 13
                ss.WriteElement("FormNowPlayingCustom" & n + 1 & "LinkName", CustomLinkNames(n))
                ss.WriteElement("FormNowPlayingCustom" & n + 1 & "Link", CustomLinks(n))
            Next

            ss.WriteElement("WebMaxSimultaneousDownloads", GetMaxSimultaneousDownloads())
            ' Optional writes let an empty downloads folder stay empty, and ResolveDownloadsFolder
            ' then picks the default at use time.
            ss.WriteOptionalValue("WebDownloadsMusicFolderPath", DownloadsFolder)
            ss.WriteElement("WebDownloadsMusicFilenameRules", DownloadFilenameRules.Nodes)
            ss.WriteElement("WebFreeDbServer2", FreeDbServer)

            ss.WriteElement("NavigatorDefaultDownloadCategory", CInt(DefaultDownloadCategory))
            ss.WriteOptionalValue("NavigatorLastDownloadMoveToDirectory", LastDownloadMoveToDirectory)

        End Sub

        Public Shared Function ResolveDownloadsFolder() As FolderPath
            ' An empty setting resolves to a Downloads subfolder of the storage folder; the stored
            ' setting itself is left empty.
            Return If(DownloadsFolder.IsEmpty, FolderPath.Combine(AppState.StorageFolder, "Downloads"), DownloadsFolder)
        End Function

        Public Shared Function GetMaxSimultaneousDownloads() As Integer
            Return Net.ServicePointManager.DefaultConnectionLimit
        End Function

        Public Shared Sub SetMaxSimultaneousDownloads(value As Integer)
            Try
                ' Zero or negative values are raised to 1, and any exception from the setter is
                ' swallowed, so loading never fails on this value.
                Net.ServicePointManager.DefaultConnectionLimit = If(value <= 0, 1, value)
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' For custom indexes 1 to 14, the template is filled in from the track's tags by
        ''' NamingTemplate.FormatUri. An unset slot returns an empty string rather than a URL.
        ''' </summary>
        Public Shared Function BuildLookupUrl(track As MediaFile, customIndex As Integer) As String
            'index 0 searches wikipedia, the other indexes use the custom links
            If customIndex = 0 Then Return CStr(New FilePath2("http://" & AppEnvironment.LanguageCode & ".wikipedia.org/wiki/Special:Search?search=" & Uri.EscapeDataString(track.GetPrimaryArtistKey())))

            ' Custom index k reads slot k - 1, so index 1 is the first custom link.
            Dim lookupAddress = CustomLinks(customIndex - 1)
            If String.IsNullOrEmpty(lookupAddress) Then Return ""

            Return NamingTemplate.FormatUri(track, lookupAddress)
        End Function

    End Class

    Friend NotInheritable Class LockSettings

#Region "System"
        Public Shared LockPassword As String
        Public Shared LockMode As DisplayMode
        Public Shared LockOnRestart As Boolean
#End Region

        ''' <summary>
        ''' Restores the settings persisted to the state file.
        ''' </summary>
        Public Shared Sub LoadLock(ss As SettingsReader)
            AppSettings2.LockSettings.LockPassword = ss.GetString("SystemLockPassword")
            ' The mode is stored as an integer and converted implicitly to DisplayMode.
            AppSettings2.LockSettings.LockMode = ss.GetInteger("SystemLockMode")
            AppSettings2.LockSettings.LockOnRestart = ss.GetBoolean("SystemLockOnRestart")
        End Sub

        ''' <summary>
        ''' Persists settings to the state file.
        ''' </summary>
        Public Shared Sub SaveLock(ss As XmlSettingsWriter)
            ss.WriteElement("SystemLockPassword", AppSettings2.LockSettings.LockPassword)
            ss.WriteElement("SystemLockMode", CInt(AppSettings2.LockSettings.LockMode))
            ss.WriteElement("SystemLockOnRestart", AppSettings2.LockSettings.LockOnRestart)
        End Sub

    End Class

    Public NotInheritable Class ExternalToolSettings

#Region "System"

        ''' <summary>
        ''' Eight tool slots. Slot 0 uses the key prefix SystemExternalTool with no number, and
        ''' slots 1 to 7 use the prefixes SystemExternalTool2 to SystemExternalTool8.
        ''' </summary>
        Public Shared ToolNames(7) As String, ToolLocations(7) As FilePath2
        Public Shared ToolParameters(7) As String, ToolWaitForExit(7) As Boolean

        Public Shared ExternalEditorLocation As FilePath2

#End Region

#Region "Tag Editor Video"
        Public Shared PicViewerEnabled As Boolean
        Public Shared PicViewerLocation As FilePath2
#End Region

        ''' <summary>
        ''' Restores the settings persisted to the state file.
        ''' </summary>
        Public Shared Sub LoadTools(ss As SettingsReader)

            For n = 0 To 7
                ' Slot 0 has no number suffix; for example n = 2 gives the prefix
                ' SystemExternalTool3.
                Dim state = "SystemExternalTool" & If(n = 0, "", (n + 1).ToString)
                AppSettings2.ExternalToolSettings.ToolNames(n) = ss.GetString(state & "Name")
                ' The stored string is assigned straight to the FilePath2 field.
                AppSettings2.ExternalToolSettings.ToolLocations(n) = ss.GetString(state & "Location")
                AppSettings2.ExternalToolSettings.ToolParameters(n) = ss.GetString(state & "Parameters")
                AppSettings2.ExternalToolSettings.ToolWaitForExit(n) = ss.GetBoolean(state & "WaitForExit")
            Next

            AppSettings2.ExternalToolSettings.ExternalEditorLocation = ss.GetString("SystemExternalEditorLocation")

            'tools
            AppSettings2.ExternalToolSettings.PicViewerLocation = ss.GetFilePath("Tool_PicViewer")
            AppSettings2.ExternalToolSettings.PicViewerEnabled = ss.GetBoolean("Tool_PicViewerEnabled")
        End Sub

        ''' <summary>
        ''' Persists settings to the state file.
        ''' </summary>
        Public Shared Sub SaveTools(ss As XmlSettingsWriter)

            For n = 0 To 7
                ' Slots with no name are skipped entirely, so their location, parameters and wait
                ' flag are not saved, and on load they get the reader's values for missing keys.
                If String.IsNullOrEmpty(AppSettings2.ExternalToolSettings.ToolNames(n)) Then Continue For
                Dim state = "SystemExternalTool" & If(n = 0, "", (n + 1).ToString)
                ss.WriteElement(state & "Name", AppSettings2.ExternalToolSettings.ToolNames(n))
                ss.WriteElement(state & "Location", CStr(AppSettings2.ExternalToolSettings.ToolLocations(n)))
                ss.WriteElement(state & "Parameters", AppSettings2.ExternalToolSettings.ToolParameters(n))
                ss.WriteElement(state & "WaitForExit", AppSettings2.ExternalToolSettings.ToolWaitForExit(n))
            Next

            ss.WriteElement("SystemExternalEditorLocation", CStr(AppSettings2.ExternalToolSettings.ExternalEditorLocation))

            'tools
            ss.WriteOptionalPath("Tool_PicViewer", AppSettings2.ExternalToolSettings.PicViewerLocation)
            ss.WriteElement("Tool_PicViewerEnabled", AppSettings2.ExternalToolSettings.PicViewerEnabled)
        End Sub

    End Class

End Class
